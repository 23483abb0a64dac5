Imports System.Data.SqlClient

''' <summary>
''' Data access for miscellaneous issue documents. Each public function gets its own connection from
''' DataBaseAccessSystem and runs its queries or inserts. It closes the connection if it is still
''' open, then rethrows any failure as an ApplicationException.
''' </summary>
Public Class dsMiscIssue

    ''' <summary>
    ''' Turns a field or argument into text for a query parameter. Nothing and DBNull both become an
    ''' empty string, so a missing value reaches the database as '' rather than as SQL NULL;
    ''' anything else goes through CStr, so a number becomes its text form.
    ''' </summary>
    Private Shared Function SqlText(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Return ""
        End If
        Return CStr(Value)
    End Function

    ''' <summary>
    ''' Builds the DataSet behind the form's drop-downs. Three queries run in order on one reused
    ''' command and adapter, filling the Store, Dept and ProductType tables of the same DataSet;
    ''' those table names are how the result is looked up.
    ''' </summary>
    Public Function FillCombo(ByVal StrLocID As String, ByVal StrComID As String, ByVal DocType As String) As DataSet
        Dim ds As New DataSet
        Dim strsql As String
        Dim Con As SqlConnection
        Dim oSqlDSAdapter As New SqlDataAdapter
        Dim oSqlCmd As New SqlCommand
        Dim DBA As New DataBaseAccessSystem
        Con = DBA.dbConnection
        ' A failure is parked here instead of propagating at once, so the connection-closing code
        ' after the Try runs before the exception is rethrown.
        Dim DEx As Exception = Nothing
        Try
            '----------------------------------------------------------------------------------------
            strsql = " SELECT cast(Store.StoreID as Varchar(50)) as StoreID, Store.Code as StoreCode, Store.Name as StoreName from Store "
            ' Only stores of the given location are listed. The cast makes StoreID a string column
            ' in the filled table.
            strsql = strsql + " Where Store.LocationID = @LocationID"
            strsql = strsql + " Order By Store.Name "
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                ' Clear is needed because the same command object serves every query in this
                ' function; without it, the next AddWithValue would add a second parameter of the
                ' same name next to the old one.
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", SqlText(StrLocID))
            End With
            ' Fill runs only when a connection object is attached. SqlDataAdapter.Fill opens a
            ' closed connection itself and closes it again afterwards, but leaves an already open
            ' connection open, which is why the state is checked during cleanup.
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "Store")
            End If
            '----------------------------------------------------------------------------------------
            strsql = ""
            strsql = " Select Code.Name as DepartmentName, cast(code.CodeId as varchar(50)) as DepartmentID from Code "
            ' Departments are Code rows of one fixed code type, limited to the caller's company.
            strsql += " Where Code.CodeTypeID = 'D80A117B-0007-11D6-B35C-0050BA899FDD' "
            strsql += " And Code.CompanyID = @CompanyID "
            ' In the MIS branch a row is dropped only when both its upper-cased Code is PRDN and
            ' its Name matches. In the other branch a row is kept when either matches. For
            ' example, a row with Code 'prdn' and Name 'Stores' passes both conditions, so it
            ' appears for both document types.
            If DocType = "MIS" Then
                strsql += " And (Upper(Code.Code) <> 'PRDN' Or Code.Name <> 'Production Department') "
            Else
                strsql += " And (Upper(Code.Code) = 'PRDN' Or Code.Name = 'Production Department') "
            End If
            strsql += " Order By Code.Name"
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", SqlText(StrComID))
            End With
            ' Same guard as above; the Dept table is added to the DataSet already holding Store.
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "Dept")
            End If
            '-------------------------------------------------------------------------------'
            strsql = ""
            ' Product types are not limited by location or company, and the text has no
            ' parameters, matching the parameter list left empty by Clear.
            strsql = " Select cast(ProductTypeid as varchar(50)) as  ProductTypeID ,code,Name from ProductType Order By ProductType.Name"
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
            End With
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "ProductType")
            End If
            '-------------------------------------------------------------------------------'
            FillCombo = ds
        Catch Ex As Exception
            ' On failure the partial DataSet is dropped and the function's return value stays
            ' unset; the stored exception is rethrown after cleanup, so callers never get a
            ' half-filled result.
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
            DEx = Ex
        End Try
        ' Cleanup sits after the Try so it runs on both paths: the connection is closed whether or
        ' not a query failed.
        If Con.State = ConnectionState.Open Then
            Con.Close()
        End If
        Con = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            ' Only the original message and the failing method's name (TargetSite) are carried
            ' into the new exception. The original is not attached as InnerException, so its stack
            ' trace is not part of what callers receive.
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing
    End Function

    ''' <summary>
    ''' Returns two tables for one store and location: Product, with the products of the given type
    ''' that still have issuable AR quantity, and ARNO, with the AR rows behind them.
    ''' </summary>
    Public Function FillProduct(ByVal ProductTypeid As String, ByVal Storeid As String, ByVal LocationID As String) As DataSet
        Dim ds As New DataSet
        Dim strsql As String
        Dim Con As SqlConnection
        Dim oSqlDSAdapter As New SqlDataAdapter
        Dim oSqlCmd As New SqlCommand
        Dim DBA As New DataBaseAccessSystem
        Dim DEx As Exception = Nothing
        Con = DBA.dbConnection
        Try
            '----------------------------------------------------------------------------------------
            strsql = " SELECT DISTINCT cast(Product.ProductId as varchar(50))as ProductId,Product.name as ProductName,Product.Code, cast(Code.CodeID as varchar(50)) as CodeID, Code.Name As UnitName, ProductMaterial.IsArRequired  from Product INNER JOIN"
            strsql += " Code ON Product.UnitID = Code.CodeID"
            strsql += " Inner JOIN ProductMaterial ON Product.ProductID = ProductMaterial.ProductID"
            strsql += " Inner Join ProductAr ON Product.ProductID = ProductAr.ProductID "
            strsql = strsql + " Where Product.ProductTypeID = @ProductTypeID"
            strsql = strsql + " And ProductAr.StoreID = @StoreID"
            strsql = strsql + " And ProductAr.LocationID = @LocationID"
            ' A ProductAr row qualifies only if approved minus allocated is positive and its
            ' balance is positive, with NULL counted as 0. For example, Approved 10 and Allocated
            ' 10 gives 0, so the row is excluded; Approved NULL and Allocated NULL also gives 0.
            strsql += " And Isnull(ProductAr.ApprovedQty,0) - Isnull(ProductAr.AllocatedQty,0) >0 "
            strsql += " And IsNull(ProductAr.BalanceQty,0) >0 "
            strsql += " Order By Product.Name"
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductTypeID", SqlText(ProductTypeid))
                .Parameters.AddWithValue("@StoreID", SqlText(Storeid))
                .Parameters.AddWithValue("@LocationID", SqlText(LocationID))
            End With
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "Product")
            End If
            '----------------------------------------------------------------------------------------
            strsql = ""
            ' ARNO uses the same quantity filters but does not filter by product type, so it lists
            ' every qualifying AR row at the store and location. It is ordered by ArNumber.
            strsql = " Select ArNumber,cast(ProductArID as varchar(50))as ProductArID,cast(ProductID as varchar(50))as ProductID ,ApprovedQty,BalanceQty,AllocatedQty from ProductAr Where "
            strsql = strsql + "  Productar.Locationid = @LocationID "
            strsql = strsql + " And Productar.StoreId = @StoreID "
            strsql += " And Isnull(ProductAr.ApprovedQty,0) - Isnull(ProductAr.AllocatedQty,0) >0 "
            strsql += " And Isnull(ProductAr.BalanceQty,0) >0 "
            strsql += " Order by ProductAr.ArNumber"
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", SqlText(LocationID))
                .Parameters.AddWithValue("@StoreID", SqlText(Storeid))
            End With
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "ARNO")
            End If
            '-------------------------------------------------------------------------------'
            FillProduct = ds
            ' Clearing the local ds does not affect the result, because the function's return
            ' value already holds a reference to the same DataSet.
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
        Catch Ex As Exception
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
            DEx = Ex
        End Try
        If Con.State = ConnectionState.Open Then
            Con.Close()
        End If
        Con = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing

    End Function
    ''' <summary>
    ''' Applies the same store, location and quantity filters as the ARNO table in FillProduct, but
    ''' returns every ProductAr column. The table is also named ARNO.
    ''' </summary>
    Public Function FillProductAR(ByVal Storeid As String, ByVal LocationID As String) As DataSet
        Dim ds As New DataSet
        Dim strsql As String
        Dim Con As SqlConnection
        Dim oSqlDSAdapter As New SqlDataAdapter
        Dim oSqlCmd As New SqlCommand
        Dim DBA As New DataBaseAccessSystem
        Con = DBA.dbConnection
        Dim DEx As Exception = Nothing
        Try
            '----------------------------------------------------------------------------------------

            strsql = " Select * from ProductAr Where "
            strsql = strsql + "  Productar.Locationid = @LocationID "
            strsql = strsql + " And Productar.StoreId = @StoreID "
            strsql += " And Isnull(ProductAr.ApprovedQty,0) - Isnull(ProductAr.AllocatedQty,0) >0 "
            strsql += " And Isnull(ProductAr.BalanceQty,0) >0 "
            strsql += " Order by ProductAr.ArNumber"
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", SqlText(LocationID))
                .Parameters.AddWithValue("@StoreID", SqlText(Storeid))
            End With
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "ARNO")
            End If
            '-------------------------------------------------------------------------------'
            FillProductAR = ds
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
        Catch Ex As Exception
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
            DEx = Ex
        End Try
        If Con.State = ConnectionState.Open Then
            Con.Close()
        End If
        Con = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing

    End Function

    ''' <summary>
    ''' Reads available quantities into an AvlQty table. The source is ProductAr when an AR key is
    ''' given, otherwise the Stock rows of the product.
    ''' </summary>
    Public Function Get_Avl_Quantity(ByVal strArNumber As String, ByVal ProductId As String) As DataSet
        Dim ds As New DataSet
        Dim strsql As String
        Dim Con As SqlConnection
        Dim oSqlDSAdapter As New SqlDataAdapter
        Dim oSqlCmd As New SqlCommand
        Dim DBA As New DataBaseAccessSystem
        Con = DBA.dbConnection
        Dim DEx As Exception = Nothing
        Try
            '----------------------------------------------------------------------------------------
            oSqlCmd.Parameters.Clear()
            ' strArNumber is matched against ProductArID, so it must hold a ProductAr key. When it
            ' is non-empty, ProductId is ignored.
            If strArNumber <> "" Then
                strsql = ""
                strsql = " Select IsNull(ApprovedQty, 0) As ApprovedQty, IsNull(AllocatedQty, 0) As AllocatedQty ,IsNull(BalanceQty, 0) As BalanceQty from ProductAr"
                strsql = strsql + " Where ProductArID = @ProductArID"
                oSqlCmd.Parameters.AddWithValue("@ProductArID", SqlText(strArNumber))
            Else
                strsql = ""
                ' With no AR key, every Stock row of the product is returned, one per stock entry,
                ' with NULL quantities shown as 0. This method does not sum them.
                strsql = " Select IsNull(InQuantity, 0) As InQuantity, IsNull(OutQuantity, 0) As OutQuantity from Stock "
                strsql = strsql + " Where ProductID = @ProductID"
                oSqlCmd.Parameters.AddWithValue("@ProductID", SqlText(ProductId))
            End If
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
            End With
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "AvlQty")
            End If
            '-------------------------------------------------------------------------------
            Get_Avl_Quantity = ds
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
        Catch Ex As Exception
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
            DEx = Ex
        End Try
        If Con.State = ConnectionState.Open Then
            Con.Close()
        End If
        Con = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing
    End Function

    ''' <summary>
    ''' Lists issue document headers for a company, location, LOB and document type into the Hdr
    ''' table, newest first.
    ''' </summary>
    Public Function OpenMiscIssue(ByVal strCompanyID As String, ByVal strLocationID As String, ByVal strLobID As String, ByVal DocType As String, Optional ByVal strFilter As String = "") As DataSet
        Dim ds As New DataSet
        Dim strsql As String
        Dim Con As SqlConnection
        Dim oSqlDSAdapter As New SqlDataAdapter
        Dim oSqlCmd As New SqlCommand
        Dim DBA As New DataBaseAccessSystem
        Con = DBA.dbConnection
        Dim DEx As Exception = Nothing
        Try
            strsql = ""
            strsql = " SELECT cast(ProductionDocument.ProductionDocumentID as varchar(50)) as ProductionDocumentID, cast(ProductionDocument.DocumentID as varchar(50)) as DocumentID, cast(ProductionDocument.FromStoreID as varchar(50)) as FromStoreID,"
            strsql += " Document.CompanyID, Document.LocationID, Document.LOBID, Document.DocumentType, Document.DocumentDate,"
            strsql += " Document.DocumentNumber, Document.Remarks, Store.Name AS StoreName,cast(ProductionDocument.PlantID as varchar(50)) as PlantID,"
            strsql += " Code.Name AS DeptName"
            strsql += " FROM ProductionDocument INNER JOIN"
            strsql += " Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
            strsql += " Store ON ProductionDocument.FromStoreID = Store.StoreID INNER JOIN"
            ' Inner joins keep only headers whose FromStoreID matches a Store row and whose
            ' PlantID matches a Code row. InsertData writes the chosen department's ID into
            ' PlantID, which is why PlantID is joined to Code to get DeptName.
            strsql += " Code ON ProductionDocument.PlantID = Code.CodeID "
            strsql = strsql + " WHERE Document.CompanyID = @CompanyID "
            strsql = strsql + " AND Document.LocationID = @LocationID"
            strsql = strsql + " AND Document.LOBID = @LOBID"
            strsql = strsql + " AND Document.DocumentType = @DocumentType"
            ' strFilter is appended verbatim after " And ", so it must be a complete SQL condition
            ' over the joined tables. It narrows the result further and cannot widen it past the
            ' four fixed conditions.
            If Trim(strFilter) <> "" Then
                strsql = strsql + " And " & strFilter
            End If
            If Trim(strsql) <> "" Then
                ' Newest date first; on the same date higher numbers come first, so documents 12
                ' and 11 of one day list 12 before 11.
                strsql += " Order By Document.DocumentDate desc,Document.DocumentNumber DESC"
            End If
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", SqlText(strCompanyID))
                .Parameters.AddWithValue("@LocationID", SqlText(strLocationID))
                .Parameters.AddWithValue("@LOBID", SqlText(strLobID))
                .Parameters.AddWithValue("@DocumentType", SqlText(DocType))
            End With
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "Hdr")
            End If
            '-------------------------------------------------------------------------------
            OpenMiscIssue = ds
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
        Catch Ex As Exception
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
            DEx = Ex
        End Try
        If Con.State = ConnectionState.Open Then
            Con.Close()
        End If
        Con = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing
    End Function

    ''' <summary>
    ''' Loads one document into two tables: Prod holds its stock lines with header, product, unit
    ''' and AR details, and ProdType holds the product types on those lines.
    ''' </summary>
    Public Function OpenMiscIssueDetail(ByVal strCompanyID As String, ByVal strLocationID As String, ByVal strLobID As String, ByVal DocType As String, ByVal DocId As String) As DataSet
        Dim ds As New DataSet
        Dim strsql As String
        Dim Con As SqlConnection
        Dim oSqlDSAdapter As New SqlDataAdapter
        Dim oSqlCmd As New SqlCommand
        Dim DBA As New DataBaseAccessSystem
        Con = DBA.dbConnection
        Dim DEx As Exception = Nothing
        Try
            strsql = ""
            strsql = " SELECT cast(ProductionDocument.ProductionDocumentID as varchar(50)) as ProductionDocumentID, cast(ProductionDocument.DocumentID as varchar(50)) as DocumentID, cast(ProductionDocument.FromStoreID as varchar(50)) as FromStoreID,"
            strsql += " Document.CompanyID, Document.LocationID, Document.LOBID, Document.DocumentType, Document.DocumentDate,"
            strsql += " Document.DocumentNumber, Document.Remarks, cast(ProductionDocument.PlantID as varchar(50)) as PlantID, cast(Stock.ProductID as varchar(50)) as ProductID, cast(Stock.ProductArID as varchar(50)) as ProductArID,"
            strsql += " Stock.OutQuantity, Product.Code As ProductCode, Product.Name As ProductName, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name AS UnitName, ProductAr.ArNumber, Cast(ProductType.ProductTypeID as Varchar(50)) as ProductTypeID, ProductType.Name as ProductType"
            strsql += " FROM ProductionDocument INNER JOIN"
            strsql += " Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
            ' Joining Stock on DocumentID gives one Prod row per stock line of the document, with
            ' the header columns repeated on each row.
            strsql += " Stock ON Document.DocumentID = Stock.DocumentID INNER JOIN"
            strsql += " Product ON Stock.ProductID = Product.ProductID INNER JOIN"
            strsql += " ProductType ON Product.ProductTypeID=ProductType.ProductTypeID INNER JOIN"
            ' The outer join to ProductAr keeps lines that have no AR; their ArNumber comes back
            ' NULL.
            strsql += " Code ON Product.UnitID = Code.CodeID LEFT OUTER JOIN"
            strsql += " ProductAr ON Stock.ProductArID = ProductAr.ProductArID"
            ' Prod is filtered only by document type and ID. The company, location and LOB
            ' arguments apply to the second query alone.
            strsql = strsql + " WHERE (Document.DocumentType = @DocumentType)"
            strsql = strsql + " And Document.DocumentID = @DocumentID"
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentType", SqlText(DocType))
                .Parameters.AddWithValue("@DocumentID", SqlText(DocId))
            End With
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "Prod")
            End If
            '--------------------------------------------------------
            strsql = ""
            ' ProdType has no DISTINCT, so a product type appears once for each stock line that
            ' uses it.
            strsql = " SELECT cast(ProductType.ProducttypeID as varchar(50)) as ProducttypeID,ProductType.Code,ProductType.Name"
            strsql += " FROM ProductionDocument INNER JOIN"
            strsql += " Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
            strsql += " Stock ON ProductionDocument.DocumentID = Stock.DocumentID INNER JOIN "
            strsql += " Product ON Stock.ProductID = Product.ProductID INNER JOIN"
            strsql += " ProductType ON Product.ProducttypeID = Producttype.ProducttypeID INNER JOIN"
            strsql += " Store ON ProductionDocument.FromStoreID = Store.StoreID INNER JOIN"
            strsql += " Code ON ProductionDocument.PlantID = Code.CodeID"
            strsql = strsql + " WHERE Document.CompanyID = @CompanyID "
            strsql = strsql + " AND Document.LocationID = @LocationID"
            strsql = strsql + " AND Document.LOBID = @LOBID"
            strsql = strsql + " AND Document.DocumentType = @DocumentType"
            ' With a blank DocId this query covers every document of the type for the company,
            ' location and LOB, not just one.
            If Trim(DocId) <> "" Then
                strsql = strsql + " And ProductionDocument.DocumentID = @DocumentID"
            End If
            If Trim(strsql) <> "" Then
                strsql += " Order By ProductType.Code "
            End If
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", SqlText(strCompanyID))
                .Parameters.AddWithValue("@LocationID", SqlText(strLocationID))
                .Parameters.AddWithValue("@LOBID", SqlText(strLobID))
                .Parameters.AddWithValue("@DocumentType", SqlText(DocType))
                ' @DocumentID is added in every case. When DocId is blank the text does not
                ' reference it and the parameter goes unused.
                .Parameters.AddWithValue("@DocumentID", SqlText(DocId))
            End With
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "ProdType")
            End If
            OpenMiscIssueDetail = ds
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
        Catch Ex As Exception
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
            DEx = Ex
        End Try
        If Con.State = ConnectionState.Open Then
            Con.Close()
        End If
        Con = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing
    End Function

    ''' <summary>
    ''' Saves a new issue document in one ReadCommitted transaction. It inserts the Document header
    ''' and a ProductionDocument row, then a Stock row and a StockWip row for each detail line, and
    ''' optionally posts via dsSAMApproval before committing.
    ''' </summary>
    Public Function InsertData(ByVal dsinsert As DataSet, ByVal DocType As String, ByVal gstrUserID As String) As String
        Dim DBA As New DataBaseAccessSystem
        Dim DsMisc As New dsMiscelleanous
        Dim oSqlDSAdapter As New SqlDataAdapter
        Dim Con As SqlConnection
        Con = DBA.dbConnection
        Dim oSqlCmd As New SqlCommand
        ' BeginTransaction needs an open connection. Every command below sets Transaction = ST,
        ' which is required for commands on a connection with a pending transaction.
        Dim ST As SqlTransaction = Con.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim DEx As Exception = Nothing
        Dim Doc_No As Integer
        Dim strmsg As String
        Try
            Dim strsql As String
            Dim DocId As String
            Dim ProdId As String
            Dim StockId As String
            Dim ProdDetailId As String
            ' The first row of the Document table supplies every header value. The detail inserts
            ' below also read StoreID, LocationID and PlantId from it.
            If dsinsert.Tables("Document").Rows.Count > 0 Then

                If DocType = "MIS" Then
                    ' The document number comes from Get_Doc_ID inside the same transaction. Only
                    ' DocType "MIS" uses "MIS"; any other value is numbered and saved as "IPD".
                    Doc_No = DsMisc.Get_Doc_ID(Con, ST, dsinsert.Tables("Document").Rows(0).Item("CompanyID"), dsinsert.Tables("Document").Rows(0).Item("LocationID"), "MIS", dsinsert.Tables("Document").Rows(0).Item("YearID"), dsinsert.Tables("Document").Rows(0).Item("DocDate"), "", "", "")
                Else
                    Doc_No = DsMisc.Get_Doc_ID(Con, ST, dsinsert.Tables("Document").Rows(0).Item("CompanyID"), dsinsert.Tables("Document").Rows(0).Item("LocationID"), "IPD", dsinsert.Tables("Document").Rows(0).Item("YearID"), dsinsert.Tables("Document").Rows(0).Item("DocDate"), "", "", "")
                End If
                DocId = DsMisc.GetNewID(Con, ST)
                ' Fixed TypeID value written into the ProductionDocument row.
                ProdId = "{CD8F3B95-3A2B-11D6-B3A9-0050BA899FDD}"
                strsql = ""
                strsql = " INSERT INTO Document([DocumentID], [CompanyID], [LocationID], [LOBID],  [YearID], [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks], [ReferenceID], [IsRecurring],[Preparedby], [PreparedDate], [CreatedBy]) VALUES("
                ' DocId is quoted into the text rather than passed as a parameter. Doc_No is
                ' appended below as a bare number.
                strsql = strsql + "  '" + DocId + "'"
                strsql = strsql & ", @CompanyID"
                strsql = strsql & ",  @LocationID"
                strsql = strsql & ",  @LOBID"
                strsql = strsql & ",  @YearID"
                If DocType = "MIS" Then
                    strsql = strsql & ", 'MIS'"
                Else
                    strsql = strsql & ", 'IPD'"
                End If
                ' BookID is stored as NULL.
                strsql = strsql & ", Null"
                strsql = strsql & ",  @DocumentDate"
                strsql = strsql & ", " & Doc_No & ""
                strsql = strsql & ",  Null, Null, @CurrencyID, @ExchangeRate "
                strsql = strsql & ", @Remarks"
                strsql = strsql & ", NULL, NULL"
                strsql = strsql & ",  @PreparedBy"
                strsql = strsql & ", @PreparedDate"
                strsql = strsql & ",  @CreatedBy"
                strsql = strsql & " ) "
                With oSqlCmd
                    .Connection = Con
                    .CommandType = CommandType.Text
                    .CommandText = strsql
                    .Transaction = ST
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CompanyID", SqlText(dsinsert.Tables("Document").Rows(0).Item("CompanyID")))
                    .Parameters.AddWithValue("@LocationID", SqlText(dsinsert.Tables("Document").Rows(0).Item("LocationID")))
                    .Parameters.AddWithValue("@LOBID", SqlText(dsinsert.Tables("Document").Rows(0).Item("LOBID")))
                    .Parameters.AddWithValue("@YearID", SqlText(dsinsert.Tables("Document").Rows(0).Item("YearID")))
                    ' DocumentDate and PreparedDate both come from DocDate with the time dropped
                    ' by .Date, so a DocDate carrying 14:30 is stored at midnight of the same day.
                    .Parameters.AddWithValue("@DocumentDate", CDate(dsinsert.Tables("Document").Rows(0).Item("DocDate")).Date)
                    .Parameters.AddWithValue("@CurrencyID", SqlText(dsinsert.Tables("Document").Rows(0).Item("CurrencyID")))
                    ' ExchangeRate is sent as text from SqlText, leaving the conversion to the
                    ' column's type to SQL Server.
                    .Parameters.AddWithValue("@ExchangeRate", SqlText(dsinsert.Tables("Document").Rows(0).Item("ExchangeRate")))
                    ' Blank or space-only remarks are stored as NULL instead of an empty string.
                    .Parameters.AddWithValue("@Remarks", IIf(Trim(dsinsert.Tables("Document").Rows(0).Item("Remarks")) = "", DBNull.Value, SqlText(dsinsert.Tables("Document").Rows(0).Item("Remarks"))))
                    .Parameters.AddWithValue("@PreparedBy", SqlText(dsinsert.Tables("Document").Rows(0).Item("User")))
                    .Parameters.AddWithValue("@PreparedDate", CDate(dsinsert.Tables("Document").Rows(0).Item("DocDate")).Date)
                    .Parameters.AddWithValue("@CreatedBy", SqlText(gstrUserID))
                    .ExecuteNonQuery()
                End With
                ' The new ProductionDocumentID is kept because each StockWip row below stores it
                ' in ProductionOrderID.
                ProdDetailId = DsMisc.GetNewID(Con, ST)
                strsql = ""
                strsql = strsql + " INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, TypeID, FromStoreID, "
                strsql = strsql + " ToStoreID, PlantID, ProductID, ProductionOrderID, Status)"
                strsql = strsql + " VALUES ("
                strsql = strsql + " '" + ProdDetailId + "',"
                strsql = strsql + " '" + DocId + "',"
                strsql = strsql + " '" + ProdId + "',"
                strsql = strsql + " @StoreID,"
                strsql = strsql + " Null, "
                ' The department chosen on the header is stored in the PlantID column;
                ' OpenMiscIssue reads it back through that column.
                strsql = strsql + " @DeptID,"
                strsql = strsql + " NULL, NULL, 'Updated')"
                With oSqlCmd
                    .Connection = Con
                    .CommandType = CommandType.Text
                    .CommandText = strsql
                    .Transaction = ST
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@StoreID", SqlText(dsinsert.Tables("Document").Rows(0).Item("StoreID")))
                    .Parameters.AddWithValue("@DeptID", SqlText(dsinsert.Tables("Document").Rows(0).Item("DeptID")))
                    .ExecuteNonQuery()
                End With
            End If
            '------------------------------------------------------' Prod Details Saved-
            Dim strLandedRate As String
            ' Each ProdDetail row becomes one Stock row and one StockWip row, all tied to DocId.
            If dsinsert.Tables("ProdDetail").Rows.Count > 0 Then
                For i As Integer = 0 To dsinsert.Tables("ProdDetail").Rows.Count - 1
                    strLandedRate = 0
                    ' ARID is placed into the SQL text as it stands, without added quotes, so the
                    ' caller's value must already be a valid SQL literal. The same holds for
                    ' ProductID further down.
                    strsql = " Select LandedRate from Productar where ProductarID=" & dsinsert.Tables("ProdDetail").Rows(i).Item("ARID") & ""
                    With oSqlCmd
                        .Connection = Con
                        .CommandType = CommandType.Text
                        .CommandText = strsql
                        .Transaction = ST
                        .Parameters.Clear()
                        ' If no ProductAr row matches, ExecuteScalar returns Nothing and the
                        ' ToString call throws, rolling back the whole save. A NULL LandedRate
                        ' gives an empty string, which Val turns into 0 cost.
                        strLandedRate = .ExecuteScalar().ToString()
                    End With
                    StockId = DsMisc.GetNewID(Con, ST)
                    strsql = ""
                    strsql = strsql + " INSERT INTO Stock(StockID, DocumentID,  "
                    strsql = strsql + " ProductID, StandardID, ProductArID, Batch, StoreID,AccountID, "
                    strsql = strsql + " InQuantity, OutQuantity, Source, Cost, ReasonID, Status, IsPosted)"
                    strsql = strsql + " VALUES("
                    strsql = strsql & " '" & StockId & "',"
                    strsql = strsql & " '" & DocId & "'"
                    strsql = strsql & ",  " & dsinsert.Tables("ProdDetail").Rows(i).Item("ProductID") & ""
                    strsql = strsql & ",  Null"
                    strsql = strsql & ",  " & dsinsert.Tables("ProdDetail").Rows(i).Item("ARID") & ""
                    strsql = strsql & ", NULL"
                    strsql = strsql & ", @StoreID"
                    strsql = strsql & ", @LocationID, 0"
                    ' Val reads the leading number of Qty: "5" gives 5 and "5 kg" also gives 5.
                    ' The quantity goes to OutQuantity, with InQuantity fixed at 0 and Source 'I'.
                    strsql = strsql & ",  " & Val((dsinsert.Tables("ProdDetail").Rows(i).Item("Qty")))
                    strsql = strsql & ", 'I'"
                    ' Cost is quantity times landed rate. For example, Qty 5 at LandedRate 12.5
                    ' stores 62.5.
                    strsql = strsql & ",  " & Val((dsinsert.Tables("ProdDetail").Rows(i).Item("Qty"))) * Val(strLandedRate) & ""
                    strsql = strsql & ",  Null"
                    strsql = strsql & ", 'Updated', 1)"
                    With oSqlCmd
                        .Connection = Con
                        .CommandType = CommandType.Text
                        .CommandText = strsql
                        .Transaction = ST
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@StoreID", SqlText(dsinsert.Tables("Document").Rows(0).Item("StoreID")))
                        .Parameters.AddWithValue("@LocationID", SqlText(dsinsert.Tables("Document").Rows(0).Item("LocationID")))
                        .ExecuteNonQuery()
                    End With
                    ' StockWip mirrors the Stock line: the same quantity goes in as InQuantity
                    ' with OutQuantity 0 and Status 'New'. Qty 5 therefore shows as Out 5 in Stock
                    ' and In 5 in StockWip.
                    Dim stockwipId As String = DsMisc.GetNewID(Con, ST)
                    strsql = ""
                    strsql = strsql + " INSERT INTO [StockWip] ([StockWipID] ,[DocumentID] ,[PlantID], [ProductionOrderID] ,[BomStageID] , [ProductID], [ProductArID] , [Source] , [InQuantity] ,[OutQuantity], [Status] ) VALUES ( "
                    strsql = strsql + " '" & Trim(stockwipId) & "', '" & DocId & "',"
                    strsql = strsql + " @PlantID"
                    ' ProductionOrderID receives the ProductionDocumentID created above, and
                    ' BomStageID stays NULL.
                    strsql = strsql & ",'" + ProdDetailId + "',Null"
                    strsql = strsql & "," & dsinsert.Tables("ProdDetail").Rows(i).Item("ProductID")
                    strsql = strsql & "," & dsinsert.Tables("ProdDetail").Rows(i).Item("ARID")
                    strsql = strsql & ",'I'," & Val((dsinsert.Tables("ProdDetail").Rows(i).Item("Qty"))) & " ,0,'New')"
                    With oSqlCmd
                        .Connection = Con
                        .CommandType = CommandType.Text
                        .CommandText = strsql
                        .Transaction = ST
                        .Parameters.Clear()
                        ' A blank PlantId on the header row is stored as NULL; the Document table
                        ' must still have a PlantId column.
                        .Parameters.AddWithValue("@PlantID", IIf(Trim(dsinsert.Tables("Document").Rows(0).Item("PlantId")) = "", DBNull.Value, SqlText(dsinsert.Tables("Document").Rows(0).Item("PlantId"))))
                        .ExecuteNonQuery()
                    End With
                Next
            End If
            Dim dsSAMApproval As New dsSAMApproval
            ' A company parameter decides whether the document is also posted through
            ' dsSAMApproval before commit.
            strsql = "Select ParamValue from ComParameter where ParamName = 'faPostingFromErpINV'"
            With oSqlCmd
                .Connection = Con
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Transaction = ST
                .Parameters.Clear()
            End With
            ' Posting runs only when the scalar compares equal to True under VB's loose
            ' comparison. If the parameter row is missing, Nothing compares as False and posting
            ' is skipped.
            If oSqlCmd.ExecuteScalar = True Then
                If DocType = "MIS" Then
                    ' InsertfaDetails receives the command, which still carries ST, and the
                    ' connection. It gets the date as MM/dd/yyyy text, and the document type
                    ' follows the same MIS-or-IPD split as the numbering.
                    dsSAMApproval.InsertfaDetails(DocId, "MIS", dsinsert.Tables("Document").Rows(0).Item("LocationID"), CDate(dsinsert.Tables("Document").Rows(0).Item("DocDate")).ToString("MM/dd/yyyy"), dsinsert.Tables("Document").Rows(0).Item("User"), oSqlCmd, Con)
                Else
                    dsSAMApproval.InsertfaDetails(DocId, "IPD", dsinsert.Tables("Document").Rows(0).Item("LocationID"), CDate(dsinsert.Tables("Document").Rows(0).Item("DocDate")).ToString("MM/dd/yyyy"), dsinsert.Tables("Document").Rows(0).Item("User"), oSqlCmd, Con)
                End If
            End If
            ' Commit comes only after the header, all detail lines and the optional posting, so a
            ' failure at any step leaves nothing saved.
            ST.Commit()
            strmsg = "Document No.  " & Doc_No & " Inserted Successfully"
            oSqlDSAdapter = Nothing
            DsMisc = Nothing
            ST = Nothing
            oSqlCmd = Nothing
        Catch Ex As Exception
            strmsg = "ERROR : " & Ex.Message
            ' Rollback discards every insert made by this call, including the document number
            ' drawn from Get_Doc_ID inside the transaction.
            ST.Rollback()
            oSqlDSAdapter = Nothing
            DsMisc = Nothing
            ST = Nothing
            oSqlCmd = Nothing
            DEx = Ex
        End Try
        If Con.State = ConnectionState.Open Then
            Con.Close()
        End If
        Con = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            ' Failures reach callers as this wrapped exception; on success the message below is
            ' returned.
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing
        ' The message embeds the number, so Doc_No 42 returns "Document No.  42 Inserted
        ' Successfully" with two spaces after "No.".
        Return strmsg
    End Function

    ''' <summary>
    ''' Lists the plants of one location, ordered by name, into a Plant table.
    ''' </summary>
    Public Function FillPlant(ByVal LocationID As String) As DataSet
        Dim ds As New DataSet
        Dim strsql As String
        Dim Con As SqlConnection
        Dim oSqlDSAdapter As New SqlDataAdapter
        Dim oSqlCmd As New SqlCommand
        Dim DBA As New DataBaseAccessSystem
        Con = DBA.dbConnection
        Dim DEx As Exception = Nothing
        Try
            '----------------------------------------------------------------------------------------
            strsql = " Select cast(PlantId as varchar(50))as PlantId,Code,Name from Plant Where LocationID = @LocationID Order By Plant.Name"
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", SqlText(LocationID))
            End With
            If Not IsNothing(oSqlCmd.Connection) Then
                oSqlDSAdapter.SelectCommand = oSqlCmd
                oSqlDSAdapter.Fill(ds, "Plant")
            End If
            '-------------------------------------------------------------------------------'
            FillPlant = ds
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
        Catch Ex As Exception
            ds = Nothing
            oSqlDSAdapter = Nothing
            oSqlCmd = Nothing
            DEx = Ex
        End Try
        If Con.State = ConnectionState.Open Then
            Con.Close()
        End If
        Con = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing
    End Function

#Region "< Read Rights for User >"
    '''''' Reading Rights

    Public Function GetRightsLabels1(ByVal strMenuName As String, ByVal StrFormName As String, ByVal StrLocId As String, ByVal StrLobId As String, ByVal StrCompId As String, ByVal StrUserId As String) As DataSet

        ' Returns the user's rights and the form's labels, then registers the menu name in ComForm
        ' if it is not there yet.
        Dim DBA As New DataBaseAccessSystem
        Dim oSqlCmd As New SqlCommand
        Dim oSqlDsAdapter As New SqlDataAdapter
        Dim ds As New DataSet
        Dim Con As SqlConnection = DBA.dbConnection
        Dim DEx As Exception = Nothing
        Dim dsNew As DataSet

        Try

            Dim strsql As String

            ' Rights come from every group the user belongs to at the location and company. With
            ' Y/N flags, MAX yields 'Y' when any group grants it, since 'Y' sorts after 'N'. If no
            ' group row matches, the aggregate still returns one row, and ISNULL makes every flag
            ' 'N'.
            strsql = "  Select isnull(max(CanAdd),'N') as CanAdd, isnull(max(CanEdit),'N') as CanEdit, "
            strsql = strsql + "  isnull(max(CanDelete),'N') as CanDelete, isnull(max(CanFind),'N') as CanFind, "
            strsql = strsql + "  isnull(max(CanPrint),'N') as CanPrint, isnull(max(CanSubmit),'N') as CanSubmit, "
            strsql = strsql + "  isnull(max(CanApprove),'N') as CanApprove, isnull(max(CanVoucher),'N') as CanVoucher, "
            strsql = strsql + "  isnull(max(CanReverse),'N') as CanReverse, isnull(max(CanEmail),'N') as CanEmail, "
            strsql = strsql + "  isnull(max(CanReject),'N') as CanReject"
            strsql = strsql + "  from comUserMstr U  inner join ComUserGroupLocation UGL"
            strsql = strsql + "  on ugl.USERID=U.USERID inner join ComRights G"
            strsql = strsql + "  on G.GroupID=UGL.GroupID  inner join ComForm F"
            strsql = strsql + "   on F.FormID=G.FormID "
            strsql = strsql + "  where UGL.LOCATIONID=@LocationID "
            strsql = strsql + "  and ugl.USERID=@UserID and ugl.COMPANYID=@CompanyID "
            ' The menu name, not the form name, is matched against ComForm.FormName.
            strsql = strsql + "  and F.FormName=@MenuName"

            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", SqlText(StrLocId))
                .Parameters.AddWithValue("@UserID", SqlText(StrUserId))
                .Parameters.AddWithValue("@CompanyID", SqlText(StrCompId))
                .Parameters.AddWithValue("@MenuName", SqlText(strMenuName))
            End With

            ' Unlike the Fill* methods, the fill here runs without checking the connection first.
            oSqlDsAdapter.SelectCommand = oSqlCmd
            oSqlDsAdapter.Fill(ds, "Rights")

            ' Labels match the form name regardless of letter case.
            strsql = "SELECT * FROM IBISLabels WHERE UPPER(FormName) = UPPER(@FormName) "

            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@FormName", SqlText(StrFormName))
            End With
            oSqlDsAdapter.SelectCommand = oSqlCmd
            oSqlDsAdapter.Fill(ds, "IBISLabels")

            ' dsNew takes a reference to the same DataSet, so setting ds to Nothing during cleanup
            ' does not empty the returned result.
            dsNew = ds
            '----- Till the selection of forms in the group rights master is corrected,
            ' this code inserts the form into the forms table so that
            ' the required forms in the group rights master are available for selection

            strsql = "if not exists("
            strsql += " select * from ComForm where "
            strsql = strsql + " FormName =  @MenuName)"
            strsql += " insert into ComForm "
            strsql += " (FORMID, FormName, FormDisplayName,issystem) values"
            strsql += " ( newid(), "
            strsql += " @MenuName, @FormName,0 )"

            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = Con
                .Parameters.Clear()
                .Parameters.AddWithValue("@MenuName", SqlText(strMenuName))
                .Parameters.AddWithValue("@FormName", SqlText(StrFormName))
            End With
            ' This runs after both reads, so registering a new form does not change the rights or
            ' labels returned by this call.
            oSqlCmd.ExecuteNonQuery()

        Catch Ex As Exception
            DEx = Ex
        End Try
        If Con.State = ConnectionState.Open Then
            Con.Close()
        End If
        Con = Nothing
        ' Only local references are cleared here; the DataSet itself survives through dsNew.
        ds = Nothing
        oSqlDsAdapter = Nothing
        oSqlCmd = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing
        ' If an exception occurred, the throw above runs first, so this return is reached only
        ' after all three statements succeeded.
        Return dsNew

    End Function

    ' ''Inserting Blank Rights
    Public Sub InsertReadRights(ByVal strLOC_ID As String, _
                                ByVal strUSER_ID As String, _
                                ByVal strLOB_ID As String, _
                                ByVal strCOM_ID As String, _
                                ByVal strFORM_TYPE As String, _
                                ByVal strFormName As String)
        ' Adds a placeholder IbisRights row with every flag set to 'N' for a user and form, unless
        ' a row already exists for that location, user, form, LOB and company.
        Dim mSqlConnection As SqlConnection
        Dim DEx As Exception = Nothing
        Dim DBA As New DataBaseAccessSystem
        Dim oSqlCmd As New SqlCommand
        mSqlConnection = DBA.dbConnection
        Try
            Dim strsql As String
            ''' Inserting Blank rights Before For Searching Records in the Tables
            strsql = "if not exists("
            ' FORM_TYPE is not part of the existence check, so an existing row with a different
            ' form type still blocks the insert. Repeated calls therefore add at most one row per
            ' key.
            strsql += " select top 1 * from IbisRights where "
            strsql = strsql + " LOC_ID =  @LocID and  "
            strsql = strsql + " USER_ID = @UserID and FormName = @FormName and "
            strsql = strsql + " LOB_ID = @LobID and COM_ID = @ComID)"
            strsql += " insert into IbisRights "
            strsql += " (LOC_ID, USER_ID, FORM_TYPE, FormName, Description, "
            strsql += " CanAdd, CanEdit, CanDelete, CanUpdate, "
            strsql += " CanFind, CanRefresh, CanPrint, LOB_ID, COM_ID) "
            strsql += " values "
            ' The placeholder gets a fixed description, and CanAdd through CanPrint are all 'N'.
            strsql += " (@LocID, @UserID, @FormType, @FormName, 'Inserted Blank rights to supress message box', "
            strsql += " 'N', 'N', 'N', 'N', "
            strsql = strsql + " 'N', 'N', 'N', @LobID, @ComID)"
            With oSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = mSqlConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocID", SqlText(strLOC_ID))
                .Parameters.AddWithValue("@UserID", SqlText(strUSER_ID))
                .Parameters.AddWithValue("@FormName", SqlText(strFormName))
                .Parameters.AddWithValue("@LobID", SqlText(strLOB_ID))
                .Parameters.AddWithValue("@ComID", SqlText(strCOM_ID))
                .Parameters.AddWithValue("@FormType", SqlText(strFORM_TYPE))
            End With
            ' The existence check and the insert run as one batch in one command, without an
            ' explicit transaction.
            oSqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            DEx = ex
        End Try
        ' The connection is closed on both the success and failure paths before any error is
        ' rethrown.
        If mSqlConnection.State = ConnectionState.Open Then
            mSqlConnection.Close()
        End If
        mSqlConnection = Nothing
        oSqlCmd = Nothing
        DBA = Nothing
        If Not DEx Is Nothing Then
            ' Callers see the same wrapped ApplicationException format as elsewhere in this class:
            ' the original message, then the class name and the failing method's name.
            Throw New System.ApplicationException(DEx.Message & vbCrLf & TypeName(Me) & ":" & DEx.TargetSite.Name)
        End If
        DEx = Nothing

    End Sub

#End Region
End Class
