Imports System.Data.SqlClient

''' <summary>
''' Reads and writes production orders and sends notification e-mails about them. An order is a
''' ProductionOrder header tied to a Document row, with pack lines in ProductionOrderProduct and
''' stages in ProductionOrderStage. The lookup methods fill DataSets of plants, products, BOMs,
''' packs and saved orders for a caller's form. InsertData and UpdateData take a DataSet with
''' "Document", "Product" and "Pack" tables, write it in one transaction, and call Email once the
''' commit is done. RecallBmr marks an order recalled; for an issued order it also posts a new
''' document and copies its stock rows. Every method that touches the database, other than Email,
''' gets a connection from a new DataBaseAccessSystem, closes it before returning, and rethrows any
''' failure as an ApplicationException.
''' </summary>
Public Class dsBMRPropose
    Private Const SP = "{69DA1F53-7516-11D6-9EFF-0000E873C734}"
    Private Const INT = "{67DA1F53-7516-11D6-9EFF-0000E873C734}"
    ''' <summary>
    ''' Product-type code for semi-finished products. FillCombo lists only products of this type,
    ''' and InsertData writes pack lines only when the first Product row's ProductDeffType equals
    ''' it.
    ''' </summary>
    Private Const ProductTypeDefination As String = "SP"
    Private Const ProductType As String = "69DA1F53-7516-11D6-9EFF-0000E873C734"

    ''' <summary>
    ''' Returns a DataSet with two tables for a form's drop-downs. "Plant" holds the plants of the
    ''' given location, sorted by name. "Product" holds every semi-finished product with its batch
    ''' size, unit and shelf life. Because the product query joins ProductPlant, a product appears
    ''' once per plant it is linked to, and each row carries that PlantID so the caller can narrow
    ''' the list to the chosen plant.
    ''' </summary>
    Public Function FillCombo(ByVal StrLocID As String) As DataSet
        Dim Ds As New DataSet, Ex As Exception = Nothing, Ds1 As DataSet, Cn As SqlConnection
        Dim DbAccSys As New DataBaseAccessSystem, Da As New SqlClient.SqlDataAdapter, Cmd As New SqlClient.SqlCommand
        ' Connection state is checked only at the end; the adapter's Fill opens a closed
        ' connection by itself, so these queries work either way.
        Cn = DbAccSys.dbConnection
        Try
            ' IDs are cast to Varchar(50) so the DataSet columns hold text, the same form in which
            ' the other methods take IDs as String arguments.
            Dim Str As String = "Select Cast(PlantID as Varchar(50)) as PlantID,Code as PlantCode,Name as PlantName"
            Str += " From Plant Where LocationID=@LocationID Order By Name"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
                ' A Nothing location is sent as an empty string rather than as a missing value.
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With
            ' Fill creates the "Plant" table from the result columns, so the aliases PlantID,
            ' PlantCode and PlantName become the column names the caller binds to.
            If Not IsNothing(Cmd.Connection) Then
                With Da
                    .SelectCommand = Cmd
                    .Fill(Ds, "Plant")
                End With
            End If

            ' Semi Finished Products
            Str = "Select Cast(Product.ProductID as Varchar(50)) as ProductID,Product.Code as ProductCode,Product.Name as ProductName,ProductType.ProductTypeDefination,"
            Str += " Cast(Product.ProductTypeID as Varchar(50)) as ProductTypeID,ProductPlant.BatchSize,Cast(ProductPlant.PlantID as Varchar(50)) PlantID,Code.Code AS Unit,ShelfLifeInMonths"
            Str += " From Product INNER JOIN ProductPlant ON Product.ProductID = ProductPlant.SemiProductID "
            Str += " INNER JOIN Code ON Product.UnitID = Code.CodeID"
            Str += " INNER JOIN ProductType ON Product.ProductTypeID = ProductType.ProductTypeID "
            ' The type filter is built from the constant, not from a parameter. The command object
            ' is reused, so @LocationID from the first query stays attached, but this query does
            ' not refer to it.
            Str += " WHERE (ProductType.ProductTypeDefination = '" & ProductTypeDefination & "')ORDER BY Product.Name"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
            End With
            ' Return DS
            If Not IsNothing(Cmd.Connection) Then
                With Da
                    .SelectCommand = Cmd
                    .Fill(Ds, "Product")
                End With
            End If
            ' Ds1 keeps the reference to the filled DataSet before Ds is set to Nothing, so the
            ' caller still receives both tables.
            Ds1 = Ds
            Ds = Nothing : Da = Nothing : Cmd = Nothing
        Catch ExpErr As Exception
            Ds = Nothing : Da = Nothing : Cmd = Nothing
            Ex = ExpErr
        End Try
        ' The connection is closed after the Try block, so it is released whether the queries
        ' succeeded or failed.
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing

        ' A captured failure is rethrown as a new ApplicationException. Its text is the original
        ' message, a line break, the class name and the name of the method where the error was
        ' raised (TargetSite). The original exception is not attached as an inner exception.
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
            Return Ds1
        End If
    End Function
    ''' <summary>
    ''' Reports whether any production order already uses the given contractor batch number. The
    ''' result is True when at least one row matches and False when none do; a database error is
    ''' rethrown rather than returned as False. Whole rows are fetched, but only their count is
    ''' read.
    ''' </summary>
    Public Function isBatchExisting(ByVal StrBatchNo As String) As Boolean
        Dim Ds As New DataSet, Ex As Exception = Nothing
        Dim DbAccSys As New DataBaseAccessSystem, Cn As SqlConnection = DbAccSys.dbConnection
        Dim Da As New SqlClient.SqlDataAdapter, Cmd As New SqlClient.SqlCommand
        Try
            Dim Str As String = "Select * "
            Str += " From ProductionOrder Where ContractorBatchNo=@BatchNo"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
                .Parameters.AddWithValue("@BatchNo", If(StrBatchNo, ""))
            End With
            If Not IsNothing(Cmd.Connection) Then
                With Da
                    .SelectCommand = Cmd
                    .Fill(Ds, "Batch")
                End With
            End If
            ' After a successful Fill the "Batch" table exists even with zero rows, so this count
            ' check also covers the no-match case.
            If Ds.Tables("Batch").Rows.Count > 0 Then
                isBatchExisting = True
            Else
                isBatchExisting = False
            End If
            Ds = Nothing : Da = Nothing : Cmd = Nothing
        Catch ExpErr As Exception
            Ds = Nothing : Da = Nothing : Cmd = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing

        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
        End If
    End Function


    ''' <summary>
    ''' Returns the Status text of one pack line, identified by its production order, pack product
    ''' and BOM together. ExecuteScalar reads the first column of the first row. Convert.ToString
    ''' turns a missing row (Nothing) or a NULL status into an empty string, so "" means either no
    ''' such line or no status.
    ''' </summary>
    Public Function Status(ByVal PackID As String, ByVal BomID As String, ByVal ProductionorderID As String) As String
        Dim Ex As Exception = Nothing
        Dim DbAccSys As New DataBaseAccessSystem, Cn As SqlConnection = DbAccSys.dbConnection
        Dim Da As New SqlClient.SqlDataAdapter, Cmd As New SqlClient.SqlCommand
        Dim StrStatus As String
        Try
            Dim Str As String
            Str = "Select Status from Productionorderproduct where Productionorderid=@ProductionOrderID"
            Str += " and ProductId=@PackID and BOMID=@BomID"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
                .Parameters.AddWithValue("@ProductionOrderID", If(ProductionorderID, ""))
                .Parameters.AddWithValue("@PackID", If(PackID, ""))
                .Parameters.AddWithValue("@BomID", If(BomID, ""))
                ' ExecuteScalar, unlike the adapter's Fill, needs the connection already open, so
                ' this method relies on dbConnection returning an open connection.
                StrStatus = Convert.ToString(.ExecuteScalar())
            End With
            ' The result is set only on success; on failure the exception is rethrown below, so
            ' the caller never receives a partial value.
            Status = StrStatus
        Catch ExpErr As Exception
            StrStatus = Nothing : Da = Nothing : Cmd = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the BOMs and packs a caller needs after picking a plant and a semi-finished product.
    ''' "BOMProd" lists every approved BOM of the plant, not only those of the chosen product, and
    ''' carries ProductID on each row for filtering. "Pack" lists the pack products made from the
    ''' chosen semi-finished product with their pack sizes, sorted by product name.
    ''' </summary>
    Public Function FillBomNPack(ByVal StrProdID As String, ByVal StrPlantID As String) As DataSet
        Dim Ds As New DataSet, Ex As Exception = Nothing, Ds1 As DataSet, Cn As SqlConnection
        Dim DbAccSys As New DataBaseAccessSystem, Da As New SqlClient.SqlDataAdapter, Cmd As New SqlClient.SqlCommand
        Cn = DbAccSys.dbConnection
        Try
            Dim Str As String = "Select Cast(Bom.BomID as Varchar(50)) as BOMID,BOM.Name as BOMName,BOM.Code as BOMCode,Cast(ProductID as Varchar(50)) as ProductID"
            ' Only BOMs whose Status is exactly 'Approve' are offered.
            Str += " From BOM Where PlantID=@PlantID And Status='Approve' Order By Name"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
                .Parameters.AddWithValue("@PlantID", If(StrPlantID, ""))
            End With
            If Not IsNothing(Cmd.Connection) Then
                With Da
                    .SelectCommand = Cmd
                    .Fill(Ds, "BOMProd")
                End With
            End If

            Str = "Select Cast(ProductPack.ProductPackID as Varchar(50)) as ProductPackID,Cast(ProductPack.SemiProductID as Varchar(50)) as SemiProductID,"
            Str += "Cast(ProductPack.ProductID as Varchar(50)) as ProductID,Product.Code as ProductCode,Product.Name as ProductName,"
            Str += "ProductPack.Packsize FROM ProductPack INNER JOIN Product ON ProductPack.ProductID = Product.ProductID"
            ' @PlantID from the first query stays in the parameter collection. Adding @ProdID
            ' beside it is allowed because the names differ, and the pack query simply does not
            ' refer to @PlantID.
            Str += " WHERE (ProductPack.SemiProductID = @ProdID) ORDER BY Product.Name"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
                .Parameters.AddWithValue("@ProdID", If(StrProdID, ""))
            End With
            ' Return DS
            If Not IsNothing(Cmd.Connection) Then
                With Da
                    .SelectCommand = Cmd
                    .Fill(Ds, "Pack")
                End With
            End If
            Ds1 = Ds
            Ds = Nothing : Da = Nothing : Cmd = Nothing
        Catch ExpErr As Exception
            Ds = Nothing : Da = Nothing : Cmd = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
            Return Ds1
        End If
    End Function

    ''' <summary>
    ''' Loads the saved orders of one company and location for browsing. "Document" gets one header
    ''' row per order, with plant, semi-finished product, BOM, batch data, statuses and unit.
    ''' "Product" gets the pack lines with plan quantity, pack size, BOM and line status. Tag picks
    ''' the document type: any non-blank Tag reads 'BPI' documents, while a blank or Nothing Tag
    ''' reads 'BMR'.
    ''' </summary>
    Public Function OpenData(ByVal StrComID As String, ByVal StrLocID As String, ByVal StrFilter As String, ByVal Tag As String) As DataSet
        Dim Ds As New DataSet, Ex As Exception = Nothing, Ds1 As DataSet, Cn As SqlConnection
        Dim DbAccSys As New DataBaseAccessSystem, Da As New SqlClient.SqlDataAdapter, Cmd As New SqlClient.SqlCommand
        Cn = DbAccSys.dbConnection
        Try
            Dim Str As String
            '*****Fill Header
            Str = "Select ProductionOrder.ShelfLifeInMonths, ProductionOrder.RefNo,ProductionOrder.RefDate, Cast(ProductionOrder.ProductionOrderID as Varchar(50)) as ProductionOrderID,"
            Str += "Cast(Document.DocumentID as Varchar(50)) as DocumentID,Cast(ProductionOrder.PlantID as Varchar(50)) as PlantID,"
            Str += "Plant.Code AS PlantCode,Plant.Name AS PlantName,Cast(ProductionOrder.SemiProductID as Varchar(50)) as SemiProductID,Product.Code AS ProductCode,"
            Str += "Product.Name AS ProductName,Document.DocumentNumber,Document.DocumentDate,Cast(ProductionOrder.BomID as Varchar(50)) as BOMID,Bom.Name AS BomName,"
            Str += "ProductionOrder.BatchNo,ProductionOrder.ContractorBatchNo, ProductionOrder.CapicityRate, ProductionOrder.batchqty as TotalQty,ProductionOrder.StatusIssue,"
            Str += "ProductionOrder.StatusProduction, ProductionOrder.StartDate,ProductionOrder.EndDate, ProductionOrder.ActualYeild, ProductPlant.BatchSize, Code.Code as UoM,ProductionOrder.IsContractor "
            Str += " FROM ProductionOrder INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID INNER JOIN"
            Str += " Plant ON ProductionOrder.PlantID = Plant.PlantID INNER JOIN Product ON ProductionOrder.SemiProductID = Product.ProductID INNER JOIN"
            ' These inner joins mean an order appears only if its plant, product, BOM, unit code
            ' and a ProductPlant row for that plant and product all exist.
            Str += " Bom ON ProductionOrder.BomID = Bom.BomID INNER JOIN ProductPlant ON ProductionOrder.SemiProductID = ProductPlant.SemiProductID "
            Str += " AND ProductionOrder.PlantID = ProductPlant.PlantID INNER JOIN Code ON Product.UnitID = Code.CodeID"
            Str += " WHERE (Document.CompanyID = @CompanyID And Document.LocationID = @LocationID)"
            ' Trim returns an empty string for Nothing, so a missing Tag falls through to the
            ' 'BMR' branch.
            If Trim(Tag) <> "" Then
                Str &= " AND Document.DocumentType='BPI' "
            Else
                Str &= " AND Document.DocumentType='BMR' "
            End If
            ' StrFilter is appended verbatim after AND, so it must be a complete SQL condition
            ' over the tables of this join, for example Document.DocumentNumber = 15. A blank or
            ' Nothing filter adds no condition.
            If Trim(StrFilter) <> "" Then
                Str += " AND " & StrFilter
            End If
            ' Documents come newest date first and, within one date, highest number first.
            Str += " Order By Document.DocumentDate Desc,Document.DocumentNumber Desc"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
                .Parameters.AddWithValue("@CompanyID", If(StrComID, ""))
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With
            If Not IsNothing(Cmd.Connection) Then
                With Da
                    .SelectCommand = Cmd
                    .Fill(Ds, "Document")
                End With
            End If

            '*****Fill Products
            Str = "Select Cast(ProductionOrderProduct.ProductionOrderProductID as Varchar(50)) as ProductionOrderProductID,"
            Str += "Cast(ProductionOrderProduct.ProductionOrderID as Varchar(50)) as ProductionOrderID,"
            Str += "Cast(ProductionOrderProduct.ProductID as Varchar(50)) as ProductID,Product.Code,Product.Name,"
            Str += "ProductionOrderProduct.PlanQuantity, ProductPack.Packsize, Bom.Name AS BomName,Cast(ProductionOrderProduct.BomId as Varchar(50)) as BOMID, Productionorderproduct.Status as Status"
            Str += " FROM ProductionOrder INNER JOIN ProductionOrderProduct ON ProductionOrder.ProductionOrderID = ProductionOrderProduct.ProductionOrderID INNER JOIN"
            Str += " Document ON ProductionOrder.DocumentID = Document.DocumentID INNER JOIN Product ON ProductionOrderProduct.ProductID = Product.ProductID INNER JOIN"
            ' A line appears only when a ProductPack row links its product to the order's
            ' semi-finished product; Packsize is taken from that row.
            Str += " ProductPack ON ProductionOrderProduct.ProductID = ProductPack.ProductID AND ProductionOrder.SemiProductID = ProductPack.SemiProductID INNER JOIN"
            ' The line query is narrowed by company and document type only, not by location or
            ' StrFilter. It can therefore return lines of orders that are not in the "Document"
            ' table; the caller pairs the two tables through ProductionOrderID.
            Str += " Bom ON ProductionOrderProduct.BomId = Bom.BomID WHERE (Document.CompanyID = @CompanyID) "
            If Trim(Tag) <> "" Then
                Str &= " AND Document.DocumentType='BPI' "
            Else
                Str &= " AND Document.DocumentType='BMR' "
            End If
            ' @CompanyID and @LocationID from the header query are still on the command, so
            ' @CompanyID here resolves to the same company.
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
            End With
            If Not IsNothing(Cmd.Connection) Then
                With Da
                    .SelectCommand = Cmd
                    .Fill(Ds, "Product")
                End With
            End If
            ' Return DS
            Ds1 = Ds
            Ds = Nothing : Da = Nothing : Cmd = Nothing
        Catch ExpErr As Exception
            Ds = Nothing : Da = Nothing : Cmd = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
            Return Ds1
        End If
    End Function

    ''' <summary>
    ''' Saves a new order from the caller's DataSet in one ReadCommitted transaction. It writes a
    ''' Document row numbered by Get_Doc_ID, a ProductionOrder row, one ProductionOrderProduct row
    ''' per filled Pack row, and one ProductionOrderStage row per stage row read from the chosen
    ''' BOM. Only row 0 of the "Document" and "Product" tables is read. After the commit it may send
    ''' a mail, then returns a message such as "Document No.  57 Inserted Successfully".
    ''' </summary>
    Public Function InsertData(ByVal DsDetails As DataSet, ByVal StrEmailID As String, ByRef Errmsg As String) As String
        Dim Ds As New DataSet, Ex As Exception = Nothing, StrMessage As String, Cn As SqlConnection
        Dim DbAccSys As New DataBaseAccessSystem, DbMisc As New dsMiscelleanous, Count As Integer
        Dim Da As New SqlClient.SqlDataAdapter, Cmd As New SqlClient.SqlCommand, Dr As SqlClient.SqlDataReader = Nothing
        Cn = DbAccSys.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must return one already open.
        ' Every later command on this connection must also carry Tran, which is why each With
        ' block sets .Transaction.
        Dim Tran As SqlTransaction = Cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim strSQL As String, strBOMQ As String, stroldID As String, stroutputID As String, Docno As Double
        Dim DrHead As DataRow
        Dim strStageID As String
        Dim TranTyp As String, StrStageP As String
        Dim SampleInvoiceEmailStr As String

        Try
            ' With an empty Document table no document is inserted and strStageID stays Nothing.
            ' The stage section later still reads Document row 0 and fails there, which rolls
            ' everything back.
            If DsDetails.Tables("Document").Rows.Count > 0 Then
                ' Get_Doc_ID receives the connection and transaction, plus company, location,
                ' document type, year and date from Document row 0. Its Double result is rounded
                ' to a whole number by CInt; 57.6, for example, becomes 58.
                Docno = DbMisc.Get_Doc_ID(Cn, Tran, DsDetails.Tables("Document").Rows(0).Item("CompanyID"), DsDetails.Tables("Document").Rows(0).Item("LocationID"), DsDetails.Tables("Document").Rows(0).Item("DocumentType"), DsDetails.Tables("Document").Rows(0).Item("YearID"), DsDetails.Tables("Document").Rows(0).Item("DocumentDate"), "", "", "")
                Docno = CInt(Docno)
                ' strStageID holds the new Document row's ID. Later it links the ProductionOrder
                ' row to that document and is passed to UpdateDocumentTracking and Email.
                strStageID = DbMisc.GetNewID(Cn, Tran)
                DrHead = DsDetails.Tables("Document").Rows(0)
                strSQL = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
                strSQL &= " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
                strSQL &= " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
                strSQL &= " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
                strSQL &= " '" & strStageID & "', @CompanyID,"
                strSQL &= " @LocationID,@LOBID ,"
                strSQL &= " @YearID, @DocumentType,"
                strSQL &= " NULL, "
                ' The date and number are written into the SQL text itself. The date becomes
                ' MM/dd/yyyy text, which the server must read month first. The number goes
                ' unquoted into DocumentNumber and quoted into UserDocumentNumber, so both hold
                ' the same value.
                strSQL &= " '" & CDate(DrHead.Item("DocumentDate")).ToString("MM/dd/yyyy") & "',"
                strSQL &= " " & Docno & ","
                strSQL &= " '" & Docno & "', "
                strSQL &= " NULL, "
                strSQL &= " NULL, "
                strSQL &= " @CurrencyID, "
                strSQL &= " @ExchangeRate"
                strSQL &= " ,NULL,NULL,NULL,@Preparedby,NULL "
                strSQL &= " ) "
                ' These parameters stay on Cmd until Parameters.Clear before
                ' UpdateDocumentTracking, so any name added later in this method must differ from
                ' them. TextOf sends missing values as empty strings, while TextOrNull sends them
                ' as NULL.
                Cmd.Parameters.AddWithValue("@CompanyID", TextOf(DrHead.Item("CompanyID")))
                Cmd.Parameters.AddWithValue("@LocationID", TextOf(DrHead.Item("LocationID")))
                Cmd.Parameters.AddWithValue("@LOBID", TextOf(DrHead.Item("LOBID")))
                Cmd.Parameters.AddWithValue("@YearID", TextOf(DrHead.Item("YearID")))
                Cmd.Parameters.AddWithValue("@DocumentType", TextOf(DrHead.Item("DocumentType")))
                Cmd.Parameters.AddWithValue("@CurrencyID", TextOf(DrHead.Item("CurrencyID")))
                Cmd.Parameters.AddWithValue("@ExchangeRate", TextOrNull(DrHead.Item("ExchangeRate")))
                Cmd.Parameters.AddWithValue("@Preparedby", TextOf(DrHead.Item("UserID")))
                DrHead = Nothing

                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
            End If

            ' With no Product row, stroldID stays Nothing and @BomID is never bound. The stage
            ' query below then fails, and the transaction is rolled back.
            If DsDetails.Tables("Product").Rows.Count > 0 Then
                ' stroldID is the new ProductionOrderID; the pack lines and stage rows inserted
                ' below all point back to it.
                stroldID = DbMisc.GetNewID(Cn, Tran)
                DrHead = DsDetails.Tables("Product").Rows(0)
                strSQL = " INSERT INTO [ProductionOrder] ([ProductionOrderID], [DocumentID], [PlantID], "
                strSQL &= " [SemiProductID], [BomID], [BatchNo], [ContractorBatchNo], [CapicityRate], "
                strSQL &= " [StatusIssue], [StatusProduction], [StartDate], [EndDate], [ActualYeild], ShelfLifeInMonths, RefNo,RefDate, BatchQty,IsContractor) VALUES("
                strSQL &= " '" & Trim(stroldID) & "', '" & Trim(strStageID) & "',"
                strSQL &= " @PlantID"
                strSQL &= ", @SemiProductID"
                strSQL &= ", @BomID"
                ' BatchNo and ContractorBatchNo both take the same @ContractorBatchNo value. The
                ' order starts with issue and production status 'New' and with no start date, end
                ' date or yield.
                strSQL &= ", @ContractorBatchNo"
                strSQL &= ", @ContractorBatchNo"
                strSQL &= ", @CapicityRate"
                ' RefDate is written into the text as MM/dd/yyyy. A DBNull RefDate makes CDate
                ' throw, which rolls back the whole insert.
                strSQL &= ", 'New', 'New', Null, Null, Null,@ShelfLifeInMonths,@RefNo,'" & CDate(DrHead("RefDate")).ToString("MM/dd/yyyy") & "' "
                strSQL &= ", @BatchQty"
                strSQL &= ", @IsContractor"
                strSQL &= ")"
                Cmd.Parameters.AddWithValue("@PlantID", TextOrNull(DrHead("PlantID")))
                Cmd.Parameters.AddWithValue("@SemiProductID", TextOrNull(DrHead("ProductID")))
                Cmd.Parameters.AddWithValue("@BomID", TextOrNull(DrHead("BOMID")))
                Cmd.Parameters.AddWithValue("@ContractorBatchNo", TextOrNull(DrHead("ContractorBatchNo")))
                ' CapicityRate stores the number of batches and BatchQty stores the total
                ' quantity; blank values become NULL through TextOrNull.
                Cmd.Parameters.AddWithValue("@CapicityRate", TextOrNull(DrHead("NoOfBatches")))
                Cmd.Parameters.AddWithValue("@ShelfLifeInMonths", TextOf(DrHead("ShelfLifeInMonths")))
                Cmd.Parameters.AddWithValue("@RefNo", TextOf(DrHead("RefNo")))
                Cmd.Parameters.AddWithValue("@BatchQty", TextOrNull(DrHead("TotalQty")))
                Cmd.Parameters.AddWithValue("@IsContractor", TextOrNull(DrHead("IsContractorBatchNo")))
                DrHead = Nothing

                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
            End If
            ' Inserting Selected Products
            If DsDetails.Tables("Pack").Rows.Count > 0 Then
                ' Pack lines are written only for semi-finished products. For any other
                ' ProductDeffType the order is saved with no lines.
                If DsDetails.Tables("Product").Rows(0).Item("ProductDeffType") = ProductTypeDefination Then
                    For Count = 0 To DsDetails.Tables("Pack").Rows.Count - 1
                        ' Rows whose NoOfPacks is an empty string are skipped. A filled value is
                        ' converted with Val, so "12" gives 12, "12.5" gives 12.5, and text
                        ' starting with letters gives 0.
                        If DsDetails.Tables("Pack").Rows(Count).Item("NoOfPacks") <> "" Then
                            stroutputID = DbMisc.GetNewID(Cn, Tran)
                            strSQL = " INSERT INTO [ProductionOrderProduct] ([ProductionOrderProductID], [ProductionOrderID], [ProductID], [BomId], [PlanQuantity], [Status]) Values("
                            ' PackID and BomID go into the statement exactly as the caller
                            ' supplies them, with no quotes added, so each must already be valid
                            ' SQL text for its column. Only the two generated IDs and the status
                            ' are quoted here.
                            strSQL &= " '" & Trim(stroutputID) & "', '" & Trim(stroldID) & "', " & _
                                Trim(DsDetails.Tables("Pack").Rows(Count).Item("PackID")) & "," & _
                                Trim(DsDetails.Tables("Pack").Rows(Count).Item("BomID")) & ", " & _
                                Val(Trim(DsDetails.Tables("Pack").Rows(Count).Item("NoOfPacks"))) & ", 'New') "
                            With Cmd
                                .Connection = Cn
                                .CommandType = CommandType.Text
                                .CommandText = strSQL
                                .Transaction = Tran
                                .ExecuteNonQuery()
                            End With
                        End If
                    Next
                End If
            End If

            ' Stages 

            If IsDBNull(DsDetails.Tables("Document").Rows(0).Item("Tag")) Then
                ' A DBNull Tag in the Document row selects the plain stage list, one row per
                ' BomStage of the BOM. Any other Tag value joins BOMStageProduct and returns one
                ' row per output product of each stage, ordered by stage order, stage ID and
                ' explosion order, with that product's ID and per-batch quantity.
                strBOMQ = "SELECT Cast(BomStageID as Varchar(50)) as BomStageID,Cast(BomID as Varchar(50)) as BomID,"
                strBOMQ &= "Cast(StageID as Varchar(50)) as StageID, StageOrder,Cast(ProductID as Varchar(50)) as ProductID,"
                strBOMQ &= "StageInQty, StageOutQty, StageYeild, CycleTime, Remark FROM BomStage WHERE (BomID = @BomID)"
            Else
                strBOMQ = "SELECT Cast(BOMStage.BomStageID as Varchar(50)) as BomStageID,Cast(BOMStage.BomID as Varchar(50)) as BOMID, "
                strBOMQ &= "Cast(BOMStage.StageID as Varchar(50)) as StageID, BOMStage.StageOrder,Cast(BOMStage.ProductID as Varchar(50)) as ProductID,"
                strBOMQ &= "BOMStage.StageInQty, BOMStage.StageOutQty, BOMStage.StageYeild, BOMStage.CycleTime, "
                strBOMQ &= "BOMStage.Remark, BOMStageProduct.QUANTITY, Cast(BOMStageProduct.ProductID as Varchar(50)) As ItemID "
                strBOMQ &= "FROM BOMStage INNER JOIN BOMStageProduct ON BomStage.BomStageID = BomStageProduct.BomStageID "
                strBOMQ &= "WHERE (BOMStage.BomID = @BomID) And BOMStageProduct.MovementType = 'Output' "
                strBOMQ &= "Order By BOMStage.StageOrder, BOMStage.BOMStageID, BOMStageProduct.ExplosionOrder"
            End If
            ' The stage query reuses Cmd with its accumulated parameters, so @BomID resolves to
            ' the BOMID bound for the ProductionOrder insert. Cmd.Transaction is still Tran, which
            ' SqlClient requires for any command on this connection while the transaction is open.
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = strBOMQ
                .Connection = Cn
            End With
            If Not IsNothing(Cmd.Connection) Then
                With Da
                    .SelectCommand = Cmd
                    ' Fill runs inside the transaction and adds the table "Bom" to the local Ds,
                    ' not to the caller's DsDetails.
                    .Fill(Ds, "Bom")
                End With
            End If

            ' If the BOM has no stages, no stage rows are written. The tracking update and the
            ' mail-setting lookup below are skipped too, so no mail is sent, yet the Document,
            ' ProductionOrder and line rows are still committed.
            If Ds.Tables("Bom").Rows.Count > 0 Then
                For Count = 0 To Ds.Tables("Bom").Rows.Count - 1
                    StrStageP = DbMisc.GetNewID(Cn, Tran)
                    strSQL = " INSERT INTO [ProductionOrderStage] ([ProductionOrderStageID], [ProductionOrderID], [BOMStageID], "
                    strSQL &= " [ProductID], [ProductonQuantity], [EquivalentQuantity], [StartDate], [EndDate], [Status]) Values ("
                    strSQL &= " '" & Trim(StrStageP) & "', '" & Trim(stroldID) & "', '" & Trim(Ds.Tables("Bom").Rows(Count).Item("BomStageID")) & "', "
                    If IsDBNull(DsDetails.Tables("Document").Rows(0).Item("Tag")) Then
                        ' In the plain case the stage gets no product, and its ProductonQuantity
                        ' is @BatchQty, the TotalQty bound for the order.
                        strSQL &= " Null, @BatchQty, "
                    Else
                        ' For tagged documents the stage's ProductID is the output item, quoted
                        ' with any apostrophes doubled, or NULL when blank. The quantity is the
                        ' per-batch output times NoOfBatches: 2.5 × 4 gives 10, and non-numeric
                        ' text counts as 0 through Val.
                        strSQL &= " " & IIf(Trim(Ds.Tables("Bom").Rows(Count).Item("ItemID")) <> "", "'" & Trim(Replace(Ds.Tables("Bom").Rows(Count).Item("ItemID"), "'", "''")) & "'", "NULL")
                        strSQL &= ", " & Val(Trim(Ds.Tables("Bom").Rows(Count).Item("Quantity"))) * Val(Trim(DsDetails.Tables("Product").Rows(0).Item("NoOfBatches"))) & ", "
                    End If
                    strSQL &= " Null, Null, Null, 'New') "
                    With Cmd
                        .Connection = Cn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = Tran
                        .ExecuteNonQuery()
                    End With
                Next
                DrHead = DsDetails.Tables("Document").Rows(0)
                ' The parameters are cleared first, so the tracking command gets only what
                ' UpdateDocumentTracking adds to the shared Cmd; the document is recorded as
                ' "New".
                Cmd.Parameters.Clear()
                UpdateDocumentTracking(strStageID, "New", DrHead.Item("DocumentDate"), DrHead.Item("UserID"), Cmd)
                DrHead = Nothing
                strSQL = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    ' The SampleInvoiceEmail setting decides whether a notification goes out. It
                    ' is read before the commit, while Cmd still carries the transaction.
                    SampleInvoiceEmailStr = .ExecuteScalar()
                End With
            End If
            ' The commit comes before the message and the mail. Once Tran is set to Nothing, a
            ' later failure in this Try cannot roll anything back: the order stays saved even
            ' though the caller then receives an exception.
            Tran.Commit()
            Ds = Nothing : Dr = Nothing : Da = Nothing : DbMisc = Nothing : Tran = Nothing : Cmd = Nothing

            StrMessage = "Document No.  " & Docno & " Inserted Successfully"

            TranTyp = "Insert"
            ' The mail is sent only when the setting is present and CBool converts it to True, as
            ' with "True". A value CBool cannot convert raises an error after the data is already
            ' committed.
            If Not String.IsNullOrEmpty(SampleInvoiceEmailStr) AndAlso CBool(SampleInvoiceEmailStr) Then
                ' Email catches and discards its own errors, so a failed mail never turns a
                ' successful save into an exception. Errmsg is handed on by reference to
                ' EmailToEmployee.
                Email(strStageID, StrEmailID, TranTyp, Errmsg)
            End If
        Catch ExpErr As Exception
            ' For any failure before the commit, the rollback undoes every insert of this call.
            ' The message is built, but the exception is rethrown below, so StrMessage is not
            ' returned in this case.
            StrMessage = "ERROR : " & ExpErr.Message
            If Not IsNothing(Tran) Then Tran.Rollback()
            Ds = Nothing : Dr = Nothing : Da = Nothing
            DbMisc = Nothing : Tran = Nothing : Cmd = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
            Return StrMessage
        End If
    End Function
    ''' <summary>
    ''' Builds an HTML notification about one document and hands the body, recipients, subject and
    ''' connection to EmailToEmployee. StrDocType chooses both the data and the layout: "PTN" and
    ''' "PTNApprove" read the HDR and DTLS tables, and every other value reads ProdDetails, Details
    ''' and Issue for a production order. Any exception, from the queries, the formatting or the
    ''' send, is caught and dropped.
    ''' </summary>
    Sub Email(ByVal strDocumentId As String, ByVal StrEmailID As String, ByVal StrDocType As String, ByRef Errmsg As String)
        Dim StrBody As String, Ds As DataSet, Ex As Exception = Nothing
        Dim DbAccSys As New DataBaseAccessSystem
        Dim Cn As SqlConnection = DbAccSys.dbConnection
        Dim Da As New SqlClient.SqlDataAdapter, Cmd As New SqlClient.SqlCommand
        Dim StrSubject As String
        Ds = New DataSet
        Try
            Dim CompName As String
            Dim Strsql As String
            Dim EmailHead As String
            Dim i As Integer
            Dim j As Integer
            Dim z As Integer
            Dim K As Integer
            Dim Cntr As Integer
            Strsql = "Select Distinct CompanyName From comCompanyMstr Inner Join Document On Document.CompanyId = comCompanyMstr.CompanyId"
            ' strDocumentId is placed inside IN ('...') as one quoted value, so exactly one
            ' document is reported; ExecuteScalar keeps the first company name.
            Strsql += " Where Document.DocumentId in ('" & strDocumentId & "')"
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Strsql
                CompName = Cmd.ExecuteScalar()
            End With
            Strsql = " select paramvalue from comparameter where paramname = 'InvoiceEmailHeading' "
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Strsql
            End With
            Cmd.CommandText = Strsql
            ' InvoiceEmailHeading is read for every document type but shown only in the Insert,
            ' Update and declaration layouts, where it is followed directly by the preparing
            ' user's ID.
            EmailHead = Cmd.ExecuteScalar()
            If StrDocType <> "PTNApprove" And StrDocType <> "PTN" Then
                Strsql = "Select Document.userdocumentnumber as WONO, Document.DocumentDate as Date, Product.Code as SFGCode,"
                Strsql &= " Product.Name as SFGNAME, Plant.name as PlantName, bOM.NAME as BomName, Productionorder.CapicityRate as Noofbatch ,"
                ' isnull turns a missing batch number into an empty string; manufacturing and
                ' expiry dates are left as stored and formatted later.
                Strsql &= " productionorder.manufacturingDate as MFG, productionorder.ExpiryDate as EXP, isnull(productionorder.BatchNo,'') as BatchNo, productionorder.batchQty,Document.Preparedby as UserID "
                Strsql &= " from document inner join productionorder on productionorder.documentid=document.DocumentID"
                Strsql &= " inner join product on productionorder.Semiproductid=Product.ProductID"
                Strsql &= " inner join Bom on Bom.BomID=productionorder.BomID"
                Strsql &= " inner join plant on productionorder.plantID=Plant.PlantID"
                Strsql &= " Where Document.DocumentID in ( '" & strDocumentId & "')"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = Strsql
                    Da.SelectCommand = Cmd
                    Da.Fill(Ds, "ProdDetails")
                End With
                Strsql = "Select Product.Code as PRODCODE, Product.name as PRODNAME, Productionorderproduct.PlanQuantity "
                Strsql &= " from ProductionOrderproduct inner join productionorder on ProductionOrderproduct.productionorderid=ProductionOrder.ProductionOrderID"
                Strsql &= " inner join Document on productionorder.DocumentID=document.documentid inner join product on productionorderProduct.ProductID=product.ProductID"
                Strsql &= " Where Document.DocumentID in('" & strDocumentId & "')"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = Strsql
                    Da.SelectCommand = Cmd
                    Da.Fill(Ds, "Details")
                End With
                ' "Issue" lists the materials booked to the order in StockWIP, with ArNumber from
                ' productar and the InQuantity; only the "Issue" layout uses it.
                Strsql = "Select Product.code as Code,Product.Name as name, Productar.ArNumber, StockWIP.InQuantity from StockWIp inner join Productionorder on StockWIp.ProductionOrderID=ProductionOrder.ProductionOrderID"
                Strsql &= " inner join Document on Document.Documentid=Productionorder.documentid"
                Strsql &= " inner join product on PRoduct.ProductID=StockWip.ProductID"
                Strsql &= " inner join productar on Productar.ProductArID=StockWip.ProductArID"
                Strsql &= " Where Document.DocumentID in ('" & strDocumentId & "')"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = Strsql
                    Da.SelectCommand = Cmd
                    Da.Fill(Ds, "Issue")
                End With
            Else
                Strsql = "SELECT cast(Document.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, Document.DocumentType, Document.DocumentNumber,"
                Strsql = Strsql & " Document.DocumentDate, cast(ProductionDocument.PlantID as varchar(50)) as PlantID, cast(ProductionDocument.ProductionOrderID as varchar(50)) as ProductionOrderID, cast(ProductionDocument.ProductID as varchar(50)) as ProductID,"
                Strsql = Strsql & " cast(ProductionDocument.TypeID as varchar(50)) as TypeID, Plant.Name AS PlantName, Product.Name AS ProductName, Store.Code, Store.Name AS StoreName,"
                Strsql = Strsql & " ProductionOrder.BatchNo , cast(ProductionDocument.ToStoreID as varchar(50)) as ToStoreID,Store2.Name as ToStorename, ProductPlant.BatchSize, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name, Productionorder.BatchQty,Productionorder.Manufacturingdate as MFGDate, Productionorder.ExpiryDate"
                Strsql = Strsql & " FROM Document INNER JOIN ProductionDocument ON Document.DocumentID = ProductionDocument.DocumentID INNER JOIN"
                Strsql = Strsql & " Plant ON ProductionDocument.PlantID = Plant.PlantID INNER JOIN"
                Strsql = Strsql & " Product ON ProductionDocument.ProductID = Product.ProductID INNER JOIN"
                Strsql = Strsql & " Store ON ProductionDocument.ToStoreID = Store.StoreID INNER JOIN"
                Strsql = Strsql & " ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
                Strsql = Strsql & " ProductPlant ON Plant.PlantID = ProductPlant.PlantID AND Product.ProductID = ProductPlant.SemiProductID INNER JOIN"
                Strsql = Strsql & " Code ON Product.UnitID = Code.CodeID  INNER JOIN Document Document_1 ON ProductionOrder.DocumentID = Document_1.DocumentID"
                Strsql = Strsql & " inner join Store as Store2 on ProductionDocument.ToStoreID=Store2.StoreID"
                ' HDR joins the document to its production order, plant, product, store, unit and
                ' batch size; only Document rows of type 'PTN' qualify.
                Strsql = Strsql & " WHERE     (Document.DocumentType = 'PTN')and Document.Documentid In ('" & strDocumentId & "')"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = Strsql
                    Da.SelectCommand = Cmd
                    Da.Fill(Ds, "HDR")
                End With

                Strsql = " SELECT     cast(Document.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, Document.DocumentType, Document.DocumentNumber,"
                Strsql = Strsql & " Document.DocumentDate, cast(ProductionDocument.ToStoreID as varchar(50)) as ToStoreID, cast(ProductionDocument.PlantID as varchar(50)) as PlantID, cast(ProductionDocument.ProductionOrderID as varchar(50)) as ProductionOrderID, Stock.InQuantity,"
                Strsql = Strsql & " Stock.Batch, cast(ProductionDocument.ProductID as varchar(50)) as ProductID, cast(Stock.ProductID as varchar(50)) AS StockProductID, ProductPack.Packsize, cast(ProductionDocument.TypeID as varchar(50)) as TypeID,"
                Strsql = Strsql & " cast(PTNData.PtnTypeID as varchar(50)) as PtnTypeID, PTNData.Quantity, PTNType.Name, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name AS CodeKaName, Product.Name As ProductName, Product.Code as ProductCode,ProductionDocument.eopano"
                Strsql = Strsql & " FROM Document INNER JOIN"
                Strsql = Strsql & " ProductionDocument ON Document.DocumentID = ProductionDocument.DocumentID INNER JOIN"
                Strsql = Strsql & " Stock ON Document.DocumentID = Stock.DocumentID INNER JOIN"
                Strsql = Strsql & " PTNData ON Document.DocumentID = PTNData.DocumentID AND Stock.StockID = PTNData.StockID INNER JOIN"
                Strsql = Strsql & " PTNType ON PTNData.PtnTypeID = PTNType.PTNTypeID INNER JOIN"
                Strsql = Strsql & " Product ON PTNData.ProductID = Product.ProductID INNER JOIN"
                Strsql = Strsql & " Code ON Product.UnitID = Code.CodeID"
                Strsql = Strsql & " INNER JOIN  ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID Left Outer Join"
                Strsql = Strsql & "  ProductPack ON ProductionOrder.SemiProductID = ProductPack.SemiProductID AND Stock.ProductID = ProductPack.ProductID"
                ' The ProductPack join is a left outer join, so DTLS rows are kept even when the
                ' stock product has no pack entry for the order's semi-finished product; Packsize
                ' is then NULL.
                Strsql = Strsql & " WHERE (Document.DocumentType = 'PTN') AND Document.Documentid In ('" & strDocumentId & "')"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = Strsql
                    Da.SelectCommand = Cmd
                    Da.Fill(Ds, "DTLS")
                End With
            End If
            ' Subjects for production-order types take the work-order number from ProdDetails row
            ' 0, so a document with no ProdDetails row throws here and no mail goes out. Any type
            ' not listed falls to the final "Approve" subject.
            If StrDocType = "Insert" Then
                StrSubject = " New BMR NO : " & Ds.Tables("ProdDetails").Rows(0)("WONO").ToString
            ElseIf StrDocType = "Update" Then
                StrSubject = " Update BMR NO : " & Ds.Tables("ProdDetails").Rows(0)("WONO").ToString
            ElseIf StrDocType = "Issue" Then
                StrSubject = " Issue for BMR NO : " & Ds.Tables("ProdDetails").Rows(0)("WONO").ToString
            ElseIf StrDocType = "PrdDecl" Then
                StrSubject = " Production Declaration for BMR NO : " & Ds.Tables("ProdDetails").Rows(0)("WONO").ToString
            ElseIf StrDocType = "PrdFinalDecl" Then
                StrSubject = "Final Production Declaration for BMR NO : " & Ds.Tables("ProdDetails").Rows(0)("WONO").ToString
            ElseIf StrDocType = "PTN" Then
                StrSubject = "New PTN NO : " & Ds.Tables("HDR").Rows(0)("DocumentNumber").ToString & "has created"
            ElseIf StrDocType = "PTNApprove" Then
                StrSubject = "PTN No Approved"
            ElseIf StrDocType = "PrdApprove" Then
                StrSubject = "Production Declaration for BMR NO : " & Ds.Tables("ProdDetails").Rows(0)("WONO").ToString & "Is Approved"
            Else
                StrSubject = " Approve BMR NO : " & Ds.Tables("ProdDetails").Rows(0)("WONO").ToString
            End If
            ' Insert, Update and the declaration types get a block of order details followed by
            ' one row per Details line. "</table>" is appended even when ProdDetails is empty, in
            ' which case the body is only that tag.
            If StrDocType = "Insert" Or StrDocType = "Update" Or StrDocType = "PrdDecl" Or StrDocType = "PrdFinalDecl" Or StrDocType = "PrdApprove" Then
                If Ds.Tables("ProdDetails").Rows.Count > 0 Then
                    StrBody = "<p>" & EmailHead & Ds.Tables("ProdDetails").Rows(0)("UserID").ToString & "<p>"
                    StrBody = StrBody & "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> <tr><th style='border-bottom:1px solid #000000' align='center' colspan='4'>" & CompName & "</th></tr> <tr><th style='border-bottom:1px solid #000000' colspan='4' align = 'center'> BMR DETAILS </th></tr>"
                    StrBody = StrBody & "<tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> Plant Name :</th><td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & Ds.Tables("ProdDetails").Rows(0)("PlantName").ToString & "</td>"
                    StrBody = StrBody & " <th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>Work Order No :</th><td  style='border-bottom:1px solid #000000' align = 'left'> " & Ds.Tables("ProdDetails").Rows(0)("WONO").ToString & "</td></tr>"
                    StrBody = StrBody & " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>SFG CODE:</th><td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & Ds.Tables("ProdDetails").Rows(0)("SFGCODE").ToString & "</td>"
                    StrBody = StrBody & "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> SFG Name :</th><td style='border-bottom:1px solid #000000' align = 'left'> " & Ds.Tables("ProdDetails").Rows(0)("SFGNAME").ToString & "</td></tr>"
                    StrBody = StrBody & " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>BOM NAME :</th><td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & Ds.Tables("ProdDetails").Rows(0)("BOMNAME").ToString & "</td>"
                    ' The date is shown day first as dd/MM/yyyy, unlike the month-first text
                    ' written into the database.
                    StrBody = StrBody & "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> DOC Date :</th><td style='border-bottom:1px solid #000000' align = 'left'> " & CDate(Ds.Tables("ProdDetails").Rows(0)("Date")).ToString("dd/MM/yyyy") & "</td></tr>"
                    StrBody = StrBody & " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>Batch No :</th><td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & Ds.Tables("ProdDetails").Rows(0)("BatchNo").ToString & "</td>"
                    StrBody = StrBody & "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> Batch Size :</th><td style='border-bottom:1px solid #000000' align = 'left'> " & Ds.Tables("ProdDetails").Rows(0)("BatchQty") & "</td></tr>"
                    StrBody = StrBody & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Code</th><th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Name</th><th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity  </th> </tr>"
                    If Ds.Tables("Details").Rows.Count > 0 Then
                        For i = 0 To Ds.Tables("Details").Rows.Count - 1
                            StrBody = StrBody & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("Details").Rows(i)("PRODCODE").ToString & "</td>"
                            StrBody = StrBody & "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("Details").Rows(i)("PRODNAME").ToString & "</td>"
                            StrBody = StrBody & "<td style='padding-left:10px;'>" & Ds.Tables("Details").Rows(i)("PlanQuantity").ToString & "</td> </tr>"
                        Next
                    End If
                End If
                StrBody = StrBody & "</table>"
            ElseIf StrDocType = "Approve" Or StrDocType = "Issue" Then
                ' Approve and Issue show each ProdDetails row on its own line with manufacturing
                ' and expiry dates. A NULL date becomes an empty string, CDate fails on it, and
                ' the catch abandons the mail.
                If Ds.Tables("ProdDetails").Rows.Count > 0 Then
                    StrBody = StrBody & "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> <tr><th style='border-bottom:1px solid #000000' align='center' colspan='4'>" & CompName & "</th></tr> <tr><th style='border-bottom:1px solid #000000' colspan='4' align = 'center'> BMR DETAILS </th></tr>"
                    StrBody = StrBody & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'align = 'left'>SFG Code</th>"
                    StrBody = StrBody & "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>SFG Name</th>"
                    StrBody = StrBody & "<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Work Order  </th> "
                    StrBody = StrBody & "<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch No  </th>"
                    StrBody = StrBody & "<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch Size  </th>"
                    StrBody = StrBody & "<th colspan='2' style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Mfg Date, ExpiryDate  </th></tr>"
                    For j = 0 To Ds.Tables("ProdDetails").Rows.Count - 1
                        StrBody = StrBody & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("ProdDetails").Rows(j)("SFGCODE").ToString & "</td>"
                        StrBody = StrBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("ProdDetails").Rows(j)("SFGNAME").ToString & "</td>"
                        StrBody = StrBody & "<td style='padding-left:10px;'>" & Ds.Tables("ProdDetails").Rows(j)("WONO").ToString & "</td>"
                        StrBody = StrBody & "<td style='padding-left:10px;'>" & Ds.Tables("ProdDetails").Rows(j)("BatchNo").ToString & "</td>"
                        StrBody = StrBody & "<td style='padding-left:10px;'>" & Ds.Tables("ProdDetails").Rows(j)("BatchQty").ToString & "</td>"
                        StrBody = StrBody & "<td style='padding-left:10px;'>" & CDate(Ds.Tables("ProdDetails").Rows(j)("MFG").ToString).ToString("dd/MM/yyyy") & "," & CDate(Ds.Tables("ProdDetails").Rows(j)("EXP").ToString).ToString("dd/MM/yyyy") & "</td></tr>"
                    Next
                End If
                ' Only "Issue" adds the material rows from the Issue table below the order rows.
                If StrDocType = "Issue" Then
                    If Ds.Tables("Issue").Rows.Count > 0 Then
                        StrBody = StrBody & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item Code</th><th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item Name</th><th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>ArNumber  </th><th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity  </th> </tr>"
                        For Cntr = 0 To Ds.Tables("Issue").Rows.Count - 1
                            StrBody = StrBody & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("Issue").Rows(Cntr)("Code").ToString & "</td>"
                            StrBody = StrBody & "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("Issue").Rows(Cntr)("Name").ToString & "</td>"
                            StrBody = StrBody & "<td style='padding-left:10px;'>" & Ds.Tables("Issue").Rows(Cntr)("Arnumber").ToString & "</td> "
                            StrBody = StrBody & "<td style='padding-left:10px;'>" & Ds.Tables("Issue").Rows(Cntr)("InQuantity").ToString & "</td> </tr>"
                        Next
                    End If
                End If
            ElseIf StrDocType = "PTNApprove" Or StrDocType = "PTN" Then
                ' For the PTN types, each HDR row is followed by its dates and batch size, then by
                ' all DTLS rows. DTLS is not split per header, which fits the single document
                ' queried.
                If Ds.Tables("HDR").Rows.Count > 0 Then
                    StrBody = StrBody & "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> <tr><th style='border-bottom:1px solid #000000' align='center' colspan='4'>" & CompName & "</th></tr> <tr><th style='border-bottom:1px solid #000000' colspan='4' align = 'center'> PTN </th></tr>"
                    StrBody = StrBody & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>PTN NO</th><th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Name</th><th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>BatchNo</th> </tr>"
                    For z = 0 To Ds.Tables("HDR").Rows.Count - 1
                        StrBody = StrBody & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("HDR").Rows(z)("DocumentNumber").ToString & "</td>"
                        StrBody = StrBody & "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("HDR").Rows(z)("ProductName").ToString & "</td>"
                        ' Lookups such as "HDr" and "dtls" still find "HDR" and "DTLS", because
                        ' DataSet table names match regardless of case when no exact-case name
                        ' exists.
                        StrBody = StrBody & "<td style='padding-left:10px;'>" & Ds.Tables("HDr").Rows(z)("BatchNo").ToString & "</td> </tr>"
                        StrBody = StrBody & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>MFG Date</th><th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Exp Date</th><th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch Size</th> </tr>"
                        StrBody = StrBody & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & CDate(Ds.Tables("HDR").Rows(z)("MFGDate").ToString).ToString("dd/MM/yyyy") & "</td>"
                        StrBody = StrBody & "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & CDate(Ds.Tables("HDR").Rows(z)("ExpiryDate").ToString).ToString("dd/MM/yyyy") & "</td>"
                        StrBody = StrBody & "<td style='padding-left:10px;'>" & Ds.Tables("HDr").Rows(z)("BatchQty").ToString & "</td> </tr>"

                        ' The quantity column shows the stock InQuantity rather than
                        ' PTNData.Quantity, and Name is the PTN type's name.
                        If Ds.Tables("dtls").Rows.Count > 0 Then
                            StrBody = StrBody & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>PTN TYPE</th><th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Name</th><th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity</th> </tr>"
                            For K = 0 To Ds.Tables("dtls").Rows.Count - 1
                                StrBody = StrBody & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("dtls").Rows(K)("Name").ToString & "</td>"
                                StrBody = StrBody & "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & Ds.Tables("dtls").Rows(K)("ProductName").ToString & "</td>"
                                StrBody = StrBody & "<td style='padding-left:10px;'>" & Ds.Tables("dtls").Rows(K)("InQuantity").ToString & "</td> </tr>"
                            Next
                        End If
                    Next
                End If
                StrBody = StrBody & "</table>"
            End If
            ' EmailToEmployee receives the assembled body, the recipient string passed in by the
            ' caller, the subject and this method's connection.
            EmailToEmployee(StrBody, StrEmailID, StrSubject, Cn, Errmsg)
        Catch Ex1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes changes to an existing order inside one ReadCommitted transaction. The
    ''' ProductionOrder header is updated and its stages rebuilt from the BOM only when the Product
    ''' row's Status is not "ISSUE". Pack lines with status 'New' are replaced from the Pack table
    ''' in every case. Returns "Document No.  &lt;number&gt; Updated Successfully" and may send an
    ''' "Update" mail after the commit.
    ''' </summary>
    Public Function UpdateData(ByVal DsDetails As DataSet, ByVal StrEmailID As String, ByVal mDeleteRow As String, ByRef ErrMSG As String) As String
        Dim Ds As New DataSet, Ex As Exception = Nothing, StrMessage As String, Cn As SqlConnection
        Dim DbAccSys As New DataBaseAccessSystem, DbMisc As New dsMiscelleanous, Count As Integer
        Dim Da As New SqlClient.SqlDataAdapter, Cmd As New SqlClient.SqlCommand, Dr As SqlClient.SqlDataReader = Nothing
        Cn = DbAccSys.dbConnection
        Dim Tran As SqlTransaction = Cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim strSQL As String, strNewID As String, strBOMQ As String, stroutputID As String, strStageID As String, i As Integer
        Dim SampleInvoiceEmailStr As String

        Try
            If DsDetails.Tables("Product").Rows.Count <> 0 Then
                ' @ProductionOrderID is bound once and reused by the update, the DocumentID
                ' lookup, both deletes and every insert below.
                Cmd.Parameters.AddWithValue("@ProductionOrderID", TextOf(DsDetails.Tables("Product").Rows(0).Item("ProductionOrderID")))
                ' UCase makes the check case-insensitive, so "Issue" or "issue" also skips the
                ' header update and the stage rebuild.
                If UCase(DsDetails.Tables("Product").Rows(0).Item("Status")) <> "ISSUE" Then
                    strSQL = " UPDATE [ProductionOrder] SET"
                    strSQL &= " [PlantID]= @PlantID ,"
                    strSQL &= " [SemiProductID]=@SemiProductID ,"
                    strSQL &= " [BomID]=@BomID ,"
                    ' Batch count and total quantity are written as numbers through Val, so "3"
                    ' gives 3 and a blank gives 0 rather than NULL.
                    strSQL &= " [CapicityRate]= " & Val(DsDetails.Tables("Product").Rows(0).Item("NoOfBatches")) & ", "
                    strSQL &= " [Batchqty]= " & Val(DsDetails.Tables("Product").Rows(0).Item("TotalQty")) & ", "
                    strSQL &= " [StatusIssue]=@StatusIssue ,"
                    strSQL &= " [ShelfLifeInMonths]=@ShelfLifeInMonths ,"
                    strSQL &= " [RefNo]=@RefNo ,"
                    strSQL &= " [RefDate]=@RefDate ,"
                    strSQL &= " [StatusProduction]=@StatusProduction,"
                    strSQL &= " [BatchNo]=@ContractorBatchNo,"
                    strSQL &= " [ContractorBatchNo]=@ContractorBatchNo,"
                    strSQL &= " [IsContractor]=@IsContractor"
                    strSQL &= " WHERE ProductionOrderID = @ProductionOrderID"
                    With DsDetails.Tables("Product").Rows(0)
                        Cmd.Parameters.AddWithValue("@PlantID", TextOf(.Item("PlantID")))
                        Cmd.Parameters.AddWithValue("@SemiProductID", TextOf(.Item("ProductID")))
                        Cmd.Parameters.AddWithValue("@BomID", TextOf(.Item("BOMID")))
                        ' The caller's Status and StatusProd overwrite StatusIssue and
                        ' StatusProduction. RefDate goes in as a parameter here, not as the
                        ' MM/dd/yyyy literal InsertData uses.
                        Cmd.Parameters.AddWithValue("@StatusIssue", TextOf(.Item("Status")))
                        Cmd.Parameters.AddWithValue("@ShelfLifeInMonths", TextOf(.Item("ShelfLifeInMonths")))
                        Cmd.Parameters.AddWithValue("@RefNo", TextOf(.Item("RefNo")))
                        Cmd.Parameters.AddWithValue("@RefDate", TextOf(.Item("RefDate")))
                        Cmd.Parameters.AddWithValue("@StatusProduction", TextOf(.Item("StatusProd")))
                        Cmd.Parameters.AddWithValue("@ContractorBatchNo", TextOf(.Item("ContractorBatchNo")))
                        Cmd.Parameters.AddWithValue("@IsContractor", TextOf(.Item("IsContractorBatchNo")))
                    End With
                    With Cmd
                        .Connection = Cn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = Tran
                        .ExecuteNonQuery()
                    End With
                End If
                strSQL = "Select DocumentID from ProductionOrder WHERE ProductionOrderID = @ProductionOrderID"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = Tran
                    ' The order's DocumentID is read inside the transaction and later passed to
                    ' Email. If no order matches, ExecuteScalar returns Nothing and .ToString
                    ' throws, which rolls the update back.
                    strNewID = .ExecuteScalar.ToString
                End With
                ' Delete & Re-Insert New products
                If DsDetails.Tables("Pack").Rows.Count >= 0 Then
                    ' A row count is never negative, so this block runs whenever the Pack table
                    ' exists; an empty Pack table removes all 'New' lines and adds none. Only
                    ' lines still 'New' are deleted, and lines that have moved to another status
                    ' are kept.
                    strSQL = " Delete productionorderproduct where productionorderid=@ProductionOrderID and Status='New'"
                    With Cmd
                        .Connection = Cn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = Tran
                        .ExecuteNonQuery()
                    End With
                    For Count = 0 To DsDetails.Tables("Pack").Rows.Count - 1
                        ' Only Pack rows whose own Status is exactly "New" are re-inserted, so
                        ' kept lines are not written twice.
                        If DsDetails.Tables("Pack").Rows(Count).Item("Status") = "New" Then
                            stroutputID = DbMisc.GetNewID(Cn, Tran)
                            strSQL = " INSERT INTO [ProductionOrderProduct] ([ProductionOrderProductID], [ProductionOrderID], [ProductID], [BomId], [PlanQuantity], [Status]) Values("
                            ' PackID, BOMID and NoOfPacks are inserted unquoted, exactly as
                            ' supplied, so each must already be valid SQL text. NoOfPacks is not
                            ' passed through Val here, unlike in InsertData.
                            strSQL &= " '" & stroutputID & "', @ProductionOrderID, " & _
                                DsDetails.Tables("Pack").Rows(Count).Item("PackID") & ", " & _
                                DsDetails.Tables("Pack").Rows(Count).Item("BOMID") & ", " & _
                                DsDetails.Tables("Pack").Rows(Count).Item("NoOfPacks") & ",'New') "
                            With Cmd
                                .Connection = Cn
                                .CommandType = CommandType.Text
                                .CommandText = strSQL
                                .Transaction = Tran
                                .ExecuteNonQuery()
                            End With
                        End If
                    Next
                End If
            End If

            ' Stages 
            If UCase(DsDetails.Tables("Product").Rows(0).Item("Status")) <> "ISSUE" Then
                ' The stage rebuild sits outside the Product-row check, so an empty Product table
                ' fails here on Rows(0) and the whole update rolls back.
                If IsDBNull(DsDetails.Tables("Document").Rows(0).Item("Tag")) Then
                    strBOMQ = "SELECT Cast(BomStageID as Varchar(50)) as BomStageID,Cast(BomID as Varchar(50)) as BomID,"
                    strBOMQ &= "Cast(StageID as Varchar(50)) as StageID, StageOrder,Cast(ProductID as Varchar(50)) as ProductID,"
                    strBOMQ &= "StageInQty, StageOutQty, StageYeild, CycleTime, Remark FROM BomStage WHERE (BomID = @BomID)"
                Else
                    strBOMQ = "SELECT Cast(BOMStage.BomStageID as Varchar(50)) as BomStageID,Cast(BOMStage.BomID as Varchar(50)) as BOMID, "
                    strBOMQ &= "Cast(BOMStage.StageID as Varchar(50)) as StageID, BOMStage.StageOrder,Cast(BOMStage.ProductID as Varchar(50)) as ProductID,"
                    strBOMQ &= "BOMStage.StageInQty, BOMStage.StageOutQty, BOMStage.StageYeild, BOMStage.CycleTime, "
                    strBOMQ &= "BOMStage.Remark, BOMStageProduct.QUANTITY, Cast(BOMStageProduct.ProductID as Varchar(50)) As ItemID "
                    strBOMQ &= "FROM BOMStage INNER JOIN BOMStageProduct ON BomStage.BomStageID = BomStageProduct.BomStageID "
                    strBOMQ &= "WHERE (BOMStage.BomID = @BomID) And BOMStageProduct.MovementType = 'Output' "
                    strBOMQ &= "Order By BOMStage.StageOrder, BOMStage.BOMStageID, BOMStageProduct.ExplosionOrder"
                End If
                With Cmd
                    .CommandType = CommandType.Text
                    .CommandText = strBOMQ
                    .Connection = Cn
                End With
                If Not IsNothing(Cmd.Connection) Then
                    With Da
                        .SelectCommand = Cmd
                        .Fill(Ds, "Bom")
                    End With
                End If

                ' Delete & Re-Insert New Stages 
                strSQL = " Delete From ProductionOrderStage Where ProductionOrderID = @ProductionOrderID"
                ' All existing stages of the order are deleted, whatever their status, then
                ' rebuilt from the BOM's current stage list. @BomID is the value bound for the
                ' header update, since this block runs only when that update did.
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With

                If Ds.Tables("Bom").Rows.Count > 0 Then
                    ' @TotalQty is added only when there are stage rows to write, as the trimmed
                    ' TotalQty text. With no stage rows the order is left with no stages at all.
                    Cmd.Parameters.AddWithValue("@TotalQty", Trim(TextOf(DsDetails.Tables("Product").Rows(0).Item("TotalQty"))))
                    For i = 0 To Ds.Tables("Bom").Rows.Count - 1
                        strStageID = DbMisc.GetNewID(Cn, Tran)
                        strSQL = " INSERT INTO [ProductionOrderStage] ([ProductionOrderStageID], [ProductionOrderID], [BOMStageID], "
                        strSQL &= " [ProductID], [ProductonQuantity], [EquivalentQuantity], [StartDate], [EndDate], [Status]) Values ("
                        strSQL &= " '" & Trim(strStageID) & "', @ProductionOrderID, '" & Trim(Ds.Tables("Bom").Rows(i).Item("BomStageID")) & "', "
                        If IsDBNull(DsDetails.Tables("Document").Rows(0).Item("Tag")) Then
                            strSQL &= " Null, @TotalQty, "
                        Else
                            strSQL &= " " & IIf(Trim(Ds.Tables("Bom").Rows(i).Item("ItemID")) <> "", "'" & Trim(Replace(Ds.Tables("Bom").Rows(i).Item("ItemID"), "'", "''")) & "'", "NULL")
                            strSQL &= ", " & Val(Trim(Ds.Tables("Bom").Rows(i).Item("Quantity"))) * Val(Trim(DsDetails.Tables("Product").Rows(0).Item("NoOfBatches"))) & ", "
                        End If
                        strSQL &= " Null, Null, Null, 'New') "
                        With Cmd
                            .Connection = Cn
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Transaction = Tran
                            .ExecuteNonQuery()
                        End With
                    Next
                End If
            End If

            With DsDetails.Tables("Document").Rows(0)
            End With
            ' Unlike InsertData, the mail setting is read whether or not stages were rebuilt.
            strSQL = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                SampleInvoiceEmailStr = .ExecuteScalar()
            End With
            Tran.Commit()
            Tran = Nothing
            ' The message uses DocumentNumber from the caller's Document row, not a value re-read
            ' from the database.
            StrMessage = "Document No.  " & DsDetails.Tables("Document").Rows(0).Item("DocumentNumber") & " " & "Updated Successfully"
            Dim TranTyp As String = "Update"
            ' The setting text is converted to Boolean implicitly, after the commit, so a value
            ' that cannot be converted raises an error with the changes already saved.
            If SampleInvoiceEmailStr Then
                Email(strNewID, StrEmailID, TranTyp, ErrMSG)
            End If
            Ds = Nothing : Dr = Nothing : Da = Nothing : DbMisc = Nothing
            Tran = Nothing : Cmd = Nothing
        Catch ExpErr As Exception
            StrMessage = "ERROR : " & ExpErr.Message
            ' The rollback runs only while Tran is still set, that is, for failures before the
            ' commit.
            If Not IsNothing(Tran) Then Tran.Rollback()
            Ds = Nothing : Dr = Nothing : Da = Nothing : DbMisc = Nothing
            Tran = Nothing : Cmd = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
            Return StrMessage
        End If
    End Function
    ''' <summary>
    ''' Returns the 'BMRTolerance' setting as a Double, taken from the first row only. With no row
    ''' the function keeps its default of 0. Text that cannot be converted to a number raises an
    ''' error, which is rethrown.
    ''' </summary>
    Public Function GetBMRTolerance() As Double
        Dim Ex As Exception = Nothing
        Dim DbAccSys As New DataBaseAccessSystem, Cn As SqlConnection = DbAccSys.dbConnection
        Dim Cmd As New SqlClient.SqlCommand, Dr As SqlClient.SqlDataReader = Nothing
        Try
            Dim Str As String
            Str = " Select ParamValue From comParameter Where ParamName = 'BMRTolerance'"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
                Dr = .ExecuteReader(CommandBehavior.Default)
            End With
            While Dr.Read
                ' The stored value is converted to Double implicitly on this assignment.
                GetBMRTolerance = Dr.Item("ParamValue")
                Exit While
            End While
            Dr.Close() : Cmd = Nothing
        Catch ExpErr As Exception
            If Not Dr Is Nothing Then Dr.Close()
            Cmd = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the ID of one order at the location whose StatusIssue is still 'New'. Each row
    ''' overwrites the result, so the last row read wins. The query has no ORDER BY, so which order
    ''' that is depends on the server; with no rows the result stays Nothing.
    ''' </summary>
    Public Function GetNewBMRs(ByVal StrLocID As String) As String
        Dim Ex As Exception = Nothing
        Dim DbAccSys As New DataBaseAccessSystem, Cn As SqlConnection = DbAccSys.dbConnection
        Dim Cmd As New SqlClient.SqlCommand, Dr As SqlClient.SqlDataReader = Nothing
        Try
            Dim Str As String
            Str = " Select Cast(ProductionOrder.ProductionOrderID as Varchar(50)) as ProductionOrderID From ProductionOrder"
            Str += " INNER JOIN Document ON (ProductionOrder.DocumentID = Document.DocumentID) Where (ProductionOrder.StatusIssue = 'New')"
            Str += " And (Document.LocationID= @LocationID) "
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
                Dr = .ExecuteReader(CommandBehavior.Default)
            End With
            While Dr.Read
                GetNewBMRs = Dr.Item("ProductionOrderID")
            End While
            Dr.Close() : Cmd = Nothing
        Catch ExpErr As Exception
            If Not Dr Is Nothing Then Dr.Close()
            Cmd = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Reports whether the 'AllowBMRBatchEntry' setting is exactly "Y" after trimming. The
    ''' comparison is case-sensitive, so "y" gives False. With several rows the last one read
    ''' decides; with no row StrParam stays Nothing, Trim turns it into "", and the result is False.
    ''' </summary>
    Public Function CheckBatchEntry() As Boolean
        Dim Ex As Exception = Nothing, StrParam As String
        Dim DbAccSys As New DataBaseAccessSystem, Cn As SqlConnection = DbAccSys.dbConnection
        Dim Cmd As New SqlClient.SqlCommand, Dr As SqlClient.SqlDataReader = Nothing
        Try
            Dim Str As String = "Select ParamValue From ComParameter Where ParamName = 'AllowBMRBatchEntry'"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = Cn
                Dr = .ExecuteReader(CommandBehavior.Default)
            End With
            While Dr.Read
                StrParam = Dr.Item("ParamValue")
            End While
            If Trim(StrParam) = "Y" Then
                CheckBatchEntry = True
            Else
                CheckBatchEntry = False
            End If
            Dr.Close() : Cmd = Nothing
        Catch ExpErr As Exception
            If Not Dr Is Nothing Then Dr.Close()
            Cmd = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
        End If
    End Function


    ''' <summary>
    ''' Recalls an order in one ReadCommitted transaction and returns a status message. The order is
    ''' marked 'Rcll' first, and its allocations are released only if that succeeds. When strStatus
    ''' is "Issue", an 'RBMR' document dated DtLoginGate is also posted with copied stock rows, and
    ''' the lines are recalled.
    ''' </summary>
    Public Function RecallBmr(ByVal strProductionOrderID As String, ByVal strStatus As String, ByVal DtLoginGate As DateTime) As String
        Dim Ds As DataSet, Ex As Exception = Nothing, Cn As SqlConnection
        Dim DbAccSys As New DataBaseAccessSystem, DbMisc As New dsMiscelleanous
        Cn = DbAccSys.dbConnection
        Dim Cmd As New SqlClient.SqlCommand
        Dim Da As SqlClient.SqlDataAdapter
        Dim Tran As SqlTransaction = Cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim DocNo As String, DocID As String, strSQL As String
        Ds = New DataSet
        Da = New SqlClient.SqlDataAdapter
        Try
            Cmd.Parameters.AddWithValue("@ProductionOrderID", If(strProductionOrderID, ""))
            ' The update touches only an order whose production status is still 'New' and whose
            ' issue status is New, Approved or Issue. Zero affected rows means the order is past
            ' that point or already recalled.
            strSQL = "update productionorder set StatusProduction='Rcll' where ProductionOrderID =@ProductionOrderID and (StatusIssue = 'New' or StatusIssue = 'Approved' or StatusIssue = 'Issue' )and (StatusProduction = 'New')"
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = Tran
                ' On zero rows the transaction is rolled back and control jumps to Done, skipping
                ' the commit. The message becomes the return value and no exception is raised.
                If .ExecuteNonQuery() = 0 Then
                    RecallBmr = "Cannot Recall as the BMR is already Issued or Recalled"
                    Tran.Rollback()
                    GoTo Done
                End If
            End With
            ' For any strStatus other than "Issue", the allocations are only marked 'Rcll' and
            ' released; no stock is touched and no document is created.
            If strStatus <> "Issue" Then
                strSQL = "update productionorderallocation set Status='Rcll' where ProductionOrderID =@ProductionOrderID"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
                ' The whole allocated quantity is released: productar.AllocatedQty of 100, with 30
                ' allocated to this order, becomes 70.
                strSQL = " update productar set AllocatedQty = productar.AllocatedQty - "
                strSQL &= " productionorderallocation.AllocatedQuantity from productar"
                strSQL &= " inner join productionorderallocation on "
                strSQL &= " productar.ProductArID = productionorderallocation.ProductArID"
                strSQL &= " where productionorderallocation.productionorderID =@ProductionOrderID"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
            Else
                ' The order's original document row supplies company, location, year, currency,
                ' exchange rate and users for the recall document.
                strSQL = "Select Document.* from Document inner join ProductionOrder on ProductionOrder.DocumentID=Document.DocumentID"
                strSQL &= " Where Productionorder.ProductionOrderID=@ProductionOrderID"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    Da.SelectCommand = Cmd
                    Da.Fill(Ds, "Document")
                End With
                With Ds.Tables("Document").Rows(0)
                    ' Get_Doc_ID numbers the new document as type 'RBMR' for the DtLoginGate date,
                    ' inside the same transaction.
                    DocNo = DbMisc.Get_Doc_ID(Cn, Tran, .Item("CompanyID").ToString, .Item("LocationID").ToString, "RBMR", .Item("YearID").ToString, DtLoginGate, "", "", "")
                End With
                With Cmd
                    .CommandType = CommandType.Text
                    ' The new DocumentID comes from SQL Server's NewID(), so the same value can be
                    ' used in both the Document insert and the ReferenceID update below.
                    .CommandText = "Select NewID()"
                    .Connection = Cn
                    .Transaction = Tran
                    DocID = .ExecuteScalar().ToString
                End With
                With Ds.Tables("Document").Rows(0)
                    strSQL = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
                    strSQL &= " ,DocumentDate,DocumentNumber,UserDocumentNumber,CurrencyID"
                    strSQL &= " ,ExchangeRate,Remarks,Preparedby, PreparedDate,CreatedBy) VALUES("
                    strSQL &= " '" & DocID & "', '" & .Item("CompanyID").ToString & "','" & .Item("LocationID").ToString & "',"
                    strSQL &= " NULL,'" & .Item("YearID").ToString & "','RBMR',"
                    ' DocNo is a String here; it goes unquoted into DocumentNumber and quoted into
                    ' UserDocumentNumber. Both date columns get DtLoginGate as MM/dd/yyyy text.
                    strSQL &= " '" & DtLoginGate.ToString("MM/dd/yyyy") & "'," & DocNo & " ,"
                    strSQL &= " '" & DocNo & "' ,"
                    strSQL &= " '" & .Item("CurrencyID").ToString & "','" & .Item("ExchangeRate").ToString & "', NULL, "
                    strSQL &= " '" & Trim(.Item("PreparedBy")).ToString & "',"
                    strSQL &= " '" & DtLoginGate.ToString("MM/dd/yyyy") & "',"
                    ' CreatedBy is copied when present and written as NULL otherwise, while
                    ' PreparedBy is always copied.
                    If IsDBNull(.Item("CreatedBy")) Then
                        strSQL &= " NULL"
                    Else
                        strSQL &= " '" & Trim(.Item("CreatedBy")).ToString & "'"
                    End If
                    strSQL &= " )"
                End With
                With Cmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = Cn
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
                ' ReferenceID links the recall document back to the order's original document.
                strSQL = "Update Document set ReferenceID='" & Ds.Tables("Document").Rows(0).Item("DocumentID").ToString & "' where DocumentID='" & DocID & "'"
                With Cmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = Cn
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
                ' Stock rows of every document recorded in StockWip for this order are summed per
                ' ProductID, StandardID, ProductArID, Batch, StoreID and AccountID. The sums are
                ' inserted as new rows under the recall document with Source 'R', Status 'Updated'
                ' and IsPosted '1'. The insert has no column list, so the select's column order
                ' must match the Stock table's columns one for one.
                strSQL = "Insert into Stock"
                strSQL &= " Select NewID(),'" & DocID & "',tbl1.* from (Select ProductID,StandardID,ProductArID,Batch,StoreID,AccountID , "
                strSQL &= " SUM(OutQuantity)as OutQuantity , SUM(InQuantity)as InQuantity ,'R' as Source, Sum(Cost) as Cost,NULL as ReasonID,"
                strSQL &= " 'Updated' as Status,'1' as IsPosted,'0' as RefQuantity, NULL as LCostFactor from Stock where DocumentID In ("
                strSQL &= " Select Distinct DocumentID from StockWip where ProductionOrderID=@ProductionOrderID)"
                strSQL &= " group by ProductID,StandardID,ProductArID,Batch,StoreID,AccountID)tbl1"
                With Cmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = Cn
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
                strSQL = "update productionorderallocation set Status='Rcll' where ProductionOrderID =@ProductionOrderID"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
                ' For issued orders only the part not yet issued is released: AllocatedQuantity 30
                ' with IssuedQty 12 lowers productar.AllocatedQty by 18.
                strSQL = " update productar set AllocatedQty = productar.AllocatedQty - "
                strSQL &= " (productionorderallocation.AllocatedQuantity-productionorderallocation.IssuedQty) from productar"
                strSQL &= " inner join productionorderallocation on "
                strSQL &= " productar.ProductArID = productionorderallocation.ProductArID"
                strSQL &= " where productionorderallocation.productionorderID =@ProductionOrderID"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
                ' Every line of the order is marked 'Rcll', whatever its earlier status.
                strSQL = "Update ProductionOrderProduct Set Status='Rcll' Where ProductionOrderID=@ProductionOrderID"
                With Cmd
                    .Connection = Cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = Tran
                    .ExecuteNonQuery()
                End With
            End If
            ' The commit comes only after every step of the chosen branch has run; the success
            ' message is set after it.
            Tran.Commit()
            RecallBmr = "BMR has been recalled sucessfully Successfully"
            Tran = Nothing
        Catch ExpErr As Exception
            ' Any failure after the first update rolls back all recall steps, including the new
            ' document and its stock rows.
            If Not Tran Is Nothing Then Tran.Rollback()
            Tran = Nothing
            Ex = ExpErr
        End Try
Done:
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing : Cmd = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Concatenation with an empty string turns Nothing and DBNull into "" and any other value into
    ''' its text form, so 5 becomes "5"; the text is not trimmed.
    ''' </summary>
    Private Shared Function TextOf(ByVal Value As Object) As String
        Return "" & Value
    End Function

    ''' <summary>
    ''' Trims the text form of the value and returns DBNull for blank input, so the parameter writes
    ''' SQL NULL rather than an empty string: "  " gives DBNull and " 7 " gives "7".
    ''' </summary>
    Private Shared Function TextOrNull(ByVal Value As Object) As Object
        Dim Text As String = Trim("" & Value)
        If Text = "" Then Return DBNull.Value
        Return Text
    End Function

    ''' <summary>
    ''' Returns an "Email" table of users that have an e-mail address and YN = 'y'. An extra
    ''' Isselect bit column starts at 0 (False), so the caller can mark the recipients it wants.
    ''' </summary>
    Function FrmEmail_Load() As DataSet
        Dim Ds As DataSet, Ex As Exception = Nothing, DsTemp As DataSet
        Dim DbAccSys As New DataBaseAccessSystem, Cn As SqlConnection = DbAccSys.dbConnection
        Dim Da As New SqlClient.SqlDataAdapter, Cmd As New SqlClient.SqlCommand
        Ds = New DataSet
        Try
            Dim Str As String = "Select UserID, FullName, Email,Cast(0 as bit) as Isselect from comusermstr Where Email is not null and YN='y'"
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = Str
                Da.SelectCommand = Cmd
                Da.Fill(Ds, "Email")
            End With
            ' DsTemp keeps the DataSet after Ds is set to Nothing below. On failure both are
            ' Nothing and the error is rethrown instead.
            DsTemp = Ds
        Catch ExpErr As Exception
            DsTemp = Nothing : Ds = Nothing
            Ex = ExpErr
        End Try
        If Cn.State = ConnectionState.Open Then Cn.Close()
        Cn = Nothing : DbAccSys = Nothing
        Cmd = Nothing : Ds = Nothing : Da = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        Else
            Ex = Nothing
            Return DsTemp
        End If
    End Function
End Class
