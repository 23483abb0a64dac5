Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Handles ORR documents, which move a quantity of one product lot (a ProductAr row, known by its
''' AR number) out of one store and into another store of the same location. The Fill methods and
''' OpenData each open their own connection from DataBaseAccessSystem, load one or more named tables
''' into a DataSet for the caller, and close it. FillStore's two lists and OpenData split stores by
''' the same fixed Type value. InsertData writes everything in one ReadCommitted transaction: a
''' Document header, a ProductionDocument link, a copied ProductAr lot for the destination store and
''' a pair of Stock rows, one out and one in. AssignNewARNo, Get_ARNumber and Exists_ArNo draw AR
''' numbers from the Counters table, while InsertData takes its AR number from dsGRNSampling. Each
''' public method closes its connection before turning a failure caught in its Try block into an
''' ApplicationException.
''' </summary>
Public Class dsORR
    ''' <summary>
    ''' CodeTypeID value that FillReason uses to pick Code rows; it is concatenated into that query
    ''' as a quoted literal.
    ''' </summary>
    Const StrReaTypeID As String = "{C013FA3B-3FA9-11D6-B3AE-0050BA899FDD}"

#Region "Filling"
    ''' <summary>
    ''' Returns two tables for one location. FromStore holds the stores whose TYPE equals the fixed
    ''' value in the first query, and ToStore holds the stores with any other TYPE. Both are sorted
    ''' by name and carry the store ID cast to text. A null location ID is sent as an empty string.
    ''' </summary>
    Public Function FillStore(ByVal StrLocID As String) As DataSet
        Dim DsList As New DataSet()
        Dim DsData As DataSet
        Dim objConn As SqlConnection
        Dim objAccess As DataBaseAccessSystem
        Dim objAdapter As New System.Data.SqlClient.SqlDataAdapter()
        Dim objCmd As New System.Data.SqlClient.SqlCommand()
        Dim strSQL As String

        objAccess = New DataBaseAccessSystem
        objConn = objAccess.dbConnection()

        ' The exception is kept instead of being rethrown at once, so the connection is closed
        ' first and the rethrow below happens after cleanup.
        Dim ObjException As Exception = Nothing
        Try

            'from store
            strSQL = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Store.Name as StoreName,"
            strSQL += "Store.Code as StoreCode From Store Where Store.LocationID=@LocID"
            ' ToStore below uses the opposite test, so each store with a TYPE lands in exactly one
            ' list. A store whose TYPE is NULL fails both tests and appears in neither.
            strSQL += " And TYPE= 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD'"
            strSQL += " Order By Store.Name"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = objConn
                ' One command object serves both queries, so its parameters are cleared before
                ' @LocID is added again.
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocID", If(StrLocID, ""))
            End With
            If IsNothing(objCmd.Connection) = False Then
                objAdapter.SelectCommand = objCmd
                ' Fill leaves the connection in the state it found it, which is why the connection
                ' is closed explicitly after the Try.
                objAdapter.Fill(DsList, "FromStore")
            End If
            'to store
            strSQL = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Store.Name as StoreName,"
            strSQL += "Store.Code as StoreCode From Store Where Store.LocationID=@LocID"
            strSQL += " And TYPE<> 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD'"
            strSQL += " Order By Store.Name"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = objConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocID", If(StrLocID, ""))
            End With
            If IsNothing(objCmd.Connection) = False Then
                objAdapter.SelectCommand = objCmd
                objAdapter.Fill(DsList, "ToStore")
            End If

            DsData = DsList
            DsList = Nothing
            objAdapter = Nothing
            objCmd = Nothing
        Catch ex As Exception
            DsList = Nothing : objAdapter = Nothing : objCmd = Nothing
            ObjException = ex
        End Try
        ' The connection is closed on both the success and the failure path before any rethrow.
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing : objAccess = Nothing
        If Not ObjException Is Nothing Then
            ' The new message keeps the original text and adds a line "dsORR:" followed by
            ' TargetSite.Name. TargetSite is the method where the exception was raised, which may
            ' be a library method rather than this one.
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
        Return DsData
    End Function
    ''' <summary>
    ''' Loads what one store of a location can issue. Table Product lists each product that has a
    ''' ProductAr row with positive BalanceQty there, with its code, name and unit code as UOM.
    ''' Table AR lists each such lot with its rate, balance, expiry and AR number. The caller
    ''' relates the two tables through ProductID.
    ''' </summary>
    Public Function FillProductNAR(ByVal StrLocID As String, ByVal StrStoreID As String) As DataSet
        Dim DsList As New DataSet()
        Dim DsData As DataSet
        Dim objConn As SqlConnection
        Dim objAccess As DataBaseAccessSystem
        Dim objAdapter As New System.Data.SqlClient.SqlDataAdapter()
        Dim objCmd As New System.Data.SqlClient.SqlCommand()
        Dim strSQL As String

        objAccess = New DataBaseAccessSystem
        objConn = objAccess.dbConnection()
        Dim ObjException As Exception = Nothing
        Try
            'open products
            strSQL = "SELECT DISTINCT TOP 100 PERCENT "
            strSQL = strSQL + " Cast(ProductAr.LocationID as Varchar(50)) as LocationID, Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            strSQL = strSQL + "Cast(ProductAr.StoreID as Varchar(50)) as StoreID, Product.Code as ProductCode, Product.Name as ProductName, "
            strSQL = strSQL + "Code.Code AS UOM FROM Product INNER JOIN ProductAr ON Product.ProductID = ProductAr.ProductID INNER JOIN Code ON Product.UnitID = Code.CodeID "
            ' DISTINCT collapses several positive-balance lots of the same product into one row
            ' per product.
            strSQL = strSQL + " WHERE (ProductAr.LocationID = @LocID) AND (ProductAr.StoreID = @StoreID) AND (ProductAr.BalanceQty > 0) ORDER BY Product.Name "
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = objConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocID", If(StrLocID, ""))
                .Parameters.AddWithValue("@StoreID", If(StrStoreID, ""))
            End With
            If IsNothing(objCmd.Connection) = False Then
                objAdapter.SelectCommand = objCmd
                objAdapter.Fill(DsList, "Product")
            End If
            'ProductARNo Details
            strSQL = "SELECT Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,Cast(ProductAr.StandardID as Varchar(50)) as StandardID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            ' Lots with a BalanceQty of 0 or less are left out. Lots are ordered by ArNumber, so
            ' they come in AR-number order within the store.
            strSQL = strSQL + " LandedRate,ProductAr.BalanceQty AS TotBalance,ExpiryDate,ArNumber FROM ProductAr WHERE StoreID = @StoreID AND ProductAr.LocationID = @LocID "
            strSQL = strSQL + " AND ProductAr.BalanceQty > 0"
            strSQL = strSQL + " Order By ProductAr.ArNumber "
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = objConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@StoreID", If(StrStoreID, ""))
                .Parameters.AddWithValue("@LocID", If(StrLocID, ""))
            End With
            If IsNothing(objCmd.Connection) = False Then
                objAdapter.SelectCommand = objCmd
                objAdapter.Fill(DsList, "AR")
            End If
            DsData = DsList
            DsList = Nothing
            objAdapter = Nothing
            objCmd = Nothing
        Catch ex As Exception
            DsList = Nothing : objAdapter = Nothing : objCmd = Nothing
            ObjException = ex
        End Try
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing : objAccess = Nothing
        If Not ObjException Is Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
        Return DsData
    End Function
    ''' <summary>
    ''' Lists the Code rows of the CodeTypeID held in StrReaTypeID as table Reason, with ID, name
    ''' and code, sorted by name. It takes no input, so no parameters are set.
    ''' </summary>
    Public Function FillReason() As DataSet
        Dim DsList As New DataSet()
        Dim DsData As DataSet
        Dim objConn As SqlConnection
        Dim objAccess As DataBaseAccessSystem
        Dim objAdapter As New System.Data.SqlClient.SqlDataAdapter()
        Dim objCmd As New System.Data.SqlClient.SqlCommand()
        Dim strSQL As String

        objAccess = New DataBaseAccessSystem
        objConn = objAccess.dbConnection()
        Dim ObjException As Exception = Nothing
        Try
            'Reason
            strSQL = "Select Cast(Code.CodeID as Varchar(50)) as ReasonID,Code.Name as ReasonName,Code.Code as ReasonCode"
            ' The constant is concatenated between quotes because it is fixed text rather than
            ' caller input.
            strSQL += " From Code Where Code.CodeTypeID='" & StrReaTypeID & "'"
            strSQL += " Order By Name"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = objConn
            End With
            If IsNothing(objCmd.Connection) = False Then
                objAdapter.SelectCommand = objCmd
                objAdapter.Fill(DsList, "Reason")
            End If
            DsData = DsList
            DsList = Nothing
            objAdapter = Nothing
            objCmd = Nothing
        Catch ex As Exception
            DsList = Nothing : objAdapter = Nothing : objCmd = Nothing
            ObjException = ex
        End Try
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing : objAccess = Nothing
        If Not ObjException Is Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
        Return DsData
    End Function
    ''' <summary>
    ''' Loads ORR documents for browsing and lookup. Table Document has one row per matching Stock
    ''' line, joined to its header, both stores, reason, lot, product and unit. Table ARNo is loaded
    ''' second on the same connection.
    ''' </summary>
    Public Function OpenData(ByVal StrFilter As String) As DataSet
        Dim DsOpen As New DataSet()
        Dim DsData As DataSet
        Dim objConn As SqlConnection
        Dim objAccess As DataBaseAccessSystem
        Dim objAdapter As New System.Data.SqlClient.SqlDataAdapter()
        Dim objCmd As New System.Data.SqlClient.SqlCommand()
        Dim StrSQL As String

        objAccess = New DataBaseAccessSystem
        objConn = objAccess.dbConnection()
        Dim ObjException As Exception = Nothing
        Try

            'Document
            StrSQL = "SELECT Cast(Document.DocumentID as Varchar(50)) as DocumentID, Document.DocumentNumber,Document.DocumentDate, Cast(ProductionDocument.FromStoreID as Varchar(50)) as FromStoreID,"
            ' Store is joined on FromStoreID and Store_1 on ToStoreID, so the From* and To*
            ' columns come from two aliases of the same table.
            StrSQL = StrSQL + "Cast(ProductionDocument.ToStoreID as Varchar(50)) as ToStoreID,Store.Code AS FromStoreCode, Store.Name AS FromStoreName, Store_1.Code AS ToStoreCode, Store_1.Name AS ToStoreName,"
            StrSQL = StrSQL + "Code.Name AS ReasonName, Code.CodeID as ReasonID,ProductAr.ArNumber,ProductAr.ArDate, Stock.InQuantity, Code_1.Code AS UOM, Product.Code AS ProductCode,"
            StrSQL = StrSQL + "Product.Name AS ProductName, Document.Remarks, Cast(Stock.StockID as Varchar(50)) as StockID, Cast(Stock.ProductID as Varchar(50)) as ProductID,"
            StrSQL = StrSQL + " Store.Type FROM Document INNER JOIN ProductionDocument ON Document.DocumentID = ProductionDocument.DocumentID "
            StrSQL = StrSQL + " INNER JOIN Stock ON Document.DocumentID = Stock.DocumentID INNER JOIN Store ON ProductionDocument.FromStoreID = Store.StoreID "
            StrSQL = StrSQL + " INNER JOIN Store Store_1 ON ProductionDocument.ToStoreID = Store_1.StoreID INNER JOIN Code ON Stock.ReasonID = Code.CodeID INNER JOIN "
            StrSQL = StrSQL + " ProductAr ON Stock.ProductArID = ProductAr.ProductArID INNER JOIN Product ON Stock.ProductID = Product.ProductID INNER JOIN Code Code_1 ON Product.UnitID = Code_1.CodeID "
            ' Only documents whose from-store has the Type used for FillStore's FromStore list are
            ' returned. Only Stock lines with a non-zero InQuantity are returned, which for an
            ' InsertData document is the receiving row in the destination store.
            StrSQL = StrSQL + " WHERE (Document.DocumentType = 'ORR') AND (Store.Type = 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD') AND (Stock.InQuantity <> 0) "
            ' StrFilter is appended as raw SQL after "And", so it must be a complete condition
            ' over the joined tables, for example "Document.DocumentNumber = 15". A blank or
            ' whitespace-only filter adds nothing.
            If Not Trim(StrFilter) = "" Then
                StrSQL = StrSQL & " And " & StrFilter
            End If
            ' The text is already non-empty at this point, so the descending DocumentNumber order
            ' is always added and the newest numbers come first.
            If Not Trim(StrSQL) = "" Then
                StrSQL += " Order By Document.DocumentNumber Desc"
            End If
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = objConn
            End With
            If IsNothing(objCmd.Connection) = False Then
                objAdapter.SelectCommand = objCmd
                objAdapter.Fill(DsOpen, "Document")
            End If
            'ARNo
            StrSQL = "SELECT ProductAr.ArNumber,Stock.DocumentID as DocumentID FROM Stock INNER JOIN ProductAr ON Stock.ProductArID = ProductAr.ProductArID WHERE Stock.OutQuantity <> 0"
            ' Table ARNo pairs the AR number of every Stock row with a non-zero OutQuantity with
            ' its DocumentID, for all documents regardless of StrFilter. For an InsertData
            ' document that row is the issue from the source lot. Relating ARNo to Document on
            ' DocumentID therefore gives the old AR number next to the new one.
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = objConn
            End With
            If IsNothing(objCmd.Connection) = False Then
                objAdapter.SelectCommand = objCmd
                objAdapter.Fill(DsOpen, "ARNo")
            End If
            DsData = DsOpen
            DsOpen = Nothing
            objAdapter = Nothing : objCmd = Nothing
        Catch ex As Exception
            DsOpen = Nothing : objAdapter = Nothing : objCmd = Nothing
            ObjException = ex
        End Try
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing : objAccess = Nothing
        If Not ObjException Is Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
        Return DsData
    End Function
#End Region

#Region "AR Methods"
    ''' <summary>
    ''' Produces the next AR number for a product. It finds the product's ProductTypeID and asks
    ''' Get_ARNumber for an "AR" number with no book. If Exists_ArNo finds that number already used
    ''' in the location, it draws one more number on a fresh connection and returns that second
    ''' number without checking it again.
    ''' </summary>
    Public Function AssignNewARNo(ByVal strItemID As String, ByVal LocID As String, ByVal dtLoginDate As Date, ByVal ComPanyID As String, ByVal FinancialyearID As String) As String
        Dim strProductTypeID As String = ""
        Dim DsARDetails As New DataSet
        Dim DaARData As New SqlDataAdapter
        Dim cmdtocmd As New SqlCommand
        Dim myConnection As DataBaseAccessSystem
        Dim cnt As SqlConnection
        Dim ObjMisc As dsMiscelleanous
        Dim strAutID As String
        Dim blnExists As Boolean

        myConnection = New DataBaseAccessSystem()
        cnt = myConnection.dbConnection()
        ObjMisc = New dsMiscelleanous
        Dim objException As Exception = Nothing
        Try
            With cmdtocmd
                .CommandType = CommandType.Text
                .CommandText = "Select  cast(ProductTypeID as varchar(50)) as ProductTypeID From Product Where ProductID = @ProductID"
                .Connection = cnt
                .Parameters.AddWithValue("@ProductID", If(strItemID, ""))
            End With

            If Not IsNothing(cmdtocmd.Connection) Then
                DaARData.SelectCommand = cmdtocmd
                DaARData.Fill(DsARDetails)
            End If
            ' Only the first returned row is used. If the product is not found, the product type
            ' stays empty and Get_ARNumber finds no product-type prefix for it.
            If DsARDetails.Tables(0).DefaultView.Count > 0 Then
                strProductTypeID = CType(DsARDetails.Tables(0).DefaultView(0)("ProductTypeID"), String)
            End If

            ' Get_ARNumber commits its counter change and closes cnt. Because its connection
            ' argument is ByRef, it also sets cnt to Nothing. That is why a new connection is
            ' fetched before the retry and why the cleanup below tests cnt for Nothing.
            strAutID = Get_ARNumber(ComPanyID, LocID, strProductTypeID, "AR", dtLoginDate, FinancialyearID, cnt, "")
            ' Exists_ArNo opens and closes its own connection, so it works even though cnt has
            ' already been cleared.
            blnExists = Exists_ArNo(LocID, strAutID)
            If blnExists Then
                ' Every call advances the counter, so a collision uses up two serials. For
                ' example, if serial 8 gives a number that already exists, the returned number
                ' uses serial 9.
                cnt = myConnection.dbConnection()
                strAutID = Get_ARNumber(ComPanyID, LocID, strProductTypeID, "AR", dtLoginDate, FinancialyearID, cnt, "")
            End If
            DaARData = Nothing : cmdtocmd = Nothing : DsARDetails = Nothing
        Catch ex As Exception
            DaARData = Nothing : cmdtocmd = Nothing : DsARDetails = Nothing
            objException = ex
        End Try
        ' cnt can be Nothing here, and it is already closed after a normal Get_ARNumber call, so
        ' both conditions are needed before calling Close.
        If Not IsNothing(cnt) AndAlso cnt.State = ConnectionState.Open Then
            cnt.Close()
        End If
        cnt = Nothing : myConnection = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
        Return strAutID
    End Function
    ''' <summary>
    ''' Builds a number from the location prefix, two characters of the financial year, the
    ''' product-type prefix and a serial, and advances the matching Counters row. All of this runs
    ''' inside one ReadCommitted transaction on objConn, which is committed before the number is
    ''' returned. The connection is closed at the end, and the caller's variable is set to Nothing
    ''' on both success and failure because objConn is ByRef.
    ''' </summary>
    Public Function Get_ARNumber(ByVal strCompanyID As String, ByVal strlocationID As String, ByVal strProductTypeID As String, ByVal strDocumentType As String, ByVal dtDocumentDate As Date, ByVal strYearID As String, ByRef objConn As SqlConnection, Optional ByVal strBookID As String = "") As String
        Dim Objaccess As New DataBaseAccessSystem
        Dim objCmdAdapter As New SqlDataAdapter
        Dim objCommand As New SqlCommand
        Dim dsLocation As New DataSet
        Dim dsStockType As New DataSet
        Dim dsFinyear As New DataSet
        Dim sqlTrans As SqlTransaction
        Dim intSerialNumber As Double
        Dim Counters_NewID As String
        Dim Counters_UpdateID As String
        Dim dsCounters As New DataSet
        Dim dsdata As New DataSet
        Dim strLocationPrefix As String = ""
        Dim ProductTypePrefix As String = ""
        Dim dsStockTypePrefix As New DataSet
        Dim strStockPrefix As String = ""
        Dim strDocNumber As String
        Dim strSerialNumber As String
        Dim ObjMisc As New dsMiscelleanous

        ' BeginTransaction needs an open connection, so the caller must pass one as returned by
        ' dbConnection. Every command below is enlisted in this transaction.
        sqlTrans = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objException As Exception = Nothing
        Try
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = " Select * From comLocMstr Where LocationID = @LocationID"
                .Connection = objConn
                .Transaction = sqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(strlocationID, ""))
                .ExecuteNonQuery()
            End With
            If Not IsNothing(objCommand.Connection) Then
                objCmdAdapter.SelectCommand = objCommand
                objCmdAdapter.Fill(dsLocation)
            End If
            ' Takes ARNoPrefix from the first comLocMstr row, trimmed. A NULL prefix or an unknown
            ' location leaves the prefix empty.
            If dsLocation.Tables(0).DefaultView.Count > 0 Then
                If Not IsDBNull(dsLocation.Tables(0).DefaultView(0)("ARNoPrefix")) Then strLocationPrefix = Trim(CType(dsLocation.Tables(0).DefaultView(0)("ARNoPrefix"), String)) Else strLocationPrefix = ""
            End If
            dsLocation.Dispose()

            With objCommand
                .CommandType = CommandType.Text
                .CommandText = " Select Prefix From ProductType Where ProductTypeID = @ProductTypeID"
                .Connection = objConn
                .Transaction = sqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
                .ExecuteNonQuery()
            End With
            If Not IsNothing(objCommand.Connection) Then
                objCmdAdapter.SelectCommand = objCommand
                objCmdAdapter.Fill(dsStockTypePrefix)
            End If
            If dsStockTypePrefix.Tables(0).DefaultView.Count > 0 Then
                ' A NULL Prefix or an unknown product type gives an empty product-type prefix.
                ProductTypePrefix = IIf(Not IsDBNull(dsStockTypePrefix.Tables(0).DefaultView(0)("Prefix")), dsStockTypePrefix.Tables(0).DefaultView(0)("Prefix"), "")
            Else
                ProductTypePrefix = ""
            End If
            dsStockTypePrefix.Dispose()

            With objCommand
                .CommandType = CommandType.Text
                .CommandText = " Select * From comYearMstr Where YearPK = @YearID And LocationID = @LocationID"
                .Connection = objConn
                .Transaction = sqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@YearID", If(strYearID, ""))
                .Parameters.AddWithValue("@LocationID", If(strlocationID, ""))
                .ExecuteNonQuery()
            End With
            If Not IsNothing(objCommand.Connection) Then
                objCmdAdapter.SelectCommand = objCommand
                objCmdAdapter.Fill(dsFinyear)
            End If
            If dsFinyear.Tables(0).DefaultView.Count > 0 Then
                ' Characters 3 and 4 of the trimmed FinYear become the year part; for example,
                ' FinYear "AB12CD" gives "12". With no comYearMstr row for this year and location,
                ' the year part stays empty.
                strStockPrefix = (Microsoft.VisualBasic.Mid(Trim(CType(dsFinyear.Tables(0).DefaultView(0)("FinYear"), String)), 3, 2))
            End If



            strDocNumber = " SELECT * FROM Counters "
            strDocNumber += " WHERE CompanyID = @CompanyID"
            strDocNumber += " AND LocationID = @LocationID"
            strDocNumber += " AND DocumentType = @DocumentType "
            strDocNumber += " AND YearID = @YearID "
            strDocNumber += " AND ProductTypeID = @ProductTypeID"
            ' An empty prefix is matched with IS NULL because the insert below stores empty
            ' prefixes as NULL. Comparing with an empty string would never find those rows, so a
            ' fresh counter would be inserted on every call.
            If ProductTypePrefix = "" Then
                strDocNumber += " AND ItemTypePrefix is null"
            Else
                strDocNumber += " AND ItemTypePrefix = @ItemTypePrefix"
            End If
            If strLocationPrefix = "" Then
                strDocNumber += " AND LocationPrefix is null"
            Else
                strDocNumber += " AND LocationPrefix = @LocationPrefix"
            End If
            ' The book is part of the match only when one is given. With a blank book, rows of any
            ' BookID match.
            If Not Trim(strBookID) = "" Then
                strDocNumber = strDocNumber & " and BookID = @BookID"
            End If

            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strDocNumber
                .Connection = objConn
                .Transaction = sqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strlocationID, ""))
                .Parameters.AddWithValue("@DocumentType", If(strDocumentType, ""))
                .Parameters.AddWithValue("@YearID", If(strYearID, ""))
                .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
                .Parameters.AddWithValue("@ItemTypePrefix", If(ProductTypePrefix, ""))
                .Parameters.AddWithValue("@LocationPrefix", If(strLocationPrefix, ""))
                .Parameters.AddWithValue("@BookID", If(strBookID, ""))
                .ExecuteNonQuery()
            End With
            If Not IsNothing(objCommand.Connection) Then
                objCmdAdapter.SelectCommand = objCommand
                objCmdAdapter.Fill(dsCounters)
            End If
            ' With no counter yet, one is inserted with SerialNumber 1 and that serial is used, so
            ' the first number for a new combination ends in 0001.
            If dsCounters.Tables(0).DefaultView.Count <= 0 Then
                Counters_NewID = ""
                Counters_NewID = " insert into Counters "
                Counters_NewID += " ( CounterID, CompanyID, LocationID, DocumentType, BookID, YearID , SerialNumber, DocumentDate, ProductTypeID, ItemTypePrefix,LocationPrefix )"
                Counters_NewID += " values ( "
                ' The new CounterID comes from dsMiscelleanous.GetNewID on the same connection and
                ' transaction and is quoted into the text. The document date goes in as an
                ' MM/dd/yyyy literal.
                Counters_NewID += " '" & ObjMisc.GetNewID(objConn, sqlTrans) & "', "
                Counters_NewID += " @CompanyID, "
                Counters_NewID += " @LocationID, "
                Counters_NewID += " @DocumentType, "
                Counters_NewID += " @BookID, "
                Counters_NewID += " @YearID, "
                Counters_NewID += " 1 "
                Counters_NewID += " ,'" & dtDocumentDate.ToString("MM/dd/yyyy") & "' ,"
                Counters_NewID += " @ProductTypeID ,"
                Counters_NewID += " @ItemTypePrefix,"
                Counters_NewID += " @LocationPrefix"


                Counters_NewID += ")"
                With objCommand
                    .CommandType = CommandType.Text
                    .CommandText = Counters_NewID
                    .Connection = objConn
                    .Transaction = sqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                    .Parameters.AddWithValue("@LocationID", If(strlocationID, ""))
                    .Parameters.AddWithValue("@DocumentType", If(strDocumentType, ""))
                    ' A blank book or prefix is stored as NULL, which keeps the row findable by
                    ' the IS NULL tests in later lookups and updates.
                    .Parameters.AddWithValue("@BookID", If(Not Trim(strBookID) = "", CObj(Trim(strBookID)), DBNull.Value))
                    .Parameters.AddWithValue("@YearID", If(strYearID, ""))
                    .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
                    .Parameters.AddWithValue("@ItemTypePrefix", If(Not Trim(ProductTypePrefix) = "", CObj(Trim(ProductTypePrefix)), DBNull.Value))
                    .Parameters.AddWithValue("@LocationPrefix", If(Not Trim(strLocationPrefix) = "", CObj(Trim(strLocationPrefix)), DBNull.Value))
                    .ExecuteNonQuery()
                End With
                intSerialNumber = 1
            Else
                ' For an existing counter, the serial is the stored SerialNumber plus one; for
                ' example, 41 becomes 42.
                intSerialNumber = Val(dsCounters.Tables(0).DefaultView(0)("SerialNumber")) + 1
                dsCounters.Tables(0).DefaultView(0)("SerialNumber") = Val(intSerialNumber)
                dsCounters.Tables(0).DefaultView(0)("DocumentDate") = dtDocumentDate.ToString("MM/dd/yyyy")
                Counters_UpdateID = ""
                ' The new serial and date are written back under the same match conditions as the
                ' lookup, so the row that was read is the row that gets updated.
                Counters_UpdateID = "Update Counters set Serialnumber= " & intSerialNumber & " , "
                Counters_UpdateID += "  Documentdate= '" & dtDocumentDate.ToString("MM/dd/yyyy") & "'"
                Counters_UpdateID += " WHERE CompanyID = @CompanyID"
                Counters_UpdateID += " AND LocationID = @LocationID"
                Counters_UpdateID += " AND DocumentType = @DocumentType"
                Counters_UpdateID += " AND YearID = @YearID "
                Counters_UpdateID += " AND ProductTypeID = @ProductTypeID"
                If ProductTypePrefix = "" Then
                    Counters_UpdateID += " AND ItemTypePrefix is null"
                Else
                    Counters_UpdateID += " AND ItemTypePrefix = @ItemTypePrefix"
                End If
                If strLocationPrefix = "" Then
                    Counters_UpdateID += " AND LocationPrefix is null"
                Else
                    Counters_UpdateID += " AND LocationPrefix = @LocationPrefix"
                End If
                If Not Trim(strBookID) = "" Then
                    Counters_UpdateID = Counters_UpdateID & " and BookID = @BookID"
                End If

                With objCommand
                    .CommandType = CommandType.Text
                    .CommandText = Counters_UpdateID
                    .Connection = objConn
                    .Transaction = sqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                    .Parameters.AddWithValue("@LocationID", If(strlocationID, ""))
                    .Parameters.AddWithValue("@DocumentType", If(strDocumentType, ""))
                    .Parameters.AddWithValue("@YearID", If(strYearID, ""))
                    .Parameters.AddWithValue("@BookID", If(strBookID, ""))
                    .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
                    .Parameters.AddWithValue("@ItemTypePrefix", If(ProductTypePrefix, ""))
                    .Parameters.AddWithValue("@LocationPrefix", If(strLocationPrefix, ""))
                    .ExecuteNonQuery()
                End With
            End If

            strSerialNumber = CType(intSerialNumber, String)

            ' Serials of up to three digits are left-padded with zeros to four: 7 gives "0007" and
            ' 123 gives "0123". Serials of four or more digits are appended as they are. With
            ' location prefix "L", year part "12" and product-type prefix "P", serial 7 yields
            ' "L12P0007".
            If Len(Trim(strSerialNumber)) > 3 Then
                strDocNumber = Trim(strLocationPrefix) & Trim(strStockPrefix) & Trim(ProductTypePrefix) & CType(intSerialNumber, String)
            Else
                strDocNumber = Trim(strLocationPrefix) & Trim(strStockPrefix) & Trim(ProductTypePrefix) & Microsoft.VisualBasic.Left(Trim("0000"), 4 - Len(strSerialNumber)) & CType(intSerialNumber, String)
            End If
            ' Committing here makes the new serial permanent even if the caller later discards the
            ' number.
            sqlTrans.Commit()
        Catch ex As Exception
            ' Any failure, including one from GetNewID, rolls back, so the counter is not
            ' advanced.
            sqlTrans.Rollback()
            dsLocation = Nothing : dsStockType = Nothing : dsFinyear = Nothing : dsCounters = Nothing : objCommand = Nothing : objCmdAdapter = Nothing
            sqlTrans = Nothing
            objException = ex
        End Try
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing : Objaccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
        Return strDocNumber
    End Function
    ''' <summary>
    ''' Reports whether the location already has a ProductAr row with exactly this AR number. Only
    ''' the first row is read, and a row whose ArNumber is empty counts as not existing.
    ''' </summary>
    Public Function Exists_ArNo(ByVal StrLocID As String, ByVal StrArNo As String) As Boolean
        Dim ObjException As Exception = Nothing
        Dim blnExists As Boolean
        Dim objConn As SqlConnection
        Dim objAccess As DataBaseAccessSystem
        Dim objCmd As New System.Data.SqlClient.SqlCommand()
        Dim SdrExist As Data.SqlClient.SqlDataReader
        Dim StrSQL As String = ""
        Dim StrArNumber As String = ""
        SdrExist = Nothing
        objAccess = New DataBaseAccessSystem
        objConn = objAccess.dbConnection()
        Dim MyReader As Boolean
        Try
            StrSQL = "select ArNumber from ProductAr where locationid=@LocID and arnumber=@ArNo"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = objConn
                .Parameters.AddWithValue("@LocID", If(StrLocID, ""))
                .Parameters.AddWithValue("@ArNo", If(StrArNo, ""))
            End With
            If IsNothing(objCmd.Connection) = False Then
                SdrExist = objCmd.ExecuteReader
            End If
            ' HasRows is checked before Read, so an empty result leaves StrArNumber empty and the
            ' result False.
            If SdrExist.HasRows = True Then
                MyReader = SdrExist.Read()
                StrArNumber = SdrExist.Item("ArNumber")
            End If
            If StrArNumber <> "" Then
                blnExists = True
            Else
                blnExists = False
            End If
            SdrExist.Close()
            objCmd = Nothing
        Catch ex As Exception
            ' The reader is closed before the connection on both paths.
            If Not SdrExist Is Nothing Then SdrExist.Close()
            objCmd = Nothing
            ObjException = ex
        End Try
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing : objAccess = Nothing
        If Not ObjException Is Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
        Return blnExists
    End Function

#End Region

#Region "Insert"
    ''' <summary>
    ''' Saves one ORR entry from the caller's DataSet, using only row 0 of its Document and Product
    ''' tables. It returns "Document No.  &lt;n&gt; Inserted Successfully" on success. It returns
    ''' "ERROR : " after rolling back when no AR number is produced, and throws an
    ''' ApplicationException for any other failure after rolling back. If the Document table is
    ''' empty, nothing is written and the success text carries document number 0.
    ''' </summary>
    Public Function InsertData(ByVal DsDetails As DataSet) As String
        Dim DocID As Double
        Dim DsRejStoreArData As DataSet
        Dim objException As Exception = Nothing
        Dim strMsg As String
        Dim objConn As SqlConnection
        Dim objAccess As DataBaseAccessSystem = Nothing
        Dim ObjDoc As dsMiscelleanous = Nothing
        Dim ObjGstock As dsGRNSampling = Nothing
        Dim DaProInsert As System.Data.SqlClient.SqlDataAdapter = Nothing
        Dim SqlCmd As SqlCommand = Nothing
        Dim SdrCode As SqlDataReader = Nothing
        Dim SqlTran As SqlTransaction = Nothing
        Dim strProdPolicy As String
        Dim strData As String = ""
        Dim ARGuId As String = ""
        Dim strCodeID As String = ""
        Dim StrstockID As String = ""
        objAccess = New DataBaseAccessSystem
        DsRejStoreArData = New DataSet
        ObjDoc = New dsMiscelleanous
        DaProInsert = New System.Data.SqlClient.SqlDataAdapter
        objConn = objAccess.dbConnection
        SqlCmd = New SqlCommand
        SdrCode = Nothing
        ' All writes share this transaction. GetNewID, Get_Doc_ID, AssignNewARNo and
        ' GetRejStoreARDetails all receive the same connection and transaction.
        SqlTran = objConn.BeginTransaction(IsolationLevel.ReadCommitted)

        ObjGstock = New dsGRNSampling

        Try
            If DsDetails.Tables("Document").Rows.Count > 0 Then
                With SqlCmd
                    .CommandType = CommandType.Text
                    ' The GenerateArNoSupplierGrn setting is read as a string and only passed on
                    ' to dsGRNSampling.AssignNewARNo. If the setting is missing, Nothing is
                    ' passed.
                    .CommandText = "select ParamValue from Comparameter where ParamName ='GenerateArNoSupplierGrn'"
                    .Connection = objConn
                    .Transaction = SqlTran
                End With
                strProdPolicy = CType(SqlCmd.ExecuteScalar, String)

                ' The AR number comes from dsGRNSampling.AssignNewARNo on this transaction, not
                ' from this class's AssignNewARNo. Row 0 of Product supplies the product, and row
                ' 0 of Document supplies the location, login date, company and year.
                Dim strARNo As String = ObjGstock.AssignNewARNo(objConn, SqlTran, DsDetails.Tables("Product").Rows(0)("ProductID"), DsDetails.Tables("Document").Rows(0)("LocationID"), DsDetails.Tables("Document").Rows(0)("LoginDate"), DsDetails.Tables("Document").Rows(0)("CompanyID"), DsDetails.Tables("Document").Rows(0)("YearID"), strProdPolicy)

                ' An empty AR number aborts the save. The transaction is rolled back and Exit Try
                ' skips the Commit, so the method returns just "ERROR : ".
                If strARNo = "" Then
                    strMsg = "ERROR : "
                    SqlTran.Rollback()
                    Exit Try
                End If
                ' autonumber Insert
                DocID = CType(ObjDoc.Get_Doc_ID(objConn, SqlTran, CType(DsDetails.Tables("Document").Rows(0)("CompanyID"), String), CType(DsDetails.Tables("Document").Rows(0)("LocationID"), String), CType(DsDetails.Tables("Document").Rows(0)("DocumentType"), String), CType(DsDetails.Tables("Document").Rows(0)("YearID"), String), CType(DsDetails.Tables("Document").Rows(0)("DocumentDate"), Date), "", "", ""), Double)

                ' Get_Doc_ID gives the next document number for the company, location, type, year
                ' and date. It is kept as a whole number and written both as DocumentNumber and as
                ' text in UserDocumentNumber. DocumentID is a separate new ID from GetNewID.
                DocID = CInt(DocID)
                Dim docGUID As String
                docGUID = ObjDoc.GetNewID(objConn, SqlTran)

                ' The document date is placed in the text as an MM/dd/yyyy literal. BookID,
                ' DueDate, ReconcilationDate and the four trailing columns are always NULL.
                strData = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
                strData += " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
                strData += " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
                strData += " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("

                strData += " @DocumentID, @CompanyID, @LocationID, @LOBID, @YearID, @DocumentType,"
                strData += " NULL, "
                strData += " '" & CType(DsDetails.Tables("Document").Rows(0)("DocumentDate"), Date).ToString("MM/dd/yyyy") & "'," & DocID & ","
                strData += " '" & DocID & "', "
                strData += " NULL, "
                strData += " NULL, "
                strData += " @CurrencyID, "
                ' A blank ExchangeRate or Remarks puts a literal NULL in the text instead of the
                ' parameter. Both parameters are still added and simply go unused in that case.
                strData += " " & IIf(Not Trim(CType(DsDetails.Tables("Document").Rows(0)("ExchangeRate"), String)) = "", _
                "@ExchangeRate", "NULL")
                strData += ", " & IIf(Not Trim(CType(DsDetails.Tables("Document").Rows(0)("Remarks"), String)) = "", _
                "@Remarks", "NULL")
                strData += " ,NULL,NULL,NULL,NULL "
                strData += " ) "
                With SqlCmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strData
                    .Transaction = SqlTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", docGUID)
                    .Parameters.AddWithValue("@CompanyID", Convert.ToString(DsDetails.Tables("Document").Rows(0)("CompanyID")))
                    .Parameters.AddWithValue("@LocationID", Convert.ToString(DsDetails.Tables("Document").Rows(0)("LocationID")))
                    .Parameters.AddWithValue("@LOBID", Convert.ToString(DsDetails.Tables("Document").Rows(0)("LOBID")))
                    .Parameters.AddWithValue("@YearID", Convert.ToString(DsDetails.Tables("Document").Rows(0)("YearID")))
                    .Parameters.AddWithValue("@DocumentType", Convert.ToString(DsDetails.Tables("Document").Rows(0)("DocumentType")))
                    .Parameters.AddWithValue("@CurrencyID", Convert.ToString(DsDetails.Tables("Document").Rows(0)("CurrencyID")))
                    .Parameters.AddWithValue("@ExchangeRate", Trim(CType(DsDetails.Tables("Document").Rows(0)("ExchangeRate"), String)))
                    .Parameters.AddWithValue("@Remarks", Trim(CType(DsDetails.Tables("Document").Rows(0)("Remarks"), String)))
                    .ExecuteNonQuery()
                End With
                ' TypeID is the CodeID of the first Code row whose Code is 'ORR'. If there is no
                ' such row, an empty string is sent.
                strData = "Select Cast(Code.CodeID as Varchar(50)) as CodeID from Code Where Code = 'ORR'"
                With SqlCmd
                    .CommandText = strData
                    SdrCode = SqlCmd.ExecuteReader(CommandBehavior.Default)
                End With
                While SdrCode.Read
                    strCodeID = CType(SdrCode("CodeID"), String)
                    Exit While
                End While
                SdrCode.Close()
                Dim PrdGUID As String
                PrdGUID = ObjDoc.GetNewID(objConn, SqlTran)
                'ProductionDocument
                strData = " INSERT INTO ProductionDocument([ProductionDocumentID], [DocumentID], [TypeID], [FromStoreID], [ToStoreID], [PlantID], [ProductID], [ProductionOrderID] ,[Status]) VALUES("
                ' The ProductionDocument row ties the new Document to the two stores and the
                ' product, with Status 'Updated' and no plant or production order.
                strData += "  @ProductionDocumentID"
                strData += ", @DocumentID"
                strData += ", @TypeID"
                strData += ", @FromStoreID"
                strData += ", @ToStoreID"
                strData += ",  Null "
                strData += ", @ProductID"
                strData += ",  Null "
                strData += ",  'Updated'"
                strData += ")"
                With SqlCmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strData
                    .Transaction = SqlTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductionDocumentID", PrdGUID)
                    .Parameters.AddWithValue("@DocumentID", docGUID)
                    .Parameters.AddWithValue("@TypeID", strCodeID)
                    ' Store and product IDs come from Product row 0. TextOrNull turns DBNull into
                    ' a NULL parameter rather than a conversion error.
                    .Parameters.AddWithValue("@FromStoreID", TextOrNull(DsDetails.Tables("Product").Rows(0)("FromStoreID")))
                    .Parameters.AddWithValue("@ToStoreID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ToStoreID")))
                    .Parameters.AddWithValue("@ProductID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ProductID")))
                    .ExecuteNonQuery()
                End With

                'Retrieving Rejected Stock AR_No 
                DsRejStoreArData = GetRejStoreARDetails(DsDetails.Tables("Product").Rows(0)("ProductID"), DsDetails.Tables("Product").Rows(0)("OldArNo"), DsDetails.Tables("Product").Rows(0)("FromStoreID"), DsDetails.Tables("Document").Rows(0)("LocationID"), objConn, SqlTran)
                ' GetRejStoreARDetails looks up the source lot by product, OldArNo, FromStoreID
                ' and location within this transaction. A destination ProductAr row is created
                ' only when that lookup finds a row. Otherwise ARGuId stays empty and the in-Stock
                ' row below is written with an empty ProductArID.
                If Not IsNothing(DsRejStoreArData) Then
                    If DsRejStoreArData.Tables("Store").Rows.Count > 0 Then
                        ' The new lot gets a fresh ID, the new AR number and ToStoreID. It copies
                        ' expiry, batch, manufacturing date, manufacturer, GRN document and
                        ' supplier from the first source row, and OldArNumber keeps the link back
                        ' to the source lot.
                        ARGuId = ObjDoc.GetNewID(objConn, SqlTran)
                        'ProductAr Insert
                        strData = "INSERT INTO PRODUCTAR([ProductArID], [LocationID], [ProductID], [StandardID], [StoreID],[ArNumber], [ArDate], [ApprovedDate], [ApprovedQty] ,[LandedRate ],[ExpiryDate],[SamplingQty],[AllocatedQty], [WipQty], [ReserveQty],[Status],"
                        strData += " [BatchNo],[MfgDate],[ManufacturerID],[GRNDocumentID],[SupplierID],[OldArNumber] ) VALUES("
                        strData += "  @ProductArID"
                        strData += ", @LocationID"
                        strData += ", @ProductID"
                        strData += ", @StandardID"

                        strData += ", @StoreID"
                        strData += ", @ArNumber"
                        ' ArDate and ApprovedDate both take NewArDate, or NULL when it is DBNull.
                        ' The quantity columns start at 0 and Status is 'Approved'.
                        strData += ",  " & IIf(Not IsDBNull(DsDetails.Tables("Product").Rows(0)("NewArDate")), "'" & CType(DsDetails.Tables("Product").Rows(0)("NewArDAte"), Date).ToString("MM/dd/yyyy") & "'", "NULL")
                        strData += ",  " & IIf(Not IsDBNull(DsDetails.Tables("Product").Rows(0)("NewArDate")), "'" & CType(DsDetails.Tables("Product").Rows(0)("NewArDAte"), Date).ToString("MM/dd/yyyy") & "'", "NULL")
                        strData += ", 0 "
                        strData += ", @LandedRate"
                        ' ExpiryDate and MfgDate are copied from the source lot as date literals,
                        ' or written as NULL when the source lot has none.
                        If Not IsDBNull(DsRejStoreArData.Tables("Store").Rows(0)("ExpiryDate")) Then
                            strData += ",' " & CType(DsRejStoreArData.Tables("Store").Rows(0)("ExpiryDate"), Date).ToString("MM/dd/yyyy") & "'"
                        Else
                            strData += ", NULL"
                        End If
                        strData += ",  0,0,0,0,'Approved'"
                        strData += ", @BatchNo"

                        If Not IsDBNull(DsRejStoreArData.Tables("Store").Rows(0)("MfgDate")) Then
                            strData += ", '" & CType(DsRejStoreArData.Tables("Store").Rows(0)("MfgDate"), Date).ToString("MM/dd/yyyy") & "'"
                        Else
                            strData += ", NULL"
                        End If

                        strData += ", @ManufacturerID"

                        strData += ", @GRNDocumentID"
                        strData += ", @SupplierID"
                        strData += ", @OldArNumber"
                        strData += ")"

                        With SqlCmd
                            .Connection = objConn
                            .CommandType = CommandType.Text
                            .CommandText = strData
                            .Transaction = SqlTran
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ProductArID", ARGuId)
                            .Parameters.AddWithValue("@LocationID", TextOrNull(DsDetails.Tables("Document").Rows(0)("LocationID")))
                            .Parameters.AddWithValue("@ProductID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ProductID")))
                            .Parameters.AddWithValue("@StandardID", TextOrNullIfEmpty(DsDetails.Tables("Product").Rows(0)("StandardID")))
                            .Parameters.AddWithValue("@StoreID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ToStoreID")))
                            .Parameters.AddWithValue("@ArNumber", strARNo)
                            ' LandedRate is passed as the raw column value, so its type follows
                            ' the caller's DataTable column.
                            .Parameters.AddWithValue("@LandedRate", DsDetails.Tables("Product").Rows(0)("LandedRate"))
                            .Parameters.AddWithValue("@BatchNo", TextOrNullIfEmpty(DsRejStoreArData.Tables("Store").Rows(0)("BatchNo")))
                            .Parameters.AddWithValue("@ManufacturerID", TextOrNullIfEmpty(DsRejStoreArData.Tables("Store").Rows(0)("ManufacturerID")))
                            .Parameters.AddWithValue("@GRNDocumentID", TextOrNullIfEmpty(DsRejStoreArData.Tables("Store").Rows(0)("GRNDocumentID")))
                            .Parameters.AddWithValue("@SupplierID", TextOrNullIfEmpty(DsRejStoreArData.Tables("Store").Rows(0)("SupplierID")))
                            .Parameters.AddWithValue("@OldArNumber", TextOrNull(DsDetails.Tables("Product").Rows(0)("OldArNo")))
                            .ExecuteNonQuery()
                        End With
                    End If
                End If

                'Stock Insert
                StrstockID = ObjDoc.GetNewID(objConn, SqlTran)
                ' The first Stock row issues the quantity from FromStoreID against the caller's
                ' ProductArID, with InQuantity 0 and OutQuantity equal to Quantity. This is the
                ' row that OpenData's ARNo table picks up.
                strData = " INSERT INTO Stock([StockID], [DocumentID], [ProductID],[ProductArID],[StandardID] ,[Batch], [StoreID], "
                strData += " [AccountID], [InQuantity], [OutQuantity], [Source], [Cost], [ReasonID], [Status], [IsPosted]) VALUES("
                strData += "  @StockID"
                strData += ", @DocumentID"
                strData += ", @ProductID"
                strData += ", @ProductArID"
                strData += ", @StandardID"
                strData += ",  NULL"

                strData += ", @StoreID"
                strData += ", @AccountID"

                strData += ",  0"
                strData += ", @Quantity"
                strData += ",  'O', "
                ' Cost is GetStkCost of LandedRate and Quantity, written with the invariant
                ' culture so the decimal separator is always "."; for example, 12.5 and 4 give 50.
                strData += "" & GetStkCost(Val(DsDetails.Tables("Product").Rows(0)("LandedRate")), Val(DsDetails.Tables("Product").Rows(0)("Quantity"))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                strData += "  @ReasonID"
                strData += ", 'Updated',"
                strData += "1 )"
                With SqlCmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strData
                    .Transaction = SqlTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@StockID", StrstockID)
                    .Parameters.AddWithValue("@DocumentID", docGUID)
                    .Parameters.AddWithValue("@ProductID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ProductID")))
                    .Parameters.AddWithValue("@ProductArID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ProductArID")))
                    .Parameters.AddWithValue("@StandardID", TextOrNullIfEmpty(DsDetails.Tables("Product").Rows(0)("StandardID")))
                    .Parameters.AddWithValue("@StoreID", TextOrNull(DsDetails.Tables("Product").Rows(0)("FromStoreID")))
                    ' AccountID takes the location ID in both Stock rows.
                    .Parameters.AddWithValue("@AccountID", TextOrNull(DsDetails.Tables("Document").Rows(0)("LocationID")))
                    .Parameters.AddWithValue("@Quantity", DsDetails.Tables("Product").Rows(0)("Quantity"))
                    .Parameters.AddWithValue("@ReasonID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ReasonID")))
                    .ExecuteNonQuery()
                End With

                ' The second Stock row receives the same quantity into ToStoreID against the new
                ' lot ARGuId, with InQuantity equal to Quantity and the same cost. OpenData lists
                ' this row because it filters on a non-zero InQuantity.
                StrstockID = ObjDoc.GetNewID(objConn, SqlTran)
                strData = " INSERT INTO Stock([StockID], [DocumentID], [ProductID],[ProductArID],[StandardID] ,[Batch], [StoreID], "
                strData += " [AccountID], [InQuantity], [OutQuantity], [Source], [Cost], [ReasonID], [Status], [IsPosted]) VALUES("
                strData += "  @StockID"
                strData += ", @DocumentID"
                strData += ", @ProductID"
                strData += ", @ProductArID"
                strData += ", @StandardID"
                strData += ",  NULL"
                strData += ", @StoreID"
                strData += ", @AccountID"
                strData += ", @Quantity"
                strData += ",  0"
                strData += ",  'O', "
                strData += "" & GetStkCost(Val(DsDetails.Tables("Product").Rows(0)("LandedRate")), Val(DsDetails.Tables("Product").Rows(0)("Quantity"))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                strData += "  @ReasonID"
                strData += ", 'Updated',"
                strData += "1 )"
                With SqlCmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strData
                    .Transaction = SqlTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@StockID", StrstockID)
                    .Parameters.AddWithValue("@DocumentID", docGUID)
                    .Parameters.AddWithValue("@ProductID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ProductID")))
                    .Parameters.AddWithValue("@ProductArID", ARGuId)
                    .Parameters.AddWithValue("@StandardID", TextOrNullIfEmpty(DsDetails.Tables("Product").Rows(0)("StandardID")))
                    .Parameters.AddWithValue("@StoreID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ToStoreID")))
                    .Parameters.AddWithValue("@AccountID", TextOrNull(DsDetails.Tables("Document").Rows(0)("LocationID")))
                    .Parameters.AddWithValue("@Quantity", DsDetails.Tables("Product").Rows(0)("Quantity"))
                    .Parameters.AddWithValue("@ReasonID", TextOrNull(DsDetails.Tables("Product").Rows(0)("ReasonID")))
                    .ExecuteNonQuery()
                End With

            End If
            ' Commit is reached only when the AR number was not empty. With an empty Document
            ' table, it commits a transaction that wrote nothing.
            SqlTran.Commit()
            strMsg = "Document No.  " & DocID & " Inserted Successfully"
            DsRejStoreArData = Nothing : SdrCode = Nothing : DaProInsert = Nothing
            ObjDoc = Nothing : SqlTran = Nothing : SqlCmd = Nothing
        Catch ex As Exception
            ' strMsg is set here, but the exception is rethrown below, so callers see the
            ' ApplicationException rather than this text.
            strMsg = "ERROR : " & ex.Message
            SqlTran.Rollback()
            DsRejStoreArData = Nothing : SdrCode = Nothing : DaProInsert = Nothing
            ObjDoc = Nothing : SqlTran = Nothing : SqlCmd = Nothing
            objException = ex
        End Try
        ' The connection is closed on every path, including the early "ERROR : " exit.
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing : objAccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
        Return strMsg
    End Function
    ''' <summary>
    ''' Stock cost is rate times quantity; for example, 12.5 and 4 give 50, and a quantity of 0
    ''' gives 0.
    ''' </summary>
    Private Function GetStkCost(ByVal tLRate As Double, ByVal tQty As Double) As Double
        Return (tLRate * tQty)
    End Function
    ''' <summary>
    ''' Maps Nothing or DBNull to DBNull.Value so AddWithValue sends SQL NULL. Any other value is
    ''' sent as its string form, so a Guid is sent as its text and empty text stays an empty string.
    ''' </summary>
    Private Function TextOrNull(ByVal objValue As Object) As Object
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return DBNull.Value
        Return Convert.ToString(objValue)
    End Function
    ''' <summary>
    ''' Works like TextOrNull, but empty text also becomes NULL. It is used for optional columns
    ''' such as StandardID, BatchNo and SupplierID.
    ''' </summary>
    Private Function TextOrNullIfEmpty(ByVal objValue As Object) As Object
        If objValue Is Nothing OrElse IsDBNull(objValue) OrElse Convert.ToString(objValue) = "" Then Return DBNull.Value
        Return Convert.ToString(objValue)
    End Function
    ''' <summary>
    ''' Reads the source lot's expiry, batch, manufacturing date, manufacturer, GRN document and
    ''' supplier as table Store, matching product, AR number, store and location. It runs on the
    ''' caller's connection and transaction and leaves both open.
    ''' </summary>
    Private Function GetRejStoreARDetails(ByVal StrProdID As String, ByVal StrArNo As String, ByVal StrStoreID As String, ByVal StrLocID As String, ByRef objConn As SqlConnection, ByRef SqlTran As SqlTransaction) As DataSet
        Dim DsStore As New DataSet()
        Dim DsData As DataSet
        Dim DaStore As New System.Data.SqlClient.SqlDataAdapter()
        Dim CmdToCmd As New System.Data.SqlClient.SqlCommand()
        Dim StrSql As String
        Dim ObjException As Exception = Nothing
        Try
            StrSql = "Select ExpiryDate,BatchNo,MfgDate,Cast(ProductAr.ManufacturerID as Varchar(50)) as ManufacturerID,"
            StrSql += "Cast(ProductAr.GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(ProductAr.SupplierID as Varchar(50)) as SupplierID"
            StrSql += " From ProductAr Where ProductID=@ProdID And ArNumber=@ArNo"
            StrSql += " And StoreID=@StoreID And LocationID=@LocID"
            With CmdToCmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = objConn
                .Transaction = SqlTran
                .Parameters.AddWithValue("@ProdID", If(StrProdID, ""))
                .Parameters.AddWithValue("@ArNo", If(StrArNo, ""))
                .Parameters.AddWithValue("@StoreID", If(StrStoreID, ""))
                .Parameters.AddWithValue("@LocID", If(StrLocID, ""))
            End With
            ' The Fill runs inside the caller's transaction, so it sees rows that InsertData has
            ' written earlier in the same transaction.
            If IsNothing(CmdToCmd.Connection) = False Then
                DaStore.SelectCommand = CmdToCmd
                DaStore.Fill(DsStore, "Store")
            End If
            DsData = DsStore
            DsStore = Nothing
            DaStore = Nothing
            CmdToCmd = Nothing

        Catch ex As Exception
            DsStore = Nothing
            DaStore = Nothing
            CmdToCmd = Nothing
            ObjException = ex
        End Try
        ' A failure is wrapped and rethrown. InsertData's catch then wraps the message a second
        ' time and rolls back, so the final text carries two "dsORR:" lines.
        If Not ObjException Is Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
        Return DsData
    End Function
#End Region

End Class
