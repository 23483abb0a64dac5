Imports System.Data.SqlClient
''' <summary>
''' Data access for EMR production documents: it loads lookup lists for the entry form, reads saved
''' documents back, and writes a new document with its stock and AR rows. Each public method gets
''' its own connection from DataBaseAccessSystem, runs one SqlCommand several times in sequence on
''' it, and closes the connection if it is open at the end. The Fill methods, OpenData and
''' InsertData close the connection before rethrowing any failure as an ApplicationException
''' carrying the message, the class name and the failing method name. InsertData is the only writer:
''' it runs every insert in one ReadCommitted transaction and calls CheckExistsAR inside that
''' transaction for each item row. After the commit it may call Email, which reads the saved
''' document on a separate connection and passes an HTML summary to EmailToEmployee.
''' </summary>
Public Class dsEMRM
    ''' <summary>
    ''' Code type whose Code rows FillStoNPltnRea returns as the Reason table; it is spliced into
    ''' that query as a quoted literal.
    ''' </summary>
    Const StrCodeReaType As String = "881ED522-901B-4215-94E7-5F48684CE8DD"
    ''' <summary>
    ''' Code type that FillPronAr requires for the Code row joined to each product, so Code.Name
    ''' there is returned as the UOM column.
    ''' </summary>
    Const StrCodeUOMType As String = "6D16B89E-0A36-11D6-B36B-0050BA899FDD"

#Region "FillStoNPltnRea"
    ''' <summary>
    ''' It Fill Store,Plant And Neg/Pos Reason Combo In Data Set.
    ''' </summary>
    ''' <param name="StrLocID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function FillStoNPltnRea(ByVal StrLocID As String) As DataSet
        ' Returns a DataSet with the tables Store, Plant and Reason, each holding a text ID (cast
        ' to Varchar(50)) plus a name and a code, sorted by name; a table is left out only if the
        ' command has no connection.
        Dim Ds As New DataSet
        Dim StrSql As String
        Dim Reader As SqlDataReader = Nothing
        Dim objMain As New DataBaseAccessSystem
        Dim ObjConnection As SqlConnection = objMain.dbConnection
        Dim Da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim objex As Exception = Nothing
        Try
            ' The single @LocationID parameter stays on cmd and serves both the Store and the
            ' Plant query. A Nothing location is sent as an empty string, because a parameter
            ' whose value is Nothing is not sent at all and the query would then fail.
            cmd.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            StrSql = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Store.Name as StoreName,"
            StrSql = StrSql & "Store.Code as StoreCode From Store Where Store.LocationID=@LocationID"
            StrSql = StrSql + " Order By Store.Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConnection
            End With
            ' Fill opens the connection itself if it is closed and leaves it in the state it found
            ' it, so no explicit Open is needed before each table.
            If IsNothing(cmd.Connection) = False Then
                Da.SelectCommand = cmd
                Da.Fill(Ds, "Store")
            End If

            StrSql = "Select Cast(Plant.PlantID as Varchar(50)) as PlantID,Plant.Name as PlantName,"
            StrSql = StrSql & "Plant.Code as PlantCode From Plant Where Plant.LocationID=@LocationID"
            StrSql = StrSql + " Order By Plant.Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConnection
            End With
            If IsNothing(cmd.Connection) = False Then
                Da.SelectCommand = cmd
                Da.Fill(Ds, "Plant")
            End If

            ' The Reason query filters by the constant code type and not by location, so every
            ' location gets the same reason list.
            StrSql = "Select Cast(Code.CodeID as Varchar(50)) As ReasonID,Code.Name as ReasonName,Code.Code as ReasonCode From Code"
            StrSql = StrSql & " Where CodeTypeID='" & StrCodeReaType & "' Order By Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConnection
            End With
            If IsNothing(cmd.Connection) = False Then
                Da.SelectCommand = cmd
                Da.Fill(Ds, "Reason")
            End If
            ' The result is assigned before the locals are cleared; setting Ds to Nothing only
            ' drops the local reference, and the caller still holds the DataSet.
            FillStoNPltnRea = Ds
            Ds = Nothing
            Da = Nothing
            cmd = Nothing
        Catch ex As Exception
            Ds = Nothing
            Da = Nothing
            cmd = Nothing
            objex = ex
        End Try
        ' This runs after both success and failure, so the connection is closed before any
        ' rethrow.
        If ObjConnection.State = ConnectionState.Open Then ObjConnection.Close()
        ObjConnection = Nothing
        objMain = Nothing

        ' TargetSite names the method where the original exception was raised, which may be a
        ' library method called inside Fill rather than this function.
        If objex Is Nothing = False Then
            Throw New ApplicationException(objex.Message & vbNewLine & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If
        objex = Nothing
    End Function
#End Region

#Region "FillPronBatch"
    ''' <summary>
    ''' It Fill Product And Batch Combo In Data Set.
    ''' </summary>
    ''' <param name="StrPlantID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function FillPronBatch(ByVal StrPlantID As String, ByVal strmnuItem As String) As DataSet
        ' Returns the tables Product and Batch for the production entry screen; both list only
        ' orders whose StatusProduction is 'Prdn'.
        Dim Ds As New DataSet
        Dim StrSql As String
        Dim Reader As SqlDataReader = Nothing
        Dim objMain As New DataBaseAccessSystem
        Dim ObjConnection As SqlConnection = objMain.dbConnection
        Dim Da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim objex As Exception = Nothing
        Try
            cmd.Parameters.AddWithValue("@PlantID", If(StrPlantID, ""))
            ' A menu item containing 'BPR' lists the products of BPR documents through
            ' ProductionOrderProduct, with no plant filter and no ordering. Any other value lists
            ' each order's semi product for BMR or BMI documents in the given plant, ordered by
            ' name. A Nothing strmnuItem raises inside the Try and comes back as an
            ' ApplicationException.
            If strmnuItem.Contains("BPR") Then
                StrSql = " select Cast(ProductionOrder.ProductionOrderID as Varchar(50)) as ProductionOrderID, Cast(Document.DocumentID as Varchar(50)) as DocumentID ,('('+ Document.UserDocumentNumber +')') as DocNo, ProductionOrder.Batchno,"
                ' Name appends the user document number after five spaces, so product 'Syrup' on
                ' document '17' shows as 'Syrup     (17)', which keeps products with the same name
                ' on different documents apart.
                StrSql += " Cast(Product.ProductID as Varchar(50)) as ProductID, product.Name + '     ('+ Document.UserDocumentNumber +')' as Name, product.code"
                StrSql += " from Productionorder inner join ProductionOrderProduct "
                StrSql += "  on ProductionOrderProduct.ProductionOrderID=ProductionOrder.ProductionOrderID"
                StrSql += " inner join Product on Product.productID=ProductionOrderProduct.ProductID"
                StrSql += " inner join Document on Document.DocumentID=ProductionOrderProduct.DocumentID"
                StrSql += " where StatusProduction= 'Prdn' and Document.DocumentType='BPR'"
            Else
                StrSql = " select Cast(ProductionOrder.ProductionOrderID as Varchar(50)) as ProductionOrderID, Cast(Document.DocumentID as Varchar(50)) as DocumentID,('('+ Document.UserDocumentNumber +')') as DocNo, ProductionOrder.Batchno,"
                StrSql += " Cast(Product.ProductID as Varchar(50)) as ProductID, product.Name + '     ('+ Document.UserDocumentNumber +')' as Name, product.code"
                StrSql += " from Productionorder inner join Product "
                StrSql += " on Product.productID=Productionorder.semiProductID"
                StrSql += " inner join Document on Document.DocumentID=ProductionOrder.DocumentID"
                StrSql = StrSql & " where (StatusProduction = 'Prdn') and Document.DocumentType in ('BMR', 'BMI') And ProductionOrder.PlantID=@PlantID Order By Product.Name"
            End If

            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConnection
            End With
            If IsNothing(cmd.Connection) = False Then
                Da.SelectCommand = cmd
                Da.Fill(Ds, "Product")
            End If

            ' Batch is filled the same way for either menu item: every in-production order of the
            ' plant with its semi product, sorted by BatchNo, reusing the @PlantID parameter
            ' already on cmd.
            StrSql = "Select Cast(ProductionOrder.ProductionOrderID as Varchar(50)) as ProductionOrderID,ProductionOrder.BatchNo,"
            StrSql = StrSql & "Cast(ProductionOrder.SemiProductID as Varchar(50)) as ProductID,Product.Name From ProductionOrder INNER JOIN"
            StrSql = StrSql & " Product ON ProductionOrder.SemiProductID=Product.ProductID Where StatusProduction = 'Prdn' And ProductionOrder.PlantID=@PlantID Order By BatchNo"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConnection
            End With
            If IsNothing(cmd.Connection) = False Then
                Da.SelectCommand = cmd
                Da.Fill(Ds, "Batch")
            End If
            FillPronBatch = Ds
            Ds = Nothing
            Da = Nothing
            cmd = Nothing
        Catch ex As Exception
            Ds = Nothing
            Da = Nothing
            cmd = Nothing
            objex = ex
        End Try
        If ObjConnection.State = ConnectionState.Open Then ObjConnection.Close()
        ObjConnection = Nothing
        objMain = Nothing

        If objex Is Nothing = False Then
            Throw New ApplicationException(objex.Message & vbNewLine & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If
        objex = Nothing
    End Function
#End Region

#Region "FillPronAr"
    ''' <summary>
    ''' It Fill Product And AR No. Combo In Data Set.
    ''' </summary>
    ''' <param name="StrProdOrderID"></param>
    ''' <param name="StrProdID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function FillPronAr(ByVal StrProdOrderID As String, ByVal StrProdID As String, ByVal StrRefDocID As String) As DataSet
        ' Returns the Item table, holding products that still have WIP stock for one order, and
        ' the AR table, holding AR lots with a positive WIP balance for that order.
        Dim Ds As New DataSet
        Dim StrSql As String
        Dim Reader As SqlDataReader = Nothing
        Dim objMain As New DataBaseAccessSystem
        Dim ObjConnection As SqlConnection = objMain.dbConnection
        Dim Da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim objex As Exception = Nothing
        Try
            ' All three parameters are added once and stay on cmd for both queries; the AR query
            ' references only @ProdOrderID.
            cmd.Parameters.AddWithValue("@ProdOrderID", If(StrProdOrderID, ""))
            cmd.Parameters.AddWithValue("@ProdID", If(StrProdID, ""))
            cmd.Parameters.AddWithValue("@RefDocID", If(StrRefDocID, ""))
            StrSql = "Select Product.Code as ItemCode,Product.Name as ItemName,Code.Name AS UOM,"
            StrSql = StrSql + "Cast(Product.ProductID as Varchar(50)) as ItemID FROM StockWip INNER JOIN ProductionOrder ON StockWip.ProductionOrderID = ProductionOrder.ProductionOrderID "
            ' The nested join groups Code, Product and CodeType first and attaches them to
            ' StockWip through the final ON StockWip.ProductID = Product.ProductID. Restricting
            ' CodeType to the constant unit type makes Code.Name the product's unit.
            StrSql = StrSql & " Inner Join Code INNER JOIN Product ON Code.CodeID = Product.UnitID INNER JOIN "
            StrSql = StrSql & " CodeType ON Code.CodeTypeID = CodeType.CodeTypeID ON StockWip.ProductID = Product.ProductID "
            StrSql = StrSql & " WHERE (CodeType.CodeTypeID = '" & StrCodeUOMType & "') And ProductionOrder.ProductionOrderID=@ProdOrderID"
            ' A row counts only when the order's semi product is @ProdID, the WIP row belongs to
            ' @RefDocID or has no reference, and the row carries an AR. HAVING keeps a product
            ' only while its net balance is positive: in 10 and out 4 gives 6 and is kept, while
            ' in 5 and out 5 gives 0 and is dropped.
            StrSql = StrSql & " And ProductionOrder.SemiProductID=@ProdID And (StockWip.RefDocID=@RefDocID OR  StockWip.RefDocID is NULL) And ProductArID is not Null Group By Product.Code,Product.Name,Code.Name,Product.ProductID Having Sum(StockWip.InQuantity - StockWip.OutQuantity) > 0 Order By Product.Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConnection
            End With
            If IsNothing(cmd.Connection) = False Then
                Da.SelectCommand = cmd
                Da.Fill(Ds, "Item")
            End If

            ' Grouping is per AR and product, and Diff is the net WIP quantity of that lot. Code
            ' is left joined on StandardID here, so an AR without a standard still appears, with
            ' NULL Name and CodeID.
            StrSql = "Select Cast(StockWip.ProductArID as Varchar(50)) as ProductArID,ProductAr.ArNumber,Cast(StockWip.ProductID as Varchar(50)) as ProductID,"
            StrSql = StrSql + "Code.Name,Cast(Code.CodeID as Varchar(50)) as CodeID,ProductAr.LandedRate, "
            StrSql = StrSql & "Sum(StockWip.InQuantity - StockWip.OutQuantity) As 'Diff' From StockWip INNER JOIN"
            StrSql = StrSql & " ProductAr ON StockWip.ProductArID = ProductAR.ProductArID Left outer join COde"
            StrSql = StrSql & " ON Code.CodeID = ProductAr.StandardID Where StockWip.ProductionOrderID=@ProdOrderID Group By StockWip.ProductArID,StockWip.ProductID,ArNumber,"
            StrSql = StrSql & " Name,ProductAr.LandedRate, Code.CodeID Having Sum(StockWip.InQuantity - StockWip.OutQuantity) > 0"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConnection
            End With
            If IsNothing(cmd.Connection) = False Then
                Da.SelectCommand = cmd
                Da.Fill(Ds, "AR")
            End If
            FillPronAr = Ds
            Ds = Nothing
            Da = Nothing
            cmd = Nothing
        Catch ex As Exception
            Ds = Nothing
            Da = Nothing
            cmd = Nothing
            objex = ex
        End Try
        If ObjConnection.State = ConnectionState.Open Then ObjConnection.Close()
        ObjConnection = Nothing
        objMain = Nothing

        If objex Is Nothing = False Then
            Throw New ApplicationException(objex.Message & vbNewLine & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If
        objex = Nothing
    End Function
#End Region

#Region "OpenData"
    ''' <summary>
    ''' It Retrieve Data Of EMCM Document From The Database.
    ''' </summary>
    ''' <param name="StrLocID"></param>
    ''' <param name="StrFilter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function OpenData(ByVal StrLocID As String, ByVal StrFilter As String) As DataSet
        ' Returns the Document table of EMR headers for one location and the Product table of EMR
        ' stock lines; the two share the DocumentID column.
        Dim Ds As New DataSet
        Dim StrSql As String
        Dim Reader As SqlDataReader = Nothing
        Dim objMain As New DataBaseAccessSystem
        Dim ObjConnection As SqlConnection = objMain.dbConnection
        Dim Da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Dim objex As Exception = Nothing
        Try
            cmd.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            StrSql = "Select Cast(Document.DocumentID as Varchar(50)) as DocumentID,Document.DocumentDate,Document.DocumentNumber,"
            StrSql = StrSql & "Store.Code as Code,Store.Name as StoreName,Plant.Name as Plant,ProductionOrder.BatchNo,Product.Name,ProductionDocument.Status,"
            StrSql = StrSql & "Cast(ProductionDocument.PlantID as Varchar(50)) as PlantID,Cast(ProductionDocument.ToStoreID as Varchar(50)) as ToStoreID,"
            StrSql = StrSql & "Cast(ProductionDocument.ProductID as Varchar(50)) as ProductID,Cast(ProductionDocument.ProductionOrderID as Varchar(50)) as ProductionOrderID"
            ' Product and ProductionOrder are joined first and then right joined to
            ' ProductionDocument, so a production document without an order or product still
            ' appears, with NULL batch and product name.
            StrSql = StrSql & " From Product INNER JOIN ProductionOrder ON Product.ProductID = ProductionOrder.SemiProductID RIGHT OUTER JOIN"
            StrSql = StrSql & " ProductionDocument INNER JOIN Document ON ProductionDocument.DocumentID = Document.DocumentID ON"
            StrSql = StrSql & " ProductionOrder.ProductionOrderID = ProductionDocument.ProductionOrderID LEFT OUTER JOIN"
            StrSql = StrSql & " Store ON Store.StoreID = ProductionDocument.ToStoreID LEFT OUTER JOIN Plant ON Plant.PlantID = ProductionDocument.PlantID"
            StrSql = StrSql & " WHERE Document.DocumentType = 'EMR' AND Document.LocationID=@LocationID "
            ' StrFilter is appended as raw SQL after ' And ', so it must be a complete condition
            ' using the selected table names; a blank or whitespace-only filter adds nothing.
            If Trim(StrFilter) <> "" Then
                StrSql = StrSql & " And " & StrFilter
            End If
            ' Newest first: date descending, then number descending within the same date.
            StrSql = StrSql + " Order By Document.DocumentDate Desc ,Document.DocumentNumber Desc"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConnection
            End With
            If IsNothing(cmd.Connection) = False Then
                Da.SelectCommand = cmd
                Da.Fill(Ds, "Document")
            End If

            ' This query filters only by document type, not by location or StrFilter, so it
            ' returns the stock lines of every EMR document. The aliases a, b and c are three
            ' joins to Code, giving the reason name (NM), the standard name (Pharma) and the unit
            ' (UOM).
            StrSql = " Select Product.code,Cast(Product.ProductID as Varchar(50)) as ProductID,Cast(Stock.ProductArID as Varchar(50)) as ProductArID,"
            StrSql = StrSql & "Product.Name ,ArNumber,Cast(Stock.DocumentID as Varchar(50)) as DocumentID,a.Name as NM,INQuantity, b.name as Pharma, c.name as UOM,"
            StrSql = StrSql & "Cast(Stock.ReasonID as Varchar(50)) as ReasonID, Stock.IsPosted,Cast(Stock.StockID as Varchar(50)) as StockID"
            StrSql = StrSql & " From Stock INNER JOIN Document ON Document.DocumentID = Stock.DocumentID "
            StrSql = StrSql & " INNER JOIN Product ON Product.ProductID = Stock.ProductID LEFT OUTER JOIN ProductAr ON ProductAr.ProductArID = Stock.ProductArID "
            StrSql = StrSql & " LEFT OUTER JOIN Code a on a.CodeID = Stock.ReasonID LEFT OUTER JOIN Code b on b.CodeID = ProductAr.StandardID "
            StrSql = StrSql & " LEFT OUTER JOIN Code c on c.CodeID = Product.unitID  where document.documenttype = 'EMR'"
            StrSql = StrSql + " Order By Document.DocumentNumber Desc"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConnection
            End With
            If IsNothing(cmd.Connection) = False Then
                Da.SelectCommand = cmd
                Da.Fill(Ds, "Product")
            End If
            OpenData = Ds
            Ds = Nothing
            Da = Nothing
            cmd = Nothing
        Catch ex As Exception
            Ds = Nothing
            Da = Nothing
            cmd = Nothing
            objex = ex
        End Try
        If ObjConnection.State = ConnectionState.Open Then ObjConnection.Close()
        ObjConnection = Nothing
        objMain = Nothing

        If objex Is Nothing = False Then
            Throw New ApplicationException(objex.Message & vbNewLine & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If
        objex = Nothing
    End Function
#End Region

#Region "InsertData"
    ''' <summary>
    ''' It Insert Data Of EMCM Documents In DataBase.
    ''' </summary>
    ''' <param name="Dsdetails"></param>
    ''' <param name="StrEmailID"></param>
    ''' <param name="Errmsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function InsertData(ByVal Dsdetails As DataSet, ByVal StrEmailID As String, ByRef Errmsg As String) As String
        ' Saves one EMR document from Dsdetails and returns a message with the new document
        ' number. Dsdetails must have a Document table (header in row 0), a Production table
        ' (header in row 0) and a Product table (one row per item). ItemID, ArNo, PharmaID,
        ' ProductArID and ReasonID are spliced into the SQL without quotes, so they must already
        ' be SQL literal text, such as NULL or a quoted value.
        Dim Msg, Str, strEmailCode, strAdjDocID As String
        Dim objex As Exception = Nothing
        Dim Strsql As String
        Dim cmd As New SqlClient.SqlCommand
        Dim Reader2 As SqlDataReader = Nothing
        Dim ds2 As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter

        Dim objMain As New DataBaseAccessSystem
        Dim ObjConnection As SqlConnection = objMain.dbConnection
        Dim ObjMisc As New dsMiscelleanous
        Dim dblDocumentID As Double
        Dim strDocID, strStockID, strProductArID, StrItemArStockID As String
        Dim strPrdnDocID As String
        Dim k As Integer
        Dim ObjTrans As SqlClient.SqlTransaction
        ' BeginTransaction needs an open connection, so this relies on dbConnection returning one
        ' that is already open; every later command on that connection must carry ObjTrans.
        ObjTrans = ObjConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim strEmail As String
        Dim strCode As String

        Try
            If Dsdetails.Tables("Document").Rows.Count > 0 Then
                ' Get_Doc_ID receives the connection and transaction, plus the company, location,
                ' type, year and date from the header row. Its numeric result becomes both
                ' DocumentNumber and UserDocumentNumber.
                dblDocumentID = ObjMisc.Get_Doc_ID(ObjConnection, ObjTrans, Dsdetails.Tables("Document").Rows(0).Item("CompanyID"), Dsdetails.Tables("Document").Rows(0).Item("LocationID"), Dsdetails.Tables("Document").Rows(0).Item("DocumentType"), Dsdetails.Tables("Document").Rows(0).Item("YearID"), Dsdetails.Tables("Document").Rows(0).Item("DocumentDate"), "", "", "")
                ' CInt rounds to the nearest integer, with halves going to the even number, so
                ' 41.5 becomes 42 and 42.5 also becomes 42; the Double then holds that whole
                ' number for both columns and the message.
                dblDocumentID = CInt(dblDocumentID)

                'To Get New DocumentID
                strDocID = ObjMisc.GetNewID(ObjConnection, ObjTrans)

                Strsql = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
                Strsql = Strsql & " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
                Strsql = Strsql & " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], "
                Strsql = Strsql & " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
                Strsql = Strsql & " '" & strDocID & "', '" & Dsdetails.Tables("Document").Rows(0).Item("CompanyID") & "','" & Dsdetails.Tables("Document").Rows(0).Item("LocationID") & "','" & Dsdetails.Tables("Document").Rows(0).Item("LOBID") & "' ,'" & Dsdetails.Tables("Document").Rows(0).Item("YearID") & "', '" & Dsdetails.Tables("Document").Rows(0).Item("DocumentType") & "',"
                Strsql = Strsql & " NULL, "
                ' Dates are written as MM/dd/yyyy text, month first, so the fifth of March is
                ' written 03/05 followed by the year.
                Strsql = Strsql & " '" & CDate(Dsdetails.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy") & "'," & dblDocumentID & ","
                ' DocumentNumber is inserted unquoted as a number, and UserDocumentNumber is the
                ' same value in quotes.
                Strsql = Strsql & " '" & dblDocumentID & "', "
                Strsql = Strsql & " NULL, "
                Strsql = Strsql & " NULL, "
                Strsql = Strsql & " '" & Dsdetails.Tables("Document").Rows(0).Item("CurrencyID") & "', "
                ' A blank ExchangeRate becomes NULL; otherwise its trimmed text, with single
                ' quotes doubled, is inserted unquoted as a number.
                Strsql = Strsql & " " & IIf(Trim(Dsdetails.Tables("Document").Rows(0).Item("ExchangeRate")) <> "", "" & Trim(Replace(Dsdetails.Tables("Document").Rows(0).Item("ExchangeRate"), "'", "''")) & "", "NULL")
                Strsql = Strsql & " ,NULL,NULL,"
                ' PreparedBy takes the trimmed UserName in quotes with inner quotes doubled, or
                ' NULL when it is blank; Email later reads this column to look up the user's full
                ' name.
                Strsql = Strsql & " " & IIf(Trim(Dsdetails.Tables("Document").Rows(0).Item("UserName")) <> "", "'" & Trim(Replace(Dsdetails.Tables("Document").Rows(0).Item("UserName"), "'", "''")) & "'", "NULL")
                ' PreparedDate repeats the document date unless that date equals
                ' gConstMinimumDate.
                If CDate(Dsdetails.Tables("Document").Rows(0).Item("DocumentDate")) <> gConstMinimumDate Then
                    Strsql = Strsql & ", '" & CDate(Dsdetails.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                Else
                    Strsql = Strsql & ", Null,"
                End If
                Strsql = Strsql & " ) "

                With cmd
                    .Connection = ObjConnection
                    .CommandType = CommandType.Text
                    .CommandText = Strsql
                    ' Transaction, once set on cmd, stays on the same command object, which is why
                    ' the later selects run through cmd also execute inside ObjTrans.
                    .Transaction = ObjTrans
                    .ExecuteNonQuery()
                End With
                'To Get Code ID Of EMCM
                Strsql = "Select Cast(Code.CodeID as Varchar(50)) as CodeID from Code Where Code = 'EMRM'"
                With cmd
                    .CommandText = Strsql
                    ' The reader must be closed before cmd runs again, because the connection
                    ' serves one open reader at a time unless MARS is enabled.
                    Reader2 = cmd.ExecuteReader(CommandBehavior.Default)
                End With

                ' Only the first matching CodeID is kept; it becomes the TypeID of the
                ' ProductionDocument row, and if nothing matches, strCode stays Nothing.
                Do While Reader2.Read()
                    strCode = Reader2("CodeID")
                    Exit Do
                Loop
                Reader2.Close()
            End If

            'To Save Production Header
            If Dsdetails.Tables("Production").Rows.Count > 0 Then
                ' The ProductionDocument row links the new Document to the store, plant, product,
                ' order and reference document from Production row 0, and it starts with Status
                ' 'NEW'.
                strPrdnDocID = ObjMisc.GetNewID(ObjConnection, ObjTrans)
                Strsql = " INSERT INTO ProductionDocument([ProductionDocumentID], [DocumentID], [TypeID], [ToStoreID], [PlantID], [ProductID], [ProductionOrderID] ,[Status], [RefID]) VALUES("
                Strsql = Strsql & "  '" & strPrdnDocID & "'"
                Strsql = Strsql & ", '" & strDocID & "'"
                Strsql = Strsql & ", '" & strCode & "'"
                Strsql = Strsql & ",  '" & Dsdetails.Tables("Production").Rows(0).Item("StoreID") & "'"
                Strsql = Strsql & ",  '" & Dsdetails.Tables("Production").Rows(0).Item("PlantID") & "'"
                Strsql = Strsql & ",  '" & Dsdetails.Tables("Production").Rows(0).Item("ProductID") & "'"
                Strsql = Strsql & ",  '" & Dsdetails.Tables("Production").Rows(0).Item("ProductionOrderID") & "'"
                Strsql = Strsql & ",  " & "'" & "NEW" & "'"
                Strsql = Strsql & ",  '" & Dsdetails.Tables("Production").Rows(0).Item("RefDocID") & "'"
                Strsql = Strsql & ")"
                With cmd
                    .Connection = ObjConnection
                    .CommandType = CommandType.Text
                    .CommandText = Strsql
                    .Transaction = ObjTrans
                    .ExecuteNonQuery()
                End With

                'To Save Item Details
                If Dsdetails.Tables("Product").Rows.Count > 0 Then
                    ' Each Product row yields one Stock row, preceded by a new ProductAr row when
                    ' no matching AR exists yet.
                    For k = 0 To Dsdetails.Tables("Product").Rows.Count - 1
                        Strsql = "Select ArDate, ApprovedDate,ExpiryDate,BatchNo,MfgDate,Cast(ManufacturerID as Varchar(50)) as ManufacturerID ,"
                        Strsql = Strsql & "Cast(GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(SupplierID as Varchar(50)) as SupplierID"
                        ' Looks up any existing AR of this product and AR number at the location,
                        ' regardless of store or standard, so its dates and sources can be copied
                        ' if a new AR has to be created.
                        Strsql = Strsql & " From ProductAr Where LocationID='" & Dsdetails.Tables("Document").Rows(0).Item("LocationID") & "' And"
                        Strsql = Strsql & " ProductID=" & Dsdetails.Tables("Product").Rows(k).Item("ItemID") & " And "
                        Strsql = Strsql & "ArNumber=" & Dsdetails.Tables("Product").Rows(k).Item("ArNo") & ""

                        With cmd
                            .CommandType = CommandType.Text
                            .CommandText = Strsql
                            .Connection = ObjConnection
                        End With
                        ' ARNO is cleared before each fill so that ds2.Tables(0) holds only the
                        ' current row's lookup instead of piling up rows from earlier items.
                        If IsNothing(cmd.Connection) = False Then
                            If ds2.Tables.Contains("ARNO") Then ds2.Tables("ARNO").Clear()
                            Da.SelectCommand = cmd
                            Da.Fill(ds2, "ARNO")
                        End If

                        ' A new StockID is taken for every row, even a row that is skipped
                        ' afterwards.
                        strStockID = ObjMisc.GetNewID(ObjConnection, ObjTrans)
                        ' A Stock insert is built only for rows that have both ProductArID and
                        ' ItemID. For any other row, Strsql still holds the ARNO select, and the
                        ' ExecuteNonQuery after this block runs that select and inserts nothing.
                        If Len(Trim(Dsdetails.Tables("Product").Rows(k).Item("ProductArID"))) > 0 And Len(Trim(Dsdetails.Tables("Product").Rows(k).Item("ItemID"))) > 0 Then
                            Strsql = " INSERT INTO Stock([StockID], [DocumentID], [ProductID],[ProductArID], [StandardID], [Batch], [StoreID], [AccountID], [InQuantity], [OutQuantity], [Source], [Cost], [ReasonID], [Status], [IsPosted]) VALUES("
                            Strsql = Strsql & "  '" & strStockID & "'"
                            Strsql = Strsql & ",  '" & strDocID & "'"
                            Strsql = Strsql & ",  " & IIf(Trim(Dsdetails.Tables("Product").Rows(k).Item("ItemID")) <> "", "" & Dsdetails.Tables("Product").Rows(k).Item("ItemID") & "", "Null") & ""
                            ' CheckExistsAR runs inside ObjTrans, so it also finds ARs created for
                            ' earlier rows of the same save. Two rows with the same item,
                            ' standard, store and AR number therefore create the AR once, and the
                            ' second row takes the existing-AR branch.
                            strProductArID = CheckExistsAR(Dsdetails, k, ObjConnection, ObjTrans)

                            ' An empty result leaves the Try through GoTo without reaching Commit
                            ' or Rollback; EndofProc then closes the connection and returns this
                            ' message.
                            If Trim(strProductArID) = "" Then
                                Msg = "Insufficient Data for Insertion"
                                GoTo EndofProc
                            ElseIf LCase(Trim(strProductArID)) = LCase(Trim("False")) Then
                                StrItemArStockID = ObjMisc.GetNewID(ObjConnection, ObjTrans)
                                Strsql = Strsql & ",'" & StrItemArStockID & "' "
                                Str = " INSERT INTO [ProductAr] ([ProductArID], [LocationID], [ProductID], [StandardID],"
                                Str = Str & " [StoreID], [ArNumber], [ArDate], [ApprovedDate], [ExpiryDate],[BatchNo],[MfgDate],[ManufacturerID],[GRNDocumentID],[SupplierID], [LandedRate],"
                                Str = Str & " [ApprovedQty], [SamplingQty], [AllocatedQty], [WipQty], [ReserveQty], [Status])"
                                Str = Str & " VALUES ('" & StrItemArStockID & " ', '" & Dsdetails.Tables("Document").Rows(0).Item("LocationID") & "',"
                                Str = Str & "" & Dsdetails.Tables("Product").Rows(k).Item("ItemID") & ","

                                ' A PharmaID of '' becomes NULL here; any other text, including
                                ' the literal NULL, is inserted as is as the StandardID.
                                If Dsdetails.Tables("Product").Rows(k).Item("PharmaID") = "" Then
                                    Str = Str & "NULL ,"
                                Else
                                    Str = Str & "" & Dsdetails.Tables("Product").Rows(k).Item("PharmaID") & ","
                                End If
                                Str = Str & "'" & Dsdetails.Tables("Production").Rows(0).Item("StoreID") & "'," & Dsdetails.Tables("Product").Rows(k).Item("ArNo") & ""
                                ' When the ARNO lookup found an AR, its dates, batch,
                                ' manufacturer, GRN and supplier are copied, with DBNull values
                                ' and gConstMinimumDate dates written as NULL. Otherwise the AR,
                                ' approval and expiry dates all take the document date, and the
                                ' other five fields are NULL.
                                If ds2.Tables(0).Rows.Count > 0 Then
                                    If Not IsDBNull(ds2.Tables(0).Rows(0).Item("ArDate")) AndAlso Trim(ds2.Tables(0).Rows(0).Item("ArDate")) <> gConstMinimumDate Then
                                        Str = Str & ", '" & CDate(ds2.Tables(0).Rows(0).Item("ArDate")).ToString("MM/dd/yyyy") & "' "
                                    Else
                                        Str = Str & ", Null "
                                    End If
                                    If Not IsDBNull(ds2.Tables(0).Rows(0).Item("ApprovedDate")) AndAlso Trim(ds2.Tables(0).Rows(0).Item("ApprovedDate")) <> gConstMinimumDate Then
                                        Str = Str & ", '" & CDate(ds2.Tables(0).Rows(0).Item("ApprovedDate")).ToString("MM/dd/yyyy") & "' "
                                    Else
                                        Str = Str & ", Null "
                                    End If
                                    If Not IsDBNull(ds2.Tables(0).Rows(0).Item("ExpiryDate")) Then
                                        If Trim(ds2.Tables(0).Rows(0).Item("ExpiryDate")) <> gConstMinimumDate Then
                                            Str = Str & ", '" & CDate(ds2.Tables(0).Rows(0).Item("ExpiryDate")).ToString("MM/dd/yyyy") & "' "
                                        Else
                                            Str = Str & ", Null "
                                        End If
                                    Else
                                        Str = Str & ", Null "
                                    End If
                                    If Not IsDBNull(ds2.Tables(0).Rows(0).Item("BatchNo")) AndAlso Trim(ds2.Tables(0).Rows(0).Item("BatchNo")) <> "" Then
                                        Str = Str & ", '" & ds2.Tables(0).Rows(0).Item("BatchNo") & "' "
                                    Else
                                        Str = Str & ", Null "
                                    End If
                                    If Not IsDBNull(ds2.Tables(0).Rows(0).Item("MfgDate")) AndAlso Trim(ds2.Tables(0).Rows(0).Item("MfgDate")) <> gConstMinimumDate Then
                                        Str = Str & ", '" & CDate(ds2.Tables(0).Rows(0).Item("MfgDate")).ToString("MM/dd/yyyy") & "' "
                                    Else
                                        Str = Str & ", Null "
                                    End If
                                    If Not IsDBNull(ds2.Tables(0).Rows(0).Item("ManufacturerID")) Then
                                        Str = Str & ", '" & ds2.Tables(0).Rows(0).Item("ManufacturerID") & "' "
                                    Else
                                        Str = Str & ", Null "
                                    End If
                                    If Not IsDBNull(ds2.Tables(0).Rows(0).Item("GRNDocumentID")) Then
                                        Str = Str & ", '" & ds2.Tables(0).Rows(0).Item("GRNDocumentID") & "' "
                                    Else
                                        Str = Str & ", Null "
                                    End If
                                    If Not IsDBNull(ds2.Tables(0).Rows(0).Item("SupplierID")) Then
                                        Str = Str & ", '" & ds2.Tables(0).Rows(0).Item("SupplierID") & "' "
                                    Else
                                        Str = Str & ", Null "
                                    End If
                                Else
                                    Str = Str & ", '" & CDate(Dsdetails.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy") & "',"
                                    Str = Str & " '" & CDate(Dsdetails.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy") & "',"
                                    Str = Str & " '" & CDate(Dsdetails.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                                    Str = Str & " ,null,null,null,null,null "
                                End If
                                ' Val reads the leading number of the text, so '12.5' gives 12.5
                                ' and a blank gives 0. The new AR starts with zero approved,
                                ' sampling, allocated, WIP and reserve quantities.
                                Str = Str & ", " & Val(Trim(Dsdetails.Tables("Product").Rows(k).Item("LandedRate"))) & ","
                                Str = Str & " 0, 0, 0, 0, 0, 'New'"
                                Str = Str & ")"

                                With cmd
                                    .Connection = ObjConnection
                                    .CommandType = CommandType.Text
                                    .CommandText = Str
                                    .Transaction = ObjTrans
                                    .ExecuteNonQuery()
                                End With
                            Else
                                ' An existing AR was found: the input row's own ProductArID column
                                ' is written, not the ID returned by CheckExistsAR, or Null when
                                ' that column is blank.
                                If LCase(Trim(strProductArID)) <> LCase(Trim("False")) And Trim(strProductArID) <> "" Then
                                    Strsql = Strsql & ",  " & IIf(Trim(Dsdetails.Tables("Product").Rows(k).Item("ProductArID")) <> "", "" & Dsdetails.Tables("Product").Rows(k).Item("ProductArID") & "", "Null") & ""
                                End If
                            End If
                            ' The remaining values follow the column list: StandardID, then Batch
                            ' and StoreID from Production, AccountID set to the LocationID,
                            ' InQuantity, OutQuantity 0, Source 'R', Cost as the raw LandedRate
                            ' text, ReasonID or Null, Status 'NEW' and IsPosted 0.
                            Strsql = Strsql & ",  " & IIf(Trim(Dsdetails.Tables("Product").Rows(k).Item("PharmaID")) <> "", "" & Dsdetails.Tables("Product").Rows(k).Item("PharmaID") & "", "Null") & ""
                            Strsql = Strsql & ",  '" & Dsdetails.Tables("Production").Rows(0).Item("BatchNo") & "'"
                            Strsql = Strsql & ",  '" & Dsdetails.Tables("Production").Rows(0).Item("StoreID") & "'"
                            Strsql = Strsql & ", '" & Dsdetails.Tables("Document").Rows(0).Item("LocationID") & "'"
                            ' A Quantity of '25' gives InQuantity 25 with OutQuantity 0, so each
                            ' line adds stock rather than removing it.
                            Strsql = Strsql & ",  " & Val(Dsdetails.Tables("Product").Rows(k).Item("Quantity")) & ""
                            Strsql = Strsql & ", 0 ,'R'," & Dsdetails.Tables("Product").Rows(k).Item("LandedRate") & ""
                            Strsql = Strsql & ",  " & IIf(Trim(Dsdetails.Tables("Product").Rows(k).Item("ReasonID")) <> "", "" & Dsdetails.Tables("Product").Rows(k).Item("ReasonID") & "", "Null") & ""
                            Strsql = Strsql & ", 'NEW' "
                            Strsql = Strsql & ",  0"
                            Strsql = Strsql & " )"
                        End If

                        With cmd
                            .Connection = ObjConnection
                            .CommandType = CommandType.Text
                            .CommandText = Strsql
                            .Transaction = ObjTrans
                            .ExecuteNonQuery()
                        End With
                    Next
                End If
            End If
            'To Get Email Id For EMCM Document Type
            Strsql = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
            ' The SampleInvoiceEmail parameter is read through cmd, which still carries ObjTrans,
            ' before the commit.
            With cmd
                .Connection = ObjConnection
                .CommandType = CommandType.Text
                .CommandText = Strsql
                strEmail = .ExecuteScalar()
            End With
            ' The commit comes before Email because Email reads the document through its own
            ' connection, outside this transaction, and needs the rows committed to read them.
            ObjTrans.Commit()
            Msg = "Data Of Document Number  " & dblDocumentID & " is Successfully Saved. "
            strAdjDocID = "EMRM"
            ' The string parameter is compared with True, so the mail goes out only when its value
            ' converts to True. A failure inside Email cannot undo the save, which is already
            ' committed.
            If strEmail = True Then
                Email(strDocID, StrEmailID, strAdjDocID, Errmsg)
            End If
            ds2 = Nothing
            cmd = Nothing
            ObjTrans = Nothing
        Catch ex As Exception
            ' Any failure before the commit rolls back every insert of this save, including new
            ' ProductAr rows. The error is then rethrown wrapped, so Msg is not returned in that
            ' case.
            ObjTrans.Rollback()
            Msg = ex.Message
            ds2 = Nothing
            cmd = Nothing
            ObjTrans = Nothing
            objex = ex
        End Try
EndofProc:

        ' This point is reached after normal completion, after the Catch, and directly through the
        ' GoTo for an empty AR result.
        If ObjConnection.State = ConnectionState.Open Then ObjConnection.Close()
        ObjConnection = Nothing
        objMain = Nothing

        If objex Is Nothing = False Then
            Throw New ApplicationException(objex.Message & vbNewLine & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If
        objex = Nothing

        Return Msg
    End Function
#End Region

#Region "Email"
    Sub Email(ByVal strDocumentId As String, ByVal StrEmailID As String, ByVal StrDocType As String, ByRef Errmsg As String)
        Dim strSqlStatement As String
        Dim dsReports As New DataSet
        Dim ObjDbAccess As New DataBaseAccessSystem
        Dim ObjConnection As SqlConnection = ObjDbAccess.dbConnection
        Dim ObjDataAdapter As New SqlClient.SqlDataAdapter
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim ObjException As Exception = Nothing
        Dim strCompanyHdr As String
        Dim strCompany As String
        Dim strAdjDocID As String
        Dim strCodes As String
        Dim i As Integer
        Dim strUser As String
        Dim strMesg As String
        Dim strUserCode As String
        Try
            ObjCmd.Parameters.AddWithValue("@DocumentID", If(strDocumentId, ""))
            ' To Get Company Name
            strSqlStatement = "Select Distinct CompanyName From comCompanyMstr Inner Join Document On Document.CompanyId = comCompanyMstr.CompanyId"
            ' IN with a single parameter matches just that one document; Distinct together with
            ' ExecuteScalar yields one company name.
            strSqlStatement = strSqlStatement + " Where Document.DocumentId in (@DocumentID)"
            With ObjCmd
                .Connection = ObjConnection
                .CommandType = CommandType.Text
                .CommandText = strSqlStatement
                strCompany = .ExecuteScalar()
            End With
            ' To Get From Which The Email Is Coming
            strSqlStatement = " select paramvalue from comparameter where paramname = 'InvoiceEmailHeading' "
            With ObjCmd
                .Connection = ObjConnection
                .CommandType = CommandType.Text
                .CommandText = strSqlStatement
            End With
            ObjCmd.CommandText = strSqlStatement
            ' ExecuteScalar returns the first column of the first row, or Nothing when the
            ' parameter row is missing.
            strCompanyHdr = ObjCmd.ExecuteScalar()
            strSqlStatement = "Select Document.DocumentDate,Document.DocumentNumber,Document.PreparedBy as UserID,Store.Name as StoreName,"
            strSqlStatement = strSqlStatement & "Plant.Name as PlantName,ProductionOrder.BatchNo,Product.Name as ProductName,ProductionDocument.Status"
            strSqlStatement = strSqlStatement & " From Product INNER JOIN ProductionOrder ON Product.ProductID = ProductionOrder.SemiProductID RIGHT OUTER JOIN"
            strSqlStatement = strSqlStatement & " ProductionDocument INNER JOIN Document ON ProductionDocument.DocumentID = Document.DocumentID ON"
            strSqlStatement = strSqlStatement & " ProductionOrder.ProductionOrderID = ProductionDocument.ProductionOrderID LEFT OUTER JOIN"
            strSqlStatement = strSqlStatement & " Store ON Store.StoreID = ProductionDocument.ToStoreID LEFT OUTER JOIN Plant ON Plant.PlantID = ProductionDocument.PlantID"
            strSqlStatement = strSqlStatement & " WHERE Document.DocumentType = 'EMR' AND Document.DocumentID=@DocumentID "
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSqlStatement
                .Connection = ObjConnection
            End With
            If IsNothing(ObjCmd.Connection) = False Then
                ObjDataAdapter.SelectCommand = ObjCmd
                ObjDataAdapter.Fill(dsReports, "Hdr")
            End If
            ' Details has one row per Stock line of the document, holding the product code, name,
            ' AR number and received quantity.
            strSqlStatement = " Select Product.code,Product.Name as Prodname ,ArNumber,INQuantity"
            strSqlStatement = strSqlStatement & " From Stock INNER JOIN Document ON Document.DocumentID = Stock.DocumentID "
            strSqlStatement = strSqlStatement & " INNER JOIN Product ON Product.ProductID = Stock.ProductID LEFT OUTER JOIN ProductAr ON ProductAr.ProductArID = Stock.ProductArID "
            strSqlStatement = strSqlStatement & " LEFT OUTER JOIN Code a on a.CodeID = Stock.ReasonID LEFT OUTER JOIN Code b on b.CodeID = ProductAr.StandardID "
            strSqlStatement = strSqlStatement & " LEFT OUTER JOIN Code c on c.CodeID = Product.unitID  where document.documenttype = 'EMR' AND Document.DocumentID=@DocumentID "
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSqlStatement
                .Connection = ObjConnection
            End With
            If IsNothing(ObjCmd.Connection) = False Then
                ObjDataAdapter.SelectCommand = ObjCmd
                ObjDataAdapter.Fill(dsReports, "Details")
            End If
            'to Get FullName Of User
            If dsReports.Tables("Hdr").Rows(0).Item("UserID").ToString <> "" Then
                ' @UserID is added only when PreparedBy is set; otherwise strUserCode stays
                ' Nothing and the heading line carries no user name.
                ObjCmd.Parameters.AddWithValue("@UserID", dsReports.Tables("Hdr").Rows(0).Item("UserID").ToString)
                strSqlStatement = " SELECT FullName From comusermstr Where UserID=@UserID"
                With ObjCmd
                    .Connection = ObjConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSqlStatement
                End With
                ObjCmd.CommandText = strSqlStatement
                strUserCode = ObjCmd.ExecuteScalar()
            End If
            ' The subject is ' New EMRM  NO : ' followed by the document number, so number 42
            ' gives ' New EMRM  NO : 42'.
            strMesg = " New EMRM  NO : " & dsReports.Tables("Hdr").Rows(0).Item("DocumentNumber").ToString
            'Get Header Details 
            If dsReports.Tables("Hdr").Rows.Count > 0 Then
                ' The body starts with the heading parameter, immediately followed by the user's
                ' full name. Then comes a five-column table with the company, title, plant, number
                ' and date, batch and product, and a header row for the item grid.
                strCodes = "<p>" & strCompanyHdr & strUserCode & "<p>"
                strCodes = strCodes + "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> <tr>"
                strCodes = strCodes + "<th style='border-bottom:1px solid #000000' align='center' colspan='5'>" & strCompany & "</th></tr> "
                strCodes = strCodes + "<tr><th style='border-bottom:1px solid #000000' colspan='5' align = 'center'> EMCM DETAILS </th></tr>"
                strCodes = strCodes + "<tr><th style='border-bottom:1px solid #000000' colspan='5' align = 'center'>  Plant Name : " & dsReports.Tables("hdr").Rows(0).Item("PlantName").ToString & "</th></tr>"
                strCodes = strCodes + " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>EMCM No :</th>"
                strCodes = strCodes + " <td colspan='2'  style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & dsReports.Tables("Hdr").Rows(0).Item("DocumentNumber").ToString & "</td>"
                strCodes = strCodes + "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>EMCM Date :</th>"
                ' The mail shows the date day first, while InsertData stored it month first.
                strCodes = strCodes + "<td  colspan='2'  style='border-bottom:1px solid #000000' align = 'left'> " & CDate(dsReports.Tables("Hdr").Rows(0).Item("DocumentDate")).ToString("dd/MM/yyyy") & "</td></tr>"
                strCodes = strCodes + " <tr><th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'>BATCH NO</th>"
                strCodes = strCodes + " <td  colspan='2'  style='border-bottom:1px solid #000000;border-right:1px solid #000000' align = 'left'> " & dsReports.Tables("Hdr").Rows(0).Item("BatchNo").ToString & "</td>"
                strCodes = strCodes + "<th style='border-bottom:1px solid #000000;padding-left:10px;' align = 'left'> Product Name :</th>"
                strCodes = strCodes + "<td colspan='2'  style='border-bottom:1px solid #000000' align = 'left'> " & dsReports.Tables("Hdr").Rows(0).Item("ProductName").ToString & "</td></tr>"
                strCodes = strCodes + "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Store Name</th>"
                strCodes = strCodes + "<th colspan='2' style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Product Name</th>"
                strCodes = strCodes + "<th style='border-bottom:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>ArNumber  </th> "
                strCodes = strCodes + "<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity  </th></tr>"

                If dsReports.Tables("Details").Rows.Count > 0 Then
                    For i = 0 To dsReports.Tables("Details").Rows.Count - 1
                        ' Every item row repeats the header's store name, because the store
                        ' belongs to the document and not to the line.
                        strCodes = strCodes + "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & dsReports.Tables("Hdr").Rows(0).Item("StoreName").ToString & "</td>"
                        strCodes = strCodes + "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & dsReports.Tables("Details").Rows(i).Item("ProdName").ToString & "</td>"
                        strCodes = strCodes + "<td style='border-right:1px solid #000000;padding-left:10px;'>" & dsReports.Tables("Details").Rows(i).Item("ArNumber").ToString & "</td>"
                        strCodes = strCodes + "<td style='padding-left:10px;'>" & dsReports.Tables("Details").Rows(i).Item("INQuantity").ToString & "</td> </tr>"
                    Next
                End If

            End If
            strCodes = strCodes + "</table>"

            ' Errmsg is handed on to EmailToEmployee; it is the only way this sub reports back,
            ' since the Catch below discards every exception.
            EmailToEmployee(strCodes, StrEmailID, strMesg, ObjConnection, Errmsg)
        Catch ex As Exception

        End Try
    End Sub
#End Region


#Region "CheckExistsAR"
    ''' <summary>
    ''' It Returns The ProductArID Of The Matching AR, "False" If None Exists.
    ''' </summary>
    ''' <param name="Dsdetails"></param>
    ''' <param name="Row1"></param>
    ''' <param name="ObjConn"></param>
    ''' <param name="SqlTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Private Function CheckExistsAR(ByVal Dsdetails As DataSet, ByVal Row1 As Integer, ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction) As String
        ' Looks for a ProductAr matching the header location, the row's product and standard, the
        ' Production store and the row's AR number, inside the caller's transaction. It returns
        ' the matching ProductArID text, or 'False' when none matches. Any error is rethrown as an
        ' ApplicationException, so the empty string set in the Catch never reaches the caller.
        Dim Str As String
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim Listbatch As String
        Dim Reader1 As SqlDataReader = Nothing
        Dim objex As Exception = Nothing
        Try
            Listbatch = "Select Cast(ProductArID as Varchar(50)) as ProductArID From ProductAr "
            Listbatch = Listbatch & " Where LocationID='" & Dsdetails.Tables("Document").Rows(0).Item("LocationID") & "' "
            Listbatch = Listbatch & " And ProductID=" & Dsdetails.Tables("Product").Rows(Row1).Item("ItemID") & " "
            ' A PharmaID of 'NULL', in any letter case, becomes an IS NULL test, because '= NULL'
            ' matches no row; any other text is spliced unquoted as the StandardID value.
            Select Case UCase(Dsdetails.Tables("Product").Rows(Row1).Item("PharmaID"))
                Case "NULL"
                    Listbatch += " And StandardID is null "
                Case Else
                    Listbatch = Listbatch & " And StandardID=" & Dsdetails.Tables("Product").Rows(Row1).Item("PharmaID") & " "
            End Select
            Listbatch = Listbatch & " And StoreID='" & Dsdetails.Tables("Production").Rows(0).Item("StoreID") & "' "
            Listbatch = Listbatch & " And ArNumber=" & Dsdetails.Tables("Product").Rows(Row1).Item("ArNO") & ""

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = Listbatch
                .Connection = ObjConn
                ' The transaction must be set because the connection has one pending; it also lets
                ' the lookup see ARs inserted earlier in the same save.
                .Transaction = SqlTrans
                Reader1 = .ExecuteReader
            End With

            If Reader1.HasRows = True Then
                ' If several ARs match, the loop keeps the last one read.
                Do While Reader1.Read()
                    Str = Reader1("ProductArID")
                Loop
            Else
                Str = "False"
            End If
            ' Closing the reader frees the connection for the caller's next command.
            Reader1.Close()
            ObjCmd = Nothing
        Catch ex As Exception
            Str = ""
            Reader1.Close()
            ObjCmd = Nothing
            objex = ex
        End Try
        If objex Is Nothing = False Then
            Throw New ApplicationException(objex.Message & vbNewLine & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If
        objex = Nothing

        Return Str
    End Function
#End Region

End Class
