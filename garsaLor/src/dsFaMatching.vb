' Saves a user's matching of debit and credit amounts for one party and location as match
' references, and loads the account type and chart-of-accounts lists that a matching screen picks
' from. CmdSave_Click first checks every adjusted row against freshly read outstanding values. It
' then pairs debit rows with credit rows in order, writing one match reference per pairing through
' a command bound to a single transaction. Both methods get their connection from
' DataBaseAccessSystem and close it before returning. Any caught exception is thrown again,
' wrapped in an ApplicationException that names the class and the failing method.
Imports System.Data.SqlClient

Public Class dsFaMatching

    Function CmdSave_Click(ByVal mdstOutstanding As DataSet, ByVal dtLoginDate As Date, ByVal strPartyID As String, ByVal strLocationID As String) As String

        Dim xMessage As String
        Dim SuppNotPosted As Boolean

        Dim connection As System.Data.SqlClient.SqlConnection
        Dim transaction As System.Data.SqlClient.SqlTransaction
        Dim dscomp As DataSet
        Dim objExp As System.Exception
        objExp = Nothing

        Dim dba As New DataBaseAccessSystem 'Admin Data layer class"
        connection = dba.dbConnection
        Dim TransCmd As New System.Data.SqlClient.SqlCommand
        transaction = connection.BeginTransaction
        TransCmd.Connection = connection
        TransCmd.Transaction = transaction


        Dim Dt, Ct As DataTable
        Dt = New DataTable
        Ct = New DataTable

        Try
            ' Current outstanding figures for the party are read again so the grid values can be
            ' checked against them before anything is written.
            dscomp = dsFaCommon.GetOutCustSuppDetails(strPartyID, strLocationID, "", "Y", "")


            'for debit grid
            mdstOutstanding.Tables(0).DefaultView.RowFilter = "AdjustedCr>0 or AdjustedDr>0"
            Dim I As Integer
            Dim x As DataRowView
            For I = 0 To mdstOutstanding.Tables(0).DefaultView.Count - 1
                x = mdstOutstanding.Tables(0).DefaultView(I)
                ' A row passes only if a fresh row has the same ledger ID and the same
                ' "Oustanding" value. No match means the figure changed since the grid was filled,
                ' so the whole save is abandoned.
                dscomp.Tables(0).DefaultView.RowFilter = "GeneralLedgerID = '" & x("GeneralLedgerID").ToString & "' and Oustanding = '" & x("Oustanding") & "' "
                If dscomp.Tables(0).DefaultView.Count = 0 Then
                    xMessage = " Cannot Save. The outstanding for the selected documents have beend updated by other user or session"
                    transaction.Rollback()
                    ' Jumps past Commit and the Catch block, so the warning in xMessage is
                    ' returned and cleanup still runs.
                    GoTo Outout
                End If
                x = Nothing
            Next

            ' ToTable copies the filtered rows, so reducing amounts in Ct and Dt below leaves the
            ' caller's dataset unchanged. A row with both amounts above zero lands in both tables.
            mdstOutstanding.Tables(0).DefaultView.RowFilter = "AdjustedCr>0"
            Ct = mdstOutstanding.Tables(0).DefaultView.ToTable
            mdstOutstanding.Tables(0).DefaultView.RowFilter = "AdjustedDr>0"
            Dt = mdstOutstanding.Tables(0).DefaultView.ToTable

            'Debit matching paid to Creditors and Customers
            Dim z As Integer
            Dim strDrDocumentID, strDrGeneralLedgerID As String
            Dim cc As Integer
            Dim AmountOut1 As Double
            ' Greedy pairing. For a debit of 100 against credits of 30 and 90: 30 is matched and
            ' the debit drops to 70, then 70 is matched, leaving 20 on the second credit. The next
            ' debit row starts with that remaining 20.
            For z = 0 To Dt.Rows.Count - 1
                strDrDocumentID = Dt.Rows(z)("DocumentID").ToString
                strDrGeneralLedgerID = Dt.Rows(z)("GeneralLedgerID").ToString
                While Dt.Rows(z)("AdjustedDr") > 0
                    For cc = 0 To Ct.Rows.Count - 1
                        ' The inner While runs until this credit is used up or the debit is,
                        ' whichever comes first.
                        While Ct.Rows(cc)("AdjustedCr") > 0
                            SuppNotPosted = False
                            'Credit Note Matching
                            If Dt.Rows(z)("AdjustedDr") > Ct.Rows(cc)("AdjustedCr") Then
                                AmountOut1 = Ct.Rows(cc)("AdjustedCr")
                                Dt.Rows(z)("AdjustedDr") = Dt.Rows(z)("AdjustedDr") - Ct.Rows(cc)("AdjustedCr")
                                Ct.Rows(cc)("AdjustedCr") = 0
                            Else
                                AmountOut1 = Dt.Rows(z)("AdjustedDr")
                                Ct.Rows(cc)("AdjustedCr") = Ct.Rows(cc)("AdjustedCr") - Dt.Rows(z)("AdjustedDr")
                                Dt.Rows(z)("Adjusteddr") = 0
                                SuppNotPosted = True 'Fully posted
                            End If
                            ' TransCmd carries the open transaction, so every match reference is
                            ' rolled back together if a later insert fails.
                            dsFaCommon.InsertMatchRef(strDrDocumentID, strDrGeneralLedgerID, Ct.Rows(cc)("DocumentID").ToString, Ct.Rows(cc)("GeneralLedgerID").ToString, 0, AmountOut1, dtLoginDate, TransCmd, "Y")
                            If SuppNotPosted Then Exit For
                        End While
                    Next
                    ' A debit still above zero here means no credit remains to absorb it, so the
                    ' loop stops instead of repeating forever.
                    If Dt.Rows(z)("AdjustedDr") > 0 Then Exit While
                End While
            Next

            transaction.Commit()
            xMessage = " Data Saved Successfully"

        Catch sqlExp As Exception
            ' The error is kept and raised only after the connection is closed.
            transaction.Rollback()
            objExp = sqlExp

        End Try

Outout:
        If connection.State = ConnectionState.Open Then connection.Close()
        connection = Nothing
        dba = Nothing
        TransCmd = Nothing
        dscomp = Nothing

        'Rethrow to calling function
        If Not objExp Is Nothing Then
            Throw New ApplicationException(objExp.Message & vbCrLf & TypeName(Me) & ":" & objExp.TargetSite.Name)
        End If
        objExp = Nothing

        Return xMessage
    End Function

    Function frmFaMatching_Load() As DataSet

        'Connect To Dataobject class
        Dim dba As New DataBaseAccessSystem 'Admin Data layer class"
        Dim connection As System.Data.SqlClient.SqlConnection
        connection = dba.dbConnection
        'Define Your Command Object
        Dim objadapter As New System.Data.SqlClient.SqlDataAdapter
        Dim Command As New System.Data.SqlClient.SqlCommand
        Dim strSQL As String
        Dim dsHelp As New DataSet
        Dim objExp As System.Exception
        objExp = Nothing


        Try
            'AccountType
            strSQL = " select ParamValue from comParameter where ParamName = 'showAccountTypes' "
            With Command
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = connection
            End With

            Dim strCtrl As String
            strCtrl = CType(Command.ExecuteScalar, String)

            strSQL = " select * from comLookup where lookUpType = 'AccountType' "
            strSQL &= " and LookUpData in(" & strCtrl & ") "
            With Command
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = connection
            End With

            objadapter.SelectCommand = Command
            objadapter.Fill(dsHelp, "AccountType")

            'faChartOfAccounts
            strSQL = "Select Distinct cast(A.ACCOUNTID as varchar(50)) as ID, A.AccountCode as Code, "
            strSQL &= " A.AccountName as Name, A.AccountType From faChartOfAccounts A"
            strSQL &= " where A.AccountType in (" & strCtrl & ") and A.isCtrlAccount = 0 "
            strSQL &= " Order By A.AccountName "
            ' The adapter's SelectCommand is still this same command object, so changing its text
            ' is enough for the second Fill.
            Command.CommandText = strSQL
            objadapter.Fill(dsHelp, "faChartOfAccounts")
            frmFaMatching_Load = dsHelp

        Catch SQLexp As Exception
            frmFaMatching_Load = Nothing
            objExp = SQLexp
        End Try

        If connection.State = ConnectionState.Open Then
            connection.Close()
        End If
        connection = Nothing
        dba = Nothing
        ' Clearing the local variable does not affect the DataSet already assigned as the
        ' function's return value.
        dsHelp = Nothing
        objadapter = Nothing
        Command = Nothing

        'Rethrow to calling function
        If Not objExp Is Nothing Then
            Throw New ApplicationException(objExp.Message & vbCrLf & TypeName(Me) & ":" & objExp.TargetSite.Name)
        End If
        objExp = Nothing

    End Function

End Class
