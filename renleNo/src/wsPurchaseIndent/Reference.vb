' Declares fifteen completion handler delegates for the wsPurchaseIndent namespace, from
' GetProductInfo through AvailableStock. Each is a Sub that takes the sender as Object and an args
' object whose type belongs to that one operation, so a handler cannot be attached to the wrong
' completion without a build error. No delegate here returns a value, so results and failures
' reach a handler only through its args object.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsPurchaseIndent
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetProductInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductInfoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillStandardCompletedEventHandler(ByVal sender As Object, ByVal e As FillStandardCompletedEventArgs)
    
    ''' <summary>
    ''' The lower-case start of the name makes no difference in Visual Basic, which matches
    ''' identifiers without regard to case.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub isStandardRequiredCompletedEventHandler(ByVal sender As Object, ByVal e As isStandardRequiredCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub InsertIndentCompletedEventHandler(ByVal sender As Object, ByVal e As InsertIndentCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub UpdateIndentCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateIndentCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub OpenIndentCompletedEventHandler(ByVal sender As Object, ByVal e As OpenIndentCompletedEventArgs)
    
    ''' <summary>
    ''' OpenIndent and OpenIndentOrder stay separate, each with its own args type, so the prefix
    ''' their names share implies no shared signature.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub OpenIndentOrderCompletedEventHandler(ByVal sender As Object, ByVal e As OpenIndentOrderCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetProductComboCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetDocDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocDateCompletedEventArgs)
    
    ''' <summary>
    ''' GetDocDat and GetDocDate are two separate delegate types with separate args types, and the
    ''' names are used as they stand. A handler for one cannot be attached to the other's event
    ''' unless its signature fits both.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetDocDatCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocDatCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub ApproveIndentCompletedEventHandler(ByVal sender As Object, ByVal e As ApproveIndentCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub SetRightsLabelsCompletedEventHandler(ByVal sender As Object, ByVal e As SetRightsLabelsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub Doc_Status_UpdateCompletedEventHandler(ByVal sender As Object, ByVal e As Doc_Status_UpdateCompletedEventArgs)
    
    ''' <summary>
    ''' Multicast rules apply to every type here: handlers run in the order they were added, and one
    ''' that throws keeps later handlers from running.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub AvailableStockCompletedEventHandler(ByVal sender As Object, ByVal e As AvailableStockCompletedEventArgs)
    
End Namespace
