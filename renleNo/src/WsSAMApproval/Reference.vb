' Declares four delegate types for WsSAMApproval completion-event handlers, each taking sender As
' Object and its own arguments class.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsSAMApproval
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub OpenAPPISSCompletedEventHandler(ByVal sender As Object, ByVal e As OpenAPPISSCompletedEventArgs)
    
    ''' <summary>
    ''' UpdateData and RejectData take different argument classes, so a shared handler must omit its
    ''' parameters or accept a type that both widen to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
    ''' <summary>
    ''' Sender arrives as Object, so a handler must convert it before calling members of the raising
    ''' instance.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub IsLocationISHOCompletedEventHandler(ByVal sender As Object, ByVal e As IsLocationISHOCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub RejectDataCompletedEventHandler(ByVal sender As Object, ByVal e As RejectDataCompletedEventArgs)
    
End Namespace
