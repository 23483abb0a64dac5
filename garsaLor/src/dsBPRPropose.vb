Imports System.Data.SqlClient
''' <summary>
''' Data access for BPR documents: production-order pack lines stored in ProductionOrderProduct and
''' grouped under a Document row. Each public member gets its own connection from
''' DataBaseAccessSystem, runs text SQL, and returns DataSets, scalars or message strings. Callers
''' read the result tables by the names passed to Fill. InsertData, UpdateData and RecallBmr each do
''' their writes inside one ReadCommitted transaction. Every member except Email keeps any
''' exception, closes the connection in Finally, and throws an ApplicationException built from the
''' message, this class name and the failing method name.
''' </summary>
Public Class dsBPRPropose
	Const SP As String = "{69DA1F53-7516-11D6-9EFF-0000E873C734}"
	Const INT As String = "{67DA1F53-7516-11D6-9EFF-0000E873C734}"
	''' <summary>
	''' Holds the same 'SP' code that FillCombo's product query writes as a literal in its WHERE
	''' clause.
	''' </summary>
	Const ProductTypeDefination As String = "SP"
	Const ProductType As String = "69DA1F53-7516-11D6-9EFF-0000E873C734"

#Region "Menu Functions"

	''' <summary>
	''' Fills table "Batch" with ProductionOrderID and BatchNo for orders whose plant belongs to the
	''' given location. Orders whose StatusProduction is 'prdEnd' or whose StatusIssue is 'New' are
	''' left out. Location is matched through Plant, not through any document.
	''' </summary>
	Public Function Fillbatch(ByVal StrLocationID As String) As DataSet
		Dim DBConnection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DBConnection.dbConnection
		Dim DaView As New SqlDataAdapter
		Dim cmdView As New SqlCommand
		Dim Exception As Exception = Nothing
		Dim StrQuery As String
		Dim ds As New DataSet
		Try
			StrQuery = " Select ProductionOrderID , BatchNo From ProductionOrder"
			StrQuery &= " inner join plant on Plant.PlantID=ProductionOrder.PlantID"
			StrQuery &= " where Plant.LocationId=@LocationID and ProductionOrder.StatusProduction<>'prdEnd' and ProductionOrder.StatusIssue<>'New' "
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				' If(x, "") turns a Nothing argument into an empty-string parameter value, so
				' AddWithValue is never handed a null reference.
				.Parameters.AddWithValue("@LocationID", If(StrLocationID, ""))
			End With

			' This test only catches dbConnection returning Nothing. Fill opens a closed
			' connection itself and closes it again afterwards, but leaves an already-open one
			' open, which is why Finally still closes it.
			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds, "Batch")
			End If
			' Returning from inside Try still runs Finally before the caller gets the DataSet, so
			' the connection is closed by then.
			Return ds
		Catch Ex As Exception
			ds = Nothing
			DaView = Nothing
			cmdView = Nothing
			Exception = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DBConnection = Nothing
			If Not Exception Is Nothing Then
				' The new exception carries only text: the original message, a newline, then
				' "dsBPRPropose:" and the name of the method where the error was raised (which may
				' be a library method). The original exception is not attached as InnerException,
				' so its stack trace is lost to callers.
				Throw New ApplicationException(Exception.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exception.TargetSite.Name)
				Exception = Nothing
			End If

		End Try

	End Function

	''' <summary>
	''' Loads everything needed to plan packs against one production order into four tables on one
	''' DataSet: "BMR" (order header from its BMR document), "Used" (quantity on recalled pack
	''' lines), "Pack" (pack products for the order's semi product) and "BOMProd" (approved BOMs of
	''' the order's plant). All four queries share one command and one adapter.
	''' </summary>
	Public Function cmdViewClick(ByVal StrComID As String, ByVal StrLocationID As String, ByVal StrProductionOrderID As String) As DataSet
		Dim DBConnection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DBConnection.dbConnection
		Dim DaView As New SqlDataAdapter
		Dim cmdView As New SqlCommand
		Dim Exception As Exception = Nothing
		Dim StrQuery As String
		Dim ds As New DataSet
		Try
			' TotalQty is taken from the last BOM stage of the order: EquivalentQuantity if set,
			' otherwise ProductonQuantity, minus SampleQty. For example, NULL, 1000 and 20 give
			' 980. A NULL SampleQty makes the whole value NULL.
			StrQuery = "Select ProductionOrder.ShelfLifeInMonths, ProductionOrder.RefNo, Cast(ProductionOrder.ProductionOrderID as Varchar(50)) as ProductionOrderID,"
			StrQuery &= "Cast(Document.DocumentID as Varchar(50)) as DocumentID,Cast(ProductionOrder.PlantID as Varchar(50)) as PlantID,"
			StrQuery &= "Plant.Code AS PlantCode,Plant.Name AS PlantName,Cast(ProductionOrder.SemiProductID as Varchar(50)) as SemiProductID,Product.Code AS ProductCode,"
			StrQuery &= "Product.Name AS ProductName,Document.DocumentNumber as WorkOrderNo,Document.DocumentDate,Cast(ProductionOrder.BomID as Varchar(50)) as BOMID,Bom.Name AS BomName,"
			StrQuery &= "ProductionOrder.BatchNo,ProductionOrder.ContractorBatchNo, ProductionOrder.CapicityRate, (isnull(ProductionOrderStage.EquivalentQuantity,ProductionOrderStage.ProductonQuantity)-ProductionOrderStage.SampleQty) as TotalQty,ProductionOrder.StatusIssue,"
			StrQuery &= "ProductionOrder.StatusProduction, ProductionOrder.StartDate,ProductionOrder.EndDate, ProductionOrder.ActualYeild, ProductPlant.BatchSize, Code.Code as UoM,ProductionOrder.IsContractor "
			StrQuery &= " FROM ProductionOrder INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID INNER JOIN"
			StrQuery &= " Plant ON ProductionOrder.PlantID = Plant.PlantID INNER JOIN Product ON ProductionOrder.SemiProductID = Product.ProductID INNER JOIN"
			StrQuery &= " Bom ON ProductionOrder.BomID = Bom.BomID INNER JOIN ProductPlant ON ProductionOrder.SemiProductID = ProductPlant.SemiProductID "
			StrQuery &= " AND ProductionOrder.PlantID = ProductPlant.PlantID INNER JOIN Code ON Product.UnitID = Code.CodeID"
			StrQuery &= " INNER JOIN ProductionOrderStage ON ProductionOrderStage.ProductionOrderID = ProductionOrder.ProductionOrderID "
			StrQuery &= " inner join BomStage on ProductionOrderStage.BomStageID=BomStage.BomStageID"
			' The derived table finds the highest StageOrder per BOM. Joining on it keeps only the
			' ProductionOrderStage row of the final stage, so the header normally yields one row
			' per order rather than one per stage.
			StrQuery &= " inner join (Select BomID , MAX(StageOrder) as maxorder from BomStage group by BomID)tmp "
			StrQuery &= " on tmp.BomID=ProductionOrder.BomID and tmp.maxorder=BomStage.StageOrder"
			StrQuery &= " WHERE (Document.CompanyID = @CompanyID And Document.LocationID = @LocationID "
			StrQuery &= " and ProductionOrder.ProductionOrderID=@ProductionOrderID)"
			StrQuery &= " AND Document.DocumentType='BMR' "
			StrQuery &= " Order By Document.DocumentDate Desc,Document.DocumentNumber Desc"
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				' These parameters stay on cmdView for the rest of the method. The later queries
				' reuse @ProductionOrderID from here without re-adding it, so this block must run
				' first. The unused @CompanyID and @LocationID simply ride along.
				.Parameters.AddWithValue("@CompanyID", If(StrComID, ""))
				.Parameters.AddWithValue("@LocationID", If(StrLocationID, ""))
				.Parameters.AddWithValue("@ProductionOrderID", If(StrProductionOrderID, ""))
			End With
			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds, "BMR")
			End If

			' Sums PlanQuantity × Packsize over the order's pack lines whose Status is 'Rcll' (the
			' status RecallBmr writes). For example, 10 packs of 50 plus 4 of 100 give 900. With
			' no such lines SUM still returns one row, holding NULL.
			StrQuery = "Select Sum(ProductionOrderProduct.PlanQuantity*ProductPack.Packsize) as UsedQty from ProductionOrder inner join ProductionOrderProduct"
			StrQuery &= " on ProductionOrder.ProductionOrderID=ProductionOrderProduct.ProductionOrderID"
			StrQuery &= " inner join ProductPack on ProductionOrder.SemiProductID =ProductPack.SemiProductID"
			StrQuery &= " and ProductionOrderProduct.ProductID=ProductPack.ProductID"
			StrQuery &= " where ProductionOrder.ProductionOrderID=@ProductionOrderID and Status='Rcll'"
			' No parameters are added here; the query depends on @ProductionOrderID already
			' sitting on the command from the first block.
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
			End With
			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds, "Used")
			End If

			' Pack products are found through the order's SemiProductID, so every pack defined for
			' that semi product is listed, not only those already planned on the order.
			StrQuery = "Select Cast(ProductPack.ProductPackID as Varchar(50)) as ProductPackID,Cast(ProductPack.SemiProductID as Varchar(50)) as SemiProductID,"
			StrQuery &= "Cast(ProductPack.ProductID as Varchar(50)) as ProductID,Product.Code as ProductCode,Product.Name as ProductName,"
			StrQuery &= "ProductPack.Packsize FROM ProductPack INNER JOIN Product ON ProductPack.ProductID = Product.ProductID"
			StrQuery &= " INNER join ProductionOrder on ProductionOrder.SemiProductID=ProductPack.SemiProductID"
			StrQuery &= " WHERE (ProductionOrder.ProductionOrderID = @ProductionOrderID) ORDER BY Product.Name"
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
			End With
			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds, "Pack")
			End If

			' BOMs are matched on the order's plant, not its product. The ProductID column is
			' returned so the caller can narrow the list to one pack.
			StrQuery = "Select Cast(Bom.BomID as Varchar(50)) as BOMID,BOM.Name as BOMName,BOM.Code as BOMCode,Cast(ProductID as Varchar(50)) as ProductID"
			StrQuery &= " From BOM inner join ProductionOrder on ProductionOrder.PlantID=bom.PlantID Where ProductionOrder.ProductionOrderID = @ProductionOrderID And Bom.Status='Approve' Order By Name"
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
			End With

			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds, "BOMProd")
			End If
			Return ds
		Catch Ex As Exception
			ds = Nothing
			DaView = Nothing
			cmdView = Nothing
			Exception = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DBConnection = Nothing
			If Not Exception Is Nothing Then
				Throw New ApplicationException(Exception.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exception.TargetSite.Name)
				Exception = Nothing
			End If

		End Try
	End Function
	''' <summary>
	''' Fills "Plant" with the plants of one location and "Product" with every 'SP'-type product.
	''' Product rows carry each plant's BatchSize, the unit code and ShelfLifeInMonths.
	''' </summary>
	Public Function FillCombo(ByVal StrLocID As String) As DataSet
		Dim DB_Connection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim DaView As New SqlDataAdapter
		Dim cmdView As New SqlCommand
		Dim Exce As Exception = Nothing
		Dim StrQuery As String

		Dim ds As New DataSet
		Try
			StrQuery = "Select Cast(PlantID as Varchar(50)) as PlantID,Code as PlantCode,Name as PlantName"
			StrQuery &= " From Plant Where LocationID=@LocationID Order By Name"
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
			End With
			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds, "Plant")
			End If

			' There is one row per product–plant pair from ProductPlant, and no location filter,
			' so the caller has to match PlantID against the chosen plant itself.
			StrQuery = "Select Cast(Product.ProductID as Varchar(50)) as ProductID,Product.Code as ProductCode,Product.Name as ProductName,ProductType.ProductTypeDefination,"
			StrQuery &= " Cast(Product.ProductTypeID as Varchar(50)) as ProductTypeID,ProductPlant.BatchSize,Cast(ProductPlant.PlantID as Varchar(50)) PlantID,Code.Code AS Unit,ShelfLifeInMonths"
			StrQuery &= " From Product INNER JOIN ProductPlant ON Product.ProductID = ProductPlant.SemiProductID "
			StrQuery &= " INNER JOIN Code ON Product.UnitID = Code.CodeID"
			StrQuery &= " INNER JOIN ProductType ON Product.ProductTypeID = ProductType.ProductTypeID "
			' The type is selected by its ProductTypeDefination text rather than by a
			' ProductTypeID value.
			StrQuery &= " WHERE (ProductType.ProductTypeDefination = 'SP')ORDER BY Product.Name"
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
			End With
			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds, "Product")
			End If
			Return ds
			ds = Nothing
			DaView = Nothing
			cmdView = Nothing
		Catch Ex As Exception
			ds = Nothing
			DaView = Nothing
			cmdView = Nothing
			Exce = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not Exce Is Nothing Then
				Throw New ApplicationException(Exce.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exce.TargetSite.Name)
				Exce = Nothing
			End If
		End Try
	End Function

	''' <summary>
	''' Returns the Status of the ProductionOrderProduct line for this order, pack product and BOM.
	''' If several lines match, the first row's status is returned.
	''' </summary>
	Public Function Status(ByVal PackID As String, ByVal BomID As String, ByVal ProductionorderID As String) As String
		Dim DB_Connection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim DaView As New SqlDataAdapter
		Dim cmdView As New SqlCommand
		Dim Exce As Exception = Nothing
		Dim StrQuery As String
		Dim StrValue As String
		Dim retValue As String
		Try
			StrQuery = "Select Status from Productionorderproduct where Productionorderid=@ProductionOrderID"
			StrQuery &= " and ProductId=@PackID and BOMID=@BomID"
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				.Parameters.AddWithValue("@ProductionOrderID", If(ProductionorderID, ""))
				.Parameters.AddWithValue("@PackID", If(PackID, ""))
				.Parameters.AddWithValue("@BomID", If(BomID, ""))
				' ExecuteScalar needs the connection to be open already, so this relies on
				' dbConnection returning an opened connection. Convert.ToString maps both "no row"
				' (Nothing) and a NULL status (DBNull) to an empty string.
				retValue = Convert.ToString(.ExecuteScalar)
			End With
			StrValue = retValue

		Catch Ex As Exception
			retValue = Nothing
			DaView = Nothing
			cmdView = Nothing
			Exce = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not Exce Is Nothing Then
				Throw New ApplicationException(Exce.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exce.TargetSite.Name)
				Exce = Nothing
			End If
		End Try
		Return StrValue
	End Function

	''' <summary>
	''' Used when the plant or product choice changes. It fills "BOMProd" with the approved BOMs of
	''' the plant and "Pack" with the pack products of the semi product. The table names match those
	''' filled by cmdViewClick, so both can feed the same screen lists.
	''' </summary>
	Public Function FillBomNPack(ByVal StrProdID As String, ByVal StrPlantID As String) As DataSet
		Dim DB_Connection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim DaView As New SqlDataAdapter
		Dim cmdView As New SqlCommand
		Dim Exce As Exception = Nothing
		Dim StrQuery As String

		Dim ds As New DataSet
		Try

			StrQuery = "Select Cast(Bom.BomID as Varchar(50)) as BOMID,BOM.Name as BOMName,BOM.Code as BOMCode,Cast(ProductID as Varchar(50)) as ProductID"
			StrQuery &= " From BOM Where PlantID=@PlantID And Status='Approve' Order By Name"
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				.Parameters.AddWithValue("@PlantID", If(StrPlantID, ""))
			End With

			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds, "BOMProd")
			End If

			StrQuery = "Select Cast(ProductPack.ProductPackID as Varchar(50)) as ProductPackID,Cast(ProductPack.SemiProductID as Varchar(50)) as SemiProductID,"
			StrQuery &= "Cast(ProductPack.ProductID as Varchar(50)) as ProductID,Product.Code as ProductCode,Product.Name as ProductName,"
			StrQuery &= "ProductPack.Packsize FROM ProductPack INNER JOIN Product ON ProductPack.ProductID = Product.ProductID"
			StrQuery &= " WHERE (ProductPack.SemiProductID = @SemiProductID) ORDER BY Product.Name"
			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				' @PlantID from the first query is still on the command; the second query just
				' ignores it.
				.Parameters.AddWithValue("@SemiProductID", If(StrProdID, ""))
			End With
			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds, "Pack")
			End If
			Return ds
			ds = Nothing
			DaView = Nothing
			cmdView = Nothing
		Catch Ex As Exception
			ds = Nothing
			DaView = Nothing
			cmdView = Nothing
			Exce = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not Exce Is Nothing Then
				Throw New ApplicationException(Exce.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exce.TargetSite.Name)
				Exce = Nothing
			End If
		End Try
	End Function

	''' <summary>
	''' Lists BPR lines (document number and date, batch, pack name, remarks, status, planned
	''' quantity) for a company and location into "Document". There is one row per
	''' ProductionOrderProduct line, so a document with several packs appears several times.
	''' </summary>
	Public Function OpenBPR(ByVal StrComID As String, ByVal StrLocID As String, ByVal StrFilter As String, ByVal Tag As String) As DataSet
		Dim DB_Connection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim DaSearch As New SqlDataAdapter
		Dim cmdSearch As New SqlCommand
		Dim Exce As Exception = Nothing
		Dim StrSearch As String
		Dim ds As New DataSet
		Try
			StrSearch = "Select Document.DocumentID, Document.documentnumber as BprNo, documentDate as BPRDate,ProductionOrder.BatchNo, PRODUCT.Name as PackName, ProductionOrderProduct.Remarks, ProductionOrderProduct.Status,  ProductionOrderProduct.PlanQuantity  from document inner join ProductionOrderProduct"
			StrSearch &= " on ProductionOrderProduct.DocumentID=Document.DocumentID"
			StrSearch &= " inner join Product on ProductionOrderProduct.ProductID=product.ProductID"
			StrSearch &= " inner join ProductionOrder on PRoductionOrder.productionOrderID=ProductionOrderproduct.ProductionOrderID"
			StrSearch &= " where Document.LocationID=@LocationID and Document.CompanyID=@CompanyID "
			' StrFilter is appended verbatim after " and ". It must be a complete SQL condition
			' written against the tables named in this query (Document, ProductionOrderProduct,
			' Product, ProductionOrder). An empty string adds no condition.
			If Not StrFilter = "" Then
				StrSearch += " and " & StrFilter & ""
			End If
			With cmdSearch
				.CommandType = CommandType.Text
				.CommandText = StrSearch
				.Connection = Connection
				.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
				.Parameters.AddWithValue("@CompanyID", If(StrComID, ""))
			End With
			If Not IsNothing(cmdSearch.Connection) Then
				DaSearch.SelectCommand = cmdSearch
				DaSearch.Fill(ds, "Document")
			End If
			Return ds
			ds = Nothing
			DaSearch = Nothing
			cmdSearch = Nothing
		Catch Ex As Exception
			ds = Nothing
			DaSearch = Nothing
			cmdSearch = Nothing
			Exce = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not Exce Is Nothing Then
				Throw New ApplicationException(Exce.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exce.TargetSite.Name)
				Exce = Nothing
			End If
		End Try
	End Function


	''' <summary>
	''' Loads one BPR document into "Details". It joins the production order's BMR document
	''' (Document) with the BPR document (Doc_BPR) through ProductionOrderProduct, giving one row
	''' per pack line, each with its own pack BOM name.
	''' </summary>
	Public Function openBPRData(ByVal StrComID As String, ByVal StrLocID As String, ByVal strDocID As String) As DataSet
		Dim DB_Connection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim DaSearch As New SqlDataAdapter
		Dim cmdSearch As New SqlCommand
		Dim Exce As Exception = Nothing
		Dim StrSearch As String
		Dim ds As New DataSet
		Try
			StrSearch = "Select Cast(ProductionOrderProduct.ProductionOrderProductID as varchar(50)) as ProductionOrderProductID, ProductionOrder.ShelfLifeInMonths, ProductionOrder.RefNo, Cast(ProductionOrder.ProductionOrderID as Varchar(50)) as ProductionOrderID,"
			StrSearch &= " Cast(Doc_BPR.DocumentID as Varchar(50)) as DocumentID,Cast(ProductionOrder.PlantID as Varchar(50)) as PlantID,"
			StrSearch &= " Plant.Code AS PlantCode,Plant.Name AS PlantName,Cast(ProductionOrder.SemiProductID as Varchar(50)) as SemiProductID,Product.Code AS ProductCode,"
			StrSearch &= " Product.Name AS ProductName,Document.DocumentNumber,Document.DocumentDate,Cast(ProductionOrder.BomID as Varchar(50)) as BOMID,Bom.Name AS BomName,"
			' Unlike cmdViewClick, TotalQty here is the stored ProductionOrder.batchqty rather
			' than a value derived from the final stage.
			StrSearch &= " ProductionOrder.BatchNo,ProductionOrder.ContractorBatchNo, ProductionOrder.CapicityRate, ProductionOrder.batchqty as TotalQty,ProductionOrder.StatusIssue,"
			StrSearch &= " ProductionOrder.StatusProduction, ProductionOrder.StartDate,ProductionOrder.EndDate, ProductionOrder.ActualYeild, ProductPlant.BatchSize, Code.Code as UoM,ProductionOrder.IsContractor,"
			StrSearch &= " Doc_BPR.UserDocumentNumber as BPRNO, Doc_BPR.DocumentDate as BPRDATE, Pro_1.PRoductID as PackID, pro_1.Name as PackName, "
			StrSearch &= " ProductionOrderproduct.PlanQuantity, ProductionOrderProduct.Status as PackStatus, packbom.name as Pack_bomname,ProductionOrderProduct.Remarks "
			StrSearch &= " FROM ProductionOrder INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID INNER JOIN"
			StrSearch &= " Plant ON ProductionOrder.PlantID = Plant.PlantID INNER JOIN Product ON ProductionOrder.SemiProductID = Product.ProductID INNER JOIN"
			StrSearch &= " Bom ON ProductionOrder.BomID = Bom.BomID INNER JOIN ProductPlant ON ProductionOrder.SemiProductID = ProductPlant.SemiProductID "
			StrSearch &= " AND ProductionOrder.PlantID = ProductPlant.PlantID INNER JOIN Code ON Product.UnitID = Code.CodeID"
			StrSearch &= " inner join ProductionOrderProduct on PRoductionORder.ProductionOrderID=ProductionOrderproduct.ProductionOrderID"
			' Document appears twice. The unaliased one is the production order's own document,
			' filtered to type 'BMR'; Doc_BPR is the pack-line document, filtered to 'BPR'.
			StrSearch &= " inner join Document as Doc_BPR on Doc_BPR.DocumentID=PRoductionOrderproduct.DocumentID"
			StrSearch &= " inner join Product as Pro_1 on PRo_1.ProductID=Productionorderproduct.ProductID"
			StrSearch &= " inner join bom as packBom on packBom.bomID=ProductionOrderProduct.bomID"
			' Company and location are checked on the BMR document, not on the BPR document being
			' opened.
			StrSearch &= " WHERE (Document.CompanyID = @CompanyID And Document.LocationID = @LocationID)"
			StrSearch &= " AND (Doc_BPR.DocumentID=@DocumentID)"
			StrSearch &= " AND (Document.DocumentType='BMR' and Doc_BPR.DocumentType='BPR')"
			With cmdSearch
				.CommandType = CommandType.Text
				.CommandText = StrSearch
				.Connection = Connection
				.Parameters.AddWithValue("@CompanyID", If(StrComID, ""))
				.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
				.Parameters.AddWithValue("@DocumentID", If(strDocID, ""))
			End With
			If Not IsNothing(cmdSearch.Connection) Then
				DaSearch.SelectCommand = cmdSearch
				DaSearch.Fill(ds, "Details")
			End If
			Return ds
			ds = Nothing
			DaSearch = Nothing
			cmdSearch = Nothing
		Catch Ex As Exception
			ds = Nothing
			DaSearch = Nothing
			cmdSearch = Nothing
			Exce = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not Exce Is Nothing Then
				Throw New ApplicationException(Exce.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exce.TargetSite.Name)
				Exce = Nothing
			End If
		End Try
	End Function

	''' <summary>
	''' Builds the outstanding material requirement ("BOMPM") of the pack lines for a set of
	''' production orders. For each input item of each BOM stage it computes the quantity still to
	''' be allocated and keeps only positive ones. It then rounds each quantity to the item's
	''' round-off value and calls CopyProductArToTemp on the same connection.
	''' </summary>
	Public Function BPRReview(ByVal StrLocID As String, ByVal StrComID As String, ByVal StrFilter As String) As DataSet
		Dim DB_Connection As New DataBaseAccessSystem
		Dim C_Miscelleanous As New dsMiscelleanous
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim cmdView As New SqlCommand
		Dim DaView As New SqlDataAdapter
		Dim Exce As Exception = Nothing
		Dim StrQuery As String
		Dim ds_View As New DataSet
		Dim cBMRIssue As New dsBMRIssue
		Try

			cmdView.Parameters.Clear()
			StrQuery = "SELECT CAST(ProductionOrder.ProductionOrderID AS Varchar(50)) AS ProductionOrderID,ProductionOrder.BatchQTy,  "
			StrQuery &= " CAST(ProductionOrder.PlantID AS Varchar(50)) AS PlantID,CAST(ProductionOrderProduct.ProductID AS Varchar(50)) AS ProductID, "
			StrQuery &= " Code_3.Name as StageName, ProductPlant.BatchSize AS ProductBatchSize,ProductionOrderProduct.PlanQuantity,"
			StrQuery &= " Product_2.Name as  ProductName,ProductStandard.Name as PharmaGrp,Code_2.Name as UnitName,Product_2.Code as ProductCode,"
			StrQuery &= " Product_1.Code  as ItemCode,ProductionOrderProduct.DocumentID,Product_1.Name as ItemName,ProductionOrder.ExpiryDate AS  ProductExpiryDate,"
			StrQuery &= " ProductionOrder.CapicityRate, CAST(ProductionOrderProduct.BomID AS Varchar(50)) AS BOMID, "
			StrQuery &= " CAST(BomStageProduct.BomStageID AS Varchar(50)) AS BomStageID, BomStage.StageOrder AS StageOrder, BomStage.StageID,"
			StrQuery &= " ProductionOrder.BatchNo, BomStageProduct.MovementType AS MovementType, "
			StrQuery &= " CAST(BomStageProduct.BomStageProductID AS Varchar(50)) AS BomStageProductID, "
			' Requirement = input quantity × planned packs ÷ stage output quantity, minus
			' everything already allocated. For example, 2 per 100 output with 500 packs planned
			' gives 10; allocations of 4 and 1.5 leave 4.5. AVG keeps the requirement once even
			' though the allocation outer join can repeat the row.
			StrQuery &= " AVG((BomStageProduct.Quantity * ProductionOrderProduct.PlanQuantity)/BomStageProduct1.Quantity)- SUM(ISNULL(ProductionOrderAllocation.AllocatedQuantity, 0)) AS Quantity,"
			StrQuery &= " CAST(BomStageProduct.ProductID AS Varchar(50)) AS ItemID,Product_2.ShelfLifeInMonths as ShelfLifeInMonths, "
			StrQuery &= " CAST(BomStageProduct.StandardID AS Varchar(50)) AS StandardID, BomStageProduct.ExplosionOrder AS ExplosionOrder, "
			StrQuery &= " BomStageProduct.Quantity AS ReqQty,  CAST(BomStageProduct.FormulaID AS Varchar(50)) AS FormulaID, "
			StrQuery &= " ProductMaterial.RoundOffValue AS  ItemRoundOffValue, BomStageProduct.IsMain AS IsMain, BomStageProduct.IngredientState AS IngredientState, "
			StrQuery &= " Document.DocumentNumber,ProductType.Name as ProductType, BomStageProduct.ExplosionOrder as BomOrder, "
			StrQuery &= " Product_1.OldCode from ProductionOrderProduct inner join "
			StrQuery &= " Document on Document.documentID=ProductionOrderProduct.DocumentID inner join "
			StrQuery &= " PRoductionOrder on ProductionOrderProduct.ProductionOrderID=ProductionOrder.ProductionOrderID inner join"
			StrQuery &= " Document as Document_1 on Document_1.DocumentID=PRoductionOrder.DocumentID"
			StrQuery &= " INNER JOIN PRODUCTPLANT ON ProductionOrder.PlantID = ProductPlant.PlantID AND ProductionOrder.SemiProductID = ProductPlant.SemiProductID  "
			StrQuery &= " INNER JOIN BOMStage ON BOMSTage.BomID=ProductionOrderProduct.BomID  "
			StrQuery &= " INNER JOIN BOMSTageProduct ON BomStageProduct.BomStageID = BomStage.BomStageID and BomStageProduct.Movementtype='Input' "
			StrQuery &= " INNER JOIN BOMSTageProduct as BOMSTageProduct1 ON BomStageProduct1.BomStageID = BomStage.BomStageID and BomStageProduct1.Movementtype='Output' "
			StrQuery &= " LEFT OUTER JOIN ProductMaterial ON BomStageProduct.ProductID = ProductMaterial.ProductID"
			' An allocation counts only if it matches on item (StandardID, falling back to
			' ProductID), pack product, stage, order, ProductID and the pack line's DocumentID.
			' Allocations made under another document do not reduce this requirement.
			StrQuery &= " LEFT OUTER JOIN ProductionOrderAllocation  ON ISNULL(BomStageProduct.StandardID, BomStageProduct.ProductID) "
			StrQuery &= " = ISNULL(ProductionOrderAllocation.StandardID, ProductionOrderAllocation.ProductID) AND "
			StrQuery &= " ProductionOrderProduct.ProductID = ProductionOrderAllocation.ProductPackID AND BomStageProduct.BomStageID = ProductionOrderAllocation.BomStageID AND "
			StrQuery &= " ProductionOrder.ProductionOrderID = ProductionOrderAllocation.ProductionOrderID AND "
			StrQuery &= " BomStageProduct.ProductID = ProductionOrderAllocation.ProductID AND"
			StrQuery &= " ProductionOrderAllocation.DocumentID = ProductionOrderProduct.DocumentID"
			StrQuery &= " INNER JOIN Product Product_1 ON BomStageProduct.ProductID=Product_1.ProductID  "
			StrQuery &= " INNER JOIN Code Code_3 ON BomStage.StageID = Code_3.CodeID  "
			StrQuery &= " Left Outer JOIN  Code ProductStandard ON BomStageProduct.StandardID=ProductStandard.CodeID  "
			StrQuery &= " LEFT OUTER JOIN Code Code_2 ON Product_1.StoreUOM = Code_2.CodeID  "
			StrQuery &= " inner join Bom on bom.bomid = bomstage.bomid  inner join Product Product_2 ON bom.productid = Product_2.ProductID "
			StrQuery &= " Inner Join ProductType on ProductType.ProductTypeID = Product_1.ProductTypeID"
			' StrFilter is placed inside IN(...) as given, so it must be a comma-separated list of
			' production order ID literals written in SQL form.
			StrQuery += " where ProductionOrderProduct.ProductionOrderID IN(" & StrFilter & ")"
			StrQuery &= " And (Document.LocationID=@LocationID) And Document.CompanyID=@CompanyID And"
			StrQuery &= " (ISNULL(BomStageProduct.IngredientState, '') <> 'WIP Item') AND (ISNULL(BomStageProduct.MovementType, '') = 'Input') "
			StrQuery &= " Group By ProductionOrder.ProductionOrderID,ProductionOrder.BatchQTy,ProductionOrder.PlantID,ProductionOrderProduct."
			StrQuery &= " ProductID, Code_3.Name,ProductPlant.BatchSize,ProductionOrderProduct.PlanQuantity,Product_2.Name,ProductStandard.Name,"
			StrQuery &= " Code_2.Name,Product_2.Code,product_1.Code,ProductionOrderPRoduct.DocumentID,Product_1.Name, ProductionOrder.ExpiryDate,"
			StrQuery &= " ProductionOrder.CapicityRate,ProductionOrderProduct.BOMID,BomStageProduct.BomStageID, BomStage.StageOrder,"
			StrQuery &= " BomStage.StageID,ProductionOrder.BatchNO,BomStageProduct.MovementType, BomStageProduct.BomStageProductID,"
			StrQuery &= " BomStageProduct.ProductID,Product_2.ShelfLifeInMonths,BomStageProduct.StandardID, BomStageProduct.ExplosionOrder,"
			StrQuery &= " BomStageProduct.Quantity,ProductionOrder.CapicityRate,BomStageProduct.FormulaID, ProductMaterial.RoundOffValue, "
			StrQuery &= " BomStageProduct.IsMain, BomStageProduct.IngredientState, Document.DocumentNumber, ProductType.Name, "
			StrQuery &= " BomStageProduct.ExplosionOrder, Product_1.OldCode"
			' Items whose allocations already cover the requirement (remaining ≤ 0) are dropped.
			' In the example above, allocations totalling 10 would remove the row.
			StrQuery &= " HAVING(AVG((BomStageProduct.Quantity * ProductionOrderProduct.PlanQuantity) / BomStageProduct1.Quantity) - SUM(ISNULL(ProductionOrderAllocation.AllocatedQuantity, 0)) > 0)"
			StrQuery &= " Order By Product_1.Name"

			With cmdView
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
				.Parameters.AddWithValue("@CompanyID", If(StrComID, ""))
			End With
			If Not IsNothing(cmdView.Connection) Then
				DaView.SelectCommand = cmdView
				DaView.Fill(ds_View, "BOMPM")
			End If
			'---------------------------------------------
			'Round off the quantity in view
			'---------------------------------------------
			If Not IsNothing(ds_View.Tables("BOMPM")) Then
				Dim iRow As Integer
				For iRow = 0 To ds_View.Tables("BOMPM").Rows.Count() - 1
					With ds_View.Tables("BOMPM").Rows(iRow)
						' Rows without a ProductMaterial entry have a NULL ItemRoundOffValue and
						' keep their unrounded quantity. Otherwise the value sets the decimal
						' places, e.g. 6.4567 with 2 becomes 6.46.
						If Not IsDBNull(.Item("ItemRoundOffValue")) Then .Item("Quantity") = Math.Round(Val(.Item("Quantity")), CInt(.Item("ItemRoundOffValue")))
					End With
				Next
			End If
			' Called while the connection is still held, before Finally closes it. Any failure
			' there discards the built DataSet and surfaces as the usual ApplicationException.
			cBMRIssue.CopyProductArToTemp(StrLocID, Connection)
			Return ds_View
		Catch Ex As Exception
			Exce = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not Exce Is Nothing Then
				Throw New ApplicationException(Exce.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exce.TargetSite.Name)
				Exce = Nothing
			End If
		End Try
	End Function

	''' <summary>
	''' Builds an HTML body describing a document for notification mail. StrDocType decides both
	''' which data is loaded (PTN documents, or BPR/production details) and which table layout is
	''' produced. StrEmailID and Errmsg are not read or set here.
	''' </summary>
	Public Sub Email(ByVal strDocumentId As String, ByVal StrEmailID As String, ByVal StrDocType As String, ByRef Errmsg As String)
		Dim StrEmailBody As String
		Dim DB_Connection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim cmdSearch As New SqlCommand
		Dim DaSearch As New SqlDataAdapter
		Dim Exc As Exception = Nothing
		Dim DsDetails As New DataSet
		Dim StrQuery, StrHeading, StrDocId, StrCompanyName As String
		Try
			StrQuery = "Select Distinct CompanyName From comCompanyMstr Inner Join Document On Document.CompanyId = comCompanyMstr.CompanyId"
			' The document ID is placed between single quotes inside IN(...). It is text in the
			' SQL, not a parameter.
			StrQuery &= " Where Document.DocumentId in ('" & strDocumentId & "')"
			With cmdSearch
				.Connection = Connection
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				StrCompanyName = cmdSearch.ExecuteScalar()
			End With

			' The heading text comes from comParameter 'InvoiceEmailHeading'. A missing row leaves
			' StrHeading Nothing, which concatenates as empty.
			StrQuery = " select paramvalue from comparameter where paramname = 'InvoiceEmailHeading' "
			With cmdSearch
				.Connection = Connection
				.CommandType = CommandType.Text
				.CommandText = StrQuery
			End With
			cmdSearch.CommandText = StrQuery
			StrHeading = cmdSearch.ExecuteScalar()

			' Every type other than "PTNApprove" and "PTN" loads three tables: "ProdDetails"
			' (header fields per pack line), "Details" (pack code, name, quantity) and "Issue"
			' (issued WIP items with AR numbers). The PTN types load "HDR" and "DTLS" instead.
			If Not StrDocType = "PTNApprove" And Not StrDocType = "PTN" Then
				StrQuery = "Select Document1.UserDocumentNumber as BPRNO,Document.userdocumentnumber as WONO, Document.DocumentDate as Date, Product.Code as SFGCode,"
				StrQuery &= " Product.Name as SFGNAME, Plant.name as PlantName, bOM.NAME as BomName, Productionorder.CapicityRate as Noofbatch ,"
				StrQuery &= " productionorder.manufacturingDate as MFG, productionorder.ExpiryDate as EXP, isnull(productionorder.BatchNo,'') as BatchNo, productionorder.batchQty,Document.Preparedby as UserID "
				StrQuery &= " from document inner join productionorder on productionorder.documentid=document.DocumentID"
				StrQuery &= " inner join product on productionorder.Semiproductid=Product.ProductID"
				StrQuery &= " inner join ProductionOrderProduct on ProductionOrderProduct.ProductionOrderID=ProductionOrder.ProductionOrderID"
				StrQuery &= " inner join Document as Document1 on Document1.DocumentID=ProductionOrderProduct.DocumentID"
				StrQuery &= " inner join Bom on Bom.BomID=productionorder.BomID"
				StrQuery &= " inner join plant on productionorder.plantID=Plant.PlantID"
				StrQuery &= " Where ProductionOrderProduct.DocumentID in ( '" & strDocumentId & "')"
				With cmdSearch
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					DaSearch.SelectCommand = cmdSearch
					DaSearch.Fill(DsDetails, "ProdDetails")
				End With

				StrQuery = "Select Product.code as PRODCODE, Product.name as PRODNAME, Productionorderproduct.PlanQuantity "
				StrQuery &= " from ProductionOrderproduct inner join productionorder on ProductionOrderproduct.productionorderid=ProductionOrder.ProductionOrderID"
				StrQuery &= " inner join Document on ProductionOrderproduct.DocumentID=document.documentid inner join product on productionorderProduct.ProductID=product.ProductID"
				StrQuery &= " Where Document.DocumentID in('" & strDocumentId & "')"
				With cmdSearch
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					DaSearch.SelectCommand = cmdSearch
					DaSearch.Fill(DsDetails, "Details")
				End With

				StrQuery = "Select Product.code as Code,Product.Name as name, Productar.ArNumber, StockWIP.InQuantity from StockWIp inner join Productionorder on StockWIp.ProductionOrderID=ProductionOrder.ProductionOrderID"
				StrQuery &= " inner join Document on Document.Documentid=Productionorder.documentid"
				StrQuery &= " inner join product on PRoduct.ProductID=StockWip.ProductID"
				StrQuery &= " inner join productar on Productar.ProductArID=StockWip.ProductArID"
				StrQuery &= " Where Document.DocumentID in ('" & strDocumentId & "')"
				With cmdSearch
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					DaSearch.SelectCommand = cmdSearch
					DaSearch.Fill(DsDetails, "Issue")
				End With


			Else

				StrQuery = "SELECT cast(Document.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, Document.DocumentType, Document.DocumentNumber,"
				StrQuery &= " Document.DocumentDate, cast(ProductionDocument.PlantID as varchar(50)) as PlantID, cast(ProductionDocument.ProductionOrderID as varchar(50)) as ProductionOrderID, cast(ProductionDocument.ProductID as varchar(50)) as ProductID,"
				StrQuery &= " cast(ProductionDocument.TypeID as varchar(50)) as TypeID, Plant.Name AS PlantName, Product.Name AS ProductName, Store.Code, Store.Name AS StoreName,"
				StrQuery &= " ProductionOrder.BatchNo , cast(ProductionDocument.ToStoreID as varchar(50)) as ToStoreID,Store2.Name as ToStorename, ProductPlant.BatchSize, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name, Productionorder.BatchQty,Productionorder.Manufacturingdate as MFGDate, Productionorder.ExpiryDate"
				StrQuery &= " FROM Document INNER JOIN ProductionDocument ON Document.DocumentID = ProductionDocument.DocumentID INNER JOIN"
				StrQuery &= " Plant ON ProductionDocument.PlantID = Plant.PlantID INNER JOIN"
				StrQuery &= " Product ON ProductionDocument.ProductID = Product.ProductID INNER JOIN"
				StrQuery &= " Store ON ProductionDocument.ToStoreID = Store.StoreID INNER JOIN"
				StrQuery &= " ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
				StrQuery &= " ProductPlant ON Plant.PlantID = ProductPlant.PlantID AND Product.ProductID = ProductPlant.SemiProductID INNER JOIN"
				StrQuery &= " Code ON Product.UnitID = Code.CodeID  INNER JOIN Document Document_1 ON ProductionOrder.DocumentID = Document_1.DocumentID"
				StrQuery &= " inner join Store as Store2 on ProductionDocument.ToStoreID=Store2.StoreID"
				StrQuery &= " WHERE     (Document.DocumentType = 'PTN')and Document.Documentid In ('" & strDocumentId & "')"
				With cmdSearch
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					DaSearch.SelectCommand = cmdSearch
					DaSearch.Fill(DsDetails, "HDR")
				End With

				StrQuery = " SELECT     cast(Document.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, Document.DocumentType, Document.DocumentNumber,"
				StrQuery &= " Document.DocumentDate, cast(ProductionDocument.ToStoreID as varchar(50)) as ToStoreID, cast(ProductionDocument.PlantID as varchar(50)) as PlantID, cast(ProductionDocument.ProductionOrderID as varchar(50)) as ProductionOrderID, Stock.InQuantity,"
				StrQuery &= " Stock.Batch, cast(ProductionDocument.ProductID as varchar(50)) as ProductID, cast(Stock.ProductID as varchar(50)) AS StockProductID, ProductPack.Packsize, cast(ProductionDocument.TypeID as varchar(50)) as TypeID,"
				StrQuery &= " cast(PTNData.PtnTypeID as varchar(50)) as PtnTypeID, PTNData.Quantity, PTNType.Name, cast(Product.UnitID as varchar(50)) as UnitID, Code.Name AS CodeKaName, Product.Name As ProductName, Product.Code as ProductCode,ProductionDocument.eopano"
				StrQuery &= " FROM Document INNER JOIN"
				StrQuery &= " ProductionDocument ON Document.DocumentID = ProductionDocument.DocumentID INNER JOIN"
				StrQuery &= " Stock ON Document.DocumentID = Stock.DocumentID INNER JOIN"
				StrQuery &= " PTNData ON Document.DocumentID = PTNData.DocumentID AND Stock.StockID = PTNData.StockID INNER JOIN"
				StrQuery &= " PTNType ON PTNData.PtnTypeID = PTNType.PTNTypeID INNER JOIN"
				StrQuery &= " Product ON PTNData.ProductID = Product.ProductID INNER JOIN"
				StrQuery &= " Code ON Product.UnitID = Code.CodeID"
				StrQuery &= " INNER JOIN  ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID Left Outer Join"
				StrQuery &= "  ProductPack ON ProductionOrder.SemiProductID = ProductPack.SemiProductID AND Stock.ProductID = ProductPack.ProductID"
				StrQuery &= " WHERE (Document.DocumentType = 'PTN') AND Document.Documentid In ('" & strDocumentId & "')"
				With cmdSearch
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					DaSearch.SelectCommand = cmdSearch
					DaSearch.Fill(DsDetails, "DTLS")
				End With
			End If
			' For "Insert" the first ProdDetails row must exist. An empty table throws here and
			' ends in the empty Catch below.
			If StrDocType = "Insert" Then
				StrDocId = " New BPR NO : " & DsDetails.Tables("ProdDetails").Rows(0)("BPRNO").ToString
			End If
			' These types share one layout: the heading plus the first ProdDetails row's UserID, a
			' two-column block of header fields from row 0, then one line per "Details" row. If
			' ProdDetails is empty only the closing </table> is added.
			If StrDocType = "Insert" Or StrDocType = "Update" Or StrDocType = "PrdDecl" Or StrDocType = "PrdFinalDecl" Or StrDocType = "PrdApprove" Then
				If DsDetails.Tables("ProdDetails").Rows.Count > 0 Then
					StrEmailBody = "<p>" & StrHeading & DsDetails.Tables("ProdDetails").Rows(0)("UserID").ToString & "<p>"
					StrEmailBody &= "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> " & _
									"<tr><th style='border-bottom:1px solid #000000' align='center' colspan='4'>" & StrCompanyName & "</th></tr> " & _
									"<tr><th style='border-bottom:1px solid #000000' colspan='4' align = 'center'> BMR DETAILS </th></tr>"
					StrEmailBody &= "<tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> Plant Name :</th>" & _
									"<td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & _
									DsDetails.Tables("ProdDetails").Rows(0)("PlantName").ToString & "</td>"
					StrEmailBody &= " <th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>Work Order No :</th>" & _
										"<td  style='border-bottom:1px solid #000000' align = 'left'> " & _
										DsDetails.Tables("ProdDetails").Rows(0)("WONO").ToString & "</td></tr>"
					StrEmailBody &= " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>SFG CODE:</th>" & _
									"<td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & _
									DsDetails.Tables("ProdDetails").Rows(0)("SFGCODE").ToString & "</td>"
					StrEmailBody &= "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> SFG Name :</th>" & _
									"<td style='border-bottom:1px solid #000000' align = 'left'> " & _
									DsDetails.Tables("ProdDetails").Rows(0)("SFGNAME").ToString & "</td></tr>"
					StrEmailBody &= " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>BOM NAME :</th>" & _
									"<td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & _
									DsDetails.Tables("ProdDetails").Rows(0)("BOMNAME").ToString & "</td>"
					StrEmailBody &= "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> DOC Date :</th>" & _
									"<td style='border-bottom:1px solid #000000' align = 'left'> " & _
									CDate(DsDetails.Tables("ProdDetails").Rows(0)("Date")).ToString("dd/MM/yyyy") & "</td></tr>"
					StrEmailBody &= " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>Batch No :</th>" & _
									"<td style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & _
									DsDetails.Tables("ProdDetails").Rows(0)("BatchNo").ToString & "</td>"
					StrEmailBody &= "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> Batch Size :</th>" & _
									"<td style='border-bottom:1px solid #000000' align = 'left'> " & _
									DsDetails.Tables("ProdDetails").Rows(0)("BatchQty") & "</td></tr>"

					StrEmailBody &= "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Code</th>" & _
									"<th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Name</th>" & _
									"<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity  </th> </tr>"

					If DsDetails.Tables("Details").Rows.Count > 0 Then
						Dim i As Integer
						For i = 0 To DsDetails.Tables("Details").Rows.Count - 1
							StrEmailBody &= "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("Details").Rows(i)("PRODCODE").ToString & "</td>"
							StrEmailBody &= "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("Details").Rows(i)("PRODNAME").ToString & "</td>"
							StrEmailBody &= "<td style='padding-left:10px;'>" & DsDetails.Tables("Details").Rows(i)("PlanQuantity").ToString & "</td> </tr>"
						Next
					End If
				End If
				StrEmailBody &= "</table>"
			ElseIf StrDocType = "Approve" Or StrDocType = "Issue" Then
				If DsDetails.Tables("ProdDetails").Rows.Count > 0 Then
					StrEmailBody &= "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> " & _
									"<tr><th style='border-bottom:1px solid #000000' align='center' colspan='4'>" & StrCompanyName & "</th></tr> " & _
									"<tr><th style='border-bottom:1px solid #000000' colspan='4' align = 'center'> BMR DETAILS </th></tr>"
					StrEmailBody &= "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'" & _
									"align = 'left'>SFG Code</th>"
					StrEmailBody &= "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>SFG Name</th>"
					StrEmailBody &= "<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Work Order  </th> "
					StrEmailBody &= "<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch No  </th>"
					StrEmailBody &= "<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch Size  </th>"
					StrEmailBody &= "<thColspan='2' style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Mfg Date, ExpiryDate  </th></tr>"
					Dim i2 As Integer
					For i2 = 0 To DsDetails.Tables("ProdDetails").Rows.Count - 1
						StrEmailBody &= "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("ProdDetails").Rows(i2)("SFGCODE").ToString & "</td>"
						StrEmailBody &= "<td style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("ProdDetails").Rows(i2)("SFGNAME").ToString & "</td>"
						StrEmailBody &= "<td style='padding-left:10px;'>" & DsDetails.Tables("ProdDetails").Rows(i2)("WONO").ToString & "</td>"
						StrEmailBody &= "<td style='padding-left:10px;'>" & DsDetails.Tables("ProdDetails").Rows(i2)("BatchNo").ToString & "</td>"
						StrEmailBody &= "<td style='padding-left:10px;'>" & DsDetails.Tables("ProdDetails").Rows(i2)("BatchQty").ToString & "</td>"
						' The MFG and EXP values are turned to text and parsed back with CDate
						' before formatting. A NULL date gives an empty string that CDate cannot
						' parse, which throws into the empty Catch.
						StrEmailBody &= "<td style='padding-left:10px;'>" & CDate(DsDetails.Tables("ProdDetails").Rows(i2)("MFG").ToString).ToString("dd/MM/yyyy") & "," & CDate(DsDetails.Tables("ProdDetails").Rows(i2)("EXP").ToString).ToString("dd/MM/yyyy") & "</td></tr>"
					Next
				End If
				If StrDocType = "Issue" Then
					If DsDetails.Tables("Issue").Rows.Count > 0 Then
						StrEmailBody &= "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item Code</th>" & _
										"<th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item Name</th>" & _
										"<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>ArNumber  </th>" & _
										"<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity  </th> </tr>"
						Dim i3 As Integer
						For i3 = 0 To DsDetails.Tables("Issue").Rows.Count - 1
							StrEmailBody &= "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("Issue").Rows(i3)("Code").ToString & "</td>"
							StrEmailBody &= "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("Issue").Rows(i3)("Name").ToString & "</td>"
							StrEmailBody &= "<td style='padding-left:10px;'>" & DsDetails.Tables("Issue").Rows(i3)("Arnumber").ToString & "</td> "
							StrEmailBody &= "<td style='padding-left:10px;'>" & DsDetails.Tables("Issue").Rows(i3)("InQuantity").ToString & "</td> </tr>"
						Next
					End If
				End If

			ElseIf StrDocType = "PTNApprove" Or StrDocType = "PTN" Then
				If DsDetails.Tables("HDR").Rows.Count > 0 Then
					StrEmailBody &= "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> " & _
									"<tr><th style='border-bottom:1px solid #000000' align='center' colspan='4'>" & StrCompanyName & "</th></tr> " & _
									"<tr><th style='border-bottom:1px solid #000000' colspan='4' align = 'center'> PTN </th></tr>"
					StrEmailBody &= "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>PTN NO</th>" & _
									"<th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Name</th>" & _
									"<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>BatchNo</th> </tr>"
					Dim i4 As Integer
					For i4 = 0 To DsDetails.Tables("HDR").Rows.Count - 1
						StrEmailBody &= "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("HDR").Rows(i4)("DocumentNumber").ToString & "</td>"
						StrEmailBody &= "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("HDR").Rows(i4)("ProductName").ToString & "</td>"
						' "HDr" and "dtls" still find "HDR" and "DTLS", because
						' DataTableCollection falls back to a case-insensitive name match when
						' there is no exact one.
						StrEmailBody &= "<td style='padding-left:10px;'>" & DsDetails.Tables("HDr").Rows(i4)("BatchNo").ToString & "</td> </tr>"
						StrEmailBody &= "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>MFG Date</th>" & _
										"<th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Exp Date</th>" & _
										"<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch Size</th> </tr>"
						StrEmailBody &= "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & CDate(DsDetails.Tables("HDR").Rows(i4)("MFGDate").ToString).ToString("dd/MM/yyyy") & "</td>"
						StrEmailBody &= "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & CDate(DsDetails.Tables("HDR").Rows(i4)("ExpiryDate").ToString).ToString("dd/MM/yyyy") & "</td>"
						StrEmailBody &= "<td style='padding-left:10px;'>" & DsDetails.Tables("HDr").Rows(i4)("BatchQty").ToString & "</td> </tr>"

						' The detail loop sits inside the header loop and is not filtered by
						' document, so each header row is followed by every DTLS row. Quantity is
						' shown from Stock.InQuantity, not PTNData.Quantity.
						If DsDetails.Tables("dtls").Rows.Count > 0 Then
							StrEmailBody &= "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>PTN TYPE</th>" & _
											"<th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Name</th>" & _
											"<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity</th> </tr>"
							Dim i5 As Integer
							For i5 = 0 To DsDetails.Tables("dtls").Rows.Count - 1
								StrEmailBody &= "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("dtls").Rows(i5)("Name").ToString & "</td>"
								StrEmailBody &= "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & DsDetails.Tables("dtls").Rows(i5)("ProductName").ToString & "</td>"
								StrEmailBody &= "<td style='padding-left:10px;'>" & DsDetails.Tables("dtls").Rows(i5)("InQuantity").ToString & "</td> </tr>"
							Next
						End If
					Next
				End If
				StrEmailBody &= "</table>"

			End If
		Catch Ex As Exception
		Finally
			' Errors from any query or missing row are caught by the empty Catch above and go no
			' further. Only this close runs, and the caller receives no error.
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
		End Try
	End Sub

	''' <summary>
	''' Rewrites the pack lines of one existing BPR document inside a transaction. It deletes all
	''' the document's ProductionOrderProduct rows, re-inserts the Pack rows marked "New", and
	''' commits only if the document then still has lines. It returns a status message; Email runs
	''' with type "Update" when the 'SampleInvoiceEmail' parameter is true.
	''' </summary>
	Public Function UpdateData(ByVal DsDetails As DataSet, ByVal StrEmailID As String, ByVal mDeleteRow As String, ByRef ErrMSG As String) As String

		Dim ds As New DataSet
		Dim strStatus As String
		Dim DB_Connection As New DataBaseAccessSystem
		Dim C_Miscelleanous As New dsMiscelleanous
		Dim adp As New SqlDataAdapter
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim cmdInsert As New SqlCommand
		Dim DrInsert As SqlDataReader = Nothing
		' BeginTransaction throws on a closed connection, so this line requires dbConnection to
		' hand back an open one. It runs before Try, so a failure here is not caught or wrapped by
		' this method.
		Dim DbTransaction As SqlClient.SqlTransaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
		Dim Exc As Exception = Nothing
		Dim Protype, StrQuery As String
		Dim strReturn As String
		Dim strreturnEmail As String
		Dim ProductionorderProductID As String
		Dim StrNewID As String
		Dim StrDocumentID As String
		Dim da As New SqlDataAdapter
		Dim ds_View As New DataSet
		Dim StrEmailFlag As String
		Try
			If DsDetails.Tables("Pack").Rows.Count >= 0 Then

				' The first Pack row's ProductionOrderProductID column is used as the document
				' key: it drives the delete, the re-inserts and the check below. An empty Pack
				' table throws here and is rolled back in Catch.
				ProductionorderProductID = DsDetails.Tables("Pack").Rows(0)("ProductionOrderProductID").ToString

				' The delete removes every line of the document before anything is inserted. Only
				' rows marked "New" below are written back, so lines with any other status are
				' gone once the transaction commits.
				StrQuery = " Delete productionorderproduct where DocumentID= @DocumentID"

				With cmdInsert
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					.Transaction = DbTransaction
					.Parameters.Clear()
					.Parameters.AddWithValue("@DocumentID", DsDetails.Tables("Pack").Rows(0)("ProductionOrderProductID").ToString)
					.ExecuteNonQuery()
				End With
				'-------------------------------------
				'Insert the new pack rows into ProductionOrderProduct
				'-------------------------------------
				Dim iRow2 As Integer
				For iRow2 = 0 To DsDetails.Tables("Pack").Rows.Count - 1	 'Each row of pack
					If DsDetails.Tables("Pack").Rows(iRow2)("Status") = "New" Then
						' Each re-inserted line gets a fresh ID from GetNewID, taken on the same
						' transaction, so old line IDs are not kept.
						StrNewID = C_Miscelleanous.GetNewID(Connection, DbTransaction)
						StrQuery = " INSERT INTO [ProductionOrderProduct] ([ProductionOrderProductID], [ProductionOrderID], [ProductID], [BomId], [PlanQuantity], [Status], [Remarks], [DocumentID]) Values("
						StrQuery &= " '" & StrNewID & "', @ProductionOrderID,@PackID, @BomID, @PlanQuantity,'New',@Remarks, @DocumentID ) "
						With cmdInsert
							.Connection = Connection
							.CommandType = CommandType.Text
							.CommandText = StrQuery
							.Transaction = DbTransaction
							.Parameters.Clear()
							' The production order ID is always read from row 0, so all Pack rows
							' are assumed to belong to one production order.
							.Parameters.AddWithValue("@ProductionOrderID", DsDetails.Tables("Pack").Rows(0)("ProductionOrderID").ToString)
							.Parameters.AddWithValue("@PackID", DsDetails.Tables("Pack").Rows(iRow2)("PackID").ToString)
							.Parameters.AddWithValue("@BomID", DsDetails.Tables("Pack").Rows(iRow2)("BOMID").ToString)
							' NoOfPacks is passed as the raw cell value, unlike InsertData, which
							' converts it with Val first.
							.Parameters.AddWithValue("@PlanQuantity", DsDetails.Tables("Pack").Rows(iRow2)("NoOfPacks"))
							.Parameters.AddWithValue("@Remarks", DsDetails.Tables("Pack").Rows(iRow2)("Remarks").ToString)
							.Parameters.AddWithValue("@DocumentID", ProductionorderProductID)
							.ExecuteNonQuery()
						End With
					End If
				Next
			End If
			' This select still carries the transaction set on cmdInsert above. SqlCommand
			' requires that while a transaction is pending on the connection, and it lets the
			' query see the uncommitted inserts.
			StrQuery = "Select * from Document inner join ProductionOrderProduct on Document.documentID=ProductionOrderProduct.documentID where Document.documentID=@DocumentID"
			With cmdInsert
				.Connection = Connection
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Parameters.Clear()
				.Parameters.AddWithValue("@DocumentID", If(ProductionorderProductID, ""))
				da.SelectCommand = cmdInsert
				da.Fill(ds_View, "DTLS")
			End With

			StrQuery = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
			With cmdInsert
				.Connection = Connection
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				StrEmailFlag = .ExecuteScalar()
			End With

			' If the delete left the document empty (no "New" rows were supplied), everything is
			' rolled back and "NOT Updated !!!" is returned. The delete does not take effect on
			' its own.
			If ds_View.Tables("DTLS").Rows.Count > 0 Then
				DbTransaction.Commit()
				' The caller must also supply a "Document" table. Its first row's DocumentNumber
				' only appears in the success message.
				strReturn = "Document No.  " & DsDetails.Tables("Document").Rows(0)("DocumentNumber") & " " & "Updated Successfully"
				strStatus = "Update"
				' The parameter text is converted to Boolean for this comparison, so it has to
				' read as "True"/"False" or a number. Other text throws after the commit has
				' already happened.
				If StrEmailFlag = True Then
					Email(StrDocumentID, StrEmailID, strStatus, ErrMSG)
				End If
			Else
				DbTransaction.Rollback()
				strReturn = "NOT Updated !!!"
			End If

			ds = Nothing
			DrInsert = Nothing
			adp = Nothing
			C_Miscelleanous = Nothing
			DbTransaction = Nothing
			cmdInsert = Nothing
		Catch Ex As Exception
			strReturn = "ERROR : " & Ex.Message
			DbTransaction.Rollback()
			ds = Nothing
			DrInsert = Nothing
			adp = Nothing
			C_Miscelleanous = Nothing
			DbTransaction = Nothing
			cmdInsert = Nothing
			Exc = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not Exc Is Nothing Then
				Throw New ApplicationException(Exc.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exc.TargetSite.Name)
				Exc = Nothing
			End If
		End Try
		Return strReturn
	End Function
#End Region

	''' <summary>
	''' Returns the 'BMRTolerance' value from comParameter as a Double. With no row it returns 0; a
	''' value that is not numeric makes the implicit conversion throw, which is rewrapped like any
	''' other error.
	''' </summary>
	Public Function GetBMRTolerance() As Double
		Dim DB_Connection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim DrGet As SqlDataReader = Nothing
		Dim cmdGet As New SqlCommand
		Dim exc As Exception = Nothing
		Dim StrQuery As String
		Dim Retval As Double
		Try
			StrQuery = " Select ParamValue From comParameter Where ParamName = 'BMRTolerance'"
			With cmdGet
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				DrGet = .ExecuteReader(System.Data.CommandBehavior.Default)
			End With
			While DrGet.Read
				Retval = DrGet("ParamValue")
				' Only the first matching row is read; the loop is used as an "if there is a row"
				' test.
				Exit While
			End While
			DrGet.Close()
			cmdGet = Nothing
		Catch ex As Exception
			DrGet.Close()
			cmdGet = Nothing
			exc = ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not exc Is Nothing Then
				Throw New ApplicationException(exc.Message & ControlChars.NewLine & Me.GetType.Name & ":" & exc.TargetSite.Name)
				exc = Nothing
			End If
		End Try
		Return Retval
	End Function

	''' <summary>
	''' Returns the ProductionOrderProductID of a pack line at the location with status New,
	''' Approved or Issue. The loop overwrites Retval on every row, so the last row read wins. With
	''' no ORDER BY, which row that is depends on the server. With no rows the result is Nothing.
	''' </summary>
	Public Function GetNewBMRs(ByVal StrLocID As String) As String
		Dim DB_Connection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim DrGet As SqlDataReader = Nothing
		Dim cmdGet As New SqlCommand
		Dim exc As Exception = Nothing
		Dim StrQuery As String
		Dim Retval As String
		Try
			StrQuery = " Select Cast(ProductionOrderProduct.ProductionOrderProductID as Varchar(50)) as ProductionOrderProductID From ProductionOrderProduct"
			StrQuery &= " INNER JOIN Document ON (ProductionOrderProduct.DocumentID = Document.DocumentID) Where (ProductionOrderProduct.Status in  ('New', 'Approved', 'Issue'))"
			StrQuery &= " And (Document.LocationID= @LocationID) "
			With cmdGet
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
				DrGet = .ExecuteReader(System.Data.CommandBehavior.Default)
			End With
			While DrGet.Read
				Retval = DrGet("ProductionOrderProductID")
			End While
			DrGet.Close()
			cmdGet = Nothing
		Catch ex As Exception
			DrGet.Close()
			cmdGet = Nothing
			exc = ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not exc Is Nothing Then
				Throw New ApplicationException(exc.Message & ControlChars.NewLine & Me.GetType.Name & ":" & exc.TargetSite.Name)
				exc = Nothing
			End If
		End Try
		Return Retval
	End Function

	''' <summary>
	''' Returns True only when the 'AllowBMRBatchEntry' parameter, trimmed, equals "Y". No row
	''' leaves Retval Nothing, which Trim turns into "", so the result is False. If several rows
	''' exist, the last one read decides.
	''' </summary>
	Public Function CheckBatchEntry() As Boolean
		Dim DB_Connection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim DrGet As SqlDataReader = Nothing
		Dim cmdGet As New SqlCommand
		Dim exc As Exception = Nothing
		Dim StrQuery, Retval As String
		Dim Restd As Boolean
		Try
			StrQuery = "Select ParamValue From ComParameter Where ParamName = 'AllowBMRBatchEntry'"
			With cmdGet
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				DrGet = .ExecuteReader(System.Data.CommandBehavior.Default)
			End With
			While DrGet.Read
				Retval = DrGet("ParamValue")
			End While
			If Trim(Retval) = "Y" Then
				Restd = True
			Else
				Restd = False
			End If
			DrGet.Close()
			cmdGet = Nothing
		Catch ex As Exception
			DrGet.Close()
			cmdGet = Nothing
			exc = ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not exc Is Nothing Then
				Throw New ApplicationException(exc.Message & ControlChars.NewLine & Me.GetType.Name & ":" & exc.TargetSite.Name)
				exc = Nothing
			End If
		End Try
		Return Restd
	End Function

	''' <summary>
	''' Recalls a BPR document inside one transaction. New or Approved lines are just set to 'Rcll'.
	''' Issued lines are also set to 'Rcll' after checks that nothing downstream used them, and an
	''' 'RBPR' document is created together with copies of its WIP and stock movements. The incoming
	''' strStatus is overwritten by the stored status; DtLoginGate dates the new document.
	''' </summary>
	Public Function RecallBmr(ByVal strDocumentID As String, ByVal strStatus As String, ByVal DtLoginGate As Date) As String
		Dim DB_Connection As New DataBaseAccessSystem
		Dim C_Miscelleanous As New dsMiscelleanous
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim cmdInsert As New SqlCommand
		Dim adp As New SqlDataAdapter
		Dim Exc As Exception = Nothing
		' The transaction is begun before Try, so a closed connection here throws without being
		' wrapped or the connection being closed.
		Dim DbTransaction As SqlTransaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
		Dim DecimalPath, StrQuery As String
		Dim ds As New DataSet
		Dim STrNewDocID, NewBprno As String
		Try
			StrQuery = "Select Status from ProductionOrderProduct where DocumentID =@DocumentID "
			With cmdInsert
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				.Connection = Connection
				.Transaction = DbTransaction
				.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
				' The status of the first line of the document decides the path. A document with
				' no lines returns Nothing from ExecuteScalar, and .ToString then throws, which
				' rolls back and rethrows.
				strStatus = .ExecuteScalar.ToString
			End With
			' Any other stored status, including an existing 'Rcll', changes nothing; the empty
			' transaction still commits and the success text is returned.
			If strStatus = "New" Or strStatus = "Approved" Then
				StrQuery = "Update ProductionOrderProduct set Status='Rcll' where DocumentID =@DocumentID "
				With cmdInsert
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					.Transaction = DbTransaction
					.ExecuteNonQuery()
				End With
			ElseIf strStatus = "Issue" Or strStatus = "IssueEnd" Then
				' The status is updated before the checks below. Throwing from either check rolls
				' this update back along with everything else.
				StrQuery = "Update ProductionOrderProduct set Status='Rcll' where DocumentID =@DocumentID "
				With cmdInsert
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					.Transaction = DbTransaction
					.ExecuteNonQuery()
				End With

				'----------------------------------------------------------
				'Check if ptn has been taken then cannot cancel the issue
				'----------------------------------------------------------
				StrQuery = "Select * from Productionorderproduct where ActualQuantity>0 and DocumentID =@DocumentID"
				' A line with ActualQuantity > 0 means quantity was already reported against the
				' pack; the recall is refused with "PTN Already taken."
				With cmdInsert
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					.Transaction = DbTransaction
					adp.SelectCommand = cmdInsert
					adp.Fill(ds, "ProdOrder")
				End With
				If ds.Tables("ProdOrder").Rows.Count > 0 Then Throw New Exception("PTN Already taken.")

				' Any production document of a type other than 'PIS' that refers back to this BPR
				' through RefID also blocks the recall.
				StrQuery = "select * from ProductionDocument inner join document ON document.DocumentID=ProductionDocument.DocumentID"
				StrQuery &= " and document.DocumentType<>'PIS' and ProductionDocument.RefID=@DocumentID "
				With cmdInsert
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					.Transaction = DbTransaction
					adp.SelectCommand = cmdInsert
					adp.Fill(ds, "ProdDoc")
				End With
				If ds.Tables("ProdDoc").Rows.Count > 0 Then Throw New Exception("Some EMCM or OLRM Done.")

				'----------------------------------------------------------
				'END CODE Check if ptn has been taken then cannot cancel the issue
				'----------------------------------------------------------
				StrQuery = "Select Document.* from Document"
				' Loads the original document row; its company, location, year, currency, exchange
				' rate and preparer are copied onto the recall document.
				StrQuery &= " Where DocumentID =@DocumentID"
				With cmdInsert
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					adp.SelectCommand = cmdInsert
					adp.Fill(ds, "Document")
				End With

				With ds.Tables("Document").Rows(0)
					' Get_Doc_ID produces the next number for document type "RBPR" on the same
					' transaction, so the number is released again if the recall rolls back.
					NewBprno = C_Miscelleanous.Get_Doc_ID(Connection, DbTransaction, .Item("CompanyID").ToString, .Item("LocationID").ToString, "RBPR", .Item("YearID").ToString, DtLoginGate, "", "", "")
				End With

				'-----------------------------------------------------
				'New DocumentID for the recall document
				'-----------------------------------------------------
				With cmdInsert
					.CommandType = CommandType.Text
					' The new DocumentID comes from SQL Server's NEWID() so it can be embedded in
					' the text of the following inserts.
					.CommandText = "Select NewID()"
					.Connection = Connection
					.Transaction = DbTransaction
					STrNewDocID = .ExecuteScalar.ToString
				End With

				With ds.Tables("Document").Rows(0)
					StrQuery = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
					StrQuery &= " ,DocumentDate,DocumentNumber,UserDocumentNumber,CurrencyID"
					StrQuery &= " ,ExchangeRate,Remarks,Preparedby, PreparedDate,CreatedBy) VALUES("
					StrQuery &= " '" & STrNewDocID & "', @CompanyID,@LocationID,"
					StrQuery &= " NULL,@YearID,'RBPR',"
					' NewBprno goes in unquoted for DocumentNumber and quoted for
					' UserDocumentNumber, so it must be plain numeric text. Dates are written as
					' MM/dd/yyyy literals.
					StrQuery &= " '" & DtLoginGate.ToString("MM/dd/yyyy") & "'," & NewBprno & " ,"
					StrQuery &= " '" & NewBprno & "' ,"
					StrQuery &= " @CurrencyID,@ExchangeRate, NULL, "
					StrQuery &= " @PreparedBy,"
					StrQuery &= " '" & DtLoginGate.ToString("MM/dd/yyyy") & "',"
					StrQuery &= " @PreparedBy"
					StrQuery &= " )"
					' These join @DocumentID, which has been on the command since the first query.
					' Parameters are never cleared in this method, so every later statement sees
					' all of them.
					cmdInsert.Parameters.AddWithValue("@CompanyID", .Item("CompanyID").ToString)
					cmdInsert.Parameters.AddWithValue("@LocationID", .Item("LocationID").ToString)
					cmdInsert.Parameters.AddWithValue("@YearID", .Item("YearID").ToString)
					cmdInsert.Parameters.AddWithValue("@CurrencyID", .Item("CurrencyID").ToString)
					cmdInsert.Parameters.AddWithValue("@ExchangeRate", .Item("ExchangeRate").ToString)
					cmdInsert.Parameters.AddWithValue("@PreparedBy", Trim(.Item("PreparedBy")).ToString)
				End With
				With cmdInsert
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					.Connection = Connection
					.Transaction = DbTransaction
					.ExecuteNonQuery()
				End With

				StrQuery = "insert into stockwip"
				' The select list is positional: 0 comes first, then the source row's InQuantity,
				' so a source row with InQuantity 25 yields a new row with 0 then 25. This relies
				' on stockwip's column order matching the list, since the insert names no columns.
				StrQuery &= " Select NEWID(),'" & STrNewDocID & "',PlantID,ProductionOrderID,BomStageID,ProductID,ProductArID,Source,0,InQuantity,Status,refdocID"
				StrQuery &= " from stockwip where inquantity>0 and refdocID=@DocumentID"
				With cmdInsert
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					.Connection = Connection
					.Transaction = DbTransaction
					.ExecuteNonQuery()
				End With

				StrQuery = "insert into stock"
				' The stock rows copied are those belonging to the documents of the WIP rows
				' selected above. OutQuantity is placed before a literal 0, again relying purely
				' on column position in the stock table.
				StrQuery &= " Select NEWID(),'" & STrNewDocID & "',ProductID,StandardID,ProductArID,Batch,StoreID,AccountID,OutQuantity,0,Source,Cost,ReasonID"
				StrQuery &= " ,Status,IsPosted,RefQuantity,LCostFactor from stock where DocumentID in "
				StrQuery &= " (select DocumentID from StockWip where inquantity>0 and refdocID=@DocumentID)"
				With cmdInsert
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					.Connection = Connection
					.Transaction = DbTransaction
					.ExecuteNonQuery()
				End With
			End If
			DbTransaction.Commit()
			DecimalPath = "BPR has been recalled sucessfully Successfully"
			' Clearing the transaction after Commit keeps the Catch below from calling Rollback on
			' a committed transaction.
			DbTransaction = Nothing
		Catch Ex As Exception
			If Not DbTransaction Is Nothing Then DbTransaction.Rollback()
			DbTransaction = Nothing
			Exc = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			cmdInsert = Nothing
			If Not Exc Is Nothing Then
				Throw New ApplicationException(Exc.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exc.TargetSite.Name)
				Exc = Nothing
			End If
		End Try
		Return DecimalPath
	End Function

	''' <summary>
	''' Fills "Email" with active users (YN = 'y') who have an email address. It adds a bit column
	''' Isselect set to 0 on every row for the caller to tick.
	''' </summary>
	Public Function FrmEmail_Load() As DataSet
		Dim DBConnection As New DataBaseAccessSystem
		Dim Connection As SqlClient.SqlConnection = DBConnection.dbConnection
		Dim DAView As New SqlDataAdapter
		Dim cmdView As New SqlCommand
		Dim ds_View As New DataSet
		Dim StrQuery As String
		Dim Exce As Exception = Nothing
		Try
			StrQuery = "Select UserID, FullName, Email,Cast(0 as bit) as Isselect from comusermstr Where Email is not null and YN='y'"
			With cmdView
				.Connection = Connection
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				DAView.SelectCommand = cmdView
				DAView.Fill(ds_View, "Email")
			End With
			Return ds_View
		Catch Ex As Exception
			ds_View = Nothing
			Exce = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DBConnection = Nothing
			cmdView = Nothing
			' Setting ds_View to Nothing here does not affect the caller: the Return value was
			' already taken before Finally ran.
			ds_View = Nothing
			DAView = Nothing
			If Not Exce Is Nothing Then
				Throw New ApplicationException(Exce.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exce.TargetSite.Name)
				Exce = Nothing
			End If
		End Try
	End Function

	''' <summary>
	''' Creates a new BPR document and its pack lines in one transaction. It needs a "Document"
	''' table (the header from row 0) and a "Pack" table with ID, PackID, BomID, NoOfPacks and
	''' Remarks columns. It returns "Document No. n Inserted Successfully" and calls Email with type
	''' "BPR" after commit when 'SampleInvoiceEmail' is true.
	''' </summary>
	Public Function InsertData(ByVal DsDetails As DataSet, ByVal StrEmailID As String, ByRef Errmsg As String) As String
		Dim DocNumber As Double
		Dim ds As New DataSet
		Dim Exc As Exception = Nothing
		Dim StrReturn, StrEmailFlag As String
		Dim DB_Connection As New DataBaseAccessSystem
		Dim C_Miscelleanous As New dsMiscelleanous
		Dim i As Integer
		Dim adp As New SqlDataAdapter
		Dim Connection As SqlClient.SqlConnection = DB_Connection.dbConnection
		Dim cmdInsert As New SqlCommand
		Dim DrInsert As SqlDataReader = Nothing
		' BeginTransaction runs before Try, so this method also needs dbConnection to return an
		' open connection; failure here is neither caught nor wrapped.
		Dim DBTRANS As SqlClient.SqlTransaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
		Dim StrQuery, ProductionorderProductID, strDOcumentID As String
		Try
			If DsDetails.Tables("Document").Rows.Count > 0 Then

				' The next number for the document's type, company, location and year is reserved
				' on this transaction, so a rollback gives the number back along with the inserts.
				DocNumber = C_Miscelleanous.Get_Doc_ID(Connection, DBTRANS, DsDetails.Tables("Document").Rows(0)("CompanyID"), DsDetails.Tables("Document").Rows(0)("LocationID"), DsDetails.Tables("Document").Rows(0)("DocumentType"), DsDetails.Tables("Document").Rows(0)("YearID"), DsDetails.Tables("Document").Rows(0)("DocumentDate"), "", "", "")
				' CInt rounds to the nearest whole number, with halves going to the even neighbour
				' (12.5 becomes 12, 13.5 becomes 14).
				DocNumber = CInt(DocNumber)
				strDOcumentID = C_Miscelleanous.GetNewID(Connection, DBTRANS)
				With DsDetails.Tables("Document").Rows(0)
					StrQuery = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
					StrQuery &= " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
					StrQuery &= " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
					StrQuery &= " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
					' The new ID from GetNewID is embedded as text because it is also written into
					' every pack line below.
					StrQuery &= " '" & strDOcumentID & "', @CompanyID,"
					StrQuery &= " @LocationID,@LOBID ,"
					StrQuery &= " @YearID, @DocumentType,"
					StrQuery &= " NULL, "
					StrQuery &= " '" & CDate(.Item("DocumentDate")).ToString("MM/dd/yyyy") & "',"
					StrQuery &= " " & DocNumber & ","
					StrQuery &= " '" & DocNumber & "', "
					StrQuery &= " NULL, "
					StrQuery &= " NULL, "
					StrQuery &= " @CurrencyID, "
					StrQuery &= " @ExchangeRate"
					StrQuery &= " ,NULL,NULL,NULL,@UserID,NULL "
					StrQuery &= " ) "
					cmdInsert.Parameters.AddWithValue("@CompanyID", .Item("CompanyID").ToString)
					cmdInsert.Parameters.AddWithValue("@LocationID", .Item("LocationID").ToString)
					cmdInsert.Parameters.AddWithValue("@LOBID", .Item("LOBID").ToString)
					cmdInsert.Parameters.AddWithValue("@YearID", .Item("YearID").ToString)
					cmdInsert.Parameters.AddWithValue("@DocumentType", .Item("DocumentType").ToString)
					cmdInsert.Parameters.AddWithValue("@CurrencyID", .Item("CurrencyID").ToString)
					' A blank ExchangeRate is stored as NULL rather than as an empty string.
					cmdInsert.Parameters.AddWithValue("@ExchangeRate", IIf(Not Trim(.Item("ExchangeRate")) = "", Trim(.Item("ExchangeRate")), DBNull.Value))
					cmdInsert.Parameters.AddWithValue("@UserID", .Item("UserID").ToString)
				End With
				With cmdInsert
					.Connection = Connection
					.CommandType = CommandType.Text
					.CommandText = StrQuery
					.Transaction = DBTRANS
					.ExecuteNonQuery()
				End With
			End If

			' Pack rows are read even when no Document row was inserted above; the header block is
			' skipped only when "Document" is empty.
			For i = 0 To DsDetails.Tables("Pack").Rows.Count - 1
				' Rows with an empty NoOfPacks are skipped, so only packs the user gave a quantity
				' for become lines.
				If Not DsDetails.Tables("Pack").Rows(i)("NoOfPacks") = "" Then
					With DsDetails.Tables("Pack").Rows(i)
						ProductionorderProductID = C_Miscelleanous.GetNewID(Connection, DBTRANS)
						StrQuery = " INSERT INTO [ProductionOrderProduct] ([ProductionOrderProductID], [ProductionOrderID], [ProductID], [BomId], [PlanQuantity], [Status], [DocumentID], [Remarks]) Values("
						StrQuery &= " '" & Trim(ProductionorderProductID) & "', @ProductionOrderID, @PackID,@BomID, @PlanQuantity, 'New','" & strDOcumentID & "',@Remarks ) "
						' Clearing here also drops the header's parameters before the first line
						' insert, so each line binds only its own five values.
						cmdInsert.Parameters.Clear()
						' Column "ID" holds the production order the pack line belongs to.
						cmdInsert.Parameters.AddWithValue("@ProductionOrderID", Trim(.Item("ID")))
						cmdInsert.Parameters.AddWithValue("@PackID", Trim(.Item("PackID")))
						cmdInsert.Parameters.AddWithValue("@BomID", Trim(.Item("BomID")))
						' Val reads the leading number and ignores what follows: "12.5" gives
						' 12.5, "7 boxes" gives 7, and "abc" gives 0.
						cmdInsert.Parameters.AddWithValue("@PlanQuantity", Val(Trim(.Item("NoOfPacks"))))
						cmdInsert.Parameters.AddWithValue("@Remarks", Trim(.Item("Remarks")))
					End With

					With cmdInsert
						.Connection = Connection
						.CommandType = CommandType.Text
						.CommandText = StrQuery
						.Transaction = DBTRANS
						.ExecuteNonQuery()
					End With
				End If
			Next

			With DsDetails.Tables("Document").Rows(0)
			End With

			'--------------------------------------------
			' Code to take Email Parameter
			'--------------------------------------------
			StrQuery = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
			' This read runs on the command that still carries the pending transaction, before
			' Commit.
			With cmdInsert
				.Connection = Connection
				.CommandType = CommandType.Text
				.CommandText = StrQuery
				StrEmailFlag = .ExecuteScalar()
			End With

			DBTRANS.Commit()
			ds = Nothing
			DrInsert = Nothing
			adp = Nothing
			C_Miscelleanous = Nothing
			' DBTRANS is cleared right after Commit so that an error later in Try (such as the
			' flag conversion below) skips the Rollback in Catch.
			DBTRANS = Nothing
			cmdInsert = Nothing
			StrReturn = "Document No.  " & DocNumber & " " & "Inserted Successfully"
			Dim Str As String
			Str = "BPR"
			' The flag text is converted to Boolean, so it must read as "True"/"False" or a
			' number. Email runs after commit on its own connection, and any error inside it stays
			' there.
			If StrEmailFlag = True Then
				Email(strDOcumentID, StrEmailID, Str, Errmsg)
			End If
		Catch Ex As Exception
			StrReturn = "ERROR : " & Ex.Message
			If Not IsNothing(DBTRANS) Then DBTRANS.Rollback()
			ds = Nothing
			DrInsert = Nothing
			adp = Nothing
			C_Miscelleanous = Nothing
			DBTRANS = Nothing
			cmdInsert = Nothing
			Exc = Ex
		Finally
			If Connection.State = ConnectionState.Open Then
				Connection.Close()
			End If
			Connection = Nothing
			DB_Connection = Nothing
			If Not Exc Is Nothing Then
				Throw New ApplicationException(Exc.Message & ControlChars.NewLine & Me.GetType.Name & ":" & Exc.TargetSite.Name)
				Exc = Nothing
			End If


		End Try
		Return StrReturn
	End Function
End Class
