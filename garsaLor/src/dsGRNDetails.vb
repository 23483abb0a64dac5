' Data-access functions for a goods-receipt (GRN) screen. Each public function gets its own
' connection from DataBaseAccessSystem.dbConnection, runs one or more SELECT statements on a
' single SqlCommand, and then either fills named tables of a new DataSet or reads a single value.
' It then closes the connection and returns. No state is kept between calls, so the functions can
' be called in any order. Two of them, FillPOAmendNo and GetPOQuantity, first resolve a purchase
' order to its root ID (RefID, falling back to its own ID) before they query amendments or
' quantities. Every function catches any exception, closes the connection and rethrows it as an
' ApplicationException that carries the message, the class name and the name of the method that
' failed.
Option Strict Off
Option Explicit On

Imports System.data
Imports System.Data.SqlClient


''' <summary>
''' Stateless query class. It has no fields, and each call builds and releases its own command,
''' adapter and connection. Because the file runs with Option Strict Off, database values are
''' assigned straight to String, Double and Integer variables, and any failed conversion is caught
''' and rethrown like every other error.
''' </summary>
Public Class dsGRNDetails
    ''' <summary>
    ''' Lists the purchase orders a GRN can be raised against, as table "PONumber". The filter
    ''' values come from row 0 of table "dtTable" in Dsfilter: supplier, location, GRN definition,
    ''' document and document date. The function first looks up the definition's product type, then
    ''' builds the main query around it. When a document ID is given, it also unions in the orders
    ''' already linked to that document's stock, so an existing GRN still shows its own orders.
    ''' </summary>
    Public Function FillPONumber(ByVal Dsfilter As DataSet) As DataSet
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()
        Dim tstrSupplierID, tstrLocationID, tstrSTypeID As String
        Dim tstrDocumentID As String
        Dim tdptEffectiveDate As DateTime
        ' Row 0 must exist and must have all five columns. Otherwise the lookup throws here,
        ' outside the Try block, so the error reaches the caller as it is rather than wrapped in
        ' an ApplicationException.
        With Dsfilter.Tables("dtTable").Rows(0)
            tstrSupplierID = .Item("AccountID")
            tstrLocationID = .Item("LocationID")
            tstrSTypeID = .Item("GrnDefinationID")
            tstrDocumentID = .Item("Documentid")
            tdptEffectiveDate = .Item("Docdate")
        End With
        Try
            strSelectQry = "" 'Date: 06-May-08.added product type cond.
            ' The ISNULL fallback lets the code test the result for "no product type" on the VB
            ' side without checking for DBNull.
            strSelectQry = "Select IsNull(Producttypeid,'00000000-0000-0000-0000-000000000000') from grndefination where grndefinationID=@GrnDefinationID"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                ' If(x, "") turns a Nothing string into an empty string, so AddWithValue never
                ' receives Nothing. The same pattern appears before every parameter in this file.
                .Parameters.AddWithValue("@GrnDefinationID", If(tstrSTypeID, ""))
            End With
            Dim tstrProductTypeID As String
            ' ExecuteScalar needs an open connection, so dbConnection has to return one already
            ' open. If the definition ID matches no row, ExecuteScalar returns Nothing and
            ' ToString throws, which reaches the caller as the ApplicationException below.
            tstrProductTypeID = cmdToExecute.ExecuteScalar.ToString

            strSelectQry = ""
            strSelectQry = strSelectQry & " SELECT  "
            ' DISTINCT is added only on the single-SELECT path. The UNION path removes duplicate
            ' rows by itself, so both paths return each order, number, date and amendment
            ' combination once.
            If tstrDocumentID = "" Then strSelectQry = strSelectQry & " Distinct"
            strSelectQry = strSelectQry & " cast(PurchaseOrder.PurchaseOrderID as varchar(50))as PurchaseOrderID, "
            strSelectQry = strSelectQry & " [Document].UserDocumentNumber as DocumentNumber,  [Document].DocumentDate, AmendmentNo"
            strSelectQry = strSelectQry & " FROM [Document] "
            strSelectQry = strSelectQry & " INNER JOIN PurchaseOrder ON [Document].DocumentID = PurchaseOrder.DocumentID "
            strSelectQry = strSelectQry & " INNER JOIN PurchaseOrderProduct ON "
            strSelectQry = strSelectQry & " PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID"
            strSelectQry = strSelectQry & " inner join product on Product.productid=purchaseorderproduct.productid"
            strSelectQry = strSelectQry & " inner join producttype on product.producttypeid=producttype.producttypeid"
            strSelectQry = strSelectQry & " WHERE (PurchaseOrder.Status = 'Approved') "
            ' Only orders with at least one line still short of its ordered quantity qualify. For
            ' example, a line of 100 with 100 received drops out, while 100 with 60 received keeps
            ' the order listed.
            strSelectQry = strSelectQry & " AND (PurchaseOrderProduct.Quantity > PurchaseOrderProduct.ReceivedQuantity)"
            strSelectQry = strSelectQry & " AND (PurchaseOrder.AccountID = @AccountID) AND (PurchaseOrder.Status in ('Approved'))"
            ' The location is matched per order line (DeliveryTo), not per order, so an order
            ' appears if any open line delivers to this location.
            strSelectQry = strSelectQry & " and (PurchaseOrderProduct.DeliveryTo = @LocationID)"
            ' Orders dated after the GRN's document date are left out.
            strSelectQry = strSelectQry & " and (Document.DocumentDate <= @DocDate) "
            ' Service purchase orders are left out of this list.
            strSelectQry = strSelectQry & " and (PurchaseOrder.IsServicePO=0) " 'date 03 jan 06
            ' The product-type filter is added only when the definition returned a real product
            ' type rather than the ISNULL fallback. With the fallback, open lines of any product
            ' type qualify.
            If tstrProductTypeID <> "00000000-0000-0000-0000-000000000000" Then
                strSelectQry = strSelectQry & " and (Product.Producttypeid in (@ProductTypeID))"
            End If

            'Date:03-aug-06
            If tstrDocumentID <> "" Then
                ' The second SELECT ignores supplier, location, status and balance. It returns
                ' every order tied to the stock rows of the given document, so orders that the
                ' document has already fully received are still listed when it is reopened.
                strSelectQry = strSelectQry & " Union"

                strSelectQry = strSelectQry & " SELECT  cast(StockPurchase.PurchaseOrderID as varchar(50))as PurchaseOrderID, "
                strSelectQry = strSelectQry & " [Document].UserDocumentNumber AS DocumentNumber, "
                strSelectQry = strSelectQry & " [Document].DocumentDate, "
                strSelectQry = strSelectQry & " PurchaseOrder.AmendmentNo"
                strSelectQry = strSelectQry & " FROM         StockPurchase INNER JOIN"
                strSelectQry = strSelectQry & " Stock ON StockPurchase.StockID = Stock.StockID INNER JOIN"
                strSelectQry = strSelectQry & " PurchaseOrder ON "
                strSelectQry = strSelectQry & " StockPurchase.PurchaseOrderID = PurchaseOrder.PurchaseOrderID "
                strSelectQry = strSelectQry & " INNER JOIN [Document] ON "
                strSelectQry = strSelectQry & " PurchaseOrder.DocumentID = [Document].DocumentID"
                ' The union has no product-type filter, so an order linked to the document appears
                ' even if its products fall outside the definition's product type.
                strSelectQry = strSelectQry & " WHERE     (Stock.DocumentID = @DocumentID)"

            End If
            ' The ORDER BY applies to the whole UNION result and sorts oldest first, then by user
            ' document number.
            strSelectQry = strSelectQry & " order by [Document].DocumentDate, Document.UserDocumentNumber "
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                ' All five parameters are attached whichever clauses were built. A parameter the
                ' final text never uses is still sent, and the server ignores it.
                .Parameters.AddWithValue("@AccountID", If(tstrSupplierID, ""))
                .Parameters.AddWithValue("@LocationID", If(tstrLocationID, ""))
                ' The date is sent as month/day/year text, so only the calendar date reaches the
                ' server and the time of day is dropped before the comparison.
                .Parameters.AddWithValue("@DocDate", tdptEffectiveDate.ToString("MM/dd/yyyy"))
                ' If the definition has no product type, this carries the fallback value but is
                ' not referenced, because the clause using it was not added.
                .Parameters.AddWithValue("@ProductTypeID", If(tstrProductTypeID, ""))
                .Parameters.AddWithValue("@DocumentID", If(tstrDocumentID, ""))
            End With

            ' SqlDataAdapter.Fill leaves an already open connection open, which is why the close
            ' block after the Try is needed.
            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                ' Fill adds table "PONumber". If the query matches nothing, the table still exists
                ' with its columns and zero rows.
                dadToExecute.Fill(dsToReturn, "PONumber")
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        ' The close runs on both the success and the failure path, before any rethrow, so the
        ' connection is released either way.
        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            ' Only the message text, the class name and the name of the method where the error
            ' arose are passed on. Callers cannot tell a database error from a missing filter row
            ' except by reading the message.
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
        ' On success the DataSet holds exactly one table, "PONumber".
        Return dsToReturn
    End Function

    ''' <summary>
    ''' Returns table "ItemNo" listing products for the GRN grid, in one of three query shapes
    ''' chosen by the purchase order ID and the form mode. Only the two order-based shapes have a
    ''' BalanceQty column. The no-order shape gives an empty StandardID, lists every product, and
    ''' does not filter by location.
    ''' </summary>
    Public Function FillItemNo(ByVal strLocationID As String, Optional ByVal tstrPurchaseorderID As String = "", Optional ByVal tformmode As String = "") As DataSet
        Dim strSelectQry As String = "" 'Date:19 sep 06
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()

        Try
            ' Edit mode on an existing order: there is no balance filter here, so lines already
            ' fully received stay in the list with a balance of zero or below and can still be
            ' edited. If the mode is "EDIT" but no order is given, the third branch runs instead.
            If tstrPurchaseorderID <> "" And tformmode = "EDIT" Then
                strSelectQry = ""
                strSelectQry = strSelectQry & " SELECT cast(PurchaseOrderProduct.StandardID as varchar(50))as StandardID,"
                strSelectQry = strSelectQry & " cast(PurchaseOrderProduct.ProductID as varchar(50))as ProductID," 'added
                ' The balance is summed per standard and product of the order. For example, two
                ' lines of the same product and standard, ordered 100 with 40 received and ordered
                ' 50 with 0 received, give a BalanceQty of 60 + 50 = 110. A NULL quantity counts
                ' as 0.
                strSelectQry = strSelectQry & "  SUM(isnull(PurchaseOrderProduct.Quantity,0) - isnull((PurchaseOrderProduct.ReceivedQuantity ),0)) AS BalanceQty, "
                strSelectQry = strSelectQry & " Product.Name, Product.Code,ProductType.Code as ProductType,  " 'Added ProductType
                strSelectQry = strSelectQry & " Code.Name AS UOM, SecUom.Name AS SecUom, Product.Formula "
                strSelectQry = strSelectQry & " FROM PurchaseOrderProduct INNER JOIN Product "
                strSelectQry = strSelectQry & " ON PurchaseOrderProduct.ProductID = Product.ProductID "
                strSelectQry = strSelectQry & " INNER JOIN Producttype ON Product.ProductTypeID=ProductType.ProductTypeID "
                strSelectQry = strSelectQry & " INNER JOIN Code ON Product.StoreUom = Code.CodeID "
                strSelectQry = strSelectQry & " Left JOIN Code SecUom ON Product.SecUnitID = SecUom.CodeID"
                ' The location filter runs before grouping. The purchase order filter sits in
                ' HAVING, which works only because PurchaseOrderID is one of the GROUP BY columns.
                strSelectQry = strSelectQry & " WHERE PurchaseOrderProduct.DeliveryTo = @LocationID"
                strSelectQry = strSelectQry & " GROUP BY PurchaseOrderProduct.StandardID,PurchaseOrderProduct.ProductID, "
                strSelectQry = strSelectQry & " Product.Name,Product.Code, Code.Name,ProductType.Code, PurchaseOrderProduct.PurchaseOrderID, "
                strSelectQry = strSelectQry & " SecUom.Name, Product.Formula "
                strSelectQry = strSelectQry & " HAVING  (PurchaseOrderProduct.PurchaseOrderID =@PurchaseOrderID) "
                strSelectQry = strSelectQry & " order by Product.Name"
            ElseIf tstrPurchaseorderID <> "" Then
                strSelectQry = ""

                strSelectQry = strSelectQry & " SELECT cast(PurchaseOrderProduct.StandardID as varchar(50))as StandardID,"
                strSelectQry = strSelectQry & " cast(PurchaseOrderProduct.ProductID as varchar(50))as ProductID, "
                strSelectQry = strSelectQry & " SUM(isnull(PurchaseOrderProduct.Quantity,0) - isnull((PurchaseOrderProduct.ReceivedQuantity ),0)) AS BalanceQty, "
                strSelectQry = strSelectQry & " Product.Name, Product.Code,ProductType.Code as ProductType, "
                strSelectQry = strSelectQry & " STOREUOM.Name AS UOM, SecUom.Name AS SecUom, Product.Formula FROM PurchaseOrderProduct "
                strSelectQry = strSelectQry & " INNER JOIN Product ON PurchaseOrderProduct.ProductID = Product.ProductID "
                strSelectQry = strSelectQry & " INNER JOIN Producttype ON Product.ProductTypeID=ProductType.ProductTypeID "
                strSelectQry = strSelectQry & " INNER JOIN Code STOREUOM ON Product.StoreUom = STOREUOM.CodeID "
                strSelectQry = strSelectQry & " Left JOIN Code SecUom ON Product.SecUnitID = SecUom.CodeID"
                strSelectQry = strSelectQry & " WHERE PurchaseOrderProduct.DeliveryTo = @LocationID"
                strSelectQry = strSelectQry & " GROUP BY PurchaseOrderProduct.StandardID, PurchaseOrderProduct.ProductID, "
                strSelectQry = strSelectQry & " Product.Name,Product.Code,ProductType.Code, STOREUOM.Name, PurchaseOrderProduct.PurchaseOrderID, "
                strSelectQry = strSelectQry & " SecUom.Name, Product.Formula "
                ' The balance is compared after summing, so one over-received line can be offset
                ' by another open line of the same product and standard.
                strSelectQry = strSelectQry & " HAVING  Sum (IsNull(PurchaseOrderProduct.Quantity, 0) - IsNull((PurchaseOrderProduct.ReceivedQuantity), 0))>0 "
                strSelectQry = strSelectQry & " and (PurchaseOrderProduct.PurchaseOrderID =@PurchaseOrderID)"
                strSelectQry = strSelectQry & "  order by Product.Name"


            ElseIf tstrPurchaseorderID = "" Then
                ' No order given: every product is listed, whatever the location. StandardID is an
                ' empty string so the column still exists for the grid.
                strSelectQry = ""
                'Date:21 oct 06
                strSelectQry = "SELECT '' as StandardID,cast(Product.ProductID as varchar(50))as ProductID,ProductType.Code as ProductType, "
                'date:21 oct 06
                strSelectQry = strSelectQry & " Product.Code, Product.Name, SecUom.Name AS SecUom, Code.Name AS UOM, Product.Formula FROM  Product INNER JOIN"
                ' The inner joins to the store unit code and the product type leave out any
                ' product that lacks either one. The secondary unit is a left join, so it may be
                ' NULL.
                strSelectQry = strSelectQry & " Code ON Product.StoreUom = Code.CodeID "
                strSelectQry = strSelectQry & " INNER JOIN Producttype ON Product.ProductTypeID=ProductType.ProductTypeID "
                strSelectQry = strSelectQry & " Left JOIN Code SecUom ON Product.SecUnitID = SecUom.CodeID"
                strSelectQry = strSelectQry & " order by Product.Name"
            End If
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                ' Both parameters are always added. The no-order query references neither, and the
                ' server ignores them.
                .Parameters.AddWithValue("@PurchaseOrderID", If(tstrPurchaseorderID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                ' Table "ItemNo" is created even when no rows match.
                dadToExecute.Fill(dsToReturn, "ItemNo")
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing

        Return dsToReturn
    End Function


    ''' <summary>
    ''' Returns table "PoAmend" with the root purchase order and all of its amendments that are
    ''' Approved or Amended and deliver to the location, ordered by amendment number. For example,
    ''' if order A has RefID NULL and amendment 0, and order B has RefID A and amendment 1, passing
    ''' either A or B resolves to A and returns A then B. The form mode argument does not affect the
    ''' query.
    ''' </summary>
    Public Function FillPOAmendNo(ByVal strPurchaseorderID As String, ByVal strLocationID As String, _
        ByVal formmode As String) As DataSet

        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String = ""
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()
        Try
            strSelectQry = ""
            ' Resolves any order or amendment to its root: the RefID when one is set, otherwise
            ' the order's own ID.
            strSelectQry = "select cast(isnull(refid,purchaseorderid) as varchar(50))as id from purchaseorder where  purchaseorderid=@PurchaseOrderID"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@PurchaseOrderID", If(strPurchaseorderID, ""))
            End With
            ' With Option Strict Off the scalar is assigned straight to the String parameter. If
            ' no order matches, it becomes Nothing and the next parameter sends an empty string.
            strPurchaseorderID = cmdToExecute.ExecuteScalar

            strSelectQry = " SELECT distinct cast(PurchaseOrder.PurchaseOrderID as varchar(50))as PurchaseOrderID , "
            strSelectQry = strSelectQry & " PurchaseOrder.AmendmentNo, PurchaseOrder.AmendmentDate, "
            strSelectQry = strSelectQry & " PurchaseOrder.Status As [Status] "
            strSelectQry = strSelectQry & " FROM PurchaseOrder "
            strSelectQry = strSelectQry & " INNER JOIN PurchaseOrderProduct ON "
            strSelectQry = strSelectQry & " PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID"
            ' The parentheses keep the OR between "is the root" and "refers to the root" apart
            ' from the status and location conditions that follow.
            strSelectQry = strSelectQry & " WHERE (PurchaseOrder.PurchaseOrderID=@PurchaseOrderID"
            strSelectQry = strSelectQry & "  OR PurchaseOrder.RefID=@PurchaseOrderID) "
            ' DISTINCT collapses the one-row-per-line fan-out caused by the join to
            ' PurchaseOrderProduct, so each amendment appears once.
            strSelectQry = strSelectQry & " AND (PurchaseOrder.Status in ('Approved','Amended'))" 'date 16 jan 06
            strSelectQry = strSelectQry & " and (PurchaseOrderProduct.DeliveryTo = @LocationID)"
            strSelectQry = strSelectQry & " order by PurchaseOrder.AmendmentNo"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@PurchaseOrderID", If(strPurchaseorderID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                ' The result has a single table, "PoAmend", which is present even when empty.
                dadToExecute.Fill(dsToReturn, "PoAmend")
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
        Return dsToReturn
    End Function

    ''' <summary>
    ''' Returns two tables on one connection: "CenvatAcc", the codes whose code type name contains
    ''' "Cenvat", and "Cenvat", an analysis layout. No parameters are used, so the command's
    ''' parameter list is never touched.
    ''' </summary>
    Public Function FillGrid() As DataSet

        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String = ""
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()
        Try
            strSelectQry = ""
            ' LIKE '%Cenvat%' matches the word anywhere in the code type name, so several code
            ' types can contribute accounts.
            strSelectQry = strSelectQry & " Select Code.CodeID as AccountID, Code.Name as AccountName from Code inner join codeType on code.CodeTypeID=CodeType.CodeTypeID and CodeType.Name like '%Cenvat%'"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "CenvatAcc")
            End If

            strSelectQry = ""
            strSelectQry = strSelectQry & " Select  grnanalysis.AccountID,Code.Name as AccountName ,  Value  from StockPurchase"
            strSelectQry = strSelectQry & " inner join Stock on Stock.StockID=StockPurchase.StockID"
            strSelectQry = strSelectQry & " left outer join grnAnalysis on StockPurchase.StockPurchaseID=grnanalysis.StockPurchaseID"
            strSelectQry = strSelectQry & " left outer join code on grnAnalysis.AccountID=Code.CodeID"
            ' Any row that passes this filter has a NULL StockPurchaseID, so the left joins to
            ' grnAnalysis and Code can never match and those columns stay NULL. In practice the
            ' table supplies the column layout AccountID, AccountName, Value for the grid.
            strSelectQry = strSelectQry & " where(StockPurchase.StockPurchaseID Is null)"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                ' The same adapter and command are reused. Each Fill adds its own table name to
                ' the same DataSet.
                dadToExecute.Fill(dsToReturn, "Cenvat")
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
        Return dsToReturn
    End Function

    ''' <summary>
    ''' Fills the lookup tables for the GRN form on one connection: "Manufacturer", "Stores",
    ''' "ReturnType", "Proc", "GRNDefinProc", "ProcSource", "CenvatAcc", "dsProcDS" and "Cenvat".
    ''' The company ID filters the code lists, and the location ID filters stores. The last three
    ''' tables repeat the queries used by FillGrid and this file's process-DC layout.
    ''' </summary>
    Public Function FillCombos(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet

        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String = ""
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()

        Try

            strSelectQry = ""
            ' Codes are filtered by a fixed code type ID and by company, and sorted by name. The
            ' cast gives the ID column as text.
            strSelectQry = strSelectQry & " SELECT  Code.Name, cast(Code.CodeID as varchar(50)) as CodeID "
            strSelectQry = strSelectQry & " FROM Code WHERE CodeTypeID = '{5C38D05B-1151-11D6-B375-0050BA899FDD}' and CompanyID=@CompanyID order by Name"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "Manufacturer")
            End If

            ' Stores of one fixed type are excluded, and only stores of the given location are
            ' returned, sorted by name.
            strSelectQry = ""
            'Date:11 sep 06
            strSelectQry = "SELECT  Name, cast(StoreID as varchar(50))as StoreID From Store where Type <> 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD' and LocationId= @LocationID order by Name"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "Stores")
            End If

            'Date:28 dec 06 for Cse
            strSelectQry = ""
            ' Another fixed code type, filtered by company in the same way as the manufacturer
            ' list.
            strSelectQry = strSelectQry & " Select Name,cast(Code.CodeID as varchar(50)) as CodeID from code where CodeTypeId = '{62AAA7A0-455B-11D6-8F72-0050BA8C67BC}' and CompanyID=@CompanyID order by name"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "ReturnType")
            End If
            strSelectQry = ""
            ' Looks up codes by the literal code 'RTT3' for the company. There is no ORDER BY, and
            ' the result may have zero or several rows.
            strSelectQry = "Select Name,cast(Code.CodeID as varchar(50)) as CodeID from code where Code='RTT3' and CompanyID=@CompanyID "
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "Proc")
            End If

            strSelectQry = ""
            ' This query has no parameters and does not clear the list, so the earlier @CompanyID
            ' is still attached and is simply ignored. It returns at most the one GRN definition
            ' with the fixed ID.
            strSelectQry = "select GrnDefinationID,Name from grndefination where grndefinationid='0B0F88B5-6BD2-11D6-9EF3-1100E873F777' "
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "GRNDefinProc")
            End If

            strSelectQry = ""
            ' Filtered by company and a fixed code type, like the lists above.
            strSelectQry = strSelectQry & " Select Name,cast(Code.CodeID as varchar(50)) as CodeID from code where CodeTypeId = '{1E0955ED-4071-11D6-B3AF-0050BA899FDD}' and CompanyID=@CompanyID order by name"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "ProcSource")
            End If

            'Date:29 dec 06
            strSelectQry = ""
            ' Same query as FillGrid's "CenvatAcc" table, so both functions expose identical
            ' account lists under the same table name.
            strSelectQry = strSelectQry & " Select Code.CodeID as AccountID, Code.Name as AccountName from Code inner join codeType on code.CodeTypeID=CodeType.CodeTypeID and CodeType.Name like '%Cenvat%'"
            'date:12 jan 07
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "CenvatAcc")
            End If
            strSelectQry = ""
            'Date:28 jan 07 for CSP
            strSelectQry = strSelectQry & " select ProcessDC.ProductArID,ProcessDC.SupplierID,ProcessDC.ProductID,Product.Name,ProductAr.ArNumber,(ProcessDC.InQuantity-ProcessDC.OutQuantity) as InQuantity,0 as OutQuantity "
            strSelectQry = strSelectQry & " from ProcessDC inner join Product ON Product.ProductID=ProcessDC.ProductID "
            strSelectQry = strSelectQry & " inner join ProductAr ON ProductAr.ProductArID=ProcessDC.ProductArID"
            ' The inner join to ProductAr compares ProductArID by equality, which is never true
            ' for NULL. Combined with this IS NULL filter, the result always has zero rows, so
            ' "dsProcDS" only carries the column layout that FillProcessDC later fills with the
            ' same column names.
            strSelectQry = strSelectQry & " where (ProcessDC.ProductArID Is null)"

            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "dsProcDS")
            End If
            strSelectQry = ""
            ' Same layout-only query as FillGrid's "Cenvat" table: any row that passes has NULL in
            ' the left-joined columns.
            strSelectQry = strSelectQry & " Select  grnanalysis.AccountID,Code.Name as AccountName ,  Value  from StockPurchase"
            strSelectQry = strSelectQry & " inner join Stock on Stock.StockID=StockPurchase.StockID"
            strSelectQry = strSelectQry & " left outer join grnAnalysis on StockPurchase.StockPurchaseID=grnanalysis.StockPurchaseID"
            strSelectQry = strSelectQry & " left outer join code on grnAnalysis.AccountID=Code.CodeID"
            strSelectQry = strSelectQry & " where(StockPurchase.StockPurchaseID Is null)"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "Cenvat")
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If

        Exp = Nothing
        Return dsToReturn

    End Function
    'Date:28 jan 07 for CSP
    Public Function FillProcessDC(ByVal strSuppID As String, ByVal strLocID As String) As DataSet
        ' Returns table "dsProcDS" with the net quantity per supplier, product and product AR
        ' number for the given supplier and location. Only positive balances are kept. OutQuantity
        ' is a decimal zero for each row, so the column has a numeric type even though no value is
        ' read from the database.
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String = ""
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()
        Try
            strSelectQry = ""
            strSelectQry = strSelectQry & " select ProcessDC.SupplierID,ProcessDC.ProductID,ProcessDC.ProductArID,Product.Name,ProductAr.ArNumber "
            ' The column named InQuantity holds the net balance, not the raw inward quantity. For
            ' example, rows of In 100/Out 30 and In 20/Out 0 for the same key give 90.
            strSelectQry = strSelectQry & " ,sum(ProcessDC.InQuantity-ProcessDC.OutQuantity) as InQuantity , cast(0  as decimal) OutQuantity from ProcessDC  "
            strSelectQry = strSelectQry & " inner join Product ON Product.ProductID=ProcessDC.ProductID"
            strSelectQry = strSelectQry & " inner join ProductAr ON ProductAr.ProductArID=ProcessDC.ProductArID"
            strSelectQry = strSelectQry & " where ProcessDC.SupplierID=@SupplierID and ProcessDC.LocationID=@LocationID "
            strSelectQry = strSelectQry & " group by ProcessDC.SupplierID,ProcessDC.ProductID,ProcessDC.ProductArID,Product.Name,ProductAr.ArNumber "
            ' Keys whose inward and outward quantities cancel out, or that show more out than in,
            ' are dropped.
            strSelectQry = strSelectQry & " having sum(ProcessDC.InQuantity - ProcessDC.OutQuantity) > 0"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@SupplierID", If(strSuppID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                ' Uses the same table name as the empty layout table from FillCombos, so its
                ' columns line up with that layout apart from column order.
                dadToExecute.Fill(dsToReturn, "dsProcDS")
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
        Return dsToReturn

    End Function
    'Date:04-Aug-06 
    Public Function FillPharmaGroups(ByVal tstrProductID As String, Optional ByVal tstrPurchaseorderID As String = "") As DataSet
        ' Returns table "PharmaGrp" with the standards (ID and code name) available for a product.
        ' With a purchase order, only the standards used on that order's lines for the product are
        ' returned. Without one, all standards defined for the product are returned.
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String = ""
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()
        Try
            ' In VB a string compared with Nothing treats Nothing as an empty string, so both the
            ' default "" and a Nothing argument take the Else branch.
            If tstrPurchaseorderID <> Nothing Then
                strSelectQry = ""
                strSelectQry = strSelectQry & " SELECT  DISTINCT cast(PurchaseOrderProduct.StandardID as varchar(50)) as StandardID,Code.Name FROM PurchaseOrderProduct INNER JOIN Code ON PurchaseOrderProduct.StandardID = Code.CodeID "
                strSelectQry = strSelectQry & " WHERE (PurchaseOrderProduct.PurchaseOrderID = @PurchaseOrderID"
                strSelectQry = strSelectQry & " AND PurchaseOrderProduct.ProductID = @ProductID) order by Code.Name"
            Else
                ' The join to Product only requires the product row to exist. No product column is
                ' selected.
                strSelectQry = "SELECT DISTINCT cast(ProductStandard.StandardID as varchar(50)) as StandardID, Code.Name FROM ProductStandard INNER JOIN"
                strSelectQry = strSelectQry & " Product ON ProductStandard.ProductID = Product.ProductID INNER JOIN Code ON ProductStandard.StandardID = Code.CodeID"
                strSelectQry = strSelectQry & " WHERE ProductStandard.ProductID = @ProductID order by Code.Name"
            End If
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                ' Both parameters are always added. The product-standard query does not use
                ' @PurchaseOrderID, and the server ignores it.
                .Parameters.AddWithValue("@PurchaseOrderID", If(tstrPurchaseorderID, ""))
                .Parameters.AddWithValue("@ProductID", If(tstrProductID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "PharmaGrp")
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
        Return dsToReturn
    End Function

    ''' <summary>
    ''' Returns the lines of one delivery challan of a fixed challan definition that is sent to the
    ''' given location and not recalled, as table "PharmaGrp" with one row per stock line. When the
    ''' challan ID is empty, no query runs and the function returns Nothing rather than an empty
    ''' DataSet. The form mode argument plays no part.
    ''' </summary>
    Public Function FillSTMItemNo(ByVal tstrDeliveryChallanID As String, ByVal strLocationID As String, Optional ByVal tformmode As String = "") As DataSet
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String = ""
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()

        Try
            ' Callers must therefore check the result for Nothing when they may pass an empty
            ' challan ID.
            If tstrDeliveryChallanID <> "" Then

                strSelectQry = ""
                strSelectQry = " select Deliverychallan.deliverychallanID, Deliverychallan.DocumentID,Deliverychallan.AccountID,"
                strSelectQry = strSelectQry & " Deliverychallan.LrNumber,Deliverychallan.LrDate,Deliverychallan.GatePassNumber, "
                strSelectQry = strSelectQry & " Deliverychallan.GatePassDate,Deliverychallan.VehicleNumber, "
                strSelectQry = strSelectQry & " Deliverychallan.Status,Deliverychallan.DeliverychallanTypeID AS DCTypeID, "
                strSelectQry = strSelectQry & " Deliverychallandefination.Code AS DCTypeCode, "
                strSelectQry = strSelectQry & " Deliverychallandefination.Name AS DCTypeName, "
                strSelectQry = strSelectQry & " Document.UserDocumentNumber AS DCNo, Document.DocumentDate AS DCDate, Document.Remarks, "
                strSelectQry = strSelectQry & " Stock.OutQuantity AS DCQty,Stock.ProductID,Stock.StandardID,Stock.StockID,Stock.Batch,ProductAr.LandedRate,ProductAr.ArNumber,ProductAr.ProductArID, "
                strSelectQry = strSelectQry & " Product.Code AS ProductCode, Product.Name AS ProductName,Code.Name AS Pharma,Code_1.Name AS UoM, "
                strSelectQry = strSelectQry & " DeliveryChallan.TransportID, Transport.Name AS TransportName, "
                strSelectQry = strSelectQry & " DeliveryChallan.NoofShippers,comLocMstr.Code, comLocmstr.LocName, "
                strSelectQry = strSelectQry & " comcustomermstr.CustomerCode , comcustomermstr.CustomerName From "
                strSelectQry = strSelectQry & " deliverychallan inner join "
                strSelectQry = strSelectQry & " document on deliverychallan.DocumentID= document.documentID inner join "
                strSelectQry = strSelectQry & " deliverychallandefination on deliverychallan.deliverychallanTypeID = deliverychallandefination.deliverychallandefinationID inner join "
                strSelectQry = strSelectQry & " deliverychallandata on deliverychallan.deliverychallanID = deliverychallandata.deliverychallanID inner join "
                strSelectQry = strSelectQry & " stock on deliverychallandata.stockid = stock.stockid inner join "
                strSelectQry = strSelectQry & " productar on stock.productarid = productar.productarid inner join "
                strSelectQry = strSelectQry & " product on stock.productid = product.productid left outer join "
                strSelectQry = strSelectQry & " code on stock.Standardid = code.codeid left outer join "
                strSelectQry = strSelectQry & " code code_1 on product.unitid = code_1.codeid left outer join "
                strSelectQry = strSelectQry & " comcustomermstr on deliverychallan.accountID = comcustomerMstr.customerID left outer join "
                ' The challan's AccountID is joined to the customer, location and supplier masters
                ' with left joins. Whichever master holds that ID fills its columns, and the
                ' others stay NULL.
                strSelectQry = strSelectQry & " comlocmstr on deliveryChallan.accountID = comLocmstr.LocationID left outer join "
                strSelectQry = strSelectQry & " comSuppMstr ON deliveryChallan.accountID = comSuppMstr.supplierID left outer join "
                strSelectQry = strSelectQry & " transport ON deliveryChallan.transportID = transport.transportID Where "
                ' Only challans of this one fixed definition ID qualify.
                strSelectQry = strSelectQry & " DeliveryChallanDefination.DeliveryChallanDefinationID = '{5F3F89D3-1AF0-4DA6-AEEB-F2E86AE51C52}' and "
                strSelectQry = strSelectQry & " DeliveryChallan.Status <> 'Recall' and "
                ' The location ID is compared with the challan's AccountID, so only challans
                ' addressed to this location match.
                strSelectQry = strSelectQry & " Deliverychallan.AccountID = @LocationID and "
                strSelectQry = strSelectQry & " Deliverychallan.DeliveryChallanID = @DeliveryChallanID"
                strSelectQry = strSelectQry & " Order by document.userdocumentnumber "

                With cmdToExecute
                    .CommandType = CommandType.Text
                    .CommandText = strSelectQry
                    .Connection = oSqlConnection
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                    .Parameters.AddWithValue("@DeliveryChallanID", If(tstrDeliveryChallanID, ""))
                End With
                If Not IsNothing(cmdToExecute.Connection) Then
                    dadToExecute.SelectCommand = cmdToExecute
                    ' The table name is shared with FillPharmaGroups, but here the rows are
                    ' challan stock lines.
                    dadToExecute.Fill(dsToReturn, "PharmaGrp")
                End If
                ' The result is assigned to the function name only inside this branch, which is
                ' why an empty ID returns Nothing.
                FillSTMItemNo = dsToReturn
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
    End Function

    ''' <summary>
    ''' Returns the currency data for a purchase order, in up to three tables. "PO" holds the
    ''' order's document ID. "Cur" holds that document's currency and exchange rate. "CurDtl" holds
    ''' the rate rows of CurrencyDtls whose FromDate to ToDate range covers the GRN date. "CurDtl"
    ''' is added only when the currency code is not "INR", so callers must check that the table
    ''' exists before using it.
    ''' </summary>
    Public Function FillCurrencyFields(ByVal tstrPOID As String, ByVal dtgrndate As DateTime) As DataSet
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()
        Dim strSelectQry1, strSelectQry2 As String
        Dim strPckingID, strGlueID, strDocID As String 'Added strDocID
        strDocID = "" 'Date:30-Aug-06
        Try
            strPckingID = ""
            strSelectQry = ""
            'Date: 30-aug-06
            strSelectQry = " Select cast(DocumentID as varchar(50))as DocumentID FROM PurchaseOrder Where PurchaseOrderID = @PurchaseOrderID"
            ' The first step maps the order to its document, because the currency is stored on
            ' Document rather than on PurchaseOrder.
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@PurchaseOrderID", If(tstrPOID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "PO")
            End If

            ' If the order is not found, the document ID stays empty, "Cur" comes back with no
            ' rows, and the currency ID and code stay empty.
            If dsToReturn.Tables("PO").Rows.Count > 0 Then
                strDocID = dsToReturn.Tables("PO").Rows(0).Item("DocumentID")
            End If

            ' The inner join to Currency means a document whose currency ID has no Currency row
            ' gives no "Cur" row.
            strSelectQry1 = " Select cast(Document.CurrencyID as varchar(50))as CurrencyID,"
            strSelectQry1 = strSelectQry1 & " Document.ExchangeRate,Currency.Code AS [CurrencyCode],Currency.Name AS [CurrencyName] "
            strSelectQry1 = strSelectQry1 & " From Document INNER JOIN Currency ON Document.CurrencyID = Currency.CurrencyID  "
            strSelectQry1 = strSelectQry1 & " Where DocumentID = @DocumentID"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry1
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", If(strDocID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "Cur")
            End If

            Dim strCurCode As String
            Dim strCurID As String
            strCurID = ""
            strCurCode = ""
            If dsToReturn.Tables("Cur").Rows.Count > 0 Then
                strCurID = dsToReturn.Tables("Cur").Rows(0).Item("CurrencyID")
                strCurCode = dsToReturn.Tables("Cur").Rows(0).Item("CurrencyCode")
            End If
            ' An empty code from a missing order is also not "INR", so the rate query then still
            ' runs, with an empty currency ID.
            If strCurCode <> "INR" Then
                ' BETWEEN includes both ends, so a GRN dated exactly on FromDate or ToDate
                ' matches. Overlapping ranges would return several rows.
                strSelectQry2 = " Select * FROM [CurrencyDtls] WHERE CurrencyID = @CurrencyID  and @GrnDate between FromDate and ToDate"
                With cmdToExecute
                    .CommandType = CommandType.Text
                    .CommandText = strSelectQry2
                    .Connection = oSqlConnection
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CurrencyID", If(strCurID, ""))
                    ' As in FillPONumber, the GRN date is sent as month/day/year text with the
                    ' time of day dropped.
                    .Parameters.AddWithValue("@GrnDate", dtgrndate.ToString("MM/dd/yyyy"))
                End With

                If Not IsNothing(cmdToExecute.Connection) Then
                    dadToExecute.SelectCommand = cmdToExecute
                    dadToExecute.Fill(dsToReturn, "CurDtl")
                End If
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
        Return dsToReturn
    End Function

    ''' <summary>
    ''' Returns the order line's LandedCost divided by the product's conversion factor, giving the
    ''' rate per store unit. For example, a LandedCost of 500 with a convfactor of 10 gives 50. If
    ''' no line matches, the Double result is left at its default of 0. If several lines match, only
    ''' the first row is used.
    ''' </summary>
    Public Function FillBasicRate(ByVal tstrPOID As String, ByVal tstrProdID As String) As Double
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()
        Dim mdblConvFactor As Double
        Try
            strSelectQry = ""
            'date:03-aug-06 changed pricemaster to purchaseOrderProduct for CSP STP
            strSelectQry = " Select LandedCost,ISNULL(convfactor,1) convfactor from purchaseorderproduct inner join Product ON purchaseorderproduct.productid=product.productid where Purchaseorderproduct.purchaseorderid = @PurchaseOrderID and Purchaseorderproduct.productID = @ProductID"
            ' ISNULL already turns a NULL factor into 1 in SQL. The DBNull check below is a second
            ' guard on the VB side.
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@PurchaseOrderID", If(tstrPOID, ""))
                .Parameters.AddWithValue("@ProductID", If(tstrProdID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "BRate")
            End If
            ' Tables(0) is "BRate", the only table filled here.
            If dsToReturn.Tables(0).Rows.Count > 0 Then
                'Date:16-Aug-06 added for ConvFactor = 1 for CSP External
                If IsDBNull(dsToReturn.Tables(0).Rows(0).Item("convfactor")) Then
                    mdblConvFactor = 1
                Else
                    ' A zero or negative factor is replaced by 1. This avoids dividing by zero and
                    ' makes the result simply LandedCost.
                    If dsToReturn.Tables(0).Rows(0).Item("convfactor") <= 0 Then
                        mdblConvFactor = 1
                    Else
                        mdblConvFactor = dsToReturn.Tables(0).Rows(0).Item("convfactor")
                    End If
                End If
                ' Assigning to the function name sets the return value. There is no Return
                ' statement, so this is the only place a non-zero value is produced.
                FillBasicRate = dsToReturn.Tables(0).Rows(0).Item("LandedCost") / mdblConvFactor
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
    End Function

    ''' <summary>
    ''' Returns table "ConvFactor" with the product's code, name, purchase and store units (as
    ''' text), conversion factor and tolerance. Here a NULL factor becomes 1, but, unlike
    ''' FillBasicRate, a zero or negative factor is passed through unchanged.
    ''' </summary>
    Public Function GetUoM_And_ConvFactor(ByVal tstrProductID As String) As DataSet
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()

        Try
            strSelectQry = ""
            ' Filtering by ProductID should give at most one row. If the product is missing, the
            ' table is empty.
            strSelectQry = " Select cast(ProductID as varchar(50))as ProductID,code,Name,cast(POUOM as varchar(50))as POUOM,cast(StoreUOM as varchar(50)) as StoreUOM,ISNULL(convfactor,1) convFactor,Tolerance  From Product Where ProductID = @ProductID"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductID", If(tstrProductID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "ConvFactor")
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
        Return dsToReturn
    End Function

    'Date: 05/08/06 included standard condition in this function
    Public Function GetPOQuantity(ByVal strLocationID As String, ByVal strPOID As String, ByVal strProductID As String, ByVal AmNo As Integer, Optional ByVal strStandardID As String = "") As DataSet
        ' Returns table "POQty" with the total ordered quantity and the remaining balance for a
        ' product on the latest amendment of a purchase order, at one location, optionally limited
        ' to one standard. Any amendment of the order can be passed, because it is first resolved
        ' to its root and then to the highest amendment number. The AmNo argument is not used in
        ' the queries.
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()

        Try
            ' The connection is set before the first ExecuteScalar, which needs an open connection
            ' from dbConnection.
            cmdToExecute.Connection = oSqlConnection
            strSelectQry = "Select cast(isnull(RefID,PurchaseOrderID) as varchar(50)) as RefID from PurchaseOrder where PurchaseOrderID = @PurchaseOrderID"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Parameters.Clear()
                .Parameters.AddWithValue("@PurchaseOrderID", If(strPOID, ""))
            End With
            ' The first step finds the root order. If the ID matches nothing, ExecuteScalar
            ' returns Nothing, ToString throws, and the caller receives the ApplicationException.
            strPOID = cmdToExecute.ExecuteScalar.ToString
            ' The second step picks the newest amendment in the family. For example, with root A
            ' and amendments B (1) and C (2), passing B resolves to A and then to C, so the
            ' quantities come from C's lines.
            strSelectQry = "Select top 1 cast(PurchaseOrderID  as varchar(50)) as PurchaseOrderID from PurchaseOrder where isnull(RefID,PurchaseOrderID) = @PurchaseOrderID order by AmendmentNo desc"
            cmdToExecute.CommandText = strSelectQry
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Parameters.AddWithValue("@PurchaseOrderID", If(strPOID, ""))
            ' Assigned without ToString. With Option Strict Off, no match leaves Nothing, which
            ' the later parameter turns into an empty string.
            strPOID = cmdToExecute.ExecuteScalar

            If strStandardID = "" Then
                strSelectQry = ""
                ' An aggregate without GROUP BY always returns exactly one row. The outer ISNULL
                ' turns "no matching lines" into zeros. For example, lines of 100 with 30 received
                ' and 50 with 50 received give Quantity 150 and POQuantity 70.
                strSelectQry = " SELECT isnull(sum(Quantity),0) as Quantity, "
                strSelectQry = strSelectQry & " isnull(SUM(isnull(Quantity,0)-isnull(ReceivedQuantity,0)),0) AS POQuantity "
                strSelectQry = strSelectQry & " FROM PurchaseOrderProduct as pop inner join purchaseorder as po  "
                strSelectQry = strSelectQry & " ON pop.purchaseorderID = po.PurchaseOrderId "
                strSelectQry = strSelectQry & " WHERE (pop.PurchaseOrderID =@PurchaseOrderID) "
                strSelectQry = strSelectQry & " AND (pop.ProductID =@ProductID) "
                strSelectQry = strSelectQry & " AND (pop.DeliveryTo = @LocationID) "
            Else
                strSelectQry = ""
                strSelectQry = " SELECT isnull(sum(Quantity),0) as Quantity, "
                strSelectQry = strSelectQry & " isnull(SUM(isnull(Quantity,0)-isnull(ReceivedQuantity,0)),0) AS POQuantity "
                strSelectQry = strSelectQry & " From PurchaseOrderProduct as pop inner join purchaseorder as po  "
                strSelectQry = strSelectQry & " on pop.purchaseorderID = po.PurchaseOrderId "
                strSelectQry = strSelectQry & " where (pop.PurchaseOrderID =@PurchaseOrderID) "
                strSelectQry = strSelectQry & " AND (pop.ProductID =@ProductID) "
                strSelectQry = strSelectQry & " AND (pop.DeliveryTo = @LocationID) "
                ' This condition is the only difference from the branch above, and it applies only
                ' when a standard ID is supplied.
                strSelectQry = strSelectQry & " AND (pop.StandardID= @StandardID) "
            End If


            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                ' @StandardID is always attached. The no-standard query does not reference it, and
                ' the server ignores it.
                .Parameters.AddWithValue("@PurchaseOrderID", If(strPOID, ""))
                .Parameters.AddWithValue("@ProductID", If(strProductID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                .Parameters.AddWithValue("@StandardID", If(strStandardID, ""))
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "POQty")
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
        Return dsToReturn
    End Function

    ''' <summary>
    ''' Returns the product's PurchaseMaxTolerance from ProductMaterial. A NULL value gives 0, and
    ''' so does a missing row, because the Double result is then never assigned. If several rows
    ''' exist, the first is used.
    ''' </summary>
    Public Function GetMaxTolerance(ByVal tstrProductID As String) As Double
        Dim dsToReturn As DataSet = New DataSet
        Dim Exp As Exception = Nothing
        Dim strSelectQry As String
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim dadToExecute As SqlDataAdapter = New SqlDataAdapter
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()
        Try
            strSelectQry = "Select PurchaseMaxTolerance from productMaterial where ProductID =@ProductID"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductID", If(tstrProductID, ""))
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                dadToExecute.SelectCommand = cmdToExecute
                dadToExecute.Fill(dsToReturn, "MaxTol")
            End If
            ' Tables(0) is "MaxTol", the only table filled here.
            If dsToReturn.Tables(0).Rows.Count > 0 Then
                ' IIf evaluates both branches before choosing, which is harmless here because both
                ' only read the same row. Exit Try then jumps straight to the cleanup code after
                ' the Try block.
                GetMaxTolerance = IIf(IsDBNull(dsToReturn.Tables(0).Rows(0).Item("PurchaseMaxTolerance")), 0, dsToReturn.Tables(0).Rows(0).Item("PurchaseMaxTolerance"))
                Exit Try
            End If
        Catch Excep As Exception
            Exp = Excep
        End Try

        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing
        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
    End Function

    ''' <summary>
    ''' Returns whether ProductMaterial flags the product as needing a standard. A missing row gives
    ''' False. If several rows exist, the last one read decides.
    ''' </summary>
    Public Function IsPharmaReq(ByVal StrProdID As String) As Boolean
        Dim i As Integer
        Dim cmdToExecute As SqlCommand
        Dim drToDisplay As SqlDataReader = Nothing
        Dim Exp As Exception = Nothing
        cmdToExecute = New SqlCommand
        Dim oDataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim oSqlConnection As SqlConnection = oDataBaseAccessSystem.dbConnection()
        Dim strselectQry As String

        Try
            strselectQry = "Select IsStandardRequired From ProductMaterial Where ProductID=@ProductID"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strselectQry
                .Connection = oSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductID", If(StrProdID, ""))
                drToDisplay = .ExecuteReader
            End With
            ' HasRows only guards the loop. With no rows, i keeps its initial 0.
            If drToDisplay.HasRows Then
                While drToDisplay.Read
                    ' Converting a bit value to Integer gives -1 for True and 0 for False. A
                    ' DBNull value cannot be converted, and the exception is caught below.
                    i = drToDisplay.Item("IsStandardRequired")
                End While
            End If
            ' Any non-zero value, including -1 from a True bit, is treated as required.
            If i = 0 Then
                IsPharmaReq = False
            Else
                IsPharmaReq = True
            End If
            ' The reader is closed before the connection so the connection can be closed cleanly
            ' afterwards.
            drToDisplay.Close()
        Catch ex As Exception
            ' The reader is also closed on the error path, before the connection is closed and the
            ' exception is rethrown.
            If drToDisplay IsNot Nothing Then drToDisplay.Close()
            Exp = ex
        End Try
        If oSqlConnection.State = ConnectionState.Open Then
            oSqlConnection.Close()
        End If
        oSqlConnection = Nothing
        oDataBaseAccessSystem = Nothing

        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
    End Function
End Class
