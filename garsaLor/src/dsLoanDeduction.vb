' Posts monthly staff loan deductions as a journal document and supplies the lookups the posting
' screen needs. frmLoanDed_Load returns the unlocked years and all months of the location whose
' AccountCode is 'HDOF'. ValiDate returns any loan deduction document already dated at the chosen
' month's end. cmdPost_Click turns a table of account codes and amounts into one faDocuments row
' and balancing faGeneralLedger rows inside a single transaction. Each of these three methods gets
' its own connection from DataBaseAccessSystem and resolves the same location first; on failure it
' closes the connection and raises an ApplicationException with the message, the class name and
' the failing method's name.
Imports system.data.sqlClient
Imports system.Data
Imports VB = Microsoft.VisualBasic
Public Class dsLoanDeduction

    ''' <summary>
    ''' Returns a DataSet with a "Year" table (YearID, Name) of unlocked years and a "Month" table
    ''' (MonthID, Name, yearID) of the location's months. The yearID column lets a caller filter the
    ''' months by the chosen year.
    ''' </summary>
    Public Function frmLoanDed_Load() As DataSet
        Dim DBA As New DataBaseAccessSystem
        Dim cmdtemp As New SqlCommand
        Dim mySQLAdapter As SqlDataAdapter
        mySQLAdapter = New SqlDataAdapter
        Dim myConnection As SqlConnection
        ' ExecuteScalar below needs an open connection, so dbConnection is expected to return one
        ' already open; Fill leaves an open connection open.
        myConnection = DBA.dbConnection()

        Dim dsTemp As New DataSet
        Dim MyError As Exception = Nothing

        Try
            Dim StrLocationID, StrSQL As String

            '------Location----------
            StrSQL = "Select LocationID from comlocmstr Where AccountCode='HDOF'"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                ' ExecuteScalar gives Nothing when no location has this code, and ToString then
                ' throws, sending control to the Catch.
                StrLocationID = .ExecuteScalar.ToString
            End With


            'Getting Year
            StrSQL = "Select YearPK as YearID, Name from comYearmstr where LocationID=@LocationID and Locked='N'"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                ' The @LocationID parameter added here stays on the command and is reused by the
                ' Month query below, which is why that query adds no parameters of its own.
                .Parameters.AddWithValue("@LocationID", StrLocationID)
            End With

            If IsNothing(cmdtemp.Connection) = False Then
                mySQLAdapter.SelectCommand = cmdtemp
                mySQLAdapter.Fill(dsTemp, "Year")
            End If
            'Getting Month
            StrSQL = "Select YearPerioDID as MonthID, Name,yearpk as yearID  from commonthmstr where LocationID=@LocationID"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
            End With

            If IsNothing(cmdtemp.Connection) = False Then
                mySQLAdapter.SelectCommand = cmdtemp
                mySQLAdapter.Fill(dsTemp, "Month")
            End If
            frmLoanDed_Load = dsTemp

            cmdtemp = Nothing
            mySQLAdapter = Nothing

        Catch ex As Exception
            cmdtemp = Nothing
            mySQLAdapter = Nothing
            MyError = ex
            frmLoanDed_Load = Nothing
        End Try
        ' Runs after both the normal and the failing path, so the connection is closed before any
        ' error is raised again.
        If myConnection.State = ConnectionState.Open Then
            myConnection.Close()
        End If
        myConnection = Nothing
        DBA = Nothing
        If MyError IsNot Nothing Then
            ' The raised exception carries only the text, the class name from TypeName(Me) and the
            ' name of the method that threw (TargetSite), not the original exception object.
            Throw New ApplicationException(MyError.Message & vbCrLf & TypeName(Me) & ":" & MyError.TargetSite.Name)
        End If
        MyError = Nothing
    End Function


    ''' <summary>
    ''' Expects dsExcel.Tables(0) to hold one row per employee, with the account code in column 0
    ''' and the deduction amount in column 2. Each row becomes a credit line on its employee
    ''' account, and one debit line for the total goes to the staff loan recovery account, all under
    ''' a new JVRG document. The returned text names the entry number.
    ''' </summary>
    Public Function cmdPost_Click(ByVal dsExcel As DataSet, ByVal StrYearID As String, ByVal StrMonthID As String) As String
        Dim DBA As New DataBaseAccessSystem
        Dim cmdtemp As New SqlCommand
        Dim mySQLAdapter As SqlDataAdapter
        mySQLAdapter = New SqlDataAdapter
        Dim myConnection As SqlConnection
        myConnection = DBA.dbConnection()
        Dim dTran As SqlTransaction
        ' BeginTransaction needs an open connection. Every command below is bound to dTran because
        ' SqlClient will not run a command on a connection with a pending transaction unless the
        ' command carries that transaction.
        dTran = myConnection.BeginTransaction()
        ' Holds the columns added to the caller's table so the Catch can remove them and hand
        ' dsExcel back with the columns it arrived with.
        Dim dcAdded As New System.Collections.Generic.List(Of DataColumn)

        Dim dsTemp As New DataSet
        Dim MyError As Exception = Nothing

        Try


            Dim strLocationID, StrSQL, StrGuID As String
            Dim intEntrNumber As Integer

            '------Location----------
            StrSQL = "Select LocationID from comlocmstr Where AccountCode='HDOF'"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                .Transaction = dTran
                strLocationID = .ExecuteScalar.ToString
            End With


            'Month Dates
            Dim dtFromDate, dtToDate As Date
            Dim intMonthID As Integer
            StrSQL = "Select FromDate,UPTO_DATE,PeriodID  from commonthmstr "
            StrSQL += " where LocationID=@LocationID and YEarPK=@YearID and YearPeriodID=@MonthID"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                .Transaction = dTran
                .Parameters.AddWithValue("@LocationID", strLocationID)
                ' If() turns a Nothing year or month ID into an empty string, so each parameter
                ' always has a value to send.
                .Parameters.AddWithValue("@YearID", If(StrYearID, ""))
                .Parameters.AddWithValue("@MonthID", If(StrMonthID, ""))
            End With

            If IsNothing(cmdtemp.Connection) = False Then
                mySQLAdapter.SelectCommand = cmdtemp
                mySQLAdapter.Fill(dsTemp, "Month")
            End If
            ' When the year and month match no row, the three variables keep their defaults
            ' (Date's minimum value and 0), and those are what the document number and dates below
            ' receive.
            If dsTemp.Tables("Month").Rows.Count > 0 Then
                dtFromDate = dsTemp.Tables("Month").Rows(0).Item("FromDate")
                dtToDate = dsTemp.Tables("Month").Rows(0).Item("UPTO_DATE")
                intMonthID = dsTemp.Tables("Month").Rows(0).Item("PeriodID")
            End If
            '-----------------------

            '-------Entry Number------
            With cmdtemp
                ' Clears the month query's parameters because the stored procedure is called with
                ' its own set, which includes fresh @LocationID, @YearID and @MonthID entries.
                .Parameters.Clear()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "GenerateFaDocNo"
                Dim paraLocID As SqlParameter = cmdtemp.Parameters.Add("@UserDocumentNumber", SqlDbType.VarChar, 20)
                ' The generated number comes back through this output parameter. The procedure is
                ' given the document type, the target table and field, the period, and the month's
                ' end date as the document date.
                paraLocID.Direction = ParameterDirection.Output
                .Connection = myConnection
                .Transaction = dTran
                .Parameters.Add(New SqlParameter("@DocType", "JVRG"))
                .Parameters.Add(New SqlParameter("@FieldName", "EntryNo"))
                .Parameters.Add(New SqlParameter("@TableName", "FaDocuments"))
                .Parameters.Add(New SqlParameter("@YearID", StrYearID))
                .Parameters.Add(New SqlParameter("@LocationID", strLocationID))
                .Parameters.Add(New SqlParameter("@MonthID", StrMonthID))
                .Parameters.Add(New SqlParameter("@BankCode", ""))
                .Parameters.Add(New SqlParameter("@DocDate", dtToDate))
                .Parameters.Add(New SqlParameter("@iMonthID", intMonthID))
                .ExecuteNonQuery()
                ' The VarChar output is converted to Integer here, so a value that is not a number
                ' raises an InvalidCastException and the whole post is rolled back.
                intEntrNumber = .Parameters("@UserDocumentNumber").Value
            End With
            '-----------------------------
            Dim dcMAinAccountID, dcStaffLoanRecoveryID As DataColumn

            ' A column added with a DefaultValue puts that value into every existing row. Each
            ' employee row therefore carries the staff loan account ID for the mainAccountID of
            ' its ledger line.
            dcMAinAccountID = New DataColumn
            dcMAinAccountID.ColumnName = "MainAccID"
            StrSQL = "Select AccountID from fachartofAccounts where accountname = 'Staff loan'"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                .Transaction = dTran
                dcMAinAccountID.DefaultValue = .ExecuteScalar.ToString
            End With
            ' These columns are added to the caller's own table, so posting the same DataSet
            ' again after a successful post fails on a duplicate column name.
            dsExcel.Tables(0).Columns.Add(dcMAinAccountID)
            dcAdded.Add(dcMAinAccountID)

            dcStaffLoanRecoveryID = New DataColumn
            dcStaffLoanRecoveryID.ColumnName = "StaffloanRecoveryID"
            StrSQL = "Select AccountID from fachartofAccounts where accountname = 'Staff loan recovery'"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                .Transaction = dTran
                dcStaffLoanRecoveryID.DefaultValue = .ExecuteScalar.ToString
            End With
            ' Same default mechanism: every row gets the recovery account ID, and the closing
            ' debit line reads it from the first row.
            dsExcel.Tables(0).Columns.Add(dcStaffLoanRecoveryID)
            dcAdded.Add(dcStaffLoanRecoveryID)

            Dim dcAccID As New DataColumn
            dcAccID.ColumnName = "Acc_ID"
            dsExcel.Tables(0).Columns.Add(dcAccID)
            dcAdded.Add(dcAccID)
            ' Resolves each row's account code to an AccountID and stores it in Acc_ID; the code
            ' must match exactly one account.
            For intCount As Integer = 0 To dsExcel.Tables(0).Rows.Count - 1
                StrSQL = "Select AccountID from fachartofaccounts where AccountCode=@AccountCode"
                With cmdtemp
                    .CommandType = CommandType.Text
                    .CommandText = StrSQL
                    .Connection = myConnection
                    .Transaction = dTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@AccountCode", dsExcel.Tables(0).Rows(intCount).Item(0).ToString)
                    If IsNothing(.Connection) = False Then
                        mySQLAdapter.SelectCommand = cmdtemp
                        ' Clearing the DataSet first drops the previous row's result, so Rows(0)
                        ' below is this row's match. It also empties the Month table, which has
                        ' already been read.
                        dsTemp.Clear()
                        mySQLAdapter.Fill(dsTemp, "AccountID")
                    End If
                End With
                ' Zero matches and several matches both abort the post. The Throw lands in the
                ' Catch, which removes the added columns and rolls back, so nothing is written for
                ' any row.
                If dsTemp.Tables("AccountID").Rows.Count = 0 Then
                    Throw New ApplicationException("Please check the AccountCode " & dsExcel.Tables(0).Rows(intCount).Item(0).ToString)
                ElseIf dsTemp.Tables("AccountID").Rows.Count > 1 Then
                    Throw New ApplicationException("Please check the AccountCode  " & dsExcel.Tables(0).Rows(intCount).Item(0).ToString)
                End If
                dsExcel.Tables(0).Rows(intCount).Item("Acc_ID") = dsTemp.Tables("AccountID").Rows(0).Item(0).ToString

            Next

            '-------Getting Gu ID -----
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = "Select NEWID()"
                .Connection = myConnection
                .Transaction = dTran
                ' The document key is fetched from the server first so the document insert and
                ' every ledger insert can share it.
                StrGuID = .ExecuteScalar.ToString
            End With
            '---------
            '-----Inserting into Documents---------------
            StrSQL = "INSERT INTO faDocuments  (DocumentID, EntryNo, EntryDate, DocType,"
            StrSQL += " DueDate, RefNo, Narration, Status, UserID, CompanyID, LocationID, YearID, MonthID, SND_DOC_ID)           "
            ' EntryNo and RefNo both get the generated number, EntryDate is the month's end date
            ' as month/day/year text, and Status is 'N'. The narration is 'Loan Deduction ' plus
            ' the full month name, a hyphen and the year of that date. ValiDate later searches on
            ' these same values.
            StrSQL += " values ('" & StrGuID & "','" & intEntrNumber & "','" & dtToDate.ToString("MM/dd/yyyy") & "','JVRG', null,'" & intEntrNumber & "','Loan Deduction " & MonthName(Month(dtToDate), False) & "-" & Year(dtToDate).ToString & "' ,'N','MAINSH','EEA43B6A-B2AD-11D7-92FA-0050BA8C68AC' ,"
            StrSQL += "@LocationID,@YearID,@MonthID, null ) "

            With cmdtemp
                .Connection = myConnection
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Transaction = dTran
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", strLocationID)
                .Parameters.AddWithValue("@YearID", If(StrYearID, ""))
                .Parameters.AddWithValue("@MonthID", If(StrMonthID, ""))
                .ExecuteNonQuery()
            End With
            '------------------------
            Dim dRow As DataRow
            Dim mnyAmount As Decimal

            ' One credit line per row: Debit 0, Credit from column 2, AccountType 'EMPL',
            ' AccountID from Acc_ID and mainAccountID from MainAccID.
            For intCount As Integer = 0 To dsExcel.Tables(0).Rows.Count - 1
                dRow = dsExcel.Tables(0).Rows(intCount)
                StrSQL = " INSERT INTO faGeneralLedger         "
                StrSQL += " (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry,mainAccountID) "
                StrSQL += " Values( NEwID(),'" & StrGuID & "', 0,@Credit, 'EMPL','" & dRow.Item("Acc_ID").ToString & "',@LocationID, '', '1', 0,'" & dRow.Item("MainAccID").ToString & "')"
                cmdtemp.Parameters.Clear()
                cmdtemp.Parameters.AddWithValue("@Credit", dRow.Item(2))
                cmdtemp.Parameters.AddWithValue("@LocationID", strLocationID)
                dRow = Nothing
                With cmdtemp
                    .Connection = myConnection
                    .CommandType = CommandType.Text
                    .CommandText = StrSQL
                    .Transaction = dTran
                    .ExecuteNonQuery()

                End With
                ' Running total for the balancing debit. For amounts 100 and 250, the two credit
                ' lines sum to 350, which becomes the single debit below. Column 2 must hold
                ' numbers for this addition to succeed.
                mnyAmount = mnyAmount + dsExcel.Tables(0).Rows(intCount).Item(2)

            Next
            StrSQL = " INSERT INTO faGeneralLedger         "
            StrSQL += " (GeneralLedgerID, DocumentID, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry,mainAccountID,Debit)         "
            ' Rows(0) needs at least one input row. With an empty table the loops do nothing and
            ' this line throws, which rolls back the document insert.
            StrSQL += "Values (NEwID(),'" & StrGuID & "', 0,'GLDR','" & dsExcel.Tables(0).Rows(0).Item("StaffloanRecoveryID").ToString & "',@LocationID, '', '1', 0,NULL,@Debit)"
            With cmdtemp
                .Connection = myConnection
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Transaction = dTran
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", strLocationID)
                ' The debit equals the sum of all credits, so the document balances.
                .Parameters.AddWithValue("@Debit", mnyAmount)
                .ExecuteNonQuery()

            End With
            ' Set before Commit; if Commit throws, the Catch replaces it with the error text and
            ' the error is raised.
            cmdPost_Click = "Document intserted With Entry no: " & intEntrNumber.ToString

            dTran.Commit()
            cmdtemp = Nothing
            dTran = Nothing
        Catch ex As Exception
            ' Removing the added columns lets a failed post be tried again with the same DataSet.
            For Each dcTemp As DataColumn In dcAdded
                dsExcel.Tables(0).Columns.Remove(dcTemp)
            Next
            ' Discards the document and any ledger lines written so far in this transaction.
            dTran.Rollback()
            cmdPost_Click = ex.Message
            cmdtemp = Nothing
            dTran = Nothing
            MyError = ex
        End Try
        If myConnection.State = ConnectionState.Open Then
            myConnection.Close()
        End If
        myConnection = Nothing
        DBA = Nothing
        If Not MyError Is Nothing Then
            Throw New ApplicationException(MyError.Message & vbCrLf & TypeName(Me) & ":" & MyError.TargetSite.Name)
        End If
        MyError = Nothing
    End Function


    ''' <summary>
    ''' Returns the AccountID for an account code. When the lookup fails, it shows the error in a
    ''' message box and returns the error text instead of raising it. No matching account is one
    ''' such failure: ExecuteScalar gives Nothing and ToString throws. The Finally closes the
    ''' connection on every return path.
    ''' </summary>
    Public Function FindAccountID(ByVal StrAccountCode As String) As String
        Dim DBA As New DataBaseAccessSystem
        Dim cmdtemp As New SqlCommand
        Dim mySQLAdapter As New SqlDataAdapter
        Dim myConnection As SqlConnection
        myConnection = DBA.dbConnection()
        Dim MyError As Exception = Nothing
        Try
            Dim StrSQL, StrAccountID As String

            StrSQL = "Select AccountID from fachartofaccounts where AccountCode=@AccountCode"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                .Parameters.AddWithValue("@AccountCode", If(StrAccountCode, ""))
                StrAccountID = .ExecuteScalar.ToString
            End With

            If IsDBNull(StrAccountID) = False Then
                Return StrAccountID
            Else
                Return ""
            End If


        Catch ex As Exception

            MsgBox(ex.Message)
            Return ex.Message
        Finally
            myConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataSet whose "Document" table lists EntryNo and EntryDate of JVRG documents dated
    ''' at the chosen month's end, with status V, S or N and a narration starting 'Loan Deduction'.
    ''' These match how cmdPost_Click writes its documents, so a non-empty table means the month
    ''' already has such a posting.
    ''' </summary>
    Public Function ValiDate(ByVal StrYearID As String, ByVal StrMonthID As String) As DataSet
        Dim DBA As New DataBaseAccessSystem
        Dim cmdtemp As New SqlCommand
        Dim mySQLAdapter As SqlDataAdapter
        mySQLAdapter = New SqlDataAdapter
        Dim myConnection As SqlConnection
        myConnection = DBA.dbConnection()
        Dim dTran As SqlTransaction
        dTran = myConnection.BeginTransaction()

        Dim dsTemp As New DataSet
        Dim MyError As Exception = Nothing
        Dim dsTemp1 As New DataSet

        Try
            Dim strLocationID, StrSQL As String

            '------Location----------
            StrSQL = "Select LocationID from comlocmstr Where AccountCode='HDOF'"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                .Transaction = dTran
                strLocationID = .ExecuteScalar.ToString
            End With

            'Month Dates
            Dim dtFromDate, dtToDate As Date
            Dim intMonthID As Integer
            StrSQL = "Select FromDate,UPTO_DATE,PeriodID  from commonthmstr "
            StrSQL += " where LocationID=@LocationID and YEarPK=@YearID and YearPeriodID=@MonthID"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                .Transaction = dTran
                .Parameters.AddWithValue("@LocationID", strLocationID)
                .Parameters.AddWithValue("@YearID", If(StrYearID, ""))
                .Parameters.AddWithValue("@MonthID", If(StrMonthID, ""))
            End With

            If IsNothing(cmdtemp.Connection) = False Then
                mySQLAdapter.SelectCommand = cmdtemp
                mySQLAdapter.Fill(dsTemp, "Month")
            End If
            ' If the period is not found, dtToDate stays at Date's minimum value and the document
            ' search below uses that date.
            If dsTemp.Tables("Month").Rows.Count > 0 Then
                dtFromDate = dsTemp.Tables("Month").Rows(0).Item("FromDate")
                dtToDate = dsTemp.Tables("Month").Rows(0).Item("UPTO_DATE")
                intMonthID = dsTemp.Tables("Month").Rows(0).Item("PeriodID")
            End If
            '-----------------------

            StrSQL = "Select EntryNo, EntryDate from fadocuments where DocType='JVRG' AND EntryDate='" & dtToDate.ToString("MM/dd/yyyy") & "' "
            StrSQL += "AND Status in ('V','S','N') AND Narration like 'Loan Deduction%'"
            With cmdtemp
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
                .Transaction = dTran
            End With

            If IsNothing(cmdtemp.Connection) = False Then
                mySQLAdapter.SelectCommand = cmdtemp

                mySQLAdapter.Fill(dsTemp1, "Document")
            End If

            ' Nothing is written here, so Commit only ends the transaction.
            dTran.Commit()

        Catch ex As Exception
            ' On failure the result is dropped, and the error raised below reaches the caller
            ' instead of a DataSet.
            dsTemp1 = Nothing
            dTran.Rollback()
            cmdtemp = Nothing
            dTran = Nothing
            MyError = ex
        End Try
        If myConnection.State = ConnectionState.Open Then
            myConnection.Close()
        End If
        myConnection = Nothing
        DBA = Nothing
        If Not MyError Is Nothing Then
            Throw New ApplicationException(MyError.Message & vbCrLf & TypeName(Me) & ":" & MyError.TargetSite.Name)
        End If
        MyError = Nothing
        Return dsTemp1
    End Function
End Class
