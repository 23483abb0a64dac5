' Declares nine delegate types, each a Sub taking a sender typed as Object and an argument of its
' own ...CompletedEventArgs class. Methods that handle the matching completion events in this
' namespace must fit one of these shapes. Code that raises an event passes itself and the args
' object, and every subscriber receives both. Option Strict Off applies to this file alone, so
' subscribers compile under their own files' settings.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsPurchaseCQC
    
    ''' <summary>
    ''' Sender is typed Object, so a subscriber that needs the raising instance must convert it
    ''' first.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub getLastPurchaseRateCompletedEventHandler(ByVal sender As Object, ByVal e As getLastPurchaseRateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub fillCQCNoCompletedEventHandler(ByVal sender As Object, ByVal e As fillCQCNoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenCQCCompletedEventHandler(ByVal sender As Object, ByVal e As OpenCQCCompletedEventArgs)
    
    ''' <summary>
    ''' It has the same name as delegates in WsPurchaseInquiry, WsPurchaseOrder and
    ''' WsPurchaseQuotation but is a distinct type, so a file importing two of those namespaces must
    ''' qualify the name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub Doc_Status_UpdateCompletedEventHandler(ByVal sender As Object, ByVal e As Doc_Status_UpdateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FindCQCCompletedEventHandler(ByVal sender As Object, ByVal e As FindCQCCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillChargeDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As FillChargeDetailsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub LoadClassCompletedEventHandler(ByVal sender As Object, ByVal e As LoadClassCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillComboCompletedEventArgs)
    
    ''' <summary>
    ''' When handlers are combined they run in order, and an exception from one skips those after
    ''' it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillProductComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillProductComboCompletedEventArgs)
    
End Namespace
