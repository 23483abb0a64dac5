' Declares five delegate types for WsRoadPermit completion-event handlers, each a Sub receiving
' sender As Object and an arguments object for one operation.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsRoadPermit
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub DetailsCompletedEventHandler(ByVal sender As Object, ByVal e As DetailsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDataCompletedEventArgs)
    
    ''' <summary>
    ''' CheckPermitNo has its own argument class, so a handler written for Details or GetFindData
    ''' does not fit here as is.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CheckPermitNoCompletedEventHandler(ByVal sender As Object, ByVal e As CheckPermitNoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    ''' <summary>
    ''' InsertData and UpdateData are separate types. One method can serve both only by omitting its
    ''' parameters or by taking a type that both argument classes widen to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
End Namespace
