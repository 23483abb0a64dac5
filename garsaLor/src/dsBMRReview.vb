Imports System.Data.SqlClient
Imports System.Math
Imports garsaLor.DataBaseAccessSystem
Partial Public Class dsBMRReview
    ''Default store for water
    Private Const StoreID As String = "{505B61F8-CB24-4528-8DA1-8C12BEE2DD8E}"
    ''Default store for finished good and sampling
    Private Const FGStoreID As String = "{C013FA8E-3FA9-11D6-B3AE-0050BA899FDD}"
    ''String For Lot no
    Private StrLot As String
    ''Find balanceQty
    Private dBalQty As Double
    ''Object declaration
    Private DsDetails As New DataSet
    Private RoundOffValue As Double
    Private iRoundOffVal As Integer
    Private ObjMisc As New dsMiscelleanous
    Private dblBufferSize As Double
    Private dblNewBatchFactor As Double
    Private dblOldBalQty As Double
    Private dblnewbatchSize As Double
    Private dblOutput As Double

#Region " explode for bom and bpi"
    ''' <summary>
    ''' Issue-time entry point. It opens its own connection and ReadCommitted transaction and runs
    ''' ExplodeBom_New with the water flag False. When a water product is configured, only its rows
    ''' come back, each with ReqQty already reduced by the quantities allocated so far. The Return
    ''' inside Try still runs Finally, which closes the connection after the commit.
    ''' </summary>
    Public Function ExplodeBom_WhileIssue(ByVal Tag As String, ByVal StrLocID As String, ByVal dtLogindate As Date, ByVal StrFilter As String) As DataSet
        Dim Err As Exception = Nothing
        Dim con As SqlConnection = Nothing
        Dim objDbase As New DataBaseAccessSystem
        Dim ObjData As DataSet
        Dim ObjTrans As SqlTransaction
        con = objDbase.dbConnection()
        ' The transaction puts the comparameter, BOM and stock lot reads on one connection under
        ' one commit or rollback, and ReadCommitted lets each read see only committed rows.
        ObjTrans = con.BeginTransaction(IsolationLevel.ReadCommitted)
        Try
            ObjData = ExplodeBom_New(Tag, StrLocID, dtLogindate, StrFilter, con, ObjTrans, False)
            ' The commit is reached only after ExplodeBom_New has also loaded the stock lots and
            ' allocation data, so no partial result is returned.
            ObjTrans.Commit()
            Return ObjData
        Catch ex As Exception
            ' Roll back first, then keep the exception so Finally can close the connection before
            ' rethrowing.
            ObjTrans.Rollback()
            Err = ex
        Finally
            ' This runs on both paths, including after the Return inside the Try.
            If con.State = ConnectionState.Open Then con.Close()
            con = Nothing
            objDbase = Nothing
            If Not Err Is Nothing Then
                ' The inner method already wrapped the original error with a class:method line,
                ' and this wraps it once more. The caller therefore sees the original text
                ' followed by one such line per layer.
                Throw New ApplicationException(Err.Message & vbCrLf & TypeName(Me) & ":" & Err.TargetSite.Name)
            End If
            Err = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Review entry point with the same connection, transaction and error handling as
    ''' ExplodeBom_WhileIssue. It calls the overload below with the water flag True, so configured
    ''' water rows are left out and ReqQty is the planned quantity with no allocations subtracted.
    ''' </summary>
    Public Function ExplodeBom(ByVal Tag As String, ByVal StrLocID As String, ByVal dtLogindate As Date, ByVal StrFilter As String) As DataSet
        Dim Err As Exception = Nothing
        Dim con As SqlConnection = Nothing
        Dim objDbase As New DataBaseAccessSystem
        Dim ObjData As DataSet
        Dim ObjTrans As SqlTransaction
        con = objDbase.dbConnection()
        ObjTrans = con.BeginTransaction(IsolationLevel.ReadCommitted)
        Try
            ObjData = ExplodeBom(Tag, StrLocID, dtLogindate, StrFilter, con, ObjTrans, True)
            ObjTrans.Commit()
            Return ObjData
        Catch ex As Exception
            ObjTrans.Rollback()
            Err = ex
        Finally
            If con.State = ConnectionState.Open Then con.Close()
            con = Nothing
            objDbase = Nothing
            If Not Err Is Nothing Then
                Throw New ApplicationException(Err.Message & vbCrLf & TypeName(Me) & ":" & Err.TargetSite.Name)
            End If
            Err = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the BOM requirement table for every production order at the location and, through
    ''' CopyProductArToTemp, the stock lot table, both in the class field DsDetails. It then hands
    ''' that DataSet to the caller and starts a fresh one. It runs on the caller's connection and
    ''' transaction and never commits or closes them. blnExcludeWater arrives as text: the wrappers
    ''' pass True or False, and VB converts that back to Boolean for the comparison further down.
    ''' </summary>
    Public Function ExplodeBom(ByVal Tag As String, ByVal StrLocID As String, ByVal dtLogindate As Date, ByVal StrFilter As String, ByVal ObjConn As SqlConnection, ByVal sqltran As SqlTransaction, ByVal blnExcludeWater As String) As DataSet
        Dim IntCount As Integer
        Dim ObjMisc As New dsMiscelleanous
        Dim StrQuery, StrWaterID As String
        Dim intRowCount As Integer
        Dim cmdbom As New SqlCommand
        Dim AdptbOM As New SqlDataAdapter
        Dim err As Exception = Nothing
        Try
            ' This only matters when DsDetails still holds a BOM table from earlier. The loop
            ' walks backwards so that deleting a row does not shift the index of rows still to
            ' visit.
            If Not IsNothing(DsDetails.Tables("BOM")) Then
                If DsDetails.Tables("BOM").Rows.Count > 0 Then
                    For IntCount = DsDetails.Tables("BOM").Rows.Count - 1 To 0 Step -1
                        DsDetails.Tables("BOM").Rows(IntCount).Delete()
                    Next IntCount
                End If
            End If
            ' A GstrWaterProdID row must exist in comparameter. With no row, ExecuteScalar returns
            ' Nothing and ToString throws, which ends in the Catch below. ISNULL turns a stored
            ' NULL into an empty string, and an empty string switches the water filter off.
            StrQuery = "Select ISNULL(ParamValue,'') from comparameter Where paramName='GstrWaterProdID'"
            With cmdbom
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                .Connection = ObjConn
                .Transaction = sqltran
                StrWaterID = .ExecuteScalar.ToString
            End With
            ''Following Query For Bom Table
            StrQuery = " SELECT document.UserDocumentNumber as DocumentNumber,document.DocumentDate, "
            StrQuery &= " CAST(ProductionOrder.ProductionOrderID AS Varchar(50)) AS ProductionOrderID, "
            StrQuery &= " CAST(ProductionOrder.PlantID AS Varchar(50)) AS PlantID,"
            StrQuery &= " CAST(ProductionOrder.SemiProductID AS Varchar(50)) AS ProductID, "
            StrQuery &= " ProductPlant.BatchSize AS ProductBatchSize,Product.Name as ProductName,"
            StrQuery &= " Code_STD.Name as PharmaGrp,Code_Item.Name as UnitName,"
            StrQuery &= " Product.Code as ProductCode, Product.OldCode as ProductOldCode, "
            StrQuery &= " ProductType.Name as ItemType, Item.Code as ItemCode, "
            StrQuery &= " Item.OldCode as ItemOldCode, Item.Name as ItemName, "
            StrQuery &= " ProductionOrder.ExpiryDate AS ProductExpiryDate, "
            StrQuery &= " CAST(ProductionOrder.BomID AS Varchar(50)) AS BOMID,"
            StrQuery &= " CAST(BomStageProduct.BomStageID AS Varchar(50)) AS BomStageID, "
            StrQuery &= " BomStage.StageOrder AS StageOrder,"
            StrQuery &= " BomStageProduct.MovementType AS MovementType, "
            StrQuery &= " CAST(BomStageProduct.BomStageProductID AS Varchar(50)) AS BomStageProductID,"
            StrQuery &= " CAST(BomStageProduct.ProductID AS Varchar(50)) AS ItemID,"
            StrQuery &= " ProductionOrder.ShelfLifeInMonths as ShelfLifeInMonths, "
            StrQuery &= " CAST(BomStageProduct.StandardID AS Varchar(50)) AS StandardID, "
            StrQuery &= " BomStageProduct.ExplosionOrder AS ExplosionOrder, "
            ' Requirement per line: consumables and buffer-calculated lines use the BOM quantity
            ' as is. Every other line is scaled by the order's CapicityRate; for example, quantity
            ' 2.5 with rate 4 gives ReqQty 10.
            StrQuery &= " Case BomStageProduct.IngredientState When 'Consumables' Then BomStageProduct.Quantity "
            StrQuery &= " Else Case BomStageProduct.IsBufferCalc When 1 THEN BomStageProduct.Quantity Else "
            StrQuery &= " BomStageProduct.Quantity * ProductionOrder.CapicityRate  End  END AS ReqQty, "
            StrQuery &= " CAST(BomStageProduct.FormulaID AS Varchar(50)) AS FormulaID, "
            StrQuery &= " ProductMaterial.RoundOffValue AS ItemRoundOffValue, "
            StrQuery &= " BomStageProduct.IsMain AS IsMain, BomStageProduct.IngredientState AS IngredientState,bom.IsVariant, "
            StrQuery &= " BomStageProduct.IsReqQCCal, BomStageProduct.AdjustedFrom, BomStagePRoduct.IsBufferCalc, BomStage.FillVolume, BomStage.StandardPotency, Stage.Name as StageName "
            ' The nested joins close from the inside out. ProductionOrder, ProductPlant and
            ' Document are joined first and attached to BomStage on BomID. That whole group is
            ' then attached to Item on the line's product, so each BOM input line appears once per
            ' production order that uses its BOM.
            StrQuery &= " FROM Product Item "
            StrQuery &= " INNER JOIN BomStage "
            StrQuery &= " INNER JOIN BomStageProduct ON BomStage.BomStageID = BomStageProduct.BomStageID "
            StrQuery &= " INNER JOIN CODE as STAGE ON BomStage.StageID = Stage.CodeID "
            StrQuery &= " INNER JOIN Bom ON BomStage.BomID = Bom.BomID "
            StrQuery &= " INNER JOIN Product Product ON Bom.ProductID = Product.ProductID "
            StrQuery &= " INNER JOIN ProductionOrder "
            StrQuery &= " INNER JOIN ProductPlant ON ProductionOrder.PlantID = ProductPlant.PlantID "
            StrQuery &= " AND ProductionOrder.SemiProductID = ProductPlant.SemiProductID "
            StrQuery &= " INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID ON BomStage.BomID = ProductionOrder.BomID ON "
            StrQuery &= " Item.ProductID = BomStageProduct.ProductID "
            StrQuery &= " LEFT OUTER JOIN ProductMaterial ON BomStageProduct.ProductID = ProductMaterial.ProductID LEFT OUTER JOIN Formula ON BomStageProduct.FormulaID = Formula.FormulaID"
            StrQuery &= " left outer JOIN Code Code_STD ON Code_STD.CodeID = BOMStageProduct.StandardID "
            StrQuery &= " INNER JOIN Code Code_Item ON Item.UnitID=Code_Item.CodeId"
            StrQuery &= " Inner Join ProductType on ProductType.ProductTypeID = Item.ProductTypeID"
            ' Keeps only input lines at the requested location and drops lines whose state is WIP
            ' Item. A NULL state or movement type is compared as an empty string.
            StrQuery &= " WHERE (Document.LocationID = @LocationID) AND "
            StrQuery &= " (ISNULL(BomStageProduct.IngredientState, '') <> 'WIP Item') "
            StrQuery &= " AND (ISNULL(BomStageProduct.MovementType, '') = 'Input') "
            ' Any non-blank Tag selects BPI documents; a blank or all-space Tag selects BMR
            ' documents.
            If Len(Trim(Tag)) <> 0 Then
                StrQuery &= " AND Document.DocumentType='BPI'"
            Else
                StrQuery &= " AND Document.DocumentType='BMR'  "
            End If
            ' StrFilter goes into the IN list exactly as written, so it must already be a
            ' comma-separated list of quoted production order IDs. An empty string means all
            ' orders at the location.
            If StrFilter <> "" Then
                StrQuery = StrQuery & " And ProductionOrder.ProductionOrderID IN(" & StrFilter & ")"
            End If

            ' With no water product configured, neither branch applies and water lines stay in the
            ' result whatever the flag says.
            If StrWaterID <> "" Then
                If blnExcludeWater = True Then
                    StrQuery = StrQuery & " And BomStageProduct.ProductID not IN(@WaterID)"
                Else
                    StrQuery = StrQuery & " And BomStageProduct.ProductID IN(@WaterID)"
                End If
            End If
            ' Rows come back stage by stage, and in explosion order within each stage.
            StrQuery &= " ORDER BY BOMStage.StageOrder, BomStageProduct.ExplosionOrder ASC "
            With cmdbom
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                .Connection = ObjConn
                .Transaction = sqltran
                ' A Nothing location is sent as an empty string.
                .Parameters.AddWithValue("@LocationID", If(StrLocID, String.Empty))
                .Parameters.AddWithValue("@WaterID", StrWaterID)
            End With
            ' Fill creates the BOM table on first use and adds the fetched rows to it.
            If Not IsNothing(ObjConn) Then
                AdptbOM.SelectCommand = cmdbom
                AdptbOM.Fill(DsDetails, "BOM")
            End If

            'Adding Product expiry for batching screen
            If DsDetails.Tables("BOM").Rows.Count > 0 Then
                For intRowCount = 0 To DsDetails.Tables("BOM").Rows.Count - 1
                    If Not IsDBNull(DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate")) Then
                        DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate") = DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate")
                    Else
                        If Not IsDBNull(DsDetails.Tables("BOM").Rows(intRowCount)("ShelfLifeInMonths")) Then
                            DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate") = DateAdd(DateInterval.Month, Val(DsDetails.Tables("BOM").Rows(intRowCount)("ShelfLifeInMonths")), dtLogindate)
                        Else
                            DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate") = DateAdd(DateInterval.Month, 0, dtLogindate)
                        End If
                    End If
                Next
            End If
            ' This must run before DsDetails is replaced below, because it loads its tables into
            ' the same DataSet; the caller receives BOM and ProductAr together.
            CopyProductArToTemp(Tag, StrLocID, ObjConn, sqltran)
            ExplodeBom = DsDetails
            ' The returned DataSet now belongs to the caller. A new one keeps the next call on
            ' this instance from adding to it.
            DsDetails = New DataSet
            cmdbom = Nothing
        Catch ex As Exception
            ' On failure the partly filled DataSet is dropped so the next call starts empty. The
            ' error is then rethrown, wrapped, after the Try.
            DsDetails = New DataSet
            cmdbom = Nothing
            err = ex
        End Try
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function
    ''' <summary>
    ''' Same as the ExplodeBom overload except for the requirement. It joins
    ''' ProductionOrderAllocation and groups the rows, so ReqQty is what is still left to allocate,
    ''' and consumable or buffer lines get no special case. There is no ORDER BY, so rows come back
    ''' in whatever order the server produces.
    ''' </summary>
    Public Function ExplodeBom_New(ByVal Tag As String, ByVal StrLocID As String, ByVal dtLogindate As Date, ByVal StrFilter As String, ByVal ObjConn As SqlConnection, ByVal sqltran As SqlTransaction, ByVal blnExcludeWater As String) As DataSet
        Dim IntCount As Integer
        Dim ObjMisc As New dsMiscelleanous
        Dim StrQuery, StrWaterID As String
        Dim intRowCount As Integer
        Dim cmdbom As New SqlCommand
        Dim AdptbOM As New SqlDataAdapter
        Dim err As Exception = Nothing
        Try
            If Not IsNothing(DsDetails.Tables("BOM")) Then
                If DsDetails.Tables("BOM").Rows.Count > 0 Then
                    For IntCount = DsDetails.Tables("BOM").Rows.Count - 1 To 0 Step -1
                        DsDetails.Tables("BOM").Rows(IntCount).Delete()
                    Next IntCount
                End If
            End If
            StrQuery = "Select ISNULL(ParamValue,'') from comparameter Where paramName='GstrWaterProdID'"
            With cmdbom
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                .Connection = ObjConn
                .Transaction = sqltran
                StrWaterID = .ExecuteScalar.ToString
            End With

            ' The columns match the ExplodeBom BOM query one for one, so callers can read either
            ' result the same way; only ReqQty is computed differently.
            StrQuery = " SELECT document.UserDocumentNumber as DocumentNumber,document.DocumentDate, "
            StrQuery &= " CAST(ProductionOrder.ProductionOrderID AS Varchar(50)) AS ProductionOrderID, "
            StrQuery &= " CAST(ProductionOrder.PlantID AS Varchar(50)) AS PlantID,"
            StrQuery &= " CAST(ProductionOrder.SemiProductID AS Varchar(50)) AS ProductID, "
            StrQuery &= " ProductPlant.BatchSize AS ProductBatchSize,Product.Name as ProductName,"
            StrQuery &= " Code_STD.Name as PharmaGrp,Code_Item.Name as UnitName,"
            StrQuery &= " Product.Code as ProductCode, Product.OldCode as ProductOldCode, "
            StrQuery &= " ProductType.Name as ItemType, Item.Code as ItemCode, "
            StrQuery &= " Item.OldCode as ItemOldCode, Item.Name as ItemName, "
            StrQuery &= " ProductionOrder.ExpiryDate AS ProductExpiryDate, "
            StrQuery &= " CAST(ProductionOrder.BomID AS Varchar(50)) AS BOMID,"
            StrQuery &= " CAST(BomStageProduct.BomStageID AS Varchar(50)) AS BomStageID, "
            StrQuery &= " BomStage.StageOrder AS StageOrder,"
            StrQuery &= " BomStageProduct.MovementType AS MovementType, "
            StrQuery &= " CAST(BomStageProduct.BomStageProductID AS Varchar(50)) AS BomStageProductID,"
            StrQuery &= " CAST(BomStageProduct.ProductID AS Varchar(50)) AS ItemID,"
            StrQuery &= " ProductionOrder.ShelfLifeInMonths as ShelfLifeInMonths, "
            StrQuery &= " CAST(BomStageProduct.StandardID AS Varchar(50)) AS StandardID, "
            StrQuery &= " BomStageProduct.ExplosionOrder AS ExplosionOrder, "
            ' The allocation join repeats a BOM line once per allocation row, and AVG gives back
            ' its single planned quantity; the allocations are then summed and subtracted.
            ' Example: quantity 5 at rate 2 is 10, and allocations of 3 and 4 leave 3. With no
            ' allocation, SUM over ISNULL gives 0 and ReqQty stays 10.
            StrQuery &= " AVG((BomStageProduct.Quantity * ProductionOrder.CapicityRate))- SUM(ISNULL(ProductionOrderAllocation.AllocatedQuantity, 0)) AS ReqQty,"
            StrQuery &= " CAST(BomStageProduct.FormulaID AS Varchar(50)) AS FormulaID, "
            StrQuery &= " ProductMaterial.RoundOffValue AS ItemRoundOffValue, "
            StrQuery &= " BomStageProduct.IsMain AS IsMain, BomStageProduct.IngredientState AS IngredientState,bom.IsVariant, "
            StrQuery &= " BomStageProduct.IsReqQCCal, BomStageProduct.AdjustedFrom, BomStagePRoduct.IsBufferCalc, BomStage.FillVolume, BomStage.StandardPotency, Stage.Name as StageName "
            StrQuery &= " FROM Product Item "
            StrQuery &= " INNER JOIN BomStage "
            StrQuery &= " INNER JOIN BomStageProduct ON BomStage.BomStageID = BomStageProduct.BomStageID "
            StrQuery &= " INNER JOIN CODE as STAGE ON BomStage.StageID = Stage.CodeID "
            StrQuery &= " INNER JOIN Bom ON BomStage.BomID = Bom.BomID "
            StrQuery &= " INNER JOIN Product Product ON Bom.ProductID = Product.ProductID "
            StrQuery &= " INNER JOIN ProductionOrder "
            StrQuery &= " INNER JOIN ProductPlant ON ProductionOrder.PlantID = ProductPlant.PlantID "
            StrQuery &= " AND ProductionOrder.SemiProductID = ProductPlant.SemiProductID "
            StrQuery &= " INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID ON BomStage.BomID = ProductionOrder.BomID ON "
            StrQuery &= " Item.ProductID = BomStageProduct.ProductID "
            StrQuery &= " LEFT OUTER JOIN ProductMaterial ON BomStageProduct.ProductID = ProductMaterial.ProductID LEFT OUTER JOIN Formula ON BomStageProduct.FormulaID = Formula.FormulaID"
            StrQuery &= " left outer JOIN Code Code_STD ON Code_STD.CodeID = BOMStageProduct.StandardID "
            ' Allocation rows match on stage, production order and product together, so each
            ' allocation is counted against the BOM line with that stage, order and product.
            StrQuery &= " LEFT OUTER JOIN ProductionOrderAllocation  ON "
            StrQuery &= " BomStageProduct.BomStageID = ProductionOrderAllocation.BomStageID AND "
            StrQuery &= " ProductionOrder.ProductionOrderID = ProductionOrderAllocation.ProductionOrderID AND "
            StrQuery &= " BomStageProduct.ProductID = ProductionOrderAllocation.ProductID "
            StrQuery &= " INNER JOIN Code Code_Item ON Item.UnitID=Code_Item.CodeId"
            StrQuery &= " Inner Join ProductType on ProductType.ProductTypeID = Item.ProductTypeID"
            StrQuery &= " WHERE (Document.LocationID = @LocationID) AND "
            StrQuery &= " (ISNULL(BomStageProduct.IngredientState, '') <> 'WIP Item') "
            StrQuery &= " AND (ISNULL(BomStageProduct.MovementType, '') = 'Input') "
            If Len(Trim(Tag)) <> 0 Then
                StrQuery &= " AND Document.DocumentType='BPI'"
            Else
                StrQuery &= " AND Document.DocumentType='BMR'  "
            End If
            If StrFilter <> "" Then
                StrQuery = StrQuery & " And ProductionOrder.ProductionOrderID IN(" & StrFilter & ")"
            End If

            If StrWaterID <> "" Then
                If blnExcludeWater = True Then
                    StrQuery = StrQuery & " And BomStageProduct.ProductID not IN(@WaterID)"
                Else
                    StrQuery = StrQuery & " And BomStageProduct.ProductID IN(@WaterID)"
                End If
            End If
            ' Every non-aggregated column is listed so that each BOM line of each production order
            ' stays a single row.
            StrQuery &= " GROUp by document.UserDocumentNumber ,document.DocumentDate,  ProductionOrder.ProductionOrderID,  "
            StrQuery &= " ProductionOrder.PlantID , ProductionOrder.SemiProductID ,  "
            StrQuery &= " ProductPlant.BatchSize ,Product.Name , Code_STD.Name ,Code_Item.Name , "
            StrQuery &= " Product.Code , Product.OldCode ,  ProductType.Name , Item.Code ,  "
            StrQuery &= " Item.OldCode , Item.Name,  ProductionOrder.ExpiryDate ,  "
            StrQuery &= " ProductionOrder.BomID , BomStageProduct.BomStageID ,  "
            StrQuery &= " BomStage.StageOrder , BomStageProduct.MovementType ,  "
            StrQuery &= " BomStageProduct.BomStageProductID , "
            StrQuery &= " BomStageProduct.ProductID , ProductionOrder.ShelfLifeInMonths ,  "
            StrQuery &= " BomStageProduct.StandardID ,  BomStageProduct.ExplosionOrder,   "
            StrQuery &= " BomStageProduct.FormulaID,ProductMaterial.RoundOffValue ,  "
            StrQuery &= " BomStageProduct.IsMain , BomStageProduct.IngredientState ,bom.IsVariant,  BomStageProduct.IsReqQCCal, "
            StrQuery &= " BomStageProduct.AdjustedFrom, BomStagePRoduct.IsBufferCalc, BomStage.FillVolume, BomStage.StandardPotency, Stage.Name"
            With cmdbom
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                .Connection = ObjConn
                .Transaction = sqltran
                .Parameters.AddWithValue("@LocationID", If(StrLocID, String.Empty))
                .Parameters.AddWithValue("@WaterID", StrWaterID)
            End With
            If Not IsNothing(ObjConn) Then
                AdptbOM.SelectCommand = cmdbom
                AdptbOM.Fill(DsDetails, "BOM")
            End If

            'Adding Product expiry for batching screen
            If DsDetails.Tables("BOM").Rows.Count > 0 Then
                For intRowCount = 0 To DsDetails.Tables("BOM").Rows.Count - 1
                    If Not IsDBNull(DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate")) Then
                        DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate") = DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate")
                    Else
                        If Not IsDBNull(DsDetails.Tables("BOM").Rows(intRowCount)("ShelfLifeInMonths")) Then
                            DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate") = DateAdd(DateInterval.Month, Val(DsDetails.Tables("BOM").Rows(intRowCount)("ShelfLifeInMonths")), dtLogindate)
                        Else
                            DsDetails.Tables("BOM").Rows(intRowCount)("ProductExpiryDate") = DateAdd(DateInterval.Month, 0, dtLogindate)
                        End If
                    End If
                Next
            End If
            ' As in ExplodeBom, the stock lots are loaded before DsDetails is handed over and
            ' replaced.
            CopyProductArToTemp(Tag, StrLocID, ObjConn, sqltran)
            ExplodeBom_New = DsDetails
            DsDetails = New DataSet
            cmdbom = Nothing
        Catch ex As Exception
            DsDetails = New DataSet
            cmdbom = Nothing
            err = ex
        End Try
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing

    End Function
#End Region

#Region "Alloc into table "
    ''' <summary>
    ''' Loads the usable stock lots at the location into DsDetails.ProductAr, oldest first, then
    ''' calls BMRAllocation on the same connection and transaction. It works on the class field
    ''' DsDetails, so it runs inside ExplodeBom or ExplodeBom_New before they reset that field.
    ''' </summary>
    Private Sub CopyProductArToTemp(ByVal Tag As String, ByVal StrLocID As String, _
    ByVal ObjConn As SqlConnection, ByVal sqlTran As SqlTransaction)
        Dim intRowCount As Integer
        Dim cmdProductAr As New SqlCommand
        Dim adpProductAr As New SqlDataAdapter
        Dim err As Exception = Nothing
        Try
            If Not IsNothing(DsDetails.Tables("ProductAr")) Then
                If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                    For intRowCount = DsDetails.Tables("ProductAr").Rows.Count - 1 To 0 Step -1
                        DsDetails.Tables("ProductAr").Rows(intRowCount).Delete()
                    Next intRowCount
                End If
            End If
            Dim strQuery As String
            strQuery = "Select Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,"
            strQuery &= "Cast(ProductAr.LocationID as Varchar(50)) as LocationID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            strQuery &= "Cast(ProductAr.StandardID as Varchar(50)) as StandardID,Cast(ProductAr.StoreID as Varchar(50)) as StoreID,"
            strQuery &= "ProductAr.ArNumber,ProductAr.ArDate,ProductAr.ApprovedDate,/*ProductAr.ApprovedQty,*/ProductAr.LandedRate,"
            ' AllocQty starts at zero for every lot, typed decimal(18,6), as an in-memory column;
            ' nothing in this query fills it.
            strQuery &= "ProductAr.ExpiryDate,cast(0 as decimal(18,6)) as AllocQty,/*ProductAr.SamplingQty,ProductAr.AllocatedQty,ProductAr.WipQty,"
            strQuery &= "ProductAr.ReserveQty,*/ProductAr.BalanceQty,ProductAr.Status,ProductAr.BatchNo,"
            strQuery &= "ProductAr.MfgDate,Cast(ProductAr.ManufacturerID as Varchar(50)) as ManufacturerID,"
            strQuery &= "Cast(ProductAr.GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(ProductAr.SupplierID as Varchar(50)) as SupplierID,ProductAr.NewPotency,"
            strQuery &= "ProductAr.OldArNumber,/*ISNULL(ProductAr.ApprovedQty, 0) - ISNULL(ProductAr.AllocatedQty, 0) AS AvlQty,*/Code.CodeID From ProductAr INNER JOIN Store ON ProductAr.StoreID = Store.StoreID"
            strQuery &= " INNER JOIN Code ON Store.Type = Code.CodeID  INNER JOIN CodeType ON Code.CodeTypeID = CodeType.CodeTypeID"
            ' A lot qualifies when it is at the location, not on hold, Approved or Open, and still
            ' has balance left.
            strQuery &= " WHERE (ProductAr.LocationID = @LocationID) and (ProductAr.Hold=0)"
            strQuery &= " AND (ProductAr.Status = 'Approved' OR ProductAr.Status = 'Open')"
            ' Rounding to six places treats a leftover such as 0.0000004 as zero, so such lots are
            ' skipped.
            strQuery &= " AND (ROUND(ProductAr.BalanceQty, 6) > 0)"
            ' Two store types are excluded; the second has the same value as FGStoreID, without
            ' the braces.
            strQuery &= " AND (Store.Type <> 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD') AND (Store.Type <> 'C013FA8E-3FA9-11D6-B3AE-0050BA899FDD') "
            ' Lots are sorted by AR date, then expiry, then AR number, so earlier lots come first.
            strQuery &= " Order By ProductAr.ArDate,ProductAr.ExpiryDate,"
            strQuery &= " ProductAr.Arnumber"
            With cmdProductAr
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = ObjConn
                .Transaction = sqlTran
                .Parameters.AddWithValue("@LocationID", If(StrLocID, String.Empty))
            End With
            If Not IsNothing(ObjConn) Then
                adpProductAr.SelectCommand = cmdProductAr
                ' Adds ProductAr next to the BOM table already in DsDetails.
                adpProductAr.Fill(DsDetails, "ProductAr")
            End If
            ''Query to show allocation details into ui
            BMRAllocation(Tag, StrLocID, ObjConn, sqlTran)
        Catch ex As Exception
            err = ex
        End Try
        ' Errors are wrapped here and wrapped again by the calling ExplodeBom method, so the
        ' message gains one class:method line at each level.
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Sub

#End Region

End Class
