' Declares twenty delegate types that WsPurchaseOrder code uses as event handler signatures, each
' a Sub taking sender As Object and a dedicated ...CompletedEventArgs argument. The raiser
' supplies both values, and the delegate adds no behavior of its own. Names such as
' Doc_Status_Update, GetDocDate, GetDocDat, InsertData, UpdateData and CheckUniqueRecord recur in
' sibling namespaces. Each occurrence is a separate type, so files importing more than one of
' those namespaces must qualify these names.
Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsPurchaseOrder
    
    ''' <summary>
    ''' OpenOrder and OpenOrderFind next are separate types with separate argument classes, so a
    ''' handler for one does not fit the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub OpenOrderCompletedEventHandler(ByVal sender As Object, ByVal e As OpenOrderCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub OpenOrderFindCompletedEventHandler(ByVal sender As Object, ByVal e As OpenOrderFindCompletedEventArgs)
    
    ''' <summary>
    ''' Both parameters are ByVal, so reassigning sender or e inside a handler does not change the
    ''' references that the raiser or later handlers see.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub Doc_Status_UpdateCompletedEventHandler(ByVal sender As Object, ByVal e As Doc_Status_UpdateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetAddressCompletedEventHandler(ByVal sender As Object, ByVal e As GetAddressCompletedEventArgs)
    
    ''' <summary>
    ''' GetProdType, GetProduct and GetProductList have near-identical names but distinct argument
    ''' classes, so check the suffix when attaching a handler.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetProdTypeCompletedEventHandler(ByVal sender As Object, ByVal e As GetProdTypeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetProductCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetQuotationCompletedEventHandler(ByVal sender As Object, ByVal e As GetQuotationCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetIsStandardRequiredCompletedEventHandler(ByVal sender As Object, ByVal e As GetIsStandardRequiredCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetStandardCompletedEventHandler(ByVal sender As Object, ByVal e As GetStandardCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetProductListCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductListCompletedEventArgs)
    
    ''' <summary>
    ''' The lower-case leading g is only a spelling difference, since VB resolves
    ''' getSupplierCompletedEventHandler and GetSupplierCompletedEventHandler to the same
    ''' identifier.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub getSupplierCompletedEventHandler(ByVal sender As Object, ByVal e As getSupplierCompletedEventArgs)
    
    ''' <summary>
    ''' GetDocDate and GetDocDat below are two types despite differing by one letter, so confirm
    ''' which event a handler is wired to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetDocDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocDateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetDocDatCompletedEventHandler(ByVal sender As Object, ByVal e As GetDocDatCompletedEventArgs)
    
    ''' <summary>
    ''' InsertData, InsertAmendedData and UpdateData each get their own delegate. One shared handler
    ''' must declare no parameters or a second parameter type that all three argument classes widen
    ''' to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub InsertAmendedDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertAmendedDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
    ''' <summary>
    ''' It is distinct from WsPurchaseQuotation's CheckUniqueRecordCompletedEventHandler even though
    ''' the signature reads the same.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub CheckUniqueRecordCompletedEventHandler(ByVal sender As Object, ByVal e As CheckUniqueRecordCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub CreatedByCompletedEventHandler(ByVal sender As Object, ByVal e As CreatedByCompletedEventArgs)
    
    ''' <summary>
    ''' Like every delegate it is multicast: combined handlers run in order, and an exception from
    ''' one keeps the rest from running.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub ApproveOrderCompletedEventHandler(ByVal sender As Object, ByVal e As ApproveOrderCompletedEventArgs)
    
End Namespace
