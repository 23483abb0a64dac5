' Data access for a product-batch screen: each public method gets its own connection from
' DataBaseAccessSystem and runs SQL Server statements through one reused SqlCommand. It returns a
' DataSet, a value or a status string. Lookups fill named tables (Division, Supplier, find,
' Product) for the caller. getExpDate and getIsEnableBatch read a product's ShelfLifeInMonths, and
' CmdSave_Click and CmdDelete_Click change ProductBatch, and on save also ProductAR, inside one
' transaction. The class keeps no state between calls, and each method catches errors raised in
' its Try block, closes the connection, then rethrows them as an ApplicationException.
Imports System.Data.SqlClient
Public Class dsSpBatch

    ''' <summary>
    ''' Fills two lookup tables for one company in a single DataSet: Division (lines of business
    ''' with ISCOMPANYLOB 'N') and Supplier, both ordered by name. Ids are cast to varchar(100) so
    ''' they come back as strings, and a null company id is sent as an empty string.
    ''' </summary>
    Public Function frmSpBatch_Load(ByVal gStrComPanyID As String) As DataSet
        Dim strSsql As String = ""
        Dim DstBatch As New DataSet
        Dim Exc As Exception = Nothing
        Dim DbAcc As New DataBaseAccessSystem
        Dim CnBatch As SqlClient.SqlConnection = DbAcc.dbConnection()
        Dim CmBatch As New SqlCommand()
        Dim daBatch As New SqlDataAdapter

        Try
            strSsql = "select cast(lobid as varchar(100)) as LobID, LobName AS LobName from comLineOfBusiness " & _
                      "where CompanyID = @CompanyID And ISCOMPANYLOB = 'N' Order by LobName"
            With CmBatch
                .Connection = CnBatch
                .CommandType = CommandType.Text
                .CommandText = strSsql
            End With
            CmBatch.Parameters.Clear()
            CmBatch.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrComPanyID, "")

            daBatch.SelectCommand = CmBatch
            ' Fill opens the connection if it is closed and restores its prior state afterwards;
            ' the check after the Try closes it if it is still open.
            daBatch.Fill(DstBatch, "Division")

            ' The command is reused without clearing its parameters, so the @CompanyID value added
            ' above also filters the suppliers.
            strSsql = "select cast(SupplierID as varchar(100)) as SupplierID,SupplierName from comsuppmstr " & _
                        " where CompanyID = @CompanyID order by suppliername"
            With CmBatch
                .Connection = CnBatch
                .CommandType = CommandType.Text
                .CommandText = strSsql
            End With

            daBatch.SelectCommand = CmBatch
            daBatch.Fill(DstBatch, "Supplier")

            frmSpBatch_Load = DstBatch
        Catch ex As Exception
            ' This Nothing is not what the caller receives, because the exception kept in Exc is
            ' rethrown after cleanup.
            frmSpBatch_Load = Nothing
            DstBatch = Nothing
            Exc = ex
        End Try

        ' Cleanup runs on success and failure alike, since the exception was caught rather than
        ' left to propagate.
        If CnBatch.State = ConnectionState.Open Then
            CnBatch.Close()
        End If
        CnBatch = Nothing
        DbAcc = Nothing
        CmBatch = Nothing
        DstBatch = Nothing
        daBatch = Nothing
        If Not Exc Is Nothing Then
            ' TargetSite names the method where the exception was raised, which may be inside
            ' SqlClient rather than this function.
            Throw New ApplicationException(Exc.Message + ControlChars.NewLine + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing

    End Function

    ''' <summary>
    ''' Searches batches by any mix of product, supplier, batch and rate. An empty or null argument
    ''' drops its filter, since VB treats Nothing as equal to "". With no filters every batch is
    ''' returned, ordered by BatchID, in table "find".
    ''' </summary>
    Public Function cmdFind_Click(ByVal strProduct As String, ByVal strManufacturer As String, _
                                  ByVal strBatchName As String, ByVal strRate As String, _
                                  ByVal gStrComPanyID As String) As DataSet
        Dim strSsql As String = ""
        Dim strwhere As String = ""
        Dim DstBatch As New DataSet
        Dim Exc As Exception = Nothing
        Dim DbAcc As New DataBaseAccessSystem
        Dim CnBatch As SqlClient.SqlConnection = DbAcc.dbConnection()
        Dim CmBatch As New SqlCommand()
        Dim daBatch As New SqlDataAdapter

        Try
            CmBatch.Parameters.Clear()

            If strProduct <> "" Then
                ' Each filter starts with " and " so they can be chained; the leading one is cut
                ' off below.
                strSsql = strSsql & " and pb.ProductID = @ProductID "
                CmBatch.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = strProduct
            End If

            If strManufacturer <> "" Then
                strSsql = strSsql & " and pb.SupplierID = @SupplierID "
                CmBatch.Parameters.Add("@SupplierID", SqlDbType.VarChar).Value = strManufacturer
            End If

            If strBatchName <> "" Then
                strSsql = strSsql & " and pb.BatchID = @BatchID "
                CmBatch.Parameters.Add("@BatchID", SqlDbType.VarChar).Value = strBatchName
            End If

            If strRate <> "" Then
                strSsql = strSsql & " and pb.Rate = @Rate "
                CmBatch.Parameters.Add("@Rate", SqlDbType.VarChar).Value = strRate
            End If

            If strSsql <> "" Then
                ' Substring(4) drops the first four characters, " and", so with only a rate given
                ' " and pb.Rate = @Rate " becomes " where  pb.Rate = @Rate ".
                strSsql = " where " & strSsql.Substring(4, strSsql.Length - 4)
            End If

            strwhere = strSsql
            ' Product is an inner join, so a batch whose ProductID has no product row is left out;
            ' the supplier is a left join and its columns may be null.
            strSsql = " select cast(pb.ProductBatchID as varchar(100)) as ProductBatchID, " & _
                      " cast(pb.ProductID as varchar(100)) as ProductID, p.Name as ProductName, pb.BatchID as Batch, " & _
                      " pb.MfgDate, pb.ExpDate, cast (pb.SupplierID as varchar(100)) as SupplierID, " & _
                      " s.SupplierName, pb.Rate from productbatch pb  inner join product p on pb.ProductID = p.ProductID " & _
                      " left outer join comSuppMstr s on pb.SupplierID = s.SupplierID "

            If gStrComPanyID <> "" Then
                ' This text lands before the WHERE, right after the left join's ON clause, so it
                ' narrows which supplier rows are joined rather than which batches come back. A
                ' batch whose supplier belongs to another company still appears, with null
                ' supplier columns.
                strSsql = strSsql & " and s.CompanyID = @CompanyID"
                CmBatch.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrComPanyID
            End If
            strSsql = strSsql & strwhere & " Order by pb.BatchID "

            With CmBatch
                .Connection = CnBatch
                .CommandType = CommandType.Text
                .CommandText = strSsql
            End With

            daBatch.SelectCommand = CmBatch
            daBatch.Fill(DstBatch, "find")

            cmdFind_Click = DstBatch
        Catch ex As Exception
            cmdFind_Click = Nothing
            Exc = ex
        End Try

        If CnBatch.State = ConnectionState.Open Then
            CnBatch.Close()
        End If
        CnBatch = Nothing
        DbAcc = Nothing
        CmBatch = Nothing
        DstBatch = Nothing
        daBatch = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message + ControlChars.NewLine + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing

    End Function

    ''' <summary>
    ''' Computes an expiry date on the server from the product's ShelfLifeInMonths and the given
    ''' manufacturing date, using two scalar queries on one command.
    ''' </summary>
    Public Function getExpDate(ByVal strMfg As Date, ByVal strProduct As String) As DateTime
        Dim strSsql As String = ""
        Dim strShelf As String = ""
        Dim ExpDate As DateTime
        Dim Exc As Exception = Nothing
        Dim DbAcc As New DataBaseAccessSystem
        Dim CnBatch As SqlClient.SqlConnection = DbAcc.dbConnection()
        Dim CmBatch As New SqlCommand()

        Try
            strSsql = ""
            With CmBatch
                .Connection = CnBatch
                .CommandText = strSsql
                .CommandType = CommandType.Text
            End With

            strSsql = "select ShelfLifeInMonths from product where ProductID = @ProductID"
            CmBatch.CommandText = strSsql
            CmBatch.Parameters.Clear()
            CmBatch.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProduct, "")
            ' ExecuteScalar's object is converted to a string here, and that text is placed into
            ' the next statement as the month count.
            strShelf = CmBatch.ExecuteScalar

            ' The day is subtracted before the months are added. Because DATEADD(month) clamps to
            ' the month's end, the order changes results. For a product made on 1 March with a
            ' 1-month shelf life, this gives 28 March, whereas adding first would give 31 March.
            ' The date is sent as a typed date parameter, so no culture format is involved.
            strSsql = "select DATEADD(month," & strShelf & ",DATEADD(day,-1,@MfgDate))"
            CmBatch.CommandText = strSsql
            ' Parameters are not cleared first, so @ProductID stays in the collection; the second
            ' statement simply does not refer to it.
            CmBatch.Parameters.Add("@MfgDate", SqlDbType.DateTime).Value = strMfg
            ' With a shelf life of 12, the result is the manufacturing date moved back one day and
            ' then forward twelve months.
            ExpDate = CmBatch.ExecuteScalar

            getExpDate = ExpDate

        Catch ex As Exception
            getExpDate = Nothing
            Exc = ex
        End Try

        If CnBatch.State = ConnectionState.Open Then
            CnBatch.Close()
        End If
        CnBatch = Nothing
        DbAcc = Nothing
        CmBatch = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message + ControlChars.NewLine + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing
    End Function

    ''' <summary>
    ''' Saves the first row of the "ProductBatch" table in dstFlx. A null ProductBatchID means
    ''' insert, otherwise update. All statements share one transaction, so a duplicate or an error
    ''' undoes the whole save. The result is a success or duplicate message, and errors are
    ''' rethrown.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet) As String
        Dim strSsql As String = ""
        Dim strProductBatchID As String
        Dim exc As Exception = Nothing
        Dim DbAcc As New DataBaseAccessSystem
        Dim CnBatch As SqlClient.SqlConnection = DbAcc.dbConnection()
        ' BeginTransaction needs an open connection and runs outside the Try, so an exception here
        ' reaches the caller unwrapped.
        Dim TrsSave As SqlTransaction = CnBatch.BeginTransaction()
        Dim CmBatch As New SqlCommand()
        Dim i As Integer = 0
        Dim J As Integer = 0
        Dim strAutoAR As String

        Try
            strSsql = ""
            With CmBatch
                .Connection = CnBatch
                .CommandType = CommandType.Text
                .CommandText = strSsql
                .Transaction = TrsSave
            End With
            ' Only Rows(0) is read; an empty table raises an exception inside the Try, which rolls
            ' back and is rethrown.
            With dstFlx.Tables("ProductBatch").Rows(0)
                If IsDBNull(.Item("ProductBatchID")) = True Then
                    ' The insert check matches ProductID and BatchID only, so a batch name cannot
                    ' be reused for a product even with another supplier.
                    strSsql = "select count(*) from ProductBatch "
                    strSsql = strSsql + " where ProductID = @ProductID "
                    strSsql = strSsql + " and BatchID = @BatchID "

                    CmBatch.Parameters.Clear()
                    CmBatch.CommandText = strSsql
                    CmBatch.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID")
                    CmBatch.Parameters.Add("@BatchID", SqlDbType.VarChar).Value = .Item("BatchID")
                    i = CmBatch.ExecuteScalar

                    If i < 1 Then
                        CmBatch.Parameters.Clear()
                        ' The new key comes from the server's newid(). From here on, strProductBatchID
                        ' holds the new ProductBatchID, which is also used by the ProductAR
                        ' insert.
                        CmBatch.CommandText = "Select newid()"
                        strProductBatchID = CmBatch.ExecuteScalar.ToString

                        strSsql = "insert into ProductBatch"
                        strSsql = strSsql + " (ProductBatchID, ProductID, BatchID, MfgDate, ExpDate, SupplierID, Rate) values"
                        strSsql = strSsql + " (@ProductBatchID, @ProductID, @BatchID, @MfgDate, @ExpDate, @SupplierID, @Rate) "

                        CmBatch.Parameters.Clear()
                        CmBatch.CommandText = strSsql

                        CmBatch.Parameters.Add("@ProductBatchID", SqlDbType.VarChar).Value = strProductBatchID
                        CmBatch.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID")
                        CmBatch.Parameters.Add("@BatchID", SqlDbType.VarChar).Value = .Item("BatchID")
                        CmBatch.Parameters.Add("@MfgDate", SqlDbType.DateTime).Value = .Item("MfgDate")
                        CmBatch.Parameters.Add("@ExpDate", SqlDbType.DateTime).Value = .Item("ExpDate")
                        CmBatch.Parameters.Add("@SupplierID", SqlDbType.VarChar).Value = .Item("SupplierID")
                        CmBatch.Parameters.Add("@Rate", SqlDbType.Decimal).Value = .Item("Rate")
                        CmBatch.ExecuteNonQuery()
                    Else
                        CmdSave_Click = " Sorry this combination of Product and Batch already exists. You can try a different combination "
                        TrsSave.Rollback()
                        ' GoTo leaves the Try without reaching Commit or Catch; exc stays Nothing,
                        ' so this message is returned instead of an exception.
                        GoTo explicitExit
                    End If
                    'insert into product Ar Table if the AutoProductArInsertforSampleBatch parameter is True

                    strSsql = "select count(*) from ProductAR "
                    strSsql = strSsql + " where ProductID = @ProductID "
                    strSsql = strSsql + " and BatchNo = @BatchID "

                    CmBatch.Parameters.Clear()
                    CmBatch.CommandText = strSsql
                    CmBatch.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID")
                    CmBatch.Parameters.Add("@BatchID", SqlDbType.VarChar).Value = .Item("BatchID")
                    ' J counts ProductAR rows already present for this product and batch;
                    ' ProductAR holds the batch in BatchNo.
                    J = CmBatch.ExecuteScalar

                    strSsql = "select ParamValue from comparameter "
                    strSsql += " where ParamName = 'AutoProductArInsertforSampleBatch' "
                    CmBatch.CommandText = strSsql
                    ' The leftover @ProductID and @BatchID parameters stay attached, but this
                    ' query uses none. If no parameter row exists, ExecuteScalar gives Nothing and
                    ' the automatic insert is skipped.
                    strAutoAR = CmBatch.ExecuteScalar
                    If J < 1 And strAutoAR = "True" Then
                        strSsql = "insert into ProductAr"
                        ' The insert has no column list, so its 24 values must match ProductAr's
                        ' columns in count and order. The cross join with store yields one
                        ' ProductAR row per store row, built from the ProductBatch row inserted
                        ' above, which this transaction can already see.
                        strSsql += " select NEWID() as ProductArID, LocationID , ProductID, NULL, StoreID, BatchID,@ArDate,@ArDate, "
                        strSsql += " 0,Rate, ExpDate, 0,0,0,0,'Approved', BatchID, MfgDate, NULL, NULL, SupplierID, NULL, 0,0 "
                        strSsql += " from productbatch cross join store  where ProductBatchID=@ProductBatchID"
                        CmBatch.Parameters.Clear()
                        CmBatch.CommandText = strSsql
                        CmBatch.Parameters.Add("@ProductBatchID", SqlDbType.VarChar).Value = strProductBatchID
                        ' ArDate must be a column of the dataset's ProductBatch table; it is read
                        ' only on this branch and fills both @ArDate places.
                        CmBatch.Parameters.Add("@ArDate", SqlDbType.DateTime).Value = .Item("ArDate")
                        CmBatch.ExecuteNonQuery()
                    End If
                Else
                    ' The update check also matches SupplierID and skips the row being edited, so
                    ' it rejects only another batch with the same product, batch name and
                    ' supplier.
                    strSsql = "select count(*) from ProductBatch "
                    strSsql = strSsql + " where ProductID = @ProductID "
                    strSsql = strSsql + " and BatchID = @BatchID and "
                    strSsql = strSsql + " SupplierID = @SupplierID and ProductBatchID <> @ProductBatchID"

                    CmBatch.Parameters.Clear()
                    CmBatch.CommandText = strSsql
                    CmBatch.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID")
                    CmBatch.Parameters.Add("@BatchID", SqlDbType.VarChar).Value = .Item("BatchID")
                    CmBatch.Parameters.Add("@SupplierID", SqlDbType.VarChar).Value = .Item("SupplierID")
                    CmBatch.Parameters.Add("@ProductBatchID", SqlDbType.VarChar).Value = .Item("ProductBatchID")
                    i = CmBatch.ExecuteScalar

                    If i < 1 Then
                        strProductBatchID = .Item("ProductBatchID").ToString

                        ' ProductID and BatchID are not changed; only supplier, dates and rate are
                        ' written.
                        strSsql = "update ProductBatch set SupplierID = @SupplierID,"
                        strSsql = strSsql + " MfgDate = @MfgDate, ExpDate = @ExpDate,"
                        strSsql = strSsql + " Rate = @Rate where ProductBatchID = @ProductBatchID"

                        CmBatch.Parameters.Clear()
                        CmBatch.CommandText = strSsql
                        CmBatch.Parameters.Add("@SupplierID", SqlDbType.VarChar).Value = .Item("SupplierID")
                        CmBatch.Parameters.Add("@MfgDate", SqlDbType.DateTime).Value = .Item("MfgDate")
                        CmBatch.Parameters.Add("@ExpDate", SqlDbType.DateTime).Value = .Item("ExpDate")
                        CmBatch.Parameters.Add("@Rate", SqlDbType.Decimal).Value = .Item("Rate")
                        CmBatch.Parameters.Add("@ProductBatchID", SqlDbType.VarChar).Value = strProductBatchID
                        CmBatch.ExecuteNonQuery()

                        'update product AR Table
                        strSsql = " update productar set ExpiryDate =@ExpDate, MfgDate=@MfgDate, LandedRate = @Rate "
                        ' ProductAR rows are matched by the row's ProductID and BatchID, not by
                        ' ProductBatchID, so every ProductAR row for that pair gets the new dates
                        ' and rate.
                        strSsql += " where productid = @ProductID"
                        strSsql += " and batchno=@BatchID"
                        CmBatch.Parameters.Clear()
                        CmBatch.CommandText = strSsql
                        CmBatch.Parameters.Add("@ExpDate", SqlDbType.DateTime).Value = .Item("ExpDate")
                        CmBatch.Parameters.Add("@MfgDate", SqlDbType.DateTime).Value = .Item("MfgDate")
                        CmBatch.Parameters.Add("@Rate", SqlDbType.Decimal).Value = .Item("Rate")
                        CmBatch.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID")
                        CmBatch.Parameters.Add("@BatchID", SqlDbType.VarChar).Value = .Item("BatchID")
                        CmBatch.ExecuteNonQuery()
                    Else
                        CmdSave_Click = " This combination already exists.Please check values entered."
                        TrsSave.Rollback()
                        GoTo explicitExit
                    End If

                End If
            End With
            ' Commit is reached only when neither duplicate branch jumped to explicitExit.
            TrsSave.Commit()
            CmdSave_Click = "Data saved successfully"
        Catch ex As Exception
            ' Undoes any insert or update already made in this call before the exception is
            ' rethrown.
            TrsSave.Rollback()
            CmdSave_Click = "Error"
            exc = ex
        End Try
' The duplicate exits and the normal path both continue here, so they share the same connection
' cleanup.
explicitExit:
        If CnBatch.State = ConnectionState.Open Then
            CnBatch.Close()
        End If
        CnBatch = Nothing
        TrsSave = Nothing
        DbAcc = Nothing
        CmBatch = Nothing
        If Not exc Is Nothing Then
            Throw New ApplicationException(exc.Message + ControlChars.NewLine + TypeName(Me) + ":" + exc.TargetSite.Name)
        End If
        exc = Nothing
    End Function

    ''' <summary>
    ''' Deletes one ProductBatch row by id inside a transaction. The affected-row count is not
    ''' checked, so an unknown id still returns the success message, and ProductAR rows are not
    ''' touched here.
    ''' </summary>
    Public Function CmdDelete_Click(ByVal strProductBatchID As String) As String
        Dim strSsql As String = ""
        Dim Exc As Exception = Nothing
        Dim DbAcc As New DataBaseAccessSystem
        Dim CnBatch As SqlClient.SqlConnection = DbAcc.dbConnection()
        Dim TrsSave As SqlTransaction = CnBatch.BeginTransaction()
        Dim CmBatch As New SqlCommand()

        Try
            strSsql = ""
            With CmBatch
                .Connection = CnBatch
                .CommandType = CommandType.Text
                .CommandText = strSsql
                .Transaction = TrsSave
            End With

            strSsql = "delete from ProductBatch"
            strSsql = strSsql + " where ProductBatchID = @ProductBatchID"

            CmBatch.Parameters.Clear()
            CmBatch.CommandText = strSsql
            CmBatch.Parameters.Add("@ProductBatchID", SqlDbType.VarChar).Value = strProductBatchID
            CmBatch.ExecuteNonQuery()

            TrsSave.Commit()
            CmdDelete_Click = "Data deleted successfully"

        Catch ex As Exception
            TrsSave.Rollback()
            CmdDelete_Click = "Error"
            Exc = ex
        End Try

        If CnBatch.State = ConnectionState.Open Then
            CnBatch.Close()
        End If
        CnBatch = Nothing
        TrsSave = Nothing
        DbAcc = Nothing
        CmBatch = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message + ControlChars.NewLine + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing
    End Function

    ''' <summary>
    ''' Answers "YES" when the product's shelf life is positive and "NO" when it is zero.
    ''' </summary>
    Public Function getIsEnableBatch(ByVal strProduct As String) As String
        Dim strSsql As String = ""
        Dim strShelf As String = ""
        Dim Exc As Exception = Nothing
        Dim DbAcc As New DataBaseAccessSystem
        Dim CnBatch As SqlClient.SqlConnection = DbAcc.dbConnection()
        Dim CmBatch As New SqlCommand()
        Try
            strSsql = ""
            With CmBatch
                .Connection = CnBatch
                .CommandText = strSsql
                .CommandType = CommandType.Text
            End With

            strSsql = "select ShelfLifeInMonths from product where ProductID = @ProductID"
            CmBatch.CommandText = strSsql
            CmBatch.Parameters.Clear()
            CmBatch.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProduct, "")
            strShelf = CmBatch.ExecuteScalar

            ' The string from ExecuteScalar is compared as a number, so "0" gives NO and "6" gives
            ' YES. A negative value matches neither branch, and the function returns Nothing.
            If strShelf = 0 Then
                getIsEnableBatch = "NO"
            ElseIf strShelf > 0 Then
                getIsEnableBatch = "YES"
            End If

        Catch ex As Exception
            getIsEnableBatch = "ERROR"
            Exc = ex
        End Try

        If CnBatch.State = ConnectionState.Open Then
            CnBatch.Close()
        End If
        CnBatch = Nothing
        DbAcc = Nothing
        CmBatch = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message + ControlChars.NewLine + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing
    End Function

    ''' <summary>
    ''' Lists the id, code and name of the products in one line of business, ordered by name, in
    ''' table "Product". A null LobID is sent as an empty string.
    ''' </summary>
    Public Function GetProduct(ByVal strLobID As String) As DataSet
        Dim strSsql As String = ""
        Dim Dst As New DataSet
        Dim Exc As Exception = Nothing
        Dim DbAcc As New DataBaseAccessSystem
        Dim CnProduct As SqlClient.SqlConnection = DbAcc.dbConnection()
        Dim CmProduct As New SqlCommand()
        Dim daProduct As New SqlDataAdapter

        Try
            strSsql = "select cast(ProductID as varchar(100)) as ProductID, Code as ProductCode, Name AS ProductName from product "
            strSsql = strSsql + " where lobid = @LobID Order by Name "
            With CmProduct
                .Connection = CnProduct
                .CommandType = CommandType.Text
                .CommandText = strSsql
            End With
            CmProduct.Parameters.Clear()
            CmProduct.Parameters.Add("@LobID", SqlDbType.VarChar).Value = If(strLobID, "")

            daProduct.SelectCommand = CmProduct
            daProduct.Fill(Dst, "Product")

            GetProduct = Dst
        Catch ex As Exception
            GetProduct = Nothing
            Exc = ex
        End Try

        If CnProduct.State = ConnectionState.Open Then
            CnProduct.Close()
        End If
        CnProduct = Nothing
        DbAcc = Nothing
        CmProduct = Nothing
        Dst = Nothing
        daProduct = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message + ControlChars.NewLine + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing

    End Function

End Class
