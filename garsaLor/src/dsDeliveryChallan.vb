Imports System.Data.SqlClient

Public Class dsDeliveryChallan

    ''' <summary>
    ''' Builds the lookup data for a challan form as one DataSet with three tables: DCType holds all
    ''' challan definitions, Transport holds all transporters, and Currency holds the company's
    ''' currencies. DCType and Transport are sorted by name. GUID keys are cast to varchar(50) so
    ''' the tables carry them as strings. Only the currency query is filtered; definitions and
    ''' transports are returned for every company and location.
    ''' </summary>
    Public Function FillDCTrans(ByVal dtLoginDate As Date, ByVal strCompanyID As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try

            ' DCType includes each definition's IsAccountingEffect, IsExciseUpdate and IsSystem
            ' flags. Its ledger, location and type IDs are returned as strings so the form can
            ' bind them directly.
            strSQLQuery = "Select Cast(DeliveryChallanDefination.DeliveryChallanDefinationID as Varchar(50)) as " & _
                " DeliveryChallanDefinationID,Code,Name,StartDate,EndDate,Cast(DeliveryChallanDefination.LedgerID as Varchar(50)) as LedgerID,Cast(DeliveryChallanDefination.LocationID as Varchar(50)) as LocationID," & _
                "Cast(DeliveryChallanDefination.DelivaryChallanTypeID as Varchar(50)) as DelivaryChallanTypeID,IsAccountingEffect," & _
                "IsExciseUpdate,IsSystem From DeliveryChallanDefination Order By Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
            End With
            ' The one command and adapter serve all three queries, and only CommandText changes
            ' between them. The first two queries run with the Parameters collection still empty,
            ' and it is cleared before the currency query adds @CompanyID.
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "DCType")
            End If

            strSQLQuery = "Select Cast(Transport.TransportID as Varchar(50)) as TransportID,Code,Name,StartDate,EndDate," & _
                "Cast(Transport.LocationID as Varchar(50)) as LocationID From Transport Order By Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "Transport")
            End If

            ' The left join keeps every currency of the company even when no CurrencyDtls row
            ' covers the login date; PExchangeRate is then NULL. If two rate rows overlap that
            ' date, the currency appears twice. The date is written into the SQL as a 'MM/dd/yyyy'
            ' literal, so the server must read it month first.
            strSQLQuery = " "
            strSQLQuery = strSQLQuery & " SELECT CAST(Currency.CurrencyID AS varchar(50)) AS CurrencyID, Currency.Code, CurrencyDtls.PExchangeRate, [DEFAULT]"
            strSQLQuery = strSQLQuery & " FROM Currency Left JOIN"
            strSQLQuery = strSQLQuery & " CurrencyDtls ON Currency.CurrencyID = CurrencyDtls.CurrencyId"
            strSQLQuery = strSQLQuery & " AND ('" & dtLoginDate.ToString("MM/dd/yyyy") & "' between FromDate and ToDate)"
            strSQLQuery = strSQLQuery & " WHERE (Currency.CompanyID = @CompanyID) "

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                .Parameters.Clear()
                ' If(strCompanyID, "") sends an empty string when the ID is Nothing. AddWithValue
                ' with a null value would leave the parameter unset and fail at execution.
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            End With

            da.SelectCommand = cmd
            da.Fill(ds, "Currency")
            FillDCTrans = ds
            ' Setting the local ds to Nothing does not discard the result, because the function's
            ' return value already holds the reference to the DataSet.
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        ' This runs after the Try on both success and failure, so the connection is closed before
        ' any rethrow below.
        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            ' The new ApplicationException keeps the original message and appends the class name
            ' and the failing method's name from TargetSite. It does not carry the original
            ' exception object or its stack trace.
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns four tables for choosing the other party of a challan: Customer (all customers),
    ''' Location, Location1 and Supplier (all suppliers). Location and Location1 split the location
    ''' master around StrLocID. Location holds every other location, Location1 only the matching
    ''' one, so together they cover all locations. The customer and supplier lists are unfiltered
    ''' and sorted by name.
    ''' </summary>
    Public Function FillSuppliers(ByVal StrLocID As String, ByVal dtLoginDate As Date, ByVal strCompanyID As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try


            strSQLQuery = "Select Cast(comCustomermstr.CustomerID as Varchar(50)) as CustomerID,CustomerCode,CustomerName"
            strSQLQuery = strSQLQuery & " From comCustomermstr Order By CustomerName"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
            End With
            ' The customer query needs no parameters. The collection is still empty at this point,
            ' and each later query clears it before adding its own.
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "Customer")
            End If


            strSQLQuery = "Select Cast(comLocmstr.LocationID as Varchar(50)) as LocationID,Code,Name from comLocmstr where comLocmstr.LocationID <> @LocationID Order By Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                ' Clearing before each location query keeps exactly one @LocationID in the
                ' collection, because both Location and Location1 use that same parameter name.
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "Location")
            End If

            strSQLQuery = "Select Cast(comLocmstr.LocationID as Varchar(50)) as LocationID,Code,Name from comLocmstr where LocationID=@LocationID"
            strSQLQuery = strSQLQuery & " Order By Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "Location1")
            End If

            strSQLQuery = "Select Cast(comSuppmstr.SupplierID as Varchar(50)) as SupplierID,SupplierCode,SupplierName from comSuppmstr"
            strSQLQuery = strSQLQuery & " Order By SupplierName"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                ' Clearing here removes the @LocationID left over from Location1, so the supplier
                ' query runs with no parameters.
                .Parameters.Clear()
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "Supplier")
            End If
            FillSuppliers = ds
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Lists every product standard (pharma group) with its Code value into table PharmaGroup,
    ''' ordered by standard name. The inner join to Code drops any ProductStandard whose StandardID
    ''' has no Code row. There is no WHERE clause, so standards of all products are returned, each
    ''' row carrying its ProductID.
    ''' </summary>
    Public Function FillPharmaGroup(ByVal StrProdID As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try

            strSQLQuery = "Select Cast(ProductStandard.ProductStandardID as Varchar(50)) as ProductStandardID,Cast(ProductStandard.ProductID as Varchar(50)) as ProductID," & _
            "Cast(ProductStandard.StandardID as Varchar(50)) as StandardID,ProductStandard.Name,Code.Code"
            strSQLQuery = strSQLQuery & " From ProductStandard Inner Join Code ON ProductStandard.StandardID = Code.CodeID"
            strSQLQuery = strSQLQuery & " Order By ProductStandard.Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "PharmaGroup")
            End If
            FillPharmaGroup = ds
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function


    ''' <summary>
    ''' Returns table ArNo: the lots (AR numbers) of one product in one store that still have a
    ''' positive BalanceQty. Each row includes the landed rate, with BalanceQty renamed
    ''' AvailableQty, and rows are ordered by AR number. A blank or 'N/A' StrStandardID drops the
    ''' standard filter, so lots of every standard are listed.
    ''' </summary>
    Public Function FillARNo(ByVal StrProdID As String, ByVal StrStandardID As String, ByVal StrStore As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try

            ' An empty StrProdID skips the query, and FillARNo is never assigned, so the caller
            ' gets Nothing rather than an empty DataSet. A Nothing string compares equal to "" in
            ' VB, so a Nothing product ID takes the same path.
            If StrProdID <> "" Then
                ' Trim makes padded values count too. For example, "   " and " N/A " both select
                ' the second query, which has no standard filter.
                If Trim(StrStandardID) <> "" And Trim(StrStandardID) <> "N/A" Then
                    strSQLQuery = "SELECT  Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID ,ArNumber,Cast(ProductAr.StandardID as Varchar(50)) as StandardID," & _
                    "LandedRate, BalanceQty AS AvailableQty From ProductAr Where (BalanceQty > 0) AND (ProductID = @ProductID) " & _
                    " And (StandardID = @StandardID) And ( StoreID = @StoreID) order by ARNumber"
                Else
                    strSQLQuery = "SELECT  Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID ,ArNumber,Cast(ProductAr.StandardID as Varchar(50)) as StandardID," & _
                    "LandedRate, BalanceQty AS AvailableQty From ProductAr Where (BalanceQty > 0) AND (ProductID = @ProductID)" & _
                    " And ( StoreID = @StoreID) order by ARNumber"
                End If
                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Connection = con
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductID", If(StrProdID, ""))
                    ' @StandardID is added in both branches; the second query simply has no
                    ' reference to it.
                    .Parameters.AddWithValue("@StandardID", If(StrStandardID, ""))
                    .Parameters.AddWithValue("@StoreID", If(StrStore, ""))
                End With
                If IsNothing(cmd.Connection) = False Then
                    da.SelectCommand = cmd
                    da.Fill(ds, "ArNo")
                End If
                FillARNo = ds
            End If
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Loads every Stock row written for one document into table Stock, with all GUID columns cast
    ''' to strings. Quantities, Cost, Status, IsPosted, RefQuantity and LCostFactor are returned as
    ''' stored. No order is requested, so row order is whatever the server returns.
    ''' </summary>
    Public Function GetStockData(ByVal strDocID As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try

            strSQLQuery = "Select Cast(Stock.StockID as Varchar(50)) as StockID,Cast(Stock.DocumentID as Varchar(50)) as DocumentID," & _
            "Cast(Stock.ProductID as Varchar(50)) as ProductID,Cast(Stock.StandardID as Varchar(50)) as StandardID," & _
            "Cast(Stock.ProductArID as Varchar(50)) as ProductArID,Batch,Cast(Stock.StoreID as Varchar(50)) as StoreID," & _
            "Cast(Stock.AccountID as Varchar(50)) as AccountID,InQuantity,OutQuantity,Source,Cost," & _
            "Cast(Stock.ReasonID as Varchar(50)) as ReasonID,Status,IsPosted,RefQuantity,LCostFactor From Stock"
            strSQLQuery = strSQLQuery & " Where DocumentID=@DocumentID"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", If(strDocID, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "Stock")
            End If
            GetStockData = ds
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the latest DocumentDate in Counters for a company and location, across every
    ''' document type and definition. MAX without GROUP BY always yields exactly one row, which
    ''' holds NULL when no counter matches. The fill gives no table name, so the result is the
    ''' adapter's default table "Table".
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet

        Dim ds As New DataSet
        Dim dsNew As DataSet
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing
        Dim strSQLQuery As String
        Try
            strSQLQuery = " Select max(DocumentDate) as DocumentDate from Counters where"
            strSQLQuery = strSQLQuery & " Counters.CompanyID = @CompanyID"
            strSQLQuery = strSQLQuery & " And Counters.LocationID = @LocationID"


            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds)
            End If
        Catch exerror As Exception
            ' Only the exception is recorded here. When one occurred it is rethrown below, so
            ' dsNew is returned only after a successful fill.
            mException = exerror
        End Try
        dsNew = ds
        ds = Nothing
        da = Nothing
        cmd = Nothing

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & Me.GetType.Name & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If
        Return dsNew
    End Function


    ''' <summary>
    ''' Reads the DocumentDate of the counters for delivery challans ('DC') of one company, location
    ''' and challan definition into table DocumentDate. The table has zero rows when no such counter
    ''' exists, so callers must check the row count before reading a value.
    ''' </summary>
    Public Function GetDocDate(ByVal StrCompID As String, ByVal StrLocID As String, ByVal StrDefID As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try

            strSQLQuery = " Select DocumentDate from Counters where DocumentType = 'DC'"
            strSQLQuery = strSQLQuery & " And Counters.CompanyID = @CompanyID"
            strSQLQuery = strSQLQuery & " And Counters.LocationID = @LocationID"
            strSQLQuery = strSQLQuery & " And Counters.DefinationID=@DefinationID"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(StrCompID, ""))
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
                .Parameters.AddWithValue("@DefinationID", If(StrDefID, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "DocumentDate")
            End If
            GetDocDate = ds
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Lists the products that have at least one lot with a positive BalanceQty in the given store
    ''' and location, with unit name and price, ordered by product name. DISTINCT collapses the
    ''' one-row-per-lot join. For example, a product with three qualifying lots in the store yields
    ''' one row. The left join to Code keeps products without a unit, returning UOM and UOMID as
    ''' NULL.
    ''' </summary>
    Public Function GetProduct(ByVal StrStoreID As String, ByVal StrLocID As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try

            strSQLQuery = "Select Distinct Cast(Product.ProductID as Varchar(50)) as ProductID,Product.Code,Product.Name," & _
            "Code.Name As UOM,Cast(Code.CodeID as Varchar(50)) as UOMID,Product.Price,Cast(ProductAr.StoreID as Varchar(50)) As Store"
            strSQLQuery = strSQLQuery & " FROM ProductAr INNER JOIN Product ON ProductAr.ProductID = Product.ProductID LEFT OUTER JOIN"
            strSQLQuery = strSQLQuery & " Code ON Product.UnitID = Code.CodeID"
            strSQLQuery = strSQLQuery & " WHERE(ProductAr.BalanceQty > 0) AND (ProductAr.LocationID = @LocationID)" & _
            " and (ProductAr.StoreID = @StoreID)"
            strSQLQuery = strSQLQuery & " Order By Product.Name"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                .Parameters.Clear()
                ' The parameters are named, so the order of these two AddWithValue calls need not
                ' match their order in the SQL.
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
                .Parameters.AddWithValue("@StoreID", If(StrStoreID, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "Product")
            End If
            GetProduct = ds
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns table Plant: the PlantIDs that ProductPlant links to the given ID through
    ''' SemiProductID. An ID may map to several plants or to none, giving several rows or an empty
    ''' table.
    ''' </summary>
    Public Function GetPlantID(ByVal StrProdID As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try

            strSQLQuery = "Select Cast(ProductPlant.PlantID as Varchar(50)) as PlantID From ProductPlant WHERE SemiProductID = @SemiProductID"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                .Parameters.Clear()
                .Parameters.AddWithValue("@SemiProductID", If(StrProdID, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "Plant")
            End If
            GetPlantID = ds
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Picks the stores of one location that fit the challan type. For constDcTypeRejection it
    ''' returns only stores of one fixed Type GUID, and for constCaptiveInvoice only stores of a
    ''' second fixed Type GUID. Every other type gets all stores except those of the first GUID.
    ''' StrDCID is compared as a string with these constants, so it must be passed in the same text
    ''' form they hold.
    ''' </summary>
    Public Function GetStore(ByVal StrDCID As String, ByVal StrLocID As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try

            '****** If DCTYPE = 'WIP' then produced receipt store pickup only ******
            '****** Else everything other than receipt store pickup and receipt store dropoff *******
            If StrDCID = constDcTypeRejection Then '*** If DC Type = 'WIP' *****
                strSQLQuery = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Code,Name," & _
                "Cast(Store.Type as Varchar(50)) as Type,StartDate,EndDate,Cast(Store.LocationID as Varchar(50)) as LocationID From Store" & _
                " Where Type = 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD'"
                strSQLQuery = strSQLQuery & " And LocationID = @LocationID"
            ElseIf StrDCID = constCaptiveInvoice Then '**** If DC Type = 'PMM' *********
                strSQLQuery = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Code,Name," & _
                "Cast(Store.Type as Varchar(50)) as Type,StartDate,EndDate,Cast(Store.LocationID as Varchar(50)) as LocationID" & _
                " From Store Where Type = 'C013FA8E-3FA9-11D6-B3AE-0050BA899FDD'"
                strSQLQuery = strSQLQuery & " And LocationID = @LocationID"
            Else
                strSQLQuery = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Code,Name," & _
                "Cast(Store.Type as Varchar(50)) as Type,StartDate,EndDate,Cast(Store.LocationID as Varchar(50)) as LocationID" & _
                " From Store Where Type <> 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD'"
                strSQLQuery = strSQLQuery & " And LocationID = @LocationID"
            End If

            ' ORDER BY is appended once after the branches, so each branch must end with its WHERE
            ' clause.
            strSQLQuery = strSQLQuery & " Order By Name"

            If strSQLQuery = "" Then Exit Try

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "Store")
            End If

            GetStore = ds
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Loads challans for browsing or editing into two tables. 'Store' holds one header row per
    ''' challan, with its document, definition, transport, currency and the other party.
    ''' 'StoreDetails' holds the stock lines with product, unit, lot, store and quantities. Recalled
    ''' challans are excluded from the headers whatever filter is passed.
    ''' </summary>
    Public Function OpenData(ByVal StrFilter As String, ByVal StrDocID As String) As DataSet

        Dim ds As New DataSet
        Dim strSQLQuery As String
        Dim da As New SqlClient.SqlDataAdapter()
        Dim cmd As New SqlClient.SqlCommand()
        Dim oDataAccess As New DataBaseAccessSystem
        Dim con As SqlClient.SqlConnection

        con = oDataAccess.dbConnection

        Dim mException As Exception = Nothing

        Try

            strSQLQuery = "Select cast(DeliveryChallan.DeliveryChallanID as Varchar(50)) as DeliveryChallanID,DeliveryChallan.Refno,"
            strSQLQuery = strSQLQuery & "DeliveryChallan.RefDate, Currency.Name as CurrencyName,"
            strSQLQuery = strSQLQuery & " cast(DeliveryChallan.DocumentID as Varchar(50)) as DocumentID,Document.UserDocumentNumber AS DCNo,"
            strSQLQuery = strSQLQuery & "Document.DocumentDate AS DCDate,cast(DeliveryChallan.deliverychallandefinationid as Varchar(50)) AS deliverychallandefinationid," & _
                "DeliveryChallanDefination.Code AS DCTypeCode,DeliveryChallan.Status AS Status,DeliveryChallanDefination.Name AS DcTypeNAme,"
            strSQLQuery = strSQLQuery & "Cast(DeliveryChallan.AccountID as Varchar(50)) as AccountID,comSuppMstr.SupplierCode AS SupplierCode," & _
                  "comSuppMstr.SupplierName AS SupplierName,DeliveryChallan.GatePassNumber,DeliveryChallan.GatePassDate,"
            strSQLQuery = strSQLQuery & "Cast(DeliveryChallan.TransportID as Varchar(50)) as TransportID,Transport.Name AS TransportName,DeliveryChallan.LrNumber,"
            ' AccountID may point at a customer, a location or a supplier, so all three masters
            ' are left-joined and the CASE picks the one that matched. Example: an AccountID found
            ' only in comSuppMstr leaves the customer and location codes NULL, so the third WHEN
            ' returns the supplier code. If none of the masters match, or more than one does, the
            ' result is NULL.
            strSQLQuery = strSQLQuery & "DeliveryChallan.Lrdate, DeliveryChallan.VehicleNumber,DeliveryChallan.NoofShippers, Document.Remarks, comLocmstr.Code, comLocmstr.LocName, comCustomerMstr.CustomerCode," & _
                "comCustomerMstr.CustomerName, CASE WHEN comCustomerMstr.CustomerCode IS NULL AND comSuppMstr.SupplierCode IS NULL"
            strSQLQuery = strSQLQuery & " THEN comLocmstr.Code WHEN comLocmstr.Code Is Null And comSuppMstr.SupplierCode Is Null THEN comCustomerMstr.CustomerCode"
            strSQLQuery = strSQLQuery & " WHEN comLocmstr.Code Is Null And comCustomerMstr.CustomerCode Is Null THEN comSuppMstr.SupplierCode END as Locationcode, "
            ' LocationName applies the same three-way rule to the name columns, so code and name
            ' always come from the same master.
            strSQLQuery = strSQLQuery & " CASE WHEN comCustomerMstr.CustomerName IS NULL AND comSuppMstr.SupplierName IS NULL THEN comLocmstr.Name"
            strSQLQuery = strSQLQuery & " WHEN comLocmstr.Name Is Null And comSuppMstr.SupplierName Is Null THEN comCustomerMstr.CustomerName"
            strSQLQuery = strSQLQuery & " WHEN comLocmstr.Name Is Null And comCustomerMstr.CustomerName Is Null THEN comSuppMstr.SupplierName END As LocationName"
            strSQLQuery = strSQLQuery & " FROM DeliveryChallan INNER JOIN"
            ' Document and DeliveryChallanDefination are inner joins, so a challan missing either
            ' row is not listed. Customer, location, supplier, transport and currency are outer
            ' joins, and a missing match only leaves their columns NULL.
            strSQLQuery = strSQLQuery & " Document ON DeliveryChallan.DocumentID = Document.DocumentID INNER JOIN"
            strSQLQuery = strSQLQuery & " DeliveryChallanDefination ON DeliveryChallan.DeliveryChallanDefinationID = DeliveryChallanDefination.DeliveryChallanDefinationID LEFT OUTER JOIN"
            strSQLQuery = strSQLQuery & " comCustomerMstr ON DeliveryChallan.AccountID = comCustomerMstr.CustomerID LEFT OUTER JOIN"
            strSQLQuery = strSQLQuery & " comLocmstr ON DeliveryChallan.AccountID = comLocmstr.LocationID LEFT OUTER JOIN"
            strSQLQuery = strSQLQuery & " comSuppMstr ON DeliveryChallan.AccountID = comSuppMstr.SupplierID LEFT OUTER JOIN"
            strSQLQuery = strSQLQuery & " Transport ON DeliveryChallan.TransportID = Transport.TransportID"
            strSQLQuery = strSQLQuery & " LEFT OUTER JOIN Currency ON [Document].CurrencyID = Currency.CurrencyID "

            ' StrFilter is spliced in as raw SQL before the status test, so it must be a complete
            ' boolean expression using the joined table names, such as "DeliveryChallan.Status =
            ' 'New'". AND binds tighter than OR, so a filter containing OR needs parentheses for
            ' the Recall exclusion to apply to all of it.
            If Trim(StrFilter) <> "" Then
                strSQLQuery = strSQLQuery & " Where " & StrFilter & " and DeliveryChallan.Status <> 'Recall'"
            Else
                strSQLQuery = strSQLQuery & " Where DeliveryChallan.Status <> 'Recall'"
            End If
            strSQLQuery = strSQLQuery & " Order by Document.Documentnumber"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                ' The challan header table is named "Store", and code reading this result must use
                ' that name.
                da.Fill(ds, "Store")
            End If

            strSQLQuery = ""
            strSQLQuery = " SELECT cast(Product.ProductID as Varchar(50)) as ProductID, Product.Code AS ProductCode, Product.Name AS ProductName, Cast(Code.CodeID as Varchar(50)) AS UOMID, "
            strSQLQuery = strSQLQuery & " Code.Name AS UOMName,  Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID, Cast(ProductAr.StoreID as Varchar(50)) as StoreID, Store.Name as StoreName,ProductAr.ArNumber,"
            strSQLQuery = strSQLQuery & " ProductAr.BalanceQty AS AvailableQty,  Cast(Stock.StockID as Varchar(50)) as StockID , Stock.OutQuantity, Cast(StockWip.StockWipID as Varchar(50)) as StockWipID,"
            strSQLQuery = strSQLQuery & " DeliveryChallanData.NoShippers, DeliveryChallanData.Rate, Cast(Stock.StandardID as Varchar(50)) As PharmaGroupID,Code_1.Code As PhGroup"
            ' The lines come from Stock inner-joined to DeliveryChallanData on StockID, so only
            ' stock rows that have a challan data row appear. The StockWip join matches on both
            ' document and lot, leaving StockWipID NULL when no WIP row exists.
            strSQLQuery = strSQLQuery & " FROM Stock INNER JOIN  Product ON Stock.ProductID = Product.ProductID INNER JOIN"
            strSQLQuery = strSQLQuery & " DeliveryChallanData ON Stock.StockID = DeliveryChallanData.StockID INNER JOIN"
            strSQLQuery = strSQLQuery & " ProductAr ON Stock.ProductArID = ProductAr.ProductArID INNER JOIN"
            strSQLQuery = strSQLQuery & " Code ON Product.UnitID = Code.CodeID LEFT OUTER JOIN"
            strSQLQuery = strSQLQuery & " Code Code_1 ON Stock.StandardID = Code_1.CodeID LEFT OUTER JOIN"
            strSQLQuery = strSQLQuery & " StockWip ON Stock.DocumentID = StockWip.DocumentID AND ProductAr.ProductArID = StockWip.ProductArID INNER JOIN STORE ON STORE.STOREID=PRODUCTAr.STOREID"
            ' Parameters are cleared before the optional WHERE is added. When StrDocID is empty,
            ' no WHERE is added, so the lines of every challan are returned, regardless of
            ' StrFilter.
            cmd.Parameters.Clear()
            If Not StrDocID = "" Then
                strSQLQuery = strSQLQuery & "  WHERE (Stock.DocumentID =  @DocumentID)"
                cmd.Parameters.AddWithValue("@DocumentID", StrDocID)
            End If
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds, "StoreDetails")
            End If

            OpenData = ds
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch exerror As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Saves a new delivery challan in one ReadCommitted transaction. It takes the next DC number
    ''' and inserts the Document header and the DeliveryChallan row. For each Stock row it inserts a
    ''' Stock entry, a DeliveryChallanData link and, when blnProcessDC is set, a ProcessDC entry. It
    ''' can then post a ledger entry through insertFaDetails. DsInsert must hold the header as table
    ''' 0 plus tables named DeliveryChallan and Stock.
    ''' </summary>
    Public Function InsertData(ByVal DsInsert As DataSet, ByVal dtDate As Date, ByVal gstrIsHOF As String, ByVal gstrLocCode As String, ByVal gstrFinanialYear As String, _
    ByVal strDCID As String, ByVal blnProcessDC As Boolean) As String

        Dim oDataAccess As New DataBaseAccessSystem
        Dim mdsMiscelleanous As New dsMiscelleanous
        Dim da As New SqlClient.SqlDataAdapter
        Dim con As SqlClient.SqlConnection
        con = oDataAccess.dbConnection
        Dim cmd As New SqlClient.SqlCommand
        Dim ds As New DataSet
        Dim transaction As SqlClient.SqlTransaction
        ' BeginTransaction needs an open connection, so this relies on dbConnection returning one
        ' already open. It runs before the Try, so a failure here is neither rolled back nor
        ' wrapped.
        transaction = con.BeginTransaction(IsolationLevel.ReadCommitted)

        Dim mException As Exception = Nothing

        Try
            '/////////////////////////////////////////////////////////////////////////////////////////////////////////
            ' Expenses and Loses numbers will be generated as ENL000001 instead of the number generated 
            ' like ENLC00000001 for only DCDFREQ = Y
            '/////////////////////////////////////////////////////////////////////////////////////////////////////////
            Dim lngNumber As Double
            ' This reads the DCDFREQ setting through dsMiscelleanous, and only the exact value "Y"
            ' takes the first branch. The two Get_Doc_ID calls differ only in whether strDCID, the
            ' challan definition ID, is passed. Both read Rows(0) of table 0, so the header table
            ' must contain a row.
            If mdsMiscelleanous.getParameterValue("DCDFREQ") = "Y" Then
                lngNumber = _
                    mdsMiscelleanous.Get_Doc_ID( _
                    con, transaction, _
                    DsInsert.Tables(0).Rows(0)("CompanyID"), _
                    DsInsert.Tables(0).Rows(0)("LocationID"), "DC", _
                    DsInsert.Tables(0).Rows(0)("YearID"), dtDate, "", "", "")
                ' CInt rounds the returned number to a whole Int32 and stores it back into the
                ' Double. A value outside the Int32 range raises OverflowException, which rolls
                ' back the transaction.
                lngNumber = CInt(lngNumber)
            Else
                lngNumber = _
                    mdsMiscelleanous.Get_Doc_ID( _
                    con, transaction, _
                    DsInsert.Tables(0).Rows(0)("CompanyID"), _
                    DsInsert.Tables(0).Rows(0)("LocationID"), "DC", _
                    DsInsert.Tables(0).Rows(0)("YearID"), dtDate, "", "" & strDCID & "", "")
                lngNumber = CInt(lngNumber)
            End If
            ' The same number is written twice, as the numeric DocumentNumber and as the text
            ' UserDocumentNumber. For example, 57 becomes DocumentNumber 57 and UserDocumentNumber
            ' '57', and it also appears in the success message.
            Dim strHDApprovalNumber As String = CStr(lngNumber)
            Dim StrDocID As String
            Dim sql As String
            ' Rows(0) of table 0 was already read for numbering, so an empty header table raises
            ' before this check and the transaction rolls back.
            If DsInsert.Tables(0).Rows.Count > 0 Then
                ' New IDs come from GetNewID on the same connection and transaction. StrDocID then
                ' ties the Document, Stock and ProcessDC rows to this challan.
                StrDocID = mdsMiscelleanous.GetNewID(con, transaction)
                Dim drHeader As DataRow = DsInsert.Tables(0).Rows(0)

                sql = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
                sql = sql & " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
                sql = sql & " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
                sql = sql & " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
                ' The new document ID, the type 'DC' and the dates are written as literals, while
                ' the header IDs go through parameters. Dates use 'MM/dd/yyyy', so the server must
                ' interpret them month first.
                sql = sql & " '" & StrDocID & "', @CompanyID,@LocationID," & _
                    "@LOBID ,@YearID,'DC',"
                sql = sql & " NULL, " '@BookID
                sql = sql & " '" & dtDate.ToString("MM/dd/yyyy") & "'," '@DocumentDate
                sql = sql & CStr(lngNumber) & ","
                sql = sql & " '" & strHDApprovalNumber & "', "
                sql = sql & " NULL, " '@DueDate
                sql = sql & " NULL, " '@ReconcilationDate
                sql = sql & " @CurrencyID, "
                ' ExchangeRate and Remarks become NULL when they are blank after Trim. Remarks is
                ' inlined with each apostrophe doubled, so Bay 'A' becomes 'Bay ''A'''. CStr
                ' raises on a DBNull field, so the header must supply these columns as values.
                sql = sql & " " & IIf(Trim(CStr(drHeader("ExchangeRate"))) <> "", "@ExchangeRate", "NULL")
                sql = sql & ", " & IIf(Trim(CStr(drHeader("Remarks"))) <> "", "'" & Trim(Replace(CStr(drHeader("Remarks")), "'", "''")) & "'", "NULL")
                sql = sql & ", NULL, " '@ReferenceID
                sql = sql & " NULL " '@IsRecurring
                sql = sql & ",  " & IIf(Trim(CStr(drHeader("UserName"))) <> "", "'" & Trim(Replace(CStr(drHeader("UserName")), "'", "''")) & "'", "NULL")
                ' PreparedDate comes from the header's LoginDate, while DocumentDate comes from
                ' dtDate; the two can differ.
                sql = sql & ", '" & CDate(drHeader("LoginDate")).ToString("MM/dd/yyyy") & "'"
                sql = sql & " ) "

                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CompanyID", "" & drHeader("CompanyID"))
                cmd.Parameters.AddWithValue("@LocationID", "" & drHeader("LocationID"))
                cmd.Parameters.AddWithValue("@LOBID", "" & drHeader("LOBID"))
                cmd.Parameters.AddWithValue("@YearID", "" & drHeader("YearID"))
                cmd.Parameters.AddWithValue("@CurrencyID", "" & drHeader("CurrencyID"))
                ' @ExchangeRate is always added, but the SQL references it only when the rate is
                ' non-blank. All values are sent as strings, and the server converts them to the
                ' column types on insert.
                cmd.Parameters.AddWithValue("@ExchangeRate", Trim(CStr(drHeader("ExchangeRate"))))

                drHeader = Nothing

                With cmd
                    .Connection = con
                    .CommandType = CommandType.Text
                    .CommandText = sql
                    .Transaction = transaction
                    .ExecuteNonQuery()
                End With

                ' strDCID arrives as the challan definition ID and is used above only for
                ' numbering. From here on it holds the new DeliveryChallanID. It is passed ByVal,
                ' so the caller's variable keeps the definition ID.
                strDCID = mdsMiscelleanous.GetNewID(con, transaction)

                ' The DeliveryChallanDefinationID stored on the challan is read from this row, not
                ' from the strDCID argument.
                Dim drStoostpDeliveryChallan As DataRow = DsInsert.Tables("DeliveryChallan").Rows(0)

                sql = "INSERT INTO DeliveryChallan (DeliveryChallanID,DeliveryChallanDefinationID,DocumentID,AccountID,TransportID,"
                sql += " LRNumber,LRDate,GatePassNumber,GatePassDate,VehicleNumber, NoofShippers,Refno,RefDate, Status) "
                sql += " VALUES("
                sql += " '" & strDCID & "',"
                ' Every text column follows the same rule: a blank value after Trim becomes NULL,
                ' and anything else is quoted with its apostrophes doubled. Trim raises on a
                ' DBNull field, so every column listed here must hold a value.
                sql += " " & IIf(Trim(drStoostpDeliveryChallan("DeliveryChallanDefinationID")) <> "", "'" & Trim(Replace(CStr(drStoostpDeliveryChallan("DeliveryChallanDefinationID")), "'", "''")) & "'", "Null") & ""
                sql += ", '" & StrDocID & "'," & IIf(Trim(drStoostpDeliveryChallan("AccountID")) <> "", "'" & Trim(Replace(CStr(drStoostpDeliveryChallan("AccountID")), "'", "''")) & "'", "Null") & ""
                sql += ", " & IIf(Trim(drStoostpDeliveryChallan("TransportID")) <> "", "'" & Trim(Replace(CStr(drStoostpDeliveryChallan("TransportID")), "'", "''")) & "'", "Null") & ""
                sql += "," & IIf(Trim(drStoostpDeliveryChallan("LRNumber")) <> "", "'" & Trim(Replace(CStr(drStoostpDeliveryChallan("LRNumber")), "'", "''")) & "'", "Null") & ""
                ' A date equal to gConstMinimumDate means "not entered" and is stored as NULL; any
                ' other date is inlined as 'MM/dd/yyyy'. IIf evaluates both branches, so the field
                ' must convert with CDate even when NULL is chosen.
                sql += "," & IIf(CDate(Trim(drStoostpDeliveryChallan("LRDate"))) <> gConstMinimumDate, "'" & CDate((drStoostpDeliveryChallan("LRDate"))).ToString("MM/dd/yyyy") & "'", "Null") & ""
                sql += "," & IIf(Trim(drStoostpDeliveryChallan("GatePassNumber")) <> "", "'" & Trim(Replace(CStr(drStoostpDeliveryChallan("GatePassNumber")), "'", "''")) & "'", "Null") & ""
                sql += "," & IIf(CDate(Trim(drStoostpDeliveryChallan("GatePassDate"))) <> gConstMinimumDate, "'" & CDate((drStoostpDeliveryChallan("GatePassDate"))).ToString("MM/dd/yyyy") & "'", "Null") & ""
                sql += "," & IIf(Trim(drStoostpDeliveryChallan("VehicleNumber")) <> "", "'" & Trim(Replace(CStr(drStoostpDeliveryChallan("VehicleNumber")), "'", "''")) & "'", "Null") & ""
                sql += "," & IIf(Trim(drStoostpDeliveryChallan("NoofShippers")) <> "", "'" & Trim(Replace(CStr(drStoostpDeliveryChallan("NoofShippers")), "'", "''")) & "'", "Null") & ""
                sql += "," & IIf(Trim(drStoostpDeliveryChallan("Refno")) <> "", "'" & Trim(Replace(CStr(drStoostpDeliveryChallan("Refno")), "'", "''")) & "'", "Null") & ""
                sql += "," & IIf(CDate(Trim(drStoostpDeliveryChallan("RefDate"))) <> gConstMinimumDate, "'" & CDate((drStoostpDeliveryChallan("RefDate"))).ToString("MM/dd/yyyy") & "'", "Null") & ","
                ' Every challan saved here starts with Status 'New'.
                sql += " 'New')"
                drStoostpDeliveryChallan = Nothing

                With cmd
                    .Connection = con
                    .CommandType = CommandType.Text
                    .CommandText = sql
                    .Transaction = transaction
                    .ExecuteNonQuery()
                End With


                Dim strStockID As String
                If DsInsert.Tables("Stock").Rows.Count > 0 Then
                    ' Each stock row gets its own Stock insert with a fresh StockID. An empty
                    ' Stock table still saves the Document and DeliveryChallan rows.
                    For iLoop As Integer = 0 To DsInsert.Tables("Stock").Rows.Count - 1

                        Dim drStock As DataRow = DsInsert.Tables("Stock").Rows(iLoop)
                        strStockID = mdsMiscelleanous.GetNewID(con, transaction)

                        sql = "INSERT INTO [Stock]([StockID], [DocumentID], [ProductID], [StandardID],"
                        sql += " [ProductArID], [Batch], [StoreID], [AccountID], [InQuantity],"
                        sql += " [OutQuantity], [Source], [ReasonID], [Status], [IsPosted],[Cost]) "
                        sql += " VALUES('" & strStockID & "','" & StrDocID & "',"
                        sql += "" & IIf(Trim(drStock("ProductID")) <> "", "'" & Trim(Replace(CStr(drStock("ProductID")), "'", "''")) & "'", "Null") & ""
                        sql += "," & IIf(Trim(drStock("StandardID")) <> "", "'" & Trim(Replace(CStr(drStock("StandardID")), "'", "''")) & "'", "Null") & ""
                        sql += "," & IIf(Trim(drStock("ProductArID")) <> "", "'" & Trim(Replace(CStr(drStock("ProductArID")), "'", "''")) & "'", "Null") & ""
                        sql += "," & IIf(Trim(drStock("Batch")) <> "", "'" & Trim(Replace(CStr(drStock("Batch")), "'", "''")) & "'", "Null") & ""
                        sql += "," & IIf(Trim(drStock("StoreID")) <> "", "'" & Trim(Replace(CStr(drStock("StoreID")), "'", "''")) & "'", "Null") & ""
                        sql += "," & IIf(Trim(drStock("AccountID")) <> "", "'" & Trim(Replace(CStr(drStock("AccountID")), "'", "''")) & "'", "Null") & ","
                        ' Challan stock rows are written as outgoing: InQuantity 0, Source 'D',
                        ' ReasonID NULL, Status 'Updated' and IsPosted 1. OutQuantity and Cost go
                        ' through parameters, or become NULL when blank.
                        sql += " 0, "
                        sql += "" & IIf(Trim(drStock("OutQuantity")) <> "", "@OutQuantity", "Null") & ","
                        sql += " 'D' "
                        sql += ", NULL, 'Updated', 1,  "
                        sql += " " & IIf(Trim(drStock("Cost")) <> "", "@Cost", "Null") & ""
                        sql += " ) "

                        With cmd
                            .Connection = con
                            .CommandType = CommandType.Text
                            .CommandText = sql
                            .Transaction = transaction
                            ' Parameters are cleared for each row so the previous row's
                            ' @OutQuantity and @Cost are replaced. Both are added even when the
                            ' SQL uses NULL for them.
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@OutQuantity", Trim(drStock("OutQuantity")))
                            .Parameters.AddWithValue("@Cost", Trim(drStock("Cost")))
                            .ExecuteNonQuery()
                        End With

                        ' The DeliveryChallanData link gets its ID from NewID() on the server, and
                        ' SaleOrderID is always NULL. Val reads the leading number of NoOfShippers
                        ' and RATE, so "12 cartons" gives 12 and a non-numeric value gives 0.
                        sql = " INSERT INTO DeliveryChallanData(DeliveryChallanDataID,DeliveryChallanID,StockID,SaleOrderID,NoShippers,RaTE)"
                        sql += " VALUES(NewID(),'" & strDCID & "',"
                        sql += "'" & strStockID & "', NULL," & Val(drStock("NoOfShippers")) & "," & Val(drStock("RATE")) & ")"

                        With cmd
                            .Connection = con
                            .CommandType = CommandType.Text
                            .CommandText = sql
                            .Transaction = transaction
                            .ExecuteNonQuery()
                        End With

                        ' When blnProcessDC is true, each stock row is also written to ProcessDC
                        ' with the same outgoing quantity: Source 'D', InQuantity 0 and Status
                        ' 'NEW'. The row's AccountID is stored as SupplierID.
                        If blnProcessDC Then
                            sql = " INSERT INTO ProcessDC(ProcessDCID,DocumentID,LocationID,ProductID,ProductArID,Source,InQuantity,OutQuantity,Status,SupplierID)"
                            sql += " VALUES(NewID(),'" & StrDocID & "',@LocationID"
                            sql += " ,"
                            sql += "" & IIf(Trim(drStock("ProductID")) <> "", "'" & Trim(Replace(CStr(drStock("ProductID")), "'", "''")) & "'", "Null") & ""
                            sql += " ,"
                            sql += "" & IIf(Trim(drStock("ProductArID")) <> "", "'" & Trim(Replace(CStr(drStock("ProductArID")), "'", "''")) & "'", "Null") & ""
                            sql += " ,'D'"
                            sql += " ,"
                            sql += "" & IIf(Trim(drStock("OutQuantity")) <> "", "@OutQuantity", "Null") & ""
                            sql += " ,0"
                            sql += " ,'NEW'"
                            sql += " ,"
                            sql += "" & IIf(Trim(drStock("AccountID")) <> "", "'" & Trim(Replace(CStr(drStock("AccountID")), "'", "''")) & "'", "Null") & ""
                            sql += ")"
                            With cmd
                                .Connection = con
                                .CommandType = CommandType.Text
                                .CommandText = sql
                                .Transaction = transaction
                                .Parameters.Clear()
                                ' @LocationID comes from the header row, so every ProcessDC row
                                ' carries the challan's location rather than any per-row value.
                                .Parameters.AddWithValue("@LocationID", "" & DsInsert.Tables(0).Rows(0)("LocationID"))
                                .Parameters.AddWithValue("@OutQuantity", Trim(drStock("OutQuantity")))
                                .ExecuteNonQuery()
                            End With
                        End If

                        drStock = Nothing
                    Next

                End If
            End If

            ' The faPostingFromErpGRNForStm setting decides whether finance posting happens. It is
            ' read through the transaction's command. ExecuteScalar returns an Object that VB
            ' compares with True through late-bound conversion, so the stored value must convert
            ' to Boolean, such as 'True' or '1'.
            sql = "Select ParamValue from ComParameter where ParamName = 'faPostingFromErpGRNForStm'"
            cmd.Connection = con
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            cmd.Transaction = transaction
            If cmd.ExecuteScalar() = True Then
                Dim drDeliveryChallan As DataRow = DsInsert.Tables("DeliveryChallan").Rows(0)
                ' Posting runs inside the same transaction, so a failure in insertFaDetails rolls
                ' the challan back too. The debit account handed over is the challan's AccountID.
                Me.insertFaDetails(DsInsert.Tables(0).Rows(0), cmd, StrDocID, CStr(drDeliveryChallan("DeliveryChallanDefinationID")), strHDApprovalNumber, CStr(drDeliveryChallan("AccountID")))
                drDeliveryChallan = Nothing
            End If

            ' The commit happens only after every insert and the optional posting have succeeded,
            ' so other ReadCommitted readers never see a partly saved challan.
            transaction.Commit()
            InsertData = "Data of Document No.  " & strHDApprovalNumber & " Inserted Successfully"

            da = Nothing
            mdsMiscelleanous = Nothing
            transaction = Nothing
            cmd = Nothing

        Catch exerror As Exception
            ' This text is assigned, but the method rethrows below, so callers receive the
            ' exception rather than this string.
            InsertData = "ERROR : " & exerror.Message
            ' Rollback undoes every statement executed on this transaction, including the number
            ' taken through Get_Doc_ID on it.
            transaction.Rollback()
            da = Nothing
            mdsMiscelleanous = Nothing
            transaction = Nothing
            cmd = Nothing
            mException = exerror
        End Try


        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If


    End Function


    ''' <summary>
    ''' Builds a balanced two-line ledger entry for a just-saved challan and hands it to
    ''' dsFaCommon.SaveFinanceData. It must run on InsertData's command, which carries the open
    ''' connection and transaction, so its reads see the uncommitted DeliveryChallan and Stock rows.
    ''' The entry uses the document's total stock cost and the period covering the header's
    ''' LoginDate.
    ''' </summary>
    Private Sub insertFaDetails(ByVal drDocument As DataRow, ByVal sqlcmd As SqlClient.SqlCommand, ByVal strDocumentID As String, ByVal strDeliveryChallanDefinationID As String, ByVal strUSerDocNo As String, ByVal strDebitAccountID As String)
        Dim sqlda As New SqlDataAdapter
        Dim mException As Exception = Nothing
        Try
            '*****************************************************************************
            ' this function posts into ledger the entry of Delivery challan->Expenses
            '*****************************************************************************

            Dim strDCID As String
            Dim strFADocumentID As String
            Dim dcAmount As Double
            Dim strSql As String
            Dim dtFaGeneralLedger As DataTable
            Dim drFaGeneralLedger As DataRow
            Dim ds As DataSet

            dtFaGeneralLedger = New DataTable
            ds = New DataSet

            strFADocumentID = ""

            strSql = " SELECT cast(DeliveryChallanID as varchar(50)) as DeliveryChallanID, cast(FaDocumentID as varchar(50)) as FaDocumentID from DeliveryChallan where documentID =@DocumentID "
            sqlcmd.CommandText = strSql
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
            ' The adapter fills through sqlcmd, so the read runs inside the caller's transaction.
            ' The challan row inserted earlier must be found, or Rows(0) raises.
            sqlda.SelectCommand = sqlcmd
            sqlda.Fill(ds, "DeliveryChallan")
            With ds.Tables("DeliveryChallan").Rows(0)
                strDCID = CStr(.Item("DeliveryChallanID"))
                ' A NULL FaDocumentID leaves strFADocumentID as "", and that is what the HDR row's
                ' DocumentID receives.
                If IsDBNull(.Item("FaDocumentID")) = False Then
                    strFADocumentID = CStr(.Item("FaDocumentID"))
                End If
            End With
            ' Parameters are not cleared between these queries. @DocumentID from the previous
            ' statement is reused here and stays in the collection as later parameters are added,
            ' with each name added only once.
            strSql = " SELECT SUM(Cost) as cost "
            strSql = strSql & " FROM Stock"
            strSql = strSql & " WHERE (DocumentID LIKE @DocumentID)"
            sqlcmd.CommandText = strSql
            ' With no wildcard in the ID, LIKE matches the document exactly, and SUM totals its
            ' stock costs; for example, lines costing 1200 and 300 give 1500. With no Stock rows,
            ' SUM returns NULL, and CDbl of DBNull raises, aborting the save.
            dcAmount = CDbl(sqlcmd.ExecuteScalar)
            '**************************************************
            ' get creditAccountID & faDocType from Delivery ChallanDefination table
            ' because while inserting into GeneralLedger table,Main AccountType and Main 
            ' Account Id will bw taken as faDocType and CreditaccountId respectively
            '**************************************************
            strSql = "select DebitAccountID,CreditAccountID, faDocType from DeliveryChallanDefination where DeliveryChallanDefinationID =@DeliveryChallanDefinationID"
            sqlcmd.CommandText = strSql
            sqlcmd.Parameters.AddWithValue("@DeliveryChallanDefinationID", If(strDeliveryChallanDefinationID, ""))
            sqlda.SelectCommand = sqlcmd
            sqlda.Fill(ds, "DeliveryChallanDef")
            ' Both checks read Rows(0), so the definition row must exist. A missing
            ' CreditAccountID or faDocType raises here, and the catch below wraps that message
            ' again before InsertData rolls back.
            If IsDBNull(ds.Tables("DeliveryChallanDef").Rows(0).Item("CreditAccountID")) = True Then
                Throw New System.ApplicationException("CreditAccountID not configured for DeliveryChallanDefination")
            End If
            If IsDBNull(ds.Tables("DeliveryChallanDef").Rows(0).Item("faDocType")) = True Then
                Throw New System.ApplicationException("faDocType not configured for DeliveryChallanDefination")

            End If
            '****************************************************
            'get the period Id, yearperiodID where document date is between 
            ' fromDate and UpTo Date
            strSql = " SELECT     YearPeriodID, PERIODID, LocationID"
            strSql = strSql & "  FROM comMonthMstr"
            strSql = strSql & "  WHERE   (LocationID LIKE @LocationID) "
            ' The period is the comMonthMstr row for the header's location whose FROMDATE to
            ' UPTO_DATE range contains LoginDate, inlined as 'MM/dd/yyyy'. Only Rows(0) is used
            ' later. A date with no period therefore raises there, and with overlapping periods
            ' whichever row comes back first is used.
            strSql = strSql & "  and  ('" & CDate(drDocument("LoginDate")).ToString("MM/dd/yyyy") & "' BETWEEN FROMDATE AND UPTO_DATE) "

            sqlcmd.CommandText = strSql
            sqlcmd.Parameters.AddWithValue("@LocationID", "" & drDocument("LocationID"))
            sqlda.SelectCommand = sqlcmd
            sqlda.Fill(ds, "comMonthMStr")
            '************************************************************
            ' Create table Header HDR
            '**************************
            dtFaGeneralLedger.TableName = "HDR"
            dtFaGeneralLedger.Columns.Add("Docdate", Type.GetType("System.DateTime"))
            dtFaGeneralLedger.Columns("Docdate").DefaultValue = gConstMinimumDate
            dtFaGeneralLedger.Columns.Add("DocNo", Type.GetType("System.String"))

            'In Main table we are storing the faDocumentType from ChalanDefinationTable

            dtFaGeneralLedger.Columns.Add("DOCTYPE", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("Narration", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("RefNo", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("RefDate", Type.GetType("System.DateTime"))
            dtFaGeneralLedger.Columns("RefDate").DefaultValue = gConstMinimumDate
            dtFaGeneralLedger.Columns.Add("RefNo1", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("RefDate1", Type.GetType("System.DateTime"))
            dtFaGeneralLedger.Columns("RefDate1").DefaultValue = gConstMinimumDate
            dtFaGeneralLedger.Columns.Add("LocShortName", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("Duedate", Type.GetType("System.DateTime"))
            dtFaGeneralLedger.Columns("Duedate").DefaultValue = gConstMinimumDate
            dtFaGeneralLedger.Columns.Add("Logindate", Type.GetType("System.DateTime"))
            dtFaGeneralLedger.Columns.Add("CompanyID", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns("CompanyID").DefaultValue = ""
            dtFaGeneralLedger.Columns.Add("LocationID", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("AccountCode", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("AccountID", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("RefID", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns("RefID").DefaultValue = ""

            dtFaGeneralLedger.Columns.Add("UserID", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns("UserID").DefaultValue = ""
            dtFaGeneralLedger.Columns.Add("YearID", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("MonthID", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("isRecurring", Type.GetType("System.String"))

            dtFaGeneralLedger.Columns.Add("DocumentID", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns("DocumentID").DefaultValue = ""
            dtFaGeneralLedger.Columns.Add("DeliveryChallanID", Type.GetType("System.String"))

            drFaGeneralLedger = dtFaGeneralLedger.NewRow
            'some can be left blank as later this code will be transported to another function where 
            'these fields like USERID and LOCATIONID are filled up.
            With drFaGeneralLedger
                .Item("DocNo") = ""
                .Item("Docdate") = drDocument("LoginDate")
                ' DOCTYPE comes from the definition's faDocType. RefNo embeds the user document
                ' number, so number 57 gives "Delivery Challan No :57".
                .Item("DOCTYPE") = ds.Tables("DeliveryChallanDef").Rows(0).Item("faDocType")
                .Item("Narration") = ""
                .Item("RefNo") = "Delivery Challan No :" & strUSerDocNo
                .Item("RefNo1") = ""
                .Item("RefDate") = drDocument("LoginDate")
                ' Column lookup by name falls back to a case-insensitive match. "DueDate" here
                ' fills the column declared "Duedate", and "LoginDate" below fills "Logindate".
                .Item("DueDate") = gConstMinimumDate
                .Item("LocShortName") = ""
                .Item("LocationID") = drDocument("LocationID")

                .Item("AccountCode") = ""
                .Item("AccountID") = ""
                .Item("LoginDate") = drDocument("LoginDate")
                .Item("CompanyID") = drDocument("CompanyID")
                .Item("UserID") = drDocument("UserName")
                .Item("YearID") = drDocument("YearID")
                ' MonthID gets the period row's YearPeriodID; the same row's PERIODID is passed
                ' separately to SaveFinanceData.
                .Item("MonthID") = ds.Tables("comMonthMStr").Rows(0).Item("YearPeriodID")
                .Item("isRecurring") = "N"
                .Item("DocumentID") = strFADocumentID
                .Item("DeliveryChallanID") = strDCID

            End With

            dtFaGeneralLedger.Rows.Add(drFaGeneralLedger)


            ' The row is added to HDR before HDR joins ds. ds already holds the DeliveryChallan,
            ' DeliveryChallanDef and comMonthMStr tables from the fills above.
            ds.Tables.Add(dtFaGeneralLedger)

            '*********************************************
            ' creation of details DT Creation of table GLDR
            ' this will contain the ledger lines of the entry
            dtFaGeneralLedger = New DataTable
            ' GLDR holds the ledger lines. Its amount columns are strings, so the Double dcAmount
            ' is stored as text when assigned.
            With dtFaGeneralLedger
                .TableName = "GLDR"
                .Columns.Add("AccountType", Type.GetType("System.String"))
                .Columns.Add("AccountID", Type.GetType("System.String"))
                .Columns.Add("MainAccountID", Type.GetType("System.String"))
                .Columns("MainAccountID").DefaultValue = ""
                .Columns.Add("credit", Type.GetType("System.String"))
                .Columns.Add("Debit", Type.GetType("System.String"))
                .Columns.Add("Narration", Type.GetType("System.String"))
                .Columns.Add("TdsValue", Type.GetType("System.String"))

                ds.Tables.Add(dtFaGeneralLedger)
            End With


            '**********************************************************
            '*****First Entry for The Expense in the table**********
            ' the credit account of this delivery challan type is credited with the stock cost

            drFaGeneralLedger = dtFaGeneralLedger.NewRow
            With drFaGeneralLedger
                .Item("AccountType") = "GLDR"

                ' With a stock total of 1500, this line credits 1500 to the definition's
                ' CreditAccountID and debits 0.
                .Item("AccountID") = ds.Tables("DeliveryChallanDef").Rows(0).Item("CreditAccountID")
                .Item("TdsValue") = 0
                .Item("credit") = dcAmount
                .Item("Debit") = 0
                .Item("Narration") = ""
            End With
            ds.Tables("GLDR").Rows.Add(drFaGeneralLedger)
            ' end of First Entry of Expense amount
            '*************************************************************************
            ' 2nd Entry for expense:
            ' the account of the challan is debited with the same amount
            drFaGeneralLedger = dtFaGeneralLedger.NewRow
            With drFaGeneralLedger
                strSql = "Select accountType from faChartOFAccounts where AccountID = @DebitAccountID"

                sqlcmd.CommandText = strSql
                sqlcmd.Parameters.AddWithValue("@DebitAccountID", If(strDebitAccountID, ""))
                ' AccountType is looked up in faChartOFAccounts for the challan's AccountID. The
                ' same @DebitAccountID parameter then serves the main-account query below.
                .Item("AccountType") = sqlcmd.ExecuteScalar

                .Item("AccountID") = strDebitAccountID

                '******************************************************************
                ' depending on the account type CUST,SUPP etc we are getting the main account
                '**********************************************************
                If .Item("AccountType") = "CUST" Then
                    strSql = "Select accountID from comCustomerMstr where CustomerID = @DebitAccountID"
                ElseIf .Item("AccountType") = "SUPP" Then
                    strSql = "Select accountID from comsuppmstr where SupplierID = @DebitAccountID"
                Else
                    strSql = "Select ''"
                End If
                sqlcmd.CommandText = strSql
                .Item("MainAccountID") = sqlcmd.ExecuteScalar

                .Item("TdsValue") = 0
                .Item("credit") = 0
                ' The debit equals the credit line's amount, so the entry balances: with dcAmount
                ' 1500, one line credits 1500 and this one debits 1500.
                .Item("Debit") = dcAmount
                .Item("Narration") = ""
            End With
            ds.Tables("GLDR").Rows.Add(drFaGeneralLedger)
            '*****************************************************************
            '********* end of 2nd Entry for the Expense in the table Gldr********
            '***************************************************************************************
            '*********************** TDS and TAX Datatables***********************************
            'TDS table 
            dtFaGeneralLedger = New DataTable
            ' TDS, Tax, ANAL and ARAP are added with columns but no rows, so this entry carries no
            ' lines of those kinds.
            dtFaGeneralLedger.TableName = "TDS"
            dtFaGeneralLedger.Columns.Add("DocNo", Type.GetType("System.String"))
            ds.Tables.Add(dtFaGeneralLedger)

            ' Tax table
            dtFaGeneralLedger = New DataTable
            dtFaGeneralLedger.TableName = "Tax"
            dtFaGeneralLedger.Columns.Add("DocNo", Type.GetType("System.String"))
            ds.Tables.Add(dtFaGeneralLedger)

            dtFaGeneralLedger = New DataTable
            dtFaGeneralLedger.TableName = "ANAL"
            dtFaGeneralLedger.Columns.Add("AccountID", Type.GetType("System.String"))
            ds.Tables.Add(dtFaGeneralLedger)

            dtFaGeneralLedger = New DataTable
            dtFaGeneralLedger.TableName = "ARAP"
            dtFaGeneralLedger.Columns.Add("AccountID", Type.GetType("System.String"))
            dtFaGeneralLedger.Columns.Add("AdjustedDr", Type.GetType("System.Double"))
            dtFaGeneralLedger.Columns.Add("AdjustedCr", Type.GetType("System.Double"))
            ds.Tables.Add(dtFaGeneralLedger)
            '************end of TDS and TAX Datatables***********************************
            '*****************************************************************************
            'call to the function that inserts the finance data
            '*****************************************************************************

            Dim dsFa As New dsFaTransaction
            sqlcmd.Parameters.Clear()
            ' Parameters are cleared so sqlcmd is passed on without the four query parameters
            ' added above. PERIODID is converted with CInt, so a NULL or non-numeric period
            ' raises.
            dsFaCommon.SaveFinanceData(ds, sqlcmd, CInt(ds.Tables("comMonthMStr").Rows(0).Item("PERIODID")), False)
        Catch exerror As Exception
            mException = exerror
        End Try

        If Not mException Is Nothing Then
            ' Nothing is closed here, because the connection and transaction belong to InsertData,
            ' which rolls back after this rethrow.
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Edits an existing challan in one transaction. It rewrites Document.Remarks and the
    ''' DeliveryChallan transport, gate pass, LR and vehicle fields; stock lines, account,
    ''' definition and status are left untouched. strDctag is the DeliveryChallanID to update. Table
    ''' 0 of DsUpdate supplies DocumentID, Remarks and UserDocumentNumber, and the DeliveryChallan
    ''' table supplies the other fields.
    ''' </summary>
    Public Function UpdateData(ByVal DsUpdate As DataSet, ByVal strDctag As String, ByVal gstrIsHOF As String, ByVal gstrLocCode As String, ByVal gstrFinanialYear As String) As String

        Dim oDataAccess As New DataBaseAccessSystem
        Dim mdsMiscelleanous As New dsMiscelleanous
        Dim da As New SqlClient.SqlDataAdapter
        Dim con As SqlClient.SqlConnection
        con = oDataAccess.dbConnection
        Dim cmd As New SqlClient.SqlCommand
        Dim transaction As SqlClient.SqlTransaction
        transaction = con.BeginTransaction(IsolationLevel.ReadCommitted)

        Dim mException As Exception = Nothing

        Try

            ' StrDocID holds the user document number and appears only in the returned message.
            Dim StrDocID As String = CStr(DsUpdate.Tables(0).Rows(0)("UserDocumentNumber"))
            Dim sql As String
            sql = "UPDATE Document SET "

            ' A blank Remarks sets the column to NULL. Otherwise its apostrophes are doubled, as
            ' in InsertData.
            sql = sql & " Remarks = " & IIf(Trim(DsUpdate.Tables(0).Rows(0)("Remarks")) <> "", "'" & Trim(Replace(CStr(DsUpdate.Tables(0).Rows(0)("Remarks")), "'", "''")) & "'", "NULL") & "  "
            sql = sql & " Where DocumentID=@DocumentID"

            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = sql
                .Transaction = transaction
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", "" & DsUpdate.Tables(0).Rows(0)("DocumentID"))
                .ExecuteNonQuery()
            End With

            sql = "Update DeliveryChallan SET "
            sql = sql & " TransportID = " & IIf(Trim(DsUpdate.Tables("DeliveryChallan").Rows(0)("TransportID")) <> "", "'" & Trim(Replace(CStr(DsUpdate.Tables("DeliveryChallan").Rows(0)("TransportID")), "'", "''")) & "'", "NULL") & ","
            ' GatePassDate or LRDate equal to gConstMinimumDate writes NULL, clearing any stored
            ' date, as does any blank text field. Other dates are inlined as 'MM/dd/yyyy'.
            sql = sql & " GatePassDate = " & IIf(DsUpdate.Tables("DeliveryChallan").Rows(0)("GatePassDate") <> gConstMinimumDate, "'" & CDate(DsUpdate.Tables("DeliveryChallan").Rows(0)("GatePassDate")).ToString("MM/dd/yyyy") & "'", "Null") & ","
            sql = sql & " GatePassNumber = " & IIf(Trim(DsUpdate.Tables("DeliveryChallan").Rows(0)("GatePassNumber")) <> "", "'" & Trim(Replace(CStr(DsUpdate.Tables("DeliveryChallan").Rows(0)("GatePassNumber")), "'", "''")) & "'", "NULL") & ","
            sql = sql & " LRNumber = " & IIf(Trim(DsUpdate.Tables("DeliveryChallan").Rows(0)("LRNumber")) <> "", "'" & Trim(Replace(CStr(DsUpdate.Tables("DeliveryChallan").Rows(0)("LRNumber")), "'", "''")) & "'", "NULL") & ","
            sql = sql & " LRDate = " & IIf(CDate(Trim(DsUpdate.Tables("DeliveryChallan").Rows(0)("LRDate"))) <> gConstMinimumDate, "'" & CDate(DsUpdate.Tables("DeliveryChallan").Rows(0)("LRDate")).ToString("MM/dd/yyyy") & "'", "Null") & ","
            sql = sql & " VehicleNumber = " & IIf(Trim(DsUpdate.Tables("DeliveryChallan").Rows(0)("VehicleNumber")) <> "", "'" & Trim(Replace(CStr(DsUpdate.Tables("DeliveryChallan").Rows(0)("VehicleNumber")), "'", "''")) & "'", "NULL") & ""
            sql = sql & "  Where DeliveryChallanID=@DeliveryChallanID"

            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = sql
                .Transaction = transaction
                ' Parameters are not cleared, so @DocumentID from the first update stays alongside
                ' @DeliveryChallanID; this statement references only the latter.
                .Parameters.AddWithValue("@DeliveryChallanID", If(strDctag, ""))
                .ExecuteNonQuery()
            End With

            ' Both updates commit together. If either fails, the catch rolls back and rethrows, so
            ' Remarks never changes without the challan fields.
            transaction.Commit()
            UpdateData = "Data of Document No.  " & StrDocID & " Updated Successfully"

            da = Nothing
            mdsMiscelleanous = Nothing
            transaction = Nothing
            cmd = Nothing
        Catch exerror As Exception
            UpdateData = "ERROR : " & exerror.Message
            transaction.Rollback()
            da = Nothing
            mdsMiscelleanous = Nothing
            transaction = Nothing
            cmd = Nothing
            mException = exerror
        End Try

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & TypeName(Me) & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If


    End Function

    ''' <summary>
    ''' Returns the ParamValue of the comParameter row named pstrParamName, or "" when no such row
    ''' exists. If several rows share the name, the first row filled is used. A NULL ParamValue
    ''' makes CStr raise, which surfaces as the wrapped ApplicationException.
    ''' </summary>
    Public Function getParameterValue(ByVal pstrParamName As String) As String

        Dim da As New SqlClient.SqlDataAdapter
        Dim con As SqlClient.SqlConnection
        Dim oDataAccess As New DataBaseAccessSystem
        Dim cmd As New SqlClient.SqlCommand
        Dim dsDocNumber As New DataSet
        Dim mException As Exception = Nothing
        Dim pstrParamValue As String = ""
        con = oDataAccess.dbConnection

        Try
            Dim strSQLQuery As String
            strSQLQuery = "SELECT ParamValue FROM comParameter WHERE ParamName=@ParamName"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = con
                .Parameters.Clear()
                .Parameters.AddWithValue("@ParamName", If(pstrParamName, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                ' Fill without a table name creates the default table "Table", which is read back
                ' below as Tables(0).
                da.Fill(dsDocNumber)
            End If
            If dsDocNumber.Tables(0).Rows.Count > 0 Then
                ' With no sort or filter set, DefaultView.Item(0) is the same row as Rows(0).
                pstrParamValue = CStr(dsDocNumber.Tables(0).DefaultView.Item(0).Item("ParamValue"))

            End If
        Catch exerror As Exception
            mException = exerror
        End Try

        dsDocNumber = Nothing
        da = Nothing
        cmd = Nothing

        If con.State = ConnectionState.Open Then con.Close()

        con = Nothing
        oDataAccess = Nothing

        If Not mException Is Nothing Then
            Throw New System.ApplicationException(mException.Message & vbCrLf & Me.GetType.Name & ":" & mException.TargetSite.Name)
        Else
            mException = Nothing
        End If
        Return pstrParamValue

    End Function

End Class
