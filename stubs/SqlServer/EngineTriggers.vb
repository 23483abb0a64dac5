' Stand-in for Microsoft SQL Server, T-SQL engine: AFTER triggers on tables (replaces SQL
' Server's DML triggers). A trigger's text is kept in the catalog; after each INSERT, UPDATE or
' DELETE on its table it runs once, with the rows of the statement in the inserted and deleted
' tables (temp tables while it runs). ALTER TABLE ... ENABLE/DISABLE TRIGGER switch it.

Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Public Class Session

    ''' <summary>What a running trigger sees: its inserted/deleted tables and the updated columns.</summary>
    Private Class TriggerContext
        Public Inserted As String
        Public Deleted As String
        Public UpdatedCols As HashSet(Of String)
    End Class

    Private triggerStack As New Stack(Of TriggerContext)
    Private trigSeq As Integer

    Private Class TriggerDef
        Public Name As String
        Public Text As String
    End Class

    Private Sub StoreTrigger(st As TSqlStatement)
        Dim t = DirectCast(st, TriggerStatementBody)
        If t.TriggerType = TriggerType.InsteadOf Then Throw NotSupported("INSTEAD OF triggers")
        If t.TriggerObject Is Nothing OrElse t.TriggerObject.Name Is Nothing Then Throw NotSupported("database and server triggers")
        Dim ti = RequireTable(t.TriggerObject.Name)
        If ti.IsView OrElse ti.IsTemp Then Throw NotSupported("triggers on views and temporary tables")
        Dim events As New List(Of String)
        For Each a In t.TriggerActions
            Select Case a.TriggerActionType
                Case TriggerActionType.Insert : events.Add("insert")
                Case TriggerActionType.Update : events.Add("update")
                Case TriggerActionType.Delete : events.Add("delete")
                Case Else : Throw NotSupported("this trigger event")
            End Select
        Next
        Dim nm = t.Name.BaseIdentifier.Value
        Dim exists = CLng(Scalar("SELECT count(*) FROM main.__triggers WHERE name = " & Lit(nm))) > 0
        If TypeOf st Is CreateTriggerStatement AndAlso exists Then Throw New SqlServerException(2714, $"There is already an object named '{nm}' in the database.")
        If TypeOf st Is AlterTriggerStatement AndAlso Not exists Then Throw New SqlServerException(208, $"Invalid object name '{nm}'.")
        RunNonQuery($"INSERT OR REPLACE INTO main.__triggers (name, tbl, events, body, disabled) VALUES ({Lit(nm)}, {Lit(ti.Name)}, {Lit("," & String.Join(",", events) & ",")}, {Lit(TextOf(st))}, 0)")
    End Sub

    Private Sub DropTriggers(d As DropTriggerStatement)
        For Each o In d.Objects
            Dim n = RunNonQuery("DELETE FROM main.__triggers WHERE name = " & Lit(o.BaseIdentifier.Value))
            If n = 0 AndAlso Not d.IsIfExists Then Throw New SqlServerException(3701, $"Cannot drop the trigger '{o.BaseIdentifier.Value}', because it does not exist or you do not have permission.")
        Next
    End Sub

    Private Sub SetTriggersEnabled(ti As TableInfo, enable As Boolean, all As Boolean, names As IEnumerable(Of String))
        If all Then
            RunNonQuery($"UPDATE main.__triggers SET disabled = {If(enable, 0, 1)} WHERE tbl = {Lit(ti.Name)}")
            Return
        End If
        For Each n In names
            Dim c = RunNonQuery($"UPDATE main.__triggers SET disabled = {If(enable, 0, 1)} WHERE tbl = {Lit(ti.Name)} AND name = {Lit(n)}")
            If c = 0 Then Throw New SqlServerException(4121, $"Cannot find the object ""{n}"" because it does not exist or you do not have permissions.")
        Next
    End Sub

    ''' <summary>The enabled triggers of a table for an event ("insert", "update", "delete").</summary>
    Private Function TriggersFor(ti As TableInfo, evt As String) As List(Of TriggerDef)
        Dim list As New List(Of TriggerDef)
        If ti.IsTemp OrElse ti.IsView Then Return list
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "SELECT name, body FROM main.__triggers WHERE tbl = $t AND disabled = 0 AND events LIKE $e ORDER BY rowid"
            cmd.Parameters.AddWithValue("$t", ti.Name)
            cmd.Parameters.AddWithValue("$e", "%," & evt & ",%")
            Using r = cmd.ExecuteReader()
                While r.Read()
                    list.Add(New TriggerDef With {.Name = r.GetString(0), .Text = r.GetString(1)})
                End While
            End Using
        End Using
        Return list
    End Function

    ''' <summary>An empty temp table shaped like the table (for inserted/deleted).</summary>
    Private Function ShadowTable(ti As TableInfo, kind As String) As String
        trigSeq += 1
        Dim n = "trg$" & kind & "#" & trigSeq
        Dim cols = ti.Cols.Select(Function(c) QN(c.Name) & " " & c.Type.ToDecl() & If(c.Type.IsStr OrElse c.Type.IsGuid, " COLLATE TSQL", ""))
        RawExec("CREATE TEMP TABLE " & QN(n) & " (" & String.Join(", ", cols) & ")")
        Return n
    End Function

    ''' <summary>Runs one DML statement's SQL with its triggers: rowids are the rows it will touch
    ''' (Nothing for INSERT, where new rows are those past the old highest rowid).</summary>
    Private Function RunWithTriggers(ti As TableInfo, evt As String, sql As String, rowidSelect As String, updatedCols As IEnumerable(Of String), trigs As List(Of TriggerDef)) As Integer
        Dim params = New Dictionary(Of String, Object)(curParams)
        Dim ins As String = Nothing, del As String = Nothing, rids As String = Nothing
        Dim tableCols = String.Join(", ", ti.Cols.Select(Function(c) QN(c.Name)))
        Dim n As Integer
        Try
            If evt = "inserted-since" Then
                ' the INSERT has run; rowidSelect holds the highest rowid before it
                ins = ShadowTable(ti, "inserted")
                del = ShadowTable(ti, "deleted")
                RunNonQuery($"INSERT INTO {QN(ins)} SELECT {tableCols} FROM {QN(ti.Name)} WHERE rowid > {rowidSelect}")
            Else
                trigSeq += 1
                rids = "trg$rids#" & trigSeq
                RawExec("CREATE TEMP TABLE " & QN(rids) & " (r INTEGER PRIMARY KEY)")
                curParams = New Dictionary(Of String, Object)(params)
                RunNonQuery($"INSERT OR IGNORE INTO {QN(rids)} {rowidSelect}")
                del = ShadowTable(ti, "deleted")
                RunNonQuery($"INSERT INTO {QN(del)} SELECT {tableCols} FROM {QN(ti.Name)} WHERE rowid IN (SELECT r FROM {QN(rids)})")
                curParams = params
                n = RunNonQuery(sql)
                ins = ShadowTable(ti, "inserted")
                If evt = "update" Then
                    RunNonQuery($"INSERT INTO {QN(ins)} SELECT {tableCols} FROM {QN(ti.Name)} WHERE rowid IN (SELECT r FROM {QN(rids)})")
                End If
            End If
            Dim ctx As New TriggerContext With {.Inserted = ins, .Deleted = del, .UpdatedCols = New HashSet(Of String)(If(updatedCols, ti.Cols.Select(Function(c) c.Name)), StringComparer.OrdinalIgnoreCase)}
            tableCache.Clear()
            For Each t In trigs
                RunTrigger(t, ctx)
            Next
        Finally
            For Each tn In {ins, del, rids}
                If tn IsNot Nothing Then
                    Try
                        RawExec("DROP TABLE IF EXISTS temp." & QN(tn))
                    Catch
                    End Try
                End If
            Next
            tableCache.Clear()
        End Try
        Return n
    End Function

    Private Sub RunTrigger(t As TriggerDef, ctx As TriggerContext)
        If nestLevel >= 32 Then Throw New SqlServerException(217, "Maximum stored procedure, function, trigger, or view nesting level exceeded (limit 32).")
        Dim body = DirectCast(ParseText(t.Text).Batches(0).Statements(0), TriggerStatementBody)
        Dim fr As New Frame With {.DropsTemps = True}
        Dim savedResults = results, savedText = scriptText, savedRows = lastRowCount, savedNoCount = noCount, savedParams = curParams
        results = New List(Of StatementResult)
        scriptText = t.Text
        frames.Push(fr)
        triggerStack.Push(ctx)
        nestLevel += 1
        Try
            ExecStatements(body.StatementList)
        Catch ex As ReturnSignal
        Finally
            nestLevel -= 1
            triggerStack.Pop()
            EndFrame(fr)
            results = savedResults
            scriptText = savedText
            lastRowCount = savedRows
            noCount = savedNoCount
            curParams = savedParams
        End Try
    End Sub

    ''' <summary>Inside a trigger, inserted and deleted name its temp tables.</summary>
    Private Function TriggerTableName(name As String) As String
        If triggerStack.Count = 0 Then Return Nothing
        If name.Equals("inserted", StringComparison.OrdinalIgnoreCase) Then Return triggerStack.Peek().Inserted
        If name.Equals("deleted", StringComparison.OrdinalIgnoreCase) Then Return triggerStack.Peek().Deleted
        Return Nothing
    End Function

    ''' <summary>UPDATE(column) inside a trigger.</summary>
    Private Function TriggerUpdated(col As String) As Boolean
        If triggerStack.Count = 0 Then Throw New SqlServerException(4106, "UPDATE() can only be used inside a trigger.")
        Return triggerStack.Peek().UpdatedCols.Contains(col)
    End Function
End Class
