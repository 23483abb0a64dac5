' Declares three completion handler delegates for the wsFaMatching namespace, each a Sub over the
' sender as Object and an operation-specific args type. CmdSave_Click and CmdSave_Click_New get
' separate types, so a handler written for one does not fit the other. Same-named types in other
' namespaces stay distinct from these.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsFaMatching
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CmdSave_Click_NewCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_Click_NewCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub frmFaMatching_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmFaMatching_LoadCompletedEventArgs)
    
End Namespace
