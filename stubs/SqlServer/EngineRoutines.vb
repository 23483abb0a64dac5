' Stand-in for Microsoft SQL Server, T-SQL engine: user-defined functions (replaces SQL Server's
' CREATE FUNCTION). Scalar functions run in the interpreter, called from SQLite through the
' __udf function; inline and multi-statement table-valued functions become derived tables.

Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Public Class Session

    ''' <summary>The return type of the function being run, Nothing outside functions.</summary>
    Private funcReturnType As TType
    Private funcCache As New Dictionary(Of String, Tuple(Of String, FunctionStatementBody))(StringComparer.OrdinalIgnoreCase)

    Private Sub EnsureFuncTable()
        RawExec("CREATE TABLE IF NOT EXISTS main.__funcs (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)")
    End Sub

    Private Sub StoreFunction(st As TSqlStatement)
        EnsureFuncTable()
        Dim f = DirectCast(st, FunctionStatementBody)
        Dim nm = f.Name.BaseIdentifier.Value
        Dim exists = CLng(Scalar("SELECT count(*) FROM main.__funcs WHERE name = " & Lit(nm))) > 0
        If TypeOf st Is CreateFunctionStatement AndAlso exists Then Throw New SqlServerException(2714, $"There is already an object named '{nm}' in the database.")
        If TypeOf st Is AlterFunctionStatement AndAlso Not exists Then Throw New SqlServerException(208, $"Invalid object name '{nm}'.")
        RunNonQuery("INSERT OR REPLACE INTO main.__funcs (name, body) VALUES (" & Lit(nm) & ", " & Lit(TextOf(st)) & ")")
        funcCache.Remove(nm)
    End Sub

    Private Sub DropFunctions(d As DropFunctionStatement)
        EnsureFuncTable()
        For Each o In d.Objects
            Dim n = RunNonQuery("DELETE FROM main.__funcs WHERE name = " & Lit(o.BaseIdentifier.Value))
            If n = 0 AndAlso Not d.IsIfExists Then Throw New SqlServerException(3701, $"Cannot drop the function '{o.BaseIdentifier.Value}', because it does not exist or you do not have permission.")
        Next
    End Sub

    ''' <summary>The stored function of that name, with its text, or Nothing.</summary>
    Private Function FindFunction(name As String) As Tuple(Of String, FunctionStatementBody)
        EnsureFuncTable()
        Dim body As Object
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "SELECT body FROM main.__funcs WHERE name = $n"
            cmd.Parameters.AddWithValue("$n", name)
            body = cmd.ExecuteScalar()
        End Using
        If body Is Nothing OrElse TypeOf body Is DBNull Then Return Nothing
        Dim text = CStr(body)
        Dim cached As Tuple(Of String, FunctionStatementBody) = Nothing
        If funcCache.TryGetValue(name, cached) AndAlso cached.Item1 = text Then Return cached
        Dim script = ParseText(text)
        cached = Tuple.Create(text, DirectCast(script.Batches(0).Statements(0), FunctionStatementBody))
        funcCache(name) = cached
        Return cached
    End Function

    ''' <summary>A call of a user-defined scalar function inside an expression.</summary>
    Private Function TUserFunction(f As FunctionCall, scope As Scope) As Expr
        Dim fn = FindFunction(f.FunctionName.Value)
        If fn Is Nothing Then Return Nothing
        Dim rt = TryCast(fn.Item2.ReturnType, ScalarFunctionReturnType)
        If rt Is Nothing Then Throw New SqlServerException(4121, $"Cannot find either column ""dbo"" or the user-defined function or aggregate ""dbo.{f.FunctionName.Value}"", or the name is ambiguous.")
        Dim args = f.Parameters.Select(Function(p) TExpr(p, scope)).ToList()
        Dim t = TypeFromRef(rt.DataType, 1)
        Return New Expr("__udf(" & Lit(fn.Item2.Name.BaseIdentifier.Value) & String.Concat(args.Select(Function(a) ", " & a.Sql & ", " & Lit(a.Type.ToString()))) & ")", t)
    End Function

    ''' <summary>Binds a routine's parameters in a new frame.</summary>
    Private Function BindRoutineParams(name As String, text As String, pars As IList(Of ProcedureParameter), values As List(Of Object), types As List(Of TType)) As Frame
        Dim fr As New Frame With {.DropsTemps = True}
        If values.Count > pars.Count Then Throw New SqlServerException(8144, $"Procedure or function {name} has too many arguments specified.")
        For i = 0 To pars.Count - 1
            Dim p = pars(i)
            Dim v As New VarInfo With {.Name = p.VariableName.Value, .Type = TypeFromRef(p.DataType, 1)}
            If i < values.Count AndAlso Not TypeOf values(i) Is DefaultMarker Then
                v.Value = If(IsNullValue(values(i)), DBNull.Value, ConvertValue(values(i), v.Type, types(i), -1, True))
                If v.Value Is Nothing Then v.Value = DBNull.Value
            ElseIf p.Value IsNot Nothing Then
                Dim saved = scriptText
                scriptText = text
                frames.Push(fr)
                Try
                    AssignVar(v, TExpr(p.Value, Nothing))
                Finally
                    frames.Pop()
                    scriptText = saved
                End Try
            Else
                Throw New SqlServerException(313, $"An insufficient number of arguments were supplied for the procedure or function {name}.")
            End If
            fr.Vars(v.Name) = v
        Next
        Return fr
    End Function

    ''' <summary>Runs a scalar function (called from SQLite through __udf).</summary>
    Private Function CallScalarFunction(a As Object()) As Object
        Dim name = CStr(a(0))
        Dim fn = FindFunction(name)
        If fn Is Nothing Then Throw New SqlServerException(4121, $"Cannot find the user-defined function ""dbo.{name}"".")
        Dim body = fn.Item2
        Dim values As New List(Of Object), types As New List(Of TType)
        For i = 1 To a.Length - 1 Step 2
            values.Add(If(a(i), DBNull.Value))
            types.Add(ParseTypeText(CStr(a(i + 1))))
        Next
        Dim rt = TypeFromRef(DirectCast(body.ReturnType, ScalarFunctionReturnType).DataType, 1)
        Dim fr = BindRoutineParams(name, fn.Item1, body.Parameters, values, types)
        Dim savedResults = results, savedText = scriptText, savedRet = funcReturnType, savedParams = curParams, savedAssign = assignMode
        results = New List(Of StatementResult)
        scriptText = fn.Item1
        funcReturnType = rt
        assignMode = False
        curParams = New Dictionary(Of String, Object)
        frames.Push(fr)
        nestLevel += 1
        Try
            ExecStatements(body.StatementList)
            Return Nothing
        Catch ex As ReturnSignal
            Return If(IsNullValue(ex.Obj), Nothing, ex.Obj)
        Finally
            nestLevel -= 1
            EndFrame(fr)
            results = savedResults
            scriptText = savedText
            funcReturnType = savedRet
            curParams = savedParams
            assignMode = savedAssign
        End Try
    End Function

    ''' <summary>A table-valued function in FROM: its rows as a derived table.</summary>
    Private Function TableFunctionSource(t As SchemaObjectFunctionTableReference, scope As Scope) As String
        Dim name = t.SchemaObject.BaseIdentifier.Value
        Dim fn = FindFunction(name)
        If fn Is Nothing Then Throw New SqlServerException(208, $"Invalid object name '{name}'.")
        Dim body = fn.Item2
        Dim values As New List(Of Object), types As New List(Of TType)
        For Each p In t.Parameters
            If TypeOf p Is DefaultLiteral Then
                values.Add(New DefaultMarker()) : types.Add(TType.NullT)
                Continue For
            End If
            Dim saved = curParams
            curParams = New Dictionary(Of String, Object)(saved)
            Dim e = TExpr(p, Nothing)
            Dim r = EvalExpr(e)
            curParams = saved
            values.Add(r.Item1) : types.Add(r.Item2)
        Next
        Dim als = If(t.Alias?.Value, name)
        Dim fr = BindRoutineParams(name, fn.Item1, body.Parameters, values, types)
        If TypeOf body.ReturnType Is SelectFunctionReturnType Then
            ' inline: the query, translated with the parameters as values
            Dim sel = DirectCast(body.ReturnType, SelectFunctionReturnType).SelectStatement
            Dim savedText = scriptText, savedCtes = ctes
            scriptText = fn.Item1
            ctes = New Dictionary(Of String, QueryOut)(StringComparer.OrdinalIgnoreCase)
            frames.Push(fr)
            Try
                Dim q = TQuery(sel.QueryExpression, Nothing)
                scope.Sources.Add(New Source With {.Alias = als, .SqlRef = QN(als), .Cols = q.Cols})
                Return "(" & q.Sql & ") AS " & QN(als)
            Finally
                frames.Pop()
                scriptText = savedText
                ctes = savedCtes
            End Try
        End If
        If TypeOf body.ReturnType Is TableValuedFunctionReturnType Then
            ' multi-statement: run the body into a temp table, then read it
            Dim tv = DirectCast(body.ReturnType, TableValuedFunctionReturnType).DeclareTableVariableBody
            Dim savedResults = results, savedText = scriptText, savedParams = curParams
            results = New List(Of StatementResult)
            scriptText = fn.Item1
            curParams = New Dictionary(Of String, Object)
            frames.Push(fr)
            tableVarSeq += 1
            Dim tn = tv.VariableName.Value & "#" & tableVarSeq
            Try
                CreateTableFrom(tn, True, tv.Definition)
                fr.Vars(tv.VariableName.Value) = New VarInfo With {.Name = tv.VariableName.Value, .TableName = tn, .Type = TType.Int}
                Try
                    ExecStatements(body.StatementList)
                Catch ex As ReturnSignal
                End Try
                ' keep the rows until the session ends; the variable itself goes away
                fr.Vars.Remove(tv.VariableName.Value)
                tvfTables.Add(tn)
            Finally
                EndFrame(fr)
                results = savedResults
                scriptText = savedText
                curParams = savedParams
            End Try
            Dim ti = GetTable(tn)
            scope.Sources.Add(New Source With {.Alias = als, .SqlRef = QN(als), .Cols = ti.Cols.Select(Function(c) New SrcCol(c.Name, c.Type)).ToList()})
            Return QN(tn) & " AS " & QN(als)
        End If
        Throw NotSupported("this kind of table-valued function")
    End Function

    ''' <summary>Temp tables holding table-valued function results, dropped after each statement.</summary>
    Private tvfTables As New List(Of String)

    Private Sub DropTvfTables()
        For Each t In tvfTables
            Try
                RawExec("DROP TABLE IF EXISTS temp." & QN(t))
            Catch
            End Try
        Next
        tvfTables.Clear()
    End Sub
End Class
