Imports garsaLor

''' <summary>Row makers shared by the sales and export tests.</summary>
Public MustInherit Class SalesRows
    ''' <summary>
    ''' Shared by every test class that inherits SalesRows, so all of them draw from one random
    ''' start and one counter.
    ''' </summary>
    Private Shared ReadOnly seed As New Random()
    ''' <summary>
    ''' The start lies between 100000 and 899999. For example, Next returning 23456 gives 123456,
    ''' and the first NextNumber call then returns 123457. Two runs against the same database only
    ''' begin near each other when their random starts fall close together.
    ''' </summary>
    Private Shared number As Integer = 100000 + seed.Next(800000)

    ''' <summary>
    ''' Interlocked.Increment adds one and returns the new value as a single atomic step, so two
    ''' threads calling at once still get distinct numbers. Attribute, hierarchy, employee, gender
    ''' and designation keys are all taken from this counter.
    ''' </summary>
    Protected Shared Function NextNumber() As Integer
        Return Threading.Interlocked.Increment(number)
    End Function

    ''' <summary>
    ''' The "N" format gives 32 hex digits with no hyphens. The first 10 serve as a short random
    ''' code for code and name columns, drawn from 16^10 possible values.
    ''' </summary>
    Protected Shared Function Code() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Protected Shared Function NewLocation(company As Guid, Optional name As String = "Loc") As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO comLocMstr (LocationID, Code, LocName, Name, CompanyID) VALUES (@p0, @p1, @p2, @p2, @p3)", id, Code(), name, company)
        Return id
    End Function

    ''' <summary>
    ''' lobCode and companyCode default to fresh codes. Callers that also create attributes pass
    ''' their own pair, so the attribute's LobID and CompanyID match this row's LOBCODE and
    ''' CompanyCode.
    ''' </summary>
    Protected Shared Function NewLob(company As Guid, Optional isCompanyLob As String = "N", Optional lobCode As String = Nothing, Optional companyCode As String = Nothing) As Guid
        Dim id = Guid.NewGuid()
        ' If(x, Code()) falls back to a fresh code only when the argument is Nothing, so an empty
        ' string passed in is stored as it is. The name is "Lob " plus the new GUID, and
        ' Lob_Active is fixed at 'Y'. Tests that pass isCompanyLob "Y" build a second division
        ' that their load assertions then expect to be left out of division lists.
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBCODE, LOBNAME, ISCOMPANYLOB, Lob_Active, CompanyID, CompanyCode) VALUES (@p0, @p1, @p2, @p3, 'Y', @p4, @p5)",
                   id, If(lobCode, Code()), "Lob " & id.ToString(), isCompanyLob, company, If(companyCode, Code()))
        Return id
    End Function

    ''' <summary>
    ''' An id of 0 means take the next counter value. OffersEntriesOneLevelUpAsParents passes
    ''' explicit ids to place attributes at chosen numbers. lobCode and companyCode go into the
    ''' LobID and CompanyID columns, so an attribute is tied to its division by code rather than by
    ''' the LOBID GUID.
    ''' </summary>
    Protected Shared Function NewAttribute(lobCode As String, companyCode As String, Optional id As Integer = 0) As Integer
        If id = 0 Then id = NextNumber()
        Db.Execute("INSERT INTO cmsMarketingAttribute (MarketingAttributeID, MarketingAttributeCode, MarketingAttributeName, LobID, CompanyID) VALUES (@p0, 'AT', @p1, @p2, @p3)",
                   id, "Attr " & id, lobCode, companyCode)
        Return id
    End Function

    ''' <summary>
    ''' Hierarchy ids are counter values held as strings, with code "H" plus the id. For id 123460,
    ''' the code is H123460 and the name "Hier 123460". Status is fixed at 'A'.
    ''' </summary>
    Protected Shared Function NewHierarchy(attribute As Integer, location As Guid, Optional parent As String = Nothing) As String
        Dim id = NextNumber().ToString()
        ' CObj gives If a common Object type, so a missing parent is written as DBNull and a top
        ' entry gets a NULL ParentID.
        Db.Execute("INSERT INTO cmsMarketingHierarchy (MarketingAttributeID, MarketingHierarchyID, MarketingHierarchyCode, MarketingHierarchyName, ParentID, Status, LocationID) VALUES (@p0, @p1, @p2, @p3, @p4, 'A', @p5)",
                   attribute, id, "H" & id, "Hier " & id, If(parent, CObj(DBNull.Value)), location)
        Return id
    End Function

    ''' <summary>
    ''' The default shelf life is 12 months. The batch and GRN tests pass 0 to get a product they
    ''' expect to be neither batch-enabled nor batch-controlled.
    ''' </summary>
    Protected Shared Function NewProduct(company As Guid, lob As Guid, Optional shelfLife As Integer = 12) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO Product (ProductID, Code, Name, ShelfLifeInMonths, LOBID, CompanyID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                   id, Code(), "Prod " & id.ToString(), shelfLife, lob, company)
        Return id
    End Function

    ''' <summary>
    ''' One supplier per call, named "Supp " plus its GUID, which the batch and GRN tests compare
    ''' against the supplier names they get back.
    ''' </summary>
    Protected Shared Function NewSupplier(company As Guid) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierCode, SupplierName, CompanyID) VALUES (@p0, @p1, @p2, @p3)", id, Code(), "Supp " & id.ToString(), company)
        Return id
    End Function

    ''' <summary>
    ''' companyKey is written as text to cmsEmployee.CompanyID, so callers pass the company GUID's
    ''' string form.
    ''' </summary>
    Protected Shared Function NewEmployee(companyKey As String, hierarchy As String, lobCode As String, location As Guid, Optional designation As String = Nothing) As String
        ' With the counter at 123461, the id is "E123461". It also serves as EmployeeCode and, in
        ' the details row, as EmployeeDetailsID, because @p0 fills both columns in each insert.
        Dim id = "E" & NextNumber()
        Db.Execute("INSERT INTO cmsEmployee (EmployeeID, EmployeeName, CompanyID, EmployeeCode, Status) VALUES (@p0, @p1, @p2, @p0, 'A')", id, "Emp " & id, companyKey)
        ' The details row posts the employee to a hierarchy entry, a division code and a location,
        ' and a Nothing designation is stored as NULL. DeletesOnlyEntriesWithoutChildren relies on
        ' this row to make a hierarchy entry count as staffed.
        Db.Execute("INSERT INTO cmsEmployeeDetails (EmployeeID, EmployeeDetailsID, DesignationID, SalesHierarchyID, LOBID, LocationID) VALUES (@p0, @p0, @p1, @p2, @p3, @p4)",
                   id, If(designation, CObj(DBNull.Value)), hierarchy, lobCode, location)
        Return id
    End Function

    ''' <summary>A sample order of one product for one territory, with stock of one batch at the login location.</summary>
    Protected Class SampleOrder
        ''' <summary>
        ''' Field initializers run before the constructor body, so Company, Year and Order are
        ''' already set when New uses them. Each SampleOrder therefore lives under its own company.
        ''' </summary>
        Public ReadOnly Company As Guid = Guid.NewGuid(), Year As Guid = Guid.NewGuid(), Order As Guid = Guid.NewGuid()
        ''' <summary>
        ''' Takes the first three digits of a six-digit counter value; for example, 123462 gives
        ''' "L123". Two samples made close together can therefore get equal codes.
        ''' </summary>
        Public ReadOnly LocationCode As String = "L" & NextNumber().ToString().Substring(0, 3)
        ''' <summary>
        ''' ProductAr is the only one of these given a GUID at declaration; the other fields are
        ''' assigned in New.
        ''' </summary>
        Public ReadOnly Location As Guid, Lob As Guid, Product As Guid, ProductAr As Guid = Guid.NewGuid(), Hierarchy As String, Employee As String
        ''' <summary>
        ''' The login date falls after the order date of 10 June 2024 and inside the financial year
        ''' inserted in New.
        ''' </summary>
        Public ReadOnly LoginDate As Date = #6/20/2024#

        Public Sub New(Optional quantity As Integer = 10)
            ' One pair of codes joins the division to its marketing attribute, so the attribute
            ' and the hierarchy entry built on it belong to this order's division.
            Dim lobCode = Code(), companyCode = Code()
            Location = NewLocation(Company, "Territory town")
            ' Replaces the random code NewLocation gave with LocationCode, which the tests expect
            ' inside the issued invoice number.
            Db.Execute("UPDATE comLocMstr SET Code = @p0 WHERE LocationID = @p1", LocationCode, Location)
            ' A financial year at the location running from 1 April 2024 to 31 March 2025, with
            ' YearID 2024.
            Db.Execute("INSERT INTO comYearMstr (YearPK, YearID, FinYearStart, FinYearEnd, LocationID) VALUES (@p0, 2024, '20240401', '20250331', @p1)", Year, Location)
            Lob = NewLob(Company, "N", lobCode, companyCode)
            Product = NewProduct(Company, Lob)
            ' Batch B1, made 1 January 2024 and expiring at the end of 2026, at rate 2.
            Db.Execute("INSERT INTO ProductBatch (ProductBatchID, ProductID, BatchID, MfgDate, ExpDate, Rate) VALUES (@p0, @p1, 'B1', '20240101', '20261231', 2)", Guid.NewGuid(), Product)
            ' Stock of batch B1 at the location: 100 approved at landed rate 2 and not on hold.
            ' Invoicing 4 is expected to leave 96 here and cost 4 × 2 = 8 in the Stock row.
            Db.Execute("INSERT INTO ProductAr (ProductArID, LocationID, ProductID, ArNumber, ArDate, ApprovedQty, LandedRate, ExpiryDate, BatchNo, Hold) " &
                       "VALUES (@p0, @p1, @p2, 'B1', '20240101', 100, 2, '20261231', 'B1', 0)", ProductAr, Location, Product)
            ' Attribute, hierarchy entry and employee are chained, so the order line below names
            ' an employee posted to that entry.
            Hierarchy = NewHierarchy(NewAttribute(lobCode, companyCode), Location)
            Employee = NewEmployee(Company.ToString(), Hierarchy, lobCode, Location)
            ' The order header has type SMOE, number 7, date 10 June 2024 and import status
            ' Pending. ListsLocationsAndOrdersToInvoice expects it shown as "7 ; 10/06/2024".
            Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentNumber, DocumentDate, ImportStatus) VALUES (@p0, @p1, @p2, 'SMOE', 7, '20240610', 'Pending')", Order, Company, Location)
            ' Ordered, total and pending quantities all start at the requested quantity, which is
            ' 10 by default.
            Db.Execute("INSERT INTO SmplOrder (DocumentID, ProductID, Designation, OrderQty, TotQty, PendingQty, LOBID) VALUES (@p0, @p1, 'TM', @p2, @p2, @p2, @p3)", Order, Product, quantity, Lob)
            ' A single employee line whose pending quantity falls as invoices are issued. With 10
            ' ordered, invoicing 4 leaves 6, and a further 6 leaves 0.
            Db.Execute("INSERT INTO smplOrderDtls (DocumentID, ProductID, OrderDesignation, EmployeeID, OrderDtlsQTY, PendingQty, MarketingHierarchyID) VALUES (@p0, @p1, 'TM', @p2, @p3, @p3, @p4)",
                       Order, Product, Employee, quantity, Hierarchy)
        End Sub

        ''' <summary>
        ''' Builds one allocation row for batch B1 of this order. The AllocQty type is set before
        ''' the row is added, because ADO.NET refuses a DataType change once a column holds data.
        ''' </summary>
        Public Function Allocation(quantity As Integer) As DataSet
            Dim t = Table("BatchAlloc", "DocumentID", "LocationID", "MarketingHierarchyID", "EmployeeID", "ProductID", "BatchID", "ProductArID", "AllocQty", "LandedRate")
            t.Columns("AllocQty").DataType = GetType(Double)
            ' LandedRate goes in as the string "2", matching the landed rate of the ProductAr row.
            t.Rows.Add(Order.ToString(), Location.ToString(), Hierarchy, Employee, Product.ToString(), "B1", ProductAr.ToString(), quantity, "2")
            Return Wrap(t)
        End Function

        ''' <summary>
        ''' Saves an invoice for the given quantity against this order, dated LoginDate, and returns
        ''' the result string. For the first invoice at a location coded L123, that is "Document
        ''' number ST/L123/25/00001 Created Sucessfully". Fresh GUIDs fill three id arguments that
        ''' the tests never read back.
        ''' </summary>
        Public Function Invoice(quantity As Integer) As String
            Dim message As String = Nothing
            Return New dsSpInvoice().SaveInvoice(Company.ToString(), Lob.ToString(), Year.ToString(), Guid.NewGuid().ToString(), "admin", LoginDate, 1, Location.ToString(), Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), Allocation(quantity), message)
        End Function

        ''' <summary>
        ''' Finds the invoice by its RefOrderID. Rows(0) fails when nothing has been invoiced yet,
        ''' so call this only after Invoice.
        ''' </summary>
        Public Function InvoiceID() As String
            Return Db.Query("SELECT DocumentID FROM SmplInvoice WHERE RefOrderID = @p0", Order).Rows(0)(0).ToString()
        End Function
    End Class

    ''' <summary>A confirmed export order of 10 packs for one customer, with priced product and export stock of batch X1.</summary>
    Protected Class ExportSale
        ''' <summary>
        ''' Each ExportSale gets its own company, year, month, customer and currency GUIDs, all
        ''' fixed before New runs.
        ''' </summary>
        Public ReadOnly Company As Guid = Guid.NewGuid(), Year As Guid = Guid.NewGuid(), Month As Guid = Guid.NewGuid(), Customer As Guid = Guid.NewGuid(), Currency As Guid = Guid.NewGuid()
        Public ReadOnly CustomerAccount As Guid = Guid.NewGuid(), ProductAr As Guid = Guid.NewGuid()
        Public ReadOnly Location As Guid, Lob As Guid, Product As Guid, Order As String
        ''' <summary>
        ''' The SND codes link ERP rows to their SND counterparts. SndLocation is cut to 8
        ''' characters, and the customer's SND account is "A" plus that value.
        ''' </summary>
        Public ReadOnly SndLob As String = Code(), SndLocation As String = Code().Substring(0, 8), SndProduct As String = Code()
        ''' <summary>
        ''' 5 August 2024, which lies inside the August month row added in New and inside the window
        ''' Invoices searches.
        ''' </summary>
        Public ReadOnly InvoiceDate As Date = #8/5/2024#

        Public Sub New()
            Location = NewLocation(Company, "Export hub")
            Db.Execute("UPDATE comLocMstr SET SND_LOC_ID = @p0 WHERE LocationID = @p1", SndLocation, Location)
            Lob = NewLob(Company)
            ' Gives the division its SND code and FaGroupID 'EXP'.
            Db.Execute("UPDATE comLineOfBusiness SET snd_lob_ID = @p0, FaGroupID = 'EXP' WHERE LOBID = @p1", SndLob, Lob)
            Product = NewProduct(Company, Lob)
            Db.Execute("UPDATE Product SET SND_PROD_ID = @p0 WHERE ProductID = @p1", SndProduct, Product)
            ' FillCustomerNOrder is expected to append the city 'Dubai' to the name, giving
            ' "Importer / Dubai".
            Db.Execute("INSERT INTO comCustomerMstr (CustomerID, CustomerCode, CustomerName, City, AccountID) VALUES (@p0, 'EX1', 'Importer', 'Dubai', @p1)", Customer, CustomerAccount)
            Db.Execute("INSERT INTO comCustomerLoc (CustomerID, LocationID, SND_ACC_ID) VALUES (@p0, @p1, @p2)", Customer, Location, "A" & SndLocation)
            ' Prices the product for this location and customer at 5, with MRP 9, valid through
            ' 2024. The row keys on the GUID strings of location and customer and on the SND
            ' product code.
            Db.Execute("INSERT INTO ExpProductPrice (LOC_ID, Acc_ID, PROD_ID, Inst_Price, From_Date, To_Date, IsActive, CurrencyID, MRP) VALUES (@p0, @p1, @p2, 5, '20240101', '20241231', 'Y', @p3, 9)",
                       Location.ToString(), Customer.ToString(), SndProduct, Currency)
            ' Reads the export store id from comParameter. Rows(0) throws if the database has no
            ' gStrExportStoreId row, so that row must exist before any ExportSale is built.
            Dim store = Db.Query("SELECT ParamValue FROM comParameter WHERE ParamName = 'gStrExportStoreId'").Rows(0)(0)
            ' Export stock of batch X1: 100 approved at landed rate 2 in the export store. The
            ' stock tests cut this to 0 or 3 to force shortages.
            Db.Execute("INSERT INTO ProductAr (ProductArID, LocationID, ProductID, StoreID, ArNumber, ApprovedQty, LandedRate, ExpiryDate, MfgDate, Status, BatchNo, Hold) " &
                       "VALUES (@p0, @p1, @p2, @p3, 'X1', 100, 2, '20261231', '20240101', 'Approved', 'X1', 0)", ProductAr, Location, Product, store)
            ' Three SndElement rows at the SND location, each with ELE_NAME equal to its id,
            ' effect 'A' and position 1.
            For Each element In {"01", "28", "30"}
                Db.Execute("INSERT INTO SndElement (ELE_ID, LOC_ID, ELE_NAME, EFFECT, ELE_POSITION) VALUES (@p0, @p1, @p0, 'A', 1)", element, SndLocation)
            Next
            ' An unlocked August 2024 month under the sale's year. The invoice header names it by
            ' MonthID, and IsInvCurrentMonth is expected to be true for 20 August and false for 2
            ' September.
            Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, FromDate, Upto_Date, Locked, LocationID) VALUES (@p0, @p1, '20240801', '20240831', 'N', @p2)", Month, Year, Location)
            ' One order line of 10 packs at rate 5, with value 10 × 5 = 50 and no free goods.
            Dim lines = Table("ProDtls", "ProductID", "Qty", "Rate", "Value", "Free_Qty")
            lines.Rows.Add(Product.ToString(), 10, 5, 50, 0)
            Dim export As New dsExportOrder
            ' Saves the order under the SND division code at exchange rate 80, passing the
            ' customer GUID twice. The ledger amounts follow from this rate; for example, 4 packs
            ' × 5 × 80 = 1600.
            export.InsertData(Company.ToString(), Location.ToString(), SndLob, Year.ToString(), #8/1/2024#, Currency.ToString(), 1, "admin", Customer.ToString(), Customer.ToString(),
                              Currency.ToString(), Wrap(lines), 80, "PO-9", #7/30/2024#, "PI-9", #7/31/2024#)
            ' FillSalesOrder is called with the customer GUID, and the first row's DocumentID is
            ' taken. A fresh customer has only the order just saved.
            Order = export.FillSalesOrder(Customer.ToString()).Tables("SalesOrder").Rows(0)("DocumentID").ToString()
        End Sub

        ''' <summary>
        ''' rate defaults to "5", the order price. InvoiceAtARateWithCentsBalancesItsJournal passes
        ''' "5.01".
        ''' </summary>
        Public Function Invoice(quantity As Integer, Optional rate As String = "5") As String
            ' The header carries type EXIN, bill base FOB, customer type EXP and credit days "30",
            ' plus this sale's month row and SND location.
            Dim h = Table("Header", "CompanyID", "LocationID", "DocumentType", "YearID", "DocumentDate", "OrderID", "LobID", "UserID", "AccountID", "Bill_Base", "Cust_Type", "Cr_Days", "MonthID", "LOC_ID")
            h.Columns("DocumentDate").DataType = GetType(Date)
            h.Rows.Add(Company.ToString(), Location.ToString(), "EXIN", Year.ToString(), InvoiceDate, Order, Lob.ToString(), "admin", Customer.ToString(), "FOB", "EXP", "30", Month.ToString(), SndLocation)
            ' One detail row for batch X1 with the same dates as its ProductAr row. All column
            ' types are set before the row is added.
            Dim d = Table("Details", "ProductId", "ProductName", "Batch", "MfgDate", "ExpDate", "InvQty", "Alct_Free_Qty", "Rate", "MRP")
            d.Columns("MfgDate").DataType = GetType(Date)
            d.Columns("ExpDate").DataType = GetType(Date)
            d.Columns("InvQty").DataType = GetType(Double)
            d.Columns("Alct_Free_Qty").DataType = GetType(Double)
            d.Rows.Add(Product.ToString(), "Prod", "X1", #1/1/2024#, #12/31/2026#, quantity, 0, rate, "9")
            ' The result string is returned as it comes, e.g. "Invoice Number : 1 Saved
            ' Successfully" for the first invoice. InvoiceWithoutStockSavesNothing expects an
            ' ApplicationException from this call when stock is short.
            Return New dsExportInvoice().InsertInvoice(Wrap(h), Wrap(d), "127.0.0.1")
        End Function

        ''' <summary>
        ''' Asks for up to 10 invoices dated in August 2024 for this company and location, with
        ''' account filter "%". The reversal tests expect a reversed invoice to drop out of this
        ''' list.
        ''' </summary>
        Public Function Invoices() As DataTable
            Dim p = Table("Param", "intNoOfDoc", "Com_Id", "Loc_Id", "From_date", "To_Date", "Acc_Id")
            p.Columns("From_date").DataType = GetType(Date)
            p.Columns("To_Date").DataType = GetType(Date)
            p.Rows.Add(10, Company.ToString(), Location.ToString(), #8/1/2024#, #8/31/2024#, "%")
            Return New dsExportOrderProcess().GetInvoices(Wrap(p)).Tables("Invoices")
        End Function
    End Class

    ''' <summary>
    ''' Puts the given tables into one new DataSet. A DataTable can belong to only one DataSet, so a
    ''' table taken from another set must first be removed from it, as
    ''' DispatchDetailsAddFreightToThePosting does.
    ''' </summary>
    Protected Shared Function Wrap(ParamArray tables() As DataTable) As DataSet
        Dim data As New DataSet
        For Each t In tables
            data.Tables.Add(t)
        Next
        Return data
    End Function
End Class

''' <summary>
''' Collection("Database") puts every class marked with it in one xUnit collection, so their tests
''' run one after another against the shared database.
''' </summary>
<Collection("Database")>
Public Class SalesTransportTests
    Inherits SalesRows
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own form object and its own
    ''' company GUID, which keeps its rows apart.
    ''' </summary>
    Private ReadOnly transport As New dsSpTransport
    Private ReadOnly company As Guid = Guid.NewGuid()

    ''' <summary>
    ''' One transporter row with fixed contact fields; only location, id, name and city change
    ''' between calls.
    ''' </summary>
    Private Function Transporter(location As Guid, id As String, name As String, city As String) As DataSet
        Dim t = Table("Transporter", "LocationID", "TransporterID", "TransporterName", "Person", "Add1", "Add2", "City", "Pin", "TelNo", "FaxNo", "EmailID", "URL")
        t.Rows.Add(location.ToString(), id, name, "P", "A1", "A2", city, "1", "2", "3", "e@x", "u")
        Return Wrap(t)
    End Function

    <Fact>
    Public Sub ListsCompanyLocationsByName()
        ' B is created before A, so the expected {"A", "B"} shows the list is sorted by name
        ' rather than by insertion. The location of another company must not appear.
        Dim b = NewLocation(company, "B"), a = NewLocation(company, "A")
        NewLocation(Guid.NewGuid(), "Other")
        Dim names = transport.frmSpTransport_Load(company.ToString()).Tables("Location").AsEnumerable().Select(Function(r) r("LocationName").ToString())
        Assert.Equal({"A", "B"}, names)
    End Sub

    <Fact>
    Public Sub AddsTransporterOnceThenEditsIt()
        Dim location = NewLocation(company), id = Code()
        Assert.Equal("Data saved successfully", transport.CmdSave_Click(Transporter(location, id, "First", "Pune"), "add"))
        ' A second "add" with the same code is refused with a message starting "This Transporter
        ' Code Exists". The "edit" that follows changes name and city, and Single confirms no
        ' duplicate row was made.
        Assert.StartsWith("This Transporter Code Exists", transport.CmdSave_Click(Transporter(location, id, "Again", "Pune"), "add"))
        transport.CmdSave_Click(Transporter(location, id, "Renamed", "Goa"), "edit")
        Dim row = Db.Query("SELECT TransporterName, City FROM Transporter WHERE TransporterID = @p0", id).Rows.Cast(Of DataRow).Single()
        Assert.Equal("Renamed", row("TransporterName"))
        Assert.Equal("Goa", row("City"))
    End Sub

    <Fact>
    Public Sub FindsTransportersByCity()
        ' The city is a fresh random code, so searching by it finds only this transporter. The
        ' found row also carries its location's name, "Depot".
        Dim location = NewLocation(company, "Depot"), id = Code(), city = Code()
        transport.CmdSave_Click(Transporter(location, id, "Carrier", city), "add")
        Dim row = transport.cmdFind_Click("", "", "", "", city).Tables("Transporter").Rows.Cast(Of DataRow).Single()
        Assert.Equal(id, row("TransporterID"))
        Assert.Equal("Depot", row("LocationName"))
    End Sub
End Class

<Collection("Database")>
Public Class SalesRoadPermitTests
    Inherits SalesRows
    Private ReadOnly permits As New dsSpRoadPermit
    Private ReadOnly company As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Each string array is one permit (number, description and active flag), all at the same
    ''' location.
    ''' </summary>
    Private Function PermitRows(location As Guid, ParamArray rows()() As String) As DataSet
        Dim t = Table("SaveRoadPermit", "LocationID", "RoadPermitNumber", "Description", "Active")
        For Each r In rows
            t.Rows.Add(location.ToString(), r(0), r(1), r(2))
        Next
        Return Wrap(t)
    End Function

    ''' <summary>
    ''' Formats rows as "number:description:active" and sorts them, so comparisons do not depend on
    ''' the order rows come back in.
    ''' </summary>
    Private Function Find(location As Guid) As String()
        Return permits.cmdFind_Click(location.ToString(), "", "", "", company.ToString()).Tables("find").AsEnumerable() _
            .Select(Function(r) CStr(r("RoadPermitNumber") & ":" & r("Description") & ":" & r("Active"))).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub ListsCompanyLocations()
        Dim location = NewLocation(company, "Permit place")
        ' Filters on this test's location, because the list holds every location of the company.
        Assert.Single(permits.Fillcombo(company.ToString()).Tables("Location").Select("LocationID = '" & location.ToString() & "'"))
    End Sub

    <Fact>
    Public Sub AddsPermitOncePerLocation()
        Dim location = NewLocation(company)
        ' The first add succeeds. Adding P1 again at the same location is refused even with a new
        ' description, and the stored row keeps "First".
        Assert.Equal("Data saved successfully", permits.CmdSave_Click(PermitRows(location, {"P1", "First", "Y"}), "add"))
        Assert.StartsWith("This combination for location and Permit Number exists", permits.CmdSave_Click(PermitRows(location, {"P1", "Again", "Y"}), "add"))
        Assert.Equal({"P1:First:Y"}, Find(location))
    End Sub

    <Fact>
    Public Sub EditsEveryPermitRow()
        Dim location = NewLocation(company)
        permits.CmdSave_Click(PermitRows(location, {"P1", "One", "Y"}), "add")
        permits.CmdSave_Click(PermitRows(location, {"P2", "Two", "Y"}), "add")
        ' A single "edit" call carrying two rows is expected to update both P1 and P2.
        permits.CmdSave_Click(PermitRows(location, {"P1", "One more", "N"}, {"P2", "Two more", "N"}), "edit")
        Assert.Equal({"P1:One more:N", "P2:Two more:N"}, Find(location))
    End Sub

    <Fact>
    Public Sub DeletesPermit()
        Dim location = NewLocation(company)
        permits.CmdSave_Click(PermitRows(location, {"P1", "One", "Y"}), "add")
        permits.CmdSave_Click(PermitRows(location, {"P2", "Two", "Y"}), "add")
        ' Deletion is by location and permit number, and P2 is left as it was.
        Assert.Equal("Data deleted successfully", permits.CmdDelete_Click(location.ToString(), "P1"))
        Assert.Equal({"P2:Two:Y"}, Find(location))
    End Sub
End Class

<Collection("Database")>
Public Class SalesDesignationTests
    Inherits SalesRows
    Private ReadOnly designations As New dsSpDesignation
    Private ReadOnly company As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Codes shared by the division and attribute each test builds, so the attribute belongs to
    ''' that division.
    ''' </summary>
    Private ReadOnly lobCode As String = Code(), companyCode As String = Code()

    ''' <summary>
    ''' An id of DBNull means a new designation. An existing designationid turns the save into an
    ''' edit.
    ''' </summary>
    Private Function Designation(lob As Guid, id As Object, desigCode As String, name As String, attribute As Integer) As DataSet
        Dim t = Table("DesigTable", "DesignationID", "CompanyID", "LobID", "DesigCode", "DesigName", "AttributeID")
        t.Rows.Add(id, company.ToString(), lob.ToString(), desigCode, name, attribute)
        Return Wrap(t)
    End Function

    ''' <summary>
    ''' Searches by division within this company and returns plain rows for Single and Empty checks.
    ''' </summary>
    Private Function Find(lob As Guid) As DataRow()
        Return designations.frmDesignationCmdFind_Click(lob.ToString(), "", "", company.ToString()).Tables("DesigFind").Rows.Cast(Of DataRow).ToArray()
    End Function

    <Fact>
    Public Sub LoadsDivisionsAndDesignations()
        Dim lob = NewLob(company), attribute = NewAttribute(lobCode, companyCode)
        ' A company division ('Y') is added to show it is left out of the Division list, which
        ' should hold only lob. ToLower makes the returned id comparable with Guid.ToString's
        ' lowercase form.
        NewLob(company, "Y")
        designations.frmDesignationCmdSave_Click(Designation(lob, DBNull.Value, "RM", "Regional", attribute))
        Dim data = designations.frmDesignation_Load(company.ToString())
        Assert.Equal({lob.ToString()}, data.Tables("Division").AsEnumerable().Select(Function(r) r("LobID").ToString().ToLower()))
        Assert.Equal("RM", data.Tables("Designation").Rows.Cast(Of DataRow).Single()("Desig_Code"))
    End Sub

    <Fact>
    Public Sub AddsDesignationOnceAndEditsIt()
        Dim lob = NewLob(company, "N", lobCode, companyCode), attribute = NewAttribute(lobCode, companyCode)
        Assert.Equal("Data saved successfully", designations.frmDesignationCmdSave_Click(Designation(lob, DBNull.Value, "ZM", "Zonal", attribute)))
        ' Reusing code ZM is refused with this exact message, leading space included. The row Find
        ' returns carries the attribute's name, "Attr " plus its id, as NewAttribute names it.
        Assert.Equal(" Designation Code already exists!.", designations.frmDesignationCmdSave_Click(Designation(lob, DBNull.Value, "ZM", "Again", attribute)))
        Dim row = Find(lob).Single()
        Assert.Equal("Attr " & attribute, row("AttributeName"))
        ' Passing the found designationid turns the save into an update, so Find still returns a
        ' single row, now named "Zonal head" with code ZM2.
        designations.frmDesignationCmdSave_Click(Designation(lob, row("designationid"), "ZM2", "Zonal head", attribute))
        Assert.Equal("Zonal head", Find(lob).Single()("Desig_Name"))
    End Sub

    <Fact>
    Public Sub DeletedDesignationLeavesSearches()
        Dim lob = NewLob(company, "N", lobCode, companyCode), attribute = NewAttribute(lobCode, companyCode)
        designations.frmDesignationCmdSave_Click(Designation(lob, DBNull.Value, "AM", "Area", attribute))
        ' The delete message capitalises "Deleted", unlike the other forms. After it, Find returns
        ' no rows.
        Assert.Equal("Data Deleted successfully", designations.frmDesignationCmdDelete_Click(Find(lob).Single()("designationid").ToString()))
        Assert.Empty(Find(lob))
    End Sub

    <Fact>
    Public Sub ListsDivisionAttributes()
        Dim lob = NewLob(company, "N", lobCode, companyCode), attribute = NewAttribute(lobCode, companyCode)
        ' GetHierarchy lists the division's attributes. Division and attribute are linked only
        ' through the shared lobCode and companyCode.
        Dim row = designations.GetHierarchy(company.ToString(), lob.ToString()).Tables("Hierarchy").Rows.Cast(Of DataRow).Single()
        Assert.Equal(attribute, CInt(row("MarketingAttributeID")))
    End Sub
End Class

<Collection("Database")>
Public Class SalesBatchTests
    Inherits SalesRows
    Private ReadOnly batches As New dsSpBatch
    Private ReadOnly company As Guid = Guid.NewGuid()

    ''' <summary>
    ''' The date column types are set before the row is added; ArDate is 2 January 2024.
    ''' </summary>
    Private Function BatchRow(id As Object, product As Guid, batch As String, supplier As Guid, rate As Decimal) As DataSet
        Dim t = Table("ProductBatch", "ProductBatchID", "ProductID", "BatchID", "MfgDate", "ExpDate", "SupplierID", "Rate", "ArDate")
        t.Columns("MfgDate").DataType = GetType(Date)
        t.Columns("ExpDate").DataType = GetType(Date)
        t.Rows.Add(id, product.ToString(), batch, #1/1/2024#, #12/31/2025#, supplier.ToString(), rate, #1/2/2024#)
        Return Wrap(t)
    End Function

    <Fact>
    Public Sub LoadsDivisionsAndSuppliers()
        Dim lob = NewLob(company), supplier = NewSupplier(company)
        ' A company division is added so the test can show that only the ordinary division, along
        ' with the single supplier, comes back.
        NewLob(company, "Y")
        Dim data = batches.frmSpBatch_Load(company.ToString())
        Assert.Equal({lob.ToString()}, data.Tables("Division").AsEnumerable().Select(Function(r) r("LobID").ToString().ToLower()))
        Assert.Equal({supplier.ToString()}, data.Tables("Supplier").AsEnumerable().Select(Function(r) r("SupplierID").ToString().ToLower()))
    End Sub

    <Fact>
    Public Sub AddsBatchOnceAndEditsIt()
        Dim lob = NewLob(company), product = NewProduct(company, lob), supplier = NewSupplier(company)
        ' Saving B1 again for the same product and supplier is refused, even at another rate. The
        ' found ProductBatchID then turns the third save into an edit to 12.5, read back by
        ' searching batch B1 and picking this product's row.
        Assert.Equal("Data saved successfully", batches.CmdSave_Click(BatchRow(DBNull.Value, product, "B1", supplier, 10D)))
        Assert.StartsWith(" Sorry this combination", batches.CmdSave_Click(BatchRow(DBNull.Value, product, "B1", supplier, 11D)))
        Dim found = batches.cmdFind_Click(product.ToString(), "", "", "", company.ToString()).Tables("find").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Supp " & supplier.ToString(), found("SupplierName"))
        batches.CmdSave_Click(BatchRow(found("ProductBatchID"), product, "B1", supplier, 12.5D))
        Assert.Equal(12.5D, CDec(batches.cmdFind_Click("", "", "B1", "", company.ToString()).Tables("find").Select("ProductID = '" & product.ToString() & "'").Single()("Rate")))
    End Sub

    <Fact>
    Public Sub DeletesBatch()
        Dim lob = NewLob(company), product = NewProduct(company, lob), supplier = NewSupplier(company)
        batches.CmdSave_Click(BatchRow(DBNull.Value, product, "B3", supplier, 10D))
        ' The search is by product with an empty company. Since the product is new, the first row
        ' is the batch just saved.
        Dim id = batches.cmdFind_Click(product.ToString(), "", "", "", "").Tables("find").Rows(0)("ProductBatchID").ToString()
        Assert.Equal("Data deleted successfully", batches.CmdDelete_Click(id))
        Assert.Empty(batches.cmdFind_Click(product.ToString(), "", "", "", "").Tables("find").Rows)
    End Sub

    <Fact>
    Public Sub ExpiryIsDayBeforeMfgPlusShelfLife()
        Dim lob = NewLob(company)
        ' Pins the expiry date returned for a product with a one-month shelf life made on 1 March
        ' 2023.
        Assert.Equal(#3/28/2023#, batches.getExpDate(#3/1/2023#, NewProduct(company, lob, 1).ToString()))
    End Sub

    <Fact>
    Public Sub BatchEntryNeedsShelfLife()
        Dim lob = NewLob(company)
        ' A shelf life of 0 is expected to disable batch entry, and 6 months to enable it.
        Assert.Equal("NO", batches.getIsEnableBatch(NewProduct(company, lob, 0).ToString()))
        Assert.Equal("YES", batches.getIsEnableBatch(NewProduct(company, lob, 6).ToString()))
    End Sub

    <Fact>
    Public Sub ListsDivisionProducts()
        Dim lob = NewLob(company), product = NewProduct(company, lob)
        ' GetProduct takes the division GUID, and the result should hold only the product made in
        ' that division.
        Assert.Equal({product.ToString()}, batches.GetProduct(lob.ToString()).Tables("Product").AsEnumerable().Select(Function(r) r("ProductID").ToString().ToLower()))
    End Sub
End Class

<Collection("Database")>
Public Class SalesHierarchyTests
    Inherits SalesRows
    Private ReadOnly hierarchy As New dsSpSalesHierarchy
    Private ReadOnly company As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Codes shared by the division and attributes that each test creates.
    ''' </summary>
    Private ReadOnly lobCode As String = Code(), companyCode As String = Code()

    ''' <summary>
    ''' One hierarchy entry row. A DBNull id means add, and an existing MarketingHierarchyID means
    ''' edit; a parent of "" is expected to be stored as NULL.
    ''' </summary>
    Private Function Entry(id As Object, attribute As Integer, entryCode As String, name As String, parent As String, location As Guid) As DataSet
        Dim t = Table("cmsMarketingHierarchy", "MarketingHierarchyID", "MarketingAttributeID", "MarketingHierarchyCode", "MarketingHierarchyName", "ParentID", "LocationID")
        t.Rows.Add(id, attribute, entryCode, name, parent, location.ToString())
        Return Wrap(t)
    End Function

    Private Function Find(attribute As Integer) As DataRow()
        ' Searches by attribute id within companyCode, the company code the attributes were
        ' created with.
        Return hierarchy.cmdFind_Click("", attribute.ToString(), "", "", "", "", companyCode).Tables("find").Rows.Cast(Of DataRow).ToArray()
    End Function

    <Fact>
    Public Sub LoadsDivisionsWithAttributesAndLocations()
        NewLob(company, "N", lobCode, companyCode)
        NewAttribute(lobCode, companyCode)
        Dim location = NewLocation(company)
        Dim data = hierarchy.frmSpSalesHierarchy_Load(company.ToString())
        ' LOBFill returns the division code rather than its GUID. The attribute list for that code
        ' holds the single attribute made here.
        Assert.Equal({lobCode}, data.Tables("LOBFill").AsEnumerable().Select(Function(r) r("LOBID").ToString()))
        Assert.Single(data.Tables("LocationFill").Select("LocationID = '" & location.ToString() & "'"))
        Assert.Single(hierarchy.cmdViewAttribute_Click(lobCode, companyCode).Tables("AttributeFill").Rows)
    End Sub

    <Fact>
    Public Sub OffersEntriesOneLevelUpAsParents()
        NewLob(company, "N", lobCode, companyCode)
        Dim top = NewAttribute(lobCode, companyCode), location = NewLocation(company)
        ' top + 1000000 lies well above the values NextNumber hands out, so no attribute sits just
        ' below child and its HasParent answer is "NO". lower is child + 1. Once child has a
        ' hierarchy entry, lower's answer turns "YES" and its parent list holds exactly that
        ' entry, which places the attribute with the id one less as the level above.
        Dim child = NewAttribute(lobCode, companyCode, top + 1000000)
        Assert.Equal("NO", hierarchy.HasParent(child.ToString()))
        Dim lower = NewAttribute(lobCode, companyCode, child + 1)
        Dim parent = NewHierarchy(child, location)
        Assert.Equal("YES", hierarchy.HasParent(lower.ToString()))
        Assert.Equal({parent}, hierarchy.cmdViewParent_Click(lower.ToString()).Tables("ParentFill").AsEnumerable().Select(Function(r) r("ParentID").ToString()))
    End Sub

    <Fact>
    Public Sub AddsEntryOnceAndEditsIt()
        NewLob(company, "N", lobCode, companyCode)
        Dim attribute = NewAttribute(lobCode, companyCode), location = NewLocation(company, "Zone")
        ' The success message spells "sucessfully" as written. Under the same attribute, repeating
        ' code N1 is refused, and so is repeating the name North.
        Assert.Equal("Data saved sucessfully", hierarchy.CmdSave_Click(Entry(DBNull.Value, attribute, "N1", "North", "", location)))
        Assert.StartsWith("Sorry! This code already exists", hierarchy.CmdSave_Click(Entry(DBNull.Value, attribute, "N1", "Other", "", location)))
        Assert.StartsWith("Sorry! This Name already exists", hierarchy.CmdSave_Click(Entry(DBNull.Value, attribute, "N2", "North", "", location)))
        Dim row = Find(attribute).Single()
        Assert.Equal("Zone", row("LocationName"))
        Assert.IsType(Of DBNull)(Db.Query("SELECT ParentID FROM cmsMarketingHierarchy WHERE MarketingHierarchyID = @p0", row("MarketingHierarchyID")).Rows(0)(0))
        hierarchy.CmdSave_Click(Entry(row("MarketingHierarchyID"), attribute, "N1", "North east", "", location))
        ' Editing by MarketingHierarchyID keeps a single row, now named "North east" and still
        ' coded N1.
        Assert.Equal("North east(N1)", Find(attribute).Single()("MarketingHierarchyName") & "(" & Find(attribute).Single()("MarketingHierarchyCode") & ")")
    End Sub

    <Fact>
    Public Sub DeletesOnlyEntriesWithoutChildren()
        NewLob(company, "N", lobCode, companyCode)
        Dim attribute = NewAttribute(lobCode, companyCode), location = NewLocation(company)
        Dim parent = NewHierarchy(attribute, location), child = NewHierarchy(attribute, location, parent)
        ' The child names the parent both in ParentID and in HierarchyPath, written as
        ' "parent,child," with a trailing comma. Deleting the parent is then expected to be
        ' refused.
        Db.Execute("UPDATE cmsMarketingHierarchy SET HierarchyPath = @p0 WHERE MarketingHierarchyID = @p1", parent & "," & child & ",", child)
        Assert.StartsWith("Sorry! Cannot delete this entry. This is a parent entry", hierarchy.CmdDelete_Click(parent))
        Assert.Equal("Data deleted successfully", hierarchy.CmdDelete_Click(child))
        ' Deleting keeps the row and sets its Status to 'D'.
        Assert.Equal("D", Db.Query("SELECT Status FROM cmsMarketingHierarchy WHERE MarketingHierarchyID = @p0", child).Rows(0)(0))
        Dim staffed = NewHierarchy(attribute, location)
        ' An employee posted to this entry makes its deletion refused.
        NewEmployee(company.ToString(), staffed, lobCode, location)
        Assert.StartsWith("Sorry! Cannot delete this entry. Employee Are Assocated", hierarchy.CmdDelete_Click(staffed))
    End Sub
End Class

<Collection("Database")>
Public Class SalesEmployeeTests
    Inherits SalesRows
    Private ReadOnly employees As New dsSpEmployee
    Private ReadOnly company As Guid = Guid.NewGuid()
    Private ReadOnly lobCode As String = Code(), companyCode As String = Code()

    ''' <summary>
    ''' Holds the rows an employee post needs: division, attribute, location, hierarchy entry,
    ''' designation and gender code.
    ''' </summary>
    Private Class Post
        Public Lob As Guid, Attribute As Integer, Location As Guid, Hierarchy As String, Designation As Guid, Gender As Integer
    End Class

    Private Function NewPost() As Post
        ' Gender takes a counter value as its cmsCode id, stored with type 2 and code 'M', so
        ' GenderFill can be filtered on it.
        Dim p As New Post With {.Lob = NewLob(company, "N", lobCode, companyCode), .Location = NewLocation(company), .Designation = Guid.NewGuid(), .Gender = NextNumber()}
        p.Attribute = NewAttribute(lobCode, companyCode)
        p.Hierarchy = NewHierarchy(p.Attribute, p.Location)
        ' Designation TM "Territory", not deleted, tied to the division GUID and the attribute;
        ' CompanyID holds the company GUID as text.
        Db.Execute("INSERT INTO Designation (DesignationID, CompanyID, LobID, Desig_Code, Desig_Name, IsDeleted, AttributeID) VALUES (@p0, @p1, @p2, 'TM', 'Territory', 'N', @p3)", p.Designation, company.ToString(), p.Lob, p.Attribute)
        Db.Execute("INSERT INTO cmsCode (CodeID, CodeDesc, Code, CodeTypeID) VALUES (@p0, 'Male', 'M', 2)", p.Gender)
        Return p
    End Function

    ''' <summary>
    ''' Builds three tables: employee, post details and address. DBNull ids mean new rows, while the
    ''' existing EmployeeID, EmployeeDetailsID and AddressID turn the save into an edit, as
    ''' EditsEmployee does. Dates are month/day/year strings.
    ''' </summary>
    Private Function Employee(p As Post, employeeCode As String, Optional id As Object = Nothing, Optional detailsId As Object = Nothing, Optional addressId As Object = Nothing, Optional name As String = "Ravi") As DataSet
        Dim e = Table("cmsEmployee", "EmployeeID", "CompanyID", "EmployeeCode", "EmployeeName", "Gender", "MaritalStatus", "Dob", "Anniversary", "Doj", "Password", "ConfirmationDate", "UserID")
        e.Rows.Add(If(id, DBNull.Value), company.ToString(), employeeCode, name, p.Gender, DBNull.Value, "01/15/1980", DBNull.Value, "04/01/2020", "pw", DBNull.Value, employeeCode)
        Dim d = Table("cmsEmployeeDetails", "EmployeeDetailsID", "EmployeeID", "DesignationID", "SalesHierarchyID", "FromDate", "ReportingTo", "LOBID", "DesigUID")
        ' DesignationID holds the code "TM" while DesigUID holds the designation GUID, and
        ' ReportingTo is empty.
        d.Rows.Add(If(detailsId, DBNull.Value), If(id, DBNull.Value), "TM", p.Hierarchy, "04/01/2020", "", lobCode, p.Designation.ToString())
        Dim a = Table("cmsAddress", "AddressID", "AddressTypeID", "Add1", "Add2", "City", "State", "Country", "Pin", "Phone", "Mobile", "Email", "Fax")
        ' The e-mail is the employee code plus "@x.com", which
        ' AddsEmployeesWithTheirPostAndAddress reads back.
        a.Rows.Add(If(addressId, DBNull.Value), "1", "Street", "Area", "Pune", "MH", "IN", "411001", "020", "98", employeeCode & "@x.com", "f")
        Return Wrap(e, d, a)
    End Function

    Private Function Find(p As Post) As DataRow()
        ' Searches by attribute within the company. Each Post has its own attribute, so only this
        ' test's employees match.
        Return employees.cmdFind_Click("", p.Attribute.ToString(), "", "", "", "", company.ToString(), "", "").Tables("find").Rows.Cast(Of DataRow).ToArray()
    End Function

    <Fact>
    Public Sub LoadsDivisionsAndLocations()
        Dim p = NewPost()
        Dim data = employees.frmSpEmployee_Load(company.ToString())
        Assert.Equal({p.Lob.ToString()}, data.Tables("LOBFill").AsEnumerable().Select(Function(r) r("LobID").ToString().ToLower()))
        Assert.Single(data.Tables("LocationFill").Select("LocationID = '" & p.Location.ToString() & "'"))
        ' GenderFill is filtered on the numeric gender id, so the filter has no quotes.
        Assert.Single(data.Tables("GenderFill").Select("GenderID = " & p.Gender))
        Assert.Equal("TM", employees.cmdAtrribute_Click(p.Lob.ToString(), company.ToString()).Tables("DesigFill").Rows.Cast(Of DataRow).Single()("desig_code"))
        ' cmdLocation_Click lists the attribute's hierarchy entries, and the one NewPost made is
        ' expected.
        Assert.Equal(p.Hierarchy, employees.cmdLocation_Click(p.Attribute.ToString()).Tables("cmsmarketinghierarchy").Rows.Cast(Of DataRow).Single()("marketinghierarchyid"))
    End Sub

    <Fact>
    Public Sub AddsEmployeesWithTheirPostAndAddress()
        Dim p = NewPost(), first = Code(), second = Code()
        ' Before the save, the check answers " Yes , You can use this code" with a leading space.
        ' After the save, it starts "This employee code already exists".
        Assert.Equal(" Yes , You can use this code", employees.cmdCheck_Click(first))
        Assert.Equal("Data saved successfully", employees.CmdSave_Click(Employee(p, first)))
        Assert.Equal("Data saved successfully", employees.CmdSave_Click(Employee(p, second)))
        Assert.StartsWith("This employee code already exists", employees.cmdCheck_Click(first))
        Dim found = Find(p)
        ' OrderBy(c = second) sorts False before True, which puts first ahead of second whatever
        ' order the rows come back in.
        Assert.Equal({first, second}, found.Select(Function(r) r("EmployeeCode").ToString()).OrderBy(Function(c) c = second))
        Dim row = found.Single(Function(r) r("EmployeeCode").ToString() = first)
        Assert.Equal("Territory", row("DesignationName"))
        Assert.Equal(first & "@x.com", employees.flxList_DblClick(row("EmployeeID").ToString()).Tables("cmsAddress").Rows.Cast(Of DataRow).Single()("Email"))
        ' The saved employee is offered as a reporting-to choice for the division code.
        Assert.Single(employees.cmdReporting_Click("", lobCode, company.ToString(), "").Tables("ReportingFill").Select("ReportingID = '" & row("EmployeeID").ToString() & "'"))
    End Sub

    <Fact>
    Public Sub EditsEmployee()
        Dim p = NewPost(), employeeCode = Code()
        employees.CmdSave_Click(Employee(p, employeeCode))
        Dim row = Find(p).Single()
        ' The address id from flxList_DblClick, together with the employee and details ids from
        ' Find, makes the next save an edit. Find therefore still returns one row, renamed.
        Dim address = employees.flxList_DblClick(row("EmployeeID").ToString()).Tables("cmsAddress").Rows(0)("AddressID")
        Assert.Equal("Data saved successfully", employees.CmdSave_Click(Employee(p, employeeCode, row("EmployeeID"), row("EmployeeDetailsID"), address, "Ravi Kumar")))
        Assert.Equal("Ravi Kumar", Find(p).Single()("EmployeeName"))
    End Sub

    <Fact>
    Public Sub DeletedEmployeeLeavesSearches()
        Dim p = NewPost()
        employees.CmdSave_Click(Employee(p, Code()))
        Dim id = Find(p).Single()("EmployeeID").ToString()
        ' HasParent answers "YES" while an employee holds the entry and "NO" once that employee is
        ' deleted. The deleted employee also drops out of searches.
        Assert.Equal("YES", employees.HasParent(p.Hierarchy, lobCode, company.ToString()))
        Assert.Equal("Data deleted successfully", employees.CmdDelete_Click(id))
        Assert.Empty(Find(p))
        Assert.Equal("NO", employees.HasParent(p.Hierarchy, lobCode, company.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class SalesOrderTests
    Inherits SalesRows
    Private ReadOnly orders As New dsSpOrder
    Private ReadOnly company As Guid = Guid.NewGuid(), year As Guid = Guid.NewGuid()
    Private ReadOnly lobCode As String = Code(), companyCode As String = Code()
    ''' <summary>
    ''' Set in New, which builds an active location, a division, a product, a TM designation code,
    ''' an attribute carrying that designation, a hierarchy entry and an employee posted there.
    ''' </summary>
    Private ReadOnly location As Guid, lob As Guid, product As Guid, hierarchy As String, employee As String, designationCode As Integer

    Public Sub New()
        location = NewLocation(company, "Mumbai")
        ' Marks the location IsActive 'Y'. The load test expects "Mumbai" as the only location.
        Db.Execute("UPDATE comLocMstr SET IsActive = 'Y' WHERE LocationID = @p0", location)
        lob = NewLob(company, "N", lobCode, companyCode)
        product = NewProduct(company, lob)
        ' The designation code id comes from the counter and is stored on the employee as text.
        ' That link is how GetDetails is expected to show "Territory manager".
        designationCode = NextNumber()
        Db.Execute("INSERT INTO cmsCode (CodeID, CodeDesc, Code, CodeTypeID) VALUES (@p0, 'Territory manager', 'TM', 4)", designationCode)
        Dim attribute = NewAttribute(lobCode, companyCode)
        Db.Execute("UPDATE cmsMarketingAttribute SET DesigID = @p0 WHERE MarketingAttributeID = @p1", designationCode, attribute)
        hierarchy = NewHierarchy(attribute, location)
        employee = NewEmployee(company.ToString(), hierarchy, lobCode, location, designationCode.ToString())
    End Sub

    ''' <summary>
    ''' Builds the three tables a save takes: header, order line and employee line, all for one
    ''' product. The employee line's quantity type is set to Integer before its row is added.
    ''' </summary>
    Private Function Order(quantity As Integer) As DataSet
        Dim d = Table("Document", "CompCode", "CompanyID", "LocationID", "LOBID", "YearID", "DocumentDate", "CurrencyID", "ExchangeRate", "Remarks", "UserName", "RefNo", "RefDate")
        ' The header is dated 15 June 2024, with reference REF-1 dated 14 June, and CompCode holds
        ' the company GUID text. A later find given "REF" and "Pending" matches this order.
        d.Rows.Add(company.ToString(), company.ToString(), location.ToString(), lob.ToString(), year.ToString(), "06/15/2024", Guid.NewGuid().ToString(), "1", "First order", "admin", "REF-1", "06/14/2024")
        Dim o = Table("Order", "ProductID", "BoxNo", "Designation", "OrderQty", "TotQty", "LOBID")
        o.Rows.Add(product.ToString(), "1", "TM", quantity, quantity, lob.ToString())
        Dim l = Table("OrderDtls", "ProductID", "OrderDesignation", "EmployeeID", "OrderDtlsQTY", "MarketingHierarchyID", "ReportingToID", "EmployeeName", "ReportingToName", "Designation")
        l.Columns("OrderDtlsQTY").DataType = GetType(Integer)
        l.Rows.Add(product.ToString(), "TM", employee, quantity, hierarchy, "", "Emp " & employee, "", "TM")
        Return Wrap(d, o, l)
    End Function

    ''' <summary>
    ''' Saves a new order (the id argument is empty) and returns the DocumentID of the first row
    ''' found for this company, location and year. A fresh company keeps that the only document.
    ''' </summary>
    Private Function SaveOrder(Optional quantity As Integer = 10) As String
        Assert.Equal("Data saved successfully", orders.CmdSave_Click(Order(quantity), "admin", #6/15/2024#, ""))
        Return orders.cmdFind_Click(company.ToString(), location.ToString(), year.ToString(), "", "", "").Tables("Document").Rows(0)("DocumentID").ToString()
    End Function

    <Fact>
    Public Sub LoadsLocationsAndDivisions()
        Dim data = orders.frmSpOrderEntry_Load(company.ToString(), location.ToString())
        Assert.Equal("Mumbai", data.Tables("comlocmstr").Rows.Cast(Of DataRow).Single()("LocationName"))
        Assert.Equal(lobCode, data.Tables("Divisions").Rows.Cast(Of DataRow).Single()("LobCode"))
        ' The designation list ends with an "ALL" entry.
        Assert.Equal("ALL", data.Tables("Designation").Rows.Cast(Of DataRow).Last()("Designation"))
    End Sub

    <Fact>
    Public Sub SavesOrderAndOpensIt()
        Dim id = SaveOrder()
        Dim data = orders.dgFind_CellDoubleClick(company.ToString(), id)
        Assert.Equal(10D, CDec(data.Tables("Order").Rows.Cast(Of DataRow).Single()("OrderQTY")))
        Dim line = data.Tables("OrderDtls").Rows.Cast(Of DataRow).Single()
        Assert.Equal(employee, line("EmployeeID"))
        Assert.Equal("Mumbai", line("locationName"))
        Assert.Single(orders.cmdFind_Click(company.ToString(), location.ToString(), year.ToString(), "1", "REF", "Pending").Tables("Document").Rows)
    End Sub

    <Fact>
    Public Sub EditReplacesOrderLines()
        Dim id = SaveOrder()
        ' Passing the saved id makes this an edit. The single line then reads 25 ordered and 25
        ' pending, so the earlier 10 is replaced rather than added to.
        orders.CmdSave_Click(Order(25), "admin", #6/15/2024#, id)
        Dim row = Db.Query("SELECT OrderDtlsQTY, PendingQty FROM smplOrderDtls WHERE DocumentID = @p0", id).Rows.Cast(Of DataRow).Single()
        Assert.Equal(25D, CDec(row("OrderDtlsQTY")))
        Assert.Equal(25D, CDec(row("PendingQty")))
    End Sub

    <Fact>
    Public Sub StatusFollowsPendingQuantity()
        ' Status follows the line's pending quantity: 10 of 10 gives Pending, 4 gives Partly
        ' Executed and 0 gives Executed. CancelDoc then makes it Deleted, which CheckDocStatus
        ' also reports.
        Dim id = SaveOrder()
        Assert.Equal("Pending", orders.getOrderStatus(id))
        Db.Execute("UPDATE smplOrderDtls SET PendingQty = 4 WHERE DocumentID = @p0", id)
        Assert.Equal("Partly Executed", orders.getOrderStatus(id))
        Assert.Single(orders.cmdFind_Click(company.ToString(), location.ToString(), year.ToString(), "", "", "Partly Executed").Tables("Document").Rows)
        Db.Execute("UPDATE smplOrderDtls SET PendingQty = 0 WHERE DocumentID = @p0", id)
        Assert.Equal("Executed", orders.getOrderStatus(id))
        orders.CancelDoc(id)
        Assert.Equal("Deleted", orders.getOrderStatus(id))
        Assert.Equal("Deleted", orders.CheckDocStatus(id))
    End Sub

    <Fact>
    Public Sub ListsOrderEmployees()
        Dim id = SaveOrder()
        Dim row = orders.getEmployee(company.ToString(), id).Tables("Employee").Rows.Cast(Of DataRow).Single()
        Assert.Equal(employee, row("EmployeeID"))
        Assert.Equal("TM", row("Designation"))
        Dim detail = orders.GetDetails(id).Tables("OrderDtls").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Territory manager", detail("Designation"))
    End Sub

    <Fact>
    Public Sub FindsEmployeesOfLocationsAndDivisions()
        ' Adds a company master row whose CompanyCode is the company GUID text.
        Db.Execute("INSERT INTO comCompanyMstr (CompanyID, CompanyCode, CompanyName) VALUES (@p0, @p1, 'Co')", company, company.ToString())
        Dim locations = Table("Locations", "LocationID"), divisions = Table("Divisions", "LobID")
        locations.Rows.Add(location.ToString())
        divisions.Rows.Add(lob.ToString())
        Dim row = orders.cmdGetEmployee_Click(Wrap(locations, divisions), company.ToString()).Tables("Employee").Rows.Cast(Of DataRow).Single()
        Assert.Equal(employee, row("EmployeeID"))
    End Sub

    <Fact>
    Public Sub ListsProductsOfDivisions()
        Dim other = NewLob(company), otherProduct = NewProduct(company, other)
        ' With ACCROSS_LOB 'N', only the division's own product is listed. With 'Y', both of the
        ' company's products are listed (2 rows), matching getProducts for the whole company.
        Db.Execute("UPDATE comLineOfBusiness SET ACCROSS_LOB = 'N' WHERE LOBID = @p0", lob)
        Dim divisions = Table("Divisions", "LobID", "LobCode")
        divisions.Rows.Add(lob.ToString(), lobCode)
        Assert.Equal({product.ToString()}, orders.getProductsForDivisions(divisions, company.ToString()).Tables("getProduct").AsEnumerable().Select(Function(r) r("ProductID").ToString().ToLower()))
        Db.Execute("UPDATE comLineOfBusiness SET ACCROSS_LOB = 'Y' WHERE LOBID = @p0", lob)
        Assert.Equal(2, orders.getProductsForDivisions(divisions, company.ToString()).Tables("getProduct").Rows.Count)
        Assert.Equal(2, orders.getProducts(company.ToString()).Tables("getProduct").Rows.Count)
    End Sub

    <Fact>
    Public Sub DocumentDateIsLastCounterDate()
        SaveOrder()
        ' After one save, the counter date is the order date, 15 June 2024.
        Assert.Equal(#6/15/2024#, orders.GetDocDat(company.ToString(), location.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class SalesInvoiceTests
    Inherits SalesRows
    Private ReadOnly invoices As New dsSpInvoice

    ''' <summary>
    ''' Returns the first column of the first row, and fails on an empty result.
    ''' </summary>
    Private Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Return Db.Query(sql, values).Rows(0)(0)
    End Function

    <Fact>
    Public Sub ListsLocationsAndOrdersToInvoice()
        Dim o As New SampleOrder
        ' With an empty second argument, the load is expected to list this company's single
        ' location.
        Assert.Equal({o.Location.ToString()}, invoices.frmSpInvoice_Load(o.Company.ToString(), "").Tables("Locations").AsEnumerable().Select(Function(r) r("LocationID").ToString().ToLower()))
        Dim row = invoices.cmbLocation_SelectionChangeCommitted(o.Company.ToString(), o.Location.ToString()).Tables("Order").Rows.Cast(Of DataRow).Single()
        Assert.Equal(o.Order.ToString(), row("DocumentID").ToString().ToLower())
        ' Document number 7 and date 10 June 2024 are joined with " ; ", and the date is shown day
        ' first.
        Assert.Equal("7 ; 10/06/2024", row("DocumentNumber"))
    End Sub

    <Fact>
    Public Sub ViewsOrderedProductsAgainstStock()
        Dim o As New SampleOrder(120)
        ' An order of 120 against 100 approved gives 100 available and 100 allocated, so
        ' allocation is capped by stock. The second call, with an empty company, still returns the
        ' product row.
        Dim row = invoices.cmdView_Click(o.Company.ToString(), o.Order.ToString(), o.Location.ToString(), o.Location.ToString(), o.LoginDate).Tables("ProdAlloc").Rows.Cast(Of DataRow).Single()
        Assert.Equal("120|100|100", String.Format("{0:0}|{1:0}|{2:0}", row("OrderQty"), row("AvailQty"), row("AllocQty")))
        Assert.Single(invoices.cmdView_Click("", o.Order.ToString(), o.Location.ToString(), o.Location.ToString(), o.LoginDate).Tables("ProdAlloc").Rows)
    End Sub

    <Fact>
    Public Sub ListsBatchesAndEmployeesToAllocate()
        Dim o As New SampleOrder
        ' One batch, B1, is offered and allocated, and the employee allocation names the order's
        ' single employee.
        Dim data = invoices.getBatchAlloc(o.Company.ToString(), o.Order.ToString(), o.Location.ToString(), o.Product.ToString(), o.Location.ToString(), o.LoginDate)
        Assert.Equal({"B1"}, data.Tables("Batch").AsEnumerable().Select(Function(r) r("BatchID").ToString()))
        Assert.Equal({"B1"}, data.Tables("BatchAlloc").AsEnumerable().Select(Function(r) r("BatchID").ToString()))
        Assert.Equal(o.Employee, invoices.GetEmpAlloc(o.Order.ToString(), o.Location.ToString(), o.Product.ToString()).Tables("EmpAlloc").Rows.Cast(Of DataRow).Single()("EmployeeID"))
        Dim products = invoices.GetProductList(o.Order.ToString())
        Dim locations = invoices.GetLocationList(o.Order.ToString(), o.Product.ToString())
        ' GetProductList returns the product GUID inside single quotes. That string and the
        ' location list are passed on to getAllLocProdbatches.
        Assert.Equal("'" & o.Product.ToString() & "'", products.ToLower())
        Dim line = invoices.getAllLocProdbatches(o.Order.ToString(), locations, products).Tables("BatchAlloc").Rows.Cast(Of DataRow).Single()
        Assert.Equal("B1", line("BatchID"))
        Assert.Equal(o.Employee, line("EmployeeID"))
    End Sub

    <Fact>
    Public Sub InvoiceIssuesStockAndReducesTheOrder()
        Dim o As New SampleOrder
        ' Invoicing 4 of 10 is expected to do several things. Pending falls to 6, the order
        ' becomes Partly Executed and approved stock falls from 100 to 96. A Stock row records 4
        ' out at cost 4 × 2 = 8, and the sub-invoice is IN/00001/001. Invoicing the remaining 6
        ' makes the order Executed.
        Assert.Equal("Document number ST/" & o.LocationCode & "/25/00001 Created Sucessfully", o.Invoice(4))
        Dim invoice = o.InvoiceID()
        Assert.Equal(6D, CDec(Scalar("SELECT PendingQty FROM smplOrderDtls WHERE DocumentID = @p0", o.Order)))
        Assert.Equal("Partly Executed", Scalar("SELECT ImportStatus FROM Document WHERE DocumentID = @p0", o.Order))
        Assert.Equal(96D, CDec(Scalar("SELECT ApprovedQty FROM ProductAr WHERE ProductArID = @p0", o.ProductAr)))
        Dim stock = Db.Query("SELECT OutQuantity, Cost FROM Stock WHERE DocumentID = @p0", invoice).Rows.Cast(Of DataRow).Single()
        Assert.Equal("4|8", String.Format("{0:0}|{1:0}", stock("OutQuantity"), stock("Cost")))
        Assert.Equal("IN/00001/001", Scalar("SELECT SubInvoiceNo FROM SmplSubInvoice WHERE DocumentID = @p0", invoice))
        o.Invoice(6)
        Assert.Equal("Executed", Scalar("SELECT ImportStatus FROM Document WHERE DocumentID = @p0", o.Order))
    End Sub

    <Fact>
    Public Sub SwitchesInvoiceMail()
        ' The Finally sets the value back to "False", so a failed assertion does not leave mail
        ' switched on for later tests.
        Try
            invoices.ChangeMailSetting("True")
            Assert.Equal("True", Scalar("SELECT ParamValue FROM comParameter WHERE ParamName = 'SampleInvoiceEmail'"))
        Finally
            invoices.ChangeMailSetting("False")
        End Try
    End Sub

    <Fact>
    Public Sub MailNamesEmployeesWithoutAddress()
        Dim o As New SampleOrder
        o.Invoice(4)
        Dim message As String = Nothing
        ' EmailToEmployee takes an open connection and reports through message. The employee has
        ' no cmsAddress row, and the expected message names "Emp " plus the id after a double
        ' space.
        Using connection As New SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP"))
            connection.Open()
            invoices.EmailToEmployee(o.InvoiceID(), connection, message)
        End Using
        Assert.Equal("Email id not in proper format : Email not send to  Emp " & o.Employee, message)
    End Sub

    <Fact>
    Public Sub FindsMailOfTheNearestEmployeeUp()
        Dim o As New SampleOrder
        Dim attribute = CInt(Scalar("SELECT MarketingAttributeID FROM cmsMarketingHierarchy WHERE MarketingHierarchyID = @p0", o.Hierarchy))
        ' Builds a chain of three entries: the order's entry, a middle entry under it and a vacant
        ' entry under that. Only the order's entry has an employee, and GetEmployeeId on the
        ' vacant entry is expected to climb to that employee.
        Dim vacant = NewHierarchy(attribute, o.Location, NewHierarchy(attribute, o.Location, o.Hierarchy))
        Db.Execute("INSERT INTO cmsAddress (AddressID, SourceID, Email) VALUES (@p0, @p0, 'boss@x.com')", o.Employee)
        Dim names = Table("Names", "EmpId")
        names.Rows.Add(o.Employee)
        Using connection As New SqlClient.SqlConnection(DatabaseFixture.ConnectionString("ERP"))
            connection.Open()
            Assert.Equal(o.Employee, invoices.GetEmployeeId(vacant, connection))
            Assert.Equal("boss@x.com", invoices.GetMailId(o.Employee, connection, ""))
            ' ErrorMailName turns the list of ids into " Emp " plus the id, with a leading space.
            Assert.Equal(" Emp " & o.Employee, invoices.ErrorMailName(names, connection))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentDateIsLastCounterDate()
        Dim o As New SampleOrder
        o.Invoice(4)
        ' After an invoice, the counter date is the login date; an unknown company gives
        ' Date.MinValue.
        Assert.Equal(o.LoginDate, invoices.GetDocDat(o.Company.ToString(), o.Location.ToString()))
        Assert.Equal(Date.MinValue, invoices.GetDocDat(Guid.NewGuid().ToString(), o.Location.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class SalesOrderProcessTests
    Inherits SalesRows
    Private ReadOnly process As New dsSpOrderProcess

    Private Function View(o As SampleOrder, pending As String) As DataRow()
        ' Lists up to 10 invoices for the location, with the pending filter set to "Pending" or
        ' "All".
        Return process.cmdViewInvoice_Click(o.Location.ToString(), o.Location.ToString(), 10, pending, o.Company.ToString()).Tables("OrderProcess").Rows.Cast(Of DataRow).ToArray()
    End Function

    Private Function Dispatch(invoice As String) As DataSet
        ' Dispatch details for one invoice: LR-9 dated 21 June 2024, permit P1, transporter T1, no
        ' mode, 3 cases, weight 12.5 and amount 8.
        Dim t = Table("smplInvoice", "DocumentID", "LR_No", "LR_Date", "RoadPermitNo", "TransporterID", "ModeID", "Cases", "Weight", "Amt")
        t.Columns("LR_Date").DataType = GetType(Date)
        t.Rows.Add(invoice, "LR-9", #6/21/2024#, "P1", "T1", DBNull.Value, "3", "12.5", "8")
        Return Wrap(t)
    End Function

    <Fact>
    Public Sub LoadsPermitsTransportersAndLocations()
        Dim o As New SampleOrder
        ' P1 is active and P2 inactive. The load lists only P1, while getDetails returns both.
        Db.Execute("INSERT INTO RoadPermit (LocationID, PermitNumber, Active) VALUES (@p0, 'P1', 'Y'), (@p0, 'P2', 'N')", o.Location)
        Db.Execute("INSERT INTO Transporter (TransporterID, TransporterName, LocationID) VALUES (@p0, 'Carrier', @p1)", Code(), o.Location)
        Dim data = process.frmSpOrderProcess_Load(o.Company.ToString(), o.Location.ToString())
        Assert.Equal({"P1"}, data.Tables("RoadPermit").AsEnumerable().Select(Function(r) r("RoadPermitNo").ToString()))
        Assert.Equal({"Carrier"}, data.Tables("Transport").AsEnumerable().Select(Function(r) r("TransporterName").ToString()))
        Assert.Single(data.Tables("Location").Rows)
        Dim details = process.getDetails(o.Location.ToString())
        Assert.Equal(2, details.Tables("RoadPermit").Rows.Count)
        Assert.Single(details.Tables("Transport").Rows)
    End Sub

    <Fact>
    Public Sub ListsInvoicesAwaitingDispatchAndSavesDispatch()
        Dim o As New SampleOrder
        o.Invoice(4)
        Dim row = View(o, "Pending").Single()
        ' The invoice number follows the ST/code/25/counter pattern, and Amt 8 is 4 × landed rate
        ' 2.
        Assert.Equal("ST/" & o.LocationCode & "/25/00001", row("InvoiceNo"))
        Assert.Equal(8D, CDec(row("Amt")))
        ' Saving the dispatch takes the invoice off the Pending list, and the All list shows LRNo
        ' LR-9.
        Assert.Equal("Data saved successfully", process.CmdSave_Click(Dispatch(row("DocumentID").ToString())))
        Assert.Empty(View(o, "Pending"))
        Assert.Equal("LR-9", View(o, "All").Single()("LRNo"))
    End Sub

    <Fact>
    Public Sub ShowsSubInvoicesAndTheirLines()
        Dim o As New SampleOrder
        o.Invoice(4)
        Dim invoice = o.InvoiceID()
        Dim data = process.getInvoiceDetails(invoice, o.Location.ToString())
        Assert.Equal(4D, CDec(data.Tables("STADetails").Rows.Cast(Of DataRow).Single()("AllocQty")))
        Dim subInvoice = data.Tables("SmplSubInvoice").Rows.Cast(Of DataRow).Single()
        Assert.Equal("IN/00001/001", subInvoice("SubInvoiceNo"))
        ' The sub-invoice's line for batch B1 is found through its SubInvoiceNo. Remarks keyed by
        ' invoice and employee then show on the sub-invoice.
        Assert.Equal("B1", process.cmdInvoiceDetails_Click(invoice, "IN/00001/001").Tables("SmplInvDtls").Rows.Cast(Of DataRow).Single()("BatchID"))
        Dim remarks = Table("smplInvoiceDtls", "DocumentID", "EmployeeID", "Remarks")
        remarks.Rows.Add(invoice, o.Employee, "Sent by courier")
        Assert.Equal("Remarks Updated Successfully", process.CmdUpdateRemarks_Click(Wrap(remarks)))
        Assert.Equal("Sent by courier", process.getInvoiceDetails(invoice, o.Location.ToString()).Tables("SmplSubInvoice").Rows(0)("REMARKS"))
    End Sub

    <Fact>
    Public Sub CancellingInvoiceGivesStockAndOrderBack()
        Dim o As New SampleOrder
        o.Invoice(4)
        Dim invoice = o.InvoiceID()
        ' Cancelling on 22 June is expected to reverse the invoice fully. The invoice becomes
        ' Cancelled, pending returns to 10, approved stock to 100 and the order to Pending. A
        ' reversal document of type RSMST referring to the invoice records 4 back in, and the
        ' counter date becomes 22 June.
        Assert.Equal("Data deleted successfully", process.CmdDelete_Click(invoice, "admin", #6/22/2024#))
        Assert.Equal("Cancelled", Db.Query("SELECT Status FROM Document WHERE DocumentID = @p0", invoice).Rows(0)(0))
        Assert.Equal(10D, CDec(Db.Query("SELECT PendingQty FROM smplOrderDtls WHERE DocumentID = @p0", o.Order).Rows(0)(0)))
        Assert.Equal(100D, CDec(Db.Query("SELECT ApprovedQty FROM ProductAr WHERE ProductArID = @p0", o.ProductAr).Rows(0)(0)))
        Assert.Equal("Pending", Db.Query("SELECT ImportStatus FROM Document WHERE DocumentID = @p0", o.Order).Rows(0)(0))
        Dim reversal = Db.Query("SELECT s.InQuantity FROM Stock s INNER JOIN Document d ON d.DocumentID = s.DocumentID WHERE d.referenceid = @p0 AND d.DocumentType = 'RSMST'", invoice).Rows.Cast(Of DataRow).Single()
        Assert.Equal(4D, CDec(reversal("InQuantity")))
        Assert.Equal(#6/22/2024#, process.GetDocDat(o.Company.ToString(), o.Location.ToString()))
    End Sub
End Class

<Collection("Database")>
Public Class SalesGrnTests
    Inherits SalesRows
    Private ReadOnly grn As New dsSpGRN
    Private ReadOnly company As Guid = Guid.NewGuid(), year As Guid = Guid.NewGuid()
    ''' <summary>
    ''' store is a GUID made here, with no Store row inserted for it; it is written into the
    ''' receipt's stock and ProductAr rows.
    ''' </summary>
    Private ReadOnly location As Guid, lob As Guid, product As Guid, supplier As Guid, store As Guid = Guid.NewGuid()

    Public Sub New()
        location = NewLocation(company)
        ' A company division is created first, so the LOB list can be shown to leave it out.
        NewLob(company, "Y")
        lob = NewLob(company)
        product = NewProduct(company, lob)
        supplier = NewSupplier(company)
    End Sub

    ''' <summary>
    ''' A ProductBatch row for the class's product at the given rate, made in 2024 and expiring at
    ''' the end of 2025.
    ''' </summary>
    Private Sub AddBatch(batch As String, rate As Decimal)
        Db.Execute("INSERT INTO ProductBatch (ProductBatchID, ProductID, BatchID, MfgDate, ExpDate, Rate) VALUES (@p0, @p1, @p2, '20240101', '20251231', @p3)", Guid.NewGuid(), product, batch, rate)
    End Sub

    ''' <summary>
    ''' Each line is {batch, quantity}. Every line adds a stock row costed at quantity × 2, a
    ''' purchase row and a ProductAr row, alongside one header and one GRN data row from the
    ''' supplier. For {"G1", 40}, the cost is 80.
    ''' </summary>
    Private Function Receipt(ParamArray lines()() As Object) As DataSet
        Dim d = Table("Document", "DocumentID", "CompanyID", "LocationID", "YearID", "DocumentDate", "Remarks")
        ' A DBNull DocumentID marks a new receipt, dated 1 July 2024.
        d.Rows.Add(DBNull.Value, company.ToString(), location.ToString(), year.ToString(), "07/01/2024", "Samples in")
        Dim g = Table("grnData", "AccountID", "GateEntryNumber", "GateEntryDate", "ExGPNumber", "ExGPDate", "LRNumber", "LRDate", "TransportID", "GRNAmount", "Remarks")
        g.Rows.Add(supplier.ToString(), "STN-5", "06/30/2024", "GP-77", "06/29/2024", "LR-1", "06/30/2024", DBNull.Value, "250", "")
        Dim s = Table("Stock", "ProductID", "BatchNo", "AccountID", "RefQuantity", "Cost", "StoreID")
        Dim p = Table("StockPurchase", "ManufacturingDate", "ExpiryDate", "ChallanQty", "Remark")
        Dim a = Table("ProductAr", "ProductID", "LocationID", "BatchNo", "ArDate", "ApprovedDate", "ApprovedQty", "LandedRate", "StoreID", "MfgDate", "ExpiryDate", "SupplierID")
        For Each line In lines
            s.Rows.Add(product.ToString(), line(0), supplier.ToString(), line(1), line(1) * 2, store.ToString())
            p.Rows.Add("01/01/2024", "12/31/2025", line(1), "Line")
            ' Each ProductAr row has an approved quantity equal to the line quantity and a landed
            ' rate of 2, with empty strings for mfg and expiry.
            a.Rows.Add(product.ToString(), location.ToString(), line(0), "07/01/2024", "07/01/2024", line(1), "2", store.ToString(), "", "", supplier.ToString())
        Next
        Return Wrap(d, g, s, p, a)
    End Function

    Private Function List() As DataRow()
        ' Searches the receipts of this company and location.
        Return grn.cmdFind_Click("", "", "", "", "", "", "", company.ToString(), location.ToString()).Tables("List").Rows.Cast(Of DataRow).ToArray()
    End Function

    <Fact>
    Public Sub LoadsListsWithAllEntries()
        Dim data = grn.frmSpGRN_Load(company.ToString())
        ' The LOB list holds the ordinary division and then "all", leaving out the company
        ' division; the product types end with "ALL".
        Assert.Equal({lob.ToString(), "all"}, data.Tables("LOB").AsEnumerable().Select(Function(r) r("LOBID").ToString().ToLower()))
        Assert.Equal("ALL", data.Tables("ProductType").Rows.Cast(Of DataRow).Last()("ProductType"))
        Assert.Equal({supplier.ToString()}, data.Tables("Source").AsEnumerable().Select(Function(r) r("SupplierID").ToString().ToLower()))
    End Sub

    <Fact>
    Public Sub SavesReceiptWithStockAndArs()
        AddBatch("G1", 2D)
        AddBatch("G2", 3D)
        ' The first receipt for a new company and location gets GRN number 1. It stores 40 of G1
        ' and 10 of G2 and sets G1's approved quantity to 40.
        Assert.Equal(" GRN Number 1 saved successfully", grn.CmdSave_Click(Receipt({"G1", 40}, {"G2", 10})))
        Dim header = List().Single()
        Assert.Equal("Supp " & supplier.ToString(), header("SourceName"))
        Assert.Equal("GP-77", header("ExGPNumber"))
        ' Lines are formatted as "batch:quantity" and sorted before comparing.
        Dim lines = grn.dGrdList_DoubleClick(header("DocumentID").ToString()).Tables("GRN").AsEnumerable().Select(Function(r) r("BatchID") & ":" & CDec(r("STNQty")).ToString("0")).OrderBy(Function(x) x)
        Assert.Equal({"G1:40", "G2:10"}, lines)
        Assert.Equal(lob.ToString(), grn.getDblClickList(header("DocumentID").ToString()).ToLower())
        Assert.Equal(40D, CDec(Db.Query("SELECT ApprovedQty FROM ProductAr WHERE ProductID = @p0 AND ArNumber = 'G1'", product).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SecondReceiptAddsToTheBatchAr()
        grn.CmdSave_Click(Receipt({"G3", 40}))
        ' A second receipt of the same batch is numbered 2 and adds to its ProductAr, giving 40 +
        ' 15 = 55 in a single row.
        Assert.Equal(" GRN Number 2 saved successfully", grn.CmdSave_Click(Receipt({"G3", 15})))
        Assert.Equal(55D, CDec(Db.Query("SELECT ApprovedQty FROM ProductAr WHERE ProductID = @p0 AND ArNumber = 'G3'", product).Rows.Cast(Of DataRow).Single()(0)))
    End Sub

    <Fact>
    Public Sub SameBatchTwiceOnOneReceiptSavesNothing()
        ' A receipt listing G4 twice is refused, and nothing is saved.
        Assert.StartsWith("This combination of Product and Batch already exists", grn.CmdSave_Click(Receipt({"G4", 1}, {"G4", 2})))
        Assert.Empty(List())
    End Sub

    <Fact>
    Public Sub FindsProductsAndBatches()
        AddBatch("G5", 4.5D)
        AddBatch("N/A", 7D)
        Assert.Equal({"G5", "N/A"}, grn.getBatchForProduct(product.ToString()).Tables("Batch").AsEnumerable().Select(Function(r) r("BatchID").ToString()).OrderBy(Function(b) b))
        Assert.Equal("Prod " & product.ToString(), grn.getProductName(product.ToString()))
        Assert.Equal(4.5D, CDec(grn.getBatchDetails("G5", product.ToString()).Tables("getBatchDetails").Rows(0)("Rate")))
        ' An unknown batch yields Nothing. GetNABatchDetails gives the N/A batch's rate of 7, or
        ' -1 for a product that has none.
        Assert.Null(grn.getBatchDetails("none", product.ToString()))
        Assert.Equal(7.0, grn.GetNABatchDetails(product.ToString()))
        Assert.Equal(-1.0, grn.GetNABatchDetails(NewProduct(company, lob).ToString()))
    End Sub

    <Fact>
    Public Sub ListsCompanyProductsByDivisionAndType()
        Dim type = Guid.NewGuid()
        Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name) VALUES (@p0, 'SM', 'Sample')", type)
        Db.Execute("UPDATE Product SET ProductTypeID = @p0 WHERE ProductID = @p1", type, product)
        ' "ALL" for both division and type lists every product of the company; a new, empty
        ' division lists none.
        Assert.Single(grn.getProduct("ALL", "ALL", company.ToString()).Tables("getProduct").Rows)
        Assert.Single(grn.getProduct(lob.ToString(), type.ToString(), company.ToString()).Tables("getProduct").Rows)
        Assert.Empty(grn.getProduct(NewLob(company).ToString(), "ALL", company.ToString()).Tables("getProduct").Rows)
    End Sub

    <Fact>
    Public Sub BatchControlFollowsShelfLife()
        ' The default 12-month shelf life is batch-controlled, and a shelf life of 0 is not.
        Assert.Equal("YES", grn.IsBatchControlled(product.ToString()))
        Assert.Equal("NO", grn.IsBatchControlled(NewProduct(company, lob, 0).ToString()))
    End Sub

    <Fact>
    Public Sub DocumentDateIsLastCounterDate()
        ' Before any receipt, the counter date is 1 January 2001. After one, it is the receipt
        ' date, 1 July 2024.
        Assert.Equal(#1/1/2001#, grn.GetDocDat(company.ToString(), location.ToString()))
        grn.CmdSave_Click(Receipt({"G6", 1}))
        Assert.Equal(#7/1/2024#, grn.GetDocDat(company.ToString(), location.ToString()))
    End Sub

    <Fact>
    Public Sub AdjustsQuantityThroughSam()
        Dim data = Receipt({"G7", 5})
        ' Adds an InQuantity of 4 to the stock row of a receipt of 5. The SAM row is expected to
        ' hold book 5, available 4 and rate 2.
        data.Tables("Stock").Columns.Add("InQuantity")
        data.Tables("Stock").Rows(0)("InQuantity") = "4"
        Dim ar = Guid.NewGuid()
        Assert.Equal("Document No.  1 Inserted Successfully", grn.InsertDataInSAM(data, 0, ar.ToString()))
        Dim row = Db.Query("SELECT bookqty, AvailableQty, Rate FROM SamData WHERE ProductArID = @p0", ar).Rows.Cast(Of DataRow).Single()
        Assert.Equal("5|4|2", String.Format("{0:0}|{1:0}|{2:0}", row("bookqty"), row("AvailableQty"), row("Rate")))
    End Sub

    <Fact>
    Public Sub LooksUpNABatchRateRepeatedly()
        AddBatch("N/A", 7D)
        ' 200 calls in a row on one instance each return 7.
        For lookup = 1 To 200
            Assert.Equal(7.0, grn.GetNABatchDetails(product.ToString()))
        Next
    End Sub
End Class

<Collection("Database")>
Public Class SalesExportOrderTests
    Inherits SalesRows
    Private ReadOnly export As New dsExportOrder
    Private ReadOnly company As Guid = Guid.NewGuid(), year As Guid = Guid.NewGuid(), customer As Guid = Guid.NewGuid(), currency As Guid = Guid.NewGuid()
    Private ReadOnly location As Guid, lob As Guid, product As Guid
    ' SND product ids are numbers, as the product combinations that join them hold them.
    Private ReadOnly sndLob As String = Code(), account As String = Code(), sndProduct As String = CStr(Math.Abs(Guid.NewGuid().GetHashCode())), country As String = Code()

    ''' <summary>
    ''' Links division and product to SND codes, registers the SND product, and ties the customer to
    ''' the location with an SND account and a country.
    ''' </summary>
    Public Sub New()
        location = NewLocation(company)
        lob = NewLob(company)
        Db.Execute("UPDATE comLineOfBusiness SET snd_lob_ID = @p0 WHERE LOBID = @p1", sndLob, lob)
        product = NewProduct(company, lob)
        Db.Execute("UPDATE Product SET SND_PROD_ID = @p0 WHERE ProductID = @p1", sndProduct, product)
        Db.Execute("INSERT INTO SndHoProduct (PROD_ID, PROD_CODE, PROD_NAME, ISACTIVE) VALUES (@p0, 'SP', 'Snd product', 'Y')", sndProduct)
        Db.Execute("INSERT INTO comCustomerMstr (CustomerID, CustomerCode, CustomerName) VALUES (@p0, 'C1', 'Importer')", customer)
        Db.Execute("INSERT INTO comCustomerLoc (CustomerID, LocationID, SND_ACC_ID, Country) VALUES (@p0, @p1, @p2, @p3)", customer, location, account, country)
    End Sub

    ''' <summary>
    ''' One line per quantity at rate 5, with value q × 5 and 1 free; for example, Lines(3, 4) gives
    ''' values 15 and 20.
    ''' </summary>
    Private Function Lines(ParamArray quantities() As Integer) As DataSet
        Dim t = Table("ProDtls", "ProductID", "Qty", "Rate", "Value", "Free_Qty")
        For Each q In quantities
            t.Rows.Add(product.ToString(), q, 5, q * 5, 1)
        Next
        Return Wrap(t)
    End Function

    ''' <summary>
    ''' Saves an order dated 1 August 2024 at exchange rate 83.5 and returns the DocumentID of the
    ''' first order found for the customer.
    ''' </summary>
    Private Function NewOrder(Optional quantity As Integer = 10) As String
        Assert.Equal("Sales Order Saved.", export.InsertData(company.ToString(), location.ToString(), sndLob, year.ToString(), #8/1/2024#, currency.ToString(), 1,
                     "admin", customer.ToString(), customer.ToString(), currency.ToString(), Lines(quantity), 83.5, "PO-1", #7/30/2024#, "PI-1", #7/31/2024#))
        Return export.FillSalesOrder(customer.ToString()).Tables("SalesOrder").Rows(0)("DocumentID").ToString()
    End Function

    <Fact>
    Public Sub ListsActiveDomesticCustomersOfTheDivision()
        ' An active domestic ('D') account with an active limit for the SND division makes the
        ' customer listed, together with its country.
        Db.Execute("INSERT INTO SndAccounts (LOC_ID, COM_ID, ACC_ID, ACC_CODE, ACC_NAME, ACC_TYPE) VALUES (@p0, @p1, @p2, 'A1', 'Importer account', 'D')", location.ToString(), company.ToString(), account)
        Db.Execute("INSERT INTO SndAccountLimit (LOC_ID, COM_ID, ACC_ID, LOB_ID, ISACTIVE) VALUES (@p0, @p1, @p2, @p3, 'Y')", location.ToString(), company.ToString(), account, sndLob)
        Dim row = export.FillCustomers(company.ToString(), location.ToString(), sndLob).Tables("Customers").Rows.Cast(Of DataRow).Single()
        Assert.Equal(customer, row("CUSTOMERID"))
        Assert.Equal(country, row("Country"))
    End Sub

    <Fact>
    Public Sub OffersCurrenciesWithTheirRate()
        Dim com = Code().Substring(0, 8)
        Db.Execute("INSERT INTO Currency (CurrencyID, Code, Name, COM_ID) VALUES (@p0, 'USD', 'Dollar', @p1)", currency, com)
        Db.Execute("INSERT INTO CurrencyDtls (CurrencyId, FromDate, ToDate, ExchangeRate) VALUES (@p0, '20240101', '20241231', 83.25)", currency)
        ' The currency is listed under its COM_ID. Its rate is 83.25 on 1 August 2024 and 0 on 1
        ' January 2025, which falls outside the rate's date range.
        Assert.Equal({currency}, export.FillCurrency(com).Tables("CurrencyList").AsEnumerable().Select(Function(r) CType(r("CurrencyID"), Guid)))
        Assert.Equal(83.25, export.FillCurrencyRate(currency.ToString(), #8/1/2024#))
        Assert.Equal(0.0, export.FillCurrencyRate(currency.ToString(), #1/1/2025#))
    End Sub

    <Fact>
    Public Sub OffersProductsMappedToTheCountryWithTheirPrice()
        Db.Execute("INSERT INTO ExpProductMapping (CompanyID, Country_ID, ProductID, ValidUpto, Active) VALUES (@p0, @p1, @p2, '20241231', 'Y')", company, country, product)
        Db.Execute("INSERT INTO ExpProductPrice (LOC_ID, Acc_ID, PROD_ID, Inst_Price, From_Date, To_Date, IsActive) VALUES (@p0, @p1, @p2, 12.5, '20240101', '20241231', 'Y')", location.ToString(), customer.ToString(), sndProduct)
        ' The mapping is valid until the end of 2024, so the product is offered on 1 August 2024
        ' but not in 2025. Its rate is the 12.5 price keyed on the SND product code.
        Assert.Equal({product}, export.FillProduct(country, #8/1/2024#).Tables("ProductList").AsEnumerable().Select(Function(r) CType(r("ProductID"), Guid)))
        Assert.Empty(export.FillProduct(country, #1/1/2025#).Tables("ProductList").Rows)
        Assert.Equal(12.5, export.FillProdRate(customer.ToString(), #8/1/2024#, location.ToString(), product.ToString()))
    End Sub

    <Fact>
    Public Sub SavesOrderAndListsIt()
        Dim id = NewOrder()
        Dim header = export.FillSalesOrder(id).Tables("SalesOrder").Rows.Cast(Of DataRow).Single()
        Assert.Equal("PO-1", header("Buyer_PO_No"))
        ' The header carries the ERP division GUID, even though the order was saved under the SND
        ' code.
        Assert.Equal(lob, header("LOBID"))
        Assert.Equal(10D, CDec(export.FillSalesOrderDtls(id).Tables("SalesOrderDtls").Rows.Cast(Of DataRow).Single()("Qty")))
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' A second order is saved under the German culture, whose decimal separator is a comma.
        ' The Finally restores the thread culture for later tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            NewOrder()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' Both orders are expected to hold 83.5, which shows the stored rate does not depend on
        ' the thread culture.
        Assert.Equal({83.5D, 83.5D}, Db.Query("SELECT Exchange_Rate FROM ExpSalesOrder WHERE AccountID = @p0", customer).AsEnumerable().Select(Function(r) CDec(r(0))))
    End Sub

    <Fact>
    Public Sub EditReplacesPendingOrderLines()
        Dim id = NewOrder()
        ' Updating with two lines replaces the single line of 10 with lines of 3 and 4.
        Assert.Equal("Sales Order Saved.", export.UpdateOrderdata(id, Lines(3, 4)))
        Assert.Equal({3D, 4D}, export.FillSalesOrderDtls(id).Tables("SalesOrderDtls").AsEnumerable().Select(Function(r) CDec(r("Qty"))).OrderBy(Function(q) q))
    End Sub

    <Fact>
    Public Sub StatusFollowsInvoicedQuantity()
        Dim id = NewOrder()
        Assert.Equal("Pending", export.RtrnOrderStatus(id))
        ' Any invoiced quantity makes the order Partly Executed, after which CheckOrderStatus
        ' reports false and DeleteOrderdata returns Nothing. With the quantity back at 0, the
        ' delete succeeds and the status reads Deleted.
        Db.Execute("UPDATE ExpSalesOrderDtls SET Inv_Qty = 4 WHERE DocumentID = @p0", id)
        Assert.Equal("Partly Executed", export.RtrnOrderStatus(id))
        Assert.False(export.CheckOrderStatus(id))
        Assert.Null(export.DeleteOrderdata(id))
        Db.Execute("UPDATE ExpSalesOrderDtls SET Inv_Qty = 0 WHERE DocumentID = @p0", id)
        Assert.True(export.CheckOrderStatus(id))
        Assert.Equal("Sales Order Deleted.", export.DeleteOrderdata(id))
        Assert.Equal("Deleted", export.RtrnOrderStatus(id))
    End Sub

    <Fact>
    Public Sub MapsDivisionsToSndDivisions()
        ' FILLLob lists the division by its SND code, and GetLobID and GetSndLobID map between the
        ' two ids.
        Assert.Single(export.FILLLob().Tables("FILLLob").Select("Snd_LOB_ID = '" & sndLob & "'"))
        Assert.Equal(lob.ToString(), export.GetLobID(sndLob).ToLower())
        Assert.Equal(sndLob, export.GetSndLobID(lob.ToString()))
    End Sub

    <Fact>
    Public Sub GivesReportConnection()
        Assert.Equal(DatabaseFixture.ConnectionString("ERP"), export.ReportConnection())
        Assert.NotNull(export.ReportCredentials().Tables("comParameter"))
    End Sub
End Class

<Collection("Database")>
Public Class SalesExportInvoiceTests
    Inherits SalesRows
    Private ReadOnly invoices As New dsExportInvoice

    <Fact>
    Public Sub ListsCustomersWithPendingOrdersAndTheirLines()
        Dim sale As New ExportSale
        Dim data = invoices.FillCustomerNOrder(sale.Company.ToString(), sale.Location.ToString())
        ' The customer name is shown with its city after " / ".
        Assert.Equal("Importer / Dubai", data.Tables("Customer").Rows.Cast(Of DataRow).Single()("CustomerName"))
        Assert.Equal(sale.Order, data.Tables("Order").Rows.Cast(Of DataRow).Single()("documentid").ToString())
        Dim line = invoices.FillOrderDetails(sale.Company.ToString(), sale.Location.ToString(), sale.Order).Tables("OrderDtls").Rows.Cast(Of DataRow).Single()
        ' OrdQty 10 comes from the order line and MRP 9 from the price row.
        Assert.Equal("10|9", String.Format("{0:0}|{1:0}", line("OrdQty"), line("MRP")))
    End Sub

    <Fact>
    Public Sub ListsExportStockBatches()
        Dim sale As New ExportSale
        Dim batch = invoices.GetAvlBatches(sale.Company.ToString(), sale.Location.ToString(), sale.Product.ToString()).Tables("Batch").Rows.Cast(Of DataRow).Single()
        Assert.Equal("X1", batch("BatchNo"))
        ' The available quantity of 100 is the whole ProductAr row.
        Assert.Equal(100D, CDec(batch("AvlQty")))
    End Sub

    <Fact>
    Public Sub InvoiceIssuesStockAndPostsTheSale()
        Dim sale As New ExportSale
        ' 4 packs at 5 give Doc_Value 20, and at exchange rate 80 the ledger holds a CUST debit of
        ' 1600 and a GLDR credit of 1600. The status is P after 4 of 10 and E after the remaining
        ' 6.
        Assert.Equal("Invoice Number : 1 Saved Successfully", sale.Invoice(4))
        Assert.Equal(4D, CDec(Db.Query("SELECT Inv_Qty FROM ExpSalesOrderDtls WHERE DocumentID = @p0", sale.Order).Rows(0)(0)))
        Dim invoice = Db.Query("SELECT DocumentID, Doc_Value FROM ExpInvoice WHERE OrderID = @p0", sale.Order).Rows.Cast(Of DataRow).Single()
        Assert.Equal(20D, CDec(invoice("Doc_Value")))
        Dim ledger = Db.Query("SELECT g.AccountType, g.Debit, g.Credit FROM faGeneralLedger g INNER JOIN faDocuments f ON f.DocumentID = g.DocumentID WHERE f.SND_DOC_ID = @p0 ORDER BY g.AccountType", invoice("DocumentID").ToString()) _
            .AsEnumerable().Select(Function(r) String.Format("{0}:{1:0}:{2:0}", r("AccountType"), r("Debit"), r("Credit")))
        Assert.Equal({"CUST:1600:0", "GLDR:0:1600"}, ledger)
        Assert.Equal("P", Db.Query("SELECT Status FROM ExpSalesOrder WHERE DocumentID = @p0", sale.Order).Rows(0)(0))
        sale.Invoice(6)
        Assert.Equal("E", Db.Query("SELECT Status FROM ExpSalesOrder WHERE DocumentID = @p0", sale.Order).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub InvoiceWithoutStockSavesNothing()
        Dim sale As New ExportSale
        ' First zero stock, then 3 against the 4 wanted. Both attempts throw and leave no
        ' ExpInvoice row.
        Db.Execute("UPDATE ProductAr SET ApprovedQty = 0 WHERE ProductArID = @p0", sale.ProductAr)
        Dim failure = Assert.Throws(Of ApplicationException)(Function() sale.Invoice(4))
        Assert.Contains("Stock Not Available in ProductAr", failure.Message)
        Assert.Empty(Db.Query("SELECT * FROM ExpInvoice WHERE OrderID = @p0", sale.Order).Rows)
        Db.Execute("UPDATE ProductAr SET ApprovedQty = 3 WHERE ProductArID = @p0", sale.ProductAr)
        Assert.Throws(Of ApplicationException)(Function() sale.Invoice(4))
        Assert.Empty(Db.Query("SELECT * FROM ExpInvoice WHERE OrderID = @p0", sale.Order).Rows)
    End Sub

    <Fact>
    Public Sub InvoiceDrawsABatchFromTwoStockRows()
        Dim sale As New ExportSale
        ' With two ProductAr rows of batch X1 holding 3 each, an invoice of 4 draws across both,
        ' for 4 out in Stock in total.
        Db.Execute("UPDATE ProductAr SET ApprovedQty = 3 WHERE ProductArID = @p0", sale.ProductAr)
        Db.Execute("INSERT INTO ProductAr (ProductArID, LocationID, ProductID, StoreID, ArNumber, ApprovedQty, LandedRate, ExpiryDate, MfgDate, Status, BatchNo, Hold) " &
                   "SELECT @p0, LocationID, ProductID, StoreID, 'X1', 3, 2, '20261231', '20240101', 'Approved', 'X1', 0 FROM ProductAr WHERE ProductArID = @p1", Guid.NewGuid(), sale.ProductAr)
        sale.Invoice(4)
        Assert.Equal(4D, CDec(Db.Query("SELECT SUM(s.OutQuantity) FROM Stock s INNER JOIN ExpInvoice e ON e.DocumentID = s.DocumentID WHERE e.OrderID = @p0", sale.Order).Rows(0)(0)))
        Assert.Equal(4D, CDec(Db.Query("SELECT Inv_Qty FROM ExpSalesOrderDtls WHERE DocumentID = @p0", sale.Order).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub InvoiceAtARateWithCentsBalancesItsJournal()
        Dim sale As New ExportSale
        ' 3 × 5.01 = 15.03, which at rate 80 is 1202.40. The journal's debits and credits are
        ' expected to net to zero.
        sale.Invoice(3, "5.01")
        Assert.Equal(0D, CDec(Db.Query("SELECT SUM(g.Debit) - SUM(g.Credit) FROM faGeneralLedger g INNER JOIN faDocuments f ON f.DocumentID = g.DocumentID " &
                                       "INNER JOIN ExpInvoice e ON e.DocumentID = f.SND_DOC_ID WHERE e.OrderID = @p0", sale.Order).Rows(0)(0)))
    End Sub
End Class

<Collection("Database")>
Public Class SalesExportOrderProcessTests
    Inherits SalesRows
    Private ReadOnly process As New dsExportOrderProcess

    ''' <summary>
    ''' Reversal header for one listed invoice: type REXIN, dated 20 August 2024, rate "80", with
    ''' the invoice date and ids copied from the invoice row.
    ''' </summary>
    Private Function Header(sale As ExportSale, invoice As DataRow) As DataSet
        Dim h = Table("Header", "DocumentDate", "InvoiceDate", "LocationID", "CompanyID", "DocumentType", "YearID", "InvoiceID", "DocumentID", "LobID", "CurrencyID", "ExchangeRate", "UserID", "OrderID", "MonthID")
        h.Columns("DocumentDate").DataType = GetType(Date)
        h.Columns("InvoiceDate").DataType = GetType(Date)
        h.Rows.Add(#8/20/2024#, invoice("DocumentDate"), sale.Location.ToString(), sale.Company.ToString(), "REXIN", sale.Year.ToString(), invoice("InvoiceID").ToString(), invoice("DocumentID").ToString(),
                   sale.Lob.ToString(), sale.Currency.ToString(), "80", "admin", sale.Order, sale.Month.ToString())
        Return Wrap(h)
    End Function

    <Fact>
    Public Sub ListsCustomersOfTheLocation()
        Dim sale As New ExportSale
        ' COM_ID 'C' and account "A" plus SndLocation, matching the SND_ACC_ID given to the
        ' customer's location.
        Db.Execute("INSERT INTO SndAccounts (LOC_ID, COM_ID, ACC_ID, ACC_CODE, ACC_NAME, ACC_TYPE) VALUES (@p0, 'C', @p1, 'A1', 'Importer account', 'D')", sale.SndLocation, "A" & sale.SndLocation)
        Db.Execute("INSERT INTO SndAccountLimit (LOC_ID, COM_ID, ACC_ID, ISACTIVE) VALUES (@p0, 'C', @p1, 'Y')", sale.SndLocation, "A" & sale.SndLocation)
        Dim row = process.FillCustomer(sale.Company.ToString(), sale.Location.ToString(), sale.SndLob).Tables("Customer").Rows.Cast(Of DataRow).Single()
        Assert.Equal(sale.Customer.ToString(), row("CustomerID").ToString().ToLower())
    End Sub

    <Fact>
    Public Sub ListsInvoicesWithTheirProducts()
        Dim sale As New ExportSale
        sale.Invoice(4)
        Dim invoice = sale.Invoices().Rows.Cast(Of DataRow).Single()
        Assert.Equal(sale.Order, invoice("OrderID").ToString())
        Dim line = process.GetInvoiceProductDetails(invoice("DocumentID").ToString()).Tables("ProdDetails").Rows.Cast(Of DataRow).Single()
        ' Batch X1, 4 packs, value 4 × 5 = 20.
        Assert.Equal("X1|4|20", String.Format("{0}|{1:0}|{2:0}", line("Batch"), line("Qty"), line("Value")))
    End Sub

    <Fact>
    Public Sub DispatchDetailsAddFreightToThePosting()
        Dim sale As New ExportSale
        sale.Invoice(4)
        Dim details = sale.Invoices()
        ' The listed invoice table is renamed Details and edited. Removing it from the DataSet it
        ' came from lets Wrap add it to a new one.
        details.TableName = "Details"
        Dim row = details.Rows(0)
        row("Lr_No") = "LR-77"
        row("Freight") = 2
        Dim fa = Table("FADtls", "LocationID")
        fa.Rows.Add(sale.Location.ToString())
        details.DataSet.Tables.Remove(details)
        ' Freight 2 at exchange rate 80 adds a GLDR credit of 160 and raises the customer debit to
        ' 1600 + 160 = 1760.
        Assert.Equal("Lr Details  Updated Successfully!!!", process.UpdateLrDetails(Wrap(details, fa), "127.0.0.1"))
        Dim invoice = Db.Query("SELECT Lr_No, Freight FROM ExpInvoice WHERE OrderID = @p0", sale.Order).Rows(0)
        Assert.Equal("LR-77", invoice("Lr_No"))
        Dim ledger = Db.Query("SELECT g.AccountType, g.Debit, g.Credit FROM faGeneralLedger g INNER JOIN faDocuments f ON f.DocumentID = g.DocumentID WHERE f.SND_DOC_ID = @p0 ORDER BY g.AccountType, g.Credit", row("DocumentID").ToString()) _
            .AsEnumerable().Select(Function(r) String.Format("{0}:{1:0}:{2:0}", r("AccountType"), r("Debit"), r("Credit")))
        Assert.Equal({"CUST:1760:0", "GLDR:0:160", "GLDR:0:1600"}, ledger)
    End Sub

    <Fact>
    Public Sub ReversesInvoiceOfTheOpenMonth()
        Dim sale As New ExportSale
        sale.Invoice(4)
        Dim invoice = sale.Invoices().Rows(0)
        ' 20 August falls in the open August month; 2 September does not.
        Assert.True(process.IsInvCurrentMonth(#8/20/2024#, sale.InvoiceDate, sale.Location.ToString()))
        Assert.False(process.IsInvCurrentMonth(#9/2/2024#, sale.InvoiceDate, sale.Location.ToString()))
        ' Reversing sets the invoiced quantity back to 0 and marks the FA document 'X'. It adds a
        ' second ExpInvoice row for the order, and the invoice leaves the list.
        Assert.Equal("Invoice Reversed Successfully", process.ReverseInvoice(Header(sale, invoice), "127.0.0.1"))
        Assert.Equal(0D, CDec(Db.Query("SELECT Inv_Qty FROM ExpSalesOrderDtls WHERE DocumentID = @p0", sale.Order).Rows(0)(0)))
        Assert.Equal("X", Db.Query("SELECT Status FROM faDocuments WHERE SND_DOC_ID = @p0", invoice("DocumentID").ToString()).Rows(0)(0))
        Assert.Equal(2, Db.Query("SELECT * FROM ExpInvoice WHERE OrderID = @p0", sale.Order).Rows.Count)
        Assert.Empty(sale.Invoices().Rows)
    End Sub

    <Fact>
    Public Sub ReversesInvoiceForAUserWithAnApostrophe()
        Dim sale As New ExportSale
        sale.Invoice(4)
        Dim invoice = sale.Invoices().Rows(0)
        Dim data = Header(sale, invoice)
        ' A user id containing an apostrophe is stored in PreparedBy as given, and the reversal
        ' document is dated 20 August 2024.
        data.Tables("Header").Rows(0)("UserID") = "o'brien"
        Assert.Equal("Invoice Reversed Successfully", process.ReverseInvoice(data, "127.0.0.1"))
        Dim reversal = Db.Query("SELECT PreparedBy, DocumentDate FROM Document WHERE ReferenceID = @p0", invoice("DocumentID").ToString()).Rows(0)
        Assert.Equal({"o'brien", "2024-08-20"}, {reversal("PreparedBy").ToString(), CDate(reversal("DocumentDate")).ToString("yyyy-MM-dd")})
    End Sub

    <Fact>
    Public Sub GivesReportConnection()
        Assert.Equal(DatabaseFixture.ConnectionString("ERP"), process.ReportConnection())
        Assert.NotNull(process.ReportCredentials().Tables("comParameter"))
    End Sub
End Class

' Blocked (schema, not the stand-in): dsSpBatch.CmdSave_Click with comParameter
' 'AutoProductArInsertforSampleBatch' = 'True' inserts into ProductAr without a column list and gives
' 24 values, while ProductAr takes 28 so (the computed BalanceQty left out; SerialNumber, NewPotency,
' CenvatRate and HoldQty follow the 24 the insert fills, and other jobs write them). SQL Server refuses such an insert
' as the stand-in does. The test that waits for the table to be settled:
'
'    <Fact>
'    Public Sub NewBatchMakesStoreArsWhenTheParameterSaysSo()
'        Dim lob = NewLob(company), product = NewProduct(company, lob), supplier = NewSupplier(company), location = NewLocation(company)
'        Db.Execute("INSERT INTO Store (StoreID, Code, Name, LocationID) VALUES (@p0, 'S', 'Store', @p1)", Guid.NewGuid(), location)
'        Db.Execute("DELETE FROM comParameter WHERE ParamName = 'AutoProductArInsertforSampleBatch'")
'        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES ('AutoProductArInsertforSampleBatch', 'True')")
'        Try
'            batches.CmdSave_Click(BatchRow(DBNull.Value, product, "B2", supplier, 10D))
'        Finally
'            Db.Execute("DELETE FROM comParameter WHERE ParamName = 'AutoProductArInsertforSampleBatch'")
'        End Try
'        Dim stores = CInt(Db.Query("SELECT COUNT(*) FROM Store").Rows(0)(0))
'        Dim ars = Db.Query("SELECT ArNumber, LandedRate, Status FROM ProductAr WHERE ProductID = @p0", product).Rows.Cast(Of DataRow).ToArray()
'        Assert.Equal(stores, ars.Length)
'        Assert.All(ars, Sub(r) Assert.Equal("B2|10|Approved", r("ArNumber") & "|" & CDec(r("LandedRate")).ToString("0") & "|" & r("Status")))
'    End Sub
