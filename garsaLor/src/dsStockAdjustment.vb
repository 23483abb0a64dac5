Imports System.Data.SqlClient

''' <summary>
''' Data access for stock adjustment documents. Each public method gets its own connection from
''' DataBaseAccessSystem.dbConnection and runs its queries. It closes the connection only if it is
''' still open. Any failure is rethrown as an ApplicationException after that cleanup, so callers
''' never receive a partial DataSet.
''' </summary>
Public Class dsStockAdjustment
    ''' <summary>
    ''' Holds the same CodeTypeID value that appears as a literal filter in FillProNReaNAR's product
    ''' query, where unit codes are joined to products.
    ''' </summary>
    Private Const StrUnitTypeID As String = "6D16B89E-0A36-11D6-B36B-0050BA899FDD"
    ''' <summary>
    ''' CodeTypeID whose Code rows FillProNReaNAR lists in its "Reason" table.
    ''' </summary>
    Private Const StrReaTypeID As String = "C013FA3B-3FA9-11D6-B3AE-0050BA899FDD"
    ''' <summary>
    ''' Returns a DataSet with one "Store" table: stores at the given location whose location row
    ''' belongs to the given company, ordered by name.
    ''' </summary>
    Public Function FillStore(ByVal StrLocID As String, ByVal StrComID As String) As DataSet
        Dim DsTemp As New DataSet
        Dim objException As Exception = Nothing
        Dim ODa As New SqlDataAdapter
        Dim OCmd As New SqlCommand
        Dim DB As New DataBaseAccessSystem
        Dim OCon As SqlConnection = DB.dbConnection

        Try
            ' Casting GUID keys to varchar(50) makes the DataSet columns strings, so callers can
            ' compare and store them as text.
            Dim StrSQL As String = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Store.Name as StoreName,"
            StrSQL += "Store.Code as StoreCode From Store Inner Join ComLocmstr ON"
            StrSQL += " Store.LocationID=ComLocmstr.LocationID Where Store.LocationID=@LocID And"
            StrSQL += " ComLocmstr.CompanyID=@ComID Order By Store.Name"

            With OCmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = OCon
                ' If(x, "") swaps a Nothing argument for an empty string, because AddWithValue
                ' cannot send a Nothing value as a parameter.
                .Parameters.AddWithValue("@LocID", If(StrLocID, ""))
                .Parameters.AddWithValue("@ComID", If(StrComID, ""))
            End With

            ' SqlDataAdapter.Fill opens a closed connection and closes it again afterwards, but
            ' leaves an already open one open. The close after the Try block covers that second
            ' case.
            If Not IsNothing(OCmd.Connection) Then
                ODa.SelectCommand = OCmd
                ODa.Fill(DsTemp, "Store")
            End If
            ' The return value is set before the local is cleared. Setting DsTemp to Nothing only
            ' drops the local reference, not the returned DataSet.
            FillStore = DsTemp
            DsTemp = Nothing
            ODa = Nothing
            OCmd = Nothing
        Catch Ex As Exception
            'if Error Occured Return the Error
            DsTemp = Nothing
            ODa = Nothing
            OCmd = Nothing
            ' The exception is kept rather than thrown here, so the connection cleanup below runs
            ' before the error leaves the method.
            objException = Ex
        End Try
        If OCon.State = ConnectionState.Open Then OCon.Close()
        OCon = Nothing
        DB = Nothing
        If Not objException Is Nothing Then
            ' The new exception carries only the original message plus a line
            ' "dsStockAdjustment:<method name>" taken from TargetSite. The original exception is
            ' not attached as InnerException.
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Fills three tables into one DataSet on one connection: "Product", "Reason" and "AR". The
    ''' same command and adapter are reused, with only CommandText replaced between fills.
    ''' </summary>
    Public Function FillProNReaNAR() As DataSet
        Dim DsTemp As New DataSet
        Dim objException As Exception = Nothing
        Dim ODa As New SqlDataAdapter
        Dim OCmd As New SqlCommand
        Dim DB As New DataBaseAccessSystem
        Dim OCon As SqlConnection = DB.dbConnection

        Try
            ' Lists products whose unit code belongs to the unit code type and that have both
            ' Stock rows and ProductAr rows in the same store. Group By collapses the many Stock
            ' rows per product and store into one row. A product held in two stores therefore
            ' appears twice, and SStoreID and PStoreID are always equal because of the Where
            ' condition.
            Dim StrSQL As String = "Select Cast(Product.ProductID as Varchar(50)) as ProductID,Product.Code as ProductCode,"
            StrSQL += "Product.Name as ProductName,Code.Name as UOM,Cast(Store.StoreID as Varchar(50)) as SStoreID,Cast(ProductAr.StoreID as Varchar(50)) as PStoreID From Product INNER JOIN Code ON"
            StrSQL += " Product.UnitID=Code.CodeID INNER JOIN CodeType ON Code.CodeTypeID=CodeType.CodeTypeID"
            StrSQL += " INNER JOIN Stock ON Product.ProductID=Stock.ProductID INNER JOIN Store ON"
            StrSQL += " Store.StoreID=Stock.StoreID INNER JOIN ProductAr ON Product.ProductID=ProductAr.ProductID"
            StrSQL += " Where CodeType.CodeTypeID ='6D16B89E-0A36-11D6-B36B-0050BA899FDD' and Store.StoreID=ProductAr.StoreID Group By Product.ProductID,Product.Code,"
            StrSQL += "Product.Name,Code.Name,Store.StoreID,ProductAr.StoreID Order By Product.Name"

            With OCmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = OCon
            End With

            If Not IsNothing(OCmd.Connection) Then
                ODa.SelectCommand = OCmd
                ODa.Fill(DsTemp, "Product")
            End If

            ' Reason list: every Code row of the reason code type, ordered by name, with the ID
            ' returned as text.
            StrSQL = "Select Cast(Code.CodeID as Varchar(50)) as ReasonID,Code.Name as ReasonName,Code.Code as ReasonCode"
            StrSQL += " From Code Where Code.CodeTypeID='" & StrReaTypeID & "'"
            StrSQL += " Order By Name"

            With OCmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = OCon
            End With

            If Not IsNothing(OCmd.Connection) Then
                ODa.SelectCommand = OCmd
                ODa.Fill(DsTemp, "Reason")
            End If

            ' Lists every AR with BalanceQty above zero, in all stores and for all products, so
            ' callers must match on the ProductID and StoreID columns. The left join keeps ARs
            ' without a StandardID, with Name and CodeID returned as NULL.
            StrSQL = "Select Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            StrSQL += "ProductAr.ArNumber, Code.Name,"
            StrSQL += "Cast(Code.CodeID as Varchar(50)) as CodeID,ProductAr.LandedRate,ProductAr.BalanceQty,"
            StrSQL += "ProductAr.ApprovedQty,Cast(ProductAr.StoreID as Varchar(50)) as StoreID From ProductAr Left Outer Join Code ON"
            StrSQL += " ProductAr.StandardID = Code.CodeID Where ProductAr.BalanceQty > 0 Order By ArNumber"

            With OCmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = OCon
            End With

            If Not IsNothing(OCmd.Connection) Then
                ODa.SelectCommand = OCmd
                ODa.Fill(DsTemp, "AR")
            End If

            FillProNReaNAR = DsTemp
            DsTemp = Nothing
            ODa = Nothing
            OCmd = Nothing
        Catch Ex As Exception
            'if Error Occured Return the Error
            DsTemp = Nothing
            ODa = Nothing
            OCmd = Nothing
            objException = Ex
        End Try
        If OCon.State = ConnectionState.Open Then OCon.Close()
        OCon = Nothing
        DB = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Loads stock adjustment documents (DocumentType 'SAQ') into "Document" and their line rows
    ''' into "Product". StrFilter is appended after "And" as SQL text exactly as given, so it must
    ''' be a condition written against the table names used in this query.
    ''' </summary>
    Public Function OpenSam(ByVal StrFilter As String) As DataSet
        Dim DsTemp As New DataSet
        Dim objException As Exception = Nothing
        Dim OCon As SqlConnection
        Dim DB As DataBaseAccessSystem
        Dim ODa As New SqlDataAdapter
        Dim OCmd As New SqlCommand

        DB = New DataBaseAccessSystem
        OCon = DB.dbConnection()

        Try
            Dim StrSQL As String
            StrSQL = "Select Cast(Document.DocumentID as Varchar(50)) as DocumentID,Document.DocumentNumber,"
            StrSQL += "Document.DocumentDate,Store.Code as Code,Plant.Code as Plant,ProductionOrder.BatchNo,"
            StrSQL += "ProductionDocument.Status, Cast(ProductionDocument.PlantID as Varchar(50)) as PlantID,Cast(ProductionDocument.FromStoreID as Varchar(50)) as FromStoreID,"
            StrSQL += "Cast(ProductionDocument.ProductID as Varchar(50)) as ProductID,"
            StrSQL += "Cast(ProductionDocument.ProductionOrderID as Varchar(50)) as ProductionOrderID,Document.Remarks From ProductionDocument INNER JOIN Document ON"
            StrSQL += " ProductionDocument.DocumentID = Document.DocumentID LEFT OUTER JOIN Store ON Store.StoreID = ProductionDocument.FromStoreID"
            StrSQL += " LEFT OUTER JOIN Plant ON Plant.PlantID = ProductionDocument.PlantID"
            StrSQL += " LEFT OUTER JOIN ProductionOrder ON ProductionOrder.ProductionOrderID = ProductionDocument.ProductionOrderID"
            StrSQL += " WHERE Document.DocumentType = " & "'SAQ' "

            ' VB's Trim returns "" for Nothing, so a Nothing filter is simply skipped.
            If Trim(StrFilter) <> "" Then
                StrSQL = StrSQL & " And " & StrFilter
            End If

            ' The statement is never empty at this point, so the ordering (newest date, then
            ' highest number) is always appended.
            If Trim(StrSQL) <> "" Then
                StrSQL = StrSQL & " Order By Document.DocumentDate Desc,Document.DocumentNumber Desc"
            End If

            With OCmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = OCon
            End With

            'Document Table Creating in DataSet
            If Not IsNothing(OCmd.Connection) Then
                ODa.SelectCommand = OCmd
                ODa.Fill(DsTemp, "Document")
            End If

            ' Lists the lines of all SAQ documents, not only those matching StrFilter; callers
            ' relate them to "Document" through DocumentID. Code is joined three times: A gives
            ' the reason name, B gives the AR's standard ID (returned as the 'Pharma' column), and
            ' C gives the product's unit name. The left joins keep lines that have no AR or no
            ' reason.
            StrSQL = "Select Product.Code as ProductCode,Cast(Product.ProductID as Varchar(50)) as ProductID,Cast(SamData.ProductArID as Varchar(50)) as ProductArID,"
            StrSQL += "Product.Name as ProductName,ArNumber,Cast(SamData.DocumentID as Varchar(50)) as DocumentID,"
            StrSQL += "A.Name as AName,BookQty,AvailableQty,Rate,Cast(B.CodeiD as Varchar(50)) as 'Pharma',C.Name as UOM,Cast(SamData.ReasonID as Varchar(50)) as ReasonID "
            StrSQL += " From SamData Inner Join document on document.DocumentID = SamData.DocumentID"
            StrSQL += " Inner Join Product on Product.ProductID = SamData.ProductID LEFT OUTER JOIN "
            StrSQL += " ProductAr on ProductAr.ProductArID = SamData.ProductArID LEFT OUTER JOIN Code A on A.CodeID = SamData.ReasonID "
            StrSQL += " LEFT OUTER JOIN Code B on B.CodeID = ProductAr.StandardID LEFT OUTER JOIN Code C on C.CodeID = Product.UnitID  "
            StrSQL += " Where   document.documenttype = 'SAQ'"

            With OCmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = OCon
            End With

            'Product Table Creating in DataSet
            If Not IsNothing(OCmd.Connection) Then
                ODa.SelectCommand = OCmd
                ODa.Fill(DsTemp, "Product")
            End If

            OpenSam = DsTemp

            DsTemp = Nothing
            ODa = Nothing
            OCmd = Nothing
        Catch Ex As Exception
            'if Error Occured Return the Error
            DsTemp = Nothing
            ODa = Nothing
            OCmd = Nothing
            objException = Ex
        End Try

        If OCon.State = ConnectionState.Open Then OCon.Close()
        OCon = Nothing
        DB = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Saves one stock adjustment inside a single ReadCommitted transaction. It writes a Document
    ''' header, a ProductionDocument row, one SamData row per "Sam" row, and a Stock row for each
    ''' "Sam" row that has both ArID and ItemID. The header is read from row 0 of "Document". On
    ''' success it returns a message containing the new document number.
    ''' </summary>
    Public Function InsertData(ByVal DsDetails As DataSet) As String
        Dim SAMQty As Double
        Dim DB As New DataBaseAccessSystem
        Dim DBTrans As New dsMiscelleanous
        Dim StrDocumentID As String
        Dim StrSql As String
        Dim OCon As SqlConnection
        Dim ODa As New SqlDataAdapter
        OCon = DB.dbConnection
        Dim OCmd As New SqlCommand
        Dim ODtrRec As SqlDataReader = Nothing
        ' BeginTransaction requires an open connection, so dbConnection must return one already
        ' opened. Every command below is bound to this transaction.
        Dim Otrans As SqlTransaction = OCon.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim strStatusID As String
        Dim objException As Exception = Nothing
        Try

            If DsDetails.Tables("Document").Rows.Count > 0 Then
                'Get New DocumentID For Document Table
                SAMQty = CDbl(DBTrans.Get_Doc_ID(OCon, Otrans, CStr(DsDetails.Tables("Document").Rows(0).Item("CompanyID")), CStr(DsDetails.Tables("Document").Rows(0).Item("LocationID")), CStr(DsDetails.Tables("Document").Rows(0).Item("DocumentType")), CStr(DsDetails.Tables("Document").Rows(0).Item("YearID")), CDate(DsDetails.Tables("Document").Rows(0).Item("DocumentDate")), "", "", ""))

                ' CInt rounds to the nearest whole number using banker's rounding, so 12.5 becomes
                ' 12 and 13.5 becomes 14.
                SAMQty = CInt(SAMQty)
                ' This generated ID is reused as the DocumentID of the ProductionDocument, SamData
                ' and Stock rows written below.
                StrDocumentID = DBTrans.GetNewID(OCon, Otrans)

                'function to Insert Record in Document Table 
                StrSql = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
                StrSql &= " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
                StrSql &= " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
                StrSql &= " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
                StrSql &= " @DocumentID, @CompanyID, @LocationID, @LOBID, @YearID, @DocumentType,"
                'Book ID
                StrSql &= " NULL, "
                ' The document date goes into the SQL text as a quoted MM/dd/yyyy literal, and the
                ' number goes in as an unquoted numeric literal.
                StrSql &= " '" & CDate(DsDetails.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy") & "'," & SAMQty & ","
                'User DocumentNumber
                StrSql &= " '" & CStr(SAMQty) & "', "
                'Due Date
                StrSql &= " NULL, "
                'Reconcilation Date
                StrSql &= " NULL, "
                StrSql &= " @CurrencyID, "
                ' The @ExchangeRate and @Remarks placeholders appear only when the value is not
                ' blank; otherwise a NULL literal is written and the parameter added below is left
                ' unused. CStr throws on DBNull, so these header columns must hold a value, even
                ' an empty string.
                StrSql &= " " & IIf(Trim(CStr(DsDetails.Tables("Document").Rows(0).Item("ExchangeRate"))) <> "", "@ExchangeRate", "NULL")
                StrSql &= ", " & IIf(Trim(CStr(DsDetails.Tables("Document").Rows(0).Item("Remarks"))) <> "", "@Remarks", "NULL")
                StrSql &= " ,NULL,NULL,NULL,NULL "
                StrSql &= " ) "
                'Execute the Insert Query
                With OCmd
                    .Connection = OCon
                    .CommandType = CommandType.Text
                    .CommandText = StrSql
                    .Transaction = Otrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", StrDocumentID)
                    .Parameters.AddWithValue("@CompanyID", DsDetails.Tables("Document").Rows(0).Item("CompanyID"))
                    .Parameters.AddWithValue("@LocationID", DsDetails.Tables("Document").Rows(0).Item("LocationID"))
                    .Parameters.AddWithValue("@LOBID", DsDetails.Tables("Document").Rows(0).Item("LOBID"))
                    .Parameters.AddWithValue("@YearID", DsDetails.Tables("Document").Rows(0).Item("YearID"))
                    .Parameters.AddWithValue("@DocumentType", DsDetails.Tables("Document").Rows(0).Item("DocumentType"))
                    .Parameters.AddWithValue("@CurrencyID", DsDetails.Tables("Document").Rows(0).Item("CurrencyID"))
                    .Parameters.AddWithValue("@ExchangeRate", Trim(CStr(DsDetails.Tables("Document").Rows(0).Item("ExchangeRate"))))
                    .Parameters.AddWithValue("@Remarks", Trim(CStr(DsDetails.Tables("Document").Rows(0).Item("Remarks"))))
                    .ExecuteNonQuery()
                End With

                ' Looks up the CodeID of the Code row whose Code is 'SAM-Qty' on the same
                ' transactional command. Only the first row is read; if none exists, strStatusID
                ' stays Nothing and @TypeID is sent as "".
                StrSql = "Select Cast(Code.CodeID as Varchar(50)) as CodeID from Code Where Code = 'SAM-Qty'"
                'Insert Data into Production Document Table
                With OCmd
                    .Parameters.Clear()
                    .CommandText = StrSql
                    ODtrRec = OCmd.ExecuteReader(CommandBehavior.Default)
                End With
                While ODtrRec.Read
                    strStatusID = CStr(ODtrRec.Item("CodeID"))
                    Exit While
                End While
                ' The reader must be closed before the next ExecuteNonQuery can run on this
                ' connection.
                ODtrRec.Close()

                Dim StrProductionDocumentID As String
                StrProductionDocumentID = DBTrans.GetNewID(OCon, Otrans)
                ' Links the new document to the source store with status 'NEW'. PlantID, ProductID
                ' and ProductionOrderID are left NULL.
                StrSql = " INSERT INTO ProductionDocument([ProductionDocumentID], [DocumentID], [TypeID], [FromStoreID], [PlantID], [ProductID], [ProductionOrderID] ,[Status]) VALUES("
                'PRODuctionDocumentID
                StrSql &= "  @ProductionDocumentID"
                'DocumentID
                StrSql &= ", @DocumentID"
                'TypeID
                StrSql &= ", @TypeID"
                'FromStoreID
                StrSql &= ",  @FromStoreID"
                'PlantID
                StrSql &= ",  Null "
                'ProductID
                StrSql &= ",  Null "
                'Production OrderID
                StrSql &= ",  Null "
                'Status
                StrSql &= ",  'NEW'"
                ' The statement is complete only after this closing parenthesis.
                StrSql &= ")"

                With OCmd
                    .Connection = OCon
                    .CommandType = CommandType.Text
                    .CommandText = StrSql
                    .Transaction = Otrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductionDocumentID", StrProductionDocumentID)
                    .Parameters.AddWithValue("@DocumentID", StrDocumentID)
                    .Parameters.AddWithValue("@TypeID", If(strStatusID, ""))
                    .Parameters.AddWithValue("@FromStoreID", DsDetails.Tables("Document").Rows(0).Item("FromStoreID"))
                    .ExecuteNonQuery()
                End With
            End If

            ' Each "Sam" row must supply ItemID, ArID, BalQty, Qty, LandedRate, ReasonID and
            ' Pharma. CStr throws on DBNull, so these cannot be DBNull.
            If DsDetails.Tables("Sam").Rows.Count > 0 Then
                Dim StrSamID As String
                For I As Integer = 0 To DsDetails.Tables("Sam").Rows.Count - 1
                    ' Every SamData row gets its own generated ID within the transaction.
                    StrSamID = DBTrans.GetNewID(OCon, Otrans)
                    StrSql = "INSERT INTO [SamData]([SamDataID], [DocumentID], [ProductID], [ProductArID], [BookQty], " _
                    & " [AvailableQty], [Rate], [TransferToArID], [TransferQty], [NewValue], " _
                    & " [NewRate], [ReasonID], [Remarks]) VALUES( "
                    StrSql &= " @SamDataID "
                    StrSql &= ", @DocumentID "
                    'Product ID
                    StrSql &= ",  " & IIf(Trim(CStr(DsDetails.Tables("Sam").Rows(I).Item("ItemID"))) <> "", "" & DsDetails.Tables("Sam").Rows(I).Item("ItemID") & "", "Null")
                    'ProductAr ID
                    StrSql &= ",  " & IIf(Trim(CStr(DsDetails.Tables("Sam").Rows(I).Item("ArID"))) <> "", "" & DsDetails.Tables("Sam").Rows(I).Item("ArID") & "", "Null")
                    'BookQty
                    StrSql &= ",  @BookQty"
                    'AvailableQty
                    StrSql &= ",  @AvailableQty"
                    'Rate
                    StrSql &= ",  @Rate"
                    ' TransferToArID, TransferQty, NewValue and NewRate are always written as NULL
                    ' for an adjustment.
                    StrSql &= ", Null,Null,Null,Null "
                    'Reason ID
                    StrSql &= ",  " & IIf(Trim(CStr(DsDetails.Tables("Sam").Rows(I).Item("ReasonID"))) <> "", "" & DsDetails.Tables("Sam").Rows(I).Item("ReasonID") & "", "Null")
                    'Remarks
                    StrSql &= ", Null "
                    StrSql &= " )"

                    With OCmd
                        .Connection = OCon
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Transaction = Otrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@SamDataID", StrSamID)
                        .Parameters.AddWithValue("@DocumentID", StrDocumentID)
                        ' BookQty stores the row's balance before adjustment (BalQty), and
                        ' AvailableQty stores the counted quantity (Qty).
                        .Parameters.AddWithValue("@BookQty", DsDetails.Tables("Sam").Rows(I).Item("BalQty"))
                        .Parameters.AddWithValue("@AvailableQty", DsDetails.Tables("Sam").Rows(I).Item("Qty"))
                        .Parameters.AddWithValue("@Rate", DsDetails.Tables("Sam").Rows(I).Item("LandedRate"))
                        .ExecuteNonQuery()
                    End With
                Next I


                'Insert Data into Stock Table for Posting
                For J As Integer = 0 To DsDetails.Tables("Sam").Rows.Count - 1
                    'Get New ID For Stock Table
                    Dim StrStockID As String
                    ' A new ID is drawn even for rows the check below skips.
                    StrStockID = DBTrans.GetNewID(OCon, Otrans)

                    ' Rows missing either ArID or ItemID get a SamData row but no Stock posting.
                    ' Because And is not short-circuiting, both columns are always converted.
                    If Len(Trim(CStr(DsDetails.Tables("Sam").Rows(J).Item("ArID")))) > 0 And Len(Trim(CStr(DsDetails.Tables("Sam").Rows(J).Item("ItemID")))) > 0 Then
                        StrSql = " INSERT INTO Stock([StockID], [DocumentID], [ProductID],[ProductArID], [StandardID], [Batch], [StoreID], [AccountID], [InQuantity], [OutQuantity], [Source], [Cost], [ReasonID], [Status], [IsPosted]) VALUES("
                        StrSql &= "  @StockID"
                        StrSql &= ",  @DocumentID"
                        'Product ID
                        StrSql &= ",  " & IIf(Trim(CStr(DsDetails.Tables("Sam").Rows(J).Item("ItemID"))) <> "", "" & DsDetails.Tables("Sam").Rows(J).Item("ItemID") & "", "Null")
                        'AR ID
                        StrSql &= ",  " & IIf(Trim(CStr(DsDetails.Tables("Sam").Rows(J).Item("ArID"))) <> "", "" & DsDetails.Tables("Sam").Rows(J).Item("ArID") & "", "Null")
                        'Standard ID
                        StrSql &= ",  " & IIf(Trim(CStr(DsDetails.Tables("Sam").Rows(J).Item("Pharma"))) <> "", "" & DsDetails.Tables("Sam").Rows(J).Item("Pharma") & "", "Null")
                        'Batch
                        StrSql &= ",  Null "
                        'Store ID
                        StrSql &= ",  @StoreID"
                        'Account ID
                        StrSql &= ", @AccountID"
                        'InQuantity
                        If Val(DsDetails.Tables("Sam").Rows(J).Item("BalQty")) < Val(DsDetails.Tables("Sam").Rows(J).Item("Qty")) Then
                            StrSql &= ",  " & (Val(DsDetails.Tables("Sam").Rows(J).Item("Qty")) - Val(DsDetails.Tables("Sam").Rows(J).Item("BalQty")))
                        Else
                            StrSql &= ", 0 "
                        End If
                        'OutQuantity
                        If Val(DsDetails.Tables("Sam").Rows(J).Item("BalQty")) > Val(DsDetails.Tables("Sam").Rows(J).Item("Qty")) Then
                            ' Covers the shortfall case; with BalQty 10 and Qty 7 this writes 3.
                            StrSql &= ",  " & Val(DsDetails.Tables("Sam").Rows(J).Item("BalQty") - Val(DsDetails.Tables("Sam").Rows(J).Item("Qty")))
                        Else
                            StrSql &= ", 0 "
                        End If
                        'Source
                        StrSql &= ", 'S' "
                        ' Cost is LandedRate times the absolute quantity difference. With a rate
                        ' of 2.5, BalQty 10 and Qty 7, the cost is 2.5 × 3 = 7.5.
                        StrSql &= ", " & GetStkCost(Val(DsDetails.Tables("Sam").Rows(J).Item("LandedRate")), Math.Abs(Val(DsDetails.Tables("Sam").Rows(J).Item("Qty")) - Val(DsDetails.Tables("Sam").Rows(J).Item("BalQty")))) & ""
                        StrSql &= ",  " & IIf(Trim(CStr(DsDetails.Tables("Sam").Rows(J).Item("ReasonID"))) <> "", "" & DsDetails.Tables("Sam").Rows(J).Item("ReasonID") & "", "Null")
                        ' Stock rows start with status 'NEW' and IsPosted 0.
                        StrSql &= ", 'NEW' "
                        'IsPosted
                        StrSql &= ",  0"
                        StrSql &= " )"
                        With OCmd
                            .Connection = OCon
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = Otrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@StockID", StrStockID)
                            .Parameters.AddWithValue("@DocumentID", StrDocumentID)
                            ' Each Stock row uses the header's FromStoreID as its store and the
                            ' header's LocationID as its AccountID.
                            .Parameters.AddWithValue("@StoreID", DsDetails.Tables("Document").Rows(0).Item("FromStoreID"))
                            .Parameters.AddWithValue("@AccountID", DsDetails.Tables("Document").Rows(0).Item("LocationID"))
                            .ExecuteNonQuery()
                        End With
                    End If
                Next

            End If
            ' The commit runs only after every insert succeeds; any exception before it rolls back
            ' all rows of this document.
            Otrans.Commit()
            InsertData = "Document No.  " & SAMQty & " Inserted Successfully"
            ODtrRec = Nothing
            ODa = Nothing
            DBTrans = Nothing
            Otrans = Nothing
            OCmd = Nothing
        Catch ex As Exception
            ' This message is replaced by the exception thrown after cleanup, so callers see the
            ' exception rather than the "ERROR" string.
            InsertData = "ERROR : " & ex.Message
            Otrans.Rollback()
            ODtrRec = Nothing
            ODa = Nothing
            DBTrans = Nothing
            Otrans = Nothing
            OCmd = Nothing
            objException = ex
        End Try

        If OCon.State = ConnectionState.Open Then OCon.Close()
        OCon = Nothing
        DB = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
    ''' <summary>
    ''' Multiplies rate by quantity for the Stock cost, for example 2.5 × 3 = 7.5.
    ''' </summary>
    Private Function GetStkCost(ByVal tLRate As Double, ByVal tQty As Double) As Double
        Return tLRate * tQty
    End Function

    ''' <summary>
    ''' Returns the latest DocumentDate from Counters for the given company and location, converted
    ''' to text with CStr, or "" when that maximum is NULL.
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As String
        Dim DB As New DataBaseAccessSystem
        Dim strVal As String
        Dim OCmd As New SqlCommand
        Dim ODtrRd As SqlDataReader = Nothing
        Dim objException As Exception = Nothing
        Dim strSelect As String
        Dim OCon As SqlConnection

        OCon = DB.dbConnection
        Try

            ' An aggregate without Group By always yields one row; MAX is NULL when no Counters
            ' rows match.
            strSelect = " Select max(DocumentDate) as DocumentDate from Counters where"
            strSelect = strSelect & " Counters.CompanyID = @CompanyID"
            strSelect = strSelect & " And Counters.LocationID = @LocationID"
            With OCmd
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = OCon
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                ODtrRd = .ExecuteReader()
            End With
            ' Only the first row is read.
            While ODtrRd.Read
                strVal = CStr(IIf(IsDBNull(ODtrRd.Item("DocumentDate")), "", ODtrRd.Item("DocumentDate")))
                Exit While
            End While
            ODtrRd.Close()
            OCmd = Nothing
        Catch ex As Exception
            ' The reader is closed before the connection so the cleanup below can run.
            If Not ODtrRd Is Nothing Then ODtrRd.Close()
            OCmd = Nothing
            objException = ex
        End Try
        If OCon.State = ConnectionState.Open Then OCon.Close()
        OCon = Nothing
        DB = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        ' On success this is the date text or ""; on failure the throw above means nothing is
        ' returned.
        Return strVal
    End Function

End Class
