' Client proxy for a SOAP service with two operations: OpenBatches sends a form tag and a location
' ID as strings and gets a DataSet back, and UpdateData sends a DataSet and gets a string back.
' Each operation has a blocking call over Invoke, a Begin/End pair over the base asynchronous
' methods, and an event-based form. In the event-based form, InvokeAsync reports to a cached
' private callback, which wraps the outcome in a typed event-args class and raises the matching
' Completed event. The endpoint comes from application settings in the constructor. The shadowed
' Url and UseDefaultCredentials properties keep a shared flag, so default credentials granted
' automatically to a localhost endpoint are dropped when the URL is pointed at a non-local host.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsProductionApprove
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WsProductionApproveSoap", [Namespace]:="http://tempuri.org/IBISERPWebServices/WsProductionApprove")>  _
    Public Class WsProductionApprove
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Built lazily by the first OpenBatchesAsync call and kept for the life of the proxy.
        ''' </summary>
        Private OpenBatchesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateDataOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were turned on by the constructor for a localhost
        ''' endpoint. Any public assignment of UseDefaultCredentials makes it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Uses the shadowed Url setter, so the credential rule there also applies to this
            ' first assignment.
            Me.Url = Global.renleNo.My.MySettings.Default.renleNo_WsProductionApprove_WsProductionApprove
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment sets the flag to True as a side effect, so the reset to False on
                ' the next line has to follow it.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting endpoint never gets default credentials from the
                ' constructor, and the flag stops later Url changes from touching them.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are reset only when leaving a local endpoint for a non-local one
                ' while the credentials are still automatic. Example: localhost on port 5000
                ' followed by a remote host turns them off, while localhost on port 5000 followed
                ' by localhost on port 6000 leaves them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Uses the base property so the flag keeps saying the value was automatic.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once set from outside, the value is never changed by the Url setter again.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only from OnOpenBatchesOperationCompleted, and only when at least one handler is
        ''' attached.
        ''' </summary>
        Public Event OpenBatchesCompleted As OpenBatchesCompletedEventHandler
        
        Public Event UpdateDataCompleted As UpdateDataCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IBISERPWebServices/WsProductionApprove/OpenBatches", RequestNamespace:="http://tempuri.org/IBISERPWebServices/WsProductionApprove", ResponseNamespace:="http://tempuri.org/IBISERPWebServices/WsProductionApprove", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function OpenBatches(ByVal FormTag As String, ByVal StrLocationID As String) As System.Data.DataSet
            ' Both strings are sent in parameter order, form tag first and then location ID.
            ' Element 0 of the response is cast to DataSet, so the method returns whatever DataSet
            ' the service sends back.
            Dim results() As Object = Me.Invoke("OpenBatches", New Object() {FormTag, StrLocationID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Returns at once, and the caller must pass the IAsyncResult to EndOpenBatches to get the
        ''' DataSet.
        ''' </summary>
        Public Function BeginOpenBatches(ByVal FormTag As String, ByVal StrLocationID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("OpenBatches", New Object() {FormTag, StrLocationID}, callback, asyncState)
        End Function
        
        Public Function EndOpenBatches(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            ' Any error from the remote call is rethrown here when the Begin/End pattern is used.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub OpenBatchesAsync(ByVal FormTag As String, ByVal StrLocationID As String)
            Me.OpenBatchesAsync(FormTag, StrLocationID, Nothing)
        End Sub
        
        Public Overloads Sub OpenBatchesAsync(ByVal FormTag As String, ByVal StrLocationID As String, ByVal userState As Object)
            If (Me.OpenBatchesOperationCompleted Is Nothing) Then
                Me.OpenBatchesOperationCompleted = AddressOf Me.OnOpenBatchesOperationCompleted
            End If
            ' userState is handed back in the event args and is what CancelAsync matches against.
            Me.InvokeAsync("OpenBatches", New Object() {FormTag, StrLocationID}, Me.OpenBatchesOperationCompleted, userState)
        End Sub
        
        Private Sub OnOpenBatchesOperationCompleted(ByVal arg As Object)
            ' If nothing is subscribed, the outcome, including any error, is discarded.
            If (Not (Me.OpenBatchesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are copied onto the event args, which rethrow the error when
                ' Result is read.
                RaiseEvent OpenBatchesCompleted(Me, New OpenBatchesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IBISERPWebServices/WsProductionApprove/UpdateData", RequestNamespace:="http://tempuri.org/IBISERPWebServices/WsProductionApprove", ResponseNamespace:="http://tempuri.org/IBISERPWebServices/WsProductionApprove", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateData(ByVal DsInsert As System.Data.DataSet) As String
            ' The DataSet is sent as the only argument, and element 0 of the reply is cast to
            ' String.
            Dim results() As Object = Me.Invoke("UpdateData", New Object() {DsInsert})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Returns at once; the string result or any error comes only from EndUpdateData.
        ''' </summary>
        Public Function BeginUpdateData(ByVal DsInsert As System.Data.DataSet, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UpdateData", New Object() {DsInsert}, callback, asyncState)
        End Function
        
        Public Function EndUpdateData(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateDataAsync(ByVal DsInsert As System.Data.DataSet)
            Me.UpdateDataAsync(DsInsert, Nothing)
        End Sub
        
        Public Overloads Sub UpdateDataAsync(ByVal DsInsert As System.Data.DataSet, ByVal userState As Object)
            ' Same lazy caching as for OpenBatches, with a separate callback so each operation
            ' raises its own event.
            If (Me.UpdateDataOperationCompleted Is Nothing) Then
                Me.UpdateDataOperationCompleted = AddressOf Me.OnUpdateDataOperationCompleted
            End If
            Me.InvokeAsync("UpdateData", New Object() {DsInsert}, Me.UpdateDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateDataOperationCompleted(ByVal arg As Object)
            ' Without a subscriber to UpdateDataCompleted, the outcome is lost.
            If (Not (Me.UpdateDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateDataCompleted(Me, New UpdateDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending Async call that was started with this exact userState object, and
        ''' that call's Completed event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' True only when the host name is localhost, in any case, on a port of 1024 or higher.
        ''' Port 5000 on localhost gives True, the default port 80 gives False, and an IP loopback
        ''' address gives False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws for a relative or malformed URL, so an invalid configured
            ' endpoint fails during construction.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class OpenBatchesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the decoded response values, where element 0 is the batch DataSet.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Throws first if the call failed or was cancelled, so handlers should check Error
                ' and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.33440"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Element 0 of the response, cast to the string that UpdateData returns.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Reaches this cast only when the call neither failed nor was cancelled.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace
