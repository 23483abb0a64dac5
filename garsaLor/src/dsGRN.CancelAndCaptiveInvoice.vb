' Reverses a goods receipt and reads the data needed to raise a GRN against an incoming delivery
' challan, all through direct SQL on connections from DataBaseAccessSystem. CmdDelete_Click works
' inside one transaction. It cancels the original document and clones it as an RGRN document whose
' stock rows move the received quantity out again. It also copies the purchase and GRN detail,
' gives the received quantity back on purchase order lines and, when the GRN was posted to
' accounts, hands the voucher reversal to dsFaCommon for the period containing the login date. The
' three read methods each open their own connection, fill one named table or test for a row, and
' close the connection. Every method turns a failure into an ApplicationException carrying the
' message, the class name and the failing method name.
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Exception

Partial Public Class dsGRN

    ''' <summary>
    ''' Cancels and reverses the GRN held in document strDocumentID, dating the reversal at
    ''' dtLoginDate and stamping strusername as preparer, issuer and creator. It returns "Data
    ''' deleted successfully" on commit. On any failure everything is rolled back and an
    ''' ApplicationException is thrown instead, so the "Error" text set in the Catch never reaches
    ''' the caller.
    ''' </summary>
    Public Function CmdDelete_Click(ByVal strDocumentID As String, ByVal strusername As String, ByVal dtLoginDate As DateTime) As String

        Dim objException As Exception = Nothing
        Dim objSqlConnection As SqlConnection
        Dim objectAccess As DataBaseAccessSystem = New DataBaseAccessSystem
        ' dbConnection must return an open connection, because BeginTransaction is called on it
        ' below, before the Try and outside its error handling.
        objSqlConnection = objectAccess.dbConnection()

        Dim objSqlTransaction As SqlTransaction
        Dim objSqlCommand As New SqlCommand
        Dim objmasters As New dsMiscelleanous
        Dim objSqlDataAdapter As New SqlDataAdapter
        ' dsTrans collects every table the method reads, keyed by name. DataSet table lookups
        ' ignore case when only one table matches, so "GRN"/"grn" and
        ' "comMonthMStr"/"comMonthMstr" name the same table.
        Dim dsTrans As New DataSet
        Dim strexcp As String = ""
        objSqlTransaction = objSqlConnection.BeginTransaction
        Dim strStrSql As String
        Dim drGRNNew As DataRow
        Dim drGRN As DataRow
        Dim dtGRN As DataTable

        Dim strNewGRNID, strNewDocID, strOldGRNID, strOldDocID, strNewStockID, strOldStockID, strNewStockPurchaseID As String
        Dim I As Integer
        Dim strOldStockPurID As String
        Dim strGrnNumber As String
        Dim strNewDocumentNumber As String
        Dim strSourceLocationID As String
        Dim strDocumentNumber As String = ""
        Dim intRowCount As Integer
        Dim i1, j, k As Integer
        Dim strGRNOrderID As String
        Dim strGRNProductID As String
        Dim strGRNStandardID As String
        Dim dblGRNQty As Double
        Dim strPORowID As String
        Dim dblPOQty As Double
        Dim dtPORowID As DataRow
        Dim strDefID As String
        Dim strLocationID As String
        Dim strDocType As String
        Dim dtmonthRow As DataRow
        Dim dtmonth As DataTable
        Dim YearPeriodID, strout, PSJVDocTypeID, DoubleEntryID As String
        Dim drFound As Boolean
        Dim rowCount As Integer
        Try
            strStrSql = ""
            ' One command object is reused for every statement so it keeps the transaction and the
            ' two parameters. SqlClient rejects a command on a connection with a pending
            ' transaction unless that transaction is set on it. Null arguments are bound as empty
            ' strings.
            With objSqlCommand
                .Connection = objSqlConnection
                .CommandType = CommandType.Text
                .CommandText = strStrSql
                .Transaction = objSqlTransaction
                .Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
                .Parameters.AddWithValue("@UserName", If(strusername, ""))
            End With


            ' The original document is marked Cancelled first, but inside the transaction, so the
            ' cancellation is undone with everything else if a later step fails.
            strStrSql = "update document set status = 'Cancelled', ImportStatus = 'Cancelled' where documentid = @DocumentID"
            objSqlCommand.CommandText = strStrSql
            objSqlCommand.ExecuteNonQuery()


            strStrSql = "select cast(CompanyID as varchar(100)) as CompanyID, cast(LocationID as varchar(100)) as LocationID, cast(YearID as varchar(100)) as YearID, DocumentDate from Document where DocumentID =  @DocumentID "
            With objSqlCommand
                .Connection = objSqlConnection
                .CommandType = CommandType.Text
                .CommandText = strStrSql
            End With
            objSqlDataAdapter.SelectCommand = objSqlCommand
            ' Rows(0) below assumes the document exists; if it does not, the indexer throws and
            ' the whole reversal rolls back.
            objSqlDataAdapter.Fill(dsTrans, "Reverse")

            ' The reversal takes its number from the RGRN series of the original document's
            ' company, location and year, drawn within the same transaction.
            strNewDocumentNumber = objmasters.Get_Doc_ID(objSqlConnection, objSqlTransaction, CStr(dsTrans.Tables("Reverse").Rows(0).Item("CompanyID")), CStr(dsTrans.Tables("Reverse").Rows(0).Item("LocationID")), "RGRN", CStr(dsTrans.Tables("Reverse").Rows(0).Item("YearID")), dtLoginDate, "", "", "")


            With objSqlCommand
                .Connection = objSqlConnection
                .CommandType = CommandType.Text
                .CommandText = "Select NewID()"
            End With
            ' The new document's GUID is fetched from the server first because it serves both as
            ' the inserted key and as the parent of the stock and GRN rows copied below.
            strNewDocID = objSqlCommand.ExecuteScalar.ToString

            ' Clones the header of the original with the same company, location, line of business,
            ' year, rate and currency. ReferenceID points back to the original, the type is RGRN,
            ' the status is Open and the import status is Pending. The new number fills both
            ' number columns. The document date is written as an MM/dd/yyyy literal, while the
            ' prepared and issued dates use the default string form of dtLoginDate.
            strStrSql = "insert into document(documentid,companyid,locationid,lobid,referenceid,"
            strStrSql = strStrSql & " yearid,documenttype,documentdate,userdocumentnumber,documentnumber,"
            strStrSql = strStrSql & " exchangerate,status,currencyid,importstatus,sysdate, PreparedBy, IssuedBy, PreparedDate, IssuedDate, CreatedBy)"

            strStrSql = strStrSql & " (select '" & strNewDocID & "',companyid,locationid,lobid,@DocumentID,"
            strStrSql = strStrSql & " yearid,'RGRN','" & dtLoginDate.ToString("MM/dd/yyyy") & "' ,'" & strNewDocumentNumber & "','" & strNewDocumentNumber & "',exchangerate, 'Open',"
            strStrSql = strStrSql & " currencyid, 'Pending', getdate(),@UserName, @UserName,'" & dtLoginDate & "','" & dtLoginDate & "',@UserName from document "
            strStrSql = strStrSql & " where documentid = @DocumentID )"

            objSqlCommand.CommandText = strStrSql
            objSqlCommand.ExecuteNonQuery()


            ''   Code Written to Reverse the Stock - Document ID in Stock table..

            With objSqlCommand
                .Connection = objSqlConnection
                .CommandType = CommandType.Text
                ' newID() is evaluated per row, so each original stock row is paired with a fresh
                ' key for its mirror row.
                .CommandText = "Select stockid, newID() as newStockID  from stock where documentid= @DocumentID"
            End With
            objSqlDataAdapter.SelectCommand = objSqlCommand
            objSqlDataAdapter.Fill(dsTrans, "OldStock")
            ' Each original stock row gets a mirrored stock row and a copy of its purchase row
            ' under the new document.
            For I = 0 To dsTrans.Tables("OldStock").Rows.Count - 1
                strOldStockID = dsTrans.Tables("OldStock").Rows(I)("stockid").ToString
                strNewStockID = dsTrans.Tables("OldStock").Rows(I)("NewStockid").ToString
                ''   Code Written to Reverse the Stock - Document ID in Stock table..
                strStrSql = "insert into stock(stockid,documentid, productid, productarid, batch, storeid,"
                strStrSql = strStrSql & " accountid, inquantity, outquantity,source, cost, status, isposted, refquantity)"

                ' The mirror row swaps the quantities: in-quantity becomes 0 and out-quantity
                ' takes the original in-quantity. For example, a receipt of 50 units yields a
                ' reversal row with in 0 and out 50, netting that product, batch and store back.
                ' Any original out-quantity is not carried over.
                strStrSql = strStrSql & " (select '" & strNewStockID & "','" & strNewDocID & "', productid, productarid, batch, storeid, accountid,"
                strStrSql = strStrSql & " 0,Inquantity, source, cost, status, isposted, refquantity from stock "
                strStrSql = strStrSql & " where stockID = '" & strOldStockID & "')"
                objSqlCommand.CommandText = strStrSql
                objSqlCommand.ExecuteNonQuery()

                strStrSql = ""
                ' Copies the purchase details of the old stock row onto the new one under a new
                ' key, so the reversal keeps supplier, lot, expiry and UOM data. An old stock row
                ' with no purchase row inserts nothing here.
                strStrSql = "insert into stockpurchase(StockPurchaseID, StockID, PurchaseOrderID, ManufacturerID, ManufacturingDate, ExpiryDate, ChallanQty, ReceivedQty, Packages, SupplierStandardId,"
                strStrSql = strStrSql & "ProcurementSource, RejectQty, RejectionReasonCodeID, Status, Remark, AmendNo, LotNo, CurrencyID, ExchangeRate, LCostFactor, POUOM, "
                strStrSql = strStrSql & "StoreUOM, ConvFactor, ReturnTypeID, Manufacturer, LandedRate, SecUnitID, secReceivedQty, Potency, secSamplingQty, NoOfSamples, "
                strStrSql = strStrSql & "ReSamplingQty, SecReSamplingQty, NewPotency)"

                strStrSql = strStrSql & " (Select newid(), '" & strNewStockID & "',PurchaseOrderID, ManufacturerID, ManufacturingDate, ExpiryDate, ChallanQty, ReceivedQty, Packages, SupplierStandardId,"
                strStrSql = strStrSql & "ProcurementSource, RejectQty, RejectionReasonCodeID, Status, Remark, AmendNo, LotNo, CurrencyID, ExchangeRate, LCostFactor, POUOM, "
                strStrSql = strStrSql & "StoreUOM, ConvFactor, ReturnTypeID, Manufacturer, LandedRate, SecUnitID, secReceivedQty, Potency, secSamplingQty, NoOfSamples, "
                strStrSql = strStrSql & "ReSamplingQty, SecReSamplingQty, NewPotency from Stockpurchase"
                strStrSql = strStrSql & " where StockId = '" & strOldStockID & "')"

                objSqlCommand.CommandText = strStrSql
                objSqlCommand.ExecuteNonQuery()
            Next

            ' Copies the GRN data onto the reversal document, including the old FaDocumentID,
            ' which is replaced further down when an accounting voucher is reversed.
            strStrSql = "insert into GRNDATA (GRNDataID, GRNDefinationID, DocumentID, AccountID, GateEntryNumber, GateEntryDate, ChallanNumber, ChallanDate, InvoiceNumber, InvoiceDate, "
            strStrSql = strStrSql & "LRNumber, LRDate, TransportID, TaxableAmount, TaxAmount, NonTaxableAmount, GRNAmount, CenvatAmount, Status, Remarks, FaDocumentID, "
            strStrSql = strStrSql & "ActualsPosted)"

            strStrSql = strStrSql & " (Select newid(), GRNDefinationID,'" & strNewDocID & "', AccountID, GateEntryNumber, GateEntryDate, ChallanNumber, ChallanDate, InvoiceNumber, InvoiceDate, "
            strStrSql = strStrSql & "LRNumber, LRDate, TransportID, TaxableAmount, TaxAmount, NonTaxableAmount, GRNAmount, CenvatAmount, Status, Remarks, FaDocumentID, "
            strStrSql = strStrSql & "ActualsPosted from Grndata"
            strStrSql = strStrSql & " where Documentid = @DocumentID)"


            objSqlCommand.CommandText = strStrSql
            objSqlCommand.ExecuteNonQuery()

            strStrSql = " Select GRNDefinationID from Grndata"
            strStrSql = strStrSql & " where Documentid = @DocumentID"

            objSqlCommand.CommandText = strStrSql
            ' ExecuteScalar takes the first GRNData row of the original. If there is none it
            ' returns Nothing, ToString throws and the reversal rolls back.
            strDefID = objSqlCommand.ExecuteScalar.ToString

            ' Purchase order quantities are given back only for GRN definitions other than the two
            ' constants; for those two the whole give-back block is skipped.
            If strDefID.ToUpper <> constSTMIn.ToUpper And strDefID.ToUpper <> constSTMIn_WCR.ToUpper Then

                strStrSql = ""
                ' Reads the original document's stock lines with their purchase order, product,
                ' standard and in-quantity. The copies made above belong to the new document and
                ' are not matched here.
                strStrSql = "Select Stockpurchase.purchaseorderid, Stock.productid, Stock.Standardid, Stock.InQuantity"
                strStrSql = strStrSql & " from Stockpurchase inner join stock on stockpurchase.stockid=stock.stockid"
                strStrSql = strStrSql & " where stock.DocumentID=@DocumentID"

                With objSqlCommand
                    .Connection = objSqlConnection
                    .CommandType = CommandType.Text
                    .CommandText = strStrSql
                End With

                objSqlDataAdapter.SelectCommand = objSqlCommand
                objSqlDataAdapter.Fill(dsTrans, "GRN")

                For j = 0 To dsTrans.Tables("GRN").Rows.Count - 1
                    drGRN = dsTrans.Tables("grn").Rows(j)
                    ' CDbl throws on a null InQuantity, which rolls back the reversal.
                    dblGRNQty = CDbl(drGRN("InQuantity"))
                    strGRNOrderID = drGRN("Purchaseorderid").ToString
                    strGRNProductID = drGRN("ProductID").ToString

                    ' A missing standard is replaced by a fixed literal, so the equality filter on
                    ' Standardid compares against a value rather than NULL.
                    If IsDBNull(drGRN("StandardID")) Then
                        strGRNStandardID = "00000000-0000-0000-0000-000000000000"
                    Else
                        strGRNStandardID = drGRN("Standardid").ToString
                    End If

                    ' Fill appends to an existing table, so the previous GRN line's purchase order
                    ' rows are dropped before each refill; without this, k would also walk stale
                    ' rows.
                    If dsTrans.Tables.Contains("Purchaseorder") Then
                        dsTrans.Tables.Remove("Purchaseorder")
                    End If
                    strStrSql = ""
                    strStrSql = "Select * from purchaseorderProduct"
                    strStrSql = strStrSql & " where Purchaseorderid='" & strGRNOrderID & "' and Productid='" & strGRNProductID & "'"
                    strStrSql = strStrSql & " and Standardid='" & strGRNStandardID & "'"
                    ' Ordering by DeliveryDate makes the give-back run from the earliest scheduled
                    ' delivery forward.
                    strStrSql = strStrSql & " order by DeliveryDate"
                    With objSqlCommand
                        .Connection = objSqlConnection
                        .CommandType = CommandType.Text
                        .CommandText = strStrSql
                    End With

                    objSqlDataAdapter.SelectCommand = objSqlCommand
                    objSqlDataAdapter.Fill(dsTrans, "Purchaseorder")


                    For k = 0 To dsTrans.Tables("Purchaseorder").Rows.Count - 1

                        dtPORowID = dsTrans.Tables("Purchaseorder").Rows(k)
                        strPORowID = dtPORowID("Purchaseorderproductid").ToString
                        dblPOQty = CDbl(dtPORowID("ReceivedQuantity"))

                        ' Deducts the GRN quantity from each schedule row in turn until it is used
                        ' up. Example: a GRN quantity of 10 against rows received 6 and 8. The
                        ' first row drops to 0, leaving 4; the second drops to 4, leaving 0, and
                        ' the loop stops. A row already at 0 is rewritten as 0 and the loop
                        ' continues.
                        If dblPOQty >= dblGRNQty Then
                            dblPOQty -= dblGRNQty
                            dblGRNQty = 0
                        Else
                            dblGRNQty -= dblPOQty
                            dblPOQty = 0
                        End If
                        strStrSql = ""
                        strStrSql = "Update purchaseorderproduct set ReceivedQuantity="
                        strStrSql = strStrSql & "'" & dblPOQty & "' where PurchaseorderProductid="
                        strStrSql = strStrSql & "'" & strPORowID & "'"

                        objSqlCommand.CommandText = strStrSql
                        objSqlCommand.ExecuteNonQuery()

                        ' If the schedule rows together hold less than the GRN quantity, the
                        ' remainder is left over without error once the rows run out.
                        If dblGRNQty = 0 Then
                            Exit For
                        End If
                    Next
                Next

            End If

            ' dtmonth becomes the HDR header table passed to the voucher reversal, carrying
            ' company, location, financial year, period and narration for the new PSJV entry.
            dtmonth = New DataTable

            strStrSql = " Select CompanyID, LocationID from document where documentid=@DocumentID"
            With objSqlCommand
                .Connection = objSqlConnection
                .CommandType = CommandType.Text
                .CommandText = strStrSql
            End With

            objSqlDataAdapter.SelectCommand = objSqlCommand
            objSqlDataAdapter.Fill(dsTrans, "Document")


            ' Finds the accounting period of the location whose date range contains the login
            ' date, so the year and period come from this row rather than from the original
            ' document. If no period covers the date, Rows(0) throws and everything rolls back.
            strStrSql = " SELECT  yearpk,YearPeriodID, PERIODID"
            strStrSql = strStrSql & "  FROM comMonthMstr"
            strStrSql = strStrSql & "  WHERE(LocationID = '" & dsTrans.Tables("Document").Rows(0).Item("LocationID").ToString & "') "
            strStrSql = strStrSql & "  and  ('" & dtLoginDate.ToString("MM/dd/yyyy") & "' BETWEEN FROMDATE AND UPTO_DATE) "

            With objSqlCommand
                .Connection = objSqlConnection
                .CommandType = CommandType.Text
                .CommandText = strStrSql
            End With

            objSqlDataAdapter.SelectCommand = objSqlCommand
            objSqlDataAdapter.Fill(dsTrans, "comMonthMStr")


            dtmonth.TableName = "HDR"
            dtmonth.Columns.Add("DocID", Type.GetType("System.String"))
            dtmonth.Columns.Add("LoginDate", Type.GetType("System.DateTime"))
            dtmonth.Columns.Add("DocDate", Type.GetType("System.DateTime"))
            dtmonth.Columns.Add("CompanyID", Type.GetType("System.String"))
            dtmonth.Columns.Add("LocationID", Type.GetType("System.String"))
            dtmonth.Columns.Add("YearID", Type.GetType("System.String"))
            dtmonth.Columns.Add("MonthID", Type.GetType("System.String"))
            dtmonth.Columns.Add("UserID", Type.GetType("System.String"))
            dtmonth.Columns.Add("intMonthID", Type.GetType("System.String"))
            dtmonth.Columns.Add("DocType", Type.GetType("System.String"))
            dtmonth.Columns.Add("Narration", Type.GetType("System.String"))

            ' DocID is left empty; the reversal voucher's key is passed separately as
            ' DoubleEntryID.
            dtmonthRow = dtmonth.NewRow
            With dtmonthRow
                .Item("DocID") = ""
                .Item("LoginDate") = dtLoginDate
                .Item("DocDate") = dtLoginDate
                .Item("CompanyID") = dsTrans.Tables("Document").Rows(0).Item("CompanyID").ToString
                .Item("LocationID") = dsTrans.Tables("Document").Rows(0).Item("LocationID").ToString
                .Item("YearID") = dsTrans.Tables("comMonthMstr").Rows(0).Item("yearpk").ToString
                .Item("MonthId") = dsTrans.Tables("comMonthMstr").Rows(0).Item("yearperiodid").ToString
                .Item("UserID") = strusername
                .Item("intMonthID") = dsTrans.Tables("comMonthMstr").Rows(0).Item("periodid").ToString
                .Item("DOCTYPE") = "PSJV"
                .Item("Narration") = "Reversal of GRN"
            End With

            dtmonth.Rows.Add(dtmonthRow)
            ' The two lookup tables are removed once copied, leaving HDR as the header table in
            ' dsTrans.
            dsTrans.Tables.Remove("Document")
            dsTrans.Tables.Remove("comMonthMStr")
            dsTrans.Tables.Add(dtmonth)


            ' Finds the accounting voucher linked to the original GRN through
            ' GRNData.FaDocumentID. A GRN that was never posted yields no row, and the voucher
            ' steps are skipped.
            strStrSql = " Select FaDocuments.DocumentID from fadocuments inner join grndata on fadocuments.documentid=GRNData.FaDocumentID"
            strStrSql = strStrSql & " where grndata.documentid=@DocumentID"

            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strStrSql
            End With

            objSqlDataAdapter.SelectCommand = objSqlCommand
            objSqlDataAdapter.Fill(dsTrans, "psjvDoc")

            If dsTrans.Tables("psjvDoc").Rows.Count > 0 Then
                strOldDocID = dsTrans.Tables("psjvDoc").Rows(0).Item("DocumentID").ToString
                ' The parameter list is emptied before the command, which still carries the
                ' connection and transaction, is passed to the helpers below. Statements from here
                ' on embed their values in the text.
                objSqlCommand.Parameters.Clear()
                DoubleEntryID = dsFaCommon.GetNewGuid(objSqlCommand)
                PSJVDocTypeID = "PSJV"
                strDocType = ""


                UpdateDocumentTracking(strDocumentID, "Reverse", dtLoginDate, strusername, objSqlCommand)
                ' Only the first voucher row found is reversed. The new voucher ID, the PSJV type,
                ' the period number from HDR and the header table go to ReverseDocument.
                dsFaCommon.ReverseDocument(DoubleEntryID.ToString, PSJVDocTypeID, CStr(dsTrans.Tables("HDR").Rows(0).Item("intMonthID")), objSqlCommand, dsTrans.Tables("HDR"), strDocType, strOldDocID)

                ' Links the reversal's GRNData rows to the new voucher, replacing the copied old
                ' voucher ID. The connection and transaction are set on the command again after
                ' the helper calls.
                strStrSql = "Update Grndata set FadocumentID='" & DoubleEntryID & "' where DocumentID='" & strNewDocID & "'"

                With objSqlCommand
                    .CommandType = CommandType.Text
                    .CommandText = strStrSql
                    .Connection = objSqlConnection
                    .Transaction = objSqlTransaction
                    .ExecuteNonQuery()
                End With

            End If

            ' Commit comes only after every step, so the cancellation, clones, purchase order
            ' give-back and voucher reversal are kept together or not at all.
            objSqlTransaction.Commit()
            strexcp = "Data deleted successfully"
        Catch ex As Exception
            objSqlTransaction.Rollback()
            strexcp = "Error"
            objException = ex
        End Try

        ' Cleanup runs on both outcomes, and the exception is rethrown only after the connection
        ' is closed.
        If objSqlConnection.State = ConnectionState.Open Then objSqlConnection.Close()
        objSqlConnection = Nothing
        objSqlTransaction = Nothing
        objectAccess = Nothing
        objSqlCommand = Nothing

        If Not objException Is Nothing Then
            ' The new exception keeps only the message, the class name and the name of the method
            ' that threw, not the original type or stack trace.
            Throw New ApplicationException(objException.Message + vbNewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
        End If
        objException = Nothing

        Return strexcp
    End Function

    ''' <summary>
    ''' Looks up delivery challans of document type DC with one fixed challan type, by trimmed
    ''' challan number and location, returning them in table CaptInv with the newest date and number
    ''' first. IDs are cast to varchar so they arrive as strings.
    ''' </summary>
    Public Function GetCaptInvDCData(ByVal tCaptInvDCNo As String, ByVal tLocationID As String) As DataSet

        Dim objException As Exception = Nothing
        Dim objSqlConnection As SqlConnection
        Dim objSqlDataAdapter As New SqlDataAdapter
        Dim objSqlCommand As New SqlCommand
        Dim dsCaptInvDCData As New DataSet
        Dim objectAccess As DataBaseAccessSystem

        Dim strStrSql As String

        objectAccess = New DataBaseAccessSystem
        objSqlConnection = objectAccess.dbConnection()

        Try

            strStrSql = ""
            strStrSql += " SELECT cast(Document.DocumentID as varchar(50))as DocumentID, cast(Document.LocationID as varchar(50))as LocationID, Document.DocumentType, Document.DocumentDate, Document.DocumentNumber,"
            strStrSql += " Document.UserDocumentNumber, cast(DeliveryChallan.DeliveryChallanID as varchar(50))as DeliveryChallanID, cast(DeliveryChallan.AccountID as varchar(50))as AccountID, cast(DeliveryChallan.TransportID as varchar(50))as TransportID,"
            strStrSql += " DeliveryChallan.LrNumber, DeliveryChallan.Lrdate, DeliveryChallan.GatePassNumber, DeliveryChallan.GatePassDate,"
            strStrSql += " DeliveryChallan.VehicleNumber, DeliveryChallan.NoofShippers, DeliveryChallanDefination.Code, DeliveryChallanDefination.Name,"
            strStrSql += " Transport.Name AS Transporter "
            strStrSql += " FROM Document INNER JOIN "
            strStrSql += " DeliveryChallan ON Document.DocumentID = DeliveryChallan.DocumentID INNER JOIN "
            strStrSql += " DeliveryChallanDefination ON DeliveryChallan.DeliveryChallanDefinationID = DeliveryChallanDefination.DeliveryChallanDefinationID LEFT OUTER JOIN "
            ' The left join keeps challans with no transporter, leaving Transporter null for them.
            strStrSql += " Transport ON DeliveryChallan.TransportID = Transport.TransportID "
            strStrSql += " WHERE (Document.DocumentType = 'DC') AND (DeliveryChallanDefination.DelivaryChallanTypeID = '64D2F5C6-9DC5-40C2-BD71-160E7DDAB6AB')"
            strStrSql += " And (Document.DocumentNumber = @DocumentNumber) And (Document.LocationID = @LocationID)"
            strStrSql += " ORDER BY Document.DocumentDate DESC, Document.DocumentNumber DESC "

            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strStrSql
                .Connection = objSqlConnection
                .Parameters.AddWithValue("@DocumentNumber", Trim(tCaptInvDCNo))
                .Parameters.AddWithValue("@LocationID", If(tLocationID, ""))
            End With

            If Not IsNothing(objSqlCommand.Connection) Then
                objSqlDataAdapter.SelectCommand = objSqlCommand
                objSqlDataAdapter.Fill(dsCaptInvDCData, "CaptInv")
            End If

            ' The Return inside Try still runs the Finally block, which closes the connection
            ' before the caller gets the data set.
            Return dsCaptInvDCData
        Catch ex As Exception
            objException = ex
        Finally
            ' On failure nothing is returned; the Finally block throws the wrapped exception
            ' instead.
            If objSqlConnection.State = ConnectionState.Open Then objSqlConnection.Close()
            objSqlConnection = Nothing
            objectAccess = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message + vbNewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when a GRN of one fixed GRN type already exists at strLocationID with challan
    ''' number tCaptInvGRNNo and with GRNData.AccountID equal to tstrSourceLocID. The source
    ''' location is compared against the GRN's account column.
    ''' </summary>
    Public Function ExistCaptInvGRNNo(ByVal tCaptInvGRNNo As String, ByVal tstrSourceLocID As String, ByVal strLocationID As String) As Boolean

        Dim objException As Exception = Nothing
        Dim objSqlConnection As SqlConnection
        Dim objSqlDataAdapter As New SqlDataAdapter
        Dim objSqlCommand As New SqlCommand
        Dim dsGRNExistData As New DataSet
        Dim objectAccess As DataBaseAccessSystem

        Dim strStrSql As String

        objectAccess = New DataBaseAccessSystem
        objSqlConnection = objectAccess.dbConnection()

        Try

            strStrSql = ""
            strStrSql += " Select GRNData.ChallanNumber from GrnData inner join "
            strStrSql += " Document ON GrnData.DocumentID = Document.DocumentID inner join "
            strStrSql += " GRNDefination ON GRNData.GRNDefinationID = GRNDefination.GRNDefinationID"
            strStrSql += " Where GRNDefination.GRNTypeID = '458525F0-472A-4F94-B9B4-E78D6ADA0039' "
            strStrSql += " And GRNData.AccountID = @AccountID"
            strStrSql += " And Document.DocumentType = 'GRN' And Document.LocationID = @LocationID"
            ' The challan number is compared exactly as passed, without the trimming
            ' GetCaptInvDCData applies.
            strStrSql += " And GRNData.ChallanNumber = @ChallanNumber"

            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strStrSql
                .Connection = objSqlConnection
                .Parameters.AddWithValue("@AccountID", If(tstrSourceLocID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                .Parameters.AddWithValue("@ChallanNumber", If(tCaptInvGRNNo, ""))
            End With

            If Not IsNothing(objSqlCommand.Connection) Then
                objSqlDataAdapter.SelectCommand = objSqlCommand
                objSqlDataAdapter.Fill(dsGRNExistData, "EXCaptInv")
            End If

            ' Any matching row counts, so one or many existing GRNs for the challan both give
            ' True.
            If Not IsNothing(dsGRNExistData.Tables(0)) Then
                If dsGRNExistData.Tables(0).Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If


        Catch ex As Exception
            objException = ex
        Finally
            If objSqlConnection.State = ConnectionState.Open Then objSqlConnection.Close()
            objSqlConnection = Nothing
            objectAccess = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message + vbNewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of one delivery challan in table CaptInvDetail: stock line, product code
    ''' and name, unit code, shipper count and quantity sent out.
    ''' </summary>
    Public Function GetCaptInvDetailData(ByVal tDocumentID As String, ByVal tDeliverychallanID As String) As DataSet

        Dim objException As Exception = Nothing
        Dim objSqlConnection As SqlConnection
        Dim objSqlDataAdapter As New SqlDataAdapter
        Dim objSqlCommand As New SqlCommand
        Dim dsCaptInvDetail As New DataSet
        Dim objectAccess As DataBaseAccessSystem

        Dim strStrSql As String

        objectAccess = New DataBaseAccessSystem
        objSqlConnection = objectAccess.dbConnection()

        Try

            strStrSql = ""
            strStrSql = " SELECT cast(Document.DocumentID as varchar(50))AS DocID, cast(DeliveryChallan.DeliveryChallanID as varchar(50))as DeliveryChallanID, cast(Document.LocationID as varchar(50))as LocationID, cast(DeliveryChallanData.DeliveryChallanDataID as varchar(50))as DeliveryChallanDataID, "
            strStrSql += " cast(DeliveryChallanData.StockID as varchar(50))as StockID, cast(DeliveryChallanDefination.DelivaryChallanTypeID as varchar(50))as DelivaryChallanTypeID,cast(Stock.ProductID as varchar(50))as ProductID, cast(Stock.ProductArID as varchar(50))as ProductArID, Stock.Batch, Stock.OutQuantity, "
            strStrSql += " Product.Code AS ProdCode, Product.Name AS ProdName, Code.Code AS UOM, DeliveryChallanData.NoShippers, cast(Stock.StandardID as varchar(50)) as StandardID , Code_1.Code AS PhGroup "
            strStrSql += " FROM Document INNER JOIN "
            strStrSql += " DeliveryChallan ON Document.DocumentID = DeliveryChallan.DocumentID INNER JOIN "
            strStrSql += " DeliveryChallanData ON DeliveryChallan.DeliveryChallanID = DeliveryChallanData.DeliveryChallanID INNER JOIN "
            strStrSql += " DeliveryChallanDefination ON DeliveryChallan.DeliveryChallanDefinationID = DeliveryChallanDefination.DeliveryChallanDefinationID INNER JOIN "
            ' The stock row must belong both to the challan line and to the same document, so
            ' lines whose stock sits under another document are not returned.
            strStrSql += " Stock ON DeliveryChallanData.StockID = Stock.StockID AND Document.DocumentID = Stock.DocumentID INNER JOIN "
            strStrSql += " Product ON Stock.ProductID = Product.ProductID INNER JOIN "
            ' The unit code is an inner join, so a product without a matching unit code drops its
            ' line. The standard is a left join, leaving PhGroup null when a stock row has no
            ' standard.
            strStrSql += " Code ON Product.UnitID = Code.CodeID LEFT OUTER JOIN "
            strStrSql += " Code Code_1 ON Stock.StandardID = Code_1.CodeID "
            ' Uses the same fixed challan type that GetCaptInvDCData filters on.
            strStrSql += " WHERE (DeliveryChallanDefination.DelivaryChallanTypeID = '64D2F5C6-9DC5-40C2-BD71-160E7DDAB6AB')"
            strStrSql += " And Document.DocumentID = @DocumentID And DeliveryChallan.DeliveryChallanID = @DeliveryChallanID"

            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strStrSql
                .Connection = objSqlConnection
                .Parameters.AddWithValue("@DocumentID", If(tDocumentID, ""))
                .Parameters.AddWithValue("@DeliveryChallanID", If(tDeliverychallanID, ""))
            End With

            If Not IsNothing(objSqlCommand.Connection) Then
                objSqlDataAdapter.SelectCommand = objSqlCommand
                objSqlDataAdapter.Fill(dsCaptInvDetail, "CaptInvDetail")
            End If

            Return dsCaptInvDetail
        Catch ex As Exception
            objException = ex
        Finally
            If objSqlConnection.State = ConnectionState.Open Then objSqlConnection.Close()
            objSqlConnection = Nothing
            objectAccess = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message + vbNewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function


End Class
