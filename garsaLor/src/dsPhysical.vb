' Reads store, product type and posted stock balance data from SQL Server and saves a stock count,
' recording counted quantities against book balances. Each public method creates its own
' DataBaseAccessSystem connection, runs text commands through one reused SqlCommand, closes the
' connection whether or not the work failed, and then rethrows any failure as an
' ApplicationException naming the class and the failing method. InsertData writes a Document
' header, a ProductionDocument, one SamData row per counted line and one Stock adjustment row per
' line that has both IDs, all inside one read-committed transaction. The Stock rows it writes
' carry IsPosted 0, so cmdView_Click, which sums only posted rows, leaves them out of its
' balances.
Imports System.Data.SqlClient

''' <summary>
''' Keeps no fields; every method builds its connection, command and adapter locally, so calls do
''' not depend on each other or on call order.
''' </summary>
Public Class dsPhysical
    ''' <summary>
    ''' Returns a DataSet with a "Store" table (StoreID and StoreName for the given location) and a
    ''' "ProductType" table listing every product type. A Nothing location is sent as an empty
    ''' string rather than as a null parameter value.
    ''' </summary>
    Public Function FrmPhysical_Load(ByVal strLocationID As String) As DataSet
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim strSQL As String
        Dim DataBaseAccess As New DataBaseAccessSystem
        Dim cn As SqlConnection = DataBaseAccess.dbConnection
        Dim ds As New DataSet
        Dim ErrFound As Exception = Nothing
        Try
            strSQL = "Select StoreID, Name as StoreName from Store Where LocationID = @LocationID "
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            ' A table is filled only when the command has a connection; if dbConnection gave
            ' Nothing, that table is simply absent from the returned DataSet.
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "Store")
            End If
            ' The second query reuses the same command and adapter; the @LocationID parameter
            ' stays attached, but this text does not reference it.
            strSQL = "Select ProductTypeID, Name as ProductTypeName from ProductType "
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "ProductType")
            End If
            FrmPhysical_Load = ds
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch ex As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            ErrFound = ex

        End Try
        ' SqlDataAdapter.Fill closes a connection it had to open itself, so this close applies
        ' when the connection was already open before Fill ran.
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        DataBaseAccess = Nothing

        If Not ErrFound Is Nothing Then
            ' Rethrown only after the connection is closed, so cleanup runs on both paths; the
            ' message is the original text, a newline, then "dsPhysical:" and the name of the
            ' method that raised the error.
            Throw New ApplicationException(ErrFound.Message & vbNewLine & TypeName(Me) & ":" & ErrFound.TargetSite.Name)
        Else
            ErrFound = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns a "Stock" table with one row per store, product, standard and AR combination whose
    ''' posted balance in the given store is above zero, optionally limited to one product type.
    ''' </summary>
    Public Function cmdView_Click(ByVal StrStoreID As String, ByVal StrProducttypeID As String, ByVal StrLocationID As String) As DataSet
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim strSQL As String
        Dim DataBaseAccess As New DataBaseAccessSystem
        Dim cn As SqlConnection = DataBaseAccess.dbConnection
        Dim ds As New DataSet
        Dim ErrFound As Exception = Nothing
        Try
            ' The ID columns are returned as varchar(50) strings, and StandardID is exposed under
            ' the name Pharma.
            strSQL = "Select Cast(Stock.StoreID as varchar(50)) as StoreID , Cast(Stock.ProductID as varchar(50)) as ProductID,Cast(Stock.StandardID as varchar(50)) as Pharma,Cast(Stock.ProductarID as varchar(50)) as ProductArID,Producttype.Name as Producttype, "
            ' BalQty nets every posted movement in the group: rows with In 10/Out 0 and In 0/Out 4
            ' give 6. Qty is a null decimal on every row, and InsertData reads a field with the
            ' same name, as it does BalQty, LandedRate and Pharma.
            strSQL = strSQL & " PRoduct.Code, PRoduct.oldCode, PRoduct.Name, STD.Name as PharmaGrp, Productar.ArNumber,UOM.name as UOM,Productar.Landedrate, Sum(InQuantity-OutQuantity)  as BalQty, Cast(NULL as decimal) as Qty "
            strSQL = strSQL & " from Stock inner join product on Stock.ProductID=product.ProductID"
            strSQL = strSQL & " inner join ProductAr on productar.productarID=Stock.PRoductARID"
            strSQL = strSQL & " inner join PRoducttype on producttype.PRoducttypeID=product.ProductTypeID"
            strSQL = strSQL & " inner join code as UOM on UOm.codeID=PRoduct.storeuom"
            ' This is a left join, so stock without a standard still appears with a null
            ' PharmaGrp; the inner joins above drop rows with no matching product, AR, product
            ' type or store UOM code.
            strSQL = strSQL & " left outer join Code as STD on std.CodeID=stock.StandardID"
            strSQL = strSQL & " Where STock.Isposted=1 and Stock.StoreID=@StoreID"
            ' The parameter is added before the text is finished; this works because parameters
            ' are matched by name only when the command runs.
            cmd.Parameters.AddWithValue("@StoreID", If(StrStoreID, ""))
            ' VB treats Nothing as equal to "", so both an empty and a Nothing product type skip
            ' this filter and list every type.
            If StrProducttypeID <> "" Then
                strSQL = strSQL & " AND product.ProducttypeID=@ProductTypeID"
                cmd.Parameters.AddWithValue("@ProductTypeID", StrProducttypeID)
            End If
            ' Every non-aggregated column in the select list must appear here, or SQL Server
            ' rejects the query.
            strSQL = strSQL & " GRoup by Stock.StoreID, Stock.ProductID,Stock.StandardID,Stock.ProductarID, Producttype.Name,"
            strSQL = strSQL & " PRoduct.Code, PRoduct.oldCode, PRoduct.Name, STD.Name, Productar.ArNumber, UOM.name,Productar.Landedrate"
            ' Groups whose net balance is zero or negative are dropped.
            strSQL = strSQL & " having Sum(InQuantity-OutQuantity)>0"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "Stock")
            End If
            cmdView_Click = ds
            ds = Nothing
            da = Nothing
            cmd = Nothing
        Catch ex As Exception
            ds = Nothing
            da = Nothing
            cmd = Nothing
            ErrFound = ex

        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        DataBaseAccess = Nothing

        If Not ErrFound Is Nothing Then
            Throw New ApplicationException(ErrFound.Message & vbNewLine & TypeName(Me) & ":" & ErrFound.TargetSite.Name)
        Else
            ErrFound = Nothing
        End If
    End Function

    ''' <summary>
    ''' Expects DsDetails to contain a "Document" table, whose row 0 supplies the header values, and
    ''' a "Sam" table of counted lines. Both tables must exist, because both are looked up by name
    ''' even when empty. Returns a status message.
    ''' </summary>
    Public Function InsertData(DsDetails As DataSet) As String
        Dim ErrFound As Exception = Nothing
        Dim DbConStr As String
        Dim DataBaseAccess As New DataBaseAccessSystem
        Dim i As Integer, j As Integer
        Dim da As New SqlDataAdapter
        Dim cn As SqlConnection = DataBaseAccess.dbConnection
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        ' The transaction starts at declaration, before the Try, and BeginTransaction requires the
        ' connection to be open already. A failure here therefore propagates directly, without the
        ' rollback or the wrapped exception below.
        Dim trn As SqlTransaction = cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim StrDocumentID As String
        Dim StrProductionDocumentID As String
        Dim StrPhysicalDataID As String
        Dim ddocType As Double
        Dim StrCode As String
        Dim StrReasonCode As String
        Dim StrStockID As String
        Dim StrBatch As String
        Try
            If DsDetails.Tables("Document").Rows.Count > 0 Then
                ' The document number is fixed at 1. It becomes the numeric DocumentNumber, the
                ' quoted UserDocumentNumber '1', and the "Document No.  1 Inserted Successfully"
                ' result.
                ddocType = 1
                ddocType = CInt(ddocType)
                ' Takes the first CodeID whose code type name contains this text; that single
                ' value becomes ReasonID on every SamData row.
                DbConStr = "Select top 1 CodeID from code where codeTypeID in (Select CodeTYpeID from codeType where name like '%Reason Code for EMCM%') "

                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = DbConStr
                    ' Every command on this connection must be enlisted in the pending
                    ' transaction, which is why each block below sets Transaction again.
                    .Transaction = trn
                    StrReasonCode = .ExecuteScalar().ToString
                End With

                ' The server generates the GUID, which is then spliced as text into the Document,
                ' SamData and Stock inserts so that they all share one DocumentID.
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = "Select NewID()"
                    .Transaction = trn
                    StrDocumentID = .ExecuteScalar().ToString
                End With

                ' Columns map in order: BookID, DueDate and ReconcilationDate get NULL, and the
                ' last four (ReferenceID, IsRecurring, Preparedby, PreparedDate) get NULL as well.
                DbConStr = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
                DbConStr = DbConStr & " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
                DbConStr = DbConStr & " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
                DbConStr = DbConStr & " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
                DbConStr = DbConStr & " '" & StrDocumentID & "', @CompanyID, @LocationID, @LOBID, @YearID, @DocumentType,"
                DbConStr = DbConStr & " NULL, "
                DbConStr = DbConStr & " @DocumentDate," & ddocType & ","
                DbConStr = DbConStr & " '" & ddocType & "', "
                DbConStr = DbConStr & " NULL, "
                DbConStr = DbConStr & " NULL, "
                DbConStr = DbConStr & " @CurrencyID, "
                ' A blank ExchangeRate or Remarks becomes a literal NULL. The matching parameter
                ' is still added below, and SQL Server ignores a parameter the text does not use.
                DbConStr = DbConStr & " " & IIf(Trim(DsDetails.Tables("Document").Rows(0)("ExchangeRate")) <> "", "@ExchangeRate", "NULL")
                DbConStr = DbConStr & ", " & IIf(Trim(DsDetails.Tables("Document").Rows(0)("Remarks")) <> "", "@Remarks", "NULL")
                DbConStr = DbConStr & " ,NULL,NULL,NULL,NULL "
                DbConStr = DbConStr & " ) "

                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = DbConStr
                    .Transaction = trn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CompanyID", DsDetails.Tables("Document").Rows(0)("CompanyID").ToString)
                    .Parameters.AddWithValue("@LocationID", DsDetails.Tables("Document").Rows(0)("LocationID").ToString)
                    .Parameters.AddWithValue("@LOBID", DsDetails.Tables("Document").Rows(0)("LOBID").ToString)
                    .Parameters.AddWithValue("@YearID", DsDetails.Tables("Document").Rows(0)("YearID").ToString)
                    .Parameters.AddWithValue("@DocumentType", DsDetails.Tables("Document").Rows(0)("DocumentType").ToString)
                    .Parameters.AddWithValue("@DocumentDate", CDate(DsDetails.Tables("Document").Rows(0)("DocumentDate")).Date)
                    .Parameters.AddWithValue("@CurrencyID", DsDetails.Tables("Document").Rows(0)("CurrencyID").ToString)
                    .Parameters.AddWithValue("@ExchangeRate", Trim(DsDetails.Tables("Document").Rows(0)("ExchangeRate").ToString))
                    .Parameters.AddWithValue("@Remarks", Trim(DsDetails.Tables("Document").Rows(0)("Remarks").ToString))
                    .ExecuteNonQuery()
                End With
                'Production Doc Insertion

                DbConStr = "Select Cast(Code.CodeID as Varchar(50)) as CodeID from Code Where Code = 'SAM-Qty'"
                ' Only the text changes here; the command keeps its connection, its transaction
                ' and the leftover Document parameters, which this query does not reference.
                With cmd
                    .CommandText = DbConStr
                    dr = cmd.ExecuteReader(CommandBehavior.Default)
                End With
                ' Only the first row is used. If no code matches, StrCode stays Nothing and is
                ' spliced in as an empty quoted string.
                While dr.Read
                    StrCode = dr("CodeID")
                    Exit While
                End While
                ' The reader must be closed before the next command runs, since SqlClient allows
                ' only one open reader per connection unless MARS is on.
                dr.Close()

                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = "Select NewID()"
                    .Transaction = trn
                    StrProductionDocumentID = .ExecuteScalar().ToString
                End With

                With DsDetails.Tables("Document").Rows(0)

                    ' TypeID is the 'SAM-Qty' code found above; PlantID, ProductID and
                    ' ProductionOrderID are NULL, and Status starts as 'NEW'.
                    DbConStr = " INSERT INTO ProductionDocument([ProductionDocumentID], [DocumentID], [TypeID], [FromStoreID], RefNo, RefDate, [PlantID], [ProductID], [ProductionOrderID] ,[Status]) VALUES("
                    DbConStr = DbConStr & "  '" & StrProductionDocumentID & "'"
                    DbConStr = DbConStr & ", '" & StrDocumentID & "'"
                    DbConStr = DbConStr & ", '" & StrCode & "'"
                    DbConStr = DbConStr & ",  @FromStoreID"
                    DbConStr = DbConStr & ",  @RefNo"
                    ' A RefDate equal to gConstMinimumDate is stored as NULL instead of that date.
                    If .Item("RefDate") <> gConstMinimumDate Then
                        DbConStr = DbConStr & ",  @RefDate"
                    Else
                        DbConStr = DbConStr & ",  NULL "
                    End If
                    DbConStr = DbConStr & ",  Null "
                    DbConStr = DbConStr & ",  Null "
                    DbConStr = DbConStr & ",  Null "
                    DbConStr = DbConStr & ",  'NEW'"
                    DbConStr = DbConStr & ")"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@FromStoreID", .Item("FromStoreID").ToString)
                    cmd.Parameters.AddWithValue("@RefNo", .Item("RefNo").ToString)
                    ' @RefDate is added even on the NULL path, so RefDate must still convert with
                    ' CDate.
                    cmd.Parameters.AddWithValue("@RefDate", CDate(.Item("RefDate")).Date)
                End With
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = DbConStr
                    .Transaction = trn
                    .ExecuteNonQuery()
                End With
                'End Production Doc Insertion

            End If
            ' The first pass writes a SamData row for every Sam row; blank ItemID or ArID values
            ' go in as NULL.
            If DsDetails.Tables("Sam").Rows.Count > 0 Then
                For i = 0 To DsDetails.Tables("Sam").Rows.Count - 1
                    With cmd
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = "Select NewID()"
                        .Transaction = trn
                        StrStockID = .ExecuteScalar().ToString
                    End With
                    ' Columns map as BookQty = BalQty, AvailableQty = Qty and Rate = LandedRate;
                    ' the four transfer and new-value columns are NULL.
                    DbConStr = "INSERT INTO [SamData]([SamDataID], [DocumentID], [ProductID], [ProductArID], [BookQty],  [AvailableQty], [Rate], [TransferToArID], [TransferQty], [NewValue],  [NewRate], [ReasonID], [Remarks]) VALUES( "
                    DbConStr = DbConStr & " '" & StrStockID & "' "
                    DbConStr = DbConStr & ", '" & StrDocumentID & "' "
                    DbConStr = DbConStr & ", " & IIf(Trim(DsDetails.Tables("Sam").Rows(i)("ItemID")) <> "", "@ItemID", "Null")
                    DbConStr = DbConStr & ",  " & IIf(Trim(DsDetails.Tables("Sam").Rows(i)("ArID")) <> "", "@ArID", "Null")
                    DbConStr = DbConStr & ",  @BalQty"
                    DbConStr = DbConStr & ",  @Qty"
                    DbConStr = DbConStr & ",  @LandedRate"
                    DbConStr = DbConStr & ", Null,Null,Null,Null "
                    DbConStr = DbConStr & ",'" & StrReasonCode & "'"
                    DbConStr = DbConStr & ", Null "
                    DbConStr = DbConStr & " )"
                    With cmd
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = DbConStr
                        .Transaction = trn
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@ItemID", DsDetails.Tables("Sam").Rows(i)("ItemID").ToString)
                        .Parameters.AddWithValue("@ArID", DsDetails.Tables("Sam").Rows(i)("ArID").ToString)
                        ' The quantities and the rate are passed as their DataSet values, not
                        ' converted to strings as the IDs are.
                        .Parameters.AddWithValue("@BalQty", DsDetails.Tables("Sam").Rows(i)("BalQty"))
                        .Parameters.AddWithValue("@Qty", DsDetails.Tables("Sam").Rows(i)("Qty"))
                        .Parameters.AddWithValue("@LandedRate", DsDetails.Tables("Sam").Rows(i)("LandedRate"))
                        .ExecuteNonQuery()
                    End With
                Next
                ' The second pass walks the same rows and writes Stock adjustments. A GUID is
                ' fetched for every row, including rows skipped by the check below.
                For j = 0 To DsDetails.Tables("Sam").Rows.Count - 1
                    With cmd
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = "Select NewID()"
                        .Transaction = trn
                        StrPhysicalDataID = .ExecuteScalar().ToString
                    End With

                    With DsDetails.Tables("Sam").Rows(j)

                        ' VB's And does not short-circuit, so both Trim calls always run.
                        If Len(Trim(.Item("ArID"))) > 0 And Len(Trim(.Item("ItemID"))) > 0 Then

                            ' ISNULL turns a null BatchNo into the '*NULL*' marker. If no
                            ' productar row matches, ExecuteScalar gives Nothing instead, which is
                            ' not the marker, so @Batch is sent as "".
                            DbConStr = "select isnull(BatchNo,'*NULL*') from productar where productarid = @ArID"
                            cmd.Parameters.Clear()
                            ' This @ArID is not cleared before the Stock insert; the parameters
                            ' added further down join it, and the insert reuses it.
                            cmd.Parameters.AddWithValue("@ArID", .Item("ArID").ToString)
                            With cmd
                                .Connection = cn
                                .CommandType = CommandType.Text
                                .CommandText = DbConStr
                                .Transaction = trn
                                StrBatch = .ExecuteScalar
                            End With

                            ' StoreID comes from the header's FromStoreID, AccountID from the
                            ' header's LocationID, and Source is 'S'.
                            DbConStr = " INSERT INTO Stock([StockID], [DocumentID], [ProductID],[ProductArID], [StandardID], [Batch], [StoreID], [AccountID], [InQuantity], [OutQuantity], [Source], [Cost], [ReasonID], [Status], [IsPosted]) VALUES("
                            DbConStr = DbConStr & "  '" & StrPhysicalDataID & "'"
                            DbConStr = DbConStr & ",  '" & StrDocumentID & "'"
                            DbConStr = DbConStr & ",  " & IIf(Trim(.Item("ItemID")) <> "", "@ItemID", "Null")
                            DbConStr = DbConStr & ",  " & IIf(Trim(.Item("ArID")) <> "", "@ArID", "Null")
                            If Not IsDBNull(.Item("Pharma")) Then
                                DbConStr = DbConStr & ",@Pharma"
                            Else
                                DbConStr = DbConStr & ",NULL"
                            End If
                            If StrBatch = "*NULL*" Then
                                DbConStr = DbConStr & ",  Null "
                            Else
                                DbConStr = DbConStr & ",  @Batch "
                            End If
                            DbConStr = DbConStr & ",  @FromStoreID"
                            DbConStr = DbConStr & ", @LocationID"
                            ' A count above the book balance is stored as an inward quantity:
                            ' BalQty 5 and Qty 8 give InQuantity 3 and OutQuantity 0.
                            If Val(.Item("BalQty")) < Val(.Item("Qty")) Then
                                DbConStr = DbConStr & ",  " & Val(.Item("Qty")) - Val(.Item("BalQty"))
                            Else
                                DbConStr = DbConStr & ", 0 "
                            End If
                            ' A count below the book balance is stored as an outward quantity:
                            ' BalQty 10 and Qty 7 give InQuantity 0 and OutQuantity 3. Equal
                            ' values give 0 for both.
                            If Val(.Item("BalQty")) > Val(.Item("Qty")) Then
                                DbConStr = DbConStr & ",  " & Val(.Item("BalQty") - Val(.Item("Qty")))
                            Else
                                DbConStr = DbConStr & ", 0 "
                            End If
                            DbConStr = DbConStr & ", 'S' "
                            ' Cost is the landed rate times the absolute difference: rate 2.5 with
                            ' BalQty 10 and Qty 7 gives 7.5; equal quantities give 0.
                            DbConStr = DbConStr & ", " & GetStkCost(Val(.Item("LandedRate")), Math.Abs(Val(.Item("Qty")) - Val(.Item("BalQty")))) & ""
                            DbConStr = DbConStr & ", Null"
                            DbConStr = DbConStr & ", 'NEW' "
                            ' IsPosted 0 keeps this row out of cmdView_Click, which filters on
                            ' Isposted=1.
                            DbConStr = DbConStr & ",  0"
                            DbConStr = DbConStr & " )"
                            cmd.Parameters.AddWithValue("@ItemID", .Item("ItemID").ToString)
                            cmd.Parameters.AddWithValue("@Pharma", .Item("Pharma").ToString)
                            cmd.Parameters.AddWithValue("@Batch", If(StrBatch, ""))
                            cmd.Parameters.AddWithValue("@FromStoreID", DsDetails.Tables("Document").Rows(0)("FromStoreID").ToString)
                            cmd.Parameters.AddWithValue("@LocationID", DsDetails.Tables("Document").Rows(0)("LocationID").ToString)
                            With cmd
                                .Connection = cn
                                .CommandType = CommandType.Text
                                .CommandText = DbConStr
                                .Transaction = trn
                                .ExecuteNonQuery()
                            End With
                        End If
                    End With
                Next
            End If

            ' The commit is reached only after every insert has succeeded; any earlier exception
            ' jumps to the Catch block, which rolls everything back.
            trn.Commit()
            InsertData = "Document No.  " & ddocType & " Inserted Successfully"
            dr = Nothing
            da = Nothing
            trn = Nothing
            cmd = Nothing
        Catch ex As Exception
            InsertData = "ERROR : " & ex.Message
            ' Rolls back every row written under this transaction. The exception is then rethrown
            ' below once the connection is closed.
            trn.Rollback()
            dr = Nothing
            da = Nothing
            trn = Nothing
            cmd = Nothing
            ErrFound = ex

        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        DataBaseAccess = Nothing

        If Not ErrFound Is Nothing Then
            Throw New ApplicationException(ErrFound.Message & vbNewLine & TypeName(Me) & ":" & ErrFound.TargetSite.Name)
        Else
            ErrFound = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns rate × quantity; for example 2.5 × 3 gives 7.5.
    ''' </summary>
    Private Function GetStkCost(ByVal tLRate As Double, ByVal tQty As Double) As Double
        GetStkCost = tLRate * tQty
    End Function
End Class
