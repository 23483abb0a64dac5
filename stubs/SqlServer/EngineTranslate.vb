' Stand-in for Microsoft SQL Server, T-SQL engine: turns ScriptDom's tree of a T-SQL query or
' expression into SQLite SQL, resolving names against the catalog, typing every expression as
' SQL Server would and adding the implicit conversions (replaces SQL Server's query compiler).

Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>A translated scalar expression.</summary>
Public Class Expr
    Public Sql As String
    Public Type As TType
    Public IsLiteral As Boolean
    ''' <summary>Storage-form value when IsLiteral (Nothing for NULL).</summary>
    Public Literal As Object
    ''' <summary>The column's name when the expression is a plain column reference.</summary>
    Public ColName As String
    Public Sub New(sql As String, t As TType)
        Me.Sql = sql
        Me.Type = t
    End Sub
End Class

Public Class SrcCol
    Public Name As String
    Public Type As TType
    Public Sub New(name As String, t As TType)
        Me.Name = name
        Me.Type = t
    End Sub
End Class

''' <summary>A table or derived table in a FROM clause.</summary>
Public Class Source
    Public [Alias] As String
    Public TableName As String
    Public SqlRef As String
    Public Cols As List(Of SrcCol)
    Public Function FindCol(name As String) As SrcCol
        ' names compare as SQL Server compares them: case and trailing spaces aside
        name = name.TrimEnd(" "c)
        For Each c In Cols
            If String.Equals(c.Name.TrimEnd(" "c), name, StringComparison.OrdinalIgnoreCase) Then Return c
        Next
        Return Nothing
    End Function
End Class

Public Class Scope
    Public Sources As New List(Of Source)
    Public Parent As Scope
    Public Sub New(parent As Scope)
        Me.Parent = parent
    End Sub
End Class

''' <summary>A translated query.</summary>
Public Class QueryOut
    Public Sql As String
    Public Cols As New List(Of SrcCol)
    Public HasOrderOrLimit As Boolean
End Class

Partial Public Class Session

    ''' <summary>Values bound to the SQLite statement being built.</summary>
    Private curParams As New Dictionary(Of String, Object)
    ''' <summary>In SELECT @v = ..., variables are read and written row by row.</summary>
    Private assignMode As Boolean

    Private Shared Function QN(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Private Shared Function Lit(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
        If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
        If TypeOf v Is Long OrElse TypeOf v Is Integer Then Return Convert.ToString(v, Inv)
        If TypeOf v Is Double Then
            Dim d = CDbl(v)
            Dim s = d.ToString("R", Inv)
            If Not s.Contains(".") AndAlso Not s.Contains("E") Then s &= ".0"
            Return s
        End If
        If TypeOf v Is Byte() Then Return "X'" & Convert.ToHexString(DirectCast(v, Byte())) & "'"
        Return Lit(ToStorageAny(v))
    End Function

    Private Function AddParam(v As Object) As String
        Dim n = "@p" & curParams.Count
        curParams(n) = If(v, DBNull.Value)
        Return n
    End Function

    Private Shared Function NotSupported(what As String) As SqlServerException
        Return New SqlServerException(40000, $"The SQL Server stand-in does not support {what}.")
    End Function

    Private Shared Function LitExpr(v As Object, t As TType) As Expr
        Return New Expr(Lit(v), t) With {.IsLiteral = True, .Literal = If(TypeOf v Is DBNull, Nothing, v)}
    End Function

    ' ------------------------------------------------------------------ types

    Public Shared Function TypeFromRef(dt As DataTypeReference, defaultLen As Integer) As TType
        If TypeOf dt Is SqlDataTypeReference Then
            Dim s = DirectCast(dt, SqlDataTypeReference)
            Dim name = s.SqlDataTypeOption.ToString().ToLowerInvariant()
            Dim ps = s.Parameters.Select(Function(p) If(TypeOf p Is MaxLiteral, -1, CInt(p.Value))).ToList()
            Select Case name
                Case "varchar", "nvarchar", "char", "nchar", "varbinary", "binary"
                    Return New TType(name, 0, 0, If(ps.Count > 0, ps(0), defaultLen))
                Case "text", "ntext", "image"
                    Return New TType(name, 0, 0, -1)
                Case "decimal", "numeric"
                    Return New TType(name, If(ps.Count > 0, ps(0), 18), If(ps.Count > 1, ps(1), 0))
                Case "float"
                    If ps.Count > 0 AndAlso ps(0) <= 24 Then Return New TType("real")
                    Return New TType("float")
                Case "int", "bigint", "smallint", "tinyint", "bit", "money", "smallmoney", "real", "datetime", "smalldatetime", "date", "datetime2", "time", "uniqueidentifier", "datetimeoffset"
                    Return New TType(name)
                Case "timestamp", "rowversion"
                    Return New TType("binary", 0, 0, 8)
            End Select
            Throw NotSupported("the data type " & name)
        End If
        If TypeOf dt Is UserDataTypeReference Then
            Dim n = dt.Name.BaseIdentifier.Value.ToLowerInvariant()
            ' Only sysname is known among alias types in this stub, as nvarchar(128); any other
            ' user type name raises error 2715, whereas SQL Server also resolves alias types
            ' created with CREATE TYPE.
            If n = "sysname" Then Return New TType("nvarchar", 0, 0, 128)
            Throw New SqlServerException(2715, $"Column, parameter, or variable #1: Cannot find data type {dt.Name.BaseIdentifier.Value}.")
        End If
        Throw NotSupported("the data type " & dt.GetType().Name)
    End Function

    Private Shared Function StrType(a As TType, b As TType) As TType
        Dim uni = (a IsNot Nothing AndAlso a.IsUnicode) OrElse (b IsNot Nothing AndAlso b.IsUnicode)
        Dim la = If(a Is Nothing OrElse a.IsNull, 0, a.MaxLength), lb = If(b Is Nothing OrElse b.IsNull, 0, b.MaxLength)
        Dim len = If(la = -1 OrElse lb = -1, -1, la + lb)
        Dim cap = If(uni, 4000, 8000)
        If len > cap Then len = cap
        Return New TType(If(uni, "nvarchar", "varchar"), 0, 0, If(len = 0, 1, len))
    End Function

    ''' <summary>The type of a CASE/COALESCE/UNION column: the one of highest precedence.</summary>
    Private Shared Function HigherType(a As TType, b As TType) As TType
        If a Is Nothing OrElse a.IsNull Then Return b
        If b Is Nothing OrElse b.IsNull Then Return a
        If a.IsStr AndAlso b.IsStr Then
            Dim r = If(a.Rank >= b.Rank, a.Clone(), b.Clone())
            r.MaxLength = If(a.MaxLength = -1 OrElse b.MaxLength = -1, -1, Math.Max(a.MaxLength, b.MaxLength))
            Return r
        End If
        If a.IsDec AndAlso b.IsDec OrElse (a.IsDec AndAlso (b.IsInt OrElse b.IsBit)) OrElse (b.IsDec AndAlso (a.IsInt OrElse a.IsBit)) Then
            Dim da = a.AsDecimal(), db = b.AsDecimal()
            Dim s = Math.Max(da.Scale, db.Scale)
            Dim p = Math.Min(38, s + Math.Max(da.Precision - da.Scale, db.Precision - db.Scale))
            If a.Name = "money" AndAlso (b.Name = "money" OrElse Not b.IsDec) OrElse b.Name = "money" AndAlso Not a.IsDec Then Return New TType("money")
            Return New TType("decimal", p, s)
        End If
        Return If(a.Rank >= b.Rank, a, b)
    End Function

    Private Shared Function CapDec(p As Integer, s As Integer) As TType
        If p > 38 Then
            Dim intDigits = p - s
            s = Math.Max(Math.Min(s, 6), 38 - intDigits)
            If s < 0 Then s = 0
            p = 38
            If s > p Then s = p
        End If
        Return New TType("decimal", p, s)
    End Function

    Private Shared Function ArithType(op As BinaryExpressionType, a As TType, b As TType) As TType
        If a.IsNull AndAlso b.IsNull Then Return TType.Int
        If a.IsNull Then Return b
        If b.IsNull Then Return a
        Dim hi = If(a.Rank >= b.Rank, a, b)
        If hi.IsDate Then Return hi
        If hi.IsFloat Then Return TType.Float
        If a.IsDec OrElse b.IsDec Then
            If a.Name = "money" AndAlso b.Name = "money" AndAlso op <> BinaryExpressionType.Divide Then Return New TType("money")
            Dim da = If(a.IsNum, a.AsDecimal(), New TType("decimal", 18, 0)), db = If(b.IsNum, b.AsDecimal(), New TType("decimal", 18, 0))
            Dim p1 = da.Precision, s1 = da.Scale, p2 = db.Precision, s2 = db.Scale
            Select Case op
                Case BinaryExpressionType.Add, BinaryExpressionType.Subtract
                    Dim s = Math.Max(s1, s2)
                    Return CapDec(s + Math.Max(p1 - s1, p2 - s2) + 1, s)
                Case BinaryExpressionType.Multiply
                    Return CapDec(p1 + p2 + 1, s1 + s2)
                Case BinaryExpressionType.Divide
                    Dim s = Math.Max(6, s1 + p2 + 1)
                    Return CapDec(p1 - s1 + s2 + s, s)
                Case Else
                    Return CapDec(Math.Min(p1 - s1, p2 - s2) + Math.Max(s1, s2), Math.Max(s1, s2))
            End Select
        End If
        If a.IsInt OrElse a.IsBit OrElse b.IsInt OrElse b.IsBit Then
            Dim ia = If(a.IsInt OrElse a.IsBit, a, TType.Int), ib = If(b.IsInt OrElse b.IsBit, b, TType.Int)
            Dim r = If(ia.Rank >= ib.Rank, ia, ib)
            If r.IsBit OrElse r.Name = "tinyint" OrElse r.Name = "smallint" Then Return TType.Int
            Return r
        End If
        Return hi
    End Function

    ' ------------------------------------------------------------------ coercions

    ''' <summary>e as a value of type t's family (guid, date, number), for comparisons.</summary>
    Private Function CoerceTo(e As Expr, t As TType) As String
        If e.Type.IsNull OrElse t Is Nothing OrElse t.IsNull Then Return e.Sql
        If t.IsGuid AndAlso Not e.Type.IsGuid Then
            If e.IsLiteral Then
                Dim g = TryFold(Function() GuidText(e.Literal))
                If g IsNot Nothing Then Return Lit(g)
            End If
            Return "__guid(" & e.Sql & ")"
        End If
        If t.IsDate AndAlso Not e.Type.IsDate Then
            If e.IsLiteral Then
                Dim d = TryFold(Function() ToStorage(e.Literal, TType.DateTimeT))
                If d IsNot Nothing Then Return Lit(d)
            End If
            Return "__dt(" & e.Sql & ")"
        End If
        If t.IsBit AndAlso e.Type.IsStr Then
            If e.IsLiteral Then
                Dim b = TryFold(Function() ToStorage(e.Literal, TType.Bit))
                If b IsNot Nothing Then Return Lit(b)
            End If
            Return $"__conv({e.Sql}, 'bit', {Lit(e.Type.ToString())}, NULL, 0)"
        End If
        If (t.IsNum) AndAlso e.Type.IsStr Then
            If e.IsLiteral Then
                Dim n As Object = Nothing
                If TryNumber(e.Literal, n) Then Return Lit(n)
            End If
            Return "__num(" & e.Sql & ")"
        End If
        Return e.Sql
    End Function

    ''' <summary>A constant converted now; Nothing when the conversion fails, so that the
    ''' error comes at run time, only if the value is used.</summary>
    Private Shared Function TryFold(f As Func(Of Object)) As Object
        Try
            Return f()
        Catch ex As SqlServerException
            Return Nothing
        End Try
    End Function

    ''' <summary>e converted for storing in a column or variable of type t.</summary>
    Private Function AssignConv(e As Expr, t As TType) As String
        If e.Type.IsNull Then Return e.Sql
        If e.IsLiteral Then
            Dim v = TryFold(Function() ConvertValue(e.Literal, t, e.Type, -1, False))
            If v IsNot Nothing Then Return Lit(v)
        End If
        If SameStorage(e.Type, t) Then Return e.Sql
        Return $"__conv({e.Sql}, {Lit(t.ToString())}, {Lit(e.Type.ToString())}, NULL, 0)"
    End Function

    Private Shared Function SameStorage(s As TType, t As TType) As Boolean
        If s.Name = t.Name Then
            If t.IsDec Then Return s.Scale <= t.Scale
            If t.IsStr Then Return t.MaxLength = -1 OrElse (s.MaxLength > 0 AndAlso s.MaxLength <= t.MaxLength)
            Return True
        End If
        If t.IsStr AndAlso s.IsStr Then Return t.MaxLength = -1 OrElse (s.MaxLength > 0 AndAlso s.MaxLength <= t.MaxLength AndAlso t.Name <> "char" AndAlso t.Name <> "nchar")
        If (t.IsInt) AndAlso (s.IsInt OrElse s.IsBit) AndAlso t.Rank >= s.Rank Then Return True
        If t.IsFloat AndAlso (s.IsNum) Then Return False
        If t.IsDate AndAlso s.IsDate Then Return t.Name = "datetime" OrElse t.Name = "datetime2"
        Return False
    End Function

    Private Function CompareSql(a As Expr, b As Expr, op As String) As String
        Dim sa = a.Sql, sb = b.Sql, coll = False
        Dim ta = a.Type, tb = b.Type
        If ta.IsGuid OrElse tb.IsGuid Then
            sa = CoerceTo(a, TType.Guid) : sb = CoerceTo(b, TType.Guid) : coll = True
        ElseIf ta.IsDate OrElse tb.IsDate Then
            sa = CoerceTo(a, TType.DateTimeT) : sb = CoerceTo(b, TType.DateTimeT)
        ElseIf ta.IsNum OrElse tb.IsNum Then
            sa = CoerceTo(a, If(ta.IsNum, ta, tb)) : sb = CoerceTo(b, If(tb.IsNum, tb, ta))
        ElseIf (ta.IsStr OrElse ta.IsNull) AndAlso (tb.IsStr OrElse tb.IsNull) Then
            coll = True
        End If
        Return $"({sa} {op} {sb}{If(coll, " COLLATE TSQL", "")})"
    End Function

    ' ------------------------------------------------------------------ names

    Private Function TableKeyName(so As SchemaObjectName) As String
        If so.DatabaseIdentifier IsNot Nothing Then
            Dim db = so.DatabaseIdentifier.Value
            If Not db.Equals(catalog, StringComparison.OrdinalIgnoreCase) AndAlso Not db.Equals("tempdb", StringComparison.OrdinalIgnoreCase) Then
                Throw NotSupported($"the reference to another database ('{db}')")
            End If
        End If
        If so.ServerIdentifier IsNot Nothing Then Throw NotSupported("linked servers")
        ' Only the last name part is kept, so a table named with any schema other than sys or
        ' INFORMATION_SCHEMA resolves to the same table here, whereas SQL Server looks the name up
        ' within the given schema.
        Return so.BaseIdentifier.Value.TrimEnd(" "c)
    End Function

    Private Function SysObjectsSql() As String
        ' Unlike SQL Server's sysobjects, every row here has the same fixed crdate, uid 1 and
        ' parent_obj 0. Ids are SQLite rowids, offset by 1000000 for temp tables and by 3000000
        ' for procedures. Only user tables, temp tables named with # and procedures appear, so
        ' other object kinds that SQL Server lists are absent.
        Return "(SELECT m.name AS name, m.rowid AS id, CASE m.type WHEN 'table' THEN 'U' ELSE 'X' END AS xtype, CASE m.type WHEN 'table' THEN 'U' ELSE 'X' END AS type, 0 AS parent_obj, 1 AS uid, '" & DateText(New DateTime(2000, 1, 1)) & "' AS crdate FROM main.sqlite_master m WHERE m.type = 'table' AND m.name NOT LIKE '\_\_%' ESCAPE '\' AND m.name NOT LIKE 'sqlite%' " &
               "UNION ALL SELECT t.name, 1000000 + t.rowid, 'U', 'U', 0, 1, '" & DateText(New DateTime(2000, 1, 1)) & "' FROM temp.sqlite_master t WHERE t.type = 'table' AND t.name LIKE '#%' " &
               "UNION ALL SELECT p.name, 3000000 + p.rowid, 'P', 'P', 0, 1, '" & DateText(New DateTime(2000, 1, 1)) & "' FROM main.__procs p)"
    End Function

    Private Shared ReadOnly SysObjectCols As New List(Of SrcCol) From {
        New SrcCol("name", New TType("nvarchar", 0, 0, 128)), New SrcCol("id", TType.Int), New SrcCol("xtype", New TType("char", 0, 0, 2)),
        New SrcCol("type", New TType("char", 0, 0, 2)), New SrcCol("parent_obj", TType.Int), New SrcCol("uid", New TType("smallint")), New SrcCol("crdate", TType.DateTimeT)}

    ''' <summary>Adds a table or table variable to the scope and gives its FROM text.</summary>
    Private Function NamedSource(name As String, schemaName As String, aliasName As String, scope As Scope) As String
        Dim src As New Source With {.Alias = If(aliasName, name), .TableName = name}
        Dim sql As String
        If name.StartsWith("@") Then
            Dim v = FindVar(name)
            If v Is Nothing OrElse v.TableName Is Nothing Then Throw New SqlServerException(1087, $"Must declare the table variable ""{name}"".")
            Dim ti = GetTable(v.TableName)
            src.Cols = ti.Cols.Select(Function(c) New SrcCol(c.Name, c.Type)).ToList()
            sql = QN(ti.Name) & " AS " & QN(src.Alias)
        ElseIf String.Equals(schemaName, "sys", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(schemaName, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) Then
            Throw NotSupported("the catalog view " & schemaName & "." & name)
        ElseIf name.Equals("sysobjects", StringComparison.OrdinalIgnoreCase) Then
            src.Cols = SysObjectCols
            sql = SysObjectsSql() & " AS " & QN(src.Alias)
        Else
            Dim ti = GetTable(name)
            If ti Is Nothing Then Throw New SqlServerException(208, $"Invalid object name '{If(schemaName IsNot Nothing, schemaName & ".", "")}{name}'.")
            src.Cols = ti.Cols.Select(Function(c) New SrcCol(c.Name, c.Type)).ToList()
            sql = QN(ti.Name) & " AS " & QN(src.Alias)
        End If
        src.SqlRef = QN(src.Alias)
        AddSource(scope, src)
        Return sql
    End Function

    Private Shared Sub AddSource(scope As Scope, src As Source)
        If scope.Sources.Any(Function(x) String.Equals(x.Alias, src.Alias, StringComparison.OrdinalIgnoreCase)) Then
            Throw New SqlServerException(1013, $"The objects ""{src.Alias}"" and ""{src.Alias}"" in the FROM clause have the same exposed names. Use correlation names to distinguish them.")
        End If
        scope.Sources.Add(src)
    End Sub

    Private Function ResolveColumn(ids As IList(Of Identifier), scope As Scope) As Expr
        Dim colName = ids(ids.Count - 1).Value.TrimEnd(" "c)
        Dim qual As String = If(ids.Count >= 2, ids(ids.Count - 2).Value.TrimEnd(" "c), Nothing)
        Dim s = scope
        While s IsNot Nothing
            Dim found As Source = Nothing, fc As SrcCol = Nothing
            For Each src In s.Sources
                If qual IsNot Nothing Then
                    If Not (String.Equals(src.Alias, qual, StringComparison.OrdinalIgnoreCase) OrElse
                            (String.Equals(src.TableName, qual, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(src.Alias, src.TableName, StringComparison.OrdinalIgnoreCase))) Then Continue For
                End If
                Dim c = src.FindCol(colName)
                If c IsNot Nothing Then
                    If found IsNot Nothing AndAlso qual Is Nothing Then Throw New SqlServerException(209, $"Ambiguous column name '{colName}'.")
                    If found Is Nothing Then found = src : fc = c
                ElseIf qual IsNot Nothing AndAlso found Is Nothing Then
                    ' qualifier matched but no such column: keep looking (alias may repeat in outer scopes)
                End If
            Next
            If found IsNot Nothing Then
                Return New Expr(found.SqlRef & "." & QN(fc.Name), fc.Type) With {.ColName = fc.Name}
            End If
            s = s.Parent
        End While
        If qual IsNot Nothing Then
            Dim known = False
            s = scope
            While s IsNot Nothing
                If s.Sources.Any(Function(x) String.Equals(x.Alias, qual, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.TableName, qual, StringComparison.OrdinalIgnoreCase)) Then known = True
                s = s.Parent
            End While
            If Not known Then Throw New SqlServerException(4104, $"The multi-part identifier ""{String.Join(".", ids.Select(Function(i) i.Value))}"" could not be bound.")
        End If
        Throw New SqlServerException(207, $"Invalid column name '{colName}'.")
    End Function

    ' ------------------------------------------------------------------ queries

    Private Function TQuery(q As QueryExpression, parent As Scope, Optional positional As Boolean = False, Optional branch As Boolean = False) As QueryOut
        If TypeOf q Is QuerySpecification Then Return TSpec(DirectCast(q, QuerySpecification), parent, positional, branch)
        If TypeOf q Is QueryParenthesisExpression Then
            Dim qp = DirectCast(q, QueryParenthesisExpression)
            Dim inner = TQuery(qp.QueryExpression, parent, positional, branch)
            If qp.OffsetClause IsNot Nothing Then Throw NotSupported("OFFSET ... FETCH")
            If qp.OrderByClause IsNot Nothing Then
                Return WrapOrder(inner, qp.OrderByClause, parent)
            End If
            Return inner
        End If
        If TypeOf q Is BinaryQueryExpression Then
            Dim bq = DirectCast(q, BinaryQueryExpression)
            ' a bare NULL in a branch takes the other branches' type
            Dim a = TQuery(bq.FirstQueryExpression, parent, positional, True)
            Dim b = TQuery(bq.SecondQueryExpression, parent, positional, True)
            If a.Cols.Count <> b.Cols.Count Then Throw New SqlServerException(205, "All queries combined using a UNION, INTERSECT or EXCEPT operator must have an equal number of expressions in their target lists.")
            If bq.BinaryQueryExpressionType <> BinaryQueryExpressionType.Union Then Throw NotSupported(bq.BinaryQueryExpressionType.ToString().ToUpperInvariant())
            Dim op = If(bq.All, " UNION ALL ", " UNION ")
            Dim r As New QueryOut
            r.Sql = Member(a) & op & Member(b)
            For i = 0 To a.Cols.Count - 1
                Dim t = HigherType(a.Cols(i).Type, b.Cols(i).Type)
                r.Cols.Add(New SrcCol(a.Cols(i).Name, If(t.IsNull AndAlso Not branch, TType.Int, t)))
            Next
            If bq.OrderByClause IsNot Nothing Then
                Dim items As New List(Of String)
                For Each ob In bq.OrderByClause.OrderByElements
                    Dim idx = -1
                    If TypeOf ob.Expression Is ColumnReferenceExpression Then
                        Dim cr = DirectCast(ob.Expression, ColumnReferenceExpression)
                        Dim nm = cr.MultiPartIdentifier.Identifiers.Last().Value
                        idx = r.Cols.FindIndex(Function(c) String.Equals(c.Name, nm, StringComparison.OrdinalIgnoreCase))
                    ElseIf TypeOf ob.Expression Is IntegerLiteral Then
                        idx = CInt(DirectCast(ob.Expression, IntegerLiteral).Value) - 1
                    End If
                    If idx < 0 Then Throw New SqlServerException(104, "ORDER BY items must appear in the select list if the statement contains a UNION, INTERSECT or EXCEPT operator.")
                    items.Add((idx + 1).ToString() & OrderColl(r.Cols(idx).Type) & If(ob.SortOrder = SortOrder.Descending, " DESC", ""))
                Next
                r.Sql &= " ORDER BY " & String.Join(", ", items)
                r.HasOrderOrLimit = True
            End If
            Return r
        End If
        Throw NotSupported("the query form " & q.GetType().Name)
    End Function

    ''' <summary>The collation an ORDER BY term sorts with: the default one for strings,
    ''' SQL Server's byte order for uniqueidentifier.</summary>
    Private Shared Function OrderColl(t As TType) As String
        If t.IsStr Then Return " COLLATE TSQL"
        If t.IsGuid Then Return " COLLATE TSQLGUID"
        Return ""
    End Function

    Private Shared Function Member(q As QueryOut) As String
        If q.HasOrderOrLimit Then Return "SELECT * FROM (" & q.Sql & ")"
        Return q.Sql
    End Function

    Private Function WrapOrder(inner As QueryOut, ob As OrderByClause, parent As Scope) As QueryOut
        Dim sc As New Scope(parent)
        sc.Sources.Add(New Source With {.Alias = "__w", .SqlRef = QN("__w"), .Cols = inner.Cols})
        Dim items As New List(Of String)
        If ob IsNot Nothing Then
            For Each o In ob.OrderByElements
                Dim e = TExpr(o.Expression, sc)
                items.Add(e.Sql & OrderColl(e.Type) & If(o.SortOrder = SortOrder.Descending, " DESC", ""))
            Next
        End If
        Return New QueryOut With {.Sql = "SELECT * FROM (" & inner.Sql & ") AS ""__w""" & If(items.Count > 0, " ORDER BY " & String.Join(", ", items), ""), .Cols = inner.Cols, .HasOrderOrLimit = True}
    End Function

    Private Function TSpec(qs As QuerySpecification, parent As Scope, positional As Boolean, branch As Boolean) As QueryOut
        Dim scope As New Scope(parent)
        Dim r As New QueryOut
        Dim sb As New StringBuilder("SELECT ")
        If qs.UniqueRowFilter = UniqueRowFilter.Distinct Then sb.Append("DISTINCT ")
        Dim fromSql As String = Nothing
        If qs.FromClause IsNot Nothing Then
            fromSql = String.Join(", ", qs.FromClause.TableReferences.Select(Function(t) TableRef(t, scope)))
        End If
        Dim items As New List(Of String)
        For Each el In qs.SelectElements
            If TypeOf el Is SelectStarExpression Then
                Dim st = DirectCast(el, SelectStarExpression)
                Dim srcs As IEnumerable(Of Source) = scope.Sources
                If st.Qualifier IsNot Nothing Then
                    Dim qn = st.Qualifier.Identifiers.Last().Value
                    srcs = scope.Sources.Where(Function(s) String.Equals(s.Alias, qn, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s.TableName, qn, StringComparison.OrdinalIgnoreCase)).Take(1).ToList()
                    If Not srcs.Any() Then Throw New SqlServerException(4104, $"The multi-part identifier ""{qn}"" could not be bound.")
                End If
                If Not scope.Sources.Any() Then Throw New SqlServerException(263, "Must specify table to select from.")
                For Each s In srcs
                    For Each c In s.Cols
                        Dim nm = If(positional, "__c" & r.Cols.Count, c.Name)
                        items.Add(s.SqlRef & "." & QN(c.Name) & " AS " & QN(nm))
                        r.Cols.Add(New SrcCol(c.Name, c.Type))
                    Next
                Next
            ElseIf TypeOf el Is SelectScalarExpression Then
                Dim se = DirectCast(el, SelectScalarExpression)
                Dim e = TExpr(se.Expression, scope)
                Dim name As String = If(se.ColumnName IsNot Nothing, se.ColumnName.Value, e.ColName)
                Dim als = If(positional OrElse String.IsNullOrEmpty(name), "__c" & r.Cols.Count, name)
                items.Add(e.Sql & " AS " & QN(als))
                r.Cols.Add(New SrcCol(If(name, ""), If(e.Type.IsNull AndAlso Not branch, TType.Int, e.Type)))
            ElseIf TypeOf el Is SelectSetVariable Then
                Dim sv = DirectCast(el, SelectSetVariable)
                Dim v = FindVar(sv.Variable.Name)
                If v Is Nothing Then Throw New SqlServerException(137, $"Must declare the scalar variable ""{sv.Variable.Name}"".")
                Dim e = TExpr(sv.Expression, scope)
                e = CompoundAssign(sv.AssignmentKind, New Expr("__getvar(" & Lit(v.Name) & ")", v.Type), e)
                items.Add($"__setvar({Lit(v.Name)}, {e.Sql}, {Lit(e.Type.ToString())}) AS {QN("__c" & r.Cols.Count)}")
                r.Cols.Add(New SrcCol(v.Name, v.Type))
            Else
                Throw NotSupported("the select element " & el.GetType().Name)
            End If
        Next
        sb.Append(String.Join(", ", items))
        If fromSql IsNot Nothing Then sb.Append(" FROM ").Append(fromSql)
        If qs.WhereClause IsNot Nothing Then
            If qs.WhereClause.Cursor IsNot Nothing Then Throw NotSupported("WHERE CURRENT OF")
            sb.Append(" WHERE ").Append(TBool(qs.WhereClause.SearchCondition, scope))
        End If
        If qs.GroupByClause IsNot Nothing Then
            Dim g As New List(Of String)
            For Each gs In qs.GroupByClause.GroupingSpecifications
                If TypeOf gs Is ExpressionGroupingSpecification Then
                    g.Add(TExpr(DirectCast(gs, ExpressionGroupingSpecification).Expression, scope).Sql)
                Else
                    Throw NotSupported("GROUP BY " & gs.GetType().Name)
                End If
            Next
            If qs.GroupByClause.GroupByOption <> GroupByOption.None Then Throw NotSupported("GROUP BY WITH " & qs.GroupByClause.GroupByOption.ToString())
            sb.Append(" GROUP BY ").Append(String.Join(", ", g))
        End If
        If qs.HavingClause IsNot Nothing Then sb.Append(" HAVING ").Append(TBool(qs.HavingClause.SearchCondition, scope))
        If qs.OrderByClause IsNot Nothing Then
            Dim o As New List(Of String)
            For Each ob In qs.OrderByClause.OrderByElements
                Dim item As String = Nothing
                If TypeOf ob.Expression Is ColumnReferenceExpression Then
                    Dim cr = DirectCast(ob.Expression, ColumnReferenceExpression)
                    If cr.MultiPartIdentifier IsNot Nothing AndAlso cr.MultiPartIdentifier.Identifiers.Count = 1 Then
                        Dim nm = cr.MultiPartIdentifier.Identifiers(0).Value
                        Dim idx = r.Cols.FindIndex(Function(c) String.Equals(c.Name, nm, StringComparison.OrdinalIgnoreCase))
                        If idx >= 0 Then
                            item = (idx + 1).ToString() & OrderColl(r.Cols(idx).Type)
                        End If
                    End If
                ElseIf TypeOf ob.Expression Is IntegerLiteral Then
                    Dim idx = CInt(DirectCast(ob.Expression, IntegerLiteral).Value) - 1
                    If idx < 0 OrElse idx >= r.Cols.Count Then Throw New SqlServerException(108, $"The ORDER BY position number {idx + 1} is out of range of the number of items in the select list.")
                    item = (idx + 1).ToString() & OrderColl(r.Cols(idx).Type)
                End If
                If item Is Nothing Then
                    Dim e = TExpr(ob.Expression, scope)
                    item = e.Sql & OrderColl(e.Type)
                End If
                If ob.SortOrder = SortOrder.Descending Then item &= " DESC"
                o.Add(item)
            Next
            sb.Append(" ORDER BY ").Append(String.Join(", ", o))
            r.HasOrderOrLimit = True
        End If
        Dim topAll = qs.TopRowFilter IsNot Nothing AndAlso qs.TopRowFilter.Percent AndAlso TypeOf qs.TopRowFilter.Expression Is IntegerLiteral AndAlso DirectCast(qs.TopRowFilter.Expression, IntegerLiteral).Value = "100"
        If qs.TopRowFilter IsNot Nothing AndAlso Not topAll Then
            If qs.TopRowFilter.Percent Then Throw NotSupported("TOP ... PERCENT")
            If qs.TopRowFilter.WithTies Then Throw NotSupported("TOP ... WITH TIES")
            sb.Append(" LIMIT ").Append(CoerceTo(TExpr(qs.TopRowFilter.Expression, scope), TType.BigInt))
            r.HasOrderOrLimit = True
        End If
        If qs.OffsetClause IsNot Nothing Then Throw NotSupported("OFFSET ... FETCH")
        If qs.ForClause IsNot Nothing Then Throw NotSupported("FOR XML / FOR BROWSE")
        r.Sql = sb.ToString()
        Return r
    End Function

    Private Function TableRef(t As TableReference, scope As Scope) As String
        Select Case True
            Case TypeOf t Is NamedTableReference
                Dim n = DirectCast(t, NamedTableReference)
                Dim name = TableKeyName(n.SchemaObject)
                Return NamedSource(name, n.SchemaObject.SchemaIdentifier?.Value, n.Alias?.Value?.TrimEnd(" "c), scope)
            Case TypeOf t Is VariableTableReference
                Dim v = DirectCast(t, VariableTableReference)
                Return NamedSource(v.Variable.Name, Nothing, If(v.Alias?.Value, v.Variable.Name), scope)
            Case TypeOf t Is QualifiedJoin
                Dim j = DirectCast(t, QualifiedJoin)
                Dim a = TableRef(j.FirstTableReference, scope)
                Dim b = TableRef(j.SecondTableReference, scope)
                If TypeOf j.SecondTableReference Is JoinTableReference Then b = "(" & b & ")"
                Dim kind As String
                Select Case j.QualifiedJoinType
                    Case QualifiedJoinType.Inner : kind = " INNER JOIN "
                    Case QualifiedJoinType.LeftOuter : kind = " LEFT JOIN "
                    Case QualifiedJoinType.RightOuter : kind = " RIGHT JOIN "
                    Case Else : kind = " FULL JOIN "
                End Select
                If j.JoinHint <> JoinHint.None Then Throw NotSupported("join hints")
                Return a & kind & b & " ON " & TBool(j.SearchCondition, scope)
            Case TypeOf t Is UnqualifiedJoin
                Dim j = DirectCast(t, UnqualifiedJoin)
                If j.UnqualifiedJoinType <> UnqualifiedJoinType.CrossJoin Then Throw NotSupported(j.UnqualifiedJoinType.ToString())
                Dim a = TableRef(j.FirstTableReference, scope)
                Dim b = TableRef(j.SecondTableReference, scope)
                If TypeOf j.SecondTableReference Is JoinTableReference Then b = "(" & b & ")"
                Return a & " CROSS JOIN " & b
            Case TypeOf t Is JoinParenthesisTableReference
                Return "(" & TableRef(DirectCast(t, JoinParenthesisTableReference).Join, scope) & ")"
            Case TypeOf t Is QueryDerivedTable
                Dim d = DirectCast(t, QueryDerivedTable)
                Dim qo = TQuery(d.QueryExpression, scope.Parent)
                Dim als = d.Alias.Value
                Dim cols = qo.Cols
                Dim sql = qo.Sql
                If d.Columns IsNot Nothing AndAlso d.Columns.Count > 0 Then
                    Dim qo2 = TQuery(d.QueryExpression, scope.Parent, True)
                    cols = New List(Of SrcCol)
                    Dim sel As New List(Of String)
                    For i = 0 To d.Columns.Count - 1
                        cols.Add(New SrcCol(d.Columns(i).Value, qo2.Cols(i).Type))
                        sel.Add(QN("__c" & i) & " AS " & QN(d.Columns(i).Value))
                    Next
                    sql = "SELECT " & String.Join(", ", sel) & " FROM (" & qo2.Sql & ")"
                Else
                    For Each c In cols
                        If c.Name = "" Then Throw New SqlServerException(8155, $"No column name was specified for column of '{als}'.")
                    Next
                End If
                AddSource(scope, New Source With {.Alias = als, .SqlRef = QN(als), .Cols = cols})
                Return "(" & sql & ") AS " & QN(als)
        End Select
        Throw NotSupported("the table source " & t.GetType().Name)
    End Function

    ' ------------------------------------------------------------------ booleans

    Private Function TBool(b As BooleanExpression, scope As Scope) As String
        Select Case True
            Case TypeOf b Is BooleanComparisonExpression
                Dim c = DirectCast(b, BooleanComparisonExpression)
                Dim op As String
                Select Case c.ComparisonType
                    Case BooleanComparisonType.Equals : op = "="
                    Case BooleanComparisonType.GreaterThan : op = ">"
                    Case BooleanComparisonType.LessThan : op = "<"
                    Case BooleanComparisonType.GreaterThanOrEqualTo : op = ">="
                    Case BooleanComparisonType.LessThanOrEqualTo : op = "<="
                    Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : op = "<>"
                    Case BooleanComparisonType.NotLessThan : op = ">="
                    Case BooleanComparisonType.NotGreaterThan : op = "<="
                    Case Else : Throw NotSupported("the comparison " & c.ComparisonType.ToString())
                End Select
                Return CompareSql(TExpr(c.FirstExpression, scope), TExpr(c.SecondExpression, scope), op)
            Case TypeOf b Is BooleanBinaryExpression
                Dim bb = DirectCast(b, BooleanBinaryExpression)
                Return "(" & TBool(bb.FirstExpression, scope) & If(bb.BinaryExpressionType = BooleanBinaryExpressionType.And, " AND ", " OR ") & TBool(bb.SecondExpression, scope) & ")"
            Case TypeOf b Is BooleanNotExpression
                Return "(NOT " & TBool(DirectCast(b, BooleanNotExpression).Expression, scope) & ")"
            Case TypeOf b Is BooleanParenthesisExpression
                Return "(" & TBool(DirectCast(b, BooleanParenthesisExpression).Expression, scope) & ")"
            Case TypeOf b Is BooleanIsNullExpression
                Dim n = DirectCast(b, BooleanIsNullExpression)
                Return "(" & TExpr(n.Expression, scope).Sql & If(n.IsNot, " IS NOT NULL)", " IS NULL)")
            Case TypeOf b Is InPredicate
                Dim ip = DirectCast(b, InPredicate)
                Dim e = TExpr(ip.Expression, scope)
                Dim coll = If(e.Type.IsStr OrElse e.Type.IsGuid, " COLLATE TSQL", "")
                Dim lhs = e.Sql
                Dim body As String
                If ip.Subquery IsNot Nothing Then
                    Dim sq = TQuery(ip.Subquery.QueryExpression, scope)
                    If sq.Cols.Count <> 1 Then Throw New SqlServerException(116, "Only one expression can be specified in the select list when the subquery is not introduced with EXISTS.")
                    Dim st = sq.Cols(0).Type
                    If e.Type.IsGuid AndAlso Not st.IsGuid Then
                        body = "SELECT __guid(""__c0"") FROM (" & TQuery(ip.Subquery.QueryExpression, scope, True).Sql & ")"
                    ElseIf e.Type.IsDate AndAlso Not st.IsDate Then
                        body = "SELECT __dt(""__c0"") FROM (" & TQuery(ip.Subquery.QueryExpression, scope, True).Sql & ")"
                    ElseIf st.IsGuid AndAlso Not e.Type.IsGuid Then
                        lhs = CoerceTo(e, TType.Guid) : coll = " COLLATE TSQL"
                        body = sq.Sql
                    Else
                        body = sq.Sql
                    End If
                Else
                    body = String.Join(", ", ip.Values.Select(Function(v) CoerceTo(TExpr(v, scope), If(e.Type.IsStr, Nothing, e.Type))))
                End If
                Return "(" & lhs & coll & If(ip.NotDefined, " NOT IN (", " IN (") & body & "))"
            Case TypeOf b Is LikePredicate
                Dim lp = DirectCast(b, LikePredicate)
                Dim s = "__like(" & TExpr(lp.FirstExpression, scope).Sql & ", " & TExpr(lp.SecondExpression, scope).Sql & If(lp.EscapeExpression IsNot Nothing, ", " & TExpr(lp.EscapeExpression, scope).Sql, "") & ")"
                Return If(lp.NotDefined, "(NOT " & s & ")", s)
            Case TypeOf b Is BooleanTernaryExpression
                Dim t = DirectCast(b, BooleanTernaryExpression)
                Dim a = TExpr(t.FirstExpression, scope)
                Dim lo = TExpr(t.SecondExpression, scope), hi = TExpr(t.ThirdExpression, scope)
                Dim s = "(" & CompareSql(a, lo, ">=") & " AND " & CompareSql(a, hi, "<=") & ")"
                Return If(t.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, "(NOT " & s & ")", s)
            Case TypeOf b Is ExistsPredicate
                Return "EXISTS (" & TQuery(DirectCast(b, ExistsPredicate).Subquery.QueryExpression, scope).Sql & ")"
        End Select
        Throw NotSupported("the condition " & b.GetType().Name)
    End Function

    ' ------------------------------------------------------------------ scalars

    Private Function CompoundAssign(kind As AssignmentKind, target As Expr, value As Expr) As Expr
        Select Case kind
            Case AssignmentKind.Equals : Return value
            Case AssignmentKind.AddEquals : Return Arith(BinaryExpressionType.Add, target, value)
            Case AssignmentKind.SubtractEquals : Return Arith(BinaryExpressionType.Subtract, target, value)
            Case AssignmentKind.MultiplyEquals : Return Arith(BinaryExpressionType.Multiply, target, value)
            Case AssignmentKind.DivideEquals : Return Arith(BinaryExpressionType.Divide, target, value)
            Case AssignmentKind.ModEquals : Return Arith(BinaryExpressionType.Modulo, target, value)
        End Select
        Throw NotSupported("the assignment " & kind.ToString())
    End Function

    Private Function Arith(op As BinaryExpressionType, a As Expr, b As Expr) As Expr
        Dim ta = a.Type, tb = b.Type
        If op = BinaryExpressionType.Add AndAlso (ta.IsStr OrElse ta.IsNull) AndAlso (tb.IsStr OrElse tb.IsNull) AndAlso Not (ta.IsNull AndAlso tb.IsNull) Then
            Return New Expr("(" & a.Sql & " || " & b.Sql & ")", StrType(ta, tb))
        End If
        If (ta.IsGuid AndAlso Not tb.IsNull) OrElse (tb.IsGuid AndAlso Not ta.IsNull) Then
            Throw New SqlServerException(402, $"The data types {ta.Name} and {tb.Name} are incompatible in the {op.ToString().ToLowerInvariant()} operator.")
        End If
        If (ta.IsDate OrElse tb.IsDate) AndAlso (op = BinaryExpressionType.Add OrElse op = BinaryExpressionType.Subtract) Then
            If ta.IsDate AndAlso tb.IsDate Then
                If op = BinaryExpressionType.Subtract Then
                    Return New Expr($"__dateadd('ms', __datediff('ms', {b.Sql}, {a.Sql}), '1900-01-01 00:00:00.000')", TType.DateTimeT)
                End If
                ' SQL Server adds two datetime values as day offsets from 1900-01-01. This stub
                ' rejects every pair of date-typed operands under +, including two datetime
                ' values.
                Throw New SqlServerException(8117, "Operand data type datetime is invalid for add operator.")
            End If
            Dim d = If(ta.IsDate, a, b), n = If(ta.IsDate, b, a)
            Dim ns = If(n.Type.IsStr, "__num(" & n.Sql & ")", n.Sql)
            If op = BinaryExpressionType.Subtract Then ns = "(-" & ns & ")"
            Return New Expr($"__dateadd('day', {ns}, {d.Sql})", d.Type)
        End If
        Dim rt = ArithType(op, ta, tb)
        If rt.IsStr Then rt = TType.Int
        Dim sa = If(ta.IsStr, CoerceTo(a, rt), a.Sql), sb = If(tb.IsStr, CoerceTo(b, rt), b.Sql)
        Dim isInt = rt.IsInt OrElse rt.IsBit
        Select Case op
            Case BinaryExpressionType.Add : Return DecRound($"({sa} + {sb})", rt)
            Case BinaryExpressionType.Subtract : Return DecRound($"({sa} - {sb})", rt)
            Case BinaryExpressionType.Multiply : Return DecRound($"({sa} * {sb})", rt)
            Case BinaryExpressionType.Divide
                If isInt Then Return New Expr($"__div({sa}, {sb})", rt)
                Return DecRound($"__div(CAST({sa} AS REAL), {sb})", rt)
            ' SQLite's % converts both operands to integers before taking the remainder, so 5.5 %
            ' 2 gives 1 here where SQL Server gives 1.5. A zero divisor gives NULL in SQLite
            ' instead of SQL Server's divide-by-zero error.
            Case BinaryExpressionType.Modulo : Return New Expr($"({sa} % {sb})", rt)
            Case BinaryExpressionType.BitwiseAnd : Return New Expr($"({sa} & {sb})", rt)
            Case BinaryExpressionType.BitwiseOr : Return New Expr($"({sa} | {sb})", rt)
            Case BinaryExpressionType.BitwiseXor : Return New Expr($"(({sa} | {sb}) - ({sa} & {sb}))", rt)
        End Select
        Throw NotSupported("the operator " & op.ToString())
    End Function

    ''' <summary>Decimal results are exact in SQL Server: round away the binary float's error
    ''' at the result's scale.</summary>
    Private Shared Function DecRound(sql As String, t As TType) As Expr
        ' Decimal results are SQLite doubles rounded to at most 15 places, so they keep only about
        ' 15 to 17 significant digits, while SQL Server decimal arithmetic is exact up to 38
        ' digits. For example, a decimal(38,20) result is rounded at its 15th decimal place here.
        If t.IsDec Then Return New Expr($"round({sql}, {Math.Min(t.Scale, 15)})", t)
        Return New Expr(sql, t)
    End Function

    Private Function CastExpr(e As Expr, t As TType, style As Integer) As Expr
        If e.IsLiteral Then
            Dim v = TryFold(Function() ConvertValue(e.Literal, t, e.Type, style, True))
            If v IsNot Nothing Then Return LitExpr(v, t)
        End If
        If e.Type.IsNull Then Return New Expr("NULL", t)
        If style < 0 AndAlso SameStorage(e.Type, t) AndAlso Not (t.IsDec AndAlso e.Type.IsDec AndAlso e.Type.Scale <> t.Scale) Then Return New Expr(e.Sql, t)
        If t.IsStr AndAlso e.Type.IsGuid AndAlso (t.MaxLength = -1 OrElse t.MaxLength >= 36) AndAlso t.Name <> "char" AndAlso t.Name <> "nchar" Then Return New Expr(e.Sql, t)
        Return New Expr($"__conv({e.Sql}, {Lit(t.ToString())}, {Lit(e.Type.ToString())}, {If(style < 0, "NULL", style.ToString())}, 1)", t)
    End Function

    Private Function StyleOf(e As ScalarExpression) As Integer
        If e Is Nothing Then Return -1
        If TypeOf e Is IntegerLiteral Then Return CInt(DirectCast(e, IntegerLiteral).Value)
        Dim x = TExpr(e, Nothing)
        If x.IsLiteral Then Return CInt(x.Literal)
        Throw NotSupported("a CONVERT style that is not a constant")
    End Function

    Private Function TExpr(e As ScalarExpression, scope As Scope) As Expr
        Select Case True
            Case TypeOf e Is ColumnReferenceExpression
                Dim c = DirectCast(e, ColumnReferenceExpression)
                If c.ColumnType = ColumnType.Wildcard Then Return New Expr("*", TType.Int)
                If c.ColumnType <> ColumnType.Regular Then Throw NotSupported(c.ColumnType.ToString())
                Return ResolveColumn(c.MultiPartIdentifier.Identifiers, scope)
            Case TypeOf e Is IntegerLiteral
                Dim v = DirectCast(e, IntegerLiteral).Value
                Dim l = Long.Parse(v, Inv)
                ' An integer constant outside the int range is typed bigint here; SQL Server types
                ' such a constant as numeric with scale 0. For example, 3000000000 is bigint here
                ' but numeric(10,0) in SQL Server.
                Return LitExpr(l, If(l > Integer.MaxValue OrElse l < Integer.MinValue, TType.BigInt, TType.Int))
            Case TypeOf e Is NumericLiteral
                Dim v = DirectCast(e, NumericLiteral).Value
                Dim digits = v.Replace(".", "").TrimStart("0"c).Length
                Dim sc = If(v.Contains("."), v.Length - v.IndexOf("."c) - 1, 0)
                ' The value is held as a double, so a decimal constant with more significant
                ' digits than a double carries loses the extra digits, and 0.1 becomes the nearest
                ' binary fraction. SQL Server keeps decimal constants exact.
                Return LitExpr(Double.Parse(v, Inv), New TType("decimal", Math.Max(Math.Max(digits, sc), 1), sc))
            Case TypeOf e Is RealLiteral
                Return LitExpr(Double.Parse(DirectCast(e, RealLiteral).Value, Inv), TType.Float)
            Case TypeOf e Is MoneyLiteral
                ' The money constant is kept as a double with all its written decimals. SQL Server
                ' holds money to four decimal places, so $1.23456 is 1.2346 there but stays
                ' 1.23456 here.
                Return LitExpr(Double.Parse(DirectCast(e, MoneyLiteral).Value.TrimStart("$"c), Inv), New TType("money"))
            Case TypeOf e Is StringLiteral
                Dim s = DirectCast(e, StringLiteral)
                Return LitExpr(s.Value, New TType(If(s.IsNational, "nvarchar", "varchar"), 0, 0, Math.Max(1, s.Value.Length)))
            Case TypeOf e Is NullLiteral
                Return New Expr("NULL", TType.NullT) With {.IsLiteral = True, .Literal = Nothing}
            Case TypeOf e Is BinaryLiteral
                Dim hex = DirectCast(e, BinaryLiteral).Value.Substring(2)
                If hex.Length Mod 2 = 1 Then hex = "0" & hex
                Return LitExpr(Convert.FromHexString(hex), New TType("varbinary", 0, 0, hex.Length \ 2))
            Case TypeOf e Is DefaultLiteral
                Throw NotSupported("DEFAULT here")
            Case TypeOf e Is VariableReference
                Dim name = DirectCast(e, VariableReference).Name
                Dim v = FindVar(name)
                If v Is Nothing Then Throw New SqlServerException(137, $"Must declare the scalar variable ""{name}"".")
                If v.TableName IsNot Nothing Then Throw New SqlServerException(137, $"Must declare the scalar variable ""{name}"".")
                If assignMode Then Return New Expr("__getvar(" & Lit(v.Name) & ")", v.Type)
                Return New Expr(AddParam(v.Value), v.Type)
            Case TypeOf e Is GlobalVariableExpression
                Return GlobalVar(DirectCast(e, GlobalVariableExpression).Name)
            Case TypeOf e Is ParenthesisExpression
                Dim inner = TExpr(DirectCast(e, ParenthesisExpression).Expression, scope)
                Return New Expr("(" & inner.Sql & ")", inner.Type) With {.IsLiteral = inner.IsLiteral, .Literal = inner.Literal}
            Case TypeOf e Is UnaryExpression
                Dim u = DirectCast(e, UnaryExpression)
                Dim x = TExpr(u.Expression, scope)
                Select Case u.UnaryExpressionType
                    Case UnaryExpressionType.Positive : Return x
                    Case UnaryExpressionType.Negative
                        If x.IsLiteral AndAlso (TypeOf x.Literal Is Long OrElse TypeOf x.Literal Is Double) Then
                            Return LitExpr(If(TypeOf x.Literal Is Long, CObj(-CLng(x.Literal)), CObj(-CDbl(x.Literal))), x.Type)
                        End If
                        Return New Expr("(-" & CoerceTo(x, TType.Float) & ")", If(x.Type.IsStr, TType.Float, x.Type))
                    ' ~ becomes SQLite's two's-complement NOT and keeps the operand's type, so ~
                    ' applied to a bit 1 yields -2 typed as bit. SQL Server flips a bit value to
                    ' 0.
                    Case Else : Return New Expr("(~" & x.Sql & ")", x.Type)
                End Select
            Case TypeOf e Is BinaryExpression
                Dim b = DirectCast(e, BinaryExpression)
                Return Arith(b.BinaryExpressionType, TExpr(b.FirstExpression, scope), TExpr(b.SecondExpression, scope))
            Case TypeOf e Is CastCall
                Dim c = DirectCast(e, CastCall)
                Return CastExpr(TExpr(c.Parameter, scope), TypeFromRef(c.DataType, 30), -1)
            Case TypeOf e Is ConvertCall
                Dim c = DirectCast(e, ConvertCall)
                Return CastExpr(TExpr(c.Parameter, scope), TypeFromRef(c.DataType, 30), StyleOf(c.Style))
            Case TypeOf e Is TryCastCall
                Throw NotSupported("TRY_CAST")
            Case TypeOf e Is SearchedCaseExpression
                Dim c = DirectCast(e, SearchedCaseExpression)
                Dim conds = c.WhenClauses.Select(Function(w) TBool(w.WhenExpression, scope)).ToList()
                Dim thens = c.WhenClauses.Select(Function(w) TExpr(w.ThenExpression, scope)).ToList()
                Dim els = If(c.ElseExpression IsNot Nothing, TExpr(c.ElseExpression, scope), Nothing)
                Return CaseSql(conds, thens, els)
            Case TypeOf e Is SimpleCaseExpression
                Dim c = DirectCast(e, SimpleCaseExpression)
                Dim inp = TExpr(c.InputExpression, scope)
                Dim conds = c.WhenClauses.Select(Function(w) CompareSql(inp, TExpr(w.WhenExpression, scope), "=")).ToList()
                Dim thens = c.WhenClauses.Select(Function(w) TExpr(w.ThenExpression, scope)).ToList()
                Dim els = If(c.ElseExpression IsNot Nothing, TExpr(c.ElseExpression, scope), Nothing)
                Return CaseSql(conds, thens, els)
            Case TypeOf e Is CoalesceExpression
                Dim xs = DirectCast(e, CoalesceExpression).Expressions.Select(Function(x) TExpr(x, scope)).ToList()
                Dim t As TType = TType.NullT
                For Each x In xs : t = HigherType(t, x.Type) : Next
                Return New Expr("COALESCE(" & String.Join(", ", xs.Select(Function(x) CoerceTo(x, t))) & ")", t)
            Case TypeOf e Is NullIfExpression
                Dim n = DirectCast(e, NullIfExpression)
                Dim a = TExpr(n.FirstExpression, scope), b = TExpr(n.SecondExpression, scope)
                Return New Expr($"(CASE WHEN {CompareSql(a, b, "=")} THEN NULL ELSE {a.Sql} END)", a.Type)
            Case TypeOf e Is ScalarSubquery
                Dim sq = TQuery(DirectCast(e, ScalarSubquery).QueryExpression, scope)
                If sq.Cols.Count <> 1 Then Throw New SqlServerException(116, "Only one expression can be specified in the select list when the subquery is not introduced with EXISTS.")
                Return New Expr("(" & sq.Sql & ")", sq.Cols(0).Type)
            Case TypeOf e Is LeftFunctionCall
                Dim f = DirectCast(e, LeftFunctionCall)
                Dim a = TExpr(f.Parameters(0), scope)
                Return New Expr("__left(" & a.Sql & ", " & TExpr(f.Parameters(1), scope).Sql & ")", StrResult(a.Type))
            Case TypeOf e Is RightFunctionCall
                Dim f = DirectCast(e, RightFunctionCall)
                Dim a = TExpr(f.Parameters(0), scope)
                Return New Expr("__right(" & a.Sql & ", " & TExpr(f.Parameters(1), scope).Sql & ")", StrResult(a.Type))
            Case TypeOf e Is FunctionCall
                Return TFunc(DirectCast(e, FunctionCall), scope)
        End Select
        Throw NotSupported("the expression " & e.GetType().Name)
    End Function

    Private Shared Function StrResult(t As TType) As TType
        If t.IsStr Then Return If(t.Name = "char", New TType("varchar", 0, 0, t.MaxLength), If(t.Name = "nchar", New TType("nvarchar", 0, 0, t.MaxLength), If(t.Name = "text", TType.VarChar(-1), If(t.Name = "ntext", TType.NVarChar(-1), t))))
        Return TType.VarChar(8000)
    End Function

    Private Function CaseSql(conds As List(Of String), thens As List(Of Expr), els As Expr) As Expr
        Dim t As TType = TType.NullT
        For Each x In thens : t = HigherType(t, x.Type) : Next
        If els IsNot Nothing Then t = HigherType(t, els.Type)
        Dim sb As New StringBuilder("(CASE")
        For i = 0 To conds.Count - 1
            sb.Append(" WHEN ").Append(conds(i)).Append(" THEN ").Append(BranchConv(thens(i), t))
        Next
        If els IsNot Nothing Then sb.Append(" ELSE ").Append(BranchConv(els, t))
        sb.Append(" END)")
        Return New Expr(sb.ToString(), t)
    End Function

    Private Function BranchConv(x As Expr, t As TType) As String
        If x.Type.IsNull OrElse t.IsNull Then Return x.Sql
        If t.IsStr OrElse x.Type.Name = t.Name Then Return x.Sql
        If t.IsNum AndAlso x.Type.IsNum Then Return x.Sql
        Return AssignConv(x, t)
    End Function

    Private Function GlobalVar(name As String) As Expr
        Select Case name.ToUpperInvariant()
            ' Only @@TRANCOUNT is known here, and its value is fixed when the statement is
            ' translated. Other global variables such as @@ROWCOUNT and @@IDENTITY raise the
            ' not-supported error, while SQL Server provides them.
            Case "@@TRANCOUNT" : Return LitExpr(CLng(tranCount), TType.Int)
        End Select
        Throw NotSupported(name)
    End Function

    Private Shared Function AggType(name As String, t As TType) As TType
        Select Case name
            Case "COUNT" : Return TType.Int
            Case "SUM"
                If t.IsInt AndAlso t.Name <> "bigint" Then Return TType.Int
                If t.Name = "bigint" Then Return TType.BigInt
                If t.Name = "money" OrElse t.Name = "smallmoney" Then Return New TType("money")
                If t.IsDec Then Return New TType("decimal", 38, t.Scale)
                Return TType.Float
            Case "AVG"
                If t.IsInt Then Return If(t.Name = "bigint", TType.BigInt, TType.Int)
                If t.Name = "money" OrElse t.Name = "smallmoney" Then Return New TType("money")
                If t.IsDec Then Return New TType("decimal", 38, Math.Max(6, t.Scale))
                Return TType.Float
        End Select
        Return t
    End Function

    Private Function DatePartName(e As ScalarExpression) As String
        If TypeOf e Is ColumnReferenceExpression Then Return DirectCast(e, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value
        If TypeOf e Is Literal Then Return DirectCast(e, Literal).Value
        Throw NotSupported("this date part (" & e.GetType().Name & ")")
    End Function

    Private Function TFunc(f As FunctionCall, scope As Scope) As Expr
        Dim name = f.FunctionName.Value.ToUpperInvariant()
        If f.CallTarget IsNot Nothing Then Throw NotSupported("user-defined functions")
        Dim ps = f.Parameters
        Dim A = Function(i As Integer) TExpr(ps(i), scope)
        Dim args = Function() String.Join(", ", ps.Select(Function(p) TExpr(p, scope).Sql))
        Select Case name
            Case "COUNT", "SUM", "AVG", "MIN", "MAX"
                Dim distinct = f.UniqueRowFilter = UniqueRowFilter.Distinct
                Dim x = A(0)
                Dim inner As String = If(x.Sql = "*", "*", If(x.Type.IsStr AndAlso (name = "SUM" OrElse name = "AVG"), "__num(" & x.Sql & ")", x.Sql))
                If f.OverClause IsNot Nothing Then Throw NotSupported("OVER")
                Dim sql = name.ToLowerInvariant() & "(" & If(distinct, "DISTINCT ", "") & inner & ")"
                Dim t = AggType(name, x.Type)
                If name = "AVG" AndAlso (t.IsInt) Then sql = "CAST(" & sql & " AS INTEGER)"
                If (name = "SUM" OrElse name = "AVG") AndAlso t.IsDec Then sql = "round(" & sql & ", " & Math.Min(t.Scale, 15) & ")"
                If name = "SUM" AndAlso x.Type.IsBit Then Throw New SqlServerException(8117, "Operand data type bit is invalid for sum operator.")
                If (name = "MIN" OrElse name = "MAX") AndAlso x.Type.IsStr AndAlso x.ColName Is Nothing Then sql = name.ToLowerInvariant() & "(" & If(distinct, "DISTINCT ", "") & inner & " COLLATE TSQL)"
                Return New Expr(sql, t)
            Case "ISNULL"
                Dim a0 = A(0), a1 = A(1)
                Dim t = If(a0.Type.IsNull, a1.Type, a0.Type)
                Dim second = If(a0.Type.IsNull, a1.Sql, AssignConvLoose(a1, t))
                Return New Expr("COALESCE(" & a0.Sql & ", " & second & ")", t)
            Case "NEWID" : Return New Expr("__newid()", TType.Guid)
            Case "GETDATE" : Return New Expr("__getdate()", TType.DateTimeT)
            ' LEN is always typed int here; SQL Server returns bigint for varchar(max),
            ' nvarchar(max) and varbinary(max) arguments.
            Case "LEN" : Return New Expr("__len(" & A(0).Sql & ")", TType.Int)
            Case "SUBSTRING"
                Dim a0 = A(0)
                Return New Expr($"__substring({a0.Sql}, {A(1).Sql}, {A(2).Sql})", StrResult(a0.Type))
            Case "CHARINDEX" : Return New Expr("__charindex(" & args() & ")", TType.Int)
            Case "UPPER", "LOWER", "LTRIM", "RTRIM"
                Dim a0 = A(0)
                Return New Expr("__" & name.ToLowerInvariant() & "(" & a0.Sql & ")", StrResult(a0.Type))
            Case "REPLACE"
                Dim a0 = A(0)
                Return New Expr("__replace(" & args() & ")", If(a0.Type.IsStr, StrResult(a0.Type), TType.VarChar(8000)))
            Case "REPLICATE"
                Dim a0 = A(0)
                Return New Expr("__replicate(" & args() & ")", If(a0.Type.IsUnicode, TType.NVarChar(4000), TType.VarChar(8000)))
            Case "SPACE" : Return New Expr("__replicate(' ', " & A(0).Sql & ")", TType.VarChar(8000))
            Case "STR" : Return New Expr("__str(" & args() & ")", New TType("varchar", 0, 0, 10))
            Case "ROUND"
                Dim a0 = A(0)
                Dim t = If(a0.Type.IsStr, TType.Float, If(a0.Type.IsInt OrElse a0.Type.IsBit, a0.Type, a0.Type))
                Return New Expr("__round(" & args() & ")", t)
            Case "FLOOR", "CEILING", "ABS"
                Dim a0 = A(0)
                Dim t = If(a0.Type.IsStr, TType.Float, a0.Type)
                If (name = "FLOOR" OrElse name = "CEILING") AndAlso t.IsDec Then t = New TType(t.Name, t.Precision, 0)
                Return New Expr("__" & name.ToLowerInvariant() & "(" & a0.Sql & ")", t)
            Case "SQRT" : Return New Expr("__sqrt(" & A(0).Sql & ")", TType.Float)
            Case "DATEADD"
                Dim d = A(2)
                Return New Expr($"__dateadd({Lit(DatePartName(ps(0)))}, {CoerceTo(A(1), TType.Int)}, {d.Sql})", If(d.Type.IsDate, d.Type, TType.DateTimeT))
            Case "DATEDIFF" : Return New Expr($"__datediff({Lit(DatePartName(ps(0)))}, {A(1).Sql}, {A(2).Sql})", TType.Int)
            Case "DATEPART" : Return New Expr($"__datepart({Lit(DatePartName(ps(0)))}, {A(1).Sql})", TType.Int)
            Case "YEAR", "MONTH", "DAY" : Return New Expr($"__datepart({Lit(name.ToLowerInvariant())}, {A(0).Sql})", TType.Int)
            Case "OBJECT_ID"
                Dim a0 = A(0)
                ' Any second argument, which in SQL Server filters by object type, is never read
                ' here. Only the last dotted part of the name is matched, so 'dbo.T' and 'other.T'
                ' give the same id, whereas SQL Server resolves the schema part.
                Dim nm = If(a0.IsLiteral, Lit(ObjName(CStr(a0.Literal))), "__objname(" & a0.Sql & ")")
                Return New Expr($"(SELECT ""__o"".id FROM {SysObjectsSql()} AS ""__o"" WHERE ""__o"".name = {nm} COLLATE TSQL)", TType.Int)
            Case "OBJECTPROPERTY"
                Dim a0 = A(0), a1 = A(1)
                If Not a1.IsLiteral Then Throw NotSupported("OBJECTPROPERTY with a non-constant property")
                Dim prop = CStr(a1.Literal).ToLowerInvariant()
                Dim cond As String
                Select Case prop
                    Case "isusertable" : cond = """__o"".xtype = 'U'"
                    Case "execistriggerdisabled"
                        ' the stand-in has no triggers: no object is one
                        Return New Expr("NULL", TType.Int)
                    Case Else : Throw NotSupported("OBJECTPROPERTY " & prop)
                End Select
                Return New Expr($"(SELECT CASE WHEN {cond} THEN 1 ELSE 0 END FROM {SysObjectsSql()} AS ""__o"" WHERE ""__o"".id = {a0.Sql})", TType.Int)
        End Select
        Throw NotSupported("the function " & name)
    End Function

    ''' <summary>ISNULL's second argument as the first argument's type.</summary>
    Private Function AssignConvLoose(e As Expr, t As TType) As String
        If e.Type.IsNull Then Return e.Sql
        If t.IsStr Then
            ' the replacement takes the first argument's type: char(n) padded, varchar(n) cut
            If e.Type.IsStr AndAlso t.Name <> "char" AndAlso t.Name <> "nchar" AndAlso (t.MaxLength = -1 OrElse (e.Type.MaxLength > 0 AndAlso e.Type.MaxLength <= t.MaxLength)) Then Return e.Sql
            Return CastExpr(e, t, -1).Sql
        End If
        If t.IsNum AndAlso e.Type.IsNum Then Return e.Sql
        Return AssignConv(e, t)
    End Function

    Public Shared Function ObjName(s As String) As String
        Dim parts = s.Split("."c)
        Return parts.Last().Trim().Trim("["c, "]"c, """"c)
    End Function
End Class
