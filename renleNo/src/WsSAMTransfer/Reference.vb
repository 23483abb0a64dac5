' Declares seven delegate types for WsSAMTransfer completion-event handlers, each a Sub receiving
' sender As Object and an arguments object for one operation.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsSAMTransfer
    
    ''' <summary>
    ''' FillCombo and FillProductCombo share names with WsPurchaseCQC's delegates but are separate
    ''' types there and here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillProductComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillProductComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub OpenSAMTrnsCompletedEventHandler(ByVal sender As Object, ByVal e As OpenSAMTrnsCompletedEventArgs)
    
    ''' <summary>
    ''' FillProductARCombo and FillProductARToCombo next differ only by To, and each has its own
    ''' argument class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillProductARComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillProductARComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillProductARToComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillProductARToComboCompletedEventArgs)
    
    ''' <summary>
    ''' GetStore also appears in WsSAVQuantity as a separate type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetStoreCompletedEventHandler(ByVal sender As Object, ByVal e As GetStoreCompletedEventArgs)
    
    ''' <summary>
    ''' Combined handlers on this delegate run in order, and an exception from one stops the later
    ''' ones.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
End Namespace
