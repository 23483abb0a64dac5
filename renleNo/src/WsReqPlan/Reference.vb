' Declares five delegate types for WsReqPlan completion-event handlers, each taking sender As
' Object and its own arguments class.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsReqPlan
    
    ''' <summary>
    ''' The underscores are part of the identifiers, so cmdView_Click, cmdAdd_Click and
    ''' cmdSave_Click each name a separate delegate with its own argument class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdView_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdView_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdAdd_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdAdd_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdSave_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' HelloWorldCompletedEventHandler has the same shape as the others but fits only handlers
    ''' whose second parameter accepts HelloWorldCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub HelloWorldCompletedEventHandler(ByVal sender As Object, ByVal e As HelloWorldCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillYearCompletedEventHandler(ByVal sender As Object, ByVal e As FillYearCompletedEventArgs)
    
End Namespace
