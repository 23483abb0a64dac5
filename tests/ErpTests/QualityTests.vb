Imports garsaLor

''' <summary>Rows and screen data sets shared by the quality, charge, loan and horse farm tests.</summary>
Public MustInherit Class QualityTestBase
    ''' <summary>
    ''' Takes the first 12 of the 32 hex digits that the "N" format gives, without hyphens, so each
    ''' call yields a code that is unique for practical purposes. Tests can then share one database
    ''' without their rows colliding. Callers that need a sort order put a letter in front, as in
    ''' "A" &amp; NewCode(); a few cut it to 8 characters.
    ''' </summary>
    Protected Shared Function NewCode() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>A screen's table: Object columns named by the comma list, one row per array.</summary>
    Protected Shared Function Sheet(name As String, columns As String, ParamArray rows As Object()()) As DataTable
        ' Every column is typed Object, so strings, Decimals, Dates and DBNull.Value all fit as
        ' the screens would hand them over. The column list is split on commas and trimmed, so "A,
        ' B" gives the columns "A" and "B".
        Dim table As New DataTable(name)
        For Each column As String In columns.Split(","c)
            table.Columns.Add(column.Trim(), GetType(Object))
        Next
        ' Each array fills one row by position. An array shorter than the column list leaves the
        ' remaining cells DBNull, and a longer one makes Rows.Add throw. With no row arrays the
        ' table keeps its columns but has no rows, which the protocol and cycle builders rely on
        ' before they add their own rows.
        For Each values As Object() In rows
            table.Rows.Add(values)
        Next
        Return table
    End Function

    ''' <summary>
    ''' The screen classes find their tables by the names given to Sheet, so two tables with the
    ''' same name cannot go into one set; DataSet.Tables.Add throws on a duplicate name. It also
    ''' throws on a table that already belongs to another set, so every call needs freshly built
    ''' tables.
    ''' </summary>
    Protected Shared Function Screen(ParamArray tables As DataTable()) As DataSet
        Dim data As New DataSet
        For Each part As DataTable In tables
            data.Tables.Add(part)
        Next
        Return data
    End Function

    ''' <summary>
    ''' The two-argument If passes DBNull.Value when no type is given, so ProductTypeID is stored as
    ''' null rather than Nothing. The name embeds the new id so that it is unique, and the code
    ''' comes from NewCode.
    ''' </summary>
    Protected Shared Function NewProduct(Optional productType As Object = Nothing) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO Product (ProductID, Code, Name, ProductTypeID) VALUES (@p0, @p1, @p2, @p3)",
                   id, NewCode(), "Product " & id.ToString(), If(productType, DBNull.Value))
        Return id
    End Function

    ''' <summary>
    ''' The caller chooses the code and name because the protocol and analysis tests check them
    ''' again in the screens' output. For example, the protocol view shows "Assay (code)".
    ''' </summary>
    Protected Shared Function NewQcTest(code As String, name As String) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO QCTestMstr (TestID, Code, Name) VALUES (@p0, @p1, @p2)", id, code, name)
        Return id
    End Function

    ''' <summary>
    ''' The name is always "Charge " followed by the code, and the formula tests expect exactly that
    ''' text in their DetailCharge and HeaderCharge columns. Basis defaults to "P". A missing tax
    ''' category is stored as null through the two-argument If.
    ''' </summary>
    Protected Shared Function NewCharge(company As Guid, code As String, Optional taxCategory As Object = Nothing, Optional basis As String = "P") As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, Basis, TaxCatg, CompanyID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                   id, code, "Charge " & code, basis, If(taxCategory, DBNull.Value), company)
        Return id
    End Function

    Protected Shared Function NewAccount(code As String, name As String, Optional accountType As String = "GLDR", Optional control As Boolean = False) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, AccountType, Type, isCtrlAccount, isSystem) VALUES (@p0, @p1, @p2, @p3, @p3, @p4, 0)",
                   id, code, name, accountType, control)
        Return id
    End Function

    ''' <summary>
    ''' Gives the first column of the first row. It throws when the query returns no rows, and it
    ''' gives DBNull.Value for a null cell, which the tests compare against directly.
    ''' </summary>
    Protected Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Return Db.Query(sql, values).Rows(0)(0)
    End Function

    ' The head office location (comLocMstr AccountCode 'HDOF') and its periods, which the loan postings use.
    Private Shared ReadOnly random As New Random()

    ''' <summary>
    ''' Reuses the location whose AccountCode is 'HDOF' if one exists and inserts one only when none
    ''' does. Every test therefore posts to the same head office once the first test has created it.
    ''' If several match, the first row returned is used, and a newly created one gets a CompanyID
    ''' of its own.
    ''' </summary>
    Protected Shared Function HeadOffice() As Guid
        Dim found = Db.Query("SELECT LocationID FROM comLocMstr WHERE AccountCode = 'HDOF'")
        If found.Rows.Count > 0 Then Return CType(found.Rows(0)(0), Guid)
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName, AccountCode, CompanyID) VALUES (@p0, 'Head office', 'HDOF', @p1)", id, Guid.NewGuid())
        Return id
    End Function

    ''' <summary>The account named so, as the postings look it up by name.</summary>
    Protected Shared Function NamedAccount(name As String) As Guid
        ' Looks up the account by name first, so repeated tests reuse one account under that name.
        ' Only when none exists does it create a "GLDR" account with a fresh code. When several
        ' accounts share the name, the first row is taken.
        Dim found = Db.Query("SELECT AccountID FROM faChartOfAccounts WHERE AccountName = @p0", name)
        If found.Rows.Count > 0 Then Return CType(found.Rows(0)(0), Guid)
        Return NewAccount(NewCode(), name)
    End Function

    ''' <summary>A new unlocked year of the location with one month, in a year of its own unless it is this month; gives the year and the month.</summary>
    Protected Shared Function NewMonth(location As Guid, Optional thisMonth As Boolean = False, Optional locked As String = "N") As Guid()
        ' Gives back a two-element array: index 0 is the new year's key and index 1 is the month's
        ' key. Callers pass period(0) and period(1) to the screens in that order.
        Dim yearID = Guid.NewGuid(), monthID = Guid.NewGuid()
        ' When thisMonth is False, the month is always June 1 of a year from 2100 to 2899, because
        ' random.Next(800) gives 0 to 799. For example, 37 gives 2137-06-01, which keeps each
        ' test's period clear of other tests and of real dates. A fixed June is also why the loan
        ' narration expects "June-".
        Dim first = If(thisMonth, New Date(Today.Year, Today.Month, 1), New Date(2100 + random.Next(800), 6, 1))
        ' The year is named after the calendar year of first, such as "Year 2137". Locked is
        ' stored as passed; the default is "N", and the load test passes "Y" to get a locked year.
        Db.Execute("INSERT INTO comYearMstr (YearPK, Name, LocationID, Locked) VALUES (@p0, @p1, @p2, @p3)", yearID, "Year " & first.Year, location, locked)
        ' PeriodID is the month number, 6 for June, and Name is the month's name in the current
        ' culture. Upto_Date is the last day of the month: 2137-06-01 plus one month, minus one
        ' day, gives 2137-06-30. The loan posting test expects its voucher to be dated on that
        ' day.
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, Name, FromDate, Upto_Date, LocationID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                   monthID, yearID, first.Month, first.ToString("MMMM"), first, first.AddMonths(1).AddDays(-1), location)
        Return {yearID, monthID}
    End Function
End Class

''' <summary>
''' Every test class below is in the xUnit collection "Database", so xUnit runs them one at a time
''' rather than in parallel against the shared database. This test links one QC parameter to a
''' product and reads it back through the parameter grid.
''' </summary>
<Collection("Database")>
Public Class QualityQAParameterTests
    Inherits QualityTestBase
    ''' <summary>
    ''' Creates a product with one linked parameter, named Acidity, and a second product with no
    ''' parameters at all. It expects FillGrid for the first product to give exactly one row,
    ''' carrying the product, the parameter and the parameter's name.
    ''' </summary>
    <Fact>
    Public Sub ListsTheQcParametersOfAProduct()
        Dim product = NewProduct(), parameter = Guid.NewGuid()
        Db.Execute("INSERT INTO Parameter (ParameterID, Code, Name) VALUES (@p0, 'PH', 'Acidity')", parameter)
        Db.Execute("INSERT INTO ProductQCParameter (ProductQCParameterID, ProductID, ParameterID) VALUES (NEWID(), @p0, @p1)", product, parameter)
        NewProduct()
        ' Single() fails the test unless FillGrid returns exactly one row for this product.
        Dim row = New dsQAParameter().FillGrid(product.ToString()).Tables(0).Rows.Cast(Of DataRow).Single()
        ' Compared ignoring case, so the test passes whether the column comes back as a Guid or as
        ' GUID text in upper case.
        Assert.Equal(product.ToString(), row("ProductID").ToString(), ignoreCase:=True)
        Assert.Equal(parameter.ToString(), row("ParameterID").ToString(), ignoreCase:=True)
        Assert.Equal("Acidity", row("ParameterName"))
    End Sub
End Class

''' <summary>
''' Tests the QC test master screen: saving a test, checking whether a code is taken, and finding
''' tests by code and name.
''' </summary>
<Collection("Database")>
Public Class QualityTestMasterTests
    Inherits QualityTestBase
    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so each test gets its own
    ''' dsTestMaster.
    ''' </summary>
    Private ReadOnly tests As New dsTestMaster

    ''' <summary>
    ''' Saving a new test is expected to return the success message. It should also write a Code row
    ''' whose CodeID equals the new TestID, holding the same code and name, a fixed CodeTypeID and
    ''' the company passed in.
    ''' </summary>
    <Fact>
    Public Sub SavesTestAndItsFormulaInputCode()
        Dim code = NewCode(), company = Guid.NewGuid()
        Assert.Equal("Saved Sucessfully", tests.CmdSave_Click(code, "Assay", company.ToString()))
        Dim id = Scalar("SELECT TestID FROM QCTestMstr WHERE Code = @p0", code)
        ' The Code row is looked up by the TestID itself, so the test expects the formula input
        ' code to share the test's key.
        Dim input = Db.Query("SELECT Code, Name, CodeTypeID, CompanyID FROM Code WHERE CodeID = @p0", id).Rows.Cast(Of DataRow).Single()
        ' Assert.Equal compares the two arrays element by element, so both code and name must
        ' match in that order.
        Assert.Equal({code, "Assay"}, {input("Code"), input("Name")})
        ' The fixed code type that the save is expected to write for a test's input code.
        Assert.Equal(New Guid("6B3A6B2D-0BD1-11D6-B36E-0050BA899FDD"), input("CodeTypeID"))
        Assert.Equal(company, input("CompanyID"))
    End Sub

    ''' <summary>
    ''' isExisting is expected to be True for a code already in QCTestMstr and False for a fresh
    ''' code that nobody has used.
    ''' </summary>
    <Fact>
    Public Sub TellsWhetherACodeIsTaken()
        Dim code = NewCode()
        NewQcTest(code, "Taken")
        Assert.True(tests.isExisting(code))
        Assert.False(tests.isExisting(NewCode()))
    End Sub

    ''' <summary>
    ''' Two tests share a code prefix. Finding by that prefix with an empty name is expected to
    ''' return both, while a name prefix of "Moi" should narrow the result to Moisture alone.
    ''' </summary>
    <Fact>
    Public Sub FindsTestsByCodeAndNamePrefix()
        Dim code = NewCode()
        NewQcTest(code & "A", "Moisture")
        NewQcTest(code & "B", "Ash")
        ' The names are sorted before comparing, so the order of the rows in the "test" table does
        ' not matter to the assertions.
        Dim found = Function(name As String) tests.cmdFind_Click(code, name).Tables("test").AsEnumerable().Select(Function(r) r("Name").ToString()).OrderBy(Function(n) n).ToArray()
        Assert.Equal({"Ash", "Moisture"}, found(""))
        Assert.Equal({"Moisture"}, found("Moi"))
    End Sub
End Class

''' <summary>
''' Tests the QC protocol screen: saving a product's protocol, retiring the older one, keeping one
''' active protocol per specification, and the lists the screen loads.
''' </summary>
<Collection("Database")>
Public Class QualityProtocolTests
    Inherits QualityTestBase
    Private ReadOnly protocols As New dsQCProtocolMstr

    ''' <summary>
    ''' Builds the data the screen saves: one "mstr" row for the product and one "Dtls" row per
    ''' test. Every value is text, as a grid would hand it over. With no tests, Dtls has columns but
    ''' no rows.
    ''' </summary>
    Private Function Protocol(product As Guid, remarks As String, ParamArray tests As Guid()) As DataSet
        Dim details = Sheet("Dtls", "TestID, Description, FormulaID, Fromlimit, ToLimit, COAPrint, SNo, Specification, ProtocolPrint, ARPrint")
        For i = 0 To tests.Length - 1
            ' Each detail gets "Step i" as its description and SNo i + 1, so two tests give "Step
            ' 0"/"1" and "Step 1"/"2". FromLimit is "1.5", ToLimit and FormulaID are empty,
            ' COAPrint is "True", ProtocolPrint is "False" and ARPrint is "True".
            details.Rows.Add(tests(i).ToString(), "Step " & i, "", "1.5", "", "True", (i + 1).ToString(), "NLT 1.5", "False", "True")
        Next
        ' An empty SpecificationID is the protocol with no specification; the specification test
        ' overwrites it on the built set before saving.
        Return Screen(Sheet("mstr", "ProductID, SpecificationID, Remarks", {product.ToString(), "", remarks}), details)
    End Function

    ''' <summary>
    ''' After a save, the view for the product with no specification is expected to show one row.
    ''' TestName is "name (code)", FromLimit is 1.5 from the text "1.5", toLimit is null from the
    ''' empty text, and COAPrint and PrintARReport are both true. The test also appears in the
    ''' view's Test list.
    ''' </summary>
    <Fact>
    Public Sub SavesAProtocolThatTheViewShows()
        Dim product = NewProduct(), code = NewCode()
        Dim test = NewQcTest(code, "Assay")
        Assert.Equal("Sucess", protocols.CmdSave_Click(Protocol(product, "First", test)))
        Dim view = protocols.cmdView_click(product.ToString(), "")
        Dim row = view.Tables("Protocol").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Assay (" & code & ")", row("TestName"))
        Assert.Equal(1.5D, CDec(row("FromLimit")))
        ' The empty ToLimit text is expected to be stored and shown as null, not as zero.
        Assert.Equal(DBNull.Value, row("toLimit"))
        Assert.True(CBool(row("COAPrint")))
        Assert.True(CBool(row("PrintARReport")))
        ' Equals on the boxed cell only matches when the column holds a Guid equal to the test's
        ' id.
        Assert.Contains(view.Tables("Test").AsEnumerable(), Function(r) r("TestID").Equals(test))
    End Sub

    ''' <summary>
    ''' Saving twice for the same product with no specification is expected to keep both rows, two
    ''' in all, with only the second active. The view then shows the new protocol's test.
    ''' </summary>
    <Fact>
    Public Sub SavingAgainRetiresTheActiveProtocol()
        Dim product = NewProduct()
        protocols.CmdSave_Click(Protocol(product, "First", NewQcTest(NewCode(), "Old test")))
        protocols.CmdSave_Click(Protocol(product, "Second", NewQcTest(NewCode(), "New test")))
        Dim active = Db.Query("SELECT Remarks FROM QcProtocolMstr WHERE ProductID = @p0 AND isActive = 1", product)
        Assert.Equal("Second", active.Rows.Cast(Of DataRow).Single()("Remarks"))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM QcProtocolMstr WHERE ProductID = @p0", product)))
        Assert.StartsWith("New test", protocols.cmdView_click(product.ToString(), "").Tables("Protocol").Rows.Cast(Of DataRow).Single()("TestName").ToString())
    End Sub

    ''' <summary>
    ''' A protocol with a specification and one without are expected to stay active side by side,
    ''' two active rows in all. Viewing by the specification id returns the specified protocol, and
    ''' an empty specification returns the plain one.
    ''' </summary>
    <Fact>
    Public Sub EachSpecificationKeepsItsOwnProtocol()
        Dim product = NewProduct(), spec = Guid.NewGuid()
        protocols.CmdSave_Click(Protocol(product, "Plain", NewQcTest(NewCode(), "Plain test")))
        Dim specified = Protocol(product, "Specified", NewQcTest(NewCode(), "Spec test"))
        ' The specification id is set on the built set before saving, so this protocol differs
        ' from the plain one only in its specification.
        specified.Tables("mstr").Rows(0)("SpecificationID") = spec.ToString()
        protocols.CmdSave_Click(specified)
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM QcProtocolMstr WHERE ProductID = @p0 AND isActive = 1", product)))
        Assert.StartsWith("Spec test", protocols.cmdView_click(product.ToString(), spec.ToString()).Tables("Protocol").Rows.Cast(Of DataRow).Single()("TestName").ToString())
        Assert.StartsWith("Plain test", protocols.cmdView_click(product.ToString(), "").Tables("Protocol").Rows.Cast(Of DataRow).Single()("TestName").ToString())
    End Sub

    ''' <summary>
    ''' For a product that has no protocol, the view is still expected to give exactly one row, with
    ''' a null TestingID, rather than an empty table.
    ''' </summary>
    <Fact>
    Public Sub ViewOfAProductWithoutProtocolGivesOneBlankRow()
        Dim row = protocols.cmdView_click(NewProduct().ToString(), Guid.NewGuid().ToString()).Tables("Protocol").Rows.Cast(Of DataRow).Single()
        Assert.Equal(DBNull.Value, row("TestingID"))
    End Sub

    ''' <summary>
    ''' The cancel action is expected to reload the lists. The Product list should hold the new
    ''' product, and the Spec list should name the inserted specification code.
    ''' </summary>
    <Fact>
    Public Sub ListsProductsAndSpecifications()
        Dim product = NewProduct(), spec = Guid.NewGuid()
        ' The Spec list is expected to read Code rows of this fixed code type; the row's CodeID
        ' becomes the SpecID.
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) VALUES (@p0, 'IP', 'Pharmacopoeia', 'C1DA23E5-0C94-11D6-B36F-0050BA899FDD')", spec)
        Dim lists = protocols.CmdCancel_Click()
        ' DataTable.Select takes a filter expression, and Assert.Single demands exactly one
        ' matching row.
        Assert.Single(lists.Tables("Product").Select("ProductID = '" & product.ToString() & "'"))
        Assert.Equal("Pharmacopoeia", lists.Tables("Spec").Select("SpecID = '" & spec.ToString() & "'").Single()("SpecName"))
    End Sub
End Class

''' <summary>
''' Tests the purchase charge screen: adding, editing, deleting and listing charges, filling its
''' lists, and checking whether a charge has a formula.
''' </summary>
<Collection("Database")>
Public Class QualityChargeTests
    Inherits QualityTestBase
    Private ReadOnly charges As New dsCharge
    ''' <summary>
    ''' Each test instance gets its own company id, so its charges are not mixed with those of other
    ''' tests.
    ''' </summary>
    Private ReadOnly company As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Reads the charge row by its code and fails unless exactly one exists.
    ''' </summary>
    Private Function Saved(code As String) As DataRow
        Return Db.Query("SELECT * FROM PurchaseCharge WHERE Code = @p0", code).Rows.Cast(Of DataRow).Single()
    End Function

    ''' <summary>
    ''' InsertData is expected to return an empty string on success. The stored row should show how
    ''' the screen's texts turn into column values: "U-Per Unit" becomes Basis "U", "12.5" becomes
    ''' TaxValue 12.5, and "N-No Effect" becomes IsAdd 2.
    ''' </summary>
    <Fact>
    Public Sub AddsCharge()
        Dim code = NewCode(), category = Guid.NewGuid()
        Assert.Equal("", charges.InsertData(company.ToString(), code, "Freight", "1", category.ToString(), "12.5", "U-Per Unit", "N-No Effect", "N", "0"))
        Dim row = Saved(code)
        Assert.Equal({"Freight", "U"}, {row("Name"), row("Basis")})
        Assert.Equal(category, row("TaxCatg"))
        Assert.Equal(12.5D, CDec(row("TaxValue")))
        ' IsAdd is compared as the number 2 and IsCosting as "N", element by element.
        Assert.Equal({2, "N"}, {row("IsAdd"), row("IsCosting")})
        Assert.Equal(company, row("CompanyID"))
    End Sub

    <Fact>
    Public Sub EditsCharge()
        Dim code = NewCode()
        Dim id = NewCharge(company, code)
        ' UpdateData's result is not checked here; the test checks the row instead. An empty
        ' category text is expected to store TaxCatg as null, "A-Actuals" to store Basis "A", and
        ' "A-Add" to store IsAdd 1, against 2 for "N-No Effect" when adding.
        charges.UpdateData(company.ToString(), id.ToString(), code, "Octroi", "0", "", "", "A-Actuals", "A-Add", "Y", "1")
        Dim row = Saved(code)
        Assert.Equal({"Octroi", "A"}, {row("Name"), row("Basis")})
        Assert.Equal(DBNull.Value, row("TaxCatg"))
        Assert.Equal({1, "Y"}, {row("IsAdd"), row("IsCosting")})
    End Sub

    ''' <summary>
    ''' DeleteData is expected to remove the charge row by its id.
    ''' </summary>
    <Fact>
    Public Sub DeletesCharge()
        Dim id = NewCharge(company, NewCode())
        charges.DeleteData(id.ToString())
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM PurchaseCharge WHERE PurchaseChargeID = @p0", id)))
    End Sub

    ''' <summary>
    ''' Creates four charges. One starting with "B" is passed as the basic charge, "Z" and "A"
    ''' belong to the company, and "C" belongs to another company. OpenCharges is expected to return
    ''' just the "A" and "Z" charges, in code order, leaving out the basic one and the other
    ''' company's.
    ''' </summary>
    <Fact>
    Public Sub ListsTheCompanysChargesButTheBasicOneByCode()
        Dim basic = NewCharge(company, "B" & NewCode())
        NewCharge(company, "Z" & NewCode())
        NewCharge(company, "A" & NewCode())
        NewCharge(Guid.NewGuid(), "C" & NewCode())
        Dim codes = charges.OpenCharges(company.ToString(), "", "", True, basic.ToString()).Tables("OpenCharges").AsEnumerable().Select(Function(r) r("Code").ToString()).ToArray()
        Assert.Equal(2, codes.Length)
        ' Only the first letters are compared, because the rest of each code is random.
        Assert.Equal({"A", "Z"}, codes.Select(Function(c) c.Substring(0, 1)))
    End Sub

    ''' <summary>
    ''' Fillcombos is expected to return the tax categories of the given code type, and to fill the
    ''' two data sets passed in with fixed lists: Basis with four entries and Effect with three, in
    ''' that order. Each entry's first letter is what the charge screen stores, as the add and edit
    ''' tests show.
    ''' </summary>
    <Fact>
    Public Sub FillsTaxCategoriesBasesAndEffects()
        Dim codeType = Guid.NewGuid(), category = Guid.NewGuid()
        Db.Execute("INSERT INTO CodeType (CodeTypeID, Code, Name) VALUES (@p0, 'TAX', 'Tax category')", codeType)
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) VALUES (@p0, 'VAT', 'Value added tax', @p1)", category, codeType)
        Dim bases As New DataSet, effects As New DataSet
        Dim categories = charges.Fillcombos(codeType.ToString(), bases, effects)
        Assert.Equal("Value added tax", categories.Tables("Category").Rows.Cast(Of DataRow).Single()("Name"))
        ' A sequence compare, so the order of the Basis rows must match exactly.
        Assert.Equal({"P-Percent", "U-Per Unit", "V-Value", "A-Actuals"}, bases.Tables("Basis").AsEnumerable().Select(Function(r) r("BasisCode")))
        Assert.Equal({"A-Add", "L-Less", "N-No Effect"}, effects.Tables("Effect").AsEnumerable().Select(Function(r) r("EffectCode")))
    End Sub

    ''' <summary>
    ''' formulaExist is expected to be False until a PurchaseChargeFormula row points at the charge,
    ''' and True after one is inserted.
    ''' </summary>
    <Fact>
    Public Sub TellsWhetherAChargeHasAFormula()
        Dim charge = NewCharge(company, NewCode())
        Assert.False(charges.formulaExist(charge.ToString()))
        Db.Execute("INSERT INTO PurchaseChargeFormula (PurchaseChargeFormulaID, PurchasechargeID, Code) VALUES (NEWID(), @p0, 'F')", charge)
        Assert.True(charges.formulaExist(charge.ToString()))
    End Sub
End Class

''' <summary>
''' Tests the charge formula screen: adding, editing and deleting formulas with their base charges,
''' the lists it opens, and the circular reference check.
''' </summary>
<Collection("Database")>
Public Class QualityChargeFormulaTests
    Inherits QualityTestBase
    Private ReadOnly formulas As New dsChargeFormula
    Private ReadOnly company As Guid = Guid.NewGuid()

    ''' <summary>The formula grid: its first row is the grid's header and is skipped.</summary>
    Private Function Grid(ParamArray lines As Object()()) As DataSet
        Dim table = Sheet("Formula", "Effect, ChargeID, ChargeCode", {"", "", ""})
        For Each line As Object() In lines
            table.Rows.Add(line)
        Next
        Return Screen(table)
    End Function

    ''' <summary>
    ''' Gives each base charge of a formula as its code followed by "+" when IsADD is true and "-"
    ''' otherwise, ordered by code. For example, an added A and a subtracted B give {"A…+", "B…-"}.
    ''' It is empty once the bases are gone.
    ''' </summary>
    Private Function Bases(formula As Object) As String()
        Return Db.Query("SELECT c.Code, b.IsADD FROM PurchaseChargeFormulaBase b JOIN PurchaseCharge c ON c.PurchaseChargeID = b.BasePurchaseChargeID WHERE b.PurchaseChargeFormulaID = @p0 ORDER BY c.Code", formula) _
            .AsEnumerable().Select(Function(r) r("Code").ToString() & If(CBool(r("IsADD")), "+", "-")).ToArray()
    End Function

    ''' <summary>
    ''' Adds a formula to a header charge with A added and B subtracted. It expects the formula to
    ''' point at the header, its name to be built from the lines, and one base row per line with the
    ''' matching sign.
    ''' </summary>
    <Fact>
    Public Sub AddsFormulaWithItsBaseCharges()
        Dim header = NewCharge(company, NewCode())
        ' The "A" and "B" prefixes make A sort before B, which is the order Bases returns.
        Dim a = NewCharge(company, "A" & NewCode()), b = NewCharge(company, "B" & NewCode())
        ' The real codes are read back because NewCode made them random, and the name and base
        ' checks need them.
        Dim codeA = Scalar("SELECT Code FROM PurchaseCharge WHERE PurchaseChargeID = @p0", a).ToString()
        Dim codeB = Scalar("SELECT Code FROM PurchaseCharge WHERE PurchaseChargeID = @p0", b).ToString()
        Dim code = NewCode()
        Assert.Equal("", formulas.InsertData(header.ToString(), code, Grid({"(ADD)", a.ToString(), codeA}, {"(LESS)", b.ToString(), codeB})))
        Dim formula = Db.Query("SELECT PurchaseChargeFormulaID, PurchasechargeID, Name FROM PurchaseChargeFormula WHERE Code = @p0", code).Rows(0)
        Assert.Equal(header, formula("PurchasechargeID"))
        ' With A added and B subtracted, the expected name is "[ [A] - [B]]", using the real
        ' codes.
        Assert.Equal("[ [" & codeA & "] - [" & codeB & "]]", formula("Name"))
        Assert.Equal({codeA & "+", codeB & "-"}, Bases(formula("PurchaseChargeFormulaID")))
        ' A line whose effect is blank is still expected to be accepted with an empty result.
        Assert.Equal("", formulas.InsertData(header.ToString(), NewCode(), Grid({"", a.ToString(), codeA})))
    End Sub

    ''' <summary>
    ''' Editing is expected to change the code and rebuild the name, and to replace the base set
    ''' rather than add to it. A lone "(LESS)" line for B gives the name "[ - [B]]" and leaves a
    ''' single base with "-". The name uses the grid's ChargeCode text "B", not the charge's stored
    ''' code.
    ''' </summary>
    <Fact>
    Public Sub EditReplacesTheBaseCharges()
        Dim header = NewCharge(company, NewCode()), a = NewCharge(company, "A" & NewCode()), b = NewCharge(company, "B" & NewCode())
        Dim code = NewCode()
        formulas.InsertData(header.ToString(), code, Grid({"(ADD)", a.ToString(), "A"}))
        Dim formula = Scalar("SELECT PurchaseChargeFormulaID FROM PurchaseChargeFormula WHERE Code = @p0", code)
        Assert.Equal("", formulas.UpdateData(formula.ToString(), header.ToString(), code & "X", Grid({"(LESS)", b.ToString(), "B"})))
        Assert.Equal("[ - [B]]", Scalar("SELECT Name FROM PurchaseChargeFormula WHERE PurchaseChargeFormulaID = @p0", formula))
        Assert.Equal(code & "X", Scalar("SELECT Code FROM PurchaseChargeFormula WHERE PurchaseChargeFormulaID = @p0", formula))
        Assert.Single(Bases(formula))
        Assert.EndsWith("-", Bases(formula)(0))
    End Sub

    ''' <summary>
    ''' DeleteData is expected to return an empty string and to remove both the formula row and all
    ''' of its base rows.
    ''' </summary>
    <Fact>
    Public Sub DeletesFormulaAndItsBases()
        Dim header = NewCharge(company, NewCode()), a = NewCharge(company, NewCode())
        Dim code = NewCode()
        formulas.InsertData(header.ToString(), code, Grid({"(ADD)", a.ToString(), "A"}))
        Dim formula = Scalar("SELECT PurchaseChargeFormulaID FROM PurchaseChargeFormula WHERE Code = @p0", code)
        Assert.Equal("", formulas.DeleteData(formula.ToString()))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM PurchaseChargeFormula WHERE PurchaseChargeFormulaID = @p0", formula)))
        Assert.Empty(Bases(formula))
    End Sub

    ''' <summary>
    ''' OpenFormula's last argument is a condition text on PurchaseChargeFormula.Code. The listed
    ''' row's DetailCharge is expected to be the header charge's name, "Charge &lt;code&gt;". An
    ''' unknown company gives no rows. OpenFormulaDetail gives the single base line: FormulaBase is
    ''' the base charge, HeaderCharge has the same name, and IsAdd is true from "(ADD)".
    ''' </summary>
    <Fact>
    Public Sub OpensTheCompanysFormulasAndTheirDetails()
        Dim header = NewCharge(company, NewCode()), a = NewCharge(company, NewCode())
        Dim code = NewCode()
        formulas.InsertData(header.ToString(), code, Grid({"(ADD)", a.ToString(), "A"}))
        Dim formula = Scalar("SELECT PurchaseChargeFormulaID FROM PurchaseChargeFormula WHERE Code = @p0", code).ToString()
        Dim listed = formulas.OpenFormula(True, "", company.ToString(), "", "PurchaseChargeFormula.Code = '" & code & "'").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Charge " & Scalar("SELECT Code FROM PurchaseCharge WHERE PurchaseChargeID = @p0", header).ToString(), listed("DetailCharge"))
        Assert.Empty(formulas.OpenFormula(True, "", Guid.NewGuid().ToString(), "", "").Tables(0).Rows)
        Dim detail = formulas.OpenFormulaDetail(True, "", company.ToString(), formula).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(a.ToString(), detail("FormulaBase").ToString(), ignoreCase:=True)
        Assert.Equal(listed("DetailCharge"), detail("HeaderCharge"))
        Assert.True(CBool(detail("IsAdd")))
    End Sub

    ''' <summary>
    ''' OpenFormulaClass is expected to list the product classes of one line of business: both of
    ''' them with an empty condition, and only Tablets when the condition names its code.
    ''' </summary>
    <Fact>
    Public Sub OpensTheProductClassesOfALineOfBusiness()
        Dim lob = Guid.NewGuid(), code = NewCode()
        Db.Execute("INSERT INTO ProductClass (ProductClassID, Code, Name, LobID) VALUES (NEWID(), @p0, 'Tablets', @p1)", code, lob)
        Db.Execute("INSERT INTO ProductClass (ProductClassID, Code, Name, LobID) VALUES (NEWID(), @p0, 'Syrups', @p1)", NewCode(), lob)
        Assert.Equal(2, formulas.OpenFormulaClass(lob.ToString(), "").Tables(0).Rows.Count)
        Assert.Equal("Tablets", formulas.OpenFormulaClass(lob.ToString(), "Code = '" & code & "'").Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
    End Sub

    ''' <summary>
    ''' Of the company's charges in tax category tax, FillCombo is expected to list the "H" and "P"
    ''' charges with basis "P", in that order. It leaves out the "V"-basis charge and the other
    ''' company's charge. FillChargeDetailCombo for the header is expected to give three rows, not
    ''' including the header itself, but including the basic charge passed in even though it belongs
    ''' to another company.
    ''' </summary>
    <Fact>
    Public Sub FillsHeaderAndDetailChargeLists()
        Dim tax = Guid.NewGuid()
        Dim header = NewCharge(company, "H" & NewCode(), tax)
        Dim percent = NewCharge(company, "P" & NewCode(), tax)
        NewCharge(company, "V" & NewCode(), tax, "V")
        NewCharge(Guid.NewGuid(), "O" & NewCode(), tax)
        ' The basic charge has no tax category and a company of its own.
        Dim basic = NewCharge(Guid.NewGuid(), "B" & NewCode())
        Dim headers = formulas.FillCombo(True, company.ToString(), tax.ToString()).Tables(0).AsEnumerable().Select(Function(r) New Guid(r("PurchaseChargeID").ToString())).ToArray()
        Assert.Equal({header, percent}, headers)
        Dim details = formulas.FillChargeDetailCombo(True, header.ToString(), tax.ToString(), company.ToString(), basic.ToString()).Tables(0).AsEnumerable().Select(Function(r) New Guid(r("PurchaseChargeID").ToString())).ToList()
        Assert.Equal(3, details.Count)
        Assert.DoesNotContain(header, details)
        Assert.Contains(basic, details)
    End Sub

    ''' <summary>
    ''' child's formula has parent as a base. Making parent depend on child would then close a loop,
    ''' so that check is expected to be True, while the reverse is False. The second argument is a
    ''' quoted id, written as a list text.
    ''' </summary>
    <Fact>
    Public Sub FindsCircularReferences()
        Dim parent = NewCharge(company, NewCode()), child = NewCharge(company, NewCode())
        formulas.InsertData(child.ToString(), NewCode(), Grid({"(ADD)", parent.ToString(), "P"}))
        Assert.True(formulas.CircularReferenceCheck(parent.ToString(), "'" & child.ToString() & "'"))
        Assert.False(formulas.CircularReferenceCheck(child.ToString(), "'" & parent.ToString() & "'"))
    End Sub
End Class

''' <summary>
''' Tests the element mapping screen: its lists, viewing stock mappings by filter, and mapping
''' purchase charges to accounts without duplicates.
''' </summary>
<Collection("Database")>
Public Class QualityElementMappingTests
    Inherits QualityTestBase
    Private ReadOnly mapping As New dsElementMapping

    ''' <summary>
    ''' Builds one faChargesTable row. ChargeID is DBNull.Value for a new mapping and the saved
    ''' ChargeID text for an edit. TypeID carries the side, "D" or "C".
    ''' </summary>
    Private Function Charge(chargeID As Object, purchaseCharge As Guid, account As Guid, productType As Guid, side As String) As DataSet
        Return Screen(Sheet("faChargesTable", "ChargeID, PurchaseChargeID, AccountID, ProductTypeID, TypeID",
                            {chargeID, purchaseCharge.ToString(), account.ToString(), productType.ToString(), side}))
    End Function

    ''' <summary>
    ''' Fillcombo is expected to load five lists. DocType comes from faDocTypeMstr, AccountLocation
    ''' and DocLocation both come from SndHoLocation, and CreditAccount and DebitAccount both list
    ''' the new account by name.
    ''' </summary>
    <Fact>
    Public Sub FillsDocTypesLocationsAndAccounts()
        Dim doc = NewCode().Substring(0, 8), loc = NewCode(), account = NewAccount(NewCode(), "Mapped account")
        Db.Execute("INSERT INTO faDocTypeMstr (DocType, Description) VALUES (@p0, 'Mapped type')", doc)
        Db.Execute("INSERT INTO SndHoLocation (LOC_ID, LOC_NAME) VALUES (@p0, 'Mapped location')", loc)
        Dim lists = mapping.Fillcombo()
        Assert.Equal("Mapped type", lists.Tables("DocType").Select("DocTypeID = '" & doc & "'").Single()("DocTypeDescription"))
        Assert.Equal("Mapped location", lists.Tables("AccountLocation").Select("AccountLocationID = '" & loc & "'").Single()("AccountLocationName"))
        Assert.Single(lists.Tables("DocLocation").Select("DocLocationID = '" & loc & "'"))
        ' The account id is compared ignoring case, so GUID text in either case matches.
        Assert.Equal("Mapped account", lists.Tables("CreditAccount").AsEnumerable().Single(Function(r) r("CreditAccountID").ToString().Equals(account.ToString(), StringComparison.OrdinalIgnoreCase))("CreditAccountName"))
        Assert.Single(lists.Tables("DebitAccount").AsEnumerable(), Function(r) r("DebitAccountID").ToString().Equals(account.ToString(), StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>
    ''' Two mappings share the document type and both locations but swap the debit and credit
    ''' accounts. Filtering on all of these plus the debit account should give one row with every id
    ''' resolved to its name. Filtering on the document type alone, with empty texts for the rest,
    ''' should give both rows.
    ''' </summary>
    <Fact>
    Public Sub ViewsMappingsByFilter()
        Dim doc = NewCode().Substring(0, 8), docLoc = "D" & NewCode().Substring(0, 8), accLoc = "1" & NewCode().Substring(0, 8)
        Dim debit = NewAccount(NewCode(), "Stock"), credit = NewAccount(NewCode(), "Supplier")
        Db.Execute("INSERT INTO faDocTypeMstr (DocType, Description) VALUES (@p0, 'Receipt')", doc)
        Db.Execute("INSERT INTO SndHoLocation (LOC_ID, LOC_NAME) VALUES (@p0, 'Depot'), (@p1, 'Head office')", docLoc, accLoc)
        Db.Execute("INSERT INTO faSndElementMappingStock (DocType, DocLocID, AccLocID, DebitAccountID, CreditAccountID) VALUES (@p0, @p1, @p2, @p3, @p4), (@p0, @p1, @p2, @p4, @p3)", doc, docLoc, accLoc, debit, credit)
        Dim row = mapping.cmdView_Click(doc, docLoc, accLoc, debit.ToString(), "").Tables("View").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Receipt", "Depot", "Head office", "Stock", "Supplier"},
                     {row("DocTypeDescription"), row("DocLocationName"), row("AccLocationName"), row("DebitAccountName"), row("CreditAccountName")})
        Assert.Equal(2, mapping.cmdView_Click(doc, "", "", "", "").Tables("View").Rows.Count)
    End Sub

    ''' <summary>
    ''' The first save of a new mapping is expected to succeed. A second save for the same charge,
    ''' account and product type, differing only in side, is refused as a duplicate. The stored row
    ''' should have an empty DocType and DebitCredit "D". Saving again with its ChargeID is an edit
    ''' and changes the side to "C".
    ''' </summary>
    <Fact>
    Public Sub AddsChargeAccountOnceAndEditsIt()
        Dim purchaseCharge = NewCharge(Guid.NewGuid(), NewCode()), account = NewAccount(NewCode(), "Freight inward"), productType = Guid.NewGuid()
        Assert.Equal("Data saved successfully", mapping.CmdSave_Click(Charge(DBNull.Value, purchaseCharge, account, productType, "D")))
        ' Only the side differs from the first save, so the duplicate rule does not depend on the
        ' debit or credit side.
        Assert.Equal("duplicate entries not allowed", mapping.CmdSave_Click(Charge(DBNull.Value, purchaseCharge, account, productType, "C")))
        Dim saved = Db.Query("SELECT ChargeID, DocType, DebitCredit FROM faChargesMstr WHERE PurchaseChargeID = @p0", purchaseCharge).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"", "D"}, {saved("DocType"), saved("DebitCredit")})
        Assert.Equal("Data saved successfully", mapping.CmdSave_Click(Charge(saved("ChargeID").ToString(), purchaseCharge, account, productType, "C")))
        Assert.Equal("C", Scalar("SELECT DebitCredit FROM faChargesMstr WHERE ChargeID = @p0", saved("ChargeID")))
    End Sub

    ''' <summary>
    ''' The same charge is mapped twice, first to account first and then to second. Editing the
    ''' second mapping onto the first account is expected to be refused with its own message, and to
    ''' leave the stored account unchanged.
    ''' </summary>
    <Fact>
    Public Sub EditOntoAnotherChargesAccountIsRefused()
        Dim purchaseCharge = NewCharge(Guid.NewGuid(), NewCode()), productType = Guid.NewGuid()
        Dim first = NewAccount(NewCode(), "First"), second = NewAccount(NewCode(), "Second")
        mapping.CmdSave_Click(Charge(DBNull.Value, purchaseCharge, first, productType, "D"))
        mapping.CmdSave_Click(Charge(DBNull.Value, purchaseCharge, second, productType, "D"))
        Dim secondID = Scalar("SELECT ChargeID FROM faChargesMstr WHERE AccountID = @p0", second).ToString()
        Assert.Equal("Cannot alter. Duplicate entry!", mapping.CmdSave_Click(Charge(secondID, purchaseCharge, first, productType, "D")))
        Assert.Equal(second, Scalar("SELECT AccountID FROM faChargesMstr WHERE ChargeID = @p0", secondID))
    End Sub
End Class

''' <summary>
''' Tests the horse master screen: adding and editing horses and reading them back with their group
''' names.
''' </summary>
<Collection("Database")>
Public Class QualityHorseMasterTests
    Inherits QualityTestBase
    Private ReadOnly horses As New dsHFMHorseMaster

    Private Function NewGroup(name As String) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO HorseGroupMaster (GroupID, GroupCode, GroupName) VALUES (@p0, @p1, @p2)", id, NewCode(), name)
        Return id
    End Function

    ''' <summary>
    ''' Builds one Horse row. HorseID is empty for a new horse and the id text for an edit. Height
    ''' is always "16.2" and Age is always empty, while Weight, PurchaseDate and GroupID come from
    ''' the caller.
    ''' </summary>
    Private Function Horse(code As String, weight As String, purchased As Object, group As Guid, Optional id As String = "") As DataSet
        Return Screen(Sheet("Horse", "HorseID, Code, Weight, Height, Age, PurchaseDate, GroupID", {id, code, weight, "16.2", "", purchased, group.ToString()}))
    End Function

    ''' <summary>
    ''' InsertData is expected to return an empty string. OpenData, given a condition on
    ''' HM.HorseCode, should show weight 450 from "450", a null Age from the empty text, the
    ''' purchase date, and the group's name.
    ''' </summary>
    <Fact>
    Public Sub AddsHorseThatTheListShows()
        Dim code = NewCode(), group = NewGroup("Mares")
        ' VB date literals are month/day/year, so this is 15 March 2024.
        Assert.Equal("", horses.InsertData(Horse(code, "450", #3/15/2024#, group)))
        Dim row = horses.OpenData("HM.HorseCode = '" & code & "'").Tables("Horse").Rows.Cast(Of DataRow).Single()
        Assert.Equal(450D, CDec(row("Weight")))
        Assert.Equal(DBNull.Value, row("Age"))
        Assert.Equal(#3/15/2024#, row("PurchaseDate"))
        Assert.Equal("Mares", row("GroupName"))
    End Sub

    ''' <summary>
    ''' Editing with an empty weight is expected to store a null Weight, to set a purchase date
    ''' where there was none, and to move the horse from Yearlings to Foals.
    ''' </summary>
    <Fact>
    Public Sub EditsHorse()
        Dim code = NewCode(), group = NewGroup("Foals")
        horses.InsertData(Horse(code, "300", DBNull.Value, NewGroup("Yearlings")))
        Dim id = Scalar("SELECT HorseID FROM HorseMaster WHERE HorseCode = @p0", code).ToString()
        Assert.Equal("", horses.UpdateData(Horse(code, "", #1/2/2023#, group, id)))
        Dim row = horses.OpenData("HM.HorseID = '" & id & "'").Tables("Horse").Rows.Cast(Of DataRow).Single()
        Assert.Equal(DBNull.Value, row("Weight"))
        Assert.Equal(#1/2/2023#, row("PurchaseDate"))
        Assert.Equal("Foals", row("GroupName"))
    End Sub
End Class

''' <summary>
''' Tests the screen that keeps both horse groups and activities, and the activity schedule's group
''' list.
''' </summary>
<Collection("Database")>
Public Class QualityHorseGroupTests
    Inherits QualityTestBase
    Private ReadOnly groups As New dsHfmHorseGrpMstr

    ''' <summary>
    ''' Builds one Entry row. CodeID is empty for a new entry and the id text for an edit.
    ''' </summary>
    Private Function Entry(code As String, name As String, Optional id As String = "") As DataSet
        Return Screen(Sheet("Entry", "CodeID, Code, Name", {id, code, name}))
    End Function

    ''' <summary>
    ''' The second argument chooses the master. "Horse Group Master" writes a group, which OpenData
    ''' reads back by GroupCode as GroupID and GroupName. Renaming through UpdateData with the id
    ''' should change the name.
    ''' </summary>
    <Fact>
    Public Sub AddsAndEditsHorseGroup()
        Dim code = NewCode()
        Assert.Equal("", groups.InsertData(Entry(code, "Stallions"), "Horse Group Master"))
        Dim id = groups.OpenData("GroupCode = '" & code & "'").Tables("Group").Rows.Cast(Of DataRow).Single()("GroupID").ToString()
        groups.UpdateData(Entry(code, "Studs", id), "Horse Group Master")
        Assert.Equal("Studs", groups.OpenData("GroupCode = '" & code & "'").Tables("Group").Rows(0)("GroupName"))
    End Sub

    ''' <summary>
    ''' The same InsertData and UpdateData with "Activity Master" are expected to write an activity
    ''' instead. OpenDataAct reads it back, again in a table named "Group", with ActivityID and Name
    ''' columns.
    ''' </summary>
    <Fact>
    Public Sub AddsAndEditsActivity()
        Dim code = NewCode()
        Assert.Equal("", groups.InsertData(Entry(code, "Shoeing"), "Activity Master"))
        Dim id = groups.OpenDataAct("Code = '" & code & "'").Tables("Group").Rows.Cast(Of DataRow).Single()("ActivityID").ToString()
        groups.UpdateData(Entry(code, "Farrier visit", id), "Activity Master")
        Assert.Equal("Farrier visit", groups.OpenDataAct("Code = '" & code & "'").Tables("Group").Rows(0)("Name"))
    End Sub

    ''' <summary>
    ''' Zeta is inserted before Alpha, and FillGroup is still expected to list Alpha first, then
    ''' Zeta.
    ''' </summary>
    <Fact>
    Public Sub ScheduleListsGroupsByName()
        Dim code = NewCode()
        groups.InsertData(Entry(code & "B", "Zeta"), "Horse Group Master")
        groups.InsertData(Entry(code & "A", "Alpha"), "Horse Group Master")
        Dim names = New dsHfmActivitySchedule().FillGroup("GroupCode LIKE '" & code & "%'").Tables("Group").AsEnumerable().Select(Function(r) r("GroupName"))
        Assert.Equal({"Alpha", "Zeta"}, names)
    End Sub
End Class

''' <summary>
''' Tests the cycle master screen: saving versioned activity cycles for a horse group, viewing them,
''' its initial load, and the immunization lookup.
''' </summary>
<Collection("Database")>
Public Class QualityHorseCycleTests
    Inherits QualityTestBase
    Private ReadOnly cycles As New dsHfmCycleMaster

    Private Function NewActivity(name As String) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO ActivityMaster (ActivityID, Code, Name) VALUES (@p0, @p1, @p2)", id, NewCode(), name)
        Return id
    End Function

    ''' <summary>
    ''' Builds a header with Status "A" and the version number, plus one Cycledtls row for each step
    ''' of ActivityID, GapDays and Noofdays. The step values are text.
    ''' </summary>
    Private Function Cycle(group As Guid, version As Integer, ParamArray steps As Object()()) As DataSet
        Return Screen(Sheet("CycleMstr", "GroupID, Status, Version", {group.ToString(), "A", version}), Sheet("Cycledtls", "ActivityID, GapDays, Noofdays", steps))
    End Function

    ''' <summary>
    ''' Version 1 holds worming with a 30-day gap. Version 2 holds grooming and then worming with a
    ''' 60-day gap. The view with an empty version is expected to show the latest version, two rows
    ''' with worming at 60, while asking for version "1" shows its single row at 30. The saved
    ''' details of version 2 are numbered 1 and 2 in sheet order.
    ''' </summary>
    <Fact>
    Public Sub SavesCycleThatTheViewShowsAtItsLatestVersion()
        Dim group = Guid.NewGuid(), worming = NewActivity("Worming"), grooming = NewActivity("Grooming")
        Db.Execute("INSERT INTO HorseGroupMaster (GroupID, GroupCode, GroupName) VALUES (@p0, @p1, 'Cycle group')", group, NewCode())
        Assert.Equal("Data saved successfully", cycles.CmdSave_Click(Cycle(group, 1, {worming.ToString(), "30", "1"})))
        cycles.CmdSave_Click(Cycle(group, 2, {grooming.ToString(), "7", "2"}, {worming.ToString(), "60", "1"}))
        Dim latest = cycles.CmdView_click(group.ToString(), "").Tables("Cycle")
        Assert.Equal(2, latest.Rows.Count)
        Assert.Equal(60, CInt(latest.Select("ActivityID = '" & worming.ToString() & "'").Single()("GapDays")))
        Assert.Equal(30, CInt(cycles.CmdView_click(group.ToString(), "1").Tables("Cycle").Rows.Cast(Of DataRow).Single()("GapDays")))
        Assert.Equal({1, 2}, Db.Query("SELECT d.SeqNo FROM CycleDtls d JOIN CycleMaster m ON m.CycleID = d.CycleID WHERE m.GroupID = @p0 AND m.Version = 2 ORDER BY d.SeqNo", group).AsEnumerable().Select(Function(r) CInt(r(0))))
    End Sub

    ''' <summary>
    ''' The load is expected to list the new group, report its saved version as 3 in GroupDTLS, and
    ''' give a Cycle table with one blank row whose ActivityID is an empty string. CmdView_click
    ''' with no arguments should give no cycle rows but list the activity.
    ''' </summary>
    <Fact>
    Public Sub LoadsGroupsVersionsAndABlankCycle()
        Dim group = Guid.NewGuid(), activity = NewActivity("Lunging")
        Db.Execute("INSERT INTO HorseGroupMaster (GroupID, GroupCode, GroupName) VALUES (@p0, @p1, 'Loaded group')", group, NewCode())
        cycles.CmdSave_Click(Cycle(group, 3, {activity.ToString(), "1", "1"}))
        Dim screenData = cycles.frmFaCharges_Load()
        Assert.Single(screenData.Tables("Group").Select("GroupID = '" & group.ToString() & "'"))
        ' Equals only matches when GroupID comes back as a Guid, and the Version cell is converted
        ' from whatever type the list holds.
        Assert.Equal(3, CInt(screenData.Tables("GroupDTLS").AsEnumerable().Single(Function(r) r("GroupID").Equals(group))("Version")))
        Assert.Equal("", screenData.Tables("Cycle").Rows.Cast(Of DataRow).Single()("ActivityID"))
        Dim blank = cycles.CmdView_click()
        Assert.Empty(blank.Tables("Cycle").Rows)
        Assert.Single(blank.Tables("Activity").Select("ActivityID = '" & activity.ToString() & "'"))
    End Sub

    ''' <summary>
    ''' find takes a filter condition and is expected to return matching immunizations in its "IM"
    ''' table.
    ''' </summary>
    <Fact>
    Public Sub FindsImmunizations()
        Dim code = NewCode()
        Db.Execute("INSERT INTO ImmunizationMaster (IMID, IMCode, IMName) VALUES (NEWID(), @p0, 'Tetanus')", code)
        Assert.Equal("Tetanus", cycles.find("ImCode = '" & code & "'").Tables("IM").Rows.Cast(Of DataRow).Single()("ImName"))
    End Sub
End Class

''' <summary>
''' Tests the immunization master screen: saving an immunization with its activity ticks and loading
''' its lists.
''' </summary>
<Collection("Database")>
Public Class QualityImmunizationTests
    Inherits QualityTestBase
    Private ReadOnly immunizations As New dsHfmImmunizationMaster

    Private Function NewActivity() As Guid
        Dim id = Guid.NewGuid()
        ' @p1 is bound twice, so the activity's code and name are the same new code.
        Db.Execute("INSERT INTO ActivityMaster (ActivityID, Code, Name) VALUES (@p0, @p1, @p1)", id, NewCode())
        Return id
    End Function

    ''' <summary>
    ''' Saves an immunization with one activity ticked "Y" and one "N". Looking it up by code gives
    ''' its ImID, and findclick for that id is expected to return both mappings with the marks as
    ''' saved, so unticked activities are kept too.
    ''' </summary>
    <Fact>
    Public Sub SavesImmunizationWithTheTickedActivities()
        Dim ticked = NewActivity(), unticked = NewActivity(), code = NewCode()
        Dim data = Screen(Sheet("IM", "IMCode, IMName", {code, "Influenza"}),
                          Sheet("Activity", "ActivityID, YN", {ticked.ToString(), "Y"}, {unticked.ToString(), "N"}))
        Assert.Equal("Data saved successfully", immunizations.CmdSave_Click(data))
        Dim id = immunizations.find("IMCode = '" & code & "'").Tables("IM").Rows.Cast(Of DataRow).Single()("ImID").ToString()
        Dim marks = immunizations.findclick(id).Tables("Mapping").AsEnumerable()
        Assert.Equal("Y", marks.Single(Function(r) r("ActivityID").Equals(ticked))("YN"))
        Assert.Equal("N", marks.Single(Function(r) r("ActivityID").Equals(unticked))("YN"))
    End Sub

    ''' <summary>
    ''' The load is expected to list each activity marked "N", including the new one, along with the
    ''' existing immunizations.
    ''' </summary>
    <Fact>
    Public Sub LoadsActivitiesUntickedAndImmunizations()
        Dim activity = NewActivity(), code = NewCode()
        Db.Execute("INSERT INTO ImmunizationMaster (IMID, IMCode, IMName) VALUES (NEWID(), @p0, 'Strangles')", code)
        Dim data = immunizations.frmFaCharges_Load()
        Assert.Equal("N", data.Tables("Activity").Select("ActivityID = '" & activity.ToString() & "'").Single()("YN"))
        Assert.Single(data.Tables("IM").Select("IMCode = '" & code & "'"))
    End Sub
End Class

''' <summary>
''' Tests the QC analysis screen: the sampled lists for each kind of AR, saving draft and final
''' results, numbering WIP ARs, and approving them.
''' </summary>
<Collection("Database")>
Public Class QualityAnalysisTests
    Inherits QualityTestBase
    Private ReadOnly analysis As New dsQCAnalysis
    ''' <summary>
    ''' Each test instance has its own location and product type, so lists filtered by them see only
    ''' the rows this test made.
    ''' </summary>
    Private ReadOnly location As Guid = Guid.NewGuid()
    Private ReadOnly productType As Guid = Guid.NewGuid()

    ''' <summary>
    ''' UserDocumentNumber combines type and number, such as "GRN/1", and every document goes to
    ''' this test's location.
    ''' </summary>
    Private Function NewDocument(type As String, dated As Date, number As Integer) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentNumber, DocumentDate, DocumentType, LocationID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                   id, type & "/" & number, number, dated, type, location)
        Return id
    End Function

    ''' <summary>A goods receipt line of a new product whose AR waits in the given status.</summary>
    Private Function NewReceipt(dated As Date, number As Integer, status As String) As Guid
        Dim document = NewDocument("GRN", dated, number), ar = Guid.NewGuid(), stock = Guid.NewGuid(), definition = Guid.NewGuid()
        Dim product = NewProduct(productType)
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name) VALUES (@p0, 'Purchase')", definition)
        Db.Execute("INSERT INTO GRNData (GRNDataID, DocumentID, GRNDefinationID) VALUES (NEWID(), @p0, @p1)", document, definition)
        Db.Execute("INSERT INTO ProductAr (ProductArID, LocationID, ProductID, ArNumber, BatchNo, SamplingQty, ReSamplingQty) VALUES (@p0, @p1, @p2, 'AR1', 'B1', 5, 2)", ar, location, product)
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID) VALUES (@p0, @p1, @p2, @p3)", stock, document, product, ar)
        Db.Execute("INSERT INTO StockPurchase (StockPurchaseID, StockID, ReceivedQty, Status, Seq) VALUES (NEWID(), @p0, 100, @p1, '1')", stock, status)
        Return ar
    End Function

    ''' <summary>A BMR stage whose WIP AR of a new product is in sampling.</summary>
    Private Function NewStageAr(arDate As Date, Optional product As Object = Nothing) As Guid
        Dim order = Guid.NewGuid(), stage = Guid.NewGuid(), ar = Guid.NewGuid()
        Db.Execute("INSERT INTO ProductionOrder (ProductionOrderID, DocumentID, BatchNo) VALUES (@p0, @p1, 'BATCH7')", order, NewDocument("BMR", arDate, 7))
        Db.Execute("INSERT INTO ProductionOrderStage (ProductionOrderStageID, ProductionOrderID, EquivalentQuantity, Status) VALUES (@p0, @p1, 40, 'Sampling')", stage, order)
        Db.Execute("INSERT INTO ProductArWIP (ProductArWIPID, ProductID, LocationID, ArDate, Status, GRNDocumentID) VALUES (@p0, @p1, @p2, @p3, 'Sampling', @p4)",
                   ar, If(product, NewProduct(productType)), location, arDate, stage)
        Return ar
    End Function

    ''' <summary>
    ''' Reads ARID whether the list returns it as a Guid or as text, giving the ids in row order.
    ''' </summary>
    Private Function Ids(table As DataTable) As Guid()
        Return table.AsEnumerable().Select(Function(r) New Guid(r("ARID").ToString())).ToArray()
    End Function

    ''' <summary>
    ''' Lists the given menu's items for this test's location and product type between the two
    ''' dates; the #12/31/2024# date is passed unchanged by every caller.
    ''' </summary>
    Private Function Listed(menu As String, fromDate As Date, toDate As Date) As Guid()
        Return Ids(analysis.GetSampledItems(menu, location.ToString(), #12/31/2024#, productType.ToString(), fromDate, toDate).Tables("GrnData"))
    End Function

    ''' <summary>What the analysis screen saves: the header row, one result per test, the inputs.</summary>
    Private Function Results(ar As Guid, analysisID As String, protocol As Guid, test As Guid, output As String, ParamArray inputs As Object()()) As DataSet
        Return Screen(Sheet("Analysis", "AnalysisID, ProductARID, StartDate, EndDate, Remarks", {analysisID, ar.ToString(), #5/1/2024#, #5/3/2024#, "Complies"}),
                      Sheet("AnalysisDtls", "ProtocolID, TestID, FormulaID, OutputVal, Remarks, Procedure", {protocol.ToString(), test.ToString(), "", output, "ok", "IP"}),
                      Sheet("Inputs", "TestID, InputID, Value", inputs))
    End Function

    ''' <summary>
    ''' Two receipts are in Sampling, dated 10 January and 10 March, and a third is Approved on 11
    ''' March. The March window is expected to list only the 10 March receipt. With no product type
    ''' and a window before 2000, both sampling receipts are still expected, the later one first,
    ''' and the approved one is not.
    ''' </summary>
    <Fact>
    Public Sub ListsReceiptsInSamplingWithinTheDates()
        Dim early = NewReceipt(#1/10/2024#, 1, "Sampling"), late = NewReceipt(#3/10/2024#, 2, "Sampling")
        NewReceipt(#3/11/2024#, 3, "Approved")
        Assert.Equal({late}, Listed("Analysis", #3/1/2024#, #3/31/2024#))
        Dim all = analysis.GetSampledItems("Analysis", location.ToString(), #12/31/2024#, "", #12/31/1899#, #1/1/2000#).Tables("GrnData")
        Assert.Equal({late, early}, Ids(all))
        ' SamplingQty is expected to be 7, which is the AR's SamplingQty of 5 plus its
        ' ReSamplingQty of 2.
        Assert.Equal(7D, CDec(all.Rows(0)("SamplingQty")))
    End Sub

    ''' <summary>
    ''' One receipt has a final analysis with IsCOA set, and the other only a draft. The approval
    ''' list is expected to show just the finished one, with ReceivedQty 100, SamplingQty 7 (5 + 2)
    ''' and IsApprove false.
    ''' </summary>
    <Fact>
    Public Sub ListsAnalysedReceiptsForApproval()
        Dim analysed = NewReceipt(#3/10/2024#, 4, "Sampling"), pending = NewReceipt(#3/10/2024#, 5, "Sampling")
        Db.Execute("INSERT INTO ProductArQcAnalysis (AnalysisID, ProductArID, isDraft, IsCOA) VALUES (NEWID(), @p0, 0, 1), (NEWID(), @p1, 1, 0)", analysed, pending)
        Dim row = analysis.cmdapproveView_Click("Analysis", location.ToString(), #12/31/2024#, productType.ToString(), #3/1/2024#, #3/31/2024#).Tables("GrnData").Rows.Cast(Of DataRow).Single()
        Assert.Equal(analysed, New Guid(row("ARID").ToString()))
        Assert.Equal({100D, 7D}, {CDec(row("ReceivedQty")), CDec(row("SamplingQty"))})
        Assert.False(CBool(row("IsApprove")))
    End Sub

    ''' <summary>
    ''' The "Stage" list is expected to show only the AR dated inside June. BatchNo should come from
    ''' the production order and Qty, 40, from the stage's EquivalentQuantity.
    ''' </summary>
    <Fact>
    Public Sub ListsStageArsInSampling()
        Dim inRange = NewStageAr(#6/5/2024#)
        NewStageAr(#7/5/2024#)
        Dim row = analysis.GetSampledItems("Stage", location.ToString(), #12/31/2024#, productType.ToString(), #6/1/2024#, #6/30/2024#).Tables("GrnData").Rows.Cast(Of DataRow).Single()
        Assert.Equal(inRange, row("ARID"))
        Assert.Equal("BATCH7", row("BatchNo"))
        Assert.Equal(40D, CDec(row("Qty")))
    End Sub

    ''' <summary>
    ''' FillCombos is expected to list product types with the name in a ProductType column, and to
    ''' return a Parameter table that has a ParamValue column.
    ''' </summary>
    <Fact>
    Public Sub FillsProductTypesAndTheManualArParameter()
        Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name) VALUES (@p0, 'QC', 'Quality type')", productType)
        Dim lists = analysis.FillCombos(location.ToString())
        Assert.Equal("Quality type", lists.Tables("ProductType").AsEnumerable().Single(Function(r) r("producttypeid").ToString().Equals(productType.ToString(), StringComparison.OrdinalIgnoreCase))("ProductType"))
        Assert.True(lists.Tables("Parameter").Columns.Contains("ParamValue"))
    End Sub

    ''' <summary>
    ''' cmdUpdateArno is expected to write each row's ArNo into the matching WIP AR's ArNumber under
    ''' the "Stage" menu, and to return "Success".
    ''' </summary>
    <Fact>
    Public Sub NumbersWipArs()
        Dim first = NewStageAr(#6/5/2024#), second = NewStageAr(#6/5/2024#)
        Dim numbers = Sheet("Update", "ARID, ArNo", {first.ToString(), "AR/001"}, {second.ToString(), "AR/002"})
        Assert.Equal("Success", analysis.cmdUpdateArno(Screen(numbers), "Stage"))
        Assert.Equal("AR/002", Scalar("SELECT ArNumber FROM ProductArWIP WHERE ProductArWIPID = @p0", second))
    End Sub

    ''' <summary>
    ''' Sets up an active protocol whose assay uses a formula with one input test, with limits 98 to
    ''' 102. fillInputs is expected to give that input's name and the formula text. After a draft
    ''' save with output "99.5", the details view should show the test's name, the output, the lower
    ''' limit and the header remark as COARemarks.
    ''' </summary>
    <Fact>
    Public Sub ViewsTheProtocolTestsWithSavedResults()
        Dim product = NewProduct(productType), ar = NewStageAr(#6/5/2024#, product)
        Dim assay = NewQcTest(NewCode(), "Assay"), input = NewQcTest(NewCode(), "Weight taken"), formula = Guid.NewGuid(), protocol = Guid.NewGuid()
        Db.Execute("INSERT INTO QcFormulamstr (FormulaID, Code, Name, Formula) VALUES (@p0, 'F', 'Potency', '[W]*2')", formula)
        Db.Execute("INSERT INTO QCFormuladtls (QCFormulaDtlsID, FormulaID, InputID) VALUES (NEWID(), @p0, @p1)", formula, input)
        Db.Execute("INSERT INTO QcProtocolMstr (ProtocolID, ProductID, isActive) VALUES (@p0, @p1, 1)", protocol, product)
        Db.Execute("INSERT INTO QcProtocolDtls (ProtocolDtlsID, ProtocolID, TestID, FormulaID, FromLimit, ToLimit, Sno) VALUES (NEWID(), @p0, @p1, @p2, 98, 102, 1)", protocol, assay, formula)
        Dim inputs = analysis.fillInputs(ar.ToString(), formula.ToString(), assay.ToString()).Tables("Inputs").Rows.Cast(Of DataRow).Single()
        Assert.Equal({assay.ToString(), "Weight taken", "[W]*2"}, {inputs("TestId").ToString(), inputs("InputName"), inputs("Formula")})
        ' True saves a draft, as the draft test below shows through isDraft.
        analysis.cmdSaveClick(Results(ar, "", protocol, assay, "99.5"), True)
        Dim row = analysis.cmdViewdtls_Click(ar.ToString()).Tables("Analysis").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Assay", "99.5"}, {row("TestName"), row("OutputVal")})
        Assert.Equal(98D, CDec(row("fromLimit")))
        Assert.Equal("Complies", row("COARemarks"))
    End Sub

    ''' <summary>Saves a formula input of 1.25 for a new AR under the standard given, whose product's protocol is for that standard; gives the input's value as the view returns it.</summary>
    Private Function SavedInput(standard As Object) As Decimal
        Dim product = NewProduct(productType), ar = Guid.NewGuid(), test = NewQcTest(NewCode(), "Assay"), input = NewQcTest(NewCode(), "Weight"), formula = Guid.NewGuid(), protocol = Guid.NewGuid()
        Db.Execute("INSERT INTO ProductAr (ProductArID, ProductID, LocationID, StandardID, Status) VALUES (@p0, @p1, @p2, @p3, 'Sampling')", ar, product, location, standard)
        Db.Execute("INSERT INTO QcFormulamstr (FormulaID, Code, Name, Formula) VALUES (@p0, 'F', 'Potency', '[W]*2')", formula)
        Db.Execute("INSERT INTO QCFormuladtls (QCFormulaDtlsID, FormulaID, InputID) VALUES (NEWID(), @p0, @p1)", formula, input)
        Db.Execute("INSERT INTO QcProtocolMstr (ProtocolID, ProductID, SpecificationID, isActive) VALUES (@p0, @p1, @p2, 1)", protocol, product, standard)
        Db.Execute("INSERT INTO QcProtocolDtls (ProtocolDtlsID, ProtocolID, TestID, FormulaID, Sno) VALUES (NEWID(), @p0, @p1, @p2, 1)", protocol, test, formula)
        analysis.cmdSaveClick(Results(ar, "", protocol, test, "", {test.ToString(), input.ToString(), 1.25D}), True)
        ' input.Equals only matches a cell that holds a Guid equal to the input's id.
        Return CDec(analysis.cmdViewdtls_Click(ar.ToString()).Tables("Inputs").AsEnumerable().Single(Function(r) input.Equals(r("InputID")))("Value"))
    End Function

    ''' <summary>
    ''' Covers an AR whose standard is set and whose protocol carries the same specification.
    ''' </summary>
    <Fact>
    Public Sub ViewsTheSavedInputsOfAnArUnderASpecification()
        Assert.Equal(1.25D, SavedInput(Guid.NewGuid()))
    End Sub

    ''' <summary>
    ''' Covers an AR and protocol that both have no standard, stored as null.
    ''' </summary>
    <Fact>
    Public Sub ViewsTheSavedInputsOfAnArWithoutAStandard()
        Assert.Equal(1.25D, SavedInput(DBNull.Value))
    End Sub

    ''' <summary>
    ''' The draft save is expected to leave EndTime null and isDraft true. It should store the empty
    ''' output as null, keep the input 1.25, and store the line with no TestID as a parameter value
    ''' of 7 with BaseValue 100 and ApprvdValue 7. The line with a null value is not kept. The final
    ''' save with the same AnalysisID then sets EndTime to the end date and IsCOA, replaces the
    ''' output and input values, and drops the parameter values.
    ''' </summary>
    <Fact>
    Public Sub DraftKeepsTheAnalysisOpenAndFinalSaveReplacesItsResults()
        Dim ar = NewStageAr(#6/5/2024#), test = Guid.NewGuid(), input = Guid.NewGuid(), parameter = Guid.NewGuid(), protocol = Guid.NewGuid()
        ' The three input rows cover a test input, a parameter line with an empty TestID, and a
        ' line with a null value; only the first two are expected to be kept.
        Assert.Equal("Sucess", analysis.cmdSaveClick(Results(ar, "", protocol, test, "", {test.ToString(), input.ToString(), 1.25D}, {"", parameter.ToString(), 7D}, {"", Guid.NewGuid().ToString(), DBNull.Value}), True))
        Dim header = Db.Query("SELECT AnalysisID, EndTime, isDraft, IsCOA FROM ProductArQcAnalysis WHERE ProductArID = @p0", ar).Rows.Cast(Of DataRow).Single()
        Assert.Equal({DBNull.Value, True, False}, {header("EndTime"), header("isDraft"), header("IsCOA")})
        Assert.Equal(DBNull.Value, Scalar("SELECT OutputVal FROM ProductArQcAnalysisDtls WHERE AnalysisID = @p0", header("AnalysisID")))
        Assert.Equal(1.25D, CDec(Scalar("SELECT Value FROM ProductARQCInputValue WHERE ProductArID = @p0 AND TestID = @p1", ar, test)))
        Assert.Equal({7D, 100D, 7D}, Db.Query("SELECT QCParameterValue, BaseValue, ApprvdValue FROM ProductArQCParameterValue WHERE ProductArID = @p0", ar).Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(v) CDec(v)))
        ' A draft analysis is not expected to appear in the approval list.
        Assert.Empty(analysis.cmdapproveView_Click("Stage", location.ToString(), #12/31/2024#, productType.ToString(), #6/1/2024#, #6/30/2024#).Tables("GrnData").Rows)

        ' Reusing the draft's AnalysisID makes this save update the same analysis; False makes it
        ' final.
        analysis.cmdSaveClick(Results(ar, header("AnalysisID").ToString(), protocol, test, "12", {test.ToString(), input.ToString(), 2D}), False)
        header = Db.Query("SELECT EndTime, isDraft, IsCOA FROM ProductArQcAnalysis WHERE ProductArID = @p0", ar).Rows(0)
        Assert.Equal({#5/3/2024#, False, True}, {header("EndTime"), header("isDraft"), header("IsCOA")})
        Assert.Equal("12", Db.Query("SELECT d.OutputVal FROM ProductArQcAnalysisDtls d JOIN ProductArQcAnalysis a ON a.AnalysisID = d.AnalysisID WHERE a.ProductArID = @p0", ar).Rows.Cast(Of DataRow).Single()(0))
        ' Single() shows that the new input value of 2 replaced 1.25 instead of being added beside
        ' it.
        Assert.Equal(2D, CDec(Db.Query("SELECT Value FROM ProductARQCInputValue WHERE ProductArID = @p0", ar).Rows.Cast(Of DataRow).Single()(0)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM ProductArQCParameterValue WHERE ProductArID = @p0", ar)))
        Dim approvable = analysis.cmdapproveView_Click("Stage", location.ToString(), #12/31/2024#, productType.ToString(), #6/1/2024#, #6/30/2024#).Tables("GrnData")
        Assert.Equal({ar}, Ids(approvable))
        ' The approval list is expected to offer the AR with ApproveQty still null.
        Assert.Equal(DBNull.Value, approvable.Rows(0)("ApproveQty"))
    End Sub

    ''' <summary>
    ''' Only rows marked "Y" are expected to be approved. The chosen WIP AR and its stage both
    ''' become Approved, and the AR takes the approval date, while the row marked "N" leaves the
    ''' other AR and its stage in Sampling.
    ''' </summary>
    <Fact>
    Public Sub ApprovesTheSelectedStageArs()
        Dim chosen = NewStageAr(#6/5/2024#), other = NewStageAr(#6/5/2024#)
        Dim approval = Sheet("Approve", "isSelect, StrMenuItem, DocumentID, ArID, BatchNo", {"Y", "Stage", "", chosen.ToString(), "B"}, {"N", "Stage", "", other.ToString(), "B"})
        Assert.True(analysis.ApprovePRod(Screen(approval), #6/20/2024#))
        Dim approved = Db.Query("SELECT w.Status, w.ApprovedDate, s.Status FROM ProductArWIP w JOIN ProductionOrderStage s ON s.ProductionOrderStageID = w.GRNDocumentID WHERE w.ProductArWIPID = @p0", chosen).Rows(0)
        Assert.Equal({"Approved", #6/20/2024#, "Approved"}, approved.ItemArray)
        Assert.Equal({"Sampling", "Sampling"}, Db.Query("SELECT w.Status, s.Status FROM ProductArWIP w JOIN ProductionOrderStage s ON s.ProductionOrderStageID = w.GRNDocumentID WHERE w.ProductArWIPID = @p0", other).Rows(0).ItemArray)
    End Sub

    ''' <summary>
    ''' For "ProdAnalysis", the WIP AR's GRNDocumentID holds the production order's id. The list is
    ''' expected to show the order's ActualProductionQty, 900, as Qty. Approving should set the AR
    ''' to Approved and the order's StatusProduction to "PrdnApp".
    ''' </summary>
    <Fact>
    Public Sub ApprovingAProductionArApprovesItsOrder()
        Dim order = Guid.NewGuid(), plant = Guid.NewGuid(), semi = Guid.NewGuid(), ar = Guid.NewGuid()
        Db.Execute("INSERT INTO ProductionOrder (ProductionOrderID, DocumentID, BatchNo, PlantID, SemiProductID, ActualProductionQty, StatusProduction) VALUES (@p0, @p1, 'PB1', @p2, @p3, 900, 'Open')",
                   order, NewDocument("BMR", #6/5/2024#, 8), plant, semi)
        Db.Execute("INSERT INTO ProductPlant (PlantProductID, PlantID, SemiProductID, BatchSize) VALUES (NEWID(), @p0, @p1, 1000)", plant, semi)
        Db.Execute("INSERT INTO ProductArWIP (ProductArWIPID, ProductID, LocationID, ArDate, Status, GRNDocumentID) VALUES (@p0, @p1, @p2, '2024-06-06', 'Sampling', @p3)",
                   ar, NewProduct(productType), location, order)
        Dim row = analysis.GetSampledItems("ProdAnalysis", location.ToString(), #12/31/2024#, productType.ToString(), #6/1/2024#, #6/30/2024#).Tables("GrnData").Rows.Cast(Of DataRow).Single()
        Assert.Equal({ar, 900D}, {row("ARID"), CDec(row("Qty"))})
        Dim approval = Sheet("Approve", "isSelect, StrMenuItem, DocumentID, ArID, BatchNo", {"Y", "ProdAnalysis", "", ar.ToString(), "PB1"})
        Assert.True(analysis.ApprovePRod(Screen(approval), #6/20/2024#))
        Assert.Equal("Approved", Scalar("SELECT Status FROM ProductArWIP WHERE ProductArWIPID = @p0", ar))
        Assert.Equal("PrdnApp", Scalar("SELECT StatusProduction FROM ProductionOrder WHERE ProductionOrderID = @p0", order))
    End Sub

    ''' <summary>
    ''' For "RetestAnalysis", the AR is tied to an RTS document through ChangePharmaGroup's
    ''' NewProdutArID. The list is expected to show its BalanceQty, 12, as Qty.
    ''' </summary>
    <Fact>
    Public Sub ListsRetestArsInSampling()
        Dim document = NewDocument("RTS", #6/5/2024#, 5), ar = Guid.NewGuid()
        Db.Execute("INSERT INTO ProductAr (ProductArID, ProductID, LocationID, ArDate, Status) VALUES (@p0, @p1, @p2, '2024-06-05', 'Sampling')", ar, NewProduct(productType), location)
        Db.Execute("INSERT INTO ChangePharmaGroup (ChangePharmaGroupID, DocumentID, NewProdutArID, BalanceQty) VALUES (NEWID(), @p0, @p1, 12)", document, ar)
        Dim row = analysis.GetSampledItems("RetestAnalysis", location.ToString(), #12/31/2024#, productType.ToString(), #6/1/2024#, #6/30/2024#).Tables("GrnData").Rows.Cast(Of DataRow).Single()
        Assert.Equal({ar, 12D}, {row("ARID"), CDec(row("Qty"))})
    End Sub

    ''' <summary>
    ''' A PTN document of a type that needs QC carries stock in Sampling for the AR. The
    ''' "PTNAnalysis" list is expected to include the AR even with a one-day window and no product
    ''' type. After approval the stock's status becomes "Updated", and the AR drops off the list.
    ''' </summary>
    <Fact>
    Public Sub ApprovingAPtnArTakesItsDocumentOffTheList()
        Dim order = Guid.NewGuid(), qcType = Guid.NewGuid(), ar = Guid.NewGuid(), stock = Guid.NewGuid()
        Dim document = NewDocument("PTN", #6/5/2024#, 9)
        Db.Execute("INSERT INTO ProductionOrder (ProductionOrderID, BatchNo) VALUES (@p0, 'PTNBATCH')", order)
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, ProductionOrderID) VALUES (NEWID(), @p0, @p1)", document, order)
        Db.Execute("INSERT INTO PTNType (PTNTypeID, Name, isQcReq) VALUES (@p0, 'Finished goods', 1)", qcType)
        Db.Execute("INSERT INTO ProductAr (ProductArID, ProductID, LocationID) VALUES (@p0, @p1, @p2)", ar, NewProduct(productType), location)
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductArID, Status) VALUES (@p0, @p1, @p2, 'Sampling')", stock, document, ar)
        Db.Execute("INSERT INTO PTNData (PTNDataID, PtnTypeID, Quantity, DocumentID, StockID) VALUES (NEWID(), @p0, 25, @p1, @p2)", qcType, document, stock)
        ' The lambda queries again on each call, so it can be checked both before and after the
        ' approval.
        Dim listed = Function() Ids(analysis.GetSampledItems("PTNAnalysis", location.ToString(), #12/31/2024#, "", #1/1/2024#, #1/1/2024#).Tables("GrnData")).Contains(ar)
        Assert.True(listed())
        Dim approval = Sheet("Approve", "isSelect, StrMenuItem, DocumentID, ArID, BatchNo", {"Y", "PTNAnalysis", document.ToString(), ar.ToString(), "PTNBATCH"})
        Assert.True(analysis.ApprovePRod(Screen(approval), #6/20/2024#))
        Assert.Equal("Updated", Scalar("SELECT Status FROM Stock WHERE StockID = @p0", stock))
        Assert.False(listed())
    End Sub
End Class


''' <summary>
''' Tests the loan deduction screen: loading open periods, posting an uploaded sheet as one voucher,
''' refusing unknown accounts, and finding accounts by code.
''' </summary>
<Collection("Database")>
Public Class QualityLoanDeductionTests
    Inherits QualityTestBase
    Private ReadOnly loans As New dsLoanDeduction

    ''' <summary>
    ''' Builds the uploaded sheet as the table "Sheet1", one line per employee with AccountCode,
    ''' Employee and Amount.
    ''' </summary>
    Private Function Deductions(ParamArray lines As Object()()) As DataSet
        Return Screen(Sheet("Sheet1", "AccountCode, Employee, Amount", lines))
    End Function

    ''' <summary>
    ''' The load is expected to list the open year but not the year locked with "Y", and to give
    ''' each month the key of its year.
    ''' </summary>
    <Fact>
    Public Sub LoadsTheUnlockedYearsAndTheirMonths()
        Dim open = NewMonth(HeadOffice()), locked = NewMonth(HeadOffice(), locked:="Y")
        Dim data = loans.frmLoanDed_Load()
        Assert.Single(data.Tables("Year").Select("YearID = '" & open(0).ToString() & "'"))
        Assert.Empty(data.Tables("Year").Select("YearID = '" & locked(0).ToString() & "'"))
        Assert.Equal(open(0), data.Tables("Month").Select("MonthID = '" & open(1).ToString() & "'").Single()("yearID"))
    End Sub

    ''' <summary>
    ''' The sheet is posted as entry 1, one "JVRG" voucher for the month at the head office, dated
    ''' on the month's last day. Each employee account is credited under the "Staff loan" main
    ''' account, and the recovery account is debited the total: 1500 + 2500 = 4000. ValiDate finds
    ''' no document before the post and one after it.
    ''' </summary>
    <Fact>
    Public Sub PostsTheSheetAsOneBalancedVoucherThatValidateThenFinds()
        Dim period = NewMonth(HeadOffice())
        Dim loan = NamedAccount("Staff loan"), recovery = NamedAccount("Staff loan recovery")
        Dim first = NewCode(), second = NewCode()
        Dim firstAccount = NewAccount(first, "Employee one", "EMPL"), secondAccount = NewAccount(second, "Employee two", "EMPL")
        Assert.Empty(loans.ValiDate(period(0).ToString(), period(1).ToString()).Tables("Document").Rows)

        Assert.Equal("Document intserted With Entry no: 1", loans.cmdPost_Click(Deductions({first, "One", 1500D}, {second, "Two", 2500D}), period(0).ToString(), period(1).ToString()))
        Dim voucher = Db.Query("SELECT DocumentID, EntryDate, Narration, Status, LocationID FROM faDocuments WHERE DocType = 'JVRG' AND MonthID = @p0", period(1)).Rows.Cast(Of DataRow).Single()
        Dim monthEnd = CDate(Scalar("SELECT Upto_Date FROM comMonthMstr WHERE YearPeriodID = @p0", period(1)))
        Assert.Equal(monthEnd, voucher("EntryDate"))
        ' NewMonth's months are always June, so the narration is "Loan Deduction June-" followed
        ' by the year.
        Assert.Equal("Loan Deduction June-" & monthEnd.Year, voucher("Narration"))
        Assert.Equal(HeadOffice(), voucher("LocationID"))
        Dim lines = Db.Query("SELECT AccountID, MainAccountID, Debit, Credit FROM faGeneralLedger WHERE DocumentID = @p0", voucher("DocumentID")).AsEnumerable()
        Assert.Equal(2500D, CDec(lines.Single(Function(r) r("AccountID").Equals(secondAccount))("Credit")))
        Assert.Equal(loan, lines.Single(Function(r) r("AccountID").Equals(firstAccount))("MainAccountID"))
        Assert.Equal(4000D, CDec(lines.Single(Function(r) r("AccountID").Equals(recovery))("Debit")))
        Assert.Single(loans.ValiDate(period(0).ToString(), period(1).ToString()).Tables("Document").Rows)
    End Sub

    ''' <summary>
    ''' One known code and one unknown code: the post is expected to throw an ApplicationException
    ''' naming the unknown code. It should write no document and no comPkGeneration row for the
    ''' month, so even the known line is not posted.
    ''' </summary>
    <Fact>
    Public Sub AnUnknownAccountCodePostsNothing()
        Dim period = NewMonth(HeadOffice())
        NamedAccount("Staff loan")
        NamedAccount("Staff loan recovery")
        Dim known = NewCode()
        NewAccount(known, "Known employee", "EMPL")
        Dim failure = Assert.Throws(Of ApplicationException)(Function() loans.cmdPost_Click(Deductions({known, "Known", 10D}, {"NOSUCH" & known, "Unknown", 20D}), period(0).ToString(), period(1).ToString()))
        Assert.Contains("Please check the AccountCode NOSUCH" & known, failure.Message)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM faDocuments WHERE MonthID = @p0", period(1))))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM comPkGeneration WHERE MonthID = @p0", period(1))))
    End Sub

    ''' <summary>
    ''' FindAccountID is expected to return the account's id as text for its code; the compare
    ''' ignores case.
    ''' </summary>
    <Fact>
    Public Sub FindsAnAccountByCode()
        Dim code = NewCode()
        Dim account = NewAccount(code, "Found")
        Assert.Equal(account.ToString(), loans.FindAccountID(code), ignoreCase:=True)
    End Sub
End Class

''' <summary>
''' Tests the newer deduction screen: validating and posting expense sheets per employee, the
''' variant switched on by the IsStedManExp parameter, and bank and salary payment sheets.
''' </summary>
<Collection("Database")>
Public Class QualityLoanDeductionNewTests
    Inherits QualityTestBase
    Private ReadOnly loans As New dsLoanDeductionNew
    Private ReadOnly location As Guid = Guid.NewGuid(), lob As Guid = Guid.NewGuid()
    ''' <summary>
    ''' New codes for each test instance keep the accounts of concurrent instances apart from each
    ''' other.
    ''' </summary>
    Private ReadOnly travel As String = NewCode(), meals As String = NewCode(), main As String = NewCode(), employee As String = NewCode()
    Private ReadOnly lobCode As String = NewCode(), department As String = NewCode(), centre As String = NewCode()
    ''' <summary>
    ''' These are set only by MakeClaimAccounts, so every test calls it before comparing against
    ''' them.
    ''' </summary>
    Private travelAccount, mealsAccount, mainAccount, employeeAccount As Guid

    ''' <summary>The accounts, line of business and cost centre that the expense sheet names.</summary>
    Private Sub MakeClaimAccounts()
        travelAccount = NewAccount(travel, "Travel")
        mealsAccount = NewAccount(meals, "Meals")
        mainAccount = NewAccount(main, "Employee advances", control:=True)
        employeeAccount = NewAccount(employee, "Asha", "EMPL")
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBCODE, LOBNAME) VALUES (@p0, @p1, 'Pharma')", lob, lobCode)
        Db.Execute("INSERT INTO faGroup (GroupCode, GroupName, ParentCode, IsDeleted) VALUES (@p0, 'Sales', 'CC', 0), (@p1, 'North', @p0, 0)", department, centre)
    End Sub

    ''' <summary>The expense sheet, one line a claim of the employee: expense code and name, value, line narration.</summary>
    Private Function Claims(ParamArray lines As String()()) As DataSet
        Dim upload = Sheet("Sheet1", "ExpenseAccountCode, ExpenseAccountName, MainAccountCode, MainAccountName, EmployeeCode, EmployeeName, LOBCode, CostCenterGroup, CostCenter, Value, DocNarration, LineNarration")
        For Each line As String() In lines
            ' Each claim gives four values, placed by position: expense code, expense name, value
            ' and line narration.
            upload.Rows.Add(line(0), line(1), main, "Employee advances", employee, "Asha", lobCode, centre, "North", line(2), "June claims", line(3))
        Next
        Return Screen(upload)
    End Function

    Private Function Lines(voucher As Object) As IEnumerable(Of DataRow)
        Return Db.Query("SELECT AccountID, MainAccountID, Debit, Credit, GeneralLedgerID FROM faGeneralLedger WHERE DocumentID = @p0", voucher).AsEnumerable()
    End Function

    ''' <summary>Posts with the company parameter IsStedManExp set, as the Steadman expense sheets are posted.</summary>
    Private Function PostSteadman(sheet As DataSet, period As Guid()) As String
        Dim validated = loans.ValiDate(sheet, "")
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES ('IsStedManExp', 'True')")
        Try
            Return loans.cmdPost_Click(validated, period(1).ToString(), location.ToString(), "USER1", Guid.NewGuid().ToString(), "")
        Finally
            Db.Execute("DELETE FROM comParameter WHERE ParamName = 'IsStedManExp'")
        End Try
    End Function

    ''' <summary>
    ''' Validation is expected to resolve each line to ids: expense account, employee account, line
    ''' of business, cost centre group and code, and the group's name. The post should make one
    ''' "EEV" voucher carrying the sheet's narration and the period's year. The employee is credited
    ''' 100 + 30 + 20 = 150 against the main account, travel is debited 120 = 100 + 20 in one line,
    ''' and meals 30.
    ''' </summary>
    <Fact>
    Public Sub ValidatesExpenseSheetAndPostsItPerEmployee()
        Dim period = NewMonth(location)
        MakeClaimAccounts()
        Dim validated = loans.ValiDate(Claims({travel, "Travel", "100", "Taxi"}, {meals, "Meals", "30", "Lunch"}, {travel, "Travel", "20", "Bus"}), "")
        Dim row = validated.Tables("Expense").Rows(0)
        Assert.Equal({travelAccount, employeeAccount, lob}, {row("ExpenseAccountID"), row("EmployeeAccountID"), row("LOBID")})
        Assert.Equal({department, centre, "Sales"}, {row("CostCenterGroupCode"), row("CostCenterCode"), row("parentName")})

        Assert.Equal("Document intserted With Entry no: 1", loans.cmdPost_Click(validated, period(1).ToString(), location.ToString(), "USER1", Guid.NewGuid().ToString(), ""))
        Dim voucher = Db.Query("SELECT DocumentID, DocType, Narration, YearID FROM faDocuments WHERE MonthID = @p0", period(1)).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"EEV", "June claims", period(0)}, {voucher("DocType"), voucher("Narration"), voucher("YearID")})
        Dim posted = Lines(voucher("DocumentID"))
        Dim credit = posted.Single(Function(r) r("AccountID").Equals(employeeAccount))
        Assert.Equal({150D, mainAccount}, {CDec(credit("Credit")), credit("MainAccountID")})
        Dim travelLine = posted.Single(Function(r) r("AccountID").Equals(travelAccount))
        Assert.Equal(120D, CDec(travelLine("Debit")))
        Assert.Equal(30D, CDec(posted.Single(Function(r) r("AccountID").Equals(mealsAccount))("Debit")))
        ' The single travel ledger line is expected to be split in faGLAnalysis into one amount
        ' per claim, 20 and 100, each naming the cost centre and its group.
        Dim split = Db.Query("SELECT Amount, CostCenterName, CostCenterGroupName FROM faGLAnalysis WHERE GeneralLedgerID = @p0 ORDER BY Amount", travelLine("GeneralLedgerID")).AsEnumerable()
        Assert.Equal({20D, 100D}, split.Select(Function(r) CDec(r("Amount"))))
        Assert.Equal({"North", "Sales"}, {split.First()("CostCenterName"), split.First()("CostCenterGroupName")})
    End Sub

    ''' <summary>
    ''' With IsStedManExp set, a line with no expense code is the employee's advance. The voucher is
    ''' expected to be "JVRG", crediting the employee 100 against the main account and debiting
    ''' travel 100.
    ''' </summary>
    <Fact>
    Public Sub SteadmanSheetCreditsItsAdvanceLinesAndDebitsItsExpenses()
        Dim period = NewMonth(location)
        MakeClaimAccounts()
        Assert.Equal("Document intserted With Entry no: 1", PostSteadman(Claims({travel, "Travel", "100", "Taxi"}, {"", "", "100", "Advance"}), period))
        Dim voucher = Db.Query("SELECT DocumentID, DocType FROM faDocuments WHERE MonthID = @p0", period(1)).Rows.Cast(Of DataRow).Single()
        Assert.Equal("JVRG", voucher("DocType"))
        Dim posted = Lines(voucher("DocumentID"))
        Dim credit = posted.Single(Function(r) r("AccountID").Equals(employeeAccount))
        Assert.Equal({100D, mainAccount}, {CDec(credit("Credit")), credit("MainAccountID")})
        Assert.Equal(100D, CDec(posted.Single(Function(r) r("AccountID").Equals(travelAccount))("Debit")))
    End Sub

    ''' <summary>
    ''' An expense of 100 against an advance of 60 does not balance. The post is expected to return
    ''' a message naming the employee and to write no document for the month.
    ''' </summary>
    <Fact>
    Public Sub UnbalancedSteadmanSheetPostsNothing()
        Dim period = NewMonth(location)
        MakeClaimAccounts()
        Assert.Equal("Total Debit and Credit does not Match For the Employee : Asha", PostSteadman(Claims({travel, "Travel", "100", "Taxi"}, {"", "", "60", "Advance"}), period))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM faDocuments WHERE MonthID = @p0", period(1))))
    End Sub

    ''' <summary>Validates a payment sheet of one employee for this month's head office period and posts it as the given type; gives its voucher's lines.</summary>
    Private Function PostPayment(type As String, remarks As String, bankAccount As Guid) As IEnumerable(Of DataRow)
        ' The payment post is expected to use the current month's period at the head office, so
        ' one is created here.
        NewMonth(HeadOffice(), thisMonth:=True)
        Dim bank = Scalar("SELECT AccountCode FROM faChartOfAccounts WHERE AccountID = @p0", bankAccount)
        Dim upload = Sheet("Sheet1", "Bank Code, Main A/C Code, Employee Code, Amount, Cheque No, Cheque Date, Mode, Remarks",
                           {bank, main, employee, "700", "C1", "01/06/2024", "NEFT", remarks},
                           {"", main, employee, "5", "", "", "", "skipped"})
        Dim validated = loans.ValiDate(Screen(upload), type)
        Dim row = validated.Tables("Expense").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Current account", "Employee advances", "Asha"}, {row("Bank Name"), row("Main A/C Name"), row("Employee Name")})
        ' Only the prefix is checked, because the entry number depends on vouchers made by other
        ' tests this month.
        Assert.StartsWith("Document intserted With Entry no: ", loans.cmdPost_Click(validated, "", "", "", "", type))
        Dim voucher = Db.Query("SELECT DocumentID, EntryDate FROM faDocuments WHERE Narration = @p0", remarks).Rows.Cast(Of DataRow).Single()
        Assert.Equal(Today, voucher("EntryDate"))
        Return Lines(voucher("DocumentID"))
    End Function

    ''' <summary>
    ''' A bank payment is expected to debit the employee 700 under the main account and to credit
    ''' the bank account 700.
    ''' </summary>
    <Fact>
    Public Sub ValidatesBankSheetAndPostsItForTheMonthOfToday()
        MakeClaimAccounts()
        Dim bankAccount = NewAccount(NewCode(), "Current account")
        Dim posted = PostPayment("Bank", "Salary advance " & NewCode(), bankAccount)
        Dim paid = posted.Single(Function(r) r("AccountID").Equals(employeeAccount))
        Assert.Equal({700D, 0D}, {CDec(paid("Debit")), CDec(paid("Credit"))})
        Assert.Equal(mainAccount, paid("MainAccountID"))
        Assert.Equal(700D, CDec(posted.Single(Function(r) r("AccountID").Equals(bankAccount))("Credit")))
    End Sub

    ''' <summary>
    ''' A salary sheet is expected to credit the employee 700 under the main account and to debit
    ''' the main account 700.
    ''' </summary>
    <Fact>
    Public Sub PostsSalarySheetFromTheMainAccountToTheEmployee()
        MakeClaimAccounts()
        Dim posted = PostPayment("Salary", "Salary " & NewCode(), NewAccount(NewCode(), "Current account"))
        Dim due = posted.Single(Function(r) r("AccountID").Equals(employeeAccount))
        Assert.Equal({0D, 700D}, {CDec(due("Debit")), CDec(due("Credit"))})
        Assert.Equal(mainAccount, due("MainAccountID"))
        Assert.Equal(700D, CDec(posted.Single(Function(r) r("AccountID").Equals(mainAccount))("Debit")))
    End Sub
End Class
