' Stand-in for Microsoft SQL Server, T-SQL engine: one client session on one catalog (replaces
' SQL Server's session, catalog and batch execution). Each catalog is one SQLite database
' (dataFolder/catalog.db); each session has its own SQLite connection. Batches are parsed with
' ScriptDom; queries and data changes are translated to SQLite SQL (EngineTranslate.vb) and the
' procedural statements (variables, IF, WHILE, EXEC, transactions) run here.

Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class VarInfo
    Public Name As String
    Public Type As TType
    ''' <summary>Storage form.</summary>
    Public Value As Object = DBNull.Value
    ''' <summary>For table variables: the temp table that holds the rows.</summary>
    Public TableName As String
End Class

Public Class ColInfo
    Public Name As String
    Public Type As TType
    Public NotNull As Boolean
    Public Identity As Boolean
    ''' <summary>A computed column (SQLite's generated column): read, never written.</summary>
    Public Computed As Boolean
    ''' <summary>T-SQL text of the column's default, if any.</summary>
    Public DefaultSql As String
End Class

Public Class TableInfo
    Public Name As String
    Public IsTemp As Boolean
    Public Cols As New List(Of ColInfo)
    Public IdentityCol As ColInfo
    Public Function FindCol(n As String) As ColInfo
        n = n.TrimEnd(" "c)
        Return Cols.FirstOrDefault(Function(c) String.Equals(c.Name.TrimEnd(" "c), n, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Friend Class Frame
    Public Vars As New Dictionary(Of String, VarInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Procedures and dynamic SQL drop the #temp tables they made when they end.</summary>
    Public DropsTemps As Boolean
    Public TempTables As New List(Of String)
End Class

''' <summary>An error of RAISERROR: it ends no statement but its own.</summary>
Public Class RaisedError
    Inherits SqlServerException
    Public Sub New(number As Integer, message As String)
        MyBase.New(number, message)
    End Sub
End Class

Friend Class ReturnSignal
    Inherits Exception
    Public Value As Integer
End Class
Friend Class BreakSignal
    Inherits Exception
End Class
Friend Class ContinueSignal
    Inherits Exception
End Class

Partial Public Class Session
    Implements IDisposable

    Private conn As SqliteConnection
    Private ReadOnly dataFolder As String
    Private ReadOnly catalog As String
    Private frames As New Stack(Of Frame)
    Private tranCount As Integer
    Private noCount As Boolean
    Private nestLevel As Integer
    Private results As New List(Of StatementResult)
    Private scriptText As String
    Private tableVarSeq As Integer
    Private savepoints As New List(Of String)

    Private tableCache As New Dictionary(Of String, TableInfo)(StringComparer.OrdinalIgnoreCase)
    Private schemaVersion As Long = -1

    Public Sub New(dataFolder As String, catalog As String)
        Me.dataFolder = dataFolder
        Me.catalog = catalog
        Directory.CreateDirectory(dataFolder)
        Dim path = CatalogPath(dataFolder, catalog)
        conn = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = path, .Pooling = False, .DefaultTimeout = 10}.ToString())
        conn.Open()
        ' A session waits at most 10 seconds for another session's lock before SQLite reports
        ' busy, which MapError turns into 1222. SQL Server waits without limit under its default
        ' LOCK_TIMEOUT of -1.
        RawExec("PRAGMA busy_timeout = 10000")
        RawExec("PRAGMA journal_mode = WAL")
        RegisterFunctions()
        RegisterSessionFunctions()
        RawExec("CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)")
        RawExec("CREATE TABLE IF NOT EXISTS __defaults (tbl TEXT COLLATE NOCASE, col TEXT COLLATE NOCASE, expr TEXT, PRIMARY KEY (tbl, col))")
        RawExec("CREATE TEMP TABLE IF NOT EXISTS __tdefaults (tbl TEXT COLLATE NOCASE, col TEXT COLLATE NOCASE, expr TEXT, PRIMARY KEY (tbl, col))")
    End Sub

    Private Sub RegisterSessionFunctions()
        Reg("__getvar", Function(a)
                            Dim v = FindVar(CStr(a(0)))
                            Return v.Value
                        End Function)
        Reg("__setvar", Function(a)
                            Dim v = FindVar(CStr(a(0)))
                            v.Value = If(Nul(a(1)), DBNull.Value, ConvertValue(a(1), v.Type, ParseTypeText(CStr(a(2))), -1, True))
                            If v.Value Is Nothing Then v.Value = DBNull.Value
                            Return Nothing
                        End Function)
        Reg("__objname", Function(a) If(Nul(a(0)), Nothing, ObjName(Txt(a(0)))))
    End Sub

    ' ------------------------------------------------------------------ public members

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return tranCount > 0
        End Get
    End Property

    Public Function ExecuteBatch(sql As String, parameters As List(Of SqlParameterValue)) As List(Of StatementResult)
        Enter()
        results = New List(Of StatementResult)
        ' with parameters the client sent sp_executesql: a nested scope, as in SQL Server, that
        ' drops its #temp tables and restores SET NOCOUNT when it ends
        Dim isRpc = parameters IsNot Nothing AndAlso parameters.Count > 0
        Dim fr As New Frame With {.DropsTemps = isRpc}
        Dim savedNoCount = noCount
        If parameters IsNot Nothing Then
            For Each p In parameters
                Dim v = ParamVar(p)
                fr.Vars(v.Name) = v
            Next
        End If
        frames.Push(fr)
        Try
            Try
                RunText(sql)
            Catch ex As ReturnSignal
            End Try
            If parameters IsNot Nothing Then
                For Each p In parameters
                    If p.IsOutput Then p.Value = FromStorage(fr.Vars(NormVar(p.Name)).Value, fr.Vars(NormVar(p.Name)).Type)
                Next
            End If
            ThrowDeferred()
            Return results
        Catch ex As SqlServerException
            ex.Results = results
            CheckTranState()
            Throw
        Catch ex As Exception When Not TypeOf ex Is SqlServerException
            Dim e2 As New SqlServerException(50000, "SQL Server stand-in: " & ex.Message) With {.Results = results}
            CheckTranState()
            Throw e2
        Finally
            EndFrame(fr)
            If isRpc Then noCount = savedNoCount
        End Try
    End Function

    Public Function ExecuteProcedure(name As String, parameters As List(Of SqlParameterValue)) As ProcedureOutcome
        Enter()
        results = New List(Of StatementResult)
        Dim outcome As New ProcedureOutcome
        Dim args As New List(Of ProcArg)
        If parameters IsNot Nothing Then
            For Each p In parameters
                Dim v = ParamVar(p)
                args.Add(New ProcArg With {.Name = If(String.IsNullOrEmpty(p.Name), Nothing, v.Name), .Value = v.Value, .Type = v.Type, .IsOutput = p.IsOutput})
            Next
        End If
        Try
            Dim outs As Dictionary(Of String, VarInfo) = Nothing
            outcome.ReturnStatus = CallProcedure(ObjName(name), args, outs)
            If parameters IsNot Nothing Then
                For Each p In parameters
                    If p.IsOutput AndAlso Not String.IsNullOrEmpty(p.Name) AndAlso outs.ContainsKey(NormVar(p.Name)) Then
                        Dim v = outs(NormVar(p.Name))
                        Dim o As New SqlParameterValue With {.Name = p.Name, .SqlType = p.SqlType, .Precision = p.Precision, .Scale = p.Scale, .MaxLength = p.MaxLength, .IsOutput = True,
                            .Value = FromStorage(v.Value, v.Type)}
                        p.Value = o.Value
                        outcome.Outputs.Add(o)
                    End If
                Next
            End If
            outcome.Results = results
            ThrowDeferred()
            Return outcome
        Catch ex As SqlServerException
            ex.Results = results
            CheckTranState()
            Throw
        Catch ex As ReturnSignal
            Return outcome
        Catch ex As Exception
            Dim e2 As New SqlServerException(50000, "SQL Server stand-in: " & ex.Message) With {.Results = results}
            CheckTranState()
            Throw e2
        End Try
    End Function

    Public Sub BeginTransaction()
        Enter()
        BeginTran()
    End Sub

    Public Sub Commit()
        Enter()
        CommitTran()
    End Sub

    Public Sub Rollback()
        Enter()
        RollbackTran(Nothing)
    End Sub

    Public Sub SaveTransaction(name As String)
        Enter()
        SaveTran(name)
    End Sub

    Public Sub Reset()
        If txStarted Then
            Try
                TxExec("ROLLBACK")
            Catch
            End Try
        End If
        tranCount = 0
        txStarted = False
        savepoints.Clear()
        Dim temps As New List(Of String)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "SELECT name FROM temp.sqlite_master WHERE type = 'table' AND name <> '__tdefaults'"
            Using r = cmd.ExecuteReader()
                While r.Read() : temps.Add(r.GetString(0)) : End While
            End Using
        End Using
        For Each t In temps
            RawExec("DROP TABLE temp." & QN(t))
        Next
        RawExec("DELETE FROM temp.__tdefaults")
        frames.Clear()
        deferredErrors.Clear()
        noCount = False
        tableCache.Clear()
    End Sub

    Public Shared Sub LoadScript(dataFolder As String, catalog As String, scriptPath As String)
        Directory.CreateDirectory(dataFolder)
        Dim path = CatalogPath(dataFolder, catalog)
        For Each f In {path, path & "-wal", path & "-shm"}
            If File.Exists(f) Then File.Delete(f)
        Next
        Dim text = File.ReadAllText(scriptPath)
        Dim lines = text.Replace(vbCrLf, vbLf).Split(ChrW(10))
        Using s As New Session(dataFolder, catalog)
            Dim sb As New StringBuilder()
            Dim startLine = 1
            For i = 0 To lines.Length
                ' GO with a count ends the batch just as plain GO does, and the batch runs once.
                ' sqlcmd and SSMS run the batch that many times.
                Dim isGo = i < lines.Length AndAlso System.Text.RegularExpressions.Regex.IsMatch(lines(i), "^\s*GO\s*(\d+)?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If i = lines.Length OrElse isGo Then
                    Dim batch = sb.ToString()
                    If batch.Trim() <> "" Then
                        Try
                            s.ExecuteBatch(batch, Nothing)
                        Catch ex As SqlServerException
                            Dim e2 As New SqlServerException(ex.Number, $"{IO.Path.GetFileName(scriptPath)}, batch at line {startLine}, line {startLine + ex.LineNumber - 1}: {ex.Message}")
                            e2.LineNumber = startLine + ex.LineNumber - 1
                            Throw e2
                        End Try
                    End If
                    sb.Clear()
                    startLine = i + 2
                Else
                    sb.Append(lines(i)).Append(ChrW(10))
                End If
            Next
            ' A transaction the script leaves open is committed here. SQL Server rolls back a
            ' transaction that is still open when its connection closes.
            If s.tranCount > 0 Then s.CommitTran()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If conn Is Nothing Then Return
        Try
            If txStarted Then TxExec("ROLLBACK")
        Catch
        End Try
        conn.Dispose()
        conn = Nothing
    End Sub

    ' ------------------------------------------------------------------ plumbing

    ''' <summary>dataFolder/catalog.db; catalog names are case-insensitive, as in SQL Server.</summary>
    Private Shared Function CatalogPath(dataFolder As String, catalog As String) As String
        For Each f In Directory.GetFiles(dataFolder, "*.db")
            If String.Equals(IO.Path.GetFileNameWithoutExtension(f), catalog, StringComparison.OrdinalIgnoreCase) Then Return f
        Next
        Return IO.Path.Combine(dataFolder, catalog & ".db")
    End Function

    Private Sub Enter()
        deferredErrors.Clear()
        Dim v As Long
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "PRAGMA schema_version"
            v = CLng(cmd.ExecuteScalar())
        End Using
        If v <> schemaVersion Then
            tableCache.Clear()
            schemaVersion = v
        End If
    End Sub

    Private Shared Function NormVar(n As String) As String
        If n Is Nothing Then Return Nothing
        Return If(n.StartsWith("@"), n, "@" & n)
    End Function

    Private Function ParamVar(p As SqlParameterValue) As VarInfo
        Dim t As TType
        If String.IsNullOrEmpty(p.SqlType) Then
            t = TType.OfValue(p.Value)
        Else
            t = New TType(p.SqlType.ToLowerInvariant(), p.Precision, p.Scale, p.MaxLength)
            If t.IsDec AndAlso p.Precision = 0 Then t.Precision = 38
            If t.IsDec AndAlso TypeOf p.Value Is Decimal Then
                t.Scale = Math.Max(t.Scale, CInt((Decimal.GetBits(CDec(p.Value))(3) >> 16) And &HFF))
                If t.Precision < t.Scale + 1 Then t.Precision = 38
            End If
            If t.IsStr AndAlso t.MaxLength = 0 Then t.MaxLength = -1
        End If
        Dim v As New VarInfo With {.Name = NormVar(p.Name), .Type = t}
        v.Value = ToStorage(p.Value, t, TType.OfValue(p.Value))
        Return v
    End Function

    Friend Function FindVar(name As String) As VarInfo
        If frames.Count = 0 Then Return Nothing
        Dim v As VarInfo = Nothing
        frames.Peek().Vars.TryGetValue(name, v)
        Return v
    End Function

    Private Sub EndFrame(fr As Frame)
        If fr.DropsTemps Then
            For Each t In fr.TempTables
                Try
                    RawExec("DROP TABLE IF EXISTS temp." & QN(t))
                    RawExec("DELETE FROM temp.__tdefaults WHERE tbl = " & Lit(t))
                Catch
                End Try
            Next
        End If
        For Each v In fr.Vars.Values
            If v.TableName IsNot Nothing Then
                Try
                    RawExec("DROP TABLE IF EXISTS temp." & QN(v.TableName))
                    RawExec("DELETE FROM temp.__tdefaults WHERE tbl = " & Lit(v.TableName))
                Catch
                End Try
            End If
        Next
        tableCache.Clear()
        If frames.Count > 0 AndAlso frames.Peek() Is fr Then frames.Pop()
    End Sub

    Private Sub RawExec(sql As String)
        EnsureTx()
        Using cmd = conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function MakeCommand(sql As String) As SqliteCommand
        Dim cmd = conn.CreateCommand()
        cmd.CommandText = sql
        For Each kv In curParams
            cmd.Parameters.AddWithValue(kv.Key, If(kv.Value, DBNull.Value))
        Next
        Return cmd
    End Function

    Private Function MapError(ex As SqliteException, sql As String) As SqlServerException
        If pendingError IsNot Nothing Then
            Dim p = pendingError
            pendingError = Nothing
            Return p
        End If
        Dim msg = ex.Message
        Dim m = Text.RegularExpressions.Regex.Match(msg, "(UNIQUE|NOT NULL|PRIMARY KEY) constraint failed: ([^\s']+)")
        If ex.SqliteErrorCode = 19 AndAlso m.Success Then
            Dim what = m.Groups(2).Value
            Dim parts = what.Split(","c)(0).Split("."c)
            Dim tbl = parts(0), col = If(parts.Length > 1, parts(1), "")
            If m.Groups(1).Value = "NOT NULL" Then
                ' The message always ends with "INSERT fails", even for an UPDATE that sets NULL.
                ' SQL Server ends it with "UPDATE fails" in that case.
                Return New SqlServerException(515, $"Cannot insert the value NULL into column '{col}', table '{catalog}.dbo.{tbl}'; column does not allow nulls. INSERT fails.")
            End If
            If ex.SqliteExtendedErrorCode = 1555 Then
                ' The constraint name is built as PK_ or UQ_ plus the table name. SQL Server
                ' reports the constraint's real name, which for an unnamed key is one it generated
                ' itself.
                Return New SqlServerException(2627, $"Violation of PRIMARY KEY constraint 'PK_{tbl}'. Cannot insert duplicate key in object 'dbo.{tbl}'.")
            End If
            Return New SqlServerException(2627, $"Violation of UNIQUE KEY constraint 'UQ_{tbl}'. Cannot insert duplicate key in object 'dbo.{tbl}'.")
        End If
        If ex.SqliteErrorCode = 5 OrElse ex.SqliteErrorCode = 6 Then Return New SqlServerException(1222, "Lock request time out period exceeded.")
        m = Text.RegularExpressions.Regex.Match(msg, "no such table: (\S+)")
        If m.Success Then Return New SqlServerException(208, $"Invalid object name '{m.Groups(1).Value.Replace("main.", "").Replace("temp.", "")}'.")
        m = Text.RegularExpressions.Regex.Match(msg, "no such column: (\S+)")
        If m.Success Then Return New SqlServerException(207, $"Invalid column name '{m.Groups(1).Value.Split("."c).Last()}'.")
        Return New SqlServerException(50000, "SQL Server stand-in: SQLite error: " & msg & " [in: " & sql & "]")
    End Function

    Private Sub CheckTranState()
        If txStarted AndAlso SQLitePCL.raw.sqlite3_get_autocommit(conn.Handle) <> 0 Then
            tranCount = 0
            txStarted = False
            savepoints.Clear()
        End If
    End Sub

    ''' <summary>A T-SQL transaction takes SQLite's write lock only at its first change, so a
    ''' transaction that only reads (or is begun and left) blocks no other session; reads
    ''' before that see the latest committed rows, as READ COMMITTED does.</summary>
    Private txStarted As Boolean

    Private Sub EnsureTx()
        If tranCount > 0 AndAlso Not txStarted Then
            Try
                ' BEGIN IMMEDIATE takes SQLite's write lock on the whole catalog file. A second
                ' session's first change therefore waits even when it touches other rows or
                ' tables, where SQL Server's row and page locks would let both go on.
                TxExec("BEGIN IMMEDIATE")
            Catch ex As SqliteException
                Throw MapError(ex, "BEGIN")
            End Try
            txStarted = True
        End If
    End Sub

    ''' <summary>Transaction control, run as it is.</summary>
    Private Sub TxExec(sql As String)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a query; storage values of every row.</summary>
    Private Function RunQuery(sql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Try
            Using cmd = MakeCommand(sql)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        r.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End Using
        Catch ex As SqliteException
            CheckTranState()
            Throw MapError(ex, sql)
        Catch ex As SqlServerException
            pendingError = Nothing
            Throw
        Finally
            curParams = New Dictionary(Of String, Object)
        End Try
        Return rows
    End Function

    Private Function RunNonQuery(sql As String) As Integer
        EnsureTx()
        Try
            Using cmd = MakeCommand(sql)
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException
            CheckTranState()
            Throw MapError(ex, sql)
        Finally
            curParams = New Dictionary(Of String, Object)
        End Try
    End Function

    Private Function Scalar(sql As String) As Object
        Dim rows = RunQuery(sql)
        If rows.Count = 0 Then Return DBNull.Value
        Return rows(0)(0)
    End Function

    ' ------------------------------------------------------------------ metadata

    Friend Function GetTable(name As String) As TableInfo
        Dim ti As TableInfo = Nothing
        If tableCache.TryGetValue(name, ti) Then Return ti
        Dim realName As String = Nothing, isTemp = False
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "SELECT name, 1 FROM temp.sqlite_master WHERE type = 'table' AND name = $n COLLATE NOCASE UNION ALL SELECT name, 0 FROM main.sqlite_master WHERE type = 'table' AND name = $n COLLATE NOCASE"
            cmd.Parameters.AddWithValue("$n", name)
            Using r = cmd.ExecuteReader()
                If r.Read() Then realName = r.GetString(0) : isTemp = r.GetInt64(1) = 1
            End Using
        End Using
        If realName Is Nothing OrElse realName.StartsWith("__") Then Return Nothing
        ti = New TableInfo With {.Name = realName, .IsTemp = isTemp}
        Using cmd = conn.CreateCommand()
            cmd.CommandText = $"SELECT name, type, ""notnull"", hidden FROM pragma_table_xinfo($n, {If(isTemp, "'temp'", "'main'")}) ORDER BY cid"
            cmd.Parameters.AddWithValue("$n", realName)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim ident As Boolean
                    Dim c As New ColInfo With {.Name = r.GetString(0), .Type = TType.FromDecl(r.GetString(1), ident), .NotNull = r.GetInt64(2) = 1}
                    c.Identity = ident
                    c.Computed = r.GetInt64(3) >= 2
                    If ident Then ti.IdentityCol = c
                    ti.Cols.Add(c)
                End While
            End Using
        End Using
        Using cmd = conn.CreateCommand()
            cmd.CommandText = $"SELECT col, expr FROM {If(isTemp, "temp.__tdefaults", "main.__defaults")} WHERE tbl = $n"
            cmd.Parameters.AddWithValue("$n", realName)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim c = ti.FindCol(r.GetString(0))
                    If c IsNot Nothing Then c.DefaultSql = r.GetString(1)
                End While
            End Using
        End Using
        tableCache(name) = ti
        Return ti
    End Function

    Private Function ParseText(sql As String) As TSqlScript
        Dim parser As New TSql160Parser(True)
        Dim errors As IList(Of ParseError) = Nothing
        Dim frag = parser.Parse(New StringReader(sql), errors)
        If errors IsNot Nothing AndAlso errors.Count > 0 Then
            Dim e = errors(0)
            ' Every parse error is reported as 102 with ScriptDom's message text. SQL Server uses
            ' several numbers and its own wording, for example 156 for a misplaced keyword.
            Dim ex As New SqlServerException(102, e.Message)
            ex.LineNumber = e.Line
            ex.Severity = 15
            Throw ex
        End If
        Return DirectCast(frag, TSqlScript)
    End Function

    ' ------------------------------------------------------------------ statements

    Private Sub RunText(sql As String)
        Dim script = ParseText(sql)
        Dim saved = scriptText
        scriptText = sql
        Try
            For Each b In script.Batches
                For Each st In b.Statements
                    ExecStatement(st)
                Next
            Next
        Finally
            scriptText = saved
        End Try
    End Sub

    Private Function TextOf(f As TSqlFragment) As String
        Return scriptText.Substring(f.StartOffset, f.FragmentLength)
    End Function

    Private Sub AddCount(n As Integer)
        If Not noCount Then results.Add(New StatementResult With {.RowCount = n})
    End Sub

    Private Sub ExecStatements(list As StatementList)
        If list Is Nothing Then Return
        For Each s In list.Statements
            ExecStatement(s)
        Next
    End Sub

    Private Sub ExecStatement(st As TSqlStatement)
        curParams = New Dictionary(Of String, Object)
        Try
            ExecStatementInner(st)
        Catch ex As SqlServerException
            If ex.LineNumber <= 1 AndAlso st.StartLine > 0 Then ex.LineNumber = st.StartLine
            If EndsStatementOnly(ex) Then
                ' as in SQL Server, this error ends the statement, not the batch: the error
                ' goes to the client when the batch ends
                deferredErrors.Add(ex)
                Return
            End If
            Throw
        End Try
    End Sub

    ''' <summary>Errors after which SQL Server goes on with the next statement.</summary>
    Private Shared Function EndsStatementOnly(ex As SqlServerException) As Boolean
        Select Case ex.Number
            Case 2627, 2601, 515, 547, 8152, 8134, 3902, 3903, 50000
                Return ex.Number <> 50000 OrElse TypeOf ex Is RaisedError
        End Select
        Return TypeOf ex Is RaisedError
    End Function

    Private deferredErrors As New List(Of SqlServerException)

    ''' <summary>Ends a public call: the first deferred error, if any, goes to the client.</summary>
    Private Sub ThrowDeferred()
        If deferredErrors.Count = 0 Then Return
        Dim ex = deferredErrors(0)
        deferredErrors.Clear()
        ex.Results = results
        Throw ex
    End Sub

    Private Sub ExecStatementInner(st As TSqlStatement)
        Select Case True
            Case TypeOf st Is SelectStatement : ExecSelect(DirectCast(st, SelectStatement))
            Case TypeOf st Is InsertStatement : ExecInsert(DirectCast(st, InsertStatement))
            Case TypeOf st Is UpdateStatement : ExecUpdate(DirectCast(st, UpdateStatement))
            Case TypeOf st Is DeleteStatement : ExecDelete(DirectCast(st, DeleteStatement))
            Case TypeOf st Is DeclareVariableStatement
                For Each d In DirectCast(st, DeclareVariableStatement).Declarations
                    Dim v As VarInfo = Nothing
                    ' a DECLARE met again (in a loop) keeps the variable and its value
                    If Not frames.Peek().Vars.TryGetValue(d.VariableName.Value, v) OrElse v.TableName IsNot Nothing Then
                        v = New VarInfo With {.Name = d.VariableName.Value, .Type = TypeFromRef(d.DataType, 1)}
                        frames.Peek().Vars(v.Name) = v
                    End If
                    If d.Value IsNot Nothing Then AssignVar(v, TExpr(d.Value, Nothing))
                Next
            Case TypeOf st Is DeclareTableVariableStatement
                Dim body = DirectCast(st, DeclareTableVariableStatement).Body
                Dim existing As VarInfo = Nothing
                If frames.Peek().Vars.TryGetValue(body.VariableName.Value, existing) AndAlso existing.TableName IsNot Nothing Then Return
                tableVarSeq += 1
                Dim tn = body.VariableName.Value & "#" & tableVarSeq
                ' The rows live in a SQLite temp table inside the open SQLite transaction, so a
                ' ROLLBACK also undoes changes to them. SQL Server leaves a table variable's rows
                ' as they were when a transaction rolls back.
                CreateTableFrom(tn, True, body.Definition)
                frames.Peek().Vars(body.VariableName.Value) = New VarInfo With {.Name = body.VariableName.Value, .TableName = tn, .Type = TType.Int}
            Case TypeOf st Is SetVariableStatement : ExecSetVar(DirectCast(st, SetVariableStatement))
            Case TypeOf st Is IfStatement
                Dim i = DirectCast(st, IfStatement)
                If EvalBool(i.Predicate) Then
                    ExecStatement(i.ThenStatement)
                ElseIf i.ElseStatement IsNot Nothing Then
                    ExecStatement(i.ElseStatement)
                End If
            Case TypeOf st Is WhileStatement
                Dim w = DirectCast(st, WhileStatement)
                While EvalBool(w.Predicate)
                    Try
                        ExecStatement(w.Statement)
                    Catch ex As BreakSignal
                        Exit While
                    Catch ex As ContinueSignal
                    End Try
                End While
            Case TypeOf st Is BreakStatement : Throw New BreakSignal()
            Case TypeOf st Is ContinueStatement : Throw New ContinueSignal()
            Case TypeOf st Is BeginEndBlockStatement : ExecStatements(DirectCast(st, BeginEndBlockStatement).StatementList)
            Case TypeOf st Is ReturnStatement
                Dim r = DirectCast(st, ReturnStatement)
                Dim val = 0
                If r.Expression IsNot Nothing Then
                    Dim x = EvalExpr(TExpr(r.Expression, Nothing))
                    If Not IsNullValue(x.Item1) Then val = CInt(ConvertValue(x.Item1, TType.Int, x.Item2, -1, False))
                End If
                Throw New ReturnSignal With {.Value = val}
            Case TypeOf st Is PrintStatement
                ' The expression is evaluated, so its errors still surface, but the text goes
                ' nowhere. SQL Server sends PRINT output to the client as an informational
                ' message.
                EvalExpr(TExpr(DirectCast(st, PrintStatement).Expression, Nothing))
            Case TypeOf st Is PredicateSetStatement
                Dim p = DirectCast(st, PredicateSetStatement)
                If p.Options.HasFlag(SetOptions.NoCount) Then noCount = p.IsOn
                ' SET XACT_ABORT ON raises a not-supported error here. In SQL Server it makes any
                ' run-time error roll back the whole transaction.
                If p.Options.HasFlag(SetOptions.XactAbort) AndAlso p.IsOn Then Throw NotSupported("SET XACT_ABORT ON")
            Case TypeOf st Is SetCommandStatement
                Throw NotSupported("SET " & String.Join(", ", DirectCast(st, SetCommandStatement).Commands.Select(Function(c) If(TypeOf c Is GeneralSetCommand, DirectCast(c, GeneralSetCommand).CommandType.ToString().ToUpperInvariant(), c.GetType().Name))))
            ' These are accepted and ignored. SET IDENTITY_INSERT in particular changes nothing:
            ' an INSERT that lists an identity column is taken whether it is ON or OFF, where SQL
            ' Server rejects it with error 544 while it is OFF.
            Case TypeOf st Is SetIdentityInsertStatement, TypeOf st Is SetTransactionIsolationLevelStatement, TypeOf st Is SetErrorLevelStatement, TypeOf st Is SetOnOffStatement, TypeOf st Is SetTextSizeStatement, TypeOf st Is SetStatisticsStatement
                ' session options with no bearing on the stand-in's results
            Case TypeOf st Is SetRowCountStatement
                Dim n = EvalExpr(TExpr(DirectCast(st, SetRowCountStatement).NumberRows, Nothing))
                If Not IsNullValue(n.Item1) AndAlso CLng(n.Item1) <> 0 Then Throw NotSupported("SET ROWCOUNT other than 0")
            Case TypeOf st Is BeginTransactionStatement
                BeginTran()
            Case TypeOf st Is CommitTransactionStatement : CommitTran()
            Case TypeOf st Is RollbackTransactionStatement
                Dim nm = DirectCast(st, RollbackTransactionStatement).Name
                RollbackTran(If(nm Is Nothing, Nothing, IdOrValue(nm)))
            Case TypeOf st Is SaveTransactionStatement
                SaveTran(IdOrValue(DirectCast(st, SaveTransactionStatement).Name))
            Case TypeOf st Is CreateTableStatement : ExecCreateTable(DirectCast(st, CreateTableStatement))
            Case TypeOf st Is DropTableStatement
                Dim d = DirectCast(st, DropTableStatement)
                For Each o In d.Objects
                    Dim ti = GetTable(TableKeyName(o))
                    If ti Is Nothing Then
                        If d.IsIfExists Then Continue For
                        Throw New SqlServerException(3701, $"Cannot drop the table '{o.BaseIdentifier.Value}', because it does not exist or you do not have permission.")
                    End If
                    DropTable(ti)
                Next
            Case TypeOf st Is TruncateTableStatement
                Dim ti = RequireTable(DirectCast(st, TruncateTableStatement).TableName)
                RunNonQuery("DELETE FROM " & QN(ti.Name))
            Case TypeOf st Is AlterTableAddTableElementStatement : ExecAlterAdd(DirectCast(st, AlterTableAddTableElementStatement))
            Case TypeOf st Is CreateIndexStatement : ExecCreateIndex(DirectCast(st, CreateIndexStatement))
            Case TypeOf st Is CreateProcedureStatement, TypeOf st Is AlterProcedureStatement, TypeOf st Is CreateOrAlterProcedureStatement
                Dim p = DirectCast(st, ProcedureStatementBody)
                Dim nm = p.ProcedureReference.Name.BaseIdentifier.Value
                Dim exists = CLng(Scalar("SELECT count(*) FROM main.__procs WHERE name = " & Lit(nm))) > 0
                If TypeOf st Is CreateProcedureStatement AndAlso exists Then Throw New SqlServerException(2714, $"There is already an object named '{nm}' in the database.")
                If TypeOf st Is AlterProcedureStatement AndAlso Not exists Then Throw New SqlServerException(208, $"Invalid object name '{nm}'.")
                RunNonQuery("INSERT OR REPLACE INTO main.__procs (name, body) VALUES (" & Lit(nm) & ", " & Lit(TextOf(st)) & ")")
                procCache.Remove(nm)
            Case TypeOf st Is ExecuteStatement : ExecExecute(DirectCast(st, ExecuteStatement).ExecuteSpecification)
            Case TypeOf st Is RaiseErrorStatement : ExecRaiserror(DirectCast(st, RaiseErrorStatement))
            Case TypeOf st Is GoToStatement, TypeOf st Is LabelStatement
                Throw NotSupported("GOTO and labels")
            Case Else
                Throw NotSupported("the statement " & st.GetType().Name.Replace("Statement", "").ToUpperInvariant())
        End Select
    End Sub

    Private Shared Function IdOrValue(x As IdentifierOrValueExpression) As String
        If x Is Nothing Then Return Nothing
        If x.Identifier IsNot Nothing Then Return x.Identifier.Value
        Return x.Value
    End Function

    Private Sub ExecRaiserror(r As RaiseErrorStatement)
        If r.OptionalParameters IsNot Nothing AndAlso r.OptionalParameters.Count > 0 Then Throw NotSupported("RAISERROR with arguments")
        Dim msgV = EvalExpr(TExpr(r.FirstParameter, Nothing))
        Dim sev = CInt(EvalExpr(TExpr(r.SecondParameter, Nothing)).Item1)
        Dim state = CInt(EvalExpr(TExpr(r.ThirdParameter, Nothing)).Item1)
        If TypeOf msgV.Item1 Is Long Then Throw NotSupported("RAISERROR with a message number")
        Dim msg = Txt(msgV.Item1)
        If msg.Contains("%") Then Throw NotSupported("RAISERROR with a format string")
        ' Messages of severity 10 or less are dropped without a trace. SQL Server sends them to
        ' the client as informational messages.
        If sev <= 10 Then Return
        Dim ex As New RaisedError(50000, msg) With {.Severity = sev, .State = state}
        Throw ex
    End Sub

    ' ------------------------------------------------------------------ expressions

    Private Function EvalExpr(e As Expr) As Tuple(Of Object, TType)
        If e.IsLiteral Then
            curParams = New Dictionary(Of String, Object)
            Return Tuple.Create(If(e.Literal, CObj(DBNull.Value)), e.Type)
        End If
        Dim v = Scalar("SELECT " & e.Sql)
        Return Tuple.Create(v, e.Type)
    End Function

    Private Function EvalBool(b As BooleanExpression) As Boolean
        Dim sql = "SELECT CASE WHEN " & TBool(b, Nothing) & " THEN 1 ELSE 0 END"
        Return CLng(Scalar(sql)) = 1
    End Function

    Private Sub AssignVar(v As VarInfo, e As Expr)
        If v.TableName IsNot Nothing Then Throw New SqlServerException(137, $"Must declare the scalar variable ""{v.Name}"".")
        Dim r = EvalExpr(e)
        v.Value = If(IsNullValue(r.Item1), DBNull.Value, ConvertValue(r.Item1, v.Type, r.Item2, -1, True))
        If v.Value Is Nothing Then v.Value = DBNull.Value
    End Sub

    Private Sub ExecSetVar(s As SetVariableStatement)
        Dim v = FindVar(s.Variable.Name)
        If v Is Nothing Then Throw New SqlServerException(137, $"Must declare the scalar variable ""{s.Variable.Name}"".")
        If s.Expression Is Nothing Then Throw NotSupported("this SET form")
        Dim e = TExpr(s.Expression, Nothing)
        e = CompoundAssign(s.AssignmentKind, New Expr(AddParam(v.Value), v.Type), e)
        AssignVar(v, e)
    End Sub

    ' ------------------------------------------------------------------ SELECT

    Private Function MakeResult(cols As List(Of SrcCol), rows As List(Of Object())) As StatementResult
        Dim res As New StatementResult With {.Columns = New List(Of SqlColumn), .Rows = New List(Of Object())}
        For Each c In cols
            Dim t = c.Type
            Dim sc As New SqlColumn With {.Name = c.Name}
            Dim tn = t.Name
            If tn = "null" Then tn = "int"
            If tn = "sysname" OrElse tn = "xml" Then tn = "nvarchar"
            If tn = "datetime2" OrElse tn = "smalldatetime" OrElse tn = "datetimeoffset" Then tn = "datetime"
            If tn = "smallmoney" Then tn = "money"
            If tn = "binary" OrElse tn = "image" Then tn = "varbinary"
            ' date, time, datetime2, smalldatetime and datetimeoffset columns all reach the client
            ' as datetime. SQL Server reports each of these columns under its own type.
            If tn = "date" OrElse tn = "time" Then tn = "datetime"
            sc.SqlType = tn
            If t.IsDec Then
                sc.Precision = t.Precision : sc.Scale = t.Scale
            ElseIf t.IsInt Then
                sc.Precision = t.Precision : sc.Scale = 0
            End If
            If t.IsStr OrElse t.IsBin Then
                sc.MaxLength = If(t.MaxLength = 0, 1, t.MaxLength)
                If t.Name = "text" OrElse t.Name = "ntext" OrElse t.Name = "image" Then sc.MaxLength = -1
            End If
            res.Columns.Add(sc)
        Next
        Dim outTypes = res.Columns.Select(Function(sc, i) If(sc.SqlType = cols(i).Type.Name, cols(i).Type, New TType(sc.SqlType, sc.Precision, sc.Scale, sc.MaxLength))).ToList()
        For Each r In rows
            Dim o(cols.Count - 1) As Object
            For i = 0 To cols.Count - 1
                o(i) = FromStorage(r(i), outTypes(i))
            Next
            res.Rows.Add(o)
        Next
        res.RowCount = rows.Count
        Return res
    End Function

    Private Sub ExecSelect(sel As SelectStatement)
        If sel.WithCtesAndXmlNamespaces IsNot Nothing Then Throw NotSupported("WITH (common table expressions)")
        Dim isAssign = TypeOf sel.QueryExpression Is QuerySpecification AndAlso DirectCast(sel.QueryExpression, QuerySpecification).SelectElements.Any(Function(x) TypeOf x Is SelectSetVariable)
        If isAssign Then
            If DirectCast(sel.QueryExpression, QuerySpecification).SelectElements.Any(Function(x) Not TypeOf x Is SelectSetVariable) Then
                Throw New SqlServerException(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.")
            End If
            assignMode = True
            Dim qo As QueryOut
            Try
                qo = TQuery(sel.QueryExpression, Nothing)
            Finally
                assignMode = False
            End Try
            RunQuery(qo.Sql)
            Return
        End If
        If sel.Into IsNot Nothing Then
            ExecSelectInto(sel)
            Return
        End If
        Dim q = TQuery(sel.QueryExpression, Nothing)
        Dim data = RunQuery(q.Sql)
        Dim res = MakeResult(q.Cols, data)
        If noCount Then res.RowCount = -1
        results.Add(res)
    End Sub

    Private Sub ExecSelectInto(sel As SelectStatement)
        Dim name = TableKeyName(sel.Into)
        If GetTable(name) IsNot Nothing Then Throw New SqlServerException(2714, $"There is already an object named '{name}' in the database.")
        Dim q = TQuery(sel.QueryExpression, Nothing, True)
        Dim cols As New List(Of String)
        For i = 0 To q.Cols.Count - 1
            Dim c = q.Cols(i)
            If c.Name = "" Then Throw New SqlServerException(1038, "An object or column name is missing or empty. For SELECT INTO statements, verify each column has a name.")
            Dim t = If(c.Type.IsNull, TType.Int, c.Type)
            cols.Add(QN(c.Name) & " " & t.ToDecl() & If(t.IsStr OrElse t.IsGuid, " COLLATE TSQL", ""))
        Next
        Dim temp = name.StartsWith("#")
        NoteTemp(name)
        RunNonQuery("CREATE " & If(temp, "TEMP ", "") & "TABLE " & QN(name) & " (" & String.Join(", ", cols) & ")")
        tableCache.Clear()
        Dim q2 = TQuery(sel.QueryExpression, Nothing, True)
        Dim n = RunNonQuery("INSERT INTO " & QN(name) & " SELECT * FROM (" & q2.Sql & ")")
        AddCount(n)
    End Sub

    ' ------------------------------------------------------------------ DML

    Private Function RequireTable(so As SchemaObjectName) As TableInfo
        Dim n = TableKeyName(so)
        Dim ti = GetTable(n)
        If ti Is Nothing Then Throw New SqlServerException(208, $"Invalid object name '{n}'.")
        Return ti
    End Function

    Private Function TargetTable(t As TableReference, ByRef aliasName As String) As TableInfo
        If TypeOf t Is NamedTableReference Then
            Dim n = DirectCast(t, NamedTableReference)
            aliasName = n.Alias?.Value
            Return RequireTable(n.SchemaObject)
        End If
        If TypeOf t Is VariableTableReference Then
            Dim vr = DirectCast(t, VariableTableReference)
            Dim v = FindVar(vr.Variable.Name)
            If v Is Nothing OrElse v.TableName Is Nothing Then Throw New SqlServerException(1087, $"Must declare the table variable ""{vr.Variable.Name}"".")
            aliasName = If(vr.Alias?.Value, v.Name)
            Return GetTable(v.TableName)
        End If
        Throw NotSupported("this target of a data change")
    End Function

    Private Function TargetName(t As TableReference) As String
        If TypeOf t Is NamedTableReference Then Return DirectCast(t, NamedTableReference).SchemaObject.BaseIdentifier.Value
        If TypeOf t Is VariableTableReference Then Return DirectCast(t, VariableTableReference).Variable.Name
        Return Nothing
    End Function

    Private Function DefaultSqlFor(c As ColInfo, ti As TableInfo) As String
        ' Each new identity value is the current maximum plus one, starting at 1 and stepping by
        ' 1. After the highest row is deleted, its value is therefore handed out again. SQL Server
        ' honors the declared seed and increment and never reuses a value after a delete or a
        ' rollback.
        If c.Identity Then Return $"(SELECT COALESCE(MAX({QN(c.Name)}), 0) + 1 FROM {QN(ti.Name)})"
        If c.DefaultSql Is Nothing Then Return "NULL"
        Dim e = TExpr(ParseExpression(c.DefaultSql), Nothing)
        Return AssignConv(e, c.Type)
    End Function

    Private Function ParseExpression(text As String) As ScalarExpression
        Dim parser As New TSql160Parser(True)
        Dim errors As IList(Of ParseError) = Nothing
        Dim e = parser.ParseExpression(New StringReader(text), errors)
        If errors IsNot Nothing AndAlso errors.Count > 0 Then Throw New SqlServerException(102, errors(0).Message)
        Return e
    End Function

    Private Sub ExecInsert(ins As InsertStatement)
        Dim spec = ins.InsertSpecification
        If spec.OutputClause IsNot Nothing OrElse spec.OutputIntoClause IsNot Nothing Then Throw NotSupported("INSERT ... OUTPUT")
        If ins.WithCtesAndXmlNamespaces IsNot Nothing Then Throw NotSupported("WITH (common table expressions)")
        Dim aliasName As String = Nothing
        Dim ti = TargetTable(spec.Target, aliasName)
        Dim cols As New List(Of ColInfo)
        If spec.Columns IsNot Nothing AndAlso spec.Columns.Count > 0 Then
            For Each c In spec.Columns
                Dim nm = c.MultiPartIdentifier.Identifiers.Last().Value
                Dim ci = ti.FindCol(nm)
                If ci Is Nothing Then Throw New SqlServerException(207, $"Invalid column name '{nm}'.")
                If ci.Computed Then Throw ComputedColumnError(ci)
                cols.Add(ci)
            Next
        Else
            cols = ti.Cols.Where(Function(c) Not c.Identity AndAlso Not c.Computed).ToList()
        End If
        Dim missing = ti.Cols.Where(Function(c) Not cols.Contains(c) AndAlso (c.Identity OrElse c.DefaultSql IsNot Nothing)).ToList()
        Dim total = 0
        If TypeOf spec.InsertSource Is ValuesInsertSource Then
            Dim vs = DirectCast(spec.InsertSource, ValuesInsertSource)
            If vs.IsDefaultValues Then
                Throw NotSupported("INSERT ... DEFAULT VALUES")
            Else
                Dim multi = vs.RowValues.Count > 1
                If multi Then RawExec("SAVEPOINT __stmt")
                Try
                    For Each rv In vs.RowValues
                        If rv.ColumnValues.Count <> cols.Count Then
                            Throw New SqlServerException(If(rv.ColumnValues.Count > cols.Count, 110, 109), $"There are {If(rv.ColumnValues.Count > cols.Count, "fewer", "more")} columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.")
                        End If
                        Dim rc As New List(Of ColInfo), rs As New List(Of String), miss As New List(Of ColInfo)(missing)
                        For i = 0 To cols.Count - 1
                            If TypeOf rv.ColumnValues(i) Is DefaultLiteral Then
                                miss.Add(cols(i))
                            Else
                                rc.Add(cols(i))
                                rs.Add(AssignConv(TExpr(rv.ColumnValues(i), Nothing), cols(i).Type))
                            End If
                        Next
                        total += InsertRow(ti, rc, rs, miss)
                    Next
                    If multi Then RawExec("RELEASE __stmt")
                Catch
                    If multi Then
                        RawExec("ROLLBACK TO __stmt")
                        RawExec("RELEASE __stmt")
                    End If
                    Throw
                End Try
            End If
        ElseIf TypeOf spec.InsertSource Is SelectInsertSource Then
            Dim q = TQuery(DirectCast(spec.InsertSource, SelectInsertSource).Select, Nothing, True)
            If q.Cols.Count <> cols.Count Then
                Throw New SqlServerException(120, "The select list for the INSERT statement contains " & If(q.Cols.Count < cols.Count, "fewer", "more") & " items than the insert list. The number of SELECT values must match the number of INSERT columns.")
            End If
            Dim names As New List(Of String), sels As New List(Of String)
            For i = 0 To cols.Count - 1
                names.Add(QN(cols(i).Name))
                sels.Add(AssignConv(New Expr(QN("__c" & i), q.Cols(i).Type), cols(i).Type))
            Next
            For Each m In missing
                names.Add(QN(m.Name))
                If m.Identity Then
                    sels.Add($"(SELECT COALESCE(MAX({QN(m.Name)}), 0) FROM {QN(ti.Name)}) + row_number() OVER ()")
                Else
                    sels.Add(DefaultSqlFor(m, ti))
                End If
            Next
            Dim sql = "INSERT INTO " & QN(ti.Name) & " (" & String.Join(", ", names) & ") SELECT " & String.Join(", ", sels) & " FROM (" & q.Sql & ")"
            total = RunNonQuery(sql)
        ElseIf TypeOf spec.InsertSource Is ExecuteInsertSource Then
            Throw NotSupported("INSERT ... EXEC")
        Else
            Throw NotSupported("this INSERT source")
        End If
        AddCount(total)
    End Sub

    Private Shared Function ComputedColumnError(c As ColInfo) As SqlServerException
        Return New SqlServerException(271, $"The column ""{c.Name}"" cannot be modified because it is either a computed column or is the result of a UNION operator.")
    End Function

    Private Function InsertRow(ti As TableInfo, cols As List(Of ColInfo), vals As List(Of String), missing As List(Of ColInfo)) As Integer
        Dim names = cols.Select(Function(c) QN(c.Name)).ToList()
        Dim vs = New List(Of String)(vals)
        For Each m In missing
            If cols.Contains(m) Then Continue For
            names.Add(QN(m.Name))
            vs.Add(DefaultSqlFor(m, ti))
        Next
        Return RunNonQuery("INSERT INTO " & QN(ti.Name) & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", vs) & ")")
    End Function

    ''' <summary>For UPDATE/DELETE with a FROM clause: finds the FROM source that is the target.</summary>
    Private Function FindTargetSource(scope As Scope, targetName As String, ti As TableInfo) As Source
        For Each s In scope.Sources
            If String.Equals(s.Alias, targetName, StringComparison.OrdinalIgnoreCase) Then Return s
        Next
        Dim matches = scope.Sources.Where(Function(s) s.TableName IsNot Nothing AndAlso (String.Equals(s.TableName, ti.Name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s.TableName, targetName, StringComparison.OrdinalIgnoreCase))).ToList()
        If matches.Count = 1 Then Return matches(0)
        Return Nothing
    End Function

    Private Sub ExecUpdate(upd As UpdateStatement)
        Dim spec = upd.UpdateSpecification
        If spec.OutputClause IsNot Nothing OrElse spec.OutputIntoClause IsNot Nothing Then Throw NotSupported("UPDATE ... OUTPUT")
        Dim limit = TopLimit(spec.TopRowFilter)
        If upd.WithCtesAndXmlNamespaces IsNot Nothing Then Throw NotSupported("WITH (common table expressions)")
        Dim tname = TargetName(spec.Target)
        Dim ti As TableInfo = Nothing
        Dim scope As New Scope(Nothing)
        Dim fromSql As String
        Dim targetSrc As Source = Nothing
        If spec.FromClause IsNot Nothing Then
            fromSql = String.Join(", ", spec.FromClause.TableReferences.Select(Function(t) TableRef(t, scope)))
            Dim tmp As String = Nothing
            Dim direct = TryGetTargetFromScope(scope, tname, ti, targetSrc)
            If Not direct Then
                ti = TargetTable(spec.Target, tmp)
                targetSrc = FindTargetSource(scope, tname, ti)
                If targetSrc Is Nothing Then
                    ' the target is not in FROM: join it in (a cross product, as SQL Server does)
                    fromSql = fromSql & ", " & NamedSource(ti.Name, Nothing, Nothing, scope)
                    targetSrc = scope.Sources.Last()
                End If
            End If
        Else
            Dim aliasName As String = Nothing
            ti = TargetTable(spec.Target, aliasName)
            fromSql = NamedSource(If(TypeOf spec.Target Is VariableTableReference, DirectCast(spec.Target, VariableTableReference).Variable.Name, ti.Name), Nothing, aliasName, scope)
            targetSrc = scope.Sources.Last()
        End If
        Dim sets As New List(Of String), vals As New List(Of String)
        Dim varSets As New List(Of Tuple(Of VarInfo, Integer))
        For Each sc In spec.SetClauses
            If Not TypeOf sc Is AssignmentSetClause Then Throw NotSupported("this SET clause")
            Dim a = DirectCast(sc, AssignmentSetClause)
            If a.Variable IsNot Nothing Then Throw NotSupported("SET @variable in UPDATE")
            Dim colName = a.Column.MultiPartIdentifier.Identifiers.Last().Value
            Dim ci = ti.FindCol(colName)
            If ci Is Nothing Then Throw New SqlServerException(207, $"Invalid column name '{colName}'.")
            If ci.Computed Then Throw ComputedColumnError(ci)
            Dim e As Expr
            If TypeOf a.NewValue Is DefaultLiteral Then
                e = New Expr(DefaultSqlFor(ci, ti), ci.Type)
            Else
                e = TExpr(a.NewValue, scope)
                e = CompoundAssign(a.AssignmentKind, New Expr(targetSrc.SqlRef & "." & QN(ci.Name), ci.Type), e)
            End If
            sets.Add(QN(ci.Name))
            vals.Add(AssignConv(e, ci.Type))
        Next
        Dim where = If(spec.WhereClause IsNot Nothing, " WHERE " & TBool(spec.WhereClause.SearchCondition, scope), "")
        If spec.WhereClause IsNot Nothing AndAlso spec.WhereClause.Cursor IsNot Nothing Then Throw NotSupported("WHERE CURRENT OF")
        Dim sql As String
        If spec.FromClause Is Nothing AndAlso limit = "" Then
            sql = "UPDATE " & fromSql & " SET " & String.Join(", ", sets.Select(Function(s, i) s & " = " & vals(i))) & where
        Else
            Dim inner = "SELECT " & targetSrc.SqlRef & ".rowid AS ""__rid""" & String.Concat(vals.Select(Function(v, i) ", " & v & " AS " & QN("__v" & i))) & " FROM " & fromSql & where & limit
            sql = "UPDATE " & QN(ti.Name) & " SET " & String.Join(", ", sets.Select(Function(s, i) s & " = ""__u""." & QN("__v" & i))) &
                  " FROM (" & inner & ") AS ""__u"" WHERE " & QN(ti.Name) & ".rowid = ""__u"".""__rid"""
        End If
        Dim n = RunNonQuery(sql)
        AddCount(n)
    End Sub

    Private Function TopLimit(t As TopRowFilter) As String
        If t Is Nothing Then Return ""
        If t.Percent OrElse t.WithTies Then Throw NotSupported("TOP PERCENT / WITH TIES in a data change")
        Return " LIMIT " & CoerceTo(TExpr(t.Expression, Nothing), TType.BigInt)
    End Function

    Private Function TryGetTargetFromScope(scope As Scope, tname As String, ByRef ti As TableInfo, ByRef src As Source) As Boolean
        ' UPDATE alias SET ... FROM table alias ...: the target names an alias of the FROM clause
        For Each s In scope.Sources
            If String.Equals(s.Alias, tname, StringComparison.OrdinalIgnoreCase) AndAlso s.TableName IsNot Nothing AndAlso Not String.Equals(s.Alias, s.TableName, StringComparison.OrdinalIgnoreCase) Then
                Dim t As TableInfo
                If s.TableName.StartsWith("@") Then
                    t = GetTable(FindVar(s.TableName).TableName)
                Else
                    t = GetTable(s.TableName)
                End If
                If t IsNot Nothing Then
                    ti = t : src = s
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Private Sub ExecDelete(del As DeleteStatement)
        Dim spec = del.DeleteSpecification
        If spec.OutputClause IsNot Nothing OrElse spec.OutputIntoClause IsNot Nothing Then Throw NotSupported("DELETE ... OUTPUT")
        If spec.TopRowFilter IsNot Nothing Then Throw NotSupported("DELETE TOP")
        If del.WithCtesAndXmlNamespaces IsNot Nothing Then Throw NotSupported("WITH (common table expressions)")
        Dim tname = TargetName(spec.Target)
        Dim scope As New Scope(Nothing)
        Dim ti As TableInfo = Nothing
        Dim sql As String
        If spec.FromClause IsNot Nothing Then
            Dim fromSql = String.Join(", ", spec.FromClause.TableReferences.Select(Function(t) TableRef(t, scope)))
            Dim src As Source = Nothing
            If Not TryGetTargetFromScope(scope, tname, ti, src) Then
                Dim tmp As String = Nothing
                ti = TargetTable(spec.Target, tmp)
                src = FindTargetSource(scope, tname, ti)
                If src Is Nothing Then
                    fromSql = fromSql & ", " & NamedSource(ti.Name, Nothing, Nothing, scope)
                    src = scope.Sources.Last()
                End If
            End If
            Dim where = If(spec.WhereClause IsNot Nothing, " WHERE " & TBool(spec.WhereClause.SearchCondition, scope), "")
            sql = "DELETE FROM " & QN(ti.Name) & " WHERE rowid IN (SELECT " & src.SqlRef & ".rowid FROM " & fromSql & where & ")"
        Else
            Dim aliasName As String = Nothing
            ti = TargetTable(spec.Target, aliasName)
            Dim fromSql = NamedSource(If(TypeOf spec.Target Is VariableTableReference, DirectCast(spec.Target, VariableTableReference).Variable.Name, ti.Name), Nothing, aliasName, scope)
            Dim where = If(spec.WhereClause IsNot Nothing, " WHERE " & TBool(spec.WhereClause.SearchCondition, scope), "")
            sql = "DELETE FROM " & fromSql & where
        End If
        If spec.WhereClause IsNot Nothing AndAlso spec.WhereClause.Cursor IsNot Nothing Then Throw NotSupported("WHERE CURRENT OF")
        Dim n = RunNonQuery(sql)
        AddCount(n)
    End Sub

    ' ------------------------------------------------------------------ DDL

    Private Sub ExecCreateTable(ct As CreateTableStatement)
        Dim name = TableKeyName(ct.SchemaObjectName)
        If ct.SelectStatement IsNot Nothing Then Throw NotSupported("CREATE TABLE AS SELECT")
        If GetTable(name) IsNot Nothing Then Throw New SqlServerException(2714, $"There is already an object named '{name}' in the database.")
        CreateTableFrom(name, name.StartsWith("#"), ct.Definition)
    End Sub

    ''' <summary>self: the table's other columns, for a computed column's expression.</summary>
    Private Function ColumnDecl(cd As ColumnDefinition, ByRef pkInline As Boolean, defaults As Dictionary(Of String, String), Optional self As Scope = Nothing) As String
        If cd.ComputedColumnExpression IsNot Nothing Then
            If self Is Nothing Then Throw NotSupported("computed columns")
            ' SQLite keeps it as a generated column of the expression's type; its expression names
            ' the row's columns unqualified
            Dim ce = TExpr(cd.ComputedColumnExpression, self)
            Return QN(cd.ColumnIdentifier.Value) & " " & ce.Type.ToDecl() & " GENERATED ALWAYS AS (" & ce.Sql.Replace(self.Sources(0).SqlRef & ".", "") & ")"
        End If
        Dim t = TypeFromRef(cd.DataType, 1)
        Dim ident = cd.IdentityOptions IsNot Nothing
        Dim sb As New StringBuilder(QN(cd.ColumnIdentifier.Value) & " " & t.ToDecl(ident))
        If t.IsStr OrElse t.IsGuid Then sb.Append(" COLLATE TSQL")
        Dim notNull = False
        For Each c In cd.Constraints
            If TypeOf c Is NullableConstraintDefinition Then
                notNull = Not DirectCast(c, NullableConstraintDefinition).Nullable
            ElseIf TypeOf c Is UniqueConstraintDefinition Then
                Dim u = DirectCast(c, UniqueConstraintDefinition)
                If u.IsPrimaryKey Then
                    sb.Append(" PRIMARY KEY")
                    notNull = True
                Else
                    sb.Append(" UNIQUE")
                End If
            ElseIf TypeOf c Is DefaultConstraintDefinition Then
                defaults(cd.ColumnIdentifier.Value) = TextOfExpr(DirectCast(c, DefaultConstraintDefinition).Expression)
            End If
        Next
        If cd.DefaultConstraint IsNot Nothing Then defaults(cd.ColumnIdentifier.Value) = TextOfExpr(cd.DefaultConstraint.Expression)
        If notNull AndAlso Not ident Then sb.Append(" NOT NULL")
        Return sb.ToString()
    End Function

    Private Function TextOfExpr(e As ScalarExpression) As String
        Return scriptText.Substring(e.StartOffset, e.FragmentLength)
    End Function

    Private Sub NoteTemp(name As String)
        ' Names starting with ## are treated as local temp tables: they are visible only on this
        ' connection and are dropped when the procedure or dynamic SQL that made them ends. SQL
        ' Server shows ## tables to every session and keeps them until the creating session ends.
        If name.StartsWith("#") AndAlso frames.Count > 0 Then frames.Peek().TempTables.Add(name)
    End Sub

    Private Sub CreateTableFrom(name As String, temp As Boolean, def As TableDefinition)
        NoteTemp(name)
        Dim parts As New List(Of String)
        Dim defaults As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim self As New Scope(Nothing)
        self.Sources.Add(New Source With {.Alias = name, .TableName = name, .SqlRef = QN(name),
                         .Cols = def.ColumnDefinitions.Where(Function(c) c.ComputedColumnExpression Is Nothing).Select(Function(c) New SrcCol(c.ColumnIdentifier.Value, TypeFromRef(c.DataType, 1))).ToList()})
        For Each cd In def.ColumnDefinitions
            parts.Add(ColumnDecl(cd, False, defaults, self))
        Next
        For Each tc In def.TableConstraints
            If TypeOf tc Is UniqueConstraintDefinition Then
                Dim u = DirectCast(tc, UniqueConstraintDefinition)
                parts.Add(If(u.IsPrimaryKey, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", u.Columns.Select(Function(c) QN(c.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")")
            ElseIf TypeOf tc Is DefaultConstraintDefinition Then
                Dim d = DirectCast(tc, DefaultConstraintDefinition)
                defaults(d.Column.Value) = TextOfExpr(d.Expression)
            End If
            ' FOREIGN KEY and CHECK constraints are not enforced by the stand-in
        Next
        RunNonQuery("CREATE " & If(temp, "TEMP ", "") & "TABLE " & QN(name) & " (" & String.Join(", ", parts) & ")")
        For Each kv In defaults
            RunNonQuery($"INSERT OR REPLACE INTO {If(temp, "temp.__tdefaults", "main.__defaults")} (tbl, col, expr) VALUES ({Lit(name)}, {Lit(kv.Key)}, {Lit(kv.Value)})")
        Next
        tableCache.Clear()
    End Sub

    Private Sub DropTable(ti As TableInfo)
        RunNonQuery("DROP TABLE " & If(ti.IsTemp, "temp.", "main.") & QN(ti.Name))
        RunNonQuery($"DELETE FROM {If(ti.IsTemp, "temp.__tdefaults", "main.__defaults")} WHERE tbl = {Lit(ti.Name)}")
        tableCache.Clear()
    End Sub

    Private Sub ExecAlterAdd(a As AlterTableAddTableElementStatement)
        Dim ti = RequireTable(a.SchemaObjectName)
        Dim defaults As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each cd In a.Definition.ColumnDefinitions
            Dim decl = ColumnDecl(cd, False, defaults)
            If decl.Contains(" PRIMARY KEY") OrElse decl.Contains(" UNIQUE") Then Throw NotSupported("adding a key column")
            If decl.EndsWith(" NOT NULL") AndAlso Not defaults.ContainsKey(cd.ColumnIdentifier.Value) Then
                If CLng(Scalar("SELECT count(*) FROM " & QN(ti.Name))) > 0 Then
                    Throw New SqlServerException(4901, $"ALTER TABLE only allows columns to be added that can contain nulls, or have a DEFAULT definition specified.")
                End If
            End If
            If decl.EndsWith(" NOT NULL") Then
                ' SQLite needs a default for a NOT NULL column added to a table
                Dim dflt = If(defaults.ContainsKey(cd.ColumnIdentifier.Value), Scalar("SELECT " & AssignConv(TExpr(ParseExpression(defaults(cd.ColumnIdentifier.Value)), Nothing), TypeFromRef(cd.DataType, 1))), Nothing)
                decl &= " DEFAULT " & Lit(If(IsNullValue(dflt), If(TypeFromRef(cd.DataType, 1).IsNum, CObj(0L), ""), dflt))
            End If
            RunNonQuery("ALTER TABLE " & If(ti.IsTemp, "temp.", "main.") & QN(ti.Name) & " ADD COLUMN " & decl)
        Next
        For Each tc In a.Definition.TableConstraints
            If TypeOf tc Is UniqueConstraintDefinition Then
                Dim u = DirectCast(tc, UniqueConstraintDefinition)
                Dim nm = If(tc.ConstraintIdentifier?.Value, If(u.IsPrimaryKey, "PK_", "UQ_") & ti.Name)
                RunNonQuery("CREATE UNIQUE INDEX " & If(ti.IsTemp, "temp.", "") & QN(ti.Name & "$" & nm) & " ON " & QN(ti.Name) & " (" & String.Join(", ", u.Columns.Select(Function(c) QN(c.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")")
            ElseIf TypeOf tc Is DefaultConstraintDefinition Then
                Dim d = DirectCast(tc, DefaultConstraintDefinition)
                If ti.FindCol(d.Column.Value) Is Nothing Then Throw New SqlServerException(1752, $"Column '{d.Column.Value}' in table '{ti.Name}' is invalid for creating a default constraint.")
                defaults(d.Column.Value) = TextOfExpr(d.Expression)
            End If
        Next
        For Each kv In defaults
            RunNonQuery($"INSERT OR REPLACE INTO {If(ti.IsTemp, "temp.__tdefaults", "main.__defaults")} (tbl, col, expr) VALUES ({Lit(ti.Name)}, {Lit(kv.Key)}, {Lit(kv.Value)})")
        Next
        tableCache.Clear()
    End Sub

    Private Sub ExecCreateIndex(ci As CreateIndexStatement)
        Dim ti = RequireTable(ci.OnName)
        Dim cols = ci.Columns.Select(Function(c) QN(c.Column.MultiPartIdentifier.Identifiers.Last().Value) & If(c.SortOrder = SortOrder.Descending, " DESC", "")).ToList()
        ' Only the key columns, their order and UNIQUE carry over; INCLUDE columns and a WHERE
        ' filter are left out. A filtered unique index here therefore enforces uniqueness over all
        ' rows, where SQL Server checks only the rows that meet the filter.
        RunNonQuery("CREATE " & If(ci.Unique, "UNIQUE ", "") & "INDEX " & If(ti.IsTemp, "temp.", "") & QN(ti.Name & "$" & ci.Name.Value) & " ON " & QN(ti.Name) & " (" & String.Join(", ", cols) & ")")
    End Sub

    ' ------------------------------------------------------------------ transactions

    Private Sub BeginTran()
        CheckTranState()
        If tranCount = 0 Then
            txStarted = False
            savepoints.Clear()
        End If
        tranCount += 1
    End Sub

    Private Sub CommitTran()
        CheckTranState()
        If tranCount = 0 Then Throw New SqlServerException(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        tranCount -= 1
        If tranCount = 0 Then
            If txStarted Then
                Try
                    TxExec("COMMIT")
                Catch ex As SqliteException
                    tranCount = 1
                    CheckTranState()
                    Throw MapError(ex, "COMMIT")
                End Try
            End If
            txStarted = False
            savepoints.Clear()
        End If
    End Sub

    Private Sub RollbackTran(name As String)
        CheckTranState()
        If tranCount = 0 Then Throw New SqlServerException(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        If name IsNot Nothing AndAlso savepoints.Contains(name, StringComparer.OrdinalIgnoreCase) Then
            TxExec("ROLLBACK TO " & QN(name))
            Return
        End If
        ' Any name that is not a savepoint rolls back the whole transaction, whether or not a
        ' BEGIN TRANSACTION used it. SQL Server does this only for the outermost transaction's
        ' name; for any other unknown name it raises error 6401 and rolls nothing back.
        If txStarted Then TxExec("ROLLBACK")
        tranCount = 0
        txStarted = False
        savepoints.Clear()
    End Sub

    Private Sub SaveTran(name As String)
        CheckTranState()
        If tranCount = 0 Then Throw New SqlServerException(628, "Cannot issue SAVE TRANSACTION when there is no active transaction.")
        EnsureTx()
        TxExec("SAVEPOINT " & QN(name))
        savepoints.Add(name)
    End Sub

    ' ------------------------------------------------------------------ procedures

    Friend Class ProcArg
        Public Name As String
        Public Value As Object
        Public Type As TType
        Public IsOutput As Boolean
        ''' <summary>The caller's variable an OUTPUT argument writes back to.</summary>
        Public Target As VarInfo
    End Class

    Private procCache As New Dictionary(Of String, Tuple(Of String, TSqlScript))(StringComparer.OrdinalIgnoreCase)

    Private Function CallProcedure(name As String, args As List(Of ProcArg), ByRef outs As Dictionary(Of String, VarInfo)) As Integer
        Dim body = Scalar("SELECT body FROM main.__procs WHERE name = " & Lit(name))
        If IsNullValue(body) Then Throw New SqlServerException(2812, $"Could not find stored procedure '{name}'.")
        Dim text = CStr(body)
        Dim cached As Tuple(Of String, TSqlScript) = Nothing
        Dim script As TSqlScript
        If procCache.TryGetValue(name, cached) AndAlso cached.Item1 = text Then
            script = cached.Item2
        Else
            script = ParseText(text)
            procCache(name) = Tuple.Create(text, script)
        End If
        Dim proc = DirectCast(script.Batches(0).Statements(0), ProcedureStatementBody)
        If nestLevel >= 32 Then Throw New SqlServerException(217, "Maximum stored procedure, function, trigger, or view nesting level exceeded (limit 32).")
        Dim fr As New Frame With {.DropsTemps = True}
        Dim used As New HashSet(Of ProcArg)
        For i = 0 To proc.Parameters.Count - 1
            Dim p = proc.Parameters(i)
            Dim v As New VarInfo With {.Name = p.VariableName.Value, .Type = TypeFromRef(p.DataType, 1)}
            Dim arg = args.FirstOrDefault(Function(x) x.Name IsNot Nothing AndAlso String.Equals(x.Name, v.Name, StringComparison.OrdinalIgnoreCase))
            If arg Is Nothing AndAlso i < args.Count AndAlso args(i).Name Is Nothing Then arg = args(i)
            Dim savedText = scriptText
            If arg IsNot Nothing AndAlso Not (TypeOf arg.Value Is DefaultMarker) Then
                used.Add(arg)
                v.Value = If(IsNullValue(arg.Value), DBNull.Value, ConvertValue(arg.Value, v.Type, arg.Type, -1, True))
                If v.Value Is Nothing Then v.Value = DBNull.Value
            ElseIf p.Value IsNot Nothing Then
                scriptText = text
                frames.Push(fr)
                Try
                    AssignVar(v, TExpr(p.Value, Nothing))
                Finally
                    frames.Pop()
                    scriptText = savedText
                End Try
            Else
                Throw New SqlServerException(201, $"Procedure or function '{name}' expects parameter '{v.Name}', which was not supplied.")
            End If
            fr.Vars(v.Name) = v
        Next
        For Each a In args
            If Not used.Contains(a) AndAlso a.Name IsNot Nothing AndAlso Not fr.Vars.ContainsKey(a.Name) Then
                Throw New SqlServerException(8145, $"{a.Name} is not a parameter for procedure {name}.")
            End If
        Next
        If args.Count > proc.Parameters.Count Then Throw New SqlServerException(8144, $"Procedure or function {name} has too many arguments specified.")
        frames.Push(fr)
        Dim savedScript = scriptText
        Dim savedNoCount = noCount
        scriptText = text
        nestLevel += 1
        Dim status = 0
        Try
            ExecStatements(proc.StatementList)
        Catch ex As ReturnSignal
            status = ex.Value
        Finally
            nestLevel -= 1
            scriptText = savedScript
            noCount = savedNoCount
            EndFrame(fr)
        End Try
        outs = fr.Vars
        Return status
    End Function

    Friend Class DefaultMarker
    End Class

    Private Sub ExecExecute(spec As ExecuteSpecification)
        Dim ent = spec.ExecutableEntity
        If TypeOf ent Is ExecutableStringList Then
            Dim sl = DirectCast(ent, ExecutableStringList)
            Dim sb As New StringBuilder()
            For Each s In sl.Strings
                Dim r = EvalExpr(TExpr(s, Nothing))
                If Not IsNullValue(r.Item1) Then sb.Append(Txt(r.Item1))
            Next
            Dim fr As New Frame With {.DropsTemps = True}
            frames.Push(fr)
            Try
                RunText(sb.ToString())
            Catch ex As ReturnSignal
            Finally
                EndFrame(fr)
            End Try
            Return
        End If
        Dim pr = DirectCast(ent, ExecutableProcedureReference)
        If pr.ProcedureReference.ProcedureVariable IsNot Nothing Then Throw NotSupported("EXEC @variable")
        Dim pname = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value
        If pname.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ExecSpExecuteSql(pr.Parameters)
            Return
        End If
        Dim args As New List(Of ProcArg)
        For Each p In pr.Parameters
            Dim a As New ProcArg With {.Name = p.Variable?.Name, .IsOutput = p.IsOutput}
            If TypeOf p.ParameterValue Is DefaultLiteral Then
                a.Value = New DefaultMarker()
                a.Type = TType.NullT
            ElseIf TypeOf p.ParameterValue Is ColumnReferenceExpression Then
                ' a bare word is a string argument
                Dim w = DirectCast(p.ParameterValue, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value
                a.Value = w : a.Type = TType.NVarChar(w.Length)
            Else
                Dim r = EvalExpr(TExpr(p.ParameterValue, Nothing))
                a.Value = r.Item1 : a.Type = r.Item2
            End If
            If p.IsOutput AndAlso TypeOf p.ParameterValue Is VariableReference Then a.Target = FindVar(DirectCast(p.ParameterValue, VariableReference).Name)
            args.Add(a)
        Next
        Dim outs As Dictionary(Of String, VarInfo) = Nothing
        Dim status = CallProcedure(pname, args, outs)
        For Each a In args
            ' The value is copied back even when the procedure did not declare the parameter as
            ' OUTPUT. SQL Server rejects such a call with error 8162.
            If a.IsOutput AndAlso a.Target IsNot Nothing Then
                Dim key As String = a.Name
                If key Is Nothing Then
                    Dim idx = args.IndexOf(a)
                    key = outs.Keys.ElementAtOrDefault(idx)
                End If
                If key IsNot Nothing AndAlso outs.ContainsKey(key) Then
                    Dim src = outs(key)
                    a.Target.Value = If(IsNullValue(src.Value), DBNull.Value, ConvertValue(src.Value, a.Target.Type, src.Type, -1, True))
                End If
            End If
        Next
        If spec.Variable IsNot Nothing Then
            Dim rv = FindVar(spec.Variable.Name)
            If rv Is Nothing Then Throw New SqlServerException(137, $"Must declare the scalar variable ""{spec.Variable.Name}"".")
            rv.Value = CLng(status)
        End If
    End Sub

    Private Sub ExecSpExecuteSql(ps As IList(Of ExecuteParameter))
        If ps.Count = 0 Then Throw New SqlServerException(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.")
        Dim sqlText = Txt(EvalExpr(TExpr(ps(0).ParameterValue, Nothing)).Item1)
        Dim fr As New Frame With {.DropsTemps = True}
        Dim targets As New List(Of Tuple(Of VarInfo, VarInfo))
        If ps.Count > 1 Then
            Dim defs = Txt(EvalExpr(TExpr(ps(1).ParameterValue, Nothing)).Item1)
            Dim outNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim clean = Text.RegularExpressions.Regex.Replace(defs, "(@\w+)([^,]*?)\s+(OUTPUT|OUT)\b", Function(m)
                                                                                                          outNames.Add(m.Groups(1).Value)
                                                                                                          Return m.Groups(1).Value & m.Groups(2).Value
                                                                                                      End Function, Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim decl = DirectCast(ParseText("DECLARE " & clean).Batches(0).Statements(0), DeclareVariableStatement)
            Dim i = 2
            For Each d In decl.Declarations
                Dim v As New VarInfo With {.Name = d.VariableName.Value, .Type = TypeFromRef(d.DataType, 1)}
                Dim p As ExecuteParameter = Nothing
                For Each x In ps.Skip(2)
                    If x.Variable IsNot Nothing AndAlso String.Equals(x.Variable.Name, v.Name, StringComparison.OrdinalIgnoreCase) Then p = x
                Next
                If p Is Nothing AndAlso i < ps.Count AndAlso ps(i).Variable Is Nothing Then p = ps(i)
                i += 1
                If p IsNot Nothing Then
                    Dim r = EvalExpr(TExpr(p.ParameterValue, Nothing))
                    v.Value = If(IsNullValue(r.Item1), DBNull.Value, ConvertValue(r.Item1, v.Type, r.Item2, -1, True))
                    If p.IsOutput AndAlso TypeOf p.ParameterValue Is VariableReference Then targets.Add(Tuple.Create(v, FindVar(DirectCast(p.ParameterValue, VariableReference).Name)))
                End If
                fr.Vars(v.Name) = v
            Next
        End If
        frames.Push(fr)
        Try
            RunText(sqlText)
        Catch ex As ReturnSignal
        Finally
            EndFrame(fr)
        End Try
        For Each t In targets
            If t.Item2 IsNot Nothing Then t.Item2.Value = If(IsNullValue(t.Item1.Value), DBNull.Value, ConvertValue(t.Item1.Value, t.Item2.Type, t.Item1.Type, -1, True))
        Next
    End Sub
End Class
