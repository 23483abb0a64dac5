Imports garsaLor

''' <summary>Rows the stores tests share: stores, products, lots and stock.</summary>
Public MustInherit Class StoresRows
    ''' <summary>
    ''' Returns a fresh random id. Tests use it for rows they insert directly, and for ids that need
    ''' no row at all, such as a company, line of business or year that a screen only filters on or
    ''' copies through.
    ''' </summary>
    Protected Shared Function NewId() As Guid
        Return Guid.NewGuid()
    End Function

    ''' <summary>
    ''' Takes the first ten hex digits of a new GUID in its "N" form, which has 32 digits and no
    ''' hyphens. Tests prefix it to codes, numbers and names so that rows from other tests or
    ''' earlier runs in the shared database do not collide. Some callers cut it further with
    ''' Substring where a shorter value is wanted.
    ''' </summary>
    Protected Shared Function Tag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Protected Shared Function NewStore(location As Guid, Optional type As Object = Nothing) As Guid
        Dim id = Guid.NewGuid()
        ' Code and Name share the same generated "S" tag. Type is written as NULL when no type id
        ' is passed, and the tests use this to tell typed stores (receipt or bulk types) from
        ' plain ones in the store lookups.
        Db.Execute("INSERT INTO Store (StoreID, Code, Name, LocationID, Type) VALUES (@p0, @p1, @p1, @p2, @p3)", id, "S" & Tag(), location, If(type, DBNull.Value))
        Return id
    End Function

    Protected Shared Function NewCode(typeId As Guid, Optional code As String = Nothing) As Guid
        Dim id = Guid.NewGuid()
        ' Code and Name share one value: the given code, or a generated "C" tag when none is
        ' passed. The new code is filed under the given code type.
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) VALUES (@p0, @p1, @p1, @p2)", id, If(code, "C" & Tag()), typeId)
        Return id
    End Function

    ''' <summary>
    ''' UnitType is the code type under which NewProduct files each product's unit. PharmaType is
    ''' the code type for the pharma-group codes linked to products through ProductStandard in the
    ''' sampling and GRN details tests.
    ''' </summary>
    Protected Shared ReadOnly UnitType As New Guid("6D16B89E-0A36-11D6-B36B-0050BA899FDD")
    Protected Shared ReadOnly PharmaType As New Guid("C1DA23E5-0C94-11D6-B36F-0050BA899FDD")

    Protected Shared Function NewProduct(Optional productType As Object = Nothing) As Guid
        Dim id = Guid.NewGuid()
        ' When no type is passed, each product gets a new product type of its own. So any screen
        ' filtered by ProductTypeOf(product) sees only this product, and tests that expect a
        ' single row per type rely on that.
        If productType Is Nothing Then
            productType = Guid.NewGuid()
            Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name) VALUES (@p0, @p1, @p1)", productType, "T" & Tag())
        End If
        ' Each product gets a new unit code, used for UnitID, StoreUOM and POUOM alike. With
        ' ConvFactor 1, store and purchase quantities stay equal.
        Dim unit = NewCode(UnitType)
        Db.Execute("INSERT INTO Product (ProductID, Code, OldCode, Name, ProductTypeID, UnitID, StoreUOM, POUOM, ConvFactor, IsActive) VALUES (@p0, @p1, @p1, @p1, @p2, @p3, @p3, @p3, 1, 1)",
                   id, "P" & Tag(), productType, unit)
        Return id
    End Function

    Protected Shared Function ProductTypeOf(product As Guid) As Guid
        ' Reads the type back from the Product row. For an unknown product, Rows(0) throws instead
        ' of returning an empty id.
        Return CType(Db.Query("SELECT ProductTypeID FROM Product WHERE ProductID = @p0", product).Rows(0)(0), Guid)
    End Function

    Protected Shared Function NewLot(product As Guid, store As Guid, location As Guid, Optional rate As Decimal = 10D) As Guid
        Dim id = Guid.NewGuid()
        ' The lot starts with status Approved and all of ApprovedQty, SamplingQty, AllocatedQty
        ' and HoldQty at zero, with a generated AR number and batch number. Any balance a screen
        ' shows comes from Stock rows added through AddStock or from later updates to ApprovedQty.
        ' The landed rate defaults to 10.
        Db.Execute("INSERT INTO ProductAr (ProductArID, LocationID, ProductID, StoreID, ArNumber, ArDate, LandedRate, BatchNo, Status, ApprovedQty, SamplingQty, AllocatedQty, Hold, HoldQty) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, '2024-01-01', @p5, @p6, 'Approved', 0, 0, 0, 0, 0)", id, location, product, store, "AR" & Tag(), rate, "B" & Tag())
        Return id
    End Function

    Protected Shared Sub AddStock(lot As Guid, product As Guid, store As Guid, inQty As Decimal, Optional outQty As Decimal = 0D)
        ' Adds one posted stock row (IsPosted 1, Status 'A') against the lot. A single call can
        ' carry both directions: AddStock(lot, p, s, 5D, 12D) records 5 in and 12 out, a net of
        ' -7.
        Db.Execute("INSERT INTO Stock (StockID, ProductID, ProductArID, StoreID, InQuantity, OutQuantity, IsPosted, Status) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 1, 'A')",
                   Guid.NewGuid(), product, lot, store, inQty, outQty)
    End Sub

    Protected Shared Function DataSetOf(ParamArray tables() As DataTable) As DataSet
        Dim ds As New DataSet
        ' AddRange keeps the argument order, so Tables(0) is the first table passed. A DataTable
        ' that already belongs to a DataSet cannot be added to another one, which is why callers
        ' pass .Copy() when they reuse a table.
        ds.Tables.AddRange(tables)
        Return ds
    End Function

    ''' <summary>A one-row "Document" table as the stock posting screens send it.</summary>
    Protected Shared Function DocumentTable(company As Guid, location As Guid, store As Guid, docType As String, docDate As Date) As DataTable
        ' Header values go in as strings, ids through ToString(). LOBID, YearID and CurrencyID are
        ' fresh ids that no test reads back, ExchangeRate is "1" and RefNo "R1". The typed date
        ' columns are added after the string columns.
        Dim t = Table("Document", "CompanyID", "LocationID", "LOBID", "YearID", "DocumentType", "CurrencyID", "ExchangeRate", "Remarks", "FromStoreID", "RefNo")
        t.Columns.Add("DocumentDate", GetType(Date))
        t.Columns.Add("RefDate", GetType(Date))
        Dim r = t.Rows.Add(company.ToString(), location.ToString(), Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), docType, Guid.NewGuid().ToString(), "1", "Counted", store.ToString(), "R1")
        r("DocumentDate") = docDate
        ' RefDate gets a fixed placeholder date, the same value the other helpers put in date
        ' fields a test leaves empty.
        r("RefDate") = DateSerial(1899, 12, 31)
        Return t
    End Function

    ''' <summary>A "Sam" table of one count line: book quantity, counted quantity and rate of a lot.</summary>
    Protected Shared Function SamTable(product As Guid, lot As Guid, bookQty As Decimal, countQty As Decimal, rate As Decimal, Optional reason As String = "", Optional pharma As Object = Nothing) As DataTable
        Dim t = Table("Sam", "ItemID", "ArID", "BalQty", "Qty", "LandedRate", "Pharma", "ReasonID")
        ' Columns are filled in order: BalQty is the book quantity, Qty the counted one, and
        ' Pharma becomes DBNull unless given. For example, SamTable(p, lot, 10, 7, 4) is a count 3
        ' below book at rate 4, which the physical test expects to post as an out-movement of 3
        ' costing 12.
        t.Rows.Add(product.ToString(), lot.ToString(), bookQty, countQty, rate, If(pharma, DBNull.Value), reason)
        Return t
    End Function

    Protected Shared Function LocationOf(company As Guid) As Guid
        Dim id = Guid.NewGuid()
        ' Inserts a new comLocMstr row under the given company and returns its id. LocName and
        ' Code share one tag, so lookups by company, such as FillLocation, find exactly this
        ' location in a test that made a new company.
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName, CompanyID, Code) VALUES (@p0, @p1, @p2, @p1)", id, "L" & Tag(), company)
        Return id
    End Function

    Protected Shared Function PostedStock(document As Object) As DataRow
        ' Single() fails unless the document has exactly one Stock row. Callers therefore also
        ' check that a one-line document posted exactly one stock line.
        Return Db.Query("SELECT s.* FROM Stock s WHERE s.DocumentID = @p0", document).Rows.Cast(Of DataRow).Single()
    End Function

    ''' <summary>A goods receipt in quarantine at the location: returns its stock line's id; the GRN number is its tag.</summary>
    Protected Shared Function NewReceipt(location As Guid, store As Guid, product As Guid, grnNo As String, Optional packages As Decimal = 3D) As Guid
        Dim document = Guid.NewGuid(), stock = Guid.NewGuid(), supplier = Guid.NewGuid()
        ' The receipt document is an open GRN with document number 1 and a fixed document date.
        ' The sampling tests find it with an as-of date after that date and not with one before
        ' it.
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentNumber, DocumentDate, DocumentType, LocationID, Status) VALUES (@p0, @p1, 1, '2024-04-01', 'GRN', @p2, 'Open')", document, grnNo, location)
        Dim definition = Guid.NewGuid()
        ' Each receipt gets its own GRN definition with code "GP", so tests that flag the
        ' definition (cenvat, for example) touch only this receipt.
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, Code) VALUES (@p0, 'Purchase', 'GP')", definition)
        ' The supplier is a fresh id with no comSuppMstr row. Tests that need the supplier's name
        ' insert that row themselves.
        Db.Execute("INSERT INTO GRNData (GRNDataID, DocumentID, AccountID, GRNDefinationID) VALUES (@p0, @p1, @p2, @p3)", Guid.NewGuid(), document, supplier, definition)
        ' The stock line takes 100 in, batch 'LOT-B', status Quarantine and no lot (ProductArID).
        ' Sampling later links a lot to this line, as the sampling tests check.
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, StoreID, Batch, InQuantity, OutQuantity, Status) VALUES (@p0, @p1, @p2, @p3, 'LOT-B', 100, 0, 'Quarantine')", stock, document, product, store)
        ' ReceivedQty matches the stock line's 100, and packages default to 3. LotNo is "LOT" plus
        ' the GRN number, which the sampling tests expect as the lot's AR number unless the
        ' SameLOTARNumber parameter is 'False'.
        Db.Execute("INSERT INTO StockPurchase (StockPurchaseID, StockID, Status, ReceivedQty, SecReceivedQty, Packages, LotNo, ReSamplingQty, Seq) VALUES (@p0, @p1, 'Quarantine', 100, 0, @p2, @p3, 0, '1')", Guid.NewGuid(), stock, packages, "LOT" & grnNo)
        Return stock
    End Function

    Protected Shared Function Quoted(id As Guid) As String
        ' Wraps the id in single quotes as a SQL string literal. For example, an id 1b2c…9f
        ' becomes '1b2c…9f'. It is used for the screens whose lines carry ids in that form.
        Return "'" & id.ToString() & "'"
    End Function
End Class

''' <summary>
''' All these classes share the xUnit collection "Database", so their tests run one after another,
''' never in parallel, against the same database.
''' </summary>
<Collection("Database")>
Public Class StoresPhysicalTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a new instance of the test class for each test, so every test works with a
    ''' fresh dsPhysical.
    ''' </summary>
    Private ReadOnly physical As New dsPhysical

    <Fact>
    Public Sub LoadsStoresOfLocation()
        ' The location is a fresh id with one store, so the store list must hold exactly that
        ' store.
        Dim location = NewId(), store = NewStore(location)
        Dim ds = physical.FrmPhysical_Load(location.ToString())
        Assert.Single(ds.Tables("Store").Rows)
        Assert.Equal(store.ToString(), ds.Tables("Store").Rows(0)("StoreID").ToString())
        ' The product type list is only checked for content, because this test creates no product
        ' type of its own.
        Assert.NotEmpty(ds.Tables("ProductType").Rows)
    End Sub

    <Fact>
    Public Sub ViewsLotsWithPositiveBalance()
        Dim location = NewId(), store = NewStore(location), product = NewProduct()
        ' Two lots of the same product in the same store. Only the first is expected to have a
        ' balance.
        Dim lot = NewLot(product, store, location), empty = NewLot(product, store, location)
        ' The first lot takes 10 in, then 5 in and 12 out, so its balance is 10 + 5 - 12 = 3.
        AddStock(lot, product, store, 10D) : AddStock(lot, product, store, 5D, 12D)
        ' The second lot takes 4 in and 4 out, a balance of 0, so the view must leave it out.
        AddStock(empty, product, store, 4D, 4D)
        ' The view filters by store, product type and location. Because NewProduct gave this
        ' product a type of its own, only its two lots are candidates.
        Dim rows = physical.cmdView_Click(store.ToString(), ProductTypeOf(product).ToString(), location.ToString()).Tables("Stock").Rows
        Assert.Single(rows)
        ' The lot id is compared in lower case, because the GUID the view returns may be upper
        ' case while Guid.ToString() gives lower case.
        Assert.Equal(lot.ToString(), rows(0)("ProductArID").ToString().ToLower())
        Assert.Equal(3D, CDec(rows(0)("BalQty")))
    End Sub

    <Fact>
    Public Sub PostsCountDifferenceAsUnpostedStock()
        Dim location = NewId(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' A physical count of 7 against a book quantity of 10 at rate 4, under a fresh company id.
        Dim ds = DataSetOf(DocumentTable(NewId(), location, store, "PHY", #5/2/2024#), SamTable(product, lot, 10D, 7D, 4D))
        ' The expected text includes the double space and document number 1, the first document
        ' saved at this fresh location.
        Assert.Equal("Document No.  1 Inserted Successfully", physical.InsertData(ds))
        Dim sam = Db.Query("SELECT * FROM SamData WHERE ProductArID = @p0", lot).Rows(0)
        ' The line was saved with an empty reason, and the test expects this fixed reason id on
        ' the SamData row instead.
        Assert.Equal(New Guid("5B0E7C41-2D6A-4C1E-9F3B-7A1D2E4C6B02"), sam("ReasonID"))
        Dim stock = PostedStock(sam("DocumentID"))
        ' Being 10 - 7 = 3 short posts as 0 in and 3 out, with a cost of 3 × rate 4 = 12.
        Assert.Equal({0D, 3D, 12D}, {CDec(stock("InQuantity")), CDec(stock("OutQuantity")), CDec(stock("Cost"))})
        ' The stock row's Batch is expected to equal the lot's BatchNo.
        Assert.Equal(Db.Query("SELECT BatchNo FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0), stock("Batch"))
        ' The movement is saved unposted. The SAM approval tests show IsPosted set once an
        ' adjustment is approved.
        Assert.False(CBool(stock("IsPosted")))
    End Sub
End Class

<Collection("Database")>
Public Class StoresCheckListTests
    Inherits StoresRows
    Private ReadOnly checks As New dsCheckList

    <Fact>
    Public Sub SavesAndViewsCheckList()
        ' The account is a short text tag rather than a GUID, as the check list keys on it.
        Dim item = NewId(), account = Tag()
        ' The checklist item the saved list refers to.
        Db.Execute("INSERT INTO ExpCheckList (ID, NAME) VALUES (@p0, 'Licence copy')", item)
        ' The "CheckL" table lists the ids of the items ticked, one per row.
        Dim chk = DataSetOf(Table("CheckL", "ID"))
        chk.Tables(0).Rows.Add(item.ToString())
        ' InsertData takes "C1", "L1" and the account, while OpenChkViewData takes "L1", the
        ' account and "C1". The same three keys go in a different order, and swapping them would
        ' find nothing.
        Assert.Equal("Check List Saved Successfully.", checks.InsertData("C1", "L1", account, chk))
        ' The view returns all items, so the row for this item is picked by ID and must carry it
        ' again in exs_ID.
        Dim row = checks.OpenChkViewData("L1", account, "C1").Tables("ExpChk").Select("ID = '" & item.ToString() & "'").Single()
        Assert.Equal(item.ToString(), row("exs_ID").ToString())
    End Sub

    <Fact>
    Public Sub FindsCustomerAccountsOfLocation()
        ' The SND location id and company id are cut to four characters. The SND account is a full
        ' tag.
        Dim company = NewId(), location = LocationOf(company), customer = NewId(), snd = Tag(), sndLoc = Tag().Substring(0, 4), com = Tag().Substring(0, 4)
        ' Links the ERP location to the SND location and marks it active, so the customer lookups
        ' by location can reach the SND tables.
        Db.Execute("UPDATE comLocMstr SET SND_LOC_ID = @p1, IsActive = 'Y' WHERE LocationID = @p0", location, sndLoc)
        ' The SND head-office location row for the SND location id.
        Db.Execute("INSERT INTO SndHoLocation (LOC_ID, LOC_NAME) VALUES (@p0, 'Loc')", sndLoc)
        Db.Execute("INSERT INTO comCustomerMstr (CustomerID, CustomerCode, CustomerName) VALUES (@p0, 'CU', 'Customer')", customer)
        ' comCustomerLoc maps the customer at this location to its SND account id, which
        ' GetSndAcc_Id is expected to return.
        Db.Execute("INSERT INTO comCustomerLoc (CustomerID, LocationID, SND_ACC_ID) VALUES (@p0, @p1, @p2)", customer, location, snd)
        ' The SND account and its limit row share LOC_ID, COM_ID and ACC_ID. The account is of
        ' type 'D' and its limit is marked active.
        Db.Execute("INSERT INTO SndAccounts (LOC_ID, COM_ID, ACC_ID, ACC_NAME, ACC_TYPE) VALUES (@p0, @p1, @p2, 'Customer', 'D')", sndLoc, com, snd)
        Db.Execute("INSERT INTO SndAccountLimit (LOC_ID, COM_ID, ACC_ID, ISACTIVE) VALUES (@p0, @p1, @p2, 'Y')", sndLoc, com, snd)
        ' Looks up the customer's SND account by SND location and customer id.
        Assert.Equal(snd, checks.GetSndAcc_Id(sndLoc, customer.ToString()))
        ' The customer is expected once among the location's customer accounts for this SND
        ' company id.
        Assert.Equal(customer.ToString(), checks.OpenInstCustomers(location.ToString(), com).Tables("AccsData").Rows.Cast(Of DataRow).Single()("CustomerID").ToString().ToLower())
        ' The account master list for the SND location and company must hold only the new account.
        ' "LOB1" is a value nothing else in the test sets.
        Assert.Equal(snd, checks.GetAccMasters("LOB1", sndLoc, com).Tables("SND_ACC_MAST").Rows.Cast(Of DataRow).Single()("ACC_ID"))
        ' The company is a fresh id, so its location list must hold only the location LocationOf
        ' just created.
        Assert.Equal(location.ToString(), checks.FillLocation(company.ToString()).Tables("LocInfo").Rows.Cast(Of DataRow).Single()("LocationID").ToString().ToLower())
    End Sub
End Class

<Collection("Database")>
Public Class StoresStockAdjustmentTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsStockAdjustment for each test.
    ''' </summary>
    Private ReadOnly adjustment As New dsStockAdjustment

    <Fact>
    Public Sub ListsStoresLotsAndReasons()
        ' A fresh company and location with one store, product and lot.
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' The test gives the lot an approved quantity of 5, and then 5 in stock, before expecting
        ' it in the AR list.
        Db.Execute("UPDATE ProductAr SET ApprovedQty = 5 WHERE ProductArID = @p0", lot)
        AddStock(lot, product, store, 5D)
        ' FillStore filters by location and company. The location is new, so Rows(0) is the one
        ' store.
        Assert.Equal(store.ToString(), adjustment.FillStore(location.ToString(), company.ToString()).Tables("Store").Rows(0)("StoreID").ToString().ToLower())
        ' FillProNReaNAR takes no filter, so its lists span the whole database. The asserts pick
        ' this test's rows by id rather than counting them.
        Dim lists = adjustment.FillProNReaNAR()
        Assert.Single(lists.Tables("Product").Select("ProductID = '" & product.ToString() & "'"))
        Assert.Single(lists.Tables("AR").Select("ProductArID = '" & lot.ToString() & "'"))
        ' Only the presence of the reason table is checked, because this test adds no reason code.
        Assert.NotNull(lists.Tables("Reason"))
    End Sub

    <Fact>
    Public Sub SavesAdjustmentAndOpensIt()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' The reason is a new code under a fixed code type. It is passed to the screen as a quoted
        ' literal.
        Dim reason = NewCode(New Guid("C013FA3B-3FA9-11D6-B3AE-0050BA899FDD"))
        ' This screen's lines carry their ids as SQL literals, as the class pastes them into its SQL.
        Dim lines = SamTable(product, lot, 4D, 6D, 2.5D, Quoted(reason), "")
        ' Overwrites the plain ids SamTable wrote with their quoted forms.
        lines.Rows(0)("ItemID") = Quoted(product) : lines.Rows(0)("ArID") = Quoted(lot)
        Dim ds = DataSetOf(DocumentTable(company, location, store, "SAQ", #6/3/2024#), lines)
        Assert.Equal("Document No.  1 Inserted Successfully", adjustment.InsertData(ds))
        ' OpenSam takes a raw SQL filter. With a fresh location, it returns the single document
        ' saved above.
        Dim opened = adjustment.OpenSam("Document.LocationID = '" & location.ToString() & "'")
        Dim document = opened.Tables("Document").Rows.Cast(Of DataRow).Single()
        Assert.Equal(store.ToString(), document("FromStoreID").ToString().ToLower())
        Dim stock = PostedStock(New Guid(document("DocumentID").ToString()))
        ' A count 6 - 4 = 2 over book posts as 2 in and 0 out, with a cost of 2 × 2.5 = 5.
        Assert.Equal({2D, 0D, 5D}, {CDec(stock("InQuantity")), CDec(stock("OutQuantity")), CDec(stock("Cost"))})
        ' The reason picked on the line is expected on the stock row.
        Assert.Equal(reason, stock("ReasonID"))
        Assert.Single(opened.Tables("Product").Select("ProductArID = '" & lot.ToString() & "'"))
        ' GetDocDat is expected to return the date of the document just saved for this company and
        ' location.
        Assert.Equal(#6/3/2024#, CDate(adjustment.GetDocDat(company.ToString(), location.ToString())))
    End Sub
End Class

<Collection("Database")>
Public Class StoresSamQuantityTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsSamQuantity for each test.
    ''' </summary>
    Private ReadOnly sam As New dsSamQuantity

    <Fact>
    Public Sub ListsStoreProductsAndLots()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' The fresh location has one store, so the store list has one row.
        Assert.Single(sam.FillStore(location.ToString(), company.ToString()).Tables("Store").Rows)
        Dim lists = sam.FillProNReaNAR(store.ToString())
        ' FillProNReaNAR is filtered by store here, so only this test's product appears.
        Assert.Equal(product.ToString(), lists.Tables("Product").Rows.Cast(Of DataRow).Single()("ProductID").ToString().ToLower())
        ' No adjustment has been saved yet, so the SAM table is empty.
        Assert.Empty(lists.Tables("SAM").Rows)
        ' FillAR by store and product finds the single lot.
        Assert.Single(sam.FillAR(store.ToString(), product.ToString()).Tables("AR").Rows)
        Dim arNo = Db.Query("SELECT ArNumber FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0).ToString()
        ' With "EQUAL", the full AR number finds the lot.
        Assert.Single(sam.FillDetail(arNo, product.ToString(), store.ToString(), "EQUAL").Tables("AR").Rows)
        ' With "LIKE", four characters from inside the AR number are enough. For an AR number
        ' "ARab12cd34ef", Substring(3, 4) is "b12c".
        Assert.Single(sam.FillDetail(arNo.Substring(3, 4), product.ToString(), store.ToString(), "LIKE").Tables("AR").Rows)
        ' The same fragment with "EQUAL" matches nothing, so the last argument chooses between
        ' exact and partial matching.
        Assert.Empty(sam.FillDetail(arNo.Substring(3, 4), product.ToString(), store.ToString(), "EQUAL").Tables("AR").Rows)
    End Sub

    <Fact>
    Public Sub SavesAdjustmentThatBlocksTheLotUntilPosted()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' Before any adjustment, the product and lot pass validation.
        Assert.True(sam.Validate(product.ToString(), lot.ToString()))
        ' A count of 5 against a book of 9 at rate 2.
        Dim ds = DataSetOf(DocumentTable(company, location, store, "SAQ", #7/4/2024#), SamTable(product, lot, 9D, 5D, 2D))
        Assert.Equal("Document No.  1 Inserted Successfully", sam.InsertData(ds))
        ' Once the adjustment is saved, the same lot fails validation until it is posted.
        Assert.False(sam.Validate(product.ToString(), lot.ToString()))
        Dim document = sam.OpenSam("Document.LocationID = '" & location.ToString() & "'").Tables("Document").Rows.Cast(Of DataRow).Single()
        ' RefNo comes from DocumentTable's "R1".
        Assert.Equal("R1", document("RefNo"))
        Dim stock = PostedStock(New Guid(document("DocumentID").ToString()))
        ' Being 9 - 5 = 4 short posts as 0 in and 4 out, with a cost of 4 × 2 = 8.
        Assert.Equal({0D, 4D, 8D}, {CDec(stock("InQuantity")), CDec(stock("OutQuantity")), CDec(stock("Cost"))})
        ' GetDocDat is compared as a date directly. Unlike the other screen, no CDate is applied.
        Assert.Equal(#7/4/2024#, sam.GetDocDat(company.ToString(), location.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class StoresSamTransferTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsSAMTransfer for each test.
    ''' </summary>
    Private ReadOnly transfer As New dsSAMTransfer

    <Fact>
    Public Sub ListsStoresProductsAndLots()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' An approved quantity of 5 and 5 in stock, so the lot shows a balance of 5.
        Db.Execute("UPDATE ProductAr SET ApprovedQty = 5 WHERE ProductArID = @p0", lot)
        AddStock(lot, product, store, 5D)
        ' FillCombo takes location and company. The fresh location has one store.
        Assert.Single(transfer.FillCombo(location.ToString(), company.ToString()).Tables(0).Rows)
        Assert.Single(transfer.FillProductARToCombo(store.ToString()).Tables(0).Rows)
        ' The optional second argument is SQL pasted after the store filter. A balance of 5 is not
        ' greater than 5, so the list is empty.
        Assert.Empty(transfer.FillProductARToCombo(store.ToString(), " And ProductAr.BalanceQty > 5").Tables(0).Rows)
        ' The filter here is also a raw SQL fragment that starts with " And".
        Assert.Single(transfer.FillProductCombo(" And Store.StoreID = '" & store.ToString() & "'").Tables(0).Rows)
        ' Without a filter, the product list spans all stores, so this test's product is picked by
        ' id.
        Assert.Single(transfer.FillProductCombo().Tables(0).Select("ProductID = '" & product.ToString() & "'"))
        ' The lot list for the store holds exactly this product's lot.
        Assert.Equal(product.ToString(), transfer.FillProductARCombo(store.ToString()).Tables(0).Rows.Cast(Of DataRow).Single()("ProductID").ToString().ToLower())
    End Sub

    <Fact>
    Public Sub MovesQuantityBetweenLotsAndOpensTransfer()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct()
        ' Two empty lots of the same product in one store: quantity moves from source to target.
        Dim source = NewLot(product, store, location), target = NewLot(product, store, location)
        ' The grid columns are the ones InsertData reads. BalQty 8 is the source's book quantity,
        ' Qty 3 the amount moved, and LandedRate 2 the rate.
        Dim grid = Table("Grid", "ItemID", "ARID", "ToARID", "BalQty", "Qty", "LandedRate", "ReasonID", "Pharma")
        grid.Rows.Add(product.ToString(), source.ToString(), target.ToString(), 8, 3, 2, "", "")
        ' Arguments in order are company, location, two fresh ids, date, an empty value, user,
        ' store, an empty value, grid and user id. This screen's message has no double space and
        ' ends with a full stop.
        Assert.Equal("Document No.1 Inserted Successfully.", transfer.InsertData(company.ToString(), location.ToString(), NewId().ToString(), NewId().ToString(), #8/5/2024#, "", "user", store.ToString(), "", DataSetOf(grid), "u1"))
        ' OpenSAMTrns takes the company and a raw SQL filter on Document.LocationID.
        Dim opened = transfer.OpenSAMTrns(company.ToString(), "Document.LocationID = '" & location.ToString() & "'")
        Dim document = opened.Tables("madoSAMTrnsRS").Rows.Cast(Of DataRow).Single()
        Dim moves = Db.Query("SELECT ProductArID, InQuantity, OutQuantity, Cost FROM Stock WHERE DocumentID = @p0", New Guid(document("DocumentID").ToString()))
        ' Skip(1) drops ProductArID from the row, leaving in, out and cost. The target takes 3 in
        ' at a cost of 3 × 2 = 6.
        Assert.Equal({3D, 0D, 6D}, moves.Select("ProductArID = '" & target.ToString() & "'").Single().ItemArray.Skip(1).Select(Function(v) CDec(v)))
        ' The source gives 3 out at the same cost of 6, so the two rows balance.
        Assert.Equal({0D, 3D, 6D}, moves.Select("ProductArID = '" & source.ToString() & "'").Single().ItemArray.Skip(1).Select(Function(v) CDec(v)))
        ' The opened product lines carry the target lot as TransferToArID.
        Assert.Single(opened.Tables("madoSAMTrnsProductRS").Select("TransferToArID = '" & target.ToString() & "'"))
    End Sub
End Class

<Collection("Database")>
Public Class StoresMiscIssueTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsMiscIssue for each test.
    ''' </summary>
    Private ReadOnly issue As New dsMiscIssue
    ''' <summary>
    ''' The code type under which department codes are filed.
    ''' </summary>
    Private Shared ReadOnly DepartmentType As New Guid("D80A117B-0007-11D6-B35C-0050BA899FDD")

    Private Shared Function IssuableLot(location As Guid, store As Guid, product As Guid) As Guid
        ' Marks the product as needing a lot (IsArRequired 1) before the lot is made.
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, IsArRequired) VALUES (@p0, @p1, 1)", Guid.NewGuid(), product)
        ' A lot at rate 5.
        Dim lot = NewLot(product, store, location, 5D)
        ' An approved quantity of 20 with 5 allocated leaves 15 free, the balance the tests
        ' expect.
        Db.Execute("UPDATE ProductAr SET ApprovedQty = 20, AllocatedQty = 5 WHERE ProductArID = @p0", lot)
        Return lot
    End Function

    <Fact>
    Public Sub ListsStoresDepartmentsProductsAndLots()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = IssuableLot(location, store, product)
        Dim production = NewId(), other = NewId()
        ' Two department codes for the company, PRDN and QA, in one insert.
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID, CompanyID) VALUES (@p0, 'PRDN', 'Production Department', @p2, @p3), (@p1, 'QA', 'Quality', @p2, @p3)", production, other, DepartmentType, company)
        ' A plant at the location for FillPlant.
        Db.Execute("INSERT INTO Plant (PlantID, Code, Name, LocationID) VALUES (@p0, 'P1', 'Plant', @p1)", NewId(), location)
        ' The fresh location has one store.
        Dim combos = issue.FillCombo(location.ToString(), company.ToString(), "MIS")
        Assert.Single(combos.Tables("Store").Rows)
        ' For "MIS", the department list is expected to hold only the QA code.
        Assert.Equal(other.ToString(), combos.Tables("Dept").Rows.Cast(Of DataRow).Single()("DepartmentID").ToString().ToLower())
        ' For "IPD", the list is expected to hold only the PRDN code.
        Assert.Equal(production.ToString(), issue.FillCombo(location.ToString(), company.ToString(), "IPD").Tables("Dept").Rows.Cast(Of DataRow).Single()("DepartmentID").ToString().ToLower())
        ' Products are filtered by the product's own type, store and location, so the product and
        ' its one lot appear once each.
        Dim products = issue.FillProduct(ProductTypeOf(product).ToString(), store.ToString(), location.ToString())
        Assert.Single(products.Tables("Product").Rows)
        Assert.Single(products.Tables("ARNO").Rows)
        Assert.Single(issue.FillProductAR(store.ToString(), location.ToString()).Tables("ARNO").Rows)
        ' The available quantity is 20 approved - 5 allocated = 15.
        Assert.Equal(15D, CDec(issue.Get_Avl_Quantity(lot.ToString(), product.ToString()).Tables("AvlQty").Rows(0)("BalanceQty")))
        ' The one plant inserted at this location.
        Assert.Single(issue.FillPlant(location.ToString()).Tables("Plant").Rows)
    End Sub

    <Fact>
    Public Sub IssuesLotToDepartmentAndOpensIssue()
        ' The lot has rate 5, 20 approved and 5 allocated.
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = IssuableLot(location, store, product)
        ' A department code under the department type.
        Dim dept = NewCode(DepartmentType)
        ' This screen's header has its own columns: StoreID, DeptID and an empty PlantId. DocDate
        ' is added as a typed date column.
        Dim document = Table("Document", "CompanyID", "LocationID", "LOBID", "YearID", "CurrencyID", "ExchangeRate", "Remarks", "User", "StoreID", "DeptID", "PlantId")
        document.Columns.Add("DocDate", GetType(Date))
        ' Values follow column order: company, location, LOB, year, currency, rate "1", empty
        ' remarks, user, store, department, empty plant, date.
        document.Rows.Add(company.ToString(), location.ToString(), NewId().ToString(), NewId().ToString(), NewId().ToString(), "1", "", "user", store.ToString(), dept.ToString(), "", #9/6/2024#)
        Dim lines = Table("ProdDetail", "ProductID", "ARID", "Qty")
        ' ProductID and ARID go in quoted. The quantity 4 is a string.
        lines.Rows.Add(Quoted(product), Quoted(lot), "4")
        ' The document type "MIS" and user id are separate arguments.
        Assert.Equal("Document No.  1 Inserted Successfully", issue.InsertData(DataSetOf(document, lines), "MIS", "u1"))
        ' The header is read back by company, location, the LOB id the test sent and the document
        ' type.
        Dim header = issue.OpenMiscIssue(company.ToString(), location.ToString(), document.Rows(0)("LOBID"), "MIS").Tables("Hdr").Rows.Cast(Of DataRow).Single()
        ' The header's PlantID column is expected to carry the department id sent as DeptID.
        Assert.Equal(dept.ToString(), header("PlantID").ToString().ToLower())
        Dim detail = issue.OpenMiscIssueDetail(company.ToString(), location.ToString(), document.Rows(0)("LOBID"), "MIS", header("DocumentID"))
        Dim line = detail.Tables("Prod").Rows.Cast(Of DataRow).Single()
        ' The one detail line shows the 4 issued.
        Assert.Equal(4D, CDec(line("OutQuantity")))
        Assert.Single(detail.Tables("ProdType").Rows)
        ' The issue's stock cost is 4 × rate 5 = 20.
        Assert.Equal(20D, CDec(Db.Query("SELECT Cost FROM Stock WHERE DocumentID = @p0", New Guid(header("DocumentID").ToString())).Rows(0)(0)))
        ' The issued quantity is also expected as an inward row in StockWip for the lot.
        Assert.Equal(4D, CDec(Db.Query("SELECT InQuantity FROM StockWip WHERE ProductArID = @p0", lot).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ReadsRightsAndAddsBlankReadRights()
        ' The user is a tag, and the menu name is "mnu" plus a tag, so both are new to the
        ' database.
        Dim user = Tag(), location = NewId(), company = NewId(), group = NewId(), form = NewId(), menu = "mnu" & Tag()
        Db.Execute("INSERT INTO comUserMstr (UserID) VALUES (@p0)", user)
        ' Puts the user in the group at the location and company, which is how the rights are
        ' reached.
        Db.Execute("INSERT INTO comUserGroupLocation (UserGroupLocationID, UserID, GroupID, LocationID, CompanyID) VALUES (@p0, @p1, @p2, @p3, @p4)", NewId(), user, group, location, company)
        Db.Execute("INSERT INTO ComForm (FormID, FormName) VALUES (@p0, @p1)", form, menu)
        ' The group may add but not edit. CanDelete is left unset.
        Db.Execute("INSERT INTO comRights (GroupRightsID, GroupID, FormID, CanAdd, CanEdit) VALUES (@p0, @p1, @p2, 'Y', 'N')", NewId(), group, form)
        Dim rights = issue.GetRightsLabels1(menu, "frmMiscIssue", location.ToString(), "L1", company.ToString(), user).Tables("Rights").Rows(0)
        ' The unset CanDelete is expected back as "N" next to the stored "Y" and "N".
        Assert.Equal({"Y", "N", "N"}, {rights("CanAdd"), rights("CanEdit"), rights("CanDelete")})
        Dim newMenu = "mnu" & Tag()
        ' Asking for rights on a menu name ComForm does not know is expected to add that form.
        issue.GetRightsLabels1(newMenu, "frmNew", location.ToString(), "L1", company.ToString(), user)
        Assert.Single(Db.Query("SELECT * FROM ComForm WHERE FormName = @p0", newMenu).Rows)
        issue.InsertReadRights("L1", user, "LB", "C1", "T", "frmMiscIssue")
        ' InsertReadRights runs twice with the same arguments. The single IbisRights row checked
        ' afterwards shows the second call added no duplicate.
        issue.InsertReadRights("L1", user, "LB", "C1", "T", "frmMiscIssue")
        ' The read-only row carries CanAdd "N".
        Assert.Equal("N", Db.Query("SELECT CanAdd FROM IbisRights WHERE USER_ID = @p0", user).Rows.Cast(Of DataRow).Single()(0))
    End Sub
End Class

<Collection("Database")>
Public Class StoresIstmTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsISTM for each test.
    ''' </summary>
    Private ReadOnly istm As New dsISTM

    <Fact>
    Public Sub ListsStoresProductsAndLots()
        Dim location = NewId(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' An approved quantity of 10 without Stock rows is enough for the lot to appear in the Ar
        ' list.
        Db.Execute("UPDATE ProductAr SET ApprovedQty = 10 WHERE ProductArID = @p0", lot)
        Assert.Single(istm.FillStore(location.ToString()).Tables("Store").Rows)
        ' The lists are built for the location, so the Ar list holds only this lot. The product
        ' list is picked by id.
        Dim lists = istm.FillProNAr(location.ToString())
        Assert.Single(lists.Tables("Product").Select("ProductID = '" & product.ToString() & "'"))
        Assert.Equal(lot.ToString(), lists.Tables("Ar").Rows.Cast(Of DataRow).Single()("ProductArID").ToString().ToLower())
    End Sub

    <Fact>
    Public Sub PostsTransferToSndStockUnderItsBatchRate()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' The product's SND id, an eight-character SND location id and a state code, all unique to
        ' this test.
        Dim sndProduct = "P" & Tag(), sndLocation = Tag().Substring(0, 8), state = "ST" & Tag().Substring(0, 4)
        Db.Execute("UPDATE Product SET SND_PROD_ID = @p1 WHERE ProductID = @p0", product, sndProduct)
        ' The lot's manufacturing date, which the SND ledger is expected to carry.
        Db.Execute("UPDATE ProductAr SET MfgDate = '2024-01-15', ExpiryDate = '2026-01-14' WHERE ProductArID = @p0", lot)
        Db.Execute("UPDATE comLocMstr SET SND_LOC_ID = @p1 WHERE LocationID = @p0", location, sndLocation)
        ' Adds a company only when comCompanyMstr is empty. Repeated runs keep one row, and the
        ' test does not depend on which company it is.
        Db.Execute("INSERT INTO comCompanyMstr (CompanyID, CompanyName) SELECT @p0, 'Company' WHERE NOT EXISTS (SELECT * FROM comCompanyMstr)", company)
        ' The SND location carries the account 'ACC1' and the state used to find the batch rate.
        Snd("INSERT INTO SndHOLocation (LOC_ID, LOC_ACC_ID, COM_ID, LOC_STATE) VALUES (@p0, 'ACC1', 'C1', @p1)", sndLocation, state)
        ' Adds the accounting year covering the document date only once, whichever test or run
        ' gets there first.
        Snd("INSERT INTO sndhoaccountingyear (Year_ID, year_begin, year_end) SELECT 'Y2425', '2024-04-01', '2025-03-31' WHERE NOT EXISTS (SELECT * FROM sndhoaccountingyear WHERE Year_ID = 'Y2425')")
        Dim arNumber = Db.Query("SELECT ArNumber FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0).ToString()
        Dim document = DocumentTable(company, location, store, "IST", #10/7/2024#)
        ' Lines carry quoted product and lot ids, the AR number as text and the quantity 6.
        Dim lines = Table("Product", "ItemID", "ArID", "Arnumber", "Quantity")
        lines.Rows.Add(Quoted(product), Quoted(lot), arNumber, "6")
        ' Each post opens its own connection to the "ERP" database, passes copies of the tables
        ' because a DataTable can belong to only one DataSet, and commits whatever message comes
        ' back.
        Dim post = Function(withLines As DataTable)
                       Using connection As New System.Data.SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP"))
                           connection.Open()
                           Dim transaction = connection.BeginTransaction()
                           Dim result = istm.CmdsndTransfer_Click_Qty(DataSetOf(document.Copy(), withLines.Copy()), connection, transaction)
                           transaction.Commit()
                           Return result
                       End Using
                   End Function
        ' With no SndBatchRate row for the batch yet, the transfer is refused with this message.
        Assert.Equal("Please define Batch Rate in SND", post(lines))
        ' The rate is keyed by SND product, SND location, batch (the AR number) and state. RATE4
        ' 12.5 is the rate the ledger is expected to show.
        Snd("INSERT INTO SndBatchRate (prod_ID, loc_ID, BATCH_ID, STATE_ID, RATE4, MRP) VALUES (@p0, @p1, @p2, @p3, 12.5, 20)", sndProduct, sndLocation, arNumber, state)
        ' A later line without a batch rate stops the whole transfer, the lines before it included.
        Dim unrated = NewLot(product, store, location), both = lines.Copy()
        both.Rows.Add(Quoted(product), Quoted(unrated), Db.Query("SELECT ArNumber FROM ProductAr WHERE ProductArID = @p0", unrated).Rows(0)(0), "1")
        ' The rated first line does not save alone: the whole transfer is refused.
        Assert.Equal("Please define Batch Rate in SND", post(both))
        ' With only the rated line, the transfer saves.
        Assert.Equal("Saved", post(lines))
        ' Exactly one ledger row is expected for the product at the SND location.
        Dim ledger = Snd("SELECT DOC_ID, IN_QTY, RATE, ACC_ID, MFG_DATE FROM sndStockLedger WHERE PROD_ID = @p0 AND LOC_ID = @p1", sndProduct, sndLocation).Rows.Cast(Of DataRow).Single()
        ' The quantity 6 comes from the line, and the rate 12.5 from RATE4.
        Assert.Equal({6D, 12.5D}, {CDec(ledger("IN_QTY")), CDec(ledger("RATE"))})
        ' The account comes from the SND location's LOC_ACC_ID.
        Assert.Equal("ACC1", ledger("ACC_ID"))
        ' The manufacturing date is expected to be copied from the lot.
        Assert.Equal(#1/15/2024#, ledger("MFG_DATE"))
        ' The SND document behind the ledger row has type "TGRN".
        Assert.Equal("TGRN", Snd("SELECT DOC_TYPE FROM SNDDOCUMENT WHERE DOC_ID = @p0", ledger("DOC_ID")).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TransfersLotToAnotherStoreAndOpensTransfer()
        Dim company = NewId(), location = LocationOf(company), source = NewStore(location), target = NewStore(location), product = NewProduct()
        ' The lot's landed rate of 3 is expected to carry over to the lot made in the target
        ' store.
        Dim lot = NewLot(product, source, location, 3D)
        ' 10 in at the source, from which 6 are moved.
        AddStock(lot, product, source, 10D)
        Dim document = DocumentTable(company, location, source, "IST", #10/7/2024#)
        ' ToStoreID is a column DocumentTable lacks. It names the store receiving the transfer.
        document.Columns.Add("ToStoreID")
        document.Rows(0)("ToStoreID") = target.ToString()
        ' The lines carry their ids as SQL literals, as the class pastes them into its SQL.
        Dim lines = Table("Product", "ITEMID", "ArID", "ArNumber", "Quantity")
        ' The header column here is "ITEMID", and the AR number is passed as read.
        lines.Rows.Add(Quoted(product), Quoted(lot), Db.Query("SELECT ArNumber FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0), "6")
        Assert.Equal("Document No.  1 Inserted Successfully", istm.InsertData(DataSetOf(document, lines)))
        ' A new lot is expected for the product in the target store, at the source lot's rate of
        ' 3.
        Dim copied = Db.Query("SELECT ProductArID, LandedRate FROM ProductAr WHERE ProductID = @p0 AND StoreID = @p1", product, target).Rows.Cast(Of DataRow).Single()
        Assert.Equal(3D, CDec(copied("LandedRate")))
        ' OpenData takes a raw SQL filter. The fresh location has one transfer.
        Dim opened = istm.OpenData("Document.LocationID = '" & location.ToString() & "'")
        Dim header = opened.Tables("Document").Rows.Cast(Of DataRow).Single()
        Assert.Equal(target.ToString(), header("ToStoreID").ToString().ToLower())
        Dim moves = Db.Query("SELECT ProductArID, StoreID, InQuantity, OutQuantity FROM Stock WHERE DocumentID = @p0", New Guid(header("DocumentID").ToString()))
        ' The target's new lot takes 6 in.
        Assert.Equal(6D, CDec(moves.Select("ProductArID = '" & copied("ProductArID").ToString() & "'").Single()("InQuantity")))
        ' The source lot gives 6 out.
        Assert.Equal(6D, CDec(moves.Select("ProductArID = '" & lot.ToString() & "'").Single()("OutQuantity")))
        Assert.Single(opened.Tables("Product").Select("DocumentID = '" & header("DocumentID").ToString() & "'"))
        ' Sums BalQty over every lot the physical count view shows for a store. The empty product
        ' type argument is how the test asks for all types.
        Dim balance = Function(store As Guid) New dsPhysical().cmdView_Click(store.ToString(), "", location.ToString()).Tables("Stock").AsEnumerable().Sum(Function(r) CDec(r("BalQty")))
        ' The source keeps 10 - 6 = 4, and the target holds 6.
        Assert.Equal({4D, 6D}, {balance(source), balance(target)})
    End Sub

    ''' <summary>A transfer of one unit of a new lot of each product into the store whose transfers post to SND, each lot rated in SND under the id given for it.</summary>
    Private Function SndTransfer(products() As Guid, sndIds() As String) As DataSet
        ' A fresh company, location, store and eight-character SND location for each call.
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), sndLocation = Tag().Substring(0, 8)
        Db.Execute("UPDATE comLocMstr SET SND_LOC_ID = @p1 WHERE LocationID = @p0", location, sndLocation)
        Db.Execute("INSERT INTO comCompanyMstr (CompanyID, CompanyName) SELECT @p0, 'Company' WHERE NOT EXISTS (SELECT * FROM comCompanyMstr)", company)
        ' The SND location has account 'ACC1' and state 'MH', which the batch rates below must
        ' match.
        Snd("INSERT INTO SndHOLocation (LOC_ID, LOC_ACC_ID, COM_ID, LOC_STATE) VALUES (@p0, 'ACC1', 'C1', 'MH')", sndLocation)
        ' Adds the accounting year covering the document date only if it is not there yet.
        Snd("INSERT INTO sndhoaccountingyear (Year_ID, year_begin, year_end) SELECT 'Y2425', '2024-04-01', '2025-03-31' WHERE NOT EXISTS (SELECT * FROM sndhoaccountingyear WHERE Year_ID = 'Y2425')")
        ' One header and an empty lines table that the loop fills.
        Dim document = DocumentTable(company, location, store, "IST", #10/7/2024#), lines = Table("Product", "ItemID", "ArID", "ArNumber", "Quantity")
        document.Columns.Add("ToStoreID")
        ' ToStoreID is set to the fixed store id the summary describes.
        document.Rows(0)("ToStoreID") = "60A7FA60-F81C-4F5D-9484-C6C6FE557256"
        For i = 0 To products.Length - 1
            ' A new lot per product, with its AR number read back for the line and the rate.
            Dim lot = NewLot(products(i), store, location), arNumber = Db.Query("SELECT ArNumber FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)
            Db.Execute("UPDATE ProductAr SET MfgDate = '2024-01-15', ExpiryDate = '2026-01-14' WHERE ProductArID = @p0", lot)
            ' A rate (RATE4 1) for the lot's batch under the SND id given for the product, at this
            ' SND location and state 'MH'.
            Snd("INSERT INTO SndBatchRate (prod_ID, loc_ID, BATCH_ID, STATE_ID, RATE4) VALUES (@p0, @p1, @p2, 'MH', 1)", sndIds(i), sndLocation, arNumber)
            ' One unit of each lot, with quoted ids.
            lines.Rows.Add(Quoted(products(i)), Quoted(lot), arNumber, "1")
        Next
        Return DataSetOf(document, lines)
    End Function

    <Fact>
    Public Sub PostsNothingToSndWhenTheTransferIsRefused()
        Dim product = NewProduct(), sndProduct = "P" & Tag()
        Db.Execute("UPDATE Product SET SND_PROD_ID = @p1 WHERE ProductID = @p0", product, sndProduct)
        ' Keeps the header row so the test can change its target and date between the two calls.
        Dim data = SndTransfer({product}, {sndProduct}), document = data.Tables("Document").Rows(0)
        ' A transfer to another store dated a day later leaves the SND one back-dated, and so refused.
        document("ToStoreID") = NewStore(New Guid(document("LocationID").ToString())).ToString()
        document("DocumentDate") = #10/8/2024#
        ' Its result is not checked, as it only sets up the later document.
        istm.InsertData(data)
        ' Back to the SND store and the earlier date.
        document("ToStoreID") = "60A7FA60-F81C-4F5D-9484-C6C6FE557256"
        document("DocumentDate") = #10/7/2024#
        ' InsertData is expected to throw ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() istm.InsertData(data))
        ' The refused transfer leaves no SND ledger row for the product.
        Assert.Empty(Snd("SELECT * FROM sndStockLedger WHERE PROD_ID = @p0", sndProduct).Rows)
    End Sub

    <Fact>
    Public Sub PostsTwoProductsNewToSndUnderIdsOfTheirOwn()
        ' A product new to SND takes the id after the highest one there.
        Dim last = Snd("SELECT PROD_ID FROM SndHoProduct").AsEnumerable().Select(Function(r) CLng(r(0))).DefaultIfEmpty(0).Max()
        ' D18 pads to 18 digits, so if the highest existing id is 41, the ids are
        ' "000000000000000042" and "000000000000000043".
        Dim ids = {(last + 1).ToString("D18"), (last + 2).ToString("D18")}
        ' Both products get lots, rates and lines under those ids in one transfer.
        Assert.Equal("Document No.  1 Inserted Successfully", istm.InsertData(SndTransfer({NewProduct(), NewProduct()}, ids)))
        ' Each product is expected to post one ledger row under its own new id.
        Assert.Equal(2, Snd("SELECT * FROM sndStockLedger WHERE PROD_ID IN (@p0, @p1)", ids(0), ids(1)).Rows.Count)
    End Sub
End Class

<Collection("Database")>
Public Class StoresDcProcessTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsDcProcess for each test.
    ''' </summary>
    Private ReadOnly process As New dsDcProcess

    Private Shared Function Form(ParamArray pairs() As Object) As DataSet
        ' Builds the one-row "Form" table the screen expects from alternating column names and
        ' values.
        Dim t As New DataTable("Form")
        For i = 0 To pairs.Length - 1 Step 2
            ' Each column takes the type of its value. A date value gives a Date column, a string
            ' a String column. The argument count must be even, and no value may be Nothing, since
            ' GetType is called on it.
            t.Columns.Add(CStr(pairs(i)), pairs(i + 1).GetType())
        Next
        ' The row takes every second argument, starting from the first value. For example, ("A",
        ' "x", "B", 2) gives A = "x" and B = 2.
        t.Rows.Add(Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) pairs(2 * i + 1)).ToArray())
        Return DataSetOf(t)
    End Function

    Private Shared Function NewChallan(location As Guid, definition As Guid, customer As Guid, challanDate As Date) As Guid
        Dim document = NewId()
        ' The challan document has type 'DC', a tagged user number and the given date.
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentDate, DocumentType, LocationID) VALUES (@p0, @p1, @p2, 'DC', @p3)", document, "DC" & Tag(), challanDate, location)
        ' Links the challan to the customer and the challan definition.
        Db.Execute("INSERT INTO DeliveryChallan (DeliveryChallanID, DocumentID, AccountID, DeliveryChallanDefinationID) VALUES (@p0, @p1, @p2, @p3)", NewId(), document, customer, definition)
        Return document
    End Function

    <Fact>
    Public Sub LoadsChallanTypesAndOtherLocations()
        Dim location = LocationOf(NewId()), definition = NewId()
        Db.Execute("INSERT INTO DeliveryChallanDefination (DeliveryChallanDefinationID, Name) VALUES (@p0, 'Export')", definition)
        ' The load takes the location inside a one-row form table.
        Dim ds = process.frmDcProcess_Load(Form("LocationID", location.ToString()))
        ' The challan types include the new definition, matched on the lower-case column name the
        ' screen returns.
        Assert.Single(ds.Tables("DCDef").Select("deliverychallandefinationID = '" & definition.ToString() & "'"))
        ' The "Location" list is expected to leave out the current location.
        Assert.Empty(ds.Tables("Location").Select("LocationID = '" & location.ToString() & "'"))
        ' The "Location1" list holds the current location only.
        Assert.Single(ds.Tables("Location1").Rows)
        ' Only the presence of the payment terms table is checked.
        Assert.NotNull(ds.Tables("PayTerms"))
    End Sub

    <Fact>
    Public Sub ViewsPendingChallansAndUpdatesThemOnce()
        Dim location = LocationOf(NewId()), definition = NewId(), customer = NewId()
        Db.Execute("INSERT INTO comCustomerMstr (CustomerID, CustomerCode, CustomerName) VALUES (@p0, 'B1', 'Buyer')", customer)
        ' This challan falls inside the view's date window.
        Dim challan = NewChallan(location, definition, customer, #11/8/2024#)
        ' This one falls after the window's end date, so no view may return it.
        NewChallan(location, definition, customer, #12/20/2024#)
        ' The view filters by definition, location, date window, an empty document number and a
        ' status.
        Dim view = Function(status As String) process.cmdView_Click(Form("DeliveryChallanDefinationID", definition.ToString(), "LocationID", location.ToString(),
            "FromDate", #11/1/2024#, "ToDate", #11/30/2024#, "UserDocumentNumber", "", "Status", status)).Tables("DC").Rows
        ' While pending, only the challan inside the window appears.
        Assert.Equal(challan, view("Pending").Cast(Of DataRow).Single()("DocumentID"))
        ' Port and payment terms are new codes under two fixed code types.
        Dim port = NewCode(New Guid("EDBDBBD2-BD67-4F1C-9AE4-C586C9714C43")), terms = NewCode(New Guid("515402C5-7BB0-4D26-A3DC-E77771F79633"))
        ' The update form carries vehicle, terms, both ports, consignee, container and package
        ' text, plus the challan's document id.
        Dim update = Form("VehicleNumber", "MH-01", "PaymentTermsID", terms.ToString(), "LoadingPortID", port.ToString(), "DischargePortID", port.ToString(),
            "ConsigneeID", customer.ToString(), "ContainerDesc", "20ft", "PackageDesc", "Drums", "DocumentID", challan.ToString())
        ' The first update succeeds.
        Assert.Equal("Data Updated sucessfully", process.cmdUpdate_Click(update))
        ' A second update of the same challan is refused with this message.
        Assert.Equal("Cannot update data as data has already been update by other user", process.cmdUpdate_Click(update))
        ' Once updated, the challan leaves the pending view.
        Assert.Empty(view("Pending"))
        ' The updated view shows the consignee's customer name as ConsigneerName.
        Assert.Equal("Buyer", view("Updated").Cast(Of DataRow).Single()("ConsigneerName"))
    End Sub
End Class

<Collection("Database")>
Public Class StoresSamplingApprovalTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsSamplingApproval for each test.
    ''' </summary>
    Private ReadOnly approval As New dsSamplingApproval

    Private Shared Function Criteria(location As Guid, stage As String, Optional productType As Object = Nothing) As DataSet
        Dim t = Table("Criteria", "LocationID", "Stage", "DocType")
        ' ProductTypeID is a typed Guid column, so an omitted type is stored as DBNull. The
        ' document type is always "CPG".
        t.Columns.Add("ProductTypeID", GetType(Guid))
        t.Rows.Add(location.ToString(), stage, "CPG", If(productType, DBNull.Value))
        Return DataSetOf(t)
    End Function

    <Fact>
    Public Sub LoadsReceiptStoresOfLocation()
        ' One store of the receipt type and one plain store at a fresh location.
        Dim location = NewId(), receipt = NewStore(location, New Guid("C013FA8D-3FA9-11D6-B3AE-0050BA899FDD"))
        NewStore(location)
        Dim ds = approval.frmSampling_Load(Criteria(location, "Sampling"))
        ' Only the typed store is expected in the list.
        Assert.Equal(receipt.ToString(), ds.Tables("Store").Rows.Cast(Of DataRow).Single()("StoreID").ToString().ToLower())
        Assert.NotEmpty(ds.Tables("producttype").Rows)
    End Sub

    <Fact>
    Public Sub ViewsChangesAwaitingSamplingOrApproval()
        Dim location = NewId(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' The product's sampling quantity of 2.
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, SamplingQuantity) VALUES (@p0, @p1, 2)", NewId(), product)
        ' One change document in status "New" and one in "Sampling". Each uses its status as its
        ' user number, so the asserts can tell them apart.
        For Each status In {"New", "Sampling"}
            Dim document = NewId()
            Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentType, LocationID) VALUES (@p0, @p1, 'CPG', @p2)", document, status, location)
            ' The change moves 5 of the lot, and the new lot id is the same lot.
            Db.Execute("INSERT INTO ChangePharmaGroup (ChangePharmaGroupID, DocumentID, ProductArID, NewProdutArID, Status, TransferQty) VALUES (@p0, @p1, @p2, @p2, @p3, 5)", NewId(), document, lot, status)
        Next
        Dim type = ProductTypeOf(product)
        ' The "Sampling" stage with the product's type lists only the "New" document.
        Assert.Equal("New", approval.cmdView_Click(Criteria(location, "Sampling", type)).Tables("Sampling").Rows.Cast(Of DataRow).Single()("UserDocumentNumber"))
        ' The "Approval" stage, here without a type filter, lists only the document already in
        ' sampling.
        Dim approving = approval.cmdView_Click(Criteria(location, "Approval"))
        Assert.Equal("Sampling", approving.Tables("Sampling").Rows.Cast(Of DataRow).Single()("UserDocumentNumber"))
        ' No QC parameters exist for the product, so the parameter table is empty.
        Assert.Empty(approving.Tables("Parameter").Rows)
    End Sub
End Class

<Collection("Database")>
Public Class StoresSamApprovalTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsSAMApproval for each test.
    ''' </summary>
    Private ReadOnly approval As New dsSAMApproval

    ''' <summary>An adjustment saved through the SAM quantity screen: returns its document id.</summary>
    Private Shared Function SavedAdjustment(location As Guid, store As Guid, product As Guid, lot As Guid, bookQty As Decimal, countQty As Decimal) As Guid
        ' A fresh company, with the count at rate 2.
        Dim ds = DataSetOf(DocumentTable(NewId(), location, store, "SAQ", #7/4/2024#), SamTable(product, lot, bookQty, countQty, 2D))
        ' Saves through the SAM quantity screen. Its message is ignored.
        Call New dsSamQuantity().InsertData(ds)
        ' The document id is read back from the SamData row of the lot.
        Return CType(Db.Query("SELECT DocumentID FROM SamData WHERE ProductArID = @p0", lot).Rows(0)(0), Guid)
    End Function

    ''' <summary>A new revaluation of the lot to a rate of 12.5: returns its document id.</summary>
    Private Shared Function Revaluation(location As Guid, product As Guid, lot As Guid) As Guid
        Dim document = NewId()
        ' A revaluation document with type 'SAV'.
        Db.Execute("INSERT INTO Document (DocumentID, DocumentType, LocationID) VALUES (@p0, 'SAV', @p1)", document, location)
        ' The ProductionDocument row starts as 'NEW'. Approval and rejection change this status.
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, Status) VALUES (@p0, @p1, 'NEW')", NewId(), document)
        ' The new rate of 12.5 that approval is expected to write to the lot.
        Db.Execute("INSERT INTO SamData (SamDataID, DocumentID, ProductID, ProductArID, NewRate) VALUES (@p0, @p1, @p2, @p3, 12.5)", NewId(), document, product, lot)
        Return document
    End Function

    <Fact>
    Public Sub OpensNewAdjustmentsAndApprovesOne()
        Dim location = NewId(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' Book 9 and count 5 at rate 2 give an out-movement of 4 worth 8.
        Dim document = SavedAdjustment(location, store, product, lot, 9D, 5D)
        ' OpenAPPISS takes the document type and a raw SQL filter.
        Dim opened = approval.OpenAPPISS("SAQ", "Document.DocumentID = '" & document.ToString() & "'")
        Assert.Single(opened.Tables("SamHdr").Rows)
        Assert.Single(opened.Tables("SamData").Select("ProductArID = '" & lot.ToString() & "'"))
        ' UpdateData returns an empty string on success.
        Assert.Equal("", approval.UpdateData(document.ToString(), "SAQ", "boss", #7/5/2024#))
        Assert.Equal("Approved", Db.Query("SELECT Status FROM ProductionDocument WHERE DocumentID = @p0", document).Rows(0)(0))
        ' Approval is expected to set IsPosted on the stock row that saving left unposted.
        Assert.True(CBool(PostedStock(document)("IsPosted")))
        ' The approval date passed in is stored on the document.
        Assert.Equal(#7/5/2024#, Db.Query("SELECT ApprovedDate FROM Document WHERE DocumentID = @p0", document).Rows(0)(0))
        ' Once approved, the document no longer opens as pending.
        Assert.Empty(approval.OpenAPPISS("SAQ", "Document.DocumentID = '" & document.ToString() & "'").Tables("SamHdr").Rows)
    End Sub

    <Fact>
    Public Sub ApprovesRevaluationAtItsNewRate()
        Dim location = NewId(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location, 10D)
        Dim document = Revaluation(location, product, lot)
        Assert.Equal("", approval.UpdateData(document.ToString(), "SAV", "boss", #7/5/2024#))
        ' Approving the revaluation moves the lot's landed rate from 10 to 12.5.
        Assert.Equal(12.5D, CDec(Db.Query("SELECT LandedRate FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
        ' The approver name passed in is stored as ApprovedBy.
        Assert.Equal("boss", Db.Query("SELECT ApprovedBy FROM Document WHERE DocumentID = @p0", document).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PostsAdjustmentValueToInventoryAccounts()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        Dim document = SavedAdjustment(location, store, product, lot, 9D, 5D)
        Dim debit = NewId(), credit = NewId()
        ' Maps the SAQ document type and the product's type to one debit account (D1) and one
        ' credit account (C1).
        Db.Execute("INSERT INTO FaInvAccountMapping (D1AccountID, C1AccountId, ProductTypeID, Doc_type) VALUES (@p0, @p1, @p2, 'SAQ')", debit, credit, ProductTypeOf(product))
        Db.Execute("INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, AccountType) VALUES (@p0, 'INV', 'Inventory', 'GLDR'), (@p1, 'ADJ', 'Adjustment', 'GLDR')", debit, credit)
        ' A month period of the location covering the posting date passed below.
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, FromDate, Upto_Date, LocationID) VALUES (@p0, @p1, 1, '2024-07-01', '2024-07-31', @p2)", NewId(), NewId(), location)
        ' The test opens its own connection and transaction and passes the command and connection,
        ' since InsertfaDetails takes both from the caller.
        Using connection As New System.Data.SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP")), command = connection.CreateCommand()
            connection.Open()
            command.Transaction = connection.BeginTransaction()
            ' The date goes in as text, with the approver.
            approval.InsertfaDetails(document.ToString(), "SAQ", location.ToString(), "07/05/2024", "boss", command, connection)
            command.Transaction.Commit()
        End Using
        Dim ledger = Db.Query("SELECT AccountID, Debit, Credit FROM faGeneralLedger WHERE AccountID IN (@p0, @p1)", debit, credit)
        ' The adjustment's value of (9 - 5) × 2 = 8 is expected as a debit on D1.
        Assert.Equal(8D, CDec(ledger.Select("AccountID = '" & debit.ToString() & "'").Single()("Debit")))
        ' The same 8 is expected as a credit on C1.
        Assert.Equal(8D, CDec(ledger.Select("AccountID = '" & credit.ToString() & "'").Single()("Credit")))
    End Sub

    <Fact>
    Public Sub PostsSecondAccountPairOfTheMappingAsDebitAndCredit()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        Dim document = SavedAdjustment(location, store, product, lot, 9D, 5D)
        Dim debit = NewId(), credit = NewId(), debit2 = NewId(), credit2 = NewId()
        ' The mapping has a second pair, D2 and C2, next to D1 and C1.
        Db.Execute("INSERT INTO FaInvAccountMapping (D1AccountID, C1AccountId, D2AccountID, C2AccountId, ProductTypeID, Doc_type) VALUES (@p0, @p1, @p2, @p3, @p4, 'SAQ')", debit, credit, debit2, credit2, ProductTypeOf(product))
        Db.Execute("INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, AccountType) VALUES (@p0, 'INV', 'Inventory', 'GLDR'), (@p1, 'ADJ', 'Adjustment', 'GLDR'), (@p2, 'INV2', 'Inventory 2', 'GLDR'), (@p3, 'ADJ2', 'Adjustment 2', 'GLDR')", debit, credit, debit2, credit2)
        ' A month period of the location covering the posting date.
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, FromDate, Upto_Date, LocationID) VALUES (@p0, @p1, 1, '2024-07-01', '2024-07-31', @p2)", NewId(), NewId(), location)
        Using connection As New System.Data.SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP")), command = connection.CreateCommand()
            connection.Open()
            command.Transaction = connection.BeginTransaction()
            approval.InsertfaDetails(document.ToString(), "SAQ", location.ToString(), "07/05/2024", "boss", command, connection)
            command.Transaction.Commit()
        End Using
        Dim ledger = Db.Query("SELECT AccountID, Debit, Credit FROM faGeneralLedger WHERE AccountID = @p0", credit2).Rows.Cast(Of DataRow).Single()
        ' The second credit account gets 8 as a credit and 0 as a debit.
        Assert.Equal({0D, 8D}, {CDec(ledger("Debit")), CDec(ledger("Credit"))})
    End Sub

    <Fact>
    Public Sub RejectsAdjustmentAndReleasesAllocatedShortage()
        Dim location = NewId(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' 10 allocated on the lot before the adjustment.
        Db.Execute("UPDATE ProductAr SET AllocatedQty = 10 WHERE ProductArID = @p0", lot)
        Dim document = SavedAdjustment(location, store, product, lot, 9D, 5D)
        ' RejectData also returns an empty string on success.
        Assert.Equal("", approval.RejectData(document.ToString(), "SAQ", "boss", #7/5/2024#))
        Assert.Equal("Rejected", Db.Query("SELECT Status FROM ProductionDocument WHERE DocumentID = @p0", document).Rows(0)(0))
        ' The document itself is expected to become "Cancelled".
        Assert.Equal("Cancelled", Db.Query("SELECT Status FROM Document WHERE DocumentID = @p0", document).Rows(0)(0))
        ' Rejecting the 9 - 5 = 4 short releases it from the allocation: 10 - 4 = 6.
        Assert.Equal(6D, CDec(Db.Query("SELECT AllocatedQty FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RejectsRevaluationAndKeepsTheLotRate()
        Dim location = NewId(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location, 10D)
        Dim document = Revaluation(location, product, lot)
        Assert.Equal("", approval.RejectData(document.ToString(), "SAV", "boss", #7/5/2024#))
        ' After rejection, the lot keeps its rate of 10, not the 12.5 asked for.
        Assert.Equal(10D, CDec(Db.Query("SELECT LandedRate FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0)))
        Assert.Equal("Rejected", Db.Query("SELECT Status FROM ProductionDocument WHERE DocumentID = @p0", document).Rows(0)(0))
        ' The document is cancelled and ApprovedBy stays DBNull.
        Assert.Equal({"Cancelled", DBNull.Value}, Db.Query("SELECT Status, ApprovedBy FROM Document WHERE DocumentID = @p0", document).Rows(0).ItemArray)
    End Sub
End Class

<Collection("Database")>
Public Class StoresGrnTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsGRN for each test.
    ''' </summary>
    Private ReadOnly grn As New dsGRN

    <Fact>
    Public Sub ListsGrnTypesLocationsAndSuppliers()
        Dim definition = NewId(), location = LocationOf(NewId()), supplier = NewId()
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, Code) VALUES (@p0, 'Purchase', 'GP')", definition)
        Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierCode, SupplierName) VALUES (@p0, 'S1', 'Supplier')", supplier)
        ' The GRN type list spans the whole database, so the new definition is picked by id.
        Assert.Single(grn.GetGRNType().Tables("GRNType").Select("GRNDefinationID = '" & definition.ToString() & "'"))
        ' FillCurrentLocation returns the one location asked for.
        Assert.Equal(location.ToString(), grn.FillCurrentLocation(location.ToString()).Tables("CurLoc").Rows.Cast(Of DataRow).Single()("LocationID").ToString().ToLower())
        Assert.Single(grn.FillLocation().Tables("Loc").Select("LocationID = '" & location.ToString() & "'"))
        Assert.Single(grn.FillSuppliers().Tables("Supp").Select("supplierId = '" & supplier.ToString() & "'"))
        ' GetNewID is expected to return a string that parses as a GUID.
        Assert.True(Guid.TryParse(grn.GetNewID(), Nothing))
    End Sub

    ''' <summary>A receipt as the GRN screen sends it: its text fields are SQL literals, as the class pastes them in.</summary>
    Private Shared Function ReceiptData(company As Guid, location As Guid, year As Guid, definition As Guid, supplier As Guid, store As Guid, product As Guid, order As String) As DataSet
        ' The header values go in as strings, with typed DocumentDate and LoginDate columns added
        ' after them.
        Dim document = Table("Document", "CompanyID", "LocationID", "LobID", "YearID", "Remarks", "User", "UserID")
        document.Columns.Add("DocumentDate", GetType(Date)) : document.Columns.Add("LoginDate", GetType(Date))
        document.Rows.Add(company.ToString(), location.ToString(), NewId().ToString(), year.ToString(), "Received", "stores", "u1", #4/1/2024#, #4/1/2024#)
        Dim header = Table("GRNDetails", "GRNDefinationID", "AccountID", "GateEntryNumber", "ChallanNumber", "InvoiceNumber", "LRNumber", "TransportID", "GRNAmount", "CenvatAmount", "Remarks", "InvoiceType")
        For Each column In {"GateEntryDate", "ChallanDate", "InvoiceDate", "LRDate"}
            ' Each header date column defaults to the placeholder date, so only ChallanDate needs
            ' setting.
            header.Columns.Add(column, GetType(Date)).DefaultValue = DateSerial(1899, 12, 31)
        Next
        ' The text values are SQL literals: "'GE1'" and "'CH1'" are quoted, and "Null" stands for
        ' SQL NULL. GRNAmount is "250".
        header.Rows.Add(definition.ToString(), supplier.ToString(), "'GE1'", "'CH1'", "Null", "Null", "Null", "250", "0", "Null", "")
        header.Rows(0)("ChallanDate") = #3/30/2024#
        ' The GRNProduct columns are the ones the screen reads, in the order the row below fills
        ' them.
        Dim lines = Table("GRNProduct", "PoID", "ItemID", "StoreID", "StdID", "BatchNo", "ReceivedQty", "ProcSourceID", "LandedRate", "ConvFactor", "ExgRate", "ChallanQty", "Packages",
                          "ManufacturerID", "MfgDate", "ExpBBU", "Remarks", "CurrencyID", "LCostFlag", "POUOM", "StoreUOM", "ReturnTypeID", "Manufacturer", "SecUomID", "secReceivedQty", "Potency")
        ' ItemID goes in bare while StoreID and BatchNo are quoted. ReceivedQty and ChallanQty are
        ' 10, LandedRate 25 and Packages 2.
        lines.Rows.Add(order, product.ToString(), Quoted(store), "", "'B-77'", "10", "Null", "25", "1", "1", "10", "2", "", "", "", "Null", "", "0", "", "", "", "", "Null", "0", "0")
        Return DataSetOf(document, header, lines)
    End Function

    <Fact>
    Public Sub ReceivesGoodsIntoQuarantineUnderNewGrnAndLotNumbers()
        ' A fresh company and location, with the year, definition, supplier, store, product and
        ' the company's default currency.
        Dim company = NewId(), location = LocationOf(company), year = NewId(), definition = NewId(), supplier = NewId(), store = NewStore(location), product = NewProduct(), currency = NewId()
        ' The financial year code "2425" ends the expected GRN number.
        Db.Execute("INSERT INTO comYearMstr (YearPK, FinYear, LocationID) VALUES (@p0, '2425', @p1)", year, location)
        ' The definition's prefix "GP" starts the expected GRN number.
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, GRNTypeID, GrnPrefix) VALUES (@p0, 'Purchase', @p1, 'GP')", definition, NewId())
        ' Of the company's two currencies, only this one is marked default, and the receipt header
        ' is expected to take it.
        Db.Execute("INSERT INTO Currency (CurrencyID, Code, Name, CompanyID, [DEFAULT]) VALUES (@p0, 'INR', 'Rupee', @p1, 'Y')", currency, company)
        Db.Execute("INSERT INTO Currency (CurrencyID, Code, Name, CompanyID, [DEFAULT]) VALUES (@p0, 'USD', 'Dollar', @p1, 'N')", NewId(), company)
        ' The product type's prefix "RM" appears in the expected lot number.
        Db.Execute("UPDATE ProductType SET Prefix = 'RM' WHERE ProductTypeID = @p0", ProductTypeOf(product))
        ' The product needs a lot (IsArRequired 1), so the receipt is expected to wait in
        ' quarantine.
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, IsArRequired) VALUES (@p0, @p1, 1)", NewId(), product)
        ' The GRN type id is read back from the definition for InsertData.
        Dim typeId = Db.Query("SELECT GRNTypeID FROM GRNDefination WHERE GRNDefinationID = @p0", definition).Rows(0)(0).ToString()
        ' The first receipt in this year and location is expected to be number 0001, between the
        ' prefix and the year code.
        Assert.Equal("GP/0001/2425", grn.InsertData(ReceiptData(company, location, year, definition, supplier, store, product, ""), #4/1/2024#, typeId, ""))
        Dim header = Db.Query("SELECT DocumentID, CurrencyID, ExchangeRate FROM Document WHERE UserDocumentNumber = 'GP/0001/2425' AND LocationID = @p0", location).Rows(0)
        Dim document = header("DocumentID")
        Assert.Equal(currency, header("CurrencyID"))
        ' With the default currency, the exchange rate is 1.
        Assert.Equal(1D, CDec(header("ExchangeRate")))
        Dim line = Db.Query("SELECT s.StoreID, s.Batch, s.InQuantity, s.Cost, p.Status, p.LotNo, p.ChallanQty FROM Stock s JOIN StockPurchase p ON p.StockID = s.StockID WHERE s.DocumentID = @p0", document).Rows.Cast(Of DataRow).Single()
        ' The batch is stored without the quotes it was sent with. The line waits in quarantine
        ' under a new lot number carrying the type prefix.
        Assert.Equal({"B-77", "Quarantine", "L2024-RM-0001"}, {line("Batch"), line("Status"), line("LotNo")})
        Assert.Equal(store, line("StoreID"))
        ' The 10 received come in.
        Assert.Equal(10D, CDec(line("InQuantity")))
        ' The opened header shows the challan number without quotes.
        Assert.Equal("CH1", grn.openGRNDetailData(document.ToString()).Tables("GRNDetails").Rows(0)("ChallanNumber"))
        ' Document tracking starts at "New".
        Assert.Equal("New", Db.Query("SELECT Status FROM DocumentTracking WHERE DocumentID = @p0", document).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EditsGrnLinesAndCountsTheOrderAgain()
        Dim location = LocationOf(NewId()), orderLine As Guid, data As DataSet = Nothing
        ' A receipt of 10 against an order line of 100 with 40 already received.
        Dim document = ReceiptAgainstOrder(location, orderLine, data)
        ' Points the order's RefId at itself, which the edit and add tests need before UpdateData.
        Db.Execute("UPDATE PurchaseOrder SET RefId = PurchaseOrderID WHERE PurchaseOrderID = (SELECT PurchaseOrderID FROM PurchaseOrderProduct WHERE PurchaseOrderProductID = @p0)", orderLine)
        ' The receipt's one stock line.
        Dim stock = CType(Db.Query("SELECT StockID FROM Stock WHERE DocumentID = @p0", document).Rows(0)(0), Guid)
        Dim line = data.Tables("GRNProduct")
        ' The stockID column, quoted, tells the update which existing line a grid row is.
        line.Columns.Add("stockID")
        ' The line is edited to 12 received and 12 on the challan.
        line.Rows(0)("stockID") = Quoted(stock) : line.Rows(0)("ReceivedQty") = "12" : line.Rows(0)("ChallanQty") = "12"
        ' The new challan number is sent quoted.
        data.Tables("GRNDetails").Rows(0)("ChallanNumber") = "'CH2'"
        ' UpdateData returns the challan number as sent, quotes included. The GRN type argument is
        ' the same fixed id ReceiptAgainstOrder used.
        Assert.Equal("'CH2'", grn.UpdateData(data, #4/1/2024#, "0B0F8891-6BD2-11D6-9EF3-0000E873C734", document.ToString()))
        Assert.Equal("CH2", Db.Query("SELECT ChallanNumber FROM GRNData WHERE DocumentID = @p0", document).Rows(0)(0))
        Dim edited = Db.Query("SELECT s.InQuantity, s.Cost, p.ReceivedQty FROM Stock s JOIN StockPurchase p ON p.StockID = s.StockID WHERE s.StockID = @p0", stock).Rows(0)
        ' The edited line holds 12 in, a cost of 12 × 25 = 300, and 12 received.
        Assert.Equal({12D, 300D, 12D}, {CDec(edited("InQuantity")), CDec(edited("Cost")), CDec(edited("ReceivedQty"))})
        ' The order counts 40 + 12 = 52: the edit replaces the earlier 10 instead of adding to it.
        Assert.Equal(52D, CDec(Db.Query("SELECT ReceivedQuantity FROM PurchaseOrderProduct WHERE PurchaseOrderProductID = @p0", orderLine).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub AddsLineToGrnFromItsSupplier()
        Dim location = LocationOf(NewId()), orderLine As Guid, data As DataSet = Nothing
        Dim document = ReceiptAgainstOrder(location, orderLine, data)
        Db.Execute("UPDATE PurchaseOrder SET RefId = PurchaseOrderID WHERE PurchaseOrderID = (SELECT PurchaseOrderID FROM PurchaseOrderProduct WHERE PurchaseOrderProductID = @p0)", orderLine)
        Dim stock = CType(Db.Query("SELECT StockID FROM Stock WHERE DocumentID = @p0", document).Rows(0)(0), Guid)
        ' The supplier stored on the receipt header.
        Dim supplier = Db.Query("SELECT AccountID FROM GRNData WHERE DocumentID = @p0", document).Rows(0)(0)
        Dim lines = data.Tables("GRNProduct")
        lines.Columns.Add("stockID")
        lines.Rows(0)("stockID") = Quoted(stock)
        ' ImportRow copies the existing line as a second row.
        lines.ImportRow(lines.Rows(0))
        ' The copy has an empty stockID, marking it as a new line, with 5 received and an empty
        ' standard id.
        lines.Rows(1)("stockID") = "" : lines.Rows(1)("ReceivedQty") = "5" : lines.Rows(1)("ChallanQty") = "5" : lines.Rows(1)("StdID") = Guid.Empty.ToString()
        grn.UpdateData(data, #4/1/2024#, "0B0F8891-6BD2-11D6-9EF3-0000E873C734", document.ToString())
        ' Exactly one stock line besides the original is expected.
        Dim added = Db.Query("SELECT s.AccountID, p.Status, p.SupplierStandardID FROM Stock s JOIN StockPurchase p ON p.StockID = s.StockID WHERE s.DocumentID = @p0 AND s.StockID <> @p1", document, stock).Rows.Cast(Of DataRow).Single()
        ' The added line takes the header's supplier, waits in quarantine and keeps the empty
        ' standard id.
        Assert.Equal({supplier, "Quarantine", Guid.Empty}, {added("AccountID"), added("Status"), added("SupplierStandardID")})
        ' The order counts 40 + 10 + 5 = 55.
        Assert.Equal(55D, CDec(Db.Query("SELECT ReceivedQuantity FROM PurchaseOrderProduct WHERE PurchaseOrderProductID = @p0", orderLine).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SendsReceiptOfProductWithoutQcStraightToSamplingAtOrderCost()
        Dim location = LocationOf(NewId()), orderLine As Guid, data As DataSet = Nothing
        ' The last argument False makes the product need no lot (IsArRequired 0).
        Dim document = ReceiptAgainstOrder(location, orderLine, data, False)
        ' Joins each stock line to its purchase row and its lot.
        Dim line = Db.Query("SELECT a.ArNumber, a.Status AS LotStatus, a.LandedRate, a.SupplierID, s.Status, p.Status AS PurchaseStatus FROM Stock s JOIN StockPurchase p ON p.StockID = s.StockID " &
                            "JOIN ProductAr a ON a.ProductArID = s.ProductArID WHERE s.DocumentID = @p0", document).Rows.Cast(Of DataRow).Single()
        ' Without quality control, the receipt gets its lot at once and goes straight to sampling
        ' on the lot, stock and purchase rows.
        Assert.Equal({"L2024-RM-0001", "Sampling", "Sampling", "Sampling"}, {line("ArNumber"), line("LotStatus"), line("Status"), line("PurchaseStatus")})
        ' The lot's landed rate is the order line's landed cost of 25.
        Assert.Equal(25D, CDec(line("LandedRate")))
        ' The lot's supplier is the receipt's supplier.
        Assert.Equal(Db.Query("SELECT AccountID FROM GRNData WHERE DocumentID = @p0", document).Rows(0)(0), line("SupplierID"))
    End Sub

    <Fact>
    Public Sub ReceivesGoodsEnteredByUserWhoseNameHoldsAQuote()
        ' The GRN type id is a fresh id here, passed through as is.
        Dim company = NewId(), location = LocationOf(company), year = NewId(), definition = NewId(), product = NewProduct(), typeId = NewId()
        Db.Execute("INSERT INTO comYearMstr (YearPK, FinYear, LocationID) VALUES (@p0, '2425', @p1)", year, location)
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, GRNTypeID, GrnPrefix) VALUES (@p0, 'Purchase', @p1, 'GP')", definition, typeId)
        Db.Execute("INSERT INTO Currency (CurrencyID, Code, Name, CompanyID, [DEFAULT]) VALUES (@p0, 'INR', 'Rupee', @p1, 'Y')", NewId(), company)
        Db.Execute("UPDATE ProductType SET Prefix = 'RM' WHERE ProductTypeID = @p0", ProductTypeOf(product))
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, IsArRequired) VALUES (@p0, @p1, 1)", NewId(), product)
        Dim data = ReceiptData(company, location, year, definition, NewId(), NewStore(location), product, "")
        ' The user name now contains an apostrophe, and must be stored unchanged.
        data.Tables("Document").Rows(0)("User") = "D'Souza"
        ' InsertData returns the GRN number, which the lookup below uses.
        Dim grnNo = grn.InsertData(data, #4/1/2024#, typeId.ToString(), "")
        ' PreparedBy holds the user name as sent and CreatedBy the user id.
        Assert.Equal({"D'Souza", "u1"}, Db.Query("SELECT PreparedBy, CreatedBy FROM Document WHERE UserDocumentNumber = @p0 AND LocationID = @p1", grnNo, location).Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub ReceivesStockTransferWhoseRemarksHoldAQuote()
        ' The GRN type is a fixed stock-transfer type.
        Dim company = NewId(), location = LocationOf(company), year = NewId(), definition = NewId(), store = NewStore(location), product = NewProduct(), challan = NewId(), stmIn = "22516CFC-E42B-4C26-9AFD-D5D40F63B752"
        Db.Execute("INSERT INTO comYearMstr (YearPK, FinYear, LocationID) VALUES (@p0, '2425', @p1)", year, location)
        ' The transfer definition has prefix "GT", and grnsamplingapprovalreqd is 'True'.
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, GRNTypeID, GrnPrefix, grnsamplingapprovalreqd) VALUES (@p0, 'Transfer', @p1, 'GT', 'True')", definition, New Guid(stmIn))
        Db.Execute("UPDATE ProductType SET Prefix = 'RM' WHERE ProductTypeID = @p0", ProductTypeOf(product))
        ' A challan row for the InTransitID to point at.
        Db.Execute("INSERT INTO DeliveryChallan (DeliveryChallanID, DocumentID) VALUES (@p0, @p1)", NewId(), challan)
        Dim data = ReceiptData(company, location, year, definition, NewId(), store, product, "")
        ' The transfer receipt needs two columns ReceiptData lacks: CurrencyID on the document and
        ' InTransitID on the header.
        data.Tables("Document").Columns.Add("CurrencyID") : data.Tables("GRNDetails").Columns.Add("InTransitID")
        ' The remarks contain an apostrophe and must be stored unchanged.
        data.Tables("Document").Rows(0)("CurrencyID") = NewId().ToString() : data.Tables("Document").Rows(0)("Remarks") = "Sent by O'Brien"
        data.Tables("GRNDetails").Rows(0)("InTransitID") = challan.ToString()
        Dim line = data.Tables("GRNProduct").Rows(0)
        ' No manufacturer, and placeholder dates for manufacture and expiry.
        line("ManufacturerID") = "Null" : line("MfgDate") = DateSerial(1899, 12, 31) : line("ExpBBU") = DateSerial(1899, 12, 31)
        ' InsertSTMData returns the GRN number.
        Dim grnNo = grn.InsertSTMData(data, #4/1/2024#, stmIn)
        Dim header = Db.Query("SELECT Remarks, CompanyID, PreparedBy, CreatedBy, PreparedDate FROM Document WHERE UserDocumentNumber = @p0 AND LocationID = @p1", grnNo, location).Rows(0)
        ' Remarks, company, user name, user id and login date are expected exactly as sent.
        Assert.Equal({"Sent by O'Brien", company, "stores", "u1", #4/1/2024#}, header.ItemArray)
    End Sub

    ''' <summary>A goods receipt of 10 against an order of 100 with 40 received; returns the GRN's document id and the order line.</summary>
    Private Function ReceiptAgainstOrder(location As Guid, ByRef orderLine As Guid, Optional ByRef data As DataSet = Nothing, Optional arRequired As Boolean = True) As Guid
        ' The company is read from the location, so the currency below belongs to it.
        Dim company = CType(Db.Query("SELECT CompanyID FROM comLocMstr WHERE LocationID = @p0", location).Rows(0)(0), Guid)
        ' The GRN type is a fixed goods type, also passed to InsertData.
        Dim year = NewId(), definition = NewId(), supplier = NewId(), store = NewStore(location), product = NewProduct(), order = NewId(), goods = "0B0F8891-6BD2-11D6-9EF3-0000E873C734"
        ' The order line id is returned to the caller through ByRef.
        orderLine = NewId()
        Db.Execute("INSERT INTO comYearMstr (YearPK, FinYear, LocationID) VALUES (@p0, '2425', @p1)", year, location)
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, GRNTypeID, GrnPrefix) VALUES (@p0, 'Purchase', @p1, 'GP')", definition, New Guid(goods))
        Db.Execute("INSERT INTO Currency (CurrencyID, Code, Name, CompanyID, [DEFAULT]) VALUES (@p0, 'INR', 'Rupee', @p1, 'Y')", NewId(), company)
        Db.Execute("UPDATE ProductType SET Prefix = 'RM' WHERE ProductTypeID = @p0", ProductTypeOf(product))
        ' arRequired decides whether the received product needs a lot (True) or goes straight to
        ' sampling (False).
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, IsArRequired) VALUES (@p0, @p1, @p2)", NewId(), product, arRequired)
        ' The order is for the same supplier as the receipt, approved, amendment 0.
        Db.Execute("INSERT INTO PurchaseOrder (PurchaseOrderID, AccountID, Status, AmendmentNo) VALUES (@p0, @p1, 'Approved', 0)", order, supplier)
        ' The order line: 100 ordered, 40 already received, landed cost 25, basic price 20,
        ' delivered to this location, with an empty standard id.
        Db.Execute("INSERT INTO PurchaseOrderProduct (PurchaseOrderProductID, PurchaseOrderID, ProductID, StandardID, Quantity, ReceivedQuantity, LandedCost, BasicPrice, DeliveryTo) " &
                   "VALUES (@p0, @p1, @p2, '00000000-0000-0000-0000-000000000000', 100, 40, 25, 20, @p3)", orderLine, order, product, location)
        ' The receipt data is handed back to the caller through ByRef, for edits.
        data = ReceiptData(company, location, year, definition, supplier, store, product, order.ToString())
        ' The order id is passed as the line's PoID.
        Dim grnNo = grn.InsertData(data, #4/1/2024#, goods, "")
        ' The receipt document is found by the returned GRN number and the location.
        Return CType(Db.Query("SELECT DocumentID FROM Document WHERE UserDocumentNumber = @p0 AND LocationID = @p1", grnNo, location).Rows(0)(0), Guid)
    End Function

    <Fact>
    Public Sub ReceivesAgainstOrderAtItsLandedCost()
        Dim location = LocationOf(NewId()), orderLine As Guid
        Dim document = ReceiptAgainstOrder(location, orderLine)
        ' Receiving 10 raises the order's received quantity from 40 to 50.
        Assert.Equal(50D, CDec(Db.Query("SELECT ReceivedQuantity FROM PurchaseOrderProduct WHERE PurchaseOrderProductID = @p0", orderLine).Rows(0)(0)))
        Dim line = Db.Query("SELECT s.Cost, p.LandedRate FROM Stock s JOIN StockPurchase p ON p.StockID = s.StockID WHERE s.DocumentID = @p0", document).Rows(0)
        ' The line is costed at the order's landed cost: 10 × 25 = 250.
        Assert.Equal({250D, 25D}, {CDec(line("Cost")), CDec(line("LandedRate"))})
    End Sub

    <Fact>
    Public Sub CancelsGrnWithReversalAndGivesBackOrderQuantity()
        Dim location = LocationOf(NewId()), orderLine As Guid
        Dim document = ReceiptAgainstOrder(location, orderLine)
        ' A month period of the location covering the cancellation date.
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, FromDate, Upto_Date, LocationID) VALUES (@p0, @p1, 1, '2024-04-01', '2024-04-30', @p2)", NewId(), NewId(), location)
        ' The GRN is cancelled as user "stores".
        Assert.Equal("Data deleted successfully", grn.CmdDelete_Click(document.ToString(), "stores", #4/2/2024#))
        Assert.Equal("Cancelled", Db.Query("SELECT Status FROM Document WHERE DocumentID = @p0", document).Rows(0)(0))
        ' A reversal document of type RGRN, referencing the receipt, is expected with exactly one
        ' stock line.
        Dim reversal = Db.Query("SELECT s.InQuantity, s.OutQuantity FROM Stock s JOIN Document d ON d.DocumentID = s.DocumentID WHERE d.referenceid = @p0 AND d.DocumentType = 'RGRN'", document).Rows.Cast(Of DataRow).Single()
        ' The reversal takes the 10 back out.
        Assert.Equal({0D, 10D}, {CDec(reversal("InQuantity")), CDec(reversal("OutQuantity"))})
        ' The order's received quantity returns to 40.
        Assert.Equal(40D, CDec(Db.Query("SELECT ReceivedQuantity FROM PurchaseOrderProduct WHERE PurchaseOrderProductID = @p0", orderLine).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RecordsVatCreditOfAcceptedQuantityOnly()
        Dim stock = NewReceipt(NewId(), NewStore(NewId()), NewProduct(), Tag())
        Dim row = Db.Query("SELECT s.DocumentID, p.StockPurchaseID FROM Stock s JOIN StockPurchase p ON p.StockID = s.StockID WHERE s.StockID = @p0", stock).Rows(0)
        ' 100 received with 20 rejected leaves 80 accepted.
        Db.Execute("UPDATE StockPurchase SET ChallanQty = 100, ReceivedQty = 100, RejectQty = 20 WHERE StockID = @p0", stock)
        ' An analysis value of 50 under a fixed account id.
        Db.Execute("INSERT INTO GrnAnalysis (GrnAnalysisID, DocumentID, StockPurchaseID, AccountID, Value) VALUES (@p0, @p1, @p2, '1F74455A-CB28-4664-A5D4-0AB992B79B00', 50)", NewId(), row("DocumentID"), row("StockPurchaseID"))
        ' Opens a connection without a transaction, runs insertCreditDetails, then reads back
        ' every tax amount recorded for the receipt.
        Dim credit = Function()
                         Using connection As New System.Data.SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP")), command = connection.CreateCommand()
                             connection.Open()
                             grn.insertCreditDetails(command, row("DocumentID").ToString())
                         End Using
                         Return Db.Query("SELECT TaxAmt FROM faTaxDetails WHERE DocumentID = @p0", row("DocumentID")).AsEnumerable().Select(Function(r) CDec(r(0))).ToArray()
                     End Function
        ' While the GRN header is not marked 'updated', no tax row is recorded.
        Assert.Empty(credit())
        Db.Execute("UPDATE GRNData SET Status = 'updated' WHERE DocumentID = @p0", row("DocumentID"))
        ' Once it is, the credit is the accepted share of the value: 50 × 80 / 100 = 40.
        Assert.Equal({40D}, credit())
    End Sub

    <Fact>
    Public Sub PostsProvisionForReceivedChargesToFinance()
        Dim location = LocationOf(NewId()), orderLine As Guid, data As DataSet = Nothing
        Dim document = ReceiptAgainstOrder(location, orderLine, data)
        Dim charge = NewId(), provision = NewId(), purchases = NewId(), lot = NewId()
        ' The receipt's definition, product and stock line.
        Dim grnRow = Db.Query("SELECT g.GRNDefinationID, s.ProductID, s.StockID FROM GRNData g JOIN Stock s ON s.DocumentID = g.DocumentID WHERE g.DocumentID = @p0", document).Rows(0)
        ' Gives the stock line a lot id, which the rate file row below refers to.
        Db.Execute("UPDATE Stock SET ProductArID = @p1 WHERE StockID = @p0", grnRow("StockID"), lot)
        ' The definition's purchase account, expected to take the credit.
        Db.Execute("UPDATE GRNDefination SET PurchaseAccountID = @p1 WHERE GRNDefinationID = @p0", grnRow("GRNDefinationID"), purchases)
        ' A non-tax charge "BASIC".
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, ISTax) VALUES (@p0, 'BASIC', 'BASIC', 0)", charge)
        ' For the product's type, the charge posts to the provision account, with 'D' as its
        ' debit/credit flag.
        Db.Execute("INSERT INTO faChargesMstr (ChargeID, PurchaseChargeID, ProductTypeID, ProvAccountID, ProvDebitCredit) VALUES (@p0, @p1, (SELECT ProductTypeID FROM Product WHERE ProductID = @p2), @p3, 'D')", NewId(), charge, grnRow("ProductID"), provision)
        ' The charge rate of 25 for the lot on this receipt.
        Db.Execute("INSERT INTO RateFile (RateFileID, ProductArID, PurchaseChargeID, CalcChargeRate, DocumentID, SrNo) VALUES (@p0, @p1, @p2, 25, @p3, 0)", NewId(), lot, charge, document)
        Db.Execute("INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, AccountType) VALUES (@p0, 'PRV', 'Provision', 'GLDR'), (@p1, 'PUR', 'Purchases', 'GLDR')", provision, purchases)
        ' A month period of the location covering the document date.
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, FromDate, Upto_Date, LocationID) VALUES (@p0, @p1, 1, '2024-04-01', '2024-04-30', @p2)", NewId(), NewId(), location)
        Using connection As New System.Data.SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP")), command = connection.CreateCommand()
            connection.Open()
            command.Transaction = connection.BeginTransaction()
            ' insertFaDetails takes the document row, the command, the receipt id, its definition
            ' and the GRN number.
            grn.insertFaDetails(data.Tables("Document").Rows(0), command, document.ToString(), grnRow("GRNDefinationID").ToString(), "GP/0001/2425")
            command.Transaction.Commit()
        End Using
        ' The finance document id is read back from the GRN header.
        Dim posted = Db.Query("SELECT FaDocumentID FROM GRNData WHERE DocumentID = @p0", document).Rows(0)(0)
        Dim ledger = Db.Query("SELECT AccountID, Debit, Credit FROM faGeneralLedger WHERE DocumentID = @p0", posted)
        ' The provision account is debited 250, the line's 10 × 25.
        Assert.Equal(250D, CDec(ledger.Select("AccountID = '" & provision.ToString() & "'").Single()("Debit")))
        ' The purchase account is credited the same 250.
        Assert.Equal(250D, CDec(ledger.Select("AccountID = '" & purchases.ToString() & "'").Single()("Credit")))
    End Sub

    <Fact>
    Public Sub OpensGrnWithItsLinesAndTellsWhetherItLeftQuarantine()
        Dim location = NewId(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' The receipt is built by hand here, not through NewReceipt, so it carries a lot and a
        ' named supplier.
        Dim definition = NewId(), supplier = NewId(), document = NewId(), stock = NewId(), purchase = NewId()
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, Code) VALUES (@p0, 'Purchase', 'GP')", definition)
        Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierCode, SupplierName) VALUES (@p0, 'S1', 'Supplier')", supplier)
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentNumber, DocumentDate, DocumentType, LocationID) VALUES (@p0, @p1, 1, '2024-03-01', 'GRN', @p2)", document, "G" & Tag(), location)
        Db.Execute("INSERT INTO GRNData (GRNDataID, DocumentID, GRNDefinationID, AccountID, ChallanNumber) VALUES (@p0, @p1, @p2, @p3, 'CH1')", NewId(), document, definition, supplier)
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, StoreID, InQuantity, OutQuantity) VALUES (@p0, @p1, @p2, @p3, @p4, 10, 0)", stock, document, product, lot, store)
        Db.Execute("INSERT INTO StockPurchase (StockPurchaseID, StockID, ReceivedQty, Status) VALUES (@p0, @p1, 10, 'Quarantine')", purchase, stock)
        ' OpenGRNData takes a raw SQL filter and shows the supplier's name.
        Dim header = grn.OpenGRNData("Document.DocumentID = '" & document.ToString() & "'").Tables("GRNDetails").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Supplier", header("SupplierName"))
        Dim opened = grn.openGRNDetailData(document.ToString())
        Assert.Equal("CH1", opened.Tables("GRNDetails").Rows.Cast(Of DataRow).Single()("ChallanNumber"))
        ' The detail shows the line's 10 received.
        Assert.Equal(10D, CDec(opened.Tables("GRNProd").Rows.Cast(Of DataRow).Single()("ReceivedQty")))
        ' While the line is in quarantine, GetGrnStatus is False.
        Assert.False(grn.GetGrnStatus(document.ToString()))
        Db.Execute("UPDATE StockPurchase SET Status = 'Approved' WHERE StockPurchaseID = @p0", purchase)
        ' Once the line is approved, it turns True.
        Assert.True(grn.GetGrnStatus(document.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class StoresGrnDetailsTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsGRNDetails for each test.
    ''' </summary>
    Private ReadOnly details As New dsGRNDetails

    ''' <summary>An approved purchase order of one product for delivery to the location; returns its id.</summary>
    Private Shared Function NewOrder(location As Guid, supplier As Guid, product As Guid, currency As Guid, Optional amendmentOf As Object = Nothing, Optional amendment As Integer = 0) As Guid
        Dim order = NewId(), document = NewId()
        ' The order document carries the given currency at an exchange rate of 80.
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentDate, DocumentType, CurrencyID, ExchangeRate) VALUES (@p0, @p1, '2024-02-01', 'PO', @p2, 80)", document, "PO" & Tag(), currency)
        ' An order is an amendment when amendmentOf names the order it amends in RefId, with its
        ' own amendment number.
        Db.Execute("INSERT INTO PurchaseOrder (PurchaseOrderID, DocumentID, AccountID, Status, AmendmentNo, RefId, IsServicePO) VALUES (@p0, @p1, @p2, 'Approved', @p3, @p4, 0)", order, document, supplier, amendment, If(amendmentOf, DBNull.Value))
        ' Each order has one line: 100 ordered, 40 received, landed cost 25.
        Db.Execute("INSERT INTO PurchaseOrderProduct (PurchaseOrderProductID, PurchaseOrderID, ProductID, Quantity, ReceivedQuantity, LandedCost, DeliveryTo) VALUES (@p0, @p1, @p2, 100, 40, 25, @p3)", NewId(), order, product, location)
        Return order
    End Function

    <Fact>
    Public Sub FindsOpenOrdersTheirItemsAndAmendments()
        Dim location = NewId(), supplier = NewId(), product = NewProduct(), currency = NewId(), definition = NewId()
        ' The definition is only used as a filter value.
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name) VALUES (@p0, 'Purchase')", definition)
        ' The second order is amendment 1 of the first.
        Dim order = NewOrder(location, supplier, product, currency), amended = NewOrder(location, supplier, product, currency, order, 1)
        ' The filter row names the supplier, location, definition, an empty document id and an
        ' as-of date.
        Dim filter = Table("dtTable", "AccountID", "LocationID", "GrnDefinationID", "Documentid")
        filter.Columns.Add("Docdate", GetType(Date))
        filter.Rows.Add(supplier.ToString(), location.ToString(), definition.ToString(), "", #3/1/2024#)
        ' Both the order and its amendment are listed.
        Assert.Equal(2, details.FillPONumber(DataSetOf(filter)).Tables("PONumber").Rows.Count)
        ' The balance of the order's line is 100 - 40 = 60.
        Assert.Equal(60D, CDec(details.FillItemNo(location.ToString(), order.ToString()).Tables("ItemNo").Rows.Cast(Of DataRow).Single()("BalanceQty")))
        ' Without an order id, the item list spans the location, so the product is picked by id.
        Assert.Single(details.FillItemNo(location.ToString()).Tables("ItemNo").Select("ProductID = '" & product.ToString() & "'"))
        ' For the amendment, the amendment numbers 0 and 1 of the chain are expected.
        Assert.Equal({0, 1}, details.FillPOAmendNo(amended.ToString(), location.ToString(), "ADD").Tables("PoAmend").AsEnumerable().Select(Function(r) CInt(r("AmendmentNo"))).ToArray())
        Dim quantity = details.GetPOQuantity(location.ToString(), order.ToString(), product.ToString(), 0).Tables("POQty").Rows(0)
        ' Quantity is the 100 ordered, and POQuantity the 60 still due.
        Assert.Equal({100D, 60D}, {CDec(quantity("Quantity")), CDec(quantity("POQuantity"))})
        ' The basic rate is expected to equal the line's landed cost of 25.
        Assert.Equal(25.0, details.FillBasicRate(order.ToString(), product.ToString()))
    End Sub

    <Fact>
    Public Sub ReadsOrderCurrencyWithRateOfTheReceiptDate()
        Dim currency = NewId()
        Db.Execute("INSERT INTO Currency (CurrencyID, Code, Name) VALUES (@p0, 'USD', 'Dollar')", currency)
        ' A purchase exchange rate of 83, valid over a range that includes the receipt date passed
        ' below.
        Db.Execute("INSERT INTO CurrencyDtls (CurrencyId, FromDate, ToDate, PExchangeRate) VALUES (@p0, '2024-03-01', '2024-03-31', 83)", currency)
        Dim order = NewOrder(NewId(), NewId(), NewProduct(), currency)
        Dim fields = details.FillCurrencyFields(order.ToString(), #3/15/2024#)
        ' The order's currency code.
        Assert.Equal("USD", fields.Tables("Cur").Rows(0)("CurrencyCode"))
        ' Exactly one rate row is expected, the one covering the receipt date.
        Assert.Equal(83D, CDec(fields.Tables("CurDtl").Rows.Cast(Of DataRow).Single()("PExchangeRate")))
    End Sub

    <Fact>
    Public Sub ListsReceiptLookupsAndMaterialAtJobWorkers()
        ' A store of the first fixed type, expected in the receipt store list.
        Dim company = NewId(), location = NewId(), supplier = NewId(), product = NewProduct(), store = NewStore(location, New Guid("C013FA8E-3FA9-11D6-B3AE-0050BA899FDD"))
        Dim lot = NewLot(product, store, location), pharma = NewCode(PharmaType)
        ' A store of the second fixed type, expected to be left out.
        NewStore(location, New Guid("C013FA8D-3FA9-11D6-B3AE-0050BA899FDD"))
        ' Two job-work rows for the supplier's lot: 10 in and 4 out.
        Db.Execute("INSERT INTO ProcessDC (ProcessDCID, LocationID, SupplierID, ProductID, ProductArID, InQuantity, OutQuantity) VALUES (@p0, @p1, @p2, @p3, @p4, 10, 0), (@p5, @p1, @p2, @p3, @p4, 0, 4)", NewId(), location, supplier, product, lot, NewId())
        ' Links a pharma-group code to the product.
        Db.Execute("INSERT INTO ProductStandard (ProductStandardID, ProductID, StandardID) VALUES (@p0, @p1, @p2)", NewId(), product, pharma)
        Dim combos = details.FillCombos(company.ToString(), location.ToString())
        ' Only the first store is listed.
        Assert.Equal(store.ToString(), combos.Tables("Stores").Rows.Cast(Of DataRow).Single()("StoreID").ToString().ToLower())
        ' No cenvat rows exist for a fresh company, nor in FillGrid.
        Assert.Empty(combos.Tables("Cenvat").Rows)
        Assert.Empty(details.FillGrid().Tables("Cenvat").Rows)
        ' The material still at the job worker is 10 - 4 = 6, shown as InQuantity.
        Assert.Equal(6D, CDec(details.FillProcessDC(supplier.ToString(), location.ToString()).Tables("dsProcDS").Rows.Cast(Of DataRow).Single()("InQuantity")))
        ' The product's one pharma group.
        Assert.Equal(pharma.ToString(), details.FillPharmaGroups(product.ToString()).Tables("PharmaGrp").Rows.Cast(Of DataRow).Single()("StandardID").ToString().ToLower())
    End Sub

    <Fact>
    Public Sub ListsLinesOfStockTransferChallanToTheLocation()
        Dim source = NewId(), target = NewId(), store = NewStore(source), product = NewProduct(), lot = NewLot(product, store, source)
        ' A fixed challan definition id is used for stock-transfer challans.
        Dim stmType = New Guid("5F3F89D3-1AF0-4DA6-AEEB-F2E86AE51C52"), document = NewId(), dc = NewId(), stock = NewId()
        ' Adds that definition only if it is missing, since other tests and runs share it.
        Db.Execute("INSERT INTO DeliveryChallanDefination (DeliveryChallanDefinationID, Code, Name) SELECT @p0, 'STM', 'Stock transfer' WHERE NOT EXISTS (SELECT * FROM DeliveryChallanDefination WHERE DeliveryChallanDefinationID = @p0)", stmType)
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentDate, DocumentType) VALUES (@p0, 'DC1', '2024-03-01', 'DC')", document)
        ' The challan is sent to the target location, with the definition also used as its type.
        Db.Execute("INSERT INTO DeliveryChallan (DeliveryChallanID, DocumentID, AccountID, DeliverychallanTypeID, DeliveryChallanDefinationID, Status) VALUES (@p0, @p1, @p2, @p3, @p3, 'New')", dc, document, target, stmType)
        ' 7 of the lot go out on the challan.
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, StoreID, OutQuantity) VALUES (@p0, @p1, @p2, @p3, @p4, 7)", stock, document, product, lot, store)
        Db.Execute("INSERT INTO DeliveryChallanData (DeliveryChallanDataID, DeliveryChallanID, StockID) VALUES (@p0, @p1, @p2)", NewId(), dc, stock)
        ' Asked for by the target, the challan line shows the 7 as DCQty.
        Assert.Equal(7D, CDec(details.FillSTMItemNo(dc.ToString(), target.ToString()).Tables("PharmaGrp").Rows.Cast(Of DataRow).Single()("DCQty")))
        ' Asked for by the source, it shows nothing.
        Assert.Empty(details.FillSTMItemNo(dc.ToString(), source.ToString()).Tables("PharmaGrp").Rows)
    End Sub

    <Fact>
    Public Sub ReadsProductReceiptRules()
        Dim product = NewProduct(), plain = NewProduct()
        ' A conversion factor of 2.5 for the first product.
        Db.Execute("UPDATE Product SET ConvFactor = 2.5 WHERE ProductID = @p0", product)
        ' The first product has a purchase tolerance of 7.5 and requires a standard. The second
        ' has no ProductMaterial row.
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, PurchaseMaxTolerance, IsStandardRequired) VALUES (@p0, @p1, 7.5, 1)", NewId(), product)
        Assert.Equal(2.5D, CDec(details.GetUoM_And_ConvFactor(product.ToString()).Tables("ConvFactor").Rows(0)("convFactor")))
        Assert.Equal(7.5, details.GetMaxTolerance(product.ToString()))
        ' IsPharmaReq follows IsStandardRequired: True for the first product, False for the one
        ' without a row.
        Assert.True(details.IsPharmaReq(product.ToString()))
        Assert.False(details.IsPharmaReq(plain.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class StoresPtnTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsPtn for each test.
    ''' </summary>
    Private ReadOnly ptn As New dsPtn
    ''' <summary>
    ''' The store type the transfer screen lists as the bulk store.
    ''' </summary>
    Private Shared ReadOnly BsrType As New Guid("C013FA8E-3FA9-11D6-B3AE-0050BA899FDD")

    <Fact>
    Public Sub LoadsPlantsBulkStoresAndTransferTypes()
        ' A bulk-type store and a plain store at a fresh location.
        Dim location = NewId(), bsr = NewStore(location, BsrType), plain = NewStore(location), ptnType = NewId()
        Db.Execute("INSERT INTO Plant (PlantID, Code, Name, LocationID) VALUES (@p0, 'P1', 'Plant', @p1)", NewId(), location)
        Db.Execute("INSERT INTO PTNType (PTNTypeID, Code, Name) VALUES (@p0, 'T1', 'Transfer')", ptnType)
        ' FillCombo takes the location and the document type "BPI".
        Dim combos = ptn.FillCombo(location.ToString(), "BPI")
        Assert.Single(combos.Tables("Plant").Rows)
        ' Only the bulk-type store is listed.
        Assert.Equal(bsr.ToString(), combos.Tables("Store").Rows.Cast(Of DataRow).Single()("StoreID").ToString().ToLower())
        Assert.Single(combos.Tables("PTNType").Select("PtnTypeID = '" & ptnType.ToString() & "'"))
        ' For "BMR", this test has no production order, so no batch numbers are listed.
        Assert.Empty(ptn.FillCombo(location.ToString(), "BMR").Tables("BatchNo").Rows)
    End Sub

    <Fact>
    Public Sub ReadsProductionStartDateAndStageBalances()
        Dim order = NewId(), document = NewId(), stage = NewId(), product = NewProduct()
        Db.Execute("INSERT INTO Document (DocumentID, DocumentType) VALUES (@p0, 'BPR')", document)
        ' A production order with batch "B1" and a start date.
        Db.Execute("INSERT INTO ProductionOrder (ProductionOrderID, DocumentID, BatchNo, StartDate) VALUES (@p0, @p1, 'B1', '2024-02-03')", order, document)
        Db.Execute("INSERT INTO BOMStage (BOMStageID, StageID, StageOrder) VALUES (@p0, @p1, 1)", stage, NewId())
        ' The stage produced 50 with an equivalent of 20.
        Db.Execute("INSERT INTO ProductionOrderStage (ProductionOrderID, ProductID, BomStageID, ProductonQuantity, EquivalentQuantity) VALUES (@p0, @p1, @p2, 50, 20)", order, product, stage)
        Assert.Equal(#2/3/2024#, ptn.GetProductionStartDate(order.ToString()))
        ' For an unknown order, a fixed placeholder date comes back instead of an error.
        Assert.Equal(#12/30/1899#, ptn.GetProductionStartDate(NewId().ToString()))
        Dim balance = ptn.GetBalanceQty("BPI").Tables("BalQty").Select("ProductionOrderID = '" & order.ToString() & "'").Single()
        ' The balance is 50 - 20 = 30.
        Assert.Equal(30D, CDec(balance("BalanceQty")))
    End Sub

    ''' <summary>A packing production order (document type BPI) of a product at a plant, one BOM stage producing it; returns the order id.</summary>
    Private Shared Function NewPackingOrder(location As Guid, product As Guid, ByRef plant As Guid, ByRef stageCode As Guid) As Guid
        Dim order = NewId(), document = NewId(), bom = NewId(), stage = NewId()
        ' Plant and stage code are returned through ByRef.
        plant = NewId() : stageCode = NewId()
        Db.Execute("INSERT INTO Plant (PlantID, Code, Name, LocationID) VALUES (@p0, 'P1', 'Packing', @p1)", plant, location)
        ' The plant makes the product with a batch size of 100.
        Db.Execute("INSERT INTO ProductPlant (PlantProductID, PlantID, SemiProductID, BatchSize) VALUES (@p0, @p1, @p2, 100)", NewId(), plant, product)
        Db.Execute("INSERT INTO Document (DocumentID, DocumentType, LocationID) VALUES (@p0, 'BPI', @p1)", document, location)
        ' The order has a batch size of 100, nothing produced yet, an expiry date and status
        ' 'New', under a tagged batch number.
        Db.Execute("INSERT INTO ProductionOrder (ProductionOrderID, DocumentID, SemiProductID, PlantID, BomID, BatchNo, BatchQty, ActualProductionQty, ManufacturingDate, ExpiryDate, StatusProduction) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 100, 0, '2024-06-01', '2026-05-31', 'New')", order, document, product, plant, bom, "BT" & Tag())
        Db.Execute("INSERT INTO BOMStage (BOMStageID, StageID, StageOrder, BomID) VALUES (@p0, @p1, 1, @p2)", stage, stageCode, bom)
        ' The stage's product is an 'Output', the one the packing transfer declares.
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType) VALUES (@p0, @p1, @p2, 'Output')", NewId(), stage, product)
        ' The order stage planned 100 with no sample quantity.
        Db.Execute("INSERT INTO ProductionOrderStage (ProductionOrderStageID, ProductionOrderID, ProductID, BomStageID, ProductonQuantity, SampleQty) VALUES (@p0, @p1, @p2, @p3, 100, 0)", NewId(), order, product, stage)
        Return order
    End Function

    <Fact>
    Public Sub ReadsBatchOfPackingOrderAndItsStageOutput()
        Dim location = NewId(), product = NewProduct(), plant As Guid, stageCode As Guid
        Dim order = NewPackingOrder(location, product, plant, stageCode)
        ' An equivalent quantity of 90 is recorded for the stage.
        Db.Execute("UPDATE ProductionOrderStage SET EquivalentQuantity = 90 WHERE ProductionOrderID = @p0", order)
        Dim batch = ptn.GetBatchDetails(order.ToString()).Tables("BatchDetails").Rows.Cast(Of DataRow).Single()
        ' The available quantity of the batch is expected to equal that 90.
        Assert.Equal(90D, CDec(batch("AvlQty")))
        Assert.Equal(plant.ToString(), batch("PlantID").ToString().ToLower())
        ' While EquivalentQuantity is set, GetBatchPack returns nothing.
        Assert.Empty(ptn.GetBatchPack(stageCode.ToString(), order.ToString()).Tables("BatchPack").Rows)
        Db.Execute("UPDATE ProductionOrderStage SET EquivalentQuantity = NULL WHERE ProductionOrderID = @p0", order)
        ' With it cleared to NULL, the stage's product is returned.
        Assert.Equal(product.ToString(), ptn.GetBatchPack(stageCode.ToString(), order.ToString()).Tables("BatchPack").Rows.Cast(Of DataRow).Single()("ProductID").ToString().ToLower())
    End Sub

    <Fact>
    Public Sub DeclaresPackedQuantityIntoBulkStoreAndOpensTransfer()
        Dim company = NewId(), location = LocationOf(company), product = NewProduct(), plant As Guid, stageCode As Guid, store = NewStore(location, BsrType), ptnType = NewId()
        Dim order = NewPackingOrder(location, product, plant, stageCode)
        ' The product's price of 7, expected as the new lot's landed rate.
        Db.Execute("UPDATE Product SET Price = 7 WHERE ProductID = @p0", product)
        Db.Execute("INSERT INTO PTNType (PTNTypeID, Code, Name) VALUES (@p0, 'T1', 'Transfer')", ptnType)
        Dim batchNo = Db.Query("SELECT BatchNo FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString()
        ' Document header for the packing transfer, with typed dates.
        Dim document = Table("Document", "CompanyID", "LocationID", "YearID", "CurrencyID", "UserName")
        document.Columns.Add("DocumentDate", GetType(Date)) : document.Columns.Add("LoginDate", GetType(Date))
        document.Rows.Add(company.ToString(), location.ToString(), NewId().ToString(), NewId().ToString(), "prod", #6/10/2024#, #6/10/2024#)
        ' The header names the order, the bulk store, plant, product and batch. "BatchesSize" is
        ' 100.
        Dim header = Table("Hdr", "ProductionOrderID", "ToStoreID", "PlantID", "ProductID", "EOPANO", "BatchNo", "BatchesSizeTag", "UOMTag", "BatchesSize")
        header.Rows.Add(order.ToString(), store.ToString(), plant.ToString(), product.ToString(), "E1", batchNo, "0", "1", "100")
        Dim details = Table("Details", "ProductID", "BPRID", "PhGroup", "PtnTypeID", "NoOfPacks", "TotalQty", "Packsize", "PlannedQty")
        details.Columns.Add("StartDate", GetType(Date)) : details.Columns.Add("EndDate", GetType(Date))
        ' 40 packs of size 1, 40 in total against a plan of 100, with start and end dates.
        details.Rows.Add(product.ToString(), "", "", ptnType.ToString(), "40", "40", "1", "100", #6/3/2024#, #6/9/2024#)
        Dim message As String = ""
        ' The last argument is a ByRef message that the test does not check.
        Assert.Equal("PTN No: 1 Inserted Successfully", ptn.InsertData(DataSetOf(document, header, details), "BPI", "", message))
        ' Exactly one new lot is expected for the product in the bulk store.
        Dim lot = Db.Query("SELECT ArNumber, LandedRate, Status, ExpiryDate FROM ProductAr WHERE ProductID = @p0 AND StoreID = @p1", product, store).Rows.Cast(Of DataRow).Single()
        ' The lot's AR number is the batch number, with status "NEW".
        Assert.Equal({batchNo, "NEW"}, {lot("ArNumber"), lot("Status")})
        Assert.Equal(7D, CDec(lot("LandedRate")))
        ' The lot's expiry is the production order's expiry date.
        Assert.Equal(#5/31/2026#, lot("ExpiryDate"))
        Dim production = Db.Query("SELECT StatusProduction, StartDate, ActualProductionQty, ActualYeild FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)
        ' The order moves to "Prdn", with 40 produced and a yield of 40. Both are compared as
        ' whole numbers.
        Assert.Equal({"Prdn", "40", "40"}, {production("StatusProduction"), CDec(production("ActualProductionQty")).ToString("0"), CDec(production("ActualYeild")).ToString("0")})
        ' The order's start date is the first line's start date.
        Assert.Equal(#6/3/2024#, production("StartDate"))
        ' The order stage becomes "Declared".
        Assert.Equal("Declared", Db.Query("SELECT Status FROM ProductionOrderStage WHERE ProductionOrderID = @p0", order).Rows(0)(0))
        ' OpenPTN takes a raw SQL filter on ProductionDocument.ProductionOrderID.
        Dim opened = ptn.OpenPTN(company.ToString(), "BPI", "ProductionDocument.ProductionOrderID = '" & order.ToString() & "'")
        Assert.Single(opened.Tables("Hdr").Rows)
        Assert.Equal(40D, CDec(opened.Tables("Details").Rows.Cast(Of DataRow).Single()("Quantity")))
        Assert.NotNull(opened.Tables("Stage"))
    End Sub
End Class

<Collection("Database")>
Public Class StoresDeliveryChallanTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsDeliveryChallan for each test.
    ''' </summary>
    Private ReadOnly challan As New dsDeliveryChallan
    ''' <summary>
    ''' The store type the challan screen returns for one fixed challan type.
    ''' </summary>
    Private Shared ReadOnly ReceiptType As New Guid("C013FA8D-3FA9-11D6-B3AE-0050BA899FDD")

    Private Shared Function NewDefinition() As Guid
        Dim id = NewId()
        ' Each call adds a new job-work definition under code "DCJ".
        Db.Execute("INSERT INTO DeliveryChallanDefination (DeliveryChallanDefinationID, Code, Name) VALUES (@p0, 'DCJ', 'Job work')", id)
        Return id
    End Function

    Private Shared Function ChallanData(company As Guid, location As Guid, definition As Guid, supplier As Guid, store As Guid, product As Guid, lot As Guid) As DataSet
        Dim header = Table("Header", "CompanyID", "LocationID", "LOBID", "YearID", "CurrencyID", "ExchangeRate", "Remarks", "UserName")
        header.Columns.Add("LoginDate", GetType(Date))
        ' The values go in as strings, with a typed LoginDate.
        header.Rows.Add(company.ToString(), location.ToString(), NewId().ToString(), NewId().ToString(), NewId().ToString(), "1", "Sent", "user", #3/9/2024#)
        Dim dc = Table("DeliveryChallan", "DeliveryChallanDefinationID", "AccountID", "TransportID", "LRNumber", "LRDate", "GatePassNumber", "GatePassDate", "VehicleNumber", "NoofShippers", "Refno", "RefDate")
        ' The placeholder date as text, used for the empty LR, gate pass and reference dates.
        Dim none = DateSerial(1899, 12, 31).ToString()
        ' The challan names the definition and the supplier, with LR "LR1" and 2 shippers.
        dc.Rows.Add(definition.ToString(), supplier.ToString(), "", "LR1", none, "", none, "", "2", "", none)
        Dim stock = Table("Stock", "ProductID", "StandardID", "ProductArID", "Batch", "StoreID", "AccountID", "OutQuantity", "Cost", "NoOfShippers", "RATE")
        ' One line of 4 out at rate 10 and cost 40 from the lot.
        stock.Rows.Add(product.ToString(), "", lot.ToString(), "B1", store.ToString(), supplier.ToString(), "4", "40", "2", "10")
        Return DataSetOf(header, dc, stock)
    End Function

    <Fact>
    Public Sub ListsTypesPartiesLotsAndStores()
        ' A store of the bulk type, which GetStore is expected to return for any other challan
        ' type.
        Dim company = NewId(), location = LocationOf(company), definition = NewDefinition(), store = NewStore(location, New Guid("C013FA8E-3FA9-11D6-B3AE-0050BA899FDD"))
        ' A receipt-type store, returned for the fixed challan type only.
        Dim product = NewProduct(), lot = NewLot(product, store, location), receipt = NewStore(location, ReceiptType), plant = NewId()
        ' An approved quantity of 5 makes the lot one the screens can offer.
        Db.Execute("UPDATE ProductAr SET ApprovedQty = 5 WHERE ProductArID = @p0", lot)
        ' Ties the product to a plant for GetPlantID.
        Db.Execute("INSERT INTO ProductPlant (PlantProductID, PlantID, SemiProductID) VALUES (@p0, @p1, @p2)", NewId(), plant, product)
        ' The new definition is listed among the challan types.
        Assert.Single(challan.FillDCTrans(#3/9/2024#, company.ToString()).Tables("DCType").Select("DeliveryChallanDefinationID = '" & definition.ToString() & "'"))
        Dim parties = challan.FillSuppliers(location.ToString(), #3/9/2024#, company.ToString())
        Assert.Single(parties.Tables("Location1").Rows)
        ' The "Location" list leaves out the current location, and "Location1" holds it alone.
        Assert.Empty(parties.Tables("Location").Select("LocationID = '" & location.ToString() & "'"))
        ' With pharma group "N/A", the lot is found.
        Assert.Single(challan.FillARNo(product.ToString(), "N/A", store.ToString()).Tables("ArNo").Rows)
        ' With an unknown pharma group id, it is not.
        Assert.Empty(challan.FillARNo(product.ToString(), NewId().ToString(), store.ToString()).Tables("ArNo").Rows)
        Assert.Single(challan.GetProduct(store.ToString(), location.ToString()).Tables("Product").Rows)
        Assert.Equal(plant.ToString(), challan.GetPlantID(product.ToString()).Tables("Plant").Rows(0)("PlantID").ToString().ToLower())
        ' For the fixed challan type, the receipt-type store is returned.
        Assert.Equal(receipt.ToString(), challan.GetStore("B78AF37B-F497-11D7-A0F4-0000E873C734", location.ToString()).Tables("Store").Rows.Cast(Of DataRow).Single()("StoreID").ToString().ToLower())
        ' For any other id, the bulk-type store is returned.
        Assert.Equal(store.ToString(), challan.GetStore(NewId().ToString(), location.ToString()).Tables("Store").Rows.Cast(Of DataRow).Single()("StoreID").ToString().ToLower())
        Assert.NotNull(challan.FillPharmaGroup(product.ToString()).Tables("PharmaGroup"))
        ' The parameter value is compared as the text "False".
        Assert.Equal("False", challan.getParameterValue("SampleInvoiceEmail"))
    End Sub

    <Fact>
    Public Sub SendsStockOutOnChallanAndOpensIt()
        Dim company = NewId(), location = LocationOf(company), definition = NewDefinition(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        Dim supplier = NewId()
        ' The supplier's name is expected as the challan header's LocationName.
        Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierCode, SupplierName) VALUES (@p0, 'S1', 'Job worker')", supplier)
        Dim data = ChallanData(company, location, definition, supplier, store, product, lot)
        ' The arguments after the date are "N", "L", "2024", the definition and True.
        Assert.Equal("Data of Document No.  1 Inserted Successfully", challan.InsertData(data, #3/9/2024#, "N", "L", "2024", definition.ToString(), True))
        ' OpenData with an empty document id returns the header list.
        Dim header = challan.OpenData("Document.LocationID = '" & location.ToString() & "'", "").Tables("Store").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Job worker", header("LocationName"))
        Dim document = header("DocumentID").ToString()
        ' With a document id, it returns the challan's lines.
        Dim line = challan.OpenData("Document.LocationID = '" & location.ToString() & "'", document).Tables("StoreDetails").Rows.Cast(Of DataRow).Single()
        Assert.Equal(4D, CDec(line("OutQuantity")))
        ' The line keeps the rate of 10 it was sent with.
        Assert.Equal(10D, CDec(line("Rate")))
        ' The stock cost is the 40 sent.
        Assert.Equal(40D, CDec(challan.GetStockData(document).Tables("Stock").Rows(0)("Cost")))
        ' The 4 sent out are expected as inward material at the job worker in ProcessDC.
        Assert.Equal(4D, CDec(Db.Query("SELECT InQuantity FROM ProcessDC WHERE DocumentID = @p0", New Guid(document)).Rows(0)(0)))
        ' The last date for this company, location and definition is the challan's date.
        Assert.Equal(#3/9/2024#, CDate(challan.GetDocDate(company.ToString(), location.ToString(), definition.ToString()).Tables("DocumentDate").Rows(0)(0)))
        Assert.Equal(#3/9/2024#, CDate(challan.GetDocDat(company.ToString(), location.ToString()).Tables(0).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub UpdatesChallanTransportDetails()
        Dim company = NewId(), location = LocationOf(company), definition = NewDefinition(), store = NewStore(location), product = NewProduct(), lot = NewLot(product, store, location)
        ' This time the last argument is False, and the message is not checked.
        challan.InsertData(ChallanData(company, location, definition, NewId(), store, product, lot), #3/9/2024#, "N", "L", "2024", definition.ToString(), False)
        Dim header = challan.OpenData("Document.LocationID = '" & location.ToString() & "'", "").Tables("Store").Rows.Cast(Of DataRow).Single()
        ' The update carries the document id, new remarks and the user number "1".
        Dim document = Table("Document", "DocumentID", "Remarks", "UserDocumentNumber")
        document.Rows.Add(header("DocumentID"), "Resent", "1")
        Dim dc = Table("DeliveryChallan", "TransportID", "GatePassNumber", "LRNumber", "VehicleNumber")
        dc.Columns.Add("GatePassDate", GetType(Date)) : dc.Columns.Add("LRDate", GetType(Date))
        ' A new gate pass and date, LR "LR9", vehicle "MH-02", and the placeholder date for
        ' LRDate.
        dc.Rows.Add("", "GP9", "LR9", "MH-02", #3/10/2024#, DateSerial(1899, 12, 31))
        ' UpdateData takes the challan id from the opened header.
        Assert.Equal("Data of Document No.  1 Updated Successfully", challan.UpdateData(DataSetOf(document, dc), header("DeliveryChallanID").ToString(), "N", "L", "2024"))
        Dim row = Db.Query("SELECT GatePassNumber, GatePassDate, LrDate, VehicleNumber FROM DeliveryChallan WHERE DocumentID = @p0", New Guid(header("DocumentID").ToString())).Rows(0)
        Assert.Equal({"GP9", "MH-02"}, {row("GatePassNumber"), row("VehicleNumber")})
        ' The gate pass date is stored as sent.
        Assert.Equal(#3/10/2024#, row("GatePassDate"))
        ' The placeholder LR date is stored as NULL.
        Assert.Equal(DBNull.Value, row("LrDate"))
        ' The document's remarks are updated too.
        Assert.Equal("Resent", Db.Query("SELECT Remarks FROM Document WHERE DocumentID = @p0", New Guid(header("DocumentID").ToString())).Rows(0)(0))
    End Sub
End Class

<Collection("Database")>
Public Class StoresGrnSamplingTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsGRNSampling for each test.
    ''' </summary>
    Private ReadOnly sampling As New dsGRNSampling

    Private Shared Function SampledProduct(Optional prefix As String = Nothing) As Guid
        Dim product = NewProduct()
        ' Each sample of the product is 2.
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, SamplingQuantity) VALUES (@p0, @p1, 2)", NewId(), product)
        ' The product's type gets the given prefix, or NULL when none is given.
        Db.Execute("UPDATE ProductType SET Prefix = @p1 WHERE ProductTypeID = @p0", ProductTypeOf(product), If(prefix, DBNull.Value))
        Return product
    End Function

    <Fact>
    Public Sub ListsQuarantinedReceiptsWithSampleSizes()
        Dim location = NewId(), store = NewStore(location), product = SampledProduct(), grnNo = Tag()
        ' A quarantined receipt of 16 packages.
        NewReceipt(location, store, product, grnNo, 16D)
        Assert.NotEmpty(sampling.FrmGRNSampling_Load().Tables("producttype").Rows)
        ' FillGrid takes the location, an as-of date, an empty filter, the GRN number, the
        ' placeholder date and False for a first sampling.
        Dim grid = sampling.FillGrid(location.ToString(), #4/2/2024#, "", grnNo, DateSerial(1899, 12, 31), False, "")
        Dim row = grid.Tables("FillGridData").Rows.Cast(Of DataRow).Single()
        ' 16 packages are expected to need 5 samples, and 5 × 2 = 10 is the quantity to draw.
        Assert.Equal({5D, 10D}, {CDec(row("Sample")), CDec(row("SampleQty"))})
        ' An as-of date before the receipt's date finds nothing.
        Assert.Empty(sampling.FillGrid(location.ToString(), #3/31/2024#, "", grnNo, DateSerial(1899, 12, 31), False, "").Tables("FillGridData").Rows)
        Dim pharma = NewCode(PharmaType)
        Db.Execute("INSERT INTO ProductStandard (ProductStandardID, ProductID, StandardID) VALUES (@p0, @p1, @p2)", NewId(), product, pharma)
        ' The product's one pharma group.
        Assert.Equal(pharma.ToString(), sampling.GetPharmaGroups(product.ToString()).Tables(0).Rows.Cast(Of DataRow).Single()("CodeID").ToString().ToLower())
    End Sub

    <Fact>
    Public Sub SamplesReceiptUnderItsLotNumber()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = SampledProduct(), grnNo = Tag()
        ' The default 3 packages.
        Dim stock = NewReceipt(location, store, product, grnNo)
        Dim grid = sampling.FillGrid(location.ToString(), #4/2/2024#, "", grnNo, DateSerial(1899, 12, 31), False, "")
        ' No lot with the receipt's lot number exists before sampling.
        Assert.False(sampling.CheckArNoExists("LOT" & grnNo, location.ToString()))
        ' UpdateData takes the grid back with the location, the user "qa", company and year.
        Assert.Equal("Data Updated Sucessfully", sampling.UpdateData(0, grid, location.ToString(), "L", "", "2024", #4/2/2024#, "/", "qa", company.ToString(), NewId().ToString()))
        ' After sampling, the lot number exists at the location.
        Assert.True(sampling.CheckArNoExists("LOT" & grnNo, location.ToString()))
        Dim lot = Db.Query("SELECT ProductArID, Status, SamplingQty, BatchNo FROM ProductAr WHERE ArNumber = @p0", "LOT" & grnNo).Rows(0)
        ' The lot is in sampling, with the receipt's batch.
        Assert.Equal({"Sampling", "LOT-B"}, {lot("Status"), lot("BatchNo")})
        ' 3 packages give a sampled quantity of 6, which is 3 samples of 2.
        Assert.Equal(6D, CDec(lot("SamplingQty")))
        Dim line = Db.Query("SELECT s.ProductArID, s.Status, p.Status AS PurchaseStatus, p.NoOfSamples FROM Stock s JOIN StockPurchase p ON p.StockID = s.StockID WHERE s.StockID = @p0", stock).Rows(0)
        ' The receipt's stock line now points to the new lot.
        Assert.Equal(lot("ProductArID"), line("ProductArID"))
        ' Stock and purchase rows both move to "Sampling".
        Assert.Equal({"Sampling", "Sampling"}, {line("Status"), line("PurchaseStatus")})
        ' The GRN's tracking status moves to "Sampling".
        Assert.Equal("Sampling", Db.Query("SELECT Status FROM DocumentTracking WHERE DocumentID = (SELECT DocumentID FROM Stock WHERE StockID = @p0)", stock).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SamplesReceiptUnderNewArNumberWhenLotNumbersAreNotReused()
        ' The type prefix is "Q" plus a tag, so the AR numbers it yields are new.
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = SampledProduct("Q" & Tag().Substring(0, 5)), grnNo = Tag(), year = NewId()
        NewReceipt(location, store, product, grnNo)
        ' The location's AR number prefix "LP".
        Db.Execute("UPDATE comLocMstr SET ARNoPrefix = 'LP' WHERE LocationID = @p0", location)
        ' The year with code "2425", passed to UpdateData.
        Db.Execute("INSERT INTO comYearMstr (YearPK, FinYear, LocationID) VALUES (@p0, '2425', @p1)", year, location)
        Dim prefix = Db.Query("SELECT Prefix FROM ProductType WHERE ProductTypeID = @p0", ProductTypeOf(product)).Rows(0)(0).ToString()
        Dim grid = sampling.FillGrid(location.ToString(), #4/2/2024#, "", grnNo, DateSerial(1899, 12, 31), False, "")
        ' The parameter is global, so the Finally removes it even when UpdateData throws, keeping
        ' other tests on the receipt's own lot number.
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES ('SameLOTARNumber', 'False')")
        Try
            sampling.UpdateData(0, grid, location.ToString(), "L", "", "2024", #4/2/2024#, "/", "qa", company.ToString(), year.ToString())
        Finally
            Db.Execute("DELETE FROM comParameter WHERE ParamName = 'SameLOTARNumber'")
        End Try
        ' No lot takes the receipt's lot number.
        Assert.Empty(Db.Query("SELECT * FROM ProductAr WHERE ArNumber = @p0", "LOT" & grnNo).Rows)
        ' The new AR number is the location prefix, year code, type prefix and "0001": "LP" &
        ' "2425" & prefix & "0001".
        Assert.Single(Db.Query("SELECT * FROM ProductAr WHERE ArNumber = @p0 AND ProductID = @p1", "LP2425" & prefix & "0001", product).Rows)
    End Sub

    <Fact>
    Public Sub RecordsResamplingQuantity()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = SampledProduct(), grnNo = Tag()
        Dim stock = NewReceipt(location, store, product, grnNo)
        ' The first sampling.
        sampling.UpdateData(0, sampling.FillGrid(location.ToString(), #4/2/2024#, "", grnNo, DateSerial(1899, 12, 31), False, ""), location.ToString(), "L", "", "2024", #4/2/2024#, "/", "qa", company.ToString(), NewId().ToString())
        ' The last argument True asks for receipts due for resampling.
        Dim grid = sampling.FillGrid(location.ToString(), #4/3/2024#, "", grnNo, DateSerial(1899, 12, 31), True, "")
        Dim row = grid.Tables("FillGridData").Rows.Cast(Of DataRow).Single()
        ' The resampling form names the stock line, 3 to resample, none in the secondary unit, the
        ' document and user.
        Dim form = Table("Resampling", "stockID", "ReSamplingQty", "SecReSamplingQty", "DocumentID", "UserID")
        form.Columns.Add("LoginDate", GetType(Date))
        form.Rows.Add(row("StockID"), "3", "0", row("DocumentID"), "qa", #4/3/2024#)
        Assert.Equal("Data Updated Sucessfully", sampling.UpdateResamplingQty(DataSetOf(form), #4/3/2024#, "qa"))
        ' The resampled 3 are stored on the purchase row.
        Assert.Equal(3D, CDec(Db.Query("SELECT ReSamplingQty FROM StockPurchase WHERE StockID = @p0", stock).Rows(0)(0)))
        ' The same 3 are stored on the lot.
        Assert.Equal(3D, CDec(Db.Query("SELECT ReSamplingQty FROM ProductAr WHERE ArNumber = @p0", "LOT" & grnNo).Rows(0)(0)))
        ' Once recorded, the receipt no longer shows as due.
        Assert.Empty(sampling.FillGrid(location.ToString(), #4/3/2024#, "", grnNo, DateSerial(1899, 12, 31), True, "").Tables("FillGridData").Rows)
    End Sub

    <Fact>
    Public Sub SamplesReceiptLineWithoutBatch()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = SampledProduct(), grnNo = Tag()
        ' The stock line's batch is cleared before sampling.
        Db.Execute("UPDATE Stock SET Batch = NULL WHERE StockID = @p0", NewReceipt(location, store, product, grnNo))
        Dim grid = sampling.FillGrid(location.ToString(), #4/2/2024#, "", grnNo, DateSerial(1899, 12, 31), False, "")
        Assert.Equal("Data Updated Sucessfully", sampling.UpdateData(0, grid, location.ToString(), "L", "", "2024", #4/2/2024#, "/", "qa", company.ToString(), NewId().ToString()))
        ' The lot is created with a NULL batch.
        Assert.Equal(DBNull.Value, Db.Query("SELECT BatchNo FROM ProductAr WHERE ArNumber = @p0", "LOT" & grnNo).Rows(0)(0))
    End Sub
End Class

<Collection("Database")>
Public Class StoresGrnApprovalTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsGRNApproval for each test.
    ''' </summary>
    Private ReadOnly approval As New dsGRNApproval
    ''' <summary>
    ''' The store type used for reject stores and listed by FillCombos.
    ''' </summary>
    Private Shared ReadOnly ReceiptType As New Guid("C013FA8D-3FA9-11D6-B3AE-0050BA899FDD")

    ''' <summary>A receipt sampled through the sampling screen; returns its row of the approval list.</summary>
    Private Function SampledItem(company As Guid, location As Guid, store As Guid, product As Guid) As DataRow
        Dim grnNo = Tag()
        ' Each sample of the product is 2, and the product needs no lot (IsArRequired 0).
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, SamplingQuantity, IsArRequired) VALUES (@p0, @p1, 2, 0)", NewId(), product)
        NewReceipt(location, store, product, grnNo)
        Dim sampling As New dsGRNSampling
        ' Samples the receipt through the sampling screen, as the sampling tests do.
        sampling.UpdateData(0, sampling.FillGrid(location.ToString(), #4/2/2024#, "", grnNo, DateSerial(1899, 12, 31), False, ""), location.ToString(), "L", "", "2024", #4/2/2024#, "/", "qa", company.ToString(), NewId().ToString())
        ' The approval list for the GRN number must hold one row.
        Return approval.GetSampledItems(location.ToString(), #4/3/2024#, "", grnNo, DateSerial(1899, 12, 31)).Tables("GrnData").Rows.Cast(Of DataRow).Single()
    End Function

    <Fact>
    Public Sub ListsSampledItemsStoresAndQaParameters()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct()
        Dim receipt = NewStore(location, ReceiptType), parameter = NewId()
        Dim item = SampledItem(company, location, store, product)
        ' The list shows the 100 received.
        Assert.Equal(100D, CDec(item("ReceivedQty")))
        ' The sampled quantity of 6 is read back by lot.
        Assert.Equal(6.0, approval.GetSamplingQty(item("ARID").ToString()))
        ' Only the receipt-type store is listed.
        Assert.Equal(receipt.ToString(), approval.FillCombos(location.ToString()).Tables("StoreData").Rows.Cast(Of DataRow).Single()("StoreID").ToString().ToLower())
        Db.Execute("INSERT INTO Parameter (ParameterID, Code, Name) VALUES (@p0, 'AS', 'Assay')", parameter)
        ' A QC parameter "Assay" with base value 99 for the product.
        Db.Execute("INSERT INTO ProductQCParameter (ProductQCParameterID, ProductID, ParameterID, BaseValue) VALUES (@p0, @p1, @p2, 99)", NewId(), product, parameter)
        ' The parameter is listed under its name.
        Assert.Equal("Assay", approval.GetQAParameter(product.ToString()).Tables(0).Rows.Cast(Of DataRow).Single()("ParameterName"))
    End Sub

    <Fact>
    Public Sub ApprovesPartOfReceiptAndMovesSampleAndRejectionOut()
        ' The reject store is of the receipt type.
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location), product = NewProduct(), reject = NewStore(location, ReceiptType)
        Dim item = SampledItem(company, location, store, product)
        ' The grid columns are the ones InsertData reads for each selected line.
        Dim grid = Table("Grid", "IsSelect", "ApprovedQty", "ReceivedQty", "SecReceivedQty", "SamplingQty", "NewPotency", "OldPotency", "CenvatRate", "DocumentID", "GRNTypeID",
                         "ItemID", "PoID", "ARID", "stockID", "ReasonID", "PharmaGroupID", "StoreID", "BatchNo", "RejectStoreID", "RejectionQty", "GRNDefinationID", "GRNNo", "ItemName")
        ' Of 100 received, 90 approved and 10 rejected to the reject store, with 6 sampled.
        grid.Rows.Add("Y", "90", "100", "0", "6", "0", "0", "0", item("DocumentID"), "", product.ToString(), "", item("ARID"), item("StockID"), "", "", store.ToString(), "LOT-B", reject.ToString(), "10", item("GRNDefinationID"), item("GRNNo"), "Item")
        ' InsertData returns True on success.
        Assert.True(approval.InsertData(DataSetOf(grid), #4/3/2024#, "qa", "L", company.ToString(), NewId().ToString(), NewId().ToString(), location.ToString(), NewId().ToString(), Nothing, "", "qa", 2024))
        Dim lot = Db.Query("SELECT Status, ApprovedQty FROM ProductAr WHERE ProductArID = @p0", New Guid(item("ARID").ToString())).Rows(0)
        ' The lot becomes "Approved" with an ApprovedQty of 100.
        Assert.Equal({"Approved", "100"}, {lot("Status"), CDec(lot("ApprovedQty")).ToString("0")})
        Dim purchase = Db.Query("SELECT Status, RejectQty FROM StockPurchase WHERE StockID = @p0", New Guid(item("StockID").ToString())).Rows(0)
        ' The purchase row becomes "Part App" with 10 rejected.
        Assert.Equal({"Part App", "10"}, {purchase("Status"), CDec(purchase("RejectQty")).ToString("0")})
        Dim moves = Db.Query("SELECT d.DocumentType, s.StoreID, s.InQuantity, s.OutQuantity FROM Stock s JOIN Document d ON d.DocumentID = s.DocumentID " &
                             "WHERE s.ProductID = @p0 AND d.DocumentType IN ('SPL', 'REJ') ORDER BY d.DocumentType, s.InQuantity", product)
        ' Ordered by type, then quantity in: REJ takes 10 out of the store, REJ puts 10 into the
        ' reject store, and SPL takes the 6 sampled out of the store.
        Assert.Equal({"REJ:store:0:10", "REJ:reject:10:0", "SPL:store:0:6"}, moves.AsEnumerable().Select(Function(r) String.Format("{0}:{1}:{2:0}:{3:0}", r("DocumentType"), If(CType(r("StoreID"), Guid) = reject, "reject", "store"), r("InQuantity"), r("OutQuantity"))).ToArray())
    End Sub

    <Fact>
    Public Sub ApprovedLotIsOfferedAndAllocatedOnlyWhileFree()
        Dim company = NewId(), location = LocationOf(company), store = NewStore(location, PlantStore), product = NewProduct()
        Dim item = SampledItem(company, location, store, product)
        Dim grid = Table("Grid", "IsSelect", "ApprovedQty", "ReceivedQty", "SecReceivedQty", "SamplingQty", "NewPotency", "OldPotency", "CenvatRate", "DocumentID", "GRNTypeID",
                         "ItemID", "PoID", "ARID", "stockID", "ReasonID", "PharmaGroupID", "StoreID", "BatchNo", "RejectStoreID", "RejectionQty", "GRNDefinationID", "GRNNo", "ItemName")
        ' All 100 approved, nothing rejected.
        grid.Rows.Add("Y", "100", "100", "0", "6", "0", "0", "0", item("DocumentID"), "", product.ToString(), "", item("ARID"), item("StockID"), "", "", store.ToString(), "LOT-B", "", "0", item("GRNDefinationID"), item("GRNNo"), "Item")
        Assert.True(approval.InsertData(DataSetOf(grid), #4/3/2024#, "qa", "L", company.ToString(), NewId().ToString(), NewId().ToString(), location.ToString(), NewId().ToString(), Nothing, "", "qa", 2024))
        Dim lot = item("ARID").ToString(), issue As New dsMiscIssue
        ' Once approved, the lot is offered for issue in its store, compared ignoring case.
        Assert.Equal(lot, issue.FillProductAR(store.ToString(), location.ToString()).Tables("ARNO").Rows.Cast(Of DataRow).Single()("ProductArID").ToString(), True)
        ' All 100 are available before any allocation.
        Assert.Equal(100D, CDec(issue.Get_Avl_Quantity(lot, product.ToString()).Tables("AvlQty").Rows(0)("BalanceQty")))
        Dim plant = NewPlant(location), semi = NewProduct(), stage As Guid, bom = NewBom(plant, semi, stage)
        ' The stage takes 60 of the product.
        AddInput(stage, product, 60D)
        Dim first = NewOrder(company, location, plant, semi, bom, "BMR"), second = NewOrder(company, location, plant, semi, bom, "BMR")
        ' Only the first order has a shelf life set.
        Db.Execute("UPDATE ProductionOrder SET ShelfLifeInMonths = 24 WHERE ProductionOrderID = @p0", first)
        ' The BOM is exploded for the first order only, quoted as a SQL literal.
        Dim review = New dsBMRReview().ExplodeBom("", location.ToString(), #4/20/2024#, "'" & first.ToString() & "'")
        Into(review, Table("Doc", "LoginDate", "UserName")).Rows.Add(#4/20/2024#, "boss")
        Into(review, Table("BMR", "ProductionOrderID", "BatchNo", "ContBatchNo")).Rows.Add(first.ToString(), "BN" & Tag(), "")
        Dim errors As String = ""
        ' Approving the first order allocates its 60 from the lot. The ByRef errors string is not
        ' checked.
        Assert.Equal("BMR Approve Sucessfully", New dsBMRApprove().BMRAllocation(review, "", location.ToString(), #4/20/2024#, "'" & first.ToString() & "'", "", errors))
        Dim rest = New dsBMRReview().ExplodeBom("", location.ToString(), #4/20/2024#, "'" & second.ToString() & "'").Tables("BMRAllocation").Rows.Cast(Of DataRow).Single()
        ' The second order is offered the same lot.
        Assert.Equal(lot, rest("ProductArID").ToString(), True)
        ' It is offered the 100 - 60 = 40 left.
        Assert.Equal(40D, CDec(rest("AllocatedQty")))
    End Sub
End Class

<Collection("Database")>
Public Class StoresGrnCenvatTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsGRNCenvat for each test.
    ''' </summary>
    Private ReadOnly cenvat As New dsGRNCenvat

    ''' <summary>A quarantined receipt whose GRN type takes cenvat: returns its GRNData row.</summary>
    Private Shared Function CenvatReceipt(location As Guid) As DataRow
        ' Each receipt gets a new location store, product and supplier.
        Dim stock = NewReceipt(location, NewStore(location), NewProduct(), Tag())
        ' A challan quantity of 50 at rate 2, a value of 100.
        Db.Execute("UPDATE StockPurchase SET ChallanQty = 50, LandedRate = 2 WHERE StockID = @p0", stock)
        ' Returns the GRN header together with the purchase row id.
        Dim grn = Db.Query("SELECT g.*, p.StockPurchaseID FROM GRNData g JOIN Stock s ON s.DocumentID = g.DocumentID JOIN StockPurchase p ON p.StockID = s.StockID WHERE s.StockID = @p0", stock).Rows(0)
        ' Marks the receipt's own definition as taking cenvat.
        Db.Execute("UPDATE GRNDefination SET isCenvatReq = 1 WHERE GRNDefinationID = @p0", grn("GRNDefinationID"))
        Return grn
    End Function

    <Fact>
    Public Sub ListsSuppliersReceiptsAndTheirItems()
        ' Two receipts at one location, each from its own supplier.
        Dim location = NewId(), first = CenvatReceipt(location), second = CenvatReceipt(location)
        Dim supplier = CType(first("AccountID"), Guid)
        ' Only the first supplier gets a master row.
        Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierCode, SupplierName) VALUES (@p0, 'S1', 'Supplier')", supplier)
        Assert.Single(cenvat.FillSuppliers().Tables("Supp").Select("supplierId = '" & supplier.ToString() & "'"))
        ' Only the first receipt belongs to that supplier, so it is the one listed.
        Assert.Equal(first("DocumentID").ToString(), cenvat.getCenvat(location.ToString(), supplier.ToString()).Tables("Cenvat").Rows.Cast(Of DataRow).Single()("DocumentID").ToString().ToLower())
        ' The document ids go in as a comma-separated list of quoted literals.
        Dim items = cenvat.GetSampledItems(location.ToString(), Quoted(CType(first("DocumentID"), Guid)) & "," & Quoted(CType(second("DocumentID"), Guid))).Tables("GrnData")
        Assert.Equal(2, items.Rows.Count)
        ' The first line's value is 50 × 2 = 100.
        Assert.Equal(100D, CDec(items.Rows(0)("Value")))
    End Sub

    <Fact>
    Public Sub TakesCenvatOnReceiptOnce()
        Dim location = NewId(), grn = CenvatReceipt(location)
        Dim items = Table("CenvatItem", "DocumentID", "StockPurchaseID", "Excise", "Ecess", "Hncess", "Vat")
        ' Excise 20, ecess 5, an empty hncess and vat 0.
        items.Rows.Add(grn("DocumentID").ToString(), grn("StockPurchaseID").ToString(), "20", "5", "", "0")
        ' The Document table has no rows here.
        Assert.Equal("Successfully Updated", cenvat.InsertData(DataSetOf(items, Table("Document", "DocumentID", "GRNno"))))
        ' Two analysis rows are expected for the purchase line.
        Assert.Equal(2, Db.Query("SELECT * FROM GrnAnalysis WHERE StockPurchaseID = @p0", grn("StockPurchaseID")).Rows.Count)
        Dim taken = Db.Query("SELECT CenvatAmount, isCenvatTaken FROM GRNData WHERE DocumentID = @p0", grn("DocumentID")).Rows(0)
        ' The cenvat taken is 20 + 5 = 25.
        Assert.Equal(25D, CDec(taken("CenvatAmount")))
        Assert.True(CBool(taken("isCenvatTaken")))
        ' Per unit of the 50 on the challan, that is 25 / 50 = 0.5.
        Assert.Equal(0.5D, CDec(Db.Query("SELECT CenvatRate FROM StockPurchase WHERE StockPurchaseID = @p0", grn("StockPurchaseID")).Rows(0)(0)))
        ' Once taken, the receipt drops out of the supplier's cenvat list.
        Assert.Empty(cenvat.getCenvat(location.ToString(), grn("AccountID").ToString()).Tables("Cenvat").Rows)
    End Sub

    <Fact>
    Public Sub PostsCenvatTakenToFinance()
        Dim company = NewId(), location = LocationOf(company), grn = CenvatReceipt(location), excise = NewId(), payable = NewId()
        ' A cenvat value of 30 on the excise account.
        Db.Execute("INSERT INTO GrnAnalysis (GrnAnalysisID, DocumentID, StockPurchaseID, AccountID, Value) VALUES (@p0, @p1, @p2, @p3, 30)", NewId(), grn("DocumentID"), grn("StockPurchaseID"), excise)
        ' Maps a fixed charge id, for the product's type, to the payable account.
        Db.Execute("INSERT INTO faChargesMstr (ChargeID, PurchaseChargeID, ProductTypeID, AccountID) SELECT @p0, '445EA474-C95B-11D7-9313-0050BA8C68AC', ProductTypeID, @p1 FROM Product WHERE ProductID = (SELECT ProductID FROM Stock WHERE DocumentID = @p2)", NewId(), payable, grn("DocumentID"))
        ' A month period of the location covering the login date.
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, FromDate, Upto_Date, LocationID) VALUES (@p0, @p1, 1, '2024-04-01', '2024-04-30', @p2)", NewId(), NewId(), location)
        ' Values go in as strings, with a typed LoginDate. The column name "DocumenTID" is spelled
        ' as the screen reads it.
        Dim document = Table("Document", "DocumenTID", "GRNno", "LocationID", "CompanyID", "User", "YearID")
        document.Columns.Add("LoginDate", GetType(Date))
        document.Rows.Add(grn("DocumentID").ToString(), "G1", location.ToString(), company.ToString(), "stores", NewId().ToString(), #4/5/2024#)
        Using connection As New System.Data.SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP")), command = connection.CreateCommand()
            connection.Open()
            command.Transaction = connection.BeginTransaction()
            ' insertFaDetails takes the document row, the command, the receipt id and the GRN
            ' number.
            cenvat.insertFaDetails(document.Rows(0), command, grn("DocumentID").ToString(), "G1")
            command.Transaction.Commit()
        End Using
        ' The finance document id is read back from the GRN header.
        Dim posted = Db.Query("SELECT FaCenvatDocumentID FROM GRNData WHERE DocumentID = @p0", grn("DocumentID")).Rows(0)(0)
        Dim ledger = Db.Query("SELECT AccountID, Debit, Credit FROM faGeneralLedger WHERE DocumentID = @p0", posted)
        ' The excise account is debited the 30.
        Assert.Equal(30D, CDec(ledger.Select("AccountID = '" & excise.ToString() & "'").Single()("Debit")))
        ' The payable account is credited the same 30.
        Assert.Equal(30D, CDec(ledger.Select("AccountID = '" & payable.ToString() & "'").Single()("Credit")))
    End Sub

    <Fact>
    Public Sub RecordsSupplierInvoice()
        Dim location = NewId(), grn = CenvatReceipt(location)
        Dim invoices = Table("dsInv", "DocumentID", "InvoiceNumber", "InvoiceDate", "InvoiceType")
        ' The invoice date goes in as text and is expected back as a date.
        invoices.Rows.Add(grn("DocumentID").ToString(), "INV-7", "05/06/2024", "Tax")
        ' UpdateInvData reports success with the same text as InsertData.
        Assert.Equal("Successfully Updated", cenvat.UpdateInvData(DataSetOf(invoices)))
        Dim row = Db.Query("SELECT InvoiceNumber, InvoiceDate, InvoiceType FROM GRNData WHERE DocumentID = @p0", grn("DocumentID")).Rows(0)
        Assert.Equal({"INV-7", "Tax"}, {row("InvoiceNumber"), row("InvoiceType")})
        Assert.Equal(#5/6/2024#, row("InvoiceDate"))
    End Sub
End Class

<Collection("Database")>
Public Class StoresGrnTransferTests
    Inherits StoresRows
    ''' <summary>
    ''' xUnit creates a fresh dsGRN for each test.
    ''' </summary>
    Private ReadOnly grn As New dsGRN
    ''' <summary>
    ''' The GRN type for stock transfers in.
    ''' </summary>
    Private Const StmType As String = "22516CFC-E42B-4C26-9AFD-D5D40F63B752"

    ''' <summary>A stock transfer challan of 6 from a lot at the source to the target location; returns the challan's document id.</summary>
    Private Shared Function NewTransfer(source As Guid, target As Guid, number As String, product As Guid, ByRef lot As Guid) As Guid
        ' A new source store and challan definition for each transfer.
        Dim store = NewStore(source), document = NewId(), challan = NewId(), stock = NewId(), definition = NewId()
        ' The source lot has rate 4 and is returned through ByRef.
        lot = NewLot(product, store, source, 4D)
        Db.Execute("INSERT INTO DeliveryChallanDefination (DeliveryChallanDefinationID, Code, Name) VALUES (@p0, 'STM', 'Transfer')", definition)
        ' The challan document of the source carries the given number.
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentNumber, DocumentDate, DocumentType, LocationID) VALUES (@p0, @p1, 1, '2024-05-02', 'DC', @p2)", document, number, source)
        Db.Execute("INSERT INTO DeliveryChallan (DeliveryChallanID, DocumentID, AccountID, DeliveryChallanDefinationID, Status) VALUES (@p0, @p1, @p2, @p3, 'New')", challan, document, target, definition)
        ' 6 of the lot go out on the challan.
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, StoreID, InQuantity, OutQuantity) VALUES (@p0, @p1, @p2, @p3, @p4, 0, 6)", stock, document, product, lot, store)
        ' The challan line has one shipper.
        Db.Execute("INSERT INTO DeliveryChallanData (DeliveryChallanDataID, DeliveryChallanID, StockID, NoShippers) VALUES (@p0, @p1, @p2, 1)", NewId(), challan, stock)
        Return document
    End Function

    <Fact>
    Public Sub ReceivesStockTransferIntoApprovedLotOnce()
        ' Both locations belong to one company.
        Dim company = NewId(), source = LocationOf(company), target = LocationOf(company), year = NewId(), definition = NewId(), product = NewProduct(), lot As Guid, number = Tag()
        Db.Execute("INSERT INTO comYearMstr (YearPK, FinYear, LocationID) VALUES (@p0, '2425', @p1)", year, target)
        ' Sampling approval is not required ('False'), so the received lot is expected to be
        ' approved at once.
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, GRNTypeID, GrnPrefix, grnsamplingapprovalreqd) VALUES (@p0, 'Transfer in', @p1, 'GT', 'False')", definition, New Guid(StmType))
        Db.Execute("UPDATE ProductType SET Prefix = 'RM' WHERE ProductTypeID = @p0", ProductTypeOf(product))
        ' The returned challan id is not needed here.
        NewTransfer(source, target, number, product, lot)
        ' The challan is found by number, source, target and its date.
        Dim found = grn.GetSTMData(number, source.ToString(), target.ToString(), #5/2/2024#).Tables("STMData").Rows.Cast(Of DataRow).Single()
        Dim item = grn.GetSTMDetailData(found("InTransitID").ToString()).Tables("STMDetail").Rows.Cast(Of DataRow).Single()
        ' The challan line shows the 6 sent.
        Assert.Equal(6D, CDec(item("ChallanQty")))
        ' Before any receipt, the challan number has not been received.
        Assert.False(grn.ExistSTMNo(number, source.ToString(), target.ToString(), #5/2/2024#))

        Dim document = Table("Document", "CompanyID", "LocationID", "LobID", "YearID", "CurrencyID", "Remarks", "User", "UserID")
        document.Columns.Add("DocumentDate", GetType(Date)) : document.Columns.Add("LoginDate", GetType(Date))
        ' The receipt is made at the target location.
        document.Rows.Add(company.ToString(), target.ToString(), NewId().ToString(), year.ToString(), NewId().ToString(), "", "stores", "u1", #5/3/2024#, #5/3/2024#)
        Dim header = Table("GRNDetails", "GRNDefinationID", "AccountID", "InTransitID", "GateEntryNumber", "ChallanNumber", "InvoiceNumber", "LRNumber", "TransportID", "GRNAmount", "CenvatAmount", "Remarks")
        For Each column In {"GateEntryDate", "ChallanDate", "InvoiceDate", "LRDate"}
            header.Columns.Add(column, GetType(Date)).DefaultValue = DateSerial(1899, 12, 31)
        Next
        ' Replacing the empty GUID inside its quoted form gives the challan number as a quoted
        ' literal, for example "'a1b2'" for number "a1b2". The GRN amount is "24".
        header.Rows.Add(definition.ToString(), source.ToString(), found("InTransitID"), "Null", Quoted(Guid.Empty).Replace(Guid.Empty.ToString(), number), "Null", "Null", "Null", "24", "0", "Null")
        header.Rows(0)("ChallanDate") = #5/2/2024#
        Dim lines = Table("GRNProduct", "ItemID", "StoreID", "StdID", "BatchNo", "ReceivedQty", "LandedRate", "PoID", "ChallanQty", "Packages", "ManufacturerID", "ProcSourceID", "Remarks",
                          "ExgRate", "LCostFlag", "POUOM", "StoreUOM", "ConvFactor", "ReturnTypeID", "Manufacturer", "SecUomID", "secReceivedQty", "Potency", "InTransitStockID")
        ' Manufacture and expiry dates default to the placeholder date.
        lines.Columns.Add("MfgDate", GetType(Date)).DefaultValue = DateSerial(1899, 12, 31)
        lines.Columns.Add("ExpBBU", GetType(Date)).DefaultValue = DateSerial(1899, 12, 31)
        Dim store = NewStore(target)
        ' 6 received at rate 4 into a new target store, tied to the challan's in-transit stock
        ' line.
        lines.Rows.Add(product.ToString(), Quoted(store), "", "'B-9'", "6", "4", "", "6", "1", "Null", "Null", "Null", "1", "0", "", "", "1", "", "", "Null", "0", "0", item("InTransitStockID"))
        ' The first transfer receipt in this year is "GT/0001/2425".
        Assert.Equal("GT/0001/2425", grn.InsertSTMData(DataSetOf(document, lines, header), #5/3/2024#, StmType))

        Dim received = Db.Query("SELECT a.ArNumber, a.Status, a.LocationID, s.Status AS StockStatus, s.Cost, p.Status AS PurchaseStatus FROM Stock s JOIN ProductAr a ON a.ProductArID = s.ProductArID " &
                                "JOIN StockPurchase p ON p.StockID = s.StockID WHERE s.StoreID = @p0", store).Rows.Cast(Of DataRow).Single()
        ' The received stock keeps the source lot's AR number.
        Assert.Equal(Db.Query("SELECT ArNumber FROM ProductAr WHERE ProductArID = @p0", lot).Rows(0)(0), received("ArNumber"))
        ' The lot and purchase row are "Approved", and the stock row "Updated".
        Assert.Equal({"Approved", "Updated", "Approved"}, {received("Status"), received("StockStatus"), received("PurchaseStatus")})
        ' The cost is 6 × 4 = 24.
        Assert.Equal(24D, CDec(received("Cost")))
        ' The challan now counts as received.
        Assert.True(grn.ExistSTMNo(number, source.ToString(), target.ToString(), #5/2/2024#))
        ' It is no longer offered for receipt.
        Assert.Empty(grn.GetSTMData(number, source.ToString(), target.ToString(), #5/2/2024#).Tables("STMData").Rows)
        ' Receiving the same challan again throws ApplicationException. Copies are needed because
        ' the tables already belong to a DataSet.
        Assert.Throws(Of ApplicationException)(Function() grn.InsertSTMData(DataSetOf(document.Copy(), lines.Copy(), header.Copy()), #5/3/2024#, StmType))
    End Sub

    <Fact>
    Public Sub FindsCaptiveChallanItsLinesAndWhetherItWasReceived()
        Dim source = NewId(), target = NewId(), product = NewProduct(), store = NewStore(source), lot = NewLot(product, store, source)
        ' A random six-digit number is the challan's document number, and the lookup searches by
        ' it.
        Dim definition = NewId(), document = NewId(), challan = NewId(), stock = NewId(), number = New Random().Next(100000, 999999)
        ' A captive definition with a fixed challan type id.
        Db.Execute("INSERT INTO DeliveryChallanDefination (DeliveryChallanDefinationID, Code, Name, DelivaryChallanTypeID) VALUES (@p0, 'CAP', 'Captive', '64D2F5C6-9DC5-40C2-BD71-160E7DDAB6AB')", definition)
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentNumber, DocumentDate, DocumentType, LocationID) VALUES (@p0, 'C1', @p1, '2024-05-02', 'DC', @p2)", document, number, source)
        Db.Execute("INSERT INTO DeliveryChallan (DeliveryChallanID, DocumentID, AccountID, DeliveryChallanDefinationID) VALUES (@p0, @p1, @p2, @p3)", challan, document, target, definition)
        ' 8 of the lot go out on the challan.
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, StoreID, OutQuantity) VALUES (@p0, @p1, @p2, @p3, @p4, 8)", stock, document, product, lot, store)
        Db.Execute("INSERT INTO DeliveryChallanData (DeliveryChallanDataID, DeliveryChallanID, StockID, NoShippers) VALUES (@p0, @p1, @p2, 2)", NewId(), challan, stock)
        ' The challan is found by its number and the source location.
        Dim found = grn.GetCaptInvDCData(number.ToString(), source.ToString()).Tables("CaptInv").Rows.Cast(Of DataRow).Single()
        Assert.Equal(challan.ToString(), found("DeliveryChallanID").ToString().ToLower())
        ' It has one line.
        Assert.Single(grn.GetCaptInvDetailData(document.ToString(), challan.ToString()).Tables("CaptInvDetail").Rows)
        ' No receipt of challan "C1" exists yet.
        Assert.False(grn.ExistCaptInvGRNNo("C1", source.ToString(), target.ToString()))
        Dim receipt = NewId(), grnDefinition = NewId()
        ' A captive GRN definition with a fixed GRN type id.
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, GRNTypeID) VALUES (@p0, 'Captive', '458525F0-472A-4F94-B9B4-E78D6ADA0039')", grnDefinition)
        Db.Execute("INSERT INTO Document (DocumentID, DocumentType, LocationID) VALUES (@p0, 'GRN', @p1)", receipt, target)
        ' The receipt at the target names the source and challan number "C1".
        Db.Execute("INSERT INTO GRNData (GRNDataID, DocumentID, GRNDefinationID, AccountID, ChallanNumber) VALUES (@p0, @p1, @p2, @p3, 'C1')", NewId(), receipt, grnDefinition, source)
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, StoreID, InQuantity) VALUES (@p0, @p1, @p2, @p3, 8)", NewId(), receipt, product, store)
        ' The purchase row records 8 received for the receipt's stock line.
        Db.Execute("INSERT INTO StockPurchase (StockPurchaseID, StockID, ReceivedQty) SELECT @p0, StockID, 8 FROM Stock WHERE DocumentID = @p1", NewId(), receipt)
        ' Now the challan counts as received.
        Assert.True(grn.ExistCaptInvGRNNo("C1", source.ToString(), target.ToString()))
        ' The captive receipt's detail shows the 8 received.
        Assert.Equal(8D, CDec(grn.OpenProcGRNCaptiveDetailData(receipt.ToString()).Tables("ProcGRNCapt").Rows.Cast(Of DataRow).Single()("ReceivedQty")))
    End Sub
End Class
