' Declares fourteen completion handler delegates for the wsLeaveReconcilation_New namespace, from
' GetYear through GetEmpAbsentRecon. Every one is a Sub that takes the sender as Object and an
' args object whose type is unique to its operation, so completions of different operations cannot
' be confused at build time. Option Strict Off allows late binding and implicit narrowing
' conversions in this namespace's code.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsLeaveReconcilation_New
    
    ''' <summary>
    ''' Attaching the same handler twice to one event of this type makes it run twice per
    ''' completion, since multicast delegates keep duplicate entries.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetYearCompletedEventHandler(ByVal sender As Object, ByVal e As GetYearCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetMonthCompletedEventHandler(ByVal sender As Object, ByVal e As GetMonthCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetEmpDtlsCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmpDtlsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdDelete_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdDelete_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub DocSubmitCompletedEventHandler(ByVal sender As Object, ByVal e As DocSubmitCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetGroupCompletedEventHandler(ByVal sender As Object, ByVal e As GetGroupCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetReconIDCompletedEventHandler(ByVal sender As Object, ByVal e As GetReconIDCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDblClickCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDblClickCompletedEventArgs)
    
    ''' <summary>
    ''' UpdateData and InsertData each get their own handler and args types here, and wsLocation
    ''' declares types with the same names. All four are distinct, so a handler written for one
    ''' cannot be attached where another is expected.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetWorkinDaysCompletedEventHandler(ByVal sender As Object, ByVal e As GetWorkinDaysCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetReasonCompletedEventHandler(ByVal sender As Object, ByVal e As GetReasonCompletedEventArgs)
    
    ''' <summary>
    ''' Each delegate stands alone, so adding or removing one leaves the types of the others in this
    ''' namespace unchanged.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetEmpAbsentReconCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmpAbsentReconCompletedEventArgs)
    
End Namespace
