' Declares the completion handler delegates for the wsFaIntegration namespace, one per operation
' from GetJvData through Importjv. Each takes the sender as Object and a completion-args object.
' All but one name an args type specific to their operation, while UpdateCommonData uses the base
' System.ComponentModel.AsyncCompletedEventArgs directly. Every delegate here is a Sub with no
' return value, so a handler receives outcome and data only through that args object.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsFaIntegration
    
    ''' <summary>
    ''' When several handlers are attached to one multicast instance of this type, they run in the
    ''' order they were added, and an exception thrown by one of them keeps the rest from running.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub GetJvDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetJvDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub GetBankReceiptDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetBankReceiptDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub GetBankPaymentDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetBankPaymentDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub GetInvoiceDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetInvoiceDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub GetCnDn_PD_TD_RGACompletedEventHandler(ByVal sender As Object, ByVal e As GetCnDn_PD_TD_RGACompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub GEtCommonDataCompletedEventHandler(ByVal sender As Object, ByVal e As GEtCommonDataCompletedEventArgs)
    
    ''' <summary>
    ''' The plain AsyncCompletedEventArgs carries Error, Cancelled and UserState but no result
    ''' property. A handler for this completion can therefore tell whether the call failed or was
    ''' cancelled, but it receives no returned data.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub UpdateCommonDataCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub ImportCompletedEventHandler(ByVal sender As Object, ByVal e As ImportCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub ImportMasterCompletedEventHandler(ByVal sender As Object, ByVal e As ImportMasterCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub updateImportStatusCompletedEventHandler(ByVal sender As Object, ByVal e As updateImportStatusCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub ImportjvCompletedEventHandler(ByVal sender As Object, ByVal e As ImportjvCompletedEventArgs)
    
End Namespace
