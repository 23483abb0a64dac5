' Declares six completion handler delegates for the wsPackPlan namespace. Each is a Sub over the
' sender as Object and an args object tied to a single operation, so the build rejects attaching a
' handler to the wrong completion. Four of the six names repeat in wsPlanningDRP, yet the two sets
' are unrelated types.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsPackPlan
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdApprove_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdApprove_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub ValidateCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdFind_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdFind_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' A handler bound to wsPlanningDRP.gridLoadCompletedEventHandler cannot be attached here,
    ''' because its args type differs even though the names match.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub gridLoadCompletedEventHandler(ByVal sender As Object, ByVal e As gridLoadCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub frmProductQty_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmProductQty_LoadCompletedEventArgs)
    
End Namespace
