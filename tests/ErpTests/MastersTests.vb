Imports garsaLor

''' <summary>Row-making helpers shared by this file's tests.</summary>
Public NotInheritable Class MastersRows
    ''' <summary>
    ''' Returns the first ten hex digits of a fresh Guid in upper case, so each call gives a code
    ''' that will not repeat in practice and fits short code columns. Several tests cut it further
    ''' with Substring to build ids of seven or nine characters.
    ''' </summary>
    Public Shared Function Code() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10).ToUpper()
    End Function

    Public Shared Function NewProductGroup(company As Guid) As Guid
        Dim id = Guid.NewGuid()
        ' The repeated @p1 placeholder writes the code into both Code and Name, so the group's
        ' name equals its code. The group belongs to the given company, and the class and product
        ' tests reach that company through this row.
        Db.Execute("INSERT INTO ProductGroup (ProductGroupID, Code, Name, CompanyID) VALUES (@p0, @p1, @p1, @p2)", id, MastersRows.Code(), company)
        Return id
    End Function

    Public Shared Function NewProductType() As Guid
        Dim id = Guid.NewGuid()
        ' The type is marked non-system with definition 'RM', and the code is reused as name and
        ' prefix. Two calls therefore never share a code, name or prefix, which matters to the
        ' uniqueness checks.
        Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name, IsSystem, ProductTypeDefination, Prefix) VALUES (@p0, @p1, @p1, 0, 'RM', @p1)", id, MastersRows.Code())
        Return id
    End Function

    ''' <summary>
    ''' The type parameter defaults to Guid.Empty, because Nothing for a structure is its zero
    ''' value. That value is written as DBNull, so the product has no type. The name defaults to
    ''' "Prod " plus the id, so names stay distinct across calls.
    ''' </summary>
    Public Shared Function NewProduct(company As Guid, Optional type As Guid = Nothing, Optional name As String = Nothing) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO Product (ProductID, Code, Name, ProductTypeID, CompanyID, IsActive) VALUES (@p0, @p1, @p2, @p3, @p4, 1)",
                   id, MastersRows.Code(), If(name, "Prod " & id.ToString()), If(type = Guid.Empty, CObj(DBNull.Value), type), company)
        Return id
    End Function
End Class

''' <summary>
''' Every test class here carries the same "Database" collection, so xUnit runs them one after
''' another rather than in parallel. Tests that delete and reinsert shared parameter rows, or read a
''' running product number, depend on that serial order.
''' </summary>
<Collection("Database")>
Public Class MastersProductTypeTests
    Private ReadOnly types As New dsProductType

    <Fact>
    Public Sub AddsEditsListsAndDeletesType()
        Dim c = MastersRows.Code()
        ' The code is fresh, so this call is expected to return False before the insert and True
        ' after it. The result reports whether a row already holds the code, whatever the method
        ' name suggests.
        Assert.False(types.IsCodeUnique(c))
        ' InsertData reports success with an empty string. The definition, prefix, the "0" flag
        ' and the start date are stored, and the later queries read them back.
        Assert.Equal("", types.InsertData(c, "Type " & c, "RM", "P" & c, "0", #1/1/2024#))
        ' The second argument is a filter clause spliced into the query text. The code is plain
        ' hex, so no quoting problem arises. The result table is named "ProductType", and Single
        ' asserts exactly one match.
        Dim row = types.OpenProductType("", "Code = '" & c & "'").Tables("ProductType").Rows.Cast(Of DataRow).Single()
        Assert.Equal("P" & c, row("Prefix"))
        ' Passing the lower-cased code and still getting True expects the code lookup to ignore
        ' case.
        Assert.True(types.IsCodeUnique(c.ToLower()))
        Assert.True(types.IsNameUnique("Type " & c))
        ' The prefix is checked with a lower-case "p" against the stored "P", so prefix matching
        ' is also expected to ignore case.
        Assert.True(types.IsPrefixUnique("p" & c))
        ' The key comes from the opened row. The update changes name, definition and start date,
        ' keeps the code, and returns an empty string on success.
        Assert.Equal("", types.UpdateData(row("ProductTypeId"), c, "Renamed " & c, "PM", "0", #2/1/2024#))
        Assert.Equal("Renamed " & c, Db.Query("SELECT Name FROM ProductType WHERE Code = @p0", c).Rows(0)(0))
        Dim edited = Db.Query("SELECT ProductTypeDefination, StartDate FROM ProductType WHERE Code = @p0", c).Rows(0)
        ' Both values are turned into text so one array assertion checks them together. The date
        ' is formatted down to its day, so any time part read back does not matter.
        Assert.Equal({"PM", "2024-02-01"}, {CStr(edited(0)), CDate(edited(1)).ToString("yyyy-MM-dd")})
        Assert.Equal("", types.DeleteData(row("ProductTypeId")))
        ' After the delete the same code must read as free again, which shows the row is gone
        ' rather than only deactivated.
        Assert.False(types.IsCodeUnique(c))
    End Sub
End Class

<Collection("Database")>
Public Class MastersProductGroupTests
    Private ReadOnly groups As New dsProductGroup
    Private ReadOnly company As Guid = Guid.NewGuid()

    <Fact>
    Public Sub AddsEditsListsAndDeletesGroup()
        Dim c = MastersRows.Code()
        ' The group check follows the same convention as the type check: False while the code is
        ' unused, True once a row holds it.
        Assert.False(groups.IsCodeUnique(c))
        Assert.Equal("", groups.InsertData(c, "Group " & c, #1/1/2024#, company.ToString()))
        ' The group list also comes back in a table named "ProductType". The company is a fresh
        ' Guid per test instance, so filtering by CompanyID leaves only this test's group.
        Dim row = groups.OpenProductType(company.ToString(), "CompanyID = '" & company.ToString() & "'").Tables("ProductType").Rows.Cast(Of DataRow).Single()
        Assert.Equal(c, row("Code"))
        ' A lower-cased code still counts as taken, so group code matching is expected to ignore
        ' case.
        Assert.True(groups.IsCodeUnique(c.ToLower()))
        Assert.True(groups.IsNameUnique("Group " & c))
        Assert.Equal("", groups.UpdateData(row("ProductGroupId"), c, "Renamed " & c, #2/1/2024#))
        Assert.Equal("Renamed " & c, Db.Query("SELECT Name FROM ProductGroup WHERE Code = @p0", c).Rows(0)(0))
        ' The start date is compared as a Date value, so the update must store it without shifting
        ' the day.
        Assert.Equal(#2/1/2024#, CDate(Db.Query("SELECT StartDate FROM ProductGroup WHERE Code = @p0", c).Rows(0)(0)))
        Assert.Equal("", groups.DeleteData(row("ProductGroupId")))
        ' Once deleted, the code reads as unused again.
        Assert.False(groups.IsCodeUnique(c))
    End Sub
End Class

<Collection("Database")>
Public Class MastersProductClassTests
    Private ReadOnly classes As New dsProductClass
    Private ReadOnly company As Guid = Guid.NewGuid()

    <Fact>
    Public Sub AddsEditsListsAndDeletesClass()
        ' The group is created under this instance's company. The LOB id is never written
        ' anywhere, so InsertData is expected to store it as given without checking that it
        ' exists.
        Dim group = MastersRows.NewProductGroup(company), lob = Guid.NewGuid()
        Dim c = MastersRows.Code()
        Assert.False(classes.IsCodeUnique(c))
        Assert.Equal("", classes.InsertData(c, "Class " & c, #1/1/2024#, group.ToString(), lob.ToString()))
        ' An empty filter still yields a single row, because the company reaches classes only
        ' through its groups and this company has just the one new class. The result table is
        ' named "ProductType" here too.
        Dim row = classes.OpenProductClass(company.ToString(), "").Tables("ProductType").Rows.Cast(Of DataRow).Single()
        Assert.Equal(c, row("ProductClassCode"))
        ' The stored id is lower-cased so the comparison with Guid.ToString holds whether the
        ' column comes back as a Guid or as upper-case text.
        Assert.Equal(lob.ToString(), row("LobID").ToString().ToLower())
        Assert.True(classes.IsCodeUnique(c.ToLower()))
        Assert.True(classes.IsNameUnique("Class " & c))
        Dim newLob = Guid.NewGuid()
        ' The update passes a new LOB id, which the next query reads back to confirm it replaced
        ' the old one.
        Assert.Equal("", classes.UpdateData(row("ProductClassID"), c, "Renamed " & c, #2/1/2024#, group.ToString(), newLob.ToString()))
        Dim renamed = Db.Query("SELECT Name, StartDate, LobID FROM ProductClass WHERE Code = @p0", c).Rows(0)
        ' Name, formatted start date and lower-cased LOB id are packed into one array, so a single
        ' assertion checks all three columns.
        Assert.Equal({"Renamed " & c, "2024-02-01", newLob.ToString()}, {CStr(renamed(0)), CDate(renamed(1)).ToString("yyyy-MM-dd"), renamed(2).ToString().ToLower()})
        Assert.Equal("", classes.DeleteData(row("ProductClassID")))
        Assert.False(classes.IsCodeUnique(c))
    End Sub

    <Fact>
    Public Sub ListsGroupsOfTheCompanyOnly()
        Dim group = MastersRows.NewProductGroup(company)
        ' A group of another, random company is created. The next assertion expects it to be
        ' filtered out of this company's list.
        MastersRows.NewProductGroup(Guid.NewGuid())
        ' OpenProductGroup returns Object, so the result is cast to DataSet before its
        ' "ProductType" table is read.
        Dim rows = CType(classes.OpenProductGroup(company.ToString(), "", True), DataSet).Tables("ProductType").Rows
        Assert.Equal(group.ToString(), CStr(rows.Cast(Of DataRow).Single()("ProductGroupID")).ToLower())
    End Sub
End Class

<Collection("Database")>
Public Class MastersProductMappingTests
    Private ReadOnly mapping As New dsProductMapping
    Private ReadOnly company As Guid = Guid.NewGuid()

    <Fact>
    Public Sub MapsProductToCountryThenUpdatesTheMapping()
        ' The country id is a fresh code, which isolates this test's country from any others
        ' already in the master.
        Dim country = MastersRows.Code(), product = MastersRows.NewProduct(company)
        Db.Execute("INSERT INTO ComCountryMstr (Country_ID, Country_Name) VALUES (@p0, @p0)", country)
        ' FillCombo must list the new country in its "Country" table. Assert.Single also catches a
        ' duplicate listing.
        Assert.Single(mapping.FillCombo().Tables("Country").Select("Country_ID = '" & country & "'"))
        ' With no mapping stored yet, GetProductMapping is expected to return one row for the
        ' product and country, marked inactive with "N".
        Dim list = mapping.GetProductMapping(company.ToString(), product.ToString(), country).Tables("ProductMapping")
        Dim row = list.Rows.Cast(Of DataRow).Single()
        Assert.Equal("N", row("Active"))
        row("Active") = "Y"
        ' Flipping Active to "Y" and saving is expected to create the mapping.
        Assert.Equal("Data Updated Successfully", mapping.InsertMapping(list, "127.0.0.1"))
        row("ValidUpto") = #12/31/2030#
        ' The second save after changing ValidUpto must update the same mapping, not add one. The
        ' reload's Single would fail on a second row.
        Assert.Equal("Data Updated Successfully", mapping.InsertMapping(list, "127.0.0.1"))
        row = mapping.GetProductMapping(company.ToString(), product.ToString(), country).Tables("ProductMapping").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Y", row("Active"))
        ' The reloaded row has to keep both the activation and the new validity date, proving the
        ' two saves merged into one mapping.
        Assert.Equal(#12/31/2030#, row("ValidUpto"))
    End Sub
End Class

<Collection("Database")>
Public Class MastersAlternateProductTests
    Private ReadOnly alternates As New dsAlternateProduct
    Private ReadOnly company As Guid = Guid.NewGuid()

    ''' <summary>Makes a stage with the input as its line; returns an empty alternates table for it.</summary>
    Private Shared Function StageWithInput(stage As Guid, input As Guid) As DataSet
        ' StageWithInput builds a stage row and one stage line with MovementType 'INPUT' for the
        ' given product. The alternates are saved against that input line.
        Db.Execute("INSERT INTO BOMStage (BOMStageID) VALUES (@p0)", stage)
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType) VALUES (@p0, @p1, @p2, 'INPUT')", Guid.NewGuid(), stage, input)
        Dim ds As New DataSet
        Dim table = ds.Tables.Add("AltProduct")
        ' All four columns are untyped and so hold strings. Numbers such as quantity and priority
        ' reach the save as text, just as a screen grid would send them.
        For Each column In {"ProductID", "StandardID", "Quantity", "Priority"}
            table.Columns.Add(column)
        Next
        Return ds
    End Function

    <Fact>
    Public Sub ListsProductsAndTheirStandards()
        ' The product gets one standard through a 'IP' code row, named "Std " plus its id so the
        ' name can be matched exactly.
        Dim product = MastersRows.NewProduct(company), standard = Guid.NewGuid()
        Db.Execute("INSERT INTO Code (CodeID, Code, Name) VALUES (@p0, 'IP', @p1)", standard, "Std " & standard.ToString())
        Db.Execute("INSERT INTO ProductStandard (ProductStandardID, ProductID, StandardID) VALUES (@p0, @p1, @p2)", Guid.NewGuid(), product, standard)
        Dim ds = alternates.FillCombo()
        ' FillCombo's "Product" table must contain the new product once.
        Assert.Single(ds.Tables("Product").Select("ProductID = '" & product.ToString() & "'"))
        ' The "Std" table pairs each product with its standards. The code row's Name comes back
        ' under the column PharmaName.
        Assert.Equal("Std " & standard.ToString(), ds.Tables("Std").Select("ProductID = '" & product.ToString() & "'").Single()("PharmaName"))
    End Sub

    <Fact>
    Public Sub ReplacesAndOpensAlternatesOfAStageInput()
        Dim stage = Guid.NewGuid(), input = MastersRows.NewProduct(company), alternate = MastersRows.NewProduct(company)
        Dim ds = StageWithInput(stage, input), table = ds.Tables("AltProduct")
        ' The first alternate is a throwaway product. Its only purpose is to be replaced by the
        ' second save.
        table.Rows.Add(MastersRows.NewProduct(company).ToString(), "", "1", "2")
        alternates.UpdateAlternateProducts(ds, input.ToString(), stage.ToString())
        ' Clearing the rows and adding a different alternate tests that saving replaces the stage
        ' input's alternates rather than appending to them.
        table.Rows.Clear()
        table.Rows.Add(alternate.ToString(), "", "2.5", "1")
        Assert.Equal("Updated Successfully", alternates.UpdateAlternateProducts(ds, input.ToString(), stage.ToString()))
        ' OpenAlt with an empty third argument returns every alternate of the stage input. Single
        ' expects only the second save's row to remain.
        Dim row = alternates.OpenAlt(stage.ToString(), input.ToString(), "").Tables("AltProduct").Rows.Cast(Of DataRow).Single()
        Assert.Equal(alternate.ToString(), CStr(row("ProductID")).ToLower())
        ' The text "2.5" sent in the grid must come back as the decimal 2.5, and the priority "1"
        ' as the integer 1.
        Assert.Equal(2.5D, CDec(row("Quantity")))
        Assert.Equal(1, CInt(row("Priority")))
    End Sub

    <Fact>
    Public Sub SavesBackOpenedAlternatesThatHaveNoStandard()
        Dim stage = Guid.NewGuid(), input = MastersRows.NewProduct(company), alternate = MastersRows.NewProduct(company)
        Dim ds = StageWithInput(stage, input), table = ds.Tables("AltProduct")
        ' StandardID is sent as an empty string, which stands for an alternate with no standard.
        table.Rows.Add(alternate.ToString(), "", "3", "1")
        alternates.UpdateAlternateProducts(ds, input.ToString(), stage.ToString())
        Dim opened = alternates.OpenAlt(stage.ToString(), input.ToString(), "")
        ' The dataset returned by OpenAlt is fed straight back into the save, so its shape must be
        ' accepted as save input even when a standard is absent.
        Assert.Equal("Updated Successfully", alternates.UpdateAlternateProducts(opened, input.ToString(), stage.ToString()))
        Dim row = alternates.OpenAlt(stage.ToString(), input.ToString(), "").Tables("AltProduct").Rows.Cast(Of DataRow).Single()
        Assert.Equal(alternate.ToString(), CStr(row("ProductID")).ToLower())
        ' After the round trip the alternate is still there, and its standard reads as DBNull
        ' rather than an empty or invalid value.
        Assert.True(IsDBNull(row("StandardID")))
    End Sub
End Class

<Collection("Database")>
Public Class MastersCodeMasterTests
    Private ReadOnly codes As New dsCodeMaster
    Private ReadOnly company As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Takes alternating column names and values and builds a one-row table. For example,
    ''' Details("Code", "A1", "Name", "X") gives columns Code and Name with the row A1, X. The
    ''' values are read at the odd positions 2*i+1.
    ''' </summary>
    Private Function Details(ParamArray pairs() As String) As DataSet
        Dim ds As New DataSet
        Dim table = ds.Tables.Add()
        For i = 0 To pairs.Length - 1 Step 2
            table.Columns.Add(pairs(i))
        Next
        ' pairs.Length \ 2 is integer division, so the row gets one value per name/value pair.
        table.Rows.Add(Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) CObj(pairs(2 * i + 1))).ToArray())
        Return ds
    End Function

    <Fact>
    Public Sub AddsListsAndRenamesCode()
        Dim type = Guid.NewGuid().ToString(), c = MastersRows.Code()
        ' The name contains an apostrophe. InsertData must quote it correctly for the row to be
        ' saved and read back unchanged.
        Assert.Equal("", codes.InsertData(Details("Code", c, "Name", "O'Brien " & c, "StartDate", "2024-01-01", "CodeTypeID", type, "CompanyID", company.ToString())))
        ' The code type is a fresh Guid, so filtering on it isolates this test's code row in the
        ' "Code" table.
        Dim row = codes.OpenData("CodeTypeID = '" & type & "'").Tables("Code").Rows.Cast(Of DataRow).Single()
        Assert.Equal("O'Brien " & c, row("Name"))
        ' The update table carries CodeID to identify the row, along with the code and the new
        ' name.
        Assert.Equal("", codes.UpdateData(Details("Code", c, "Name", "Renamed", "CodeID", CStr(row("CodeID")))))
        Assert.Equal("Renamed", Db.Query("SELECT Name FROM Code WHERE CodeTypeID = @p0", type).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ListsStoreTypesOfTheCompany()
        ' The first row carries the fixed CodeTypeID that fillCombo is expected to select. The
        ' second row, same company but a random type, must not be listed.
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID, CompanyID) VALUES (@p0, 'ST', 'Main stores', 'C013FA8B-3FA9-11D6-B3AE-0050BA899FDD', @p1)", Guid.NewGuid(), company)
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID, CompanyID) VALUES (@p0, 'XX', 'Other', @p1, @p2)", Guid.NewGuid(), Guid.NewGuid(), company)
        ' Single confirms only the matching row comes back, and its name appears under the column
        ' StoretypeName.
        Assert.Equal("Main stores", codes.fillCombo(company.ToString()).Tables("StoreType").Rows.Cast(Of DataRow).Single()("StoretypeName"))
    End Sub

    <Fact>
    Public Sub AddsAndRenamesStore()
        Dim location = Guid.NewGuid(), type = Guid.NewGuid(), c = MastersRows.Code()
        ' The store is inserted from one table whose StoreTypeID and LocationID columns hold Guid
        ' text.
        Assert.Equal("", codes.InsertStore(Details("Code", c, "Name", "Store " & c, "StoreTypeID", type.ToString(), "StartDate", "2024-01-01", "LocationID", location.ToString())))
        Dim row = Db.Query("SELECT StoreID, Type, LocationID FROM Store WHERE Code = @p0", c).Rows(0)
        ' The type id sent as StoreTypeID is expected in the Store table's Type column, read back
        ' as a Guid.
        Assert.Equal(type, row("Type"))
        Assert.Equal(location, row("LocationID"))
        ' UpdateStore finds the row through StoreID and renames it, again reporting success with
        ' an empty string.
        Assert.Equal("", codes.UpdateStore(Details("Code", c, "Name", "Renamed", "StoreID", row("StoreID").ToString())))
        Assert.Equal("Renamed", Db.Query("SELECT Name FROM Store WHERE Code = @p0", c).Rows(0)(0))
    End Sub
End Class

<Collection("Database")>
Public Class MastersRightsTests
    Private ReadOnly rights As New dsRights

    <Fact>
    Public Sub FillsTheFiveSelectionLists()
        Dim group = Guid.NewGuid(), form = Guid.NewGuid()
        ' One group and one form with fixed names are added so they can be looked up by id in the
        ' lists.
        Db.Execute("INSERT INTO comGroupMstr (GroupID, Name) VALUES (@p0, 'Stores')", group)
        Db.Execute("INSERT INTO ibisform (FormID, FormName) VALUES (@p0, 'frmTest')", form)
        Dim ds = rights.Fillcombo()
        ' Fillcombo must return exactly these five tables, in this order and with these names.
        Assert.Equal({"Location", "Company", "LOB", "Form", "Group"}, ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        ' The group's Name column is exposed as GroupName in the "Group" table.
        Assert.Equal("Stores", ds.Tables("Group").Select("GroupID = '" & group.ToString() & "'").Single()("GroupName"))
        Assert.Equal("frmTest", ds.Tables("Form").Select("FormID = '" & form.ToString() & "'").Single()("FormName"))
    End Sub

    <Fact>
    Public Sub ListsMembersOfAGroup()
        Dim group = Guid.NewGuid()
        Db.Execute("INSERT INTO comGroupMstr (GroupID, Name) VALUES (@p0, 'G')", group)
        ' The first user belongs to the new group.
        Db.Execute("INSERT INTO comGroupUser (GroupUserID, GroupID, UserID) VALUES (@p0, @p1, 'alice')", Guid.NewGuid(), group)
        ' The second user belongs to a random group. The next assertion expects only the first
        ' user to be listed.
        Db.Execute("INSERT INTO comGroupUser (GroupUserID, GroupID, UserID) VALUES (@p0, @p1, 'bob')", Guid.NewGuid(), Guid.NewGuid())
        ' fill_user_combo lists the group's members in a "User" table, with the user id under
        ' UserName.
        Assert.Equal("alice", rights.fill_user_combo(group.ToString()).Tables("User").Rows.Cast(Of DataRow).Single()("UserName"))
    End Sub

    <Fact>
    Public Sub FindsRightsOfUsersAtALocation()
        Dim location = Guid.NewGuid().ToString(), company = Guid.NewGuid().ToString(), form = Guid.NewGuid()
        ' Two users get the same form at the same location.
        Db.Execute("INSERT INTO comUserRights (UserID, LocationID, FormID) VALUES ('carol', @p0, @p1)", location, form)
        Db.Execute("INSERT INTO comUserRights (UserID, LocationID, FormID) VALUES ('dave', @p0, @p1)", location, form)
        Db.Execute("INSERT INTO IBISRights (LOC_ID, COM_ID, LOB_ID, FormID, CanAdd, CanEdit) VALUES (@p0, @p1, 'L1', @p2, 'Y', 'N')", location, company, form)
        ' The second rights row belongs to a random company, so a search scoped to this test's
        ' company must not match it.
        Db.Execute("INSERT INTO IBISRights (LOC_ID, COM_ID, LOB_ID, FormID, CanAdd, CanEdit) VALUES (@p0, @p1, 'L1', @p2, 'N', 'N')", location, Guid.NewGuid().ToString(), form)
        ' Blank LOB, form and user filters are expected to be ignored. The search yields one row
        ' per user for this company's rights row: two rows.
        Assert.Equal(2, rights.cmdFind_Click(location, company, "", "", "").Tables("find").Rows.Count)
        ' Filling LOB, form and user narrows the result to the first user's row. CanAdd comes from
        ' this company's rights row, which has 'Y'.
        Dim row = rights.cmdFind_Click(location, company, "L1", form.ToString(), "carol").Tables("find").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Y", row("CanAdd"))
    End Sub
End Class

<Collection("Database")>
Public Class MastersReportsTests
    Private ReadOnly reports As New dsReports

    <Fact>
    Public Sub LoadsReportsOfAModuleWithTheCredentials()
        Dim moduleName = MastersRows.Code()
        ' The module name is a fresh code, so exactly the two reports inserted here belong to it.
        Db.Execute("INSERT INTO IbisReports (ReportID, ModuleName) VALUES ('R1', @p0), ('R2', @p0)", moduleName)
        ' An empty report id lists every report of the module.
        Assert.Equal(2, reports.frmReport_Load(moduleName, "").Tables("IbisReports").Rows.Count)
        Dim ds = reports.frmReport_Load(moduleName, "R2")
        ' A report id narrows the list to that report.
        Assert.Equal("R2", ds.Tables("IbisReports").Rows.Cast(Of DataRow).Single()("ReportID"))
        ' The call is also expected to add a "comParameter" table to the result.
        Assert.NotNull(ds.Tables("comParameter"))
    End Sub

    <Fact>
    Public Sub RunsAStatementAndReturnsItsResultSets()
        ' Two statements are sent in one batch. A data adapter names the resulting tables "Table"
        ' and "Table1", and the assertions read them by those names.
        Dim ds = reports.ExecuteSP("SELECT 1 AS One; SELECT 'b' AS Two")
        Assert.Equal(1, CInt(ds.Tables("Table").Rows(0)("One")))
        Assert.Equal("b", ds.Tables("Table1").Rows(0)("Two"))
    End Sub
End Class

<Collection("Database")>
Public Class MastersMiscelleanousTests
    Private ReadOnly misc As New dsMiscelleanous

    Private Function Queued(tag As String) As String()
        ' The queued text is stored with one trailing space after the statement, so the lookup
        ' appends a space to match. Rows are sorted by TO_LOC so assertions can compare arrays in
        ' order.
        Return Db.Query("SELECT TO_LOC FROM SndQueriesLog WHERE SQL_QUERY = @p0 ORDER BY TO_LOC", tag & " ").AsEnumerable().Select(Function(r) CStr(r("TO_LOC"))).ToArray()
    End Function

    <Fact>
    Public Sub QueuesAQueryForTheOtherLocationsOfTheCompany()
        ' The company id is a fresh code, and the statement embeds another fresh code, which makes
        ' the queued text unique to this test.
        Dim company = MastersRows.Code(), query = "UPDATE Product SET Name = '" & MastersRows.Code() & "'"
        For Each location In {"L1", "L2", "L3"}
            ' The company gets three locations, and the export is made from the second one.
            Db.Execute("INSERT INTO SndHoLocation (COM_ID, LOC_ID, LOC_NAME) VALUES (@p0, @p1, @p1)", company, location)
        Next
        ' ExportData takes a caller-owned open connection and transaction, so the test opens both
        ' and commits once the call returns.
        Using connection As New SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP"))
            connection.Open()
            Dim transaction = connection.BeginTransaction()
            misc.ExportData(company, "L2", query, "Product", "Test", connection, transaction)
            transaction.Commit()
        End Using
        ' The statement is expected to be queued for every other location of the company: the two
        ' that are not the source.
        Assert.Equal({"L1", "L3"}, Queued(query))
        ' After the export, GetTagNo for the source location and company is expected to return
        ' this fixed value.
        Assert.Equal("9999999999999", misc.GetTagNo("L2", company))
    End Sub

    <Fact>
    Public Sub QueuesAQueryForOneNamedLocation()
        Dim company = MastersRows.Code(), query = "UPDATE Product SET Name = '" & MastersRows.Code() & "'"
        Db.Execute("INSERT INTO SndHoLocation (COM_ID, LOC_ID, LOC_NAME) VALUES (@p0, 'L1', 'L1')", company)
        Using connection As New SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP"))
            connection.Open()
            ' The last argument names a single target location, so the statement is queued only
            ' for it. No transaction is passed, so the call must work without one.
            misc.ExportData(company, "L1", query, "Product", "Test", connection, Nothing, False, "L9")
            ' Naming the source location itself as the target is expected to queue nothing. Only
            ' the first call's row appears.
            misc.ExportData(company, "L1", query, "Product", "Test", connection, Nothing, False, "L1")
        End Using
        Assert.Equal({"L9"}, Queued(query))
    End Sub

    <Fact>
    Public Sub ReadsParameters()
        Dim name = MastersRows.Code()
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES (@p0, 'Y')", name)
        Assert.Equal("Y", misc.getParameterValue(name))
        ' An unknown parameter name yields an empty string, not an error.
        Assert.Equal("", misc.getParameterValue(MastersRows.Code()))
        ' IsCompanyWise is expected to be True for the stored value 'Y'.
        Assert.True(misc.IsCompanyWise(name))
        Db.Execute("UPDATE comParameter SET ParamValue = 'y' WHERE ParamName = @p0", name)
        ' After the value becomes lower-case 'y', the answer is False, so the comparison is
        ' case-sensitive.
        Assert.False(misc.IsCompanyWise(name))
    End Sub
End Class

<Collection("Database")>
Public Class MastersDataBaseAccessSystemTests
    <Fact>
    Public Sub SndPostingConnectionReachesTheSndCatalog()
        ' The connection is expected to come back already open, because the command runs without
        ' calling Open.
        Using connection = New DataBaseAccessSystem().dbConnection_SND_POSTING()
            Using command As New SqlClient.SqlCommand("SELECT COUNT(*) FROM SNDDOCUMENT", connection)
                ' The count can only be zero or more. The check shows the table exists on that
                ' connection, and a missing table would throw.
                Assert.True(CInt(command.ExecuteScalar()) >= 0)
            End Using
            ' The SND posting connection is expected on the ERP_SND catalog.
            Assert.Equal("ERP_SND", connection.Database)
        End Using
    End Sub

    <Fact>
    Public Sub JvPostingConnectionOpensOnItsCatalog()
        Using connection = New DataBaseAccessSystem().dbConnection_JV_POSTING()
            ' The JV posting connection must also be open on return.
            Assert.Equal(ConnectionState.Open, connection.State)
            Using command As New SqlClient.SqlCommand("SELECT COUNT(*) FROM faChartOfAccounts", connection)
                Assert.True(CInt(command.ExecuteScalar()) >= 0)
            End Using
            ' Unlike the SND connection, this one is expected on the main ERP catalog.
            Assert.Equal("ERP", connection.Database)
        End Using
    End Sub
End Class

<Collection("Database")>
Public Class MastersGroupRightsTests
    Private ReadOnly groupRights As New dsGroupRights
    ''' <summary>
    ''' These thirteen right flags become one column each in the rights grid that the save reads.
    ''' </summary>
    Private Shared ReadOnly Flags As String() = {"CanAdd", "CanEdit", "CanDelete", "CanUpdate", "CanFind", "CanRefresh", "CanPrint", "CanSubmit", "CanApprove", "CanVoucher", "CanReverse", "CanEmail", "CanReject"}

    Private Function NewForm() As Guid
        Dim form = Guid.NewGuid()
        ' Forms marked IsSystem '0' are the ones the rights list is expected to show.
        Db.Execute("INSERT INTO ComForm (FormID, FormName, IsSystem) VALUES (@p0, @p1, '0')", form, "frm" & MastersRows.Code())
        Return form
    End Function

    ''' <summary>
    ''' Builds the two tables CmdSave_Click reads: a one-row group header and one rights row for the
    ''' form. Every flag is 'N' except CanAdd, which takes the given value. A DBNull group id means
    ''' a new group.
    ''' </summary>
    Private Function Screen(groupId As Object, name As String, form As Guid, canAdd As String) As DataSet
        Dim ds As New DataSet
        Dim group = ds.Tables.Add("SaveGroup")
        ' GroupID is typed Object so it can hold either DBNull or the id text of an existing
        ' group.
        group.Columns.Add("GroupID", GetType(Object))
        group.Columns.Add("GroupName")
        group.Columns.Add("GroupDescription")
        group.Rows.Add(groupId, name, "Desc " & name)
        Dim rights = ds.Tables.Add("SaveRights")
        rights.Columns.Add("FormID")
        For Each flag In Flags
            rights.Columns.Add(flag)
        Next
        ' The row is the form id followed by the flags in Flags order, which matches the column
        ' order set up above.
        rights.Rows.Add({CObj(form.ToString())}.Concat(Flags.Select(Function(f) CObj(If(f = "CanAdd", canAdd, "N")))).ToArray())
        Return ds
    End Function

    Private Function CanAdd(group As String, form As Guid) As String
        ' The form id is matched in both upper and lower case, so the lookup holds whichever case
        ' the grid returns.
        Return CStr(groupRights.flxList_DblClick(group).Tables("Rights").Select("FormID = '" & form.ToString().ToUpper() & "' OR FormID = '" & form.ToString() & "'").Single()("CanAdd"))
    End Function

    <Fact>
    Public Sub ListsFormsWithNoRights()
        Dim form = NewForm()
        ' A system form is added to check that fill_Rights leaves such forms out.
        Db.Execute("INSERT INTO ComForm (FormID, FormName, IsSystem) VALUES (@p0, 'System form', '1')", Guid.NewGuid())
        Dim rows = groupRights.fill_Rights().Tables("GroupRights")
        ' A new form with no rights is listed with CanAdd 'N'.
        Assert.Equal("N", rows.Select("FormID = '" & form.ToString() & "' OR FormID = '" & form.ToString().ToUpper() & "'").Single()("CanAdd"))
        Assert.Empty(rows.Select("FormName = 'System form'"))
    End Sub

    <Fact>
    Public Sub AddsGroupWithRightsThenEditsIt()
        Dim form = NewForm(), name = "Group " & MastersRows.Code()
        ' Saving with a DBNull id creates the group, and the expected message is returned as
        ' spelled here.
        Assert.Equal("Data saved sucessfully", groupRights.CmdSave_Click(Screen(DBNull.Value, name, form, "Y")))
        ' Searching with the name minus its first three characters still finds the group, so the
        ' name search is expected to match a part of the name.
        Dim group = groupRights.cmdFind_Click(name.Substring(3), "").Tables("find").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Desc " & name, group("Description"))
        Assert.Equal("Y", CanAdd(group("GroupID"), form))
        ' Saving again with the found GroupID edits that group and turns CanAdd off.
        Assert.Equal("Data saved sucessfully", groupRights.CmdSave_Click(Screen(group("GroupID"), name, form, "N")))
        Assert.Equal("N", CanAdd(group("GroupID"), form))
        ' After two saves for the same form the group holds one rights row, so an edit replaces
        ' the form's rights rather than adding to them.
        Assert.Equal(1, CInt(Db.Query("SELECT COUNT(*) FROM comRights WHERE GroupID = @p0", New Guid(CStr(group("GroupID")))).Rows(0)(0)))
        ' The second cmdFind_Click argument searches by description.
        Assert.Single(groupRights.cmdFind_Click("", "Desc " & name).Tables("find").Rows)
    End Sub

    <Fact>
    Public Sub RefusesADuplicateGroupName()
        Dim form = NewForm(), name = "Group " & MastersRows.Code()
        groupRights.CmdSave_Click(Screen(DBNull.Value, name, form, "Y"))
        ' Saving a second new group with the same name is refused with this message.
        Assert.Equal("duplicate entries not allowed", groupRights.CmdSave_Click(Screen(DBNull.Value, name, form, "Y")))
        Dim other = "Group " & MastersRows.Code()
        groupRights.CmdSave_Click(Screen(DBNull.Value, other, form, "Y"))
        Dim otherId = groupRights.cmdFind_Click(other, "").Tables("find").Rows(0)("GroupID")
        ' Renaming another existing group to the taken name is refused with a different message.
        Assert.Equal("Cannot alter. Duplicate entry!", groupRights.CmdSave_Click(Screen(otherId, name, form, "Y")))
    End Sub
End Class

<Collection("Database")>
Public Class MastersUserRightsTests
    Private ReadOnly userRights As New dsUserRights
    Private ReadOnly company As Guid = Guid.NewGuid()

    Private Function UserTable(user As String, password As String) As DataTable
        Dim table As New DataTable("User")
        ' These thirteen columns make the user record CmdSave_Click reads. Password and
        ' ConfirmPassword receive the same value.
        For Each column In {"UserID", "FirstName", "MiddleName", "LastName", "FullName", "Department", "Title", "Designation", "Password", "ConfirmPassword", "Email", "YN", "CompanyID"}
            table.Columns.Add(column)
        Next
        table.Rows.Add(user, "First", "M", "Last", "First Last", "Stores", "Mr", "Keeper", password, password, user & "@example.com", "Y", company.ToString())
        Return table
    End Function

    Private Function Screen(user As String, location As Guid, group As Guid, yn As String, Optional locationYn As String = "Y") As DataSet
        ' Starts from the location and group grids that fill_flxlocationGroup returns for the
        ' user, so the save input has the shape the screen produces.
        Dim ds = userRights.fill_flxlocationGroup(user, company.ToString())
        For Each row As DataRow In ds.Tables("comLocMstr").Rows
            ' Every location of the company is set to the same YN value.
            row("YN") = locationYn
        Next
        For Each row As DataRow In ds.Tables("comGroupLocMstr").Rows
            ' Only the chosen group gets the given YN, and all others get 'N'. Equals compares the
            ' boxed cell with the Guid, so it matches only when the column holds Guid values.
            row("YN") = If(row("GroupID").Equals(group), yn, "N")
        Next
        ds.Tables.Add(UserTable(user, "secret"))
        Return ds
    End Function

    Private Function Links(user As String) As String()
        Return Db.Query("SELECT GroupID, YN FROM comUserGroupLocation WHERE UserID = @p0", user).AsEnumerable().Select(Function(r) r("GroupID").ToString() & r("YN").ToString()).ToArray()
    End Function

    <Fact>
    Public Sub AddsUserWithGroupsThenEditsAndDeletesIt()
        Dim user = MastersRows.Code(), location = Guid.NewGuid(), group = Guid.NewGuid()
        ' A location of this instance's company is added so the location grid has one row.
        Db.Execute("INSERT INTO comLocMstr (LocationID, Code, LocName, CompanyID) VALUES (@p0, 'L', 'Loc', @p1)", location, company)
        Db.Execute("INSERT INTO comGroupMstr (GroupID, Name) VALUES (@p0, @p1)", group, "G" & user)
        Assert.Equal("Data saved sucessfully", userRights.CmdSave_Click(Screen(user, location, group, "Y")))
        ' Each link reads as group id followed by its YN flag. One link to the selected group,
        ' marked 'Y', is expected.
        Assert.Equal({group.ToString() & "Y"}, Links(user))
        Dim ds = userRights.fill_flxlocationGroup(user, company.ToString())
        ' Reopening the grids shows the saved selection.
        Assert.Equal("Y", ds.Tables("comLocMstr").Rows.Cast(Of DataRow).Single()("YN"))
        Assert.Equal("Y", ds.Tables("comGroupLocMstr").Select("GroupID = '" & group.ToString() & "'").Single()("YN"))
        ' A user id missing its first character is treated as a different user, so the lookup must
        ' match the id exactly, not as a pattern.
        Dim part = userRights.fill_flxlocationGroup(user.Substring(1), company.ToString())
        Assert.Equal("N", part.Tables("comGroupLocMstr").Select("GroupID = '" & group.ToString() & "'").Single()("YN"))

        Assert.Equal("Data saved sucessfully", userRights.CmdSave_Click(Screen(user, location, group, "N")))
        ' Deselecting the group removes its link.
        Assert.Empty(Links(user))
        Assert.Equal("Data saved sucessfully", userRights.CmdSave_Click(Screen(user, location, group, "Y", "N")))
        ' With the group selected but the location not, no link is made either. A link needs both
        ' to be chosen.
        Assert.Empty(Links(user))
        ' The user record survives the edits, with its designation taken from UserTable.
        Assert.Equal("Keeper", Db.Query("SELECT Designation FROM comUserMstr WHERE UserID = @p0", user).Rows(0)(0))

        Assert.Equal("Data deleted successfully", userRights.CmdDelete_Click(user))
        Assert.Equal(0, CInt(Db.Query("SELECT COUNT(*) FROM comUserMstr WHERE UserID = @p0", user).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub FindsUsersByTheFilledFields()
        Dim user = MastersRows.Code()
        Db.Execute("INSERT INTO comUserMstr (UserID, FirstName, LastName, Department, Pwd) VALUES (@p0, 'Ann', @p1, 'QA', 'x')", user, "L" & user)
        Dim find As New DataSet
        Dim table = find.Tables.Add("ToFind")
        For Each column In {"UserID", "FirstName", "MiddleName", "LastName", "FullName", "Designation", "Department", "Title", "Email"}
            table.Columns.Add(column)
        Next
        ' Blank fields are expected to be ignored, so only first name, last name and department
        ' narrow the search.
        table.Rows.Add("", "Ann", "", "L" & user, "", "", "QA", "", "")
        Assert.Equal(user, userRights.cmdFind_Click(find).Tables("FindResults").Rows.Cast(Of DataRow).Single()("UserID"))
    End Sub

    <Fact>
    Public Sub FindsUsersWithoutTheirPasswords()
        Dim user = MastersRows.Code(), location = Guid.NewGuid()
        Db.Execute("INSERT INTO comLocMstr (LocationID, Code, LocName, CompanyID) VALUES (@p0, 'L', 'Loc', @p1)", location, company)
        ' The user is saved through the screen with a random, unselected group, so the search
        ' below works on a saved user.
        userRights.CmdSave_Click(Screen(user, location, Guid.NewGuid(), "N"))
        Dim find As New DataSet
        Dim table = find.Tables.Add("ToFind")
        For Each column In {"UserID", "FirstName", "MiddleName", "LastName", "FullName", "Designation", "Department", "Title", "Email"}
            table.Columns.Add(column)
        Next
        table.Rows.Add(user, "", "", "", "", "", "", "", "")
        Dim results = userRights.cmdFind_Click(find).Tables("FindResults")
        Assert.Equal(user, results.Rows.Cast(Of DataRow).Single()("UserID"))
        ' The search result must not expose the password column.
        Assert.False(results.Columns.Contains("Pwd"))
    End Sub

    <Fact>
    Public Sub ChangesPasswordOnlyWithTheOldOne()
        Dim user = MastersRows.Code()
        Db.Execute("INSERT INTO comUserMstr (UserID, Pwd) VALUES (@p0, 'old')", user)
        ' A wrong old password is refused with this message, and the stored password stays as it
        ' was.
        Assert.Equal("Please Check User Name Old Password", userRights.UpdateUserPWD(user, "wrong", "new"))
        Assert.Equal("Password Updated Successfully", userRights.UpdateUserPWD(user, "old", "new"))
        Assert.Equal("new", Db.Query("SELECT Pwd FROM comUserMstr WHERE UserID = @p0", user).Rows(0)(0))
    End Sub
End Class

<Collection("Database")>
Public Class MastersLoginDataTests
    ' Each call on a new instance, as each web-service request makes one: a call clears the
    ' instance's connection field.
    Private ReadOnly Property login As dsLoginData
        Get
            Return New dsLoginData
        End Get
    End Property
    Private ReadOnly company As Guid = Guid.NewGuid()

    Private Function NewLocation(Optional show As String = "Y") As Guid
        Dim id = Guid.NewGuid()
        ' Show defaults to 'Y'. A location created with 'N' is expected to be left out of location
        ' lists.
        Db.Execute("INSERT INTO comLocMstr (LocationID, Code, Name, LocName, CompanyID, Show, IsHOF) VALUES (@p0, @p1, @p1, @p1, @p2, @p3, 'N')", id, MastersRows.Code(), company, show)
        Return id
    End Function

    <Fact>
    Public Sub ReadsParameters()
        Dim name = MastersRows.Code(), com = MastersRows.Code()
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES (@p0, 'V1')", name)
        ' The row for this parameter is expected to exist already, because an UPDATE adds nothing
        ' when no row matches.
        Db.Execute("UPDATE comParameter SET ParamValue = 'C:\qb' WHERE ParamName = 'gstrQueryBuildPath'")
        ' Two SND parameter rows share the company and LOB but differ in location and parameter,
        ' so the tag and location filters can be told apart.
        Db.Execute("INSERT INTO SndIBISParameter (COM_ID, LOB_ID, LOC_ID, PARAM_ID, PARAM_NAME, PARAM_VALUE) VALUES (@p0, 'B1', 'L1', 'gStrTag_No', 'Tag', '42'), (@p0, 'B1', 'L2', 'Other', 'O', 'x')", com)
        Assert.Equal("V1", login.getParameterValue(name))
        Assert.Equal("", login.getParameterValue(MastersRows.Code()))
        Assert.Equal("C:\qb", login.GetQueryBuilderPath())
        ' The tag number is read from the 'gStrTag_No' row for the company and LOB, and an unknown
        ' LOB gives an empty string.
        Assert.Equal("42", login.GetLastTagNo(com, "B1"))
        Assert.Equal("", login.GetLastTagNo(com, "B2"))
        ' GetAllParameter narrows by location as well, so only the L1 row comes back.
        Assert.Equal("gStrTag_No", login.GetAllParameter(com, "B1", "L1").Tables("Mytable").Rows.Cast(Of DataRow).Single()("PARAM_ID"))
        ' The parameter is deleted before inserting it, so exactly one row exists whatever earlier
        ' runs left behind.
        Db.Execute("DELETE FROM comParameter WHERE ParamName = 'Auto_DocNumber'")
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES ('Auto_DocNumber', 'Y')")
        Assert.Equal("Y", login.GetAutoDocumentNumber().Tables("Mytable").Rows(0)("paramValue"))
    End Sub

    <Fact>
    Public Sub ReadsCompanyLocationsAndStores()
        Db.Execute("INSERT INTO comCompanyMstr (CompanyID, CompanyCode, CompanyName, StartDate) VALUES (@p0, 'CC', 'Company', '2024-04-01')", company)
        Dim shown = NewLocation(), hidden = NewLocation("N"), store = Guid.NewGuid()
        Db.Execute("INSERT INTO Store (StoreID, Code, LocationID) VALUES (@p0, 'S', @p1)", store, shown)
        Assert.Single(login.GetCompanyInfo().Tables("Mytable").Select("Companyid = '" & company.ToString() & "'"))
        ' Without the 'ServerDateAtLogin' parameter, GetCompanyInfo adds no "ServerDate" table.
        Assert.Null(login.GetCompanyInfo().Tables("ServerDate"))
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES ('ServerDateAtLogin', 'True')")
        Try
            ' With the parameter set to 'True', a "ServerDate" table appears. Its value only needs
            ' to fall within a day of the local clock.
            Assert.InRange(CDate(login.GetCompanyInfo().Tables("ServerDate").Rows(0)("ServerDate")), Date.Now.AddDays(-1), Date.Now.AddDays(1))
        Finally
            ' The parameter is removed even if the assertion fails, so other tests in the
            ' collection still see no "ServerDate" table.
            Db.Execute("DELETE FROM comParameter WHERE ParamName = 'ServerDateAtLogin'")
        End Try
        Dim locations = login.GetLocationInfo(company.ToString()).Tables("Mytable")
        ' Of the two locations, only the one with Show 'Y' is listed.
        Assert.Equal(shown.ToString(), CStr(locations.Rows.Cast(Of DataRow).Single()("Locationid")).ToLower())
        ' "%" for the company is expected to match any company when a location id is given.
        Assert.Single(login.GetLocationInfo("%", shown.ToString()).Tables("Mytable").Rows)
        Assert.Equal(store.ToString(), login.GetStoreIDForLocation(shown.ToString()).ToLower())
        Dim dbName As String = Nothing, server As String = Nothing
        ' Both arguments are filled by reference, and only the database name is checked.
        login.GetDBDetails(dbName, server)
        Assert.Equal("ERP", dbName)
    End Sub

    <Fact>
    Public Sub ListsOpenYearsAndMonthsOfALocation()
        Dim location = NewLocation(), year = Guid.NewGuid(), month = Guid.NewGuid()
        Db.Execute("INSERT INTO comYearMstr (YearPK, YearID, Name, FinYear, FinYearStart, FinYearEnd, Locked, LocationID, ModuleID) VALUES (@p0, 1, '2024-25', '2425', '2024-04-01', '2025-03-31', 'N', @p1, 'FA')", year, location)
        ' The second year is locked, so it must not be listed.
        Db.Execute("INSERT INTO comYearMstr (YearPK, YearID, Name, Locked, LocationID, ModuleID) VALUES (@p0, 0, '2023-24', 'Y', @p1, 'FA')", Guid.NewGuid(), location)
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, Name, FromDate, Upto_Date, Locked, ModuleID, LocationID) VALUES (@p0, @p1, 1, 'Apr', '2024-04-01', '2024-04-30', 'N', 'FA', @p2)", month, year, location)
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, PeriodID, Name, FromDate, Upto_Date, Locked, ModuleID, LocationID) VALUES (@p0, @p1, 2, 'May', '2024-05-01', '2024-05-31', 'Y', 'FA', @p2)", Guid.NewGuid(), year, location)
        Dim years = login.GetFinYear(location.ToString(), "FA", company.ToString()).Tables("Mytable")
        ' Only the unlocked year of the location and module comes back.
        Assert.Equal("2024-25", years.Rows.Cast(Of DataRow).Single()("Name"))
        Assert.Single(login.GetFinYear("%", "FA", company.ToString()).Tables("Mytable").Rows)
        Dim months = login.GetAccPeriod(location.ToString(), year.ToString(), "FA").Tables("Mytable")
        ' The second month is locked and is left out. The name comes back under the column NAME.
        Assert.Equal("Apr", months.Rows.Cast(Of DataRow).Single()("NAME"))
    End Sub

    <Fact>
    Public Sub ValidatesLoginAndKeepsTheLoginDate()
        Dim location = NewLocation(), user = MastersRows.Code()
        Db.Execute("INSERT INTO comUserMstr (UserID, FullName, Pwd, YN) VALUES (@p0, 'Full', 'pw', 'Y')", user)
        Db.Execute("INSERT INTO comUserGroupLocation (UserGroupLocationID, UserID, GroupID, LocationID, YN) VALUES (@p0, @p1, @p2, @p3, 'Y')", Guid.NewGuid(), user, Guid.NewGuid(), location)
        Dim users = login.GetUserInfo(location.ToString()).Tables("Mytable")
        Assert.Equal("Full", users.Rows.Cast(Of DataRow).Single()("FullName"))
        ' The user list must not carry passwords.
        Assert.False(users.Columns.Contains("Pwd"))
        ' A wrong password yields "Invalid password". The correct one yields an empty string.
        Assert.Equal("Invalid password", login.ValidateLogin(company.ToString(), "", location.ToString(), user, "bad", "", "", #5/6/2024#))
        Assert.Equal("", login.ValidateLogin(company.ToString(), "", location.ToString(), user, "pw", "", "", #5/6/2024#))
        ' The login date is stored as day-first text, while the VB literal passed in is
        ' month-first, so the two show day and month swapped.
        Assert.Equal("06/05/2024", login.getParameterValue("Last_LoginDate"))
    End Sub

    <Fact>
    Public Sub ReadsTheLastDocumentDateOfALocation()
        Dim location = NewLocation()
        Db.Execute("INSERT INTO Counters (CounterID, CompanyID, LocationID, DocumentDate) VALUES (@p0, @p1, @p2, '2024-06-07')", Guid.NewGuid(), company, location)
        Dim row = login.GetLastLoginDate(company.ToString(), location.ToString()).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal(#6/7/2024#, row("DocumentDate"))
        ' A location with no counter row yields Nothing rather than an empty dataset.
        Assert.Null(login.GetLastLoginDate(company.ToString(), Guid.NewGuid().ToString()))
    End Sub

    <Fact>
    Public Sub ReadsProductTypesCurrenciesAndRates()
        Dim type = MastersRows.NewProductType(), local = Guid.NewGuid(), foreign = Guid.NewGuid()
        ' The first currency is the company default, marked 'Y'. The second is a foreign currency
        ' with rates per period.
        Db.Execute("INSERT INTO Currency (CurrencyID, Code, Name, CompanyID, [DEFAULT]) VALUES (@p0, 'INR', 'Rupee', @p1, 'Y'), (@p2, 'USD', 'Dollar', @p1, 'N')", local, company, foreign)
        Db.Execute("INSERT INTO CurrencyDtls (CurrencyId, FromDate, ToDate, PExchangeRate) VALUES (@p0, '2024-01-01', '2024-01-31', 80), (@p0, '2024-02-01', '2024-02-29', 82)", foreign)
        Assert.Single(login.GetProductType().Tables("Mytable").Select("ProductTypeID = '" & type.ToString() & "' OR ProductTypeID = '" & type.ToString().ToUpper() & "'"))
        Assert.Equal(2, login.GetCurrency(company.ToString()).Tables("Mytable").Rows.Count)
        ' The default currency's rate is the text "1", whatever date is asked for.
        Assert.Equal("1", login.GetExchangeRate(company.ToString(), local.ToString(), #2/10/2024#))
        ' A date inside the second period picks that period's rate of 82, not the first period's
        ' 80.
        Assert.Equal(82D, CDec(login.GetExchangeRate(company.ToString(), foreign.ToString(), #2/10/2024#)))
        ' A date after both periods finds no rate, and the result reads as 0.
        Assert.Equal(0D, CDec(login.GetExchangeRate(company.ToString(), foreign.ToString(), #3/10/2024#)))
    End Sub

    <Fact>
    Public Sub ReadsTheDatabaseVersion()
        ' The version row is replaced so exactly one exists when GetDBVersion reads it.
        Db.Execute("DELETE FROM IBISErpSystemProperties WHERE Name = 'DBVersion'")
        Db.Execute("INSERT INTO IBISErpSystemProperties (Name, Value) VALUES ('DBVersion', '7.1')")
        Assert.Equal("7.1", login.GetDBVersion())
    End Sub
End Class

<Collection("Database")>
Public Class MastersLocationTests
    Private ReadOnly company As Guid = Guid.NewGuid()
    ''' <summary>
    ''' These fields make the location row InsertData and updateData read. Fields ending in "Date"
    ''' are typed Date, and all others are strings.
    ''' </summary>
    Private Shared ReadOnly Fields As String() = {"Code", "LocName", "Name", "LocType", "StartDate", "EndDate", "Address1", "Address2", "City", "Division", "Range", "State", "Phone", "MstNo", "CSTNO", "DrugLicNo1", "DrugLicNo2", "InsPolicy", "EccNo", "Remarks", "Fax", "Email", "Pin", "Pan_no"}

    Private Function NewLocationType() As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO LocationType (LocationTypeID, Name, Code) VALUES (@p0, 'Plant', 'PL')", id)
        Return id
    End Function

    Private Function Location(code As String, name As String, type As Guid) As DataSet
        Dim ds As New DataSet
        Dim table = ds.Tables.Add()
        For Each field In Fields
            table.Columns.Add(field, If(field.EndsWith("Date"), GetType(Date), GetType(String)))
        Next
        ' Code, names and type get their given values, and StartDate a real date. EndDate gets a
        ' placeholder the test expects to be stored as NULL. Every other field gets its own name
        ' plus " of " plus the location name, which keeps each value distinct.
        table.Rows.Add(Fields.Select(Function(f) CObj(If(f = "Code", code, If(f = "LocName" OrElse f = "Name", name, If(f = "LocType", type.ToString(),
            If(f = "StartDate", #4/1/2024#, If(f = "EndDate", CObj(#12/31/1899#), f & " of " & name))))))).ToArray())
        Return ds
    End Function

    Private Function Companies(dsLocation As dsLocation, active As Boolean) As DataSet
        ' The company row is created each time this helper runs, so each test may call it only
        ' once per instance.
        Db.Execute("INSERT INTO comCompanyMstr (CompanyID, CompanyCode, CompanyName) VALUES (@p0, 'C', 'Comp')", company)
        Dim ds = dsLocation.GetCompanyInfo()
        Dim table = ds.Tables("Company")
        ' Removes every company except this test's own, matching the id in both cases. The rows
        ' come from Select's array, so removing them does not disturb the loop.
        For Each row In table.Select("Companyid <> '" & company.ToString() & "' AND Companyid <> '" & company.ToString().ToUpper() & "'")
            table.Rows.Remove(row)
        Next
        ' Row 0 is now this company. Its IsACTIVE and Show flags are set as booleans, the form the
        ' save reads.
        table.Rows(0)("IsACTIVE") = active
        table.Rows(0)("Show") = True
        Return ds
    End Function

    <Fact>
    Public Sub AddsLocationWithItsAccountThenEditsIt()
        Dim code = "L" & MastersRows.Code().Substring(0, 8), type = NewLocationType(), locations As New dsLocation
        Dim companyRows = Companies(New dsLocation, True)
        ' A fresh code reads as not existing before the insert.
        Assert.False(locations.IsLocationExist(code))
        ' The location name has an apostrophe, so the insert must quote it to store it unchanged.
        Assert.Equal("Data Saved Sucessfully", New dsLocation().InsertData(companyRows, Location(code, "O'Hara plant", type)))
        Assert.True(New dsLocation().IsLocationExist(code))
        Dim row = Db.Query("SELECT LocName, AccountID, EndDate, State FROM comLocMstr WHERE Code = @p0", code).Rows(0)
        Assert.Equal("O'Hara plant", row("LocName"))
        ' The EndDate placeholder is expected to be saved as NULL.
        Assert.Equal(DBNull.Value, row("EndDate"))
        ' The insert also opens a chart-of-accounts account named after the location and links it
        ' through AccountID.
        Assert.Equal("O'Hara plant", Db.Query("SELECT AccountName FROM faChartOfAccounts WHERE AccountID = @p0", row("AccountID")).Rows(0)(0))

        Dim list = New dsLocation().openLocations_List(company.ToString(), code)
        ' The location type's name is joined into the list as LocationTypeName.
        Assert.Equal("Plant", list.Tables("Location").Rows.Cast(Of DataRow).Single()("LocationTypeName"))
        Dim listed = list.Tables("Company").Rows.Cast(Of DataRow).Single()
        Assert.True(CBool(listed("IsActive")))
        Assert.True(CBool(listed("Show")))

        ' Companies2 clears IsACTIVE on the same dataset before the update.
        Assert.Equal("Data Updated Sucessfully", New dsLocation().updateData(Companies2(companyRows), Location(code, "Renamed", type)))
        ' IsACTIVE False is stored as 'N' and Show True as 'Y', so booleans become single letters.
        Assert.Equal({"Renamed", "N", "Y"}, Db.Query("SELECT LocName, IsActive, Show FROM comLocMstr WHERE Code = @p0", code).Rows(0).ItemArray)
        Assert.Equal("Renamed", New dsLocation().openLocations(company.ToString(), "", "Code = '" & code & "'").Tables("Location").Rows(0)("LocName"))
    End Sub

    Private Function Companies2(ds As DataSet) As DataSet
        ds.Tables("Company").Rows(0)("IsACTIVE") = False
        Return ds
    End Function

    <Fact>
    Public Sub ListsLocationTypes()
        Dim type = NewLocationType()
        Assert.Single(New dsLocation().FillCombos().Tables("LocType").Select("LocationTypeID = '" & type.ToString() & "' OR LocationTypeID = '" & type.ToString().ToUpper() & "'"))
    End Sub

    Private Function Screen(locationId As Object, code As String, name As String) As DataSet
        Dim ds As New DataSet
        Dim table = ds.Tables.Add()
        ' These are the columns clsLocation.CmdSave_Click reads. LocationID is Object so it can
        ' hold DBNull for a new location or id text for an edit, and StartDate is a Date.
        Dim columns = {"LocationID", "Code", "Name", "LocType", "AccountCode", "AccountID", "StartDate", "CompanyID", "Address1", "Address2", "Address3", "City", "State", "country", "Phone", "PIN", "Faxno", "CentralEx", "ExecReg", "MSTNo", "CSTNO", "DrugLicNo1", "DrugLicNo2", "IsActive", "Show"}
        For Each column In columns
            table.Columns.Add(column, If(column = "LocationID", GetType(Object), If(column = "StartDate", GetType(Date), GetType(String))))
        Next
        ' LocType, AccountID and CompanyID all get the company id text. IsActive and Show get 'Y',
        ' and every other column gets its own name as its value.
        table.Rows.Add(columns.Select(Function(c) If(c = "LocationID", locationId, If(c = "Code", code, If(c = "Name", name,
            If(c = "LocType" OrElse c = "AccountID" OrElse c = "CompanyID", CObj(company.ToString()), If(c = "StartDate", CObj(#4/1/2024#),
            If(c = "IsActive" OrElse c = "Show", "Y", c))))))).ToArray())
        Return ds
    End Function

    <Fact>
    Public Sub SavesLocationFromTheLocationScreen()
        Dim code = "L" & MastersRows.Code().Substring(0, 8), form As New clsLocation
        ' A DBNull id adds the location, and the message embeds the code.
        Assert.Equal("Location " & code & " Added Sucessfully", form.CmdSave_Click(Screen(DBNull.Value, code, "First")))
        Dim row = Db.Query("SELECT LocationID, LocShortName, StartDate, Show FROM comLocMstr WHERE Code = @p0", code).Rows(0)
        ' The save copies the code into LocShortName.
        Assert.Equal(code, row("LocShortName"))
        Assert.Equal(#4/1/2024#, row("StartDate"))
        ' Passing the stored id edits the same row. The message wording must match exactly,
        ' spelling included.
        Assert.Equal("Location " & code & " Details Modofied Sucessfully", form.CmdSave_Click(Screen(row("LocationID").ToString(), code, "Second")))
        Assert.Equal("Second", Db.Query("SELECT Name FROM comLocMstr WHERE Code = @p0", code).Rows(0)(0))
        ' The screen's load, find and list calls are expected to return datasets with no tables.
        Assert.Empty(form.frmLocation_Load().Tables)
        Assert.Empty(form.cmdFind_Click(Screen(DBNull.Value, code, "x")).Tables)
        Assert.Empty(form.dgList_DoubleClick().Tables)
    End Sub
End Class

<Collection("Database")>
Public Class MastersCustomerTests
    ''' <summary>
    ''' The company, location and LOB ids each take a one-letter prefix plus six hex digits, so each
    ''' test instance works on its own SND rows.
    ''' </summary>
    Private ReadOnly com As String = "C" & MastersRows.Code().Substring(0, 6)
    Private ReadOnly loc As String = "L" & MastersRows.Code().Substring(0, 6)
    Private ReadOnly lob As String = "B" & MastersRows.Code().Substring(0, 6)
    Private Shared ReadOnly AddressFields As String() = {"BBILL_TO", "DBILL_TO", "BPERSON", "BADD1", "BADD2", "BCITY", "BSTATE_ID", "BCOUNTRY_ID", "BTEL_NO", "BFAX_NO", "BEMAIL", "BPIN", "BURL",
        "DPERSON", "DADD1", "DADD2", "DCITY", "DSTATE_ID", "DCOUNTRY_ID", "DPIN", "DTEL_NO", "DFAX_NO", "DEMAIL", "DURL", "LST", "CST", "DLN", "DLN1", "DLN2", "PAN_NO", "CE_NO", "CE_DIVISION", "RANGE",
        "IEC_NO", "HS_NO", "AD_CODE", "TAN_NO", "TIN_NO", "LST_VALID", "CST_VALID", "DLN_VALID", "DLN1_VALID", "DLN2_VALID", "PAYMENT_MODE"}

    Private Sub NewSndLocation()
        ' The depot is added to the SND location list and to the location master, linked through
        ' SND_LOC_ID. InsertData is expected to need both rows.
        Db.Execute("INSERT INTO SndHoLocation (COM_ID, LOC_ID, LOC_NAME) VALUES (@p0, @p1, 'Depot')", com, loc)
        Db.Execute("INSERT INTO comLocMstr (LocationID, Code, LocName, SND_LOC_ID) VALUES (@p0, @p1, 'Depot', @p1)", Guid.NewGuid(), loc)
        ' The state id reuses the location id, matching the *STATE_ID address fields Screen fills
        ' with loc.
        Db.Execute("INSERT INTO SndHoState (STATE_ID, STATE_NAME) VALUES (@p0, 'State')", loc)
        ' Key 'K1' is the customer type the screen sends as CUSTTYPE_ID.
        Db.Execute("INSERT INTO SndIBISNamingAttributes (COM_ID, KEY_ID, ATTB_NAME, CUST_TYPE) VALUES (@p0, 'K1', 'Stockist', 'ST')", com)
        Db.Execute("INSERT INTO SndIBISLineOfBusiness (COM_ID, LOB_ID, LOB_NAME, LOB_ACTIVE, IS_COM_LOB) VALUES (@p0, @p1, 'Pharma', 'Y', 'N')", com, lob)
    End Sub

    Private Function Screen(name As String, accId As String, city As String) As DataSet()
        Dim locDtls As New DataSet, team As New DataSet, address As New DataSet
        Dim locTable = locDtls.Tables.Add("Loc")
        ' The column types follow the values' runtime types: LOGIN_DATE becomes a Date column, and
        ' all the others strings. BANK_ACC_ID is the text "NULL", not DBNull.
        Dim values As New Dictionary(Of String, Object) From {
            {"LOGIN_DATE", #5/6/2024#}, {"LOGINLOC_ID", loc}, {"USER_ID", "tester"}, {"LOC_ID", loc}, {"ACC_ID", accId}, {"ACC_CODE", "Q" & loc}, {"ACC_NAME", name},
            {"TAX_BASE", "L"}, {"DEP_PERIOD", "5"}, {"CLR_PERIOD", ""}, {"CASH_DISC", "1"}, {"TRADE_DISC", "2"}, {"TAX_DISC", "N"}, {"SP_DISC", "0"},
            {"CUST_SUBTYPE_ID", ""}, {"CUSTTYPE_ID", "K1"}, {"TRANSPORTER_ID", ""}, {"BANK_ACC_ID", "NULL"}}
        For Each pair In values
            locTable.Columns.Add(pair.Key, pair.Value.GetType())
        Next
        ' Values are added in the same dictionary order as the columns, so each value lands in its
        ' own column.
        locTable.Rows.Add(values.Values.ToArray())
        ' The address table is named after the location id, and the save is expected to look it up
        ' by that name.
        Dim addressTable = address.Tables.Add(loc)
        For Each field In AddressFields
            addressTable.Columns.Add(field)
        Next
        ' The B-prefixed fields form one address and the D-prefixed fields the other. Both cities
        ' take the given city, and LST_VALID is day-first text. Other VALID and COUNTRY_ID fields
        ' are blank, and remaining fields hold their own names.
        addressTable.Rows.Add(AddressFields.Select(Function(f) CObj(If(f = "BBILL_TO", "Y", If(f = "DBILL_TO", "N", If(f.EndsWith("STATE_ID"), loc,
            If(f = "BCITY" OrElse f = "DCITY", city, If(f = "LST_VALID", "31/12/2025", If(f = "PAYMENT_MODE", "C", If(f.EndsWith("VALID") OrElse f.EndsWith("COUNTRY_ID"), "", f))))))))).ToArray())
        ' The team table's name is "Team" plus the location id. Its single row gives the LOB's
        ' credit and dispatch limits.
        Dim teamTable = team.Tables.Add("Team" & loc)
        For Each column In {"Lob_Id", "CUST_CREDIT_LIMIT", "CUST_MIN_DESP_LIMIT", "CUST_MAX_DESP_LIMIT", "CUST_CREDIT_DAYS", "CUST_MKTH_ANAL_ID", "ACTIVE"}
            teamTable.Columns.Add(column)
        Next
        teamTable.Rows.Add(lob, "1000", "10", "500", "30", "", "Y")
        ' The three datasets are returned in the order InsertData and UpdateData take them:
        ' account details, team, then addresses.
        Return {locDtls, team, address}
    End Function

    <Fact>
    Public Sub AddsCustomerAtADepotThenFindsAndEditsIt()
        NewSndLocation()
        Dim ds = Screen("Quick Pharma", "", "Pune")
        Dim message = New dsCustomer().InsertData(ds(0), ds(1), ds(2), "127.0.0.1")
        ' The success message begins with the new account code, which starts "EQ".
        Assert.StartsWith("Customer Code EQ", message)
        ' Splitting "Customer Code EQ..." on spaces puts the account code at index 2.
        Dim accId = message.Split(" "c)(2)
        Dim customer = Db.Query("SELECT CustomerID FROM comCustomerLoc WHERE SND_ACC_ID = @p0", accId).Rows(0)(0).ToString()
        ' The day-first LST_VALID text is stored as a real date.
        Assert.Equal(#12/31/2025#, Db.Query("SELECT LST_VALID_UPTO FROM SndAccounts WHERE ACC_ID = @p0", accId).Rows(0)(0))

        Dim listed = New dsCustomer().GetCustomerList(com, loc, "").Tables("List").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Quick Pharma", listed("ACC_NAME"))
        Assert.Equal("Stockist", New dsCustomer().FillCombo(com, lob).Tables("CustType").Rows.Cast(Of DataRow).Single()("ATTB_NAME"))
        Dim details = New dsCustomer().GetCustomerDetails(com, loc, customer, accId, "")
        Assert.Equal(accId, details.Tables("Loc").Rows.Cast(Of DataRow).Single()("ACC_ID"))
        ' One address row is expected for the B side and one for the D side.
        Assert.Equal(2, details.Tables("Address").Rows.Count)
        Assert.Equal(1000D, CDec(details.Tables("Team").Select("LOB_ID = '" & lob & "'").Single()("CUST_CREDIT_LIMIT")))
        Assert.Equal({"B", "D"}, New dsCustomer().GetAddressDetails(com, loc, accId).Tables("Address").AsEnumerable().Select(Function(r) CStr(r("ACC_ADDR_ID"))).OrderBy(Function(a) a))
        Assert.Equal(2, New dsCustomer().GetRegistrationDetails(com, loc, accId).Tables("Registration").Rows.Count)

        ds = Screen("Quick Pharma Ltd", accId, "Mumbai")
        ' The message has two spaces because no code is placed between them on update.
        Assert.Equal("Customer Code  Updated.", New dsCustomer().UpdateData(ds(0), ds(1), ds(2), customer, "127.0.0.1"))
        Assert.Equal("Quick Pharma Ltd", Db.Query("SELECT CustomerName FROM comCustomerMstr WHERE CustomerID = @p0", New Guid(customer)).Rows(0)(0))
        ' Both stored addresses take the new city.
        Assert.Equal({"Mumbai", "Mumbai"}, Db.Query("SELECT CITY FROM SndAccountsAddress WHERE ACC_ID = @p0", accId).AsEnumerable().Select(Function(r) CStr(r(0))))
        ' Insert and update together leave two audit rows at the depot.
        Assert.Equal(2, CInt(Db.Query("SELECT COUNT(*) FROM SndAudit WHERE LOC_ID = @p0", loc).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub EditingACustomerAtANewDepotOpensItsAccountThere()
        NewSndLocation()
        Dim ds = Screen("Quiet Stores", "", "Pune")
        Dim accId = New dsCustomer().InsertData(ds(0), ds(1), ds(2), "127.0.0.1").Split(" "c)(2)
        Dim customer = Db.Query("SELECT CustomerID FROM comCustomerLoc WHERE SND_ACC_ID = @p0", accId).Rows(0)(0).ToString()
        Dim first = loc
        ' A second instance of this class brings fresh company, location and LOB ids, standing for
        ' another depot.
        Dim second = New MastersCustomerTests()
        second.NewSndLocation()
        ds = second.Screen("Quiet Stores", "", "Nagpur")
        ' The edit is sent with the second depot's screen. The customer has no account there yet,
        ' so the update is expected to open one.
        Assert.Equal("Customer Code  Updated.", New dsCustomer().UpdateData(ds(0), ds(1), ds(2), customer, "127.0.0.1"))
        ' Besides the original, exactly one new location row is expected for the customer,
        ' carrying the new city.
        Dim opened = Db.Query("SELECT SND_ACC_ID, City FROM comCustomerLoc WHERE CustomerID = @p0 AND SND_ACC_ID <> @p1", New Guid(customer), accId).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Nagpur", opened("City"))
        Assert.Equal(second.loc, Db.Query("SELECT LOC_ID FROM SndAccounts WHERE ACC_ID = @p0", opened("SND_ACC_ID")).Rows(0)(0))
        ' The new account's start date comes from LOGIN_DATE in the screen data.
        Assert.Equal(#5/6/2024#, Db.Query("SELECT START_DATE FROM SndAccounts WHERE ACC_ID = @p0", opened("SND_ACC_ID")).Rows(0)(0))
        ' The second depot's customer list now shows the customer.
        Assert.Single(New dsCustomer().GetCustomerList(second.com, second.loc, "").Tables("List").Rows)
    End Sub

    <Fact>
    Public Sub SavesAndEditsACustomerWhoseNameHasAQuote()
        NewSndLocation()
        Dim ds = Screen("D'Souza Traders", "", "Pune")
        Dim accId = New dsCustomer().InsertData(ds(0), ds(1), ds(2), "127.0.0.1").Split(" "c)(2)
        Dim customer = Db.Query("SELECT CustomerID FROM comCustomerLoc WHERE SND_ACC_ID = @p0", accId).Rows(0)(0).ToString()
        ' Both the name and the city contain an apostrophe, so each statement of the update must
        ' quote them.
        ds = Screen("D'Souza & Sons", accId, "Cuncolim's Ward")
        Assert.Equal("Customer Code  Updated.", New dsCustomer().UpdateData(ds(0), ds(1), ds(2), customer, "127.0.0.1"))
        Assert.Equal("D'Souza & Sons", Db.Query("SELECT CustomerName FROM comCustomerMstr WHERE CustomerID = @p0", New Guid(customer)).Rows(0)(0))
        Assert.Equal({"Cuncolim's Ward", "Cuncolim's Ward"}, Db.Query("SELECT CITY FROM SndAccountsAddress WHERE ACC_ID = @p0", accId).AsEnumerable().Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub SavesACustomerWhoseExciseDivisionHasAQuote()
        NewSndLocation()
        Dim ds = Screen("Quill Traders", "", "Pune")
        ' An excise division with an apostrophe is set before the insert.
        ds(2).Tables(loc).Rows(0)("CE_DIVISION") = "Collector's Division"
        Dim accId = New dsCustomer().InsertData(ds(0), ds(1), ds(2), "127.0.0.1").Split(" "c)(2)
        Assert.Equal("Collector's Division", Db.Query("SELECT CE_DIVISION FROM SndAccounts WHERE ACC_ID = @p0", accId).Rows(0)(0))
        ' The division is expected both on the SND account and on the customer location row.
        Assert.Equal("Collector's Division", Db.Query("SELECT CEDiv FROM comCustomerLoc WHERE SND_ACC_ID = @p0", accId).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EditsACustomerWhoseExciseDivisionHasAQuote()
        NewSndLocation()
        Dim ds = Screen("Quill Traders", "", "Pune")
        Dim accId = New dsCustomer().InsertData(ds(0), ds(1), ds(2), "127.0.0.1").Split(" "c)(2)
        Dim customer = Db.Query("SELECT CustomerID FROM comCustomerLoc WHERE SND_ACC_ID = @p0", accId).Rows(0)(0).ToString()
        ds = Screen("Quill Traders", accId, "Pune")
        ds(2).Tables(loc).Rows(0)("CE_DIVISION") = "Collector's Division"
        ' A new day-first validity date is sent with the edit, and the stored value must follow
        ' it.
        ds(2).Tables(loc).Rows(0)("LST_VALID") = "15/01/2026"
        Assert.Equal("Customer Code  Updated.", New dsCustomer().UpdateData(ds(0), ds(1), ds(2), customer, "127.0.0.1"))
        Assert.Equal("Collector's Division", Db.Query("SELECT CEDiv FROM comCustomerMstr WHERE CustomerID = @p0", New Guid(customer)).Rows(0)(0))
        Dim account = Db.Query("SELECT CE_DIVISION, LST_VALID_UPTO FROM SndAccounts WHERE ACC_ID = @p0", accId).Rows(0)
        Assert.Equal("Collector's Division", account("CE_DIVISION"))
        Assert.Equal(#1/15/2026#, account("LST_VALID_UPTO"))
    End Sub

    <Fact>
    Public Sub OpensTheAccountAtANewDepotWhenTheExciseDivisionHasAQuote()
        NewSndLocation()
        Dim ds = Screen("Quill Stores", "", "Pune")
        Dim accId = New dsCustomer().InsertData(ds(0), ds(1), ds(2), "127.0.0.1").Split(" "c)(2)
        Dim customer = Db.Query("SELECT CustomerID FROM comCustomerLoc WHERE SND_ACC_ID = @p0", accId).Rows(0)(0).ToString()
        Dim second = New MastersCustomerTests()
        second.NewSndLocation()
        ds = second.Screen("Quill Stores", "", "Nagpur")
        ' The quoted division goes with the screen of the second depot.
        ds(2).Tables(second.loc).Rows(0)("CE_DIVISION") = "Collector's Division"
        Assert.Equal("Customer Code  Updated.", New dsCustomer().UpdateData(ds(0), ds(1), ds(2), customer, "127.0.0.1"))
        Dim opened = Db.Query("SELECT SND_ACC_ID, CEDiv FROM comCustomerLoc WHERE CustomerID = @p0 AND SND_ACC_ID <> @p1", New Guid(customer), accId).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Collector's Division", opened("CEDiv"))
        Dim account = Db.Query("SELECT CE_DIVISION, LST_VALID_UPTO FROM SndAccounts WHERE ACC_ID = @p0", opened("SND_ACC_ID")).Rows(0)
        Assert.Equal("Collector's Division", account("CE_DIVISION"))
        ' The new account's LST_VALID_UPTO comes from the screen's default validity text.
        Assert.Equal(#12/31/2025#, account("LST_VALID_UPTO"))
    End Sub

    <Fact>
    Public Sub ACustomerAtAnUnknownDepotIsNotSaved()
        ' Only the SND location exists, with no location master row, so the depot is unknown to
        ' the save.
        Db.Execute("INSERT INTO SndHoLocation (COM_ID, LOC_ID, LOC_NAME) VALUES (@p0, @p1, 'Depot')", com, loc)
        Dim ds = Screen("Qwerty Traders", "", "Pune")
        ' The save is expected to throw ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() New dsCustomer().InsertData(ds(0), ds(1), ds(2), "127.0.0.1"))
        Assert.Empty(Db.Query("SELECT * FROM faChartOfAccounts WHERE AccountName = 'Qwerty Traders'").Rows)
        ' No account and no audit row survive the failed save, so it must leave nothing behind.
        Assert.Empty(Db.Query("SELECT * FROM SndAudit WHERE LOC_ID = @p0", loc).Rows)
    End Sub

    <Fact>
    Public Sub ListsTheDepotsTeamsAndBanks()
        NewSndLocation()
        Db.Execute("INSERT INTO SndTransporter (LOC_ID, TRANSPORTER_ID, TRANSPORTER_NAME) VALUES (@p0, 'T1', 'Trucks')", loc)
        Db.Execute("INSERT INTO SndCashBank (LOC_ID, COM_ID, CASHBANK, BANKNAME, BankAccount) VALUES (@p0, @p1, 'B', 'Bank', '123')", loc, com)
        ' The parameter names the attribute 'REG', and territories are listed from marketing
        ' analysis rows of that attribute.
        Db.Execute("INSERT INTO SndIBISParameter (COM_ID, LOB_ID, LOC_ID, PARAM_ID, PARAM_VALUE) VALUES (@p0, @p1, 'HDOF', 'gstrLastRegionAttribute', 'REG')", com, lob)
        Db.Execute("INSERT INTO SndHoMarketingAnalysis (COM_ID, LOB_ID, MKTH_ANAL_ID, MKTH_ATTB_ID, MKTH_ANAL_NAME, IS_ACTIVE) VALUES (@p0, @p1, 'M1', 'REG', 'West', 'Y')", com, lob)
        Dim locations = New dsCustomer().FillLocationDetails(com, loc, lob)
        Assert.Equal("Trucks", locations.Tables("Transporter").Rows.Cast(Of DataRow).Single()("TRANSPORTER_NAME"))
        ' The bank book label joins bank name and account number with a hyphen.
        Assert.Equal("Bank-123", locations.Tables("BankBook").Rows.Cast(Of DataRow).Single()("BANKBOOK"))
        Assert.Equal(loc, locations.Tables("Location").Rows.Cast(Of DataRow).Single()("LOC_ID"))
        Dim teams = New dsCustomer().FillTeamDetails(com, loc, lob)
        Assert.Equal("West", teams.Tables("Territory").Rows.Cast(Of DataRow).Single()("MKTH_ANAL_NAME"))
        Assert.Equal("Pharma", teams.Tables("Team").Rows.Cast(Of DataRow).Single()("LOB_NAME"))
        ' The helper turns day-first text into a single-quoted month-first date for SQL text.
        Assert.Equal("'12/25/2024'", New dsCustomer().DateInDBFormatFromDDMMYYYY("25/12/2024"))
        ' The empty input mask gives " NULL " with surrounding spaces, so it can be spliced
        ' straight into a statement.
        Assert.Equal(" NULL ", New dsCustomer().DateInDBFormatFromDDMMYYYY("__/__/____"))
    End Sub
End Class

<Collection("Database")>
Public Class MastersProductTests
    ''' <summary>
    ''' Id of the product type this file's numbering test passes for a new product.
    ''' </summary>
    Private Const Promotional As String = "B4BBD4DB-FF20-4370-A68E-5F9E728B08A8"
    Private ReadOnly company As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Field initializers run for each test instance, so every test gets its own company, group,
    ''' class, unit and LOB.
    ''' </summary>
    Private ReadOnly group As Guid = MastersRows.NewProductGroup(company)
    Private ReadOnly productClass As Guid = Guid.NewGuid()
    Private ReadOnly unit As Guid = Guid.NewGuid()
    Private ReadOnly lob As Guid = Guid.NewGuid()

    Public Sub New()
        ' The constructor adds the class under this group, a unit code under a fixed CodeTypeID,
        ' and a LOB of this company. The product rows reference all three.
        Db.Execute("INSERT INTO ProductClass (ProductClassID, Code, Name, ProductGroupID) VALUES (@p0, 'PC', @p1, @p2)", productClass, "Class " & productClass.ToString(), group)
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) VALUES (@p0, 'KG', 'Kilogram', '6D16B89E-0A36-11D6-B36B-0050BA899FDD')", unit)
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBCODE, LOBNAME, ISCOMPANYLOB, CompanyID) VALUES (@p0, 'PH', 'Pharma', 'N', @p1)", lob, company)
    End Sub

    Private Shared Function Table(ds As DataSet, name As String, columns As String(), ParamArray rows As Object()()) As DataTable
        Dim result = ds.Tables.Add(name)
        For Each column In columns
            ' Columns starting "Is" and BagSize are typed Object so booleans and the decimal bag
            ' size keep their types, and all others are strings.
            result.Columns.Add(column, If(column.StartsWith("Is") OrElse column = "BagSize", GetType(Object), GetType(String)))
        Next
        For Each row In rows
            result.Rows.Add(row)
        Next
        Return result
    End Function

    Private Shared ReadOnly ProductColumns As String() = {"Code", "Name", "ProductClassID", "ProductTypeID", "UnitID", "Price", "Specification", "ShelfLifeInMonths", "IsContractorProduct",
        "POUOMId", "StoreUOMId", "ConvFactor", "IsActive", "SND_PROD_ID", "PYCNumber", "BatchPrefix", "LobID", "OldCode", "SecUnitID", "Formula", "CompanyID",
        "PurchaseMaxTolerance", "PurchaseMinTolerance", "RetestDays", "SamplingQuantity", "RoundOffValue", "UpperCoverNorm", "LowerCoverNorm", "IsArRequired", "IsStandardRequired", "BagSize"}

    Private Function ProductRow(code As String, name As String, type As String, active As Boolean) As Object()
        ' The values line up with ProductColumns one to one, 31 in all. Changing one list without
        ' the other shifts every later column.
        Return {code, name, productClass.ToString(), type, unit.ToString(), "12.5", "Spec", "24", False, unit.ToString(), unit.ToString(), "1", active, "", "", "B", lob.ToString(), "OLD1", unit.ToString(),
            "Null", company.ToString(), "5", "2", "30", "1", "", "", "", True, False, 25D}
    End Function

    Private Function NewScreen(code As String, name As String, type As String, standard As Guid, Optional details As Details = Nothing) As DataSet
        ' q wraps a Guid in single quotes. Detail grids carry ready-quoted SQL literals, which the
        ' product save is expected to splice in as they are.
        Dim q = Function(id As Guid) "'" & id.ToString() & "'"
        Dim ds As New DataSet
        Table(ds, "Product", ProductColumns, ProductRow(code, name, type, True))
        ' Without details, every grid is empty except the standard, which always holds one quoted
        ' row.
        If details Is Nothing Then
            Table(ds, "ProductPack", {"Productid", "PackSize"})
            Table(ds, "ProductQCParameter", {"ParameterID", "BaseValue"})
            Table(ds, "ProductStandard", {"StandardID", "Name"}, {q(standard), "'IP grade'"})
            Table(ds, "Vendor", {"VendorID", "VendorItemCode", "VendorItemName"})
            Table(ds, "ProductPlant", {"PlantID", "BatchSize", "BatchUnit", "Yield"})
            Table(ds, "CoverNorm", {"LocationID", "CoverNorm"})
        Else
            Table(ds, "ProductPack", {"Productid", "PackSize"}, {q(details.Pack), "10"})
            Table(ds, "ProductQCParameter", {"ParameterID", "BaseValue"}, {details.Parameter.ToString(), "99.5"})
            Table(ds, "ProductStandard", {"StandardID", "Name"}, {q(standard), "'IP grade'"})
            Table(ds, "Vendor", {"VendorID", "VendorItemCode", "VendorItemName"}, {q(details.Vendor), "'V-1'", "'Vendor item'"})
            Table(ds, "ProductPlant", {"PlantID", "BatchSize", "BatchUnit", "Yield"}, {q(details.Plant), "500", "'KG'", "98"})
            Table(ds, "CoverNorm", {"LocationID", "CoverNorm"}, {q(details.Location), "3"})
        End If
        Return ds
    End Function

    ''' <summary>The rows a product's detail grids point at.</summary>
    Private Class Details
        ''' <summary>
        ''' Pack is a product of an unrelated company, used as the pack item. The other ids are
        ''' written by the constructor below.
        ''' </summary>
        Public ReadOnly Pack As Guid = MastersRows.NewProduct(Guid.NewGuid())
        Public ReadOnly Parameter As Guid = Guid.NewGuid()
        Public ReadOnly Vendor As Guid = Guid.NewGuid()
        Public ReadOnly Plant As Guid = Guid.NewGuid()
        Public ReadOnly Location As Guid = Guid.NewGuid()

        Public Sub New()
            Db.Execute("INSERT INTO Parameter (ParameterID, Code, Name) VALUES (@p0, 'AS', 'Assay')", Parameter)
            Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierCode, SupplierName, Approved) VALUES (@p0, 'S1', 'Supplier', 'Y')", Vendor)
            Db.Execute("INSERT INTO Plant (PlantID, Code, Name) VALUES (@p0, 'P1', 'Plant one')", Plant)
            Db.Execute("INSERT INTO comLocMstr (LocationID, Code, Name, LocName) VALUES (@p0, 'W1', 'Warehouse', 'Warehouse')", Location)
        End Sub
    End Class

    Private Function NewStandard() As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO Code (CodeID, Code, Name) VALUES (@p0, 'IP', 'Indian Pharmacopoeia')", id)
        Return id
    End Function

    Private Function Insert(code As String, name As String, Optional details As Details = Nothing) As Guid
        ' InsertProduct returns the saved product's code, and the id is then looked up by that
        ' code.
        Dim saved = New dsProduct().InsertProduct(NewScreen(code, name, MastersRows.NewProductType().ToString(), NewStandard(), details), "L", Guid.NewGuid().ToString(), "C", "2024", "tester", #4/1/2024#)
        Return CType(Db.Query("SELECT ProductID FROM Product WHERE Code = @p0", saved).Rows(0)(0), Guid)
    End Function

    <Fact>
    Public Sub AddsProductWithMaterialAndStandardThenOpensIt()
        Dim code = MastersRows.Code()
        Dim details As New Details
        Dim id = Insert(code, "Paracetamol " & code, details)
        Dim ds = New dsProduct().GetProduct("", id.ToString())
        Assert.Equal(10D, CDec(ds.Tables("ProductPack").Rows.Cast(Of DataRow).Single()("Packsize")))
        Assert.Equal(99.5D, CDec(ds.Tables("productQcParameter").Rows.Cast(Of DataRow).Single()("baseValue")))
        Assert.Equal("Vendor item", ds.Tables("Vendor").Rows.Cast(Of DataRow).Single()("VendorItemName"))
        Assert.Equal("Plant one", ds.Tables("ProductPlant").Rows.Cast(Of DataRow).Single()("Name"))
        Assert.Equal(3D, CDec(ds.Tables("CoverNorm").Select("ProductID = '" & id.ToString() & "'").Single()("CoverNorm")))
        Dim product = ds.Tables("Product").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Paracetamol " & code, product("name"))
        Assert.Equal("Kilogram", product("CodeTypeName"))
        Assert.Equal("Pharma", product("LobName"))
        Assert.Equal(30, CInt(product("RetestDays")))
        Assert.True(CBool(product("IsArRequired")))
        Assert.Equal("IP grade", ds.Tables("ProductStandard").Rows.Cast(Of DataRow).Single()("UserStdName"))
        Assert.Single(New dsProduct().OpenProduct("Product.Code = '" & code & "'", "").Tables("Product").Rows)
        Assert.Single(New dsProduct().GetUniqueProduct("Code = '" & code & "'").Tables("Product").Rows)
        ' A name held by this product counts as not unique when checked for a different code.
        Assert.False(New dsProduct().IsUniqueProductName("Paracetamol " & code, "OTHER"))
        ' The name counts as unique when checked for the product's own code, so the product itself
        ' is excluded.
        Assert.True(New dsProduct().IsUniqueProductName("Paracetamol " & code, code))
        Assert.Single(New dsProduct().FillProductClass(group.ToString()).Tables("ProductClass1").Rows)
        Assert.Equal("Pharma", New dsProduct().getnewProductDetails(code).Rows(0)("LOB"))
    End Sub

    <Fact>
    Public Sub AFailingDetailRowSavesNothing()
        Dim code = MastersRows.Code()
        Dim ds = NewScreen(code, "Broken " & code, MastersRows.NewProductType().ToString(), NewStandard())
        ' An invalid standard literal makes the detail insert fail after the product row would
        ' have been written.
        ds.Tables("ProductStandard").Rows(0)("StandardID") = "'not a guid'"
        Assert.Throws(Of ApplicationException)(Function() New dsProduct().InsertProduct(ds, "L", "", "C", "2024", "tester", #4/1/2024#))
        ' The product row must not survive, so the header and its details are saved all or
        ' nothing.
        Assert.Empty(Db.Query("SELECT * FROM Product WHERE Code = @p0", code).Rows)
    End Sub

    <Fact>
    Public Sub SkipsTheBlankRowThatEndsEachGrid()
        Dim code = MastersRows.Code()
        Dim ds = NewScreen(code, "Cetirizine " & code, MastersRows.NewProductType().ToString(), NewStandard(), New Details)
        ' Skip(1) passes over the Product table, which was added first. Every detail grid gets a
        ' trailing row of empty strings.
        For Each grid In ds.Tables.Cast(Of DataTable).Skip(1)
            grid.Rows.Add(grid.Columns.Cast(Of DataColumn).Select(Function(c) CObj("")).ToArray())
        Next
        Dim id = Db.Query("SELECT ProductID FROM Product WHERE Code = @p0", New dsProduct().InsertProduct(ds, "L", "", "C", "2024", "tester", #4/1/2024#)).Rows(0)(0)
        ' Six grids with one real row each should give 6. Any blank row saved would raise the
        ' count.
        Assert.Equal(6, CInt(Db.Query("SELECT (SELECT COUNT(*) FROM ProductPack WHERE SemiProductID = @p0) + (SELECT COUNT(*) FROM ProductQCParameter WHERE ProductID = @p0) + (SELECT COUNT(*) FROM ProductStandard WHERE ProductID = @p0)" &
            " + (SELECT COUNT(*) FROM ProductVendor WHERE ProductID = @p0) + (SELECT COUNT(*) FROM ProductPlant WHERE SemiProductID = @p0) + (SELECT COUNT(*) FROM ProductLocCN WHERE ProductID = @p0)", id).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub NumbersANewPromotionalProductAndGivesItABatch()
        ' getProductCode("") returns the next free code, and saving with the code "NEW" is
        ' expected to take it.
        Dim first = New dsProduct().getProductCode("")
        Dim saved = New dsProduct().InsertProduct(NewScreen("NEW", "Sample pack " & MastersRows.Code(), Promotional, NewStandard()), "L", "", "C", "2024", "tester", #4/1/2024#)
        Assert.Equal(first, saved)
        ' The next code is "X" plus the old number plus one, padded to five digits. For example,
        ' X00041 would be followed by X00042.
        Assert.Equal("X" & (CInt(first.Substring(1)) + 1).ToString("00000"), New dsProduct().getProductCode(""))
        Dim batch = Db.Query("SELECT b.BatchID, b.Rate FROM ProductBatch b INNER JOIN Product p ON p.ProductID = b.ProductID WHERE p.Code = @p0", saved).Rows.Cast(Of DataRow).Single()
        Assert.Equal("N/A", batch("BatchID"))
        ' The new product also gets a batch 'N/A', with its rate taken from the product price of
        ' 12.5.
        Assert.Equal(12.5D, CDec(batch("Rate")))
    End Sub

    <Fact>
    Public Sub EditsProductWithItsDetailsAndDeactivatesIt()
        Dim code = MastersRows.Code(), details As New Details
        Dim id = Insert(code, "Ibuprofen " & code, details)
        Dim opened = New dsProduct().GetProduct("", id.ToString())
        Dim q = Function(table As String, column As String) "'" & CStr(opened.Tables(table).Rows(0)(column)) & "'"
        Dim cover = opened.Tables("CoverNorm").Select("ProductID = '" & id.ToString() & "'").Single()
        Dim ds As New DataSet
        Dim row = ProductRow(code, "Ibuprofen " & code, Db.Query("SELECT ProductTypeID FROM Product WHERE ProductID = @p0", id).Rows(0)(0).ToString(), False)
        ' RetestDays is changed in the row, and the edit must store it in ProductMaterial.
        row(Array.IndexOf(ProductColumns, "RetestDays")) = "45"
        Table(ds, "Product", ProductColumns, row)
        Table(ds, "ProductPack", {"ProductPackID", "Productid", "PackSize"}, {q("ProductPack", "ProductPackID"), q("ProductPack", "ProductID"), "20"})
        Table(ds, "ProductQCParameter", {"ParameterID", "BaseValue"}, {details.Parameter.ToString(), "98"})
        ' The first standard row edits the stored one, and the second brings a further standard.
        ' After the update both are expected, under their new names.
        Table(ds, "ProductStandard", {"ProductStandardID", "StandardID", "Name"}, {q("ProductStandard", "ProductStandardID"), q("ProductStandard", "StandardID"), "'USP grade'"},
              {"00000000-0000-0000-0000-000000000000", "'" & NewStandard().ToString() & "'", "'BP grade'"})
        Table(ds, "ProductVendor", {"ProductVendorID", "VendorID", "VendorItemCode", "VendorItemName"})
        Table(ds, "ProductPlant", {"PlantProductID", "PlantID", "BatchSize", "BatchUnit", "Yield"}, {q("ProductPlant", "PlantProductID"), q("ProductPlant", "Plantid"), "750", "'KG'", "97"})
        Table(ds, "CoverNorm", {"LocationCNID", "LocationID", "CoverNorm"}, {"'" & CStr(cover("LocationCNID")) & "'", "'" & CStr(cover("LocationID")) & "'", "4"})
        ' The vendor grid is empty, and the removal statement is passed in as text ending with
        ' '^'. Afterwards no vendor is expected.
        Dim removeVendor = "DELETE FROM ProductVendor WHERE ProductID = '" & id.ToString() & "'^"
        Assert.Equal("DATA of Product Code " & code & " Successfully Updated...",
                     New dsProduct().UpdateProduct(ds, removeVendor, #4/2/2024#, id.ToString(), CStr(opened.Tables("Product").Rows(0)("ProductMaterialID")), "L", "", "C", "2024", "tester"))
        Dim saved = Db.Query("SELECT p.Name, p.IsActive, m.RetestDays FROM Product p INNER JOIN ProductMaterial m ON m.ProductID = p.ProductID WHERE p.ProductID = @p0", id).Rows.Cast(Of DataRow).Single()
        ' Saving with IsActive False prefixes the name with "Deactivate-".
        Assert.Equal("Deactivate-Ibuprofen " & code, saved("Name"))
        Assert.False(CBool(saved("IsActive")))
        Assert.Equal(45, CInt(saved("RetestDays")))
        Dim reopened = New dsProduct().GetProduct("", id.ToString())
        Assert.Equal({"BP grade", "USP grade"}, reopened.Tables("ProductStandard").AsEnumerable().Select(Function(r) CStr(r("UserStdName"))).OrderBy(Function(n) n))
        Assert.Equal(20D, CDec(reopened.Tables("ProductPack").Rows.Cast(Of DataRow).Single()("Packsize")))
        Assert.Equal(98D, CDec(reopened.Tables("productQcParameter").Rows.Cast(Of DataRow).Single()("baseValue")))
        Assert.Equal(750D, CDec(reopened.Tables("ProductPlant").Rows.Cast(Of DataRow).Single()("BatchSize")))
        Assert.Equal(4D, CDec(reopened.Tables("CoverNorm").Select("ProductID = '" & id.ToString() & "'").Single()("CoverNorm")))
        Assert.Empty(reopened.Tables("Vendor").Rows)
    End Sub

    <Fact>
    Public Sub DeletesProductWithItsDetails()
        Dim id = Insert(MastersRows.Code(), "Aspirin")
        ' DeleteProduct reports success with the text "True".
        Assert.Equal("True", New dsProduct().DeleteProduct(id.ToString()))
        Assert.Equal(0, CInt(Db.Query("SELECT (SELECT COUNT(*) FROM Product WHERE ProductID = @p0) + (SELECT COUNT(*) FROM ProductStandard WHERE ProductID = @p0) + (SELECT COUNT(*) FROM ProductMaterial WHERE ProductID = @p0)", id).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub LoadsTheProductScreenLists()
        ' The pack product gets a fixed type id, which the pack list is expected to pick up.
        Dim pack = MastersRows.NewProduct(company, New Guid("50CCFEEB-EDBE-11D7-8C65-0008A141D63A"), "Pack " & company.ToString())
        Dim ds = New dsProduct().GetProductGroup()
        Assert.Single(ds.Tables("ProductGroup").Select("ProductGroupID = '" & group.ToString() & "' OR ProductGroupID = '" & group.ToString().ToUpper() & "'"))
        Assert.Single(ds.Tables("ProductUOM").Select("CodeID = '" & unit.ToString() & "' OR CodeID = '" & unit.ToString().ToUpper() & "'"))
        ' Pack names come back with three spaces and "{FG}" appended.
        Assert.Equal("Pack " & company.ToString() & "   {FG}", ds.Tables("ProductPack").Select("ProductID = '" & pack.ToString() & "' OR ProductID = '" & pack.ToString().ToUpper() & "'").Single()("Name"))
        Assert.NotNull(ds.Tables("productQcParameter"))
        Assert.NotNull(ds.Tables("ProductParameter"))
        Assert.Equal("Pharma", New dsProduct().fillLOB(company.ToString()).Tables("LOB").Rows.Cast(Of DataRow).Single()("LobName"))
    End Sub

    <Fact>
    Public Sub ReadsProductParameters()
        For Each pair In {"IsPromotional=Y", "IsSNDEntry=N"}
            ' Each parameter is deleted before being inserted, so exactly one row exists for it.
            Db.Execute("DELETE FROM comParameter WHERE ParamName = @p0", pair.Split("="c)(0))
            Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES (@p0, @p1)", pair.Split("="c)(0), pair.Split("="c)(1))
        Next
        Assert.Equal("Y", New dsProduct().getParam())
        Assert.Equal("N", New dsProduct().getIsSND())
    End Sub
End Class

<Collection("Database")>
Public Class MastersProductSndTests
    Private Shared ReadOnly Fields As String() = {"PRoductType", "Prod_id", "PROD_CODE", "PROD_NAME", "PROD_SHORT_NAME", "BATCH_ITEM", "UCP", "PROD_EXP_MONTH", "PROD_IDENTITY", "UOM", "BATCH_MASK",
        "SO_UOM", "SO_UNITS", "GRA_UOM", "GRA_UNITS", "WEIGHT", "VOLUME", "PROD_NEAR_EXP_MONTH", "RgaUOM", "RgaUnits", "PACKS_PER_CARTON", "CARTON_PER_SHIPPER", "STOCK_MARGIN", "COMBIPACK", "ISACTIVE"}

    Private Shared Function Screen(type As String, id As String, name As String, combi As String, attributes As String()(), components As String()()) As DataSet
        Dim ds As New DataSet
        Dim product = ds.Tables.Add("ProductSND")
        For Each field In Fields
            product.Columns.Add(field)
        Next
        product.Rows.Add(Fields.Select(Function(f) CObj(If(f = "PRoductType", type, If(f = "Prod_id", id, If(f = "PROD_NAME", name, If(f = "COMBIPACK", combi,
            If(f = "BATCH_ITEM", "N", If(f = "ISACTIVE", "Y", If(f.EndsWith("MONTH") OrElse f.ToUpper().EndsWith("UNITS") OrElse f = "WEIGHT" OrElse f = "VOLUME" OrElse f.StartsWith("PACKS") OrElse f.StartsWith("CARTON"), "3", Left(f, 5)))))))))).ToArray())
        Dim attribute = ds.Tables.Add("Attribute")
        attribute.Columns.Add("Prod_Anal_ID")
        attribute.Columns.Add("PROD_ATTB_ID")
        For Each pair In attributes
            ' Each attribute pair is analysis id then attribute id, matching the two columns'
            ' order.
            attribute.Rows.Add(pair)
        Next
        Dim combination = ds.Tables.Add("CombiProducts")
        For Each column In {"COMBI_PROD_ID", "QTY", "FREE_QTY"}
            combination.Columns.Add(column)
        Next
        For Each component In components
            combination.Rows.Add(component)
        Next
        Return ds
    End Function

    Private Shared Function NewAttribute() As String()
        ' The analysis id is a random seven-digit number. Numbers is declared further down but, as
        ' a shared field, is initialized before any shared method runs.
        Dim attribute = "A" & MastersRows.Code().Substring(0, 8), analysis = CStr(Numbers.Next(1000000, 9999999))
        Db.Execute("INSERT INTO SndIBISProductAttribute (PROD_ATTB_ID, PROD_ATTB_NAME) VALUES (@p0, 'Strength')", attribute)
        Db.Execute("INSERT INTO SndHoProductAnalysis (PROD_ANAL_ID, PROD_ATTB_ID, PROD_ANAL_NAME) VALUES (@p0, @p1, '500 mg')", analysis, attribute)
        ' The returned pair is analysis id then attribute id, the order Screen's attribute rows
        ' take.
        Return {analysis, attribute}
    End Function

    Private Shared ReadOnly Numbers As New Random()

    ''' <summary>A product of the SND catalog, its id zero-padded to 18 digits as SaveProductSND numbers them.</summary>
    Private Shared Function NewExportProduct(name As String, Optional combi As String = "N") As String
        ' A nine-digit random number padded with "D18" to 18 digits. For example, 123456789
        ' becomes "000000000123456789".
        Dim id = Numbers.Next(100000000, 999999999).ToString("D18")
        Db.Execute("INSERT INTO SndHoProduct (PROD_ID, PROD_CODE, PROD_NAME, COMPOSITE, BATCH_ITEM, ISCOMBI_PACK, ISACTIVE) VALUES (@p0, 'E', @p1, 'N', 'N', @p2, 'Y')", id, name, combi)
        Return id
    End Function

    <Fact>
    Public Sub SavesANewProductWithAttributesAndComponentsInTheSndCatalog()
        Dim attribute = NewAttribute()
        Dim component = New dsProduct().SaveProductSND(Screen("Finished goods", "", "Tablet", "N", {}, {}))
        Dim kit = New dsProduct().SaveProductSND(Screen("Finished goods", "", "Kit", "Y", {attribute}, {New String() {component, "2", "1"}}))
        ' New SND products are numbered with 18-digit ids.
        Assert.Equal(18, kit.Length)
        ' The kit, saved right after the component, gets the next id.
        Assert.Equal(CLng(component) + 1, CLng(kit))
        Assert.Equal({"Kit", "Y", "Y"}, Snd("SELECT PROD_NAME, ISCOMBI_PACK, ISACTIVE FROM SndHoProduct WHERE PROD_ID = @p0", kit).Rows(0).ItemArray)
        Assert.Equal(attribute(1), Snd("SELECT PROD_ATTB_ID FROM SndHoProductAttribute WHERE PROD_ID = @p0", kit).Rows(0)(0))
        Assert.Equal(2D, CDec(Snd("SELECT QTY FROM SndHoProductCombination WHERE PROD_ID = @p0 AND COMP_PROD_ID = @p1", kit, component).Rows(0)(0)))
        ' The kit is not found through Db, while the Snd queries above find it.
        Assert.Empty(Db.Query("SELECT * FROM SndHoProduct WHERE PROD_ID = @p0 AND PROD_NAME = 'Kit'", kit).Rows)

        Assert.Equal("PROD_", New dsProduct().GetSndData(kit, "Finished goods").Tables("SND").Rows.Cast(Of DataRow).Single()("ProdCode"))
        Dim company = Guid.NewGuid(), productClass = Guid.NewGuid()
        Db.Execute("INSERT INTO ProductClass (ProductClassID, Code, Name, ProductGroupID) VALUES (@p0, 'PC', 'Class', @p1)", productClass, MastersRows.NewProductGroup(company))
        Dim product = MastersRows.NewProduct(company, New Guid("50CCFEEB-EDBE-11D7-8C65-0008A141D63A"))
        Db.Execute("UPDATE Product SET SND_PROD_ID = @p0, ProductClassID = @p1 WHERE ProductID = @p2", kit, productClass, product)
        ' The product points at the kit through SND_PROD_ID. GetProduct then exposes its
        ' PACKS_PER_CARTON value of 3 as PacksPerCarton.
        Assert.Equal(3, CInt(New dsProduct().GetProduct("", product.ToString()).Tables("SND").Rows.Cast(Of DataRow).Single()("PacksPerCarton")))
    End Sub

    <Fact>
    Public Sub EditsAnExportProductAndReadsItsAttributesAndComponents()
        Dim first = NewAttribute(), second = NewAttribute()
        Dim component = NewExportProduct("Tablet"), kit = NewExportProduct("Kit", "Y")
        MastersRows.NewProduct(Guid.NewGuid(), name:="Tablet " & component)
        Db.Execute("UPDATE Product SET SND_PROD_ID = @p0 WHERE Name = @p1", component, "Tablet " & component)
        ' The attribute row with a blank analysis id is expected to be skipped. The next check
        ' sees a single attribute.
        Assert.Equal("Product Updated Successfully", New dsProduct().UpdateDataSND(Screen("Export goods", kit, "Kit of two", "Y", {first, New String() {"", "X"}}, {New String() {component, "2", "1"}})))
        Assert.Equal("Kit of two", Db.Query("SELECT PROD_NAME FROM SndHoProduct WHERE PROD_ID = @p0", kit).Rows(0)(0))
        Assert.Equal("500 mg", New dsProduct().GetAttributes(kit).Tables("Attributes").Rows.Cast(Of DataRow).Single()("PROD_ANAL_NAME"))
        Assert.Single(New dsProduct().OpenAttributes(kit).Tables(0).Rows)
        Dim part = New dsProduct().GetProdCombination(kit).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Tablet", part("ProdName"))
        Assert.Equal(2D, CDec(part("Qty")))
        Assert.Single(New dsProduct().OpenProductAnalysis(first(1)).Tables(0).Rows)
        Assert.Single(New dsProduct().FillAttributeSave().Tables(0).Select("PROD_ATTB_ID = '" & first(1) & "'"))
        Dim combis = New dsProduct().fillCombiProduct().Tables(0)
        Assert.Single(combis.Select("PROD_ID = '" & component & "'"))
        ' The combination list offers the component but not the kit, which is itself a combi pack.
        Assert.Empty(combis.Select("PROD_ID = '" & kit & "'"))

        ' Saving with an existing id returns that id and replaces the attributes with the second
        ' one.
        Assert.Equal(kit, New dsProduct().SaveProductSND(Screen("Export goods", kit, "Kit of three", "Y", {second}, {})))
        Assert.Equal("Kit of three", Db.Query("SELECT PROD_NAME FROM SndHoProduct WHERE PROD_ID = @p0", kit).Rows(0)(0))
        Assert.Equal({second(1)}, Db.Query("SELECT PROD_ATTB_ID FROM SndHoProductAttribute WHERE PROD_ID = @p0", kit).AsEnumerable().Select(Function(r) CStr(r(0))))
        ' An empty component grid leaves the kit with no combination rows.
        Assert.Empty(Db.Query("SELECT * FROM SndHoProductCombination WHERE PROD_ID = @p0", kit).Rows)
    End Sub
End Class
