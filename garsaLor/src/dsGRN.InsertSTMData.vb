Option Explicit On 
Partial Public Class dsGRN


    ''' <summary>
    ''' Records a GRN as one unit of work. It opens a transaction on the connection from
    ''' DataBaseAccessSystem and writes the Document header and the GRNData row. For each GRNProduct
    ''' row it writes a Stock row, a StockPurchase row and a LotNumbers update, then optionally
    ''' posts FA details, commits and returns the user-facing GRN number. Header values come only
    ''' from row 0 of the Document and GRNDetails tables, so both must hold at least one row. Any
    ''' failure inside the Try rolls everything back and reaches the caller as an
    ''' ApplicationException rather than as a return value.
    ''' </summary>
    Public Function InsertSTMData(ByVal DsInsert As DataSet, ByVal dtgrndate As Date, ByVal strGRNTypeID As String) As String
        Dim lstrSQLString, lstrDocumentID, lstrDocumentNumber As String
        Dim lstrDocumentNO As String
        Dim lintDocumentNumber As Integer
        Dim X(0) As String
        Dim lstrSourceDocumentID, lstrGRNDataID, lstrPurchaseOrderID, lstrGRNDefinationID As String
        Dim lstrAccountID As String
        Dim lcon As SqlClient.SqlConnection
        Dim lobjDataBase As New DataBaseAccessSystem
        Dim lobjGarsaLorTemp As New dsMiscelleanous
        Dim ltran As SqlClient.SqlTransaction

        Dim lstrLocationID, lstrCompanyID As String
        Dim lstrearlyGrn As String
        Dim dbaTemp As SqlClient.SqlDataAdapter
        Dim lstrYearID As String
        Dim lastrStockId As String
        Dim lastrSQLString As String

        ' One command object is reused for every statement in the method, each time re-bound to
        ' the same connection and transaction, so parameters added for one statement must be
        ' cleared before the next statement that adds its own.
        Dim cmd As New SqlClient.SqlCommand
        dbaTemp = New SqlClient.SqlDataAdapter

        lcon = lobjDataBase.dbConnection
        ' The transaction is begun outside the Try, so the connection returned by dbConnection
        ' must already be open. If BeginTransaction fails, its exception reaches the caller
        ' directly, without the rollback or the wrapping done below.
        ltran = lcon.BeginTransaction(IsolationLevel.ReadCommitted)                     'Create a Transaction object
        ' Holds any exception caught below so the connection can be closed first and the error
        ' rethrown afterwards.
        Dim objError As Exception = Nothing

        Try
            ' Indexing row 0 throws if Document or GRNDetails is empty; inside the Try that
            ' becomes a rollback and a wrapped ApplicationException.
            lstrLocationID = CStr(DsInsert.Tables("Document").Rows(0)("LocationID"))
            lstrCompanyID = CStr(DsInsert.Tables("Document").Rows(0)("CompanyID"))
            lstrYearID = DsInsert.Tables("Document").Rows(0).Item("YearID")
            lstrGRNDefinationID = CStr(DsInsert.Tables("GRNDetails").Rows(0)("GRNDefinationID"))
            lstrAccountID = CStr(DsInsert.Tables("GRNDetails").Rows(0)("AccountID"))

            'Check if grn no will be generated before posting or not
            Dim strGRN = lobjGarsaLorTemp.getParameterValue("GRNNumberOn")

            ' The variable first holds the SQL text and, after ExecuteScalar, the
            ' grnsamplingapprovalreqd value converted to a string. The product loop looks up an AR
            ' number only when that string, upper-cased, equals FALSE.
            lstrearlyGrn = "select grnsamplingapprovalreqd from GrnDefination where GrnDefinationID = @GrnDefinationID"
            With cmd
                .Connection = lcon
                .CommandType = CommandType.Text
                .CommandText = lstrearlyGrn
                .Transaction = ltran
                .Parameters.AddWithValue("@GrnDefinationID", lstrGRNDefinationID)
            End With
            lstrearlyGrn = cmd.ExecuteScalar
            cmd.Parameters.Clear()

            'Create DocumentID
            lstrDocumentID = lobjGarsaLorTemp.GetNewID(lcon, ltran)

            ' When strGRNTypeID is constSTMIn, the in-transit challan is claimed by setting its
            ' grnDocumentID only while that column is still null. If the challan already carries a
            ' GRN document, or no challan has that InTransitID, zero rows are updated and the
            ' exception rolls back everything done so far. As a result, this method links a
            ' challan to at most one GRN.
            If strGRNTypeID = constSTMIn Then
                lstrSQLString = "update DeliveryChallan set grnDocumentID = @grnDocumentID "
                lstrSQLString = lstrSQLString & " where Documentid = @InTransitID and "
                lstrSQLString = lstrSQLString & " grnDocumentID is null"

                With cmd
                    .Connection = lcon
                    .CommandType = CommandType.Text
                    .CommandText = lstrSQLString
                    .Transaction = ltran
                    .Parameters.AddWithValue("@grnDocumentID", lstrDocumentID)
                    .Parameters.AddWithValue("@InTransitID", DsInsert.Tables("GRNDetails").Rows(0).Item("InTransitID"))
                    If .ExecuteNonQuery = 0 Then
                        Throw New ApplicationException("A GRN has already been taken againts this challan ")
                    End If
                    .Parameters.Clear()
                End With
            End If

            ' The GRNNumberOn parameter picks the numbering series: when it equals GRNDefinationID
            ' the number is drawn per GRN definition, and for any other value per GRN type ID. The
            ' result goes into the field miGRNNumber, which feeds both AssignGRNNo and the numeric
            ' DocumentNumber column below.
            If strGRN = "GRNDefinationID" Then
                'Generate DocumentNo
                miGRNNumber = lobjGarsaLorTemp.Get_Doc_ID(lcon, ltran, lstrCompanyID, lstrLocationID, "GRN", lstrYearID, dtgrndate, "", lstrGRNDefinationID, "")
            Else
                miGRNNumber = lobjGarsaLorTemp.Get_Doc_ID(lcon, ltran, lstrCompanyID, lstrLocationID, "GRN", lstrYearID, dtgrndate, "", strGRNTypeID, "")
            End If
            ' The formatted number returned here is stored trimmed as UserDocumentNumber and is
            ' also the method's return value on success.
            lstrDocumentNO = AssignGRNNo(lstrLocationID, lstrYearID, miGRNNumber, CStr(DsInsert.Tables("GRNDetails").Rows(0)("GRNDefinationID")), lcon, ltran, strGRNTypeID)

            ' DocumentID, the dates and the document number are concatenated into the text, while
            ' the other values are parameters. Dates are written as month/day/year literals.
            ' ExchangeRate is fixed at 1, and PreparedBy and ApprovedBy both take @User with
            ' LoginDate for both dates, so the header is stored as prepared and approved by the
            ' same user at insert.
            With DsInsert.Tables("Document").Rows(0)
                lstrSQLString = " "
                lstrSQLString = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
                lstrSQLString = lstrSQLString & " ,DocumentDate,DocumentNumber,UserDocumentNumber,CurrencyID,ExchangeRate,Remarks,PreparedBy, PreparedDate,ApprovedBy, ApprovedDate,CreatedBy) VALUES("
                lstrSQLString = lstrSQLString & " '" & lstrDocumentID & "', @CompanyID, @LocationID,"
                lstrSQLString = lstrSQLString & " @LobID,"
                lstrSQLString = lstrSQLString & " @YearID,'GRN',"
                lstrSQLString = lstrSQLString & " '" & CDate(.Item("DocumentDate")).ToString("MM/dd/yyyy") & "',"
                lstrSQLString = lstrSQLString & miGRNNumber & " ,"
                lstrSQLString = lstrSQLString & " '" & Trim(lstrDocumentNO) & "' ,"
                lstrSQLString = lstrSQLString & " @CurrencyID, 1 "
                lstrSQLString = lstrSQLString & ",@Remarks"
                lstrSQLString = lstrSQLString & ", @User"
                lstrSQLString = lstrSQLString & ",'" & CDate(.Item("LoginDate")).ToString("MM/dd/yyyy") & "' "
                lstrSQLString = lstrSQLString & ", @User"
                lstrSQLString = lstrSQLString & ",'" & CDate(.Item("LoginDate")).ToString("MM/dd/yyyy") & "'"
                lstrSQLString = lstrSQLString & ", @UserID"
                lstrSQLString = lstrSQLString & " )"
                ' Every parameter value is passed through ToString, so a DBNull column arrives as
                ' an empty string rather than as NULL.
                cmd.Parameters.AddWithValue("@CompanyID", .Item("CompanyID").ToString)
                cmd.Parameters.AddWithValue("@LocationID", .Item("LocationID").ToString)
                cmd.Parameters.AddWithValue("@LobID", .Item("LobID").ToString)
                cmd.Parameters.AddWithValue("@YearID", .Item("YearID").ToString)
                cmd.Parameters.AddWithValue("@CurrencyID", .Item("CurrencyID").ToString)
                cmd.Parameters.AddWithValue("@Remarks", .Item("Remarks").ToString)
                cmd.Parameters.AddWithValue("@User", .Item("User").ToString)
                cmd.Parameters.AddWithValue("@UserID", .Item("UserID").ToString)
            End With

            'Execute Insert Query
            With cmd
                .Connection = lcon
                .CommandType = CommandType.Text
                .CommandText = lstrSQLString
                .Transaction = ltran
                .ExecuteNonQuery()
                ' Cleared so the Document parameters do not stay on the shared command; the
                ' GRNData and Stock statements that follow add none of their own.
                .Parameters.Clear()
            End With

            lstrSQLString = ""

            ' GateEntryNumber, ChallanNumber, InvoiceNumber, LRNumber, TransportID, GRNAmount,
            ' CenvatAmount and Remarks are appended with no quotes added. Each row value must
            ' therefore already be a valid SQL literal: a number, NULL, or text that carries its
            ' own quotes. The row is stored with Status 'New'.
            lstrGRNDataID = lobjGarsaLorTemp.GetNewID(lcon, ltran)
            'Insert into GRN Data
            With DsInsert.Tables("GRNDetails").Rows(0)
                lstrSQLString = lstrSQLString & " INSERT INTO GRNData (GRNDataID,GRNDefinationID,DocumentID,AccountID,GateEntryNumber,GateEntryDate,"
                lstrSQLString = lstrSQLString & " ChallanNumber,ChallanDate,InvoiceNumber,InvoiceDate,LRNumber,LRDate,TransportID,GRNAmount,CenvatAmount,Status,Remarks) "
                lstrSQLString = lstrSQLString & " VALUES("
                lstrSQLString = lstrSQLString & " '" & lstrGRNDataID & "',"
                lstrSQLString = lstrSQLString & " '" & lstrGRNDefinationID & "',"
                lstrSQLString = lstrSQLString & " '" & lstrDocumentID & "','" & lstrAccountID & "',"
                lstrSQLString = lstrSQLString & " " & .Item("GateEntryNumber") & ","
                ' gConstMinimumDate marks an absent date: each of the four date columns becomes
                ' NULL when its value equals it, and a month/day/year literal otherwise.
                If .Item("GateEntryDate") = gConstMinimumDate Then
                    lstrSQLString = lstrSQLString & " Null, "
                Else
                    lstrSQLString = lstrSQLString & " '" & CDate(.Item("GateEntryDate")).ToString("MM/dd/yyyy") & "' , "
                End If
                lstrSQLString = lstrSQLString & " " & .Item("ChallanNumber") & ","
                If .Item("ChallanDate") = gConstMinimumDate Then
                    lstrSQLString = lstrSQLString & " Null, "
                Else
                    lstrSQLString = lstrSQLString & " '" & CDate(.Item("ChallanDate")).ToString("MM/dd/yyyy") & "' , "
                End If
                lstrSQLString = lstrSQLString & " " & .Item("InvoiceNumber") & ","
                If .Item("InvoiceDate") = gConstMinimumDate Then
                    lstrSQLString = lstrSQLString & " Null, "
                Else
                    lstrSQLString = lstrSQLString & " '" & CDate(.Item("InvoiceDate")).ToString("MM/dd/yyyy") & "' , "
                End If
                lstrSQLString = lstrSQLString & " " & .Item("LRNumber") & ","
                If .Item("LRDate") = gConstMinimumDate Then
                    lstrSQLString = lstrSQLString & " Null, "
                Else
                    lstrSQLString = lstrSQLString & " '" & CDate(.Item("LRDate")).ToString("MM/dd/yyyy") & "' , "
                End If
                lstrSQLString = lstrSQLString & " " & .Item("TransportID") & ","
                lstrSQLString = lstrSQLString & " " & .Item("GRNAmount") & ","
                lstrSQLString = lstrSQLString & " " & .Item("CenvatAmount") & ",'New',"
                lstrSQLString = lstrSQLString & " " & .Item("Remarks") & ""
                lstrSQLString = lstrSQLString & " )"
            End With

            'Execute Insert Query
            With cmd
                .Connection = lcon
                .CommandType = CommandType.Text
                .CommandText = lstrSQLString
                .Transaction = ltran
                .ExecuteNonQuery()
            End With

            ' Each GRNProduct row yields one Stock row, one StockPurchase row and one LotNumbers
            ' update. With no product rows, only the Document and GRNData rows are committed.
            For intCounter As Integer = 0 To DsInsert.Tables("GRNProduct").Rows.Count - 1
                ' Reset for every row. When it stays empty, the Stock row gets a null ProductArID
                ' and status NEW, and the StockPurchase row goes into Quarantine. A found AR
                ' number instead gives status Updated and Approved.
                lstrSourceDocumentID = ""
                If lstrearlyGrn.ToUpper = "FALSE" Then
                    lstrSourceDocumentID = GetArNoForInterLocPlantGRN(cmd, lcon, ltran, DsInsert.Tables("GRNProduct").Rows(intCounter), lstrLocationID)
                End If

                ' A fresh StockID per row; the StockPurchase insert below links to it, so the
                ' Stock row must be written first.
                lastrStockId = lobjGarsaLorTemp.GetNewID(lcon, ltran)

                lastrSQLString = ""
                With DsInsert.Tables("GRNProduct").Rows(intCounter)
                    lastrSQLString = " INSERT INTO Stock (StockID,DocumentID,ProductID,ProductArID,StoreID,AccountID,"
                    lastrSQLString = lastrSQLString & " StandardID,Batch,InQuantity,OutQuantity,Source,Cost,Status,Isposted)"
                    lastrSQLString = lastrSQLString & " VALUES('" & lastrStockId & "','" & lstrDocumentID & "',"
                    lastrSQLString = lastrSQLString & "'" & .Item("ItemID") & "',"
                    If lstrSourceDocumentID = "" Then
                        lastrSQLString = lastrSQLString & "NULL,"
                    Else
                        lastrSQLString = lastrSQLString & "'" & lstrSourceDocumentID & "',"
                    End If
                    ' An empty StoreID or StdID becomes NULL. Non-empty values, like BatchNo and
                    ' ReceivedQty, are appended unquoted and must already be SQL literals.
                    If .Item("StoreID") = "" Then
                        lastrSQLString = lastrSQLString & " Null,"
                    Else
                        lastrSQLString = lastrSQLString & "" & .Item("StoreID") & ","
                    End If
                    lastrSQLString = lastrSQLString & "'" & lstrAccountID & "',"
                    If .Item("StdID") = "" Then
                        lastrSQLString = lastrSQLString & " Null,"
                    Else
                        lastrSQLString = lastrSQLString & "" & .Item("StdID") & ","
                    End If
                    lastrSQLString = lastrSQLString & "" & .Item("BatchNo") & ", "
                    lastrSQLString = lastrSQLString & "" & .Item("ReceivedQty") & ","
                    lastrSQLString = lastrSQLString & " 0,"
                    lastrSQLString = lastrSQLString & " 'P',"
                    ' Cost is landed rate times received quantity via Val, which reads the leading
                    ' number and gives 0 for non-numeric text. A rate of 12.5 and a quantity of 40
                    ' store 500, while a blank rate stores 0. InQuantity is the received quantity
                    ' and OutQuantity is always 0.
                    lastrSQLString = lastrSQLString & "" & Val(.Item("LandedRate")) * Val(.Item("ReceivedQty")) & ","
                    If lstrSourceDocumentID = "" Then
                        lastrSQLString = lastrSQLString & " 'NEW'"
                    Else
                        lastrSQLString = lastrSQLString & " 'Updated'"
                    End If
                    lastrSQLString = lastrSQLString & ",1 )"
                End With


                'Execute Insert Query
                With cmd
                    .Connection = lcon
                    .CommandType = CommandType.Text
                    .CommandText = lastrSQLString
                    .Transaction = ltran
                    .ExecuteNonQuery()
                End With


                'Insert into StockPurchase
                mstrProductTypeID = Nothing
                mstrProductTypeCode = Nothing
                GetProductTypeAndID(CStr(DsInsert.Tables("GRNProduct").Rows(intCounter)("ItemID")), lcon, ltran)
                GetLotNumber(lstrCompanyID, lstrLocationID, mstrProductTypeCode, mstrProductTypeID, lstrYearID, CDate(DsInsert.Tables("Document").Rows(0)("LoginDate")), ltran, lcon)

                ' This ID is used as the new StockPurchaseID.
                lstrPurchaseOrderID = lobjGarsaLorTemp.GetNewID(lcon, ltran)

                lstrSQLString = ""
                With DsInsert.Tables("GRNProduct").Rows(intCounter)
                    lstrSQLString = lstrSQLString & " INSERT INTO StockPurchase (StockPurchaseID,StockID,PurchaseOrderID,ChallanQty,ReceivedQty,"
                    lstrSQLString = lstrSQLString & " Packages,SupplierStandardID,Status,ManufacturerID, ManufacturingDate,ExpiryDate,ProcurementSource,Remark,LotNo,LandedRate,"
                    lstrSQLString = lstrSQLString & " ExchangeRate, LCostFactor, POUOM,"
                    lstrSQLString = lstrSQLString & " StoreUOM,ConvFactor,ReturnTypeID,Manufacturer,"
                    lstrSQLString = lstrSQLString & " SecUnitID, secReceivedQty, Potency,seq ) "
                    lstrSQLString = lstrSQLString & " VALUES('" & lstrPurchaseOrderID & "','" & lastrStockId & "',"
                    ' A PoID that is empty or "0" means no purchase order and stores NULL.
                    If .Item("PoID") = "" Or .Item("PoID") = "0" Then
                        lstrSQLString = lstrSQLString & " Null ,"
                    Else
                        lstrSQLString = lstrSQLString & " '" & .Item("PoID") & "',"
                    End If
                    lstrSQLString = lstrSQLString & "" & .Item("ChallanQty") & ","
                    lstrSQLString = lstrSQLString & "" & .Item("ReceivedQty") & ","
                    lstrSQLString = lstrSQLString & "" & .Item("Packages") & ","
                    If .Item("StdID") = "" Then
                        lstrSQLString = lstrSQLString & " Null ,"
                    Else
                        lstrSQLString = lstrSQLString & " " & .Item("StdID") & ","
                    End If
                    If lstrSourceDocumentID = "" Then
                        lstrSQLString = lstrSQLString & " 'Quarantine' ,"
                    Else
                        lstrSQLString = lstrSQLString & " 'Approved' ,"
                    End If
                    lstrSQLString = lstrSQLString & "" & .Item("ManufacturerID") & ","
                    If .Item("MfgDate") <> gConstMinimumDate Then
                        lstrSQLString = lstrSQLString & "'" & CDate(.Item("MfgDate")).ToString("MM/dd/yyyy") & "',"
                    Else
                        lstrSQLString = lstrSQLString & " Null,"
                    End If
                    If .Item("ExpBBU") <> gConstMinimumDate Then
                        lstrSQLString = lstrSQLString & "'" & CDate(.Item("ExpBBU")).ToString("MM/dd/yyyy") & "',"
                    Else
                        lstrSQLString = lstrSQLString & " Null,"
                    End If
                    lstrSQLString = lstrSQLString & "" & .Item("ProcSourceID") & ","
                    lstrSQLString = lstrSQLString & " " & .Item("Remarks") & ","
                    ' When the trimmed lot number is the text FG, the row's BatchNo is used as the
                    ' lot, unquoted; otherwise the lot number is stored quoted. LandedRate follows
                    ' as it stands.
                    lstrSQLString = lstrSQLString & " " & IIf(Trim(mstrNewLotNumber) = "FG", .Item("BatchNo"), "'" & Trim(mstrNewLotNumber) & "'") & "," & .Item("LandedRate") & " ,"
                    ' The exchange rate is stored only when positive, else 0. An LCostFlag of 1
                    ' records LCostFactor as GRN, and any other value records PO.
                    If Val(.Item("ExgRate")) > 0 Then
                        lstrSQLString = lstrSQLString & "" & Val(.Item("ExgRate")) & ","
                    Else
                        lstrSQLString = lstrSQLString & " 0,"
                    End If

                    If Val(.Item("LCostFlag")) = 1 Then
                        lstrSQLString = lstrSQLString & " 'GRN', "
                    Else
                        lstrSQLString = lstrSQLString & " 'PO', "
                    End If

                    If .Item("POUOM") <> Nothing Then
                        lstrSQLString = lstrSQLString & "" & .Item("POUOM") & ", "
                    Else
                        lstrSQLString = lstrSQLString & "Null, "
                    End If

                    If .Item("StoreUOM") <> Nothing Then
                        lstrSQLString = lstrSQLString & "" & .Item("StoreUOM") & ", "
                    Else
                        lstrSQLString = lstrSQLString & "Null, "
                    End If

                    ' A zero, negative or non-numeric conversion factor stores NULL; ReturnTypeID
                    ' and Manufacturer become NULL when blank after trimming.
                    If Val(.Item("ConvFactor")) > 0 Then
                        lstrSQLString = lstrSQLString & "" & Val(.Item("ConvFactor")) & ", "
                    Else
                        lstrSQLString = lstrSQLString & "Null,"
                    End If

                    If Trim(.Item("ReturnTypeID")) <> "" Then
                        lstrSQLString = lstrSQLString & " '" & .Item("ReturnTypeID") & "',"
                    Else
                        lstrSQLString = lstrSQLString & "Null,"
                    End If

                    If Trim(.Item("Manufacturer")) <> "" Then
                        lstrSQLString = lstrSQLString & " " & .Item("Manufacturer") & ""
                    Else
                        lstrSQLString = lstrSQLString & "Null"
                    End If

                    lstrSQLString = lstrSQLString & "," & .Item("SecUomID") & ""
                    lstrSQLString = lstrSQLString & "," & .Item("secReceivedQty") & ""
                    lstrSQLString = lstrSQLString & "," & .Item("Potency") & ""

                    ' Seq is the 1-based position of the product row, so the first product gets 1
                    ' and the third gets 3.
                    lstrSQLString = lstrSQLString & ", " & intCounter + 1 & ")"
                End With


                'Execute Insert Query
                With cmd
                    .Connection = lcon
                    .CommandType = CommandType.Text
                    .CommandText = lstrSQLString
                    .Transaction = ltran
                    .ExecuteNonQuery()
                End With


                'Update LotNumbers table
                lstrSQLString = ""
                With DsInsert.Tables("Document").Rows(0)
                    ' Saves mdblCurrentLotNo as the serial for this company, location, product
                    ' type and year. It runs inside the loop, so each product's serial is written
                    ' before the next product's lot lookup in the same transaction. An update that
                    ' matches no row changes nothing and raises no error.
                    lstrSQLString = lstrSQLString & "Update LotNumbers set SerialNumber = " & mdblCurrentLotNo & ", "
                    lstrSQLString = lstrSQLString & "DocumentDate = '" & CDate(.Item("LoginDate")).ToString("MM/dd/yyyy") & "'"
                    lstrSQLString = lstrSQLString & " WHERE CompanyID = '" & .Item("CompanyID") & "'"
                    lstrSQLString = lstrSQLString & " AND LocationID = '" & .Item("LocationID") & "'"
                    lstrSQLString = lstrSQLString & " AND ProductTypeID = '" & mstrProductTypeID & "'"
                    lstrSQLString = lstrSQLString & " AND YearID = '" & .Item("YearID") & "'"
                End With

                'Execute Update Query
                With cmd
                    .Connection = lcon
                    .CommandType = CommandType.Text
                    .CommandText = lstrSQLString
                    .Transaction = ltran
                    .ExecuteNonQuery()
                End With
            Next

            ' FA posting is driven by the ComParameter flag faPostingFromErpGRNForStm. The shared
            ' command still carries the transaction, so insertFaDetailsStm writes inside it, and a
            ' failure there also rolls back the GRN.
            lstrSQLString = "Select ParamValue from ComParameter where ParamName = 'faPostingFromErpGRNForStm'"
            With cmd
                .Connection = lcon
                .CommandType = CommandType.Text
                .CommandText = lstrSQLString
                .Transaction = ltran
            End With

            If cmd.ExecuteScalar = True Then
                insertFaDetailsStm(DsInsert.Tables("Document").Rows(0), cmd, lstrDocumentID, DsInsert.Tables("GRNDetails").Rows(0).Item("GRNDefinationID"), lstrDocumentNO)
            End If


            ' The commit happens only after every insert and the optional FA posting succeed; the
            ' number is returned only on this path.
            ltran.Commit()
            InsertSTMData = lstrDocumentNO
        Catch ex As Exception
            ' The caller never sees this empty result, since the code at EndPart rethrows whenever
            ' an exception was caught.
            InsertSTMData = ""
            ltran.Rollback()
            objError = ex
            GoTo EndPart
        End Try
EndPart:
        ' Reached on both success and failure, so the connection is closed before the method
        ' returns or rethrows.
        If lcon.State = ConnectionState.Open Then
            lcon.Close()

        End If
        lcon = Nothing
        lobjDataBase = Nothing
        If Not objError Is Nothing Then
            ' The rethrown ApplicationException carries the original message plus the class name
            ' and the name of the method that threw; the original exception is not attached as its
            ' inner exception.
            Throw New ApplicationException(objError.Message + vbCrLf + TypeName(Me) + ":" + objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function

End Class
