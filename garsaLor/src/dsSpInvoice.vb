' Reads sample-order and batch-stock data for a sample invoicing screen and writes the resulting
' invoice, all as SQL text on connections from DataBaseAccessSystem. The read methods each open
' their own connection and fill a named table in a new DataSet, or return a quoted comma-separated
' list of ids. SaveInvoice takes the BatchAlloc table back with AllocQty values set by the caller
' and groups the rows above zero by location. In one transaction it then creates a document per
' location, posts stock, sub-invoice and detail rows, and draws down order and batch quantities.
' After the commit it may e-mail each sub-invoice, with GetEmployeeId, GetMailId and ErrorMailName
' sharing the caller's connection. Errors caught in the Try blocks are rethrown from Finally as an
' ApplicationException, except the address-format send failure that EmailToEmployee only records.
Imports System.Data.SqlClient

''' <summary>
''' Holds no fields. Each method builds its own DataBaseAccessSystem, command and adapter, so calls
''' share no state apart from the connection that EmailToEmployee and its helpers receive from the
''' caller.
''' </summary>
Public Class dsSpInvoice

''' <summary>
''' Returns two tables for one order document and product. BatchAlloc lists each pending order line
''' with its hierarchy node, current employee and every in-stock batch at the document's location.
''' Batch lists the batches that may be drawn, restricted to gstrLocID when it is given.
''' </summary>
Public Function getBatchAlloc(ByVal strCompCode As String, ByVal strDocumentID As String, ByVal strLocationID As String, ByVal strProductID As String, ByVal gstrLocID As String, ByVal DtLoginDate As Date) As DataSet
        Dim strSelectCmd As String = ""
        Dim myData As New DataSet()
        Dim objError As Exception = Nothing
        Dim objDataBase As New DataBaseAccessSystem
        Dim objDbConnection As SqlConnection = objDataBase.dbConnection()
        Dim myCommand As New SqlCommand
        Dim myAdapter As New SqlDataAdapter
        Try

            ' Each pending line is repeated once per ProductAr row with stock, so a line whose
            ' product is held in three batches at the document's location yields three rows. A
            ' line with no such batch still appears once, with BatchID '' and AvailQty 0, because
            ' the stock join is a left outer join.
            strSelectCmd = " SELECT SmplOrderDtls.ProductID, comLocMstr.LocName AS LocationName,"
            strSelectCmd = strSelectCmd & "  comLocMstr.LocationID, isnull(cmsEmployee.EmployeeName,'VACANT') as EmployeeName, "
            ' AllowedQty and AllocQty come back as constant 0 columns. SaveInvoice later posts
            ' only the rows whose AllocQty has been raised above zero.
            strSelectCmd = strSelectCmd & " isnull(cmsEmployee.EmployeeID,'VACANT') as EmployeeID, Product.Code as ProdCode, Product.Name as ProdName, SmplOrderDtls.PendingQTY AS OrderQty, 0 AS AllowedQty,"
            strSelectCmd = strSelectCmd & " isnull(ProductAr.BatchNo,'') as BatchID, isnull(ProductAr.BalanceQty,0) as AvailQty, "
            strSelectCmd = strSelectCmd & " 0 AS AllocQty, "
            strSelectCmd = strSelectCmd & " cmsMarketingHierarchy.MarketingHierarchyID ,cmsMarketingHierarchy.MarketingHierarchyName ,cmsMarketingHierarchy.MarketingHierarchyCode ,"
            ' LandedRate, ProductARID and DocumentID are the columns SaveInvoice reads back to
            ' cost the stock and to link the invoice to its order.
            strSelectCmd = strSelectCmd & " ProductAr.ProductARID, ProductAr.LandedRate, SmplOrderDtls.DocumentID "
            strSelectCmd = strSelectCmd & " FROM comLocMstr INNER JOIN "
            strSelectCmd = strSelectCmd & " SmplOrderDtls INNER JOIN Document on SmplOrderDtls.DocumentID = Document.DocumentID inner join "
            strSelectCmd = strSelectCmd & " cmsMarketingHierarchy ON SmplOrderDtls.MarketingHierarchyID = cmsMarketingHierarchy.MarketingHierarchyID ON "
            strSelectCmd = strSelectCmd & " comLocMstr.LocationID = cmsMarketingHierarchy.LocationID inner join "
            strSelectCmd = strSelectCmd & " Product ON SmplOrderDtls.ProductID = Product.ProductID left outer join "
            ' cmsEmployee is right-joined to the details rows with a null Todate, which are open
            ' assignments, and that pair is left-joined to the hierarchy node. A node with no open
            ' assignment therefore keeps its row and shows 'VACANT' for both name and id.
            strSelectCmd = strSelectCmd & " cmsEmployee RIGHT OUTER JOIN "
            strSelectCmd = strSelectCmd & " cmsEmployeeDetails ON cmsEmployee.EmployeeID = cmsEmployeeDetails.EmployeeID AND cmsEmployeeDetails.Todate IS NULL ON "
            strSelectCmd = strSelectCmd & " cmsMarketingHierarchy.MarketingHierarchyID = cmsEmployeeDetails.SalesHierarchyID left outer JOIN "
            ' The derived ProductAr table is filtered by @ProductID and a positive BalanceQty. It
            ' is matched to the location stored on the order's Document row, not to the hierarchy
            ' node's location.
            strSelectCmd = strSelectCmd & " (select BatchNo, BalanceQty,LandedRate, ProductID, ProductArID, LocationID from ProductAr "
            strSelectCmd = strSelectCmd & " where productid = @ProductID"
            strSelectCmd = strSelectCmd & " and BalanceQty>0 )ProductAr "
            strSelectCmd = strSelectCmd & " on Document.locationid = productar.locationid "
            strSelectCmd = strSelectCmd & " and smplOrderDtls.ProductID = ProductAr.ProductID"
            strSelectCmd = strSelectCmd & " WHERE SmplOrderDtls.DocumentID = @DocumentID "
            ' Optional filters are appended only for non-empty arguments. Each fragment starts
            ' with 'and' because the fixed DocumentID condition always opens the WHERE clause.
            If strLocationID <> "" Then
                strSelectCmd = strSelectCmd & " and comLocMstr.locationID = @LocationID"
            End If
            If strProductID <> "" Then
                strSelectCmd = strSelectCmd & " and SmplOrderDtls.ProductID = @ProductID"
            End If
            If strCompCode <> "" Then
                strSelectCmd = strSelectCmd & " and Document.CompanyID = @CompanyID"
            End If
            ' Lines whose PendingQTY has already been drawn down to zero by SaveInvoice are
            ' dropped.
            strSelectCmd = strSelectCmd & " and SmplOrderDtls.PendingQTY>0"
            With myCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                ' All four parameters are added whether or not their filter text was appended.
                ' DbText first turns a Nothing argument into an empty string.
                .Parameters.AddWithValue("@ProductID", DbText(strProductID))
                .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                .Parameters.AddWithValue("@LocationID", DbText(strLocationID))
                .Parameters.AddWithValue("@CompanyID", DbText(strCompCode))
            End With
            myAdapter.SelectCommand = myCommand
            ' The table name BatchAlloc is what GetDistinctLocationsFromDataset and SaveInvoice
            ' read back from the returned DataSet.
            myAdapter.Fill(myData, "BatchAlloc")
            With myCommand
                ' The parameter collection is emptied before the same command is reused, so the
                ' second query starts with only the parameters it adds itself.
                .Parameters.Clear()
            End With

            ' Batch Sources
            strSelectCmd = " select productAr.LocationID, productAr.ProductARID, productAr.ProductID, "
            ' A batch source needs a matching productBatch row, a positive balance, Hold = 0 and
            ' an ExpiryDate after the login date. Rows are ordered by expdate descending, then by
            ' ArDate descending.
            strSelectCmd = strSelectCmd & " ProductAr.LandedRate, productAr.BatchNo as BatchID, "
            strSelectCmd = strSelectCmd & " isnull(productAr.BalanceQty,0) as AvailQty from productAr  "
            strSelectCmd = strSelectCmd & " inner join productBatch on productBatch.batchID = ProductAr.BatchNo and productBatch.ProductID = ProductAr.ProductID"
            strSelectCmd = strSelectCmd & " where "
            ' The location condition ends in AND because the product condition always follows.
            ' Without gstrLocID the list covers every location.
            If gstrLocID <> "" Then
                strSelectCmd = strSelectCmd & " ProductAr.LocationID = @LocID AND "
            End If
            strSelectCmd = strSelectCmd & " ProductAr.productid = @ProductID and ProductAr.BalanceQty>0" & " " _
                                        & " and ProductAr.Hold=0 and Productar.ExpiryDate > @LoginDate  " _
                                        & " order by expdate desc, ArDate DESC "

            ' Puts the Query
            With myCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                .Parameters.AddWithValue("@LocID", DbText(gstrLocID))
                .Parameters.AddWithValue("@ProductID", DbText(strProductID))
                ' @LoginDate is passed as a Date, not through DbText, so the expiry comparison is
                ' made on date values.
                .Parameters.AddWithValue("@LoginDate", DtLoginDate)
            End With

            ' Fills the Dataset
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myData, "Batch")
            ' Clears The parameters
            With myCommand
                .Parameters.Clear()
            End With
            ' Returning inside Try still runs Finally, which closes the connection. Setting myData
            ' to Nothing there drops only the local reference, not the DataSet already handed
            ' back.
            Return myData
        Catch objExp As Exception
            objError = objExp
            ' This Nothing never reaches the caller, because Finally sees objError set and throws.
            ' Callers therefore receive either the DataSet or an ApplicationException.
            Return Nothing
        Finally

            ' Finally runs after both Return and Catch, so this close covers the success path and
            ' the failure path alike.
            If objDbConnection.State = ConnectionState.Open Then
                objDbConnection.Close()
            End If
            objDbConnection = Nothing
            objDataBase = Nothing
            myCommand = Nothing
            myData = Nothing
            myAdapter = Nothing
            If Not (objError Is Nothing) Then
                ' The new message joins the original message, a line break, the class name and the
                ' name of the method where the error arose. Only the text is carried; the original
                ' exception is not attached as an inner exception.
                Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function


''' <summary>
''' Fills only BatchAlloc, like the first query of getBatchAlloc, but takes comma-separated lists of
''' product and location ids. Stock is matched on the hierarchy node's location rather than the
''' Document's, there is no company filter, and the result has no LandedRate or DocumentID column.
''' </summary>
Public Function getAllLocProdbatches(ByVal strDocumentID As String, ByVal strLocationID As String, ByVal strProductID As String) As DataSet
        Dim strSelectCmd As String = ""
        Dim myData As New DataSet()
        Dim objError As Exception = Nothing
        Dim objDataBase As New DataBaseAccessSystem
        Dim objDbConnection As SqlConnection = objDataBase.dbConnection()
        Dim myCommand As New SqlCommand
        Dim myAdapter As New SqlDataAdapter
        Try

            strSelectCmd = " SELECT SmplOrderDtls.ProductID, comLocMstr.LocName as LocationName,"
            ' Column names differ from getBatchAlloc: Employee instead of EmployeeName, and
            ' [Ord.Qty] instead of OrderQty. Code that reads either result by column name must use
            ' the matching set.
            strSelectCmd = strSelectCmd & "  comLocMstr.LocationID, isnull(cmsEmployee.EmployeeName,'VACANT') as Employee, "
            strSelectCmd = strSelectCmd & " isnull(cmsEmployee.EmployeeID,'VACANT') as EmployeeID, Product.Code as ProdCode, Product.Name as ProdName, SmplOrderDtls.PendingQTY AS [Ord.Qty], 0 AS AllowedQty,"
            strSelectCmd = strSelectCmd & " isnull(ProductAr.BatchNo,'') as BatchID, isnull(ProductAr.BalanceQty,0) as AvailQty, 0 AS AllocQty, "
            strSelectCmd = strSelectCmd & " cmsMarketingHierarchy.MarketingHierarchyID, cmsMarketingHierarchy.MarketingHierarchyCode , cmsMarketingHierarchy.MarketingHierarchyName ,"
            strSelectCmd = strSelectCmd & " ProductAr.ProductARID"
            strSelectCmd = strSelectCmd & " FROM comLocMstr INNER JOIN "
            strSelectCmd = strSelectCmd & " SmplOrderDtls INNER JOIN "
            strSelectCmd = strSelectCmd & " cmsMarketingHierarchy ON SmplOrderDtls.MarketingHierarchyID = cmsMarketingHierarchy.MarketingHierarchyID ON "
            strSelectCmd = strSelectCmd & " comLocMstr.LocationID = cmsMarketingHierarchy.LocationID inner join "
            strSelectCmd = strSelectCmd & " Product ON SmplOrderDtls.ProductID = Product.ProductID left outer join "
            strSelectCmd = strSelectCmd & " cmsEmployee RIGHT OUTER JOIN "
            strSelectCmd = strSelectCmd & " cmsEmployeeDetails ON cmsEmployee.EmployeeID = cmsEmployeeDetails.EmployeeID AND cmsEmployeeDetails.Todate IS NULL ON "
            strSelectCmd = strSelectCmd & " cmsMarketingHierarchy.MarketingHierarchyID = cmsEmployeeDetails.SalesHierarchyID left outer JOIN "
            strSelectCmd = strSelectCmd & " (select BatchNo, BalanceQty,ProductID, ProductArID, LocationID from ProductAr "
            ' The product list is turned into numbered parameters once. The same name list, such
            ' as @ProductID_0,@ProductID_1, is placed in both IN clauses, so each value is bound a
            ' single time but used twice.
            Dim strProductParams As String = AddInListParameters(myCommand, "ProductID", strProductID)
            strSelectCmd = strSelectCmd & " where productid in (" & strProductParams & ")"
            strSelectCmd = strSelectCmd & " and BalanceQty>0 )ProductAr on comLocMstr.locationid = productar.locationid "
            strSelectCmd = strSelectCmd & " and smplOrderDtls.ProductID = ProductAr.ProductID"
            strSelectCmd = strSelectCmd & " WHERE SmplOrderDtls.DocumentID = @DocumentID "
            If strLocationID <> "" Then
                ' Location ids go through the same helper with the LocationID prefix, so a list
                ' such as 'L1','L2' becomes @LocationID_0,@LocationID_1.
                strSelectCmd = strSelectCmd & " and comLocMstr.locationID in (" & AddInListParameters(myCommand, "LocationID", strLocationID) & ")"
            End If
            If strProductID <> "" Then
                strSelectCmd = strSelectCmd & " and SmplOrderDtls.ProductID in (" & strProductParams & ")"
            End If
            strSelectCmd = strSelectCmd & " and SmplOrderDtls.PendingQTY>0"
            With myCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                ' Only @DocumentID is added here, because the list parameters were already put on
                ' myCommand while the text was being built. Parameters.Clear later removes both
                ' kinds.
                .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
            End With
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myData, "BatchAlloc")
            With myCommand
                .Parameters.Clear()
            End With
            Return myData
        Catch objExp As Exception
            objError = objExp
            Return Nothing
        Finally

            If objDbConnection.State = ConnectionState.Open Then
                objDbConnection.Close()
            End If
            objDbConnection = Nothing
            objDataBase = Nothing
            myCommand = Nothing
            myData = Nothing
            myAdapter = Nothing
            If Not (objError Is Nothing) Then
                Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' For one order document, lists each pending line with the employee named on the line, plus
    ''' the hierarchy node and location of that employee's open assignment. The result goes into
    ''' table EmpAlloc with AllocQty 0.
    ''' </summary>
    Public Function GetEmpAlloc(ByVal strDocumentID As String, ByVal strLocationID As String, ByVal strProductID As String) As DataSet
        Dim strSelectCmd As String = ""
        Dim myData As New DataSet()
        Dim objError As Exception = Nothing
        Dim objDataBase As New DataBaseAccessSystem
        Dim objDbConnection As SqlConnection = objDataBase.dbConnection()
        Dim myCommand As New SqlCommand
        Dim myAdapter As New SqlDataAdapter
        Try

            ' The node comes from cmsEmployeeDetails.SalesHierarchyID, not from the line's own
            ' MarketingHierarchyID. A line whose employee has no open assignment finds no node and
            ' is dropped.
            strSelectCmd = " SELECT  SmplOrderDtls.ProductID, cmsMarketingHierarchy.LocationID,"
            strSelectCmd = strSelectCmd & " comLocMstr.LocName as LocationName, cmsMarketingHierarchy.MarketingHierarchyID,  cmsMarketingHierarchy.MarketingHierarchyCode ,cmsMarketingHierarchy.MarketingHierarchyName ,"
            strSelectCmd = strSelectCmd & " isnull(cmsEmployee.EmployeeName,'VACANT') as EmployeeName , cmsEmployee.EmployeeID as EmployeeID, SmplOrderDtls.PendingQTY as OrderQty,"
            strSelectCmd = strSelectCmd & " 0 as AllocQty FROM SmplOrderDtls   inner join"
            strSelectCmd = strSelectCmd & " cmsEmployee ON smplorderdtls.EmployeeID =cmsEmployee.Employeeid RIGHT OUTER JOIN"
            strSelectCmd = strSelectCmd & " cmsEmployeeDetails ON cmsEmployee.EmployeeID = cmsEmployeeDetails.EmployeeID"
            strSelectCmd = strSelectCmd & " AND cmsEmployeeDetails.Todate IS NULL  "
            ' The details row must belong to the same employee as the line and must be open
            ' (ToDate null). The ToDate test appears twice with the same effect.
            strSelectCmd = strSelectCmd & " and cmsEmployeeDetails.EmployeeID  = smplorderdtls.EmployeeID and cmsEmployeeDetails.ToDate IS NULL  "
            strSelectCmd = strSelectCmd & " INNER JOIN cmsMarketingHierarchy ON "
            strSelectCmd = strSelectCmd & " cmsEmployeeDetails.SalesHierarchyID = cmsMarketingHierarchy.MarketingHierarchyID INNER JOIN"
            strSelectCmd = strSelectCmd & " comLocMstr ON cmsMarketingHierarchy.LocationID = comLocMstr.LocationID"
            ' Filtering on SmplOrderDtls.DocumentID in WHERE removes the rows that the right outer
            ' join adds for unmatched assignments. In effect, only lines with both a matched
            ' employee and an assignment remain.
            strSelectCmd = strSelectCmd & " WHERE SmplOrderDtls.DocumentID = @DocumentID"
            If strLocationID <> "" Then
                strSelectCmd = strSelectCmd & " and comLocMstr.locationID = @LocationID"
            End If
            If strProductID <> "" Then
                strSelectCmd = strSelectCmd & " and SmplOrderDtls.ProductID = @ProductID"
            End If
            strSelectCmd = strSelectCmd & " and SmplOrderDtls.PendingQTY>0"

            With myCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                .Parameters.AddWithValue("@LocationID", DbText(strLocationID))
                .Parameters.AddWithValue("@ProductID", DbText(strProductID))
            End With
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myData, "EmpAlloc")
            With myCommand
                .Parameters.Clear()
            End With
            Return myData
        Catch objExp As Exception
            objError = objExp
            Return Nothing
        Finally

            If objDbConnection.State = ConnectionState.Open Then
                objDbConnection.Close()
            End If
            objDbConnection = Nothing
            objDataBase = Nothing
            myCommand = Nothing
            myData = Nothing
            myAdapter = Nothing
            If Not (objError Is Nothing) Then
                Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function

''' <summary>
''' Summarises one order document by product into table ProdAlloc. Each row gives the total pending
''' quantity, the stock available at gstrLocID, and a proposed AllocQty equal to the smaller of the
''' two.
''' </summary>
Public Function cmdView_Click(ByVal strCompCode As String, ByVal strDocumentID As String, ByVal strLocationID As String, _
 ByVal gstrLocID As String, ByVal dtLoginDate As Date) As DataSet
        Dim strSelectCmd As String = ""
        Dim myData As New DataSet()
        Dim objError As Exception = Nothing
        Dim objDataBase As New DataBaseAccessSystem
        Dim objDbConnection As SqlConnection = objDataBase.dbConnection()
        Dim myCommand As New SqlCommand
        Dim myAdapter As New SqlDataAdapter
        Try
            ' The CASE takes the lesser value. Pending 30 against 20 available gives 20, and
            ' pending 10 against 50 gives 10. A product with no usable stock gets AvailQty 0 and
            ' AllocQty 0 through the left join and isnull.
            strSelectCmd = " SELECT SmplOrder.DocumentID, SmplOrder.ProductID, Product.Code AS [ProductCode], "
            strSelectCmd = strSelectCmd & " Product.Name AS [ProductName], SUM(isnull(SmplOrderDtls.PendingQTY,0)) "
            strSelectCmd = strSelectCmd & " AS OrderQty, isnull(ProductAr.AvailQty,0) AS AvailQty, "
            strSelectCmd = strSelectCmd & " case when SUM(isnull(SmplOrderDtls.PendingQTY,0))< isnull(ProductAr.AvailQty,0) then "
            strSelectCmd = strSelectCmd & "  SUM(isnull(SmplOrderDtls.PendingQTY,0)) else isnull(ProductAr.AvailQty,0)  End AS AllocQty "
            strSelectCmd = strSelectCmd & " FROM SmplOrder INNER JOIN Document on SmplOrder.DocumentID = Document.DocumentID inner join "
            strSelectCmd = strSelectCmd & " SmplOrderDtls ON SmplOrder.DocumentID = SmplOrderDtls.DocumentID "
            ' Header and detail rows are paired on document, product and designation. A detail
            ' line therefore counts only under the header row that has the same designation.
            strSelectCmd = strSelectCmd & " AND SmplOrder.ProductID = SmplOrderDtls.ProductID AND "
            strSelectCmd = strSelectCmd & " SmplOrder.Designation = SmplOrderDtls.OrderDesignation INNER JOIN "
            strSelectCmd = strSelectCmd & " cmsMarketingHierarchy ON SmplOrderDtls.MarketingHierarchyID = cmsMarketingHierarchy.MarketingHierarchyID "
            strSelectCmd = strSelectCmd & " INNER JOIN"
            strSelectCmd = strSelectCmd & " Product ON SmplOrder.ProductID = Product.ProductID LEFT OUTER JOIN"
            ' Available stock is summed per location and product over rows not on hold and
            ' expiring after the login date. The HAVING drops products whose sum is zero or less,
            ' and the outer isnull then reports them as 0.
            strSelectCmd = strSelectCmd & " (SELECT SUM(isnull(BalanceQty,0)) AS AvailQty, ProductID, LocationID "
            strSelectCmd = strSelectCmd & " FROM ProductAr AS ProductAr_1 where ProductAr_1.locationID = @LocID and ProductAr_1.Hold=0 and ProductAr_1.expiryDate > @LoginDate"
            strSelectCmd = strSelectCmd & " GROUP BY LocationID, ProductID"
            strSelectCmd = strSelectCmd & " HAVING (SUM(isnull(BalanceQty,0)) > 0)) AS ProductAr ON "
            strSelectCmd = strSelectCmd & " SmplOrder.ProductID = ProductAr.ProductID "
            strSelectCmd = strSelectCmd & " WHERE SmplOrder.DocumentID = @DocumentID"
            If strLocationID <> "" Then
                strSelectCmd = strSelectCmd & " and cmsMarketingHierarchy.locationID = @LocationID"
            End If
            If strCompCode <> "" Then
                strSelectCmd = strSelectCmd & " and Document.CompanyID = @CompanyID"
            End If
            strSelectCmd = strSelectCmd & " and SmplOrderDtls.PendingQTY > 0"

            ' isnull(ProductAr.AvailQty,0) appears in GROUP BY because it is selected and used in
            ' the CASE without an aggregate. It has one value per product, since the derived table
            ' holds at most one row per product at @LocID.
            strSelectCmd = strSelectCmd & " GROUP BY SmplOrder.DocumentID, SmplOrder.ProductID, Product.Code, "
            strSelectCmd = strSelectCmd & " Product.Name , isnull(ProductAr.AvailQty,0) "

            With myCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                .Parameters.AddWithValue("@LocID", DbText(gstrLocID))
                .Parameters.AddWithValue("@LoginDate", dtLoginDate)
                .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                .Parameters.AddWithValue("@LocationID", DbText(strLocationID))
                .Parameters.AddWithValue("@CompanyID", DbText(strCompCode))
            End With
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myData, "ProdAlloc")
            With myCommand
                .Parameters.Clear()
            End With
            Return myData
        Catch objExp As Exception
            objError = objExp
            Return Nothing
        Finally

            If objDbConnection.State = ConnectionState.Open Then
                objDbConnection.Close()
            End If
            objDbConnection = Nothing
            objDataBase = Nothing
            myCommand = Nothing
            myData = Nothing
            myAdapter = Nothing
            If Not (objError Is Nothing) Then
                Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
End Function
    ''' <summary>
    ''' Lists, into table Locations sorted by name, the distinct hierarchy-node locations that have
    ''' at least one pending line on a document not marked Deleted or Executed. The company is
    ''' required; the document's location is an optional extra filter.
    ''' </summary>
    Public Function frmSpInvoice_Load(ByVal strCompanyID As String, ByVal strLOcationID As String) As DataSet

        Dim strSelectCmd As String = ""
        Dim myData As New DataSet()
        Dim objError As Exception = Nothing
        Dim objDataBase As New DataBaseAccessSystem
        Dim objDbConnection As SqlConnection = objDataBase.dbConnection()
        Dim myCommand As New SqlCommand()
        Dim myAdapter As New SqlDataAdapter

        Try
            ' LocationID is cast to varchar(50), so the column comes back as text.
            strSelectCmd = " SELECT DISTINCT cast(comLocMstr.LocationID as varchar(50)) as LocationID, comLocMstr.Name"
            strSelectCmd = strSelectCmd & " FROM SmplOrder INNER JOIN Document on SmplOrder.DocumentID = Document.DocumentID inner join "
            strSelectCmd = strSelectCmd & " SmplOrderDtls ON SmplOrder.DocumentID = SmplOrderDtls.DocumentID AND SmplOrder.ProductID = SmplOrderDtls.ProductID AND "
            strSelectCmd = strSelectCmd & " SmplOrder.Designation = SmplOrderDtls.OrderDesignation INNER JOIN"
            strSelectCmd = strSelectCmd & " cmsMarketingHierarchy ON SmplOrderDtls.MarketingHierarchyID = cmsMarketingHierarchy.MarketingHierarchyID INNER JOIN"
            strSelectCmd = strSelectCmd & " comLocMstr ON cmsMarketingHierarchy.LocationID = comLocMstr.LocationID"
            ' SaveInvoice sets an order to Executed once nothing is pending on it. Fully invoiced
            ' orders therefore drop out of this list, while Partly Executed ones stay.
            strSelectCmd = strSelectCmd & " WHERE  (SmplOrderDtls.PendingQTY) >0 and Document.ImportStatus not in ('Deleted', 'Executed')"
            ' Unlike the optional company filters elsewhere, this one is always applied, and it
            ' tests the location master's CompanyID rather than the Document's.
            strSelectCmd = strSelectCmd & " and comLocMstr.CompanyID = @CompanyID"

            If strLOcationID <> "" Then
                ' strLOcationID narrows by the location stored on the Document. The returned
                ' LocationID is the hierarchy node's location, and the two can differ.
                strSelectCmd = strSelectCmd & " and Document.LocationID = @LocationID"
            End If
            strSelectCmd = strSelectCmd & " order by comLocMstr.Name "
            With myCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                .Parameters.AddWithValue("@CompanyID", DbText(strCompanyID))
                .Parameters.AddWithValue("@LocationID", DbText(strLOcationID))
            End With

            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myData, "Locations")
            With myCommand
                .Parameters.Clear()
            End With
            Return myData

        Catch objExp As Exception
            objError = objExp
            Return Nothing
        Finally

            If objDbConnection.State = ConnectionState.Open Then
                objDbConnection.Close()
            End If
            objDbConnection = Nothing
            objDataBase = Nothing
            myCommand = Nothing
            myData = Nothing
            myAdapter = Nothing
            If Not (objError Is Nothing) Then
                Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists, in table Order, the open order documents that have pending lines, optionally for one
    ''' hierarchy location. DocumentNumber is rebuilt as the text 'number ; dd/mm/yyyy' using
    ''' CONVERT style 103.
    ''' </summary>
    Public Function cmbLocation_SelectionChangeCommitted(ByVal strCompCode As String, ByVal strLocationID As String) As DataSet
        Dim strSelectCmd As String = ""
        Dim myData As New DataSet()
        Dim objError As Exception = Nothing
        Dim objDataBase As New DataBaseAccessSystem
        Dim objDbConnection As SqlConnection = objDataBase.dbConnection()
        Dim myCommand As New SqlCommand()
        Dim myAdapter As New SqlDataAdapter
        Try
            ' The raw DOCUMENTDATE and DocumentNumber are selected as well, because with SELECT
            ' DISTINCT an ORDER BY may use only selected columns.
            strSelectCmd = " SELECT DISTINCT cast(Document.DocumentNumber as varchar(10)) + ' ; '"
            strSelectCmd = strSelectCmd & " + CONVERT(varchar(20),Document.DOCUMENTDATE,103) as DocumentNumber, "
            strSelectCmd = strSelectCmd & " cast([Document].DocumentID as varchar(50)) as DocumentID,"
            strSelectCmd = strSelectCmd & " Document.DOCUMENTDATE,Document.DocumentNumber"
            strSelectCmd = strSelectCmd & " FROM SmplOrder INNER JOIN"
            strSelectCmd = strSelectCmd & " SmplOrderDtls ON SmplOrder.DocumentID = SmplOrderDtls.DocumentID"
            strSelectCmd = strSelectCmd & " AND SmplOrder.ProductID = SmplOrderDtls.ProductID AND "
            strSelectCmd = strSelectCmd & " SmplOrder.Designation = SmplOrderDtls.OrderDesignation inner JOIN "
            strSelectCmd = strSelectCmd & " cmsmarketinghierarchy ON SmplOrderDtls.MarketingHierarchyID  = cmsmarketinghierarchy.MarketingHierarchyID "
            ' The details join is a left join, but the Todate IS NULL test in WHERE keeps only
            ' rows with an open assignment or with no details row at all. A document whose lines
            ' match only closed assignments is left out.
            strSelectCmd = strSelectCmd & " LEFT OUTER JOIN cmsEmployeeDetails ON SmplOrderDtls.EmployeeID = cmsEmployeeDetails.EmployeeID INNER JOIN "
            strSelectCmd = strSelectCmd & " [Document] ON SmplOrder.DocumentID = [Document].DocumentID"
            ' Each WHERE fragment ends with 'and' before the next one. The optional location
            ' condition sits between the status test and the Todate test, so moving a fragment
            ' means moving its connecting 'and' too.
            strSelectCmd = strSelectCmd & " WHERE "
            strSelectCmd = strSelectCmd & " Document.ImportStatus not in ('Deleted','Executed') and "

            ' Trim makes a location made only of spaces count as empty here. The company check has
            ' no such trim.
            If Trim(strLocationID) <> "" Then
                strSelectCmd = strSelectCmd & "  cmsmarketinghierarchy.LocationID = @LocationID and "
            End If
            strSelectCmd = strSelectCmd & " (cmsEmployeeDetails.Todate IS NULL) AND (SmplOrderDtls.PendingQTY > 0)"
            If strCompCode <> "" Then
                strSelectCmd = strSelectCmd & " And (Document.CompanyID = @CompanyID)"
            End If
            strSelectCmd = strSelectCmd & " order by Document.DOCUMENTDATE,Document.DocumentNumber"
            With myCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                .Parameters.AddWithValue("@LocationID", DbText(strLocationID))
                .Parameters.AddWithValue("@CompanyID", DbText(strCompCode))
            End With

            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myData, "Order")
            With myCommand
                .Parameters.Clear()
            End With
            Return myData
        Catch objExp As Exception
            objError = objExp
            Return Nothing
        Finally

            If objDbConnection.State = ConnectionState.Open Then
                objDbConnection.Close()
            End If
            objDbConnection = Nothing
            objDataBase = Nothing
            myCommand = Nothing
            myData = Nothing
            myAdapter = Nothing
            If Not (objError Is Nothing) Then
                Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function


''' <summary>
''' Returns the document's distinct product ids as one string of quoted, comma-separated values, or
''' an empty string when the document has none.
''' </summary>
Public Function GetProductList(ByVal strDocumentID As String) As String
        Dim strSelectCmd As String = ""
        Dim myData As New DataSet()
        Dim objError As Exception = Nothing
        Dim objDataBase As New DataBaseAccessSystem
        Dim objDbConnection As SqlConnection = objDataBase.dbConnection()
        Dim myCommand As New SqlCommand()
        Dim myAdapter As New SqlDataAdapter
        Try
            strSelectCmd = ""
            strSelectCmd = " select distinct ProductID from SmplOrder "
            strSelectCmd = strSelectCmd & " where "
            strSelectCmd = strSelectCmd & " DocumentID = @DocumentID"
            With myCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
            End With
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myData, "ProdList")
            With myCommand
                .Parameters.Clear()
            End With
            Dim strProductList As String
            strProductList = ""
            ' For rows A and B the loop builds 'A','B', and Left removes the trailing comma to
            ' give 'A','B'. AddInListParameters strips this quoting when it binds list values.
            If myData.Tables("ProdList").DefaultView.Count > 0 Then
                Dim i As Integer
                For i = 0 To myData.Tables("ProdList").DefaultView.Count - 1
                    strProductList = strProductList & "'" & myData.Tables("ProdList").DefaultView(i).Item(0).ToString & "',"
                Next
                strProductList = Left(strProductList, Len(strProductList) - 1)
            End If
            Return strProductList
        Catch objExp As Exception
            ' The empty string returned here does not reach the caller, because Finally then
            ' throws the wrapped error.
            myData = Nothing
            objError = objExp
            Return ""
        Finally

            If objDbConnection.State = ConnectionState.Open Then
                objDbConnection.Close()
            End If
            objDbConnection = Nothing
            objDataBase = Nothing
            myCommand = Nothing
            myData = Nothing
            If Not (objError Is Nothing) Then
                Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function
''' <summary>
''' Returns, in the same quoted comma form as GetProductList, the distinct location ids of the
''' hierarchy nodes used on the document's order lines, optionally for one product.
''' </summary>
Public Function GetLocationList(ByVal strDocumentID As String, ByVal strProductID As String) As String
        Dim strSelectCmd As String = ""
        Dim myData As New DataSet()
        Dim objError As Exception = Nothing
        Dim objDataBase As New DataBaseAccessSystem
        Dim objDbConnection As SqlConnection = objDataBase.dbConnection()
        Dim myCommand As New SqlCommand()
        Dim myAdapter As New SqlDataAdapter
        Try
            strSelectCmd = ""
            ' PendingQTY is not tested, so lines that are already fully drawn down still
            ' contribute their location.
            strSelectCmd = strSelectCmd & " select DISTINCT comlocmstr.LocationID from comLocMstr "
            strSelectCmd = strSelectCmd & " inner join cmsMarketingHierarchy on comLocMstr.LocationID = cmsMarketingHierarchy.LocationID "
            strSelectCmd = strSelectCmd & " inner join SmplOrderDtls on cmsMarketingHierarchy.MarketingHierarchyID = SmplOrderDtls.MarketingHierarchyID"
            strSelectCmd = strSelectCmd & " where SmplOrderDtls.DocumentID = @DocumentID"
            If strProductID <> "" Then
                strSelectCmd = strSelectCmd & " and SmplOrderDtls.ProductID = @ProductID"
            End If

            With myCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                .Parameters.AddWithValue("@ProductID", DbText(strProductID))
            End With
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myData, "LocationList")
            With myCommand
                .Parameters.Clear()
            End With
            Dim strLocationList As String
            strLocationList = ""
            If myData.Tables("LocationList").DefaultView.Count > 0 Then
                Dim i As Integer
                For i = 0 To myData.Tables("LocationList").DefaultView.Count - 1
                    strLocationList = strLocationList & "'" & myData.Tables("LocationList").DefaultView(i).Item(0).ToString & "',"
                Next
                strLocationList = Left(strLocationList, Len(strLocationList) - 1)
            End If
            Return strLocationList
        Catch objExp As Exception
            myData = Nothing
            objError = objExp
            Return ""
        Finally

            If objDbConnection.State = ConnectionState.Open Then
                objDbConnection.Close()
            End If
            objDbConnection = Nothing
            objDataBase = Nothing
            myCommand = Nothing
            myData = Nothing
            If Not (objError Is Nothing) Then
                Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a one-column table with each LocationID found on BatchAlloc rows whose AllocQty is
    ''' above zero, listed in order of first appearance in the filtered view.
    ''' </summary>
    Private Function GetDistinctLocationsFromDataset(ByVal dstData As DataSet) As DataTable
        Dim ObjError As Exception = Nothing
        Dim dtb As New DataTable
        Try
            dtb.Columns.Add("LocationID", Type.GetType("System.String"))
            Dim dtr As DataRow

            Dim dtbAllocDetails As DataTable = dstData.Tables("BatchAlloc")
            ' The RowFilter is set on the table's shared DefaultView and left in place.
            ' SaveInvoice replaces it with its own per-location filter.
            dtbAllocDetails.DefaultView.RowFilter = "AllocQty>0"
            dtr = dtb.NewRow()
            ' The first filtered row is taken without a count check. When no row has AllocQty
            ' above zero, the index access throws and the Catch wraps it, so SaveInvoice rolls
            ' back before writing anything.
            dtr.Item("LocationID") = dtbAllocDetails.DefaultView(0).Item("LocationID").ToString
            dtb.Rows.Add(dtr)

            Dim lngAllocRowIndex As Integer

            For lngAllocRowIndex = 1 To dtbAllocDetails.DefaultView.Count - 1
                ' Duplicates are found by filtering the result table on the candidate id; a count
                ' of zero means the id is not yet listed. For example, filtered locations L1, L2,
                ' L1 give L1 and L2.
                dtb.DefaultView.RowFilter = "LocationID = '" & dtbAllocDetails.DefaultView(lngAllocRowIndex).Item("LocationID").ToString & "'"
                If dtb.DefaultView.Count = 0 Then
                    dtr = dtb.NewRow()
                    dtr.Item("LocationID") = dtbAllocDetails.DefaultView(lngAllocRowIndex).Item("LocationID").ToString
                    dtb.Rows.Add(dtr)
                End If
            Next
            dtbAllocDetails = Nothing
            Return dtb
        Catch ex As Exception
            ObjError = ex
            Return Nothing
        Finally
            If Not (ObjError Is Nothing) Then
                Throw New ApplicationException(ObjError.Message & vbCrLf & TypeName(Me) & ":" & ObjError.TargetSite.Name)
            End If
            ObjError = Nothing
        End Try

    End Function
''' <summary>
''' Posts the allocations in the BatchAlloc table of dstData inside one transaction. For each
''' location with AllocQty above zero it creates one SMST Document and one SmplInvoice header. Each
''' allocation row then gets stock, sub-invoice and detail rows, and draws down
''' ProductAr.ApprovedQty and the order line's PendingQty. The method returns a message naming the
''' last document number created; ErrMsg receives any e-mail address problems.
''' </summary>
Public Function SaveInvoice(ByVal StrCompanyID As String, _
 ByVal strLOBID As String, _
ByVal StrFinancialyearID As String, _
ByVal strCompanyCurrencyID As String, _
 ByVal strUserName As String, _
ByVal dtLoginDate As Date, _
 ByVal strExchangeRate As Integer, _
ByVal strLoginLocation As String, _
 ByVal strStoreID As String, _
ByVal strSampleAccountID As String, _
ByVal dstData As DataSet, _
            ByRef ErrMsg As String) As String

        Dim strInsertCommand As String = ""
        Dim strError As String
        Dim ObjError As Exception = Nothing
        Dim objDataBase As New DataBaseAccessSystem
        Dim objDbConnection As SqlConnection = objDataBase.dbConnection()
        ' BeginTransaction needs an open connection, so this relies on dbConnection returning one
        ' already open. The transaction starts before the Try.
        Dim objDbTransaction As SqlTransaction = objDbConnection.BeginTransaction
        Dim objDbCommand As New SqlCommand
        ' dsMiscelleanous supplies the document counter and the new ids. Both of its calls are
        ' handed this connection and this transaction.
        Dim objMis As New dsMiscelleanous
        Try

            Dim DecDocumentNo As Double
            Dim strDocumentID As String
            Dim strDocumentNumbernew As String
            Dim strRefOrderID As String

            ' Get the Document Number

            Dim dtbLocations As New DataTable
            dtbLocations = GetDistinctLocationsFromDataset(dstData)
            Dim rowIndex As Integer
            ' Each pass creates a separate document, so an allocation spread over two locations
            ' yields two documents, each with its own number.
            For rowIndex = 0 To dtbLocations.Rows.Count - 1

                ' Get_Doc_ID receives the SMST type and the login location, so the counter follows
                ' the login location rather than the location being invoiced.
                DecDocumentNo = objMis.Get_Doc_ID(objDbConnection, objDbTransaction, StrCompanyID, strLoginLocation, "SMST", StrFinancialyearID, dtLoginDate, "", "", "")
                strDocumentID = objMis.GetNewID(objDbConnection, objDbTransaction)


                strInsertCommand = "Select CODE from ComLocMstr where LocationId=@LocationID"

                With objDbCommand
                    .Connection = objDbConnection
                    .CommandType = CommandType.Text
                    .CommandText = strInsertCommand
                    .Transaction = objDbTransaction
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", DbText(strLoginLocation))
                    ' The user number starts as ST/<location code>/. The code is read for the
                    ' login location, so every document in one save carries the same code.
                    strDocumentNumbernew = "ST" & "/" & .ExecuteScalar & "/"
                End With

                strInsertCommand = " select FinYearEnd from comYearMstr where YearPK=@YearID "
                strInsertCommand = strInsertCommand & " and LocationID =@LocationID"

                With objDbCommand
                    .Connection = objDbConnection
                    .CommandType = CommandType.Text
                    .CommandText = strInsertCommand
                    .Transaction = objDbTransaction
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@YearID", DbText(StrFinancialyearID))
                    .Parameters.AddWithValue("@LocationID", DbText(strLoginLocation))
                    ' The two-digit year appended here is the yy form of the financial year's
                    ' FinYearEnd for the login location.
                    strDocumentNumbernew = strDocumentNumbernew + CDate(.ExecuteScalar).ToString("yy") + "/"
                End With

                ' Adding 100000 and dropping the first character pads the counter to five digits:
                ' counter 42 gives 100042, then 00042, so the number reads ST/<code>/<yy>/00042. A
                ' counter above 99999 keeps only its last five digits.
                strDocumentNumbernew = strDocumentNumbernew + (CDbl("100000") + DecDocumentNo).ToString.Substring(1, 5)

                ' The Document row gets the login location, type SMST, the login date as document,
                ' prepared and issued date, and the user as both preparer and issuer.
                ' DocumentNumber stores the raw counter, while UserDocumentNumber stores the
                ' formatted text.
                strInsertCommand = " INSERT INTO Document(" _
                & "[DocumentID], [CompanyID], [LocationID], [LOBID],  [YearID], " _
                & "[DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber], " _
                & " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks], [PreparedBy], [ApprovedBy], " _
                & "[IssuedBy], [RefNo], [RefDate], [PreparedDate], [IssuedDate] ) VALUES(" _
                & "  @DocumentID" _
                & ",  @CompanyID" _
                & ",  @LocationID" _
                & ",  @LOBID" _
                & ",  @YearID" _
                & ",  'SMST', Null" _
                & ", @LoginDate" _
                & ", @DocumentNumber" _
                & ", @UserDocumentNumber" _
                & ",  Null, Null " _
                & ", @CurrencyID" _
                & ", @ExchangeRate" _
                & ", NULL" _
                & ",  @UserName" _
                & ",  NULL" _
                & ",  @UserName" _
                & ",  NULL" _
                & ",  @LoginDate" _
                & ", @LoginDate" _
                & ", @LoginDate" _
                & ")"

                With objDbCommand
                    .Connection = objDbConnection
                    .CommandType = CommandType.Text
                    .CommandText = strInsertCommand
                    .Transaction = objDbTransaction
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                    .Parameters.AddWithValue("@CompanyID", DbText(StrCompanyID))
                    .Parameters.AddWithValue("@LocationID", DbText(strLoginLocation))
                    .Parameters.AddWithValue("@LOBID", DbText(strLOBID))
                    .Parameters.AddWithValue("@YearID", DbText(StrFinancialyearID))
                    .Parameters.AddWithValue("@LoginDate", dtLoginDate)
                    .Parameters.AddWithValue("@DocumentNumber", DecDocumentNo)
                    .Parameters.AddWithValue("@UserDocumentNumber", DbText(strDocumentNumbernew))
                    .Parameters.AddWithValue("@CurrencyID", DbText(strCompanyCurrencyID))
                    .Parameters.AddWithValue("@ExchangeRate", strExchangeRate)
                    .Parameters.AddWithValue("@UserName", DbText(strUserName))
                    .ExecuteNonQuery()
                End With

                Dim dtbAllocDetails As DataTable = dstData.Tables("BatchAlloc")
                ' The shared view is narrowed to the current location's rows with AllocQty above
                ' zero. The id is quoted in the filter, so it is compared as text.
                dtbAllocDetails.DefaultView.RowFilter = "LocationID = '" & dtbLocations.Rows(rowIndex).Item("LocationID") & "' and AllocQty>0"

                Dim strLocationID, strMarketingHierarchyID, strEmployeeID, _
                strProductID, strBatchID, strProductARID, strLandedRate, strNStockiID As String

                Dim dblAllocQty As Double
                ' RefOrderID and LocationID come from the first row of the filtered view. After
                ' the loop, strRefOrderID holds the value from the last location processed, and
                ' the status update below uses it.
                strRefOrderID = dtbAllocDetails.DefaultView(0).Item("DocumentID").ToString
                strLocationID = dtbAllocDetails.DefaultView(0).Item("LocationID").ToString

                ' The invoice header carries the row's location, unlike the Document row, and
                ' leaves the transport fields and Amount null.
                strInsertCommand = " INSERT INTO SmplInvoice(DocumentID, RefOrderID, LocationID, LR_No, LR_Date, TransporterID, RoadPermitNo, InvoiceDate, Amount) "
                strInsertCommand = strInsertCommand & " VALUES(" _
                & "  @DocumentID" _
                & ",  @RefOrderID" _
                & ",  @LocationID" _
                & ",  NULL, NULL, NULL, NULL" _
                & ", @LoginDate" _
                & ",  NULL" _
                & ")"

                With objDbCommand
                    .Connection = objDbConnection
                    .CommandType = CommandType.Text
                    .CommandText = strInsertCommand
                    .Transaction = objDbTransaction
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                    .Parameters.AddWithValue("@RefOrderID", DbText(strRefOrderID))
                    .Parameters.AddWithValue("@LocationID", DbText(strLocationID))
                    .Parameters.AddWithValue("@LoginDate", dtLoginDate)
                    .ExecuteNonQuery()
                End With

                Dim lngAllocRowIndex As Integer
                For lngAllocRowIndex = 0 To dtbAllocDetails.DefaultView.Count - 1
                    ' Row values are read as text except AllocQty. LandedRate is held as a string
                    ' and is converted back to a number by the multiplications below.
                    strMarketingHierarchyID = dtbAllocDetails.DefaultView(lngAllocRowIndex).Item("MarketingHierarchyID").ToString
                    strEmployeeID = dtbAllocDetails.DefaultView(lngAllocRowIndex).Item("EmployeeID").ToString
                    strProductID = dtbAllocDetails.DefaultView(lngAllocRowIndex).Item("ProductID").ToString
                    strBatchID = dtbAllocDetails.DefaultView(lngAllocRowIndex).Item("BatchID")
                    strProductARID = dtbAllocDetails.DefaultView(lngAllocRowIndex).Item("ProductArID").ToString
                    dblAllocQty = dtbAllocDetails.DefaultView(lngAllocRowIndex).Item("AllocQty")
                    strLandedRate = dtbAllocDetails.DefaultView(lngAllocRowIndex).Item("LandedRate")

                    ' Update the Stock with OutQty
                    strInsertCommand = " update Stock "
                    ' The update first tries to add to an existing Stock row for this document,
                    ' product, batch record and batch. That happens when two allocation rows, for
                    ' example for two employees, draw the same batch. Cost grows by quantity times
                    ' landed rate: 5 units at 12.5 add 62.5.
                    strInsertCommand = strInsertCommand & " set OutQuantity = OutQuantity + @AllocQty, "
                    strInsertCommand = strInsertCommand & " Cost = Cost +  @Cost, "
                    strInsertCommand = strInsertCommand & " RefQuantity = RefQuantity + @AllocQty  "
                    strInsertCommand = strInsertCommand & " where"
                    strInsertCommand = strInsertCommand & " DocumentID =  @DocumentID"
                    strInsertCommand = strInsertCommand & " and ProductID = @ProductID"
                    strInsertCommand = strInsertCommand & " and ProductArID = @ProductArID"
                    strInsertCommand = strInsertCommand & " and Batch = @BatchID"

                    With objDbCommand
                        .Connection = objDbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strInsertCommand
                        .Transaction = objDbTransaction
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@AllocQty", dblAllocQty)
                        .Parameters.AddWithValue("@Cost", dblAllocQty * strLandedRate)
                        .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                        .Parameters.AddWithValue("@ProductID", DbText(strProductID))
                        .Parameters.AddWithValue("@ProductArID", DbText(strProductARID))
                        .Parameters.AddWithValue("@BatchID", DbText(strBatchID))
                    End With

                    ' Zero rows affected means this batch has no Stock row on this document yet. A
                    ' row is then inserted with a new StockID, InQuantity 0, OutQuantity and
                    ' RefQuantity equal to the allocation, Source 'T' and Status 'Updated'.
                    If objDbCommand.ExecuteNonQuery = 0 Then
                        strNStockiID = objMis.GetNewID(objDbConnection, objDbTransaction)

                        strInsertCommand = " INSERT INTO Stock(StockID, DocumentID, ProductID, StandardID, ProductArID, Batch, StoreID, AccountID, InQuantity, "
                        strInsertCommand = strInsertCommand & " OutQuantity, Source, Cost, ReasonID, Status, IsPosted, RefQuantity, LCostFactor) "
                        strInsertCommand = strInsertCommand & " VALUES(" _
                        & "  @StockID" _
                        & ",  @DocumentID" _
                        & ",  @ProductID" _
                        & ",  NULL" _
                        & ",  @ProductArID" _
                        & ",  @BatchID" _
                        & ", @StoreID" _
                        & ", @AccountID" _
                        & ", 0, @AllocQty" _
                        & ", 'T' " _
                        & ", @Cost" _
                        & ", Null " _
                        & ", 'Updated', '1', @AllocQty" _
                        & ", NULL" _
                        & ")"

                        With objDbCommand
                            .Connection = objDbConnection
                            .CommandType = CommandType.Text
                            .CommandText = strInsertCommand
                            .Transaction = objDbTransaction
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@StockID", DbText(strNStockiID))
                            .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                            .Parameters.AddWithValue("@ProductID", DbText(strProductID))
                            .Parameters.AddWithValue("@ProductArID", DbText(strProductARID))
                            .Parameters.AddWithValue("@BatchID", DbText(strBatchID))
                            .Parameters.AddWithValue("@StoreID", DbText(strStoreID))
                            .Parameters.AddWithValue("@AccountID", DbText(strSampleAccountID))
                            .Parameters.AddWithValue("@AllocQty", dblAllocQty)
                            .Parameters.AddWithValue("@Cost", dblAllocQty * strLandedRate)
                            .ExecuteNonQuery()
                        End With

                    Else
                        ' The update's parameters are still on the command, so this lookup reuses
                        ' @DocumentID, @ProductID, @ProductArID and @BatchID to fetch the existing
                        ' StockID for the detail row.
                        objDbCommand.CommandText = " select StockID from Stock where DocumentID = @DocumentID and ProductID = @ProductID and ProductArID = @ProductArID and Batch = @BatchID"
                        strNStockiID = objDbCommand.ExecuteScalar().ToString
                    End If

                    'Insert into SubInvoice
                    strInsertCommand = " if not exists(select * from SmplSubInvoice  "
                    ' A sub-invoice row is created only the first time an employee and
                    ' hierarchy-node pair appears on this document. Later rows for the same pair
                    ' reuse it.
                    strInsertCommand = strInsertCommand & " where documentid = @DocumentID"
                    strInsertCommand = strInsertCommand & " and EmployeeID = @EmployeeID"
                    strInsertCommand = strInsertCommand & " and MarketingHierarchyID = @MarketingHierarchyID)"
                    strInsertCommand = strInsertCommand & " insert into SmplSubInvoice"
                    strInsertCommand = strInsertCommand & " (DocumentID,EmployeeID,MarketingHierarchyID,SubInvoiceNo)"
                    strInsertCommand = strInsertCommand & " select @DocumentID,@EmployeeID,"
                    strInsertCommand = strInsertCommand & " @MarketingHierarchyID,"
                    ' The number counts the rows already on this document. With two existing rows,
                    ' 1000 + 2 + 1 = 1003; characters 2 to 4 of '1003' give 003, which is appended
                    ' to the prefix.
                    strInsertCommand = strInsertCommand & " @SubInvoicePrefix +  substring(cast((1000 + count(*) + 1) as varchar(5)),2,3)"
                    strInsertCommand = strInsertCommand & " from SmplSubInvoice where documentid = @DocumentID"
                    With objDbCommand
                        .Connection = objDbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strInsertCommand
                        .Transaction = objDbTransaction
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                        .Parameters.AddWithValue("@EmployeeID", DbText(strEmployeeID))
                        .Parameters.AddWithValue("@MarketingHierarchyID", DbText(strMarketingHierarchyID))
                        ' The prefix takes five characters from position 11 of the document
                        ' number. With a four-character location code, ST/ABCD/25/00042 gives
                        ' IN/00042/. A number shorter than 16 characters makes Substring throw,
                        ' and the whole save rolls back.
                        .Parameters.AddWithValue("@SubInvoicePrefix", "IN/" & strDocumentNumbernew.Substring(11, 5) & "/")
                        .ExecuteNonQuery()
                    End With


                    ' Each allocation row becomes one detail line, tied to the Stock row found or
                    ' created above and to the originating order.
                    strInsertCommand = " INSERT INTO SmplInvDtls(DocumentID, StockID, LocationID, ProductID, ProductArID, BatchID, Qty, "
                    strInsertCommand = strInsertCommand & " EmployeeID, MarketingHierarchyID, RefOrderID )"
                    strInsertCommand = strInsertCommand & " VALUES(" _
                    & "  @DocumentID" _
                    & ",  @StockID" _
                    & ",  @LocationID" _
                    & ",  @ProductID" _
                    & ",  @ProductArID" _
                    & ",  @BatchID" _
                    & ", @AllocQty" _
                    & ", @EmployeeID" _
                    & ", @MarketingHierarchyID" _
                    & ", @RefOrderID" _
                    & ")"

                    With objDbCommand
                        .Connection = objDbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strInsertCommand
                        .Transaction = objDbTransaction
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", DbText(strDocumentID))
                        .Parameters.AddWithValue("@StockID", DbText(strNStockiID))
                        .Parameters.AddWithValue("@LocationID", DbText(strLocationID))
                        .Parameters.AddWithValue("@ProductID", DbText(strProductID))
                        .Parameters.AddWithValue("@ProductArID", DbText(strProductARID))
                        .Parameters.AddWithValue("@BatchID", DbText(strBatchID))
                        .Parameters.AddWithValue("@AllocQty", dblAllocQty)
                        .Parameters.AddWithValue("@EmployeeID", DbText(strEmployeeID))
                        .Parameters.AddWithValue("@MarketingHierarchyID", DbText(strMarketingHierarchyID))
                        .Parameters.AddWithValue("@RefOrderID", DbText(strRefOrderID))
                        .ExecuteNonQuery()
                    End With


                    ' ApprovedQty on the batch record is reduced by the allocated quantity. The
                    ' row is matched on the login location, not on the allocation row's location.
                    strInsertCommand = " UPDATE ProductAr "
                    strInsertCommand = strInsertCommand & " SET "
                    strInsertCommand = strInsertCommand & " ApprovedQty = ApprovedQty - @AllocQty"
                    strInsertCommand = strInsertCommand & " WHERE LocationID = @LocationID And "
                    strInsertCommand = strInsertCommand & " ProductArID = @ProductArID"
                    With objDbCommand
                        .Connection = objDbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strInsertCommand
                        .Transaction = objDbTransaction
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@AllocQty", dblAllocQty)
                        .Parameters.AddWithValue("@LocationID", DbText(strLoginLocation))
                        .Parameters.AddWithValue("@ProductArID", DbText(strProductARID))
                        .ExecuteNonQuery()
                    End With

                    ' PendingQty on the order line drops by the same amount, keyed by order,
                    ' product, node and employee. The read methods exclude a line once this
                    ' reaches zero.
                    strInsertCommand = " UPDATE SmplOrderDtls "
                    strInsertCommand = strInsertCommand & " SET "
                    strInsertCommand = strInsertCommand & " PendingQty = PendingQty - @AllocQty"
                    strInsertCommand = strInsertCommand & " WHERE DocumentID = @RefOrderID And "
                    strInsertCommand = strInsertCommand & " ProductID = @ProductID And "
                    strInsertCommand = strInsertCommand & " MarketingHierarchyID = @MarketingHierarchyID"
                    strInsertCommand = strInsertCommand & " And EmployeeID = @EmployeeID"
                    With objDbCommand
                        .Connection = objDbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strInsertCommand
                        .Transaction = objDbTransaction
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@AllocQty", dblAllocQty)
                        .Parameters.AddWithValue("@RefOrderID", DbText(strRefOrderID))
                        .Parameters.AddWithValue("@ProductID", DbText(strProductID))
                        .Parameters.AddWithValue("@MarketingHierarchyID", DbText(strMarketingHierarchyID))
                        .Parameters.AddWithValue("@EmployeeID", DbText(strEmployeeID))
                        .ExecuteNonQuery()
                    End With
                Next
                dtbAllocDetails = Nothing
            Next

            ' Runs once, after all locations, for the order in strRefOrderID. Zero pending
            ' quantity left marks the order Executed, and anything else marks it Partly Executed.
            ' Example: lines pending 10 and 5, with 10 and 2 allocated, leave 3, giving Partly
            ' Executed.
            strInsertCommand = " select sum(PendingQTY) from SmplOrderDtls where DocumentID = @RefOrderID"
            With objDbCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strInsertCommand
                .Transaction = objDbTransaction
                .Parameters.Clear()
                .Parameters.AddWithValue("@RefOrderID", DbText(strRefOrderID))

                If .ExecuteScalar = 0 Then
                    strError = "Executed"
                Else
                    strError = "Partly Executed"
                End If
            End With

            strInsertCommand = " Update Document "
            strInsertCommand = strInsertCommand & " SET "
            ' strError only ever holds one of the two fixed words chosen above.
            strInsertCommand = strInsertCommand & " ImportStatus = '" & strError & "'"
            strInsertCommand = strInsertCommand & " Where DocumentID = @RefOrderID"
            With objDbCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strInsertCommand
                .Transaction = objDbTransaction
                .Parameters.Clear()
                .Parameters.AddWithValue("@RefOrderID", DbText(strRefOrderID))
                .ExecuteNonQuery()
            End With
            ' Everything above is committed together, so a failure before this point rolls back
            ' every document of the save. Setting the reference to Nothing keeps the Catch from
            ' attempting a rollback afterwards.
            objDbTransaction.Commit()
            objDbTransaction = Nothing

            Dim strStatus As String

            ' The e-mail switch is read after the commit and outside any transaction. The stored
            ' text must be a value CBool accepts, such as True or False, or the conversion throws.
            strInsertCommand = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
            With objDbCommand
                .Connection = objDbConnection
                .CommandType = CommandType.Text
                .CommandText = strInsertCommand
                .Transaction = objDbTransaction
                .Parameters.Clear()
                strStatus = .ExecuteScalar
            End With

            If CBool(strStatus) = True Then
                ' EmailToEmployee receives only the last document created and runs on the
                ' still-open connection. An exception from it reaches the Catch after the commit,
                ' so the caller gets an ApplicationException even though the invoice is saved.
                EmailToEmployee(strDocumentID, objDbConnection, ErrMsg)
            End If
            ' When several locations were processed, the message names only the last document
            ' number.
            Return "Document number " & strDocumentNumbernew & " Created Sucessfully"

        Catch ex As Exception
            ' The transaction reference is still set only if the failure came before Commit, so
            ' only that case is rolled back.
            If Not (objDbTransaction Is Nothing) Then
                objDbTransaction.Rollback()
            End If
            ObjError = ex
        Finally

            If objDbConnection.State = ConnectionState.Open Then
                objDbConnection.Close()
            End If
            objDbConnection = Nothing
            objDbTransaction = Nothing
            objDataBase = Nothing
            objDbCommand = Nothing
            If Not (ObjError Is Nothing) Then
                Throw New ApplicationException(ObjError.Message & vbCrLf & TypeName(Me) & ":" & ObjError.TargetSite.Name)
            End If
            ObjError = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Stores strStatus as the SampleInvoiceEmail parameter that SaveInvoice reads with CBool, so
    ''' it needs a value that CBool accepts.
    ''' </summary>
    Public Sub ChangeMailSetting(ByVal strStatus As String)
        Dim Sqlstr As String = ""
        Dim ObjError As Exception = Nothing
        Dim ObjdataBase As New DataBaseAccessSystem
        Dim ObjDbConnection As SqlConnection = ObjdataBase.dbConnection
        Dim ObjDbTransaction As SqlTransaction = ObjDbConnection.BeginTransaction
        Dim ObjSqlCommand As New SqlCommand

        Try

            Sqlstr = ""
            Sqlstr = Sqlstr & " Update comparameter set Paramvalue=@ParamValue "
            Sqlstr = Sqlstr & " where paramname = 'SampleInvoiceEmail' "
            With ObjSqlCommand
                .Connection = ObjDbConnection
                .CommandType = CommandType.Text
                .CommandText = Sqlstr
                .Transaction = ObjDbTransaction
                .Parameters.AddWithValue("@ParamValue", DbText(strStatus))
                .ExecuteNonQuery()
            End With

            ObjDbTransaction.Commit()
            ObjDbTransaction = Nothing

        Catch ex As Exception
            If Not (ObjDbTransaction Is Nothing) Then
                ObjDbTransaction.Rollback()
            End If
            ObjError = ex
        Finally
            If ObjDbConnection.State = ConnectionState.Open Then
                ObjDbConnection.Close()
            End If
            ObjDbConnection = Nothing
            ObjDbTransaction = Nothing
            ObjdataBase = Nothing
            ObjSqlCommand = Nothing
            If Not (ObjError Is Nothing) Then
                Throw New ApplicationException(ObjError.Message & vbCrLf & TypeName(Me) & ":" & ObjError.TargetSite.Name)
            End If
            ObjError = Nothing

        End Try
    End Sub


    ''' <summary>
    ''' Sends one HTML e-mail per sub-invoice of the given document. Each goes to the sub-invoice's
    ''' employee or, when its EmployeeID is empty, to the employee that GetEmployeeId finds higher
    ''' in the hierarchy. Employees without a usable address are reported by name through ErrMsg.
    ''' </summary>
    Public Function EmailToEmployee(ByVal strDocumentId As String, _
                                    ByVal ObjConn As SqlConnection, _
                                    ByRef ErrMsg As String)
        Dim smtp As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient()
        Dim mail As New System.Net.Mail.MailMessage 'new the mailmessage

        Dim ObjError As Exception = Nothing
        Dim mailTo As String
        Dim EmployeeId1 As String
        Dim BodyText As String
        Dim From As String
        Dim Bcc As String
        Dim Password As String
        Dim Port As String
        Dim Host As String
        Dim EnableSSL As Boolean
        Dim Heading As String

        Dim ObjdataBase As New DataBaseAccessSystem
        Dim CredentialsDs As New DataSet
        Dim SqlCmd As New SqlClient.SqlCommand
        Dim SqlDataAd As New SqlClient.SqlDataAdapter
        Dim strsqlstr As String
        Dim dtb As DataTable
        Dim dc As DataColumn
        Dim i As Integer = 0
        dtb = New DataTable
        ' dtb gathers, once each, the employee ids whose mail could not be sent because the
        ' address was missing, empty or badly formed.
        dc = New DataColumn("EmpId", Type.GetType("System.String"))
        dtb.Columns.Add(dc)
        Try

            ' Sender, copy address, password, port, host, SSL flag and heading are each read with
            ' one scalar query on the caller's connection. ExecuteScalar needs that connection to
            ' be open already.
            strsqlstr = " select paramvalue from comparameter where paramname = 'CredentialEMAILID' "

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsqlstr
            End With

            SqlCmd.CommandText = strsqlstr
            From = SqlCmd.ExecuteScalar

            strsqlstr = " select paramvalue from comparameter where paramname = 'CCEMAILID' "

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsqlstr
            End With

            SqlCmd.CommandText = strsqlstr
            Bcc = SqlCmd.ExecuteScalar

            strsqlstr = " select paramvalue from comparameter where paramname = 'CredentialPASSWORD' "

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsqlstr
            End With

            SqlCmd.CommandText = strsqlstr
            Password = SqlCmd.ExecuteScalar

            strsqlstr = " select paramvalue from comparameter where paramname = 'CredentialPORT' "

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsqlstr
            End With

            SqlCmd.CommandText = strsqlstr
            Port = SqlCmd.ExecuteScalar

            strsqlstr = " select paramvalue from comparameter where paramname = 'CredentialHOST' "

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsqlstr
            End With

            SqlCmd.CommandText = strsqlstr
            Host = SqlCmd.ExecuteScalar

            strsqlstr = " select paramvalue from comparameter where paramname = 'EnableSsl' "

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsqlstr
            End With

            SqlCmd.CommandText = strsqlstr
            ' The stored EnableSsl text is converted to Boolean on assignment, and Port goes
            ' through CInt further down, so both must hold convertible values.
            EnableSSL = SqlCmd.ExecuteScalar

            strsqlstr = " select paramvalue from comparameter where paramname = 'InvoiceEmailHeading' "

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsqlstr
            End With

            SqlCmd.CommandText = strsqlstr
            Heading = SqlCmd.ExecuteScalar

            ' The document's sub-invoices are loaded into InvDetails of CredentialsDs. The same
            ' DataSet later receives ProdDetails for each mail.
            strsqlstr = "Select DocumentId, EmployeeID,MarketingHierarchyID,SubInvoiceNo From smplSubInvoice Where DocumentId = @DocumentID"

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsqlstr
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", DbText(strDocumentId))
            End With

            SqlDataAd.SelectCommand = SqlCmd
            SqlDataAd.Fill(CredentialsDs, "InvDetails")


            ' The sender address also serves as the SMTP user name for the credentials.
            smtp.Credentials = New System.Net.NetworkCredential(From, Password)
            smtp.Port = CInt(Port)
            smtp.Host = Host
            smtp.EnableSsl = EnableSSL

            Dim strQry As String
            For i = 0 To CredentialsDs.Tables("InvDetails").Rows.Count - 1

                ' When a sub-invoice has no EmployeeID, the recipient id comes from GetEmployeeId,
                ' starting from that sub-invoice's hierarchy node.
                If CredentialsDs.Tables("InvDetails").Rows(i).Item("EmployeeID").ToString = "" Then
                    EmployeeId1 = GetEmployeeId(CredentialsDs.Tables("InvDetails").Rows(i).Item("MarketingHierarchyID").ToString, ObjConn)
                Else
                    EmployeeId1 = CredentialsDs.Tables("InvDetails").Rows(i).Item("EmployeeID").ToString
                End If
                ' EmployeeID2 starts as a copy of EmployeeId1 and is the id recorded when mail
                ' cannot go out.
                Dim EmployeeID2 As String = EmployeeId1
                mailTo = ""
                ' When GetEmployeeId returns Nothing, mailTo stays empty and the row takes the
                ' no-address branch below.
                If EmployeeId1 IsNot Nothing Then
                    mailTo = GetMailId(EmployeeId1, ObjConn, EmployeeID2)
                End If

                'EmailId retrived on DB Based using EmployeeId1

                If mailTo <> "" Then
                    ' The detail query collects this sub-invoice's lines: same document and
                    ' hierarchy node, and either the same employee or, for a sub-invoice without
                    ' an employee, detail lines whose employee has no cmsEmployee match.
                    strQry = "Select smplSubInvoice.SubInvoiceNo As InvNo, SmplInvoice.InvoiceDate As InvDate, IsNull(cmsEmployee.EmployeeCode, 'VACANT') As EmpCode, IsNull(cmsEmployee.EmployeeName, 'VACANT') As EmpName, cmsMarketingHierarchy.MarketingHierarchyCode As HQCode, cmsMarketingHierarchy.MarketingHierarchyName As HQName,"
                    strQry = strQry & "Product.code As ProdCode, Product.Name As ProdName, BatchID, Qty From Document Inner Join SmplInvoice On Document.DocumentId = SmplInvoice.DocumentId Inner Join smplSubInvoice On "
                    strQry = strQry & "Document.DocumentID = smplSubInvoice.DocumentId inner Join smplInvDtls On Document.DocumentID = SmplInvDtls.DocumentID  And smplInvDtls.MarketingHierarchyID = SmplSubInvoice.MarketingHierarchyId "
                    strQry = strQry & "Inner Join Product On SmplInvDtls.ProductID = Product.ProductID Left Join CmsEmployee On "
                    strQry = strQry & "cmsEmployee.EmployeeID = SmplInvDtls.EmployeeID   inner Join cmsMarketingHierarchy On "
                    strQry = strQry & "cmsMarketingHierarchy.MarketingHierarchyID = SmplInvDtls.MarketingHierarchyID "
                    If CredentialsDs.Tables("InvDetails").Rows(i).Item("EmployeeID").ToString = "" Then
                        strQry = strQry & "Where Document.DocumentID = @DocumentID And  CmsEmployee.EmployeeID is null And smplInvDtls.MarketingHierarchyId = @MarketingHierarchyID"

                    Else
                        strQry = strQry & "Where Document.DocumentID = @DocumentID And CmsEmployee.EmployeeID = @EmployeeID " & " And smplInvDtls.MarketingHierarchyId = @MarketingHierarchyID"

                    End If
                    With SqlCmd
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", DbText(strDocumentId))
                        .Parameters.AddWithValue("@EmployeeID", CredentialsDs.Tables("InvDetails").Rows(i).Item("EmployeeID").ToString)
                        .Parameters.AddWithValue("@MarketingHierarchyID", CredentialsDs.Tables("InvDetails").Rows(i).Item("MarketingHierarchyID").ToString)
                    End With
                    SqlDataAd.SelectCommand = SqlCmd
                    ' Fill appends rows to ProdDetails, so the table is cleared after each mail.
                    ' Without that, the next e-mail would repeat this sub-invoice's lines.
                    SqlDataAd.Fill(CredentialsDs, "ProdDetails")

                    strQry = "Select CompanyName From comCompanyMstr Inner Join Document On Document.CompanyId = comCompanyMstr.CompanyId"
                    strQry = strQry & " Where Document.DocumentId = @DocumentID"

                    With SqlCmd
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", DbText(strDocumentId))
                    End With
                    ' The company name is looked up again for each sub-invoice, and it comes from
                    ' the same document each time.
                    Dim Company As String = SqlCmd.ExecuteScalar

                    BodyText = ""
                    ' The header block takes territory, employee and invoice fields from the first
                    ' detail row, printing InvDate as dd/MM/yyyy, then writes one table row per
                    ' product line. With no detail rows the body stays empty, and the mail is
                    ' still sent.
                    If CredentialsDs.Tables("ProdDetails").Rows.Count > 0 Then
                        BodyText = "<p>" & Heading & "<p>"

                        BodyText = BodyText & "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'>"
                        BodyText = BodyText & " <tr><th style='border-bottom:1px solid #000000' align='center' colspan='4'>" + Company + "</th></tr>"
                        BodyText = BodyText & " <tr><th style='border-bottom:1px solid #000000' colspan='4' align = 'center'> INVOICE DETAILS </th></tr>"
                        BodyText = BodyText & "<tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> Territory Code :</th><td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & CredentialsDs.Tables("ProdDetails").Rows(0).Item("HQCode").ToString & "</td>"
                        BodyText = BodyText & " <th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>Territory Name :</th><td  style='border-bottom:1px solid #000000' align = 'left'> " & CredentialsDs.Tables("ProdDetails").Rows(0).Item("HQName").ToString & "</td></tr>"
                        BodyText = BodyText & " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>Employee Code :</th><td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & CredentialsDs.Tables("ProdDetails").Rows(0).Item("EmpCode").ToString & "</td>"
                        BodyText = BodyText & "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> Employee Name :</th><td style='border-bottom:1px solid #000000' align = 'left'> " & CredentialsDs.Tables("ProdDetails").Rows(0).Item("EmpName").ToString & "</td></tr>"
                        BodyText = BodyText & " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>Invoice Number :</th><td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & CredentialsDs.Tables("ProdDetails").Rows(0).Item("InvNo").ToString & "</td>"
                        BodyText = BodyText & "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> Invoice Date :</th><td style='border-bottom:1px solid #000000' align = 'left'> " & CDate(CredentialsDs.Tables("ProdDetails").Rows(0).Item("InvDate")).ToString("dd/MM/yyyy") & "</td></tr>"

                        BodyText = BodyText & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Code</th><th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Name</th><th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity  </th> </tr>"
                        Dim k As Integer
                        For k = 0 To CredentialsDs.Tables("ProdDetails").Rows.Count - 1
                            BodyText = BodyText & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & CredentialsDs.Tables("ProdDetails").Rows(k).Item("ProdCode").ToString & "</td>"
                            BodyText = BodyText & "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & CredentialsDs.Tables("ProdDetails").Rows(k).Item("ProdName").ToString & "</td>"
                            BodyText = BodyText & "<td style='padding-left:10px;'>" & CredentialsDs.Tables("ProdDetails").Rows(k).Item("Qty").ToString & "</td> </tr>"

                        Next
                        BodyText = BodyText & "</table>"
                    End If

                    Try
                        ' A fresh MailMessage is built for each recipient. The CCEMAILID value is
                        ' added as a visible copy address, not as a blind copy.
                        mail = New System.Net.Mail.MailMessage()

                        With mail
                            .From = New System.Net.Mail.MailAddress(From)
                            .To.Add(mailTo)
                            .CC.Add(Bcc)
                            ' The subject carries the sub-invoice number built in SaveInvoice,
                            ' such as IN/00042/003.
                            .Subject = "Invoice Number : " & CredentialsDs.Tables("InvDetails").Rows(i).Item("SubInvoiceNo").ToString
                            .Body = BodyText
                            .IsBodyHtml = True
                        End With
                        smtp.Send(mail)

                    Catch Ex As Exception
                        ' Only a send that fails with this exact address-format message is
                        ' recorded, and the match is on English text. Any other send failure is
                        ' kept, the loop moves on, and the error is raised once the loop ends.
                        If Ex.Message = "The specified string is not in the form required for an e-mail address." Then

                            ' The employee id is added only if it is not already listed, so an
                            ' employee with several failing sub-invoices is reported once.
                            If dtb.Rows.Count > 0 Then
                                Dim k As Integer
                                Dim blnListed As Boolean = False
                                For k = 0 To dtb.Rows.Count - 1
                                    If dtb.Rows(k).Item("EmpId") = EmployeeID2 Then
                                        blnListed = True
                                    End If
                                Next
                                If Not blnListed Then
                                    Dim dt As DataRow
                                    dt = dtb.NewRow()
                                    dt.Item("EmpId") = EmployeeID2
                                    dtb.Rows.Add(dt)
                                End If
                            Else
                                Dim dt As DataRow
                                dt = dtb.NewRow()
                                dt.Item("EmpId") = EmployeeID2
                                dtb.Rows.Add(dt)
                            End If

                        Else
                            ' If several sends fail this way, only the last exception is kept.
                            ObjError = Ex

                        End If
                    End Try

                    CredentialsDs.Tables("ProdDetails").Clear()
                Else

                    ' No address at all goes on the same list as a badly formed one, once per
                    ' employee. GetMailId returning Nothing also lands here, because Nothing
                    ' compares equal to "" in Visual Basic.
                    If dtb.Rows.Count > 0 Then
                        Dim j As Integer
                        Dim blnListed As Boolean = False
                        For j = 0 To dtb.Rows.Count - 1
                            If dtb.Rows(j).Item("EmpId") = EmployeeID2 Then
                                blnListed = True
                            End If
                        Next
                        If Not blnListed Then
                            Dim dt As DataRow
                            dt = dtb.NewRow()
                            dt.Item("EmpId") = EmployeeID2
                            dtb.Rows.Add(dt)
                        End If
                    Else
                        Dim dt As DataRow
                        dt = dtb.NewRow()
                        dt.Item("EmpId") = EmployeeID2
                        dtb.Rows.Add(dt)
                    End If
                End If
            Next
            If dtb.Rows.Count > 0 Then
                ' ErrMsg is overwritten, not appended, with the names from ErrorMailName. It is
                ' left untouched when every mail went out.
                ErrMsg = "Email id not in proper format : Email not send to " & ErrorMailName(dtb, ObjConn)

            End If
        Catch ex As Exception
            ObjError = ex
        Finally
            If Not (ObjError Is Nothing) Then
                Throw New ApplicationException(ObjError.Message & vbCrLf & TypeName(Me) & ":" & ObjError.TargetSite.Name)
            End If
            ObjError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one string of employee names, one scalar lookup per id in the EmpId column, each name
    ''' preceded by a space: two ids give ' Name1 Name2'. An id with no cmsEmployee row adds only
    ''' the space.
    ''' </summary>
    Public Function ErrorMailName(ByVal EmpIdOfEmptymailId As DataTable, _
                              ByVal ObjConn As SqlConnection) As String
        Dim SqlCmd As New SqlClient.SqlCommand
        Dim ObjError As Exception = Nothing
        Dim SqlstrQry As String
        Dim Name As String = ""
        Dim i As Integer
        Try
            For i = 0 To EmpIdOfEmptymailId.Rows.Count - 1
                SqlstrQry = " Select EmployeeName from cmsEmployee   "
                SqlstrQry = SqlstrQry & " Where cmsEmployee.EmployeeID = @EmployeeID"

                With SqlCmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = SqlstrQry
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@EmployeeID", EmpIdOfEmptymailId.Rows(i).Item("EmpId").ToString)

                End With
                Name = Name + " " & SqlCmd.ExecuteScalar
            Next
            Return Name

        Catch ex As Exception
            ObjError = ex
        Finally
            If Not (ObjError Is Nothing) Then
                Throw New ApplicationException(ObjError.Message & vbCrLf & TypeName(Me) & ":" & ObjError.TargetSite.Name)
            End If
            ObjError = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the active employee on the parent of the given hierarchy node. When the parent has no
    ''' active employee, the search moves one level up. Returns Nothing when the node has no parent
    ''' row, because the function then ends without a Return.
    ''' </summary>
    Public Function GetEmployeeId(ByVal HqId As String, _
                                     ByVal ObjConn As SqlConnection) As String
        Dim SqlCmd As New SqlClient.SqlCommand
        Dim ObjdataBase As New DataBaseAccessSystem
        Dim ObjError As Exception = Nothing
        Dim EmpCredentials As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim EmpId As String
        Dim SqlStrQry As String
        Dim Status As String

        Try
            ' The node is joined to its parent through ParentID. The parent's assignments and only
            ' employees with Status 'A' are left-joined, so a parent with no such employee still
            ' returns a row with empty Status and EmployeeId. Only the first returned row is read.
            SqlStrQry = "Select IsNull(CmsEmployee.Status, '') As Status, mhp.MarketingHierarchyID, IsNull(cmsEmployee.EmployeeId,'') As EmployeeId From CmsMarketingHierarchy Mh Inner Join CmsMarketingHierarchy Mhp "
            SqlStrQry = SqlStrQry & " On Mh.ParentID = mhp.MarketingHierarchyID Left Join cmsEmployeeDetails On CmsEmployeeDetails.SalesHierarchyID = Mhp.MarketingHierarchyID "
            SqlStrQry = SqlStrQry & " Left Join CmsEmployee On CmsEmployee.EmployeeID = cmsEmployeeDetails.EmployeeID And CmsEmployee.Status = 'A' "
            SqlStrQry = SqlStrQry & " Where mh.MarketingHierarchyId = @HqID"

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = SqlStrQry
                .Parameters.AddWithValue("@HqID", DbText(HqId))
            End With
            da.SelectCommand = SqlCmd
            da.Fill(EmpCredentials, "EmpId")
            If EmpCredentials.Tables("EmpId").Rows.Count > 0 Then
                EmpId = EmpCredentials.Tables("EmpId").Rows(0).Item("EmployeeID").ToString()
                Status = EmpCredentials.Tables("EmpId").Rows(0).Item("status").ToString()
                If Status = " " Then
                    Return GetEmployeeId(EmpCredentials.Tables("EmpId").Rows(0).Item("MarketingHierarchyID").ToString(), ObjConn)
                End If
                Return EmpId
            End If

        Catch ex As Exception
            ObjError = ex
        Finally
            If Not (ObjError Is Nothing) Then
                Throw New ApplicationException(ObjError.Message & vbCrLf & TypeName(Me) & ":" & ObjError.TargetSite.Name)
            End If
            ObjError = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the Email of the first address row whose SourceID is the employee. It gives '' when
    ''' that Email is null and Nothing when the employee has no address row.
    ''' </summary>
    Public Function GetMailId(ByVal EmployeeId As String, _
                               ByVal ObjConn As SqlConnection, ByRef EmployeeId1 As String) As String

        Dim SqlCmd As New SqlClient.SqlCommand
        Dim ObjdataBase As New DataBaseAccessSystem
        Dim ObjError As Exception = Nothing
        Dim MailIdDs As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Mail As String
        Dim SqlStrQry As String

        Try

            SqlStrQry = " Select IsNull(Email,'') As Email From CmsEmployee Inner Join CmsAddress On Cmsemployee.EmployeeID = cmsAddress.SourceID  "
            SqlStrQry = SqlStrQry & " Where CmsEmployee.EmployeeID = @EmployeeID"

            With SqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = SqlStrQry
                .Parameters.AddWithValue("@EmployeeID", DbText(EmployeeId))
            End With

            Mail = SqlCmd.ExecuteScalar()
            Return Mail


        Catch ex As Exception
            ObjError = ex
        Finally
            If Not (ObjError Is Nothing) Then
                Throw New ApplicationException(ObjError.Message & vbCrLf & TypeName(Me) & ":" & ObjError.TargetSite.Name)
            End If
            ObjError = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the latest DocumentDate in Counters for the company and location. MAX always yields
    ''' one row; with no dates it is null, DocDat gets Nothing, and a Date set to Nothing holds
    ''' Date.MinValue, which callers receive instead of an error.
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As Date
        Dim SelectCommand As New SqlClient.SqlCommand()
        Dim objDataBase As New DataBaseAccessSystem
        Dim dbConnection As SqlClient.SqlConnection = objDataBase.dbConnection()
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim strSelectCmd As String

        Dim ObjError As Exception = Nothing
        Dim DocDat As Date
        Try
            strSelectCmd = " Select max(DocumentDate) as DocumentDate from Counters where"
            strSelectCmd = strSelectCmd & " Counters.CompanyID = @CompanyID"
            strSelectCmd = strSelectCmd & " And Counters.LocationID = @LocationID"

            With SelectCommand
                .CommandType = CommandType.Text
                .CommandText = strSelectCmd
                .Connection = dbConnection
                .Parameters.AddWithValue("@CompanyID", DbText(strCompanyID))
                .Parameters.AddWithValue("@LocationID", DbText(strLocationID))
                dr = SelectCommand.ExecuteReader()

                While dr.Read()
                    DocDat = IIf(IsDBNull(dr.Item("DocumentDate")), Nothing, dr.Item("DocumentDate"))
                    ' Only the first row is read, and the aggregate query returns exactly one.
                    Exit While
                End While
                dr.Close()
                SelectCommand = Nothing
            End With

        Catch objException As Exception
            If dr IsNot Nothing Then
                dr.Close()
            End If
            SelectCommand = Nothing
            ObjError = objException
        Finally
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
            End If
            dbConnection = Nothing
            objDataBase = Nothing
            If Not (ObjError Is Nothing) Then
                Throw New ApplicationException(ObjError.Message & vbCrLf & TypeName(Me) & ":" & ObjError.TargetSite.Name)
            End If
            ObjError = Nothing
        End Try
        ' The return sits after the Try, so Finally has closed the connection first. On error,
        ' Finally throws and this line is not reached.
        Return DocDat
    End Function

    ''' <summary>
    ''' Maps Nothing to an empty string and returns any other string unchanged, so every text
    ''' parameter receives a string value.
    ''' </summary>
    Private Shared Function DbText(ByVal strValue As String) As String
        Return If(strValue, "")
    End Function

    Private Shared Function AddInListParameters(ByVal cmd As SqlCommand, ByVal strPrefix As String, ByVal strList As String) As String
        Dim strNames As String = ""
        Dim intIndex As Integer = 0
        For Each strItem As String In DbText(strList).Split(","c)
            Dim strValue As String = strItem.Trim()
            If strValue = "" Then Continue For
            ' Only an item wrapped in single quotes at both ends is unwrapped, and doubled quotes
            ' inside it become single ones. The quoted lists from GetProductList and
            ' GetLocationList therefore bind as bare ids. A comma inside quotes still splits the
            ' item.
            If strValue.Length >= 2 AndAlso strValue.StartsWith("'") AndAlso strValue.EndsWith("'") Then
                strValue = strValue.Substring(1, strValue.Length - 2).Replace("''", "'")
            End If
            Dim strName As String = "@" & strPrefix & "_" & intIndex.ToString()
            cmd.Parameters.AddWithValue(strName, strValue)
            strNames = If(strNames = "", strName, strNames & "," & strName)
            intIndex += 1
        Next
        Return strNames
    End Function
End Class
