' Declares ten delegate types for WsSalaryStructureMapping completion-event handlers, each a Sub
' taking sender As Object and its own arguments class. The set mirrors WsSalaryStructure's, except
' that GetChargeData replaces GetRecEffDate. Every shared name is still a distinct type in each
' namespace, so files importing both need qualified names.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsSalaryStructureMapping
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetListDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetListDataCompletedEventArgs)
    
    ''' <summary>
    ''' The same-named GetEmp delegate in WsSalaryStructure is a different type, and a variable of
    ''' one cannot hold the other without conversion.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetEmpCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmpCompletedEventArgs)
    
    ''' <summary>
    ''' GetCharges and GetChargeData are separate delegates here with different argument classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetChargesCompletedEventHandler(ByVal sender As Object, ByVal e As GetChargesCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetGrpEffcDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetGrpEffcDateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub ValidateDataCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetGrpNameCompletedEventHandler(ByVal sender As Object, ByVal e As GetGrpNameCompletedEventArgs)
    
    ''' <summary>
    ''' A GetFindDblClick handler receives GetFindDblClickCompletedEventArgs, and it must convert
    ''' sender before using it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDblClickCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDblClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetChargeDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetChargeDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    ''' <summary>
    ''' If several handlers are combined, they run in order and an exception from one skips the
    ''' rest.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
End Namespace
