Imports System.Data.SqlClient
Partial Public Class dsGRN


    ''' <summary>
    ''' Saves one GRN as a single unit of work. It reserves a document ID and a GRN number, then
    ''' inserts the Document header and the GRNData row. It then hands the shared connection,
    ''' transaction and command to InsertStockAndStockPurchase and UpdateDocumentTracking, and
    ''' commits. It returns the GRN number from AssignGRNNo. On any error inside the Try block it
    ''' rolls back, closes the connection and raises an ApplicationException instead of returning.
    ''' </summary>
    Public Function InsertData(ByVal DsInsert As DataSet, ByVal dtgrndate As DateTime, ByVal strGRNTypeID As String, ByVal gstrProdTypeID As String) As String
        Dim SqlTrans As SqlTransaction
        Dim objError As Exception
        Dim ObjConn As SqlConnection

        Dim sSQLString As String
        Dim ObjDataAdapter As SqlDataAdapter
        Dim ObjSelectCommand As SqlCommand
        Dim sGRNNumber As String = ""
        Dim objDACC As New DataBaseAccessSystem
        Dim dtDocumentDate As Date
        Dim strAcountID As String
        Dim strDocumentId As String
        Dim objMisc As New dsMiscelleanous
        Dim strLocationID As String

        Dim strPrefix As String
        Dim dblExchangeRate As Double
        Dim strCurrencyID As Object
        Dim strGRNNumberOn As String
        ObjSelectCommand = New SqlClient.SqlCommand
        ObjDataAdapter = New SqlClient.SqlDataAdapter
        ' BeginTransaction only works on an open connection, so dbConnection must return an open
        ' connection. Both calls sit outside the Try block, so a failure here is raised directly,
        ' with no rollback and no wrapping.
        ObjConn = objDACC.dbConnection
        SqlTrans = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        objError = Nothing
        Try
            ' Only the first row of the Document table and the first row of the GRNDetails table
            ' are read. If either table is empty, indexing row 0 throws inside the Try block and
            ' the transaction is rolled back.
            With DsInsert.Tables("Document").Rows(0)
                Dim strGRNDefinationId As String = DsInsert.Tables("GRNDetails").Rows(0).Item("GRNDefinationID")
                'get new DocumentID
                strDocumentId = objMisc.GetNewID(ObjConn, SqlTrans)

                'Get new GRNNumber
                strLocationID = .Item("LocationID")
                ' The parameter text is tested by substring, which gives four cases. For example,
                ' a value containing both "GRNDefinationID" and "ProductTypeID" numbers GRNs per
                ' GRN definition and product type. A value containing neither numbers them per
                ' strGRNTypeID alone, with an empty product type.
                strGRNNumberOn = objMisc.getParameterValue("GRNNumberOn")
                If strGRNNumberOn.Contains("GRNDefinationID") Then
                    If strGRNNumberOn.Contains("ProductTypeID") Then
                        ' miGRNNumber is not declared in this method, so it is class-level state.
                        ' The number assigned here is read by AssignGRNNo and written as the
                        ' numeric DocumentNumber below. A second InsertData call on the same
                        ' instance overwrites it.
                        miGRNNumber = objMisc.Get_Doc_ID(ObjConn, SqlTrans, .Item("CompanyID"), strLocationID, "GRN", .Item("YearID"), dtgrndate, "", strGRNDefinationId, gstrProdTypeID)
                    Else
                        miGRNNumber = objMisc.Get_Doc_ID(ObjConn, SqlTrans, .Item("CompanyID"), strLocationID, "GRN", .Item("YearID"), dtgrndate, "", strGRNDefinationId, "")
                    End If

                Else
                    If strGRNNumberOn.Contains("ProductTypeID") Then
                        miGRNNumber = objMisc.Get_Doc_ID(ObjConn, SqlTrans, .Item("CompanyID"), strLocationID, "GRN", .Item("YearID"), dtgrndate, "", strGRNTypeID, gstrProdTypeID)
                    Else
                        miGRNNumber = objMisc.Get_Doc_ID(ObjConn, SqlTrans, .Item("CompanyID"), strLocationID, "GRN", .Item("YearID"), dtgrndate, "", strGRNTypeID, "")
                    End If
                End If
                ' sGRNNumber is the formatted GRN number stored as UserDocumentNumber and returned
                ' to the caller. The numeric miGRNNumber goes into DocumentNumber.
                sGRNNumber = AssignGRNNo(strLocationID, .Item("YearID"), miGRNNumber, strGRNDefinationId, ObjConn, SqlTrans, strGRNTypeID)
                'get date
                dtDocumentDate = .Item("DocumentDate")


                ' strCurrencyID and dblExchangeRate are not assigned anywhere else in this method,
                ' so the currency and rate written to Document come from this call for the
                ' document date and company.
                Call GetDefaultCurrency(dtDocumentDate, .Item("CompanyID"), ObjConn, SqlTrans, strCurrencyID, dblExchangeRate)
                ' This check only catches Nothing. An empty string from AssignGRNNo passes and is
                ' saved as a blank UserDocumentNumber.
                If IsNothing(sGRNNumber) Then
                    Throw New ApplicationException("GRN No Could Not be generated")
                End If

                ' Most values are concatenated into the statement as quoted literals. Dates use
                ' the fixed MM/dd/yyyy pattern, and the GRN number is inserted unquoted as a
                ' number.
                Dim strInsertDocument As String = " "
                strInsertDocument = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
                strInsertDocument = strInsertDocument & " ,DocumentDate,DocumentNumber,UserDocumentNumber,CurrencyID"
                strInsertDocument = strInsertDocument & " ,ExchangeRate,Remarks,Preparedby, PreparedDate,CreatedBy) VALUES("
                strInsertDocument = strInsertDocument & " '" & strDocumentId & "', '"
                strInsertDocument = strInsertDocument & .Item("CompanyID") & "','" & strLocationID & "',"
                strInsertDocument = strInsertDocument & " '" & .Item("LobID") & "',"
                strInsertDocument = strInsertDocument & " '" & .Item("YearID") & "','GRN',"
                ' DocumentDate is formatted, for example, as '03/15/2024', with the
                ' culture-independent pattern. The server must read such literals in month/day
                ' order for the date to be stored correctly.
                strInsertDocument = strInsertDocument & " '" & CDate(.Item("DocumentDate")).ToString("MM/dd/yyyy") & "'," & miGRNNumber & " ,"
                strInsertDocument = strInsertDocument & " '" & Trim(sGRNNumber) & "' ,"
                strInsertDocument = strInsertDocument & " '" & strCurrencyID & "', "
                ' The exchange rate is turned into text with the current culture. A culture that
                ' writes a decimal comma would produce, for example, '1,5' instead of '1.5'.
                strInsertDocument = strInsertDocument & " '" & dblExchangeRate & "', "
                ' Remarks, User and UserID are the only values sent as command parameters. They
                ' are added just before execution, in the block below.
                strInsertDocument = strInsertDocument & " @Remarks,"
                strInsertDocument = strInsertDocument & " @User,"
                strInsertDocument = strInsertDocument & " '" & CDate(.Item("LoginDate")).ToString("MM/dd/yyyy") & "',"
                strInsertDocument = strInsertDocument & " @UserID"
                strInsertDocument = strInsertDocument & " )"

                '------Save Record In Document Table-----------------
                With ObjSelectCommand
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strInsertDocument
                    .Transaction = SqlTrans
                    .Parameters.AddWithValue("@Remarks", DsInsert.Tables("Document").Rows(0).Item("Remarks").ToString)
                    .Parameters.AddWithValue("@User", Trim(DsInsert.Tables("Document").Rows(0).Item("User")))
                    .Parameters.AddWithValue("@UserID", Trim(DsInsert.Tables("Document").Rows(0).Item("UserID")))
                    .ExecuteNonQuery()
                    ' Clearing the parameters leaves the shared command empty for the GRNData
                    ' insert. That matters because the same command object is later passed to
                    ' InsertStockAndStockPurchase and UpdateDocumentTracking.
                    .Parameters.Clear()

                End With

                With DsInsert.Tables("GRNDetails").Rows(0)
                    'Insert The record In GRNData Table
                    Dim strInsertGRNData As String = ""
                    strInsertGRNData = ""
                    ' GRNData gets a server-generated GRNDataID from newid(). It is tied to the
                    ' header through strDocumentId and always starts with Status 'New'.
                    strInsertGRNData = strInsertGRNData & " INSERT INTO GRNData (GRNDataID,GRNDefinationID,DocumentID,AccountID,GateEntryNumber,GateEntryDate,"
                    strInsertGRNData = strInsertGRNData & " ChallanNumber,ChallanDate,InvoiceNumber,InvoiceDate,LRNumber,LRDate,TransportID,GRNAmount,CenvatAmount,Status,Remarks,InvoiceType) "
                    strInsertGRNData = strInsertGRNData & " VALUES("
                    strInsertGRNData = strInsertGRNData & " newid(),"
                    strInsertGRNData = strInsertGRNData & " '" & .Item("GRNDefinationID") & "',"
                    strAcountID = .Item("AccountID")
                    strInsertGRNData = strInsertGRNData & " '" & strDocumentId & "','" & strAcountID & "',"
                    ' GateEntryNumber, ChallanNumber, InvoiceNumber, LRNumber, TransportID and
                    ' Remarks are appended without added quotes. The dataset must therefore
                    ' already hold text that is valid in a SQL VALUES list, such as a number, a
                    ' quoted string or Null.
                    strInsertGRNData = strInsertGRNData & " " & .Item("GateEntryNumber") & ","
                    ' gConstMinimumDate is the marker for "no date". Any of the four date fields
                    ' equal to it is stored as Null, and any other date is formatted as
                    ' MM/dd/yyyy.
                    If .Item("GateEntryDate") = gConstMinimumDate Then
                        strInsertGRNData = strInsertGRNData & " Null, "
                    Else
                        strInsertGRNData = strInsertGRNData & " '" & CDate(.Item("GateEntryDate")).ToString("MM/dd/yyyy") & "', "
                    End If
                    strInsertGRNData = strInsertGRNData & " " & .Item("ChallanNumber") & ","
                    If .Item("ChallanDate") = gConstMinimumDate Then
                        strInsertGRNData = strInsertGRNData & " Null, "
                    Else
                        strInsertGRNData = strInsertGRNData & " '" & CDate(.Item("ChallanDate")).ToString("MM/dd/yyyy") & "', "
                    End If
                    strInsertGRNData = strInsertGRNData & " " & .Item("InvoiceNumber") & ","
                    If .Item("InvoiceDate") = gConstMinimumDate Then
                        strInsertGRNData = strInsertGRNData & " Null, "
                    Else
                        strInsertGRNData = strInsertGRNData & " '" & CDate(.Item("InvoiceDate")).ToString("MM/dd/yyyy") & "', "
                    End If
                    strInsertGRNData = strInsertGRNData & " " & .Item("LRNumber") & ","
                    If .Item("LRDate") = gConstMinimumDate Then
                        strInsertGRNData = strInsertGRNData & " Null, "
                    Else
                        strInsertGRNData = strInsertGRNData & " '" & CDate(.Item("LRDate")).ToString("MM/dd/yyyy") & "', "
                    End If
                    strInsertGRNData = strInsertGRNData & " " & .Item("TransportID") & ","
                    strInsertGRNData = strInsertGRNData & " " & .Item("GRNAmount") & ","
                    strInsertGRNData = strInsertGRNData & " " & .Item("CenvatAmount") & ",'New',"
                    strInsertGRNData = strInsertGRNData & " " & .Item("Remarks") & ""
                    ' An empty InvoiceType is stored as Null rather than as an empty string.
                    If .Item("InvoiceType") = "" Then
                        strInsertGRNData = strInsertGRNData & " ,Null"
                    Else
                        strInsertGRNData = strInsertGRNData & " ,'" & .Item("InvoiceType") & "'"
                    End If

                    strInsertGRNData = strInsertGRNData & " )"
                    With ObjSelectCommand
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strInsertGRNData
                        .Transaction = SqlTrans
                        .ExecuteNonQuery()
                    End With
                End With

                ' The stock rows are written in the same transaction as the header. They receive
                ' the supplier account read from GRNDetails and the GRN number just generated, so
                ' they roll back together with the Document row.
                Call InsertStockAndStockPurchase(DsInsert, ObjConn, ObjSelectCommand, SqlTrans, strDocumentId, strLocationID, strGRNTypeID, dtDocumentDate, sGRNNumber, strAcountID)
                ' Only the command is passed here. The work joins the transaction because the
                ' command's Connection and Transaction were already set above.
                Call UpdateDocumentTracking(strDocumentId, "New", DsInsert.Tables("Document").Rows(0).Item("DocumentDate"), DsInsert.Tables("Document").Rows(0).Item("User"), ObjSelectCommand)
                ' Clearing SqlTrans after a commit keeps the reference from pointing at a finished
                ' transaction. Rollback is only reached from the Catch block.
                SqlTrans.Commit()
                InsertData = sGRNNumber
                SqlTrans = Nothing
            End With
        Catch ex As Exception
            ' The empty return value is never seen by callers, because the stored error is raised
            ' again after cleanup. If Rollback itself throws, that exception leaves the method
            ' directly and the connection is not closed here.
            InsertData = ""
            SqlTrans.Rollback()
            SqlTrans = Nothing
            objError = ex
        End Try

        ' The connection is closed whether the save succeeded or failed, so callers must not reuse
        ' it.
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDACC = Nothing
        If objError Is Nothing = False Then

            ' The new exception carries only the original message, followed by the class name and
            ' the name of the method that failed, for example "…" & "dsGRN:InsertData". The
            ' original exception is not attached as an inner exception, so its stack trace is
            ' lost.
            Throw New ApplicationException(objError.Message & ControlChars.NewLine & TypeName(Me) & ":" & objError.TargetSite.Name)

        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Creates one ProductAr record for each Stock row of a GRN document, optionally limited to one
    ''' product. It links each Stock row to its record and sets Stock and StockPurchase to
    ''' 'Sampling'. All work runs on the caller's connection and transaction. Nothing is committed
    ''' or rolled back here, so the caller owns both.
    ''' </summary>
    Private Sub ApproveItems(ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction, ByVal sqlcmd As SqlCommand, ByVal strGrnID As String, ByVal dtLoginDate As DateTime, ByVal StrProductID As String)
        Dim objError As Exception = Nothing
        Dim DsApproval As New DataSet
        Dim DaApproval As New SqlClient.SqlDataAdapter
        Dim sSQLString As String
        Dim strArNumber As String, ProductTypeName As String

        Try
            sSQLString = "select ProductType.Name from product inner join ProductType on ProductType.ProductTypeID=product.ProductTypeID"
            sSQLString = sSQLString & " where product.ProductID='" & StrProductID & "' "
            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = sSQLString
                .Transaction = SqlTrans
                ' If the product has no row, ExecuteScalar returns Nothing and ToString throws.
                ' That error is caught below and raised again as an ApplicationException.
                ProductTypeName = .ExecuteScalar.ToString
            End With
            ' isnull turns a missing batch into an empty string. ExecuteScalar returns only the
            ' first row, so with several stock rows for the product only one batch value is used
            ' for the checks below.
            sSQLString = "select  isnull(Batch,'') as Batch from Stock where ProductID='" & StrProductID & "' and DocumentID='" & strGrnID & "' "
            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = sSQLString
                .Transaction = SqlTrans
                strArNumber = .ExecuteScalar.ToString
            End With
            ' The product type name is matched by substring, so any name containing "Finished
            ' Goods" takes this branch. In that branch the stock batch serves as the AR number.
            ' Other types use each row's lot number.
            If ProductTypeName.Contains("Finished Goods") = True Then
                If strArNumber <> "" Then


                    ' NEWID() in the select gives each stock row its own key. The same key is
                    ' inserted into ProductAr and written back to Stock, which links the two
                    ' records.
                    sSQLString = " SELECT NEWID() AS ProductArID, [Document].LocationID, Stock.ProductID, "
                    sSQLString = sSQLString & "  Stock.StandardID, Stock.StoreID,Stock.StockID, "
                    sSQLString = sSQLString & "  StockPurchase.lotno as ArNumber,"
                    sSQLString = sSQLString & "  StockPurchase.ExpiryDate, Stock.InQuantity AS ApprovedQty, "
                    sSQLString = sSQLString & "  Stock.Cost, Stock.Batch, StockPurchase.ManufacturingDate, "
                    sSQLString = sSQLString & "  StockPurchase.ManufacturerID, StockPurchase.PurchaseOrderID, "
                    sSQLString = sSQLString & "  Stock.DocumentID AS GRNDocumentID, Stock.AccountID AS SupplierID"
                    sSQLString = sSQLString & "  FROM Stock INNER JOIN"
                    sSQLString = sSQLString & "  [Document] ON Stock.DocumentID = [Document].DocumentID INNER JOIN"
                    sSQLString = sSQLString & "  StockPurchase ON Stock.StockID = StockPurchase.StockID"
                    sSQLString = sSQLString & " where stock.DocumentID  ='" & strGrnID & "' "
                    ' An empty product ID drops the product filter, so every stock row of the GRN
                    ' would be selected.
                    If StrProductID <> "" Then
                        sSQLString = sSQLString & " and Stock.ProductID='" & StrProductID & "'"
                    End If
                    With sqlcmd
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = sSQLString
                        .Transaction = SqlTrans
                        ' The adapter reuses the shared command, so Fill runs inside the caller's
                        ' transaction. Because the connection is already open, Fill leaves it
                        ' open.
                        DaApproval.SelectCommand = sqlcmd
                        DaApproval.Fill(DsApproval, "ProductAr")
                    End With
                    Dim I As Integer
                    ' With no matching rows the upper bound is -1, and the loop body never runs.
                    Dim iItemMaxCount As Integer = DsApproval.Tables("ProductAr").Rows.Count - 1
                    For I = 0 To iItemMaxCount


                        With DsApproval.Tables("ProductAr").Rows(I)
                            'insert product AR
                            sSQLString = "INSERT INTO ProductAr(ProductArID, LocationID,ProductID, "
                            sSQLString = sSQLString & " StandardID, StoreID, ArNumber,ArDate,ApprovedDate, "
                            sSQLString = sSQLString & " ExpiryDate,SamplingQty,ApprovedQty,AllocatedQty,WIPQty,ReserveQty,"
                            sSQLString = sSQLString & " Status,BatchNo,MfgDate,ManufacturerID,GRNDocumentID,SupplierID, Landedrate)"
                            sSQLString = sSQLString & " VALUES ( '" & .Item("ProductArID").ToString & "', "
                            sSQLString = sSQLString & "'" & .Item("LocationID").ToString & "', "
                            sSQLString = sSQLString & "'" & .Item("ProductID").ToString & "',"
                            If IsDBNull(.Item("StandardID")) Then
                                sSQLString = sSQLString & "Null,"
                            Else
                                sSQLString = sSQLString & "'" & .Item("StandardID").ToString & "',"
                            End If

                            sSQLString = sSQLString & "'" & .Item("StoreID").ToString & "',"
                            ' In the finished-goods branch every row gets the single batch value
                            ' read earlier as its AR number. The lotno column selected as ArNumber
                            ' is not used here.
                            sSQLString = sSQLString & "'" & strArNumber & "',"
                            ' ArDate and ApprovedDate both take the login date passed in, not the
                            ' GRN's document date.
                            sSQLString = sSQLString & "'" & dtLoginDate.ToString("MM/dd/yyyy") & "', "
                            sSQLString = sSQLString & "'" & dtLoginDate.ToString("MM/dd/yyyy") & "', "
                            If IsDBNull(.Item("ExpiryDate")) Then
                                sSQLString = sSQLString & "Null,"
                            Else
                                sSQLString = sSQLString & "'" & CDate(.Item("ExpiryDate")).ToString("MM/dd/yyyy") & "',"
                            End If
                            ' All five quantity columns, from SamplingQty to ReserveQty, start at
                            ' zero, and the record starts in 'Sampling' status.
                            sSQLString = sSQLString & "0, 0 ,0,0,0,'Sampling', "
                            If IsDBNull(.Item("Batch")) Then
                                sSQLString = sSQLString & "Null, "
                            Else
                                sSQLString = sSQLString & "'" & .Item("Batch") & "',"
                            End If

                            If IsDBNull(.Item("ManufacturingDate")) Then
                                sSQLString = sSQLString & "Null, "
                            Else
                                sSQLString = sSQLString & "'" & CDate(.Item("ManufacturingDate")).ToString("MM/dd/yyyy") & "',"
                            End If

                            If IsDBNull(.Item("ManufacturerID")) Then
                                sSQLString = sSQLString & "Null, "
                            Else
                                sSQLString = sSQLString & "'" & (.Item("ManufacturerID")).ToString & "',"
                            End If
                            sSQLString = sSQLString & "'" & strGrnID & "',"
                            sSQLString = sSQLString & "'" & .Item("SupplierID").ToString & "',"
                            ' The landed rate is appended as raw text from GetTotalLandedCost. It
                            ' must be a valid SQL value because it ends the VALUES list.
                            sSQLString = sSQLString & GetTotalLandedCost(ObjConn, SqlTrans, .Item("ProductID").ToString, .Item("PurchaseOrderID").ToString, 0)
                            sSQLString = sSQLString & " )"
                            With sqlcmd
                                .Connection = ObjConn
                                .CommandType = CommandType.Text
                                .CommandText = sSQLString
                                .Transaction = SqlTrans
                                .ExecuteNonQuery()
                            End With
                            ' Writing the new ProductArID into Stock ties the stock row to the AR
                            ' record just inserted.
                            sSQLString = " Update Stock set ProductArID = '" & .Item("ProductArID").ToString & "', "
                            sSQLString = sSQLString & " status = 'Sampling' where stockID='" & .Item("stockID").ToString & "'"
                            With sqlcmd
                                .Connection = ObjConn
                                .CommandType = CommandType.Text
                                .CommandText = sSQLString
                                .Transaction = SqlTrans
                                .ExecuteNonQuery()
                            End With
                            ' StockPurchase is matched on the same StockID, so the purchase detail
                            ' moves to 'Sampling' together with its stock row.
                            sSQLString = " UPDATE StockPurchase set "
                            sSQLString = sSQLString & " Status ='Sampling'"
                            sSQLString = sSQLString & " Where StockID= '" & .Item("stockID").ToString & "'"
                            With sqlcmd
                                .Connection = ObjConn
                                .CommandType = CommandType.Text
                                .CommandText = sSQLString
                                .Transaction = SqlTrans
                                .ExecuteNonQuery()
                            End With
                        End With
                    Next
                Else
                    ' A finished-goods product with an empty batch is refused before any ProductAr
                    ' row is written.
                    Throw New ApplicationException("Batch No. Should not be Blank")
                End If
            Else
                sSQLString = " SELECT NEWID() AS ProductArID, [Document].LocationID, Stock.ProductID, "
                sSQLString = sSQLString & "  Stock.StandardID, Stock.StoreID,Stock.StockID, "
                sSQLString = sSQLString & "  StockPurchase.lotno as ArNumber,"
                sSQLString = sSQLString & "  StockPurchase.ExpiryDate, Stock.InQuantity AS ApprovedQty, "
                sSQLString = sSQLString & "  Stock.Cost, Stock.Batch, StockPurchase.ManufacturingDate, "
                sSQLString = sSQLString & "  StockPurchase.ManufacturerID, StockPurchase.PurchaseOrderID, "
                sSQLString = sSQLString & "  Stock.DocumentID AS GRNDocumentID, Stock.AccountID AS SupplierID"
                sSQLString = sSQLString & "  FROM Stock INNER JOIN"
                sSQLString = sSQLString & "  [Document] ON Stock.DocumentID = [Document].DocumentID INNER JOIN"
                sSQLString = sSQLString & "  StockPurchase ON Stock.StockID = StockPurchase.StockID"
                sSQLString = sSQLString & " where stock.DocumentID  ='" & strGrnID & "' "
                If StrProductID <> "" Then
                    sSQLString = sSQLString & " and Stock.ProductID='" & StrProductID & "'"
                End If
                With sqlcmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = sSQLString
                    .Transaction = SqlTrans
                    DaApproval.SelectCommand = sqlcmd
                    DaApproval.Fill(DsApproval, "ProductAr")
                End With
                Dim i As Integer
                Dim iItemMaxCount As Integer = DsApproval.Tables("ProductAr").Rows.Count - 1
                For i = 0 To iItemMaxCount


                    With DsApproval.Tables("ProductAr").Rows(i)
                        'insert product AR
                        sSQLString = "INSERT INTO ProductAr(ProductArID, LocationID,ProductID, "
                        sSQLString = sSQLString & " StandardID, StoreID, ArNumber,ArDate,ApprovedDate, "
                        sSQLString = sSQLString & " ExpiryDate,SamplingQty,ApprovedQty,AllocatedQty,WIPQty,ReserveQty,"
                        sSQLString = sSQLString & " Status,BatchNo,MfgDate,ManufacturerID,GRNDocumentID,SupplierID, Landedrate)"
                        sSQLString = sSQLString & " VALUES ( '" & .Item("ProductArID").ToString & "', "
                        sSQLString = sSQLString & "'" & .Item("LocationID").ToString & "', "
                        sSQLString = sSQLString & "'" & .Item("ProductID").ToString & "',"
                        If IsDBNull(.Item("StandardID")) Then
                            sSQLString = sSQLString & "Null,"
                        Else
                            sSQLString = sSQLString & "'" & .Item("StandardID").ToString & "',"
                        End If

                        sSQLString = sSQLString & "'" & .Item("StoreID").ToString & "',"
                        ' For other product types each row must have its own lot number. A blank
                        ' one raises an error. Rows already inserted in earlier loop passes stay
                        ' pending in the caller's transaction until the caller rolls back.
                        If .Item("ArNumber").ToString.Trim = "" Then
                            Throw New ApplicationException("Blank AR No Not Allowed in Auto Approval")
                        End If

                        sSQLString = sSQLString & "'" & .Item("ArNumber") & "',"
                        sSQLString = sSQLString & "'" & dtLoginDate.ToString("MM/dd/yyyy") & "', "
                        sSQLString = sSQLString & "'" & dtLoginDate.ToString("MM/dd/yyyy") & "', "
                        If IsDBNull(.Item("ExpiryDate")) Then
                            sSQLString = sSQLString & "Null,"
                        Else
                            sSQLString = sSQLString & "'" & CDate(.Item("ExpiryDate")).ToString("MM/dd/yyyy") & "',"
                        End If
                        sSQLString = sSQLString & "0, 0 ,0,0,0,'Sampling', "
                        If IsDBNull(.Item("Batch")) Then
                            sSQLString = sSQLString & "Null, "
                        Else
                            sSQLString = sSQLString & "'" & .Item("Batch") & "',"
                        End If

                        If IsDBNull(.Item("ManufacturingDate")) Then
                            sSQLString = sSQLString & "Null, "
                        Else
                            sSQLString = sSQLString & "'" & CDate(.Item("ManufacturingDate")).ToString("MM/dd/yyyy") & "',"
                        End If

                        If IsDBNull(.Item("ManufacturerID")) Then
                            sSQLString = sSQLString & "Null, "
                        Else
                            sSQLString = sSQLString & "'" & (.Item("ManufacturerID")).ToString & "',"
                        End If
                        sSQLString = sSQLString & "'" & strGrnID & "',"
                        sSQLString = sSQLString & "'" & .Item("SupplierID").ToString & "',"
                        sSQLString = sSQLString & GetTotalLandedCost(ObjConn, SqlTrans, .Item("ProductID").ToString, .Item("PurchaseOrderID").ToString, 0)
                        sSQLString = sSQLString & " )"
                        With sqlcmd
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = sSQLString
                            .Transaction = SqlTrans
                            .ExecuteNonQuery()
                        End With
                        sSQLString = " Update Stock set ProductArID = '" & .Item("ProductArID").ToString & "', "
                        sSQLString = sSQLString & " status = 'Sampling' where stockID='" & .Item("stockID").ToString & "'"
                        With sqlcmd
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = sSQLString
                            .Transaction = SqlTrans
                            .ExecuteNonQuery()
                        End With
                        sSQLString = " UPDATE StockPurchase set "
                        sSQLString = sSQLString & " Status ='Sampling'"
                        sSQLString = sSQLString & " Where StockID= '" & .Item("stockID").ToString & "'"
                        With sqlcmd
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = sSQLString
                            .Transaction = SqlTrans
                            .ExecuteNonQuery()
                        End With
                    End With
                Next
            End If
        Catch ex As Exception
            ' The error is only recorded here. Undoing earlier inserts is left to whoever owns the
            ' transaction.
            objError = ex
        End Try

        If objError Is Nothing = False Then
            ' As in InsertData, the new exception keeps only the message plus the class and method
            ' names, without the original exception attached.
            Throw New ApplicationException(objError.Message & ControlChars.NewLine & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing

    End Sub

End Class
