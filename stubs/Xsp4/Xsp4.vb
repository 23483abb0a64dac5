' Stand-in for xsp4 (Debian's mono-xsp4), the small web server that hosts an ASP.NET folder under
' Mono. The packaged xsp4 4.2 stops at start on Mono 6.8 with a TypeLoadException: it names TLS
' types that Mono.Security no longer has. This program takes xsp4's options (--port, --address,
' --root, --nonstop), hosts the folder with System.Web's own ApplicationHost and HttpRuntime, and
' answers HTTP on the given address through HttpListener.
' Run: MONO_PATH=<folder of Xsp4.exe> mono Xsp4.exe --port 8095 --address 127.0.0.1 --root DIR --nonstop
' (MONO_PATH lets the web application's domain load this assembly's Host class.)
Imports System.Net
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Parses xsp4-style options, creates a Host in the web application's domain through
''' ApplicationHost, then accepts HttpListener requests on a background thread and hands each one to
''' the thread pool. Serve reads each request whole and passes it to Host.Process as plain strings
''' and bytes. Host.Process runs it through HttpRuntime as a WorkerRequest and blocks until
''' EndOfRequest fills the Answer, which Serve then copies back onto the listener response.
''' </summary>
Module Program
    Private host As Host

    Function Main(ByVal args() As String) As Integer
        Dim port As Integer = 9000
        Dim address As String = "0.0.0.0"
        Dim root As String = Directory.GetCurrentDirectory()
        Dim nonstop As Boolean = False
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i).ToLowerInvariant()
                Case "--port" : i += 1 : port = CInt(args(i))
                Case "--address" : i += 1 : address = args(i)
                Case "--root" : i += 1 : root = args(i)
                Case "--nonstop" : nonstop = True
                ' Only these four options are accepted. Any other xsp4 option, such as
                ' --applications or --https, makes this stub print an error and exit with 1
                ' instead of honouring it.
                Case Else
                    Console.Error.WriteLine("Unknown option: " & args(i))
                    Return 1
            End Select
            i += 1
        End While
        root = Path.GetFullPath(root)

        host = CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", root), Host)

        Dim listener As New HttpListener
        Dim bindHost As String = If(address = "0.0.0.0", "*", address)
        listener.Prefixes.Add("http://" & bindHost & ":" & port & "/")
        ' Requests for http://localhost:PORT/ carry Host: localhost, which the prefix must name.
        If address = "127.0.0.1" Then listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()

        Console.WriteLine("Listening on address: " & address)
        Console.WriteLine("Root directory: " & root)
        Console.WriteLine("Listening on port: " & port & " (non-secure)")

        Dim loopThread As New Thread(Sub()
                                         While listener.IsListening
                                             Dim context As HttpListenerContext
                                             Try
                                                 context = listener.GetContext()
                                             Catch ex As Exception
                                                 Exit While
                                             End Try
                                             ThreadPool.QueueUserWorkItem(Sub(state) Serve(context))
                                         End While
                                     End Sub)
        loopThread.IsBackground = True
        loopThread.Start()

        If nonstop Then
            Thread.Sleep(Timeout.Infinite)
        Else
            Console.WriteLine("Hit Return to stop the server.")
            Console.ReadLine()
        End If
        listener.Stop()
        Return 0
    End Function

    Private Sub Serve(ByVal context As HttpListenerContext)
        Try
            Dim request As HttpListenerRequest = context.Request
            Dim body As Byte()
            Using ms As New MemoryStream
                request.InputStream.CopyTo(ms)
                body = ms.ToArray()
            End Using
            Dim headers As New List(Of String())
            For Each name As String In request.Headers.AllKeys
                headers.Add(New String() {name, request.Headers(name)})
            Next
            Dim query As String = request.Url.Query
            If query.StartsWith("?") Then query = query.Substring(1)
            Dim answer As Answer = host.Process(request.HttpMethod, request.Url.AbsolutePath, query,
                                                "HTTP/" & request.ProtocolVersion.ToString(), headers.ToArray(), body,
                                                request.RemoteEndPoint.Address.ToString(), request.RemoteEndPoint.Port,
                                                request.LocalEndPoint.Address.ToString(), request.LocalEndPoint.Port)
            Dim response As HttpListenerResponse = context.Response
            response.StatusCode = answer.Status
            If Not String.IsNullOrEmpty(answer.Description) Then response.StatusDescription = answer.Description
            For Each header As String() In answer.Headers
                Select Case header(0).ToLowerInvariant()
                    Case "content-length", "transfer-encoding", "connection", "keep-alive"
                    Case "content-type" : response.ContentType = header(1)
                    Case Else : response.AddHeader(header(0), header(1))
                End Select
            Next
            response.ContentLength64 = answer.Body.Length
            response.OutputStream.Write(answer.Body, 0, answer.Body.Length)
            response.OutputStream.Close()
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Try
                context.Response.StatusCode = 500
                context.Response.Close()
            Catch
            End Try
        End Try
    End Sub
End Module

''' <summary>What the web application answered to one request.</summary>
<Serializable>
Public Class Answer
    Public Status As Integer = 200
    Public Description As String = "OK"
    Public Headers As New List(Of String())
    Public Body As Byte() = New Byte() {}
End Class

''' <summary>Lives in the web application's domain and runs each request through HttpRuntime.</summary>
Public Class Host
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Process(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal protocol As String,
                            ByVal headers As String()(), ByVal body As Byte(),
                            ByVal remoteAddress As String, ByVal remotePort As Integer,
                            ByVal localAddress As String, ByVal localPort As Integer) As Answer
        Dim request As New WorkerRequest(verb, path, query, protocol, headers, body, remoteAddress, remotePort, localAddress, localPort)
        HttpRuntime.ProcessRequest(request)
        request.Done.WaitOne()
        Return request.Result
    End Function
End Class

''' <summary>One request, read whole beforehand, and its answer, gathered in memory.</summary>
Public Class WorkerRequest
    Inherits HttpWorkerRequest

    Private ReadOnly verb, path, query, protocol, remoteAddress, localAddress As String
    Private ReadOnly remotePort, localPort As Integer
    Private ReadOnly headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly body As Byte()
    Private ReadOnly output As New MemoryStream
    Public ReadOnly Result As New Answer
    Public ReadOnly Done As New ManualResetEvent(False)

    Public Sub New(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal protocol As String,
                   ByVal headers As String()(), ByVal body As Byte(),
                   ByVal remoteAddress As String, ByVal remotePort As Integer,
                   ByVal localAddress As String, ByVal localPort As Integer)
        Me.verb = verb : Me.path = path : Me.query = query : Me.protocol = protocol
        For Each header As String() In headers
            Me.headers(header(0)) = header(1)
        Next
        Me.body = body
        Me.remoteAddress = remoteAddress : Me.remotePort = remotePort
        Me.localAddress = localAddress : Me.localPort = localPort
    End Sub

    Public Overrides Function GetUriPath() As String
        Return path
    End Function
    Public Overrides Function GetQueryString() As String
        Return query
    End Function
    Public Overrides Function GetRawUrl() As String
        Return If(query = "", path, path & "?" & query)
    End Function
    Public Overrides Function GetHttpVerbName() As String
        Return verb
    End Function
    Public Overrides Function GetHttpVersion() As String
        Return protocol
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return remoteAddress
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return remotePort
    End Function
    Public Overrides Function GetLocalAddress() As String
        Return localAddress
    End Function
    Public Overrides Function GetLocalPort() As Integer
        Return localPort
    End Function
    Public Overrides Function GetServerName() As String
        Return localAddress
    End Function
    Public Overrides Function GetAppPath() As String
        Return HttpRuntime.AppDomainAppVirtualPath
    End Function
    Public Overrides Function GetAppPathTranslated() As String
        Return HttpRuntime.AppDomainAppPath
    End Function
    Public Overrides Function GetFilePath() As String
        Return path
    End Function
    Public Overrides Function GetFilePathTranslated() As String
        Return MapPath(path)
    End Function
    Public Overrides Function MapPath(ByVal virtualPath As String) As String
        Dim relative As String = If(virtualPath, "").TrimStart("/"c).Replace("/"c, System.IO.Path.DirectorySeparatorChar)
        Return System.IO.Path.Combine(HttpRuntime.AppDomainAppPath, relative)
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function
    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Dim value As String = Nothing
        headers.TryGetValue(name, value)
        Return value
    End Function
    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Dim unknown As New List(Of String())
        For Each pair As KeyValuePair(Of String, String) In headers
            If GetKnownRequestHeaderIndex(pair.Key) < 0 Then unknown.Add(New String() {pair.Key, pair.Value})
        Next
        Return unknown.ToArray()
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return body
    End Function
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function
    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return body.Length
    End Function
    Public Overrides Function ReadEntityBody(ByVal buffer As Byte(), ByVal size As Integer) As Integer
        Return 0
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Result.Status = statusCode
        Result.Description = statusDescription
    End Sub
    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        Result.Headers.Add(New String() {GetKnownResponseHeaderName(index), value})
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Result.Headers.Add(New String() {name, value})
    End Sub
    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        output.Write(data, 0, length)
    End Sub
    ' Files are sent only for static content; the web services answer from memory.
    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        ' Static files under the root cannot be served here, unlike xsp4, which sends them.
        Throw New NotSupportedException("serving files is not supported by this stand-in")
    End Sub
    Public Overrides Sub SendResponseFromFile(ByVal handle As IntPtr, ByVal offset As Long, ByVal length As Long)
        Throw New NotSupportedException("serving files is not supported by this stand-in")
    End Sub
    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
    End Sub
    Public Overrides Sub EndOfRequest()
        Result.Body = output.ToArray()
        Done.Set()
    End Sub
End Class
