' Supplies the data behind an advance-payment approval screen and posts the approved payments. The
' first method loads the supplier list. Once a supplier is chosen, the second loads that
' supplier's approved purchase orders that still have an open advance, along with control accounts
' and bank branches. The third saves the prepared finance data in one transaction, under the
' accounting period found for the given location and date. Each method opens its own connection
' and closes it before returning. Any failure is raised as an ApplicationException built from the
' original message, this class's name and the name of the method where the failure arose.
Option Strict On

Imports System.Data
Imports System.Data.SqlClient
Public Class dsAdvancePaymentRequest

    ''' <summary>
    ''' Returns a new DataSet with one table, "Supplier", holding the ID and name of every row in
    ''' comSuppMstr, with no filter or sort.
    ''' </summary>
    Public Function FrmAdvancePaymentApproval_Load() As DataSet

        Dim dsAdvancePaymentApproval As New DataSet
        Dim objException As Exception
        Dim dsAvdPayApproval As DataSet
        Dim dconObj As SqlConnection
        Dim strSQLQuery As String
        Dim objDB As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim dadAccessData As SqlDataAdapter
        Dim dcmCommand As SqlCommand = New SqlCommand()

        dadAccessData = New SqlDataAdapter
        dconObj = objDB.dbConnection()
        objException = Nothing
        Try
            strSQLQuery = "Select SupplierID, SupplierName from comSuppmstr"
            With dcmCommand
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dconObj
            End With
            ' The query runs only when a connection was obtained; otherwise the returned DataSet
            ' has no "Supplier" table.
            If Not IsNothing(dcmCommand.Connection) Then
                dadAccessData.SelectCommand = dcmCommand
                dadAccessData.Fill(dsAdvancePaymentApproval, "Supplier")
            End If
            dsAvdPayApproval = dsAdvancePaymentApproval
            dsAdvancePaymentApproval = Nothing

            dcmCommand = Nothing
            dadAccessData = Nothing
        Catch ex As Exception
            dsAdvancePaymentApproval = Nothing
            dsAvdPayApproval = Nothing
            dcmCommand = Nothing
            dadAccessData = Nothing
            objException = ex
        End Try
        'Close the Connected Object
        If dconObj.State = ConnectionState.Open Then
            dconObj.Close()
        End If
        dconObj = Nothing
        objDB = Nothing
        'Throw exception which captured while processing the Main Block
        If Not objException Is Nothing Then
            ' The exception is held until after the connection is closed, so the close happens on
            ' both paths. The new message is the original text, a line break, then the class name,
            ' a colon and the name of the method where the original exception was raised.
            Throw New System.ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        Return dsAvdPayApproval
    End Function

    ''' <summary>
    ''' Fills three tables into one DataSet through one command and adapter: "OpenData" for the
    ''' supplier, then the unfiltered lookup tables "MainAcc" and "Bank".
    ''' </summary>
    Public Function cmdView_Click(ByVal StrSupplierId As String) As DataSet


        Dim dsData As New DataSet
        Dim objException As Exception
        Dim dconObj As SqlConnection
        Dim strSQLQuery As String
        Dim objDB As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim dadAccessData As SqlDataAdapter
        Dim dcmCommand As SqlCommand = New SqlCommand()

        dadAccessData = New SqlDataAdapter
        dconObj = objDB.dbConnection()

        objException = Nothing
        Try

            strSQLQuery = "Select PurchaseorderAdvancePayment.PurchaseorderID, Document.UserDocumentNumber as PONO, "
            ' Details and YN are not stored columns: each row gets an empty string and a false
            ' bit, which gives the table a text field and a yes/no flag for every order.
            strSQLQuery = strSQLQuery & " Document.DocumentDate as PODATE, Amount as AdvanceAmt, payableat, For_Adv,ReqBY,'' as Details, Cast(0 as bit) as YN  "
            strSQLQuery = strSQLQuery & " from PurchaseorderAdvancePayment inner join Purchaseorder "
            strSQLQuery = strSQLQuery & " on Purchaseorder.PurchaseorderID=PurchaseorderAdvancePayment.PurchaseorderID"
            strSQLQuery = strSQLQuery & " inner join Document on Document.DocumentID=Purchaseorder.DocumentID"
            ' Lists only orders whose Purchaseorder.Status is 'Approved' and whose advance row has
            ' Status 0; the supplier ID is matched against the order's AccountID.
            strSQLQuery = strSQLQuery & " Where Purchaseorder.AccountID=@SupplierID and Purchaseorder.Status='Approved' and PurchaseorderAdvancePayment.Status=0"
            With dcmCommand
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dconObj
                ' A null supplier ID is sent as an empty string. The parameter stays on the
                ' command for the next two queries, which do not use it.
                .Parameters.Add("@SupplierID", SqlDbType.VarChar).Value = If(StrSupplierId, String.Empty)
            End With
            If Not IsNothing(dcmCommand.Connection) Then
                dadAccessData.SelectCommand = dcmCommand
                dadAccessData.Fill(dsData, "OpenData")
            End If

            strSQLQuery = "Select AccountID, AccountName from fachartofaccounts Where isctrlAccount=1"
            With dcmCommand
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dconObj
            End With
            If Not IsNothing(dcmCommand.Connection) Then
                dadAccessData.SelectCommand = dcmCommand
                dadAccessData.Fill(dsData, "MainAcc")
            End If

            ' "Bank" has one row per branch and location pair, so a branch linked to several
            ' locations appears once for each.
            strSQLQuery = " SELECT faBankBranchMstr.BankBranchID , "
            strSQLQuery += " faBankBranchMstr.Name AS BankBranchName, "
            strSQLQuery += " faBankBranchLocDtls.LocationID"
            strSQLQuery += " FROM faBankBranchMstr INNER JOIN"
            strSQLQuery += " faBankBranchLocDtls ON faBankBranchMstr.BankBranchID "
            strSQLQuery += " = faBankBranchLocDtls.BankBranchID"
            With dcmCommand
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dconObj
            End With
            If Not IsNothing(dcmCommand.Connection) Then
                dadAccessData.SelectCommand = dcmCommand
                dadAccessData.Fill(dsData, "Bank")
            End If

            cmdView_Click = dsData
            dsData = Nothing
            dcmCommand = Nothing
            dadAccessData = Nothing
        Catch ex As Exception
            dsData = Nothing
            cmdView_Click = Nothing
            dcmCommand = Nothing
            dadAccessData = Nothing

            objException = ex
        End Try
        'Close the Connected Object
        If dconObj.State = ConnectionState.Open Then
            dconObj.Close()
        End If
        dconObj = Nothing
        objDB = Nothing
        'Throw exception which captured while processing the Main Block
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    ''' <summary>
    ''' Posts DstData through dsFaCommon.SaveFinanceData and returns that call's string; the period
    ''' lookup and the save share one command, connection and transaction.
    ''' </summary>
    Public Function cmdPayment_Click(ByVal DstData As DataSet, ByVal strLocationID As String, ByVal dtLogindate As Date) As String
        Dim dsBondApproval As New DataSet
        Dim objException As Exception
        Dim dconObj As SqlConnection
        Dim strSQLQuery As String
        Dim objDB As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim dadAccessData As SqlDataAdapter
        Dim dcmCommand As SqlCommand = New SqlCommand()

        dadAccessData = New SqlDataAdapter
        dconObj = objDB.dbConnection()
        ' The transaction is begun before the Try, so a failure here is raised without the
        ' ApplicationException wrapping and without a rollback.
        Dim objTrans As SqlTransaction = dconObj.BeginTransaction

        objException = Nothing
        Try
            strSQLQuery = " SELECT     YearPeriodID, PERIODID, LocationID"
            strSQLQuery += "  FROM comMonthMstr"
            ' LIKE treats the location as a pattern: "L01" matches only that location, but a value
            ' containing % can match several, and then the first returned row sets the period. The
            ' date must fall between FROMDATE and UPTO_DATE, both ends included.
            strSQLQuery += "  WHERE   (LocationID LIKE @LocationID) "
            strSQLQuery += "  and  (@LoginDate BETWEEN FROMDATE AND UPTO_DATE) "
            With dcmCommand
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dconObj
                .Transaction = objTrans
                .Parameters.Add("@LocationID", SqlDbType.VarChar).Value = If(strLocationID, String.Empty)
                ' The date is sent as a date value without its time part, and compared with the
                ' period dates.
                .Parameters.Add("@LoginDate", SqlDbType.DateTime).Value = dtLogindate.Date
            End With
            If Not IsNothing(dcmCommand.Connection) Then
                dadAccessData.SelectCommand = dcmCommand
                dadAccessData.Fill(dsBondApproval, "Month")
            End If
            ' The two lookup parameters are removed so they are not sent with the statements
            ' SaveFinanceData runs on this command, which still carries the connection and
            ' transaction.
            dcmCommand.Parameters.Clear()
            Dim dsVoucher As New dsFaTransaction
            ' If no month row covers the location and date, Rows(0) throws, nothing is saved and
            ' the transaction is rolled back.
            cmdPayment_Click = dsFaCommon.SaveFinanceData(DstData, dcmCommand, CInt(dsBondApproval.Tables("Month").Rows(0)("PERIODID")), False)
            ' The commit comes only after the save returns, so the save's work on this transaction
            ' is kept or discarded as one unit.
            objTrans.Commit()


            dsBondApproval = Nothing
            dcmCommand = Nothing
            dadAccessData = Nothing
        Catch ex As Exception
            dsBondApproval = Nothing
            cmdPayment_Click = Nothing
            dcmCommand = Nothing
            dadAccessData = Nothing

            objException = ex
            ' A failing rollback is ignored, so the original exception is the one reported.
            Try
                objTrans.Rollback()
            Catch
            End Try
        End Try
        'Close the Connected Object
        If dconObj.State = ConnectionState.Open Then
            dconObj.Close()
        End If
        dconObj = Nothing
        objDB = Nothing
        'Throw exception which captured while processing the Main Block
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function


End Class
