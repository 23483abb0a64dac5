''' <summary>
''' Serves a cheque-printing screen with data from SQL Server: bank accounts from the chart of
''' accounts, cheque lines for a date range, and the adjustment details, address and next cheque
''' number for one document. Each public method creates its own DataBaseAccessSystem, takes its
''' connection, runs text commands through a SqlCommand, closes the connection and rethrows any
''' caught error as an ApplicationException. Input usually arrives as the first row of the first
''' table of a DataSet built by the caller. Cheque numbers are kept per bank branch in
''' LastChequeNumber. GetAdjustmentDetails advances that number inside a transaction. The two update
''' methods change a stored number only if it still matches the value the caller last saw.
''' </summary>
Public Class dsFaChequePrint
    ''' <summary>
    ''' Lists the accounts whose accounttype is BANK in a table named Bank, with AccountID cast to
    ''' varchar so the ID column comes back as text. On failure it throws instead of returning.
    ''' </summary>
    Public Function GetBankDetails() As DataSet
        Dim conAdmin As SqlClient.SqlConnection
        Dim oDbAccess As New DataBaseAccessSystem
        conAdmin = oDbAccess.dbConnection
        Dim strSQL As String
        Dim cmdAdmin As New SqlClient.SqlCommand
        Dim dstBankDetails As New DataSet
        Dim dadAdmin As New SqlClient.SqlDataAdapter
        ' excError is also the Catch variable, so after End Try it is Nothing on success and holds
        ' the caught exception otherwise. The cleanup below uses it to decide whether to throw.
        Dim excError As Exception = Nothing

        Try
            strSQL = "select cast(AccountID as varchar(50)) as AccountID, AccountCode, AccountName from "
            strSQL &= "fachartofaccounts where accounttype= 'BANK'"
            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = strSQL
            End With
            If Not IsNothing(cmdAdmin.Connection) Then
                dadAdmin.SelectCommand = cmdAdmin
                dadAdmin.Fill(dstBankDetails, "Bank")
            End If
            ' The success path closes the connection and returns from inside the Try, so the
            ' cleanup below runs only after a caught exception.
            If conAdmin.State = ConnectionState.Open Then conAdmin.Close()
            Return dstBankDetails
        Catch excError
        End Try

        If conAdmin.State = ConnectionState.Open Then conAdmin.Close()
        conAdmin = Nothing
        dadAdmin = Nothing
        cmdAdmin = Nothing
        oDbAccess = Nothing
        dstBankDetails = Nothing
        If Not excError Is Nothing Then
            ' The wrapped message joins the original message, a line break, the class name and the
            ' name of the method where the error arose, so the caller sees where it failed but
            ' receives a new exception type.
            Throw New ApplicationException(excError.Message & vbCrLf & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing
    End Function
    ''' <summary>
    ''' Returns cheque rows in a table named BankCheque for the criteria in the first row of
    ''' dstForm. That row must have Fdate, Todate, BankBranchID, RePrint and VoucherNo columns, or
    ''' the indexing throws and is rethrown.
    ''' </summary>
    Public Function GetBankChequeDetails(ByVal dstForm As DataSet) As DataSet
        Dim conAdmin As SqlClient.SqlConnection
        Dim oDbAccess As New DataBaseAccessSystem
        conAdmin = oDbAccess.dbConnection
        Dim strSQL As String
        Dim cmdAdmin As New SqlClient.SqlCommand
        Dim dstBankCheque As New DataSet
        Dim dadAdmin As New SqlClient.SqlDataAdapter
        Dim excError As Exception = Nothing
        Dim dtrUser As DataRow

        Try

            dtrUser = dstForm.Tables(0).Rows(0)
            ' The stored procedure is called as a text batch with named parameters, which is why
            ' CommandType stays Text.
            strSQL = " SpFaGetBankChequeDetailsForChequePrint @Fdate,@Todate,@BankBranchID,@RePrint,@VoucherNo"
            With cmdAdmin.Parameters
                ' Dates are sent as fixed month/day/year text, whatever the client's culture is.
                .AddWithValue("@Fdate", CDate(dtrUser("Fdate")).ToString("MM/dd/yyyy"))
                .AddWithValue("@Todate", CDate(dtrUser("Todate")).ToString("MM/dd/yyyy"))
                .AddWithValue("@BankBranchID", Convert.ToString(dtrUser("BankBranchID")))
                ' The boolean RePrint flag becomes the one-letter code Y or N passed to the
                ' procedure.
                .AddWithValue("@RePrint", IIf(CBool(dtrUser("RePrint")) = True, "Y", "N"))
                .AddWithValue("@VoucherNo", Convert.ToString(dtrUser("VoucherNo")))
            End With
            dtrUser = Nothing
            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = strSQL
            End With
            If Not IsNothing(cmdAdmin.Connection) Then
                dadAdmin.SelectCommand = cmdAdmin
                dadAdmin.Fill(dstBankCheque, "BankCheque")
            End If
        Catch excError
        End Try
        If conAdmin.State = ConnectionState.Open Then conAdmin.Close()
        conAdmin = Nothing
        dadAdmin = Nothing
        cmdAdmin = Nothing
        oDbAccess = Nothing
        ' Assigning to the function name keeps a reference to the filled DataSet before the local
        ' is set to Nothing, so the result still reaches the caller.
        GetBankChequeDetails = dstBankCheque
        dstBankCheque = Nothing
        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & vbCrLf & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing
        Return GetBankChequeDetails
    End Function
    ''' <summary>
    ''' For one document, inside a single transaction, this method loads the adjustment details and
    ''' the head-office address. It then advances the bank branch's last cheque number by one, reads
    ''' it back zero-padded, and stamps it on the BankDtls row as printed. The tables
    ''' AdjustmentDetails, Address and faBankBranchMstr are returned together.
    ''' </summary>
    Public Function GetAdjustmentDetails(ByVal strDocumentID As String, ByVal strBankID As String, ByVal strBankDtlsID As String) As DataSet
        Dim conAdmin As SqlClient.SqlConnection
        Dim oDbAccess As New DataBaseAccessSystem
        conAdmin = oDbAccess.dbConnection
        Dim strSQL As String
        Dim cmdAdmin As New SqlClient.SqlCommand
        Dim dstBankCheque As New DataSet
        Dim dadAdmin As New SqlClient.SqlDataAdapter
        Dim excError As Exception = Nothing
        ' BeginTransaction needs an open connection, so this relies on dbConnection handing back
        ' one that is already open. Every command below is enlisted in this transaction.
        Dim sqlTrans As SqlClient.SqlTransaction = conAdmin.BeginTransaction
        Dim strDt As String
        Dim strNewChequeNumber As String
        Dim dtrUser As DataRow

        Try
            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = "spFaGetAdjDetailsForChequePrint @DocumentID"
                ' Parameters are cleared before each reuse of the shared command, since a leftover
                ' parameter would otherwise be sent with the next statement.
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
                .Transaction = sqlTrans
            End With
            If Not IsNothing(cmdAdmin.Connection) Then
                dadAdmin.SelectCommand = cmdAdmin
                dadAdmin.Fill(dstBankCheque, "AdjustmentDetails")
            End If

            strDt = "  select isnull(Address1,''), ' ' + isnull(Address2,'') + ' ' + isnull(Address3,'') as Add1,"
            strDt = strDt & "  isnull(City,'') + ' ' + isnull(State,'') + ' ' + isnull(Country,'') + ' ' + isnull(PIN ,'')"
            strDt = strDt & "  as Add2"
            strDt = strDt & "  from comAddress "
            strDt = strDt & "  inner join fageneralledger on "
            strDt = strDt & "  comAddress.PartyID = fageneralledger.accountid"
            strDt = strDt & "  where fageneralledger.documentid = @DocumentID and  "
            strDt = strDt & "  comAddress.AddrType='HOF'"
            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = strDt
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
                .Transaction = sqlTrans
            End With
            If Not IsNothing(cmdAdmin.Connection) Then
                dadAdmin.SelectCommand = cmdAdmin
                dadAdmin.Fill(dstBankCheque, "Address")
            End If
            ' The increment happens in the database within the transaction, so another transaction
            ' updating the same branch row waits until this one commits or rolls back.
            strDt = " update fabankBranchMstr set LastChequeNumber = LastChequeNumber +  1"
            strDt = strDt & "  where bankbranchId=@BankBranchID"

            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = strDt
                .Parameters.Clear()
                .Parameters.AddWithValue("@BankBranchID", If(strBankID, ""))
                .Transaction = sqlTrans
                .ExecuteNonQuery()
            End With

            ' Reading back inside the same transaction returns the value just incremented.
            strDt = "  Select Cast(LastChequeNumber as varchar(50)) as ChequeNumber,Padding from fabankBranchMstr "
            strDt = strDt & "  where bankbranchId=@BankBranchID"
            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = strDt
                .Parameters.Clear()
                .Parameters.AddWithValue("@BankBranchID", If(strBankID, ""))
                .Transaction = sqlTrans
            End With
            If Not IsNothing(cmdAdmin.Connection) Then
                dadAdmin.SelectCommand = cmdAdmin
                dadAdmin.Fill(dstBankCheque, "faBankBranchMstr")
            End If
            ' Row 0 must exist. If no branch matches, the update changed nothing, this line
            ' throws, and the whole transaction is rolled back.
            dtrUser = dstBankCheque.Tables("faBankBranchMstr").Rows(0)
            strNewChequeNumber = CStr(dtrUser("ChequeNumber"))
            ' Example: LastChequeNumber 42 with Padding 6 gives "000042". A number already longer
            ' than Padding is left unchanged.
            strNewChequeNumber = strNewChequeNumber.PadLeft(CInt(dtrUser("Padding")), "0"c)
            ' The padded text replaces the value only in the returned table. The branch row in the
            ' database keeps the plain number.
            dtrUser("ChequeNumber") = strNewChequeNumber
            dtrUser = Nothing
            ' Storing the number in UDF01 and setting printed to Y ties this cheque line to the
            ' number just issued.
            strDt = " update fabankdtls set UDF01 = @ChequeNumber, printed = 'Y'"
            strDt = strDt & "  where BankDtlsID=@BankDtlsID"
            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = strDt
                .Parameters.Clear()
                .Parameters.AddWithValue("@ChequeNumber", strNewChequeNumber)
                .Parameters.AddWithValue("@BankDtlsID", If(strBankDtlsID, ""))
                .Transaction = sqlTrans
                .ExecuteNonQuery()
            End With

            GetAdjustmentDetails = dstBankCheque
            sqlTrans.Commit()
            sqlTrans = Nothing
        Catch excError
            ' Rollback undoes both the increment and the UDF01 stamp, so a failed print consumes
            ' no number. Because sqlTrans becomes Nothing right after Commit, rollback runs only
            ' when the failure came before or during Commit.
            If Not sqlTrans Is Nothing Then sqlTrans.Rollback()
        End Try

        dstBankCheque = Nothing
        sqlTrans = Nothing
        If conAdmin.State = ConnectionState.Open Then conAdmin.Close()

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & vbCrLf & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing
        Return GetAdjustmentDetails
    End Function
    ''' <summary>
    ''' Returns the stored LastChequeNumber of the branch named in the first row of dstForm, in a
    ''' table named LastChequeNumber. The caller can later pass this value back as the old number
    ''' for cmdUpdateLastChequeNo_Click.
    ''' </summary>
    Public Function cmdGetLastChequeNo_Click(ByVal dstForm As DataSet) As DataSet
        Dim conAdmin As SqlClient.SqlConnection
        Dim oDbAccess As New DataBaseAccessSystem
        conAdmin = oDbAccess.dbConnection
        Dim strSQL As String
        Dim cmdAdmin As New SqlClient.SqlCommand
        Dim dstBnkLastChaqNo As New DataSet
        Dim dadAdmin As New SqlClient.SqlDataAdapter
        Dim excError As Exception = Nothing

        Try
            strSQL = "select LastChequeNumber from fabankbranchmstr where BankBranchID =@BankBranchID"
            cmdAdmin.Parameters.AddWithValue("@BankBranchID", Convert.ToString(dstForm.Tables(0).Rows(0).Item("BankBranchID")))
            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = strSQL
            End With
            If Not IsNothing(cmdAdmin.Connection) Then
                dadAdmin.SelectCommand = cmdAdmin
                dadAdmin.Fill(dstBnkLastChaqNo, "LastChequeNumber")
            End If
            ' The Finally block closes the connection on both paths, including this early return.
            Return dstBnkLastChaqNo
        Catch excError
        Finally
            If conAdmin.State = ConnectionState.Open Then conAdmin.Close()
        End Try
        dstBnkLastChaqNo = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & vbCrLf & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing
    End Function
    ''' <summary>
    ''' Sets the branch's last cheque number to NewLastChequeNumber only when the stored value still
    ''' equals OldLastChequeNumber, and returns a message for the user either way.
    ''' </summary>
    Public Function cmdUpdateLastChequeNo_Click(ByVal dstForm As DataSet) As String
        Dim conAdmin As SqlClient.SqlConnection
        Dim oDbAccess As New DataBaseAccessSystem
        conAdmin = oDbAccess.dbConnection
        Dim strSQL As String
        Dim cmdAdmin As New SqlClient.SqlCommand
        Dim dstSearch As New DataSet
        Dim dadAdmin As New SqlClient.SqlDataAdapter
        Dim excError As Exception = Nothing
        Dim dtrUser As DataRow

        Try
            dtrUser = dstForm.Tables(0).Rows(0)
            strSQL = "update fabankbranchmstr set LastChequeNumber = @NewLastChequeNumber  where "
            strSQL = strSQL & " BankBranchID =@BankBranchID and  "
            strSQL = strSQL & " LastChequeNumber = @OldLastChequeNumber "
            cmdAdmin.Parameters.AddWithValue("@NewLastChequeNumber", Convert.ToString(dtrUser("NewLastChequeNumber")))
            cmdAdmin.Parameters.AddWithValue("@BankBranchID", Convert.ToString(dtrUser("BankBranchID")))
            cmdAdmin.Parameters.AddWithValue("@OldLastChequeNumber", Convert.ToString(dtrUser("OldLastChequeNumber")))
            dtrUser = Nothing

            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = strSQL
                ' Zero rows means the stored number changed since it was read, or the branch ID
                ' matched nothing. For example, if 1005 was read but another user has since saved
                ' 1007, the WHERE clause no longer matches. Exit Try then jumps to the cleanup
                ' without raising an error.
                If .ExecuteNonQuery = 0 Then
                    cmdUpdateLastChequeNo_Click = " This cheque number has already been bodified. " & vbCrLf & "Please click on the 'Get Last Cheque Number' to get the latest cheque number"
                    Exit Try
                Else
                    cmdUpdateLastChequeNo_Click = "Last Cheque Number Updated Sucessfully"
                End If
            End With
        Catch excError
        End Try
        ' With no Finally block here, this line closes the connection on the success, mismatch and
        ' error paths alike.
        If conAdmin.State = ConnectionState.Open Then conAdmin.Close()
        dstSearch = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & vbCrLf & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing
    End Function
    ''' <summary>
    ''' Applies the same compare-and-set pattern to one printed cheque. It replaces UDF01 on the
    ''' BankDtls row only if that row still holds OldChequeNumber, and returns the outcome as a
    ''' message.
    ''' </summary>
    Public Function cmdModifyChqNo_Click(ByVal dstForm As DataSet) As String
        Dim conAdmin As SqlClient.SqlConnection
        Dim oDbAccess As New DataBaseAccessSystem
        conAdmin = oDbAccess.dbConnection
        Dim strSQL As String
        Dim cmdAdmin As New SqlClient.SqlCommand
        Dim dstSearch As New DataSet
        Dim dadAdmin As New SqlClient.SqlDataAdapter
        Dim excError As Exception = Nothing
        Dim dtrUser As DataRow

        Try
            dtrUser = dstForm.Tables(0).Rows(0)
            strSQL = "update FaBankDtls set UDF01 = @NewChequeNumber  where "
            strSQL = strSQL & " BankDtlsID =@BankDtlsID and  "
            strSQL = strSQL & " UDF01 = @OldChequeNumber "
            cmdAdmin.Parameters.AddWithValue("@NewChequeNumber", Convert.ToString(dtrUser("NewChequeNumber")))
            cmdAdmin.Parameters.AddWithValue("@BankDtlsID", Convert.ToString(dtrUser("BankDtlsID")))
            cmdAdmin.Parameters.AddWithValue("@OldChequeNumber", Convert.ToString(dtrUser("OldChequeNumber")))
            dtrUser = Nothing

            With cmdAdmin
                .CommandType = CommandType.Text
                .Connection = conAdmin
                .CommandText = strSQL
                ' Zero rows means the stored cheque number differs from the one shown, or no row
                ' has this BankDtlsID. The user is asked to view again before retrying.
                If .ExecuteNonQuery = 0 Then
                    cmdModifyChqNo_Click = " This cheque number has already been modified. " & vbCrLf & "Please click on the 'View' to get the latest cheque number"
                    Exit Try
                Else
                    cmdModifyChqNo_Click = "Cheque Number Modified Sucessfully"
                End If
            End With

        Catch excError
        End Try
        ' The connection is closed here on every path, because the Try block has no Finally.
        If conAdmin.State = ConnectionState.Open Then conAdmin.Close()
        dstSearch = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & vbCrLf & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing
    End Function

End Class
