' Declares thirteen delegate types for completion-event handlers in the WsPurchaseQuotation
' namespace, each a Sub receiving sender As Object and an arguments object for one operation.
' Declaration order carries no meaning; GetDocDat appears before GetDocDate here. Option Strict
' Off and Option Explicit On govern only this file's code. The attribute on each delegate only
' records metadata and changes no behavior.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsPurchaseQuotation
    
    ''' <summary>
    ''' It shares its name with delegates in three other purchase namespaces but is a separate type
    ''' in each.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub Doc_Status_UpdateCompletedEventHandler(ByVal sender As Object, ByVal e As Doc_Status_UpdateCompletedEventArgs)
    
    ''' <summary>
    ''' WsQuotationCQC also declares OpenQuotationCompletedEventHandler, and the two are not
    ''' interchangeable despite their matching shape.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenQuotationCompletedEventHandler(ByVal sender As Object, ByVal e As OpenQuotationCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    ''' <summary>
    ''' FillProductCombo and FillStandardCombo next take different argument classes, so check which
    ''' one a handler's second parameter names.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillProductComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillProductComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillStandardComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillStandardComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub SetRightsLabelsCompletedEventHandler(ByVal sender As Object, ByVal e As SetRightsLabelsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillInquiryComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillInquiryComboCompletedEventArgs)
    
    ''' <summary>
    ''' GetDocDat here and GetDocDate at the end are separate delegates that differ by one letter.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetDocDatCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocDatCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CheckUniqueRecordCompletedEventHandler(ByVal sender As Object, ByVal e As CheckUniqueRecordCompletedEventArgs)
    
    ''' <summary>
    ''' VB identifiers ignore case, so canEditCompletedEventHandler and CanEditCompletedEventHandler
    ''' name the same type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub canEditCompletedEventHandler(ByVal sender As Object, ByVal e As canEditCompletedEventArgs)
    
    ''' <summary>
    ''' If several handlers are combined on this delegate, each runs in turn and nothing is returned
    ''' to the raiser.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetDocDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocDateCompletedEventArgs)
    
End Namespace
