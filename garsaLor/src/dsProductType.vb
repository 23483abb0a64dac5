Imports System.Data.SqlClient

''' <summary>
''' Data access for the ProductType table: three existence checks, an insert, an update, a delete
''' and a listing query. Each method opens its own connection through DataBaseAccessSystem and
''' closes it before returning. Failures are reported by throwing an ApplicationException whose
''' message adds the class name and the name of the failing method.
''' </summary>
Public Class dsProductType
    Public Function IsCodeUnique(ByVal StrCode As String) As Boolean
        Dim oExp As Exception
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim dba As New DataBaseAccessSystem
        Dim Conn As SqlConnection = dba.dbConnection()
        ' oExp holds any caught exception so that the connection can be closed before the
        ' exception is thrown again at the end of the method.
        oExp = Nothing

        Try
            IsCodeUnique = False
            With cmd
                .CommandType = CommandType.Text
                .CommandText = "select * from ProductType where Upper(Code) = @Code"
                ' Code is compared without regard to case or surrounding spaces. The column is
                ' upper-cased in SQL, and the argument is trimmed and upper-cased here, so " ab1 "
                ' matches a stored "AB1" or "ab1".
                .Parameters.AddWithValue("@Code", UCase(Trim(StrCode)))
                .Connection = Conn
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "ProductType")
            End If
            ' True means at least one ProductType row already uses this code. With no rows, the
            ' False set at the start is returned.
            If ds.Tables(0).Rows.Count > 0 Then
                IsCodeUnique = True
            End If

            cmd = Nothing
            da = Nothing
            ds = Nothing

        Catch Ex As Exception
            IsCodeUnique = True
            cmd = Nothing
            da = Nothing
            ds = Nothing
            oExp = Ex
        End Try
        ' This runs after both the success path and the failure path, so the connection is closed
        ' before any exception is thrown again.
        If Conn.State = ConnectionState.Open Then Conn.Close()
        Conn = Nothing
        dba = Nothing
        ' The new message is the original message, a line break, then "dsProductType:" followed by
        ' the name of the method where the exception arose.
        If Not oExp Is Nothing Then Throw New ApplicationException(oExp.Message & vbCrLf & TypeName(Me) & ":" & _
            oExp.TargetSite.Name)
        oExp = Nothing
    End Function
    Public Function IsNameUnique(ByVal StrName As String) As Boolean
        Dim oExp As Exception
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim dba As New DataBaseAccessSystem
        Dim Conn As SqlConnection = dba.dbConnection()
        oExp = Nothing

        Try
            IsNameUnique = False
            With cmd
                .CommandType = CommandType.Text
                ' Only the argument is trimmed and upper-cased here; the Name column is compared
                ' as stored. Whether " Widget " matches a stored "Widget" therefore depends on the
                ' column's collation.
                .CommandText = "select Name from ProductType where Name = @Name"
                .Parameters.AddWithValue("@Name", UCase(Trim(StrName)))
                .Connection = Conn
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "ProductType")
            End If
            ' True means a row with that name already exists.
            If ds.Tables(0).Rows.Count > 0 Then
                IsNameUnique = True
            End If

            cmd = Nothing
            da = Nothing
            ds = Nothing

        Catch Ex As Exception
            IsNameUnique = True
            cmd = Nothing
            da = Nothing
            ds = Nothing
            oExp = Ex
        End Try
        If Conn.State = ConnectionState.Open Then Conn.Close()
        Conn = Nothing
        dba = Nothing
        If Not oExp Is Nothing Then Throw New ApplicationException(oExp.Message & vbCrLf & TypeName(Me) & ":" & _
            oExp.TargetSite.Name)
        oExp = Nothing
    End Function

    Public Function InsertData(ByVal StrTxtCode As String, ByVal StrName As String, ByVal strdef As String, ByVal strPrefix As String, ByVal StrChkIsSystem As String, ByVal StrStartDate As Date) As String
        Dim oExp As Exception


        Dim cmd As New SqlCommand
        Dim dba As New DataBaseAccessSystem
        Dim Conn As SqlConnection = dba.dbConnection()
        ' The transaction is begun on the connection returned by dbConnection, so that connection
        ' must already be open. ID generation, the insert and the commit all share it.
        Dim Trans As SqlTransaction = Conn.BeginTransaction(IsolationLevel.ReadCommitted)
        oExp = Nothing

        Try

            InsertData = ""


            Dim oCI As New dsMiscelleanous
            ' GetNewID is given the same connection and transaction, so its work takes part in
            ' this transaction.
            Dim strID As String = oCI.GetNewID(Conn, Trans)
            ' The values below follow this column order. EndDate is always NULL and IsSystem is
            ' always 0 for new rows.
            Dim sqlStr As String = "INSERT INTO [ProductType]([ProductTypeID], [Code], [Name],[StartDate], [EndDate], [IsSystem],[ProductTypeDefination],[Prefix]) VALUES("

            ' The generated ID is placed in the SQL text inside single quotes rather than passed
            ' as a parameter.
            sqlStr = sqlStr & "  '" & strID & "'"

            sqlStr = sqlStr & ",  @Code"
            sqlStr = sqlStr & ",  @Name"

            sqlStr = sqlStr & ",  @StartDate"
            sqlStr = sqlStr & ",  Null, 0"
            sqlStr = sqlStr & ", @Def"
            sqlStr = sqlStr & ", @Prefix"

            sqlStr = sqlStr & ")"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = sqlStr
                ' A blank or all-space code or name is stored as NULL instead of an empty string.
                ' Non-blank values are stored trimmed.
                .Parameters.AddWithValue("@Code", IIf(Trim(StrTxtCode) <> "", Trim(StrTxtCode), DBNull.Value))
                .Parameters.AddWithValue("@Name", IIf(Trim(StrName) <> "", Trim(StrName), DBNull.Value))
                ' A Nothing definition becomes an empty string, so this column never receives NULL
                ' from this method.
                .Parameters.AddWithValue("@Def", If(strdef, ""))
                .Parameters.AddWithValue("@Prefix", Trim(strPrefix))
                ' .Date drops the time of day, so a start value at 14:30 is stored as midnight of
                ' the same day.
                .Parameters.AddWithValue("@StartDate", StrStartDate.Date)
                .Connection = Conn
                .Transaction = Trans
                .ExecuteNonQuery()
            End With

            ' On success the method returns an empty string.
            Trans.Commit()
            InsertData = ""
            oCI = Nothing
            Trans = Nothing
        Catch Ex As Exception
            ' Rollback undoes the insert and anything GetNewID did inside the transaction. The
            ' exception is then thrown again after the connection closes.
            Trans.Rollback()
            InsertData = Ex.Message
            Trans = Nothing
            oExp = Ex
        End Try
        If Conn.State = ConnectionState.Open Then Conn.Close()
        Conn = Nothing
        dba = Nothing
        If Not oExp Is Nothing Then Throw New ApplicationException(oExp.Message & vbCrLf & TypeName(Me) & ":" & _
            oExp.TargetSite.Name)
        oExp = Nothing
    End Function

    Public Function UpdateData(ByVal StrTxtCodeId As String, ByVal StrTxtCode As String, ByVal StrName As String, ByVal StrDef As String, ByVal StrChkIsSystem As String, ByVal StrStartDate As Date) As String
        Dim oExp As Exception
        Dim cmd As New SqlCommand
        Dim dba As New DataBaseAccessSystem
        Dim Conn As SqlConnection = dba.dbConnection()
        Dim Trans As SqlTransaction = Conn.BeginTransaction(IsolationLevel.ReadCommitted)
        oExp = Nothing

        Try
            UpdateData = ""

            ' Only Code, Name, the definition and StartDate change; Prefix, IsSystem and EndDate
            ' keep their stored values.
            Dim sqlStr As String = "UPDATE [ProductType] SET "
            sqlStr = sqlStr & "  [Code] = @Code"
            sqlStr = sqlStr & ", [Name] = @Name"
            sqlStr = sqlStr & ", [ProductTypeDefination] = @Def"
            sqlStr = sqlStr & ", [StartDate] = @StartDate"
            sqlStr = sqlStr & " "
            sqlStr = sqlStr & "WHERE [ProductTypeID] = @ProductTypeID"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = sqlStr
                .Parameters.AddWithValue("@Code", IIf(Trim(StrTxtCode) <> "", Trim(StrTxtCode), DBNull.Value))
                .Parameters.AddWithValue("@Name", IIf(Trim(StrName) <> "", Trim(StrName), DBNull.Value))
                .Parameters.AddWithValue("@Def", If(StrDef, ""))
                .Parameters.AddWithValue("@StartDate", StrStartDate.Date)
                ' The ID is trimmed before matching. If no row matches, zero rows are updated, and
                ' the method still commits and returns an empty string.
                .Parameters.AddWithValue("@ProductTypeID", Trim(StrTxtCodeId))
                .Connection = Conn
                .Transaction = Trans
                .ExecuteNonQuery()
            End With
            Trans.Commit()
            UpdateData = ""
            Trans = Nothing
        Catch Ex As Exception
            Trans.Rollback()
            UpdateData = Ex.Message
            Trans = Nothing
            oExp = Ex
        End Try
        If Conn.State = ConnectionState.Open Then Conn.Close()
        Conn = Nothing
        dba = Nothing
        If Not oExp Is Nothing Then Throw New ApplicationException(oExp.Message & vbCrLf & TypeName(Me) & ":" & _
            oExp.TargetSite.Name)
        oExp = Nothing
    End Function

    Public Function DeleteData(ByVal StrTxtCodeId As String) As String
        Dim oExp As Exception
        Dim cmd As New SqlCommand
        Dim dba As New DataBaseAccessSystem
        Dim Conn As SqlConnection = dba.dbConnection()
        Dim Trans As SqlTransaction = Conn.BeginTransaction(IsolationLevel.ReadCommitted)
        oExp = Nothing

        Try

            Dim sqlStr As String = "DELETE FROM [ProductType] "
            sqlStr = sqlStr & "WHERE [ProductTypeID] = @ProductTypeID"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = sqlStr
                ' Only the row whose ProductTypeID equals the trimmed argument is deleted. An
                ' unknown ID deletes nothing and raises no error.
                .Parameters.AddWithValue("@ProductTypeID", Trim(StrTxtCodeId))
                .Connection = Conn
                .Transaction = Trans
                .ExecuteNonQuery()
            End With
            Trans.Commit()
            DeleteData = ""
            Trans = Nothing
        Catch Ex As Exception
            Trans.Rollback()
            DeleteData = Ex.Message
            Trans = Nothing
            oExp = Ex
        End Try
        If Conn.State = ConnectionState.Open Then Conn.Close()
        Conn = Nothing
        dba = Nothing
        If Not oExp Is Nothing Then Throw New ApplicationException(oExp.Message & vbCrLf & TypeName(Me) & ":" & _
            oExp.TargetSite.Name)
        oExp = Nothing
    End Function

    Public Function OpenProductType(ByVal strCompanyID As String, ByVal strFilter As String) As DataSet
        Dim oExp As Exception
        Dim ds As New DataSet
        Dim dba As New DataBaseAccessSystem
        Dim Conn As SqlConnection

        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Conn = dba.dbConnection()
        oExp = Nothing

        Try
            ' ProductTypeId is cast to VARCHAR(50), so the returned table exposes it as a string
            ' column.
            Dim strStr As String = "SELECT CAST(ProductTypeId AS VARCHAR(50)) AS ProductTypeId  , Code , Name ,ISSYSTEM,ProductTypeDefination,Prefix  FROM [ProductType] "
            ' strFilter is inserted as-is after WHERE and must be a complete SQL condition, for
            ' example "Code = 'A1'". An empty or all-space filter returns every row. In both cases
            ' rows are sorted by Code.
            If Trim(strFilter) <> "" Then
                strStr = strStr & " Where " & strFilter & " Order By Code "
            Else
                strStr = strStr & " Order By Code "
            End If

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strStr
                .Connection = Conn
            End With
            ' The adapter fills a table named ProductType only when a connection was obtained.
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "ProductType")
            End If
            ' The filled DataSet is returned. Setting the local variable to Nothing on the next
            ' line does not affect the object the caller receives.
            OpenProductType = ds
            ds = Nothing
            cmd = Nothing
            da = Nothing
        Catch Ex As Exception
            ds = Nothing
            cmd = Nothing
            da = Nothing
            oExp = Ex
        End Try
        If Conn.State = ConnectionState.Open Then Conn.Close()
        Conn = Nothing
        dba = Nothing
        If Not oExp Is Nothing Then Throw New ApplicationException(oExp.Message & vbCrLf & TypeName(Me) & ":" & _
            oExp.TargetSite.Name)
        oExp = Nothing
    End Function

    Public Function IsPrefixUnique(ByVal StrPrefix As String) As Boolean
        'Adding on 08012010
        Dim oExp As Exception
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim ds As New DataSet
        Dim dba As New DataBaseAccessSystem
        Dim Conn As SqlConnection = dba.dbConnection()
        oExp = Nothing

        Try
            IsPrefixUnique = False
            With cmd
                .CommandType = CommandType.Text
                ' This uses the same case-insensitive comparison as the code check, applied to
                ' Prefix. True means the prefix is already in use by some row.
                .CommandText = "select * from ProductType where Upper(Prefix) = @Prefix"
                .Parameters.AddWithValue("@Prefix", UCase(Trim(StrPrefix)))
                .Connection = Conn
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "ProductType")
            End If
            If ds.Tables(0).Rows.Count > 0 Then
                IsPrefixUnique = True
            End If

            cmd = Nothing
            da = Nothing
            ds = Nothing

        Catch Ex As Exception
            ' The result is set to True here, but the exception is thrown again below, so the
            ' caller receives the exception rather than this value.
            IsPrefixUnique = True
            cmd = Nothing
            da = Nothing
            ds = Nothing
            oExp = Ex
        End Try
        If Conn.State = ConnectionState.Open Then Conn.Close()
        Conn = Nothing
        dba = Nothing
        If Not oExp Is Nothing Then Throw New ApplicationException(oExp.Message & vbCrLf & TypeName(Me) & ":" & _
            oExp.TargetSite.Name)
        oExp = Nothing
    End Function

End Class
