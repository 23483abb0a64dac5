' Declares nine completion handler delegates for the wsQCAnalysis namespace. Each is a Sub that
' gets the sender as Object and an args object specific to one operation, so every completion has
' its own type. No delegate here returns a value, so handlers take all results from the args
' object.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsQCAnalysis
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdViewdtls_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdViewdtls_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' wsLocation also declares a FillCombosCompletedEventHandler with the same shape. The two are
    ''' unrelated types, and code that imports both namespaces must qualify the name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillCombosCompletedEventHandler(ByVal sender As Object, ByVal e As FillCombosCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub fillInputsCompletedEventHandler(ByVal sender As Object, ByVal e As fillInputsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetSampledItemsCompletedEventHandler(ByVal sender As Object, ByVal e As GetSampledItemsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdUpdateArnoCompletedEventHandler(ByVal sender As Object, ByVal e As cmdUpdateArnoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdSaveclickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdSaveclickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetSubPharmaDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As GetSubPharmaDetailsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdapproveView_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdapproveView_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' The names are used as they stand, mixed casing included. Because Visual Basic ignores case,
    ''' a second declaration here that differed only in case from ApprovePRod would clash in this
    ''' namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub ApprovePRodCompletedEventHandler(ByVal sender As Object, ByVal e As ApprovePRodCompletedEventArgs)
    
End Namespace
