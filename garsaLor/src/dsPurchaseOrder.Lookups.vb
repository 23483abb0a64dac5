Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class dsPurchaseOrder

    ''' <summary>
    ''' Appends rows to the Details, Delivery and Charges tables of dstDetailsCharges from an
    ''' existing purchase order in dstPO. Rows are read through each source table's DefaultView, so
    ''' any RowFilter or Sort already set on those views decides which rows are copied and in what
    ''' order. Each POProduct row yields one Details row and one Delivery row, and each
    ''' POProductsCharge row yields one Charges row.
    ''' </summary>
    Function AddRowtoDataTable1(ByVal dstDetailsCharges As DataSet, ByVal dstPO As DataSet) As DataSet
        Dim objAdmin As New dsMiscelleanous
        Dim objException As Exception = Nothing
        Dim intIncr As Integer
        Dim drv As DataRowView
        Dim rwDetails, rwDelivery, rwCharges As DataRow
        Dim dst As DataSet

        'Fill ProductDetailsTab
        If dstPO.Tables("POProduct").DefaultView.Count > 0 Then
            ' The filtered views below have no effect on the rows added later. All three
            ' RowFilters are cleared again before the copy loops, so the views show every row
            ' afterwards.
            If dstDetailsCharges.Tables("Details").DefaultView.Count > 0 Then
                dstDetailsCharges.Tables("Details").DefaultView.RowFilter = ""
                dstDetailsCharges.Tables("Details").DefaultView.RowFilter = " DetailProductID = '" & dstPO.Tables("POProduct").DefaultView(0).Item("ProductID") & "' "
                If dstDetailsCharges.Tables("Details").DefaultView.Count > 0 Then
                End If
                If dstDetailsCharges.Tables("Delivery").DefaultView.Count > 0 Then
                    dstDetailsCharges.Tables("Delivery").DefaultView.RowFilter = ""
                    dstDetailsCharges.Tables("Delivery").DefaultView.RowFilter = " ProductID = '" & dstPO.Tables("POProduct").DefaultView(0).Item("ProductID") & "' "
                    If dstDetailsCharges.Tables("Delivery").DefaultView.Count > 0 Then
                    End If
                End If
                If dstDetailsCharges.Tables("Charges").DefaultView.Count > 0 Then
                    dstDetailsCharges.Tables("Charges").DefaultView.RowFilter = ""
                    dstDetailsCharges.Tables("Charges").DefaultView.RowFilter = " ProductID = '" & dstPO.Tables("Charges").DefaultView(0).Item("ProductID") & "'"
                    If dstDetailsCharges.Tables("Charges").DefaultView.Count > 0 Then
                    End If
                End If
                ' The filters are reset here so callers that read the DefaultViews of the returned
                ' DataSet see all rows, not just those of the first product.
                dstDetailsCharges.Tables("Details").DefaultView.RowFilter = ""
                dstDetailsCharges.Tables("Delivery").DefaultView.RowFilter = ""
                dstDetailsCharges.Tables("Charges").DefaultView.RowFilter = ""
            End If

            ' Example: a POProduct view of three rows adds three Details rows and three Delivery
            ' rows. They are added in view order, and each takes its product's ID, price and
            ' delivery data.
            If dstPO.Tables("POProduct").DefaultView.Count > 0 Then
                For intIncr = 0 To dstPO.Tables("POProduct").DefaultView.Count - 1
                    rwDetails = dstDetailsCharges.Tables("Details").NewRow
                    drv = dstPO.Tables("POProduct").DefaultView.Item(intIncr)
                    rwDetails("DetailProductID") = drv.Item("ProductID")
                    rwDetails("DetailProductName") = drv.Item("ProductName")
                    ' Column names differ between source and target: BasicPrice goes into Price
                    ' and LandedCost into NetPrice. Description is copied as is here, so it may
                    ' stay DBNull in Details.
                    rwDetails("Price") = drv.Item("BasicPrice")
                    rwDetails("Description") = drv.Item("Description")
                    rwDetails("NetPrice") = drv.Item("LandedCost")
                    rwDetails("PurchaseOrderID") = drv.Item("PurchaseOrderID")
                    rwDetails("StandardID") = drv.Item("StandardID")
                    dstDetailsCharges.Tables("Details").Rows.Add(rwDetails)

                    ' The Delivery row holds the per-product delivery line: where, when and how
                    ' much. It also carries the price, tax form, brand, unit and indent links
                    ' taken from the same source row.
                    rwDelivery = dstDetailsCharges.Tables("Delivery").NewRow
                    rwDelivery("ProductID") = drv.Item("ProductID")
                    rwDelivery("PurchaseOrderProductID") = drv.Item("PurchaseOrderProductID")
                    rwDelivery("DeliveryToID") = drv.Item("DeliveryToID")
                    rwDelivery("DeliveryToName") = drv.Item("LocationName")
                    rwDelivery("DeliveryDate") = drv.Item("DeliveryDate")
                    rwDelivery("Quantity") = drv.Item("Quantity")
                    rwDelivery("FQty") = drv.Item("FQty")
                    rwDelivery("BasicPrice") = drv.Item("BasicPrice")
                    ' Unlike Details, a DBNull Description is stored in Delivery as an empty
                    ' string.
                    If IsDBNull(drv.Item("Description")) Then
                        rwDelivery("Description") = ""
                    Else
                        rwDelivery("Description") = drv.Item("Description")
                    End If
                    rwDelivery("PurchaseOrderID") = drv.Item("PurchaseOrderID")
                    rwDelivery("PurchaseOrderProductID") = drv.Item("PurchaseOrderProductID")
                    ' Concatenating with "" turns DBNull or Nothing into "", so this one test
                    ' covers both null and empty StandardID values. In that case the constant GUID
                    ' text is stored; otherwise the value is stored as a string.
                    If drv.Item("StandardID") & "" = "" Then
                        rwDelivery("StandardID") = "00000000-0000-0000-0000-000000000000"
                    Else
                        rwDelivery("StandardID") = drv.Item("StandardID") & ""
                    End If
                    rwDelivery("TaxForm") = drv.Item("TaxForm")
                    rwDelivery("BrandID") = drv.Item("BrandID")
                    ' The _OLD columns start with the same delivery location, date and quantity as
                    ' the current columns. This keeps a copy of the loaded values alongside
                    ' whatever the current columns later become.
                    rwDelivery("DeliveryToID_OLD") = drv.Item("DeliveryToID")
                    rwDelivery("DeliveryDate_OLD") = drv.Item("DeliveryDate")
                    rwDelivery("Quantity_OLD") = drv.Item("Quantity")
                    rwDelivery("UOM") = drv.Item("UOM")
                    rwDelivery("IndentID") = drv.Item("IndentID")
                    rwDelivery("IndentQty") = drv.Item("IndentQty")
                    dstDetailsCharges.Tables("Delivery").Rows.Add(rwDelivery)
                    drv = Nothing
                Next
            End If
        End If

        ' Charges are copied independently of the POProduct block above, so charge rows are added
        ' even when POProduct has no rows.
        If dstPO.Tables("POProductsCharge").DefaultView.Count > 0 Then
            For intIncr = 0 To dstPO.Tables("POProductsCharge").DefaultView.Count - 1
                rwCharges = dstDetailsCharges.Tables("Charges").NewRow
                drv = dstPO.Tables("POProductsCharge").DefaultView.Item(intIncr)
                rwCharges("ProductID") = drv.Item("ProductID")
                rwCharges("PurchaseOrderID") = drv.Item("PurchaseOrderID")
                ' Several target columns are renamed. PurchaseOrderProductChargeID goes into
                ' POProductChargeID, PurchaseChargeID into ChargeID, Basis into ChargeBasis and
                ' IsAdd into Effect.
                rwCharges("POProductChargeID") = drv.Item("PurchaseOrderProductChargeID")
                rwCharges("ProductName") = drv.Item("ProductName")
                rwCharges("ChargeID") = drv.Item("PurchaseChargeID")
                rwCharges("ChargeName") = drv.Item("ChargeName")
                rwCharges("Sr_no") = drv.Item("Sr_no")
                rwCharges("ChargeBasis") = drv.Item("Basis")
                rwCharges("Effect") = drv.Item("IsAdd")
                rwCharges("FormulaID") = drv.Item("PurchaseChargeFormulaID")
                rwCharges("FormulaName") = drv.Item("FormulaName")
                ' The source's ChargeRate lands in ChargeValue, and the source's ChargeValue lands
                ' in Netvalue. The same name therefore means different things in the two tables.
                rwCharges("ChargeValue") = drv.Item("ChargeRate")
                rwCharges("ChargeOn") = drv.Item("ChargeOn")
                rwCharges("Netvalue") = drv.Item("ChargeValue")
                ' Same null-or-empty test as for Delivery. The non-empty branch copies the raw
                ' value rather than its string form.
                If drv.Item("StandardID") & "" = "" Then
                    rwCharges("StandardID") = "00000000-0000-0000-0000-000000000000"
                Else
                    rwCharges("StandardID") = drv.Item("StandardID")
                End If
                drv = Nothing
                dstDetailsCharges.Tables("Charges").Rows.Add(rwCharges)

            Next
        End If

        ' dst refers to the same DataSet object that was passed in, so the caller's
        ' dstDetailsCharges already holds the new rows, in the Added row state.
        dst = dstDetailsCharges

        If Not objException Is Nothing Then
            Dim strMessage() As String = New String() {objException.Message, vbCrLf, TypeName(Me), ":", objException.TargetSite.Name}
            Throw New ApplicationException(String.Concat(strMessage))
        End If
        objException = Nothing

        Return dst
    End Function


    ''' <summary>
    ''' Looks up the product type of one product by joining Product to ProductType. It returns a
    ''' DataSet whose single table holds ProductTypeID, as text, and the type's Code as TypeCode. An
    ''' unknown product ID gives an empty table.
    ''' </summary>
    Function GetProdType(ByVal StrProductID As String) As DataSet
        Dim dbAccessSys As New DataBaseAccessSystem
        Dim dbComm As New SqlCommand
        Dim dsAdp As New SqlDataAdapter
        Dim dstResult As New DataSet
        Dim dst As DataSet
        ' The connection comes from DataBaseAccessSystem and is closed below only if it is found
        ' open. SqlDataAdapter.Fill opens a closed connection itself and closes it again when
        ' done.
        Dim dbConn As SqlClient.SqlConnection = dbAccessSys.dbConnection
        Dim objException As Exception = Nothing

        Try
            Dim strSQLQuery As String
            strSQLQuery = " SELECT cast(ProductType.ProductTypeID as varchar(50)) as ProductTypeID, ProductType.Code as TypeCode FROM Product INNER JOIN ProductType ON Product.ProductTypeID = ProductType.ProductTypeID" _
                    & " where productid = @ProductID "
            With dbComm
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dbConn
                ' A Nothing product ID is passed as an empty string, so the parameter always has a
                ' value. The query then simply matches no product.
                .Parameters.AddWithValue("@ProductID", If(StrProductID, ""))

                If Not IsNothing(dbComm.Connection) Then
                    dsAdp.SelectCommand = dbComm
                    dsAdp.Fill(dstResult)
                End If
            End With
            dst = dstResult
        Catch ex As Exception
            objException = ex
        End Try

        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccessSys = Nothing
        If Not objException Is Nothing Then
            ' The new message is the original message, a line break, this class's type name, a
            ' colon and the name of the method that threw. Only this text is passed on.
            Dim strMessage() As String = New String() {objException.Message, vbCrLf, TypeName(Me), ":", objException.TargetSite.Name}
            Throw New ApplicationException(String.Concat(strMessage))
        End If
        objException = Nothing

        Return dst
    End Function

    ''' <summary>
    ''' Runs two queries on one command and adapter, filling two tables of one DataSet. The
    ''' BasicPrice table holds quantity, basic price and landed cost from QuotationProduct for the
    ''' product. The RsCQCQtnID table holds the product's CQC-to-quotation links.
    ''' </summary>
    Function GetStandard(ByVal StrProductID As String, ByVal StrQuotaionID As String) As DataSet
        Dim dbAccessSys As New DataBaseAccessSystem
        Dim dbComm As New SqlCommand
        Dim dsAdp As New SqlDataAdapter
        Dim dstResult As New DataSet
        Dim dstPG As DataSet
        Dim dbConn As SqlClient.SqlConnection = dbAccessSys.dbConnection
        Dim objException As Exception = Nothing

        Try
            Dim strSQLQuery As String
            ' The column Qauntity is aliased to Quantity, so callers read it as Quantity.
            strSQLQuery = " Select Qauntity as Quantity, BasicPrice, LandedCost from QuotationProduct "
            strSQLQuery = strSQLQuery & " where QuotationProduct.ProductID = @ProductID"
            dbComm.Parameters.AddWithValue("@ProductID", If(StrProductID, ""))

            ' With an empty quotation ID the price rows of every quotation for the product are
            ' returned. Otherwise only that quotation's row is returned.
            If StrQuotaionID <> "" Then
                strSQLQuery = strSQLQuery & " And QuotationProduct.QuotationID = @QuotationID"
                dbComm.Parameters.AddWithValue("@QuotationID", StrQuotaionID)
            End If

            With dbComm
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dbConn

                If Not IsNothing(dbComm.Connection) Then
                    dsAdp.SelectCommand = dbComm
                    ' Naming the target table keeps this result separate from the second query's
                    ' result in the same DataSet.
                    dsAdp.Fill(dstResult, "BasicPrice")
                End If
            End With
            '==============for CQCNOs=======================

            strSQLQuery = " SELECT cast(ProductCQC.PurchaseCQCID as varchar(50)) AS PurchaseCQCID, cast(ProductCQC.ProductID as varchar(50)) as ProductID, cast(ProductCQCQuotation.ProductCQCQuotationID as varchar(50)) as ProductCQCQuotationID, "
            strSQLQuery = strSQLQuery & " cast(ProductCQCQuotation.QuotationProductID as varchar(50)) as QuotationProductID"
            strSQLQuery = strSQLQuery & " FROM ProductCQC INNER JOIN"
            strSQLQuery = strSQLQuery & " ProductCQCQuotation ON ProductCQC.PurchaseCQCID = ProductCQCQuotation.ProductCQCID"
            strSQLQuery = strSQLQuery & " Where ProductCQC.ProductID = @ProductID"
            ' The parameters are cleared before the second query, so a @QuotationID added above is
            ' not carried over. @ProductID is then added again.
            dbComm.Parameters.Clear()
            dbComm.Parameters.AddWithValue("@ProductID", If(StrProductID, ""))

            With dbComm
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dbConn

                If Not IsNothing(dbComm.Connection) Then
                    dsAdp.SelectCommand = dbComm
                    dsAdp.Fill(dstResult, "RsCQCQtnID")
                End If
            End With
        Catch ex As Exception
            objException = ex
        End Try

        ' dstPG is set after the Try, so the DataSet is returned even if only the first fill ran.
        ' If anything failed, however, the throw below comes first.
        dstPG = dstResult
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()

        End If
        dbConn = Nothing
        dbAccessSys = Nothing

        If Not objException Is Nothing Then
            Dim strMessage() As String = New String() {objException.Message, vbCrLf, TypeName(Me), ":", objException.TargetSite.Name}
            Throw New ApplicationException(String.Concat(strMessage))
        End If
        objException = Nothing

        Return dstPG
    End Function

    'Use this function to get datatable of product details for orderbased PO
    Function GetProduct(ByVal StrProductTypeID As String, ByVal StrQuotaionID As String) As DataSet
        Dim dbAccessSys As New DataBaseAccessSystem
        Dim dbComm As New SqlCommand
        Dim dsAdp As New SqlDataAdapter
        Dim dstResult As New DataSet
        Dim dstPG As DataSet
        Dim dbConn As SqlClient.SqlConnection = dbAccessSys.dbConnection
        Dim objException As Exception = Nothing

        Try
            Dim strSQLQuery As String
            strSQLQuery = " SELECT  Product.Name As ProductName,cast(QuotationProduct.ProductID as varchar(50)) as ProductID, "
            strSQLQuery = strSQLQuery & " Product.OldCode, Product.Code As ProductCode,"
            ' Code is joined twice: once on Product.PoUOM for the unit and once, as Code_1, on
            ' QuotationProduct.FormID for the tax name. Both are inner joins, so a product missing
            ' either code is left out.
            strSQLQuery = strSQLQuery & " Code.Name AS UnitName,cast(Code.CodeID as varchar(50)) As UnitID, "
            strSQLQuery = strSQLQuery & " Code.Code AS UnitCode,QuotationProduct.FormID, "
            strSQLQuery = strSQLQuery & " Code_1.Name as TaxName,Quotation.QuotationID, "
            strSQLQuery = strSQLQuery & " ProductMaterial.IsStandardRequired"
            strSQLQuery = strSQLQuery & " FROM Quotation INNER JOIN"
            strSQLQuery = strSQLQuery & " QuotationProduct ON Quotation.QuotationID = QuotationProduct.QuotationID "
            strSQLQuery = strSQLQuery & " INNER JOIN Product"
            strSQLQuery = strSQLQuery & " ON QuotationProduct.ProductID = Product.ProductID INNER JOIN"
            strSQLQuery = strSQLQuery & " Code ON Product.PoUOM = Code.CodeID"
            strSQLQuery = strSQLQuery & " INNER JOIN Code Code_1 ON QuotationProduct.FormID = Code_1.CodeID"
            ' The inner join to ProductMaterial drops products that have no ProductMaterial row.
            strSQLQuery = strSQLQuery & " INNER JOIN ProductMaterial ON Product.ProductID = ProductMaterial.ProductID"

            If Trim(StrQuotaionID) <> "" Then
                strSQLQuery = strSQLQuery & " where Quotation.QuotationID = @QuotationID"
                dbComm.Parameters.AddWithValue("@QuotationID", StrQuotaionID)
            End If
            If Trim(StrProductTypeID) <> "" Then
                ' The product type is matched with LIKE, so wildcard characters in
                ' StrProductTypeID widen the match.
                strSQLQuery = strSQLQuery & " And Product.ProductTypeId  like @ProductTypeID"
                dbComm.Parameters.AddWithValue("@ProductTypeID", StrProductTypeID)
            End If
            strSQLQuery = strSQLQuery & " Order By Product.Name"
            With dbComm
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dbConn

                If Not IsNothing(dbComm.Connection) Then
                    dsAdp.SelectCommand = dbComm
                    dsAdp.Fill(dstResult, "CQCProduct")
                End If
            End With

            strSQLQuery = " SELECT cast(Quotation.QuotationID as varchar(50)) as QuotationID, cast(QuotationProduct.QuotationProductID as varchar(50)) as QuotationProductID,cast(QuotationProduct.ProductID as varchar(50)) as ProductID,cast(QuotationProduct.StandardID as varchar(50)) as StandardID, QuotationProduct.BasicPrice, "
            strSQLQuery = strSQLQuery & " QuotationProduct.Qauntity as Quantity, QuotationProduct.LandedCost,cast(QuotationProductCharge.QuotationProductChargeID as varchar(50)) as QuotationProductChargeID,cast(QuotationProductCharge.PurchaseChargeID as varchar(50)) as PurchaseChargeID, "
            strSQLQuery = strSQLQuery & " QuotationProductCharge.PurchaseChargePosition, cast(QuotationProductCharge.PurchaseChargeFormulaID as varchar(50)) as PurchaseChargeFormulaID, "
            strSQLQuery = strSQLQuery & " QuotationProductCharge.ChargeRate, QuotationProductCharge.ChargeOn, QuotationProductCharge.ChargeValue, "
            strSQLQuery = strSQLQuery & " PurchaseCharge.Code As ChargeCode, PurchaseCharge.Name As ChargeName, PurchaseCharge.Basis, PurchaseCharge.IsAdd, "
            strSQLQuery = strSQLQuery & " PurchaseChargeFormula.Code AS FormulaCode, PurchaseChargeFormula.Name AS FormulaName "
            strSQLQuery = strSQLQuery & " FROM Quotation INNER JOIN "
            ' The charge, charge master and formula tables are LEFT OUTER joins. A quotation
            ' product with no charges still appears once, with NULL in all charge columns. A
            ' product with two charges appears twice.
            strSQLQuery = strSQLQuery & " QuotationProduct ON Quotation.QuotationID = QuotationProduct.QuotationID LEFT OUTER JOIN "
            strSQLQuery = strSQLQuery & " QuotationProductCharge ON QuotationProduct.QuotationProductID = QuotationProductCharge.QuotationProductID LEFT OUTER JOIN "
            strSQLQuery = strSQLQuery & " PurchaseCharge ON QuotationProductCharge.PurchaseChargeID = PurchaseCharge.PurchaseChargeID LEFT OUTER JOIN "
            strSQLQuery = strSQLQuery & " PurchaseChargeFormula ON "
            strSQLQuery = strSQLQuery & " QuotationProductCharge.PurchaseChargeFormulaID = PurchaseChargeFormula.PurchaseChargeFormulaID "
            strSQLQuery = strSQLQuery & " where Quotation.QuotationID = @QuotationID "
            dbComm.Parameters.Clear()
            ' An empty or blank quotation ID is sent as DBNull. A comparison with NULL is never
            ' true in SQL, so QuoDetails is then filled with no rows. CObj gives both branches of
            ' If the common type Object.
            dbComm.Parameters.AddWithValue("@QuotationID", If(Trim(StrQuotaionID) <> "", CObj(StrQuotaionID), DBNull.Value))
            With dbComm
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dbConn

                If Not IsNothing(dbComm.Connection) Then
                    dsAdp.SelectCommand = dbComm
                    dsAdp.Fill(dstResult, "QuoDetails")
                End If
            End With

            Dim dst As New DataSet()
            'get the schema
            dst = QuoProductSchemaRS(dstResult)
            ' Copy is needed because a DataTable can belong to only one DataSet at a time. Adding
            ' the original table from dst would throw.
            dstResult.Tables.Add(dst.Tables("QuoProducts").Copy)

        Catch ex As Exception
            objException = ex
        End Try

        dstPG = dstResult
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()

        End If
        dbConn = Nothing
        dbAccessSys = Nothing

        If Not objException Is Nothing Then
            Dim strMessage() As String = New String() {objException.Message, vbCrLf, TypeName(Me), ":", objException.TargetSite.Name}
            Throw New ApplicationException(String.Concat(strMessage))
        End If
        objException = Nothing

        Return dstPG
    End Function

    'Use this function to get datatable of quotations for selecting quotationno in order number in purchase order
    Function GetQuotation(ByVal StrProductTypeID As String, ByVal StrSupplierID As String, ByVal gdtLogindate As Date, ByVal strLocationID As String) As DataSet
        Dim dbAccessSys As New DataBaseAccessSystem
        Dim dbComm As New SqlCommand
        Dim dsAdp As New SqlDataAdapter
        Dim dstResult As New DataSet
        Dim dstPG As DataSet
        Dim dbConn As SqlClient.SqlConnection = dbAccessSys.dbConnection
        Dim objException As Exception = Nothing
        Dim objAdmin As New dsMiscelleanous

        Dim objsec As New dsMiscelleanous

        Try
            Dim strSQLQuery As String
            ' DISTINCT is needed because the joins to QuotationProduct and Product give one row
            ' per product. Without it a quotation with five products would be listed five times.
            strSQLQuery = " SELECT DISTINCT cast(Quotation.QuotationID as varchar(50)) as QuotationID,cast(Quotation.DocumentID as varchar(50)) as DocumentID, Document.UserDocumentNumber As QuotationNo"
            strSQLQuery = strSQLQuery & " FROM Quotation INNER JOIN"
            strSQLQuery = strSQLQuery & " Document ON Quotation.DocumentID = Document.DocumentID INNER JOIN"
            strSQLQuery = strSQLQuery & " QuotationProduct ON Quotation.QuotationID = QuotationProduct.QuotationID INNER JOIN"
            strSQLQuery = strSQLQuery & " Product ON QuotationProduct.ProductID = Product.ProductID "

            If StrSupplierID <> "" Then
                strSQLQuery = strSQLQuery & " where Quotation.VendorID = @SupplierID "
                dbComm.Parameters.AddWithValue("@SupplierID", StrSupplierID)
            End If
            ' Only the date part of the login date is compared. A quotation valid up to that very
            ' day, or with no end date, is still included.
            strSQLQuery = strSQLQuery & " And (Quotation.ValidUptoDate >= @LoginDate OR Quotation.ValidUptoDate IS NULL)"
            dbComm.Parameters.AddWithValue("@LoginDate", gdtLogindate.Date)
            ' 'Null' here is the text value, not SQL NULL. A row whose Status is SQL NULL is also
            ' excluded, because NOT IN yields unknown for NULL.
            strSQLQuery = strSQLQuery & " and Quotation.Status NOT IN('Null', 'Closed') "

            If Trim(StrProductTypeID) <> "" Then
                strSQLQuery = strSQLQuery & " And Product.ProductTypeID like @ProductTypeID"
                dbComm.Parameters.AddWithValue("@ProductTypeID", StrProductTypeID)
            End If
            ' getParameterValue("ViewAllLocation") decides the scope. Any value other than "Y"
            ' limits the list to documents of strLocationID, with Nothing treated as an empty
            ' string.
            If objsec.getParameterValue("ViewAllLocation") <> "Y" Then
                strSQLQuery = strSQLQuery & " And Document.LocationID = @LocationID"
                dbComm.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End If
            ' ORDER BY can use the select-list alias, so the list is sorted by the user document
            ' number.
            strSQLQuery = strSQLQuery & " Order By QuotationNo"

            With dbComm
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dbConn

                If Not IsNothing(dbComm.Connection) Then
                    dsAdp.SelectCommand = dbComm
                    dsAdp.Fill(dstResult, "CQCProduct")
                End If
            End With

        Catch ex As Exception
            objException = ex
        End Try

        dstPG = dstResult
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()

        End If
        dbConn = Nothing
        dbAccessSys = Nothing

        If Not objException Is Nothing Then
            Dim strMessage() As String = New String() {objException.Message, vbCrLf, TypeName(Me), ":", objException.TargetSite.Name}
            Throw New ApplicationException(String.Concat(strMessage))
        End If

        objException = Nothing

        Return dstPG
    End Function

    ''' <summary>
    ''' Returns purchase orders of document type 'PO' for one company, line of business and
    ''' location, with their document, definition, transport and supplier details, sorted by
    ''' document number. The inner joins leave out any order lacking a definition, transport or
    ''' supplier row.
    ''' </summary>
    Function CheckUniqueRecord(ByVal strCompanyID As String, ByVal strLobID As String, ByVal strLocationID As String, ByVal strFilter As String) As DataSet
        Dim dbAccessSys As New DataBaseAccessSystem
        Dim dbComm As New SqlCommand
        Dim dsAdp As New SqlDataAdapter
        Dim dstResult As New DataSet
        Dim dst As DataSet
        Dim objAdmin As New dsMiscelleanous
        Dim strSQLQuery As String
        Dim dbConn As SqlClient.SqlConnection = dbAccessSys.dbConnection
        Dim objException As Exception = Nothing
        Try
            strSQLQuery = ""

            strSQLQuery = strSQLQuery & " SELECT     cast(PurchaseOrder.PurchaseOrderID as varchar(50)) as PurchaseOrderID,cast( PurchaseOrder.DocumentID as varchar(50)) as DocumentID, cast(PurchaseOrder.PurchaseOrderDefinationID as varchar(50)) as PurchaseOrderDefinationID, PurchaseOrder.AmendmentNo,"
            strSQLQuery = strSQLQuery & " cast(PurchaseOrder.AccountID as varchar(50)) as AccountID, cast(PurchaseOrder.TransportID as varchar(50)) as TransportID, PurchaseOrder.PaymentTerms, PurchaseOrder.DeliveryInstructions,"
            strSQLQuery = strSQLQuery & " PurchaseOrder.SpecialInstructions, PurchaseOrder.CreditDays, PurchaseOrder.AcknowledgementNo AS AckNo,"
            strSQLQuery = strSQLQuery & " PurchaseOrder.AcknowledgementDate AS AckDate, PurchaseOrder.AcknowledgementRemarks AS AckRemarks, PurchaseOrder.ValidFromDate,"
            ' UserDocumentNumber is selected twice, the second time as Expr1, so callers may read
            ' either column.
            strSQLQuery = strSQLQuery & " PurchaseOrder.ValidUptodate, PurchaseOrder.Status AS POStatus, Document.UserDocumentNumber, Document.UserDocumentNumber AS Expr1,"
            strSQLQuery = strSQLQuery & " Document.DocumentNumber AS OrderNumber, Document.DocumentDate AS OrderDate, PurchaseOrderDefination.Name AS OrderDefinition,"
            strSQLQuery = strSQLQuery & " cast(comSuppMstr.SupplierID as varchar(50)) as SupplierID, comSuppMstr.SupplierCode AS VendorCode, comSuppMstr.SupplierName AS VendorName,"
            strSQLQuery = strSQLQuery & " Transport.Code AS TransportCode, Transport.Name AS TransportName"
            strSQLQuery = strSQLQuery & " FROM         PurchaseOrder INNER JOIN"
            strSQLQuery = strSQLQuery & " Document ON PurchaseOrder.DocumentID = Document.DocumentID INNER JOIN"
            strSQLQuery = strSQLQuery & " PurchaseOrderDefination ON PurchaseOrder.PurchaseOrderDefinationID = PurchaseOrderDefination.PurchaseOrderDefinationID INNER JOIN"
            strSQLQuery = strSQLQuery & " Transport ON PurchaseOrder.TransportID = Transport.TransportID INNER JOIN"
            strSQLQuery = strSQLQuery & " comSuppMstr ON PurchaseOrder.AccountID = comSuppMstr.SupplierID "
            strSQLQuery = strSQLQuery & " WHERE (Document.CompanyID = @CompanyID) And Document.LocationID = @LocationID"
            strSQLQuery = strSQLQuery & " And Document.LOBID = @LobID  And Document.DocumentType = 'PO' "
            ' Each Nothing argument becomes an empty string, so all three parameters always carry
            ' a value.
            dbComm.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            dbComm.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            dbComm.Parameters.AddWithValue("@LobID", If(strLobID, ""))
            ' strFilter is appended as raw SQL after AND. It must be a complete condition written
            ' against the table names used in this query. A blank or whitespace filter adds
            ' nothing.
            If Trim(strFilter) <> "" Then

                strSQLQuery = strSQLQuery & " AND " & strFilter

            End If
            strSQLQuery = strSQLQuery & " Order by OrderNumber"

            With dbComm
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dbConn

                If Not IsNothing(dbComm.Connection) Then
                    dsAdp.SelectCommand = dbComm

                    ' Rows land in a table named Unique. An empty table means no order in this
                    ' company, line of business and location meets the filter.
                    dsAdp.Fill(dstResult, "Unique")

                End If
            End With
        Catch ex As Exception
            objException = ex
        End Try
        ' dst takes the DataSet even when the fill failed, but in that case the exception is
        ' rethrown before it is returned.
        dst = dstResult
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccessSys = Nothing

        If Not objException Is Nothing Then
            Dim strMessage() As String = New String() {objException.Message, vbCrLf, TypeName(Me), ":", objException.TargetSite.Name}
            Throw New ApplicationException(String.Concat(strMessage))
        End If
        objException = Nothing
        Return dst
    End Function

End Class
