' Declares seven delegate types for WsSAVQuantity completion-event handlers, each a Sub taking
' sender As Object and a dedicated arguments class.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsSAVQuantity
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillPlantCompletedEventHandler(ByVal sender As Object, ByVal e As FillPlantCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetStoreCompletedEventHandler(ByVal sender As Object, ByVal e As GetStoreCompletedEventArgs)
    
    ''' <summary>
    ''' FillProNReaNAR names its own delegate type, so a handler must take
    ''' FillProNReaNARCompletedEventArgs or omit both parameters.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillProNReaNARCompletedEventHandler(ByVal sender As Object, ByVal e As FillProNReaNARCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub OpenSamCompletedEventHandler(ByVal sender As Object, ByVal e As OpenSamCompletedEventArgs)
    
    ''' <summary>
    ''' Parameters are ByVal, so a handler that reassigns e changes only its own copy of the
    ''' reference.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    ''' <summary>
    ''' Validate here is separate from ValidateData in the salary namespaces; both the names and the
    ''' argument classes differ.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ValidateCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateCompletedEventArgs)
    
    ''' <summary>
    ''' The name is GetDocDat, not GetDocDate; this namespace declares only the shorter spelling.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetDocDatCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocDatCompletedEventArgs)
    
End Namespace
