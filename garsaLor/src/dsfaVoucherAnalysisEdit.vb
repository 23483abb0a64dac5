''' <summary>
''' Serves a voucher analysis editing screen: three methods read lookup data and general-ledger
''' lines into DataSets, and one rewrites the analysis rows of a ledger line inside a transaction.
''' Each method takes a DataSet whose first table's first row carries the form's input, gets its own
''' connection from DataBaseAccessSystem, runs parameterised SQL and closes the connection before
''' returning. Errors raised inside each Try block are kept until the connection is closed, then
''' rethrown as ApplicationException. No state is kept between calls, so the methods can be called
''' in any order.
''' </summary>
Public Class dsfaVoucherAnalysisEdit

    ''' <summary>
    ''' Returns a DataSet with one table, "Accounts", holding GLDR accounts that are not control
    ''' accounts and whose name contains the AccountName from the first row of dstForm; for example
    ''' "cash" becomes the pattern "%cash%".
    ''' </summary>
    Function cmdGetAccount_Click(ByVal dstForm As DataSet) As DataSet
        ''''''''''''''''''''''''''''''''''''''''''''''
        ''Purpose :::: Fetching the  Account Details/
        ''''''''''''''''''''''''''''''''''''''''''''''
        Dim strSql As String
        Dim objException As Exception
        Dim cnDataBase As System.Data.SqlClient.SqlConnection
        Dim objDtaBs As New DataBaseAccessSystem
        cnDataBase = objDtaBs.dbConnection
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim DtaSet As New DataSet
        Dim Command As New SqlClient.SqlCommand
        objException = Nothing
        Try
            'Sql Statment
            strSql = " select accountID, AccountName from "
            strSql = strSql & " fachartofaccounts where accounttype='GLDR' "
            strSql = strSql & " and isCtrlAccount=0 and "

            strSql = strSql & " accountname like @AccountName"
            ' The search text is bound as a parameter, so quotes in it are matched as data, though
            ' any % or _ it contains still act as LIKE wildcards.
            Command.Parameters.AddWithValue("@AccountName", "%" & dstForm.Tables(0).Rows(0).Item("AccountName") & "%")

            With Command
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = cnDataBase
            End With
            Adapter.SelectCommand = Command
            Adapter.Fill(DtaSet, "Accounts")
            ' Assigning to the function name sets the return value; on failure the later Throw
            ' means the caller never receives it.
            cmdGetAccount_Click = DtaSet
            DtaSet = Nothing
            Adapter = Nothing
            Command = Nothing
        Catch objError As Exception
            objException = objError
        End Try
        ' Runs after both success and failure, so the connection is closed before any exception is
        ' rethrown.
        If cnDataBase.State = ConnectionState.Open Then cnDataBase.Close()
        cnDataBase = Nothing
        objDtaBs = Nothing
        DtaSet = Nothing
        Adapter = Nothing
        Command = Nothing
        If Not (objException Is Nothing) Then
            ' Only the message text is carried forward; TargetSite.Name is the method where the
            ' original exception was raised, which can be a library method rather than this one.
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Builds one DataSet with three tables: "DocType" (menu, non-system document types sorted by
    ''' description), "LOB", and "CostCenter" from dsFaGLAnalysis; the dstForm argument is not read.
    ''' </summary>
    Function frmVoucherAnalysisEdit_Load(ByVal dstForm As DataSet) As DataSet
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''Purpose :::: Fetching the VoucherType Details  ///
        '''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim strSql As String
        Dim objException As Exception
        Dim cnDataBase As System.Data.SqlClient.SqlConnection
        Dim objDtaBs As New DataBaseAccessSystem
        cnDataBase = objDtaBs.dbConnection
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim DtaSet As New DataSet
        Dim Command As New SqlClient.SqlCommand
        objException = Nothing
        Try
            strSql = " select DocType,Description "
            strSql = strSql & " from faDoctypeMstr "
            strSql = strSql & " where isMenuItem=1 and isSystem=0"

            strSql = strSql & " order by Description"

            With Command
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = cnDataBase
            End With
            Adapter.SelectCommand = Command
            Adapter.Fill(DtaSet, "DocType")

            'Fetch LOB List
            strSql = " Select lobid, lobname from comlineofbusiness"
            ' The same command and adapter are reused; replacing CommandText before the next Fill
            ' makes it create a separate "LOB" table instead of adding rows to "DocType".
            With Command
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = cnDataBase
            End With
            Adapter.SelectCommand = Command
            Adapter.Fill(DtaSet, "LOB")
            Dim objFaGLAnalysis As New dsFaGLAnalysis
            ' Passing the command, adapter and DataSet lets the helper run on the same connection
            ' and write its rows into this DataSet under "CostCenter", using the "CC" group.
            objFaGLAnalysis.FillGroupRootElements(Command, "CC", Adapter, DtaSet, "CostCenter")
            objFaGLAnalysis = Nothing

            frmVoucherAnalysisEdit_Load = DtaSet
            DtaSet = Nothing
            Adapter = Nothing
            Command = Nothing
        Catch objError As Exception
            objException = objError
        End Try
        If cnDataBase.State = ConnectionState.Open Then cnDataBase.Close()
        cnDataBase = Nothing
        objDtaBs = Nothing
        DtaSet = Nothing
        Adapter = Nothing
        Command = Nothing

        If Not (objException Is Nothing) Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Lists ledger lines of GLDR accounts for documents of the given DocType with status 'V' and
    ''' no SND_DOC_ID, giving each line's debit, credit and the total of its analysis rows, in a
    ''' table named "GL".
    ''' </summary>
    Function cmdView_Click(ByVal dstForm As DataSet) As DataSet
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''''Purpose:: Filter data for the Given Document Type     /////
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim strSql As String
        Dim objException As Exception
        Dim cnDataBase As System.Data.SqlClient.SqlConnection
        Dim objDtaBs As New DataBaseAccessSystem
        cnDataBase = objDtaBs.dbConnection
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim DtaSet As New DataSet
        Dim Command As New SqlClient.SqlCommand
        objException = Nothing
        Try
            strSql = " SELECT Doc.DocumentID, GL.GeneralLedgerID, Doc.DocNo, Doc.DocDate, "
            strSql = strSql & " ISNULL(Doc.RefNo1, Doc.RefNo) AS RefNo, "
            strSql = strSql & " ISNULL(Doc.RefDate1, Doc.RefDate) AS RefDate, "
            strSql = strSql & " CA.AccountID, CA.AccountName, "
            ' The LEFT JOIN repeats a ledger line once per analysis row, so SUM would multiply its
            ' amount; AVG over identical copies gives the single value back. Example: debit 100
            ' with analysis rows 30, 30 and 40 yields Debit 100 and AnalysisAmt 100, while a line
            ' with no analysis yields one row whose null amount ISNULL counts as 0.
            strSql = strSql & " AVG(GL.Debit) AS Debit, "
            strSql = strSql & " AVG(GL.Credit) AS Credit, SUM(ISNULL(GLAnal.Amount,0)) AS AnalysisAmt"
            strSql = strSql & " FROM faDocuments Doc INNER JOIN"
            strSql = strSql & " faGeneralLedger GL ON Doc.DocumentID = GL.DocumentID LEFT OUTER JOIN"
            strSql = strSql & " faGLAnalysis GLAnal ON GL.GeneralLedgerID = GLAnal.GeneralLedgerID"
            strSql = strSql & " INNER JOIN faChartOfAccounts CA on"
            strSql = strSql & " CA.AccountID=GL.AccountID"

            ' Each optional filter is added only when its column in the first row is not DBNull,
            ' so a blank field widens the search; the row must still have every column read here,
            ' or Item throws.
            With dstForm.Tables(0).Rows(0)

                strSql = strSql & " WHERE (Doc.DocType = @DocType) "
                Command.Parameters.AddWithValue("@DocType", .Item("DocType").ToString())
                strSql = strSql & " AND (Doc.Status = 'V') "
                strSql = strSql & " AND (Doc.SND_DOC_ID IS NULL) and CA.AccountTYPE='GLDR'"
                If Not IsDBNull(.Item("DocNo")) Then
                    strSql = strSql & " AND (Doc.DocNo = @DocNo) "
                    Command.Parameters.AddWithValue("@DocNo", .Item("DocNo").ToString())
                End If
                If Not IsDBNull(.Item("DocDate")) Then
                    strSql = strSql & " AND (Doc.DocDate = @DocDate) "
                    ' Only the date part is sent, and the test is equality with the stored
                    ' DocDate.
                    Command.Parameters.AddWithValue("@DocDate", CType(.Item("DocDate"), DateTime).Date)
                End If
                If Not IsDBNull(.Item("RefNo")) Then
                    ' The filter uses the same ISNULL expression as the selected column, so it
                    ' matches the value shown: RefNo1 when present, otherwise RefNo.
                    strSql = strSql & " AND (ISNULL(Doc.RefNo1, Doc.RefNo)  = @RefNo) "
                    Command.Parameters.AddWithValue("@RefNo", .Item("RefNo").ToString())
                End If
                If Not IsDBNull(.Item("RefDate")) Then
                    strSql = strSql & " AND (ISNULL(Doc.RefDate1, Doc.RefDate) = @RefDate) "
                    Command.Parameters.AddWithValue("@RefDate", CType(.Item("RefDate"), DateTime).Date)
                End If
                If Not IsDBNull(.Item("AccountID")) Then
                    strSql = strSql & " AND (GL.AccountID = @AccountID) "
                    Command.Parameters.AddWithValue("@AccountID", .Item("AccountID").ToString())
                End If
                ' Every non-aggregated select column, including both ISNULL expressions, must
                ' appear here, or the server rejects the query.
                strSql = strSql & " GROUP BY Doc.DocumentID, GL.GeneralLedgerID, Doc.DocNo, Doc.DocDate, "
                strSql = strSql & " CA.AccountID, CA.AccountName, "
                strSql = strSql & " ISNULL(Doc.RefNo1, Doc.RefNo), "
                strSql = strSql & " ISNULL(Doc.RefDate1,Doc.RefDate)"
                ' With "Y", HAVING keeps only lines whose debit plus credit differs from the
                ' analysed total; debit 100, credit 0 and analysis 90 is kept, while analysis 100
                ' is dropped.
                If .Item("MismatchOnly") = "Y" Then
                    strSql = strSql & " Having AVG(GL.Debit)  + AVG(GL.Credit) <> SUM(ISNULL(GLAnal.Amount,0))"
                End If

            End With

            With Command
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = cnDataBase
            End With
            Adapter.SelectCommand = Command
            Adapter.Fill(DtaSet, "GL")
            cmdView_Click = DtaSet
            DtaSet = Nothing
            Adapter = Nothing
            Command = Nothing
        Catch objError As Exception
            objException = objError
        End Try
        If cnDataBase.State = ConnectionState.Open Then cnDataBase.Close()
        cnDataBase = Nothing
        objDtaBs = Nothing
        DtaSet = Nothing
        Adapter = Nothing
        Command = Nothing
        If Not (objException Is Nothing) Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Replaces the analysis of a ledger line: deletes the old rows for the first row's
    ''' GeneralLedgerID, inserts every row of dstForm's first table, and returns a message on
    ''' success.
    ''' </summary>
    Function cmdSave_Click(ByVal dstForm As DataSet) As String
        'purpose:it save the code
        Dim objException As Exception = Nothing
        Dim cnDataBase As System.Data.SqlClient.SqlConnection
        Dim objDtaBs As New DataBaseAccessSystem
        cnDataBase = objDtaBs.dbConnection
        Dim objTransaction As SqlClient.SqlTransaction
        Dim objCommand As New System.Data.SqlClient.SqlCommand
        ' The delete and all inserts share this transaction, so they either all take effect at
        ' commit or are all undone by the rollback in the Catch.
        objTransaction = cnDataBase.BeginTransaction
        objCommand.Connection = cnDataBase
        objCommand.Transaction = objTransaction
        Dim strError As String
        Try
            Dim strComm As String
            '' delete the Old Analysis
            strComm = " delete faGLAnalysis where GeneralLedgerID  = @GeneralLedgerID"
            objCommand.CommandText = strComm
            ' Only the first row's GeneralLedgerID decides which rows are deleted; an empty table
            ' makes Rows(0) throw, which rolls back and rethrows.
            objCommand.Parameters.AddWithValue("@GeneralLedgerID", dstForm.Tables(0).Rows(0).Item("GeneralLedgerID").ToString())
            objCommand.ExecuteNonQuery()
            ''now insert the records into analysis table
            Dim intCnt As Integer
            Dim objNewDtaRow As DataRow
            For intCnt = 0 To dstForm.Tables(0).Rows.Count - 1
                objNewDtaRow = dstForm.Tables(0).Rows(intCnt)
                strComm = " INSERT INTO  faGLAnalysis(GLAnalysisID,  GeneralLedgerID,  "
                strComm = strComm & "  LobID, CostCenterGroupCode, CostCenterCode, CostCenterGroupName, CostCenterName, "
                strComm = strComm & "  GroupLevel1Code, GroupLevel2Code, GroupLevel1Name, GroupLevel2Name,"
                strComm = strComm & "  Amount ,SeqNo) values("
                ' newid() makes each GLAnalysisID on the server, so input rows need no key of
                ' their own.
                strComm = strComm & " newid()"
                strComm = strComm & ", @GeneralLedgerID"
                strComm = strComm & ", @LobID"
                strComm = strComm & ", @CostCenterGroupCode"
                strComm = strComm & ", @CostCenterCode"
                strComm = strComm & ", @CostCenterGroupName"
                strComm = strComm & ", @CostCenterName"
                strComm = strComm & ", @GroupLevel1Code"
                strComm = strComm & ", @GroupLevel2Code"
                strComm = strComm & ", @GroupLevel1Name"
                strComm = strComm & ", @GroupLevel2Name"
                strComm = strComm & ", @Amount"
                ' SeqNo is the row's position plus one, written as a quoted literal; the third row
                ' gets '3', so numbering follows row order in the table.
                strComm = strComm & ", '" & intCnt + 1 & "'"
                strComm = strComm & ")"
                objCommand.CommandText = strComm
                ' The command still holds @GeneralLedgerID from the delete or the previous row's
                ' parameters, and adding the same names again without clearing would duplicate
                ' them.
                objCommand.Parameters.Clear()
                objCommand.Parameters.AddWithValue("@GeneralLedgerID", objNewDtaRow.Item("GeneralLedgerID").ToString())
                objCommand.Parameters.AddWithValue("@LobID", objNewDtaRow.Item("LobID").ToString())
                objCommand.Parameters.AddWithValue("@CostCenterGroupCode", objNewDtaRow.Item("CostCenterGroupCode").ToString())
                objCommand.Parameters.AddWithValue("@CostCenterCode", objNewDtaRow.Item("CostCenterCode").ToString())
                objCommand.Parameters.AddWithValue("@CostCenterGroupName", objNewDtaRow.Item("CostCenterGroupName").ToString())
                objCommand.Parameters.AddWithValue("@CostCenterName", objNewDtaRow.Item("CostCenterName").ToString())
                objCommand.Parameters.AddWithValue("@GroupLevel1Code", objNewDtaRow.Item("GroupLevel1Code").ToString())
                objCommand.Parameters.AddWithValue("@GroupLevel2Code", objNewDtaRow.Item("GroupLevel2Code").ToString())
                objCommand.Parameters.AddWithValue("@GroupLevel1Name", objNewDtaRow.Item("GroupLevel1Name").ToString())
                objCommand.Parameters.AddWithValue("@GroupLevel2Name", objNewDtaRow.Item("GroupLevel2Name").ToString())
                ' Every value is sent as a string and converted by the server, so Amount "150.5"
                ' becomes the column's type; a DBNull becomes an empty string, not NULL.
                objCommand.Parameters.AddWithValue("@Amount", objNewDtaRow.Item("Amount").ToString())
                objCommand.ExecuteNonQuery()
                objNewDtaRow = Nothing
            Next

            ' The message is set before Commit; if Commit throws, the Catch rolls back and the
            ' rethrow means the caller never receives it.
            cmdSave_Click = " Analysis Updated  Successfully"

            ' Attempt to commit the transaction.
            objTransaction.Commit()
        Catch objError As Exception
            ' Attempt to roll back the transaction.
            objTransaction.Rollback()
            objException = objError
        End Try
        If cnDataBase.State = ConnectionState.Open Then cnDataBase.Close()
        cnDataBase = Nothing
        objDtaBs = Nothing
        objCommand = Nothing
        If Not (objException Is Nothing) Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

End Class
