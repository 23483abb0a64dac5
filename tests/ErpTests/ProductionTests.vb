Imports System.Configuration
Imports System.Reflection
Imports garsaLor

''' <summary>Rows the production tests share.</summary>
Friend Module ProductionRows
    Public Function NewId() As Guid
        Return Guid.NewGuid()
    End Function

    Public Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Public Function NewType(code As String) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name, ProductTypeDefination) VALUES (@p0, @p1, @p1, @p1)", id, code)
        Return id
    End Function

    Public Function NewCode(name As String, Optional codeType As Object = Nothing) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) VALUES (@p0, @p1, @p1, @p2)", id, name, If(codeType, DBNull.Value))
        Return id
    End Function

    Public Function NewProduct(name As String, Optional typeCode As String = "RM") As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO Product (ProductID, Code, OldCode, Name, ProductTypeID, UnitID, StoreUOM, IsActive) VALUES (@p0, @p1, @p1, @p1, @p2, @p3, @p3, 1)",
                   id, name, NewType(typeCode), NewCode("KG"))
        Return id
    End Function

    Public Const RejectType As String = "C013FA8D-3FA9-11D6-B3AE-0050BA899FDD"

    Public Function NewStore(location As Guid, Optional type As String = Nothing) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO Store (StoreID, Code, Name, Type, LocationID) VALUES (@p0, @p1, @p1, @p2, @p3)", id, "S" & Tag(), If(type, NewId().ToString()), location)
        Return id
    End Function

    Public Function NewLot(location As Guid, product As Guid, store As Guid, arNumber As String, quantity As Decimal, Optional rate As Decimal = 2D) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO ProductAr (ProductArID, LocationID, ProductID, StoreID, ArNumber, ArDate, ApprovedQty, LandedRate, BalanceQty, AllocatedQty, Status, BatchNo) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, '2024-01-02', @p5, @p6, @p5, 0, 'Approved', 'B1')", id, location, product, store, arNumber, quantity, rate)
        Return id
    End Function

    Public Function DocumentRow(data As DataSet, company As Guid, location As Guid, type As String) As DataRow
        Return Into(data, Table("Document", "CompanyID", "LocationID", "LOBID", "YearID", "DocumentType", "CurrencyID", "DocumentDate", "ExchangeRate", "Remarks")) _
            .Rows.Add(company.ToString(), location.ToString(), NewId().ToString(), NewId().ToString(), type, NewId().ToString(), #1/15/2024#, "1", "test")
    End Function

    ''' <summary>A location with an AR number prefix and its financial year 2023-24.</summary>
    Public Function NewLocation(ByRef year As Guid) As Guid
        Dim id = NewId()
        year = NewId()
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName, ARNoPrefix) VALUES (@p0, 'Plant', 'L')", id)
        Db.Execute("INSERT INTO comYearMstr (YearPK, FinYear, LocationID) VALUES (@p0, '2023-2024', @p1)", year, id)
        Return id
    End Function

    Public Function NewPlant(location As Guid) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO Plant (PlantID, Code, Name, LocationID) VALUES (@p0, @p1, @p1, @p2)", id, "P" & Tag(), location)
        Return id
    End Function

    ''' <summary>An approved BOM of the product at the plant, with one stage (returned in stage).</summary>
    Public Function NewBom(plant As Guid, product As Guid, ByRef stage As Guid) As Guid
        Dim id = NewId()
        stage = NewId()
        Db.Execute("INSERT INTO BOM (BomID, ProductID, PlantID, Code, Name, Version, Status, IsVariant) VALUES (@p0, @p1, @p2, @p3, @p3, 1, 'Approve', 0)", id, product, plant, "BOM" & Tag())
        Db.Execute("INSERT INTO BOMStage (BOMStageID, BomID, StageID, StageOrder, StageYeild) VALUES (@p0, @p1, @p2, 1, 100)", stage, id, NewCode("Mixing", New Guid("1F30245F-37C3-11D6-B3A7-0050BA899FDD")))
        Db.Execute("INSERT INTO ProductPlant (PlantProductID, PlantID, SemiProductID, BatchSize) VALUES (NEWID(), @p0, @p1, 100)", plant, product)
        Return id
    End Function

    ''' <summary>A production order (document of the given type, company and location) of product at plant.</summary>
    Public Function NewOrder(company As Guid, location As Guid, plant As Guid, product As Guid, bom As Guid, type As String, Optional status As String = "New", Optional quantity As Decimal = 100D) As Guid
        Dim id = NewId(), document = NewId()
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, YearID, CurrencyID, ExchangeRate, DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber, PreparedBy) " &
                   "VALUES (@p0, @p1, @p2, NEWID(), NEWID(), 1, @p3, '2024-01-10', 7, '7', 'tester')", document, company, location, type)
        Db.Execute("INSERT INTO ProductionOrder (ProductionOrderID, DocumentID, PlantID, SemiProductID, BomID, BatchNo, BatchQty, CapicityRate, StatusIssue, StatusProduction) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 1, @p7, @p7)", id, document, plant, product, bom, "B" & Tag(), quantity, status)
        Return id
    End Function

    Public Const PlantStore As String = "67FF5D1A-3035-4C31-B8D3-3406E9EAC2B5"

    ''' <summary>Adds an input item to a BOM stage: quantity per batch.</summary>
    Public Function AddInput(stage As Guid, item As Guid, quantity As Decimal, Optional order As Integer = 1) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity, ExplosionOrder, IsMain, IsReqQCCal, isbufferCalc, AdjustedFrom, IngredientState) " &
                   "VALUES (@p0, @p1, @p2, 'Input', @p3, @p4, 0, 0, 0, '0', 'Solid')", id, stage, item, quantity, order)
        Return id
    End Function

    Public Function Table(name As String, ParamArray columns() As String) As DataTable
        Dim t As New DataTable(name)
        For Each c In columns
            t.Columns.Add(c)
        Next
        Return t
    End Function

    Public Function Into(data As DataSet, t As DataTable) As DataTable
        data.Tables.Add(t)
        Return t
    End Function

    Public Function Count(sql As String, ParamArray values() As Object) As Integer
        Return CInt(Db.Query(sql, values).Rows(0)(0))
    End Function

    ''' <summary>
    ''' dsBPRApprove is an ASP.NET page: the first one made under Mono swaps the process's
    ''' configuration for the web one, which has no appSettings. Make one here, put the test
    ''' assembly's configuration back, and hand the page out (late bound: the tests need no
    ''' reference to System.Web).
    ''' </summary>
    Public Function BprApprove() As Object
        Dim field = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim saved = field.GetValue(Nothing)
        Dim made = Activator.CreateInstance(GetType(dsBMRApprove).Assembly.GetType("garsaLor.dsBPRApprove"))
        field.SetValue(Nothing, saved)
        Return made
    End Function
End Module

<Collection("Database")>
Public Class ProductionRollTests
    <Fact>
    Public Sub SavesFindsAndReweighsRoll()
        Dim roll As New dsRoll, no = Tag()
        Dim data As New DataSet
        Into(data, Table("Roll", "ROLL_ID", "ROLL_NO", "WEIGHT")).Rows.Add(Nothing, no, "12.5")
        Assert.Equal("Roll No. : " & no & " Inserted Successfully", roll.InsertData(data))
        Dim found = roll.OpenRollDetails(no).Tables("RollMstr").Rows.Cast(Of DataRow).Single()
        Assert.Equal(12.5D, CDec(found("WEIGHT")))
        data.Tables(0).Rows(0)("ROLL_ID") = found("ROLL_ID").ToString()
        data.Tables(0).Rows(0)("WEIGHT") = "20"
        roll.UpdateData(data)
        Assert.Equal(20D, CDec(roll.OpenRollDetails(no).Tables(0).Rows(0)("WEIGHT")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionFormulaMasterTests
    Private ReadOnly formulas As New dsFormulamstr

    <Fact>
    Public Sub SavesFormulaWithItsInputs()
        Dim test = NewId(), code = Tag()
        Db.Execute("INSERT INTO QCTestMstr (TestID, Code, Name) VALUES (@p0, @p1, @p1)", test, code)
        Assert.Single(formulas.Listinputs().Tables("Inputs").Select("InputID = '" & test.ToString() & "'"))
        Dim data As New DataSet
        Into(data, Table("FormulaMstr", "Code", "Name", "Formula")).Rows.Add(code, "Assay", "A*2")
        Into(data, Table("Inputs", "InputID")).Rows.Add(test.ToString())
        formulas.CmdSave_Click(data, "Add")
        Dim saved = formulas.cmdFind_Click("Code = '" & code & "'").Tables("Formula").Rows.Cast(Of DataRow).Single()
        Assert.Equal("A*2", saved("Formula"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM QCFormuladtls WHERE FormulaID = @p0 AND InputID = @p1", saved("FormulaID"), test))
    End Sub

    <Fact>
    Public Sub OpensFormulaInputsByCode()
        Dim formula = NewId(), input = NewCode("Weight " & Tag())
        Db.Execute("INSERT INTO QcFormulamstr (FormulaID, Code, Name, Formula) VALUES (@p0, 'F', 'F', 'W')", formula)
        Db.Execute("INSERT INTO QCFormuladtls (QCFormulaDtlsID, FormulaID, InputID) VALUES (NEWID(), @p0, @p1)", formula, input)
        Assert.Equal(input.ToString(), formulas.dgrdFind_Cellclick(formula.ToString()).Tables("Formuladtls").Rows(0)("InputID").ToString(), True)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBomCopyTests
    Private ReadOnly copier As New dsBOMCopy

    <Fact>
    Public Sub FindsTakenCodesAndNamesIgnoringCase()
        Dim code = Tag()
        Db.Execute("INSERT INTO BOM (BomID, Code, Name, Version) VALUES (@p0, @p1, @p2, 1)", NewId(), code.ToUpper(), "Bom " & code.ToUpper())
        Assert.True(copier.IsCodeUnique(code.ToLower()))
        Assert.True(copier.IsNameUnique("bom " & code.ToLower()))
        Assert.False(copier.IsCodeUnique(Tag()))
    End Sub

    <Fact>
    Public Sub CopiesBomWithStagesAndProducts()
        Dim bom = NewId(), stage = NewId(), item = NewProduct("Item " & Tag()), code = Tag()
        Db.Execute("INSERT INTO BOM (BomID, Code, Name, Version, IsVariant, StartDate, Status) VALUES (@p0, 'OLD', 'Old', 3, 0, '2024-01-01', 'Active')", bom)
        Db.Execute("INSERT INTO BOMStage (BOMStageID, BomID, StageID, StageOrder, StageYeild, CycleTime) VALUES (@p0, @p1, @p2, 1, 100, '1')", stage, bom, NewCode("Mixing"))
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity, ExplosionOrder, IsMain, IsReqQCCal, isbufferCalc, AdjustedFrom) VALUES (NEWID(), @p0, @p1, 'I', 5, 1, 1, 0, 0, '0')", stage, item)
        Dim data As New DataSet
        Into(data, Table("Hdr", "BOMID", "ProductID", "BomTypeID", "PlantID", "BomCode", "BomName", "StandardYeild", "RnDNumber", "RndDate", "Remarks")) _
            .Rows.Add(bom.ToString(), "", "", "", code, "Copy " & code, "98", "R1", DBNull.Value, "copy")
        copier.InsertData(data)
        Dim copy = Db.Query("SELECT BomID, Version, Status FROM BOM WHERE Code = @p0", code).Rows.Cast(Of DataRow).Single()
        Assert.Equal(3, CInt(copy("Version")))
        Assert.Equal(5D, CDec(Db.Query("SELECT p.Quantity FROM BOMStage s JOIN BOMStageProduct p ON p.BOMStageID = s.BOMStageID WHERE s.BomID = @p0", copy("BomID")).Rows(0)(0)))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBomStageTests
    <Fact>
    Public Sub ListsActiveInputsAndOutputsByProductType()
        Dim pm = NewProduct("Pack " & Tag(), "PM"), rm = NewProduct("Raw " & Tag(), "RM")
        Dim combos = New dsBOMStages().FillCombo("50CCFEEB-EDBE-11D7-8C65-0008A141D63A")
        Dim inputs = combos.Tables("IPProduct").AsEnumerable().Select(Function(r) r("ProductID").ToString().ToLower()).ToList()
        Assert.Contains(pm.ToString(), inputs)
        Assert.DoesNotContain(rm.ToString(), inputs)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionOarTests
    Private ReadOnly oar As New dsOAR

    <Fact>
    Public Sub ListsStoresLotsAndReasons()
        Dim location = NewId(), item = NewProduct("Item " & Tag())
        Dim usual = NewStore(location), reject = NewStore(location, RejectType)
        Dim lot = NewLot(location, item, usual, "AR" & Tag(), 10D)
        Dim stores = oar.FillStore(location.ToString())
        Assert.Equal(usual.ToString(), stores.Tables("FromStore").Rows.Cast(Of DataRow).Single()("StoreID").ToString(), True)
        Assert.Equal(reject.ToString(), stores.Tables("ToStore").Rows.Cast(Of DataRow).Single()("StoreID").ToString(), True)
        Dim lots = oar.FillProductNAR(location.ToString(), usual.ToString())
        Assert.Equal(item.ToString(), lots.Tables("Product").Rows.Cast(Of DataRow).Single()("ProductID").ToString(), True)
        Assert.Equal(lot.ToString(), lots.Tables("AR").Rows.Cast(Of DataRow).Single()("ProductArID").ToString(), True)
        Dim reason = NewCode("Broken", New Guid("C013FA3B-3FA9-11D6-B3AE-0050BA899FDD"))
        Assert.Single(oar.FillReason().Tables("Reason").Select("ReasonID = '" & reason.ToString() & "'"))
    End Sub

    <Fact>
    Public Sub MovesLotToRejectStore()
        Dim company = NewId(), location = NewId(), item = NewProduct("Item " & Tag()), ar = "AR" & Tag()
        Dim usual = NewStore(location), reject = NewStore(location, RejectType)
        Dim lot = NewLot(location, item, usual, ar, 10D, 3D)
        Dim reason = NewCode("Broken")
        Dim data As New DataSet
        DocumentRow(data, company, location, "OAR")
        Into(data, Table("Product", "FromStoreID", "ToStoreID", "ProductID", "ArNo", "ArID", "StandardID", "ReasonID", "Quantity", "LandedRate")) _
            .Rows.Add(usual.ToString(), reject.ToString(), item.ToString(), ar, lot.ToString(), DBNull.Value, reason.ToString(), "4", "3")
        Assert.Equal("Document No.  1 Inserted Successfully", oar.InsertData(data))
        Dim moved = Db.Query("SELECT s.InQuantity, s.Cost, a.ArNumber FROM Stock s JOIN ProductAr a ON a.ProductArID = s.ProductArID WHERE s.StoreID = @p0", reject).Rows.Cast(Of DataRow).Single()
        Assert.Equal(4D, CDec(moved("InQuantity")))
        Assert.Equal(12D, CDec(moved("Cost")))
        Assert.Equal(ar, moved("ArNumber"))
        Dim listed = oar.OpenData("Document.LocationID = '" & location.ToString() & "'").Tables("Document").Rows.Cast(Of DataRow).Single()
        Assert.Equal(4D, CDec(listed("OutQuantity")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionOrrTests
    Private ReadOnly orr As New dsORR

    <Fact>
    Public Sub NumbersNewLotsByLocationYearAndType()
        Dim year As Guid, location = NewLocation(year), item = NewProduct("Item " & Tag())
        Db.Execute("UPDATE ProductType SET Prefix = 'R' WHERE ProductTypeID = (SELECT ProductTypeID FROM Product WHERE ProductID = @p0)", item)
        Dim company = NewId().ToString()
        Assert.Equal("L23R0001", orr.AssignNewARNo(item.ToString(), location.ToString(), #1/15/2024#, company, year.ToString()))
        Assert.Equal("L23R0002", orr.AssignNewARNo(item.ToString(), location.ToString(), #1/16/2024#, company, year.ToString()))
        Assert.False(orr.Exists_ArNo(location.ToString(), "L23R0002"))
    End Sub

    <Fact(Skip:="stand-in: [LandedRate ] (/tmp/standin_issues/Production.md 1)")>
    Public Sub ReturnsRejectedLotUnderNewArNumber()
        Dim year As Guid, location = NewLocation(year), item = NewProduct("Item " & Tag()), oldAr = "AR" & Tag()
        Dim usual = NewStore(location), reject = NewStore(location, RejectType)
        Dim lot = NewLot(location, item, reject, oldAr, 10D, 3D)
        Dim data As New DataSet
        Dim document = DocumentRow(data, NewId(), location, "ORR")
        data.Tables("Document").Columns.Add("LoginDate")
        document("YearID") = year.ToString()
        document("LoginDate") = #1/15/2024#
        Into(data, Table("Product", "FromStoreID", "ToStoreID", "ProductID", "OldArNo", "ProductArID", "StandardID", "ReasonID", "Quantity", "LandedRate", "NewArDate")) _
            .Rows.Add(reject.ToString(), usual.ToString(), item.ToString(), oldAr, lot.ToString(), "", NewCode("Fixed").ToString(), 4D, 3D, #1/15/2024#)
        Assert.Equal("Document No.  1 Inserted Successfully", orr.InsertData(data))
        Dim returned = Db.Query("SELECT a.ArNumber, a.OldArNumber, s.InQuantity FROM Stock s JOIN ProductAr a ON a.ProductArID = s.ProductArID WHERE s.StoreID = @p0", usual).Rows.Cast(Of DataRow).Single()
        Assert.Equal(oldAr, returned("OldArNumber"))
        Assert.True(orr.Exists_ArNo(location.ToString(), returned("ArNumber").ToString()))
        Assert.Equal(4D, CDec(returned("InQuantity")))
        Assert.Single(orr.OpenData("Document.LocationID = '" & location.ToString() & "'").Tables("Document").Rows)
    End Sub

    <Fact>
    Public Sub ListsLotsOfTheRejectStore()
        Dim location = NewId(), item = NewProduct("Item " & Tag())
        Dim usual = NewStore(location), reject = NewStore(location, RejectType)
        NewLot(location, item, reject, "AR" & Tag(), 5D)
        Assert.Equal(reject.ToString(), orr.FillStore(location.ToString()).Tables("FromStore").Rows.Cast(Of DataRow).Single()("StoreID").ToString(), True)
        Assert.Single(orr.FillProductNAR(location.ToString(), reject.ToString()).Tables("AR").Rows)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBmrProposeTests
    Private ReadOnly propose As New dsBMRPropose

    <Fact>
    Public Sub ProposesBmrWithItsStagesAndListsIt()
        Dim company = NewId(), location = NewId(), plant = NewPlant(location), product = NewProduct("Semi " & Tag(), "SP"), stage As Guid
        Dim bom = NewBom(plant, product, stage), batch = "B" & Tag()
        Assert.Single(propose.FillCombo(location.ToString()).Tables("Plant").Rows)
        Assert.Single(propose.FillBomNPack(product.ToString(), plant.ToString()).Tables("BOMProd").Rows)
        Dim data As New DataSet
        Dim document = DocumentRow(data, company, location, "BMR")
        data.Tables("Document").Columns.Add("UserID")
        data.Tables("Document").Columns.Add("Tag")
        document("UserID") = "tester"
        Into(data, Table("Product", "PlantID", "ProductID", "BOMID", "ContractorBatchNo", "NoOfBatches", "ShelfLifeInMonths", "RefNo", "RefDate", "TotalQty", "IsContractorBatchNo", "ProductDeffType")) _
            .Rows.Add(plant.ToString(), product.ToString(), bom.ToString(), batch, "1", "24", "R1", #1/15/2024#, "100", "0", "SP")
        Into(data, Table("Pack", "PackID", "BomID", "NoOfPacks"))
        Dim errors As String = ""
        Assert.Equal("Document No.  1 Inserted Successfully", propose.InsertData(data, "", errors))
        Dim order = propose.OpenData(company.ToString(), location.ToString(), "", "").Tables("Document").Rows.Cast(Of DataRow).Single()
        Assert.Equal(batch, order("BatchNo"))
        Assert.Equal("New", order("StatusProduction"))
        Assert.Equal(100D, CDec(Db.Query("SELECT ProductonQuantity FROM ProductionOrderStage WHERE ProductionOrderID = @p0 AND BOMStageID = @p1", order("ProductionOrderID"), stage).Rows(0)(0)))
        Assert.True(propose.isBatchExisting(batch))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBmrChangeTests
    Private ReadOnly propose As New dsBMRPropose
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    <Fact>
    Public Sub ResizesBmrAndItsStages()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        Dim data As New DataSet
        Into(data, Table("Document", "Tag", "DocumentNumber", "UserID")).Rows.Add(DBNull.Value, "7", "tester")
        Into(data, Table("Product", "ProductionOrderID", "Status", "PlantID", "ProductID", "BOMID", "NoOfBatches", "TotalQty", "ShelfLifeInMonths", "RefNo", "RefDate", "StatusProd", "ContractorBatchNo", "IsContractorBatchNo")) _
            .Rows.Add(order.ToString(), "New", plant.ToString(), product.ToString(), bom.ToString(), "2", "250", "24", "R2", "2024-01-15", "New", "B2" & Tag(), "0")
        Into(data, Table("Pack", "Status", "PackID", "BOMID", "NoOfPacks"))
        Dim errors As String = ""
        Assert.Equal("Document No.  7 Updated Successfully", propose.UpdateData(data, "", "", errors))
        Assert.Equal(250D, CDec(Db.Query("SELECT BatchQty FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0)))
        Assert.Equal(250D, CDec(Db.Query("SELECT ProductonQuantity FROM ProductionOrderStage WHERE ProductionOrderID = @p0 AND BOMStageID = @p1", order, stage).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RecallsNewBmrOnceAndFreesItsAllocation()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        Dim lot = NewLot(location, NewProduct("Raw " & Tag()), NewStore(location), "AR" & Tag(), 50D)
        Db.Execute("UPDATE ProductAr SET AllocatedQty = 30 WHERE ProductArID = @p0", lot)
        Db.Execute("INSERT INTO ProductionOrderAllocation (ProductionOrderAllocationID, ProductionOrderID, ProductArID, AllocatedQuantity, IssuedQty, Status) VALUES (NEWID(), @p0, @p1, 30, 0, 'Approved')", order, lot)
        Assert.Equal(order.ToString(), propose.GetNewBMRs(location.ToString()), True)
        Assert.Equal("BMR has been recalled sucessfully Successfully", propose.RecallBmr(order.ToString(), "New", #1/20/2024#))
        Assert.Equal(0D, CDec(Db.Query("SELECT AllocatedQty FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
        Assert.Equal("Cannot Recall as the BMR is already Issued or Recalled", propose.RecallBmr(order.ToString(), "New", #1/20/2024#))
    End Sub

    <Fact>
    Public Sub TellsPackLineStatus()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), pack = NewProduct("Pack " & Tag(), "FG")
        Db.Execute("INSERT INTO ProductionOrderProduct (ProductionOrderProductID, ProductionOrderID, ProductID, BomId, PlanQuantity, Status) VALUES (NEWID(), @p0, @p1, @p2, 10, 'Approved')", order, pack, bom)
        Assert.Equal("Approved", propose.Status(pack.ToString(), bom.ToString(), order.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBmrApproveTests
    Private ReadOnly approve As New dsBMRApprove
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    Private Function Approval(order As Guid, batch As String) As DataSet
        Dim data As New DataSet
        Into(data, Table("Doc", "LoginDate", "UserName")).Rows.Add(#1/20/2024#, "boss")
        Into(data, Table("BMR", "ProductionOrderID", "BatchNo", "ContBatchNo")).Rows.Add(order.ToString(), batch, batch)
        Into(data, Table("Shortage", "Shortage", "PlantID"))
        Into(data, Table("BMRAllocation", "ProductionOrderID", "BomStageID", "itemID", "StandardID", "ProductArID", "StoreID", "AllocatedQty"))
        Return data
    End Function

    <Fact>
    Public Sub ListsNewBmrsUpToTheLoginDate()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        Dim listed = approve.GetData("", company.ToString(), location.ToString(), #1/20/2024#).Tables("Production")
        Assert.Equal(order.ToString(), listed.Rows.Cast(Of DataRow).Single()("ProductionOrderID").ToString(), True)
        Assert.Empty(approve.GetData("", company.ToString(), location.ToString(), #1/5/2024#).Tables("Production").Rows)
    End Sub

    <Fact>
    Public Sub ApprovesBmrAllocatingItsLots()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag()), store = NewStore(location)
        Db.Execute("UPDATE ProductionOrder SET ShelfLifeInMonths = 24 WHERE ProductionOrderID = @p0", order)
        Dim lot = NewLot(location, item, store, "AR" & Tag(), 50D)
        Dim data = Approval(order, "BN" & Tag())
        data.Tables("BMRAllocation").Rows.Add(order.ToString(), stage.ToString(), item.ToString(), DBNull.Value, lot.ToString(), store.ToString(), "30")
        data.Tables("Shortage").Rows.Add("0", plant.ToString())
        Dim errors As String = ""
        Assert.Equal("BMR Approve Sucessfully", approve.BMRAllocation(data, "", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'", "", errors))
        Assert.Equal("Approved", Db.Query("SELECT StatusIssue FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
        Assert.Equal(30D, CDec(Db.Query("SELECT AllocatedQty FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
        Assert.Equal(30D, CDec(Db.Query("SELECT AllocatedQuantity FROM ProductionOrderAllocation WHERE ProductionOrderID = @p0", order).Rows(0)(0)))
        Assert.True(approve.Exists_BatchNo(plant.ToString(), data.Tables("BMR").Rows(0)("BatchNo").ToString()))
    End Sub

    <Fact>
    Public Sub RefusesBmrShortOfStock()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        Dim data = Approval(order, "BN" & Tag())
        data.Tables("Shortage").Rows.Add("5", plant.ToString())
        Dim errors As String = ""
        Assert.Equal("Stock Not Available, BMR Cannot Be Approved...", approve.BMRAllocation(data, "", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'", "", errors))
        Assert.Equal("New", Db.Query("SELECT StatusIssue FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NumbersBatchesByPlantPrefixAndAsksForMissingPrefixes()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        Assert.Equal("Please Check Batch Code in Product Master", approve.Validate("'" & order.ToString() & "'"))
        Db.Execute("UPDATE Plant SET PlantCodePrefix = 'K', SerialNumber = 41 WHERE PlantID = @p0", plant)
        Db.Execute("UPDATE Product SET BatchPrefix = 'X' WHERE ProductID = @p0", product)
        Assert.Equal("", approve.Validate("'" & order.ToString() & "'"))
        Using connection = New DataBaseAccessSystem().dbConnection()
            Dim transaction = connection.BeginTransaction()
            Assert.Equal("K0000042", approve.AssignBatchNo(connection, transaction, order.ToString(), location.ToString()))
            transaction.Commit()
        End Using
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBmrReviewTests
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    Public Sub New()
        BprApprove()
    End Sub

    <Fact>
    Public Sub ExplodesBomAndAllocatesOldestLotsFirst()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag()), store = NewStore(location, PlantStore)
        Db.Execute("UPDATE ProductionOrder SET CapicityRate = 2 WHERE ProductionOrderID = @p0", order)
        AddInput(stage, item, 5D)
        Dim older = NewLot(location, item, store, "AR1" & Tag(), 4D), newer = NewLot(location, item, store, "AR2" & Tag(), 50D)
        Db.Execute("UPDATE ProductAr SET ArDate = '2024-01-05' WHERE ProductArID = @p0", newer)
        Dim result = New dsBMRReview().ExplodeBom("", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'")
        Dim allocated = result.Tables("BMRAllocation").AsEnumerable().Select(Function(r) r("ProductArID").ToString().ToLower() & "=" & CDec(r("AllocatedQty")).ToString("0")).ToArray()
        Assert.Equal({older.ToString() & "=4", newer.ToString() & "=6"}, allocated)
        Assert.Equal(0D, CDec(result.Tables("Shortage").Rows.Cast(Of DataRow).Single()("Shortage")))
        Dim user = Tag()
        Assert.Equal("rptmnufAllocation", New dsBMRReview().cmdExport(result, "", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'", user))
        Assert.Equal(2, Count("SELECT COUNT(*) FROM rptmnufAllocation WHERE UserName = @p0", user))
        result.Tables("BMRAllocation").Columns.Add("UserName")
        For Each row As DataRow In result.Tables("BMRAllocation").Rows
            row("UserName") = user
        Next
        Assert.Equal("rptmnufAllocation", New dsBMRReview().cmdExport_click(result, user))
        Assert.Equal(2, Count("SELECT COUNT(*) FROM rptmnufAllocation WHERE UserName = @p0", user))
        Assert.Equal(2, New dsBMRReview().GetBMRAlloc(result).Tables("BMRAlloc").Rows.Count)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBomTests
    Private ReadOnly boms As New dsBOM
    Private ReadOnly location As Guid = NewId(), plant As Guid = NewPlant(location)
    Private ReadOnly product As Guid = NewProduct("Semi " & Tag(), "SP"), item As Guid = NewProduct("Raw " & Tag())
    Private ReadOnly bomType As Guid = NewCode("Main", New Guid("9D5FF1C5-2F27-11D6-B39C-0050BA899FDD"))
    Private ReadOnly stage As Guid = NewCode("Mixing", New Guid("1F30245F-37C3-11D6-B3A7-0050BA899FDD"))

    Private Function Entry(code As String) As DataSet
        Dim data As New DataSet
        Into(data, Table("Hdr", "BomCode", "BOMName", "ProductID", "BomTypeID", "PlantID", "LoginDate", "StandardYeild", "RnDNumber", "Remarks", "Status", "ControlNo", "RecordNo", "RecordDate", "SuperRecordNo", "IsVariant")) _
            .Rows.Add(code, "Bom " & code, product.ToString(), bomType.ToString(), plant.ToString(), #1/15/2024#, "98", "RD1", "first", "Open", "C1", "R1", #1/15/2024#, "S1", "False")
        Into(data, Table("Details", "StageID", "StageCode", "StageName", "IsDetails")).Rows.Add(stage.ToString(), "MIX", "Mixing", "Y")
        Return data
    End Function

    Private Function Stages(quantity As String) As DataSet
        Dim data As New DataSet
        Into(data, Table("Stages", "DetailStageID", "DetailStageOrder", "InQty", "OutQty", "Yeild", "CycleTime", "Remarks", "StandardPotency", "FillVolume")) _
            .Rows.Add(stage.ToString(), "1", "10", "9", "90", "2", "", "", "")
        Into(data, Table("StagesProd", "StageID", "MovementType", "ProductID", "PharmaGroupID", "ExplosionOrder", "Quantity", "FormulaID", "IsMain", "IngredientState", "IsReqQCCal", "AdjustedFrom", "Stages", "isbufferCalc", "LabelClaim", "Overages")) _
            .Rows.Add(stage.ToString(), "Input", item.ToString(), "", "1", quantity, "", "True", "Solid", "False", "False", "", "False", "", "")
        Into(data, Table("Altproduct", "BOMStageProductID", "ProductID", "StandardID", "Quantity", "Priority"))
        Return data
    End Function

    <Fact>
    Public Sub SavesBomWithStagesAndRefusesItsCodeTwice()
        Dim code = Tag()
        Assert.Single(boms.FillCombo(location.ToString(), "L1").Tables("Plant").Rows)
        Assert.Equal("BOM: Bom " & code & " Inserted Successfully", boms.InsertData(Entry(code), Stages("5")))
        Assert.Equal(code, boms.InsertData(Entry(code), Stages("5")))
        Dim bom = boms.OpenBOMFind("BOM.Code = '" & code & "'").Tables("Hdr").Rows.Cast(Of DataRow).Single()("BomID").ToString()
        Dim saved = boms.OpenBOM("BomID = '" & bom & "'")
        Assert.Equal("Open", saved.Tables("Hdr").Rows(0)("Status"))
        Assert.Equal(5D, CDec(saved.Tables("StageProduct").Rows.Cast(Of DataRow).Single()("Quantity")))
    End Sub

    <Fact>
    Public Sub EditsBomReplacingItsStages()
        Dim code = Tag()
        boms.InsertData(Entry(code), Stages("5"))
        Dim bom = Db.Query("SELECT BomID FROM BOM WHERE Code = @p0", code).Rows(0)(0).ToString()
        Dim edit = Entry(code)
        edit.Tables("Hdr").Columns.Add("BomID")
        edit.Tables("Hdr").Rows(0)("BomID") = bom
        edit.Tables("Details").Columns.Add("BomStageID")
        Dim lines = Stages("7")
        lines.Tables("Stages").Columns.Add("DetailBOMID")
        lines.Tables("Stages").Rows(0)("DetailBOMID") = bom
        lines.Tables("StagesProd").Columns.Add("BOMID")
        lines.Tables("StagesProd").Rows(0)("BOMID") = bom
        lines.Tables("Altproduct").Columns.Add("BOMStageID")
        Assert.Equal("BOM Code: " & code & " Updated Successfully", boms.UpdateData(edit, lines))
        Assert.Equal(7D, CDec(boms.OpenBOM("BomID = '" & bom & "'").Tables("StageProduct").Rows.Cast(Of DataRow).Single()("Quantity")))
    End Sub

    <Fact>
    Public Sub ApprovesBomThenCancelsIt()
        Dim code = Tag()
        boms.InsertData(Entry(code), Stages("5"))
        Dim bom = Db.Query("SELECT BomID FROM BOM WHERE Code = @p0", code).Rows(0)(0).ToString()
        Assert.False(boms.AllowEdit(bom))
        Assert.Equal("BOM Code: " & code & " Approved Successfully", boms.ApproveData(bom, code))
        Assert.True(boms.AllowEdit(bom))
        boms.CmdDelete_Click(bom)
        Assert.Equal("Cancel", Db.Query("SELECT Status FROM BOM WHERE BomID = @p0", bom).Rows(0)(0))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionFormulationTests
    Private ReadOnly formulations As New dsFormulation
    Private ReadOnly location As Guid = NewId(), plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private ReadOnly type As Guid = NewCode("Main", New Guid("9D5FF1C5-2F27-11D6-B39C-0050BA899FDD"))

    Private Function Entry(name As String, ParamArray lines() As Object) As DataSet
        Dim data As New DataSet
        Dim header = Into(data, Table("Hdr", "FormulationID", "Code", "TypeID", "PlantID", "ProductID", "Name", "RefNumber", "RefDate", "Remarks", "Status", "RMProductId", "Qty"))
        For i = 0 To lines.Length - 1 Step 2
            header.Rows.Add("", "", type.ToString(), plant.ToString(), product.ToString(), name, "RF1", #1/15/2024#, "", "Open", lines(i).ToString(), lines(i + 1))
        Next
        Return data
    End Function

    <Fact>
    Public Sub SavesEditsAndApprovesFormulation()
        Dim name = "F " & Tag(), first = NewProduct("Raw " & Tag()), second = NewProduct("Raw " & Tag())
        Assert.Single(formulations.FillCombo(location.ToString(), "L1").Tables("Plant").Rows)
        Assert.Equal("Formulation: " & name & " Inserted Successfully", formulations.InsertData(Entry(name, first, "2", second, "3")))
        Assert.Equal("Formulation with Name : " & name & " Already Exists", formulations.InsertData(Entry(name, first, "2")))
        Dim saved = formulations.OpenFormulation("Formulation.Name = '" & name & "'")
        Assert.Equal(2, saved.Tables("Details").Rows.Count)
        Dim id = saved.Tables("Header").Rows.Cast(Of DataRow).Single()("FormulationID").ToString()
        Dim edit = Entry(name, second, "4")
        edit.Tables("Hdr").Rows(0)("FormulationID") = id
        edit.Tables("Hdr").Rows(0)("Code") = saved.Tables("Header").Rows(0)("Code")
        Assert.Equal("Formulation: " & name & " Updated Successfully", formulations.UpdateData(edit))
        Assert.Equal(4D, CDec(formulations.OpenFormulation("Formulation.Name = '" & name & "'").Tables("Details").Rows.Cast(Of DataRow).Single()("Qty")))
        Assert.Equal("Formulation Approved Successfully", formulations.ApproveFormulation(id))
        Assert.Equal("Approve", Db.Query("SELECT Status FROM Formulation WHERE FormulationID = @p0", id).Rows(0)(0))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionPlanningDrpTests
    Private ReadOnly drp As New dsPlanningDRP

    <Fact>
    Public Sub PlansDistributionFindsAndReopensIt()
        Dim company = NewId(), year As Guid, location = NewLocation(year), lob = NewId(), month = NewId(), user = Tag(), parameter = New Random().Next(100000, 999999)
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBNAME, CompanyID) VALUES (@p0, 'Pharma', @p1)", lob, company)
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, Name, LocationID) VALUES (@p0, @p1, 1, 'April', @p2)", month, year, location)
        Db.Execute("INSERT INTO snopParameters (ParaID, parameter) VALUES (@p0, 'Sales')", parameter)
        Dim product = NewProduct("Pack " & Tag(), "FG")
        Db.Execute("UPDATE Product SET LOBID = @p0 WHERE ProductID = @p1", lob, product)
        Assert.Single(drp.frmPlanningDRP_Load(company.ToString(), year.ToString()).Tables("Division").Rows)
        Dim grid = drp.gridLoad(lob.ToString(), month.ToString(), year.ToString(), company.ToString(), user).Tables("DRP")
        For Each other In grid.Select("DetailsID <> " & parameter)
            other.Delete()
        Next
        grid.AcceptChanges()
        grid.Rows.Cast(Of DataRow).Single()("L1") = 40
        Dim data As New DataSet
        data.Tables.Add(grid.Copy())
        Dim document = DocumentRow(data, company, location, "DRP")
        data.Tables("Document").Columns.AddRange({New DataColumn("DocumentID"), New DataColumn("Status")})
        document("DocumentID") = ""
        document("YearID") = year.ToString()
        document("LOBID") = lob.ToString()
        Into(data, Table("snopVersion", "SnopVerID", "DocumentID", "Version", "YearPeriodID")).Rows.Add("", "", 0, month.ToString())
        Into(data, Table("SnopDPRIDST", "ProductID", "Type", "MonthID", "OutLocationID", "InLocationID", "Qty"))
        Assert.Equal("Data saved successfully", drp.CmdSave_Click(data))
        Assert.Equal(1, drp.ValiDate(location.ToString(), month.ToString(), lob.ToString()))
        Dim found = drp.cmdFind_Click("", month.ToString(), lob.ToString(), "", company.ToString()).Tables("List").Rows.Cast(Of DataRow).Single()
        Dim opened = drp.dgList_CellDoubleClick(found("DocumentID").ToString()).Tables("DRP").Rows.Cast(Of DataRow).Single()
        Assert.Equal(40D, CDec(opened("L1")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionSnopBulkPlanTests
    Private ReadOnly bulk As New dsSnopBulkPlan

    <Fact>
    Public Sub PlansBulkFromDistributionPlanAndStock()
        Dim company = NewId(), year As Guid, location = NewLocation(year), month = NewId(), version = NewId(), document = NewId()
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, YearID, PeriodID, Name, FromDate, LocationID) VALUES (@p0, @p1, 2023, 1, 'April', '2023-04-01', @p2)", month, year, location)
        Dim product = NewProduct("Bulk " & Tag(), "SP"), pack = NewProduct("Pack " & Tag(), "FG")
        Db.Execute("INSERT INTO ProductPack (ProductPackID, SemiProductID, ProductID, PackSize) VALUES (NEWID(), @p0, @p1, 2)", product, pack)
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentNumber) VALUES (@p0, @p1, @p2, 'DRP', @p3)", document, company, location, New Random().Next(100000, 999999))
        Db.Execute("INSERT INTO SnopVersion (SnopVerID, DocumentID, Version, YearPeriodID) VALUES (@p0, @p1, 0, @p2)", version, document, month)
        Db.Execute("INSERT INTO SnopDPRProduct (SnopDPRProductID, SnopVerID, ProductID, MonthID, Type, L1) VALUES (NEWID(), @p0, @p1, @p2, 1, 10)", version, pack, month)
        NewLot(location, product, NewStore(location), "AR" & Tag(), 5D)
        Dim grid = bulk.gridLoad(location.ToString(), month.ToString(), company.ToString()).Tables("BulkPlan")
        Dim line = grid.Rows.Cast(Of DataRow).Single()
        Assert.Equal(20D, CDec(line("Reqt")))
        Assert.Equal(15D, CDec(line("ToBeProduced")))
        Dim data As New DataSet
        data.Tables.Add(grid.Copy())
        Dim header = DocumentRow(data, company, location, "BULK")
        data.Tables("Document").Columns.AddRange({New DataColumn("DocumentID"), New DataColumn("Status")})
        header("DocumentID") = ""
        header("YearID") = year.ToString()
        Into(data, Table("snopVersion", "SnopVerID", "Version", "YearPeriodID")).Rows.Add("", 0, month.ToString())
        Assert.Equal("Document Number 1 Saved successfully", bulk.CmdSave_Click(data, ""))
        Assert.Equal(1, bulk.isBulkPlanExist(location.ToString(), month.ToString()))
        Dim found = bulk.cmdFind_Click("", month.ToString(), "", location.ToString(), company.ToString()).Tables("List").Rows.Cast(Of DataRow).Single()
        Assert.Equal(15D, CDec(bulk.dgList_CellDoubleClick(found("DocumentID").ToString()).Tables("BulkPlan_New").Rows.Cast(Of DataRow).Single()("ToBeProduced")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionSnopPackPlanTests
    Private ReadOnly packs As New dsSnopPackPlan

    <Fact>
    Public Sub PlansPacksFromDistributionPlanAndStock()
        Dim company = NewId(), year As Guid, location = NewLocation(year), month = NewId(), version = NewId(), document = NewId()
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, YearID, PeriodID, Name, FromDate, LocationID) VALUES (@p0, @p1, 2023, 1, 'April', '2023-04-01', @p2)", month, year, location)
        Dim pack = NewProduct("Pack " & Tag(), "FG")
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentNumber) VALUES (@p0, @p1, @p2, 'DRP', @p3)", document, company, location, New Random().Next(100000, 999999))
        Db.Execute("INSERT INTO SnopVersion (SnopVerID, DocumentID, Version, YearPeriodID) VALUES (@p0, @p1, 0, @p2)", version, document, month)
        Db.Execute("INSERT INTO SnopDPRProduct (SnopDPRProductID, SnopVerID, ProductID, MonthID, Type, L1, L2) VALUES (NEWID(), @p0, @p1, @p2, 1, 10, 5)", version, pack, month)
        NewLot(location, pack, NewStore(location), "AR" & Tag(), 4D)
        Dim grid = packs.gridLoad(location.ToString(), month.ToString(), company.ToString()).Tables("PackPlan")
        Assert.Equal(11D, CDec(grid.Rows.Cast(Of DataRow).Single()("ToBeProduced")))
        Dim data As New DataSet
        data.Tables.Add(grid.Copy())
        Dim header = DocumentRow(data, company, location, "PACK")
        data.Tables("Document").Columns.AddRange({New DataColumn("DocumentID"), New DataColumn("Status")})
        header("DocumentID") = ""
        header("YearID") = year.ToString()
        Into(data, Table("snopVersion", "SnopVerID", "Version", "YearPeriodID")).Rows.Add("", 0, month.ToString())
        Assert.Equal("Document Number 1 Saved successfully", packs.CmdSave_Click(data, ""))
        Assert.Equal(1, packs.IsPackPlanExist(location.ToString(), month.ToString()))
        Dim found = packs.cmdFind_Click("", month.ToString(), "", location.ToString(), company.ToString()).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(11D, CDec(packs.dgList_CellDoubleClick(found("DocumentID").ToString()).Tables("PackPlan").Rows.Cast(Of DataRow).Single()("ToBeProduced")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionEmrmTests
    Private ReadOnly emrm As New dsEMRM
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    <Fact>
    Public Sub ListsStoresPlantsAndBatchesInProduction()
        Dim store = NewStore(location), order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn")
        Dim lists = emrm.FillStoNPltnRea(location.ToString())
        Assert.Single(lists.Tables("Store").Rows)
        Assert.Single(lists.Tables("Plant").Rows)
        Dim batches = emrm.FillPronBatch(plant.ToString(), "BMR").Tables("Batch")
        Assert.Equal(order.ToString(), batches.Rows.Cast(Of DataRow).Single()("ProductionOrderID").ToString(), True)
    End Sub

    <Fact>
    Public Sub ReturnsExtraMaterialToItsLot()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn"), store = NewStore(location), item = NewProduct("Raw " & Tag()), ar = "AR" & Tag()
        Dim lot = NewLot(location, item, store, ar, 10D)
        Dim data As New DataSet
        Dim document = DocumentRow(data, company, location, "EMR")
        data.Tables("Document").Columns.Add("UserName")
        document("UserName") = "tester"
        Into(data, Table("Production", "StoreID", "PlantID", "ProductID", "ProductionOrderID", "RefDocID", "BatchNo")) _
            .Rows.Add(store.ToString(), plant.ToString(), product.ToString(), order.ToString(), NewId().ToString(), "B1")
        Into(data, Table("Product", "ItemID", "ArNo", "ProductArID", "PharmaID", "Quantity", "LandedRate", "ReasonID")) _
            .Rows.Add("'" & item.ToString() & "'", "'" & ar & "'", "'" & lot.ToString() & "'", "NULL", "3", "2", "")
        Dim errors As String = ""
        Assert.Equal("Data Of Document Number  1 is Successfully Saved. ", emrm.InsertData(data, "", errors))
        Dim returned = Db.Query("SELECT InQuantity, Source FROM Stock WHERE ProductArID = @p0", lot).Rows.Cast(Of DataRow).Single()
        Assert.Equal(3D, CDec(returned("InQuantity")))
        Assert.Single(emrm.OpenData(location.ToString(), "").Tables("Document").Rows)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionEmrmApproveTests
    Private ReadOnly approve As New dsEMRMApprove

    <Fact>
    Public Sub ApprovesThenPostsExtraMaterialReturn()
        Dim company = NewId(), location = NewId(), plant = NewPlant(location), product = NewProduct("Semi " & Tag(), "SP"), stage As Guid
        Dim bom = NewBom(plant, product, stage), item = NewProduct("Raw " & Tag()), store = NewStore(location), document = NewId()
        AddInput(stage, item, 5D)
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn")
        Dim lot = NewLot(location, item, store, "AR" & Tag(), 10D)
        Dim orderDocument = Db.Query("SELECT DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0)
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate, DocumentNumber) VALUES (@p0, @p1, @p2, 'EMR', '2024-01-12', 3)", document, company, location)
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, ToStoreID, PlantID, ProductID, ProductionOrderID, Status, RefID) VALUES (NEWID(), @p0, @p1, @p2, @p3, @p4, 'NEW', @p5)",
                   document, store, plant, product, order, orderDocument)
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, StoreID, InQuantity, OutQuantity, Source, Status, IsPosted) VALUES (NEWID(), @p0, @p1, @p2, @p3, 3, 0, 'R', 'NEW', 0)", document, item, lot, store)
        Dim listed = approve.OpenData(company.ToString(), location.ToString(), "EMR", "NEW", "&Approve", #1/20/2024#, "BMR")
        Assert.Equal(document.ToString(), listed.Tables("Production").Rows.Cast(Of DataRow).Single()("DocumentID").ToString(), True)
        Assert.Single(listed.Tables("Stock").Rows)
        Dim data As New DataSet
        Dim header = Into(data, Table("Document", "DocStatus", "DocumentID", "LoginDate", "UserName", "DocumentType", "PlantID", "ProductionOrderID", "BomStageID", "RefDocID")) _
            .Rows.Add("New", document.ToString(), #1/20/2024#, "boss", "EMR", plant.ToString(), order.ToString(), stage.ToString(), orderDocument.ToString())
        Assert.Equal("Data Is Approve Successfully..", approve.UpdateData(data, "Approve"))
        Assert.Equal("APPROVED", Db.Query("SELECT Status FROM ProductionDocument WHERE DocumentID = @p0", document).Rows(0)(0))
        header("DocStatus") = "Approved"
        Into(data, Table("Product", "ItemID", "ARID", "Qty")).Rows.Add(item.ToString(), lot.ToString(), "3")
        Assert.Equal("Data Is Updated Successfully..", approve.UpdateData(data, "Update"))
        Assert.Equal(3D, CDec(Db.Query("SELECT OutQuantity FROM StockWip WHERE DocumentID = @p0 AND ProductArID = @p1", document, lot).Rows(0)(0)))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Stock WHERE DocumentID = @p0 AND IsPosted = 1", document))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionDeclarationTests
    Private ReadOnly declaration As New dsProductionDeclaration
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)
    Private ReadOnly item As Guid = NewProduct("Raw " & Tag()), lot As Guid = NewLot(location, item, NewStore(location), "AR" & Tag(), 50D, 2D)

    ''' <summary>An order in issue with its one stage, 10 of the lot issued into it (document PIS).</summary>
    Private Function IssuedOrder() As Guid
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        Db.Execute("UPDATE ProductionOrder SET StatusIssue = 'Issue' WHERE ProductionOrderID = @p0", order)
        Dim orderDocument = Db.Query("SELECT DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0), issue = NewId()
        Db.Execute("INSERT INTO ProductionOrderStage (ProductionOrderStageID, ProductionOrderID, BOMStageID, ProductonQuantity, EquivalentQuantity, Status) VALUES (NEWID(), @p0, @p1, 100, 0, 'New')", order, stage)
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate) VALUES (@p0, @p1, @p2, 'PIS', '2024-01-12')", issue, company, location)
        Db.Execute("INSERT INTO StockWip (StockWipID, DocumentID, PlantID, ProductionOrderID, BomStageID, ProductID, ProductArID, Source, InQuantity, OutQuantity, Status, RefDocID) " &
                   "VALUES (NEWID(), @p0, @p1, @p2, @p3, @p4, @p5, 'I', 10, 0, 'Updated', @p6)", issue, plant, order, stage, item, lot, orderDocument)
        Return order
    End Function

    <Fact>
    Public Sub ListsOrdersWithStagesAndCostsTheirIssues()
        Dim order = IssuedOrder()
        Db.Execute("INSERT INTO ProductionOrderAllocation (ProductionOrderAllocationID, ProductionOrderID, BomStageID, ProductID, ProductArID, AllocatedQuantity, IssuedQty, Status) VALUES (NEWID(), @p0, @p1, @p2, @p3, 12, 10, 'Issue')", order, stage, item, lot)
        Dim opened = declaration.OpenBMR(company.ToString(), "BMR", "ProductionOrder.ProductionOrderID = '" & order.ToString() & "'")
        Assert.Single(opened.Tables("Hdr").Rows)
        Assert.Single(opened.Tables("Stages").Select("ProductionOrderID = '" & order.ToString().ToUpper() & "'"))
        Assert.Equal(20.0, declaration.GetBatchCost(order.ToString()))
        Assert.Equal(20.0, declaration.GetWipCost(order.ToString()))
        Assert.False(declaration.ValidateBomstage(order.ToString(), stage.ToString()))
        Assert.Equal("Issue", declaration.GetProductionOrderStatus(order.ToString()).Tables("temp").Rows(0)("StatusIssue"))
    End Sub

    <Fact>
    Public Sub DeclaresStageConsumingItsIssuesThenEndsProduction()
        Dim order = IssuedOrder(), batch = Db.Query("SELECT BatchNo FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString()
        Dim orderDocument = Db.Query("SELECT DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString(), transfer = NewId()
        Dim data As New DataSet
        Into(data, Table("Save", "Flag", "dtdate", "actyeild", "stgid", "FormTag", "StrEmailID")).Rows.Add(False, #1/15/2024#, "95", stage.ToString(), "BMR", "")
        Into(data, Table("Hdr", "Remarks", "BatchID", "IssueStatus", "ProductionOrderID", "BatchNo", "WrkOrdNo", "PlantID", "NoOfBatches")) _
            .Rows.Add("declared", orderDocument, "Issue", order.ToString(), batch, "7", plant.ToString(), "1")
        Into(data, Table("Details", "StartDate", "ReasonID", "EquivQty", "EndDate", "BomStageID", "StageOrder", "ActYeild", "ProductID")) _
            .Rows.Add(#1/15/2024#, "", "95", #1/16/2024#, stage.ToString(), 1, "100", product.ToString())
        Dim errors As String = ""
        Assert.Equal("Work Order No: 7 Updated Successfully", declaration.DataUpdation(data, errors))
        Assert.Equal("Prdn", Db.Query("SELECT StatusProduction FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
        Dim declared = Db.Query("SELECT Status, EquivalentQuantity FROM ProductionOrderStage WHERE ProductionOrderID = @p0", order).Rows(0)
        Assert.Equal("Declared", declared("Status"))
        Assert.Equal(95D, CDec(declared("EquivalentQuantity")))
        Assert.Equal(0.0, declaration.GetWipCost(order.ToString()))
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate) VALUES (@p0, @p1, @p2, 'PTN', '2024-01-18')", transfer, company, location)
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, ProductionOrderID, ProductID, Status) VALUES (NEWID(), @p0, @p1, @p2, 'NEW')", transfer, order, product)
        Assert.Equal("Successfull", declaration.FinalDeclaration(#1/20/2024#, product.ToString(), batch, order.ToString(), "100", errors, ""))
        Assert.Equal("PrdnEnd", Db.Query("SELECT StatusProduction FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
    End Sub
End Class
