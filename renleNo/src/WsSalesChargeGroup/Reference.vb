' Declares five delegate types for WsSalesChargeGroup completion-event handlers, each a Sub
' receiving sender As Object and a dedicated arguments class.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsSalesChargeGroup
    
    ''' <summary>
    ''' The underscore is part of the identifier, so FrmSalesChargeGroup_LoadCompletedEventHandler
    ''' is one name, not a member access.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FrmSalesChargeGroup_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As FrmSalesChargeGroup_LoadCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenDataCompletedEventHandler(ByVal sender As Object, ByVal e As OpenDataCompletedEventArgs)
    
    ''' <summary>
    ''' InsertData, UpdateData, OpenData and DeleteData each have their own argument class, so a
    ''' handler shared among them must omit its parameters.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub DeleteDataCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteDataCompletedEventArgs)
    
End Namespace
