' Declares eight completion handler delegates for the wsPreSalaryProcess_New namespace, each a Sub
' that takes the sender as Object and an args object specific to one operation. Seven of the eight
' names also occur in wsLeaveReconcilation_New. The namespaces make them separate types that do
' not convert into one another.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsPreSalaryProcess_New
    
    ''' <summary>
    ''' If both namespaces are imported into one file, an unqualified DocSubmitCompletedEventHandler
    ''' is ambiguous and will not build, so qualify it with wsPreSalaryProcess_New.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub DocSubmitCompletedEventHandler(ByVal sender As Object, ByVal e As DocSubmitCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDblClickCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDblClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdDelete_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdDelete_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetEmpDtlsCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmpDtlsCompletedEventArgs)
    
    ''' <summary>
    ''' GetEndDate is the one completion here without a same-named counterpart in
    ''' wsLeaveReconcilation_New.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetEndDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetEndDateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetReasonCompletedEventHandler(ByVal sender As Object, ByVal e As GetReasonCompletedEventArgs)
    
End Namespace
