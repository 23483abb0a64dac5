' Declares six completion handler delegates for the wsMonthClose namespace, each a Sub that takes
' the sender as Object and an args object specific to one operation. Code that handles these
' completions reads outcome and data from the args object alone. Identically named delegate types
' in other namespaces are separate types and do not interchange with these.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsMonthClose
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub FillLocCompletedEventHandler(ByVal sender As Object, ByVal e As FillLocCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub FillYearCompletedEventHandler(ByVal sender As Object, ByVal e As FillYearCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub GetMonthsDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As GetMonthsDetailsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub CheckDateCompletedEventHandler(ByVal sender As Object, ByVal e As CheckDateCompletedEventArgs)
    
    ''' <summary>
    ''' Visual Basic ignores case in identifiers, so this lower-case name would clash with an
    ''' UpdateDataCompletedEventHandler declared in the same namespace. The ones elsewhere are kept
    ''' distinct only by their namespaces.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub updateDataCompletedEventHandler(ByVal sender As Object, ByVal e As updateDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub ChangeMonthCompletedEventHandler(ByVal sender As Object, ByVal e As ChangeMonthCompletedEventArgs)
    
End Namespace
