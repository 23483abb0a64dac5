' Declares seven completion handler delegates for the wsLocation namespace, from FillCombos
' through openLocations_List. Each is a Sub over the sender as Object and an operation-specific
' args type, so each operation's completion is a separate type. None of these delegates returns a
' value, so a handler receives everything it can use through that args object.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsLocation
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillCombosCompletedEventHandler(ByVal sender As Object, ByVal e As FillCombosCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetCompanyInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetCompanyInfoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub IsLocationExistCompletedEventHandler(ByVal sender As Object, ByVal e As IsLocationExistCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
    ''' <summary>
    ''' openLocations and openLocations_List are two distinct delegate types. A method that matches
    ''' one signature does not match the other, because their args types differ.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub openLocationsCompletedEventHandler(ByVal sender As Object, ByVal e As openLocationsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub openLocations_ListCompletedEventHandler(ByVal sender As Object, ByVal e As openLocations_ListCompletedEventArgs)
    
End Namespace
