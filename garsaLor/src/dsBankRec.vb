' Serves a bank reconciliation screen: it loads location and branch lists, builds the
' reconciliation grid for a branch and statement date, saves a reconciliation with its cleared
' ledger lines, and lists or reopens earlier ones. Each public method gets its own connection from
' DataBaseAccessSystem. It collects any exception, closes the connection if open, and then
' rethrows. Reads fill named tables in a DataSet, and the private helper Getbankrecodtls reuses
' the caller's command and adapter. Saving runs in one transaction that rewrites the faBankReco
' header and its fabankrecodtls rows. It then marks the linked faGeneralLedger rows with Recod =
' 1, which removes them from the unreconciled list the view query returns.
Imports System.Data.SqlClient

Public Class dsBankRec

    ''' <summary>
    ''' Returns a DataSet with two tables: "Location", holding each location that has at least one
    ''' bank branch, sorted by name, and "BankBranch", holding one row per branch and location pair
    ''' so the caller can filter branches by LocationID.
    ''' </summary>
    Public Function frmBankRec_Load() As DataSet

        Dim strSQL As String = ""

        Dim dstBankRec As New DataSet
        Dim objException As Exception = Nothing

        'Connection String

        Dim dbaDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection
        sqlConn = dbaDataAccess.dbConnection
        Dim sqlCmd As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter

        ' One command and adapter serve both queries. Each Fill runs whatever CommandText the
        ' command holds at that moment, so each text must be set before its Fill.
        Try
            'Get Location

            strSQL = " SELECT DISTINCT faBankBranchLocDtls.LocationID, comLocMstr.LocName"
            ' DISTINCT is needed because the details table has one row per branch at a location,
            ' and the join would otherwise repeat a location once for each of its branches.
            strSQL = strSQL & " FROM faBankBranchLocDtls INNER JOIN"
            strSQL = strSQL & " comLocMstr ON faBankBranchLocDtls.LocationID = "
            strSQL = strSQL & " comLocMstr.LocationID"
            strSQL = strSQL & " order by locname"


            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCmd
            sqlDataAdapter.Fill(dstBankRec, "Location")

            strSQL = " SELECT faBankBranchMstr.BankBranchID , "
            strSQL = strSQL & " faBankBranchMstr.Name AS BankBranchName, "
            strSQL = strSQL & " faBankBranchLocDtls.LocationID"
            strSQL = strSQL & " FROM faBankBranchMstr INNER JOIN"
            strSQL = strSQL & " faBankBranchLocDtls ON faBankBranchMstr.BankBranchID "
            strSQL = strSQL & " = faBankBranchLocDtls.BankBranchID"

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            sqlDataAdapter.SelectCommand = sqlCmd
            ' A branch linked to several locations appears here once per location, unlike the
            ' distinct location list above.
            sqlDataAdapter.Fill(dstBankRec, "BankBranch")

            frmBankRec_Load = dstBankRec

        Catch ex As Exception

            ' On failure nothing is returned, and the exception is rethrown below after the
            ' connection is closed.
            frmBankRec_Load = Nothing
            dstBankRec = Nothing
            objException = ex

        End Try

        ' The connection is closed only if it was left open. The adapter's Fill leaves a
        ' connection in the state it found it.
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If

        sqlConn = Nothing
        dbaDataAccess = Nothing
        sqlCmd = Nothing
        ' Clearing the local variable does not affect the DataSet already assigned as the function
        ' result, because the result keeps its own reference.
        dstBankRec = Nothing
        sqlDataAdapter = Nothing

        ' Only the original message, the class name and the name of the method where the exception
        ' arose are carried into the new ApplicationException. Callers therefore see a single
        ' exception type for every failure here.
        If Not objException Is Nothing Then
            Throw New System.ApplicationException _
                                (objException.Message & vbCrLf & TypeName(Me) _
                                    & ":" & objException.TargetSite.Name)
        End If

        objException = Nothing

    End Function
    ''' <summary>
    ''' Builds the reconciliation grid for a branch. If a draft exists, it returns the draft header,
    ''' the still-unreconciled ledger lines and the lines already saved in that draft. Otherwise it
    ''' returns the latest non-deleted reconciliation as the starting point, plus the unreconciled
    ''' lines.
    ''' </summary>
    Public Function cmdView_Click(ByVal strLocID As String, ByVal strBankBranchID As String, ByVal dtStmtDate As Date) As DataSet

        Dim strSQL As String = ""
        Dim dstBankRecoDtls As New DataSet
        Dim objException As Exception = Nothing

        'Connection String

        Dim dbaDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection
        sqlConn = dbaDataAccess.dbConnection
        Dim sqlCmd As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter

        Try

            'Get Reco Details if exists 
            strSQL = " SELECT fabankreco.BankRecoID , fabankreco.StatementDate, fabankreco.LastReconciledDate, "
            strSQL = strSQL & " fabankreco.OpeningBalance, fabankreco.BankBalance, fabankreco.Draft, RecoNo from  "
            ' The location filter is commented out of the SQL, so @LocationID is sent but not
            ' referenced, and drafts are matched by branch alone.
            strSQL = strSQL & " fabankreco where /* fabankreco.locationid = @LocationID and */ "
            strSQL = strSQL & "  bankbranchid = @BankBranchID "
            ' Only a live draft counts as in progress, meaning Draft = 1 and not deleted. A
            ' finished reconciliation falls through to the else branch.
            strSQL = strSQL & " and Draft = 1 and Deleted =0"

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(strLocID, ""))
                .Parameters.AddWithValue("@BankBranchID", If(strBankBranchID, ""))
            End With

            sqlDataAdapter.SelectCommand = sqlCmd
            sqlDataAdapter.Fill(dstBankRecoDtls, "BankReco")

            'Exists

            If dstBankRecoDtls.Tables("BankReco").Rows.Count > 0 Then

                ' Unreconciled lines are ledger rows on the branch's account that have Recod = 0,
                ' a document dated on or before the statement date and status V or X. ClearingDate
                ' is returned as a typed NULL so that these rows share a schema with the saved
                ' lines added later.
                strSQL = " SELECT faGeneralLedger.GeneralLedgerID, faDocuments.DocType, faDocuments.DocNo, "
                strSQL = strSQL & " faDocuments.DocDate , ISNULL(FaBankDtls.UDF01, '') AS ChqNo, ISNULL(FaBankDtls.UDF02, '') AS ChqDate,  "
                strSQL = strSQL & " ISNULL(FaBankDtls.UDF03, '') AS PayTo, faGeneralLedger.Debit, faGeneralLedger.Credit, cast(Null as datetime) as ClearingDate "
                strSQL = strSQL & " FROM faDocuments INNER JOIN faGeneralLedger "
                strSQL = strSQL & " ON faDocuments.DocumentID = faGeneralLedger.DocumentID INNER JOIN"
                strSQL = strSQL & " FaBankDtls ON faGeneralLedger.GeneralLedgerID = FaBankDtls.GeneralLedgerID "
                strSQL = strSQL & " WHERE /*FaDocuments.LocationID = @LocationID and */ faGeneralLedger.AccountID =  @BankBranchID and FaDocuments.Docdate <= @StmtDate"
                strSQL = strSQL & " and faGeneralLedger.Recod = 0 and FaDocuments.Status in('V','X')"

                With sqlCmd
                    .Connection = sqlConn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", If(strLocID, ""))
                    .Parameters.AddWithValue("@BankBranchID", If(strBankBranchID, ""))
                    .Parameters.AddWithValue("@StmtDate", dtStmtDate)
                End With
                sqlDataAdapter.SelectCommand = sqlCmd
                ' Fill creates the table "bankrecodtls" with the columns of this query, including
                ' the null ClearingDate column.
                sqlDataAdapter.Fill(dstBankRecoDtls, "bankrecodtls")

                ' Uses the first draft row's BankRecoID. The table is looked up as "BankRecoDtls",
                ' which resolves to "bankrecodtls" because DataSet table names match without
                ' regard to case when only one table fits. The draft's saved lines, with their
                ' stored ClearingDate, are therefore appended to the same grid table.
                Getbankrecodtls(dstBankRecoDtls.Tables("BankReco").Rows(0).Item("BankRecoID").ToString, dstBankRecoDtls.Tables("BankRecoDtls"), sqlDataAdapter, sqlCmd)

            Else

                ' No draft exists, so the newest reconciliation is carried forward. Its
                ' StatementDate becomes LastReconciledDate and its BankBalance becomes
                ' OpeningBalance. For example, a last statement closing at 5000 opens the new
                ' reconciliation at 5000. If the branch has never been reconciled, the table stays
                ' empty.
                strSQL = " SELECT Top 1 fabankreco.BankRecoID, fabankreco.StatementDate as LastReconciledDate, "
                strSQL = strSQL & " fabankreco.BankBalance as OpeningBalance,fabankreco.Draft,RecoNo from  "
                strSQL = strSQL & " fabankreco where /* fabankreco.locationid = @LocationID and */ "
                strSQL = strSQL & " deleted = 0 "
                strSQL = strSQL & " and bankbranchid = @BankBranchID "
                ' RecoNo breaks ties between reconciliations with the same date, so TOP 1 picks
                ' the highest number.
                strSQL = strSQL & " order by LastReconciledDate desc ,RecoNo Desc"

                With sqlCmd
                    .Connection = sqlConn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", If(strLocID, ""))
                    .Parameters.AddWithValue("@BankBranchID", If(strBankBranchID, ""))
                End With

                sqlDataAdapter.SelectCommand = sqlCmd
                ' The "BankReco" table filled by the draft query is empty at this point, so this
                ' Fill only adds the carried-forward row.
                sqlDataAdapter.Fill(dstBankRecoDtls, "BankReco")

                strSQL = " SELECT faGeneralLedger.GeneralLedgerID, faDocuments.DocType, faDocuments.DocNo, "
                strSQL = strSQL & " faDocuments.DocDate , ISNULL(FaBankDtls.UDF01, '') AS ChqNo, ISNULL(FaBankDtls.UDF02, '') AS ChqDate,  "
                strSQL = strSQL & " ISNULL(FaBankDtls.UDF03, '') AS PayTo, faGeneralLedger.Debit, faGeneralLedger.Credit, cast(Null as datetime) as ClearingDate "
                strSQL = strSQL & " FROM faDocuments INNER JOIN faGeneralLedger "
                strSQL = strSQL & " ON faDocuments.DocumentID = faGeneralLedger.DocumentID INNER JOIN"
                strSQL = strSQL & " FaBankDtls ON faGeneralLedger.GeneralLedgerID = FaBankDtls.GeneralLedgerID "
                strSQL = strSQL & " WHERE /*FaDocuments.LocationID = @LocationID and */faGeneralLedger.AccountID =  @BankBranchID and FaDocuments.Docdate <= @StmtDate"
                strSQL = strSQL & " and faGeneralLedger.Recod = 0 and FaDocuments.Status in('V','X')"

                With sqlCmd
                    .Connection = sqlConn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", If(strLocID, ""))
                    .Parameters.AddWithValue("@BankBranchID", If(strBankBranchID, ""))
                    ' Only the date part is passed here, so the comparison with DocDate uses
                    ' midnight of the statement day.
                    .Parameters.AddWithValue("@StmtDate", dtStmtDate.Date)
                End With
                sqlDataAdapter.SelectCommand = sqlCmd
                sqlDataAdapter.Fill(dstBankRecoDtls, "bankrecodtls")

            End If

            ' The caller can tell the two cases apart by the Draft and BankRecoID values in
            ' "BankReco". Only the draft case adds saved lines whose ClearingDate is set.
            cmdView_Click = dstBankRecoDtls

        Catch ex As Exception

            cmdView_Click = Nothing
            dstBankRecoDtls = Nothing
            objException = ex

        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If

        sqlConn = Nothing
        dbaDataAccess = Nothing
        sqlCmd = Nothing
        dstBankRecoDtls = Nothing
        sqlDataAdapter = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException _
                                (objException.Message & vbCrLf & TypeName(Me) _
                                    & ":" & objException.TargetSite.Name)
        End If

        objException = Nothing

    End Function
    ''' <summary>
    ''' Appends to dtTable the ledger lines saved under one reconciliation, with their stored
    ''' ClearingDate. The command's Connection is not set here, so the caller must pass a command
    ''' that is already bound to a connection. Parameters are cleared first because the caller's
    ''' command may still hold its own.
    ''' </summary>
    Private Sub Getbankrecodtls(ByVal strBankRecoID As String, ByRef dtTable As DataTable, ByVal sqlDa As SqlDataAdapter, ByVal sqlcmd As SqlCommand)

        Dim objException As Exception = Nothing
        Dim strSQL As String

        Try

            strSQL = " SELECT faGeneralLedger.GeneralLedgerID,faDocuments.DocType, faDocuments.DocNo, "
            strSQL = strSQL & " faDocuments.DocDate , ISNULL(FaBankDtls.UDF01, '') AS ChqNo, ISNULL(FaBankDtls.UDF02, '') AS ChqDate,  "
            ' Unlike the unreconciled query, ClearingDate comes from fabankrecodtls. The inner
            ' join limits rows to lines linked to @BankRecoID, so an unknown ID adds no rows.
            strSQL = strSQL & " ISNULL(FaBankDtls.UDF03, '') AS PayTo, faGeneralLedger.Debit, faGeneralLedger.Credit, ClearingDate "
            strSQL = strSQL & " FROM faDocuments INNER JOIN faGeneralLedger "
            strSQL = strSQL & " ON faDocuments.DocumentID = faGeneralLedger.DocumentID INNER JOIN"
            strSQL = strSQL & " FaBankDtls ON faGeneralLedger.GeneralLedgerID = FaBankDtls.GeneralLedgerID "
            strSQL = strSQL & " INNER JOIN fabankrecodtls ON "
            strSQL = strSQL & " faGeneralLedger.GeneralLedgerID = fabankrecodtls.GeneralLedgerID "
            strSQL = strSQL & " WHERE fabankrecodtls.bankrecoID = @BankRecoID "

            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.AddWithValue("@BankRecoID", If(strBankRecoID, ""))
            End With

            sqlDa.SelectCommand = sqlcmd
            ' Fill adds columns to an empty table from the result. For a table that already
            ' exists, rows are added under the columns with matching names.
            sqlDa.Fill(dtTable)

        Catch ex As Exception

            objException = ex

        End Try

        ' A caller that wraps this again nests the class and method names in the final message.
        If Not objException Is Nothing Then
            Throw New System.ApplicationException _
                                (objException.Message & vbCrLf & TypeName(Me) _
                                    & ":" & objException.TargetSite.Name)
        End If

        objException = Nothing

    End Sub

    ''' <summary>
    ''' Turns a grid cell into a date parameter value. Nothing, DBNull and "" all become
    ''' DBNull.Value, so the column is stored as NULL.
    ''' </summary>
    Private Function ToDateParam(ByVal objValue As Object) As Object
        If objValue Is Nothing OrElse IsDBNull(objValue) OrElse objValue.ToString = "" Then
            Return DBNull.Value
        End If
        ' CDate throws on text that is not a date. Inside CmdSave_Click that rolls back the whole
        ' save.
        Return CDate(objValue)
    End Function

    ''' <summary>
    ''' Saves a reconciliation in one transaction and returns a success message. dstFlx must hold a
    ''' "faBankReco" table with at least one row and a "faBankRecoDtls" table. An empty
    ''' strBankRecoID creates a new reconciliation. Any other value replaces the existing one, which
    ''' is allowed only while it is still a draft.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet, ByVal blnDraft As Boolean, ByVal strBankRecoID As String) As String

        Dim strSQL As String = ""
        Dim objException As Exception = Nothing

        'Connection String

        Dim dbaDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection
        sqlConn = dbaDataAccess.dbConnection
        Dim sqlTranBankReco As SqlTransaction
        ' BeginTransaction needs an open connection, so this relies on dbConnection returning one
        ' already opened. The call sits outside the Try, so a failure here is not caught below.
        sqlTranBankReco = sqlConn.BeginTransaction()
        Dim sqlcmdBankReco As New SqlCommand
        Dim strRecoNo As String
        Dim drRow As DataRow
        Dim intCount As Integer
        Dim drRowBankRecoDtls As DataRow

        Try
            With sqlcmdBankReco
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .Transaction = sqlTranBankReco
            End With
            'create new bankRecoID
            'get recono

            If strBankRecoID = "" Then

                'new

                sqlcmdBankReco.CommandText = "Select newid()"
                ' The new key is generated by the server so that the header and its detail rows
                ' can share it before anything is inserted.
                strBankRecoID = sqlcmdBankReco.ExecuteScalar.ToString
                drRow = dstFlx.Tables("faBankReco").Rows(0)
                ' The next number is per location and branch: existing numbers 1 to 4 give 5, and
                ' none give 1 through ISNULL(NULL,0)+1. UPDLOCK with HOLDLOCK keeps the range
                ' locked until commit, so two concurrent saves for the same pair cannot read the
                ' same maximum.
                strSQL = "select isnull(Max(RecoNo),0)+1 from fabankreco with (updlock, holdlock)"
                strSQL = strSQL & " where locationid=@LocationID "
                strSQL = strSQL & " and bankBranchID =@BankBranchID"
                sqlcmdBankReco.Parameters.Clear()
                sqlcmdBankReco.Parameters.AddWithValue("@LocationID", drRow("LocationID").ToString)
                sqlcmdBankReco.Parameters.AddWithValue("@BankBranchID", drRow("bankBranchID").ToString)
                sqlcmdBankReco.CommandText = strSQL
                ' ExecuteScalar returns a number, which is converted to a string on assignment.
                strRecoNo = sqlcmdBankReco.ExecuteScalar
                drRow = Nothing
            Else

                ' for save and edit 

                strRecoNo = dstFlx.Tables("faBankReco").Rows(0).Item("RecoNo")
                ' An edit keeps its RecoNo and BankRecoID. Its ledger lines are released first,
                ' because this join needs the fabankrecodtls rows that the next statement deletes.
                strSQL = " update fageneralLedger set Recod = 0 "
                strSQL = strSQL & " from fageneralLedger "
                strSQL = strSQL & " inner join fabankrecodtls on "
                strSQL = strSQL & " fageneralLedger.generalLedgerID = fabankrecodtls.generalLedgerID "
                strSQL = strSQL & " where fabankrecodtls.bankRecoID = @BankRecoID"
                sqlcmdBankReco.Parameters.Clear()
                sqlcmdBankReco.Parameters.AddWithValue("@BankRecoID", strBankRecoID)
                sqlcmdBankReco.CommandText = strSQL
                sqlcmdBankReco.ExecuteNonQuery()
                strSQL = " delete fabankrecodtls "
                strSQL = strSQL & " where bankRecoID = @BankRecoID"
                sqlcmdBankReco.CommandText = strSQL
                sqlcmdBankReco.ExecuteNonQuery()
                ' Only a draft header can be deleted. If no row goes, the reconciliation has been
                ' finalised or removed since it was loaded, and the throw rolls back the two
                ' statements above.
                strSQL = " delete fabankreco "
                strSQL = strSQL & " where bankRecoID = @BankRecoID and Draft =1"
                sqlcmdBankReco.CommandText = strSQL
                If sqlcmdBankReco.ExecuteNonQuery = 0 Then
                    Throw New System.ApplicationException("This Reco Document Has Already been Updated. Please view the details again")
                End If

            End If

            ' The header is reinserted from the first row of "faBankReco", for both new and edited
            ' reconciliations.
            drRow = dstFlx.Tables("faBankReco").Rows(0)
            strSQL = " insert into faBankReco(BankRecoID, LocationID, BankBranchID, "
            strSQL = strSQL & " StatementDate, LastReconciledDate, OpeningBalance,BankBalance, Draft,RecoNo) values "
            strSQL = strSQL & " (@BankRecoID, "
            strSQL = strSQL & " @LocationID, "
            strSQL = strSQL & " @BankBranchID, "
            strSQL = strSQL & " @StatementDate, "
            strSQL = strSQL & " @LastReconciledDate, "
            strSQL = strSQL & " @OpeningBalance, "
            strSQL = strSQL & " @BankBalance, "
            strSQL = strSQL & " @Draft,"
            strSQL = strSQL & " @RecoNo)"

            sqlcmdBankReco.Parameters.Clear()
            sqlcmdBankReco.Parameters.AddWithValue("@BankRecoID", strBankRecoID)
            sqlcmdBankReco.Parameters.AddWithValue("@LocationID", drRow("LocationID").ToString)
            sqlcmdBankReco.Parameters.AddWithValue("@BankBranchID", drRow("BankBranchID").ToString)
            ' Empty or missing dates in the grid are stored as NULL rather than failing
            ' conversion.
            sqlcmdBankReco.Parameters.AddWithValue("@StatementDate", ToDateParam(drRow("StatementDate")))
            sqlcmdBankReco.Parameters.AddWithValue("@LastReconciledDate", ToDateParam(drRow("LastReconciledDate")))
            sqlcmdBankReco.Parameters.AddWithValue("@OpeningBalance", drRow("OpeningBalance").ToString)
            sqlcmdBankReco.Parameters.AddWithValue("@BankBalance", drRow("BankBalance").ToString)
            ' The draft flag written here is what cmdView_Click and the edit path later check, so
            ' saving with blnDraft False makes the reconciliation final and no longer editable.
            sqlcmdBankReco.Parameters.AddWithValue("@Draft", IIf(blnDraft, "1", "0"))
            sqlcmdBankReco.Parameters.AddWithValue("@RecoNo", If(strRecoNo, ""))
            sqlcmdBankReco.CommandText = strSQL
            sqlcmdBankReco.ExecuteNonQuery()
            drRow = Nothing

            ' One detail row is inserted per grid row, each with a server-generated key. An empty
            ' table saves a header with no cleared lines.
            For intCount = 0 To dstFlx.Tables("faBankRecoDtls").Rows.Count - 1
                drRowBankRecoDtls = dstFlx.Tables("faBankRecoDtls").Rows(intCount)
                strSQL = "insert into fabankrecodtls ( BankRecoDtlsID, BankRecoID, "
                strSQL = strSQL & " GeneralLedgerID, ClearingDate ) values"
                strSQL = strSQL & " (newid(), @BankRecoID,"
                strSQL = strSQL & " @GeneralLedgerID, @ClearingDate)"
                sqlcmdBankReco.Parameters.Clear()
                sqlcmdBankReco.Parameters.AddWithValue("@BankRecoID", strBankRecoID)
                sqlcmdBankReco.Parameters.AddWithValue("@GeneralLedgerID", drRowBankRecoDtls("GeneralLedgerID").ToString)
                sqlcmdBankReco.Parameters.AddWithValue("@ClearingDate", ToDateParam(drRowBankRecoDtls("ClearingDate")))
                sqlcmdBankReco.CommandText = strSQL
                sqlcmdBankReco.ExecuteNonQuery()
                drRowBankRecoDtls = Nothing
            Next

            ' Marks every line just linked as reconciled, so cmdView_Click's Recod = 0 filter no
            ' longer offers them for another reconciliation.
            strSQL = " update fageneralLedger set Recod = 1 "
            strSQL = strSQL & " from fageneralLedger "
            strSQL = strSQL & " inner join fabankrecodtls on "
            strSQL = strSQL & " fageneralLedger.generalLedgerID = fabankrecodtls.generalLedgerID "
            strSQL = strSQL & " where fabankrecodtls.bankRecoID = @BankRecoID"
            sqlcmdBankReco.Parameters.Clear()
            sqlcmdBankReco.Parameters.AddWithValue("@BankRecoID", strBankRecoID)
            sqlcmdBankReco.CommandText = strSQL
            sqlcmdBankReco.ExecuteNonQuery()
            ' Nothing is visible to other sessions until this commit. Every step above succeeds or
            ' fails together.
            sqlTranBankReco.Commit()

            CmdSave_Click = "Data saved sucessfully"

        Catch ex As Exception

            ' After the rollback the exception is rethrown below, so the "Error" result does not
            ' reach the caller.
            sqlTranBankReco.Rollback()
            CmdSave_Click = "Error"
            objException = ex

        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If

        sqlConn = Nothing
        sqlTranBankReco = Nothing
        dbaDataAccess = Nothing
        sqlcmdBankReco = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException _
                                (objException.Message & vbCrLf & TypeName(Me) _
                                    & ":" & objException.TargetSite.Name)
        End If

        objException = Nothing

    End Function
    ''' <summary>
    ''' Lists the non-deleted reconciliations, both drafts and final ones, for one location and
    ''' branch, with location and bank names joined in. Here, unlike cmdView_Click, the location
    ''' filter is applied.
    ''' </summary>
    Public Function cmdFind_Click(ByVal strLoc As String, ByVal strBranch As String) As DataSet

        Dim strSQL As String = ""
        Dim dstFind As New DataSet
        Dim objException As Exception = Nothing

        'Connection String

        Dim dbaDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection
        sqlConn = dbaDataAccess.dbConnection
        Dim sqlCmd As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter

        Try

            strSQL = " SELECT BankRecoID,comlocmstr.locname,fabankbranchmstr.name as BankName,StatementDate,LastReconciledDate,OpeningBalance,BankBalance,RecoNo,Draft FROM fabankreco "
            ' Inner joins drop any reconciliation whose branch or location has no matching master
            ' row.
            strSQL = strSQL & " inner join fabankbranchmstr on fabankbranchmstr.bankbranchid = fabankreco.bankbranchid inner join comlocmstr on faBankReco.locationid = comlocmstr.locationid "
            strSQL = strSQL & " where faBankReco.LocationID = @LocationID"
            strSQL = strSQL & " and fabankreco.BankBranchID  = @BankBranchID and Deleted = 0"

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(strLoc, ""))
                .Parameters.AddWithValue("@BankBranchID", If(strBranch, ""))
            End With

            sqlDataAdapter.SelectCommand = sqlCmd
            sqlDataAdapter.Fill(dstFind, "find")
            cmdFind_Click = dstFind

        Catch ex As Exception

            cmdFind_Click = Nothing
            objException = ex

        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If

        sqlConn = Nothing
        dbaDataAccess = Nothing
        sqlCmd = Nothing
        dstFind = Nothing
        sqlDataAdapter = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException _
                                (objException.Message & vbCrLf & TypeName(Me) _
                                    & ":" & objException.TargetSite.Name)
        End If

        objException = Nothing

    End Function
    ''' <summary>
    ''' Returns a DataSet with a single "BankRecoDtls" table holding the saved lines of the given
    ''' reconciliation. An unknown ID yields an empty table.
    ''' </summary>
    Public Function dgrdList_DoubleClick(ByVal strBankRecoID As String) As DataSet

        Dim strSQL As String = ""
        Dim dstListDbClick As New DataSet
        Dim objException As Exception = Nothing

        'Connection String

        Dim dbaDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection
        sqlConn = dbaDataAccess.dbConnection
        Dim sqlCmd As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter

        Try

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
            End With

            ' The table is created and named here because the helper fills whatever table it is
            ' given, and callers look it up by this name.
            Dim dtRecoDtls As New DataTable
            dtRecoDtls.TableName = "BankRecoDtls"

            ' The command is bound to the connection above, which the helper relies on because it
            ' never sets Connection itself.
            Getbankrecodtls(strBankRecoID, dtRecoDtls, sqlDataAdapter, sqlCmd)
            dstListDbClick.Tables.Add(dtRecoDtls)

            dgrdList_DoubleClick = dstListDbClick

        Catch ex As Exception

            dgrdList_DoubleClick = Nothing
            objException = ex

        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If

        sqlConn = Nothing
        dbaDataAccess = Nothing
        sqlCmd = Nothing
        dstListDbClick = Nothing
        sqlDataAdapter = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException _
                                (objException.Message & vbCrLf & TypeName(Me) _
                                    & ":" & objException.TargetSite.Name)
        End If

        objException = Nothing

    End Function
End Class
