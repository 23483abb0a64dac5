' Declares five completion handler delegates for the wsQCProtocolMstr namespace, each a Sub over
' the sender as Object and an args object tied to one operation. A handler reads the outcome only
' from that args object. CmdSave_Click and cmdView_click repeat names found in other namespaces,
' but these are distinct types.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsQCProtocolMstr
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CmdCancel_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdCancel_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetProductsCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductsCompletedEventArgs)
    
    ''' <summary>
    ''' cmdView_click here and cmdView_Click elsewhere differ only in case and namespace, and the
    ''' namespace alone separates them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub cmdView_clickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdView_clickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetStandardCompletedEventHandler(ByVal sender As Object, ByVal e As GetStandardCompletedEventArgs)
    
End Namespace
