Imports System.Data.SqlClient

Public Class dsProductGroup

    Public Function IsCodeUnique(ByVal StrCode As String) As Boolean

        Dim cmd As New SqlCommand
        Dim dap As New SqlDataAdapter
        Dim ds As New DataSet
        Dim dbAccess As New DataBaseAccessSystem
        ' The connection comes from DataBaseAccessSystem on each call and is closed after the Try
        ' whether or not the query succeeded.
        Dim dbConn As SqlConnection = dbAccess.dbConnection
        Dim oErr As Exception

        Dim bCodeUnique As Boolean = False
        oErr = Nothing
        Try
            With cmd
                .CommandType = CommandType.Text
                .CommandText = "select * from ProductGroup" & " " & _
                               "where Upper(Code) = @Code"
                .Parameters.AddWithValue("@Code", UCase(Trim(StrCode)))
                .Connection = dbConn
            End With
            If Not IsNothing(cmd.Connection) Then
                dap.SelectCommand = cmd
                ' The filled table is named ProductType, and Tables(0) below is that table.
                dap.Fill(ds, "ProductType")
            End If

            If ds.Tables(0).Rows.Count > 0 Then
                bCodeUnique = True
            End If

            cmd = Nothing
            dap = Nothing
            ds = Nothing

        Catch ex As Exception
            bCodeUnique = True
            oErr = ex
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccess = Nothing
        ' A failure is rethrown as an ApplicationException carrying the original message, this
        ' class's name and the method where the error arose. The Return statement below is
        ' therefore reached only on success.
        If Not (oErr Is Nothing) Then
            Throw New ApplicationException(oErr.Message & vbCrLf & TypeName(Me) & ":" & oErr.TargetSite.Name)
        End If
        oErr = Nothing


        Return bCodeUnique

    End Function

    ''' <summary>
    ''' Performs the same check against Name, returning True when a matching row exists. Only the
    ''' parameter value is upper-cased, so whether a mixed-case stored name matches depends on the
    ''' column's collation.
    ''' </summary>
    Public Function IsNameUnique(ByVal StrName As String) As Boolean

        Dim cmd As New SqlCommand
        Dim dap As New SqlDataAdapter
        Dim ds As New DataSet
        Dim dbAccess As New DataBaseAccessSystem
        Dim dbConn As SqlConnection = dbAccess.dbConnection
        Dim oErr As Exception
        Dim stmt As String

        Dim bNameUnique As Boolean = False
        oErr = Nothing
        Try
            stmt = "select * from ProductGroup" & " " & _
                   "where Name = @Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = stmt
                .Parameters.AddWithValue("@Name", UCase(Trim(StrName)))
                .Connection = dbConn
            End With
            If Not IsNothing(cmd.Connection) Then
                dap.SelectCommand = cmd
                dap.Fill(ds, "ProductType")
            End If

            If ds.Tables(0).Rows.Count > 0 Then
                bNameUnique = True
            End If

            cmd = Nothing
            dap = Nothing
            ds = Nothing

        Catch ex As Exception
            bNameUnique = True
            oErr = ex
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccess = Nothing
        If Not (oErr Is Nothing) Then
            Throw New ApplicationException(oErr.Message & vbCrLf & TypeName(Me) & ":" & oErr.TargetSite.Name)
        End If
        oErr = Nothing


        Return bNameUnique

    End Function


    ''' <summary>
    ''' Adds one ProductGroup row under a fresh ID inside a ReadCommitted transaction and returns an
    ''' empty string on success; on failure it rolls back and rethrows. Every value travels as a
    ''' parameter, EndDate is always Null, and a blank code or name becomes DBNull.
    ''' </summary>
    Public Function InsertData(ByVal StrTxtCode As String, _
                               ByVal StrName As String, _
                               ByVal StrStartDate As Date, _
                               ByVal StrCompID As String) As String

        Dim cmd As New SqlCommand
        Dim dbAccess As New DataBaseAccessSystem
        Dim dbConn As SqlConnection = dbAccess.dbConnection
        Dim dbTran As SqlTransaction
        Dim oErr As Exception
        Dim stmt As String

        ' BeginTransaction requires the connection from dbConnection to be open already. It runs
        ' before the Try, so a failure here is neither wrapped nor followed by the close below.
        dbTran = dbConn.BeginTransaction(IsolationLevel.ReadCommitted)
        oErr = Nothing
        Try
            InsertData = ""

            'Primary key
            Dim objMisc As New dsMiscelleanous
            ' The ID is obtained on the same connection and transaction as the insert. Any
            ' database work done under that transaction is therefore undone together with a failed
            ' insert.
            Dim strID As String = objMisc.GetNewID(dbConn, dbTran)

            'Insert into ProductGroup table
            stmt = "INSERT INTO [ProductGroup](" & _
                   "[ProductGroupID], " & _
                   "[Code], " & _
                   "[Name], " & _
                   "[StartDate], " & _
                   "[EndDate], " & _
                   "[CompanyID]" & _
                   ") VALUES("

            stmt = stmt & "  @ProductGroupID"
            cmd.Parameters.AddWithValue("@ProductGroupID", strID)

            'Code
            stmt = stmt & ",  @Code"
            ' IIf returns Object, so AddWithValue receives either the trimmed string or DBNull; a
            ' code of "   " is stored as Null.
            cmd.Parameters.AddWithValue("@Code", IIf(Trim(StrTxtCode) <> "", Trim(StrTxtCode), DBNull.Value))


            'Name
            stmt = stmt & ",  @Name"
            cmd.Parameters.AddWithValue("@Name", IIf(Trim(StrName) <> "", Trim(StrName), DBNull.Value))


            'Book Start Date
            stmt = stmt & ",  @StartDate"
            ' Only the date part is stored, and any time of day on the argument is dropped.
            cmd.Parameters.AddWithValue("@StartDate", StrStartDate.Date)


            'Book End Date
            stmt = stmt & ",  Null "


            'Company ID
            stmt = stmt & ", @CompanyID"
            ' If() turns a Nothing company ID into an empty string rather than DBNull, so the
            ' column then receives an empty value. A supplied ID is passed untrimmed.
            cmd.Parameters.AddWithValue("@CompanyID", If(StrCompID, ""))

            stmt = stmt & ")"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = stmt
                .Connection = dbConn
                .Transaction = dbTran

                .ExecuteNonQuery()
            End With
            cmd = Nothing
            ' Commit runs only after ExecuteNonQuery succeeds. Any earlier exception goes to the
            ' Catch, which rolls back.
            dbTran.Commit()
            InsertData = ""
            objMisc = Nothing
            dbTran = Nothing
        Catch ex As Exception
            dbTran.Rollback()
            ' The message is assigned as the result, but the exception is also kept and rethrown
            ' below, so callers see the ApplicationException instead.
            InsertData = ex.Message
            dbTran = Nothing
            oErr = ex
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccess = Nothing
        If Not (oErr Is Nothing) Then
            Throw New ApplicationException(oErr.Message & vbCrLf & TypeName(Me) & ":" & oErr.TargetSite.Name)
        End If
        oErr = Nothing

    End Function

    ''' <summary>
    ''' Overwrites the code, name and start date of the group whose ID equals the trimmed
    ''' StrTxtCodeId, leaving EndDate and CompanyID as they were. A blank code or name becomes Null.
    ''' An ID that matches no row changes nothing and still commits with an empty result.
    ''' </summary>
    Public Function UpdateData(ByVal StrTxtCodeId As String, _
                               ByVal StrTxtCode As String, _
                               ByVal StrName As String, _
                               ByVal StrStartDate As Date) As String

        Dim cmd As New SqlCommand
        Dim dbAccess As New DataBaseAccessSystem
        Dim dbConn As SqlConnection = dbAccess.dbConnection
        Dim dbTran As SqlTransaction
        Dim oErr As Exception
        Dim stmt As String

        dbTran = dbConn.BeginTransaction(IsolationLevel.ReadCommitted)
        oErr = Nothing
        Try
            UpdateData = ""

            stmt = "UPDATE [ProductGroup] SET "
            stmt = stmt & "  [Code] = @Code"
            cmd.Parameters.AddWithValue("@Code", IIf(Trim(StrTxtCode) <> "", Trim(StrTxtCode), DBNull.Value))
            stmt = stmt & ", [Name] = @Name"
            cmd.Parameters.AddWithValue("@Name", IIf(Trim(StrName) <> "", Trim(StrName), DBNull.Value))
            stmt = stmt & ", [StartDate] = @StartDate"
            cmd.Parameters.AddWithValue("@StartDate", StrStartDate.Date)
            stmt = stmt & " "
            stmt = stmt & "WHERE [ProductGroupID] = @ProductGroupID"
            cmd.Parameters.AddWithValue("@ProductGroupID", Trim(StrTxtCodeId))

            With cmd
                .CommandType = CommandType.Text
                .CommandText = stmt
                .Connection = dbConn
                .Transaction = dbTran

                .ExecuteNonQuery()
            End With
            cmd = Nothing
            dbTran.Commit()
            UpdateData = ""
            dbTran = Nothing
        Catch ex As Exception
            dbTran.Rollback()
            UpdateData = ex.Message
            dbTran = Nothing
            oErr = ex
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccess = Nothing
        If Not (oErr Is Nothing) Then
            Throw New ApplicationException(oErr.Message & vbCrLf & TypeName(Me) & ":" & oErr.TargetSite.Name)
        End If
        oErr = Nothing

    End Function

    ''' <summary>
    ''' Deletes, in its own transaction, the group whose ID equals the trimmed argument. No matching
    ''' row is not an error, and the result is an empty string on success.
    ''' </summary>
    Public Function DeleteData(ByVal StrTxtCodeId As String) As String
        Dim cmd As New SqlCommand
        Dim dbAccess As New DataBaseAccessSystem
        Dim dbConn As SqlConnection = dbAccess.dbConnection
        Dim dbTran As SqlTransaction
        Dim oErr As Exception
        Dim stmt As String

        dbTran = dbConn.BeginTransaction(IsolationLevel.ReadCommitted)
        oErr = Nothing
        Try

            stmt = "DELETE FROM [ProductGroup] "
            stmt = stmt & "WHERE [ProductGroupID] = @ProductGroupID"
            cmd.Parameters.AddWithValue("@ProductGroupID", Trim(StrTxtCodeId))

            With cmd
                .CommandType = CommandType.Text
                .CommandText = stmt
                .Connection = dbConn
                .Transaction = dbTran

                .ExecuteNonQuery()
            End With
            cmd = Nothing
            dbTran.Commit()
            DeleteData = ""
            dbTran = Nothing
        Catch ex As Exception
            dbTran.Rollback()
            DeleteData = ex.Message
            dbTran = Nothing
            oErr = ex
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccess = Nothing
        If Not (oErr Is Nothing) Then
            Throw New ApplicationException(oErr.Message & vbCrLf & TypeName(Me) & ":" & oErr.TargetSite.Name)
        End If
        oErr = Nothing

    End Function

    ''' <summary>
    ''' Returns the ID, cast to varchar(50), plus the code and name of ProductGroup rows, ordered by
    ''' code, in a table named ProductType. Rows are restricted only by strFilter, which is inserted
    ''' as raw SQL text, so the caller must supply a complete, correctly quoted condition.
    ''' </summary>
    Public Function OpenProductType(ByVal strCompanyID As String, ByVal strFilter As String) As DataSet
        Dim ds As New DataSet
        Dim db As New DataBaseAccessSystem
        Dim dbconn As SqlConnection = db.dbConnection
        Dim cmd As New SqlCommand
        Dim dap As New SqlDataAdapter
        Dim oErr As Exception
        Dim stmt As String

        oErr = Nothing

        Try

            stmt = "SELECT cast(ProductGroupId as varchar(50)) as ProductGroupId , Code , Name  " & _
                   " FROM [ProductGroup] "

            If Trim(strFilter) <> "" Then
                stmt = stmt & " Where " & strFilter & " Order By Code "
            Else
                stmt = stmt & " Order By Code "
            End If

            With cmd
                .CommandType = CommandType.Text
                .CommandText = stmt
                .Connection = dbconn
            End With
            If Not IsNothing(cmd.Connection) Then
                dap.SelectCommand = cmd
                dap.Fill(ds, "ProductType")
            End If

            ' The DataSet is returned through the function name. On failure it stays unset, and
            ' the ApplicationException below is thrown instead.
            OpenProductType = ds
            ds = Nothing
            cmd = Nothing
            dap = Nothing


        Catch ex As Exception
            ds = Nothing
            cmd = Nothing
            dap = Nothing
            oErr = ex
        End Try
        If dbconn.State = ConnectionState.Open Then
            dbconn.Close()
        End If
        dbconn = Nothing
        db = Nothing

        If Not (oErr Is Nothing) Then
            Throw New ApplicationException(oErr.Message & vbCrLf & TypeName(Me) & ":" & oErr.TargetSite.Name)
        End If
        oErr = Nothing
    End Function

End Class
