' Stand-in for an SMTP mail server: a console program that listens on 127.0.0.1 and takes mail
' from System.Net.Mail.SmtpClient (greeting, EHLO/HELO, AUTH LOGIN/PLAIN with any credentials,
' MAIL FROM, RCPT TO, DATA, RSET, NOOP, QUIT; no TLS), writing each message it receives to a
' folder as a .eml file: X-Envelope-From and X-Envelope-To lines, then the message as received.
' Usage: Smtp --port N --folder DIR
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Private folder As String

    Function Main(args As String()) As Integer
        Dim port = 25
        folder = Directory.GetCurrentDirectory()
        Dim i = 0
        While i < args.Length
            If args(i) = "--port" AndAlso i + 1 < args.Length Then
                i += 1 : port = Integer.Parse(args(i))
            ElseIf args(i) = "--folder" AndAlso i + 1 < args.Length Then
                i += 1 : folder = Path.GetFullPath(args(i))
            Else
                Console.Error.WriteLine("usage: Smtp --port N --folder DIR")
                Return 2
            End If
            i += 1
        End While
        Directory.CreateDirectory(folder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Function

    Private Sub Serve(client As TcpClient)
        Try
            Using connection = client, stream = client.GetStream(),
                  reader As New StreamReader(stream, Encoding.Latin1),
                  writer As New StreamWriter(stream, Encoding.Latin1) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim sender As String = Nothing
                Dim recipients As New List(Of String)
                writer.WriteLine("220 localhost SMTP stand-in")
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO"
                            writer.WriteLine("250-localhost")
                            writer.WriteLine("250 AUTH LOGIN PLAIN")
                        Case "HELO"
                            writer.WriteLine("250 localhost")
                        Case "AUTH"
                            Dim parts = line.Split(" "c)
                            If parts.Length > 1 AndAlso parts(1).ToUpperInvariant() = "LOGIN" Then
                                ' User name and password, each asked for and ignored.
                                If parts.Length < 3 Then
                                    writer.WriteLine("334 VXNlcm5hbWU6")
                                    reader.ReadLine()
                                End If
                                writer.WriteLine("334 UGFzc3dvcmQ6")
                                reader.ReadLine()
                            ElseIf parts.Length = 2 Then
                                ' PLAIN with the credentials on the next line.
                                writer.WriteLine("334 ")
                                reader.ReadLine()
                            End If
                            ' Any mechanism other than LOGIN is handled as PLAIN, and a bare AUTH
                            ' still gets 235. A standard server answers 504 to a mechanism it does
                            ' not offer.
                            writer.WriteLine("235 Authentication successful")
                        Case "MAIL"
                            sender = Address(line)
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        ' RCPT is accepted even before any MAIL command, and the address is simply
                        ' added to the list. A standard SMTP server would refuse it with 503 for
                        ' the bad command sequence.
                        Case "RCPT"
                            recipients.Add(Address(line))
                            writer.WriteLine("250 OK")
                        ' DATA is taken even with no sender or no recipients, and the message is
                        ' saved with nothing after X-Envelope-From. A standard SMTP server would
                        ' refuse such a transaction before reading data.
                        Case "DATA"
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim message As New StringBuilder
                            Do
                                Dim dataLine = reader.ReadLine()
                                If dataLine Is Nothing OrElse dataLine = "." Then Exit Do
                                If dataLine.StartsWith(".") Then dataLine = dataLine.Substring(1)
                                message.Append(dataLine).Append(vbCrLf)
                            Loop
                            Save(sender, recipients, message.ToString())
                            sender = Nothing
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "RSET"
                            sender = Nothing
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "NOOP"
                            writer.WriteLine("250 OK")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            writer.WriteLine("502 Command not implemented")
                    End Select
                Loop
            End Using
        Catch ex As IOException
            ' The client went away.
        End Try
    End Sub

    ''' <summary>The address between the angle brackets of MAIL FROM:&lt;a&gt; or RCPT TO:&lt;a&gt;.</summary>
    Private Function Address(line As String) As String
        Dim open = line.IndexOf("<"c)
        Dim close = line.IndexOf(">"c, open + 1)
        If open < 0 OrElse close < 0 Then Return line.Substring(line.IndexOf(":"c) + 1).Trim()
        Return line.Substring(open + 1, close - open - 1)
    End Function

    ''' <summary>Writes one message, envelope lines first, to a new file; the .eml name appears
    ''' only once the file is complete.</summary>
    Private Sub Save(sender As String, recipients As List(Of String), message As String)
        Dim envelope As New StringBuilder
        envelope.Append("X-Envelope-From: ").Append(sender).Append(vbCrLf)
        For Each recipient In recipients
            envelope.Append("X-Envelope-To: ").Append(recipient).Append(vbCrLf)
        Next
        Dim name = Path.Combine(folder, DateTime.UtcNow.ToString("yyyyMMddHHmmssfff") & "-" & Guid.NewGuid().ToString("N"))
        File.WriteAllText(name & ".tmp", envelope.ToString() & message, Encoding.Latin1)
        File.Move(name & ".tmp", name & ".eml")
    End Sub
End Module
