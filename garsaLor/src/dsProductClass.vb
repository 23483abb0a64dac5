Imports System.Data.SqlClient

Public Class dsProductClass


#Region "Is Unique"
    ''' <summary>
    ''' Reports whether a ProductClass row already carries this code. The result is True when at
    ''' least one row matches and False when none does. The column is upper-cased in SQL, and the
    ''' input is upper-cased with UCase after Trim, so the comparison ignores case and surrounding
    ''' spaces.
    ''' </summary>
    Public Function IsCodeUnique(ByVal StrCode As String) As Boolean
        Dim ObjCommand As New SqlCommand
        Dim ObjAdp As New SqlDataAdapter
        Dim ObjDS As New DataSet
        Dim ObjDAS As New DataBaseAccessSystem
        Dim ObjCon As SqlClient.SqlConnection
        Dim objError As Exception = Nothing

        ' Each method gets its own connection from DataBaseAccessSystem. It closes that connection
        ' itself after the Try, whether or not the query failed.
        ObjCon = ObjDAS.dbConnection
        Try
            IsCodeUnique = False
            With ObjCommand
                .CommandType = CommandType.Text
                ' Single quotes are doubled before the value is placed inside the quoted literal,
                ' so SQL Server reads a quote in the code as an ordinary character. For example,
                ' input " ab'c " becomes the literal 'AB''C', which matches a stored Ab'c.
                .CommandText = "select * from ProductClass where Upper(Code) ='" & UCase(Trim(Replace(StrCode, "'", "''"))) & "'"
                .Connection = ObjCon
            End With

            If Not IsNothing(ObjCommand.Connection) Then
                ObjAdp.SelectCommand = ObjCommand
                ' The result table is named ProductType, and Tables(0) below refers to it. If Fill
                ' is skipped, the DataSet has no table, so the indexing raises an error that the
                ' Catch turns into an ApplicationException.
                ObjAdp.Fill(ObjDS, "ProductType")
            End If

            If ObjDS.Tables(0).Rows.Count > 0 Then
                IsCodeUnique = True
            End If

            ObjCommand = Nothing
            ObjAdp = Nothing
            ObjDS = Nothing

        Catch e As Exception
            IsCodeUnique = True
            objError = e
        End Try

        If ObjCon.State = ConnectionState.Open Then
            ObjCon.Close()
        End If
        ObjCon = Nothing
        ObjDAS = Nothing

        ' Any failure is rethrown as an ApplicationException whose message adds the class name and
        ' the name of the method where the original exception arose. Callers must therefore catch
        ' it rather than rely on the return value.
        If Not (objError Is Nothing) Then
            Throw New ApplicationException(objError.Message + vbNewLine + TypeName(Me) + ":" + objError.TargetSite.Name)
        End If
        objError = Nothing

    End Function

    ''' <summary>
    ''' Performs the same check as IsCodeUnique against the Name column, returning True when a
    ''' matching row exists. Here only the input is upper-cased, not the column, so whether abc
    ''' matches a stored Abc depends on the column's collation in SQL Server.
    ''' </summary>
    Public Function IsNameUnique(ByVal StrCode As String) As Boolean
        Dim ObjCommand As New SqlCommand
        Dim ObjAdp As New SqlDataAdapter
        Dim ObjDS As New DataSet
        Dim ObjDAS As New DataBaseAccessSystem
        Dim ObjCon As SqlClient.SqlConnection
        Dim objError As Exception = Nothing

        ObjCon = ObjDAS.dbConnection
        Try
            IsNameUnique = False
            With ObjCommand
                .CommandType = CommandType.Text
                .CommandText = "select * from ProductClass where Name ='" & UCase(Trim(Replace(StrCode, "'", "''"))) & "'"
                .Connection = ObjCon
            End With

            If Not IsNothing(ObjCommand.Connection) Then
                ObjAdp.SelectCommand = ObjCommand
                ObjAdp.Fill(ObjDS, "ProductType")
            End If

            If ObjDS.Tables(0).Rows.Count > 0 Then
                IsNameUnique = True
            End If

            ObjCommand = Nothing
            ObjAdp = Nothing
            ObjDS = Nothing

        Catch e As Exception
            IsNameUnique = True
            objError = e
        End Try

        If ObjCon.State = ConnectionState.Open Then
            ObjCon.Close()
        End If
        ObjCon = Nothing
        ObjDAS = Nothing

        If Not (objError Is Nothing) Then
            Throw New ApplicationException(objError.Message + vbNewLine + TypeName(Me) + ":" + objError.TargetSite.Name)
        End If
        objError = Nothing

    End Function
#End Region

#Region "Insert Data"
    ''' <summary>
    ''' Adds one ProductClass row under a fresh ID and returns an empty string on success. A blank
    ''' or all-space code or name is stored as SQL Null, and EndDate is always Null. The group and
    ''' Lob IDs are inserted as given, with quotes doubled but without trimming.
    ''' </summary>
    Public Function InsertData(ByVal StrTxtCode As String, ByVal StrName As String, ByVal StrStartDate As Date, ByVal StrProductGroupId As String, ByVal StrLobId As String) As String
        Dim ObjCommand As New SqlCommand
        Dim ObjDAS As New DataBaseAccessSystem
        Dim ObjCon As SqlClient.SqlConnection
        ObjCon = ObjDAS.dbConnection
        ' BeginTransaction needs a connection that is already open, so this relies on dbConnection
        ' returning one. The call sits outside the Try, so a failure here propagates without the
        ' rollback, the close or the ApplicationException wrapping below.
        Dim ObjTrans As SqlTransaction = ObjCon.BeginTransaction(Isolationlevel.ReadCommitted)
        Dim objError As Exception = Nothing

        Try
            InsertData = ""
            Dim StrTempSql As String
            Dim ObjMiscellaneous As New dsMiscelleanous
            ' The new key is produced on the same connection and inside the same transaction as
            ' the insert. Any database work done under that transaction is therefore rolled back
            ' together with a failed insert.
            Dim NewID As String = ObjMiscellaneous.GetNewID(ObjCon, ObjTrans)

            StrTempSql = "INSERT INTO [ProductClass]"
            StrTempSql = StrTempSql & "([ProductClassID], [Code], [Name], [StartDate], [EndDate], [ProductGroupID], [LobID]) VALUES("
            StrTempSql = StrTempSql & "  '" + NewID + "'"
            ' IIf evaluates both branches, but only the chosen text is used. A code of "  " gives
            ' Null, while " a'b " gives 'a''b'.
            StrTempSql = StrTempSql & ",  " & IIf(Trim(StrTxtCode) <> "", "'" & Trim(Replace(StrTxtCode, "'", "''")) & "'", "Null")
            StrTempSql = StrTempSql & ",  " & IIf(Trim(StrName) <> "", "'" & Trim(Replace(StrName, "'", "''")) & "'", "Null")
            ' The date is written as an eight-digit year-month-day string using the invariant
            ' culture, a form SQL Server reads the same whatever its language setting. Any time of
            ' day on the argument is dropped.
            StrTempSql = StrTempSql & ",  '" + StrStartDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "'"
            StrTempSql = StrTempSql & ",  " + "Null, '" + Replace(StrProductGroupId, "'", "''") + "'"
            StrTempSql = StrTempSql & ", '" + Replace(StrLobId, "'", "''") + "'"
            StrTempSql = StrTempSql & ")"

            With ObjCommand
                .CommandType = CommandType.Text 'Indicate the command type the command could be a text,stored procedure etc.
                .CommandText = StrTempSql 'SQL string
                .Connection = ObjCon 'set the current connection
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With
            ' Commit runs only after ExecuteNonQuery returns. An exception before this point lands
            ' in the Catch, which rolls back.
            ObjTrans.Commit()

            InsertData = ""

            ObjMiscellaneous = Nothing
            ObjTrans = Nothing

        Catch e As Exception
            ObjTrans.Rollback()
            ' The message is stored as the return value, but the exception is also kept and
            ' rethrown below, so on failure the caller receives the ApplicationException.
            InsertData = e.Message
            ObjTrans = Nothing
            objError = e
        End Try

        If ObjCon.State = ConnectionState.Open Then
            ObjCon.Close()
        End If
        ObjCon = Nothing
        ObjDAS = Nothing

        If Not (objError Is Nothing) Then
            Throw New ApplicationException(objError.Message + vbNewLine + TypeName(Me) + ":" + objError.TargetSite.Name)
        End If
        objError = Nothing

    End Function
#End Region

#Region "Update Data"
    ''' <summary>
    ''' Rewrites the code, name, group, start date and Lob of the ProductClass row with the given
    ''' ID, leaving EndDate untouched, and returns an empty string on success. An ID that matches no
    ''' row updates nothing and still commits.
    ''' </summary>
    Public Function UpdateData(ByVal StrTxtCodeId As String, ByVal StrTxtCode As String, ByVal StrName As String, ByVal StrStartDate As Date, ByVal StrProductGroupId As String, ByVal StrLobId As String) As String
        Dim ObjCommand As New SqlCommand
        Dim ObjDAS As New DataBaseAccessSystem
        Dim ObjCon As SqlClient.SqlConnection
        ObjCon = ObjDAS.dbConnection
        Dim ObjTrans As SqlTransaction = ObjCon.BeginTransaction(Isolationlevel.ReadCommitted)
        Dim objError As Exception = Nothing

        Try
            UpdateData = ""
            Dim StrTempSqlU As String
            StrTempSqlU = "UPDATE [ProductClass] SET "
            StrTempSqlU = StrTempSqlU & "  [Code] = " & IIf(Trim(StrTxtCode) <> "", "'" & Trim(Replace(StrTxtCode, "'", "''")) & "'", "Null")
            StrTempSqlU = StrTempSqlU & ", [Name] = " & IIf(Trim(StrName) <> "", "'" & Trim(Replace(StrName, "'", "''")) & "'", "Null")
            StrTempSqlU &= ", [ProductGroupID] = '" & Trim(Replace(StrProductGroupId, "'", "''")) & "'"
            ' StartDate and LobID go in as parameters, while the other values are embedded as
            ' literals. The trailing space keeps the WHERE clause appended below from running into
            ' @LobID.
            StrTempSqlU &= ", [StartDate] = @StartDate, [LobID] = @LobID "
            ' Only the date part is sent, so any time of day on the argument is discarded.
            ObjCommand.Parameters.AddWithValue("@StartDate", StrStartDate.Date)
            ' A blank or all-space Lob ID is sent as DBNull, so the column becomes Null; otherwise
            ' the trimmed text is passed.
            ObjCommand.Parameters.AddWithValue("@LobID", IIf(Trim(StrLobId) <> "", Trim(StrLobId), DBNull.Value))
            StrTempSqlU &= "WHERE [ProductClassID] = '" & Trim(Replace(StrTxtCodeId, "'", "''")) & "'"

            With ObjCommand
                .CommandType = CommandType.Text 'Indicate the command type the command could be a text,stored procedure etc.
                .CommandText = StrTempSqlU 'SQL string
                .Connection = ObjCon 'set the current connection
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With
            ObjTrans.Commit()

            UpdateData = ""

            ObjTrans = Nothing

        Catch e As Exception
            ObjTrans.Rollback()
            UpdateData = e.Message
            ObjTrans = Nothing
            objError = e
        End Try

        If ObjCon.State = ConnectionState.Open Then
            ObjCon.Close()
        End If
        ObjCon = Nothing
        ObjDAS = Nothing

        If Not (objError Is Nothing) Then
            Throw New ApplicationException(objError.Message + vbNewLine + TypeName(Me) + ":" + objError.TargetSite.Name)
        End If
        objError = Nothing

    End Function
#End Region

#Region "Delete Data"
    ''' <summary>
    ''' Removes, inside a transaction, the ProductClass row whose ID equals the trimmed,
    ''' quote-doubled argument. Matching no row is not an error, and the method still returns an
    ''' empty string.
    ''' </summary>
    Public Function DeleteData(ByVal StrTxtCodeId As String) As String
        Dim ObjCommand As New SqlCommand
        Dim ObjDAS As New DataBaseAccessSystem
        Dim ObjCon As SqlClient.SqlConnection
        ObjCon = ObjDAS.dbConnection
        Dim ObjTrans As SqlTransaction = ObjCon.BeginTransaction(Isolationlevel.ReadCommitted)
        Dim objError As Exception = Nothing

        Try
            Dim StrTempSqlD As String
            StrTempSqlD = "DELETE FROM [ProductClass] "
            StrTempSqlD &= "WHERE [ProductClassID] = '" & Trim(Replace(StrTxtCodeId, "'", "''")) & "'"

            With ObjCommand
                .CommandType = CommandType.Text 'Indicate the command type the command could be a text,stored procedure etc.
                .CommandText = StrTempSqlD 'SQL string
                .Connection = ObjCon 'set the current connection
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With
            ObjTrans.Commit()

            DeleteData = ""

            ObjTrans = Nothing

        Catch e As Exception
            ObjTrans.Rollback()
            DeleteData = e.Message
            ObjTrans = Nothing
            objError = e
        End Try

        If ObjCon.State = ConnectionState.Open Then
            ObjCon.Close()
        End If
        ObjCon = Nothing
        ObjDAS = Nothing

        If Not (objError Is Nothing) Then
            Throw New ApplicationException(objError.Message + vbNewLine + TypeName(Me) + ":" + objError.TargetSite.Name)
        End If
        objError = Nothing

    End Function
#End Region

#Region "Open"
    ''' <summary>
    ''' Returns one company's ProductClass rows, joined to their ProductGroup for its code and name
    ''' and ordered by class code, in a table named ProductType. The IDs and LobID are cast to
    ''' varchar(50), so they come back as strings. Because of the inner join, a class whose
    ''' ProductGroupID has no matching group is left out.
    ''' </summary>
    Public Function OpenProductClass(ByVal strCompanyID As String, ByVal strFilter As String) As DataSet
        Dim ObjDS As New DataSet
        Dim blnIsProductCowise As Boolean = True
        Dim ObjDAS As New DataBaseAccessSystem
        Dim ObjCon As SqlClient.SqlConnection
        Dim ObjCommand As New SqlCommand
        Dim ObjAdp As New SqlDataAdapter
        Dim objError As Exception = Nothing
        ObjCon = ObjDAS.dbConnection

        Try
            Dim StrTempSql As String
            StrTempSql = "SELECT Cast([ProductClass].[ProductClassID] as varchar(50)) As ProductClassID,[ProductClass].[Code] As ProductClassCode,"
            StrTempSql = StrTempSql & "ProductClass.Name as ProductClassName,ProductClass.StartDate,ProductClass.EndDate,cast(ProductClass.LobID as varchar(50)) as LobID,"
            StrTempSql = StrTempSql & "[ProductGroup].[Code] AS ProductGroupCode, [ProductGroup].[Name] AS ProductGroupName"
            StrTempSql = StrTempSql & " FROM [ProductClass] INNER JOIN [ProductGroup] ON [ProductClass].[ProductGroupID] = [ProductGroup].[ProductGroupID] "
            If blnIsProductCowise Then
                ' blnIsProductCowise is set to True above, so the company condition is always put
                ' in front of the caller's filter, which is inserted as raw SQL. For example,
                ' company C1 with filter ProductClass.Code like 'A%' becomes
                ' ProductGroup.CompanyID='C1' And ProductClass.Code like 'A%'.
                strFilter = "ProductGroup.CompanyID='" & Replace(strCompanyID, "'", "''") & "'" & IIf(Trim(strFilter) <> "", " And " & strFilter, "")
            End If

            If Trim(strFilter) <> "" Then
                StrTempSql = StrTempSql & " Where " & strFilter & " Order By ProductClass.Code "
            Else
                StrTempSql = StrTempSql & " Order By ProductClass.Code "
            End If

            With ObjCommand
                .CommandType = CommandType.Text
                .CommandText = StrTempSql
                .Connection = ObjCon
            End With
            If Not IsNothing(ObjCommand.Connection) Then
                ObjAdp.SelectCommand = ObjCommand
                ObjAdp.Fill(ObjDS, "ProductType")
            End If

            ' The DataSet is handed out through the function name before the local is cleared.
            ' Clearing the local variable does not affect the reference the caller receives.
            OpenProductClass = ObjDS
            ObjDS = Nothing
            ObjCommand = Nothing
            ObjAdp = Nothing


        Catch e As Exception
            ObjDS = Nothing
            ObjCommand = Nothing
            ObjAdp = Nothing
            objError = e
        End Try

        If ObjCon.State = ConnectionState.Open Then
            ObjCon.Close()
        End If
        ObjCon = Nothing
        ObjDAS = Nothing

        If Not (objError Is Nothing) Then
            Throw New ApplicationException(objError.Message + vbNewLine + TypeName(Me) + ":" + objError.TargetSite.Name)
        End If
        objError = Nothing

    End Function

    ''' <summary>
    ''' Returns ProductGroup rows, with their ID cast to varchar(50), in a table named ProductType
    ''' and in no set order. The company condition is added only when mblnIsProductCowise is True;
    ''' otherwise a non-blank strFilter alone becomes the WHERE clause. No return type is declared,
    ''' so the result is typed as Object.
    ''' </summary>
    Public Function OpenProductGroup(ByVal strCompanyID As String, ByVal strFilter As String, ByVal mblnIsProductCowise As Boolean)
        Dim ObjDS As New DataSet
        Dim ObjDAS As New DataBaseAccessSystem
        Dim ObjCon As SqlClient.SqlConnection
        Dim ObjCommand As New SqlCommand
        Dim ObjAdp As New SqlDataAdapter
        Dim objError As Exception = Nothing

        ObjCon = ObjDAS.dbConnection
        Try

            Dim StrTempSql As String
            StrTempSql = "SELECT cast([ProductGroup].[ProductGroupID] as Varchar(50)) as ProductGroupID, "
            StrTempSql = StrTempSql & "Name,Code, StartDate,EndDate FROM [ProductGroup] "

            If mblnIsProductCowise Then
                ' For example, company C1 with filter Code='X' gives CompanyID = 'C1' And
                ' Code='X', and an empty filter gives only the company condition.
                strFilter = " CompanyID = '" & Replace(strCompanyID, "'", "''") & "'" & IIf(Trim(strFilter) <> "", " And " & strFilter, "")
            End If

            If (Trim(strFilter)) <> "" Then
                StrTempSql = StrTempSql & " WHERE " & strFilter
            End If

            With ObjCommand
                .CommandType = CommandType.Text
                .CommandText = StrTempSql
                .Connection = ObjCon
            End With
            If Not IsNothing(ObjCommand.Connection) Then
                ObjAdp.SelectCommand = ObjCommand
                ObjAdp.Fill(ObjDS, "ProductType")
            End If


        Catch e As Exception
            objError = e
        End Try

        ' The result is assigned after the Try, so it is set even when the query failed. In that
        ' case the exception thrown below takes the place of the return.
        OpenProductGroup = ObjDS
        ObjDS = Nothing
        ObjCommand = Nothing
        ObjAdp = Nothing

        If ObjCon.State = ConnectionState.Open Then
            ObjCon.Close()
        End If
        ObjCon = Nothing
        ObjDAS = Nothing

        If Not (objError Is Nothing) Then
            Throw New ApplicationException(objError.Message + vbNewLine + TypeName(Me) + ":" + objError.TargetSite.Name)
        End If
        objError = Nothing


    End Function
#End Region
End Class
