Imports System.ComponentModel
Imports System.Threading
Imports renleNo

''' <summary>
''' renleNo's three proxies against garsaLor's web services under the xsp4 stand-in, each call made
''' synchronously and through its ...Async call and ...Completed event.
''' </summary>
<Collection("Database")>
Public Class WebServiceTests
    Implements IClassFixture(Of WebServiceFixture)

    Private ReadOnly monthClose As wsMonthClose.wsMonthClose
    Private ReadOnly approve As WsProductionApprove.WsProductionApprove
    Private ReadOnly import As WsProductImport.WsProductImport

    ''' <summary>
    ''' Each proxy's Url is replaced with the fixture's address, so every call reaches the server
    ''' the fixture started on its free port. xUnit builds a new instance of this class for each
    ''' test, so each test gets fresh proxies. The handlers a test adds to their Completed events
    ''' therefore do not carry over into later tests.
    ''' </summary>
    Public Sub New(web As WebServiceFixture)
        monthClose = New wsMonthClose.wsMonthClose With {.Url = web.Url("wsMonthClose")}
        approve = New WsProductionApprove.WsProductionApprove With {.Url = web.Url("WsProductionApprove")}
        import = New WsProductImport.WsProductImport With {.Url = web.Url("WsProductImport")}
    End Sub

    ''' <summary>Starts an ...Async call (start hooks the event to raise and calls it) and waits for its event.</summary>
    Private Shared Function Completed(Of T As AsyncCompletedEventArgs)(start As Action(Of Action(Of T))) As T
        ' Stays Nothing until the callback runs. If the wait times out, the Assert.True below
        ' fails before result is dereferenced.
        Dim result As T = Nothing
        ' A thread-safe signal is needed because the Completed event can arrive on a thread-pool
        ' thread while this thread blocks in Wait.
        Dim done As New ManualResetEventSlim
        ' With no context the event is raised on the thread pool, not posted to the runner's.
        SynchronizationContext.SetSynchronizationContext(Nothing)
        ' The caller's lambda receives this callback, hooks it to the proxy's Completed event, and
        ' then calls the ...Async method. The handler is therefore in place before the call can
        ' finish.
        start(Sub(e)
                  result = e
                  done.Set()
              End Sub)
        ' The 60-second bound turns a lost event into a test failure instead of a hung run.
        Assert.True(done.Wait(TimeSpan.FromSeconds(60)), "no Completed event")
        ' A server fault arrives in Error rather than as a thrown exception. It is checked here so
        ' that callers can read Result directly.
        Assert.Null(result.Error)
        Return result
    End Function

    ''' <summary>
    ''' Produces the default 36-character hyphenated GUID text. Callers take Substring(0, 8) when
    ''' they need a short code, which gives the first eight hex digits.
    ''' </summary>
    Private Shared Function NewId() As String
        Return Guid.NewGuid().ToString()
    End Function

    ''' <summary>Year yearNo of one location and module, periods P1..P12 of 2020 + yearNo, with only period
    ''' open unlocked (none for 0). Returns the YearPK, then the YearPeriodID of each period.</summary>
    Private Shared Function AddYear(location As String, moduleId As String, yearNo As Integer, open As Integer) As String()
        ' Thirteen slots: index 0 holds the YearPK and indexes 1 to 12 hold the period ids, so
        ' ids(n) is period n.
        Dim ids(12) As String
        ids(0) = NewId()
        ' The year row is unlocked ('N') whenever any period is open. With open = 0 the whole year
        ' is locked, as in a following year that month close has not yet reached.
        Db.Execute("INSERT INTO comYearMstr (YearPK, YearID, Name, LocationID, ModuleID, LOCKED) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                   ids(0), yearNo, "Year " & yearNo, location, moduleId, If(open > 0, "N", "Y"))
        For period = 1 To 12
            ids(period) = NewId()
            ' Calendar year is 2020 + yearNo. For example, yearNo 1 and period 5 give 1 May 2021,
            ' which is why the tests log in on #5/31/2021#.
            Dim first As New Date(2020 + yearNo, period, 1)
            ' UPTO_DATE is the month's last day: first.AddMonths(1).AddDays(-1). For period 12 of
            ' year 1 this is 1 Jan 2022 minus one day, or 31 Dec 2021. Only the period equal to
            ' open gets LOCKED 'N'.
            Db.Execute("INSERT INTO comMonthMstr (YearPeriodID, YearPK, YearID, PERIODID, NAME, FROMDATE, UPTO_DATE, LOCKED, ModuleID, LocationID) " &
                       "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                       ids(period), ids(0), yearNo, period, "P" & period, first, first.AddMonths(1).AddDays(-1), If(period = open, "N", "Y"), moduleId, location)
        Next
        Return ids
    End Function

    ''' <summary>The periods left unlocked at a location, as "YearID/PERIODID".</summary>
    Private Shared Function OpenPeriods(location As String) As String()
        ' Yields strings such as "1/6" for YearID 1, PERIODID 6. Because each test uses a fresh
        ' GUID location, only that test's periods are returned.
        Return Db.Query("SELECT YearID, PERIODID FROM comMonthMstr WHERE LocationID = @p0 AND LOCKED = 'N'", location).
            AsEnumerable().Select(Function(r) CStr(r("YearID")) & "/" & CStr(r("PERIODID"))).ToArray()
    End Function

    <Fact>
    Public Sub ChecksLoginDateAndClosesMonth()
        ' Fresh GUIDs keep this test's rows apart from every other test sharing the database.
        Dim location = NewId(), moduleId = NewId()
        ' Year 1 (2021) with P5 the only open period.
        Dim year = AddYear(location, moduleId, 1, 5)
        Const Prompt = "Do you want to do a month close operation? This would change the current month P5 to the next month"
        ' A login date equal to P5's last day, 31 May 2021, gets the month-close prompt. One day
        ' earlier, 30 May, gets a message starting "Sorry ".
        Assert.Equal(Prompt, monthClose.CheckDate(moduleId, location, year(0), #5/31/2021#, year(5)))
        Assert.StartsWith("Sorry ", monthClose.CheckDate(moduleId, location, year(0), #5/30/2021#, year(5)))
        Assert.Equal(Prompt, Completed(Of wsMonthClose.CheckDateCompletedEventArgs)(
            Sub(raise)
                AddHandler monthClose.CheckDateCompleted, Sub(s, e) raise(e)
                monthClose.CheckDateAsync(moduleId, location, year(0), #5/31/2021#, year(5))
            End Sub).Result)

        Const Closed = "Month end applied Successfully. Please log in with the next accounting month the next time"
        ' Closing P5 leaves P6 as the only unlocked period. The async call below relies on this
        ' state, so the two calls must stay in this order.
        Assert.Equal(Closed, monthClose.ChangeMonth("CO", moduleId, location, year(0), #5/31/2021#))
        Assert.Equal({"1/6"}, OpenPeriods(location))
        Assert.Equal(Closed, Completed(Of wsMonthClose.ChangeMonthCompletedEventArgs)(
            Sub(raise)
                AddHandler monthClose.ChangeMonthCompleted, Sub(s, e) raise(e)
                ' The login date is P6's last day, 30 June 2021. Closing P6 moves the open period
                ' to P7.
                monthClose.ChangeMonthAsync("CO", moduleId, location, year(0), #6/30/2021#)
            End Sub).Result)
        Assert.Equal({"1/7"}, OpenPeriods(location))
    End Sub

    <Fact>
    Public Sub ClosesYearAfterPeriod12()
        Const Closed = "Month end and Year end applied Successfully. Please log in with the next accounting year the next time"
        ' The same scenario runs once synchronously and once through the event. Each pass uses a
        ' new location and module, so the second pass does not see the first pass's closed year.
        For Each viaAsync As Boolean In {False, True}
            Dim location = NewId(), moduleId = NewId()
            Dim year1 = AddYear(location, moduleId, 1, 12)
            ' Year 2 starts fully locked. Closing P12 of year 1 is expected to lock year 1 and
            ' unlock year 2 together with its P1.
            Dim year2 = AddYear(location, moduleId, 2, 0)
            If viaAsync Then
                Assert.Equal(Closed, Completed(Of wsMonthClose.ChangeMonthCompletedEventArgs)(
                    Sub(raise)
                        AddHandler monthClose.ChangeMonthCompleted, Sub(s, e) raise(e)
                        monthClose.ChangeMonthAsync("CO", moduleId, location, year1(0), #12/31/2021#)
                    End Sub).Result)
            Else
                Assert.Equal(Closed, monthClose.ChangeMonth("CO", moduleId, location, year1(0), #12/31/2021#))
            End If
            Assert.Equal({"2/1"}, OpenPeriods(location))
            Assert.Equal("Y", Db.Query("SELECT LOCKED FROM comYearMstr WHERE YearPK = @p0", year1(0)).Rows(0)(0))
            Assert.Equal("N", Db.Query("SELECT LOCKED FROM comYearMstr WHERE YearPK = @p0", year2(0)).Rows(0)(0))
        Next
        ' With no year 2 at this location, the close is refused and P12 stays open.
        Dim lastLocation = NewId(), lastModule = NewId(), lastYear = AddYear(lastLocation, lastModule, 1, 12)
        Assert.Equal("Sorry we have no more accounting periods after this year", monthClose.ChangeMonth("CO", lastModule, lastLocation, lastYear(0), #12/31/2021#))
        Assert.Equal({"1/12"}, OpenPeriods(lastLocation))
    End Sub

    <Fact>
    Public Sub GetsMonthsLocationAndYears()
        Dim location = NewId(), moduleId = NewId(), code = NewId().Substring(0, 8)
        Db.Execute("INSERT INTO comLocMstr (LocationID, Code, Name) VALUES (@p0, @p1, 'Works')", location, code)
        Dim year1 = AddYear(location, moduleId, 1, 3)
        AddYear(location, moduleId, 2, 0)

        ' Holds the synchronous and the event-delivered results, so that both go through the same
        ' checks.
        Dim months = {monthClose.GetMonthsDetails(location, year1(0)),
            Completed(Of wsMonthClose.GetMonthsDetailsCompletedEventArgs)(
                Sub(raise)
                    AddHandler monthClose.GetMonthsDetailsCompleted, Sub(s, e) raise(e)
                    monthClose.GetMonthsDetailsAsync(location, year1(0))
                End Sub).Result}
        For Each ds As DataSet In months
            Dim rows = ds.Tables("MonthDetails").AsEnumerable()
            ' Rows come back in period order 1 to 12, and only P3, the open period, has LOCKED
            ' 'N'.
            Assert.Equal(Enumerable.Range(1, 12), rows.Select(Function(r) CInt(r("PERIODID"))))
            Assert.Equal({"P3"}, rows.Where(Function(r) r("LOCKED") = "N").Select(Function(r) CStr(r("NAME"))))
        Next

        Dim locations = {monthClose.FillLoc(location, code),
            Completed(Of wsMonthClose.FillLocCompletedEventArgs)(
                Sub(raise)
                    AddHandler monthClose.FillLocCompleted, Sub(s, e) raise(e)
                    monthClose.FillLocAsync(location, code)
                End Sub).Result}
        For Each ds As DataSet In locations
            ' Single() fails on zero or several rows, so the lookup by id and code must match
            ' exactly the one location inserted above.
            Assert.Equal("Works", ds.Tables("Location").Rows.Cast(Of DataRow).Single()("Name"))
        Next

        Dim years = {monthClose.FillYear(location),
            Completed(Of wsMonthClose.FillYearCompletedEventArgs)(
                Sub(raise)
                    AddHandler monthClose.FillYearCompleted, Sub(s, e) raise(e)
                    monthClose.FillYearAsync(location)
                End Sub).Result}
        For Each ds As DataSet In years
            ' Both years of the location are returned, ordered by YearID.
            Assert.Equal({1, 2}, ds.Tables("Year").AsEnumerable().Select(Function(r) CInt(r("YearID"))))
        Next
    End Sub

    <Fact>
    Public Sub WritesBackPeriods()
        Dim location = NewId(), moduleId = NewId()
        Dim year = AddYear(location, moduleId, 1, 1)
        ' The service's own table is edited and sent back. Rows follow period order, so Rows(0) is
        ' P1, the period AddYear opened. After the change P2 is the only open period.
        Dim months = monthClose.GetMonthsDetails(location, year(0)).Tables("MonthDetails")
        months.Rows(0)("LOCKED") = "Y"
        months.Rows(1)("LOCKED") = "N"
        Assert.Equal("Saved Successfully", monthClose.updateData(months))
        Assert.Equal({"1/2"}, OpenPeriods(location))

        ' The same table is reused for the async call. Row 0 still holds the 'Y' set above, so
        ' after this change P3 is the only open period.
        months.Rows(1)("LOCKED") = "Y"
        months.Rows(2)("LOCKED") = "N"
        Assert.Equal("Saved Successfully", Completed(Of wsMonthClose.updateDataCompletedEventArgs)(
            Sub(raise)
                AddHandler monthClose.updateDataCompleted, Sub(s, e) raise(e)
                monthClose.updateDataAsync(months)
            End Sub).Result)
        Assert.Equal({"1/3"}, OpenPeriods(location))
    End Sub

    <Fact>
    Public Sub OpensAndApprovesBatches()
        ' The tag is "B" plus six hex digits. It serves as the DocumentType that OpenBatches is
        ' queried with, and it is appended to each BatchNo to keep batch numbers unique.
        Dim location = NewId(), formTag = "B" & NewId().Substring(0, 6)
        Dim unitId = NewId(), productId = NewId(), plantId = NewId()
        Db.Execute("INSERT INTO Code (CodeID, Code, Name) VALUES (@p0, 'KG', 'Kilogram')", unitId)
        Db.Execute("INSERT INTO Product (ProductID, Code, Name, UnitID) VALUES (@p0, @p1, 'Bulk', @p2)", productId, NewId().Substring(0, 8), unitId)
        Db.Execute("INSERT INTO Plant (PlantID, Code, Name, LocationID) VALUES (@p0, 'PL', 'Plant', @p1)", plantId, location)
        ' Links the product to the plant with a batch size of 1000.
        Db.Execute("INSERT INTO ProductPlant (PlantProductID, PlantID, SemiProductID, BatchSize) VALUES (@p0, @p1, @p2, 1000)", NewId(), plantId, productId)
        For Each batch As String In {"B1", "B2"}
            Dim documentId = NewId()
            Db.Execute("INSERT INTO Document (DocumentID, DocumentType, LocationID) VALUES (@p0, @p1, @p2)", documentId, formTag, location)
            ' Both orders start in 'PrdnEnd' status, which is the state OpenBatches lists. After
            ' approval the check below expects 'PrdnApp'.
            Db.Execute("INSERT INTO ProductionOrder (ProductionOrderID, SemiProductID, PlantID, DocumentID, BatchNo, ContractorBatchNo, StatusProduction, ActualProductionQty, ActualYeild) " &
                       "VALUES (@p0, @p1, @p2, @p3, @p4, '', 'PrdnEnd', 980, 98)", NewId(), productId, plantId, documentId, batch & formTag)
        Next

        Dim batches = approve.OpenBatches(formTag, location).Tables("Approve")
        Assert.Equal(2, batches.Rows.Count)
        Dim opened = Completed(Of WsProductionApprove.OpenBatchesCompletedEventArgs)(
            Sub(raise)
                AddHandler approve.OpenBatchesCompleted, Sub(s, e) raise(e)
                approve.OpenBatchesAsync(formTag, location)
            End Sub).Result.Tables("Approve")
        ' The ids are sorted before comparing, so the two calls only need to return the same set
        ' of orders, not the same order.
        Assert.Equal(batches.AsEnumerable().Select(Function(r) CStr(r("ProductionOrderID"))).OrderBy(Function(id) id),
                     opened.AsEnumerable().Select(Function(r) CStr(r("ProductionOrderID"))).OrderBy(Function(id) id))

        ' The caller marks each batch to approve in the table that UpdateData reads.
        Dim toApprove = Function(order As DataRow)
                            ' UpdateData gets a fresh DataSet holding one untyped string row per
                            ' batch, with "Y" in the yn column marking it for approval.
                            Dim ds As New DataSet
                            Dim table = ds.Tables.Add("Approve")
                            For Each column As String In {"ProdOrdId", "yn", "BatchNo", "BatchSize"}
                                table.Columns.Add(column)
                            Next
                            table.Rows.Add(order("ProductionOrderID"), "Y", order("BatchNo"), order("BatchSize"))
                            Return ds
                        End Function
        ' The leading space is part of the message the service returns.
        Assert.Equal(" Approved Successfully", approve.UpdateData(toApprove(batches.Rows(0))))
        Assert.Equal(" Approved Successfully", Completed(Of WsProductionApprove.UpdateDataCompletedEventArgs)(
            Sub(raise)
                AddHandler approve.UpdateDataCompleted, Sub(s, e) raise(e)
                approve.UpdateDataAsync(toApprove(batches.Rows(1)))
            End Sub).Result)
        For Each order As DataRow In batches.Rows.Cast(Of DataRow)
            Assert.Equal("PrdnApp", Db.Query("SELECT StatusProduction FROM ProductionOrder WHERE ProductionOrderID = @p0", order("ProductionOrderID")).Rows(0)(0))
        Next
        ' Once both orders are approved, neither is listed any more.
        Assert.Equal(0, approve.OpenBatches(formTag, location).Tables("Approve").Rows.Count)
    End Sub

    ''' <summary>A product type, class and unit, named with names new to the masters.</summary>
    Private Shared Function AddMasters() As String()
        ' The eight-digit suffix makes every code and name new, so lookups by name match only this
        ' call's masters. Indexes 0 to 2 of the result are names; index 3 is the ProductType id.
        Dim suffix = NewId().Substring(0, 8)
        Dim typeId = NewId(), unitTypeId = NewId()
        Db.Execute("INSERT INTO ProductType (ProductTypeID, Code, Name) VALUES (@p0, @p1, @p2)", typeId, "T" & suffix, "Type " & suffix)
        Db.Execute("INSERT INTO ProductClass (ProductClassID, Code, Name) VALUES (@p0, @p1, @p2)", NewId(), "C" & suffix, "Class " & suffix)
        ' A new CodeType row named 'Unit' is added on every call, each with its own id.
        Db.Execute("INSERT INTO CodeType (CodeTypeID, Code, Name) VALUES (@p0, 'Unit', 'Unit')", unitTypeId)
        Db.Execute("INSERT INTO Code (CodeID, CodeTypeID, Code, Name) VALUES (@p0, @p1, @p2, @p3)", NewId(), unitTypeId, "U" & suffix, "Unit " & suffix)
        Return {"Type " & suffix, "Class " & suffix, "Unit " & suffix, typeId}
    End Function

    ''' <summary>A product sheet as the import screen reads it: a good row and a bad one.</summary>
    Private Shared Function Sheet(masters As String(), goodCode As String, badCode As String) As DataSet
        Dim ds As New DataSet
        Dim table = ds.Tables.Add("Product")
        For Each column As String In {"Code", "Name", "ProductType", "ProductClass", "Unit"}
            table.Columns.Add(column)
        Next
        table.Rows.Add(goodCode, "Name " & goodCode, masters(0), masters(1), masters(2))
        ' The bad row names an unknown product type. In ValidatesProducts it also reuses an
        ' existing code, so it must collect two remarks.
        table.Rows.Add(badCode, "Name " & badCode, "No such type", masters(1), masters(2))
        Return ds
    End Function

    <Fact>
    Public Sub ValidatesProducts()
        Dim masters = AddMasters()
        Dim existing = NewId().Substring(0, 8)
        Db.Execute("INSERT INTO Product (ProductID, Code, Name) VALUES (@p0, @p1, @p2)", NewId(), existing, "Name of " & existing)
        Dim products = Sheet(masters, NewId().Substring(0, 8), existing)
        Dim results = {import.cmdValidate_Click(products),
            Completed(Of WsProductImport.cmdValidate_ClickCompletedEventArgs)(
                Sub(raise)
                    AddHandler import.cmdValidate_ClickCompleted, Sub(s, e) raise(e)
                    import.cmdValidate_ClickAsync(products)
                End Sub).Result}
        For Each ds As DataSet In results
            Dim good = ds.Tables(0).Rows(0), bad = ds.Tables(0).Rows(1)
            Assert.Equal("", good("Remarks"))
            ' The returned id is lowercased because masters(3) comes from Guid.ToString(), which
            ' is lowercase.
            Assert.Equal(masters(3), good("ProductTypeID").ToString().ToLowerInvariant())
            Assert.Contains("Code already exists", CStr(bad("Remarks")))
            Assert.Contains("Product Type not found", CStr(bad("Remarks")))
        Next
    End Sub

    <Fact>
    Public Sub ImportsProducts()
        Dim masters = AddMasters()
        Dim plantId = NewId(), plantCode = NewId().Substring(0, 8)
        Db.Execute("INSERT INTO Plant (PlantID, Code, Name) VALUES (@p0, @p1, 'Plant')", plantId, plantCode)
        For Each viaAsync As Boolean In {False, True}
            ' Fresh codes on each pass keep the second import from colliding with the products of
            ' the first.
            Dim good = NewId().Substring(0, 8), bad = NewId().Substring(0, 8)
            Dim products = Sheet(masters, good, bad)
            Dim plants As New DataSet
            Dim table = plants.Tables.Add("ProductPlant")
            For Each column As String In {"ProductCode", "PlantCode", "BatchSize"}
                table.Columns.Add(column)
            Next
            ' Untyped DataColumns hold the batch size as the string "250". The database is
            ' expected to store it as the number 250.
            table.Rows.Add(good, plantCode, "250")
            table.Rows.Add(bad, plantCode, "250")
            ' VB's If operator evaluates only the chosen branch, so each pass calls the service
            ' exactly once.
            Dim message = If(viaAsync,
                Completed(Of WsProductImport.cmdImport_ClickCompletedEventArgs)(
                    Sub(raise)
                        AddHandler import.cmdImport_ClickCompleted, Sub(s, e) raise(e)
                        import.cmdImport_ClickAsync(products, plants)
                    End Sub).Result,
                import.cmdImport_Click(products, plants))
            ' Only the good row is imported. The bad row fails on its unknown product type, which
            ' the COUNT check below confirms.
            Assert.Equal("1 Products Imported Successfully", message)
            ' The ids are cast to varchar so that ProductID can be passed back as a query
            ' parameter and ProductTypeID compared as text.
            Dim product = Db.Query("SELECT cast(ProductID as varchar(50)) AS ProductID, cast(ProductTypeID as varchar(50)) AS ProductTypeID FROM Product WHERE Code = @p0", good).Rows.Cast(Of DataRow).Single()
            Assert.Equal(masters(3), CStr(product("ProductTypeID")).ToLowerInvariant())
            Dim plant = Db.Query("SELECT BatchSize FROM ProductPlant WHERE SemiProductID = @p0 AND PlantID = @p1", product("ProductID"), plantId).Rows.Cast(Of DataRow).Single()
            Assert.Equal(250D, Convert.ToDecimal(plant("BatchSize")))
            Assert.Equal(0, CInt(Db.Query("SELECT COUNT(*) FROM Product WHERE Code = @p0", bad).Rows(0)(0)))
        Next
    End Sub
End Class
