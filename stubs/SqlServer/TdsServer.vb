' Stand-in for Microsoft SQL Server: the TCP listener that takes client connections, each
' served on its own thread by a TdsConnection with its own Session.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class TdsServer
    Private ReadOnly listener As TcpListener
    Private ReadOnly dataFolder As String
    Private stopping As Boolean

    Public Sub New(port As Integer, dataFolder As String)
        listener = New TcpListener(IPAddress.Loopback, port)
        Me.dataFolder = dataFolder
    End Sub

    ''' <summary>The port listened on (the one given, or the one the system chose for 0).</summary>
    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "TDS accept"}
        t.Start()
    End Sub

    Private Sub AcceptLoop()
        While Not stopping
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                If stopping Then Return
                Console.Error.WriteLine("TDS accept: " & ex.Message)
                Continue While
            End Try
            client.NoDelay = True
            Dim connection As New TdsConnection(client, dataFolder)
            Dim t As New Thread(AddressOf connection.Run) With {.IsBackground = True, .Name = "TDS client"}
            t.Start()
        End While
    End Sub

    Public Sub [Stop]()
        stopping = True
        listener.Stop()
    End Sub
End Class
