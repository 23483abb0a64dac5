Imports System.Data.SqlClient

''' <summary>
''' Data access for production transfer note (PTN) documents. Each public method opens its own
''' connection from DataBaseAccessSystem, fills or writes through SqlCommand and SqlDataAdapter,
''' closes the connection, and rethrows any failure as an ApplicationException. The message carries
''' the original text plus the class and method name.
''' </summary>
Public Class dsPtn

    ''' <summary>
    ''' Builds a DataSet with a "Hdr" table of PTN headers and a "Details" table of their stock
    ''' lines. When FormTag is "BPI" it also adds a "Stage" table. FormTag picks which detail query
    ''' runs, and it filters headers by the document type of the linked production order. strFilter
    ''' is appended verbatim to both the header and the detail query, so it must only name columns
    ''' that both queries can resolve, such as Document fields.
    ''' </summary>
    Public Function OpenPTN(ByVal strCompanyID As String, ByVal FormTag As String, Optional ByVal strFilter As String = "") As DataSet

        Dim objDataSet As New DataSet()
        Dim Query As String
        Dim Exception As System.Exception
        Dim myDataSet As DataSet

        Dim MyDA As New SqlDataAdapter
        Dim MyCMD As New SqlCommand

        ' Every query in this method reuses this one connection. Fill opens a closed connection
        ' for the call and returns it to its previous state, so the State check near the end only
        ' closes what is still open.
        Dim myConnectionObject As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection = myConnectionObject.dbConnection

        Exception = Nothing

        Try

            ' These parameters stay on MyCMD for every query that follows. Query texts that do not
            ' use @FormTag still carry it, and that does no harm because unused parameters are
            ' simply ignored by the server.
            MyCMD.Parameters.AddWithValue("@CompanyID", strCompanyID & "")
            MyCMD.Parameters.AddWithValue("@FormTag", FormTag & "")

            'Open The Document Header ------------------------------------------
            Query = ""
            ' Header query. IDs are cast to varchar(50) so that the DataSet holds them as strings,
            ' and callers compare and pass them back as text. Each INNER JOIN drops any PTN whose
            ' plant, product, store, production order, plant/product pairing or unit code is
            ' missing.
            Query = " SELECT cast(Document.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, Document.DocumentType, Document.DocumentNumber,"
            Query = Query & " Document.DocumentDate, cast(ProductionDocument.PlantID as varchar(50)) as PlantID, cast(ProductionDocument.ProductionOrderID as varchar(50)) as ProductionOrderID, cast(ProductionDocument.ProductID as varchar(50)) as ProductID,"
            Query = Query & " cast(ProductionDocument.TypeID as varchar(50)) as TypeID, Plant.Name AS PlantName, Product.Name AS ProductName, Store.Code, Store.Name AS StoreName,"
            Query = Query & " ProductionOrder.BatchNo , cast(ProductionDocument.ToStoreID as varchar(50)) as ToStoreID, ProductPlant.BatchSize, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name"
            Query = Query & " FROM Document INNER JOIN ProductionDocument ON Document.DocumentID = ProductionDocument.DocumentID INNER JOIN"
            Query = Query & " Plant ON ProductionDocument.PlantID = Plant.PlantID INNER JOIN"
            Query = Query & " Product ON ProductionDocument.ProductID = Product.ProductID INNER JOIN"
            Query = Query & " Store ON ProductionDocument.ToStoreID = Store.StoreID INNER JOIN"
            Query = Query & " ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
            Query = Query & " ProductPlant ON Plant.PlantID = ProductPlant.PlantID AND Product.ProductID = ProductPlant.SemiProductID INNER JOIN"
            ' Document_1 is the production order's own document. Filtering its DocumentType by
            ' @FormTag is what splits PTNs into those raised against BMR orders and those raised
            ' against BPI orders.
            Query = Query & " Code ON Product.UnitID = Code.CodeID  INNER JOIN Document Document_1 ON ProductionOrder.DocumentID = Document_1.DocumentID"
            Query = Query & " WHERE     (Document.DocumentType = 'PTN') AND "
            Query = Query & " Document.CompanyID = @CompanyID AND "
            Query = Query & "  Document_1.documenttype = @FormTag"

            ' An empty or blank filter adds nothing. Otherwise it is joined with AND, so it
            ' narrows the PTN list rather than widening it.
            If Trim(strFilter) <> "" Then
                Query = Query & " AND " & strFilter
            End If
            Query += "  Order By Document.DocumentNumber desc"

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With

            ' The connection check guards each Fill in this class. If dbConnection gave no
            ' connection, the table is simply not created, and callers then find it missing from
            ' the DataSet.
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "Hdr")
            End If

            'Open The Document Details -----------------------------------------
            If FormTag = "BMR" Then
                ' BMR detail lines. Each Stock row of the PTN is paired with its PTNData row
                ' through StockID. This query does not filter on @FormTag, so which PTNs appear
                ' depends on the caller's strFilter.
                Query = ""
                Query = " SELECT     cast(Document.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, Document.DocumentType, Document.DocumentNumber,"
                Query = Query & " Document.DocumentDate, cast(ProductionDocument.ToStoreID as varchar(50)) as ToStoreID, cast(ProductionDocument.PlantID as varchar(50)) as PlantID, cast(ProductionDocument.ProductionOrderID as varchar(50)) as ProductionOrderID, Stock.InQuantity,"
                Query = Query & " Stock.Batch, cast(ProductionDocument.ProductID as varchar(50)) as ProductID, cast(Stock.ProductID as varchar(50)) AS StockProductID, ProductPack.Packsize, cast(ProductionDocument.TypeID as varchar(50)) as TypeID,"
                Query = Query & " cast(PTNData.PtnTypeID as varchar(50)) as PtnTypeID, PTNData.Quantity, PTNType.Name, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name AS CodeKaName, Product.Name As ProductName, Product.Code as ProductCode,ProductionDocument.eopano"
                Query = Query & " FROM Document INNER JOIN"
                Query = Query & " ProductionDocument ON Document.DocumentID = ProductionDocument.DocumentID INNER JOIN"
                Query = Query & " Stock ON Document.DocumentID = Stock.DocumentID INNER JOIN"
                Query = Query & " PTNData ON Document.DocumentID = PTNData.DocumentID AND Stock.StockID = PTNData.StockID INNER JOIN"
                Query = Query & " PTNType ON PTNData.PtnTypeID = PTNType.PTNTypeID INNER JOIN"
                Query = Query & " Product ON PTNData.ProductID = Product.ProductID INNER JOIN"
                Query = Query & " Code ON Product.UnitID = Code.CodeID"
                Query = Query & " INNER JOIN  ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID Left Outer Join"
                ' LEFT OUTER JOIN keeps a stock line even when no ProductPack row matches the
                ' order's semi product and the stock product; Packsize is then NULL for that line.
                Query = Query & "  ProductPack ON ProductionOrder.SemiProductID = ProductPack.SemiProductID AND Stock.ProductID = ProductPack.ProductID"
                Query = Query & " WHERE (Document.DocumentType = 'PTN') AND "
                Query = Query & " Document.CompanyID = @CompanyID"

                If Trim(strFilter) <> "" Then
                    Query = Query & " AND " & strFilter
                End If

                With MyCMD
                    .CommandType = CommandType.Text
                    .CommandText = Query
                    .Connection = ObjConn
                End With

                If Not IsNothing(MyCMD.Connection) Then
                    MyDA.SelectCommand = MyCMD
                    MyDA.Fill(objDataSet, "Details")
                End If

            Else
                Query = ""
                ' Non-BMR detail lines. They use the same Stock/PTNData pairing as the BMR query,
                ' but they take their size, start date and end date from the ProductionOrderStage
                ' row of the same order and product. A line without such a stage row is dropped by
                ' the INNER JOIN.
                Query = " SELECT     cast(Document.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, Document.DocumentType, Document.DocumentNumber,"
                Query = Query & " Document.DocumentDate, cast(ProductionDocument.ToStoreID as varchar(50)) as ToStoreID, cast(ProductionDocument.PlantID as varchar(50)) as PlantID, cast(ProductionDocument.ProductionOrderID as varchar(50)) as ProductionOrderID, Stock.InQuantity,"
                ' ProductonQuantity is exposed under the alias PackSize, so both detail queries
                ' give the "Details" table a column of that name.
                Query = Query & " Stock.Batch, cast(ProductionDocument.ProductID as varchar(50)) as ProductID, cast(Stock.ProductID as varchar(50)) as StockProductID,  ProductionOrderStage.ProductonQuantity AS PackSize, cast(ProductionDocument.TypeID as varchar(50)) as TypeID,"
                Query = Query & " cast(PTNData.PtnTypeID as varchar(50)) as PtnTypeID, PTNData.Quantity, PTNType.Name, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name AS CodeKaName, Product.Name As ProductName, Product.Code as ProductCode, ProductionOrderStage.StartDate, ProductionOrderStage.EndDate,ProductionDocument.eopano,cast(stock.standardid as varchar(50)) as standardid"
                Query = Query & " ,code_1.code as PharmaCode,code_1.name as PharmaName"
                Query = Query & " FROM         Document INNER JOIN"
                Query = Query & " ProductionDocument ON Document.DocumentID = ProductionDocument.DocumentID INNER JOIN"
                Query = Query & " Stock ON Document.DocumentID = Stock.DocumentID INNER JOIN"
                Query = Query & " PTNData ON Document.DocumentID = PTNData.DocumentID AND Stock.StockID = PTNData.StockID INNER JOIN"
                Query = Query & " PTNType ON PTNData.PTNTypeID = PTNType.PTNTypeID INNER JOIN"
                Query = Query & " Product ON PTNData.ProductID = Product.ProductID INNER JOIN"
                Query = Query & " Code ON Product.UnitID = Code.CodeID INNER JOIN"
                Query = Query & " ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
                Query = Query & " ProductionOrderStage ON ProductionOrder.ProductionOrderID = ProductionOrderStage.ProductionOrderID AND"
                Query = Query & " Product.ProductID = ProductionOrderStage.ProductID left outer JOIN"
                ' The standard code is LEFT joined, so lines whose Stock.StandardID is NULL keep
                ' NULL PharmaCode and PharmaName.
                Query = Query & " Code Code_1 ON Stock.StandardID = Code_1.CodeID "
                Query = Query & " WHERE (Document.DocumentType = 'PTN') AND "
                Query = Query & " Document.CompanyID = @CompanyID"

                If Trim(strFilter) <> "" Then
                    Query = Query & " AND " & strFilter
                End If

                With MyCMD
                    .CommandType = CommandType.Text
                    .CommandText = Query
                    .Connection = ObjConn
                End With

                If Not IsNothing(MyCMD.Connection) Then
                    MyDA.SelectCommand = MyCMD
                    MyDA.Fill(objDataSet, "Details")
                End If
            End If

            'Get Stage ------------------------------------------
            If FormTag = "BPI" Then
                Query = ""
                ' For BPI, the query lists each stage name against its production order and
                ' product, across all orders. Callers pick the rows they need from the "Stage"
                ' table.
                Query += " SELECT cast(BomStage.StageID  as varchar(50)) as StageID,Code.name, Cast(ProductionOrderStage.productionOrderID as Varchar(50)) as ProductionOrderID, cast(ProductionOrderStage.productID as varchar(50)) as ProductID"
                Query += " FROM ProductionOrderStage INNER JOIN BomStage ON ProductionOrderStage.BomStageID = BomStage.BomStageID INNER JOIN"
                Query += " Code ON BomStage.StageID = Code.CodeID"

                With MyCMD
                    .CommandType = CommandType.Text
                    .CommandText = Query
                    .Connection = ObjConn
                End With

                If Not IsNothing(MyCMD.Connection) Then
                    MyDA.SelectCommand = MyCMD
                    MyDA.Fill(objDataSet, "Stage")


                End If
            End If

            ' myDataSet is set only on success. On failure the method throws before reaching the
            ' Return.
            myDataSet = objDataSet

        Catch ex As System.Exception
            ' On failure the partly filled DataSet is dropped and the exception is kept, so the
            ' connection is still closed before it is rethrown below.
            objDataSet = Nothing
            MyDA = Nothing
            MyCMD = Nothing
            Exception = ex
        End Try

        ' Runs on both the success path and the failure path, because the Catch only records the
        ' exception instead of rethrowing it straight away.
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If

        ObjConn = Nothing
        myConnectionObject = Nothing

        If Not Exception Is Nothing Then
            ' The exception is wrapped in an ApplicationException. Its message ends with the class
            ' name and the method that raised it, for example "dsPtn:OpenPTN" when the fault came
            ' from this method's own code.
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If

        Exception = Nothing
        Return myDataSet

    End Function

    ''' <summary>
    ''' Loads the lookup lists for the PTN entry form into one DataSet, with the tables Plant,
    ''' Product, Store, BatchNo, PTNType, Stage and Standard. LocID narrows plants, stores and batch
    ''' orders to one location. FormTag changes which store types and which production order states
    ''' are offered.
    ''' </summary>
    Public Function FillCombo(ByVal LocID As String, ByVal FormTag As String) As DataSet

        Dim objDataSet As New DataSet()
        Dim Query As String
        Dim Exception As System.Exception
        Dim myDataSet As DataSet
        Dim MyDA As New SqlDataAdapter
        Dim MyCMD As New SqlCommand

        Dim myConnectionObject As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection = myConnectionObject.dbConnection

        Exception = Nothing

        Try
            ' @LocID and @FormTag are added once and stay on the command for every lookup query
            ' below, including those that ignore them.
            MyCMD.Parameters.AddWithValue("@LocID", LocID & "")
            MyCMD.Parameters.AddWithValue("@FormTag", FormTag & "")

            'Fill Plant
            Query = ""
            ' Plants are limited to the given location and ordered by name, so a combo box shows
            ' them alphabetically.
            Query = "Select cast(PlantId as varchar(50))as PlantId,Name,Code From Plant where locationid=@LocID "
            Query = Query & " order by name"
            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "Plant")
            End If

            'Fill Product
            Query = ""
            ' Products are not narrowed by location; every product row is listed.
            Query = "Select cast(ProductId as varchar(50))as ProductId,Name,Code From Product Order By Name"
            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "Product")
            End If

            'Fill Store
            If FormTag = "BPI" Then
                Query = ""
                ' BPI offers stores whose type code is named either 'BSR' or 'PLANT STORE' in the
                ' 'Store Type' code list, at this location.
                Query = " SELECT     cast(Code.CodeID as varchar(50))as codeID, CodeType.Code, CodeType.Name, Code.Code AS CodeKaCode, Code.Name AS CodeKaName, Code.IsSystem,"
                Query += " Store.Name AS StoreName,store.code as StoreCode, cast(Store.StoreID as varchar(50))as StoreID FROM   CodeType INNER JOIN  Code ON CodeType.CodeTypeID = Code.CodeTypeID INNER JOIN"
                Query += " Store ON Code.CodeID = Store.Type WHERE    (CodeType.Name = 'Store Type')  AND (Code.Name in ('BSR','PLANT STORE')) and locationid=@LocID order by Store.Name"
            Else
                Query = ""
                ' Other forms offer only 'BSR' type stores. The CodeID alias differs from the BPI
                ' branch only in letter case.
                Query = " SELECT     cast(Code.CodeID as varchar(50))as CodeID, CodeType.Code, CodeType.Name, Code.Code AS CodeKaCode, Code.Name AS CodeKaName, Code.IsSystem,"
                Query += " Store.Name AS StoreName,store.code as StoreCode, cast(Store.StoreID as varchar(50))as StoreID  FROM   CodeType INNER JOIN  Code ON CodeType.CodeTypeID = Code.CodeTypeID INNER JOIN"
                Query += " Store ON Code.CodeID = Store.Type WHERE  (CodeType.Name = 'Store Type')  AND (Code.Name in ('BSR')) and locationid=@LocID order by Store.Name"
            End If

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With

            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "Store")
            End If
            'Fill Composition
            If FormTag = "BMR" Then
                Query = ""
                ' BMR batches: orders in production ('Prdn' or 'PrdnPack') whose issue status has
                ' moved past 'New' and 'Approved'. The order document must have type @FormTag at
                ' this location, and at least one stage of the order must be 'Approved'.
                Query = " SELECT  cast(ProductionOrderID as varchar(50))as ProductionOrderID, cast(ProductionOrder.DocumentID as varchar(50))as DocumentID, BatchNo, CapicityRate,"
                Query += " StatusProduction FROM  ProductionOrder INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID "
                Query += " Where (StatusProduction = 'PrdnPack' Or StatusProduction = 'Prdn') "
                Query += " and (StatusIssue <> 'New') and (StatusIssue <> 'Approved') "
                Query += " and document.locationid=@LocID and Document.DocumentType=@FormTag "
                ' The subquery lets in only orders with at least one approved ProductionOrderStage
                ' row. An order with no approved stage is left out of the BMR list.
                Query += " and productionorderid in(select productionorderid from ProductionOrderStage where status ='Approved') "
                Query += " order by BatchNo"
            Else
                Query = ""
                ' Other forms accept a wider set of production states ('PrdnPack', 'PrdnApp',
                ' 'Prdn', 'New') with the same issue status rule. Orders without a batch number
                ' are excluded.
                Query = " SELECT  cast(ProductionOrderID as varchar(50))as ProductionOrderID, cast(ProductionOrder.DocumentID as varchar(50))as DocumentID, BatchNo, CapicityRate,"
                Query += " StatusProduction FROM  ProductionOrder INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID"
                Query += " Where (StatusProduction = 'PrdnPack' Or StatusProduction = 'PrdnApp' "
                Query += " Or  StatusProduction = 'Prdn' Or  StatusProduction = 'New') "
                Query += " and (StatusIssue <> 'New') and (StatusIssue <> 'Approved')"
                Query += " and document.locationid=@LocID and Document.DocumentType=@FormTag  AND (ProductionOrder.BatchNo IS NOT NULL) order by BatchNo"
            End If


            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "BatchNo")


            End If
            ' Fill PTn type
            Query = ""
            ' The PTN types are listed with their UpdateLedger column, which the form reads
            ' alongside the type.
            Query = " SELECT Code, Name, cast(PtnTypeID as varchar(50))as PtnTypeID, UpdateLedger FROM  PTNType order by name"
            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "PTNType")
            End If
            'Fill Stage
            Query = ""
            ' DISTINCT folds duplicate stage rows for the same order. StageYeild comes from the
            ' BOM stage definition, not from the production order.
            Query = " SELECT DISTINCT cast(Code.CodeID as varchar(50)) as CodeID, Code.Code, Code.Name ,BomStage.StageYeild,cast(ProductionOrderStage.ProductionOrderID as varchar(50))as ProductionOrderID "
            Query += " FROM BomStage INNER JOIN Code ON BomStage.StageID = Code.CodeID INNER JOIN"
            Query += " ProductionOrderStage ON BomStage.BomStageID = ProductionOrderStage.BomStageID"
            Query += " ORDER BY Code.name"
            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "Stage")
            End If

            'fill standard
            Query = ""
            ' The product standards are listed with the code of their standard as PhGroup. This
            ' value later arrives back in InsertData as the Details column PhGroup and is written
            ' as StandardID.
            Query = " select    cast(ProductStandardID as varchar(50)) as ProductStandardID, cast(ProductID as varchar(50)) as ProductID, cast(StandardID as varchar(50)) as StandardID,  ProductStandard.Name ,code.code As PhGroup From Productstandard  INNER JOIN Code ON ProductStandard.StandardID = Code.CodeID "

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "Standard")


            End If

            ' The local references are released only after the result has been handed to
            ' myDataSet.
            myDataSet = objDataSet
            objDataSet = Nothing
            MyDA = Nothing
            MyCMD = Nothing

        Catch ex As System.Exception
            objDataSet = Nothing
            MyDA = Nothing
            MyCMD = Nothing
            Exception = ex
        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If

        ObjConn = Nothing
        myConnectionObject = Nothing

        If Not Exception Is Nothing Then
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If

        Exception = Nothing
        Return myDataSet
    End Function

    ''' <summary>
    ''' Returns a "BatchDetails" table for one production order, taken at its final BOM stage. When
    ''' the order has pack rows, it also returns a "Pack" table of pack lines whose status is
    ''' 'IssueEnd'. Despite its name, tstrBatchNo is compared with ProductionOrderID, so callers
    ''' must pass the order ID, not the printed batch number.
    ''' </summary>
    Public Function GetBatchDetails(ByVal tstrBatchNo As String) As DataSet

        Dim objDataSet As New DataSet()
        Dim Query As String
        Dim Exception As System.Exception
        Dim myDataSet As DataSet

        Dim MyDA As New SqlDataAdapter
        Dim MyCMD As New SqlCommand

        Dim myConnectionObject As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection = myConnectionObject.dbConnection

        Exception = Nothing

        Try

            ' @BatchNo serves both queries below, since the command object and its parameters are
            ' reused.
            MyCMD.Parameters.AddWithValue("@BatchNo", tstrBatchNo & "")

            'Open the Batch Details

            Query = "SELECT   CodeType.Code, CodeType.Name, Code.Code AS CodeKaCode, Code.Name AS CodeKaName, Code.IsSystem, cast(Code.CodeID  as varchar(50)) as codeID,"
            ' CodeType.Name = 'Unit' in the WHERE clause restricts the Code join to unit codes, so
            ' CodeKaName is the product's unit of measure.
            Query = Query & " Product.Name AS ProdName, cast(Product.ProductTypeID  as varchar(50)) as ProductTypeID, Product.Code AS ProdCode, "
            Query = Query & " ProductionOrder.BatchQty as BatchSize,  "
            ' AvlQty is the quantity still available to transfer. For example, EquivalentQuantity
            ' 1000, SampleQty 10 and ActualProductionQty NULL give 990; with ActualProductionQty
            ' 300 they give 690. A NULL EquivalentQuantity or SampleQty makes the whole result
            ' NULL, because only ActualProductionQty is wrapped in isnull.
            Query = Query & " ProductionOrderStage.EquivalentQuantity -ProductionOrderStage.SampleQty-isnull(ProductionOrder.ActualProductionQty,0) as AvlQty,"
            Query = Query & " cast(ProductPlant.PlantID as varchar(50)) as PlantID, ProductionOrder.BatchNo,"
            Query = Query & " cast(ProductionOrder.PlantID  as varchar(50)) as ProductionOrderPlantID, cast(Product.ProductID  as varchar(50)) as ProductID, ProductionOrder.CapicityRate, ProductionOrder.ActualProductionQty, "
            Query = Query & " cast(ProductionOrder.ProductionOrderID  as varchar(50)) as ProductionOrderID,Plant.Name AS PlantName  FROM CodeType INNER JOIN"

            Query = Query & " Code ON CodeType.CodeTypeID = Code.CodeTypeID INNER JOIN"
            Query = Query & " Product ON Code.CodeID = Product.UnitID INNER JOIN"
            Query = Query & " ProductPlant ON Product.ProductID = ProductPlant.SemiProductID INNER JOIN"
            Query = Query & " ProductionOrder ON Product.ProductID = ProductionOrder.SemiProductID AND ProductPlant.PlantID = ProductionOrder.PlantID"
            Query = Query & " INNER JOIN Plant ON ProductionOrder.PlantID = Plant.PlantID"
            Query = Query & " inner join ProductionOrderStage on ProductionOrderStage.ProductionOrderID= ProductionOrder.ProductionOrderID"
            Query = Query & " inner join Bomstage on Bomstage.BomStageID =ProductionOrderStage.BomStageID "
            ' The derived table tmp finds the highest StageOrder of each BOM. Joining on it keeps
            ' only the order's last stage, so AvlQty reflects the final stage alone. If the BOM
            ' has stages 1, 2 and 3, only the stage 3 row survives.
            Query = Query + " inner join (Select BomID , MAX(StageOrder) as maxorder from BomStage group by BomID)tmp on tmp.BomID=ProductionOrder.BomID and tmp.MaxOrder=Bomstage.StageOrder "
            Query = Query & " WHERE  (CodeType.Name = 'Unit') AND "
            Query = Query & " ProductionOrder.ProductionOrderID= @BatchNo"

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With

            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "BatchDetails")
            End If

            ' Passes the open connection without a transaction. IsPackAvailable then runs its
            ' check on that connection, and Fill below works as before.
            If IsPackAvailable(tstrBatchNo, ObjConn) = True Then

                'Open the Pack Details

                Query = "SELECT  cast(ProductionOrder.ProductionOrderID as varchar(50)) as ProductionOrderID, cast(ProductionOrder.PlantID  as varchar(50)) as PlantID, ProductionOrder.BatchNo, cast(ProductionOrderProduct.ProductID  as varchar(50)) as ProductID,"
                ' The pack lines pair each ordered product with its ProductPack row for the
                ' order's semi product. A product without such a row is dropped by the INNER JOIN.
                Query = Query & " ProductionOrderProduct.PlanQuantity, ProductionOrderProduct.ActualQuantity, Code.Name AS CodeKaName, Product.Name As ProductName, Product.Code As ProductCode, cast(Product.UnitID  as varchar(50)) as UnitID, "
                Query = Query & " ProductPack.PackSize , ProductionOrderProduct.Remarks, ProductionOrderProduct.DocumentID  FROM  ProductionOrder INNER JOIN  ProductionOrderProduct ON ProductionOrder.ProductionOrderID = ProductionOrderProduct.ProductionOrderID INNER JOIN"
                Query = Query & " Product ON ProductionOrderProduct.ProductID = Product.ProductID INNER JOIN  Code ON Product.UnitID = Code.CodeID INNER JOIN"
                ' Only ProductionOrderProduct rows in status 'IssueEnd' are returned. Other pack
                ' rows of the order are left out even though IsPackAvailable counted them.
                Query = Query & " ProductPack ON Product.ProductID = ProductPack.ProductID   AND ProductionOrder.SemiProductID = ProductPack.SemiProductID WHERE (ProductionOrder.ProductionOrderID = @BatchNo) AND ProductionOrderProduct.Status in ('IssueEnd')"


                With MyCMD
                    .CommandType = CommandType.Text
                    .CommandText = Query
                    .Connection = ObjConn
                End With

                If Not IsNothing(MyCMD.Connection) Then
                    MyDA.SelectCommand = MyCMD
                    MyDA.Fill(objDataSet, "Pack")
                End If
            End If

            myDataSet = objDataSet

        Catch ex As System.Exception
            objDataSet = Nothing
            MyDA = Nothing
            MyCMD = Nothing
            Exception = ex
        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If

        ObjConn = Nothing
        myConnectionObject = Nothing

        If Not Exception Is Nothing Then
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If

        Exception = Nothing
        Return myDataSet

    End Function

    ''' <summary>
    ''' Tells whether a production order has any ProductionOrderProduct rows. The caller's
    ''' connection and transaction are passed through so that the check sees uncommitted rows
    ''' written earlier in the same transaction.
    ''' </summary>
    Private Function IsPackAvailable(ByVal strProductionOrderID As String, Optional ByVal ObjConn As SqlConnection = Nothing, Optional ByVal sqltrans As SqlTransaction = Nothing) As Boolean

        Dim Exception As System.Exception
        Dim IsPack As Boolean
        Dim DB As New dsMiscelleanous
        Dim Con As New DataBaseAccessSystem

        Dim Query As String
        Dim MyCMD As SqlCommand
        Dim MyDR As SqlDataReader = Nothing

        MyCMD = New SqlCommand
        Exception = Nothing

        Try

            ' The query only needs to know whether a row exists. HasRows answers that without
            ' reading the rows themselves.
            Query = "Select ProductionOrderProductID From ProductionOrderProduct where ProductionOrderID  = @ProductionOrderID"
            MyCMD.Parameters.AddWithValue("@ProductionOrderID", strProductionOrderID & "")

            If IsNothing(ObjConn) Then
                With MyCMD
                    .CommandType = CommandType.Text
                    .CommandText = Query
                    .Connection = ObjConn
                End With
                MyDR = MyCMD.ExecuteReader(CommandBehavior.Default)
            Else
                With MyCMD
                    .CommandType = CommandType.Text
                    .CommandText = Query
                    .Connection = ObjConn
                    .Transaction = sqltrans
                End With
                MyDR = MyCMD.ExecuteReader(CommandBehavior.Default)
            End If

            ' One row or many gives True; no rows gives False.
            If MyDR.HasRows = True Then
                IsPack = True
            Else
                IsPack = False
            End If

            MyDR.Close()

        Catch ex As System.Exception
            MyCMD = Nothing
            MyDR.Close()
            Exception = ex

        End Try

        If Not Exception Is Nothing Then
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If

        Exception = Nothing

        Return IsPack

    End Function


    ''' <summary>
    ''' Returns the output products that a BOM stage produces for one production order, limited to
    ''' stage rows where no equivalent quantity has been recorded yet. InsertData sets that column
    ''' for BPI, so once a stage is declared it drops out of this list.
    ''' </summary>
    Public Function GetBatchPack(ByVal tstrStageId As String, ByVal tstrBatchno As String) As DataSet

        ' Get the Pack details
        Dim ObjDS As New DataSet()
        Dim Query As String
        Dim Exception As System.Exception
        Dim MyDS As DataSet
        Dim MyDA As New SqlDataAdapter
        Dim MyCMD As New SqlCommand

        Dim myConnectionObject As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection = myConnectionObject.dbConnection


        Exception = Nothing
        Try
            'Get the product and Qty from the BOM Setup
            Query = "SELECT Cast(ProductionOrderStage.ProductID as varchar(50)) as ProductID, Product.Code, Product.Name, Code.Name AS UOM, ProductionOrderStage.ProductonQuantity,ISNULL(ProductionOrderStage.EquivalentQuantity, 0) AS EquivalentQuantity,BomStage.StageYeild"
            ' This uses nested join syntax: ProductionOrderStage, BomStageProduct and Product are
            ' joined first, and the trailing ON ties that group to BomStage. The product must
            ' match on both the stage row and the BOM output row.
            Query = Query & " FROM BomStage INNER JOIN ProductionOrderStage INNER JOIN"
            Query = Query & " BomStageProduct ON ProductionOrderStage.BomStageID = BomStageProduct.BomStageID INNER JOIN"
            ' Product must match both ProductionOrderStage and BomStageProduct, so a row appears
            ' only when the order stage's product is one of that stage's BOM products.
            Query = Query & " Product ON ProductionOrderStage.ProductID = Product.ProductID AND BomStageProduct.ProductID = Product.ProductID ON"
            Query = Query & " BomStage.BomStageID = BomStageProduct.BomStageID  INNER JOIN Code ON Product.UnitID = Code.CodeID"
            Query = Query & " WHERE     (BomStageProduct.MovementType = 'Output')"
            Query = Query & " and  BomStage.StageID=@StageID"
            ' Because of the IS NULL filter, ISNULL(EquivalentQuantity, 0) in the select list
            ' always yields 0 for the rows returned.
            Query = Query & " and ProductionOrderStage.ProductionOrderID=@BatchNo AND (ProductionOrderStage.EquivalentQuantity IS NULL)"

            MyCMD.Parameters.AddWithValue("@StageID", tstrStageId & "")
            MyCMD.Parameters.AddWithValue("@BatchNo", tstrBatchno & "")

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With

            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(ObjDS, "BatchPack")
            End If

            MyDS = ObjDS

        Catch ex As System.Exception
            ObjDS = Nothing
            MyDA = Nothing
            MyCMD = Nothing
            Exception = ex

        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If

        ObjConn = Nothing
        myConnectionObject = Nothing

        If Not Exception Is Nothing Then
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If

        Exception = Nothing

        Return MyDS

    End Function

    ''' <summary>
    ''' Fills "BomStage" with every order's stages in descending StageOrder, and "BalQty" with the
    ''' quantity still open per order, stage and product. It also adds product type and store type
    ''' lookups. FormTag "BPI" overrides the BalQty query that strProductID would otherwise choose.
    ''' </summary>
    Public Function GetBalanceQty(ByVal FormTag As String, Optional ByVal strProductID As String = "") As DataSet


        Dim objDataSet As New DataSet()
        Dim Query As String
        Dim Exception As System.Exception
        Dim myDataSet As DataSet

        Dim MyDA As New SqlDataAdapter
        Dim MyCMD As New SqlCommand

        Dim myConnectionObject As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection = myConnectionObject.dbConnection


        Exception = Nothing

        Try
            'Open the Balance Details in BMR
            Query = ""
            ' The highest StageOrder comes first, so a caller that scans for an order's rows meets
            ' its last stage before the earlier ones.
            Query = " SELECT cast(BomStage.BomStageID as varchar(50))as BomStageID, BomStage.StageOrder,cast(ProductionOrderStage.ProductionOrderID as varchar(50))as ProductionOrderID,"
            Query = Query & " cast(BomStage.StageID as varchar(50))as StageID FROM BomStage INNER JOIN"
            Query = Query & " ProductionOrderStage ON BomStage.BomStageID = ProductionOrderStage.BomStageID"
            Query = Query & " ORDER BY BomStage.StageOrder DESC"

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "BomStage")


            End If

            ' A product ID switches BalQty to pack-level balances. The ID's value is not used in
            ' the query, so the rows cover every order.
            If strProductID <> "" Then
                Query = ""
                ' BalanceQty is the planned packs minus the packs already made. For example,
                ' PlanQuantity 100 with ActualQuantity NULL gives 100, and PlanQuantity 100 with
                ' ActualQuantity 40 gives 60.
                Query = " SELECT cast(ProductionOrderStage.ProductionOrderID as varchar(50)) as ProductionOrderID,  ProductionOrderProduct.PlanQuantity,"
                Query = Query & " ProductionOrderProduct.ActualQuantity, ISNULL(ProductionOrderProduct.PlanQuantity, 0) -"
                Query = Query & " ISNULL(ProductionOrderProduct.ActualQuantity, 0) As BalanceQty,"
                Query = Query & " cast(ProductionOrderStage.BomStageID as varchar(50)) as BomStageID,cast(ProductionOrderProduct.ProductID as varchar(50)) as ProductID,"
                Query = Query & " cAST(ProductionOrderproduct.DocumentID as Varchar(50)) as DocumentID"
                Query = Query & " FROM ProductionOrderStage INNER JOIN ProductionOrder ON ProductionOrderStage.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
                Query = Query & " ProductionOrderProduct ON ProductionOrder.ProductionOrderID = ProductionOrderProduct.ProductionOrderID"


            Else
                Query = ""
                ' Without a product ID, the balance is stage-level: EquivalentQuantity minus the
                ' order's ActualProductionQty, with NULLs treated as 0.
                Query = " SELECT cast(ProductionOrderStage.ProductionOrderID as varchar(50)) as ProductionOrderID, ProductionOrderStage.EquivalentQuantity,"
                Query = Query & " ProductionOrder.ActualProductionQty, ISNULL(ProductionOrderStage.EquivalentQuantity, 0) -"
                Query = Query & " ISNULL(ProductionOrder.ActualProductionQty, 0) As BalanceQty,"
                Query = Query & " cast(ProductionOrderStage.BomStageID as varchar(50)) as BomStageID,cast(ProductionOrderProduct.ProductID as varchar(50)) as ProductID FROM ProductionOrderStage INNER JOIN"
                Query = Query & " ProductionOrder ON ProductionOrderStage.ProductionOrderID = ProductionOrder.ProductionOrderID"
            End If

            'Open the Balance Details in in BPI
            If FormTag = "BPI" Then
                Query = ""
                ' BPI balance is the stage's planned production minus the quantity already
                ' declared. For example, ProductonQuantity 500 and EquivalentQuantity 120 give
                ' 380, and a stage not yet declared keeps its full 500. This replaces whichever
                ' query was built just above.
                Query = "SELECT ProductionOrderStage.ProductonQuantity - ISNULL(ProductionOrderStage.EquivalentQuantity, 0) AS BalanceQty,"
                Query = Query & " cast(ProductionOrderStage.BomStageID as varchar(50)) as BomStageID,cast(ProductionOrderStage.ProductID as varchar(50)) as ProductID,"
                Query = Query & " cast(ProductionOrder.ProductionOrderID as varchar(50)) as ProductionOrderID "
                Query = Query & " FROM ProductionOrderStage INNER JOIN ProductionOrder ON ProductionOrderStage.ProductionOrderID = ProductionOrder.ProductionOrderID"

            End If

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "BalQty")


            End If
            'Open the Product Sub Type
            'ProductSubType
            Query = ""
            ' Maps each product to its product type code. The product types are matched by their
            ' codes rather than their names.
            Query = " SELECT ProductType.Code ,cast(Product.ProductID as varchar(50))as ProductID FROM Product"
            Query = Query & " INNER JOIN ProductType ON Product.ProductTypeID = ProductType.ProductTypeID"

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "ProdType")


            End If

            'Open the Store Type
            'StoreType
            Query = ""
            ' Maps each store to the code of its store type, using Store.Type as a code ID.
            Query = " SELECT Code.Code ,cast(Store.StoreID as varchar(50))as StoreID FROM Store INNER JOIN Code ON Store.Type = Code.CodeID"

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With
            If Not IsNothing(MyCMD.Connection) Then
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDataSet, "StoreType")


            End If


            myDataSet = objDataSet

        Catch ex As System.Exception
            objDataSet = Nothing
            MyDA = Nothing
            MyCMD = Nothing
            Exception = ex
        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If

        ObjConn = Nothing
        myConnectionObject = Nothing

        If Not Exception Is Nothing Then
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If

        Exception = Nothing
        Return myDataSet


    End Function

    ''' <summary>
    ''' Reads the StartDate of a production order. It falls back to the fixed value 12/30/1899 when
    ''' the order is not found or has no start date, so callers can test for that value instead of
    ''' handling Nothing.
    ''' </summary>
    Public Function GetProductionStartDate(ByVal strProductionOrderID As String) As Date

        Dim Exception As System.Exception
        Dim StartDate As Date
        Dim DB As New dsMiscelleanous
        Dim Con As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection = Con.dbConnection

        Dim Query As String
        Dim MyCMD As SqlCommand
        Dim MyDR As SqlDataReader = Nothing

        MyCMD = New SqlCommand
        Exception = Nothing

        Try

            Query = ""
            Query = Query & " Select ProductionOrderID, StartDate "
            Query = Query & " From ProductionOrder where ProductionOrderID  = @ProductionOrderID"

            MyCMD.Parameters.AddWithValue("@ProductionOrderID", strProductionOrderID & "")

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
            End With

            ' ExecuteReader needs an open connection. Unlike Fill, it does not open one itself, so
            ' this relies on the connection that dbConnection returns.
            MyDR = MyCMD.ExecuteReader(CommandBehavior.Default)

            If MyDR.HasRows = True Then
                Do While MyDR.Read
                    ' If several rows came back, the last one read would win. IIf evaluates both
                    ' branches, but reading StartDate on a DBNull row does not throw, so the
                    ' fallback is reached.
                    StartDate = IIf(IsDBNull(MyDR.Item("StartDate")), "12/30/1899", MyDR.Item("StartDate"))
                Loop
            Else
                ' No matching order also yields the fixed fallback date, the same as a NULL
                ' StartDate.
                StartDate = "12/30/1899"
            End If

            MyDR.Close()

        Catch ex As System.Exception
            MyCMD = Nothing
            MyDR.Close()
            Exception = ex

        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If

        ObjConn = Nothing
        Con = Nothing

        If Not Exception Is Nothing Then
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If

        Exception = Nothing

        Return StartDate
    End Function

    ''' <summary>
    ''' Saves one PTN inside a single transaction. It writes the Document and ProductionDocument
    ''' rows, then for each detail row it updates pack and stage progress, finds or creates the
    ''' ProductAr record, and inserts Stock and PTNData rows. After that it posts WIP consumption
    ''' and updates the order's yield and produced quantity. It returns a success message with the
    ''' new document number, or Nothing when it rolls back early. An e-mail goes out only after the
    ''' commit.
    ''' </summary>
    Public Function InsertData(ByVal DsInsert As DataSet, ByVal FormTag As String, ByVal StrEmailID As String, ByRef Errmsg As String) As String

        Dim MyDs As DataSet
        Dim StrSql As String
        Dim strResult As String = Nothing
        Dim strDocID As String
        Dim strDocNo As Double
        Dim i As Integer
        Dim ObjCon As New DataBaseAccessSystem
        Dim Exception As System.Exception
        Dim ObjConn As SqlConnection = ObjCon.dbConnection
        Dim DB As New dsMiscelleanous
        Dim sqltrans As SqlTransaction
        Dim MyCMd As SqlCommand
        Dim MyDR As SqlDataReader = Nothing
        Dim TotalQuantity As Double
        Dim TypeID As String = Nothing
        Dim strStockID As String
        Dim strArID As String
        Dim strReturn As String
        Dim StrEmail As String
        Dim strDocType As String
        Dim objBMRPropose As dsBMRPropose
        MyCMd = New SqlCommand
        ' The transaction starts before the Try, so the connection from dbConnection must already
        ' be open, and an error here escapes without the cleanup below.
        sqltrans = ObjConn.BeginTransaction()
        Exception = Nothing
        MyDs = New DataSet
        Try

            ' The new document ID is created in the transaction and reused below for the
            ' ProductionDocument, Stock and PTNData rows, so they all point at this Document.
            strDocID = DB.GetNewID(ObjConn, sqltrans)

            StrSql = ""

            ' The document number comes from the company, location, year, document date and the
            ' fixed type "PTN". It is a Double, and is concatenated as a number into the INSERT
            ' and the result message.
            strDocNo = DB.Get_Doc_ID(ObjConn, sqltrans, DsInsert.Tables("Document").Rows(0).Item("CompanyID"), DsInsert.Tables("Document").Rows(0).Item("LocationID"), "PTN", DsInsert.Tables("Document").Rows(0).Item("YearID"), DsInsert.Tables("Document").Rows(0).Item("DocumentDate"), "", "", "")

            'update the Document Table
            If FormTag = "BPI" Then
                StrSql = ""
                ' For BPI, the order moves to 'Prdn' and its StartDate is taken from the first
                ' detail row. The "StartDate is null" condition means an order that already has a
                ' start date is never changed, although the status update is skipped with it.
                StrSql += " Update ProductionOrder Set StatusProduction = 'Prdn' "
                StrSql += " ,StartDate='" & CDate(DsInsert.Tables("Details").Rows(0).Item("StartDate")).ToString("MM/dd/yyyy") & "'"
                StrSql += " Where ProductionOrderID = @ProductionOrderID and StartDate is null"
                MyCMd.Parameters.Clear()
                MyCMd.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "")
                With MyCMd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = StrSql
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With
            End If


            'update the Document Table
            StrSql = ""
            StrSql += " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [YearID], [DocumentType], [BookID], [DocumentDate], [DocumentNumber],"
            StrSql += " [CurrencyID], [ExchangeRate], [Remarks], [PreparedBy], [PreparedDate])"
            ' The generated IDs and the formatted dates are put into the SQL text as literals.
            ' Values that come from the caller go in as parameters.
            StrSql += " Values ('" & strDocID
            StrSql += "',@CompanyID"
            StrSql += ",@LocationID"
            StrSql += ",@YearID"
            StrSql += ",'PTN'"
            StrSql += ",Null"
            StrSql += ",'" & CDate(DsInsert.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy")
            ' strDocNo is numeric, so it is written without quotes.
            StrSql += "'," & strDocNo
            StrSql += ",@CurrencyID"
            StrSql += ",1"
            StrSql += ",Null"
            StrSql += ", @PreparedBy"
            ' PreparedDate uses LoginDate from the Document table, not the document date. Both
            ' dates are written as MM/dd/yyyy text.
            StrSql += ", '" & CDate(DsInsert.Tables("Document").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") & "'"
            StrSql += " )"

            MyCMd.Parameters.Clear()
            MyCMd.Parameters.AddWithValue("@CompanyID", DsInsert.Tables("Document").Rows(0).Item("CompanyID") & "")
            MyCMd.Parameters.AddWithValue("@LocationID", DsInsert.Tables("Document").Rows(0).Item("LocationID") & "")
            MyCMd.Parameters.AddWithValue("@YearID", DsInsert.Tables("Document").Rows(0).Item("YearID") & "")
            MyCMd.Parameters.AddWithValue("@CurrencyID", DsInsert.Tables("Document").Rows(0).Item("CurrencyID") & "")
            MyCMd.Parameters.AddWithValue("@PreparedBy", DsInsert.Tables("Document").Rows(0).Item("UserName") & "")


            With MyCMd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With

            'Get The Code ID For PTN
            StrSql = " Select cast(CodeID as varchar(50))as CodeID from Code Where Code = 'PTN'"
            ' No Transaction is set here, but MyCMd still holds the transaction from the earlier
            ' With block, so this read runs inside it as SQL Server requires.
            With MyCMd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConn
                MyDR = MyCMd.ExecuteReader(CommandBehavior.Default)
            End With

            ' Looks up the Code row whose code is 'PTN'. With several matches, the last one read
            ' becomes TypeID.
            If MyDR.HasRows = True Then
                Do While MyDR.Read
                    TypeID = MyDR.Item("CodeID")
                Loop
            Else
                ' Without a 'PTN' code the whole save is undone. EndExit then returns strResult,
                ' which is still Nothing, so callers must treat Nothing as "not saved".
                MyDR.Close()
                sqltrans.Rollback()
                GoTo EndExit
            End If
            MyDR.Close()

            'Update ProductionDocument
            StrSql = ""
            ' FromStoreID is always NULL and Status is always 'Updated'. The target store, plant,
            ' product, order and EOPANO come from the first "Hdr" row.
            StrSql += " INSERT INTO [ProductionDocument]([ProductionDocumentID], [DocumentID], [TypeID], [FromStoreID], [ToStoreID], [PlantID], [ProductID], [ProductionOrderID], [EOPANO], [Status])"
            StrSql += " Values ('" & DB.GetNewID(ObjConn, sqltrans)
            StrSql += "','" & strDocID
            StrSql += "','" & TypeID
            StrSql += "',Null"
            StrSql += ",@ToStoreID"
            StrSql += ",@PlantID"
            StrSql += ",@ProductID"
            StrSql += ",@ProductionOrderID"
            StrSql += ",@EOPANO"
            StrSql += ",'Updated')"

            MyCMd.Parameters.Clear()
            MyCMd.Parameters.AddWithValue("@ToStoreID", DsInsert.Tables("Hdr").Rows(0).Item("ToStoreID") & "")
            MyCMd.Parameters.AddWithValue("@PlantID", DsInsert.Tables("Hdr").Rows(0).Item("PlantID") & "")
            MyCMd.Parameters.AddWithValue("@ProductID", DsInsert.Tables("Hdr").Rows(0).Item("ProductID") & "")
            MyCMd.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "")
            MyCMd.Parameters.AddWithValue("@EOPANO", DsInsert.Tables("Hdr").Rows(0).Item("EOPANO") & "")

            With MyCMd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            'update the Details -------------------------------------------
            If DsInsert.Tables("Details").Rows.Count > 0 Then
                ' Each detail row is one product line of the transfer. Every statement in the loop
                ' runs on the same transaction, so a failure on any row rolls back all rows and
                ' the header.
                For i = 0 To DsInsert.Tables("Details").Rows.Count - 1
                    'Update ProductionOrderProduct
                    If IsPackAvailable(DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID"), ObjConn, sqltrans) = True Then
                        ' Runs only when the order has pack rows. It adds the row's NoOfPacks to
                        ' ActualQuantity of the matching pack line; BPRID identifies that line's
                        ' document. For example, ActualQuantity NULL and NoOfPacks 12 give 12, and
                        ' a later PTN of 8 gives 20.
                        StrSql = ""
                        StrSql += " Update ProductionOrderProduct Set "
                        ' Val turns the NoOfPacks value into a number for the SQL text; text that
                        ' is not a number gives 0, so the update then adds nothing.
                        StrSql += " ActualQuantity = isnull(ActualQuantity,0) + " & Val(DsInsert.Tables("Details").Rows(i).Item("NoOfPacks"))
                        StrSql += " Where ProductionOrderID = @ProductionOrderID And "
                        StrSql += " ProductID = @ProductID"
                        StrSql += " AND DocumentID=@DocumentID"
                        MyCMd.Parameters.Clear()
                        MyCMd.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "")
                        MyCMd.Parameters.AddWithValue("@ProductID", DsInsert.Tables("Details").Rows(i).Item("ProductID") & "")
                        MyCMd.Parameters.AddWithValue("@DocumentID", DsInsert.Tables("Details").Rows(i).Item("BPRID") & "")
                        With MyCMd
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = sqltrans
                            .ExecuteNonQuery()
                        End With
                    End If
                    ' BPI declares the stage for this product. EquivalentQuantity is set, not
                    ' incremented, to this row's NoOfPacks, and the status becomes 'Declared',
                    ' which also removes the stage from GetBatchPack's results.
                    If FormTag = "BPI" Then

                        StrSql = ""
                        StrSql += " Update ProductionOrderStage Set "
                        ' This is an assignment, so a second BPI transfer for the same order and
                        ' product replaces the earlier quantity instead of adding to it.
                        StrSql += " EquivalentQuantity = " & Val(DsInsert.Tables("Details").Rows(i).Item("NoOfPacks"))
                        StrSql += " ,Status = 'Declared' "
                        StrSql += " ,StartDate = '" & CDate(DsInsert.Tables("Details").Rows(i).Item("StartDate")).ToString("MM/dd/yyyy") & "'"
                        StrSql += " ,EndDate = '" & CDate(DsInsert.Tables("Details").Rows(i).Item("EndDate")).ToString("MM/dd/yyyy") & "'"
                        StrSql += " Where ProductionOrderID = @ProductionOrderID"
                        StrSql += " And productid = @ProductID"
                        MyCMd.Parameters.Clear()
                        MyCMd.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "")
                        MyCMd.Parameters.AddWithValue("@ProductID", DsInsert.Tables("Details").Rows(i).Item("ProductID") & "")
                        With MyCMd
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = sqltrans
                            .ExecuteNonQuery()
                        End With
                    End If
                    ' The batch number acts as the ArNumber, so the lookup finds a ProductAr
                    ' record for this batch, product and target store. The manufacturing and
                    ' expiry dates of the order are loaded once per row for the insert below.
                    strArID = GetArID(ObjConn, sqltrans, DsInsert.Tables("Hdr").Rows(0).Item("BatchNo"), DsInsert.Tables("Details").Rows(i).Item("ProductID"), DsInsert.Tables("Hdr").Rows(0).Item("ToStoreID"))
                    MyDs = GetMfgExpDate(ObjConn, sqltrans, DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID"))
                    ' A new ProductAr record is created only when none exists for this batch,
                    ' product and store. Its ArNumber and BatchNo are both the batch number, which
                    ' keeps the GetArID lookup able to find it next time.
                    If strArID = "" Then

                        strArID = DB.GetNewID(ObjConn, sqltrans)
                        StrSql = ""
                        StrSql += " INSERT INTO [ProductAr]([ProductArID], [LocationID], [ProductID], "
                        StrSql += " [StandardID], [StoreID], [ArNumber],[BatchNo], [ArDate], [ApprovedDate], "
                        StrSql += " [ApprovedQty], [LandedRate], [ExpiryDate], [SamplingQty], "
                        StrSql += " [AllocatedQty], [WipQty], [ReserveQty], [Status],[MfgDate])"
                        MyCMd.Parameters.Clear()
                        StrSql += " Values ("
                        StrSql += "'" & strArID
                        StrSql += "',@LocationID"
                        StrSql += ",@ProductID"
                        ' A pharmacopoeia group is written as the StandardID only for BPI rows
                        ' with a non-empty PhGroup; every other case stores NULL.
                        If FormTag = "BPI" And DsInsert.Tables("Details").Rows(i).Item("PhGroup") <> "" Then
                            StrSql += ",@StandardID"
                            MyCMd.Parameters.AddWithValue("@StandardID", DsInsert.Tables("Details").Rows(i).Item("PhGroup") & "")
                        Else
                            StrSql += ",Null"
                        End If
                        StrSql += ",@StoreID"
                        StrSql += ",@BatchNo"
                        StrSql += ",@BatchNo"
                        MyCMd.Parameters.AddWithValue("@LocationID", DsInsert.Tables("Document").Rows(0).Item("LocationID") & "")
                        MyCMd.Parameters.AddWithValue("@ProductID", DsInsert.Tables("Details").Rows(i).Item("ProductID") & "")
                        MyCMd.Parameters.AddWithValue("@StoreID", DsInsert.Tables("Hdr").Rows(0).Item("ToStoreID") & "")
                        MyCMd.Parameters.AddWithValue("@BatchNo", DsInsert.Tables("Hdr").Rows(0).Item("BatchNo") & "")
                        StrSql += ",'" & CDate(DsInsert.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy")
                        StrSql += "','" & CDate(DsInsert.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy")
                        StrSql += "' ,0 "
                        ' The landed rate is the product's Price, or 0 when it is missing. It goes
                        ' into the SQL text as a plain number.
                        StrSql += ", " & GetLandedRate(ObjConn, sqltrans, DsInsert.Tables("Details").Rows(i).Item("ProductID"))
                        ' Row 0 of tbMfgExp is read without a row count check, so the production
                        ' order must exist for this to succeed. NULL dates are written as NULL.
                        If Not IsDBNull(MyDs.Tables("tbMfgExp").Rows(0).Item("ExpiryDate")) Then
                            StrSql += ",'" & Format(MyDs.Tables("tbMfgExp").Rows(0).Item("ExpiryDate"), "MM/dd/yyyy") & "'"
                        Else
                            StrSql += ",NULL"
                        End If
                        StrSql += ",0"
                        StrSql += ",0"
                        StrSql += ",0"
                        StrSql += ",0"
                        StrSql += ",'NEW'"
                        If Not IsDBNull(MyDs.Tables("tbMfgExp").Rows(0).Item("ManufacturingDate")) Then
                            StrSql += ",'" & Format(MyDs.Tables("tbMfgExp").Rows(0).Item("ManufacturingDate"), "MM/dd/yyyy") & "'"
                        Else
                            StrSql += ",NULL"
                        End If
                        StrSql += " )"
                        With MyCMd
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = sqltrans
                            .ExecuteNonQuery()
                        End With


                    End If

                    'Update The Stock Table Table
                    'Insert Statement for Stock-------------------------------------------

                    strStockID = DB.GetNewID(ObjConn, sqltrans)
                    ' Every detail row gets a new Stock receipt. Source is 'P', the cost is 1, the
                    ' status is 'NEW', IsPosted is 0, and the quantity coming in is NoOfPacks into
                    ' the header's target store.
                    StrSql = ""
                    StrSql += " Insert Into Stock (StockID, DocumentID, ProductID, StandardID, ProductArID, Batch, StoreID, AccountID, InQuantity, Outquantity, "
                    StrSql += " Source, Cost, ReasonID, Status, IsPosted) "
                    MyCMd.Parameters.Clear()
                    StrSql += " Values ("
                    StrSql += "'" & strStockID
                    StrSql += "','" & strDocID
                    StrSql += "',@ProductID"
                    If FormTag = "BPI" And DsInsert.Tables("Details").Rows(i).Item("PhGroup") <> "" Then
                        StrSql += ",@StandardID"
                        MyCMd.Parameters.AddWithValue("@StandardID", DsInsert.Tables("Details").Rows(i).Item("PhGroup") & "")
                    Else
                        StrSql += ",Null"
                    End If
                    ' Stock links to the ProductAr record found or created above, so both carry
                    ' the same batch and store.
                    StrSql += ", '" & strArID
                    StrSql += "',@Batch"
                    StrSql += ",@StoreID"
                    StrSql += ",@AccountID"
                    StrSql += ",@InQuantity"
                    MyCMd.Parameters.AddWithValue("@ProductID", DsInsert.Tables("Details").Rows(i).Item("ProductID") & "")
                    MyCMd.Parameters.AddWithValue("@Batch", DsInsert.Tables("Hdr").Rows(0).Item("BatchNo") & "")
                    MyCMd.Parameters.AddWithValue("@StoreID", DsInsert.Tables("Hdr").Rows(0).Item("ToStoreID") & "")
                    ' AccountID is filled with the document's LocationID.
                    MyCMd.Parameters.AddWithValue("@AccountID", DsInsert.Tables("Document").Rows(0).Item("LocationID") & "")
                    ' This parameter takes NoOfPacks as it stands, without Val, so the column's
                    ' type is inferred from the value in the DataSet.
                    MyCMd.Parameters.AddWithValue("@InQuantity", DsInsert.Tables("Details").Rows(i).Item("NoOfPacks"))
                    StrSql += ",0"            'Out Quantity
                    StrSql += ",'P'"   'Source
                    StrSql += ",1"
                    StrSql += ",Null"
                    StrSql += ",'NEW'"
                    StrSql += ",0"
                    StrSql += ")"
                    With MyCMd
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With

                    'Update The PTN Details Table
                    StrSql = ""
                    ' PTNData ties the document, the Stock row just inserted, the PTN type and the
                    ' product together. The detail queries in OpenPTN rely on this link to pair
                    ' each stock line with its type and quantity.
                    StrSql += " Insert Into PTNData (PTNDataID, DocumentID, StockID, PTNTypeID, ProductID, Quantity) "
                    StrSql += " Values ("
                    StrSql += "'" & DB.GetNewID(ObjConn, sqltrans)
                    StrSql += "','" & strDocID
                    StrSql += "','" & strStockID
                    StrSql += "',@PtnTypeID"
                    StrSql += ",@ProductID"
                    StrSql += ",@Quantity"
                    StrSql += ")"
                    MyCMd.Parameters.Clear()
                    MyCMd.Parameters.AddWithValue("@PtnTypeID", DsInsert.Tables("Details").Rows(i).Item("PtnTypeID") & "")
                    MyCMd.Parameters.AddWithValue("@ProductID", DsInsert.Tables("Details").Rows(i).Item("ProductID") & "")
                    ' The PTNData quantity is NoOfPacks, while the running TotalQuantity below
                    ' adds the separate TotalQty column. The yield calculation uses the total, not
                    ' the pack count.
                    MyCMd.Parameters.AddWithValue("@Quantity", DsInsert.Tables("Details").Rows(i).Item("NoOfPacks"))
                    With MyCMd
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With

                    'Collect Total Qty
                    TotalQuantity = Val(DsInsert.Tables("Details").Rows(i).Item("TotalQty")) + TotalQuantity
                Next
            End If

            'update wip item 
            If FormTag = "BMR" Then
                ' BMR consumes allocated material into WIP; other forms use the BPI stage logic.
                ' An empty return rolls back the whole document.
                strReturn = UpdateWipItem(ObjConn, sqltrans, DsInsert)
                If strReturn = "" Then
                    sqltrans.Rollback()
                    GoTo EndExit
                End If
            Else
                strReturn = UpdateWipItemBPI(ObjConn, sqltrans, DsInsert)
                If strReturn = "" Then
                    sqltrans.Rollback()
                    GoTo EndExit
                End If
            End If
            StrSql = ""
            StrSql += " Update ProductionOrder Set "
            ' ActualYeild is (BatchesSizeTag + TotalQuantity) / (UOMTag × BatchesSize) × 100,
            ' rounded to 2 places. For example, BatchesSizeTag 200, TotalQuantity 300, UOMTag 1
            ' and BatchesSize 1000 give 500 / 1000 × 100 = 50.00. A zero divisor makes the
            ' division produce a non-finite Double.
            StrSql += " ActualYeild = " & Math.Round((((Val(DsInsert.Tables("Hdr").Rows(0).Item("BatchesSizeTag"))) + (Val(TotalQuantity))) / ((Val(DsInsert.Tables("Hdr").Rows(0).Item("UOMTag"))) * (Val(DsInsert.Tables("Hdr").Rows(0).Item("BatchesSize"))))) * 100, 2)
            ' The produced quantity accumulates across PTNs. For example, 300 already recorded
            ' plus 150 from this document gives 450.
            StrSql += ", ActualProductionQty = ISNULL(ActualProductionQty,0) + " & Val(TotalQuantity)
            StrSql += " Where ProductionOrderID = @ProductionOrderID"
            MyCMd.Parameters.Clear()
            MyCMd.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "")
            With MyCMd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With

            ' The flag is read inside the transaction, because MyCMd still holds it. A value such
            ' as "True" or "False" converts through CBool below.
            StrSql = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
            With MyCMd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                StrEmail = .ExecuteScalar()
            End With
            ' Committing comes before the e-mail, so the saved document no longer depends on
            ' whether the mail step succeeds.
            sqltrans.Commit()
            strResult = "PTN No: " & strDocNo & " Inserted Successfully"

            strDocType = "PTN"
            ' The e-mail is sent for the new document ID when the parameter is on. Errmsg is
            ' passed ByRef so the caller can receive any message that Email sets.
            If CBool(StrEmail) Then
                objBMRPropose = New dsBMRPropose
                objBMRPropose.Email(strDocID, StrEmailID, strDocType, Errmsg)
            End If
        Catch ex As System.Exception
            ' Any failure rolls back all writes of this call, and the exception is rethrown as an
            ' ApplicationException after the connection is closed.
            strResult = "ERROR : " & ex.Message
            sqltrans.Rollback()
            MyCMd = Nothing
            MyDR.Close()
            Exception = ex
        End Try
' Both the early rollbacks and the normal path arrive here, so the connection is closed however
' the method ends.
EndExit:
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        ObjCon = Nothing
        If Not Exception Is Nothing Then
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If
        Exception = Nothing
        Return strResult
    End Function

    ''' <summary>
    ''' Loads the ManufacturingDate and ExpiryDate of one production order into the table "tbMfgExp"
    ''' inside the caller's transaction. The table is empty when the order does not exist.
    ''' </summary>
    Private Function GetMfgExpDate(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal strProductionOrderID As String) As DataSet

        Dim srtQry As String

        Dim objDS As DataSet
        Dim MyDS As DataSet = Nothing
        Dim DB As New dsMiscelleanous

        Dim MyCMD As SqlCommand
        Dim MyDR As SqlDataReader = Nothing
        Dim MyDA As SqlDataAdapter
        Dim Exp As System.Exception

        MyCMD = New SqlCommand
        MyDA = New SqlDataAdapter
        Exp = Nothing
        objDS = New DataSet()

        Try

            ' The command carries the caller's transaction, which SQL Server requires while that
            ' transaction is open on the connection.
            srtQry = " select ProductionOrderID,ManufacturingDate,ExpiryDate from productionorder where ProductionOrderID = @ProductionOrderID"

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = srtQry
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.AddWithValue("@ProductionOrderID", strProductionOrderID & "")
                MyDA.SelectCommand = MyCMD
                MyDA.Fill(objDS, "tbMfgExp")
            End With

            MyDS = objDS
            objDS = Nothing

        Catch ex As System.Exception
            MyCMD = Nothing
            Exp = ex
            objDS = Nothing
        End Try

        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If

        Exp = Nothing

        Return MyDS
    End Function

    ''' <summary>
    ''' Finds the ProductAr record for a product, an AR number and a store within the caller's
    ''' transaction. It returns "" when none exists or the ID is NULL, and InsertData takes "" as
    ''' the signal to create one.
    ''' </summary>
    Private Function GetArID(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal strArNo As String, ByVal strProductID As String, ByVal strStoreID As String) As String

        Dim Exception As System.Exception
        Dim strArID As String = Nothing
        Dim DB As New dsMiscelleanous

        Dim Query As String
        Dim MyCMD As SqlCommand
        Dim MyDR As SqlDataReader = Nothing

        MyCMD = New SqlCommand
        Exception = Nothing

        Try

            ' All three keys must match. The same batch received into a different store gets its
            ' own ProductAr record.
            Query = " Select cast(ProductArID as varchar(50)) as ProductArID From ProductAr where ProductID = @ProductID and ArNumber = @ArNumber and StoreID = @StoreID"

            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.AddWithValue("@ProductID", strProductID & "")
                .Parameters.AddWithValue("@ArNumber", strArNo & "")
                .Parameters.AddWithValue("@StoreID", strStoreID & "")
                MyDR = MyCMD.ExecuteReader(CommandBehavior.Default)

            End With


            If MyDR.HasRows = True Then
                Do While MyDR.Read
                    ' If several records matched, the last one read is returned.
                    strArID = IIf(IsDBNull(MyDR.Item("ProductArID")), "", MyDR.Item("ProductArID"))
                Loop
            Else
                strArID = ""
            End If

            MyDR.Close()

        Catch ex As System.Exception
            MyCMD = Nothing
            MyDR.Close()
            Exception = ex

        End Try

        If Not Exception Is Nothing Then
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If

        Exception = Nothing

        Return strArID

    End Function

    ''' <summary>
    ''' Returns the product's Price as its landed rate. A missing product or a NULL price gives 0,
    ''' so the ProductAr insert always receives a number.
    ''' </summary>
    Private Function GetLandedRate(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal strProductID As String) As Double

        Dim Exception As System.Exception
        Dim dblLanded As Double
        Dim DB As New dsMiscelleanous

        Dim Query As String
        Dim MyCMD As SqlCommand
        Dim MyDR As SqlDataReader = Nothing

        MyCMD = New SqlCommand
        Exception = Nothing

        Try
            Query = " Select ProductID, Price From Product where ProductID = @ProductID"
            With MyCMD
                .CommandType = CommandType.Text
                .CommandText = Query
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.AddWithValue("@ProductID", strProductID & "")
                MyDR = MyCMD.ExecuteReader(CommandBehavior.Default)
            End With

            If MyDR.HasRows = True Then
                Do While MyDR.Read
                    ' The last row read wins. With ProductID matched, normally one row is
                    ' returned.
                    dblLanded = IIf(IsDBNull(MyDR.Item("Price")), 0, MyDR.Item("Price"))
                Loop
            Else
                dblLanded = 0.0
            End If

            MyDR.Close()

        Catch ex As System.Exception
            MyCMD = Nothing
            MyDR.Close()
            Exception = ex

        End Try

        If Not Exception Is Nothing Then
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If

        Exception = Nothing

        Return dblLanded
    End Function

    ''' <summary>
    ''' For BMR, records material consumption into StockWip for each detail row that has a non-zero
    ''' TotalQty and belongs to an order with pack rows. It finds the BOM stages of the pack line's
    ''' product, scales each allocated quantity by the packs made against the packs planned, and
    ''' writes one StockWip row per allocation. It returns "SUCCESSFUL" when every row is processed.
    ''' </summary>
    Private Function UpdateWipItem(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal DsInsert As DataSet) As String

        Dim MyDs, MyDsSto, mydatasetpost As DataSet
        Dim Exp As System.Exception
        Exp = Nothing
        Dim i, j As Integer
        Dim DB As New dsMiscelleanous

        mydatasetpost = New DataSet()
        MyDs = New DataSet
        MyDsSto = New DataSet
        Dim MyDA As New SqlDataAdapter
        Dim MyCMD As New SqlCommand
        Dim strSql, strBomStage, strPlantID, strNewID As String
        Try

            For i = 0 To DsInsert.Tables("Details").Rows.Count - 1
                ' A row counts only when TotalQty is non-empty and numerically non-zero; "0" or
                ' text that is not a number skips it.
                If DsInsert.Tables("Details").Rows(i).Item("TotalQty") <> "" _
                    And Val(DsInsert.Tables("Details").Rows(i).Item("TotalQty")) <> 0 Then
                    ' Pack rows are checked within the transaction, so pack lines written earlier
                    ' in it are visible.
                    If IsPackAvailable(DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID"), ObjConn, sqltrans) = True Then
                        MyCMD.Parameters.Clear()
                        MyCMD.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "")
                        MyCMD.Parameters.AddWithValue("@ProductID", DsInsert.Tables("Details").Rows(i).Item("ProductID") & "")
                        MyCMD.Parameters.AddWithValue("@DocumentID", DsInsert.Tables("Details").Rows(i).Item("BprID") & "")
                        strSql = ""
                        ' Finds the stages of the BOM whose product is this pack line's product,
                        ' limited to the line with the given order, product and BPR document.
                        strSql = " SELECT cast(BomStage.BomStageID as varchar(50)) as BomStageID "
                        strSql = strSql & " FROM BomStage INNER JOIN"
                        strSql = strSql & " Bom ON BomStage.BomID = Bom.BomID INNER JOIN"
                        strSql = strSql & " ProductionOrderProduct ON Bom.ProductID = ProductionOrderProduct.ProductID"
                        strSql = strSql & " WHERE (ProductionOrderProduct.ProductionOrderID = @ProductionOrderID) and "
                        strSql = strSql & " (ProductionOrderProduct.ProductID = @ProductID)  "
                        strSql = strSql & " AND (ProductionOrderProduct.documentID=@DocumentID)  "
                        With MyCMD
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = ObjConn
                            .Transaction = sqltrans
                        End With

                        ' Fill adds rows to an existing table. Clearing it first keeps the stages
                        ' of the previous detail row from mixing into this row's list.
                        If MyDsSto.Tables.Contains("BomStage") = True Then
                            If MyDsSto.Tables("BomStage").Rows.Count > 0 Then
                                MyDsSto.Tables("BomStage").Clear()
                            End If
                        End If

                        If Not IsNothing(MyCMD.Connection) Then
                            MyDA.SelectCommand = MyCMD
                            MyDA.Fill(MyDsSto, "BomStage")
                        End If

                        strSql = ""
                        strSql = " Select plantID from ProductionOrder "
                        strSql = strSql & " WHERE (ProductionOrder.ProductionOrderID = @ProductionOrderID)"


                        With MyCMD
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = ObjConn
                            .Transaction = sqltrans
                        End With
                        ' The order's plant ID is read once per row and copied into each StockWip
                        ' row below. A missing order would leave ExecuteScalar returning Nothing,
                        ' and ToString on that fails.
                        strPlantID = MyCMD.ExecuteScalar.ToString

                        strBomStage = ""
                        ' Builds a quoted list for the IN clause. Stage IDs "a" and "b" give "'a',
                        ' 'b', " before trimming.
                        For j = 0 To MyDsSto.Tables("BomStage").Rows.Count - 1
                            strBomStage = strBomStage & "'" & MyDsSto.Tables("BomStage").Rows(j).Item("BomStageID") & "', "
                        Next
                        If strBomStage <> "" Then
                            ' Trim drops the trailing space, and LSet to Len − 2 cuts the last
                            ' comma. For example, "'a', 'b', " (10 characters) becomes "'a', 'b'"
                            ' (8 characters). No stages means no WIP rows for this detail.
                            strBomStage = LSet(Trim(strBomStage), Len(strBomStage) - 2)

                            ' The scaling factor NoOfPacks / PlannedQty is worked out in VB and
                            ' written into the SQL as a literal. For example, 50 packs made of 200
                            ' planned gives 0.25, so an allocation with BomQuantity 40 yields
                            ' InQty 10. AllocatedQuantity is used only when BomQuantity is NULL.
                            strSql = " Select DocumentID,ProductionOrderID ,BomStageID, ProductID, ProductArID,isnull(BomQuantity, AllocatedQuantity)* " & Val(DsInsert.Tables("Details").Rows(i).Item("NoOfPacks")) / Val(DsInsert.Tables("Details").Rows(i).Item("PlannedQty")) & " as InQty,0 as  OutQuantity, 'Updated' as Status"
                            strSql = strSql & " from ProductionOrderAllocation "
                            strSql = strSql & " WHERE (ProductionOrderID = @ProductionOrderID) AND "
                            ' Only allocations with a positive AllocatedQuantity, for the listed
                            ' stages and the same BPR document, are consumed.
                            strSql = strSql & " (isnull(AllocatedQuantity,0) > 0) AND (BomStageID in(" & strBomStage & "))"
                            strSql = strSql & " AND (ProductionOrderAllocation.documentID=@DocumentID)  "

                            With MyCMD
                                .CommandType = CommandType.Text
                                .CommandText = strSql
                                .Connection = ObjConn
                                .Transaction = sqltrans
                            End With

                            ' StockWip is cleared before each Fill for the same reason as
                            ' BomStage: the rows of one detail row must not carry over to the
                            ' next.
                            If MyDs.Tables.Contains("StockWip") = True Then
                                If MyDs.Tables("StockWip").Rows.Count > 0 Then
                                    MyDs.Tables("StockWip").Clear()
                                End If
                            End If

                            If Not IsNothing(MyCMD.Connection) Then
                                MyDA.SelectCommand = MyCMD
                                MyDA.Fill(MyDs, "StockWip")
                            End If

                            For j = 0 To MyDs.Tables("StockWip").Rows.Count - 1

                                strNewID = DB.GetNewID(ObjConn, sqltrans)
                                strSql = ""
                                ' Each WIP row is written with InQuantity 0 and OutQuantity set to
                                ' the scaled quantity, under source 'O'. The consumption is
                                ' therefore recorded as outgoing WIP, and REfdocID repeats the
                                ' allocation's DocumentID.
                                strSql += " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID],"
                                strSql += " [ProductionOrderID], [BomStageID], [ProductID], [ProductArID],"
                                strSql += " [Source], [InQuantity], [OutQuantity], [Status], [REfdocID]) "
                                strSql += " VALUES( "
                                strSql += " '" & strNewID & "', "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("DocumentID").ToString & "', "
                                strSql += " '" & strPlantID & "', "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("ProductionOrderID").ToString & "', "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("BomStageID").ToString & "', "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("ProductID").ToString() & "', "
                                strSql += " " & IIf(IsDBNull(MyDs.Tables("StockWip").Rows(j).Item("ProductArID")), "NULL", "'" & MyDs.Tables("StockWip").Rows(j).Item("ProductArID").ToString() & "'") & ", "
                                strSql += " 'O', "
                                strSql += " 0, "
                                ' InQty goes into the text unquoted as a number. With a NULL
                                ' allocation quantity, the computed value is NULL and the text
                                ' holds nothing in that position.
                                strSql += " " & MyDs.Tables("StockWip").Rows(j).Item("InQty") & ", "
                                strSql += " 'Updated','" & MyDs.Tables("StockWip").Rows(j).Item("DocumentID").ToString & "' ) "

                                With MyCMD
                                    .Connection = ObjConn
                                    .CommandType = CommandType.Text
                                    .CommandText = strSql
                                    .Transaction = sqltrans
                                    .ExecuteNonQuery()
                                End With
                            Next
                        End If
                    End If
                End If
            Next
            ' Assigning to the function name sets the return value; the method ends after the
            ' exception check below.
            UpdateWipItem = "SUCCESSFUL"
        Catch ex As System.Exception
            UpdateWipItem = ""
            Exp = ex
        End Try

        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If

        Exp = Nothing
    End Function
    ''' <summary>
    ''' For BPI, moves material forward between stages in StockWip. For each detail row with a
    ''' non-zero TotalQty, it works out the share of the stage that was declared, finds the stages
    ''' of that product on the order, and checks that nothing has yet been taken out of them. Only
    ''' then does it copy scaled WIP rows out as outgoing quantity. It returns "SUCCESSFUL" when the
    ''' loop completes.
    ''' </summary>
    Private Function UpdateWipItemBPI(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal DsInsert As DataSet) As String
        Dim MyDs, MyDsSto, mydatasetpost As DataSet
        Dim Exp As System.Exception
        Dim i, j As Integer
        Dim DB As New dsMiscelleanous

        mydatasetpost = New DataSet()
        MyDs = New DataSet
        MyDsSto = New DataSet
        Dim MyDA As New SqlDataAdapter
        Dim MyCMD As New SqlCommand

        Dim strSql, strBomStage, strNewID As String
        Dim Packsize As Double
        Exp = Nothing
        Try

            For i = 1 To DsInsert.Tables("Details").Rows.Count - 1
                If DsInsert.Tables("Details").Rows(i).Item("TotalQty") <> "" _
                   And Val(DsInsert.Tables("Details").Rows(i).Item("TotalQty")) <> 0 Then
                    ' Packsize here is the declared share as a percentage, not a pack size. For
                    ' example, NoOfPacks 25 against a Packsize column of 200 gives 12.5.
                    Packsize = Math.Round(Val(DsInsert.Tables("Details").Rows(i).Item("NoOfPacks")) * 100 / Val(DsInsert.Tables("Details").Rows(i).Item("Packsize")), 2)
                    MyCMD.Parameters.Clear()
                    MyCMD.Parameters.AddWithValue("@StageProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("") & "")
                    MyCMD.Parameters.AddWithValue("@ProductID", DsInsert.Tables("Details").Rows(i).Item("ProductID") & "")
                    MyCMD.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "")
                    'Get the InQuantity from the Production order Stage
                    strSql = ""
                    ' Finds the BOM stages of the order stages that produce this detail row's
                    ' product.
                    strSql = " SELECT cast(BomStage.BomStageID  as varchar(50)) as BomStageID"
                    strSql += " FROM BomStage INNER JOIN Bom ON BomStage.BomID = Bom.BomID INNER JOIN"
                    strSql += " ProductionOrderStage ON BomStage.BomStageID = ProductionOrderStage.BomStageID"
                    strSql += " WHERE (ProductionOrderStage.ProductionOrderID = @StageProductionOrderID) and "
                    strSql += " (ProductionOrderStage.ProductID = @ProductID)  "
                    With MyCMD
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = ObjConn
                        .Transaction = sqltrans
                    End With

                    If Not IsNothing(MyCMD.Connection) Then
                        MyDA.SelectCommand = MyCMD
                        MyDA.Fill(MyDsSto, "BomStage")
                    End If


                    strBomStage = ""
                    For j = 1 To MyDsSto.Tables("BomStage").Rows.Count - 1
                        strBomStage = strBomStage & "'" & MyDsSto.Tables("BomStage").Rows(j).Item("BomStageID") & "', "
                    Next

                    mydatasetpost = New DataSet()
                    strSql = ""
                    ' Sums OutQuantity already booked for the order and stage. The stage ID from
                    ' the list is inserted after "=" once the trailing comma and space are cut
                    ' off.
                    strSql = " SELECT SUM(StockWip.OutQuantity) AS InQty FROM StockWip WHERE StockWip.ProductionOrderID = @ProductionOrderID AND" _
                               & " StockWip.BomStageID =" & Left(Trim(strBomStage), Len(strBomStage) - 2) & "" _
                               & " GROUP BY ProductionOrderID,BomStageID"

                    With MyCMD
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = ObjConn
                        .Transaction = sqltrans
                    End With

                    If Not IsNothing(MyCMD.Connection) Then
                        MyDA.SelectCommand = MyCMD
                        MyDA.Fill(mydatasetpost, "CheckInQty")
                    End If
                    ' The copy runs only when nothing has been taken out of that stage yet and the
                    ' row is the one at index 1; every other row skips the posting.
                    If mydatasetpost.Tables(0).Rows(0).Item("InQty") = 0 And i = 1 Then
                        If strBomStage <> "" Then

                            strBomStage = Left(Trim(strBomStage), Len(strBomStage) - 2)
                            strSql = ""
                            strSql = " SELECT cast(StockWipID  as varchar(50)) as StockWipID, cast(DocumentID as varchar(50)) as DocumentID, cast(PlantID  as varchar(50)) as PlantID, cast(ProductionOrderID  as varchar(50)) as ProductionOrderID, cast(BomStageID  as varchar(50)) as BomStageID, cast(ProductID  as varchar(50)) as ProductID,"
                            strSql = strSql & " cast(ProductArID  as varchar(50)) as ProductArID, Source,"
                            ' Each WIP receipt is scaled by the percentage above. For example,
                            ' InQuantity 80 at 12.5 % gives 80 × 12.5 / 100 = 10.
                            strSql = strSql & " isnull(InQuantity,0) *" & Packsize & "/100 as InQty,"
                            strSql = strSql & " OutQuantity, Status"
                            strSql = strSql & " From StockWip"
                            strSql = strSql & " WHERE (ProductionOrderID = @ProductionOrderID) AND "
                            strSql = strSql & " (isnull(InQuantity,0) > 0) AND (BomStageID in(" & strBomStage & "))"

                            With MyCMD
                                .CommandType = CommandType.Text
                                .CommandText = strSql
                                .Connection = ObjConn
                                .Transaction = sqltrans
                            End With

                            If Not IsNothing(MyCMD.Connection) Then
                                MyDA.SelectCommand = MyCMD
                                MyDA.Fill(MyDs, "StockWip")
                            End If

                            For j = 1 To MyDs.Tables("StockWip").Rows.Count - 1
                                strNewID = DB.GetNewID(ObjConn, sqltrans)
                                strSql = ""
                                ' The copies keep the source row's document, plant, order, stage,
                                ' product, AR and Source, but put the scaled amount in OutQuantity
                                ' with InQuantity 0, so they book the consumption against that
                                ' stage.
                                strSql += " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID],"
                                strSql += " [ProductionOrderID], [BomStageID], [ProductID], [ProductArID],"
                                strSql += " [Source], [InQuantity], [OutQuantity], [Status]) "
                                strSql += " VALUES( "
                                strSql += " '" & strNewID & "', "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("DocumentID") & "', "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("PlantID") & "', "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("ProductionOrderID") & "', "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("BomStageID") & "', "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("ProductID") & "', "
                                strSql += " " & IIf(IsDBNull(MyDs.Tables("StockWip").Rows(j).Item("ProductArID")), "NULL", "'" & MyDs.Tables("StockWip").Rows(j).Item("ProductArID") & "'") & ", "
                                strSql += " '" & MyDs.Tables("StockWip").Rows(j).Item("Source") & "', "
                                strSql += " 0, "
                                ' The scaled quantity is written unquoted as a number into the
                                ' VALUES list.
                                strSql += " " & MyDs.Tables("StockWip").Rows(j).Item("InQty") & ", "
                                strSql += " 'Updated') "

                                With MyCMD
                                    .Connection = ObjConn
                                    .CommandType = CommandType.Text
                                    .CommandText = strSql
                                    .Transaction = sqltrans
                                    .ExecuteNonQuery()
                                End With
                            Next
                        End If

                    End If
                End If
            Next

            ' The success value is set only when the whole loop has run. Any failure is rethrown
            ' below, so the caller's transaction handling sees it as an exception.
            UpdateWipItemBPI = "SUCCESSFUL"
        Catch ex As System.Exception
            UpdateWipItemBPI = ""
            Exp = ex
        End Try

        If Not Exp Is Nothing Then
            Throw New ApplicationException(Exp.Message & vbCrLf & TypeName(Me) & ":" & Exp.TargetSite.Name)
        End If

        Exp = Nothing
    End Function
End Class
