Imports System.Data.SqlClient
Imports System.Data.DataTable
Imports System.Data.DataSet

''' <summary>
''' Data-access class for purchase inquiries. Each public method either runs its own query on a
''' connection from DataBaseAccessSystem, or, in InsertData and UpdateIndentStatus, shares one
''' connection and transaction. Every method catches errors into a local first, closes what it
''' opened, and then rethrows them wrapped.
''' </summary>
Public Class dsIndentInquiry


    '****************************************************************************
    'Function Name	   :	GetProductType()
    'Purpose         	:	To get the Product Type.
    'Arguments       	:	Product Type ID
    'Return Values   	:	Product Type table
    '****************************************************************************
    Public Function GetProductType(ByVal StrProductTypeID As String) As DataSet
        ' This DataSet is the return value. If the query fails, the caller gets the wrapped
        ' exception thrown at the end instead, so a failed call never returns this object.
        Dim objDataSet As New DataSet

        ' The Try block's "Catch objException" assigns to this same local. That lets cleanup below
        ' run before the error is rethrown.
        Dim objException As Exception
        Dim objConn As SqlConnection

        Dim objDABase As DataBaseAccessSystem

        Dim objDataAdapter As New SqlClient.SqlDataAdapter
        Dim DbCommand As New SqlClient.SqlCommand

        objDABase = New DataBaseAccessSystem
        ' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards. So
        ' the State check near the end of the method only closes a connection that dbConnection
        ' handed back already open.
        objConn = objDABase.dbConnection()
        objException = Nothing
        Try
            Dim lstrSql As String
            lstrSql = " select cast(ProductTypeId as varchar(50)) as ProductTypeId ,Name,Code from ProductType "
            ' VB's Trim returns an empty string for Nothing. A Nothing or blank ID therefore skips
            ' the WHERE clause and returns every product type.
            If Trim(StrProductTypeID) <> "" Then
                lstrSql = lstrSql & " WHERE ProductTypeID = @ProductTypeID"
                DbCommand.Parameters.AddWithValue("@ProductTypeID", StrProductTypeID)
            End If
            ' ORDER BY is appended after the optional WHERE so that the clause order stays valid
            ' in both branches.
            lstrSql = lstrSql & " order by Code"

            With DbCommand
                .CommandText = lstrSql
                .CommandType = CommandType.Text
                .Connection = objConn
            End With
            ' Fill runs only when a connection object was obtained. Otherwise the returned DataSet
            ' has no "ProductType" table, and callers that index the table by name would fail.
            If Not IsNothing(DbCommand.Connection) Then
                objDataAdapter.SelectCommand = DbCommand
                objDataAdapter.Fill(objDataSet, "ProductType")
            End If
        Catch objException
        End Try
        ' Assigning to the function name sets the return value. The Throw below still overrides it
        ' when an error was caught.
        GetProductType = objDataSet

        objDataSet = Nothing
        objDataAdapter = Nothing
        DbCommand = Nothing
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing
        objDABase = Nothing


        ' The original message is kept, followed by a line holding this class's name and the name
        ' of the method that raised the error. Example: a timeout inside Fill becomes its message,
        ' a newline, "dsIndentInquiry:", and the raising method's name.
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & ((objException.TargetSite).Name()))
        End If
        objException = Nothing
    End Function

    '****************************************************************************
    'Function Name	   :	GetProduct()
    'Purpose         	:	To get the Product.
    'Arguments       	:	Product Type ID
    'Return Values   	:	Product  table
    '****************************************************************************
    Public Function GetProduct(ByVal strProductTypeId As String) As DataSet
        ' GetProduct follows the same connection, catch-then-rethrow and cleanup pattern as
        ' GetProductType.
        Dim objDataSet As New DataSet

        Dim objException As Exception
        Dim objConn As SqlConnection

        Dim objDABase As DataBaseAccessSystem

        Dim objDataAdapter As New SqlClient.SqlDataAdapter
        Dim DbCommand As New SqlClient.SqlCommand

        objDABase = New DataBaseAccessSystem
        objConn = objDABase.dbConnection()
        objException = Nothing
        Try

            Dim lstrSql As String

            ' Unlike GetProductType, there is no unfiltered branch here. The WHERE on
            ' ProductTypeID is always applied, and rows are ordered by product name rather than
            ' code.
            lstrSql = "  select cast(ProductID as varchar(50)) as ProductID ,Code,Name from Product "
            lstrSql = lstrSql & " where ProductTypeID = @ProductTypeID"
            lstrSql = lstrSql & " Order by Name"
            ' A Nothing argument is sent as an empty string parameter instead of a null value.
            DbCommand.Parameters.AddWithValue("@ProductTypeID", If(strProductTypeId, ""))

            With DbCommand
                .CommandText = lstrSql
                .CommandType = CommandType.Text
                .Connection = objConn
            End With
            If Not IsNothing(DbCommand.Connection) Then
                objDataAdapter.SelectCommand = DbCommand
                objDataAdapter.Fill(objDataSet, "Product")
            End If
        Catch objException
        End Try
        GetProduct = objDataSet

        objDataSet = Nothing
        objDataAdapter = Nothing
        DbCommand = Nothing
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing
        objDABase = Nothing


        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & ((objException.TargetSite).Name()))
        End If
        objException = Nothing
    End Function

    '****************************************************************************
    'Function Name	 :	OpenIndent()
    'Purpose         	:	To open Indent.
    'Arguments       	:	Company ID, Location ID, Upto Date, Filter
    'Return Values   	:	Indent and Indent Product
    '****************************************************************************
    Public Function OpenIndent(ByVal strCompanyId As String, ByVal strLocationId As String, ByVal dtUptoDate As Date, ByVal strFilter As String) As DataSet
        ' Used only to read the "ViewAllLocation" setting that decides whether the location
        ' restriction is added.
        Dim objDismes As New dsMiscelleanous
        Dim objDataSet As New DataSet
        Dim objException As Exception
        Dim objConn As SqlConnection
        Dim objDABase As DataBaseAccessSystem
        Dim objDataAdapter As New SqlClient.SqlDataAdapter
        Dim DbCommand As New SqlClient.SqlCommand
        objDABase = New DataBaseAccessSystem
        objConn = objDABase.dbConnection()
        objException = Nothing
        Dim lstrSql As String
        ' This is the DataSet returned to the caller. It first gets the raw "IndentProduct" table
        ' from the query, then copies of the Product and Schedule tables that GetData builds from
        ' it.
        Dim dstIndentProduct As DataSet = New DataSet
        Dim dtblProduct As DataTable
        Dim dtblSchedule As DataTable

        Try

            lstrSql = ""
            ' Selects approved indent product lines, joined to their document header, product,
            ' unit name (Code_1), product type and location name. Code_2, the standard name, is a
            ' LEFT OUTER JOIN, so lines without a StandardID still appear, with StandardName null.
            lstrSql = " SELECT DISTINCT cast(PurchaseIndentProduct.ProductID as varchar(50)) AS ProductID, cast(PurchaseIndent.PurchaseIndentID as varchar(50)) AS IndentID, "
            lstrSql = lstrSql & " cast(PurchaseIndent.DocumentID as varchar(50)) AS DocumentID, cast(PurchaseIndent.DepartmentID as varchar(50)) AS DepartmentID, "
            lstrSql = lstrSql & " cast(PurchaseIndent.UserID as varchar(50)) AS UserID, PurchaseIndent.Status AS IndentStatus, cast(PurchaseIndent.ProductTypeID as varchar(50)) as ProductTypeID,"
            lstrSql = lstrSql & " ProductType.Name AS ProductType, cast(PurchaseIndentProduct.PurchaseIndentProductID as varchar(50)) AS PurchaseIndentProductID,"
            lstrSql = lstrSql & " Product.Code AS ProductCode, Product.Name AS ProductName, cast(Product.ProductTypeID as varchar(50)) AS ProductType, cast(Product.UnitID as varchar(50)) AS UnitID,"
            lstrSql = lstrSql & " Code_1.Name AS UnitName, cast(PurchaseIndentProduct.StandardID as varchar(50)) AS StandardID, Code_2.Name AS StandardName,"
            ' Because the GROUP BY includes PurchaseIndentProductID, each output row is a single
            ' indent product line. SUM only adds the rows that one line yields through the joins.
            lstrSql = lstrSql & " PurchaseIndentProduct.RequiredDate AS RequiredDate, SUM(PurchaseIndentProduct.Quantity) AS Quantity,"
            lstrSql = lstrSql & " PurchaseIndentProduct.Remark AS Remark, PurchaseIndentProduct.Status AS Status, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID,"
            lstrSql = lstrSql & " cast(Document.LOBID as varchar(50)) as LOBID, cast(Document.YearID as varchar(50)) as YearID, Document.DocumentType, cast(Document.BookID as varchar(50)) as BookID, Document.UserDocumentNumber AS IndentNumber, Document.DocumentDate AS IndentDate,"
            lstrSql = lstrSql & " Document.DocumentNumber , Document.DueDate, Document.ReconcilationDate, cast(Document.CurrencyID as varchar(50)) as CurrencyID,"
            lstrSql = lstrSql & " Document.ExchangeRate, comLocMstr.Name , comLocMstr.Name AS LocationName"
            lstrSql = lstrSql & " FROM PurchaseIndent INNER JOIN"
            lstrSql = lstrSql & " Document ON PurchaseIndent.DocumentID = Document.DocumentID INNER JOIN"
            lstrSql = lstrSql & " PurchaseIndentProduct ON PurchaseIndent.PurchaseIndentID = PurchaseIndentProduct.PurchaseIndentID INNER JOIN"
            lstrSql = lstrSql & " Product ON PurchaseIndentProduct.ProductID = Product.ProductID INNER JOIN"
            lstrSql = lstrSql & " Code Code_1 ON Product.UnitID = Code_1.CodeID INNER JOIN"
            lstrSql = lstrSql & " ProductType ON Product.ProductTypeID = ProductType.ProductTypeID  LEFT OUTER JOIN"
            lstrSql = lstrSql & " Code Code_2 ON PurchaseIndentProduct.StandardID = Code_2.CodeID "
            lstrSql = lstrSql & " INNER JOIN comLocMstr ON Document.LocationID = comLocMstr.LocationID  "
            ' Status is trimmed and upper-cased before comparison, so a stored value such as "
            ' approved " also qualifies.
            lstrSql = lstrSql & " WHERE (Document.CompanyID = @CompanyID) AND (UPPER(LTRIM(RTRIM(PurchaseIndentProduct.Status)))  = 'APPROVED') "
            DbCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyId, ""))
            ' Excludes any product that appears in a rate contract whose UptoDate is on or after
            ' dtUptoDate. The date is written into the SQL as a literal in two-digit
            ' month/day/four-digit year form.
            lstrSql = lstrSql & " AND (PurchaseIndentProduct.ProductID NOT IN"
            lstrSql = lstrSql & " (SELECT DISTINCT RateContractProduct.ProductID"
            lstrSql = lstrSql & " From RateContract, RateContractProduct"
            lstrSql = lstrSql & " WHERE RateContract.RateContractID = RateContractProduct.RateContractID AND RateContract.UptoDate >= '" & dtUptoDate.ToString("MM/dd/yyyy") & "' )) "
            ' The location filter is skipped only when the setting is exactly "Y". Any other
            ' value, including an empty one, limits rows to strLocationId.
            If Not (objDismes.getParameterValue("ViewAllLocation") = "Y") Then
                lstrSql = lstrSql & " And (comLocMstr.LocationID = @LocationID) "
                DbCommand.Parameters.AddWithValue("@LocationID", If(strLocationId, ""))
            End If
            ' strFilter is appended verbatim after AND, so it must be a complete SQL condition
            ' over the tables and aliases joined above. Nothing or blank means no extra condition.
            If Trim(strFilter) <> "" Then
                lstrSql = lstrSql & " AND " & strFilter
            End If
            ' Every non-aggregated column in the SELECT must also appear here. A column added to
            ' the select list needs a matching entry in this GROUP BY or the query fails.
            lstrSql = lstrSql & " group by PurchaseIndent.PurchaseIndentID, PurchaseIndent.DocumentID, PurchaseIndent.DepartmentID, "
            lstrSql = lstrSql & "  PurchaseIndent.UserID, PurchaseIndent.Status, PurchaseIndentProduct.PurchaseIndentProductID,"
            lstrSql = lstrSql & " PurchaseIndentProduct.ProductID, Product.Code, Product.Name, Product.ProductTypeID, Product.UnitID,"
            lstrSql = lstrSql & " Code_1.Name, PurchaseIndentProduct.StandardID, Code_2.Name, PurchaseIndentProduct.RequiredDate,"
            lstrSql = lstrSql & " PurchaseIndentProduct.Quantity, PurchaseIndentProduct.Remark, PurchaseIndentProduct.Status, Document.CompanyID, Document.LocationID, Document.LOBID, Document.YearID, Document.DocumentType,"
            lstrSql = lstrSql & " Document.BookID, Document.DocumentDate, Document.UserDocumentNumber, Document.DocumentNumber, Document.DueDate, Document.ReconcilationDate, Document.CurrencyID,"
            ' Rows come back ordered by product name, then indent number. AddRowtoDataTable
            ' consumes them in this order, so the first line of each product supplies that
            ' product's code, unit and standard.
            lstrSql = lstrSql & " Document.ExchangeRate , PurchaseIndent.ProductTypeID, ProductType.Name, comLocMstr.Name, comLocMstr.Name Order by Product.Name,IndentNumber"

            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = lstrSql
                .Connection = objConn
                If Not IsNothing(DbCommand.Connection) Then
                    objDataAdapter.SelectCommand = DbCommand
                    objDataAdapter.Fill(dstIndentProduct, "IndentProduct")
                End If
            End With
            ' GetData turns the IndentProduct rows into a per-product summary (table 0) and a
            ' per-line schedule (table 1).
            objDataSet = GetData(dstIndentProduct)

            ' The tables are copied because a DataTable can belong to only one DataSet; adding one
            ' still owned by objDataSet would throw. The result holds IndentProduct, Product and
            ' Schedule in that order.
            dtblProduct = objDataSet.Tables(0).Copy
            dstIndentProduct.Tables.Add(dtblProduct)
            dtblSchedule = objDataSet.Tables(1).Copy
            dstIndentProduct.Tables.Add(dtblSchedule)
        Catch objException
        End Try

        ' The caller later passes this DataSet to InsertData, and UpdateIndentStatus reads its
        ' "IndentProduct" table by name.
        OpenIndent = dstIndentProduct

        dstIndentProduct = Nothing
        objDataAdapter = Nothing
        objDataSet = Nothing
        objDismes = Nothing
        DbCommand = Nothing
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing
        objDABase = Nothing


        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & ((objException.TargetSite).Name()))
        End If
        objException = Nothing
    End Function

    '****************************************************************************
    'Function Name  :	GetData()
    'Purpose        :	Create Blank Table for accepting Product Specification and Size
    'Arguments      :	Dataset
    'Return Values  :	Dataset
    '****************************************************************************
    Public Function GetData(ByVal dstIndentProduct As DataSet) As DataSet
        ' A fresh DataSet is built on every call, so the Product and Schedule tables always start
        ' empty here.
        Dim dstIndent As New DataSet
        Dim dtblProduct As New DataTable
        Dim dtblSchedule As New DataTable
        Dim objException As Exception = Nothing
        Try
            If dstIndent.Tables.Count = 0 Then
                With dtblProduct
                    ' Every Product column is typed as String, including Quantity.
                    ' AddRowtoDataTable's running totals are therefore stored as text.
                    .Columns.Add("ProductID", Type.GetType("System.String"))
                    .Columns.Add("ProductCode", Type.GetType("System.String"))
                    .Columns.Add("ProductName", Type.GetType("System.String"))
                    .Columns.Add("StandardID", Type.GetType("System.String"))
                    .Columns.Add("StandardName", Type.GetType("System.String"))
                    .Columns.Add("UnitID", Type.GetType("System.String"))
                    .Columns.Add("UnitName", Type.GetType("System.String"))
                    .Columns.Add("Quantity", Type.GetType("System.String"))
                    ' PINProductID holds a comma-separated list of single-quoted
                    ' PurchaseIndentProductIDs, one for each indent line merged into this product
                    ' row. UpdateIndentStatus splits this list.
                    .Columns.Add("PINProductID", Type.GetType("System.String"))
                End With
                dtblProduct.TableName = "Product"
                dstIndent.Tables.Add(dtblProduct)

                ' The Schedule table keeps one row per indent line. IndentDate and DeliveryDate
                ' are its only DateTime columns.
                With dtblSchedule
                    .Columns.Add("LocationID", Type.GetType("System.String"))
                    .Columns.Add("LocationName", Type.GetType("System.String"))
                    .Columns.Add("DepartmentID", Type.GetType("System.String"))
                    .Columns.Add("DepartmentName", Type.GetType("System.String"))
                    .Columns.Add("IndentID", Type.GetType("System.String"))
                    .Columns.Add("IndentNumber", Type.GetType("System.String"))
                    .Columns.Add("IndentDate", Type.GetType("System.DateTime"))
                    .Columns.Add("ProductID", Type.GetType("System.String"))
                    .Columns.Add("ProductName", Type.GetType("System.String"))
                    .Columns.Add("StandardID", Type.GetType("System.String"))
                    .Columns.Add("StandardName", Type.GetType("System.String"))
                    .Columns.Add("Quantity", Type.GetType("System.String"))
                    .Columns.Add("DeliveryDate", Type.GetType("System.DateTime"))
                End With
                dtblSchedule.TableName = "Schedule"
                dstIndent.Tables.Add(dtblSchedule)
            End If
            ' The table order matters. AddRowtoDataTable clears tables by index, Product as 0 and
            ' Schedule as 1, and OpenIndent copies them by the same indices.
            GetData = AddRowtoDataTable(dstIndent, dstIndentProduct)
            dstIndent = Nothing
        Catch objException
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & ((objException.TargetSite).Name()))
        End If
        objException = Nothing
    End Function

    '****************************************************************************
    'Function Name  	:	Check_Valid_CQC()
    'Purpose         :	To Check the Particular Purchase Indent exist in CQC with Status new.
    'Arguments      	:	StrProductID, StrStandardID
    'Return Values  	:	dsProduct
    '****************************************************************************
    Public Function Check_Valid_CQC(ByVal strProductID As String, ByVal strStandardID As String) As DataSet
        ' Check_Valid_CQC uses the same open, fill, close and rethrow pattern as the other query
        ' methods.
        Dim objDataSet As New DataSet
        Dim objException As Exception
        Dim objConn As SqlConnection
        Dim objDABase As DataBaseAccessSystem
        Dim objDismes As dsMiscelleanous
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim DbCommand As New SqlClient.SqlCommand()
        objDABase = New DataBaseAccessSystem
        objConn = objDABase.dbConnection()
        objException = Nothing
        Try
            Dim lstrSql As String
            lstrSql = ""
            ' Returns every ProductCQC column for the given product, but only rows whose status is
            ' exactly 'New'. Only strProductID is bound to the query.
            lstrSql = " Select * from ProductCQC where ProductID = @ProductID"
            lstrSql = lstrSql & " And ProductCQC.status = 'New'"
            DbCommand.Parameters.AddWithValue("@ProductID", If(strProductID, ""))
            With DbCommand
                .CommandText = lstrSql
                .CommandType = CommandType.Text
                .Connection = objConn
            End With
            If Not IsNothing(DbCommand.Connection) Then
                objDataAdapter.SelectCommand = DbCommand
                ' The result table is named "IndentProduct" even though it holds ProductCQC rows.
                ' Callers must read it under that name.
                objDataAdapter.Fill(objDataSet, "IndentProduct")
            End If
        Catch objException
        End Try
        Check_Valid_CQC = objDataSet

        objDataSet = Nothing
        objDismes = Nothing
        objDataAdapter = Nothing
        DbCommand = Nothing
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing
        objDABase = Nothing


        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & ((objException.TargetSite).Name()))
        End If
        objException = Nothing
    End Function



    ''' <summary>
    ''' Merges indent lines into one Product row per ProductID, with summed quantity and collected
    ''' line IDs, and one Schedule row per line. dstProduct must already contain the Product and
    ''' Schedule tables that GetData creates.
    ''' </summary>
    Public Function AddRowtoDataTable(ByVal dstProduct As DataSet, ByVal dstIndentProduct As DataSet) As DataSet

        Dim drwProduct As DataRow
        Dim drwSchedule As DataRow
        Dim intProductCount As Integer
        Dim intScheduleCount As Integer
        Dim objDismes As New dsMiscelleanous
        Dim objException As Exception = Nothing
        Try
            ' The loop bound is evaluated once. Each Delete removes the row from the default view
            ' (added rows are dropped, others become Deleted and leave the current-rows view), so
            ' index 0 is always the next row to remove.
            If dstProduct.Tables(0).DefaultView.Count > 0 Then
                For intICount As Integer = 0 To dstProduct.Tables(0).DefaultView.Count - 1
                    dstProduct.Tables("Product").DefaultView(0).Delete()
                Next
            End If
            If dstProduct.Tables(1).DefaultView.Count > 0 Then
                For intICount As Integer = 0 To dstProduct.Tables(1).DefaultView.Count - 1
                    dstProduct.Tables("Schedule").DefaultView(0).Delete()
                Next
            End If
            ' Reads the query rows through table 0's default view, which OpenIndent leaves
            ' unfiltered, in the query's product-name order.
            If dstIndentProduct.Tables(0).DefaultView.Count > 0 Then
                For intICount As Integer = 0 To dstIndentProduct.Tables(0).DefaultView.Count - 1
                    ' The filter is reset and then set to this ProductID. The view then shows at
                    ' most the one summary row already created for the product.
                    dstProduct.Tables("Product").DefaultView.RowFilter = ""
                    dstProduct.Tables("Product").DefaultView.RowFilter = " ProductID = '" & dstIndentProduct.Tables(0).DefaultView(intICount).Item("ProductID") & "'"

                    If dstProduct.Tables("Product").DefaultView.Count > 0 Then
                        ' With a String on one side and a number on the other, VB's + adds
                        ' numerically. Example: a stored "10" plus a line quantity of 5 is written
                        ' back as "15".
                        dstProduct.Tables("Product").DefaultView(0).Item("Quantity") = dstProduct.Tables("Product").DefaultView(0).Item("Quantity") + dstIndentProduct.Tables(0).DefaultView(intICount).Item("Quantity")
                        ' Appends this line's ID in quotes. For example, "'A'" becomes "'A','B'"
                        ' when a second line B for the same product is merged.
                        dstProduct.Tables("Product").DefaultView(0).Item("PINProductID") = dstProduct.Tables("Product").DefaultView(0).Item("PINProductID") & "," & "'" & dstIndentProduct.Tables(0).DefaultView(intICount).Item("PurchaseIndentProductID") & "'"
                    Else
                        ' This is the first line seen for the product. Its code, name, standard
                        ' and unit become the summary row's values. Later lines for the same
                        ' product only add quantity and ID, so a different StandardID on a later
                        ' line shows only in Schedule.
                        drwProduct = dstProduct.Tables("Product").NewRow
                        drwProduct.Item("ProductID") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("ProductID")
                        drwProduct.Item("ProductCode") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("ProductCode")
                        drwProduct.Item("ProductName") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("ProductName")
                        drwProduct.Item("StandardID") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("StandardID")
                        drwProduct.Item("StandardName") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("StandardName")
                        drwProduct.Item("UnitID") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("UnitID")
                        drwProduct.Item("UnitName") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("UnitName")
                        drwProduct.Item("Quantity") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("Quantity")
                        ' The first ID is stored already quoted, which matches the format the
                        ' append above produces.
                        drwProduct.Item("PINProductID") = "'" & dstIndentProduct.Tables(0).DefaultView(intICount).Item("PurchaseIndentProductID") & "'"
                        dstProduct.Tables("Product").Rows.Add(drwProduct)
                    End If
                    ' The filter is cleared so the Product table's view is unfiltered when the
                    ' DataSet is returned.
                    dstProduct.Tables("Product").DefaultView.RowFilter = ""

                    ' A Schedule row is added for every line, whether or not its product row was
                    ' merged.
                    drwSchedule = dstProduct.Tables("Schedule").NewRow
                    drwSchedule.Item("LocationID") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("LocationID")
                    drwSchedule.Item("LocationName") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("LocationName")
                    ' Department columns get the literal text "NULL", not DBNull. Consumers must
                    ' test for that string.
                    drwSchedule.Item("DepartmentID") = "NULL"
                    drwSchedule.Item("DepartmentName") = "NULL"
                    drwSchedule.Item("IndentID") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("IndentID")
                    drwSchedule.Item("IndentNumber") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("IndentNumber")
                    drwSchedule.Item("ProductID") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("ProductID")
                    drwSchedule.Item("ProductName") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("ProductName")
                    drwSchedule.Item("StandardID") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("StandardID")
                    drwSchedule.Item("StandardName") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("StandardName")
                    drwSchedule.Item("Quantity") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("Quantity")
                    drwSchedule.Item("IndentDate") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("IndentDate")
                    ' The line's RequiredDate is carried into the schedule as its DeliveryDate.
                    drwSchedule.Item("DeliveryDate") = dstIndentProduct.Tables(0).DefaultView(intICount).Item("RequiredDate")
                    dstProduct.Tables("Schedule").Rows.Add(drwSchedule)
                Next
            End If
            AddRowtoDataTable = dstProduct
            dstProduct = Nothing
            objDismes = Nothing

        Catch objException
            ' A message box shows the error first, and the wrapped exception is then still thrown
            ' below. The user sees the message before the caller does.
            MsgBox(objException.Message)
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & ((objException.TargetSite).Name()))
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' For each assigned vendor, inserts a Document, a PurchaseInquiry and its
    ''' PurchaseInquiryProduct rows. All writes share one transaction, so either every vendor's
    ''' inquiry is saved or none is.
    ''' </summary>
    Public Function InsertData(ByVal dstinsert As DataSet, ByVal strCompanyID As String, _
                                ByVal strLocationId As String, ByVal strFinanacialYearId As String, _
                                    ByVal dtLogindate As Date, ByVal strBookID As String, _
                                        ByVal strCompanyCurrencyID As String, ByVal strExchangeRate As String, _
                                            ByVal arrAssignedVendors() As String, ByVal ds As DataSet, ByVal strUserID As String) As String
        Dim objDABase As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim objDismes As dsMiscelleanous = New dsMiscelleanous
        Dim lstrDocID, lstrInquiryID, lstrInquiryDetailsID, lstrInquiryProductID As String
        Dim objException As Exception = Nothing
        Dim lstrSqlStmt, lstrDocNo As String
        Dim DbCommand As New SqlClient.SqlCommand
        ' BeginTransaction requires an open connection. dbConnection must therefore return one
        ' already opened for this method to work.
        Dim objConn As SqlConnection = objDABase.dbConnection()
        Dim objTran As SqlTransaction = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Try
            ' When VendorDetails is empty, nothing is inserted. The empty transaction is still
            ' committed, and the function returns Nothing because no result is ever assigned.
            If dstinsert.Tables("VendorDetails").DefaultView.Count > 0 Then
                ' Entries that are blank after trimming are skipped. Vendors with no matching
                ' VendorDetails rows are skipped as well.
                For intCount As Integer = 0 To UBound(arrAssignedVendors)
                    If Trim(arrAssignedVendors(intCount)) <> "" Then

                        dstinsert.Tables("VendorDetails").DefaultView.RowFilter = ""
                        ' This filter stays in place for the rest of this vendor's pass. Every
                        ' "DefaultView(0)" read below refers to the first detail row of this
                        ' vendor.
                        dstinsert.Tables("VendorDetails").DefaultView.RowFilter = "VendorID = '" & arrAssignedVendors(intCount) & "' "
                        If dstinsert.Tables("VendorDetails").DefaultView.Count > 0 Then
                            ' lstrInquiryID becomes the DocumentID and lstrInquiryDetailsID the
                            ' PurchaseInquiryID. Both IDs and the document number are obtained
                            ' inside the transaction, so they are rolled back with it.
                            lstrInquiryID = objDismes.GetNewID(objConn, objTran)
                            lstrInquiryDetailsID = objDismes.GetNewID(objConn, objTran)
                            lstrDocID = objDismes.Get_Doc_ID(objConn, objTran, strCompanyID, strLocationId, "INQ", strFinanacialYearId, dtLogindate, strBookID, "", "")

                            ' lstrDocNo starts as Nothing, and & treats that as empty. With two
                            ' vendors it ends with two "Document Number:" lines, each followed by
                            ' a line break.
                            lstrDocNo = lstrDocNo & "Document Number: " & lstrDocID & vbCrLf

                            lstrSqlStmt = " INSERT INTO Document([DocumentID], [CompanyID], [LocationID], [LOBID],  [YearID], [DocumentType], [BookID], [DocumentDate], [DocumentNumber],[UserDocumentNumber],  [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],[PreparedBy], [ApprovedBy], [IssuedBy], [CreatedBy]) VALUES("
                            lstrSqlStmt = lstrSqlStmt & "  '" & lstrInquiryID & "'"
                            lstrSqlStmt = lstrSqlStmt & " ,@CompanyID"
                            lstrSqlStmt = lstrSqlStmt & " ,@LocationID"
                            lstrSqlStmt = lstrSqlStmt & " ,@LobID"
                            lstrSqlStmt = lstrSqlStmt & " ,@YearID"
                            ' DocumentType is fixed as 'INQ' and BookID is written as Null, even
                            ' though strBookID is passed to Get_Doc_ID.
                            lstrSqlStmt = lstrSqlStmt & ",  'INQ', Null"
                            ' The document date comes from the vendor's first detail row and is
                            ' written in two-digit month/day/four-digit year form.
                            lstrSqlStmt = lstrSqlStmt & ", '" & CDate(dstinsert.Tables("VendorDetails").DefaultView(0).Item("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                            ' DocumentNumber and UserDocumentNumber receive the same generated
                            ' value, with quotes doubled. A blank value becomes Null in both
                            ' columns.
                            lstrSqlStmt = lstrSqlStmt & ",  " & IIf(Trim(lstrDocID) <> "", Trim(Replace(lstrDocID, "'", "''")), "Null")
                            lstrSqlStmt = lstrSqlStmt & ",  " & IIf(Trim(lstrDocID) <> "", Trim(Replace(lstrDocID, "'", "''")), "Null")
                            lstrSqlStmt = lstrSqlStmt & ",  Null, Null "
                            ' A blank currency ID is stored as Null. Otherwise it is quoted, with
                            ' embedded single quotes doubled.
                            lstrSqlStmt = lstrSqlStmt & ",  " & IIf(Trim(strCompanyCurrencyID) <> "", "'" & Trim(Replace(strCompanyCurrencyID, "'", "''")) & "'", "Null")
                            lstrSqlStmt = lstrSqlStmt & ",  @ExchangeRate"
                            If Not IsDBNull(dstinsert.Tables("VendorDetails").DefaultView(0).Item("Remarks")) Then
                                lstrSqlStmt = lstrSqlStmt & ", '" & objDismes.ReplaceQuotation(dstinsert.Tables("VendorDetails").DefaultView(0).Item("Remarks")) & "'"
                            Else
                                lstrSqlStmt = lstrSqlStmt & ", Null"
                            End If
                            ' One @UserID parameter fills PreparedBy, ApprovedBy, IssuedBy and
                            ' CreatedBy. SQL Server accepts the same named parameter more than
                            ' once.
                            lstrSqlStmt = lstrSqlStmt & ",  @UserID"
                            lstrSqlStmt = lstrSqlStmt & ",  @UserID"
                            lstrSqlStmt = lstrSqlStmt & ",  @UserID"
                            lstrSqlStmt = lstrSqlStmt & ",  @UserID"
                            lstrSqlStmt = lstrSqlStmt & ")"

                            With DbCommand
                                .Connection = objConn
                                .CommandType = CommandType.Text
                                .CommandText = lstrSqlStmt
                                .Transaction = objTran
                                ' The same SqlCommand is reused for every statement. Clearing the
                                ' parameters keeps values from the previous statement from being
                                ' sent again.
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@CompanyID", dstinsert.Tables("VendorDetails").DefaultView(0).Item("CompanyID"))
                                .Parameters.AddWithValue("@LocationID", dstinsert.Tables("VendorDetails").DefaultView(0).Item("LocationID"))
                                .Parameters.AddWithValue("@LobID", dstinsert.Tables("VendorDetails").DefaultView(0).Item("LobID"))
                                .Parameters.AddWithValue("@YearID", dstinsert.Tables("VendorDetails").DefaultView(0).Item("YearID"))
                                .Parameters.AddWithValue("@ExchangeRate", If(strExchangeRate, ""))
                                .Parameters.AddWithValue("@UserID", If(strUserID, ""))
                                .ExecuteNonQuery()
                            End With
                            'To Save PUrchase inquiry
                            lstrSqlStmt = " INSERT INTO [PurchaseInquiry]([PurchaseInquiryID], [DocumentID], [VendorID], [ReferenceNo], [SpecialInstructions], [Status])  VALUES("
                            ' The inquiry row links to the Document row through lstrInquiryID and
                            ' always starts with status 'New'.
                            lstrSqlStmt = lstrSqlStmt & "  '" & lstrInquiryDetailsID & "'"
                            lstrSqlStmt = lstrSqlStmt & ",  '" & lstrInquiryID & "'"
                            lstrSqlStmt = lstrSqlStmt & ", @VendorID"
                            If Not IsDBNull(dstinsert.Tables("VendorDetails").DefaultView(0).Item("ReferenceNo")) Then
                                lstrSqlStmt = lstrSqlStmt & ", '" & objDismes.ReplaceQuotation(dstinsert.Tables("VendorDetails").DefaultView(0).Item("ReferenceNo")) & "'"
                            Else
                                lstrSqlStmt = lstrSqlStmt & ", Null"
                            End If
                            lstrSqlStmt = lstrSqlStmt & ",  Null, 'New'"
                            lstrSqlStmt = lstrSqlStmt & " )"

                            With DbCommand
                                .Connection = objConn
                                .CommandType = CommandType.Text
                                .CommandText = lstrSqlStmt
                                .Transaction = objTran
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@VendorID", dstinsert.Tables("VendorDetails").DefaultView(0).Item("VendorID"))
                                .ExecuteNonQuery()
                            End With

                            'To Save Purchase Inquiry Products
                            For intCounter As Integer = 0 To dstinsert.Tables("VendorDetails").DefaultView.Count - 1

                                lstrInquiryProductID = objDismes.GetNewID(objConn, objTran)
                                lstrSqlStmt = " INSERT INTO [PurchaseInquiryProduct]([PurchaseInquiryProductID],  [PurchaseInquiryID], [ProductID], [StandardID], [MinOrderQuantity], [DeliveryDate], [DeliveryTo], [Status])  VALUES("
                                lstrSqlStmt = lstrSqlStmt & "  '" & lstrInquiryProductID & "'"
                                lstrSqlStmt = lstrSqlStmt & ",  '" & lstrInquiryDetailsID & "'"
                                lstrSqlStmt = lstrSqlStmt & ",  @ProductID"
                                ' StandardID is written as NULL when it is DBNull or an empty
                                ' string. Otherwise the @StandardID parameter supplies it.
                                If Not IsDBNull(dstinsert.Tables("VendorDetails").DefaultView(intCounter).Item("StandardID")) Then
                                    lstrSqlStmt = lstrSqlStmt & ",  " & IIf(dstinsert.Tables("VendorDetails").DefaultView(intCounter).Item("StandardID") <> "", "@StandardID", "Null") & ""
                                Else
                                    lstrSqlStmt = lstrSqlStmt & ", NULL"
                                End If
                                ' Val reads the leading number and stops at the first non-numeric
                                ' character. For example, "12 kg" inserts 12, and text with no
                                ' leading digits inserts 0.
                                lstrSqlStmt = lstrSqlStmt & ",  " & Val(dstinsert.Tables("VendorDetails").DefaultView(intCounter).Item("MinOrderQuantity"))
                                lstrSqlStmt = lstrSqlStmt & ",  Null, Null, 'New'"
                                lstrSqlStmt = lstrSqlStmt & " )"

                                With DbCommand
                                    .Connection = objConn
                                    .CommandType = CommandType.Text
                                    .CommandText = lstrSqlStmt
                                    .Transaction = objTran
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@ProductID", dstinsert.Tables("VendorDetails").DefaultView(intCounter).Item("ProductID"))
                                    .Parameters.AddWithValue("@StandardID", dstinsert.Tables("VendorDetails").DefaultView(intCounter).Item("StandardID"))
                                    .ExecuteNonQuery()
                                End With
                            Next
                            ' This runs once for each vendor, with the same ds and the document
                            ' numbers gathered so far. InsertData returns the message from the
                            ' last vendor's call, which lists every document number created.
                            InsertData = UpdateIndentStatus(ds, dstinsert, lstrDocNo, objConn, objTran)
                        End If
                    End If
                Next
            End If


            ' The commit happens only after every vendor has been processed. An exception
            ' anywhere, including inside UpdateIndentStatus, rolls back all of the inserts and
            ' status updates.
            objTran.Commit()
            objDismes = Nothing
            DbCommand = Nothing
        Catch objException
            objTran.Rollback()
            ' The error text assigned here is not what the caller receives. The wrapped exception
            ' thrown below replaces it.
            InsertData = "ERROR : " & objException.Message
            objDismes = Nothing
            DbCommand = Nothing
        End Try

        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If

        objConn = Nothing

        objDABase = Nothing

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & ((objException.TargetSite).Name()))
        End If
        objException = Nothing
    End Function


    '****************************************************************************
    'Function Name       : UpdateIndentStatus(ByVal ds As DataSet)
    'Purpose             : To Update the Indent Status.
    'Arguments           : Inward Dataset
    'Return Values       : Updated data set with Document numbers generated.
    '****************************************************************************
    Public Function UpdateIndentStatus(ByVal ds As DataSet _
                                        , ByVal dsinsert As DataSet _
                                            , ByVal lstrDocumentNumbers As String _
                                                , ByVal ObjConn As SqlConnection _
                                                    , ByVal Sqltrans As SqlTransaction) As String
        ' dstCheckDB is reused for every indent check. Its table is cleared and refilled each
        ' time.
        Dim dstCheckDB As New DataSet
        Dim objException As Exception = Nothing
        Dim objDABase As DataBaseAccessSystem
        Dim DbCommand As New SqlClient.SqlCommand
        Dim DbDataAdapter As New SqlClient.SqlDataAdapter()
        Dim intCount, intCounter As Integer
        Dim lstrIndentID As String
        Dim lstrUpdateString, lstrQuotationDetailID As String
        objDABase = New DataBaseAccessSystem
        Try
            ' If ds is Nothing, nothing is updated. Otherwise ds.Tables(0) must provide
            ' PinProductID, VendorAssign and ProductID for each product row.
            If Not IsNothing(ds) Then
                If ds.Tables(0).DefaultView.Count > 0 Then
                    For intCount = 0 To ds.Tables(0).DefaultView.Count - 1
                        lstrQuotationDetailID = ""
                        ' This is the quoted, comma-separated ID list that AddRowtoDataTable
                        ' builds, such as "'A','B'".
                        lstrQuotationDetailID = ds.Tables(0).DefaultView(intCount).Item("PinProductID")

                        ' Only product rows marked for vendor assignment have their indent lines
                        ' moved to 'Inquiry'.
                        If ds.Tables(0).DefaultView(intCount).Item("VendorAssign") = "Y" Then
                            ' One parameter name is made per ID. For example, "'A','B'" yields "IN
                            ' (@PinProductID0,@PinProductID1)", and the bound values are A and B
                            ' once spaces and quotes are trimmed.
                            Dim arrPinProductIDs() As String = Split(lstrQuotationDetailID, ",")
                            Dim lstrPinParams As String = ""
                            For intPin As Integer = 0 To UBound(arrPinProductIDs)
                                If intPin > 0 Then
                                    lstrPinParams = lstrPinParams & ","
                                End If
                                lstrPinParams = lstrPinParams & "@PinProductID" & intPin
                            Next
                            lstrUpdateString = " Update PurchaseIndentProduct set Status = 'Inquiry'"
                            lstrUpdateString = lstrUpdateString & " Where PurchaseIndentProduct.PurchaseIndentProductID IN (" & lstrPinParams & ")"
                            ' Lines are updated only if their ProductID also matches, which ties
                            ' the update to this product row.
                            lstrUpdateString = lstrUpdateString & " And PurchaseIndentProduct.ProductID = @ProductID"

                            With DbCommand
                                .Connection = ObjConn
                                .CommandType = CommandType.Text
                                .CommandText = lstrUpdateString
                                ' The Transaction set here stays on the shared command. The SELECT
                                ' below therefore runs in the same transaction and sees this
                                ' uncommitted update.
                                .Transaction = Sqltrans
                                .Parameters.Clear()
                                For intPin As Integer = 0 To UBound(arrPinProductIDs)
                                    .Parameters.AddWithValue("@PinProductID" & intPin, Trim(arrPinProductIDs(intPin)).Trim("'"c))
                                Next
                                .Parameters.AddWithValue("@ProductID", ds.Tables(0).DefaultView(intCount).Item("ProductID"))
                                .ExecuteNonQuery()
                            End With
                            ' Next, every indent that supplied a line for this product is checked,
                            ' using dsinsert's "IndentProduct" rows for the same ProductID.
                            dsinsert.Tables("IndentProduct").DefaultView.RowFilter = ""
                            If dsinsert.Tables("IndentProduct").DefaultView.Count > 0 Then
                                dsinsert.Tables("IndentProduct").DefaultView.RowFilter = "ProductID='" & ds.Tables(0).DefaultView(intCount).Item("ProductID") & "'"
                                If dsinsert.Tables("IndentProduct").DefaultView.Count > 0 Then
                                    For intCounter = 0 To dsinsert.Tables("IndentProduct").DefaultView.Count - 1
                                        lstrIndentID = dsinsert.Tables("IndentProduct").DefaultView(intCounter).Item("IndentID")
                                        ' Looks for lines of this indent that are not yet
                                        ' 'Inquiry'. In SQL, a line with a NULL status fails the
                                        ' <> test, so it is not counted as pending.
                                        lstrUpdateString = "SELECT PurchaseIndentProduct.Status"
                                        lstrUpdateString = lstrUpdateString & " FROM PurchaseIndentProduct"
                                        lstrUpdateString = lstrUpdateString & " WHERE PurchaseIndentProduct.PurchaseIndentID = @IndentID"
                                        lstrUpdateString = lstrUpdateString & " And Status <> 'Inquiry'"
                                        With DbCommand
                                            .Connection = ObjConn
                                            .CommandText = lstrUpdateString
                                            .CommandType = CommandType.Text
                                            .Parameters.Clear()
                                            .Parameters.AddWithValue("@IndentID", If(lstrIndentID, ""))
                                        End With
                                        If Not IsNothing(DbCommand.Connection) Then
                                            DbDataAdapter.SelectCommand = DbCommand
                                            ' Clear removes rows but keeps the filled table.
                                            ' Tables(0) therefore exists on every pass once the
                                            ' first Fill has run.
                                            dstCheckDB.Clear()
                                            DbDataAdapter.Fill(dstCheckDB)
                                        End If
                                        ' No remaining rows means every line of the indent is now
                                        ' 'Inquiry', so the header is updated as well. The
                                        ' @IndentID parameter added above is reused by this
                                        ' UPDATE.
                                        If dstCheckDB.Tables(0).DefaultView.Count = 0 Then
                                            lstrUpdateString = "UPDATE PurchaseIndent SET Status='Inquiry' WHERE PurchaseIndentID=@IndentID"
                                            With DbCommand
                                                .Connection = ObjConn
                                                .CommandType = CommandType.Text
                                                .CommandText = lstrUpdateString
                                                .Transaction = Sqltrans
                                                .ExecuteNonQuery()
                                            End With
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' With an empty document-number string, no result is assigned and the function returns
            ' Nothing.
            If lstrDocumentNumbers <> "" Then
                UpdateIndentStatus = "Successfully Updated." & vbCrLf & vbCrLf & lstrDocumentNumbers
            End If
            dstCheckDB = Nothing
            DbDataAdapter = Nothing
            DbCommand = Nothing
            ' Only the local reference is cleared. The caller's transaction object stays usable
            ' for its Commit or Rollback.
            Sqltrans = Nothing
        Catch objException
            ' As in the other methods, this message is overridden by the exception thrown after
            ' the Try.
            UpdateIndentStatus = "ERROR : " & objException.Message 'Return message if any problem in inserting the record
            dstCheckDB = Nothing

            DbDataAdapter = Nothing
            DbCommand = Nothing
            Sqltrans = Nothing
        End Try

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & ((objException.TargetSite).Name()))
        End If
        objException = Nothing
    End Function
    '****************************************************************************
    'Function Name		:	GetDocDate
    'Purpose			:	To read the document date of the inquiry counter.
    'Arguments			:	Company ID, Location ID
    'Return Values		:	Doc Date
    '****************************************************************************
    Public Function GetDocDate(ByVal strCompanyID As String, ByVal strLocationID As String)
        ' GetDocDate has no declared return type, so it returns an Object holding this DataSet,
        ' whose table is named "DocDate".
        Dim objDataSet As New DataSet
        Dim objException As Exception
        Dim objConn As SqlConnection
        Dim objDABase As New DataBaseAccessSystem
        Dim objDataAdapter As New SqlClient.SqlDataAdapter()
        Dim DbCommand As New SqlClient.SqlCommand()
        objConn = objDABase.dbConnection()
        objException = Nothing

        Try
            Dim lstrSql As String
            ' Reads the DocumentDate stored on the 'INQ' counter rows for the given company and
            ' location. A Nothing argument is sent as an empty string.
            lstrSql = " select DocumentDate from Counters where DocumentType = 'INQ'"
            lstrSql = lstrSql & " And Counters.CompanyID = @CompanyID"
            lstrSql = lstrSql & " And Counters.LocationID = @LocationID"
            DbCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            DbCommand.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = lstrSql
                .Connection = objConn
            End With
            If Not IsNothing(DbCommand.Connection) Then
                objDataAdapter.SelectCommand = DbCommand
                objDataAdapter.Fill(objDataSet, "DocDate")
            End If
        Catch objException
        End Try
        GetDocDate = objDataSet
        objDataSet = Nothing
        objDataAdapter = Nothing
        DbCommand = Nothing
        ' As elsewhere, the connection is closed here only if it was already open when Fill ran.
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing
        objDABase = Nothing

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & ((objException.TargetSite).Name()))
        End If
        objException = Nothing
    End Function

End Class
