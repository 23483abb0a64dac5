' Declares seven completion handler delegates for the wsProductHold namespace. Each is a Sub over
' the sender as Object and an args object unique to its operation. The _Qty variants of
' CmdHoldRelease_Click and cmdView_Click get their own types rather than sharing the base ones, so
' a handler has to be written for the exact variant it listens to.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsProductHold
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub CmdHoldRelease_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdHoldRelease_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub cmdGetProduct_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdGetProduct_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub GetStoreCompletedEventHandler(ByVal sender As Object, ByVal e As GetStoreCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub cmdView_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdView_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub frmProductHold_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmProductHold_LoadCompletedEventArgs)
    
    ''' <summary>
    ''' Although it extends the CmdHoldRelease_Click name, this type has no conversion to or from
    ''' CmdHoldRelease_ClickCompletedEventHandler. A handler shared between the two must fit both
    ''' signatures, for example by taking e As Object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub CmdHoldRelease_Click_QtyCompletedEventHandler(ByVal sender As Object, ByVal e As CmdHoldRelease_Click_QtyCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub cmdView_Click_QtyCompletedEventHandler(ByVal sender As Object, ByVal e As cmdView_Click_QtyCompletedEventArgs)
    
End Namespace
