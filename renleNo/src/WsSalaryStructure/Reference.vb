' Declares ten delegate types for WsSalaryStructure completion-event handlers, each a Sub with
' sender As Object and an arguments object for one operation. Nine of the names also appear in
' WsSalaryStructureMapping. Each namespace's delegates are still separate types, so code importing
' both must qualify them. Option Strict Off here affects this file only.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsSalaryStructure
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetListDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetListDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetEmpCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmpCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetChargesCompletedEventHandler(ByVal sender As Object, ByVal e As GetChargesCompletedEventArgs)
    
    ''' <summary>
    ''' GetGrpEffcDate and the later GetRecEffDate have different argument classes, so their
    ''' handlers are not interchangeable.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetGrpEffcDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetGrpEffcDateCompletedEventArgs)
    
    ''' <summary>
    ''' GetRecEffDate exists in this namespace but not in WsSalaryStructureMapping.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetRecEffDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetRecEffDateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub ValidateDataCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetGrpNameCompletedEventHandler(ByVal sender As Object, ByVal e As GetGrpNameCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDblClickCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDblClickCompletedEventArgs)
    
    ''' <summary>
    ''' InsertData and UpdateData take separate argument classes. One handler for both must omit its
    ''' parameters or accept a type that both widen to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
End Namespace
