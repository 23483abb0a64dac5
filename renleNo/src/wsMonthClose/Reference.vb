' Client-side proxy for a SOAP web service with six operations: CheckDate, ChangeMonth,
' GetMonthsDetails, FillLoc, FillYear and updateData. Each operation can be called in three ways:
' blocking, through a Begin/End pair, or through an event-based Async call that reports back on a
' completed event. All of them send a positional argument array through the base
' SoapHttpClientProtocol and read the return value from element 0 of the results array. The
' endpoint URL comes from application settings. The URL and UseDefaultCredentials properties share
' a flag that decides whether default credentials are dropped when the URL moves off localhost.
' The event-args classes at the end hold each async result until a handler reads it.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsMonthClose
    
    ''' <summary>
    ''' The binding attribute gives the SOAP binding name and namespace that every
    ''' SoapDocumentMethod attribute below repeats, so these namespaces must change together if the
    ''' service contract moves.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="wsMonthCloseSoap", [Namespace]:="http://tempuri.org/IBISERPWebServices/wsMonthClose")>  _
    Public Class wsMonthClose
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of the six callback fields is created lazily on the first event-based call for its
        ''' operation and reused for every later call, so each operation allocates at most one
        ''' delegate per proxy instance.
        ''' </summary>
        Private CheckDateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ChangeMonthOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetMonthsDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FillLocOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FillYearOperationCompleted As System.Threading.SendOrPostCallback
        
        Private updateDataOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False means UseDefaultCredentials was switched on only because the URL pointed at
        ''' localhost. True means a caller chose it, or the URL was never local. The Url setter
        ''' reads this flag to decide whether to turn default credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Builds the proxy against the URL held in application settings and picks the initial
        ''' credential mode from that URL.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This goes through the shadowed Url setter while MyBase.Url is still empty, so
            ' IsLocalFileSystemWebService returns false for the old value and the setter never
            ' clears credentials here.
            Me.Url = My.MySettings.Default.renleNo_wsMonthClose_wsMonthClose
            ' A URL on host localhost with a port of 1024 or higher gets the current user's
            ' default credentials.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This reset must come after the line above, because the shadowed
                ' UseDefaultCredentials setter has just set the flag to true. Clearing it marks
                ' the credentials as implicit, so a later move to a remote URL can drop them.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local URL the flag is set to true even though no credentials were
                ' chosen. Later Url changes then never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that moving from a local endpoint to a remote one can withdraw
        ''' implicitly granted credentials before the new address is stored.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold. For example, moving from localhost on port 8080
                ' to a remote host clears the credentials only if nobody set UseDefaultCredentials
                ' explicitly since construction. Moving from one localhost port to another leaves
                ' them alone.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes MyBase directly rather than through the shadowed property, so
                    ' the explicit flag stays false.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any outside assignment, true or false, is recorded as
        ''' explicit and is no longer overridden by the Url setter.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' The completed events are raised only by the event-based Async methods. Blocking calls
        ''' and Begin/End calls never raise them.
        ''' </summary>
        Public Event CheckDateCompleted As CheckDateCompletedEventHandler
        
        Public Event ChangeMonthCompleted As ChangeMonthCompletedEventHandler
        
        Public Event GetMonthsDetailsCompleted As GetMonthsDetailsCompletedEventHandler
        
        Public Event FillLocCompleted As FillLocCompletedEventHandler
        
        Public Event FillYearCompleted As FillYearCompletedEventHandler
        
        Public Event updateDataCompleted As updateDataCompletedEventHandler
        
        ''' <summary>
        ''' The action URI and the Wrapped, Literal settings decide the SOAP envelope shape. The
        ''' parameter names become the element names in the request, so renaming a parameter changes
        ''' what the service receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IBISERPWebServices/wsMonthClose/CheckDate", RequestNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", ResponseNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckDate(ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date, ByVal gstrYearPeriodID As String) As String
            ' The argument array must list the values in the same order as the method's
            ' parameters, because the base Invoke maps them by position onto the wrapped request
            ' elements.
            Dim results() As Object = Me.Invoke("CheckDate", New Object() {gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate, gstrYearPeriodID})
            ' Element 0 holds the deserialized return value. A SOAP fault or transport error is
            ' thrown from Invoke before this line runs.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the call without blocking. The returned IAsyncResult must later be passed to
        ''' EndCheckDate to get the string or the exception.
        ''' </summary>
        Public Function BeginCheckDate(ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date, ByVal gstrYearPeriodID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("CheckDate", New Object() {gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate, gstrYearPeriodID}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks until the call started by BeginCheckDate finishes, then rethrows any failure from
        ''' the call or returns element 0 as a string.
        ''' </summary>
        Public Function EndCheckDate(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CheckDateAsync(ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date, ByVal gstrYearPeriodID As String)
            Me.CheckDateAsync(gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate, gstrYearPeriodID, Nothing)
        End Sub
        
        ''' <summary>
        ''' The userState travels unchanged to the completed event's UserState. It is also the key
        ''' that CancelAsync uses to cancel this particular call.
        ''' </summary>
        Public Overloads Sub CheckDateAsync(ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date, ByVal gstrYearPeriodID As String, ByVal userState As Object)
            ' The delegate is created on the first call only, and every later CheckDateAsync call
            ' reuses it.
            If (Me.CheckDateOperationCompleted Is Nothing) Then
                Me.CheckDateOperationCompleted = AddressOf Me.OnCheckDateOperationCompleted
            End If
            ' InvokeAsync returns at once. The completion callback runs through the
            ' synchronization context captured at this call, so in a UI application the event
            ' fires on the calling thread.
            Me.InvokeAsync("CheckDate", New Object() {gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate, gstrYearPeriodID}, Me.CheckDateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the base class's completion payload into the typed CheckDateCompletedEventArgs
        ''' and raises CheckDateCompleted.
        ''' </summary>
        Private Sub OnCheckDateOperationCompleted(ByVal arg As Object)
            ' CheckDateCompletedEvent is the hidden backing field of the event. When nothing has
            ' subscribed, the result and any error are dropped without notice.
            If (Not (Me.CheckDateCompletedEvent) Is Nothing) Then
                ' The base class always passes an InvokeCompletedEventArgs here, which carries the
                ' results array together with the error, cancelled and user-state values.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckDateCompleted(Me, New CheckDateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' ChangeMonth takes the same shape as CheckDate but has gstrCompanyID first and no
        ''' year-period argument. Its five values go in that exact order into the array below.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IBISERPWebServices/wsMonthClose/ChangeMonth", RequestNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", ResponseNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ChangeMonth(ByVal gstrCompanyID As String, ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date) As String
            ' The Date argument is serialized by the XML serializer as a date-time value. Any
            ' time-of-day and kind in gdtLoginDate are therefore sent along with it.
            Dim results() As Object = Me.Invoke("ChangeMonth", New Object() {gstrCompanyID, gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginChangeMonth(ByVal gstrCompanyID As String, ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ChangeMonth", New Object() {gstrCompanyID, gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate}, callback, asyncState)
        End Function
        
        Public Function EndChangeMonth(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ChangeMonthAsync(ByVal gstrCompanyID As String, ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date)
            Me.ChangeMonthAsync(gstrCompanyID, gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate, Nothing)
        End Sub
        
        ''' <summary>
        ''' Follows the same lazy-delegate, userState-keyed pattern as CheckDateAsync, but completes
        ''' through ChangeMonthCompleted.
        ''' </summary>
        Public Overloads Sub ChangeMonthAsync(ByVal gstrCompanyID As String, ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date, ByVal userState As Object)
            If (Me.ChangeMonthOperationCompleted Is Nothing) Then
                Me.ChangeMonthOperationCompleted = AddressOf Me.OnChangeMonthOperationCompleted
            End If
            Me.InvokeAsync("ChangeMonth", New Object() {gstrCompanyID, gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate}, Me.ChangeMonthOperationCompleted, userState)
        End Sub
        
        Private Sub OnChangeMonthOperationCompleted(ByVal arg As Object)
            ' With no subscribers the completion is dropped, so a failed ChangeMonth started this
            ' way reports its error to no one.
            If (Not (Me.ChangeMonthCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ChangeMonthCompleted(Me, New ChangeMonthCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns a whole DataSet. Its schema and rows are carried in the SOAP response and
        ''' rebuilt on the client, so large results cost payload size and deserialization time.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IBISERPWebServices/wsMonthClose/GetMonthsDetails", RequestNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", ResponseNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetMonthsDetails(ByVal strLocationID As String, ByVal strYearID As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("GetMonthsDetails", New Object() {strLocationID, strYearID})
            ' The CType only narrows the already deserialized object. If the response element is
            ' empty, this returns Nothing rather than an empty DataSet.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetMonthsDetails(ByVal strLocationID As String, ByVal strYearID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetMonthsDetails", New Object() {strLocationID, strYearID}, callback, asyncState)
        End Function
        
        Public Function EndGetMonthsDetails(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetMonthsDetailsAsync(ByVal strLocationID As String, ByVal strYearID As String)
            Me.GetMonthsDetailsAsync(strLocationID, strYearID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Element 0 of the results array reaches handlers through
        ''' GetMonthsDetailsCompletedEventArgs.Result, typed as a DataSet.
        ''' </summary>
        Public Overloads Sub GetMonthsDetailsAsync(ByVal strLocationID As String, ByVal strYearID As String, ByVal userState As Object)
            If (Me.GetMonthsDetailsOperationCompleted Is Nothing) Then
                Me.GetMonthsDetailsOperationCompleted = AddressOf Me.OnGetMonthsDetailsOperationCompleted
            End If
            Me.InvokeAsync("GetMonthsDetails", New Object() {strLocationID, strYearID}, Me.GetMonthsDetailsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetMonthsDetailsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetMonthsDetailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetMonthsDetailsCompleted(Me, New GetMonthsDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' FillLoc sends strLocationID and StrLocCode in that order and returns a DataSet,
        ''' following the same call pattern as GetMonthsDetails.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IBISERPWebServices/wsMonthClose/FillLoc", RequestNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", ResponseNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FillLoc(ByVal strLocationID As String, ByVal StrLocCode As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("FillLoc", New Object() {strLocationID, StrLocCode})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginFillLoc(ByVal strLocationID As String, ByVal StrLocCode As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("FillLoc", New Object() {strLocationID, StrLocCode}, callback, asyncState)
        End Function
        
        Public Function EndFillLoc(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub FillLocAsync(ByVal strLocationID As String, ByVal StrLocCode As String)
            Me.FillLocAsync(strLocationID, StrLocCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' Each call to FillLocAsync with a distinct userState is tracked separately by the base
        ''' class. CancelAsync therefore cancels only the call whose state it is given.
        ''' </summary>
        Public Overloads Sub FillLocAsync(ByVal strLocationID As String, ByVal StrLocCode As String, ByVal userState As Object)
            If (Me.FillLocOperationCompleted Is Nothing) Then
                Me.FillLocOperationCompleted = AddressOf Me.OnFillLocOperationCompleted
            End If
            Me.InvokeAsync("FillLoc", New Object() {strLocationID, StrLocCode}, Me.FillLocOperationCompleted, userState)
        End Sub
        
        Private Sub OnFillLocOperationCompleted(ByVal arg As Object)
            If (Not (Me.FillLocCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent FillLocCompleted(Me, New FillLocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' FillYear is the only operation with a single argument. Its argument array still has to
        ''' be an array, with one element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IBISERPWebServices/wsMonthClose/FillYear", RequestNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", ResponseNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FillYear(ByVal strLocationID As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("FillYear", New Object() {strLocationID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginFillYear(ByVal strLocationID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("FillYear", New Object() {strLocationID}, callback, asyncState)
        End Function
        
        Public Function EndFillYear(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub FillYearAsync(ByVal strLocationID As String)
            Me.FillYearAsync(strLocationID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Follows the same event-based pattern. The result arrives as a DataSet through
        ''' FillYearCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub FillYearAsync(ByVal strLocationID As String, ByVal userState As Object)
            If (Me.FillYearOperationCompleted Is Nothing) Then
                Me.FillYearOperationCompleted = AddressOf Me.OnFillYearOperationCompleted
            End If
            Me.InvokeAsync("FillYear", New Object() {strLocationID}, Me.FillYearOperationCompleted, userState)
        End Sub
        
        Private Sub OnFillYearOperationCompleted(ByVal arg As Object)
            If (Not (Me.FillYearCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent FillYearCompleted(Me, New FillYearCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' updateData sends a DataTable rather than a DataSet. The XML serializer writes the
        ''' table's schema and rows into the request, and the string reply comes back in element 0.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IBISERPWebServices/wsMonthClose/updateData", RequestNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", ResponseNamespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function updateData(ByVal dsMonthClosing As System.Data.DataTable) As String
            ' The table passed in becomes the only element of the argument array.
            Dim results() As Object = Me.Invoke("updateData", New Object() {dsMonthClosing})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginupdateData(ByVal dsMonthClosing As System.Data.DataTable, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("updateData", New Object() {dsMonthClosing}, callback, asyncState)
        End Function
        
        Public Function EndupdateData(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub updateDataAsync(ByVal dsMonthClosing As System.Data.DataTable)
            Me.updateDataAsync(dsMonthClosing, Nothing)
        End Sub
        
        ''' <summary>
        ''' A DataTable passed here should not be changed until the completed event fires, because
        ''' serialization of the request may still be under way after this method returns.
        ''' </summary>
        Public Overloads Sub updateDataAsync(ByVal dsMonthClosing As System.Data.DataTable, ByVal userState As Object)
            If (Me.updateDataOperationCompleted Is Nothing) Then
                Me.updateDataOperationCompleted = AddressOf Me.OnupdateDataOperationCompleted
            End If
            Me.InvokeAsync("updateData", New Object() {dsMonthClosing}, Me.updateDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnupdateDataOperationCompleted(ByVal arg As Object)
            ' As with the other operations, the result string is reached only through a subscribed
            ' handler.
            If (Not (Me.updateDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent updateDataCompleted(Me, New updateDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Passes the userState given to an earlier Async call to the base class, which cancels
        ''' that pending call. The call's completed event then reports Cancelled, and reading its
        ''' Result throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats a URL as local when its host is localhost, compared without regard to case, and
        ''' its port is 1024 or above. A localhost URL on port 80 counts as remote.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing URL returns false before the Uri constructor runs.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The System.Uri constructor throws UriFormatException for a relative or malformed
            ' string. Both the constructor and the Url setter can fail on a bad settings value.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Carries the CheckDate outcome to CheckDateCompleted handlers. The error, cancellation and
    ''' user state are held by the base AsyncCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckDateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw results array from the call. Its element 0 is the service's return value
        ''' when the call succeeded.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend access means only code in this assembly, meaning the proxy above, can build these
        ''' arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading Result is the only way to get the return value. On failure or cancellation,
        ''' reading it throws instead of returning.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                ' RaiseExceptionIfNecessary throws a TargetInvocationException that wraps Error
                ' when the call failed, or an InvalidOperationException when it was cancelled.
                ' Element 0 is read only after a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same holder pattern as CheckDateCompletedEventArgs, with Result typed as the string returned
    ''' by ChangeMonth.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ChangeMonthCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Handlers should check Error and Cancelled first, or be ready to catch the
                ' exception thrown here.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the GetMonthsDetails DataSet for GetMonthsDetailsCompleted handlers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetMonthsDetailsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' The same DataSet instance is returned on every read, so changes a handler makes
                ' to it are seen by any later reader of Result.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the FillLoc DataSet for FillLocCompleted handlers, following the same check-then-cast
    ''' pattern.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class FillLocCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the FillYear DataSet for FillYearCompleted handlers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class FillYearCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Throws before touching the results array when the call failed, so a missing
                ' array is never indexed.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Holds the string returned by updateData for updateDataCompleted handlers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3062.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class updateDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' A failed or cancelled update surfaces here as an exception when Result is read,
                ' not when the event is raised.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
