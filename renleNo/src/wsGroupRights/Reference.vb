' Declares five completion handler delegates for the wsGroupRights namespace. Each is a Sub that
' receives the sender as Object and an args object specific to its operation, so data reaches a
' handler only through that args object. Types with the same names in other namespaces do not
' convert to these.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsGroupRights
    
    ''' <summary>
    ''' Visual Basic relaxed delegate conversion lets a handler for this type omit both parameters
    ''' when it needs neither the sender nor the args.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub flxList_DblClickCompletedEventHandler(ByVal sender As Object, ByVal e As flxList_DblClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub cmdFind_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdFind_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub fill_RightsCompletedEventHandler(ByVal sender As Object, ByVal e As fill_RightsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub UpdatePathCompletedEventHandler(ByVal sender As Object, ByVal e As UpdatePathCompletedEventArgs)
    
End Namespace
