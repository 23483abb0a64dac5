' Declares five completion handler delegates for the wsPhysical namespace, each a Sub that takes
' the sender as Object and an args object specific to its operation. A handler gets results only
' through that args object. GetStore, InsertData and cmdView_Click also name handler types in
' other namespaces, which remain distinct from these.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsPhysical
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetStoreCompletedEventHandler(ByVal sender As Object, ByVal e As GetStoreCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub HelloWorldCompletedEventHandler(ByVal sender As Object, ByVal e As HelloWorldCompletedEventArgs)
    
    ''' <summary>
    ''' Where other namespaces with this name are imported, refer to it as
    ''' wsPhysical.InsertDataCompletedEventHandler, or the name is ambiguous.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub cmdView_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdView_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FrmPhysical_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As FrmPhysical_LoadCompletedEventArgs)
    
End Namespace
