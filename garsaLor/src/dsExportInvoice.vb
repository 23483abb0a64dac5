' Reads pending export sales orders and available batch stock for selection screens, and saves an
' export invoice against one order. FillCustomerNOrder, FillOrderDetails and GetAvlBatches are
' independent read queries. Each one takes a connection from DataBaseAccessSystem, fills a DataSet
' and closes the connection. InsertInvoice takes the caller's header and detail DataSets and
' writes everything inside one SQL transaction, committing only if every step succeeds: the
' inventory document, invoice lines, stock issues, order progress, invoice header, finance
' document, tax elements (through CalculateElements) and ledger rows. Each public method catches a
' failure, closes the connection and rethrows it as an ApplicationException that carries the
' original message, the class name and the throwing method's name.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' The class has no fields. Every method builds its own connection, command and adapter, so calls
''' share no state on the instance.
''' </summary>
Public Class dsExportInvoice
    ''' <summary>
    ''' Returns a DataSet with two tables for one company and location. "Customer" lists each
    ''' customer that has a pending (status 'P') order whose document is 'Confirm'. "Order" lists
    ''' those orders, newest document number first. Rows in both tables carry CustomerID, so a
    ''' caller can narrow the order list to the chosen customer. CustomerName is shown as the name,
    ''' ' / ', then the city, or '-' when the city is NULL.
    ''' </summary>
    Public Function FillCustomerNOrder(ByVal StrCom_Id As String, ByVal StrLoc_Id As String) As DataSet
        ' dbConnection supplies the connection. The adapter's Fill works whether it arrives open
        ' or closed, and the check after the Try closes it if it is still open.
        Dim ObjDataBaseAcess As New DataBaseAccessSystem
        Dim ObjSqlConnection As SqlClient.SqlConnection
        Dim ObjDataAdapter As SqlClient.SqlDataAdapter
        Dim ObjSqlCommand As New SqlClient.SqlCommand
        Dim ObjDataSet As DataSet
        Dim strSelectSql As String
        ' Holds a caught failure so that the cleanup below runs before the error is rethrown.
        Dim objException As Exception = Nothing

        ObjSqlConnection = ObjDataBaseAcess.dbConnection
        ObjDataAdapter = New SqlClient.SqlDataAdapter
        ObjDataSet = New DataSet
        Try
            strSelectSql = ""

            ' DISTINCT is needed because a customer can have several pending orders at the
            ' location. Without it, each customer would repeat once per such order.
            strSelectSql = "select distinct comCustomerMstr.CustomerID ,comCustomerMstr.CustomerCode,comCustomerMstr.CustomerName + ' / ' + isnull(comCustomerMstr.City,'-') as CustomerName "
            strSelectSql = strSelectSql & " from comCustomerMstr  inner join ExpSalesOrder on"
            strSelectSql = strSelectSql & " comCustomerMstr.CustomerID =ExpSalesOrder.AccountID inner join comcustomerloc"
            ' The comcustomerloc join requires the customer to be linked to the document's
            ' location. A pending order for a customer without such a link does not appear.
            strSelectSql = strSelectSql & " on comCustomerMstr .CustomerID =comcustomerloc.CustomerID inner join document"
            strSelectSql = strSelectSql & " on comcustomerloc.LocationID =document.LocationID and ExpSalesOrder.DocumentID =document.DocumentID  "
            strSelectSql = strSelectSql & " where  ExpSalesOrder.status='P' and document.status='Confirm' "
            strSelectSql = strSelectSql & " and document.CompanyID =@CompanyID and document.LocationID =@LocationID"
            ' If() turns a Nothing id into an empty string, so the query runs and returns no rows
            ' instead of sending a parameter with no value.
            ObjSqlCommand.Parameters.AddWithValue("@CompanyID", If(StrCom_Id, ""))
            ObjSqlCommand.Parameters.AddWithValue("@LocationID", If(StrLoc_Id, ""))
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSelectSql
                .Connection = ObjSqlConnection
            End With
            ObjDataAdapter.SelectCommand = ObjSqlCommand
            ObjDataAdapter.Fill(ObjDataSet, "Customer")
            ' The second query reuses the same command, so the @CompanyID and @LocationID
            ' parameters added above are still attached and bind here too. It has no DISTINCT and
            ' returns one row per order. UserDocumentNumber is rewritten as the number, ' -- ',
            ' and the date in style 103 (dd/mm/yyyy).
            strSelectSql = "select ExpSalesOrder.AccountID as CustomerID,comCustomerMstr.CustomerCode,comCustomerMstr.CustomerName + ' / ' + isnull(comCustomerMstr.City,'-') as CustomerName,"
            strSelectSql = strSelectSql & " ExpSalesOrder.documentid, document.UserDocumentNumber + ' -- ' + convert(varchar(20),document.DocumentDate,103)  as UserDocumentNumber, document.DocumentDate,document.LOBID"
            strSelectSql = strSelectSql & " from comCustomerMstr  inner join ExpSalesOrder on"
            strSelectSql = strSelectSql & " comCustomerMstr.CustomerID =ExpSalesOrder.AccountID inner join comcustomerloc"
            strSelectSql = strSelectSql & " on ExpSalesOrder.AccountID   =comcustomerloc.CustomerID inner join document"
            strSelectSql = strSelectSql & " on comcustomerloc.LocationID =document.LocationID and ExpSalesOrder.DocumentID =document.DocumentID  "
            strSelectSql = strSelectSql & " where  ExpSalesOrder.status='P' and document.status='Confirm' "
            strSelectSql = strSelectSql & " and document.CompanyID =@CompanyID and document.LocationID =@LocationID"
            strSelectSql = strSelectSql & " order by document.DocumentNumber desc"
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSelectSql
                .Connection = ObjSqlConnection
            End With
            ObjDataAdapter.SelectCommand = ObjSqlCommand
            ' Filling the same DataSet under another name adds "Order" beside "Customer" rather
            ' than replacing it.
            ObjDataAdapter.Fill(ObjDataSet, "Order")

            ' The result is assigned only on success. On failure the rethrow below ends the call,
            ' so no partly filled DataSet is returned.
            FillCustomerNOrder = ObjDataSet
        Catch ex As Exception
            objException = ex
        End Try

        ' This runs on both the success and the failure path, because the catch only records the
        ' exception.
        If ObjSqlConnection.State = ConnectionState.Open Then
            ObjSqlConnection.Close()
        End If
        ObjSqlConnection = Nothing
        ObjDataAdapter = Nothing
        ObjSqlCommand = Nothing
        ObjDataBaseAcess = Nothing
        ' The new exception carries only text: the original message, a new line,
        ' 'dsExportInvoice:' and the TargetSite name. That name belongs to the method that threw,
        ' which may be a library method rather than one of these. No inner exception is attached.
        If Not (objException Is Nothing) Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
    ''' <summary>
    ''' Returns, in table "OrderDtls", the outstanding lines of one order (strDocumentID) at the
    ''' given company and location, one row per product, rate, value and MRP group. Qty sums the
    ''' ordered paid quantity, and Inv_Qty the paid quantity already invoiced. OrdQty is their
    ''' difference, and Free_Qty is the free quantity still to invoice. For example, Qty 10, Inv_Qty
    ''' 6, Free_Qty 2 and Free_Inv_Qty 1 give OrdQty 4 and Free_Qty 1.
    ''' </summary>
    Public Function FillOrderDetails(ByVal StrCom_Id As String, ByVal StrLoc_Id As String, ByVal strDocumentID As String) As DataSet
        Dim ObjDataBaseAcess As New DataBaseAccessSystem
        Dim ObjSqlConnection As SqlClient.SqlConnection
        Dim ObjDataAdapter As SqlClient.SqlDataAdapter
        Dim ObjSqlCommand As New SqlClient.SqlCommand
        Dim ObjDataSet As DataSet
        Dim strSelectSql As String
        Dim objException As Exception = Nothing


        ObjSqlConnection = ObjDataBaseAcess.dbConnection
        ObjDataAdapter = New SqlClient.SqlDataAdapter
        ObjDataSet = New DataSet
        Try
            strSelectSql = ""
            strSelectSql = " select document.documentid, document.UserDocumentNumber ,document.DocumentDate,"
            strSelectSql = strSelectSql & " ExpSalesOrderDtls.ProductID, product.Name as ProductName, product.Code as ProductCode "
            strSelectSql = strSelectSql & " ,sum(Qty) as Qty,sum(isnull(Free_Qty,0) - isnull(Free_Inv_Qty,0))as Free_Qty,sum(isnull(Inv_Qty,0)) as Inv_Qty"
            strSelectSql = strSelectSql & " ,(sum(Qty)-sum(isnull(Inv_Qty,0))) as OrdQty, Rate, value "
            strSelectSql = strSelectSql & " ,isnull(MRP,0)as MRP"
            strSelectSql = strSelectSql & " from document  inner join expSalesorder on Document.DocumentID=expSalesorder.DocumentID  inner join ExpSalesOrderDtls  "
            strSelectSql = strSelectSql & " on  document.documentID=ExpSalesOrderDtls.documentID"
            strSelectSql = strSelectSql & " inner join product on ExpSalesOrderDtls.ProductID =product.ProductID  "
            ' These company, location and document conditions sit in the ON clause of an inner
            ' join, where they filter rows just as a WHERE clause would.
            strSelectSql = strSelectSql & " and document.CompanyID =@CompanyID and document.LocationID =@LocationID"
            strSelectSql = strSelectSql & " and Document.DocumentID=@DocumentID"
            ' ExpProductPrice is matched through product.SND_PROD_ID, not ProductID. A line
            ' appears only if the product has an active price row for the document's location and
            ' currency and the order's account, with a FROM_DATE to TO_DATE range that contains
            ' the document date. Lines without such a row are left out.
            strSelectSql = strSelectSql & " inner join ExpProductPrice ON ExpProductPrice.PROD_ID=product.SND_PROD_ID "
            strSelectSql = strSelectSql & " and ExpProductPrice.LOC_ID=document.LocationID and ExpProductPrice.CurrencyID=document.CurrencyID and ExpProductPrice.Acc_ID=expSalesorder.AccountID  and ExpProductPrice.isactive='Y'"
            strSelectSql = strSelectSql & " and Document.DocumentDate between ExpProductPrice.FROM_DATE and ExpProductPrice.TO_DATE"
            strSelectSql = strSelectSql & " group by document.documentid, document.UserDocumentNumber ,document.DocumentDate,"
            strSelectSql = strSelectSql & " ExpSalesOrderDtls.ProductID, product.Name, product.Code,  Rate, value "
            strSelectSql = strSelectSql & " ,MRP "
            ' A group is kept while paid plus free quantity still exceeds invoiced paid plus
            ' invoiced free. With the numbers above, 12 minus 7 leaves 5, so the line stays. A
            ' fully invoiced line (12 minus 12) drops out.
            strSelectSql = strSelectSql & " Having sum((Qty+isnull(Free_Qty,0)))-sum(isnull(Inv_Qty,0)+isnull(Free_Inv_Qty,0))>0"
            ' A Nothing id is sent as an empty string, which matches no document.
            ObjSqlCommand.Parameters.AddWithValue("@CompanyID", If(StrCom_Id, ""))
            ObjSqlCommand.Parameters.AddWithValue("@LocationID", If(StrLoc_Id, ""))
            ObjSqlCommand.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSelectSql
                .Connection = ObjSqlConnection
            End With
            ObjDataAdapter.SelectCommand = ObjSqlCommand
            ObjDataAdapter.Fill(ObjDataSet, "OrderDtls")
            FillOrderDetails = ObjDataSet
        Catch ex As Exception
            objException = ex
        End Try

        If ObjSqlConnection.State = ConnectionState.Open Then
            ObjSqlConnection.Close()
        End If
        ObjSqlConnection = Nothing
        ObjDataAdapter = Nothing
        ObjSqlCommand = Nothing
        ObjDataBaseAcess = Nothing
        If Not (objException Is Nothing) Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
    ''' <summary>
    ''' Returns, in table "Batch", the batches of one product at one location in the store named by
    ''' the gStrExportStoreId parameter, with their summed balance as AvlQty. Only Approved stock
    ''' with Hold 0 counts. Rows of one batch are merged, keeping the latest expiry and
    ''' manufacturing dates. Batches whose summed balance is not above zero are dropped, and the
    ''' rest are sorted by BatchNo.
    ''' </summary>
    Public Function GetAvlBatches(ByVal StrCom_Id As String, ByVal StrLoc_Id As String, ByVal strProductID As String) As DataSet
        Dim ObjDataBaseAcess As New DataBaseAccessSystem
        Dim ObjSqlConnection As SqlClient.SqlConnection
        Dim ObjDataAdapter As SqlClient.SqlDataAdapter
        Dim ObjSqlCommand As New SqlClient.SqlCommand
        Dim ObjDataSet As DataSet
        Dim strSelectSql As String
        Dim objException As Exception = Nothing
        Dim strStoreId As String

        ObjSqlConnection = ObjDataBaseAcess.dbConnection
        ObjDataAdapter = New SqlClient.SqlDataAdapter
        ObjDataSet = New DataSet
        Try
            strSelectSql = ""
            ' The export store id is read first because the batch query below filters on it.
            strSelectSql = "select ParamValue from comParameter where ParamName='gStrExportStoreId'"
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSelectSql
                .Connection = ObjSqlConnection

            End With
            ' ExecuteScalar, unlike the adapter's Fill, needs an open connection, so this relies
            ' on dbConnection returning one already open. If comParameter has no gStrExportStoreId
            ' row, ExecuteScalar returns Nothing and ToString throws, which ends in the wrapped
            ' ApplicationException.
            strStoreId = ObjSqlCommand.ExecuteScalar.ToString
            strSelectSql = " select LocationID ,ProductID,StoreID ,BatchNo,max(ExpiryDate) as ExpiryDate,max(MfgDate) as MfgDate"
            strSelectSql = strSelectSql & " ,SUM(balanceqty) as AvlQty  from productar where "
            strSelectSql = strSelectSql & " LocationID=@LocationID AND "
            strSelectSql = strSelectSql & " ProductID=@ProductID"
            strSelectSql = strSelectSql & " AND Status='Approved' and Hold=0 and StoreID=@StoreID"
            strSelectSql = strSelectSql & " group by LocationID ,ProductID,StoreID ,BatchNo having SUM(balanceqty)>0"
            strSelectSql = strSelectSql & " order by BatchNo"
            ' Parameters are added only after the store lookup has run, since that query takes
            ' none.
            ObjSqlCommand.Parameters.AddWithValue("@LocationID", If(StrLoc_Id, ""))
            ObjSqlCommand.Parameters.AddWithValue("@ProductID", If(strProductID, ""))
            ObjSqlCommand.Parameters.AddWithValue("@StoreID", strStoreId)
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSelectSql
                .Connection = ObjSqlConnection
            End With
            ObjDataAdapter.SelectCommand = ObjSqlCommand
            ObjDataAdapter.Fill(ObjDataSet, "Batch")

            GetAvlBatches = ObjDataSet
        Catch ex As Exception
            objException = ex
        End Try

        If ObjSqlConnection.State = ConnectionState.Open Then
            ObjSqlConnection.Close()
        End If
        ObjSqlConnection = Nothing
        ObjDataAdapter = Nothing
        ObjSqlCommand = Nothing
        ObjDataBaseAcess = Nothing
        If Not (objException Is Nothing) Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
    ''' <summary>
    ''' Saves one export invoice for the order named in the header row and returns "Invoice Number :
    ''' &lt;number&gt; Saved Successfully". dsOrderHeader must hold a "Header" table whose first row
    ''' gives company, location, LOB, year, month, document type, date, user, account, order and
    ''' billing fields. dsOrderDtls must hold a "Details" table with one row per product and batch.
    ''' In each row, InvQty is the total to issue, including the free part Alct_Free_Qty. All writes
    ''' share ObjSQLTran, so an exception anywhere rolls all of them back.
    ''' </summary>
    Public Function InsertInvoice(ByVal dsOrderHeader As DataSet, ByVal dsOrderDtls As DataSet, ByVal strSystemIP As String) As String
        Dim ObjDataBaseAcess As New DataBaseAccessSystem
        Dim ObjSqlConnection As SqlClient.SqlConnection
        Dim ObjDataAdapter As SqlClient.SqlDataAdapter
        Dim ObjSqlCommand As New SqlClient.SqlCommand
        Dim ObjDataSet As DataSet
        Dim ObjSQLTran As SqlClient.SqlTransaction
        Dim ObjGen As New garsaLor.dsMiscelleanous
        Dim objException As Exception = Nothing
        Dim strSql, strDocumentID, strMasterID, strInvoiceDataID, strInvoiceID, strVatID, strServiceID, strDocNum As String
        Dim strTaxID, strLOBID, strAccountID, strCostCenterCode, StrCostCenterGroupCode, strNarration, strFaGnlLgrID As String
        Dim intRows As Integer
        Dim strProductArId, strStockID, strFAAccountId, strStoreID As String
        Dim dblBalAmount, dblIssueAmount, dblIssueQty, dblRemQty, dblOrdQty, DblInvAmount As Double
        Dim dsProductAr As DataSet
        Dim intar As Integer
        Dim Qty, InvValue, dblOrdInvQty As Double


        ObjSqlConnection = ObjDataBaseAcess.dbConnection
        ' BeginTransaction needs an open connection. Every command below is enlisted in this
        ' transaction because SqlClient will not run a command on a connection with a pending
        ' local transaction unless it is enlisted.
        ObjSQLTran = ObjSqlConnection.BeginTransaction
        ObjDataAdapter = New SqlClient.SqlDataAdapter
        ObjDataSet = New DataSet
        Dim dsTemp As New DataSet
        Dim dsOrdExcRate As DataSet
        Dim DblTotal As Double


        Try
            '*************** Export Invoice Header & Details 
            With ObjSqlCommand
                ' Two GUIDs come from the server. strMasterID keys the inventory Document row and
                ' is reused as DocumentID for invoice lines, stock rows and tax elements, and as
                ' the finance document's SND_DOC_ID. strInvoiceID keys the ExpInvoice row and its
                ' lines.
                .CommandText = "Select newid()"
                .Connection = ObjSqlConnection
                .Transaction = ObjSQLTran
            End With
            strMasterID = ObjSqlCommand.ExecuteScalar.ToString
            With ObjSqlCommand
                .CommandText = "Select newid()"
                .Connection = ObjSqlConnection
                .Transaction = ObjSQLTran
            End With
            strInvoiceID = ObjSqlCommand.ExecuteScalar.ToString

            With dsOrderHeader.Tables("Header").Rows(0)
                ' Get_Doc_ID is handed this connection and transaction along with the header's
                ' company, location, document type, year and date. Its result becomes both
                ' DocumentNumber and UserDocumentNumber, the finance DocNo, and the number in the
                ' returned message.
                strDocNum = ObjGen.Get_Doc_ID(ObjSqlConnection, ObjSQLTran, .Item("CompanyID"), .Item("LocationID"), .Item("DocumentType"), .Item("YearID"), CDate(.Item("DocumentDate")), "", "", "")
                strSql = "select CurrencyID,Exchange_rate from ExpSalesOrder where DocumentID=@OrderID"
                ' The order's currency and exchange rate are filled into a new "OrdExcRate" table
                ' inside the caller's dsOrderHeader. The Document insert, CalculateElements and
                ' the customer debit all read Rows(0) of it. An order id with no ExpSalesOrder row
                ' therefore makes Rows(0) throw, and the whole save rolls back.
                ObjSqlCommand.Parameters.Clear()
                ObjSqlCommand.Parameters.AddWithValue("@OrderID", .Item("OrderID").ToString)
                With ObjSqlCommand
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjSqlConnection

                End With
                ' The command still holds the Transaction set by the newid calls above, so this
                ' adapter select runs inside the open transaction.
                ObjDataAdapter.SelectCommand = ObjSqlCommand
                ObjDataAdapter.Fill(dsOrderHeader, "OrdExcRate")
                strSql = "Insert Into Document "
                strSql = strSql & " (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType,DocumentDate,DocumentNumber,UserDocumentNumber, "
                strSql = strSql & " DueDate,CurrencyID,ExchangeRate,Remarks,Status,Preparedby,PreparedDate,SysDate,CreatedBy) "
                strSql = strSql & " VALUES ( @DocumentID,"
                strSql = strSql & "@CompanyID,"
                strSql = strSql & "@LocationID,"
                strSql = strSql & "@LOBID,"
                strSql = strSql & "@YearID,"
                strSql = strSql & "@DocumentType,"
                strSql = strSql & "@DocumentDate,"
                strSql = strSql & "@DocumentNumber,"
                strSql = strSql & "@UserDocumentNumber,"
                strSql = strSql & "NULL,"

                strSql = strSql & "@CurrencyID,"
                ' Remarks is fixed as 'Export Invoice' and Status as 'Y'. DueDate above is always
                ' NULL, and SysDate takes the server's getdate().
                strSql = strSql & "@ExchangeRate,'Export Invoice','Y',"
                strSql = strSql & "@Preparedby,@PreparedDate,"
                strSql = strSql & " getdate(),@CreatedBy) "
                ObjSqlCommand.Parameters.Clear()
                ObjSqlCommand.Parameters.AddWithValue("@DocumentID", strMasterID)
                ObjSqlCommand.Parameters.AddWithValue("@CompanyID", .Item("CompanyID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@LocationID", .Item("LocationID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@LOBID", .Item("LobID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@YearID", .Item("YearID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@DocumentType", .Item("DocumentType").ToString)
                ' DocumentDate and PreparedDate are both sent as MM/dd/yyyy text built from the
                ' header date, so PreparedDate records the invoice date rather than the moment of
                ' saving.
                ObjSqlCommand.Parameters.AddWithValue("@DocumentDate", Format(.Item("DocumentDate"), "MM/dd/yyyy"))
                ObjSqlCommand.Parameters.AddWithValue("@DocumentNumber", strDocNum)
                ObjSqlCommand.Parameters.AddWithValue("@UserDocumentNumber", strDocNum)
                ObjSqlCommand.Parameters.AddWithValue("@CurrencyID", dsOrderHeader.Tables("OrdExcRate").Rows(0).Item("CurrencyID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@ExchangeRate", dsOrderHeader.Tables("OrdExcRate").Rows(0).Item("Exchange_rate").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@Preparedby", .Item("UserID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@PreparedDate", Format(.Item("DocumentDate"), "MM/dd/yyyy"))
                ObjSqlCommand.Parameters.AddWithValue("@CreatedBy", .Item("UserID").ToString)
                With ObjSqlCommand
                    .CommandText = strSql
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    .ExecuteNonQuery()
                End With
            End With

            ' Each detail row with a positive InvQty produces one ExpInvoiceData line, one or more
            ' Stock issue rows, an update of the order line, and a check of whether the order is
            ' now fully invoiced. Rows whose InvQty is zero or less are skipped entirely.
            For intRows = 0 To dsOrderDtls.Tables("Details").Rows.Count - 1
                strInvoiceDataID = ""
                ' dsProductAr is recreated for each row, so the ProductAr table filled below holds
                ' only this row's batch stock.
                dsProductAr = New DataSet
                With dsOrderDtls.Tables("Details").Rows(intRows)
                    If Val(.Item("InvQty")) > 0 Then
                        With ObjSqlCommand
                            .CommandText = "Select newid()"
                            .Connection = ObjSqlConnection
                            .Transaction = ObjSQLTran
                        End With
                        strInvoiceDataID = ObjSqlCommand.ExecuteScalar.ToString
                        strSql = "Insert Into ExpInvoiceData "
                        strSql = strSql & " (InvoiceDataID,InvoiceID,DocumentID,ProductID,BatchNo,MfgDate,ExpiryDate,Qty,Rate,Free_Qty,MRP)"
                        strSql = strSql & " Values ("
                        strSql = strSql & " @InvoiceDataID,"
                        strSql = strSql & "@InvoiceID,"
                        strSql = strSql & "@DocumentID,"
                        strSql = strSql & "@ProductID,"
                        strSql = strSql & "@BatchNo,"
                        strSql = strSql & "@MfgDate,"
                        strSql = strSql & "@ExpiryDate,"
                        strSql = strSql & "@Qty,"
                        strSql = strSql & "@Rate,"
                        strSql = strSql & "@Free_Qty,"
                        strSql = strSql & " @MRP)"
                        ObjSqlCommand.Parameters.Clear()
                        ObjSqlCommand.Parameters.AddWithValue("@InvoiceDataID", strInvoiceDataID)
                        ObjSqlCommand.Parameters.AddWithValue("@InvoiceID", strInvoiceID)
                        ObjSqlCommand.Parameters.AddWithValue("@DocumentID", strMasterID)
                        ObjSqlCommand.Parameters.AddWithValue("@ProductID", .Item("ProductId").ToString)
                        ObjSqlCommand.Parameters.AddWithValue("@BatchNo", .Item("Batch").ToString)
                        If Not IsDBNull(.Item("MfgDate")) Then
                            ObjSqlCommand.Parameters.AddWithValue("@MfgDate", Format(.Item("MfgDate"), "MM/dd/yyyy"))
                        Else
                            ObjSqlCommand.Parameters.AddWithValue("@MfgDate", DBNull.Value)
                        End If
                        If Not IsDBNull(.Item("ExpDate")) Then
                            ObjSqlCommand.Parameters.AddWithValue("@ExpiryDate", Format(.Item("ExpDate"), "MM/dd/yyyy"))
                        Else
                            ObjSqlCommand.Parameters.AddWithValue("@ExpiryDate", DBNull.Value)
                        End If
                        ' Qty stores the paid part only. With InvQty 10 and Alct_Free_Qty 2, the
                        ' line gets Qty 8 and Free_Qty 2.
                        ObjSqlCommand.Parameters.AddWithValue("@Qty", Val(.Item("InvQty") - .Item("Alct_Free_Qty")).ToString)
                        ObjSqlCommand.Parameters.AddWithValue("@Rate", .Item("Rate").ToString)
                        ObjSqlCommand.Parameters.AddWithValue("@Free_Qty", .Item("Alct_Free_Qty").ToString)
                        ObjSqlCommand.Parameters.AddWithValue("@MRP", .Item("MRP"))
                        With ObjSqlCommand
                            .CommandText = strSql
                            .Connection = ObjSqlConnection
                            .Transaction = ObjSQLTran
                            .ExecuteNonQuery()
                        End With

                        ' DblTotal accumulates paid quantity times rate in the order's currency,
                        ' and free units add nothing. Eight paid units at rate 12.5 add 100. The
                        ' total later becomes ExpInvoice.Doc_Value and, multiplied by the exchange
                        ' rate, the customer debit.
                        DblTotal = DblTotal + (Val(.Item("InvQty") - .Item("Alct_Free_Qty")) * Val(.Item("Rate")))


                        ' The stock to consume is the full InvQty, free units included. In the
                        ' example above, 10 units leave stock although only 8 are charged.
                        dblOrdInvQty = Val(.Item("InvQty"))

                        ' The export store id is read from comParameter again for each detail row.
                        ' It is the same parameter that filters GetAvlBatches' batch list.
                        strSql = "select ParamValue from comParameter where ParamName='gStrExportStoreId'"
                        With ObjSqlCommand
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = ObjSqlConnection

                        End With
                        strStoreID = ObjSqlCommand.ExecuteScalar.ToString

                        ' Candidate stock rows are this product's Approved rows with a positive
                        ' balance, in the chosen batch and the export store at the header's
                        ' location. They are sorted by earliest expiry, so the consumption below
                        ' follows expiry order within the batch.
                        strSql = "Select ProductArID,BalanceQty,StoreID  from ProductAr Where"
                        strSql = strSql & " LocationId=@LocationID and ProductID=@ProductID "
                        strSql = strSql & " and BatchNo=@BatchNo and BalanceQty>0 and status='Approved' "
                        strSql = strSql & " and StoreID=@StoreID Order by ExpiryDate"
                        ObjSqlCommand.Parameters.Clear()
                        ObjSqlCommand.Parameters.AddWithValue("@LocationID", dsOrderHeader.Tables("Header").Rows(0).Item("LocationID").ToString)
                        ObjSqlCommand.Parameters.AddWithValue("@ProductID", .Item("ProductId").ToString)
                        ObjSqlCommand.Parameters.AddWithValue("@BatchNo", .Item("Batch").ToString)
                        ObjSqlCommand.Parameters.AddWithValue("@StoreID", strStoreID)
                        With ObjSqlCommand
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = ObjSqlConnection
                        End With
                        ObjDataAdapter.SelectCommand = ObjSqlCommand
                        ObjDataAdapter.Fill(dsProductAr, "ProductAr")

                        If dsProductAr.Tables("ProductAr").Rows.Count > 0 Then
                            ' Stock rows are consumed in expiry order until dblOrdInvQty reaches
                            ' zero. For example, if 12 units are needed and the rows hold 8 and
                            ' 10, the first row gives 8 and the second gives 4. If the balances
                            ' together hold less than needed, the loop ends with dblOrdInvQty
                            ' still above zero and the save fails and rolls back.
                            For intar = 0 To dsProductAr.Tables("ProductAr").Rows.Count - 1
                                ' Once the needed quantity reaches zero, the remaining stock rows
                                ' are passed over without any write.
                                If dblOrdInvQty > 0 Then
                                    Qty = dsProductAr.Tables("ProductAr").Rows(intar).Item("BalanceQty")
                                    If Qty > dblOrdInvQty Then

                                        InvValue = Val(dblOrdInvQty)
                                        dblOrdInvQty = 0
                                    Else
                                        InvValue = Val(Qty)
                                        dblOrdInvQty = dblOrdInvQty - Qty
                                    End If
                                    With ObjSqlCommand
                                        .CommandText = "Select newid()"
                                        .Connection = ObjSqlConnection
                                        .Transaction = ObjSQLTran
                                    End With
                                    strStockID = ObjSqlCommand.ExecuteScalar.ToString
                                    ' Each consumed slice gets its own Stock row under a fresh
                                    ' GUID, pointing at the ProductAr row it draws from. One
                                    ' detail line can therefore produce several Stock rows.
                                    strSql = "Insert into Stock"
                                    strSql = strSql & " (StockID,DocumentID,ProductID,StandardID,ProductArID,Batch,StoreID,AccountID,InQuantity,OutQuantity,"
                                    strSql = strSql & " Source, Cost, ReasonID, Status, IsPosted, RefQuantity, LCostFactor)"
                                    strSql = strSql & " Values ( @StockID, "
                                    strSql = strSql & "@DocumentID,"
                                    strSql = strSql & "@ProductID,NULL,"
                                    strSql = strSql & "@ProductArID,"
                                    strSql = strSql & "@Batch,"
                                    strSql = strSql & "@StoreID,"
                                    strSql = strSql & "@AccountID,"
                                    ' OutQuantity is InvValue, the slice taken from this stock
                                    ' row. Cost is that slice times the rate: taking 4 units at
                                    ' rate 5 gives a cost of 20.
                                    strSql = strSql & " 0, " & Val(InvValue) & ",'I',"
                                    strSql = strSql & " " & (Val(InvValue) * Val(.Item("Rate"))) & ","
                                    ' Every issue row gets NULL ReasonID and LCostFactor, Status
                                    ' 'Approved', IsPosted '1' and RefQuantity 0.
                                    strSql = strSql & " NULL,'Approved','1',0,NULL)"
                                    ObjSqlCommand.Parameters.Clear()
                                    ObjSqlCommand.Parameters.AddWithValue("@StockID", strStockID)
                                    ObjSqlCommand.Parameters.AddWithValue("@DocumentID", strMasterID)
                                    ObjSqlCommand.Parameters.AddWithValue("@ProductID", .Item("ProductID").ToString)
                                    ObjSqlCommand.Parameters.AddWithValue("@ProductArID", dsProductAr.Tables("ProductAr").Rows(intar).Item("ProductArID").ToString)
                                    ObjSqlCommand.Parameters.AddWithValue("@Batch", .Item("Batch").ToString)
                                    ObjSqlCommand.Parameters.AddWithValue("@StoreID", dsProductAr.Tables("ProductAr").Rows(intar).Item("StoreID").ToString)
                                    ' AccountID on the stock row is the header's customer account.
                                    ObjSqlCommand.Parameters.AddWithValue("@AccountID", dsOrderHeader.Tables("Header").Rows(0).Item("AccountID").ToString)
                                    With ObjSqlCommand
                                        .CommandText = strSql
                                        .Connection = ObjSqlConnection
                                        .Transaction = ObjSQLTran
                                        .ExecuteNonQuery()
                                    End With

                                    ' This update runs only for the first batch-stock row
                                    ' consumed, so the line's full paid and free quantities are
                                    ' added to the order line once. Only ExpSalesOrderDtls rows
                                    ' matching both the order and the product are changed.
                                    If intar = 0 Then
                                        ' The paid amount is InvQty minus Alct_Free_Qty. With
                                        ' InvQty 10 and Alct_Free_Qty 2, Inv_Qty grows by 8 and
                                        ' Free_Inv_Qty by 2. Both amounts are placed in the SQL
                                        ' text as numbers, while the order and product are bound
                                        ' as parameters.
                                        strSql = "Update ExpSalesOrderDtls Set Inv_Qty=(isnull(Inv_Qty,0) + " & Val(.Item("InvQty") - Val(.Item("Alct_Free_Qty"))) & ")"
                                        strSql = strSql & " , Free_Inv_Qty=isnull(Free_Inv_Qty,0) + " & Val(.Item("Alct_Free_Qty")) & ""
                                        strSql = strSql & " where DocumentID=@OrderID and ProductID=@ProductID "
                                        ObjSqlCommand.Parameters.Clear()
                                        ObjSqlCommand.Parameters.AddWithValue("@OrderID", dsOrderHeader.Tables("Header").Rows(0).Item("OrderID").ToString)
                                        ObjSqlCommand.Parameters.AddWithValue("@ProductID", .Item("ProductID").ToString)
                                        With ObjSqlCommand
                                            .CommandText = strSql
                                            .Connection = ObjSqlConnection
                                            .Transaction = ObjSQLTran
                                            .ExecuteNonQuery()
                                        End With
                                    End If
                                End If
                            Next
                            If dblOrdInvQty > 0 Then
                                Throw New ApplicationException("Stock Not Available in ProductAr : " & .Item("ProductName"))
                            End If
                        Else
                            ' If the batch has no stock row at all, the save fails the same way,
                            ' and the message names the product.
                            Throw New ApplicationException("Stock Not Available in ProductAr : " & .Item("ProductName"))
                        End If
                        ' After each line, the order's outstanding quantity is recomputed over all
                        ' its lines: ordered paid plus free, minus invoiced paid plus free. This
                        ' includes the updates just made in this transaction. For example, ordered
                        ' 10 + 2 and invoiced 10 + 2 on every line leaves 0.
                        strSql = "Select sum(Qty+isnull(Free_Qty,0)) -sum(isnull(Inv_qty,0)+isnull(Free_Inv_Qty,0)) as Qty from ExpSalesOrderDtls "
                        strSql = strSql & " Where DocumentID=@OrderID group by DocumentID"
                        ObjSqlCommand.Parameters.Clear()
                        ObjSqlCommand.Parameters.AddWithValue("@OrderID", dsOrderHeader.Tables("Header").Rows(0).Item("OrderID").ToString)
                        With ObjSqlCommand
                            .CommandText = strSql
                            .Connection = ObjSqlConnection
                            .Transaction = ObjSQLTran
                        End With
                        ' ExecuteScalar returns Nothing when the order has no lines. That converts
                        ' to 0, so such an order is marked too.
                        dblOrdQty = ObjSqlCommand.ExecuteScalar
                        If Val(dblOrdQty) = 0 Then
                            ' Status 'E' takes the order out of FillCustomerNOrder, whose queries
                            ' require status 'P'. The @OrderID parameter from the query above is
                            ' still attached and binds here.
                            strSql = "Update ExpSalesOrder set Status='E'"
                            strSql = strSql & " Where DocumentID=@OrderID"
                            With ObjSqlCommand
                                .CommandText = strSql
                                .Connection = ObjSqlConnection
                                .Transaction = ObjSQLTran
                                .ExecuteNonQuery()
                            End With
                        End If
                    End If
                End With
            Next

            ' One ExpInvoice header row follows the lines. It reuses strInvoiceID and strMasterID
            ' and copies account, bill base, customer type, credit days and order id from the
            ' header row. The remaining columns get fixed zeros or NULLs.
            strSql = " Insert into ExpInvoice"
            strSql = strSql & " (InvoiceID,DocumentID,AccountID,Bill_Base,Cust_Type,Cr_Days,Packages,Lr_No,Lr_Date,Transporter_Id,Transporter_Name,"
            strSql = strSql & " Freight, RoadPermit, Disc_Per, Cash_Disc, Cash_DiscPer,OrderID,Doc_Value,To_Packages,Shipping_Mark,Terms_Shipment) Values("
            strSql = strSql & "@InvoiceID,"
            strSql = strSql & "@DocumentID,"
            ' Inside this With, .Item refers to the header row, except within the nested With
            ' ObjSqlCommand blocks.
            With dsOrderHeader.Tables("Header").Rows(0)
                strSql = strSql & "@AccountID,"
                strSql = strSql & "@Bill_Base,"
                strSql = strSql & "@Cust_Type,"
                strSql = strSql & "@Cr_Days,0,null,null,null,null,0,null,0,0,0,@OrderID,"
                ' Doc_Value is DblTotal in the order's currency, rounded to 2 decimals and written
                ' into the SQL text. Math.Round defaults to round-half-to-even, so 2.125 becomes
                ' 2.12.
                strSql = strSql & Math.Round(DblTotal, 2) & ",0,null,null)"
                ObjSqlCommand.Parameters.Clear()
                ObjSqlCommand.Parameters.AddWithValue("@InvoiceID", strInvoiceID)
                ObjSqlCommand.Parameters.AddWithValue("@DocumentID", strMasterID)
                ObjSqlCommand.Parameters.AddWithValue("@AccountID", .Item("AccountID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@Bill_Base", .Item("Bill_Base").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@Cust_Type", .Item("Cust_Type").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@Cr_Days", .Item("Cr_Days").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@OrderID", .Item("OrderID").ToString)
                With ObjSqlCommand
                    .CommandText = strSql
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    .ExecuteNonQuery()
                End With

                With ObjSqlCommand
                    .CommandText = "Select newid()"
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    ' A third GUID, strDocumentID, keys the finance document and every ledger row
                    ' posted for it.
                    strDocumentID = ObjSqlCommand.ExecuteScalar.ToString
                    strSql = "select ParamValue from comParameter where ParamName='gStrExportLobId'"
                    With ObjSqlCommand
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = ObjSqlConnection

                    End With
                    ' The LOB id read from gStrExportLobId is used for the faGLAnalysis rows,
                    ' while the header's own LobID goes on the inventory Document.
                    strLOBID = ObjSqlCommand.ExecuteScalar.ToString

                End With

                ' The finance document is a voucher of type 'SBCU' with status 'V', numbered with
                ' the same strDocNum. It links back to the inventory Document through SND_DOC_ID =
                ' strMasterID, and its RefNo reads 'Export Invoice No :' followed by that number.
                strSql = "Insert Into fadocuments"
                strSql = strSql & " (DocumentID,DocNo,DocDate,DocType,RefNo,RefDate,DueDate,Narration,Status,UserID,"
                strSql = strSql & " SystemDate,IsPDC,CompanyID,LocationID,YearID,MonthID,isRecurring,SND_DOC_ID) Values ("
                strSql = strSql & " @DocumentID,"
                strSql = strSql & " @DocNo,@DocDate,'SBCU',"
                strSql = strSql & " @RefNo,@RefDate,NULL,"
                strSql = strSql & " 'Export Invoice','V',@UserID,getdate(),'N',@CompanyID,@LocationID,@YearID,"
                strSql = strSql & "@MonthID,'N',@SND_DOC_ID )"
                ObjSqlCommand.Parameters.Clear()
                ObjSqlCommand.Parameters.AddWithValue("@DocumentID", strDocumentID)
                ObjSqlCommand.Parameters.AddWithValue("@DocNo", strDocNum)
                ObjSqlCommand.Parameters.AddWithValue("@DocDate", Format(.Item("DocumentDate"), "MM/dd/yyyy"))
                ObjSqlCommand.Parameters.AddWithValue("@RefNo", "Export Invoice No :" & strDocNum)
                ObjSqlCommand.Parameters.AddWithValue("@RefDate", Format(.Item("DocumentDate"), "MM/dd/yyyy"))
                ObjSqlCommand.Parameters.AddWithValue("@UserID", .Item("UserID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@CompanyID", .Item("CompanyID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@LocationID", .Item("LocationID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@YearID", .Item("YearID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@MonthID", .Item("MonthID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@SND_DOC_ID", strMasterID)
                With ObjSqlCommand
                    .CommandText = strSql
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    .ExecuteNonQuery()
                End With
                ' CalculateElements must run at this point. It reads the ExpInvoiceData rows
                ' written above under strMasterID, and the tax ledger insert below reads the
                ' ExpTaxData rows it writes under the same id.
                CalculateElements(strMasterID, dsOrderHeader, ObjSqlConnection, ObjSQLTran)
                '****************** Posting taxes to GLs ***********************************************************
                ' Debit Customer Account with the Invoice Value 
                With ObjSqlCommand
                    .CommandText = "Select newid()"
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    ' strFaGnlLgrID keys the customer's ledger row. The tax ledger rows below get
                    ' their ids from NewID() inside the SQL.
                    strFaGnlLgrID = .ExecuteScalar.ToString

                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CustomerID", dsOrderHeader.Tables("Header").Rows(0).Item("AccountID").ToString)
                    .CommandText = "Select AccountID from comCustomerMstr where CustomerID=@CustomerID"
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    ' MainAccountID for the customer row is the AccountID stored on the customer
                    ' master. The row's own AccountID is the customer id from the header.
                    strAccountID = .ExecuteScalar.ToString
                End With
                strSql = "INSERT INTO faGeneralLedger "
                strSql = strSql & " (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry, MainAccountID)  VALUES("
                ' The customer is debited DblTotal converted at the order's exchange rate and
                ' rounded to 2 decimals. For example, 250 at rate 82.5 gives 20625. AccountType is
                ' 'CUST' and Credit is 0.
                strSql = strSql & " @GeneralLedgerID,@DocumentID," & Math.Round(DblTotal * Val(dsOrderHeader.Tables("OrdExcRate").Rows(0).Item("Exchange_rate")), 2) & ",0,'CUST',"
                strSql = strSql & "@AccountID,"
                strSql = strSql & "@LocationID,'',1,0,@MainAccountID)"
                ObjSqlCommand.Parameters.Clear()
                ObjSqlCommand.Parameters.AddWithValue("@GeneralLedgerID", strFaGnlLgrID)
                ObjSqlCommand.Parameters.AddWithValue("@DocumentID", strDocumentID)
                ObjSqlCommand.Parameters.AddWithValue("@AccountID", .Item("AccountID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@LocationID", .Item("LocationID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@MainAccountID", strAccountID)
                With ObjSqlCommand
                    .CommandText = strSql
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    .ExecuteNonQuery()
                End With


                ' Tax elements are posted as one ledger row per mapped account. ExpTaxData rows of
                ' strMasterID join faSndElementMapping by element id, filtered by literal
                ' location, LOB, tax base and document type codes, and are grouped by ACCOUNTID.
                ' Effect 'A' values above zero count as credit. Negative 'A' values count as debit
                ' by absolute value, and effect 'L' values count as debit. The outer select nets
                ' each group to one side: 'A' values 500 and -120 give DEBIT 120 and CREDIT 500,
                ' posted as Debit 0 and Credit 380.
                strSql = "INSERT INTO faGeneralLedger "
                strSql = strSql & " (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry, MainAccountID)  "
                strSql = strSql & " select GeneralLedgerID,DocumentID, "
                strSql = strSql & " case when DEBIT> CREDIT then ((DEBIT - CREDIT)) else 0 end , "
                strSql = strSql & " case when DEBIT< CREDIT then ((CREDIT - DEBIT))  else 0 end,  "
                strSql = strSql & " AccountType, ACCOUNTID, LocationID, Narration, SeqNo, isContraEntry, MainAccountID"
                strSql = strSql & " From(SELECT NewID() as GeneralLedgerID ,@DocumentID as DocumentID, "
                strSql = strSql & " SUM(CASE WHEN Exptaxdata.EFFECT ='A' and Exptaxdata.ELE_VALUE < 0 THEN abs(Exptaxdata.ELE_VALUE) "
                strSql = strSql & " WHEN Exptaxdata.EFFECT = 'L' THEN Exptaxdata.ELE_VALUE             "
                strSql = strSql & " ELSE 0 END) AS DEBIT, SUM(CASE WHEN Exptaxdata.EFFECT ='A' and Exptaxdata.ELE_VALUE > 0 THEN Exptaxdata.ELE_VALUE "
                strSql = strSql & " ELSE 0 END) AS CREDIT, "
                strSql = strSql & " 'GLDR' as AccountType, faSndElementMapping.ACCOUNTID, @LocationID as LocationID, '' Narration , 1 SeqNo , 0 isContraEntry, Null  MainAccountID            "
                strSql = strSql & " FROM faSndElementMapping INNER JOIN "
                strSql = strSql & " Exptaxdata Exptaxdata ON  "
                strSql = strSql & " faSndElementMapping.ELEMENT_ID = Exptaxdata.ELEMENT_ID"
                strSql = strSql & " where Exptaxdata.DocumentID  = @MasterID and "
                strSql = strSql & " (faSndElementMapping.LOC_ID in('FA01','')) AND (faSndElementMapping.LOB_ID in('','OR06')) "
                strSql = strSql & " AND (faSndElementMapping.TAX_BASE in('','ALL')) AND (faSndElementMapping.DocType = 'ININ') "
                ' Elements with zero value, such as the ones CalculateElements sets to 0, add
                ' nothing to the ledger.
                strSql = strSql & " and ELE_VALUE<>0 "
                strSql = strSql & " GROUP BY faSndElementMapping.ACCOUNTID)tbl"
                ObjSqlCommand.Parameters.Clear()
                ObjSqlCommand.Parameters.AddWithValue("@DocumentID", strDocumentID)
                ObjSqlCommand.Parameters.AddWithValue("@LocationID", .Item("LocationID").ToString)
                ObjSqlCommand.Parameters.AddWithValue("@MasterID", strMasterID)
                With ObjSqlCommand
                    .CommandText = strSql
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    ' intRows now holds the inserted row count. Zero means no non-zero element of
                    ' this document matched a mapping row, and the save is aborted and rolled
                    ' back.
                    intRows = .ExecuteNonQuery
                End With
                If intRows = 0 Then
                    Throw New ApplicationException("FA - SND Element Mapping Not Done in Table  faSndElementMapping: dsExportInvoice : InsertInvoice") 'Error Occurs 
                End If

                With ObjSqlCommand
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LOBID", dsOrderHeader.Tables("Header").Rows(0).Item("LobID").ToString)
                    .CommandText = "Select FaGroupID from comLineOfBusiness where LOBID=@LOBID"
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    StrCostCenterGroupCode = .ExecuteScalar.ToString
                End With
                ' Each 'GLDR' ledger row of this finance document gets one faGLAnalysis row. Its
                ' Amount is the absolute value of Debit minus Credit, so a 380 credit gives 380.
                ' It carries the export LOB id from comParameter and fixed cost-centre codes and
                ' names. The 'CUST' debit gets no analysis row.
                strSql = "INSERT INTO faGLAnalysis(GLAnalysisID,GeneralLedgerID,LOBID,"
                strSql = strSql & " CostCenterCode,CostCenterGroupCode, CostCenterName,CostCenterGroupName,"
                strSql = strSql & " Amount, SeqNo,  GroupLevel1Code, GroupLevel2Code,GroupLevel1Name,"
                strSql = strSql & "  GroupLevel2Name) "
                strSql = strSql & " Select newid(),GeneralLedgerID,@LOBID LOBID"
                strSql = strSql & " ,'1000' CostCenterCode,'2000' CostCenterGroupCode"
                strSql = strSql & " ,'Group 1' CostCenterName,'Export'CostCenterGroupName"
                strSql = strSql & " ,abs(Debit-Credit)Amount,1 as SeqNo,''GroupLevel1Code,''GroupLevel2Code "
                strSql = strSql & " ,''GroupLevel1Name,''GroupLevel2Name from faGeneralLedger where"
                strSql = strSql & " faGeneralLedger.DocumentID= @DocumentID and faGeneralLedger.ACCOUNTTYPE='GLDR' "
                ObjSqlCommand.Parameters.Clear()
                ObjSqlCommand.Parameters.AddWithValue("@LOBID", strLOBID)
                ObjSqlCommand.Parameters.AddWithValue("@DocumentID", strDocumentID)
                With ObjSqlCommand
                    .CommandText = strSql
                    .Connection = ObjSqlConnection
                    .Transaction = ObjSQLTran
                    .ExecuteNonQuery()
                End With
            End With
            ' Commit is reached only after every insert and update above has succeeded. Any throw
            ' before it jumps to the catch, which rolls all of them back.
            ObjSQLTran.Commit()
            InsertInvoice = "Invoice Number : " & strDocNum & " Saved Successfully"

        Catch ex As Exception
            ' The catch sets an error string, rolls back and records the exception. Because the
            ' exception is rethrown after cleanup, a failed save reaches the caller as an
            ' ApplicationException rather than as this string.
            InsertInvoice = "ERROR : " & ex.Message
            ObjSQLTran.Rollback()
            objException = ex
        End Try
        If ObjSqlConnection.State = ConnectionState.Open Then
            ObjSqlConnection.Close()
        End If
        ObjSqlConnection = Nothing
        ObjDataBaseAcess = Nothing
        ObjSQLTran = Nothing
        ObjGen = Nothing
        ObjDataSet = Nothing
        ObjSqlCommand = Nothing
        ObjDataAdapter = Nothing
        If Not (objException Is Nothing) Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
    ''' <summary>
    ''' Writes one ExpTaxData row for each SndElement of the header's LOC_ID under the document
    ''' strDocumentID, on the caller's connection and transaction, which it neither opens nor
    ''' closes. Only element "01" gets a computed value: the document's summed ExpInvoiceData cost,
    ''' converted at the exchange rate. Elements "28" and "30" are forced to effect 'A' with value
    ''' 0, and the others keep their stored EFFECT with value 0. Failures are rethrown with this
    ''' class and method name appended, and InsertInvoice's catch appends a second such suffix.
    ''' </summary>
    Private Sub CalculateElements(ByVal strDocumentID As String, ByVal dsOrderHeader As DataSet, ByVal ObjConn As SqlClient.SqlConnection, ByVal SqlTrans As SqlClient.SqlTransaction)
        Dim strSql, strTaxID As String
        Dim intRows As Integer
        Dim dsEle, dsProducts As DataSet
        Dim DblValue, DblOrigAmt As Double
        Dim adpda As SqlClient.SqlDataAdapter
        Dim cmdCmd As SqlClient.SqlCommand
        Try
            dsEle = New DataSet
            dsProducts = New DataSet
            adpda = New SqlClient.SqlDataAdapter
            cmdCmd = New SqlClient.SqlCommand

            ' ELE_VALUE, ELE_RATE and Based_On are selected as 0.00 literals. This gives the
            ' DataTable writable decimal columns, which the loop below fills and the insert sends.
            strSql = "Select ELE_ID,ELE_NAME,BASIS4CAL,EFFECT,ELE_POSITION,ROUNDING,0.00 as ELE_VALUE,0.00 as ELE_RATE,0.00 as Based_On  " _
                    & "From SndElement where LOC_ID=@LOC_ID "
            ' The location comes from the header's LOC_ID column, not the LocationID column used
            ' elsewhere in InsertInvoice, so the Header table must carry both.
            cmdCmd.Parameters.AddWithValue("@LOC_ID", dsOrderHeader.Tables("Header").Rows(0).Item("LOC_ID").ToString)

            With cmdCmd
                .CommandText = strSql
                .Connection = ObjConn
                .Transaction = SqlTrans
            End With

            adpda.SelectCommand = cmdCmd
            adpda.Fill(dsEle, "Element")

            ' Cost is Qty times Rate for each invoice line, and Qty holds only the paid part, so
            ' free units add no cost. The query runs on the caller's transaction, so it sees the
            ' lines inserted earlier in that uncommitted transaction.
            strSql = "Select ProductID,batchno as Batch,Qty as OutQuantity,Qty*Rate  as Cost From ExpInvoiceData where " _
                    & "DocumentID=@DocumentID"
            cmdCmd.Parameters.Clear()
            cmdCmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
            With cmdCmd
                .CommandText = strSql
                .Connection = ObjConn
                .Transaction = SqlTrans
            End With

            adpda.SelectCommand = cmdCmd
            adpda.Fill(dsProducts, "Product")

            ' An empty element list aborts the whole save through the throw below.
            If dsEle.Tables("Element").Rows.Count > 0 Then

                For intRows = 0 To dsEle.Tables("Element").Rows.Count - 1

                    ' ELE_ID is compared as text, so only exact codes such as "01" match. Every
                    ' other element is inserted with value 0.
                    Select Case dsEle.Tables("Element").Rows(intRows).Item("ELE_ID")
                        Case "01"
                            'Taxable Value
                            'FOB Value
                            DblValue = Val(dsProducts.Tables("Product").Compute("Sum(Cost)", ""))
                            ' Element 01 is the summed cost times the exchange rate, rounded to 2
                            ' decimals, as the customer debit is. For example, 100.01 at rate 80 gives
                            ' 8000.80.
                            dsEle.Tables("Element").Rows(intRows).Item("ELE_VALUE") = Math.Round(DblValue * Val(dsOrderHeader.Tables("OrdExcRate").Rows(0).Item("Exchange_rate")), 2)
                            DblOrigAmt = Math.Round(DblValue * Val(dsOrderHeader.Tables("OrdExcRate").Rows(0).Item("Exchange_rate")), 2)
                        Case "28"
                            'WOT
                            dsEle.Tables("Element").Rows(intRows).Item("EFFECT") = "A"
                            dsEle.Tables("Element").Rows(intRows).Item("ELE_VALUE") = 0
                        Case "30"
                            'CST
                            dsEle.Tables("Element").Rows(intRows).Item("EFFECT") = "A"
                            dsEle.Tables("Element").Rows(intRows).Item("ELE_VALUE") = 0
                    End Select

                Next
            Else
                Throw New ApplicationException("Elements not defined in Table SndElement : dsExportInvoice : CalculateElement")
            End If
            'Inserting Elements for the Document '
            For intRows = 0 To dsEle.Tables("ELement").Rows.Count - 1

                With cmdCmd
                    .CommandText = "Select newid()"
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    ' Each element row gets its own TaxID GUID.
                    strTaxID = .ExecuteScalar.ToString
                End With

                With dsEle.Tables("ELement").Rows(intRows)
                    strSql = "Insert Into ExpTaxData"
                    strSql = strSql & " (TaxID,DocumentID,Element_ID,Seq_ID,Ele_Position,Effect,Ele_Rate,Based_On,Ele_Value) Values("
                    strSql = strSql & " @TaxID,@DocumentID,"
                    ' Seq_ID is always an empty string.
                    strSql = strSql & "@Element_ID,'',"
                    strSql = strSql & "@Ele_Position,"
                    strSql = strSql & "@Effect,"
                    strSql = strSql & "@Ele_Rate,"
                    strSql = strSql & "@Based_On,"
                    strSql = strSql & "@Ele_Value)"
                    cmdCmd.Parameters.Clear()
                    cmdCmd.Parameters.AddWithValue("@TaxID", strTaxID)
                    cmdCmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
                    cmdCmd.Parameters.AddWithValue("@Element_ID", .Item("ELE_ID").ToString)
                    cmdCmd.Parameters.AddWithValue("@Ele_Position", .Item("ELE_POSITION").ToString)
                    cmdCmd.Parameters.AddWithValue("@Effect", .Item("EFFECT").ToString)
                    cmdCmd.Parameters.AddWithValue("@Ele_Rate", .Item("ELE_RATE").ToString)
                    cmdCmd.Parameters.AddWithValue("@Based_On", .Item("Based_On").ToString)
                    cmdCmd.Parameters.AddWithValue("@Ele_Value", .Item("ELE_VALUE").ToString)
                End With

                With cmdCmd
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    .ExecuteNonQuery()
                End With

            Next
        Catch ex As Exception
            ' The rethrown message is the original text, a new line, 'dsExportInvoice:' and the
            ' name of the throwing method. InsertInvoice then wraps it once more in the same way.
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)

        End Try
    End Sub
End Class
