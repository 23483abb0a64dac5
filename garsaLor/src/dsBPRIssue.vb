' Reads and writes the data for issuing materials against production orders of BPR documents. It
' lists orders, reads open allocations, proposes a lot-by-lot allocation, posts the issue, and
' fills two report tables. ExplodeBomPM drives the proposal: it loads the outstanding BOM input
' quantities into DsDetails, CopyProductArToTemp then loads the lots that still have stock, and
' BMRAllocation hands each requirement to GeneralIssue, which splits it across lots into the
' BMRAllocation table. The class fields carry this state from call to call, and RoundOffValue
' stays 0 unless GetRoundOffvalue runs first. UpdateData posts the chosen rows to stock, WIP and
' allocation tables in one transaction.
Imports System.Data.SqlClient
Imports System.Collections.Generic

''' <summary>
''' One instance keeps DsDetails for its whole lifetime. BOMPM and ProductAr are emptied and
''' refilled on each explosion. BMRAllocation is created once, and no method in this class removes
''' its rows. A second ExplodeBomPM on the same instance therefore returns the earlier proposal rows
''' along with the new ones.
''' </summary>
Public Class dsBPRIssue
    ''' <summary>
    ''' Holds the BOMPM, ProductAr and BMRAllocation tables built by the explosion chain.
    ''' ExplodeBomPM returns this same object, not a copy, so edits the caller makes are seen by
    ''' later calls on this instance.
    ''' </summary>
    Dim DsDetails As New DataSet
    ''' <summary>
    ''' Quantity of the current BOMPM row that is still unallocated. BMRAllocation sets it before
    ''' each GeneralIssue call, and GeneralIssue lowers it lot by lot, so GeneralIssue gives wrong
    ''' results if it is called without this being set first.
    ''' </summary>
    Dim DBalQty As Double
    ''' <summary>
    ''' Decimal places used for the current BOMPM row: the item's own ItemRoundOffValue, or
    ''' RoundOffValue when the item has none. When the Double RoundOffValue is assigned here, Visual
    ''' Basic converts it to a whole number.
    ''' </summary>
    Dim iRoundOffVal As Integer
    ''' <summary>
    ''' Company-wide default number of decimal places, read from ComParameter by GetRoundOffvalue.
    ''' It keeps its initial 0 until that method runs. With 0, Math.Round in ExplodeBomPM rounds
    ''' quantities of items that have no own setting to whole numbers.
    ''' </summary>
    Dim RoundOffValue As Double

    Private Function AddIdListParameters(ByVal Cmd As SqlCommand, ByVal StrIDs As String, ByVal StrPrefix As String) As String
        Dim Names As New List(Of String)
        For Each Part As String In If(StrIDs, "").Split(","c)
            Dim Value As String = Part.Trim()
            If Value.Length >= 2 AndAlso Value.StartsWith("'") AndAlso Value.EndsWith("'") Then
                Value = Value.Substring(1, Value.Length - 2).Replace("''", "'")
            End If
            Dim Name As String = "@" & StrPrefix & Names.Count.ToString()
            Cmd.Parameters.AddWithValue(Name, Value)
            Names.Add(Name)
        Next
        Return String.Join(",", Names.ToArray())
    End Function

    ''' <summary>
    ''' Returns a DataSet with a table named Data. It has one row per order product on BPR documents
    ''' of the given company and location whose status is Approved or Issue, sorted by document
    ''' number and then product name. IDs are cast to varchar so callers handle them as text, and
    ''' IsSelect is a false bit column the caller can tick. A Nothing company or location is sent as
    ''' an empty string instead.
    ''' </summary>
    Public Function GetData(ByVal StrComID As String, ByVal StrLocID As String, ByVal StrTag As String) As DataSet
        Dim ds As New DataSet
        Dim ex As Exception = Nothing
        Dim StrSql As String
        Dim Cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim DbAccess As New DataBaseAccessSystem
        Dim Conn As SqlConnection = DbAccess.dbConnection()

        Try

            StrSql = "SELECT Cast(HDR.ProductionOrderID as Varchar(50)) as ProductionOrderID,Cast(DOC.DocumentID as Varchar(50)) as DocumentID,"
            StrSql = StrSql + " Cast(POP.ProductionOrderProductID as Varchar(50)) as ProductionOrderProductID, DOC.UserDocumentnumber as BPR_NO,"
            StrSql = StrSql + " PROD.CODE, PROD.Name,PROD.oldCode, Code.Name As Unit,POP.PlanQuantity,HDR.BatchNo,POP.Status,cast(0 as bit) as IsSelect"
            ' The comma-separated tables are joined by the conditions in the WHERE clause, so
            ' these behave as inner joins. An order with no ProductPlant row for its plant and
            ' semi product, or a product whose unit has no Code row, is left out.
            StrSql = StrSql + " From PRODUCTIONORDER HDR,ProductionOrderProduct POP, DOCUMENT DOC, PRODUCT PROD, ProductPlant Plant, Code"
            StrSql = StrSql + " WHERE HDR.ProductionOrderID=POP.ProductionOrderID AND POP.DOCUMENTID = DOC.DOCUMENTID AND POP.PRODUCTID= PROD.PRODUCTID AND"
            StrSql = StrSql + " HDR.PlantID = Plant.PlantID AND HDR.SemiProductID = Plant.SemiProductID AND"
            StrSql = StrSql + " (POP.Status = 'Approved' Or POP.Status = 'Issue') And Prod.unitID = Code.codeID And"
            StrSql = StrSql + " DOC.COMPANYID  = @CompanyID AND"
            StrSql = StrSql + " DOC.DocumentType='BPR' And "
            StrSql = StrSql + " DOC.lOCATIONID = @LocationID Order By Doc.DocumentNumber, PROD.Name "

            With Cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = Conn
                .Parameters.AddWithValue("@CompanyID", If(StrComID, ""))
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With
            ' When Cmd has no connection, Fill is skipped and an empty DataSet is returned. Fill
            ' opens a closed connection and closes it again itself; a connection that is already
            ' open is left open for the close below.
            If Not IsNothing(Cmd.Connection) Then
                da.SelectCommand = Cmd
                da.Fill(ds, "Data")
            End If


            ' Setting ds to Nothing afterwards clears only the local variable. The function result
            ' still refers to the filled DataSet.
            GetData = ds
            ds = Nothing
            da = Nothing
            Cmd = Nothing
        Catch e As Exception
            ds = Nothing
            da = Nothing
            Cmd = Nothing
            ex = e

        End Try
        If Conn.State = ConnectionState.Open Then
            Conn.Close()
        End If
        Conn = Nothing
        DbAccess = Nothing
        If (Not (ex Is Nothing)) Then
            ' The rethrown ApplicationException keeps the original message and adds the class name
            ' and the name of the method that failed. The original exception is not attached as
            ' InnerException, so its stack trace does not reach the caller. The other methods
            ' below report errors the same way.
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If

        ex = Nothing

    End Function

    ''' <summary>
    ''' Returns a DataSet with a table named Allocation listing the allocations of the given orders
    ''' that still have quantity to issue. A row is kept when AllocatedQuantity is not zero and
    ''' exceeds IssuedQty. For example, allocated 50 and issued 30 is listed with 20 outstanding,
    ''' while allocated 30 and issued 30 is not. StrFilter uses the list format read by
    ''' AddIdListParameters. Rows are sorted by stage name, item name and store.
    ''' </summary>
    Public Function GetAllocData(ByVal StrFilter As String) As DataSet
        Dim ds As New DataSet
        Dim ex As Exception = Nothing
        Dim StrSql As String
        Dim Cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim DbAccess As New DataBaseAccessSystem
        Dim Conn As SqlConnection = DbAccess.dbConnection()

        Try

            StrSql = "SELECT Cast(ProductionOrderAllocation.ProductionOrderAllocationID as Varchar(50)) as ProductionOrderAllocationID,"
            StrSql = StrSql + " Cast(ProductionOrderAllocation.ProductionOrderID as Varchar(50)) as ProductionOrderID,"
            StrSql = StrSql + " Cast(ProductionOrderAllocation.BomStageID as Varchar(50)) as BomStageID,Cast(ProductionOrderAllocation.ProductID as Varchar(50)) AS ItemID,"
            StrSql = StrSql + " Product.Code AS ItemCode, Product.OldCode AS OldItemCode, Product.Name AS ItemName, ProductType.Name as ProducTypeName, Cast(ProductionOrderAllocation.StandardID as Varchar(50)) AS PharmaGroupID,"
            StrSql = StrSql + " ProductStandard.Name AS PharmaGroup, BomStageProduct.ExplosionOrder as BomOrder, Cast(ProductionOrderAllocation.ProductArID as Varchar(50)) as ProductArID,"
            StrSql = StrSql + " ProductAr.LandedRate,ProductionOrder.BatchNo,Store.Name As StoreName,Cast(Store.StoreID as Varchar(50)) As StoreID,"
            ' ProductPackID is returned as an empty text column so the result has that column for
            ' callers, whatever the stored allocation holds.
            StrSql = StrSql + " ProductionOrderAllocation.AllocatedQuantity, ProductionOrderAllocation.IssuedQty,ProductionOrderAllocation.Status,'' as ProductPackID,"
            StrSql = StrSql + " Document.DocumentNumber, Cast(ProductionOrder.DocumentID as Varchar(50)) as DocumentID,Cast(ProductionOrder.PlantID as Varchar(50)) as PlantID,"
            StrSql = StrSql + " Cast(ProductionOrder.SemiProductID as Varchar(50)) AS ProductID,Product_1.Code AS ProductCode, Product_1.Name AS ProductName,"
            StrSql = StrSql + " Cast(BomStage.StageID as Varchar(50)) as StageID,Code_1.Code AS StageCode,Code_1.Name AS StageName,"
            StrSql = StrSql + " Cast(Code.CodeID as Varchar(50)) AS UoMID,Code.Code AS UoMCode, Code.Name AS UomName, ProductAr.ArNumber,ProductAr.BalanceQty,ProductionOrder.BatchQTy"
            ' Product, order, BOM stage, document, AR lot, store, BOM line and product type are
            ' inner joins, so an allocation that lacks any of them is dropped. The unit code and
            ' the standard are left joins and come back as nulls when missing.
            StrSql = StrSql + " From ProductionOrderAllocation INNER JOIN Product ON ProductionOrderAllocation.ProductID = Product.ProductID LEFT OUTER JOIN"
            StrSql = StrSql + " Code ON Product.StoreUOM = Code.CodeID LEFT OUTER JOIN Code ProductStandard ON ProductionOrderAllocation.StandardID = ProductStandard.CodeID"
            StrSql = StrSql + " INNER JOIN ProductionOrder ON ProductionOrderAllocation.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
            StrSql = StrSql + " Product Product_1 ON ProductionOrder.SemiProductID = Product_1.ProductID INNER JOIN BomStage ON "
            StrSql = StrSql + " ProductionOrderAllocation.BomStageID = BomStage.BomStageID INNER JOIN Code Code_1 ON BomStage.StageID = Code_1.CodeID INNER JOIN"
            StrSql = StrSql + " Document ON Document.DocumentID = ProductionOrder.DocumentID INNER JOIN ProductAr ON ProductionOrderAllocation.ProductArID = ProductAr.ProductArID"
            StrSql = StrSql + " INNER JOIN Store ON ProductionOrderAllocation.StoreID = Store.StoreID "
            ' The allocation is matched to its BOM line by stage, product and standard. ISNULL
            ' turns a missing standard on either side into the same fixed value, so an allocation
            ' and a BOM line that both lack a standard still match. A line that has a standard
            ' does not match an allocation without one.
            StrSql = StrSql + " INNER JOIN BomStageProduct ON "
            StrSql = StrSql + " ProductionOrderAllocation.BomStageID = BomStageProduct.BomStageID AND"
            StrSql = StrSql + " ProductionOrderAllocation.ProductID = BomStageProduct.ProductID AND "
            StrSql = StrSql + " ISNULL(ProductionOrderAllocation.StandardID, '00000000-0000-0000-0000-000000000000') = ISNULL(BomStageProduct.StandardID, '00000000-0000-0000-0000-000000000000')"
            StrSql = StrSql + " Inner Join ProductType on ProductType.ProductTypeID = Product.ProductTypeID"
            StrSql = StrSql + " WHERE ProductionOrderAllocation.AllocatedQuantity<>0 and ProductionOrderAllocation.AllocatedQuantity - ProductionOrderAllocation.IssuedQty>0"
            StrSql = StrSql + " And  ProductionOrderAllocation.ProductionOrderID IN(" & AddIdListParameters(Cmd, StrFilter, "ProdOrderID") & ")  Order By StageName, ItemName, StoreID"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = Conn
            End With
            If Not IsNothing(Cmd.Connection) Then
                da.SelectCommand = Cmd
                da.Fill(ds, "Allocation")
            End If


            GetAllocData = ds
            ds = Nothing
            da = Nothing
            Cmd = Nothing
        Catch e As Exception
            ds = Nothing
            da = Nothing
            Cmd = Nothing
            ex = e

        End Try
        If Conn.State = ConnectionState.Open Then
            Conn.Close()
        End If
        Conn = Nothing
        DbAccess = Nothing
        If (Not (ex Is Nothing)) Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If

        ex = Nothing

    End Function

    ''' <summary>
    ''' Builds the material proposal for the given orders. It loads each outstanding BOM input
    ''' requirement into DsDetails.BOMPM and rounds it. It then calls CopyProductArToTemp, which
    ''' loads lots and runs the allocation, so the returned DsDetails also holds ProductAr and
    ''' BMRAllocation. StrFilter uses the AddIdListParameters list format. Call GetRoundOffvalue on
    ''' this instance beforehand if items without their own round-off setting should use the company
    ''' default instead of 0.
    ''' </summary>
    Public Function ExplodeBomPM(ByVal StrLocID As String, ByVal StrComID As String, ByVal StrFilter As String) As DataSet
        Dim ex As Exception = Nothing
        Dim StrSql As String
        Dim Rowval As DataRow
        Dim itemTotalQty As Double
        Dim i, Count As Integer
        Dim DbAccess As New DataBaseAccessSystem
        Dim dtBomPM As New dsMiscelleanous
        Dim Conn As SqlConnection = DbAccess.dbConnection()
        Dim Cmd As New SqlCommand
        Dim da As New SqlDataAdapter

        Try
            ' Old BOMPM rows are deleted and then AcceptChanges removes them for good. Fill then
            ' appends the new rows into the existing table and its columns, so no stale
            ' requirement reaches BMRAllocation.
            If Not IsNothing(DsDetails.Tables("BOMPM")) Then
                If DsDetails.Tables("BOMPM").Rows.Count > 0 Then
                    For i = DsDetails.Tables("BOMPM").Rows.Count - 1 To 0 Step -1
                        DsDetails.Tables("BOMPM").Rows(i).Delete()
                    Next
                    DsDetails.Tables("BOMPM").AcceptChanges()
                End If
            End If
            StrSql = "SELECT CAST(ProductionOrder.ProductionOrderID AS Varchar(50)) AS ProductionOrderID,ProductionOrder.BatchQTy,  "
            StrSql += " CAST(ProductionOrder.PlantID AS Varchar(50)) AS PlantID,CAST(ProductionOrderProduct.ProductID AS Varchar(50)) AS ProductID, "
            StrSql += " Code_3.Name as StageName, ProductPlant.BatchSize AS ProductBatchSize,ProductionOrderProduct.PlanQuantity,"
            StrSql += " Product_2.Name as  ProductName,ProductStandard.Name as PharmaGrp,Code_2.Name as UnitName,Product_2.Code as ProductCode,"
            StrSql += " Product_1.Code  as ItemCode,ProductionOrder.DocumentID,Product_1.Name as ItemName,ProductionOrder.ExpiryDate AS  ProductExpiryDate,"
            StrSql += " ProductionOrder.CapicityRate, CAST(ProductionOrderProduct.BomID AS Varchar(50)) AS BOMID, "
            StrSql += " CAST(BomStageProduct.BomStageID AS Varchar(50)) AS BomStageID, BomStage.StageOrder AS StageOrder, BomStage.StageID,"
            StrSql += " ProductionOrder.BatchNo, BomStageProduct.MovementType AS MovementType, "
            StrSql += " CAST(BomStageProduct.BomStageProductID AS Varchar(50)) AS BomStageProductID, "
            ' The requirement is the BOM input quantity scaled by the ratio of planned quantity to
            ' the stage's output quantity, less what is already allocated. For example, input 5
            ' per output 100 with plan 400 gives 20; with 8 already allocated the Quantity is 12.
            ' AVG is used because the left join repeats the same per-row value once for each
            ' allocation row, while SUM adds those allocations. With no allocation, one row with 0
            ' remains.
            StrSql += " AVG((BomStageProduct.Quantity * ProductionOrderProduct.PlanQuantity)/BomStageProduct1.Quantity)- SUM(ISNULL(ProductionOrderAllocation.AllocatedQuantity, 0)) AS Quantity,"
            StrSql += " CAST(BomStageProduct.ProductID AS Varchar(50)) AS ItemID,Product_2.ShelfLifeInMonths as ShelfLifeInMonths, "
            StrSql += " CAST(BomStageProduct.StandardID AS Varchar(50)) AS StandardID, BomStageProduct.ExplosionOrder AS ExplosionOrder, "
            StrSql += " BomStageProduct.Quantity AS ReqQty,  CAST(BomStageProduct.FormulaID AS Varchar(50)) AS FormulaID, "
            StrSql += " ProductMaterial.RoundOffValue AS  ItemRoundOffValue, BomStageProduct.IsMain AS IsMain, BomStageProduct.IngredientState AS IngredientState, "
            StrSql += " Document.DocumentNumber,ProductType.Name as ProductType, BomStageProduct.ExplosionOrder as BomOrder, "
            StrSql += " Product_1.OldCode FROM ProductionOrder  Inner JOIN ProductionOrderProduct ON ProductionOrder.ProductionOrderID = ProductionOrderProduct.ProductionOrderID "
            StrSql += " INNER JOIN PRODUCTPLANT ON ProductionOrder.PlantID = ProductPlant.PlantID AND ProductionOrder.SemiProductID = ProductPlant.SemiProductID  "
            StrSql += " INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID  "
            StrSql += " INNER JOIN BOMStage ON BOMSTage.BomID=ProductionOrderProduct.BomID  "
            StrSql += " INNER JOIN BOMSTageProduct ON BomStageProduct.BomStageID = BomStage.BomStageID and BomStageProduct.Movementtype='Input' "
            ' BOMSTageProduct1 is the stage's Output line, and its Quantity is the base that input
            ' quantities are scaled against. If a stage has more than one Output line, each input
            ' row is repeated for each one and AVG averages the results. An Output quantity of 0
            ' makes SQL Server raise a divide-by-zero error, which fails the whole call.
            StrSql += " INNER JOIN BOMSTageProduct as BOMSTageProduct1 ON BomStageProduct1.BomStageID = BomStage.BomStageID and BomStageProduct1.Movementtype='Output' "
            StrSql += " LEFT OUTER JOIN ProductMaterial ON BomStageProduct.ProductID = ProductMaterial.ProductID"
            ' Allocations count against a requirement when they match on standard (on product when
            ' there is no standard), on the order product as ProductPackID, on stage, order and
            ' product. Rows inserted by UpdateData with these values are subtracted on the next
            ' explosion.
            StrSql += " LEFT OUTER JOIN ProductionOrderAllocation  ON ISNULL(BomStageProduct.StandardID, BomStageProduct.ProductID) "
            StrSql += " = ISNULL(ProductionOrderAllocation.StandardID, ProductionOrderAllocation.ProductID) AND "
            StrSql += " ProductionOrderProduct.ProductID = ProductionOrderAllocation.ProductPackID AND BomStageProduct.BomStageID = ProductionOrderAllocation.BomStageID AND "
            StrSql += " ProductionOrder.ProductionOrderID = ProductionOrderAllocation.ProductionOrderID AND "
            StrSql += " BomStageProduct.ProductID = ProductionOrderAllocation.ProductID"
            StrSql += " INNER JOIN Product Product_1 ON BomStageProduct.ProductID=Product_1.ProductID  "
            StrSql += " INNER JOIN Code Code_3 ON BomStage.StageID = Code_3.CodeID  "
            StrSql += " Left Outer JOIN  Code ProductStandard ON BomStageProduct.StandardID=ProductStandard.CodeID  "
            StrSql += " LEFT OUTER JOIN Code Code_2 ON Product_1.StoreUOM = Code_2.CodeID  "
            StrSql += " inner join Bom on bom.bomid = bomstage.bomid  inner join Product Product_2 ON bom.productid = Product_2.ProductID "
            StrSql += " Inner Join ProductType on ProductType.ProductTypeID = Product_1.ProductTypeID"
            ' The WHERE clause keeps Input lines only, skips WIP Item ingredients, and takes only
            ' Approved order products at the given location and company. HAVING then drops every
            ' requirement that is already fully allocated, so each BOMPM row has a positive
            ' Quantity before rounding.
            StrSql += " where ProductionOrder.ProductionOrderID IN(" & AddIdListParameters(Cmd, StrFilter, "ProdOrderID") & ")"
            StrSql += " And (Document.LocationID=@LocationID) And Document.CompanyID=@CompanyID And"
            StrSql += " (ISNULL(BomStageProduct.IngredientState, '') <> 'WIP Item') AND (ISNULL(BomStageProduct.MovementType, '') = 'Input') "
            StrSql += " and Productionorderproduct.status='Approved'"
            ' GROUP BY lists every selected column that is not aggregated, some of them twice.
            ' Rows that differ in any of these columns stay separate requirements.
            StrSql += " Group By ProductionOrder.ProductionOrderID,ProductionOrder.BatchQTy,ProductionOrder.PlantID,ProductionOrderProduct."
            StrSql += " ProductID, Code_3.Name,ProductPlant.BatchSize,ProductionOrderProduct.PlanQuantity,Product_2.Name,ProductStandard.Name,"
            StrSql += " Code_2.Name,Product_2.Code,product_1.Code,ProductionOrder.DocumentID,Product_1.Name, ProductionOrder.ExpiryDate,"
            StrSql += " ProductionOrder.CapicityRate,ProductionOrderProduct.BOMID,BomStageProduct.BomStageID, BomStage.StageOrder,"
            StrSql += " BomStage.StageID,ProductionOrder.BatchNO,BomStageProduct.MovementType, BomStageProduct.BomStageProductID,"
            StrSql += " BomStageProduct.ProductID,Product_2.ShelfLifeInMonths,BomStageProduct.StandardID, BomStageProduct.ExplosionOrder,"
            StrSql += " BomStageProduct.Quantity,ProductionOrder.CapicityRate,BomStageProduct.FormulaID, ProductMaterial.RoundOffValue, "
            StrSql += " BomStageProduct.IsMain, BomStageProduct.IngredientState, Document.DocumentNumber, ProductType.Name, "
            StrSql += " BomStageProduct.ExplosionOrder, Product_1.OldCode"
            StrSql += " HAVING(AVG((BomStageProduct.Quantity * ProductionOrderProduct.PlanQuantity) / BomStageProduct1.Quantity) - SUM(ISNULL(ProductionOrderAllocation.AllocatedQuantity, 0)) > 0)"
            StrSql += " Order By Product_1.Name"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = Conn
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
                .Parameters.AddWithValue("@CompanyID", If(StrComID, ""))
            End With
            If Not IsNothing(Cmd.Connection) Then
                da.SelectCommand = Cmd
                da.Fill(DsDetails, "BOMPM")
            End If
            ' Rounds each Quantity to the item's ItemRoundOffValue, or to RoundOffValue when the
            ' item has none. Math.Round rounds a midpoint to the even digit: 2.5 becomes 2 and 3.5
            ' becomes 4 at 0 places, and 12.3456 at 2 places becomes 12.35. A value of 0.4 at 0
            ' places becomes 0, and BMRAllocation then skips that row. The number of places must
            ' be from 0 to 15, otherwise Math.Round throws.
            If Not IsNothing(DsDetails.Tables("BOMPM")) Then
                For i = 0 To DsDetails.Tables("BOMPM").Rows.Count - 1
                    Rowval = DsDetails.Tables("BOMPM").Rows(i)
                    Rowval("Quantity") = Math.Round(Val(Rowval("Quantity")), If(IsDBNull(Rowval("ItemRoundOffValue")), CInt(RoundOffValue), CInt(Rowval("ItemRoundOffValue"))))
                Next
            End If
            ' The lots have to be loaded after BOMPM is filled and rounded, because the allocation
            ' this call starts reads the final BOMPM quantities. The same connection is passed
            ' along.
            CopyProductArToTemp(StrLocID, Conn)
            ExplodeBomPM = DsDetails
        Catch e As Exception
            ex = e

        End Try
        If Conn.State = ConnectionState.Open Then
            Conn.Close()
        End If
        Conn = Nothing
        DbAccess = Nothing
        If (Not (ex Is Nothing)) Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If

        ex = Nothing
    End Function

    ''' <summary>
    ''' Reloads DsDetails.ProductAr with the lots at the location that can still be allocated, then
    ''' runs BMRAllocation over the current BOMPM rows. It uses the connection it is given and does
    ''' not close it; ExplodeBomPM closes it afterwards.
    ''' </summary>
    Public Sub CopyProductArToTemp(ByVal StrLocID As String, ByVal ObjConn As SqlConnection)
        Dim ex As Exception = Nothing
        Dim StrSql As String
        Dim i As Integer
        Dim DbAccess As DataBaseAccessSystem
        Dim Cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Try
            ' Rows are only marked as deleted here. They stay in the table, but the default view
            ' used by GeneralIssue shows only current rows, so the old lots are not offered again.
            If Not IsNothing(DsDetails.Tables("ProductAr")) Then
                If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                    For i = DsDetails.Tables("ProductAr").Rows.Count - 1 To 0 Step -1
                        DsDetails.Tables("ProductAr").Rows(i).Delete()
                    Next
                End If
            End If

            StrSql = "Select Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,STORE.Name as StoreName,Store.Code as StoreCode,"
            StrSql = StrSql + " Cast(ProductAr.LocationID as Varchar(50)) as LocationID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            StrSql = StrSql + " Cast(ProductAr.StandardID as Varchar(50)) as StandardID,Cast(ProductAr.StoreID as Varchar(50)) as StoreID,"
            StrSql = StrSql + " ProductAr.ArNumber,ProductAr.ArDate,ProductAr.ApprovedDate,ProductAr.ApprovedQty,ProductAr.LandedRate,"
            StrSql = StrSql + " ProductAr.ExpiryDate,ProductAr.SamplingQty,ProductAr.AllocatedQty,ProductAr.WipQty,"
            StrSql = StrSql + " ProductAr.ReserveQty,ProductAr.BalanceQty,ProductAr.Status,ProductAr.BatchNo,"
            StrSql = StrSql + " ProductAr.MfgDate,Cast(ProductAr.ManufacturerID as Varchar(50)) as ManufacturerID,"
            StrSql = StrSql + " Cast(ProductAr.GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(ProductAr.SupplierID as Varchar(50)) as SupplierID,"
            ' AvlQty is filled from this query and lowered in memory as lots are allocated. It is what GeneralIssue compares against
            ' the remaining balance.
            StrSql = StrSql + " ProductAr.OldArNumber,ISNULL(ProductAr.ApprovedQty, 0) - ISNULL(ProductAr.AllocatedQty, 0) AS AvlQty From ProductAr"
            StrSql = StrSql + " INNER JOIN STORE ON STORE.STOREID=ProductAr.STOREID "
            StrSql = StrSql + " WHERE (ProductAr.LocationID = @LocationID)and (ProductAr.Hold=0) "
            ' Lots on hold, in stores of one fixed Store.Type, or with a status other than
            ' Approved or Open are left out.
            StrSql = StrSql + " AND (Store.Type <> 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD') "
            StrSql = StrSql + " AND (ProductAr.Status = 'Approved' OR ProductAr.Status = 'Open')"
            ' Available quantity is rounded to 4 places before the check. A lot with approved 100
            ' and allocated 99.99996 rounds to 0 and is excluded.
            StrSql = StrSql + " AND (ROUND(ISNULL(ProductAr.ApprovedQty, 0) - ISNULL(ProductAr.AllocatedQty, 0), 4) > 0)"
            ' GeneralIssue takes lots in this row order, so the lot that expires first is used
            ' first, then the older AR date, then the AR number. In SQL Server's ascending sort,
            ' lots with no expiry date come before all others.
            StrSql = StrSql + " Order By ProductAr.ExpiryDate,ProductAr.ArDate,ProductAr.Arnumber"

            With Cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConn
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With
            If Not IsNothing(ObjConn) Then
                da.SelectCommand = Cmd
                da.Fill(DsDetails, "ProductAr")
            End If
            BMRAllocation(ObjConn)
        Catch e As Exception
            ex = e

        End Try

        If (Not (ex Is Nothing)) Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If

        ex = Nothing
    End Sub

    ''' <summary>
    ''' Walks the BOMPM rows in the order they were loaded (by item name) and allocates each one
    ''' with a positive Quantity. It sets DBalQty and iRoundOffVal before every call because
    ''' GeneralIssue reads them. Lots are used up in memory, so earlier rows for an item get the
    ''' earlier lots. For example, two orders needing item X 30 and 20 with one lot of 40: the first
    ''' gets 30, and the second gets 10 from the lot plus a shortfall row of 10.
    ''' </summary>
    Public Sub BMRAllocation(ByVal ObjConn As SqlConnection)
        Dim i As Integer
        Dim StrProductid As String
        Dim StrProdOrderID As String
        Dim ex As Exception = Nothing
        Try
            If Not IsNothing(DsDetails.Tables("BOMPM")) Then
                If DsDetails.Tables("BOMPM").Rows.Count > 0 Then
                    For i = 0 To DsDetails.Tables("BOMPM").Rows.Count - 1
                        DBalQty = DsDetails.Tables("BOMPM").Rows(i)("Quantity")
                        StrProductid = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                        StrProdOrderID = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")
                        ' An item's own round-off setting takes priority. Without one, the company
                        ' default is used.
                        If Not IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("ItemRoundOffValue")) Then
                            iRoundOffVal = DsDetails.Tables("BOMPM").Rows(i)("ItemRoundOffValue")
                        Else
                            iRoundOffVal = RoundOffValue
                        End If
                        ' Requirements rounded down to 0 produce no allocation rows at all.
                        If DBalQty > 0 Then
                            GeneralIssue(ObjConn, i)
                        End If
                    Next
                End If
            End If
        Catch e As Exception
            ex = e
        End Try
        If (Not (ex Is Nothing)) Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If

        ex = Nothing
    End Sub

    ''' <summary>
    ''' Splits the requirement of BOMPM row i, held in DBalQty, across the matching lots in view
    ''' order and adds one BMRAllocation row per lot used. It adds one more row for any part that no
    ''' lot covers, or a single "NA" row when no lot matches. The used quantities are written back
    ''' into the cached lots so later rows see less stock. If the ProductAr table does not exist,
    ''' nothing is added.
    ''' </summary>
    Public Sub GeneralIssue(ByVal ObjConn As SqlConnection, ByVal i As Integer)
        Dim ex As Exception = Nothing
        Dim Rowval As DataRow
        Dim kk As Integer
        Dim allocatedQty As Double
        Dim TemQty As Double
        Try

            ' When ProductAr has no rows the filter is left as it was, the view count is 0, and
            ' the "NA" branch below runs.
            If Not IsNothing(DsDetails.Tables("ProductAr")) Then
                If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                    If Not IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")) Then
                        ' Replaces the previous filter, so the view holds only lots of this row's
                        ' item. When the row has a standard, the lot must also have that standard.
                        ' When it has none, lots of the product with any standard match. The IDs
                        ' are varchar text from the queries and are quoted as strings.
                        DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductID='" & DsDetails.Tables("BOMPM").Rows(i)("ITEMID") & "' And StandardID='" & DsDetails.Tables("BOMPM").Rows(i)("StandardID") & "'"

                    Else
                        DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductID='" & DsDetails.Tables("BOMPM").Rows(i)("ITEMID") & "'"
                    End If
                End If
                ' Makes sure BMRAllocation exists before the first NewRow call below.
                BMRTable()
                If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                    For kk = 0 To DsDetails.Tables("ProductAr").DefaultView.Count - 1
                        ' This lot covers all that is left: the remainder is taken from it alone
                        ' and the loop ends.
                        If DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty") >= DBalQty Then
                            Rowval = DsDetails.Tables("BMRAllocation").NewRow()
                            Rowval("PlantID") = DsDetails.Tables("BOMPM").Rows(i)("PlantID")
                            Rowval("ProductionOrderID") = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")
                            Rowval("ProductID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            Rowval("ProductCode") = DsDetails.Tables("BOMPM").Rows(i)("ProductCode")
                            Rowval("ProductName") = DsDetails.Tables("BOMPM").Rows(i)("ProductName")
                            Rowval("ItemCode") = DsDetails.Tables("BOMPM").Rows(i)("ItemCode")
                            Rowval("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                            Rowval("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                            Rowval("OldItemCode") = DsDetails.Tables("BOMPM").Rows(i)("OldCode")
                            Rowval("ProductType") = DsDetails.Tables("BOMPM").Rows(i)("ProductType")
                            Rowval("BomOrder") = DsDetails.Tables("BOMPM").Rows(i)("BomOrder")
                            Rowval("StageName") = DsDetails.Tables("BOMPM").Rows(i)("StageName")
                            Rowval("ArNumber") = DsDetails.Tables("productAr").DefaultView(kk)("ArNumber")
                            Rowval("StoreName") = DsDetails.Tables("ProductAr").DefaultView(kk)("StoreName")
                            Rowval("PhGroup") = DsDetails.Tables("BOMPM").Rows(i)("PharmaGrp")
                            Rowval("UnitName") = DsDetails.Tables("BOMPM").Rows(i)("UnitName")
                            Rowval("DocumentID") = DsDetails.Tables("BOMPM").Rows(i)("DocumentID")
                            Rowval("BatchNo") = DsDetails.Tables("BOMPM").Rows(i)("BatchNo")
                            Rowval("BatchQty") = DsDetails.Tables("BOMPM").Rows(i)("BatchQty")
                            Rowval("LandedRate") = DsDetails.Tables("ProductAr").DefaultView(kk)("LandedRate")
                            Rowval("ProductPackID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            Rowval("StageID") = DsDetails.Tables("BOMPM").Rows(i)("StageID")
                            Rowval("WorkOrderNo") = DsDetails.Tables("BOMPM").Rows(i)("DocumentNumber")
                            ' IssueQty records the lot's AllocatedQty before this allocation is
                            ' added, and BalanceQty records the lot's BalanceQty as loaded.
                            Rowval("IssueQty") = DsDetails.Tables("ProductAr").DefaultView(kk)("AllocatedQty")
                            Rowval("BalanceQty") = DsDetails.Tables("ProductAr").DefaultView(kk)("BalanceQty")
                            Rowval("ProductBatchSize") = DsDetails.Tables("BOMPM").Rows(i)("ProductBatchSize")
                            Rowval("ProductExpiryDate") = DsDetails.Tables("BOMPM").Rows(i)("ProductExpiryDate")
                            Rowval("BOMID") = DsDetails.Tables("BOMPM").Rows(i)("BOMID")
                            Rowval("BOMStageID") = DsDetails.Tables("BOMPM").Rows(i)("BOMStageID")
                            Rowval("StoreID") = DsDetails.Tables("ProductAr").DefaultView(kk)("StoreID")
                            Rowval("StageOrder") = DsDetails.Tables("BOMPM").Rows(i)("StageOrder")
                            Rowval("MovementType") = DsDetails.Tables("BOMPM").Rows(i)("MovementType")
                            Rowval("ItemID") = DsDetails.Tables("BOMPM").Rows(i)("ItemID")
                            Rowval("StandardID") = IIf(IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")), "", DsDetails.Tables("BOMPM").Rows(i)("StandardID"))
                            Rowval("ExplosionOrder") = DsDetails.Tables("BOMPM").Rows(i)("ExplosionOrder")
                            Rowval("ProductArID") = DsDetails.Tables("ProductAr").DefaultView(kk)("ProductArID")
                            ' ApprovedQty and AllocatedQty both hold the quantity taken from this
                            ' lot. TotAllocatedQty is the lot's new running total. For example, a
                            ' lot already at 40 that gives 12.5, with 2 places, shows 52.5, and
                            ' its AvlQty drops from 60 to 47.5.
                            Rowval("ApprovedQty") = DBalQty
                            allocatedQty = DsDetails.Tables("ProductAr").DefaultView(kk)("AllocatedQty") + DBalQty
                            If Val(iRoundOffVal) > 0 Then
                                Rowval("TotAllocatedQty") = Math.Round(allocatedQty, iRoundOffVal)

                            Else
                                Rowval("TotAllocatedQty") = allocatedQty
                            End If
                            Rowval("AllocatedQty") = DBalQty
                            Rowval("NewPharmaGrpID") = ""
                            Rowval("ItemRoundOffValue") = iRoundOffVal
                            Rowval("IsMain") = ""
                            Rowval("IngredientState") = ""
                            DsDetails.Tables("BMRAllocation").Rows.Add(Rowval)
                            ' Writes the new totals back into the cached lot through the view. The
                            ' filter columns do not change, so the row stays in the view, and a
                            ' later BOMPM row for the same item sees the lower AvlQty.
                            If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                TemQty = DsDetails.Tables("ProductAr").DefaultView(kk)("AllocatedQty") + DBalQty
                                If Val(iRoundOffVal > 0) <> 0 Then
                                    allocatedQty = Math.Round(TemQty, iRoundOffVal)
                                Else
                                    allocatedQty = TemQty
                                End If
                                DsDetails.Tables("ProductAr").DefaultView(kk)("AllocatedQty") = allocatedQty
                                DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty") = DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty") - DBalQty

                            End If
                            ' Clearing the balance and leaving the loop means later lots are
                            ' untouched and the shortfall check further down is not reached.
                            DBalQty = 0
                            Exit For
                        ElseIf DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty") > 0 AndAlso DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty") < DBalQty Then
                            Rowval = DsDetails.Tables("BMRAllocation").NewRow()
                            Rowval("PlantID") = DsDetails.Tables("BOMPM").Rows(i)("PlantID")
                            Rowval("ProductionOrderID") = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")
                            Rowval("ProductID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            Rowval("ProductCode") = DsDetails.Tables("BOMPM").Rows(i)("ProductCode")
                            Rowval("ProductName") = DsDetails.Tables("BOMPM").Rows(i)("ProductName")
                            Rowval("ItemCode") = DsDetails.Tables("BOMPM").Rows(i)("ItemCode")
                            Rowval("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                            Rowval("OldItemCode") = DsDetails.Tables("BOMPM").Rows(i)("OldCode")
                            Rowval("ProductType") = DsDetails.Tables("BOMPM").Rows(i)("ProductType")
                            Rowval("BomOrder") = DsDetails.Tables("BOMPM").Rows(i)("BomOrder")
                            Rowval("StageName") = DsDetails.Tables("BOMPM").Rows(i)("StageName")
                            Rowval("ArNumber") = DsDetails.Tables("productAr").DefaultView(kk)("ArNumber")
                            Rowval("StoreName") = DsDetails.Tables("ProductAr").DefaultView(kk)("StoreName")
                            Rowval("PhGroup") = DsDetails.Tables("BOMPM").Rows(i)("PharmaGrp")
                            Rowval("BatchNo") = DsDetails.Tables("BOMPM").Rows(i)("BatchNo")
                            Rowval("BatchQty") = DsDetails.Tables("BOMPM").Rows(i)("BatchQty")
                            Rowval("UnitName") = DsDetails.Tables("BOMPM").Rows(i)("UnitName")
                            Rowval("DocumentID") = DsDetails.Tables("BOMPM").Rows(i)("DocumentID")
                            Rowval("LandedRate") = DsDetails.Tables("ProductAr").DefaultView(kk)("LandedRate")
                            Rowval("ProductPackID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            Rowval("StageID") = DsDetails.Tables("BOMPM").Rows(i)("StageID")
                            Rowval("WorkOrderNo") = DsDetails.Tables("BOMPM").Rows(i)("DocumentNumber")
                            Rowval("IssueQty") = DsDetails.Tables("ProductAr").DefaultView(kk)("AllocatedQty")
                            Rowval("BalanceQty") = DsDetails.Tables("ProductAr").DefaultView(kk)("BalanceQty")
                            Rowval("ProductBatchSize") = DsDetails.Tables("BOMPM").Rows(i)("ProductBatchSize")
                            Rowval("ProductExpiryDate") = DsDetails.Tables("BOMPM").Rows(i)("ProductExpiryDate")
                            Rowval("BOMID") = DsDetails.Tables("BOMPM").Rows(i)("BOMID")
                            Rowval("BOMStageID") = DsDetails.Tables("BOMPM").Rows(i)("BOMStageID")
                            Rowval("StoreID") = DsDetails.Tables("ProductAr").DefaultView(kk)("StoreID")
                            Rowval("StageOrder") = DsDetails.Tables("BOMPM").Rows(i)("StageOrder")
                            Rowval("MovementType") = DsDetails.Tables("BOMPM").Rows(i)("MovementType")
                            Rowval("ItemID") = DsDetails.Tables("BOMPM").Rows(i)("ItemID")
                            Rowval("StandardID") = IIf(IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")), "", DsDetails.Tables("BOMPM").Rows(i)("StandardID"))
                            Rowval("ExplosionOrder") = DsDetails.Tables("BOMPM").Rows(i)("ExplosionOrder")
                            Rowval("ProductArID") = DsDetails.Tables("ProductAr").DefaultView(kk)("ProductArID")
                            ' ApprovedQty and AllocatedQty get the lot's whole available quantity.
                            ' TotAllocatedQty adds that to the lot's earlier total.
                            Rowval("ApprovedQty") = DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty")
                            allocatedQty = DsDetails.Tables("ProductAr").DefaultView(kk)("AllocatedQty") + DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty")
                            If Val(iRoundOffVal) > 0 Then
                                Rowval("TotAllocatedQty") = Math.Round(allocatedQty, iRoundOffVal)

                            Else
                                Rowval("TotAllocatedQty") = allocatedQty
                            End If
                            Rowval("AllocatedQty") = DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty")
                            Rowval("NewPharmaGrpID") = ""
                            Rowval("ItemRoundOffValue") = iRoundOffVal
                            Rowval("IsMain") = ""
                            Rowval("IngredientState") = ""
                            DsDetails.Tables("BMRAllocation").Rows.Add(Rowval)
                            If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                TemQty = DsDetails.Tables("ProductAr").DefaultView(kk)("AllocatedQty") + DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty")
                                If Val(iRoundOffVal > 0) <> 0 Then
                                    allocatedQty = Math.Round(TemQty, iRoundOffVal)
                                Else
                                    allocatedQty = TemQty
                                End If
                                DsDetails.Tables("ProductAr").DefaultView(kk)("AllocatedQty") = allocatedQty

                            End If
                            ' The balance must be reduced by AvlQty before AvlQty is set to 0 on
                            ' the next line; in the reverse order nothing would be subtracted. For
                            ' example, needing 10 from a lot with 4 leaves 6 to find.
                            DBalQty = DBalQty - DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty")
                            DsDetails.Tables("ProductAr").DefaultView(kk)("AvlQty") = 0

                        End If
                        ' After the last lot in the view, any remaining need becomes a shortfall
                        ' row with no lot ID, no plant and no store. For example, needing 10 from
                        ' lots of 4 and 3 gives rows of 4 and 3 and then a shortfall row of 3.
                        If kk = DsDetails.Tables("ProductAr").DefaultView.Count - 1 And DBalQty > 0 Then
                            Rowval = DsDetails.Tables("BMRAllocation").NewRow()
                            Rowval("PlantID") = ""
                            Rowval("ProductionOrderID") = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")
                            Rowval("ProductID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            Rowval("ProductCode") = DsDetails.Tables("BOMPM").Rows(i)("ProductCode")
                            Rowval("ProductName") = DsDetails.Tables("BOMPM").Rows(i)("ProductName")
                            Rowval("ItemCode") = DsDetails.Tables("BOMPM").Rows(i)("ItemCode")
                            Rowval("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                            Rowval("OldItemCode") = DsDetails.Tables("BOMPM").Rows(i)("OldCode")
                            Rowval("ProductType") = DsDetails.Tables("BOMPM").Rows(i)("ProductType")
                            Rowval("BomOrder") = DsDetails.Tables("BOMPM").Rows(i)("BomOrder")
                            Rowval("StageName") = DsDetails.Tables("BOMPM").Rows(i)("StageName")
                            ' The shortfall row copies the AR number, store name, rate, issue and
                            ' balance values from the last lot in the view, even though its
                            ' ProductArID is empty.
                            Rowval("ArNumber") = DsDetails.Tables("productAr").DefaultView(kk)("ArNumber")
                            Rowval("StoreName") = DsDetails.Tables("ProductAr").DefaultView(kk)("StoreName")
                            Rowval("PhGroup") = DsDetails.Tables("BOMPM").Rows(i)("PharmaGrp")
                            Rowval("BatchNo") = DsDetails.Tables("BOMPM").Rows(i)("BatchNo")
                            Rowval("BatchQty") = DsDetails.Tables("BOMPM").Rows(i)("BatchQty")
                            Rowval("UnitName") = DsDetails.Tables("BOMPM").Rows(i)("UnitName")
                            Rowval("DocumentID") = DsDetails.Tables("BOMPM").Rows(i)("DocumentID")
                            Rowval("LandedRate") = DsDetails.Tables("ProductAr").DefaultView(kk)("LandedRate")
                            Rowval("ProductPackID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            Rowval("StageID") = DsDetails.Tables("BOMPM").Rows(i)("StageID")
                            Rowval("WorkOrderNo") = DsDetails.Tables("BOMPM").Rows(i)("DocumentNumber")
                            Rowval("IssueQty") = DsDetails.Tables("ProductAr").DefaultView(kk)("AllocatedQty")
                            Rowval("BalanceQty") = DsDetails.Tables("ProductAr").DefaultView(kk)("BalanceQty")
                            Rowval("ProductBatchSize") = DsDetails.Tables("BOMPM").Rows(i)("ProductBatchSize")
                            ' There is no lot to take an expiry date from, so the shared
                            ' minimum-date constant is used. The same is done in the "NA" row
                            ' below.
                            Rowval("ProductExpiryDate") = gConstMinimumDate
                            Rowval("BOMID") = DsDetails.Tables("BOMPM").Rows(i)("BOMID")
                            Rowval("BOMStageID") = DsDetails.Tables("BOMPM").Rows(i)("BOMStageID")
                            Rowval("StoreID") = ""
                            Rowval("StageOrder") = ""
                            Rowval("MovementType") = ""
                            Rowval("ItemID") = DsDetails.Tables("BOMPM").Rows(i)("ItemID")
                            Rowval("StandardID") = IIf(IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")), "", DsDetails.Tables("BOMPM").Rows(i)("StandardID"))
                            Rowval("ExplosionOrder") = ""
                            Rowval("ProductArID") = ""
                            Rowval("ApprovedQty") = 0
                            Rowval("TotAllocatedQty") = 0
                            Rowval("AllocatedQty") = DBalQty
                            Rowval("NewPharmaGrpID") = ""
                            Rowval("ItemRoundOffValue") = iRoundOffVal
                            Rowval("IsMain") = ""
                            Rowval("IngredientState") = ""
                            DsDetails.Tables("BMRAllocation").Rows.Add(Rowval)
                            Exit For
                        End If
                    Next
                Else
                    ' No lot matches this item, so the whole requirement goes on one row with
                    ' ArNumber "NA" and zero rate and quantities. UpdateData treats an ArNo of
                    ' "NA" differently: it skips the lot update and updates an existing allocation
                    ' instead of inserting one.
                    Rowval = DsDetails.Tables("BMRAllocation").NewRow()
                    Rowval("PlantID") = ""
                    Rowval("ProductionOrderID") = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")
                    Rowval("ProductID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                    Rowval("ProductCode") = DsDetails.Tables("BOMPM").Rows(i)("ProductCode")
                    Rowval("ProductName") = DsDetails.Tables("BOMPM").Rows(i)("ProductName")
                    Rowval("ItemCode") = DsDetails.Tables("BOMPM").Rows(i)("ItemCode")
                    Rowval("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                    Rowval("OldItemCode") = DsDetails.Tables("BOMPM").Rows(i)("OldCode")
                    Rowval("ProductType") = DsDetails.Tables("BOMPM").Rows(i)("ProductType")
                    Rowval("BomOrder") = DsDetails.Tables("BOMPM").Rows(i)("BomOrder")
                    Rowval("StageName") = DsDetails.Tables("BOMPM").Rows(i)("StageName")
                    Rowval("ArNumber") = "NA"
                    Rowval("StoreName") = ""
                    Rowval("PhGroup") = DsDetails.Tables("BOMPM").Rows(i)("PharmaGrp")
                    Rowval("UnitName") = DsDetails.Tables("BOMPM").Rows(i)("UnitName")
                    Rowval("DocumentID") = DsDetails.Tables("BOMPM").Rows(i)("DocumentID")
                    Rowval("BatchNo") = DsDetails.Tables("BOMPM").Rows(i)("BatchNo")
                    Rowval("BatchQty") = DsDetails.Tables("BOMPM").Rows(i)("BatchQty")
                    Rowval("LandedRate") = 0
                    Rowval("ProductPackID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                    Rowval("StageID") = DsDetails.Tables("BOMPM").Rows(i)("StageID")
                    Rowval("WorkOrderNo") = DsDetails.Tables("BOMPM").Rows(i)("DocumentNumber")
                    Rowval("IssueQty") = 0
                    Rowval("BalanceQty") = 0
                    Rowval("ProductBatchSize") = DsDetails.Tables("BOMPM").Rows(i)("ProductBatchSize")
                    Rowval("ProductExpiryDate") = gConstMinimumDate
                    Rowval("BOMID") = DsDetails.Tables("BOMPM").Rows(i)("BOMID")
                    Rowval("BOMStageID") = DsDetails.Tables("BOMPM").Rows(i)("BOMStageID")
                    Rowval("StoreID") = ""
                    Rowval("StageOrder") = ""
                    Rowval("MovementType") = ""
                    Rowval("ItemID") = DsDetails.Tables("BOMPM").Rows(i)("ItemID")
                    Rowval("StandardID") = IIf(IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")), "", DsDetails.Tables("BOMPM").Rows(i)("StandardID"))
                    Rowval("ExplosionOrder") = ""
                    Rowval("ProductArID") = ""
                    Rowval("ApprovedQty") = 0
                    Rowval("TotAllocatedQty") = 0
                    Rowval("AllocatedQty") = DBalQty
                    Rowval("NewPharmaGrpID") = ""
                    Rowval("ItemRoundOffValue") = iRoundOffVal
                    Rowval("IsMain") = ""
                    Rowval("IngredientState") = ""
                    DsDetails.Tables("BMRAllocation").Rows.Add(Rowval)

                End If
            End If
        Catch e As Exception
            ex = e
        End Try
        If (Not (ex Is Nothing)) Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If

        ex = Nothing
    End Sub

    ''' <summary>
    ''' Defines the BMRAllocation schema that GeneralIssue fills. Most columns are String, so the
    ''' numbers assigned into them are stored as text when they are set. BomOrder (Int32) and
    ''' ProductExpiryDate (DateTime) are typed, and GeneralIssue writes only matching values or
    ''' DBNull into them, never "".
    ''' </summary>
    Public Sub BMRTable()
        Dim dtAllocation As New DataTable
        Dim Ex As Exception = Nothing
        Try
            With dtAllocation
                .Columns.Add("PlantID", Type.GetType("System.String"))
                .Columns.Add("ProductionOrderID", Type.GetType("System.String"))
                .Columns.Add("ProductID", Type.GetType("System.String"))
                .Columns.Add("ProductCode", Type.GetType("System.String"))
                .Columns.Add("ProductName", Type.GetType("System.String"))
                .Columns.Add("ItemCode", Type.GetType("System.String"))
                .Columns.Add("OldItemCode", Type.GetType("System.String"))
                .Columns.Add("ItemName", Type.GetType("System.String"))
                .Columns.Add("ProductType", Type.GetType("System.String"))
                .Columns.Add("StageName", Type.GetType("System.String"))
                .Columns.Add("BomOrder", Type.GetType("System.Int32"))
                .Columns.Add("ArNumber", Type.GetType("System.String"))
                .Columns.Add("StoreName", Type.GetType("System.String"))
                .Columns.Add("PhGroup", Type.GetType("System.String"))
                .Columns.Add("UnitName", Type.GetType("System.String"))
                .Columns.Add("DocumentID", Type.GetType("System.String"))
                .Columns.Add("LandedRate", Type.GetType("System.String"))
                .Columns.Add("ProductPackID", Type.GetType("System.String"))
                .Columns.Add("ProductBatchSize", Type.GetType("System.String"))
                .Columns.Add("ProductExpiryDate", Type.GetType("System.DateTime"))
                .Columns.Add("BOMID", Type.GetType("System.String"))
                .Columns.Add("BomStageID", Type.GetType("System.String"))
                .Columns.Add("StageID", Type.GetType("System.String"))
                .Columns.Add("WorkOrderNo", Type.GetType("System.String"))
                .Columns.Add("BatchNo", Type.GetType("System.String"))
                .Columns.Add("BatchQty", Type.GetType("System.String"))
                .Columns.Add("IssueQty", Type.GetType("System.String"))
                .Columns.Add("StoreID", Type.GetType("System.String"))
                .Columns.Add("BalanceQty", Type.GetType("System.String"))
                .Columns.Add("StageOrder", Type.GetType("System.String"))
                .Columns.Add("MovementType", Type.GetType("System.String"))
                .Columns.Add("ItemID", Type.GetType("System.String"))
                .Columns.Add("StandardID", Type.GetType("System.String"))
                .Columns.Add("ExplosionOrder", Type.GetType("System.String"))
                .Columns.Add("ProductArID", Type.GetType("System.String"))
                .Columns.Add("ApprovedQty", Type.GetType("System.String"))
                .Columns.Add("TotAllocatedQty", Type.GetType("System.String"))
                .Columns.Add("AllocatedQty", Type.GetType("System.String"))
                .Columns.Add("NewPharmaGrpID", Type.GetType("System.String"))
                .Columns.Add("ItemRoundOffValue", Type.GetType("System.String"))
                .Columns.Add("IsMain", Type.GetType("System.String"))
                .Columns.Add("IngredientState", Type.GetType("System.String"))
            End With
            dtAllocation.TableName = "BMRAllocation"
            ' The table is added only the first time. Later calls build a new table and discard
            ' it, so existing rows stay, and schema changes made here apply only to a DsDetails
            ' that does not yet have the table.
            If DsDetails.Tables.Contains("BMRAllocation") Then
            Else
                DsDetails.Tables.Add(dtAllocation)
            End If
        Catch e As Exception
            Ex = e
        End Try
        If (Not (Ex Is Nothing)) Then
            Throw New ApplicationException(Ex.Message & vbCrLf & TypeName(Me) & ":" & Ex.TargetSite.Name)
        End If

        Ex = Nothing
    End Sub

    ''' <summary>
    ''' Loads the company default for decimal places into RoundOffValue, using the connection it is
    ''' given. ExecuteReader needs that connection to be already open. The method should be called
    ''' before ExplodeBomPM when the default matters.
    ''' </summary>
    Public Sub GetRoundOffvalue(ByVal ObjConn As SqlConnection)
        Dim ex As Exception = Nothing
        Dim Cmd As New SqlCommand
        Dim StrSql As String
        Dim dr As SqlDataReader = Nothing
        Try
            StrSql = "Select ParamValue From ComParameter Where ParamName = 'RoundOffValue'"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConn
                dr = .ExecuteReader(CommandBehavior.Default)
            End With
            ' When several rows match, the last one read wins. When none match, RoundOffValue
            ' keeps its previous value.
            While dr.Read()
                ' ParamValue is converted to Double by Visual Basic's late conversion. Text that
                ' is not numeric raises InvalidCastException, which is reported in the wrapped
                ' form.
                RoundOffValue = dr("ParamValue")
            End While
            dr.Close()
            Cmd = Nothing
        Catch e As Exception
            If Not dr Is Nothing Then dr.Close()
            Cmd = Nothing
            ex = e
        End Try
        If (Not (ex Is Nothing)) Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If

        ex = Nothing
    End Sub

    ''' <summary>
    ''' Sets StatusIssue to 'IssueEnd' on every order in the list inside one ReadCommitted
    ''' transaction, so either all of them change or none do. StrProdOrderID uses the
    ''' AddIdListParameters format, for example "'a','b'".
    ''' </summary>
    Public Sub UpdateIssueStat(ByVal StrProdOrderID As String)
        Dim ex As Exception = Nothing
        Dim Cmd As New SqlCommand
        Dim StrSql As String
        Dim Trans As SqlTransaction
        Dim DbAccess As New DataBaseAccessSystem
        Dim conn As SqlConnection = DbAccess.dbConnection()
        ' The transaction is begun before the Try block. An error starting it therefore reaches
        ' the caller unwrapped, and the close below does not run.
        Trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
        Try
            StrSql = "Update ProductionOrder Set StatusIssue = 'IssueEnd' Where ProductionOrderID IN( " & AddIdListParameters(Cmd, StrProdOrderID, "ProdOrderID") & ")"
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = conn
                .Transaction = Trans
                .ExecuteNonQuery()
            End With
            Trans.Commit()
            Cmd = Nothing
            Trans = Nothing
        Catch e As Exception
            Trans.Rollback()
            Cmd = Nothing
            Trans = Nothing
            ex = e
        End Try
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        conn = Nothing
        DbAccess = Nothing
        If (Not (ex Is Nothing)) Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Sub

    ''' <summary>
    ''' Posts the issue for every row of DsData.Product in one transaction. For each row it updates
    ''' the lot, inserts a stock out-movement and a WIP in-movement, inserts or updates the
    ''' allocation, and marks the order and its document as issued. After the commit it may email a
    ''' summary. It returns "Data Updated Successfully" on success. If DsData is Nothing, no row is
    ''' written, but the parameter read and the commit still run and success is returned.
    ''' </summary>
    Public Function UpdateData(ByVal DsData As DataSet, ByVal StrLocID As String, ByVal StrEmailID As String, ByRef Errmsg As String) As String
        Dim Ex As Exception = Nothing
        Dim i As Integer
        Dim cmd As New SqlCommand
        Dim DbAccess As New DataBaseAccessSystem
        Dim ObjMisc As New dsMiscelleanous
        Dim Conn As SqlConnection = DbAccess.dbConnection()
        ' The one transaction covers every row. A failure on any row rolls back all earlier rows
        ' as well.
        Dim Trans As SqlTransaction = Conn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim StrSql, ReturnValue, StrDocEmail, StrDocID As String
        Try
            If Not IsNothing(DsData) Then
                For i = 0 To DsData.Tables("Product").Rows.Count - 1
                    ' Only PM rows tied to a real lot raise that lot's AllocatedQty, so it drops
                    ' out of availability in CopyProductArToTemp. "NA" matches the ArNumber
                    ' GeneralIssue writes for items that have no lot.
                    If Trim(DsData.Tables("Product").Rows(i)("IsType")) = "PM" And Trim(DsData.Tables("Product").Rows(i)("ArNo")) <> "NA" Then
                        StrSql = "Update ProductAr Set "
                        cmd.Parameters.Clear()
                        StrSql += " AllocatedQty = IsNull(AllocatedQty, 0) + @Qty"
                        ' Val reads the leading number in the text using a period as the decimal
                        ' separator: "12.5 kg" gives 12.5, and text that does not start with a
                        ' number gives 0.
                        cmd.Parameters.AddWithValue("@Qty", Val(DsData.Tables("Product").Rows(i)("Qty")))
                        StrSql += " Where ProductArID = @ProductArID"
                        cmd.Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i)("ProductArID").ToString)
                        With cmd
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Connection = Conn
                            .Transaction = Trans
                            .ExecuteNonQuery()
                        End With

                    End If
                    ' Values are matched to columns by position: ProductID gets ItemID, StandardID
                    ' gets PharmaGrpNo or NULL, Batch gets NULL, AccountID gets StrLocID,
                    ' InQuantity gets 0, and OutQuantity gets Qty. Source is 'I', ReasonID NULL,
                    ' Status 'Issue' and IsPosted 1.
                    StrSql = " INSERT INTO Stock(StockID, DocumentID, ProductID, StandardID, ProductArID, Batch, StoreID,"
                    cmd.Parameters.Clear()
                    StrSql += " AccountID, InQuantity, OutQuantity, Source, Cost, ReasonID, Status, IsPosted) "
                    StrSql += " Values (@StockID, "
                    cmd.Parameters.AddWithValue("@StockID", ObjMisc.GetNewID(Conn, Trans))
                    StrSql += " @DocumentID, "
                    cmd.Parameters.AddWithValue("@DocumentID", DsData.Tables("Product").Rows(i)("DocumentID").ToString)
                    StrSql += " @ItemID, "
                    cmd.Parameters.AddWithValue("@ItemID", DsData.Tables("Product").Rows(i)("ItemID").ToString)
                    ' A null or blank PharmaGrpNo stores NULL as the standard. In that case no
                    ' parameter is added.
                    If IsDBNull(DsData.Tables("Product").Rows(i)("PharmaGrpNo")) OrElse Trim(DsData.Tables("Product").Rows(i)("PharmaGrpNo")) = "" Then
                        StrSql += " NULL "
                    Else
                        StrSql += " @PharmaGrpNo "
                        cmd.Parameters.AddWithValue("@PharmaGrpNo", DsData.Tables("Product").Rows(i)("PharmaGrpNo").ToString)
                    End If
                    StrSql += ", @ProductArID, "
                    cmd.Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i)("ProductArID").ToString)
                    StrSql += " Null, "
                    StrSql += " @StoreID, "
                    cmd.Parameters.AddWithValue("@StoreID", DsData.Tables("Product").Rows(i)("StoreID").ToString)
                    StrSql += " @LocationID, "
                    cmd.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
                    StrSql += " 0, "
                    StrSql += " @Qty, "
                    cmd.Parameters.AddWithValue("@Qty", Val(DsData.Tables("Product").Rows(i)("Qty")))
                    StrSql += " 'I', "
                    StrSql += " @Cost, "
                    ' Cost is rate times quantity. For example, LandedRate 2.5 and Qty 40 give
                    ' 100. Both values go through Val, so text that is not numeric counts as 0.
                    cmd.Parameters.AddWithValue("@Cost", Val(DsData.Tables("Product").Rows(i)("LandedRate")) * Val(DsData.Tables("Product").Rows(i)("Qty")))
                    StrSql += " Null, 'Issue', 1)"

                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Connection = Conn
                        .Transaction = Trans
                        .ExecuteNonQuery()
                    End With
                    ' Matching WIP receipt: the BomStageID column gets the row's StageID,
                    ' ProductID gets ItemID, and InQuantity gets the same Qty that the stock row
                    ' takes out. Source is 'I' and Status 'Updated'.
                    StrSql = " INSERT INTO StockWip (StockWipID, DocumentID, PlantID, "
                    cmd.Parameters.Clear()
                    StrSql += " ProductionOrderID, BomStageID, ProductID, "
                    StrSql += " ProductArID, Source, InQuantity, OutQuantity, Status)"
                    StrSql += " Values (@StockWipID,@DocumentID, "
                    cmd.Parameters.AddWithValue("@StockWipID", ObjMisc.GetNewID(Conn, Trans))
                    cmd.Parameters.AddWithValue("@DocumentID", DsData.Tables("Product").Rows(i)("DocumentID").ToString)
                    StrSql += " @PlantID, @ProductionOrderID, "
                    cmd.Parameters.AddWithValue("@PlantID", DsData.Tables("Product").Rows(i)("PlantID").ToString)
                    cmd.Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i)("ProductionOrderID").ToString)
                    StrSql += " @StageID, @ItemID, "
                    cmd.Parameters.AddWithValue("@StageID", DsData.Tables("Product").Rows(i)("StageID").ToString)
                    cmd.Parameters.AddWithValue("@ItemID", DsData.Tables("Product").Rows(i)("ItemID").ToString)
                    StrSql += " @ProductArID, 'I', "
                    cmd.Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i)("ProductArID").ToString)
                    StrSql += " @Qty,0,'Updated') "
                    cmd.Parameters.AddWithValue("@Qty", Val(DsData.Tables("Product").Rows(i)("Qty")))
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Connection = Conn
                        .Transaction = Trans
                        .ExecuteNonQuery()
                    End With
                    ' Rows tied to a real lot get a new allocation with allocated and issued both
                    ' equal to Qty and status 'Issue'. All other rows update the existing
                    ' allocation instead.
                    If Trim(DsData.Tables("Product").Rows(i)("IsType")) = "PM" And Trim(DsData.Tables("Product").Rows(i)("ArNo")) <> "NA" Then
                        StrSql = " INSERT INTO [ProductionOrderAllocation]([ProductionOrderAllocationID], "
                        cmd.Parameters.Clear()
                        StrSql += " [ProductionOrderID], [ProductPackID], [BomStageID], [ProductID], "
                        StrSql += " [StandardID], [ProductArID], [StoreID], [AllocatedQuantity], "
                        StrSql += " [IssuedQty], [Status])"
                        StrSql += " Values(@ProductionOrderAllocationID, "
                        cmd.Parameters.AddWithValue("@ProductionOrderAllocationID", ObjMisc.GetNewID(Conn, Trans))
                        StrSql += " @ProductionOrderID,"
                        cmd.Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i)("ProductionOrderID").ToString)
                        If Not IsDBNull(DsData.Tables("Product").Rows(i)("ProductPackID")) Then
                            StrSql += " @ProductPackID"
                            ' A null ProductPackID writes NULL into the SQL. A blank one is passed
                            ' as a DBNull parameter, so both cases store NULL.
                            cmd.Parameters.AddWithValue("@ProductPackID", IIf(Trim(DsData.Tables("Product").Rows(i)("ProductPackID")) <> "", Trim(DsData.Tables("Product").Rows(i)("ProductPackID")), DBNull.Value))
                        Else
                            StrSql += " NULL"
                        End If
                        StrSql += ", @StageID,"
                        cmd.Parameters.AddWithValue("@StageID", DsData.Tables("Product").Rows(i)("StageID").ToString)
                        StrSql += " @ItemID,"
                        cmd.Parameters.AddWithValue("@ItemID", DsData.Tables("Product").Rows(i)("ItemID").ToString)
                        If Not IsDBNull(DsData.Tables("Product").Rows(i)("PharmaGrpNo")) Then
                            StrSql += " @PharmaGrpNo"
                            cmd.Parameters.AddWithValue("@PharmaGrpNo", IIf(Trim(DsData.Tables("Product").Rows(i)("PharmaGrpNo")) <> "", Trim(DsData.Tables("Product").Rows(i)("PharmaGrpNo")), DBNull.Value))
                        Else
                            StrSql += " NULL"
                        End If
                        StrSql += ", @ProductArID"
                        cmd.Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i)("ProductArID").ToString)
                        StrSql += ", @StoreID,"
                        cmd.Parameters.AddWithValue("@StoreID", DsData.Tables("Product").Rows(i)("StoreID").ToString)
                        StrSql += " @AllocatedQuantity,"
                        ' Unlike the other quantities, Qty is passed here without Val.
                        ' AddWithValue infers the parameter type from the column's .NET type.
                        cmd.Parameters.AddWithValue("@AllocatedQuantity", DsData.Tables("Product").Rows(i)("Qty"))
                        StrSql += " @IssuedQty,"
                        cmd.Parameters.AddWithValue("@IssuedQty", DsData.Tables("Product").Rows(i)("Qty"))
                        StrSql += " 'Issue')"
                        With cmd
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Connection = Conn
                            .Transaction = Trans
                            .ExecuteNonQuery()
                        End With
                    Else
                        ' Sets IssuedQty to Qty, replacing the earlier value rather than adding to
                        ' it. This applies to every allocation of this order that has the row's
                        ' ProductArID.
                        StrSql = "Update ProductionOrderAllocation Set IssuedQty=@IssuedQty,"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@IssuedQty", DsData.Tables("Product").Rows(i)("Qty"))
                        StrSql += "Status='Issue'"
                        StrSql += " Where ProductionOrderID = @ProductionOrderID And "
                        cmd.Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i)("ProductionOrderID").ToString)
                        StrSql += " ProductArID = @ProductArID "
                        cmd.Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i)("ProductArID").ToString)
                        With cmd
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Connection = Conn
                            .Transaction = Trans
                            .ExecuteNonQuery()
                        End With
                    End If


                    ' Runs once per row, so an order with several rows is marked 'Issue' several
                    ' times within the same transaction.
                    StrSql = " Update ProductionOrder Set StatusIssue = 'Issue' Where ProductionorderID = @ProductionOrderID"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i)("ProductionOrderID").ToString)
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Connection = Conn
                        .Transaction = Trans
                        .ExecuteNonQuery()
                    End With
                    ' Stamps the order's document with the user and the login date from the first
                    ' Document row. The date is sent as month/day/year text with no time part.
                    StrSql = " Update Document set ISSUEDBY=@UserName, IssuedDate = @IssuedDate"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@UserName", DsData.Tables("Document").Rows(0)("UserName").ToString)
                    cmd.Parameters.AddWithValue("@IssuedDate", CType(DsData.Tables("Document").Rows(0)("LoginDate"), Date).ToString("MM/dd/yyyy"))
                    StrSql += " FROM Document INNER JOIN ProductionOrder ON Document.DocumentID = ProductionOrder.DocumentID"
                    StrSql += " Where ProductionOrderID = @ProductionOrderID"
                    cmd.Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i)("ProductionOrderID").ToString)
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Connection = Conn
                        .Transaction = Trans
                        .ExecuteNonQuery()
                    End With
                    ' ExecuteScalar returns the first column of the first row. If the order has no
                    ' document it returns Nothing, ToString then throws, and the whole transaction
                    ' rolls back.
                    StrSql = " Select Document.DocumentID "
                    cmd.Parameters.Clear()
                    StrSql += " FROM Document INNER JOIN ProductionOrder ON Document.DocumentID = ProductionOrder.DocumentID"
                    StrSql += " Where ProductionOrderID = @ProductionOrderID"
                    cmd.Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i)("ProductionOrderID").ToString)
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Connection = Conn
                        .Transaction = Trans

                        StrDocID = .ExecuteScalar.ToString()
                    End With
                    cmd.Parameters.Clear()
                    ' The command still carries the open connection and the transaction. Its
                    ' parameters are cleared first so none from the select above are left on it.
                    UpdateDocumentTracking(StrDocID, "Issue", CType(DsData.Tables("Document").Rows(0)("LoginDate"), Date), DsData.Tables("Document").Rows(0)("UserName"), cmd)

                Next
            End If

            ' The email setting is read on the same command, still inside the transaction, before
            ' the commit.
            StrSql = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
            With cmd
                .Connection = Conn
                .CommandType = CommandType.Text
                .CommandText = StrSql
                StrDocEmail = .ExecuteScalar
            End With
            Trans.Commit()
            ReturnValue = "Data Updated Successfully"
            cmd = Nothing
            Trans = Nothing
            ' The email is sent only after the commit, so an email problem cannot undo the posted
            ' issue.
            If StrDocEmail And StrEmailID <> "" Then
                Call EmailBodyIssue(DsData, StrEmailID, Errmsg)
            End If
        Catch e As Exception
            ' Trans is set to Nothing after the commit. An exception after that point skips the
            ' rollback but still reaches the caller, with an empty return value even though the
            ' rows are already saved.
            If Not Trans Is Nothing Then Trans.Rollback()
            ReturnValue = ""
            cmd = Nothing
            Trans = Nothing
            Ex = e
        End Try
        If Conn.State = ConnectionState.Open Then
            Conn.Close()
        End If
        Conn = Nothing
        DbAccess = Nothing
        If (Not (Ex Is Nothing)) Then
            Throw New ApplicationException(Ex.Message & vbCrLf & TypeName(Me) & ":" & Ex.TargetSite.Name)
        End If

        Ex = Nothing
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Builds an HTML body with one block per work order: a header with company name, product, work
    ''' order, batch number and batch size, then a row per item with codes, name, unit, quantity and
    ''' AR number. The body is then handed to EmailToEmployee. Every error inside the Try is caught
    ''' and not rethrown, so a failure here never reaches UpdateData's caller.
    ''' </summary>
    Public Sub EmailBodyIssue(ByVal DsData As DataSet, ByVal StrEmailID As String, ByRef Errmsg As String)
        Dim Conn As SqlConnection
        Dim DbAccess As New DataBaseAccessSystem
        Dim ObjMisc As New dsMiscelleanous
        Dim Cmd1 As New SqlCommand
        Dim strBody As String = ""
        Dim strSql, strCompName, strTitle As String
        Dim strSerialNo As String = ""
        Dim i As Integer
        Conn = DbAccess.dbConnection()
        Try
            ' The company name comes from the first row's DocumentID only. With a single
            ' parameter, the IN test works as an equality check.
            strSql = "Select Distinct CompanyName From comCompanyMstr Inner Join Document On Document.CompanyId = comCompanyMstr.CompanyId"
            strSql = strSql & " Where Document.DocumentId in (@DocumentID)"
            With Cmd1
                .Connection = Conn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Parameters.AddWithValue("@DocumentID", DsData.Tables("Product").Rows(0)("DocumentID").ToString)
                strCompName = .ExecuteScalar
            End With

            strTitle = " Issue for BMR"
            For i = 0 To DsData.Tables("Product").Rows.Count - 1
                With DsData.Tables("Product").Rows(i)
                    ' A new block starts whenever WorkOrderNo differs from the previous row. Rows
                    ' of one work order must therefore be contiguous: the order A, A, B, A
                    ' produces three blocks, and A's header appears twice.
                    If DsData.Tables("Product").Rows(i)("WorkOrderNo").ToString <> strSerialNo Then
                        strSerialNo = .Item("WorkOrderNo").ToString
                        ' Each block begins by closing the previous table, including before the
                        ' first block.
                        strBody = strBody & "</table><br><br><br>"
                        strBody = strBody & "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> " &
                        "<tr><th style='border-bottom:1px solid #000000' align='center' colspan='6'>" & strCompName & "</th></tr> " &
                        "<tr><th style='border-bottom:1px solid #000000' colspan='6' align = 'center'> BMR DETAILS </th></tr>"
                        strBody = strBody & "<tr>" &
                        "<th style=''colspan='2'border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:5px;'  align = 'left'>Product Code</th>" & vbTab &
                        "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:5px;'  align = 'left'>Product Name</th>" &
                        "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Work Order</th>" &
                        "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch No  </th>" &
                        "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch Size  </th>" &
                        "</tr>"
                        strBody = strBody & "<tr><td style=''colspan='2'border-right:1px solid #000000;padding-left:10px;'>" & .Item("ProductCode").ToString & "</td>"
                        strBody = strBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("ProductName").ToString & "</td>"
                        strBody = strBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("WorkOrderNo").ToString & "</td> "
                        strBody = strBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("BatchNo").ToString & "</td> "
                        strBody = strBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("BatchQty").ToString & "</td> " &
                        "</tr>"
                        strBody = strBody & "<tr>" &
                        "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item Code" & "</th>" &
                        "<th  style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item OldCode" & "</th>" &
                        "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item Name</th>" &
                        "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>UOM</th>" &
                        "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity  </th>" &
                        "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>ArNumber  </th>" &
                        "</tr>"

                    End If


                    ' After a header is written the work order always matches, so every row adds
                    ' one item line under the current block.
                    If .Item("WorkOrderNo").ToString = strSerialNo Then
                        strBody = strBody & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("ItemCode").ToString & "</td>"
                        strBody = strBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("ItemOldCode").ToString & "</td>"
                        strBody = strBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("ItemName").ToString & "</td>"
                        strBody = strBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("UOM").ToString & "</td>"
                        strBody = strBody & "<td style='padding-left:10px;'>" & .Item("Qty").ToString & "</td> "
                        strBody = strBody & "<td style='padding-left:10px;'>" & .Item("ArNo").ToString & "</td> " &
                        "</tr>"
                    End If
                End With
            Next
            ' EmailToEmployee gets the body, the recipient, the title and this method's
            ' connection. Errmsg is passed along by reference so it can return a message.
            Call EmailToEmployee(strBody, StrEmailID, strTitle, Conn, Errmsg)

        Catch ex As Exception
        End Try
        ' The connection is closed whether the email step succeeded or failed.
        If Conn.State = ConnectionState.Open Then
            Conn.Close()
        End If
    End Sub

    ''' <summary>
    ''' Refills the material-ticket report table for the user in the first Document row. It deletes
    ''' that user's rows and then inserts one row per Product row. No transaction is used, so a
    ''' failure partway leaves the delete done and only some rows inserted. The function assigns no
    ''' result, so callers receive Nothing.
    ''' </summary>
    Public Function CmdMatTkt_Click(dstdata As DataSet)
        Dim Ex As Exception = Nothing
        Dim ObjConn As SqlConnection
        Dim DbAccess As DataBaseAccessSystem
        Dim ObjCmd As New SqlCommand
        Dim strSql As String
        Dim i As Integer
        DbAccess = New DataBaseAccessSystem
        ObjConn = DbAccess.dbConnection
        Try
            ' Only the current user's earlier ticket rows are removed, so other users' report data
            ' is kept.
            strSql = "Delete rptMunfMatTicket where Username= @UserName"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@UserName", dstdata.Tables("Document").Rows(0)("UserName").ToString)
                .ExecuteNonQuery()
            End With
            Dim rowValue As DataRow
            For i = 0 To dstdata.Tables("Product").Rows.Count - 1
                rowValue = dstdata.Tables("Product").Rows(i)
                strSql = " insert into rptMunfMatTicket"
                strSql += " (Username,ProductionOrderID,DocumentID,ProductID,ProductCode,ProductName,StageName,ItemID,ItemCode,ItemName,"
                strSql += " ItemOldCode,ArNo,PharmaGrpNo,PharmaGrp,UOM,Qty,IsType,ProductarID,StoreID,StoreName,LandedRate,PlantID,ProductPackID,StageID,WorkOrderNo,BatchNo,BatchQty,BalQty)"
                strSql = strSql & " values(@UserName,@ProductionOrderID,@DocumentID,"
                strSql = strSql & " @ProductID,@ProductCode,@ProductName,"
                strSql = strSql & " @StageName,@ItemID,@ItemCode,@ItemName,"
                strSql = strSql & " @ItemOldCode,@ArNo,@PharmaGrpNo,"
                ' An empty PharmaGrp or ProductPackID writes NULL into the SQL. The matching
                ' parameter is still added below, but the SQL text alone decides whether NULL or
                ' the value is stored.
                If rowValue("PharmaGrp") = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & "@PharmaGrp,"
                End If
                strSql = strSql & " @UOM,@Qty,@IsType,@ProductarID,"
                strSql = strSql & " @StoreID,@StoreName,"
                strSql = strSql & " @LandedRate,@PlantID,"
                If rowValue("ProductPackID") = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & "@ProductPackID,"
                End If
                strSql = strSql & " @StageID,@WorkOrderNo,@BatchNo,"
                strSql = strSql & " @BatchQty,"
                strSql = strSql & " @BalQty)"

                With ObjCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Parameters.Clear()
                    ' Every value is sent as a string, and SQL Server converts it to the column
                    ' type. DBNull.ToString gives an empty string, so null fields arrive as ""
                    ' rather than NULL.
                    .Parameters.AddWithValue("@UserName", dstdata.Tables("Document").Rows(0)("UserName").ToString)
                    .Parameters.AddWithValue("@ProductionOrderID", rowValue("ProductionOrderID").ToString)
                    .Parameters.AddWithValue("@DocumentID", rowValue("DocumentID").ToString)
                    .Parameters.AddWithValue("@ProductID", rowValue("ProductID").ToString)
                    .Parameters.AddWithValue("@ProductCode", rowValue("ProductCode").ToString)
                    .Parameters.AddWithValue("@ProductName", rowValue("ProductName").ToString)
                    .Parameters.AddWithValue("@StageName", rowValue("StageName").ToString)
                    .Parameters.AddWithValue("@ItemID", rowValue("ItemID").ToString)
                    .Parameters.AddWithValue("@ItemCode", rowValue("ItemCode").ToString)
                    .Parameters.AddWithValue("@ItemName", rowValue("ItemName").ToString)
                    .Parameters.AddWithValue("@ItemOldCode", rowValue("ItemOldCode").ToString)
                    .Parameters.AddWithValue("@ArNo", rowValue("ArNo").ToString)
                    .Parameters.AddWithValue("@PharmaGrpNo", rowValue("PharmaGrpNo").ToString)
                    .Parameters.AddWithValue("@PharmaGrp", rowValue("PharmaGrp").ToString)
                    .Parameters.AddWithValue("@UOM", rowValue("UOM").ToString)
                    .Parameters.AddWithValue("@Qty", rowValue("Qty").ToString)
                    .Parameters.AddWithValue("@IsType", rowValue("IsType").ToString)
                    .Parameters.AddWithValue("@ProductarID", rowValue("ProductarID").ToString)
                    .Parameters.AddWithValue("@StoreID", rowValue("StoreID").ToString)
                    .Parameters.AddWithValue("@StoreName", rowValue("StoreName").ToString)
                    .Parameters.AddWithValue("@LandedRate", rowValue("LandedRate").ToString)
                    .Parameters.AddWithValue("@PlantID", rowValue("PlantID").ToString)
                    .Parameters.AddWithValue("@ProductPackID", rowValue("ProductPackID").ToString)
                    .Parameters.AddWithValue("@StageID", rowValue("StageID").ToString)
                    .Parameters.AddWithValue("@WorkOrderNo", rowValue("WorkOrderNo").ToString)
                    .Parameters.AddWithValue("@BatchNo", rowValue("BatchNo").ToString)
                    .Parameters.AddWithValue("@BatchQty", rowValue("BatchQty").ToString)
                    .Parameters.AddWithValue("@BalQty", rowValue("BalQty").ToString)
                    .ExecuteNonQuery()
                End With


            Next
        Catch e As Exception
            Ex = e
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        DbAccess = Nothing

        If (Not (Ex Is Nothing)) Then
            Throw New ApplicationException(Ex.Message & vbCrLf & TypeName(Me) & ":" & Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Function

    ''' <summary>
    ''' Refills the pick-list report table from the first table of dstdata, whatever its name. The
    ''' rows of each user present are deleted, then one row is inserted per data row, using that
    ''' row's own UserName. The work is not in a transaction, and callers receive Nothing.
    ''' </summary>
    Public Function CmdPickList_Click(dstdata As DataSet)
        Dim Ex As Exception = Nothing
        Dim ObjConn As SqlConnection
        Dim DbAccess As DataBaseAccessSystem
        Dim ObjCmd As New SqlCommand
        Dim strSql As String
        Dim i As Integer
        DbAccess = New DataBaseAccessSystem
        ObjConn = DbAccess.dbConnection

        Try
            ' Only the rows of the users named in dstdata are removed, each user once, so pick
            ' lists prepared by other users are kept.
            strSql = " Delete rptMunfPickList where UserName = @UserName"

            ' ToTable(True, "UserName") keeps distinct names only. For example, rows for u1, u1
            ' and u2 run two deletes.
            For Each drUser As DataRow In New DataView(dstdata.Tables(0)).ToTable(True, "UserName").Rows
                With ObjCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@UserName", drUser("UserName").ToString)
                    .ExecuteNonQuery()
                End With
            Next

            Dim rowValue As DataRow
            ' Values are sent as strings for SQL Server to convert. If a failure stops the loop
            ' partway, the deletes remain and only the earlier inserts are kept.
            For i = 0 To dstdata.Tables(0).Rows.Count - 1
                rowValue = dstdata.Tables(0).Rows(i)

                strSql = " insert into rptMunfPickList"
                strSql += " (ProductNo, ProductName, Stage, BatchNo, PharmaGroup, "
                strSql += " UoM, Store, ItemNo, ItemName, ARNo, Qty, IssueQty, UserName)"
                strSql = strSql & " values(@ProductNo, @ProductName, @Stage,"
                strSql = strSql & " @BatchNo, @PharmaGroup, @UoM, @Store,"
                strSql = strSql & " @ItemNo, @ItemName, @ARNo, @Qty,"
                strSql = strSql & " @IssueQty, @UserName)"

                With ObjCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductNo", rowValue("ProductNo").ToString)
                    .Parameters.AddWithValue("@ProductName", rowValue("ProductName").ToString)
                    .Parameters.AddWithValue("@Stage", rowValue("Stage").ToString)
                    .Parameters.AddWithValue("@BatchNo", rowValue("BatchNo").ToString)
                    .Parameters.AddWithValue("@PharmaGroup", rowValue("PharmaGroup").ToString)
                    .Parameters.AddWithValue("@UoM", rowValue("UoM").ToString)
                    .Parameters.AddWithValue("@Store", rowValue("Store").ToString)
                    .Parameters.AddWithValue("@ItemNo", rowValue("ItemNo").ToString)
                    .Parameters.AddWithValue("@ItemName", rowValue("ItemName").ToString)
                    .Parameters.AddWithValue("@ARNo", rowValue("ARNo").ToString)
                    .Parameters.AddWithValue("@Qty", rowValue("Qty").ToString)
                    .Parameters.AddWithValue("@IssueQty", rowValue("IssueQty").ToString)
                    .Parameters.AddWithValue("@UserName", rowValue("UserName").ToString)
                    .ExecuteNonQuery()
                End With

            Next
        Catch e As Exception
            Ex = e
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        DbAccess = Nothing

        If (Not (Ex Is Nothing)) Then
            Throw New ApplicationException(Ex.Message & vbCrLf & TypeName(Me) & ":" & Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Function


End Class
