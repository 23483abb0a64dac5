' Declares six completion handler delegates for the wsPlanningDRP namespace. Each is a Sub that
' takes the sender as Object and an args object whose type belongs to one operation, so a handler
' fits exactly one completion. Four of the names also appear in wsPackPlan, where they are
' separate, non-interchangeable types.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsPlanningDRP
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub ValidateCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdFind_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdFind_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' Through relaxed delegate conversion, a handler may declare e As Object or drop both
    ''' parameters. If it takes Object, it must cast to reach the args members, unless it relies on
    ''' late binding under Option Strict Off.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub dgList_CellDoubleClickCompletedEventHandler(ByVal sender As Object, ByVal e As dgList_CellDoubleClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub gridLoadCompletedEventHandler(ByVal sender As Object, ByVal e As gridLoadCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub frmPlanningDRP_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmPlanningDRP_LoadCompletedEventArgs)
    
End Namespace
