' Loads the lists and pending work for a two-stage sampling and approval screen, then writes the
' user's decisions back to SQL Server. The load method fills product types, stores and rejection
' reasons. The view method, depending on the stage, returns either records still at status 'New'
' or records at status 'Sampling' together with their QC parameters. The update entry point sends
' the 'Sampling' stage to a pass that opens a new AR lot for each row and moves its
' ChangePharmaGroup record from 'New' to 'Sampling'. Every other stage goes to a pass that
' approves the new lot, sets the final status and posts sample and rejection stock documents. Each
' update pass runs every row inside one transaction.
Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Holds no fields, so there is no state between calls. Each public method takes a fresh connection
''' from DataBaseAccessSystem and closes it before returning. The caller passes in a DataSet whose
''' first table (or table "Doc") carries the criteria row.
''' </summary>
Public Class dsSamplingApproval

    ''' <summary>
    ''' Builds a new DataSet with three tables, "producttype", "Store" and "Reason". One command and
    ''' one adapter are reused for all three, with the command text and parameters replaced before
    ''' each Fill.
    ''' </summary>
    Public Function frmSampling_Load(ByVal dstForm As DataSet) As DataSet
        Dim objConn As SqlConnection
        Dim objDataAdapt As New SqlClient.SqlDataAdapter
        Dim objcmd As New SqlClient.SqlCommand
        Dim dbCon As New DataBaseAccessSystem
        objConn = dbCon.dbConnection
        Dim dstData As New DataSet
        Dim objException As Exception = Nothing


        Dim strsql As String

        Try
            'Loads Product Type
            strsql = " select producttypeid,name from producttype order by name"
            With objcmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = objConn
            End With

            If Not IsNothing(objcmd.Connection) Then
                objDataAdapt.SelectCommand = objcmd
                objDataAdapt.Fill(dstData, "producttype")
            End If
            Dim drStockCrit As DataRow
            ' Only the first row of the first table is read, and only its LocationID. An empty
            ' table raises an exception, which is caught and rethrown in wrapped form below.
            drStockCrit = dstForm.Tables(0).Rows(0)
            ' StoreID is cast to varchar(50), so the list carries text ids rather than GUIDs. Only
            ' stores of one fixed type at the caller's location are listed, and the approval pass
            ' falls back to this same filter.
            strsql = "SELECT  cast(StoreID as varchar(50)) as StoreID,Name From Store where type='C013FA8D-3FA9-11D6-B3AE-0050BA899FDD' and"
            strsql = strsql & " LocationID = @LocationID Order by Name "
            With objcmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = objConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", drStockCrit("LocationID"))
            End With
            If Not IsNothing(objcmd.Connection) Then
                objDataAdapt.SelectCommand = objcmd
                objDataAdapt.Fill(dstData, "Store")
            End If

            strsql = ""
            ' Lists the codes of one fixed code type as the rejection reasons. Its id is also cast
            ' to text, like the stores.
            strsql = "SELECT  cast(codeID as varchar(50)) as codeID,Name From Code where CodeTypeID= '{C013FA3B-3FA9-11D6-B3AE-0050BA899FDD}' order by [Name]"
            With objcmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = objConn
                .Parameters.Clear()
            End With
            If Not IsNothing(objcmd.Connection) Then
                objDataAdapt.SelectCommand = objcmd
                objDataAdapt.Fill(dstData, "Reason")
            End If

            drStockCrit = Nothing
            ' VB evaluates the Return value before Finally runs, so setting dstData to Nothing in
            ' Finally does not affect the DataSet the caller receives.
            Return dstData
        Catch ex As Exception
            objException = ex
        Finally
            ' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards.
            ' This Close therefore matters only when dbConnection hands back a connection that is
            ' already open.
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
            objConn = Nothing
            dbCon = Nothing
            objDataAdapt = Nothing
            objcmd = Nothing
            dstData = Nothing
        End Try

        ' Any failure is rethrown as an ApplicationException. Its text is the original message, a
        ' newline, then "dsSamplingApproval:" and the name of the method that threw.
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    ''' <summary>
    ''' Returns the grid data for the current stage in a table named "Sampling". For any stage other
    ''' than "Sampling", a "Parameter" table is added that holds the QC parameters of the lots under
    ''' approval.
    ''' </summary>
    Public Function cmdView_Click(ByVal dstForm As DataSet) As DataSet
        Dim objConn As SqlConnection
        Dim objDataAdapt As New SqlClient.SqlDataAdapter
        Dim objcmd As New SqlClient.SqlCommand
        Dim dbCon As New DataBaseAccessSystem
        objConn = dbCon.dbConnection
        Dim dstData As New DataSet
        Dim objException As Exception = Nothing


        Dim strsql As String


        Try
            Dim drStockCrit As DataRow
            drStockCrit = dstForm.Tables(0).Rows(0)
            ' Only the exact string "Sampling" selects this branch. Any other Stage value,
            ' including one that differs only in case under the default binary comparison, takes
            ' the approval branch.
            If dstForm.Tables(0).Rows(0)("Stage") = "Sampling" Then
                strsql = " SELECT [Document].DocumentID, [Document].UserDocumentNumber,"
                strsql = strsql & "  [Document].DocumentDate, Product.Code AS ProductCode, "
                strsql = strsql & "  Product.ProductID, Product.Name AS ProductName, ProductAr.ArNumber, UOM.Name AS UOMName,"
                strsql = strsql & "   SECUOM.Name AS SECUOMName, "
                strsql = strsql & "  OldStandard.Name AS OldStandardName, NewStandard.Name AS NewStandardName,"
                strsql = strsql & "  NewStandard.CodeID AS NewStandardID,Product.Formula, "
                strsql = strsql & "   ChangePharmaGroup.TransferQty, "
                strsql = strsql & "  ChangePharmaGroup.NoOfContainers,"
                strsql = strsql & "  ProductMaterial.SamplingQuantity  as SampleQty,"
                ' Approve starts as a false bit column, presumably for the grid to tick. The
                ' SampleQty default here comes from ProductMaterial.SamplingQuantity.
                strsql = strsql & "  Cast(0 as bit) as Approve"
                strsql = strsql & "  FROM ProductAr INNER JOIN"
                strsql = strsql & "  Product ON ProductAr.ProductID = Product.ProductID INNER JOIN"
                ' Nested join syntax: Document is joined to ChangePharmaGroup first, and that pair
                ' is then joined to ProductAr by ProductArID. This yields one grid row per
                ' ChangePharmaGroup record.
                strsql = strsql & "  [Document] INNER JOIN"
                strsql = strsql & "  ChangePharmaGroup ON [Document].DocumentID = ChangePharmaGroup.DocumentID ON "
                strsql = strsql & "  ProductAr.ProductArID = ChangePharmaGroup.ProductArID INNER JOIN"
                strsql = strsql & "  Code AS UOM ON Product.UnitID = UOM.CodeID INNER JOIN"
                ' The inner join to ProductMaterial drops products that have no ProductMaterial
                ' row. A product with several such rows appears once for each of them.
                strsql = strsql & "  ProductMaterial ON Product.ProductID = ProductMaterial.ProductID LEFT OUTER JOIN"
                strsql = strsql & "  Code AS NewStandard ON ChangePharmaGroup.NewPharmaGroup = NewStandard.CodeID "
                strsql = strsql & "  LEFT OUTER JOIN"
                strsql = strsql & "  Code AS OldStandard ON ProductAr.StandardID = OldStandard.CodeID LEFT OUTER JOIN"
                strsql = strsql & "  Code AS SECUOM ON Product.SecUnitID = SECUOM.CodeID"
                strsql = strsql & "  WHERE ([Document].LocationID =@LocationID) AND "
                strsql = strsql & "  (Document.DocumentType =@DocType) AND "
                ' The product-type condition is added only when the criterion is not DBNull. The
                ' @ProductTypeID parameter is still always supplied, and SQL Server ignores a
                ' parameter the text does not use.
                If Not IsDBNull(drStockCrit("ProductTypeID")) Then
                    strsql = strsql & "  (Product.ProductTypeID =@ProductTypeID) AND "
                End If
                ' Stage one lists only records that UpdateSampling has not yet moved on from
                ' 'New'.
                strsql = strsql & "  (ChangePharmaGroup.Status ='New')"
                With objcmd
                    .CommandType = CommandType.Text
                    .CommandText = strsql
                    .Connection = objConn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", drStockCrit("LocationID"))
                    .Parameters.AddWithValue("@DocType", drStockCrit("DocType"))
                    .Parameters.AddWithValue("@ProductTypeID", drStockCrit("ProductTypeID"))
                End With

                If Not IsNothing(objcmd.Connection) Then
                    objDataAdapt.SelectCommand = objcmd
                    objDataAdapt.Fill(dstData, "Sampling")
                End If
            Else
                ' The approval stage lists records at 'Sampling', the status UpdateSampling sets.
                strsql = " SELECT [Document].DocumentID, [Document].UserDocumentNumber,"
                strsql = strsql & "  [Document].DocumentDate, Product.Code AS ProductCode, "
                strsql = strsql & "  Product.ProductID, Product.Name AS ProductName, ProductAr.ArNumber, UOM.Name AS UOMName,"
                strsql = strsql & "   SECUOM.Name AS SECUOMName, "
                strsql = strsql & "  OldStandard.Name AS OldStandardName, NewStandard.Name AS NewStandardName,"
                strsql = strsql & "  NewStandard.CodeID AS NewStandardID,Product.Formula, "
                strsql = strsql & "   ChangePharmaGroup.TransferQty, "
                strsql = strsql & "  ChangePharmaGroup.NoOfContainers,"
                ' SampleQty now comes from the value UpdateSampling stored on ChangePharmaGroup.
                ' NewProductArID is the lot created in that pass, and UpdateApproval uses it for
                ' every write.
                strsql = strsql & "  ChangePharmaGroup.SamplingQty SampleQty, NewProdutArID NewProductArID,"
                ' These columns are placeholders that start at zero or null for the user to fill
                ' in. UpdateApproval reads ApprovedQty, RejectedQty and RejStoreID back from the
                ' "Approve" table.
                strsql = strsql & "  cast(0.0000 as decimal(18,4)) as ApprovedQty,"
                strsql = strsql & "  cast(0.0000 as decimal(18,4)) as RejectedQty,'...' as btn,"
                strsql = strsql & "  cast(Null as Uniqueidentifier) as RejReasonID, "
                strsql = strsql & "  cast(Null as varchar(200)) as RejReason, "
                strsql = strsql & "  cast(Null as Uniqueidentifier) as RejStoreID, "
                strsql = strsql & "  cast(Null as varchar(200)) as RejStore, "
                strsql = strsql & "  Cast(0 as bit) as Approve"
                strsql = strsql & "  FROM ProductAr INNER JOIN"
                strsql = strsql & "  Product ON ProductAr.ProductID = Product.ProductID INNER JOIN"
                strsql = strsql & "  [Document] INNER JOIN"
                strsql = strsql & "  ChangePharmaGroup ON [Document].DocumentID = ChangePharmaGroup.DocumentID ON "
                strsql = strsql & "  ProductAr.ProductArID = ChangePharmaGroup.ProductArID INNER JOIN"
                strsql = strsql & "  Code AS UOM ON Product.UnitID = UOM.CodeID INNER JOIN"
                strsql = strsql & "  ProductMaterial ON Product.ProductID = ProductMaterial.ProductID LEFT OUTER JOIN"
                strsql = strsql & "  Code AS NewStandard ON ChangePharmaGroup.NewPharmaGroup = NewStandard.CodeID "
                strsql = strsql & "  LEFT OUTER JOIN"
                strsql = strsql & "  Code AS OldStandard ON ProductAr.StandardID = OldStandard.CodeID LEFT OUTER JOIN"
                strsql = strsql & "  Code AS SECUOM ON Product.SecUnitID = SECUOM.CodeID"
                strsql = strsql & "  WHERE ([Document].LocationID =@LocationID) AND "
                strsql = strsql & "  (Document.DocumentType =@DocType) AND "
                If Not IsDBNull(drStockCrit("ProductTypeID")) Then
                    strsql = strsql & "  (Product.ProductTypeID =@ProductTypeID) AND "
                End If
                strsql = strsql & "  (ChangePharmaGroup.Status ='Sampling')"
                With objcmd
                    .CommandType = CommandType.Text
                    .CommandText = strsql
                    .Connection = objConn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", drStockCrit("LocationID"))
                    .Parameters.AddWithValue("@DocType", drStockCrit("DocType"))
                    .Parameters.AddWithValue("@ProductTypeID", drStockCrit("ProductTypeID"))
                End With

                If Not IsNothing(objcmd.Connection) Then
                    objDataAdapt.SelectCommand = objcmd
                    objDataAdapt.Fill(dstData, "Sampling")
                End If

                ' ParamValue and ApprovedValue start as null decimals for data entry. BaseValue is
                ' the product's stored base for each QC parameter.
                strsql = "  SELECT  ProductAr.ProductArID, ProductAr.ProductID, Parameter.ParameterID,Parameter.Name, Cast(null as decimal(18,4)) as ParamValue,ProductQCParameter.BaseValue, Cast(null as decimal(18,4)) as ApprovedValue"
                strsql = strsql & "  FROM ProductAr  INNER JOIN"
                strsql = strsql & "  Product ON ProductAr.ProductID = Product.ProductID INNER JOIN"
                strsql = strsql & "  ProductQCParameter on ProductQCParameter.ProductID = ProductAr.ProductID"
                strsql = strsql & "  INNER JOIN"
                strsql = strsql & "  Parameter on Parameter.ParameterID= ProductQCParameter.ParameterID"
                ' Joins on NewProdutArID, so the returned ProductArID is the new lot. This is the
                ' key UpdateApproval filters on when it saves parameter values.
                strsql = strsql & "  INNER JOIN ChangePharmaGroup ON ProductAr.ProductArID = ChangePharmaGroup.NewProdutArID "
                strsql = strsql & "  inner join [Document]   ON [Document].DocumentID = ChangePharmaGroup.DocumentID "
                strsql = strsql & "  WHERE ([Document].LocationID =@LocationID) AND "
                strsql = strsql & "  (Document.DocumentType =@DocType) AND "
                If Not IsDBNull(drStockCrit("ProductTypeID")) Then
                    strsql = strsql & "  (Product.ProductTypeID =@ProductTypeID) AND "
                End If
                strsql = strsql & "  (ChangePharmaGroup.Status ='Sampling')"
                With objcmd
                    .CommandType = CommandType.Text
                    .CommandText = strsql
                    .Connection = objConn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", drStockCrit("LocationID"))
                    .Parameters.AddWithValue("@DocType", drStockCrit("DocType"))
                    .Parameters.AddWithValue("@ProductTypeID", drStockCrit("ProductTypeID"))
                End With

                If Not IsNothing(objcmd.Connection) Then
                    objDataAdapt.SelectCommand = objcmd
                    objDataAdapt.Fill(dstData, "Parameter")
                End If

            End If
            drStockCrit = Nothing
            Return dstData
        Catch ex As Exception
            objException = ex
        Finally
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
            objConn = Nothing
            dbCon = Nothing
            objDataAdapt = Nothing
            objcmd = Nothing
            dstData = Nothing
        End Try

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    ''' <summary>
    ''' Chooses the pass from the Stage in the first row of table "Doc". Exactly "Sampling" runs
    ''' UpdateSampling; any other value runs UpdateApproval with the user id.
    ''' </summary>
    public Function cmdUpdate_Click(ByVal dstData As DataSet, byVal gstrUserID as String) As DataSet

        If dstData.Tables("Doc").Rows(0)("Stage") = "Sampling" Then
            UpdateSampling(dstData)
        Else
            UpdateApproval(dstData, gstrUserID)

        End If

    End Function
    ''' <summary>
    ''' For each row of table "Approve", this method approves the new lot, records the approved and
    ''' rejected quantities with the resulting status, and attaches the lot to stock rows that have
    ''' no lot yet. It then posts sample and rejection documents and saves the QC parameter values.
    ''' Any failure rolls back every row.
    ''' </summary>
    Private Sub UpdateApproval(ByVal dstdata As DataSet, byVal gstrUserID as String)
        Dim objConn As SqlConnection
        Dim objCmd As New SqlClient.SqlCommand
        Dim dbCon As New DataBaseAccessSystem
        objConn = dbCon.dbConnection
        Dim sqltrans As SqlTransaction
        Dim strSql, strLocationID As String
        Dim i As Integer

        ' BeginTransaction sits outside the Try block and needs an open connection, so
        ' dbConnection must return one already open. If it does not, the exception here propagates
        ' without the wrapping used below.
        sqltrans = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim DMisc As New dsMiscelleanous
        Dim dsSamp As New dsGRNSampling
        Dim objException As Exception = Nothing
        strLocationID = dstdata.Tables("Doc").Rows(0)("Locationid")

        Try
            ' All rows share one transaction and one command object, so an exception on any row
            ' undoes the work of every earlier row.
            For i = 0 To dstdata.Tables("Approve").Rows.Count - 1
                Dim drApprove As DataRow = dstdata.Tables("Approve").Rows(i)
                ' Approves the new lot created in the sampling pass, dated with the date part of
                ' LoginDate. If no row matches, the lot is missing, so the method throws and the
                ' whole batch rolls back.
                strSql = " UPDATE ProductAR set "
                strSql = strSql & " ApprovedDate =@ApprovedDate,"
                strSql = strSql & " Status = 'Approved'"
                strSql = strSql & " where ProductARID =@ProductArID"
                With objCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = objConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ApprovedDate", CDate(dstdata.Tables("Doc").Rows(0)("LoginDate")).Date)
                    .Parameters.AddWithValue("@ProductArID", drApprove("NewProductArID"))
                    If .ExecuteNonQuery = 0 Then
                        Throw New ApplicationException("Status of some of the document has be modified. Please try reload the form again")
                    End If
                End With
                'update ChangepharmaArforothersattribute
                strSql = " update ChangePharmaGroup set "
                strSql = strSql & " ApprovedQty = @ApprovedQty, "
                strSql = strSql & " RejectQty = @RejectQty, "
                If drApprove("RejectedQty") > 0 Then
                End If
                ' Examples: approved 8 and rejected 2 gives 'Part App'; approved 10 and rejected 0
                ' gives 'Approved'; approved 0 with any rejected amount, including 0, gives
                ' 'Rejected'.
                If drApprove("ApprovedQty") > 0 And drApprove("RejectedQty") > 0 Then
                    strSql = strSql & " Status='Part App'"
                ElseIf drApprove("ApprovedQty") > 0 Then
                    strSql = strSql & " Status='Approved'"
                Else
                    strSql = strSql & " Status='Rejected'"
                End If
                ' The Status='Sampling' condition acts as a concurrency check. If another session
                ' has already moved the record on, zero rows change and the batch is abandoned.
                strSql = strSql & " where DocumentID =@DocumentID and "
                strSql = strSql & " Status='Sampling'"
                With objCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = objConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ApprovedQty", drApprove("ApprovedQty"))
                    .Parameters.AddWithValue("@RejectQty", drApprove("RejectedQty"))
                    .Parameters.AddWithValue("@DocumentID", drApprove("documentid"))
                    If .ExecuteNonQuery = 0 Then
                        Throw New ApplicationException("Status of some of the documents has be modified. Please try reload the form again")
                    End If
                End With
                'update Stock when productArID is null 
                strSql = " update stock set productarid=@NewProductArID, isposted=1 where documentid =@DocumentID and productarid is NULL"
                ' Stamps the new lot on this document's stock rows that still have no ProductArID
                ' and marks them posted. If there are no such rows, the method treats it as a
                ' changed document and fails.
                With objCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = objConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@NewProductArID", drApprove("NewProductarID"))
                    .Parameters.AddWithValue("@DocumentID", drApprove("documentid"))
                    If .ExecuteNonQuery = 0 Then
                        Throw New ApplicationException("Status of some of the documents has be modified. Please try reload the form again")
                    End If
                End With

                ' On a row with a rejected quantity, an empty or null store id is replaced with
                ' the first store of the same fixed type the load lists for this location. It is
                ' written back into the same row, so the REJ call below receives it.
                If drApprove("RejectedQty") > 0 Then
                    If IsDBNull(drApprove("RejStoreID")) OrElse drApprove("RejStoreID").ToString = "" Then  'Check whether any reason has been specified
                        strSql = "Select top 1 Storeid from Store Where LocationID=@LocationID and type='C013FA8D-3FA9-11D6-B3AE-0050BA899FDD'"
                        With objCmd
                            .Connection = objConn
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = sqltrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@LocationID", strLocationID)
                            dstdata.Tables("Approve").Rows(i)("RejStoreID") = .ExecuteScalar.ToString
                        End With
                    End If
                End If
                'create a document for restore approval type  and stock

                If drApprove("SampleQty") > 0 Then CreateSampleRejectDocument(objConn, sqltrans, dstdata.Tables("Doc"), drApprove("documentid"), "SPL", "", objCmd, gstrUserID)
                ' Together with the SPL call above, this posts up to two documents per row.
                ' SampleQty > 0 produces a sample issue, and RejectedQty > 0 produces a rejection
                ' transfer into RejStoreID, which may have been filled in just before.
                If drApprove("RejectedQty") > 0 Then CreateSampleRejectDocument(objConn, sqltrans, dstdata.Tables("Doc"), drApprove("documentid"), "REJ", drApprove("RejStoreID"), objCmd, gstrUserID)

                ' The "Parameter" table exists only when the approval-stage view was loaded.
                ' Without it, no QC values are written.
                If dstdata.Tables.Contains("Parameter") Then
                    ' The filter limits the view to the parameter rows of this row's new lot. It
                    ' is reset on every pass of the loop.
                    dstdata.Tables("Parameter").DefaultView.RowFilter = "ProductArID = '" & drApprove("NewProductArID") & "'"

                    ' Inserts one ProductArQCParameterValue row per filtered parameter. Null
                    ' entries from the grid are passed as DBNull, so they are stored as NULL.
                    For j As Integer = 0 To dstdata.Tables("Parameter").DefaultView.Count - 1
                        With dstdata.Tables("Parameter").DefaultView(j)
                            strSql = " Insert into ProductArQCParameterValue(ProductArQCParameterValueID,"
                            strSql = strSql & " ProductArID,ProductQCParameterID,QCParameterValue,BaseValue, ApprvdValue)"
                            strSql = strSql & " Values(NewID(),@ProductArID,"
                            strSql = strSql & " @ParameterID, @ParamValue,@BaseValue,@ApprovedValue)"
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("@ProductArID", .Item("ProductARID").ToString())
                            objCmd.Parameters.AddWithValue("@ParameterID", .Item("ParameterID").ToString())
                            objCmd.Parameters.AddWithValue("@ParamValue", .Item("ParamValue"))
                            objCmd.Parameters.AddWithValue("@BaseValue", .Item("BaseValue"))
                            objCmd.Parameters.AddWithValue("@ApprovedValue", .Item("ApprovedValue"))
                            With objCmd
                                .CommandType = CommandType.Text
                                .CommandText = strSql
                                .Connection = objConn
                                .Transaction = sqltrans
                                .ExecuteNonQuery()
                            End With
                        End With

                    Next
                End If
                drApprove = Nothing
            Next

            ' Commits only after every row has succeeded.
            sqltrans.Commit()
            sqltrans = Nothing




        Catch ex As Exception
            objException = ex
            ' Undoes every row, including documents and stock written by
            ' CreateSampleRejectDocument, which shares this transaction.
            sqltrans.Rollback()
            sqltrans = Nothing
        Finally
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Sub
    ''' <summary>
    ''' Creates one Document of type strDocType ("SPL" or "REJ") under the caller's transaction. It
    ''' then writes the stock rows that belong to that document, keyed through the ChangePharmaGroup
    ''' record strCPCDocumentID. It uses the caller's command object and leaves the connection open.
    ''' </summary>
    Private Sub CreateSampleRejectDocument(ByRef objConn As SqlConnection, ByRef sqltrans As SqlTransaction, ByVal dtDoc As DataTable, ByVal strCPCDocumentID As String, ByVal strDocType As String, ByVal strRejectionStoreID As String, ByVal sqlcmd As SqlCommand, ByVal gstrUserID As String)
        Dim objException As Exception = Nothing
        Dim dsMsc As New dsMiscelleanous
        Dim ObjDap As New SqlClient.SqlDataAdapter
        Dim strDOBID, strLocationID, strSql As String
        Try
            ' The new document id and the document number are both drawn inside the caller's
            ' transaction, so a rollback discards them along with the rows.
            strDOBID = dsMsc.GetNewID(objConn, sqltrans)

            Dim drDoc As DataRow = dtDoc.Rows(0)
            strLocationID = drDoc("LocationID")

            Dim intDocNo As Integer = dsMsc.Get_Doc_ID(objConn, sqltrans, drDoc("CompanyID"), strLocationID, strDocType, drDoc("YearID"), drDoc("LoginDate"), "", "", "")

            strSql = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
            strSql = strSql & " ,DocumentDate,DocumentNumber, CurrencyID, ExchangeRate, PreparedBy, PreparedDate, ApprovedBy, ApprovedDate, CreatedBy) VALUES("
            strSql = strSql & " @DocumentID, @CompanyID,@LocationID,@LobID,@YearID,@DocType,"
            ' intDocNo is an Integer, so it is placed into the SQL as a plain numeric literal.
            ' Every other value goes in as a parameter.
            strSql = strSql & " @DocDate, " & intDocNo
            strSql = strSql & ", @CurrencyID, 1 "
            strSql = strSql & ", @UserName"
            strSql = strSql & ", @DocDate"
            strSql = strSql & ", @UserName"
            strSql = strSql & ", @DocDate"
            strSql = strSql & ", @CreatedBy"
            strSql = strSql & " )"
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", strDOBID)
            sqlcmd.Parameters.AddWithValue("@CompanyID", drDoc("CompanyID"))
            sqlcmd.Parameters.AddWithValue("@LocationID", drDoc("LocationID"))
            sqlcmd.Parameters.AddWithValue("@LobID", drDoc("LobID"))
            sqlcmd.Parameters.AddWithValue("@YearID", drDoc("YearID"))
            sqlcmd.Parameters.AddWithValue("@DocType", strDocType)
            sqlcmd.Parameters.AddWithValue("@DocDate", CDate(drDoc("LoginDate")).Date)
            sqlcmd.Parameters.AddWithValue("@CurrencyID", drDoc("CurrencyID"))
            sqlcmd.Parameters.AddWithValue("@UserName", drDoc("UserName"))
            ' If() turns a Nothing user id into an empty string, so CreatedBy is never sent as
            ' NULL from here.
            sqlcmd.Parameters.AddWithValue("@CreatedBy", If(gstrUserID, ""))
            drDoc = Nothing
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            ' A rejection first creates a copy of the new lot whose StoreID is the rejection
            ' store, with status 'Approved' and all quantities set to zero. The copy keeps the
            ' original AR number, batch, dates and supplier.
            If strDocType = "REJ" Then
                Dim strPARID As String = dsMsc.GetNewID(objConn, sqltrans)

                strSql = " INSERT INTO PRODUCTAR (ProductArID,LocationID,ProductID,StandardID,StoreID,"
                strSql = strSql & " ArNumber,ArDate,ApprovedDate,ApprovedQty,LandedRate,"
                strSql = strSql & " ExpiryDate,SamplingQty,AllocatedQty,WIPQty,ReserveQty,"
                strSql = strSql & " Status,BatchNo,MfgDate,ManufacturerID,"
                strSql = strSql & " GRNDocumentID,SupplierID)"
                strSql = strSql & " select @ProductArID,productar.LocationID, productar.ProductID, "
                strSql = strSql & " productar.StandardID,"
                strSql = strSql & " @RejStoreID,"
                strSql = strSql & " productar.ArNumber,"
                strSql = strSql & " productar.ArDate,"
                strSql = strSql & " productar.ApprovedDate,"
                strSql = strSql & " 0, "
                strSql = strSql & " productar.Landedrate,"
                strSql = strSql & " productar.ExpiryDate, "
                strSql = strSql & " 0, 0, 0, 0, 'Approved', "
                strSql = strSql & " productar.BatchNo,"
                strSql = strSql & " productar.MfgDate,"
                strSql = strSql & " productar.ManufacturerID,"
                strSql = strSql & " productar.GRNDocumentID,"
                strSql = strSql & " productar.SupplierID"
                strSql = strSql & " from changepharmagroup "
                strSql = strSql & " inner join productar on changepharmagroup.NewProdutArID=productar.ProductARID"
                strSql = strSql & " where changepharmagroup.DocumentID = @CPCDocumentID"
                With sqlcmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductArID", strPARID)
                    .Parameters.AddWithValue("@RejStoreID", If(strRejectionStoreID, ""))
                    .Parameters.AddWithValue("@CPCDocumentID", If(strCPCDocumentID, ""))
                    .ExecuteNonQuery()
                End With
                strSql = ""
                ' Receives the rejected quantity into the copied lot at the rejection store. It is
                ' source 'R', already posted, and valued at RejectQty times LandedRate.
                strSql = " INSERT INTO Stock (StockID,DocumentID,ProductID, productArID, StoreID,AccountID, "
                strSql = strSql & " StandardID,Batch,InQuantity, OutQuantity, Source,Status, isPosted,Cost)"
                strSql = strSql & " select "
                strSql = strSql & " newid(), @DocumentID, productar.productid, "
                strSql = strSql & " @ProductArID, "
                strSql = strSql & " @RejStoreID, "
                strSql = strSql & " @LocationID, "
                strSql = strSql & " productar.StandardID, Null, "
                strSql = strSql & " changepharmagroup.RejectQty, 0, "
                ' Example: RejectQty 5 at LandedRate 12.5 gives Cost 62.5.
                strSql = strSql & " 'R', 'Updated', 1 , changepharmagroup.RejectQty * productar.LandedRate"
                strSql = strSql & " from changepharmagroup "
                strSql = strSql & " inner join productar on changepharmagroup.NewProdutArID=productar.ProductARID"
                strSql = strSql & " where changepharmagroup.DocumentID = @CPCDocumentID"
                With sqlcmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", strDOBID)
                    .Parameters.AddWithValue("@ProductArID", strPARID)
                    .Parameters.AddWithValue("@RejStoreID", If(strRejectionStoreID, ""))
                    .Parameters.AddWithValue("@LocationID", strLocationID)
                    .Parameters.AddWithValue("@CPCDocumentID", If(strCPCDocumentID, ""))
                    .ExecuteNonQuery()
                End With
            End If
            'create Stock Record for sample Qty

            strSql = ""
            ' Both document types also write an outgoing row from the sampled lot at its own
            ' store. For REJ this row pairs with the incoming row above, so the rejection is
            ' recorded as a transfer between stores.
            strSql = " INSERT INTO Stock (StockID,DocumentID,ProductID, productArID, StoreID,AccountID, "
            strSql = strSql & " StandardID,Batch,InQuantity, OutQuantity, Source,Status, isPosted,Cost)"
            strSql = strSql & " select "
            strSql = strSql & " newid(), @DocumentID, productar.productid, "
            strSql = strSql & " productar.ProductArID, "
            strSql = strSql & " productar.StoreID, "
            strSql = strSql & " @LocationID, "
            strSql = strSql & " productar.StandardID, Null, "
            ' For SPL, SamplingQty is issued out with source 'S'. For REJ, RejectQty is issued out
            ' with source 'R'. In both cases the cost is that quantity times LandedRate.
            If strDocType = "SPL" Then
                strSql = strSql & " 0, productar.SamplingQty, "
                strSql = strSql & " 'S', 'Updated', 1 , productar.samplingQty * productar.LandedRate"
            Else
                strSql = strSql & " 0, changepharmagroup.RejectQty,  "
                strSql = strSql & " 'R', 'Updated', 1 , changepharmagroup.RejectQty * productar.LandedRate"
            End If
            strSql = strSql & " from changepharmagroup "
            strSql = strSql & " inner join productar on changepharmagroup.NewProdutArID=productar.ProductARID"
            strSql = strSql & " where changepharmagroup.DocumentID = @CPCDocumentID"
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", strDOBID)
                .Parameters.AddWithValue("@LocationID", strLocationID)
                .Parameters.AddWithValue("@CPCDocumentID", If(strCPCDocumentID, ""))
                .ExecuteNonQuery()
            End With

            Dim ObjSamp As New dsSAMApproval
            ' Fixed-asset posting depends on the ComParameter flag faPostingFromErpINV, which is
            ' read again for every document.
            strSql = "Select ParamValue from ComParameter where ParamName = 'faPostingFromErpINV'"
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = sqltrans
                .Parameters.Clear()
            End With
            ' This is a late-bound comparison, so the posting runs only when the stored value
            ' converts to True.
            If sqlcmd.ExecuteScalar = True Then
                With dtDoc.Rows(0)
                    ' The command handed on still has sqltrans attached from the flag query above.
                    ObjSamp.InsertfaDetails(strDOBID, strDocType, .Item("LocationID"), .Item("LoginDate"), .Item("UserName"), sqlcmd, objConn)
                End With
            End If
        Catch ex As Exception
            objException = ex
        End Try
        ' A failure here is wrapped once here and then wrapped again by UpdateApproval, so the
        ' final message carries two class:method suffixes.
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Sub

    ''' <summary>
    ''' For each row of table "Approve", this method generates an AR number and creates a new
    ''' ProductAr lot in 'Sampling' status, copied from the record's current lot. It then links that
    ''' lot to the ChangePharmaGroup record and moves the record from 'New' to 'Sampling'. All rows
    ''' share one transaction.
    ''' </summary>
    Private Sub UpdateSampling(ByVal dstData As DataSet)
        Dim objConn As SqlConnection
        Dim objCmd As New SqlClient.SqlCommand
        Dim dbCon As New DataBaseAccessSystem
        objConn = dbCon.dbConnection
        Dim sqltrans As SqlTransaction


        Dim strSql, strLocationID As String
        Dim i As Integer

        Dim strDocNo, strARNo, strNewProductArID, strBoolChangePharmaAR, strArNoMethod As String
        sqltrans = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim DMisc As New dsMiscelleanous
        Dim dsSamp As New dsGRNSampling
        Dim objException As Exception = Nothing
        strLocationID = dstData.Tables("Doc").Rows(0)("Locationid")

        Try
            ' The flag is read once per call and compared below as the exact string "FALSE".
            strSql = "Select ParamValue from comParameter where ParamName='changeinArforChangePharma'"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConn
                .Transaction = sqltrans
                .Parameters.Clear()
                strBoolChangePharmaAR = .ExecuteScalar
            End With

            ' The same "Doc" row is used for every row of the loop; only the Approve row changes.
            For i = 0 To dstData.Tables("Approve").Rows.Count - 1
                Dim drDoc As DataRow = dstData.Tables("Doc").Rows(0)
                ' The AR number is generated in one of three ways. CPG with the ArNoByChangePharma
                ' flag set to "Y" uses the "ACH" document series. RTS derives the number from the
                ' lot's current AR number. Every other case uses the method named in
                ' GenerateArNoSupplierGrn.
                If DMisc.getParameterValue("ArNoByChangePharma") = "Y" And drDoc("DocType") = "CPG" Then
                    strARNo = DMisc.Get_Doc_ID(objConn, sqltrans, drDoc("CompanyID"), strLocationID, "ACH", drDoc("YearID"), drDoc("LoginDate"), "", "", "")
                    ' Get_Doc_ID's number is padded to at least four digits: 7 gives "TAR0007"
                    ' and 12345 gives "TAR12345".
                    strARNo = "TAR" & CInt(strARNo).ToString("0000")
                ElseIf drDoc("DocType") = "RTS" Then
                    ' Reads the AR number of the record's current lot, so that a retest number can
                    ' be derived from it.
                    strSql = "Select ArNumber from changepharmagroup inner join productar on changepharmagroup.productarID=Productar.ProductarID "
                    strSql = strSql & " where documentid = @DocumentID"
                    With objCmd
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = objConn
                        .Transaction = sqltrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", dstData.Tables("Approve").Rows(i)("documentid"))
                        strDocNo = .ExecuteScalar
                    End With
                    With objCmd
                        .CommandType = CommandType.Text
                        .CommandText = "select ParamValue from Comparameter where ParamName ='GenerateArNoRetest'"
                        .Connection = objConn
                        .Transaction = sqltrans
                        .Parameters.Clear()
                        strArNoMethod = .ExecuteScalar
                    End With
                    ' When the parameter holds this value, it is run as a command of the form
                    ' "GenerateArNoRetestStedMan @ArNumber". SQL Server treats a procedure name at
                    ' the start of a batch as a call to that procedure, and its scalar result
                    ' becomes the new AR number.
                    If strArNoMethod = "GenerateArNoRetestStedMan" Then
                        With objCmd
                            .CommandType = CommandType.Text
                            .CommandText = strArNoMethod & " @ArNumber"
                            .Connection = objConn
                            .Transaction = sqltrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ArNumber", If(strDocNo, ""))
                            strARNo = .ExecuteScalar
                        End With
                    Else
                        ' In every other case, the parameter value is passed on as the numbering
                        ' method for AssignNewARNo.
                        strARNo = dsSamp.AssignNewARNo(objConn, sqltrans, dstData.Tables("Approve").Rows(i)("ProductID"), strLocationID, drDoc("LoginDate"), drDoc("CompanyID"), drDoc("YearID"), strArNoMethod)
                    End If
                Else
                    With objCmd
                        .CommandType = CommandType.Text
                        .CommandText = "select ParamValue from Comparameter where ParamName ='GenerateArNoSupplierGrn'"
                        .Connection = objConn
                        .Transaction = sqltrans
                        .Parameters.Clear()
                        strArNoMethod = .ExecuteScalar
                    End With

                    strARNo = dsSamp.AssignNewARNo(objConn, sqltrans, dstData.Tables("Approve").Rows(i)("ProductID"), strLocationID, drDoc("LoginDate"), drDoc("CompanyID"), drDoc("YearID"), strArNoMethod)
                End If
                drDoc = Nothing

                ' In VB, a Nothing string compares equal to "", so a null result also stops the
                ' batch here.
                If strARNo = "" Then
                    Throw New ApplicationException("AR No Not Generated")
                End If
                Dim drApprove As DataRow = dstData.Tables("Approve").Rows(i)
                'Create a new productar record

                strNewProductArID = DMisc.GetNewID(objConn, sqltrans)

                ' The new lot copies product, batch, dates, rate, manufacturer, GRN document and
                ' supplier from the current lot. It takes its store from the ChangePharmaGroup
                ' record, starts with ApprovedDate NULL and ApprovedQty 0, and records SampleQty
                ' as its SamplingQty.
                strSql = "INSERT INTO ProductAr(ProductArID,LocationID,ProductID,StandardID,"
                strSql = strSql & " StoreID, ArNumber, ArDate, ApprovedDate, "
                strSql = strSql & " ApprovedQty,LandedRate,SamplingQty,AllocatedQty,"
                strSql = strSql & " WipQty, ReserveQty,Status,BatchNo, ExpiryDate, MfgDate,"
                strSql = strSql & " ManufacturerID,GRNDocumentID,SupplierID,OldArNumber)"

                strSql = strSql & " select @NewProductArID,"
                strSql = strSql & "@LocationID"
                strSql = strSql & ",ProductAr.ProductID"
                ' For CPG the new lot takes the record's NewPharmaGroup as its standard. For other
                ' types it keeps the old standard.
                If dstData.Tables("Doc").Rows(0)("DocType") = "CPG" Then
                    strSql = strSql & ",NewPharmaGroup"
                Else
                    strSql = strSql & ",StandardID"
                End If
                strSql = strSql & ",changepharmagroup.StoreID"
                ' Only CPG with the flag exactly "FALSE" keeps the old AR number. The generated
                ' number must still be non-empty, because the check above runs first.
                If dstData.Tables("Doc").Rows(0)("DocType") = "CPG" And strBoolChangePharmaAR = "FALSE" Then
                    strSql = strSql & ",ArNumber"
                Else
                    strSql = strSql & ",@ArNumber"
                End If
                strSql = strSql & ",@ArDate"
                strSql = strSql & ",NULL"
                strSql = strSql & ",0"
                strSql = strSql & ",LandedRate"
                strSql = strSql & ",@SampleQty"
                strSql = strSql & ",0,0,0,'Sampling'"
                strSql = strSql & ", BatchNo"
                strSql = strSql & ", ExpiryDate"
                strSql = strSql & ", MfgDate"
                strSql = strSql & ", ManufacturerID"
                strSql = strSql & ", GRNDocumentID"
                strSql = strSql & ", SupplierID"
                ' OldArNumber always stores the current lot's AR number, whichever number the new
                ' lot receives.
                strSql = strSql & ", ArNumber"
                strSql = strSql & "  From ProductAr "
                strSql = strSql & " inner join changepharmagroup on"
                strSql = strSql & " changepharmagroup.ProductArID =   ProductAr.ProductArID"

                strSql = strSql & " where documentid = @DocumentID"

                With objCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = objConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@NewProductArID", strNewProductArID)
                    .Parameters.AddWithValue("@LocationID", strLocationID)
                    .Parameters.AddWithValue("@ArNumber", strARNo)
                    .Parameters.AddWithValue("@ArDate", CDate(dstData.Tables("Doc").Rows(0)("LoginDate")).Date)
                    .Parameters.AddWithValue("@SampleQty", drApprove("SampleQty"))
                    .Parameters.AddWithValue("@DocumentID", drApprove("documentid"))
                    .ExecuteNonQuery()
                End With



                'update the sampling Qty from ProductMaterial  to ChangePharmaGroup
                strSql = " update ChangePharmaGroup set "
                ' Moves the record from 'New' to 'Sampling' and links it to the new lot that the
                ' approval view and UpdateApproval rely on. If zero rows change, the record has
                ' already been processed, and the whole batch rolls back.
                strSql = strSql & " NewProdutArid = @NewProductArID, "
                strSql = strSql & " SamplingQty = @SampleQty, "
                strSql = strSql & " Status='Sampling'"
                strSql = strSql & " where DocumentID =@DocumentID and "
                strSql = strSql & " Status='New'"
                With objCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = objConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@NewProductArID", strNewProductArID)
                    .Parameters.AddWithValue("@SampleQty", drApprove("SampleQty"))
                    .Parameters.AddWithValue("@DocumentID", drApprove("documentid"))
                    If .ExecuteNonQuery = 0 Then
                        Throw New ApplicationException("Status of some of the document has be modified. Please try reload the form again")
                    End If
                End With
                drApprove = Nothing
            Next
            ' Commits only after every Approve row has been processed.
            sqltrans.Commit()
            sqltrans = Nothing
        Catch ex As Exception
            objException = ex
            sqltrans.Rollback()
            sqltrans = Nothing
        Finally
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Sub

End Class
