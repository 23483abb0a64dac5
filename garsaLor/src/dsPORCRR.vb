''' <summary>
''' Reads purchasing master data and open purchasing documents into DataSets, and writes purchase
''' orders. Most readers take a connection from DataBaseAccessSystem, build SQL text with single
''' quotes doubled, and fill named tables. They then close the connection. On any error they rethrow
''' an ApplicationException that carries the message, the class name and the failing method.
''' InsertData hands off to InsertPoData, which runs one ReadCommitted transaction. In it,
''' SaveDocument writes the Document row and UpdatePOQty raises the ordered quantity on indent
''' lines. ProductScheduleSchema and AddRowtoDataTable build and empty the client-side product and
''' schedule tables.
''' </summary>
Public Class dsPORCRR
    ''' <summary>
    ''' Returns product types sorted by Name in one table. Fill is given no table name, so the table
    ''' is named "Table". A blank or all-space ID returns every type; any other value returns only
    ''' the type with that ID.
    ''' </summary>
    Public Function GetProductType(ByVal strProducttypeID As String) As DataSet
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim strSql As String
        Dim rsProductType As New DataSet()
        Dim objException As Exception
        Dim objConn As SqlClient.SqlConnection
        Dim objAccess As New DataBaseAccessSystem()
        ' dbConnection supplies the connection. Fill opens a closed connection and closes it
        ' again. The Close near the end covers a connection that was handed back already open.
        objConn = objAccess.dbConnection
        objException = Nothing
        Try
            ' IDs are cast to varchar(50) so the DataSet holds them as strings, which later code
            ' can compare and quote into SQL text directly.
            strSql = " select cast(ProductTypeID as varchar(50)) as ProductTypeID,Code ,Name " & _
                    " from ProductType "

            ' Trim makes a value of only spaces count as blank, so it lists every type instead of
            ' matching nothing.
            If Not Trim(strProducttypeID) = "" Then
                ' Doubling each single quote keeps the value inside the SQL literal; for example
                ' A'B is sent as 'A''B'.
                strSql = strSql & " WHERE ProductTypeID='" & Replace(strProducttypeID, "'", "''") & "'"
            End If
            ' ORDER BY must follow the optional WHERE, which is why the filter is appended first.
            strSql = strSql & " ORDER BY Name"

            With objCommand
                .Connection = objConn
                .CommandText = strSql
                .CommandType = CommandType.Text
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsProductType)
            End If


        Catch objException1 As Exception
            ' The exception is held instead of thrown at once, so the connection can be closed
            ' before it is raised again below.
            objException = objException1
        End Try
        ' The result is assigned before cleanup. If an error was stored, the throw below replaces
        ' this return, so the caller never gets a partly filled DataSet.
        GetProductType = rsProductType

        rsProductType = Nothing
        objDataAdapter = Nothing
        objCommand = Nothing

        ' The connection is closed only when still open; Fill leaves a connection open if it was
        ' open before Fill ran.
        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        objAccess = Nothing

        ' The new message adds a line of the form "dsPORCRR:<method>", taking the method name from
        ' TargetSite of the original exception. Only the message text of the original is carried
        ' over.
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Fills four named tables in one DataSet: Vendor with all suppliers, Parameter1 with the
    ''' IsPaymentTermList setting, Transport sorted by name, and PayTerms. The command and adapter
    ''' are reused, and CommandText is replaced before each Fill. An error in one step skips the
    ''' later steps, and the whole call throws.
    ''' </summary>
    Public Function GetVendor() As DataSet
        Dim rsVendor As New DataSet()
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim objCommand As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim objException As Exception
        Dim objConn As SqlClient.SqlConnection
        Dim objAccess As New DataBaseAccessSystem()
        objConn = objAccess.dbConnection
        objException = Nothing

        Try
            ' There is no WHERE or ORDER BY, so every supplier is returned in whatever order the
            ' server produces.
            strSql = " Select cast(SupplierID as varchar(50)) as supplierID,SupplierCode,SupplierName from comsuppMstr "
            With objCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = objConn
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                ' Named tables let the caller pick each list by name, for example Tables("Vendor")
                ' or Tables("Transport").
                objDataAdapter.Fill(rsVendor, "Vendor")
            End If

            strSql = ""

            ' ParamName and ParamValue come back as rows for the caller to read; only the
            ' IsPaymentTermList name is requested.
            strSql = "Select ParamName,ParamValue From ComParameter Where ParamName in('IsPaymentTermList')"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConn
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsVendor, "Parameter1")
            End If

            ' Transport IDs are cast to text like the other IDs, and rows are sorted by Name for
            ' display.
            strSql = " Select cast(TransportID as varchar(50)) as TransportID,Code,Name  from Transport Order by Name"
            With objCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = objConn
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsVendor, "Transport")
            End If
            strSql = ""
            ' Payterms joins code and name for display; for example, code 30D with name Net 30
            ' gives "30D - Net 30". Only codes whose CodeType code is 'Payment Terms' are
            ' returned, sorted by code.
            strSql = "SELECT code.code+' - '+code.name as Payterms, code.code as code,cast(Code.CodeID as varchar(50)) as codeid FROM Code INNER JOIN CodeType ON Code.CodeTypeID = CodeType.CodeTypeID WHERE (CodeType.Code = 'Payment Terms') order by code.code"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConn
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsVendor, "PayTerms")
            End If


        Catch objException1 As Exception
            objException = objException1
        End Try
        GetVendor = rsVendor

        rsVendor = Nothing
        objDataAdapter = Nothing
        objCommand = Nothing

        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        objAccess = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Returns, in a table named Product, the product lines a purchase order can be raised from.
    ''' When IsRelRequisition is True, the lines come from approved or active rate contracts.
    ''' Otherwise they come from quotation lines at New or CQC status. Both branches list only
    ''' products that still have an indent line with Quantity minus POQuantity above zero.
    ''' </summary>
    Public Function GetDetails(ByVal strCompanyID As String, ByVal strLocationID As String _
                                , ByVal strFilter As String, ByVal IsRelRequisition As Boolean) As DataSet
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim objCommand As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim objException As Exception
        Dim objMisc As New dsMiscelleanous()
        Dim rsProducts As New DataSet()
        Dim objConn As SqlClient.SqlConnection
        Dim objAccess As New DataBaseAccessSystem()
        objConn = objAccess.dbConnection
        objException = Nothing
        Try

            ' The rate-contract branch always restricts to strLocationID, whereas the quotation
            ' branch can skip that by setting.
            If IsRelRequisition = True Then
                strSql = ""
                strSql = " SELECT cast(RateContract.RateContractID as varchar(50)) as RateContractID,cast( RateContract.DocumentID as varchar(50)) as DocumentID, RateContract.AmendmentNo,cast(RateContract.VendorID as varchar(50)) as VendorID,"
                strSql = strSql & " RateContract.Status, cast(RateContractProduct.RateContractProductID as varchar(50)) as RateContractProductID,cast(RateContractProduct.ProductID as varchar(50)) as ProductID, cast(RateContractProduct.StandardID as varchar(50)) as StandardID,"
                strSql = strSql & " RateContractProduct.Status AS RCStatus, Product.Code As ProductCode, Product.Name As ProductName, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name AS UnitName,"
                strSql = strSql & " Code_1.Name AS StandardName, comSuppMstr.SupplierCode AS VendorCode, comSuppMstr.SupplierName AS VendorName, Document.DocumentDate, "
                strSql = strSql & " RateContractProduct.BasicPrice, RateContractProduct.LandedCost "
                strSql = strSql & " FROM RateContract INNER JOIN"
                strSql = strSql & " RateContractProduct ON RateContract.RateContractID = RateContractProduct.RateContractID INNER JOIN"
                strSql = strSql & " Product ON RateContractProduct.ProductID = Product.ProductID INNER JOIN"
                strSql = strSql & " Code ON Product.UnitID = Code.CodeID INNER JOIN"
                ' Code is joined twice under two names: once for the unit name and once (as
                ' Code_1) for the standard name.
                strSql = strSql & " Code Code_1 ON RateContractProduct.StandardID = Code_1.CodeID INNER JOIN"
                strSql = strSql & " comSuppMstr ON RateContract.VendorID = comSuppMstr.SupplierID INNER JOIN"
                strSql = strSql & " Document ON RateContract.DocumentID = Document.DocumentID"
                strSql = strSql & " WHERE Document.CompanyID = '" & Replace(strCompanyID, "'", "''") & "'  AND"
                strSql = strSql & " Document.LocationID = '" & Replace(strLocationID, "'", "''") & "'  AND"
                ' Only rate contracts with status Approved or Active are offered.
                strSql = strSql & " (RateContract.Status = 'Approved' or RateContract.Status = 'Active') AND"
                ' Indents still at 'New' are left out. The match is on ProductID only, so one open
                ' indent line for a product lists every qualifying rate contract for that product.
                strSql = strSql & " RateContractProduct.ProductID IN( Select ProductID from PurchaseIndentProduct Where PurchaseIndentProduct.Status <> 'New'"
                strSql = strSql & " And (PurchaseIndentProduct.Quantity - PurchaseIndentProduct.POQuantity > 0))"
                ' strFilter is appended verbatim after the last condition and before ORDER BY. It
                ' must therefore begin with its own connector, such as " AND ...", and carry any
                ' quotes already doubled.
                If Not Trim(strFilter) = "" Then
                    strSql = strSql & strFilter
                End If
                ' VendorName and ProductName are select-list aliases, which ORDER BY is allowed to
                ' use.
                strSql = strSql & " Order by VendorName, ProductName"
                With objCommand
                    .CommandText = strSql
                    .CommandType = CommandType.Text
                    .Connection = objConn
                End With
                If Not IsNothing(objCommand.Connection) Then
                    objDataAdapter.SelectCommand = objCommand
                    objDataAdapter.Fill(rsProducts, "Product")
                End If
            Else
                strSql = ""

                ' The quotation branch reads quotation lines with their comparison (CQC) data.
                ' Rows without CQC data keep null CQC columns because of the outer joins below.
                strSql = " SELECT cast(ProductCQC.PurchaseCQCID as varchar(50)) as PurchaseCQCID, ProductCQC.CQCDate, ProductCQC.LastPurchaseRate,"
                strSql = strSql & " ProductCQC.Remark AS CQCRemark, ProductCQC.Status AS CQCStatus, cast(ProductCQCQuotation.ProductCQCQuotationID as varchar(50)) as ProductCQCQuotationID,"
                strSql = strSql & " ProductCQCQuotation.SystemRank, ProductCQCQuotation.UserRank,"
                strSql = strSql & " ProductCQCQuotation.LandedCost, ProductCQCQuotation.Adjustment, ProductCQCQuotation.Remark AS CQCQuotationRemarks,"
                strSql = strSql & " Product.Code AS ProductCode, Product.Name AS ProductName, cast(Product.UnitID as varchar(50)) as UnitID, Code.Code AS UnitCode, Code.Name AS UnitName,"
                ' Qauntity is the column name as spelled in QuotationProduct; it is returned as
                ' RCQuantity.
                strSql = strSql & " cast(QuotationProduct.QuotationProductID as varchar(50)) as QuotationProductID, cast(QuotationProduct.ProductID as varchar(50)) as ProductID,cast(QuotationProduct.StandardID as varchar(50)) as StandardID, QuotationProduct.BasicPrice, QuotationProduct.LandedCost, cast(QuotationProduct.FormID as varchar(50)) as FormID, QuotationProduct.Qauntity as RCQuantity,"
                strSql = strSql & " Code_1.Code AS StandardCode, Code_1.Name AS StandardName, cast(Quotation.VendorID as varchar(50)) as VendorID,"
                strSql = strSql & " cast(comSuppMstr.SupplierID as varchar(50)) as AccountID ,"
                strSql = strSql & " comSuppMstr.SupplierCode AS VendorCode, comSuppMstr.SupplierName AS VendorName, cast(Quotation.QuotationID as varchar(50)) as QuotationID, cast(Quotation.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, Document.DocumentDate,"
                strSql = strSql & " Document.DocumentNumber,Document.UserDocumentNumber as QuotationNo"
                strSql = strSql & " FROM QuotationProduct INNER JOIN"
                strSql = strSql & " Quotation ON QuotationProduct.QuotationID = Quotation.QuotationID LEFT OUTER JOIN"
                ' LEFT JOINs keep quotation lines that have no ProductCQCQuotation or ProductCQC
                ' record.
                strSql = strSql & " ProductCQCQuotation ON QuotationProduct.QuotationProductID = ProductCQCQuotation.QuotationProductID LEFT OUTER JOIN"
                strSql = strSql & " ProductCQC ON ProductCQCQuotation.ProductCQCID  = ProductCQC.PurchaseCQCID "
                ' The Closed test sits in the join condition, not in WHERE. A line linked only to
                ' a closed CQC therefore still appears, just with null CQC columns.
                strSql = strSql & " And (ProductCQC.Status <> 'Closed' or ProductCQC.Status is null) INNER JOIN"
                strSql = strSql & " Product ON QuotationProduct.ProductID = Product.ProductID INNER JOIN"
                strSql = strSql & " Code ON Product.UnitID = Code.CodeID LEFT OUTER JOIN"
                ' The standard is LEFT JOINed, so lines without a StandardID still appear with
                ' null StandardCode and StandardName.
                strSql = strSql & " Code Code_1 ON QuotationProduct.StandardID = Code_1.CodeID INNER JOIN"
                strSql = strSql & " comSuppMstr ON Quotation.VendorID = comSuppMstr.SupplierID INNER JOIN"
                strSql = strSql & " Document ON Quotation.DocumentID = Document.DocumentID"

                strSql = strSql & " Where Document.CompanyID = '" & Replace(strCompanyID, "'", "''") & "' "
                ' When the ViewAllLocation setting is exactly "Y", quotations from every location
                ' of the company are listed. Any other value restricts the list to strLocationID.
                If (objMisc.getParameterValue("ViewAllLocation") <> "Y") Then
                    strSql = strSql & " And Document.LocationID = '" & Replace(strLocationID, "'", "''") & "' "
                End If
                ' This branch excludes indents at 'Closed' or 'New', while the rate-contract
                ' branch excludes only 'New'.
                strSql = strSql & " And QuotationProduct.ProductID IN (SELECT ProductID FROM PurchaseIndentProduct"
                strSql = strSql & " WHERE (PurchaseIndentProduct.Quantity - PurchaseIndentProduct.POQuantity) > 0 AND"
                strSql = strSql & " NOT PurchaseIndentProduct.Status IN('Closed','New'))"
                ' Only quotation lines still at New or CQC status are offered.
                strSql = strSql & " And QuotationProduct.Status IN('New','CQC')"
                If Not Trim(strFilter) = "" Then
                    strSql = strSql & strFilter
                End If
                ' QuotationNo sits between vendor and product in the sort, so the lines of one
                ' quotation stay together under each vendor.
                strSql = strSql & " Order by VendorName, QuotationNo, ProductName"

                With objCommand
                    .CommandText = strSql
                    .CommandType = CommandType.Text
                    .Connection = objConn
                End With
                If Not IsNothing(objCommand.Connection) Then
                    objDataAdapter.SelectCommand = objCommand
                    objDataAdapter.Fill(rsProducts, "Product")
                End If

            End If

        Catch objException1 As Exception
            objException = objException1
        End Try
        GetDetails = rsProducts

        rsProducts = Nothing
        objDataAdapter = Nothing
        objCommand = Nothing
        objMisc = Nothing
        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        objAccess = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Builds an empty DataSet with two tables for the client to fill: ProductRS for chosen
    ''' products and schemaScheduleRs for their schedule lines. Every column is a string except
    ''' IndentDate and DeliveryDate.
    ''' </summary>
    Public Function ProductScheduleSchema(ByVal dstProduct As DataSet) As DataSet
        Dim rsProduct As New DataTable
        Dim rsSchedule As New DataTable
        Dim dstDummy As DataSet
        Dim objException As Exception
        Dim dstTemp As New DataSet
        dstDummy = New DataSet
        objException = Nothing
        ' A newly created DataSet has no tables, so this block runs on every call and both tables
        ' are always built fresh.
        If dstDummy.Tables.Count = 0 Then

            With rsProduct
                .Columns.Add("ProductID", System.Type.GetType("System.String"))
                .Columns.Add("ProductCode", System.Type.GetType("System.String"))
                .Columns.Add("ProductName", System.Type.GetType("System.String"))
                ' IndentQty is held as text in both tables, so callers convert it before doing
                ' arithmetic.
                .Columns.Add("IndentQty", System.Type.GetType("System.String"))
                .Columns.Add("IndentID", System.Type.GetType("System.String"))
                .Columns.Add("IndentProductID", System.Type.GetType("System.String"))
            End With
            ' AddRowtoDataTable looks up these table names; a change here must be matched there.
            rsProduct.TableName = "ProductRS"
            ' ProductRS is added first, so it is Tables(0) in the returned DataSet.
            dstDummy.Tables.Add(rsProduct)

            With rsSchedule
                .Columns.Add("ProductID", System.Type.GetType("System.String"))
                .Columns.Add("ProductCode", System.Type.GetType("System.String"))
                .Columns.Add("ProductName", System.Type.GetType("System.String"))
                .Columns.Add("StandardID", System.Type.GetType("System.String"))
                .Columns.Add("StandardName", System.Type.GetType("System.String"))
                .Columns.Add("UnitID", System.Type.GetType("System.String"))
                .Columns.Add("UnitName", System.Type.GetType("System.String"))
                .Columns.Add("IndentQty", System.Type.GetType("System.String"))
                .Columns.Add("LocationID", System.Type.GetType("System.String"))
                .Columns.Add("LocationName", System.Type.GetType("System.String"))
                .Columns.Add("IndentID", System.Type.GetType("System.String"))
                .Columns.Add("IndentProductID", System.Type.GetType("System.String"))
                .Columns.Add("IndentNumber", System.Type.GetType("System.String"))
                ' The two date columns are typed DateTime, so any value assigned to them must
                ' convert to a date or the DataTable rejects it.
                .Columns.Add("IndentDate", System.Type.GetType("System.DateTime"))
                .Columns.Add("DeliveryDate", System.Type.GetType("System.DateTime"))
            End With
            rsSchedule.TableName = "schemaScheduleRs"
            dstDummy.Tables.Add(rsSchedule)
        End If
        ProductScheduleSchema = dstDummy
        dstDummy = Nothing
        dstTemp = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Removes every visible row from ProductRS and schemaScheduleRs in the DataSet passed in, so
    ''' it can be refilled. The function value is never set and returns Nothing; callers keep using
    ''' their own DataSet. A Nothing argument does nothing, and both tables must exist.
    ''' </summary>
    Public Function AddRowtoDataTable(ByVal dstProductSchedule As DataSet) As DataSet

        Dim objException As Exception
        Dim iCount, iCount1, iCount2 As Integer
        If Not IsNothing(dstProductSchedule) Then
            If dstProductSchedule.Tables("ProductRS").DefaultView.Count > 0 Then
                ' The loop always deletes item 0. The DefaultView drops deleted rows, so the next
                ' row moves to position 0, while the count is read once before the loop starts.
                ' Rows added since the last AcceptChanges vanish at once; unchanged rows stay in
                ' the table marked Deleted. The count comes from Tables(0), which is ProductRS in
                ' DataSets built by ProductScheduleSchema.
                For iCount = 0 To dstProductSchedule.Tables(0).DefaultView.Count - 1
                    dstProductSchedule.Tables("ProductRS").DefaultView.Item(0).Delete()
                Next
            End If

            If dstProductSchedule.Tables("schemaScheduleRs").DefaultView.Count > 0 Then
                ' The same delete-at-item-0 pattern empties the schedule table.
                For iCount = 0 To dstProductSchedule.Tables("schemaScheduleRs").DefaultView.Count - 1
                    dstProductSchedule.Tables("schemaScheduleRs").DefaultView.Item(0).Delete()
                Next
            End If
        End If
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    ''' <summary>
    ''' Lists open indent lines at Approved or Inquiry status, with location, product, unit and
    ''' standard names. The table is named Schdule, and rows are ordered by required date, then
    ''' location name.
    ''' </summary>
    Public Function GetSchedule(ByVal MultiLocation_Delivery As Boolean, ByVal strProductId As String, ByVal strLocationId As String) As DataSet
        Dim objCommand As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim rsSch As New DataSet()
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim objException As Exception
        Dim objConn As SqlClient.SqlConnection
        Dim objAccess As New DataBaseAccessSystem()
        objConn = objAccess.dbConnection
        objException = Nothing
        Try
            strSql = ""
            strSql = strSql & " SELECT cast(PurchaseIndent.PurchaseIndentID as varchar(50)) as PurchaseIndentID, cast(PurchaseIndent.DocumentID as varchar(50)) as DocumentID, cast(PurchaseIndentProduct.PurchaseIndentProductID as varchar(50)) as PurchaseIndentProductID,"
            strSql = strSql & " cast(PurchaseIndentProduct.ProductID as varchar(50)) as ProductID, cast(PurchaseIndentProduct.StandardID as varchar(50)) as StandardID, PurchaseIndentProduct.RequiredDate,"
            ' Quantity is the open remainder, not the indented amount. For example, 100 indented
            ' with 30 already on orders shows Quantity 70 and POQuantity 30.
            strSql = strSql & " (PurchaseIndentProduct.Quantity - PurchaseIndentProduct.POQuantity) As Quantity, PurchaseIndentProduct.POQuantity, PurchaseIndentProduct.Remark, PurchaseIndentProduct.Status,"
            ' LocationCode is the location ID cast to text, not a separate code column.
            strSql = strSql & " cast(Document.LocationID as varchar(50)) as LocationID, Document.DocumentDate, Document.DocumentNumber, cast(ComLocMstr.LocationId as varchar(50)) As LocationCode, ComLocMstr.LocName As LocationName,"
            strSql = strSql & " Product.Code AS ProductCode, Product.Name AS ProductName, Code.Code AS UnitCode, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name AS UnitName,"
            strSql = strSql & " Code_1.Code AS StandardCode, Code_1.Name AS StandardName"
            strSql = strSql & " FROM PurchaseIndent INNER JOIN"
            strSql = strSql & " PurchaseIndentProduct ON PurchaseIndent.PurchaseIndentID = PurchaseIndentProduct.PurchaseIndentID INNER JOIN"
            strSql = strSql & " Document ON PurchaseIndent.DocumentID = Document.DocumentID INNER JOIN"
            strSql = strSql & " ComLocMstr ON Document.LocationID = ComLocMstr.LocationID INNER JOIN"
            strSql = strSql & " Product ON PurchaseIndentProduct.ProductID = Product.ProductID INNER JOIN"
            strSql = strSql & " Code ON Product.UnitID = Code.CodeID LEFT OUTER JOIN"
            ' The standard is LEFT JOINed, so indent lines without a StandardID still appear with
            ' null standard columns.
            strSql = strSql & " Code Code_1 ON PurchaseIndentProduct.StandardID = Code_1.CodeID"
            strSql = strSql & " WHERE (PurchaseIndentProduct.Quantity - PurchaseIndentProduct.POQuantity > 0) AND (PurchaseIndentProduct.Status IN('Approved','Inquiry'))"
            ' With MultiLocation_Delivery False, only indents raised at strLocationId are listed.
            ' With it True, open indents from every location are returned.
            If MultiLocation_Delivery = False Then
                strSql = strSql & " And Document.LocationID='" & Replace(strLocationId, "'", "''") & "'"
            End If
            ' Rows are sorted by RequiredDate first, so the most urgent open lines come first, and
            ' ties are ordered by location name.
            strSql = strSql & " Order By PurchaseIndentProduct.RequiredDate, ComLocMstr.LocName "

            With objCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = objConn
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsSch, "Schdule")
            End If
        Catch objException1 As Exception
            objException = objException1
        End Try
        GetSchedule = rsSch
        rsSch = Nothing
        objDataAdapter = Nothing
        objCommand = Nothing
        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        objAccess = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Returns every quotation line with its charge rows, with no filter, in a table named Charges.
    ''' The columns match those InsertPoData reads from its Charges table, where the rows are
    ''' filtered by QuotationProductID. A line without charges yields one row whose charge columns
    ''' are null.
    ''' </summary>
    Public Function GetCharges() As DataSet
        Dim objCommand As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim rsCharges As New DataSet()
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim objException As Exception
        Dim objConn As SqlClient.SqlConnection
        Dim objAccess As New DataBaseAccessSystem()
        objConn = objAccess.dbConnection
        objException = Nothing
        Try

            strSql = "SELECT cast(QP.QuotationProductID as varchar(50)) as QuotationProductID, cast(QP.ProductID as varchar(50)) as ProductID, QP.Qauntity as Quantity,"
            strSql = strSql & " QP.BasicPrice, QP.LandedCost, QP.LeadTime, cast(QP.FormID as varchar(50)) as FormID , P.Name as ProductName,"
            ' IDs are cast to text so RowFilter expressions and SQL literals built later can quote
            ' them directly.
            strSql = strSql & " cast(QPC.PurchaseChargeID as varchar(50)) as ChargeID, QPC.Sr_No, cast(QPC.PurchaseChargeFormulaID as varchar(50))as FormulaID,"
            strSql = strSql & " QPC.ChargeRate, QPC.ChargeOn, QPC.ChargeValue, QPC.CalcChargeRate,"
            ' isAdd and Basis are renamed Effect and ChargeBasis for the caller.
            strSql = strSql & " PC.Name as ChargeName, PC.isAdd as Effect, PC.Basis as ChargeBasis,"
            strSql = strSql & " PCF.Name as FormulaName,C.Name as FormName"
            strSql = strSql & " FROM QuotationProduct QP LEFT OUTER JOIN"
            strSql = strSql & " QuotationProductCharge QPC ON QP.QuotationProductID = QPC.QuotationProductID LEFT OUTER JOIN"
            strSql = strSql & " PurchaseCharge PC ON QPC.PurchaseChargeID = PC.PurchaseChargeID LEFT OUTER JOIN"
            ' Product is INNER JOINed after the outer joins, so a quotation line whose product row
            ' is missing is dropped entirely.
            strSql = strSql & " PurchaseChargeFormula PCF ON QPC.PurchaseChargeFormulaID = PCF.PurchaseChargeFormulaID INNER JOIN"
            strSql = strSql & " Product P ON QP.ProductID = P.ProductID LEFT OUTER JOIN"
            ' FormID points into Code, and FormName is null when a line has no form.
            strSql = strSql & " Code C ON QP.FormID = C.CodeID"


            With objCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = objConn
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsCharges, "Charges")
            End If
        Catch objException1 As Exception
            objException = objException1
        End Try
        GetCharges = rsCharges
        rsCharges = Nothing
        objDataAdapter = Nothing
        objCommand = Nothing
        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        objAccess = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Returns True only when the P_MultiDelivery setting reads "Y" in either case, so "y" also
    ''' counts. With no such row it returns False.
    ''' </summary>
    Public Function isMultiLocationDeliveryAllowed() As Boolean
        Dim ObjRs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim objException As Exception
        Dim strSql As String
        Dim objConn As SqlClient.SqlConnection
        Dim objAccess As New DataBaseAccessSystem()
        objConn = objAccess.dbConnection
        objException = Nothing
        Try
            ' Only ParamValue is selected, so the value is read below as column 0.
            strSql = "SELECT ParamValue FROM comParameter WHERE ParamName ='P_MultiDelivery'"
            With objCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = objConn
            End With

            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(ObjRs, "tmp_rs")
            End If

            If ObjRs.Tables(0).Rows.Count > 0 Then
                ' UCase makes the test case-insensitive. Only the first returned row is looked at
                ' if the setting appears more than once.
                isMultiLocationDeliveryAllowed = IIf(UCase(ObjRs.Tables(0).Rows(0).Item(0)) = "Y", True, False)
            Else
                isMultiLocationDeliveryAllowed = False
            End If

        Catch objException1 As Exception
            ' On error the function value stays False, but the throw below means callers receive
            ' the exception, not a False result.
            objException = objException1
        End Try
        ObjRs = Nothing
        objDataAdapter = Nothing
        objCommand = Nothing
        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        objAccess = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Returns the base rows of one charge formula, with the IsAdd flag of each, as text IDs. Fill
    ''' is given no table name, so the table is named "Table".
    ''' </summary>
    Public Function GetPCFormulaBase(ByVal mstrFormulaId As String) As DataSet
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim strDataSql As String
        Dim ObjRS As New DataSet()
        Dim objMisc As New dsMiscelleanous()
        Dim objException As Exception
        Dim objConn As SqlClient.SqlConnection
        Dim objAccess As New DataBaseAccessSystem()
        objConn = objAccess.dbConnection
        objException = Nothing
        Try
            strDataSql = "Select   cast( PurchaseChargeFormulaBaseID  as varchar(50)) as PurchaseChargeFormulaBaseID,cast( PurchaseChargeFormulaID as varchar(50)) as PurchaseChargeFormulaID , IsAdd , cast(BasePurchaseChargeID as varchar(50)) as BasePurchaseChargeID from PurchaseChargeFormulaBase  "
            ' Only rows of the given formula are returned. An empty or unknown ID gives an empty
            ' table, not an error.
            strDataSql = strDataSql & "WHERE PurchaseChargeFormulaID = '" & Replace(mstrFormulaId, "'", "''") & "'"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strDataSql
                .Connection = objConn
            End With

            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(ObjRS)
            End If
        Catch objException1 As Exception
            objException = objException1
        End Try
        GetPCFormulaBase = ObjRS
        ObjRS = Nothing
        objDataAdapter = Nothing
        objCommand = Nothing
        objMisc = Nothing
        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        objAccess = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                 & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Lists the purchase-order definitions for one location, by name, in table PODefn. Their IDs
    ''' are of the kind InsertPoData stores in PurchaseOrder.PurchaseOrderDefinationID.
    ''' </summary>
    Public Function GetPODefn(ByVal LocationID As String) As DataSet
        Dim strSql As String
        Dim objMisc As New dsMiscelleanous()
        Dim objException As Exception
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim rsPOdefn As New DataSet()
        Dim sqlConnection As SqlClient.SqlConnection
        Dim dbAcess As New DataBaseAccessSystem()
        sqlConnection = dbAcess.dbConnection
        objException = Nothing
        Try
            strSql = "SELECT Name,cast(PurchaseOrderDefinationID as varchar(50)) as  PurchaseOrderDefinationID FROM PurchaseOrderDefination"
            strSql = strSql & " WHERE LocationID = '" & Replace(LocationID, "'", "''") & "'"
            strSql = strSql & " ORDER BY Name"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = sqlConnection
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsPOdefn, "PODefn")
            End If
        Catch objException1 As Exception
            objException = objException1
        End Try
        GetPODefn = rsPOdefn
        rsPOdefn = Nothing
        objDataAdapter = Nothing
        objCommand = Nothing
        objMisc = Nothing
        If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
        sqlConnection = Nothing
        dbAcess = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Returns supplier addresses (PartyType 'S') in table Address, each labelled with its
    ''' address-type description. When VendorCode is empty, the addresses of every supplier are
    ''' returned.
    ''' </summary>
    Public Function GetAddressID(ByVal VendorID As String, ByVal VendorCode As String) As DataSet
        Dim dbAccess As New DataBaseAccessSystem()
        Dim ObjCmd As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim rsAddress As New DataSet()
        Dim objException As Exception
        Dim objMisc As New dsMiscelleanous()
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim sqlConnection As SqlClient.SqlConnection
        Dim str, str1 As String
        sqlConnection = dbAccess.dbConnection
        objException = Nothing
        Try
            ' ADDR reads as the label, a colon and two spaces, then Address1 directly followed by
            ' Address2 with no separator. Where concatenating NULL yields NULL, a null Address2
            ' makes ADDR null.
            strSql = "SELECT  cL.DataDesc + ':  '+ cA.Address1 + cA.Address2 as ADDR ,cL.DataDesc, cast(cA.AddressID as varchar(50)) as AddressID"
            strSql = strSql & " FROM comAddress cA INNER JOIN comLookUp cL ON "
            ' The lookup join keeps only addresses whose AddrType is listed under lookup type
            ' 'AddrType'; other addresses are dropped.
            strSql = strSql & " cA.AddrType = cL.LookUpData And cL.LookUpType='AddrType'"
            strSql = strSql & " WHERE cA.PartyType ='S' "
            ' An empty VendorCode adds no party filter; a non-empty one matches PartyCode exactly.
            If VendorCode <> "" Then
                strSql = strSql & " And cA.PartyCode ='" & Replace(VendorCode, "'", "''") & "'"
            End If

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = sqlConnection

                If Not IsNothing(ObjCmd.Connection) Then
                    objDataAdapter.SelectCommand = ObjCmd
                    objDataAdapter.Fill(rsAddress, "Address")
                End If
            End With
        Catch objException1 As Exception
            objException = objException1
        End Try
        GetAddressID = rsAddress

        If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
        sqlConnection = Nothing
        dbAccess = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Entry point for saving. When isPurchaseOrder is True it calls InsertPoData and returns that
    ''' status text. Otherwise nothing is written and the result is Nothing.
    ''' </summary>
    Public Function InsertData(ByVal dsinsert As DataSet, ByVal AutoDocumentNumber As String, ByVal isPurchaseOrder As Boolean, _
        ByVal strProdType As String, ByVal gStrLocCode As String, ByVal strProdTypeID As String, ByVal gstrUserID As String, Optional ByVal IsRateContract As Boolean = False) As String

        Dim strDocIdPO As String
        If isPurchaseOrder Then
            strDocIdPO = InsertPoData(dsinsert, AutoDocumentNumber, strProdType, gStrLocCode, strProdTypeID, gstrUserID)
        End If

        Return strDocIdPO


    End Function

    ''' <summary>
    ''' Creates one purchase order per vendor from the tables Document, Details, PODetails and
    ''' Charges in dsinsert, all inside one ReadCommitted transaction. For each vendor it writes a
    ''' Document row through SaveDocument, a PurchaseOrder header, one PurchaseOrderProduct per
    ''' PODetails line and the charges of each quotation line. It then raises POQuantity on the
    ''' indent line through UpdatePOQty. Returns a success text listing the document numbers made.
    ''' </summary>
    Public Function InsertPoData(ByVal dsinsert As DataSet, ByVal AutoDocumentNumber As String, _
       ByVal strProdType As String, ByVal gStrLocCode As String, ByVal strProdTypeID As String, ByVal gstrUserID As String) As String


        Dim insertStatus As Boolean
        Dim strPurchaseOrderID As String
        Dim sqlConnection As SqlClient.SqlConnection


        Dim dbAccess As New DataBaseAccessSystem()
        Dim objMisc As New dsMiscelleanous()
        Dim ObjCmd As New SqlClient.SqlCommand()
        sqlConnection = dbAccess.dbConnection
        Dim sqltrans As SqlClient.SqlTransaction
        ' BeginTransaction needs an open SqlConnection, so dbConnection must return one already
        ' open. Every command below sets Transaction to this object, which SqlClient requires
        ' while a transaction is pending on the connection.
        sqltrans = sqlConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        'Variable Declaration
        Dim strInsertPO As String
        ' Holds the number from Get_Doc_ID as an Integer. It is later written unquoted into SQL
        ' and appended to DocNewNumberPO.
        Dim strDocumentNumberPO As Integer


        Dim objException As Exception
        Dim strPOStatus As String
        Dim strValueChange As String
        objException = Nothing
        Dim rsAutoNumber As New DataSet
        'PO

        Dim strCompanyID, strLocationID, strYearID As String
        Dim dtLogin As Date
        Dim strDocumentPO As String
        Dim VendorID As String
        Dim blnResultPO As Boolean
        Dim j As Integer
        Dim i As Integer
        Dim strPurchaseOrderProductIDPO As String
        Dim strPurchaseOrderProductChargeID As String
        Dim strQPCID As String
        Dim DocNewNumberPO As String
        Dim strNewNumbersPO As String
        Dim strPOQtyStatus As String

        Try
            If Not IsNothing(dsinsert) Then
                If dsinsert.Tables("Details").Rows.Count > 0 Then
                    For j = 0 To dsinsert.Tables("Details").Rows.Count - 1
                        ' VendorID starts as Nothing and is set after each row, so only the first
                        ' of consecutive rows with the same vendor opens an order. Details must
                        ' therefore be grouped by vendor. Otherwise a vendor appearing in two
                        ' separate runs gets two orders, each holding all of its PODetails lines.
                        If VendorID <> dsinsert.Tables("Details").Rows(j).Item("VendorID") Then
                            ' Only rows whose trimmed IsDetail is "Y" produce an order. Other rows
                            ' still set VendorID below, so they also suppress later rows of the
                            ' same vendor.
                            If Trim(dsinsert.Tables("Details").Rows(j).Item("IsDetail")) = "Y" Then

                                If dsinsert.Tables("PODetails").Rows.Count > 0 Then


                                    ' Clearing and then setting RowFilter narrows the view to this
                                    ' vendor's lines. The loop below indexes the view, not the
                                    ' table, so it sees only those lines.
                                    dsinsert.Tables("PODetails").DefaultView.RowFilter = ""
                                    dsinsert.Tables("PODetails").DefaultView.RowFilter = " VendorID = '" & dsinsert.Tables("Details").Rows(j).Item("VendorID") & "'"

                                    If dsinsert.Tables("PODetails").DefaultView.Count > 0 Then


                                        ' Two new IDs are taken on the same transaction: one for
                                        ' the Document row and one for the PurchaseOrder row.
                                        strDocumentPO = objMisc.GetNewID(sqlConnection, sqltrans)
                                        strPurchaseOrderID = objMisc.GetNewID(sqlConnection, sqltrans)

                                        ' Company, location, year and login date come from row 0
                                        ' of the Document table for every vendor's order.
                                        strCompanyID = dsinsert.Tables("Document").Rows(0).Item("CompanyID")
                                        strLocationID = dsinsert.Tables("Document").Rows(0).Item("LocationID")
                                        strYearID = dsinsert.Tables("Document").Rows(0).Item("YearID")
                                        dtLogin = dsinsert.Tables("Document").Rows(0).Item("LoginDate")
                                        Dim strType As String
                                        strType = ""
                                        'Change For PO DefID
                                        If objMisc.getParameterValue("IsPODefID") = "N" Then
                                            strDocumentNumberPO = objMisc.Get_Doc_ID(sqlConnection, sqltrans, strCompanyID, strLocationID, "PO", strYearID, dtLogin, strType, "", "")
                                        Else
                                            strDocumentNumberPO = objMisc.Get_Doc_ID(sqlConnection, sqltrans, strCompanyID, strLocationID, "PO", strYearID, dtLogin, strType, dsinsert.Tables("Details").Rows(j).Item("OrderDefinitionID"), strProdTypeID)
                                        End If

                                        ' AutoDocumentNumber is a String compared with True. A
                                        ' value that converts to True, such as "True", makes the
                                        ' generated number overwrite the row's UserDocumentNo
                                        ' before it is saved and reported.
                                        If AutoDocumentNumber = True Then
                                            dsinsert.Tables("Details").Rows(j).Item("UserDocumentNo") = strDocumentNumberPO
                                        End If

                                        ' strPOStatus collects one "Document Number: ..." line per
                                        ' order for the final message. It starts as Nothing, which
                                        ' VB concatenates as an empty string.
                                        strPOStatus = strPOStatus & "Document Number: " & dsinsert.Tables("Details").Rows(j).Item("UserDocumentNo") & vbCrLf


                                        ' With IsPOProdTypeUnique set to "Y", the stored user
                                        ' number is built from parts. These are the first letter
                                        ' of the location code, the first letter of the product
                                        ' type, the login month without zero padding, the
                                        ' four-digit year, then the generated number. For example,
                                        ' location "BX", type "Steel", month 7 and number 45 give
                                        ' "BS7", the year, then "45". Month 11 adds a digit, so
                                        ' lengths vary.
                                        If objMisc.getParameterValue("IsPOProdTypeUnique") = "Y" Then
                                            'change for product type unique document number
                                            DocNewNumberPO = Left(gStrLocCode, 1) & Left(strProdType, 1) & _
                                            CStr(Month(dsinsert.Tables("Document").Rows(0).Item("LoginDate"))) & CStr(Year(dsinsert.Tables("Document").Rows(0).Item("LoginDate"))) & strDocumentNumberPO
                                            strNewNumbersPO = strNewNumbersPO & DocNewNumberPO & vbCrLf

                                            insertStatus = SaveDocument(strDocumentPO, "PO", strDocumentNumberPO _
                                              , DocNewNumberPO, dsinsert, sqltrans, sqlConnection, gstrUserID)
                                        Else
                                            insertStatus = SaveDocument(strDocumentPO, "PO", strDocumentNumberPO _
                                                     , dsinsert.Tables("Details").Rows(j).Item("UserDocumentNo"), dsinsert, sqltrans, sqlConnection, gstrUserID)
                                        End If

                                        ' On a False result the transaction is rolled back. GoTo
                                        ' then skips Commit and the Catch, goes straight to
                                        ' closing the connection, and returns this error text.
                                        If insertStatus = False Then
                                            sqltrans.Rollback()
                                            strInsertPO = "ERROR IN SaveDocument"
                                            GoTo crtsqlJump
                                        End If
                                        '-- Document Module and PO Module
                                        strValueChange = " INSERT INTO [PurchaseOrder]([PurchaseOrderID], [DocumentID], [PurchaseOrderDefinationID], [AmendmentNo], [AccountID], "
                                        strValueChange = strValueChange & "[AddressID],[TransportID], [PaymentTerms], "
                                        strValueChange = strValueChange & " [DeliveryInstructions], [SpecialInstructions], [CreditDays], [AcknowledgementNo],  "
                                        strValueChange = strValueChange & " [AcknowledgementDate], [AcknowledgementRemarks], [ValidFromDate], [ValidUptodate], [Status], [RefNo],[PaymentTermsID]) "
                                        strValueChange = strValueChange & " VALUES("
                                        strValueChange = strValueChange & "  '" & strPurchaseOrderID & "'"
                                        strValueChange = strValueChange & ", '" & strDocumentPO & "'"
                                        strValueChange = strValueChange & ",  " & IIf(Not Trim(dsinsert.Tables("Details").Rows(j).Item("OrderDefinitionID")) = "", "'" & Replace(dsinsert.Tables("Details").Rows(j).Item("OrderDefinitionID"), "'", "''") & "'", "NULL")
                                        strValueChange = strValueChange & ", 0"
                                        strValueChange = strValueChange & "," & IIf(Not Trim(dsinsert.Tables("Details").Rows(j).Item("VendorID")) = "", "'" & Replace(dsinsert.Tables("Details").Rows(j).Item("VendorID"), "'", "''") & "'", "NULL")
                                        strValueChange = strValueChange & "," & IIf(Not Trim(dsinsert.Tables("Details").Rows(j).Item("AddressID")) = "", "'" & Replace(dsinsert.Tables("Details").Rows(j).Item("AddressID"), "'", "''") & "'", "Null")
                                        strValueChange = strValueChange & "," & IIf(Not Trim(dsinsert.Tables("Details").Rows(j).Item("TransportID")) = "", "'" & Replace(dsinsert.Tables("Details").Rows(j).Item("TransportID"), "'", "''") & "'", "Null")
                                        strValueChange = strValueChange & "," & IIf(Not Trim(dsinsert.Tables("Details").Rows(j).Item("PaymentTerms")) = "", "'" & Replace(dsinsert.Tables("Details").Rows(j).Item("PaymentTerms"), "'", "''") & "'", "Null")
                                        strValueChange = strValueChange & "," & IIf(Not Trim(dsinsert.Tables("Details").Rows(j).Item("DelInstructions")) = "", "'" & Replace(dsinsert.Tables("Details").Rows(j).Item("DelInstructions"), "'", "''") & "'", "Null")
                                        strValueChange = strValueChange & "," & IIf(Not Trim(dsinsert.Tables("Details").Rows(j).Item("SpecialInstruction")) = "", "'" & Replace(dsinsert.Tables("Details").Rows(j).Item("SpecialInstruction"), "'", "''") & "'", "Null")
                                        ' Val turns a blank or non-numeric CreditDays into 0 and
                                        ' keeps a leading number, so "30 days" gives 30.
                                        strValueChange = strValueChange & "," & Val(dsinsert.Tables("Details").Rows(j).Item("CreditDays"))
                                        strValueChange = strValueChange & ",  Null"
                                        strValueChange = strValueChange & ",  Null"
                                        strValueChange = strValueChange & ",  Null"
                                        ' A ValidFrom or ValidUpto equal to gConstMinimumDate,
                                        ' compared as text, means no date and becomes NULL. Real
                                        ' dates are written as MM/dd/yyyy literals.
                                        strValueChange = strValueChange & "," & IIf(Trim(dsinsert.Tables("Details").Rows(j).Item("ValidFrom")) = gConstMinimumDate, "Null", "'" & CDate(dsinsert.Tables("Details").Rows(j).Item("ValidFrom")).ToString("MM/dd/yyyy") & "'")
                                        strValueChange = strValueChange & "," & IIf(Trim(dsinsert.Tables("Details").Rows(j).Item("ValidUpto")) = gConstMinimumDate, "Null", "'" & CDate(dsinsert.Tables("Details").Rows(j).Item("ValidUpto")).ToString("MM/dd/yyyy") & "'")
                                        strValueChange = strValueChange & ", 'New'"

                                        ' RefNo is trimmed inside the quotes, unlike the other
                                        ' text fields.
                                        strValueChange = strValueChange & "," & IIf(Not Trim(dsinsert.Tables("Details").Rows(j).Item("RefNo")) = "", "'" + Trim(Replace(dsinsert.Tables("Details").Rows(j).Item("RefNo"), "'", "''")) + "'", "Null")
                                        strValueChange = strValueChange & "," & IIf(Not Trim(dsinsert.Tables("Details").Rows(j).Item("PaymentTermsID")) = "", "'" & Replace(dsinsert.Tables("Details").Rows(j).Item("PaymentTermsID"), "'", "''") & "'", "Null")
                                        strValueChange = strValueChange & ") "


                                        ' Holds the quotation line whose charges were just
                                        ' written, so a line repeated on consecutive rows has its
                                        ' charges copied only once.
                                        Dim strPrevQPID As String

                                        With ObjCmd
                                            .Connection = sqlConnection
                                            .CommandType = CommandType.Text
                                            .CommandText = strValueChange
                                            .Transaction = sqltrans
                                            .ExecuteNonQuery()
                                        End With
                                        strPrevQPID = ""
                                        ' One PurchaseOrderProduct is written per row of the
                                        ' vendor-filtered view. View order decides which of
                                        ' several rows for the same quotation line carries the
                                        ' charges.
                                        For i = 0 To dsinsert.Tables("PODetails").DefaultView.Count - 1

                                            ' Each product row gets its own new ID within the
                                            ' transaction.
                                            strPurchaseOrderProductIDPO = objMisc.GetNewID(sqlConnection, sqltrans)

                                            strValueChange = " INSERT INTO [PurchaseOrderProduct]([PurchaseOrderProductID], [PurchaseOrderID], [ProductCQCQuotationID], [QuotationID], [RateContractProductID], [ProductID], [Description], "
                                            strValueChange = strValueChange & "[StandardID], [BrandID]"
                                            strValueChange = strValueChange & ", [Quantity], [ReceivedQuantity], [DeliveryDate], [DeliveryTo], [BasicPrice], [Per], "
                                            strValueChange = strValueChange & " [LandedCost], [Status], [IsAmended], [TaxForm]) VALUES( "
                                            strValueChange = strValueChange & "  '" & strPurchaseOrderProductIDPO & "'"
                                            strValueChange = strValueChange & ",  '" & strPurchaseOrderID & "'"
                                            strValueChange = strValueChange & ", " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("ProductCQCQuotationID")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("ProductCQCQuotationID").ToString, "'", "''") & "'", "Null")
                                            strValueChange = strValueChange & ", " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("QuotationID")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("QuotationID").ToString, "'", "''") & "'", "Null")
                                            ' RateContractProductID is written as NULL on every
                                            ' line.
                                            strValueChange = strValueChange & ", Null"
                                            strValueChange = strValueChange & ", " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("ProductID")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("ProductID").ToString, "'", "''") & "'", "Null")
                                            strValueChange = strValueChange & ", " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("Description")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("Description").ToString, "'", "''") & "'", "Null")
                                            strValueChange = strValueChange & ", " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("StandardID")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("StandardID").ToString, "'", "''") & "'", "Null")
                                            strValueChange = strValueChange & ", " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("BrandID")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("BrandID").ToString, "'", "''") & "'", "Null")
                                            ' Quantity is quoted like text, and the server
                                            ' converts it on insert.
                                            strValueChange = strValueChange & ", " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("Quantity")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("Quantity").ToString, "'", "''") & "'", "Null")
                                            ' ReceivedQuantity starts at 0. Further down, Per is
                                            ' set to 1, Status to 'New' and IsAmended to 0.
                                            strValueChange = strValueChange & ", 0"
                                            ' Each PODetails row must carry a DeliveryDate. CDate
                                            ' of a null value throws, and the Catch then rolls
                                            ' back the whole save.
                                            strValueChange = strValueChange & ", '" & CDate(dsinsert.Tables("PODetails").DefaultView(i).Item("DeliveryDate")).ToString("MM/dd/yyyy") & "'"
                                            strValueChange = strValueChange & ", " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("DeliveryTo")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("DeliveryTo").ToString, "'", "''") & "'", "Null")
                                            strValueChange = strValueChange & ",  " & Val(dsinsert.Tables("PODetails").DefaultView(i).Item("BasicPrice"))
                                            strValueChange = strValueChange & ",  1"
                                            strValueChange = strValueChange & ",  " & Val(dsinsert.Tables("PODetails").DefaultView(i).Item("LandedCost"))
                                            strValueChange = strValueChange & ", 'New'"
                                            strValueChange = strValueChange & ", 0"
                                            ' FormID is written to TaxForm here and, through
                                            ' strQPCID, to the taxform column of this line's
                                            ' charges. An empty or null FormID gives NULL in both
                                            ' places. strQPCID already includes its own quotes.
                                            If Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("FormID")) Then
                                                strValueChange = strValueChange & ",  " & IIf(dsinsert.Tables("PODetails").DefaultView(i).Item("FormID") <> "", "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("FormID"), "'", "''") & "'", "Null")
                                                strQPCID = IIf(dsinsert.Tables("PODetails").DefaultView(i).Item("FormID") <> "", "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("FormID"), "'", "''") & "'", "Null")
                                            Else
                                                strValueChange = strValueChange & ", NULL"
                                                strQPCID = "NULL"

                                            End If
                                            strValueChange = strValueChange & " )"

                                            With ObjCmd
                                                .Connection = sqlConnection
                                                .CommandType = CommandType.Text
                                                .CommandText = strValueChange
                                                .Transaction = sqltrans
                                                .ExecuteNonQuery()
                                            End With


                                            ' Charges are looked up only when the quotation line
                                            ' differs from the previous row. They are stored with
                                            ' the ProductID and StandardID of the first row for
                                            ' that line.
                                            If strPrevQPID <> dsinsert.Tables("PODetails").DefaultView(i).Item("QuotationProductID") Then
                                                If dsinsert.Tables("Charges").Rows.Count > 0 Then
                                                    dsinsert.Tables("Charges").DefaultView.RowFilter = ""
                                                    ' The Charges view is narrowed to this quotation
                                                    ' line, then reset below so later lookups start from
                                                    ' the full table.
                                                    dsinsert.Tables("Charges").DefaultView.RowFilter = "QuotationProductID='" & dsinsert.Tables("PODetails").DefaultView(i).Item("QuotationProductID") & "'"
                                                    If dsinsert.Tables("Charges").DefaultView.Count > 0 Then
                                                        Dim k As Integer
                                                        For k = 0 To dsinsert.Tables("Charges").DefaultView.Count - 1
                                                            ' Rows with a null ChargeID are skipped. One example
                                                            ' is the null-filled row that an outer join gives
                                                            ' for a quotation line without charges.
                                                            If Not IsDBNull(dsinsert.Tables("Charges").DefaultView(k).Item("ChargeID")) Then
                                                                strPurchaseOrderProductChargeID = objMisc.GetNewID(sqlConnection, sqltrans)

                                                                strValueChange = " INSERT INTO [PurchaseOrderProductCharge]([PurchaseOrderProductChargeID],  [PurchaseOrderID], [ProductID], [StandardID], [PurchaseChargeID], "
                                                                strValueChange = strValueChange & "[Sr_No], [PurchaseChargeFormulaID], [ChargeRate], [ChargeOn], [ChargeValue], [CalcChargeRate], [taxform]) VALUES("
                                                                strValueChange = strValueChange & "  '" & strPurchaseOrderProductChargeID & "'"
                                                                strValueChange = strValueChange & ",  '" & strPurchaseOrderID & "'"
                                                                strValueChange = strValueChange & ",  " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("ProductID")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("ProductID").ToString, "'", "''") & "'", "Null")
                                                                strValueChange = strValueChange & ",  " & IIf(Not IsDBNull(dsinsert.Tables("PODetails").DefaultView(i).Item("StandardID")), "'" & Replace(dsinsert.Tables("PODetails").DefaultView(i).Item("StandardID").ToString, "'", "''") & "'", "Null")

                                                                strValueChange = strValueChange & ",  " & IIf(Not IsDBNull(dsinsert.Tables("Charges").DefaultView(k).Item("ChargeID")), "'" & Replace(dsinsert.Tables("Charges").DefaultView(k).Item("ChargeID").ToString, "'", "''") & "'", "Null")

                                                                ' The numeric charge fields are sent as parameters,
                                                                ' so their values reach the server with their own
                                                                ' types instead of as SQL text. Sr_No falls back to
                                                                ' 0 when null.
                                                                strValueChange = strValueChange & ",  @Sr_No"
                                                                strValueChange = strValueChange & ",  " & IIf(Not IsDBNull(dsinsert.Tables("Charges").DefaultView(k).Item("FormulaID")), "'" & Replace(dsinsert.Tables("Charges").DefaultView(k).Item("FormulaID").ToString, "'", "''") & "'", "Null")
                                                                strValueChange = strValueChange & ",  @ChargeRate"
                                                                strValueChange = strValueChange & ",  @ChargeOn"
                                                                strValueChange = strValueChange & ",  @ChargeValue"
                                                                strValueChange = strValueChange & ",  @CalcChargeRate"
                                                                strValueChange = strValueChange & ",  " & strQPCID & ""
                                                                strValueChange = strValueChange & ")"

                                                                With ObjCmd
                                                                    .Connection = sqlConnection
                                                                    .CommandType = CommandType.Text
                                                                    .CommandText = strValueChange
                                                                    .Transaction = sqltrans
                                                                    ' Parameters are cleared before and after because
                                                                    ' ObjCmd is shared with the header and product
                                                                    ' inserts, whose SQL has no parameters.
                                                                    .Parameters.Clear()
                                                                    .Parameters.AddWithValue("@Sr_No", IIf(Not IsDBNull(dsinsert.Tables("Charges").DefaultView(k).Item("Sr_No")), dsinsert.Tables("Charges").DefaultView(k).Item("Sr_No"), 0))
                                                                    .Parameters.AddWithValue("@ChargeRate", dsinsert.Tables("Charges").DefaultView(k).Item("ChargeRate"))
                                                                    .Parameters.AddWithValue("@ChargeOn", dsinsert.Tables("Charges").DefaultView(k).Item("ChargeOn"))
                                                                    .Parameters.AddWithValue("@ChargeValue", dsinsert.Tables("Charges").DefaultView(k).Item("ChargeValue"))
                                                                    .Parameters.AddWithValue("@CalcChargeRate", dsinsert.Tables("Charges").DefaultView(k).Item("CalcChargeRate"))
                                                                    .ExecuteNonQuery()
                                                                    .Parameters.Clear()
                                                                End With

                                                            End If
                                                        Next
                                                        dsinsert.Tables("Charges").DefaultView.RowFilter = ""
                                                    End If
                                                End If
                                            End If

                                            ' This is set after the charge check, so the next row
                                            ' is compared against this line.
                                            strPrevQPID = dsinsert.Tables("PODetails").DefaultView(i).Item("QuotationProductID")
                                            'Update of POQty In IndentProduct
                                            strPOQtyStatus = UpdatePOQty(dsinsert.Tables("PODetails").DefaultView(i).Item("ProductID"), _
                                            dsinsert.Tables("PODetails").DefaultView(i).Item("Quantity"), dsinsert.Tables("PODetails").DefaultView(i).Item("IndentProductID"), sqltrans, sqlConnection)

                                            ' UpdatePOQty returns an empty string on success. Any
                                            ' other text rolls back and returns this error label.
                                            If Not strPOQtyStatus = "" Then

                                                sqltrans.Rollback()
                                                strInsertPO = "ERROR IN UpdatePOQty"
                                                GoTo crtsqlJump
                                            End If
                                        Next
                                        ' The filter is cleared so the next vendor starts from the
                                        ' whole PODetails table.
                                        dsinsert.Tables("PODetails").DefaultView.RowFilter = ""

                                    End If


                                End If
                            End If
                        End If
                        ' Set on every row, whether or not an order was made, so the next row is
                        ' compared against this vendor.
                        VendorID = dsinsert.Tables("Details").Rows(j).Item("VendorID")
                    Next
                End If
            End If

            ' Commit happens once, after all vendors, so an error on any vendor undoes every order
            ' in this call. If no row qualified, the empty transaction is still committed and the
            ' success text returned.
            sqltrans.Commit()

            ' The success message lists the built numbers when IsPOProdTypeUnique is "Y".
            ' Otherwise it lists the "Document Number:" lines.
            If objMisc.getParameterValue("IsPOProdTypeUnique") = "Y" Then
                strInsertPO = " PO Updated Successfully." & vbCrLf & vbCrLf & strNewNumbersPO
            Else
                strInsertPO = " PO Updated Successfully." & vbCrLf & vbCrLf & strPOStatus

            End If

            ObjCmd = Nothing
            objMisc = Nothing

            sqltrans = Nothing

        Catch ex As Exception
            ' The Catch rolls back and stores the exception. After the connection closes it is
            ' rethrown, so callers receive an ApplicationException rather than strInsertPO.
            sqltrans.Rollback()
            strInsertPO = ex.Message
            ObjCmd = Nothing
            objMisc = Nothing
            sqltrans = Nothing
            objException = ex
        End Try
' The normal path and both GoTo exits meet here to close the connection.
crtsqlJump:
        If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
        sqlConnection = Nothing
        dbAccess = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

        Return strInsertPO

    End Function

    ''' <summary>
    ''' Adds an ordered quantity to POQuantity of the indent line with the given ID, inside the
    ''' caller's transaction. Returns an empty string on success; errors are rethrown as
    ''' ApplicationException.
    ''' </summary>
    Public Function UpdatePOQty(ByVal strProductID As String, _
         ByVal dblPOQuantity As String, ByVal pstrIndentProductID As String, ByVal sqltrans As SqlClient.SqlTransaction, ByVal ObjConn As SqlClient.SqlConnection) As String
        Dim strSql As String
        Dim dbPOQty As Double
        Dim dblAllocQty As Double
        Dim objMisc As New dsMiscelleanous()
        Dim objException As Exception
        Dim rsRequest As New DataSet
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim objCommand As New SqlClient.SqlCommand()
        Dim p As Integer
        Dim count As Integer
        objException = Nothing
        Try
            ' CDbl reads the text in the current culture's number format; non-numeric text throws.
            dbPOQty = CDbl(dblPOQuantity)
            strSql = ""
            strSql = " select cast(PurchaseIndentProductID as varchar(50)) as PurchaseIndentProductID,cast(PurchaseIndentID as varchar(50)) as PurchaseIndentID,"
            strSql = strSql & " cast(ProductID as varchar(50)) as ProductID,cast(StandardID as varchar(50)) as StandardID,RequiredDate,Quantity,POQuantity,Remark,Status"
            strSql = strSql & " from PurchaseIndentProduct where "
            ' The line is found by its indent-line ID alone, and the loop below processes whatever
            ' rows come back.
            strSql = strSql & " PurchaseIndentProduct.PurchaseIndentProductID ='" & Replace(pstrIndentProductID, "'", "''") & "'"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
                ' The read must join the caller's transaction, or SqlClient rejects the command
                ' while the transaction is pending.
                .Transaction = sqltrans
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsRequest, "PurIndentProduct")
            End If
            If rsRequest.Tables(0).Rows.Count > 0 Then
                For count = 0 To rsRequest.Tables(0).Rows.Count - 1

                    ' A zero or negative quantity changes nothing. After the first allocation,
                    ' dbPOQty may reach zero and stop further rows.
                    If dbPOQty > 0 Then
                        ' First case: the open quantity exceeds the order. Example: Quantity 100,
                        ' POQuantity 30, ordered 50. The open amount 70 exceeds 50, so all 50 is
                        ' allocated and POQuantity becomes 80.
                        If rsRequest.Tables(0).Rows(count).Item("Quantity") - rsRequest.Tables(0).Rows(count).Item("POQuantity") > dbPOQty Then
                            dblAllocQty = dbPOQty
                            dbPOQty = dbPOQty - dblAllocQty
                            strSql = ""
                            ' Val turns the new total into a plain number in the SQL text. The
                            ' WHERE repeats the line, indent and product IDs read above.
                            strSql = " Update PurchaseIndentProduct Set POQuantity = " & Val(dblAllocQty + rsRequest.Tables(0).Rows(count).Item("POQuantity")) & ""
                            strSql = strSql & " Where PurchaseIndentProduct.PurchaseIndentProductID = '" & rsRequest.Tables(0).Rows(count).Item("PurchaseIndentProductID") & "' "
                            strSql = strSql & " And PurchaseIndentProduct.PurchaseIndentID = '" & rsRequest.Tables(0).Rows(count).Item("PurchaseIndentID") & "' "
                            strSql = strSql & " And PurchaseIndentProduct.ProductID = '" & rsRequest.Tables(0).Rows(count).Item("ProductID") & "' "
                            With objCommand
                                .Connection = ObjConn
                                .CommandType = CommandType.Text
                                .CommandText = strSql
                                .Transaction = sqltrans
                                .ExecuteNonQuery()
                            End With

                        Else
                            ' Second case: the order meets or exceeds the open amount, so only the
                            ' open part is allocated. Example: Quantity 100, POQuantity 30,
                            ' ordered 90. Then 70 is allocated, POQuantity becomes 100, and 20
                            ' stays in dbPOQty without being applied. With POQuantity 0, the whole
                            ' Quantity is the open amount.
                            If rsRequest.Tables(0).Rows(count).Item("POQuantity") = 0 Then
                                dblAllocQty = CDbl(rsRequest.Tables(0).Rows(count).Item("Quantity"))
                                dbPOQty = dbPOQty - dblAllocQty
                            Else
                                dblAllocQty = rsRequest.Tables(0).Rows(count).Item("Quantity") - rsRequest.Tables(0).Rows(count).Item("POQuantity")
                                dbPOQty = dbPOQty - dblAllocQty
                            End If

                            strSql = ""
                            strSql = " Update PurchaseIndentProduct Set POQuantity = " & Val(dblAllocQty + rsRequest.Tables(0).Rows(count).Item("POQuantity")) & ""
                            strSql = strSql & " Where PurchaseIndentProduct.PurchaseIndentProductID = '" & rsRequest.Tables(0).Rows(count).Item("PurchaseIndentProductID") & "' "
                            strSql = strSql & " And PurchaseIndentProduct.PurchaseIndentID = '" & rsRequest.Tables(0).Rows(count).Item("PurchaseIndentID") & "' "
                            strSql = strSql & " And PurchaseIndentProduct.ProductID = '" & rsRequest.Tables(0).Rows(count).Item("ProductID") & "' "
                            With objCommand
                                .Connection = ObjConn
                                .CommandType = CommandType.Text
                                .CommandText = strSql
                                .Transaction = sqltrans
                                .ExecuteNonQuery()
                            End With

                        End If
                    End If
                Next

            End If
            UpdatePOQty = ""
            rsRequest = Nothing
            objCommand = Nothing
            objMisc = Nothing
            ' Only this local reference is cleared; the caller's transaction stays open and is
            ' still committed or rolled back by the caller.
            sqltrans = Nothing
        Catch ex As Exception
            ' The error text is set, but the rethrow below wins, so callers see an exception.
            UpdatePOQty = "UpdatePOQty" & ex.Message
            rsRequest = Nothing
            objCommand = Nothing
            objMisc = Nothing
            sqltrans = Nothing
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    ''' <summary>
    ''' Inserts the Document row for a new order inside the caller's transaction. Company, location,
    ''' LOB, year, login date and currency are taken from row 0 of the Document table in dsinsert.
    ''' Returns True on success. On error it sets False and rethrows as ApplicationException.
    ''' </summary>
    Public Function SaveDocument(ByVal strNewDocumentID As String, ByVal docType As String, ByVal strDocumentNumber As String _
              , ByVal UserDocNo As String, ByVal dsinsert As DataSet, ByVal sqltrans As SqlClient.SqlTransaction _
              , ByVal ObjConn As SqlClient.SqlConnection, ByVal gstrUserID As String) As Boolean

        Dim strSql As String
        Dim objCommand As New SqlClient.SqlCommand()
        Dim objMisc As New dsMiscelleanous()
        Dim objException As Exception

        objException = Nothing
        Try

            'insert into document table
            strSql = " INSERT INTO Document([DocumentID], [CompanyID], [LocationID], [LOBID], " & _
             " [YearID], [DocumentType], [BookID]," & _
             " [DocumentDate], [DocumentNumber], [UserDocumentNumber], " & _
             " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks], [CreatedBy])" & _
             " VALUES("
            strSql = strSql & "  '" & strNewDocumentID & "'"
            strSql = strSql & ",  " & IIf(Not Trim(dsinsert.Tables("Document").Rows(0).Item("CompanyID")) = "", "'" & Replace(dsinsert.Tables("Document").Rows(0).Item("CompanyID"), "'", "''") & "'", "Null")
            strSql = strSql & ",  " & IIf(Not Trim(dsinsert.Tables("Document").Rows(0).Item("LocationID")) = "", "'" & Replace(dsinsert.Tables("Document").Rows(0).Item("LocationID"), "'", "''") & "'", "Null")
            strSql = strSql & ",  " & IIf(Not Trim(dsinsert.Tables("Document").Rows(0).Item("LobID")) = "", "'" & Replace(dsinsert.Tables("Document").Rows(0).Item("LobID"), "'", "''") & "'", "Null")
            strSql = strSql & ",  " & IIf(Not Trim(dsinsert.Tables("Document").Rows(0).Item("YearID")) = "", "'" & Replace(dsinsert.Tables("Document").Rows(0).Item("YearID"), "'", "''") & "'", "Null")
            ' DocumentType is the code passed by the caller; InsertPoData passes "PO".
            strSql = strSql & ",  '" & Replace(docType, "'", "''") & "'"
            strSql = strSql & ", Null"
            ' A LoginDate equal to gConstMinimumDate is stored as a NULL DocumentDate. Otherwise
            ' it is written as an MM/dd/yyyy literal.
            strSql = strSql & ",  " & IIf(Not Trim(dsinsert.Tables("Document").Rows(0).Item("LoginDate")) = gConstMinimumDate, "'" & CDate(dsinsert.Tables("Document").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") & "'", "Null")
            ' DocumentNumber is written unquoted, so it must be numeric text; the Integer from
            ' Get_Doc_ID meets this.
            strSql = strSql & ", " & strDocumentNumber
            strSql = strSql & ",  '" & Replace(UserDocNo, "'", "''") & "'"
            strSql = strSql & ",  Null" 'DueDate
            strSql = strSql & ", Null" 'ReconcilationDate
            ' CurrencyID is always quoted, even when blank, and ExchangeRate is fixed at 1.
            strSql = strSql & ", '" & Replace(dsinsert.Tables("Document").Rows(0).Item("CurrencyID").ToString, "'", "''") & "', 1"
            strSql = strSql & ",  Null" 'REMARKS
            ' CreatedBy records the user ID passed in.
            strSql = strSql & ",  '" & Replace(gstrUserID, "'", "''") & "'"
            strSql = strSql & ")"

            With objCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            SaveDocument = True
            objCommand = Nothing

            objMisc = Nothing

        Catch ex As Exception
            SaveDocument = False
            objCommand = Nothing
            objMisc = Nothing
            objException = ex
            ' Exit Try leaves the Catch, and the stored exception then reaches the rethrow below.
            Exit Try
        End Try
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    ''' <summary>
    ''' Returns the DocumentDate kept in Counters for one document type at one company and location,
    ''' in table DocDate. When several flags are True, the last one checked wins: RC over RR over
    ''' PO. With no flag set, strDocumentType stays Nothing, which VB treats as equal to "". Then no
    ''' query runs and the DataSet comes back with no tables.
    ''' </summary>
    Public Function GetDocDate(ByVal isPurchaseOrder As Boolean, ByVal IsRelRequisition As Boolean, ByVal IsRateContract As Boolean, _
    ByVal CompanyID As String, ByVal LocationID As String) As DataSet
        Dim rsDocStatus As New DataSet
        Dim objCommand As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim objException As Exception
        Dim objConn As SqlClient.SqlConnection
        Dim objAccess As New DataBaseAccessSystem()
        objConn = objAccess.dbConnection
        Dim strDocumentType As String
        If isPurchaseOrder Then
            strDocumentType = "PO"
        End If

        If IsRelRequisition = True Then
            strDocumentType = "RR"
        End If

        If IsRateContract = True Then
            strDocumentType = "RC"
        End If
        objException = Nothing
        Try
            If Not strDocumentType = "" Then
                ' strDocumentType is always one of three literal codes here, so it is concatenated
                ' without quote doubling.
                strSql = " select DocumentDate from Counters where DocumentType = '" & strDocumentType & "'"
                strSql = strSql & " And Counters.CompanyID = '" & Replace(CompanyID, "'", "''") & "'"
                strSql = strSql & " And Counters.LocationID = '" & Replace(LocationID, "'", "''") & "'"
                With objCommand
                    .CommandText = strSql
                    .CommandType = CommandType.Text
                    .Connection = objConn
                End With
                If Not IsNothing(objCommand.Connection) Then
                    objDataAdapter.SelectCommand = objCommand
                    objDataAdapter.Fill(rsDocStatus, "DocDate")
                End If
            End If
        Catch objException1 As Exception
            objException = objException1
        End Try
        GetDocDate = rsDocStatus

        objCommand = Nothing
        rsDocStatus = Nothing
        objDataAdapter = Nothing

        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        objAccess = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

#Region "getSupplierAddress"
    ''' <summary>
    ''' Returns the address IDs of the supplier with this VendorID, matched through its supplier
    ''' code, in a table named addressid. It runs on the caller's connection and transaction and
    ''' closes neither, so it can be called in the middle of a save.
    ''' </summary>
    Public Function GetSupplierAddress(ByVal ObjConn As SqlClient.SqlConnection, ByVal sqltrans As SqlClient.SqlTransaction, ByVal VendorID As String) As DataSet

        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim objCommand As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim rsSupplierAddress As New DataSet
        Dim objException As Exception

        objException = Nothing

        Try
            ' A supplier with several address rows yields several rows; an unknown VendorID yields
            ' none.
            strSql = " select addressid from comaddress where partycode in(select suppliercode from comsuppmstr where supplierid = '" & Replace(VendorID, "'", "''") & "')"

            With objCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                ' Transaction must be set, because SqlClient rejects a command on a connection
                ' with a pending transaction unless the command is enlisted in it.
                .Transaction = sqltrans

            End With

            If IsNothing(objCommand.Connection) = False Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsSupplierAddress, "addressid")
            End If
        Catch ex As Exception
            objException = ex
        End Try

        GetSupplierAddress = rsSupplierAddress
        objCommand = Nothing
        rsSupplierAddress = Nothing
        objDataAdapter = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function
#End Region

#Region "To Get Only Approved Vendor"

    ''' <summary>
    ''' Returns every column of the supplier with this ID, but only if its Approved flag is 'Y'. An
    ''' empty ApVendorRs table means the supplier is missing or not approved.
    ''' </summary>
    Public Function GetApprovedVendor(ByVal strVendorID As String) As DataSet
        Dim rsApprovedVendor As New DataSet()
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim objCommand As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim objException As Exception

        Dim dbOperation As String
        Dim objConn As SqlClient.SqlConnection
        Dim objAccess As New DataBaseAccessSystem()
        objConn = objAccess.dbConnection
        objException = Nothing

        Try
            strSql = ""
            ' The ID has its quotes doubled. An ID that matches no supplier simply gives an empty
            ' table.
            strSql = " Select * from comSuppMstr Where SupplierID = '" & Replace(strVendorID, "'", "''") & "'"
            strSql = strSql & " And Approved = 'Y'"
            With objCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = objConn
            End With
            If Not IsNothing(objCommand.Connection) Then
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(rsApprovedVendor, "ApVendorRs")
            End If
        Catch objException1 As Exception
            objException = objException1
        End Try
        GetApprovedVendor = rsApprovedVendor

        objCommand = Nothing
        rsApprovedVendor = Nothing
        objDataAdapter = Nothing

        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        objAccess = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message _
                                    & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function
#End Region
End Class
