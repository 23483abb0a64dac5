' Declares one delegate type, FillGridCompletedEventHandler, whose handlers are Subs taking sender
' As Object and a FillGridCompletedEventArgs.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsQAParameter
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillGridCompletedEventHandler(ByVal sender As Object, ByVal e As FillGridCompletedEventArgs)
    
End Namespace
