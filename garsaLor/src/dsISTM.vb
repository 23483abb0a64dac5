Imports System.Data.SqlClient
''' <summary>
''' Supplies the data behind store-to-store transfers and saves them. The read methods return
''' DataSets for combo boxes and a list grid. InsertData writes one transfer with its Document,
''' ProductionDocument, lot and Stock rows in a single transaction. For one destination store it
''' also posts matching rows to the SND tables through CmdsndTransfer_Click_Qty. Every method
''' converts a caught exception into an ApplicationException whose message adds the class name and
''' the failing method's name.
''' </summary>
Public Class dsISTM
    ''' <summary>
    ''' Returns a DataSet holding one table, "Store", with the stores of the given location ordered
    ''' by name. StoreID and Type are cast to varchar so the caller receives them as strings.
    ''' </summary>
    Public Function FillStore(ByVal StrLocID As String) As DataSet
        'Filling Store Combobox
        Dim Strsql As String
        Dim dasclsStore As New SqlDataAdapter
        Dim dscclsStore As New DataSet
        Dim cmdStore As New SqlCommand
        Dim objdba As New DataBaseAccessSystem
        Dim myConnection As SqlConnection

        ' The connection comes from DataBaseAccessSystem.dbConnection. The same connection is
        ' closed at the end of the method if it is open at that point.
        myConnection = objdba.dbConnection
        Dim clsException As System.Exception = Nothing
        Try
            Strsql = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Store.Name as StoreName,"
            Strsql = Strsql & "Store.Code as StoreCode,Cast(Store.Type as Varchar(50)) as Type From Store Where Store.LocationID=@LocationID"
            Strsql = Strsql & " Order By Store.Name"
            With cmdStore
                .CommandType = CommandType.Text
                .CommandText = Strsql
                .Connection = myConnection
                ' A Nothing location ID is sent as an empty string rather than a null parameter.
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With
            ' Fill runs only when a connection was obtained. SqlDataAdapter.Fill opens a closed
            ' connection itself and restores its prior state afterwards.
            If Not IsNothing(cmdStore.Connection) Then
                dasclsStore.SelectCommand = cmdStore
                dasclsStore.Fill(dscclsStore, "Store")
            End If
            ' The function's return variable already refers to the DataSet, so clearing the local
            ' variables afterwards does not empty the result.
            FillStore = dscclsStore
            dscclsStore = Nothing
            dasclsStore = Nothing
            cmdStore = Nothing
        Catch excCls As Exception
            dscclsStore = Nothing
            dasclsStore = Nothing
            cmdStore = Nothing
            ' The exception is kept rather than rethrown here, so the connection cleanup below
            ' runs before the wrapped exception is raised.
            clsException = excCls
        End Try
        ' The empty Then branch means Close is called only when the connection is still open.
        If Not myConnection.State = ConnectionState.Open Then
        Else
            myConnection.Close()
        End If
        myConnection = Nothing
        objdba = Nothing
        ' The rethrown message is the original message, a new line, then the class name and
        ' TargetSite.Name separated by a colon. The original exception object is not attached as
        ' an inner exception.
        If Not clsException Is Nothing Then
            Throw New ApplicationException(clsException.Message & vbNewLine & _
                                           TypeName(Me) & ":" & _
                                           clsException.TargetSite.Name)
        End If
        clsException = Nothing
    End Function
    ''' <summary>
    ''' Returns two tables in one DataSet, "Product" and "Ar". Both come from the same adapter and
    ''' command, which are filled one after the other.
    ''' </summary>
    Public Function FillProNAr(ByVal StrLocID As String) As DataSet
        Dim Strsql As String
        Dim dasclsStore As New SqlDataAdapter
        Dim dscclsStore As New DataSet
        Dim cmdStore As New SqlCommand
        Dim objdba As New DataBaseAccessSystem
        Dim myConnection As SqlConnection

        myConnection = objdba.dbConnection
        Dim clsException As System.Exception = Nothing
        Try
            ' Lists each product per store that has approved lot rows. Product ID, code, name and
            ' the unit name come from the Code table through Product.UnitID.
            Strsql = "SELECT Cast(Product.ProductID as Varchar(50)) as ProductID,Product.Code as ProductCode,Product.Name as ProductName, Code.Name AS UOM,Cast(ProductAr.StoreID as Varchar(50)) as StoreID FROM ProductAr INNER JOIN"
            Strsql = Strsql & " Product ON ProductAr.ProductID = Product.ProductID INNER JOIN Code ON Product.UnitID = Code.CodeID"
            Strsql = Strsql & "  where (ProductAr.Status = 'Approved')"
            ' HAVING keeps a product/store group only while its summed approved minus allocated
            ' quantity is positive, with missing quantities read as 0. For example, lots of 10
            ' approved/4 allocated and 5 approved/5 allocated give 6 + 0 = 6, so the group is
            ' kept. This query has no location filter.
            Strsql = Strsql & " GROUP BY Product.Name, Product.ProductID, Code.Name,Product.Code,ProductAr.StoreID HAVING (sum(ISNULL(ProductAr.ApprovedQty, 0) - ISNULL(ProductAr.AllocatedQty, 0))>0)Order by Product.Name"
            With cmdStore
                .CommandType = CommandType.Text
                .CommandText = Strsql
                .Connection = myConnection
            End With
            If Not IsNothing(cmdStore.Connection) Then
                dasclsStore.SelectCommand = cmdStore
                ' On this first fill the command carries no parameters; @LocationID is added only
                ' before the second query.
                dasclsStore.Fill(dscclsStore, "Product")
            End If

            ' Lists the lots at the given location whose BalanceQty, with null read as 0, is above
            ' zero, ordered by ArNumber. ProductID and StoreID are returned as strings so the
            ' caller can relate them to the "Product" rows.
            Strsql = "SELECT  Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,ArNumber, ISNULL(BalanceQty,0) AS AvailableQty,"
            Strsql = Strsql & "Cast(ProductAr.ProductID as Varchar(50)) as ProductID,Cast(ProductAr.StoreID as Varchar(50)) as StoreID From ProductAr Where"
            Strsql = Strsql & "  (LocationID = @LocationID) And (ISNULL(BalanceQty,0))>0 Order By ProductAr.ArNumber"
            With cmdStore
                .CommandType = CommandType.Text
                .CommandText = Strsql
                .Connection = myConnection
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With
            If Not IsNothing(cmdStore.Connection) Then
                dasclsStore.SelectCommand = cmdStore
                ' The second Fill reuses the adapter with the rewritten command text, adding an
                ' "Ar" table beside "Product".
                dasclsStore.Fill(dscclsStore, "Ar")
            End If

            FillProNAr = dscclsStore
            dscclsStore = Nothing
            dasclsStore = Nothing
            cmdStore = Nothing
        Catch excCls As Exception
            dscclsStore = Nothing
            dasclsStore = Nothing
            cmdStore = Nothing
            clsException = excCls
        End Try
        If Not myConnection.State = ConnectionState.Open Then
        Else
            myConnection.Close()
        End If
        myConnection = Nothing
        objdba = Nothing
        If Not clsException Is Nothing Then
            Throw New ApplicationException(clsException.Message & vbNewLine & _
                                           TypeName(Me) & ":" & _
                                           clsException.TargetSite.Name)
        End If
        clsException = Nothing
    End Function
    ''' <summary>
    ''' Builds the transfer list for the grid. The "Document" table holds the IST document headers,
    ''' and the "Product" table holds stock-in lines with lot numbers. The two share DocumentID as a
    ''' string column so the caller can relate them.
    ''' </summary>
    Public Function OpenData(ByVal StrFilter As String) As DataSet
        'Displaying Data Grid ISTM List
        Dim dasclsISTN As New SqlDataAdapter
        Dim dscclsISTN As New DataSet
        Dim cmdISTN As New SqlCommand
        Dim clsDBA As New DataBaseAccessSystem
        Dim myConnection As SqlConnection

        myConnection = clsDBA.dbConnection
        Dim clsException As System.Exception = Nothing
        Dim StrSQL As String
        Try
            StrSQL = "SELECT Cast(ProductionDocument.ProductionDocumentID as Varchar(50)) as ProductionDocumentID,Cast(ProductionDocument.DocumentID as Varchar(50)) as DocumentID,"
            StrSQL = StrSQL & "Cast(ProductionDocument.TypeID as Varchar(50)) as TypeID, Cast(ProductionDocument.FromStoreID as Varchar(50)) as FromStoreID,"
            StrSQL = StrSQL & " Cast(ProductionDocument.ToStoreID as Varchar(50)) as ToStoreID ,Document.DocumentDate,Document.DocumentNumber,Document.Remarks,Store.Name AS FromStoreName, "
            ' Store is joined twice: once under its own name for the source store, and once as
            ' Store_1 for the destination store. This gives each row both store names and codes.
            StrSQL = StrSQL & " Store.Code AS FromStoreCode,Store_1.Code AS ToStoreCode,Store_1.Name AS ToStoreName FROM ProductionDocument INNER JOIN"
            StrSQL = StrSQL & " Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN Store ON ProductionDocument.FromStoreID = Store.StoreID "
            StrSQL = StrSQL & " Inner Join Store Store_1 ON ProductionDocument.ToStoreID = Store_1.StoreID"

            ' Only documents whose DocumentType is 'IST' are listed.
            StrSQL = StrSQL & " Where  [Document].[DocumentType] ='IST'"
            ' A blank or whitespace-only filter adds nothing. Any other text is appended verbatim
            ' after "And", so it must be a valid SQL predicate over the joined tables (Document,
            ' ProductionDocument, Store, Store_1).
            If Not Trim(StrFilter) = "" Then
                StrSQL = StrSQL & " And " & StrFilter
            End If

            If Not Trim(StrSQL) = "" Then
                ' Newest documents come first; within the same date, the higher document number
                ' comes first.
                StrSQL = StrSQL & " order by Document.DocumentDate DESC,Document.DocumentNumber DESC "
            End If
            With cmdISTN
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
            End With

            If Not IsNothing(cmdISTN.Connection) Then
                dasclsISTN.SelectCommand = cmdISTN
                dasclsISTN.Fill(dscclsISTN, "Document")
            End If

            ' Returns every Stock row with a positive InQuantity, joined to product, unit name and
            ' lot number. It is not limited to the IST documents of the first query, so the caller
            ' matches rows by DocumentID.
            StrSQL = "SELECT Cast(Product.ProductID as Varchar(50)) as ProductID,Product.Code as ProductCode,Product.Name as ProductName,Code.Name AS UOM,Stock.InQuantity,"
            StrSQL = StrSQL & "Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID, ProductAr.ArNumber,Cast(Stock.DocumentID as Varchar(50)) as DocumentID"
            StrSQL = StrSQL & " FROM Stock INNER JOIN Product ON Stock.ProductID = Product.ProductID INNER JOIN Code ON Product.UnitID = Code.CodeID INNER JOIN"
            StrSQL = StrSQL & " ProductAr ON Stock.ProductArID = ProductAr.ProductArID Where (Stock.InQuantity > 0)"
            ' Every selected column is grouped, so identical stock-in lines collapse into a single
            ' row.
            StrSQL = StrSQL & " GROUP BY Product.ProductID, Product.Code, Product.Name, Code.Name, Stock.InQuantity, ProductAr.ProductArID, ProductAr.ArNumber, Stock.DocumentID"
            With cmdISTN
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = myConnection
            End With
            If Not IsNothing(cmdISTN.Connection) Then
                dasclsISTN.SelectCommand = cmdISTN
                dasclsISTN.Fill(dscclsISTN, "Product")
            End If
            OpenData = dscclsISTN
            dscclsISTN = Nothing
            dasclsISTN = Nothing
            cmdISTN = Nothing
        Catch excCls As Exception
            dscclsISTN = Nothing
            dasclsISTN = Nothing
            cmdISTN = Nothing
            clsException = excCls
        End Try
        If Not myConnection.State = ConnectionState.Open Then
        Else
            myConnection.Close()
        End If
        myConnection = Nothing
        clsDBA = Nothing
        If Not clsException Is Nothing Then
            Throw New ApplicationException(clsException.Message & vbNewLine & _
                                           TypeName(Me) & ":" & _
                                           clsException.TargetSite.Name)
        End If
        clsException = Nothing

    End Function

    ''' <summary>
    ''' Produces the next code in a series of Prefix followed by a zero-padded number, CodeLength
    ''' characters in total. It finds the highest existing code in TableName.FieldName and adds one.
    ''' The query runs on the caller's connection and transaction. The strCode argument is passed
    ''' ByVal, so its reassignment stays local; the code reaches the caller only through the return
    ''' value.
    ''' </summary>
    Friend Function mGenerateID(ByVal myConnection As SqlConnection, ByVal objSqlTrans As SqlTransaction, ByVal strCode As String, ByVal FieldName As String, ByVal TableName As String, ByVal Prefix As String, ByVal CodeLength As Integer, Optional ByVal intIsSystem As Integer = 0) As String
        Dim Strsql As String
        Dim Anyvalue As Long
        Dim m_dstGet As DataSet
        Dim m_dstTables As DataSet
        Dim clsException As System.Exception = Nothing
        Dim NewString As String
        m_dstTables = New DataSet
        m_dstGet = New DataSet

        Dim LenStrCode, LenPrefix As Integer

        Dim cmdGen As New SqlClient.SqlCommand
        Dim dasclsLogin As New SqlClient.SqlDataAdapter

        Try
            ' The two queries differ only in that intIsSystem = 1 also skips rows whose ISSYSTEM
            ' is 1. Both keep rows whose leading characters equal Prefix and sort them by the
            ' numeric part. With an empty Prefix, every row qualifies.
            If intIsSystem <> 1 Then
                Strsql = "SELECT [" & FieldName & "], CAST(SUBSTRING([" & FieldName & "], LEN('" & Prefix & "') + 1, LEN('" & Prefix & "') + " & CodeLength & ") AS INTEGER) AS FIELD_VALUE FROM " & TableName & " WHERE SUBSTRING(" & FieldName & ",1,LEN('" & Prefix & "')) = '" & Prefix & "' " & "ORDER BY  CAST(SUBSTRING([" & FieldName & "], LEN('" & Prefix & "') + 1, LEN('" & Prefix & "') + " & CodeLength & ") AS INTEGER)"
            Else
                Strsql = "SELECT [" & FieldName & "], CAST(SUBSTRING([" & FieldName & "], LEN('" & Prefix & "') + 1, LEN('" & Prefix & "') + " & CodeLength & ") AS INTEGER) AS FIELD_VALUE FROM " & TableName & " WHERE SUBSTRING(" & FieldName & ",1,LEN('" & Prefix & "')) = '" & Prefix & "' AND (ISSYSTEM <> 1 OR ISSYSTEM IS NULL) " & "ORDER BY  CAST(SUBSTRING([" & FieldName & "], LEN('" & Prefix & "') + 1, LEN('" & Prefix & "') + " & CodeLength & ") AS INTEGER)"

            End If
            With cmdGen
                .CommandType = CommandType.Text
                .Connection = myConnection
                .Transaction = objSqlTrans
                .CommandText = Strsql
            End With
            dasclsLogin.SelectCommand = cmdGen
            ' The query text is built by concatenation, so FieldName, TableName and Prefix go into
            ' the SQL as given. CAST to INTEGER fails in the database if a matching row's numeric
            ' part is not a number.
            dasclsLogin.Fill(m_dstGet)

            NewString = ""
            ' When no rows match, the series starts at 1 (Else branch below).
            If m_dstGet.Tables(0).DefaultView.Count > 0 Then
                Dim I As Integer = m_dstGet.Tables(0).DefaultView.Count

                ' The last row in the ascending sort holds the highest number, so its first column
                ' (the raw code) is the base for the increment.
                NewString = Trim(CStr(m_dstGet.Tables(0).DefaultView.Item(I - 1)(0)))
                ' The stored code must be exactly CodeLength characters after trimming. Otherwise
                ' a message box is shown and the exception is thrown, which the Catch wraps.
                If Not Len(Trim(NewString)) = (CodeLength) Then
                    MsgBox("Code Length is not matching", MsgBoxStyle.Critical, "Message")
                    Throw New Exception("Code Length is not matching")
                End If
                Dim LenStr, LenPref As Integer
                Dim strnew As String
                LenPref = Len(Prefix)
                LenStr = CodeLength - LenPref
                ' The prefix comparison ignores case.
                If Not UCase(Left(Trim(NewString), LenPref)) = UCase(Prefix) Then
                    MsgBox("Code Prefix is not matching", MsgBoxStyle.Critical, "Message")
                    Throw New Exception("Code Prefix is not matching")
                End If

                ' The numeric part is taken as the rightmost CodeLength - Len(Prefix) characters.
                strnew = Right(Trim(NewString), LenStr)
                Anyvalue = CLng(strnew)
                Anyvalue = Anyvalue + 1
                ' Str puts a leading space before positive numbers, which Trim removes before the
                ' length is used for padding.
                NewString = Trim(Str(Anyvalue))
                ' Worked case: Prefix "PR", CodeLength 8, last code "PR000041". The numeric part
                ' 000041 becomes 42. Space(8 - 2 - 2) gives four blanks, which turn into "0000",
                ' so the result is "PR000042". If the incremented number no longer fits, the Space
                ' count goes negative and Space raises an error.
                NewString = Replace(Space((CodeLength) - Len(Prefix) - Len(NewString)), " ", "0") & NewString
                NewString = Prefix & NewString
                strCode = NewString
                mGenerateID = strCode
            Else
                ' First code in an empty series: Prefix "PR" with CodeLength 8 gives "PR000001".
                ' An empty prefix with length 18 gives seventeen zeros followed by 1.
                NewString = Trim(Str(1))
                NewString = Replace(Space((CodeLength) - Len(Prefix) - Len(NewString)), " ", "0") & NewString
                NewString = Prefix & NewString
                strCode = NewString
                mGenerateID = strCode
            End If

        Catch excCls As Exception
            ' Errors, including the two length and prefix checks above, end up here and are
            ' rethrown below in the wrapped form.
            clsException = excCls
        End Try

        myConnection = Nothing
        m_dstTables = Nothing
        m_dstGet = Nothing
        cmdGen = Nothing
        If Not clsException Is Nothing Then
            Throw New ApplicationException(clsException.Message & vbNewLine & _
                                           TypeName(Me) & ":" & _
                                           clsException.TargetSite.Name)
        End If
        clsException = Nothing
    End Function
    ''' <summary>
    ''' Posts each product line of a transfer to the SND tables. Reads on production data go through
    ''' the caller's ObjConn and SqlTrans, so they see that transaction's uncommitted rows. SND
    ''' writes go through a separate connection and transaction opened here. Returns "Saved" after
    ''' committing that posting transaction, returns a message after rolling it back when a batch
    ''' rate is missing, and throws the wrapped exception on any other error.
    ''' </summary>
    Public Function CmdsndTransfer_Click_Qty(ByVal dstForm As DataSet, ByVal ObjConn As SqlClient.SqlConnection, ByVal SqlTrans As SqlClient.SqlTransaction) As String
        Dim cmdSndTransfer As New SqlClient.SqlCommand
        Dim cmdsndTransfer_new As New SqlClient.SqlCommand
        Dim dtsSndTransfer As New DataSet
        Dim dasSndTransfer As New SqlClient.SqlDataAdapter
        Dim sSQLPROD As String
        Dim clsException As System.Exception = Nothing

        Dim objdba As New DataBaseAccessSystem
        Dim myConnection As SqlClient.SqlConnection

        ' The posting connection must already be open, because BeginTransaction is called on it
        ' immediately. This second transaction is committed or rolled back independently of the
        ' caller's.
        myConnection = objdba.dbConnection_SND_POSTING
        Dim objSqlTrans As SqlClient.SqlTransaction = myConnection.BeginTransaction

        Dim dsMisc As dsMiscelleanous
        dsMisc = New dsMiscelleanous

        Try
            Dim strProdCode, StrComID, StrLocID, strLOBID, strDocID As String
            Dim StrAccID, strBatchID, strDocNo, strYearCode, strSndLocID As String
            Dim i, intNumberOfRows As Integer

            ' The loop runs over every row of the form's "Product" table. Each row gets its own
            ' SNDDOCUMENT header and its own ledger rows.
            intNumberOfRows = dstForm.Tables("Product").Rows.Count - 1

            Dim row1 As DataRow
            For i = 0 To intNumberOfRows

                row1 = dstForm.Tables("Product").Rows(i)

                ' snd_Prod_ID is the product's existing SND code. ISNULL turns a missing code into
                ' an empty string, which triggers its creation below.
                strProdCode = " Select isNULL(snd_Prod_ID,'') from Product where ProductID =" & row1("ItemID").ToString & ""
                row1 = Nothing
                With cmdSndTransfer
                    .CommandType = CommandType.Text
                    .CommandText = strProdCode
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                End With

                strProdCode = cmdSndTransfer.ExecuteScalar.ToString

                If strProdCode = "" Then
                    ' A new SND product code is generated from SndHoProduct.Prod_ID with no prefix
                    ' and a length of 18, on the posting connection and inside its transaction.
                    strProdCode = mGenerateID(myConnection, objSqlTrans, strProdCode, "Prod_ID", "SndHoProduct", "", 18)

                    ' The full production Product row is loaded so its Code, Name and
                    ' ShelfLifeInMonths can be copied into the new SND product.
                    sSQLPROD = " Select * from Product where ProductID =" & dstForm.Tables("Product").Rows(i)("ItemID").ToString & ""

                    cmdSndTransfer.CommandText = sSQLPROD
                    cmdSndTransfer.Connection = ObjConn
                    dasSndTransfer.SelectCommand = cmdSndTransfer
                    ' The "Product" table is cleared before each refill, so Rows(0) below is
                    ' always the current product rather than one from an earlier iteration.
                    If dtsSndTransfer.Tables.Contains("Product") Then dtsSndTransfer.Tables("Product").Clear()
                    dasSndTransfer.Fill(dtsSndTransfer, "Product")

                    sSQLPROD = "INSERT INTO SndHoProduct (PROD_ID, PROD_CODE, PROD_NAME, PROD_SHORT_NAME, "
                    sSQLPROD = sSQLPROD & " COMPOSITE, BATCH_ITEM, SCHEDULED, UCP, PROD_EXP_MONTH, PROD_IDENTITY, UOM, BATCH_MASK,"
                    sSQLPROD = sSQLPROD & "  SO_UOM, SO_UNITS, GRA_UOM, GRA_UNITS, WEIGHT, VOLUME, PROD_NEAR_EXP_MONTH, SHIPPER_ID, SHIPPER_UNITS, "
                    sSQLPROD = sSQLPROD & " RgaUOM, RgaUnits, ISACTIVE ,PACKS_PER_CARTON , CARTON_PER_SHIPPER,STCK_MARGIN,ISCOMBI_PACK ) VALUES"
                    sSQLPROD = sSQLPROD & " ( @PROD_ID, @PROD_CODE, @PROD_NAME, @PROD_SHORT_NAME, "
                    sSQLPROD = sSQLPROD & " @COMPOSITE, @BATCH_ITEM, @SCHEDULED, @UCP, @PROD_EXP_MONTH, @PROD_IDENTITY, @UOM, @BATCH_MASK,"
                    sSQLPROD = sSQLPROD & " @SO_UOM, @SO_UNITS, @GRA_UOM, @GRA_UNITS, @WEIGHT, @VOLUME, @PROD_NEAR_EXP_MONTH, @SHIPPER_ID, @SHIPPER_UNITS, "
                    sSQLPROD = sSQLPROD & " @RgaUOM, @RgaUnits, @ISACTIVE ,@PACKS_PER_CARTON , @CARTON_PER_SHIPPER, @STOCK_MARGIN, @ISCOMBI_PACK ) "

                    ' Parameters are cleared first because cmdsndTransfer_new is reused across
                    ' iterations and later holds the batch-rate parameters.
                    cmdsndTransfer_new.Parameters.Clear()
                    cmdsndTransfer_new.CommandText = sSQLPROD

                    Dim row2 As DataRow

                    'Getting data from Existing system
                    row2 = dtsSndTransfer.Tables("Product").Rows(0)

                    ' Only code, name (also used as the short name) and shelf life come from the
                    ' production row. Every other column is a fixed default, passed as a string or
                    ' DBNull and converted by the parameter's declared SqlDbType.
                    cmdsndTransfer_new.Parameters.Add("@PROD_ID", SqlDbType.VarChar).Value = strProdCode
                    cmdsndTransfer_new.Parameters.Add("@PROD_CODE", SqlDbType.VarChar).Value = row2.Item("Code")
                    cmdsndTransfer_new.Parameters.Add("@PROD_NAME", SqlDbType.VarChar).Value = row2.Item("Name")
                    cmdsndTransfer_new.Parameters.Add("@PROD_SHORT_NAME", SqlDbType.VarChar).Value = row2.Item("Name")
                    cmdsndTransfer_new.Parameters.Add("@COMPOSITE", SqlDbType.Char).Value = "N"
                    cmdsndTransfer_new.Parameters.Add("@BATCH_ITEM", SqlDbType.Char).Value = "Y"
                    cmdsndTransfer_new.Parameters.Add("@SCHEDULED", SqlDbType.Char).Value = "N"
                    cmdsndTransfer_new.Parameters.Add("@UCP", SqlDbType.Char).Value = "Y"
                    cmdsndTransfer_new.Parameters.Add("@PROD_EXP_MONTH", SqlDbType.SmallInt).Value = row2.Item("ShelfLifeInMonths")
                    cmdsndTransfer_new.Parameters.Add("@PROD_IDENTITY", SqlDbType.VarChar).Value = "F"
                    cmdsndTransfer_new.Parameters.Add("@UOM", SqlDbType.Char).Value = "EACH"
                    cmdsndTransfer_new.Parameters.Add("@BATCH_MASK", SqlDbType.VarChar).Value = System.DBNull.Value
                    cmdsndTransfer_new.Parameters.Add("@SO_UOM", SqlDbType.Char).Value = "EACH"
                    cmdsndTransfer_new.Parameters.Add("@SO_UNITS", SqlDbType.Decimal).Value = "1"
                    cmdsndTransfer_new.Parameters.Add("@GRA_UOM", SqlDbType.Char).Value = "EACH"
                    cmdsndTransfer_new.Parameters.Add("@GRA_UNITS", SqlDbType.Decimal).Value = "1"
                    cmdsndTransfer_new.Parameters.Add("@WEIGHT", SqlDbType.Decimal).Value = System.DBNull.Value
                    cmdsndTransfer_new.Parameters.Add("@VOLUME", SqlDbType.Decimal).Value = System.DBNull.Value
                    cmdsndTransfer_new.Parameters.Add("@PROD_NEAR_EXP_MONTH", SqlDbType.SmallInt).Value = "6"
                    cmdsndTransfer_new.Parameters.Add("@SHIPPER_ID", SqlDbType.VarChar).Value = "Standard"
                    cmdsndTransfer_new.Parameters.Add("@SHIPPER_UNITS", SqlDbType.Decimal).Value = "1"
                    cmdsndTransfer_new.Parameters.Add("@RgaUOM", SqlDbType.Char).Value = System.DBNull.Value
                    cmdsndTransfer_new.Parameters.Add("@RgaUnits", SqlDbType.Decimal).Value = System.DBNull.Value
                    cmdsndTransfer_new.Parameters.Add("@ISACTIVE", SqlDbType.Char).Value = "Y"
                    cmdsndTransfer_new.Parameters.Add("@PACKS_PER_CARTON", SqlDbType.Decimal).Value = "1"
                    cmdsndTransfer_new.Parameters.Add("@CARTON_PER_SHIPPER", SqlDbType.Decimal).Value = "0"
                    cmdsndTransfer_new.Parameters.Add("@STOCK_MARGIN", SqlDbType.VarChar).Value = "0.00"
                    cmdsndTransfer_new.Parameters.Add("@ISCOMBI_PACK", SqlDbType.Char).Value = System.DBNull.Value
                    ' The insert runs on the posting connection and transaction, so it is undone
                    ' if the SND posting rolls back.
                    cmdsndTransfer_new.Connection = myConnection
                    cmdsndTransfer_new.Transaction = objSqlTrans

                    cmdsndTransfer_new.ExecuteNonQuery()
                    row2 = Nothing

                    'updating Prod ID to the production system.
                    sSQLPROD = " Update Product Set SND_PROD_ID='" & strProdCode & "' where ProductID =" & dstForm.Tables("Product").Rows(i)("ItemID").ToString & ""
                    ' The new code is written back to Product through the caller's transaction, so
                    ' the next run for this product finds the code and skips creation. This write
                    ' commits or rolls back with the caller's transaction, not the posting one.
                    cmdSndTransfer.CommandText = sSQLPROD
                    cmdSndTransfer.Connection = ObjConn
                    cmdSndTransfer.Transaction = SqlTrans
                    cmdSndTransfer.ExecuteNonQuery()

                End If

                ' Manufacturing and expiry dates come from the production lot named by the row's
                ' ArID. They become MFG_DATE and EXP_DATE in the stock ledger.
                sSQLPROD = "Select mfgDate as ManufacturingDate, expiryDate From productar where productarID=" & dstForm.Tables("Product").Rows(i).Item("ArID") & ""
                With cmdSndTransfer
                    .CommandType = CommandType.Text
                    .CommandText = sSQLPROD
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                End With

                If Not IsNothing(cmdSndTransfer.Connection) Then
                    dasSndTransfer.SelectCommand = cmdSndTransfer
                    ' The "Date" table is cleared before each refill so that Rows(0) belongs to
                    ' the current lot.
                    If dtsSndTransfer.Tables.Contains("Date") Then dtsSndTransfer.Tables("Date").Clear()
                    dasSndTransfer.Fill(dtsSndTransfer, "Date")
                End If

                'Sndlocation accountID
                sSQLPROD = " Select snd_loc_ID from comlocmstr where locationID=@LocationID"

                ' The SND location code is looked up from the document's LocationID. The location
                ' is the same for every product row.
                With cmdSndTransfer
                    .CommandType = CommandType.Text
                    .CommandText = sSQLPROD
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", dstForm.Tables("Document").Rows(0).Item("LocationID"))
                End With

                ' ExecuteScalar returns Nothing when no row matches, so ToString would fail if the
                ' location has no mapping.
                strSndLocID = cmdSndTransfer.ExecuteScalar.ToString


                ' The location's account, company and state are read from the SND side. The
                ' location code is placed in the SQL text as a literal.
                sSQLPROD = " Select LOC_ACC_ID,COM_ID,  LOC_STATE from sndholocation where loc_ID='" & strSndLocID & "'"

                With cmdsndTransfer_new
                    .CommandType = CommandType.Text
                    .CommandText = sSQLPROD
                    .Connection = myConnection
                    .Transaction = objSqlTrans
                End With

                If Not IsNothing(cmdsndTransfer_new.Connection) Then
                    dasSndTransfer.SelectCommand = cmdsndTransfer_new
                    ' "SndLocation" is not cleared between iterations, so rows accumulate. Rows(0)
                    ' stays correct only because every iteration looks up the same location.
                    dasSndTransfer.Fill(dtsSndTransfer, "SndLocation")
                End If

                'Get the Sub Year ID To be inserted
                sSQLPROD = " Select Year_ID from sndhoaccountingyear Where " & DateInDBFormat(dstForm.Tables("Document").Rows(0).Item("DocumentDate"), True) & " between year_begin and year_end "
                ' The SND year is the Year_ID whose year_begin to year_end range contains the
                ' document date. The date is formatted by DateInDBFormat as a quoted MM/dd/yyyy
                ' literal.
                With cmdsndTransfer_new
                    .CommandType = CommandType.Text
                    .CommandText = sSQLPROD
                    .Connection = myConnection
                    .Transaction = objSqlTrans
                End With

                strYearCode = cmdsndTransfer_new.ExecuteScalar.ToString

                'Prod Batch Rate
                sSQLPROD = " Select Count(*) as No  "
                ' Counts the SndBatchRate rows for this product, SND location, batch (the lot's
                ' Arnumber) and the location's state. The same four filters select the rates
                ' copied into the stock ledger below.
                sSQLPROD = sSQLPROD & " from SndBatchRate where prod_ID=@ProdID and loc_ID=@LocID and "

                sSQLPROD = sSQLPROD & " BATCH_ID=@BatchID and STATE_ID=@StateID"
                With cmdsndTransfer_new
                    .CommandType = CommandType.Text
                    .CommandText = sSQLPROD
                    .Connection = myConnection
                    .Transaction = objSqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProdID", strProdCode)
                    .Parameters.AddWithValue("@LocID", strSndLocID)
                    .Parameters.AddWithValue("@BatchID", dstForm.Tables("Product").Rows(i)("Arnumber"))
                    ' Looking up "SNDLocation" finds the "SndLocation" table, because
                    ' DataTableCollection matches names case-insensitively when no other table
                    ' differs only by case.
                    .Parameters.AddWithValue("@StateID", dtsSndTransfer.Tables("SNDLocation").Rows(0).Item("LOC_STATE"))
                End With
                ' With no batch rate, nothing could be copied into the ledger. The posting
                ' transaction is rolled back and the message is returned; InsertData then rolls
                ' back its own transaction.
                If cmdsndTransfer_new.ExecuteScalar = 0 Then
                    objSqlTrans.Rollback()
                    CmdsndTransfer_Click_Qty = "Please define Batch Rate in SND"
                    Exit Try
                End If
                'For TGRN Posting In snd
                ' strLOBID
                sSQLPROD = "Select snd_lob_ID from comlineofbusiness where lobID='F0D8FCC4-1834-4CB2-A9B0-32C9996CEA20'"
                ' Reads snd_lob_ID for one fixed lobID. The result becomes LOB_ID for the SND
                ' document, counter and ledger rows.
                With cmdSndTransfer
                    .CommandType = CommandType.Text
                    .CommandText = sSQLPROD
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                End With
                strLOBID = cmdSndTransfer.ExecuteScalar.ToString
                'StrComID

                sSQLPROD = "Select snd_com_id from comCompanyMstr"
                ' The company code is taken from the first row comcomCompanyMstr returns, with no
                ' filter.
                With cmdSndTransfer
                    .CommandType = CommandType.Text
                    .CommandText = sSQLPROD
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                End With
                StrComID = cmdSndTransfer.ExecuteScalar.ToString

                'strDocID
                strDocID = Trim(StrComID) & Trim(strSndLocID) & strLOBID & "TGRNGR" & Trim(strYearCode)

                ' The next number in the SND counter keyed by module "SND", company, location,
                ' line of business, type "TGRN", subtype "GR" and year. Get_Doc_ID both reads and
                ' increments it inside the posting transaction.
                strDocNo = Get_Doc_ID("SND", StrComID, strSndLocID, strLOBID, "TGRN", "GR", Trim(strYearCode), myConnection, objSqlTrans, dstForm.Tables("Document").Rows(0).Item("DocumentDate"), strLOBID)
                ' The number is left-padded with zeros to seven digits and appended to company,
                ' location, LOB, "TGRNGR" and year. For example, number 42 becomes "0000042". More
                ' than seven digits would give Left a negative length, which raises an error.
                strDocID = strDocID & Left("0000000", Len("0000000") - Len(strDocNo)) & strDocNo
                ' One SNDDOCUMENT header is written for each product row. The number is used as
                ' both DOC_NO and USER_DOC_NO. USER_ID, TAG_NO, CURRENCYID and ExchangeRate are
                ' fixed values.
                sSQLPROD = "INSERT INTO [SNDDOCUMENT] ([DOC_ID], [LOC_ID], [COM_ID], [LOB_ID],"
                sSQLPROD = sSQLPROD & " [DOC_TYPE], [DOC_SUB_TYPE],[DOC_NO], [USER_DOC_NO], "
                sSQLPROD = sSQLPROD & " [YEAR_ID],[DOC_DATE], [REMARKS], [TAG_NO],"
                sSQLPROD = sSQLPROD & " [USER_ID], [SYS_DATE], [REF_ID],[CURRENCYID],[ExchangeRate])"
                sSQLPROD = sSQLPROD & " VALUES('" & Trim(strDocID) & "','" & Trim(strSndLocID) & "', "
                sSQLPROD = sSQLPROD & " '" & Trim(StrComID) & "', '" & Trim(strLOBID) & "',"
                sSQLPROD = sSQLPROD & " 'TGRN','GR' "
                sSQLPROD = sSQLPROD & ", '" & Trim(strDocNo) & "','" & Trim(strDocNo) & "' "
                sSQLPROD = sSQLPROD & ", '" & strYearCode & "',"
                sSQLPROD = sSQLPROD & " " & DateInDBFormat(dstForm.Tables("Document").Rows(0).Item("DocumentDate"), True) & ""
                sSQLPROD = sSQLPROD & ",''"
                sSQLPROD = sSQLPROD & ", 'C001CF0800001','Adm',"
                ' SYS_DATE is today's date as MM/dd/yyyy. DOC_DATE uses the transfer's document
                ' date.
                sSQLPROD = sSQLPROD & " '" & Today.ToString("MM/dd/yyyy") & "'"
                sSQLPROD = sSQLPROD & ", NULL , '6D4D986C-D338-11D5-B30E-0050BA899FDD','100') "
                With cmdsndTransfer_new
                    .CommandType = CommandType.Text
                    .CommandText = sSQLPROD
                    .Connection = myConnection
                    .Transaction = objSqlTrans
                    .ExecuteNonQuery()
                End With

                'For StockLedger
                sSQLPROD = " Insert into sndStockLedger "
                ' INSERT...SELECT writes one ledger row per matching SndBatchRate row. Rates, MRP,
                ' NRP, UED and TRF are copied from the batch rate. Document, company, LOB, account
                ' and dates are supplied as literals. SEQ_ID is 'AA' on every row.
                sSQLPROD = sSQLPROD & " Select '" & strDocID & "' as  DOC_ID,'AA' as SEQ_ID, PROD_ID,LOC_ID,'" & StrComID & "' as COM_ID,'" & strLOBID & "' as  LOB_ID,"
                sSQLPROD = sSQLPROD & " BATCH_ID,'" & dtsSndTransfer.Tables("SndLocation").Rows(0).Item("LOC_ACC_ID") & "' ACC_ID,null as INDENT_ID,'N' COMPOSITE," & DateInDBFormat(dstForm.Tables("Document").Rows(0).Item("DocumentDate"), True) & " as DOC_DATE,  "
                ' The transferred Quantity is used for both REF_QTY and IN_QTY, with OUT_QTY 0, so
                ' this is an inward entry. DISC_PRICE repeats RATE4.
                sSQLPROD = sSQLPROD & "'" & dstForm.Tables("Product").Rows(i)("Quantity") & "'  as REF_QTY,0 as FREE_QTY,'" & dstForm.Tables("Product").Rows(i)("Quantity") & "' as IN_QTY,"
                sSQLPROD = sSQLPROD & " 0 as OUT_QTY,RATE4,'I' as SOURCE,NULL as REASON_ID,0 as TAX_RATE,0 as OCT_RATE,0 as DISC_RATE,Rate4 as DISC_PRICE,1 as SO_UNITS,1 as SHIPPER_NO,"

                sSQLPROD = sSQLPROD & " MRP,NRP,UED,0 as INST_SP_PRICE,0 as SCHEME_SPECIAL_PRICE,NULL as SCHEME_TYPE,'N'IF_NEAR_EXPIRY_ALLOCATION,'N' as IS_TPG, "
                sSQLPROD = sSQLPROD & " NULL as  SCHEME_NO," & DateInDBFormat(dtsSndTransfer.Tables("Date").Rows(0).Item("ManufacturingDate"), True) & " as MFG_DATE,"
                sSQLPROD = sSQLPROD & "" & DateInDBFormat(dtsSndTransfer.Tables("Date").Rows(0).Item("expiryDate"), True) & " as   EXP_DATE,TRF,RATE1,RATE2,RATE3,RATE4,"
                sSQLPROD = sSQLPROD & " RATE5,RATE6,RATE7,RATE8,RATE9,0 as GRACE_PERIOD,'N' as IS_UCP,1 as CARTONS,"
                sSQLPROD = sSQLPROD & " 0 as LOOSES,'00000000-0000-0000-0000-000000000000' as PO_ID,NULL as PO_NO,0 as SP_DISC,0 as DISC_PER "
                sSQLPROD = sSQLPROD & " from SndBatchRate where prod_ID=@ProdID and loc_ID=@LocID and BATCH_ID=@BatchID and STATE_ID=@StateID"

                With cmdsndTransfer_new
                    .CommandType = CommandType.Text
                    .CommandText = sSQLPROD
                    .Connection = myConnection
                    .Transaction = objSqlTrans
                    ' The parameters are rebuilt with the same four values as the batch-rate
                    ' count, so the rows copied here are the ones counted there.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProdID", strProdCode)
                    .Parameters.AddWithValue("@LocID", strSndLocID)
                    .Parameters.AddWithValue("@BatchID", dstForm.Tables("Product").Rows(i)("Arnumber"))
                    .Parameters.AddWithValue("@StateID", dtsSndTransfer.Tables("SndLocation").Rows(0).Item("LOC_STATE"))
                End With

                cmdsndTransfer_new.ExecuteNonQuery()

            Next

            ' "Saved" is set before Commit. If Commit throws, the Catch still wraps and rethrows,
            ' so the caller never receives "Saved" for a failed commit.
            CmdsndTransfer_Click_Qty = "Saved"
            objSqlTrans.Commit()

            objSqlTrans = Nothing

        Catch excCls As Exception
            clsException = excCls
            ' After a successful commit, objSqlTrans is set to Nothing at the end of the Try. A
            ' later exception is therefore not followed by a Rollback.
            If Not objSqlTrans Is Nothing Then
                objSqlTrans.Rollback()
            End If
        End Try

        ' Only the posting connection opened here is closed. The caller's ObjConn is left for
        ' InsertData to close.
        If Not myConnection.State = ConnectionState.Open Then
        Else
            myConnection.Close()
        End If
        myConnection = Nothing
        objdba = Nothing
        cmdsndTransfer_new = Nothing
        objSqlTrans = Nothing
        If Not clsException Is Nothing Then
            Throw New ApplicationException(clsException.Message & vbNewLine & _
                                           TypeName(Me) & ":" & _
                                           clsException.TargetSite.Name)
        End If
        clsException = Nothing

    End Function

    ''' <summary>
    ''' Returns the next serial number for one SndIBISCounter key and advances the stored counter in
    ''' the same transaction. An existing row yields its SRNO + 1 and is updated. A missing row is
    ''' created with SRNO 1 and SERIES_START 0, and 1 is returned. Example: a stored SRNO of 41
    ''' returns 42 and leaves 42 in the table.
    ''' </summary>
    Friend Function Get_Doc_ID(ByVal strMod_ID As String, ByVal strCOM_ID As String, ByVal strLOC_ID As String, ByVal strLOB_ID As String, _
    ByVal strDOC_TYPE As String, ByVal strDOC_SUB_TYPE As String, ByVal strYear_Code As String, ByVal conn_snd As SqlClient.SqlConnection, _
    ByVal objSqlTrans_snd As SqlClient.SqlTransaction, ByVal dtLoginDate As Date, ByVal strLoginLob As String) As Double

        Dim clsException As System.Exception = Nothing
        Dim sSQL_ID As String
        Dim dafill As New SqlClient.SqlDataAdapter
        Dim dsCounter As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim dblIncr As Double
        Dim iLockTimeOut As Integer

        Dim dsMiscellaneous As New dsMiscelleanous
        ' Used as CommandTimeout for the update or insert, in seconds.
        iLockTimeOut = 50
        Try
            'Checking of counter Existence
            sSQL_ID = " select * from SndIBISCounter" & _
                        " where MODULE_ID = '" & strMod_ID & "' "
            sSQL_ID = sSQL_ID & " and COM_ID = '" & strCOM_ID & "'"
            sSQL_ID = sSQL_ID & " and LOC_ID = '" & strLOC_ID & "' and LOB_ID = '" & strLOB_ID & "' "
            sSQL_ID = sSQL_ID & " and DOC_TYPE = '" & strDOC_TYPE & "' and DOC_SUB_TYPE = '" & strDOC_SUB_TYPE & "' "
            sSQL_ID = sSQL_ID & " and YEAR_ID = '" & strYear_Code & "' "
            ' The counter is read on the caller's connection and transaction, so the update below
            ' applies to the same row within that transaction.
            cmd = New SqlClient.SqlCommand(sSQL_ID, conn_snd)
            cmd.Transaction = objSqlTrans_snd
            dafill = New SqlClient.SqlDataAdapter(cmd)
            dafill.Fill(dsCounter, "Counter")

            If dsCounter.Tables(0).Rows.Count > 0 Then

                ' Val reads SRNO leniently; a value that is not numeric reads as 0, and the result
                ' is then 1.
                dblIncr = Val(dsCounter.Tables(0).Rows(0)("SRNO")) + 1
                ' SRNO is incremented in the database rather than set to dblIncr, and
                ' Last_Transact_Date is set to the passed date as MM/dd/yyyy.
                sSQL_ID = " Update  SndIBISCounter set SRNO = SRNO + 1 ,Last_Transact_Date = '" & dtLoginDate.ToString("MM/dd/yyyy") & "' WHERE "
                sSQL_ID = sSQL_ID & " module_id = '" & strMod_ID & "' AND " & _
                "  com_id  = '" & strCOM_ID & "' AND " & _
                "  loc_id  ='" & strLOC_ID & "' AND "
                sSQL_ID = sSQL_ID & " lob_id ='" & strLOB_ID & "' AND " & _
                        " year_id  ='" & strYear_Code & "' AND  " & _
                        " doc_type ='" & strDOC_TYPE & "' AND "
                sSQL_ID = sSQL_ID & " doc_sub_type  ='" & strDOC_SUB_TYPE & "'"
                cmd.Dispose()
                cmd = New SqlClient.SqlCommand
                cmd.CommandText = sSQL_ID
                cmd.CommandTimeout = iLockTimeOut
                cmd.CommandType = CommandType.Text
                cmd.Connection = conn_snd
                cmd.Transaction = objSqlTrans_snd
                cmd.ExecuteNonQuery()
            Else
                ' A missing key creates the counter at 1, so the first document of a series is
                ' number 1.
                sSQL_ID = ""
                sSQL_ID = " insert into SndIBISCounter "
                sSQL_ID = sSQL_ID & " ( module_id, com_id, loc_id, lob_id, year_id, doc_type, doc_sub_type, srno ,LAST_TRANSACT_DATE, SERIES_START)"
                sSQL_ID = sSQL_ID & " values ( "
                sSQL_ID = sSQL_ID & " '" & strMod_ID & "', "
                sSQL_ID = sSQL_ID & " '" & strCOM_ID & "', "
                sSQL_ID = sSQL_ID & " '" & strLOC_ID & "', "
                sSQL_ID = sSQL_ID & " '" & strLOB_ID & "', "
                sSQL_ID = sSQL_ID & " '" & strYear_Code & "', "
                sSQL_ID = sSQL_ID & " '" & strDOC_TYPE & "', "
                sSQL_ID = sSQL_ID & " '" & strDOC_SUB_TYPE & "', "
                sSQL_ID = sSQL_ID & " 1, "

                sSQL_ID = sSQL_ID & "'" & dtLoginDate.ToString("MM/dd/yyyy") & "'"
                sSQL_ID = sSQL_ID & ",  0 ) "
                cmd.Dispose()
                cmd = New SqlClient.SqlCommand
                cmd.CommandText = sSQL_ID
                cmd.CommandTimeout = iLockTimeOut
                cmd.CommandType = CommandType.Text
                cmd.Connection = conn_snd
                cmd.Transaction = objSqlTrans_snd
                cmd.ExecuteNonQuery()
                dblIncr = 1
            End If
            ' The function returns a Double. CmdsndTransfer_Click_Qty stores it in a String before
            ' padding it.
            Get_Doc_ID = dblIncr
        Catch excCls As Exception
            clsException = excCls

        End Try

        dafill = Nothing
        dsCounter = Nothing
        cmd = Nothing
        dsMiscellaneous = Nothing

        If Not clsException Is Nothing Then

            Throw New ApplicationException(clsException.Message & vbNewLine & _
                                           TypeName(Me) & ":" & _
                                           clsException.TargetSite.Name)


        End If
        clsException = Nothing
    End Function
    ''' <summary>
    ''' Formats a date as MM/dd/yyyy with a two-digit month and day and the year unpadded,
    ''' optionally wrapped in single quotes for direct use in SQL text. For example, month 3 and day
    ''' 5 produce "03/05/" followed by the year.
    ''' </summary>
    Friend Function DateInDBFormat(ByVal dtDate As Date, ByVal blnAppendQuotes As Boolean) As String
        Dim intDay, intMonth, intYear As Integer
        Dim strDate As String

        intDay = dtDate.Day
        intMonth = dtDate.Month
        intYear = dtDate.Year

        ' Single-digit months and days get a leading zero, so every month and day part is two
        ' characters wide.
        If intMonth.ToString.Length = 1 Then
            strDate = "0" & intMonth.ToString & "/"
        Else
            strDate = intMonth.ToString & "/"
        End If
        If intDay.ToString.Length = 1 Then
            strDate = strDate & "0" & intDay.ToString & "/" & intYear.ToString
        Else
            strDate = strDate & intDay.ToString & "/" & intYear.ToString
        End If

        ' Callers pass True when the result is placed straight into SQL text.
        If blnAppendQuotes Then
            strDate = "'" & strDate & "'"
        End If

        DateInDBFormat = strDate
    End Function

    ''' <summary>
    ''' Saves one transfer in a single ReadCommitted transaction. It writes the Document and
    ''' ProductionDocument headers. For each product line it ensures a lot row exists in the
    ''' destination store and writes an inward Stock row there and an outward Stock row in the
    ''' source store. For one destination store it also runs the SND posting. It returns a message
    ''' on success or on a posting refusal. Other errors roll back the transaction and are rethrown
    ''' in wrapped form.
    ''' </summary>
    Public Function InsertData(ByVal DsDetails As DataSet) As String
        Dim clsException As System.Exception = Nothing
        Dim objdba As New DataBaseAccessSystem
        Dim dsMiscellaneous As New dsMiscelleanous
        Dim myConnection As SqlClient.SqlConnection
        Dim Sqltran As Data.SqlClient.SqlTransaction
        Dim dacUnit As New SqlClient.SqlDataAdapter
        Dim dtrInsert As SqlClient.SqlDataReader = Nothing
        Dim i As Integer
        Dim strTypeID, strISTNID, strDocID As String
        Dim dtDocNo As Double
        Dim strToStoreArID As String
        Dim strfrmStoreArID As String
        Dim sSQL As String

        myConnection = objdba.dbConnection
        Dim cmd As New SqlClient.SqlCommand
        ' The connection must already be open for BeginTransaction. Every statement below is
        ' attached to this transaction so the whole transfer commits or rolls back together.
        Sqltran = myConnection.BeginTransaction(Data.IsolationLevel.ReadCommitted)
        clsException = Nothing

        Dim strSNDPosting As String

        Try
            'Document
            If DsDetails.Tables("Document").Rows.Count > 0 Then
                ' The document number comes from dsMiscelleanous.Get_Doc_ID, using company,
                ' location, document type, year and date from the first "Document" row.
                dtDocNo = dsMiscellaneous.Get_Doc_ID(myConnection, Sqltran, DsDetails.Tables("Document").Rows(0)("CompanyID"), DsDetails.Tables("Document").Rows(0)("LocationID"), DsDetails.Tables("Document").Rows(0)("DocumentType"), DsDetails.Tables("Document").Rows(0)("YearID"), DsDetails.Tables("Document").Rows(0)("DocumentDate"), "", "", "")
                ' The number is converted to an integer and used both as DocumentNumber and as
                ' UserDocumentNumber.
                dtDocNo = CInt(dtDocNo)
                ' The new DocumentID links the ProductionDocument row and every Stock row written
                ' below.
                strDocID = dsMiscellaneous.GetNewID(myConnection, Sqltran)

                sSQL = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
                sSQL = sSQL & " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
                sSQL = sSQL & " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
                sSQL = sSQL & " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
                sSQL = sSQL & " '" & strDocID & "', '" & DsDetails.Tables("Document").Rows(0)("CompanyID") & "','" & DsDetails.Tables("Document").Rows(0)("LocationID") & "','" & DsDetails.Tables("Document").Rows(0)("LOBID") & "' ,'" & DsDetails.Tables("Document").Rows(0)("YearID") & "', '" & DsDetails.Tables("Document").Rows(0)("DocumentType") & "',"
                sSQL = sSQL & " NULL, "
                sSQL = sSQL & " '" & CDate(DsDetails.Tables("Document").Rows(0)("DocumentDate")).ToString("MM/dd/yyyy") & "',"
                sSQL = sSQL & CStr(dtDocNo) & ","
                sSQL = sSQL & " '" & CStr(dtDocNo) & "', "
                sSQL = sSQL & " NULL, "
                sSQL = sSQL & " NULL, "
                sSQL = sSQL & " '" & DsDetails.Tables("Document").Rows(0)("CurrencyID") & "', "

                ' A blank ExchangeRate or Remarks is stored as NULL. Otherwise single quotes are
                ' doubled before the value goes into the SQL text; Remarks is quoted and
                ' ExchangeRate is not.
                sSQL = sSQL & " " & IIf(Not Trim(DsDetails.Tables("Document").Rows(0)("ExchangeRate")) = "", "" & Trim(Replace(DsDetails.Tables("Document").Rows(0)("ExchangeRate"), "'", "''")) & "", "NULL") & ""
                sSQL = sSQL & ", " & IIf(Not Trim(DsDetails.Tables("Document").Rows(0)("Remarks")) = "", "'" & Trim(Replace(DsDetails.Tables("Document").Rows(0)("Remarks"), "'", "''")) & "'", "NULL") & ""
                sSQL = sSQL & " ,NULL,NULL,NULL,NULL "
                sSQL = sSQL & " ) "

                cmd.CommandType = CommandType.Text
                cmd.Connection = myConnection
                cmd.Transaction = Sqltran
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                sSQL = "Select Cast(Code.CodeID as Varchar(50)) as CodeID from Code Where Code = 'ISTN'"
                With cmd
                    .CommandText = sSQL
                End With
                dtrInsert = cmd.ExecuteReader(CommandBehavior.Default)
                ' Only the first CodeID whose Code is 'ISTN' is read. The reader is closed before
                ' cmd is reused, because the connection cannot run another command while a reader
                ' is open.
                While dtrInsert.Read
                    strTypeID = dtrInsert.Item("CodeID")
                    Exit While
                End While
                dtrInsert.Close()

                strISTNID = dsMiscellaneous.GetNewID(myConnection, Sqltran)
                ' The ProductionDocument row ties the new document to its source and destination
                ' stores with the 'ISTN' type and status 'Updated'.
                sSQL = " INSERT INTO ProductionDocument([ProductionDocumentID], [DocumentID], [TypeID], [FromStoreID], [ToStoreID],[Status]) VALUES("

                sSQL = sSQL & "  '" & strISTNID & "'"
                sSQL = sSQL & ", '" & strDocID & "'"
                sSQL = sSQL & ", '" & strTypeID & "'"
                sSQL = sSQL & ",  '" & DsDetails.Tables("Document").Rows(0)("FromStoreID") & "'"
                sSQL = sSQL & ",  '" & DsDetails.Tables("Document").Rows(0)("ToStoreID") & "'"
                sSQL = sSQL & ",  'Updated'"
                sSQL = sSQL & ")"
                cmd.Connection = myConnection
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sSQL
                cmd.Transaction = Sqltran
                cmd.ExecuteNonQuery()
            End If
            'Stock
            If DsDetails.Tables("Product").Rows.Count > 0 Then
                ' Lines with an empty ITEMID or ArID are skipped and write no stock rows.
                For i = 0 To DsDetails.Tables("Product").Rows.Count - 1
                    ' A new DataSet is created per line, so the "ToStore" and "FromStore" tables
                    ' hold only this line's lookups.
                    Dim dsarTo As New DataSet
                    If DsDetails.Tables("Product").Rows(i)("ITEMID") <> "" And DsDetails.Tables("Product").Rows(i)("ArID") <> "" Then
                        sSQL = "Select Cast(ProductAr.ProductArId as Varchar(50)) as ProductArId,Cast(ProductAr.LocationID as Varchar(50)) as LocationID,"
                        sSQL = sSQL & "Cast(ProductAr.ProductID as Varchar(50)) as ProductID,Cast(ProductAr.StandardID as Varchar(50)) as StandardID,"
                        sSQL = sSQL & "Cast(ProductAr.StoreID as Varchar(50)) as StoreID,ArNumber,ArDate,ApprovedDate,LandedRate,ExpiryDate,"
                        sSQL = sSQL & "BalanceQty,Status,BatchNo,MfgDate,Cast(ProductAr.ManufacturerID as Varchar(50)) as ManufacturerID,"
                        sSQL = sSQL & "Cast(ProductAr.GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(ProductAr.SupplierID as Varchar(50)) as SupplierID"
                        sSQL = sSQL & " From ProductAr Where LocationID=@LocationID And "
                        ' Looks for a lot with the same ArNumber for this product in the
                        ' destination store at this location.
                        sSQL = sSQL & " StoreID= @StoreID And ProductID= " & DsDetails.Tables("Product").Rows(i).Item("ITEMID") & ""
                        sSQL = sSQL & " And ArNumber=@ArNumber"
                        With cmd
                            .CommandType = CommandType.Text
                            .CommandText = sSQL
                            .Connection = myConnection
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@LocationID", DsDetails.Tables("Document").Rows(0).Item("LocationID"))
                            .Parameters.AddWithValue("@StoreID", DsDetails.Tables("Document").Rows(0).Item("ToStoreID"))
                            .Parameters.AddWithValue("@ArNumber", DsDetails.Tables("Product").Rows(i).Item("ArNumber"))
                        End With
                        If Not IsNothing(cmd.Connection) Then
                            dacUnit.SelectCommand = cmd
                            dacUnit.Fill(dsarTo, "ToStore")
                        End If
                        ' With no destination lot, the source store's lot with that ArNumber is
                        ' looked up, so that it can be copied into the destination store.
                        If dsarTo.Tables("ToStore").Rows.Count = 0 Then
                            sSQL = "Select Cast(ProductAr.ProductArId as Varchar(50)) as ProductArId,Cast(ProductAr.LocationID as Varchar(50)) as LocationID,"
                            sSQL = sSQL & "Cast(ProductAr.ProductID as Varchar(50)) as ProductID,Cast(ProductAr.StandardID as Varchar(50)) as StandardID,"
                            sSQL = sSQL & "Cast(ProductAr.StoreID as Varchar(50)) as StoreID,ArNumber,ArDate,ApprovedDate,LandedRate,ExpiryDate,"
                            sSQL = sSQL & "BalanceQty,Status,BatchNo,MfgDate,Cast(ProductAr.ManufacturerID as Varchar(50)) as ManufacturerID,"
                            sSQL = sSQL & "Cast(ProductAr.GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(ProductAr.SupplierID as Varchar(50)) as SupplierID"
                            sSQL = sSQL & " From ProductAr Where LocationID=@LocationID And "
                            sSQL = sSQL & " StoreID= @StoreID And ProductID= " & DsDetails.Tables("Product").Rows(i).Item("ITEMID") & ""
                            sSQL = sSQL & " And ArNumber=@ArNumber"

                            With cmd
                                .CommandType = CommandType.Text
                                .CommandText = sSQL
                                .Connection = myConnection
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@LocationID", DsDetails.Tables("Document").Rows(0).Item("LocationID"))
                                .Parameters.AddWithValue("@StoreID", DsDetails.Tables("Document").Rows(0).Item("FromStoreID"))
                                .Parameters.AddWithValue("@ArNumber", DsDetails.Tables("Product").Rows(i).Item("ArNumber"))
                            End With
                            If Not IsNothing(cmd.Connection) Then
                                dacUnit.SelectCommand = cmd
                                dacUnit.Fill(dsarTo, "FromStore")
                            End If
                            ' The copy keeps the source lot's standard, ArNumber, dates, landed
                            ' rate, batch, manufacturer, GRN document and supplier. It gets a new
                            ' ID, the destination StoreID and status 'Approved'.
                            If dsarTo.Tables("FromStore").Rows.Count > 0 Then
                                strfrmStoreArID = dsMiscellaneous.GetNewID(myConnection, Sqltran)
                                sSQL = "INSERT INTO PRODUCTAR (ProductArID,LocationID,ProductID,StandardID,StoreID,ArNumber,ArDate,ApprovedDate,ApprovedQty,LandedRate,ExpiryDate,SamplingQty,AllocatedQty,WIPQty,ReserveQty,Status,BatchNo,MfgDate,ManufacturerID,GRNDocumentID,SupplierID)"
                                sSQL = sSQL & " Values('" & strfrmStoreArID & "', '" & DsDetails.Tables("Document").Rows(0)("LocationID") & "'," & DsDetails.Tables("Product").Rows(i)("ITEMID") & ""
                                sSQL = sSQL & ",  " & IIf(Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("StandardID")), "'" & dsarTo.Tables("FromStore").Rows(0).Item("StandardID") & "'", "NULL") & ""
                                sSQL = sSQL & ", '" & DsDetails.Tables("Document").Rows(0)("ToStoreID") & "'"
                                sSQL = sSQL & ",  " & IIf(Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("ArNumber")), "'" & dsarTo.Tables("FromStore").Rows(0).Item("ArNumber") & "'", "NULL") & ""
                                sSQL = sSQL & ",  " & If(Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("ArDate")), "'" & CDate(dsarTo.Tables("FromStore").Rows(0).Item("ArDate")).ToString("MM/dd/yyyy") & "'", "NULL") & ""
                                sSQL = sSQL & ",  " & If(Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("ApprovedDate")), "'" & CDate(dsarTo.Tables("FromStore").Rows(0).Item("ApprovedDate")).ToString("MM/dd/yyyy") & "'", "NULL") & ""
                                ' ApprovedQty starts at 0 in the new lot. Sampling, allocated, WIP
                                ' and reserve quantities are also written as 0 further on.
                                sSQL = sSQL & ", 0,"
                                sSQL = sSQL & "  " & IIf(Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("LandedRate")), "" & dsarTo.Tables("FromStore").Rows(0).Item("LandedRate") & "", "0") & ""
                                If Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("ExpiryDate")) Then
                                    sSQL = sSQL & ", '" & CDate(dsarTo.Tables("FromStore").Rows(0).Item("ExpiryDate")).ToString("MM/dd/yyyy") & "'"
                                Else
                                    sSQL = sSQL & ", NULL"
                                End If
                                sSQL = sSQL & ",0, 0, 0, 0, 'Approved'"
                                sSQL = sSQL & ",  " & IIf(Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("BatchNo")), "'" & dsarTo.Tables("FromStore").Rows(0).Item("BatchNo") & "'", "NULL") & ""
                                If Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("MfgDate")) Then
                                    sSQL = sSQL & ", '" & CDate(dsarTo.Tables("FromStore").Rows(0).Item("MfgDate")).ToString("MM/dd/yyyy") & "'"
                                Else
                                    sSQL = sSQL & ", NULL"
                                End If

                                sSQL = sSQL & ",  " & IIf(Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("ManufacturerID")), "'" & dsarTo.Tables("FromStore").Rows(0).Item("ManufacturerID") & "'", "NULL") & ""
                                sSQL = sSQL & ",  " & IIf(Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("GRNDocumentID")), "'" & dsarTo.Tables("FromStore").Rows(0).Item("GRNDocumentID") & "'", "NULL") & ""
                                sSQL = sSQL & ",  " & IIf(Not IsDBNull(dsarTo.Tables("FromStore").Rows(0).Item("SupplierID")), "'" & dsarTo.Tables("FromStore").Rows(0).Item("SupplierID") & "'", "NULL") & ""
                                sSQL = sSQL & ")"

                                cmd.Connection = myConnection
                                cmd.CommandType = CommandType.Text
                                cmd.CommandText = sSQL
                                cmd.Transaction = Sqltran
                                cmd.ExecuteNonQuery()
                            End If
                        Else
                            ' When the destination lot already exists, its ID is used for the
                            ' inward stock row. A blank ID becomes the text "NULL".
                            strfrmStoreArID = IIf(Not Trim(dsarTo.Tables("ToStore").Rows(0).Item("ProductArID")) = "", "" & dsarTo.Tables("ToStore").Rows(0).Item("ProductArID") & "", "NULL")
                        End If
                        ' The inward Stock row in the destination store gets a new StockID. Its
                        ' ProductARID is the destination lot and its InQuantity is the line's
                        ' Quantity.
                        strToStoreArID = dsMiscellaneous.GetNewID(myConnection, Sqltran)
                        sSQL = "INSERT INTO Stock (StockID,DocumentID,ProductID,ProductARID,StoreID,AccountID,InQuantity,Source,Cost,Status,isPosted)"
                        sSQL = sSQL & " Values('" & strToStoreArID & "','" & strDocID & "',"
                        sSQL = sSQL & "" & DsDetails.Tables("Product").Rows(i).Item("ITEMID") & ""
                        sSQL = sSQL & ",'" & strfrmStoreArID & "',"
                        sSQL = sSQL & "'" & DsDetails.Tables("Document").Rows(0)("ToStoreID") & "'"
                        sSQL = sSQL & ",  " & IIf(Not IsDBNull(DsDetails.Tables("Document").Rows(0)("LocationID")), "'" & DsDetails.Tables("Document").Rows(0)("LocationID") & "'", "NULL") & ""
                        ' CDbl fails for a Quantity that is not numeric, which rolls back the
                        ' whole transfer through the Catch.
                        sSQL = sSQL & "," & CDbl(DsDetails.Tables("Product").Rows(i).Item("Quantity")) & ","
                        sSQL = sSQL & " 'O'  ,"
                        ' Cost is the summed purchase-order charge from GetLandedCost for the
                        ' source lot. The same value is used on both stock rows.
                        sSQL = sSQL & "" & GetLandedCost(DsDetails.Tables("Product").Rows(i).Item("ArID"), DsDetails.Tables("Product").Rows(i).Item("ItemID"), myConnection, Sqltran) & ","
                        sSQL = sSQL & " 'Updated',"
                        sSQL = sSQL & "1 )"
                        cmd.Connection = myConnection
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = sSQL
                        cmd.Transaction = Sqltran
                        cmd.ExecuteNonQuery()

                        strToStoreArID = dsMiscellaneous.GetNewID(myConnection, Sqltran)
                        ' The outward Stock row in the source store points at the line's own ArID
                        ' and records the Quantity as OutQuantity. Both rows use Source 'O',
                        ' status 'Updated' and isPosted 1.
                        sSQL = "INSERT INTO Stock (StockID,DocumentID,ProductID,ProductARID,StoreID,AccountID,OutQuantity,Source,Cost,Status,isPosted)"
                        sSQL = sSQL & " Values('" & strToStoreArID & "','" & strDocID & "',"
                        sSQL = sSQL & "" & DsDetails.Tables("Product").Rows(i).Item("ITEMID") & ""
                        sSQL = sSQL & "," & DsDetails.Tables("Product").Rows(i).Item("ArID") & ","
                        sSQL = sSQL & "'" & DsDetails.Tables("Document").Rows(0)("FromStoreID") & "',"
                        sSQL = sSQL & "  " & IIf(Not IsDBNull(DsDetails.Tables("Document").Rows(0)("LocationID")), "'" & DsDetails.Tables("Document").Rows(0)("LocationID") & "'", "NULL") & ""
                        sSQL = sSQL & "," & CDbl(DsDetails.Tables("Product").Rows(i).Item("Quantity")) & ","
                        sSQL = sSQL & " 'O'  ,"
                        sSQL = sSQL & "" & GetLandedCost(DsDetails.Tables("Product").Rows(i).Item("ArID"), DsDetails.Tables("Product").Rows(i).Item("ItemID"), myConnection, Sqltran) & ","
                        sSQL = sSQL & " 'Updated',"
                        sSQL = sSQL & "1 )"
                        cmd.Connection = myConnection
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = sSQL
                        cmd.Transaction = Sqltran
                        cmd.ExecuteNonQuery()

                    End If
                    dsarTo = Nothing
                Next
            End If

            'For SND posting
            If DsDetails.Tables("Document").Rows(0)("ToStoreID") = "60A7FA60-F81C-4F5D-9484-C6C6FE557256" Then
                ' SND posting runs only when the destination is one fixed store ID. It uses this
                ' transaction for production reads and commits its own SND transaction before this
                ' one commits.
                strSNDPosting = CmdsndTransfer_Click_Qty(DsDetails, myConnection, Sqltran)
                ' Any posting result other than "Saved" rolls back the whole transfer and returns
                ' the posting message instead of a document number.
                If Not strSNDPosting = "Saved" Then
                    InsertData = strSNDPosting
                    Sqltran.Rollback()
                    Sqltran = Nothing
                    Exit Try
                End If
            End If

            ' Commit happens only after every row and the optional posting have succeeded. Example
            ' return: "Document No.  17 Inserted Successfully".
            Sqltran.Commit()
            InsertData = "Document No.  " & CStr(dtDocNo) & " Inserted Successfully"

            dtrInsert = Nothing
            dacUnit = Nothing
            dsMiscellaneous = Nothing
            Sqltran = Nothing
            cmd = Nothing
        Catch Excp As Exception
            clsException = Excp
            ' The error text assigned here does not reach the caller, because the wrapped
            ' exception is thrown after the cleanup below.
            InsertData = "ERROR : " & clsException.Message
            ' Rollback undoes every row written in this transfer, including the SND_PROD_ID
            ' write-back made on this transaction during posting.
            Sqltran.Rollback()
            dtrInsert = Nothing
            dacUnit = Nothing
            dsMiscellaneous = Nothing
            Sqltran = Nothing
            cmd = Nothing
        End Try
        ' The connection is closed only if it is still open, before any exception is rethrown.
        If Not myConnection.State = ConnectionState.Open Then
        Else
            myConnection.Close()
        End If
        myConnection = Nothing
        objdba = Nothing
        If Not clsException Is Nothing Then
            Throw New ApplicationException(clsException.Message & vbNewLine & _
                                           TypeName(Me) & ":" & _
                                           clsException.TargetSite.Name)
        End If
        clsException = Nothing
    End Function

    ''' <summary>
    ''' Returns the total of purchase-order product charges for a lot, or 0 when none apply. It
    ''' finds the first Stock row of the lot that has a StockPurchase link, then sums
    ''' PurchaseOrderProductCharge.ChargeValue for that order, product and standard. Example:
    ''' charges of 12.5 and 7.5 give 20. The work runs on the caller's connection and transaction.
    ''' </summary>
    Private Function GetLandedCost(ByVal StrArID As String, ByVal StrProdID As String, ByRef Strcon As SqlClient.SqlConnection, ByRef Strtran As SqlClient.SqlTransaction) As Double
        'Function To Get Landed Cost of A Product
        Dim dsAr As New DataSet
        Dim clsException As System.Exception = Nothing
        Dim StrSql As String
        Dim dblPOID, dblStandardID, TotalCharge, dblTotCharge As Double
        Dim drAr As DataRow
        Dim dadAr As New SqlClient.SqlDataAdapter
        Dim cmdAr As New SqlClient.SqlCommand
        Try
            ' TotalCharge starts at 0 as a Double, so a lot whose purchase order ID is null also
            ' returns 0.
            dblTotCharge = 0
            StrSql = "SELECT Cast(StockPurchase.PurchaseOrderID as Varchar(50)) as PurchaseOrderID,Cast(Stock.StandardID as Varchar(50)) as StandardID FROM Stock INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID"
            ' The lot ID is placed unquoted into the SQL text, so it must be a value SQL Server
            ' can compare with Stock.ProductArID as written.
            StrSql = StrSql & " WHERE     (Stock.ProductArID = " & StrArID & ")"
            With cmdAr
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = Strcon
                .Transaction = Strtran
            End With
            If Not IsNothing(cmdAr.Connection) Then
                dadAr.SelectCommand = cmdAr
                dadAr.Fill(dsAr, "Cost")
            End If
            ' A lot with no purchase-linked stock row has no charges and returns 0.
            If dsAr.Tables("Cost").Rows.Count > 0 Then
                If Not IsDBNull(dsAr.Tables("Cost").Rows(0).Item("PurchaseOrderID")) Then
                    ' A null StandardID matches charges whose StandardID IS NULL. Otherwise only
                    ' charges with the same StandardID are summed.
                    If IsDBNull(dsAr.Tables("Cost").Rows(0).Item("StandardID")) Then
                        StrSql = "SELECT ISNULL(SUM(ChargeValue), 0) AS TotalCharge From PurchaseOrderProductCharge"
                        StrSql = StrSql & " Where PurchaseOrderID ='" & dsAr.Tables("Cost").Rows(0).Item("PurchaseOrderID") & "' and ProductID= " & StrProdID & " and StandardID IS Null"
                    Else
                        StrSql = "SELECT ISNULL(SUM(ChargeValue), 0) AS TotalCharge From PurchaseOrderProductCharge"
                        StrSql = StrSql & " Where PurchaseOrderID ='" & dsAr.Tables("Cost").Rows(0).Item("PurchaseOrderID") & "' and ProductID= " & StrProdID & " and StandardID='" & dsAr.Tables("Cost").Rows(0).Item("StandardID") & "' "
                    End If
                    With cmdAr
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Connection = Strcon
                        .Transaction = Strtran
                    End With
                    If Not IsNothing(cmdAr.Connection) Then
                        dadAr.SelectCommand = cmdAr
                        dadAr.Fill(dsAr, "Charge")
                    End If
                    ' SUM without GROUP BY always returns exactly one row, and ISNULL turns an
                    ' empty set into 0, so the Else branch only guards the table being empty.
                    If dsAr.Tables("Charge").Rows.Count > 0 Then
                        TotalCharge = CDbl(dsAr.Tables("Charge").Rows(0).Item("TotalCharge"))
                    Else
                        TotalCharge = 0
                    End If
                End If
                ' The returned value is the sum of charges alone; no base rate is added to it.
                GetLandedCost = TotalCharge
            Else
                GetLandedCost = 0
            End If
            dsAr = Nothing
            dadAr = Nothing
            cmdAr = Nothing
        Catch Excp As Exception
            dsAr = Nothing
            dadAr = Nothing
            cmdAr = Nothing
            clsException = Excp
        End Try
        If Not clsException Is Nothing Then
            Throw New ApplicationException(clsException.Message & vbNewLine & _
                                           TypeName(Me) & ":" & _
                                           clsException.TargetSite.Name)
        End If
        clsException = Nothing
    End Function
End Class
