Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics

Namespace WsProductionApprove
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenBatchesCompletedEventHandler(ByVal sender As Object, ByVal e As OpenBatchesCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
End Namespace
