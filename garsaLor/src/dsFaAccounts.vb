' Reads and writes chart-of-accounts records, and the per-location links of general-ledger
' accounts, for an accounts maintenance form. Each public method gets its own connection from
' DataBaseAccessSystem and runs parameterised SQL. It closes that connection whether or not the
' work failed, and rethrows any failure as an ApplicationException carrying the message, the class
' name and the name of the method that raised it. frmfaAccounts_Load and cmdFind_Click supply
' lookup and search data, and flxList_DblClick loads the location flags of one chosen account.
' CmdSave_Click writes an account and its locations in one transaction, checking code uniqueness
' through CheckUniqueAccountCode on that same command.
Imports System.Data.SqlClient
Public Class dsFaAccounts
    ''' <summary>
    ''' Searches non-system accounts by substring of code, account type and name, each wrapped in %
    ''' wildcards. If(x, "") turns a Nothing argument into an empty pattern, so '%' + '' + '%'
    ''' matches every non-null value, while a row whose column is NULL never matches. Results go
    ''' into a table named faGroup, with AccountID cast to text and GLType empty when no lookup row
    ''' joins. The method either returns the DataSet or throws; the failure path always rethrows
    ''' rather than returning Nothing.
    ''' </summary>
    Public Function cmdFind_Click(ByVal strAccountCode As String, ByVal strAccountName As String, ByVal strGlTypeID As String, ByVal mstrAccounttype As String) As DataSet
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
            strSQL = " select A.AccountName,A.AccountCode, A.isCtrlAccount, " _
                & "Cast(A.AccountID As Varchar(50)) As AccountID, " _
                & " isnull(LU.DataDesc,'') as GLType from faChartOfAccounts A "
            strSQL = strSQL & " left join comLookUp LU "
            strSQL = strSQL & " on A.SubType = LU.LookUpPK "
            strSQL = strSQL & " where A.isSystem='0' and A.AccountCode like '%' + @AccountCode + '%' and "
            strSQL = strSQL & " A.AccountType like '%' + @AccountType + '%' and"
            strSQL = strSQL & " A.AccountName like '%' + @AccountName + '%'"

            ' In VB a Nothing string equals "", so Nothing and empty both skip this filter. When a
            ' type is given, accounts with no matching lookup row drop out, because LU.LookUpPK is
            ' NULL for them after the left join.
            If strGlTypeID <> "" Then
                strSQL = strSQL & " and LU.LookUpPK = @GlTypeID"
            End If

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Add("@AccountCode", SqlDbType.VarChar).Value = If(strAccountCode, "")
                .Parameters.Add("@AccountType", SqlDbType.VarChar).Value = If(mstrAccounttype, "")
                .Parameters.Add("@AccountName", SqlDbType.VarChar).Value = If(strAccountName, "")
                If strGlTypeID <> "" Then
                    .Parameters.Add("@GlTypeID", SqlDbType.VarChar).Value = strGlTypeID
                End If
            End With
            sqlDA.SelectCommand = sqlCmd
            sqlDA.Fill(CheckDS, "faGroup")

            returnValue = CheckDS
        Catch ex As Exception
            returnValue = Nothing
            ExpErr = ex
        End Try
        ' This runs after both success and failure, so the connection is released before any
        ' rethrow. Fill restores the connection state it found, so this only acts when the
        ' connection was handed over open.
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccess = Nothing
        sqlCmd = Nothing
        CheckDS = Nothing
        sqlDA = Nothing
        If Not ExpErr Is Nothing Then
            ' The caught exception survives only as text: its message, a line break, this class
            ' name and the name of the method where it was raised.
            Throw New System.ApplicationException(ExpErr.Message & vbCrLf & TypeName(Me) & ":" & ExpErr.TargetSite.Name)
        End If
        ExpErr = Nothing
        Return returnValue
    End Function

    ''' <summary>
    ''' Saves the first row of the faChartOfAccounts table in dstFlx; a DBNull AccountID means a new
    ''' account, and any other value means an update of that ID. For general-ledger accounts it also
    ''' rewrites faAccountLocation from the dataset's faAccountLocation table. Every statement runs
    ''' on one command bound to one transaction, so a failure at any step undoes the account and
    ''' location changes together. The method returns a success text, or a duplicate-code text after
    ''' rollback, or it throws after rollback.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet) As String
        Dim returnValue As String
        Dim ExpErr As Exception
        Dim CurrAcctTypeID As Guid
        Dim sqlConn As SqlConnection
        Dim sqlTxn As SqlTransaction
        Dim DBAccess As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim strSQL As String = ""
        Dim AcctType As String
        Dim dstRow As DataRow
        ExpErr = Nothing
        DBAccess = New DataBaseAccessSystem
        sqlConn = DBAccess.dbConnection
        ' BeginTransaction needs an open connection, so this relies on dbConnection returning one
        ' already open. The transaction is set on sqlCmd before any statement runs.
        sqlTxn = sqlConn.BeginTransaction
        sqlCmd = New SqlCommand
        Try
            strSQL = ""

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = sqlTxn
            End With

            ' Only row 0 is saved; any further rows in the table are ignored.
            dstRow = dstFlx.Tables("faChartOfAccounts").Rows(0)

            ' GLDR maps to Type G, and every other value maps to E. G also switches on the
            ' location handling further down.
            If dstRow.Item("Accounttype") = "GLDR" Then
                AcctType = "G"
            Else
                AcctType = "E"
            End If
            'IF AccountID is null insert else update
            If IsDBNull(dstRow.Item("AccountID")) Then
                sqlCmd.Parameters.Clear()
                ' The server generates the key inside the transaction, so it is known before the
                ' insert and can be reused by the uniqueness check and the location rows.
                sqlCmd.CommandText = "Select newid()"
                CurrAcctTypeID = sqlCmd.ExecuteScalar
                'CHECK IF THE ACTION DOES NOT VIOLATE UNIQUE CONSTRAINT
                If Not CheckUniqueAccountCode(dstRow.Item("AccountCode"), CurrAcctTypeID, sqlCmd) Then
                    returnValue = "Cannot Save: This Account Code already Exists"
                    sqlTxn.Rollback()
                    ' Exit Try skips the insert, the location loop and Commit, and jumps to the
                    ' cleanup, so the caller receives the duplicate message.
                    Exit Try
                End If
                strSQL = "insert into faChartOfAccounts"
                strSQL = strSQL & " (AccountID, AccountCode, AccountName, Type, AccountType, SubType, isCtrlAccount) values"
                strSQL = strSQL & " (@AccountID, @AccountCode, @AccountName, @strType, @AccountType, @SubType, @isCtrlAccount) "

                With sqlCmd
                    .Parameters.Clear()
                    .CommandText = strSQL
                    .Parameters.Add("@AccountID", SqlDbType.UniqueIdentifier).Value = CurrAcctTypeID
                    .Parameters.Add("@AccountCode", SqlDbType.VarChar).Value = dstRow.Item("AccountCode")
                    .Parameters.Add("@AccountName", SqlDbType.VarChar).Value = dstRow.Item("AccountName")
                    .Parameters.Add("@AccountType", SqlDbType.VarChar).Value = dstRow.Item("Accounttype")
                    .Parameters.Add("@SubType", SqlDbType.VarChar).Value = dstRow.Item("SubType")
                    .Parameters.Add("@strType", SqlDbType.VarChar).Value = AcctType
                    .Parameters.Add("@isCtrlAccount", SqlDbType.Bit).Value = dstRow.Item("isCtrlAccount")
                    .ExecuteNonQuery()
                End With
            Else
                CurrAcctTypeID = dstRow.Item("AccountID")
                'CHECK IF THE ACTION DOES NOT VIOLATE UNIQUE CONSTRAINT
                If Not CheckUniqueAccountCode(dstRow.Item("AccountCode"), CurrAcctTypeID, sqlCmd) Then
                    returnValue = "Cannot Save: This Account Code already Exists"
                    sqlTxn.Rollback()
                    Exit Try
                End If
                ' Type and AccountType keep their stored values; only code, name, sub type and
                ' control flag change.
                strSQL = "update faChartOfAccounts set AccountCode =  @AccountCode, "
                strSQL = strSQL & " AccountName = @AccountName, SubType = @SubType,"
                strSQL = strSQL & " isCtrlAccount = @isCtrlAccount where AccountID = @AccountID"

                With sqlCmd
                    .Parameters.Clear()
                    .CommandText = strSQL
                    .Parameters.Add("@AccountCode", SqlDbType.VarChar).Value = dstRow.Item("AccountCode")
                    .Parameters.Add("@AccountName", SqlDbType.VarChar).Value = dstRow.Item("AccountName")
                    .Parameters.Add("@SubType", SqlDbType.VarChar).Value = dstRow.Item("SubType")
                    .Parameters.Add("@isCtrlAccount", SqlDbType.Bit).Value = dstRow.Item("isCtrlAccount")
                    .Parameters.Add("@AccountID", SqlDbType.UniqueIdentifier).Value = CurrAcctTypeID
                    .ExecuteNonQuery()
                End With

                ' Setting every location to N here, then setting the listed ones back to Y below,
                ' makes the stored set equal the dataset's list. Example: if L1 and L2 are stored
                ' as Y and the dataset lists L2 and L3, then L1 ends as N, L2 is updated to Y and
                ' L3 is inserted.
                If AcctType = "G" Then
                    strSQL = " Update faAccountLocation Set YN='N' where accountid  = @accountid"
                    With sqlCmd
                        .Parameters.Clear()
                        .CommandText = strSQL
                        .Parameters.Add("@AccountID", SqlDbType.UniqueIdentifier).Value = CurrAcctTypeID
                        .ExecuteNonQuery()
                    End With
                End If
            End If

            ' This runs after both insert and update of G accounts. Every row of the
            ' faAccountLocation table is marked Y whatever its own YN column holds, so only the
            ' locations to enable belong in that table.
            If AcctType = "G" Then
                Dim intCounter As Integer
                Dim drTempRow As DataRow
                For intCounter = 0 To dstFlx.Tables("faAccountLocation").Rows.Count - 1
                    drTempRow = dstFlx.Tables("faAccountLocation").Rows(intCounter)
                    strSQL = " Update faAccountLocation Set YN='Y' where "
                    strSQL = strSQL & " accountid  = @accountid and LocationID = @LocationID"
                    With sqlCmd
                        .Parameters.Clear()
                        .CommandText = strSQL
                        .Parameters.Add("@AccountID", SqlDbType.UniqueIdentifier).Value = CurrAcctTypeID
                        .Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = drTempRow.Item("LocationID")
                        ' ExecuteNonQuery returns the number of rows affected. A result of 0 means
                        ' no link exists yet for this account and location, so one is inserted
                        ' with Y. For a new account, every location takes this path.
                        If .ExecuteNonQuery = 0 Then
                            strSQL = "Insert into faAccountLocation( AccountID, LocationID,YN   )"
                            strSQL = strSQL & " Values ( @AccountID, @LocationID,'Y')"
                            .Parameters.Clear()
                            .CommandText = strSQL
                            .Parameters.Add("@AccountID", SqlDbType.UniqueIdentifier).Value = CurrAcctTypeID
                            .Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = drTempRow.Item("LocationID")
                            .ExecuteNonQuery()
                        End If
                    End With
                    drTempRow = Nothing
                Next
            End If

            dstRow = Nothing
            sqlTxn.Commit()
            returnValue = "Data saved sucessfully"
        Catch ex As Exception
            ' This also covers failures raised by CheckUniqueAccountCode, which rethrows into this
            ' handler.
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

    ''' <summary>
    ''' Lists every active, shown location with this account's YN flag. The AccountID test sits in
    ''' the ON clause rather than WHERE, so locations with no link row for the account still appear,
    ''' with YN defaulting to N. The result table is named comLocMstr and has the same columns as
    ''' the one from frmfaAccounts_Load, so either can feed the same grid.
    ''' </summary>
    Public Function flxList_DblClick(ByVal guidAccountID As Guid) As DataSet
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
            strSQL = " select comLocMstr.LocationID, LocShortName, LOCNAME, IsNull(YN,'N') As YN "
            strSQL = strSQL & "   from faAccountLocation "
            strSQL = strSQL & " right outer join comLocMstr "
            strSQL = strSQL & " on comLocMstr.LocationID = faAccountLocation.LocationID "
            strSQL = strSQL & " and faAccountLocation.ACCOUNTID = @ACCOUNTID "
            strSQL = strSQL & " where comLocMstr.isActive='Y' and comLocMstr.Show='Y' "

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.Add("@AccountID", SqlDbType.UniqueIdentifier).Value = guidAccountID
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
    'used to check if the new account added has unique account code or not
    Private Function CheckUniqueAccountCode(ByVal strAccountCode As String, ByVal guidAccountID As Guid, ByVal sqlCmd As SqlCommand) As Boolean
        Dim returnValue As Boolean
        Dim strSQL As String = ""
        Dim ExpErr As Exception = Nothing
        Try
            strSQL = "SELECT count(AccountCode) FROM faChartOfAccounts where Accountcode =  @AccountCode"
            strSQL = strSQL & " and AccountID <> @AccountID"
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.Add("@AccountCode", SqlDbType.VarChar).Value = If(strAccountCode, "")
            sqlCmd.Parameters.Add("@AccountID", SqlDbType.UniqueIdentifier).Value = guidAccountID
            With sqlCmd
                .CommandText = strSQL
                ' ExecuteScalar returns the count as an Object, and comparing it to 0 gives True
                ' only when no other account holds the code.
                returnValue = (.ExecuteScalar = 0)
            End With
        Catch ex As Exception
            returnValue = False
            ExpErr = ex
        End Try
        If Not ExpErr Is Nothing Then
            Throw New System.ApplicationException(ExpErr.Message & vbCrLf & TypeName(Me) & ":" & ExpErr.TargetSite.Name)
        End If
        ExpErr = Nothing
        Return returnValue
    End Function
    ''' <summary>
    ''' Loads the form's starting data into two tables. GLType holds every comLookUp row of that
    ''' type, and comLocMstr lists active, shown locations with YN fixed to N, the state for an
    ''' account not yet saved. One command and adapter serve both fills; only CommandText changes
    ''' between them.
    ''' </summary>
    Public Function frmfaAccounts_Load() As DataSet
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
            strSQL = " select * from comLookUp where LookUpType ='GLType' "
            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDA.SelectCommand = sqlCmd
            sqlDA.Fill(CheckDS, "GLType")

            strSQL = " select LocationID, LocShortName, LOCNAME, 'N' As YN from comLocMstr where isActive='Y'"
            strSQL = strSQL & " and Show='Y'"

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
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
    ''' Looks up an account by exact code and returns its ID as text. When no row matches,
    ''' ExecuteScalar gives Nothing rather than DBNull, so the check passes and Nothing is returned.
    ''' </summary>
    Public Function getAccountID(ByVal strAccountCode As String) As String
        Dim returnValue As String
        Dim ExpErr As Exception = Nothing
        Dim sqlConn As SqlConnection
        Dim DBAccess As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim strSQL As String = ""
        Dim CheckDS As New DataSet

        DBAccess = New DataBaseAccessSystem
        sqlConn = DBAccess.dbConnection
        sqlCmd = New SqlCommand
        Try
            strSQL = " select cast(accountID as varchar(50)) as AccountID from fachartofaccounts "
            strSQL = strSQL & " where accountcode = @AccountCode"
            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Add("@AccountCode", SqlDbType.VarChar).Value = If(strAccountCode, "")
                If Not IsDBNull(.ExecuteScalar) Then
                    returnValue = .ExecuteScalar
                End If
            End With
        Catch ex As Exception
            ExpErr = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccess = Nothing
        sqlCmd = Nothing
        If Not ExpErr Is Nothing Then
            Throw New System.ApplicationException(ExpErr.Message & vbCrLf & TypeName(Me) & ":" & ExpErr.TargetSite.Name)
        End If
        ExpErr = Nothing
        Return returnValue
    End Function
End Class
