' Declares seven delegate types for WsRepacking completion-event handlers, each a Sub with sender
' As Object and a dedicated arguments class. The attribute on each only records metadata and
' changes no behavior.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsRepacking
    
    ''' <summary>
    ''' FillProductAr, FillProducts and FillFGProducts are three separate types whose names differ
    ''' only slightly, so confirm which event a handler targets.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillProductArCompletedEventHandler(ByVal sender As Object, ByVal e As FillProductArCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillProductsCompletedEventHandler(ByVal sender As Object, ByVal e As FillProductsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillStoreCompletedEventHandler(ByVal sender As Object, ByVal e As FillStoreCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillBomNPackCompletedEventHandler(ByVal sender As Object, ByVal e As FillBomNPackCompletedEventArgs)
    
    ''' <summary>
    ''' OpenData and InsertData also appear in other namespaces here, each as its own type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub OpenDataCompletedEventHandler(ByVal sender As Object, ByVal e As OpenDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillFGProductsCompletedEventHandler(ByVal sender As Object, ByVal e As FillFGProductsCompletedEventArgs)
    
    ''' <summary>
    ''' As a Sub, this delegate returns nothing to the raiser, and combined handlers run in order.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
End Namespace
