Imports System.Data.SqlClient
Public Class dsOAR

    ''' <summary>
    ''' Fixed CodeTypeID that FillReason uses to pick reason codes. It is pasted into the SQL text
    ''' as a quoted literal, not passed as a parameter.
    ''' </summary>
    Private Const StrReaTypeID As String = "{C013FA3B-3FA9-11D6-B3AE-0050BA899FDD}"
    ''' <summary>
    ''' Returns a DataSet with two tables, FromStore and ToStore, that hold the stores of one
    ''' location. A store goes into ToStore when its TYPE equals the fixed type value and into
    ''' FromStore when it differs. A store whose TYPE is NULL matches neither SQL test, so it
    ''' appears in neither table.
    ''' </summary>
    Public Function FillStore(ByVal StrLocID As String) As DataSet
        '*************************************
        'Purpose    :Used to Get details of Store regarding Product Adjustment
        'Created on : 06-Jun-2007
        '*************************************
        Dim DsStore As New DataSet
        ' Holds any caught exception until the connection has been closed, so the error can be
        ' rethrown afterwards without skipping cleanup.
        Dim ErrMsg As Exception = Nothing
        Dim DbCon As SqlConnection
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim Dba As New DataBaseAccessSystem
        ' One connection serves both fills and is closed at the end only if it is still open.
        DbCon = Dba.dbConnection
        Try
            Dim StrSql As String

            ' Added once and kept on the same command object, so both queries below bind
            ' @LocationID from this one parameter. If() turns Nothing into "" so the parameter
            ' always has a value.
            cmd.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))

            'Sql for From Store Part
            StrSql = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Store.Name as StoreName,"
            StrSql = StrSql & "Store.Code as StoreCode From Store Where Store.LocationID=@LocationID"
            ' This <> test and the = test in the second query split the location's stores into the
            ' two tables.
            StrSql = StrSql & " And TYPE<> 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD'"
            StrSql = StrSql & " Order By Store.Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = DbCon
            End With
            ' The connection was just assigned, so this check only skips the fill when
            ' dbConnection returned Nothing.
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                ' SqlDataAdapter.Fill opens a closed connection and closes it again itself, so the
                ' explicit Close below matters only when the connection was already open.
                da.Fill(DsStore, "FromStore")
            End If

            'Sql for To Store Part
            StrSql = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Store.Name as StoreName,"
            StrSql = StrSql & "Store.Code as StoreCode From Store Where Store.LocationID=@LocationID"
            StrSql = StrSql & " And TYPE= 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD'"
            StrSql = StrSql & " Order By Store.Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = DbCon
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(DsStore, "ToStore")
            End If
            ' The function name holds the result, so clearing the locals afterwards does not
            ' affect the DataSet that is returned.
            FillStore = DsStore
            DsStore = Nothing
            da = Nothing
            cmd = Nothing
        Catch Exp As Exception
            ' On failure the return value is never assigned, and the exception is only recorded
            ' here so the shared cleanup below still runs.
            DsStore = Nothing
            da = Nothing
            cmd = Nothing
            ErrMsg = Exp
        End Try
        ' Runs after the Try block on both the success and failure paths, because the Catch
        ' swallows the exception.
        If DbCon.State = ConnectionState.Open Then
            DbCon.Close()
        End If
        DbCon = Nothing
        Dba = Nothing
        If Not (ErrMsg Is Nothing) Then
            ' Rethrows as an ApplicationException whose message is the original text, a line
            ' break, the class name, a colon and the name of the method that raised it. The
            ' original exception is not attached as InnerException, so its type and stack trace
            ' are lost.
            Throw New ApplicationException(ErrMsg.Message & ControlChars.CrLf & TypeName(Me) & ":" & ErrMsg.TargetSite.Name)
        End If
        ErrMsg = Nothing
        Return FillStore
    End Function


    ''' <summary>
    ''' Returns two tables for one location and store. Product has one row per product that has at
    ''' least one approved lot with a positive balance, plus its unit code. AR lists each lot of the
    ''' store with a positive balance, with no status filter, ordered by ArNumber. The two tables
    ''' can be related through the ProductID column.
    ''' </summary>
    Public Function FillProductNAR(ByVal StrLocID As String, ByVal StrStoreID As String) As DataSet
        '*************************************
        'Purpose    :Used to Get details of Order Quantity,BalanceQty and other Product details
        'Created on : 07-Jun-2007
        '*************************************
        Dim DsDetails As New DataSet
        Dim ErrMsg As Exception = Nothing
        Dim DbCon As SqlConnection
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim StrSql As String
        Dim Dba As New DataBaseAccessSystem
        DbCon = Dba.dbConnection

        Try
            ' Both parameters are added once and shared by the Product and AR queries, because the
            ' same command object runs both.
            cmd.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            cmd.Parameters.AddWithValue("@StoreID", If(StrStoreID, ""))

            ' DISTINCT collapses the rows for a product that has several lots into one. TOP 100
            ' PERCENT places no limit on the row count.
            StrSql = "SELECT DISTINCT TOP 100 PERCENT "
            StrSql = StrSql & " Cast(ProductAr.LocationID as Varchar(50)) as LocationID, Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            StrSql = StrSql & "Cast(ProductAr.StoreID as Varchar(50)) as StoreID, Product.Code as ProductCode, Product.Name as ProductName, "
            ' The inner join to Code through Product.UnitID drops any product whose UnitID has no
            ' matching code row.
            StrSql = StrSql & "Code.Code AS UOM FROM Product INNER JOIN ProductAr ON Product.ProductID = ProductAr.ProductID INNER JOIN Code ON Product.UnitID = Code.CodeID "

            StrSql = StrSql & " WHERE (ProductAr.LocationID = @LocationID) AND (ProductAr.StoreID = @StoreID) AND (ProductAr.Status = 'Approved') AND (ProductAr.BalanceQty > 0) ORDER BY Product.Name "
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = DbCon
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(DsDetails, "Product")
            End If


            'Sql for AR Details Part
            StrSql = "SELECT Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,Cast(ProductAr.StandardID as Varchar(50)) as StandardID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            ' LandedRate and ArNumber are unqualified, so they resolve to ProductAr, the only
            ' table in this query. TotBalance is the remaining balance of each lot.
            StrSql = StrSql & " LandedRate,ProductAr.BalanceQty AS TotBalance, ArNumber FROM ProductAr WHERE StoreID = @StoreID AND ProductAr.LocationID = @LocationID "
            StrSql = StrSql & " AND ProductAr.BalanceQty > 0"
            StrSql = StrSql & " Order By ProductAr.ArNumber "
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = DbCon
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                ' This fill goes into the same DataSet as the Product table, so the caller
                ' receives both tables from one call.
                da.Fill(DsDetails, "AR")
            End If

            FillProductNAR = DsDetails
            DsDetails = Nothing
            da = Nothing
            cmd = Nothing
        Catch Exp As Exception
            DsDetails = Nothing
            da = Nothing
            cmd = Nothing
            ErrMsg = Exp
        End Try
        If DbCon.State = ConnectionState.Open Then
            DbCon.Close()
        End If
        DbCon = Nothing
        Dba = Nothing
        If Not (ErrMsg Is Nothing) Then
            Throw New ApplicationException(ErrMsg.Message & ControlChars.CrLf & TypeName(Me) & ":" & ErrMsg.TargetSite.Name)
        End If
        ErrMsg = Nothing
        Return FillProductNAR
    End Function

    ''' <summary>
    ''' Returns a Reason table listing the code rows whose CodeTypeID equals StrReaTypeID, ordered
    ''' by name. It takes no input and binds no parameters.
    ''' </summary>
    Public Function FillReason() As DataSet
        '*************************************
        'Purpose    :Used to Get details of Reason regarding Product Adjustment
        'Created on : 06-Jun-2007
        '*************************************
        Dim DsReason As New DataSet
        Dim DbCon As SqlConnection
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ErrMsg As Exception = Nothing
        Dim StrSql As String
        Dim Dba As New DataBaseAccessSystem
        DbCon = Dba.dbConnection

        Try
            StrSql = "Select Cast(Code.CodeID as Varchar(50)) as ReasonID,Code.Name as ReasonName,Code.Code as ReasonCode"
            ' The constant is quoted directly into the SQL, so the query has no parameters.
            StrSql = StrSql & " From Code Where Code.CodeTypeID='" & StrReaTypeID & "'"
            StrSql = StrSql & " Order By Name"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = DbCon
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(DsReason, "Reason")
            End If


            FillReason = DsReason
            DsReason = Nothing
            da = Nothing
            cmd = Nothing
        Catch Exp As Exception
            DsReason = Nothing
            da = Nothing
            cmd = Nothing
            ErrMsg = Exp
        End Try
        If DbCon.State = ConnectionState.Open Then
            DbCon.Close()
        End If
        DbCon = Nothing
        Dba = Nothing
        If Not (ErrMsg Is Nothing) Then
            Throw New ApplicationException(ErrMsg.Message & ControlChars.CrLf & TypeName(Me) & ":" & ErrMsg.TargetSite.Name)
        End If
        ErrMsg = Nothing
        Return FillReason
    End Function

    ''' <summary>
    ''' Loads saved documents of type 'OAR' into one Document table. Each Stock row of a document
    ''' becomes one result row, joined to the document's from-store and to-store, the reason, the
    ''' lot, the product and the unit. The caller's StrFilter is appended as raw SQL after AND.
    ''' </summary>
    Public Function OpenData(ByVal StrFilter As String) As DataSet
        '*************************************
        'Purpose    :To Open an existing Document based on Filter Condition Passed
        'Created on : 07/Jun/2007
        '*************************************
        Dim DsOpen As New DataSet
        Dim ErrMsg As Exception = Nothing
        Dim DbCon As SqlConnection
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim Dba As New DataBaseAccessSystem
        ' Strsql is built up by concatenation, and the optional filter is added at the end.
        Dim Strsql As String
        DbCon = Dba.dbConnection

        Try

            Strsql = "SELECT Cast(Document.DocumentID as Varchar(50)) as DocumentID, Document.DocumentNumber,Document.DocumentDate, Cast(ProductionDocument.FromStoreID as Varchar(50)) as FromStoreID,"
            Strsql = Strsql & "Cast(ProductionDocument.ToStoreID as Varchar(50)) as ToStoreID,Store.Code AS FromStoreCode, Store.Name AS FromStoreName, Store_1.Code AS ToStoreCode, Store_1.Name AS ToStoreName,"
            Strsql = Strsql & "Code.Name AS ReasonName, Code.CodeID as ReasonID,ProductAr.ArNumber, Stock.OutQuantity, Code_1.Code AS UOM, Product.Code AS ProductCode,"
            Strsql = Strsql & "Product.Name AS ProductName, Document.Remarks, Cast(Stock.StockID as Varchar(50)) as StockID, Cast(Stock.ProductID as Varchar(50)) as ProductID,"
            Strsql = Strsql & " Store.Type FROM Document INNER JOIN ProductionDocument ON Document.DocumentID = ProductionDocument.DocumentID "
            Strsql = Strsql & " INNER JOIN Stock ON Document.DocumentID = Stock.DocumentID INNER JOIN Store ON ProductionDocument.FromStoreID = Store.StoreID "
            ' Store is joined twice and Code is joined twice. Store is the from-store and Store_1
            ' the to-store, while Code is the reason and Code_1 the product unit; a filter must
            ' use these aliases.
            Strsql = Strsql & " INNER JOIN Store Store_1 ON ProductionDocument.ToStoreID = Store_1.StoreID INNER JOIN Code ON Stock.ReasonID = Code.CodeID INNER JOIN "
            Strsql = Strsql & " ProductAr ON Stock.ProductArID = ProductAr.ProductArID INNER JOIN Product ON Stock.ProductID = Product.ProductID INNER JOIN Code Code_1 ON Product.UnitID = Code_1.CodeID "
            ' InsertData writes two Stock rows per document: an inbound row with OutQuantity 0 and
            ' an outbound row carrying the quantity. OutQuantity <> 0 keeps only the outbound row,
            ' so each saved line appears once.
            Strsql = Strsql & " WHERE (Document.DocumentType = 'OAR') AND (Store.Type <> 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD') AND (Stock.OutQuantity <> 0) "
            ' StrFilter must be a complete SQL predicate written against the aliases above, for
            ' example "Document.DocumentNumber = 12". Trim of Nothing gives "", so a Nothing
            ' filter is skipped.
            If Not Trim(StrFilter) = "" Then
                Strsql = Strsql & " And " & StrFilter
            End If
            ' Strsql always holds the SELECT built above, so this test always passes and newest
            ' document numbers come first.
            If Not (Trim(Strsql) = "") Then
                Strsql = Strsql & " Order By Document.DocumentNumber Desc"
            End If

            With cmd
                .CommandType = CommandType.Text
                .CommandText = Strsql
                .Connection = DbCon
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                ' A document with no matching rows still yields an empty Document table rather
                ' than a missing one.
                da.Fill(DsOpen, "Document")
            End If

            OpenData = DsOpen
            DsOpen = Nothing
            da = Nothing
            cmd = Nothing
        Catch Exp As Exception
            DsOpen = Nothing
            da = Nothing
            cmd = Nothing
            ErrMsg = Exp
        End Try
        If DbCon.State = ConnectionState.Open Then
            DbCon.Close()
        End If
        DbCon = Nothing
        Dba = Nothing
        If Not (ErrMsg Is Nothing) Then
            Throw New ApplicationException(ErrMsg.Message & ControlChars.CrLf & TypeName(Me) & ":" & ErrMsg.TargetSite.Name)
        End If
        ErrMsg = Nothing
        Return OpenData
    End Function

    ''' <summary>
    ''' Saves one document inside a single transaction. It gets a document number and new IDs from
    ''' dsMiscelleanous and inserts the Document and ProductionDocument rows. It makes sure the
    ''' to-store has a lot with the chosen ArNumber, copying it from the from-store lot when
    ''' missing. Finally it writes an inbound Stock row for the to-store and an outbound row for the
    ''' from-store. Only row 0 of the Document and Product tables is read.
    ''' </summary>
    Public Function InsertData(ByVal DsDetails As DataSet) As String
        '*************************************
        'Purpose    :Used to insert new Details regarding Product Adjustment
        'Created on : 06-Jun-2007
        '*************************************

        Dim DecDocID As Double
        Dim StrDocID As String = ""
        Dim StrPDM As String = ""
        Dim StrSql As String = ""
        Dim StrStkID As String = ""
        Dim DbCon As SqlConnection
        Dim Dba As New DataBaseAccessSystem
        Dim DsStore As New DataSet
        ' Dg receives DbCon and DbTran on every call, so its number and ID lookups run on the same
        ' connection and transaction as the inserts.
        Dim Dg As New dsMiscelleanous
        Dim da As New SqlDataAdapter
        DbCon = Dba.dbConnection
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        ' BeginTransaction needs an open connection, so dbConnection must hand back an opened
        ' connection here. Every command below must carry DbTran to run on this connection.
        Dim DbTran As SqlTransaction = DbCon.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim ErrMsg As Exception = Nothing
        ' Stays "" if no code 'OAR' exists, and then "" is written as the ProductionDocument
        ' TypeID.
        Dim StrReaId As String = ""
        Try
            ' With no Document rows, nothing is inserted, the empty transaction is still
            ' committed, and the message reports document number 0.
            If DsDetails.Tables("Document").Rows.Count > 0 Then
                ' Row 0 supplies company, location, type, year and date for the number lookup. The
                ' last three arguments are passed as empty strings.
                DecDocID = Dg.Get_Doc_ID(DbCon, DbTran, CStr(DsDetails.Tables("Document").Rows(0).Item("CompanyID")), CStr(DsDetails.Tables("Document").Rows(0).Item("LocationID")), CStr(DsDetails.Tables("Document").Rows(0).Item("DocumentType")), CStr(DsDetails.Tables("Document").Rows(0).Item("YearID")), CDate(DsDetails.Tables("Document").Rows(0).Item("DocumentDate")), "", "", "")
                ' CInt rounds to the nearest whole number, with halves going to the even number,
                ' and the result is stored back so the number prints without a fraction. For
                ' example 12.5 becomes 12.
                DecDocID = CInt(DecDocID)
                ' This ID becomes the DocumentID and is reused as the foreign key in
                ' ProductionDocument and in both Stock rows.
                StrDocID = Dg.GetNewID(DbCon, DbTran)
                ' Clears any parameters before this document's own values are added, so the
                ' command carries only what the Document insert needs.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CompanyID", Convert.ToString(DsDetails.Tables("Document").Rows(0).Item("CompanyID")))
                cmd.Parameters.AddWithValue("@LocationID", Convert.ToString(DsDetails.Tables("Document").Rows(0).Item("LocationID")))
                cmd.Parameters.AddWithValue("@LOBID", Convert.ToString(DsDetails.Tables("Document").Rows(0).Item("LOBID")))
                cmd.Parameters.AddWithValue("@YearID", Convert.ToString(DsDetails.Tables("Document").Rows(0).Item("YearID")))
                cmd.Parameters.AddWithValue("@DocumentType", Convert.ToString(DsDetails.Tables("Document").Rows(0).Item("DocumentType")))
                cmd.Parameters.AddWithValue("@CurrencyID", Convert.ToString(DsDetails.Tables("Document").Rows(0).Item("CurrencyID")))
                StrPDM = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
                StrPDM = StrPDM & " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
                StrPDM = StrPDM & " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
                StrPDM = StrPDM & " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
                ' DocumentID is inlined as a quoted literal, while the remaining identifying
                ' columns are bound as parameters.
                StrPDM = "" & StrPDM & " '" & StrDocID & "', @CompanyID, @LocationID, @LOBID, @YearID, @DocumentType,"
                StrPDM = StrPDM & " NULL, "
                ' The date is sent as an MM/dd/yyyy literal, so SQL Server parses it under its own
                ' date-format setting. DecDocID fills DocumentNumber as a number and
                ' UserDocumentNumber as quoted text.
                StrPDM = StrPDM & " '" & CDate(DsDetails.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy") & "'," & DecDocID & ","
                StrPDM = StrPDM & " '" & DecDocID & "', "
                StrPDM = StrPDM & " NULL, "
                StrPDM = StrPDM & " NULL, "
                StrPDM = StrPDM & " @CurrencyID, "
                ' A blank ExchangeRate writes NULL, and the same rule applies to Remarks on the
                ' next line. Trim receives the raw item, so a DBNull in either column fails the
                ' string conversion and rolls the save back.
                StrPDM = StrPDM & " " & IIf(Not Trim(DsDetails.Tables("Document").Rows(0).Item("ExchangeRate")) = "", "@ExchangeRate", "NULL")
                StrPDM = StrPDM & ", " & IIf(Not Trim(DsDetails.Tables("Document").Rows(0).Item("Remarks")) = "", "@Remarks", "NULL") & ""
                ' Both parameters are always added, even when the SQL uses NULL instead, because
                ' the command text ignores a parameter it does not reference.
                cmd.Parameters.AddWithValue("@ExchangeRate", Trim(DsDetails.Tables("Document").Rows(0).Item("ExchangeRate")))
                cmd.Parameters.AddWithValue("@Remarks", Trim(DsDetails.Tables("Document").Rows(0).Item("Remarks")))
                ' The four NULLs fill ReferenceID, IsRecurring, Preparedby and PreparedDate, so
                ' the 19 values line up with the 19 listed columns.
                StrPDM = StrPDM & " ,NULL,NULL,NULL,NULL "
                StrPDM = StrPDM & " ) "
                With cmd
                    .Connection = DbCon
                    .CommandType = CommandType.Text
                    .CommandText = StrPDM
                    .Transaction = DbTran
                    .ExecuteNonQuery()
                End With
                ' Reuses cmd, which still holds DbTran from the insert above. The Document
                ' parameters remain attached but are not referenced by this query.
                StrSql = "Select Cast(Code.CodeID as Varchar(50)) as CodeID from Code Where Code = 'OAR'"
                cmd.CommandText = StrSql
                dr = cmd.ExecuteReader(CommandBehavior.Default)
                ' Only the first matching code row is used.
                While dr.Read
                    StrReaId = CStr(dr("CodeID"))
                    Exit While
                End While
                ' The reader must be closed before the same connection can run the next command.
                dr.Close()
                Dim StrProdDocId As String
                StrProdDocId = Dg.GetNewID(DbCon, DbTran)
                cmd.Parameters.Clear()
                ' ParamValue passes DBNull through as SQL NULL and sends every other value as a
                ' string.
                cmd.Parameters.AddWithValue("@FromStoreID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("FromStoreID")))
                cmd.Parameters.AddWithValue("@ToStoreID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("ToStoreID")))
                cmd.Parameters.AddWithValue("@ProductID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("ProductID")))
                StrPDM = " INSERT INTO ProductionDocument([ProductionDocumentID], [DocumentID], [TypeID], [FromStoreID], [ToStoreID], [PlantID], [ProductID], [ProductionOrderID] ,[Status]) VALUES("
                StrPDM = StrPDM & "  '" & StrProdDocId & "'"
                StrPDM = StrPDM & ", '" & StrDocID & "'"
                StrPDM = StrPDM & ", '" & StrReaId & "'"
                StrPDM = StrPDM & ",  @FromStoreID"
                StrPDM = StrPDM & ",  @ToStoreID"
                StrPDM = StrPDM & ",  Null "
                StrPDM = StrPDM & ",  @ProductID"
                StrPDM = StrPDM & ",  Null "
                StrPDM = StrPDM & ",  'Updated'"
                StrPDM = StrPDM & ")"
                With cmd
                    .Connection = DbCon
                    .CommandType = CommandType.Text
                    .CommandText = StrPDM
                    .Transaction = DbTran
                    .ExecuteNonQuery()
                End With
                Dim StrArID As String = ""


                ' Looks for a lot in the to-store with the same location, product and ArNumber,
                ' where ArNumber is taken from the ArNo column of the Product row.
                StrSql = "Select Cast(ProductAr.ProductArId as Varchar(50)) as ProductArId,Cast(ProductAr.LocationID as Varchar(50)) as LocationID,"
                StrSql = StrSql & "Cast(ProductAr.ProductID as Varchar(50)) as ProductID,Cast(ProductAr.StandardID as Varchar(50)) as StandardID,"
                StrSql = StrSql & "Cast(ProductAr.StoreID as Varchar(50)) as StoreID,ArNumber,ArDate,ApprovedDate,LandedRate,ExpiryDate,"
                StrSql = StrSql & "BalanceQty,Status,BatchNo,MfgDate,Cast(ProductAr.ManufacturerID as Varchar(50)) as ManufacturerID,"
                StrSql = StrSql & "Cast(ProductAr.GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(ProductAr.SupplierID as Varchar(50)) as SupplierID"
                StrSql = StrSql & " From ProductAr Where LocationID=@LocationID And "
                StrSql = StrSql & " StoreID= @StoreID And ProductID= @ProductID"
                StrSql = StrSql & " And ArNumber=@ArNumber"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@LocationID", Convert.ToString(DsDetails.Tables("Document").Rows(0).Item("LocationID")))
                cmd.Parameters.AddWithValue("@StoreID", Convert.ToString(DsDetails.Tables("Product").Rows(0).Item("ToStoreID")))
                cmd.Parameters.AddWithValue("@ProductID", Convert.ToString(DsDetails.Tables("Product").Rows(0).Item("ProductID")))
                cmd.Parameters.AddWithValue("@ArNumber", Convert.ToString(DsDetails.Tables("Product").Rows(0).Item("ArNo")))
                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = StrSql
                    ' Transaction is not set again here, but cmd still carries DbTran from the
                    ' ProductionDocument insert, so this read runs inside the transaction.
                    .Connection = DbCon
                End With
                If Not IsNothing(cmd.Connection) Then
                    da.SelectCommand = cmd
                    da.Fill(DsStore, "ToStore")
                End If
                ' No matching lot exists in the to-store, so the same ArNumber is looked up in the
                ' from-store to serve as a template.
                If DsStore.Tables("ToStore").Rows.Count = 0 Then
                    StrSql = "Select Cast(ProductAr.ProductArId as Varchar(50)) as ProductArId,Cast(ProductAr.LocationID as Varchar(50)) as LocationID,"
                    StrSql = StrSql & "Cast(ProductAr.ProductID as Varchar(50)) as ProductID,Cast(ProductAr.StandardID as Varchar(50)) as StandardID,"
                    StrSql = StrSql & "Cast(ProductAr.StoreID as Varchar(50)) as StoreID,ArNumber,ArDate,ApprovedDate,LandedRate,ExpiryDate,"
                    StrSql = StrSql & "BalanceQty,Status,BatchNo,MfgDate,Cast(ProductAr.ManufacturerID as Varchar(50)) as ManufacturerID,"
                    StrSql = StrSql & "Cast(ProductAr.GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(ProductAr.SupplierID as Varchar(50)) as SupplierID"
                    StrSql = StrSql & " From ProductAr Where LocationID=@LocationID And "
                    StrSql = StrSql & " StoreID= @StoreID And ProductID= @ProductID"
                    StrSql = StrSql & " And ArNumber=@ArNumber"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@LocationID", Convert.ToString(DsDetails.Tables("Document").Rows(0).Item("LocationID")))
                    cmd.Parameters.AddWithValue("@StoreID", Convert.ToString(DsDetails.Tables("Product").Rows(0).Item("FromStoreID")))
                    cmd.Parameters.AddWithValue("@ProductID", Convert.ToString(DsDetails.Tables("Product").Rows(0).Item("ProductID")))
                    cmd.Parameters.AddWithValue("@ArNumber", Convert.ToString(DsDetails.Tables("Product").Rows(0).Item("ArNo")))
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Connection = DbCon
                    End With
                    If Not IsNothing(cmd.Connection) Then
                        da.SelectCommand = cmd
                        da.Fill(DsStore, "FromStore")
                    End If
                    ' If the from-store has no such lot either, StrArID stays "" and the inbound
                    ' Stock row below stores '' as its ProductARID.
                    If DsStore.Tables("FromStore").Rows.Count > 0 Then
                        StrArID = Dg.GetNewID(DbCon, DbTran)
                        ' Inside this block, .Item reads the from-store lot, while location,
                        ' product and store come from the document being saved.
                        With DsStore.Tables("FromStore").Rows(0)
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@LocationID", Convert.ToString(DsDetails.Tables("Document").Rows(0).Item("LocationID")))
                            cmd.Parameters.AddWithValue("@ProductID", Convert.ToString(DsDetails.Tables("Product").Rows(0).Item("ProductID")))
                            cmd.Parameters.AddWithValue("@StandardID", ParamValue(.Item("StandardID")))
                            ' The copy is placed in the to-store, and every other descriptive
                            ' field is taken from the source lot.
                            cmd.Parameters.AddWithValue("@StoreID", Convert.ToString(DsDetails.Tables("Product").Rows(0).Item("ToStoreID")))
                            cmd.Parameters.AddWithValue("@ArNumber", ParamValue(.Item("ArNumber")))
                            cmd.Parameters.AddWithValue("@BatchNo", ParamValue(.Item("BatchNo")))
                            cmd.Parameters.AddWithValue("@ManufacturerID", ParamValue(.Item("ManufacturerID")))
                            cmd.Parameters.AddWithValue("@GRNDocumentID", ParamValue(.Item("GRNDocumentID")))
                            cmd.Parameters.AddWithValue("@SupplierID", ParamValue(.Item("SupplierID")))
                            StrSql = "INSERT INTO PRODUCTAR (ProductArID,LocationID,ProductID,StandardID,StoreID,ArNumber,ArDate,ApprovedDate,ApprovedQty,LandedRate,ExpiryDate,SamplingQty,AllocatedQty,WIPQty,ReserveQty,Status,BatchNo,MfgDate,ManufacturerID,GRNDocumentID,SupplierID)"
                            StrSql = StrSql & " Values('" & StrArID & "', @LocationID, @ProductID"

                            If Not IsDBNull(.Item("StandardID")) Then
                                StrSql = StrSql & ", @StandardID"
                            Else
                                StrSql = StrSql & ", NULL"
                            End If

                            StrSql = StrSql & ", @StoreID"
                            StrSql = StrSql & ",  @ArNumber"
                            ' The three lot dates, ArDate, ApprovedDate and ExpiryDate, go in as
                            ' MM/dd/yyyy literals, or NULL when the source value is DBNull.
                            StrSql = StrSql & ",  " & If(Not IsDBNull(DsStore.Tables("FromStore").Rows(0).Item("ArDate")), "'" & CDate(DsStore.Tables("FromStore").Rows(0).Item("ArDate")).ToString("MM/dd/yyyy") & "'", "NULL") & ""
                            If Not IsDBNull(.Item("ApprovedDate")) Then
                                StrSql = StrSql & ",  '" & CDate(.Item("ApprovedDate")).ToString("MM/dd/yyyy") & "'"
                            Else
                                StrSql = StrSql & ", NULL"
                            End If

                            ' ApprovedQty starts at 0. LandedRate is copied as literal text, or 0
                            ' when the source has none.
                            StrSql = StrSql & ", 0,"
                            StrSql = StrSql & "  " & IIf(Not IsDBNull(DsStore.Tables("FromStore").Rows(0).Item("LandedRate")), "" & DsStore.Tables("FromStore").Rows(0).Item("LandedRate") & "", "0") & ""
                            If Not IsDBNull(DsStore.Tables("FromStore").Rows(0).Item("ExpiryDate")) Then
                                StrSql = StrSql & ",  '" & CDate(DsStore.Tables("FromStore").Rows(0).Item("ExpiryDate")).ToString("MM/dd/yyyy") & "'"
                            Else
                                StrSql = StrSql & ",NULL"
                            End If
                            ' SamplingQty, AllocatedQty, WIPQty and ReserveQty start at 0 and the
                            ' new lot is 'Approved'. BalanceQty is not among the inserted columns.
                            StrSql = StrSql & ",0, 0, 0, 0, 'Approved'"
                            StrSql = StrSql & ",  @BatchNo"
                            StrSql = StrSql & ",  " & If(Not IsDBNull(DsStore.Tables("FromStore").Rows(0).Item("MfgDate")), "'" & CDate(DsStore.Tables("FromStore").Rows(0).Item("MfgDate")).ToString("MM/dd/yyyy") & "'", "NULL") & ""
                            StrSql = StrSql & ",  @ManufacturerID"
                            StrSql = StrSql & ",  @GRNDocumentID"
                            StrSql = StrSql & ",  @SupplierID"
                            StrSql = StrSql & ")"
                        End With
                        With cmd
                            .Connection = DbCon
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = DbTran
                            .ExecuteNonQuery()
                        End With
                    End If
                Else
                    ' The to-store already has this lot, so the new Stock row points at its
                    ' existing ProductArID.
                    StrArID = IIf(Not Trim(DsStore.Tables("ToStore").Rows(0).Item("ProductArID")) = "", "" & DsStore.Tables("ToStore").Rows(0).Item("ProductArID") & "", "NULL")
                End If

                ' Inbound row for the to-store: InQuantity is the quantity, OutQuantity is 0, and
                ' ProductARID is the to-store lot found or created above.
                StrStkID = Dg.GetNewID(DbCon, DbTran)
                StrPDM = "INSERT INTO Stock (StockID,DocumentID,ProductID,ProductARID,StandardID,StoreID,AccountID,InQuantity,OutQuantity,Source,Cost,ReasonID,Status,isPosted)"
                StrPDM = StrPDM & " Values('" & StrStkID & "','" & StrDocID & "',"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ProductID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("ProductID")))
                cmd.Parameters.AddWithValue("@StandardID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("StandardID")))
                cmd.Parameters.AddWithValue("@StoreID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("ToStoreID")))
                ' AccountID is filled with the document's LocationID.
                cmd.Parameters.AddWithValue("@AccountID", ParamValue(DsDetails.Tables("Document").Rows(0).Item("LocationID")))
                cmd.Parameters.AddWithValue("@ReasonID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("ReasonID")))
                StrPDM = "" & StrPDM & "" & "@ProductID"
                StrPDM = StrPDM & ",'" & StrArID & "',"
                If Not IsDBNull(DsDetails.Tables("Product").Rows(0).Item("StandardID")) Then
                    ' StandardID is written as NULL when it is DBNull or an empty string, and
                    ' bound as @StandardID otherwise.
                    StrPDM = StrPDM & IIf(DsDetails.Tables("Product").Rows(0).Item("StandardID") <> "", "@StandardID", "NULL") & ""
                Else
                    StrPDM = StrPDM & "NULL"
                End If
                StrPDM = StrPDM & "," & "" & "@StoreID"
                StrPDM = StrPDM & ",  " & "@AccountID"
                ' Invariant culture keeps a '.' decimal separator in the SQL text, so a quantity
                ' of 2.5 is written as 2.5 under any regional setting.
                StrPDM = StrPDM & "," & CDbl(DsDetails.Tables("Product").Rows(0).Item("Quantity")).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",0,"
                StrPDM = StrPDM & " 'O'  ,"
                ' Cost is LandedRate times Quantity through GetStkCost, so a rate of 12.5 and a
                ' quantity of 4 give 50. Val reads the leading number from each value.
                StrPDM = StrPDM & "" & GetStkCost(Val(DsDetails.Tables("Product").Rows(0).Item("LandedRate")), (Val(DsDetails.Tables("Product").Rows(0).Item("Quantity")))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                StrPDM = StrPDM & "  " & "@ReasonID"
                StrPDM = StrPDM & ", 'Updated',"
                StrPDM = StrPDM & "1 )"
                With cmd
                    .Connection = DbCon
                    .CommandType = CommandType.Text
                    .CommandText = StrPDM
                    .Transaction = DbTran
                    .ExecuteNonQuery()
                End With

                ' Outbound row for the from-store: InQuantity is 0 and OutQuantity is the
                ' quantity. It references the source lot by the ArID column of the Product row,
                ' and its cost equals the inbound row's cost.
                StrStkID = Dg.GetNewID(DbCon, DbTran)
                StrPDM = "INSERT INTO Stock (StockID,DocumentID,ProductID,ProductARID,StandardID,StoreID,AccountID,InQuantity,OutQuantity,Source,Cost,ReasonID,Status,isPosted)"
                StrPDM = StrPDM & " Values('" & StrStkID & "','" & StrDocID & "',"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ProductID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("ProductID")))
                cmd.Parameters.AddWithValue("@ProductArID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("ArID")))
                cmd.Parameters.AddWithValue("@StandardID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("StandardID")))
                cmd.Parameters.AddWithValue("@StoreID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("FromStoreID")))
                cmd.Parameters.AddWithValue("@AccountID", ParamValue(DsDetails.Tables("Document").Rows(0).Item("LocationID")))
                cmd.Parameters.AddWithValue("@ReasonID", ParamValue(DsDetails.Tables("Product").Rows(0).Item("ReasonID")))
                StrPDM = "" & StrPDM & "" & "@ProductID"
                StrPDM = StrPDM & "," & "" & "@ProductArID"
                If Not IsDBNull(DsDetails.Tables("Product").Rows(0).Item("StandardID")) Then
                    StrPDM = StrPDM & "," & IIf(DsDetails.Tables("Product").Rows(0).Item("StandardID") <> "", "@StandardID", "NULL") & ""
                Else
                    StrPDM = StrPDM & ", NULL"
                End If
                StrPDM = StrPDM & "," & "" & "@StoreID"
                StrPDM = StrPDM & ",  " & "@AccountID"
                StrPDM = StrPDM & ",0," & CDbl(DsDetails.Tables("Product").Rows(0).Item("Quantity")).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                StrPDM = StrPDM & " 'O'  ,"
                StrPDM = StrPDM & "" & GetStkCost(Val(DsDetails.Tables("Product").Rows(0).Item("LandedRate")), (Val(DsDetails.Tables("Product").Rows(0).Item("Quantity")))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                StrPDM = StrPDM & " " & "@ReasonID"
                StrPDM = StrPDM & ", 'Updated',"
                StrPDM = StrPDM & "1 )"
                With cmd
                    .Connection = DbCon
                    .CommandType = CommandType.Text
                    .CommandText = StrPDM
                    .Transaction = DbTran
                    .ExecuteNonQuery()
                End With
            End If
            ' Commits only after every insert has succeeded, so the document, the production row,
            ' any new lot and both stock rows are saved together.
            DbTran.Commit()
            ' For document number 12 the result is "Document No.  12 Inserted Successfully".
            InsertData = "Document No.  " & DecDocID & " Inserted Successfully"
            DsStore = Nothing
            dr = Nothing
            da = Nothing
            Dg = Nothing
            DbTran = Nothing
            cmd = Nothing
        Catch Exp As Exception
            ' This text is not what the caller sees on failure, because ErrMsg is set below and
            ' the method then throws.
            InsertData = "ERROR : " & Exp.Message
            ' Undoes every statement issued through DbTran, including the inserts made before the
            ' failing step.
            DbTran.Rollback()
            DsStore = Nothing
            dr = Nothing
            da = Nothing
            Dg = Nothing
            DbTran = Nothing
            cmd = Nothing
            ErrMsg = Exp
        End Try

        If DbCon.State = ConnectionState.Open Then
            DbCon.Close()
        End If
        DbCon = Nothing
        Dba = Nothing
        If Not (ErrMsg Is Nothing) Then
            Throw New ApplicationException(ErrMsg.Message & ControlChars.CrLf & TypeName(Me) & ":" & ErrMsg.TargetSite.Name)
        End If
        ErrMsg = Nothing
        Return InsertData
    End Function

    ''' <summary>
    ''' Stock cost is rate times quantity, with no rounding; for example 3 and 7 give 21.
    ''' </summary>
    Private Function GetStkCost(ByVal tLRate As Double, ByVal tQty As Double) As Double
        GetStkCost = (tLRate * tQty)
    End Function

    ''' <summary>
    ''' Prepares a value for AddWithValue: DBNull stays DBNull so SQL receives NULL, and every other
    ''' value is sent as its string form. Convert.ToString turns Nothing into "".
    ''' </summary>
    Private Shared Function ParamValue(ByVal Value As Object) As Object
        If IsDBNull(Value) Then Return DBNull.Value
        Return Convert.ToString(Value)
    End Function
End Class
