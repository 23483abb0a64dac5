Imports garsaLor

''' <summary>Rows the finance tests share: accounts, locations, documents and ledger lines.</summary>
Public MustInherit Class FinanceRows
    ''' <summary>
    ''' The AccountCode is the first eight hex digits of the new ID, and the name defaults to "Acc "
    ''' plus the ID, so calls do not clash in practice; isSystem is always 0.
    ''' </summary>
    Protected Shared Function NewAccount(accountType As String, Optional isCtrl As Boolean = False, Optional name As String = Nothing) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, AccountType, isCtrlAccount, isSystem) VALUES (@p0, @p1, @p2, @p3, @p4, 0)",
                   id, id.ToString("N").Substring(0, 8), If(name, "Acc " & id.ToString()), accountType, isCtrl)
        Return id
    End Function

    ''' <summary>
    ''' An omitted company arrives as Guid.Empty and is swapped for a new random company, so each
    ''' location gets its own company unless one is given.
    ''' </summary>
    Protected Shared Function NewLocation(Optional company As Guid = Nothing) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName, LocShortName, CompanyID, IsActive) VALUES (@p0, @p1, 'L', @p2, 'Y')",
                   id, "Loc " & id.ToString(), If(company = Guid.Empty, Guid.NewGuid(), company))
        Return id
    End Function

    ''' <summary>
    ''' Links an account to a location with YN 'Y'; the returned link ID is what the group and
    ''' doc-type mapping tests pass on.
    ''' </summary>
    Protected Shared Function NewAccountLocation(account As Guid, location As Guid) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO faAccountLocation (AccountLocationID, AccountID, LocationID, YN) VALUES (@p0, @p1, @p2, 'Y')", id, account, location)
        Return id
    End Function

    ''' <summary>
    ''' Unlike NewLocation, an omitted company is stored as the empty GUID itself. Defaults: status
    ''' "A", dated 15 January 2024, DocNo "D" plus eight hex digits.
    ''' </summary>
    Protected Shared Function NewDocument(docType As String, location As Guid, Optional company As Guid = Nothing, Optional status As String = "A", Optional docDate As Date = #1/15/2024#) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO faDocuments (DocumentID, DocNo, DocDate, CompanyID, LocationID, DocType, Status) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                   id, "D" & id.ToString("N").Substring(0, 8), docDate, company, location, docType, status)
        Return id
    End Function

    ''' <summary>
    ''' SeqNo is always 1; callers normally pass one of debit and credit as zero.
    ''' </summary>
    Protected Shared Function NewLedgerLine(document As Guid, accountType As String, account As Guid, location As Guid, debit As Decimal, credit As Decimal) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO faGeneralLedger (GeneralLedgerID, DocumentID, AccountType, AccountID, LocationID, Debit, Credit, SeqNo) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 1)",
                   id, document, accountType, account, location, debit, credit)
        Return id
    End Function

    ''' <summary>
    ''' Code is six hex digits of a new GUID; only DocType and Description are set, the rest keeps
    ''' column defaults.
    ''' </summary>
    Protected Shared Function NewDocType() As String
        Dim code = Guid.NewGuid().ToString("N").Substring(0, 6)
        Db.Execute("INSERT INTO FaDocTypeMstr (DocType, Description) VALUES (@p0, @p1)", code, "Type " & code)
        Return code
    End Function


    ''' <summary>A document type whose first status is the one given, with its reversal type when asked.</summary>
    Protected Shared Function NewVoucherType(firstStatus As String, Optional reversal As String = Nothing, Optional isBank As Boolean = False) As String
        ' CObj makes If return Object, so a missing reversal type is written as DBNull rather than
        ' Nothing. UserDocType is the type's own code, and isMenuItem 1 with isSystem 0 lets the
        ' transaction screens list it.
        Dim code = NewDocType()
        Db.Execute("UPDATE FaDocTypeMstr SET RevDocType = @p1, UserDocType = @p0, isBank = @p2, isMenuItem = 1, isSystem = 0, MenuOrder = 1 WHERE DocType = @p0",
                   code, If(CObj(reversal), DBNull.Value), isBank)
        ' A first status of "N" maps the full N, A, V chain; any other value maps only itself, so
        ' "V" types save straight as vouchers.
        For Each status As String In If(firstStatus = "N", {"N", "A", "V"}, {firstStatus})
            Db.Execute("INSERT INTO faDocTypeStatusMapping (DocType, Status) VALUES (@p0, @p1)", code, status)
        Next
        Return code
    End Function

    ''' <summary>The data set a voucher screen hands to SaveFinanceData: header, lines and empty detail tables.</summary>
    Protected Shared Function Voucher(docType As String, location As Guid, documentId As String) As DataSet
        ' The header's twelve text columns come first and its five Date columns last; the Rows.Add
        ' below fills them in exactly that order.
        Dim data As New DataSet
        Dim hdr = data.Tables.Add("HDR")
        For Each column As String In {"DocumentID", "CompanyID", "LocationID", "UserID", "YearID", "MonthID", "DocType", "Narration", "RefNo", "RefNo1", "isRecurring", "AccountID"}
            hdr.Columns.Add(column)
        Next
        For Each column As String In {"DocDate", "DueDate", "RefDate", "RefDate1", "LoginDate"}
            hdr.Columns.Add(column, GetType(Date))
        Next
        ' An empty documentId makes a new voucher, while an existing ID edits it. The company,
        ' year and month IDs are random, and the header account is a new GLDR account. DocDate is
        ' 15 March 2024 and DueDate 15 April 2024.
        hdr.Rows.Add(documentId, Guid.NewGuid().ToString(), location.ToString(), "admin", Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), docType, "Voucher",
                     "REF-" & Guid.NewGuid().ToString("N").Substring(0, 6), "", "N", NewAccount("GLDR").ToString(), #3/15/2024#, #4/15/2024#, #3/1/2024#, #12/31/1899#, #3/15/2024#)
        ' AddLine fills these four text columns first and the two Double columns after, so the
        ' column order here must not change.
        Dim gl = data.Tables.Add("GLDR")
        For Each column As String In {"AccountType", "AccountID", "Narration", "MainAccountID"}
            gl.Columns.Add(column)
        Next
        gl.Columns.Add("Debit", GetType(Double))
        gl.Columns.Add("Credit", GetType(Double))
        ' These tables carry only AccountID so the save code finds them even when empty; tests
        ' that need more columns add them before saving.
        For Each name As String In {"ARAP", "ANAL", "ANALDtls", "BankDtls", "TDS", "Tax"}
            data.Tables.Add(name).Columns.Add("AccountID")
        Next
        Return data
    End Function

    ''' <summary>
    ''' Each line's narration is "Line" and its MainAccountID is blank; the values follow the GLDR
    ''' column order set in Voucher.
    ''' </summary>
    Protected Shared Sub AddLine(data As DataSet, accountType As String, account As Guid, debit As Double, credit As Double)
        data.Tables("GLDR").Rows.Add(accountType, account.ToString(), "Line", "", debit, credit)
    End Sub

    ''' <summary>
    ''' Takes name, value pairs. A column's type is the type of its value, and String when the value
    ''' is Nothing or DBNull. For example, ("DocType", "X", "Pos", 3) gives a String column and an
    ''' Int32 column with one row ("X", 3). The table keeps its default name, so callers rename
    ''' Tables(0) when the code under test looks it up by name.
    ''' </summary>
    Protected Shared Function OneRowSet(ParamArray pairs() As Object) As DataSet
        Dim table As New DataTable
        For i As Integer = 0 To pairs.Length - 1 Step 2
            table.Columns.Add(CStr(pairs(i)), If(pairs(i + 1) Is Nothing OrElse TypeOf pairs(i + 1) Is DBNull, GetType(String), pairs(i + 1).GetType()))
        Next
        ' The row's values are the odd-indexed items, taken in pair order.
        table.Rows.Add(Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) pairs(2 * i + 1)).ToArray())
        Dim data As New DataSet
        data.Tables.Add(table)
        Return data
    End Function

    ''' <summary>Runs the action with a comParameter setting, then puts the setting back as it was.</summary>
    Protected Shared Sub WithParameter(name As String, value As String, action As Action)
        ' The old value is read before anything changes. Deleting and then inserting leaves
        ' exactly one row with that name while the action runs.
        Dim old = Db.Query("SELECT ParamValue FROM comParameter WHERE ParamName = @p0", name)
        Db.Execute("DELETE FROM comParameter WHERE ParamName = @p0", name)
        Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES (@p0, @p1)", name, value)
        Try
            action()
        Finally
            Db.Execute("DELETE FROM comParameter WHERE ParamName = @p0", name)
            If old.Rows.Count > 0 Then Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES (@p0, @p1)", name, old.Rows(0)(0))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row; an empty result throws, which fails the test.
    ''' </summary>
    Protected Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Return Db.Query(sql, values).Rows(0)(0)
    End Function
End Class

''' <summary>
''' Covers FillAccType: the account types a doc type requires and the accounts open at a location.
''' </summary>
<Collection("Database")>
Public Class FinanceGridCtrlTests
    Inherits FinanceRows
    <Fact>
    Public Sub FillsAccountTypesAndLocationAccountsForDocType()
        Dim docType = NewDocType()
        ' A mandatory GLDR detail is what should make the single "General Ledger" row appear in
        ' AccountType.
        Db.Execute("INSERT INTO faDoctypeDtls (DocType, AccountType, Mandatory) VALUES (@p0, 'GLDR', 'Y')", docType)
        Dim location = NewLocation()
        Dim account = NewAccount("GLDR")
        NewAccountLocation(account, location)
        ' Both filter values go in as text, in a one-row set.
        Dim data = New dsFaGridCtrl().FillAccType(OneRowSet("DocType", docType, "LocationID", location.ToString()))
        Assert.Equal("General Ledger", data.Tables("AccountType").Rows.Cast(Of DataRow).Single()("Name"))
        Assert.Single(data.Tables("Account").Select("ID = '" & account.ToString() & "'"))
        Assert.Single(data.Tables("isBank").Rows)
    End Sub

    <Fact>
    Public Sub OffersOnlyAccountsMappedToDocTypeWhenMappingIsOn()
        ' Both accounts are opened at the location, but only one is mapped to the doc type below.
        Dim docType = NewDocType(), location = NewLocation(), mapped = NewAccount("GLDR"), unmapped = NewAccount("GLDR")
        Dim mappedAtLocation = NewAccountLocation(mapped, location)
        NewAccountLocation(unmapped, location)
        Db.Execute("INSERT INTO faAccountLocationDocType (AccountLocationDoctypeID, DocType, AccountLocationID) VALUES (NEWID(), @p0, @p1)", docType, mappedAtLocation)
        Dim accounts As DataTable = Nothing
        ' The setting is on only inside the action, and the result escapes through the captured
        ' variable; with mapping on, the unmapped account must be left out.
        WithParameter("GLDocTypeMapping", "Y", Sub() accounts = New dsFaGridCtrl().FillAccType(OneRowSet("DocType", docType, "LocationID", location.ToString())).Tables("Account"))
        Assert.Single(accounts.Select("ID = '" & mapped.ToString() & "'"))
        Assert.Empty(accounts.Select("ID = '" & unmapped.ToString() & "'"))
    End Sub
End Class

''' <summary>
''' Covers the C form screen: tax forms of a category, and tracking documents against a form.
''' </summary>
<Collection("Database")>
Public Class FinanceCFormTrackingTests
    Inherits FinanceRows
    ''' <summary>
    ''' xUnit creates a new class instance per test, so every test gets its own dsFaCFormTracking.
    ''' </summary>
    Private ReadOnly tracking As New dsFaCFormTracking

    <Fact>
    Public Sub FillsTaxFormsOfCategory()
        Dim category = Guid.NewGuid(), form = Guid.NewGuid()
        Db.Execute("INSERT INTO Code (CodeID, Code, Name, CodeTypeID) VALUES (@p0, 'CF', 'C Form', @p1)", form, category)
        Dim data = tracking.FillCombo(category.ToString())
        ' Both sides are upper-cased so the check holds whether CodeId comes back as a GUID or as
        ' text in another case.
        Assert.Equal(form.ToString().ToUpper(), data.Tables("TaxForm").Rows.Cast(Of DataRow).Single()("CodeId").ToString().ToUpper())
        Assert.NotNull(data.Tables("Supp"))
    End Sub

    <Fact>
    Public Sub ViewsUntrackedDocumentsAndTracksThem()
        ' A supplier credit on a PB document with a tax-form row is the untracked document the
        ' view should find.
        Dim company = Guid.NewGuid(), location = NewLocation(company), supplier = NewAccount("SUPP"), form = Guid.NewGuid()
        Dim doc = NewDocument("PB", location, company)
        NewLedgerLine(doc, "SUPP", supplier, location, 0, 100)
        Db.Execute("INSERT INTO faTaxDetails (TaxDetailsID, DocumentID, TaxFormID) VALUES (NEWID(), @p0, @p1)", doc, form)
        Dim view = Function() tracking.cmdView_Click(supplier.ToString(), form.ToString(), company.ToString(), location.ToString()).Tables("faCFormTracking")
        Dim rows = view()
        Assert.Single(rows.Rows)
        ' Added because the view result has no TaxFormDt column; InsertData reads both the number
        ' and the date from each row.
        rows.Columns.Add("TaxFormDt", GetType(Date))
        rows.Rows(0)("TaxFormNo") = "CF-1"
        rows.Rows(0)("TaxFormDt") = #2/1/2024#
        tracking.InsertData(rows, supplier.ToString(), form.ToString())
        Assert.Equal("CF-1", Scalar("SELECT TaxFormNo FROM FaTaxFormTrack WHERE DocumentID = @p0", doc))
        ' Once tracked, the same document must drop out of the untracked view.
        Assert.Empty(view().Rows)
    End Sub
End Class

''' <summary>
''' Covers the charge-account screen: pick lists, save and view.
''' </summary>
<Collection("Database")>
Public Class FinanceChargesTests
    Inherits FinanceRows
    Private ReadOnly charges As New dsFaCharges

    <Fact>
    Public Sub LoadsPickLists()
        Dim account = NewAccount("GLDR")
        Dim data = charges.frmFaCharges_Load()
        Assert.Single(data.Tables("Account").Select("AccountID = '" & account.ToString() & "'"))
        ' The DebitCredit pick list is expected to hold three rows.
        Assert.Equal(3, data.Tables("DebitCredit").Rows.Count)
    End Sub

    <Fact>
    Public Sub SavesAndViewsChargeAccounts()
        Dim productType = Guid.NewGuid(), charge = Guid.NewGuid(), account = NewAccount("GLDR"), prov = NewAccount("GLDR")
        Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name) VALUES (@p0, 'PT', 'Type')", productType)
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name) VALUES (@p0, 'PC', 'Freight')", charge)
        Dim row = OneRowSet("ProductTypeID", productType.ToString(), "PurchaseChargeID", charge.ToString(), "AccountID", account.ToString(),
                            "DebitCredit", "D", "ProvAccountId", prov.ToString(), "ProvDebitCredit", "C")
        ' Saving the same row twice must not add a second record; the Single below proves one row
        ' remains.
        Assert.Equal("Data saved successfully", charges.CmdSave_Click(row))
        charges.CmdSave_Click(row)
        ' The filter is raw SQL condition text on the view's derived table alias.
        Dim view = charges.cmdView_Click("derivedtbl_1.ProductTypeID = '" & productType.ToString() & "'").Tables("Charges").Rows.Cast(Of DataRow).Single()
        Assert.Equal(account.ToString().ToUpper(), view("AccountID").ToString().ToUpper())
        ' The stored "D" is shown as "Debit", while ProvDebitCredit comes back as stored.
        Assert.Equal("Debit", view("DataDesc"))
        Assert.Equal("C", view("ProvDebitCredit"))
    End Sub
End Class

''' <summary>
''' Covers approval limits per user, location and doc type.
''' </summary>
<Collection("Database")>
Public Class FinanceApprovalLimitTests
    Inherits FinanceRows
    Private ReadOnly limits As New dsFaApprovalLimit

    <Fact>
    Public Sub LoadsActiveUsersAndCompanyLocations()
        Dim company = Guid.NewGuid(), location = NewLocation(company)
        Dim data = limits.frmFaApprovalLimit_Load(company.ToString())
        ' NewLocation gave this company just one location, so exactly one row is expected.
        Assert.Single(data.Tables("comLocMstr").Rows)
        Assert.NotNull(data.Tables("fadoctypemstr"))
        Assert.NotNull(data.Tables("comUserMstr"))
    End Sub

    <Fact>
    Public Sub SavesReplacesAndClearsLimit()
        Dim company = Guid.NewGuid(), location = NewLocation(company), docType = NewDocType(), user = "U" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Db.Execute("INSERT INTO comUserMstr (UserID, FullName, YN) VALUES (@p0, 'Limit User', 'Y')", user)
        ' FromLimit and ToLimit are Decimal columns because OneRowSet types them from the 10D and
        ' 500D values.
        Dim row = OneRowSet("UserID", user, "LocationID", location.ToString(), "DocType", docType, "FromLimit", 10D, "ToLimit", 500D)
        limits.CmdSave_Click(row)
        row.Tables(0).Rows(0)("ToLimit") = 900D
        ' The second save, with ToLimit now 900, must replace the first limit, as the Single in
        ' the view shows.
        Assert.Equal("Data saved sucessfully", limits.CmdSave_Click(row))
        Dim view = Function() limits.cmdView_Click(location.ToString(), user, company.ToString(), docType).Tables("faApprovalLimit").Rows.Cast(Of DataRow).Single()
        Assert.Equal(900D, CDec(view()("ToLimit")))
        ' Empty location, user and doc type list the whole company; the row is then picked out by
        ' user and doc type.
        Assert.Equal(900D, CDec(limits.cmdView_Click("", "", company.ToString(), "").Tables("faApprovalLimit").Select("UserID = '" & user & "' AND DocType = '" & docType & "'").Single()("ToLimit")))
        ' A null FromLimit clears the limit. The view still returns one row, but its ToLimit is
        ' now null.
        row.Tables(0).Rows(0)("FromLimit") = DBNull.Value
        limits.CmdSave_Click(row)
        Assert.Equal(DBNull.Value, view()("ToLimit"))
    End Sub
End Class

''' <summary>
''' Covers matching debits against credits for a customer or supplier at a location.
''' </summary>
<Collection("Database")>
Public Class FinanceMatchingTests
    Inherits FinanceRows
    Private ReadOnly matching As New dsFaMatching

    <Fact>
    Public Sub LoadsShownAccountTypesAndAccounts()
        Dim customer = NewAccount("CUST")
        Dim data = matching.frmFaMatching_Load()
        ' Three account types are expected on the matching screen.
        Assert.Equal(3, data.Tables("AccountType").Rows.Count)
        Assert.Single(data.Tables("faChartOfAccounts").Select("ID = '" & customer.ToString() & "'"))
    End Sub

    <Fact>
    Public Sub MatchesDebitsAgainstCreditsInOrder()
        ' Traced: one 100 debit against credits of 60 (10 January) and 70 (20 January).
        Dim location = NewLocation(), party = NewAccount("SUPP")
        Dim debit = NewLedgerLine(NewDocument("PV", location), "SUPP", party, location, 100, 0)
        NewLedgerLine(NewDocument("PB", location, docDate:=#1/10/2024#), "SUPP", party, location, 0, 60)
        NewLedgerLine(NewDocument("PB", location, docDate:=#1/20/2024#), "SUPP", party, location, 0, 70)
        Dim outstanding = New DataSet
        ' A DataTable belongs to at most one DataSet, so the result is copied before it goes into
        ' the new set.
        outstanding.Tables.Add(New dsFaGLAnalysis().GetOutCustSuppDtls(party.ToString(), location.ToString(), "", "Y", "").Tables(0).Copy())
        For Each row As DataRow In outstanding.Tables(0).Rows
            ' The debit is marked as adjusting 100, and each credit as adjusting its whole credit
            ' amount.
            If row("GeneralLedgerID").ToString().ToUpper() = debit.ToString().ToUpper() Then row("AdjustedDr") = 100 Else row("AdjustedCr") = row("Credit")
        Next
        Assert.Equal(" Data Saved Successfully", matching.CmdSave_Click(outstanding, #2/1/2024#, party.ToString(), location.ToString()))
        Dim adjusted = Db.Query("SELECT RefGeneralLedgerID, AdjustedCr FROM faMatchingReference WHERE GeneralLedgerID = @p0 ORDER BY AdjustedCr DESC", debit)
        ' Matching in date order takes all 60 from the earlier bill and the remaining 40 from the
        ' later one.
        Assert.Equal({60D, 40D}, adjusted.AsEnumerable().Select(Function(r) CDec(r("AdjustedCr"))).ToArray())
        ' Only the later bill stays open, with 70 − 40 = 30; it comes back negative, hence the ×
        ' −1.
        Assert.Equal(30D, CDec(New dsFaGLAnalysis().GetOutCustSuppDtls(party.ToString(), location.ToString(), "", "Y", "").Tables(0).Rows.Cast(Of DataRow).Single()("Oustanding")) * -1)
    End Sub

    <Fact>
    Public Sub RefusesMatchingWhenOutstandingChangedMeanwhile()
        Dim location = NewLocation(), party = NewAccount("CUST")
        ' Invoice and receipt of 90 each, both fully marked on the copied outstanding table.
        Dim invoice = NewLedgerLine(NewDocument("SI", location, docDate:=#1/5/2024#), "CUST", party, location, 90, 0)
        NewLedgerLine(NewDocument("BR", location, docDate:=#1/6/2024#), "CUST", party, location, 0, 90)
        Dim outstanding = New DataSet
        outstanding.Tables.Add(New dsFaGLAnalysis().GetOutCustSuppDtls(party.ToString(), location.ToString(), "", "Y", "").Tables(0).Copy())
        For Each row As DataRow In outstanding.Tables(0).Rows
            If CDec(row("Debit")) > 0 Then row("AdjustedDr") = 90 Else row("AdjustedCr") = 90
        Next
        ' The invoice changes to 95 after the outstanding list was read, so the save must see that
        ' the figures moved.
        Db.Execute("UPDATE faGeneralLedger SET Debit = 95 WHERE GeneralLedgerID = @p0", invoice)
        Assert.StartsWith(" Cannot Save.", matching.CmdSave_Click(outstanding, #2/1/2024#, party.ToString(), location.ToString()))
        ' A refused save must write no matching row for the invoice.
        Assert.Empty(Db.Query("SELECT * FROM faMatchingReference WHERE GeneralLedgerID = @p0", invoice).Rows)
    End Sub
End Class

''' <summary>
''' Covers linking account locations to groups and saving account functions per cost center.
''' </summary>
<Collection("Database")>
Public Class FinanceAccountGroupTests
    Inherits FinanceRows
    Private ReadOnly groups As New dsFaAccountGroup

    ''' <summary>
    ''' A missing parent or group type becomes DBNull through CObj, as in NewVoucherType.
    ''' </summary>
    Private Function NewGroup(Optional parent As String = Nothing, Optional groupType As String = Nothing) As String
        Dim code = "G" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Db.Execute("INSERT INTO faGroup (GroupCode, GroupName, ParentCode, GroupTypeID, IsDeleted) VALUES (@p0, @p1, @p2, @p3, 0)",
                   code, "Group " & code, If(CObj(parent), DBNull.Value), If(CObj(groupType), DBNull.Value))
        Return code
    End Function

    <Fact>
    Public Sub LinksAndUnlinksAccountLocationToGroup()
        Dim group = NewGroup(), location = NewLocation(), account = NewAccount("GLDR")
        Dim accountLocation = NewAccountLocation(account, location).ToString()
        Assert.Single(groups.frmfaAccountGroup_Load().Tables("faAccountLocation").Select("AccountLocationID = '" & accountLocation & "'"))
        ' The group row is listed either way; its AccountLocationID is DBNull when nothing is
        ' linked.
        Dim linked = Function() groups.tvw_DoubleClick(accountLocation).Tables(0).Select("GroupCode = '" & group & "'").Single()("AccountLocationID")
        Dim rows = OneRowSet("GroupCode", group)
        groups.CmdAddRemove_Click(rows, accountLocation, True)
        Assert.Equal(accountLocation.ToUpper(), linked().ToString().ToUpper())
        groups.CmdAddRemove_Click(rows, accountLocation, False)
        Assert.Equal(DBNull.Value, linked())
    End Sub

    <Fact>
    Public Sub SavesAccountFunctionsByCostCenter()
        Dim account = NewAccount("GLDR")
        ' This subtype is what makes the account appear in frmFaGroupAccount_Load below.
        Db.Execute("UPDATE faChartOfAccounts SET SubType = 'LKGLT0004' WHERE AccountID = @p0", account)
        Assert.Single(groups.frmFaGroupAccount_Load().Tables("Account").Select("AccountID = '" & account.ToString() & "'"))
        ' The cost center group hangs under parent "cc", and the function group gets the same
        ' group type ID that FinanceGroupTests uses as FunctionType.
        Dim costCenter = NewGroup("cc"), functionGroup = NewGroup(Nothing, "47C6B9A9-082E-4F92-9CCC-FBA9B739E125")
        Dim view = groups.cmdView_Click(account.ToString())
        Assert.Single(view.Tables("Groups").Select("GroupCode = '" & functionGroup & "'"))
        ' Before any save, the cost center row exists but has no group name.
        Assert.Equal(DBNull.Value, view.Tables("AccountGroup").Select("CostCenterCode = '" & costCenter & "'").Single()("GroupName"))
        Dim rows = OneRowSet("GroupCode", functionGroup, "AccountID", account.ToString(), "Functioncode", costCenter)
        Assert.Equal("Data saved successfully", groups.CmdSave_Click(account.ToString(), rows))
        ' A repeated save must leave a single row for the cost center, named after the function
        ' group.
        groups.CmdSave_Click(account.ToString(), rows)
        Assert.Equal("Group " & functionGroup, groups.cmdView_Click(account.ToString()).Tables("AccountGroup").Select("CostCenterCode = '" & costCenter & "'").Single()("GroupName"))
    End Sub
End Class

''' <summary>
''' Covers group maintenance: add, rename, position, account mapping, listing rules and deletion.
''' </summary>
<Collection("Database")>
Public Class FinanceGroupTests
    Inherits FinanceRows
    Private ReadOnly groups As New dsfaGroup
    Private Const FunctionType As String = "47C6B9A9-082E-4F92-9CCC-FBA9B739E125"

    ''' <summary>
    ''' One row in a table named "Hierarchy": the code, its position and a path of "/" plus the
    ''' code.
    ''' </summary>
    Private Shared Function Hierarchy(code As String, position As Integer) As DataSet
        Dim data = OneRowSet("GroupCode", code, "PositionInBranch", position, "Hierarchy", "/" & code)
        data.Tables(0).TableName = "Hierarchy"
        Return data
    End Function

    ''' <summary>
    ''' The ID column is typed Guid because OneRowSet takes its type from the value.
    ''' </summary>
    Private Shared Function Accounts(column As String, id As Guid) As DataSet
        Dim data = OneRowSet(column, id)
        data.Tables(0).TableName = "Accounts"
        Return data
    End Function

    ''' <summary>
    ''' An empty old code with True adds a group; the rename test passes the old code and False
    ''' instead.
    ''' </summary>
    Private Function AddGroup() As String
        Dim code = "G" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal(" Data Saved Successfully", groups.CmdOk_Click(code, "Name " & code, "FUNCTION", 1, FunctionType, "", True, Hierarchy(code, 3)))
        Return code
    End Function

    <Fact>
    Public Sub AddsRenamesAndPositionsGroup()
        Dim code = AddGroup()
        ' Adding an existing code is refused with a message rather than an exception.
        Assert.Equal("This Code is already in use", groups.CmdOk_Click(code, "Again", "FUNCTION", 1, FunctionType, "", True, Hierarchy(code, 3)))
        Dim row = groups.frmfaGroup_Load(False).Tables("faGroup").Select("GroupCode = '" & code & "'").Single()
        Assert.Equal("Name " & code, row("GroupName"))
        Dim renamed = code & "R"
        ' The rename gives code & "R", so its hierarchy path must become "/" plus the new code.
        groups.CmdOk_Click(renamed, "Renamed", "FUNCTION", 1, FunctionType, code, False, Hierarchy(renamed, 5))
        Assert.Equal("/" & renamed, Scalar("SELECT Hierarchy FROM faGroup WHERE GroupCode = @p0 AND GroupName = 'Renamed'", renamed))
        Assert.Equal(" Data set Successfully", groups.SetPosition(Hierarchy(renamed, 7)))
        Assert.Equal(7, CInt(Scalar("SELECT PositionInBranch FROM faGroup WHERE GroupCode = @p0", renamed)))
    End Sub

    <Fact>
    Public Sub AddsAndRemovesGroupAccounts()
        Dim code = AddGroup(), account = NewAccount("GLDR")
        ' False lists chart accounts by AccountID; GroupCode is DBNull while the account is not in
        ' this group.
        Dim grouped = Function() groups.tvw_DoubleClick(code, "", False).Tables("faChartOfAccounts").Select("AccountID = '" & account.ToString() & "'").Single()("GroupCode")
        Assert.Equal(DBNull.Value, grouped())
        groups.CmdAddRemove_Click(Accounts("AccountID", account), code, True, False)
        Assert.Equal(code, grouped())
        groups.CmdAddRemove_Click(Accounts("AccountID", account), code, False, False)
        Assert.Equal(DBNull.Value, grouped())
        Dim groupType = Guid.NewGuid(), plain = "G" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A group type with no account-location mapping and no exclusions.
        Db.Execute("INSERT INTO faGroupTypeMstr (GroupTypeID, GroupTypeCode, HasAccountLocationMapping) VALUES (@p0, 'PLAIN', 0)", groupType)
        groups.CmdOk_Click(plain, "No exclusions", "PLAIN", 1, groupType.ToString(), "", True, Hierarchy(plain, 1))
        ' The account, removed from the earlier group, must still be listed under the new plain
        ' group.
        Assert.Single(groups.tvw_DoubleClick(plain, "", False).Tables("faChartOfAccounts").Select("AccountID = '" & account.ToString() & "'"))
    End Sub

    <Fact>
    Public Sub ListsOnlyIncludedSubtypesAndAccountsNotInExcludedGroups()
        Dim groupType = Guid.NewGuid(), code = "G" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Exclude and IncludeAccSubtype are stored with their single quotes inside the text.
        Db.Execute("INSERT INTO faGroupTypeMstr (GroupTypeID, GroupTypeCode, HasAccountLocationMapping, Exclude, IncludeAccSubtype) VALUES (@p0, 'EXCL', 0, @p1, @p2)", groupType, "'FUNCTION'", "'LKGLT0003'")
        groups.CmdOk_Click(code, "Excluding", "EXCL", 1, groupType.ToString(), "", True, Hierarchy(code, 1))
        Dim income = NewAccount("GLDR"), expense = NewAccount("GLDR"), taken = NewAccount("GLDR"), bank = NewAccount("BANK")
        ' income and taken carry the included subtype, and expense a different one.
        Db.Execute("UPDATE faChartOfAccounts SET SubType = 'LKGLT0003' WHERE AccountID IN (@p0, @p1)", income, taken)
        Db.Execute("UPDATE faChartOfAccounts SET SubType = 'LKGLT0004' WHERE AccountID = @p0", expense)
        ' taken goes into a new group of type code FUNCTION, a type the new group type excludes.
        groups.CmdAddRemove_Click(Accounts("AccountID", taken), AddGroup(), True, False)
        Dim listed = groups.tvw_DoubleClick(code, "", False).Tables("faChartOfAccounts").AsEnumerable().Select(Function(r) CType(r("AccountID"), Guid)).ToList()
        ' Expected: income (included subtype) and the BANK account are listed; expense (other
        ' subtype) and taken (in an excluded group) are not.
        Assert.Contains(income, listed)
        Assert.Contains(bank, listed)
        Assert.DoesNotContain(expense, listed)
        Assert.DoesNotContain(taken, listed)
    End Sub

    <Fact>
    Public Sub AddsAndRemovesGroupAccountLocations()
        Dim code = AddGroup(), accountLocation = NewAccountLocation(NewAccount("GLDR"), NewLocation())
        ' True switches the listing and the add/remove call to account locations, keyed by
        ' AccountLocationID.
        Dim grouped = Function() groups.tvw_DoubleClick(code, "", True).Tables("faChartOfAccounts").Select("AccountLocationID = '" & accountLocation.ToString() & "'").Single()("GroupCode")
        groups.CmdAddRemove_Click(Accounts("AccountLocationID", accountLocation), code, True, True)
        Assert.Equal(code, grouped())
        groups.CmdAddRemove_Click(Accounts("AccountLocationID", accountLocation), code, False, True)
        Assert.Equal(DBNull.Value, grouped())
    End Sub

    <Fact>
    Public Sub DeletesOnlyUnmappedGroup()
        Dim code = AddGroup()
        groups.CmdAddRemove_Click(Accounts("AccountID", NewAccount("GLDR")), code, True, False)
        ' A group that still has an account must refuse deletion with an ApplicationException.
        Dim ex = Assert.Throws(Of ApplicationException)(Function() groups.cmdDeleteGroup_Click(code, False, Hierarchy(code, 1)))
        Assert.StartsWith("Account Mapping Found", ex.Message)
        Dim free = AddGroup()
        Assert.Equal(" Data Deleted Successfully", groups.cmdDeleteGroup_Click(free, False, Hierarchy(code, 1)))
        ' Deletion only sets IsDeleted; the row stays, and the load below leaves it out.
        Assert.True(CBool(Scalar("SELECT IsDeleted FROM faGroup WHERE GroupCode = @p0", free)))
        Assert.Empty(groups.frmfaGroup_Load(False).Tables("faGroup").Select("GroupCode = '" & free & "'"))
    End Sub
End Class

''' <summary>
''' Covers the chart-of-accounts screen: add, duplicate check, find and edit with locations.
''' </summary>
<Collection("Database")>
Public Class FinanceAccountsTests
    Inherits FinanceRows
    Private ReadOnly accounts As New dsFaAccounts

    ''' <summary>
    ''' A header table named faChartOfAccounts plus a faAccountLocation table with one Guid
    ''' LocationID.
    ''' </summary>
    Private Shared Function AccountSet(id As Object, code As String, name As String, location As Guid) As DataSet
        Dim data = OneRowSet("AccountID", id, "AccountCode", code, "AccountName", name, "Accounttype", "GLDR", "SubType", "LKGLT0003", "isCtrlAccount", False)
        data.Tables(0).TableName = "faChartOfAccounts"
        Dim locations = data.Tables.Add("faAccountLocation")
        locations.Columns.Add("LocationID", GetType(Guid))
        locations.Rows.Add(location)
        Return data
    End Function

    <Fact>
    Public Sub AddsFindsAndEditsGlAccount()
        Dim location = NewLocation()
        ' Show 'Y' is what puts the location into frmfaAccounts_Load.
        Db.Execute("UPDATE comLocMstr SET Show = 'Y' WHERE LocationID = @p0", location)
        Assert.Single(accounts.frmfaAccounts_Load().Tables("comLocMstr").Select("LocationID = '" & location.ToString() & "'"))
        Dim code = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim newRow = AccountSet(Guid.Empty, code, "Name " & code, location)
        ' The AccountID column is typed Guid from Guid.Empty, and DBNull then marks the account as
        ' new.
        newRow.Tables(0).Rows(0)("AccountID") = DBNull.Value
        Assert.Equal("Data saved sucessfully", accounts.CmdSave_Click(newRow))
        ' Saving the same code again is refused with the exact message checked here.
        Assert.Equal("Cannot Save: This Account Code already Exists", accounts.CmdSave_Click(newRow))
        Dim id = accounts.getAccountID(code)
        Dim found = accounts.cmdFind_Click(code, "Name", "LKGLT0003", "GLDR").Tables(0).Rows.Cast(Of DataRow).Single()
        ' For this subtype the test expects the found row's GLType to read "Income".
        Assert.Equal("Income", found("GLType"))
        Assert.Equal("Y", accounts.flxList_DblClick(New Guid(id)).Tables("comLocMstr").Select("LocationID = '" & location.ToString() & "'").Single()("YN"))

        Dim other = NewLocation()
        Dim edit = AccountSet(New Guid(id), code, "Renamed", other)
        Assert.Equal("Data saved sucessfully", accounts.CmdSave_Click(edit))
        Assert.Equal("Renamed", Scalar("SELECT AccountName FROM faChartOfAccounts WHERE AccountID = @p0", New Guid(id)))
        ' Keyed by location, so each YN below is looked up directly.
        Dim yn = Db.Query("SELECT LocationID, YN FROM faAccountLocation WHERE AccountID = @p0", New Guid(id)).AsEnumerable().ToDictionary(Function(r) CType(r("LocationID"), Guid), Function(r) r("YN").ToString())
        ' The edit names only the other location; the first one keeps its row, set to "N" instead
        ' of deleted.
        Assert.Equal("N", yn(location))
        Assert.Equal("Y", yn(other))
    End Sub
End Class

''' <summary>
''' Covers the bank master: company locations, add, duplicate check, find and edit.
''' </summary>
<Collection("Database")>
Public Class FinanceBankMasterTests
    Inherits FinanceRows
    Private ReadOnly banks As New dsFaBankMaster

    ''' <summary>
    ''' Sixteen text columns and one row; Friend so the SND and cheque tests build banks the same
    ''' way.
    ''' </summary>
    Friend Shared Function BankRow(code As String, name As String, location As Guid) As DataTable
        Dim table As New DataTable
        For Each column As String In {"BankCode", "BankName", "Address1", "Address2", "Address3", "City", "State", "Country", "Phone", "Fax", "Email", "AccountNo", "Pin", "BankAccountType", "IfscCode", "LocationId"}
            table.Columns.Add(column)
        Next
        table.Rows.Add(code, name, "Street", "", "", "Pune", "MH", "IN", "1", "2", "b@x", "AC-9", "411", "Current", "IFSC1", location.ToString())
        Return table
    End Function

    <Fact>
    Public Sub LoadsCompanyLocations()
        Dim company = Guid.NewGuid(), location = NewLocation(company)
        ' The SND company ID and location code are built from the company GUID, so they differ
        ' from test to test.
        Dim snd = "S" & company.ToString("N").Substring(0, 6), locCode = "L" & company.ToString("N").Substring(0, 4)
        Db.Execute("INSERT INTO comCompanyMstr (CompanyID, CompanyCode, Snd_Com_Id) VALUES (@p0, 'CO', @p1)", company, snd)
        Db.Execute("UPDATE comLocMstr SET Code = @p1 WHERE LocationID = @p0", location, locCode)
        ' This SND parameter row for the company and location is what FaCheckParameter should
        ' return.
        Db.Execute("INSERT INTO SndIBISParameter (COM_ID, LOC_ID, PARAM_ID, PARAM_VALUE) VALUES (@p0, @p1, 'BankEntryFromERP', 'Y')", snd, locCode)
        Dim data = banks.frmFaBankMaster_Load(company.ToString(), "", location.ToString())
        Assert.Single(data.Tables("FaLocationMstr").Rows)
        Assert.Equal("Y", data.Tables("FaCheckParameter").Rows.Cast(Of DataRow).Single()("Param_Value"))
    End Sub

    <Fact>
    Public Sub AddsFindsAndEditsBank()
        Dim location = NewLocation(), code = "B" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal(" Data Saved Successfully", banks.CmdSave_Click(BankRow(code, "First Bank", location), "", location.ToString(), ""))
        Assert.Equal(" Bank Code Already Exist", banks.CmdSave_Click(BankRow(code, "First Bank", location), "", location.ToString(), ""))
        ' Saving a bank also creates a BANK chart account whose AccountCode is the bank code.
        Assert.Equal("BANK", Scalar("SELECT AccountType FROM faChartOfAccounts WHERE AccountCode = @p0", code))
        Dim filter = BankRow(code, "", Guid.Empty)
        For Each column As DataColumn In filter.Columns
            ' Every filter field except BankCode is blanked, so the find matches on code alone.
            If column.ColumnName <> "BankCode" Then filter.Rows(0)(column) = ""
        Next
        Dim found = banks.cmdFind_Click(filter).Tables("Find").Rows.Cast(Of DataRow).Single()
        Assert.Equal("First Bank", found("Name"))
        ' Compared with a Guid, so LocationID must come back typed as a GUID.
        Assert.Equal(location, found("LocationID"))
        Dim edit = BankRow(code, "Renamed Bank", location)
        edit.Rows(0)("City") = "Mumbai"
        ' The edit is keyed by bank code and updates both the name and the city.
        Assert.Equal(" Data Saved Successfully", banks.CmdSaveEdit_Click(edit))
        Assert.Equal("Mumbai", Scalar("SELECT City FROM faBankBranchMstr WHERE Code = @p0 AND Name = 'Renamed Bank'", code))
    End Sub
End Class

''' <summary>
''' Covers copying banks to the SND tables while BankMstrFromErpToSnd is on.
''' </summary>
<Collection("Database")>
Public Class FinanceBankMasterSndTests
    Inherits FinanceRows
    Private ReadOnly banks As New dsFaBankMaster

    <Fact>
    Public Sub CopiesNewAndEditedBankToSnd()
        Dim company = Guid.NewGuid(), location = NewLocation(company), snd = "S" & company.ToString("N").Substring(0, 6), locCode = "L" & company.ToString("N").Substring(0, 4)
        Db.Execute("INSERT INTO comCompanyMstr (CompanyID, CompanyCode, Snd_Com_Id) VALUES (@p0, 'CO', @p1)", company, snd)
        Db.Execute("UPDATE comLocMstr SET Code = @p1 WHERE LocationID = @p0", location, locCode)
        Dim code = "B" & Guid.NewGuid().ToString("N").Substring(0, 8), before = "B" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim row = FinanceBankMasterTests.BankRow(code, "Snd Bank", location)
        ' Saved before the parameter is switched on, so this bank gets no SND account.
        banks.CmdSave_Click(FinanceBankMasterTests.BankRow(before, "Older Bank", location), company.ToString(), location.ToString(), "")
        WithParameter("BankMstrFromErpToSnd", "True", Sub()
            ' Editing the older bank with the parameter on must not add a SND cash-bank row; the
            ' Single below relies on that.
            Assert.Equal(" Data Saved Successfully", banks.CmdSaveEdit_Click(FinanceBankMasterTests.BankRow(before, "Older Renamed", location)))
            Assert.Equal(" Data Saved Successfully", banks.CmdSave_Click(row, company.ToString(), location.ToString(), ""))
            Dim account = Db.Query("SELECT ACC_ID, BANKCODE FROM SndCashBank WHERE COM_ID = @p0", snd).Rows.Cast(Of DataRow).Single()
            ' The first SND bank of the company gets "G", the location code, then 00001, and bank
            ' code "01".
            Assert.Equal("G" & locCode & "00001", account("ACC_ID"))
            Assert.Equal("01", account("BANKCODE"))
            ' The SND account ID is written back onto the bank's location details.
            Assert.Equal(account("ACC_ID"), Scalar("SELECT Snd_Acc_Id FROM faBankBranchLocDtls D INNER JOIN faBankBranchMstr M ON M.BankBranchID = D.BankBranchID WHERE M.Code = @p0", code))
            row.Rows(0)("BankName") = "Renamed Snd"
            banks.CmdSaveEdit_Click(row)
            ' A later rename must reach both SND account tables.
            Assert.Equal("Renamed Snd", Scalar("SELECT ACC_NAME FROM SndAccounts WHERE ACC_ID = @p0", account("ACC_ID")))
            Assert.Equal("Renamed Snd", Scalar("SELECT ACC_NAME FROM SndHoAccountInterface WHERE ACC_ID = @p0", account("ACC_ID")))
        End Sub)
    End Sub
End Class

''' <summary>
''' Covers cheque printing: listing unprinted cheques, numbering, and guarded number changes.
''' </summary>
<Collection("Database")>
Public Class FinanceChequePrintTests
    Inherits FinanceRows
    Private ReadOnly cheques As New dsFaChequePrint

    ''' <summary>A bank saved through the bank master, its last cheque number set through the cheque screen.</summary>
    Private Function NewBank(lastCheque As Long) As Guid
        Dim location = NewLocation(), code = "B" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Call New dsFaBankMaster().CmdSave_Click(FinanceBankMasterTests.BankRow(code, "Bank", location), "", location.ToString(), "")
        Dim bank = CType(Scalar("SELECT BankBranchID FROM faBankBranchMstr WHERE Code = @p0", code), Guid)
        ' The change starts from "0", the last cheque number of a freshly saved bank.
        cheques.cmdUpdateLastChequeNo_Click(OneRowSet("BankBranchID", bank.ToString(), "NewLastChequeNumber", lastCheque.ToString(), "OldLastChequeNumber", "0"))
        Return bank
    End Function

    ''' <summary>
    ''' A vouchered BP document of 10 March crediting the bank 250, with an unprinted cheque
    ''' "000001"; the ByRef argument returns the bank-detail ID.
    ''' </summary>
    Private Function NewPayment(bank As Guid, location As Guid, ByRef bankDtls As Guid) As Guid
        Dim doc = NewDocument("BP", location, status:="V", docDate:=#3/10/2024#)
        Dim line = NewLedgerLine(doc, "BANK", bank, location, 0, 250)
        bankDtls = Guid.NewGuid()
        Db.Execute("INSERT INTO FaBankDtls (BankDtlsID, DocumentID, GeneralLedgerID, UDF01, printed) VALUES (@p0, @p1, @p2, '000001', 'N')", bankDtls, doc, line)
        Return doc
    End Function

    <Fact>
    Public Sub ListsBanksAndUnprintedCheques()
        Dim bank = NewBank(0), location = NewLocation(), bankDtls As Guid
        NewPayment(bank, location, bankDtls)
        Assert.Single(cheques.GetBankDetails().Tables("Bank").Select("AccountID = '" & bank.ToString() & "'"))
        ' March range, no reprint and no voucher number: the one unprinted 250 cheque should be
        ' listed.
        Dim form = OneRowSet("Fdate", #3/1/2024#, "Todate", #3/31/2024#, "BankBranchID", bank.ToString(), "RePrint", False, "VoucherNo", "")
        Dim row = cheques.GetBankChequeDetails(form).Tables("BankCheque").Rows.Cast(Of DataRow).Single()
        Assert.Equal(250D, CDec(row("Amount")))
    End Sub

    <Fact>
    Public Sub PrintsChequeWithNextNumber()
        Dim bank = NewBank(41), location = NewLocation(), bankDtls As Guid
        Dim doc = NewPayment(bank, location, bankDtls)
        ' With last number 41 the cheque gets 42, and the call writes it back and marks the cheque
        ' printed.
        Dim data = cheques.GetAdjustmentDetails(doc.ToString(), bank.ToString(), bankDtls.ToString())
        Assert.Equal("42", data.Tables("faBankBranchMstr").Rows(0)("ChequeNumber"))
        Dim printed = Db.Query("SELECT UDF01, printed FROM FaBankDtls WHERE BankDtlsID = @p0", bankDtls).Rows(0)
        Assert.Equal("42", printed("UDF01"))
        Assert.Equal("Y", printed("printed"))
    End Sub

    <Fact>
    Public Sub UpdatesLastChequeNumberOnlyFromCurrentValue()
        Dim bank = NewBank(10)
        Assert.Equal(10L, CLng(cheques.cmdGetLastChequeNo_Click(OneRowSet("BankBranchID", bank.ToString())).Tables("LastChequeNumber").Rows(0)(0)))
        ' The change carries the expected current value; the update succeeds only while 10 is
        ' still stored.
        Dim change = OneRowSet("BankBranchID", bank.ToString(), "NewLastChequeNumber", "20", "OldLastChequeNumber", "10")
        Assert.Equal("Last Cheque Number Updated Sucessfully", cheques.cmdUpdateLastChequeNo_Click(change))
        ' Repeating the same change fails because the stored number is now 20, not 10.
        Assert.StartsWith(" This cheque number has already been", cheques.cmdUpdateLastChequeNo_Click(change))
        Assert.Equal(20L, CLng(Scalar("SELECT LastChequeNumber FROM faBankBranchMstr WHERE BankBranchID = @p0", bank)))
    End Sub

    <Fact>
    Public Sub ModifiesChequeNumberOnlyFromCurrentValue()
        Dim bank = NewBank(0), bankDtls As Guid
        NewPayment(bank, NewLocation(), bankDtls)
        ' Same guard for one cheque: 000001 becomes 000777, and a second attempt from 000001 is
        ' refused.
        Dim change = OneRowSet("BankDtlsID", bankDtls.ToString(), "NewChequeNumber", "000777", "OldChequeNumber", "000001")
        Assert.Equal("Cheque Number Modified Sucessfully", cheques.cmdModifyChqNo_Click(change))
        Assert.StartsWith(" This cheque number has already been modified.", cheques.cmdModifyChqNo_Click(change))
        Assert.Equal("000777", Scalar("SELECT UDF01 FROM FaBankDtls WHERE BankDtlsID = @p0", bankDtls))
    End Sub
End Class

''' <summary>
''' Covers reading a ledger line's analysis, TDS, bank details and matching.
''' </summary>
<Collection("Database")>
Public Class FinanceGLAnalysisTests
    Inherits FinanceRows
    Private ReadOnly analysis As New dsFaGLAnalysis

    ''' <summary>
    ''' Each root gets its own group type and sits at level 0; isQuery and SQLQuery make it a query
    ''' group when given.
    ''' </summary>
    Private Shared Function NewRootGroup(typeCode As String, Optional isQuery As String = "N", Optional query As String = Nothing) As String
        Dim groupType = Guid.NewGuid()
        Db.Execute("INSERT INTO faGroupTypeMstr (GroupTypeID, GroupTypeCode, HasAccountLocationMapping) VALUES (@p0, @p1, 0)", groupType, typeCode)
        Dim code = "R" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Db.Execute("INSERT INTO faGroup (GroupCode, GroupName, LevelInTree, GroupTypeID, IsDeleted, isQuery, SQLQuery) VALUES (@p0, @p0, 0, @p1, 0, @p2, @p3)",
                   code, groupType, isQuery, If(CObj(query), DBNull.Value))
        Return code
    End Function

    ''' <summary>
    ''' A level-1 child, not a query group.
    ''' </summary>
    Private Shared Function NewChild(parent As String) As String
        Dim code = "C" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Db.Execute("INSERT INTO faGroup (GroupCode, GroupName, ParentCode, LevelInTree, IsDeleted, isQuery) VALUES (@p0, @p0, @p1, 1, 0, 'N')", code, parent)
        Return code
    End Function

    <Fact>
    Public Sub ReadsAnalysisOfLedgerLineWithGroupTrees()
        Dim location = NewLocation(), account = NewAccount("GLDR"), lob = Guid.NewGuid()
        Dim doc = NewDocument("JV", location)
        Dim line = NewLedgerLine(doc, "GLDR", account, location, 100, 0)
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBCODE, LOBNAME) VALUES (@p0, 'LB', 'Lob')", lob)
        Dim costRoot = NewRootGroup("CC"), costCenter = NewChild(costRoot)
        Dim glAnalysis = Guid.NewGuid()
        ' One analysis row of 100 on the line, with a LOB, a cost center pair and level codes G1
        ' and G2; the detail row below holds 60 of it.
        Db.Execute("INSERT INTO faGLAnalysis (GLAnalysisID, GeneralLedgerID, LOBID, CostCenterGroupCode, CostCenterCode, GroupLevel1Code, GroupLevel2Code, Amount, SeqNo) VALUES (@p0, @p1, @p2, @p3, @p4, 'G1', 'G2', 100, 1)",
                   glAnalysis, line, lob, costRoot, costCenter)
        Db.Execute("INSERT INTO faGLAnalysisDtls (GLAnalysisID, AnalysisCode, DtlsCode, Amount, SeqNo) VALUES (@p0, 'AN', 'D1', 60, 1)", glAnalysis)

        Dim data = analysis.GetGLAnalysis(account.ToString(), doc.ToString())
        Assert.Equal(100D, CDec(data.Tables("ANAL").Rows.Cast(Of DataRow).Single()("Amount")))
        Assert.Single(data.Tables("CostCenter").Select("GroupCode = '" & costRoot & "'"))
        Assert.Single(data.Tables("LOB").Select("LobID = '" & lob.ToString() & "'"))
        ' The details are keyed by the same account, document, cost center, LOB and level codes as
        ' the analysis row.
        Dim details = analysis.GetGLAnalysisDtls(account.ToString(), doc.ToString(), costRoot, costCenter, lob.ToString(), "G1", "G2")
        Assert.Equal(60D, CDec(details.Tables("ANALDtls").Rows.Cast(Of DataRow).Single()("Amount")))
        Assert.NotNull(details.Tables("FillAnalGrp"))
    End Sub

    <Fact>
    Public Sub ListsGroupChildrenOrRunsGroupQuery()
        Dim root = NewRootGroup("AN"), child = NewChild(root)
        ' With "N" the children of the root are listed in table Query1.
        Assert.Equal(child, analysis.GetAnal(root, "N", "", "1").Tables("Query1").Rows.Cast(Of DataRow).Single()("GroupCode"))
        Dim query = "SELECT GroupCode FROM faGroup WHERE ParentCode = '@GroupCode1'"
        ' With "Y" the given SQL runs instead; its @GroupCode1 placeholder sits inside quotes, so
        ' the group code has to be put into the text.
        Assert.Equal(child, analysis.GetAnal(root, "Y", query, "1").Tables("Query1").Rows.Cast(Of DataRow).Single()("GroupCode"))
    End Sub

    <Fact>
    Public Sub RunsGroupQueryForCodeWithApostrophe()
        ' The apostrophe in the code must survive being put into the quoted query text for the
        ' child to be found.
        Dim root = "O'" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Db.Execute("INSERT INTO faGroup (GroupCode, GroupName, LevelInTree, IsDeleted, isQuery) VALUES (@p0, @p0, 0, 0, 'N')", root)
        Dim child = NewChild(root)
        Dim query = "SELECT GroupCode FROM faGroup WHERE ParentCode = '@GroupCode1'"
        Assert.Equal(child, analysis.GetAnal(root, "Y", query, "1").Tables("Query1").Rows.Cast(Of DataRow).Single()("GroupCode"))
    End Sub

    <Fact>
    Public Sub ReadsTdsOfLedgerLine()
        Dim location = NewLocation(), supplier = NewAccount("SUPP"), tds = Guid.NewGuid()
        Dim doc = NewDocument("PB", location)
        Dim line = NewLedgerLine(doc, "SUPP", supplier, location, 0, 100)
        Db.Execute("INSERT INTO faTdsMstr (TdsID, TdsCode, TdsName, BasicRate) VALUES (@p0, 'T1', 'Tds', 2)", tds)
        ' TDS of 2 on 100 taxable at rate 2.
        Db.Execute("INSERT INTO faTDSDtls (GeneralLedgerID, TdsID, TaxableAmt, BasicRate, BasicAmt, SeqNo) VALUES (@p0, @p1, 100, 2, 2, 1)", line, tds)
        Dim data = analysis.GetTdsDetails(supplier.ToString(), doc.ToString(), "")
        Assert.Equal(2D, CDec(data.Tables("TDS").Rows.Cast(Of DataRow).Single()("BasicAmt")))
        Assert.Single(data.Tables("TdsType").Select("TdsID = '" & tds.ToString() & "'"))
        ' An unknown TDS ID as the third argument filters every row out.
        Assert.Empty(analysis.GetTdsDetails(supplier.ToString(), doc.ToString(), Guid.NewGuid().ToString()).Tables("TDS").Rows)
    End Sub

    <Fact>
    Public Sub ReadsBankDetailsOfLedgerLine()
        Dim location = NewLocation(), bank = NewAccount("BANK")
        Dim doc = NewDocument("BP", location)
        Dim line = NewLedgerLine(doc, "BANK", bank, location, 0, 100)
        Db.Execute("INSERT INTO FaBankDtls (BankDtlsID, DocumentID, GeneralLedgerID, UDF01, UDF02, UDF03) VALUES (NEWID(), @p0, @p1, '123', '2024-03-05', 'Payee')", doc, line)
        Dim data = analysis.GetBankDtls(bank.ToString(), doc.ToString())
        Dim row = data.Tables("BankDtls").Rows.Cast(Of DataRow).Single()
        Assert.Equal("123", row("UDF01"))
        ' Five rows are expected in BankDtlsMstr.
        Assert.Equal(5, data.Tables("BankDtlsMstr").Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadsMatchingOfDocument()
        Dim location = NewLocation(), party = NewAccount("CUST")
        Dim invoice = NewDocument("SI", location), receipt = NewDocument("BR", location)
        Dim invoiceLine = NewLedgerLine(invoice, "CUST", party, location, 80, 0)
        Dim receiptLine = NewLedgerLine(receipt, "CUST", party, location, 0, 80)
        ' The receipt line adjusts all 80 of the invoice line, so the invoice's matching shows the
        ' receipt with 80.
        Db.Execute("INSERT INTO faMatchingReference (MatchingReferenceID, DocumentID, GeneralLedgerID, RefDocumentID, RefGeneralLedgerID, AdjustedDr, AdjustedCr) VALUES (NEWID(), @p0, @p1, @p2, @p3, 0, 80)",
                   invoice, invoiceLine, receipt, receiptLine)
        Dim row = analysis.GetMatchingDetails(invoice.ToString(), party.ToString(), location.ToString(), "").Tables("Matching").Rows.Cast(Of DataRow).Single()
        Assert.Equal(receipt.ToString().ToUpper(), row("RefDocumentID").ToString().ToUpper())
        Assert.Equal(80D, CDec(row("AdjustedCr")))
    End Sub
End Class

''' <summary>
''' Covers editing the analysis of vouchered lines and finding those whose analysis does not match.
''' </summary>
<Collection("Database")>
Public Class FinanceVoucherAnalysisEditTests
    Inherits FinanceRows
    Private ReadOnly edit As New dsfaVoucherAnalysisEdit

    ''' <summary>
    ''' Only DocType, AccountID and MismatchOnly carry values; the other filters are DBNull.
    ''' </summary>
    Private Shared Function Filter(docType As String, account As Object, mismatchOnly As String) As DataSet
        Return OneRowSet("DocType", docType, "DocNo", DBNull.Value, "DocDate", DBNull.Value, "RefNo", DBNull.Value, "RefDate", DBNull.Value,
                         "AccountID", account, "MismatchOnly", mismatchOnly)
    End Function

    <Fact>
    Public Sub LoadsDocTypesAndFindsAccounts()
        Dim name = "Analysed " & Guid.NewGuid().ToString()
        Dim account = NewAccount("GLDR", name:=name)
        Dim docType = NewDocType()
        Db.Execute("UPDATE FaDocTypeMstr SET isMenuItem = 1, isSystem = 0 WHERE DocType = @p0", docType)
        Assert.Single(edit.frmVoucherAnalysisEdit_Load(New DataSet).Tables("DocType").Select("DocType = '" & docType & "'"))
        ' Substring(9) drops "Analysed ", so the account is found by the unique GUID part of its
        ' name.
        Assert.Equal(account, edit.cmdGetAccount_Click(OneRowSet("AccountName", name.Substring(9))).Tables("Accounts").Rows.Cast(Of DataRow).Single()("accountID"))
    End Sub

    <Fact>
    Public Sub ViewsMismatchedLinesAndSavesTheirAnalysis()
        Dim location = NewLocation(), account = NewAccount("GLDR"), lob = Guid.NewGuid(), docType = NewDocType()
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBCODE, LOBNAME) VALUES (@p0, 'LB', 'Lob')", lob)
        Dim line = NewLedgerLine(NewDocument(docType, location, status:="V"), "GLDR", account, location, 100, 0)
        Dim view = Function() edit.cmdView_Click(Filter(docType, account.ToString(), "Y")).Tables("GL").Rows
        ' A 100 line with no analysis counts as mismatched, with AnalysisAmt 0.
        Assert.Equal(0D, CDec(view().Cast(Of DataRow).Single()("AnalysisAmt")))

        Dim rows As New DataTable
        For Each column As String In {"GeneralLedgerID", "LobID", "CostCenterGroupCode", "CostCenterCode", "CostCenterGroupName", "CostCenterName", "GroupLevel1Code", "GroupLevel2Code", "GroupLevel1Name", "GroupLevel2Name", "Amount"}
            rows.Columns.Add(column)
        Next
        ' Two rows of 40 and 60 add up to the line's 100.
        rows.Rows.Add(line.ToString(), lob.ToString(), "CC", "C1", "Cost", "One", "", "", "", "", "40")
        rows.Rows.Add(line.ToString(), lob.ToString(), "CC", "C2", "Cost", "Two", "", "", "", "", "60")
        Dim data As New DataSet
        data.Tables.Add(rows)
        Assert.Equal(" Analysis Updated  Successfully", edit.cmdSave_Click(data))
        ' Once the analysis equals the line, the mismatch-only view is empty.
        Assert.Empty(view())
        ' Without the mismatch filter and with any account, the line shows its full 100 of
        ' analysis.
        Assert.Equal(100D, CDec(edit.cmdView_Click(Filter(docType, DBNull.Value, "N")).Tables("GL").Rows.Cast(Of DataRow).Single()("AnalysisAmt")))
        ' Sequence numbers follow row order, starting at 1.
        Assert.Equal({1, 2}, Db.Query("SELECT SeqNo FROM faGLAnalysis WHERE GeneralLedgerID = @p0 ORDER BY SeqNo", line).AsEnumerable().Select(Function(r) CInt(r(0))).ToArray())
    End Sub
End Class

''' <summary>
''' Covers bank reconciliation: draft and final saves, carried-forward balance, and finding saved
''' reconciliations.
''' </summary>
<Collection("Database")>
Public Class FinanceBankRecTests
    Inherits FinanceRows
    Private ReadOnly recs As New dsBankRec

    Private Shared Function NewBankAtLocation(location As Guid) As Guid
        Dim bank = NewAccount("BANK")
        ' The chart account ID is reused as the BankBranchID, so ledger lines on the account
        ' belong to this bank.
        Db.Execute("INSERT INTO faBankBranchMstr (BankBranchID, Name, Code) VALUES (@p0, 'Reco Bank', @p1)", bank, bank.ToString("N").Substring(0, 8))
        Db.Execute("INSERT INTO faBankBranchLocDtls (BankBranchID, LocationID) VALUES (@p0, @p1)", bank, location)
        Return bank
    End Function

    ''' <summary>
    ''' A vouchered BP document of 5 March crediting the bank, with cheque text "CHQ"; returns the
    ''' ledger line ID.
    ''' </summary>
    Private Shared Function NewBankLine(bank As Guid, location As Guid, amount As Decimal) As Guid
        Dim doc = NewDocument("BP", location, status:="V", docDate:=#3/5/2024#)
        Dim line = NewLedgerLine(doc, "BANK", bank, location, 0, amount)
        Db.Execute("INSERT INTO FaBankDtls (BankDtlsID, DocumentID, GeneralLedgerID, UDF01) VALUES (NEWID(), @p0, @p1, 'CHQ')", doc, line)
        Return line
    End Function

    Private Shared Function Reco(location As Guid, bank As Guid, recoNo As Object, ParamArray cleared() As Guid) As DataSet
        ' Statement up to 31 March, last reconciled 29 February, opening balance 1000 and bank
        ' balance 900; a DBNull RecoNo is a new reconciliation.
        Dim data = OneRowSet("LocationID", location.ToString(), "BankBranchID", bank.ToString(), "StatementDate", #3/31/2024#, "LastReconciledDate", #2/29/2024#,
                             "OpeningBalance", 1000D, "BankBalance", 900D, "RecoNo", recoNo)
        data.Tables(0).TableName = "faBankReco"
        Dim details = data.Tables.Add("faBankRecoDtls")
        details.Columns.Add("GeneralLedgerID")
        details.Columns.Add("ClearingDate", GetType(Date))
        For Each line As Guid In cleared
            ' Each cleared line gets a clearing date of 20 March.
            details.Rows.Add(line.ToString(), #3/20/2024#)
        Next
        Return data
    End Function

    <Fact>
    Public Sub LoadsBankLocationsAndBranches()
        Dim location = NewLocation(), bank = NewBankAtLocation(location)
        Dim data = recs.frmBankRec_Load()
        Assert.Single(data.Tables("Location").Select("LocationID = '" & location.ToString() & "'"))
        Assert.Single(data.Tables("BankBranch").Select("BankBranchID = '" & bank.ToString() & "'"))
    End Sub

    <Fact>
    Public Sub SavesDraftThenFinalReconciliation()
        Dim location = NewLocation(), bank = NewBankAtLocation(location)
        Dim cleared = NewBankLine(bank, location, 100), open = NewBankLine(bank, location, 50)
        Dim view = Function() recs.cmdView_Click(location.ToString(), bank.ToString(), #3/31/2024#)
        Assert.Equal(2, view().Tables("bankrecodtls").Rows.Count)

        ' True saves a draft: it gets RecoNo 1, but both lines stay listed.
        Assert.Equal("Data saved sucessfully", recs.CmdSave_Click(Reco(location, bank, DBNull.Value, cleared), True, ""))
        Dim draft = view()
        Dim recoId = draft.Tables("BankReco").Rows.Cast(Of DataRow).Single()("BankRecoID").ToString()
        Assert.Equal(1, CInt(draft.Tables("BankReco").Rows(0)("RecoNo")))
        Dim lines = draft.Tables("bankrecodtls").AsEnumerable().ToDictionary(Function(r) CType(r("GeneralLedgerID"), Guid), Function(r) r("ClearingDate"))
        ' The draft keeps the cleared line's date, while the open line has none.
        Assert.Equal(#3/20/2024#, lines(cleared))
        Assert.Equal(DBNull.Value, lines(open))

        ' The final save names the draft's RecoNo and ID, marks the cleared line Recod, and
        ' carries 900 forward as the next opening balance.
        Assert.Equal("Data saved sucessfully", recs.CmdSave_Click(Reco(location, bank, 1, cleared), False, recoId))
        Assert.True(CBool(Scalar("SELECT Recod FROM faGeneralLedger WHERE GeneralLedgerID = @p0", cleared)))
        Dim final = view()
        Assert.Equal(900D, CDec(final.Tables("BankReco").Rows.Cast(Of DataRow).Single()("OpeningBalance")))
        Assert.Equal(open, final.Tables("bankrecodtls").Rows.Cast(Of DataRow).Single()("GeneralLedgerID"))
        ' A reconciliation already made final cannot be saved again.
        Dim ex = Assert.Throws(Of ApplicationException)(Function() recs.CmdSave_Click(Reco(location, bank, 1, cleared), False, recoId))
        Assert.StartsWith("This Reco Document Has Already been Updated", ex.Message)
    End Sub

    <Fact>
    Public Sub FindsReconciliationsAndTheirLines()
        Dim location = NewLocation(), bank = NewBankAtLocation(location), cleared = NewBankLine(bank, location, 75)
        ' False with an empty ID saves straight as final, without a draft first.
        recs.CmdSave_Click(Reco(location, bank, DBNull.Value, cleared), False, "")
        Dim found = recs.cmdFind_Click(location.ToString(), bank.ToString()).Tables("find").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Reco Bank", found("BankName"))
        Dim line = recs.dgrdList_DoubleClick(found("BankRecoID").ToString()).Tables("BankRecoDtls").Rows.Cast(Of DataRow).Single()
        Assert.Equal(75D, CDec(line("Credit")))
    End Sub
End Class

''' <summary>
''' Covers the voucher screen: save, edit, approve, voucher, reverse and delete.
''' </summary>
<Collection("Database")>
Public Class FinanceTransactionTests
    Inherits FinanceRows
    Private ReadOnly transactions As New dsFaTransaction

    ''' <summary>
    ''' Finds by doc type and location only; every other filter is DBNull and isRecurring is "N".
    ''' </summary>
    Private Function Find(docType As String, location As Guid) As DataTable
        Dim filter = OneRowSet("DocType", docType, "LocationID", location.ToString(), "DocDate", DBNull.Value, "DocNo", DBNull.Value, "EntryDate", DBNull.Value, "EntryNo", DBNull.Value,
                               "RefNo", DBNull.Value, "RefDate", DBNull.Value, "DueDate", DBNull.Value, "Narration", DBNull.Value, "Status", DBNull.Value, "isRecurring", "N")
        Return transactions.cmdFind_Click(filter).Tables("faDocuments")
    End Function

    ''' <summary>
    ''' Copies doc type, year, location, month and company from the voucher's header, so the status
    ''' change runs on the same context as the save.
    ''' </summary>
    Private Shared Function StatusRow(voucher As DataSet, documentId As String) As DataSet
        Dim hdr = voucher.Tables("HDR").Rows(0)
        Return OneRowSet("DocID", documentId, "DocType", hdr("DocType"), "YearID", hdr("YearID"), "LocationID", hdr("LocationID"), "MonthID", hdr("MonthID"),
                         "LoginDate", #3/20/2024#, "DocDate", #3/20/2024#, "UserID", "approver", "CompanyID", hdr("CompanyID"), "intMonthID", 3, "Narration", "Reversal")
    End Function

    <Fact>
    Public Sub LoadsDocTypesMenusAndStatuses()
        Dim docType = NewVoucherType("N")
        Assert.Single(transactions.frmFaTransaction_Load().Tables("faDocTypeMstr").Select("DocType = '" & docType & "'"))
        ' Three menu rows are expected for a type mapped to N, A and V.
        Assert.Equal(3, transactions.GetMenuItems().Tables("faDocTypeMstr").Select("DocType = '" & docType & "'").Length)
        Assert.Equal({"N", "A", "V"}, transactions.cmbDocType_Click(docType).Tables("DocStatus").AsEnumerable().Select(Function(r) r("Status").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub SavesVoucherWithNumberLinesAndBankDetails()
        Dim location = NewLocation(), docType = NewVoucherType("V", isBank:=True), expense = NewAccount("GLDR"), bank = NewAccount("BANK")
        Db.Execute("INSERT INTO faBankBranchMstr (BankBranchID, Name, Code) VALUES (@p0, 'Bank', 'BK1')", bank)
        Dim data = Voucher(docType, location, "")
        AddLine(data, "GLDR", expense, 120, 0)
        AddLine(data, "BANK", bank, 0, 120)
        ' The cheque details need an ID and a description column besides AccountID.
        data.Tables("BankDtls").Columns.Add("BankDtlsID", GetType(Integer))
        data.Tables("BankDtls").Columns.Add("BankDtlsDesc")
        data.Tables("BankDtls").Rows.Add(bank.ToString(), 1, "CHQ-9")
        Dim message = transactions.CmdSave_Click(data, False, "L", 3)
        ' The number joins the bank's code BK1, 03 (matching the 3 passed last) and sequence
        ' 00001.
        Assert.Equal(" Document No BK1/03/00001 Created Successfully", message)
        Dim doc = Find(docType, location).Rows.Cast(Of DataRow).Single()
        ' DocValue is expected to be the 120 moved by the voucher.
        Assert.Equal(120D, CDec(doc("DocValue")))
        Dim lines = transactions.flxView_DblClick(doc("DocumentID").ToString(), "", location.ToString(), True).Tables("GLDR")
        Assert.Equal({"GLDR", "BANK"}, lines.AsEnumerable().Select(Function(r) r("AccountType").ToString()).ToArray())
        Assert.Equal("CHQ-9", Scalar("SELECT UDF01 FROM FaBankDtls WHERE DocumentID = @p0", New Guid(doc("DocumentID").ToString())))
    End Sub

    <Fact>
    Public Sub PaymentAdjustsSupplierBillsItNames()
        Dim location = NewLocation(), docType = NewVoucherType("V"), supplier = NewAccount("SUPP")
        Dim bill = NewDocument("PB", location, docDate:=#3/1/2024#)
        Dim billLine = NewLedgerLine(bill, "SUPP", supplier, location, 0, 100)
        Dim data = Voucher(docType, location, "")
        AddLine(data, "SUPP", supplier, 100, 0)
        AddLine(data, "GLDR", NewAccount("GLDR"), 0, 100)
        Dim arap = data.Tables("ARAP")
        For Each name As String In {"MainAccountID", "LocationID", "LocationAccountID", "DocumentID", "GeneralLedgerID"}
            arap.Columns.Add(name)
        Next
        arap.Columns.Add("AdjustedCr", GetType(Double))
        arap.Columns.Add("AdjustedDr", GetType(Double))
        ' The ARAP row names the bill's document and line and adjusts its full 100 credit.
        arap.Rows.Add(supplier.ToString(), "", location.ToString(), "", bill.ToString(), billLine.ToString(), 100, 0)
        transactions.CmdSave_Click(data, False, "L", 3)
        Assert.Empty(New dsFaGLAnalysis().GetOutCustSuppDtls(supplier.ToString(), location.ToString(), "", "Y", "").Tables(0).Rows)
        ' The bill line's matching row records the payment's 100 as AdjustedDr, and neither side
        ' stays outstanding.
        Assert.Equal(100D, CDec(Scalar("SELECT AdjustedDr FROM faMatchingReference WHERE GeneralLedgerID = @p0", billLine)))
    End Sub

    <Fact>
    Public Sub EditsVoucherReplacingItsLines()
        Dim location = NewLocation(), docType = NewVoucherType("N"), first = NewAccount("GLDR"), second = NewAccount("GLDR"), other = NewAccount("GLDR")
        Dim data = Voucher(docType, location, "")
        AddLine(data, "GLDR", first, 50, 0)
        AddLine(data, "GLDR", other, 0, 50)
        transactions.CmdSave_Click(data, False, "L", 3)
        Dim id = Find(docType, location).Rows.Cast(Of DataRow).Single()("DocumentID").ToString()
        ' The found ID in the header turns the second save into an edit of the same document.
        Dim edit = Voucher(docType, location, id)
        AddLine(edit, "GLDR", second, 70, 0)
        AddLine(edit, "GLDR", other, 0, 70)
        Assert.Equal(" Document Updated  Successfully", transactions.CmdSave_Click(edit, False, "L", 3))
        ' The edit replaces the lines, so only the new 70 debit on the second account is left.
        Dim lines = Db.Query("SELECT AccountID, Debit FROM faGeneralLedger WHERE DocumentID = @p0 AND Debit > 0", New Guid(id)).Rows.Cast(Of DataRow).Single()
        Assert.Equal(second, lines("AccountID"))
        Assert.Equal(70D, CDec(lines("Debit")))
    End Sub

    <Fact>
    Public Sub ChecksReferenceNumberOfAccount()
        Dim location = NewLocation(), supplier = NewAccount("SUPP")
        Dim doc = NewDocument("PB", location, status:="N")
        ' The doubled quote is the SQL literal for O'Neil-1.
        Db.Execute("UPDATE faDocuments SET RefNo = 'O''Neil-1' WHERE DocumentID = @p0", doc)
        NewLedgerLine(doc, "SUPP", supplier, location, 0, 10)
        Assert.True(transactions.CheckRefrenceno("O'Neil-1", supplier.ToString()))
        ' The same reference under another supplier does not count.
        Assert.False(transactions.CheckRefrenceno("O'Neil-1", NewAccount("SUPP").ToString()))
        Assert.Equal("it''s", transactions.ReplaceQuote("it's", False))
    End Sub

    <Fact>
    Public Sub ApprovesThenVouchersEntryWithNewNumber()
        Dim location = NewLocation(), docType = NewVoucherType("N")
        Dim data = Voucher(docType, location, "")
        AddLine(data, "GLDR", NewAccount("GLDR"), 30, 0)
        AddLine(data, "GLDR", NewAccount("GLDR"), 0, 30)
        ' A type starting at N gets the entry number "1" on save.
        Assert.Equal(" Document No 1 Created Successfully", transactions.CmdSave_Click(data, False, "L", 3))
        Dim id = Find(docType, location).Rows.Cast(Of DataRow).Single()("DocumentID").ToString()
        Assert.Equal(" Entry Document(s) have been approved sucessfully", transactions.ChangeStatus(HdrRename(StatusRow(data, id)), "A"))
        ' Vouchering assigns the real number, doc type plus /03/00001, and records the approver.
        Assert.Equal("New voucher(s) have been created sucessfully", transactions.ChangeStatus(HdrRename(StatusRow(data, id)), "V"))
        Dim doc = Db.Query("SELECT DocNo, Status, ApprovedBy FROM faDocuments WHERE DocumentID = @p0", New Guid(id)).Rows(0)
        Assert.Equal(docType & "/03/00001", doc("DocNo"))
        Assert.Equal("V", doc("Status"))
        Assert.Equal("approver", doc("ApprovedBy"))
    End Sub

    <Fact>
    Public Sub ReversesVoucherWithMirroredLines()
        ' The reversal type is made first, so its code can be stored as RevDocType of the main
        ' type.
        Dim location = NewLocation(), reversal = NewVoucherType("V"), docType = NewVoucherType("V", reversal), expense = NewAccount("GLDR")
        Dim data = Voucher(docType, location, "")
        AddLine(data, "GLDR", expense, 45, 0)
        AddLine(data, "GLDR", NewAccount("GLDR"), 0, 45)
        transactions.CmdSave_Click(data, False, "L", 3)
        Dim id = Find(docType, location).Rows.Cast(Of DataRow).Single()("DocumentID").ToString()
        Assert.Equal("Voucher(s) have been reversed sucessfully", transactions.ChangeStatus(HdrRename(StatusRow(data, id)), "X"))
        Dim original = Db.Query("SELECT Status, RevDocID FROM faDocuments WHERE DocumentID = @p0", New Guid(id)).Rows(0)
        Assert.Equal("X", original("Status"))
        ' The reversal document carries the expense line mirrored: the 45 debit becomes a 45
        ' credit.
        Assert.Equal(45D, CDec(Scalar("SELECT Credit FROM faGeneralLedger WHERE DocumentID = @p0 AND AccountID = @p1", original("RevDocID"), expense)))
        ' A voucher already reversed cannot be reversed again.
        Assert.Throws(Of ApplicationException)(Function() transactions.ChangeStatus(HdrRename(StatusRow(data, id)), "X"))
    End Sub

    <Fact>
    Public Sub DeletesEntryDocument()
        Dim location = NewLocation(), docType = NewVoucherType("N")
        Dim data = Voucher(docType, location, "")
        AddLine(data, "GLDR", NewAccount("GLDR"), 5, 0)
        AddLine(data, "GLDR", NewAccount("GLDR"), 0, 5)
        transactions.CmdSave_Click(data, False, "L", 3)
        Dim id = Find(docType, location).Rows.Cast(Of DataRow).Single()("DocumentID").ToString()
        Assert.Equal("Entry Document(s) have been deleted sucessfully", transactions.ChangeStatus(HdrRename(StatusRow(data, id)), "D"))
        ' Deleting only sets status D; the row is kept.
        Assert.Equal("D", Scalar("SELECT Status FROM faDocuments WHERE DocumentID = @p0", New Guid(id)))
    End Sub

    ''' <summary>
    ''' OneRowSet leaves the table's default name, and ChangeStatus looks it up as HDR.
    ''' </summary>
    Private Shared Function HdrRename(data As DataSet) As DataSet
        data.Tables(0).TableName = "HDR"
        Return data
    End Function
End Class

<Collection("Database")>
Public Class FinanceApprovalMatrixTests
    Inherits FinanceRows
    Private ReadOnly matrix As New dsApprovalMatrix

    ''' <summary>
    ''' An empty location links the user nowhere; otherwise a user-group location row ties the user
    ''' to it.
    ''' </summary>
    Friend Shared Function NewUser(Optional location As Guid = Nothing) As String
        Dim user = "U" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Db.Execute("INSERT INTO comUserMstr (UserID, FullName, YN) VALUES (@p0, @p1, 'Y')", user, "Name " & user)
        If location <> Guid.Empty Then
            Db.Execute("INSERT INTO comUserGroupLocation (UserGroupLocationID, UserID, LocationID) VALUES (NEWID(), @p0, @p1)", user, location)
        End If
        Return user
    End Function

    Friend Shared Function NewApprovalDocType() As String
        Dim code = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Db.Execute("INSERT INTO documentType (DocumentType, Description, IsAppreq) VALUES (@p0, 'Needs approval', 1)", code)
        Return code
    End Function

    ''' <summary>
    ''' NoOfApprovals is the number of levels, as text. Each approver gets a level numbered from 1,
    ''' with range 0 to 100000; for example two approvers give levels "1" and "2".
    ''' </summary>
    Friend Shared Function MatrixSet(location As Guid, docType As String, creator As String, ParamArray levels() As String) As DataSet
        Dim data = OneRowSet("LocationID", location.ToString(), "DocType", docType, "CrUserID", creator, "NoOfApprovals", CStr(levels.Length))
        data.Tables(0).TableName = "ApprovalMatrix"
        Dim details = data.Tables.Add("ApprovalMatrixDTLS")
        For Each column As String In {"Level", "AppUserID", "Min", "Max"}
            details.Columns.Add(column)
        Next
        For i As Integer = 0 To levels.Length - 1
            details.Rows.Add(CStr(i + 1), levels(i), "0", "100000")
        Next
        Return data
    End Function

    <Fact>
    Public Sub LoadsLocationsDocTypesAndLocationUsers()
        Dim location = NewLocation(), docType = NewApprovalDocType(), user = NewUser(location)
        Dim data = matrix.FrmApprovalMatrix_Load()
        Assert.Single(data.Tables("Location").Select("LocationID = '" & location.ToString() & "'"))
        Assert.Single(data.Tables("DocType").Select("DocumentType = '" & docType & "'"))
        ' fillUser lists only users linked to the location, which is this one user.
        Assert.Equal(user, matrix.fillUser(location.ToString()).Tables("User").Rows.Cast(Of DataRow).Single()("userid"))
    End Sub

    <Fact>
    Public Sub SavesChecksAndFindsMatrix()
        Dim location = NewLocation(), docType = NewApprovalDocType(), creator = NewUser(), approver = NewUser()
        Assert.False(matrix.checkApprovalMatrxExist(location.ToString(), docType, creator))
        Assert.Equal("ApprovalMatrix Saved Successfully", matrix.InsertData(MatrixSet(location, docType, creator, approver)))
        Assert.True(matrix.checkApprovalMatrxExist(location.ToString(), docType, creator))
        ' FindData takes raw WHERE text, leading space included.
        Dim found = matrix.FindData(" where Approvalmatrix.DocumentType = '" & docType & "'")
        Assert.Equal(1, CInt(found.Tables("Approvalmatrix").Rows.Cast(Of DataRow).Single()("NoOfApprovals")))
        Assert.Equal("Name " & approver, found.Tables("Approvalmatrixdtls").Rows.Cast(Of DataRow).Single()("AppUserName"))
    End Sub

    <Fact>
    Public Sub UpdatesPaymentTermsAndTheirLines()
        Dim payment = Guid.NewGuid(), line = Guid.NewGuid()
        Db.Execute("INSERT INTO PaymentTerms (PaymentID, Code, Name) VALUES (@p0, 'P1', 'Old')", payment)
        Db.Execute("INSERT INTO PaymentTermsDTLS (PaymentDTLSID, PaymentID, SNo, After_days) VALUES (@p0, @p1, 1, 10)", line, payment)
        Dim data = OneRowSet("PaymentID", payment.ToString(), "Code", "P2", "Name", "New")
        data.Tables(0).TableName = "Payment"
        Dim lines = OneRowSet("PaymentDTLSID", line.ToString(), "SNo", "1", "BasedOn", "Invoice", "After_days", "30", "Percentage", "100").Tables(0)
        ' A table belongs to one DataSet only, so it leaves its own set before joining this one.
        lines.DataSet.Tables.Remove(lines)
        lines.TableName = "PaymentDTLS"
        data.Tables.Add(lines)
        ' An empty string is the success result of UpdateData.
        Assert.Equal("", matrix.UpdateData(data))
        Assert.Equal("New", Scalar("SELECT Name FROM PaymentTerms WHERE PaymentID = @p0", payment))
        Assert.Equal(30, CInt(Scalar("SELECT After_days FROM PaymentTermsDTLS WHERE PaymentDTLSID = @p0", line)))
    End Sub
End Class

''' <summary>
''' Covers approving a purchase order level by level under its approval matrix.
''' </summary>
<Collection("Database")>
Public Class FinanceApprovalsTests
    Inherits FinanceRows
    Private ReadOnly approvals As New dsApprovals

    Private Shared Function NewPurchaseOrder(location As Guid, docType As String, creator As String) As Guid
        Dim doc = Guid.NewGuid()
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentDate, DocumentType, LocationID, CreatedBy, PreparedBy) VALUES (@p0, 'PO-1', '2024-03-01', @p1, @p2, @p3, @p3)",
                   doc, docType, location, creator)
        Db.Execute("INSERT INTO PurchaseOrder (PurchaseOrderID, DocumentID, Status) VALUES (NEWID(), @p0, 'Open')", doc)
        ' The Approvals row is inserted without a column list, so its values follow the table's
        ' column order.
        Db.Execute("INSERT INTO Approvals VALUES (@p0, 500, 1, NULL, 0, NULL)", doc)
        Return doc
    End Function

    <Fact>
    Public Sub ApprovesLevelByLevelThenThePurchaseOrder()
        ' Inserted only when missing, because "PO" is a fixed code in a catalog shared by all
        ' tests.
        Db.Execute("IF NOT EXISTS (SELECT * FROM documentType WHERE DocumentType = 'PO') INSERT INTO documentType (DocumentType, Description, IsAppreq) VALUES ('PO', 'Purchase Order', 1)")
        Assert.Single(approvals.FrmApprovals_Load().Tables("DocType").Select("DocumentType = 'PO'"))
        Dim location = NewLocation(), creator = FinanceApprovalMatrixTests.NewUser(), first = FinanceApprovalMatrixTests.NewUser(), second = FinanceApprovalMatrixTests.NewUser()
        Dim matrix As New dsApprovalMatrix
        matrix.InsertData(FinanceApprovalMatrixTests.MatrixSet(location, "PO", creator, first, second))
        Dim doc = NewPurchaseOrder(location, "PO", creator)

        Dim pending = approvals.cmdView_Click("PO", first).Tables("View")
        ' Level 2 sees nothing until level 1 has approved.
        Assert.Empty(approvals.cmdView_Click("PO", second).Tables("View").Rows)
        Assert.Equal("Document Approved Sucessfully", approvals.cmdApprove_Click(pending.DataSet, first, #3/2/2024#))
        ' The same user cannot approve the same level twice.
        Assert.Throws(Of ApplicationException)(Function() approvals.cmdApprove_Click(pending.DataSet, first, #3/2/2024#))
        ' One approval out of two leaves the order Open.
        Assert.Equal("Open", Scalar("SELECT Status FROM PurchaseOrder WHERE DocumentID = @p0", doc))

        ' An empty doc type lists all pending documents for the user, here at level 2.
        Dim next_ = approvals.cmdView_Click("", second).Tables("View")
        Assert.Equal(2, CInt(next_.Rows.Cast(Of DataRow).Single()("App_Level")))
        approvals.cmdApprove_Click(next_.DataSet, second, #3/3/2024#)
        ' The last level's approval sets the order's status to Approved.
        Assert.Equal("Approved", Scalar("SELECT Status FROM PurchaseOrder WHERE DocumentID = @p0", doc))
    End Sub
End Class

''' <summary>
''' Covers advance payments on approved purchase orders.
''' </summary>
<Collection("Database")>
Public Class FinanceAdvancePaymentTests
    Inherits FinanceRows
    Private ReadOnly advances As New dsAdvancePaymentRequest

    <Fact>
    Public Sub ListsApprovedOrdersAwaitingAdvanceAndPaysThem()
        Dim supplier = Guid.NewGuid(), location = NewLocation(), order = Guid.NewGuid(), doc = Guid.NewGuid()
        Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierName) VALUES (@p0, 'Advance Supplier')", supplier)
        Assert.Single(advances.FrmAdvancePaymentApproval_Load().Tables("Supplier").Select("SupplierID = '" & supplier.ToString() & "'"))
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentDate) VALUES (@p0, 'PO-7', '2024-03-01')", doc)
        Db.Execute("INSERT INTO PurchaseOrder (PurchaseOrderID, DocumentID, AccountID, Status) VALUES (@p0, @p1, @p2, 'Approved')", order, doc, supplier)
        ' Status 0 marks the 250 advance as still unpaid, so the order is listed as open.
        Db.Execute("INSERT INTO PurchaseorderAdvancePayment (AdvancePaymentID, PurchaseOrderID, Amount, Status) VALUES (NEWID(), @p0, 250, 0)", order)
        Dim open = Function() advances.cmdView_Click(supplier.ToString()).Tables("OpenData").Rows
        Assert.Equal("PO-7", open().Cast(Of DataRow).Single()("PONO"))

        ' A March 2024 period at the location for the payment voucher.
        Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, PeriodID, FromDate, Upto_Date, LocationID) VALUES (NEWID(), 3, '2024-03-01', '2024-03-31', @p0)", location)
        Dim docType = NewVoucherType("V")
        Dim data = Voucher(docType, location, "")
        data.Tables("HDR").Columns.Add("AdvPurchaseorderID")
        ' This header column ties the payment voucher to the order's advance.
        data.Tables("HDR").Rows(0)("AdvPurchaseorderID") = order.ToString()
        Dim bank = NewAccount("BANK")
        Db.Execute("INSERT INTO faBankBranchMstr (BankBranchID, Name, Code) VALUES (@p0, 'Bank', 'BK2')", bank)
        AddLine(data, "GLDR", NewAccount("GLDR"), 250, 0)
        AddLine(data, "BANK", bank, 0, 250)
        ' The voucher is numbered doc type/03/00001, and the advance row is linked to it.
        Assert.Equal(docType & "/03/00001", advances.cmdPayment_Click(data, location.ToString(), #3/15/2024#))
        Assert.Empty(open())
        Assert.Equal(docType & "/03/00001", Scalar("SELECT D.DocNo FROM PurchaseorderAdvancePayment A INNER JOIN faDocuments D ON D.DocumentID = A.FaDocumentID WHERE A.PurchaseOrderID = @p0", order))
    End Sub
End Class

''' <summary>
''' Covers purchase booking against orders and receipts, with the postings, due dates and debit
''' notes it raises.
''' </summary>
<Collection("Database")>
Public Class FinancePurchaseBookingTests
    Inherits FinanceRows
    Private ReadOnly booking As New dsFaPurchaseBooking

    Private Class Order
        ''' <summary>
        ''' IDs of one seeded order, used by the builders below.
        ''' </summary>
        Public Supplier, Location, PoDocument, PurchaseOrder, Product, Charge, ChargeAccount As Guid
    End Class

    ''' <summary>
    ''' Supplier with 30 credit days at the location, a product, a basic charge posting debit to
    ''' ChargeAccount, and an approved order for 10 units at 5, none billed yet. 10 × 5 = 50 matches
    ''' the 50 lines BookingSet adds.
    ''' </summary>
    Private Shared Function NewOrder() As Order
        Dim o As New Order With {.Location = NewLocation(), .PoDocument = Guid.NewGuid(), .PurchaseOrder = Guid.NewGuid(), .Product = Guid.NewGuid(), .Charge = Guid.NewGuid(), .ChargeAccount = NewAccount("GLDR")}
        o.Supplier = NewAccount("SUPP")
        Db.Execute("INSERT INTO comSuppMstr (SupplierID, SupplierCode, SupplierName, CreditP) VALUES (@p0, 'S1', 'Booking Supplier', 30)", o.Supplier)
        Db.Execute("INSERT INTO comSuppLocDtl (SupplierID, LocationID) VALUES (@p0, @p1)", o.Supplier, o.Location)
        Dim productType = Guid.NewGuid()
        Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name) VALUES (@p0, 'RM', 'Raw')", productType)
        Db.Execute("INSERT INTO Product (ProductID, Code, Name, ProductTypeID) VALUES (@p0, 'P1', 'Powder', @p1)", o.Product, productType)
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, ISTax, Basis) VALUES (@p0, 'BAS', 'BASIC', 0, 'V')", o.Charge)
        Db.Execute("INSERT INTO faChargesMstr (ChargeID, PurchaseChargeID, AccountID, ProductTypeID, DebitCredit) VALUES (NEWID(), @p0, @p1, @p2, 'D')", o.Charge, o.ChargeAccount, productType)
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentDate, DocumentType, LocationID, ExchangeRate) VALUES (@p0, 'PO-B1', '2024-03-01', 'PO', @p1, 1)", o.PoDocument, o.Location)
        Db.Execute("INSERT INTO PurchaseOrder (PurchaseOrderID, DocumentID, AccountID, Status) VALUES (@p0, @p1, @p2, 'Approved')", o.PurchaseOrder, o.PoDocument, o.Supplier)
        Db.Execute("INSERT INTO PurchaseOrderProduct (PurchaseOrderProductID, PurchaseOrderID, ProductID, Quantity, BasicPrice, BillQty) VALUES (NEWID(), @p0, @p1, 10, 5, 0)", o.PurchaseOrder, o.Product)
        Return o
    End Function

    ''' <summary>
    ''' Items come from the order's document, or from the given booked document such as a GRN. The
    ''' Item table is added twice, the second copy named GrnItem, and every charge row gets the
    ''' given shortage.
    ''' </summary>
    Private Function BookingSet(o As Order, shortage As Decimal, Optional docType As String = "PBPO", Optional bookedDocument As Guid = Nothing) As DataSet
        Dim data = Voucher(docType, o.Location, "")
        data.Tables("HDR").Columns.Add("LocShortName")
        data.Tables("HDR").Columns.Add("AccountCode")
        AddLine(data, "GLDR", o.ChargeAccount, 50, 0)
        AddLine(data, "SUPP", o.Supplier, 0, 50)
        Dim items = booking.cmdViewItems_click(docType, If(bookedDocument = Guid.Empty, o.PoDocument, bookedDocument).ToString(), False)
        data.Tables.Add(items.Tables("Item").Copy())
        Dim grnItems = items.Tables("Item").Copy()
        grnItems.TableName = "GrnItem"
        data.Tables.Add(grnItems)
        Dim charges = items.Tables("ItemCharge").Copy()
        For Each row As DataRow In charges.Rows
            row("ShortageAmt") = shortage
        Next
        data.Tables.Add(charges)
        data.Tables("ARAP").Columns.AddRange({New DataColumn("MainAccountID"), New DataColumn("AdjustedCr", GetType(Double)), New DataColumn("AdjustedDr", GetType(Double))})
        Return data
    End Function

    <Fact>
    Public Sub LoadsDocTypeSuppliersAndStatuses()
        Dim o = NewOrder()
        Dim data = booking.FrmPurchaseBooking_Load(Guid.NewGuid().ToString(), o.Location.ToString(), "PBPO")
        Assert.Single(data.Tables("DocType").Rows)
        Assert.Single(data.Tables("Suppliers").Select("SupplierID = '" & o.Supplier.ToString() & "'"))
        Assert.Equal("N", data.Tables("DocStatus").Rows(0)("Status"))
    End Sub

    <Fact>
    Public Sub BooksOrderAndBillsItsQuantity()
        Dim o = NewOrder()
        ' Lists orders or receipts of the supplier still waiting to be booked.
        Dim pending = Function() booking.cmdView_click(o.Supplier.ToString(), o.Location.ToString(), "PBPO", False).Tables("GrnPo").Rows
        Assert.Single(pending())
        Dim message = booking.CmdSave_Click(BookingSet(o, 0), False, "", "L", "", 3)
        Assert.StartsWith(" Document No ", message)
        Assert.Empty(pending())
        ' Booking bills the full ordered 10, which takes the order off the pending list.
        Assert.Equal(10D, CDec(Scalar("SELECT BillQty FROM PurchaseOrderProduct WHERE PurchaseOrderID = @p0", o.PurchaseOrder)))
        Dim docId = Scalar("SELECT DocumentID FROM faGrnItem WHERE PurchaseOrderID = @p0", o.PurchaseOrder).ToString()
        Dim reopened = booking.FlxList_DblClick(docId, "PBPO", o.Location.ToString(), True)
        ' Reopening shows the one charge at 50 and the two GL lines saved.
        Assert.Equal(50D, CDec(reopened.Tables("ItemCharge").Rows.Cast(Of DataRow).Single()("billamt")))
        Assert.Equal(2, reopened.Tables("GLDR").Rows.Count)
    End Sub

    Private Shared Function StatusSet(o As Order, docId As String, docType As String) As DataSet
        Dim data = OneRowSet("DocID", docId, "DocType", docType, "YearID", Guid.NewGuid().ToString(), "LocationID", o.Location.ToString(), "MonthID", Guid.NewGuid().ToString(),
                             "LoginDate", #3/20/2024#, "DocDate", #3/20/2024#, "UserID", "approver", "CompanyID", Guid.NewGuid().ToString(), "intMonthID", 3, "Narration", "")
        data.Tables(0).TableName = "HDR"
        Return data
    End Function

    <Fact>
    Public Sub DeletingOrderBookingReleasesBilledQuantity()
        Dim o = NewOrder()
        booking.CmdSave_Click(BookingSet(o, 0), False, "", "L", "", 3)
        Dim docId = Scalar("SELECT DocumentID FROM faGrnItem WHERE PurchaseOrderID = @p0", o.PurchaseOrder).ToString()
        ' Deleting the booking through the voucher screen must hand the billed quantity back.
        Assert.Equal("Entry Document(s) have been deleted sucessfully", New dsFaTransaction().ChangeStatus(StatusSet(o, docId, "PBPO"), "D"))
        Assert.Equal(0D, CDec(Scalar("SELECT BillQty FROM PurchaseOrderProduct WHERE PurchaseOrderID = @p0", o.PurchaseOrder)))
        Assert.Single(booking.cmdView_click(o.Supplier.ToString(), o.Location.ToString(), "PBPO", False).Tables("GrnPo").Rows)
    End Sub

    ''' <summary>A receipt of the order, its freight charged at actuals, approved through the GRN approval, which writes its rate file rows.</summary>
    Private Shared Function NewReceipt(o As Order, Optional provision As Object = Nothing) As Guid
        ' The provision, when given, is stored as the GRN's FaDocumentID; otherwise DBNull.
        Dim grn = Guid.NewGuid(), stock = Guid.NewGuid(), lot = Guid.NewGuid(), freight = Guid.NewGuid()
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentDate, DocumentType, LocationID) VALUES (@p0, 'GRN-9', '2024-03-05', 'GRN', @p1)", grn, o.Location)
        Db.Execute("INSERT INTO GRNData (GRNDataID, DocumentID, AccountID, ChallanNumber, ActualsPosted, FaDocumentID) VALUES (NEWID(), @p0, @p1, 'CH-9', 0, @p2)", grn, o.Supplier, If(provision, DBNull.Value))
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, ProductArID, InQuantity) VALUES (@p0, @p1, @p2, @p3, 10)", stock, grn, o.Product, lot)
        Db.Execute("INSERT INTO StockPurchase (StockPurchaseID, StockID, PurchaseOrderID) VALUES (NEWID(), @p0, @p1)", stock, o.PurchaseOrder)
        Db.Execute("INSERT INTO PurchaseCharge (PurchaseChargeID, Code, Name, ISTax, Basis) VALUES (@p0, 'FRT', 'Freight', 0, 'A')", freight)
        Db.Execute("INSERT INTO faChargesMstr (ChargeID, PurchaseChargeID, AccountID, ProductTypeID, DebitCredit) SELECT NEWID(), @p0, @p1, ProductTypeID, 'D' FROM Product WHERE ProductID = @p2", freight, o.ChargeAccount, o.Product)
        ' The order charges the basic at rate 5 and freight, on an 'A' basis, at rate 2.
        Db.Execute("INSERT INTO PurchaseOrderProductCharge (PurchaseOrderProductChargeID, PurchaseOrderID, ProductID, PurchaseChargeID, CalcChargeRate, Sr_No) VALUES (NEWID(), @p0, @p1, @p2, 5, 1), (NEWID(), @p0, @p1, @p3, 2, 2)",
                   o.PurchaseOrder, o.Product, o.Charge, freight)
        ' One selected grid row approving all 10 received units of the lot; the approval writes
        ' the rate file rows the booking uses.
        Dim grid = OneRowSet("IsSelect", "Y", "ApprovedQty", "10", "ReceivedQty", "10", "SecReceivedQty", "0", "SamplingQty", "0", "NewPotency", "0", "OldPotency", "0", "CenvatRate", "0",
                             "DocumentID", grn.ToString(), "GRNTypeID", "", "ItemID", o.Product.ToString(), "PoID", o.PurchaseOrder.ToString(), "ARID", lot.ToString(), "stockID", stock.ToString(), "ReasonID", "")
        Call New dsGRNApproval().InsertData(grid, #3/5/2024#, "qa", "L", "", "", "", o.Location.ToString(), "", Nothing, "", "qa", 2024)
        Return grn
    End Function

    <Fact>
    Public Sub DueDateFollowsOrderCreditDaysWhenAutomatic()
        Dim o = NewOrder()
        ' With the parameter on, the order's 45 credit days apply: 5 March + 45 days = 19 April.
        Db.Execute("UPDATE PurchaseOrder SET CreditDays = 45 WHERE PurchaseOrderID = @p0", o.PurchaseOrder)
        Dim grn = NewReceipt(o)
        WithParameter("AutoCalculateDueDateInPurchaseBooking", "True", Sub() booking.CmdSave_Click(BookingSet(o, 0, "PBGR", grn), False, "", "L", "", 3))
        Assert.Equal(#4/19/2024#, Scalar("SELECT D.DueDate FROM faDocuments D INNER JOIN faGrnItem I ON I.DocumentID = D.DocumentID WHERE I.StockDocumentID = @p0", grn))
    End Sub

    <Fact>
    Public Sub BooksReceiptAndVoucheringReversesItsProvision()
        Dim o = NewOrder(), provision = Guid.NewGuid(), provisionAccount = NewAccount("GLDR")
        ' A vouchered provision crediting 50 to provisionAccount, linked to the receipt.
        Db.Execute("INSERT INTO faDocuments (DocumentID, DocNo, DocType, Status, LocationID) VALUES (@p0, 'PSJV-1', 'PSJV', 'V', @p1)", provision, o.Location)
        NewLedgerLine(provision, "GLDR", provisionAccount, o.Location, 0, 50)
        Dim grn = NewReceipt(o, provision)
        Dim pending = Function() booking.cmdView_click(o.Supplier.ToString(), o.Location.ToString(), "PBGR", False).Tables("GrnPo").Rows
        Assert.Single(pending())
        Assert.Single(booking.cmdViewGrn_Click(OneRowSet("SupplierID", o.Supplier.ToString()), #3/31/2024#).Tables("GrnPo").Rows)

        booking.CmdSave_Click(BookingSet(o, 0, "PBGR", grn), False, "", "L", "", 3)
        Assert.Empty(pending())
        ' Booking marks the receipt Bill Passed and the basic charge's rate file row (SrNo 0) as
        ' posted.
        Assert.Equal("Bill Passed", Scalar("SELECT Status FROM GRNData WHERE DocumentID = @p0", grn))
        Assert.True(CBool(Scalar("SELECT IsPosted FROM RateFile WHERE DocumentID = @p0 AND SrNo = 0 AND PurchaseChargeID = @p1", grn, o.Charge)))

        Dim docId = Scalar("SELECT DocumentID FROM faGrnItem WHERE StockDocumentID = @p0", grn).ToString()
        Assert.Equal("New voucher(s) have been created sucessfully", New dsFaTransaction().ChangeStatus(StatusSet(o, docId, "PBGR"), "V"))
        Dim reversal = Db.Query("SELECT GL.Debit FROM faDocuments D INNER JOIN faGeneralLedger GL ON GL.DocumentID = D.DocumentID WHERE D.DocType = 'PSJV' AND D.RefID = @p0 AND GL.AccountID = @p1", New Guid(docId), provisionAccount)
        ' Vouchering the booking raises a PSJV whose RefID is the booking, debiting the
        ' provision's 50 back.
        Assert.Equal(50D, CDec(reversal.Rows.Cast(Of DataRow).Single()("Debit")))
    End Sub

    <Fact>
    Public Sub VoucheringReceiptBookingPostsItsLotAtLandedRate()
        Dim o = NewOrder(), purchase = NewAccount("GLDR"), inventory = NewAccount("GLDR"), definition = Guid.NewGuid()
        Dim grn = NewReceipt(o)
        Db.Execute("INSERT INTO GRNDefination (GRNDefinationID, Name, Code, PurchaseAccountID) VALUES (@p0, 'Goods', 'G', @p1)", definition, purchase)
        Db.Execute("UPDATE GRNData SET GRNDefinationID = @p0 WHERE DocumentID = @p1", definition, grn)
        Db.Execute("UPDATE ProductType SET InvCntlAccountID = @p0 WHERE ProductTypeID = (SELECT ProductTypeID FROM Product WHERE ProductID = @p1)", inventory, o.Product)
        ' The receipt's own lot is 10 at a landed rate of 5; the next line adds a second lot of 4
        ' at 7.
        Db.Execute("INSERT INTO ProductAr (ProductArID, LocationID, ProductID, ApprovedQty, LandedRate, Status) SELECT ProductArID, @p0, ProductID, 10, 5, 'Approved' FROM Stock WHERE DocumentID = @p1", o.Location, grn)
        Db.Execute("INSERT INTO ProductAr (ProductArID, LocationID, ProductID, ApprovedQty, LandedRate, Status) VALUES (NEWID(), @p0, @p1, 4, 7, 'Approved')", o.Location, o.Product)
        booking.CmdSave_Click(BookingSet(o, 0, "PBGR", grn), False, "", "L", "", 3)
        Dim docId = Scalar("SELECT DocumentID FROM faGrnItem WHERE StockDocumentID = @p0", grn).ToString()
        WithParameter("FaInvPosting", "True", Sub() Call New dsFaTransaction().ChangeStatus(StatusSet(o, docId, "PBGR"), "V"))
        Dim sjvLine = "SELECT GL.Debit + GL.Credit FROM faDocuments D INNER JOIN faGeneralLedger GL ON GL.DocumentID = D.DocumentID WHERE D.DocType = 'SJV' AND D.RefID = @p0 AND GL.AccountID = @p1"
        ' Only the receipt's lot is posted: 10 × 5 = 50, to both the purchase and the inventory
        ' accounts, not 4 × 7 = 28.
        Assert.Equal(50D, CDec(Scalar(sjvLine, New Guid(docId), purchase)))
        Assert.Equal(50D, CDec(Scalar(sjvLine, New Guid(docId), inventory)))
    End Sub

    <Fact>
    Public Sub FindsBookingsOfSupplier()
        Dim o = NewOrder()
        booking.CmdSave_Click(BookingSet(o, 0), False, "", "L", "", 3)
        Dim filter = OneRowSet("DocNo", "", "RefNo", "", "RefNo1", "", "EntryNo", "", "EntryDate", DBNull.Value, "DocDate", DBNull.Value, "RefDate", DBNull.Value,
                               "DueDate", DBNull.Value, "RefDate1", DBNull.Value, "Narration", "", "SupplierID", o.Supplier.ToString(), "Status", "N")
        ' "%" and doc type PBPO pick the supplier's entry-status bookings at the location.
        Dim found = booking.cmdFind_Click(filter, "%", o.Location.ToString(), "PBPO").Tables("Documents").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Booking Supplier", found("SupplierName"))
    End Sub

    <Fact>
    Public Sub RaisesDebitNoteForShortage()
        Dim o = NewOrder(), lob = Guid.NewGuid()
        Db.Execute("INSERT INTO comLineOfBusiness (LOBID, LOBCODE, LOBNAME) VALUES (@p0, 'PB', 'Booking')", lob)
        Dim message As String = Nothing
        ' A shortage of 5 on each charge row, with the LOB set through the parameter for the PSJV
        ' analysis.
        WithParameter("LobIDforGRNPSJVAnalysis", lob.ToString(), Sub() message = booking.CmdSave_Click(BookingSet(o, 5), False, "", "L", "", 3))
        Assert.Contains(" Debit Note no ", message)
        Dim note = Db.Query("SELECT D.DocumentID FROM faDocuments D INNER JOIN faGrnItem I ON I.DocumentID = D.RefID WHERE D.DocType = 'DNCS' AND I.PurchaseOrderID = @p0", o.PurchaseOrder).Rows.Cast(Of DataRow).Single()
        ' The debit note is a DNCS document referencing the booking, debiting the supplier the 5
        ' shortage.
        Assert.Equal(5D, CDec(Scalar("SELECT Debit FROM faGeneralLedger WHERE DocumentID = @p0 AND AccountType = 'SUPP'", note("DocumentID"))))
    End Sub

    <Fact>
    Public Sub DueDateAddsSupplierCreditDays()
        Dim o = NewOrder()
        ' The supplier's 30 credit days: 11 March + 30 days = 10 April, returned as text in the
        ' same format as CStr of that date.
        Assert.Equal(CStr(#4/10/2024#), booking.GetCreditP(#3/11/2024#, o.Supplier.ToString(), #3/11/2024#))
    End Sub

    <Fact>
    Public Sub ListsPostedReceiptsOfSuppliers()
        Dim o = NewOrder(), grn = Guid.NewGuid(), stock = Guid.NewGuid()
        Db.Execute("INSERT INTO Document (DocumentID, UserDocumentNumber, DocumentDate, DocumentType, LocationID) VALUES (@p0, 'GRN-1', '2024-03-05', 'GRN', @p1)", grn, o.Location)
        Db.Execute("INSERT INTO GRNData (GRNDataID, DocumentID, AccountID, ChallanNumber, ActualsPosted) VALUES (NEWID(), @p0, @p1, 'CH-1', 0)", grn, o.Supplier)
        ' IsPosted 1 on the stock line makes the receipt count as posted.
        Db.Execute("INSERT INTO Stock (StockID, DocumentID, ProductID, InQuantity, IsPosted) VALUES (@p0, @p1, @p2, 10, 1)", stock, grn, o.Product)
        Db.Execute("INSERT INTO StockPurchase (StockPurchaseID, StockID, PurchaseOrderID) VALUES (NEWID(), @p0, @p1)", stock, o.PurchaseOrder)
        Dim suppliers = OneRowSet("SupplierID", o.Supplier.ToString())
        Assert.Equal("CH-1", booking.cmdViewGrn_Click(suppliers, #3/31/2024#).Tables("GrnPo").Rows.Cast(Of DataRow).Single()("challanno"))
        ' A cut-off of 1 March falls before the 5 March receipt, so nothing is listed.
        Assert.Empty(booking.cmdViewGrn_Click(suppliers, #3/1/2024#).Tables("GrnPo").Rows)
    End Sub
End Class
