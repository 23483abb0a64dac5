Imports garsaLor

''' <summary>Rows the purchase tests share: masters, documents and the data sets the screens pass.</summary>
Public MustInherit Class PurchaseRows
    ''' <summary>
    ''' Ids are GUID text in upper case, so every id a test makes compares equal to values it reads
    ''' back and upper-cases, as TypeOf_ and many queries below do with ToUpper.
    ''' </summary>
    Public Shared Function NewId() As String
        Return Guid.NewGuid().ToString().ToUpper()
    End Function

    ''' <summary>
    ''' Wraps an id in single quotes. The screen data sets that carry the text "Null" for an empty
    ''' standard also carry their ids in this quoted form, while other tables take bare ids. The
    ''' tests quote or leave bare each id to match the table it goes into.
    ''' </summary>
    Public Shared Function Quoted(id As String) As String
        Return "'" & id & "'"
    End Function

    ''' <summary>A unit code, a product type and a product of that type; returns the product id.</summary>
    Public Shared Function NewProduct(Optional typeId As String = Nothing, Optional standardRequired As Boolean = False, Optional name As String = Nothing) As String
        ' Each call makes its own unit code and product id, so no two products share a unit row.
        Dim unit = NewId(), product = NewId()
        ' Without a typeId the product gets a product type of its own. The listing tests rely on
        ' this: filtering by TypeOf_(product) then yields exactly that product, and their Single()
        ' calls would fail if a second product shared the type.
        If typeId Is Nothing Then
            typeId = NewId()
            Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name) VALUES (@p0, 'RM', 'Raw material')", typeId)
        End If
        ' The unit is a Code row named Kilogram; the indent product combo is expected to show that
        ' name as UnitName.
        Db.Execute("INSERT INTO Code (CodeID, Code, Name) VALUES (@p0, 'KG', 'Kilogram')", unit)
        ' Every product has code P1 and price 10, so prices derived in tests start from 10. For
        ' example, an indent of 4 units is expected to carry an approval value of 40, and
        ' GetProductPrice is expected to return 10.0. The default name embeds the product id, so
        ' names never collide across tests.
        Db.Execute("INSERT INTO Product (ProductID, Code, Name, ProductTypeID, UnitID, Price) VALUES (@p0, 'P1', @p1, @p2, @p3, 10)",
                   product, If(name, "Product " & product), typeId, unit)
        ' The ProductMaterial row carries the standard-required flag. The isStandardRequired and
        ' GetIsStandardRequired tests switch it through standardRequired and expect True or False
        ' back.
        Db.Execute("INSERT INTO ProductMaterial (ProductMaterialID, ProductID, IsStandardRequired) VALUES (@p0, @p1, @p2)", NewId(), product, standardRequired)
        Return product
    End Function

    ''' <summary>
    ''' Reads the product's type id back and upper-cases it, so it compares equal to ids from NewId.
    ''' Indexing row 0 fails if the product does not exist.
    ''' </summary>
    Public Shared Function TypeOf_(product As String) As String
        Return Db.Query("SELECT ProductTypeID FROM Product WHERE ProductID = @p0", product).Rows(0)(0).ToString().ToUpper()
    End Function

    ''' <summary>
    ''' Returns the id of the Code row that names the standard, not the id of the ProductStandard
    ''' link row. The link row's id is made inline and not kept.
    ''' </summary>
    Public Shared Function NewStandard(product As String, name As String) As String
        Dim standard = NewId()
        Db.Execute("INSERT INTO Code (CodeID, Code, Name) VALUES (@p0, 'IP', @p1)", standard, name)
        Db.Execute("INSERT INTO ProductStandard (ProductStandardID, ProductID, StandardID) VALUES (@p0, @p1, @p2)", NewId(), product, standard)
        Return standard
    End Function

    ''' <summary>
    ''' Every supplier gets code S1, type RM and Approved 'Y', so suppliers can be told apart only
    ''' by id and name. The company argument is what the company-filtered vendor lists test against.
    ''' </summary>
    Public Shared Function NewSupplier(company As String, Optional name As String = "Supplier") As String
        Dim supplier = NewId()
        Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierCode, SupplierName, CompanyID, SupplierType, Approved) VALUES (@p0, 'S1', @p1, @p2, 'RM', 'Y')", supplier, name, company)
        Return supplier
    End Function

    ''' <summary>
    ''' Without a company the location belongs to a fresh, unrelated company id. Test classes whose
    ''' code under test joins locations to the test's company pass that company in.
    ''' </summary>
    Public Shared Function NewLocation(Optional company As String = Nothing) As String
        Dim location = NewId()
        Db.Execute("INSERT INTO comLocMstr (LocationID, Code, Name, LocName, CompanyID) VALUES (@p0, 'L1', 'Plant', 'Plant', @p1)", location, If(company, NewId()))
        Return location
    End Function

    ''' <summary>
    ''' Each document gets its own LOB, year and currency ids and an exchange rate of 1. The number
    ''' fills both DocumentNumber and the text UserDocumentNumber, so NewDocument(company, location,
    ''' "PO", 12) has user number "12". That is the prefix the amendment list is expected to show
    ''' before the document date.
    ''' </summary>
    Public Shared Function NewDocument(company As String, location As String, type As String, number As Integer, Optional documentDate As Date = #1/15/2024#) As String
        Dim document = NewId()
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, LOBID, YearID, DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber, CurrencyID, ExchangeRate) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, 1)", document, company, location, NewId(), NewId(), type, documentDate, number, number.ToString(), NewId())
        Return document
    End Function

    ''' <summary>A table whose named columns hold dates; the others hold text.</summary>
    Public Shared Function DatedTable(name As String, dates() As String, ParamArray columns() As String) As DataTable
        ' Table builds every column first. The types are set afterwards but before any row exists,
        ' because a DataColumn's DataType cannot be changed once the table holds data. A name in
        ' dates that is not among columns makes Columns(column) return Nothing, and the assignment
        ' then throws.
        Dim result = Table(name, columns)
        For Each column In dates
            result.Columns(column).DataType = GetType(Date)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the first column of the first row. When the query yields no row, indexing row 0
    ''' throws rather than returning Nothing, so a Scalar call also asserts that a row exists.
    ''' </summary>
    Public Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Return Db.Query(sql, values).Rows(0)(0)
    End Function
End Class

''' <summary>
''' xUnit runs the test classes of one collection one after another, never in parallel, so the
''' classes here that share the database under the name "Database" do not interleave. xUnit also
''' makes a new instance for each test, so the fields below give every test its own company and
''' location.
''' </summary>
<Collection("Database")>
Public Class PurchaseInquiryTests
    Inherits PurchaseRows
    ''' <summary>
    ''' The screen object under test is made fresh for each test along with the instance.
    ''' </summary>
    Private ReadOnly inquiry As New dsPurchaseInquiry
    ''' <summary>
    ''' NewLocation runs once per test and gets a location tied to an unrelated company. Inquiries
    ''' are filtered by both ids, so a test sees only its own documents. With no earlier document
    ''' under them, the first saved document is expected to get number 1.
    ''' </summary>
    Private ReadOnly company As String = NewId(), location As String = NewLocation()

    ''' <summary>
    ''' Builds the inquiry header as the screen sends it. The row gives 11 values for 13 columns, so
    ''' DocumentID and PurchaseInquiryID stay DBNull for a new inquiry; the edit test fills them
    ''' afterwards. LOB, year and currency are fresh ids on each call, and ReferenceNo is always
    ''' R-1.
    ''' </summary>
    Private Function Header(vendor As String, number As String, remarks As String) As DataTable
        Dim t = Table("Inquiry", "CompanyID", "LocationID", "LOBID", "YearID", "DocumentDate", "UserDocumentNumber", "CurrencyID", "ExchangeRate", "Remarks", "VendorID", "ReferenceNo", "DocumentID", "PurchaseInquiryID")
        t.Rows.Add(company, location, NewId(), NewId(), #2/1/2024#, number, NewId(), "1", remarks, vendor, "R-1")
        Return t
    End Function

    ''' <summary>
    ''' Saves an inquiry for one product through InsertInquiry, then reads it back through
    ''' OpenInquiry and returns its header row.
    ''' </summary>
    Private Function Insert(vendor As String, product As String, quantity As Decimal) As DataRow
        Dim data As New DataSet
        ' An empty document number is passed, so InsertInquiry has to assign the number itself.
        data.Tables.Add(Header(vendor, "", "First"))
        data.Tables.Add(Table("Products", "ProductID", "StandardID", "MinOrderQuantity"))
        ' The product id is quoted and StandardID is the text Null, matching how the inquiry
        ' screen fills its product grid. The quantity is formatted with the invariant culture, so
        ' 25D becomes "25" and 2.5D becomes "2.5" whatever the machine's decimal separator.
        data.Tables(1).Rows.Add(Quoted(product), "Null", quantity.ToString(Globalization.CultureInfo.InvariantCulture))
        ' Passes the header row's own YearID, so the year argument and the header agree.
        Dim year = data.Tables(0).Rows(0)("YearID")
        ' The expected message begins with a space and carries number 1; it holds only while this
        ' test's fresh company and location have no earlier inquiry.
        Assert.Equal(" Document No. 1 Inserted Successfully", inquiry.InsertInquiry(data, "L1", location, company, year, "admin", Date.Today, "N", #2/1/2024#, "True", "", "2024"))
        ' Single() requires exactly one inquiry for the vendor. Every test makes its own vendor,
        ' so one Insert per vendor keeps this true.
        Return inquiry.OpenInquiry(company, location, "", "PurchaseInquiry.VendorID = '" & vendor & "'").Tables("Inquiry").Rows.Cast(Of DataRow).Single()
    End Function

    <Fact>
    Public Sub ListsCompanyVendorsAndProductsOfAType()
        Dim vendor = NewSupplier(company, "Acme")
        ' A supplier of another company, which the company-filtered vendor list must leave out.
        NewSupplier(NewId(), "Other company")
        Dim product = NewProduct()
        ' FillCombo takes the company and a product type. Because NewProduct gave this product a
        ' type of its own, the product list is expected to hold exactly this product.
        Dim lists = inquiry.FillCombo(company, TypeOf_(product))
        ' The vendor list is expected to contain only this company's supplier, by name.
        Assert.Equal({"Acme"}, lists.Tables("Vendor").AsEnumerable().Select(Function(r) r("SupplierName").ToString()))
        Assert.Equal(product, lists.Tables("Product").Rows.Cast(Of DataRow).Single()("ProductID"))
    End Sub

    <Fact>
    Public Sub SavesInquiryWithItsProducts()
        Dim vendor = NewSupplier(company), product = NewProduct()
        Dim saved = Insert(vendor, product, 25D)
        ' A newly saved inquiry is expected to have status New. The remarks column is read under
        ' the name OpenInquiry gives it, InquiryReamrks.
        Assert.Equal("New", saved("Status"))
        Assert.Equal("First", saved("InquiryReamrks"))
        ' The number comes back as 1 even though the header passed an empty UserDocumentNumber.
        Assert.Equal(1, CInt(saved("UserDocumentNumber")))
        ' Reads the stored line directly to check what InsertInquiry wrote, independently of
        ' OpenInquiry.
        Dim line = Db.Query("SELECT ProductID, MinOrderQuantity, Status FROM PurchaseInquiryProduct WHERE PurchaseInquiryID = @p0", saved("InquiryID")).Rows.Cast(Of DataRow).Single()
        Assert.Equal(25D, CDec(line("MinOrderQuantity")))
        ' The stored product id is upper-cased before comparing with the upper-case id from NewId.
        Assert.Equal(product, line("ProductID").ToString().ToUpper())
        ' GetDocDate is expected to return the header's document date as the latest date for this
        ' company and location.
        Assert.Equal(#2/1/2024#, CDate(inquiry.GetDocDate(company, location).Tables(0).Rows(0)("DocumentDate")))
    End Sub

    <Fact>
    Public Sub EditsInquiryAndAddsProduct()
        Dim vendor = NewSupplier(company), product = NewProduct(), other = NewProduct()
        Dim saved = Insert(vendor, product, 5D)
        ' The id of the line InsertInquiry created. The edit below names it so that the existing
        ' line is updated rather than a second one added.
        Dim line = Scalar("SELECT PurchaseInquiryProductID FROM PurchaseInquiryProduct WHERE PurchaseInquiryID = @p0", saved("InquiryID")).ToString()
        Dim data As New DataSet
        ' A new header with document number 7 and changed remarks. Header makes fresh LOB and year
        ' ids, which the next loop replaces.
        data.Tables.Add(Header(vendor, "7", "Changed"))
        ' Copies the stored LOB, year and document ids onto the new header, so the update targets
        ' the saved document and not the fresh ids Header made.
        For Each column In {"LOBID", "YearID", "DocumentID"}
            data.Tables(0).Rows(0)(column) = saved(column)
        Next
        data.Tables(0).Rows(0)("PurchaseInquiryID") = saved("InquiryID")
        data.Tables.Add(Table("Products", "PurchaseInquiryProduct", "PurchaseInquiryID", "ProductID", "StandardID", "MinOrderQuantity"))
        ' The existing line keeps its own quoted id and quoted inquiry id, with its quantity
        ' raised from 5 to 8.
        data.Tables(1).Rows.Add(Quoted(line), Quoted(saved("InquiryID")), Quoted(product), "Null", "8")
        ' A second row adds the other product with quantity 3.
        data.Tables(1).Rows.Add("00000000-0000-0000-0000-000000000000", Quoted(saved("InquiryID")), Quoted(other), "Null", "3")
        ' UpdateInquiry is expected to report the header's number 7. The user "clerk" is expected
        ' to land in PreparedBy.
        Assert.Equal("Document No. 7 Updated Successfully", inquiry.UpdateInquiry(data, "L1", location, company, "", "clerk", Date.Today, "N", "", "2024", ""))
        Dim document = Db.Query("SELECT Remarks, UserDocumentNumber, PreparedBy FROM Document WHERE DocumentID = @p0", saved("DocumentID")).Rows(0)
        ' Remarks, number and preparer on the Document row all follow the edit.
        Assert.Equal({"Changed", "7", "clerk"}, {document(0), document(1), document(2)})
        ' Sorting by quantity makes the comparison independent of row order. The expected {3, 8}
        ' means exactly two lines: the old line changed in place plus the added one. A duplicated
        ' old line would add a row with 5 or 8.
        Dim quantities = Db.Query("SELECT MinOrderQuantity FROM PurchaseInquiryProduct WHERE PurchaseInquiryID = @p0 ORDER BY MinOrderQuantity", saved("InquiryID")).AsEnumerable().Select(Function(r) CDec(r(0)))
        Assert.Equal({3D, 8D}, quantities)
    End Sub

    <Fact>
    Public Sub ClosesInquiryAndItsProducts()
        Dim vendor = NewSupplier(company), product = NewProduct()
        Dim saved = Insert(vendor, product, 5D)
        Dim line = Scalar("SELECT PurchaseInquiryProductID FROM PurchaseInquiryProduct WHERE PurchaseInquiryID = @p0", saved("InquiryID")).ToString()
        Dim data As New DataSet
        ' Closing needs only the inquiry id in the header table and the product and line ids,
        ' quoted, in the products table.
        data.Tables.Add(Table("Inquiry", "PurchaseInquiryID"))
        data.Tables(0).Rows.Add(saved("InquiryID"))
        data.Tables.Add(Table("Products", "ProductID", "PurchaseInquiryProduct"))
        data.Tables(1).Rows.Add(Quoted(product), Quoted(line))
        ' The message is expected exactly, without a document number.
        Assert.Equal("Data Closed Successfully", inquiry.Doc_Status_Update(data, "L1", location, company, "", "admin", Date.Today, "N", "", "2024"))
        ' Both the inquiry header and the listed line are expected to end up Closed.
        Assert.Equal("Closed", Scalar("SELECT Status FROM PurchaseInquiry WHERE PurchaseInquiryID = @p0", saved("InquiryID")))
        Assert.Equal("Closed", Scalar("SELECT Status FROM PurchaseInquiryProduct WHERE PurchaseInquiryProductID = @p0", line))
    End Sub

    <Fact>
    Public Sub ReadsStandardsAndWhetherOneIsRequired()
        ' One product requires a standard and the other does not, so isStandardRequired is checked
        ' both ways.
        Dim product = NewProduct(standardRequired:=True), plain = NewProduct()
        ' The standard name embeds the product id, keeping names unique across runs.
        Dim standard = NewStandard(product, "IP grade " & product)
        Assert.True(inquiry.isStandardRequired(product))
        Assert.False(inquiry.isStandardRequired(plain))
        ' GetStandard's table is searched for the id NewStandard returned, and Single() requires
        ' exactly one match. A second matching row, or none, fails the test.
        Dim row = inquiry.GetStandard(product).Tables("Standard").Select("ProductStandardID = '" & standard & "'").Single()
        Assert.Equal(product, row("ProductID"))
    End Sub

    <Fact>
    Public Sub ReadsUserRightsForAForm()
        Dim user = NewId()
        ' A rights row for this location, company and a fresh user on the inquiry form, granting
        ' CanAdd.
        Db.Execute("INSERT INTO IBISRights (LOC_ID, COM_ID, USER_ID, FormName, CanAdd) VALUES (@p0, @p1, @p2, 'FRMPURCHASEINQUIRY', 'Y')", location, company, user)
        ' SetRightsLabels is expected to return that row in a table named ExsistInfo.
        Assert.Equal("Y", inquiry.SetRightsLabels("FRMPURCHASEINQUIRY", location, "", company, user).Tables("ExsistInfo").Rows.Cast(Of DataRow).Single()("CanAdd"))
        ' A counter row of type PQT holds the date GetDocDat is expected to return for this
        ' company and location.
        Db.Execute("INSERT INTO Counters (CounterID, CompanyID, LocationID, DocumentType, SerialNumber, DocumentDate) VALUES (@p0, @p1, @p2, 'PQT', 1, '2024-03-05')", NewId(), company, location)
        Assert.Equal(#3/5/2024#, CDate(inquiry.GetDocDat(company, location).Tables(0).Rows(0)("DocumentDate")))
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseIndentTests
    Inherits PurchaseRows
    ''' <summary>
    ''' The indent screen object, fresh for each test.
    ''' </summary>
    Private ReadOnly indent As New dsPurchaseIndent
    ''' <summary>
    ''' Each test has its own company and location, so indents of other tests stay out of OpenIndent
    ''' and the number 1 expected below stays valid.
    ''' </summary>
    Private ReadOnly company As String = NewId(), location As String = NewLocation()

    ''' <summary>Saves an indent for one product through InsertIndent and returns its Indent row from OpenIndent.</summary>
    Private Function Insert(product As String, quantity As Decimal, Optional level1 As Object = Nothing) As DataRow
        ' The header table carries cost-centre levels Level1 to Level4 besides the document
        ' fields.
        Dim data As New DataSet
        Dim header = Table("Indent", "CompanyID", "LocationID", "LOBID", "YearID", "DocumentDate", "UserDocumentNumber", "CurrencyID", "ExchangeRate", "Remarks", "Level1", "Level2", "Level3", "Level4")
        ' One year id fills both the header row and the year argument of InsertIndent.
        Dim year = NewId()
        ' If(level1, DBNull.Value) stores DBNull when no level is given, since a Nothing value
        ' would not mark the cell as null for the data set. Only OpensIndentWithItsProducts passes
        ' a level, G1.
        header.Rows.Add(company, location, NewId(), year, #3/1/2024#, "", NewId(), "1", "Urgent", If(level1, DBNull.Value), DBNull.Value, DBNull.Value, DBNull.Value)
        data.Tables.Add(header)
        Dim lines = Table("Products", "ProductID", "StandardID", "RequiredDate", "Quantity", "Remark")
        ' The product id here is bare and StandardID is DBNull, unlike the quoted form the indent
        ' edit uses.
        lines.Rows.Add(product, DBNull.Value, #3/20/2024#, quantity, "")
        data.Tables.Add(lines)
        ' The expected message has two spaces before the number. The final argument U1 is the
        ' value the next line looks up as Document.CreatedBy.
        Assert.Equal("Document No.  1 Inserted Successfully", indent.InsertIndent(data, "L1", location, company, year, "admin", Date.Today, "N", #3/1/2024#, "True", "", "2024", "U1"))
        ' Filters on the creator U1 and requires exactly one indent row from OpenIndent for this
        ' company and location.
        Return indent.OpenIndent(company, "Document.CreatedBy = 'U1'", location).Tables("Indent").Rows.Cast(Of DataRow).Single()
    End Function

    Private Function Line(saved As DataRow) As String
        ' The id of the indent's line, upper-cased. With several lines Scalar would return only
        ' the first, but every indent here has one.
        Return Scalar("SELECT PurchaseIndentProductID FROM PurchaseIndentProduct WHERE PurchaseIndentID = @p0", saved("IndentID")).ToString().ToUpper()
    End Function

    <Fact>
    Public Sub ListsProductTypesAndTheirProducts()
        ' The product requires a standard, so the combo row below is expected to show True in
        ' IsStandardRequired.
        Dim product = NewProduct(standardRequired:=True)
        Dim type = TypeOf_(product)
        ' GetData is expected to return the one product type and an empty GridData, since no
        ' indent exists yet for this company and location.
        Dim data = indent.GetData(company, location, type)
        Assert.Equal(type, data.Tables("ProductType").Rows.Cast(Of DataRow).Single()("ProductTypeID"))
        Assert.Equal(0, data.Tables("GridData").Rows.Count)
        Dim listed = indent.GetProductCombo(type).Tables("Product").Rows.Cast(Of DataRow).Single()
        ' The combo row joins the product to its unit, whose Code name NewProduct set to Kilogram.
        Assert.Equal({product, "Kilogram", "True"}, {listed("ProductID"), listed("UnitName"), listed("IsStandardRequired").ToString()})
        Assert.Equal(product, indent.GetProductInfo(type).Tables("ProductInfo").Rows.Cast(Of DataRow).Single()("ProductID"))
    End Sub

    <Fact>
    Public Sub SavesIndentForApproval()
        Dim product = NewProduct()
        Dim saved = Insert(product, 4D)
        ' A new indent is expected with status New and a ReferenceNo of "1", the same as its
        ' document number.
        Assert.Equal({"New", "1"}, {saved("IndentStatus").ToString(), saved("ReferenceNo").ToString()})
        ' The approval row's value is quantity times price: 4 units at the price 10 NewProduct
        ' gives every product makes 40.
        Assert.Equal(40D, CDec(Scalar("SELECT Doc_Value FROM Approvals WHERE DocumentID = @p0", saved("DocumentID"))))
        ' GetDocDate returns a Date directly, while GetDocDat below returns a data set holding the
        ' same date.
        Assert.Equal(#3/1/2024#, indent.GetDocDate(company, location))
        Assert.Equal(#3/1/2024#, CDate(indent.GetDocDat(company, location).Tables(0).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub OpensIndentWithItsProducts()
        Dim product = NewProduct()
        ' A standard named BP, which the opened indent is expected to show under PharmaGroupName.
        NewStandard(product, "BP")
        ' Level1 is G1, which the opened indent is expected to return as l1 in its CC table.
        Dim saved = Insert(product, 4D, "G1")
        ' The filter selects this one indent by id.
        Dim data = indent.OpenIndentOrder(company, "PurchaseIndent.PurchaseIndentID = '" & saved("IndentID").ToString() & "'", location)
        Assert.Equal(saved("DocumentID"), data.Tables("Indent").Rows.Cast(Of DataRow).Single()("DocumentID"))
        Dim detail = data.Tables("IndentDetails").Rows.Cast(Of DataRow).Single()
        ' The quantity is rounded to a whole-number string, so the comparison does not depend on
        ' how many decimals the column stores.
        Assert.Equal({product, "4"}, {detail("ProductID").ToString(), CDec(detail("Quantity")).ToString("0")})
        Assert.Equal("G1", data.Tables("CC").Rows.Cast(Of DataRow).Single()("l1"))
        Assert.Equal(product, data.Tables("Product").Rows.Cast(Of DataRow).Single()("ProductID"))
        Assert.Equal("BP", data.Tables("PharmaGroupName").Rows.Cast(Of DataRow).Single()("PharmaGroupName"))
    End Sub

    <Fact>
    Public Sub EditsIndentLinesAndAddsOne()
        Dim product = NewProduct(), other = NewProduct()
        Dim saved = Insert(product, 4D)
        Dim data As New DataSet
        ' The edit header lists columns in a different order from Insert's header, so the values
        ' are added in this order.
        Dim header = Table("Indent", "UserDocumentNumber", "DocumentDate", "Remarks", "CompanyID", "LocationID", "LOBID", "YearID", "DocumentID", "PurchaseIndentID", "Level1", "Level2", "Level3", "Level4")
        ' The Document's YearID is read directly, since the opened indent row is used only for
        ' LOB, document and indent ids. Level1 moves from nothing to G2.
        header.Rows.Add("9", #3/2/2024#, "Changed", company, location, saved("LOBID"), Scalar("SELECT YearID FROM Document WHERE DocumentID = @p0", saved("DocumentID")).ToString(),
                        saved("DocumentID"), saved("IndentID"), "G2", DBNull.Value, DBNull.Value, DBNull.Value)
        data.Tables.Add(header)
        Dim lines = Table("Products", "PurchaseIndentProductID", "PurchaseIndentID", "ProductID", "StandardID", "RequiredDate", "Quantity", "Remark")
        ' The existing line, its indent and its product are quoted and StandardID is the text
        ' Null, the form the edit screen sends. Its quantity goes from 4 to 6.
        lines.Rows.Add(Quoted(Line(saved)), Quoted(saved("IndentID")), Quoted(product), "Null", #4/1/2024#, "6", "")
        ' A second row adds the other product with quantity 2.
        lines.Rows.Add("00000000-0000-0000-0000-000000000000", Quoted(saved("IndentID")), Quoted(other), "Null", #4/1/2024#, "2", "Extra")
        data.Tables.Add(lines)
        ' UpdateIndent is expected to report number 9 from the header, again with two spaces
        ' before it.
        Assert.Equal("Document No.  9 Updated Successfully", indent.UpdateIndent(data, "L1", location, company, "", "admin", Date.Today, "N", "", "2024", ""))
        ' {2, 6} sorted means the old line was changed in place and one line added, with no
        ' duplicate.
        Assert.Equal({2D, 6D}, Db.Query("SELECT Quantity FROM PurchaseIndentProduct WHERE PurchaseIndentID = @p0 ORDER BY Quantity", saved("IndentID")).AsEnumerable().Select(Function(r) CDec(r(0))))
        ' The new cost-centre level is expected in the indent's L1 column.
        Assert.Equal("G2", Scalar("SELECT L1 FROM PurchaseIndent WHERE PurchaseIndentID = @p0", saved("IndentID")))
        Assert.Equal("Changed", Scalar("SELECT Remarks FROM Document WHERE DocumentID = @p0", saved("DocumentID")))
    End Sub

    ''' <summary>
    ''' Builds the data set both approving and closing read. The Indent table is left with no row,
    ''' yet both tests expect the indent header's status to change too.
    ''' </summary>
    Private Function Lines(saved As DataRow, product As String) As DataSet
        Dim data As New DataSet
        data.Tables.Add(Table("Indent", "PurchaseIndentID"))
        data.Tables.Add(Table("Products", "PurchaseIndentProductID", "ProductID", "PurchaseIndentID"))
        ' The line, product and indent ids are all quoted.
        data.Tables(1).Rows.Add(Quoted(Line(saved)), Quoted(product), Quoted(saved("IndentID")))
        Return data
    End Function

    <Fact>
    Public Sub ApprovesIndent()
        Dim product = NewProduct()
        Dim saved = Insert(product, 4D)
        ' ApproveIndent also takes the DocumentID as its last argument. The user passed, boss, is
        ' expected to become the Document's ApprovedBy.
        Assert.Equal("Document Approved Successfully", indent.ApproveIndent(Lines(saved, product), "L1", location, company, "", "boss", Date.Today, "N", "", "2024", saved("DocumentID")))
        ' Both the indent and every line of it are expected to show Approved.
        Assert.Equal("Approved", Scalar("SELECT Status FROM PurchaseIndent WHERE PurchaseIndentID = @p0", saved("IndentID")))
        Assert.Equal("Approved", Scalar("SELECT Status FROM PurchaseIndentProduct WHERE PurchaseIndentID = @p0", saved("IndentID")))
        Assert.Equal("boss", Scalar("SELECT ApprovedBy FROM Document WHERE DocumentID = @p0", saved("DocumentID")))
    End Sub

    <Fact>
    Public Sub ClosesIndent()
        Dim product = NewProduct()
        Dim saved = Insert(product, 4D)
        ' The close message has two spaces between Closed and Successfully.
        Assert.Equal("Document Closed  Successfully", indent.Doc_Status_Update(Lines(saved, product), "L1", location, company, "", "boss", Date.Today, "N", "", "2024"))
        Assert.Equal("Closed", Scalar("SELECT Status FROM PurchaseIndent WHERE PurchaseIndentID = @p0", saved("IndentID")))
        Assert.Equal("Closed", Scalar("SELECT Status FROM PurchaseIndentProduct WHERE PurchaseIndentID = @p0", saved("IndentID")))
    End Sub

    <Fact>
    Public Sub ReadsStandardsRightsAndRequirement()
        Dim product = NewProduct(standardRequired:=True)
        Dim standard = NewStandard(product, "USP")
        ' FillStandard's Standard table is expected to hold exactly this one row.
        Assert.Equal(standard, indent.FillStandard(product).Tables("Standard").Rows.Cast(Of DataRow).Single()("ProductStandardID"))
        Assert.True(indent.isStandardRequired(product))
        Assert.False(indent.isStandardRequired(NewProduct()))
        Dim user = NewId()
        ' A rights row denying edit on the indent form for a fresh user.
        Db.Execute("INSERT INTO IBISRights (LOC_ID, COM_ID, USER_ID, FormName, CanEdit) VALUES (@p0, @p1, @p2, 'FRMINDENT', 'N')", location, company, user)
        ' SetRightsLabels' first table is expected to hold exactly this user's row.
        Assert.Equal("N", indent.SetRightsLabels("FRMINDENT", location, "", company, user).Tables(0).Rows.Cast(Of DataRow).Single()("CanEdit"))
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseQuotationTests
    Inherits PurchaseRows
    Private ReadOnly quotation As New dsPurchaseQuotation
    Private ReadOnly company As String = NewId(), location As String = NewLocation()
    ''' <summary>
    ''' One vendor per test, made while the instance is built. Insert reads quotations back by this
    ''' vendor, so each test sees only its own.
    ''' </summary>
    Private ReadOnly vendor As String = NewSupplier(company, "Quoting vendor")

    ''' <summary>An inquiry of the vendor for one product, as the inquiry screen saves it; returns its id.</summary>
    Private Function NewInquiry(product As String) As String
        Dim inquiryId = NewId()
        ' The inquiry's document is typed INQ and numbered 3; FillProductCombo below is called
        ' with that same "3".
        Db.Execute("INSERT INTO PurchaseInquiry (PurchaseInquiryID, DocumentID, VendorID, Status) VALUES (@p0, @p1, @p2, 'New')", inquiryId, NewDocument(company, location, "INQ", 3), vendor)
        Db.Execute("INSERT INTO PurchaseInquiryProduct (PurchaseInquiryProductID, PurchaseInquiryID, ProductID, MinOrderQuantity, Status) VALUES (@p0, @p1, @p2, 5, 'New')", NewId(), inquiryId, product)
        Return inquiryId
    End Function

    Private Function NewCharge() As String
        Dim charge = NewId()
        ' A freight charge with basis V that adds to cost. It has no company or tax category, so
        ' only the charge id ties it to quotation lines.
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, Basis, IsAdd) VALUES (@p0, 'FRT', 'Freight', 'V', 1)", charge)
        Return charge
    End Function

    ''' <summary>
    ''' Builds the four tables the quotation screen sends: header, quoted product, delivery details
    ''' and charges. Quantity and landed total are passed as text so the edit test can reuse it with
    ''' other values.
    ''' </summary>
    Private Function Lines(product As String, inquiryId As String, charge As String, quantity As String, landed As String) As DataSet
        Dim data As New DataSet
        ' DocumentDate, ReferenceDate and ValidUptoDate are typed as dates; every other header
        ' column holds text.
        Dim header = DatedTable("Quotation", {"DocumentDate", "ReferenceDate", "ValidUptoDate"}, "CompanyID", "LocationID", "LOBID", "YearID", "UserDocumentNumber", "CurrencyID", "ExchangeRate",
                               "DocumentDate", "Remarks", "VendorID", "ReferenceNumber", "ReferenceDate", "PaymentTerms", "DeliveryInstructions", "SpecialInstructions", "FreeOnRoad", "ValidUptoDate")
        ' The header has an empty user document number and the fixed vendor reference V-77, which
        ' the saved quotation is expected to show as ReferenceNo.
        header.Rows.Add(company, location, NewId(), NewId(), "", NewId(), "1", #2/10/2024#, "", vendor, "V-77", #2/9/2024#, "30 days", "", "", "", #3/31/2024#)
        data.Tables.Add(header)
        data.Tables.Add(Table("QuotationProduct", "Productid", "QuotationProductID", "PurchaseInquiryID", "StandardID", "CurrencyID", "BasicPrice", "LandedCost"))
        ' An empty QuotationProductID marks the line for insertion; the edit test fills it to
        ' target the stored line. Basic price is 10.
        data.Tables(1).Rows.Add(product, "", inquiryId, "", NewId(), "10", landed)
        data.Tables.Add(Table("Details", "ProductID", "StandardID", "LeadTime", "Quantity", "FormID"))
        ' Lead time 7 days, with the given quantity and no tax form.
        data.Tables(2).Rows.Add(product, "", "7", quantity, "")
        data.Tables.Add(Table("Charges", "ProductID", "StandardID", "ChargeID", "Sr_no", "ChargePosition", "FormulaID", "ChargeValue", "ChargeOn", "Netvalue", "CalcChargeRate"))
        ' One charge row: rate 5 on 100 giving 5.
        data.Tables(3).Rows.Add(product, "", charge, "1", "1", "", "5", "100", "5", "5")
        Return data
    End Function

    Private Function Insert(product As String, inquiryId As String, charge As String) As DataSet
        ' Saves 100 units with a landed total of 1100, so the stored per-unit landed cost is
        ' expected to be 1100 / 100 = 11.
        Dim data = Lines(product, inquiryId, charge, "100", "1100")
        ' InsertData gets the header's own YearID. The expected number 1 relies on the fresh
        ' company and location of this test.
        Assert.Equal("Document Number 1 Inserted Successfully", quotation.InsertData(data, "L1", location, company, data.Tables(0).Rows(0)("YearID"), "buyer", Date.Today, "N", #2/10/2024#, "", "True", "2024", Nothing, ""))
        ' Reads the saved quotation back by vendor; the fixed vendor of this test keeps it unique.
        Return quotation.CheckUniqueRecord(company, location, "Quotation.VendorID = '" & vendor & "'")
    End Function

    <Fact>
    Public Sub ListsVendorsInquiriesAndProducts()
        Dim product = NewProduct()
        ' The product is marked active before the lists are read, as FillCombo and the later lists
        ' are expected to include it.
        Db.Execute("UPDATE Product SET IsActive = 1 WHERE ProductID = @p0", product)
        Dim inquiryId = NewInquiry(product)
        ' FillCombo is expected to list this company's supplier and the one product of the
        ' product's own type.
        Dim lists = quotation.FillCombo(company, TypeOf_(product))
        Assert.Equal("Quoting vendor", lists.Tables("Supplier").Rows.Cast(Of DataRow).Single()("SupplierName"))
        Assert.Equal(product, lists.Tables("Product").Rows.Cast(Of DataRow).Single()("ProductID"))
        ' The inquiry list is narrowed by product type, vendor, company and location.
        Assert.Equal(inquiryId, quotation.FillInquiryCombo(TypeOf_(product), vendor, company, location).Tables("Inquiry").Rows.Cast(Of DataRow).Single()("PurchaseInquiryID"))
        ' The third argument is the same number NewInquiry gave the inquiry's document. The
        ' product row is expected to carry the inquiry line's minimum quantity 5 as MinQty.
        Dim quoted = quotation.FillProductCombo("", inquiryId, "3").Tables("Product").Rows.Cast(Of DataRow).Single()
        Assert.Equal({product, "5"}, {quoted("ProductID").ToString(), CDec(quoted("MinQty")).ToString("0")})
        Dim standard = NewStandard(product, "EP")
        ' The standard is searched by id in FillStandardCombo's table, since other rows of the
        ' standard table may belong to other tests.
        Assert.Single(quotation.FillStandardCombo(product).Tables("Standard").Select("ProductStandardID = '" & standard & "'"))
    End Sub

    <Fact>
    Public Sub SavesQuotationAgainstInquiry()
        Dim product = NewProduct(), charge = NewCharge()
        Dim inquiryId = NewInquiry(product)
        Dim saved = Insert(product, inquiryId, charge).Tables("Quotation").Rows.Cast(Of DataRow).Single()
        ' The vendor reference from the header comes back as ReferenceNo, and the document number
        ' as 1.
        Assert.Equal({"V-77", "1"}, {saved("ReferenceNo").ToString(), saved("UserDocumentNumber").ToString()})
        ' Quoting against an inquiry is expected to move its line's status from New to Quotation.
        Assert.Equal("Quotation", Scalar("SELECT Status FROM PurchaseInquiryProduct WHERE PurchaseInquiryID = @p0", inquiryId))
        ' The quantity column is read under its stored name, Qauntity.
        Dim line = Db.Query("SELECT Qauntity, LeadTime, LandedCost, QuotationProductID FROM QuotationProduct WHERE QuotationId = @p0", saved("QuotationID")).Rows.Cast(Of DataRow).Single()
        ' Quantity 100 and lead time 7 are stored as sent. Landed cost is stored per unit: 1100 /
        ' 100 = 11.
        Assert.Equal({100D, 7D, 11D}, {CDec(line(0)), CDec(line(1)), CDec(line(2))})
        ' The charge is stored against the quotation line, keyed by the line id.
        Assert.Equal(charge, Scalar("SELECT PurchaseChargeID FROM QuotationProductCharge WHERE QuotationProductID = @p0", line(3)).ToString().ToUpper())
    End Sub

    <Fact>
    Public Sub OpensQuotationWithItsLinesAndCharges()
        Dim product = NewProduct(), charge = NewCharge()
        Dim saved = Insert(product, NewInquiry(product), charge).Tables("Quotation").Rows(0)
        ' OpenQuotation gets a fresh id in its fourth argument and the quotation id last, and is
        ' expected to return this one quotation.
        Dim data = quotation.OpenQuotation(company, location, "", NewId(), "", saved("QuotationID"))
        Assert.Equal(saved("QuotationID"), data.Tables("Quotation").Rows.Cast(Of DataRow).Single()("QuotationID"))
        Dim detail = data.Tables("Details").Rows.Cast(Of DataRow).Single()
        ' NetPrice is expected to show the landed total of 1100 sent at save, not the per-unit 11
        ' stored on the line.
        Assert.Equal({product, "1100"}, {detail("ProductID").ToString(), CDec(detail("NetPrice")).ToString("0")})
        Assert.Equal(charge, data.Tables("Charges").Rows.Cast(Of DataRow).Single()("ChargeID"))
    End Sub

    <Fact>
    Public Sub EditsQuotationLines()
        Dim product = NewProduct(), charge = NewCharge()
        Dim inquiryId = NewInquiry(product)
        ' The saved quotation supplies the ids the edit must target.
        Dim saved = Insert(product, inquiryId, charge).Tables("Quotation").Rows(0)
        ' The edited line sends 50 units with a landed total of 600.
        Dim data = Lines(product, inquiryId, charge, "50", "600")
        Dim header = data.Tables(0).Rows(0)
        ' Lines made fresh LOB and year ids; the stored ones are copied back so the update keeps
        ' the quotation's own.
        For Each column In {"LOBID", "YearID"}
            header(column) = saved(column)
        Next
        header("PaymentTerms") = "60 days"
        ' Naming the stored line id makes UpdateData change that line rather than insert a new
        ' one.
        data.Tables(1).Rows(0)("QuotationProductID") = Scalar("SELECT QuotationProductID FROM QuotationProduct WHERE QuotationId = @p0", saved("QuotationID")).ToString()
        ' The screen edits the lines that GetData opens: a line without a tax form comes back with a DBNull FormID.
        Dim opened = quotation.GetData(quotation.OpenQuotation(company, location, "", NewId(), "", saved("QuotationID"))).Tables("Details")
        ' A DataTable can belong to only one DataSet, and adding it to a second throws, so the
        ' opened Details table is detached first.
        opened.DataSet.Tables.Remove(opened)
        ' The opened row keeps what GetData gave it, including its DBNull FormID, and only its
        ' quantity changes to 50.
        opened.Rows(0)("Quantity") = "50"
        ' The Details table Lines built is swapped for the opened one, so UpdateData receives a
        ' row shaped as GetData returns it.
        data.Tables.Remove("Details")
        data.Tables.Add(opened)
        ' UpdateData takes the document id, a document number of "1" and the quotation id, and is
        ' expected to keep number 1.
        Assert.Equal("Document Number 1 Updated Successfully", quotation.UpdateData(data, saved("DocumentID"), "1", "L1", location, company, "", "buyer", "2024", "N", saved("QuotationID"), "", ""))
        Assert.Equal("60 days", Scalar("SELECT PaymentTerms FROM Quotation WHERE QuotationID = @p0", saved("QuotationID")))
        Dim line = Db.Query("SELECT Qauntity, LandedCost, QuotationProductID, FormID FROM QuotationProduct WHERE QuotationId = @p0", saved("QuotationID")).Rows.Cast(Of DataRow).Single()
        ' Quantity becomes 50. Landed cost is again per unit, 600 / 50 = 12.
        Assert.Equal({50D, 12D}, {CDec(line(0)), CDec(line(1))})
        ' The DBNull FormID from the opened row is expected to be stored as NULL.
        Assert.True(IsDBNull(line(3)))
        ' Exactly one charge row remains, so the save replaces the line's charges instead of
        ' adding a second set.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM QuotationProductCharge WHERE QuotationProductID = @p0", line(2))))
        ' After the edit the inquiry line is expected back at status New, not Quotation.
        Assert.Equal("New", Scalar("SELECT Status FROM PurchaseInquiryProduct WHERE PurchaseInquiryID = @p0", inquiryId))
    End Sub

    <Fact>
    Public Sub ClosesQuotation()
        Dim product = NewProduct()
        Dim saved = Insert(product, NewInquiry(product), NewCharge()).Tables("Quotation").Rows(0)
        Dim data As New DataSet
        ' Closing takes a single table, named Quotation, holding line and product ids.
        data.Tables.Add(Table("Quotation", "QuotationProductID", "ProductID"))
        data.Tables(0).Rows.Add(Scalar("SELECT QuotationProductID FROM QuotationProduct WHERE QuotationId = @p0", saved("QuotationID")).ToString(), product)
        ' Doc_Status_Update takes the document id and quotation id. Its message has two spaces
        ' before Successfully.
        Assert.Equal("Document Closed  Successfully", quotation.Doc_Status_Update(data, saved("DocumentID"), "1", "L1", location, company, "", "buyer", "2024", "N", saved("QuotationID")))
        Assert.Equal("Closed", Scalar("SELECT Status FROM Quotation WHERE QuotationID = @p0", saved("QuotationID")))
        Assert.Equal("Closed", Scalar("SELECT Status FROM QuotationProduct WHERE QuotationId = @p0", saved("QuotationID")))
    End Sub

    <Fact>
    Public Sub QuotationInAnOpenOrderCannotBeEdited()
        ' Two quotation ids that exist only as references from order lines; no quotation rows are
        ' needed for canEdit.
        Dim used = NewId(), free = NewId()
        ' An order line with status New uses this quotation, so canEdit is expected to be False.
        Db.Execute("INSERT INTO PurchaseOrderProduct (PurchaseOrderProductID, QuotationID, Status) VALUES (@p0, @p1, 'New')", NewId(), used)
        ' An order line that is Closed leaves this quotation editable.
        Db.Execute("INSERT INTO PurchaseOrderProduct (PurchaseOrderProductID, QuotationID, Status) VALUES (@p0, @p1, 'Closed')", NewId(), free)
        Assert.False(quotation.canEdit(used))
        Assert.True(quotation.canEdit(free))
        ' An empty id is expected to be refused as well.
        Assert.False(quotation.canEdit(""))
    End Sub

    <Fact>
    Public Sub ReadsDocumentDatesAndRights()
        ' A counter row of type QTN holds the date both date methods are expected to return.
        Db.Execute("INSERT INTO Counters (CounterID, CompanyID, LocationID, DocumentType, SerialNumber, DocumentDate) VALUES (@p0, @p1, @p2, 'QTN', 1, '2024-04-02')", NewId(), company, location)
        Assert.Equal(#4/2/2024#, CDate(quotation.GetDocDate(company, location).Tables("DocDate").Rows(0)(0)))
        Assert.Equal(#4/2/2024#, CDate(quotation.GetDocDat(company, location).Tables(0).Rows(0)(0)))
        Dim user = NewId()
        Db.Execute("INSERT INTO IBISRights (LOC_ID, COM_ID, USER_ID, FormName, CanAdd) VALUES (@p0, @p1, @p2, 'FRMQUOTATION', 'Y')", location, company, user)
        ' The rights call is expected to find exactly this user's row.
        Assert.Single(quotation.SetRightsLabels("FRMQUOTATION", location, "", company, user).Tables(0).Rows)
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseQuotationDetailsTests
    Inherits PurchaseRows
    Private ReadOnly details As New dsQuotationDetails
    ''' <summary>
    ''' Only a company is needed; none of these calls takes a location built here.
    ''' </summary>
    Private ReadOnly company As String = NewId()

    <Fact>
    Public Sub ListsTaxFormsAndChargesOfATaxCategory()
        Dim formType = NewId(), taxes = NewId(), form = NewId()
        ' A tax-form Code under a fresh code type id, which Fillcombo is expected to list as the
        ' one TaxForm.
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) VALUES (@p0, 'C', 'Form C', @p1)", form, formType)
        ' Three charges in one tax category for this company: Excise with basis V, Sub with basis
        ' S, and Basic whose id is details.hcv_BasicCharge. Only Excise is expected in the charge
        ' list, so the S-basis charge and the one with that id are expected to be left out.
        For Each charge In {New With {.Name = "Excise", .Basis = "V", .Id = NewId()}, New With {.Name = "Sub", .Basis = "S", .Id = NewId()}, New With {.Name = "Basic", .Basis = "V", .Id = details.hcv_BasicCharge}}
            ' Each charge is tied to this test's company and tax category, so charges of other
            ' tests stay out of the list.
            Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, Basis, IsAdd, CompanyID, TaxCatg) VALUES (@p0, 'X', @p1, @p2, 1, @p3, @p4)", charge.Id, charge.Name, charge.Basis, company, taxes)
        Next
        Dim lists = details.Fillcombo(formType, company, taxes)
        Assert.Equal(form, lists.Tables("TaxForm").Rows.Cast(Of DataRow).Single()("CodeId"))
        Assert.Equal("Excise", lists.Tables("PurchaseCharge").Rows.Cast(Of DataRow).Single()("name"))
    End Sub

    <Fact>
    Public Sub ListsFormulasOfAChargeAndTheirBases()
        Dim charge = NewId(), formula = NewId(), baseCharge = NewId()
        ' A formula belonging to a charge. FillFormula lists formulas by charge id, and
        ' FillPFormula lists the base charges of a formula.
        Db.Execute("INSERT INTO PurchaseChargeFormula (PurchaseChargeFormulaID, PurchasechargeID, Code, Name) VALUES (@p0, @p1, 'F1', 'On basic')", formula, charge)
        ' IsADD 1 marks the base charge as added into the formula.
        Db.Execute("INSERT INTO PurchaseChargeFormulaBase (PurchaseChargeFormulaBaseID, PurchaseChargeFormulaID, BasePurchaseChargeID, IsADD) VALUES (@p0, @p1, @p2, 1)", NewId(), formula, baseCharge)
        Assert.Equal(formula, details.FillFormula(charge).Tables("Formula").Rows.Cast(Of DataRow).Single()("PurchaseChargeFormulaID"))
        Assert.Equal(baseCharge, details.FillPFormula(formula).Tables("Formula").Rows.Cast(Of DataRow).Single()("BasePurchaseChargeID"))
    End Sub

    <Fact>
    Public Sub ClosesIndentLines()
        ' An approved indent with one approved line of a product, closed through the
        ' quotation-details object rather than the indent screen.
        Dim indent = NewId(), line = NewId(), product = NewProduct()
        Db.Execute("INSERT INTO PurchaseIndent (PurchaseIndentID, DocumentID, Status) VALUES (@p0, @p1, 'Approved')", indent, NewId())
        Db.Execute("INSERT INTO PurchaseIndentProduct (PurchaseIndentProductID, PurchaseIndentID, ProductID, Status) VALUES (@p0, @p1, @p2, 'Approved')", line, indent, product)
        Dim data As New DataSet
        data.Tables.Add(Table("Indent", "PurchaseIndentID"))
        data.Tables.Add(Table("Lines", "PurchaseIndentProductID", "ProductID", "PurchaseIndentID"))
        ' The line id is wrapped in braces, which is a valid GUID text form. Product and indent
        ' ids are bare. The Indent table gets no row, yet the header is expected to close as well.
        data.Tables(1).Rows.Add("{" & line & "}", product, indent)
        ' The close message has two spaces before Successfully.
        Assert.Equal("Document Closed  Successfully", details.Doc_Status_Update(data, "L1", NewId(), company, "2024", "admin", Date.Today, "N", ""))
        Assert.Equal("Closed", Scalar("SELECT Status FROM PurchaseIndent WHERE PurchaseIndentID = @p0", indent))
        Assert.Equal("Closed", Scalar("SELECT Status FROM PurchaseIndentProduct WHERE PurchaseIndentProductID = @p0", line))
    End Sub

    <Fact>
    Public Sub ClosesIndentWithNoLinesListed()
        Dim indent = NewId()
        Db.Execute("INSERT INTO PurchaseIndent (PurchaseIndentID, DocumentID, Status) VALUES (@p0, @p1, 'Approved')", indent, NewId())
        Dim data As New DataSet
        data.Tables.Add(Table("Indent", "PurchaseIndentID"))
        data.Tables.Add(Table("Lines", "PurchaseIndentProductID", "ProductID", "PurchaseIndentID"))
        data.Tables(0).Rows.Add(indent)
        Assert.Equal("Document Closed  Successfully", details.Doc_Status_Update(data, "L1", NewId(), company, "2024", "admin", Date.Today, "N", ""))
        Assert.Equal("Closed", Scalar("SELECT Status FROM PurchaseIndent WHERE PurchaseIndentID = @p0", indent))
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseQuotationCQCTests
    Inherits PurchaseRows
    Private ReadOnly cqc As New dsQuotationCQC
    ''' <summary>
    ''' Each test builds its quotations under its own company and location, so OpenQuotation returns
    ''' only the rows built here.
    ''' </summary>
    Private ReadOnly company As String = NewId(), location As String = NewLocation()

    ''' <summary>A quotation line of status New for the product, valid to the end of 2024, made against an inquiry.</summary>
    Private Function NewQuotationLine(product As String, inquiryId As String, landed As Decimal) As String()
        Dim quotationId = NewId(), line = NewId()
        ' The quotation is valid up to the end of that year; OpenQuotation compares this date with
        ' the date passed to it.
        Db.Execute("INSERT INTO Quotation (QuotationID, DocumentID, VendorID, ValidUptoDate, Status) VALUES (@p0, @p1, @p2, '2024-12-31', 'New')", quotationId, NewDocument(company, location, "QTN", 1), NewSupplier(company))
        ' The quotation line records the inquiry id it answers. Lines that share an inquiry id
        ' count as one inquiry.
        Db.Execute("INSERT INTO QuotationProduct (QuotationProductID, QuotationId, ProductID, PurchaseInquiryID, LandedCost, Status) VALUES (@p0, @p1, @p2, @p3, @p4, 'New')", line, quotationId, product, inquiryId, landed)
        Return {quotationId, line}
    End Function

    <Fact>
    Public Sub ListsProductTypesAndProducts()
        ' A name that embeds an id keeps the product distinct.
        Dim product = NewProduct(name:="Lactose " & NewId())
        Dim type = TypeOf_(product)
        ' GetProductType and GetProduct are each expected to return exactly this test's type and
        ' product.
        Assert.Equal(type, cqc.GetProductType(type).Tables(0).Rows.Cast(Of DataRow).Single()("ProductTypeID"))
        Assert.Equal(product, cqc.GetProduct(type).Tables(0).Rows.Cast(Of DataRow).Single()("ProductID"))
    End Sub

    <Fact>
    Public Sub GathersOpenQuotationsOfEachProduct()
        Dim product = NewProduct(), inquiryId = NewId()
        ' Two quotations for one product against one inquiry, with landed costs 10 and 12.
        Dim first = NewQuotationLine(product, inquiryId, 10D), second = NewQuotationLine(product, inquiryId, 12D)
        ' With a date inside the validity, one row per product is expected.
        Dim row = cqc.OpenQuotation("", TypeOf_(product), company, location, #6/1/2024#).Tables("IndentProducts").Rows.Cast(Of DataRow).Single()
        ' Quotations counts the 2 lines and Inquiries the 1 distinct inquiry id they share.
        Assert.Equal({product, "2", "1"}, {row("ProductID").ToString(), row("Quotations").ToString(), row("Inquiries").ToString()})
        ' QuotationIDs holds the ids of both quotations in one text value, so containment is
        ' checked rather than order.
        Assert.Contains(first(0), row("QuotationIDs").ToString())
        Assert.Contains(second(0), row("QuotationIDs").ToString())
        ' A date past the validity is expected to return no rows at all.
        Assert.Empty(cqc.OpenQuotation("", TypeOf_(product), company, location, #1/1/2025#).Tables(0).Rows)
    End Sub

    <Fact>
    Public Sub SavesComparativeStatementAndMarksQuotations()
        Dim product = NewProduct(), inquiryId = NewId()
        Dim quoted = NewQuotationLine(product, inquiryId, 10D), inquiryLine = NewId()
        ' An inquiry line sharing the quotation's inquiry id, at status Quotation, which saving
        ' the statement is expected to move to CQC.
        Db.Execute("INSERT INTO PurchaseInquiryProduct (PurchaseInquiryProductID, PurchaseInquiryID, ProductID, Status) VALUES (@p0, @p1, @p2, 'Quotation')", inquiryLine, inquiryId, product)
        Dim rows = cqc.OpenQuotation("", TypeOf_(product), company, location, #6/1/2024#)
        ' InsertCQC is expected to read the product rows under the name RowData, while
        ' OpenQuotation returns them as IndentProducts, so the table is renamed before the call.
        rows.Tables(0).TableName = "RowData"
        Dim quotations As New DataSet
        quotations.Tables.Add(Table("Details", "ProductID", "QuotationID", "QuotationProductID", "SystemRank", "UserRank", "LandedCost", "Adjustment", "DetailRemark"))
        ' One chosen quotation line ranked 1 by the system and by the user, with landed cost 10
        ' and a remark.
        quotations.Tables(0).Rows.Add(product, quoted(0), quoted(1), "1", "1", "10", "0", "Cheapest")
        ' The first argument is the renamed product rows, the second the ranked quotations.
        Dim result = cqc.InsertCQC(rows, quotations, Nothing, company, location, NewId(), "CQC", NewId(), #6/1/2024#, "", NewId(), "1", "buyer")
        ' The result names the document number after CR-LF pairs, in exactly this layout.
        Assert.Equal("Updated Successfully." & vbCrLf & "Document Number: 1" & vbCrLf, result)
        ' ProductCQCQuotation.ProductCQCID holds the statement's PurchaseCQCID, so the join links
        ' a ranked line to its statement.
        Dim saved = Db.Query("SELECT ProductCQC.ProductID, ProductCQCQuotation.LandedCost, ProductCQCQuotation.Remark FROM ProductCQC INNER JOIN ProductCQCQuotation ON ProductCQCQuotation.ProductCQCID = ProductCQC.PurchaseCQCID WHERE ProductCQCQuotation.QuotationProductID = @p0", quoted(1)).Rows.Cast(Of DataRow).Single()
        Assert.Equal({product, "10", "Cheapest"}, {saved(0).ToString().ToUpper(), CDec(saved(1)).ToString("0"), saved(2).ToString()})
        ' The quotation line, its quotation and the inquiry line it answered are all expected to
        ' move to status CQC.
        Assert.Equal("CQC", Scalar("SELECT Status FROM QuotationProduct WHERE QuotationProductID = @p0", quoted(1)))
        Assert.Equal("CQC", Scalar("SELECT Status FROM Quotation WHERE QuotationID = @p0", quoted(0)))
        Assert.Equal("CQC", Scalar("SELECT Status FROM PurchaseInquiryProduct WHERE PurchaseInquiryProductID = @p0", inquiryLine))
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseCQCTests
    Inherits PurchaseRows
    Private ReadOnly cqc As New dsPurchaseCQC
    Private ReadOnly company As String = NewId(), location As String = NewLocation()
    ''' <summary>
    ''' Every charge NewQuotation creates is tagged with this one fixed TaxCatg value.
    ''' </summary>
    Private Const TaxCategory As String = "445EA47B-C95B-11D7-9313-0050BA8C68AC"

    ''' <summary>A quotation of one product with one charge; returns quotation, quotation line and charge ids.</summary>
    Private Function NewQuotation(product As String, landed As Decimal) As String()
        Dim quotationId = NewId(), line = NewId(), charge = NewId()
        Db.Execute("INSERT INTO Quotation (QuotationID, DocumentID, VendorID, PaymentTerms, Status) VALUES (@p0, @p1, @p2, 'Cash', 'New')", quotationId, NewDocument(company, location, "QTN", 4), NewSupplier(company))
        ' Quantity 10 goes into the column named Qauntity; landed cost is the value passed.
        Db.Execute("INSERT INTO QuotationProduct (QuotationProductID, QuotationId, ProductID, LandedCost, Qauntity, Status) VALUES (@p0, @p1, @p2, @p3, 10, 'New')", line, quotationId, product, landed)
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, Basis, IsAdd, TaxCatg) VALUES (@p0, 'VAT', 'Vat', 'P', 1, @p1)", charge, TaxCategory)
        Db.Execute("INSERT INTO QuotationProductCharge (QuotationProductChargeID, QuotationProductID, PurchaseChargeID, Sr_No, ChargeRate, ChargeOn, ChargeValue) VALUES (@p0, @p1, @p2, 1, 5, 100, 5)", NewId(), line, charge)
        Return {quotationId, line, charge}
    End Function

    ''' <summary>
    ''' A New comparative statement for the product linking one quotation line, ranked 1 by the
    ''' system and 2 by the user. Returns the statement id and its document id.
    ''' </summary>
    Private Function NewCQC(product As String, line As String, number As Integer) As String()
        Dim cqcId = NewId(), document = NewDocument(company, location, "CQC", number)
        Db.Execute("INSERT INTO ProductCQC (PurchaseCQCID, DocumentID, ProductID, CQCDate, Status) VALUES (@p0, @p1, @p2, '2024-06-01', 'New')", cqcId, document, product)
        Db.Execute("INSERT INTO ProductCQCQuotation (ProductCQCQuotationID, ProductCQCID, QuotationProductID, SystemRank, UserRank) VALUES (@p0, @p1, @p2, 1, 2)", NewId(), cqcId, line)
        Return {cqcId, document}
    End Function

    <Fact>
    Public Sub ListsProductsOfATypeAndStatements()
        Dim product = NewProduct(), other = NewProduct()
        ' The second product has a type of its own, so it must not appear in the list for the
        ' first product's type.
        Dim lists = cqc.FillCombo(TypeOf_(product), "False")
        Assert.Single(lists.Tables("Product").Select("ProductID = '" & product & "'"))
        Assert.Empty(lists.Tables("Product").Select("ProductID = '" & other & "'"))
        ' FillProductCombo returns its rows in a table named MyTable.
        Assert.Equal(product, cqc.FillProductCombo(TypeOf_(product)).Tables("MyTable").Rows.Cast(Of DataRow).Single()("ProductID"))
    End Sub

    <Fact>
    Public Sub OpensQuotationsOfAProductCheapestFirst()
        Dim product = NewProduct()
        ' The dearer quotation, landed 20, is made first and the cheaper, landed 15, second.
        Dim dear = NewQuotation(product, 20D), cheap = NewQuotation(product, 15D)
        ' OpenCQC takes the quotation ids as a comma-separated list of quoted ids.
        Dim data = cqc.OpenCQC(Quoted(dear(0)) & "," & Quoted(cheap(0)), "", product, "")
        ' Rows are expected cheapest first, 15 before 20, even though the dearer id was listed
        ' first.
        Assert.Equal({cheap(0), dear(0)}, data.Tables("ProductQuotation").AsEnumerable().Select(Function(r) r("QuotationID").ToString()))
        ' Each quotation brings its own charge, so two charge rows are expected.
        Assert.Equal(2, data.Tables("ProductCharges").Rows.Count)
        ' LoadClass, given the opened set of only the cheaper quotation, is expected to produce
        ' that quotation's one charge.
        Assert.Equal({cheap(2)}, cqc.LoadClass(cqc.OpenCQC(Quoted(cheap(0)), "", product, ""), "", False).Tables("Product").AsEnumerable().Select(Function(r) r("PurchaseChargeID").ToString()))
        Assert.Equal(cheap(2), cqc.FillChargeDetails(cheap(0), product, "").Tables("ChargeDetails").Rows.Cast(Of DataRow).Single()("PurchaseChargeID"))
    End Sub

    <Fact>
    Public Sub ReadsLandedCostOfTheLatestOrder()
        Dim product = NewProduct()
        ' Two orders for the product: document number 1 at landed cost 9 and number 2 at 11. Both
        ' share NewDocument's default date.
        For Each order In {New With {.Number = 1, .Cost = 9D}, New With {.Number = 2, .Cost = 11D}}
            Dim orderId = NewId()
            Db.Execute("INSERT INTO PurchaseOrder (PurchaseOrderID, DocumentID) VALUES (@p0, @p1)", orderId, NewDocument(company, location, "PO", order.Number))
            Db.Execute("INSERT INTO PurchaseOrderProduct (PurchaseOrderProductID, PurchaseOrderID, ProductID, LandedCost) VALUES (@p0, @p1, @p2, @p3)", NewId(), orderId, product, order.Cost)
        Next
        ' The last purchase rate is expected to be 11, from the order numbered 2.
        Assert.Equal(11.0, cqc.getLastPurchaseRate(product, company, location))
        ' A product never ordered is expected to give 0.0 rather than an error.
        Assert.Equal(0.0, cqc.getLastPurchaseRate(NewProduct(), company, location))
    End Sub

    <Fact>
    Public Sub FindsStatementsOfAProduct()
        Dim product = NewProduct()
        Dim quoted = NewQuotation(product, 15D)
        Dim saved = NewCQC(product, quoted(1), 3)
        ' FindCQC with the "System Rank" option, the product and the statement's document id is
        ' expected to return one row joining statement, quotation and its Cash payment terms.
        Dim found = cqc.FindCQC("System Rank", product, saved(1)).Tables("ProductCharges").Rows.Cast(Of DataRow).Single()
        Assert.Equal({saved(0), quoted(0), "Cash"}, {found("PurchaseCQCID").ToString(), found("QuotationID").ToString(), found("PaymentTerms").ToString()})
        ' fillCQCNo is expected to list this statement for the product at this location and
        ' company.
        Assert.Equal(saved(0), cqc.fillCQCNo(product, location, company).Tables("FillCQC").Rows.Cast(Of DataRow).Single()("PurchaseCQCID"))
        ' LoadClass given no data set but the statement id and True is expected to load the linked
        ' quotation's charge.
        Assert.Equal({quoted(2)}, cqc.LoadClass(Nothing, saved(0), True).Tables("Product").AsEnumerable().Select(Function(r) r("PurchaseChargeID").ToString()))
    End Sub

    <Fact>
    Public Sub ClosedStatementIsNoLongerFound()
        Dim product = NewProduct()
        Dim saved = NewCQC(product, NewQuotation(product, 15D)(1), 3)
        ' Doc_Status_Update takes only the statement id.
        cqc.Doc_Status_Update(saved(0))
        Assert.Equal("Closed", Scalar("SELECT Status FROM ProductCQC WHERE PurchaseCQCID = @p0", saved(0)))
        ' After closing, FindCQC is expected to find nothing for the product, so closed statements
        ' are left out.
        Assert.Empty(cqc.FindCQC("User Rank", product, "").Tables(0).Rows)
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseOrderTests
    Inherits PurchaseRows
    Private ReadOnly order As New dsPurchaseOrder
    ''' <summary>
    ''' Fresh LOB and year ids for each test; the year row itself is inserted in the constructor.
    ''' </summary>
    Private ReadOnly company As String = NewId(), location As String = NewLocation(), lob As String = NewId(), year As String = NewId()
    ''' <summary>
    ''' Currency, order definition and vendor ids, whose rows the constructor inserts.
    ''' </summary>
    Private ReadOnly currency As String = NewId(), definition As String = NewId(), vendor As String = NewId()

    ''' <summary>
    ''' Runs before each test, since xUnit makes a new instance per test, and gives each test its
    ''' own default currency, year, order definition and vendor.
    ''' </summary>
    Public Sub New()
        ' The currency is marked default for this company; GetData is expected to return it as the
        ' one currency.
        Db.Execute("INSERT INTO Currency (CurrencyID, Code, Name, CompanyID, [DEFAULT]) VALUES (@p0, 'INR', 'Rupee', @p1, 'Y')", currency, company)
        Db.Execute("INSERT INTO comYearMstr (YearPK, FinYear) VALUES (@p0, '2024-25')", year)
        Db.Execute("INSERT INTO PurchaseOrderDefination (PurchaseOrderDefinationID, Code, Name, LocationID) VALUES (@p0, 'GEN', 'General', @p1)", definition, location)
        ' The first 8 characters of the vendor id serve as a supplier type unique to this test, so
        ' getSupplier by that type finds only this vendor.
        Dim supplierType = vendor.Substring(0, 8)
        Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierCode, SupplierName, CompanyID, SupplierType, Approved) VALUES (@p0, @p1, 'Order vendor', @p2, @p3, 'Y')", vendor, "V" & supplierType, company, supplierType)
        ' The lookup row names the supplier type with the same 8-character key.
        Db.Execute("INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES (@p0, 'SupplierType', @p0, 'Raw material')", supplierType)
        ' Settings the order screen reads, written as name=value and split on '='.
        For Each parameter In {"IsPODefID=N", "PoSeriesPrefix=Number"}
            Dim pair = parameter.Split("="c)
            ' comParameter is shared by all tests and not scoped by company, so a value is
            ' inserted only when absent. A value already stored wins over the one here.
            Db.Execute("IF NOT EXISTS (SELECT * FROM comParameter WHERE ParamName = @p0) INSERT INTO comParameter (ParamName, ParamValue) VALUES (@p0, @p1)", pair(0), pair(1))
        Next
    End Sub

    Private Function NewOrderProduct(Optional standardRequired As Boolean = False) As String
        Dim product = NewProduct(standardRequired:=standardRequired)
        ' The product's purchase unit is set to its stock unit.
        Db.Execute("UPDATE Product SET POUOM = UnitID WHERE ProductID = @p0", product)
        Return product
    End Function

    ''' <summary>The data set the order screen saves: 100 units of the product at 10, a 5% charge, against an indent line when one is given.</summary>
    Private Function OrderData(product As String, charge As String, Optional indentId As String = "") As DataSet
        ' Every order in these tests is 100 units at basic price 10, so the charge base is 100 ×
        ' 10 = 1000. A 5% charge on it is 50, which spread over 100 units is 0.5 a unit. Landed
        ' cost is therefore 10 + 0.5 = 10.5, the value put in POProduct.
        Dim data As New DataSet
        Dim document = DatedTable("Document", {"DocumentDate"}, "CompanyID", "LocationID", "LOBID", "YearID", "DocumentDate", "CurrencyID", "Remarks", "UserDocumentNumber", "DocumentID")
        ' A DBNull DocumentID marks a new document; the amendment test fills it with the existing
        ' one.
        document.Rows.Add(company, location, lob, year, #7/1/2024#, currency, "First order", "", DBNull.Value)
        data.Tables.Add(document)
        Dim details = DatedTable("PODetails", {"ValidFromDate", "ValidUptodate"}, "PurchaseOrderDefinationID", "AccountID", "AddressID", "TransportID", "PaymentTerms", "DeliveryInstructions", "SpecialInstructions",
                                 "CreditDays", "AcknowledgementRemarks", "ValidFromDate", "ValidUptodate", "PaymentTermsID", "ProductTypeID", "SuppApprvdProducts", "RefNo", "IsServicePO", "PurchaseOrderId")
        ' The vendor goes in AccountID, payment terms are 45 days and credit 30 days. The product
        ' type comes from the product, and PurchaseOrderId stays DBNull for a new order.
        details.Rows.Add(definition, vendor, DBNull.Value, DBNull.Value, "45 days", "", "", "30", "", #7/1/2024#, #12/31/2024#, DBNull.Value, TypeOf_(product), "N", "R1", "0", DBNull.Value)
        data.Tables.Add(details)
        data.Tables.Add(Table("CCAnalysis", "blnMultiLevelAnal", "Level1", "Level2", "Level3", "Level4", "Level1Name", "Level2Name", "Level3Name", "Level4Name"))
        ' The text FALSE turns off multi-level cost-centre analysis, and every level is DBNull.
        data.Tables("CCAnalysis").Rows.Add("FALSE", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value)
        data.Tables.Add(Table("POProduct", "ProductID", "StandardID", "ProductCQCQuotationID", "QuotationID", "LandedCost", "IsAmended", "Quantity", "FQty"))
        ' The text Null fills the CQC quotation and quotation ids, so the line comes from no
        ' quotation.
        data.Tables("POProduct").Rows.Add(product, "", "Null", "Null", "10.5", "0", "100", "0")
        Dim delivery = DatedTable("Delivery", {"DeliveryDate"}, "ProductID", "StandardID", "Description", "Quantity", "FQty", "DeliveryDate", "DeliveryToID", "BasicPrice", "TaxForm", "BrandID", "UOM", "IndentID", "IndentQty")
        ' Delivery of 100 units at basic price 10 to this test's location. IndentQty is "100" only
        ' when an indent id is given, and empty text otherwise.
        delivery.Rows.Add(product, "00000000-0000-0000-0000-000000000000", "Bags", "100", "0", #7/15/2024#, location, "10", "0", DBNull.Value, DBNull.Value, indentId, If(indentId = "", "", "100"))
        data.Tables.Add(delivery)
        data.Tables.Add(Table("Charges", "ProductID", "StandardID", "ChargeID", "Sr_no", "FormulaID", "ChargeValue", "ChargeOn", "ChargeBasis"))
        ' ChargeValue carries the rate 5 and ChargeOn the base 1000. The saved charge is expected
        ' to hold rate 5, value 50 and per-unit rate 0.5.
        data.Tables("Charges").Rows.Add(product, "00000000-0000-0000-0000-000000000000", charge, "1", "", "5", "1000", "P")
        Return data
    End Function

    Private Function NewCharge() As String
        Dim charge = NewId()
        ' A percentage charge (basis P) that adds to cost. Each order gets a new one.
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, Basis, IsAdd) VALUES (@p0, 'VAT', 'Vat', 'P', 1)", charge)
        Return charge
    End Function

    ''' <summary>Saves an order through InsertData and returns its PurchaseOrderID.</summary>
    Private Function Insert(product As String, Optional indentId As String = "") As String
        ' The user buyer and the final argument U9 are both passed. ReadsOrderFacts expects buyer
        ' as the creator.
        Dim result = order.InsertData(OrderData(product, NewCharge(), indentId), "MUM", location, company, year, "buyer", Date.Today, "N", #7/1/2024#, "", "True", "2024", "", "Raw", TypeOf_(product), "U9")
        Assert.Equal("Document Number: 1 Inserted Successfully", result)
        ' Each test has its own company, so the single order of that company is the one just
        ' saved. With more, Scalar would return only the first.
        Return Scalar("SELECT PurchaseOrder.PurchaseOrderID FROM PurchaseOrder INNER JOIN Document ON Document.DocumentID = PurchaseOrder.DocumentID WHERE Document.CompanyID = @p0", company).ToString().ToUpper()
    End Function

    Private Function Filter(orderId As String) As String
        Return "PurchaseOrder.PurchaseOrderID = '" & orderId & "'"
    End Function

    <Fact>
    Public Sub SavesOrderWithLinesChargesAndIndent()
        Dim product = NewOrderProduct(), indentId = NewId()
        ' An approved indent line of 100 units with nothing yet ordered, which the saved order is
        ' expected to use up.
        Db.Execute("INSERT INTO PurchaseIndentProduct (PurchaseIndentProductID, PurchaseIndentID, ProductID, Quantity, POQuantity, Status) VALUES (@p0, @p1, @p2, 100, 0, 'Approved')", NewId(), indentId, product)
        Dim orderId = Insert(product, indentId)
        Dim line = Db.Query("SELECT Quantity, BasicPrice, LandedCost, Status, DeliveryTo FROM PurchaseOrderProduct WHERE PurchaseOrderID = @p0", orderId).Rows.Cast(Of DataRow).Single()
        ' Quantity 100, basic 10 and landed 10.5 are stored as sent.
        Assert.Equal({100D, 10D, 10.5D}, {CDec(line(0)), CDec(line(1)), CDec(line(2))})
        Assert.Equal("New", line(3))
        Dim charge = Db.Query("SELECT ChargeRate, ChargeOn, ChargeValue, CalcChargeRate FROM PurchaseOrderProductCharge WHERE PurchaseOrderID = @p0", orderId).Rows.Cast(Of DataRow).Single()
        ' The charge is stored as rate 5 on base 1000, giving value 50 and per-unit rate 0.5.
        Assert.Equal({5D, 1000D, 50D, 0.5D}, {CDec(charge(0)), CDec(charge(1)), CDec(charge(2)), CDec(charge(3))})
        ' The indent line's ordered quantity rises from 0 to the 100 ordered.
        Assert.Equal(100D, CDec(Scalar("SELECT POQuantity FROM PurchaseIndentProduct WHERE PurchaseIndentID = @p0", indentId)))
        ' A link row records the 100 units taken from the indent.
        Assert.Equal(100D, CDec(Scalar("SELECT POQuantity FROM PurchaseOrderProductIndent WHERE PurchaseIndentID = @p0", indentId)))
        ' A tracking row for the order's document is expected at status New.
        Assert.Equal("New", Scalar("SELECT DocumentTracking.Status FROM DocumentTracking INNER JOIN PurchaseOrder ON PurchaseOrder.DocumentID = DocumentTracking.DocumentID WHERE PurchaseOrderID = @p0", orderId))
    End Sub

    <Fact>
    Public Sub SavesAdvancePaymentWithOrder()
        Dim product = NewOrderProduct()
        Dim data = OrderData(product, NewCharge())
        ' An advance payment table sent along with the order, whose LoginDate is typed as a date.
        Dim advance = DatedTable("Advance", {"LoginDate"}, "CompanyID", "LocationID", "LOBID", "YearID", "PONO", "Adv_amt", "Payableat", "For_Adv", "ReqBY", "USERName", "CurrencyID", "ExchangeRate", "Remarks", "LoginDate")
        ' An advance of 2500 requested by buyer against order number "1".
        advance.Rows.Add(company, location, lob, year, "1", "2500", "Mumbai", "Tooling", "buyer", "buyer", currency, "1", "", #7/1/2024#)
        data.Tables.Add(advance)
        Assert.Equal("Document Number: 1 Inserted Successfully", order.InsertData(data, "MUM", location, company, year, "buyer", Date.Today, "N", #7/1/2024#, "", "True", "2024", "", "Raw", TypeOf_(product), "U9"))
        ' The advance row is found by company, and its PurchaseOrderID tells which order it was
        ' saved under.
        Dim orderId = Scalar("SELECT PurchaseOrderID FROM PurchaseorderAdvancePayment WHERE CompanyID = @p0", company).ToString().ToUpper()
        Dim opened = order.OpenOrder(company, location, lob, "", "", False, Filter(orderId)).Tables("POAdvancePayment").Rows.Cast(Of DataRow).Single()
        ' The amount is rounded to a whole number for comparison. A new advance is expected to
        ' have status "0".
        Assert.Equal({"2500", "Tooling", "0"}, {CDec(opened("ADV_AMT")).ToString("0"), opened("For_Adv").ToString(), Scalar("SELECT Status FROM PurchaseorderAdvancePayment WHERE PurchaseOrderID = @p0", orderId).ToString()})
    End Sub

    <Fact>
    Public Sub OpensOrderWithItsLinesAndCharges()
        Dim product = NewOrderProduct()
        Dim orderId = Insert(product)
        ' OpenOrder filters on this order's id and is expected to return header, product, image,
        ' detail, charge and delivery tables.
        Dim data = order.OpenOrder(company, location, lob, "", "", False, Filter(orderId))
        Dim header = data.Tables("PO").Rows.Cast(Of DataRow).Single()
        ' The header joins the vendor name and shows the payment terms and status New.
        Assert.Equal({"Order vendor", "45 days", "New"}, {header("VendorName").ToString(), header("PaymentTerms").ToString(), header("POStatus").ToString()})
        Assert.Equal(product, data.Tables("POProduct").Rows.Cast(Of DataRow).Single()("ProductID"))
        Dim image = data.Tables("POProductsImageRs").Rows.Cast(Of DataRow).Single()
        ' The image table keeps the landed cost of 10.5 with one decimal.
        Assert.Equal({product, "10.5"}, {image("ProductID").ToString(), CDec(image("LandedCost")).ToString("0.0")})
        ' The details table names the product column DetailProductID.
        Assert.Equal(product, data.Tables("Details").Rows.Cast(Of DataRow).Single()("DetailProductID"))
        Assert.Single(data.Tables("POProductsCharge").Rows)
        Assert.Equal(100D, CDec(data.Tables("Delivery").Rows.Cast(Of DataRow).Single()("Quantity")))
        Assert.Single(data.Tables("Charges").Rows)
        ' OpenOrderFind, by product type, is expected to list this order alone for the company.
        Assert.Equal(orderId, order.OpenOrderFind(company, location, lob, TypeOf_(product), "", False, "").Tables("PO").Rows.Cast(Of DataRow).Single()("PurchaseOrderID"))
    End Sub

    <Fact>
    Public Sub ApprovesOrder()
        Dim orderId = Insert(NewOrderProduct())
        Dim document = Scalar("SELECT DocumentID FROM PurchaseOrder WHERE PurchaseOrderID = @p0", orderId).ToString()
        ' ApproveOrder takes document id, order id, approver and approval date.
        order.ApproveOrder(document, orderId, "boss", #7/2/2024#)
        ' The order and every line of it are expected to become Approved, and the approver is
        ' recorded on the Document.
        Assert.Equal("Approved", Scalar("SELECT Status FROM PurchaseOrder WHERE PurchaseOrderID = @p0", orderId))
        Assert.Equal("Approved", Scalar("SELECT Status FROM PurchaseOrderProduct WHERE PurchaseOrderID = @p0", orderId))
        Assert.Equal("boss", Scalar("SELECT ApprovedBy FROM Document WHERE DocumentID = @p0", document))
    End Sub

    <Fact>
    Public Sub EditsOrderKeepingOneIndentLink()
        Dim product = NewOrderProduct(), indentId = NewId()
        ' An approved indent line of 100 units that the order first uses in full.
        Db.Execute("INSERT INTO PurchaseIndentProduct (PurchaseIndentProductID, PurchaseIndentID, ProductID, Quantity, POQuantity, Status) VALUES (@p0, @p1, @p2, 100, 0, 'Approved')", NewId(), indentId, product)
        Dim orderId = Insert(product, indentId)
        ' The same order data rebuilt with the same indent, then edited below.
        Dim data = OrderData(product, NewCharge(), indentId)
        ' The edit keeps the number 1 the insert assigned.
        data.Tables("Document").Rows(0)("UserDocumentNumber") = "1"
        data.Tables("PODetails").Rows(0)("PaymentTerms") = "60 days"
        ' The delivery quantity drops from 100 to 80.
        data.Tables("Delivery").Rows(0)("Quantity") = "80"
        Dim document = Scalar("SELECT DocumentID FROM PurchaseOrder WHERE PurchaseOrderID = @p0", orderId).ToString()
        ' UpdateData takes the document and order ids and is expected to keep number 1.
        Assert.Equal("Document Number: 1 Updated Successfully", order.UpdateData(data, document, orderId, "", "", "", "MUM", location, company, "buyer", "N", "2024"))
        Assert.Equal("60 days", Scalar("SELECT PaymentTerms FROM PurchaseOrder WHERE PurchaseOrderID = @p0", orderId))
        ' The line quantity follows the delivery quantity: 80.
        Assert.Equal(80D, CDec(Scalar("SELECT Quantity FROM PurchaseOrderProduct WHERE PurchaseOrderID = @p0", orderId)))
        ' The indent link follows to 80 as well.
        Assert.Equal(80D, CDec(Scalar("SELECT POQuantity FROM PurchaseOrderProductIndent WHERE PurchaseIndentID = @p0", indentId)))
        ' Exactly one link row remains, so the edit rewrites the link rather than adding a second.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM PurchaseOrderProductIndent WHERE PurchaseIndentID = @p0", indentId)))
    End Sub

    <Fact>
    Public Sub AmendsApprovedOrderAsNewRevision()
        Dim product = NewOrderProduct()
        Dim orderId = Insert(product)
        Dim document = Scalar("SELECT DocumentID FROM PurchaseOrder WHERE PurchaseOrderID = @p0", orderId).ToString()
        ' Only an approved order is amended here.
        order.ApproveOrder(document, orderId, "boss", #7/2/2024#)
        Dim data = OrderData(product, NewCharge())
        ' The amendment names the existing document and order, so InsertAmendedData knows which
        ' order it revises.
        data.Tables("Document").Rows(0)("DocumentID") = document
        data.Tables("PODetails").Rows(0)("PurchaseOrderId") = orderId
        ' The number 7 passed in is the number the amendment message is expected to report.
        Assert.Equal("Document Number: 7 Amended Successfully", order.InsertAmendedData(data, "MUM", location, company, year, "buyer", #7/5/2024#, "N", #7/5/2024#, "7", "False", "2024", "", "0", orderId, "U9"))
        ' The original order is expected to turn to status Amended.
        Assert.Equal("Amended", Scalar("SELECT Status FROM PurchaseOrder WHERE PurchaseOrderID = @p0", orderId))
        ' The revision is the order whose RefId points at the original but whose own id differs.
        Dim revision = Db.Query("SELECT PurchaseOrder.AmendmentNo, PurchaseOrder.Status, Document.DocumentType, PurchaseOrder.PurchaseOrderID FROM PurchaseOrder INNER JOIN Document ON Document.DocumentID = PurchaseOrder.DocumentID WHERE PurchaseOrder.RefId = @p0 AND PurchaseOrder.PurchaseOrderID <> @p0", orderId).Rows.Cast(Of DataRow).Single()
        ' The revision is amendment 1, starts at status New and has document type AMN.
        Assert.Equal({"1", "New", "AMN"}, {revision(0).ToString(), revision(1).ToString(), revision(2).ToString()})
        ' The revision carries its own single line.
        Assert.Single(Db.Query("SELECT * FROM PurchaseOrderProduct WHERE PurchaseOrderID = @p0", revision(3)).Rows)
        ' Amending the same original again, now at status Amended, is expected to throw
        ' ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() order.InsertAmendedData(data, "MUM", location, company, year, "buyer", #7/6/2024#, "N", #7/6/2024#, "8", "False", "2024", "", "0", orderId, "U9"))
    End Sub

    <Fact>
    Public Sub SpreadsOrderedQuantityOverOpenIndentsOldestFirst()
        Dim product = NewOrderProduct()
        Dim first = NewId(), second = NewId()
        ' Two approved indent lines of the product, 30 and 50 units, nothing yet ordered. The
        ' first has the earlier required date.
        Db.Execute("INSERT INTO PurchaseIndentProduct (PurchaseIndentProductID, PurchaseIndentID, ProductID, Quantity, POQuantity, RequiredDate, Status) VALUES (@p0, @p1, @p2, 30, 0, '2024-01-10', 'Approved')", first, NewId(), product)
        Db.Execute("INSERT INTO PurchaseIndentProduct (PurchaseIndentProductID, PurchaseIndentID, ProductID, Quantity, POQuantity, RequiredDate, Status) VALUES (@p0, @p1, @p2, 50, 0, '2024-02-10', 'Approved')", second, NewId(), product)
        ' UpdatePOQty runs inside a transaction the caller opens, so the test supplies its own
        ' connection and transaction.
        Using connection As New System.Data.SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP"))
            connection.Open()
            Dim transaction = connection.BeginTransaction()
            ' An ordered quantity of 40 fills the oldest line first: 30 goes to the first line,
            ' and the remaining 40 − 30 = 10 to the second. An empty string is expected back.
            Assert.Equal("", order.UpdatePOQty(product, "40", transaction, connection, "MUM", location, company, "2024", "buyer", "N"))
            ' Without Commit, disposing the connection rolls the transaction back and the reads
            ' below would see 0.
            transaction.Commit()
        End Using
        Assert.Equal(30D, CDec(Scalar("SELECT POQuantity FROM PurchaseIndentProduct WHERE PurchaseIndentProductID = @p0", first)))
        Assert.Equal(10D, CDec(Scalar("SELECT POQuantity FROM PurchaseIndentProduct WHERE PurchaseIndentProductID = @p0", second)))
    End Sub

    <Fact>
    Public Sub ListsVendorsProductsAndSettings()
        Dim product = NewOrderProduct()
        Db.Execute("UPDATE Product SET IsActive = 1 WHERE ProductID = @p0", product)
        Dim standard = NewStandard(product, "IP")
        ' The same 8-character type the constructor gave this vendor.
        Dim supplierType = vendor.Substring(0, 8)
        Assert.Equal(vendor, order.getSupplier(supplierType).Tables("Vendor").Rows.Cast(Of DataRow).Single()("SupplierID").ToString().ToUpper())
        ' GetProductList takes the product type and "N" and is expected to return this product
        ' alone.
        Assert.Equal(product, order.GetProductList(TypeOf_(product), "N").Tables("Product").Rows.Cast(Of DataRow).Single()("ProductID"))
        Assert.Equal(standard, order.GetProductStandard(product).Tables("Standard").Rows.Cast(Of DataRow).Single()("ProductStandardID"))
        ' GetData is expected to return this location's one order definition and the company's
        ' default currency.
        Dim settings = order.GetData(location, #7/1/2024#, company)
        Assert.Equal("General", settings.Tables("PODefn").Rows.Cast(Of DataRow).Single()("Name"))
        Assert.Equal(currency, settings.Tables("Currency").Rows.Cast(Of DataRow).Single()("CurrencyID"))
    End Sub

    <Fact>
    Public Sub ListsOpenQuotationsOfAVendorWithTheirProducts()
        Dim product = NewOrderProduct(), quotationId = NewId(), form = NewId()
        ' A tax-form Code whose name the offered product is expected to show as TaxName.
        Db.Execute("INSERT INTO Code (CodeID, Code, Name) VALUES (@p0, 'C', 'Form C')", form)
        ' An open quotation of this test's vendor, valid up to the end of that year.
        Db.Execute("INSERT INTO Quotation (QuotationID, DocumentID, VendorID, ValidUptoDate, Status) VALUES (@p0, @p1, @p2, '2024-12-31', 'New')", quotationId, NewDocument(company, location, "QTN", 5), vendor)
        ' Quantity 10 at basic 9 and landed 9.5, with the tax form.
        Db.Execute("INSERT INTO QuotationProduct (QuotationProductID, QuotationId, ProductID, FormID, Qauntity, BasicPrice, LandedCost, Status) VALUES (@p0, @p1, @p2, @p3, 10, 9, 9.5, 'New')", NewId(), quotationId, product, form)
        ' A date inside the validity lists the quotation.
        Assert.Equal(quotationId, order.GetQuotation(TypeOf_(product), vendor, #7/1/2024#, location).Tables("CQCProduct").Rows.Cast(Of DataRow).Single()("QuotationID"))
        ' A date past the validity lists nothing.
        Assert.Empty(order.GetQuotation(TypeOf_(product), vendor, #1/1/2025#, location).Tables(0).Rows)
        Dim offer = order.GetProduct(TypeOf_(product), quotationId)
        Assert.Equal("Form C", offer.Tables("CQCProduct").Rows.Cast(Of DataRow).Single()("TaxName"))
        Assert.Single(offer.Tables("QuoDetails").Rows)
        ' With an empty quotation id, GetProduct is still expected to return one product row for
        ' the type.
        Assert.Single(order.GetProduct(TypeOf_(product), "").Tables("CQCProduct").Rows)
        ' QuoProductSchemaRS is expected to give the product id in quoted form.
        Assert.Equal(Quoted(product), order.QuoProductSchemaRS(offer).Tables("QuoProducts").Rows.Cast(Of DataRow).Single()("ProductID"))
        ' GetStandard returns the quotation's landed cost in a table named BasicPrice.
        Assert.Equal(9.5D, CDec(order.GetStandard(product, quotationId).Tables("BasicPrice").Rows.Cast(Of DataRow).Single()("LandedCost")))
        Assert.Equal(TypeOf_(product), order.GetProdType(product).Tables(0).Rows.Cast(Of DataRow).Single()("ProductTypeID"))
    End Sub

    <Fact>
    Public Sub ReadsOrderFacts()
        Dim product = NewOrderProduct(standardRequired:=True)
        Dim orderId = Insert(product)
        Dim document = Scalar("SELECT DocumentID FROM PurchaseOrder WHERE PurchaseOrderID = @p0", orderId).ToString()
        ' The creator is expected to be buyer, the user argument of InsertData, not U9.
        Assert.Equal("buyer", order.CreatedBy(document))
        Dim transport = NewId()
        Db.Execute("INSERT INTO Transport (TransportID, Code, Name) VALUES (@p0, 'T1', 'Road')", transport)
        ' A transport is attached to the order directly, and CheckUniqueRecord is expected to join
        ' its name.
        Db.Execute("UPDATE PurchaseOrder SET TransportID = @p0 WHERE PurchaseOrderID = @p1", transport, orderId)
        Assert.Equal("Road", order.CheckUniqueRecord(company, lob, location, Filter(orderId)).Tables("Unique").Rows.Cast(Of DataRow).Single()("TransportName"))
        Dim line = Scalar("SELECT PurchaseOrderProductID FROM PurchaseOrderProduct WHERE PurchaseOrderID = @p0", orderId).ToString()
        ' The received quantity is set directly to 25, which ReceivedQtyofProduct is expected to
        ' return for the line.
        Db.Execute("UPDATE PurchaseOrderProduct SET ReceivedQuantity = 25 WHERE PurchaseOrderID = @p0", orderId)
        Assert.Equal(25D, CDec(order.ReceivedQtyofProduct(line)))
        Assert.True(order.GetIsStandardRequired(product))
        ' Both date methods are expected to return the order's document date.
        Assert.Equal(#7/1/2024#, CDate(order.GetDocDate(company, location).Tables("DocDate").Rows(0)(0)))
        Assert.Equal(#7/1/2024#, CDate(order.GetDocDat(company, location).Tables(0).Rows(0)(0)))
        Dim address = NewId()
        ' An address-type lookup keyed by the first 8 characters of the address id.
        Db.Execute("INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES (@p0, 'AddrType', @p0, 'Works')", address.Substring(0, 8))
        ' A supplier address with two lines for party code V-ADDR.
        Db.Execute("INSERT INTO comAddress (AddressID, AddrType, PartyType, PartyCode, Address1, Address2) VALUES (@p0, @p1, 'S', 'V-ADDR', 'Street', 'Town')", address, address.Substring(0, 8))
        ' The address is expected as the two lines joined with nothing between them and a trailing
        ' hyphen.
        Assert.Equal("StreetTown-", order.GetAddress("", "V-ADDR").Tables("Address").Rows.Cast(Of DataRow).Single()("Addr"))
    End Sub

    <Fact>
    Public Sub ClosesOrder()
        Dim orderId = Insert(NewOrderProduct())
        ' Doc_Status_Update takes order id, date and user, and its message ends with a space.
        Assert.Equal("Closed ", order.Doc_Status_Update(orderId, #7/3/2024#, "boss"))
        ' Both the order and its lines are expected to be Closed.
        Assert.Equal("Closed", Scalar("SELECT Status FROM PurchaseOrder WHERE PurchaseOrderID = @p0", orderId))
        Assert.Equal("Closed", Scalar("SELECT Status FROM PurchaseOrderProduct WHERE PurchaseOrderID = @p0", orderId))
    End Sub
End Class

<Collection("Database")>
Public Class PurchasePOAmendmentTests
    Inherits PurchaseRows
    Private ReadOnly amendment As New dsPOAmendment
    Private ReadOnly company As String = NewId(), location As String = NewLocation()

    ''' <summary>An order of 10 units with the given quantity billed; returns its id.</summary>
    Private Function NewOrder(product As String, vendor As String, billed As Decimal, status As String) As String
        Dim orderId = NewId()
        ' The document is numbered 12 with NewDocument's default date.
        Db.Execute("INSERT INTO PurchaseOrder (PurchaseOrderID, DocumentID, AccountID, RefId, AmendmentNo, Status) VALUES (@p0, @p1, @p2, @p0, 0, @p3)", orderId, NewDocument(company, location, "PO", 12), vendor, status)
        Db.Execute("INSERT INTO PurchaseOrderProduct (PurchaseOrderProductID, PurchaseOrderID, ProductID, Quantity, BillQty, LandedCost, Status) VALUES (@p0, @p1, @p2, 10, @p3, 4, 'Approved')", NewId(), orderId, product, billed)
        Return orderId
    End Function

    <Fact>
    Public Sub ListsApprovedOrdersWithQuantityLeft()
        Dim product = NewProduct(), vendor = NewSupplier(company)
        ' Billed 4 of 10, so 6 units remain and the order is expected in the list.
        Dim open = NewOrder(product, vendor, 4D, "Approved")
        ' Fully billed, 10 of 10, so it is expected to be left out.
        NewOrder(product, vendor, 10D, "Approved")
        ' A closed order is left out whatever its billed quantity.
        NewOrder(product, vendor, 0D, "Closed")
        ' GetData by company, location and product type is expected to list exactly the first
        ' order.
        Dim row = amendment.GetData(company, location, TypeOf_(product), True).Tables("AmendPO").Rows.Cast(Of DataRow).Single()
        Assert.Equal(open, row("PurchaseOrderID"))
        ' The document number 12 is shown followed by a hyphen and the document date, day first.
        Assert.Equal("12-15/01/2024", row("UserDocumentNumber"))
    End Sub

    <Fact>
    Public Sub ReadsVendorAndLinesOfAnOrder()
        Dim product = NewProduct(), vendor = NewSupplier(company, "Amend vendor")
        Dim orderId = NewOrder(product, vendor, 0D, "Approved")
        ' GetVendorData is expected to return the vendor name and the order's lines.
        Dim data = amendment.GetVendorData(orderId, True)
        Assert.Equal("Amend vendor", data.Tables("AmendPOV").Rows.Cast(Of DataRow).Single()("VendorName"))
        Dim line = data.Tables("AmendPODetails").Rows.Cast(Of DataRow).Single()
        Assert.Equal({product, "10"}, {line("ProductID").ToString(), CDec(line("Quantity")).ToString("0")})
    End Sub
End Class

<Collection("Database")>
Public Class PurchasePOProductDetailsTests
    Inherits PurchaseRows
    Private ReadOnly details As New dsPOProductDetails
    Private ReadOnly company As String = NewId(), location As String = NewLocation()

    ''' <summary>An approved indent of 20 units for the product, 5 already ordered.</summary>
    Private Function NewIndent(product As String) As String
        Dim indentId = NewId()
        Db.Execute("INSERT INTO PurchaseIndent (PurchaseIndentID, DocumentID, Status, L1) VALUES (@p0, @p1, 'Approved', 'CC1')", indentId, NewDocument(company, location, "PIN", 6))
        Db.Execute("INSERT INTO PurchaseIndentProduct (PurchaseIndentProductID, PurchaseIndentID, ProductID, Quantity, POQuantity, RequiredDate) VALUES (@p0, @p1, @p2, 20, 5, '2024-03-01')", NewId(), indentId, product)
        Return indentId
    End Function

    <Fact>
    Public Sub ListsChargesDeliveryPlacesAndOpenIndents()
        ' A tax category Code, a charge in it for this company, a tax-form code type with one
        ' form, and an open indent.
        Dim product = NewProduct(), taxes = NewId(), charge = NewId(), formCategory = NewId(), form = NewId()
        Db.Execute("INSERT INTO Code (CodeID, Code, Name) VALUES (@p0, 'PT', 'Purchase taxes')", taxes)
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, Basis, IsAdd, CompanyID, TaxCatg) VALUES (@p0, 'CST', 'Central tax', 'P', 1, @p1, @p2)", charge, company, taxes)
        Db.Execute("INSERT INTO CodeType (CodeTypeID, Code, Name) VALUES (@p0, 'TF', 'Tax forms')", formCategory)
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) VALUES (@p0, 'C', 'Form C', @p1)", form, formCategory)
        ' The location is marked to be shown, as GetCharges is expected to offer it as the
        ' delivery place.
        Db.Execute("UPDATE comLocMstr SET Show = 'Y' WHERE LocationID = @p0", location)
        NewIndent(product)
        ' GetCharges takes tax category, company, location, form category, a flag and the product.
        Dim data = details.GetCharges(taxes, company, location, formCategory, False, product)
        Assert.Equal(charge, data.Tables("Charges").Rows.Cast(Of DataRow).Single()("PurchaseChargeID"))
        Assert.Equal(location, data.Tables("DeliveryTo").Rows.Cast(Of DataRow).Single()("LocationID"))
        Assert.Equal(form, data.Tables("Taxes").Rows.Cast(Of DataRow).Single()("CodeID"))
        ' The open indent is expected to show 20 − 5 = 15 still to order.
        Assert.Equal(15D, CDec(data.Tables("Indent").Rows.Cast(Of DataRow).Single()("Qty")))
    End Sub

    <Fact>
    Public Sub OffersApprovedIndentsOfACostCentreForDelivery()
        Dim product = NewProduct()
        Dim indentId = NewIndent(product)
        ' Filtered by cost centre CC1, the indent is expected with its location and the 15 units
        ' left.
        Dim row = details.GetDeliveryLoc(product, "CC1", "", "", "").Tables("Indent").Rows.Cast(Of DataRow).Single()
        Assert.Equal({indentId, location, "15"}, {row("IndentID").ToString().ToUpper(), row("DeliveryToID").ToString().ToUpper(), CDec(row("Quantity")).ToString("0")})
        ' Another cost centre finds no indent.
        Assert.Empty(details.GetDeliveryLoc(product, "CC2", "", "", "").Tables("Indent").Rows)
    End Sub

    <Fact>
    Public Sub ReadsPriceFormulasAndSettings()
        Dim product = NewProduct(), charge = NewId(), formula = NewId(), baseCharge = NewId()
        ' Every product from NewProduct is priced 10.
        Assert.Equal(10.0, details.GetProductPrice(product))
        Db.Execute("INSERT INTO PurchaseChargeFormula (PurchaseChargeFormulaID, PurchasechargeID, Code, Name) VALUES (@p0, @p1, 'F', 'On basic')", formula, charge)
        Db.Execute("INSERT INTO PurchaseChargeFormulaBase (PurchaseChargeFormulaBaseID, PurchaseChargeFormulaID, BasePurchaseChargeID, IsADD) VALUES (@p0, @p1, @p2, 1)", NewId(), formula, baseCharge)
        Assert.Equal(formula, details.GetFormula(charge).Tables("Formula").Rows.Cast(Of DataRow).Single()("PurchaseChargeFormulaID"))
        Assert.Equal(baseCharge, details.GetPCFormulaBase(formula).Tables(0).Rows.Cast(Of DataRow).Single()("BasePurchaseChargeID"))
        ' Inserted only when absent, so a value already stored decides the setting.
        Db.Execute("IF NOT EXISTS (SELECT * FROM comParameter WHERE ParamName = 'P_MultiDelivery') INSERT INTO comParameter (ParamName, ParamValue) VALUES ('P_MultiDelivery', 'y')")
        ' The expected result is derived from the stored value: True only when it is Y in any
        ' case.
        Assert.Equal(Scalar("SELECT UPPER(ParamValue) FROM comParameter WHERE ParamName = 'P_MultiDelivery'").ToString() = "Y", details.isMultiLocationDeliveryAllowed())
        Db.Execute("INSERT INTO Counters (CounterID, CompanyID, LocationID, DocumentType, SerialNumber, DocumentDate) VALUES (@p0, @p1, @p2, 'PO', 1, '2024-08-08')", NewId(), company, location)
        ' Getdocdate takes no company or location, so the row is searched by its date rather than
        ' expected alone.
        Assert.Single(details.Getdocdate().Tables(0).Select("DocumentDate = #8/8/2024#"))
    End Sub

    <Fact>
    Public Sub ListsBrandsOfTheBrandAttribute()
        ' Sets which product attribute holds brands, only if not already set. The test then reads
        ' back whatever value is stored.
        Db.Execute("IF NOT EXISTS (SELECT * FROM comParameter WHERE ParamName = 'sndBrandID') INSERT INTO comParameter (ParamName, ParamValue) VALUES ('sndBrandID', 'BRAND')")
        Dim attribute = Scalar("SELECT ParamValue FROM comParameter WHERE ParamName = 'sndBrandID'").ToString()
        ' Analysis ids are numbers, as the product attributes that join them hold them.
        Dim brand = CStr(Math.Abs(Guid.NewGuid().GetHashCode()))
        Db.Execute("INSERT INTO SndHoProductAnalysis (PROD_ANAL_ID, PROD_ATTB_ID, PROD_ANAL_NAME) VALUES (@p0, @p1, 'Acme brand')", brand, attribute)
        ' A second analysis under another attribute, with the brand id plus a trailing 1 so the
        ' number differs, expected to be left out.
        Db.Execute("INSERT INTO SndHoProductAnalysis (PROD_ANAL_ID, PROD_ATTB_ID, PROD_ANAL_NAME) VALUES (@p0, 'OTHER', 'Not a brand')", brand & "1")
        ' fillBrand's rows are searched by id and name, since other tests may add brands too.
        Dim brands = details.fillBrand().Tables(0)
        Assert.Single(brands.Select("Prod_Anal_ID = '" & brand & "'"))
        ' The listing renames the analysis name to Name.
        Assert.Empty(brands.Select("Name = 'Not a brand'"))
    End Sub
End Class

<Collection("Database")>
Public Class PurchasePORCRRTests
    Inherits PurchaseRows
    Private ReadOnly rcrr As New dsPORCRR
    ''' <summary>
    ''' Each test has its own company and location for indents and quotations.
    ''' </summary>
    Private ReadOnly company As String = NewId(), location As String = NewLocation()

    ''' <summary>An approved indent line of 20 units, 5 already ordered; returns the line id.</summary>
    Private Function NewIndentLine(product As String) As String
        Dim indentId = NewId(), line = NewId()
        Db.Execute("INSERT INTO PurchaseIndent (PurchaseIndentID, DocumentID, Status) VALUES (@p0, @p1, 'Approved')", indentId, NewDocument(company, location, "PIN", 8))
        Db.Execute("INSERT INTO PurchaseIndentProduct (PurchaseIndentProductID, PurchaseIndentID, ProductID, Quantity, POQuantity, RequiredDate, Status) VALUES (@p0, @p1, @p2, 20, 5, '2024-03-01', 'Approved')", line, indentId, product)
        Return line
    End Function

    ''' <summary>A quotation line of the vendor for the product with one charge; returns quotation and line ids.</summary>
    Private Function NewQuotationLine(product As String, vendor As String) As String()
        Dim quotationId = NewId(), line = NewId(), charge = NewId()
        Db.Execute("INSERT INTO Quotation (QuotationID, DocumentID, VendorID, Status) VALUES (@p0, @p1, @p2, 'CQC')", quotationId, NewDocument(company, location, "QTN", 9), vendor)
        Db.Execute("INSERT INTO QuotationProduct (QuotationProductID, QuotationId, ProductID, Qauntity, BasicPrice, LandedCost, Status) VALUES (@p0, @p1, @p2, 15, 8, 8.4, 'CQC')", line, quotationId, product)
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, Basis, IsAdd) VALUES (@p0, 'VAT', 'Vat', 'P', 1)", charge)
        Db.Execute("INSERT INTO QuotationProductCharge (QuotationProductChargeID, QuotationProductID, PurchaseChargeID, Sr_No, ChargeRate, ChargeOn, ChargeValue, CalcChargeRate) VALUES (@p0, @p1, @p2, 1, 5, 120, 6, 0.4)", NewId(), line, charge)
        Return {quotationId, line, charge}
    End Function

    <Fact>
    Public Sub ListsTypesVendorsDefinitionsAndAddresses()
        Dim product = NewProduct(), vendor = NewSupplier(company, "Approved vendor"), definition = NewId()
        Assert.Equal(TypeOf_(product), rcrr.GetProductType(TypeOf_(product)).Tables(0).Rows.Cast(Of DataRow).Single()("ProductTypeID"))
        ' GetVendor takes no filter, so the vendor is searched by name and id among all suppliers.
        Assert.Single(rcrr.GetVendor().Tables("Vendor").Select("SupplierName = 'Approved vendor' AND supplierID = '" & vendor & "'"))
        Db.Execute("INSERT INTO PurchaseOrderDefination (PurchaseOrderDefinationID, Code, Name, LocationID) VALUES (@p0, 'IMP', 'Import', @p1)", definition, location)
        ' GetPODefn by location is expected to return this test's definition alone.
        Assert.Equal(definition, rcrr.GetPODefn(location).Tables("PODefn").Rows.Cast(Of DataRow).Single()("PurchaseOrderDefinationID"))
        Assert.Single(rcrr.GetApprovedVendor(vendor).Tables("ApVendorRs").Rows)
        ' The address type key is the first 8 characters of a fresh id.
        Dim address = NewId(), kind = NewId().Substring(0, 8)
        Db.Execute("INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES (@p0, 'AddrType', @p0, 'Office')", kind)
        ' Address1 ends with a space and Address2 is 9.
        Db.Execute("INSERT INTO comAddress (AddressID, AddrType, PartyType, PartyCode, Address1, Address2) VALUES (@p0, @p1, 'S', 'S-RC', 'Lane ', '9')", address, kind)
        ' The address text is expected as the type description, a colon, two spaces, then the two
        ' lines joined: Office:  Lane 9.
        Assert.Equal("Office:  Lane 9", rcrr.GetAddressID(vendor, "S-RC").Tables("Address").Rows.Cast(Of DataRow).Single()("ADDR"))
    End Sub

    <Fact>
    Public Sub ListsQuotedProductsThatIndentsStillNeed()
        ' Both products are quoted by the same vendor, but only the needed one has an open indent
        ' line.
        Dim needed = NewProduct(), covered = NewProduct(), vendor = NewSupplier(company)
        NewIndentLine(needed)
        Dim offer = NewQuotationLine(needed, vendor)
        NewQuotationLine(covered, vendor)
        ' Single with a predicate requires exactly one row for this vendor. The covered product,
        ' quoted but not needed by any indent, is expected to be left out.
        Dim row = rcrr.GetDetails(company, location, "", False).Tables("Product").Rows.Cast(Of DataRow).Single(Function(r) r("VendorID").ToString() = vendor)
        Assert.Equal({needed, offer(1)}, {row("ProductID").ToString(), row("QuotationProductID").ToString()})
        ' GetCharges is expected to include the charge of the needed product's quotation line.
        Assert.Single(rcrr.GetCharges().Tables("Charges").Select("QuotationProductID = '" & offer(1) & "'"))
    End Sub

    <Fact>
    Public Sub SchedulesOpenIndentLinesOfTheLocation()
        Dim product = NewProduct()
        Dim line = NewIndentLine(product)
        ' The schedule table is named Schdule. This line's row is expected to carry the 20 − 5 =
        ' 15 units still to order.
        Dim row = rcrr.GetSchedule(False, product, location).Tables("Schdule").Rows.Cast(Of DataRow).Single(Function(r) r("PurchaseIndentProductID").ToString() = line)
        Assert.Equal(15D, CDec(row("Quantity")))
        ' ProductScheduleSchema(Nothing) is expected to build tables named ProductRS and
        ' schemaScheduleRs, each with a product column first.
        Dim schema = rcrr.ProductScheduleSchema(Nothing)
        schema.Tables("ProductRS").Rows.Add(product)
        schema.Tables("schemaScheduleRs").Rows.Add(product)
        ' After AddRowtoDataTable the default views of both tables are expected to show no rows.
        rcrr.AddRowtoDataTable(schema)
        Assert.Equal(0, schema.Tables("ProductRS").DefaultView.Count + schema.Tables("schemaScheduleRs").DefaultView.Count)
    End Sub

    <Fact>
    Public Sub RaisesOrderForEachVendorFromQuotations()
        Dim product = NewProduct(), vendor = NewSupplier(company), year = NewId()
        Dim line = NewIndentLine(product)
        Dim offer = NewQuotationLine(product, vendor)
        ' Set only if absent, so an existing value stays.
        Db.Execute("IF NOT EXISTS (SELECT * FROM comParameter WHERE ParamName = 'IsPODefID') INSERT INTO comParameter (ParamName, ParamValue) VALUES ('IsPODefID', 'N')")
        Dim data As New DataSet
        Dim document = DatedTable("Document", {"LoginDate"}, "CompanyID", "LocationID", "LobID", "YearID", "LoginDate", "CurrencyID")
        document.Rows.Add(company, location, NewId(), year, #8/1/2024#, NewId())
        data.Tables.Add(document)
        ' IsDetail is Y and payment terms Advance, with 15 credit days. Empty texts stand for the
        ' optional ids.
        Dim details = DatedTable("Details", {"ValidFrom", "ValidUpto"}, "VendorID", "IsDetail", "OrderDefinitionID", "UserDocumentNo", "AddressID", "TransportID", "PaymentTerms", "DelInstructions", "SpecialInstruction", "CreditDays", "ValidFrom", "ValidUpto", "RefNo", "PaymentTermsID")
        details.Rows.Add(vendor, "Y", "", "", "", "", "Advance", "", "", "15", #8/1/2024#, #12/31/2024#, "", "")
        data.Tables.Add(details)
        Dim lines = DatedTable("PODetails", {"DeliveryDate"}, "VendorID", "ProductCQCQuotationID", "QuotationID", "QuotationProductID", "ProductID", "Description", "StandardID", "BrandID", "Quantity", "DeliveryDate", "DeliveryTo", "BasicPrice", "LandedCost", "FormID", "IndentProductID")
        ' 12 units at basic 8 and landed 8.4, delivered to the location, taken against the indent
        ' line.
        lines.Rows.Add(vendor, DBNull.Value, offer(0), offer(1), product, "Bags", DBNull.Value, DBNull.Value, "12", #8/20/2024#, location, "8", "8.4", "", line)
        data.Tables.Add(lines)
        data.Tables.Add(Table("Charges", "QuotationProductID", "ChargeID", "Sr_No", "FormulaID", "ChargeRate", "ChargeOn", "ChargeValue", "CalcChargeRate"))
        ' The order charge is rate 5 on 12 × 8 = 96, giving 4.8, which over 12 units is 0.4 a
        ' unit.
        data.Tables("Charges").Rows.Add(offer(1), offer(2), "1", DBNull.Value, "5", "96", "4.8", "0.4")
        ' The last argument U1 is expected as the order document's creator.
        Dim result = rcrr.InsertData(data, "True", True, "Raw", "MUM", TypeOf_(product), "U1")
        ' The message starts with a space and has two CR-LF pairs before the number.
        Assert.Equal(" PO Updated Successfully." & vbCrLf & vbCrLf & "Document Number: 1" & vbCrLf, result)
        ' One order with one line is expected for this vendor.
        Dim ordered = Db.Query("SELECT PurchaseOrder.PurchaseOrderID, PurchaseOrder.PaymentTerms, PurchaseOrderProduct.Quantity FROM PurchaseOrder INNER JOIN PurchaseOrderProduct ON PurchaseOrderProduct.PurchaseOrderID = PurchaseOrder.PurchaseOrderID WHERE PurchaseOrder.AccountID = @p0", vendor).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Advance", "12"}, {ordered(1).ToString(), CDec(ordered(2)).ToString("0")})
        Dim header = Db.Query("SELECT Document.DocumentType, Document.UserDocumentNumber, Document.CreatedBy FROM Document INNER JOIN PurchaseOrder ON PurchaseOrder.DocumentID = Document.DocumentID WHERE PurchaseOrder.PurchaseOrderID = @p0", ordered(0)).Rows(0)
        Assert.Equal({"PO", "1", "U1"}, {header(0).ToString(), header(1).ToString(), header(2).ToString()})
        Assert.Equal(4.8D, CDec(Scalar("SELECT ChargeValue FROM PurchaseOrderProductCharge WHERE PurchaseOrderID = @p0", ordered(0))))
        ' The indent line already had 5 ordered; adding the 12 gives 17.
        Assert.Equal(17D, CDec(Scalar("SELECT POQuantity FROM PurchaseIndentProduct WHERE PurchaseIndentProductID = @p0", line)))
        ' GetDocDate is expected to return the login date from the Document table.
        Assert.Equal(#8/1/2024#, CDate(rcrr.GetDocDate(True, False, False, company, location).Tables("DocDate").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ReadsSupplierAddressesInsideATransaction()
        Dim vendor = NewSupplier(company), address = NewId()
        ' A supplier code derived from the address id, which the address uses as its party code so
        ' the two join.
        Db.Execute("UPDATE comSuppMstr SET SupplierCode = @p1 WHERE SupplierID = @p0", vendor, "SC" & address.Substring(0, 6))
        Db.Execute("INSERT INTO comAddress (AddressID, PartyCode) VALUES (@p0, @p1)", address, "SC" & address.Substring(0, 6))
        Using connection As New System.Data.SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP"))
            connection.Open()
            Dim transaction = connection.BeginTransaction()
            ' GetSupplierAddress reads inside the caller's transaction and is expected to return
            ' the address id.
            Assert.Equal(address, rcrr.GetSupplierAddress(connection, transaction, vendor).Tables("addressid").Rows.Cast(Of DataRow).Single()(0).ToString().ToUpper())
            transaction.Commit()
        End Using
        Db.Execute("IF NOT EXISTS (SELECT * FROM comParameter WHERE ParamName = 'P_MultiDelivery') INSERT INTO comParameter (ParamName, ParamValue) VALUES ('P_MultiDelivery', 'y')")
        ' The expected value follows whatever P_MultiDelivery value is stored.
        Assert.Equal(Scalar("SELECT UPPER(ParamValue) FROM comParameter WHERE ParamName = 'P_MultiDelivery'").ToString() = "Y", rcrr.isMultiLocationDeliveryAllowed())
        Dim formula = NewId(), baseCharge = NewId()
        ' A base with IsADD 0 (subtracting) is still expected to be listed.
        Db.Execute("INSERT INTO PurchaseChargeFormulaBase (PurchaseChargeFormulaBaseID, PurchaseChargeFormulaID, BasePurchaseChargeID, IsADD) VALUES (@p0, @p1, @p2, 0)", NewId(), formula, baseCharge)
        Assert.Equal(baseCharge, rcrr.GetPCFormulaBase(formula).Tables(0).Rows.Cast(Of DataRow).Single()("BasePurchaseChargeID"))
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseIndentInquiryTests
    Inherits PurchaseRows
    Private ReadOnly indents As New dsIndentInquiry
    Private ReadOnly company As String = NewId(), location As String = NewLocation()

    ''' <summary>An approved indent with one approved line of the product; returns indent and line ids.</summary>
    Private Function NewIndent(product As String, quantity As Decimal) As String()
        Dim indentId = NewId(), line = NewId()
        Db.Execute("INSERT INTO PurchaseIndent (PurchaseIndentID, DocumentID, Status) VALUES (@p0, @p1, 'Approved')", indentId, NewDocument(company, location, "PIN", 4))
        Db.Execute("INSERT INTO PurchaseIndentProduct (PurchaseIndentProductID, PurchaseIndentID, ProductID, Quantity, POQuantity, RequiredDate, Status) VALUES (@p0, @p1, @p2, @p3, 0, '2024-05-01', 'Approved')", line, indentId, product, quantity)
        Return {indentId, line}
    End Function

    <Fact>
    Public Sub ListsProductTypesAndProducts()
        Dim product = NewProduct()
        Assert.Equal(TypeOf_(product), indents.GetProductType(TypeOf_(product)).Tables("ProductType").Rows.Cast(Of DataRow).Single()("ProductTypeId"))
        Assert.Equal(product, indents.GetProduct(TypeOf_(product)).Tables("Product").Rows.Cast(Of DataRow).Single()("ProductID"))
    End Sub

    <Fact>
    Public Sub GathersApprovedIndentLinesByProduct()
        Dim product = NewProduct()
        ' Two indents of one product, 10 and 15 units.
        Dim first = NewIndent(product, 10D), second = NewIndent(product, 15D)
        Dim data = indents.OpenIndent(company, location, #5/1/2024#, "")
        ' Rows are picked by product id.
        Dim row = data.Tables("Product").Rows.Cast(Of DataRow).Single(Function(r) r("ProductID").ToString() = product)
        ' The indent quantities are summed: 10 + 15 = 25.
        Assert.Equal(25D, CDec(row("Quantity")))
        ' PINProductID lists the quoted line ids of every indent line behind the product.
        Assert.Contains(Quoted(first(1)), row("PINProductID").ToString())
        Assert.Contains(Quoted(second(1)), row("PINProductID").ToString())
        ' The schedule keeps one row per indent line, so two here.
        Assert.Equal(2, data.Tables("Schedule").Select("ProductID = '" & product & "'").Length)
    End Sub

    <Fact>
    Public Sub SendsInquiriesToAssignedVendorsAndMarksIndents()
        Dim product = NewProduct(), vendor = NewSupplier(company), other = NewSupplier(company)
        Dim indent = NewIndent(product, 10D)
        Dim data As New DataSet
        Dim vendors = DatedTable("VendorDetails", {"DocumentDate"}, "VendorID", "DocumentDate", "CompanyID", "LocationID", "LobID", "YearID", "Remarks", "ReferenceNo", "ProductID", "StandardID", "MinOrderQuantity")
        ' The first vendor's row carries remarks, reference R-9 and minimum quantity 10.
        vendors.Rows.Add(vendor, #5/2/2024#, company, location, NewId(), NewId(), "Please quote", "R-9", product, "", "10")
        ' The second vendor appears in the vendor table but not in the vendor array passed below.
        vendors.Rows.Add(other, #5/2/2024#, company, location, NewId(), NewId(), DBNull.Value, DBNull.Value, product, "", "10")
        data.Tables.Add(vendors)
        data.Tables.Add(Table("IndentProduct", "ProductID", "IndentID"))
        data.Tables("IndentProduct").Rows.Add(product, indent(0))
        Dim products As New DataSet
        products.Tables.Add(Table("Product", "ProductID", "PinProductID", "VendorAssign"))
        ' The quoted indent line id and VendorAssign Y.
        products.Tables(0).Rows.Add(product, Quoted(indent(1)), "Y")
        ' Only the first vendor is in the vendor array, and only that vendor is expected to get an
        ' inquiry.
        Dim result = indents.InsertData(data, company, location, NewId(), #5/2/2024#, "", NewId(), "1", {vendor}, products, "buyer")
        Assert.Equal("Successfully Updated." & vbCrLf & vbCrLf & "Document Number: 1" & vbCrLf, result)
        Dim inquiry = Db.Query("SELECT PurchaseInquiry.ReferenceNo, PurchaseInquiryProduct.MinOrderQuantity FROM PurchaseInquiry INNER JOIN PurchaseInquiryProduct ON PurchaseInquiryProduct.PurchaseInquiryID = PurchaseInquiry.PurchaseInquiryID WHERE PurchaseInquiry.VendorID = @p0", vendor).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"R-9", "10"}, {inquiry(0).ToString(), CDec(inquiry(1)).ToString("0")})
        ' The second vendor gets no inquiry even though it is in the vendor table.
        Assert.Empty(Db.Query("SELECT * FROM PurchaseInquiry WHERE VendorID = @p0", other).Rows)
        ' Both the indent line and its indent move to status Inquiry.
        Assert.Equal("Inquiry", Scalar("SELECT Status FROM PurchaseIndentProduct WHERE PurchaseIndentProductID = @p0", indent(1)))
        Assert.Equal("Inquiry", Scalar("SELECT Status FROM PurchaseIndent WHERE PurchaseIndentID = @p0", indent(0)))
        Assert.Equal(#5/2/2024#, CDate(indents.GetDocDate(company, location).Tables("DocDate").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub FindsOpenStatementForAProduct()
        Dim product = NewProduct()
        ' An open comparative statement for the product.
        Db.Execute("INSERT INTO ProductCQC (PurchaseCQCID, DocumentID, ProductID, Status) VALUES (@p0, @p1, @p2, 'New')", NewId(), NewId(), product)
        ' Check_Valid_CQC is expected to find it for this product and nothing for another.
        Assert.Single(indents.Check_Valid_CQC(product, "").Tables("IndentProduct").Rows)
        Assert.Empty(indents.Check_Valid_CQC(NewProduct(), "").Tables("IndentProduct").Rows)
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseAssignVendorsTests
    Inherits PurchaseRows

    <Fact>
    Public Sub SplitsCompanyVendorsIntoAssignedAndOthers()
        ' A local company, since this class needs no shared fields.
        Dim company = NewId(), product = NewProduct()
        Dim assigned = NewSupplier(company, "Assigned"), free = NewSupplier(company, "Free")
        ' A supplier of another company, expected in neither list.
        NewSupplier(NewId(), "Elsewhere")
        Db.Execute("INSERT INTO ProductVendor (ProductVendorID, ProductID, VendorID) VALUES (@p0, @p1, @p2)", NewId(), product, assigned)
        ' FillLists is expected to split the company's suppliers into those assigned to the
        ' product and the rest.
        Dim lists = New dsAssignVendors().FillLists(product, company)
        ' The assigned list names the column VendorName.
        Assert.Equal({"Assigned"}, lists.Tables("Vendor").AsEnumerable().Select(Function(r) r("VendorName").ToString()))
        ' The other list names the column SupplierName.
        Assert.Equal({"Free"}, lists.Tables("Vendor1").AsEnumerable().Select(Function(r) r("SupplierName").ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseSupplierFormTests
    Inherits PurchaseRows
    Private ReadOnly suppliers As New dsSupplierForm
    ''' <summary>
    ''' The location belongs to this test's company, since the supplier form links suppliers to
    ''' locations.
    ''' </summary>
    Private ReadOnly company As String = NewId(), location As String = NewLocation(company)

    ''' <summary>
    ''' The supplier's data as the form sends it. supplierId is DBNull for a new supplier, and
    ''' AccountCode repeats the supplier code.
    ''' </summary>
    Private Function Details(code As String, name As String, supplierId As Object) As DataSet
        Dim data As New DataSet
        data.Tables.Add(Table("Supplier", "SupplierID", "SupplierCode", "SupplierName", "SupplierShortName", "SupplierType", "Approved", "LocImp", "AccountCode", "AccountID"))
        data.Tables(0).Rows.Add(supplierId, code, name, "Short", "RM", "Y", "L", code, NewId())
        Return data
    End Function

    ''' <summary>
    ''' One office address and one registration of the same address type.
    ''' </summary>
    Private Function Addresses(city As String, registration As String) As DataSet
        Dim data As New DataSet
        data.Tables.Add(Table("Adr", "AddrType", "ContactPerson", "Address1", "Address2", "Address3", "City", "State", "Country", "Phone", "Fax", "Email", "PIN", "Mobile", "Website"))
        data.Tables("Adr").Rows.Add("OFF", "Ravi", "1 Main Road", "", "", city, "", "", "", "", "", "", "", "")
        data.Tables.Add(Table("Reg", "AddrType", "RegId", "RegValue"))
        data.Tables("Reg").Rows.Add("OFF", registration, "GST-1")
        Return data
    End Function

    ''' <summary>
    ''' The supplier is linked to this test's location.
    ''' </summary>
    Private Function Locations() As DataSet
        Dim data As New DataSet
        data.Tables.Add(Table("Locations", "LocShortName", "LocationID"))
        data.Tables(0).Rows.Add("PL", location)
        Return data
    End Function

    Private Function Insert(code As String, registration As String) As String
        ' InsertData is expected to return the supplier code.
        Assert.Equal(code, suppliers.InsertData(Details(code, "Supplier " & code, DBNull.Value), Addresses("Pune", registration), Locations(), company, ""))
        Return Scalar("SELECT SupplierID FROM comSuppMstr WHERE SupplierCode = @p0", code).ToString().ToUpper()
    End Function

    <Fact>
    Public Sub SavesSupplierWithAccountLocationsAndAddress()
        ' The code is the first 10 characters of a fresh id, unique for each test.
        Dim code = NewId().Substring(0, 10), registration = NewId()
        Dim supplier = Insert(code, registration)
        ' The account is expected under the supplier's own id, with type SUPP.
        Assert.Equal("SUPP", Scalar("SELECT AccountType FROM faChartOfAccounts WHERE AccountID = @p0", supplier))
        ' FillDetails is expected to return the address, registration and location rows.
        Dim found = suppliers.FillDetails(location, "comSuppMstr.SupplierCode = '" & code & "'", company)
        Assert.Equal("Pune", found.Tables("Adr").Rows.Cast(Of DataRow).Single()("City"))
        Assert.Equal(registration, found.Tables("Reg").Rows.Cast(Of DataRow).Single()("RegId"))
        Assert.Equal(location, found.Tables("Dtl").Rows.Cast(Of DataRow).Single()("LocationID"))
        Assert.Equal(supplier, suppliers.SearchSupplier(location, "comSuppMstr.SupplierCode = '" & code & "'").Tables("Hdr").Rows.Cast(Of DataRow).Single()("SupplierID"))
    End Sub

    <Fact>
    Public Sub EditsSupplierAndItsAddress()
        Dim code = NewId().Substring(0, 10), registration = NewId()
        Dim supplier = Insert(code, registration)
        ' UpdateData with the supplier's id renames it; an empty string is expected back.
        Assert.Equal("", suppliers.UpdateData(Details(code, "Renamed " & code, supplier), Addresses("Nashik", registration), Locations(), ""))
        ' The account name follows the supplier name.
        Assert.Equal("Renamed " & code, Scalar("SELECT AccountName FROM faChartOfAccounts WHERE AccountID = @p0", supplier))
        ' The address is keyed by the supplier's id in PartyID.
        Assert.Equal("Nashik", Scalar("SELECT City FROM comAddress WHERE PartyID = @p0", supplier))
        ' Exactly one registration remains for the supplier's address, so saving replaces rather
        ' than adds.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM comregistration INNER JOIN comAddress ON comAddress.AddressID = comregistration.AddressID WHERE PartyID = @p0", supplier)))
        ' Exactly one location link remains too.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM comSuppLocDtl WHERE SupplierID = @p0", supplier)))
    End Sub

    <Fact>
    Public Sub CodeOrNameInUseIsNotUnique()
        Dim code = NewId().Substring(0, 10)
        Dim supplier = Insert(code, NewId())
        ' A used code with another name is not unique.
        Assert.False(suppliers.IsUniqueCode(code, "Someone else", "", company))
        ' A used name with another code is not unique.
        Assert.False(suppliers.IsUniqueCode("OTHER", "Supplier " & code, "", company))
        ' The supplier's own code and name are unique when its own id is passed.
        Assert.True(suppliers.IsUniqueCode(code, "Supplier " & code, supplier, company))
    End Sub

    <Fact>
    Public Sub NumbersNewCodesFromTheNamePrefix()
        ' Sets how many name letters start a supplier code, only if not set.
        Db.Execute("IF NOT EXISTS (SELECT * FROM comParameter WHERE ParamName = 'SupplierCodeChar') INSERT INTO comParameter (ParamName, ParamValue) VALUES ('SupplierCodeChar', '3')")
        ' The stored letter count, whatever it is, drives the expected prefix.
        Dim letters = CInt(Scalar("SELECT ParamValue FROM comParameter WHERE ParamName = 'SupplierCodeChar'"))
        ' GUID text has only the letters A to F, so the name is padded with X to at least 12
        ' letters. That keeps the next Substring in range for counts up to 12.
        Dim name = New String(NewId().Where(Function(c) Char.IsLetter(c)).ToArray()).PadRight(12, "X"c)
        Dim prefix = name.Substring(0, letters).ToUpper()
        ' With a count of 0 the expected prefix is A.
        If letters = 0 Then prefix = "A"
        ' The code "NEW" is sent, yet a generated code is expected back.
        Dim first = suppliers.InsertData(Details("NEW", name, DBNull.Value), Addresses("Pune", NewId()), Locations(), company, "")
        ' The generated code is the prefix followed by exactly five digits.
        Assert.Matches("^" & prefix & "[0-9]{5}$", first)
        ' The next supplier with the same prefix is expected to get the next number, for example
        ' ABC00007 then ABC00008.
        Assert.Equal(prefix & (CInt(first.Substring(prefix.Length)) + 1).ToString("00000"), suppliers.InsertData(Details("NEW", name & " two", DBNull.Value), Addresses("Pune", NewId()), Locations(), company, ""))
    End Sub

    <Fact>
    Public Sub ListsAccountsLocationsAndRegistrationTypes()
        ' The first 8 characters of a fresh id make a supplier type unique to this test.
        Dim supplierType = NewId().Substring(0, 8), account = NewId(), registration = NewId()
        Dim supplier = NewSupplier(company)
        Db.Execute("UPDATE comSuppMstr SET SupplierType = @p1 WHERE SupplierID = @p0", supplier, supplierType)
        ' GetAccounts by type is expected to find exactly this supplier.
        Assert.Single(suppliers.GetAccounts(supplierType).Tables("Supplier").Rows)
        ' A control account, which GetAccount is expected to list in a table named Location.
        Db.Execute("INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, isCtrlAccount) VALUES (@p0, 'CTRL', 'Creditors', 1)", account)
        Assert.Single(suppliers.GetAccount(New DataSet).Tables("Location").Select("AccountID = '" & account & "'"))
        ' The location is marked active so it can be listed.
        Db.Execute("UPDATE comLocMstr SET IsActive = 'Y' WHERE LocationID = @p0", location)
        ' A lookup row whose key and type are both the supplier type, with description Kind.
        Db.Execute("INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES (@p0, @p0, 'X', 'Kind')", supplierType)
        Dim places As New DataSet, kinds As New DataSet, addressTypes As New DataSet
        ' FillComboData fills the three data sets passed in, rather than returning one.
        suppliers.FillComboData(company, supplierType, places, kinds, addressTypes)
        Assert.Equal(location, places.Tables("Location").Rows.Cast(Of DataRow).Single()("LocationId"))
        Assert.Equal("Kind", addressTypes.Tables("AddType").Rows.Cast(Of DataRow).Single()("DataDesc"))
        Db.Execute("INSERT INTO RegType (RegId, RegName, RegType) VALUES (@p0, 'GST', @p1)", registration, supplierType)
        ' The registration type is listed by supplier type.
        Assert.Equal(registration, suppliers.FillReg(supplierType).Tables("Registration").Rows.Cast(Of DataRow).Single()("RegId").ToString().ToUpper())
        Db.Execute("IF NOT EXISTS (SELECT * FROM comParameter WHERE ParamName = 'IsSupplierAuto') INSERT INTO comParameter (ParamName, ParamValue) VALUES ('IsSupplierAuto', 'Y')")
        ' getParam is expected to return whatever IsSupplierAuto value is stored.
        Assert.Equal(Scalar("SELECT ParamValue FROM comParameter WHERE ParamName = 'IsSupplierAuto'"), suppliers.getParam())
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseRateInstiTests
    Inherits PurchaseRows
    Private ReadOnly rates As New dsRateInsti
    ''' <summary>
    ''' A customer, and a location under this company.
    ''' </summary>
    Private ReadOnly company As String = NewId(), location As String = NewLocation(company), customer As String = NewId()
    ''' <summary>
    ''' Four-character SND company and location ids and a SND account id.
    ''' </summary>
    Private ReadOnly sndCompany As String = NewId().Substring(0, 4), sndLocation As String = NewId().Substring(0, 4), sndAccount As String = NewId()
    ' SND product ids are numbers, as the product combinations that join them hold them.
    Private ReadOnly currency As String = NewId(), product As String = CStr(Math.Abs(Guid.NewGuid().GetHashCode()))

    ''' <summary>A customer of the location with its SND account, an active SND product and a rupee rate for 2024.</summary>
    Public Sub New()
        ' The location is mapped to the SND location and marked active.
        Db.Execute("UPDATE comLocMstr SET SND_LOC_ID = @p1, IsActive = 'Y' WHERE LocationID = @p0", location, sndLocation)
        Db.Execute("INSERT INTO SndHoLocation (COM_ID, LOC_ID, LOC_NAME) VALUES (@p0, @p1, 'Plant')", sndCompany, sndLocation)
        ' A customer linked to the location with its SND account, an active debtor account with an
        ' active limit, an active product, and a non-default currency.
        Db.Execute("INSERT INTO comCustomerMstr (CustomerID, CustomerCode, CustomerName) VALUES (@p0, 'C1', 'Hospital')", customer)
        Db.Execute("INSERT INTO comCustomerLoc (CustomerID, LocationID, SND_ACC_ID) VALUES (@p0, @p1, @p2)", customer, location, sndAccount)
        Db.Execute("INSERT INTO SndAccounts (LOC_ID, COM_ID, ACC_ID, ACC_NAME, ACC_TYPE) VALUES (@p0, @p1, @p2, 'Hospital', 'D')", sndLocation, sndCompany, sndAccount)
        Db.Execute("INSERT INTO SndAccountLimit (LOC_ID, COM_ID, ACC_ID, ISACTIVE) VALUES (@p0, @p1, @p2, 'Y')", sndLocation, sndCompany, sndAccount)
        Db.Execute("INSERT INTO SndHoProduct (PROD_ID, PROD_CODE, PROD_NAME, ISACTIVE, PROD_IDENTITY) VALUES (@p0, 'T1', 'Tablet', 'Y', 'F')", product)
        Db.Execute("INSERT INTO Currency (CurrencyID, Code, Name, CompanyID, [DEFAULT]) VALUES (@p0, 'USD', 'Dollar', @p1, 'N')", currency, company)
        ' The currency rate of 80 covers the whole year.
        Db.Execute("INSERT INTO CurrencyDtls (CurrencyId, FromDate, ToDate, PExchangeRate, SExchangeRate, ExchangeRate) VALUES (@p0, '2024-01-01', '2024-12-31', 80, 80, 80)", currency)
    End Sub

    ''' <summary>
    ''' Saves a special price for the product under this test's ids, for one month.
    ''' </summary>
    Private Sub Insert(price As String)
        Dim data As New DataSet
        data.Tables.Add(Table("Product", "ProductID", "ProductInstPrice", "MRP"))
        ' The price is text, with MRP 30.
        data.Tables(0).Rows.Add(product, price, "30")
        Assert.Equal("Special Price Saved Successfully.", rates.InsertData(sndCompany, location, customer, #4/1/2024#, #4/30/2024#, data, sndLocation, "ADM", #4/1/2024#, "127.0.0.1", currency))
    End Sub

    <Fact>
    Public Sub SavesSpecialPriceAndShowsItConverted()
        ' A price of 2.5 in the currency.
        Insert("2.5")
        Dim row = rates.OpenProductAccDetails(location, customer, #4/1/2024#, #4/30/2024#, currency, company).Tables("ProdDtls").Rows.Cast(Of DataRow).Single()
        ' SUM_INST is 2.5 × 80 = 200, shown with three decimals and padded, so it is trimmed.
        Assert.Equal({"Tablet", "Y", "200.000"}, {row("PROD_NAME").ToString(), row("Status").ToString(), row("SUM_INST").ToString().Trim()})
        ' A date inside the saved month finds the special price.
        Assert.Single(rates.CheckSProd(New DataSet, currency, location, customer, #4/10/2024#, #4/10/2024#).Tables("Special").Rows)
        Assert.Single(rates.getCurrencyDtls(company, currency, #4/1/2024#, #4/30/2024#).Tables("CurrencyDtls").Rows)
    End Sub

    <Fact>
    Public Sub DeactivatesSpecialPrice()
        Insert("2.5")
        Dim details As New DataSet
        ' Prices to deactivate are named by product and date range.
        Dim prices = DatedTable("Prices", {"From_DATE", "TO_DATE"}, "PROD_ID", "From_DATE", "TO_DATE")
        prices.Rows.Add(product, #4/1/2024#, #4/30/2024#)
        details.Tables.Add(prices)
        Assert.Equal("Special Price Deactivated Successfully.", rates.DeleteProdPriceDtls(details, location, customer))
        ' Deactivation sets IsActive to N rather than deleting.
        Assert.Equal("N", Scalar("SELECT IsActive FROM ExpProductPrice WHERE PROD_ID = @p0", product))
        ' An inactive price is no longer found.
        Assert.Empty(rates.CheckSProd(New DataSet, currency, location, customer, #4/10/2024#, #4/10/2024#).Tables("Special").Rows)
    End Sub

    <Fact>
    Public Sub ListsCustomersLocationsAndProducts()
        Assert.Equal(customer, rates.OpenInstCustomers(location, sndCompany).Tables("CustData").Rows.Cast(Of DataRow).Single()("CustomerID").ToString().ToUpper())
        Assert.Equal(sndAccount, rates.GetSndAcc_Id(sndLocation, customer))
        Assert.Equal(location, rates.FillLocation(company).Tables("ExsistInfo").Rows.Cast(Of DataRow).Single()("LocationID").ToString().ToUpper())
        ' OpenProduct with an empty argument lists the product.
        Assert.Single(rates.OpenProduct("").Tables("ProdDt").Select("PROD_ID = '" & product & "'"))
        ' Passing the product's id is expected to leave that product out.
        Assert.Empty(rates.OpenProduct(product).Tables("ProdDt").Select("PROD_ID = '" & product & "'"))
        Assert.Equal("Hospital", rates.GetAccMasters("", sndLocation, sndCompany).Tables("SND_ACC_MAST").Rows.Cast(Of DataRow).Single()("ACC_NAME"))
    End Sub

    <Fact>
    Public Sub FindsPricesKeptUnderTheSndAccount()
        ' A price stored under the SND location and account, for a later month.
        Db.Execute("INSERT INTO ExpProductPrice (LOC_ID, Acc_ID, PROD_ID, Inst_Price, From_Date, To_Date, IsActive, CurrencyID) VALUES (@p0, @p1, @p2, 3, '2024-05-01', '2024-05-31', 'Y', @p3)", sndLocation, sndAccount, product, currency)
        Dim row = rates.OpenProductAccData("", sndCompany).Tables("ProdAccData").Rows.Cast(Of DataRow).Single()
        ' The from date is shown as day first, padded, so it is trimmed.
        Assert.Equal({"Hospital", "Dollar", "01/05/2024"}, {row("ACC_NAME").ToString(), row("Name").ToString(), row("FROM_DATE").ToString().Trim()})
    End Sub

    <Fact>
    Public Sub FormatsDatesForScreenAndDatabase()
        ' The screen form is expected month first.
        Assert.Equal("04/09/2024", rates.DateInUIFormat(#4/9/2024#))
        ' The database form is expected day first; StartsWith allows more text after the date.
        Assert.StartsWith("09/04/2024", rates.DateInDBFormat(#4/9/2024#))
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseOrderEntryTests
    Inherits PurchaseRows
    Private ReadOnly orders As New dsOrder
    ''' <summary>
    ''' A location under this company and a LOB.
    ''' </summary>
    Private ReadOnly company As String = NewId(), location As String = NewLocation(company), lob As String = NewId()

    <Fact>
    Public Sub ListsCustomersOfTheLocation()
        Dim customer = NewId()
        ' A customer at the location with an account keyed by its id, of type CUST.
        Db.Execute("INSERT INTO comCustomerMstr (CustomerID, CustomerCode, CustomerName) VALUES (@p0, 'C9', 'Clinic')", customer)
        Db.Execute("INSERT INTO comCustomerLoc (CustomerID, LocationID) VALUES (@p0, @p1)", customer, location)
        Db.Execute("INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, AccountType) VALUES (@p0, 'C9', 'Clinic', 'CUST')", customer)
        Assert.Equal("Clinic", orders.FillCustomers(company, location).Tables("Customers").Rows.Cast(Of DataRow).Single()("AccountName"))
    End Sub

    <Fact>
    Public Sub SavesOrderAndOpensItWithItsLines()
        Dim first = NewProduct(), second = NewProduct(), account = NewId()
        Dim data As New DataSet
        ' Each row holds the whole order header plus one product line.
        Dim lines = DatedTable("Order", {"DocumentDate", "LoginDate", "RefDate"}, "YearID", "DocumentDate", "LoginDate", "Remarks", "User", "AccountID", "RefNo", "RefDate", "Status", "ProductId", "Quantity")
        Dim year = NewId()
        ' Two lines of one order with reference PO-77, 5 and 7 units.
        lines.Rows.Add(year, #9/1/2024#, #9/1/2024#, "Urgent", "clerk", account, "PO-77", #8/30/2024#, "New", first, "5")
        lines.Rows.Add(year, #9/1/2024#, #9/1/2024#, "Urgent", "clerk", account, "PO-77", #8/30/2024#, "New", second, "7")
        data.Tables.Add(lines)
        ' InsertData is expected to report order number 1.
        Assert.Equal("Order No. : 1 Inserted Successfully", orders.InsertData(company, location, lob, data, NewId(), "1"))
        ' Filtered by reference and company, the two line rows are expected to make one order.
        Dim order = orders.OpenOrders(company, location, lob, "PvcOrder.RefNo = 'PO-77' AND Document.CompanyID = '" & company & "'").Tables("Order").Rows.Cast(Of DataRow).Single()
        ' The order has document type PVPO, and its preparer comes from the User column.
        Assert.Equal({"PVPO", "clerk", "Urgent"}, {order("DocumentType").ToString(), order("PreparedBy").ToString(), order("Remarks").ToString()})
        Dim details = orders.OpenOrderDetails(company, location, lob, order("DocumentID").ToString()).Tables("OrderDetails")
        ' Quantities are sorted before comparing.
        Assert.Equal({5D, 7D}, details.AsEnumerable().Select(Function(r) CDec(r("Quantity"))).OrderBy(Function(q) q))
    End Sub

    <Fact>
    Public Sub EditsOrderKeepingItsNumber()
        Dim data As New DataSet
        ' This version also carries a DocumentID column, empty on insert.
        Dim lines = DatedTable("Order", {"DocumentDate", "LoginDate", "RefDate"}, "YearID", "DocumentDate", "LoginDate", "Remarks", "User", "AccountID", "RefNo", "RefDate", "Status", "ProductId", "Quantity", "DocumentID")
        lines.Rows.Add(NewId(), #9/1/2024#, #9/1/2024#, "Urgent", "clerk", NewId(), "PO-78", #8/30/2024#, "New", NewProduct(), "5")
        data.Tables.Add(lines)
        orders.InsertData(company, location, lob, data, NewId(), "1")
        ' The order's document id is read back for the edit.
        Dim document = orders.OpenOrders(company, location, lob, "Document.CompanyID = '" & company & "'").Tables("Order").Rows(0)("DocumentID").ToString()
        With lines.Rows(0)
            ' The row now names the document and changes remarks, reference and quantity.
            .Item("DocumentID") = document : .Item("Remarks") = "Late" : .Item("RefNo") = "PO-79" : .Item("Quantity") = "9"
        End With
        ' The number stays 1.
        Assert.Equal("Order No. : 1 Updated Successfully", orders.UpdateData(company, location, lob, data))
        Dim order = orders.OpenOrderDetails(company, location, lob, document).Tables("OrderDetails").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Late", "9"}, {order("Remarks").ToString(), CDec(order("Quantity")).ToString("0")})
        ' The reference is stored on PVCOrder.
        Assert.Equal("PO-79", Scalar("SELECT RefNo FROM PVCOrder WHERE DocumentId = @p0", document))
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseRequisitionPlanningTests
    Inherits PurchaseRows
    Private ReadOnly planning As New dsRequisitionPlanning
    ''' <summary>
    ''' A year id for each test, which the constructor fills with weeks.
    ''' </summary>
    Private ReadOnly year As String = NewId()

    ''' <summary>
    ''' Two weeks, W1 and W2, in month 4 of the year.
    ''' </summary>
    Public Sub New()
        Db.Execute("INSERT INTO Week (YearID, WeekID, Week_month, Monthid) VALUES (@p0, 'W1', 'Apr-1', 4)", year)
        Db.Execute("INSERT INTO Week (YearID, WeekID, Week_month, Monthid) VALUES (@p0, 'W2', 'Apr-2', 4)", year)
    End Sub

    ''' <summary>A plan data set as the screen fills it: one row a week for the product and supplier.</summary>
    Private Function Plan(product As String, supplier As String, payment As String, quantities() As Decimal) As DataSet
        Dim data As New DataSet
        Dim rows = DatedTable("Plan", {"podate"}, "yearID", "ProductID", "Supplier", "Landedrate", "PaymentID", "WeekID", "Qty", "podate")
        For i = 0 To quantities.Length - 1
            ' The landed rate is 12.5.
            rows.Rows.Add(year, product, supplier, "12.5", payment, "W" & (i + 1), quantities(i).ToString(), #4/1/2024#.AddDays(7 * i))
        Next
        data.Tables.Add(rows)
        Return data
    End Function

    ''' <summary>
    ''' A payment term Code named "30 days", shown as PaymentTerm.
    ''' </summary>
    Private Function NewPayment() As String
        Dim payment = NewId()
        Db.Execute("INSERT INTO Code (CodeID, Code, Name) VALUES (@p0, 'P30', '30 days')", payment)
        Return payment
    End Function

    <Fact>
    Public Sub ListsYearsProductsAndApprovedSuppliers()
        ' The supplier belongs to another company, yet it is expected in the list.
        Dim product = NewProduct(), supplier = NewSupplier(NewId(), "Planned supplier")
        Dim lists = planning.FillYear()
        Assert.Single(lists.Tables("Year").Select("YearID = '" & year & "'"))
        Assert.Single(lists.Tables("Product").Select("ProductID = '" & product & "'"))
        Assert.Single(lists.Tables("Supplier").Select("SupplierID = '" & supplier & "'"))
        ' cmdAdd_Click is expected to return one blank row per week of the year, in a table named
        ' Plandtls1.
        Dim blank = planning.cmdAdd_Click(year)
        Assert.Equal({"W1", "W2"}, blank.Tables("Plandtls1").AsEnumerable().Select(Function(r) r("WeekID").ToString()).OrderBy(Function(w) w))
    End Sub

    <Fact>
    Public Sub SavesWeeklyPlanAndShowsIt()
        Dim product = NewProduct(), supplier = NewSupplier(NewId())
        ' Saving is expected to return this message.
        Assert.Equal("Plan Saved Successfully", planning.cmdSave_Click(Plan(product, supplier, NewPayment(), {10D, 20D})))
        Dim view = planning.cmdView_Click(year)
        ' The weekly rows for one product and supplier make one plan row.
        Dim saved = view.Tables("Plan").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"30 days", "12.5"}, {saved("PaymentTerm").ToString(), CDec(saved("Landedrate")).ToString("0.0")})
        ' The weekly quantities come back in week order.
        Assert.Equal({10D, 20D}, view.Tables("Plandtls").AsEnumerable().Select(Function(r) CDec(r("Qty"))))
    End Sub

    <Fact>
    Public Sub SavingReplacesTheYearsPlan()
        Dim product = NewProduct(), supplier = NewSupplier(NewId()), payment = NewPayment()
        ' A second save for the same year.
        planning.cmdSave_Click(Plan(product, supplier, payment, {10D, 20D}))
        planning.cmdSave_Click(Plan(product, supplier, payment, {5D}))
        ' The year still has one plan.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM planning WHERE YearID = @p0", year)))
        ' Only the second save's quantity 5 remains, so saving replaces the year's plan.
        Assert.Equal({5D}, Db.Query("SELECT Qty FROM PlanningDtls INNER JOIN planning ON planning.PlanID = PlanningDtls.PlanID WHERE YearID = @p0", year).AsEnumerable().Select(Function(r) CDec(r(0))))
    End Sub
End Class

<Collection("Database")>
Public Class PurchaseRawMaterialPlanTests
    Inherits PurchaseRows
    Private ReadOnly plans As New dsRawMaterialPlan
    ''' <summary>
    ''' A month id and a year id for each test, which the constructor ties together.
    ''' </summary>
    Private ReadOnly company As String = NewId(), location As String = NewLocation(company), month As String = NewId(), yearPk As String = NewId()

    Public Sub New()
        ' A June month period of that year.
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, Name, FromDate, Upto_Date) VALUES (@p0, @p1, 'June', '2024-06-01', '2024-06-30')", month, yearPk)
    End Sub

    ''' <summary>A SNOP document of the type for the month at the location, with the given status and version; returns its version id.</summary>
    Private Function NewVersion(type As String, status As String, version As Integer) As String
        Dim document = NewDocument(company, location, type, version), versionId = NewId()
        Db.Execute("UPDATE Document SET Status = @p1 WHERE DocumentID = @p0", document, status)
        Db.Execute("INSERT INTO SnopVersion (SnopVerID, DocumentID, Version, YearPeriodID, PlanningMonth) VALUES (@p0, @p1, @p2, @p3, 1)", versionId, document, version, month)
        Return versionId
    End Function

    ''' <summary>A product whose bill of materials takes the given quantity of an input per batch; returns product and input ids.</summary>
    Private Function NewBom(quantity As Decimal) As String()
        Dim product = NewProduct(), input = NewProduct(), bom = NewId(), stage = NewId()
        Db.Execute("INSERT INTO BOM (BomID, ProductID) VALUES (@p0, @p1)", bom, product)
        Db.Execute("INSERT INTO BOMStage (BOMStageID, BomID) VALUES (@p0, @p1)", stage, bom)
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity, ExplosionOrder) VALUES (@p0, @p1, @p2, 'input', @p3, 1)", NewId(), stage, input, quantity)
        Db.Execute("INSERT INTO BOMStageProduct (BOMStageProductID, BOMStageID, ProductID, MovementType, Quantity, ExplosionOrder) VALUES (@p0, @p1, @p2, 'output', 1, 2)", NewId(), stage, product)
        Return {product, input}
    End Function

    ''' <summary>
    ''' A plan header and one item row with opening stock 5. The shortage is the required quantity
    ''' minus 5, so 40 gives 35.
    ''' </summary>
    Private Function Plan(versionNo As String, itemId As String, required As Decimal) As DataSet
        Dim data As New DataSet
        Dim header = DatedTable("Header", {"Doc_Date"}, "Version_No", "Com_ID", "Loc_ID", "Doc_Type", "Year_ID", "Doc_Date", "LOB_ID", "CurrencyId", "ExchangeRate", "Status", "MONTH_ID", "Plan_Months")
        header.Rows.Add(versionNo, company, location, "RM", NewId(), #6/1/2024#, NewId(), NewId(), "1", "N", month, "1")
        data.Tables.Add(header)
        data.Tables.Add(Table("Items", "ITEM_ID", "MONTH_ID", "CN", "PHARMA_ID", "UOM", "OP_STCK", "REQ_QTY", "CLS_STCK", "PO_QTY", "SHORTAGE", "PlanId"))
        data.Tables(1).Rows.Add(itemId, month, "1", DBNull.Value, "KG", "5", required.ToString(), "0", "0", (required - 5D).ToString(), "")
        Return data
    End Function

    <Fact>
    Public Sub ListsLocationsMonthsAndStatuses()
        ' The Approved status is inserted only if a code type named SNOP Status exists, since the
        ' INSERT ... SELECT adds nothing otherwise.
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) SELECT @p0, 'A', 'Approved', CodeTypeID FROM CodeType WHERE Name = 'SNOP Status'", NewId())
        Dim lists = plans.FillCombo(company, yearPk)
        Assert.Equal(location, lists.Tables("Location").Rows.Cast(Of DataRow).Single()("LocationID"))
        Assert.Equal("June", lists.Tables("Month").Rows.Cast(Of DataRow).Single()("Month"))
        ' Other runs may add more approved statuses, so only presence is checked.
        Assert.NotEmpty(lists.Tables("Status").Select("Status = 'Approved'"))
    End Sub

    <Fact>
    Public Sub SavesPlanAndListsIt()
        Dim item = NewProduct()
        ' A new plan returns its version id.
        Dim versionId = plans.InsertRM("", "", "", Plan("1", item, 40D), False, False, "", "RM")
        ' The plan is found for RM and not for PM.
        Assert.True(plans.IsRawPlanExists("RM", month, location))
        Assert.False(plans.IsRawPlanExists("PM", month, location))
        ' The % arguments match any value.
        Dim header = plans.ListRawPlan(company, location, "RM", month, "%", "%").Tables("Header").Rows.Cast(Of DataRow).Single()
        ' DocNo joins the type RM and the number 1.
        Assert.Equal({versionId.ToUpper(), "RM1", "1"}, {header("SnopVerID").ToString().ToUpper(), header("DocNo").ToString(), header("Version").ToString()})
        Dim line = plans.RMPlanDetails(versionId, "RM").Tables("Details").Rows.Cast(Of DataRow).Single()
        ' The shortage is 40 − 5 = 35.
        Assert.Equal({item, "35"}, {line("ITemID").ToString().ToUpper(), CDec(line("Shortage")).ToString("0")})
    End Sub

    <Fact>
    Public Sub EditsAndApprovesPlan()
        Dim item = NewProduct()
        Dim versionId = plans.InsertRM("", "", "", Plan("1", item, 40D), False, False, "", "RM")
        ' Editing the same version returns a message instead of an id.
        Assert.Equal("Document Saved Successfully", plans.InsertRM("", "1", versionId, Plan("1", item, 60D), True, False, "", "RM"))
        ' The shortage becomes 60 − 5 = 55.
        Assert.Equal(55D, CDec(plans.RMPlanDetails(versionId, "RM").Tables("Details").Rows.Cast(Of DataRow).Single()("Shortage")))
        Dim document = Scalar("SELECT DocumentID FROM SnopVersion WHERE SnopVerID = @p0", versionId).ToString()
        ' With the approve flag and the document id, the plan is approved as version 2.
        Assert.Equal("Document Saved Successfully", plans.InsertRM(document, "2", versionId, Plan("1", item, 60D), True, True, "06/05/2024", "RM"))
        ' The document status becomes A.
        Assert.Equal("A", Scalar("SELECT Status FROM Document WHERE DocumentID = @p0", document))
        Assert.Equal(2, CInt(Scalar("SELECT Version FROM SnopVersion WHERE SnopVerID = @p0", versionId)))
    End Sub

    <Fact>
    Public Sub FindsLatestApprovedBulkAndPackPlans()
        ' versionId is filled by reference when a plan is found.
        Dim versionId As String = ""
        ' With no bulk plan this message is expected.
        Assert.Equal("Yet Bulk Planning For Specified Month is Not Defined", plans.IsBulkPlanExists(month, versionId))
        Dim draft = NewVersion("BULK", "N", 1)
        Db.Execute("INSERT INTO BulkProduction (SnopVerID, ProductID, MonthID) VALUES (@p0, @p1, @p2)", draft, NewProduct(), month)
        ' With only a draft (status N), this message is expected.
        Assert.Equal("Yet Bulk Planning For Specified Month is Not Approved", plans.IsBulkPlanExists(month, versionId))
        Dim approved = NewVersion("BULK", "A", 2)
        Db.Execute("INSERT INTO BulkProduction (SnopVerID, ProductID, MonthID) VALUES (@p0, @p1, @p2)", approved, NewProduct(), month)
        ' With an approved version the result is the text True.
        Assert.Equal("True", plans.IsBulkPlanExists(month, versionId))
        ' The approved version's id is returned, not the draft's.
        Assert.Equal(approved, versionId.ToUpper())
        Dim pack = NewVersion("PACK", "A", 1)
        Db.Execute("INSERT INTO ProductionPlan (SnopVerID, ProductID, MonthID) VALUES (@p0, @p1, @p2)", pack, NewProduct(), month)
        ' The production plan is found the same way, through ProductionPlan.
        Assert.Equal("True", plans.IsProductionPlanExists(month, versionId))
        Assert.Equal(pack, versionId.ToUpper())
    End Sub

    <Fact>
    Public Sub ExplodesBulkPlanIntoInputs()
        ' 2.5 units of input per batch.
        Dim made = NewBom(2.5D)
        Dim versionId = NewVersion("BULK", "A", 1)
        ' 4 batches of the product.
        Db.Execute("INSERT INTO BulkProduction (SnopVerID, ProductID, MonthID, NoOfBatches, PlanQty) VALUES (@p0, @p1, @p2, 4, 400)", versionId, made(0), month)
        ' A cover norm of 1.5 for the input at this location.
        Db.Execute("INSERT INTO ProductLocCN (LocationCNID, ProductID, LocationID, CoverNorm) VALUES (@p0, @p1, @p2, 1.5)", NewId(), made(1), location)
        ' ExplodeBOM fills this data set by reference.
        Dim exploded As DataSet = Nothing
        Assert.True(plans.ExplodeBOM(versionId, location, exploded))
        Dim input = exploded.Tables("BOMPRODUCTS").Rows.Cast(Of DataRow).Single()
        ' The input total is 4 batches × 2.5 = 10.
        Assert.Equal({made(1), "10"}, {input("ProductID").ToString().ToUpper(), CDec(input("TotQty")).ToString("0")})
        Assert.Equal(1.5D, CDec(exploded.Tables("CNUOM").Rows.Cast(Of DataRow).Single()("CoverNorm")))
    End Sub

    <Fact>
    Public Sub ReadsOpeningStockOfThePlantAndPendingOrders()
        ' A LOB, a product class and a short name unique to this test.
        Dim item = NewProduct(), lob = NewId(), productClass = NewId(), shortName = "P" & NewId().Substring(0, 6)
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBNAME) VALUES (@p0, 'Pharma')", lob)
        Db.Execute("INSERT INTO ProductClass (ProductClassID, Name, LobID) VALUES (@p0, 'Tablets', @p1)", productClass, lob)
        Db.Execute("UPDATE Product SET ProductClassID = @p1 WHERE ProductID = @p0", item, productClass)
        Db.Execute("INSERT INTO SnopLocMapping (LocShortName, LocationID) VALUES (@p0, @p1)", shortName, location)
        ' Opening balances keep one column per location short name, so the column is added for
        ' this test's name. Column names cannot be parameters, so the name is bracketed into the
        ' statement.
        Db.Execute("ALTER TABLE SnopOpBalProduct ADD [" & shortName & "] numeric(18,4) NULL")
        Dim balance = NewId()
        Db.Execute("INSERT INTO SnopOpBal (SnopOpBalID, LocationId, SnopYearPeriodID) VALUES (@p0, @p1, @p2)", balance, location, month)
        ' An opening balance of 12 in that column.
        Db.Execute("INSERT INTO SnopOpBalProduct (SnopOpBalProductID, SnopOpBalID, ProductID, YearPeriodID, [" & shortName & "]) VALUES (@p0, @p1, @p2, @p3, 12)", NewId(), balance, item, month)
        Dim orderId = NewId()
        Db.Execute("INSERT INTO PurchaseOrder (PurchaseOrderID, DocumentID, Status) VALUES (@p0, @p1, 'Approved')", orderId, NewId())
        ' Ordered 30 and received 10, so 20 are pending.
        Db.Execute("INSERT INTO PurchaseOrderProduct (PurchaseOrderProductID, PurchaseOrderID, ProductID, Quantity, ReceivedQuantity, DeliveryTo, DeliveryDate, Status) VALUES (@p0, @p1, @p2, 30, 10, @p3, '2024-06-10', 'approved')", NewId(), orderId, item, location)
        Dim stock = plans.GetOpStock(location, item, month)
        ' GetOpStock is expected to return the balance of 12 and the LOB name.
        Assert.Equal({"12", "Pharma"}, {CDec(stock.Tables("OPSTOCK").Rows.Cast(Of DataRow).Single()("Quantity")).ToString("0"), stock.Tables("OPSTOCK").Rows(0)("LOBName").ToString()})
        ' Pending is 30 − 10 = 20.
        Assert.Equal(20D, CDec(stock.Tables("PendPO").Rows.Cast(Of DataRow).Single()("Quantity1")))
    End Sub

    <Fact>
    Public Sub ExplodesPackPlanIntoInputs()
        ' 3 units of input per batch.
        Dim made = NewBom(3D)
        Dim versionId = NewVersion("PACK", "A", 1)
        ' A pack plan of 100 units of the product.
        Db.Execute("INSERT INTO ProductionPlan (SnopVerID, ProductID, MonthID, PlanQty) VALUES (@p0, @p1, @p2, 100)", versionId, made(0), month)
        Dim exploded As DataSet = Nothing
        Assert.True(plans.PM_ExplodeBOM(versionId, location, exploded))
        Dim input = exploded.Tables("BOMPRODUCTS").Rows.Cast(Of DataRow).Single()
        ' TotQty is expected to be 3, the per-batch quantity NewBom gave the input.
        Assert.Equal({made(1), "3"}, {input("ProductID").ToString().ToUpper(), CDec(input("TotQty")).ToString("0")})
    End Sub
End Class
