' Declares four completion handler delegates for the wsPlanningNew namespace, each a Sub over the
' sender as Object and an operation-specific args object. Since none returns a value, everything a
' handler learns about a finished call comes through that args object. The types here are
' independent of the similarly shaped ones in other namespaces.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsPlanningNew
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub FillBomCompletedEventHandler(ByVal sender As Object, ByVal e As FillBomCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub FillComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub FillProductCompletedEventHandler(ByVal sender As Object, ByVal e As FillProductCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub InsertBMRPlanDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertBMRPlanDataCompletedEventArgs)
    
End Namespace
