' Reads and changes the approval state of production documents for one location. OpenData fills a
' DataSet with a "Production" table of matching documents and a "Stock" table of their stock
' lines. UpdateData takes a DataSet built from those results and, inside one transaction,
' approves, rejects or updates the selected document. An update also posts its stock and writes
' one STOCKWIP row per product line. Both methods get their connection from DataBaseAccessSystem,
' close it when done, and report failures as an ApplicationException that carries the original
' message, the class name and the failing method.
#Region " Class dsEMRMApprove "
''' <summary>
''' Holds no fields, so every call works only from its arguments and the connection it obtains
''' itself.
''' </summary>
Public Class dsEMRMApprove
#Region "OpenData"
    ''' <summary>
    ''' Returns a DataSet with tables "Production" and "Stock", both limited to documents of
    ''' StrDocType with status StrDocStatus at location StrLocID and dated on or before dtLogindate.
    ''' StrDocCaption "U&amp;pdate" also limits them to documents approved on or before that date.
    ''' Strmnuitem picks the reference document type: BPR if it contains "BPR", else BMR.
    ''' </summary>
    Public Function OpenData(ByVal StrComID As String, ByVal StrLocID As String, ByVal StrDocType As String, ByVal StrDocStatus As String, ByVal StrDocCaption As String, ByVal dtLogindate As Date, ByVal Strmnuitem As String) As DataSet
        Dim ds As New DataSet
        Dim strSelect As String
        Dim exError As Exception = Nothing
        Dim cnAdmin As SqlClient.SqlConnection
        Dim daAdmin As New SqlClient.SqlDataAdapter
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand


        ' The connection comes from DataBaseAccessSystem. It is closed after the Try block whether
        ' or not the queries succeeded.
        Dim dbAccessSys As New DataBaseAccessSystem
        cnAdmin = dbAccessSys.dbConnection
        Try

            ' EMR and OLR documents take their store from ToStoreID, all other types from
            ' FromStoreID. The else branch also returns the product ID a second time as ItemID.
            If StrDocType = "EMR" Or StrDocType = "OLR" Then
                strSelect = " SELECT Distinct Cast(ProductionDocument.ProductionDocumentID as Varchar(50)) as ProductionDocumentID,Cast(ProductionDocument.DocumentID as Varchar(50)) as DocumentID,"
                strSelect = strSelect & "Cast(ProductionDocument.TypeID as Varchar(50)) as TypeID,Cast(ProductionDocument.FromStoreID as Varchar(50)) as FromStoreID,"
                strSelect = strSelect & "Cast(ProductionDocument.ToStoreID as Varchar(50)) ToStoreID,Cast(ProductionDocument.ProductID as Varchar(50)) as ProductID, "
                strSelect = strSelect & "Cast(ProductionDocument.ProductionOrderID as Varchar(50)) as ProductionOrderID, ProductionDocument.Status, Document.DocumentType, Document.DocumentDate,"
                strSelect = strSelect & " Document.DocumentNumber, ProductionOrder.BatchNo, Plant.Name AS PlantName,Cast(Plant.PlantID as Varchar(50)) AS PlantID,"
                strSelect = strSelect & " Product.Code AS ProductCode, Product.Name AS ProductName, Store.Name AS StoreName, Store.Code AS Code"
                strSelect = strSelect & " , Cast(ProductionDocument.RefID as Varchar(50)) as RefDocID"
                ' BomStage and BomStageProduct add no output columns, since the BomStageID column
                ' is commented out, but they multiply rows. A production order whose BOM has three
                ' stage products yields three identical rows, which DISTINCT folds back to one.
                ' Because these are inner joins, a document whose order's BOM has no stage with a
                ' product is left out altogether.
                strSelect = strSelect & " /*, Cast(BomStage.BomStageID as Varchar(50)) as BomStageID*/ FROM ProductionDocument INNER JOIN Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
                ' Document_1 is the document named by ProductionDocument.RefID. Its type is what
                ' the BPR/BMR filter below tests.
                strSelect = strSelect & "  Document as Document_1 ON Document_1.DocumentID=ProductIonDocument.RefID INNER JOIN"
                strSelect = strSelect & "  Plant ON ProductionDocument.PlantID = Plant.PlantID INNER JOIN"
                strSelect = strSelect & "  Product ON ProductionDocument.ProductID = Product.ProductID INNER JOIN"
                strSelect = strSelect & " ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
                strSelect = strSelect & " Bom ON ProductionOrder.BomID = Bom.BomID INNER JOIN"
                strSelect = strSelect & " BomStage ON Bom.BomID = BomStage.BomID INNER JOIN"
                strSelect = strSelect & " BomStageProduct ON BomStage.BomStageID = BomStageProduct.BomStageID LEFT OUTER JOIN"
                ' Store is a left join, so a document with no matching store still appears, with
                ' null StoreName and Code.
                strSelect = strSelect & " Store ON ProductionDocument.ToStoreID = Store.StoreID"
                ' The login date is written into the SQL as an MM/dd/yyyy literal, so 5 March of a
                ' year becomes '03/05/yyyy'. Only the date part is kept and the comparison is
                ' inclusive.
                strSelect = strSelect & " WHERE (Document.DocumentType = @DocType) AND (ProductionDocument.Status = @DocStatus) and  document.documentdate<= '" & dtLogindate.ToString("MM/dd/yyyy") & "' "
                ' Any menu item text containing "BPR" selects BPR references. Every other text,
                ' including one with neither value, falls back to BMR.
                If Strmnuitem.Contains("BPR") = True Then
                    strSelect = strSelect & " AND (Document_1.DocumentType='BPR')"
                Else
                    strSelect = strSelect & " AND (Document_1.DocumentType='BMR')"
                End If
                ' Only the exact caption "U&pdate", ampersand included, adds the approved-date
                ' limit.
                If StrDocCaption = "U&pdate" Then
                    strSelect = strSelect & " and document.ApprovedDate <= '" & dtLogindate.ToString("MM/dd/yyyy") & "'"
                End If
            Else

                strSelect = " SELECT distinct Cast(ProductionDocument.ProductionDocumentID as Varchar(50)) as ProductionDocumentID,Cast(ProductionDocument.DocumentID as Varchar(50)) as DocumentID,"
                strSelect = strSelect & "Cast(ProductionDocument.TypeID as Varchar(50)) as TypeID, Cast(ProductionDocument.FromStoreID as Varchar(50)) as FromStoreID,"
                strSelect = strSelect & "Cast(ProductionDocument.ToStoreID as Varchar(50)) as ToStoreID, Cast(ProductionDocument.ProductID as Varchar(50)) as ProductID,"
                strSelect = strSelect & "Cast(ProductionDocument.ProductionOrderID as Varchar(50)) as ProductionOrderID, ProductionDocument.Status, Document.DocumentType, Document.DocumentDate,"
                strSelect = strSelect & " Document.DocumentNumber, ProductionOrder.BatchNo, Plant.Name AS PlantName,"
                strSelect = strSelect & " Cast(Plant.PlantID as Varchar(50)) As PlantID, Cast(Product.ProductID as Varchar(50)) as ItemID,"
                strSelect = strSelect & " Product.Code AS ProductCode, Product.Name As ProductName, Store.Name AS StoreName, Store.Code AS Code"
                strSelect = strSelect & " , Cast(ProductionDocument.RefID as Varchar(50)) as RefDocID"
                strSelect = strSelect & " /*, Cast(BomStage.BomStageID as Varchar(50)) BomStageID */ FROM ProductionDocument INNER JOIN"
                strSelect = strSelect & " Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
                strSelect = strSelect & " Document as Document_1 ON Document_1.DocumentID=ProductIonDocument.RefID INNER JOIN"
                strSelect = strSelect & " Plant ON ProductionDocument.PlantID = Plant.PlantID INNER JOIN"
                strSelect = strSelect & " Product ON ProductionDocument.ProductID = Product.ProductID INNER JOIN"
                strSelect = strSelect & " ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
                strSelect = strSelect & " Bom ON ProductionOrder.BomID = Bom.BomID INNER JOIN"
                strSelect = strSelect & " BomStage ON Bom.BomID = BomStage.BomID INNER JOIN"
                strSelect = strSelect & " BomStageProduct ON BomStage.BomStageID = BomStageProduct.BomStageID LEFT OUTER JOIN"
                ' Unlike the EMR/OLR query, the store here is joined on FromStoreID, so StoreName
                ' describes the source store.
                strSelect = strSelect & " Store ON ProductionDocument.FromStoreID = Store.StoreID"

                strSelect = strSelect & " WHERE (Document.DocumentType = @DocType) AND (ProductionDocument.Status = @DocStatus) and  document.documentdate<= '" & dtLogindate.ToString("MM/dd/yyyy") & "' "
                If Strmnuitem.Contains("BPR") = True Then
                    strSelect = strSelect & " AND (Document_1.DocumentType='BPR')"
                Else
                    strSelect = strSelect & " AND (Document_1.DocumentType='BMR')"
                End If
                If StrDocCaption = "U&pdate" Then
                    strSelect = strSelect & " and document.ApprovedDate <= '" & dtLogindate.ToString("MM/dd/yyyy") & "'"
                End If
            End If
            ' The location filter and the descending order by document number are shared by both
            ' query variants. The newest document number comes first.
            strSelect = strSelect & " AND Document.LocationID=@LocID"
            strSelect = strSelect & " Order By Document.DocumentNumber Desc"

            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = cnAdmin
                .Parameters.Clear()
                ' A Nothing argument is sent as an empty string. The EMR/OLR test above has
                ' already compared the original value.
                .Parameters.AddWithValue("@DocType", If(StrDocType, ""))
                .Parameters.AddWithValue("@DocStatus", If(StrDocStatus, ""))
                .Parameters.AddWithValue("@LocID", If(StrLocID, ""))
            End With


            ' Fill opens and closes the connection itself if it is closed. If the connection is
            ' Nothing, the table is skipped and the DataSet has no "Production" table.
            If Not IsNothing(cmdToExecute.Connection) Then
                daAdmin.SelectCommand = cmdToExecute
                daAdmin.Fill(ds, "Production")

            End If

            ' The stock lines belong to documents of the same type, status, location and date
            ' range. This query has no BPR/BMR reference filter and no DISTINCT, so its document
            ' set can be wider than the "Production" table's. Reason, standard and unit names come
            ' from the Code table through left joins, so a missing code leaves a null name rather
            ' than dropping the line.
            strSelect = "Select Product.Code as ProductCode,Cast(Product.ProductID as Varchar(50)) as ProductID,Cast(Stock.ProductArID as Varchar(50)) as ProductArID,"
            strSelect = strSelect & "Product.Name as ProductName,ArNumber,Cast(Stock.DocumentID as Varchar(50)) as DocumentID,A.Name as Name,"
            strSelect = strSelect & "InQuantity,OutQuantity,B.Name as Pharma,C.Name as UOM,Cast(Stock.ReasonID as Varchar(50)) as ReasonID,"
            strSelect = strSelect & "Stock.IsPosted From Stock INNER JOIN Document ON Document.DocumentID=Stock.DocumentID INNER JOIN "
            strSelect = strSelect & " ProductionDocument ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN Product"
            strSelect = strSelect & " ON Product.ProductID=Stock.ProductID Left Outer Join ProductAr ON ProductAr.ProductArID=Stock.ProductArID"
            strSelect = strSelect & " left Outer JOIN Code A on a.CodeID = stock.ReasonID left Outer JOIN Code b on b.CodeID = ProductAr.StandardID"
            strSelect = strSelect & " left Outer JOIN Code C on c.CodeID = Product.unitID Where Document.DocumentType = @DocType"
            strSelect = strSelect & " And Document.LocationID=@LocID And ProductionDocument.Status=@DocStatus And"
            strSelect = strSelect & " document.documentdate<= '" & dtLogindate.ToString("MM/dd/yyyy") & "'"
            If StrDocCaption = "U&pdate" Then
                strSelect = strSelect & " and document.ApprovedDate <= '" & dtLogindate.ToString("MM/dd/yyyy") & "'"
            End If

            ' Parameters are not cleared here. @DocType, @LocID and @DocStatus keep the values
            ' added for the first query, and the stock query depends on them. Clearing the
            ' collection would leave its parameters undefined.
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = cnAdmin
            End With

            If Not IsNothing(cmdToExecute.Connection) Then
                daAdmin.SelectCommand = cmdToExecute
                daAdmin.Fill(ds, "Stock")

            End If



            ' The caller receives the DataSet reference. Setting the locals to Nothing afterwards
            ' does not affect it.
            OpenData = ds
            ds = Nothing
            cmdToExecute = Nothing
            daAdmin = Nothing
        Catch exError
            ds = Nothing
            cmdToExecute = Nothing
            daAdmin = Nothing
        End Try

        ' The connection is closed only if it is still open, for example when dbConnection
        ' returned it already open.
        If cnAdmin.State = ConnectionState.Open Then
            cnAdmin.Close()
        End If

        cnAdmin = Nothing
        dbAccessSys = Nothing

        ' A failure caught above is raised only after the connection is closed. The message is the
        ' original text, a line break, then "dsEMRMApprove:" and the name of the method where the
        ' exception arose.
        If Not (exError Is Nothing) Then
            Throw New System.ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If


        exError = Nothing

    End Function
#End Region

#Region "Update Record"

    ''' <summary>
    ''' Changes one production document, identified by DocumentID in the first row of the first
    ''' table. That row must also hold DocStatus, LoginDate and UserName. DocStatus "New" with
    ''' StrStatus "Approve" approves it, "New" with any other StrStatus rejects it, and "Approved"
    ''' marks it UPDATED and posts it. Returns a success message. Any other DocStatus, or a Nothing
    ''' DataSet, changes nothing and returns Nothing.
    ''' </summary>
    Public Function UpdateData(ByVal DsDetails As DataSet, ByVal StrStatus As String) As String


        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim dbAccessSys As New DataBaseAccessSystem
        Dim cnAdmin As SqlClient.SqlConnection = dbAccessSys.dbConnection
        ' Supplies the new STOCKWIP keys, called with the same connection and transaction as the
        ' inserts.
        Dim dsGetNewID As New dsMiscelleanous
        Dim StrSql As String
        Dim strError As String
        Dim exError As Exception = Nothing
        Dim traAdmin As SqlClient.SqlTransaction
        Dim i As Integer

        ' BeginTransaction needs an open connection, so dbConnection must return one already open.
        ' Every statement below runs in this transaction, so status, document, allocation and WIP
        ' changes are committed or rolled back together.
        traAdmin = cnAdmin.BeginTransaction(IsolationLevel.ReadCommitted)

        Try

            If Not IsNothing(DsDetails) Then
                ' Only the first row of the first table is read. Any further rows are ignored.
                If DsDetails.Tables(0).Rows(0).Item("DocStatus") = "New" Then
                    strError = "Data Is Approve Successfully.."

                    ' Any StrStatus other than exactly "Approve" goes to the rejection branch.
                    If StrStatus = "Approve" Then
                        '.................Update ProductionDocument Table.............
                        StrSql = " UPDATE ProductionDocument SET Status = 'APPROVED'"
                        ' Every ProductionDocument row carrying this DocumentID gets the new
                        ' status, not just one.
                        StrSql = StrSql & " Where ProductionDocument.DocumentID = @DocumentID"

                        With cmdToExecute
                            .Connection = cnAdmin
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = traAdmin
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@DocumentID", DsDetails.Tables(0).Rows(0).Item("DocumentID"))
                            .ExecuteNonQuery()
                        End With


                        ' ApprovedBy and ApprovedDate are set on rejection and on update as well.
                        ' ApprovedDate is the date part of LoginDate, which is what OpenData's
                        ' "U&pdate" filter later compares against.
                        StrSql = " UPDATE DOCUMENT SET APPROVEDBY = @UserName, ApprovedDate = '" & CDate(DsDetails.Tables(0).Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") & "'"
                        StrSql = StrSql & " WHERE DOCUMENT.DOCUMENTID=@DocumentID "
                        With cmdToExecute
                            .Connection = cnAdmin
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = traAdmin
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@UserName", DsDetails.Tables(0).Rows(0).Item("UserName").ToString())
                            .Parameters.AddWithValue("@DocumentID", DsDetails.Tables(0).Rows(0).Item("DocumentID"))
                            .ExecuteNonQuery()

                        End With
                    Else
                        ' A rejection goes through the same document stamp as an approval and then
                        ' releases the stock allocation.
                        StrSql = " UPDATE ProductionDocument SET Status = 'REJECTED'"
                        StrSql = StrSql & " Where ProductionDocument.DocumentID = @DocumentID"

                        With cmdToExecute
                            .Connection = cnAdmin
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = traAdmin
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@DocumentID", DsDetails.Tables(0).Rows(0).Item("DocumentID"))
                            .ExecuteNonQuery()
                        End With


                        StrSql = " UPDATE DOCUMENT SET APPROVEDBY = @UserName, ApprovedDate = '" & CDate(DsDetails.Tables(0).Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") & "'"
                        StrSql = StrSql & " WHERE DOCUMENT.DOCUMENTID=@DocumentID "
                        With cmdToExecute
                            .Connection = cnAdmin
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = traAdmin
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@UserName", DsDetails.Tables(0).Rows(0).Item("UserName").ToString())
                            .Parameters.AddWithValue("@DocumentID", DsDetails.Tables(0).Rows(0).Item("DocumentID"))
                            .ExecuteNonQuery()
                        End With

                        ' Hands back the quantity each stock line of this document had reserved. A
                        ' line with OutQuantity 10 and InQuantity 2 lowers its ProductAr's
                        ' AllocatedQty by 8. Lines without a matching ProductAr are skipped by the
                        ' inner join.
                        StrSql = " Update ProductAr Set AllocatedQty=AllocatedQty- (OutQuantity-InQuantity) from ProductAr " & _
                                " inner join Stock on Stock.ProductArID=productar.ProductArID"
                        StrSql = StrSql & " where Stock.DocumentID=@DocumentID "
                        With cmdToExecute
                            .Connection = cnAdmin
                            .CommandType = CommandType.Text
                            .CommandText = StrSql
                            .Transaction = traAdmin
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@DocumentID", DsDetails.Tables(0).Rows(0).Item("DocumentID"))
                            .ExecuteNonQuery()
                        End With
                    End If
                ElseIf DsDetails.Tables(0).Rows(0).Item("DocStatus") = "Approved" Then
                    ' An already approved document moves to UPDATED, its stock lines are posted,
                    ' and its document is stamped again with the current user and date.
                    strError = "Data Is Updated Successfully.."
                    StrSql = " UPDATE ProductionDocument SET Status = 'UPDATED' "
                    StrSql = StrSql & " Where ProductionDocument.DocumentID = @DocumentID "

                    With cmdToExecute
                        .Connection = cnAdmin
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Transaction = traAdmin
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", DsDetails.Tables(0).Rows(0).Item("DocumentID"))
                        .ExecuteNonQuery()
                    End With

                    ' IsPosted = 1 is set on every stock line of the document. OpenData returns
                    ' this flag in its "Stock" table.
                    StrSql = " UPDATE Stock SET Status = 'UPDATED' , IsPosted = 1"
                    StrSql = StrSql & " Where Stock.DocumentID = @DocumentID "

                    With cmdToExecute
                        .Connection = cnAdmin
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Transaction = traAdmin
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", DsDetails.Tables(0).Rows(0).Item("DocumentID"))
                        .ExecuteNonQuery()
                    End With
                    StrSql = " UPDATE DOCUMENT SET APPROVEDBY = @UserName, ApprovedDate = '" & CDate(DsDetails.Tables(0).Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy") & "'"
                    StrSql = StrSql & " WHERE DOCUMENT.DOCUMENTID=@DocumentID "
                    With cmdToExecute
                        .Connection = cnAdmin
                        .CommandType = CommandType.Text
                        .CommandText = StrSql
                        .Transaction = traAdmin
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@UserName", DsDetails.Tables(0).Rows(0).Item("UserName").ToString())
                        .Parameters.AddWithValue("@DocumentID", DsDetails.Tables(0).Rows(0).Item("DocumentID"))
                        .ExecuteNonQuery()
                    End With

                    ' The WIP inserts need a "Product" table with Qty, ItemID and ARID columns.
                    ' When that table is absent or empty, only the status and posting changes
                    ' above are made.
                    If Not IsNothing(DsDetails.Tables("Product")) Then

                        If DsDetails.Tables("Product").Rows.Count > 0 Then
                            Dim NewStkID As String
                            For i = 0 To DsDetails.Tables("Product").Rows.Count - 1
                                ' A fresh key is fetched for each row inside the transaction. A
                                ' rollback therefore also discards the rows that used it.
                                NewStkID = dsGetNewID.GetNewID(cnAdmin, traAdmin)
                                StrSql = " INSERT INTO [STOCKWIP] ([StockWipID], [DocumentID], [PlantID], [ProductionOrderID]"
                                StrSql = StrSql & " , [BOMStageID], [ProductID], [ProductArID], [Source], [InQuantity], [OutQuantity], [Status],[RefDocID]) VALUES ("
                                StrSql = StrSql & "@StockWipID"
                                StrSql = StrSql & ", @DocumentID"
                                StrSql = StrSql & ", @PlantID"
                                StrSql = StrSql & ", @ProductionOrderID"
                                StrSql = StrSql & ", @BomStageID"
                                StrSql = StrSql & ", @ProductID"
                                StrSql = StrSql & ", @ProductArID"

                                ' Document type is read from the "Document" table, not from the
                                ' first table. EMR and OLR lines are written with Source 'R' and
                                ' the quantity as OutQuantity. Every other type uses Source 'C'
                                ' and the quantity as InQuantity.
                                If DsDetails.Tables("Document").Rows(0).Item("DocumentType") = "EMR" Or DsDetails.Tables("Document").Rows(0).Item("DocumentType") = "OLR" Then
                                    StrSql = StrSql & ", 'R' "
                                    StrSql = StrSql & ", 0"
                                    ' Val reads the leading number of the trimmed text, so "12.5
                                    ' kg" gives 12.5 and text with no leading digits gives 0. The
                                    ' invariant culture keeps '.' as the decimal separator in the
                                    ' SQL whatever the machine's locale. For an EMR line with Qty
                                    ' "12.5", the row gets InQuantity 0 and OutQuantity 12.5.
                                    StrSql = StrSql & ", " & Val(Trim(DsDetails.Tables("Product").Rows(i).Item("Qty"))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ""

                                Else
                                    StrSql = StrSql & ", 'C' "
                                    StrSql = StrSql & ", " & Val(Trim(DsDetails.Tables("Product").Rows(i).Item("Qty"))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ""
                                    StrSql = StrSql & ", 0"
                                End If
                                ' Each WIP row is written with status UPDATED and the document's
                                ' reference ID, matching the status just set on the document.
                                StrSql = StrSql & ", 'UPDATED', @RefDocID"
                                StrSql = StrSql & " )"
                                With cmdToExecute
                                    .Connection = cnAdmin
                                    .CommandType = CommandType.Text
                                    .CommandText = StrSql
                                    .Transaction = traAdmin
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@StockWipID", NewStkID)
                                    ' Document, plant, order, BOM stage and reference IDs come
                                    ' from the single row of the "Document" table. Product and
                                    ' ARID change with each "Product" row.
                                    .Parameters.AddWithValue("@DocumentID", DsDetails.Tables("Document").Rows(0).Item("DocumentID"))
                                    .Parameters.AddWithValue("@PlantID", DsDetails.Tables("Document").Rows(0).Item("PlantID"))
                                    .Parameters.AddWithValue("@ProductionOrderID", DsDetails.Tables("Document").Rows(0).Item("ProductionOrderID"))
                                    .Parameters.AddWithValue("@BomStageID", DsDetails.Tables("Document").Rows(0).Item("BomStageID"))
                                    .Parameters.AddWithValue("@ProductID", DsDetails.Tables("Product").Rows(i).Item("ItemID"))
                                    .Parameters.AddWithValue("@ProductArID", DsDetails.Tables("Product").Rows(i).Item("ARID"))
                                    .Parameters.AddWithValue("@RefDocID", DsDetails.Tables("Document").Rows(0).Item("RefDocID"))
                                    .ExecuteNonQuery()
                                End With
                            Next i


                        End If

                    End If


                End If
            End If

            ' Commit runs even when no branch matched, committing an empty transaction.
            traAdmin.Commit()

            UpdateData = strError
            traAdmin = Nothing

        Catch exError
            ' On any failure, every statement of this call is undone. The message assigned here
            ' never reaches the caller, because the exception is raised again further down.
            traAdmin.Rollback()
            UpdateData = exError.Message
            traAdmin = Nothing
        End Try

        If cnAdmin.State = ConnectionState.Open Then

            cnAdmin.Close()
        End If

        cnAdmin = Nothing
        dbAccessSys = Nothing

        ' Raised only after the connection is closed. The caller therefore sees an
        ' ApplicationException instead of a returned error string.
        If Not (exError Is Nothing) Then
            Throw New System.ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If


        exError = Nothing


    End Function

#End Region

End Class
#End Region
