' Approves finished production batches and posts their receipt into a second SND database.
' OpenBatches and CloseBatches list production orders at status PrdnEnd and PrdnApp for one
' document type and location, each in an "Approve" table with a YN flag. UpdateData takes such a
' table back and works through the flagged orders inside one transaction per database. For each
' order it sets the status to PrdnApp, zeroes the order's open StockWip balances through
' UpdateWipItem, reprices the batch's ProductAr rows through GetCost, and writes an SND document
' and stock-ledger rows through UpdateSNDStock, which takes its document number from Get_Doc_ID.
' The helpers use the caller's connection and transaction and throw on failure, so the caller can
' roll both databases back together.
Imports System.Data.SqlClient
''' <summary>
''' The class keeps no fields between calls; every method builds its own commands, and the helpers
''' receive connections and transactions as arguments.
''' </summary>
Public Class dsProductionApprove

    ''' <summary>
    ''' Returns orders at status PrdnEnd whose ID does not appear as a grndocumentid in
    ''' ProductArWIP, limited to documents of type FormTag at location StrLocationID. IDs are cast
    ''' to varchar(50), so the returned table carries text keys. A Nothing argument is sent as an
    ''' empty string.
    ''' </summary>
    Public Function OpenBatches(ByVal FormTag As String, ByVal StrLocationID As String) As DataSet
        Dim objAdapter As New SqlDataAdapter
        Dim ObjCmd As New SqlCommand
        Dim objCon As SqlConnection
        Dim DbAccess As New DataBaseAccessSystem
        ' The connection comes from DataBaseAccessSystem, and this method closes it after the
        ' read.
        objCon = DbAccess.dbConnection
        Dim objDs As New DataSet
        Dim objex As Exception = Nothing
        Try
            Dim strSql As String
            strSql = " SELECT cast(ProductionOrder.SemiProductID as varchar(50)) as SemiProductID, cast(ProductionOrder.ProductionOrderID as varchar(50)) as ProductionOrderID, cast(Plant.PlantID as varchar(50)) as PlantID, Plant.Name, "
            strSql &= "  Product.Code As ProductCode,Product.Name AS ProductName,Code.Name AS CodeKaName,ProductionOrder.BatchNo, ProductionOrder.ContractorBatchNo, ProductionOrder.StatusProduction, ProductionOrder.ActualProductionQty, ProductionOrder.ActualYeild,"
            ' YN starts as 0 on every row; UpdateData acts only on rows whose YN the caller has
            ' changed to True or "Y".
            strSql &= "  ProductPlant.BatchSize, cast(0 as bit) as YN"
            strSql &= " FROM         ProductionOrder INNER JOIN"
            strSql &= " Plant ON ProductionOrder.PlantID = Plant.PlantID INNER JOIN"
            strSql &= " Product ON ProductionOrder.SemiProductID = Product.ProductID INNER JOIN"
            strSql &= " Code ON Product.UnitID = Code.CodeID INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID"
            strSql &= " INNER JOIN ProductPlant ON ProductionOrder.PlantID = ProductPlant.PlantID "
            strSql &= " AND ProductionOrder.SemiProductID = ProductPlant.SemiProductID"
            strSql = strSql & " Where ProductionOrder.StatusProduction ='PrdnEnd' and ProductionOrderID not in (Select grndocumentid from ProductArWIP ) and  Document.DocumentType=@FormTag and Document.LocationID=@LocationID"

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Parameters.AddWithValue("@FormTag", If(FormTag, ""))
                .Parameters.AddWithValue("@LocationID", If(StrLocationID, ""))
                .Connection = objCon
            End With
            If Not IsNothing(ObjCmd.Connection) Then
                objAdapter.SelectCommand = ObjCmd
                ' Fill opens the connection itself when it is closed and closes it again
                ' afterwards, so the close at the end of the method only has work to do if the
                ' connection came in already open.
                objAdapter.Fill(objDs, "Approve")
            End If
            ' Assigning to the function name sets the return value. Clearing objDs afterwards
            ' drops only the local reference, not the DataSet the caller receives.
            OpenBatches = objDs
            'Clean Up
            objDs = Nothing
            objAdapter = Nothing
            ObjCmd = Nothing
        Catch ex As Exception
            objDs = Nothing
            objAdapter = Nothing
            ObjCmd = Nothing
            objex = ex
        End Try
        ' This runs on both paths, because the Catch stores the exception instead of rethrowing it
        ' at once.
        If objCon.State = ConnectionState.Open Then
            objCon.Close()
        End If
        objCon = Nothing
        DbAccess = Nothing
        If Not (objex Is Nothing) Then
            ' A failure reaches the caller as an ApplicationException. Its message is the original
            ' message, a line break, then the class name and the name of the method that raised
            ' it. The original exception is not attached.
            Throw (New ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name))
        End If
        objex = Nothing

    End Function
    ''' <summary>
    ''' Uses the same joins, parameters and cleanup as OpenBatches, but lists orders already at
    ''' PrdnApp, which is the status UpdateData writes, and has no ProductArWIP exclusion.
    ''' </summary>
    Public Function CloseBatches(ByVal FormTag As String, ByVal StrLocationID As String) As DataSet
        Dim objAdapter As New SqlDataAdapter
        Dim ObjCmd As New SqlCommand
        Dim objcon As SqlConnection
        Dim DbAccess As New DataBaseAccessSystem
        objcon = DbAccess.dbConnection
        Dim objDs As New DataSet
        Dim objex As Exception = Nothing
        Try
            Dim strSql As String
            strSql = " SELECT cast(ProductionOrder.SemiProductID as varchar(50)) as SemiProductID, cast(ProductionOrder.ProductionOrderID as varchar(50)) as ProductionOrderID, cast(Plant.PlantID as varchar(50)) as PlantID, Plant.Name, "
            strSql &= "  Product.Code As ProductCode,Product.Name AS ProductName,Code.Name AS CodeKaName,ProductionOrder.BatchNo, ProductionOrder.ContractorBatchNo, ProductionOrder.StatusProduction, ProductionOrder.ActualProductionQty, ProductionOrder.ActualYeild,"
            strSql &= "  ProductPlant.BatchSize, cast(0 as bit) as YN"
            strSql &= " FROM         ProductionOrder INNER JOIN"
            strSql &= " Plant ON ProductionOrder.PlantID = Plant.PlantID INNER JOIN"
            strSql &= " Product ON ProductionOrder.SemiProductID = Product.ProductID INNER JOIN"
            strSql &= " Code ON Product.UnitID = Code.CodeID INNER JOIN Document ON ProductionOrder.DocumentID = Document.DocumentID"
            strSql &= " INNER JOIN ProductPlant ON ProductionOrder.PlantID = ProductPlant.PlantID "
            strSql &= " AND ProductionOrder.SemiProductID = ProductPlant.SemiProductID"
            strSql = strSql & " Where ProductionOrder.StatusProduction ='PrdnApp' and  Document.DocumentType=@FormTag and Document.LocationID=@LocationID"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Parameters.AddWithValue("@FormTag", If(FormTag, ""))
                .Parameters.AddWithValue("@LocationID", If(StrLocationID, ""))
                .Connection = objcon
            End With
            If Not IsNothing(ObjCmd.Connection) Then
                objAdapter.SelectCommand = ObjCmd
                objAdapter.Fill(objDs, "Approve")
            End If
            CloseBatches = objDs
            'Clean Up
            objDs = Nothing
            objAdapter = Nothing
            ObjCmd = Nothing
        Catch ex As Exception
            objDs = Nothing
            objAdapter = Nothing
            ObjCmd = Nothing
            objex = ex
        End Try
        If objcon.State = ConnectionState.Open Then
            objcon.Close()
        End If
        objcon = Nothing
        DbAccess = Nothing
        If Not (objex Is Nothing) Then
            Throw (New ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name))
        End If
        objex = Nothing

    End Function
    ''' <summary>
    ''' For every row in the "Approve" table, whatever its YN flag, posts only the SND receipt
    ''' through UpdateSNDStock within the shared SND transaction. It changes no status, StockWip row
    ''' or cost. Either all rows succeed or both transactions are rolled back.
    ''' </summary>
    Public Function UpdateData_New(ByVal DsInsert As DataSet) As String
        Dim DbAccess As New DataBaseAccessSystem
        Dim objMisc As New dsMiscelleanous
        Dim objCmd As New SqlCommand
        Dim objCon As SqlConnection
        Dim sReturnVal As String
        objCon = DbAccess.dbConnection
        ' BeginTransaction needs an open connection, so both DataBaseAccessSystem properties must
        ' return connections that are already open. Because both transactions start before the
        ' Try, a failure here leaves the method unwrapped and nothing below runs.
        Dim SqlTrans As SqlTransaction = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim SqlTrans_SND As SqlTransaction = DbAccess.dbConnection_SND_POSTING.BeginTransaction
        ' The SND connection is taken from the transaction so that the code at Last can close it.
        Dim objSndConn As SqlConnection = SqlTrans_SND.Connection
        Dim objex As Exception = Nothing
        Try

            ' An empty table commits both transactions with nothing in them and still reports
            ' success. A DataSet without an "Approve" table fails on this line, and the Catch
            ' rolls back and rethrows.
            If DsInsert.Tables("Approve").Rows.Count > 0 Then
                Dim sReturnID As String
                Dim i As Integer
                ' A caller's own table names the order ProdOrdId; the one OpenBatches and CloseBatches return names it ProductionOrderID.
                Dim sOrderColumn As String = IIf(DsInsert.Tables("Approve").Columns.Contains("ProdOrdId"), "ProdOrdId", "ProductionOrderID")

                For i = 0 To DsInsert.Tables("Approve").Rows.Count - 1

                    ' Passing SqlTrans_SND makes UpdateSNDStock post inside this method's SND
                    ' transaction and leave the commit and the closing of that connection to this
                    ' method.
                    sReturnID = UpdateSNDStock(objCon, SqlTrans, DsInsert.Tables("Approve").Rows(i).Item(sOrderColumn), SqlTrans_SND)
                    If sReturnID = "" Then
                        SqlTrans.Rollback()
                        SqlTrans_SND.Rollback()
                        sReturnVal = "Approved Failed"
                        ' The GoTo skips both commits; both transactions have already been rolled
                        ' back on the two lines above.
                        GoTo Last
                    End If


                Next
            End If
            SqlTrans.Commit()
            SqlTrans_SND.Commit()
            ' The success text begins with a space, and callers receive it exactly as written.
            sReturnVal = " Approved Successfully"
        Catch Ex As Exception
            ' sReturnVal gets the error text, but objex is rethrown after Last, so the caller
            ' receives the exception rather than this string.
            sReturnVal = "ERROR : " & Ex.Message
            SqlTrans.Rollback()
            SqlTrans_SND.Rollback()
            objCmd = Nothing
            objex = Ex
        End Try
' Last is reached both after a rollback in the loop and after the Try block; either way both
' connections are closed here.
Last:
        If objCon.State = ConnectionState.Open Then objCon.Close()
        If objSndConn.State = ConnectionState.Open Then objSndConn.Close()
        objCon = Nothing
        DbAccess = Nothing
        If Not (objex Is Nothing) Then
            Throw (New ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name))
        End If
        objex = Nothing
        Return sReturnVal
    End Function


    ''' <summary>
    ''' Approves the flagged rows inside one ReadCommitted transaction on the production
    ''' database and one on the SND database. A failing step rolls back every order of the call
    ''' on both.
    ''' </summary>
    Public Function UpdateData(ByVal DsInsert As DataSet) As String
        Dim DbAccess As New DataBaseAccessSystem
        Dim objMisc As New dsMiscelleanous
        Dim objCmd As New SqlCommand
        Dim objCon As SqlConnection
        Dim sReturnVal As String
        objCon = DbAccess.dbConnection
        ' Production work runs at ReadCommitted on objCon. The SND transaction uses the default
        ' isolation level of its own connection.
        Dim SqlTrans As SqlTransaction = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim SqlTrans_SND As SqlTransaction = DbAccess.dbConnection_SND_POSTING.BeginTransaction
        Dim objSndConn As SqlConnection = SqlTrans_SND.Connection
        Dim objex As Exception = Nothing
        Try

            ' As in UpdateData_New, an empty table commits both transactions and reports success,
            ' and a missing "Approve" table ends in the Catch.
            If DsInsert.Tables("Approve").Rows.Count > 0 Then
                Dim sReturnID As String
                Dim i As Integer
                ' A caller's own table names the order ProdOrdId; the one OpenBatches and CloseBatches return names it ProductionOrderID.
                Dim sOrderColumn As String = IIf(DsInsert.Tables("Approve").Columns.Contains("ProdOrdId"), "ProdOrdId", "ProductionOrderID")

                For i = 0 To DsInsert.Tables("Approve").Rows.Count - 1

                    ' Only rows flagged "Y" or True are approved; other rows are left as they are.
                    If Convert.ToString(DsInsert.Tables("Approve").Rows(i).Item("yn")) = "Y" OrElse Convert.ToString(DsInsert.Tables("Approve").Rows(i).Item("yn")) = Boolean.TrueString Then
                        ' sReturnID first holds the UPDATE text and is then reused to hold each
                        ' helper's result.
                        sReturnID = ""
                        sReturnID &= " Update ProductionOrder Set"
                        sReturnID = sReturnID & " StatusProduction = 'PrdnApp' "

                        sReturnID = sReturnID & " Where ProductionOrderID = @ProdOrdId"

                        With objCmd
                            'Set command object properties
                            .Connection = objCon
                            .CommandType = CommandType.Text
                            .CommandText = sReturnID
                            ' The same command object is reused for every flagged row, so the
                            ' previous row's parameter is cleared before this row's ID is bound.
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ProdOrdId", DsInsert.Tables("Approve").Rows(i).Item(sOrderColumn))
                            .Transaction = SqlTrans
                            ' The status change runs inside SqlTrans, so it is undone together
                            ' with the WIP, cost and SND steps if any of them fails.
                            .ExecuteNonQuery()
                        End With

                        sReturnID = ""
                        ' UpdateWipItem runs before GetCost, so GetCost's sums of
                        ' StockWip.OutQuantity already include the balancing rows UpdateWipItem
                        ' has just written in the same transaction.
                        sReturnID = UpdateWipItem(objCon, SqlTrans, DsInsert.Tables("Approve").Rows(i).Item(sOrderColumn))
                        ' Each helper returns its success text or throws. A throw skips these
                        ' checks and reaches the Catch, which also rolls back both transactions.
                        If sReturnID = "" Then
                            SqlTrans.Rollback()
                            SqlTrans_SND.Rollback()
                            sReturnVal = "Approved Failed"
                            GoTo Last
                        End If

                        sReturnID = ""
                        ' BatchNo and BatchSize come from the same row. GetCost uses BatchNo to
                        ' find the ProductAr rows to reprice and BatchSize as the divisor of the
                        ' raw-material share.
                        sReturnID = GetCost(objCon, SqlTrans, DsInsert.Tables("Approve").Rows(i).Item(sOrderColumn), DsInsert.Tables("Approve").Rows(i).Item("BatchNo"), DsInsert.Tables("Approve").Rows(i).Item("BatchSize"))
                        If sReturnID = "" Then
                            SqlTrans.Rollback()
                            SqlTrans_SND.Rollback()
                            sReturnVal = "Approved Failed"
                            GoTo Last
                        End If


                        ' The SND posting runs last for each order. A missing batch rate or any
                        ' other SND failure throws after the production changes are made but
                        ' before either commit.
                        sReturnID = UpdateSNDStock(objCon, SqlTrans, DsInsert.Tables("Approve").Rows(i).Item(sOrderColumn), SqlTrans_SND)
                        If sReturnID = "" Then
                            SqlTrans.Rollback()
                            SqlTrans_SND.Rollback()
                            sReturnVal = "Approved Failed"
                            GoTo Last
                        End If
                    End If

                Next
            End If
            ' The production transaction commits first and the SND one second; each commit is a
            ' separate call.
            SqlTrans.Commit()
            SqlTrans_SND.Commit()
            sReturnVal = " Approved Successfully"
        Catch Ex As Exception
            sReturnVal = "ERROR : " & Ex.Message
            SqlTrans.Rollback()
            SqlTrans_SND.Rollback()
            objCmd = Nothing
            objex = Ex
        End Try
' Last is reached both after a rollback in the loop and after the Try block; either way both
' connections are closed here.
Last:
        If objCon.State = ConnectionState.Open Then objCon.Close()
        If objSndConn.State = ConnectionState.Open Then objSndConn.Close()
        objCon = Nothing
        DbAccess = Nothing
        If Not (objex Is Nothing) Then
            Throw (New ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name))
        End If
        objex = Nothing
        Return sReturnVal
    End Function
    ''' <summary>
    ''' Reads from the production database the order's PTN lines of type 'BSR TRANSFER' for products
    ''' of one fixed product type that carry an SND product ID, along with their SND location,
    ''' company and line-of-business IDs. For each line with a non-empty SND_PROD_ID it looks up the
    ''' SND accounting year and the location, requires a batch rate, numbers a document through
    ''' Get_Doc_ID, and inserts one SNDDOCUMENT row plus ledger rows. If no lines match, nothing is
    ''' posted and success is returned.
    ''' </summary>
    Public Function UpdateSNDStock(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal sProductionOrderId As String, Optional ByVal SqlTrans_SND As SqlTransaction = Nothing) As String
        Dim objMisc As New dsMiscelleanous
        Dim ds As New DataSet
        Dim objAdapter As New SqlDataAdapter
        Dim ObjCmd As New SqlCommand
        Dim exe As Exception = Nothing
        'Start for SND DB
        Dim objSndConn As SqlConnection
        Dim DbAccess As New DataBaseAccessSystem
        ' The SND posting runs in the caller's SND transaction when one is given, and the caller
        ' commits or rolls it back with its own. Without one it runs on its own connection and
        ' transaction, committed at the end of this method.
        Dim blnOwnSND As Boolean = SqlTrans_SND Is Nothing
        If blnOwnSND Then SqlTrans_SND = DbAccess.dbConnection_SND_POSTING.BeginTransaction
        objSndConn = SqlTrans_SND.Connection

        Dim strSndDocID As String
        Dim ssql As String

        'End for Snd DB
        Try

            ssql = " Select SND_PROD_ID, comLocMstr.SND_LOC_ID, comcompanymstr.snd_com_id, comLineOfBusiness.Snd_LOB_ID, "
            ssql = ssql & " productar.BatchNo, DocumentDate as DOC_Date, ptnData.Quantity as REF_QTY ,Productar.LandedRate as Rate, ProductionOrder.ManufacturingDate as MfgDate, ProductionOrder.ExpiryDate"
            ssql = ssql & " from ProductionOrder "
            ssql = ssql & " inner join ProductionDocument on  ProductionOrder.ProductionOrderID=ProductionDocument.ProductionOrderID"
            ssql = ssql & " inner join PTNData on PTNData.DocumentID=ProductionDocument.DocumentID"
            ssql = ssql & " inner join Document on document.DocumentID=ptndata.DocumentID"
            ssql = ssql & " inner join PTNType on PTNData.PTNTypeID=PTNType.PTNTypeID"
            ssql = ssql & " inner join stock on stock.Stockid=PTNData.StockID"
            ssql = ssql & " inner join Productar on Productar.ProductArID=stock.ProductArID"
            ssql = ssql & " inner join Product on product.ProductID=Productar.ProductID"
            ssql = ssql & " inner join comLocMstr on comLocMstr.LocationID=productar.LocationID"
            ssql = ssql & " inner join comLineOfBusiness on Product.lobid=comLineOfBusiness.LOBID"
            ssql = ssql & " inner join comCompanyMstr on comCompanyMstr.CompanyID=comLocMstr.CompanyID"
            ssql = ssql & " Where product.producttypeid='50CCFEEB-EDBE-11D7-8C65-0008A141D63A' and  ptntype.Name='BSR TRANSFER' and (SND_PROD_ID is not null OR snd_PROD_ID<>'')" & " and ProductionOrder.ProductIonOrderID=@ProductionOrderId"

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = ssql
                .Parameters.AddWithValue("@ProductionOrderId", If(sProductionOrderId, ""))
                .Connection = ObjConn
                ' This read runs on the production connection inside the caller's transaction, so
                ' it sees the changes the caller has made but not yet committed.
                .Transaction = sqltrans
            End With

            If Not IsNothing(ObjCmd.Connection) Then
                objAdapter.SelectCommand = ObjCmd
                ' Each row is one PTN line. REF_QTY is its quantity, and DOC_Date is the date of
                ' the PTN document.
                objAdapter.Fill(ds, "SNDPRODUCT")
            End If

            If ds.Tables("SNDPRODUCT").Rows.Count > 0 Then
                For i As Integer = 0 To ds.Tables("SNDPRODUCT").Rows.Count - 1
                    With ds.Tables("SNDPRODUCT").Rows(i)
                        ' SND_PROD_ID is compared as text, and rows with an empty ID are skipped
                        ' without an error.
                        If .Item("SND_PROD_ID") <> "" Then
                            Dim sDocIde As String
                            Dim csSQL As String
                            Dim strYearID As String

                            ' The document date is placed into the text as a quoted MM/dd/yyyy
                            ' literal from DateInDBFormat. The year row whose range contains that
                            ' date gives Year_ID.
                            csSQL = " Select Year_ID from sndhoaccountingyear Where " & DateInDBFormat(.Item("DOC_DATE"), True) & " between year_begin and year_end "
                            With ObjCmd
                                .CommandType = CommandType.Text
                                .CommandText = csSQL
                                .Connection = objSndConn
                                .Transaction = SqlTrans_SND
                            End With
                            ' If no accounting year covers the date, ExecuteScalar returns Nothing
                            ' and ToString throws, which aborts the whole posting through the
                            ' Catch.
                            strYearID = ObjCmd.ExecuteScalar.ToString()

                            csSQL = " Select LOC_ACC_ID, LOC_STATE from sndholocation where loc_ID=@LocID"
                            ObjCmd.Parameters.Clear()
                            ObjCmd.Parameters.AddWithValue("@LocID", .Item("SND_LOC_ID"))
                            With ObjCmd
                                .CommandType = CommandType.Text
                                .CommandText = csSQL
                                .Connection = objSndConn
                                .Transaction = SqlTrans_SND
                            End With

                            If Not IsNothing(ObjCmd.Connection) Then
                                objAdapter.SelectCommand = ObjCmd
                                ' The Location table is cleared before each refill, so Rows(0)
                                ' below is this row's location. With no matching location, Rows(0)
                                ' throws and the posting aborts.
                                If ds.Tables.Contains("Location") Then ds.Tables("Location").Clear()
                                objAdapter.Fill(ds, "Location")
                            End If


                            csSQL = " Select Count(*) as No  "
                            csSQL = csSQL & " from SndBatchRate where prod_ID=@ProdID and loc_ID=@LocID and BATCH_ID=@BatchID and STATE_ID=@StateID"
                            ObjCmd.Parameters.Clear()
                            ObjCmd.Parameters.AddWithValue("@ProdID", .Item("SND_PROD_ID"))
                            ObjCmd.Parameters.AddWithValue("@LocID", .Item("SND_LOC_ID"))
                            ObjCmd.Parameters.AddWithValue("@BatchID", .Item("BatchNo"))
                            ' The batch rate is keyed by product, location, batch and the state of
                            ' the SND location, so the same four values must be bound again for
                            ' the ledger insert below.
                            ObjCmd.Parameters.AddWithValue("@StateID", ds.Tables("Location").Rows(0).Item("LOC_STATE"))

                            With ObjCmd
                                .CommandType = CommandType.Text
                                .CommandText = csSQL
                                .Connection = objSndConn
                                .Transaction = SqlTrans_SND
                            End With
                            ' A missing batch rate aborts the posting. The throw rolls back
                            ' the SND transaction, here or in the caller that passed it, and
                            ' through the wrapped exception the caller's transaction as well.
                            If ObjCmd.ExecuteScalar = 0 Then
                                Throw New System.ApplicationException("Please define Batch Rate in SND")
                            End If

                            ' The document key is company, location and line of business, then
                            ' "TGRN", "GR" and the year ID. The line of business is not trimmed.
                            ' For example, "C1", "L1", "B1" and year "Y1" give the prefix
                            ' "C1L1B1TGRNGRY1".
                            sDocIde = Trim(.Item("snd_com_id")) & Trim(.Item("snd_Loc_id")) & .Item("snd_Lob_id") & "TGRN" & "GR" & Trim(strYearID)
                            ' Get_Doc_ID returns a Double, and assigning it to the String
                            ' strSndDocID gives its plain digits, so 42 becomes "42".
                            strSndDocID = Get_Doc_ID("SND", .Item("snd_com_id"), .Item("snd_Loc_id"), .Item("snd_Lob_id"), "TGRN", "GR", Trim(strYearID), objSndConn, SqlTrans_SND, .Item("DOC_DATE"), .Item("snd_Lob_id"))

                            ' The number is left-padded with zeros to seven characters: "42"
                            ' becomes "0000042", and the example key becomes
                            ' "C1L1B1TGRNGRY10000042". A number longer than seven digits makes the
                            ' length passed to Left negative, and Left throws.
                            sDocIde = sDocIde & Left("0000000", Len("0000000") - Len(strSndDocID)) & strSndDocID
                            csSQL = "INSERT INTO [SNDDOCUMENT] ([DOC_ID], [LOC_ID], [COM_ID], [LOB_ID],"
                            csSQL &= " [DOC_TYPE], [DOC_SUB_TYPE],[DOC_NO], [USER_DOC_NO], "
                            csSQL &= " [YEAR_ID],[DOC_DATE], [REMARKS], [TAG_NO],"
                            csSQL &= " [USER_ID], [SYS_DATE], [REF_ID],[CURRENCYID],[ExchangeRate])"
                            csSQL &= " VALUES(@DocID,@LocID, "
                            csSQL &= " @ComID, @LobID,"
                            csSQL &= " 'TGRN','GR' "
                            ' DOC_NO and USER_DOC_NO both receive the unpadded number, while
                            ' DOC_ID receives the full padded key.
                            csSQL &= ", @DocNo,@DocNo "
                            csSQL &= ", @YearID,"
                            csSQL &= " " & DateInDBFormat(.Item("DOC_DATE"), True) & ""
                            csSQL &= ",''"
                            csSQL &= ", 'C001CF0800001','Adm',"
                            ' SYS_DATE is today's date as MM/dd/yyyy, while DOC_DATE is the date
                            ' of the PTN document.
                            csSQL &= " '" & Today.ToString("MM/dd/yyyy") & "'"
                            csSQL &= ", NULL , '6D4D986C-D338-11D5-B30E-0050BA899FDD','100') "
                            ObjCmd.Parameters.Clear()
                            ObjCmd.Parameters.AddWithValue("@DocID", Trim(sDocIde))
                            ObjCmd.Parameters.AddWithValue("@LocID", Trim(.Item("snd_Loc_id")))
                            ObjCmd.Parameters.AddWithValue("@ComID", Trim(.Item("snd_com_id")))
                            ObjCmd.Parameters.AddWithValue("@LobID", Trim(.Item("snd_Lob_id")))
                            ObjCmd.Parameters.AddWithValue("@DocNo", Trim(strSndDocID))
                            ObjCmd.Parameters.AddWithValue("@YearID", If(strYearID, ""))


                            With ObjCmd
                                .CommandType = CommandType.Text
                                .CommandText = csSQL
                                .Connection = objSndConn
                                .Transaction = SqlTrans_SND
                                .ExecuteNonQuery()
                            End With


                            'Start For Insert Ledger Table

                            csSQL = " Insert into sndStockLedger "
                            ' INSERT ... SELECT writes one ledger row for each SndBatchRate row
                            ' that matches the four keys counted above, so at least one row is
                            ' written. REF_QTY and IN_QTY are both the PTN quantity, OUT_QTY is 0,
                            ' and ACC_ID is the location's account.
                            csSQL = csSQL & " Select @DocID as  DOC_ID,'AA' as SEQ_ID, PROD_ID,LOC_ID,'SDMN' as COM_ID,@LobID as  LOB_ID,BATCH_ID,@AccID ACC_ID,null as INDENT_ID,'N' COMPOSITE," & DateInDBFormat(.Item("DOC_DATE"), True) & " as DOC_DATE,  "

                            ' The rates, MRP, NRP, UED and TRF are copied from the matching
                            ' batch-rate row, and DISC_PRICE repeats RATE4.
                            csSQL = csSQL & "@RefQty  as REF_QTY,0 as FREE_QTY,@RefQty as IN_QTY,0 as OUT_QTY,RATE4,'I' as SOURCE,NULL as REASON_ID,0 as TAX_RATE,0 as OCT_RATE,0 as DISC_RATE,Rate4 as DISC_PRICE,1 as SO_UNITS,1 as SHIPPER_NO,"
                            ' MfgDate and ExpiryDate are converted to DateTime for DateInDBFormat,
                            ' so a NULL date on the production order throws and aborts the
                            ' posting.
                            csSQL = csSQL & "MRP,NRP,UED,0 as INST_SP_PRICE,0 as SCHEME_SPECIAL_PRICE,NULL as SCHEME_TYPE,'N'IF_NEAR_EXPIRY_ALLOCATION,'N' as IS_TPG, NULL as  SCHEME_NO," & DateInDBFormat(.Item("MfgDate"), True) & " as MFG_DATE,"
                            csSQL = csSQL & "" & DateInDBFormat(.Item("ExpiryDate"), True) & " as   EXP_DATE,TRF,RATE1,RATE2,RATE3,RATE4,RATE5,RATE6,RATE7,RATE8,RATE9,0 as GRACE_PERIOD,'N' as IS_UCP,1 as CARTONS,"
                            csSQL = csSQL & "0 as LOOSES,'00000000-0000-0000-0000-000000000000' as PO_ID,NULL as PO_NO,0 as SP_DISC,0 as DISC_PER "
                            csSQL = csSQL & "from SndBatchRate where prod_ID=@ProdID and loc_ID=@LocID and BATCH_ID=@BatchID and STATE_ID=@StateID"
                            ObjCmd.Parameters.Clear()
                            ObjCmd.Parameters.AddWithValue("@DocID", If(sDocIde, ""))
                            ObjCmd.Parameters.AddWithValue("@LobID", .Item("SND_LOB_ID"))
                            ObjCmd.Parameters.AddWithValue("@AccID", ds.Tables("Location").Rows(0).Item("LOC_ACC_ID"))
                            ObjCmd.Parameters.AddWithValue("@RefQty", .Item("REF_QTY"))
                            ObjCmd.Parameters.AddWithValue("@ProdID", .Item("SND_PROD_ID"))
                            ObjCmd.Parameters.AddWithValue("@LocID", .Item("SND_LOC_ID"))
                            ObjCmd.Parameters.AddWithValue("@BatchID", .Item("BatchNo"))
                            ObjCmd.Parameters.AddWithValue("@StateID", ds.Tables("Location").Rows(0).Item("LOC_STATE"))


                            With ObjCmd
                                .CommandType = CommandType.Text
                                .CommandText = csSQL
                                .Connection = objSndConn
                                .Transaction = SqlTrans_SND
                                .ExecuteNonQuery()
                            End With

                            'End For SND For Ledger
                        End If
                    End With
                Next
            End If
            ' Only a transaction this method opened itself is committed here; a transaction passed
            ' in by the caller is left open for the caller to commit or roll back.
            If blnOwnSND Then SqlTrans_SND.Commit()
            ' Returning inside the Try still runs the Finally before control leaves the method.
            Return ("SucessFully")


        Catch ex As Exception
            If blnOwnSND Then SqlTrans_SND.Rollback()
            ObjCmd = Nothing
            ' The empty string is never returned, because exe is always set on this path and
            ' rethrown below. Callers see either the success text or an exception.
            UpdateSNDStock = ""
            exe = ex
        Finally
            ' The SND connection is closed only when this method opened it; a connection passed in
            ' through the caller's transaction stays open.
            If blnOwnSND Then objSndConn.Close()
        End Try
        If Not (exe Is Nothing) Then
            Throw (New ApplicationException(exe.Message & vbCrLf & TypeName(Me) & ":" & exe.TargetSite.Name))
        End If
        exe = Nothing
        Return UpdateSNDStock
    End Function
    'Added For SND
    Friend Function DateInDBFormat(ByVal dtDate As DateTime, _
 ByVal blnAppendQuotes As Boolean) As String
        ' This function will return the date in the format readable by SQL
        ' Server. This is to cope with the different date formats across
        ' different countries

        Dim intDay As Integer = dtDate.Day
        Dim intMonth As Integer = dtDate.Month
        Dim intYear As Integer = dtDate.Year
        Dim strDate As String

        ' The month, day and year is extracted from the date
        ' and this function concatenates them in a format expected by
        ' SQL Server

        If intMonth.ToString.Length = 1 Then
            strDate = "0" & intMonth.ToString & "/"
        Else
            strDate = intMonth.ToString & "/"
        End If

        ' The day is padded the same way, and the year is appended as it is, without padding.
        If intDay.ToString.Length = 1 Then
            strDate = strDate & "0" & intDay.ToString & "/" & intYear.ToString
        Else
            strDate = strDate & intDay.ToString & "/" & intYear.ToString
        End If

        If blnAppendQuotes Then
            strDate = "'" & strDate & "'"
        End If
        Return strDate

    End Function
    ''' <summary>
    ''' Returns the next serial number for the key made of module, company, location, line of
    ''' business, document type, sub-type and year, and records it in SndIBISCounter within the
    ''' caller's SND transaction. An existing counter is raised by one; a missing one is created at
    ''' 1.
    ''' </summary>
    Friend Function Get_Doc_ID(ByVal strMod_ID As String, _
       ByVal strCOM_ID As String, _
       ByVal strLOC_ID As String, _
       ByVal strLOB_ID As String, _
       ByVal strDOC_TYPE As String, _
       ByVal strDOC_SUB_TYPE As String, _
       ByVal strYear_Code As String, _
       ByVal conn_snd As SqlClient.SqlConnection, _
       ByVal objSqlTrans_snd As SqlClient.SqlTransaction, _
       ByVal dtLoginDate As DateTime, _
       ByVal strLoginLob As String) As Double

        Dim sSQL As String
        Dim dNewSRNO As Double
        Dim objexp As Exception = Nothing
        Dim objAdaptor_snd As New SqlClient.SqlDataAdapter
        Dim objnewds As New DataSet
        Dim objCmd As New SqlClient.SqlCommand
        Dim obj1 As New dsMiscelleanous
        Dim intQueryLogTime As Integer = 50


        Try
            ' Description: This function will generate the actual Document
            ' Number that will be used to store the document in the DB
            'Tag No in IBIS is having the Document_Number.
            '///////////////////// Start /////////////////////////////////////////////////////////////////////////////
            '////////////// Now Checking The Last DOCUMENT No from doctrackingposting table with match as on Company,Location,Line Of Business,Scope.
            sSQL = " select * from SndIBISCounter WITH (UPDLOCK) where MODULE_ID = @ModID "
            ' The UPDLOCK hint on the select above holds an update lock on the counter row until
            ' the SND transaction ends, so two postings running in parallel cannot read the same
            ' SRNO and issue the same number.
            sSQL = sSQL & " and COM_ID = @ComID"


            sSQL = sSQL & " and LOC_ID = @LocID and LOB_ID = @LobID "
            sSQL = sSQL & " and DOC_TYPE = @DocType and DOC_SUB_TYPE = @DocSubType "
            sSQL = sSQL & " and YEAR_ID = @YearID "
            objCmd = New SqlClient.SqlCommand(sSQL, conn_snd)
            AddCounterParameters(objCmd, strMod_ID, strCOM_ID, strLOC_ID, strLOB_ID, strDOC_TYPE, strDOC_SUB_TYPE, strYear_Code)
            objCmd.Transaction = objSqlTrans_snd
            objAdaptor_snd = New SqlClient.SqlDataAdapter(objCmd)

            objAdaptor_snd.Fill(objnewds, "Counter")
            ' Only the first matching row is used. Val reads SRNO, and text that is not numeric
            ' counts as 0.
            If objnewds.Tables(0).Rows.Count > 0 Then
                'Document Already Exits in DB.
                dNewSRNO = Val(objnewds.Tables(0).Rows(0).Item("SRNO")) + 1
                ' For example, if SRNO reads 41, the method returns 42 and this update sets the
                ' row to 42. Last_Transact_Date takes the date passed in as dtLoginDate, which
                ' UpdateSNDStock sets to the document date.
                sSQL = " Update  SndIBISCounter set SRNO = SRNO + 1 " & _
                       ",Last_Transact_Date = '" & dtLoginDate.ToString("MM/dd/yyyy") & "'" & _
                                    " WHERE " & _
                                    " module_id = @ModID" & _
                                    " AND   com_id  = @ComID" & _
                                    " AND   loc_id  =@LocID" & _
                                    " AND " & _
                                    " lob_id =@LobID" & _
                                    " AND  year_id  =@YearID" & _
                                    " AND   doc_type =@DocType" & _
                                    " AND " & _
                                    " doc_sub_type  =@DocSubType"
                objCmd.Dispose()
                ' A fresh command starts with no parameters, so the seven keys are bound again.
                ' CommandTimeout is measured in seconds.
                objCmd = New SqlClient.SqlCommand
                objCmd.CommandText = sSQL
                AddCounterParameters(objCmd, strMod_ID, strCOM_ID, strLOC_ID, strLOB_ID, strDOC_TYPE, strDOC_SUB_TYPE, strYear_Code)
                objCmd.CommandTimeout = intQueryLogTime
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = conn_snd
                objCmd.Transaction = objSqlTrans_snd
                objCmd.ExecuteNonQuery()

            Else
                'No document in the Doc Tracking table 
                '/////////////////////////Insert Query to SndIBISCounter
                sSQL = ""
                ' With no counter row yet, a new one is inserted with SRNO 1 and SERIES_START 0,
                ' and 1 is returned.
                sSQL = " insert into SndIBISCounter "
                sSQL = sSQL & " ( module_id, com_id, loc_id, lob_id, year_id, doc_type, doc_sub_type, srno ,LAST_TRANSACT_DATE, SERIES_START)"
                sSQL = sSQL & " values ( "
                sSQL = sSQL & " @ModID, "
                sSQL = sSQL & " @ComID, "
                sSQL = sSQL & " @LocID, "
                sSQL = sSQL & " @LobID, "
                sSQL = sSQL & " @YearID, "
                sSQL = sSQL & " @DocType, "
                sSQL = sSQL & " @DocSubType, "
                sSQL = sSQL & " 1, "
                sSQL = sSQL & "'" & dtLoginDate.ToString("MM/dd/yyyy") & "'"

                sSQL = sSQL & ",  0 ) "

                objCmd.Dispose()
                objCmd = New SqlClient.SqlCommand
                objCmd.CommandText = sSQL
                AddCounterParameters(objCmd, strMod_ID, strCOM_ID, strLOC_ID, strLOB_ID, strDOC_TYPE, strDOC_SUB_TYPE, strYear_Code)
                objCmd.CommandTimeout = intQueryLogTime
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = conn_snd
                objCmd.Transaction = objSqlTrans_snd
                objCmd.ExecuteNonQuery()
                dNewSRNO = 1
            End If

            ' On failure the function value would stay at 0, but the throw below means the caller
            ' never receives it.
            Get_Doc_ID = dNewSRNO


        Catch Exp As Exception
            objexp = Exp
        End Try
        'Clean Up
        objAdaptor_snd = Nothing
        objnewds = Nothing
        objCmd = Nothing
        obj1 = Nothing
        If Not (objexp Is Nothing) Then
            Throw (New ApplicationException(objexp.Message & vbCrLf & TypeName(Me) & ":" & objexp.TargetSite.Name))
        End If
        objexp = Nothing

    End Function

    ''' <summary>
    ''' The select, update and insert all bind the seven counter keys through this method, so they
    ''' match the same row. A Nothing value is sent as an empty string.
    ''' </summary>
    Private Sub AddCounterParameters(ByVal cmd As SqlClient.SqlCommand, ByVal strMod_ID As String, ByVal strCOM_ID As String, _
       ByVal strLOC_ID As String, ByVal strLOB_ID As String, ByVal strDOC_TYPE As String, _
       ByVal strDOC_SUB_TYPE As String, ByVal strYear_Code As String)
        cmd.Parameters.AddWithValue("@ModID", If(strMod_ID, ""))
        cmd.Parameters.AddWithValue("@ComID", If(strCOM_ID, ""))
        cmd.Parameters.AddWithValue("@LocID", If(strLOC_ID, ""))
        cmd.Parameters.AddWithValue("@LobID", If(strLOB_ID, ""))
        cmd.Parameters.AddWithValue("@DocType", If(strDOC_TYPE, ""))
        cmd.Parameters.AddWithValue("@DocSubType", If(strDOC_SUB_TYPE, ""))
        cmd.Parameters.AddWithValue("@YearID", If(strYear_Code, ""))
    End Sub

    ''' <summary>
    ''' Unless Check_MLRecovered finds a qualifying stage, this closes every open StockWip balance
    ''' of the order. For each group with a non-zero net balance it inserts a row with InQuantity 0
    ''' and OutQuantity equal to that balance, which brings the group's net to zero. Returns
    ''' "SUCCESSFUL" whether or not anything was written, and throws on failure.
    ''' </summary>
    Public Function UpdateWipItem(ByVal ObjConn As SqlClient.SqlConnection, ByVal sqltrans As SqlClient.SqlTransaction, ByVal sProductionOrderId As String) As String
        Dim objMisc As New dsMiscelleanous
        Dim ds As New DataSet
        Dim objAdapter As New SqlDataAdapter
        Dim ObjCmd As New SqlCommand
        Dim exe As Exception = Nothing
        Try
            Dim strSQl As String
            Dim stockwipID As String
            Dim i As Integer
            ' When Check_MLRecovered returns True, no StockWip row is touched and success is still
            ' returned.
            If Not (Check_MLRecovered(ObjConn, sqltrans, sProductionOrderId)) Then
                strSQl = ""
                strSQl = " SELECT cast(DocumentID as varchar(50)) as DocumentID , cast(PlantID as varchar(50)) as PlantID,cast(ProductionOrderID as varchar(50)) as ProductionOrderID, cast(ProductID as varchar(50)) as ProductID, cast(ProductArID as varchar(50)) as ProductArID, SUM(ISNULL(InQuantity,0) - IsNull(OutQuantity,0)) AS BalQty"
                strSQl = strSQl & " ,cast(BomStageID as varchar(50)) as BomStageID From StockWip"
                strSQl = strSQl & " where ProductionOrderID = @ProductionOrderId"
                ' Grouping by document, plant, order, product, ProductAr and stage closes each
                ' combination separately, each with its own row.
                strSQl = strSQl & " GROUP BY DocumentID, PlantID, ProductionOrderID,  ProductID, ProductArID,BomStageID"
                ' Groups that already net to zero are left out, so running this a second time on
                ' the same order writes nothing.
                strSQl = strSQl & " Having Sum(IsNull(InQuantity,0) - IsNull(OutQuantity,0)) <> 0"

                With ObjCmd
                    'Set command object properties
                    .CommandType = CommandType.Text
                    .CommandText = strSQl
                    .Parameters.AddWithValue("@ProductionOrderId", If(sProductionOrderId, ""))
                    .Connection = ObjConn
                    .Transaction = sqltrans
                End With

                If Not IsNothing(ObjCmd.Connection) Then
                    objAdapter.SelectCommand = ObjCmd
                    objAdapter.Fill(ds, "StockWip")
                End If

                For i = 0 To ds.Tables("StockWip").Rows.Count - 1
                    ' Each new row takes a fresh ID from objMisc.GetNewID on the same connection
                    ' and transaction.
                    stockwipID = objMisc.GetNewID(ObjConn, sqltrans)
                    strSQl = ""
                    strSQl = strSQl & " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID],"
                    strSQl = strSQl & " [ProductionOrderID], [BomStageID], [ProductID], [ProductArID],"
                    strSQl = strSQl & " [Source], [InQuantity], [OutQuantity], [Status]) "
                    strSQl = strSQl & " VALUES( "
                    strSQl = strSQl & " '" & stockwipID & "', "
                    With ds.Tables("StockWip").Rows(i)
                        strSQl = strSQl & " '" & .Item("DocumentID") & "', "
                        strSQl = strSQl & " '" & .Item("PlantID") & "', "
                        strSQl = strSQl & " '" & .Item("ProductionOrderID") & "', "
                        ' NULL stage and ProductAr IDs are written as SQL NULL rather than as
                        ' quoted text.
                        If IsDBNull(.Item("BomStageID")) Then strSQl = strSQl & " NULL, " Else strSQl = strSQl & " '" & .Item("BomStageID") & "', "
                        strSQl = strSQl & " '" & .Item("ProductID") & "', "
                        If IsDBNull(.Item("ProductArID")) Then strSQl = strSQl & " NULL, " Else strSQl = strSQl & " '" & .Item("ProductArID") & "', "
                        strSQl = strSQl & " 'K', " 'Source 'I' Indenting 'K' Snd ' Oracle
                        strSQl = strSQl & " 0, "   'Inquantiry
                        ' For example, In 100 and Out 70 give a BalQty of 30, so Out 30 is written
                        ' and the group then nets to zero. A balance of -5 is written as Out -5,
                        ' which also closes the group.
                        strSQl = strSQl & " " & .Item("BalQty") & ", "
                        strSQl = strSQl & " 'Updated') "
                        With ObjCmd
                            'Set command object properties
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = strSQl
                            .Transaction = sqltrans
                            .ExecuteNonQuery()
                        End With
                    End With
                Next
            End If
            Return ("SUCCESSFUL")
        Catch exp As Exception
            UpdateWipItem = ""
            exe = exp
        End Try
        If Not (exe Is Nothing) Then
            Throw (New ApplicationException(exe.Message & vbCrLf & TypeName(Me) & ":" & exe.TargetSite.Name))
        End If
        exe = Nothing
        Return UpdateWipItem
    End Function
    ''' <summary>
    ''' Returns True when at least one ProductionOrderStage row of the order joins a Product of one
    ''' fixed product type, and False when there is none.
    ''' </summary>
    Public Function Check_MLRecovered(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal tstrProductionOrderID As String) As Boolean
        Dim sSql As String
        Dim objAdapter As New SqlDataAdapter
        Dim ObjCmd As New SqlCommand
        Dim objSqrdr As SqlDataReader = Nothing
        Dim exe As Exception = Nothing
        Dim blnRecover As Boolean
        Try
            blnRecover = False
            sSql = ""

            sSql = " Select ProductionOrderStage.* From ProductionOrderStage INNER JOIN Product ON ProductionOrderStage.ProductID = Product.ProductID "
            sSql = sSql & " Where ProductionOrderStage.ProductionOrderID = @ProductionOrderID And Product.ProductTypeID = '{ABF5400F-D5D5-4A31-BAFF-4F860423AF3D}'"
            With ObjCmd
                'Set command object properties
                .CommandType = CommandType.Text
                .CommandText = sSql
                .Parameters.AddWithValue("@ProductionOrderID", If(tstrProductionOrderID, ""))
                .Connection = ObjConn
                .Transaction = sqltrans
            End With

            ' Only the presence of rows matters, so HasRows is checked without reading any row.
            objSqrdr = ObjCmd.ExecuteReader(CommandBehavior.Default)
            If objSqrdr.HasRows = True Then
                blnRecover = True
            Else
                blnRecover = False
            End If
            ' The reader must be closed before the caller runs further commands on the same
            ' connection, because a connection cannot run another command while a reader is open
            ' on it.
            objSqrdr.Close()
        Catch ex As Exception
            ObjCmd = Nothing
            If Not objSqrdr Is Nothing Then objSqrdr.Close()
            exe = ex
        End Try
        If Not (exe Is Nothing) Then
            Throw (New ApplicationException(exe.Message & vbCrLf & TypeName(Me) & ":" & exe.TargetSite.Name))
        End If
        exe = Nothing
        Return (blnRecover)

    End Function

    ''' <summary>
    ''' Computes a new LandedRate for each product whose ProductAr batch number equals Batchno and
    ''' writes it back. The rate is the order's raw-material cost shared by plan quantity and pack
    ''' size over the batch size, plus that product's packing-material cost, all divided by the
    ''' actual quantity. Returns "Successfull" or throws.
    ''' </summary>
    Public Function GetCost(ByVal ObjConn As SqlClient.SqlConnection, ByVal sqltrans As SqlClient.SqlTransaction, ByVal ProdOrderID As String, ByVal Batchno As String, ByVal Batchsize As String) As String
        Dim objAdapter As New SqlDataAdapter
        Dim ObjCmd As New SqlCommand
        Dim objSqrdr As SqlDataReader = Nothing
        Dim exe As Exception = Nothing
        Dim sSql As String
        Dim ds As New DataSet
        Dim i As Integer
        Dim RMCost, PMCost As Double
        Try

            sSql = ""
            sSql = " SELECT SUM(StockWip.OutQuantity * ProductAr.LandedRate) AS RMCost, Bom.Name AS Bname, StockWip.ProductionOrderID"
            sSql = sSql & ", Bom.BomID FROM StockWip INNER JOIN"
            sSql = sSql & "  BomStage ON StockWip.BomStageID = BomStage.BomStageID INNER JOIN"
            sSql = sSql & "  Code ON BomStage.StageID = Code.CodeID INNER JOIN"
            sSql = sSql & "  Bom ON BomStage.BomID = Bom.BomID INNER JOIN"
            sSql = sSql & "  Product ON StockWip.ProductID = Product.ProductID INNER JOIN"
            sSql = sSql & "  ProductAr ON StockWip.ProductArID = ProductAr.ProductArID INNER JOIN"
            sSql = sSql & "   ProductionOrderStage ON BomStage.BomStageID = ProductionOrderStage.BomStageID AND "
            sSql = sSql & "  StockWip.ProductionOrderID = ProductionOrderStage.ProductionOrderID"
            sSql = sSql & " WHERE (StockWip.ProductionOrderID = @ProdOrderID)"
            sSql = sSql & " AND (Code.CodeTypeID = '{1F30245F-37C3-11D6-B3A7-0050BA899FDD}')"
            sSql = sSql & " GROUP BY Bom.Code, Bom.Name, StockWip.ProductionOrderID, Bom.BomID"
            sSql = sSql & " ORDER BY Bom.Code"
            With ObjCmd
                'Set command object properties
                .CommandType = CommandType.Text
                .CommandText = sSql
                .Parameters.AddWithValue("@ProdOrderID", If(ProdOrderID, ""))
                ' @Batchno is not used by this first query. The parameters stay on ObjCmd, which
                ' is reused without clearing, so the later queries can refer to @ProdOrderID and
                ' @Batchno.
                .Parameters.AddWithValue("@Batchno", If(Batchno, ""))
                .Connection = ObjConn
                .Transaction = sqltrans
            End With

            objSqrdr = ObjCmd.ExecuteReader(CommandBehavior.Default)
            If objSqrdr.HasRows = True Then
                While objSqrdr.Read
                    ' Only the first row is read, and ORDER BY Bom.Code makes that the BOM with
                    ' the lowest code. Its sum of OutQuantity times LandedRate is RMCost, and a
                    ' NULL sum counts as 0.
                    RMCost = CType(IIf(IsDBNull(objSqrdr.Item("RMCost")) = True, 0, objSqrdr.Item("RMCost")), Double)
                    Exit While
                End While
            Else
                RMCost = CType(0, Double)
            End If
            ' The reader is closed before the same command and connection run the next query.
            objSqrdr.Close()

            sSql = ""
            sSql = " SELECT Product.Name, cast(Product.ProductID as varchar(50)) as ProductID, cast(ProductAr.ProductArID as varchar(50)) as ProductArID, ProductAr.ArNumber,"
            sSql = sSql & " ProductAr.ApprovedQty,ProductAr.LandedRate FROM Product INNER JOIN"
            sSql = sSql & " ProductAr ON Product.ProductID = ProductAr.ProductID"
            sSql = sSql & " WHERE (ProductAr.ArNumber = @Batchno)"

            With ObjCmd
                'Set command object properties
                .CommandType = CommandType.Text
                .CommandText = sSql
                .Connection = ObjConn
                .Transaction = sqltrans
            End With

            If Not IsNothing(ObjCmd.Connection) Then
                objAdapter.SelectCommand = ObjCmd
                objAdapter.Fill(ds, "ProductAr")
            End If

            ' If no ProductAr row carries the batch number, nothing is repriced and success is
            ' returned.
            If ds.Tables("ProductAr").Rows.Count > 0 Then
                For i = 0 To ds.Tables("ProductAr").Rows.Count - 1
                    ds.Tables("ProductAr").DefaultView.RowFilter = ""
                    ' The filter finds the first row of the current product, so rows repeating a
                    ' product recompute and rewrite the same rate.
                    ds.Tables("ProductAr").DefaultView.RowFilter = " ProductID = '" & ds.Tables("ProductAr").Rows(i).Item("ProductID") & "'"
                    If ds.Tables("ProductAr").DefaultView.Count > 0 Then
                        ' The product's current LandedRate is the default. If no packing-material
                        ' row is found, the update below writes this same value back.
                        PMCost = CType(IIf(IsDBNull(ds.Tables("ProductAr").DefaultView.Item(0).Item("LandedRate")) = True, 0, ds.Tables("ProductAr").DefaultView.Item(0).Item("LandedRate")), Double)
                        sSql = ""
                        sSql = "SELECT     SUM(StockWip.OutQuantity * ProductAr.LandedRate) AS PMCost, ProductAr.ArNumber, Product.Name AS PName, cast(BomStage.BomStageID as varchar(50)) as BomStageID, "
                        sSql = sSql & "  cast(Product.ProductID as varchar(50)) as ProductID, cast(Bom.BomID as varchar(50)) as BomID, ProductionOrderProduct.PlanQuantity, ProductionOrderProduct.ActualQuantity, ProductPack.Packsize"
                        sSql = sSql & "  FROM StockWip INNER JOIN BomStage ON StockWip.BomStageID = BomStage.BomStageID INNER JOIN"
                        sSql = sSql & "  Bom ON BomStage.BomID = Bom.BomID INNER JOIN"
                        sSql = sSql & "  ProductionOrderProduct ON Bom.BomID = ProductionOrderProduct.BomId AND "
                        sSql = sSql & "  StockWip.ProductionOrderID = ProductionOrderProduct.ProductionOrderID INNER JOIN"
                        sSql = sSql & "  ProductAr ON StockWip.ProductArID = ProductAr.ProductArID INNER JOIN"
                        sSql = sSql & "  Product ON Bom.ProductID = Product.ProductID INNER JOIN"
                        sSql = sSql & "  ProductionOrder ON ProductionOrderProduct.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
                        sSql = sSql & "  ProductPack ON ProductionOrder.SemiProductID = ProductPack.SemiProductID AND Product.ProductID = ProductPack.ProductID"
                        sSql = sSql & "  WHERE (StockWip.ProductionOrderID = @ProdOrderID) "
                        ' Rows with the status New or Rcll in ProductionOrderProduct are left out
                        ' of the packing-material sum.
                        sSql = sSql & "  AND (Product.ProductID = '" & ds.Tables("ProductAr").DefaultView.Item(0).Item("ProductID") & "') AND productionOrderproduct.Status not in ('New','Rcll') "
                        sSql = sSql & "  GROUP BY Bom.Code, Bom.Name, ProductAr.ArNumber, ProductAr.LandedRate, BomStage.StageOrder, Product.Name, BomStage.BomStageID, "
                        sSql = sSql & "  Product.ProductID, Bom.BomID, ProductionOrderProduct.PlanQuantity, ProductionOrderProduct.ActualQuantity, ProductPack.Packsize"
                        sSql = sSql & "  ORDER BY Bom.Code"
                        With ObjCmd
                            'Set command object properties
                            .CommandType = CommandType.Text
                            .CommandText = sSql
                            .Connection = ObjConn
                            .Transaction = sqltrans
                        End With

                        If Not IsNothing(ObjCmd.Connection) Then
                            objAdapter.SelectCommand = ObjCmd
                            ' PMDetails is not cleared between products, so rows accumulate across
                            ' the loop. The filter below narrows them to the current product, and
                            ' Item(0) takes its first row.
                            objAdapter.Fill(ds, "PMDetails")
                        End If

                        If ds.Tables("PMDetails").Rows.Count > 0 Then
                            ds.Tables("PMDetails").DefaultView.RowFilter = ""
                            ds.Tables("PMDetails").DefaultView.RowFilter = " ProductID = '" & ds.Tables("ProductAr").DefaultView.Item(0).Item("ProductID") & "'"
                            If ds.Tables("PMDetails").DefaultView.Count > 0 Then
                                Dim dRMCostShare As Double
                                ' Val reads these fields, so empty or non-numeric text counts as
                                ' 0. For example, RMCost 1000, plan quantity 500, pack size 2 and
                                ' a batch size of 1000 give a share of 1000*500*2/1000 = 1000.
                                dRMCostShare = RMCost * Val(ds.Tables("PMDetails").DefaultView.Item(0).Item("PlanQuantity")) * Val(ds.Tables("PMDetails").DefaultView.Item(0).Item("Packsize"))
                                dRMCostShare = dRMCostShare / Val(Batchsize)
                                ' Continuing the example, a PMCost of 200 and an actual quantity
                                ' of 480 give a new rate of (1000 + 200) / 480 = 2.5.
                                PMCost = (dRMCostShare + Val(ds.Tables("PMDetails").DefaultView.Item(0).Item("PMCost"))) / Val(ds.Tables("PMDetails").DefaultView.Item(0).Item("ActualQuantity"))
                            End If
                        End If

                        sSql = ""
                        sSql = sSql & " Update ProductAr Set "
                        ' The update is limited to the current product and the batch number, which
                        ' is bound through the @Batchno parameter left on the command from the
                        ' first query.
                        sSql = sSql & " LandedRate = " & PMCost & ""
                        sSql = sSql & " Where ProductID = '" & ds.Tables("ProductAr").DefaultView.Item(0).Item("ProductID") & "'"
                        sSql = sSql & " And ArNumber = @Batchno"
                        With ObjCmd
                            .Connection = ObjConn
                            .CommandType = CommandType.Text
                            .CommandText = sSql
                            .Transaction = sqltrans
                            .ExecuteNonQuery()
                        End With

                    End If
                Next
            End If
            Return ("Successfull")
        Catch ex As Exception
            GetCost = ""
            exe = ex
        End Try
        If Not (exe Is Nothing) Then
            Throw (New ApplicationException(exe.Message & vbCrLf & TypeName(Me) & ":" & exe.TargetSite.Name))
        End If
        exe = Nothing
        Return GetCost
    End Function
End Class
