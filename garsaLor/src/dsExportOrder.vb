' Reads and writes export sales orders in SQL Server. The read methods fill DataSets with
' customers, currencies, products, lines of business and saved orders, and return scalar exchange
' rates, product rates and order status. The write methods create an order, replace its detail
' lines or flag it as deleted. Each method that touches the database gets its own connection from
' DataBaseAccessSystem, runs text SQL or a stored procedure (SpEXPSalesOrder, SpEXPSalesOrderdtls)
' and closes the connection in Finally, and the class keeps no fields between calls.
' UpdateOrderdata and DeleteOrderdata first ask CheckOrderStatus, which reads on a separate
' connection outside their transaction. Each Catch stores the exception and Finally rethrows it as
' an ApplicationException, so callers receive exceptions rather than the Nothing, 0 or "ERROR"
' values set in Catch.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Public Class dsExportOrder
    ''' <summary>
    ''' Returns one table, Customers, with accounts whose ACC_TYPE is 'D' and that have an active
    ''' limit for the given line of business at the given location and company, together with
    ''' customer id, code, name and country. The result is sorted by ACC_NAME, and when nothing
    ''' matches the table is empty rather than Nothing.
    ''' </summary>
    Public Function FillCustomers(ByVal StrCom_Id As String, ByVal StrLoc_Id As String, ByVal StrLob_Id As String) As DataSet
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        ' SqlDataAdapter.Fill opens a closed connection and closes it again afterwards, but leaves
        ' an already open one open, so the Finally block closes it in that case.
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String
        Try
            ' DISTINCT removes the repeated rows the joins produce when one account has several
            ' limit rows or customer locations that match the filters.
            strSql = "select distinct sndaccounts.ACC_ID ,sndaccounts.ACC_CODE,"
            strSql += " comCustomerMstr.CUSTOMERID,"
            strSql += " comCustomerMstr.Customercode,"
            ' isnull returns '' instead of DBNull for a customer location without a country.
            strSql += " comCustomerMstr.customername,isnull(comCustomerloc.Country,'') as Country,"
            strSql += " sndaccounts.ACC_NAME "
            strSql += " from sndaccounts"
            ' The limit must match on account, location and company together, so a limit recorded
            ' for another location or company does not qualify the account.
            strSql += " inner join SndAccountLimit on SndAccounts.ACC_ID = SndAccountLimit.ACC_ID "
            strSql += " and sndaccounts.LOC_ID= SndAccountLimit.LOC_ID "
            strSql += " and SndAccounts.COM_ID = SndAccountLimit.COM_ID "
            strSql += " inner join comCustomerloc on comCustomerloc.snd_acc_id = SndAccounts.ACC_ID "
            strSql += " inner join comCustomerMstr on comCustomerMstr.CUSTOMERID = comCustomerloc.customerid "
            strSql += " where sndaccounts.ACC_TYPE='D' "
            strSql += " and SndAccountLimit.LOB_ID=@LobId"
            strSql += " and SndAccounts.LOC_ID = @LocId"
            strSql += " and SndAccounts.COM_ID = @ComId"
            strSql += " and SndAccountLimit.ISACTIVE ='Y'"
            strSql += " order by  ACC_NAME"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                ' Appending an empty string turns a Nothing argument into '' and makes every value
                ' a string, so AddWithValue sends it as text.
                .Parameters.AddWithValue("@LobId", StrLob_Id & "")
                .Parameters.AddWithValue("@LocId", StrLoc_Id & "")
                .Parameters.AddWithValue("@ComId", StrCom_Id & "")
            End With
            daDataLoad.SelectCommand = cmdDataLoad
            ' Callers find the result in the returned DataSet by the table name Customers.
            daDataLoad.Fill(dsDataLoad, "Customers")
            Return dsDataLoad
        Catch Exc As System.Exception
            ' This Nothing never reaches the caller: the Finally block below throws, and an
            ' exception raised in Finally replaces the pending return.
            Exception = Exc
            Return Nothing
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                ' Only the message and TargetSite name are kept. The text reads the original
                ' message, a CRLF, then 'dsExportOrder:' followed by the name of the method that
                ' raised the original exception.
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists CurrencyID and Name for one company, sorted by name, in table CurrencyList.
    ''' </summary>
    Public Function FillCurrency(ByVal StrCom_Id As String) As DataSet
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String
        Try
            strSql = "select CurrencyID, Name from Currency"
            strSql += " where  "
            strSql += "  COM_ID = @ComId"
            strSql += " order by  NAME"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Parameters.AddWithValue("@ComId", StrCom_Id & "")
            End With
            daDataLoad.SelectCommand = cmdDataLoad
            daDataLoad.Fill(dsDataLoad, "CurrencyList")
            Return dsDataLoad
        Catch Exc As System.Exception
            Exception = Exc
            Return Nothing
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the exchange rate of a currency for the period containing the given date, or 0 when
    ''' the stored rate is not above zero. Unlike the Fill methods it uses ExecuteScalar, which
    ''' needs the connection from dbConnection to be open already.
    ''' </summary>
    Public Function FillCurrencyRate(ByVal strCurrencyId As String, ByVal strlogindate As Date) As Double
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String
        Try
            strSql = "select exchangerate from CurrencyDtls "
            ' BETWEEN includes both FromDate and TODATE. The date is passed as a parameter without
            ' its time part.
            strSql += " where (@LoginDate between FromDate and TODATE)  "
            strSql += "  and CurrencyId=@CurrencyId"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Parameters.AddWithValue("@CurrencyId", strCurrencyId & "")
                .Parameters.AddWithValue("@LoginDate", strlogindate.Date)
            End With
            ' ExecuteScalar returns the first column of the first row, so if rate periods overlap,
            ' the row the server returns first wins. The query runs once for the test and again
            ' for the value, and the second result is converted to Double on return. A rate of 0
            ' or below, e.g. -1.5, gives 0.
            If cmdDataLoad.ExecuteScalar > 0 Then
                Return cmdDataLoad.ExecuteScalar()
            Else
                Return 0
            End If

        Catch Exc As System.Exception
            Exception = Exc
            Return 0
        Finally

            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the products mapped to one country in ExpProductMapping, pairing each SndHoProduct row
    ''' (PROD_ID, PROD_CODE, PROD_NAME) with its product row (ProductID, Code, Name). The rows come
    ''' back in table ProductList in no stated order.
    ''' </summary>
    Public Function FillProduct(ByVal strCountryID As String, ByVal gdtLoginDate As Date) As DataSet
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String
        Try
            strSql = "select PROD_ID,PROD_CODE,PROD_NAME,product.ProductID,Code,Name  from SndHoProduct  "
            strSql += " inner join product on SndHoProduct.PROD_ID = product.SND_PROD_ID   "
            strSql += " inner join ExpProductMapping on product.ProductID=ExpProductMapping.ProductID"
            ' These filters sit in the join condition rather than a WHERE clause, which for an
            ' inner join removes the same rows.
            strSql += " And ExpProductMapping.Country_ID=@CountryId and Active='Y'"
            ' The time is stripped from the date. A login at 14:00 on the 10th is compared as the
            ' 10th at midnight, so a ValidUpto holding the 10th at midnight still qualifies.
            strSql += " And ValidUpto>= @LoginDate"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Parameters.AddWithValue("@CountryId", strCountryID & "")
                .Parameters.AddWithValue("@LoginDate", gdtLoginDate.Date)
            End With
            daDataLoad.SelectCommand = cmdDataLoad
            daDataLoad.Fill(dsDataLoad, "ProductList")
            Return dsDataLoad
        Catch Exc As System.Exception
            Exception = Exc
            Return Nothing
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns inst_price for one product, customer and location on the login date, taken from
    ''' price rows and products that are both active and whose from_date to to_date range covers
    ''' that date. The customer is reached through comCustomerloc, whose CustomerID and LocationID
    ''' must equal the price row's ACC_ID and LOC_ID. ExecuteScalar needs an open connection here
    ''' too.
    ''' </summary>
    Public Function FillProdRate(ByVal strcustomer As String, ByVal strlogindate As Date, ByVal strloc As String, ByVal strprod As String) As Double
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String
        Try
            ' isnull turns a NULL price into 0, so the > 0 test below sees a number and the method
            ' returns 0 for it.
            strSql = "select isnull(expproductprice.inst_price, 0) rate  from expproductprice   "
            strSql += "  inner join sndhoproduct on expproductprice.prod_id = sndhoproduct.prod_id "
            strSql += "  and sndhoproduct.isactive='Y'"
            strSql += "  inner join product on sndhoproduct.prod_id= product.snd_prod_id"
            strSql += "  inner join comCustomerloc on comCustomerloc.CustomerID  = expproductprice.ACC_ID "
            strSql += "  and comCustomerloc.LocationID  = expproductprice.LOC_ID "
            strSql += "  inner join comCustomerMstr on comCustomerMstr.CUSTOMERID = comCustomerloc.customerid "
            strSql += "  where sndhoproduct.isactive='Y'  and expproductprice.isactive='Y' "
            strSql += "  and (@LoginDate between expproductprice.from_date and expproductprice.to_date)"
            ' @ProdId is compared with product.productid, the value FillProduct returns as
            ' ProductID, not with the SndHoProduct PROD_ID.
            strSql += "  and expproductprice.loc_id=@LocId and  product.productid=@ProdId "
            strSql += "  and comCustomerloc.customerid=@CustomerId"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Parameters.AddWithValue("@LocId", strloc & "")
                .Parameters.AddWithValue("@ProdId", strprod & "")
                .Parameters.AddWithValue("@CustomerId", strcustomer & "")
                .Parameters.AddWithValue("@LoginDate", strlogindate.Date)
            End With
            ' As in FillCurrencyRate, the query runs twice and only the first row's rate is used.
            If cmdDataLoad.ExecuteScalar > 0 Then
                Return cmdDataLoad.ExecuteScalar()
            Else
                Return 0
            End If

        Catch Exc As System.Exception
            Exception = Exc
            Return 0
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces every detail line of an existing order with the rows of dsProd_dtls, in one
    ''' transaction, and leaves the document and ExpSalesOrder rows unchanged. Each source row needs
    ''' ProductID, Qty, Rate, Value and Free_Qty columns, or the loop throws and the delete is
    ''' rolled back with it.
    ''' </summary>
    Public Function UpdateOrderdata(ByVal strDOC_ID As String, ByVal dsProd_dtls As DataSet) As String
        Dim conDataLoad As SqlConnection
        Dim Exception As System.Exception = Nothing
        Dim daDataLoad As SqlDataAdapter
        Dim DBAccess As New DataBaseAccessSystem
        conDataLoad = DBAccess.dbConnection
        ' BeginTransaction needs the connection to be open already, and the transaction starts
        ' before the status check.
        Dim tasLoadCrd As SqlTransaction = conDataLoad.BeginTransaction
        Dim cmdDataLoad As New SqlCommand
        daDataLoad = New SqlDataAdapter
        Dim strSql As String = ""
        Try
            ' CheckOrderStatus opens its own connection, so it sees committed data outside this
            ' transaction. When it returns False nothing is written and the function returns
            ' Nothing as its string. Closing the connection in Finally then rolls back the unused
            ' transaction.
            If CheckOrderStatus(strDOC_ID) = True Then
                strSql = "Delete from ExpSalesOrderDtls where DocumentID=@DocId "
                With cmdDataLoad
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = conDataLoad
                    .Transaction = tasLoadCrd
                    .Parameters.AddWithValue("@DocId", strDOC_ID & "")
                    ' New lines are inserted only if the delete removed at least one row. For an
                    ' order whose details are already gone, nothing is inserted, yet the
                    ' transaction commits and reports "Sales Order Saved.".
                    If .ExecuteNonQuery() <> 0 Then
                        Dim i As Integer
                        Dim dttbl As DataTable
                        ' The rows must be in a table named ProDtls. If that table is missing, the
                        ' lookup gives Nothing and reading Rows throws, which rolls back the
                        ' delete.
                        dttbl = dsProd_dtls.Tables("ProDtls")
                        If dttbl.Rows.Count > 0 Then
                            ' The same command is reused for each row. Clearing its parameters
                            ' first stops @DocId from being bound twice, which the server would
                            ' reject.
                            For i = 0 To dttbl.Rows.Count - 1
                                strSql = ""
                                strSql += "  insert into ExpSalesOrderDtls(DocumentID,ProductID,Qty,Inv_Qty,Rate,Value,Free_Qty,Free_Inv_Qty)"
                                strSql += " values( "
                                strSql += " @DocId,@ProductID,"
                                ' Inv_Qty and Free_Inv_Qty start as NULL, and CheckOrderStatus
                                ' counts a NULL Inv_Qty as 0 invoiced.
                                strSql += " @Qty,NULL,@Rate, "
                                strSql += " @Value,@FreeQty,NULL "
                                strSql += " ) "
                                With cmdDataLoad
                                    .CommandType = CommandType.Text
                                    .CommandText = strSql
                                    .Connection = conDataLoad
                                    .Transaction = tasLoadCrd
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@DocId", strDOC_ID & "")
                                    ' Every cell is sent as a string: a DBNull cell becomes ''
                                    ' after concatenation, and the server converts the text on
                                    ' insert.
                                    .Parameters.AddWithValue("@ProductID", dttbl.Rows(i).Item("ProductID") & "")
                                    .Parameters.AddWithValue("@Qty", dttbl.Rows(i).Item("Qty") & "")
                                    .Parameters.AddWithValue("@Rate", dttbl.Rows(i).Item("Rate") & "")
                                    .Parameters.AddWithValue("@Value", dttbl.Rows(i).Item("Value") & "")
                                    .Parameters.AddWithValue("@FreeQty", dttbl.Rows(i).Item("Free_Qty") & "")
                                    .ExecuteNonQuery()
                                End With
                            Next
                        End If
                        dttbl = Nothing
                    End If
                End With
                ' The commit runs only after every insert has succeeded. Any failure jumps to
                ' Catch, which also rolls back the earlier delete.
                tasLoadCrd.Commit()
                Return "Sales Order Saved."
            End If
        Catch ex As Exception
            ' Callers never see this text, because the exception thrown from Finally supersedes
            ' the return value.
            UpdateOrderdata = "ERROR : " & ex.Message
            tasLoadCrd.Rollback()
            Exception = ex
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            DBAccess = Nothing
            tasLoadCrd = Nothing
            cmdDataLoad = Nothing
            daDataLoad = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Creates a new order in one transaction: a document row, an ExpSalesOrder row, then one
    ''' ExpSalesOrderDtls row per row of table ProDtls, all keyed by the same new GUID. Both the
    ''' document and ExpSalesOrder rows store strordCurrency and dblorderExchangeRate, and strLOBID
    ''' is translated through GetLobID before it is stored.
    ''' </summary>
    Public Function InsertData(ByVal strCompanyID As String, ByVal strLocationID As String, ByVal strLOBID As String, ByVal strYearID As String, ByVal dtDocumentDate As Date, ByVal strCurrencyID As String, ByVal dblExchangeRate As Double, ByVal strloggedUser As String, ByVal strbillAcc_ID As String, ByVal strshipAcc_ID As String, ByVal strordCurrency As String, ByVal dsProd_dtls As DataSet, ByVal dblorderExchangeRate As Double, ByVal strPoNo As String, ByVal dtpPODate As Date, ByVal strPorforINV As String, ByVal dtpPorforDate As Date) As String
        Dim conDataLoad As SqlConnection
        Dim dsDataSave As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        conDataLoad = DBAccess.dbConnection
        ' BeginTransaction needs dbConnection to return an open connection. The newid() query, the
        ' Get_Doc_ID call and all inserts are given this transaction.
        Dim tasLoadCrd As SqlTransaction = conDataLoad.BeginTransaction
        Dim dsMisc As New dsMiscelleanous
        dsDataSave = New DataSet
        Dim cmdDataLoad As New SqlCommand
        Dim daDataLoad As New SqlDataAdapter
        Dim strDOC_ID As String = ""
        Dim strSql As String = ""
        Dim intDOC_No As Integer = 0
        Try
            ' The server generates the id and it is read back as text before any insert, so the
            ' same value can be bound as @DocId in all three statements.
            cmdDataLoad.CommandText = "Select newid()"
            cmdDataLoad.Connection = conDataLoad
            cmdDataLoad.Transaction = tasLoadCrd
            strDOC_ID = cmdDataLoad.ExecuteScalar().ToString()
            ' Get_Doc_ID is given this connection and transaction, and its result becomes both
            ' DocumentNumber and UserDocumentNumber for document type EXSO.
            intDOC_No = dsMisc.Get_Doc_ID(conDataLoad, tasLoadCrd, strCompanyID, strLocationID, "EXSO", strYearID, dtDocumentDate, "", "", "")
            strSql = "insert into document(DocumentID,"
            strSql += " CompanyID,LocationID,LOBID,YearID,DocumentType,BookID,DocumentDate,DocumentNumber,"
            strSql += " UserDocumentNumber,DueDate,ReConcilationDate,CurrencyID,ExchangeRate,"
            strSql += " Remarks,ReferenceID,IsRecurring,Status,Preparedby,Approvedby,Issuedby,ImportStatus,"
            strSql += " PreparedDate,ApprovedDate,IssuedDate,SysDate,SND_DOC_ID,CreatedBy)"
            strSql += " values( @DocId,"
            strSql += " @CompanyID, @LocationID,"
            strSql += " @LobId, @YearID,'EXSO',"
            strSql += " NULL,@DocDate,"
            ' intDOC_No is an Integer, so the quoted literal holds only digits; for example, 57 is
            ' written as '57' into both number columns.
            strSql += " '" & intDOC_No & "','" & intDOC_No & "',NULL,NULL,@OrdCurrency, "
            ' The rate is passed as a numeric parameter.
            strSql += " @ExchRate,'',NULL,NULL,'Confirm',@LoggedUser, "
            ' The logged-in user fills Preparedby, Approvedby, Issuedby and CreatedBy, while
            ' SysDate takes the server clock through getdate().
            strSql += " @LoggedUser,@LoggedUser,NULL,NULL,NULL,NULL,getdate(),NULL,@LoggedUser "
            strSql += " )"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Transaction = tasLoadCrd
                .Parameters.AddWithValue("@DocId", strDOC_ID & "")
                .Parameters.AddWithValue("@CompanyID", strCompanyID & "")
                .Parameters.AddWithValue("@LocationID", strLocationID & "")
                ' GetLobID runs on its own connection outside this transaction and looks up the
                ' caller's value as a Snd_LOB_ID. An unknown value makes it throw, which lands in
                ' Catch here and rolls the order back.
                .Parameters.AddWithValue("@LobId", GetLobID(strLOBID) & "")
                .Parameters.AddWithValue("@YearID", strYearID & "")
                .Parameters.AddWithValue("@OrdCurrency", strordCurrency & "")
                .Parameters.AddWithValue("@LoggedUser", strloggedUser & "")
                ' The document date is bound without its time part, as are the PO and proforma
                ' dates below.
                .Parameters.AddWithValue("@DocDate", dtDocumentDate.Date)
                .Parameters.AddWithValue("@ExchRate", dblorderExchangeRate)
                ' Each later insert runs only if the previous one reported affected rows. If one
                ' reports zero, the remaining inserts are skipped, but the transaction still
                ' commits and the method returns "Sales Order Saved.".
                If .ExecuteNonQuery() <> 0 Then
                    strSql = ""
                    strSql += " insert into ExpSalesOrder(DocumentID,AccountID,Ship_AccountID,Ref_No,Ref_Date,CurrencyID,Status,Exchange_rate,Buyer_PO_NO,Buyer_PO_Date,Porforma_Inv,Porforma_Inv_Date)"
                    strSql += " values( "
                    strSql += " @DocId,@BillAccId,"
                    ' A new order starts with Status 'P' and NULL invoiced quantities. For an
                    ' order with lines, CheckOrderStatus answers 'True', so it can be edited or
                    ' deleted straight away.
                    strSql += " @ShipAccId,NULL,NULL, @OrdCurrency,'P',@ExchRate"
                    strSql += " ,@PoNo,@PoDate "
                    strSql += " ,@PorforINV,@PorforDate"
                    strSql += " ) "
                    With cmdDataLoad
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = conDataLoad
                        .Transaction = tasLoadCrd
                        ' The previous statement left nine parameters on the command, and
                        ' rebinding @DocId without clearing them would repeat the name.
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocId", strDOC_ID & "")
                        .Parameters.AddWithValue("@BillAccId", strbillAcc_ID & "")
                        .Parameters.AddWithValue("@ShipAccId", strshipAcc_ID & "")
                        .Parameters.AddWithValue("@OrdCurrency", strordCurrency & "")
                        .Parameters.AddWithValue("@PoNo", strPoNo & "")
                        .Parameters.AddWithValue("@PorforINV", strPorforINV & "")
                        .Parameters.AddWithValue("@ExchRate", dblorderExchangeRate)
                        .Parameters.AddWithValue("@PoDate", dtpPODate.Date)
                        .Parameters.AddWithValue("@PorforDate", dtpPorforDate.Date)
                        If .ExecuteNonQuery() <> 0 Then
                            Dim i As Integer
                            Dim dttbl As DataTable
                            dttbl = dsProd_dtls.Tables("ProDtls")
                            If dttbl.Rows.Count > 0 Then
                                ' Lines are inserted in table order. An empty ProDtls table leaves
                                ' an order with no lines, and CheckOrderStatus then reports it as
                                ' not editable.
                                For i = 0 To dttbl.Rows.Count - 1
                                    strSql = ""
                                    strSql += "  insert into ExpSalesOrderDtls(DocumentID,ProductID,Qty,Inv_Qty,Rate,Value,Free_Qty,Free_Inv_Qty)"
                                    strSql += " values( "
                                    strSql += " @DocId,@ProductID,"
                                    strSql += " @Qty,NULL,@Rate, "
                                    strSql += " @Value,@FreeQty,NULL "
                                    strSql += " ) "
                                    With cmdDataLoad
                                        .CommandType = CommandType.Text
                                        .CommandText = strSql
                                        .Connection = conDataLoad
                                        .Transaction = tasLoadCrd
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@DocId", strDOC_ID & "")
                                        .Parameters.AddWithValue("@ProductID", dttbl.Rows(i).Item("ProductID") & "")
                                        .Parameters.AddWithValue("@Qty", dttbl.Rows(i).Item("Qty") & "")
                                        .Parameters.AddWithValue("@Rate", dttbl.Rows(i).Item("Rate") & "")
                                        .Parameters.AddWithValue("@Value", dttbl.Rows(i).Item("Value") & "")
                                        .Parameters.AddWithValue("@FreeQty", dttbl.Rows(i).Item("Free_Qty") & "")
                                        .ExecuteNonQuery()
                                    End With
                                Next
                            End If
                            dttbl = Nothing
                        End If
                    End With
                End If
            End With
            ' This is also reached when an insert affected no rows, so only an exception prevents
            ' the commit.
            tasLoadCrd.Commit()
            Return "Sales Order Saved."
        Catch ex As Exception
            InsertData = "ERROR : " & ex.Message
            tasLoadCrd.Rollback()
            Exception = ex
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            DBAccess = Nothing
            tasLoadCrd = Nothing
            dsMisc = Nothing
            dsDataSave = Nothing
            cmdDataLoad = Nothing
            daDataLoad = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Passes a filter string built by the caller as the single argument of SpEXPSalesOrder and
    ''' loads what it returns into table SalesOrder.
    ''' </summary>
    Public Function FillSalesOrder(ByVal BuildFilterString As String) As DataSet
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String

        Try
            ' Single quotes are doubled so the whole filter stays one string literal. For example,
            ' Status='P' is sent as exec SpEXPSalesOrder 'Status=''P''', and the procedure
            ' receives the original text.
            strSql = " exec SpEXPSalesOrder '" & Replace(BuildFilterString, "'", "''") & "'"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
            End With
            daDataLoad.SelectCommand = cmdDataLoad
            daDataLoad.Fill(dsDataLoad, "SalesOrder")
            Return dsDataLoad
        Catch Exc As System.Exception
            Exception = Exc
            Return Nothing
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the lines of one order, as produced by SpEXPSalesOrderdtls for the document id, in
    ''' table SalesOrderDtls.
    ''' </summary>
    Public Function FillSalesOrderDtls(ByVal strDocId As String) As DataSet
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String

        Try
            ' Here the id is bound as a batch parameter instead of being quoted into the text.
            strSql = " exec SpEXPSalesOrderdtls @DocId"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Parameters.AddWithValue("@DocId", strDocId & "")
            End With
            daDataLoad.SelectCommand = cmdDataLoad
            daDataLoad.Fill(dsDataLoad, "SalesOrderDtls")
            Return dsDataLoad
        Catch Exc As System.Exception
            Exception = Exc
            Return Nothing
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reports whether an order may still be changed. The server returns 'True' or 'False' as text,
    ''' and the Boolean return type converts it. Totals cover all detail lines of the document, with
    ''' a NULL Inv_Qty counted as 0. Traces: Qty 100, invoiced 0, status P gives True; invoiced 40
    ''' with P gives False; invoiced 100 with E gives False; invoiced 100 with P falls through to
    ''' True; status D always gives False.
    ''' </summary>
    Public Function CheckOrderStatus(ByVal strDoc_ID As String) As Boolean
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        ' ExecuteScalar needs this connection open, and the connection is separate from any
        ' transaction the caller holds.
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String
        Try
            strSql = "  select "
            strSql += " case when (SUM(expsalesorderdtls.Qty) = SUM(ISNULL(expsalesorderdtls.Inv_Qty  ,0))) and expsalesorder.status='E'  then"
            strSql += " 'False'"
            strSql += " when (SUM(expsalesorderdtls.Qty) > SUM(ISNULL(expsalesorderdtls.Inv_Qty  ,0))) and  expsalesorder.status='P' "
            strSql += " and SUM(ISNULL(expsalesorderdtls.Inv_Qty  ,0)) > 0 then"
            strSql += " 'False'"
            strSql += " when  ExpSalesOrder.status='D' then "
            strSql += " 'False' "
            strSql += " else"
            strSql += " 'True'"
            strSql += " end as  StrStatus"
            strSql += " from expsalesorderdtls inner join ExpSalesOrder on ExpSalesOrder.documentid = expsalesorderdtls.documentid  "
            strSql += " where expsalesorderdtls.DocumentID=@DocId "
            ' Grouping by status lets the status column sit beside the SUMs. With no detail rows
            ' there is no group, so ExecuteScalar returns Nothing and the result converts to
            ' False.
            strSql += "  group by expsalesorder.status"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Parameters.AddWithValue("@DocId", strDoc_ID & "")
            End With
            Return cmdDataLoad.ExecuteScalar()
        Catch ex As System.Exception
            Exception = ex
            Return False
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Applies the same CASE rules as CheckOrderStatus but returns a label: Executed, Partly
    ''' Executed, Deleted or Pending. For a document without detail lines it returns Nothing.
    ''' Changing the branches in only one of the two methods makes the label disagree with whether
    ''' editing is allowed.
    ''' </summary>
    Public Function RtrnOrderStatus(ByVal strDoc_ID As String) As String
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String
        Try
            strSql = "  select "
            strSql += " case when (SUM(expsalesorderdtls.Qty) = SUM(ISNULL(expsalesorderdtls.Inv_Qty  ,0))) and expsalesorder.status='E'  then"
            strSql += " 'Executed'"
            strSql += " when (SUM(expsalesorderdtls.Qty) > SUM(ISNULL(expsalesorderdtls.Inv_Qty  ,0))) and  expsalesorder.status='P' "
            strSql += " and SUM(ISNULL(expsalesorderdtls.Inv_Qty  ,0)) > 0 then"
            strSql += " 'Partly Executed'"
            strSql += " when  ExpSalesOrder.status='D' then "
            strSql += " 'Deleted' "
            strSql += " else"
            strSql += " 'Pending'"
            strSql += " end as  StrStatus"
            strSql += " from expsalesorderdtls inner join ExpSalesOrder on ExpSalesOrder.documentid = expsalesorderdtls.documentid  "
            strSql += " where expsalesorderdtls.DocumentID=@DocId "
            strSql += "  group by expsalesorder.status"
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Parameters.AddWithValue("@DocId", strDoc_ID & "")
            End With
            Return cmdDataLoad.ExecuteScalar()
        Catch ex As System.Exception
            Exception = ex
            Return ""
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Marks an order as deleted by setting ExpSalesOrder.Status to 'D', without removing any rows.
    ''' From then on CheckOrderStatus returns False for it, so later updates and deletes are
    ''' refused. When the order is not editable, the function returns Nothing and closing the
    ''' connection discards the unused transaction.
    ''' </summary>
    Public Function DeleteOrderdata(ByVal strDOC_ID As String) As String
        Dim conDataLoad As SqlConnection
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        conDataLoad = DBAccess.dbConnection
        Dim tasLoadCrd As SqlTransaction = conDataLoad.BeginTransaction
        Dim cmdDataLoad As New SqlCommand
        Dim daDataLoad As New SqlDataAdapter
        Dim strSql As String = ""
        Try
            If CheckOrderStatus(strDOC_ID) = True Then
                strSql = "update ExpSalesOrder set Status='D' where DocumentID=@DocId "
                With cmdDataLoad
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = conDataLoad
                    .Transaction = tasLoadCrd
                    .Parameters.AddWithValue("@DocId", strDOC_ID & "")
                    .ExecuteNonQuery()
                End With
                tasLoadCrd.Commit()
                Return "Sales Order Deleted."
            End If
        Catch ex As Exception
            DeleteOrderdata = "ERROR : " & ex.Message
            tasLoadCrd.Rollback()
            Exception = ex
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            DBAccess = Nothing
            tasLoadCrd = Nothing
            cmdDataLoad = Nothing
            daDataLoad = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads ParamValue for ParamName 'NetworkCredentials' from comParameter into a table of the
    ''' same name. Every matching row is returned, and the caller interprets the value.
    ''' </summary>
    Public Function ReportCredentials() As DataSet
        Dim ua As String
        Dim strSql As String = ""
        Dim dsCredentials As New DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim conCustomer As SqlConnection = DBAccess.dbConnection()
        Dim cmdCredentials As New SqlCommand
        Dim daCredentials As New SqlDataAdapter
        Try
            strSql = " select ParamValue from comParameter where ParamName = 'NetworkCredentials' "
            With cmdCredentials
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conCustomer
            End With
            daCredentials.SelectCommand = cmdCredentials
            daCredentials.Fill(dsCredentials, "comParameter")
            ' The reference is captured when Return runs, so setting dsCredentials to Nothing
            ' in Finally does not affect what the caller receives.
            Return dsCredentials
        Catch Exc As Exception
            Exception = Exc
            Return Nothing
        Finally
            If conCustomer.State = ConnectionState.Open Then
                conCustomer.Close()
            End If
            conCustomer = Nothing
            DBAccess = Nothing
            cmdCredentials = Nothing
            dsCredentials = Nothing
            daCredentials = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the ReportDataConnection entry from the application's appSettings. A missing key
    ''' yields Nothing rather than an exception.
    ''' </summary>
    Public Function ReportConnection() As String
        Dim Exception As System.Exception = Nothing
        Dim StrCon As String
        Try
            StrCon = ConfigurationSettings.AppSettings("ReportDataConnection")
            Return StrCon
        Catch ex As Exception
            StrCon = ""
            Exception = ex
            Return ""
        Finally
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists lines of business whose ISCOMPANYLOB is 'N', as Snd_LOB_ID and lobname sorted by name,
    ''' in table FILLLob. The Snd_LOB_ID values are the keys GetLobID looks up.
    ''' </summary>
    Public Function FILLLob() As DataSet
        Dim dsLobList As New DataSet
        Dim strSql As String = ""
        Dim ua As String
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim conCustomer As SqlConnection = DBAccess.dbConnection()
        Dim cmdLobList As New SqlCommand
        Dim daLobList As New SqlDataAdapter
        Try
            strSql = " select Snd_LOB_ID,lobname from comLineOfBusiness where ISCOMPANYLOB='N' order by LOBNAME  "
            With cmdLobList
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conCustomer
            End With
            daLobList.SelectCommand = cmdLobList
            daLobList.Fill(dsLobList, "FILLLob")
            Return dsLobList
        Catch Exc As Exception
            Exception = Exc
            Return Nothing
        Finally
            If conCustomer.State = ConnectionState.Open Then
                conCustomer.Close()
            End If
            conCustomer = Nothing
            DBAccess = Nothing
            cmdLobList = Nothing
            dsLobList = Nothing
            daLobList = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps a Snd_LOB_ID to the lobid of the same line of business, the value InsertData stores in
    ''' document.LOBID. With no matching row, ExecuteScalar returns Nothing and ToString throws, so
    ''' the caller gets an ApplicationException rather than the "" set in Catch. With several
    ''' matches, the first row returned wins.
    ''' </summary>
    Public Function GetLobID(ByVal strsndlobid As String) As String
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String
        Try
            strSql = "  select "
            ' ISCOMPANYLOB 'N' limits the lookup to the same set of rows that FILLLob lists.
            strSql += "  lobid from comLineOfBusiness where Snd_LOB_ID=@SndLobId and ISCOMPANYLOB='N' "
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Parameters.AddWithValue("@SndLobId", strsndlobid & "")
            End With
            Return cmdDataLoad.ExecuteScalar().ToString
        Catch ex As System.Exception
            Exception = ex
            Return ""
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Performs the reverse mapping of GetLobID: the argument is compared with lobid and the
    ''' matching Snd_LOB_ID is returned. A missing or repeated match behaves the same way as in
    ''' GetLobID.
    ''' </summary>
    Public Function GetSndLobID(ByVal strsndlobid As String) As String
        Dim conDataLoad As SqlConnection
        Dim dsDataLoad As DataSet
        Dim Exception As System.Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cmdDataLoad As New SqlCommand
        conDataLoad = DBAccess.dbConnection
        Dim daDataLoad As New SqlDataAdapter
        dsDataLoad = New DataSet
        Dim strSql As String
        Try
            strSql = "  select "
            strSql += "  Snd_LOB_ID from comLineOfBusiness where lobid=@LobId and ISCOMPANYLOB='N' "
            With cmdDataLoad
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = conDataLoad
                .Parameters.AddWithValue("@LobId", strsndlobid & "")
            End With
            Return cmdDataLoad.ExecuteScalar().ToString
        Catch ex As System.Exception
            Exception = ex
            Return ""
        Finally
            If conDataLoad.State = ConnectionState.Open Then
                conDataLoad.Close()
            End If
            conDataLoad = Nothing
            daDataLoad = Nothing
            cmdDataLoad = Nothing
            DBAccess = Nothing
            If Not Exception Is Nothing Then
                Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
            End If
            Exception = Nothing
        End Try
    End Function
End Class
