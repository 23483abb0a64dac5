' Declares two completion handler delegates for the wsProductionRelease namespace, each a Sub that
' takes the sender as Object and an operation-specific args object, distinct from the same-named
' view and approve types in other namespaces.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsProductionRelease
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdView_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdView_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdApprove_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdApprove_ClickCompletedEventArgs)
    
End Namespace
