Imports garsaLor

''' <summary>
''' xUnit does not run test classes of the same collection in parallel, which matters because they
''' all share one database.
''' </summary>
<Collection("Database")>
Public Class CurrencyTests
    Private ReadOnly currency As New dsFaCurrency
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own company and the
    ''' company-filtered loads see only that test's currencies.
    ''' </summary>
    Private ReadOnly company As String = Guid.NewGuid().ToString()

    Private Function NewCurrency() As Guid
        Dim id = Guid.NewGuid()
        ' The next CID is computed inside the insert as MAX+1. On an empty table, ISNULL turns the
        ' null maximum into 0, so the first CID is 1.
        Db.Execute("INSERT INTO Currency (CID, CurrencyID, Code, Name, Symbol, CompanyID, [DEFAULT]) " &
                   "SELECT ISNULL(MAX(CID), 0) + 1, @p0, 'C1', 'First', '$', @p1, 'N' FROM Currency", id, company)
        Return id
    End Function

    Private Sub AddPeriod(id As Guid, fromDate As Date, toDate As Date, rate As Decimal)
        Db.Execute("INSERT INTO CurrencyDtls (CurrencyId, FromDate, ToDate, PExchangeRate, SExchangeRate, ExchangeRate) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p3, @p3)", id, fromDate, toDate, rate)
    End Sub

    <Fact>
    Public Sub ListsCurrenciesInCidOrder()
        Dim id = NewCurrency()
        For Each table As DataTable In {currency.frmFaCurrency_Load(company).Tables("FaCurrencyMstr"), currency.ShowCurrencyGrid().Tables("FaShowCurrencyGrid")}
            Dim row = table.Select("CurrencyID = '" & id.ToString() & "'").Single()
            Assert.Equal("First", row("Name"))
            ' Compares the CID column with a sorted copy of itself, which holds only when the rows
            ' come back in ascending CID order.
            Assert.Equal(table.AsEnumerable().Select(Function(r) CInt(r("CID"))).OrderBy(Function(c) c), table.AsEnumerable().Select(Function(r) CInt(r("CID"))))
        Next
    End Sub

    <Fact>
    Public Sub AddsCurrencyWithNextCid()
        NewCurrency()
        ' NewCurrency runs first so the table is never empty and last is a real maximum. The save
        ' is then expected to assign last+1.
        Dim last = CInt(Db.Query("SELECT MAX(CID) FROM Currency").Rows(0)(0))
        Dim code = Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal(" Data Saved Successfully", currency.cmdSave_Click("Added", code, company))
        Dim row = Db.Query("SELECT CID, Name, [DEFAULT] FROM Currency WHERE Code = @p0", code).Rows(0)
        Assert.Equal(last + 1, CInt(row("CID")))
        Assert.Equal("N", row("DEFAULT"))
    End Sub

    <Fact>
    Public Sub AddsTheFirstCurrencyAsCid1()
        ' Empties the table so the save takes the empty-table path, where the new CID must be 1.
        Db.Execute("DELETE FROM Currency")
        Assert.Equal(" Data Saved Successfully", currency.cmdSave_Click("First", "FIRST", company))
        Assert.Equal(1, CInt(Db.Query("SELECT CID FROM Currency WHERE Code = 'FIRST'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RenamesCurrency()
        Dim id = NewCurrency()
        currency.cmdSaveEdit_Click("Renamed", "C2", company, id.ToString())
        Dim row = Db.Query("SELECT Code, Name FROM Currency WHERE CurrencyID = @p0", id).Rows(0)
        Assert.Equal("C2", row("Code"))
        Assert.Equal("Renamed", row("Name"))
    End Sub

    <Fact>
    Public Sub ViewsPeriodsSharingADayWithTheRange()
        Dim id = NewCurrency()
        AddPeriod(id, #1/10/2024#, #1/20/2024#, 1D)
        AddPeriod(id, #2/1/2024#, #2/10/2024#, 2D)
        AddPeriod(id, #3/1/2024#, #3/31/2024#, 3D)
        ' For the range Jan 20 to Feb 5, the Jan 10 to Jan 20 period shares Jan 20 and the Feb 1
        ' to Feb 10 period shares Feb 1 to 5. The March period shares no day, so the rates are {1,
        ' 2}. The second call's range falls inside March only, giving one row.
        Dim rates = currency.CmdViewDetails_Click(#1/20/2024#, #2/5/2024#, id.ToString()).Tables("FaCurrencyDetails") _
            .AsEnumerable().Select(Function(r) CDec(r("ExchangeRate"))).OrderBy(Function(r) r).ToArray()
        Assert.Equal({1D, 2D}, rates)
        Assert.Single(currency.CmdViewDetails_Click(#3/10/2024#, #3/12/2024#, id.ToString()).Tables(0).Rows)
    End Sub

    <Fact>
    Public Sub AddsRatePeriod()
        Dim id = NewCurrency()
        ' The assertion below shows the second of the three rates (2.5) lands in SExchangeRate.
        currency.CmdSaveDetails_Click(#4/1/2024#, #4/30/2024#, 1.5D, 2.5D, 2D, id.ToString())
        Dim row = currency.CurrencyExchnageDate(id.ToString()).Tables("FaCurrencyExchnageDate").Rows.Cast(Of DataRow).Single()
        Assert.Equal(#4/1/2024#, row("FromDate"))
        Assert.Equal(#4/30/2024#, row("ToDate"))
        Assert.Equal(2.5D, CDec(row("SExchangeRate")))
        Assert.Single(currency.ShowCurrencyGridDetails(id.ToString()).Tables("FaShowCurrencyGridDetails").Rows)
    End Sub

    <Fact>
    Public Sub ReplacesOverlappingPeriods()
        Dim id = NewCurrency()
        AddPeriod(id, #1/1/2024#, #2/15/2024#, 1D)
        AddPeriod(id, #2/16/2024#, #3/31/2024#, 2D)
        AddPeriod(id, #2/5/2024#, #2/6/2024#, 9D)
        ' With the new range Feb 1 to Feb 29 at rate 5, the Jan 1 to Feb 15 period is cut back to
        ' Jan 31 and the Feb 16 to Mar 31 period starts at Mar 1 instead. The Feb 5 to 6 period
        ' lies wholly inside the range and is removed.
        currency.cmdSaveEditDetails_Click(#2/1/2024#, #2/29/2024#, 5D, 5D, 5D, id.ToString())
        Dim periods = Function() Db.Query("SELECT FromDate, ToDate, ExchangeRate FROM CurrencyDtls WHERE CurrencyId = @p0 ORDER BY FromDate", id) _
            .AsEnumerable().Select(Function(r) String.Format("{0:MMdd}-{1:MMdd HH:mm}:{2:0}", r("FromDate"), r("ToDate"), r("ExchangeRate"))).ToArray()
        Assert.Equal({"0101-0131 00:00:1", "0201-0229 00:00:5", "0301-0331 00:00:2"}, periods())
        ' A range inside one period, given with a time of day, keeps the period's days on both sides.
        currency.cmdSaveEditDetails_Click(#3/10/2024 9:30:00 AM#, #3/20/2024 9:30:00 AM#, 7D, 7D, 7D, id.ToString())
        ' The 9:30 range splits March into Mar 1 to 9 at rate 2, Mar 10 to 20 at rate 7 and Mar 21
        ' to 31 at rate 2. All ToDates are stored at 00:00.
        Assert.Equal({"0101-0131 00:00:1", "0201-0229 00:00:5", "0301-0309 00:00:2", "0310-0320 00:00:7", "0321-0331 00:00:2"}, periods())
    End Sub
End Class

<Collection("Database")>
Public Class DocTypeAccountLocationTests
    Private ReadOnly links As New dsfaDocTypeAccountLocation

    <Fact>
    Public Sub ListsDocumentTypes()
        ' A six-character slice of a new Guid gives a DocType code no other test row uses, so the
        ' filter below matches exactly one row.
        Dim code = Guid.NewGuid().ToString("N").Substring(0, 6)
        Db.Execute("INSERT INTO FaDocTypeMstr (DocType, Description) VALUES (@p0, 'Test type')", code)
        Assert.Single(links.frmfaDocTypeAccountLocation_Load().Tables("FaDocTypeMstr").Select("DocType = '" & code & "'"))
    End Sub

    <Fact>
    Public Sub LinksAndUnlinksAccountLocations()
        Dim account = Guid.NewGuid(), location = Guid.NewGuid(), accountLocation = Guid.NewGuid()
        Dim name = "Acc " & account.ToString()
        Db.Execute("INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, AccountType, isSystem, isCtrlAccount) VALUES (@p0, 'A1', @p1, 'GLDR', 0, 0)", account, name)
        Db.Execute("INSERT INTO comLocMstr (LocationID, LocName) VALUES (@p0, 'Loc')", location)
        Db.Execute("INSERT INTO faAccountLocation (AccountLocationID, AccountID, LocationID) VALUES (@p0, @p1, @p2)", accountLocation, account, location)
        ' CmdAddRemove_Click takes the links to change as a DataSet whose first table has an
        ' AccountLocationID column. Here it holds only the link created above.
        Dim pairs As New DataSet
        pairs.Tables.Add().Columns.Add("AccountLocationID", GetType(Guid))
        pairs.Tables(0).Rows.Add(accountLocation)

        ' Reads the DocType that tvw_DoubleClick("JV") reports for this test's account. The
        ' assertions show it is DBNull while unlinked, "JV" after a call with True, and DBNull
        ' again after a call with False.
        Dim docType = Function() links.tvw_DoubleClick("JV").Tables("faChartOfAccounts").Select("AccountName = '" & name & "'").Single()("DocType")
        Assert.Equal(DBNull.Value, docType())
        links.CmdAddRemove_Click(pairs, "JV", True)
        Assert.Equal("JV", docType())
        links.CmdAddRemove_Click(pairs, "JV", False)
        Assert.Equal(DBNull.Value, docType())
    End Sub
End Class
