Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient
''' <summary>
''' Holds the data access for OLR documents. Each Fill/Open method builds SQL text, fills named
''' tables in a new DataSet over a connection from DataBaseAccessSystem, closes that connection if
''' it is still open, and rethrows any error as an ApplicationException. InsertData writes the
''' document, its production header and its stock lines inside one transaction.
''' </summary>
Public Class dsOLRM
    ''' <summary>
    ''' Returns one DataSet holding three lookup tables: "Store" (stores of one fixed type at the
    ''' location), "Plant" (plants at the location) and "Reason" (codes of one fixed code type). All
    ''' three reuse the same command and adapter one after another.
    ''' </summary>
    Function FillCombo(ByVal LocationID As String) As DataSet
        Dim da As New SqlDataAdapter()
        Dim Com As New SqlCommand()
        Dim strSQLQueryString As String
        Dim sqlconn As SqlConnection
        Dim objdataaccess As New DataBaseAccessSystem
        Dim DsComboFill As New DataSet
        Dim ExceptionObj As Exception = Nothing
        ' All three fills run on this one connection, which is closed after the Try block whether
        ' or not a fill failed.
        sqlconn = objdataaccess.dbConnection
        Try
            ' Each GUID key is cast to varchar(50) so that bound combo values come back as strings
            ' rather than Guid objects.
            strSQLQueryString = " SELECT cast( Store.StoreID as varchar(50)) as StoreID, " & _
                                " Store.Code as StoreCode, " & _
                                " Store.Name as StoreName from Store "
            ' The comma join with Code acts as an inner join, and the Code.CodeID filter keeps
            ' only stores whose Type equals that single fixed code row.
            strSQLQueryString += " , Code Where Store.Type = Code.CodeId  And Code.CodeID = 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD'"
            strSQLQueryString = strSQLQueryString + " And Store.LocationID = @LocationID order by Store.Code"
            With Com
                .CommandType = CommandType.Text
                .CommandText = strSQLQueryString
                .Connection = sqlconn
                .Parameters.Clear()
                ' Appending "" turns a Nothing argument into an empty string, so the parameter
                ' always has a value.
                .Parameters.AddWithValue("@LocationID", LocationID & "")
            End With

            ' If no connection was obtained the fill is skipped and the DataSet simply has no
            ' "Store" table, so callers should check that the table exists.
            If IsNothing(Com.Connection) = False Then
                da.SelectCommand = Com
                ' SqlDataAdapter.Fill opens a closed connection and closes it again, but leaves an
                ' already open connection open. This is why the explicit Close after the Try block
                ' is still needed.
                da.Fill(DsComboFill, "Store")
            End If

            ' The command object is rebuilt in place with new text and a freshly cleared parameter
            ' list before the Plant fill.
            strSQLQueryString = "SELECT cast(PlantID as varchar(50)) as PlantID, Code, Name from Plant "
            strSQLQueryString = strSQLQueryString + " Where Plant.LocationID = @LocationID order by Code"
            With Com
                .CommandType = CommandType.Text
                .CommandText = strSQLQueryString
                .Connection = sqlconn
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", LocationID & "")
            End With
            If IsNothing(Com.Connection) = False Then
                da.SelectCommand = Com
                da.Fill(DsComboFill, "Plant")
            End If
            ' This text uses no parameters, and the parameter list is not cleared here. The
            ' leftover @LocationID stays attached but the SQL never references it.
            strSQLQueryString = "select cast(CodeID as varchar(50)) as CodeID,Name from code where codetypeid = '083E3335-20CF-4887-B21E-227555F4A02E' order by Name"
            With Com
                .CommandType = CommandType.Text
                .CommandText = strSQLQueryString
                .Connection = sqlconn
            End With
            If IsNothing(Com.Connection) = False Then
                da.SelectCommand = Com
                da.Fill(DsComboFill, "Reason")
            End If

            ' The return value is assigned before the local is set to Nothing. Clearing the local
            ' only drops this reference, and the caller still receives the DataSet.
            FillCombo = DsComboFill
            DsComboFill = Nothing
            da = Nothing
            Com = Nothing
        Catch ex As Exception
            DsComboFill = Nothing
            da = Nothing
            Com = Nothing
            ExceptionObj = ex
        End Try
        ' State is checked first because Fill may already have closed a connection it opened
        ' itself.
        If sqlconn.State = ConnectionState.Open Then
            sqlconn.Close()
        End If
        sqlconn = Nothing
        objdataaccess = Nothing
        ' The rethrown message is the original text, a new line, then "dsOLRM:" and the name of
        ' the method where the original exception arose. That method can be inside SqlClient
        ' rather than this class. The original stack trace is not carried over.
        If ExceptionObj IsNot Nothing Then
            Throw New ApplicationException(ExceptionObj.Message & vbNewLine & TypeName(Me) & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Function
    ''' <summary>
    ''' Fills product data for one production order, and the tables produced depend on strPlantID. A
    ''' non-blank plant gives a "Product" table. A blank or Nothing plant gives "Items" and "Arno"
    ''' tables built from work-in-progress stock. The two conditions are exclusive, so the result
    ''' never holds both sets.
    ''' </summary>
    Function FillProductNameCombo(ByVal strPlantID As String, ByVal StrProductionOrderID As String, ByVal strmnuitem As String) As DataSet
        Dim da As New SqlDataAdapter()
        Dim Com As New SqlCommand()
        Dim strSQLQueryString As String
        Dim sqlconn As SqlConnection
        Dim objdataaccess As New DataBaseAccessSystem
        Dim DsComboFillName As New DataSet
        Dim ExceptionObj As Exception = Nothing
        sqlconn = objdataaccess.dbConnection
        Try
            ' Len(Trim(...)) treats Nothing, an empty string and all spaces alike as blank, so all
            ' three go to the second branch below.
            If Len(Trim(strPlantID)) > 0 Then

                ' The menu item text picks the join path. Any value containing "BPR"
                ' (case-sensitive) reads products through ProductionOrderProduct and BPR
                ' documents. Anything else reads the order's semi product and BMR/BMI documents.
                If strmnuitem.Contains("BPR") Then
                    ' Name appends the user document number in brackets after five spaces, so the
                    ' same product from two documents shows as two distinct combo entries.
                    strSQLQueryString = " select Cast(ProductionOrder.ProductionOrderID as Varchar(50)) as ProductionOrderID, Cast(Document.DocumentID as Varchar(50)) as DocumentID ,('('+ Document.UserDocumentNumber +')') as DocNo, ProductionOrder.Batchno,"
                    strSQLQueryString += " Cast(Product.ProductID as Varchar(50)) as ProductID, product.Name + '     ('+ Document.UserDocumentNumber +')' as Name, product.code"
                    strSQLQueryString += " from Productionorder inner join ProductionOrderProduct "
                    strSQLQueryString += "  on ProductionOrderProduct.ProductionOrderID=ProductionOrder.ProductionOrderID"
                    strSQLQueryString += " inner join Product on Product.productID=ProductionOrderProduct.ProductID"
                    strSQLQueryString += " inner join Document on Document.DocumentID=ProductionOrderProduct.DocumentID"
                    strSQLQueryString += " where StatusProduction= 'Prdn' and Document.DocumentType='BPR' And ProductionOrder.PlantID=@PlantID" & _
                                         " and ProductionOrder.ProductionOrderID=@ProductionOrderID"
                Else
                    ' Here the product comes straight from ProductionOrder.SemiProductID, and the
                    ' document from ProductionOrder.DocumentID instead of the order-product row.
                    strSQLQueryString = " select Cast(ProductionOrder.ProductionOrderID as Varchar(50)) as ProductionOrderID, Cast(Document.DocumentID as Varchar(50)) as DocumentID,('('+ Document.UserDocumentNumber +')') as DocNo, ProductionOrder.Batchno,"
                    strSQLQueryString += " Cast(Product.ProductID as Varchar(50)) as ProductID, product.Name + '     ('+ Document.UserDocumentNumber +')' as Name, product.code"
                    strSQLQueryString += " from Productionorder inner join Product "
                    strSQLQueryString += " on Product.productID=Productionorder.semiProductID"
                    strSQLQueryString += " inner join Document on Document.DocumentID=ProductionOrder.DocumentID"
                    strSQLQueryString += " where (StatusProduction = 'Prdn') and Document.DocumentType in ('BMR', 'BMI') And ProductionOrder.PlantID=@PlantID" & _
                                        " and ProductionOrder.ProductionOrderID=@ProductionOrderID"
                End If
                With Com
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQueryString
                    .Connection = sqlconn
                    .Parameters.Clear()
                    ' Both branches use the same two parameter names, so one parameter block
                    ' serves either SQL text.
                    .Parameters.AddWithValue("@PlantID", strPlantID & "")
                    .Parameters.AddWithValue("@ProductionOrderID", StrProductionOrderID & "")
                End With
                If IsNothing(Com.Connection) = False Then
                    da.SelectCommand = Com
                    ' Only orders still in production status 'Prdn' that also match both the plant
                    ' and the order id reach this table.
                    da.Fill(DsComboFillName, "Product")
                End If
            End If

            ' Blank-plant path: both queries below filter only on the production order and read
            ' balances from StockWip.
            If Len(Trim(strPlantID)) = 0 Then
                ' Lists each product of the order with its unit name, batch and reference
                ' document, but only while its WIP balance is positive.
                strSQLQueryString = "SELECT Distinct Product.Code AS CD, Product.Name AS prnm, Code.Name AS uom, cast(Product.ProductID as varchar(50)) as ProductID,ProductionOrder.BatchNo,"
                strSQLQueryString += "Cast(StockWip.ProductionOrderID as Varchar(50)) as ProductionOrderID, Cast(StockWip.RefDocID as Varchar(50)) as RefDocID"
                strSQLQueryString += " FROM StockWip INNER JOIN ProductionOrder ON StockWip.ProductionOrderID = ProductionOrder.ProductionOrderID "
                ' The nested join binds Code, Product and CodeType together first. The final ON
                ' then attaches that whole group to StockWip by ProductID, and Code is the
                ' product's unit restricted to one fixed code type.
                strSQLQueryString += " Inner Join Code INNER JOIN Product ON Code.CodeID = Product.UnitID INNER JOIN "
                strSQLQueryString += " CodeType ON Code.CodeTypeID = CodeType.CodeTypeID ON StockWip.ProductID = Product.ProductID "
                ' Rows without an AR id are left out, so only AR-tracked WIP stock counts.
                strSQLQueryString += " WHERE (CodeType.CodeTypeID = '6D16B89E-0A36-11D6-B36B-0050BA899FDD') And ProductArID is not null and Stockwip.ProductionOrderID=@ProductionOrderID"
                strSQLQueryString += " Group By Product.Code,Product.Name,Code.Name,Product.ProductID,ProductionOrder.BatchNo, "
                ' The HAVING clause sums per group. For example, in-quantities 10 and 2 against
                ' out-quantities 4 and 8 give 12 − 12 = 0, and the row is dropped. In 10 and out 4
                ' gives 6, and the row is kept.
                strSQLQueryString += " StockWip.ProductionOrderID,RefDocID  Having Sum(StockWip.InQuantity-StockWip.OutQuantity) > 0"
                strSQLQueryString += " Order By prnm "

                With Com
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQueryString
                    .Connection = sqlconn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductionOrderID", StrProductionOrderID & "")
                End With
                If IsNothing(Com.Connection) = False Then
                    da.SelectCommand = Com
                    da.Fill(DsComboFillName, "Items")
                End If

                strSQLQueryString = ""
                ' Lists each AR of the order's WIP stock with its landed rate, standard code and
                ' remaining balance in the Diff column.
                strSQLQueryString = " Select cast(Stockwip.ProductArID as varchar(50))as ProductArID ,cast(StockWip.ProductID as varchar(50))as ProductID, ArNumber, Name, ProductAr.LandedRate,"
                strSQLQueryString += " cast(Code.CodeID as varchar(50))as CodeID,Code.Name as CodeName ,Cast(StockWip.ProductionOrderID as Varchar(50)) as ProductionOrderID, Cast(StockWip.RefDocID as Varchar(50)) as RefDocID , Sum(InQuantity) - Sum(OutQuantity) As 'Diff' From StockWip INNER JOIN "
                ' The LEFT OUTER JOIN to Code keeps ARs that have no standard, returning them with
                ' null CodeID and CodeName.
                strSQLQueryString += " ProductAr ON StockWip.ProductArID = ProductAr.ProductArID LEFT OUTER JOIN "
                strSQLQueryString += " Code ON ProductAr.StandardID = Code.CodeID where Stockwip.ProductArID is not null and Stockwip.ProductionOrderID=@ProductionOrderID"
                strSQLQueryString += " Group by stockwip.ProductArID,StockWip.ProductID ,ArNumber ,Name, LandedRate, CodeID,Code.Name, ProductionOrderID, RefDocID"
                ' As with Items, an AR whose total in equals its total out is excluded, and the
                ' rows are ordered by AR number.
                strSQLQueryString += " Having(Sum(InQuantity) - Sum(OutQuantity)) > 0 Order By ArNumber"

                With Com
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQueryString
                    .Connection = sqlconn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductionOrderID", StrProductionOrderID & "")
                End With
                If IsNothing(Com.Connection) = False Then
                    da.SelectCommand = Com
                    da.Fill(DsComboFillName, "Arno")
                End If
            End If

            ' The DataSet is returned with only the tables the chosen branch filled.
            FillProductNameCombo = DsComboFillName
            DsComboFillName = Nothing
            da = Nothing
            Com = Nothing
        Catch ex As Exception
            DsComboFillName = Nothing
            da = Nothing
            Com = Nothing
            ExceptionObj = ex
        End Try
        If sqlconn.State = ConnectionState.Open Then
            sqlconn.Close()
        End If
        sqlconn = Nothing
        objdataaccess = Nothing
        If ExceptionObj IsNot Nothing Then
            Throw New ApplicationException(ExceptionObj.Message & vbNewLine & TypeName(Me) & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Function
    ''' <summary>
    ''' Fills the "BatchNo" table with production orders still in 'Prdn' status, each joined to its
    ''' semi product. The rows are limited to one plant when strPlantID is non-blank, and cover all
    ''' plants otherwise.
    ''' </summary>
    Function FillBatchCombo(ByVal strPlantID As String, ByVal strProductID As String, ByVal strStoreID As String) As DataSet
        Dim da As New SqlDataAdapter()
        Dim Com As New SqlCommand()
        Dim strSQLQueryString As String
        Dim sqlconn As SqlConnection
        Dim objdataaccess As New DataBaseAccessSystem
        Dim DsComboFill As New DataSet
        Dim ExceptionObj As Exception = Nothing
        sqlconn = objdataaccess.dbConnection
        Try
            ' A blank or Nothing plant id selects the unfiltered query.
            If Len(Trim(strPlantID)) > 0 Then

                strSQLQueryString = "SELECT cast(ProductionOrderId as varchar(50)) as ProductionOrderId, BatchNo, cast(SemiProductID as varchar(50)) as SemiProductID, Product.Name"
                ' The comma join on SemiProductID = ProductID keeps only orders whose semi product
                ' exists in Product.
                strSQLQueryString += " from ProductionOrder,Product where SemiProductID = ProductID and  StatusProduction = 'Prdn'"
                strSQLQueryString += " and ProductionOrder.PlantID = @PlantID"
            Else
                ' This text has no @PlantID reference, so it returns in-production orders for
                ' every plant.
                strSQLQueryString = "SELECT cast(ProductionOrderId as varchar(50)) as ProductionOrderId, BatchNo, cast(SemiProductID as varchar(50)) as SemiProductID, Product.Name"
                strSQLQueryString += " from ProductionOrder,Product where SemiProductID = ProductID and  StatusProduction = 'Prdn'"
            End If
            With Com
                .CommandType = CommandType.Text
                .CommandText = strSQLQueryString
                .Connection = sqlconn
                .Parameters.Clear()
                ' The parameter is added in both branches. With the unfiltered text it is sent but
                ' never used.
                .Parameters.AddWithValue("@PlantID", strPlantID & "")
            End With
            If IsNothing(Com.Connection) = False Then
                da.SelectCommand = Com
                da.Fill(DsComboFill, "BatchNo")
            End If
            FillBatchCombo = DsComboFill
            DsComboFill = Nothing
            da = Nothing
            Com = Nothing
        Catch ex As Exception
            DsComboFill = Nothing
            da = Nothing
            Com = Nothing
            ExceptionObj = ex
        End Try
        If sqlconn.State = ConnectionState.Open Then
            sqlconn.Close()
        End If
        sqlconn = Nothing
        objdataaccess = Nothing
        If ExceptionObj IsNot Nothing Then
            Throw New ApplicationException(ExceptionObj.Message & vbNewLine & TypeName(Me) & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Function
    ''' <summary>
    ''' Loads OLR documents of one company into two tables. "Hdr" holds one row per production
    ''' document with its store, plant, batch and product. "Details" holds the stock lines with
    ''' their AR, reason, standard and unit names.
    ''' </summary>
    Function OpenOLRM(ByVal strCompanyID As String, Optional ByVal strFilter As String = "") As DataSet
        Dim da As New SqlDataAdapter
        Dim Com As New SqlCommand
        Dim sqlconn As SqlConnection
        Dim objdataaccess As New DataBaseAccessSystem
        Dim strSQlstring As String
        Dim DsRcpt As New DataSet

        Dim ExceptionObj As Exception = Nothing
        sqlconn = objdataaccess.dbConnection
        Try

            strSQlstring = ""
            strSQlstring = " select cast(Document.DocumentID as varchar(50)) as DocumentID,Document.DocumentNumber,Document.DocumentDate,"
            ' IsNull keeps ProductName from turning NULL when there is no referenced document. For
            ' example, product "Syrup" with no reference yields "Syrup    ()", and with reference
            ' number 12 yields "Syrup    (12)".
            strSQlstring += "  Store.Code as 'Code',Store.Name as StoreName, Plant.Name as 'Plant',ProductionOrder.BatchNo, Product.Name + '    (' + IsNUll(Doc.UserDocumentNumber,'') + ')' As ProductName, "
            strSQlstring += "  Document.DocumentNumber , ProductionDocument.Status,Store.name as StoreName,"
            strSQlstring += "  cast(ProductionDocument.PlantID as varchar(50)) as PlantID,Plant.name AS PlantName, cast(ProductionDocument.ToStoreID as varchar(50)) as ToStoreID, cast(ProductionDocument.ProductID as varchar(50)) as ProductID,"
            strSQlstring += "  cast(ProductionDocument.ProductionOrderID as varchar(50)) as ProductionOrderID"
            ' ProductionDocument is inner-joined to Product and Document first. That group is then
            ' right-joined from ProductionOrder, so documents without a production order still
            ' appear, with a null BatchNo.
            strSQlstring += "  FROM ProductionOrder RIGHT OUTER JOIN"
            strSQlstring += "  ProductionDocument INNER JOIN "
            strSQlstring += "  Product ON ProductionDocument.ProductID=Product.ProductID INNER JOIN "
            strSQlstring += "  Document ON ProductionDocument.DocumentID = Document.DocumentID ON "
            strSQlstring += "  ProductionOrder.ProductionOrderID = ProductionDocument.ProductionOrderID LEFT OUTER JOIN "
            ' The store, plant and referenced document are all left joins, so a missing store,
            ' plant or reference leaves those columns null instead of dropping the row.
            strSQlstring += "  Store ON Store.StoreID = ProductionDocument.ToStoreID LEFT OUTER JOIN "
            strSQlstring += "  Plant ON Plant.PlantID = ProductionDocument.PlantID LEft Outer Join"
            strSQlstring += "  Document as Doc on Doc.DocumentID=ProductionDocument.RefID"
            ' Only documents of type 'OLR' for the given company are returned.
            strSQlstring += "  WHERE Document.DocumentType = 'OLR' And Document.CompanyID = @CompanyID "
            ' A non-blank filter is appended verbatim after " And ". It must be a complete SQL
            ' condition written against the table names used in this query, such as
            ' Document.DocumentNumber = 5.
            If Trim(strFilter) <> "" Then
                strSQlstring = strSQlstring + " And " + strFilter
            End If
            ' The newest document numbers come first.
            strSQlstring += " Order By Document.DocumentNumber Desc"

            With Com
                .CommandType = CommandType.Text
                .CommandText = strSQlstring
                .Connection = sqlconn
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", strCompanyID & "")
            End With
            If IsNothing(Com.Connection) = False Then
                da.SelectCommand = Com
                da.Fill(DsRcpt, "Hdr")
            End If
            ' Details covers every OLR stock line of the company and is not narrowed by strFilter.
            ' Its rows relate to Hdr through the docid column. The aliases a, b and c are the
            ' reason, standard and unit codes.
            strSQlstring = " select Product.code,cast(Product.ProductID as varchar(50)) as ProductID,cast(stock.ProductArID as varchar(50)) as ProductArID, Product.Name ,ArNumber,cast(stock.DocumentID as varchar(50)) as 'docid',a.Name as 'nm',INQuantity, b.name as 'Pharma', c.name 'uom',cast(stock.ReasonId as varchar(50)) as ReasonId, " & _
                            "Stock.IsPosted ,cast(Stock.StockID as varchar(50)) as StockID From stock " & _
                            "Inner Join  document on document.DocumentID = stock.DocumentID  " & _
                            "Inner Join Product on product.ProductID = stock.ProductID  " & _
                            "left outer Join ProductAr on ProductAr.ProductArID = stock.ProductArID  " & _
                            "left Outer JOIN Code a on a.CodeID = stock.ReasonID  " & _
                            "left Outer JOIN Code b on b.CodeID = ProductAr.StandardID  " & _
                            "left Outer JOIN Code c on c.CodeID = Product.unitID  " & _
                            "Where document.documenttype = 'OLR' And document.CompanyID = @CompanyID"
            ' The parameter list is not cleared, so the @CompanyID value added for Hdr is reused
            ' by this query.
            With Com
                .CommandType = CommandType.Text
                .CommandText = strSQlstring
                .Connection = sqlconn
            End With
            If IsNothing(Com.Connection) = False Then
                da.SelectCommand = Com
                da.Fill(DsRcpt, "Details")
            End If
            ' The DataSet is returned with both tables; the locals are then released.
            OpenOLRM = DsRcpt
            DsRcpt = Nothing
            da = Nothing
            Com = Nothing
        Catch ex As Exception
            DsRcpt = Nothing
            da = Nothing
            Com = Nothing
            ExceptionObj = ex
        End Try
        If sqlconn.State = ConnectionState.Open Then
            sqlconn.Close()
        End If
        sqlconn = Nothing
        objdataaccess = Nothing
        If ExceptionObj IsNot Nothing Then
            Throw New ApplicationException(ExceptionObj.Message & vbNewLine & TypeName(Me) & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Function
    ''' <summary>
    ''' Saves one new OLR document. It uses row 0 of the "Document" and "Hdr" tables and every row
    ''' of "Details", all written in one transaction. On a normal finish it returns "Doc No:
    ''' &lt;number&gt; Inserted Successfully". It returns "Insufficient Data for Insertion" after
    ''' rolling back when the OLRM code or an AR check fails. Any exception is rethrown wrapped
    ''' after rollback.
    ''' </summary>
    Function InsertData(ByVal DsInsert As DataSet, ByVal gstrUSerID As String) As String
        Dim DsArNo As New DataSet
        Dim strsqlstring As String
        Dim originalDocID As Integer
        Dim sqlconn As SqlConnection
        Dim intRow As Integer
        Dim objdataaccess As New DataBaseAccessSystem
        Dim objMisc As New dsMiscelleanous
        Dim arnoicd As String
        Dim rsCode As SqlDataReader = Nothing
        Dim da As New SqlDataAdapter()
        Dim Com As New SqlCommand()
        Dim detid As String
        Dim ardatsid As String
        Dim arnono As String
        Dim ardatdno As String
        Dim strTypeID As String
        Dim ardatidd As String
        Dim ArNoCD As String


        ' The connection must already be open, because BeginTransaction fails on a closed
        ' connection.
        sqlconn = objdataaccess.dbConnection
        Dim strDocumentID As String
        Dim tran As SqlTransaction

        ' Every command below sets Transaction to this tran, because SqlClient rejects commands on
        ' a connection with a pending transaction unless they are enlisted in it.
        tran = sqlconn.BeginTransaction(IsolationLevel.ReadCommitted)

        Dim ExceptionObj As Exception = Nothing
        Try
            ' New ids are generated through the same connection and transaction, so generating
            ' them cannot run outside the open transaction.
            strDocumentID = objMisc.GetNewID(sqlconn, tran)

            ' The number returned here is stored as DocumentNumber and reported in the success
            ' message. It is built from the company, location, type "OLR", year and DocumentDate.
            originalDocID = objMisc.Get_Doc_ID(sqlconn, tran, DsInsert.Tables("Document").Rows(0).Item("CompanyID"), DsInsert.Tables("Document").Rows(0).Item("LocationID"), "OLR", DsInsert.Tables("Document").Rows(0).Item("YearID"), DsInsert.Tables("Document").Rows(0).Item("DocumentDate"), "", "", "")

            strsqlstring = ""
            ' The 17 columns listed here must stay in the same order as the 17 values appended
            ' below.
            strsqlstring = " INSERT INTO Document(" & _
                    "[DocumentID], " & _
                    "[CompanyID], " & _
                    "[LocationID], " & _
                    "[LOBID],  " & _
                    "[YearID], " & _
                    "[DocumentType], " & _
                    "[BookID], " & _
                    "[DocumentDate], " & _
                    "[DocumentNumber], " & _
                    "[DueDate], " & _
                    "[ReconcilationDate], " & _
                    "[CurrencyID], " & _
                    "[ExchangeRate], " & _
                    "[Remarks]," & _
                    "[Preparedby], " & _
                    "[PreparedDate]," & _
                    "[CreatedBy]" & _
                    ") VALUES("
            strsqlstring = strsqlstring & "  '" & strDocumentID & "'"
            ' For each of these four fields a blank value writes the literal Null, and the
            ' matching parameter is still added but then goes unused.
            strsqlstring = strsqlstring & ",  " & IIf(Trim(DsInsert.Tables("Document").Rows(0).Item("CompanyID")) <> "", "@CompanyID", "Null")
            strsqlstring = strsqlstring & ",  " & IIf(Trim(DsInsert.Tables("Document").Rows(0).Item("LocationID")) <> "", "@LocationID", "Null")
            strsqlstring = strsqlstring & ",  " & IIf(Trim(DsInsert.Tables("Document").Rows(0).Item("LobID")) <> "", "@LobID", "Null")
            strsqlstring = strsqlstring & ",  " & IIf(Trim(DsInsert.Tables("Document").Rows(0).Item("YearID")) <> "", "@YearID", "Null")
            ' This writes the fixed type 'OLR' followed by Null for BookID.
            strsqlstring = strsqlstring & ",  '" & "OLR" & "', Null"
            ' DocumentDate is taken from LoginDate, not from the DocumentDate column used for
            ' numbering, and is written as an MM/dd/yyyy literal.
            strsqlstring = strsqlstring & ", ' " & CDate(DsInsert.Tables("Document").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") & "'"
            strsqlstring = strsqlstring & ",  '" & originalDocID & "'"
            ' These values fill DueDate and ReconcilationDate with Null, then CurrencyID with a
            ' fixed id, ExchangeRate with 1 and Remarks with a single space.
            strsqlstring = strsqlstring & ",  Null, Null, '{6D4D986C-D338-11D5-B30E-0050BA899FDD}', 1 ,' '"
            strsqlstring = strsqlstring & ",  " & IIf(Trim(DsInsert.Tables("Document").Rows(0).Item("UserName")) <> "", "@UserName", "Null")
            ' PreparedDate uses the same LoginDate as DocumentDate.
            strsqlstring = strsqlstring & ", '" & CDate(DsInsert.Tables("Document").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") & "'"
            strsqlstring = strsqlstring & ",  @CreatedBy"
            strsqlstring = strsqlstring & ")"
            With Com
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strsqlstring
                .Transaction = tran
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", Trim(DsInsert.Tables("Document").Rows(0).Item("CompanyID")))
                .Parameters.AddWithValue("@LocationID", Trim(DsInsert.Tables("Document").Rows(0).Item("LocationID")))
                .Parameters.AddWithValue("@LobID", Trim(DsInsert.Tables("Document").Rows(0).Item("LobID")))
                .Parameters.AddWithValue("@YearID", Trim(DsInsert.Tables("Document").Rows(0).Item("YearID")))
                .Parameters.AddWithValue("@UserName", Trim(DsInsert.Tables("Document").Rows(0).Item("UserName")))
                .Parameters.AddWithValue("@CreatedBy", gstrUSerID & "")
                .ExecuteNonQuery()
            End With

            ' Com still carries tran from the previous With block, which is required here. The
            ' leftover insert parameters stay attached but this text does not use them.
            strsqlstring = " Select cast(CodeID as varchar(50))as CodeID from Code Where Code = 'OLRM'"
            With Com
                .CommandType = CommandType.Text
                .CommandText = strsqlstring
                .Connection = sqlconn
                rsCode = Com.ExecuteReader(CommandBehavior.Default)
            End With
            ' Only the first matching row is read, so if several codes equal 'OLRM' the first one
            ' returned supplies TypeID.
            If rsCode.HasRows Then
                While rsCode.Read
                    strTypeID = rsCode("CodeID")
                    Exit While
                End While
            Else
                ' The reader is closed before Rollback, since no other command may run on the
                ' connection while a reader is open.
                rsCode.Close()
                InsertData = "Insufficient Data for Insertion"
                tran.Rollback()
                ' Exit Try jumps past the Catch block to the connection cleanup. No exception is
                ' raised, so the caller gets the message string.
                Exit Try
            End If
            ' The reader must be closed before the next command runs on this connection.
            rsCode.Close()

            detid = objMisc.GetNewID(sqlconn, tran)

            strsqlstring = ""
            ' This writes one production-document row linking the new document to the OLRM type,
            ' the store, plant, product, production order and reference document, with status
            ' 'NEW'.
            strsqlstring += " INSERT INTO ProductionDocument([ProductionDocumentID], "
            strsqlstring = strsqlstring & " [DocumentID], "
            strsqlstring = strsqlstring & " [TypeID], "
            strsqlstring = strsqlstring & " [ToStoreID], "
            strsqlstring = strsqlstring & " [PlantID], "
            strsqlstring = strsqlstring & " [ProductID], "
            strsqlstring = strsqlstring & " [ProductionOrderID] ,[Status],[RefID]) VALUES("
            strsqlstring = strsqlstring & "  '" & detid & "'"
            strsqlstring = strsqlstring & ", '" & strDocumentID & "'"
            strsqlstring = strsqlstring & ", '" & strTypeID & "'"
            strsqlstring = strsqlstring & ",  @ToStoreID"
            strsqlstring = strsqlstring & ",  @PlantID"
            strsqlstring = strsqlstring & ",  @ProductID"
            strsqlstring = strsqlstring & ",  @ProductionOrderID"
            strsqlstring = strsqlstring & ",  'NEW'"
            strsqlstring = strsqlstring & ",  @RefID"
            strsqlstring = strsqlstring & ")"

            With Com
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strsqlstring
                .Transaction = tran
                .Parameters.Clear()
                ' Appending "" turns Nothing into an empty string, so each parameter always has a
                ' value.
                .Parameters.AddWithValue("@ToStoreID", DsInsert.Tables("Hdr").Rows(0).Item("StoreID") & "")
                .Parameters.AddWithValue("@PlantID", DsInsert.Tables("Hdr").Rows(0).Item("PlantID") & "")
                .Parameters.AddWithValue("@ProductID", DsInsert.Tables("Hdr").Rows(0).Item("ProductID") & "")
                .Parameters.AddWithValue("@ProductionOrderID", DsInsert.Tables("Hdr").Rows(0).Item("ProductionOrderID") & "")
                .Parameters.AddWithValue("@RefID", DsInsert.Tables("Hdr").Rows(0).Item("RefDocID") & "")
                .ExecuteNonQuery()
            End With

            arnoicd = "Select cast(AccountID as varchar(50))as AccountID From Location Where LocationID = '" & DsInsert.Tables("Document").Rows(0).Item("LocationID") & "'"
            ' Each detail row becomes one Stock row. A ProductAr row is also inserted first when
            ' the AR is not yet known for this store.
            If DsInsert.Tables("Details").Rows.Count > 0 Then
                For intRow = 0 To DsInsert.Tables("Details").Rows.Count - 1
                    ' A row is processed only when both ARID and ItemID are non-blank. Rows
                    ' lacking either are skipped silently and do not stop the save.
                    If Len(Trim(DsInsert.Tables("Details").Rows(intRow).Item("ARID"))) > 0 And Len(Trim(DsInsert.Tables("Details").Rows(intRow).Item("ItemID"))) > 0 Then
                        ' The check matches location, product, Hdr store and AR number. It returns
                        ' an existing ProductArID, "False" when none matches, or "" when an input
                        ' is blank.
                        ArNoCD = Check_Exists_AR_No(sqlconn, tran, DsInsert.Tables("Document").Rows(0).Item("LocationID"), Trim(DsInsert.Tables("Details").Rows(intRow).Item("ItemID")), Trim(DsInsert.Tables("Details").Rows(intRow).Item("PharmaID")), Trim(DsInsert.Tables("Hdr").Rows(0).Item("StoreID")), Trim(DsInsert.Tables("Details").Rows(intRow).Item("ARNo")))
                        ' A blank result aborts the whole document: rows already inserted in this
                        ' transaction are rolled back and the message is returned without an
                        ' exception.
                        If Trim(ArNoCD) = "" Then
                            InsertData = "Insufficient Data for Insertion"
                            tran.Rollback()
                            Exit Try
                        End If
                        ' "False" means this AR number has no row for this store yet, so a new
                        ' ProductAr row is built before the stock line.
                        If LCase(Trim(ArNoCD)) = "false" Then
                            ' This lookup ignores StoreID. An AR already recorded at another store
                            ' of the same location supplies its dates, batch, manufacturer, GRN
                            ' and supplier to the new row.
                            ardatdno = "Select [ArDate], [ApprovedDate], [ExpiryDate], "
                            ardatdno = ardatdno + " [BatchNo],[MfgDate],Cast(ManufacturerID as Varchar(50)) as ManufacturerID,Cast(GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(SupplierID as Varchar(50)) as SupplierID "
                            ardatdno = ardatdno & " From ProductAR Where LocationID=@LocationID"
                            ardatdno = ardatdno & " And ProductID=@ProductID "
                            ardatdno = ardatdno & " And ARNumber=@ARNumber"
                            With Com
                                .CommandType = CommandType.Text
                                .CommandText = ardatdno
                                .Connection = sqlconn
                                .Transaction = tran
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@LocationID", Trim(DsInsert.Tables("Document").Rows(0).Item("LocationID")))
                                .Parameters.AddWithValue("@ProductID", Trim(DsInsert.Tables("Details").Rows(intRow).Item("ItemID")))
                                .Parameters.AddWithValue("@ARNumber", Trim(DsInsert.Tables("Details").Rows(intRow).Item("ARNo")))
                            End With
                            ' Fill appends to an existing table, so without this Clear a later
                            ' detail row could pick up row 0 left over from an earlier AR.
                            If Not IsNothing(DsArNo.Tables("ArDate")) Then
                                DsArNo.Tables("ArDate").Clear()
                            End If
                            If IsNothing(Com.Connection) = False Then
                                da.SelectCommand = Com
                                da.Fill(DsArNo, "ArDate")
                            End If
                            ' The new id is kept in ardatsid because the Stock insert below uses
                            ' it as ProductArID.
                            ardatsid = objMisc.GetNewID(sqlconn, tran)
                            ' The 21 columns listed here must match the values appended below,
                            ' with exactly eight values between ArNumber and LandedRate.
                            ardatidd = " INSERT INTO [ProductAr] ([ProductArID], [LocationID], [ProductID], [StandardID],"
                            ardatidd = ardatidd + " [StoreID], [ArNumber], [ArDate], [ApprovedDate], [ExpiryDate],[BatchNo],[MfgDate],[ManufacturerID],[GRNDocumentID],[SupplierID], [LandedRate],"
                            ardatidd = ardatidd + " [ApprovedQty], [SamplingQty], [AllocatedQty], [WipQty], [ReserveQty], [Status])" + " VALUES ('" + ardatsid + " ', @LocationID,"
                            ardatidd = ardatidd & " @ProductID,"
                            ' A blank PharmaID writes NULL for StandardID. The @StandardID
                            ' parameter is still added later but unused in that case.
                            If Trim(DsInsert.Tables("Details").Rows(intRow).Item("PharmaID")) = "" Then
                                ardatidd = ardatidd & " NULL,"
                            Else
                                ardatidd = ardatidd & " @StandardID,"
                            End If
                            ardatidd = ardatidd & " @StoreID,"
                            ardatidd = ardatidd & " @ARNumber"
                            ' When a copy source exists, each of the eight copied fields is
                            ' written as a literal. A DBNull value or one equal to
                            ' gConstMinimumDate becomes Null.
                            If Not IsNothing(DsArNo.Tables("ArDate")) Then
                                If DsArNo.Tables("ArDate").Rows.Count > 0 Then
                                    If Not IsDBNull(DsArNo.Tables("ArDate").Rows(0).Item("ArDate")) Then
                                        ' Dates are compared as dates and written as MM/dd/yyyy
                                        ' literals, so a stored minimum date is not copied as a
                                        ' real date.
                                        If Not CDate(Trim(DsArNo.Tables("ArDate").Rows(0).Item("ArDate"))) = gConstMinimumDate Then
                                            ardatidd = ardatidd + ", '" + CDate(DsArNo.Tables("ArDate").Rows(0).Item("ArDate")).ToString("MM/dd/yyyy") + "' "
                                        Else
                                            ardatidd = ardatidd + ", Null "
                                        End If
                                    Else
                                        ardatidd = ardatidd + ", Null "
                                    End If
                                    If Not IsDBNull(DsArNo.Tables("ArDate").Rows(0).Item("ApprovedDate")) Then
                                        If Not CDate(Trim(DsArNo.Tables("ArDate").Rows(0).Item("ApprovedDate"))) = gConstMinimumDate Then
                                            ardatidd = ardatidd + ", '" + CDate(DsArNo.Tables("ArDate").Rows(0).Item("ApprovedDate")).ToString("MM/dd/yyyy") + "' "
                                        Else
                                            ardatidd = ardatidd + ", Null "
                                        End If
                                    Else
                                        ardatidd = ardatidd + ", Null "
                                    End If
                                    If Not IsDBNull(DsArNo.Tables("ArDate").Rows(0).Item("ExpiryDate")) Then
                                        If Not CDate(Trim(DsArNo.Tables("ArDate").Rows(0).Item("ExpiryDate"))) = gConstMinimumDate Then
                                            ardatidd = ardatidd + ", '" + CDate(DsArNo.Tables("ArDate").Rows(0).Item("ExpiryDate")).ToString("MM/dd/yyyy") + "' "
                                        Else
                                            ardatidd = ardatidd + ", Null "
                                        End If
                                    Else
                                        ardatidd = ardatidd + ", Null "
                                    End If
                                    If Not IsDBNull(DsArNo.Tables("ArDate").Rows(0).Item("BatchNo")) Then
                                        ' String fields such as BatchNo and the ids are trimmed,
                                        ' and an empty result is written as Null instead of ''.
                                        If Not Trim(DsArNo.Tables("ArDate").Rows(0).Item("BatchNo")) = "" Then
                                            ardatidd = ardatidd + ", '" + Trim(DsArNo.Tables("ArDate").Rows(0).Item("BatchNo")) + "' "
                                        Else
                                            ardatidd = ardatidd + ", Null "
                                        End If
                                    Else
                                        ardatidd = ardatidd + ", Null "
                                    End If
                                    If Not IsDBNull(DsArNo.Tables("ArDate").Rows(0).Item("MfgDate")) Then
                                        If Not CDate(Trim(DsArNo.Tables("ArDate").Rows(0).Item("MfgDate"))) = gConstMinimumDate Then
                                            ardatidd = ardatidd + ", '" + CDate(DsArNo.Tables("ArDate").Rows(0).Item("MfgDate")).ToString("MM/dd/yyyy") + "' "
                                        Else
                                            ardatidd = ardatidd + ", Null "
                                        End If
                                    Else
                                        ardatidd = ardatidd + ", Null "
                                    End If
                                    If Not IsDBNull(DsArNo.Tables("ArDate").Rows(0).Item("ManufacturerID")) Then
                                        If Not Trim(DsArNo.Tables("ArDate").Rows(0).Item("ManufacturerID")) = "" Then
                                            ardatidd = ardatidd + ", '" + Trim(DsArNo.Tables("ArDate").Rows(0).Item("ManufacturerID")) + "' "
                                        Else
                                            ardatidd = ardatidd + ", Null "
                                        End If
                                    Else
                                        ardatidd = ardatidd + ", Null "
                                    End If
                                    If Not IsDBNull(DsArNo.Tables("ArDate").Rows(0).Item("GRNDocumentID")) Then
                                        If Not Trim(DsArNo.Tables("ArDate").Rows(0).Item("GRNDocumentID")) = "" Then
                                            ardatidd = ardatidd + ", '" + Trim(DsArNo.Tables("ArDate").Rows(0).Item("GRNDocumentID")) + "' "
                                        Else
                                            ardatidd = ardatidd + ", Null "
                                        End If
                                    Else
                                        ardatidd = ardatidd + ", Null "
                                    End If
                                    If Not IsDBNull(DsArNo.Tables("ArDate").Rows(0).Item("SupplierID")) Then
                                        If Not Trim(DsArNo.Tables("ArDate").Rows(0).Item("SupplierID")) = "" Then
                                            ardatidd = ardatidd + ", '" + Trim(DsArNo.Tables("ArDate").Rows(0).Item("SupplierID")) + "' "
                                        Else
                                            ardatidd = ardatidd + ", Null "
                                        End If
                                    Else
                                        ardatidd = ardatidd + ", Null "
                                    End If
                                Else
                                    ' With no copy source, ArDate, ApprovedDate and ExpiryDate all
                                    ' get LoginDate, and the other five get null, which still
                                    ' supplies eight values.
                                    ardatidd = ardatidd + ", '" + CDate(DsInsert.Tables("Document").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") + "',"
                                    ardatidd = ardatidd + " '" + CDate(DsInsert.Tables("Document").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") + "',"
                                    ardatidd = ardatidd + " '" + CDate(DsInsert.Tables("Document").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") + "'"
                                    ardatidd = ardatidd & " ,null,null,null,null,null "
                                End If
                            End If
                            ' Val reads the leading number of the text. For example "12.50" gives
                            ' 12.5 and an empty string gives 0.
                            ardatidd = ardatidd + ", " & Val(Trim(DsInsert.Tables("Details").Rows(intRow).Item("LandedRate"))) & ","
                            ' ApprovedQty, SamplingQty, AllocatedQty, WipQty and ReserveQty all
                            ' start at 0, and the status starts at 'New'.
                            ardatidd = ardatidd & " 0,"
                            ardatidd = ardatidd & " 0,"
                            ardatidd = ardatidd & " 0,"
                            ardatidd = ardatidd & " 0,"
                            ardatidd = ardatidd & " 0,"
                            ardatidd = ardatidd & " 'New'"
                            ardatidd = ardatidd & ")"
                            ' The parameters are re-added because the ArDate lookup above replaced
                            ' the command and its parameter list.
                            With Com
                                .Connection = sqlconn
                                .CommandType = CommandType.Text
                                .CommandText = ardatidd
                                .Transaction = tran
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@LocationID", Trim(DsInsert.Tables("Document").Rows(0).Item("LocationID")))
                                .Parameters.AddWithValue("@ProductID", Trim(DsInsert.Tables("Details").Rows(intRow).Item("ItemID")))
                                .Parameters.AddWithValue("@StandardID", Trim(DsInsert.Tables("Details").Rows(intRow).Item("PharmaID")))
                                .Parameters.AddWithValue("@StoreID", Trim(DsInsert.Tables("Hdr").Rows(0).Item("StoreID")))
                                .Parameters.AddWithValue("@ARNumber", Trim(DsInsert.Tables("Details").Rows(intRow).Item("ARNo")))
                                .ExecuteNonQuery()
                            End With
                        End If
                        ' Each processed detail row becomes one Stock row with a new id, all tied
                        ' to the new document.
                        arnono = objMisc.GetNewID(sqlconn, tran)
                        strsqlstring = ""
                        strsqlstring += " INSERT INTO Stock(" & _
                                    "[StockID], " & _
                                    "[DocumentID], " & _
                                    "[ProductID]," & _
                                    "[ProductArID]," & _
                                    "[StandardID] ," & _
                                    "[Batch], " & _
                                    "[StoreID], " & _
                                    "[AccountID], " & _
                                    "[InQuantity], " & _
                                    "[OutQuantity], " & _
                                    "[Source], " & _
                                    "[Cost], " & _
                                    "[ReasonID], " & _
                                    "[Status], " & _
                                    "[IsPosted]" & _
                                     ") VALUES("
                        strsqlstring = strsqlstring & "  '" & arnono & "'"
                        strsqlstring = strsqlstring & ",  '" & strDocumentID & "'"
                        strsqlstring = strsqlstring & ",  " & IIf(Trim(DsInsert.Tables("Details").Rows(intRow).Item("ItemID")) <> "", "@ProductID", "Null")
                        ' ProductArID is either the id just inserted or the existing id returned
                        ' by the check. The blank case already left the loop, so exactly one
                        ' branch applies.
                        If LCase(Trim(ArNoCD)) = "false" Then
                            strsqlstring = strsqlstring + ",'" & ardatsid & "'"
                        ElseIf LCase(Trim(ArNoCD)) <> "false" And Not Trim(ArNoCD) = "" Then
                            strsqlstring = strsqlstring + ",  '" & ArNoCD & "'"
                        End If
                        ' A blank PharmaID writes Null for StandardID, matching the ProductAr
                        ' handling above.
                        strsqlstring = strsqlstring & ",  " & IIf(Trim(DsInsert.Tables("Details").Rows(intRow).Item("PharmaID")) <> "", "@StandardID", "Null")
                        strsqlstring = strsqlstring & ",  @Batch"
                        strsqlstring = strsqlstring & ",  @StoreID"
                        strsqlstring = strsqlstring & ", @AccountID"
                        ' The quantity goes into InQuantity through Val, so "25" becomes 25 and
                        ' non-numeric text becomes 0. OutQuantity is always 0.
                        strsqlstring = strsqlstring & ",  " & Val(DsInsert.Tables("Details").Rows(intRow).Item("Qty"))
                        strsqlstring = strsqlstring & ",  0"
                        ' Source is the fixed 'J', Cost repeats the landed rate, and a blank
                        ' ReasonID becomes Null.
                        strsqlstring = strsqlstring & ", 'J' "
                        strsqlstring = strsqlstring & ",  " & Val(DsInsert.Tables("Details").Rows(intRow).Item("LandedRate"))
                        strsqlstring = strsqlstring & ",  " & IIf(Trim(DsInsert.Tables("Details").Rows(intRow).Item("ReasonID")) <> "", "@ReasonID", "Null")
                        ' The line starts unposted, with Status 'NEW' and IsPosted 0.
                        strsqlstring = strsqlstring & ", 'NEW' "
                        strsqlstring = strsqlstring & ",  0"
                        strsqlstring = strsqlstring + " )"
                        With Com
                            .Connection = sqlconn
                            .CommandType = CommandType.Text
                            .CommandText = strsqlstring
                            .Transaction = tran
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ProductID", DsInsert.Tables("Details").Rows(intRow).Item("ItemID") & "")
                            .Parameters.AddWithValue("@StandardID", DsInsert.Tables("Details").Rows(intRow).Item("PharmaID") & "")
                            .Parameters.AddWithValue("@Batch", DsInsert.Tables("Hdr").Rows(0).Item("BatchNo") & "")
                            .Parameters.AddWithValue("@StoreID", DsInsert.Tables("Hdr").Rows(0).Item("StoreID") & "")
                            ' AccountID receives the document's LocationID value.
                            .Parameters.AddWithValue("@AccountID", DsInsert.Tables("Document").Rows(0).Item("LocationID") & "")
                            .Parameters.AddWithValue("@ReasonID", DsInsert.Tables("Details").Rows(intRow).Item("ReasonID") & "")
                            .ExecuteNonQuery()
                        End With
                    End If
                Next
            End If
            ' The commit happens only after every detail row is written, so a failure or Exit Try
            ' on any row leaves nothing saved.
            tran.Commit()
            ' The success message shows the number from Get_Doc_ID, not the GUID stored as
            ' DocumentID.
            InsertData = "Doc No: " & originalDocID & " Inserted Successfully"

        Catch ex As Exception
            ' This message is assigned but the method then rethrows, so the caller receives the
            ' ApplicationException rather than this string.
            InsertData = "ERROR : " & ex.Message
            ' Rolling back undoes the Document, ProductionDocument, ProductAr and Stock rows
            ' written so far.
            tran.Rollback()
            Com = Nothing
            ' An open reader would block the connection, so it is closed here if the failure came
            ' while it was open.
            If rsCode IsNot Nothing Then
                rsCode.Close()
            End If
            ExceptionObj = ex
        End Try
        ' The connection is closed here on every path: commit, early rollback or exception.
        If sqlconn.State = ConnectionState.Open Then
            sqlconn.Close()
        End If
        sqlconn = Nothing
        objdataaccess = Nothing
        If ExceptionObj IsNot Nothing Then
            Throw New ApplicationException(ExceptionObj.Message & vbNewLine & TypeName(Me) & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing

    End Function
    ''' <summary>
    ''' Classifies an AR for one location, product, store and AR number. It returns the matching
    ''' ProductArID, "False" when no row matches, or "" when a required input is blank or the stored
    ''' id is null. It runs on the caller's connection and transaction and never closes them.
    ''' </summary>
    Function Check_Exists_AR_No(ByVal ObjConn As SqlConnection, _
                                ByVal sqltrans As SqlTransaction, _
                                ByVal f_LocationID As String, _
                                ByVal f_ProductID As String, _
                                ByVal f_StandardID As String, _
                                ByVal f_StoreID As String, _
                                ByVal f_ARNumber As String) As String
        Dim sqlstr As String
        Dim objMisc As New dsMiscelleanous
        Dim rstRecdAr As SqlDataReader = Nothing
        Dim cmdinsert As New SqlCommand
        Dim ExceptionObj As Exception = Nothing

        Try
            ' Location, product, store and AR number are required, and any blank one gives "". The
            ' standard id is not part of this check or of the query.
            If Len(Trim(f_LocationID)) = 0 Or _
              Len(Trim(f_ProductID)) = 0 Or _
              Len(Trim(f_StoreID)) = 0 Or _
              Len(Trim(f_ARNumber)) = 0 Then
                ' Exit Try skips the query, so an empty string is returned without touching the
                ' database.
                Check_Exists_AR_No = ""
                Exit Try
            End If

            ' StoreID is part of the match, so the same AR number at another store of the location
            ' counts as not existing here.
            sqlstr = "Select cast(ProductArID as varchar(50)) as ProductArID From ProductAR Where LocationID=@LocationID" & _
                     " And ProductID=@ProductID"

            sqlstr = sqlstr & "  And  StoreID=@StoreID" & _
                     " And ArNumber=@ArNumber"

            With cmdinsert
                .CommandType = CommandType.Text
                .CommandText = sqlstr
                .Connection = ObjConn
                ' Because it runs inside the caller's transaction, it sees ProductAr rows inserted
                ' earlier in the same save. For example, two detail rows with the same AR number
                ' produce one ProductAr: the first gets "False" and inserts, and the second gets
                ' that new id.
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", Trim(f_LocationID))
                .Parameters.AddWithValue("@ProductID", Trim(f_ProductID))
                .Parameters.AddWithValue("@StoreID", Trim(f_StoreID))
                .Parameters.AddWithValue("@ArNumber", Trim(f_ARNumber))
                rstRecdAr = cmdinsert.ExecuteReader(CommandBehavior.Default)
            End With

            ' Only the first matching row is used when several ProductAr rows share these four
            ' values.
            If rstRecdAr.HasRows Then
                While rstRecdAr.Read
                    Check_Exists_AR_No = IIf(IsDBNull(rstRecdAr.Item("ProductArID")), "", rstRecdAr.Item("ProductArID"))
                    Exit While
                End While
            Else
                ' The literal "False" is the no-match signal, and InsertData compares it
                ' case-insensitively after trimming.
                Check_Exists_AR_No = "False"
            End If
            ' The reader is closed before returning, since the caller runs its next command on the
            ' same connection.
            rstRecdAr.Close()
        Catch ex As Exception
            cmdinsert = Nothing
            If rstRecdAr IsNot Nothing Then
                rstRecdAr.Close()
            End If
            ExceptionObj = ex
        End Try

        If ExceptionObj IsNot Nothing Then
            Throw New ApplicationException(ExceptionObj.Message & vbNewLine & TypeName(Me) & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing

    End Function
End Class
