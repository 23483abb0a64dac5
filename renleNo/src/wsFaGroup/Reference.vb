' Defines four handler delegate types for the wsFaGroup namespace. Each is a Sub that takes the
' sender as Object and an event-args object whose type belongs to one operation alone. A handler
' returns nothing, so whatever it learns about a finished call comes through that args object.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsFaGroup
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub tvw_DoubleClickCompletedEventHandler(ByVal sender As Object, ByVal e As tvw_DoubleClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub frmfaGroup_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmfaGroup_LoadCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdDeleteGroup_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdDeleteGroup_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub SetPositionCompletedEventHandler(ByVal sender As Object, ByVal e As SetPositionCompletedEventArgs)
    
End Namespace
