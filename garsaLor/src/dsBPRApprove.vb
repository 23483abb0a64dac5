' Lists BPR production order products awaiting approval, checks that enough work-in-progress stock
' exists for them, and approves them. GetData supplies the candidate list. ValidateApprovalofBPR
' compares required against available StockWip quantities for a comma-separated ID list.
' ApproveBPR then marks those IDs approved, moves stock through UpdateWIPnStock inside one
' transaction, commits and mails an HTML summary. Every ID list is turned into SQL parameters by
' AddIdListParameters, and each public method opens its own connection, closes it if still open,
' and rethrows any failure as an ApplicationException.
Imports System.Collections.Generic
Imports System.Data.SqlClient

Partial Public Class dsBPRApprove

    Dim DsDetails As New DataSet
    Public Const constRejectStore As String = "C013FA8D-3FA9-11D6-B3AE-0050BA899FDD"
    Dim iRoundOffVal As Integer
    Dim RoundOffValue As Double
    Dim StrLot As String
    Dim bAssayCalcII As Boolean
    Dim bCalcFail As Boolean
    Dim dBalQty As Double
    Dim ObjMisc As New dsMiscelleanous

    ''' <summary>
    ''' Returns a DataSet with one table, ProductionProduct, holding BPR order products still in
    ''' 'New' status. Their production order must have an issue status other than 'New' and a
    ''' production status other than 'PrdnApp', match the location, and be dated on or before the
    ''' login date. IDs come back as varchar(50) strings, a constant 'N' YN column is added, and
    ''' rows are ordered newest document number first, then by SFG name.
    ''' </summary>
    Public Function GetData(ByVal tag As String, ByVal StrComID As String, ByVal StrLocId As String, ByVal dtLogindate As Date) As DataSet
        Dim strSql As String
        Dim objcon As SqlConnection
        Dim objDBA As DataBaseAccessSystem = New DataBaseAccessSystem
        objcon = objDBA.dbConnection()
        Dim objcmd As New SqlClient.SqlCommand
        Dim ObjMisc As dsMiscelleanous = New dsMiscelleanous
        Dim exErr As Exception
        Dim dsData As DataSet
        dsData = New DataSet
        Dim fa As New SqlDataAdapter
        exErr = Nothing
        Try

            strSql = "Select Cast(POP.PRoductionorderproductID as Varchar(50)) as ProductionorderproductID, Cast(POP.Productionorderid as Varchar(50)) as Productionorderid, Cast(PO.Documentid as Varchar(50)) as Documentid, Document.UserDocumentNumber as WorkOrderNO,Document.DocumentDate, "
            strSql = strSql & " Cast(PO.SemiProductID as Varchar(50)) as SemiProductID, SFG.Name as SFGNAME, PO.BatchNO, Cast(POP.ProductID as Varchar(50)) as ProductID, FG.Name as FGNAME, Cast(FGBOM.bomid as Varchar(50)) as bomid, FGBOM.Name as BOMNAME, POP.PlanQuantity,POP.Remarks, 'N' as YN "
            strSql = strSql & " from productionorder as PO inner join productionorderproduct as POP "
            strSql = strSql & " on PO.PRoductionorderid=POP.productionorderid inner join Document on Document.documentid=POP.documentid"
            strSql = strSql & " inner join Plant on PO.Plantid=plant.plantid inner join Product as SFG on SFG.PRoductid=PO.SemiproductID"
            strSql = strSql & " inner join Bom as sFGBOM on sFGBOM.BomID= PO.BomID inner join Product as FG on FG.productid=POP.PRoductID"
            strSql = strSql & " inner join Bom as FGBOM on FGBOM.BomID=POP.bomID "
            strSql = strSql & " Where  pop.sTATUS ='New'  AND PO.StatusIssue <> 'New' and PO.StatusProduction <> 'PrdnApp' and Document.Documenttype='BPR'"
            ' The login date is written into the SQL text as an MM/dd/yyyy literal, while the
            ' location goes in as a parameter; a Nothing location is sent as an empty string.
            strSql = strSql & " and document.LOCATIONID = @LocationID and document.documentdate<= '" & dtLogindate.ToString("MM/dd/yyyy") & "' Order By Document.DocumentNumber Desc, SFG.Name "
            With objcmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objcon
                .Parameters.AddWithValue("@LocationID", If(StrLocId, ""))
            End With
            ' SqlDataAdapter.Fill opens and closes the connection itself when it is not already
            ' open, so this works whether or not dbConnection returned it open.
            If IsNothing(objcmd.Connection) = False Then
                fa.SelectCommand = objcmd
                fa.Fill(dsData, "ProductionProduct")
            End If
            ' Assigning to the function name stores the result; clearing dsData afterwards only
            ' drops the local reference.
            GetData = dsData
            dsData = Nothing
            objcmd = Nothing
            fa = Nothing
        Catch ex As Exception
            objcmd = Nothing
            fa = Nothing
            exErr = ex
        End Try
        ' Runs on both the success and the error path, so the connection is closed before any
        ' error is rethrown.
        If objcon.State = ConnectionState.Open Then
            objcon.Close()
        End If
        objcon = Nothing
        objDBA = Nothing
        If exErr IsNot Nothing Then
            ' The new exception carries the original message plus TypeName(Me) and the name of the
            ' method that raised it. The original is not attached as InnerException, so its stack
            ' trace is not carried over.
            Throw New ApplicationException(exErr.Message & vbCrLf & TypeName(Me) & ":" & exErr.TargetSite.Name)
        End If
        exErr = Nothing
        Return GetData
    End Function
#Region "BPR Approval"
    ''' <summary>
    ''' Checks a comma-separated list of production order product IDs and returns a message instead
    ''' of a Boolean: 'Validated' when each document's available WIP covers its requirement,
    ''' otherwise text naming the problem. Both queries share one command object.
    ''' </summary>
    Public Function ValidateApprovalofBPR(ByVal StrProductionOrderProductID As String) As String
        Dim strSql, strAVLQTY As String
        Dim iReq, iAvl As Integer
        Dim objcon As SqlConnection
        Dim objDBA As DataBaseAccessSystem = New DataBaseAccessSystem
        objcon = objDBA.dbConnection()
        Dim objcmd As New SqlClient.SqlCommand
        Dim ObjMisc As dsMiscelleanous = New dsMiscelleanous
        Dim Retval As Boolean = False
        Dim exErr As Exception
        Dim StrMsg As String
        Dim dsData As DataSet
        exErr = Nothing
        dsData = New DataSet
        Dim fa As New SqlDataAdapter
        Try
            strAVLQTY = ""
            ' Required quantity per listed product is PackSize times PlanQuantity, e.g. pack size
            ' 10 and plan 5 give 50. A document with several listed products yields several rows.
            strSql = "Select  Document.UserdocumentNumber,(Productpack.PackSize* POP.PlanQuantity )  as ReqQty"
            strSql = strSql & " from Document inner join productionOrderproduct  as POP on Document.DocumentID=POP.DocumentID  inner join ProductionOrder as PO "
            strSql = strSql & " on POP.ProductionOrderID=PO.productionOrderID"
            strSql = strSql & " inner join Productpack on productpack.semiproductID=PO.SemiproductID and productpack.ProductID=POP.ProductID"
            objcmd.Parameters.Clear()
            strSql = strSql & " where POP.ProductionOrderProductID  in (" & AddIdListParameters(objcmd, StrProductionOrderProductID) & ")"

            With objcmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objcon
            End With
            If IsNothing(objcmd.Connection) = False Then
                fa.SelectCommand = objcmd
                fa.Fill(dsData, "ReqQty")
            End If

            ' Available quantity is the net InQuantity minus OutQuantity of StockWip for the
            ' order's semi product, over the stages of the order's BOM, grouped per document
            ' number.
            strSql = "Select  Document.UserdocumentNumber,Sum(SW.InQuantity-SW.OutQuantity)  as AvlQty"
            strSql = strSql & " from Document inner join productionOrderproduct  as POP on Document.DocumentID=POP.DocumentID  inner join ProductionOrder as PO "
            strSql = strSql & " on POP.ProductionOrderID=PO.productionOrderID"
            strSql = strSql & " inner join Stockwip  as SW on sw.ProductID= PO.SemiproductID AND sw.ProductionOrderid=PO.ProductionOrderID"
            strSql = strSql & " inner join Bomstage on bomstage.bomID=PO.BOMID and bomstage.bomstageID=sw.bomstageID"
            strSql = strSql & " inner join Productpack on productpack.semiproductID=PO.SemiproductID and productpack.ProductID=POP.ProductID"
            ' Clearing is required because AddIdListParameters numbers names from @ListID0 on
            ' every call; without it, the second call would add duplicate parameter names.
            objcmd.Parameters.Clear()
            strSql = strSql & " where POP.ProductionOrderProductID  in (" & AddIdListParameters(objcmd, StrProductionOrderProductID) & ")"
            strSql = strSql & " Group by Document.UserdocumentNumber"

            With objcmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objcon
            End With
            If IsNothing(objcmd.Connection) = False Then
                fa.SelectCommand = objcmd
                fa.Fill(dsData, "AVLQTY")
            End If

            ' Required rows are matched to availability rows by document number. With the example
            ' above, 40 available against 50 required records 'WO1 Available Qty is 40Required
            ' Quantity is 50'. Only the last shortfall found is kept, and a required row with no
            ' matching availability row is not reported.
            If dsData.Tables("ReqQty").Rows.Count <> 0 Then
                For iReq = 0 To dsData.Tables("ReqQty").Rows.Count - 1
                    If dsData.Tables("AVLQTY").Rows.Count <> 0 Then
                        For iAvl = 0 To dsData.Tables("AVLQTY").Rows.Count - 1
                            With dsData.Tables("ReqQty").Rows(iReq)
                                If .Item("UserdocumentNumber") = dsData.Tables("AvlQty").Rows(iAvl).Item("UserdocumentNumber") Then
                                    If dsData.Tables("AvlQty").Rows(iAvl).Item("AvlQty") < .Item("ReqQty") Then
                                        strAVLQTY = .Item("UserdocumentNumber") & " Available Qty is " & dsData.Tables("AvlQty").Rows(iAvl).Item("AvlQty").ToString & "Required Quantity is " & .Item("ReqQty").ToString & ""
                                    End If
                                End If
                            End With
                        Next iAvl
                    Else
                        ' An empty availability table means no StockWip row matched any listed
                        ' order; Exit Try jumps to the cleanup with this message.
                        StrMsg = "Please check the Production Decalatarion for  " & dsData.Tables("ReqQty").Rows(iReq).Item("UserdocumentNumber")
                        Exit Try
                    End If
                Next

            Else
                ' No required rows means none of the IDs joined to a document, a production order
                ' and a product pack.
                StrMsg = "Please check the Document and POP!!!"
                Exit Try
            End If

            If strAVLQTY = "" Then
                StrMsg = "Validated"
            Else
                StrMsg = "Please check the StockWIP of " & strAVLQTY
            End If
        Catch ex As Exception
            ' The message is set here, but exErr is rethrown below, so the caller receives an
            ' exception instead of this text.
            StrMsg = ex.Message
            exErr = ex
        End Try

        If objcon.State = ConnectionState.Open Then
            objcon.Close()
        End If
        objcon = Nothing
        objDBA = Nothing
        If exErr IsNot Nothing Then
            Throw New ApplicationException(exErr.Message & vbCrLf & TypeName(Me) & ":" & exErr.TargetSite.Name)
        End If
        exErr = Nothing
        Return StrMsg
    End Function

    ''' <summary>
    ''' Approves the listed IDs in StrFilter, which uses the same format as in validation, inside
    ''' one ReadCommitted transaction: first the status update, then the WIP stock movement, then
    ''' the commit. DsDetails must hold a BPRApprove table with WorkOrderNO, SFGNAME, FGNAME,
    ''' BatchNo and PlanQuantity columns, and it only feeds the mail body. Returns a success text,
    ''' or rolls back and rethrows.
    ''' </summary>
    Public Function ApproveBPR(ByVal DsDetails As DataSet, ByVal dtLoginDate As Date, ByVal StrFilter As String, ByVal strEmailID As String, ByRef Errmsg As String) As String
        Dim strSql, strEmailBody, StrSubject As String
        Dim i As Integer
        Dim objcon As SqlConnection
        Dim objDBA As DataBaseAccessSystem = New DataBaseAccessSystem
        objcon = objDBA.dbConnection()
        Dim objcmd As New SqlClient.SqlCommand
        Dim ObjMisc As dsMiscelleanous = New dsMiscelleanous
        Dim Retval As Boolean = False
        ' BeginTransaction needs an open connection, so this relies on dbConnection handing one
        ' back already open. Each command below must carry this transaction.
        Dim trnApprove As SqlClient.SqlTransaction = objcon.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim exErr As Exception
        exErr = Nothing
        Try

            ' The IDs are bound as @ListID parameters, so the update touches exactly the entries
            ' parsed by AddIdListParameters.
            strSql = "Update ProductionOrderproduct set Status='Approved' where Productionorderproductid in (" & AddIdListParameters(objcmd, StrFilter) & ")"

            With objcmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objcon
                .Transaction = trnApprove
                .ExecuteNonQuery()
            End With

            ' Uses the same connection and transaction, so an exception there rolls back the
            ' status update too. A stock shortage there writes nothing and raises no error, so the
            ' status change still commits.
            UpdateWIPnStock(StrFilter, objcon, trnApprove)

            StrSubject = "BPR APPROVAL"
            '-----Formated Mail Body---
            strEmailBody = "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> " _
                        & "<tr><th style='border-bottom:1px solid #000000' align='center' colspan='4'>CONTOSO LIFE SCIENCES</th></tr> " _
                                                & "<tr><th style='border-bottom:1px solid #000000' colspan='4' align = 'center'> BPR DETAILS </th></tr>"

            strEmailBody = strEmailBody & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Work Order No </th>" _
                      & "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>SFG Name</th><th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>FG NAME </th>" _
                      & "<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch No </th>" _
                      & "<th style='border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Plan Quantity</th> </tr>"
            ' Adds one HTML table row per line in BPRApprove; if that table is empty, the mail
            ' holds only its header rows.
            With DsDetails
                If .Tables("BPRApprove").Rows.Count > 0 Then
                    For i = 0 To .Tables("BPRApprove").Rows.Count - 1
                        With .Tables("BPRApprove").Rows(i)
                            strEmailBody = strEmailBody & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("WorkOrderNO").ToString & "</td>"
                            strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("SFGNAME").ToString & "</td>"
                            strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("FGNAME").ToString & "</td> "
                            strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("BatchNo").ToString & "</td> "
                            strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("PlanQuantity").ToString & "</td> </tr>"""
                        End With
                    Next
                End If
            End With
            ' The commit comes before the mail, so the approval and the stock rows are stored
            ' before EmailToEmployee is called. Errmsg is handed on to that call by reference.
            trnApprove.Commit()
            EmailToEmployee(strEmailBody, strEmailID, StrSubject, objcon, Errmsg)
            ApproveBPR = "BPR Approve Sucessfully"
        Catch ex As Exception
            trnApprove.Rollback()
            ApproveBPR = ex.Message
            exErr = ex
        End Try
        If objcon.State = ConnectionState.Open Then
            objcon.Close()
        End If
        objcon = Nothing
        objDBA = Nothing
        If exErr IsNot Nothing Then
            Throw New ApplicationException(exErr.Message & vbCrLf & TypeName(Me) & ":" & exErr.TargetSite.Name)
        End If
        exErr = Nothing
    End Function

    ''' <summary>
    ''' Moves the required quantity of semi product out of the last stage of each production order
    ''' and into the stages of the finished product's BOM, writing paired StockWip rows. It works
    ''' only within the caller's connection and transaction, and writes nothing unless every row has
    ''' enough stock.
    ''' </summary>
    Private Sub UpdateWIPnStock(ByVal strProdOrderproductID As String, ByVal ObjConn As SqlClient.SqlConnection, ByVal SqlTrans As SqlClient.SqlTransaction)
        Dim exErr As Exception
        Dim OK As Boolean
        Dim dtExpiry As Date
        Dim data As New DataSet
        Dim count As Integer
        Dim strSql As String
        Dim objcmd As New SqlCommand
        Dim fa As New SqlDataAdapter
        exErr = Nothing
        OK = True
        Try

            ' The subquery finds each BOM's highest StageOrder, which restricts SW to the order's
            ' last stage. The second BomStage join lists each stage of POP's own BOM. The result
            ' has one row per such stage and ProductArID, each carrying the full required quantity
            ' and that ProductArID's net stock.
            strSql = "Select Document.DocumentID,POP.productionOrderID,PO.PlantID,BomStage.bomstageID,(POP.PlanQuantity*Productpack.packSize) as Reqty, "
            strSql = strSql & " SW.ProductID, sw.ProductarID,PO.DocumentID as PODocID,SW.bomstageID as PObomsatgeID , Sum(Inquantity)-Sum(OutQuantity) as AvlQty"
            strSql = strSql & " from Document inner join productionOrderproduct  as POP on Document.DocumentID=POP.DocumentID  inner join ProductionOrder as PO "
            strSql = strSql & " on POP.ProductionOrderID=PO.productionOrderID "
            strSql = strSql & " inner join (Select BomID , MAX(StageOrder) as maxorder from BomStage group by BomID)tmp on tmp.BomID=PO.BomID"
            strSql = strSql & " inner join BomStage as Stage on PO.BomID=Stage.BomID  and tmp.maxorder=Stage.StageOrder"
            strSql = strSql & " inner join Stockwip  as SW on sw.ProductID= PO.SemiproductID AND sw.ProductionOrderid=PO.ProductionOrderID and Stage.BomStageID=sw.BomStageID"
            strSql = strSql & " inner join BomStage on BomStage.BomID=pOP.BomId "
            strSql = strSql & " inner join Productpack on productpack.semiproductID=PO.SemiproductID and productpack.ProductID=POP.ProductID"
            strSql = strSql & " where POP.ProductionOrderProductID  in (" & AddIdListParameters(objcmd, strProdOrderproductID) & ") "
            strSql = strSql & " Group by Document.DocumentID,POP.productionOrderID,PO.PlantID,BomStage.bomstageID,(POP.PlanQuantity*Productpack.packSize), SW.ProductID, sw.ProductarID,PO.DocumentID,SW.bomstageID "
            With objcmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = SqlTrans
                .Connection = ObjConn
            End With
            If IsNothing(objcmd.Connection) = False Then
                fa.SelectCommand = objcmd
                fa.Fill(data, "Data")
            End If

            ' Tables("data") finds the table filled as "Data" because DataSet table lookup falls
            ' back to a case-insensitive match. Any single row with AvlQty below Reqty, e.g. 40
            ' against 50, blocks all inserts.
            For count = 0 To data.Tables("data").Rows.Count - 1
                With data.Tables("Data").Rows(count)
                    If .Item("AVLQTY") < .Item("REQTY") Then
                        OK = False
                    End If
                End With
            Next

            ' Worked case: plan 5, pack size 10, net stock 60 at the last stage. Reqty is 50, so
            ' an 'I' row with InQuantity 50 is booked to the BPR document at the product BOM
            ' stage. An out row of 50 is booked to the order's document at the last stage, leaving
            ' 10 there.
            If data.Tables("Data").Rows.Count > 0 And OK = True Then
                For count = 0 To data.Tables("Data").Rows.Count - 1
                    With data.Tables("Data").Rows(count)
                        strSql = " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID], [ProductionOrderID],"
                        strSql = strSql & " [BomStageID], [ProductID], [ProductArID], [Source], [InQuantity], [OutQuantity], [Status], RefDocID)"
                        strSql = strSql & "  Values (NewID(),@DocumentID,@PlantID,"
                        strSql = strSql & "@ProductionOrderID,@BomStageID,@ProductID,"

                        ' A DBNull ProductArID is written as a literal NULL; the @ProductArID
                        ' parameter is still added below but is not referenced by the text.
                        If IsDBNull(.Item("ProductArID")) = False Then
                            strSql = strSql & " @ProductArID,"
                        Else
                            strSql = strSql & " NULL,"
                        End If
                        strSql = strSql & " 'I',@Quantity,0,'Updated',@RefDocID)"

                        ' Clearing also removes the @ListID parameters left from the select, since
                        ' the same command object is reused.
                        objcmd.Parameters.Clear()
                        objcmd.Parameters.AddWithValue("@DocumentID", .Item("DocumentID"))
                        objcmd.Parameters.AddWithValue("@PlantID", .Item("PlantID"))
                        objcmd.Parameters.AddWithValue("@ProductionOrderID", .Item("ProductionOrderID"))
                        objcmd.Parameters.AddWithValue("@BomStageID", .Item("BomStageID"))
                        objcmd.Parameters.AddWithValue("@ProductID", .Item("ProductID"))
                        objcmd.Parameters.AddWithValue("@ProductArID", .Item("ProductArID"))
                        objcmd.Parameters.AddWithValue("@Quantity", .Item("ReqTy"))
                        objcmd.Parameters.AddWithValue("@RefDocID", .Item("DocumentID"))
                    End With
                    With objcmd
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = ObjConn
                        .Transaction = SqlTrans
                        .ExecuteNonQuery()
                    End With

                    ' Second row of the pair: the same quantity as OutQuantity, booked to the
                    ' production order's document and its last stage, with RefDocID still pointing
                    ' at the BPR document.
                    With data.Tables("Data").Rows(count)
                        strSql = " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID], [ProductionOrderID],"
                        strSql = strSql & " [BomStageID], [ProductID], [ProductArID], [Source], [InQuantity], [OutQuantity], [Status],RefDocID)"
                        strSql = strSql & "  Values (NewID(),@DocumentID,@PlantID,"
                        strSql = strSql & "@ProductionOrderID,@BomStageID,@ProductID,"
                        If IsDBNull(.Item("ProductArID")) = False Then
                            strSql = strSql & " @ProductArID,"
                        Else
                            strSql = strSql & " NULL,"
                        End If
                        strSql = strSql & " 'I',0,@Quantity,'Updated',@RefDocID)"

                        objcmd.Parameters.Clear()
                        objcmd.Parameters.AddWithValue("@DocumentID", .Item("PODocID"))
                        objcmd.Parameters.AddWithValue("@PlantID", .Item("PlantID"))
                        objcmd.Parameters.AddWithValue("@ProductionOrderID", .Item("ProductionOrderID"))
                        objcmd.Parameters.AddWithValue("@BomStageID", .Item("PObomsatgeID"))
                        objcmd.Parameters.AddWithValue("@ProductID", .Item("ProductID"))
                        objcmd.Parameters.AddWithValue("@ProductArID", .Item("ProductArID"))
                        objcmd.Parameters.AddWithValue("@Quantity", .Item("ReqTy"))
                        objcmd.Parameters.AddWithValue("@RefDocID", .Item("DocumentID"))
                    End With
                    With objcmd
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = ObjConn
                        .Transaction = SqlTrans
                        .ExecuteNonQuery()
                    End With
                Next
            End If
        Catch ex As Exception
            ' Wrapped and rethrown below, so the catch in ApproveBPR rolls back the whole
            ' transaction.
            exErr = ex
        End Try
        If exErr IsNot Nothing Then
            Throw New ApplicationException(exErr.Message & vbCrLf & TypeName(Me) & ":" & exErr.TargetSite.Name)
        End If
        exErr = Nothing
    End Sub

    ''' <summary>
    ''' Returns an expiry date for a production order. With recovery added, it is the earliest
    ''' expiry among the order's PRR recovery records; otherwise it is the current server time plus
    ''' the semi product's shelf life in months. A NULL result leaves the Date default, midnight of
    ''' 1 January in year 1.
    ''' </summary>
    Private Function GetExpiry(ByVal isRecoveryAdded As Boolean, ByVal sProductionOrderId As String, ByVal ObjConn As SqlClient.SqlConnection, ByVal SqlTrans As SqlClient.SqlTransaction) As DateTime
        Dim strSQL As String
        Dim exErr As Exception
        Dim objCmd As New SqlCommand
        Dim objReader As SqlDataReader = Nothing
        Dim dtExpiryDate As Date
        exErr = Nothing
        Try
            If isRecoveryAdded = True Then
                strSQL = " SELECT MIN(ProductionRecoveryData.ExpiryDate) AS ExpiryDate"
                strSQL = strSQL & " FROM ProductionDocument INNER JOIN"
                strSQL = strSQL & " Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
                strSQL = strSQL & " ProductionRecoveryData ON Document.DocumentID = ProductionRecoveryData.DocumentID INNER JOIN"
                strSQL = strSQL & " ProductionOrder ON ProductionRecoveryData.ProductionOrderId = ProductionOrder.ProductionOrderID"
                strSQL = strSQL & " WHERE(Document.DocumentType = 'PRR')and (ProductionDocument.ProductionOrderID = @ProductionOrderID)"
            Else
                strSQL = " SELECT DATEADD(Month,Product.ShelfLifeInMonths, GetDate()) as ExpiryDate"
                strSQL = strSQL & " FROM ProductionOrder INNER JOIN"
                strSQL = strSQL & " Product ON ProductionOrder.SemiProductID = Product.ProductID"
                strSQL = strSQL & " WHERE (ProductionOrderID = @ProductionOrderID)"
            End If

            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = SqlTrans
                .Connection = ObjConn
                .Parameters.AddWithValue("@ProductionOrderID", If(sProductionOrderId, ""))
            End With
            If IsNothing(objCmd.Connection) = False Then objReader = objCmd.ExecuteReader()
            ' If several rows come back, the last non-null date wins; a null stops reading and
            ' returns whatever was read up to that point.
            While objReader.Read
                If IsDBNull(objReader.Item("ExpiryDate")) = False Then
                    dtExpiryDate = objReader.Item("ExpiryDate")
                Else
                    objReader.Close()
                    objReader = Nothing
                    Exit Try
                End If
            End While
            objReader.Close()
            objReader = Nothing
        Catch ex As Exception
            objReader.Close()
            objReader = Nothing
            exErr = ex
        End Try
        If exErr IsNot Nothing Then
            Throw New ApplicationException(exErr.Message & vbCrLf & TypeName(Me) & ":" & exErr.TargetSite.Name)
        End If
        exErr = Nothing
        Return dtExpiryDate
    End Function

    Private Function AddIdListParameters(ByVal cmd As SqlCommand, ByVal strIdList As String) As String
        Dim names As New List(Of String)
        For Each item As String In If(strIdList, "").Split(","c)
            Dim value As String = item.Trim()
            ' Requiring a length of at least 2 keeps a lone quote from reaching Substring with a
            ' negative length; e.g. 'a''b' becomes a'b.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            If value.Length = 0 Then Continue For
            ' Names are numbered from the count of added entries, so skipped blanks leave no gaps,
            ' and numbering restarts at @ListID0 on every call.
            Dim name As String = "@ListID" & names.Count.ToString()
            cmd.Parameters.AddWithValue(name, value)
            names.Add(name)
        Next
        Return String.Join(",", names)
    End Function

#End Region

End Class
