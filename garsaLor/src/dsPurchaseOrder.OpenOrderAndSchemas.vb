Imports System.Data.SqlClient
Partial Public Class dsPurchaseOrder
    ''' <summary>
    ''' Loads one or more purchase orders into a new DataSet. Five SELECTs fill PO, CCAnalysis,
    ''' POProduct, POProductsCharge and, only when strFilter is set, POAdvancePayment.
    ''' POProductSchemaRS and DetailsChargesSchema then reshape those rows, and copies of their
    ''' POProductsImageRs, Details, Charges and Delivery tables are added. strFilter is raw SQL text
    ''' joined with AND into several queries, so it must name columns with table prefixes that each
    ''' query understands.
    ''' </summary>
    Public Function OpenOrder(ByVal strCompanyID As String, ByVal strLocationID As String, ByVal StrLobID As String, ByVal strProductTypeID As String, ByVal strPOAMDID As String, ByVal IsPOAmend As Boolean, Optional ByVal strFilter As String = "") As DataSet
        Dim dstFinal As DataSet
        ' Used only to read the ViewAllLocation setting that decides whether the location
        ' condition is added.
        Dim objMisc As New dsMiscelleanous
        Dim Dataadapt As New System.Data.SqlClient.SqlDataAdapter
        Dim Datacommand As New System.Data.SqlClient.SqlCommand
        Dim dstOrder As DataSet
        Dim strSQL As String
        dstOrder = New DataSet
        Dim DATABASEACCESS As New DataBaseAccessSystem
        Dim dbconnection As SqlConnection
        ' All fills share this connection. If it is Nothing, the guarded fills are skipped and
        ' their tables are never created.
        dbconnection = DATABASEACCESS.dbConnection
        ' Holds any caught exception so the connection can be closed before it is raised again.
        Dim ex As Exception = Nothing
        Try
            ' The parameters are added once to the single command that every query below reuses.
            ' Each query uses only the names it mentions. A Nothing argument is sent as empty
            ' text, not as NULL.
            With Datacommand.Parameters
                .Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, "")
                .Add("@LocationID", SqlDbType.VarChar).Value = If(strLocationID, "")
                .Add("@LobID", SqlDbType.VarChar).Value = If(StrLobID, "")
                .Add("@ProductTypeID", SqlDbType.VarChar).Value = If(strProductTypeID, "")
                .Add("@POAMDID", SqlDbType.VarChar).Value = If(strPOAMDID, "")
            End With
            strSQL = ""
            ' DISTINCT is needed because the joins to PurchaseOrderProduct and Product give one
            ' row per order line. It folds them back to one row per order, as long as the header
            ' columns agree. The casts return every ID as varchar text.
            strSQL = " SELECT DISTINCT cast(PurchaseOrder.PurchaseOrderID as varchar(50)) as PurchaseOrderID, cast(PurchaseOrder.RefId as varchar(50)) as RefId, cast(PurchaseOrder.DocumentID as varchar(50)) as DocumentID, cast(PurchaseOrder.PurchaseOrderDefinationID as varchar(50)) as PurchaseOrderDefinationID, "
            strSQL += " PurchaseOrder.AmendmentNo, PurchaseOrder.RefNo,cast(PurchaseOrder.AccountID as varchar(50)) as AccountID, cast(PurchaseOrder.AddressID as varchar(50)) as AddressID, comAddress.Address1 + comAddress.Address2 + comAddress.Address1 as Supp_Addr, cast(PurchaseOrder.TransportID as varchar(50)) as TransportID, PurchaseOrder.PaymentTerms,"
            strSQL += " PurchaseOrder.PaymentTermsID, /*Code.Code+' - '+*/Code.Name as payterms, PurchaseOrder.DeliveryInstructions, PurchaseOrder.SpecialInstructions, PurchaseOrder.CreditDays,"
            strSQL += " PurchaseOrder.AcknowledgementNo As AckNo, PurchaseOrder.AcknowledgementDate As AckDate, PurchaseOrder.AcknowledgementRemarks As AckRemarks,"
            strSQL += " PurchaseOrder.ValidFromDate, PurchaseOrder.ValidUptodate, PurchaseOrder.Status As POStatus, Document.UserDocumentNumber, Document.UserDocumentNumber, Document.UserDocumentNumber As OrderNumber,"
            strSQL += " Document.Remarks, Document.DocumentDate AS OrderDate, PurchaseOrderDefination.Name As OrderDefinition, cast(ComSuppMstr.SupplierID as varchar(50)) as SupplierID, ComSuppMstr.SupplierCode as VendorCode, ComSuppMstr.SupplierName AS VendorName, Transport.Code AS TransportCode,"
            strSQL += " Transport.Name AS TransportName,currency.Code as CurrencyCode, Document.ExchangeRate, comlookup.DataDesc as SupplierType, ProductType.Name as ProductType,SuppApprvdProducts, IsServicePo"
            ' Currency, comSuppMstr, PurchaseOrderProduct, Product and comLookUP are inner joins.
            ' An order with no match in any of them, including an order with no product lines, is
            ' left out of the PO table.
            strSQL += " FROM         PurchaseOrder INNER JOIN"
            strSQL += " Document ON PurchaseOrder.DocumentID = Document.DocumentID "
            strSQL += " inner join currency on currency.currencyID = Document.currencyID"
            strSQL += " Left Outer JOIN"
            strSQL += " PurchaseOrderDefination ON PurchaseOrder.PurchaseOrderDefinationID = PurchaseOrderDefination.PurchaseOrderDefinationID INNER JOIN"
            strSQL += " comSuppMstr ON PurchaseOrder.AccountID = comSuppMstr.SupplierID LEFT OUTER JOIN"
            strSQL += " faChartOfAccounts ON comSuppMstr.AccountCode = faChartOfAccounts.AccountCode LEFT OUTER JOIN"
            strSQL += " Transport ON PurchaseOrder.TransportID = Transport.TransportID INNER JOIN"
            strSQL += " PurchaseOrderProduct ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID INNER JOIN"
            strSQL += " Product ON PurchaseOrderProduct.ProductID = Product.ProductID LEFT OUTER JOIN"
            strSQL += " Code ON PurchaseOrder.PaymentTermsID = Code.CodeID LEFT OUTER JOIN"
            strSQL += " comAddress ON PurchaseOrder.AddressID = comAddress.AddressID "
            strSQL += " inner join comLookUP on "
            strSQL += " comLookUP.LookUpData = comSuppMstr.SupplierType"
            strSQL += " Left Join ProductType on ProductType.ProductTypeID = PurchaseOrder.ProductTypeID"
            strSQL += " WHERE (Document.CompanyID = @CompanyID) "
            ' Any setting other than "Y" limits the rows to documents of @LocationID. With "Y",
            ' every location of the company is returned.
            If objMisc.getParameterValue("ViewAllLocation") <> "Y" Then
                strSQL += " And Document.LocationID = @LocationID"
            End If
            strSQL += " And Document.LOBID = @LobID"
            ' Both original orders ('PO') and amendments ('AMN') are loaded.
            strSQL += " And (Document.DocumentType = 'PO' or Document.DocumentType = 'AMN')  "
            ' In VB, Trim of Nothing gives "", so a null or blank product type adds no condition.
            ' LIKE lets the caller pass a pattern. An ID with no wildcard matches only itself.
            If Trim(strProductTypeID) <> "" Then
                strSQL += " And Product.ProductTypeID like @ProductTypeID"
            End If
            If Trim(strFilter) <> "" Then
                ' The filter text is added as it stands. It must be a complete SQL condition
                ' written against the table names used in this query.
                strSQL += " AND " & strFilter
            End If
            ' In amendment mode the result is narrowed to the single order whose ID is in
            ' @POAMDID.
            If IsPOAmend = True Then
                strSQL += " AND PurchaseOrder.PurchaseOrderID = @POAMDID"
            End If

            ' Sorting by user number and then amendment number keeps each order's amendments
            ' together.
            strSQL += " Order by Document.UserDocumentNumber, PurchaseOrder.AmendmentNo"
            With Datacommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = dbconnection
            End With
            ' Fill opens a closed connection and closes it again afterwards. When the connection
            ' is Nothing, the PO table is not created.
            If IsNothing(Datacommand.Connection) = False Then
                Dataadapt.SelectCommand = Datacommand
                Dataadapt.Fill(dstOrder, "PO")
            End If

            'CC Analysis
            strSQL = " SELECT PurchaseOrderCCAnalysis.PurchaseOrderID, Level1Name, Level2Name, "
            ' Each CC analysis row carries four level names and, through the left join, the line
            ' of business name. That name is null when lobid has no match.
            strSQL += " Level3Name, Level4Name, comlineofbusiness.lobid, comlineofbusiness.Lobname"
            strSQL += " FROM PurchaseOrderCCAnalysis Left outer join comlineofbusiness on comlineofbusiness.lobid=PurchaseOrderCCAnalysis.lobid"
            ' PurchaseOrderCCAnalysis is queried on its own, so outside amendment mode the whole
            ' WHERE clause is strFilter with the case-sensitive "PurchaseOrder." prefix removed.
            ' For example, "PurchaseOrder.PurchaseOrderID = 'P1'" becomes "PurchaseOrderID =
            ' 'P1'".
            If (IsPOAmend = True) Then
                strSQL += " where PurchaseOrderID = @POAMDID"
            Else
                strSQL += " where " & strFilter.Replace("PurchaseOrder.", "")
            End If

            With Datacommand
                .CommandText = strSQL
            End With
            ' Only the command text changes. The connection and parameters set for the PO query
            ' carry over.
            Dataadapt.SelectCommand = Datacommand
            Dataadapt.Fill(dstOrder, "CCAnalysis")

            'Purchase Order product detail
            strSQL = ""
            ' Gives one row per order line, with product, unit, standard, quotation and delivery
            ' location details for the item grid.
            strSQL += " SELECT cast(PurchaseOrder.PurchaseOrderID as varchar(50)) as PurchaseOrderID,"
            strSQL += " cast(PurchaseOrder.RefId as varchar(50)) as RefId, "
            strSQL += " cast(PurchaseOrderProduct.ProductCQCQuotationID as varchar(50)) as ProductCQCQuotationID ,cast( PurchaseOrderProduct.QuotationID as varchar(50)) as QuotationID,"
            strSQL += " cast(PurchaseOrderProduct.RateContractProductID as varchar(50)) as RateContractProductID, cast(PurchaseOrderProduct.ProductID as varchar(50)) as ProductID ,"
            strSQL += " PurchaseOrderProduct.Description, cast(PurchaseOrderProduct.StandardID as varchar(50)) as StandardID,"
            strSQL += " PurchaseOrderProduct.DeliveryTo AS DeliveryToId, PurchaseOrderProduct.DeliveryDate,cast( PurchaseOrderProduct.PurchaseOrderProductID as varchar(50)) as PurchaseOrderProductID, "
            strSQL += " (PurchaseOrderProduct.Quantity) as Quantity, (PurchaseOrderProduct.ReceivedQuantity) as ReceivedQuantity,"
            strSQL += " (PurchaseOrderProduct.FQty) as FQty,"
            strSQL += " PurchaseOrderProduct.BasicPrice, PurchaseOrderProduct.Per,"
            strSQL += " PurchaseOrderProduct.LandedCost, PurchaseOrderProduct.Status, PurchaseOrderProduct.IsAmended,"
            strSQL += " Product.Code AS ProductCode, Product.OldCode, Product.Name AS ProductName, cast(Code.CodeID as varchar(50)) as UnitID,"
            strSQL += " Code.Code AS UnitCode, Code.Name AS UnitName,"
            strSQL += " Code_1.Code AS StandardCode, Code_1.Name AS StandardName,"
            strSQL += " Document_1.DocumentDate AS PODate, Document_1.DocumentNumber AS PONumber,"
            strSQL += " Document_2.DocumentDate As QtnDate, Document_2.UserDocumentNumber As QtnNumber, "
            strSQL += " comLocMstr.Name as LocationName, PurchaseOrderProduct.TaxForm, cast(PurchaseOrderProduct.BrandID as varchar(50)) as BrandID,PurchaseOrderProduct.sysdate, PurchaseOrderProduct.UOMID as UOM, PurchaseOrderProductIndent.PurchaseIndentID as IndentID,PurchaseOrderProductIndent.IndentQuantity as IndentQty "
            ' The trailing ON Quotation.QuotationID = PurchaseOrderProduct.QuotationID belongs to
            ' this RIGHT OUTER JOIN. Every order line is therefore kept, and the QtnDate and
            ' QtnNumber columns are null when the line has no quotation.
            strSQL += " FROM Document Document_2"
            strSQL += " INNER JOIN Quotation ON Document_2.DocumentID = Quotation.DocumentID"
            strSQL += " RIGHT OUTER JOIN PurchaseOrder"
            strSQL += " INNER JOIN PurchaseOrderProduct ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID"
            ' A line linked to several indents is returned once per indent, each copy with its own
            ' IndentID and IndentQty.
            strSQL += " Left Outer JOIN PurchaseOrderProductIndent ON PurchaseOrderProduct.PurchaseOrderProductID = PurchaseOrderProductIndent.PurchaseOrderProductID "
            strSQL += " INNER JOIN Product ON PurchaseOrderProduct.ProductID = Product.ProductID"
            ' The unit comes from the product's POUOM through an inner join, so a product with no
            ' matching Code row drops its line. The separate UOM column is read from
            ' PurchaseOrderProduct.UOMID.
            strSQL += " INNER JOIN Code ON Product.POUOM = Code.CodeID"
            strSQL += " LEFT OUTER JOIN Code Code_1 ON PurchaseOrderProduct.StandardID = Code_1.CodeID"
            strSQL += " INNER JOIN Document Document_1 ON PurchaseOrder.DocumentID = Document_1.DocumentID ON Quotation.QuotationID = PurchaseOrderProduct.QuotationID"
            ' DeliveryTo must match a comLocMstr row, or the line is left out.
            strSQL += " INNER JOIN comLocMstr ON comLocMstr.LocationID = PurchaseOrderProduct.DeliveryTo "
            strSQL += " WHERE (Document_1.DocumentType = 'PO' OR  Document_1.DocumentType = 'AMN')"
            ' This query aliases Document as Document_1 and Document_2, so every "document." in
            ' the filter is rewritten without regard to case. For example, "Document.LocationID =
            ' 'L1'" becomes "document_1.LocationID = 'L1'".
            If Trim(strFilter) <> "" Then strSQL += " AND " & Replace(strFilter, "document.", "document_1.", 1, -1, CompareMethod.Text)
            If IsPOAmend = True Then
                strSQL += " AND PurchaseOrder.PurchaseOrderID = @POAMDID"
            End If
            ' Lines are ordered by SEQID within each order. AddRowtoDataTable walks this table's
            ' default view, so the same order reaches POProductsImageRs.
            strSQL += " ORDER BY PurchaseOrder.PurchaseOrderID,PurchaseOrderProduct.SEQID "

            'get the sorting of items according to the seqid's
            With Datacommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = dbconnection
            End With
            If IsNothing(Datacommand.Connection) = False Then
                Dataadapt.SelectCommand = Datacommand
                Dataadapt.Fill(dstOrder, "POProduct")
            End If

            'Purchase Order Charges
            strSQL = ""
            ' Gives one row per PurchaseOrderProductCharge record. The charge, product and
            ' document must exist; the formula is optional through a left join.
            strSQL = " SELECT cast(PurchaseOrder.PurchaseOrderID as varchar(50)) as PurchaseOrderID, cast(PurchaseOrderProductCharge.PurchaseOrderProductChargeID as varchar(50)) as PurchaseOrderProductChargeID, cast(PurchaseOrderProductCharge.ProductID as varchar(50)) as ProductID,"
            strSQL += " cast(PurchaseOrderProductCharge.StandardID as varchar(50)) as StandardID, cast(PurchaseOrderProductCharge.PurchaseChargeID as varchar(50)) as PurchaseChargeID, PurchaseOrderProductCharge.Sr_No,"
            strSQL += " cast(PurchaseOrderProductCharge.PurchaseChargeFormulaID as varchar(50)) as PurchaseChargeFormulaID, PurchaseOrderProductCharge.ChargeRate,"
            strSQL += " PurchaseOrderProductCharge.ChargeOn, PurchaseOrderProductCharge.ChargeValue, PurchaseCharge.Code, PurchaseCharge.Name As ChargeName,"
            strSQL += " PurchaseCharge.Basis, PurchaseCharge.IsAdd, PurchaseChargeFormula.Code AS FormulaCode,"
            strSQL += " PurchaseChargeFormula.Name AS FormulaName, Product.Name AS ProductName"
            strSQL += " FROM PurchaseOrder INNER JOIN"
            strSQL += " PurchaseOrderProductCharge ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProductCharge.PurchaseOrderID INNER JOIN"
            strSQL += " PurchaseCharge ON PurchaseOrderProductCharge.PurchaseChargeID = PurchaseCharge.PurchaseChargeID Left Outer JOIN"
            strSQL += " PurchaseChargeFormula ON"
            strSQL += " PurchaseOrderProductCharge.PurchaseChargeFormulaID = PurchaseChargeFormula.PurchaseChargeFormulaID  INNER JOIN"
            strSQL += " Product ON PurchaseOrderProductCharge.ProductID = Product.ProductID INNER JOIN"
            strSQL += " Document ON PurchaseOrder.DocumentID = Document.DocumentID"
            strSQL += " WHERE (Document.DocumentType = 'PO' OR Document.DocumentType = 'AMN')"
            ' The filter goes in unchanged here, because this query uses the plain table names
            ' PurchaseOrder and Document.
            If Trim(strFilter) <> "" Then strSQL += " AND " & strFilter
            If IsPOAmend = True Then
                strSQL += " AND PurchaseOrder.PurchaseOrderID = @POAMDID"
            End If
            ' Sorted only by Sr_No, so charges of different orders are interleaved by serial
            ' number rather than grouped by order.
            strSQL += " ORDER BY PurchaseOrderProductCharge.Sr_No"

            With Datacommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = dbconnection
            End With
            If IsNothing(Datacommand.Connection) = False Then
                Dataadapt.SelectCommand = Datacommand
                Dataadapt.Fill(dstOrder, "POProductsCharge")
            End If
            ' TO GET ALL THE PO ADVANCE PAYMENTS

            If Trim(strFilter) <> "" Then
                ' As with CC analysis, the table is queried on its own, so the "PurchaseOrder."
                ' prefixes are removed. Amount comes back under the name ADV_AMT.
                strSQL = "Select AdvancePaymentID,PurchaseorderID,CompanyID,LocationID,LOBID,YearID,PONO,Amount as ADV_AMT,PayableAt,For_Adv,ReqBY,USERname,CurrencyID,ExchangeRate,Remarks,LoginDate from PurchaseorderAdvancePayment where " & strFilter.Replace("PurchaseOrder.", "")
                With Datacommand
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = dbconnection
                End With
                If IsNothing(Datacommand.Connection) = False Then
                    Dataadapt.SelectCommand = Datacommand
                    Dataadapt.Fill(dstOrder, "POAdvancePayment")
                End If
            End If

            Dim DSProductsSchemaRS As DataSet
            DSProductsSchemaRS = New DataSet
            ' This must run after POProduct is filled, because POProductSchemaRS builds its rows
            ' from that table.
            DSProductsSchemaRS = POProductSchemaRS(dstOrder)

            Dim DsDetailCharge As DataSet
            DsDetailCharge = New DataSet
            ' Receives the whole dstOrder, so it can read any of the tables filled above.
            DsDetailCharge = DetailsChargesSchema(dstOrder)

            'adding the products to the final dataset
            dstOrder.Tables.Add(DSProductsSchemaRS.Tables("POProductsImageRs").Copy)

            'adding details to POPdtcharges
            dstOrder.Tables.Add(DsDetailCharge.Tables("Details").Copy)

            'adding Charges to POPdtcharges
            dstOrder.Tables.Add(DsDetailCharge.Tables("Charges").Copy)

            'adding delievery to POPdtcharges
            dstOrder.Tables.Add(DsDetailCharge.Tables("Delivery").Copy)

        Catch ExceptionObj As Exception
            ' The exception is kept here and raised only after the connection below is closed.
            ex = ExceptionObj           ''Set the Exception object for Throwing from Business Layer to Presentation Layer
        End Try
        dstFinal = dstOrder
        ' Runs on both success and failure. A connection that was already open when Fill ran stays
        ' open after Fill, so it is closed here.
        If dbconnection.State = ConnectionState.Open Then
            dbconnection.Close()
        End If
        dbconnection = Nothing
        DATABASEACCESS = Nothing

        If Not ex Is Nothing Then       ''Throwing the Exception from Business Layer to
            ' The new exception carries the message, this class name and the name of the failing
            ' method. The original exception is not attached as InnerException.
            Throw New ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
        ' On success the result holds the filled query tables plus the four copied tables.
        Return dstFinal
    End Function
    ''' <summary>
    ''' Builds a DataSet with one all-string table, POProductsImageRs, and fills it from dstPO's
    ''' POProduct rows through AddRowtoDataTable. The filled DataSet is returned, and failures come
    ''' back as ApplicationException.
    ''' </summary>
    Public Function POProductSchemaRS(ByVal dstPO As DataSet) As DataSet
        Dim dstPOProductsSchema As New DataSet
        Dim dstPOProductsSchemaRS As DataSet
        Dim DTPOProd As New DataTable
        Dim ex As Exception = Nothing
        Try
            If dstPOProductsSchema.Tables.Count = 0 Then

                With DTPOProd.Columns
                    ' Every column is a String, so values are converted when assigned. For
                    ' example, a numeric quantity of 12.5 is stored as "12.5".
                    .Add("QuotationID", Type.GetType("System.String"))
                    .Add("QuotationNo", Type.GetType("System.String"))
                    .Add("ProductID", Type.GetType("System.String"))
                    .Add("ProductCode", Type.GetType("System.String"))
                    .Add("OldCode", Type.GetType("System.String"))
                    .Add("ProductName", Type.GetType("System.String"))
                    .Add("UnitID", Type.GetType("System.String"))
                    .Add("UnitName", Type.GetType("System.String"))
                    .Add("StandardID", Type.GetType("System.String"))
                    .Add("StandardName", Type.GetType("System.String"))
                    .Add("Quantity", Type.GetType("System.String"))
                    .Add("FQty", Type.GetType("System.String"))
                    .Add("BasicPrice", Type.GetType("System.String"))
                    .Add("LandedCost", Type.GetType("System.String"))
                    .Add("Status", Type.GetType("System.String"))
                    .Add("PurchaseOrderID", Type.GetType("System.String"))
                    .Add("RefId", Type.GetType("System.String"))
                    .Add("POProductID", Type.GetType("System.String"))
                    .Add("IsAmmend", Type.GetType("System.String"))
                    .Add("Description", Type.GetType("System.String"))
                    .Add("TaxForm", Type.GetType("System.String"))
                    .Add("BrandID", Type.GetType("System.String"))
                End With


                ' The name must stay POProductsImageRs, because AddRowtoDataTable and OpenOrder
                ' both look the table up by this name.
                DTPOProd.TableName = "POProductsImageRs"
                dstPOProductsSchema.Tables.Add(DTPOProd)
                ' AddRowtoDataTable returns the same DataSet it was given, now holding the copied
                ' rows.
                dstPOProductsSchemaRS = AddRowtoDataTable(dstPOProductsSchema, dstPO)
            End If
        Catch ExceptionObj As Exception
            ex = ExceptionObj           ''Set the Exception object for Throwing from Business Layer to Presentation Layer
        End Try
        If Not ex Is Nothing Then       ''Throwing the Exception from Business Layer to
            ' Same wrapping as in OpenOrder: the message, class name and failing method name, with
            ' no inner exception.
            Throw New ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
        Return dstPOProductsSchemaRS
    End Function
    ''' <summary>
    ''' Builds three tables named Details, Charges and Delivery in one new DataSet and hands them,
    ''' with dstPO, to AddRowtoDataTable1. The result is returned. OpenOrder copies each of the
    ''' three tables by name, so renaming one here makes its lookup there return Nothing.
    ''' </summary>
    Public Function DetailsChargesSchema(ByVal dstPO As DataSet) As DataSet
        Dim dtbldetails As New DataTable
        Dim dtblCharges As New DataTable
        Dim dtblDelivery As New DataTable
        Dim dstPOProductsSchema As New DataSet
        Dim dstPOProductsDetailChargeSchemaRS As DataSet
        Dim ex As Exception = Nothing
        Try
            If dstPOProductsSchema.Tables.Count = 0 Then
                With dtbldetails.Columns
                    ' The Details columns are all text.
                    .Add("InquiryID", Type.GetType("System.String"))
                    .Add("DetailProductID", Type.GetType("System.String"))
                    .Add("DetailQuotationID", Type.GetType("System.String"))
                    .Add("DetailProductName", Type.GetType("System.String"))
                    .Add("Price", Type.GetType("System.String"))
                    .Add("Description", Type.GetType("System.String"))
                    .Add("NetPrice", Type.GetType("System.String"))
                    .Add("PurchaseOrderID", Type.GetType("System.String"))
                    .Add("StandardID", Type.GetType("System.String"))
                    .Add("TaxForm", Type.GetType("System.String"))
                    .Add("BrandID", Type.GetType("System.String"))
                End With

                dtbldetails.TableName = "Details"
                dstPOProductsSchema.Tables.Add(dtbldetails)

                With dtblCharges.Columns
                    ' The Charges columns are all text, including the charge figures ChargeValue,
                    ' ChargeOn and Netvalue.
                    .Add("ProductID", Type.GetType("System.String"))
                    .Add("StandardID", Type.GetType("System.String"))
                    .Add("PurchaseOrderID", Type.GetType("System.String"))
                    .Add("POProductChargeID", Type.GetType("System.String"))
                    .Add("ProductName", Type.GetType("System.String"))
                    .Add("ChargeID", Type.GetType("System.String"))
                    .Add("ChargeName", Type.GetType("System.String"))
                    .Add("Sr_no", Type.GetType("System.String"))
                    .Add("ChargeBasis", Type.GetType("System.String"))
                    .Add("Effect", Type.GetType("System.String"))
                    .Add("FormulaID", Type.GetType("System.String"))
                    .Add("FormulaName", Type.GetType("System.String"))
                    .Add("ChargeValue", Type.GetType("System.String"))
                    .Add("ChargeOn", Type.GetType("System.String"))
                    .Add("Netvalue", Type.GetType("System.String"))
                End With

                dtblCharges.TableName = "Charges"
                dstPOProductsSchema.Tables.Add(dtblCharges)

                With dtblDelivery.Columns
                    .Add("ProductID", Type.GetType("System.String"))
                    .Add("PurchaseOrderProductID", Type.GetType("System.String"))
                    .Add("PurchaseOrderID", Type.GetType("System.String"))
                    .Add("DeliveryToID", Type.GetType("System.String"))
                    .Add("DeliveryToName", Type.GetType("System.String"))
                    ' DeliveryDate and DeliveryDate_OLD are the only DateTime columns. A value
                    ' assigned to them must convert to a date, or the assignment throws.
                    .Add("DeliveryDate", Type.GetType("System.DateTime"))
                    .Add("Quantity", Type.GetType("System.String"))
                    .Add("FQty", Type.GetType("System.String"))
                    .Add("NetQuantity", Type.GetType("System.String"))
                    .Add("BasicPrice", Type.GetType("System.String"))
                    .Add("Description", Type.GetType("System.String"))
                    .Add("StandardID", Type.GetType("System.String"))
                    .Add("TaxForm", Type.GetType("System.String"))
                    .Add("BrandID", Type.GetType("System.String"))
                    .Add("DeliveryToID_OLD", Type.GetType("System.String"))
                    .Add("DeliveryDate_OLD", Type.GetType("System.DateTime"))
                    .Add("Quantity_OLD", Type.GetType("System.String"))
                    .Add("UOM", Type.GetType("System.String"))
                    .Add("IndentID", Type.GetType("System.String"))
                    .Add("IndentQty", Type.GetType("System.String"))


                End With
                ' The table name must stay Delivery to match OpenOrder's lookup.
                dtblDelivery.TableName = "Delivery"
                dstPOProductsSchema.Tables.Add(dtblDelivery)

            End If
            ' This call is outside the Count check, so it runs whenever the schema step does not
            ' throw.
            dstPOProductsDetailChargeSchemaRS = AddRowtoDataTable1(dstPOProductsSchema, dstPO)
        Catch ExceptionObj As Exception
            MsgBox(ExceptionObj.Message)
            ex = ExceptionObj          ''Set the Exception object for Throwing from Business Layer to Presentation Layer
        End Try
        If Not ex Is Nothing Then
            ' Same wrapping as the other methods: the message, class name and failing method name.
            Throw New ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
        Return dstPOProductsDetailChargeSchemaRS
    End Function

    'Add Product Detail to Product Details Table
    Public Function AddRowtoDataTable(ByVal dstPOProductSchema As DataSet, ByVal dstPO As DataSet) As DataSet
        Dim dstPOProductsSchema As DataSet
        Dim dttProduct As DataTable
        Dim drProduct As DataRow
        Dim dvInqProduct As DataRowView
        Dim count As Integer
        Dim ex As Exception = Nothing
        Try
            ' On the path through POProductSchemaRS the table is still empty, so this block is
            ' passed over.
            If dstPOProductSchema.Tables("POProductsImageRs").DefaultView.Count > 0 Then
                dstPOProductSchema.Tables("POProductsImageRs").DefaultView.RowFilter = ""
                dstPOProductSchema.Tables("POProductsImageRs").DefaultView.RowFilter = " ProductID = '" & dstPO.Tables(1).DefaultView.Item(0).Item("ProductID") & "' "
            End If

            If dstPO.Tables("POProduct").DefaultView.Count > 0 Then
                ' The loop reads the default view, so any Sort or RowFilter the caller set on
                ' POProduct decides which rows are copied and in what order.
                For count = 0 To dstPO.Tables("POProduct").DefaultView.Count - 1
                    dstPOProductSchema.Tables("POProductsImageRs").DefaultView.RowFilter = ""
                    dvInqProduct = dstPO.Tables("POProduct").DefaultView.Item(count)
                    ' StandardID goes into the view filter only when it is set, so a null standard
                    ' is matched on product and order alone.
                    If Not IsDBNull(dvInqProduct("StandardID")) Then
                        dstPOProductSchema.Tables("POProductsImageRs").DefaultView.RowFilter = " ProductID = '" & dvInqProduct("ProductID") & "' AND StandardID = '" & dvInqProduct("StandardID") & "'  AND PurchaseOrderID = '" & dvInqProduct("PurchaseOrderID") & "' "
                    Else
                        dstPOProductSchema.Tables("POProductsImageRs").DefaultView.RowFilter = " ProductID = '" & dvInqProduct("ProductID") & "' AND PurchaseOrderID = '" & dvInqProduct("PurchaseOrderID") & "' "
                    End If

                    ' NewRow gives a detached row with the table's columns. It becomes part of the
                    ' table only at Rows.Add.
                    drProduct = dstPOProductSchema.Tables("POProductsImageRs").NewRow
                    drProduct.Item("QuotationID") = dvInqProduct("QuotationID")
                    ' QtnNumber and QuotationID are DBNull for lines with no quotation, and DBNull
                    ' is stored as it is.
                    drProduct.Item("QuotationNo") = dvInqProduct("QtnNumber")
                    drProduct.Item("ProductID") = dvInqProduct("ProductID")
                    drProduct.Item("ProductCode") = dvInqProduct("ProductCode")
                    drProduct.Item("ProductName") = dvInqProduct("ProductName")
                    drProduct.Item("OldCode") = dvInqProduct("OldCode")
                    drProduct.Item("UnitID") = dvInqProduct("UnitID")
                    drProduct.Item("UnitName") = dvInqProduct("UnitName")
                    drProduct.Item("StandardID") = dvInqProduct("StandardID")
                    drProduct.Item("StandardName") = dvInqProduct("StandardName")
                    drProduct.Item("BasicPrice") = dvInqProduct("BasicPrice")
                    drProduct.Item("LandedCost") = dvInqProduct("LandedCost")
                    drProduct.Item("Status") = dvInqProduct("Status")
                    drProduct.Item("PurchaseOrderID") = dvInqProduct("PurchaseOrderID")
                    drProduct.Item("Quantity") = dvInqProduct("Quantity")
                    drProduct.Item("FQty") = dvInqProduct("FQty")
                    drProduct.Item("POProductID") = dvInqProduct("PurchaseOrderProductID")
                    drProduct.Item("IsAmmend") = dvInqProduct("IsAmended")

                    ' A null RefId leaves the column at its default DBNull.
                    If Not IsDBNull(dvInqProduct("RefId")) = True Then
                        drProduct.Item("RefId") = dvInqProduct("RefId")
                    End If

                    drProduct.Item("Description") = dvInqProduct("Description")
                    drProduct.Item("TaxForm") = dvInqProduct("TaxForm")
                    drProduct.Item("BrandID") = dvInqProduct("BrandID")

                    ' Each POProduct row adds exactly one row here, whatever the view filter
                    ' shows. A line that POProduct lists once per indent is therefore copied once
                    ' per indent.
                    dstPOProductSchema.Tables("POProductsImageRs").Rows.Add(drProduct)
                    ' The filter is cleared so the next iteration, and the caller, see the whole
                    ' table.
                    dstPOProductSchema.Tables("POProductsImageRs").DefaultView.RowFilter = ""

                    dvInqProduct = Nothing
                Next
            End If
            ' No new DataSet is built; the caller's own DataSet now holds the added rows.
            dstPOProductsSchema = dstPOProductSchema
        Catch ExceptionObj As Exception
            MsgBox(ExceptionObj.Message)
            ex = ExceptionObj           ''Set the Exception object for Throwing from Business Layer to Presentation Layer
        End Try
        If Not ex Is Nothing Then       ''Throwing the Exception from Business Layer to
            ' Same wrapping as the other methods: the message, class name and failing method name,
            ' with no inner exception.
            Throw New ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
        Return dstPOProductsSchema
    End Function


End Class
