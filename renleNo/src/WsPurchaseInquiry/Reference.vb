' Declares ten delegate types for handlers of completion events in the WsPurchaseInquiry
' namespace, each a Sub receiving the raising object and an arguments object specific to one
' operation. A method attached to one of them must match its parameters. Under relaxed delegate
' conversion it may instead drop both parameters entirely.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsPurchaseInquiry
    
    ''' <summary>
    ''' It is distinct from the same-named delegate in WsPurchaseCQC, and a variable of one type
    ''' cannot hold the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub Doc_Status_UpdateCompletedEventHandler(ByVal sender As Object, ByVal e As Doc_Status_UpdateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenInquiryCompletedEventHandler(ByVal sender As Object, ByVal e As OpenInquiryCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillStandardCompletedEventHandler(ByVal sender As Object, ByVal e As FillStandardCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillComboCompletedEventArgs)
    
    ''' <summary>
    ''' InsertInQuiry and UpdateInQuiry take different argument classes. One method can serve both
    ''' only by declaring no parameters or a second parameter that both classes widen to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertInQuiryCompletedEventHandler(ByVal sender As Object, ByVal e As InsertInQuiryCompletedEventArgs)
    
    ''' <summary>
    ''' GetDocDate and GetDocDat below differ by one letter yet are separate types, which makes them
    ''' easy to mix up when wiring AddHandler.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetDocDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocDateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetDocDatCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocDatCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub SetRightsLabelsCompletedEventHandler(ByVal sender As Object, ByVal e As SetRightsLabelsCompletedEventArgs)
    
    ''' <summary>
    ''' VB ignores identifier case, so no IsStandardRequiredCompletedEventHandler can be declared
    ''' alongside this one in the namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub isStandardRequiredCompletedEventHandler(ByVal sender As Object, ByVal e As isStandardRequiredCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateInQuiryCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateInQuiryCompletedEventArgs)
    
End Namespace
