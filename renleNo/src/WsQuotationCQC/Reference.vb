' Declares four delegate types for completion-event handlers in WsQuotationCQC, each taking sender
' As Object and an arguments object for one operation.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsQuotationCQC
    
    ''' <summary>
    ''' It is separate from WsPurchaseQuotation's OpenQuotationCompletedEventHandler, so a file
    ''' importing both namespaces must qualify the name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenQuotationCompletedEventHandler(ByVal sender As Object, ByVal e As OpenQuotationCompletedEventArgs)
    
    ''' <summary>
    ''' GetProductType and GetProduct differ by a suffix and use different argument classes, so a
    ''' handler's second parameter decides which one it fits.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetProductTypeCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductTypeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetProductCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertCQCCompletedEventHandler(ByVal sender As Object, ByVal e As InsertCQCCompletedEventArgs)
    
End Namespace
