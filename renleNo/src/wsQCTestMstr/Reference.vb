' Declares one completion handler delegate for the wsQCTestMstr namespace, a Sub over the sender
' as Object and its own args type, distinct from the same-named find handler in wsFormulaMstr.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsQCTestMstr
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdFind_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdFind_ClickCompletedEventArgs)
    
End Namespace
