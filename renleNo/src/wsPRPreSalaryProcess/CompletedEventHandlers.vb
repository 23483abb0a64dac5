Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsPRPreSalaryProcess
    
    ''' <summary>
    ''' Read the CmdDelete_Click outcome only after checking e.Error and e.Cancelled.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdDelete_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdDelete_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' DocSubmit, InsertData and GetEmpDtls share names with wsPreSalaryProcess_New and
    ''' wsLeaveReconcilation_New, but each namespace defines its own args types, so handlers are not
    ''' interchangeable.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub DocSubmitCompletedEventHandler(ByVal sender As Object, ByVal e As DocSubmitCompletedEventArgs)
    
    ''' <summary>
    ''' Handlers for GetEmpDtls completion get the raising object as sender and a
    ''' GetEmpDtlsCompletedEventArgs carrying that call's outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetEmpDtlsCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmpDtlsCompletedEventArgs)
    
    ''' <summary>
    ''' GetFindData and GetFindDblClick each have their own args type, so one method with a specific
    ''' args parameter cannot serve both events.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDataCompletedEventArgs)
    
    ''' <summary>
    ''' Like every handler here it returns nothing, so any data from the call reaches subscribers
    ''' only through the args object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDblClickCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDblClickCompletedEventArgs)
    
    ''' <summary>
    ''' When GetReason completion is raised, every handler attached to this delegate runs in turn
    ''' with the same sender and args instance.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetReasonCompletedEventHandler(ByVal sender As Object, ByVal e As GetReasonCompletedEventArgs)
    
    ''' <summary>
    ''' Changing a parameter type here breaks each method already attached to InsertData completion,
    ''' since handler signatures must match this one.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
End Namespace
