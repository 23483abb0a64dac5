' Declares ten delegate types that handlers of WsRateInsti completion events must match, each a
' Sub taking the raising object as Object and a dedicated ...CompletedEventArgs instance. Code
' raising an event passes itself as sender, so subscribers must convert sender before using its
' members. Option Strict Off here does not extend to subscriber files.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsRateInsti
    
    ''' <summary>
    ''' The leading lower-case g has no effect on name resolution, because VB identifiers are
    ''' case-insensitive.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub getCurrencyDtlsCompletedEventHandler(ByVal sender As Object, ByVal e As getCurrencyDtlsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetAccMastersCompletedEventHandler(ByVal sender As Object, ByVal e As GetAccMastersCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CheckSProdCompletedEventHandler(ByVal sender As Object, ByVal e As CheckSProdCompletedEventArgs)
    
    ''' <summary>
    ''' DeleteProdPriceDtls has its own delegate. A handler for another operation cannot be attached
    ''' here unless it omits its parameters or its parameter types are ones these widen to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub DeleteProdPriceDtlsCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteProdPriceDtlsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillLocationCompletedEventHandler(ByVal sender As Object, ByVal e As FillLocationCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenProductCompletedEventHandler(ByVal sender As Object, ByVal e As OpenProductCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenInstCustomersCompletedEventHandler(ByVal sender As Object, ByVal e As OpenInstCustomersCompletedEventArgs)
    
    ''' <summary>
    ''' OpenProductAccData and OpenProductAccDetails next are two types, so check the suffix when
    ''' wiring handlers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenProductAccDataCompletedEventHandler(ByVal sender As Object, ByVal e As OpenProductAccDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenProductAccDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As OpenProductAccDetailsCompletedEventArgs)
    
    ''' <summary>
    ''' It has the same name as InsertDataCompletedEventHandler in several other namespaces here but
    ''' is a separate type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
End Namespace
