' Backs an approval-limit grid in which each combination of user, location and document type can
' carry a from and a to limit. frmFaApprovalLimit_Load fills the filter lists, cmdView_Click
' builds the grid of combinations with any stored limits, and CmdSave_Click writes the edited grid
' back inside one transaction. Each method gets its own connection through DataBaseAccessSystem
' and closes it after success or failure. Failures are rethrown as ApplicationException with the
' class name and the failing method name.
Imports System.Data.SqlClient

Public Class dsFaApprovalLimit
    ''' <summary>
    ''' Fills three filter tables: document types by description, users whose YN is Y by full name,
    ''' and the company's active locations by name. IDs are cast to varchar(50) so the lists carry
    ''' them as text. CompanyID is matched with LIKE, so a wildcard in strCompanyID can match
    ''' several companies, and Nothing becomes an empty pattern.
    ''' </summary>
    Public Function frmFaApprovalLimit_Load(ByVal strCompanyID As String) As DataSet

        Dim returnValue As DataSet
        Dim ExpErr As Exception
        Dim sqlConn As SqlConnection
        Dim DBAccess As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim sqlDA As SqlDataAdapter
        Dim strSQL As String = ""
        Dim CheckDS As New DataSet
        ExpErr = Nothing
        DBAccess = New DataBaseAccessSystem
        sqlConn = DBAccess.dbConnection
        sqlCmd = New SqlCommand
        sqlDA = New SqlDataAdapter
        Try
            strSQL = " select doctype,description from fadoctypemstr order by description"

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDA.SelectCommand = sqlCmd
            sqlDA.Fill(CheckDS, "fadoctypemstr")

            strSQL = " SELECT cast(UserID as varchar(50)) as UserID, FullName"
            strSQL = strSQL & " FROM comUserMstr"
            strSQL = strSQL & " WHERE (YN = 'Y')"
            strSQL = strSQL & " order by FullName"

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDA.SelectCommand = sqlCmd
            sqlDA.Fill(CheckDS, "comUserMstr")


            strSQL = " SELECT cast(LocationID as varchar(50)) as LocationID, LocName"
            strSQL = strSQL & " FROM comLocMstr"
            strSQL = strSQL & " WHERE (CompanyID LIKE @CompanyID) AND (IsActive = 'y')"
            strSQL = strSQL & " order by  LocName"

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, "")
            End With
            sqlDA.SelectCommand = sqlCmd
            sqlDA.Fill(CheckDS, "comLocMstr")

            returnValue = CheckDS
        Catch ex As Exception
            returnValue = Nothing
            ExpErr = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccess = Nothing
        sqlCmd = Nothing
        CheckDS = Nothing
        sqlDA = Nothing
        If Not ExpErr Is Nothing Then
            Throw New System.ApplicationException(ExpErr.Message & vbCrLf & TypeName(Me) & ":" & ExpErr.TargetSite.Name)
        End If
        ExpErr = Nothing
        Return returnValue

    End Function
    ''' <summary>
    ''' Returns one row for each combination of location, document type and user, with FromLimit and
    ''' ToLimit NULL where no limit is stored. The derived table cross joins the three master
    ''' tables, so 2 locations, 3 document types and 4 users give 24 rows before filtering; the left
    ''' join then attaches stored limits. Filter arguments that are empty or Nothing are left out of
    ''' the WHERE clause.
    ''' </summary>
    Public Function cmdView_Click(ByVal strLocationID As String, ByVal strUserID As String, ByVal strCompanyID As String, ByVal strDoctypeID As String) As DataSet

        Dim returnValue As DataSet
        Dim ExpErr As Exception
        Dim sqlConn As SqlConnection
        Dim DBAccess As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim sqlDA As SqlDataAdapter
        Dim strSQL As String = ""
        Dim whereSQL As String = " (1 = 1) And "
        Dim CheckDS As New DataSet
        ExpErr = Nothing
        DBAccess = New DataBaseAccessSystem
        sqlConn = DBAccess.dbConnection
        sqlCmd = New SqlCommand
        sqlDA = New SqlDataAdapter
        Try
            strSQL = " SELECT derivedtbl_1.DocType, derivedtbl_1.Description , derivedtbl_1.FullName, derivedtbl_1.LocName, "
            strSQL = strSQL & " derivedtbl_1.UserID, "
            strSQL = strSQL & "  derivedtbl_1.LocationID, "
            strSQL = strSQL & " faApprovalLimit.FromLimit, faApprovalLimit.ToLimit"
            strSQL = strSQL & " FROM (SELECT fadoctypemstr.DocType, fadoctypemstr.Description, comUserMstr.FullName, comLocMstr.LocName, "
            strSQL = strSQL & " comUserMstr.UserID, "
            strSQL = strSQL & " comLocMstr.LocationID"
            strSQL = strSQL & " FROM comLocMstr CROSS JOIN"
            strSQL = strSQL & " fadoctypemstr CROSS JOIN"
            ' The company filter sits inside the derived table, so it narrows the combinations
            ' before limits are joined.
            strSQL = strSQL & " comUserMstr WHERE (CompanyID LIKE @CompanyID) ) AS derivedtbl_1 LEFT OUTER JOIN"
            strSQL = strSQL & " faApprovalLimit ON derivedtbl_1.UserID = faApprovalLimit.UserID "
            strSQL = strSQL & " AND derivedtbl_1.LocationID = faApprovalLimit.LocationID"
            strSQL = strSQL & " AND derivedtbl_1.DocType = faApprovalLimit.DocType"
            strSQL = strSQL & " WHERE "

            sqlCmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, "")

            If strDoctypeID <> "" Then
                whereSQL = whereSQL & " (derivedtbl_1.DocType = @DocType) And "
                sqlCmd.Parameters.Add("@DocType", SqlDbType.VarChar).Value = strDoctypeID
            End If

            If strUserID <> "" Then
                whereSQL = whereSQL & " (derivedtbl_1.UserID = @UserID) And "
                sqlCmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = strUserID
            End If

            If strLocationID <> "" Then
                ' LIKE lets a wildcard location value match several locations, while user and
                ' document type need an exact match.
                whereSQL = whereSQL & " (derivedtbl_1.LocationID LIKE @LocationID) And "
                sqlCmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocationID
            End If

            ' Each filter ends with " And ", which is five characters, and the last one is cut off
            ' here. For example, " (A) And " becomes " (A)". whereSQL starts with an always-true
            ' condition, so it has a value here even when every filter is empty.
            strSQL = strSQL & whereSQL.Substring(0, whereSQL.Length - 5)

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDA.SelectCommand = sqlCmd
            sqlDA.Fill(CheckDS, "faApprovalLimit")
            returnValue = CheckDS
        Catch ex As Exception
            returnValue = Nothing
            ExpErr = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccess = Nothing
        sqlCmd = Nothing
        CheckDS = Nothing
        sqlDA = Nothing
        If Not ExpErr Is Nothing Then
            Throw New System.ApplicationException(ExpErr.Message & vbCrLf & TypeName(Me) & ":" & ExpErr.TargetSite.Name)
        End If
        ExpErr = Nothing
        Return returnValue

    End Function
    ''' <summary>
    ''' Writes every row of the first table in dstFlx back to faApprovalLimit within one
    ''' transaction. For each row it first deletes any stored limit for that user, location and
    ''' document type, then inserts a new one only when FromLimit is set. So clearing FromLimit
    ''' removes the limit, and repeated saves never duplicate a combination. Example: FromLimit 0
    ''' with ToLimit 5000 replaces the stored pair, while a DBNull FromLimit only deletes.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet) As String
        Dim returnValue As String
        Dim ExpErr As Exception
        Dim sqlConn As SqlConnection
        Dim sqlTxn As SqlTransaction
        Dim DBAccess As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim strSQL As String = ""
        DBAccess = New DataBaseAccessSystem
        sqlConn = DBAccess.dbConnection
        ' BeginTransaction needs dbConnection to return an open connection, and the transaction is
        ' set on sqlCmd before the first statement.
        sqlTxn = sqlConn.BeginTransaction
        sqlCmd = New SqlCommand
        ExpErr = Nothing

        Try
            strSQL = ""
            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = sqlTxn
            End With


            Dim intCounter As Integer
            Dim drTempRow As DataRow

            For intCounter = 0 To dstFlx.Tables(0).Rows.Count - 1
                drTempRow = dstFlx.Tables(0).Rows(intCounter)

                strSQL = " delete faApprovalLimit"
                strSQL = strSQL & " WHERE (UserID = @UserID) AND "
                strSQL = strSQL & " (LocationID = @LocationID) "
                strSQL = strSQL & " AND (DocType = @DocType)"
                sqlCmd.Parameters.Clear()
                ' Keys go through ToString, so a DBNull key is sent as an empty string.
                sqlCmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = drTempRow("UserID").ToString
                sqlCmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = drTempRow("LocationID").ToString
                sqlCmd.Parameters.Add("@DocType", SqlDbType.VarChar).Value = drTempRow("DocType").ToString
                sqlCmd.CommandText = strSQL
                sqlCmd.ExecuteNonQuery()

                If Not IsDBNull(drTempRow.Item("FromLimit")) Then

                    strSQL = " INSERT INTO faApprovalLimit"
                    strSQL = strSQL & " (FromLimit, ToLimit, LocationID,  UserID, DocType)"
                    strSQL = strSQL & " VALUES (@FromLimit, "
                    strSQL = strSQL & " @ToLimit, "
                    strSQL = strSQL & " @LocationID, "
                    strSQL = strSQL & " @UserID,"
                    strSQL = strSQL & " @DocType)"
                    sqlCmd.Parameters.Clear()
                    ' AddWithValue takes its type from the cell value, so a DBNull ToLimit is
                    ' stored as NULL while the row is still inserted.
                    sqlCmd.Parameters.AddWithValue("@FromLimit", drTempRow("FromLimit"))
                    sqlCmd.Parameters.AddWithValue("@ToLimit", drTempRow("ToLimit"))
                    sqlCmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = drTempRow("LocationID").ToString
                    sqlCmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = drTempRow("UserID").ToString
                    sqlCmd.Parameters.Add("@DocType", SqlDbType.VarChar).Value = drTempRow("DocType").ToString
                    sqlCmd.CommandText = strSQL
                    sqlCmd.ExecuteNonQuery()
                End If
                drTempRow = Nothing
            Next


            sqlTxn.Commit()
            returnValue = "Data saved sucessfully"
        Catch ex As Exception
            ' A failure on any row also undoes the deletes and inserts already made for earlier
            ' rows.
            sqlTxn.Rollback()
            returnValue = "Error"
            ExpErr = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        sqlTxn = Nothing
        DBAccess = Nothing
        sqlCmd = Nothing
        If Not ExpErr Is Nothing Then
            Throw New System.ApplicationException(ExpErr.Message & vbCrLf & TypeName(Me) & ":" & ExpErr.TargetSite.Name)
        End If
        ExpErr = Nothing
        Return returnValue

    End Function
End Class
