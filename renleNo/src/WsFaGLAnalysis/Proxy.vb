' Declares delegate types for completion callbacks of System.Web.Services calls, grouped into
' namespaces; each delegate pairs an operation name with an args class named after the same
' operation. Every delegate has the same shape, sender As Object and e As the matching
' ...CompletedEventArgs, both passed ByVal. The types hold no state and impose no call order. They
' only fix the signature a handler must have before it is attached or wrapped with AddressOf. Many
' names recur across namespaces, and each occurrence is its own type bound to its own namespace's
' args class. Option Strict Off and Option Explicit On apply to this file only, so handler code in
' other files follows its own settings.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsFaGLAnalysis
    
    ''' <summary>
    ''' A handler for this type needs the parameter list (Object,
    ''' GetOutCustSuppDtlsCompletedEventArgs). Through AddressOf, VB's relaxed delegate conversion
    ''' also accepts a Sub whose e parameter is a wider type such as Object, or a Sub that takes no
    ''' parameters and ignores both arguments.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetOutCustSuppDtlsCompletedEventHandler(ByVal sender As Object, ByVal e As GetOutCustSuppDtlsCompletedEventArgs)
    
    ''' <summary>
    ''' GeneratedCodeAttribute on each declaration is metadata only and changes nothing at run time.
    ''' Code-analysis tools commonly use it to leave the marked type out of their checks.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetRCMDtlsCompletedEventHandler(ByVal sender As Object, ByVal e As GetRCMDtlsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GetTdsDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As GetTdsDetailsCompletedEventArgs)
    
    ''' <summary>
    ''' VB compares identifiers without regard to case, so adding
    ''' GetBillAdjstDataCompletedEventHandler to this namespace would be a duplicate declaration of
    ''' this type rather than a new one. The lower-case g is only the spelling kept in metadata.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub getBillAdjstDataCompletedEventHandler(ByVal sender As Object, ByVal e As getBillAdjstDataCompletedEventArgs)
    
    ''' <summary>
    ''' Combining two handlers of this type with [Delegate].Combine returns a new delegate whose
    ''' invocation list calls them in the order combined. The original delegate objects are never
    ''' modified.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub getBillDataCompletedEventHandler(ByVal sender As Object, ByVal e As getBillDataCompletedEventArgs)
    
    ''' <summary>
    ''' When a multicast instance of this delegate is invoked and one handler throws, handlers later
    ''' in the list do not run. The exception reaches the code that invoked the delegate.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub getSTaxDataCompletedEventHandler(ByVal sender As Object, ByVal e As getSTaxDataCompletedEventArgs)
End Namespace

Namespace WsFaGridCtrl
    
    ''' <summary>
    ''' The e parameter's class name is looked up starting from inside WsFaGridCtrl, so a same-named
    ''' class in this namespace wins over one brought in only by Imports.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillAccTypeCompletedEventHandler(ByVal sender As Object, ByVal e As FillAccTypeCompletedEventArgs)
    
    ''' <summary>
    ''' RemoveHandler detaches a handler of this type only when given a delegate for the same method
    ''' on the same target instance that was attached. A delegate built from another instance's
    ''' method leaves the original subscription in place.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetMainAccountsCompletedEventHandler(ByVal sender As Object, ByVal e As GetMainAccountsCompletedEventArgs)
    
    ''' <summary>
    ''' WsGRNDetails also declares getParameterValueCompletedEventHandler. The two are unrelated
    ''' types despite identical shape, so a variable of one cannot hold the other, though the same
    ''' method can be wrapped separately for each.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub getParameterValueCompletedEventHandler(ByVal sender As Object, ByVal e As getParameterValueCompletedEventArgs)
End Namespace

Namespace WsFaPurchaseBooking
    
    ''' <summary>
    ''' WsHFMPlanning, WsHfmCyclemaster and WsHfmImmunizationMaster each declare a
    ''' CmdSave_ClickCompletedEventHandler too. A file that imports more than one of these
    ''' namespaces must qualify the name, or the unqualified reference is reported as ambiguous.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' sender arrives as Object, so a handler that needs the calling object must convert it, by
    ''' DirectCast or CType under Option Strict On. An object of another runtime type makes that
    ''' conversion throw InvalidCastException.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub CmdUpdate_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdUpdate_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' References to FlxList_DblClickCompletedEventHandler may use any casing, but reflection and
    ''' metadata report the casing declared here. This matters to code that looks the type up by a
    ''' name string, since such lookups match case unless told otherwise.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub FlxList_DblClickCompletedEventHandler(ByVal sender As Object, ByVal e As FlxList_DblClickCompletedEventArgs)
    
    ''' <summary>
    ''' FrmPurchaseBooking_Load and frmPurchaseBookingDtls_Load differ by more than case, so both
    ''' coexist in this namespace as unrelated types, each tied to its own args class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub FrmPurchaseBooking_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As FrmPurchaseBooking_LoadCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub GetAddressCompletedEventHandler(ByVal sender As Object, ByVal e As GetAddressCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub GetCreditPCompletedEventHandler(ByVal sender As Object, ByVal e As GetCreditPCompletedEventArgs)
    
    ''' <summary>
    ''' WsHFMPlanning has CmdFind_clickCompletedEventHandler, which differs from this name only by
    ''' case. They coexist because they sit in different namespaces; moving either into the other's
    ''' namespace would make them one duplicate name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub cmdFind_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdFind_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub cmdViewGrn_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdViewGrn_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub cmdViewItems_clickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdViewItems_clickCompletedEventArgs)
    
    ''' <summary>
    ''' cmdView_click, cmdViewGrn_Click and cmdViewItems_click share a prefix but are three
    ''' unrelated types. Attaching a handler written for one to another fails at compile time
    ''' because the args classes differ.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub cmdView_clickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdView_clickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1087.0")>  _
    Public Delegate Sub frmPurchaseBookingDtls_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmPurchaseBookingDtls_LoadCompletedEventArgs)
End Namespace

Namespace WsFaVoucherImport
    
    ''' <summary>
    ''' FillComboCompletedEventHandler also appears in WsFormulation and WsGrnDefinition. Each is
    ''' bound to the FillComboCompletedEventArgs of its own namespace, so none can replace another.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FillComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub cmdImport_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdImport_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' Nothing in these declarations links cmdValidate_Click to cmdImport_Click or fixes an order
    ''' between them. Any required sequence is up to the code that issues the calls and receives
    ''' these callbacks.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub cmdValidate_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdValidate_ClickCompletedEventArgs)
End Namespace

Namespace WsFormulation
    
    ''' <summary>
    ''' A lambda can serve as the handler, for example Sub(s, e) with no type annotations. VB infers
    ''' s As Object and e As ApproveFormulationCompletedEventArgs from this delegate's signature
    ''' when the target type is known.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub ApproveFormulationCompletedEventHandler(ByVal sender As Object, ByVal e As ApproveFormulationCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillComboCompletedEventArgs)
    
    ''' <summary>
    ''' InsertDataCompletedEventHandler is declared in ten namespaces in this file, from
    ''' WsFormulation to WsLeaveReconcilation. The simple name never identifies which one a handler
    ''' binds to; only the namespace does.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenFormulationCompletedEventHandler(ByVal sender As Object, ByVal e As OpenFormulationCompletedEventArgs)
    
    ''' <summary>
    ''' An Imports alias for this namespace lets one file write the alias plus
    ''' UpdateDataCompletedEventHandler beside another namespace's type of the same name, without
    ''' spelling out either full name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
End Namespace

Namespace WsGRN
    
    ''' <summary>
    ''' CmdDelete_ClickCompletedEventHandler also exists in WsLeaveReconcilation, so code handling
    ''' both must name each through its namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub CmdDelete_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdDelete_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub ExistCaptInvGRNNoCompletedEventHandler(ByVal sender As Object, ByVal e As ExistCaptInvGRNNoCompletedEventArgs)
    
    ''' <summary>
    ''' ExistCaptInvGRNNo and ExistSTMNo callbacks look alike but are different delegate types with
    ''' different args classes, so a variable of one type cannot be assigned an instance of the
    ''' other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub ExistSTMNoCompletedEventHandler(ByVal sender As Object, ByVal e As ExistSTMNoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub FillCurrentLocationCompletedEventHandler(ByVal sender As Object, ByVal e As FillCurrentLocationCompletedEventArgs)
    
    ''' <summary>
    ''' FillLocation and FillCurrentLocation are separate delegates. A single method serving both
    ''' must declare e as Object, or as another type both args classes convert to, which relaxed
    ''' delegate conversion then accepts for either.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub FillLocationCompletedEventHandler(ByVal sender As Object, ByVal e As FillLocationCompletedEventArgs)
    
    ''' <summary>
    ''' WsGRNCenvat declares a FillSuppliersCompletedEventHandler with the same shape, but the two
    ''' are distinct types. [Delegate].Combine rejects mixing them because combined delegates must
    ''' share one exact type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub FillSuppliersCompletedEventHandler(ByVal sender As Object, ByVal e As FillSuppliersCompletedEventArgs)
    
    ''' <summary>
    ''' Renaming any delegate here means updating every declaration, AddHandler site and field that
    ''' names it. VB forgives differences of case in those references, but not of spelling.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub FillTranspoterCompletedEventHandler(ByVal sender As Object, ByVal e As FillTranspoterCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub GetCaptInvDCDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetCaptInvDCDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub GetCaptInvDetailDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetCaptInvDetailDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub GetGRNTypeCompletedEventHandler(ByVal sender As Object, ByVal e As GetGRNTypeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub GetGrnStatusCompletedEventHandler(ByVal sender As Object, ByVal e As GetGrnStatusCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub GetGrnStatusOnDeleteCompletedEventHandler(ByVal sender As Object, ByVal e As GetGrnStatusOnDeleteCompletedEventArgs)
    
    ''' <summary>
    ''' An event declared with this type is Nothing until a handler is added, and RaiseEvent skips
    ''' the call in that case. Invoking a plain variable of this type that is still Nothing throws
    ''' NullReferenceException instead.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub GetNewIDCompletedEventHandler(ByVal sender As Object, ByVal e As GetNewIDCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub GetSTMDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetSTMDataCompletedEventArgs)
    
    ''' <summary>
    ''' GetSTMData and GetSTMDetailData callbacks are separate types, and receiving one says nothing
    ''' about whether the other has arrived. Code that needs both results must track each completion
    ''' itself.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub GetSTMDetailDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetSTMDetailDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub InsertSTMDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertSTMDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub OpenGRNDataCompletedEventHandler(ByVal sender As Object, ByVal e As OpenGRNDataCompletedEventArgs)
    
    ''' <summary>
    ''' An instance of this delegate holds a target object and a method. Keeping a delegate to an
    ''' instance method keeps that instance reachable for as long as the delegate is.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub OpenProcGRNCaptiveDetailDataCompletedEventHandler(ByVal sender As Object, ByVal e As OpenProcGRNCaptiveDetailDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub getPermitNoCompletedEventHandler(ByVal sender As Object, ByVal e As getPermitNoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub openGRNDetailDataCompletedEventHandler(ByVal sender As Object, ByVal e As openGRNDetailDataCompletedEventArgs)
    
End Namespace

Namespace WsGRNApproval
    
    ''' <summary>
    ''' Both parameters are passed ByVal, so a handler that reassigns sender or e changes only its
    ''' own copy of the reference. Changes made through e to the args object are still seen by later
    ''' handlers in the same invocation, which receive the same object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillCombosCompletedEventHandler(ByVal sender As Object, ByVal e As FillCombosCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetQAParameterCompletedEventHandler(ByVal sender As Object, ByVal e As GetQAParameterCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetSampledItemsCompletedEventHandler(ByVal sender As Object, ByVal e As GetSampledItemsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetSamplingQtyCompletedEventHandler(ByVal sender As Object, ByVal e As GetSamplingQtyCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
End Namespace

Namespace WsGRNCenvat
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub FillSuppliersCompletedEventHandler(ByVal sender As Object, ByVal e As FillSuppliersCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub GetSampledItemsCompletedEventHandler(ByVal sender As Object, ByVal e As GetSampledItemsCompletedEventArgs)
    
    ''' <summary>
    ''' This namespace's InsertDataCompletedEventHandler takes the InsertDataCompletedEventArgs
    ''' resolved inside WsGRNCenvat. A handler reused from another namespace's InsertData callback
    ''' must accept this namespace's args class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub UpdateInvDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateInvDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub getCenvatCompletedEventHandler(ByVal sender As Object, ByVal e As getCenvatCompletedEventArgs)
    
End Namespace

Namespace WsGRNDetails
    
    ''' <summary>
    ''' Delegate types cannot be inherited from, so adding behavior around FillBasicRate callbacks
    ''' means wrapping the handler method, not subclassing this type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillBasicRateCompletedEventHandler(ByVal sender As Object, ByVal e As FillBasicRateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillCombosCompletedEventHandler(ByVal sender As Object, ByVal e As FillCombosCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillCurrencyFieldsCompletedEventHandler(ByVal sender As Object, ByVal e As FillCurrencyFieldsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillItemNoCompletedEventHandler(ByVal sender As Object, ByVal e As FillItemNoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillPOAmendNoCompletedEventHandler(ByVal sender As Object, ByVal e As FillPOAmendNoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillPONumberCompletedEventHandler(ByVal sender As Object, ByVal e As FillPONumberCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillPharmaGroupsCompletedEventHandler(ByVal sender As Object, ByVal e As FillPharmaGroupsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillProcessDCCompletedEventHandler(ByVal sender As Object, ByVal e As FillProcessDCCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub FillSTMItemNoCompletedEventHandler(ByVal sender As Object, ByVal e As FillSTMItemNoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetManufAddrCompletedEventHandler(ByVal sender As Object, ByVal e As GetManufAddrCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetMaxToleranceCompletedEventHandler(ByVal sender As Object, ByVal e As GetMaxToleranceCompletedEventArgs)
    
    ''' <summary>
    ''' Attaching the same method twice puts it in the invocation list twice, and it runs twice per
    ''' invocation. One RemoveHandler removes only a single occurrence.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetPOQuantityCompletedEventHandler(ByVal sender As Object, ByVal e As GetPOQuantityCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetStoreCompletedEventHandler(ByVal sender As Object, ByVal e As GetStoreCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub GetUoM_And_ConvFactorCompletedEventHandler(ByVal sender As Object, ByVal e As GetUoM_And_ConvFactorCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")>  _
    Public Delegate Sub getParameterValueCompletedEventHandler(ByVal sender As Object, ByVal e As getParameterValueCompletedEventArgs)
    
End Namespace

Namespace WsGRNSampling
    
    ''' <summary>
    ''' These are non-generic delegates, so the variance that lets one Action(Of T) stand in for
    ''' another does not apply. Moving a handler between two of these types always means creating a
    ''' new delegate from the method.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CheckArNoExistsCompletedEventHandler(ByVal sender As Object, ByVal e As CheckArNoExistsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillGridCompletedEventHandler(ByVal sender As Object, ByVal e As FillGridCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FrmGRNSampling_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As FrmGRNSampling_LoadCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetPharmaGroupsCompletedEventHandler(ByVal sender As Object, ByVal e As GetPharmaGroupsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateResamplingQtyCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateResamplingQtyCompletedEventArgs)
    
End Namespace

Namespace WsGrnDefinition
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0")>  _
    Public Delegate Sub FillComboCompletedEventHandler(ByVal sender As Object, ByVal e As FillComboCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0")>  _
    Public Delegate Sub FindDataCompletedEventHandler(ByVal sender As Object, ByVal e As FindDataCompletedEventArgs)
    
    ''' <summary>
    ''' FindData and FindData_List are separate types with separate args classes. The _List suffix
    ''' is part of the name and links the two in no way the compiler sees.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0")>  _
    Public Delegate Sub FindData_ListCompletedEventHandler(ByVal sender As Object, ByVal e As FindData_ListCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0")>  _
    Public Delegate Sub GetProductInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductInfoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0")>  _
    Public Delegate Sub IsCodeExistCompletedEventHandler(ByVal sender As Object, ByVal e As IsCodeExistCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
End Namespace

Namespace WsHFMPlanning
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdFind_clickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdFind_clickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' cmdApply_click1 and cmdApply_click are distinct types despite the shared stem. The trailing
    ''' 1 is part of the identifier, and neither delegate converts to the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdApply_click1CompletedEventHandler(ByVal sender As Object, ByVal e As cmdApply_click1CompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdApply_clickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdApply_clickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub cmdOK_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As cmdOK_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub dgrdFind_DoubleClickCompletedEventHandler(ByVal sender As Object, ByVal e As dgrdFind_DoubleClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub frmFilter_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmFilter_LoadCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub frmPlanning_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmPlanning_LoadCompletedEventArgs)
    
End Namespace

Namespace WsHfmActivitySchedule
    
    ''' <summary>
    ''' This is the only delegate in WsHfmActivitySchedule, with the same sender-and-args shape as
    ''' every other declaration in this file.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub FillGroupCompletedEventHandler(ByVal sender As Object, ByVal e As FillGroupCompletedEventArgs)
    
End Namespace

Namespace WsHfmCyclemaster
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' CmdView_click1 and CmdView_click follow the same numbered-suffix pattern as WsHFMPlanning's
    ''' cmdApply pair and are likewise two unrelated types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdView_click1CompletedEventHandler(ByVal sender As Object, ByVal e As CmdView_click1CompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdView_clickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdView_clickCompletedEventArgs)
    
    ''' <summary>
    ''' findCompletedEventHandler and frmFaCharges_LoadCompletedEventHandler recur under the same
    ''' names in WsHfmImmunizationMaster, so files using both namespaces must qualify these names
    ''' too.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub findCompletedEventHandler(ByVal sender As Object, ByVal e As findCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub frmFaCharges_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmFaCharges_LoadCompletedEventArgs)
    
End Namespace

Namespace WsHfmHorseGrpmstr
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    ''' <summary>
    ''' OpenDataAct and OpenData are separate types here. OpenDataCompletedEventHandler is also
    ''' declared in WsHfmHorseMaster and WsISTM, each tied to its own namespace's args class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenDataActCompletedEventHandler(ByVal sender As Object, ByVal e As OpenDataActCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenDataCompletedEventHandler(ByVal sender As Object, ByVal e As OpenDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
End Namespace

Namespace WsHfmHorseMaster
    
    ''' <summary>
    ''' This namespace declares the same InsertData, OpenData and UpdateData names as
    ''' WsHfmHorseGrpmstr, without OpenDataAct. Despite the matching names, none of these types is
    ''' interchangeable with its counterpart there.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenDataCompletedEventHandler(ByVal sender As Object, ByVal e As OpenDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
End Namespace

Namespace WsHfmImmunizationMaster
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdSave_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdSave_ClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub findCompletedEventHandler(ByVal sender As Object, ByVal e As findCompletedEventArgs)
    
    ''' <summary>
    ''' find and findclick are distinct names, not case variants of each other, so both fit in
    ''' WsHfmImmunizationMaster. A handler must be typed for the one whose args class it expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub findclickCompletedEventHandler(ByVal sender As Object, ByVal e As findclickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub frmFaCharges_LoadCompletedEventHandler(ByVal sender As Object, ByVal e As frmFaCharges_LoadCompletedEventArgs)
    
End Namespace

Namespace WsISTM
    
    ''' <summary>
    ''' The Method and Target properties of an instance of this type show which method and object it
    ''' will call. This helps when tracing which handler received a completion.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub FillProNArCompletedEventHandler(ByVal sender As Object, ByVal e As FillProNArCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub FillStoreCompletedEventHandler(ByVal sender As Object, ByVal e As FillStoreCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub OpenDataCompletedEventHandler(ByVal sender As Object, ByVal e As OpenDataCompletedEventArgs)
    
End Namespace

Namespace WsIndentInquiry
    
    ''' <summary>
    ''' Handlers of this type run on whatever thread invokes the delegate. The declaration decides
    ''' nothing about threading, so whether a handler may touch UI state depends on how the caller
    ''' raises it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub Check_Valid_CQCCompletedEventHandler(ByVal sender As Object, ByVal e As Check_Valid_CQCCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetDateCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetProductCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetProductTypeCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductTypeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub OpenIndentCompletedEventHandler(ByVal sender As Object, ByVal e As OpenIndentCompletedEventArgs)
    
End Namespace

Namespace WsLeaveReconcilation
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub CmdDelete_ClickCompletedEventHandler(ByVal sender As Object, ByVal e As CmdDelete_ClickCompletedEventArgs)
    
    ''' <summary>
    ''' These delegates are Subs, so invoking a combined instance returns nothing. Every handler's
    ''' effect comes only through side effects or through changes to the shared args object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub DocSubmitCompletedEventHandler(ByVal sender As Object, ByVal e As DocSubmitCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetEmpAbsentReconCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmpAbsentReconCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetEmpDtlsCompletedEventHandler(ByVal sender As Object, ByVal e As GetEmpDtlsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDataCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetFindDblClickCompletedEventHandler(ByVal sender As Object, ByVal e As GetFindDblClickCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetGroupCompletedEventHandler(ByVal sender As Object, ByVal e As GetGroupCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetMonthCompletedEventHandler(ByVal sender As Object, ByVal e As GetMonthCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetReasonCompletedEventHandler(ByVal sender As Object, ByVal e As GetReasonCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetWorkinDaysCompletedEventHandler(ByVal sender As Object, ByVal e As GetWorkinDaysCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetYearCompletedEventHandler(ByVal sender As Object, ByVal e As GetYearCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub InsertDataCompletedEventHandler(ByVal sender As Object, ByVal e As InsertDataCompletedEventArgs)
    
    ''' <summary>
    ''' UpdateDataCompletedEventHandler appears here and in six other namespaces. Each copy is
    ''' checked against its own args class when a method is bound with AddressOf, so one method
    ''' cannot satisfy all seven unless its e parameter is widened.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub UpdateDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataCompletedEventArgs)
    
End Namespace

Namespace WsLoginData
    
    ''' <summary>
    ''' This is the last namespace in the file. Its five delegates, GetAccPeriod through
    ''' GetCurrency, share the same shape and are independent of one another, and nothing here
    ''' orders their completions.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetAccPeriodCompletedEventHandler(ByVal sender As Object, ByVal e As GetAccPeriodCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetAllParameterCompletedEventHandler(ByVal sender As Object, ByVal e As GetAllParameterCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetAutoDocumentNumberCompletedEventHandler(ByVal sender As Object, ByVal e As GetAutoDocumentNumberCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetCompanyInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetCompanyInfoCompletedEventArgs)
    
    ''' <summary>
    ''' Adding a further operation means a new delegate of this same two-parameter form with its own
    ''' ...CompletedEventArgs class. That class must be declared in this namespace or be reachable
    ''' from it for the declaration to compile.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440")>  _
    Public Delegate Sub GetCurrencyCompletedEventHandler(ByVal sender As Object, ByVal e As GetCurrencyCompletedEventArgs)
    
End Namespace
