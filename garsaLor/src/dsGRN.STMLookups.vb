' Reads goods-receipt and stock-transfer data for the dsGRN class through four independent queries
' that share one pattern: get a connection from DataBaseAccessSystem.dbConnection, build
' parameterized SELECT text, fill a DataSet through a SqlDataAdapter, close the connection if it
' is still open, and turn any failure into an ApplicationException. GetSTMData returns
' delivery-challan headers, and its InTransitID column is the document ID that GetSTMDetailData
' takes to load that challan's stock lines. ExistSTMNo checks whether a GRN already records a
' challan number and date. OpenProcGRNCaptiveDetailData loads the stock-purchase lines of a GRN
' document.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class dsGRN

    ''' <summary>
    ''' Returns one table, "ProcGRNCapt", with a row per Stock/StockPurchase pair of the given
    ''' document, carrying product, store, batch, quantities, currency, dates and lookup names. If
    ''' the command has no connection, the DataSet comes back with no tables.
    ''' </summary>
    Public Function OpenProcGRNCaptiveDetailData(ByVal DocumentID As String) As DataSet
        Dim strSQL As String
        ' Holds a caught error until the connection has been closed, so cleanup runs before the
        ' exception is rethrown.
        Dim objException As Exception = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim DB As New DataBaseAccessSystem
        Dim SqlDataAdapter1 As SqlDataAdapter = New SqlDataAdapter()
        Dim SqlCommand1 As SqlCommand = New SqlCommand()
        Dim ds As DataSet = New DataSet()
        sqlConnection1 = DB.dbConnection()

        Try
            strSQL = ""

            ' The casts to varchar(50) turn ID columns into text, so the DataTable holds strings
            ' rather than the column's database type. ProductID is selected twice, once from Stock
            ' and once from Product, so the adapter gives the second column the name ProductID1.
            strSQL = " SELECT  cast(Stock.StockID as varchar(50))AS StockID, cast(Stock.DocumentID as varchar(50))AS DocumentID, cast(Stock.ProductID as varchar(50))AS ProductID, Product.Code, Product.Name,"
            strSQL = strSQL & " cast(Stock.StandardID as varchar(50))AS StandardID, Code_1.Name AS PharmaGroup,  Code.Name As Unit,"
            strSQL = strSQL & " Document.UserDocumentNumber as DocumentNumber,"
            strSQL = strSQL & " Stock.Batch, cast(Stock.StoreID as varchar(50))AS StoreID, Store.Name AS StoreName, StockPurchase.ChallanQty,"
            strSQL = strSQL & " StockPurchase.ProcurementSource,  StockPurchase.ReceivedQty, StockPurchase.Packages,"
            strSQL = strSQL & " StockPurchase.Status, StockPurchase.LotNo, cast(StockPurchase.CurrencyID as varchar(50))AS CurrencyID, StockPurchase.ExchangeRate,"
            strSQL = strSQL & " StockPurchase.LCostFactor, cast(StockPurchase.ManufacturerID as varchar(50))AS ManufacturerID, cast(StockPurchase.ReturnTypeID as varchar(50))AS ReturnTypeID,Code_4.Name AS ReturnType,Code_2.Name AS MfgName,"
            strSQL = strSQL & " Code_3.Name AS ProcurementSourceName, StockPurchase.ManufacturingDate, StockPurchase.ExpiryDate,"
            strSQL = strSQL & " StockPurchase.Remark,cast(Product.ProductID as varchar(50))AS ProductID, cast(StockPurchase.StockPurchaseID as varchar(50))AS StockPurchaseID,"
            strSQL = strSQL & " ProductAr.ArNumber , StockPurchase.RejectQty "
            ' The joins are nested: Stock, StockPurchase and Product are joined first, then their
            ' result is joined to Store by the later "ON Store.StoreID = Stock.StoreID". Because
            ' these are inner joins, a stock row with no purchase, product, store or document row
            ' is left out.
            strSQL = strSQL & " FROM  Store INNER JOIN Stock INNER JOIN "
            strSQL = strSQL & " StockPurchase ON Stock.StockID = StockPurchase.StockID INNER JOIN "
            strSQL = strSQL & " Product ON Stock.ProductID = Product.ProductID  ON Store.StoreID = Stock.StoreID INNER JOIN "
            strSQL = strSQL & " Document ON Stock.DocumentID =  Document.DocumentID LEFT OUTER JOIN "
            ' The lookups from here on are left joins, so a row still appears when its AR,
            ' manufacturer, unit, standard, procurement source or return type has no match, and
            ' the name column is then null.
            strSQL = strSQL & " ProductAr ON Stock.ProductArID = ProductAr.ProductArID LEFT OUTER JOIN "
            strSQL = strSQL & " Code Code_2 ON StockPurchase.ManufacturerID = Code_2.CodeID LEFT OUTER JOIN "
            strSQL = strSQL & " Code ON Product.UnitID = Code.CodeID  LEFT OUTER JOIN Code Code_1 ON Stock.StandardID = Code_1.CodeID LEFT OUTER JOIN "
            strSQL = strSQL & " Code Code_3 ON StockPurchase.ProcurementSource= Code_3.CodeID LEFT OUTER JOIN "
            strSQL = strSQL & " Code Code_4 ON StockPurchase.ReturnTypeID = Code_4.CodeID "
            strSQL = strSQL & " WHERE (Stock.DocumentID = @DocumentID) "
            ' Lines come back in lot-number order rather than insertion order.
            strSQL = strSQL & " Order By StockPurchase.LotNo "

            With SqlCommand1
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlConnection1
                ' A Nothing argument is sent as an empty string instead of Nothing.
                .Parameters.AddWithValue("@DocumentID", If(DocumentID, String.Empty))
            End With

            If IsNothing(SqlCommand1.Connection) = False Then
                SqlDataAdapter1.SelectCommand = SqlCommand1
                ' Fill opens a closed connection itself and closes it again, so the explicit Close
                ' below only matters when dbConnection hands back a connection that is already
                ' open.
                SqlDataAdapter1.Fill(ds, "ProcGRNCapt")
            End If
            OpenProcGRNCaptiveDetailData = ds

        Catch ex As Exception
            objException = ex
        End Try

        If sqlConnection1 IsNot Nothing AndAlso sqlConnection1.State = ConnectionState.Open Then
            sqlConnection1.Close()
        End If

        sqlConnection1 = Nothing
        DB = Nothing

        ' The rethrown message is the original message, a new line, then the class name "dsGRN", a
        ' colon and the name of the method where the error arose. The original stack trace is not
        ' carried over.
        If Not objException Is Nothing Then
            'Throw an ApplicationException to the calling program
            Throw New ApplicationException(objException.Message & vbNewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        'Return datasets to the calling program
        Return OpenProcGRNCaptiveDetailData

    End Function

    ''' <summary>
    ''' Finds delivery challans of document type 'DC' that match a transfer number and date, were
    ''' issued by tstrSupplierID's location to strLocationID's account, and are not yet linked to a
    ''' GRN. The result is one table, "STMData".
    ''' </summary>
    Public Function GetSTMData(ByVal tstrSTMInNo As String, ByVal tstrSupplierID As String, _
             ByVal strLocationID As String, ByVal dtSTMInDate As Date) As DataSet
        Dim SQLSTMData As String
        Dim objException As Exception = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim DB As New DataBaseAccessSystem
        Dim SqlDataAdapter1 As SqlDataAdapter = New SqlDataAdapter()
        Dim SqlCommand1 As SqlCommand = New SqlCommand()
        Dim ds As DataSet = New DataSet()
        sqlConnection1 = DB.dbConnection()

        Try
            SQLSTMData = ""
            ' The challan's DocumentID is exposed as InTransitID, and this is the value
            ' GetSTMDetailData expects. Document.DocumentDate appears twice, once under its own
            ' name and once as InvoiceDate.
            SQLSTMData = " Select cast(deliverychallan.DocumentID as varchar(50))as InTransitID ,"
            SQLSTMData = SQLSTMData & " deliverychallan.GatePassNumber as GateEntryNumber,"
            SQLSTMData = SQLSTMData & " deliverychallan.GatePassDate as GateEntryDate,deliverychallan.LRNumber,"
            SQLSTMData = SQLSTMData & " Document.DocumentDate,"
            SQLSTMData = SQLSTMData & " deliverychallan.LRDate,Document.UserDocumentNumber as InvoiceNumber,"
            SQLSTMData = SQLSTMData & " Document.DocumentDate InvoiceDate,"
            ' IsPosted is a constant false bit on every row, because the query reads no posting
            ' state.
            SQLSTMData = SQLSTMData & " cast(0 as bit) IsPosted,Transport.Name AS [Transporter] "
            SQLSTMData = SQLSTMData & " From deliverychallan  inner join "
            SQLSTMData = SQLSTMData & " Document ON Document.DocumentID = deliverychallan.DocumentID Left outer join "
            ' The left join keeps challans with no transporter, in which case Transporter is null.
            SQLSTMData = SQLSTMData & " Transport ON Transport.TransportID = deliverychallan.transportID "
            SQLSTMData = SQLSTMData & " Where Document.DocumentType = 'DC' "
            ' The sending side is matched on the document's LocationID and the receiving side on
            ' the challan's AccountID, so the two location arguments must not be swapped.
            SQLSTMData = SQLSTMData & " And Document.LocationID = @SupplierID"
            SQLSTMData = SQLSTMData & " And Document.UserDocumentNumber = @STMInNo"
            SQLSTMData = SQLSTMData & " And Document.DocumentDate = @STMInDate"
            SQLSTMData = SQLSTMData & " And deliverychallan.AccountID = @LocationID "

            ' Challans already used by a GRN have a GrnDocumentID, so they drop out and can't be
            ' received twice through this lookup.
            SQLSTMData = SQLSTMData & " And deliverychallan.GrnDocumentID is null"

            With SqlCommand1
                .CommandType = CommandType.Text
                .CommandText = SQLSTMData
                .Connection = sqlConnection1
                .Parameters.AddWithValue("@SupplierID", If(tstrSupplierID, String.Empty))
                ' VB's Trim turns Nothing into an empty string and strips surrounding spaces. For
                ' example, " ST-5 " is matched as "ST-5".
                .Parameters.AddWithValue("@STMInNo", Trim(tstrSTMInNo))
                ' Only the date part is sent. A value of 14:30 on a given day becomes midnight of
                ' that day, so it equals a DocumentDate stored without a time.
                .Parameters.AddWithValue("@STMInDate", dtSTMInDate.Date)
                .Parameters.AddWithValue("@LocationID", If(strLocationID, String.Empty))
            End With

            If IsNothing(SqlCommand1.Connection) = False Then
                SqlDataAdapter1.SelectCommand = SqlCommand1
                SqlDataAdapter1.Fill(ds, "STMData")
            End If
            GetSTMData = ds

        Catch ex As Exception
            objException = ex
        End Try

        If sqlConnection1.State = ConnectionState.Open Then
            sqlConnection1.Close()
        End If

        sqlConnection1 = Nothing
        DB = Nothing

        If Not objException Is Nothing Then
            'Throw an ApplicationException to the calling program
            Throw New ApplicationException(objException.Message & vbNewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        'Return datasets to the calling program
        Return GetSTMData

    End Function
    ''' <summary>
    ''' Loads the stock lines of one delivery-challan document, given its ID as returned in
    ''' GetSTMData's InTransitID. The result is one table, "STMDetail", with a row per Stock row
    ''' that has matching DeliveryChallanData.
    ''' </summary>
    Public Function GetSTMDetailData(ByVal tstrGRNIntransitID As String) As DataSet
        Dim SQLSTMDetail As String
        Dim objException As Exception = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim DB As New DataBaseAccessSystem
        Dim SqlDataAdapter1 As SqlDataAdapter = New SqlDataAdapter()
        Dim SqlCommand1 As SqlCommand = New SqlCommand()
        Dim ds As DataSet = New DataSet()
        sqlConnection1 = DB.dbConnection()

        Try
            SQLSTMDetail = SQLSTMDetail + " Select SECUNIT.Name as SecUom, cast(Stock.StockID as varchar(50))as InTransitStockID,"
            SQLSTMDetail = SQLSTMDetail + " cast(Stock.ProductID as varchar(50))AS [ItemID],Product.Code AS [ItemNo], "
            SQLSTMDetail = SQLSTMDetail + " Product.Name AS [ItemName],cast(Stock.StandardID as varchar(50))as StandardID,"
            SQLSTMDetail = SQLSTMDetail + " Standard.Name AS [Ph.Group],UNIT.Name AS [UoM], "
            SQLSTMDetail = SQLSTMDetail + " ProductAr.BatchNo as Batch,cast(Stock.StoreID as varchar(50))as StoreID,"
            ' Packages comes from the challan's shipper count for that stock line.
            SQLSTMDetail = SQLSTMDetail + " Store.Name AS [StoreName],DeliveryChallanData.NoShippers AS [Packages], "
            ' ChallanQty and Recd.Qty both take the stock's OutQuantity, so the received quantity
            ' starts equal to the quantity sent. Landed rate, expiry, manufacture date and
            ' manufacturer are read from the AR record, not from the stock row.
            SQLSTMDetail = SQLSTMDetail + " Stock.OutQuantity AS [ChallanQty],Stock.OutQuantity AS [Recd.Qty],cast(ProductAR.ProductARID as varchar(50))as ProductARID,ProductAr.ArNumber AS [ARNO], "
            SQLSTMDetail = SQLSTMDetail + " cast(ProductAR.LocationID as varchar(50))AS [FromLocID],ProductAR.LandedRate,ProductAr.ExpiryDate,"
            SQLSTMDetail = SQLSTMDetail + " ProductAr.MfgDate AS [ManufacturingDate],cast(ProductAr.ManufacturerID as varchar(50))AS [ManufacturerID],Manuf.Name As [MfgName]"
            SQLSTMDetail = SQLSTMDetail + " From Document "
            SQLSTMDetail = SQLSTMDetail + " inner join DeliveryChallan on"
            SQLSTMDetail = SQLSTMDetail + " Document.DocumentID=DeliveryChallan.DocumentID"
            SQLSTMDetail = SQLSTMDetail + " inner join Stock  "
            SQLSTMDetail = SQLSTMDetail + " ON Stock.DocumentID = Document.DocumentID "
            SQLSTMDetail = SQLSTMDetail + " inner join DeliveryChallanData on"
            ' Requiring both the StockID and the DeliveryChallanID match ties each detail row to
            ' this challan's own stock. Stock rows of the document with no challan-data row are
            ' dropped.
            SQLSTMDetail = SQLSTMDetail + " DeliveryChallanData.StockID =stock.StockID and "
            SQLSTMDetail = SQLSTMDetail + " DeliveryChallanData.DeliveryChallanID=DeliveryChallan.DeliveryChallanID"
            SQLSTMDetail = SQLSTMDetail + " left outer join "
            ' Product, store, AR and code lookups are left joins, so missing master data yields
            ' nulls rather than losing the line.
            SQLSTMDetail = SQLSTMDetail + " ProductAr ON Stock.ProductArID = ProductAr.ProductArID left outer join "
            SQLSTMDetail = SQLSTMDetail + " Product ON Stock.ProductID = Product.ProductID left outer join "
            SQLSTMDetail = SQLSTMDetail + " Store ON Store.StoreID = Stock.StoreID left outer join "
            SQLSTMDetail = SQLSTMDetail + " Transport ON Transport.TransportID = DeliveryChallan.TransportID left outer join "
            SQLSTMDetail = SQLSTMDetail + " Code Standard ON Stock.StandardID = Standard.CodeID left outer join "
            SQLSTMDetail = SQLSTMDetail + " Code SECUNIT ON Product.SECUnitID = SECUNIT.CodeID left outer join "
            SQLSTMDetail = SQLSTMDetail + " Code UNIT ON Product.UnitID = UNIT.CodeID left outer join"
            SQLSTMDetail = SQLSTMDetail + " Code Manuf ON ProductAr.ManufacturerID = Manuf.CodeID"
            SQLSTMDetail = SQLSTMDetail + " Where Document.DocumentID = @GRNIntransitID"

            With SqlCommand1
                .CommandType = CommandType.Text
                .CommandText = SQLSTMDetail
                .Connection = sqlConnection1
                ' The ID is trimmed, and Nothing becomes an empty string.
                .Parameters.AddWithValue("@GRNIntransitID", Trim(tstrGRNIntransitID))
            End With

            If IsNothing(SqlCommand1.Connection) = False Then
                SqlDataAdapter1.SelectCommand = SqlCommand1
                SqlDataAdapter1.Fill(ds, "STMDetail")
            End If
            GetSTMDetailData = ds

        Catch ex As Exception
            objException = ex
        End Try

        If sqlConnection1.State = ConnectionState.Open Then
            sqlConnection1.Close()
        End If

        sqlConnection1 = Nothing
        DB = Nothing

        If Not objException Is Nothing Then
            'Throw an ApplicationException to the calling program
            Throw New ApplicationException(objException.Message & vbNewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        'Return datasets to the calling program
        Return GetSTMDetailData

    End Function

    ''' <summary>
    ''' Returns True when a GRN document at strLocationID already records tstrSTMNo as its challan
    ''' number, with the same challan date and tstrSourceLocID as its account, for one fixed GRN
    ''' type. The Boolean is returned through the function-name variable set below.
    ''' </summary>
    Public Function ExistSTMNo(ByVal tstrSTMNo As String, ByVal tstrSourceLocID As String, _
                ByVal strLocationID As String, ByVal dtChallanDate As Date) As Boolean
        Dim SqlString As String
        Dim objException As Exception = Nothing
        Dim sqlConnection1 As SqlConnection
        Dim DB As New DataBaseAccessSystem
        Dim SqlDataAdapter1 As SqlDataAdapter = New SqlDataAdapter()
        Dim SqlCommand1 As SqlCommand = New SqlCommand()
        Dim ds As DataSet = New DataSet()
        sqlConnection1 = DB.dbConnection()

        Try
            SqlString = ""
            SqlString = SqlString + " Select GRNData.ChallanNumber from GrnData inner join "
            SqlString = SqlString + " Document ON GrnData.DocumentID = Document.DocumentID inner join "
            SqlString = SqlString + " GRNDefination ON GRNData.GRNDefinationID = GRNDefination.GRNDefinationID "
            ' Only GRNs whose definition carries this fixed type ID are counted. GRNs of other
            ' types with the same challan number don't count as a match.
            SqlString = SqlString + " Where GRNDefination.GRNTypeID = '22516CFC-E42B-4C26-9AFD-D5D40F63B752' "
            SqlString = SqlString + " And GRNData.AccountID = @SourceLocID"
            SqlString = SqlString + " And Document.DocumentType = 'GRN' And Document.LocationID = @LocationID"
            SqlString = SqlString + " And GRNData.ChallanNumber = @STMNo and GRNData.ChallanDate = @ChallanDate"
            With SqlCommand1
                .CommandType = CommandType.Text
                .CommandText = SqlString
                .Connection = sqlConnection1
                .Parameters.AddWithValue("@SourceLocID", If(tstrSourceLocID, String.Empty))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, String.Empty))
                .Parameters.AddWithValue("@STMNo", If(tstrSTMNo, String.Empty))
                ' The date is passed with its time of day, unlike in GetSTMData, so equality needs
                ' the stored ChallanDate to carry the same time.
                .Parameters.AddWithValue("@ChallanDate", dtChallanDate)
            End With

            If IsNothing(SqlCommand1.Connection) = False Then
                SqlDataAdapter1.SelectCommand = SqlCommand1
                SqlDataAdapter1.Fill(ds, "ExistSTMNo")
            End If

            ' Any returned row means a match, so duplicates count the same as one row. No rows
            ' gives False.
            If IsNothing(ds.Tables(0)) = False Then
                If ds.Tables(0).Rows.Count > 0 Then
                    ExistSTMNo = True
                Else
                    ExistSTMNo = False
                End If
            Else
                ExistSTMNo = False
            End If
        Catch ex As Exception
            objException = ex
        End Try

        ' As in the other methods, Close runs only for a connection that is still open, and it
        ' runs before any error is rethrown.
        If sqlConnection1.State = ConnectionState.Open Then
            sqlConnection1.Close()
        End If

        sqlConnection1 = Nothing
        DB = Nothing

        If Not objException Is Nothing Then
            'Throw an ApplicationException to the calling program
            Throw New ApplicationException(objException.Message & vbNewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function
End Class
