Imports System.Data.SqlClient
Partial Public Class dsGRN

#Region " Private Member Var for this class "
#End Region

#Region "Function  for GRN  "


    ''' <summary>
    ''' Writes the stock records for every GRNProduct row using a connection, command and
    ''' transaction supplied by the caller. Per row, it writes a Stock row and a StockPurchase row,
    ''' may update the PO received quantity, adds GRNAnalysis rows from a Cenvat table and approves
    ''' items whose product needs no AR. Afterwards it records ProcessDC rows from dsProcDS and
    ''' optionally posts FA details. It never commits or rolls back; a failure is rethrown as an
    ''' ApplicationException so the caller, which owns the transaction, can undo the work.
    ''' </summary>
    Private Sub InsertStockAndStockPurchase(ByVal DsInsert As DataSet, ByVal ObjConn As SqlClient.SqlConnection, ByVal SqlCommand As SqlClient.SqlCommand, ByVal SqlTrans As SqlClient.SqlTransaction, _
    ByVal strDocumentID As String, ByVal strLocationID As String, ByVal strGRNTypeID As String, ByVal dtDocDate As Date, ByVal strGrnNumber As String, ByVal strAccountID As String)
        Dim objExp As Exception = Nothing
        Dim strPOID As String
        Dim strQry As String
        Dim StrMaterialStockID As String
        Dim strStockPurchase As String
        Dim strProcSourceID As String
        Dim dblLandedRate As Double

        Dim strSelect As String
        Dim intCount As Integer
        Try

            ' Each product row is handled completely, from Stock through approval, before the next
            ' row starts.
            For i As Integer = 0 To DsInsert.Tables("GRNProduct").Rows.Count - 1

                'Generating New  StockID/ Query for Stock Table
                StrMaterialStockID = objMisc.GetNewID(ObjConn, SqlTrans)
                With DsInsert.Tables("GRNProduct").Rows(i)
                    'Inserting Record in the Stock for GRN ,Addtional GRn   and True Up 

                    strPOID = .Item("PoID")
                    strQry = ""
                    strQry = strQry & " INSERT INTO Stock (StockID,DocumentID,ProductID,StoreID,AccountID,"
                    strQry = strQry & "StandardID,Batch,InQuantity,OutQuantity,Source"

                    ' The Cost column is added when there is no PO (PoID empty or "0"), or when
                    ' the GRN type is one of the five listed; for any other type with a PO it is
                    ' left out. The value section below follows the same cases, which keeps the
                    ' column list and value list aligned, so both must be changed together.
                    Select Case strPOID
                        Case "", "0"
                            'Adding cost column name for Additional GRN, Openning Stock
                            strQry = strQry & " ,Cost"
                        Case Else
                            Select Case strGRNTypeID
                                Case constSuppGRN
                                    'PO GRN
                                    strQry = strQry & " ,Cost"
                                Case constSTMIn, constSTMIn_WCR, constCapGRN
                                    'Adding cost column name for True Up In ,Addtional GRN, Openning Stock
                                    strQry = strQry & " ,Cost"
                                Case constPGRN
                                    'Other GRN
                                    strQry = strQry & " ,Cost"
                                Case Else
                                    'Do Nothing
                            End Select
                    End Select

                    strQry = strQry & " ,Status)"
                    strQry = strQry & " VALUES('" & StrMaterialStockID & "','" & strDocumentID & "',"
                    strQry = strQry & "'" & .Item("ItemID") & "',"
                    'Removing Blank Store ID

                    If .Item("StoreID") = "" Then
                        strQry = strQry & " Null,"
                    Else
                        strQry = strQry & "" & .Item("StoreID") & ","
                    End If


                    strQry = strQry & "'" & strAccountID & "',"
                    ' An empty StdID or BatchNo becomes NULL. StdID is written quoted, while
                    ' StoreID and BatchNo are appended unquoted and must already be SQL literals.
                    If .Item("StdID") = "" Then
                        strQry = strQry & " Null,"
                    Else
                        strQry = strQry & "'" & .Item("StdID") & "',"
                    End If
                    If .Item("BatchNo") = "" Then
                        strQry = strQry & " Null, "
                    Else
                        strQry = strQry & "" & .Item("BatchNo") & ", "
                    End If
                    strQry = strQry & "" & .Item("ReceivedQty") & ","
                    ' OutQuantity 0 and Source 'P' are the same for every row.
                    strQry = strQry & " 0,"
                    'Modify strQry for stock table for inserting column value for source
                    'Source is Proc
                    strQry = strQry & " 'P'  ,"
                    strProcSourceID = .Item("ProcSourceID")
                    ' Reset for each row so a rate from the previous product cannot carry over.
                    ' Whatever it holds after the cost logic is written to
                    ' StockPurchase.LandedRate.
                    dblLandedRate = 0
                    Select Case strPOID
                        Case "", "0"
                            ' Without a PO, constSTMIn, constSTMIn_WCR and constCapGRN store
                            ' landed rate times quantity as cost and keep that landed rate: a rate
                            ' of 8 and a quantity of 25 give 200. Every other type stores cost 0
                            ' and a landed rate of 0.
                            Select Case strGRNTypeID
                                Case constSTMIn, constSTMIn_WCR, constCapGRN
                                    'In case Additional GRN or Openning Stock then we are insert value which is given by user in cost column in Stock table
                                    dblLandedRate = Val(.Item("LandedRate")) '(We have changed to get the value from landed rate column insted of cost.
                                    strQry = strQry & "" & dblLandedRate * Val(.Item("ReceivedQty")) & ","
                                Case Else
                                    'Insert 0 for the cost column in Stock table
                                    strQry = strQry & " 0,"
                            End Select
                        Case Else
                            Select Case strGRNTypeID
                                ' With a PO, constSuppGRN takes its cost from GetLandedCost. That
                                ' call is given the PO, item, location, quantity, conversion
                                ' factor, standard, exchange rate, procurement source and document
                                ' date.
                                Case constSuppGRN
                                    'Call dunction to get the value of cost and inserted in Stock
                                    strQry = strQry & "" & GetLandedCost(SqlCommand, strPOID, .Item("ItemID"), strLocationID, .Item("ReceivedQty"), _
                                    Val(.Item("ConvFactor")), .Item("StdID"), Val(.Item("ExgRate")), dblLandedRate, strProcSourceID, dtDocDate) & ","
                                Case constSTMIn, constSTMIn_WCR, constCapGRN
                                    'In case of Addtional GRN and openning stock
                                    dblLandedRate = CDbl((.Item("LandedRate")))

                                    '.Item("Cost") is giving wrong calculation in stock table.so using landedrate,
                                    strQry = strQry & "" & Val(.Item("LandedRate")) * Val(.Item("ReceivedQty")) & ","
                                Case constPGRN
                                    dblLandedRate = CDbl((.Item("LandedRate"))) 'Be on the safe side
                                    strQry = strQry & "" & Val(.Item("LandedRate")) * Val(.Item("ReceivedQty")) & ","
                                Case Else
                                    'Do Nothing
                            End Select
                    End Select
                    strQry = strQry & " 'NEW')"
                    'Execute Query for Stock Table
                    With SqlCommand
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = SqlTrans
                        .ExecuteNonQuery()
                    End With


                    'GetProductTypeAndID from product table
                    mstrProductTypeID = Nothing
                    mstrProductTypeCode = Nothing
                    GetProductTypeAndID(.Item("ItemID"), ObjConn, SqlTrans)

                    'Get Lotnumber
                    'Passing LotTypeCode, Company ID
                    'Product Type ID and YearID
                    With DsInsert.Tables("Document").Rows(0)
                        GetLotNumber(.Item("CompanyID"), strLocationID, mstrProductTypeCode, mstrProductTypeID, .Item("YearID"), CDate(.Item("LoginDate")), SqlTrans, ObjConn)
                    End With

                    'Generating query for the stock purchase  table
                    strStockPurchase = objMisc.GetNewID(ObjConn, SqlTrans)
                    strQry = ""
                    strQry = strQry & " INSERT INTO StockPurchase (StockPurchaseID,StockID,PurchaseOrderID,ChallanQty,"
                    strQry = strQry & " ReceivedQty, "
                    strQry = strQry & " Packages,SupplierStandardID,Status,ManufacturerID, ManufacturingDate,"
                    strQry = strQry & " ExpiryDate,ProcurementSource,Remark,LotNo,CurrencyID,"
                    strQry = strQry & " ExchangeRate, LCostFactor, POUOM,"
                    strQry = strQry & " StoreUOM,ConvFactor,ReturnTypeID,Manufacturer,LandedRate,"
                    strQry = strQry & " SecUnitID, secReceivedQty, Potency, Seq"
                    strQry = strQry & " ) "
                    strQry = strQry & " VALUES('" & strStockPurchase & "','" & StrMaterialStockID & "',"
                    'Modify Code for inserting null in Stock purchase Over PoID
                    Select Case strPOID
                        Case "", "0"
                            strQry = strQry & " Null ,"
                        Case Else
                            strQry = strQry & " '" & strPOID & "',"
                    End Select

                    ' ChallanQty, ReceivedQty and Packages are appended unquoted and must be
                    ' numeric literals.
                    strQry = strQry & "" & .Item("ChallanQty") & ","
                    strQry = strQry & "" & .Item("ReceivedQty") & ","
                    strQry = strQry & "" & .Item("Packages") & ","
                    'Null in case Openning Stock and True Up IN
                    If .Item("StdID") = "" Then
                        strQry = strQry & " Null ,"
                    Else
                        strQry = strQry & " '" & .Item("StdID") & "',"
                    End If
                    ' Every row starts in Quarantine here; items whose product needs no AR are
                    ' passed to ApproveItems at the end of the loop body.
                    strQry = strQry & " 'Quarantine' ,"
                    If .Item("ManufacturerID") <> Nothing Then
                        strQry = strQry & "" & .Item("ManufacturerID") & ","
                    Else
                        strQry = strQry & " Null,"
                    End If
                    ' A date is stored only when it is present and differs from gConstMinimumDate;
                    ' a missing value or the sentinel both give NULL.
                    If .Item("MfgDate") <> Nothing Then
                        If CDate(.Item("MfgDate")) <> gConstMinimumDate Then
                            strQry = strQry & "'" & CDate(.Item("MfgDate")).ToString("MM/dd/yyyy") & "',"
                        Else
                            strQry = strQry & " Null,"
                        End If
                    Else
                        strQry = strQry & " Null,"
                    End If
                    If .Item("ExpBBU") <> Nothing Then
                        If CDate(.Item("ExpBBU")) <> gConstMinimumDate Then
                            strQry = strQry & "'" & CDate(.Item("ExpBBU")).ToString("MM/dd/yyyy") & "',"
                        Else
                            strQry = strQry & " Null,"
                        End If
                    Else
                        strQry = strQry & " Null,"
                    End If
                    'CReating Query for the Procurement Source
                    strQry = strQry & "" & strProcSourceID & ","
                    'Create query for the Remrk column of the StockPurchase table
                    strQry = strQry & " " & .Item("Remarks") & ","
                    ' If the trimmed lot number is the text FG, BatchNo is used as the lot as it
                    ' stands; otherwise the lot number is quoted. CurrencyID, when not empty, is
                    ' appended unquoted.
                    strQry = strQry & "" & IIf(Trim(mstrNewLotNumber) = "FG", .Item("BatchNo"), "'" & Trim(mstrNewLotNumber) & "'") & " ,"

                    If .Item("CurrencyID") <> "" Then
                        strQry = strQry & "" & .Item("CurrencyID") & ", "
                    Else
                        strQry = strQry & " Null, "
                    End If
                    ' The exchange rate is stored only when positive, else 0. LCostFlag 1 gives
                    ' GRN and any other value gives PO. The unit fields fall back to NULL, as does
                    ' a non-positive conversion factor.
                    If Val(.Item("ExgRate")) > 0 Then
                        strQry = strQry & "" & Val(.Item("ExgRate")) & ","
                    Else
                        strQry = strQry & " 0,"
                    End If
                    If Val(.Item("LCostFlag")) = 1 Then
                        strQry = strQry & " 'GRN', "
                    Else
                        strQry = strQry & " 'PO', "
                    End If
                    If .Item("POUOM") <> Nothing Then
                        strQry = strQry & "" & .Item("POUOM") & ", "
                    Else
                        strQry = strQry & "Null, "
                    End If
                    If .Item("StoreUOM") <> Nothing Then
                        strQry = strQry & "" & .Item("StoreUOM") & ", "
                    Else
                        strQry = strQry & "Null, "
                    End If
                    If Val(.Item("ConvFactor")) > 0 Then
                        strQry = strQry & "" & Val(.Item("ConvFactor")) & ", "
                    Else
                        strQry = strQry & "Null,"
                    End If
                    If Trim(.Item("ReturnTypeID")) <> "" Then
                        strQry = strQry & " '" & .Item("ReturnTypeID") & "',"
                    Else
                        strQry = strQry & "Null,"
                    End If
                    If Trim(.Item("Manufacturer")) <> "" Then
                        strQry = strQry & " " & .Item("Manufacturer") & ""
                    Else
                        strQry = strQry & "Null"
                    End If
                    ' LandedRate is written as a quoted string of dblLandedRate, so a row that
                    ' fell into a Do Nothing branch stores 0.
                    strQry = strQry & ",'" & CStr(dblLandedRate) & "'"
                    'Added for SecUomID
                    strQry = strQry & "," & .Item("SecUomID") & ""
                    'Addef for  secReceived Qunatity
                    strQry = strQry & "," & .Item("secReceivedQty") & ""
                    'Added for Valuation
                    strQry = strQry & "," & .Item("Potency") & ""
                    'Added for Seq/DisplayOrder column
                    strQry = strQry & "," & i + 1 & ""

                    strQry = strQry & ")"

                    'Executing the Query for StockPurchase table
                    With SqlCommand
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = SqlTrans
                        .ExecuteNonQuery()
                    End With

                    Dim intCntr As Integer
                    ' The PO received-quantity update through UpdateRcdQtyinPO runs only for GRN
                    ' types other than constSTMIn, constSTMIn_WCR and constCapGRN, and only for
                    ' rows that name a PO.
                    If strGRNTypeID <> constSTMIn And strGRNTypeID <> constSTMIn_WCR And strGRNTypeID <> constCapGRN Then

                        If strPOID <> "" And strPOID <> "0" Then
                            strQry = ""
                            strQry = UpdateRcdQtyinPO(SqlCommand, strLocationID, strPOID, .Item("ItemID"), .Item("ReceivedQty"), _
                                          Val(.Item("ConvFactor")), .Item("StdID"))
                        End If
                    End If

                    ' Cenvat rows are optional. The DefaultView filter picks those for this PO,
                    ' product and batch, plus the standard when StdID is set. batchno is compared
                    ' unquoted in the filter, so BatchNo must already be a filter literal. Each
                    ' match becomes one GRNAnalysis row tied to this StockPurchaseID, keyed by
                    ' newid() on the server.
                    If DsInsert.Tables.Contains("Cenvat") = True Then
                        'Checking user selected material item is Packaging or Product and then filter value for Cenvat accordingly, 
                        'To prevent additional hit on database.
                        If .Item("StdID") = "" Then
                            strSelect = " Purchaseorderid='" & strPOID & "' and ProductID ='" & .Item("ItemID").ToString & "' and batchno='" & .Item("BatchNo").ToString & "'"
                            DsInsert.Tables("Cenvat").DefaultView.RowFilter = "Purchaseorderid='" & strPOID & "' and ProductID ='" & .Item("ItemID").ToString & "' and batchno=" & .Item("BatchNo").ToString & ""
                        Else
                            DsInsert.Tables("Cenvat").DefaultView.RowFilter = "Purchaseorderid='" & strPOID & "' and ProductID ='" & .Item("ItemID").ToString & "' and StandardID='" & .Item("StdID").ToString & "' and batchno=" & .Item("BatchNo").ToString & ""
                        End If
                        If DsInsert.Tables("Cenvat").DefaultView.Count > 0 Then
                            For intCntr = 0 To DsInsert.Tables("Cenvat").DefaultView.Count - 1
                                With DsInsert.Tables("Cenvat").DefaultView.Item(intCntr)

                                    strQry = " Insert into GRNAnalysis (GrnAnalysisID, DocumentID, StockPurchaseID, AccountID, value)"
                                    strQry = strQry & " Values( newid(), '" & strDocumentID & "','" & strStockPurchase & "','" & .Item("AccountID").ToString & "','" & .Item("Value").ToString & "')"

                                End With

                                With SqlCommand
                                    .Connection = ObjConn
                                    .CommandType = CommandType.Text
                                    .CommandText = strQry
                                    .Transaction = SqlTrans
                                    .ExecuteNonQuery()
                                End With
                            Next
                        End If
                    End If

                    ' When the product's isArRequired value is false, the item is approved at once
                    ' through ApproveItems; otherwise it stays in Quarantine.
                    strQry = "select isArRequired from ProductMaterial where ProductID  ='" & .Item("ItemID") & "'"
                    With SqlCommand
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = SqlTrans
                    End With
                    If Not SqlCommand.ExecuteScalar Then
                        ApproveItems(ObjConn, SqlTrans, SqlCommand, strDocumentID, dtDocDate, .Item("ItemID"))
                    End If
                End With
            Next


            'Proc PO details
            If DsInsert.Tables.Contains("dsProcDS") Then

                For j As Integer = 0 To DsInsert.Tables("dsProcDS").Rows.Count - 1

                    'Check Is ERP DC available
                    'if not insert It
                    With DsInsert.Tables("dsProcDS").Rows(j)
                        ValidateProcDC(SqlCommand, ObjConn, SqlTrans, strLocationID, .Item("SupplierID").ToString, .Item("ProductArID").ToString)
                        'Insert Into Proc Ds
                        strQry = "Insert into ProcessDC"
                        strQry = strQry & " Select NEWID(),'" & strDocumentID & "','" & strLocationID & "','" & .Item("SupplierID").ToString & "'"
                        strQry = strQry & " ,'" & .Item("ProductID").ToString & "','" & .Item("ProductArID").ToString & "','G'"
                        strQry = strQry & " ,0,'" & .Item("OutQuantity") & "','NEW' "
                    End With

                    With SqlCommand
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = SqlTrans
                        .ExecuteNonQuery()
                    End With
                Next
            End If
            'Whether to post transactions in FA from ERP - GRN
            strQry = "Select ParamValue from ComParameter where ParamName = 'faPostingFromErpGRN'"
            With SqlCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strQry
                .Transaction = SqlTrans
            End With

            If SqlCommand.ExecuteScalar() = True Then
                'faPostingFromErpGRN is true.

                'Insert data for transaction entry for FA
                insertFaDetails(DsInsert.Tables("Document").Rows(0), SqlCommand, strDocumentID, DsInsert.Tables("GRNDetails").Rows(0).Item("GRNDefinationID"), strGrnNumber)
            End If
        Catch ex As Exception
            ' Nothing is rolled back here. The exception is kept and rethrown with the class name
            ' and the failing method's name so the caller can roll back its transaction.
            objExp = ex
        End Try
        If Not objExp Is Nothing Then
            Throw New ApplicationException(objExp.Message & vbCrLf & TypeName(Me) & ":" & objExp.TargetSite.Name)
        End If
        objExp = Nothing
    End Sub


#End Region
End Class
