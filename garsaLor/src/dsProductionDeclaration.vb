Imports System.Data.SqlClient
''' <summary>
''' Data access for production declaration screens. Each public method gets its own connection from
''' DataBaseAccessSystem, runs inline SQL, closes the connection on both the success and the failure
''' path, and then rethrows any error as an ApplicationException carrying the original message, this
''' class name and the name of the method where the error was raised. DataUpdation and
''' FinalDeclaration write inside one SqlTransaction. UpdateWipItem, UpdateWipItemBPI and
''' GetBOMStageID take the caller's connection and transaction, so their reads see the caller's
''' uncommitted rows and their inserts roll back together with the caller's work.
''' </summary>
Public Class dsProductionDeclaration

    ''' <summary>
    ''' Loads three lookup tables for dropdowns into one DataSet: ProcessLossReason (codes whose
    ''' CodeType name is 'ProcessLossReason'), Product and Plant, the last two sorted by name. One
    ''' command and one adapter are reused, and only the command text changes between fills, so
    ''' callers must look tables up by the names passed to Fill. Every ID column is cast to
    ''' varchar(50) in SQL, so keys arrive as strings whatever their column type is.
    ''' </summary>
    Public Function FillCombo() As DataSet
        Dim StrSql As String
        Dim objConn As SqlConnection
        Dim objDBAccess As DataBaseAccessSystem
        Dim objDa As New SqlDataAdapter
        Dim objCmd As New SqlCommand
        Dim ds As DataSet
        objDBAccess = New DataBaseAccessSystem
        ' A new DataBaseAccessSystem and connection are made on every call, and nothing is kept
        ' between method calls.
        objConn = objDBAccess.dbConnection()
        ds = New DataSet
        ' Holds the caught exception so the connection can be closed before the error is rethrown;
        ' the wrap after End Try is the only way errors leave the method.
        Dim ExpObj As Exception = Nothing
        Try
            'Reason
            StrSql = " SELECT cast(Code.CodeID as varchar(50)) as CodeID, Code.Name"
            StrSql = StrSql & " FROM Code INNER JOIN"
            StrSql = StrSql & " CodeType ON Code.CodeTypeID = CodeType.CodeTypeID"
            StrSql = StrSql & " WHERE (CodeType.Name = 'ProcessLossReason')"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = objConn
            End With
            ' SqlDataAdapter.Fill opens a closed connection itself and returns it to its earlier
            ' state afterwards, so these fills work whether or not dbConnection hands back an open
            ' connection.
            If Not IsNothing(objCmd.Connection) Then
                objDa.SelectCommand = objCmd
                objDa.Fill(ds, "ProcessLossReason")
            End If

            StrSql = ""
            StrSql = "Select cast(ProductId as varchar(50))as ProductId,Name,Code From Product Order By Name"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = objConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                objDa.SelectCommand = objCmd
                objDa.Fill(ds, "Product")
            End If

            'Plant
            StrSql = ""
            StrSql = "Select cast(PlantId as varchar(50))as PlantId,Name,Code From Plant "
            StrSql = StrSql & " order by name"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = objConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                objDa.SelectCommand = objCmd
                objDa.Fill(ds, "Plant")
            End If
            ' The DataSet is assigned to the return value before the local reference is cleared,
            ' so clearing ds afterwards does not affect what the caller receives.
            FillCombo = ds
            ds = Nothing
            objDa = Nothing
            objCmd = Nothing
        Catch ex As Exception
            ds = Nothing
            objDa = Nothing
            objCmd = Nothing
            ExpObj = ex
        End Try
        ' Reached after both success and failure. The State test is needed because Fill may have
        ' left the connection closed, and the close must happen before the rethrow below.
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing
        objDBAccess = Nothing
        If Not ExpObj Is Nothing Then
            ' TargetSite is the method in which the original exception was raised, so the new
            ' message holds the original text, a line break, then this class name, a colon and
            ' that method name.
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
    End Function


    ''' <summary>
    ''' Builds the data for the declaration screen in three tables: Hdr (one row per production
    ''' order with plant, product, work-order document, batch size, BOM standard yield and derived
    ''' quantities), Stages (stage rows in a layout chosen by FormTag) and Packs (planned and actual
    ''' pack quantities). strFilter is raw SQL text added to the Hdr query only. Stages and Packs
    ''' are not narrowed by it, so their rows match Hdr rows only through ProductionOrderID.
    ''' </summary>
    Public Function OpenBMR(ByVal strCompanyID As String, ByVal FormTag As String, Optional ByVal strFilter As String = "") As DataSet
        Dim ds As DataSet
        Dim ObjConn As SqlConnection
        Dim objDBAccess As DataBaseAccessSystem
        Dim ObjDa As New SqlDataAdapter
        Dim ObjCmd As New SqlCommand
        objDBAccess = New DataBaseAccessSystem
        ObjConn = objDBAccess.dbConnection()
        ds = New DataSet
        Dim ExpObj As Exception = Nothing
        Dim strSql As String
        Try
            strSql = " SELECT  cast(ProductionOrder.ProductionOrderID as varchar(50))as ProductionOrderID, cast(ProductionOrder.PlantID as varchar(50))as PlantID, Plant.Code AS PlantCode, Plant.Name AS PlantName, cast(ProductionOrder.SemiProductID as varchar(50))as ProductID, "
            strSql = strSql & "  Product.Code AS ProductCode, Product.Name AS ProductName, ProductionOrder.BatchNo, ProductionOrder.ContractorBatchNo,"
            strSql = strSql & "  Document.DocumentNumber AS WorkOrderNo, Document.DocumentDate AS WorkOrderDate, ProductPlant.BatchSize, cast(Product.UnitID as varchar(50))as UoMID,"
            strSql = strSql & "  Code.Code AS UoMCode, Code.Name AS UoMName, Bom.StandardYeild, ProductionOrder.CapicityRate AS NoOfBatches,ProductionOrder.ManufacturingDate, ProductionOrder.ExpiryDate,"
            ' TotalQty is the planned quantity: BatchSize times the number of batches stored in
            ' CapicityRate, rounded to a whole number. For example, 500 × 2 = 1000.
            strSql = strSql & "  round(ProductPlant.BatchSize * ProductionOrder.CapicityRate,0) AS TotalQty,"
            ' ActualYeild1 divides actual production by that planned total and rounds to zero
            ' decimals, so 950 / 1000 gives 1 and not 95. The percentage yield is the separate
            ' ActualYeild column further down.
            strSql = strSql & "  ROUND(ProductionOrder.ActualProductionQty / (ProductPlant.BatchSize * ProductionOrder.CapicityRate), 0) AS ActualYeild1,"
            strSql = strSql & "  ProductionOrder.ActualProductionQty AS ProductionQty,"
            ' BalanceQty is planned total minus actual production, e.g. 1000 − 950 = 50. CycleTime
            ' counts whole days from StartDate to EndDate. An order with no EndDate compares
            ' StartDate with itself and reports 0.
            strSql = strSql & "  ROUND((ProductPlant.BatchSize * ProductionOrder.CapicityRate) - ProductionOrder.ActualProductionQty, 0) AS BalanceQty, DATEDIFF(dd,ProductionOrder.StartDate, ISNULL(ProductionOrder.EndDate, ProductionOrder.StartDate)) AS CycleTime,"
            strSql = strSql & "  ProductionOrder.StartDate,"
            strSql = strSql & "  ProductionOrder.EndDate, ProductionOrder.StatusProduction AS ProductionStatus, ProductionOrder.StatusIssue AS IssueStatus, cast(Document.DocumentID as varchar(50))as DocumentID,"
            strSql = strSql & "  Document.LocationID, Document.CompanyID, Document.Remarks, ProductionOrder.ActualYeild AS ActualYeild, cast(ProductionOrder.BomID as varchar(50))as BomID"
            strSql = strSql & "  From ProductionOrder"
            strSql = strSql & " INNER JOIN Product ON ProductionOrder.SemiProductID = Product.ProductID"
            strSql = strSql & " INNER JOIN Bom ON ProductionOrder.BomID = Bom.BomID"
            ' The BOM join also matches plant and semi-product, so only a BOM row for this order's
            ' own plant and product qualifies. An order without one drops out of Hdr.
            strSql = strSql & " AND ProductionOrder.PlantID = Bom.PlantID"
            strSql = strSql & " AND ProductionOrder.SemiProductID = Bom.ProductID"
            strSql = strSql & " INNER JOIN Plant ON ProductionOrder.PlantID = Plant.PlantID"
            strSql = strSql & " INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID"
            ' ProductPlant supplies BatchSize. Matching on both plant and semi-product means an
            ' order whose product has no ProductPlant row for that plant is not returned.
            strSql = strSql & " INNER JOIN ProductPlant ON ProductionOrder.PlantID = ProductPlant.PlantID"
            strSql = strSql & " AND ProductionOrder.SemiProductID = ProductPlant.SemiProductID"
            strSql = strSql & " INNER JOIN Code ON Product.UnitID = Code.CodeID  "

            ' There is no WHERE clause at this point, so the filter is joined with AND onto the ON
            ' condition of the Code join. For an inner join this removes rows just as a WHERE
            ' would. strFilter must therefore be a complete SQL predicate written against the
            ' table names used above, for example a condition on ProductionOrder.BatchNo.
            If Not Trim(strFilter) = "" Then
                strSql = strSql & " AND " & strFilter
            End If
            ' Newest work orders come first; within one date, higher document numbers come first.
            strSql = strSql & " order by Document.DocumentDate DESC, Document.DocumentNumber desc"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If Not IsNothing(ObjCmd.Connection) Then
                ObjDa.SelectCommand = ObjCmd
                ObjDa.Fill(ds, "Hdr")
            End If
            'Batch product Grid
            If FormTag = "BMR" Then
                ' A FormTag of 'BMR' gives one row per stage. Any other tag takes the Else branch,
                ' which gives one row per stage and product. Both layouts fill the same table
                ' name, Stages.
                strSql = " SELECT  Reason.Name as reason,Reason.CodeID as reasonID, cast(ProductionOrder.ProductionOrderID as varchar(50))as ProductionOrderID, cast(ProductionOrderStage.ProductionOrderStageID as varchar(50))as ProductionOrderStageID, cast(ProductionOrderStage.BomStageID as varchar(50))as BomStageID, cast(BomStage.StageID as varchar(50))as StageID, "
                strSql = strSql & "  Code.Code AS StageCode, Code.Name AS StageName, BomStage.StageOrder, ProductionOrderStage.ProductonQuantity, ProductionOrderStage.EquivalentQuantity,"
                strSql = strSql & "  ProductionOrderStage.ProductonQuantity - ProductionOrderStage.EquivalentQuantity AS BalanceQty, BomStage.StageYeild AS StandardYeild,"
                ' ActualYeild is equivalent quantity over produced quantity as a percentage
                ' rounded to two places, e.g. 475 / 500 × 100 = 95.00. For the same row,
                ' BalanceQty on the line above is 500 − 475 = 25.
                strSql = strSql & "  ROUND((ProductionOrderStage.EquivalentQuantity / ProductionOrderStage.ProductonQuantity) * 100, 2) AS ActualYeild, ProductionOrderStage.StartDate,"
                strSql = strSql & "  ProductionOrderStage.EndDate, ProductionOrderStage.Status"
                strSql = strSql & "  From ProductionOrder"
                strSql = strSql & "  INNER JOIN ProductionOrderStage ON ProductionOrder.ProductionOrderID = ProductionOrderStage.ProductionOrderID"
                strSql = strSql & " INNER JOIN BomStage ON ProductionOrderStage.BomStageID = BomStage.BomStageID"
                ' Code is joined twice: once under its own name for the stage code and name, and
                ' once under the alias Reason for the loss reason.
                strSql = strSql & " INNER JOIN Code ON BomStage.StageID = Code.CodeID"
                ' LEFT JOIN keeps stages with no recorded reason; their reason and reasonID
                ' columns come back null.
                strsql = strsql & " Left JOIN Code Reason ON ProductionOrderStage.ReasonID = Reason.CodeID"

                ' The fixed CodeTypeID limits the stage-name join to codes of one type, so a stage
                ' whose StageID is not a code of that type is left out.
                strSql = strSql & " WHERE     (Code.CodeTypeID = '{1F30245F-37C3-11D6-B3A7-0050BA899FDD}')"

                With ObjCmd
                    .CommandType = CommandType.Text
                    ' Visual Basic identifiers are case-insensitive, so StrSql and strSql here are
                    ' the same variable that was just built.
                    .CommandText = StrSql
                    .Connection = ObjConn
                End With
                If Not IsNothing(ObjCmd.Connection) Then
                    ObjDa.SelectCommand = ObjCmd
                    ObjDa.Fill(ds, "Stages")
                End If
            Else
                strSql = " SELECT  Reason.Name as reason,Reason.CodeID as reasonID,cast(ProductionOrder.ProductionOrderID as varchar(50))as ProductionOrderID, cast(ProductionOrderStage.ProductionOrderStageID as varchar(50))as ProductionOrderStageID, cast(ProductionOrderStage.BomStageID as varchar(50))as BomStageID, cast(BomStage.StageID as varchar(50))as StageID, "
                ' StageName joins the stage name and the product name with ' - ', so the product
                ' lines within one stage can be told apart in the grid.
                strSql = strSql & " Code.Code AS StageCode, Code.Name + ' - ' + Product.Name AS StageName, BomStage.StageOrder, ProductonQuantity, ProductionOrderStage.EquivalentQuantity,"
                strSql = strSql & " ProductionOrderStage.ProductonQuantity - ProductionOrderStage.EquivalentQuantity AS BalanceQty, BomStage.StageYeild AS StandardYeild,"
                strSql = strSql & " ROUND((ProductionOrderStage.EquivalentQuantity / ProductionOrderStage.ProductonQuantity) * 100, 2) AS ActualYeild, ProductionOrderStage.StartDate,"

                strSql = strSql & " ProductionOrderStage.EndDate, ProductionOrderStage.Status, cast(Product.ProductID as varchar(50))as ProductID"
                strSql = strSql & " FROM ProductionOrder INNER JOIN ProductionOrderStage ON ProductionOrder.ProductionOrderID = ProductionOrderStage.ProductionOrderID INNER JOIN"
                strSql = strSql & " BomStage ON ProductionOrderStage.BomStageID = BomStage.BomStageID INNER JOIN"
                strSql = strSql & " Code ON BomStage.StageID = Code.CodeID INNER JOIN"
                ' The BomStageProduct join keeps only products defined for that BOM stage and
                ' supplies ExplosionOrder for the sort.
                strSql = strSql & " Product ON ProductionOrderStage.ProductID = Product.ProductID INNER JOIN BomStageProduct ON BomStage.BomStageID = BomStageProduct.BomStageID AND Product.ProductID = BomStageProduct.ProductID"
                strSql = strSql & " Left JOIN Code Reason ON ProductionOrderStage.ReasonID = Reason.CodeID"

                strSql = strSql & " WHERE (Code.CodeTypeID = '{1F30245F-37C3-11D6-B3A7-0050BA899FDD}') "

                ' Rows are grouped by order, then put in stage order, then in the BOM's explosion
                ' order of products within a stage.
                strSql = strSql & " ORDER BY ProductionOrder.ProductionOrderID, BomStage.StageOrder, BomStageProduct.ExplosionOrder"
                With ObjCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                End With
                If Not IsNothing(ObjCmd.Connection) Then
                    ObjDa.SelectCommand = ObjCmd
                    ObjDa.Fill(ds, "Stages")
                End If
            End If
            'Packs Grid
            strSql = " SELECT  cast(ProductionOrderProduct.ProductionOrderID as varchar(50))as ProductionOrderID, cast(ProductionOrderProduct.ProductionOrderProductID as varchar(50))as ProductionOrderProductID, cast(ProductionOrderProduct.ProductID as varchar(50))as ProductID, Product.Code AS ProductCode, "
            ' Packs lists every ProductionOrderProduct row with its product code and name;
            ' PlanQuantity and ActualQuantity feed the pack grid.
            strSql = strSql & " Product.Name AS ProductName, ProductionOrderProduct.PlanQuantity, ProductionOrderProduct.ActualQuantity"
            strSql = strSql & " From ProductionOrderProduct"
            strSql = strSql & " INNER JOIN Product ON ProductionOrderProduct.ProductID = Product.ProductID "

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConn
            End With
            If Not IsNothing(ObjCmd.Connection) Then
                ObjDa.SelectCommand = ObjCmd
                ObjDa.Fill(ds, "Packs")
            End If
            ' The catch branch clears ds, but the wrapped exception thrown below means a caller
            ' never receives Nothing from this method.
            OpenBMR = ds
        Catch ex As Exception
            ds = Nothing
            ObjDa = Nothing
            ObjCmd = Nothing
            ExpObj = ex
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBAccess = Nothing
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing

    End Function

    ''' <summary>
    ''' Returns False when any allocation row for the given production order and BOM stage still has
    ''' allocated quantity that has not been issued; otherwise it returns True. For example,
    ''' allocated 10 and issued 8 leaves 2 &gt; 0, so the result is False, while allocated 10 and
    ''' issued 10 leaves 0 and the row passes.
    ''' </summary>
    Public Function ValidateBomstage(ByVal strProductionorderid As String, ByVal strBomstageID As String) As Boolean
        Dim DsBom As DataSet
        Dim StrSql As String
        Dim ObjConn As SqlConnection
        Dim objDBAccess As DataBaseAccessSystem
        Dim ObjDa As New SqlDataAdapter
        objDBAccess = New DataBaseAccessSystem
        ObjConn = objDBAccess.dbConnection()
        Dim ObjCmd As New SqlCommand
        Dim ObjDr As SqlDataReader = Nothing
        Dim ExpObj As Exception = Nothing
        DsBom = New DataSet
        Try
            ' Setting True first means that when there are no allocation rows the loop never runs
            ' and the stage counts as fully issued.
            ValidateBomstage = True
            StrSql = "Select BomStageID,ProductID, AllocatedQuantity as QTY, IssuedQty as InQTy"
            StrSql = StrSql & " from productionorderallocation "
            StrSql = StrSql & " where productionorderid=@ProductionOrderID"
            ' A Nothing argument is sent as an empty string, because a parameter whose value is
            ' null is treated by SqlCommand as not supplied and the query fails.
            ObjCmd.Parameters.AddWithValue("@ProductionOrderID", If(strProductionorderid, ""))
            StrSql = StrSql & " and BomstageID=@BomStageID"
            ObjCmd.Parameters.AddWithValue("@BomStageID", If(strBomstageID, ""))
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConn
            End With
            If Not IsNothing(ObjCmd.Connection) Then
                ObjDa.SelectCommand = ObjCmd
                ObjDa.Fill(DsBom, "BOM")
            End If
            Dim intCount As Integer
            If DsBom.Tables("BOM").Rows.Count > 0 Then
                Dim dr As DataRow
                For intCount = 0 To DsBom.Tables("BOM").Rows.Count - 1
                    dr = DsBom.Tables("BOM").Rows(intCount)
                    ' The loop stops at the first allocation with an open balance, and later rows
                    ' are not examined.
                    If dr.Item("QTY") - dr.Item("InQTY") > 0 Then
                        ValidateBomstage = False
                        Exit For
                    End If
                    dr = Nothing
                Next
            End If
        Catch ex As Exception
            ObjDa = Nothing
            ObjCmd = Nothing
            ExpObj = ex
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBAccess = Nothing
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
    End Function
    ''' <summary>
    ''' Computes the material cost charged to a production order from StockWip. It takes value
    ''' received on PIS and EMC documents minus value sent back on EMR and OLR documents, each
    ''' priced at LandedRate, and ignores rows whose Source is 'K'. For example, 100 units in at
    ''' 5.00 and 20 units out at 5.00 give 500 − 100 = 400.
    ''' </summary>
    Public Function GetBatchCost(ByVal strProductionOrderID As String) As Double
        Dim mdblBatchCost As Double
        Dim StrSql As String
        Dim ObjConn As SqlConnection
        Dim objDBAccess As DataBaseAccessSystem
        Dim ObjDa As New SqlDataAdapter
        objDBAccess = New DataBaseAccessSystem
        ObjConn = objDBAccess.dbConnection()
        Dim ObjCmd As New SqlCommand
        Dim ObjDr As SqlDataReader = Nothing
        Dim ExpObj As Exception = Nothing
        Try
            ' Each half of the UNION ALL is an aggregate and yields one row, NULL when nothing
            ' matches. The outer SUM skips a NULL half, and ISNULL turns the case where both
            ' halves are NULL into 0.
            StrSql = "  Select isnull(SUM(val),0) as Val from ( SELECT SUM(LandedRate*InQuantity) as Val"
            StrSql = StrSql & " FROM StockWip  inner join document on document.DocumentID=StockWip.DocumentID"
            ' The inner join to ProductAr leaves StockWip rows without a matching ProductAr out of
            ' the cost.
            StrSql = StrSql & " INNER Join  ProductAr ON StockWip.ProductArID = ProductAr.ProductArID"
            StrSql = StrSql & " WHERE  (StockWip.ProductionOrderID = @ProductionOrderID)  and Document.DocumentType in ('PIS','EMC')"
            ' @ProductionOrderID is added once and referenced in both halves of the UNION.
            ObjCmd.Parameters.AddWithValue("@ProductionOrderID", If(strProductionOrderID, ""))
            StrSql = StrSql & " and Source<>'K' and InQuantity>0"
            StrSql = StrSql & " union all "
            ' The outflow half is negated with 0 − SUM, so the outer SUM subtracts it from the
            ' inflow.
            StrSql = StrSql & " SELECT  0-SUM(LandedRate*OutQuantity) as Val"
            StrSql = StrSql & "  FROM StockWip "
            StrSql = StrSql & " inner join document on document.DocumentID=StockWip.DocumentID"

            StrSql = StrSql & "  INNER Join "
            StrSql = StrSql & " ProductAr ON StockWip.ProductArID = ProductAr.ProductArID"
            StrSql = StrSql & " WHERE  (StockWip.ProductionOrderID = @ProductionOrderID)  and Document.DocumentType in ('EMR','OLR')"

            StrSql = StrSql & " and Source<>'K' and OutQuantity>0)tmp"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConn
                ' ExecuteReader needs an open connection and nothing here opens it, so this
                ' depends on dbConnection returning the connection already open.
                ObjDr = .ExecuteReader(CommandBehavior.Default)
            End With
            ' The outer aggregate always produces one row, so only the first Read matters; a
            ' DBNull value falls back to 0.
            If ObjDr.HasRows Then
                Do While ObjDr.Read()
                    mdblBatchCost = IIf(IsDBNull(ObjDr.Item("Val")), 0, ObjDr.Item("Val"))
                    Exit Do
                Loop
            Else
                mdblBatchCost = 0
            End If
            ObjDr.Close()
        Catch ex As Exception
            ObjDr = Nothing
            ObjDa = Nothing
            ObjCmd = Nothing
            ExpObj = ex
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBAccess = Nothing
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
        Return mdblBatchCost
    End Function
    ''' <summary>
    ''' Values the stock still held in WIP for a production order. For each StockWip row whose net
    ''' InQuantity minus OutQuantity is not zero, it multiplies the net by LandedRate and adds the
    ''' results. Rows whose BOM stage product has IngredientState 'WIP ITEM' are left out. For
    ''' example, in 50, out 20 and rate 3 give 30 × 3 = 90.
    ''' </summary>
    Public Function GetWipCost(ByVal strProductionOrderID As String) As Double
        Dim mdblWipCost As Double
        Dim StrSql As String
        Dim ObjConn As SqlConnection
        Dim objDBAccess As DataBaseAccessSystem
        Dim ObjDa As New SqlDataAdapter
        objDBAccess = New DataBaseAccessSystem
        ObjConn = objDBAccess.dbConnection()
        Dim ObjCmd As New SqlCommand
        Dim ObjDr As SqlDataReader = Nothing
        Dim ExpObj As Exception = Nothing
        Try
            StrSql = " SELECT SUM((ISNULL(StockWip.InQuantity, 0) - ISNULL(StockWip.OutQuantity, 0)) * ISNULL(ProductAr.LandedRate, 0)) AS WipCost"
            StrSql = StrSql & " FROM StockWip Left Outer JOIN"
            ' Both joins are LEFT, so StockWip rows with no BOM stage product or no ProductAr
            ' still count. A missing LandedRate is valued at 0, and a missing IngredientState
            ' reads as '', which passes the filter.
            StrSql = StrSql & " BomStageProduct ON StockWip.BomStageID = BomStageProduct.BomStageID AND StockWip.ProductID = BomStageProduct.ProductID Left Outer Join"
            StrSql = StrSql & " ProductAr ON StockWip.ProductArID = ProductAr.ProductArID"
            StrSql = StrSql & " WHERE (isnull(BomStageProduct.IngredientState,'') <> 'WIP ITEM') AND (StockWip.ProductionOrderID = @ProductionOrderID) AND"
            ObjCmd.Parameters.AddWithValue("@ProductionOrderID", If(strProductionOrderID, ""))
            ' Rows that net to zero would add nothing to the sum; they are filtered out so fully
            ' consumed rows are skipped.
            StrSql = StrSql & " (ISNULL(StockWip.InQuantity, 0) - ISNULL(StockWip.OutQuantity, 0) <> 0)"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConn
                ObjDr = .ExecuteReader(CommandBehavior.Default)
            End With
            If ObjDr.HasRows Then
                Do While ObjDr.Read()
                    ' SUM over no qualifying rows gives NULL, which arrives as DBNull and is
                    ' mapped to 0.
                    mdblWipCost = IIf(IsDBNull(ObjDr.Item("WipCost")), 0, ObjDr.Item("WipCost"))
                    Exit Do
                Loop
            Else
                mdblWipCost = 0
            End If
            ObjDr.Close()
        Catch ex As Exception
            ObjDr = Nothing
            ObjDa = Nothing
            ObjCmd = Nothing
            ExpObj = ex
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBAccess = Nothing
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
        Return mdblWipCost
    End Function

    ''' <summary>
    ''' Returns every column of the ProductionOrder row with the given ID in a table named 'temp'.
    ''' An unknown ID gives an empty table.
    ''' </summary>
    Public Function GetProductionOrderStatus(ByVal strProductionOrderID As String) As DataSet
        Dim strSQL As String
        Dim DsTemp As DataSet
        Dim ObjConn As SqlConnection
        Dim objDBAccess As DataBaseAccessSystem
        Dim ObjDa As New SqlDataAdapter
        Dim ObjCmd As New SqlCommand
        Dim ExpObj As Exception = Nothing
        objDBAccess = New DataBaseAccessSystem
        objConn = objDBAccess.dbConnection()
        DsTemp = New DataSet
        Try
            strsql = "Select * from ProductionOrder where ProductionOrderID = @ProductionOrderID"
            ObjCmd.Parameters.AddWithValue("@ProductionOrderID", If(strProductionOrderID, ""))
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = ObjConn
            End With
            If Not IsNothing(ObjCmd.Connection) Then
                ObjDa.SelectCommand = ObjCmd
                ObjDa.Fill(DsTemp, "temp")
            End If
            GetProductionOrderStatus = DsTemp
        Catch ex As Exception
            DsTemp = Nothing
            ObjDa = Nothing
            ObjCmd = Nothing
            ExpObj = ex
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBAccess = Nothing
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
    End Function
    ''' <summary>
    ''' Returns True when the production order has at least one PTNData record, reached through
    ''' ProductionDocument, whose PTNType has isQcReq = 1.
    ''' </summary>
    Public Function IsQcReq(ByVal ProdOrderid As String) As Boolean
        Dim ObjConn As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        Dim Dsmisc As New dsMiscelleanous
        Dim ObjCmd As New SqlCommand
        Dim intCnt As Integer
        Dim strSql As String
        objConn = objDBAccess.dbConnection()
        Dim ExpObj As Exception = Nothing
        Try
            strSql = " Select Count(*) from ProductionOrder "
            strSql = strSql & " inner join ProductionDocument on ProductionOrder.ProductionOrderID=ProductionDocument.ProductionOrderID "
            strSql = strSql & " inner join PTNData on PTNData.DocumentID = ProductionDocument.DocumentID "
            strSql = strSql & " inner join PTNType on PTNData.PTNTypeID=PTNType.PTNTypeID and isQcReq=1 "
            strSql = strSql & " Where ProductionOrder.ProductionOrderID=@ProdOrderID"
            ObjCmd.Parameters.AddWithValue("@ProdOrderID", If(ProdOrderid, ""))
            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                ' ExecuteScalar returns the COUNT as an object. Assigning its string form to an
                ' Integer depends on implicit conversion, which compiles only with Option Strict
                ' Off.
                intCnt = .ExecuteScalar().ToString
            End With
            If intCnt > 0 Then
                IsQcReq = True
            Else
                IsQcReq = False
            End If

        Catch ex As Exception
            ObjCmd = Nothing
            ExpObj = ex
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBAccess = Nothing
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
    End Function


    ''' <summary>
    ''' Closes a batch in one transaction. It marks the order ended, creates a sampling ProductArWIP
    ''' record when QC-required PTN quantity exists, and recomputes ActualYeild from packed plus
    ''' sampled quantity; after commit it sends the final-declaration mail when the
    ''' SampleInvoiceEmail parameter is True. It returns 'Successfull', and any failure rolls back
    ''' the pending work and reaches the caller as an ApplicationException.
    ''' </summary>
    Public Function FinalDeclaration(ByVal EndDate As Date, ByVal productid As String, ByVal batchno As String, ByVal ProdOrderid As String, ByVal BatchSize As String, ByRef Errmsg As String, ByVal StrProdArNo As String) As String
        Dim StrSql As String
        Dim ObjConn As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        Dim Dsmisc As New dsMiscelleanous
        Dim ObjCmd As New SqlCommand
        objConn = objDBAccess.dbConnection()
        ' BeginTransaction needs an open connection, so this method depends on dbConnection
        ' returning one. Every write below runs under trans.
        Dim trans As SqlTransaction = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim ExpObj As Exception = Nothing
        Try

            StrSql = ""
            StrSql = StrSql & " Update ProductionOrder Set "
            StrSql = StrSql & " StatusProduction = 'PrdnEnd' "
            ' EndDate is embedded as an MM/dd/yyyy literal. SQL Server reads such a literal
            ' according to its DATEFORMAT setting, so that setting must be month-first for the
            ' intended day to be stored.
            StrSql = StrSql & ", EndDate = '" & EndDate.ToString("MM/dd/yyyy") & "'"
            ' The match is on semi-product and batch number, not on ProdOrderid, so every order
            ' sharing that product and batch is ended.
            StrSql = StrSql & " Where SemiProductID = @ProductID"
            ' Parameters are added to the single ObjCmd and never cleared in this method.
            ' @ProductID and @BatchNo added here are reused by the later SELECT and INSERT
            ' statements, so removing, reordering or clearing them breaks those statements.
            ObjCmd.Parameters.AddWithValue("@ProductID", If(productid, ""))
            StrSql = StrSql & " And BatchNo = @BatchNo"
            ObjCmd.Parameters.AddWithValue("@BatchNo", If(batchno, ""))
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Transaction = trans
                .ExecuteNonQuery()
            End With

            Dim strSamplingQty As String
            ' Sampling quantity is the total PTNData Quantity on QC-required PTN types for this
            ' order, or 0 when there is none. It is kept as a string, compared with 0 below, and
            ' embedded in the INSERT text.
            StrSql = " Select isNULL(Sum(Quantity),0) as Quantity from ProductionOrder "
            StrSql = StrSql & " inner join ProductionDocument on ProductionOrder.ProductionOrderID=ProductionDocument.ProductionOrderID "
            StrSql = StrSql & " inner join PTNData on PTNData.DocumentID = ProductionDocument.DocumentID "
            StrSql = StrSql & " inner join PTNType on PTNData.PTNTypeID=PTNType.PTNTypeID and isQcReq=1 "
            StrSql = StrSql & " Where ProductionOrder.ProductionOrderID=@ProdOrderID"
            ObjCmd.Parameters.AddWithValue("@ProdOrderID", If(ProdOrderid, ""))
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                ' Transaction was set on ObjCmd by the update above and stays set. SqlCommand
                ' requires this for every command on a connection that has a pending transaction,
                ' including the SELECTs that follow.
                strSamplingQty = .ExecuteScalar().ToString
            End With

            ' LIKE without wildcards matches the name exactly, subject to collation case rules.
            ' The value becomes the StandardID of the sampling record.
            StrSql = " Select paramvalue from Comparameter Where paramName like 'lobforFGS'"
            Dim strLOBForFgs As String
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                strLOBForFgs = .ExecuteScalar().ToString
            End With
            'to pass batch qty as starting
            Dim StrProdDocID As String
            Dim Stremail As String
            Dim arDate As Date
            ' Takes the earliest PTN document date across orders with this product and batch. When
            ' there is none, ISNULL supplies the date value that the check below tests for.
            StrSql = "SELECT      isnull(min(documentdate),'') as ardate"
            StrSql = StrSql & " FROM         [Document] INNER JOIN"
            StrSql = StrSql & "  ProductionDocument ON [Document].DocumentID = ProductionDocument.DocumentID "
            StrSql = StrSql & " INNER JOIN ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID "
            StrSql = StrSql & " where document.documenttype='ptn' and SemiProductID = @ProductID"
            StrSql = StrSql & " And ProductionOrder.BatchNo = @BatchNo"
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                arDate = CDate(.ExecuteScalar())
            End With
            ' Without a PTN document no AR date can be set, so the whole declaration fails with
            ' 'Please Create PTN' and the update above is rolled back.
            If arDate = CDate("1900-01-01 00:00:00.000") Then
                Throw New Exception("Please Create PTN")
            Else
                ' Only the date part is kept for ArDate; the time of day is dropped.
                arDate = arDate.Date
            End If

            ' A string is compared with a number here, and late binding converts it, so '0' or
            ' '0.00' both skip the insert. Text that is not a number would raise a conversion
            ' error.
            If Not strSamplingQty = 0 Then
                'For Creating ProductARWIp for adding Batchsize as sampleqty
                StrSql = "INSERT INTO ProductArWIP(ProductArWIPID, LocationID,ProductID, "
                StrSql = StrSql & " StandardID, StoreID, ArNumber,ArDate,ApprovedDate,ApprovedQty, LandedRate,"
                StrSql = StrSql & " ExpiryDate,SamplingQty,AllocatedQty,WIPQty,ReserveQty,Status,BatchNo,MfgDate,ManufacturerID,GRNDocumentID,SupplierID)"
                ' INSERT … SELECT clones each ProductArWIP row of this product and batch into a
                ' new row. The new row gets a fresh NEWID key, the LOB parameter as StandardID,
                ' the given AR number and date, the PTN quantity as SamplingQty and status
                ' 'Sampling'.
                StrSql = StrSql & " Select newid() as ProductArWIPID,LocationID,ProductID,'" & strLOBForFgs & " ',StoreID,@ArNumber as  ArNumber,@ArDate,ApprovedDate,ApprovedQty,"
                ' @ArNumber and @ArDate are added only on this branch, so they exist on ObjCmd
                ' only when this INSERT needs them.
                ObjCmd.Parameters.AddWithValue("@ArNumber", If(StrProdArNo, ""))
                ObjCmd.Parameters.AddWithValue("@ArDate", arDate)
                StrSql = StrSql & " LandedRate,ExpiryDate,'" & strSamplingQty & "' as SamplingQty,AllocatedQty,WipQty,ReserveQty,'Sampling',BatchNo,MfgDate,ManufacturerID,"
                ' @ProdOrderID, added for the sampling-quantity query, is reused here and writes
                ' the production order ID into GRNDocumentID.
                StrSql = StrSql & " @ProdOrderID,SupplierID from productarwip "
                StrSql = StrSql & " Where ProductID =@ProductID and BatchNo=@BatchNo "
                With ObjCmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = StrSql
                    .Transaction = trans
                    .ExecuteNonQuery()
                End With
            End If

            ' ParamValue goes through CBool after commit, so it must read as a Boolean, such as
            ' 'True' or 'False' or a number.
            StrSql = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
            Dim strFlg As String
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                strFlg = .ExecuteScalar()
            End With
            ' Reads the DocumentID of the order with this product and batch; when several orders
            ' match, ExecuteScalar keeps the first row's value.
            StrSql = " Select Documentid from ProductionOrder"
            StrSql = StrSql & " Where SemiProductID = @ProductID"
            StrSql = StrSql & " And BatchNo = @BatchNo"
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                StrProdDocID = .ExecuteScalar().ToString
            End With

            'update actual yeild in production order
            StrSql = " Update ProductionOrder Set  ActualYeild=(tbl.Qty/BatchQty)*100 from "
            ' ActualYeild becomes (packed quantity in base units + stage sample quantity) /
            ' BatchQty × 100, with BatchQty read from ProductionOrder. For example, 90 packs ×
            ' packsize 10 = 900, plus 20 sampled gives 920, and with BatchQty 1000 the yield is
            ' 92.
            StrSql += " (Select ProductionOrderID, SUM(Qty) as Qty from ("
            StrSql += " Select ProductionOrder.ProductionOrderID , Sum(ActualQuantity*packsize) as Qty from "
            StrSql += " ProductionOrder inner join "
            StrSql += " productionOrderproduct on ProductionOrder.ProductionOrderID=productionOrderproduct.ProductionOrderID"
            ' ProductPack supplies packsize for each pack product of the semi-product, so a pack
            ' product without a ProductPack row adds nothing to the packed quantity.
            StrSql += " inner join ProductPack on ProductPack.SemiProductID=ProductionOrder.SemiProductID and ProductPack.ProductID=productionOrderproduct.ProductID"
            StrSql += " group by ProductionOrder.ProductionOrderID"
            StrSql += " union all "
            StrSql += " Select ProductionOrder.ProductionOrderID,SUM(SampleQty) as Qty from "
            StrSql += " ProductionOrder inner join "
            StrSql += " ProductionOrderStage on ProductionOrder.ProductionOrderID=ProductionOrderStage.ProductionOrderID"
            ' tbl1 computes both totals for every production order; only the outer WHERE limits
            ' the update to ProdOrderid.
            StrSql += " group by ProductionOrder.ProductionOrderID)tbl1 "
            StrSql += " group by ProductionOrderID)  tbl "
            StrSql += " inner join productionOrder on tbl.ProductionOrderID=ProductionOrder.ProductionOrderID"
            StrSql += " where ProductionOrder.ProductionOrderID=@ProdOrderID"
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Transaction = trans
                .ExecuteNonQuery()
            End With

            ' Commit comes before the mail step, so the declaration stays saved whatever the mail
            ' call does.
            trans.Commit()
            FinalDeclaration = "Successfull"

            Dim PrdDecl As String
            PrdDecl = "PrdFinalDecl"

            ' strFlg is the SampleInvoiceEmail parameter that was read inside the transaction; the
            ' mail goes out only when it converts to True.
            If CBool(strFlg) = True Then
                Dim obj As New dsBMRPropose
                obj.Email(StrProdDocID, Stremail, PrdDecl, Errmsg)

            End If

        Catch ex As Exception
            FinalDeclaration = ""
            ' After Commit the transaction's Connection is Nothing, so this guard skips Rollback
            ' for an error raised by the mail step. That error still reaches the caller as an
            ' ApplicationException, even though the data is already committed.
            If Not trans.Connection Is Nothing Then trans.Rollback()
            ObjCmd = Nothing
            ExpObj = ex
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBAccess = Nothing
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
    End Function


    ''' <summary>
    ''' Saves a production declaration from a DataSet built by the screen. The Save table holds one
    ''' row of options (Flag, dtdate, actyeild, stgid, FormTag, StrEmailID). Hdr holds one row of
    ''' order data (BatchID, ProductionOrderID, BatchNo, PlantID, IssueStatus, Remarks, NoOfBatches,
    ''' WrkOrdNo). Details holds one row per stage (StartDate, EndDate, ReasonID, EquivQty,
    ''' ActYeild, BomStageID, StageOrder, plus ProductID for BPI). All writes share one transaction.
    ''' WIP postings go through UpdateWipItemBPI for FormTag 'BPI' and through UpdateWipItem
    ''' otherwise.
    ''' </summary>
    Public Function DataUpdation(ByVal DsInsert As DataSet, ByRef Errmsg As String) As String
        Dim StrSql, StrOutput As String
        Dim ObjConn As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        Dim Dsmisc As New dsMiscelleanous
        Dim ObjCmd As New SqlCommand
        objConn = objDBAccess.dbConnection()
        Dim trans As SqlTransaction = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim ExpObj As Exception = Nothing
        Dim strHdrID As String
        Try

            Dim myBlFlag As Boolean
            Dim myDtDate As Date
            Dim strActyeild As String
            Dim strStgID As String
            Dim strFormtag As String
            Dim Stremail As String
            ' Only row 0 of Save and of Hdr is read; any further rows are ignored.
            myBlFlag = DsInsert.Tables("Save").Rows(0).Item("Flag")
            myDtDate = DsInsert.Tables("Save").Rows(0).Item("dtdate")
            ' actyeild and stgid stay Nothing when the cell is DBNull. They are passed on to the
            ' WIP helpers, which use them only when Flag is True.
            If Not IsDBNull(DsInsert.Tables("Save").Rows(0).Item("actyeild")) Then
                strActyeild = DsInsert.Tables("Save").Rows(0).Item("actyeild")
            End If
            If Not IsDBNull(DsInsert.Tables("Save").Rows(0).Item("stgid")) Then
                strStgID = DsInsert.Tables("Save").Rows(0).Item("stgid")
            End If
            strFormtag = DsInsert.Tables("Save").Rows(0).Item("FormTag")
            Stremail = DsInsert.Tables("Save").Rows(0).Item("StrEmailID")
            strHdrID = Dsmisc.GetNewID(objConn, trans)


            StrSql = ""
            StrSql = StrSql & " Update Document Set "
            StrSql = StrSql & " Remarks = @Remarks"
            ' Hdr.BatchID is used as the DocumentID, and that document's Remarks are replaced with
            ' the screen's text.
            ObjCmd.Parameters.AddWithValue("@Remarks", DsInsert.Tables("Hdr").Rows(0).Item("Remarks").ToString)
            StrSql = StrSql & " Where DocumentID = @BatchID"
            ObjCmd.Parameters.AddWithValue("@BatchID", DsInsert.Tables("Hdr").Rows(0).Item("BatchID").ToString)
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Transaction = trans
                .ExecuteNonQuery()
            End With

            ' The order moves to 'Prdn' only while IssueStatus is 'Issue' or 'IssueEnd'. StartDate
            ' is also set when there are detail rows and dtdate is not gConstMinimumDate.
            If DsInsert.Tables("Hdr").Rows(0).Item("IssueStatus") = "Issue" Or DsInsert.Tables("Hdr").Rows(0).Item("IssueStatus") = "IssueEnd" Then
                StrSql = ""
                StrSql = StrSql & " Update ProductionOrder Set "
                StrSql = StrSql & " StatusProduction = 'Prdn' "
                If DsInsert.Tables("Details").Rows.Count > 0 Then
                    If Not myDtDate = gConstMinimumDate Then
                        StrSql = StrSql & ", StartDate = '" & myDtDate.ToString("MM/dd/yyyy") & "'"
                    End If
                End If
                StrSql = StrSql & " Where ProductionOrderID = @ProductionOrderID"
                ObjCmd.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID").ToString)
                StrSql = StrSql & " And BatchNo = @BatchNo"
                ObjCmd.Parameters.AddWithValue("@BatchNo", DsInsert.Tables("Hdr").Rows(0).Item("BatchNo").ToString)
            End If
            ' This runs whatever StrSql holds. When the IssueStatus test above fails, that is
            ' still the Document remarks update, which then runs a second time with the same
            ' parameters.
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Transaction = trans
                .ExecuteNonQuery()
            End With

            ' Each Details row is one stage, or one stage and product for BPI. A row whose
            ' StartDate equals gConstMinimumDate gets no stage update but still drives the
            ' next-stage quantity further down.
            For intCount As Integer = 0 To DsInsert.Tables("Details").Rows.Count - 1
                If Not Trim(DsInsert.Tables("Details").Rows(intCount).Item("StartDate")) = gConstMinimumDate Then
                    ' Parameters are cleared for each row because @ProductionOrderID, @BomStageID
                    ' and the optional ones are added again with that row's values.
                    ObjCmd.Parameters.Clear()
                    StrSql = ""
                    StrSql = StrSql & " Update ProductionOrderStage Set "
                    StrSql = StrSql & " StartDate = '" & CDate(DsInsert.Tables("Details").Rows(intCount).Item("StartDate")).ToString("MM/dd/yyyy") & "',"
                    ' An empty ReasonID clears the stored reason to NULL; any other value is bound
                    ' as a parameter.
                    If DsInsert.Tables("Details").Rows(intCount).Item("ReasonID") = "" Then
                        StrSql = StrSql & " ReasonID = NULL"
                    Else
                        StrSql = StrSql & " ReasonID = @ReasonID"
                        ObjCmd.Parameters.AddWithValue("@ReasonID", DsInsert.Tables("Details").Rows(intCount).Item("ReasonID").ToString)
                    End If

                    If Not Trim(DsInsert.Tables("Details").Rows(intCount).Item("EquivQty")) = "" Then
                        ' Val reads the leading number of the text, so '12.5 kg' becomes 12.5 and
                        ' text without leading digits becomes 0.
                        StrSql = StrSql & ", EquivalentQuantity = " & Val(DsInsert.Tables("Details").Rows(intCount).Item("EquivQty"))
                    End If
                    ' Supplying an EndDate is what marks the stage 'Declared'; without one, Status
                    ' is left unchanged.
                    If Not Trim(DsInsert.Tables("Details").Rows(intCount).Item("EndDate")) = gConstMinimumDate Then
                        StrSql = StrSql & ", EndDate = '" & CDate(DsInsert.Tables("Details").Rows(intCount).Item("EndDate")).ToString("MM/dd/yyyy")
                        StrSql = StrSql & "', Status = 'Declared' "
                    End If
                    StrSql = StrSql & " Where ProductionOrderID = @ProductionOrderID"
                    ObjCmd.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID").ToString)
                    StrSql = StrSql & " And BomStageID = @BomStageID"
                    ObjCmd.Parameters.AddWithValue("@BomStageID", Trim(DsInsert.Tables("Details").Rows(intCount).Item("BomStageID")))
                    ' BPI stage rows exist per product, so the update also matches ProductID. For
                    ' other forms a single BomStageID match covers the whole stage.
                    If strFormtag = "BPI" Then
                        StrSql = StrSql & "  And productid = @ProductID"
                        ObjCmd.Parameters.AddWithValue("@ProductID", Trim(DsInsert.Tables("Details").Rows(intCount).Item("ProductID")))

                    End If


                    With ObjCmd
                        .Connection = objConn
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Transaction = trans
                        .ExecuteNonQuery()
                    End With
                End If


                Dim StrNextStageID As String
                ' GetBOMStageID returns the stage at StageOrder + 1 in the same BOM, or this row's
                ' own BomStageID when there is no such stage. Equality in the test below therefore
                ' means this is the last stage, and no quantity is carried forward.
                StrNextStageID = GetBOMStageID(ObjConn, trans, DsInsert.Tables("Details").Rows(intCount).Item("BomStageID"), DsInsert.Tables("Details").Rows(intCount).Item("StageOrder") + 1)
                If Not StrNextStageID = DsInsert.Tables("Details").Rows(intCount).Item("BomStageID") Then
                    'Production Exploding to the next stage
                    ObjCmd.Parameters.Clear()
                    ' The next stage's planned quantity is scaled by this stage's actual yield, so
                    ' ActYeild 95 turns 1000 into 950. The factor is multiplied into the stored
                    ' value, so saving the same declaration twice scales it twice.
                    StrSql = " Update ProductionOrderStage Set ProductonQuantity=ProductonQuantity * (" & (Val(DsInsert.Tables("Details").Rows(intCount).Item("ActYeild")) / 100) & ")"

                    StrSql = StrSql & " Where ProductionOrderID = @ProductionOrderID"
                    ObjCmd.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID").ToString)
                    StrSql = StrSql & " And BomStageID = @NextStageID"
                    ObjCmd.Parameters.AddWithValue("@NextStageID", If(StrNextStageID, ""))
                    With ObjCmd
                        .Connection = objConn
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Transaction = trans
                        .ExecuteNonQuery()
                    End With

                End If
            Next

            ' BPI posts WIP per individual StockWip row and moves only main outputs forward. Other
            ' forms post per grouped balance and move every WIP Item output forward.
            If strFormtag = "BPI" Then
                StrOutput = ""
                StrOutput = UpdateWipItemBPI(ObjConn, trans, DsInsert, myBlFlag, strStgID, strActyeild)
                If StrOutput = "" Then
                    trans.Rollback()
                    DataUpdation = "ERROR in UpdateWipItemBPI "
                    Exit Try
                End If
            Else
                StrOutput = ""
                StrOutput = UpdateWipItem(ObjConn, trans, DsInsert, myBlFlag, strStgID, strActyeild)
                If StrOutput = "" Then
                    trans.Rollback()
                    DataUpdation = "ERROR in UpdateWipItem "
                    Exit Try
                End If
            End If
            Dim strFlg As String
            StrSql = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
            With ObjCmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                strFlg = .ExecuteScalar()
            End With

            ' Commit comes before the mail step. The inner Try below keeps a mail failure in
            ' Errmsg instead of rolling back or rethrowing.
            trans.Commit()

            DataUpdation = "Work Order No: " & DsInsert.Tables("Hdr").Rows(0).Item("WrkOrdNo") & " Updated Successfully"
            ' Mail is attempted only when Save.StrEmailID supplied an address and the
            ' SampleInvoiceEmail parameter converts to True.
            If Not Stremail = "" Then
                Dim PrdDecl As String
                PrdDecl = "PrdDecl"

                Try
                    If CBool(strFlg) = True Then
                        Dim obj As New dsBMRPropose
                        obj.Email(DsInsert.Tables("Hdr").Rows(0).Item("BatchID"), Stremail, PrdDecl, Errmsg)

                    End If
                Catch exMail As Exception
                    Errmsg = exMail.Message
                End Try
            End If

        Catch ex As Exception
            ' Callers do not receive this text, because ExpObj is set here and the wrapped
            ' exception thrown after End Try replaces the return value.
            DataUpdation = "ERROR : " & ex.Message
            If Not trans.Connection Is Nothing Then trans.Rollback()
            ObjCmd = Nothing
            ExpObj = ex
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBAccess = Nothing
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
    End Function

    ''' <summary>
    ''' Posts WIP stock movements for each declared stage inside the caller's transaction. For each
    ''' Details row it reads the stage's net StockWip balance per plant, product and ProductArID,
    ''' scaled by that row's ActYeild, and writes one outflow row per balance. It then writes an
    ''' inflow row into the next BOM stage for every WIP Item output of the stage. Any failure is
    ''' rethrown, and rollback is left to the caller.
    ''' </summary>
    Private Function UpdateWipItem(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal DsInsert As DataSet, ByVal flag As Boolean, Optional ByVal stgid As String = "", Optional ByVal actyeild As String = "") As String
        Dim dsOutput As DataSet
        Dim dsTemp As New DataSet
        dsOutput = New DataSet

        Dim ExpObj As Exception = Nothing
        Dim Dsmisc As New dsMiscelleanous
        Dim intCount As Integer
        Dim Counts As Integer
        Dim StrOutputID, strSql, StrNewStockWipID As String
        Dim objDaInner As New SqlDataAdapter
        Dim objCmdInner As New SqlCommand
        Dim StrStockWipSourceDocID, StrStockWipSource As String
        Dim blnFirstTime As Boolean = False
        Try
            'update Wip, In this
            For intCount = 0 To DsInsert.Tables("Details").Rows.Count - 1
                objCmdInner.Parameters.Clear()
                strSql = " SELECT cast(PlantID as varchar(50))as PlantID, "
                strSql = strSql & " cast(ProductionOrderID as varchar(50))as ProductionOrderID, "
                strSql = strSql & " cast(BomStageID as varchar(50))as BomStageID, "
                strSql = strSql & " cast(ProductID as varchar(50))as ProductID,"
                strSql = strSql & " cast(ProductArID as varchar(50))as ProductArID,  "
                ' InQty is the net balance times the yield fraction; for example, in 200, out 0
                ' and ActYeild 90 give 180. The fraction is written into the SQL as a literal
                ' number.
                strSql = strSql & " sum(InQuantity-OutQuantity) * " & (Val(DsInsert.Tables("Details").Rows(intCount).Item("ActYeild")) / 100) & " as InQty "
                strSql = strSql & " From StockWip"
                strSql = strSql & " WHERE  (ProductionOrderID = @ProductionOrderID) AND "
                objCmdInner.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID").ToString)
                strSql = strSql & " (BomStageID = @BomStageID)"
                objCmdInner.Parameters.AddWithValue("@BomStageID", DsInsert.Tables("Details").Rows(intCount).Item("BomStageID").ToString)
                ' Grouping by ProductArID keeps a separate balance for each AR lot of the same
                ' product.
                strSql = strSql & " group by PlantID,ProductionOrderID,BomStageID,ProductID,ProductArID"
                With objCmdInner
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Transaction = sqltrans
                End With
                If Not IsNothing(objCmdInner.Connection) Then
                    objDaInner.SelectCommand = objCmdInner
                    ' Fill appends to an existing table, so the previous row's table is removed to
                    ' keep balances from different Details rows from mixing.
                    If dsTemp.Tables.Contains("StockWip") Then
                        dsTemp.Tables.Remove("StockWip")
                    End If
                    objDaInner.Fill(dsTemp, "StockWip")
                End If

                'get diff thingys into wipitemid
                For Counts = 0 To dsTemp.Tables("StockWip").Rows.Count - 1

                    'get sources of these wip items
                    StrNewStockWipID = Dsmisc.GetNewID(ObjConn, sqltrans)
                    ' Each balance gets a new StockWip ID from dsMiscelleanous.GetNewID on the
                    ' same connection and transaction.
                    strSql = ""
                    Dim drTemp As DataRow
                    drTemp = dsTemp.Tables("StockWip").Rows(Counts)
                    ' Looks up the StockWip rows of this stage and product whose RefDocID is the
                    ' production order's own DocumentID, to copy their document and Source onto
                    ' the new row.
                    strSql = " SELECT StockWip.DocumentID, StockWip.Source"
                    strSql = strSql & " FROM StockWip INNER JOIN"
                    strSql = strSql & " ProductionOrder ON StockWip.ProductionOrderID = "
                    strSql = strSql & " ProductionOrder.ProductionOrderID AND "
                    strSql = strSql & " StockWip.RefDocID = ProductionOrder.DocumentID"
                    ' The values embedded here come from the cast columns of the balance query and
                    ' are quoted as string literals.
                    strSql = strSql & " WHERE (ProductionOrder.ProductionOrderID = '" & drTemp.Item("ProductionOrderID") & "') "
                    strSql = strSql & " AND (StockWip.BomStageID ='" & drTemp.Item("BomStageID") & "') AND (StockWip.ProductID = '" & drTemp.Item("ProductID") & "') "
                    With objCmdInner
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = ObjConn
                        .Transaction = sqltrans
                    End With
                    If Not IsNothing(objCmdInner.Connection) Then
                        objDaInner.SelectCommand = objCmdInner
                        If dsTemp.Tables.Contains("DocSource") Then
                            dsTemp.Tables.Remove("DocSource")
                        End If
                        objDaInner.Fill(dsTemp, "DocSource")
                    End If
                    ' Only the first matching row is used. If there is none, Rows(0) raises an
                    ' error that aborts the whole declaration.
                    StrStockWipSourceDocID = dsTemp.Tables("DocSource").Rows(0).Item("DocumentID").ToString
                    If IsDBNull(dsTemp.Tables("DocSource").Rows(0).Item("Source")) Then
                        ' A null Source is written as the SQL keyword NULL; any other value is
                        ' quoted.
                        StrStockWipSource = "NULL"
                    Else
                        StrStockWipSource = "'" & dsTemp.Tables("DocSource").Rows(0).Item("Source") & "'"
                    End If

                    strSql = " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID],"
                    strSql = strSql & " [ProductionOrderID], [BomStageID], [ProductID], [ProductArID],"
                    strSql = strSql & " [Source], [InQuantity], [OutQuantity], [Status], refdocid) "
                    strSql = strSql & " VALUES( "
                    strSql = strSql & " '" & StrNewStockWipID & "', "
                    strSql = strSql & " '" & StrStockWipSourceDocID & "', "
                    strSql = strSql & " '" & drTemp.Item("PlantID") & "', "
                    strSql = strSql & " '" & drTemp.Item("ProductionOrderID") & "', "
                    strSql = strSql & " '" & drTemp.Item("BomStageID") & "', "
                    strSql = strSql & " '" & drTemp.Item("ProductID") & "', "
                    If IsDBNull(drTemp.Item("ProductArID")) Then
                        strSql = strSql & " NULL, "
                    Else
                        strSql = strSql & " '" & drTemp.Item("ProductArID") & "', "
                    End If
                    strSql = strSql & " " & StrStockWipSource & ", "
                    ' InQuantity 0 with OutQuantity equal to InQty records consumption of the
                    ' scaled balance at this stage. RefDocID repeats the copied DocumentID.
                    strSql = strSql & " 0, "
                    strSql = strSql & " " & drTemp.Item("InQty") & ", "
                    strSql = strSql & " 'Updated', '" & StrStockWipSourceDocID & "' ) "
                    drTemp = Nothing
                    With objCmdInner
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With
                Next
                'Update the Output of this Stage, in case of First Time Production Declaration
                objCmdInner.Parameters.Clear()
                ' Outputs of this stage with MovementType 'OUTPUT' and IngredientState 'WIP Item'
                ' are posted as input to the next stage.
                strSql = " select cast(ProductID as varchar(50))as ProductID, Quantity from bomstageproduct "
                strSql = strSql & " where BomStageID = @BomStageID"
                objCmdInner.Parameters.AddWithValue("@BomStageID", DsInsert.Tables("Details").Rows(intCount).Item("BomStageID").ToString)
                strSql = strSql & " and MovementType = 'OUTPUT' and IngredientState = 'WIP Item'"

                With objCmdInner
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Transaction = sqltrans
                End With
                If Not IsNothing(objCmdInner.Connection) Then
                    objDaInner.SelectCommand = objCmdInner
                    If dsOutput.Tables.Contains("BomStageProduct") Then
                        dsOutput.Tables.Remove("BomStageProduct")
                    End If
                    objDaInner.Fill(dsOutput, "BomStageProduct")
                End If
                For Counts = 0 To dsOutput.Tables("BomStageProduct").Rows.Count - 1
                    StrOutputID = Dsmisc.GetNewID(ObjConn, sqltrans)
                    objCmdInner.Parameters.Clear()
                    strSql = " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID],"
                    strSql = strSql & " [ProductionOrderID], [BomStageID], [ProductID], [ProductArID],"
                    strSql = strSql & " [Source], [InQuantity], [OutQuantity], [Status], refdocid) "
                    strSql = strSql & " VALUES( "
                    strSql = strSql & " '" & StrOutputID & "', "
                    strSql = strSql & " @BatchID, "
                    objCmdInner.Parameters.AddWithValue("@BatchID", DsInsert.Tables("Hdr").Rows(0).Item("BatchID").ToString)
                    strSql = strSql & " @PlantID, "
                    objCmdInner.Parameters.AddWithValue("@PlantID", DsInsert.Tables("Hdr").Rows(0).Item("PlantID").ToString)
                    strSql = strSql & " @ProductionOrderID, "
                    objCmdInner.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID").ToString)
                    ' StageOrder + 1 places the output in the next stage. At the last stage
                    ' GetBOMStageID returns the current stage, so the output lands on this stage
                    ' instead.
                    strSql = strSql & " '" & GetBOMStageID(ObjConn, sqltrans, DsInsert.Tables("Details").Rows(intCount).Item("BomStageID"), DsInsert.Tables("Details").Rows(intCount).Item("StageOrder") + 1) & "', "
                    strSql = strSql & " '" & dsOutput.Tables("BomStageProduct").Rows(Counts).Item("ProductID") & "', "
                    strSql = strSql & " NULL, "
                    strSql = strSql & " NULL, "
                    ' InQuantity is BOM quantity × NoOfBatches × yield fraction; for example, 500
                    ' × 2 × 0.90 = 900.
                    strSql = strSql & " " & dsOutput.Tables("BomStageProduct").Rows(Counts).Item("Quantity") * Val(DsInsert.Tables("Hdr").Rows(0).Item("NoOfBatches")) * (Val(DsInsert.Tables("Details").Rows(intCount).Item("ActYeild")) / 100) & ", "
                    strSql = strSql & " 0, "
                    strSql = strSql & " 'Updated',  @BatchID) "
                    With objCmdInner
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With
                Next

                If flag = True And blnFirstTime = True Then

                    objCmdInner.Parameters.Clear()
                    strSql = " select cast(ProductID as varchar(50))as ProductID, Quantity from bomstageproduct "
                    strSql = strSql & " where BomStageID = @StgID"
                    objCmdInner.Parameters.AddWithValue("@StgID", If(stgid, ""))
                    strSql = strSql & " and MovementType = 'OUTPUT' and IngredientState = 'WIP Item' and  IsMain = 1"

                    With objCmdInner
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = ObjConn
                        .Transaction = sqltrans
                    End With
                    If Not IsNothing(objCmdInner.Connection) Then
                        objDaInner.SelectCommand = objCmdInner
                        objDaInner.Fill(dsOutput, "BomStageProduct1")
                    End If
                    For Counts = 0 To dsOutput.Tables("BomStageProduct1").Rows.Count - 1
                        StrOutputID = Dsmisc.GetNewID(ObjConn, sqltrans)
                        objCmdInner.Parameters.Clear()
                        strSql = " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID],"
                        strSql = strSql & " [ProductionOrderID], [BomStageID], [ProductID], [ProductArID],"
                        strSql = strSql & " [Source], [InQuantity], [OutQuantity], [Status], refdocid) "
                        strSql = strSql & " VALUES( "
                        strSql = strSql & " '" & StrOutputID & "', "
                        strSql = strSql & " @BatchID, "
                        objCmdInner.Parameters.AddWithValue("@BatchID", DsInsert.Tables("Hdr").Rows(0).Item("BatchID").ToString)
                        strSql = strSql & " @PlantID, "
                        objCmdInner.Parameters.AddWithValue("@PlantID", DsInsert.Tables("Hdr").Rows(0).Item("PlantID").ToString)
                        strSql = strSql & " @ProductionOrderID, "
                        objCmdInner.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID").ToString)
                        strSql = strSql & " '" & GetBOMStageID(ObjConn, sqltrans, DsInsert.Tables("Details").Rows(intCount).Item("BomStageID"), DsInsert.Tables("Details").Rows(intCount).Item("StageOrder")) & "', "
                        strSql = strSql & " '" & dsOutput.Tables("BomStageProduct1").Rows(Counts).Item("ProductID") & "', "
                        strSql = strSql & " NULL, "
                        strSql = strSql & " NULL, "
                        strSql = strSql & " 0, "
                        strSql = strSql & " " & dsOutput.Tables("BomStageProduct1").Rows(Counts).Item("Quantity") * Val(DsInsert.Tables("Hdr").Rows(0).Item("NoOfBatches")) * (Val(actyeild) / 100) * Val(DsInsert.Tables("Details").Rows(intCount).Item("ActYeild")) / 100 & ", "

                        strSql = strSql & " 'Updated',@BatchID) "

                        With objCmdInner
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = sqltrans
                            .ExecuteNonQuery()

                        End With
                    Next
                End If
            Next
            ' Reached only when every Details row posted without error.
            UpdateWipItem = "SUCCESSFULL"
        Catch ex As Exception
            UpdateWipItem = ""
            ExpObj = ex
        End Try
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
    End Function

    ''' <summary>
    ''' Finds the BomStageID with the given StageOrder in the BOM that StrBOMStageID belongs to. The
    ''' BOM is found through the stage's main WIP Item output in BomStageProduct. When the stage has
    ''' no such output, StrBOMStageID itself is used as the BomID in the second query. When no stage
    ''' has the requested order, StrBOMStageID is returned, which DataUpdation reads as 'no next
    ''' stage'. Runs on the caller's connection and transaction.
    ''' </summary>
    Public Function GetBOMStageID(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal StrBOMStageID As String, ByVal intStageOrder As Integer) As String
        Dim dsOutput As New DataSet

        Dim ExpObj As Exception = Nothing
        Dim Dsmisc As New dsMiscelleanous
        Dim StrOutputBomID As String
        Dim StrNextStageID As String

        Dim objCmdInner As New SqlCommand
        Dim ObjDr As SqlDataReader = Nothing
        Try

            Dim strSql As String

            StrOutputBomID = ""
            strSql = ""
            strSql = strSql & " SELECT cast(BomStage.BomID as varchar(50))as BomID FROM BomStageProduct INNER JOIN BomStage ON BomStageProduct.BomStageID = BomStage.BomStageID"
            strSql = strSql & " WHERE (BomStageProduct.BomStageID = @BomStageID) AND (BomStageProduct.MovementType = 'OUTPUT') AND"
            objCmdInner.Parameters.AddWithValue("@BomStageID", If(StrBOMStageID, ""))
            strSql = strSql & " (BomStageProduct.IngredientState = 'WIP Item') AND (BomStageProduct.IsMain = 1)"

            With objCmdInner
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
                .Transaction = sqltrans
                ' The reader must be closed before the next command runs, since a connection
                ' allows only one open reader unless multiple active result sets are enabled.
                ObjDr = .ExecuteReader(CommandBehavior.Default)
            End With
            If ObjDr.HasRows Then
                Do While ObjDr.Read()
                    ' If several BOMs qualify, only the first row read is used.
                    StrOutputBomID = ObjDr.Item("BOMID")
                    Exit Do
                Loop
            Else
                StrOutputBomID = StrBOMStageID
            End If

            ObjDr.Close()


            ' When StrOutputBomID is empty, no stage lookup runs and the method returns an empty
            ' string.
            If Not StrOutputBomID = "" Then

                objCmdInner.Parameters.Clear()
                strSql = ""
                ' intStageOrder is an Integer, so it is embedded as a plain number; a caller
                ' passing StageOrder 2 + 1 asks for stage 3.
                strSql = "SELECT cast(BomStage.BomStageID as varchar(50))as BomStageID FROM BomStage INNER JOIN Bom ON BomStage.BomID = Bom.BomID WHERE (BomStage.BomID = @BomID) AND (BomStage.StageOrder = " & intStageOrder & ")"
                objCmdInner.Parameters.AddWithValue("@BomID", StrOutputBomID)

                With objCmdInner
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Transaction = sqltrans
                    ObjDr = .ExecuteReader(CommandBehavior.Default)

                End With
                If ObjDr.HasRows Then
                    Do While ObjDr.Read()
                        StrNextStageID = ObjDr.Item("BomStageID")
                        Exit Do
                    Loop
                Else
                    ' No stage with the requested order exists, for example order 4 in a
                    ' three-stage BOM, so the input stage ID is returned.
                    StrNextStageID = StrBOMStageID

                End If
                ObjDr.Close()
            Else
                StrNextStageID = ""
            End If

        Catch ex As Exception
            ExpObj = ex
        End Try
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
        Return StrNextStageID
    End Function
    ''' <summary>
    ''' BPI variant of UpdateWipItem, run in the caller's transaction. For each Details row, every
    ''' StockWip row of the stage that has an AR lot and a positive InQuantity gets an outflow row
    ''' of InQuantity × yield fraction, copying its document, plant, product, lot and Source. Each
    ''' main WIP Item output of the stage is then posted into the next stage. When flag is True, the
    ''' main outputs of stage stgid are also posted as outflow. Unlike UpdateWipItem, it writes no
    ''' RefDocID.
    ''' </summary>
    Private Function UpdateWipItemBPI(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal DsInsert As DataSet, ByVal flag As Boolean, Optional ByVal stgid As String = "", Optional ByVal actyeild As String = "") As String
        Dim dsOutput, dsStockwip As DataSet
        Dim ExpObj As Exception = Nothing
        Dim Dsmisc As New dsMiscelleanous
        dsStockwip = New DataSet
        dsOutput = New DataSet
        Dim intCount As Integer
        Dim Counts As Integer
        Dim strSql, StrNewStockWipID As String
        Dim objDaInner As New SqlDataAdapter
        Dim objCmdInner As New SqlCommand
        Try
            'update Wip, In this
            For intCount = 0 To DsInsert.Tables("Details").Rows.Count - 1
                'get associated wip items
                objCmdInner.Parameters.Clear()
                strSql = ""
                strSql = " SELECT cast(StockWipID as varchar(50))as StockWipID, cast(DocumentID as varchar(50))as DocumentID, cast(PlantID as varchar(50))as PlantID,cast(ProductionOrderID as varchar(50))as ProductionOrderID, cast(BomStageID as varchar(50))as BomStageID, cast(ProductID as varchar(50))as ProductID,"
                ' Yield is applied to each row's InQuantity, not to a net balance: InQuantity 200
                ' with ActYeild 90 gives an outflow of 180, whatever that row's OutQuantity is.
                strSql = strSql & " cast(ProductArID as varchar(50))as ProductArID, Source, InQuantity * " & (Val(DsInsert.Tables("Details").Rows(intCount).Item("ActYeild")) / 100) & " as InQty, OutQuantity, Status"
                strSql = strSql & " From StockWip"
                strSql = strSql & " WHERE productarid is not null and (ProductionOrderID = @ProductionOrderID) AND "
                objCmdInner.Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID").ToString)
                strSql = strSql & " (InQuantity > 0) AND (BomStageID = @BomStageID)"
                objCmdInner.Parameters.AddWithValue("@BomStageID", DsInsert.Tables("Details").Rows(intCount).Item("BomStageID").ToString)
                With objCmdInner
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Transaction = sqltrans
                End With
                If Not IsNothing(objCmdInner.Connection) Then
                    objDaInner.SelectCommand = objCmdInner
                    ' Fill appends, so the previous row's StockWip table is dropped before
                    ' refilling.
                    If dsStockwip.Tables.Contains("StockWip") Then
                        dsStockwip.Tables.Remove("StockWip")
                    End If
                    objDaInner.Fill(dsStockwip, "StockWip")
                End If
                'get diff thingys into wipitemid

                For Counts = 0 To dsStockwip.Tables("StockWip").Rows.Count - 1

                    StrNewStockWipID = Dsmisc.GetNewID(ObjConn, sqltrans)

                    strSql = ""
                    strSql = strSql & " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID],"
                    strSql = strSql & " [ProductionOrderID], [BomStageID], [ProductID], [ProductArID],"
                    strSql = strSql & " [Source], [InQuantity], [OutQuantity], [Status]) "
                    strSql = strSql & " VALUES( "
                    strSql = strSql & " '" & StrNewStockWipID & "', "
                    ' Document, plant, order, stage, product, lot and Source are copied from the
                    ' source row, so the outflow stays tied to the same lot and document.
                    strSql = strSql & " '" & dsStockwip.Tables("StockWip").Rows(Counts).Item("DocumentID") & "', "
                    strSql = strSql & " '" & dsStockwip.Tables("StockWip").Rows(Counts).Item("PlantID") & "', "
                    strSql = strSql & " '" & dsStockwip.Tables("StockWip").Rows(Counts).Item("ProductionOrderID") & "', "
                    strSql = strSql & " '" & dsStockwip.Tables("StockWip").Rows(Counts).Item("BomStageID") & "', "
                    strSql = strSql & " '" & dsStockwip.Tables("StockWip").Rows(Counts).Item("ProductID") & "', "
                    strSql = strSql & " " & IIf(IsDBNull(dsStockwip.Tables("StockWip").Rows(Counts).Item("ProductArID")), "NULL", "'" & dsStockwip.Tables("StockWip").Rows(Counts).Item("ProductArID") & "'") & ", "
                    strSql = strSql & " '" & dsStockwip.Tables("StockWip").Rows(Counts).Item("Source") & "', "
                    strSql = strSql & " 0, "
                    strSql = strSql & " " & dsStockwip.Tables("StockWip").Rows(Counts).Item("InQty") & ", "
                    strSql = strSql & " 'Updated') "
                    With objCmdInner
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With

                Next


                StrNewStockWipID = Dsmisc.GetNewID(ObjConn, sqltrans)
                'Update the Output of this Stage, in case of First Time Production Declaration
                objCmdInner.Parameters.Clear()
                strSql = ""
                strSql = " select cast(ProductID as varchar(50))as ProductID, Quantity from bomstageproduct "
                strSql = strSql & " where BomStageID = @BomStageID"
                objCmdInner.Parameters.AddWithValue("@BomStageID", DsInsert.Tables("Details").Rows(intCount).Item("BomStageID").ToString)
                ' Only main outputs (IsMain = 1) move to the next stage here, while UpdateWipItem
                ' moves every WIP Item output.
                strSql = strSql & " and MovementType = 'OUTPUT' and IngredientState = 'WIP Item' and  IsMain = 1"

                With objCmdInner
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Transaction = sqltrans
                End With
                If Not IsNothing(objCmdInner.Connection) Then
                    objDaInner.SelectCommand = objCmdInner
                    If dsOutput.Tables.Contains("BomStageProduct") Then
                        dsOutput.Tables.Remove("BomStageProduct")
                    End If
                    objDaInner.Fill(dsOutput, "BomStageProduct")
                End If
                For Counts = 0 To dsOutput.Tables("BomStageProduct").Rows.Count - 1
                    StrNewStockWipID = Dsmisc.GetNewID(ObjConn, sqltrans)
                    strSql = ""
                    strSql = strSql & " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID],"
                    strSql = strSql & " [ProductionOrderID], [BomStageID], [ProductID], [ProductArID],"
                    strSql = strSql & " [Source], [InQuantity], [OutQuantity], [Status]) "
                    strSql = strSql & " VALUES( "
                    strSql = strSql & " '" & StrNewStockWipID & "', "
                    strSql = strSql & " '" & DsInsert.Tables("Hdr").Rows(0).Item("BatchID") & "', "
                    strSql = strSql & " '" & DsInsert.Tables("Hdr").Rows(0).Item("PlantID") & "', "
                    strSql = strSql & " '" & DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "', "
                    ' StageOrder + 1 targets the next stage; at the last stage the current stage
                    ' ID comes back instead.
                    strSql = strSql & " '" & GetBOMStageID(ObjConn, sqltrans, DsInsert.Tables("Details").Rows(intCount).Item("BomStageID"), DsInsert.Tables("Details").Rows(intCount).Item("StageOrder") + 1) & "', "
                    strSql = strSql & " '" & dsOutput.Tables("BomStageProduct").Rows(Counts).Item("ProductID") & "', "
                    strSql = strSql & " NULL, "
                    strSql = strSql & " NULL, "
                    ' Inflow is BOM quantity × NoOfBatches × yield fraction; for example, 500 × 2
                    ' × 0.90 = 900.
                    strSql = strSql & " " & dsOutput.Tables("BomStageProduct").Rows(Counts).Item("Quantity") * Val(DsInsert.Tables("Hdr").Rows(0).Item("NoOfBatches")) * (Val(DsInsert.Tables("Details").Rows(intCount).Item("ActYeild")) / 100) & ", "
                    strSql = strSql & " 0, "
                    strSql = strSql & " 'Updated') "
                    With objCmdInner
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With
                Next

                ' When Flag is set, the main output of stage stgid is consumed at the stage that
                ' has this row's own StageOrder.
                If flag = True Then

                    objCmdInner.Parameters.Clear()
                    strSql = ""
                    strSql = " select cast(ProductID as varchar(50))as ProductID, Quantity from bomstageproduct "
                    strSql = strSql & " where BomStageID = @StgID"
                    objCmdInner.Parameters.AddWithValue("@StgID", If(stgid, ""))
                    strSql = strSql & " and MovementType = 'OUTPUT' and IngredientState = 'WIP Item' and  IsMain = 1"

                    With objCmdInner
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = ObjConn
                        .Transaction = sqltrans
                    End With
                    If Not IsNothing(objCmdInner.Connection) Then
                        objDaInner.SelectCommand = objCmdInner
                        ' The earlier BomStageProduct table is removed so the refill holds only
                        ' the outputs of stgid.
                        If dsOutput.Tables.Contains("BomStageProduct") Then
                            dsOutput.Tables.Remove("BomStageProduct")
                        End If
                        objDaInner.Fill(dsOutput, "BomStageProduct")
                    End If
                    For Counts = 0 To dsOutput.Tables("BomStageProduct").Rows.Count - 1
                        StrNewStockWipID = Dsmisc.GetNewID(ObjConn, sqltrans)
                        strSql = ""
                        strSql = strSql & " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID],"
                        strSql = strSql & " [ProductionOrderID], [BomStageID], [ProductID], [ProductArID],"
                        strSql = strSql & " [Source], [InQuantity], [OutQuantity], [Status]) "
                        strSql = strSql & " VALUES( "
                        strSql = strSql & " '" & StrNewStockWipID & "', "
                        strSql = strSql & " '" & DsInsert.Tables("Hdr").Rows(0).Item("BatchID") & "', "
                        strSql = strSql & " '" & DsInsert.Tables("Hdr").Rows(0).Item("PlantID") & "', "
                        strSql = strSql & " '" & DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "', "
                        ' With an unchanged StageOrder, GetBOMStageID returns the stage holding
                        ' that order in the BOM, which is the row's own stage when the BOM lookup
                        ' succeeds.
                        strSql = strSql & " '" & GetBOMStageID(ObjConn, sqltrans, DsInsert.Tables("Details").Rows(intCount).Item("BomStageID"), DsInsert.Tables("Details").Rows(intCount).Item("StageOrder")) & "', "
                        strSql = strSql & " '" & dsOutput.Tables("BomStageProduct").Rows(Counts).Item("ProductID") & "', "
                        strSql = strSql & " NULL, "
                        strSql = strSql & " NULL, "
                        strSql = strSql & " 0, "
                        ' Outflow is BOM quantity × NoOfBatches × actyeild/100 × ActYeild/100; for
                        ' example, 100 × 2 × 0.80 × 0.90 = 144. An empty actyeild reads as 0
                        ' through Val and posts 0.
                        strSql = strSql & " " & dsOutput.Tables("BomStageProduct").Rows(Counts).Item("Quantity") * Val(DsInsert.Tables("Hdr").Rows(0).Item("NoOfBatches")) * (Val(actyeild) / 100) * Val(DsInsert.Tables("Details").Rows(intCount).Item("ActYeild")) / 100 & ", "
                        strSql = strSql & " 'Updated') "
                        With objCmdInner
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = sqltrans
                            .ExecuteNonQuery()
                        End With
                    Next
                End If
            Next
            ' This text differs in letter case from UpdateWipItem's; DataUpdation only tests the
            ' result for being empty.
            UpdateWipItemBPI = "sUCCESSFULL"
        Catch ex As Exception
            UpdateWipItemBPI = ""
            ExpObj = ex
        End Try
        If Not ExpObj Is Nothing Then
            Throw New ApplicationException(ExpObj.Message & ControlChars.NewLine & TypeName(Me) & ":" & ExpObj.TargetSite.Name)
        End If
        ExpObj = Nothing
    End Function
End Class
