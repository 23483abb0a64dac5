Imports System.Data.SqlClient

Public Class dsFaCharges

    ''' <summary>
    ''' Saves the charge-to-account mappings in the first table of dstFlx inside one transaction.
    ''' For each row, the existing fachargesmstr entries for its ProductTypeID and PurchaseChargeID
    ''' pair are deleted. A new entry is inserted only when both AccountID and DebitCredit hold
    ''' values.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet) As String
        Dim strInsertOrUpdateSQLString As String = ""
        Dim PeekException As Exception = Nothing
        Dim cnPCtrls As New DataBaseAccessSystem
        Dim cnConnection As SqlClient.SqlConnection = cnPCtrls.dbConnection
        ' The transaction is taken before the Try and bound to the command, so every delete and
        ' insert commits or rolls back together.
        Dim transaction As SqlTransaction = cnConnection.BeginTransaction
        Dim cmdCommand As New SqlClient.SqlCommand
        Dim i As Integer = 0

        Try
            With cmdCommand
                .Connection = cnConnection
                .CommandType = CommandType.Text
                .Transaction = transaction
            End With

            For i = 0 To dstFlx.Tables(0).Rows.Count - 1
                With dstFlx.Tables(0).Rows(i)
                    ' Deleting first makes the save a replace. A row whose AccountID or
                    ' DebitCredit is DBNull leaves its pair with no mapping. A pair that appears
                    ' twice in the table keeps only the mapping from its later row.
                    strInsertOrUpdateSQLString = "Delete fachargesmstr where ProductTypeID = @ProductTypeID and PurchaseChargeID = @PurchaseChargeID "

                    cmdCommand.Parameters.Clear()
                    cmdCommand.Parameters.AddWithValue("@ProductTypeID", .Item("ProductTypeID").ToString)
                    cmdCommand.Parameters.AddWithValue("@PurchaseChargeID", .Item("PurchaseChargeID").ToString)
                    cmdCommand.CommandText = strInsertOrUpdateSQLString
                    cmdCommand.ExecuteNonQuery()

                    ' Only AccountID and DebitCredit are required; the provisional columns are
                    ' optional, and a DBNull there becomes an empty string through ToString.
                    If Not IsDBNull(.Item("AccountID")) And Not IsDBNull(.Item("DebitCredit")) Then
                        strInsertOrUpdateSQLString = "insert into fachargesmstr"
                        strInsertOrUpdateSQLString = strInsertOrUpdateSQLString + " (ChargeID, DocType, DebitCredit, PurchaseChargeID, AccountID, ProductTypeID,ProvAccountID,ProvDebitCredit) values"
                        ' ChargeID is generated by the server with newid(), and DocType is always
                        ' an empty string. @ProductTypeID and @PurchaseChargeID are still attached
                        ' from the delete, so only the four new parameters are added.
                        strInsertOrUpdateSQLString = strInsertOrUpdateSQLString + " (newid(),'', @DebitCredit, @PurchaseChargeID, " + _
                        "@AccountID, @ProductTypeID,@ProvAccountID,@ProvDebitCredit) "
                        cmdCommand.Parameters.AddWithValue("@DebitCredit", .Item("DebitCredit").ToString)
                        cmdCommand.Parameters.AddWithValue("@AccountID", .Item("AccountID").ToString)
                        cmdCommand.Parameters.AddWithValue("@ProvAccountID", .Item("ProvAccountId").ToString)
                        cmdCommand.Parameters.AddWithValue("@ProvDebitCredit", .Item("ProvDebitCredit").ToString)
                        'Executing command
                        cmdCommand.CommandText = strInsertOrUpdateSQLString
                        cmdCommand.ExecuteNonQuery()
                    End If
                End With
            Next

            strInsertOrUpdateSQLString = ""
            ' Commit happens only after every row succeeds. The reference is then cleared, so the
            ' catch below does not try to roll back a committed transaction.
            transaction.Commit()
            transaction = Nothing

            CmdSave_Click = "Data saved successfully"
        Catch objException As Exception
            If Not transaction Is Nothing Then
                transaction.Rollback()
            End If
            transaction = Nothing
            ' "Error" does not reach the caller, because the stored exception is rethrown as an
            ' ApplicationException once the connection is closed.
            CmdSave_Click = "Error"
            PeekException = objException
        End Try

        If cnConnection.State = ConnectionState.Open Then cnConnection.Close()
        cnConnection = Nothing
        transaction = Nothing
        cnPCtrls = Nothing
        cmdCommand = Nothing

        If Not PeekException Is Nothing Then Throw New ApplicationException(PeekException.Message & ControlChars.CrLf & TypeName(Me) & ":" & PeekException.TargetSite.Name)
        PeekException = Nothing

    End Function

    ''' <summary>
    ''' Builds four lookup tables for the charges form on one connection: "ProductType", "Account",
    ''' "DebitCredit" and "PurchaseCharge". "Account" holds ledger accounts of type 'GLDR' that are
    ''' not control accounts, shown as the name with the code in brackets. "DebitCredit" holds
    ''' lookup entries of type 'CD'. IDs are cast to varchar(100), so they bind as strings.
    ''' </summary>
    Public Function frmFaCharges_Load() As DataSet
        Dim strSQL As String = ""
        Dim dstData As New DataSet
        Dim dtrAdd As DataRow
        Dim PeekException As Exception = Nothing
        Dim cnPcntrl As New DataBaseAccessSystem
        Dim cnConnection As SqlConnection = cnPcntrl.dbConnection
        Dim cmdCommand As New SqlCommand
        Dim adpCommand As New SqlDataAdapter

        Try

            strSQL = "select cast(ProductType.ProductTypeID as varchar(100)) as ProductTypeID, ProductType.Name AS ProductTypeName from producttype order by ProductType.Name"


            With cmdCommand
                .Connection = cnConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            adpCommand.SelectCommand = cmdCommand
            adpCommand.Fill(dstData, "ProductType")

            strSQL = "select cast(faChartOfAccounts.AccountID as varchar(100))as AccountID,faChartOfAccounts.AccountName + ' (' + AccountCode + ')' as AccountName from faChartOfAccounts where AccountType = 'GLDR'  and isctrlaccount=0 order by faChartOfAccounts.AccountName"

            With cmdCommand
                .Connection = cnConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            adpCommand.SelectCommand = cmdCommand
            adpCommand.Fill(dstData, "Account")

            ' The new empty row at index 0 gives the account list a blank first choice whose
            ' columns are DBNull. If that blank value is saved as DBNull, CmdSave_Click deletes
            ' the pair's mapping without inserting a new one.
            dtrAdd = dstData.Tables("Account").NewRow()
            dstData.Tables("Account").Rows.InsertAt(dtrAdd, 0)

            strSQL = " select comLookUp.lookupdata AS DebitCreditID, comLookUp.DataDesc AS DebitCredit from comlookup where LookUpType ='CD' "

            With cmdCommand
                .Connection = cnConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            adpCommand.SelectCommand = cmdCommand
            adpCommand.Fill(dstData, "DebitCredit")

            ' The same blank first entry is added to the debit/credit list.
            dtrAdd = dstData.Tables("DebitCredit").NewRow()
            dstData.Tables("DebitCredit").Rows.InsertAt(dtrAdd, 0)

            strSQL = "select cast(PurchaseCharge.PurchaseChargeID as varchar(100))as PurchaseChargeID,PurchaseCharge.Name AS PurchaseChargeName from PurchaseCharge order by PurchaseCharge.Name"

            With cmdCommand
                .Connection = cnConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            adpCommand.SelectCommand = cmdCommand
            adpCommand.Fill(dstData, "PurchaseCharge")
            frmFaCharges_Load = dstData
        Catch objException As Exception
            frmFaCharges_Load = Nothing
            dstData = Nothing
            PeekException = objException
        End Try

        If cnConnection.State = ConnectionState.Open Then cnConnection.Close()
        cnConnection = Nothing
        cnPcntrl = Nothing
        cmdCommand = Nothing

        ' Clearing dstData here leaves the returned DataSet intact, since the function result
        ' keeps its own reference.
        dstData = Nothing
        adpCommand = Nothing

        If Not PeekException Is Nothing Then
            Throw New ApplicationException(PeekException.Message & ControlChars.CrLf & TypeName(Me) & ":" & PeekException.TargetSite.Name)
        End If
        PeekException = Nothing
    End Function

    ''' <summary>
    ''' Returns, in table "Charges", every ProductType and PurchaseCharge combination, together with
    ''' any saved fachargesmstr mapping for that pair, restricted by strFilter.
    ''' </summary>
    Public Function cmdView_Click(ByVal strFilter As String) As DataSet

        Dim strSQL As String = ""
        Dim dstData As New DataSet

        Dim PeekException As Exception = Nothing
        Dim cnPcntrl As New DataBaseAccessSystem
        Dim cnConnection As SqlConnection = cnPcntrl.dbConnection
        Dim cmdCommand As New SqlCommand
        Dim adpCommand As New SqlDataAdapter

        Try
            strSQL = " SELECT CAST(derivedtbl_1.ProductTypeID AS varchar(50)) AS ProductTypeID, CAST(derivedtbl_1.PurchaseChargeID AS varchar(50)) AS PurchaseChargeID, "
            strSQL = strSQL + " derivedtbl_1.PurchaseChargeName, CAST(faChargesMstr.AccountID AS varchar(50)) AS AccountID, CAST(faChargesMstr.ProvAccountID AS varchar(50)) "
            strSQL = strSQL + " AS ProvAccountId, faChartOfAccounts_1.AccountName + ' (' + faChartOfAccounts_1.AccountCode + ')' AS AccountName, faChargesMstr.DebitCredit, "
            strSQL = strSQL + " faChargesMstr.ProvDebitCredit, comLookUp.DataDesc, derivedtbl_1.ProductTypeName, "
            strSQL = strSQL + " faChartOfAccounts.AccountName + ' (' + faChartOfAccounts.AccountCode + ')' AS ProvAccountName"
            strSQL = strSQL + " FROM faChartOfAccounts INNER JOIN"
            ' The inner join on ProvAccountID means a saved mapping shows only when its
            ' provisional account exists in faChartOfAccounts. Through the next join, its
            ' DebitCredit must also match a comLookUp entry. Otherwise the pair still appears, but
            ' all its mapping columns are null.
            strSQL = strSQL + " faChargesMstr ON faChartOfAccounts.AccountID = faChargesMstr.ProvAccountID RIGHT OUTER JOIN"
            strSQL = strSQL + " comLookUp ON faChargesMstr.DebitCredit = comLookUp.LookUpData RIGHT OUTER JOIN"
            ' The cross join of ProductType and PurchaseCharge, followed by right outer joins,
            ' keeps each pair even when no mapping exists. For example, 3 product types and 4
            ' charges give at least 12 rows, and the unmapped ones carry null account and
            ' debit/credit columns.
            strSQL = strSQL + " (SELECT     ProductType.ProductTypeID, PurchaseCharge.Name AS PurchaseChargeName, PurchaseCharge.PurchaseChargeID, "
            strSQL = strSQL + " ProductType.Name AS ProductTypeName"
            strSQL = strSQL + " FROM  ProductType CROSS JOIN"
            strSQL = strSQL + " PurchaseCharge) AS derivedtbl_1 ON faChargesMstr.ProductTypeID = derivedtbl_1.ProductTypeID AND "
            strSQL = strSQL + " faChargesMstr.PurchaseChargeID = derivedtbl_1.PurchaseChargeID LEFT OUTER JOIN"
            strSQL = strSQL + " faChartOfAccounts AS faChartOfAccounts_1 ON faChartOfAccounts_1.AccountID = faChargesMstr.AccountID"
            ' strFilter is appended as raw SQL after WHERE, so the caller must pass a complete
            ' predicate on the aliases used above, such as derivedtbl_1 or faChargesMstr. An empty
            ' string leaves a bare WHERE, the query fails, and the failure surfaces as an
            ' ApplicationException.
            strSQL = strSQL + " where " + strFilter


            With cmdCommand
                .Connection = cnConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            adpCommand.SelectCommand = cmdCommand
            adpCommand.Fill(dstData, "Charges")

            cmdView_Click = dstData
        Catch objException As Exception
            ' As in the other methods, this Nothing result is superseded by the exception rethrown
            ' below, after the connection is closed.
            cmdView_Click = Nothing
            dstData = Nothing
            PeekException = objException
        End Try
        If cnConnection.State = ConnectionState.Open Then cnConnection.Close()
        cnConnection = Nothing
        cnPcntrl = Nothing
        cmdCommand = Nothing
        dstData = Nothing
        adpCommand = Nothing

        If Not PeekException Is Nothing Then
            Throw New ApplicationException(PeekException.Message & ControlChars.CrLf & TypeName(Me) & ":" & PeekException.TargetSite.Name)
        End If
        PeekException = Nothing
    End Function


End Class
