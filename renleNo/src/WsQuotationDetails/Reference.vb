' Declares four delegate types for completion-event handlers in WsQuotationDetails, each a Sub
' with sender As Object and its own arguments class.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsQuotationDetails
    
    ''' <summary>
    ''' VB ignores case, so Fillcombo here is spelled differently from FillCombo elsewhere but
    ''' compiles the same, and only the namespace separates them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillcomboCompletedEventHandler(ByVal sender As Object, ByVal e As FillcomboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillcomboProductCompletedEventHandler(ByVal sender As Object, ByVal e As FillcomboProductCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillFormulaCompletedEventHandler(ByVal sender As Object, ByVal e As FillFormulaCompletedEventArgs)
    
    ''' <summary>
    ''' FillPFormula and FillFormula are distinct types with distinct argument classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillPFormulaCompletedEventHandler(ByVal sender As Object, ByVal e As FillPFormulaCompletedEventArgs)
    
End Namespace
