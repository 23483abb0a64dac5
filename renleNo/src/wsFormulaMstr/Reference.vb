' Declares four completion handler delegates for the wsFormulaMstr namespace. Each is a Sub over
' the sender as Object and an args object tied to one operation, so every completion has its own
' type. The namespace keeps these apart from the same-named save and find handler types declared
' in other namespaces of the program.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsFormulaMstr
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub dgrdFind_CellclickCompletedEventHandler(ByVal sender As Object, ByVal e As dgrdFind_CellclickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdFind_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdFind_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub ListinputsCompletedEventHandler(ByVal sender As Object, ByVal e As ListinputsCompletedEventArgs)
    
End Namespace
