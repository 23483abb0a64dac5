Imports System.Configuration
Imports System.Reflection
Imports garsaLor

''' <summary>Rows the production tests share.</summary>
Friend Module ProductionRows
    ''' <summary>
    ''' Each row the tests create gets a new GUID key, so rows made by different tests, and by
    ''' different runs against the same database, never share a key.
    ''' </summary>
    Public Function NewId() As Guid
        Return Guid.NewGuid()
    End Function

    ''' <summary>
    ''' Format "N" writes the GUID as 32 hex digits with no hyphens, and only the first 10 are kept.
    ''' This gives short codes, names, AR and batch numbers that are very unlikely to repeat between
    ''' tests or runs.
    ''' </summary>
    Public Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>
    ''' Code, Name and ProductTypeDefination all get the same text. Each call adds a new ProductType
    ''' row, even for a code used before, so two products made with "RM" end up with two separate
    ''' type rows. This is why tests that set ProductType.Prefix change only their own product's
    ''' type.
    ''' </summary>
    Public Function NewType(code As String) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name, ProductTypeDefination) VALUES (@p0, @p1, @p1, @p1)", id, code)
        Return id
    End Function

    ''' <summary>
    ''' The name fills both Code and Name. If(codeType, DBNull.Value) turns the Nothing default into
    ''' a database NULL type. Tests pass a fixed type only where a list or lookup under test has to
    ''' find the code, for example reasons, stages, BOM types and pharma groups.
    ''' </summary>
    Public Function NewCode(name As String, Optional codeType As Object = Nothing) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) VALUES (@p0, @p1, @p1, @p2)", id, name, If(codeType, DBNull.Value))
        Return id
    End Function

    ''' <summary>
    ''' Code, OldCode and Name all get the name, and the product is active. Each product gets its
    ''' own type row with the given code ("RM" unless stated) and a new "KG" code, used as both
    ''' UnitID and StoreUOM. Tests choose "PM", "SP", "FG", "SF" or "ML" because the lists and
    ''' explosions they check depend on the type code.
    ''' </summary>
    Public Function NewProduct(name As String, Optional typeCode As String = "RM") As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO Product (ProductID, Code, OldCode, Name, ProductTypeID, UnitID, StoreUOM, IsActive) VALUES (@p0, @p1, @p1, @p1, @p2, @p3, @p3, 1)",
                   id, name, NewType(typeCode), NewCode("KG"))
        Return id
    End Function

    ''' <summary>
    ''' Store.Type value that the tests use for reject stores. OAR lists a store of this type as its
    ''' only ToStore, ORR lists it as its only FromStore, and OLRM's FillCombo returns it, while a
    ''' store made without a type appears on the OAR FromStore side.
    ''' </summary>
    Public Const RejectType As String = "C013FA8D-3FA9-11D6-B3AE-0050BA899FDD"

    ''' <summary>
    ''' Code and Name are "S" plus a tag. With no type given, Type gets a new random GUID string, so
    ''' the store matches none of the fixed types (RejectType, PlantStore, or the one the release
    ''' tests pass) and stays an ordinary store.
    ''' </summary>
    Public Function NewStore(location As Guid, Optional type As String = Nothing) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO Store (StoreID, Code, Name, Type, LocationID) VALUES (@p0, @p1, @p1, @p2, @p3)", id, "S" & Tag(), If(type, NewId().ToString()), location)
        Return id
    End Function

    ''' <summary>
    ''' Writes one approved lot: ApprovedQty is the quantity, LandedRate is the rate (2 unless
    ''' given), AllocatedQty is 0, BatchNo is 'B1' and ArDate is fixed at 2024-01-02. Tests depend
    ''' on these values. Issuing 10 at rate 2 is expected to cost 20, SND rate rows for 'B1' match
    ''' this BatchNo, and ExplodesBomAndAllocatesOldestLotsFirst moves one lot's ArDate later to put
    ''' two lots in order. No Stock row is written here.
    ''' </summary>
    Public Function NewLot(location As Guid, product As Guid, store As Guid, arNumber As String, quantity As Decimal, Optional rate As Decimal = 2D) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO ProductAr (ProductArID, LocationID, ProductID, StoreID, ArNumber, ArDate, ApprovedQty, LandedRate, AllocatedQty, Status, BatchNo) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, '2024-01-02', @p5, @p6, 0, 'Approved', 'B1')", id, location, product, store, arNumber, quantity, rate)
        Return id
    End Function

    ''' <summary>
    ''' Adds a "Document" table to the DataSet and returns its one row, shaped like the header a
    ''' screen passes to InsertData. It has new LOB, year and currency ids, the date 15 Jan 2024 and
    ''' exchange rate "1", all as text. Callers then add columns such as UserName, LoginDate or
    ''' DocumentID, and overwrite YearID or LOBID when the code under test needs real rows. The
    ''' returned row's Table gives access to the table itself.
    ''' </summary>
    Public Function DocumentRow(data As DataSet, company As Guid, location As Guid, type As String) As DataRow
        Return Into(data, Table("Document", "CompanyID", "LocationID", "LOBID", "YearID", "DocumentType", "CurrencyID", "DocumentDate", "ExchangeRate", "Remarks")) _
            .Rows.Add(company.ToString(), location.ToString(), NewId().ToString(), NewId().ToString(), type, NewId().ToString(), #1/15/2024#, "1", "test")
    End Function

    ''' <summary>A location with an AR number prefix and its financial year 2023-24.</summary>
    Public Function NewLocation(ByRef year As Guid) As Guid
        Dim id = NewId()
        ' The year key goes back through ByRef because the ORR numbering, the release form and the
        ' planning screens all take the year id together with the location.
        year = NewId()
        ' ARNoPrefix 'L' matches the 'L' that starts the expected AR numbers "L23R0001" and
        ' "L2024-SF-0001" in the tests further down.
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName, ARNoPrefix) VALUES (@p0, 'Plant', 'L')", id)
        ' FinYear '2023-2024' covers the January 2024 dates the tests use. YearID stays unset
        ' here, and ManufacturingLocation sets it to 2023 for the planning tests.
        Db.Execute("INSERT INTO comYearMstr (YearPK, FinYear, LocationID) VALUES (@p0, '2023-2024', @p1)", year, id)
        Return id
    End Function

    ''' <summary>
    ''' The code "P" plus a tag is unique, and the plant belongs to the location. Because each test
    ''' makes its own location, plant lists filtered by location (FillCombo in the BMR, BOM and
    ''' formulation tests) return exactly this plant.
    ''' </summary>
    Public Function NewPlant(location As Guid) As Guid
        Dim id = NewId()
        Db.Execute("INSERT INTO Plant (PlantID, Code, Name, LocationID) VALUES (@p0, @p1, @p1, @p2)", id, "P" & Tag(), location)
        Return id
    End Function

    ''' <summary>An approved BOM of the product at the plant, with one stage (returned in stage).</summary>
    Public Function NewBom(plant As Guid, product As Guid, ByRef stage As Guid) As Guid
        Dim id = NewId()
        ' stage receives the new BOMStage key, not the stage code. Tests add inputs to it with
        ' AddInput and match ProductionOrderStage and StockWip rows against it.
        stage = NewId()
        ' The BOM has Status 'Approve', version 1 and is not a variant. Its code and name share
        ' "BOM" plus a tag, so each call's code is unique.
        Db.Execute("INSERT INTO BOM (BomID, ProductID, PlantID, Code, Name, Version, Status, IsVariant) VALUES (@p0, @p1, @p2, @p3, @p3, 1, 'Approve', 0)", id, product, plant, "BOM" & Tag())
        ' The single stage has order 1 and yield 100, and uses a new stage code under a fixed code
        ' type (the same type ProductionBomTests gives its stage code). Because the yield is 100,
        ' a batch of 100 is expected to give a stage quantity of 100 in
        ' ProposesBmrWithItsStagesAndListsIt.
        Db.Execute("INSERT INTO BOMStage (BOMStageID, BomID, StageID, StageOrder, StageYeild) VALUES (@p0, @p1, @p2, 1, 100)", stage, id, NewCode("Mixing", New Guid("1F30245F-37C3-11D6-B3A7-0050BA899FDD")))
        ' Links the product to the plant with BatchSize 100. NEWID() lets the server create this
        ' key because no test reads it back.
        Db.Execute("INSERT INTO ProductPlant (PlantProductID, PlantID, SemiProductID, BatchSize) VALUES (NEWID(), @p0, @p1, 100)", plant, product)
        Return id
    End Function

    ''' <summary>A production order (document of the given type, company and location) of product at plant.</summary>
    Public Function NewOrder(company As Guid, location As Guid, plant As Guid, product As Guid, bom As Guid, type As String, Optional status As String = "New", Optional quantity As Decimal = 100D) As Guid
        Dim id = NewId(), document = NewId()
        ' Each order gets its own Document row with number 7 and user number '7', dated 10 Jan
        ' 2024 and prepared by 'tester'. This is why tests expect "Document No.  7" and "Work
        ' Order No: 7" messages, and docdate 10 Jan 2024 in rptmnufAllocation.
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, YearID, CurrencyID, ExchangeRate, DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber, PreparedBy) " &
                   "VALUES (@p0, @p1, @p2, NEWID(), NEWID(), 1, @p3, '2024-01-10', 7, '7', 'tester')", document, company, location, type)
        ' The one status argument goes to both StatusIssue and StatusProduction, so an order made
        ' with "Prdn", "PrdnEnd" or "Approved" starts with the same value in both. Tests that need
        ' the two to differ update StatusIssue afterwards. CapicityRate starts at 1, BatchQty is
        ' the quantity (100 unless given), and BatchNo is "B" plus a tag.
        Db.Execute("INSERT INTO ProductionOrder (ProductionOrderID, DocumentID, PlantID, SemiProductID, BomID, BatchNo, BatchQty, CapicityRate, StatusIssue, StatusProduction) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 1, @p7, @p7)", id, document, plant, product, bom, "B" & Tag(), quantity, status)
        Return id
    End Function

    Public Const PlantStore As String = "67FF5D1A-3035-4C31-B8D3-3406E9EAC2B5"

    ''' <summary>Adds an input item to a BOM stage: quantity per batch.</summary>
    Public Function AddInput(stage As Guid, item As Guid, quantity As Decimal, Optional order As Integer = 1) As Guid
        Dim id = NewId()
        ' The line is an 'Input' that is not main, has no QC calculation or buffer, and is in
        ' 'Solid' state. ExplosionOrder sets the line's order. SumsWhatTwoLinesOfOneItemStillNeed
        ' gives two lines of the same item orders 1 and 2 and expects them to merge into one need.
        ' The returned BOMStageProduct key is what alternates attach to.
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity, ExplosionOrder, IsMain, IsReqQCCal, isbufferCalc, AdjustedFrom, IngredientState) " &
                   "VALUES (@p0, @p1, @p2, 'Input', @p3, @p4, 0, 0, 0, '0', 'Solid')", id, stage, item, quantity, order)
        Return id
    End Function

    ''' <summary>Reserves a quantity of a lot for a product; no screen of the project writes reservations.</summary>
    Public Sub Reserve(lot As Guid, forProduct As Guid, quantity As Decimal)
        Dim id = NewId()
        ' A reservation is two rows that share one key: ProductArReserve holds the lot and
        ' quantity, and ProductArReserveDetails names the product the quantity is held for. That
        ' is why the key is made once and used in both inserts.
        Db.Execute("INSERT INTO ProductArReserve (ProductArReserveID, ProductArID, ReservQty) VALUES (@p0, @p1, @p2)", id, lot, quantity)
        Db.Execute("INSERT INTO ProductArReserveDetails (ProductArReserveID, ProductID) VALUES (@p0, @p1)", id, forProduct)
    End Sub

    ''' <summary>The issue screen's lines as its material ticket and pick list print them (user in table Document).</summary>
    Public Function TicketLines(user As String) As DataSet
        Dim data As New DataSet
        Dim columns = {"ProductionOrderID", "DocumentID", "ProductID", "ProductCode", "ProductName", "StageName", "ItemID", "ItemCode", "ItemName", "ItemOldCode", "ArNo",
                       "PharmaGrpNo", "PharmaGrp", "UOM", "Qty", "IsType", "ProductarID", "StoreID", "StoreName", "LandedRate", "PlantID", "ProductPackID", "StageID",
                       "WorkOrderNo", "BatchNo", "BatchQty", "BalQty", "ProductNo", "Stage", "PharmaGroup", "Store", "ItemNo", "IssueQty", "UserName"}
        ' Every column of the line is first set to "x", so no cell is DBNull when the print code
        ' reads it.
        Dim line = Into(data, Table("Product", columns)).NewRow()
        For Each column In columns
            line(column) = "x"
        Next
        ' The five numeric columns get "3", and the print tests read Qty and IssueQty back from
        ' the report tables expecting 3.
        For Each number In {"Qty", "LandedRate", "BatchQty", "BalQty", "IssueQty"}
            line(number) = "3"
        Next
        line("PharmaGrp") = ""
        line("ProductPackID") = ""
        ' UserName tags the rows each print writes. This lets two users' prints be told apart in
        ' rptMunfMatTicket and rptMunfPickList, and lets the tests check that one user's print
        ' leaves the other user's rows alone.
        line("UserName") = user
        data.Tables("Product").Rows.Add(line)
        ' A separate "Document" table carries the same user name next to the "Product" lines.
        Into(data, Table("Document", "UserName")).Rows.Add(user)
        Return data
    End Function

    ''' <summary>Makes the location a manufacturing one of the company, its year 2023 the planning year.</summary>
    Public Sub ManufacturingLocation(location As Guid, company As Guid, year As Guid)
        Dim type = NewId()
        ' Each call adds a new LocationType named 'Manufacturing', code 'M'.
        Db.Execute("INSERT INTO LocationType (LocationTypeID, Name, Code) VALUES (@p0, 'Manufacturing', 'M')", type)
        ' The planning screens list the location for the company only after this update. The bulk
        ' and pack plan tests call this after writing their other rows and then expect
        ' frmSnopBulkPlan_Load and frmSnopPackPlan_Load to return the location.
        Db.Execute("UPDATE comLocMstr SET CompanyID = @p1, LocType = @p2, Name = 'Plant' WHERE LocationID = @p0", location, company, type)
        ' YearID 2023 matches the YearID the planning tests write on their comMonthMstr rows.
        Db.Execute("UPDATE comYearMstr SET YearID = 2023 WHERE YearPK = @p0", year)
    End Sub

    Public Function Into(data As DataSet, t As DataTable) As DataTable
        ' Adds the table to the DataSet and returns the same table, so a table can be built, added
        ' and filled with Rows.Add in a single expression.
        data.Tables.Add(t)
        Return t
    End Function

    Public Function Count(sql As String, ParamArray values() As Object) As Integer
        ' CInt converts the first cell of the first row of the result. The query must return at
        ' least one row, which COUNT(*) does; an empty result would fail on Rows(0).
        Return CInt(Db.Query(sql, values).Rows(0)(0))
    End Function

    ''' <summary>
    ''' dsBPRApprove is an ASP.NET page: the first one made under Mono swaps the process's
    ''' configuration for the web one, which has no appSettings. Make one here, put the test
    ''' assembly's configuration back, and hand the page out (late bound: the tests need no
    ''' reference to System.Web).
    ''' </summary>
    Public Function BprApprove() As Object
        ' Reads the private static field configSystem of ConfigurationManager by reflection. This
        ' field holds the configuration the process currently reads settings from.
        Dim field = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic)
        ' Keeps the test assembly's configuration object before the page is created.
        Dim saved = field.GetValue(Nothing)
        ' The page type is found by name in the assembly that holds dsBMRApprove. This lets the
        ' test project compile without a reference to System.Web.
        Dim made = Activator.CreateInstance(GetType(dsBMRApprove).Assembly.GetType("garsaLor.dsBPRApprove"))
        ' Puts the saved configuration back. Without this step, every later read of appSettings in
        ' the test process would go to the web configuration, which has none.
        field.SetValue(Nothing, saved)
        Return made
    End Function
End Module

''' <summary>
''' Every class in this file belongs to the xUnit collection "Database". xUnit runs tests of one
''' collection one after another, not in parallel, so they can share one database.
''' </summary>
<Collection("Database")>
Public Class ProductionRollTests
    <Fact>
    Public Sub SavesFindsAndReweighsRoll()
        ' roll is a new screen object, and no is a tag used as the first roll's number. The second
        ' roll's number is the same tag plus "B".
        Dim roll As New dsRoll, no = Tag()
        Dim data As New DataSet
        ' ROLL_ID is Nothing for new rolls, and weights go in as text: 12.5 for the first roll and
        ' 15 for the second.
        Into(data, Table("Roll", "ROLL_ID", "ROLL_NO", "WEIGHT")).Rows.Add(Nothing, no, "12.5")
        data.Tables(0).Rows.Add(Nothing, no & "B", "15")
        ' The message names only the first roll's number, but both rows are saved, as the lookup
        ' of the "B" roll further down shows.
        Assert.Equal("Roll No. : " & no & " Inserted Successfully", roll.InsertData(data))
        ' OpenRollDetails finds rolls by number. Single() proves that the plain tag matches one
        ' roll, not also the "B" roll that starts with it.
        Dim found = roll.OpenRollDetails(no).Tables("RollMstr").Rows.Cast(Of DataRow).Single()
        Assert.Equal(12.5D, CDec(found("WEIGHT")))
        ' Putting the found ROLL_ID into the first row makes UpdateData change that roll. The
        ' second row still has a null id.
        data.Tables(0).Rows(0)("ROLL_ID") = found("ROLL_ID").ToString()
        data.Tables(0).Rows(0)("WEIGHT") = "20"
        roll.UpdateData(data)
        Assert.Equal(20D, CDec(roll.OpenRollDetails(no).Tables(0).Rows(0)("WEIGHT")))
        ' The second roll still weighs 15, so the update changed only the roll whose id was given.
        Assert.Equal(15D, CDec(roll.OpenRollDetails(no & "B").Tables(0).Rows(0)("WEIGHT")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionFormulaMasterTests
    ''' <summary>
    ''' xUnit creates a new test class instance for each test, so each test gets its own
    ''' dsFormulamstr.
    ''' </summary>
    Private ReadOnly formulas As New dsFormulamstr

    <Fact>
    Public Sub SavesFormulaWithItsInputs()
        Dim test = NewId(), code = Tag()
        ' A QC test inserted straight into QCTestMstr is expected among Listinputs' inputs, with
        ' InputID equal to its TestID.
        Db.Execute("INSERT INTO QCTestMstr (TestID, Code, Name) VALUES (@p0, @p1, @p1)", test, code)
        Assert.Single(formulas.Listinputs().Tables("Inputs").Select("InputID = '" & test.ToString() & "'"))
        Dim data As New DataSet
        ' The formula row holds code, name "Assay" and expression "A*2". The Inputs table names
        ' the QC test as the formula's one input.
        Into(data, Table("FormulaMstr", "Code", "Name", "Formula")).Rows.Add(code, "Assay", "A*2")
        Into(data, Table("Inputs", "InputID")).Rows.Add(test.ToString())
        ' The "Add" mode makes CmdSave_Click insert a new formula.
        formulas.CmdSave_Click(data, "Add")
        Dim saved = formulas.cmdFind_Click("Code = '" & code & "'").Tables("Formula").Rows.Cast(Of DataRow).Single()
        Assert.Equal("A*2", saved("Formula"))
        ' Exactly one QCFormuladtls row links the saved formula to the test.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM QCFormuladtls WHERE FormulaID = @p0 AND InputID = @p1", saved("FormulaID"), test))
    End Sub

    <Fact>
    Public Sub OpensFormulaInputsByCode()
        ' The input here is a Code row, not a QC test, and the formula is written straight to
        ' QcFormulamstr.
        Dim formula = NewId(), input = NewCode("Weight " & Tag())
        Db.Execute("INSERT INTO QcFormulamstr (FormulaID, Code, Name, Formula) VALUES (@p0, 'F', 'F', 'W')", formula)
        Db.Execute("INSERT INTO QCFormuladtls (QCFormulaDtlsID, FormulaID, InputID) VALUES (NEWID(), @p0, @p1)", formula, input)
        ' dgrdFind_Cellclick opens the formula's detail lines by formula id. The comparison
        ' ignores case because the id may come back as text in a different case from
        ' Guid.ToString.
        Assert.Equal(input.ToString(), formulas.dgrdFind_Cellclick(formula.ToString()).Tables("Formuladtls").Rows(0)("InputID").ToString(), True)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBomCopyTests
    ''' <summary>
    ''' Each test gets its own dsBOMCopy, since xUnit creates the class anew for each test.
    ''' </summary>
    Private ReadOnly copier As New dsBOMCopy

    <Fact>
    Public Sub FindsTakenCodesAndNamesIgnoringCase()
        Dim code = Tag()
        ' The BOM is stored with its code and name in upper case, while the checks below pass
        ' lower case.
        Db.Execute("INSERT INTO BOM (BomID, Code, Name, Version) VALUES (@p0, @p1, @p2, 1)", NewId(), code.ToUpper(), "Bom " & code.ToUpper())
        ' IsCodeUnique and IsNameUnique return True for a code or name that is already taken,
        ' whatever its case. A new tag gives False.
        Assert.True(copier.IsCodeUnique(code.ToLower()))
        Assert.True(copier.IsNameUnique("bom " & code.ToLower()))
        Assert.False(copier.IsCodeUnique(Tag()))
    End Sub

    <Fact>
    Public Sub CopiesBomWithStagesAndProducts()
        Dim bom = NewId(), stage = NewId(), item = NewProduct("Item " & Tag()), code = Tag()
        ' The source BOM is version 3, Active and not a variant. It has one stage with one input
        ' line of 5 of the item.
        Db.Execute("INSERT INTO BOM (BomID, Code, Name, Version, IsVariant, StartDate, Status) VALUES (@p0, 'OLD', 'Old', 3, 0, '2024-01-01', 'Active')", bom)
        Db.Execute("INSERT INTO BOMStage (BOMStageID, BomID, StageID, StageOrder, StageYeild, CycleTime) VALUES (@p0, @p1, @p2, 1, 100, '1')", stage, bom, NewCode("Mixing"))
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity, ExplosionOrder, IsMain, IsReqQCCal, isbufferCalc, AdjustedFrom) VALUES (NEWID(), @p0, @p1, 'I', 5, 1, 1, 0, 0, '0')", stage, item)
        Dim data As New DataSet
        ' The header names the source BOMID together with the new code and name. ProductID,
        ' BomTypeID and PlantID are empty and RndDate is DBNull.
        Into(data, Table("Hdr", "BOMID", "ProductID", "BomTypeID", "PlantID", "BomCode", "BomName", "StandardYeild", "RnDNumber", "RndDate", "Remarks")) _
            .Rows.Add(bom.ToString(), "", "", "", code, "Copy " & code, "98", "R1", DBNull.Value, "copy")
        copier.InsertData(data)
        ' Single() proves the copy is the only BOM with the new code.
        Dim copy = Db.Query("SELECT BomID, Version, Status FROM BOM WHERE Code = @p0", code).Rows.Cast(Of DataRow).Single()
        ' The copy keeps the source's version 3 rather than starting again.
        Assert.Equal(3, CInt(copy("Version")))
        ' The copied stage keeps its input line with quantity 5.
        Assert.Equal(5D, CDec(Db.Query("SELECT p.Quantity FROM BOMStage s JOIN BOMStageProduct p ON p.BOMStageID = s.BOMStageID WHERE s.BomID = @p0", copy("BomID")).Rows(0)(0)))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBomStageTests
    <Fact>
    Public Sub ListsActiveInputsAndOutputsByProductType()
        ' One packing product ("PM") and one raw product ("RM"), each with its own type row.
        Dim pm = NewProduct("Pack " & Tag(), "PM"), rm = NewProduct("Raw " & Tag(), "RM")
        ' FillCombo takes a fixed product-type id as text. The inputs it lists are expected to
        ' include the "PM" product and exclude the "RM" one.
        Dim combos = New dsBOMStages().FillCombo("50CCFEEB-EDBE-11D7-8C65-0008A141D63A")
        ' Ids are lowered before being compared with Guid.ToString, which writes lower case.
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
        ' The location is a bare id with no comLocMstr row, which is enough for these lists.
        Dim location = NewId(), item = NewProduct("Item " & Tag())
        ' One ordinary store and one reject store at the location. FromStore is expected to list
        ' only the ordinary store, and ToStore only the reject store.
        Dim usual = NewStore(location), reject = NewStore(location, RejectType)
        Dim lot = NewLot(location, item, usual, "AR" & Tag(), 10D)
        Dim stores = oar.FillStore(location.ToString())
        Assert.Equal(usual.ToString(), stores.Tables("FromStore").Rows.Cast(Of DataRow).Single()("StoreID").ToString(), True)
        Assert.Equal(reject.ToString(), stores.Tables("ToStore").Rows.Cast(Of DataRow).Single()("StoreID").ToString(), True)
        ' FillProductNAR for the ordinary store gives its one product and its one lot of 10.
        Dim lots = oar.FillProductNAR(location.ToString(), usual.ToString())
        Assert.Equal(item.ToString(), lots.Tables("Product").Rows.Cast(Of DataRow).Single()("ProductID").ToString(), True)
        Assert.Equal(lot.ToString(), lots.Tables("AR").Rows.Cast(Of DataRow).Single()("ProductArID").ToString(), True)
        ' A reason code under a fixed code type. FillReason is expected to list it with ReasonID
        ' equal to the CodeID.
        Dim reason = NewCode("Broken", New Guid("C013FA3B-3FA9-11D6-B3AE-0050BA899FDD"))
        Assert.Single(oar.FillReason().Tables("Reason").Select("ReasonID = '" & reason.ToString() & "'"))
    End Sub

    <Fact>
    Public Sub MovesLotToRejectStore()
        Dim company = NewId(), location = NewId(), item = NewProduct("Item " & Tag()), ar = "AR" & Tag()
        Dim usual = NewStore(location), reject = NewStore(location, RejectType)
        ' A lot of 10 at landed rate 3 in the ordinary store.
        Dim lot = NewLot(location, item, usual, ar, 10D, 3D)
        Dim reason = NewCode("Broken")
        Dim data As New DataSet
        DocumentRow(data, company, location, "OAR")
        ' Moves 4 of the lot from the ordinary store to the reject store. ArID names the lot and
        ' the standard is DBNull.
        Into(data, Table("Product", "FromStoreID", "ToStoreID", "ProductID", "ArNo", "ArID", "StandardID", "ReasonID", "Quantity", "LandedRate")) _
            .Rows.Add(usual.ToString(), reject.ToString(), item.ToString(), ar, lot.ToString(), DBNull.Value, reason.ToString(), "4", "3")
        ' The location is new, so this is its first OAR document and gets number 1.
        Assert.Equal("Document No.  1 Inserted Successfully", oar.InsertData(data))
        ' The move writes an In line in the reject store for a lot with the same AR number, and
        ' Single() proves there is only one.
        Dim moved = Db.Query("SELECT s.InQuantity, s.Cost, a.ArNumber FROM Stock s JOIN ProductAr a ON a.ProductArID = s.ProductArID WHERE s.StoreID = @p0", reject).Rows.Cast(Of DataRow).Single()
        Assert.Equal(4D, CDec(moved("InQuantity")))
        ' The cost is quantity times landed rate: 4 × 3 = 12.
        Assert.Equal(12D, CDec(moved("Cost")))
        Assert.Equal(ar, moved("ArNumber"))
        ' OpenData filtered by location lists the document with OutQuantity 4, the amount that
        ' left the ordinary store.
        Dim listed = oar.OpenData("Document.LocationID = '" & location.ToString() & "'").Tables("Document").Rows.Cast(Of DataRow).Single()
        Assert.Equal(4D, CDec(listed("OutQuantity")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionOrrTests
    Private ReadOnly orr As New dsORR

    <Fact>
    Public Sub NumbersNewLotsByLocationYearAndType()
        ' year is declared first so that NewLocation can fill it through ByRef in the same Dim.
        Dim year As Guid, location = NewLocation(year), item = NewProduct("Item " & Tag())
        Db.Execute("UPDATE ProductType SET Prefix = 'R' WHERE ProductTypeID = (SELECT ProductTypeID FROM Product WHERE ProductID = @p0)", item)
        Dim company = NewId().ToString()
        Dim packing = NewProduct("Pack " & Tag(), "PM")
        Db.Execute("UPDATE ProductType SET Prefix = 'P' WHERE ProductTypeID = (SELECT ProductTypeID FROM Product WHERE ProductID = @p0)", packing)
        ' The expected numbers are built from the location's ARNoPrefix 'L', then '23' (matching
        ' the start of FinYear '2023-2024', even though the date is in 2024), then the type
        ' Prefix, then a four-digit serial. The serial counts separately for R and P, so each type
        ' runs 0001, 0002 regardless of the other.
        Assert.Equal("L23R0001", orr.AssignNewARNo(item.ToString(), location.ToString(), #1/15/2024#, company, year.ToString()))
        Assert.Equal("L23P0001", orr.AssignNewARNo(packing.ToString(), location.ToString(), #1/15/2024#, company, year.ToString()))
        Assert.Equal("L23R0002", orr.AssignNewARNo(item.ToString(), location.ToString(), #1/16/2024#, company, year.ToString()))
        Assert.Equal("L23P0002", orr.AssignNewARNo(packing.ToString(), location.ToString(), #1/16/2024#, company, year.ToString()))
        ' Handing out a number creates no lot, so "L23R0002" is not found by Exists_ArNo.
        Assert.False(orr.Exists_ArNo(location.ToString(), "L23R0002"))
    End Sub

    <Fact>
    Public Sub ReturnsRejectedLotUnderNewArNumber()
        Dim year As Guid, location = NewLocation(year), item = NewProduct("Item " & Tag()), oldAr = "AR" & Tag()
        Dim usual = NewStore(location), reject = NewStore(location, RejectType)
        ' The rejected lot of 10 at rate 3 sits in the reject store.
        Dim lot = NewLot(location, item, reject, oldAr, 10D, 3D)
        Dim data As New DataSet
        Dim document = DocumentRow(data, NewId(), location, "ORR")
        ' The ORR header also carries LoginDate and the YearID of NewLocation's year row, which
        ' OAR's header does without.
        data.Tables("Document").Columns.Add("LoginDate")
        document("YearID") = year.ToString()
        document("LoginDate") = #1/15/2024#
        ' The line moves 4 from the reject store back to the ordinary store, with an empty
        ' StandardID text, a "Fixed" reason code and NewArDate 15 Jan 2024. Quantity and rate go
        ' in as decimals, not text.
        Into(data, Table("Product", "FromStoreID", "ToStoreID", "ProductID", "OldArNo", "ProductArID", "StandardID", "ReasonID", "Quantity", "LandedRate", "NewArDate")) _
            .Rows.Add(reject.ToString(), usual.ToString(), item.ToString(), oldAr, lot.ToString(), "", NewCode("Fixed").ToString(), 4D, 3D, #1/15/2024#)
        ' The location is new, so this is its first ORR document and gets number 1.
        Assert.Equal("Document No.  1 Inserted Successfully", orr.InsertData(data))
        ' Single() proves the returned stock is one In line in the ordinary store. Its lot is a
        ' new one: it keeps the old AR number as OldArNumber and has a new ArNumber that
        ' Exists_ArNo now finds.
        Dim returned = Db.Query("SELECT a.ArNumber, a.OldArNumber, s.InQuantity FROM Stock s JOIN ProductAr a ON a.ProductArID = s.ProductArID WHERE s.StoreID = @p0", usual).Rows.Cast(Of DataRow).Single()
        Assert.Equal(oldAr, returned("OldArNumber"))
        Assert.True(orr.Exists_ArNo(location.ToString(), returned("ArNumber").ToString()))
        Assert.Equal(4D, CDec(returned("InQuantity")))
        ' OpenData filtered by location lists this one document.
        Assert.Single(orr.OpenData("Document.LocationID = '" & location.ToString() & "'").Tables("Document").Rows)
    End Sub

    <Fact>
    Public Sub ListsLotsOfTheRejectStore()
        Dim location = NewId(), item = NewProduct("Item " & Tag())
        Dim usual = NewStore(location), reject = NewStore(location, RejectType)
        NewLot(location, item, reject, "AR" & Tag(), 5D)
        ' For ORR the reject store is the source (FromStore), the reverse of OAR.
        Assert.Equal(reject.ToString(), orr.FillStore(location.ToString()).Tables("FromStore").Rows.Cast(Of DataRow).Single()("StoreID").ToString(), True)
        ' FillProductNAR on the reject store lists its one lot of 5.
        Assert.Single(orr.FillProductNAR(location.ToString(), reject.ToString()).Tables("AR").Rows)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBmrProposeTests
    Private ReadOnly propose As New dsBMRPropose

    <Fact>
    Public Sub ProposesBmrWithItsStagesAndListsIt()
        ' stage is filled by NewBom through ByRef. The product has type "SP" and the plant belongs
        ' to the new location.
        Dim company = NewId(), location = NewId(), plant = NewPlant(location), product = NewProduct("Semi " & Tag(), "SP"), stage As Guid
        Dim bom = NewBom(plant, product, stage), batch = "B" & Tag()
        ' FillCombo lists the location's one plant.
        Assert.Single(propose.FillCombo(location.ToString()).Tables("Plant").Rows)
        ' FillBomNPack lists the one BOM of the product at that plant.
        Assert.Single(propose.FillBomNPack(product.ToString(), plant.ToString()).Tables("BOMProd").Rows)
        Dim data As New DataSet
        Dim document = DocumentRow(data, company, location, "BMR")
        ' UserID and Tag are added to the header. Tag stays DBNull.
        data.Tables("Document").Columns.Add("UserID")
        data.Tables("Document").Columns.Add("Tag")
        document("UserID") = "tester"
        ' One batch of 100 of the product under the BOM, with the batch tag as ContractorBatchNo
        ' and IsContractorBatchNo "0". The figures go in as text.
        Into(data, Table("Product", "PlantID", "ProductID", "BOMID", "ContractorBatchNo", "NoOfBatches", "ShelfLifeInMonths", "RefNo", "RefDate", "TotalQty", "IsContractorBatchNo", "ProductDeffType")) _
            .Rows.Add(plant.ToString(), product.ToString(), bom.ToString(), batch, "1", "24", "R1", #1/15/2024#, "100", "0", "SP")
        ' An empty Pack table, so no pack lines are proposed with the batch.
        Into(data, Table("Pack", "PackID", "BomID", "NoOfPacks"))
        Dim errors As String = ""
        ' The location is new, so the proposal gets document number 1. errors is passed by
        ' reference.
        Assert.Equal("Document No.  1 Inserted Successfully", propose.InsertData(data, "", errors))
        ' OpenData with only company and location lists the one order, and its BatchNo is the
        ' ContractorBatchNo given.
        Dim order = propose.OpenData(company.ToString(), location.ToString(), "", "").Tables("Document").Rows.Cast(Of DataRow).Single()
        Assert.Equal(batch, order("BatchNo"))
        Assert.Equal("New", order("StatusProduction"))
        ' The stage row's ProductonQuantity is 100: a TotalQty of 100 through a stage whose yield
        ' is 100.
        Assert.Equal(100D, CDec(Db.Query("SELECT ProductonQuantity FROM ProductionOrderStage WHERE ProductionOrderID = @p0 AND BOMStageID = @p1", order("ProductionOrderID"), stage).Rows(0)(0)))
        ' isBatchExisting now finds the batch number.
        Assert.True(propose.isBatchExisting(batch))
    End Sub

    <Fact>
    Public Sub ReadsProposalSettingsAndMailRecipients()
        ' Each parameter is added only when it is missing, and any stored value is left as it is.
        ' The checks below expect a tolerance of 2.5 and batch entry allowed.
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) SELECT 'BMRTolerance', '2.5' WHERE NOT EXISTS (SELECT 1 FROM comParameter WHERE ParamName = 'BMRTolerance')")
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) SELECT 'AllowBMRBatchEntry', 'Y' WHERE NOT EXISTS (SELECT 1 FROM comParameter WHERE ParamName = 'AllowBMRBatchEntry')")
        Dim user = Tag()
        ' A user with YN 'y' is expected in the email list of both proposal screens.
        Db.Execute("INSERT INTO comUserMstr (UserID, FullName, Email, YN) VALUES (@p0, 'Planner', 'planner@localhost', 'y')", user)
        ' dsBPRPropose is expected to read the same parameters and users as dsBMRPropose.
        Dim bpr As New dsBPRPropose
        Assert.Equal(2.5, propose.GetBMRTolerance())
        Assert.Equal(2.5, bpr.GetBMRTolerance())
        Assert.True(propose.CheckBatchEntry())
        Assert.True(bpr.CheckBatchEntry())
        Assert.Single(propose.FrmEmail_Load().Tables("Email").Select("UserID = '" & user & "'"))
        Assert.Single(bpr.FrmEmail_Load().Tables("Email").Select("UserID = '" & user & "'"))
    End Sub

    <Fact>
    Public Sub GivesNoStatusForAPackNotProposed()
        ' Keys that match nothing give an empty status rather than an error.
        Assert.Equal("", propose.Status(NewId().ToString(), NewId().ToString(), NewId().ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBmrChangeTests
    Private ReadOnly propose As New dsBMRPropose
    ''' <summary>
    ''' xUnit creates the class for each test, so each test gets its own company, location, plant,
    ''' product and BOM.
    ''' </summary>
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    ''' <summary>
    ''' stage must be declared before bom. Field initializers run in declaration order, and bom's
    ''' initializer fills stage through ByRef.
    ''' </summary>
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    <Fact>
    Public Sub ResizesBmrAndItsStages()
        ' A New BMR order of 100 whose Document has number 7.
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        Dim data As New DataSet
        ' The header's DocumentNumber "7" matches the order's document, and the update message
        ' repeats it.
        Into(data, Table("Document", "Tag", "DocumentNumber", "UserID")).Rows.Add(DBNull.Value, "7", "tester")
        ' Two batches with TotalQty 250. The checks below expect BatchQty and the stage quantity
        ' to become 250, not 2 × 250.
        Into(data, Table("Product", "ProductionOrderID", "Status", "PlantID", "ProductID", "BOMID", "NoOfBatches", "TotalQty", "ShelfLifeInMonths", "RefNo", "RefDate", "StatusProd", "ContractorBatchNo", "IsContractorBatchNo")) _
            .Rows.Add(order.ToString(), "New", plant.ToString(), product.ToString(), bom.ToString(), "2", "250", "24", "R2", "2024-01-15", "New", "B2" & Tag(), "0")
        ' An empty Pack table with a Status column, so there are no pack lines to change.
        Into(data, Table("Pack", "Status", "PackID", "BOMID", "NoOfPacks"))
        Dim errors As String = ""
        Assert.Equal("Document No.  7 Updated Successfully", propose.UpdateData(data, "", "", errors))
        Assert.Equal(250D, CDec(Db.Query("SELECT BatchQty FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0)))
        Assert.Equal(250D, CDec(Db.Query("SELECT ProductonQuantity FROM ProductionOrderStage WHERE ProductionOrderID = @p0 AND BOMStageID = @p1", order, stage).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RecallsNewBmrOnceAndFreesItsAllocation()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        ' A lot of 50 of a raw item in an ordinary store.
        Dim lot = NewLot(location, NewProduct("Raw " & Tag()), NewStore(location), "AR" & Tag(), 50D)
        ' 30 of the lot is marked allocated. The next line adds a matching allocation row for the
        ' order.
        Db.Execute("UPDATE ProductAr SET AllocatedQty = 30 WHERE ProductArID = @p0", lot)
        Db.Execute("INSERT INTO ProductionOrderAllocation (ProductionOrderAllocationID, ProductionOrderID, ProductArID, AllocatedQuantity, IssuedQty, Status) VALUES (NEWID(), @p0, @p1, 30, 0, 'Approved')", order, lot)
        ' GetNewBMRs returns the id of the location's only New order as text.
        Assert.Equal(order.ToString(), propose.GetNewBMRs(location.ToString()), True)
        ' Recalling the New order frees its allocation, so the lot's AllocatedQty drops from 30 to
        ' 0.
        Assert.Equal("BMR has been recalled sucessfully Successfully", propose.RecallBmr(order.ToString(), "New", #1/20/2024#))
        Assert.Equal(0D, CDec(Db.Query("SELECT AllocatedQty FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
        ' A second recall of the same order is refused with a message instead of freeing the stock
        ' again.
        Assert.Equal("Cannot Recall as the BMR is already Issued or Recalled", propose.RecallBmr(order.ToString(), "New", #1/20/2024#))
    End Sub

    <Fact>
    Public Sub TellsPackLineStatus()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), pack = NewProduct("Pack " & Tag(), "FG")
        ' A pack line of the order with Status 'Approved'. Status reports it unchanged for the
        ' pack, BOM and order.
        Db.Execute("INSERT INTO ProductionOrderProduct (ProductionOrderProductID, ProductionOrderID, ProductID, BomId, PlanQuantity, Status) VALUES (NEWID(), @p0, @p1, @p2, 10, 'Approved')", order, pack, bom)
        Assert.Equal("Approved", propose.Status(pack.ToString(), bom.ToString(), order.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBmrApproveTests
    ''' <summary>
    ''' Each test gets its own approval screen and its own company, location, plant, product and
    ''' BOM. stage is declared before bom so bom's initializer can fill it.
    ''' </summary>
    Private ReadOnly approve As New dsBMRApprove
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    ''' <summary>
    ''' Builds the tables BMRAllocation expects: a Doc row with the login date 20 Jan 2024 and the
    ''' user, a BMR row whose batch and contractor batch number are the same, and empty Shortage and
    ''' BMRAllocation tables for the tests to fill.
    ''' </summary>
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
        ' The order is dated 10 Jan 2024.
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        ' GetData lists New orders dated up to the login date, so the order appears for 20 Jan but
        ' not for 5 Jan.
        Dim listed = approve.GetData("", company.ToString(), location.ToString(), #1/20/2024#).Tables("Production")
        Assert.Equal(order.ToString(), listed.Rows.Cast(Of DataRow).Single()("ProductionOrderID").ToString(), True)
        Assert.Empty(approve.GetData("", company.ToString(), location.ToString(), #1/5/2024#).Tables("Production").Rows)
        ' With no setting written, GetBatchNoAuto reads False.
        Assert.False(approve.GetBatchNoAuto())
    End Sub

    <Fact>
    Public Sub ApprovesBmrAllocatingItsLots()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag()), store = NewStore(location)
        ' Gives the order a shelf life of 24 months before approval.
        Db.Execute("UPDATE ProductionOrder SET ShelfLifeInMonths = 24 WHERE ProductionOrderID = @p0", order)
        ' A lot of 50 of a raw item in an ordinary store.
        Dim lot = NewLot(location, item, store, "AR" & Tag(), 50D)
        Dim data = Approval(order, "BN" & Tag())
        ' Allocates 30 of the 50 lot to the stage's item, with no standard.
        data.Tables("BMRAllocation").Rows.Add(order.ToString(), stage.ToString(), item.ToString(), DBNull.Value, lot.ToString(), store.ToString(), "30")
        ' A Shortage of "0" lets approval go ahead. RefusesBmrShortOfStock shows that "5" stops
        ' it.
        data.Tables("Shortage").Rows.Add("0", plant.ToString())
        Dim errors As String = ""
        ' The order id goes in wrapped in single quotes, the form the approval's order list takes.
        Assert.Equal("BMR Approve Sucessfully", approve.BMRAllocation(data, "", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'", "", errors))
        ' StatusIssue becomes 'Approved'.
        Assert.Equal("Approved", Db.Query("SELECT StatusIssue FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
        ' The lot and the allocation row both hold the 30.
        Assert.Equal(30D, CDec(Db.Query("SELECT AllocatedQty FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
        Assert.Equal(30D, CDec(Db.Query("SELECT AllocatedQuantity FROM ProductionOrderAllocation WHERE ProductionOrderID = @p0", order).Rows(0)(0)))
        ' The batch number given in the BMR row is now recorded for the plant.
        Assert.True(approve.Exists_BatchNo(plant.ToString(), data.Tables("BMR").Rows(0)("BatchNo").ToString()))
    End Sub

    <Fact>
    Public Sub ApprovesBmrReusingRecoveredMaterial()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag()), store = NewStore(location)
        Dim lot = NewLot(location, item, store, "AR" & Tag(), 50D)
        Dim recovered = NewProduct("Liquor " & Tag()), recovery = NewId()
        ' A 'PRR' document of the order holding 4 of a recovered product for reuse, stored with an
        ' expiry of 30 Jun 2025.
        Db.Execute("INSERT INTO Document (DocumentID, DocumentType, LocationID) VALUES (@p0, 'PRR', @p1)", recovery, location)
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, ProductionOrderID) VALUES (NEWID(), @p0, @p1)", recovery, order)
        Db.Execute("INSERT INTO ProductionRecoveryData (DocumentID, ProductID, ProductionOrderId, ReuseQty, StoreID, ExpiryDate) VALUES (@p0, @p1, @p2, 4, @p3, @p4)", recovery, recovered, order, store, #6/30/2025#)
        Dim data = Approval(order, "BN" & Tag())
        data.Tables("BMRAllocation").Rows.Add(order.ToString(), stage.ToString(), item.ToString(), DBNull.Value, lot.ToString(), store.ToString(), "30")
        data.Tables("Shortage").Rows.Add("0", plant.ToString())
        Dim errors As String = ""
        Assert.Equal("BMR Approve Sucessfully", approve.BMRAllocation(data, "", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'", "", errors))
        ' Approval takes the 4 recovered units out of stock against the recovery document.
        Assert.Equal(4D, CDec(Db.Query("SELECT OutQuantity FROM Stock WHERE DocumentID = @p0 AND ProductID = @p1", recovery, recovered).Rows(0)(0)))
        ' ReuseQty reads 8 afterwards, where it was 4 before.
        Assert.Equal(8D, CDec(Db.Query("SELECT ReuseQty FROM ProductionRecoveryData WHERE DocumentID = @p0", recovery).Rows(0)(0)))
        ' The order takes the recovered material's expiry date.
        Assert.Equal(#6/30/2025#, Db.Query("SELECT ExpiryDate FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub UndoesApprovalWhenALotNoLongerHoldsItsAllocation()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag()), store = NewStore(location)
        ' The lot holds only 20.
        Dim lot = NewLot(location, item, store, "AR" & Tag(), 20D)
        Dim data = Approval(order, "BN" & Tag())
        ' The allocation asks for 30 of the 20.
        data.Tables("BMRAllocation").Rows.Add(order.ToString(), stage.ToString(), item.ToString(), DBNull.Value, lot.ToString(), store.ToString(), "30")
        data.Tables("Shortage").Rows.Add("0", plant.ToString())
        Dim errors As String = ""
        ' BMRAllocation throws ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() approve.BMRAllocation(data, "", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'", "", errors))
        ' Nothing it wrote remains: no allocation rows, and StatusIssue still 'New'. All of its
        ' writes are undone together.
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ProductionOrderAllocation WHERE ProductionOrderID = @p0", order))
        Assert.Equal("New", Db.Query("SELECT StatusIssue FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RefusesBmrShortOfStock()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        Dim data = Approval(order, "BN" & Tag())
        ' A Shortage of 5 at the plant, with no allocation lines.
        data.Tables("Shortage").Rows.Add("5", plant.ToString())
        Dim errors As String = ""
        ' Approval is refused with a message and leaves StatusIssue at 'New'.
        Assert.Equal("Stock Not Available, BMR Cannot Be Approved...", approve.BMRAllocation(data, "", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'", "", errors))
        Assert.Equal("New", Db.Query("SELECT StatusIssue FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NumbersBatchesByPlantPrefixAndAsksForMissingPrefixes()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        ' With neither a plant prefix nor a product batch prefix set, Validate returns a message
        ' asking for the batch code.
        Assert.Equal("Please Check Batch Code in Product Master", approve.Validate("'" & order.ToString() & "'"))
        ' Plant prefix 'K' and serial number 41.
        Db.Execute("UPDATE Plant SET PlantCodePrefix = 'K', SerialNumber = 41 WHERE PlantID = @p0", plant)
        Db.Execute("UPDATE Product SET BatchPrefix = 'X' WHERE ProductID = @p0", product)
        ' Once both prefixes are set, Validate returns an empty string.
        Assert.Equal("", approve.Validate("'" & order.ToString() & "'"))
        ' AssignBatchNo works on the caller's open connection and transaction, so the test opens
        ' both and commits the transaction itself.
        Using connection = New DataBaseAccessSystem().dbConnection()
            Dim transaction = connection.BeginTransaction()
            ' "K0000042" is the plant prefix K followed by 41 + 1 padded to seven digits. The
            ' product's BatchPrefix 'X' does not appear in it.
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

    ''' <summary>
    ''' Makes one dsBPRApprove page before any test runs. The configuration swap of the first page
    ''' then happens inside BprApprove, where it is undone, rather than inside cmdExport.
    ''' </summary>
    Public Sub New()
        ' cmdExport makes a dsBPRApprove page.
        BprApprove()
    End Sub

    <Fact>
    Public Sub ReadsDatesDayFirst()
        ' "31/12/2023" is read day first, as 31 December.
        Assert.Equal(#12/31/2023#, New dsBMRReview().ConvertToDate("31/12/2023"))
    End Sub

    <Fact>
    Public Sub ExplodesBomAndAllocatesOldestLotsFirst()
        ' The store has type PlantStore, and both lots of the item sit in it.
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag()), store = NewStore(location, PlantStore)
        ' CapicityRate 2 doubles the BOM line, so 5 per batch × 2 = 10 is needed.
        Db.Execute("UPDATE ProductionOrder SET CapicityRate = 2 WHERE ProductionOrderID = @p0", order)
        AddInput(stage, item, 5D)
        ' The older lot holds 4 with ArDate 2 Jan 2024. The newer lot holds 50 and its ArDate
        ' moves to 5 Jan on the next line.
        Dim older = NewLot(location, item, store, "AR1" & Tag(), 4D), newer = NewLot(location, item, store, "AR2" & Tag(), 50D)
        Db.Execute("UPDATE ProductAr SET ArDate = '2024-01-05' WHERE ProductArID = @p0", newer)
        ' ExplodeBom takes the location, the login date and the order id wrapped in single quotes.
        Dim result = New dsBMRReview().ExplodeBom("", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'")
        Dim allocated = result.Tables("BMRAllocation").AsEnumerable().Select(Function(r) r("ProductArID").ToString().ToLower() & "=" & CDec(r("AllocatedQty")).ToString("0")).ToArray()
        ' The oldest lot is used first: all 4 of the older lot, then 10 − 4 = 6 from the newer
        ' one.
        Assert.Equal({older.ToString() & "=4", newer.ToString() & "=6"}, allocated)
        ' The one Shortage row shows 0 because the 10 are covered.
        Assert.Equal(0D, CDec(result.Tables("Shortage").Rows.Cast(Of DataRow).Single()("Shortage")))
        Dim user = Tag()
        ' cmdExport writes the two allocation lines to rptmnufAllocation under the given user and
        ' returns the report table name.
        Assert.Equal("rptmnufAllocation", New dsBMRReview().cmdExport(result, "", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'", user))
        Assert.Equal(2, Count("SELECT COUNT(*) FROM rptmnufAllocation WHERE UserName = @p0", user))
        ' cmdExport_click takes the user from each row's UserName, so the column is added and
        ' filled first.
        result.Tables("BMRAllocation").Columns.Add("UserName")
        For Each row As DataRow In result.Tables("BMRAllocation").Rows
            row("UserName") = user
        Next
        Assert.Equal("rptmnufAllocation", New dsBMRReview().cmdExport_click(result, user))
        ' Both rows carry the order's document date, 10 Jan 2024, which NewOrder writes.
        Assert.Equal(2, Count("SELECT COUNT(*) FROM rptmnufAllocation WHERE UserName = @p0 AND docdate = @p1", user, #1/10/2024#))
        ' GetBMRAlloc gives back the same two allocation lines.
        Assert.Equal(2, New dsBMRReview().GetBMRAlloc(result).Tables("BMRAlloc").Rows.Count)
    End Sub

    <Fact>
    Public Sub AllocatesAlternateItemWhenTheMainOneIsOutOfStock()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag()), alternate = NewProduct("Alt " & Tag())
        ' The main item's line needs 5, and the item has no lot at all.
        Dim line = AddInput(stage, item, 5D)
        ' The alternate with priority 1 needs 5 per batch, and the next line gives it a lot of 50
        ' in a plant store.
        Db.Execute("INSERT INTO BOMStageAlternateProduct (BOMStageAlternateProductID, BOMStageProductID, ProductID, Quantity, Priority) VALUES (NEWID(), @p0, @p1, 5, 1)", line, alternate)
        Dim lot = NewLot(location, alternate, NewStore(location, PlantStore), "AR" & Tag(), 50D), second = NewProduct("Alt " & Tag())
        ' A priority 2 alternate that also has a lot of 50.
        Db.Execute("INSERT INTO BOMStageAlternateProduct (BOMStageAlternateProductID, BOMStageProductID, ProductID, Quantity, Priority) VALUES (NEWID(), @p0, @p1, 5, 2)", line, second)
        NewLot(location, second, NewStore(location, PlantStore), "AR" & Tag(), 50D)
        Dim result = New dsBMRReview().ExplodeBom("", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'")
        ' Only one line is allocated: 5 from the priority 1 alternate's lot. The priority 2
        ' alternate is left untouched even though it has stock.
        Dim allocated = result.Tables("BMRAllocation").Rows.Cast(Of DataRow).Single()
        Assert.Equal(lot.ToString(), allocated("ProductArID").ToString(), True)
        Assert.Equal(5D, CDec(allocated("AllocatedQty")))
    End Sub

    <Fact>
    Public Sub AllocatesLotReservedForTheProductFirst()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag())
        AddInput(stage, item, 5D)
        Dim lot = NewLot(location, item, NewStore(location, PlantStore), "AR" & Tag(), 50D)
        ' Reserves 3 of the lot of 50 for the order's product.
        Reserve(lot, product, 3D)
        Dim result = New dsBMRReview().ExplodeBom("", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'")
        ' The one lot gives two lines: the 3 reserved first, then 2 unreserved, covering the need
        ' of 5.
        Assert.Equal({3D, 2D}, result.Tables("BMRAllocation").AsEnumerable().Select(Function(r) CDec(r("AllocatedQty"))).ToArray())
        ' The Shortage row's AllocatedQty totals 5.
        Assert.Equal(5D, CDec(result.Tables("Shortage").Rows.Cast(Of DataRow).Single()("AllocatedQty")))
    End Sub

    <Fact>
    Public Sub SumsWhatTwoLinesOfOneItemStillNeed()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag())
        AddInput(stage, item, 5D)
        ' A second line of the same item, with order 2 and quantity 7.
        AddInput(stage, item, 7D, 2)
        Dim result = New dsBMRReview().ExplodeBom("", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'")
        ' The two lines merge into one row whose ReqQty is the text "12" (5 + 7).
        Assert.Equal("12", result.Tables("BMRAllocation").Rows.Cast(Of DataRow).Single()("ReqQty"))
    End Sub

    <Fact>
    Public Sub LogsReservedAlternateLotExpiringBeforeTheBatch()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag()), alternate = NewProduct("Alt " & Tag())
        ' The batch expires on 30 Jun 2025.
        Db.Execute("UPDATE ProductionOrder SET ExpiryDate = '2025-06-30' WHERE ProductionOrderID = @p0", order)
        Dim first = NewProduct("Raw " & Tag()), store = NewStore(location, PlantStore)
        ' The first line is another item with its own lot in the plant store. The item under test
        ' comes second.
        AddInput(stage, first, 2D)
        NewLot(location, first, store, "AR" & Tag(), 50D)
        ' The item's line needs 5 and the item has no lot. Its priority 1 alternate also needs 5.
        Dim line = AddInput(stage, item, 5D, 2)
        Db.Execute("INSERT INTO BOMStageAlternateProduct (BOMStageAlternateProductID, BOMStageProductID, ProductID, Quantity, Priority) VALUES (NEWID(), @p0, @p1, 5, 1)", line, alternate)
        ' This alternate lot sits in an ordinary store, expires on 31 Jan 2025 (before the batch),
        ' is not on hold, and is reserved 20 for the item.
        Dim lot = NewLot(location, alternate, NewStore(location), "AR" & Tag(), 50D)
        Db.Execute("UPDATE ProductAr SET ExpiryDate = '2025-01-31', Hold = 0 WHERE ProductArID = @p0", lot)
        Reserve(lot, item, 20D)
        ' A second alternate lot in the plant store, valid until 2030 and also reserved 20 for the
        ' item.
        Dim valid = NewLot(location, alternate, store, "AR" & Tag(), 50D)
        Db.Execute("UPDATE ProductAr SET ExpiryDate = '2030-01-31', Hold = 0 WHERE ProductArID = @p0", valid)
        Reserve(valid, item, 20D)
        Dim result = New dsBMRReview().ExplodeBom("", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'")
        ' The log text gives both dates day first, the batch's and then the lot's.
        Dim logged = result.Tables("BMRAllocationLog").Select("LogData = 'Below Expiry : Expiry date of the product is 30/06/2025 and the expiry date of the item is 31/01/2025'")
        ' The log row names the early-expiring lot.
        Assert.Equal(lot.ToString(), logged.Single()("ProductArID").ToString(), True)
        ' The valid lot is the last allocation line.
        Assert.Equal(valid.ToString(), result.Tables("BMRAllocation").Rows.Cast(Of DataRow).Last()("ProductArID").ToString(), True)
    End Sub

    <Fact>
    Public Sub SumsOpenGoodsReceiptsOfAnItemByStatus()
        Dim item = NewProduct("Raw " & Tag()), receipt = NewId(), stock = NewId()
        ' An Open GRN at the test's location.
        Db.Execute("INSERT INTO Document (DocumentID, LocationID, DocumentType, Status) VALUES (@p0, @p1, 'GRN', 'Open')", receipt, location)
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, InQuantity, OutQuantity) VALUES (@p0, @p1, @p2, 12, 0)", stock, receipt, item)
        ' The stock line's purchase status is 'Sampling'.
        Db.Execute("INSERT INTO StockPurchase (StockPurchaseID, StockID, Status) VALUES (NEWID(), @p0, 'Sampling')", stock)
        ' GetQty gives the item's open receipts at the location grouped by status: one row,
        ' 'Sampling', 12.
        Dim received = New dsBMRReview().GetQty(item.ToString(), location.ToString()).Tables("Stock").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Sampling", received("Status"))
        Assert.Equal(12D, CDec(received("InQuantity")))
    End Sub

    <Fact>
    Public Sub TakesReservedAlternatesInTurnUntilCovered()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), item = NewProduct("Raw " & Tag()), store = NewStore(location, PlantStore), lots As New List(Of Guid)
        Dim line = AddInput(stage, item, 5D)
        ' Three alternates with priorities 1, 2 and 3. Each has a lot of 50, reserved for the item
        ' 3, 20 and 20.
        For Each reserved In {3D, 20D, 20D}
            Dim alternate = NewProduct("Alt " & Tag()), lot = NewLot(location, alternate, store, "AR" & Tag(), 50D)
            ' lots.Count + 1 is the priority: 1, 2 and then 3 over the loop.
            Db.Execute("INSERT INTO BOMStageAlternateProduct (BOMStageAlternateProductID, BOMStageProductID, ProductID, Quantity, Priority) VALUES (NEWID(), @p0, @p1, 5, @p2)", line, alternate, lots.Count + 1)
            Reserve(lot, item, reserved)
            lots.Add(lot)
        Next
        Dim result = New dsBMRReview().ExplodeBom("", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'")
        Dim allocated = result.Tables("BMRAllocation").AsEnumerable().Select(Function(r) r("ProductArID").ToString().ToLower() & "=" & CDec(r("AllocatedQty")).ToString("0")).ToArray()
        ' The need of 5 takes all 3 reserved on the first alternate, then 2 of the second. The
        ' third alternate gets nothing.
        Assert.Equal({lots(0).ToString() & "=3", lots(1).ToString() & "=2"}, allocated)
        Assert.Equal(5D, CDec(result.Tables("Shortage").Rows.Cast(Of DataRow).Single()("AllocatedQty")))
    End Sub

    <Fact>
    Public Sub AllocatesEachLineFromItsOwnReservedLot()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), store = NewStore(location, PlantStore), lots As New List(Of Guid)
        ' Two items with lines of 5 and 7. Each item's lot of 50 has 10 reserved for the order's
        ' product.
        For Each quantity In {5D, 7D}
            Dim item = NewProduct("Raw " & Tag()), lot = NewLot(location, item, store, "AR" & Tag(), 50D)
            AddInput(stage, item, quantity, lots.Count + 1)
            Reserve(lot, product, 10D)
            lots.Add(lot)
        Next
        Dim result = New dsBMRReview().ExplodeBom("", location.ToString(), #1/20/2024#, "'" & order.ToString() & "'")
        Dim allocated = result.Tables("BMRAllocation").AsEnumerable().Select(Function(r) r("ProductArID").ToString().ToLower() & "=" & CDec(r("AllocatedQty")).ToString("0")).ToArray()
        ' Each line takes only from its own item's lot, 5 and 7, even though both reservations are
        ' for the same product.
        Assert.Equal({lots(0).ToString() & "=5", lots(1).ToString() & "=7"}, allocated)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBomTests
    Private ReadOnly boms As New dsBOM
    Private ReadOnly location As Guid = NewId(), plant As Guid = NewPlant(location)
    ''' <summary>
    ''' The BOM product has type "SP" and the input item type "RM", each new for the test.
    ''' </summary>
    Private ReadOnly product As Guid = NewProduct("Semi " & Tag(), "SP"), item As Guid = NewProduct("Raw " & Tag())
    ''' <summary>
    ''' A BOM type code under a fixed code type. ProductionFormulationTests uses the same type for
    ''' its formulation type.
    ''' </summary>
    Private ReadOnly bomType As Guid = NewCode("Main", New Guid("9D5FF1C5-2F27-11D6-B39C-0050BA899FDD"))
    ''' <summary>
    ''' The stage code sits under the same fixed code type that NewBom uses for its stages.
    ''' </summary>
    Private ReadOnly stage As Guid = NewCode("Mixing", New Guid("1F30245F-37C3-11D6-B3A7-0050BA899FDD"))

    ''' <summary>
    ''' Builds the header and one stage detail the way the BOM screen sends them to InsertData:
    ''' status 'Open', IsVariant "False", record and login dates 15 Jan 2024, and all values as
    ''' text.
    ''' </summary>
    Private Function Entry(code As String) As DataSet
        Dim data As New DataSet
        Into(data, Table("Hdr", "BomCode", "BOMName", "ProductID", "BomTypeID", "PlantID", "LoginDate", "StandardYeild", "RnDNumber", "Remarks", "Status", "ControlNo", "RecordNo", "RecordDate", "SuperRecordNo", "IsVariant")) _
            .Rows.Add(code, "Bom " & code, product.ToString(), bomType.ToString(), plant.ToString(), #1/15/2024#, "98", "RD1", "first", "Open", "C1", "R1", #1/15/2024#, "S1", "False")
        Into(data, Table("Details", "StageID", "StageCode", "StageName", "IsDetails")).Rows.Add(stage.ToString(), "MIX", "Mixing", "Y")
        Return data
    End Function

    ''' <summary>
    ''' The stage table has order 1, in 10, out 9, yield 90, cycle time 2, potency 95 and fill
    ''' volume 5. It has one main solid Input line of the item with the given quantity. Altproduct
    ''' has its columns but no rows.
    ''' </summary>
    Private Function Stages(quantity As String) As DataSet
        Dim data As New DataSet
        Into(data, Table("Stages", "DetailStageID", "DetailStageOrder", "InQty", "OutQty", "Yeild", "CycleTime", "Remarks", "StandardPotency", "FillVolume")) _
            .Rows.Add(stage.ToString(), "1", "10", "9", "90", "2", "", "95", "5")
        Into(data, Table("StagesProd", "StageID", "MovementType", "ProductID", "PharmaGroupID", "ExplosionOrder", "Quantity", "FormulaID", "IsMain", "IngredientState", "IsReqQCCal", "AdjustedFrom", "Stages", "isbufferCalc", "LabelClaim", "Overages")) _
            .Rows.Add(stage.ToString(), "Input", item.ToString(), "", "1", quantity, "", "True", "Solid", "False", "False", "", "False", "", "")
        Into(data, Table("Altproduct", "BOMStageProductID", "ProductID", "StandardID", "Quantity", "Priority"))
        Return data
    End Function

    ' The header and lines of a saved BOM, as they go back to UpdateData.
    Private Function EditedEntry(code As String, bom As String) As DataSet
        Dim data = Entry(code)
        ' BomID names the BOM to update. BomStageID starts as an empty column, and
        ' EditsBomWhoseAlternateHasNoStandard fills it.
        data.Tables("Hdr").Columns.Add("BomID")
        data.Tables("Hdr").Rows(0)("BomID") = bom
        data.Tables("Details").Columns.Add("BomStageID")
        Return data
    End Function

    ''' <summary>
    ''' Adds the BOM key to the stage row and the line row, and an empty BOMStageID column to
    ''' Altproduct, matching the shape UpdateData takes.
    ''' </summary>
    Private Function EditedStages(quantity As String, bom As String) As DataSet
        Dim data = Stages(quantity)
        data.Tables("Stages").Columns.Add("DetailBOMID")
        data.Tables("Stages").Rows(0)("DetailBOMID") = bom
        data.Tables("StagesProd").Columns.Add("BOMID")
        data.Tables("StagesProd").Rows(0)("BOMID") = bom
        data.Tables("Altproduct").Columns.Add("BOMStageID")
        Return data
    End Function

    <Fact>
    Public Sub SavesBomWithStagesAndRefusesItsCodeTwice()
        Dim code = Tag()
        ' FillCombo lists the location's one plant.
        Assert.Single(boms.FillCombo(location.ToString(), "L1").Tables("Plant").Rows)
        ' The first save returns a message with the BOM's name.
        Assert.Equal("BOM: Bom " & code & " Inserted Successfully", boms.InsertData(Entry(code), Stages("5")))
        ' A second save with the same code returns just the code instead of the success message.
        Assert.Equal(code, boms.InsertData(Entry(code), Stages("5")))
        ' OpenBOMFind takes a filter on BOM.Code and returns one header with the BomID.
        Dim bom = boms.OpenBOMFind("BOM.Code = '" & code & "'").Tables("Hdr").Rows.Cast(Of DataRow).Single()("BomID").ToString()
        Dim saved = boms.OpenBOM("BomID = '" & bom & "'")
        Assert.Equal("Open", saved.Tables("Hdr").Rows(0)("Status"))
        ' The saved BOM keeps status 'Open' and its one stage line of 5.
        Assert.Equal(5D, CDec(saved.Tables("StageProduct").Rows.Cast(Of DataRow).Single()("Quantity")))
    End Sub

    <Fact>
    Public Sub EditsBomReplacingItsStages()
        Dim code = Tag()
        boms.InsertData(Entry(code), Stages("5"))
        Dim bom = Db.Query("SELECT BomID FROM BOM WHERE Code = @p0", code).Rows(0)(0).ToString()
        ' The update replaces the stage line, so its quantity is now 7.
        Assert.Equal("BOM Code: " & code & " Updated Successfully", boms.UpdateData(EditedEntry(code, bom), EditedStages("7", bom)))
        Dim saved = boms.OpenBOM("BomID = '" & bom & "'")
        Assert.Equal(7D, CDec(saved.Tables("StageProduct").Rows.Cast(Of DataRow).Single()("Quantity")))
        ' Standard potency and fill volume are kept through the edit, at 95 and 5.
        Assert.Equal({95D, 5D}, {CDec(saved.Tables("Stages").Rows(0)("StandardPotency")), CDec(saved.Tables("Stages").Rows(0)("FillVolume"))})
    End Sub

    <Fact>
    Public Sub EditsBomClearingItsRecordDate()
        Dim code = Tag()
        boms.InsertData(Entry(code), Stages("5"))
        Dim bom = Db.Query("SELECT BomID FROM BOM WHERE Code = @p0", code).Rows(0)(0).ToString()
        Dim edit = EditedEntry(code, bom)
        ' An empty RecordDate text in the edit.
        edit.Tables("Hdr").Rows(0)("RecordDate") = ""
        Assert.Equal("BOM Code: " & code & " Updated Successfully", boms.UpdateData(edit, EditedStages("5", bom)))
        ' The empty text is stored as NULL, not as a date.
        Assert.Equal(DBNull.Value, Db.Query("SELECT RecordDate FROM BOM WHERE BomID = @p0", bom).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ApprovesBomThenCancelsIt()
        Dim code = Tag()
        boms.InsertData(Entry(code), Stages("5"))
        Dim bom = Db.Query("SELECT BomID FROM BOM WHERE Code = @p0", code).Rows(0)(0).ToString()
        ' AllowEdit returns False for a BOM that is still 'Open' and True once it is approved.
        Assert.False(boms.AllowEdit(bom))
        Assert.Equal("BOM Code: " & code & " Approved Successfully", boms.ApproveData(bom, code))
        Assert.True(boms.AllowEdit(bom))
        ' CmdDelete_Click cancels the BOM. The row stays, with Status 'Cancel'.
        boms.CmdDelete_Click(bom)
        Assert.Equal("Cancel", Db.Query("SELECT Status FROM BOM WHERE BomID = @p0", bom).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SavesBomEnteredWithoutACode()
        Dim code = Tag(), entered = Entry(code)
        ' The code is emptied, and the name still holds "Bom " plus the tag.
        entered.Tables("Hdr").Rows(0)("BomCode") = ""
        ' A BOM entered without a code is still saved, and the message names it by its name.
        Assert.Equal("BOM: Bom " & code & " Inserted Successfully", boms.InsertData(entered, Stages("5")))
    End Sub

    <Fact>
    Public Sub EditsBomWhoseAlternateHasNoStandard()
        Dim code = Tag()
        boms.InsertData(Entry(code), Stages("5"))
        Dim bom = Db.Query("SELECT BomID FROM BOM WHERE Code = @p0", code).Rows(0)(0).ToString()
        ' The saved stage's BomStageID, as OpenBOM returns it.
        Dim stageId = boms.OpenBOM("BomID = '" & bom & "'").Tables("Stages").Rows(0)("BomStageID")
        Dim alternate As New DataSet
        ' One alternate with an empty StandardID, quantity 3 and priority 1.
        Into(alternate, Table("AltProduct", "ProductID", "StandardID", "Quantity", "Priority")).Rows.Add(NewProduct("Alt " & Tag()).ToString(), "", "3", "1")
        ' Saved through dsAlternateProduct for the item on that stage.
        Call New dsAlternateProduct().UpdateAlternateProducts(alternate, item.ToString(), stageId)
        Dim edit = EditedEntry(code, bom)
        ' The edit names the saved stage by its BomStageID.
        edit.Tables("Details").Rows(0)("BomStageID") = stageId
        Dim lines = EditedStages("5", bom)
        lines.Tables.Remove("Altproduct")
        ' OpenBOM's Altproduct table replaces the empty one, so the update sends the saved
        ' alternate back.
        lines.Tables.Add(boms.OpenBOM("BomID = '" & bom & "'").Tables("Altproduct").Copy())
        Assert.Equal("BOM Code: " & code & " Updated Successfully", boms.UpdateData(edit, lines))
        ' The alternate's StandardID ends as DBNull after the round trip.
        Assert.True(IsDBNull(boms.OpenBOM("BomID = '" & bom & "'").Tables("Altproduct").Rows.Cast(Of DataRow).Single()("StandardID")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionFormulationTests
    Private ReadOnly formulations As New dsFormulation
    Private ReadOnly location As Guid = NewId(), plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    ''' <summary>
    ''' The formulation type is a code under the fixed code type ProductionBomTests uses for its BOM
    ''' type.
    ''' </summary>
    Private ReadOnly type As Guid = NewCode("Main", New Guid("9D5FF1C5-2F27-11D6-B39C-0050BA899FDD"))

    ''' <summary>
    ''' Makes one header row for each pair in lines, where lines alternates product id and quantity
    ''' text. An odd count would read past the end at lines(i + 1). FormulationID and Code are empty
    ''' for a new formulation.
    ''' </summary>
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
        ' Saves a formulation with two lines, 2 of the first item and 3 of the second.
        Assert.Equal("Formulation: " & name & " Inserted Successfully", formulations.InsertData(Entry(name, first, "2", second, "3")))
        ' A second formulation with the same name is refused.
        Assert.Equal("Formulation with Name : " & name & " Already Exists", formulations.InsertData(Entry(name, first, "2")))
        Dim saved = formulations.OpenFormulation("Formulation.Name = '" & name & "'")
        ' OpenFormulation by name returns both detail lines.
        Assert.Equal(2, saved.Tables("Details").Rows.Count)
        Dim id = saved.Tables("Header").Rows.Cast(Of DataRow).Single()("FormulationID").ToString()
        ' The edit has one line, 4 of the second item, and carries the saved id and code.
        Dim edit = Entry(name, second, "4")
        edit.Tables("Hdr").Rows(0)("FormulationID") = id
        edit.Tables("Hdr").Rows(0)("Code") = saved.Tables("Header").Rows(0)("Code")
        Assert.Equal("Formulation: " & name & " Updated Successfully", formulations.UpdateData(edit))
        ' The update leaves a single detail line with quantity 4.
        Assert.Equal(4D, CDec(formulations.OpenFormulation("Formulation.Name = '" & name & "'").Tables("Details").Rows.Cast(Of DataRow).Single()("Qty")))
        Assert.Equal("Formulation Approved Successfully", formulations.ApproveFormulation(id))
        ' Approval sets Status to 'Approve'.
        Assert.Equal("Approve", Db.Query("SELECT Status FROM Formulation WHERE FormulationID = @p0", id).Rows(0)(0))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionPlanningDrpTests
    Private ReadOnly drp As New dsPlanningDRP

    <Fact>
    Public Sub PlansDistributionFindsReopensAndRevisesIt()
        ' parameter is a random six-digit ParaID, so this test's planning row can be picked out
        ' from rows other parameters produce.
        Dim company = NewId(), year As Guid, location = NewLocation(year), lob = NewId(), month = NewId(), user = Tag(), parameter = New Random().Next(100000, 999999)
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBNAME, CompanyID) VALUES (@p0, 'Pharma', @p1)", lob, company)
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, Name, LocationID) VALUES (@p0, @p1, 1, 'April', @p2)", month, year, location)
        Db.Execute("INSERT INTO snopParameters (ParaID, parameter) VALUES (@p0, 'Sales')", parameter)
        Dim product = NewProduct("Pack " & Tag(), "FG")
        ' The pack product is put under the LOB the grid is loaded for.
        Db.Execute("UPDATE Product SET LOBID = @p0 WHERE ProductID = @p1", lob, product)
        ' frmPlanningDRP_Load lists one division, the LOB added for the company.
        Assert.Single(drp.frmPlanningDRP_Load(company.ToString(), year.ToString()).Tables("Division").Rows)
        Dim grid = drp.gridLoad(lob.ToString(), month.ToString(), year.ToString(), company.ToString(), user).Tables("DRP")
        ' Deletes every grid row except the one for this test's parameter.
        For Each other In grid.Select("DetailsID <> " & parameter)
            other.Delete()
        Next
        ' AcceptChanges removes the deleted rows for good. Otherwise DataTable.Copy would carry
        ' them along in Deleted state.
        grid.AcceptChanges()
        ' The kept row gets 40 in column L1.
        grid.Rows.Cast(Of DataRow).Single()("L1") = 40
        Dim data As New DataSet
        ' The grid copy goes into the DataSet as table "DRP".
        data.Tables.Add(grid.Copy())
        Dim document = DocumentRow(data, company, location, "DRP")
        data.Tables("Document").Columns.AddRange({New DataColumn("DocumentID"), New DataColumn("Status")})
        ' An empty DocumentID for the first save. The second save below puts the found id here.
        document("DocumentID") = ""
        document("YearID") = year.ToString()
        document("LOBID") = lob.ToString()
        ' The version row has empty ids, version 0 and the month.
        Into(data, Table("snopVersion", "SnopVerID", "DocumentID", "Version", "YearPeriodID")).Rows.Add("", "", 0, month.ToString())
        ' An empty table with the columns for distribution lines.
        Into(data, Table("SnopDPRIDST", "ProductID", "Type", "MonthID", "OutLocationID", "InLocationID", "Qty"))
        ' Saving writes the plan.
        Assert.Equal("Data saved successfully", drp.CmdSave_Click(data))
        ' ValiDate returns 1 once a plan exists for the location, month and LOB.
        Assert.Equal(1, drp.ValiDate(location.ToString(), month.ToString(), lob.ToString()))
        Dim found = drp.cmdFind_Click("", month.ToString(), lob.ToString(), "", company.ToString()).Tables("List").Rows.Cast(Of DataRow).Single()
        ' dgList_CellDoubleClick reopens the saved plan by its document id.
        Dim opened = drp.dgList_CellDoubleClick(found("DocumentID").ToString()).Tables("DRP")
        Assert.Equal(40D, CDec(opened.Rows.Cast(Of DataRow).Single()("L1")))
        ' The plan is changed from 40 to 55.
        opened.Rows(0)("L1") = 55
        document("DocumentID") = found("DocumentID").ToString()
        ' The header gains the saved DocumentNumber for the update.
        data.Tables("Document").Columns.Add("DocumentNumber")
        document("DocumentNumber") = found("DocumentNumber")
        ' The version row now names the saved version and document.
        data.Tables("snopVersion").Rows(0).ItemArray = {found("SnopVerID").ToString(), found("DocumentID").ToString(), 0, month.ToString()}
        ' The reopened and edited grid replaces the first copy as table "DRP".
        data.Tables.Remove("DRP")
        data.Tables.Add(opened.Copy())
        Assert.Equal("Data saved successfully", drp.CmdSave_Click(data))
        ' Reopening gives 55, the edited value.
        Assert.Equal(55D, CDec(drp.dgList_CellDoubleClick(found("DocumentID").ToString()).Tables("DRP").Rows.Cast(Of DataRow).Single()("L1")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionSnopBulkPlanTests
    Private ReadOnly bulk As New dsSnopBulkPlan

    <Fact>
    Public Sub PlansBulkFromDistributionPlanAndStock()
        Dim company = NewId(), year As Guid, location = NewLocation(year), month = NewId(), version = NewId(), document = NewId()
        ' The April month row sits under the year with YearID 2023 and FromDate 1 Apr 2023.
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, YearID, PeriodID, Name, FromDate, LocationID) VALUES (@p0, @p1, 2023, 1, 'April', '2023-04-01', @p2)", month, year, location)
        Dim product = NewProduct("Bulk " & Tag(), "SP"), pack = NewProduct("Pack " & Tag(), "FG")
        ' Pack size 2: each pack of this product takes 2 of the bulk.
        Db.Execute("INSERT INTO ProductPack (ProductPackID, SemiProductID, ProductID, PackSize) VALUES (NEWID(), @p0, @p1, 2)", product, pack)
        ' A DRP document with a random number that the bulk plan reads from.
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentNumber) VALUES (@p0, @p1, @p2, 'DRP', @p3)", document, company, location, New Random().Next(100000, 999999))
        Db.Execute("INSERT INTO SnopVersion (SnopVerID, DocumentID, Version, YearPeriodID) VALUES (@p0, @p1, 0, @p2)", version, document, month)
        ' The distribution plan asks for 10 packs in L1, with Type 1, for the month.
        Db.Execute("INSERT INTO SnopDPRProduct (SnopDPRProductID, SnopVerID, ProductID, MonthID, Type, L1) VALUES (NEWID(), @p0, @p1, @p2, 1, 10)", version, pack, month)
        ' 5 of the bulk in stock at the location.
        NewLot(location, product, NewStore(location), "AR" & Tag(), 5D)
        ' Runs after the rows it updates exist. Before this, the location would not be listed
        ' below.
        ManufacturingLocation(location, company, year)
        Dim form = bulk.frmSnopBulkPlan_Load(company.ToString(), year.ToString())
        Assert.Equal(location.ToString(), form.Tables("Location").Rows.Cast(Of DataRow).Single()("LocationID").ToString(), True)
        ' The location's one month is listed.
        Assert.Single(form.Tables("Month").Rows)
        Dim grid = bulk.gridLoad(location.ToString(), month.ToString(), company.ToString()).Tables("BulkPlan")
        Dim line = grid.Rows.Cast(Of DataRow).Single()
        ' The requirement is 10 packs × pack size 2 = 20.
        Assert.Equal(20D, CDec(line("Reqt")))
        ' To produce: 20 − 5 in stock = 15.
        Assert.Equal(15D, CDec(line("ToBeProduced")))
        Dim data As New DataSet
        data.Tables.Add(grid.Copy())
        Dim header = DocumentRow(data, company, location, "BULK")
        ' DocumentID and Status are added. The empty DocumentID marks a new document.
        data.Tables("Document").Columns.AddRange({New DataColumn("DocumentID"), New DataColumn("Status")})
        header("DocumentID") = ""
        header("YearID") = year.ToString()
        Into(data, Table("snopVersion", "SnopVerID", "Version", "YearPeriodID")).Rows.Add("", 0, month.ToString())
        ' The location is new, so the bulk plan gets document number 1.
        Assert.Equal("Document Number 1 Saved successfully", bulk.CmdSave_Click(data, ""))
        ' isBulkPlanExist returns 1 for the location and month.
        Assert.Equal(1, bulk.isBulkPlanExist(location.ToString(), month.ToString()))
        Dim found = bulk.cmdFind_Click("", month.ToString(), "", location.ToString(), company.ToString()).Tables("List").Rows.Cast(Of DataRow).Single()
        ' The saved plan reopens with 15, in the table BulkPlan_New.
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
        ' Plans of 10 packs in L1 and 5 in L2.
        Db.Execute("INSERT INTO SnopDPRProduct (SnopDPRProductID, SnopVerID, ProductID, MonthID, Type, L1, L2) VALUES (NEWID(), @p0, @p1, @p2, 1, 10, 5)", version, pack, month)
        ' 4 packs in stock.
        NewLot(location, pack, NewStore(location), "AR" & Tag(), 4D)
        ManufacturingLocation(location, company, year)
        Assert.Single(packs.frmSnopPackPlan_Load(company.ToString(), year.ToString()).Tables("Location").Rows)
        Dim grid = packs.gridLoad(location.ToString(), month.ToString(), company.ToString()).Tables("PackPlan")
        ' To produce: 10 + 5 − 4 = 11 packs.
        Assert.Equal(11D, CDec(grid.Rows.Cast(Of DataRow).Single()("ToBeProduced")))
        Dim data As New DataSet
        data.Tables.Add(grid.Copy())
        Dim header = DocumentRow(data, company, location, "PACK")
        data.Tables("Document").Columns.AddRange({New DataColumn("DocumentID"), New DataColumn("Status")})
        header("DocumentID") = ""
        header("YearID") = year.ToString()
        Into(data, Table("snopVersion", "SnopVerID", "Version", "YearPeriodID")).Rows.Add("", 0, month.ToString())
        ' The location is new, so the pack plan gets document number 1.
        Assert.Equal("Document Number 1 Saved successfully", packs.CmdSave_Click(data, ""))
        Assert.Equal(1, packs.IsPackPlanExist(location.ToString(), month.ToString()))
        ' The first table of the find result lists the saved plan.
        Dim found = packs.cmdFind_Click("", month.ToString(), "", location.ToString(), company.ToString()).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(11D, CDec(packs.dgList_CellDoubleClick(found("DocumentID").ToString()).Tables("PackPlan").Rows.Cast(Of DataRow).Single()("ToBeProduced")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionEmrmTests
    Private ReadOnly emrm As New dsEMRM
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    ''' <summary>
    ''' Each test gets its own location, plant, "SP" product and BOM. stage is declared before bom
    ''' so bom's initializer can fill it.
    ''' </summary>
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    <Fact>
    Public Sub ListsStoresPlantsBatchesAndIssuedLots()
        ' The order has 'Prdn' in both statuses, which is the state FillPronBatch lists for the
        ' plant.
        Dim store = NewStore(location), order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn")
        ' FillStoNPltnRea returns the location's stores and plants, one of each here.
        Dim lists = emrm.FillStoNPltnRea(location.ToString())
        Assert.Single(lists.Tables("Store").Rows)
        Assert.Single(lists.Tables("Plant").Rows)
        Dim batches = emrm.FillPronBatch(plant.ToString(), "BMR").Tables("Batch")
        Assert.Equal(order.ToString(), batches.Rows.Cast(Of DataRow).Single()("ProductionOrderID").ToString(), True)
        Dim item = NewProduct("Raw " & Tag()), lot = NewLot(location, item, store, "AR" & Tag(), 10D), reference = NewId()
        ' Gives the item's unit code a fixed CodeTypeID before FillPronAr is asked for the item.
        Db.Execute("UPDATE Code SET CodeTypeID = '6D16B89E-0A36-11D6-B36B-0050BA899FDD' WHERE CodeID = (SELECT UnitID FROM Product WHERE ProductID = @p0)", item)
        ' WIP holds 8 issued and 3 out for the item's lot, under the reference document.
        Db.Execute("INSERT INTO StockWip (StockWipID, DocumentID, PlantID, ProductionOrderID, BomStageID, ProductID, ProductArID, Source, InQuantity, OutQuantity, Status, RefDocID) VALUES (NEWID(), NEWID(), @p0, @p1, @p2, @p3, @p4, 'I', 8, 3, 'Updated', @p5)", plant, order, stage, item, lot, reference)
        Dim issued = emrm.FillPronAr(order.ToString(), product.ToString(), reference.ToString())
        Assert.Equal(item.ToString(), issued.Tables("Item").Rows.Cast(Of DataRow).Single()("ItemID").ToString(), True)
        ' Diff is what is still in WIP: 8 − 3 = 5.
        Assert.Equal(5D, CDec(issued.Tables("AR").Rows.Cast(Of DataRow).Single()("Diff")))
    End Sub

    <Fact>
    Public Sub ReturnsExtraMaterialToItsLot()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn"), store = NewStore(location), item = NewProduct("Raw " & Tag()), ar = "AR" & Tag()
        Dim lot = NewLot(location, item, store, ar, 10D)
        Dim data As New DataSet
        Dim document = DocumentRow(data, company, location, "EMR")
        data.Tables("Document").Columns.Add("UserName")
        document("UserName") = "tester"
        ' The Production header names the store, plant, product, order and a reference document.
        Into(data, Table("Production", "StoreID", "PlantID", "ProductID", "ProductionOrderID", "RefDocID", "BatchNo")) _
            .Rows.Add(store.ToString(), plant.ToString(), product.ToString(), order.ToString(), NewId().ToString(), "B1")
        ' Item id, AR number and lot id go in already wrapped in single quotes, PharmaID is the
        ' text NULL, and the line returns 3 at rate 2 with no reason.
        Into(data, Table("Product", "ItemID", "ArNo", "ProductArID", "PharmaID", "Quantity", "LandedRate", "ReasonID")) _
            .Rows.Add("'" & item.ToString() & "'", "'" & ar & "'", "'" & lot.ToString() & "'", "NULL", "3", "2", "")
        Dim errors As String = ""
        ' The location is new, so the document gets number 1.
        Assert.Equal("Data Of Document Number  1 is Successfully Saved. ", emrm.InsertData(data, "", errors))
        ' The return is one In line of 3 on the lot.
        Dim returned = Db.Query("SELECT InQuantity, Source FROM Stock WHERE ProductArID = @p0", lot).Rows.Cast(Of DataRow).Single()
        Assert.Equal(3D, CDec(returned("InQuantity")))
        ' OpenData for the location lists the one document.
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
        ' The order's own Document id becomes the production document's RefID and the RefDocID of
        ' the header below.
        Dim orderDocument = Db.Query("SELECT DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0)
        ' An EMR document with number 3, dated 12 Jan 2024.
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate, DocumentNumber) VALUES (@p0, @p1, @p2, 'EMR', '2024-01-12', 3)", document, company, location)
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, ToStoreID, PlantID, ProductID, ProductionOrderID, Status, RefID) VALUES (NEWID(), @p0, @p1, @p2, @p3, @p4, 'NEW', @p5)",
                   document, store, plant, product, order, orderDocument)
        ' An unposted stock line returning 3 of the lot, Source 'R', status 'NEW'.
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, StoreID, InQuantity, OutQuantity, Source, Status, IsPosted) VALUES (NEWID(), @p0, @p1, @p2, @p3, 3, 0, 'R', 'NEW', 0)", document, item, lot, store)
        ' OpenData lists EMR documents in status NEW for the "&Approve" action up to 20 Jan, for
        ' BMR orders. It returns the one document and its one stock line.
        Dim listed = approve.OpenData(company.ToString(), location.ToString(), "EMR", "NEW", "&Approve", #1/20/2024#, "BMR")
        Assert.Equal(document.ToString(), listed.Tables("Production").Rows.Cast(Of DataRow).Single()("DocumentID").ToString(), True)
        Assert.Single(listed.Tables("Stock").Rows)
        Dim data As New DataSet
        ' The approval header starts with DocStatus "New".
        Dim header = Into(data, Table("Document", "DocStatus", "DocumentID", "LoginDate", "UserName", "DocumentType", "PlantID", "ProductionOrderID", "BomStageID", "RefDocID")) _
            .Rows.Add("New", document.ToString(), #1/20/2024#, "boss", "EMR", plant.ToString(), order.ToString(), stage.ToString(), orderDocument.ToString())
        ' Mode "Approve" marks the production document 'APPROVED'.
        Assert.Equal("Data Is Approve Successfully..", approve.UpdateData(data, "Approve"))
        Assert.Equal("APPROVED", Db.Query("SELECT Status FROM ProductionDocument WHERE DocumentID = @p0", document).Rows(0)(0))
        ' With DocStatus "Approved" and a Product line of 3 from the lot, mode "Update" posts the
        ' return.
        header("DocStatus") = "Approved"
        Into(data, Table("Product", "ItemID", "ARID", "Qty")).Rows.Add(item.ToString(), lot.ToString(), "3")
        Assert.Equal("Data Is Updated Successfully..", approve.UpdateData(data, "Update"))
        ' The 3 leave WIP under the document, and the document's stock line is now posted.
        Assert.Equal(3D, CDec(Db.Query("SELECT OutQuantity FROM StockWip WHERE DocumentID = @p0 AND ProductArID = @p1", document, lot).Rows(0)(0)))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Stock WHERE DocumentID = @p0 AND IsPosted = 1", document))
    End Sub

    <Fact>
    Public Sub RejectsExtraIssueAndFreesWhatItHeld()
        Dim location = NewId(), item = NewProduct("Raw " & Tag()), store = NewStore(location), document = NewId()
        Dim lot = NewLot(location, item, store, "AR" & Tag(), 10D)
        ' 4 of the lot are marked allocated to an extra issue.
        Db.Execute("UPDATE ProductAr SET AllocatedQty = 4 WHERE ProductArID = @p0", lot)
        Db.Execute("INSERT INTO Document (DocumentID, LocationID, DocumentType, DocumentDate) VALUES (@p0, @p1, 'EMC', '2024-01-12')", document, location)
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, FromStoreID, Status) VALUES (NEWID(), @p0, @p1, 'NEW')", document, store)
        ' A stock line taking 4 out, Source 'C', not posted.
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, StoreID, InQuantity, OutQuantity, Source, Status, IsPosted) VALUES (NEWID(), @p0, @p1, @p2, @p3, 0, 4, 'C', 'NEW', 0)", document, item, lot, store)
        Dim data As New DataSet
        Into(data, Table("Document", "DocStatus", "DocumentID", "LoginDate", "UserName")).Rows.Add("New", document.ToString(), #1/20/2024#, "boss")
        ' Mode "Reject" returns the same message as approval.
        Assert.Equal("Data Is Approve Successfully..", approve.UpdateData(data, "Reject"))
        Assert.Equal("REJECTED", Db.Query("SELECT Status FROM ProductionDocument WHERE DocumentID = @p0", document).Rows(0)(0))
        ' The rejection frees the 4 held on the lot.
        Assert.Equal(0D, CDec(Db.Query("SELECT AllocatedQty FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionDeclarationTests
    Private ReadOnly declaration As New dsProductionDeclaration
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)
    ''' <summary>
    ''' One raw lot of 50 at rate 2 in an ordinary store for each test instance.
    ''' </summary>
    Private ReadOnly item As Guid = NewProduct("Raw " & Tag()), lot As Guid = NewLot(location, item, NewStore(location), "AR" & Tag(), 50D, 2D)

    ''' <summary>An order in issue with its one stage, 10 of the lot issued into it (document PIS).</summary>
    Private Function IssuedOrder() As Guid
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        ' The order is put in issue; StatusProduction stays 'New'.
        Db.Execute("UPDATE ProductionOrder SET StatusIssue = 'Issue' WHERE ProductionOrderID = @p0", order)
        Dim orderDocument = Db.Query("SELECT DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0), issue = NewId()
        ' The stage row plans 100, with nothing declared yet.
        Db.Execute("INSERT INTO ProductionOrderStage (ProductionOrderStageID, ProductionOrderID, BOMStageID, ProductonQuantity, EquivalentQuantity, Status) VALUES (NEWID(), @p0, @p1, 100, 0, 'New')", order, stage)
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate) VALUES (@p0, @p1, @p2, 'PIS', '2024-01-12')", issue, company, location)
        ' 10 of the lot go into WIP for the stage, with RefDocID set to the order's document. At
        ' rate 2 this is the 20 the cost checks expect.
        Db.Execute("INSERT INTO StockWip (StockWipID, DocumentID, PlantID, ProductionOrderID, BomStageID, ProductID, ProductArID, Source, InQuantity, OutQuantity, Status, RefDocID) " &
                   "VALUES (NEWID(), @p0, @p1, @p2, @p3, @p4, @p5, 'I', 10, 0, 'Updated', @p6)", issue, plant, order, stage, item, lot, orderDocument)
        Return order
    End Function

    <Fact>
    Public Sub ListsOrdersWithStagesAndCostsTheirIssues()
        Dim order = IssuedOrder()
        ' An allocation of 12, of which 10 are issued.
        Db.Execute("INSERT INTO ProductionOrderAllocation (ProductionOrderAllocationID, ProductionOrderID, BomStageID, ProductID, ProductArID, AllocatedQuantity, IssuedQty, Status) VALUES (NEWID(), @p0, @p1, @p2, @p3, 12, 10, 'Issue')", order, stage, item, lot)
        Dim opened = declaration.OpenBMR(company.ToString(), "BMR", "ProductionOrder.ProductionOrderID = '" & order.ToString() & "'")
        Assert.Single(opened.Tables("Hdr").Rows)
        Assert.Single(opened.Tables("Stages").Select("ProductionOrderID = '" & order.ToString().ToUpper() & "'"))
        ' Batch cost and WIP cost are both 10 × 2 = 20.
        Assert.Equal(20.0, declaration.GetBatchCost(order.ToString()))
        Assert.Equal(20.0, declaration.GetWipCost(order.ToString()))
        Assert.False(declaration.ValidateBomstage(order.ToString(), stage.ToString()))
        Assert.Equal("Issue", declaration.GetProductionOrderStatus(order.ToString()).Tables("temp").Rows(0)("StatusIssue"))
        Dim lossType = NewId()
        ' A CodeType named 'ProcessLossReason'. FillCombo lists codes under it in the table of
        ' that name.
        Db.Execute("INSERT INTO CodeType (CodeTypeID, Name) VALUES (@p0, 'ProcessLossReason')", lossType)
        Dim loss = NewCode("Spill", lossType)
        Assert.Single(declaration.FillCombo().Tables("ProcessLossReason").Select("CodeID = '" & loss.ToString().ToUpper() & "'"))
    End Sub

    <Fact>
    Public Sub FindsTheNextStageOfAStageMakingAWipItem()
        Dim nextStage = NewId()
        ' A second stage of the BOM, with order 2.
        Db.Execute("INSERT INTO BOMStage (BOMStageID, BomID, StageID, StageOrder, StageYeild) VALUES (@p0, @p1, @p2, 2, 100)", nextStage, bom, NewCode("Drying"))
        ' The first stage puts out a main 'WIP Item' product.
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity, IsMain, IngredientState) VALUES (NEWID(), @p0, @p1, 'OUTPUT', 90, 1, 'WIP Item')", stage, NewProduct("Wet " & Tag(), "SF"))
        Using connection = New DataBaseAccessSystem().dbConnection()
            Dim transaction = connection.BeginTransaction()
            ' GetBOMStageID, given the first stage and order 2, returns the second stage. It works
            ' on the caller's connection and transaction.
            Assert.Equal(nextStage.ToString(), declaration.GetBOMStageID(connection, transaction, stage.ToString(), 2), True)
            transaction.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub NeedsQcWhenTransfersOfQcTypesWereMade()
        Dim order = IssuedOrder(), checkedType = NewId()
        ' A transfer type flagged as needing QC.
        Db.Execute("INSERT INTO PTNType (PTNTypeID, Name, isQcReq) VALUES (@p0, 'QC', 1)", checkedType)
        ' Each call adds one transfer document of the order carrying 5 of that type.
        Dim addTransfer = Sub()
                              Dim transfer = NewId()
                              Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, ProductionOrderID) VALUES (NEWID(), @p0, @p1)", transfer, order)
                              Db.Execute("INSERT INTO PTNData (PTNDataID, PtnTypeID, DocumentID, Quantity) VALUES (NEWID(), @p0, @p1, 5)", checkedType, transfer)
                          End Sub
        ' With no transfers, no QC is needed.
        Assert.False(declaration.IsQcReq(order.ToString()))
        addTransfer()
        Assert.True(declaration.IsQcReq(order.ToString()))
        addTransfer()
        ' A second transfer keeps the answer True.
        Assert.True(declaration.IsQcReq(order.ToString()))
    End Sub

    <Fact>
    Public Sub DeclaresStageConsumingItsIssuesThenEndsProduction()
        Dim order = IssuedOrder(), batch = Db.Query("SELECT BatchNo FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString()
        Dim orderDocument = Db.Query("SELECT DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString(), transfer = NewId()
        Dim data As New DataSet
        ' The Save row holds Flag False, date 15 Jan, actual yield "95", the stage and form tag
        ' "BMR".
        Into(data, Table("Save", "Flag", "dtdate", "actyeild", "stgid", "FormTag", "StrEmailID")).Rows.Add(False, #1/15/2024#, "95", stage.ToString(), "BMR", "")
        ' BatchID is the order's document id, and WrkOrdNo "7" is repeated in the message.
        Into(data, Table("Hdr", "Remarks", "BatchID", "IssueStatus", "ProductionOrderID", "BatchNo", "WrkOrdNo", "PlantID", "NoOfBatches")) _
            .Rows.Add("declared", orderDocument, "Issue", order.ToString(), batch, "7", plant.ToString(), "1")
        ' The stage ran 15–16 Jan with an equivalent of 95 and actual yield 100.
        Into(data, Table("Details", "StartDate", "ReasonID", "EquivQty", "EndDate", "BomStageID", "StageOrder", "ActYeild", "ProductID")) _
            .Rows.Add(#1/15/2024#, "", "95", #1/16/2024#, stage.ToString(), 1, "100", product.ToString())
        ' bare is a copy of the DataSet. other is a second New order of the same plant and
        ' product.
        Dim errors As String = "", other = NewOrder(company, location, plant, product, bom, "BMR"), bare = data.Copy()
        ' The copy keeps no stage lines.
        bare.Tables("Details").Clear()
        ' A declaration without stage lines still returns the message, and the other order stays
        ' 'New'.
        Assert.Equal("Work Order No: 7 Updated Successfully", declaration.DataUpdation(bare, errors))
        Assert.Equal("New", Db.Query("SELECT StatusProduction FROM ProductionOrder WHERE ProductionOrderID = @p0", other).Rows(0)(0))
        Assert.Equal("Work Order No: 7 Updated Successfully", declaration.DataUpdation(data, errors))
        ' The full declaration moves the order to 'Prdn'.
        Assert.Equal("Prdn", Db.Query("SELECT StatusProduction FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
        Dim declared = Db.Query("SELECT Status, EquivalentQuantity FROM ProductionOrderStage WHERE ProductionOrderID = @p0", order).Rows(0)
        ' The stage row becomes 'Declared' with equivalent 95.
        Assert.Equal("Declared", declared("Status"))
        Assert.Equal(95D, CDec(declared("EquivalentQuantity")))
        ' WIP cost drops to 0 because the issued 10 are consumed into the stage.
        Assert.Equal(0.0, declaration.GetWipCost(order.ToString()))
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate) VALUES (@p0, @p1, @p2, 'PTN', '2024-01-18')", transfer, company, location)
        ' A PTN transfer document of the order, status 'NEW'.
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, ProductionOrderID, ProductID, Status) VALUES (NEWID(), @p0, @p1, @p2, 'NEW')", transfer, order, product)
        ' The final declaration for 100 returns "Successfull" and ends production.
        Assert.Equal("Successfull", declaration.FinalDeclaration(#1/20/2024#, product.ToString(), batch, order.ToString(), "100", errors, ""))
        Assert.Equal("PrdnEnd", Db.Query("SELECT StatusProduction FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DeclaresBpiStageConsumingItsIssues()
        Dim order = IssuedOrder(), batch = Db.Query("SELECT BatchNo, DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)
        Dim data As New DataSet
        ' The same declaration, with form tag "BPI" instead of "BMR".
        Into(data, Table("Save", "Flag", "dtdate", "actyeild", "stgid", "FormTag", "StrEmailID")).Rows.Add(False, #1/15/2024#, "95", stage.ToString(), "BPI", "")
        Into(data, Table("Hdr", "Remarks", "BatchID", "IssueStatus", "ProductionOrderID", "BatchNo", "WrkOrdNo", "PlantID", "NoOfBatches")) _
            .Rows.Add("declared", batch("DocumentID").ToString(), "Issue", order.ToString(), batch("BatchNo"), "7", plant.ToString(), "1")
        Into(data, Table("Details", "StartDate", "ReasonID", "EquivQty", "EndDate", "BomStageID", "StageOrder", "ActYeild", "ProductID")) _
            .Rows.Add(#1/15/2024#, "", "95", #1/16/2024#, stage.ToString(), 1, "100", product.ToString())
        Assert.Equal("Work Order No: 7 Updated Successfully", declaration.DataUpdation(data, ""))
        ' The issued 10 are consumed here too, so WIP cost drops to 0.
        Assert.Equal(0.0, declaration.GetWipCost(order.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionApproveTests
    Private ReadOnly approve As New dsProductionApprove
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    <Fact>
    Public Sub ListsApprovedBatchesAndPostsThem()
        ' An order with 'PrdnApp' in both statuses.
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "PrdnApp")
        ' CloseBatches lists it for the location and type BMR.
        Dim listed = approve.CloseBatches("BMR", location.ToString()).Tables("Approve")
        Assert.Equal(order.ToString(), listed.Rows.Cast(Of DataRow).Single()("ProductionOrderID").ToString(), True)
        Dim data As New DataSet
        Into(data, Table("Approve", "ProdOrdId")).Rows.Add(order.ToString())
        ' The message starts with a space.
        Assert.Equal(" Approved Successfully", approve.UpdateData_New(data))
        ' The lists themselves go back to the approval, a ticked YN marking the batch to approve.
        Dim ended = NewOrder(company, location, plant, product, bom, "BMR", "PrdnEnd"), opened = approve.OpenBatches("BMR", location.ToString())
        ' A 'PrdnEnd' order is the one row OpenBatches lists, and ticking YN selects it.
        opened.Tables("Approve").Rows(0)("YN") = True
        Assert.Equal(" Approved Successfully", approve.UpdateData(opened))
        ' Approving moves it to 'PrdnApp'.
        Assert.Equal("PrdnApp", Db.Query("SELECT StatusProduction FROM ProductionOrder WHERE ProductionOrderID = @p0", ended).Rows(0)(0))
        ' The close list, now holding both orders, goes straight back to UpdateData_New.
        Assert.Equal(" Approved Successfully", approve.UpdateData_New(approve.CloseBatches("BMR", location.ToString())))
    End Sub

    <Fact>
    Public Sub WritesOffWipBalanceUnlessMotherLiquorIsRecovered()
        Dim item = NewProduct("Raw " & Tag()), lot = NewLot(location, item, NewStore(location), "AR" & Tag(), 50D)
        Dim order = NewOrder(company, location, plant, product, bom, "BMR"), recovering = NewOrder(company, location, plant, product, bom, "BMR")
        For Each one In {order, recovering}
            ' Each order has 10 in WIP and 4 out, so 6 remain.
            Db.Execute("INSERT INTO StockWip (StockWipID, DocumentID, PlantID, ProductionOrderID, BomStageID, ProductID, ProductArID, Source, InQuantity, OutQuantity, Status) VALUES (NEWID(), NEWID(), @p0, @p1, @p2, @p3, @p4, 'I', 10, 4, 'Updated')", plant, one, stage, item, lot)
        Next
        ' The recovering order's stage makes a new product.
        Db.Execute("INSERT INTO ProductionOrderStage (ProductionOrderStageID, ProductionOrderID, BOMStageID, ProductID) VALUES (NEWID(), @p0, @p1, @p2)", recovering, stage, NewProduct("Liquor " & Tag(), "ML"))
        ' That product is given a fixed ProductTypeID, which Check_MLRecovered is expected to
        ' find.
        Db.Execute("UPDATE Product SET ProductTypeID = 'ABF5400F-D5D5-4A31-BAFF-4F860423AF3D' WHERE ProductID = (SELECT ProductID FROM ProductionOrderStage WHERE ProductionOrderID = @p0)", recovering)
        Using connection = New DataBaseAccessSystem().dbConnection()
            Dim transaction = connection.BeginTransaction()
            Assert.False(approve.Check_MLRecovered(connection, transaction, order.ToString()))
            Assert.True(approve.Check_MLRecovered(connection, transaction, recovering.ToString()))
            ' UpdateWipItem returns "SUCCESSFUL" for both orders, inside one transaction the test
            ' commits.
            Assert.Equal("SUCCESSFUL", approve.UpdateWipItem(connection, transaction, order.ToString()))
            Assert.Equal("SUCCESSFUL", approve.UpdateWipItem(connection, transaction, recovering.ToString()))
            transaction.Commit()
        End Using
        ' For the other order the balance is written off with Source 'K': 10 − 4 = 6.
        Assert.Equal(6D, CDec(Db.Query("SELECT OutQuantity FROM StockWip WHERE ProductionOrderID = @p0 AND Source = 'K'", order).Rows(0)(0)))
        ' The recovering order gets no write-off line.
        Assert.Equal(0, Count("SELECT COUNT(*) FROM StockWip WHERE ProductionOrderID = @p0 AND Source = 'K'", recovering))
    End Sub

    <Fact>
    Public Sub CostsPackLotFromBulkAndPackingIssues()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn"), batch = Db.Query("SELECT BatchNo FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString()
        Dim store = NewStore(location), raw = NewProduct("Raw " & Tag()), carton = NewProduct("Carton " & Tag(), "PM"), pack = NewProduct("Pack " & Tag(), "FG"), packStage As Guid
        ' The pack product's own BOM at the plant, with its stage returned in packStage.
        Dim packBom = NewBom(plant, pack, packStage)
        Db.Execute("INSERT INTO ProductionOrderStage (ProductionOrderStageID, ProductionOrderID, BOMStageID) VALUES (NEWID(), @p0, @p1)", order, stage)
        ' 40 packs planned and made.
        Db.Execute("INSERT INTO ProductionOrderProduct (ProductionOrderProductID, ProductionOrderID, ProductID, BomId, PlanQuantity, ActualQuantity, Status) VALUES (NEWID(), @p0, @p1, @p2, 40, 40, 'Approved')", order, pack, packBom)
        ' Pack size 2.
        Db.Execute("INSERT INTO ProductPack (ProductPackID, SemiProductID, ProductID, PackSize) VALUES (NEWID(), @p0, @p1, 2)", product, pack)
        ' Raw: 10 out of WIP at lot rate 2 (cost 20) on the bulk stage. Carton: 5 at rate 4 (cost
        ' 20) on the pack stage.
        For Each used In {New Object() {stage, raw, NewLot(location, raw, store, "AR" & Tag(), 50D, 2D), 10}, New Object() {packStage, carton, NewLot(location, carton, store, "AR" & Tag(), 50D, 4D), 5}}
            Db.Execute("INSERT INTO StockWip (StockWipID, DocumentID, PlantID, ProductionOrderID, BomStageID, ProductID, ProductArID, Source, InQuantity, OutQuantity, Status) VALUES (NEWID(), NEWID(), @p0, @p1, @p2, @p3, @p4, 'I', 0, @p5, 'Updated')", plant, order, used(0), used(1), used(2), used(3))
        Next
        ' The pack lot takes the batch number as AR number and rate 0, for GetCost to fill in.
        Dim packLot = NewLot(location, pack, store, batch, 40D, 0D)
        Using connection = New DataBaseAccessSystem().dbConnection()
            Dim transaction = connection.BeginTransaction()
            ' GetCost runs on the caller's connection and transaction with batch quantity "100".
            Assert.Equal("Successfull", approve.GetCost(connection, transaction, order.ToString(), batch, "100"))
            transaction.Commit()
        End Using
        ' 0.9 per pack fits the data: the packs use 40 × 2 = 80 of the 100 bulk, which is 80% of
        ' the raw cost 20, or 16. Adding the carton cost 20 gives 36, and 36 over 40 packs is 0.9.
        Assert.Equal(0.9D, CDec(Db.Query("SELECT LandedRate FROM ProductAr WHERE ProductArID = @p0", packLot).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub PostsTransferredPacksToSalesStockOnApproval()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "PrdnApp"), sndLocation = Tag(), sndProduct = Tag(), sndLob = Tag(), sndCompany = Tag(), lob = NewId()
        Db.Execute("UPDATE ProductionOrder SET ManufacturingDate = '2024-01-10', ExpiryDate = '2025-12-31' WHERE ProductionOrderID = @p0", order)
        ' The company, location and LOB each carry the SND ids the posting uses.
        Db.Execute("INSERT INTO comCompanyMstr (CompanyID, CompanyName, Snd_Com_Id) VALUES (@p0, 'Maker', @p1)", company, sndCompany)
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName, CompanyID, SND_LOC_ID) VALUES (@p0, 'Plant', @p1, @p2)", location, company, sndLocation)
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBNAME, snd_lob_ID) VALUES (@p0, 'Pharma', @p1)", lob, sndLob)
        Dim pack = NewProduct("Pack " & Tag(), "PM")
        ' A fixed ProductTypeID, an SND product id and the LOB for the pack.
        Db.Execute("UPDATE Product SET ProductTypeID = '50CCFEEB-EDBE-11D7-8C65-0008A141D63A', SND_PROD_ID = @p1, LOBID = @p2 WHERE ProductID = @p0", pack, sndProduct, lob)
        ' 12 of the pack, in a lot whose BatchNo is NewLot's 'B1'.
        Dim lot = NewLot(location, pack, NewStore(location), "AR" & Tag(), 12D), transfer = NewId(), stock = NewId(), bsr = NewId()
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate) VALUES (@p0, @p1, @p2, 'PTN', '2024-01-18')", transfer, company, location)
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, ProductionOrderID, Status) VALUES (NEWID(), @p0, @p1, 'Updated')", transfer, order)
        ' A transfer type named 'BSR TRANSFER'.
        Db.Execute("INSERT INTO PTNType (PTNTypeID, Name) VALUES (@p0, 'BSR TRANSFER')", bsr)
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, InQuantity, OutQuantity) VALUES (@p0, @p1, @p2, @p3, 12, 0)", stock, transfer, pack, lot)
        ' The transfer carries all 12 under that type.
        Db.Execute("INSERT INTO PTNData (PTNDataID, PtnTypeID, DocumentID, StockID, ProductID, Quantity) VALUES (NEWID(), @p0, @p1, @p2, @p3, 12)", bsr, transfer, stock, pack)
        ' The SND location's state 'MH' matches the rate row below.
        Snd("INSERT INTO SndHOLocation (LOC_ID, LOC_ACC_ID, COM_ID, LOC_STATE) VALUES (@p0, 'ACC1', @p1, 'MH')", sndLocation, sndCompany)
        ' An SND accounting year that covers the January 2024 dates.
        Snd("INSERT INTO sndhoaccountingyear (Year_ID, year_begin, year_end) VALUES ('2324', '2023-04-01', '2024-03-31')")
        ' A rate for batch 'B1', the BatchNo of the lot.
        Snd("INSERT INTO SndBatchRate (prod_ID, loc_ID, BATCH_ID, STATE_ID, RATE4, MRP, NRP, UED) VALUES (@p0, @p1, 'B1', 'MH', 7, 10, 9, 8)", sndProduct, sndLocation)
        Dim data As New DataSet
        Into(data, Table("Approve", "ProdOrdId")).Rows.Add(order.ToString())
        ' Approving the batch posts its transfer to SND.
        Assert.Equal(" Approved Successfully", approve.UpdateData_New(data))
        ' The SND stock ledger receives 12 for the product at the location.
        Assert.Equal(12D, CDec(Snd("SELECT IN_QTY FROM sndStockLedger WHERE PROD_ID = @p0 AND LOC_ID = @p1", sndProduct, sndLocation).Rows(0)(0)))
        ' One 'TGRN' document is made.
        Assert.Single(Snd("SELECT * FROM SNDDOCUMENT WHERE LOC_ID = @p0 AND DOC_TYPE = 'TGRN'", sndLocation).Rows)
    End Sub

    <Fact>
    Public Sub PostsNothingToSalesStockWhenALaterBatchFails()
        Dim sndLocation = Tag(), sndProduct = Tag(), lob = NewId(), bsr = NewId(), pack = NewProduct("Pack " & Tag(), "PM"), data As New DataSet
        Db.Execute("INSERT INTO comCompanyMstr (CompanyID, CompanyName, Snd_Com_Id) VALUES (@p0, 'Maker', @p1)", company, Tag())
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName, CompanyID, SND_LOC_ID) VALUES (@p0, 'Plant', @p1, @p2)", location, company, sndLocation)
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBNAME, snd_lob_ID) VALUES (@p0, 'Pharma', @p1)", lob, Tag())
        Db.Execute("UPDATE Product SET ProductTypeID = '50CCFEEB-EDBE-11D7-8C65-0008A141D63A', SND_PROD_ID = @p1, LOBID = @p2 WHERE ProductID = @p0", pack, sndProduct, lob)
        Db.Execute("INSERT INTO PTNType (PTNTypeID, Name) VALUES (@p0, 'BSR TRANSFER')", bsr)
        Snd("INSERT INTO SndHOLocation (LOC_ID, LOC_ACC_ID, COM_ID, LOC_STATE) VALUES (@p0, 'ACC1', 'C1', 'MH')", sndLocation)
        Snd("INSERT INTO sndhoaccountingyear (Year_ID, year_begin, year_end) VALUES ('2324', '2023-04-01', '2024-03-31')")
        Snd("INSERT INTO SndBatchRate (prod_ID, loc_ID, BATCH_ID, STATE_ID, RATE4) VALUES (@p0, @p1, 'B1', 'MH', 7)", sndProduct, sndLocation)
        ' Two approval rows go into one "Approve" table.
        Dim approving = Into(data, Table("Approve", "ProdOrdId", "yn", "BatchNo", "BatchSize"))
        ' The second batch's packs have no rate in SND, so its posting fails after the first one's.
        For Each packBatch In {"B1", "B2"}
            Dim order = NewOrder(company, location, plant, product, bom, "BMR", "PrdnEnd"), lot = NewLot(location, pack, NewStore(location), "AR" & Tag(), 12D), transfer = NewId(), stock = NewId()
            ' The lots' BatchNo becomes 'B1' for the first order and 'B2' for the second, and only
            ' 'B1' has a rate.
            Db.Execute("UPDATE ProductAr SET BatchNo = @p1 WHERE ProductArID = @p0", lot, packBatch)
            Db.Execute("UPDATE ProductionOrder SET ManufacturingDate = '2024-01-10', ExpiryDate = '2025-12-31' WHERE ProductionOrderID = @p0", order)
            Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate) VALUES (@p0, @p1, @p2, 'PTN', '2024-01-18')", transfer, company, location)
            Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, ProductionOrderID, Status) VALUES (NEWID(), @p0, @p1, 'Updated')", transfer, order)
            Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, InQuantity, OutQuantity) VALUES (@p0, @p1, @p2, @p3, 12, 0)", stock, transfer, pack, lot)
            Db.Execute("INSERT INTO PTNData (PTNDataID, PtnTypeID, DocumentID, StockID, ProductID, Quantity) VALUES (NEWID(), @p0, @p1, @p2, @p3, 12)", bsr, transfer, stock, pack)
            ' Each row is ticked "Y" with the order's batch number and size "100".
            approving.Rows.Add(order.ToString(), "Y", Db.Query("SELECT BatchNo FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0), "100")
        Next
        ' UpdateData throws ApplicationException on the second batch.
        Assert.Throws(Of ApplicationException)(Function() approve.UpdateData(data))
        ' No SND document exists for the location, so the first batch's posting is undone too.
        Assert.Empty(Snd("SELECT * FROM SNDDOCUMENT WHERE LOC_ID = @p0", sndLocation).Rows)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionReleaseTests
    Private ReadOnly release As New dsProductionRelease
    ''' <summary>
    ''' The year key comes back from NewLocation through ByRef in the same declaration.
    ''' </summary>
    Private ReadOnly company As Guid = NewId(), year As Guid, location As Guid = NewLocation(year)
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    ''' <summary>
    ''' Makes a 'Prdn' order in issue whose stage is declared, 100 planned and 95 equivalent. The
    ''' order comes back through ByRef and the stage row's key is returned.
    ''' </summary>
    Private Function DeclaredStage(ByRef order As Guid) As Guid
        order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn")
        Db.Execute("UPDATE ProductionOrder SET StatusIssue = 'Issue' WHERE ProductionOrderID = @p0", order)
        Dim id = NewId()
        Db.Execute("INSERT INTO ProductionOrderStage (ProductionOrderStageID, ProductionOrderID, BOMStageID, ProductonQuantity, EquivalentQuantity, Status) VALUES (@p0, @p1, @p2, 100, 95, 'Declared')", id, order, stage)
        Return id
    End Function

    ''' <summary>
    ''' Builds the Doc row the release screen takes: document type, location, company, year, login
    ''' and document date 20 Jan 2024, user, and new LOB and currency ids.
    ''' </summary>
    Private Function Form(type As String) As DataSet
        Dim data As New DataSet
        Into(data, Table("Doc", "DocType", "LocationID", "CompanyID", "YearID", "LoginDate", "DocumentDate", "UserName", "LOBID", "CurrencyID")) _
            .Rows.Add(type, location.ToString(), company.ToString(), year.ToString(), #1/20/2024#, #1/20/2024#, "boss", NewId().ToString(), NewId().ToString())
        Return data
    End Function

    <Fact>
    Public Sub ListsDeclaredStagesForRelease()
        Dim order As Guid, stageLine = DeclaredStage(order)
        ' cmdView_Click lists the declared stage line.
        Dim listed = release.cmdView_Click(Form("BMR")).Tables("BMRBatchDetails")
        Assert.Equal(stageLine.ToString(), listed.Rows.Cast(Of DataRow).Single()("ProductionOrderStageID").ToString(), True)
    End Sub

    <Fact>
    Public Sub SendsDeclaredStageToSamplingUnderNewLot()
        Dim order As Guid, stageLine = DeclaredStage(order)
        Dim output = NewProduct("Wet " & Tag(), "SF")
        ' The stage puts out 95 of an "SF" product.
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 95)", stage, output)
        ' A store of a fixed type, where the new WIP lot is expected to go.
        Dim store = NewStore(location, "6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A07")
        Dim data = Form("BMR")
        ' The release sends the stage to 'Sampling' with a sample of 2.
        Into(data, Table("Approve", "ProductionOrderStageID", "ProductionOrderID", "Status", "SampleQty", "BomID", "BomStageID", "StageOrder", "PlantID")) _
            .Rows.Add(stageLine.ToString(), order.ToString(), "Sampling", "2", bom.ToString(), stage.ToString(), "1", plant.ToString())
        Dim errors As String = ""
        release.cmdApprove_Click(data, "", errors, "tester")
        Assert.Equal("Sampling", Db.Query("SELECT Status FROM ProductionOrderStage WHERE ProductionOrderStageID = @p0", stageLine).Rows(0)(0))
        Dim lot = Db.Query("SELECT ArNumber, StoreID FROM ProductArWIP WHERE GRNDocumentID = @p0", stageLine).Rows.Cast(Of DataRow).Single()
        ' "L2024-SF-0001" matches the location prefix 'L', the year 2024 of the dates, the
        ' output's type code 'SF' and serial 0001.
        Assert.Equal("L2024-SF-0001", lot("ArNumber"))
        Assert.Equal(store, lot("StoreID"))
        ' The 2 sample leave WIP with Source 'S'.
        Assert.Equal(2D, CDec(Db.Query("SELECT OutQuantity FROM StockWip WHERE ProductionOrderID = @p0 AND Source = 'S'", order).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ApprovesDeclaredStageTakingItsSampleOnce()
        Dim order As Guid, stageLine = DeclaredStage(order)
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 95)", stage, NewProduct("Wet " & Tag(), "SF"))
        NewStore(location, "6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A07")
        Dim data = Form("BMR")
        Into(data, Table("Approve", "ProductionOrderStageID", "ProductionOrderID", "Status", "SampleQty", "BomID", "BomStageID", "StageOrder", "PlantID")) _
            .Rows.Add(stageLine.ToString(), order.ToString(), "Approved", "2", bom.ToString(), stage.ToString(), "1", plant.ToString())
        Dim errors As String = ""
        ' A direct 'Approved' release of the same stage.
        release.cmdApprove_Click(data, "", errors, "tester")
        Assert.Equal("Approved", Db.Query("SELECT Status FROM ProductionOrderStage WHERE ProductionOrderStageID = @p0", stageLine).Rows(0)(0))
        ' The sample of 2 is taken once: a single 'S' line.
        Assert.Equal(2D, CDec(Db.Query("SELECT OutQuantity FROM StockWip WHERE ProductionOrderID = @p0 AND Source = 'S'", order).Rows.Cast(Of DataRow).Single()(0)))
    End Sub

    <Fact>
    Public Sub ApprovesTransferredPacks()
        Dim pack = NewProduct("Pack " & Tag(), "FG"), store = NewStore(location), stock = NewId()
        ' A lot with nothing approved yet, set to 'New'.
        Dim lot = NewLot(location, pack, store, "AR" & Tag(), 0D)
        Db.Execute("UPDATE ProductAr SET Status = 'New' WHERE ProductArID = @p0", lot)
        ' An unposted stock line of 40 packs, Source 'P'.
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, StoreID, InQuantity, OutQuantity, Source, Status, IsPosted) VALUES (@p0, NEWID(), @p1, @p2, @p3, 40, 0, 'P', 'New', 0)", stock, pack, lot, store)
        Dim data = Form("PTN")
        ' The PTN form approves the 40.
        Into(data, Table("Approve", "StockID", "ProductArID", "Status", "Quantity")).Rows.Add(stock.ToString(), lot.ToString(), "Approved", "40")
        Dim errors As String = ""
        release.cmdApprove_Click(data, "", errors, "tester")
        ' The stock line becomes 'Updated'.
        Assert.Equal("Updated", Db.Query("SELECT Status FROM Stock WHERE StockID = @p0", stock).Rows(0)(0))
        Dim approved = Db.Query("SELECT Status, ApprovedQty FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)
        Assert.Equal("Approved", approved("Status"))
        ' The lot becomes 'Approved' with ApprovedQty 40.
        Assert.Equal(40D, CDec(approved("ApprovedQty")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionHoldTests
    Private ReadOnly holds As New dsProductHold
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId(), store As Guid = NewStore(location)
    ''' <summary>
    ''' One lot of 10 in the store for each test instance.
    ''' </summary>
    Private ReadOnly item As Guid = NewProduct("Item " & Tag()), lot As Guid = NewLot(location, item, store, "AR" & Tag(), 10D)

    ''' <summary>
    ''' Builds the Form row the hold screen's lookups take: location, company, the item's product
    ''' type, an empty LOB, the item and the store.
    ''' </summary>
    Private Function Lookup() As DataSet
        Dim data As New DataSet
        Into(data, Table("Form", "LocationID", "Companyid", "ProductTypeID", "LobID", "ProductID", "StoreID")) _
            .Rows.Add(location.ToString(), company.ToString(), Db.Query("SELECT ProductTypeID FROM Product WHERE ProductID = @p0", item).Rows(0)(0).ToString(), "", item.ToString(), store.ToString())
        Return data
    End Function

    <Fact>
    Public Sub ListsProductsStoresAndLotsThenHoldsALot()
        ' Each lookup finds the single store, product and available lot.
        Assert.Single(holds.frmProductHold_Load(Lookup()).Tables("Store").Rows)
        Assert.Single(holds.cmdGetProduct_Click(Lookup()).Tables("product").Rows)
        Assert.Single(holds.fillStore(Lookup()).Tables("Store").Rows)
        Assert.Single(holds.cmdView_Click(Lookup()).Tables("Available").Rows)
        Dim data As New DataSet
        ' HOLD True marks the lot for holding.
        Into(data, Table("Hold", "HOLD", "productarid")).Rows.Add(True, lot.ToString())
        holds.CmdHoldRelease_Click(data)
        Dim view = holds.cmdView_Click(Lookup())
        ' The held lot leaves Available and shows in Hold.
        Assert.Empty(view.Tables("Available").Rows)
        Assert.Equal(lot.ToString(), view.Tables("Hold").Rows.Cast(Of DataRow).Single()("productarid").ToString(), True)
    End Sub

    <Fact>
    Public Sub HoldsPartOfALotThenReleasesIt()
        ' Sends one hold or release of part of the lot. sender names the button, "CmdHold" or
        ' "CmdRelease", and Cost is quantity × 2, the lot's rate.
        Dim hold = Function(sender As String, quantity As Decimal)
                       Dim data As New DataSet
                       Into(data, Table("HoldRelease", "productid", "StandardID", "productarid", "Storeid", "LocationID", "Sender", "HoldRelease", "Cost")) _
                           .Rows.Add(item.ToString(), DBNull.Value, lot.ToString(), store.ToString(), location.ToString(), sender, quantity, quantity * 2)
                       ' Adds a BHLD document row, and a PreparedBy column whose expression is the
                       ' literal 'tester', so every row reads 'tester'.
                       DocumentRow(data, company, location, "BHLD").Table.Columns.Add("PreparedBy", GetType(String), "'tester'")
                       Return holds.CmdHoldRelease_Click_Qty(data)
                   End Function
        hold("CmdHold", 4D)
        ' 4 are shown held.
        Assert.Equal(4D, CDec(holds.cmdView_Click_Qty(Lookup()).Tables("Hold").Rows.Cast(Of DataRow).Single()("Qty")))
        hold("CmdRelease", 3D)
        ' Releasing 3 leaves HoldQty 4 − 3 = 1.
        Assert.Equal(1D, CDec(Db.Query("SELECT HoldQty FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
        ' The Source 'H' out lines still total 4, so the release adds no out quantity.
        Assert.Equal(4D, CDec(Db.Query("SELECT SUM(OutQuantity) FROM Stock WHERE ProductArID = @p0 AND Source = 'H'", lot).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub PostsHeldQuantityToSalesStockUnlessTheBatchHasNoRate()
        ' The lot's AR number is used as BATCH_ID in SND.
        Dim sndLocation = Tag(), sndProduct = Tag(), ar = Db.Query("SELECT ArNumber FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0).ToString()
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName, SND_LOC_ID) VALUES (@p0, 'Depot', @p1)", location, sndLocation)
        Db.Execute("UPDATE Product SET SND_PROD_ID = @p1 WHERE ProductID = @p0", item, sndProduct)
        ' Manufacturing and expiry dates for the lot.
        Db.Execute("UPDATE ProductAr SET MfgDate = '2023-12-01', ExpiryDate = '2025-11-30' WHERE ProductArID = @p0", lot)
        Snd("INSERT INTO SndHOLocation (LOC_ID, LOC_ACC_ID, COM_ID, LOC_STATE) VALUES (@p0, 'ACC1', 'C1', 'MH')", sndLocation)
        Snd("INSERT INTO sndhoaccountingyear (Year_ID, year_begin, year_end) VALUES ('2324', '2023-04-01', '2024-03-31')")
        ' Sends 4 of the lot to SND, dated 20 Jan 2024.
        Dim transfer = Function()
                           Dim data As New DataSet
                           Into(data, Table("HoldRelease", "ProductID", "ProductArID", "locationID", "DOC_DATE", "Arnumber", "HoldRelease")) _
                               .Rows.Add(item.ToString(), lot.ToString(), location.ToString(), #1/20/2024#, ar, 4)
                           Return holds.CmdsndTransfer_Click_Qty(data)
                       End Function
        ' With no batch rate in SND, the transfer is refused with a message.
        Assert.Equal("Please define Batch Rate in SND", transfer())
        ' A rate keyed on the lot's AR number.
        Snd("INSERT INTO SndBatchRate (prod_ID, loc_ID, BATCH_ID, STATE_ID, RATE4, MRP, NRP, UED) VALUES (@p0, @p1, @p2, 'MH', 7, 10, 9, 8)", sndProduct, sndLocation, ar)
        transfer()
        ' With the rate in place, 4 enter the SND ledger.
        Assert.Equal(4D, CDec(Snd("SELECT IN_QTY FROM sndStockLedger WHERE PROD_ID = @p0 AND LOC_ID = @p1", sndProduct, sndLocation).Rows(0)(0)))
        ' One 'TGRN' document is made for the location.
        Assert.Single(Snd("SELECT * FROM SNDDOCUMENT WHERE LOC_ID = @p0 AND DOC_TYPE = 'TGRN'", sndLocation).Rows)
    End Sub

    ''' <summary>The SND transfer rows of a release of 4 of each lot, SND given the location and a rate for each lot under the SND product id given for it (none for Nothing).</summary>
    Private Function SndRelease(lots() As Guid, sndIds() As String) As DataSet
        ' A new SND location for the test, and the table of release rows.
        Dim sndLocation = Tag(), data As New DataSet, rows = Into(data, Table("HoldRelease", "ProductID", "ProductArID", "locationID", "DOC_DATE", "Arnumber", "HoldRelease"))
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName, SND_LOC_ID) VALUES (@p0, 'Depot', @p1)", location, sndLocation)
        Snd("INSERT INTO SndHOLocation (LOC_ID, LOC_ACC_ID, COM_ID, LOC_STATE) VALUES (@p0, 'ACC1', 'C1', 'MH')", sndLocation)
        Snd("INSERT INTO sndhoaccountingyear (Year_ID, year_begin, year_end) VALUES ('2324', '2023-04-01', '2024-03-31')")
        For i = 0 To lots.Length - 1
            Dim held = Db.Query("SELECT ProductID, ArNumber FROM ProductAr WHERE ProductArID = @p0", lots(i)).Rows(0)
            Db.Execute("UPDATE ProductAr SET MfgDate = '2023-12-01', ExpiryDate = '2025-11-30' WHERE ProductArID = @p0", lots(i))
            ' Nothing in sndIds leaves that lot without a rate row.
            If sndIds(i) IsNot Nothing Then Snd("INSERT INTO SndBatchRate (prod_ID, loc_ID, BATCH_ID, STATE_ID, RATE4) VALUES (@p0, @p1, @p2, 'MH', 7)", sndIds(i), sndLocation, held("ArNumber"))
            ' Each release row sends 4 of the lot.
            rows.Rows.Add(held("ProductID").ToString(), lots(i).ToString(), location.ToString(), #1/20/2024#, held("ArNumber"), 4)
        Next
        Return data
    End Function

    <Fact>
    Public Sub PostsNothingToSalesStockWhenALaterBatchHasNoRate()
        ' A second lot of the same item, which gets no rate.
        Dim sndProduct = Tag(), unrated = NewLot(location, item, store, "AR" & Tag(), 10D)
        Db.Execute("UPDATE Product SET SND_PROD_ID = @p1 WHERE ProductID = @p0", item, sndProduct)
        ' The missing rate of the second lot refuses the whole transfer.
        Assert.Equal("Please define Batch Rate in SND", holds.CmdsndTransfer_Click_Qty(SndRelease({lot, unrated}, {sndProduct, Nothing})))
        ' Nothing of the first lot reaches the ledger either.
        Assert.Empty(Snd("SELECT * FROM sndStockLedger WHERE PROD_ID = @p0", sndProduct).Rows)
    End Sub

    <Fact>
    Public Sub PostsTwoProductsNewToSalesStockUnderIdsOfTheirOwn()
        ' A product new to SND takes the id after the highest one there.
        Dim last = Snd("SELECT PROD_ID FROM SndHoProduct").AsEnumerable().Select(Function(r) CLng(r(0))).DefaultIfEmpty(0).Max()
        ' The two new ids are the next numbers after the highest PROD_ID (0 if there is none),
        ' written as 18-digit zero-padded text.
        Dim ids = {(last + 1).ToString("D18"), (last + 2).ToString("D18")}
        ' Two lots of two different products: the class's item and a new one.
        holds.CmdsndTransfer_Click_Qty(SndRelease({lot, NewLot(location, NewProduct("Item " & Tag()), store, "AR" & Tag(), 10D)}, ids))
        ' Each product has a ledger line under its own new id.
        Assert.Equal(2, Snd("SELECT * FROM sndStockLedger WHERE PROD_ID IN (@p0, @p1)", ids(0), ids(1)).Rows.Count)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionChangePharmaTests
    Private ReadOnly change As New dsChangePharma

    <Fact>
    Public Sub MovesLotQuantityToNewPharmaGroup()
        Dim company = NewId(), location = NewId(), store = NewStore(location), item = NewProduct("Item " & Tag())
        Dim lot = NewLot(location, item, store, "AR" & Tag(), 10D, 3D)
        ' A pharma group code under a fixed code type.
        Dim group = NewCode("IP " & Tag(), New Guid("C1DA23E5-0C94-11D6-B36F-0050BA899FDD"))
        Assert.Single(change.FillCombo(location.ToString()).Tables("Item").Rows)
        Assert.Single(change.FillArNumber(item.ToString(), location.ToString(), store.ToString()).Tables(0).Rows)
        ' FillStandardCombo lists the group by its CodeID.
        Assert.Single(change.FillStandardCombo("").Tables(0).Select("CodeID = '" & group.ToString() & "'"))
        Dim data As New DataSet
        Dim document = DocumentRow(data, company, location, "CPG")
        data.Tables("Document").Columns.Add("UserName")
        document("UserName") = "tester"
        ' Moves 4 of the 10 at rate 3 to the new group, from one container.
        Into(data, Table("Data", "ChangeType", "StoreID", "ProductID", "ProductArID", "AVlQty", "NoOfCont", "NewPharmaID", "TransferQty", "StandardID", "LandedRate")) _
            .Rows.Add("CPG", store.ToString(), item.ToString(), lot.ToString(), 10, 1, group.ToString(), 4, DBNull.Value, 3)
        ' The location is new, so the document gets number 1.
        Assert.Equal("Data Of Document Number 1 Is Successfully Saved.", change.InsertData(data, "tester"))
        ' 4 leave the lot.
        Assert.Equal(4D, CDec(Db.Query("SELECT OutQuantity FROM Stock WHERE ProductArID = @p0", lot).Rows(0)(0)))
        ' The new group's line costs 4 × 3 = 12.
        Assert.Equal(12D, CDec(Db.Query("SELECT Cost FROM Stock WHERE StandardID = @p0", group).Rows(0)(0)))
        ' GetDetails lists the move with TransferQty 4.
        Dim listed = change.GetDetails(company.ToString(), "CPG", location.ToString()).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(4D, CDec(listed("TransferQty")))
    End Sub

    <Fact>
    Public Sub OldSaveMovesLotQuantityToNewLotUnderGivenArNumber()
        Dim company = NewId(), location = NewId(), store = NewStore(location), item = NewProduct("Item " & Tag()), oldAr = "AR" & Tag(), newAr = "NA" & Tag()
        Dim lot = NewLot(location, item, store, oldAr, 10D, 3D)
        Dim group = NewCode("IP " & Tag(), New Guid("C1DA23E5-0C94-11D6-B36F-0050BA899FDD"))
        Dim data As New DataSet
        Dim document = DocumentRow(data, company, location, "CPG")
        data.Tables("Document").Columns.AddRange({New DataColumn("UserName"), New DataColumn("LoginDate")})
        document("UserName") = "tester"
        document("LoginDate") = #1/15/2024#
        ' The old save also takes the new AR number, the old AR number, a sampling quantity and
        ' the AR and approval dates.
        Into(data, Table("Data", "ChangeType", "StoreID", "ProductID", "ProductArID", "AVlQty", "NoOfCont", "NewPharmaID", "TransferQty", "StandardID", "LandedRate", "NewArNumber", "OldArNo", "SamplingQty", "ArDate", "ApprovedDate")) _
            .Rows.Add("CPG", store.ToString(), item.ToString(), lot.ToString(), 10, 1, group.ToString(), 4, NewCode("BP " & Tag()).ToString(), 3, newAr, oldAr, 0, #1/2/2024#, #1/2/2024#)
        Assert.Equal("Data Of Document Number 1 Is Successfully Saved.", change.InsertDataOld(data, "tester"))
        ' The new lot carries the old AR number as OldArNumber.
        Assert.Equal(oldAr, Db.Query("SELECT OldArNumber FROM ProductAr WHERE ArNumber = @p0", newAr).Rows(0)(0))
        ' 4 leave the original lot.
        Assert.Equal(4D, CDec(Db.Query("SELECT OutQuantity FROM Stock WHERE ProductArID = @p0", lot).Rows(0)(0)))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBprProposeTests
    Private ReadOnly propose As New dsBPRPropose
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)
    ''' <summary>
    ''' An "FG" pack with its own BOM at the plant. NewBom fills packStage.
    ''' </summary>
    Private ReadOnly pack As Guid = NewProduct("Pack " & Tag(), "FG")
    Private packStage As Guid
    Private ReadOnly packBom As Guid = NewBom(plant, pack, packStage)

    ''' <summary>
    ''' Builds a BPR header with user and DocumentNumber columns, and one Pack row proposing the
    ''' given number of packs of the pack under packBom for the order. ProductionOrderProductID is
    ''' empty for a new line.
    ''' </summary>
    Private Function Proposal(order As Guid, packs As String) As DataSet
        Dim data As New DataSet
        Dim document = DocumentRow(data, company, location, "BPR")
        data.Tables("Document").Columns.AddRange({New DataColumn("UserID"), New DataColumn("DocumentNumber")})
        document("UserID") = "tester"
        Into(data, Table("Pack", "ID", "ProductionOrderID", "ProductionOrderProductID", "PackID", "BomID", "NoOfPacks", "Remarks", "Status")) _
            .Rows.Add(order.ToString(), order.ToString(), "", pack.ToString(), packBom.ToString(), packs, "first", "New")
        Return data
    End Function

    <Fact>
    Public Sub ProposesPackingOfABatchEditsAndRecallsIt()
        ' The order has 'Approved' in both statuses, which is what Fillbatch lists.
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Approved")
        Assert.Equal(order.ToString(), propose.Fillbatch(location.ToString()).Tables("Batch").Rows.Cast(Of DataRow).Single()("ProductionOrderID").ToString(), True)
        Assert.Single(propose.FillCombo(location.ToString()).Tables("Plant").Rows)
        ' FillBomNPack returns two BOMProd rows for the product at the plant.
        Assert.Equal(2, propose.FillBomNPack(product.ToString(), plant.ToString()).Tables("BOMProd").Rows.Count)
        Dim errors As String = ""
        ' The location is new, so the proposal gets document number 1.
        Assert.Equal("Document No.  1 Inserted Successfully", propose.InsertData(Proposal(order, "40"), "", errors))
        Dim listed = propose.OpenBPR(company.ToString(), location.ToString(), "", "").Tables("Document").Rows.Cast(Of DataRow).Single()
        Dim document = listed("DocumentID").ToString()
        ' The new pack line reads status 'New'.
        Assert.Equal("New", propose.Status(pack.ToString(), packBom.ToString(), order.ToString()))
        ' The proposed line plans 40.
        Assert.Equal(40D, CDec(propose.openBPRData(company.ToString(), location.ToString(), document).Tables("Details").Rows.Cast(Of DataRow).Single()("PlanQuantity")))
        Dim edit = Proposal(order, "60")
        ' The edit carries document number "1".
        edit.Tables("Document").Rows(0)("DocumentNumber") = "1"
        ' For the edit, ProductionOrderProductID holds the document id from the list.
        edit.Tables("Pack").Rows(0)("ProductionOrderProductID") = document
        Assert.Equal("Document No.  1 Updated Successfully", propose.UpdateData(edit, "", "", errors))
        ' The line now plans 60.
        Assert.Equal(60D, CDec(Db.Query("SELECT PlanQuantity FROM ProductionOrderProduct WHERE DocumentID = @p0", document).Rows(0)(0)))
        Assert.Equal("BPR has been recalled sucessfully Successfully", propose.RecallBmr(document, "", #1/20/2024#))
        ' After the recall the pack line reads 'Rcll'.
        Assert.Equal("Rcll", propose.Status(pack.ToString(), packBom.ToString(), order.ToString()))
    End Sub

    <Fact>
    Public Sub ExplodesPackingBomForProposedPacks()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Approved"), carton = NewProduct("Carton " & Tag(), "PM")
        ' The carton has RoundOffValue 0.
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, RoundOffValue) VALUES (NEWID(), @p0, 0)", carton)
        ' 2 cartons per pack stage run.
        AddInput(packStage, carton, 2D)
        ' Each pack stage run puts out 10 packs.
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 10)", packStage, pack)
        Dim errors As String = ""
        propose.InsertData(Proposal(order, "45"), "", errors)
        Dim needs = propose.BPRReview(location.ToString(), company.ToString(), "'" & order.ToString() & "'").Tables("BOMPM").Rows.Cast(Of DataRow).Single()
        Assert.Equal(carton.ToString(), needs("ItemID").ToString(), True)
        ' 45 packs / 10 × 2 = 9 cartons.
        Assert.Equal(9D, CDec(needs("Quantity")))
        ' The batch made 100, with 95 equivalent and 5 sampled.
        Db.Execute("INSERT INTO ProductionOrderStage (ProductionOrderStageID, ProductionOrderID, BOMStageID, ProductonQuantity, EquivalentQuantity, SampleQty) VALUES (NEWID(), @p0, @p1, 100, 95, 5)", order, stage)
        ' TotalQty is 90: the 95 less the 5 sample.
        Assert.Equal(90D, CDec(propose.cmdViewClick(company.ToString(), location.ToString(), order.ToString()).Tables("BMR").Rows.Cast(Of DataRow).Single()("TotalQty")))
    End Sub

    <Fact>
    Public Sub ProposesEveryPackLineOfTheBatch()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Approved"), other = NewProduct("Pack " & Tag(), "FG")
        Dim data = Proposal(order, "40")
        ' A second pack line of another product in the same proposal.
        data.Tables("Pack").Rows.Add(order.ToString(), order.ToString(), "", other.ToString(), packBom.ToString(), "20", "second", "New")
        Dim errors As String = ""
        propose.InsertData(data, "", errors)
        ' Both lines are saved and listed.
        Assert.Equal(2, propose.OpenBPR(company.ToString(), location.ToString(), "", "").Tables("Document").Rows.Count)
    End Sub

    <Fact>
    Public Sub GivesNoStatusForAPackNotProposed()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Approved")
        Assert.Equal("", propose.Status(pack.ToString(), packBom.ToString(), order.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBprApproveTests
    ''' <summary>
    ''' The page comes from BprApprove and is typed Object. The calls on approve bind at run time,
    ''' which needs Option Strict off.
    ''' </summary>
    Private ReadOnly approve As Object = BprApprove()
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)
    Private ReadOnly pack As Guid = NewProduct("Pack " & Tag(), "FG")
    Private packStage As Guid
    Private ReadOnly packBom As Guid = NewBom(plant, pack, packStage)

    ''' <summary>A produced batch (100 of the bulk in WIP at its last stage) and a packing line of it.</summary>
    Private Function PackingLine(packs As Integer, ByRef order As Guid) As Guid
        order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn")
        ' StatusIssue 'Approved', while production stays 'Prdn'.
        Db.Execute("UPDATE ProductionOrder SET StatusIssue = 'Approved' WHERE ProductionOrderID = @p0", order)
        ' Pack size 2.
        Db.Execute("INSERT INTO ProductPack (ProductPackID, SemiProductID, ProductID, PackSize) VALUES (NEWID(), @p0, @p1, 2)", product, pack)
        ' 100 of the bulk sits in WIP at the order's stage, Source 'P'.
        Db.Execute("INSERT INTO StockWip (StockWipID, DocumentID, PlantID, ProductionOrderID, BomStageID, ProductID, Source, InQuantity, OutQuantity, Status) VALUES (NEWID(), NEWID(), @p0, @p1, @p2, @p3, 'P', 100, 0, 'Updated')", plant, order, stage, product)
        Dim document = NewId(), line = NewId()
        ' A BPR document with number 4, which the refusal message names.
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber) VALUES (@p0, @p1, @p2, 'BPR', '2024-01-15', 4, '4')", document, company, location)
        ' The packing line is 'New' with the given number of packs.
        Db.Execute("INSERT INTO ProductionOrderProduct (ProductionOrderProductID, ProductionOrderID, ProductID, BomId, PlanQuantity, Status, DocumentID) VALUES (@p0, @p1, @p2, @p3, @p4, 'New', @p5)", line, order, pack, packBom, packs, document)
        Return line
    End Function

    <Fact>
    Public Sub ApprovesPackingMovingBulkFromBatchToPacking()
        Dim order As Guid, line = PackingLine(40, order)
        Dim listed As DataSet = approve.GetData("", company.ToString(), location.ToString(), #1/20/2024#)
        ' The line is listed; Select matches the id in upper case.
        Assert.Single(listed.Tables("ProductionProduct").Select("ProductionorderproductID = '" & line.ToString().ToUpper() & "'"))
        ' 40 × 2 = 80 fits in the 100 made, so the line is "Validated".
        Assert.Equal("Validated", approve.ValidateApprovalofBPR("'" & line.ToString() & "'"))
        Dim data As New DataSet
        ' The approval row holds display values for the report.
        Into(data, Table("BPRApprove", "WorkOrderNO", "SFGNAME", "FGNAME", "BatchNo", "PlanQuantity")).Rows.Add("7", "Semi", "Pack", "B1", "40")
        Dim errors As String = ""
        Assert.Equal("BPR Approve Sucessfully", approve.ApproveBPR(data, #1/20/2024#, "'" & line.ToString() & "'", "", errors))
        ' The line becomes 'Approved'.
        Assert.Equal("Approved", Db.Query("SELECT Status FROM ProductionOrderProduct WHERE ProductionOrderProductID = @p0", line).Rows(0)(0))
        ' 40 packs × 2 = 80 of the bulk leave the batch stage.
        Assert.Equal(80D, CDec(Db.Query("SELECT OutQuantity FROM StockWip WHERE ProductionOrderID = @p0 AND BomStageID = @p1 AND OutQuantity > 0", order, stage).Rows(0)(0)))
        ' The same 80 enter the pack stage.
        Assert.Equal(80D, CDec(Db.Query("SELECT InQuantity FROM StockWip WHERE ProductionOrderID = @p0 AND BomStageID = @p1", order, packStage).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RefusesPackingMoreThanTheBatchMade()
        Dim order As Guid, line = PackingLine(60, order)
        ' 60 × 2 = 120 exceeds the 100 made. The message names document 4 and the 100 available.
        Assert.StartsWith("Please check the StockWIP of 4 Available Qty is 100", approve.ValidateApprovalofBPR("'" & line.ToString() & "'"))
    End Sub

    <Fact>
    Public Sub ExplodesPackingLinesLessWhatWasIssued()
        Dim order As Guid, line = PackingLine(45, order), carton = NewProduct("Carton " & Tag(), "PM")
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, RoundOffValue) VALUES (NEWID(), @p0, 0)", carton)
        AddInput(packStage, carton, 2D)
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 10)", packStage, pack)
        ' A lot of 50 cartons in a plant store.
        Dim lot = NewLot(location, carton, NewStore(location, PlantStore), "AR" & Tag(), 50D)
        Dim filter = "'" & line.ToString() & "'"
        Dim exploded As DataSet = approve.ExplodeBom("", location.ToString(), #1/20/2024#, filter)
        ' 45 / 10 × 2 = 9 cartons allocated.
        Assert.Equal(9D, CDec(exploded.Tables("BMRAllocation").Rows.Cast(Of DataRow).Single()("AllocatedQty")))
        ' 4 cartons already issued, recorded against the line's order and document.
        Db.Execute("INSERT INTO ProductionOrderAllocation (ProductionOrderAllocationID, ProductionOrderID, ProductID, ProductArID, AllocatedQuantity, IssuedQty, Status, DocumentID) " &
                   "SELECT NEWID(), ProductionOrderID, @p1, @p2, 4, 4, 'Issue', DocumentID FROM ProductionOrderProduct WHERE ProductionOrderProductID = @p0", line, carton, lot)
        ' A new page's ExplodeBomPM gives what is still needed: 9 − 4 = 5.
        Dim outstanding As DataSet = BprApprove().ExplodeBomPM("", location.ToString(), #1/20/2024#, filter)
        Assert.Equal(5D, CDec(outstanding.Tables("BMRAllocation").Rows.Cast(Of DataRow).Single()("AllocatedQty")))
    End Sub

    <Fact>
    Public Sub IssueScreenExplodesPackingLinesAndLoadsLots()
        Dim order As Guid, line = PackingLine(45, order), carton = NewProduct("Carton " & Tag(), "PM")
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, RoundOffValue) VALUES (NEWID(), @p0, 0)", carton)
        AddInput(packStage, carton, 2D)
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 10)", packStage, pack)
        Dim lot = NewLot(location, carton, NewStore(location, PlantStore), "AR" & Tag(), 50D)
        Dim issue As New dsBMRIssue
        ' The issue screen explodes the packing line by its quoted id.
        Dim exploded = issue.ExplodeBomPM(location.ToString(), company.ToString(), "'" & line.ToString() & "'")
        Assert.Equal(9D, CDec(exploded.Tables("BMRAllocation").Rows.Cast(Of DataRow).Single()("AllocatedQty")))
        Using connection = New DataBaseAccessSystem().dbConnection()
            ' CopyProductArToTemp fills table ProductAr in the DataSet ExplodeBomPM returned, so
            ' the lot is found in exploded afterwards.
            issue.CopyProductArToTemp(location.ToString(), connection)
        End Using
        Assert.Single(exploded.Tables("ProductAr").Select("ProductArID = '" & lot.ToString().ToUpper() & "'"))
    End Sub

    <Fact>
    Public Sub AllocatesAlternateCartonWhenTheMainOneIsOutOfStock()
        Dim order As Guid, line = PackingLine(45, order), carton = NewProduct("Carton " & Tag(), "PM"), alternate = NewProduct("Alt " & Tag(), "PM")
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, RoundOffValue) VALUES (NEWID(), @p0, 0)", carton)
        Dim input = AddInput(packStage, carton, 2D)
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 10)", packStage, pack)
        ' An alternate carton with priority 1 and 2 per run.
        Db.Execute("INSERT INTO BOMStageAlternateProduct (BOMStageAlternateProductID, BOMStageProductID, ProductID, Quantity, Priority) VALUES (NEWID(), @p0, @p1, 2, 1)", input, alternate)
        Dim lot = NewLot(location, alternate, NewStore(location, PlantStore), "AR" & Tag(), 50D), expired = NewLot(location, alternate, NewStore(location, PlantStore), "AR" & Tag(), 50D)
        ' One alternate lot is valid until 2030. The other expired on 1 Jan 2024, before the 20
        ' Jan login.
        Db.Execute("UPDATE ProductAr SET ExpiryDate = CASE WHEN ProductArID = @p0 THEN '2030-01-31' ELSE '2024-01-01' END WHERE ProductArID IN (@p0, @p1)", lot, expired)
        Dim exploded As DataSet = approve.ExplodeBom("", location.ToString(), #1/20/2024#, "'" & line.ToString() & "'")
        Dim allocated = exploded.Tables("BMRAllocation").Rows.Cast(Of DataRow).Single()
        ' The valid alternate lot gives all 9.
        Assert.Equal(lot.ToString(), allocated("ProductArID").ToString(), True)
        Assert.Equal(9D, CDec(allocated("AllocatedQty")))
        ' The expired lot is logged.
        Assert.Equal(expired.ToString(), exploded.Tables("BMRAllocationLog").Rows.Cast(Of DataRow).Single()("ProductArID").ToString(), True)
    End Sub

    <Fact>
    Public Sub AllocatesLotsReservedForThePackFirst()
        Dim order As Guid, line = PackingLine(45, order), carton = NewProduct("Carton " & Tag(), "PM"), alternate = NewProduct("Alt " & Tag(), "PM")
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, RoundOffValue) VALUES (NEWID(), @p0, 0)", carton)
        Dim input = AddInput(packStage, carton, 2D)
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 10)", packStage, pack)
        Db.Execute("INSERT INTO BOMStageAlternateProduct (BOMStageAlternateProductID, BOMStageProductID, ProductID, Quantity, Priority) VALUES (NEWID(), @p0, @p1, 2, 1)", input, alternate)
        Dim store = NewStore(location, PlantStore), lot = NewLot(location, carton, store, "AR" & Tag(), 50D), altLot = NewLot(location, alternate, store, "AR" & Tag(), 50D)
        ' A lot of the item is reserved for the pack, a lot of its alternate for the item.
        For Each reserved In {New With {.Lot = lot, .Qty = 5D, .For = pack}, New With {.Lot = altLot, .Qty = 3D, .For = carton}}
            Reserve(reserved.Lot, reserved.For, reserved.Qty)
        Next
        Dim exploded As DataSet = approve.ExplodeBom("", location.ToString(), #1/20/2024#, "'" & line.ToString() & "'")
        Dim allocated = exploded.Tables("BMRAllocation").AsEnumerable().Select(Function(r) r("ProductArID").ToString().ToLower() & "=" & CDec(r("AllocatedQty")).ToString("0")).ToArray()
        ' The need of 9 takes 5 from the carton lot reserved for the pack, then 3 from the
        ' alternate lot reserved for the carton, then 1 more unreserved from the carton lot.
        Assert.Equal({lot.ToString() & "=5", altLot.ToString() & "=3", lot.ToString() & "=1"}, allocated)
    End Sub

    <Fact>
    Public Sub ScalesNeedOfALotWithLodButNoAssay()
        Dim order As Guid, line = PackingLine(45, order), carton = NewProduct("Carton " & Tag(), "PM"), lod = NewId()
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, RoundOffValue) VALUES (NEWID(), @p0, 0)", carton)
        ' The carton line asks for QC-based calculation.
        Db.Execute("UPDATE BOMStageProduct SET IsReqQCCal = 1 WHERE BOMStageProductID = @p0", AddInput(packStage, carton, 2D))
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 10)", packStage, pack)
        Dim lot = NewLot(location, carton, NewStore(location, PlantStore), "AR" & Tag(), 50D)
        ' A QC parameter with code 'LOD'.
        Db.Execute("INSERT INTO Parameter (ParameterID, Code, Name) VALUES (@p0, 'LOD', 'Loss on drying')", lod)
        ' The lot has 2 for it and no assay value.
        Db.Execute("INSERT INTO ProductArQCParameterValue (ProductArQCParameterValueID, ProductArID, ProductQCParameterID, QCParameterValue) VALUES (NEWID(), @p0, @p1, 2)", lot, lod)
        Dim exploded As DataSet = approve.ExplodeBom("", location.ToString(), #1/20/2024#, "'" & line.ToString() & "'")
        ' 9.18 equals the 9 cartons raised by 2 percent, 9 × 1.02.
        Assert.Equal(9.18D, CDec(exploded.Tables("BMRAllocation").Rows.Cast(Of DataRow).Single()("AllocatedQty")))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBprIssueTests
    Private ReadOnly issue As New dsBPRIssue
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)
    Private ReadOnly pack As Guid = NewProduct("Pack " & Tag(), "FG")
    Private packStage As Guid
    Private ReadOnly packBom As Guid = NewBom(plant, pack, packStage)

    <Fact>
    Public Sub AllocatesAndIssuesCartonsForApprovedPacking()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn"), carton = NewProduct("Carton " & Tag(), "PM")
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, RoundOffValue) VALUES (NEWID(), @p0, 0)", carton)
        AddInput(packStage, carton, 2D)
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 10)", packStage, pack)
        Dim lot = NewLot(location, carton, NewStore(location), "AR" & Tag(), 50D)
        Dim document = NewId()
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber) VALUES (@p0, @p1, @p2, 'BPR', '2024-01-15', 4, '4')", document, company, location)
        ' The approved packing line of 45 under BPR document 4.
        Db.Execute("INSERT INTO ProductionOrderProduct (ProductionOrderProductID, ProductionOrderID, ProductID, BomId, PlanQuantity, Status, DocumentID) VALUES (NEWID(), @p0, @p1, @p2, 45, 'Approved', @p3)", order, pack, packBom, document)
        ' Every GetData row carries BPR_NO "4".
        Assert.Equal({"4"}, issue.GetData(company.ToString(), location.ToString(), "").Tables("Data").AsEnumerable().Select(Function(r) r("BPR_NO").ToString()).Distinct())
        Assert.Single(issue.GetData(company.ToString(), location.ToString(), "").Tables("Data").Rows)
        ' The one allocation takes 9 from the lot.
        Dim allocation = issue.ExplodeBomPM(location.ToString(), company.ToString(), "'" & order.ToString() & "'").Tables("BMRAllocation").Rows.Cast(Of DataRow).Single()
        Assert.Equal(lot.ToString(), allocation("ProductArID").ToString(), True)
        Assert.Equal(9D, CDec(allocation("AllocatedQty")))
        Dim data As New DataSet
        Into(data, Table("Document", "UserName", "LoginDate")).Rows.Add("storeman", #1/20/2024#)
        ' The issue row: type "PM", the AR number and store from the allocation, and 9 at rate 2
        ' into the pack stage.
        Into(data, Table("Product", "IsType", "ArNo", "ProductArID", "Qty", "DocumentID", "ItemID", "PharmaGrpNo", "StoreID", "LandedRate", "PlantID", "ProductionOrderID", "StageID", "ProductPackID")) _
            .Rows.Add("PM", allocation("ArNumber"), lot.ToString(), "9", document.ToString(), carton.ToString(), "", allocation("StoreID"), "2", plant.ToString(), order.ToString(), packStage.ToString(), pack.ToString())
        Dim errors As String = ""
        Assert.Equal("Data Updated Successfully", issue.UpdateData(data, location.ToString(), "", errors))
        ' The lot's AllocatedQty ends at 9.
        Assert.Equal(9D, CDec(Db.Query("SELECT AllocatedQty FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
        ' The issue costs 9 × 2 = 18, Source 'I'.
        Assert.Equal(18D, CDec(Db.Query("SELECT Cost FROM Stock WHERE ProductArID = @p0 AND Source = 'I'", lot).Rows(0)(0)))
        ' 9 enter WIP for the order.
        Assert.Equal(9D, CDec(Db.Query("SELECT InQuantity FROM StockWip WHERE ProductionOrderID = @p0 AND ProductArID = @p1", order, lot).Rows(0)(0)))
        issue.UpdateIssueStat("'" & order.ToString() & "'")
        ' UpdateIssueStat with the quoted order id sets 'IssueEnd'.
        Assert.Equal("IssueEnd", Db.Query("SELECT StatusIssue FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
        ' The fully issued allocation is no longer listed.
        Assert.Empty(issue.GetAllocData("'" & order.ToString() & "'").Tables("Allocation").Rows)
        Db.Execute("UPDATE ProductionOrderAllocation SET IssuedQty = 5 WHERE ProductionOrderID = @p0", order)
        ' Lowering IssuedQty to 5 lists the allocation again, showing 5.
        Assert.Equal(5D, CDec(issue.GetAllocData("'" & order.ToString() & "'").Tables("Allocation").Rows.Cast(Of DataRow).Single()("IssuedQty")))
    End Sub

    ''' <summary>An approved packing of 45 (9 cartons a BOM line) whose cartons lie in two lots: 4.1234 expiring first, then 50 (or secondQty).</summary>
    Private Function CartonNeeds(ByRef first As Guid, ByRef second As Guid, Optional secondQty As Decimal = 50D, Optional lines As Integer = 1) As Guid
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn"), carton = NewProduct("Carton " & Tag(), "PM"), store = NewStore(location), document = NewId()
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, RoundOffValue) VALUES (NEWID(), @p0, 0)", carton)
        ' Adds one BOM line of 2 cartons for each of lines, each needing 9 for 45 packs.
        For n = 1 To lines
            AddInput(packStage, carton, 2D)
        Next
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity) VALUES (NEWID(), @p0, @p1, 'Output', 10)", packStage, pack)
        ' The first lot holds 4.1234 and expires first. The second holds secondQty and expires a
        ' year later.
        first = NewLot(location, carton, store, "AR" & Tag(), 4.1234D)
        second = NewLot(location, carton, store, "AR" & Tag(), secondQty)
        Db.Execute("UPDATE ProductAr SET ExpiryDate = '2025-01-31' WHERE ProductArID = @p0", first)
        Db.Execute("UPDATE ProductAr SET ExpiryDate = '2026-01-31' WHERE ProductArID = @p0", second)
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber) VALUES (@p0, @p1, @p2, 'BPR', '2024-01-15', 4, '4')", document, company, location)
        Db.Execute("INSERT INTO ProductionOrderProduct (ProductionOrderProductID, ProductionOrderID, ProductID, BomId, PlanQuantity, Status, DocumentID) VALUES (NEWID(), @p0, @p1, @p2, 45, 'Approved', @p3)", order, pack, packBom, document)
        Return order
    End Function

    ''' <summary>Allocates again on one connection with the company round-off (2 places) set, then puts the setting back.</summary>
    Private Shared Sub AllocateWithRoundOff(allocate As Action(Of SqlClient.SqlConnection))
        ' Keeps the current RoundOffValue setting, if there is one.
        Dim old = Db.Query("SELECT ParamValue FROM comParameter WHERE ParamName = 'RoundOffValue'")
        Db.Execute("DELETE FROM comParameter WHERE ParamName = 'RoundOffValue'")
        ' Deleting then inserting leaves exactly one row with '2'.
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES ('RoundOffValue', '2')")
        Try
            Using connection = New DataBaseAccessSystem().dbConnection()
                allocate(connection)
            End Using
        Finally
            Db.Execute("DELETE FROM comParameter WHERE ParamName = 'RoundOffValue'")
            ' If there was no setting before, none is left.
            If old.Rows.Count > 0 Then Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES ('RoundOffValue', @p0)", old.Rows(0)(0))
        End Try
    End Sub

    ''' <summary>
    ''' Lists the rows whose ItemRoundOffValue is '2' as lot=allocated/total, to at most four
    ''' decimals.
    ''' </summary>
    Private Shared Function Allocated(data As DataSet) As String()
        Return data.Tables("BMRAllocation").Select("ItemRoundOffValue = '2'").Select(Function(r) r("ProductArID").ToString().ToLower() & "=" & CDec(r("AllocatedQty")).ToString("0.####") & "/" & CDec(r("TotAllocatedQty")).ToString("0.####")).ToArray()
    End Function

    ''' <summary>Two BOM lines of 9 cartons each against lots of 4.1234 and 10: each lot is given once, and 3.8766 stays unmet.</summary>
    Private Function EachLotOnce(first As Guid, second As Guid) As String()
        ' First line: all 4.1234 of the first lot, then 9 − 4.1234 = 4.8766 of the second. Second
        ' line: the remaining 10 − 4.8766 = 5.1234, and 9 − 5.1234 = 3.8766 with no lot.
        Return {first.ToString() & "=4.1234", second.ToString() & "=4.8766", second.ToString() & "=5.1234", "=3.8766"}
    End Function

    Private Shared Function Lots(data As DataSet) As String()
        ' Lists every row as lot=allocated quantity, to at most four decimals.
        Return data.Tables("BMRAllocation").Rows.Cast(Of DataRow).Select(Function(r) r("ProductArID").ToString().ToLower() & "=" & CDec(r("AllocatedQty")).ToString("0.####")).ToArray()
    End Function

    <Fact>
    Public Sub GivesEachLotOnceAndKeepsTheShortfall()
        ' Two lines against lots of 4.1234 and 10.
        Dim first, second As Guid, order = CartonNeeds(first, second, 10D, 2)
        Assert.Equal(EachLotOnce(first, second), Lots(issue.ExplodeBomPM(location.ToString(), company.ToString(), "'" & order.ToString() & "'")))
    End Sub

    <Fact>
    Public Sub RoundsLotTotalsToTheCompanyDefaultWhenTheItemHasNone()
        Dim first, second As Guid, order = CartonNeeds(first, second)
        Dim screen = issue.ExplodeBomPM(location.ToString(), company.ToString(), "'" & order.ToString() & "'")
        ' Clears the item's own round-off so the company's 2 places apply.
        screen.Tables("BOMPM").Rows(0)("ItemRoundOffValue") = DBNull.Value
        ' GetRoundOffvalue reads the setting, then CopyProductArToTemp allocates into the DataSet
        ' held from ExplodeBomPM.
        AllocateWithRoundOff(Sub(connection)
                                 issue.GetRoundOffvalue(connection)
                                 issue.CopyProductArToTemp(location.ToString(), connection)
                             End Sub)
        ' Allocated quantities stay exact, while totals round to 4.12 and 4.88.
        Assert.Equal({first.ToString() & "=4.1234/4.12", second.ToString() & "=4.8766/4.88"}, Allocated(screen))
    End Sub

    <Fact>
    Public Sub BmrIssueAllocatesNeedsAcrossLotsInExpiryOrder()
        ' Makes the dsBPRApprove page first, so its configuration swap is undone before the issue
        ' screen runs.
        BprApprove()
        Dim first, second As Guid, order = CartonNeeds(first, second)
        ' The BPR issue's needs table (BOMPM), copied so it can move to another DataSet.
        Dim needs = issue.ExplodeBomPM(location.ToString(), company.ToString(), "'" & order.ToString() & "'").Tables("BOMPM").Copy()
        needs.Rows(0)("ItemRoundOffValue") = DBNull.Value
        Dim bmr As New dsBMRIssue
        Dim line = Db.Query("SELECT ProductionOrderProductID FROM ProductionOrderProduct WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString()
        ' The BMR issue screen explodes the same packing line by its quoted id.
        Dim screen = bmr.ExplodeBomPM(location.ToString(), company.ToString(), "'" & line & "'")
        screen.Tables.Remove("BMRAllocation")
        ' Swaps its BMRAllocation table for the BPR needs with round-off cleared.
        ' CopyProductArToTemp then builds BMRAllocation afresh from these needs.
        screen.Tables.Add(needs)
        AllocateWithRoundOff(Sub(connection)
                                 bmr.GetRoundOffvalue(connection)
                                 bmr.CopyProductArToTemp(location.ToString(), connection)
                             End Sub)
        ' The BMR issue rounds totals in the same way as the BPR issue.
        Assert.Equal({first.ToString() & "=4.1234/4.12", second.ToString() & "=4.8766/4.88"}, Allocated(screen))
    End Sub

    <Fact>
    Public Sub BmrIssueGivesEachLotOnceAndKeepsTheShortfall()
        BprApprove()
        Dim first, second As Guid, order = CartonNeeds(first, second, 10D, 2)
        ' The needs table keeps its own round-off here.
        Dim needs = issue.ExplodeBomPM(location.ToString(), company.ToString(), "'" & order.ToString() & "'").Tables("BOMPM").Copy()
        Dim bmr As New dsBMRIssue
        Dim line = Db.Query("SELECT ProductionOrderProductID FROM ProductionOrderProduct WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString()
        Dim screen = bmr.ExplodeBomPM(location.ToString(), company.ToString(), "'" & line & "'")
        screen.Tables.Remove("BMRAllocation")
        screen.Tables.Add(needs)
        Using connection = New DataBaseAccessSystem().dbConnection()
            bmr.CopyProductArToTemp(location.ToString(), connection)
        End Using
        ' The BMR issue also gives each lot once and keeps the shortfall of 3.8766.
        Assert.Equal(EachLotOnce(first, second), Lots(screen))
    End Sub
End Class

<Collection("Database")>
Public Class ProductionIssuePrintTests
    <Fact>
    Public Sub PrintsBmrMaterialTicketAndPickList()
        Dim user = Tag(), other = Tag()
        ' CmdMatTkt_Click writes the ticket lines to rptMunfMatTicket and returns the table name.
        Assert.Equal("rptMunfMatTicket", New dsBMRIssue().CmdMatTkt_Click(TicketLines(user), "BMR Issue"))
        Assert.Equal(3D, CDec(Db.Query("SELECT Qty FROM rptMunfMatTicket WHERE Username = @p0", user).Rows(0)(0)))
        ' Another user's pick list is printed first.
        Call New dsBMRIssue().CmdPickList_Click(TicketLines(other))
        Call New dsBMRIssue().CmdPickList_Click(TicketLines(user))
        Assert.Equal(3D, CDec(Db.Query("SELECT IssueQty FROM rptMunfPickList WHERE UserName = @p0", user).Rows(0)(0)))
        ' The other user's row is still there after this user's print.
        Assert.Single(Db.Query("SELECT IssueQty FROM rptMunfPickList WHERE UserName = @p0", other).Rows)
    End Sub

    <Fact>
    Public Sub PrintsBprMaterialTicketAndPickList()
        Dim user = Tag(), other = Tag()
        ' The BPR issue's ticket writes the same report table.
        Call New dsBPRIssue().CmdMatTkt_Click(TicketLines(user))
        Assert.Equal(3D, CDec(Db.Query("SELECT Qty FROM rptMunfMatTicket WHERE Username = @p0", user).Rows(0)(0)))
        Call New dsBPRIssue().CmdPickList_Click(TicketLines(other))
        Call New dsBPRIssue().CmdPickList_Click(TicketLines(user))
        Assert.Equal(3D, CDec(Db.Query("SELECT IssueQty FROM rptMunfPickList WHERE UserName = @p0", user).Rows(0)(0)))
        ' Here too, the other user's pick list row survives.
        Assert.Single(Db.Query("SELECT IssueQty FROM rptMunfPickList WHERE UserName = @p0", other).Rows)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionBmrIssueTests
    Private ReadOnly issue As New dsBMRIssue
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    <Fact>
    Public Sub GivesTheLotsPharmaGroup()
        Dim lot = NewLot(location, NewProduct("Raw " & Tag()), NewStore(location), "AR" & Tag(), 5D), group = NewId()
        Db.Execute("UPDATE ProductAr SET StandardID = @p0 WHERE ProductArID = @p1", group, lot)
        ' Opens a connection with the ERP connection string, because GetPharmaID takes the
        ' caller's open connection.
        Using connection As New SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP"))
            connection.Open()
            ' GetPharmaID returns the lot's StandardID.
            Assert.Equal(group.ToString(), issue.GetPharmaID(lot.ToString(), connection), True)
            ' An unknown lot gives an empty string.
            Assert.Equal("", issue.GetPharmaID(NewId().ToString(), connection))
        End Using
    End Sub

    <Fact>
    Public Sub IssuesApprovedAllocationToTheBatch()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        ' The order is approved for issue.
        Db.Execute("UPDATE ProductionOrder SET StatusIssue = 'Approved' WHERE ProductionOrderID = @p0", order)
        Dim item = NewProduct("Raw " & Tag()), store = NewStore(location), lot = NewLot(location, item, store, "AR" & Tag(), 50D, 2D)
        ' A 'New' allocation of 10 from a lot at rate 2.
        Db.Execute("INSERT INTO ProductionOrderAllocation (ProductionOrderAllocationID, ProductionOrderID, BomStageID, ProductID, ProductArID, StoreID, AllocatedQuantity, IssuedQty, Status) VALUES (NEWID(), @p0, @p1, @p2, @p3, @p4, 10, 0, 'New')", order, stage, item, lot, store)
        ' GetData lists the order for the "BMRFormulationIssue" form.
        Assert.Single(issue.GetData(company.ToString(), location.ToString(), "BMRFormulationIssue").Tables("Data").Rows)
        ' GetAllocData takes the quoted order id, the location, the date and "BMR".
        Dim line = issue.GetAllocData("'" & order.ToString() & "'", location.ToString(), #1/20/2024#, "BMR").Tables("Allocation").Rows.Cast(Of DataRow).Single()
        Assert.Equal(10D, CDec(line("AllocatedQuantity")))
        Dim data As New DataSet
        Into(data, Table("Document", "CompanyID", "LocationID", "YearID", "LoginDate", "CurrencyID", "ExchangeRate", "UserName")) _
            .Rows.Add(company.ToString(), location.ToString(), NewId().ToString(), #1/20/2024#, NewId().ToString(), "1", "storeman")
        ' Issues 10 of the lot as "RM" at rate 2 to the stage.
        Into(data, Table("Product", "IsType", "ArNo", "DocumentID", "ItemID", "LandedRate", "PharmaGrp", "PharmaGrpNo", "PlantID", "ProductArID", "ProductPackID", "ProductionOrderID", "Qty", "StageID", "StoreID")) _
            .Rows.Add("RM", line("ArNumber"), line("DocumentID"), item.ToString(), "2", "", "", plant.ToString(), lot.ToString(), "", order.ToString(), "10", stage.ToString(), store.ToString())
        Dim errors As String = ""
        Assert.Equal("Data Updated Successfully", issue.UpdateData(data, location.ToString(), "", errors))
        ' The allocation shows 10 issued.
        Assert.Equal(10D, CDec(Db.Query("SELECT IssuedQty FROM ProductionOrderAllocation WHERE ProductionOrderID = @p0", order).Rows(0)(0)))
        ' The order's StatusIssue becomes 'Issue'.
        Assert.Equal("Issue", Db.Query("SELECT StatusIssue FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
        ' The 'PIS' stock line costs 10 × 2 = 20.
        Assert.Equal(20D, CDec(Db.Query("SELECT s.Cost FROM Stock s JOIN Document d ON d.DocumentID = s.DocumentID WHERE s.ProductArID = @p0 AND d.DocumentType = 'PIS'", lot).Rows(0)(0)))
        ' The fully issued allocation is no longer listed.
        Assert.Empty(issue.GetAllocData("'" & order.ToString() & "'", location.ToString(), #1/20/2024#, "BMR").Tables("Allocation").Rows)
        issue.UpdateIssueStat(order.ToString(), "BMR")
        ' UpdateIssueStat with the order id and "BMR" sets 'IssueEnd'.
        Assert.Equal("IssueEnd", Db.Query("SELECT StatusIssue FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ListsAllocationsWithTheWaterStillToIssue()
        Dim water = New Guid("00000000-0000-0000-0000-000000000000")
        ' Inserts the water product only if it is missing, because its id is fixed and a row may
        ' already exist.
        Db.Execute("INSERT INTO Product (ProductID, Code, Name, ProductTypeID, UnitID, StoreUOM, IsActive) SELECT @p0, 'WATER', 'Water', @p1, @p2, @p2, 1 WHERE NOT EXISTS (SELECT 1 FROM Product WHERE ProductID = @p0)", water, NewType("RM"), NewCode("L"))
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        ' CapicityRate 2 doubles each line.
        Db.Execute("UPDATE ProductionOrder SET StatusIssue = 'Approved', CapicityRate = 2 WHERE ProductionOrderID = @p0", order)
        Dim item = NewProduct("Raw " & Tag()), store = NewStore(location, PlantStore), lot = NewLot(location, item, store, "AR" & Tag(), 50D, 2D)
        ' 500 of water in the plant store at rate 0.
        NewLot(location, water, store, "AR" & Tag(), 500D, 0D)
        ' The item needs 3 per batch, and the next line gives water 5 per batch as the second
        ' line.
        AddInput(stage, item, 3D)
        AddInput(stage, water, 5D, 2)
        ' Only the item is allocated: 3 × 2 = 6.
        Db.Execute("INSERT INTO ProductionOrderAllocation (ProductionOrderAllocationID, ProductionOrderID, BomStageID, ProductID, ProductArID, StoreID, AllocatedQuantity, IssuedQty, Status) VALUES (NEWID(), @p0, @p1, @p2, @p3, @p4, 6, 0, 'New')", order, stage, item, lot, store)
        Dim lines = issue.GetAllocData("'" & order.ToString() & "'", location.ToString(), #1/20/2024#, "").Tables("Allocation")
        ' The list adds a water line after the allocation: 5 × 2 = 10.
        Assert.Equal({6D, 10D}, lines.AsEnumerable().Select(Function(r) CDec(r("AllocatedQuantity"))).ToArray())
        Dim added = lines.Rows(1)
        ' The added line carries the plant store's name.
        Assert.Equal(Db.Query("SELECT Name FROM Store WHERE StoreID = @p0", store).Rows(0)(0), added("StoreName"))
        ' The added line also carries the order's document id.
        Assert.Equal(Db.Query("SELECT DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString(), added("DocumentID").ToString(), True)
    End Sub
End Class

<Collection("Database")>
Public Class ProductionOlrmTests
    Private ReadOnly olrm As New dsOLRM
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)

    <Fact>
    Public Sub ListsRejectStoresAndBatchesInProduction()
        ' A reject store and an order in 'Prdn'.
        Dim store = NewStore(location, RejectType), order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn")
        ' FillCombo lists the reject store.
        Assert.Equal(store.ToString(), olrm.FillCombo(location.ToString()).Tables("Store").Rows.Cast(Of DataRow).Single()("StoreID").ToString(), True)
        ' FillBatchCombo lists the order for the plant.
        Assert.Equal(order.ToString(), olrm.FillBatchCombo(plant.ToString(), "", "").Tables("BatchNo").Rows.Cast(Of DataRow).Single()("ProductionOrderId").ToString(), True)
        ' FillProductNameCombo lists the order's product.
        Assert.Single(olrm.FillProductNameCombo(plant.ToString(), order.ToString(), "BMR").Tables("Product").Rows)
    End Sub

    <Fact>
    Public Sub ReturnsLeftoverMaterialToItsLot()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn"), store = NewStore(location, RejectType), item = NewProduct("Raw " & Tag()), ar = "AR" & Tag()
        Dim lot = NewLot(location, item, store, ar, 10D, 2D)
        Dim data As New DataSet
        Dim document = DocumentRow(data, company, location, "OLR")
        data.Tables("Document").Columns.AddRange({New DataColumn("LoginDate"), New DataColumn("UserName")})
        document("LoginDate") = #1/15/2024#
        document("UserName") = "tester"
        ' The Hdr row's RefDocID is the order's document.
        Into(data, Table("Hdr", "StoreID", "PlantID", "ProductID", "ProductionOrderID", "RefDocID", "BatchNo")) _
            .Rows.Add(store.ToString(), plant.ToString(), product.ToString(), order.ToString(), Db.Query("SELECT DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString(), "B1")
        ' Returns 3 of the lot at rate 2 with no reason.
        Into(data, Table("Details", "ARID", "ARNo", "ItemID", "PharmaID", "Qty", "LandedRate", "ReasonID")).Rows.Add(lot.ToString(), ar, item.ToString(), "", "3", "2", "")
        ' The location is new, so the document gets number 1.
        Assert.Equal("Doc No: 1 Inserted Successfully", olrm.InsertData(data, "tester"))
        ' The return is an In line of 3, Source 'J'.
        Assert.Equal(3D, CDec(Db.Query("SELECT InQuantity FROM Stock WHERE ProductArID = @p0 AND Source = 'J'", lot).Rows(0)(0)))
        Assert.Single(olrm.OpenOLRM(company.ToString(), "Document.LocationID = '" & location.ToString() & "'").Tables("Hdr").Rows)
        ' OpenOLRM filters by company, so a different company finds nothing.
        Assert.Empty(olrm.OpenOLRM(NewId().ToString(), "Document.LocationID = '" & location.ToString() & "'").Tables("Hdr").Rows)
    End Sub
End Class
