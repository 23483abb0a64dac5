' Declares ten completion handler delegates for the wsFatransaction namespace, covering operations
' from cmdFind_Click to flxView_DblClick. Each signature is a Sub that takes the sender as Object
' and an args object named after its own operation, so every completion has a distinct type. A
' handler must match that pairing exactly, apart from the widening or dropping of parameters that
' Visual Basic relaxed delegate conversion allows.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsFatransaction
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub cmdFind_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdFind_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub frmFaTransaction_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmFaTransaction_LoadCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub cmbDocType_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmbDocType_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CheckContraJVMatchingCompletedEventHandler(ByVal sender As Object, ByVal e As CheckContraJVMatchingCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ChangeStatusCompletedEventHandler(ByVal sender As Object, ByVal e As ChangeStatusCompletedEventArgs)
    
    ''' <summary>
    ''' Several namespaces in this program declare a CmdSave_ClickCompletedEventHandler, and they
    ''' are unrelated types. Code that means this one must reach wsFatransaction by import or
    ''' qualification. Otherwise it binds to another namespace's delegate, or, if both namespaces
    ''' are imported, fails to build because the name is ambiguous.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub RevDocCompletedEventHandler(ByVal sender As Object, ByVal e As RevDocCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ViewRejectionCompletedEventHandler(ByVal sender As Object, ByVal e As ViewRejectionCompletedEventArgs)
    
    ''' <summary>
    ''' The name is used as it stands, and any handler wiring must refer to it the same way, though
    ''' Visual Basic matches identifiers without regard to case.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CheckRefrencenoCompletedEventHandler(ByVal sender As Object, ByVal e As CheckRefrencenoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetMenuItemsCompletedEventHandler(ByVal sender As Object, ByVal e As GetMenuItemsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub flxView_DblClickCompletedEventHandler(ByVal sender As Object, ByVal e As flxView_DblClickCompletedEventArgs)
    
End Namespace
