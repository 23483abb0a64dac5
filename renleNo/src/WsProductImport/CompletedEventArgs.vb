Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics

Namespace WsProductImport
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdImport_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdImport_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdValidate_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdValidate_ClickCompletedEventArgs)
    
End Namespace
