' Loads goods-receipt lines that are in sampling and need no AR, along with their QC parameters
' and the store, reason and product-type lists, and then saves the user's approval decisions.
' InsertData walks the selected grid rows inside one transaction. For each row it works out a
' landed cost by GRN type and updates ProductAR, Stock and StockPurchase. It then calls
' UpdateSampleQty, UpdateRejectionQty or UpdatePotencyMismatch to create follow-on documents with
' their stock movements, and finally writes QC values and rate-file rows. These helpers receive
' the caller's connection and transaction, so their writes commit or roll back with the approval.
' Every method that catches an error rethrows it as an ApplicationException whose message adds the
' class name and the name of the method that failed.
Imports System.Data.SqlClient
Public Class dsGRNApproval
    ''' <summary>
    ''' Shared helper instance. Every method here uses it to get new row IDs and document numbers,
    ''' always passing the open connection and transaction so the numbering happens inside the same
    ''' unit of work.
    ''' </summary>
    Dim mobjCommon As New dsMiscelleanous
    Dim Seperator As String = "^"

    ''' <summary>
    ''' Purpose   : Gets the sampled GRN items that do not need an AR, with their QC parameters
    ''' Output    : DataSet with tables GrnData and QcParameter
    ''' Called by : GrnApp.vb
    ''' </summary>
    Public Function GetSampledItems(ByVal LocationID As String _
        , ByVal dtLoginDate As Date, ByVal strProductTypeID As String, _
        ByVal strGrnNo As String, ByVal dtGrnDate As DateTime) As DataSet

        ' Opens its own connection and runs two SELECTs on one command object. Their results
        ' become the GrnData and QcParameter tables of a single DataSet, which InsertData later
        ' receives back as the grid data.
        Dim oCmd As New SqlClient.SqlCommand
        Dim strQuery As String
        Dim oDataAdapter As New SqlClient.SqlDataAdapter
        Dim oDB As New DataBaseAccessSystem
        Dim oConn As SqlClient.SqlConnection = oDB.dbConnection()
        Dim ds As New DataSet
        Dim MyException As Exception = Nothing

        Try
            ' The parameters are added once and reused by both queries, because the command object
            ' and its parameter list are shared. A Nothing argument is sent as an empty string,
            ' and an empty product type or GRN number simply leaves that parameter unreferenced.
            oCmd.Parameters.AddWithValue("@LocationID", If(LocationID, ""))
            oCmd.Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
            oCmd.Parameters.AddWithValue("@GrnNo", If(strGrnNo, ""))

            ' Every ID column is cast to varchar(50), so the caller receives GUIDs as plain
            ' strings. InsertData compares and re-sends them as text, for example matching
            ' QcParameter.ProductARID against the grid's ARID.
            strQuery = "SELECT productar.BatchNo,cast(Document.DocumentID as varchar(50)) as DocumentID, "
            strQuery += " Document.UserDocumentNumber AS GRNNo, Document.DocumentDate AS GRNDate, "
            strQuery += " Document.DocumentType,cast(GRNData.GRNDefinationID as varchar(50)) as GRNDefinationID,"
            strQuery += " cast(GRNDefination.GRNtypeID as varchar(50)) as GRNtypeID,ProductAr.ArNumber,"
            strQuery += " cast(ProductAr.ProductArID as varchar(50)) AS ARID, Product.Code AS PRodCode, "
            strQuery += " Product.Name AS ProdName,cast(Product.ProductID as varchar(50)) AS ProdID, "
            strQuery += " SecUom.Name AS SecUomName,"
            strQuery += " StoreUom.Name AS UOMName,cast(GRNDefination.InvCntlAccountID as varchar(50)) as InvCntlAccountID,"
            strQuery += " cast(StockPurchase.PurchaseOrderID as varchar(50)) as PurchaseOrderID, "
            strQuery += " StockPurchase.SecReceivedQty , "
            strQuery += " StockPurchase.ReceivedQty as ReceivedQty, cast(Stock.ReasonID as varchar(50)) as ReasonID,"
            strQuery += " cast(Stock.StoreID as varchar(50)) as StoreID, Code_1.Name AS PharmaGroup, "
            strQuery += " cast(Stock.StandardID as varchar(50)) AS PharmaGroupID, "
            strQuery += " cast(Stock.StockID as varchar(50)) as StockID, "
            strQuery += " IsNull(StockPurchase.SecSamplingQty, 0) as SecSamplingQty,StockPurchase.Potency,"
            ' The effective sampling quantity is the first sampling plus any resampling, each
            ' treated as 0 when NULL. For example, SamplingQty 5 and ReSamplingQty NULL give 5.
            strQuery += " IsNull(ProductAr.SamplingQty, 0) + IsNull(ProductAr.ReSamplingQty, 0) as SamplingQty, ProductAr.LandedRate, isnull(StockPurchase.Seq,'')"
            strQuery += " ,IsNull(StockPurchase.CenvatRate,0) as CenvatRate,grndata.iscenvattaken,GrnDefination.isCenvatReq"
            strQuery += " FROM ProductAr INNER JOIN Stock ON ProductAr.ProductArID = Stock.ProductArID "
            strQuery += " INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID "
            strQuery += " INNER JOIN"
            strQuery += " GRNData ON Stock.DocumentID = GRNData.DocumentID "
            strQuery += " INNER JOIN Document ON GRNData.DocumentID = Document.DocumentID "
            strQuery += " INNER JOIN Product ON ProductAr.ProductID = Product.ProductID "
            ' Productmaterial is outer-joined, but the WHERE clause then requires isArRequired=0.
            ' A product with no Productmaterial row has NULL there, so it is excluded just as if
            ' the join were inner.
            strQuery += " Left Outer join Productmaterial on ProductMaterial.ProductID=Product.ProductID "
            strQuery += " LEFT OUTER JOIN "
            strQuery += " Code StoreUom ON Product.StoreUom = StoreUom.CodeID "
            strQuery += " LEFT OUTER JOIN  Code Code_1 ON ProductAr.StandardID = Code_1.CodeID INNER JOIN"
            strQuery += " GrnDefination ON GRNData.GRNDefinationID = GrnDefination.GrnDefinationID "
            strQuery += " Left Join Code SecUom on SecUom.CODEID = Product.SecUnitID"
            strQuery += " WHERE "
            strQuery += " (Document.LocationID= @LocationID) and "
            ' Only GRN documents dated on or before the login date are listed. The date is written
            ' into the SQL as an MM/dd/yyyy literal rather than sent as a parameter.
            strQuery &= " document.documentdate<= '" & dtLoginDate.ToString("MM/dd/yyyy") & "' and "
            strQuery += " (StockPurchase.Status = 'Sampling') and  Productmaterial.isArRequired=0 "
            ' Optional filters: each clause is appended only when its input is non-empty, so a
            ' blank product type or GRN number widens the result to all of them.
            If strProductTypeID <> "" Then
                strQuery &= " and Product.productTypeID =@ProductTypeID  "
            End If
            If strGrnNo <> "" Then
                strQuery += " and Document.UserDocumentNumber = @GrnNo "
            End If
            ' gConstMinimumDate is the "no date chosen" marker. Any other value restricts the list
            ' to GRNs dated exactly that day.
            If dtGrnDate <> gConstMinimumDate Then
                strQuery += " and Document.documentdate = '" & dtGrnDate.ToString("MM/dd/yyyy") & "' "
            End If
            ' The newest document numbers come first. Within one GRN, lines follow the
            ' StockPurchase sequence, which keeps each pack in its received order.
            strQuery += " order by Document.DocumentNumber DESC, StockPurchase.Seq "
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = oConn
            End With
            ' Fill opens the connection if it is closed and closes it again afterwards. The
            ' explicit close after the Try therefore only matters when the connection was already
            ' open.
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapter.SelectCommand = oCmd
                oDataAdapter.Fill(ds, "GrnData")
            End If

            ' The second result set lists the configured QC parameters for each stock line in
            ' sampling. ApprovedValue and Percentage come back as typed NULL decimals, so the
            ' table has empty columns for them; InsertData later reads these columns and stores
            ' them in ProductArQCParameterValue.
            strQuery = "select cast(Stock.StockID as Varchar(50)) as StockID,Cast(Stock.ProductArID as varchar(50)) as ProductARID, Cast(ProductQCParameter.ParameterID as varchar(50)) as ParameterID,"
            strQuery &= " Cast(ProductQCParameter.ProductID as varchar(50)) as ProductID,Parameter.Code as ParameterCode, "
            strQuery &= " Parameter.Name as ParameterName,ProductQCParameter.Basevalue, cast(NULL as Decimal(18,4)) AS ApprovedValue , CAST(NULl as Decimal(18,4)) as Percentage  from Document inner join stock on stock.DocumentID=Document.DocumentID"
            strQuery &= " inner join ProductQCParameter on stock.ProductID=ProductQCParameter.ProductID"
            strQuery &= " inner join Product on Product.ProductID=ProductQCParameter.ProductID"
            strQuery &= " inner join Parameter on ProductQCParameter.ParameterID=parameter.parameterID"
            strQuery += " WHERE "
            strQuery += " (Document.LocationID= @LocationID) and "
            strQuery &= " document.documentdate<= '" & dtLoginDate.ToString("MM/dd/yyyy") & "' and "
            ' This set is filtered on Stock.Status and has no isArRequired condition, so it is not
            ' guaranteed to match GrnData row for row. InsertData pairs the two tables only
            ' through ProductARID.
            strQuery += " (Stock.Status = 'Sampling')  "
            If strProductTypeID <> "" Then
                strQuery &= " and Product.productTypeID =@ProductTypeID  "
            End If
            If strGrnNo <> "" Then
                strQuery += " and Document.UserDocumentNumber = @GrnNo "
            End If
            If dtGrnDate <> gConstMinimumDate Then
                strQuery += " and Document.documentdate = '" & dtGrnDate.ToString("MM/dd/yyyy") & "' "
            End If
            ' The same ordering by descending document number keeps parameter rows grouped roughly
            ' like the GRN rows above them.
            strQuery += " order by Document.DocumentNumber DESC"
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = oConn
            End With
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapter.SelectCommand = oCmd
                oDataAdapter.Fill(ds, "QcParameter")
            End If

            ' The return value is assigned before the local is cleared. Setting ds to Nothing only
            ' drops the local reference, not the DataSet handed back.
            GetSampledItems = ds
            ds = Nothing
            oCmd = Nothing
            oDataAdapter = Nothing
        Catch ex As Exception
            ds = Nothing
            oCmd = Nothing
            oDataAdapter = Nothing
            MyException = ex
        End Try
        If oConn.State = ConnectionState.Open Then oConn.Close()
        oConn = Nothing
        oDB = Nothing

        If Not (MyException Is Nothing) Then
            ' The caller receives only the message text, a line break, and "dsGRNApproval:"
            ' followed by the failing method's name, for example the message of a SqlException
            ' followed by that suffix. The original exception is not attached as the inner
            ' exception.
            Throw New ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        End If
        MyException = Nothing
    End Function

    ''' <summary>
    ''' Purpose : Fills the store, reason and product type combos
    ''' </summary>
    Public Function FillCombos(ByVal LocationID As String) As DataSet
        ' Fills three lookup tables on one command and one connection: StoreData, ReasonData and
        ' producttype. Callers locate each table by these names.
        Dim oCmd As New SqlClient.SqlCommand
        Dim oDataAdapter As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim oDB As New DataBaseAccessSystem
        Dim oConn As SqlClient.SqlConnection = oDB.dbConnection()
        Dim MyException As Exception = Nothing
        Dim strQuery As String

        Try
            oCmd.Parameters.AddWithValue("@LocationID", If(LocationID, ""))
            ' Stores are limited to the given location and to one fixed store type, and sorted by
            ' name. UpdateRejectionQty uses the same type filter when it needs a default reject
            ' store.
            strQuery = "SELECT  cast(StoreID as varchar(50)) as StoreID,Name From Store where type='C013FA8D-3FA9-11D6-B3AE-0050BA899FDD' and"
            strQuery = strQuery & " LocationID = @LocationID Order by Name "
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = oConn
            End With
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapter.SelectCommand = oCmd
                oDataAdapter.Fill(ds, "StoreData")
            End If
            strQuery = ""
            ' Reason codes are global rather than per location. The @LocationID parameter stays on
            ' the command, but this query does not reference it.
            strQuery = "SELECT  cast(codeID as varchar(50)) as codeID,Name From Code where CodeTypeID= '{C013FA3B-3FA9-11D6-B3AE-0050BA899FDD}' order by [Name]"

            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = oConn
            End With
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapter.SelectCommand = oCmd
                oDataAdapter.Fill(ds, "ReasonData")
            End If

            ' Product types are listed with no filter, in name order.
            strQuery = "select cast(producttypeid as varchar(50)) as producttypeid,name from producttype order by name"
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = oConn
            End With

            If Not IsNothing(oCmd.Connection) Then
                oDataAdapter.SelectCommand = oCmd
                oDataAdapter.Fill(ds, "producttype")
            End If

            FillCombos = ds
            ds = Nothing
            oCmd = Nothing
            oDataAdapter = Nothing
        Catch ex As Exception
            ds = Nothing
            oCmd = Nothing
            oDataAdapter = Nothing
            MyException = ex

        End Try

        If oConn.State = ConnectionState.Open Then oConn.Close()
        oConn = Nothing
        oDB = Nothing

        If Not (MyException Is Nothing) Then
            Throw New ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        End If
        MyException = Nothing

    End Function


    ''' <summary>
    ''' Purpose   : Getting sampling quantity
    ''' Output    : Double
    ''' Called by : grn.vb
    ''' </summary>
    ''' <param name="tProdArId"></param>
    Public Function GetSamplingQty(ByVal tProdArId As String) As Double
        ' Returns the first-sampling quantity of a single AR from its own connection.
        ' ReSamplingQty is not added here, unlike in GetSampledItems.
        Dim cmdSamplingQty As New SqlClient.SqlCommand
        Dim sqda As New SqlClient.SqlDataAdapter
        Dim objDB As New DataBaseAccessSystem
        Dim dsSamplingQty As New DataSet
        Dim sqlConn As SqlClient.SqlConnection
        Dim strSQLQuery As String
        Dim MyException As Exception = Nothing

        sqlConn = objDB.dbConnection()
        Try
            strSQLQuery = "Select ProductAr.SamplingQty from ProductAr where ProductAr.ProductArID = @ProductArID"
            ' A Nothing id is sent as an empty string, which matches no ProductAr row and so
            ' yields 0.
            cmdSamplingQty.Parameters.AddWithValue("@ProductArID", If(tProdArId, ""))
            With cmdSamplingQty
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = sqlConn
            End With
            If Not IsNothing(cmdSamplingQty.Connection) Then
                sqda.SelectCommand = cmdSamplingQty
                sqda.Fill(dsSamplingQty)
            End If
            ' No matching row gives 0. A row whose SamplingQty is NULL makes CDbl fail on DBNull,
            ' and that failure surfaces as the wrapped ApplicationException.
            If (dsSamplingQty.Tables(0).DefaultView.Count > 0) Then
                GetSamplingQty = CDbl(dsSamplingQty.Tables(0).DefaultView(0).Item("SamplingQty"))
            Else
                GetSamplingQty = 0
            End If
            dsSamplingQty = Nothing
            cmdSamplingQty = Nothing
            sqda = Nothing
        Catch ex As Exception
            dsSamplingQty = Nothing
            cmdSamplingQty = Nothing
            sqda = Nothing
            MyException = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDB = Nothing

        If Not (MyException Is Nothing) Then
            Throw New ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        End If
        MyException = Nothing
    End Function

    ''' <summary>
    ''' Purpose   : Saving the approval of the selected GRN items
    ''' Output    : True for success
    ''' Called by : grn.vb
    ''' </summary>
    ''' <param name="FlexgridData"></param>
    Public Function InsertData(ByVal FlexGridData As DataSet, ByVal dtLoginDate As DateTime, ByVal UserName As String, ByVal LocCode As String, ByVal CompanyID As String, ByVal FinancialYearID As String, ByVal LobID As String, ByVal LocationID As String, ByVal CompanyCurrencyID As String, ByVal madoQAParamsSchema As DataSet, ByVal HOFLocationID As String, ByVal gstrUserID As String, ByVal FinancialYear As Integer) As Boolean
        ' Saves every grid row marked IsSelect = "Y" in one transaction. For each row it records
        ' tracking, computes the landed cost, updates the AR, stock and purchase rows, and creates
        ' any sampling, rejection or potency document. It then stores QC values, and for PO-based
        ' rows it writes rate-file details and an optional FA posting.
        Dim iLoop As Integer
        Dim dblApprovedQty, dblCenvatRate As Double
        Dim stGRNStatus As String
        Dim dblNewPotency, dblOldPotency, dblSecReceivedQty, dblReceivedQty As Double
        Dim dblSampledQty As Double
        Dim dblTotalLandedCost As Double
        Dim dblTempAddLandedCost As Double
        Dim mdoGRN As New dsGRN
        Dim strNewID As String
        Dim qcDS As New DataSet
        Dim mobjDataBaseAccessSystem As New DataBaseAccessSystem
        Dim mobjMiscellaneous As New dsMiscelleanous
        Dim strQuery As String
        Dim oCmd As New SqlClient.SqlCommand
        Dim oDataAdapter As New SqlClient.SqlDataAdapter
        Dim oConn As SqlClient.SqlConnection = mobjDataBaseAccessSystem.dbConnection
        ' BeginTransaction is called straight away, so dbConnection must hand back an already open
        ' connection. A single transaction covers all rows, so a failure on any row undoes the
        ' rows already processed.
        Dim sqlTrans As SqlClient.SqlTransaction = oConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim MyException As Exception = Nothing

        Try
            strQuery = ""
            ' One command object is reused for every statement. Each step therefore sets its own
            ' text and clears the parameters before adding new ones, or a stale name such as
            ' @StockID would clash.
            With oCmd
                .Connection = oConn
                .Transaction = sqlTrans
            End With
            ' Table 0 is the grid. Rows whose IsSelect is anything other than "Y" are skipped
            ' entirely.
            For iLoop = 0 To FlexGridData.Tables(0).Rows.Count - 1
                strQuery = ""
                If FlexGridData.Tables(0).Rows(iLoop).Item("IsSelect") = "Y" Then
                    ' Val parses the leading numeric part of the cell text. For example, "12.5"
                    ' gives 12.5 and an empty string gives 0, so blank quantities count as zero in
                    ' every comparison below.
                    dblApprovedQty = Val(FlexGridData.Tables(0).Rows(iLoop).Item("ApprovedQty"))
                    dblReceivedQty = Val(FlexGridData.Tables(0).Rows(iLoop).Item("ReceivedQty"))
                    dblSecReceivedQty = Val(FlexGridData.Tables(0).Rows(iLoop).Item("SecReceivedQty"))
                    dblSampledQty = Val(FlexGridData.Tables(0).Rows(iLoop).Item("SamplingQty"))
                    dblNewPotency = Val(FlexGridData.Tables(0).Rows(iLoop).Item("NewPotency"))
                    dblOldPotency = Val(FlexGridData.Tables(0).Rows(iLoop).Item("OldPotency"))
                    dblCenvatRate = Val(FlexGridData.Tables(0).Rows(iLoop).Item("CenvatRate"))
                    strQuery = ""
                    ' The additional cost is reset for each row, so only a packing GRN row ever
                    ' adds it.
                    dblTempAddLandedCost = 0
                    ' Tracking for the GRN document is written through oCmd, which already carries
                    ' this connection and transaction.
                    UpdateDocumentTracking(FlexGridData.Tables(0).Rows(iLoop).Item("DocumentID"), "Approved", dtLoginDate, gstrUserID, oCmd)
                    ' The landed cost is chosen by GRN type. A supplier GRN uses the item, PO and
                    ' AR. A stock-transfer-in uses the AR only. A packing GRN uses the AR cost
                    ' plus the additional-material cost, for example 100 + 15 = 115.
                    Select Case FlexGridData.Tables(0).Rows(iLoop).Item("GRNTypeID")
                        Case constSuppGRN ' for goods grn
                            dblTotalLandedCost = GetTotalLandedCostGRNApp(oConn, sqlTrans, _
                            FlexGridData.Tables(0).Rows(iLoop).Item("ItemID"), FlexGridData.Tables(0).Rows(iLoop).Item("PoID"), 0, FlexGridData.Tables(0).Rows(iLoop).Item("ARID"))
                        Case constSTMIn, constSTMIn_WCR ' for stms
                            dblTotalLandedCost = GetTotalLandedCostForSTMS(oCmd, FlexGridData.Tables(0).Rows(iLoop).Item("ARID"))
                        Case constPGRN ' for packing grn
                            dblTotalLandedCost = GetTotalLandedCostForSTMS(oCmd, FlexGridData.Tables(0).Rows(iLoop).Item("ARID"))
                            dblTempAddLandedCost = GetLandedCostforPGRN(oConn, sqlTrans, FlexGridData.Tables(0).Rows(iLoop).Item("ARID")) 'for addtional material
                            dblTotalLandedCost = dblTotalLandedCost + dblTempAddLandedCost
                        Case Else
                    End Select
                    'Update the AR 
                    strQuery = " UPDATE ProductAR set "
                    ' The AR's ApprovedQty is set to the received quantity, not the grid's
                    ' approved quantity. LandedRate is the total landed cost less the cenvat rate,
                    ' for example 115 - 10 = 105.
                    strQuery &= " ApprovedQty =" & dblReceivedQty & ","
                    strQuery &= " ApprovedDate ='" & dtLoginDate.ToString("MM/dd/yyyy") & "',"
                    strQuery &= " LandedRate = " & dblTotalLandedCost - dblCenvatRate & ","
                    strQuery &= " NewPotency = " & dblNewPotency & ","
                    strQuery &= " Status = 'Approved'"
                    strQuery &= " ,CenvatRate = " & dblCenvatRate & " "
                    strQuery = strQuery & " where ProductARID = @ProductARID"
                    With oCmd
                        .Connection = oConn
                        .CommandType = CommandType.Text
                        .CommandText = strQuery
                        .Transaction = sqlTrans
                        .Parameters.Clear()
                        ' ARID is sent as text, and the parameter is cleared right after execution
                        ' so the next statement starts with an empty list.
                        .Parameters.AddWithValue("@ProductARID", FlexGridData.Tables(0).Rows(iLoop).Item("ARID").ToString)
                        .ExecuteNonQuery()
                        .Parameters.Clear()
                    End With

                    strQuery = " Update Stock set "
                    ' The original receipt stock row leaves the sampling state and is flagged as
                    ' posted.
                    strQuery &= " status = 'Updated',isposted= 1 where stockID = @StockID"
                    With oCmd
                        .Connection = oConn
                        .CommandType = CommandType.Text
                        .CommandText = strQuery
                        .Transaction = sqlTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@StockID", FlexGridData.Tables(0).Rows(iLoop).Item("stockID").ToString)
                        .ExecuteNonQuery()
                        .Parameters.Clear()
                    End With

                    ''Updating the Stockpurchase for Retest/resample changing to sampling status
                    strQuery = ""
                    ' Reject and mismatch rules. With no secondary quantity, RejectQty is received
                    ' minus approved, for example 100 - 80 = 20. With new potency 0, RejectQty is
                    ' received minus sampled. A higher new potency gives RejectQty 0. Otherwise
                    ' PotencyMismatch is received × (1 − new/old), for example 100 received, old
                    ' 98, new 95 gives about 3.06.
                    strQuery = " UPDATE StockPurchase set NewPotency= " & dblNewPotency & ","
                    If dblSecReceivedQty = 0 Then
                        ''calculating Rejectqty for Primary qty
                        strQuery = strQuery & " RejectQty = " & dblReceivedQty - dblApprovedQty & ","
                    ElseIf dblNewPotency = 0 Then
                        strQuery = strQuery & " RejectQty = " & dblReceivedQty - dblSampledQty & ","
                    ElseIf dblNewPotency > dblOldPotency Then
                        strQuery = strQuery & " RejectQty = 0,"
                    Else
                        ' Rather then storing primary rejection qty, rejection should be made by pack seq
                        strQuery &= " PotencyMismatch = " & dblReceivedQty - (dblNewPotency / dblOldPotency) * dblReceivedQty & ","
                    End If
                    ' A blank reason writes SQL NULL. Otherwise the statement references
                    ' @ReasonID, which is always added below so either form of the statement
                    ' works.
                    strQuery = strQuery & " RejectionReasonCodeID = " & IIf(FlexGridData.Tables(0).Rows(iLoop).Item("ReasonID") = "", "Null", "@ReasonID") & ", "

                    ' Status rules. With no secondary quantity: approved equal to received gives
                    ' Approved, approved 0 gives Rejected, and approved below received gives Part
                    ' App. With a secondary quantity, status depends only on whether the new
                    ' potency is 0.
                    If dblSecReceivedQty = 0 Then
                        ' ****** Code to Update status for Primary qty *****
                        If dblApprovedQty = dblReceivedQty Then
                            stGRNStatus = "Approved"
                        ElseIf dblApprovedQty = 0 Then
                            stGRNStatus = "Rejected"
                        ElseIf dblApprovedQty < dblReceivedQty Then
                            stGRNStatus = "Part App"
                        End If
                    Else
                        ' ****** Code to Update status for Secondary qty 
                        If dblNewPotency = 0 Then
                            stGRNStatus = "Rejected"
                        Else
                            stGRNStatus = "Approved"
                        End If
                    End If
                    strQuery = strQuery & " Status ='" & stGRNStatus & "', "
                    ' ApprovedBy receives the user ID (gstrUserID), not the user name.
                    strQuery = strQuery & " Approvedby = @ApprovedBy"
                    strQuery = strQuery & " Where StockID = @StockID"
                    With oCmd
                        .Connection = oConn
                        .CommandType = CommandType.Text
                        .CommandText = strQuery
                        .Transaction = sqlTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@ReasonID", FlexGridData.Tables(0).Rows(iLoop).Item("ReasonID").ToString)
                        .Parameters.AddWithValue("@ApprovedBy", If(gstrUserID, ""))
                        .Parameters.AddWithValue("@StockID", FlexGridData.Tables(0).Rows(iLoop).Item("stockID").ToString)
                        .ExecuteNonQuery()
                        .Parameters.Clear()
                    End With
                    ''Insert sampling Qty to stock table
                    ''Sampling Qty will only be entered if sampling qty is not 0

                    If dblSampledQty > 0 And dblApprovedQty <> 0 Then
                        strQuery = ""
                        strQuery = UpdateSampleQty(oConn, sqlTrans, FlexGridData.Tables(0).Rows(iLoop).Item("stockID"), FlexGridData.Tables(0).Rows(iLoop).Item("ItemID"), FlexGridData.Tables(0).Rows(iLoop).Item("PoID"), FlexGridData.Tables(0).Rows(iLoop).Item("PharmaGroupID"), FlexGridData.Tables(0).Rows(iLoop).Item("ARID"), FlexGridData.Tables(0).Rows(iLoop).Item("StoreID"), Val(FlexGridData.Tables(0).Rows(iLoop).Item("SamplingQty")), dblTotalLandedCost, CompanyID, FinancialYearID, LobID, UserName, LocationID, dtLoginDate, CompanyCurrencyID, FlexGridData.Tables(0).Rows(iLoop).Item("BatchNo"), gstrUserID)
                    End If

                    ' The three branches are exclusive, so a row produces at most one rejection or
                    ' potency-mismatch document. With no secondary quantity, the rejection uses
                    ' the grid's RejectionQty cell and RejectStoreID whenever approved differs
                    ' from received.
                    If dblSecReceivedQty = 0 Then
                        '**** Code to check wheater there is any Rejeciton Qty ***'***
                        If dblApprovedQty <> dblReceivedQty Then
                            strQuery = ""
                            strQuery = UpdateRejectionQty(oConn, sqlTrans, FlexGridData.Tables(0).Rows(iLoop).Item("stockID"), FlexGridData.Tables(0).Rows(iLoop).Item("ItemID"), FlexGridData.Tables(0).Rows(iLoop).Item("PoID"), FlexGridData.Tables(0).Rows(iLoop).Item("PharmaGroupID"), FlexGridData.Tables(0).Rows(iLoop).Item("ARID"), FlexGridData.Tables(0).Rows(iLoop).Item("RejectStoreID"), FlexGridData.Tables(0).Rows(iLoop).Item("ReasonID"), Val(FlexGridData.Tables(0).Rows(iLoop).Item("RejectionQty")), dblTotalLandedCost, CompanyID, FinancialYearID, dtLoginDate, UserName, LobID, LocationID, CompanyCurrencyID, FlexGridData.Tables(0).Rows(iLoop).Item("BatchNo"), gstrUserID)
                        End If
                    ElseIf dblNewPotency = 0 Then
                        ' With a secondary quantity and new potency 0, the rejection quantity
                        ' passed on is approved minus sampled, into the reject store.
                        If dblApprovedQty <> dblReceivedQty Then
                            strQuery = ""
                            strQuery = UpdateRejectionQty(oConn, sqlTrans, FlexGridData.Tables(0).Rows(iLoop).Item("stockID"), FlexGridData.Tables(0).Rows(iLoop).Item("ItemID"), FlexGridData.Tables(0).Rows(iLoop).Item("PoID"), FlexGridData.Tables(0).Rows(iLoop).Item("PharmaGroupID"), FlexGridData.Tables(0).Rows(iLoop).Item("ARID"), FlexGridData.Tables(0).Rows(iLoop).Item("RejectStoreID"), FlexGridData.Tables(0).Rows(iLoop).Item("ReasonID"), dblApprovedQty - dblSampledQty, dblTotalLandedCost, CompanyID, FinancialYearID, dtLoginDate, UserName, LobID, LocationID, CompanyCurrencyID, FlexGridData.Tables(0).Rows(iLoop).Item("BatchNo"), gstrUserID)
                        End If
                    ElseIf dblOldPotency <> dblNewPotency Then
                        '******** Code to check wheater there is any Potency Rejeciton Qty **********
                        strQuery = ""
                        ' With a secondary quantity and a changed, non-zero potency, the stock is
                        ' adjusted in the row's own store by the potency ratio instead of being
                        ' rejected.
                        strQuery = UpdatePotencyMismatch(oConn, sqlTrans, FlexGridData.Tables(0).Rows(iLoop).Item("stockID"), FlexGridData.Tables(0).Rows(iLoop).Item("ItemID"), FlexGridData.Tables(0).Rows(iLoop).Item("PoID"), FlexGridData.Tables(0).Rows(iLoop).Item("PharmaGroupID"), FlexGridData.Tables(0).Rows(iLoop).Item("ARID"), FlexGridData.Tables(0).Rows(iLoop).Item("StoreID"), dblOldPotency, dblNewPotency, dblTotalLandedCost, CompanyID, FinancialYearID, LobID, UserName, LocationID, dtLoginDate, CompanyCurrencyID, FlexGridData.Tables(0).Rows(iLoop).Item("BatchNo"), gstrUserID)
                    End If

                    ' QA parameter values
                    If FlexGridData.Tables.Contains("QcParameter") Then
                        If FlexGridData.Tables("QcParameter").Rows.Count > 0 Then
                            For iLoopQa As Integer = 0 To FlexGridData.Tables("QcParameter").Rows.Count - 1
                                ' The table is scanned in full for each grid row. The comparison
                                ' is between two Object values holding the string IDs produced by
                                ' the casts in GetSampledItems.
                                If FlexGridData.Tables("QcParameter").Rows(iLoopQa)("ProductARID") = FlexGridData.Tables(0).Rows(iLoop).Item("ARID") Then
                                    With FlexGridData.Tables("QcParameter").Rows(iLoopQa)
                                        ' Each parameter value row gets a fresh ID from the
                                        ' helper, inside the transaction. The ID is embedded as a
                                        ' literal, while the values go in as parameters.
                                        strNewID = mobjCommon.GetNewID(oConn, sqlTrans)
                                        strQuery = ""
                                        strQuery += " Insert into ProductArQCParameterValue(ProductArQCParameterValueID,ProductArID,ProductQCParameterID,QCParameterValue, BaseValue, ApprvdValue)"
                                        strQuery += " Values('" & strNewID & "', @ProductARID,"
                                        strQuery &= " @ParameterID, @Percentage, @Basevalue, @ApprovedValue)"
                                        oCmd.Parameters.Clear()
                                        oCmd.Parameters.AddWithValue("@ProductARID", .Item("ProductARID").ToString)
                                        oCmd.Parameters.AddWithValue("@ParameterID", .Item("ParameterID").ToString)
                                        ' Values are sent as text. A DBNull cell turns into an
                                        ' empty string through ToString, so the percentage and
                                        ' approved value arrive exactly as the grid held them.
                                        oCmd.Parameters.AddWithValue("@Percentage", .Item("Percentage").ToString)
                                        oCmd.Parameters.AddWithValue("@Basevalue", .Item("Basevalue").ToString)
                                        oCmd.Parameters.AddWithValue("@ApprovedValue", .Item("ApprovedValue").ToString)
                                    End With
                                    With oCmd
                                        .Connection = oConn
                                        .CommandType = CommandType.Text
                                        .CommandText = strQuery
                                        .Transaction = sqlTrans
                                        .ExecuteNonQuery()
                                        .Parameters.Clear()
                                    End With
                                End If
                            Next
                        Else
                            ' GetQAParameter opens its own connection and reads outside this
                            ' transaction. It is used only to check whether the item has any
                            ' parameters.
                            qcDS = GetQAParameter(FlexGridData.Tables(0).Rows(iLoop).Item("ItemID"))
                            If qcDS.Tables(0).DefaultView.Count > 0 Then
                                ' This throw is caught by the method's own Catch, which rolls back
                                ' every row. The caller then sees the message with the
                                ' dsGRNApproval suffix appended.
                                Throw New ApplicationException("QA Parameter Value of " & FlexGridData.Tables(0).Rows(iLoop).Item("ItemName") & " Not Provided ")
                            End If
                        End If
                    End If
                    ' Rows with a blank PoID or a PoID of "0" skip both the rate file and the FA
                    ' posting, so only PO-linked receipts reach them.
                    If FlexGridData.Tables(0).Rows(iLoop).Item("PoID") <> "" And FlexGridData.Tables(0).Rows(iLoop).Item("PoID") <> "0" Then
                        ' Rate-file rows are written on the same command, connection and
                        ' transaction, for the GRN document and this AR.
                        InsertRateFileDetails(FlexGridData.Tables(0).Rows(iLoop).Item("PoID"), FlexGridData.Tables(0).Rows(iLoop).Item("ItemID"), dtLoginDate, oCmd, oConn, sqlTrans, FlexGridData.Tables(0).Rows(iLoop).Item("DocumentID"), FlexGridData.Tables(0).Rows(iLoop).Item("ARID"))
                        ' The company-level switch is read once per row. FA and credit details are
                        ' posted only when ParamValue compares equal to True and the approved
                        ' quantity is not zero.
                        strQuery = "Select ParamValue from ComParameter where ParamName = 'faPostingFromErpGRNApp'"
                        With oCmd
                            .Connection = oConn
                            .CommandType = CommandType.Text
                            .CommandText = strQuery
                            .Transaction = sqlTrans
                        End With
                        If dblApprovedQty <> 0 Then
                            If oCmd.ExecuteScalar = True Then
                                mdoGRN.insertFaDetails(FlexGridData.Tables(0).Rows(iLoop), oCmd, FlexGridData.Tables(0).Rows(iLoop).Item("DocumentID"), FlexGridData.Tables(0).Rows(iLoop).Item("GRNDefinationID"), FlexGridData.Tables(0).Rows(iLoop).Item("GRNNo"))
                                mdoGRN.insertCreditDetails(oCmd, FlexGridData.Tables(0).Rows(iLoop).Item("DocumentID"))
                            End If
                        End If

                    End If
                End If
            Next
            ' The commit happens once, after every selected row has succeeded.
            sqlTrans.Commit()
            InsertData = True
        Catch ex As Exception
            ' After the rollback the exception is rethrown below. A failed save therefore reaches
            ' the caller as an exception, and the False result is never actually returned.
            sqlTrans.Rollback()
            InsertData = False
            MyException = ex
        End Try

        If oConn.State = ConnectionState.Open Then oConn.Close()
        oConn = Nothing
        mobjDataBaseAccessSystem = Nothing
        qcDS = Nothing
        ' This only clears the local copy of the reference. The caller's dataset is unaffected.
        madoQAParamsSchema = Nothing

        If Not (MyException Is Nothing) Then
            Throw New ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        End If
        MyException = Nothing
    End Function

    ''' <summary>
    ''' Purpose   : To insert adc details in rate file
    ''' Inputs    : Poid, ProductID, sqlcmd
    ''' Called by : InsertData
    ''' </summary>
    ''' <param name="strPOID"></param>
    ''' <param name="strProductID"></param>
    ''' <param name="sqlcmd"></param>
    Private Sub InsertRateFileDetails( _
        ByVal strPOID As String, ByVal strProductID As String, _
         ByVal dtLoginDate As DateTime, _
          ByVal sqlcmd As SqlClient.SqlCommand, _
           ByVal sqlConn As SqlClient.SqlConnection, _
            ByVal SqlTrans As SqlClient.SqlTransaction, ByVal strGRNDocId As String, ByVal strProductArID As String)
        ''*******************************************************************
        ''   Called During Receive From Supp NonTenderGRN and GRN
        ''*******************************************************************
        Dim mMyException As Exception = Nothing
        ' Writes rate-file rows for one AR. It inserts one priced row per purchase-order charge,
        ' plus the GRN analysis values copied as per-unit charges. It then marks the GRN's actuals
        ' as posted once no unposted actual-basis rows remain for the document.
        Dim strQuery As String
        Dim sqlDSRateFile As New DataSet
        Dim strNewID As String
        Dim i As Integer
        Dim dblStdRate As Double

        Try
            ' The shared command already carries the connection and transaction.
            ' GetRateFileDetails replaces its text and parameters, so its SELECT runs inside the
            ' open transaction.
            sqlDSRateFile = GetRateFileDetails(strPOID, strProductID, dtLoginDate, sqlcmd)
            For i = 0 To sqlDSRateFile.Tables(0).Rows.Count - 1
                strNewID = mobjCommon.GetNewID(sqlConn, SqlTrans)
                ' The filter only affects DefaultView, so the loop still walks every row of the
                ' table. DefaultView.Item(0) is the first BASIC charge, which supplies the base
                ' rate for percentage-type charges.
                sqlDSRateFile.Tables(0).DefaultView.RowFilter = "name ='BASIC'" 'find stdrate from ds

                With sqlDSRateFile.Tables(0).Rows(i)
                    strQuery = " INSERT INTO RateFile"
                    strQuery = strQuery & " (RateFileID, ProductArID, PurchaseChargeID, "
                    strQuery = strQuery & " CalcChargeRate, documentid, DocDate)"
                    strQuery = strQuery & " VALUES "
                    strQuery = strQuery & " ('" & strNewID & "', @ProductArID, "
                    strQuery = strQuery & " @PurchaseChargeID, "
                    ' For basis "A", the rate is BASIC rate × StandardRate × ExchangeRate / 100,
                    ' for example 200 × 2 × 1 / 100 = 4. A missing standard rate arrives as 0 and
                    ' gives 0. For any other basis, the rate is CalcChargeRate × ExchangeRate, for
                    ' example 50 × 1.5 = 75.
                    If .Item("BASIS") = "A" Then
                        dblStdRate = CDbl(sqlDSRateFile.Tables(0).DefaultView.Item(0)("CalcChargeRate"))
                        'though stdrate is in pertage stdrate from ds's basis will be always in A
                        'so we need to calculate the actual stdrate and hence need to multiplly above calcchargerate by stdrate and exchangerate
                        strQuery = strQuery & "  '" & (dblStdRate * .Item("StandardRate") * .Item("ExchangeRate")) / 100 & "', "
                    Else
                        strQuery = strQuery & "  '" & .Item("CalcChargeRate") * .Item("ExchangeRate") & "', "
                    End If
                    strQuery = strQuery & " @DocumentID, "
                    strQuery = strQuery & " '" & dtLoginDate.ToString("MM/dd/yyyy") & "')"
                    ' The parameters are rebuilt for each charge row. @ProductArID and @DocumentID
                    ' are reused by the analysis insert that follows, so they must stay until
                    ' after it runs.
                    sqlcmd.Parameters.Clear()
                    sqlcmd.Parameters.AddWithValue("@ProductArID", If(strProductArID, ""))
                    sqlcmd.Parameters.AddWithValue("@PurchaseChargeID", .Item("PurchaseChargeID").ToString)
                    sqlcmd.Parameters.AddWithValue("@DocumentID", If(strGRNDocId, ""))
                    With sqlcmd
                        .CommandType = CommandType.Text
                        .CommandText = strQuery
                        .Transaction = SqlTrans
                        .ExecuteNonQuery()
                    End With
                    ' Copies GRN analysis amounts for this AR as per-unit rates, Value divided by
                    ' ChallanQty, for example 500 / 100 = 5. The rows get srno 0 and isposted 0,
                    ' and take the analysis document's ID and date.
                    strQuery = "insert into RateFile(RateFileID,ProductArID,PurchaseChargeID,CalcChargeRate,documentid,DocDate,SystemDate,srno,isposted) "
                    strQuery &= " select NEWID(),productar.ProductArID,GrnAnalysis.AccountID,(GrnAnalysis.Value/StockPurchase.ChallanQty)as CalcChargeRate, "
                    strQuery &= " Document.DocumentID,Document.DocumentDate,GETDATE() as SystemDate,0 as srno,0 as isposted "
                    strQuery &= " from productar inner join stock ON stock.ProductArID=productar.ProductArID "
                    strQuery &= " inner join StockPurchase ON StockPurchase.StockID=stock.StockID "
                    strQuery &= " inner join GrnAnalysis ON GrnAnalysis.StockPurchaseID=StockPurchase.StockPurchaseID "
                    strQuery &= " inner join Document ON Document.DocumentID=GrnAnalysis.DocumentID "

                    strQuery &= " where productar.ProductArID = @ProductArID"

                    With sqlcmd
                        .CommandType = CommandType.Text
                        .CommandText = strQuery
                        .Transaction = SqlTrans
                        .ExecuteNonQuery()
                        .Parameters.Clear()
                    End With

                End With
            Next i
            'insert grn actual in ratefile
            strQuery = " if not exists (select RateFile.isposted"
            strQuery &= " FROM RateFile INNER JOIN"
            strQuery &= " PurchaseCharge ON RateFile.PurchaseChargeID = PurchaseCharge.PurchaseChargeID"
            strQuery &= " WHERE (RateFile.documentid = @DocumentID) "
            strQuery &= " AND (RateFile.srno = 0) AND (PurchaseCharge.Basis = 'A') "
            strQuery &= " AND (RateFile.isposted = 0))"
            strQuery &= " update grndata set actualsposted=1 where DocumentID = @DocumentID"
            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = SqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", If(strGRNDocId, ""))
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

        Catch ex As Exception
            ' The error is kept and rethrown wrapped after clean-up. InsertData then catches it,
            ' rolls back, and wraps it a second time.
            mMyException = ex
        End Try
        sqlDSRateFile = Nothing
        If Not (mMyException Is Nothing) Then
            Throw New ApplicationException(mMyException.Message & vbCrLf & TypeName(Me) & ":" & mMyException.TargetSite.Name)
        End If
        mMyException = Nothing
    End Sub

    ''' <summary>
    ''' Purpose   : To get the charge rates from the purchase order product charges
    ''' Inputs    : Poid, productid, sqlcmd
    ''' Output    : dataset with chargerate and pocharge id details
    ''' Called by : InsertRateFileDetails
    ''' </summary>
    ''' <param name="strPOID"></param>
    ''' <param name="strProductID"></param>
    ''' <param name="sqlcmd"></param>
    ''' <returns></returns>
    Private Function GetRateFileDetails(ByVal strPOID As String, ByVal strProductID As String _
    , ByVal dtLoginDate As DateTime _
    , ByVal sqlCmd As SqlClient.SqlCommand) As DataSet

        '****************************************************
        'get the pocharge id and calcchargerate
        'from pourchase order product charge table
        '   IN  : 1. strPOID
        '           2. strProductID
        '           3. sqlCmd
        '   OUT : DATASET
        '****************************************************

        Dim MyException As Exception = Nothing
        ' Reads the PO's charges for one product on the caller's command, and therefore inside the
        ' caller's transaction. The result supplies the basis, name, calculated rate, standard
        ' rate and exchange rate that InsertRateFileDetails prices from.
        Dim strQuery As String
        Dim mDataSet As New DataSet
        Dim sqlDA As New SqlClient.SqlDataAdapter
        Dim objDB As New DataBaseAccessSystem

        Try
            strQuery = " SELECT PurchaseOrderProductCharge.PurchaseChargeID, "
            strQuery &= " PurchaseOrderProductCharge.ChargeRate, PurchaseOrderProductCharge.CalcChargeRate,  "
            strQuery &= " PurchaseCharge.Basis, PurchaseCharge.Name, "
            ' The exchange rate comes from the PO's own Document row, so it is the rate recorded
            ' on the order.
            strQuery &= " isnull(StandardRate,0) as StandardRate, [Document].ExchangeRate"

            strQuery &= " FROM PurchaseOrderProductCharge INNER JOIN "
            strQuery &= " PurchaseCharge ON "
            strQuery &= " PurchaseOrderProductCharge.PurchaseChargeID = PurchaseCharge.PurchaseChargeID "
            strQuery &= "  INNER JOIN"
            strQuery &= " PurchaseOrder ON PurchaseOrderProductCharge.PurchaseOrderID = PurchaseOrder.PurchaseOrderID INNER JOIN"

            ' Considering exchange rate
            strQuery &= " [Document] ON PurchaseOrder.DocumentID = [Document].DocumentID"

            ' to get std. rate
            strQuery &= " LEFT OUTER JOIN ProductStandardRate ON "
            strQuery &= " PurchaseCharge.PurchaseChargeID = ProductStandardRate.PurchaseChargeID AND "
            strQuery &= " PurchaseOrderProductCharge.ProductID = ProductStandardRate.ProductID "
            strQuery &= " AND '" & dtLoginDate.ToString("MM/dd/yyyy") & "' BETWEEN ProductStandardRate.FromDate AND "
            strQuery &= " ProductStandardRate.ToDate"

            strQuery &= " WHERE PurchaseOrderProductCharge.PurchaseOrderID = @POID "
            strQuery &= " And PurchaseOrderProductCharge.ProductID = @ProductID"
            ' The charges come back in their PO serial order, which is the order rate-file rows
            ' are inserted.
            strQuery &= " ORDER BY PurchaseOrderProductCharge.Sr_No "
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                ' Clearing removes whatever the caller left on the shared command. The Connection
                ' and Transaction set by InsertData stay in place, which SqlClient requires for a
                ' command on a connection with an open transaction.
                .Parameters.Clear()
                .Parameters.AddWithValue("@POID", Trim(strPOID))
                .Parameters.AddWithValue("@ProductID", Trim(strProductID))
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sqlDA.SelectCommand = sqlCmd
                sqlDA.Fill(mDataSet)
            End If
            sqlCmd.Parameters.Clear()
            GetRateFileDetails = mDataSet
            mDataSet = Nothing
            ' Only the local copy of the reference is cleared. The caller's command object stays
            ' usable.
            sqlCmd = Nothing
            sqlDA = Nothing
        Catch ex As Exception
            mDataSet = Nothing
            sqlCmd = Nothing
            sqlDA = Nothing
            MyException = ex
        End Try
        objDB = Nothing
        If Not (MyException Is Nothing) Then
            Throw New ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        End If
        MyException = Nothing
    End Function
    ''' <summary>
    ''' Purpose   : To get the incidental charges
    ''' Output    : Dataset with incidental charges
    ''' Called by : grn.vb
    ''' </summary>
    ''' <param name="tstrPOID"></param>
    ''' <param name="tstrProductID"></param>
    Private Function GetRFDetails(ByVal tstrPOID As String, ByVal tstrProductID As String) As DataSet
        ' Returns the distinct PO charges for one PO and product that have a mapping-group row,
        ' ordered by GroupCode. It runs on its own connection.
        Dim cmdRFDet As New SqlClient.SqlCommand
        Dim sqda As New SqlClient.SqlDataAdapter
        Dim objDB As New DataBaseAccessSystem
        Dim dsRFDet As New DataSet
        Dim sqlConn As SqlClient.SqlConnection
        Dim strSQLQuery As String
        Dim MyException As Exception = Nothing

        sqlConn = objDB.dbConnection()
        Try

            strSQLQuery = " SELECT DISTINCT cast(PurchaseOrder.PurchaseOrderID as varchar(50)) as PurchaseOrderID,cast(PurchaseOrderProduct.ProductID as varchar(50)) as ProductID, PurchaseOrderProductCharge.CalcChargeRate, PurchaseCharge.Code, " _
           & "        PurchaseCharge.Name , RFMappingMstr.GroupCode, " _
           & "        PurchaseCharge.IsCosting FROM PurchaseOrder INNER JOIN" _
           & "       PurchaseOrderProductCharge ON " _
           & "       PurchaseOrder.PurchaseOrderID = PurchaseOrderProductCharge.PurchaseOrderID INNER JOIN" _
           & "       PurchaseCharge ON " _
           & "       PurchaseOrderProductCharge.PurchaseChargeID = PurchaseCharge.PurchaseChargeID INNER JOIN" _
           & "       RFMappingMstr ON PurchaseCharge.PurchaseChargeID = RFMappingMstr.PurchaseChargeID INNER JOIN" _
           & "       PurchaseOrderProduct ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID AND" _
           & "       PurchaseOrderProductCharge.ProductID = PurchaseOrderProduct.ProductID" _
           & " WHERE PurchaseOrder.PurchaseOrderID = @POID And PurchaseOrderProduct.ProductID = @ProductID"
            strSQLQuery &= " Order By RFMappingMstr.GroupCode ASC "
            ' The IDs are trimmed before use, so padded grid values still match.
            cmdRFDet.Parameters.AddWithValue("@POID", Trim(tstrPOID))
            cmdRFDet.Parameters.AddWithValue("@ProductID", Trim(tstrProductID))

            With cmdRFDet
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = sqlConn
            End With
            If Not IsNothing(cmdRFDet.Connection) Then
                sqda.SelectCommand = cmdRFDet
                sqda.Fill(dsRFDet)
            End If
            GetRFDetails = dsRFDet
            dsRFDet = Nothing
            cmdRFDet = Nothing
            sqda = Nothing
        Catch ex As Exception
            dsRFDet = Nothing
            cmdRFDet = Nothing
            sqda = Nothing
            MyException = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDB = Nothing
        If Not (MyException Is Nothing) Then
            Throw New ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        End If
        MyException = Nothing
    End Function


    ''' <summary>
    ''' Purpose   : To get QA Parameters from Item
    ''' Inputs    : tstrProductID
    ''' Output    : Dataset with QAParameters of the Item
    ''' Called by : grn.vb
    ''' </summary>
    ''' <param name="tstrProductID"></param>
    ''' <returns></returns>
    Public Function GetQAParameter(ByVal tstrProductID As String) As DataSet
        ' Lists the QC parameters configured for one product on a separate connection. InsertData
        ' only tests whether this returns any rows.
        Dim cmdQAParam As New SqlClient.SqlCommand
        Dim sqda As New SqlClient.SqlDataAdapter
        Dim objDB As New DataBaseAccessSystem
        Dim dsQAParam As New DataSet
        Dim sqlConn As SqlClient.SqlConnection
        Dim strSQLQuery As String
        Dim MyException As Exception = Nothing

        sqlConn = objDB.dbConnection()
        Try
            strSQLQuery = "SELECT cast(Product.ProductID as varchar(50)) as ProductID, Product.Code AS ProductCode," & _
                     " Product.Name AS ProductName,cast(ProductQCParameter.ParameterID as varchar(50)) as ParameterID," & _
                     " Parameter.Code AS ParameterCode, Parameter.Name AS ParameterName" & _
                     " FROM ProductQCParameter INNER JOIN" & _
                     " Product ON ProductQCParameter.ProductID = Product.ProductID INNER JOIN" & _
                     " Parameter ON ProductQCParameter.ParameterID = Parameter.ParameterID"
            strSQLQuery = strSQLQuery & " where ProductQCParameter.ProductID = @ProductID"
            ' A Nothing product ID is sent as an empty string and matches no rows.
            cmdQAParam.Parameters.AddWithValue("@ProductID", If(tstrProductID, ""))

            With cmdQAParam
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = sqlConn
            End With

            If Not IsNothing(cmdQAParam.Connection) Then
                sqda.SelectCommand = cmdQAParam
                sqda.Fill(dsQAParam)
            End If

            GetQAParameter = dsQAParam

            dsQAParam = Nothing
            cmdQAParam = Nothing
            sqda = Nothing
        Catch ex As Exception
            dsQAParam = Nothing
            cmdQAParam = Nothing
            sqda = Nothing
            MyException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDB = Nothing
        If Not (MyException Is Nothing) Then
            Throw New ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        End If
        MyException = Nothing
    End Function
    ' **************************************************************************************************

    ''' <summary>
    ''' Purpose   : To update rejection qty, creating the rejection document
    ''' Inputs    : objConn
    ''' Output    : String
    ''' Called by : InsertData
    ''' </summary>
    ''' <param name="objConn"></param>
    ''' <param name="sqltrans"></param>
    ''' <param name="sStockID"></param>
    ''' <param name="sItemID"></param>
    ''' <param name="sPoID"></param>
    ''' <param name="sPharmaGrpID"></param>
    ''' <param name="sArID"></param>
    ''' <param name="sStoreID"></param>
    ''' <param name="sReasonID"></param>
    ''' <param name="dblRejQty"></param>
    ''' <param name="dblLandedrate"></param>
    ''' <param name="CompanyID"></param>
    ''' <param name="FinancialYearID"></param>
    ''' <param name="dtLoginDate"></param>
    ''' <param name="UserName"></param>
    ''' <param name="LobID"></param>
    ''' <param name="LocationID"></param>
    ''' <param name="strBatchNo"></param>
    ''' <param name="UserID"></param>
    ''' <returns></returns>
    Private Function UpdateRejectionQty(ByRef objConn As SqlClient.SqlConnection, ByRef sqltrans As SqlClient.SqlTransaction, ByVal sStockID As String _
    , ByVal sItemID As String, ByVal sPoID As String _
    , ByVal sPharmaGrpID As String, ByVal sArID As String _
    , ByVal sStoreID As String, ByVal sReasonID As String _
    , ByVal dblRejQty As Double, ByVal dblLandedrate As Double, ByVal CompanyID As String _
    , ByVal FinancialYearID As String, ByVal dtLoginDate As Date _
    , ByVal UserName As String, ByVal LobID As String, ByVal LocationID As String, ByVal CompanyCurrencyID As String _
    , ByVal strBatchNo As String, ByVal UserID As String) As String

        ' Creates a REJ document for a rejected quantity. It clones the original AR into a new
        ' approved AR with zero quantities, then writes an out-movement from the original AR and
        ' an in-movement into the new one. It returns the last SQL text executed.
        Dim mDataSet As New DataSet
        Dim MyException As Exception = Nothing
        Dim strNewID, strNewArID, strQuery As String
        Dim sqlDA As New SqlClient.SqlDataAdapter
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim mDVData As DataRowView
        Dim dtDocumentDate As Date

        Try
            ' This one ID is the new document's key. Both stock rows and the tracking record reuse
            ' it.
            strNewID = mobjCommon.GetNewID(objConn, sqltrans)
            Dim RejDocNoLastFinancialYear As Integer
            ' --------- Code for Inserting Document Detail for Rejection---------------
            RejDocNoLastFinancialYear = CInt(mobjCommon.Get_Doc_ID(objConn, sqltrans, CompanyID, LocationID, "REJ", FinancialYearID, dtLoginDate, "", "", ""))

            ' These parameters stay on the command across every statement below, until they are
            ' cleared near the end. Each statement references only the ones it needs.
            With sqlcmd.Parameters
                .AddWithValue("@CompanyID", If(CompanyID, ""))
                .AddWithValue("@LocationID", If(LocationID, ""))
                .AddWithValue("@LobID", If(LobID, ""))
                .AddWithValue("@FinancialYearID", If(FinancialYearID, ""))
                .AddWithValue("@CompanyCurrencyID", If(CompanyCurrencyID, ""))
                .AddWithValue("@ArID", If(sArID, ""))
                .AddWithValue("@ItemID", If(sItemID, ""))
                .AddWithValue("@ReasonID", If(sReasonID, ""))
                .AddWithValue("@PharmaGrpID", If(sPharmaGrpID, ""))
                .AddWithValue("@BatchNo", If(strBatchNo, ""))
            End With

            strQuery = ""
            ' PreparedBy and ApprovedBy take the user name, trimmed and with quotes doubled, or
            ' NULL when blank; CreatedBy takes the user ID the same way. The exchange rate is
            ' fixed at 1.
            strQuery = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType" _
            & " ,DocumentDate,DocumentNumber, CurrencyID, ExchangeRate, PreparedBy, PreparedDate,ApprovedBy, ApprovedDate, CreatedBy) VALUES(" _
            & " '" & strNewID & "', @CompanyID, @LocationID, @LobID, @FinancialYearID,'REJ'," _
            & " '" & dtLoginDate.ToString("MM/dd/yyyy") & "', " & RejDocNoLastFinancialYear & "" _
            & ", @CompanyCurrencyID, 1 " _
            & ",  " & IIf(Trim(UserName) <> "", "'" & Trim(Replace(UserName, "'", "''")) & "'", "Null") _
             & ", '" & dtLoginDate.ToString("MM/dd/yyyy") & "'" _
            & ",  " & IIf(Trim(UserName) <> "", "'" & Trim(Replace(UserName, "'", "''")) & "'", "Null") _
            & ", '" & dtLoginDate.ToString("MM/dd/yyyy") & "'" _
            & ",  " & IIf(Trim(UserID) <> "", "'" & Trim(Replace(UserID, "'", "''")) & "'", "Null") & " )"
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With

            strQuery = ""
            ' Reads the original AR, restricted to the same product and location, as the source
            ' for the cloned AR.
            strQuery &= " select cast(ProductArID as varchar(50))  as ProductArID ,cast(LocationID as varchar(50))as LocationID,cast(ProductID as varchar(50))as ProductID, "
            strQuery &= "cast(StandardID as varchar(50))as StandardID,cast(StoreID as varchar(50))as StoreID,ArNumber,ArDate,ApprovedDate,LandedRate,ExpiryDate ,SamplingQty,"
            strQuery &= "AllocatedQty,WipQty,ReserveQty,BalanceQty,Status,BatchNo,MfgDate,cast(ManufacturerID as varchar(50))as ManufacturerID, "
            strQuery &= "cast(GRNDocumentID as varchar(50))as GRNDocumentID,cast(SupplierID as varchar(50))as SupplierID,OldArNumber "
            strQuery &= " from  ProductAr where ProductArID = @ArID "
            strQuery &= " And ProductID = @ItemID"
            strQuery &= " And LocationID = @LocationID"

            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            If Not IsNothing(sqlcmd.Connection) Then
                sqlDA.SelectCommand = sqlcmd
                sqlDA.Fill(mDataSet)
            End If

            ' With no reject store given, the first store of the same fixed type used in
            ' FillCombos is taken for the location. If none exists, ExecuteScalar returns Nothing,
            ' ToString fails, and the approval rolls back.
            If sStoreID = "" Then
                strQuery = "Select top 1 Storeid from Store Where LocationID = @LocationID and type='C013FA8D-3FA9-11D6-B3AE-0050BA899FDD'"
                With sqlcmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strQuery
                    .Transaction = sqltrans
                    sStoreID = .ExecuteScalar.ToString
                End With
            End If
            ' @StoreID is added only after the lookup, so it carries the resolved store.
            sqlcmd.Parameters.AddWithValue("@StoreID", If(sStoreID, ""))

            ' The new AR and the out-movement are written only when the original AR row was found.
            ' The in-movement further down is written either way.
            If mDataSet.Tables(0).DefaultView.Count > 0 Then

                strQuery = ""
                mDVData = mDataSet.Tables(0).DefaultView(0)
                strNewArID = mobjCommon.GetNewID(objConn, sqltrans)

                strQuery &= " INSERT INTO PRODUCTAR (ProductArID,LocationID,ProductID,StandardID,StoreID,"
                strQuery &= " ArNumber,ArDate,ApprovedDate,ApprovedQty,LandedRate,"
                strQuery &= " ExpiryDate,SamplingQty,AllocatedQty,WIPQty,ReserveQty,"
                strQuery &= " Status,BatchNo,MfgDate,ManufacturerID,"
                strQuery &= " GRNDocumentID,SupplierID)"
                strQuery &= " VALUES ( '" & strNewArID & "', @LocationID, @ItemID, "
                strQuery &= "" & IIf(IsDBNull(mDVData("StandardID")), "Null", "'" & mDVData("StandardID") & "'") & ","
                strQuery &= "@StoreID ,"
                strQuery &= "" & IIf(IsDBNull(mDVData("ArNumber")), "Null", "@ArNumber") & ","
                ' @ArNumber is always added. The statement references it only when the source
                ' ArNumber is not NULL.
                sqlcmd.Parameters.AddWithValue("@ArNumber", mDVData("ArNumber").ToString)
                If IsDBNull(mDVData("ArDate")) Then
                    strQuery &= "NULL,"
                Else
                    dtDocumentDate = mDVData("ArDate")
                    strQuery &= "'" & dtDocumentDate.ToString("MM/dd/yyyy") & "',"
                End If
                If IsDBNull(mDVData("ApprovedDate")) Then
                    strQuery &= "NULL,"
                Else
                    dtDocumentDate = mDVData("ApprovedDate")
                    strQuery &= "'" & dtDocumentDate.ToString("MM/dd/yyyy") & "',"
                End If
                ' The new AR starts with ApprovedQty 0. LandedRate is floored at 0, so for example
                ' -3 is stored as 0.
                strQuery &= " 0, "
                strQuery &= "" & IIf(Val(dblLandedrate) > 0, dblLandedrate, 0) & ","

                If IsDBNull(mDVData("ExpiryDate")) Then
                    strQuery &= "Null, "
                Else
                    dtDocumentDate = mDVData("ExpiryDate")
                    strQuery &= "'" & dtDocumentDate.ToString("MM/dd/yyyy") & "', "
                End If
                ' The sampling, allocated, WIP and reserve quantities all start at 0 with status
                ' Approved. BalanceQty is not in the column list.
                strQuery &= " 0, 0, 0, 0, 'Approved', "
                strQuery &= "@BatchNo,"
                If IsDBNull(mDVData("MfgDate")) Then
                    strQuery &= "NULL,"
                Else
                    dtDocumentDate = mDVData("MfgDate")
                    strQuery &= "'" & dtDocumentDate.ToString("MM/dd/yyyy") & "',"
                End If

                strQuery &= "" & IIf(IsDBNull(mDVData("ManufacturerID")), "Null", "'" & mDVData("ManufacturerID") & "'") & ","
                strQuery &= "" & IIf(IsDBNull(mDVData("GRNDocumentID")), "Null", "'" & mDVData("GRNDocumentID") & "'") & ","
                strQuery &= "" & IIf(IsDBNull(mDVData("SupplierID")), "Null", "'" & mDVData("SupplierID") & "'") & ""
                strQuery &= ")"
                With sqlcmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strQuery
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With

                ''** same code used in grnapp.vb

                '***** Rejected Qty going out of the original AR *****

                strQuery = ""
                ' The out-movement takes the rejected quantity from the original AR in that AR's
                ' own store. Cost is rate × quantity with the rate floored at 0, for example 105 ×
                ' 20 = 2100.
                strQuery &= " INSERT INTO Stock (StockID,DocumentID,ProductID, "
                strQuery &= " ProductArID, StoreID, AccountID, "
                strQuery &= " ReasonID, StandardID,Batch, "
                strQuery &= " OutQuantity, InQuantity,  Source,"
                strQuery &= " Status,  isPosted, Cost) "
                strQuery &= " Values("
                strQuery &= " newid(), '" & strNewID & "', @ItemID, "
                strQuery &= " @ArID, "

                If IsDBNull(mDVData("StoreID")) Then
                    strQuery &= " NULL,"
                Else
                    strQuery &= " '" & mDVData("StoreID") & "',"
                End If

                ' AccountID receives the location ID in both movement rows.
                strQuery &= " @LocationID, "
                If sReasonID = "" Then
                    strQuery &= " NULL, "
                Else
                    strQuery &= " @ReasonID, "
                End If
                strQuery &= " " & IIf(sPharmaGrpID = "", "NULL", "@PharmaGrpID") & ", "
                strQuery &= " @BatchNo, " & dblRejQty & ", 0, "
                strQuery &= " 'R', 'Updated', 1 ,"
                strQuery &= IIf((Val(dblLandedrate) > 0), dblLandedrate, 0) * dblRejQty
                strQuery &= " )"

                With sqlcmd
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strQuery
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With
            End If

            ''*******************************************

            ''** New Stock Entry For Rejected Qty
            strQuery = ""

            ' The in-movement places the same quantity and cost on the new AR in the resolved
            ' reject store, under the same REJ document.
            strQuery &= " INSERT INTO Stock (StockID,DocumentID,ProductID, ProductArID, StoreID,AccountID, "
            strQuery &= " ReasonID, StandardID,Batch, OutQuantity, InQuantity,  Source,Status,  isPosted, Cost) "
            strQuery &= " Values("
            strQuery &= " newid(), '" & strNewID & "', @ItemID, "
            strQuery &= " " & IIf(sArID = "", "NULL", "'" & strNewArID & "'") & ", "
            strQuery &= " " & IIf(sStoreID = "", "NULL", "@StoreID") & ", "
            strQuery &= " @LocationID, "
            If sReasonID = "" Then
                strQuery &= " NULL, "
            Else
                strQuery &= " @ReasonID, "
            End If
            strQuery &= " " & IIf(sPharmaGrpID = "", "NULL", "@PharmaGrpID") & ", " & "@BatchNo, " _
            & "0, " & dblRejQty & ", "

            strQuery &= " 'R', 'Updated', 1 ,"
            strQuery &= IIf((Val(dblLandedrate) > 0), dblLandedrate, 0) * dblRejQty
            strQuery &= " )"

            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            ' Clearing before tracking keeps this method's parameters from colliding with those
            ' the tracking call adds.
            sqlcmd.Parameters.Clear()
            Call UpdateDocumentTracking(strNewID, "New", dtLoginDate, UserName, sqlcmd)
            ' The caller only stores this returned SQL text; nothing checks it.
            UpdateRejectionQty = strQuery

        Catch ex As Exception
            MyException = ex
        End Try

        mDataSet = Nothing
        sqlcmd = Nothing
        sqlDA = Nothing

        If Not (MyException Is Nothing) Then
            Throw New ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        End If
        MyException = Nothing
    End Function


    ''' <summary>
    ''' Purpose   : To Update sampling quantity
    ''' Inputs    : objConn
    ''' Output    : string
    ''' Called by : InsertData
    ''' </summary>
    ''' <param name="objConn"></param>
    ''' <param name="sqltrans"></param>
    ''' <param name="sStockID"></param>
    ''' <param name="sItemID"></param>
    ''' <param name="sPoID"></param>
    ''' <param name="sPharmaGrpID"></param>
    ''' <param name="sArID"></param>
    ''' <param name="sStoreID"></param>
    ''' <param name="dblSampleQty"></param>
    ''' <param name="dblLandedrate"></param>
    ''' <param name="CompanyID"></param>
    ''' <param name="FinancialYearID"></param>
    ''' <param name="LobID"></param>
    ''' <param name="UserName"></param>
    ''' <param name="LocationID"></param>
    ''' <param name="dtLoginDate"></param>
    ''' <param name="CompanyCurrencyID"></param>
    ''' <param name="strBatchID"></param>
    ''' <param name="UserID"></param>
    ''' <returns></returns>
    Private Function UpdateSampleQty(ByRef objConn As SqlClient.SqlConnection, ByRef sqltrans As SqlClient.SqlTransaction, ByVal sStockID As String _
    , ByVal sItemID As String, ByVal sPoID As String _
    , ByVal sPharmaGrpID As String, ByVal sArID As String _
    , ByVal sStoreID As String _
    , ByVal dblSampleQty As Double, ByVal dblLandedrate As Double _
    , ByVal CompanyID As String, ByVal FinancialYearID As String, ByVal LobID As String, ByVal UserName As String _
    , ByVal LocationID As String, ByVal dtLoginDate As Date, ByVal CompanyCurrencyID As String _
    , ByVal strBatchID As String, ByVal UserID As String) As String

        ' Records sampling for an approved AR. It creates an SPL document and one stock
        ' out-movement of the sampled quantity from the AR's store. It posts FA details when the
        ' inventory flag is set, and adds tracking, all inside the caller's transaction.
        Dim mMyException As Exception = Nothing
        Dim strNewID, strQuery As String
        Dim sqlDA As New SqlClient.SqlDataAdapter
        Dim sqlcmd As New SqlClient.SqlCommand

        Dim strNewStockID As String
        Dim dsSampl As dsSAMApproval
        Try
            strNewID = mobjCommon.GetNewID(objConn, sqltrans)
            Dim sampDocNoLastFinancialYear As Integer
            ' The helper supplies the next SPL number for the company, location and year.
            sampDocNoLastFinancialYear = CInt(mobjCommon.Get_Doc_ID(objConn, sqltrans, CompanyID, LocationID, "SPL", FinancialYearID, dtLoginDate, "", "", ""))

            With sqlcmd.Parameters
                .AddWithValue("@CompanyID", If(CompanyID, ""))
                .AddWithValue("@LocationID", If(LocationID, ""))
                .AddWithValue("@LobID", If(LobID, ""))
                .AddWithValue("@FinancialYearID", If(FinancialYearID, ""))
                .AddWithValue("@CompanyCurrencyID", If(CompanyCurrencyID, ""))
                .AddWithValue("@ItemID", If(sItemID, ""))
                .AddWithValue("@ArID", If(sArID, ""))
                .AddWithValue("@StoreID", If(sStoreID, ""))
                .AddWithValue("@PharmaGrpID", If(sPharmaGrpID, ""))
                .AddWithValue("@BatchID", If(strBatchID, ""))
            End With

            strQuery = ""
            strQuery = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType" _
            & " ,DocumentDate,DocumentNumber, CurrencyID, ExchangeRate, PreparedBy, PreparedDate, ApprovedBy, ApprovedDate, CreatedBy) VALUES(" _
            & " '" & strNewID & "', @CompanyID, @LocationID, @LobID, @FinancialYearID,'SPL'," _
            & " '" & dtLoginDate.ToString("MM/dd/yyyy") & "', " & sampDocNoLastFinancialYear & "" _
            & ", @CompanyCurrencyID, 1 " _
            & ", " & IIf(Trim(UserName) <> "", "'" & Trim(Replace(UserName, "'", "''")) & "'", "Null") _
            & ", '" & dtLoginDate.ToString("MM/dd/yyyy") & "'" _
            & ", " & IIf(Trim(UserName) <> "", "'" & Trim(Replace(UserName, "'", "''")) & "'", "Null") _
            & ", '" & dtLoginDate.ToString("MM/dd/yyyy") & "'" _
            & ", " & IIf(Trim(UserID) <> "", "'" & Trim(Replace(UserID, "'", "''")) & "'", "Null") & " )"

            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            '*****Code for inserting Sampling Qty into STOCK table *****

            strQuery = ""
            ' Unlike the rejection rows, this stock row gets its ID from the helper rather than
            ' from newid() in SQL.
            strNewStockID = mobjCommon.GetNewID(objConn, sqltrans)
            strQuery &= " INSERT INTO Stock (StockID,DocumentID,ProductID, productArID, StoreID,AccountID, "
            strQuery &= " StandardID,Batch,InQuantity, OutQuantity, Source,Status, isPosted,Cost)"
            strQuery &= " Values("
            strQuery &= " '" & strNewStockID & "', '" & strNewID & "', @ItemID, "
            strQuery &= " " & IIf(sArID = "", "NULL", "@ArID") & ", "
            strQuery &= " " & IIf(sStoreID = "", "NULL", "@StoreID") & ", "
            strQuery &= " @LocationID, "
            ' InQuantity is 0 and OutQuantity is the sampled quantity, with Source "S". Cost is
            ' landed rate × quantity with no floor, for example 105 × 2 = 210.
            strQuery &= " " & IIf(sPharmaGrpID = "", "NULL", "@PharmaGrpID") & ", @BatchID, 0, "
            strQuery &= dblSampleQty & ", "
            strQuery &= " 'S', 'Updated', 1 , "
            strQuery &= dblLandedrate * dblSampleQty
            strQuery &= " )"
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            ' The insert's parameters are cleared before the setting read and the FA call reuse
            ' the command.
            sqlcmd.Parameters.Clear()
            dsSampl = New dsSAMApproval
            strQuery = "Select ParamValue from ComParameter where ParamName = 'faPostingFromErpINV'"
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = sqltrans
            End With
            ' FA details for the SPL document are posted only when the faPostingFromErpINV setting
            ' compares equal to True. The login date is passed as text through CStr.
            If sqlcmd.ExecuteScalar = True Then
                dsSampl.InsertfaDetails(strNewID, "SPL", LocationID, CStr(dtLoginDate), UserName, sqlcmd, objConn)
            End If
            Call UpdateDocumentTracking(strNewID, "New", dtLoginDate, UserName, sqlcmd)
            UpdateSampleQty = "Successful"
        Catch ex As Exception
            mMyException = ex
        End Try
        If Not (mMyException Is Nothing) Then
            Throw New ApplicationException(mMyException.Message & vbCrLf & TypeName(Me) & ":" & mMyException.TargetSite.Name)
        End If
        mMyException = Nothing

    End Function


    ''' <summary>
    ''' Purpose   : To update potency mismatch problem
    ''' Output    : String
    ''' Called by : InsertData
    ''' </summary>
    ''' <param name="objConn"></param>
    ''' <param name="sqltrans"></param>
    ''' <param name="sStockID"></param>
    ''' <param name="sItemID"></param>
    ''' <param name="sPoID"></param>
    ''' <param name="sPharmaGrpID"></param>
    ''' <param name="sArID"></param>
    ''' <param name="sStoreID"></param>
    ''' <param name="dblOldPotency"></param>
    ''' <param name="dblNEwPotency"></param>
    ''' <param name="dblLandedrate"></param>
    ''' <param name="CompanyID"></param>
    ''' <param name="FinancialYearID"></param>
    ''' <param name="LobID"></param>
    ''' <param name="UserName"></param>
    ''' <param name="LocationID"></param>
    ''' <param name="dtLoginDate"></param>
    ''' <param name="CompanyCurrencyID"></param>
    ''' <param name="strBatchID"></param>
    ''' <param name="UserID"></param>
    ''' <returns></returns>
    Private Function UpdatePotencyMismatch(ByRef objConn As SqlClient.SqlConnection, ByRef sqltrans As SqlClient.SqlTransaction, ByVal sStockID As String _
     , ByVal sItemID As String, ByVal sPoID As String, ByVal sPharmaGrpID As String _
     , ByVal sArID As String, ByVal sStoreID As String _
     , ByVal dblOldPotency As Double, ByVal dblNEwPotency As Double, ByVal dblLandedrate As Double, ByVal CompanyID As String, ByVal FinancialYearID As String, ByVal LobID As String _
     , ByVal UserName As String, ByVal LocationID As String, ByVal dtLoginDate As Date, ByVal CompanyCurrencyID As String _
     , ByVal strBatchID As String, ByVal UserID As String) As String

        ' Adjusts an AR's stock for a change in potency. It creates a document numbered in the PTM
        ' series and one stock row whose in or out quantity scales the AR balance by the relative
        ' change in potency.
        Dim MyException As Exception = Nothing
        Dim strNewID, strQuery As String
        Dim sqlDA As New SqlClient.SqlDataAdapter
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim PMDocNoThisFinancialYear As Integer
        Dim strNewStockID As String
        Dim dbpotency As Double
        Dim dblInQty, dblOutQty As Double
        Try
            strNewID = mobjCommon.GetNewID(objConn, sqltrans)
            ' The document number comes from the PTM series for the company, location and year.
            PMDocNoThisFinancialYear = CInt(mobjCommon.Get_Doc_ID(objConn, sqltrans, CompanyID, LocationID, "PTM", FinancialYearID, dtLoginDate, "", "", ""))
            With sqlcmd.Parameters
                .AddWithValue("@CompanyID", If(CompanyID, ""))
                .AddWithValue("@LocationID", If(LocationID, ""))
                .AddWithValue("@LobID", If(LobID, ""))
                .AddWithValue("@FinancialYearID", If(FinancialYearID, ""))
                .AddWithValue("@CompanyCurrencyID", If(CompanyCurrencyID, ""))
                .AddWithValue("@ItemID", If(sItemID, ""))
                .AddWithValue("@ArID", If(sArID, ""))
                .AddWithValue("@StoreID", If(sStoreID, ""))
                .AddWithValue("@PharmaGrpID", If(sPharmaGrpID, ""))
                .AddWithValue("@BatchID", If(strBatchID, ""))
            End With
            strQuery = ""
            strQuery = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType" _
            & " ,DocumentDate,DocumentNumber, CurrencyID, ExchangeRate, PreparedBy, PreparedDate, ApprovedBy, ApprovedDate, CreatedBy) VALUES(" _
            & " '" & strNewID & "', @CompanyID, @LocationID, @LobID, @FinancialYearID,'SPL'," _
            & " '" & dtLoginDate.ToString("MM/dd/yyyy") & "', " & PMDocNoThisFinancialYear & "" _
            & ", @CompanyCurrencyID, 1 " _
            & ", " & IIf(Trim(UserName) <> "", "'" & Trim(Replace(UserName, "'", "''")) & "'", "Null") _
            & ", '" & dtLoginDate.ToString("MM/dd/yyyy") & "'" _
            & ", " & IIf(Trim(UserName) <> "", "'" & Trim(Replace(UserName, "'", "''")) & "'", "Null") _
            & ", '" & dtLoginDate.ToString("MM/dd/yyyy") & "'" _
            & ", " & IIf(Trim(UserID) <> "", "'" & Trim(Replace(UserID, "'", "''")) & "'", "Null") & " )"

            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            'Code for inserting Potencymismatch Qty to STOCK table 
            strQuery = "select BalanceQty from ProductAR where ProductArID = @ArID"
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = sqltrans
                dbpotency = CDbl(.ExecuteScalar)
            End With
            ' Lower potency takes stock out: balance × (old − new) / old, for example 1000 × (98 −
            ' 95) / 98 ≈ 30.61. Higher potency adds stock: balance × (new − old) / old, for
            ' example 1000 × (100 − 98) / 98 ≈ 20.41.
            If dblOldPotency > dblNEwPotency Then
                'potency mismatchwithin potency ranges
                dblOutQty = dbpotency * (dblOldPotency - dblNEwPotency) / dblOldPotency
            Else
                'Added potency
                dblInQty = dbpotency * (dblNEwPotency - dblOldPotency) / dblOldPotency
            End If

            ' The new stock row references this method's document and AR.
            strNewStockID = mobjCommon.GetNewID(objConn, sqltrans)
            strQuery = " INSERT INTO Stock (StockID,DocumentID,ProductID, productArID, StoreID,AccountID, "
            strQuery &= " StandardID,Batch,InQuantity, OutQuantity, Source,Status, isPosted,Cost)"
            strQuery = strQuery & " Values("
            strQuery &= " '" & strNewStockID & "', '" & strNewID & "', @ItemID, "
            strQuery &= " " & IIf(sArID = "", "NULL", "@ArID") & ", "
            strQuery &= " " & IIf(sStoreID = "", "NULL", "@StoreID") & ", "
            strQuery &= " @LocationID, "
            strQuery &= " " & IIf(sPharmaGrpID = "", "NULL", "@PharmaGrpID") & ", @BatchID,"
            ' Only one of the two quantities is set, and the other keeps its default of 0. Cost is
            ' landed rate × the absolute difference, for example 105 × 30.61 ≈ 3214.
            strQuery &= dblInQty & ", " & dblOutQty & ", "
            strQuery &= " 'S', 'Updated', 1 , "
            strQuery &= dblLandedrate * Math.Abs(dblInQty - dblOutQty)
            strQuery &= " )"
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            sqlcmd.Parameters.Clear()
            ' Parameters were cleared just before, so the tracking call starts from an empty
            ' parameter list on the shared command.
            Call UpdateDocumentTracking(strNewID, "New", dtLoginDate, UserName, sqlcmd)
            UpdatePotencyMismatch = "Successful"
        Catch ex As Exception
            MyException = ex
        End Try
        If Not (MyException Is Nothing) Then
            Throw New ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        End If
        MyException = Nothing
    End Function

End Class
