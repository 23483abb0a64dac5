Imports System.Data.SqlClient
''' <summary>
''' Stages uploaded spreadsheet rows in SQL Server and posts them as accounting vouchers, each call
''' inside a single transaction on its own connection. ValiDate replaces the contents of a staging
''' table with the sheet's rows: faExpense for an empty Type, EmployeeBankUpload otherwise. It then
''' returns those rows joined to the account, line-of-business and cost-center lookups, so codes
''' that do not resolve show up as NULL IDs or names. With an empty Type, cmdPost_Click reads the
''' resolved columns that ValiDate's expense query produces and writes, per employee, a faDocuments
''' header, faGeneralLedger credit and debit lines and faGLAnalysis cost-center splits; with "Bank"
''' or "Salary" it calls a stored procedure instead. Both methods commit only on success, close the
''' connection before returning and rethrow any failure as an ApplicationException.
''' </summary>
Public Class dsLoanDeductionNew


    ''' <summary>
    ''' Posts the uploaded rows and returns a status message. On success it is "Document intserted
    ''' With Entry no: " plus a document number; an imbalance gives a message naming the employee;
    ''' "No document was posted" means no number was produced. Type selects the path: empty builds
    ''' vouchers here from dsExcel's first table, "Bank" and "Salary" hand off to stored procedures,
    ''' and any other value posts nothing. YearID is used as the month-period key; the year key is
    ''' looked up from that period.
    ''' </summary>
    Function cmdPost_Click(ByVal dsExcel As DataSet, ByVal YearID As String, ByVal LocationID As String, ByVal UserID As String, ByVal CompanyID As String, ByVal Type As String) As String


        Dim cmdNew As New SqlCommand
        Dim dataAdapet As New SqlDataAdapter
        Dim dbConnec As New DataBaseAccessSystem()
        Dim sqlConnec As SqlConnection = dbConnec.dbConnection()
        ' Every command below is enlisted in this one transaction, so all vouchers from a call are
        ' kept or discarded together. An unbalanced employee also discards vouchers already
        ' written for earlier employees.
        Dim sqlTrans As SqlTransaction = sqlConnec.BeginTransaction()

        Dim ds As New DataSet
        ' Holds a caught failure so it can be rethrown only after the connection has been closed.
        Dim exception As Exception = Nothing
        Dim MyStr As String
        Dim YearPK As String = ""
        Dim dtMonthFrom, dtMonthUpto As Date
        ' Receives each generated document number and stays Nothing when no branch produced one;
        ' the check after the branches turns that into "No document was posted".
        Dim RefNo As Object = Nothing
        Dim AmountDiff As Decimal = 0
        Dim IsStedManExp As Boolean = False

        Dim iPeriodID As Integer
        Dim isError As Boolean = False
        Dim Result As String

        Try
            If Type = "" Then
                ' Looks up the accounting period by location and by the period key passed in as
                ' YearID. If no row matches, the dates keep the Date default, iPeriodID stays 0
                ' and YearPK stays empty, and these values still flow into numbering and the
                ' header insert.
                MyStr = "Select FromDate,UPTO_DATE,PeriodID,yearpk  from commonthmstr "
                MyStr += " where LocationID=@LocationID  and YearPeriodID=@YearPeriodID"
                With cmdNew
                    .CommandType = CommandType.Text
                    .CommandText = MyStr
                    .Connection = sqlConnec
                    .Transaction = sqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", If(LocationID, ""))
                    .Parameters.AddWithValue("@YearPeriodID", If(YearID, ""))
                End With

                If Not IsNothing(cmdNew.Connection) Then
                    dataAdapet.SelectCommand = cmdNew
                    dataAdapet.Fill(ds, "Month")
                End If

                ' Only the first matching period row is used.
                If ds.Tables("Month").Rows.Count > 0 Then
                    dtMonthFrom = CDate(ds.Tables("Month").Rows(0)("FromDate"))
                    dtMonthUpto = CDate(ds.Tables("Month").Rows(0)("UPTO_DATE"))
                    iPeriodID = CInt(ds.Tables("Month").Rows(0)("PeriodID"))
                    YearPK = ds.Tables("Month").Rows(0)("yearpk").ToString
                End If

                With cmdNew
                    .CommandType = CommandType.Text
                    ' Reads the IsStedManExp switch that chooses the voucher layout below. A
                    ' missing row leaves it False; a ParamValue that CBool cannot convert throws,
                    ' and everything is rolled back.
                    .CommandText = "Select ParamValue From ComParameter Where ParamName='IsStedManExp'"
                    .Connection = sqlConnec
                    .Transaction = sqlTrans
                End With
                If Not IsNothing(cmdNew.Connection) Then
                    dataAdapet.SelectCommand = cmdNew
                    dataAdapet.Fill(ds, "StedManExp")
                End If
                If ds.Tables("StedManExp").Rows.Count > 0 Then
                    IsStedManExp = CBool(ds.Tables("StedManExp").Rows(0)(0))
                End If

                ' False layout: one EEV voucher per employee and main-account pair. Its single
                ' credit line is computed as the sum of all that pair's values, so it balances by
                ' construction unless some rows escape the expense filters.
                If IsStedManExp = False Then

                    ' Distinct employee/main-account pairs, one voucher each; dtSummary lists the
                    ' distinct expense accounts within each pair, and each becomes one debit line.
                    Dim dtEmp As DataTable = dsExcel.Tables(0).DefaultView.ToTable(True, "EmployeeAccountID", "MainAccountID")
                    Dim dtSummary As DataTable = dsExcel.Tables(0).DefaultView.ToTable(True, "ExpenseAccountID", "EmployeeAccountID", "MainAccountID")
                    ' dtDist is the caller's own table, not a copy, so RowFilter changes the
                    ' caller's DefaultView; dtSumDist is reassigned to filtered copies before it
                    ' is used.
                    Dim dtDist As DataTable = dsExcel.Tables(0)
                    Dim dtSumDist As DataTable = dsExcel.Tables(0)
                    For offset As Object = 0 To dtEmp.Rows.Count - 1
                        ' IDs are quoted inside the filter text, so they are compared as strings
                        ' against the column values.
                        dtDist.DefaultView.RowFilter = "EmployeeAccountID='" & dtEmp.Rows(offset).ItemArray(0).ToString & "' And MainAccountID='" & dtEmp.Rows(offset).ItemArray(1).ToString & "' "
                        dtSumDist = dtDist.DefaultView.ToTable()
                        With cmdNew
                            .Parameters.Clear()
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "GenerateFaDocNo"
                            ' The numbering procedure hands back the document number through this
                            ' output parameter, whose size bounds the returned text.
                            Dim ParaNo As SqlParameter = cmdNew.Parameters.Add("@UserDocumentNumber", SqlDbType.VarChar, 20)
                            ParaNo.Direction = ParameterDirection.Output
                            .Connection = sqlConnec
                            .Transaction = sqlTrans
                            .Parameters.Add(New SqlParameter("@DocType", "EEV"))
                            .Parameters.Add(New SqlParameter("@FieldName", "EntryNo"))
                            .Parameters.Add(New SqlParameter("@TableName", "FaDocuments"))
                            .Parameters.Add(New SqlParameter("@YearID", YearPK))
                            .Parameters.Add(New SqlParameter("@LocationID", LocationID))
                            .Parameters.Add(New SqlParameter("@MonthID", YearID))
                            .Parameters.Add(New SqlParameter("@BankCode", ""))
                            ' The date passed for numbering is the period end date, while
                            ' EntryDate in the header is today's date; @MonthID gets the period
                            ' key string and @iMonthID the numeric PeriodID.
                            .Parameters.Add(New SqlParameter("@DocDate", dtMonthUpto))
                            .Parameters.Add(New SqlParameter("@iMonthID", iPeriodID))
                            .ExecuteNonQuery()

                        End With
                        ' Read after ExecuteNonQuery, because output values are filled in only
                        ' once the command has run.
                        RefNo = cmdNew.Parameters("@UserDocumentNumber").Value

                        With cmdNew
                            .CommandType = CommandType.Text
                            ' The GUID is fetched first because its text is reused by the ledger
                            ' lines and by the balance check for this document.
                            .CommandText = "Select NEWID()"
                            .Connection = sqlConnec
                            .Transaction = sqlTrans
                        End With
                        Dim DocumentID As String = cmdNew.ExecuteScalar().ToString


                        MyStr = "INSERT INTO faDocuments  (DocumentID, EntryNo, EntryDate, DocType,"
                        MyStr &= " DueDate, RefNo, Narration, Status, UserID, CompanyID, LocationID, YearID, MonthID, SND_DOC_ID)           "
                        ' EntryNo and RefNo both get the generated number. The status is 'N', and
                        ' the narration comes from the first of the pair's rows.
                        MyStr = MyStr & " values ('" & DocumentID & "','" & RefNo & "','" & Now.Date.ToString("MM/dd/yyyy") & "','EEV', null,'" & RefNo & "',@Narration ,'N',@UserID,@CompanyID ,"
                        MyStr = MyStr & "@LocationID,@YearID,@MonthID, null ) "
                        With cmdNew
                            .Connection = sqlConnec
                            .CommandType = CommandType.Text
                            .CommandText = MyStr
                            .Transaction = sqlTrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@Narration", dtSumDist.Rows(0)("DocNarration").ToString)
                            .Parameters.AddWithValue("@UserID", If(UserID, ""))
                            .Parameters.AddWithValue("@CompanyID", If(CompanyID, ""))
                            .Parameters.AddWithValue("@LocationID", If(LocationID, ""))
                            .Parameters.AddWithValue("@YearID", YearPK)
                            .Parameters.AddWithValue("@MonthID", If(YearID, ""))
                            .ExecuteNonQuery()
                        End With


                        MyStr = " INSERT INTO faGeneralLedger         "
                        MyStr = MyStr & " (GeneralLedgerID, DocumentID, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry,mainAccountID,Debit)         "
                        ' Credit line on the employee account, carrying the sum of Value over all
                        ' of the pair's rows. Example: rows of 100 and 50 on expense X1 and 30 on
                        ' X2 give a credit of 180 with SeqNo '1' and the pair's main account.
                        MyStr = MyStr & "Values (NEwID(),'" & DocumentID & "', " & dtSumDist.Compute("Sum(Value)", "") & ",@AccountType,@AccountID,@LocationID, @Narration, '1', 0,@MainAccountID,0)"
                        With cmdNew
                            .Connection = sqlConnec
                            .CommandType = CommandType.Text
                            .CommandText = MyStr
                            .Transaction = sqlTrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@LocationID", If(LocationID, ""))
                            .Parameters.AddWithValue("@Narration", dtSumDist.Rows(0)("LineNarration").ToString)
                            .Parameters.AddWithValue("@AccountType", dtSumDist.Rows(0)("AccountTypeE").ToString)
                            .Parameters.AddWithValue("@AccountID", dtEmp.Rows(offset).ItemArray(0).ToString)
                            .Parameters.AddWithValue("@MainAccountID", dtSumDist.Rows(0)("MainAccountID").ToString)
                            .ExecuteNonQuery()
                        End With
                        ' iSeq numbers the debit lines from 1 and is copied into each analysis
                        ' row's SeqNo, tying the splits to their ledger line; the first debit
                        ' shares SeqNo 1 with the credit.
                        Dim iSeq As Object = 0
                        For offset1 As Object = 0 To dtSummary.Rows.Count - 1

                            ' Only summary rows of the current employee and main account are
                            ' processed; the others belong to another pair's voucher.
                            If dtSummary.Rows(offset1).ItemArray(1).ToString = dtEmp.Rows(offset).ItemArray(0).ToString And dtSummary.Rows(offset1).ItemArray(2).ToString = dtEmp.Rows(offset).ItemArray(1).ToString Then
                                dtDist.DefaultView.RowFilter = ""
                                ' Narrows the rows to one expense account within the pair; that
                                ' subset yields one debit line and one analysis row per source
                                ' row.
                                dtDist.DefaultView.RowFilter = "EmployeeAccountID='" & dtSummary.Rows(offset1).ItemArray(1).ToString & "' And ExpenseAccountID='" & dtSummary.Rows(offset1).ItemArray(0).ToString & "' And MainAccountID='" & dtSummary.Rows(offset1).ItemArray(2).ToString & "' "
                                dtSumDist = dtDist.DefaultView.ToTable

                                iSeq = iSeq + 1

                                With cmdNew
                                    .CommandType = CommandType.Text
                                    .CommandText = "Select NEWID()"
                                    .Connection = sqlConnec
                                    .Transaction = sqlTrans
                                End With
                                ' This GUID becomes the debit line's GeneralLedgerID, and every
                                ' faGLAnalysis row inserted for that line refers to it.
                                Dim DocuDetID As String = cmdNew.ExecuteScalar().ToString
                                MyStr = " INSERT INTO faGeneralLedger         "
                                MyStr = MyStr & " (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry,mainAccountID) "
                                ' Debit line on the expense account. Continuing the example, X1
                                ' gets 150 at SeqNo 1 and X2 gets 30 at SeqNo 2. Debits leave
                                ' mainAccountID NULL and take AccountType from the expense
                                ' account, whereas the credit uses AccountTypeE.
                                MyStr = MyStr & " Values( '" & DocuDetID & "','" & DocumentID & "', " & dtSumDist.Compute("Sum(Value)", "") & ",0, @AccountType,@AccountID,@LocationID, @Narration, '" & iSeq & "', 0,NULL)"
                                With cmdNew
                                    .Connection = sqlConnec
                                    .CommandType = CommandType.Text
                                    .CommandText = MyStr
                                    .Transaction = sqlTrans
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@LocationID", If(LocationID, ""))
                                    .Parameters.AddWithValue("@Narration", dtSumDist.Rows(0)("LineNarration").ToString)
                                    .Parameters.AddWithValue("@AccountType", dtSumDist.Rows(0)("AccountType").ToString)
                                    .Parameters.AddWithValue("@AccountID", dtSummary.Rows(offset1).ItemArray(0).ToString)
                                    .ExecuteNonQuery()
                                End With

                                Dim i As Object = 0
                                ' One faGLAnalysis row per source row, so X1's 100 and 50 stay as
                                ' two cost-center splits under its 150 debit.
                                For ExpDist As Integer = 0 To dtSumDist.Rows.Count - 1

                                    i = i + 1
                                    'GLID
                                    With cmdNew
                                        .CommandType = CommandType.Text
                                        .CommandText = "Select NEWID()"
                                        .Connection = sqlConnec
                                        .Transaction = sqlTrans
                                    End With
                                    Dim GLAnalysisID As String = cmdNew.ExecuteScalar().ToString


                                    MyStr = " INSERT INTO faGLAnalysis(GLAnalysisID,GeneralLedgerID,LOBID,CostCenterCode,CostCenterGroupCode,CostCenterName,CostCenterGroupName,Amount,SeqNo,GroupLevel1Code,GroupLevel2Code,GroupLevel1Name,GroupLevel2Name) " & _
                                    "Values('" & GLAnalysisID & "','" & DocuDetID & "',@LOBID,@CostCenterCode, @CostCenterGroupCode,@CostCenterName,@CostCenterGroupName," & Val(dtSumDist.Rows(ExpDist)("Value").ToString) & "," & iSeq & ",'','','','')"

                                    With cmdNew
                                        .Connection = sqlConnec
                                        .CommandType = CommandType.Text
                                        .CommandText = MyStr
                                        .Transaction = sqlTrans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@LOBID", dtSumDist.Rows(ExpDist)("LOBID").ToString)
                                        .Parameters.AddWithValue("@CostCenterCode", dtSumDist.Rows(ExpDist)("CostCenterCode").ToString)
                                        .Parameters.AddWithValue("@CostCenterGroupCode", dtSumDist.Rows(ExpDist)("CostCenterGroupCode").ToString)
                                        .Parameters.AddWithValue("@CostCenterName", dtSumDist.Rows(ExpDist)("CostCenter").ToString)
                                        .Parameters.AddWithValue("@CostCenterGroupName", dtSumDist.Rows(ExpDist)("ParentName").ToString)
                                        .ExecuteNonQuery()
                                    End With
                                Next '' Sumdist 

                            End If '' Sundist EmpId = dtsumEMP 
                        Next '' SummaryRow

                        'variance from credit and debit 
                        With cmdNew
                            .CommandType = CommandType.Text
                            ' Sum(Debit-Credit) over this document's lines must be zero: debits of
                            ' 150 and 30 against a credit of 180 give 0. If some of the pair's
                            ' rows matched no expense filter, the debits fall short; for example,
                            ' 150 alone gives -30 and the voucher is rejected.
                            .CommandText = " Select Sum(Debit-Credit) From faGeneralLedger Where DocumentID='" & DocumentID & "'"
                            .Connection = sqlConnec
                            .Transaction = sqlTrans
                        End With
                        AmountDiff = CDec(cmdNew.ExecuteScalar().ToString)
                        If AmountDiff <> 0 Then
                            isError = True
                            Result = "Total Debit and Credit does not Match For the Employee : " & dtSumDist.Rows(0)("EmployeeName").ToString & " And MainAccountName : " & dtSumDist.Rows(0)("MainAccountName").ToString
                            ' Exit Try leaves the Try block at once, skipping both the commit and
                            ' the rollback below. The transaction stays open until the connection
                            ' is closed after End Try, which rolls it back, and Result keeps the
                            ' mismatch message.
                            Exit Try
                        End If
                        ' Clears the filter on the caller's table so its default view shows all
                        ' rows again before the next pair.
                        dtDist.DefaultView.RowFilter = ""

                    Next '' dtemp 

                Else
                    ' True layout: one JVRG voucher per employee, across all of that employee's
                    ' main accounts. Rows with an empty ExpenseAccountID are credit lines, and
                    ' rows with one are debits.
                    Dim dtEmp As DataTable = dsExcel.Tables(0).DefaultView.ToTable(True, "EmployeeAccountID")
                    ' IsNull covers both DBNull and empty text, so dtSummary holds only debit-side
                    ' expense accounts. The filter is cleared straight after so the caller's view
                    ' is not left narrowed.
                    dsExcel.Tables(0).DefaultView.RowFilter = "isNull(ExpenseAccountID,'')<>''"
                    Dim dtSummary As DataTable = dsExcel.Tables(0).DefaultView.ToTable(True, "ExpenseAccountID", "EmployeeAccountID")
                    dsExcel.Tables(0).DefaultView.RowFilter = ""
                    Dim dtDist As DataTable = dsExcel.Tables(0)
                    Dim dtSumDist As DataTable = dsExcel.Tables(0)
                    For offset As Object = 0 To dtEmp.Rows.Count - 1
                        dtDist.DefaultView.RowFilter = "EmployeeAccountID='" & dtEmp.Rows(offset).ItemArray(0).ToString & "'"
                        dtSumDist = dtDist.DefaultView.ToTable()

                        With cmdNew
                            .Parameters.Clear()
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "GenerateFaDocNo"
                            Dim ParaNo As SqlParameter = cmdNew.Parameters.Add("@UserDocumentNumber", SqlDbType.VarChar, 20)
                            ParaNo.Direction = ParameterDirection.Output
                            .Connection = sqlConnec
                            .Transaction = sqlTrans
                            .Parameters.Add(New SqlParameter("@DocType", "EEV"))
                            .Parameters.Add(New SqlParameter("@FieldName", "EntryNo"))
                            .Parameters.Add(New SqlParameter("@TableName", "FaDocuments"))
                            .Parameters.Add(New SqlParameter("@YearID", YearPK))
                            .Parameters.Add(New SqlParameter("@LocationID", LocationID))
                            .Parameters.Add(New SqlParameter("@MonthID", YearID))
                            .Parameters.Add(New SqlParameter("@BankCode", ""))
                            .Parameters.Add(New SqlParameter("@DocDate", dtMonthUpto))
                            .Parameters.Add(New SqlParameter("@iMonthID", iPeriodID))
                            .ExecuteNonQuery()
                        End With
                        RefNo = cmdNew.Parameters("@UserDocumentNumber").Value

                        With cmdNew
                            .CommandType = CommandType.Text
                            .CommandText = "Select NEWID()"
                            .Connection = sqlConnec
                            .Transaction = sqlTrans
                        End With
                        Dim DocumentID As String = cmdNew.ExecuteScalar().ToString


                        MyStr = "INSERT INTO faDocuments  (DocumentID, EntryNo, EntryDate, DocType,"
                        MyStr &= " DueDate, RefNo, Narration, Status, UserID, CompanyID, LocationID, YearID, MonthID, SND_DOC_ID)           "
                        ' Same header as the other layout, except the DocType is 'JVRG'.
                        MyStr = MyStr & " values ('" & DocumentID & "','" & RefNo & "','" & Now.Date.ToString("MM/dd/yyyy") & "','JVRG', null,'" & RefNo & "',@Narration ,'N',@UserID,@CompanyID ,"
                        MyStr = MyStr & "@LocationID,@YearID,@MonthID, null ) "
                        With cmdNew
                            .Connection = sqlConnec
                            .CommandType = CommandType.Text
                            .CommandText = MyStr
                            .Transaction = sqlTrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@Narration", dtSumDist.Rows(0)("DocNarration").ToString)
                            .Parameters.AddWithValue("@UserID", If(UserID, ""))
                            .Parameters.AddWithValue("@CompanyID", If(CompanyID, ""))
                            .Parameters.AddWithValue("@LocationID", If(LocationID, ""))
                            .Parameters.AddWithValue("@YearID", YearPK)
                            .Parameters.AddWithValue("@MonthID", If(YearID, ""))
                            .ExecuteNonQuery()
                        End With
                        ' Each row without an expense account becomes its own credit line, with
                        ' its own Value and main account. Example: credits of 100 on M1 and 80 on
                        ' M2 against expense rows of 120 and 60 give 180 on each side. Here the
                        ' sheet itself must balance, because credits are not derived from the
                        ' debits.
                        dtSumDist.DefaultView.RowFilter = "isnull(ExpenseAccountID,'')=''"
                        For Each drvRow As DataRow In dtSumDist.DefaultView.ToTable.Rows()

                            MyStr = " INSERT INTO faGeneralLedger         "
                            MyStr = MyStr & " (GeneralLedgerID, DocumentID, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry,mainAccountID,Debit)         "
                            MyStr = MyStr & "Values (NEwID(),'" & DocumentID & "', " & drvRow("Value") & ",@AccountType,@AccountID,@LocationID, @Narration, '1', 0,@MainAccountID,0)"
                            With cmdNew
                                .Connection = sqlConnec
                                .CommandType = CommandType.Text
                                .CommandText = MyStr
                                .Transaction = sqlTrans
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@LocationID", If(LocationID, ""))
                                .Parameters.AddWithValue("@Narration", drvRow("LineNarration").ToString)
                                .Parameters.AddWithValue("@AccountType", drvRow("AccountTypeE").ToString)
                                .Parameters.AddWithValue("@AccountID", dtEmp.Rows(offset).ItemArray(0).ToString)
                                .Parameters.AddWithValue("@MainAccountID", drvRow("MainAccountID").ToString)
                                .ExecuteNonQuery()
                            End With

                        Next
                        dtSumDist.DefaultView.RowFilter = ""
                        ' dtSumDist still holds the employee's full row copy until a matching
                        ' summary row replaces it, and the mismatch message below reads its first
                        ' row.
                        Dim iSeq As Object = 0
                        For offset1 As Object = 0 To dtSummary.Rows.Count - 1

                            ' Matches on employee only, because this layout's summary has no
                            ' main-account column.
                            If dtSummary.Rows(offset1).ItemArray(1).ToString = dtEmp.Rows(offset).ItemArray(0).ToString Then
                                dtDist.DefaultView.RowFilter = ""
                                dtDist.DefaultView.RowFilter = "EmployeeAccountID='" & dtSummary.Rows(offset1).ItemArray(1).ToString & "' And ExpenseAccountID='" & dtSummary.Rows(offset1).ItemArray(0).ToString & "'"
                                dtSumDist = dtDist.DefaultView.ToTable

                                iSeq = iSeq + 1

                                With cmdNew
                                    .CommandType = CommandType.Text
                                    .CommandText = "Select NEWID()"
                                    .Connection = sqlConnec
                                    .Transaction = sqlTrans
                                End With
                                Dim DocuDetID As String = cmdNew.ExecuteScalar().ToString
                                MyStr = " INSERT INTO faGeneralLedger         "
                                MyStr = MyStr & " (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry,mainAccountID) "
                                ' Debits are the summed rows of each expense account, as in the
                                ' other layout; credit rows were excluded from dtSummary and never
                                ' reach this loop.
                                MyStr = MyStr & " Values( '" & DocuDetID & "','" & DocumentID & "', " & dtSumDist.Compute("Sum(Value)", "") & ",0, @AccountType,@AccountID,@LocationID, @Narration, '" & iSeq & "', 0,NULL)"
                                With cmdNew
                                    .Connection = sqlConnec
                                    .CommandType = CommandType.Text
                                    .CommandText = MyStr
                                    .Transaction = sqlTrans
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@LocationID", If(LocationID, ""))
                                    .Parameters.AddWithValue("@Narration", dtSumDist.Rows(0)("LineNarration").ToString)
                                    .Parameters.AddWithValue("@AccountType", dtSumDist.Rows(0)("AccountType").ToString)
                                    .Parameters.AddWithValue("@AccountID", dtSummary.Rows(offset1).ItemArray(0).ToString)
                                    .ExecuteNonQuery()
                                End With

                                Dim i As Object = 0
                                For ExpDist As Integer = 0 To dtSumDist.Rows.Count - 1

                                    i = i + 1
                                    'GLID
                                    With cmdNew
                                        .CommandType = CommandType.Text
                                        .CommandText = "Select NEWID()"
                                        .Connection = sqlConnec
                                        .Transaction = sqlTrans
                                    End With
                                    Dim GLAnalysisID As String = cmdNew.ExecuteScalar().ToString


                                    MyStr = " INSERT INTO faGLAnalysis(GLAnalysisID,GeneralLedgerID,LOBID,CostCenterCode,CostCenterGroupCode,CostCenterName,CostCenterGroupName,Amount,SeqNo,GroupLevel1Code,GroupLevel2Code,GroupLevel1Name,GroupLevel2Name) " & _
                                    "Values('" & GLAnalysisID & "','" & DocuDetID & "',@LOBID,@CostCenterCode, @CostCenterGroupCode,@CostCenterName,@CostCenterGroupName," & Val(dtSumDist.Rows(ExpDist)("Value").ToString) & "," & iSeq & ",'','','','')"

                                    With cmdNew
                                        .Connection = sqlConnec
                                        .CommandType = CommandType.Text
                                        .CommandText = MyStr
                                        .Transaction = sqlTrans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@LOBID", dtSumDist.Rows(ExpDist)("LOBID").ToString)
                                        .Parameters.AddWithValue("@CostCenterCode", dtSumDist.Rows(ExpDist)("CostCenterCode").ToString)
                                        .Parameters.AddWithValue("@CostCenterGroupCode", dtSumDist.Rows(ExpDist)("CostCenterGroupCode").ToString)
                                        .Parameters.AddWithValue("@CostCenterName", dtSumDist.Rows(ExpDist)("CostCenter").ToString)
                                        .Parameters.AddWithValue("@CostCenterGroupName", dtSumDist.Rows(ExpDist)("ParentName").ToString)
                                        .ExecuteNonQuery()
                                    End With
                                Next '' Sumdist 

                            End If '' Sundist EmpId = dtsumEMP 
                        Next '' SummaryRow

                        'variance from credit and debit 
                        With cmdNew
                            .CommandType = CommandType.Text
                            ' Same zero-balance rule. The message names only the employee because
                            ' this voucher spans all of that employee's main accounts.
                            .CommandText = " Select Sum(Debit-Credit) From faGeneralLedger Where DocumentID='" & DocumentID & "'"
                            .Connection = sqlConnec
                            .Transaction = sqlTrans
                        End With
                        AmountDiff = CDec(cmdNew.ExecuteScalar().ToString)
                        If AmountDiff <> 0 Then
                            isError = True
                            Result = "Total Debit and Credit does not Match For the Employee : " & dtSumDist.Rows(0)("EmployeeName").ToString
                            ' As above, this leaves the Try block without a commit or rollback,
                            ' and closing the connection afterwards discards the open transaction.
                            Exit Try
                        End If
                        dtDist.DefaultView.RowFilter = ""

                    Next '' dtemp 

                End If
            ElseIf Type = "Bank" Then

                ' The bank path passes only today's date and the first row's remarks, so an empty
                ' sheet fails at Rows(0) and rolls back. "remarks" finds ValiDate's "Remarks"
                ' column because DataTable column lookup ignores case when the name is unique.
                With cmdNew

                    .Parameters.Clear()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[SpFaIndividualBankpaymentUpload]"
                    .Parameters.Add("@Output", SqlDbType.VarChar)
                    .Parameters("@Output").Direction = ParameterDirection.Output
                    ' A variable-length output parameter needs a Size before execution; 8000
                    ' allows the varchar maximum for the returned value, which is reported as the
                    ' entry number.
                    .Parameters("@Output").Size = 8000
                    .Connection = sqlConnec
                    .Transaction = sqlTrans

                    .Parameters.Add(New SqlParameter("@RefDate", Now.Date))
                    .Parameters.Add(New SqlParameter("@remarks", dsExcel.Tables(0).Rows(0)("remarks").ToString))

                    .ExecuteNonQuery()
                    RefNo = .Parameters("@Output").Value
                    isError = False
                    Result = "Document intserted "
                End With

            ElseIf Type = "Salary" Then
                ' Works like the bank path but calls the salary procedure; the "Document intserted
                ' " text is replaced by the final message once RefNo is checked.
                With cmdNew

                    .Parameters.Clear()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[SpFaIndividualSalaryUpload]"
                    .Parameters.Add("@Output", SqlDbType.VarChar)
                    .Parameters("@Output").Direction = ParameterDirection.Output
                    .Parameters("@Output").Size = 8000
                    .Connection = sqlConnec
                    .Transaction = sqlTrans
                    .Parameters.Add(New SqlParameter("@RefDate", Now.Date))
                    .Parameters.Add(New SqlParameter("@remarks", dsExcel.Tables(0).Rows(0)("remarks").ToString))
                    .ExecuteNonQuery()
                    RefNo = .Parameters("@Output").Value
                    isError = False
                    Result = "Document intserted "
                End With
            End If
            ' Covers the cases where no number was produced: a Type other than "", "Bank" or
            ' "Salary", or an empty sheet on the "" path, where no voucher loop runs.
            If isError = False AndAlso RefNo Is Nothing Then
                isError = True
                Result = "No document was posted"
            End If
            If isError = True Then
                sqlTrans.Rollback()
            Else
                ' RefNo holds the last number generated, so with several employees only the final
                ' voucher's entry number is reported.
                Result = "Document intserted With Entry no: " & RefNo.ToString()
                sqlTrans.Commit()
                isError = False
            End If
            cmdNew = Nothing
            sqlTrans = Nothing
        Catch ex As Exception

            ' Any failure, such as an INSERT that cannot run, undoes every voucher from this call.
            ' Result is set here, but the exception is rethrown below, so callers get the
            ' exception rather than this message.
            sqlTrans.Rollback()
            Result = ex.Message
            cmdNew = Nothing
            sqlTrans = Nothing
            exception = ex

        End Try
        ' Runs on every path, including Exit Try; closing the connection ends any transaction
        ' still open on it.
        If sqlConnec.State = ConnectionState.Open Then sqlConnec.Close()
        sqlConnec = Nothing
        dbConnec = Nothing
        ' Wraps the failure with the class name and the name of the method where it was raised,
        ' which may be a data-library method rather than this one. The original exception is not
        ' attached as InnerException.
        If Not (exception Is Nothing) Then _
            Throw New ApplicationException(exception.Message + vbCrLf + TypeName(Me) + ":" + exception.TargetSite.Name)
        exception = Nothing
        Return Result
    End Function

    ''' <summary>
    ''' Replaces a staging table with the sheet's rows and returns them joined to lookup tables, in
    ''' a DataSet table named "Expense". An empty Type stages into faExpense; any other Type, "Bank"
    ''' and "Salary" alike, stages into EmployeeBankUpload. The staged rows are committed and remain
    ''' in the table after the method returns.
    ''' </summary>
    Function ValiDate(ByVal dsExcel As DataSet, ByVal Type As String) As DataSet


        Dim cmdNew As New SqlCommand
        Dim dataAdapet As New SqlDataAdapter
        Dim dbConnec As New DataBaseAccessSystem()
        Dim sqlConnec As SqlConnection = dbConnec.dbConnection()
        Dim sqlTrans As SqlTransaction = sqlConnec.BeginTransaction()

        Dim ds As New DataSet
        Dim exception As Exception = Nothing
        Dim MyStr As String

        Try
            If Type = "" Then
                ' Removes every row in faExpense, so afterwards the table holds just the current
                ' sheet.
                MyStr = " Delete From faExpense "
                With cmdNew
                    .Connection = sqlConnec
                    .CommandType = CommandType.Text
                    .CommandText = MyStr
                    .Transaction = sqlTrans
                    .ExecuteNonQuery()
                End With


                ' Codes and names are trimmed because the lookup joins compare them for equality,
                ' while narrations are stored as given. Value goes through Val, so blank or
                ' non-numeric cells become 0.
                For i As Integer = 0 To dsExcel.Tables(0).Rows.Count - 1
                    MyStr = " INSERT INTO faExpense(ExpenseAccountCode,ExpenseAccountName, MainAccountCode,MainAccountName,EmployeeCode,EmployeeName,LOBCode,CostCenterGroup,CostCenter,Value, DocNarration, LineNarration) " & _
                             " Values (@ExpenseAccountCode,@ExpenseAccountName,@MainAccountCode,@MainAccountName,@EmployeeCode,@EmployeeName,@LOBCode,@CostCenterGroup,@CostCenter,@Value,@DocNarration,@LineNarration)"
                    With cmdNew
                        .Connection = sqlConnec
                        .CommandType = CommandType.Text
                        .CommandText = MyStr
                        .Transaction = sqlTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@ExpenseAccountCode", Trim(dsExcel.Tables(0).Rows(i)("ExpenseAccountCode").ToString))
                        .Parameters.AddWithValue("@ExpenseAccountName", Trim(dsExcel.Tables(0).Rows(i)("ExpenseAccountName").ToString))
                        .Parameters.AddWithValue("@MainAccountCode", Trim(dsExcel.Tables(0).Rows(i)("MainAccountCode").ToString))
                        .Parameters.AddWithValue("@MainAccountName", Trim(dsExcel.Tables(0).Rows(i)("MainAccountName").ToString))
                        .Parameters.AddWithValue("@EmployeeCode", Trim(dsExcel.Tables(0).Rows(i)("EmployeeCode").ToString))
                        .Parameters.AddWithValue("@EmployeeName", Trim(dsExcel.Tables(0).Rows(i)("EmployeeName").ToString))
                        .Parameters.AddWithValue("@LOBCode", Trim(dsExcel.Tables(0).Rows(i)("LOBCode").ToString))
                        .Parameters.AddWithValue("@CostCenterGroup", Trim(dsExcel.Tables(0).Rows(i)("CostCenterGroup").ToString))
                        .Parameters.AddWithValue("@CostCenter", Trim(dsExcel.Tables(0).Rows(i)("CostCenter").ToString))
                        .Parameters.AddWithValue("@Value", Val(dsExcel.Tables(0).Rows(i)("Value").ToString))
                        .Parameters.AddWithValue("@DocNarration", dsExcel.Tables(0).Rows(i)("DocNarration").ToString)
                        .Parameters.AddWithValue("@LineNarration", dsExcel.Tables(0).Rows(i)("LineNarration").ToString)
                        .ExecuteNonQuery()
                    End With
                Next

                ' Resolves each staged row by joins. The expense account is matched by code and
                ' name among non-control accounts, and the main account among control accounts,
                ' cast to text. The employee is matched by code and name, excluding type GLDR, and
                ' the LOB by code. The cost center is matched by name within the CostCenterGroup
                ' code, with its parent group under 'CC'. Left joins keep unmatched rows with NULL
                ' IDs, and these aliases are the columns cmdPost_Click reads on its empty-Type
                ' path.
                MyStr = "Select E.*,FAA.AccountID As ExpenseAccountID,cast(FMA.AccountID as varchar(50)) As MainAccountID,FEA.AccountID As EmployeeAccountID,comlineofbusiness.LOBID, PG.GroupCode CostCenterGroupCode,G.GroupCode CostCenterCode ,FAA.AccountType, FEA.AccountType AccountTypeE, pg.groupName as parentName " & _
                        " From faExpense E " & _
                        " left outer join faChartOfAccounts FAA on FAA.AccountCode=E.ExpenseAccountCode And FAA.AccountName=E.ExpenseAccountName And FAA.isCtrlAccount=0" & _
                        " left outer join faChartOfAccounts FMA on FMA.AccountCode=E.MainAccountCode  And FMA.AccountName=E.MainAccountName And FMA.isCtrlAccount=1" & _
                        " left outer join faChartOfAccounts FEA on FEA.AccountCode=E.EmployeeCode And FEA.AccountName=E.EmployeeName And FEA.Type<>'GLDR' " & _
                        " left outer Join comlineofbusiness on comlineofbusiness.LOBCODE=E.LOBCODE " & _
                        " left outer Join faGroup G on G.GroupName=E.CostCenter and g.groupcode=e.CostCenterGroup and g.isdeleted=0" & _
                        " left outer Join faGroup PG on  PG.ParentCode='CC'   And PG.GroupCode=G.ParentCode and pg.isdeleted=0 "
            Else


                MyStr = " Delete From EmployeeBankUpload "
                With cmdNew
                    .Connection = sqlConnec
                    .CommandType = CommandType.Text
                    .CommandText = MyStr
                    .Transaction = sqlTrans
                    .ExecuteNonQuery()
                End With




                For i As Integer = 0 To dsExcel.Tables(0).Rows.Count - 1
                    ' Rows with a blank Bank Code are skipped, so blank sheet lines are not
                    ' staged.
                    If Trim(dsExcel.Tables(0).Rows(i)("Bank Code").ToString) <> "" Then
                        MyStr = " INSERT INTO EmployeeBankUpload(Bank_ID,MAINGL_ID,EMP_ID,Amt,CHQ_No,CHQ_Dt,Doc_narr,Line_Narr) " & _
                                 "  Values (@BankID,@MainGLID,@EmpID,@Amt,@ChqNo,@ChqDt,@DocNarr,@LineNarr)"
                        With cmdNew
                            .Connection = sqlConnec
                            .CommandType = CommandType.Text
                            .CommandText = MyStr
                            .Transaction = sqlTrans
                            .Parameters.Clear()
                            ' Amount and Cheque Date go in as trimmed strings with no conversion
                            ' here; Mode is stored as Doc_narr and Remarks as Line_Narr.
                            .Parameters.AddWithValue("@BankID", Trim(dsExcel.Tables(0).Rows(i)("Bank Code").ToString))
                            .Parameters.AddWithValue("@MainGLID", Trim(dsExcel.Tables(0).Rows(i)("Main A/C Code").ToString))
                            .Parameters.AddWithValue("@EmpID", Trim(dsExcel.Tables(0).Rows(i)("Employee Code").ToString))
                            .Parameters.AddWithValue("@Amt", Trim(dsExcel.Tables(0).Rows(i)("Amount").ToString))
                            .Parameters.AddWithValue("@ChqNo", Trim(dsExcel.Tables(0).Rows(i)("Cheque No").ToString))
                            .Parameters.AddWithValue("@ChqDt", Trim(dsExcel.Tables(0).Rows(i)("Cheque Date").ToString))
                            .Parameters.AddWithValue("@DocNarr", dsExcel.Tables(0).Rows(i)("Mode").ToString)
                            .Parameters.AddWithValue("@LineNarr", dsExcel.Tables(0).Rows(i)("Remarks").ToString)
                            .ExecuteNonQuery()
                        End With
                    End If
                Next

                ' Returns the staged rows under the sheet's own header names, plus account names
                ' found by code. Bank and main account are matched by code alone, and the employee
                ' by code within AccountType 'EMPL'. An unknown code leaves its name NULL.
                MyStr = "Select Bank_ID [Bank Code],faChartOfAccounts.AccountName [Bank Name], MAINGL_ID [Main A/C Code] ,mainAcc.AccountName [Main A/C Name], EMP_ID [Employee Code],Emp.accountname [Employee Name], Amt Amount,CHQ_No [Cheque No],CHQ_Dt [Cheque Date],Doc_narr Mode,Line_Narr Remarks From EmployeeBankUpload " & _
                        " Left join faChartOfAccounts as mainAcc on EmployeeBankUpload.maingl_id=mainAcc.AccountCode " & _
                        "  Left join faChartOfAccounts on EmployeeBankUpload.bank_id=faChartOfAccounts.AccountCode " & _
                        " Left join faChartOfAccounts as Emp on EmployeeBankUpload.emp_id=emp.AccountCode and emp.AccountType='EMPL'  "
            End If
            With cmdNew
                .CommandType = CommandType.Text
                .CommandText = MyStr
                .Connection = sqlConnec
                .Transaction = sqlTrans
            End With
            ' The final query runs on the same connection and transaction, so it sees the rows
            ' just inserted before they are committed.
            If Not IsNothing(cmdNew.Connection) Then
                dataAdapet.SelectCommand = cmdNew
                dataAdapet.Fill(ds, "Expense")
            End If
            ValiDate = ds
            ' The commit comes after the fill, so a failed query also discards the delete and the
            ' inserts.
            sqlTrans.Commit()
        Catch ex As Exception
            ' This Nothing is never seen by a caller, because the exception is rethrown once the
            ' connection has been closed.
            ValiDate = Nothing
            sqlTrans.Rollback()
            cmdNew = Nothing
            sqlTrans = Nothing
            exception = ex

        End Try
        ' Closes the connection on both the success and failure paths before any rethrow.
        If sqlConnec.State = ConnectionState.Open Then sqlConnec.Close()
        sqlConnec = Nothing
        dbConnec = Nothing
        If Not (exception Is Nothing) Then _
            Throw New ApplicationException(exception.Message + vbCrLf + TypeName(Me) + ":" + exception.TargetSite.Name)
        exception = Nothing

    End Function

End Class
