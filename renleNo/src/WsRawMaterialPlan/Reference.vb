' Declares ten delegate types for handlers of WsRawMaterialPlan completion events, each a Sub
' taking sender As Object and an arguments object for one operation. The three Is...Exists
' delegates share one shape yet remain separate types, as do ExplodeBOM and PM_ExplodeBOM. Handler
' wiring must therefore name the exact one.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsRawMaterialPlan
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub InsertRMCompletedEventHandler(ByVal sender As Object, ByVal e As InsertRMCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub GetOpStockCompletedEventHandler(ByVal sender As Object, ByVal e As GetOpStockCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub FillComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillComboCompletedEventArgs)
    
    ''' <summary>
    ''' IsProductionPlanExists, IsRawPlanExists and IsBulkPlanExists each take a different argument
    ''' class. One method serving all three must omit its parameters or take a type that all three
    ''' widen to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub IsProductionPlanExistsCompletedEventHandler(ByVal sender As Object, ByVal e As IsProductionPlanExistsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub ListRawPlanCompletedEventHandler(ByVal sender As Object, ByVal e As ListRawPlanCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub IsRawPlanExistsCompletedEventHandler(ByVal sender As Object, ByVal e As IsRawPlanExistsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub IsBulkPlanExistsCompletedEventHandler(ByVal sender As Object, ByVal e As IsBulkPlanExistsCompletedEventArgs)
    
    ''' <summary>
    ''' ExplodeBOM and PM_ExplodeBOM next are unrelated types despite the shared stem.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub ExplodeBOMCompletedEventHandler(ByVal sender As Object, ByVal e As ExplodeBOMCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub PM_ExplodeBOMCompletedEventHandler(ByVal sender As Object, ByVal e As PM_ExplodeBOMCompletedEventArgs)
    
    ''' <summary>
    ''' Parameters are ByVal, so reassigning e in a handler does not affect the object that other
    ''' subscribers receive.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0")>  _
    Public Delegate Sub RMPlanDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As RMPlanDetailsCompletedEventArgs)
    
End Namespace
