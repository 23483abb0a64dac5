' Reads and updates productar hold data in SQL Server. Lookup and view methods fill a new DataSet
' from criteria in the first row of the table the caller passes. Action methods write changes
' inside local transactions. The flag path lists records with cmdView_Click and sets
' productar.hold with CmdHoldRelease_Click. The quantity path lists records with
' cmdView_Click_Qty, then CmdHoldRelease_Click_Qty writes a document, Stock rows and HoldQty
' changes, and CmdsndTransfer_Click_Qty posts released quantities to a second database through the
' Friend helpers. Every non-Friend method takes its own connection from DataBaseAccessSystem and
' closes it if open; caught failures are rethrown as ApplicationException.
Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient
''' <summary>
''' Has no fields, so an instance keeps nothing between calls; every method builds its own commands,
''' adapters and DataSets.
''' </summary>
Public Class dsProductHold
    ''' <summary>
    ''' Fills three lookup tables into one new DataSet: productType, the stores of the form's
    ''' LocationID, and the lines of business of its Companyid. dstForm needs a table named Form,
    ''' and only its first row is read; a missing table or row fails inside the Try and comes back
    ''' as ApplicationException.
    ''' </summary>
    Function frmProductHold_Load(ByVal dstForm As DataSet) As DataSet
        Dim objDataAdapter As New SqlDataAdapter()
        Dim objDataSet As New DataSet
        Dim objSQLCommand As New SqlCommand
        Dim objSQLConnection As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        ' One connection serves all three queries. SqlDataAdapter.Fill opens it if it is closed
        ' and closes it again, and leaves an open one open, which the close after the Try handles.
        objSQLConnection = objDBAccess.dbConnection
        Dim ex As System.Exception = Nothing
        Try
            With objSQLCommand
                .CommandType = CommandType.Text
                ' Keys are cast to varchar(50), so every ID column reaches the DataSet as a
                ' string.
                .CommandText = "Select cast(productTypeID as varchar(50)) as productTypeID, Name from productType order by name"
                .Connection = objSQLConnection
                ' The connection was assigned just above, so this only skips the Fill when
                ' dbConnection returned Nothing; the later queries still run.
                If Not IsNothing(.Connection) Then

                    objDataAdapter.SelectCommand = objSQLCommand
                    objDataAdapter.Fill(objDataSet, "productType")
                End If
                .CommandText = "Select cast(StoreID as varchar(50)) as StoreID,Name from Store where locationid = @LocationID order by name"
                ' The same SqlCommand is reused, so the previous query's parameters are cleared
                ' before new ones are added.
                .Parameters.Clear()
                ' AddWithValue infers the SQL type from the row value; a DBNull LocationID is sent
                ' as NULL and, with '=', matches no store.
                .Parameters.AddWithValue("@LocationID", dstForm.Tables("Form").Rows(0).Item("LocationID"))
                .Connection = objSQLConnection
                If Not IsNothing(.Connection) Then
                    objDataAdapter.SelectCommand = objSQLCommand
                    objDataAdapter.Fill(objDataSet, "Store")
                End If
                .CommandText = "Select cast(LOBID as varchar(50)) as LOBID,LOBName from ComlineOfBusiness where Companyid = @CompanyID order by LOBname"
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", dstForm.Tables("Form").Rows(0).Item("Companyid"))
                .Connection = objSQLConnection
                If Not IsNothing(.Connection) Then
                    objDataAdapter.SelectCommand = objSQLCommand
                    objDataAdapter.Fill(objDataSet, "ComlineOfBusiness")
                End If

            End With
            ' Set only once all fills finish; on failure the exception is rethrown below, so a
            ' caller never receives the unset result.
            frmProductHold_Load = objDataSet
        Catch objException As Exception
            ex = objException
        End Try
        If objSQLConnection.State = ConnectionState.Open Then
            objSQLConnection.Close()
        End If
        objSQLConnection = Nothing
        objDBAccess = Nothing
        objSQLCommand = Nothing

        If ex IsNot Nothing Then
            ' Only the message, this class name and the TargetSite name of the original exception
            ' reach the caller. TargetSite can name a library method rather than one of these.
            Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Returns, in a table named product, the distinct products of the form's ProductTypeID that
    ''' have at least one ProductAr row, optionally narrowed by LobID. Reads the first row of
    ''' dstForm's first table.
    ''' </summary>
    Function cmdGetProduct_Click(ByVal dstForm As DataSet) As DataSet
        Dim objDataAdapter As New SqlDataAdapter()
        Dim objDataSet As New DataSet
        Dim objSQLCommand As New SqlCommand
        Dim objSQLConnection As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        objSQLConnection = objDBAccess.dbConnection
        Dim ex As System.Exception = Nothing
        Try
            With objSQLCommand
                Dim strSQL As String
                .CommandType = CommandType.Text
                Dim rowForm As DataRow = dstForm.Tables(0).Rows(0)
                ' The inner join yields one row per ProductAr record, so DISTINCT reduces several
                ' records of one product to one row.
                strSQL = "Select Distinct Cast(Product.ProductID as varchar(50)) as ProductID, Product.Code, Product.Name "
                strSQL &= " from product inner join ProductAr on Product.ProductID=PRoductar.ProductID "
                strSQL &= " where producttypeID = @ProductTypeID"
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductTypeID", rowForm.Item("ProductTypeID"))
                ' An empty LobID leaves the filter off and returns every line of business for the
                ' type. The clause and its parameter are added in the same branch, so the SQL and
                ' the parameter list stay in step.
                If rowForm.Item("LobID") <> "" Then
                    strSQL &= " and  Lobid = @LobID"
                    .Parameters.AddWithValue("@LobID", rowForm.Item("LobID"))
                End If
                rowForm = Nothing
                .CommandText = strSQL
                .Connection = objSQLConnection
                If Not IsNothing(.Connection) Then
                    objDataAdapter.SelectCommand = objSQLCommand
                    objDataAdapter.Fill(objDataSet, "product")
                End If
            End With
            cmdGetProduct_Click = objDataSet
        Catch objException As Exception
            ex = objException
        End Try
        If objSQLConnection.State = ConnectionState.Open Then
            objSQLConnection.Close()
        End If
        objSQLConnection = Nothing
        objDBAccess = Nothing
        objSQLCommand = Nothing

        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Returns two tables for one product, store and location. Available holds records with hold=0
    ''' and Hold holds records with hold=1, and both require a positive BalanceQty. The criteria
    ''' come from locationid, productid and storeid in the first row of dstForm's first table.
    ''' </summary>
    Function cmdView_Click(ByVal dstForm As DataSet) As DataSet
        Dim objDataAdapter As New SqlDataAdapter()
        Dim objDataSet As New DataSet
        Dim objSQLCommand As New SqlCommand
        Dim objSQLConnection As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        objSQLConnection = objDBAccess.dbConnection
        Dim ex As System.Exception = Nothing
        Try
            With objSQLCommand
                Dim strSQL As String
                .CommandType = CommandType.Text
                Dim rowForm As DataRow = dstForm.Tables(0).Rows(0)
                strSQL = "Select cast(productarid as varchar(50)) as productarid,"
                ' HoldRelease is a constant false bit, so every returned row starts with that
                ' value unset. UOM is the Code name of the product's StoreUOM.
                strSQL &= " ArNumber, BalanceQty as Qty,Code.Name as UOM,Cast(0 as bit) as HoldRelease from productar "
                strSQL &= " INNER JOIN Product on Product.ProductID=productar.ProductID "
                strSQL &= " INNER JOIN Code on Product.StoreUOM=Code.CodeID where "
                strSQL &= " locationid = @LocationID and "
                strSQL &= " product.productid = @ProductID  and "
                strSQL &= " storeid = @StoreID  and "
                strSQL &= " hold=0 and BalanceQty > 0 "
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", rowForm.Item("locationid"))
                .Parameters.AddWithValue("@ProductID", rowForm.Item("productid"))
                .Parameters.AddWithValue("@StoreID", rowForm.Item("storeid"))
                rowForm = Nothing
                .CommandText = strSQL
                .Connection = objSQLConnection
                objDataAdapter.SelectCommand = objSQLCommand
                objDataAdapter.Fill(objDataSet, "Available")



                'Fill for hold qty
                .CommandType = CommandType.Text
                Dim rowForm_Hold As DataRow = dstForm.Tables(0).Rows(0)
                strSQL = "Select cast(productarid as varchar(50)) as productarid,"
                strSQL &= " ArNumber, BalanceQty as Qty,Code.Name as UOM,Cast(0 as bit) as HoldRelease from productar "
                strSQL &= " INNER JOIN Product on Product.ProductID=productar.ProductID "
                strSQL &= " INNER JOIN Code on Product.StoreUOM=Code.CodeID where "
                strSQL &= " locationid = @LocationID and "
                strSQL &= " product.productid = @ProductID  and "
                strSQL &= " storeid = @StoreID  and "
                ' Only the hold test differs from the Available query, so a record with a positive
                ' balance and hold 0 or 1 appears in exactly one of the two tables.
                strSQL &= " hold=1 and BalanceQty > 0 "
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", rowForm_Hold.Item("locationid"))
                .Parameters.AddWithValue("@ProductID", rowForm_Hold.Item("productid"))
                .Parameters.AddWithValue("@StoreID", rowForm_Hold.Item("storeid"))
                rowForm_Hold = Nothing
                .CommandText = strSQL
                .Connection = objSQLConnection
                objDataAdapter.SelectCommand = objSQLCommand
                objDataAdapter.Fill(objDataSet, "Hold")
            End With
            cmdView_Click = objDataSet
        Catch objException As Exception
            ex = objException
        End Try
        If objSQLConnection.State = ConnectionState.Open Then
            objSQLConnection.Close()
        End If
        objSQLConnection = Nothing
        objDBAccess = Nothing
        objSQLCommand = Nothing

        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Quantity version of cmdView_Click. Both tables keep only records with hold=0, and each row
    ''' also carries Landedrate and StandardID. HoldRelease is a NULL decimal(18,2) column instead
    ''' of a bit.
    ''' </summary>
    Function cmdView_Click_Qty(ByVal dstForm As DataSet) As DataSet
        Dim objDataAdapter As New SqlDataAdapter()
        Dim objDataSet As New DataSet
        Dim objSQLCommand As New SqlCommand
        Dim objSQLConnection As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        objSQLConnection = objDBAccess.dbConnection
        Dim ex As System.Exception = Nothing
        Try
            With objSQLCommand
                Dim strSQL As String
                .CommandType = CommandType.Text
                Dim rowForm As DataRow = dstForm.Tables(0).Rows(0)
                strSQL = "Select cast(productar.productarid as varchar(50)) as productarid,Landedrate, StandardID,"
                strSQL &= " ArNumber, BalanceQty as Qty, Code.Name as UOM,Cast(NULL as Decimal(18,2)) as HoldRelease from productar "
                strSQL &= " INNER JOIN Product on Product.ProductID=productar.ProductID "
                strSQL &= " INNER JOIN Code on Product.StoreUOM=Code.CodeID where "
                strSQL &= " locationid = @LocationID and "
                strSQL &= " productar.productid = @ProductID  and "
                strSQL &= " storeid = @StoreID  and "
                strSQL &= " hold=0 and BalanceQty > 0 "
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", rowForm.Item("locationid"))
                .Parameters.AddWithValue("@ProductID", rowForm.Item("productid"))
                .Parameters.AddWithValue("@StoreID", rowForm.Item("storeid"))
                rowForm = Nothing
                .CommandText = strSQL
                .Connection = objSQLConnection
                objDataAdapter.SelectCommand = objSQLCommand
                objDataAdapter.Fill(objDataSet, "Available")



                'Fill for hold qty
                .CommandType = CommandType.Text
                Dim rowForm_Hold As DataRow = dstForm.Tables(0).Rows(0)
                strSQL = "Select cast(productar.productarid as varchar(50)) as productarid,Landedrate, StandardID,"
                ' Hold reports HoldQty as Qty. A record with BalanceQty 20 and HoldQty 5 therefore
                ' appears in Available with Qty 20 and in Hold with Qty 5.
                strSQL &= " ArNumber, HoldQty as Qty,Code.Name as UOM,Cast(NULL as Decimal(18,2)) as HoldRelease from productar "
                strSQL &= " INNER JOIN Product on Product.ProductID=productar.ProductID "
                strSQL &= " INNER JOIN Code on Product.StoreUOM=Code.CodeID where "
                strSQL &= " locationid = @LocationID and "
                strSQL &= " productar.productid = @ProductID  and "
                strSQL &= " storeid = @StoreID  and "
                ' A record stays in Hold only while HoldQty is above zero. Releasing the whole
                ' held amount through CmdHoldRelease_Click_Qty drops it from this table.
                strSQL &= " hold=0 and HoldQty > 0 "
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", rowForm_Hold.Item("locationid"))
                .Parameters.AddWithValue("@ProductID", rowForm_Hold.Item("productid"))
                .Parameters.AddWithValue("@StoreID", rowForm_Hold.Item("storeid"))
                rowForm_Hold = Nothing
                .CommandText = strSQL
                .Connection = objSQLConnection
                objDataAdapter.SelectCommand = objSQLCommand
                objDataAdapter.Fill(objDataSet, "Hold")
            End With
            cmdView_Click_Qty = objDataSet
        Catch objException As Exception
            ex = objException
        End Try
        If objSQLConnection.State = ConnectionState.Open Then
            objSQLConnection.Close()
        End If
        objSQLConnection = Nothing
        objDBAccess = Nothing
        objSQLCommand = Nothing

        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Lists by name the stores of the form's LocationID that have at least one productar record of
    ''' its ProductID with hold=0 and a positive BalanceQty.
    ''' </summary>
    Function fillStore(ByVal dstForm As DataSet) As DataSet
        Dim objDataAdapter As New SqlDataAdapter()
        Dim objDataSet As New DataSet
        Dim objSQLCommand As New SqlCommand
        Dim objSQLConnection As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        objSQLConnection = objDBAccess.dbConnection
        Dim ex As System.Exception = Nothing
        Try
            With objSQLCommand
                Dim strSQL As String
                .CommandType = CommandType.Text
                Dim rowForm As DataRow = dstForm.Tables(0).Rows(0)
                strSQL = "Select cast(StoreID as varchar(50)) as StoreID,Name"
                ' IN matches a store once, however many qualifying records it has, so each store
                ' is listed a single time.
                strSQL &= " from store where storeid in (select  distinct Storeid from productar where productid=@ProductID and hold=0 and BalanceQty > 0 )"
                strSQL &= " and Locationid=@LocationID"
                strSQL &= " Order by Name"
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductID", rowForm.Item("ProductID"))
                .Parameters.AddWithValue("@LocationID", rowForm.Item("LocationID"))
                rowForm = Nothing
                .CommandText = strSQL
                .Connection = objSQLConnection
                objDataAdapter.SelectCommand = objSQLCommand
                objDataAdapter.Fill(objDataSet, "Store")
                fillStore = objDataSet
            End With
        Catch objException As Exception
            ex = objException
        End Try
        If objSQLConnection.State = ConnectionState.Open Then
            objSQLConnection.Close()
        End If
        objSQLConnection = Nothing
        objDBAccess = Nothing
        objSQLCommand = Nothing

        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Sets productar.hold for each row of dstForm's first table, from its HOLD and productarid, in
    ''' one transaction. Either every update commits or all are rolled back at the first failure.
    ''' The result is never assigned, so the method returns Nothing and success shows only as the
    ''' absence of an exception.
    ''' </summary>
    Function CmdHoldRelease_Click(ByVal dstForm As DataSet) As DataSet
        Dim objDataAdapter As New SqlDataAdapter()
        Dim objDataSet As New DataSet
        Dim objSQLCommand As New SqlCommand
        Dim objSQLConnection As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        objSQLConnection = objDBAccess.dbConnection
        Dim ex As System.Exception = Nothing
        Dim objSQLTransaction As SqlTransaction
        ' BeginTransaction needs an open connection, so this succeeds only when dbConnection hands
        ' one back already open. It runs before the Try, so a failure here reaches the caller
        ' unwrapped and the connection is not closed.
        objSQLTransaction = objSQLConnection.BeginTransaction
        Try
            With objSQLCommand
                Dim strSQL As String
                Dim intCnt As Integer
                .CommandType = CommandType.Text
                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command carries that transaction.
                .Transaction = objSQLTransaction
                .Connection = objSQLConnection
                Dim rowForm As DataRow
                For intCnt = 0 To dstForm.Tables(0).Rows.Count - 1
                    rowForm = dstForm.Tables(0).Rows(intCnt)
                    strSQL = "update productar set hold= @Hold where "
                    strSQL &= " productarid = @ProductArID  "
                    objSQLCommand.CommandText = strSQL
                    objSQLCommand.Parameters.Clear()
                    ' HOLD is written as given. Under cmdView_Click's filters, 0 lists the record
                    ' as Available and 1 as Hold.
                    objSQLCommand.Parameters.AddWithValue("@Hold", rowForm.Item("HOLD"))
                    objSQLCommand.Parameters.AddWithValue("@ProductArID", rowForm.Item("productarid"))
                    ' An unknown productarid updates no rows and raises no error.
                    objSQLCommand.ExecuteNonQuery()
                    rowForm = Nothing
                Next

            End With
            objSQLTransaction.Commit()
            objSQLTransaction = Nothing
        Catch objException As Exception
            ex = objException
            ' The rollback also undoes the updates made for earlier rows in this call.
            If Not objSQLTransaction Is Nothing Then
                objSQLTransaction.Rollback()
            End If
        End Try
        If objSQLConnection.State = ConnectionState.Open Then
            objSQLConnection.Close()
        End If
        objSQLConnection = Nothing
        objDBAccess = Nothing
        objSQLCommand = Nothing
        objSQLTransaction = Nothing
        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Creates one BHLD Document header. Then, for each row, it adds a Stock movement and moves
    ''' HoldRelease into or out of productar.HoldQty, all in one transaction. The header comes from
    ''' the first row of the Document table. As with CmdHoldRelease_Click, the result is never
    ''' assigned and Nothing is returned.
    ''' </summary>
    Function CmdHoldRelease_Click_Qty(ByVal dstForm As DataSet) As DataSet
        Dim objDataAdapter As New SqlDataAdapter()
        Dim objDataSet As New DataSet
        Dim objSQLCommand As New SqlCommand
        Dim objSQLConnection As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        objSQLConnection = objDBAccess.dbConnection
        Dim ex As System.Exception = Nothing
        Dim objSQLTransaction As SqlTransaction
        objSQLTransaction = objSQLConnection.BeginTransaction
        Dim objMisc As New dsMiscelleanous
        Try
            Dim strDocID, strDocNumber As String
            Dim rowDoucment As DataRow
            rowDoucment = dstForm.Tables("Document").Rows(0)
            ' The document number comes from dsMiscelleanous.Get_Doc_ID with type BHLD. It
            ' receives this open connection and transaction, and the number fills both
            ' DocumentNumber and UserDocumentNumber.
            strDocNumber = objMisc.Get_Doc_ID(objSQLConnection, objSQLTransaction, rowDoucment("CompanyID"), rowDoucment("LocationID"), "BHLD", rowDoucment("YearID"), rowDoucment("DocumentDate"), "", "", "")
            rowDoucment = Nothing

            With objSQLCommand
                Dim strSQL As String
                Dim intCnt As Integer
                .CommandType = CommandType.Text
                .CommandText = "Select NewID()"
                .Connection = objSQLConnection
                .Transaction = objSQLTransaction
                ' NewID() lets the server generate the key. It is kept as text and reused for the
                ' header and every Stock row, so they all share one DocumentID.
                strDocID = (.ExecuteScalar.ToString())
                Dim rowForm As DataRow
                rowForm = dstForm.Tables("Document").Rows(0)
                strSQL = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
                strSQL &= " ,DocumentDate,DocumentNumber,UserDocumentNumber,CurrencyID"
                strSQL &= " ,ExchangeRate,Remarks,Preparedby, PreparedDate) VALUES("
                strSQL &= " @DocumentID, @CompanyID, @LocationID,"
                strSQL &= " NULL, @YearID,'BHLD',"
                strSQL &= " @DocumentDate, @DocumentNumber ,"
                strSQL &= " @UserDocumentNumber ,"
                strSQL &= " @CurrencyID, @ExchangeRate, NULL, "
                strSQL &= " @PreparedBy,"
                strSQL &= " @PreparedDate"
                strSQL &= " )"
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", strDocID)
                .Parameters.AddWithValue("@CompanyID", rowForm("CompanyID"))
                .Parameters.AddWithValue("@LocationID", rowForm("LocationID"))
                .Parameters.AddWithValue("@YearID", rowForm("YearID"))
                ' The date is sent as MM/dd/yyyy text, which the server converts. PreparedDate
                ' receives the same document date, not the current date.
                .Parameters.AddWithValue("@DocumentDate", CDate(rowForm("DocumentDate")).ToString("MM/dd/yyyy"))
                .Parameters.AddWithValue("@DocumentNumber", strDocNumber)
                .Parameters.AddWithValue("@UserDocumentNumber", strDocNumber)
                .Parameters.AddWithValue("@CurrencyID", rowForm("CurrencyID"))
                .Parameters.AddWithValue("@ExchangeRate", rowForm("ExchangeRate"))
                .Parameters.AddWithValue("@PreparedBy", Trim(rowForm("PreparedBy")))
                .Parameters.AddWithValue("@PreparedDate", CDate(rowForm("DocumentDate")).ToString("MM/dd/yyyy"))
                rowForm = Nothing

                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = objSQLConnection
                .Transaction = objSQLTransaction
                .ExecuteNonQuery()

                .CommandType = CommandType.Text
                .Transaction = objSQLTransaction
                .Connection = objSQLConnection
                Dim rowForm_join As DataRow
                ' The loop count comes from the HoldRelease table, but each row is fetched by
                ' index from dstForm's first table. That table must therefore have at least as
                ' many rows, with productid, StandardID, productarid, Storeid, LocationID, Sender,
                ' HoldRelease and Cost.
                For intCnt = 0 To dstForm.Tables("HoldRelease").Rows.Count - 1
                    rowForm_join = dstForm.Tables(0).Rows(intCnt)
                    strSQL = " Insert into Stock(StockID,DocumentID,ProductID,StandardID,ProductArID,Batch,StoreID,AccountID,InQuantity,OutQuantity,Source,Cost,ReasonID,Status,IsPosted,RefQuantity,LCostFactor)"
                    strSQL &= " Values( NewID(), @DocumentID, @ProductID,"
                    ' Parameters are cleared per row because @StandardID is only added for some
                    ' rows.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", strDocID)
                    .Parameters.AddWithValue("@ProductID", rowForm_join.Item("productid"))
                    ' A DBNull StandardID is written as a literal NULL, so the placeholder and its
                    ' parameter are added only in the other branch.
                    If IsDBNull(rowForm_join.Item("StandardID")) = True Then
                        strSQL &= " NULL,"
                    Else
                        strSQL &= " @StandardID,"
                        .Parameters.AddWithValue("@StandardID", rowForm_join.Item("StandardID"))
                    End If
                    strSQL &= " @ProductArID,NULL, @StoreID, @AccountID,"
                    .Parameters.AddWithValue("@ProductArID", rowForm_join.Item("productarid"))
                    .Parameters.AddWithValue("@StoreID", rowForm_join.Item("Storeid"))
                    .Parameters.AddWithValue("@AccountID", rowForm_join.Item("LocationID"))
                    ' Sender decides the direction. For HoldRelease 4, Sender "CmdHold" gives In 0
                    ' and Out 4, and any other Sender gives In 4 and Out 0.
                    If rowForm_join.Item("Sender") = "CmdHold" Then
                        strSQL &= " '0.0000', @HoldRelease, "
                    Else
                        strSQL &= " @HoldRelease,'0.0000' ,"
                    End If
                    .Parameters.AddWithValue("@HoldRelease", rowForm_join.Item("HoldRelease"))
                    ' Every movement gets Source 'H', Status 'Updated', IsPosted '1' and
                    ' RefQuantity '0'. Batch, ReasonID and LCostFactor are NULL.
                    strSQL &= " 'H', @Cost,NULL,'Updated','1','0',NULL)"
                    .Parameters.AddWithValue("@Cost", rowForm_join.Item("Cost"))

                    .CommandText = strSQL
                    .ExecuteNonQuery()


                    ' HoldQty follows the Stock row. With HoldQty 10 and HoldRelease 4, CmdHold
                    ' makes it 14 and any other Sender makes it 6.
                    If rowForm_join.Item("Sender") = "CmdHold" Then
                        strSQL = "update productar set HoldQty= HoldQty + @HoldRelease where "
                    Else
                        strSQL = "update productar set HoldQty= HoldQty - @HoldRelease where "
                    End If
                    strSQL &= " productarid = @ProductArID  "
                    ' Clearing lets @HoldRelease and @ProductArID be added again for the update
                    ' without duplicate names.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@HoldRelease", rowForm_join.Item("HoldRelease"))
                    .Parameters.AddWithValue("@ProductArID", rowForm_join.Item("productarid"))
                    .CommandText = strSQL
                    .ExecuteNonQuery()
                    rowForm_join = Nothing
                Next
            End With
            ' Commit comes only after the header and both statements for every row succeed. Any
            ' earlier failure also rolls back the header, so no document is left without its Stock
            ' rows.
            objSQLTransaction.Commit()
            objSQLTransaction = Nothing
        Catch objException As Exception
            ex = objException
            If Not objSQLTransaction Is Nothing Then
                objSQLTransaction.Rollback()
            End If
        End Try
        If objSQLConnection.State = ConnectionState.Open Then
            objSQLConnection.Close()
        End If
        objSQLConnection = Nothing
        objDBAccess = Nothing
        objSQLCommand = Nothing
        objSQLTransaction = Nothing
        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Builds the next code of the form Prefix plus a zero-padded number, CodeLength characters in
    ''' all. It reads every code with the prefix in numeric order on the caller's connection and
    ''' transaction, then takes the highest and adds one. FieldName, TableName and Prefix are
    ''' spliced into the SQL text, so they must be plain names and a prefix without quotes.
    ''' </summary>
    Friend Function mGenerateID(ByVal cn As SqlClient.SqlConnection, ByVal objtran As SqlClient.SqlTransaction, ByVal strCode As String, ByVal FieldName As String, ByVal TableName As String, ByVal Prefix As String, ByVal CodeLength As Integer, Optional ByVal intIsSystem As Integer = 0) As String
        Dim dtCodes As New DataSet
        Dim dtReference As New DataSet
        Dim intCounter As Integer
        Dim strNewCode As String
        Dim lngLastID As Long
        Dim intReferencePartLen As Integer
        Dim exError As Exception = Nothing

        Dim cmdTemp As New SqlClient.SqlCommand
        Dim daTemp As New SqlClient.SqlDataAdapter

        Dim strSQL As String
        Try
            If intIsSystem <> 1 Then
                ' The part after the prefix is cast to INTEGER so ordering is numeric: "P10" sorts
                ' after "P9". With an empty prefix, SUBSTRING(x,1,0) is '' and every row
                ' qualifies.
                strSQL = "SELECT [" & FieldName & "], CAST(SUBSTRING([" & FieldName & "], LEN('" & Prefix & "') + 1, LEN('" & Prefix & "') + " & CodeLength & ") AS INTEGER) AS FIELD_VALUE"
                strSQL = strSQL & " FROM " & TableName & " WHERE SUBSTRING(" & FieldName & ",1,LEN('" & Prefix & "')) = '" & Prefix & "'"
                strSQL = strSQL & " ORDER BY  CAST(SUBSTRING([" & FieldName & "], LEN('" & Prefix & "') + 1, LEN('" & Prefix & "') + " & CodeLength & ") AS INTEGER)"
            Else
                strSQL = "SELECT [" & FieldName & "], CAST(SUBSTRING([" & FieldName & "], LEN('" & Prefix & "') + 1, LEN('" & Prefix & "') + " & CodeLength & ") AS INTEGER) AS FIELD_VALUE"
                ' With intIsSystem 1, rows with ISSYSTEM = 1 are left out. NULL is kept explicitly
                ' because <> 1 is not true for NULL.
                strSQL = strSQL & " FROM " & TableName & " WHERE SUBSTRING(" & FieldName & ",1,LEN('" & Prefix & "')) = '" & Prefix & "' AND (ISSYSTEM <> 1 OR ISSYSTEM IS NULL)"
                strSQL = strSQL & " ORDER BY  CAST(SUBSTRING([" & FieldName & "], LEN('" & Prefix & "') + 1, LEN('" & Prefix & "') + " & CodeLength & ") AS INTEGER)"
            End If

            With cmdTemp
                .CommandType = CommandType.Text
                .Connection = cn
                .Transaction = objtran
                .CommandText = strSQL
            End With
            daTemp.SelectCommand = cmdTemp
            daTemp.Fill(dtCodes)

            strNewCode = ""
            ' DefaultView has no sort or filter here, so it keeps the ORDER BY and its last entry
            ' has the highest number.
            If dtCodes.Tables(0).DefaultView.Count > 0 Then
                intCounter = dtCodes.Tables(0).DefaultView.Count
                strNewCode = Trim(dtCodes.Tables(0).DefaultView(intCounter - 1).Item(0))
                ' A highest code not exactly CodeLength long shows a message box. The function
                ' then returns Nothing without throwing.
                If Len(Trim(strNewCode)) <> CodeLength Then
                    MsgBox("Code Length is not matching", MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "Message")
                    Exit Function
                Else
                    intReferencePartLen = Len(Prefix)
                    intCounter = CodeLength - intReferencePartLen

                    ' The prefix is compared case-insensitively, and a mismatch also shows a
                    ' message box and returns Nothing.
                    If UCase(Left(Trim(strNewCode), intReferencePartLen)) <> UCase(Prefix) Then
                        MsgBox("Code Prefix is not matching", MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "Message")
                        Exit Function
                    Else
                        ' Option Strict Off lets the digits convert to Long implicitly. With
                        ' prefix "P" and length 6, "P00041" yields "00041", so 41 becomes 42.
                        lngLastID = Microsoft.VisualBasic.Right(Trim(strNewCode), intCounter)
                        lngLastID = lngLastID + 1
                        strNewCode = CStr(lngLastID)
                        ' Zeros fill the gap: Space(6 - 1 - 2) makes three blanks, so 42 becomes
                        ' "00042" and then "P00042". A number with too many digits gives Space a
                        ' negative count, which throws.
                        strNewCode = Replace(Space(CodeLength - Len(Prefix) - Len(strNewCode)), " ", "0") & strNewCode
                        strNewCode = Prefix & strNewCode
                        ' strCode is ByVal, so the caller sees the new code only through the
                        ' return value.
                        strCode = strNewCode
                        mGenerateID = strCode
                    End If
                End If
            Else
                ' With no existing code, the series starts at 1: prefix "P" and length 6 give
                ' "P00001".
                strNewCode = System.Convert.ToString(1)
                strNewCode = Replace(Space(CodeLength - Len(Prefix) - Len(strNewCode)), " ", "0") & strNewCode
                strNewCode = Prefix & strNewCode
                strCode = strNewCode
                mGenerateID = strCode
            End If
        Catch objException As Exception
            exError = objException
        End Try

        ' Only the local reference is cleared; the caller's connection and transaction stay open.
        cn = Nothing
        dtCodes = Nothing
        dtReference = Nothing

        daTemp = Nothing

        If Not exError Is Nothing Then
            Throw New ApplicationException(exError.Message & ControlChars.NewLine & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing

    End Function
    ''' <summary>
    ''' Posts each released row to a second database reached through dbConnection_SND_POSTING. It
    ''' maps product, location, year and line of business to that database's keys, and creates an
    ''' SndHoProduct record when the product has none. It then writes an SNDDOCUMENT header and
    ''' sndStockLedger rows per row. It returns a message only when a batch rate is missing;
    ''' otherwise it returns Nothing.
    ''' </summary>
    Function CmdsndTransfer_Click_Qty(ByVal dstForm As DataSet) As String
        Dim objDataAdapter As New SqlDataAdapter()
        Dim objDataSet As New DataSet
        Dim objSQLCommand As New SqlCommand
        Dim objSQLCommand_SND As New SqlCommand
        Dim objSQLConnection, objSQLConnection_SND As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        objSQLConnection = objDBAccess.dbConnection
        ' Commands move between the two connections, so each one sets both Connection and
        ' Transaction before running.
        objSQLConnection_SND = objDBAccess.dbConnection_SND_POSTING
        Dim ex As System.Exception = Nothing
        Dim objSQLTransaction As SqlTransaction
        Dim objSQLTransaction_SND As SqlTransaction
        objSQLTransaction = objSQLConnection.BeginTransaction
        ' Both transactions begin before the Try and need open connections. A failure here is not
        ' wrapped, and neither connection is closed.
        objSQLTransaction_SND = objSQLConnection_SND.BeginTransaction
        Dim objMisc As New dsMiscelleanous
        Try
            With objSQLCommand
                Dim strSQL, strProduct, strLocation, strYearID, strLob As String
                Dim strDocID_snd, strDocNo As String
                Dim IntCnt As Integer
                Dim rowForm As DataRow
                ' As in CmdHoldRelease_Click_Qty, the count comes from HoldRelease while rows are
                ' read from the first table. Each row needs ProductID, ProductArID, locationID,
                ' DOC_DATE, Arnumber and HoldRelease.
                For IntCnt = 0 To dstForm.Tables("HoldRelease").Rows.Count - 1
                    '....for Product
                    rowForm = dstForm.Tables(0).Rows(IntCnt)
                    ' isNULL makes a NULL SND ID an empty string, so it takes the create branch. A
                    ' ProductID with no Product row makes ExecuteScalar return Nothing, and
                    ' ToString then throws and rolls back both databases.
                    strSQL = " Select isNULL(snd_Prod_ID,'') from Product where ProductID = @ProductID"
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductID", rowForm("ProductID").ToString())
                    rowForm = Nothing
                    .CommandText = strSQL
                    .CommandType = CommandType.Text
                    .Connection = objSQLConnection
                    .Transaction = objSQLTransaction
                    strProduct = .ExecuteScalar().ToString()
                    If strProduct = "" Then
                        ' The new ID is the next 18-character unprefixed code in
                        ' SndHoProduct.Prod_ID. It is read inside the SND transaction, so it sees
                        ' rows inserted earlier in this call.
                        strProduct = mGenerateID(objSQLConnection_SND, objSQLTransaction_SND, strProduct, "Prod_ID", "SndHoProduct", "", 18, 0)
                        strSQL = " Select * from Product where ProductID = @ProductID"
                        objSQLCommand.CommandText = strSQL
                        objSQLCommand.Parameters.Clear()
                        objSQLCommand.Parameters.AddWithValue("@ProductID", dstForm.Tables(0).Rows(IntCnt).Item("ProductID").ToString())
                        objSQLCommand.Connection = objSQLConnection
                        objDataAdapter.SelectCommand = objSQLCommand
                        ' Fill appends rows, so the table is cleared first; otherwise Rows(0)
                        ' would still hold an earlier pass's product.
                        If objDataSet.Tables.Contains("Product") Then objDataSet.Tables("Product").Clear()
                        objDataAdapter.Fill(objDataSet, "Product")
                        strSQL = "INSERT INTO SndHoProduct (PROD_ID, PROD_CODE, PROD_NAME, PROD_SHORT_NAME, "
                        strSQL &= " COMPOSITE, BATCH_ITEM, SCHEDULED, UCP, PROD_EXP_MONTH, PROD_IDENTITY, UOM, BATCH_MASK,"
                        strSQL &= "  SO_UOM, SO_UNITS, GRA_UOM, GRA_UNITS, WEIGHT, VOLUME, PROD_NEAR_EXP_MONTH, SHIPPER_ID, SHIPPER_UNITS, "
                        strSQL &= " RgaUOM, RgaUnits, ISACTIVE ,PACKS_PER_CARTON , CARTON_PER_SHIPPER,STCK_MARGIN,ISCOMBI_PACK ) VALUES"
                        strSQL &= " ( @PROD_ID, @PROD_CODE, @PROD_NAME, @PROD_SHORT_NAME, "
                        strSQL &= " @COMPOSITE, @BATCH_ITEM, @SCHEDULED, @UCP, @PROD_EXP_MONTH, @PROD_IDENTITY, @UOM, @BATCH_MASK,"
                        strSQL &= " @SO_UOM, @SO_UNITS, @GRA_UOM, @GRA_UNITS, @WEIGHT, @VOLUME, @PROD_NEAR_EXP_MONTH, @SHIPPER_ID, @SHIPPER_UNITS, "
                        strSQL &= " @RgaUOM, @RgaUnits, @ISACTIVE ,@PACKS_PER_CARTON , @CARTON_PER_SHIPPER, @STOCK_MARGIN, @ISCOMBI_PACK ) "
                        With objSQLCommand_SND
                            Dim rowProduct As DataRow
                            .Parameters.Clear()
                            .CommandText = strSQL
                            rowProduct = objDataSet.Tables("Product").Rows(0)
                            ' Only PROD_ID, code, name and shelf life come from data, and the name
                            ' fills both name columns. Every other column gets a fixed value.
                            .Parameters.Add("@PROD_ID", SqlDbType.VarChar).Value = strProduct
                            .Parameters.Add("@PROD_CODE", SqlDbType.VarChar).Value = rowProduct("Code")
                            .Parameters.Add("@PROD_NAME", SqlDbType.VarChar).Value = rowProduct("Name")
                            .Parameters.Add("@PROD_SHORT_NAME", SqlDbType.VarChar).Value = rowProduct("Name")
                            .Parameters.Add("@COMPOSITE", SqlDbType.Char).Value = "N"
                            .Parameters.Add("@BATCH_ITEM", SqlDbType.Char).Value = "Y"
                            .Parameters.Add("@SCHEDULED", SqlDbType.Char).Value = "N"
                            .Parameters.Add("@UCP", SqlDbType.Char).Value = "Y"
                            .Parameters.Add("@PROD_EXP_MONTH", SqlDbType.SmallInt).Value = rowProduct("ShelfLifeInMonths")
                            .Parameters.Add("@PROD_IDENTITY", SqlDbType.VarChar).Value = "F"
                            .Parameters.Add("@UOM", SqlDbType.Char).Value = "EACH"
                            .Parameters.Add("@BATCH_MASK", SqlDbType.VarChar).Value = System.DBNull.Value
                            .Parameters.Add("@SO_UOM", SqlDbType.Char).Value = "EACH"
                            .Parameters.Add("@SO_UNITS", SqlDbType.Decimal).Value = "1"
                            .Parameters.Add("@GRA_UOM", SqlDbType.Char).Value = "EACH"
                            .Parameters.Add("@GRA_UNITS", SqlDbType.Decimal).Value = "1"
                            .Parameters.Add("@WEIGHT", SqlDbType.Decimal).Value = System.DBNull.Value
                            .Parameters.Add("@VOLUME", SqlDbType.Decimal).Value = System.DBNull.Value
                            .Parameters.Add("@PROD_NEAR_EXP_MONTH", SqlDbType.SmallInt).Value = "6"
                            .Parameters.Add("@SHIPPER_ID", SqlDbType.VarChar).Value = "Standard"
                            .Parameters.Add("@SHIPPER_UNITS", SqlDbType.Decimal).Value = "1"
                            .Parameters.Add("@RgaUOM", SqlDbType.Char).Value = System.DBNull.Value
                            .Parameters.Add("@RgaUnits", SqlDbType.Decimal).Value = System.DBNull.Value
                            .Parameters.Add("@ISACTIVE", SqlDbType.Char).Value = "Y"
                            .Parameters.Add("@PACKS_PER_CARTON", SqlDbType.Decimal).Value = "1"
                            .Parameters.Add("@CARTON_PER_SHIPPER", SqlDbType.Decimal).Value = "0"
                            .Parameters.Add("@STOCK_MARGIN", SqlDbType.VarChar).Value = "0.00"
                            .Parameters.Add("@ISCOMBI_PACK", SqlDbType.Char).Value = System.DBNull.Value

                            .Connection = objSQLConnection_SND
                            .Transaction = objSQLTransaction_SND
                            .ExecuteNonQuery()
                            rowProduct = Nothing
                        End With
                        ' The new ID is written back to Product in the main transaction, so later
                        ' calls find it and skip creation.
                        strSQL = " Update Product Set SND_PROD_ID=@SndProdID where ProductID = @ProductID"
                        objSQLCommand.CommandText = strSQL
                        objSQLCommand.Parameters.Clear()
                        objSQLCommand.Parameters.AddWithValue("@SndProdID", strProduct)
                        objSQLCommand.Parameters.AddWithValue("@ProductID", dstForm.Tables(0).Rows(IntCnt).Item("ProductID").ToString())
                        objSQLCommand.Connection = objSQLConnection
                        objSQLCommand.Transaction = objSQLTransaction
                        objSQLCommand.ExecuteNonQuery()
                    End If

                    ' ...For Date
                    strSQL = "Select mfgDate as ManufacturingDate, expiryDate From productar where productarID = @ProductArID"
                    ' Manufacturing and expiry dates go into table Date for the ledger insert. An
                    ' unknown ProductArID leaves the table empty, and Rows(0) later throws and
                    ' rolls back both databases.
                    objSQLCommand.CommandType = CommandType.Text
                    objSQLCommand.CommandText = strSQL
                    objSQLCommand.Parameters.Clear()
                    objSQLCommand.Parameters.AddWithValue("@ProductArID", dstForm.Tables(0).Rows(IntCnt).Item("ProductArID"))
                    objSQLCommand.Connection = objSQLConnection
                    objSQLCommand.Transaction = objSQLTransaction
                    If Not IsNothing(objSQLCommand.Connection) Then
                        objDataAdapter.SelectCommand = objSQLCommand
                        If objDataSet.Tables.Contains("Date") Then objDataSet.Tables("Date").Clear()
                        objDataAdapter.Fill(objDataSet, "Date")
                    End If

                    '...for Location
                    strSQL = " Select snd_loc_ID from comlocmstr where locationID = @LocationID"
                    ' comlocmstr maps the LocationID to the SND location ID. A missing row makes
                    ' ExecuteScalar return Nothing, and ToString throws.
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", dstForm.Tables(0).Rows(IntCnt).Item("locationID"))
                    .Connection = objSQLConnection
                    .Transaction = objSQLTransaction
                    strLocation = .ExecuteScalar().ToString()
                    ' This row supplies the account ID, company ID and state used by the rate
                    ' check, the document ID and the ledger rows.
                    strSQL = " Select LOC_ACC_ID,COM_ID,  LOC_STATE from sndholocation where loc_ID = @LocID"
                    With objSQLCommand_SND
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@LocID", strLocation)
                        .Connection = objSQLConnection_SND
                        .Transaction = objSQLTransaction_SND
                    End With
                    If Not IsNothing(objSQLCommand_SND.Connection) Then
                        objDataAdapter.SelectCommand = objSQLCommand_SND
                        If objDataSet.Tables.Contains("SndLocation") Then objDataSet.Tables("SndLocation").Clear()
                        objDataAdapter.Fill(objDataSet, "SndLocation")
                    End If

                    '...To get Year ID
                    strSQL = " Select Year_ID from sndhoaccountingyear Where " & DateInDBFormat(dstForm.Tables(0).Rows(IntCnt).Item("DOC_DATE"), True) & " between year_begin and year_end "
                    ' DOC_DATE enters the SQL text as a quoted MM/dd/yyyy literal, and the year
                    ' whose range contains it is taken. No match makes ExecuteScalar return
                    ' Nothing, and ToString throws.
                    With objSQLCommand_SND
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Connection = objSQLConnection_SND
                        .Transaction = objSQLTransaction_SND
                    End With
                    strYearID = objSQLCommand_SND.ExecuteScalar().ToString()

                    'To check whether batch rate is defined or not
                    strSQL = " Select Count(*) as No  "
                    ' The rows are keyed by SND product, location, batch (the record's Arnumber)
                    ' and state, the same four keys that select the rows copied into
                    ' sndStockLedger.
                    strSQL &= " from SndBatchRate where prod_ID=@ProdID and loc_ID=@LocID and BATCH_ID=@BatchID and STATE_ID=@StateID"
                    With objSQLCommand_SND
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@ProdID", strProduct)
                        .Parameters.AddWithValue("@LocID", strLocation)
                        .Parameters.AddWithValue("@BatchID", dstForm.Tables(0).Rows(IntCnt).Item("Arnumber"))
                        ' If sndholocation had no row for the location, Rows(0) throws and both
                        ' databases roll back.
                        .Parameters.AddWithValue("@StateID", objDataSet.Tables("SNDLocation").Rows(0).Item("LOC_STATE"))
                        .Connection = objSQLConnection_SND
                        .Transaction = objSQLTransaction_SND
                    End With
                    ' A batch with no rate row stops the whole run. Work for earlier rows, and any
                    ' SndHoProduct row just created for this one, is rolled back on both databases,
                    ' this message is returned and later rows are skipped. No other path assigns
                    ' the result, so a caller sees Nothing when every row was posted.
                    If objSQLCommand_SND.ExecuteScalar = 0 Then
                        objSQLTransaction.Rollback()
                        objSQLTransaction_SND.Rollback()
                        CmdsndTransfer_Click_Qty = "Please define Batch Rate in SND"
                        Exit Try
                    Else
                        ' The line of business is read for one fixed lobID, so every row of every
                        ' call uses the same strLob.
                        strSQL = "Select snd_lob_ID from comlineofbusiness where lobID='F0D8FCC4-1834-4CB2-A9B0-32C9996CEA20'"
                        With objSQLCommand_SND
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Connection = objSQLConnection_SND
                            .Transaction = objSQLTransaction_SND
                        End With
                        strLob = objSQLCommand_SND.ExecuteScalar().ToString()

                        ' The ID joins company, location, line, "TGRN", "GR" and year, and a
                        ' seven-digit serial follows. Company "AB", location "L1", line "X", year
                        ' "9" and serial 42 give "ABL1XTGRNGR9" plus "0000042".
                        strDocID_snd = Trim(objDataSet.Tables("SndLocation").Rows(0).Item("COM_ID").ToString()) & Trim(strLocation) & strLob & "TGRN" & "GR" & Trim(strYearID)
                        ' The Double serial from the SND counter becomes text through implicit
                        ' conversion.
                        strDocNo = Get_Doc_ID("SND", objDataSet.Tables("SndLocation").Rows(0).Item("COM_ID").ToString(), strLocation, strLob, "TGRN", "GR", Trim(strYearID), objSQLConnection_SND, objSQLTransaction_SND, dstForm.Tables(0).Rows(IntCnt).Item("DOC_DATE"), strLob)
                        ' Left takes 7 minus the serial's length in zeros, so 42 gets five. An
                        ' eight-digit serial gives Left a negative length, and it throws.
                        strDocID_snd &= Left("0000000", Len("0000000") - Len(strDocNo)) & strDocNo

                        strSQL = "INSERT INTO [SNDDOCUMENT] ([DOC_ID], [LOC_ID], [COM_ID], [LOB_ID],"
                        strSQL &= " [DOC_TYPE], [DOC_SUB_TYPE],[DOC_NO], [USER_DOC_NO], "
                        strSQL &= " [YEAR_ID],[DOC_DATE], [REMARKS], [TAG_NO],"
                        strSQL &= " [USER_ID], [SYS_DATE], [REF_ID],[CURRENCYID],[ExchangeRate])"
                        strSQL &= " VALUES(@DocID, @LocID, "
                        strSQL &= " @ComID, @LobID,"
                        strSQL &= " 'TGRN','GR' "
                        strSQL &= ", @DocNo, @UserDocNo "
                        strSQL &= ", @YearID,"
                        strSQL &= " " & DateInDBFormat(dstForm.Tables(0).Rows(IntCnt).Item("DOC_DATE"), True) & ""
                        strSQL &= ",''"
                        ' TAG_NO, USER_ID, CURRENCYID and ExchangeRate are fixed literals, REF_ID
                        ' is NULL, REMARKS is empty and SYS_DATE is today's date.
                        strSQL &= ", 'C001CF0800001','Adm',"
                        strSQL &= " '" & Today.ToString("MM/dd/yyyy") & "'"
                        strSQL &= ", NULL , '6D4D986C-D338-11D5-B30E-0050BA899FDD','100') "
                        With objSQLCommand_SND
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@DocID", Trim(strDocID_snd))
                            .Parameters.AddWithValue("@LocID", Trim(strLocation))
                            .Parameters.AddWithValue("@ComID", Trim(objDataSet.Tables("SndLocation").Rows(0).Item("COM_ID").ToString()))
                            .Parameters.AddWithValue("@LobID", Trim(strLob))
                            .Parameters.AddWithValue("@DocNo", Trim(strDocNo))
                            .Parameters.AddWithValue("@UserDocNo", Trim(strDocNo))
                            .Parameters.AddWithValue("@YearID", strYearID)
                            .Connection = objSQLConnection_SND
                            .Transaction = objSQLTransaction_SND
                            .ExecuteNonQuery()
                        End With

                        strSQL = " Insert into sndStockLedger "
                        ' INSERT ... SELECT copies one ledger row per matching SndBatchRate row,
                        ' taking product, location, batch, MRP, NRP, UED, TRF and RATE1 to RATE9.
                        ' COM_ID is fixed to 'SDMN', and RATE4 also serves as DISC_PRICE.
                        strSQL &= " Select @DocID as  DOC_ID,'AA' as SEQ_ID, PROD_ID,LOC_ID,'SDMN' as COM_ID,@LobID as  LOB_ID,BATCH_ID,@AccID ACC_ID,null as INDENT_ID,'N' COMPOSITE," & DateInDBFormat(dstForm.Tables(0).Rows(IntCnt).Item("DOC_DATE"), True) & " as DOC_DATE,  "
                        ' The released quantity fills both REF_QTY and IN_QTY with OUT_QTY 0, so
                        ' each posting is inward.
                        strSQL &= "@HoldRelease  as REF_QTY,0 as FREE_QTY,@HoldRelease as IN_QTY,0 as OUT_QTY,RATE4,'I' as SOURCE,NULL as REASON_ID,0 as TAX_RATE,0 as OCT_RATE,0 as DISC_RATE,Rate4 as DISC_PRICE,1 as SO_UNITS,1 as SHIPPER_NO,"
                        ' A NULL manufacturing or expiry date cannot convert to Date for
                        ' DateInDBFormat. It throws, and both databases roll back.
                        strSQL &= "MRP,NRP,UED,0 as INST_SP_PRICE,0 as SCHEME_SPECIAL_PRICE,NULL as SCHEME_TYPE,'N'IF_NEAR_EXPIRY_ALLOCATION,'N' as IS_TPG, NULL as  SCHEME_NO," & DateInDBFormat(objDataSet.Tables("Date").Rows(0).Item("ManufacturingDate"), True) & " as MFG_DATE,"
                        strSQL &= "" & DateInDBFormat(objDataSet.Tables("Date").Rows(0).Item("ExpiryDate"), True) & " as   EXP_DATE,TRF,RATE1,RATE2,RATE3,RATE4,RATE5,RATE6,RATE7,RATE8,RATE9,0 as GRACE_PERIOD,'N' as IS_UCP,1 as CARTONS,"
                        strSQL &= "0 as LOOSES,'00000000-0000-0000-0000-000000000000' as PO_ID,NULL as PO_NO,0 as SP_DISC,0 as DISC_PER "
                        strSQL &= "from SndBatchRate where prod_ID=@ProdID and loc_ID=@LocID and BATCH_ID=@BatchID and STATE_ID=@StateID"

                        With objSQLCommand_SND
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@DocID", strDocID_snd)
                            .Parameters.AddWithValue("@LobID", strLob)
                            .Parameters.AddWithValue("@AccID", objDataSet.Tables("SndLocation").Rows(0).Item("LOC_ACC_ID"))
                            .Parameters.AddWithValue("@HoldRelease", dstForm.Tables(0).Rows(IntCnt).Item("HoldRelease"))
                            .Parameters.AddWithValue("@ProdID", strProduct)
                            .Parameters.AddWithValue("@LocID", strLocation)
                            .Parameters.AddWithValue("@BatchID", dstForm.Tables(0).Rows(IntCnt).Item("Arnumber"))
                            .Parameters.AddWithValue("@StateID", objDataSet.Tables("SndLocation").Rows(0).Item("LOC_STATE"))
                            .Connection = objSQLConnection_SND
                            .Transaction = objSQLTransaction_SND
                            .ExecuteNonQuery()
                        End With
                    End If
                Next
            End With
            ' The main database commits first, then SND.
            objSQLTransaction.Commit()
            objSQLTransaction_SND.Commit()
            objSQLTransaction = Nothing
            objSQLTransaction_SND = Nothing
        Catch objException As Exception
            ex = objException
            ' Both rollbacks drop the products, documents and ledger rows written for earlier rows
            ' of this call.
            If Not objSQLTransaction Is Nothing Then
                objSQLTransaction.Rollback()
            End If
            If Not objSQLTransaction_SND Is Nothing Then
                objSQLTransaction_SND.Rollback()
            End If
        End Try
        If objSQLConnection.State = ConnectionState.Open Then
            objSQLConnection.Close()
        End If
        If objSQLConnection_SND.State = ConnectionState.Open Then
            objSQLConnection_SND.Close()
        End If
        objSQLConnection = Nothing
        objSQLConnection_SND = Nothing
        objDBAccess = Nothing
        objSQLCommand = Nothing
        objSQLTransaction = Nothing

        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Returns the next serial of one SndIBISCounter series, keyed by module, company, location,
    ''' line, type, sub-type and year, and advances the stored counter. SRNO 41 gives 42 and is
    ''' stored as 42; a missing series is created with 1, and 1 is returned.
    ''' </summary>
    Friend Function Get_Doc_ID(ByVal strMod_ID As String, ByVal strCOM_ID As String, ByVal strLOC_ID As String, ByVal strLOB_ID As String, ByVal strDOC_TYPE As String, ByVal strDOC_SUB_TYPE As String, ByVal strYear_Code As String, ByVal conn_snd As SqlClient.SqlConnection, ByVal objSqlTrans_snd As SqlClient.SqlTransaction, ByVal dtLoginDate As DateTime, ByVal strLoginLob As String) As Double
        Dim exError As Exception = Nothing

        Dim daTemp As New SqlClient.SqlDataAdapter
        Dim dsTemp As New DataSet
        Dim cmdTemp As New SqlClient.SqlCommand

        Dim objMisc As New dsMiscelleanous

        Dim intCommandTimeOut As Integer

        intCommandTimeOut = 50
        Try
            Dim strSQL As String, dblCode As Double
            strSQL = " select * from SndIBISCounter where MODULE_ID = @ModuleID "
            strSQL = strSQL & " and COM_ID = @ComID"
            strSQL = strSQL & " and LOC_ID = @LocID and LOB_ID = @LobID "
            strSQL = strSQL & " and DOC_TYPE = @DocType and DOC_SUB_TYPE = @DocSubType "
            strSQL = strSQL & " and YEAR_ID = @YearID "

            cmdTemp = New SqlClient.SqlCommand(strSQL, conn_snd)
            cmdTemp.Transaction = objSqlTrans_snd
            cmdTemp.Parameters.AddWithValue("@ModuleID", strMod_ID & "")
            cmdTemp.Parameters.AddWithValue("@ComID", strCOM_ID & "")
            cmdTemp.Parameters.AddWithValue("@LocID", strLOC_ID & "")
            cmdTemp.Parameters.AddWithValue("@LobID", strLOB_ID & "")
            cmdTemp.Parameters.AddWithValue("@DocType", strDOC_TYPE & "")
            cmdTemp.Parameters.AddWithValue("@DocSubType", strDOC_SUB_TYPE & "")
            cmdTemp.Parameters.AddWithValue("@YearID", strYear_Code & "")
            daTemp = New SqlClient.SqlDataAdapter(cmdTemp)
            daTemp.Fill(dsTemp, "Counter")
            If dsTemp.Tables(0).Rows.Count > 0 Then
                ' The returned serial is computed from the read value before SQL raises the stored
                ' one by one.
                dblCode = Val(dsTemp.Tables(0).Rows(0).Item("SRNO")) + 1
                ' Last_Transact_Date is written as an MM/dd/yyyy literal of dtLoginDate.
                strSQL = " Update  SndIBISCounter set SRNO = SRNO + 1 ,Last_Transact_Date = '" & dtLoginDate.ToString("MM/dd/yyyy") & "' WHERE "
                strSQL = strSQL & " module_id = @ModuleID AND "
                strSQL = strSQL & "   com_id  = @ComID AND "
                strSQL = strSQL & "   loc_id  =@LocID AND "
                strSQL = strSQL & " lob_id =@LobID AND  "
                strSQL = strSQL & " year_id  =@YearID AND "
                strSQL = strSQL & "   doc_type =@DocType AND "
                strSQL = strSQL & " doc_sub_type  =@DocSubType"
                ' A new command starts without the select's parameters. Its connection and
                ' transaction, and a 50-second timeout, are set again.
                cmdTemp.Dispose()
                cmdTemp = New SqlClient.SqlCommand
                cmdTemp.CommandText = strSQL
                cmdTemp.Parameters.AddWithValue("@ModuleID", strMod_ID & "")
                cmdTemp.Parameters.AddWithValue("@ComID", strCOM_ID & "")
                cmdTemp.Parameters.AddWithValue("@LocID", strLOC_ID & "")
                cmdTemp.Parameters.AddWithValue("@LobID", strLOB_ID & "")
                cmdTemp.Parameters.AddWithValue("@DocType", strDOC_TYPE & "")
                cmdTemp.Parameters.AddWithValue("@DocSubType", strDOC_SUB_TYPE & "")
                cmdTemp.Parameters.AddWithValue("@YearID", strYear_Code & "")
                cmdTemp.CommandTimeout = intCommandTimeOut
                cmdTemp.CommandType = CommandType.Text
                cmdTemp.Connection = conn_snd
                cmdTemp.Transaction = objSqlTrans_snd
                cmdTemp.ExecuteNonQuery()

            Else
                strSQL = ""
                ' A new series gets SRNO 1 and SERIES_START 0, matching the 1 returned.
                strSQL = " insert into SndIBISCounter "
                strSQL = strSQL & " ( module_id, com_id, loc_id, lob_id, year_id, doc_type, doc_sub_type, srno ,LAST_TRANSACT_DATE, SERIES_START)"
                strSQL = strSQL & " values ( "
                strSQL = strSQL & " @ModuleID, "
                strSQL = strSQL & " @ComID, "
                strSQL = strSQL & " @LocID, "
                strSQL = strSQL & " @LobID, "
                strSQL = strSQL & " @YearID, "
                strSQL = strSQL & " @DocType, "
                strSQL = strSQL & " @DocSubType, "
                strSQL = strSQL & " 1, "
                strSQL = strSQL & "'" & dtLoginDate.ToString("MM/dd/yyyy") & "'"
                strSQL = strSQL & ",  0 ) "

                cmdTemp.Dispose()
                cmdTemp = New SqlClient.SqlCommand
                cmdTemp.CommandText = strSQL
                cmdTemp.Parameters.AddWithValue("@ModuleID", strMod_ID & "")
                cmdTemp.Parameters.AddWithValue("@ComID", strCOM_ID & "")
                cmdTemp.Parameters.AddWithValue("@LocID", strLOC_ID & "")
                cmdTemp.Parameters.AddWithValue("@LobID", strLOB_ID & "")
                cmdTemp.Parameters.AddWithValue("@YearID", strYear_Code & "")
                cmdTemp.Parameters.AddWithValue("@DocType", strDOC_TYPE & "")
                cmdTemp.Parameters.AddWithValue("@DocSubType", strDOC_SUB_TYPE & "")
                cmdTemp.CommandTimeout = intCommandTimeOut
                cmdTemp.CommandType = CommandType.Text
                cmdTemp.Connection = conn_snd
                cmdTemp.Transaction = objSqlTrans_snd
                cmdTemp.ExecuteNonQuery()
                dblCode = 1
            End If
            Get_Doc_ID = dblCode
        Catch objException As Exception
            exError = objException

        End Try
        daTemp = Nothing
        dsTemp = Nothing
        cmdTemp = Nothing

        objMisc = Nothing
        If Not exError Is Nothing Then
            Throw New ApplicationException(exError.Message & ControlChars.NewLine & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing

    End Function
    ''' <summary>
    ''' Formats a date as MM/dd/yyyy, optionally quoted for SQL text, and drops the time. The year
    ''' is written as is.
    ''' </summary>
    Friend Function DateInDBFormat(ByVal dtDate As Date, ByVal blnAppendQuotes As Boolean) As String
        Dim month As Integer = dtDate.Month
        Dim day As Integer = dtDate.Day
        Dim year As Integer = dtDate.Year
        Dim strDateInDbFormat As String
        ' Month 7 and day 3 become "07/" and "03/", and two-digit values stay unchanged.
        If month.ToString.Length = 1 Then
            strDateInDbFormat = "0" & month.ToString & "/"
        Else
            strDateInDbFormat = month.ToString & "/"
        End If
        If day.ToString.Length = 1 Then
            strDateInDbFormat = strDateInDbFormat & "0" & day.ToString & "/" & year.ToString
        Else
            strDateInDbFormat = strDateInDbFormat & day.ToString & "/" & year.ToString
        End If
        ' With quotes, the result can go straight into SQL text, as the SND queries use it.
        If blnAppendQuotes Then
            DateInDBFormat = "'" & strDateInDbFormat & "'"
        Else
            DateInDBFormat = strDateInDbFormat
        End If
    End Function
End Class
