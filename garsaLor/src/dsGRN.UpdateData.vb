Imports System.Data.SqlClient
Partial Public Class dsGRN
    ''' <summary>
    ''' Saves edits to an existing GRN document in one ReadCommitted transaction. It rewrites the
    ''' GRNDATA header from the GRNDetails row, then walks the GRNProduct rows: a line with a
    ''' stockID has its Stock and StockPurchase rows updated, and a line without one gets new Stock
    ''' and StockPurchase rows plus a freshly numbered lot. For GRN types other than constSTMIn and
    ''' constCapGRN, PO quantities are reversed before the loop and re-applied per line, and old
    ''' GRNAnalysis rows are deleted. When a Cenvat table is present, GRNAnalysis rows are then
    ''' inserted for existing lines. Every statement runs through cmdHub on the same transaction, so
    ''' any failure rolls back the whole save and is rethrown as an ApplicationException; on success
    ''' the header's ChallanNumber value is returned.
    ''' </summary>
    Function UpdateData(ByVal DsInsert As DataSet, ByVal dtgrndate As Date, ByVal strGRNTypeID As String, ByVal strDocumentID As String) As String
        '*******************************************************************************
        'Name:UpdateData
        'Description: This function updates the data into the table by firing sql statements
        'Modification History
        ' Date         Reason For Change               Version
        ' 10/14/03     Function                        5.2.3
        '*******************************************************************************

        Dim DBase As New DataBaseAccessSystem
        Dim TAaccess As New dsMiscelleanous
        Dim sdaGrnGridAccess As SqlDataAdapter
        Dim i As Integer
        Dim mintcount As Integer
        Dim mstrstockid As String
        Dim mstrStockPurchaseID As String
        Dim dblLandedRate As Double
        Dim objConnection As SqlConnection
        Dim lstrError As String
        Dim mstrQuery As String
        Dim lstrNumber As String
        Dim lstrfirstpart As String
        Dim lstrSecondpart As String
        Dim mstrLocationID As String
        Dim strProcSourceID As String
        Dim dtDocumentDate As Date

        Dim blnNewOPAstrain As Boolean
        Dim sdaProductType As SqlDataAdapter

        Dim cmdHub As New SqlCommand
        Dim mintcount1 As Integer
        sdaGrnGridAccess = New SqlDataAdapter
        objConnection = DBase.dbConnection()
        Dim trnUpdate As SqlTransaction
        ' BeginTransaction needs an open connection, so dbConnection must hand one back already
        ' open. This call and the LocationID read below sit outside the Try, so a failure in
        ' either reaches the caller as the original exception, not wrapped, and no rollback is
        ' attempted.
        trnUpdate = objConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim lstrstocpurchasetValue As String
        Dim ex As Exception = Nothing
        Dim mstrLotQuery As String
        ' The Document row's LocationID drives the PO, landed-cost and lot-number lookups. By
        ' contrast, the GRNDetails AccountID read into mstrLocationID is what new Stock rows store
        ' as AccountID. Only row 0 of the Document table is read, so that table must have at least
        ' one row.
        Dim strLocationID As String = DsInsert.Tables("Document").Rows(0)("LocationID")

        Try
            mstrQuery = ""
            dtDocumentDate = DsInsert.Tables("Document").Rows(0)("DocumentDate")

            Dim drHead As DataRow

            ' Only the first GRNDetails row is read, as the document header.
            drHead = DsInsert.Tables("GRNDetails").Rows(0)
            mstrLocationID = drHead("AccountID")
            ' Most header values (GateEntryNumber, ChallanNumber, InvoiceNumber, LRNumber,
            ' TransportID, GRNAmount, CenvatAmount, Remarks) are spliced in with no quotes added.
            ' Each must therefore already be SQL literal text, such as a quoted string, a number
            ' or the word Null.
            mstrQuery = " UPDATE GRNDATA SET GateEntryNumber = " & drHead("GateEntryNumber") & ","
            mstrQuery = mstrQuery & " GateEntryDate = "
            ' gConstMinimumDate marks an unset date, which is written as Null; any other date is
            ' sent as a quoted month-first string. The challan, invoice and LR dates below follow
            ' the same rule.
            If drHead("GateEntryDate") = gConstMinimumDate Then
                mstrQuery = mstrQuery & " Null, "
            Else
                mstrQuery = mstrQuery & " '" & CDate(drHead("GateEntryDate")).ToString("MM/dd/yyyy") & "' , "
            End If

            mstrQuery = mstrQuery & " ChallanNumber = " & drHead("ChallanNumber") & ","
            mstrQuery = mstrQuery & " ChallanDate = "
            If drHead("ChallanDate") = gConstMinimumDate Then
                mstrQuery = mstrQuery & " Null, "
            Else
                mstrQuery = mstrQuery & " '" & CDate(drHead("ChallanDate")).ToString("MM/dd/yyyy") & "' , "
            End If

            mstrQuery = mstrQuery & " InvoiceNumber = " & drHead("InvoiceNumber") & ","
            mstrQuery = mstrQuery & " InvoiceDate = "
            If drHead("InvoiceDate") = gConstMinimumDate Then
                mstrQuery = mstrQuery & " Null, "
            Else
                mstrQuery = mstrQuery & " '" & CDate(drHead("InvoiceDate")).ToString("MM/dd/yyyy") & "', "
            End If

            mstrQuery = mstrQuery & " LRNumber =  " & drHead("LRNumber") & ","
            mstrQuery = mstrQuery & " LRDate = "

            If drHead("LRDate") = gConstMinimumDate Then
                mstrQuery = mstrQuery & " Null, "
            Else
                mstrQuery = mstrQuery & " '" & CDate(drHead("LRDate")).ToString("MM/dd/yyyy") & "', "
            End If

            mstrQuery = mstrQuery & " TransportID = " & drHead("TransportID") & ","
            mstrQuery = mstrQuery & " GRNAmount = " & drHead("GRNAmount") & ","
            mstrQuery = mstrQuery & " CenvatAmount = " & drHead("CenvatAmount") & ","
            mstrQuery = mstrQuery & " Remarks = " & drHead("Remarks") & ""
            ' The header update is keyed only by the DocumentID argument, and later statements use
            ' the same value to scope Stock and GRNAnalysis rows.
            mstrQuery = mstrQuery & " Where DocumentID = '" & strDocumentID & "'"

            drHead = Nothing

            With cmdHub
                .Connection = objConnection
                .CommandType = CommandType.Text
                .CommandText = mstrQuery
                .Transaction = trnUpdate
                ' SqlClient requires a command on a connection with a pending local transaction to
                ' carry that transaction, so every statement through cmdHub sets Transaction to
                ' trnUpdate.
                .ExecuteNonQuery()
            End With

            ' Reversing the old PO quantities before the loop lets the per-line UpdateRcdQtyinPO
            ' calls re-apply them from the edited quantities rather than add on top of them.
            If strGRNTypeID <> constSTMIn And strGRNTypeID <> constCapGRN Then 'Reversing Pending Qty
                ReversePOQty(objConnection, trnUpdate, strLocationID, strDocumentID)

                'added to delete the asset details and reinsert while updating
                mstrQuery = " delete from GRNAnalysis where documentid = '" & strDocumentID & "'"

                With cmdHub
                    .Connection = objConnection
                    .CommandType = CommandType.Text
                    .CommandText = mstrQuery
                    .Transaction = trnUpdate
                    .ExecuteNonQuery()
                End With
            End If
            ' Each row is either an existing line with a non-empty stockID, updated in place, or a
            ' new one with an empty stockID, inserted with fresh IDs and a lot number. The Cenvat
            ' step after the branch runs for every row.
            For mintcount = 0 To DsInsert.Tables("GRNProduct").Rows.Count - 1

                If DsInsert.Tables("GRNProduct").Rows(mintcount)("stockID") <> "" Then
                    mstrQuery = ""
                    Dim drProduct As DataRow

                    drProduct = DsInsert.Tables("GRNProduct").Rows(mintcount)
                    ' ItemID and StdID are quoted here, while BatchNo and StoreID below are
                    ' spliced bare and must arrive as SQL literals. An empty StdID, BatchNo or
                    ' StoreID sets the column to Null.
                    mstrQuery = mstrQuery & " UPDATE Stock Set ProductID ='" & drProduct("ItemID") & "',"

                    If drProduct("StdID") = "" Then
                        mstrQuery = mstrQuery & " StandardID = Null,"
                    Else
                        mstrQuery = mstrQuery & " StandardID = '" & drProduct("StdID") & "',"
                    End If

                    If drProduct("BatchNo") = "" Then
                        mstrQuery = mstrQuery & " Batch = Null,"
                    Else
                        mstrQuery = mstrQuery & " Batch =" & drProduct("BatchNo") & ","
                    End If

                    If drProduct("StoreID") = "" Then
                        mstrQuery = mstrQuery & " StoreID = Null,"
                    Else
                        mstrQuery = mstrQuery & " StoreID = " & drProduct("StoreID") & ","
                    End If

                    ' The procurement source is written raw into StockPurchase.ProcurementSource
                    ' later in this branch.
                    strProcSourceID = drProduct("ProcSourceID")
                    ' dblLandedRate is reset for each line and stays 0 unless the cost step sets
                    ' it; the StockPurchase update below stores it as LandedRate.
                    dblLandedRate = 0
                    ' An empty or "0" PoID means the line has no purchase order. For constSTMIn
                    ' and constCapGRN, Cost is LandedRate times ReceivedQty, so 12.5 and 40 give
                    ' Cost = 500; for other types Cost is 0.
                    If drProduct("PoID") = "" Or drProduct("PoID") = "0" Then
                        If strGRNTypeID = constSTMIn Or strGRNTypeID = constCapGRN Then
                            dblLandedRate = drProduct("LandedRate")
                            mstrQuery = mstrQuery & "cost =" & Val(drProduct("LandedRate")) * Val(drProduct("ReceivedQty")) & ","
                        Else
                            mstrQuery = mstrQuery & " Cost =" & ((0)) & ","
                        End If

                    Else
                        ' With a PO, GetLandedCost receives cmdHub already bound to this
                        ' connection and transaction, together with the Document's date and
                        ' LocationID.
                        If strGRNTypeID <> "constPGRN" And strGRNTypeID <> constSTMIn And strGRNTypeID <> constCapGRN Then
                            mstrQuery = mstrQuery & "Cost =" & GetLandedCost(cmdHub, drProduct("PoID"), drProduct("ItemID"), strLocationID, drProduct("ReceivedQty"), Val(drProduct("ConvFactor")), drProduct("StdID"), Val(drProduct("ExgRate")), dblLandedRate, strProcSourceID, dtDocumentDate) & ","

                        Else
                            ' For constSTMIn or constCapGRN with a PO, no Cost clause is added, so
                            ' Cost keeps its stored value. Every Cost clause ends in a comma
                            ' because InQuantity follows.
                            If strGRNTypeID = "constPGRN" Then
                                mstrQuery = mstrQuery & " Cost =" & GetLandedCostforJobWork(drProduct("PoID"), drProduct("ItemID"), drProduct("StdID")) & ","
                            End If
                        End If

                    End If

                    ' An empty ReceivedQty gives InQuantity 0, while non-numeric text makes CDbl
                    ' throw, which rolls back the whole save.
                    mstrQuery = mstrQuery & " InQuantity = " & CDbl(IIf(drProduct("ReceivedQty") = "", 0, drProduct("ReceivedQty"))) & " "


                    ' stockID is spliced without quotes, so it must arrive quoted. The DocumentID
                    ' check keeps a stock row of another document from being changed.
                    mstrQuery = mstrQuery & " WHERE StockID = " & drProduct("stockID") & " And DocumentID = '" & strDocumentID & "'"
                    drProduct = Nothing
                    With cmdHub
                        .Connection = objConnection
                        .CommandType = CommandType.Text
                        .CommandText = mstrQuery
                        .Transaction = trnUpdate
                        .ExecuteNonQuery()

                    End With

                    Dim drStockPur As DataRow

                    drStockPur = DsInsert.Tables("GRNProduct").Rows(mintcount)

                    mstrQuery = ""
                    mstrQuery = mstrQuery & " UPDATE StockPurchase SET "
                    If drStockPur("PoID") <> Nothing Then
                        mstrQuery = mstrQuery & " PurchaseOrderID = '" & drStockPur("PoID") & "',"
                    End If
                    ' For a constSTMIn line with no PO, this is the row's LandedRate; in other
                    ' cases it is 0 unless GetLandedCost set it.
                    mstrQuery = mstrQuery & " LandedRate = " & dblLandedRate & ","
                    mstrQuery = mstrQuery & " ChallanQty = " & CDbl(IIf(drStockPur("ChallanQty") = "", 0, drStockPur("ChallanQty"))) & ","
                    mstrQuery = mstrQuery & " ReceivedQty = " & CDbl(IIf(drStockPur("ReceivedQty") = "", 0, drStockPur("ReceivedQty"))) & ","
                    ' Packages is not converted, so a non-empty value goes in as text and must be
                    ' numeric.
                    mstrQuery = mstrQuery & " Packages = " & IIf(drStockPur("Packages") = "", 0, drStockPur("Packages")) & ","

                    If drStockPur("StdID") = "" Then
                        mstrQuery = mstrQuery & " SupplierStandardID = Null,"
                    Else
                        mstrQuery = mstrQuery & " SupplierStandardID = '" & drStockPur("StdID") & "',"
                    End If

                    If drStockPur("Manufacturer") <> Nothing Then
                        mstrQuery = mstrQuery & " Manufacturer = " & drStockPur("Manufacturer") & ","
                    Else
                        mstrQuery = mstrQuery & " Manufacturer = Null,"
                    End If

                    ' A missing MfgDate or ExpBBU, or one equal to gConstMinimumDate, is stored as
                    ' Null. CDate throws on text that is not a date, which rolls back the save.
                    If drStockPur("MfgDate") <> Nothing Then
                        If CDate(drStockPur("MfgDate")) <> gConstMinimumDate Then
                            mstrQuery = mstrQuery & " ManufacturingDate = '" & CDate(drStockPur("MfgDate")).ToString("MM/dd/yyyy") & "',"
                        Else
                            mstrQuery = mstrQuery & " ManufacturingDate = null,"
                        End If
                    Else
                        mstrQuery = mstrQuery & " ManufacturingDate = Null,"
                    End If

                    If drStockPur("ExpBBU") <> Nothing Then
                        If CDate(drStockPur("ExpBBU")) <> gConstMinimumDate Then
                            mstrQuery = mstrQuery & " ExpiryDate = '" & CDate(drStockPur("ExpBBU")).ToString("MM/dd/yyyy") & "',"
                        Else
                            mstrQuery = mstrQuery & " ExpiryDate = null,"
                        End If
                    Else
                        mstrQuery = mstrQuery & " ExpiryDate = Null,"
                    End If

                    mstrQuery = mstrQuery & " ProcurementSource = " & strProcSourceID & ","
                    mstrQuery = mstrQuery & " Remark = " & drStockPur("Remarks") & ", "

                    If drStockPur("CurrencyID") <> "" Then
                        mstrQuery = mstrQuery & " CurrencyID = " & drStockPur("CurrencyID") & ", "
                    Else
                        mstrQuery = mstrQuery & " CurrencyID = Null, "
                    End If

                    ' Val reads only a leading number, so a blank or non-numeric ExgRate stores 0
                    ' rather than failing.
                    If Val(drStockPur("ExgRate")) > 0 Then
                        mstrQuery = mstrQuery & " ExchangeRate = " & Val(drStockPur("ExgRate")) & ","
                    Else
                        mstrQuery = mstrQuery & " ExchangeRate = " & Val(0) & ","
                    End If

                    ' Val makes both "1" and "1.0" count as 1; any other value, blank included,
                    ' stores 'PO'.
                    If Val(drStockPur("LCostFlag")) = 1 Then
                        mstrQuery = mstrQuery & " LCostFactor = 'GRN', "
                    Else
                        mstrQuery = mstrQuery & " LCostFactor = 'PO', "
                    End If

                    If drStockPur("POUOM") <> Nothing Then
                        mstrQuery = mstrQuery & " POUOM = " & drStockPur("POUOM") & ", "
                    Else
                        mstrQuery = mstrQuery & " POUOM = Null, "
                    End If
                    If drStockPur("StoreUOM") <> Nothing Then
                        mstrQuery = mstrQuery & " StoreUOM = " & drStockPur("StoreUOM") & ", "
                    Else
                        mstrQuery = mstrQuery & " StoreUOM = Null, "
                    End If

                    ' ConvFactor is the only clause with no trailing comma, because the
                    ' ReturnTypeID clause opens with its own comma. This pair must stay last and
                    ' in this order.
                    If Val(drStockPur("ConvFactor")) > 0 Then
                        mstrQuery = mstrQuery & " ConvFactor = " & Val(drStockPur("ConvFactor")) & " "
                    Else
                        mstrQuery = mstrQuery & " ConvFactor = Null"
                    End If

                    If Not (Trim(drStockPur("ReturnTypeID")) = "") Then
                        mstrQuery = mstrQuery & ", ReturnTypeID = '" & drStockPur("ReturnTypeID") & "' "
                    Else
                        mstrQuery = mstrQuery & ", ReturnTypeID = Null "
                    End If

                    ' Unlike the Stock update, this one is keyed by StockID alone, so every
                    ' StockPurchase row of that stock line takes these values.
                    mstrQuery = mstrQuery & " WHERE StockID = " & drStockPur("stockID") & ""


                    drStockPur = Nothing

                    With cmdHub
                        .Connection = objConnection
                        .CommandType = CommandType.Text
                        .CommandText = mstrQuery
                        .Transaction = trnUpdate
                        .ExecuteNonQuery()

                    End With

                    ' PO quantity is re-applied only for lines with a PoID and only for the types
                    ' whose quantities were reversed before the loop, which keeps reversal and
                    ' re-application paired.
                    If strGRNTypeID <> constSTMIn And strGRNTypeID <> constCapGRN Then 'Updating Pending Qty
                        If DsInsert.Tables("GRNProduct").Rows(mintcount)("PoID") <> "" Then
                            mstrQuery = ""
                            Dim drpoMain As DataRow
                            drpoMain = DsInsert.Tables("GRNProduct").Rows(mintcount)

                            mstrQuery = mstrQuery & UpdateRcdQtyinPO(cmdHub, strLocationID, drpoMain("PoID"), drpoMain("ItemID"), drpoMain("ReceivedQty"), Val(drpoMain("ConvFactor")), drpoMain("StdID"))

                            drpoMain = Nothing
                        End If
                    End If


                Else
                    ' A new line gets a fresh StockID from TAaccess.GetNewID on the same
                    ' connection and transaction, so the StockPurchase insert below can reference
                    ' it.
                    If DsInsert.Tables("GRNProduct").Rows(mintcount)("stockID") = "" Then
                        mstrstockid = TAaccess.GetNewID(objConnection, trnUpdate)
                        mstrQuery = ""
                        Dim drStock As DataRow

                        drStock = DsInsert.Tables("GRNProduct").Rows(mintcount)

                        ' Eleven columns are listed, and the values appended below must keep this
                        ' order, ending with Source 'P', Cost and Status 'NEW'.
                        mstrQuery = mstrQuery & " INSERT INTO Stock (StockID,DocumentID,ProductID,StoreID,AccountID,StandardID,Batch,InQuantity,Source,Cost,Status)"
                        mstrQuery = mstrQuery & " VALUES('" & mstrstockid & "','" & strDocumentID & "',"
                        mstrQuery = mstrQuery & "'" & drStock("ItemID") & "',"

                        If drStock("StoreID") = "" Then
                            mstrQuery = mstrQuery & " Null,"
                        Else
                            mstrQuery = mstrQuery & " " & drStock("StoreID") & ","
                        End If

                        ' AccountID takes mstrLocationID, which is the header's AccountID, not the
                        ' Document's LocationID.
                        mstrQuery = mstrQuery & "'" & mstrLocationID & "',"

                        If drStock("StdID") = "" Then
                            mstrQuery = mstrQuery & " Null,"
                        Else
                            mstrQuery = mstrQuery & "'" & drStock("StdID") & "',"
                        End If

                        If drStock("BatchNo") = "" Then
                            mstrQuery = mstrQuery & " Null, "
                        Else
                            mstrQuery = mstrQuery & " " & drStock("BatchNo") & ", "
                        End If
                        mstrQuery = mstrQuery & "" & CDbl(IIf(drStock("ReceivedQty") = "", 0, drStock("ReceivedQty"))) & ","
                        mstrQuery = mstrQuery & " 'P'  ,"




                        ' Cost is 0 when there is no PoID. With one, it comes from GetLandedCost,
                        ' or for constSTMIn and constCapGRN from LandedRate times ReceivedQty, so
                        ' 8 and 25 give 200.
                        If drStock("PoID") = "" Then
                            mstrQuery = mstrQuery & " 0,"
                        Else

                            If strGRNTypeID <> constSTMIn And strGRNTypeID <> constCapGRN Then
                                mstrQuery = mstrQuery & "" & GetLandedCost(cmdHub, drStock("PoID"), drStock("ItemID"), strLocationID, drStock("ReceivedQty"), Val(drStock("ConvFactor")), drStock("StdID"), Val(drStock("ExgRate")), dblLandedRate, strProcSourceID, dtDocumentDate) & ","
                            Else
                                If strGRNTypeID = constSTMIn Or strGRNTypeID = constCapGRN Then
                                    mstrQuery = mstrQuery & "" & Val(drStock("LandedRate")) * Val(drStock("ReceivedQty")) & ","
                                Else
                                    If strGRNTypeID = "constPGRN" Then
                                    End If
                                End If

                            End If

                        End If



                        mstrQuery = mstrQuery & " 'NEW')"

                        drStock = Nothing
                        With cmdHub
                            .Connection = objConnection
                            .CommandType = CommandType.Text
                            .CommandText = mstrQuery
                            .Transaction = trnUpdate
                            .ExecuteNonQuery()
                        End With

                        ' The product type fields are cleared first, so values from the previous
                        ' line cannot reach GetLotNumber if this lookup leaves them unset.
                        mstrProductTypeID = Nothing
                        mstrProductTypeCode = Nothing
                        GetProductTypeAndID(DsInsert.Tables("GRNProduct").Rows(mintcount)("ItemID"), objConnection, trnUpdate)

                        ' Lot numbering is keyed by company, the Document's LocationID, product
                        ' type and year, the same keys the LotNumbers update below uses, and it
                        ' runs inside the transaction.
                        GetLotNumber(DsInsert.Tables("Document").Rows(0)("CompanyID"), strLocationID, mstrProductTypeCode, mstrProductTypeID, DsInsert.Tables("Document").Rows(0)("YearID"), DsInsert.Tables("Document").Rows(0)("LoginDate"), trnUpdate, objConnection)

                        Dim drStockPur1 As DataRow

                        drStockPur1 = DsInsert.Tables("GRNProduct").Rows(mintcount)
                        ' A second new ID becomes the StockPurchaseID, and the row links to the
                        ' new stock line through mstrstockid.
                        lstrstocpurchasetValue = TAaccess.GetNewID(objConnection, trnUpdate)

                        mstrQuery = ""
                        ' The 21 columns here are matched position by position by the values
                        ' appended below, so adding a column means adding its value at the same
                        ' place.
                        mstrQuery = mstrQuery & " INSERT INTO StockPurchase (StockPurchaseID,StockID,PurchaseOrderID,ChallanQty,ReceivedQty,"
                        mstrQuery = mstrQuery & " Packages,SupplierStandardID,Status,ManufacturerID, ManufacturingDate,ExpiryDate,ProcurementSource,Remark,LotNo,CurrencyID,ExchangeRate,LCostFactor,POUOM,StoreUOM,ConvFactor,ReturnTypeID) "
                        mstrQuery = mstrQuery & " VALUES('" & lstrstocpurchasetValue & "','" & mstrstockid & "',"


                        If drStockPur1("PoID") = "" Or drStockPur1("PoID") = "0" Then
                            mstrQuery = mstrQuery & " Null ,"
                        Else
                            mstrQuery = mstrQuery & " '" & drStockPur1("PoID") & "',"
                        End If

                        mstrQuery = mstrQuery & "" & CDbl(IIf(drStockPur1("ChallanQty") = "", 0, drStockPur1("ChallanQty"))) & ","
                        mstrQuery = mstrQuery & "" & CDbl(IIf(drStockPur1("ReceivedQty") = "", 0, drStockPur1("ReceivedQty"))) & ","
                        mstrQuery = mstrQuery & "" & IIf(drStockPur1("Packages") = "", 0, drStockPur1("Packages")) & ","

                        If drStockPur1("StdID") = "" Then
                            mstrQuery = mstrQuery & " Null ,"
                        Else
                            mstrQuery = mstrQuery & " '" & drStockPur1("StdID") & "',"
                        End If

                        ' Every newly inserted purchase line starts in status 'Quarantine'.
                        mstrQuery = mstrQuery & " 'Quarantine' ,"

                        If drStockPur1("ManufacturerID") <> Nothing Then
                            mstrQuery = mstrQuery & "" & drStockPur1("ManufacturerID") & ","
                        Else
                            mstrQuery = mstrQuery & " Null,"
                        End If

                        If drStockPur1("MfgDate") <> Nothing Then
                            If CDate(drStockPur1("MfgDate")) <> gConstMinimumDate Then
                                mstrQuery = mstrQuery & "'" & CDate(drStockPur1("MfgDate")).ToString("MM/dd/yyyy") & "',"
                            Else
                                mstrQuery = mstrQuery & " Null,"
                            End If
                        Else
                            mstrQuery = mstrQuery & " Null,"
                        End If

                        If drStockPur1("ExpBBU") <> Nothing Then
                            If CDate(drStockPur1("ExpBBU")) <> gConstMinimumDate Then
                                mstrQuery = mstrQuery & "'" & CDate(drStockPur1("ExpBBU")).ToString("MM/dd/yyyy") & "',"
                            Else
                                mstrQuery = mstrQuery & " Null,"
                            End If
                        Else
                            mstrQuery = mstrQuery & " Null,"
                        End If

                        mstrQuery = mstrQuery & "" & strProcSourceID & ","
                        mstrQuery = mstrQuery & " " & drStockPur1("Remarks") & " ,"
                        ' When the new lot number is "FG", LotNo takes the row's BatchNo as a bare
                        ' literal; otherwise the trimmed lot number is quoted.
                        mstrQuery = mstrQuery & " " & IIf(Trim(mstrNewLotNumber) = "FG", drStockPur1("BatchNo"), "'" & Trim(mstrNewLotNumber) & "'") & ", "

                        If drStockPur1("CurrencyID") <> "" Then
                            mstrQuery = mstrQuery & "" & drStockPur1("CurrencyID") & ", "
                        Else
                            mstrQuery = mstrQuery & " Null, "
                        End If

                        If Val(drStockPur1("ExgRate")) > 0 Then
                            mstrQuery = mstrQuery & "" & Val(drStockPur1("ExgRate")) & ","
                        Else
                            mstrQuery = mstrQuery & " 0,"
                        End If

                        If Val(drStockPur1("LCostFlag")) = 1 Then
                            mstrQuery = mstrQuery & " 'GRN', "
                        Else
                            mstrQuery = mstrQuery & " 'PO', "
                        End If

                        If drStockPur1("POUOM") <> Nothing Then
                            mstrQuery = mstrQuery & "" & drStockPur1("POUOM") & ", "
                        Else
                            mstrQuery = mstrQuery & "Null, "
                        End If
                        If drStockPur1("StoreUOM") <> Nothing Then
                            mstrQuery = mstrQuery & "" & drStockPur1("StoreUOM") & ", "
                        Else
                            mstrQuery = mstrQuery & "Null, "
                        End If

                        If Val(drStockPur1("ConvFactor")) > 0 Then
                            mstrQuery = mstrQuery & "" & Val(drStockPur1("ConvFactor")) & ", "
                        Else
                            mstrQuery = mstrQuery & "Null,"
                        End If

                        If Not (Trim(drStockPur1("ReturnTypeID")) = "") Then
                            mstrQuery = mstrQuery & " '" & drStockPur1("ReturnTypeID") & "' "
                        Else
                            mstrQuery = mstrQuery & "Null"
                        End If
                        mstrQuery = mstrQuery & ")"

                        drStockPur1 = Nothing

                        With cmdHub
                            .Connection = objConnection
                            .CommandType = CommandType.Text
                            .CommandText = mstrQuery
                            .Transaction = trnUpdate
                            .ExecuteNonQuery()
                        End With


                        Dim dr As DataRow

                        dr = DsInsert.Tables("Document").Rows(0)
                        'Updating LotNumbers Table.


                        mstrLotQuery = ""
                        ' The lot counter is written back after the inserts and inside the same
                        ' transaction, so it advances only if the whole save commits.
                        mstrLotQuery = mstrLotQuery & "Update LotNumbers set SerialNumber = " & mdblCurrentLotNo & ", "
                        ' The Document's LoginDate is recorded here, not its DocumentDate.
                        mstrLotQuery = mstrLotQuery & "DocumentDate = '" & CDate(dr("LoginDate")).ToString("MM/dd/yyyy") & "'"
                        mstrLotQuery = mstrLotQuery & " WHERE CompanyID = '" & dr("CompanyID") & "'"
                        mstrLotQuery = mstrLotQuery & " AND LocationID = '" & strLocationID & "'"
                        mstrLotQuery = mstrLotQuery & " AND ProductTypeID = '" & mstrProductTypeID & "'"
                        mstrLotQuery = mstrLotQuery & " AND YearID = '" & dr("YearID") & "'"

                        dr = Nothing

                        With cmdHub
                            .Connection = objConnection
                            .CommandType = CommandType.Text
                            .CommandText = mstrLotQuery
                            .Transaction = trnUpdate
                            .ExecuteNonQuery()
                        End With

                        If strGRNTypeID <> constSTMIn And strGRNTypeID <> constCapGRN Then 'Updating Pending Qty
                            If DsInsert.Tables("GRNProduct").Rows(mintcount)("PoID") <> "" Then
                                mstrQuery = ""
                                Dim drpo As DataRow
                                drpo = DsInsert.Tables("GRNProduct").Rows(mintcount)

                                mstrQuery = mstrQuery & UpdateRcdQtyinPO(cmdHub, strLocationID, drpo("PoID"), drpo("ItemID"), drpo("ReceivedQty"), Val(drpo("ConvFactor")), drpo("StdID"))

                                drpo = Nothing
                            End If
                        End If
                        If strGRNTypeID = "constPGRN" Then
                        End If
                    End If
                End If
                ' Analysis rows are added only when the DataSet carries a Cenvat table and the
                ' row's stockID is non-empty. Lines inserted above still have an empty stockID in
                ' the DataSet, because the new ID is not written back, so they get no analysis
                ' rows.
                If DsInsert.Tables.Contains("Cenvat") Then
                    If DsInsert.Tables("GRNProduct").Rows(mintcount)("stockID") <> "" Then
                        Dim dr As DataRow
                        dr = DsInsert.Tables("GRNProduct").Rows(mintcount)
                        mstrQuery = "Select StockPurchaseID From StockPurchase Where StockID=" & dr("stockID").ToString & ""
                        With cmdHub
                            .Connection = objConnection
                            .CommandType = CommandType.Text
                            .CommandText = mstrQuery
                            .Transaction = trnUpdate
                            ' ExecuteScalar returns Nothing when no StockPurchase row matches, and
                            ' calling ToString on it then throws, rolling back the whole save.
                            mstrStockPurchaseID = .ExecuteScalar.ToString
                        End With
                        ' The shared DefaultView filter is reset for each line. It matches
                        ' PurchaseOrderID, ProductID and batch, plus StandardID when the line has
                        ' one. BatchNo enters the filter unquoted, so it must already be a quoted
                        ' literal, as in the SQL above.
                        If dr("StdID") = "" Then

                            DsInsert.Tables("Cenvat").DefaultView.RowFilter = "Purchaseorderid='" & dr("POID") & _
                            "' and ProductID ='" & dr("ItemID").ToString & "' and batchno=" & dr("BatchNo").ToString & ""

                        Else
                            DsInsert.Tables("Cenvat").DefaultView.RowFilter = "Purchaseorderid='" & dr("POID") & _
                            "' and ProductID ='" & dr("ItemID").ToString & "' and StandardID='" & dr("StdID").ToString & "' and batchno=" & dr("BatchNo").ToString & ""
                        End If
                        If DsInsert.Tables("Cenvat").DefaultView.Count > 0 Then
                            For mintcount1 = 0 To DsInsert.Tables("Cenvat").DefaultView.Count - 1
                                Dim drview As DataRowView
                                drview = DsInsert.Tables("Cenvat").DefaultView(mintcount1)
                                ' One GRNAnalysis row is written per matching Cenvat row, each
                                ' with a server-made newid() and this line's StockPurchaseID, so
                                ' two matching Cenvat rows give two analysis rows.
                                mstrQuery = " Insert into GRNAnalysis (GrnAnalysisID, DocumentID, StockPurchaseID, AccountID, value)"
                                mstrQuery = mstrQuery & " Values( newid(), '" & strDocumentID & "','" & mstrStockPurchaseID & "','" & drview("AccountID").ToString & "','" & drview("Value").ToString & "')"
                                drview = Nothing
                                With cmdHub
                                    .Connection = objConnection
                                    .CommandType = CommandType.Text
                                    .CommandText = mstrQuery
                                    .Transaction = trnUpdate
                                    .ExecuteNonQuery()
                                End With
                            Next
                        End If
                        dr = Nothing
                    End If
                End If
            Next
            ' The commit comes only after every line has succeeded. The return value is the
            ' header's ChallanNumber exactly as held in GRNDetails, including any quotes it
            ' carries.
            trnUpdate.Commit()
            lstrError = DsInsert.Tables("GRNDetails").Rows(0)("ChallanNumber")
            trnUpdate = Nothing
        Catch Ex1 As Exception
            ' Any failure inside the Try undoes every statement above, the header included.
            ' lstrError is cleared but never returned, since the exception is rethrown below.
            lstrError = ""
            trnUpdate.Rollback()
            trnUpdate = Nothing
            ex = Ex1
        End Try
        ' The connection is closed on both paths, after the transaction has ended.
        If objConnection.State = ConnectionState.Open Then
            objConnection.Close()
        End If
        objConnection = Nothing
        DBase = Nothing
        If Not (ex Is Nothing) Then
            ' Only the message, class name and failing method name reach the caller, not the
            ' original exception.
            Throw New ApplicationException(ex.Message + vbNewLine + TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
        Return lstrError
    End Function

End Class
