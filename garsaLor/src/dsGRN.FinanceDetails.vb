' Posts the finance side of a goods receipt through the caller's SqlCommand. It reads stock cost,
' GRN data, GRN definition accounts and the accounting period into one DataSet. It then has
' CreateDataset and addFaheaderInfo build header and GL tables, fills them with balanced debit and
' credit rows, and passes the set to dsFaCommon.SaveFinanceData. Every method overwrites the
' shared command's text, type and parameters, so callers must set them again after a call.
' Failures are caught and rethrown as ApplicationException carrying the message, the class name
' and the failing method's name. insertCreditDetails and ValidateProcDC are separate checks that
' post nothing themselves.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Partial Public Class dsGRN
#Region " Member Variables "

#End Region

#Region " Constructors & Destructors "


#End Region
#Region "Check Process DC Qty"

    ''' <summary>
    ''' Sums InQuantity minus OutQuantity in ProcessDC for one location, supplier and product, and
    ''' throws when that balance is not positive. The result reaches the caller only as an exception
    ''' or its absence. For example, In 10 and Out 10 give 0 and the call throws.
    ''' </summary>
    Private Function ValidateProcDC(ByVal SqlCommand As SqlCommand, ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction, ByVal strLOCId As String, ByVal strSuppID As String, ByVal strProdArID As String)
        Dim Ex As Exception = Nothing
        Dim sqlCmd As SqlCommand
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter()
        Dim dsProcDC As New DataSet

        Dim strSql As String
        Dim result As String
        Dim Qty As Double
        Try
            strSql = "select isnull(SUM(InQuantity-OutQuantity),0) as Qty from ProcessDC where LocationID=@LocationID "
            strSql += " and SupplierID=@SupplierID and ProductArID=@ProductArID "
            ' The passed-in command is reused, and its connection and transaction are set so that
            ' the query runs inside the caller's transaction.
            sqlCmd = SqlCommand
            With sqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = SqlTrans
                ' Parameters left from earlier uses of the shared command are cleared so the three
                ' names below are not added twice.
                .Parameters.Clear()
                ' A Nothing argument is sent as an empty string so that each parameter always
                ' carries a value.
                .Parameters.AddWithValue("@LocationID", If(strLOCId, ""))
                .Parameters.AddWithValue("@SupplierID", If(strSuppID, ""))
                .Parameters.AddWithValue("@ProductArID", If(strProdArID, ""))
            End With
            sqlDA.SelectCommand = SqlCommand
            sqlDA.Fill(dsProcDC, "dsDC")
            sqlCmd = Nothing
            ' Because isnull wraps the aggregate, the query returns one row with a non-null Qty.
            ' If no row came back, Qty would stay 0 and the check below would throw.
            If dsProcDC.Tables("dsDC").Rows.Count > 0 Then
                If Not IsNothing(dsProcDC.Tables("dsDC").Rows(0)("Qty")) Then
                    If Not IsDBNull(dsProcDC.Tables("dsDC").Rows(0)("Qty")) Then
                        Qty = dsProcDC.Tables("dsDC").Rows(0)("Qty")
                    Else
                        Qty = 0.0
                    End If
                Else
                    Qty = dsProcDC.Tables("dsDC").Rows(0)("Qty")
                End If
            End If
            ' A zero or negative balance is rejected. For example, In 5 and Out 7 give -2, so the
            ' call throws "NO", which is then wrapped below.
            If Qty <= 0 Then
                Throw New Exception("NO")
            End If
        Catch ex1 As Exception
            Ex = ex1
        End Try

        ' The exception is rethrown outside the Try so that it is wrapped once, with the message,
        ' a newline, the class name and the method that failed.
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Function
#End Region

#Region "Get PoCurrency"
    ''' <summary>
    ''' Reads the currency of the Document behind a purchase order through a nested select. It runs
    ''' on the caller's command with whatever connection and transaction that command already has.
    ''' </summary>
    Private Function getPoCurrency(ByVal strPoID As String, ByVal sqlcmd As SqlCommand) As String
        Dim Ex As Exception = Nothing
        Dim PoCurrencyId As String
        Try
            Dim strSql As String
            strSql = "select currencyID from Document where DocumentID = (Select DocumentID from PurchaseOrder where purchaseorderid =@PurchaseOrderID )"
            sqlcmd.CommandText = strSql
            ' Only this parameter is added, and it is removed again after the query, so other
            ' parameters on the shared command stay in place. A Nothing order ID is sent as an
            ' empty string.
            Dim prmPoID As SqlParameter = sqlcmd.Parameters.AddWithValue("@PurchaseOrderID", If(strPoID, ""))
            ' ExecuteScalar gives Nothing when no document row matches, and that Nothing is what
            ' the method returns.
            PoCurrencyId = sqlcmd.ExecuteScalar
            sqlcmd.Parameters.Remove(prmPoID)
        Catch ex1 As Exception
            Ex = ex1
        End Try
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + Ex.TargetSite.Name)
        End If
        Ex = Nothing
        Return PoCurrencyId
    End Function
#End Region

#Region "    INSERT NEW FXED ASSETS DETAILS     "

    ''' <summary>
    ''' Posts the total stock cost of a GRN as a two-line entry: a credit to the definition's
    ''' purchase account and a debit to its inventory control account. No charge or analysis rows
    ''' are built. Nothing is posted when the cost is zero.
    ''' </summary>
    Private Sub insertFaDetailsStm(ByVal drDocument As DataRow, ByVal sqlcmd As SqlCommand, ByVal strDocumentID As String, ByVal strGrnDefinationID As String, ByVal strGrnNo As String)
        Dim Ex As Exception = Nothing
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter()
        Dim ItemType As String
        Dim amount As Double
        Dim Value As Double
        Dim sql As String
        Dim GrndataID As String
        Try
            Dim dtChargValue As New DataTable
            Dim dsFaData As New DataSet
            Dim grnanalID As String
            Dim faDocID As String = ""


            ' Without wildcards in the ID, LIKE acts as equality here. isnull turns "no stock
            ' rows" into 0, which makes the method exit early.
            sql = " SELECT isnull(SUM(Cost),0) as cost "
            sql = sql & " FROM Stock"
            sql = sql & " WHERE (DocumentID LIKE @DocumentID)"

            sqlcmd.CommandText = sql
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
            amount = sqlcmd.ExecuteScalar

            If amount = 0 Then
                Exit Sub
            End If
            ' The IDs are cast to varchar so they arrive as strings. Rows(0) needs a GrnData row
            ' for the document, otherwise the index error is wrapped and rethrown.
            sql = " SELECT cast(GRNDataID as varchar(50)) as GRNDataID, cast(FaDocumentID as varchar(50)) as FaDocumentID from GrnData where documentID =@DocumentID "
            sqlcmd.CommandText = sql
            sqlDA.SelectCommand = sqlcmd
            sqlDA.Fill(dsFaData, "GrnData")
            Dim drgrndata As DataRow = dsFaData.Tables("GrnData").Rows(0)
            GrndataID = drgrndata("GRNDataID")

            ' A null FaDocumentID leaves faDocID as an empty string for addFaheaderInfo.
            If Not IsDBNull(drgrndata("FaDocumentID")) Then faDocID = drgrndata("FaDocumentID")
            drgrndata = Nothing

            sql = "select InvCntlAccountID,PurchaseAccountID from GrnDefination where GrnDefinationID =@GrnDefinationID"
            sqlcmd.CommandText = sql
            ' The @DocumentID parameter stays on the command, so parameters pile up across these
            ' queries until they are cleared after the period lookup.
            sqlcmd.Parameters.AddWithValue("@GrnDefinationID", If(strGrnDefinationID, ""))
            sqlDA.SelectCommand = sqlcmd
            sqlDA.Fill(dsFaData, "GrnDef")


            sql = " SELECT     YearPeriodID, PERIODID, LocationID"
            sql = sql + "  FROM comMonthMstr"
            sql = sql + "  WHERE   (LocationID LIKE @LocationID) "
            sql = sql & "  and  (@LoginDate BETWEEN FROMDATE AND UPTO_DATE) "
            sqlcmd.CommandText = sql
            sqlcmd.Parameters.AddWithValue("@LocationID", drDocument("LocationID").ToString())
            ' The login date goes in as a month-first string, and the period whose FROMDATE to
            ' UPTO_DATE range contains it is chosen. Rows(0) below needs such a period to exist
            ' for the location.
            sqlcmd.Parameters.AddWithValue("@LoginDate", CDate(drDocument("LoginDate")).ToString("MM/dd/yyyy"))
            sqlDA.SelectCommand = sqlcmd
            sqlDA.Fill(dsFaData, "comMonthMStr")
            sqlcmd.Parameters.Clear()
            ' After this call, dsFaData must contain the HDR and GLDR tables, because the lines
            ' that follow read both.
            CreateDataset(dsFaData)
            Dim strYearPeriodID As String = dsFaData.Tables("comMonthMStr").Rows(0)("YearPeriodID").ToString
            addFaheaderInfo(dsFaData.Tables("HDR"), drDocument, strGrnNo, faDocID, GrndataID, strYearPeriodID)

            Dim drgl As DataRow
            ' Both lines carry the same amount, so the entry balances. For example, a cost of 1500
            ' gives a purchase-account credit of 1500 and an inventory-control debit of 1500.
            drgl = dsFaData.Tables("GLDR").NewRow()
            With drgl
                .Item("AccountType") = "GLDR"
                .Item("AccountID") = dsFaData.Tables("GrnDef").Rows(0)("PurchaseAccountID")
                .Item("TdsValue") = 0
                .Item("credit") = amount
                .Item("Debit") = 0
                .Item("Narration") = ""

            End With
            dsFaData.Tables("GLDR").Rows.Add(drgl)

            drgl = dsFaData.Tables("GLDR").NewRow()
            With drgl
                .Item("AccountType") = "GLDR"
                .Item("AccountID") = dsFaData.Tables("GrnDef").Rows(0)("InvCntlAccountID")
                .Item("TdsValue") = 0
                .Item("credit") = 0
                .Item("Debit") = amount
                .Item("Narration") = ""
                dsFaData.Tables("GLDR").Rows.Add(drgl)
            End With
            Dim faintr As New dsFaTransaction
            ' The set is saved with the matched period's PERIODID on the same shared command, so
            ' it joins whatever transaction that command carries.
            dsFaCommon.SaveFinanceData(dsFaData, sqlcmd, dsFaData.Tables("comMonthMStr").Rows(0)("PERIODID"), False)

        Catch ex1 As Exception
            Ex = ex1
        End Try


        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Sub

    ''' <summary>
    ''' Posts a GRN's charges to GL. Each charge row from the stored procedures is converted at its
    ''' exchange rate and merged by account into GLDR, and analysis rows are added too. A final
    ''' purchase-account line balances the entry. Nothing is posted when the stock cost is zero.
    ''' </summary>
    Public Sub insertFaDetails(ByVal drDocument As DataRow, ByVal sqlcmd As SqlCommand, ByVal strDocumentID As String, ByVal strGrnDefinationID As String, ByVal strGrnNo As String)
        Dim Ex As Exception = Nothing
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter()
        Dim ItemType As String
        Dim amount As Double
        Dim Value As Double
        Dim sql As String
        Dim GrndataID As String
        Try
            Dim dtChargValue As New DataTable
            Dim dsFaData As New DataSet
            Dim grnanalID As String
            Dim faDocID As String = ""


            sql = " SELECT isnull(SUM(Cost),0) as cost "
            sql = sql & " FROM Stock"
            sql = sql & " WHERE (DocumentID LIKE @DocumentID)"

            sqlcmd.CommandText = sql
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
            amount = sqlcmd.ExecuteScalar

            If amount = 0 Then
                Exit Sub
            End If
            sql = " SELECT cast(GRNDataID as varchar(50)) as GRNDataID, cast(FaDocumentID as varchar(50)) as FaDocumentID from GrnData where documentID =@DocumentID "
            sqlcmd.CommandText = sql
            sqlDA.SelectCommand = sqlcmd
            sqlDA.Fill(dsFaData, "GrnData")
            Dim drgrndata As DataRow = dsFaData.Tables("GrnData").Rows(0)
            GrndataID = drgrndata("GRNDataID")

            If Not IsDBNull(drgrndata("FaDocumentID")) Then faDocID = drgrndata("FaDocumentID")
            drgrndata = Nothing

            sql = "select InvCntlAccountID,PurchaseAccountID from GrnDefination where GrnDefinationID =@GrnDefinationID"
            sqlcmd.CommandText = sql
            sqlcmd.Parameters.AddWithValue("@GrnDefinationID", If(strGrnDefinationID, ""))
            sqlDA.SelectCommand = sqlcmd
            sqlDA.Fill(dsFaData, "GrnDef")


            sql = " SELECT     YearPeriodID, PERIODID, LocationID"
            sql = sql + "  FROM comMonthMstr"
            sql = sql + "  WHERE   (LocationID LIKE @LocationID) "
            sql = sql & "  and  (@LoginDate BETWEEN FROMDATE AND UPTO_DATE) "
            sqlcmd.CommandText = sql
            sqlcmd.Parameters.AddWithValue("@LocationID", drDocument("LocationID").ToString())
            sqlcmd.Parameters.AddWithValue("@LoginDate", CDate(drDocument("LoginDate")).ToString("MM/dd/yyyy"))
            sqlDA.SelectCommand = sqlcmd
            sqlDA.Fill(dsFaData, "comMonthMStr")
            ' Unlike insertFaDetailsStm, the parameters are not cleared here. The Clear before the
            ' first stored procedure call below removes the leftovers.
            CreateDataset(dsFaData)
            Dim strYearPeriodID As String = dsFaData.Tables("comMonthMStr").Rows(0)("YearPeriodID").ToString
            addFaheaderInfo(dsFaData.Tables("HDR"), drDocument, strGrnNo, faDocID, GrndataID, strYearPeriodID)


            Dim StrGrnDataID As String
            ' The ID is wrapped in literal quote characters, so an ID X is sent as 'X' to both
            ' procedures.
            StrGrnDataID = "'" & strDocumentID & "'"
            With sqlcmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                .Parameters.Add(New SqlParameter("@DocIDs", StrGrnDataID))
                .CommandText = "spFaGetPurchaseBookingGrnItem"
                sqlDA.SelectCommand = sqlcmd
                sqlDA.Fill(dsFaData, "Item")

                ' The second procedure fills ItemCharge, which drives the GL loop. It is called
                ' with @import 0 and @Provision 1.
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                .Parameters.Add(New SqlParameter("@DocIDs", StrGrnDataID))
                .Parameters.Add(New SqlParameter("@import", 0))
                .Parameters.Add(New SqlParameter("@Provision", 1))
                .CommandText = "spFaGetPurchaseBookingGrnBillElem"
                sqlDA.SelectCommand = sqlcmd
                sqlDA.Fill(dsFaData, "ItemCharge")
            End With

            ValidateItemCharges(dsFaData.Tables("ItemCharge"))
            Dim PArmValue As String

            ' The parameter value is read once and handed to UpdateGlAnalysisTbl for every charge
            ' row. It is Nothing if the parameter row is missing.
            sql = "Select Paramvalue from comparameter where paramname ='LobIDforGRNPSJVAnalysis'"
            ' CommandType has to go back to Text, otherwise this SQL would be run as a stored
            ' procedure name.
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = sql
            PArmValue = sqlcmd.ExecuteScalar


            Dim i As Integer
            Dim EachItemChargRow As DataRow
            Dim exchangrate As Double
            For i = 0 To dsFaData.Tables("ItemCharge").Rows.Count - 1
                ' The GLDR view is filtered to the charge's account so that charges to the same
                ' account fold into one row instead of adding a new one.
                dsFaData.Tables("GLDR").DefaultView.RowFilter = " AccountID = '" & dsFaData.Tables("ItemCharge").Rows(i)("AccountID").ToString & "'"
                ' The rate is resolved per charge row against the Item table, so the charges in
                ' one GRN can use different rates.
                exchangrate = GetExchangeRate(dsFaData.Tables("ItemCharge").Rows(i), dsFaData.Tables("Item"))
                If dsFaData.Tables("GLDR").DefaultView.Count = 0 Then
                    EachItemChargRow = dsFaData.Tables("GLDR").NewRow()
                    With EachItemChargRow
                        .Item("AccountType") = "GLDR"
                        .Item("AccountID") = dsFaData.Tables("ItemCharge").Rows(i)("AccountID")
                        .Item("TdsValue") = 0

                        ' A null DebitCredit means the product type and charge have no mapping.
                        ' The exception names both, and it uses the unfiltered ItemCharge view,
                        ' whose index i matches Rows(i).
                        If IsDBNull(dsFaData.Tables("ItemCharge").Rows(i)("DebitCredit")) Then
                            Throw New ApplicationException(vbCrLf & "CHARGES NOT MAPPED FOR " & vbCrLf & " PRODUCT TYPE:" & dsFaData.Tables("ItemCharge").DefaultView.Item(i).Item("ProductType") & vbCrLf & " PURCHASE CHARGE:" & dsFaData.Tables("ItemCharge").Rows(i)("PurchaseChargeName") & vbCrLf & " PLEASE CONTACT YOUR HEADOFFICE")
                        End If
                        ' A non-"D" charge is stored as a negative debit, and the sign is turned
                        ' into a credit later. For example, BillAmt 100 at rate 1.5 gives Debit
                        ' -150.00.
                        If dsFaData.Tables("ItemCharge").Rows(i).Item("DebitCredit") = "D" Then
                            .Item("Debit") = Math.Round(Val(dsFaData.Tables("ItemCharge").Rows(i).Item("BillAmt")) * exchangrate, 2)
                            .Item("credit") = 0
                        Else
                            .Item("credit") = 0
                            .Item("Debit") = Math.Round(-Val(dsFaData.Tables("ItemCharge").Rows(i).Item("BillAmt")) * exchangrate, 2)
                        End If
                        ' FormatNumber rounds both columns to two decimal places.
                        .Item("Debit") = FormatNumber(.Item("Debit"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

                        .Item("credit") = FormatNumber(.Item("credit"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

                        .Item("Narration") = ""
                    End With
                    dsFaData.Tables("GLDR").Rows.Add(EachItemChargRow)
                Else
                    ' An existing row for the account accumulates the signed, converted amount and
                    ' is rounded again. For example, an existing 200 plus a "D" charge of 50 at
                    ' rate 2 gives 300.
                    With dsFaData.Tables("GLDR").DefaultView.Item(0)
                        If dsFaData.Tables("ItemCharge").Rows(i).Item("DebitCredit") = "D" Then
                            .Item("Debit") += Val(dsFaData.Tables("ItemCharge").Rows(i).Item("BillAmt")) * exchangrate
                        Else
                            .Item("Debit") -= Val(dsFaData.Tables("ItemCharge").Rows(i).Item("BillAmt")) * exchangrate
                        End If
                        .Item("Debit") = Math.Round(.Item("Debit"), 2)
                    End With
                End If

                ' Each charge also adds its share to the Anal table, at the same exchange rate.
                UpdateGlAnalysisTbl(dsFaData.Tables("ItemCharge").Rows(i), dsFaData.Tables("Anal"), PArmValue, exchangrate)
            Next
            Dim creditValue As Double = 0
            Dim glitemrow As DataRow
            Dim count As Integer
            ' Debits and credits are normalized so neither column stays negative, and creditValue
            ' collects the net debit. For example, rows with Debit 300 and Debit -150 become Debit
            ' 300 and Credit 150, so creditValue is 150.
            For count = 0 To dsFaData.Tables("GLDR").Rows.Count - 1
                glitemrow = dsFaData.Tables("GLDR").Rows(count)
                If glitemrow("Debit") < 0 Then
                    glitemrow("Credit") = -glitemrow("Debit")
                    glitemrow("Debit") = 0
                End If
                If glitemrow("Credit") < 0 Then
                    glitemrow("Debit") = -glitemrow("Credit")
                    glitemrow("Credit") = 0
                End If
                creditValue = creditValue + glitemrow("Debit") - (glitemrow("Credit"))
            Next
            ' Analysis amounts are stored as absolute values whatever their sign from the charge
            ' loop.
            For count = 0 To dsFaData.Tables("Anal").Rows.Count - 1
                dsFaData.Tables("Anal").Rows(count)("Amount") = Math.Abs(Val(dsFaData.Tables("Anal").Rows(count)("Amount")))
            Next
            Dim drgrn As DataRow

            ' The purchase account is credited with the net debit so that the entry balances. In
            ' the example, this gives 300 of debits against 150 plus 150 of credits.
            drgrn = dsFaData.Tables("GLDR").NewRow()
            With drgrn
                .Item("AccountType") = "GLDR"
                .Item("AccountID") = dsFaData.Tables("GrnDef").Rows(0)("PurchaseAccountID")
                .Item("TdsValue") = 0
                .Item("credit") = creditValue
                .Item("Debit") = 0
                .Item("Narration") = ""
            End With
            dsFaData.Tables("GLDR").Rows.Add(drgrn)

            ' Item charges are validated again after the GL loop, just before saving.
            ValidateItemCharges(dsFaData.Tables("ItemCharge"))
            Dim faintr As New dsFaTransaction
            dsFaCommon.SaveFinanceData(dsFaData, sqlcmd, dsFaData.Tables("comMonthMStr").Rows(0)("PERIODID"), False)


        Catch ex1 As Exception
            Ex = ex1
        End Try


        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Sub
    ''' <summary>
    ''' Computes two received-quantity-prorated sums over a GRN's analysis rows and runs a crediting
    ''' stored procedure for each sum that is positive. Each row counts as Value divided by
    ''' ChallanQty, times ReceivedQty minus RejectQty. For example, Value 100, challan 10, received
    ''' 8 and reject 1 give 70.
    ''' </summary>
    Public Sub insertCreditDetails(ByVal sqlcmd As SqlCommand, ByVal strDocumentID As String)
        Dim Ex As Exception = Nothing
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter()
        Dim ItemType As String
        Dim Value1 As Double
        Dim Value As Double
        Dim sql As String
        Try
            sql = "  Select isnull(SUM(  (grnanalysis.Value/ StockPurchase.ChallanQty ) * (StockPurchase.ReceivedQty-RejectQty)),0 ) from "
            sql = sql + "  GRndefination inner join GRNData on grndata.GRNDefinationID=GRNDefination.GrnDefinationID"
            sql = sql + "  inner join stock on stock.DocumentID=GRNData.DocumentID"
            sql = sql + "  inner join StockPurchase on Stock.StockID=StockPurchase.StockID"
            sql = sql + "  inner join GrnAnalysis on GrnAnalysis.StockPurchaseID=StockPurchase.StockPurchaseID"
            sql = sql + "  inner join product on product.ProductID=stock.ProductID"
            sql = sql + "  inner join ProductType on product.ProductTypeID=ProductType.ProductTypeID"
            ' The first sum covers only analysis rows on one fixed account, skips one fixed GRN
            ' definition, and counts only GRNs whose status is 'updated' or 'Bill Passed'. A row
            ' with ChallanQty 0 makes SQL Server raise a divide-by-zero error, which is wrapped
            ' below.
            sql = sql + "  where  GrnAnalysis.AccountID='1F74455A-CB28-4664-A5D4-0AB992B79B00' and grndata.DocumentID=@DocumentID and "
            sql = sql + "  GrnDefination.GrnDefinationID<>'DB4869A5-AA35-4ABB-A695-5B5D4D21EEF9' and grndata.status in ('updated', 'Bill Passed')"
            sqlcmd.CommandText = sql
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
            Value = sqlcmd.ExecuteScalar
            ' The procedure receives only the document ID, so it is called only when the prorated
            ' sum above is positive.
            If Value > 0 Then
                With sqlcmd
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Clear()
                    .Parameters.Add(New SqlParameter("@RefID", strDocumentID))
                    .CommandText = "SPInsertVatCredit"
                    .ExecuteNonQuery()

                End With
            End If
            ' The second sum takes the opposite account condition, and it counts only products
            ' whose type has a faChargesMstr row for one fixed charge ID.
            sql = "  Select isnull(SUM(  (grnanalysis.Value/ StockPurchase.ChallanQty ) * (StockPurchase.ReceivedQty-RejectQty)),0 ) from "
            sql = sql + "  GRndefination inner join GRNData on grndata.GRNDefinationID=GRNDefination.GrnDefinationID"
            sql = sql + "  inner join stock on stock.DocumentID=GRNData.DocumentID"
            sql = sql + "  inner join StockPurchase on Stock.StockID=StockPurchase.StockID"
            sql = sql + "  inner join GrnAnalysis on GrnAnalysis.StockPurchaseID=StockPurchase.StockPurchaseID"
            sql = sql + "  inner join product on product.ProductID=stock.ProductID"
            sql = sql + "  inner join faChargesMstr on faChargesMstr.ProductTypeID=product.ProductTypeID and PurchaseChargeID='445EA474-C95B-11D7-9313-0050BA8C68AC'"
            sql = sql + "  where  GrnAnalysis.AccountID<>'1F74455A-CB28-4664-A5D4-0AB992B79B00' and grndata.DocumentID=@DocumentID and "
            sql = sql + "  GrnDefination.GrnDefinationID<>'DB4869A5-AA35-4ABB-A695-5B5D4D21EEF9' and grndata.status in ('updated', 'Bill Passed')"
            ' The command type has to be reset to Text here, because the call above left it set to
            ' StoredProcedure.
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
            sqlcmd.CommandText = sql
            Value1 = sqlcmd.ExecuteScalar
            sqlcmd.Parameters.Clear()
            If Value1 > 0 Then
                sql = "   Select ProductType.InvtAccID from GrnDefination "
                sql = sql + "  inner join GRNData on grndata.GRNDefinationID=GRNDefination.GrnDefinationID"
                sql = sql + "  inner join stock on stock.DocumentID=GRNData.DocumentID"
                sql = sql + "  inner join StockPurchase on Stock.StockID=StockPurchase.StockID"
                sql = sql + "  inner join GrnAnalysis on GrnAnalysis.StockPurchaseID=StockPurchase.StockPurchaseID"
                sql = sql + "  inner join product on product.ProductID=stock.ProductID"
                sql = sql + "  inner join faChargesMstr on faChargesMstr.ProductTypeID=product.ProductTypeID and PurchaseChargeID='445EA474-C95B-11D7-9313-0050BA8C68AC'"
                sql = sql + "  where GrnDefination.GrnDefinationID<>'DB4869A5-AA35-4ABB-A695-5B5D4D21EEF9'"
                sql = sql + "  and GRNData.DocumentID=@DocumentID and GrnAnalysis.AccountID<>'1F74455A-CB28-4664-A5D4-0AB992B79B00'"
                sql = sql + "  and ProductType.InvtAccID is null "
                With sqlcmd
                    ' The procedure runs for the document only when the second sum is positive.
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Clear()
                    .Parameters.Add(New SqlParameter("@RefID", strDocumentID))
                    .CommandText = "SPInsertExciseCredit"
                    .ExecuteNonQuery()
                End With
            End If
        Catch ex1 As Exception
            Ex = ex1
        End Try


        ' Any failure in either query or procedure is wrapped with the class and method name, and
        ' the whole method fails as one.
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Sub
#End Region
End Class
