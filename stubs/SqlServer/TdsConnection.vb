' Stand-in for Microsoft SQL Server: one client connection speaking TDS 7.4 as
' System.Data.SqlClient does (PRELOGIN, LOGIN7, SQL batches, RPC, transaction manager
' requests, attention), each on its own Session of the T-SQL engine.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Run reads one message at a time, handles it on this thread and sends its reply before reading
''' the next. PRELOGIN and LOGIN7 open a Session on the requested catalog. Batches, RPCs and
''' transaction requests then pass through Request, which applies a pooled reset and turns failures
''' into an ERROR token. Replies are built as tokens in a TdsWriter and split into packets of the
''' negotiated size, while transactionId tracks what the client was told of the open transaction.
''' </summary>
Public Class TdsConnection
    ' packet types
    Private Const PKT_SQLBATCH As Byte = 1
    Private Const PKT_RPC As Byte = 3
    Private Const PKT_REPLY As Byte = 4
    Private Const PKT_ATTENTION As Byte = 6
    Private Const PKT_TRANSACTION As Byte = 14
    Private Const PKT_LOGIN7 As Byte = 16
    Private Const PKT_PRELOGIN As Byte = 18
    ' packet status bits
    Private Const ST_EOM As Byte = &H1
    Private Const ST_RESETCONNECTION As Byte = &H8
    Private Const ST_RESETCONNECTIONSKIPTRAN As Byte = &H10
    ' tokens
    Private Const TOK_COLMETADATA As Byte = &H81
    Private Const TOK_ROW As Byte = &HD1
    Private Const TOK_RETURNSTATUS As Byte = &H79
    Private Const TOK_RETURNVALUE As Byte = &HAC
    Private Const TOK_ERROR As Byte = &HAA
    Private Const TOK_LOGINACK As Byte = &HAD
    Private Const TOK_ENVCHANGE As Byte = &HE3
    Private Const TOK_DONE As Byte = &HFD
    Private Const TOK_DONEPROC As Byte = &HFE
    Private Const TOK_DONEINPROC As Byte = &HFF
    ' DONE status bits
    Private Const DONE_MORE As Integer = &H1
    Private Const DONE_ERROR As Integer = &H2
    Private Const DONE_COUNT As Integer = &H10
    Private Const DONE_ATTN As Integer = &H20
    Private Const CMD_SELECT As Integer = &HC1
    Private Const CMD_CHANGE As Integer = &HC3
    ' ENVCHANGE types
    Private Const ENV_DATABASE As Byte = 1
    Private Const ENV_PACKETSIZE As Byte = 4
    Private Const ENV_COLLATION As Byte = 7
    Private Const ENV_BEGINTRAN As Byte = 8
    Private Const ENV_COMMITTRAN As Byte = 9
    Private Const ENV_ROLLBACKTRAN As Byte = 10
    Private Const ENV_RESETACK As Byte = 18

    Private Shared lastSpid As Integer = 50
    Private Shared lastTransaction As Long = 0

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly dataFolder As String
    Private ReadOnly spid As Integer
    Private packetSize As Integer = 4096
    Private tdsVersion As UInteger = &H74000004UI
    Private session As Session
    Private catalog As String = "master"
    ''' <summary>The descriptor of the open transaction the client was told of; 0 for none.</summary>
    Private transactionId As Long

    Public Sub New(client As TcpClient, dataFolder As String)
        Me.client = client
        Me.stream = client.GetStream()
        Me.dataFolder = dataFolder
        spid = Threading.Interlocked.Increment(lastSpid)
    End Sub

    ''' <summary>Serves the client until it disconnects.</summary>
    Public Sub Run()
        Try
            Do
                Dim status As Byte
                Dim type As Byte
                Dim payload = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                Select Case type
                    Case PKT_PRELOGIN : SendPreLogin()
                    Case PKT_LOGIN7
                        If Not Login(payload) Then Exit Do
                    Case PKT_SQLBATCH : Request(payload, status, AddressOf SqlBatch)
                    Case PKT_RPC : Request(payload, status, AddressOf Rpc)
                    Case PKT_TRANSACTION : Request(payload, status, AddressOf TransactionRequest)
                    ' Requests run one at a time on this thread, so an attention is read only
                    ' after the reply it aimed at has gone out, and it cancels nothing, unlike SQL
                    ' Server, which stops the running request.
                    Case PKT_ATTENTION
                        Dim w As New TdsWriter()
                        WriteDone(w, TOK_DONE, DONE_ATTN, 0, 0)
                        Send(w)
                    Case Else
                        Console.Error.WriteLine("TDS: unknown packet type " & type & "; closing")
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("TDS connection " & spid & ": " & ex.ToString())
        Finally
            Try
                If session IsNot Nothing Then session.Dispose()
            Catch ex As Exception
                Console.Error.WriteLine("TDS session dispose: " & ex.Message)
            End Try
            client.Close()
        End Try
    End Sub

    ' ---------------------------------------------------------------- packets

    ''' <summary>Reads one message (its packets up to end-of-message); Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim first = True
        Do
            Dim header(7) As Byte
            Dim got = 0
            While got < 8
                Dim n = stream.Read(header, got, 8 - got)
                If n = 0 Then Return Nothing
                got += n
            End While
            Dim length = (CInt(header(2)) << 8) Or header(3)
            If first Then
                type = header(0)
                status = header(1)
                first = False
            End If
            If length > 8 Then
                Dim body(length - 9) As Byte
                stream.ReadExactly(body, 0, body.Length)
                ms.Write(body, 0, body.Length)
            End If
            If (header(1) And ST_EOM) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>Sends the tokens as a reply message split into packets of the negotiated size.</summary>
    Private Sub Send(w As TdsWriter)
        Dim data = w.ToArray()
        Dim max = packetSize - 8
        Dim pos = 0
        Dim packetId = 1
        Dim output As New MemoryStream()
        Do
            Dim count = Math.Min(max, data.Length - pos)
            Dim last = pos + count >= data.Length
            output.WriteByte(PKT_REPLY)
            output.WriteByte(If(last, ST_EOM, CByte(0)))
            output.WriteByte(CByte(((count + 8) >> 8) And &HFF))
            output.WriteByte(CByte((count + 8) And &HFF))
            output.WriteByte(CByte((spid >> 8) And &HFF))
            output.WriteByte(CByte(spid And &HFF))
            output.WriteByte(CByte(packetId And &HFF))
            output.WriteByte(0)
            output.Write(data, pos, count)
            pos += count
            packetId += 1
            If last Then Exit Do
        Loop
        Dim bytes = output.ToArray()
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    ' ---------------------------------------------------------------- PRELOGIN and LOGIN7

    Private Sub SendPreLogin()
        ' options: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off)
        Dim opts As Byte()() = {
            New Byte() {14, 0, 3, &HE8, 0, 0},
            New Byte() {2},
            New Byte() {0},
            New Byte() {0, 0, 0, 0},
            New Byte() {0}}
        ' ENCRYPTION answers not supported, so no TLS handshake follows, whereas SQL Server can
        ' encrypt the login or the whole connection; a client that insists on encryption is
        ' refused here.
        Dim w As New TdsWriter()
        Dim offset = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            w.WriteByte(i)
            w.WriteByte(offset >> 8)
            w.WriteByte(offset And &HFF)
            w.WriteByte(opts(i).Length >> 8)
            w.WriteByte(opts(i).Length And &HFF)
            offset += opts(i).Length
        Next
        w.WriteByte(&HFF)
        For Each o In opts
            w.WriteBytes(o)
        Next
        Send(w)
    End Sub

    ''' <summary>
    ''' Only the TDS version, packet size and database name are read: user name and password are
    ''' never checked, whereas SQL Server rejects a bad login with error 18456.
    ''' </summary>
    Private Function Login(payload As Byte()) As Boolean
        Dim r As New TdsReader(payload)
        r.Position = 4
        tdsVersion = r.ReadUInt32()
        Dim requestedSize = r.ReadInt32()
        Dim database = LoginString(payload, 68)
        If database <> "" Then catalog = database
        Dim w As New TdsWriter()
        Try
            session = New Session(dataFolder, catalog)
        Catch ex As Exception
            Console.Error.WriteLine("TDS login to " & catalog & ": " & ex.Message)
            WriteError(w, 4060, 1, 11, "Cannot open database """ & catalog & """ requested by the login. The login failed.", "", 1)
            WriteDone(w, TOK_DONE, DONE_ERROR, 0, 0)
            Send(w)
            Return False
        End Try
        WriteEnvChange(w, ENV_DATABASE, catalog, "master")
        Dim env As New TdsWriter()
        env.WriteByte(ENV_COLLATION)
        env.WriteBVarByte(TdsTypeInfo.DefaultCollation)
        env.WriteBVarByte(New Byte() {})
        WriteToken(w, TOK_ENVCHANGE, env)
        ' LOGINACK: interface, TDS version (big-endian), program name and version
        Dim ack As New TdsWriter()
        ack.WriteByte(1)
        Dim v = BitConverter.GetBytes(tdsVersion)
        Array.Reverse(v)
        ack.WriteBytes(v)
        ack.WriteBVarChar("Microsoft SQL Server")
        ack.WriteBytes(New Byte() {14, 0, 3, &HE8})
        WriteToken(w, TOK_LOGINACK, ack)
        If requestedSize >= 512 AndAlso requestedSize <= 32767 Then packetSize = requestedSize
        WriteEnvChange(w, ENV_PACKETSIZE, packetSize.ToString(), "4096")
        WriteDone(w, TOK_DONE, 0, 0, 0)
        ' the reply goes in packets of the old size; the new size applies from here on
        Dim newSize = packetSize
        packetSize = 4096
        Send(w)
        packetSize = newSize
        Return True
    End Function

    ''' <summary>A string of LOGIN7's fixed part: offset and length (characters) at pos.</summary>
    Private Shared Function LoginString(payload As Byte(), pos As Integer) As String
        Dim offset = BitConverter.ToUInt16(payload, pos)
        Dim chars = BitConverter.ToUInt16(payload, pos + 2)
        If chars = 0 OrElse offset + chars * 2 > payload.Length Then Return ""
        Return Encoding.Unicode.GetString(payload, offset, chars * 2)
    End Function

    ' ---------------------------------------------------------------- requests

    Private Delegate Sub RequestHandler(r As TdsReader, w As TdsWriter)

    ''' <summary>Runs a request after the pooled-connection reset it may ask for, and replies.</summary>
    Private Sub Request(payload As Byte(), status As Byte, handler As RequestHandler)
        Dim w As New TdsWriter()
        If session Is Nothing Then
            WriteError(w, 18456, 1, 14, "Login failed: no LOGIN7 before the request.", "", 1)
            WriteDone(w, TOK_DONE, DONE_ERROR, 0, 0)
            Send(w)
            Return
        End If
        ' Both reset bits take the same path and the client's transaction descriptor is dropped,
        ' while SQL Server keeps an open transaction when the skip-transaction bit is set.
        If (status And (ST_RESETCONNECTION Or ST_RESETCONNECTIONSKIPTRAN)) <> 0 Then
            Try
                session.Reset()
            Catch ex As Exception
                Console.Error.WriteLine("TDS reset: " & ex.Message)
            End Try
            transactionId = 0
            WriteEnvChange(w, ENV_RESETACK, New Byte() {}, New Byte() {})
        End If
        Dim r As New TdsReader(payload)
        ' ALL_HEADERS: skipped; one session per connection holds the transaction
        If payload.Length >= 4 Then
            Dim total = BitConverter.ToInt32(payload, 0)
            If total >= 4 AndAlso total <= payload.Length Then r.Position = total
        End If
        Try
            handler(r, w)
        Catch ex As Exception
            ' a request this stand-in cannot read: an error instead of a broken reply
            Console.Error.WriteLine("TDS: bad request: " & ex.ToString())
            w = New TdsWriter()
            WriteError(w, 8009, 1, 16, "The incoming tabular data stream (TDS) protocol stream is incorrect: " & ex.Message, "", 1)
            WriteDone(w, TOK_DONE, DONE_ERROR, 0, 0)
        End Try
        Send(w)
    End Sub

    Private Sub SqlBatch(r As TdsReader, w As TdsWriter)
        Dim sql = r.ReadUnicode((r.Length - r.Position) \ 2)
        Dim err As SqlServerException = Nothing
        Try
            err = WriteResults(w, session.ExecuteBatch(sql, New List(Of SqlParameterValue)()), TOK_DONE)
        Catch ex As SqlServerException
            err = If(WriteResults(w, ex.Results, TOK_DONE), ex)
        Catch ex As Exception
            err = Unexpected(ex)
        End Try
        If err IsNot Nothing Then WriteError(w, err)
        ' Whether an ended transaction is reported as rolled back or committed rests only on the
        ' word ROLLBACK appearing anywhere in the text, even in a comment or string; SQL Server
        ' reports what actually happened.
        SyncTransaction(w, sql.IndexOf("ROLLBACK", StringComparison.OrdinalIgnoreCase) >= 0)
        WriteDone(w, TOK_DONE, If(err Is Nothing, 0, DONE_ERROR), 0, 0)
    End Sub

    ''' <summary>An RPC request: one or more calls of sp_executesql or of stored procedures.</summary>
    Private Sub Rpc(r As TdsReader, w As TdsWriter)
        Do
            Dim nameLength = r.ReadUInt16()
            Dim procId = 0
            Dim name As String = Nothing
            If nameLength = &HFFFF Then
                procId = r.ReadUInt16()
            Else
                name = r.ReadUnicode(nameLength)
            End If
            r.ReadUInt16() ' option flags
            Dim params As New List(Of SqlParameterValue)()
            Dim types As New List(Of TdsTypeInfo)()
            While Not r.AtEnd
                Dim b = r.PeekByte()
                If b = &HFF OrElse b = &HFE Then Exit While
                Dim p As New SqlParameterValue With {.Name = r.ReadBVarChar()}
                Dim flags = r.ReadByte()
                Dim ti = TdsTypeInfo.Read(r)
                p.Value = ti.ReadValue(r)
                If p.Name <> "" AndAlso Not p.Name.StartsWith("@") Then p.Name = "@" & p.Name
                p.SqlType = ti.SqlTypeName()
                p.Precision = ti.Precision
                p.Scale = ti.Scale
                p.MaxLength = ti.SqlMaxLength()
                p.IsOutput = (flags And 1) <> 0
                params.Add(p)
                types.Add(ti)
            End While
            Dim last = r.AtEnd
            RunRpc(w, procId, name, params, types, If(last, 0, DONE_MORE))
            If last Then Exit Do
            r.ReadByte() ' batch separator
            If r.AtEnd Then Exit Do
        Loop
    End Sub

    Private Sub RunRpc(w As TdsWriter, procId As Integer, name As String, params As List(Of SqlParameterValue),
                       types As List(Of TdsTypeInfo), finalStatus As Integer)
        Dim bare = If(name, "").Replace("[", "").Replace("]", "")
        Dim dot = bare.LastIndexOf("."c)
        Dim shortName = If(dot >= 0, bare.Substring(dot + 1), bare)
        Dim isExecuteSql = procId = 10 OrElse String.Equals(shortName, "sp_executesql", StringComparison.OrdinalIgnoreCase)
        Dim isRollback = False
        Dim err As SqlServerException = Nothing
        Try
            If isExecuteSql Then
                If params.Count = 0 Then Throw New SqlServerException(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.")
                Dim sql = TdsTypeInfo.ToText(params(0).Value)
                isRollback = sql.IndexOf("ROLLBACK", StringComparison.OrdinalIgnoreCase) >= 0
                ' The second parameter, the declaration string, is skipped unread, so parameter
                ' types come only from the RPC's own type info; SQL Server checks the call against
                ' that declaration.
                Dim results = session.ExecuteBatch(sql, params.Skip(2).ToList())
                err = WriteResults(w, results, TOK_DONEINPROC)
                If err Is Nothing Then err = WriteReturnValues(w, 0, params, types, Nothing)
            ElseIf name Is Nothing Then
                Throw New SqlServerException(2812, "Could not find stored procedure with id " & procId & ".")
            Else
                Dim outcome = session.ExecuteProcedure(bare, params)
                err = WriteResults(w, outcome.Results, TOK_DONEINPROC)
                If err Is Nothing Then err = WriteReturnValues(w, outcome.ReturnStatus, params, types, outcome.Outputs)
            End If
        Catch ex As SqlServerException
            err = If(WriteResults(w, ex.Results, TOK_DONEINPROC), ex)
        Catch ex As Exception
            err = Unexpected(ex)
        End Try
        If err IsNot Nothing Then
            WriteError(w, err, If(isExecuteSql, "", shortName))
            finalStatus = finalStatus Or DONE_ERROR
        End If
        SyncTransaction(w, isRollback)
        WriteDone(w, TOK_DONEPROC, finalStatus, 0, 0)
    End Sub

    ''' <summary>A transaction manager request: begin, commit, rollback, save.</summary>
    Private Sub TransactionRequest(r As TdsReader, w As TdsWriter)
        Dim kind = r.ReadUInt16()
        Dim doneStatus = 0
        Try
            Select Case kind
                Case 5 ' TM_BEGIN_XACT
                    ' The isolation level is read and ignored; SQL Server applies it to the new
                    ' transaction.
                    r.ReadByte() ' isolation level
                    session.BeginTransaction()
                    SyncTransaction(w, False)
                Case 7 ' TM_COMMIT_XACT
                    ' Commit reads nothing after the request type, so a trailing name or
                    ' begin-new-transaction flag is ignored, unlike SQL Server, which can start
                    ' the next transaction in the same request.
                    session.Commit()
                    SyncTransaction(w, False)
                Case 8 ' TM_ROLLBACK_XACT
                    Dim name = TransactionName(r)
                    If name <> "" Then
                        session.ExecuteBatch("ROLLBACK TRANSACTION [" & name.Replace("]", "]]") & "]", New List(Of SqlParameterValue)())
                    Else
                        session.Rollback()
                    End If
                    SyncTransaction(w, True)
                Case 9 ' TM_SAVE_XACT
                    session.SaveTransaction(TransactionName(r))
                Case Else
                    ' Every other request type, such as enlisting in a distributed transaction,
                    ' fails with 8509, whereas SQL Server supports them.
                    Throw New SqlServerException(8509, "Distributed transactions are not supported by this server.")
            End Select
        Catch ex As SqlServerException
            WriteError(w, ex)
            doneStatus = DONE_ERROR
            SyncTransaction(w, True)
        Catch ex As Exception
            WriteError(w, Unexpected(ex))
            doneStatus = DONE_ERROR
            SyncTransaction(w, True)
        End Try
        WriteDone(w, TOK_DONE, doneStatus, 0, 0)
    End Sub

    ''' <summary>A transaction name of a TM request: a byte of length in bytes, then UTF-16.</summary>
    Private Shared Function TransactionName(r As TdsReader) As String
        If r.AtEnd Then Return ""
        Return Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte()))
    End Function

    ''' <summary>Tells the client (ENVCHANGE 8/9/10) where the session's transaction began or ended.</summary>
    Private Sub SyncTransaction(w As TdsWriter, rolledBack As Boolean)
        Dim open As Boolean
        Try
            open = session.InTransaction
        Catch ex As Exception
            Return
        End Try
        If open AndAlso transactionId = 0 Then
            transactionId = Threading.Interlocked.Increment(lastTransaction)
            WriteEnvChange(w, ENV_BEGINTRAN, BitConverter.GetBytes(transactionId), New Byte() {})
        ElseIf Not open AndAlso transactionId <> 0 Then
            WriteEnvChange(w, If(rolledBack, ENV_ROLLBACKTRAN, ENV_COMMITTRAN), New Byte() {}, BitConverter.GetBytes(transactionId))
            transactionId = 0
        End If
    End Sub

    Private Shared Function Unexpected(ex As Exception) As SqlServerException
        Console.Error.WriteLine("TDS: engine failed: " & ex.ToString())
        Return New SqlServerException(50000, ex.Message)
    End Function

    ' ---------------------------------------------------------------- tokens

    Private Sub WriteToken(w As TdsWriter, token As Byte, body As TdsWriter)
        w.WriteByte(token)
        w.WriteUInt16(body.Length)
        w.WriteBytes(body.ToArray())
    End Sub

    Private Sub WriteEnvChange(w As TdsWriter, type As Byte, newValue As String, oldValue As String)
        Dim env As New TdsWriter()
        env.WriteByte(type)
        env.WriteBVarChar(newValue)
        env.WriteBVarChar(oldValue)
        WriteToken(w, TOK_ENVCHANGE, env)
    End Sub

    Private Sub WriteEnvChange(w As TdsWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        Dim env As New TdsWriter()
        env.WriteByte(type)
        env.WriteBVarByte(newValue)
        env.WriteBVarByte(oldValue)
        WriteToken(w, TOK_ENVCHANGE, env)
    End Sub

    Private Sub WriteDone(w As TdsWriter, token As Byte, status As Integer, curCmd As Integer, rowCount As Long)
        w.WriteByte(token)
        w.WriteUInt16(status)
        w.WriteUInt16(curCmd)
        w.WriteInt64(rowCount)
    End Sub

    Private Sub WriteError(w As TdsWriter, ex As SqlServerException, Optional procName As String = "")
        WriteError(w, ex.Number, ex.State, ex.Severity, ex.Message, procName, ex.LineNumber)
    End Sub

    Private Sub WriteError(w As TdsWriter, number As Integer, state As Integer, severity As Integer, message As String,
                           procName As String, line As Integer)
        Dim e As New TdsWriter()
        e.WriteInt32(number)
        e.WriteByte(state)
        e.WriteByte(severity)
        e.WriteUsVarChar(message)
        e.WriteBVarChar(Environment.MachineName)
        e.WriteBVarChar(procName)
        e.WriteInt32(line)
        WriteToken(w, TOK_ERROR, e)
    End Sub

    ''' <summary>RETURNSTATUS, then RETURNVALUE for each output parameter, typed as the client sent it;
    ''' a conversion error instead where a value doesn't fit its type.</summary>
    Private Function WriteReturnValues(target As TdsWriter, returnStatus As Integer, params As List(Of SqlParameterValue),
                                       types As List(Of TdsTypeInfo), outputs As List(Of SqlParameterValue)) As SqlServerException
        Dim w As New TdsWriter()
        w.WriteByte(TOK_RETURNSTATUS)
        w.WriteInt32(returnStatus)
        For i = 0 To params.Count - 1
            Dim p = params(i)
            If Not p.IsOutput Then Continue For
            Dim value = p.Value
            If outputs IsNot Nothing Then
                Dim bare = p.Name.TrimStart("@"c)
                Dim found = outputs.FirstOrDefault(Function(o) o IsNot Nothing AndAlso
                    String.Equals(If(o.Name, "").TrimStart("@"c), bare, StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then value = found.Value
            End If
            Dim ti = types(i)
            w.WriteByte(TOK_RETURNVALUE)
            w.WriteUInt16(i)
            w.WriteBVarChar(p.Name)
            w.WriteByte(1)
            w.WriteUInt32(0)
            w.WriteUInt16(1)
            ti.WriteTypeInfo(w)
            Try
                ti.WriteValue(w, value)
            Catch ex As Exception
                Return ConversionError(value, p.SqlType, ex)
            End Try
        Next
        target.WriteBytes(w.ToArray())
        Return Nothing
    End Function

    ''' <summary>Each statement's result set (COLMETADATA, ROWs) and its DONE/DONEINPROC with the row count;
    ''' stops at a value that doesn't fit its column's type and gives back that conversion error.</summary>
    Private Function WriteResults(target As TdsWriter, results As List(Of StatementResult), doneToken As Byte) As SqlServerException
        If results Is Nothing Then Return Nothing
        For Each result In results
            If result Is Nothing Then Continue For
            If result.Columns IsNot Nothing AndAlso result.Columns.Count > 0 Then
                Dim rows = If(result.Rows, New List(Of Object())())
                Dim types As New List(Of TdsTypeInfo)()
                Dim w As New TdsWriter()
                w.WriteByte(TOK_COLMETADATA)
                w.WriteUInt16(result.Columns.Count)
                For c = 0 To result.Columns.Count - 1
                    Dim ti = TdsTypeInfo.ForColumn(result.Columns(c), rows, c)
                    types.Add(ti)
                    w.WriteUInt32(0)
                    ' Every column is sent as nullable, whatever its declaration, where SQL Server
                    ' reports each column's real nullability.
                    w.WriteUInt16(&H9) ' nullable, updatable unknown
                    ti.WriteTypeInfo(w)
                    w.WriteBVarChar(result.Columns(c).Name)
                Next
                For Each row In rows
                    w.WriteByte(TOK_ROW)
                    For c = 0 To types.Count - 1
                        Dim value = If(c < row.Length, row(c), Nothing)
                        Try
                            types(c).WriteValue(w, value)
                        Catch ex As Exception
                            Return ConversionError(value, result.Columns(c).SqlType, ex)
                        End Try
                    Next
                Next
                WriteDone(w, doneToken, DONE_MORE Or DONE_COUNT, CMD_SELECT, rows.Count)
                target.WriteBytes(w.ToArray())
            ElseIf result.RowCount >= 0 Then
                WriteDone(target, doneToken, DONE_MORE Or DONE_COUNT, CMD_CHANGE, result.RowCount)
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function ConversionError(value As Object, sqlType As String, ex As Exception) As SqlServerException
        Console.Error.WriteLine("TDS: cannot send " & TdsTypeInfo.ToText(value) & " as " & sqlType & ": " & ex.Message)
        Return New SqlServerException(245, "Conversion failed when converting the value '" & TdsTypeInfo.ToText(value) &
                                      "' to data type " & sqlType & ".")
    End Function
End Class
