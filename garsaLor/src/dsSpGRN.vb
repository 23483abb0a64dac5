' Data access for a GRN entry and search screen. Each public method opens its own connection from
' DataBaseAccessSystem, runs parameterised SQL Server statements and returns a DataSet, string,
' date or number. frmSpGRN_Load supplies the lookup lists, with an extra "ALL" row in the LOB and
' product-type lists, plus empty schema-only tables for the grids. cmdFind_Click and
' dGrdList_DoubleClick fill the header list and the line grid, and the get* helpers answer single
' lookups while lines are entered. CmdSave_Click writes a new GRN in one transaction across
' document, grndata, stock, StockPurchase and ProductAr, and InsertDataInSAM writes a separate
' 'SAQ' document in its own transaction. Nothing is kept between calls, and most methods turn any
' failure into an ApplicationException after closing their connection.
Imports System.Data.SqlClient

Public Class dsSpGRN

    ''' <summary>
    ''' Loads every list the screen needs into one DataSet: LOB, ProductType, Transporter, Product,
    ''' Source, Batch, List and GRN, in that order, with one shared command and adapter. Product,
    ''' List and GRN come from 'top 0' queries, so they hold columns but no rows. On failure Nothing
    ''' is assigned but an ApplicationException is then thrown, so a caller gets either a filled
    ''' DataSet or an exception.
    ''' </summary>
    Public Function frmSpGRN_Load(ByVal gStrCompanyCode As String) As System.Data.DataSet

        Dim getSQL As String = ""
        Dim DS As New DataSet
        Dim rowLOB As DataRow
        Dim rowProductType As DataRow
        Dim repException As Exception = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand
        Dim SDA As New SqlDataAdapter

        Try

            '--- LOB Fill -------
            getSQL = " select cast (LOBID as varchar(100)) as LOBID, LOBName from comlineofbusiness where companyid = @CompanyID and iscompanylob <> 'Y' order by lobname "
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                .Parameters.Clear()
                ' If(..., "") sends an empty string instead of Nothing, because SqlClient reports
                ' a parameter whose Value is Nothing as not supplied. An empty company code simply
                ' matches no LOB. The company's own LOB (iscompanylob 'Y') is left out here;
                ' CmdSave_Click uses that one as the document LOB.
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrCompanyCode, "")
                SDA.SelectCommand = sqlCommand
                ' Each Fill adds a new named table to the same DataSet. Because the command and
                ' adapter are reused, each block must set its own CommandText and parameters
                ' before calling Fill.
                SDA.Fill(DS, "LOB")
            End With

            rowLOB = DS.Tables("LOB").NewRow()
            ' LOBID was cast to varchar in the query, so the column is a string and can hold the
            ' text "ALL" beside the GUID values. The row is appended after the sorted rows, so it
            ' ends up last in the list.
            rowLOB("LOBID") = "ALL"
            rowLOB("LOBName") = "ALL"
            DS.Tables("LOB").Rows.Add(rowLOB)
            ' AcceptChanges marks the added "ALL" row as Unchanged, so HasChanges or GetChanges on
            ' the returned set do not report it as a pending insert.
            DS.AcceptChanges()

            '--- Product Type ---------
            getSQL = " select cast (ProductTypeID as varchar(100)) as ProductTypeID, Name as ProductType from producttype"
            ' This query has no company filter, so every product type is read whatever the
            ' company.
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "ProductType")
            End With

            ' Same "ALL" convention as the LOB list: getProduct drops its product-type condition
            ' when it receives "ALL".
            rowProductType = DS.Tables("ProductType").NewRow()
            rowProductType("ProductTypeID") = "ALL"
            rowProductType("ProductType") = "ALL"
            DS.Tables("ProductType").Rows.Add(rowProductType)
            DS.AcceptChanges()

            '---Transporter---- 
            getSQL = " select TransporterName from transporter "
            ' Only transporter names are read, unsorted and not limited to a company.
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "Transporter")
            End With

            '----- Product ---------------
            getSQL = " select top 0 cast (ProductID as varchar(100)) as ProductID, cast (p.LobID as varchar(100)) as LobID,"
            getSQL = getSQL & " l.lobname as LOB, code as ProductCode, name as ProductName, PYCNumber"
            getSQL = getSQL & " from product p inner join comlineofbusiness l on l.lobid = p.lobid "
            ' 'top 0' returns no rows, so Fill creates an empty Product table with the query's
            ' column names and types. getProduct later returns rows with these same columns plus
            ' ProductTypeID and ProductType.
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "Product")
            End With

            '----- Source ---------------
            getSQL = " select cast (SupplierID as varchar(100)) as SupplierID, SupplierName from comsuppmstr where companyid = @CompanyID order by SupplierName "
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                ' The collection is cleared before @CompanyID is added again. A second parameter
                ' with the same name would make SQL Server reject the statement.
                .Parameters.Clear()
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrCompanyCode, "")
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "Source")
            End With

            ' Batch Fill 
            getSQL = " select distinct ProductID, BatchID, MfgDate, ExpDate, Rate from productbatch "
            ' Reads batches for every product, including ProductID, so the screen holds all
            ' batches at once. getBatchForProduct returns the same batch columns for a single
            ' product.
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "Batch")
            End With

            ' Empty, schema-only table for the header grid. cmdFind_Click later returns a table
            ' also named List with these columns except PurchaseOrderID, STNValue and STNShippers.
            getSQL = " select top 0 cast (g.GRNDataID as varchar(100)) as GRNDataID, cast(d.documentid as varchar(100)) as DocumentID, "
            getSQL = getSQL & " cast (po.PurchaseOrderID as varchar(100)) as PurchaseOrderID, "
            getSQL = getSQL & " d.DocumentNumber as GrnNumber,  d.DocumentDate as GrnDate, "
            getSQL = getSQL & " g.GateEntryNumber as StnNumber, g.GateEntryDate as StnDate, cast (g.AccountID as varchar(100))"
            getSQL = getSQL & " as SourceID, s.SupplierName as SourceName, "
            getSQL = getSQL & " g.ChallanNumber as ExGPNumber, g.ChallanDate as ExGPDate,  g.LRNumber, g.LRDate, "
            getSQL = getSQL & " g.TransportID as Transporter, '' as STNValue, '' as STNShippers,"
            getSQL = getSQL & " cast(d.lobid as varchar(100)) as LOBID, lb.LOBName, d.Remarks, "
            getSQL = getSQL & " g.GRNAmount as GRNValue from document d inner join grndata g on d.documentid = g.documentid"
            getSQL = getSQL & " inner join comlineofbusiness lb on lb.lobid = d.lobid "
            getSQL = getSQL & " inner join purchaseorder po on d.documentid = po.documentid "
            getSQL = getSQL & " inner join comsuppmstr s on s.supplierid = g.AccountID"
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "List")
            End With

            ' Grid Product Details
            getSQL = " SELECT    top 0 CAST(s.ProductID AS varchar(100)) AS ProductID, CAST(sp.StockPurchaseID AS varchar(100)) AS StockPurchaseID, "
            getSQL = getSQL & " CAST(s.StockID AS varchar(100)) AS StockID, p.Name AS ProductName, p.Code AS ProductCode, "
            getSQL = getSQL & " s.Batch AS BatchID, sp.Remark, b.Rate, b.MfgDate, b.ExpDate,  "
            getSQL = getSQL & " s.RefQuantity AS STNQty, s.Cost AS Value,  ISNULL(p.PYCNumber, '') AS PYCNumber "
            getSQL = getSQL & " FROM         Stock AS s INNER JOIN "
            getSQL = getSQL & " ProductBatch AS b ON s.Batch = b.BatchID INNER JOIN "
            getSQL = getSQL & " Product AS p ON p.ProductID = s.ProductID INNER JOIN "
            getSQL = getSQL & " StockPurchase AS sp ON sp.StockID = s.StockID INNER JOIN "
            getSQL = getSQL & " ProductAr AS pa ON pa.ProductID = p.ProductID "
            ' Empty line-grid table. dGrdList_DoubleClick returns rows under the same table name
            ' with these columns plus LobID and LOB.
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "GRN")
            End With

            ' The caller receives this DataSet reference; setting the local DS to Nothing in the
            ' cleanup below does not affect what was returned.
            frmSpGRN_Load = DS

        Catch ex As Exception
            frmSpGRN_Load = Nothing
            repException = ex
        End Try

        ' Cleanup runs on both the success and failure paths and closes the connection before any
        ' rethrow. State is checked because the connection may already be closed at this point.
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccSystem = Nothing
        sqlCommand = Nothing
        DS = Nothing
        SDA = Nothing
        If repException IsNot Nothing Then
            ' The new message is the original message, a CRLF, then the class name, a colon and
            ' the name of the method where the exception arose. For example, message M raised in
            ' method F becomes "M" + CRLF + "dsSpGRN:F".
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing

    End Function

    Public Function cmdFind_Click(ByVal strGrnNumber As String, ByVal strExGPNumber As String, ByVal strSource As String, ByVal strLOB As String, ByVal strTransporter As String, ByVal strLRNumber As String, ByVal strSTNNumber As String, ByVal gStrCompCode As String, ByVal gStrLocationID As String) As DataSet
        Dim getSQL As String = ""
        Dim repException As Exception = Nothing
        Dim DS As DataSet
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand
        Dim SDA As New SqlDataAdapter

        DS = New DataSet

        Try
            ' The LOB join is a left outer join, so a GRN whose LOBID has no comlineofbusiness row
            ' still appears, with a null LOBName. The supplier join is inner, so a GRN whose
            ' AccountID has no comsuppmstr row is left out.
            getSQL = "select cast (g.GRNDataID as varchar(100)) as GRNDataID, cast(d.documentid as varchar(100)) as DocumentID, d.DocumentNumber as GrnNumber,  d.DocumentDate as GrnDate,  g.GateEntryNumber as StnNumber, g.GateEntryDate as StnDate, cast (g.AccountID as varchar(100))  as SourceID, s.SupplierName as SourceName,  g.ChallanNumber as ExGPNumber, g.ChallanDate as ExGPDate,  g.LRNumber, g.LRDate,  g.TransportID as Transporter, cast(d.lobid as varchar(100)) as LOBID, lb.LOBName, d.Remarks,  g.GRNAmount as GRNValue from document d inner join grndata g on d.documentid = g.documentid  left outer join comlineofbusiness lb on lb.lobid = d.lobid  inner join comsuppmstr s on s.supplierid = g.AccountID  where d.companyid = @CompanyID and d.documenttype = 'GRN'"
            ' Each optional block below appends its SQL text and adds its parameter together, so
            ' the placeholders in the text and the parameters in the collection always match.
            sqlCommand.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrCompCode, "")

            '(((Last updated on 9.11.2006 to reflect info at one single location)))
            If Not gStrLocationID = "" Then
                getSQL = getSQL + " and d.locationid = @LocationID"
                sqlCommand.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = gStrLocationID
            End If

            ' "ALL" is the value of the extra row frmSpGRN_Load adds to the LOB list. Both "ALL"
            ' and an empty value mean no LOB condition.
            If Not strLOB = "" And Not strLOB = "ALL" Then
                getSQL = getSQL + " and d.lobid = @LOBID"
                sqlCommand.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = strLOB
            End If

            If Not strGrnNumber = "" Then
                getSQL = getSQL + " and d.DocumentNumber = @GrnNumber"
                sqlCommand.Parameters.Add("@GrnNumber", SqlDbType.VarChar).Value = strGrnNumber
            End If

            If Not strExGPNumber = "" Then
                ' This is the only partial match; every other filter is an exact match. The value
                ' is wrapped in % on the server, so "12" finds "A-12-B". A % or _ inside the value
                ' also acts as a LIKE wildcard.
                getSQL = getSQL + " and g.ChallanNumber like '%' + @ExGPNumber + '%'"
                sqlCommand.Parameters.Add("@ExGPNumber", SqlDbType.VarChar).Value = strExGPNumber
            End If

            If Not strSource = "" Then
                getSQL = getSQL + " and g.AccountID = @Source"
                sqlCommand.Parameters.Add("@Source", SqlDbType.VarChar).Value = strSource
            End If

            If Not strTransporter = "" Then
                getSQL = getSQL + " and g.TransportID = @Transporter"
                sqlCommand.Parameters.Add("@Transporter", SqlDbType.VarChar).Value = strTransporter
            End If

            If Not strLRNumber = "" Then
                getSQL = getSQL + " and g.LRNumber = @LRNumber"
                sqlCommand.Parameters.Add("@LRNumber", SqlDbType.VarChar).Value = strLRNumber
            End If

            If Not strSTNNumber = "" Then
                getSQL = getSQL + " and g.GateEntryNumber = @STNNumber"
                sqlCommand.Parameters.Add("@STNNumber", SqlDbType.VarChar).Value = strSTNNumber
            End If

            getSQL = getSQL + " order by d.DocumentNumber "

            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "List")
            End With

            cmdFind_Click = DS
        Catch ex As Exception
            cmdFind_Click = Nothing
            repException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccSystem = Nothing
        sqlCommand = Nothing
        DS = Nothing
        SDA = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing

    End Function

    ''' <summary>
    ''' Loads the stock lines of one document for the line grid into table GRN. Each stock row is
    ''' joined to its batch (matched on both batch and product), its product, its StockPurchase row
    ''' and the product's LOB. All joins are inner, so a stock row missing any of these is not
    ''' returned; distinct removes repeats the joins produce.
    ''' </summary>
    Public Function dGrdList_DoubleClick(ByVal strDocumentID As String) As DataSet
        Dim getSQL As String = ""
        Dim repException As Exception = Nothing
        Dim DS As DataSet
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand
        Dim SDA As New SqlDataAdapter

        DS = New DataSet

        Try
            getSQL = " select distinct cast(s.ProductID as varchar(100)) as ProductID ,  "
            getSQL = getSQL & " cast (p.LobID as varchar(100)) as LobID, l.lobname as LOB, "
            getSQL = getSQL & " cast (sp.StockPurchaseID as varchar(100)) as StockPurchaseID,"
            getSQL = getSQL & " cast (s.StockID as varchar(100)) as StockID, p.name as ProductName, p.code as ProductCode,  "
            getSQL = getSQL & " s.batch as BatchID, sp.Remark, b.Rate, b.MfgDate,b.ExpDate, "
            getSQL = getSQL & " s.RefQuantity as STNQty, s.Cost as Value,"
            getSQL = getSQL & " isnull(p.PYCNumber,'') as PYCNumber from stock s "
            getSQL = getSQL & " inner join productbatch b on s.batch = b.batchID and s.productid = b.productid"
            getSQL = getSQL & " inner join product p on p.productid = s.productid "
            getSQL = getSQL & " inner join stockpurchase sp on sp.StockID = s.StockID "
            getSQL = getSQL & " inner join comlineofbusiness l on l.lobid = p.lobid "
            getSQL = getSQL + " where s.documentid = @DocumentID"

            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                .Parameters.Clear()
                ' A Nothing ID is sent as an empty string, which matches no stock row, so an empty
                ' GRN table comes back.
                .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = If(strDocumentID, "")
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "GRN")
            End With

            dGrdList_DoubleClick = DS

        Catch ex As Exception
            dGrdList_DoubleClick = Nothing
            repException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccSystem = Nothing
        sqlCommand = Nothing
        DS = Nothing
        SDA = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing
    End Function

    ''' <summary>
    ''' Saves a new GRN in one transaction: one document row, one grndata row, then for each Stock
    ''' line a stock row, a StockPurchase row and a new or topped-up ProductAr row linked back to
    ''' the stock row. Duplicate checks roll back and return a message; any other failure rolls back
    ''' and throws. dstData must contain Document and grnData tables with a first row, plus Stock,
    ''' StockPurchase and ProductAr tables whose rows line up by index.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstData As DataSet) As String
        Dim repException As Exception = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim dstMisc As New dsMiscelleanous
        ' BeginTransaction is called straight away, so this code relies on dbConnection returning
        ' an open connection. Every statement below runs through sqlCommand, which carries this
        ' transaction.
        Dim sqlTrans As SqlTransaction = sqlConn.BeginTransaction
        Dim sqlCommand As New SqlCommand
        Dim DS As New DataSet
        Dim SDA As New SqlDataAdapter
        Dim strSQL As String = ""
        Dim intChk As Integer
        Dim strDocumentID As String = ""
        Dim strDocumentNumber As Double
        Dim strLobID As String = ""
        Dim strGRNDataID As String
        Dim strStockID As String
        Dim strStockPurchaseID As String
        Dim strCodeID As String
        Dim strproductarid As String = ""
        Dim strarnumber As String = ""
        Dim guidProductArID As String = ""
        Dim SDR As SqlDataReader = Nothing
        Dim strText As String

        Try
            strSQL = ""

            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                ' Binding the transaction here puts every later statement on this command inside
                ' the save. SqlClient refuses to run a command that lacks the transaction on a
                ' connection with a pending one.
                .Transaction = sqlTrans
            End With

            'Fetching Lob ID..
            sqlCommand.CommandText = "select LobID from comlineofbusiness where iscompanylob = 'Y'"
            ' The document's LOB is always the company's own LOB, not any line's LOB.
            ' ExecuteScalar takes the first such row; if there is none, ToString on Nothing throws
            ' and the whole save rolls back.
            strLobID = sqlCommand.ExecuteScalar.ToString
            With dstData.Tables("Document").Rows(0)

                ' Only a Document row without a DocumentID is saved. When the row already has an
                ' ID, nothing is written, the empty transaction commits, and the success message
                ' shows number 0 because strDocumentNumber was never set.
                If IsDBNull(.Item("DocumentID")) = True Then

                    sqlCommand.Parameters.Clear()
                    sqlCommand.CommandText = "Select newid()"
                    ' The server's newid() supplies the GUID text for DocumentID before any
                    ' insert, so all the child rows below can reference it.
                    strDocumentID = sqlCommand.ExecuteScalar.ToString()
                    ' Get_Doc_ID receives the same connection and transaction and the "GRN" type,
                    ' along with company, location, year and date from the first Document row.
                    strDocumentNumber = dstMisc.Get_Doc_ID(sqlConn, sqlTrans, dstData.Tables("Document").Rows(0).Item("CompanyID"), dstData.Tables("Document").Rows(0).Item("LocationID"), "GRN", dstData.Tables("Document").Rows(0).Item("YearID"), dstData.Tables("Document").Rows(0).Item("DocumentDate"), "", "", "")

                    ' CInt rounds the Double to a whole number (15.0 stays 15, 15.5 becomes 16)
                    ' and the result is stored back in the Double.
                    strDocumentNumber = CInt(strDocumentNumber)

                    ' Guards against reusing a number: counts GRN documents with this number for
                    ' the same company, location, company LOB and year.
                    strSQL = "select count(*) from document where DocumentType = @DocumentType and DocumentNumber = @DocumentNumber and CompanyID = @CompanyID"
                    strSQL = strSQL & " and LocationID = @LocationID and LOBID = @LOBID and YearID= @YearID"

                    sqlCommand.Parameters.Clear()
                    sqlCommand.CommandText = strSQL
                    sqlCommand.Parameters.Add("@DocumentType", SqlDbType.VarChar).Value = "GRN"
                    sqlCommand.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = .Item("LocationID").ToString
                    sqlCommand.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = strLobID
                    ' The number is bound as VarChar, so the Double is sent as text; for example
                    ' 15 is sent as "15".
                    sqlCommand.Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = strDocumentNumber
                    sqlCommand.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = .Item("CompanyID")
                    sqlCommand.Parameters.Add("@YearID", SqlDbType.VarChar).Value = .Item("YearID")

                    intChk = CInt(sqlCommand.ExecuteScalar())

                    ' Only a count of zero leads to any insert. Any existing match goes to the
                    ' Else branch, which rolls back and returns a message.
                    If intChk < 1 Then
                        '---- Inserting values in document-----

                        strSQL = "insert into document (DocumentID, CompanyID, LocationID, LOBID, YearID, "
                        strSQL = strSQL & " DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber, CurrencyID,"
                        strSQL = strSQL & " ExchangeRate, Remarks, ImportStatus, SysDate, Status)"
                        strSQL = strSQL & " values (@DocumentID, @CompanyID, @LocationID, @LOBID, @YearID, "
                        ' DocumentNumber and UserDocumentNumber receive the same number. Currency
                        ' GUID, exchange rate, ImportStatus 'Pending' and Status 'open' are fixed
                        ' literals, and SysDate is the server's current time.
                        strSQL = strSQL & " 'GRN', @DocumentDate, @DocumentNumber, @DocumentNumber,"
                        strSQL = strSQL & " '6D4D986C-D338-11D5-B30E-0050BA899FDD','1.0000',"
                        strSQL = strSQL & " @Remarks, 'Pending', getdate(), 'open')"
                        sqlCommand.Parameters.Clear()
                        sqlCommand.CommandText = strSQL
                        sqlCommand.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = .Item("CompanyID")
                        sqlCommand.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = .Item("LocationID")
                        sqlCommand.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = strLobID
                        sqlCommand.Parameters.Add("@YearID", SqlDbType.VarChar).Value = .Item("YearID")
                        ' Dates are sent as MM/dd/yyyy text in a VarChar parameter and converted
                        ' by SQL Server, so the server's date-format setting decides how the text
                        ' is read. CDate on a DBNull value throws, which rolls back the save.
                        sqlCommand.Parameters.Add("@DocumentDate", SqlDbType.VarChar).Value = CDate(.Item("DocumentDate")).ToString("MM/dd/yyyy")
                        sqlCommand.Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = strDocumentNumber
                        sqlCommand.Parameters.Add("@Remarks", SqlDbType.VarChar).Value = .Item("Remarks")
                        sqlCommand.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocumentID
                        sqlCommand.ExecuteNonQuery()

                        ' Header values come from the first grnData row only.
                        With dstData.Tables("grnData").Rows(0)

                            sqlCommand.Parameters.Clear()
                            sqlCommand.CommandText = "Select newid()"
                            strGRNDataID = sqlCommand.ExecuteScalar.ToString

                            strSQL = "insert into grndata(GRNDataID, GRNDefinationID, DocumentID, AccountID, "
                            strSQL = strSQL & " GateEntryNumber, GateEntryDate, ChallanNumber, ChallanDate, "
                            strSQL = strSQL & " LRNumber, LRDate, TransportID, TaxableAmount,"
                            strSQL = strSQL & " TaxAmount, NonTaxableAmount, GRNAmount, CenvatAmount, Status, Remarks) "
                            ' GRNDefinationID is a fixed GUID literal. GRNDataID and DocumentID
                            ' tie this row to the document just inserted.
                            strSQL = strSQL & " values (@GRNDataID, '0B0F88A6-6BD2-11D6-9EF3-0000E873C734', @DocumentID, @AccountID,"
                            strSQL = strSQL & " @GateEntryNumber, @GateEntryDate, @ChallanNumber, @ChallanDate,"
                            strSQL = strSQL & " @LRNumber, @LRDate, @TransportID, '.0000',  '.0000',  '.0000',"
                            ' Taxable, tax and non-taxable amounts are written as zero. @GRNAmount
                            ' fills both GRNAmount and CenvatAmount, and Status is 'Approved'.
                            strSQL = strSQL & " @GRNAmount, @GRNAmount, 'Approved', @Remarks)"

                            sqlCommand.Parameters.Clear()
                            sqlCommand.CommandText = strSQL
                            sqlCommand.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = .Item("AccountID")
                            sqlCommand.Parameters.Add("@GateEntryNumber", SqlDbType.VarChar).Value = .Item("GateEntryNumber")
                            ' GateEntryDate, ExGPDate and LRDate all pass through CDate without a
                            ' DBNull check, so an empty value raises an exception that rolls back
                            ' the whole save.
                            sqlCommand.Parameters.Add("@GateEntryDate", SqlDbType.VarChar).Value = CDate(.Item("GateEntryDate")).ToString("MM/dd/yyyy")
                            ' The screen's ExGPNumber and ExGPDate are stored as ChallanNumber and
                            ' ChallanDate, the reverse of the aliases used in cmdFind_Click.
                            sqlCommand.Parameters.Add("@ChallanNumber", SqlDbType.VarChar).Value = .Item("ExGPNumber")
                            sqlCommand.Parameters.Add("@ChallanDate", SqlDbType.VarChar).Value = CDate(.Item("ExGPDate")).ToString("MM/dd/yyyy")
                            sqlCommand.Parameters.Add("@LRNumber", SqlDbType.VarChar).Value = .Item("LRNumber")
                            sqlCommand.Parameters.Add("@LRDate", SqlDbType.VarChar).Value = CDate(.Item("LRDate")).ToString("MM/dd/yyyy")
                            sqlCommand.Parameters.Add("@TransportID", SqlDbType.VarChar).Value = .Item("TransportID")
                            sqlCommand.Parameters.Add("@GRNAmount", SqlDbType.VarChar).Value = .Item("GRNAmount")
                            sqlCommand.Parameters.Add("@Remarks", SqlDbType.VarChar).Value = .Item("Remarks")
                            sqlCommand.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocumentID
                            sqlCommand.Parameters.Add("@GRNDataID", SqlDbType.VarChar).Value = strGRNDataID
                            sqlCommand.ExecuteNonQuery()


                        End With

                        ' intGrid indexes Stock, StockPurchase and ProductAr alike. Row i of each
                        ' table must describe the same line, and the other two tables need at
                        ' least as many rows as Stock.
                        For intGrid As Integer = 0 To dstData.Tables("Stock").Rows.Count - 1
                            With dstData.Tables("Stock").Rows(intGrid)
                                ''''''''''''''''''''''''STOCK'''''''''''''''''''''''

                                sqlCommand.Parameters.Clear()
                                sqlCommand.CommandText = "Select newid()"
                                ' A new StockID is taken for every line, before the duplicate
                                ' test, because the StockPurchase row and the ProductAr link both
                                ' use it.
                                strStockID = sqlCommand.ExecuteScalar.ToString

                                ' DocumentID is the GUID generated in this call, so this count can
                                ' only find stock rows written earlier in this same loop. For
                                ' example, two lines with the same product, BatchNo and AccountID
                                ' make the second one fail the check.
                                strSQL = "select count(*) from stock where ProductID = @ProductID"
                                strSQL = strSQL & " and Batch = @Batch and AccountID = @AccountID and DocumentID = @DocumentID"

                                sqlCommand.Parameters.Clear()
                                sqlCommand.CommandText = strSQL

                                sqlCommand.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID")
                                sqlCommand.Parameters.Add("@Batch", SqlDbType.VarChar).Value = .Item("BatchNo")
                                sqlCommand.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = .Item("AccountID")
                                sqlCommand.Parameters.Add("@StockID", SqlDbType.VarChar).Value = strStockID
                                sqlCommand.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocumentID

                                intChk = CInt(sqlCommand.ExecuteScalar())

                                If intChk < 1 Then

                                    ' InQuantity and RefQuantity both take the line's RefQuantity.
                                    ' OutQuantity is zero, Source 'P', Status 'New' and IsPosted
                                    ' '1'.
                                    strSQL = "insert into stock( StockID, DocumentID, ProductID, Batch, "
                                    strSQL = strSQL & " StoreID, AccountID, InQuantity, OutQuantity, "
                                    strSQL = strSQL & " Source, Cost, Status, IsPosted, RefQuantity) "
                                    strSQL = strSQL & " Values ( @StockID, @DocumentID, @ProductID, @Batch,"
                                    strSQL = strSQL & " @StoreID, @AccountID, @InQuantity, '.0000', "
                                    strSQL = strSQL & " 'P', @Cost, 'New', '1', @RefQuantity) "

                                    sqlCommand.Parameters.Clear()
                                    sqlCommand.CommandText = strSQL
                                    sqlCommand.Parameters.Add("@StockID", SqlDbType.VarChar).Value = strStockID
                                    sqlCommand.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocumentID
                                    sqlCommand.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID")
                                    sqlCommand.Parameters.Add("@Batch", SqlDbType.VarChar).Value = .Item("BatchNo")
                                    sqlCommand.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = .Item("AccountID")
                                    sqlCommand.Parameters.Add("@InQuantity", SqlDbType.VarChar).Value = .Item("RefQuantity")
                                    sqlCommand.Parameters.Add("@Cost", SqlDbType.VarChar).Value = .Item("Cost")
                                    sqlCommand.Parameters.Add("@RefQuantity", SqlDbType.VarChar).Value = .Item("RefQuantity")
                                    sqlCommand.Parameters.Add("@StoreID", SqlDbType.VarChar).Value = .Item("StoreID").ToString
                                    sqlCommand.ExecuteNonQuery()
                                Else
                                    ' A repeated product and batch rolls back everything written
                                    ' so far, including the document and earlier lines. Exit Try
                                    ' skips both the commit and the Catch, so this message is
                                    ' returned with no exception.
                                    CmdSave_Click = "This combination of Product and Batch already exists. Please try again"
                                    sqlTrans.Rollback()
                                    Exit Try
                                End If

                            End With

                            ' The StockPurchase row at the same index is linked through the
                            ' StockID just inserted.
                            With dstData.Tables("StockPurchase").Rows(intGrid)
                                sqlCommand.Parameters.Clear()
                                sqlCommand.CommandText = "Select newid()"
                                strStockPurchaseID = sqlCommand.ExecuteScalar.ToString
                                strSQL = "insert into StockPurchase( StockPurchaseID, StockID, PurchaseOrderID, ManufacturingDate, "
                                strSQL = strSQL & " ExpiryDate, ChallanQty, ReceivedQty, Packages, ProcurementSource,"
                                strSQL = strSQL & " Status, ConvFactor, Remark) "
                                ' PurchaseOrderID is written as null. Packages 1, a fixed
                                ' ProcurementSource GUID, Status 'APPROVED' and ConvFactor 1 are
                                ' literals.
                                strSQL = strSQL & " Values ( @StockPurchaseID, @stockID, null, @ManufacturingDate, @ExpiryDate,"
                                strSQL = strSQL & " @ChallanQty, @ReceivedQty, '1', '1E0955EF-4071-11D6-B3AF-0050BA899FDD',"
                                strSQL = strSQL & " 'APPROVED', '1.0000', @Remark ) "

                                sqlCommand.Parameters.Clear()
                                sqlCommand.CommandText = strSQL
                                sqlCommand.Parameters.Add("@stockID", SqlDbType.VarChar).Value = strStockID
                                sqlCommand.Parameters.Add("@StockPurchaseID", SqlDbType.VarChar).Value = strStockPurchaseID
                                ' DBNull also gives "" from ToString, so an empty date and a
                                ' missing date are both written as NULL. Any other text must pass
                                ' CDate.
                                If .Item("ManufacturingDate").ToString = "" Then
                                    sqlCommand.Parameters.Add("@ManufacturingDate", SqlDbType.VarChar).Value = System.DBNull.Value
                                Else
                                    sqlCommand.Parameters.Add("@ManufacturingDate", SqlDbType.VarChar).Value = CDate(.Item("ManufacturingDate")).ToString("MM/dd/yyyy")
                                End If
                                If .Item("ExpiryDate").ToString = "" Then
                                    sqlCommand.Parameters.Add("@ExpiryDate", SqlDbType.VarChar).Value = System.DBNull.Value
                                Else
                                    sqlCommand.Parameters.Add("@ExpiryDate", SqlDbType.VarChar).Value = CDate(.Item("ExpiryDate")).ToString("MM/dd/yyyy")
                                End If

                                sqlCommand.Parameters.Add("@ChallanQty", SqlDbType.VarChar).Value = .Item("ChallanQty")
                                ' ReceivedQty is filled from ChallanQty, so both columns hold the
                                ' same quantity.
                                sqlCommand.Parameters.Add("@ReceivedQty", SqlDbType.VarChar).Value = .Item("ChallanQty")
                                sqlCommand.Parameters.Add("@Remark", SqlDbType.VarChar).Value = .Item("Remark")
                                sqlCommand.ExecuteNonQuery()

                            End With


                            ' '''''''''''''''''''''''''''' PRODUCT AR '''''''''''''''''''''''''''''''''''
                            With dstData.Tables("ProductAr").Rows(intGrid)

                                ' A fresh ID is taken in case a new ProductAr row is needed. The
                                ' update branch replaces it with the existing row's ID.
                                sqlCommand.Parameters.Clear()
                                sqlCommand.CommandText = "Select newid()"
                                strproductarid = sqlCommand.ExecuteScalar.ToString

                                ' Looks for an existing ProductAr row for this product and
                                ' location whose arnumber equals the line's BatchNo.
                                strSQL = "select cast (ProductarID as varchar(100)) as ProductarID, ApprovedQty from productar where productid = @ProductID "
                                strSQL = strSQL & "  and locationid = @LocationID and arnumber = @ArNumber"
                                sqlCommand.Parameters.Clear()
                                sqlCommand.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID").ToString
                                sqlCommand.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = .Item("LocationID").ToString
                                sqlCommand.Parameters.Add("@ArNumber", SqlDbType.VarChar).Value = .Item("BatchNo")
                                With sqlCommand
                                    .Connection = sqlConn
                                    .CommandType = CommandType.Text
                                    .CommandText = strSQL
                                    SDA.SelectCommand = sqlCommand
                                    ' Fill runs under the command's transaction and adds rows to a
                                    ' getAR table inside the caller's dstData, creating that table
                                    ' on the first line. Fill appends rather than replaces, so the
                                    ' table must be empty before each lookup for Rows.Count to
                                    ' reflect only this line.
                                    SDA.Fill(dstData, "getAR")
                                End With

                                ' With no match, a new ProductAr row is inserted. BatchNo serves
                                ' as both ArNumber and BatchNo, sampling and allocated quantities
                                ' are zero, and status is 'Approved'.
                                If dstData.Tables("getAR").Rows.Count = 0 Then

                                    strSQL = " insert into ProductAr(ProductArID, LocationID, ProductID, StoreID,ArNumber, ArDate, ApprovedDate, "
                                    strSQL = strSQL & " ApprovedQty, LandedRate, ExpiryDate, SamplingQty, AllocatedQty, Status, BatchNo, MfgDate, SupplierID) "
                                    strSQL = strSQL & " values (@ProductArID , @LocationID , @ProductID , @StoreID , @ArNumber , @ArDate , @ApprovedDate, "
                                    strSQL = strSQL & " @ApprovedQty, @LandedRate, @ExpiryDate, '.0000', '.0000', 'Approved',"
                                    strSQL = strSQL & " @BatchNo, @MfgDate, @SupplierID ) "
                                    sqlCommand.Parameters.Clear()
                                    sqlCommand.CommandText = strSQL
                                    sqlCommand.Parameters.Add("@ProductArID", SqlDbType.VarChar).Value = strproductarid
                                    sqlCommand.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = .Item("LocationID").ToString
                                    sqlCommand.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID").ToString
                                    sqlCommand.Parameters.Add("@ArNumber", SqlDbType.VarChar).Value = .Item("BatchNo")
                                    sqlCommand.Parameters.Add("@ArDate", SqlDbType.VarChar).Value = CDate(.Item("ArDate")).ToString("MM/dd/yyyy")
                                    sqlCommand.Parameters.Add("@ApprovedDate", SqlDbType.VarChar).Value = CDate(.Item("ApprovedDate")).ToString("MM/dd/yyyy")
                                    sqlCommand.Parameters.Add("@ApprovedQty", SqlDbType.VarChar).Value = .Item("ApprovedQty")
                                    sqlCommand.Parameters.Add("@LandedRate", SqlDbType.VarChar).Value = .Item("LandedRate")
                                    sqlCommand.Parameters.Add("@StoreID", SqlDbType.VarChar).Value = .Item("StoreID")
                                    sqlCommand.Parameters.Add("@BatchNo", SqlDbType.VarChar).Value = .Item("BatchNo")
                                    ' Same empty-or-DBNull rule as the StockPurchase dates.
                                    If .Item("MfgDate").ToString = "" Then
                                        sqlCommand.Parameters.Add("@MfgDate", SqlDbType.VarChar).Value = System.DBNull.Value
                                    Else
                                        sqlCommand.Parameters.Add("@MfgDate", SqlDbType.VarChar).Value = CDate(.Item("MfgDate")).ToString("MM/dd/yyyy")
                                    End If
                                    If .Item("ExpiryDate").ToString = "" Then
                                        sqlCommand.Parameters.Add("@ExpiryDate", SqlDbType.VarChar).Value = System.DBNull.Value
                                    Else
                                        sqlCommand.Parameters.Add("@ExpiryDate", SqlDbType.VarChar).Value = CDate(.Item("ExpiryDate")).ToString("MM/dd/yyyy")
                                    End If
                                    sqlCommand.Parameters.Add("@SupplierID", SqlDbType.VarChar).Value = .Item("SupplierID").ToString
                                    sqlCommand.ExecuteNonQuery()
                                    sqlCommand.Parameters.Clear()
                                Else
                                    ' On a match, the first found row's ApprovedQty is increased
                                    ' on the server by this line's ApprovedQty; for example 100
                                    ' plus 25 gives 125.
                                    strproductarid = dstData.Tables("getAR").Rows(0)("ProductarID").ToString()
                                    strSQL = " update productar set approvedqty = approvedqty + @ApprovedQty where productarid = @ProductArID"
                                    sqlCommand.Parameters.Clear()
                                    sqlCommand.CommandText = strSQL
                                    sqlCommand.Parameters.Add("@ProductArID", SqlDbType.VarChar).Value = strproductarid
                                    sqlCommand.Parameters.Add("@ApprovedQty", SqlDbType.VarChar).Value = .Item("ApprovedQty")
                                    sqlCommand.ExecuteNonQuery()
                                    ' getAR is emptied here, the only branch in which it holds
                                    ' rows, so the next line's lookup starts from an empty table.
                                    If dstData.Tables("getAR").Rows.Count <> 0 Then
                                        dstData.Tables("getAR").Clear()
                                        dstData.Tables("getAR").AcceptChanges()
                                    End If
                                End If
                                ' Links this line's stock row to the ProductAr row, whether newly
                                ' inserted or existing.
                                strSQL = "UPdate stock set productarid = @ProductArID where stockid = @StockID "
                                sqlCommand.Parameters.Clear()
                                sqlCommand.CommandText = strSQL
                                sqlCommand.Parameters.Add("@ProductArID", SqlDbType.VarChar).Value = strproductarid
                                sqlCommand.Parameters.Add("@StockID", SqlDbType.VarChar).Value = strStockID
                                sqlCommand.ExecuteNonQuery()
                            End With
                        Next
                    Else
                        ' The message is the number with no space before the text; for example 15
                        ' gives "15duplicate entries not allowed.". Exit Try skips the commit and
                        ' the Catch.
                        CmdSave_Click = strDocumentNumber & "duplicate entries not allowed."
                        sqlTrans.Rollback()
                        Exit Try
                    End If

                Else
                End If

            End With
            ' Reached only after every line has been written; the commit makes all rows permanent
            ' at once.
            sqlTrans.Commit()
            ' For example, number 15 gives " GRN Number 15 saved successfully".
            CmdSave_Click = " GRN Number " & strDocumentNumber & " saved successfully"
            ' Cleared after the commit so the Catch block's null check would not try to roll back
            ' a committed transaction.
            sqlTrans = Nothing

        Catch ex As Exception
            ' Rollback undoes every insert and update of this call. "Error" is assigned, but the
            ' rethrow below means the caller receives the exception instead of this value.
            If Not sqlTrans Is Nothing Then
                sqlTrans.Rollback()
            End If
            CmdSave_Click = "Error"
            repException = ex
        End Try

        ' Runs after a commit, a duplicate rollback or a failure alike, and closes the connection
        ' before any rethrow.
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        sqlTrans = Nothing
        DBAccSystem = Nothing
        sqlCommand = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing

    End Function

    ''' <summary>
    ''' Returns one product's batches in table Batch, one row per distinct BatchID, MfgDate, ExpDate
    ''' and Rate combination. An unknown or empty product ID gives an empty table.
    ''' </summary>
    Public Function getBatchForProduct(ByVal strProductID As String) As DataSet

        Dim getSQL As String = ""
        Dim DS As New DataSet
        Dim repException As Exception = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand
        Dim SDA As New SqlDataAdapter

        Try

            getSQL = " select distinct BatchID, MfgDate, ExpDate, Rate from productbatch where ProductID = @ProductID"
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                .Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProductID, "")
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "Batch")
            End With
            getBatchForProduct = DS

        Catch ex As Exception
            getBatchForProduct = Nothing
            repException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        sqlCommand = Nothing
        DS = Nothing
        SDA = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing

    End Function

    ''' <summary>
    ''' Returns a product's name through ExecuteScalar. When no product matches, ExecuteScalar
    ''' returns Nothing and ToString fails, so the caller gets an ApplicationException rather than
    ''' "". A null name comes back as "".
    ''' </summary>
    Public Function getProductName(ByVal strProductID As String) As String

        Dim getSQL As String = ""
        Dim DS As New DataSet
        Dim ProductName As String
        Dim repException As Exception = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand

        Try

            getSQL = " select distinct name as ProductName from product where ProductID = @ProductID"
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                .Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProductID, "")
                ProductName = sqlCommand.ExecuteScalar.ToString()
            End With
            getProductName = ProductName

        Catch ex As Exception
            getProductName = ""
            repException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        sqlCommand = Nothing
        DS = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing

    End Function

    ''' <summary>
    ''' Lists one company's products with their LOB and product type in table getProduct, sorted by
    ''' name, optionally narrowed by LOB and product type. The inner joins drop products whose LOB
    ''' or product type has no matching row.
    ''' </summary>
    Public Function getProduct(ByVal strLOB As String, ByVal strProductType As String, ByVal strCompanyID As String) As System.Data.DataSet

        Dim getSQL As String = ""
        Dim DS As New DataSet
        Dim repException As Exception = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand
        Dim SDA As New SqlDataAdapter

        Try

            getSQL = " SELECT CAST(p.ProductID AS varchar(100)) AS ProductID, CAST(p.lobid AS varchar(100)) AS LobID, l.LOBNAME AS LOB, p.Code AS ProductCode, p.Name AS ProductName, p.PYCNumber, ProductType.ProductTypeID, ProductType.Name AS ProductType FROM Product AS p INNER JOIN comLineOfBusiness AS l ON l.LOBID = p.lobid INNER JOIN ProductType ON p.ProductTypeID = ProductType.ProductTypeID"
            getSQL = getSQL & " where P.CompanyID = @CompanyID"
            sqlCommand.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, "")

            ' "ALL" (the extra list row from frmSpGRN_Load) or an empty value means no condition.
            ' For example, strLOB "ALL" with strProductType set to an ID adds only the
            ' product-type condition.
            If Not strLOB = "ALL" And Not strLOB = "" Then
                getSQL = getSQL & " and p.lobid = @LOBID"
                sqlCommand.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = strLOB
            End If

            If Not strProductType = "ALL" And Not strProductType = "" Then
                getSQL = getSQL & " and ProductType.ProductTypeID = @ProductTypeID"
                sqlCommand.Parameters.Add("@ProductTypeID", SqlDbType.VarChar).Value = strProductType
            End If

            getSQL = getSQL & " ORDER BY ProductName"

            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                SDA.SelectCommand = sqlCommand
                SDA.Fill(DS, "getProduct")
            End With
            getProduct = DS

        Catch ex As Exception
            getProduct = Nothing
            repException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccSystem = Nothing
        sqlCommand = Nothing
        DS = Nothing
        SDA = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing

    End Function

    ''' <summary>
    ''' Returns the batch row for a batch ID and product in table getBatchDetails, or Nothing,
    ''' without an exception, when no such batch exists. It counts first, then fetches the
    ''' ProductBatchID, then reads that single row, all through one command.
    ''' </summary>
    Public Function getBatchDetails(ByVal strBatch As String, ByVal strProduct As String) As DataSet

        Dim getSQL As String = ""
        Dim intChk As Integer
        Dim strBatchid As String
        Dim DS As New DataSet
        Dim repException As Exception = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand
        Dim SDA As New SqlDataAdapter

        Try
            getSQL = " select count(*) from "
            getSQL = getSQL + " productbatch where batchid = @BatchID and productID = @ProductID"

            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                .Parameters.Add("@BatchID", SqlDbType.VarChar).Value = If(strBatch, "")
                .Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProduct, "")
            End With
            ' A count of 0 leads to the Nothing return; any positive count continues.
            intChk = CInt(sqlCommand.ExecuteScalar)
            If intChk > 0 Then
                getSQL = " select cast (ProductBatchID as varchar(100)) as ProductBatchID "
                getSQL = getSQL + " from productbatch where batchid = @BatchID and productID = @ProductID"
                With sqlCommand
                    .Connection = sqlConn
                    .CommandType = CommandType.Text
                    .CommandText = getSQL
                End With
                ' When several rows match, ExecuteScalar gives the first row's ID, so only one
                ' batch row is returned.
                strBatchid = sqlCommand.ExecuteScalar.ToString

                getSQL = " select distinct cast (ProductID as varchar(100)) as ProductID, BatchID, MfgDate, ExpDate, Rate"
                getSQL = getSQL & " from productbatch where productbatchid = @ProductBatchID"
                With sqlCommand
                    .Connection = sqlConn
                    .CommandType = CommandType.Text
                    .CommandText = getSQL
                    ' @BatchID and @ProductID stay on the command from the earlier queries; this
                    ' statement uses only @ProductBatchID.
                    .Parameters.Add("@ProductBatchID", SqlDbType.VarChar).Value = strBatchid
                    SDA.SelectCommand = sqlCommand
                    SDA.Fill(DS, "getBatchDetails")
                End With
                getBatchDetails = DS

            Else
                getBatchDetails = Nothing
            End If

        Catch ex As Exception
            getBatchDetails = Nothing
            repException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccSystem = Nothing
        sqlCommand = Nothing
        DS = Nothing
        SDA = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing

    End Function

    ''' <summary>
    ''' Returns which LOB the screen should show for a document. It counts the distinct product LOBs
    ''' among the document's stock lines, returns "ALL" when there are several, and otherwise
    ''' returns the single LOB ID as text.
    ''' </summary>
    Public Function getDblClickList(ByVal getDocumentID As String) As String

        Dim getSQL As String = ""
        Dim intChk As Integer
        Dim DS As New DataSet
        Dim repException As Exception = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand
        Dim SDA As New SqlDataAdapter

        Try


            getSQL = " select count(*) from (select distinct p.LobID from stock s  "
            getSQL = getSQL & " inner join productbatch b on s.batch = b.batchID inner join product p on p.productid = s.productid "
            getSQL = getSQL & " inner join stockpurchase sp on sp.StockID = s.StockID inner join comlineofbusiness l "
            getSQL = getSQL + " on l.lobid = p.lobid where s.documentid = @DocumentID) a"
            With sqlCommand
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = getSQL
                .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = If(getDocumentID, "")
            End With
            intChk = CInt(sqlCommand.ExecuteScalar)

            ' For example, lines from two LOBs give a count of 2 and the result "ALL", which
            ' matches the extra LOB row from frmSpGRN_Load. A count of 1 or 0 falls through to the
            ' query below.
            If intChk > 1 Then
                getDblClickList = "ALL"
            Else
                getSQL = " select distinct cast(p.LobID as varchar(100)) as LobID from stock s  "
                getSQL = getSQL & " inner join productbatch b on s.batch = b.batchID inner join product p on p.productid = s.productid "
                getSQL = getSQL & " inner join stockpurchase sp on sp.StockID = s.StockID inner join comlineofbusiness l "
                getSQL = getSQL + " on l.lobid = p.lobid where s.documentid =  @DocumentID"

                With sqlCommand
                    .Connection = sqlConn
                    .CommandType = CommandType.Text
                    .CommandText = getSQL
                End With
                ' The @DocumentID parameter from the count query is reused. With a count of 0 no
                ' row comes back, ExecuteScalar returns Nothing, and ToString raises an exception
                ' that reaches the caller as ApplicationException.
                getDblClickList = sqlCommand.ExecuteScalar.ToString
            End If

        Catch ex As Exception
            getDblClickList = Nothing
            repException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccSystem = Nothing
        sqlCommand = Nothing
        DS = Nothing
        SDA = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing

    End Function

    ''' <summary>
    ''' Returns the latest DocumentDate in Counters for a company and location, falling back to 1
    ''' January 2001 when there is none.
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As Date

        Dim getSQL As String = ""
        Dim repException As Exception = Nothing
        Dim sqlCommand As New SqlCommand
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlReader As SqlDataReader = Nothing
        Dim dtDocDate As DateTime
        Try
            getSQL = " Select max(DocumentDate) as DocumentDate from Counters where"
            getSQL = getSQL + " Counters.CompanyID = @CompanyID"
            getSQL = getSQL + " And Counters.LocationID = @LocationID"

            With sqlCommand
                .CommandType = CommandType.Text
                .CommandText = getSQL
                .Connection = sqlConn
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, "")
                .Parameters.Add("@LocationID", SqlDbType.VarChar).Value = If(strLocationID, "")
                sqlReader = sqlCommand.ExecuteReader
            End With

            ' MAX without GROUP BY always returns exactly one row, null when nothing matches, so
            ' the loop reads once and IIf substitutes the fallback. "01/01/2001" parses to the
            ' same date whether the culture puts month or day first.
            While sqlReader.Read
                dtDocDate = CDate(IIf(IsDBNull(sqlReader("DocumentDate")), CDate("01/01/2001"), sqlReader("DocumentDate")))
                Exit While
            End While
            ' The reader is closed before the connection is, on the error path as well, so the
            ' connection is never closed with a reader still open.
            sqlReader.Close()
            sqlCommand = Nothing
        Catch ex As Exception
            If sqlReader IsNot Nothing Then
                sqlReader.Close()
            End If
            sqlCommand = Nothing
            repException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccSystem = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing
        Return dtDocDate
    End Function

    Public Function GetNABatchDetails(ByVal strProductID As String) As Double

        Dim getSQL As String = ""
        Dim intChk As Integer
        Dim dblrate As Double
        Dim repException As Exception = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand

        Try

            getSQL = " select count(*) from productbatch where batchid = 'N/A' and productID = @ProductID"

            With sqlCommand
                .Connection = sqlConn
                .CommandText = getSQL
                .CommandType = CommandType.Text
                .Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProductID, "")
            End With
            intChk = CInt(sqlCommand.ExecuteScalar)

            If intChk > 0 Then

                getSQL = " select rate from productbatch where batchid = 'N/A' and productID = @ProductID"

                With sqlCommand
                    .Connection = sqlConn
                    .CommandText = getSQL
                    .CommandType = CommandType.Text
                End With
                dblrate = CDbl(sqlCommand.ExecuteScalar)
            Else
                dblrate = -1
            End If
        Catch ex As Exception
            repException = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        Return dblrate
    End Function

    ''' <summary>
    ''' Returns "YES" when the product's ShelfLifeInMonths is above zero and "NO" when it is zero;
    ''' for example 24 gives "YES".
    ''' </summary>
    Public Function IsBatchControlled(ByVal strProductID As String) As String
        Dim strShelfLife As String = ""

        Dim repException As Exception = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCommand As New SqlCommand
        Dim getSQL As String = ""
        Dim SysDate As DateTime

        Try

            getSQL = ""

            With sqlCommand
                .Connection = sqlConn
                .CommandText = getSQL
                .CommandType = CommandType.Text
            End With

            getSQL = "select ShelfLifeInMonths from product where ProductID = @ProductID"
            sqlCommand.CommandText = getSQL
            sqlCommand.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProductID, "")
            ' ExecuteScalar's Object result is converted to String implicitly, and CDbl below
            ' parses it back, so "24" becomes 24. A value CDbl cannot parse reaches the caller as
            ' ApplicationException, and the "ERROR" set in the Catch is not returned.
            strShelfLife = sqlCommand.ExecuteScalar

            If CDbl(strShelfLife) = 0 Then
                IsBatchControlled = "NO"
            ElseIf CDbl(strShelfLife) > 0 Then
                IsBatchControlled = "YES"
            End If

        Catch ex As Exception
            IsBatchControlled = "ERROR"
            repException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccSystem = Nothing
        sqlCommand = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing
    End Function

    ''' <summary>
    ''' Writes one 'SAQ' document for grid line Row in its own transaction. It adds a Document row
    ''' numbered by Get_Doc_ID, a ProductionDocument row typed by the 'SAM-Qty' code, and a SamData
    ''' row holding the line's quantities, rate and remark against guidProductArID. Returns a
    ''' success message with the document number; on failure it rolls back and throws.
    ''' </summary>
    Public Function InsertDataInSAM(ByVal DsDetails As DataSet, ByVal Row As Integer, ByVal guidProductArID As String) As String
        Dim strSQL As String
        Dim dblDocNumber As Double
        Dim repException As Exception = Nothing
        Dim strRes As String
        Dim SDR As SqlDataReader = Nothing
        Dim DBAccSystem As New DataBaseAccessSystem
        Dim dstMisc As New dsMiscelleanous
        Dim sqlDa As New SqlDataAdapter
        Dim sqlConn As SqlConnection = DBAccSystem.dbConnection()
        Dim sqlCmd As New SqlCommand
        ' The transaction begins at once on the returned connection, and the command is bound to
        ' it before any statement runs.
        Dim sqlTrans As SqlTransaction = sqlConn.BeginTransaction
        Try
            With sqlCmd

                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = sqlTrans
            End With

            ' Header values come from the first Document row, while the line values further down
            ' come from row Row of the other tables.
            dblDocNumber = dstMisc.Get_Doc_ID(sqlConn, sqlTrans, DsDetails.Tables("Document").Rows(0).Item("CompanyID"), DsDetails.Tables("Document").Rows(0).Item("LocationID"), "SAQ", DsDetails.Tables("Document").Rows(0).Item("YearID"), DsDetails.Tables("Document").Rows(0).Item("DocumentDate"), "", "", "")
            dblDocNumber = CInt(dblDocNumber)

            'insert into Document
            sqlCmd.Parameters.Clear()
            sqlCmd.CommandText = "Select newid()"
            Dim DocumentID As String = sqlCmd.ExecuteScalar().ToString()


            strSQL = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
            strSQL = strSQL & " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
            strSQL = strSQL & " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
            strSQL = strSQL & " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
            ' LOBID, BookID, due and reconciliation dates, ReferenceID, IsRecurring and the
            ' preparer fields are written as NULL. Document type is 'SAQ', with a fixed currency
            ' GUID and exchange rate 1.0.
            strSQL = strSQL & " @DocumentID, @CompanyID, @LocationID, NULL, @YearID, 'SAQ',"
            strSQL = strSQL & " NULL, "
            strSQL = strSQL & " @DocumentDate, @DocumentNumber,"
            strSQL = strSQL & " @DocumentNumber, "
            strSQL = strSQL & " NULL, "
            strSQL = strSQL & " NULL, "
            strSQL = strSQL & " '6D4D986C-D338-11D5-B30E-0050BA899FDD', '1.0'"
            strSQL = strSQL & ", @Remarks"
            strSQL = strSQL & " ,NULL,NULL,NULL,NULL "
            strSQL = strSQL & " ) "

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = sqlTrans
                .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = DocumentID
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = DsDetails.Tables("Document").Rows(0).Item("CompanyID").ToString
                .Parameters.Add("@LocationID", SqlDbType.VarChar).Value = DsDetails.Tables("Document").Rows(0).Item("LocationID").ToString
                .Parameters.Add("@YearID", SqlDbType.VarChar).Value = DsDetails.Tables("Document").Rows(0).Item("YearID").ToString
                .Parameters.Add("@DocumentDate", SqlDbType.VarChar).Value = CDate(DsDetails.Tables("Document").Rows(0).Item("DocumentDate")).ToString("MM/dd/yyyy")
                .Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = dblDocNumber
                .Parameters.Add("@Remarks", SqlDbType.VarChar).Value = DsDetails.Tables("Document").Rows(0).Item("Remarks").ToString
                .ExecuteNonQuery()
            End With


            ' Looks up the CodeID of code 'SAM-Qty'. The parameters from the insert remain on the
            ' command but this query does not use them.
            strSQL = "Select Cast(Code.CodeID as Varchar(50)) as CodeID from Code Where Code = 'SAM-Qty'"

            Dim AdjustmentTypeCodeID As String

            With sqlCmd

                .CommandText = strSQL

                ' The reader must be closed before the next statement runs on this connection,
                ' because SqlClient allows only one open reader per connection unless multiple
                ' active result sets are enabled.
                SDR = sqlCmd.ExecuteReader(CommandBehavior.Default)
            End With

            ' Only the first matching code is read. If none exists, AdjustmentTypeCodeID stays
            ' Nothing and the If(..., "") below sends an empty TypeID.
            While SDR.Read()
                AdjustmentTypeCodeID = CStr(SDR("CodeID"))
                Exit While
            End While

            SDR.Close()

            'insert into ProductionDocument
            sqlCmd.Parameters.Clear()
            sqlCmd.CommandText = "Select newid()"
            Dim strProductionDocumentID As String = sqlCmd.ExecuteScalar().ToString()

            strSQL = " INSERT INTO ProductionDocument([ProductionDocumentID], [DocumentID], [TypeID], [FromStoreID], [PlantID], [ProductID], [ProductionOrderID] ,[Status]) VALUES("
            strSQL = strSQL & "  @ProductionDocumentID"
            strSQL = strSQL & ", @DocumentID"
            strSQL = strSQL & ", @TypeID"
            strSQL = strSQL & ",  @FromStoreID"
            strSQL = strSQL & ",  Null "
            strSQL = strSQL & ",  Null "
            strSQL = strSQL & ",  Null "
            strSQL = strSQL & ",  'NEW'"
            strSQL = strSQL & ")"


            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = sqlTrans
                .Parameters.Add("@ProductionDocumentID", SqlDbType.VarChar).Value = strProductionDocumentID
                .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = DocumentID
                .Parameters.Add("@TypeID", SqlDbType.VarChar).Value = If(AdjustmentTypeCodeID, "")
                ' FromStoreID takes StoreID from the first Stock row, not from row Row.
                .Parameters.Add("@FromStoreID", SqlDbType.VarChar).Value = DsDetails.Tables("Stock").Rows(0).Item("StoreID").ToString
                .ExecuteNonQuery()
            End With


            sqlCmd.Parameters.Clear()
            sqlCmd.CommandText = "Select newid()"
            Dim SamDataID As String = sqlCmd.ExecuteScalar().ToString()

            strSQL = "INSERT INTO [SamData]([SamDataID], [DocumentID], [ProductID], [ProductArID], [BookQty], "
            strSQL = strSQL & " [AvailableQty], [Rate], [TransferToArID], [TransferQty], [NewValue], "
            strSQL = strSQL & " [NewRate], [ReasonID], [Remarks]) VALUES( "

            strSQL = strSQL & " @SamDataID "
            strSQL = strSQL & ", @DocumentID "
            strSQL = strSQL & ",  @ProductID"
            strSQL = strSQL & ",  @ProductArID"
            strSQL = strSQL & ",  @BookQty"
            strSQL = strSQL & ",  @AvailableQty"
            strSQL = strSQL & ",  @Rate"
            strSQL = strSQL & ", Null,Null,Null,Null "
            ' TransferToArID, TransferQty, NewValue and NewRate are NULL, and ReasonID is a fixed
            ' GUID literal.
            strSQL = strSQL & ",  'BD9616AA-489B-404C-BBD0-8C6889D9207D'"
            strSQL = strSQL & ",  @Remarks"
            strSQL = strSQL & " )"

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = sqlTrans
                .Parameters.Add("@SamDataID", SqlDbType.VarChar).Value = SamDataID
                .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = DocumentID
                .Parameters.Add("@ProductID", SqlDbType.VarChar).Value = DsDetails.Tables("Stock").Rows(Row).Item("ProductID").ToString
                .Parameters.Add("@ProductArID", SqlDbType.VarChar).Value = If(guidProductArID, "")
                ' BookQty takes the line's RefQuantity and AvailableQty its InQuantity, both sent
                ' as text.
                .Parameters.Add("@BookQty", SqlDbType.VarChar).Value = DsDetails.Tables("Stock").Rows(Row).Item("RefQuantity").ToString
                .Parameters.Add("@AvailableQty", SqlDbType.VarChar).Value = DsDetails.Tables("Stock").Rows(Row).Item("InQuantity").ToString
                ' Rate is the LandedRate at the same index Row of the productar table, so that
                ' table must line up with Stock.
                .Parameters.Add("@Rate", SqlDbType.VarChar).Value = DsDetails.Tables("productar").Rows(Row).Item("LandedRate").ToString
                .Parameters.Add("@Remarks", SqlDbType.VarChar).Value = DsDetails.Tables("StockPurchase").Rows(Row).Item("Remark").ToString
                .ExecuteNonQuery()
            End With

            sqlTrans.Commit()
            ' For example, number 42 gives "Document No.  42 Inserted Successfully", with two
            ' spaces after "No.".
            strRes = "Document No.  " & CStr(dblDocNumber) & " Inserted Successfully"

            SDR = Nothing
            sqlDa = Nothing
            dstMisc = Nothing
            sqlTrans = Nothing
            sqlCmd = Nothing
        Catch ex As Exception
            ' The error text is built, but because repException is set, the method throws after
            ' closing the connection instead of returning this text.
            strRes = "ERROR : " & ex.Message
            sqlTrans.Rollback()
            SDR = Nothing
            sqlDa = Nothing
            dstMisc = Nothing
            sqlTrans = Nothing
            sqlCmd = Nothing
            repException = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        DBAccSystem = Nothing
        If repException IsNot Nothing Then
            Throw New ApplicationException(repException.Message & vbCrLf & TypeName(Me) & ":" & repException.TargetSite.Name)
        End If
        repException = Nothing
        Return strRes
    End Function

    ''' <summary>
    ''' Cost of a stock line as landed rate times quantity; for example 12.5 times 4 gives 50.
    ''' </summary>
    Private Function GetStkCost(ByVal tLRate As Double, ByVal tQty As Double) As Double
        GetStkCost = tLRate * tQty
    End Function
End Class
