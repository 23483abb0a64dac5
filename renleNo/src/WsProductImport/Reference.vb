' Client proxy for a SOAP web service with two operations: one sends a DataSet of product details
' and receives a DataSet back, the other sends product data plus a plant DataSet and receives a
' string. Each operation can be called synchronously through Invoke, as a Begin/End pair, or in
' event style, where InvokeAsync later calls a private handler that raises a Completed event
' carrying a typed event-args object. The constructor takes the endpoint from application
' settings. The shadowed Url and UseDefaultCredentials properties share one flag, so default
' credentials that were switched on automatically for a localhost endpoint are switched off again
' when the URL moves to a non-local host.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsProductImport
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WsProductImportSoap", [Namespace]:="http://tempuri.org/WsProductImport")>  _
    Public Class WsProductImport
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first cmdValidate_ClickAsync call and reused for every later one, so all
        ''' validate calls complete through the same handler.
        ''' </summary>
        Private cmdValidate_ClickOperationCompleted As System.Threading.SendOrPostCallback
        
        Private cmdImport_ClickOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the credentials choice counts as the caller's, False only while it was set
        ''' automatically for a localhost endpoint. The Url setter reads it to decide whether it may
        ''' reset credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter below, not straight to the base property.
            Me.Url = Global.renleNo.My.MySettings.Default.renleNo_WsProductImport_WsProductImport
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through the shadowed property also sets the flag to True, so the next
                ' line must come after it to record that this choice was automatic.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the current credentials are treated as chosen, so later
                ' Url changes never clear them.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the old URL is local, credentials were set
                ' automatically, and the new URL is not local. Example: built against localhost on
                ' port 8080, so credentials are True and the flag is False; assigning a remote
                ' host turns credentials off. Moving from one localhost port to another keeps
                ' them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, so the flag stays False and does not
                    ' count as a caller choice.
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
                ' Any assignment by a caller, even of the current value, counts as explicit and
                ' stops the Url setter from changing credentials afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only from OncmdValidate_ClickOperationCompleted, and only when a handler is
        ''' attached.
        ''' </summary>
        Public Event cmdValidate_ClickCompleted As cmdValidate_ClickCompletedEventHandler
        
        Public Event cmdImport_ClickCompleted As cmdImport_ClickCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WsProductImport/cmdValidate_Click", RequestNamespace:="http://tempuri.org/WsProductImport", ResponseNamespace:="http://tempuri.org/WsProductImport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function cmdValidate_Click(ByVal dsProductDtls As System.Data.DataSet) As System.Data.DataSet
            ' Invoke serialises the argument, sends the request and returns the decoded response
            ' values. Element 0 is the operation's return value, cast here to DataSet.
            Dim results() As Object = Me.Invoke("cmdValidate_Click", New Object() {dsProductDtls})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Must be paired with EndcmdValidate_Click using the returned IAsyncResult to get the
        ''' DataSet or any error.
        ''' </summary>
        Public Function BegincmdValidate_Click(ByVal dsProductDtls As System.Data.DataSet, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("cmdValidate_Click", New Object() {dsProductDtls}, callback, asyncState)
        End Function
        
        Public Function EndcmdValidate_Click(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            ' EndInvoke rethrows any failure of the call here, not in the Begin method.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub cmdValidate_ClickAsync(ByVal dsProductDtls As System.Data.DataSet)
            Me.cmdValidate_ClickAsync(dsProductDtls, Nothing)
        End Sub
        
        Public Overloads Sub cmdValidate_ClickAsync(ByVal dsProductDtls As System.Data.DataSet, ByVal userState As Object)
            If (Me.cmdValidate_ClickOperationCompleted Is Nothing) Then
                Me.cmdValidate_ClickOperationCompleted = AddressOf Me.OncmdValidate_ClickOperationCompleted
            End If
            ' userState comes back in the Completed event args and is the key that CancelAsync
            ' uses to find this call.
            Me.InvokeAsync("cmdValidate_Click", New Object() {dsProductDtls}, Me.cmdValidate_ClickOperationCompleted, userState)
        End Sub
        
        Private Sub OncmdValidate_ClickOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the result and any error are dropped silently.
            If (Not (Me.cmdValidate_ClickCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array is passed through unchanged, and the typed Result property
                ' casts element 0 only when it is read.
                RaiseEvent cmdValidate_ClickCompleted(Me, New cmdValidate_ClickCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WsProductImport/cmdImport_Click", RequestNamespace:="http://tempuri.org/WsProductImport", ResponseNamespace:="http://tempuri.org/WsProductImport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function cmdImport_Click(ByVal dsProductData As System.Data.DataSet, ByVal datasetplant As System.Data.DataSet) As String
            ' Arguments go in the same order as the method's parameters, product data first and
            ' then plant data. The service replies with a string.
            Dim results() As Object = Me.Invoke("cmdImport_Click", New Object() {dsProductData, datasetplant})
            Return CType(results(0),String)
        End Function
        
        Public Function BegincmdImport_Click(ByVal dsProductData As System.Data.DataSet, ByVal datasetplant As System.Data.DataSet, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("cmdImport_Click", New Object() {dsProductData, datasetplant}, callback, asyncState)
        End Function
        
        Public Function EndcmdImport_Click(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub cmdImport_ClickAsync(ByVal dsProductData As System.Data.DataSet, ByVal datasetplant As System.Data.DataSet)
            Me.cmdImport_ClickAsync(dsProductData, datasetplant, Nothing)
        End Sub
        
        ''' <summary>
        ''' Works the same way as cmdValidate_ClickAsync, except that the event carries a string
        ''' result.
        ''' </summary>
        Public Overloads Sub cmdImport_ClickAsync(ByVal dsProductData As System.Data.DataSet, ByVal datasetplant As System.Data.DataSet, ByVal userState As Object)
            If (Me.cmdImport_ClickOperationCompleted Is Nothing) Then
                Me.cmdImport_ClickOperationCompleted = AddressOf Me.OncmdImport_ClickOperationCompleted
            End If
            Me.InvokeAsync("cmdImport_Click", New Object() {dsProductData, datasetplant}, Me.cmdImport_ClickOperationCompleted, userState)
        End Sub
        
        Private Sub OncmdImport_ClickOperationCompleted(ByVal arg As Object)
            If (Not (Me.cmdImport_ClickCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cmdImport_ClickCompleted(Me, New cmdImport_ClickCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Pass the same userState object that was given to an Async method. A cancelled call still
        ''' raises its Completed event, with Cancelled set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw, so a bad setting fails
            ' here.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Class cmdValidate_ClickCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Decoded response values from the call, where element 0 holds the returned DataSet.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Throws the stored error, or throws if the call was cancelled, so check Error and
                ' Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Class cmdImport_ClickCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Like the validate result, but element 0 is cast to String, the text that the import
        ''' operation returns.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace
