' Builds the working tables for a purchase journal voucher raised from a GRN and fills them from
' the GRN's charge rows. CreateDataset defines the HDR, GLDR, Anal, AnalDtls, TDS and Tax tables;
' addFaheaderInfo and UpdateGlAnalysisTbl write into columns shaped like HDR and Anal.
' ValidateItemCharges rejects charge rows that lack a GL account, and GetExchangeRate picks the
' rate each charge is converted with. GetPlantID, GetDefaultCurrency and GetLandedCost read SQL
' Server through the caller's connection or command, so they run inside its transaction. Each
' method catches any exception and rethrows an ApplicationException that appends the class name
' and failing method name.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Partial Public Class dsGRN
    ''' <summary>
    ''' Merges one charge row into the analysis table, keyed by AccountID plus four cost-centre
    ''' levels. A new key adds a row and a known key adds to its Amount. Debits are added and
    ''' credits subtracted, so Amount is a signed net. A charge whose Level1 is null is skipped
    ''' entirely.
    ''' </summary>
    Private Sub UpdateGlAnalysisTbl(ByVal drItemCharge As DataRow, ByVal dtAnal As DataTable, ByVal strLobID As String, ByVal dblExchangeRate As Double)
        Dim dr As DataRow
        Dim ErrObj As Exception = Nothing


        Try

            With drItemCharge
                'code for update/addition in Analysis
                If Not IsDBNull(.Item("Level1")) Then
                    ' A null Level2, Level3 or Level4 gives "" through ToString. New rows store ""
                    ' for a null level, so a later charge with the same null levels finds the
                    ' earlier row instead of adding a second one.
                    dtAnal.DefaultView.RowFilter = " AccountID = '" & _
                    .Item("AccountID").ToString & "' and " & _
                    "CostCenterGroupCode = '" & .Item("Level1").ToString & _
                    "' and " & " CostCenterCode = '" & .Item("Level2").ToString & _
                    "' and GroupLevel1Code  ='" & .Item("Level3").ToString & _
                    "' and GroupLevel2Code ='" & .Item("Level4").ToString & "'"
                    ' No row has this key yet, so a new analysis row is built. Its columns that
                    ' are not set here keep the defaults CreateDataset gives them.
                    If dtAnal.DefaultView.Count = 0 Then
                        dr = dtAnal.NewRow
                        dr("AccountID") = .Item("AccountID")
                        dr("LOBID") = strLobID
                        dr("CostCenterGroupCode") = .Item("Level1").ToString
                        dr("CostCenterGroupName") = .Item("Level1Name").ToString
                        If Not IsDBNull(.Item("Level2")) Then
                            dr("CostCenterCode") = .Item("Level2")
                            dr("CostCenterName") = .Item("Level2Name")
                        Else
                            dr("CostCenterCode") = ""
                            dr("CostCenterName") = ""
                        End If


                        If Not IsDBNull(.Item("Level3")) Then
                            dr("GroupLevel1Code") = .Item("Level3")
                            dr("GroupLevel1Name") = .Item("Level3Name")
                        Else
                            dr("GroupLevel1Code") = ""
                            dr("GroupLevel1Name") = ""
                        End If

                        If Not IsDBNull(.Item("Level4")) Then
                            dr("GroupLevel2Code") = .Item("Level4")
                            dr("GroupLevel2Name") = .Item("Level4Name")
                        Else
                            dr("GroupLevel2Code") = ""
                            dr("GroupLevel2Name") = ""
                        End If

                        ' Option Strict Off makes this a late-bound comparison. Any value other
                        ' than "D" is treated as a credit.
                        If drItemCharge.Item("DebitCredit") = "D" Then
                            ' Val reads the leading number of BillAmt, and text with no number
                            ' gives 0. For example, BillAmt 100 at rate 1.5 stores 150 as a debit,
                            ' or -150 through the Else branch as a credit.
                            dr("Amount") = Val(drItemCharge.Item("BillAmt")) * dblExchangeRate
                        Else
                            dr("Amount") = 0 - Val(drItemCharge.Item("BillAmt")) * dblExchangeRate
                        End If
                        dtAnal.Rows.Add(dr)
                    Else
                        ' Only the first matching row in the view is updated. The RowFilter stays
                        ' set on dtAnal's default view after the method returns.
                        If drItemCharge.Item("DebitCredit") = "D" Then
                            dtAnal.DefaultView.Item(0)("Amount") = dtAnal.DefaultView.Item(0)("Amount") + Val(drItemCharge.Item("BillAmt")) * dblExchangeRate
                        Else
                            dtAnal.DefaultView.Item(0)("Amount") = dtAnal.DefaultView.Item(0)("Amount") - Val(drItemCharge.Item("BillAmt")) * dblExchangeRate
                        End If
                    End If
                End If
            End With

        Catch Excp As Exception
            ErrObj = Excp
        End Try
        ' The exception is rethrown outside the Try block so the wrapper is not caught again. Only
        ' the original message text is carried into the new exception, plus TypeName(Me) and the
        ' failing method's name.
        If Not ErrObj Is Nothing Then
            Throw New ApplicationException(ErrObj.Message & vbNewLine & _
            TypeName(Me) & ":" & ErrObj.TargetSite.Name)
        End If
        ErrObj = Nothing
    End Sub

    ''' <summary>
    ''' Throws if the GRN has no charge rows at all. Otherwise it collects every charge and product
    ''' type pair whose AccountID is null and throws one message listing them. Both throws happen
    ''' inside the Try block, so the caller receives them wrapped with the class and method name.
    ''' </summary>
    Private Sub ValidateItemCharges(ByVal dtItemCharge As DataTable)
        Dim dr As DataRowView
        Dim iCnt As Integer
        Dim strMsg As String
        Dim ErrObj As Exception = Nothing

        Try
            If dtItemCharge.Rows.Count = 0 Then
                Throw New ApplicationException("Charges not available for this GRN ")
            End If
            ' The filter keeps only rows with no GL account mapped.
            dtItemCharge.DefaultView.RowFilter = " AccountID is null "
            strMsg = ""
            If Not dtItemCharge.DefaultView.Count = 0 Then
                For iCnt = 0 To dtItemCharge.DefaultView.Count - 1
                    dr = dtItemCharge.DefaultView.Item(iCnt)
                    ' The Contains check keeps each pair to a single line. Two unmapped rows with
                    ' the same charge name and product type produce one line, not two.
                    If Not strMsg.Contains("  Purchase Charge : " & dr("PurchaseChargeName") & ", Product Type : " & dr("ProductType") & vbNewLine) Then
                        strMsg = strMsg & "  Purchase Charge : " & dr("PurchaseChargeName") & ", Product Type : " & dr("ProductType") & vbNewLine
                    End If
                Next

            End If
            ' The filter is cleared before the throw below, so the caller's default view shows all
            ' charge rows again.
            dtItemCharge.DefaultView.RowFilter = ""
            If Not strMsg = "" Then
                strMsg = vbNewLine & vbNewLine & "********************" & vbNewLine & "Following Charges and ProductType are not mapped to G.L. Codes" & vbNewLine & strMsg
                strMsg = strMsg & "Please contact H.O. to map them first if you want to proceed with this transactions "
                Throw New ApplicationException(strMsg)
            End If

        Catch Excp As Exception
            ErrObj = Excp
        End Try

        If Not ErrObj Is Nothing Then
            Throw New ApplicationException(ErrObj.Message & vbNewLine & _
            TypeName(Me) & ":" & ErrObj.TargetSite.Name)
        End If
        ErrObj = Nothing
    End Sub

    ''' <summary>
    ''' Appends one header row for a voucher of type "PSJV". DocNo, Narration and the account fields
    ''' are left blank. Docdate, RefDate and LoginDate all take drDocument's LoginDate, and DueDate
    ''' gets gConstMinimumDate. For example, strGrnNo "G12" gives RefNo "GRN No :G12".
    ''' </summary>
    Private Sub addFaheaderInfo(ByVal dtHdr As DataTable, ByVal drDocument As DataRow, ByVal strGrnNo As String, ByVal strFaDocumentID As String, ByVal strGRNDataID As String, ByVal strYearPeriodID As String)
        Dim drNew As DataRow
        Dim ErrObj As Exception = Nothing

        Try

            drNew = dtHdr.NewRow
            With drNew
                .Item("DocNo") = ""
                .Item("Docdate") = drDocument.Item("LoginDate")
                .Item("DOCTYPE") = "PSJV"
                .Item("Narration") = ""
                .Item("RefNo") = "GRN No :" & strGrnNo
                .Item("RefNo1") = ""
                .Item("RefDate") = drDocument.Item("LoginDate")
                ' DataColumnCollection falls back to a case-insensitive name match. That lets
                ' "DueDate" here and "LoginDate" below reach the Duedate and Logindate columns
                ' CreateDataset defines.
                .Item("DueDate") = gConstMinimumDate
                .Item("LocShortName") = ""
                .Item("LocationID") = drDocument.Item("LocationID")

                .Item("AccountCode") = ""
                .Item("AccountID") = ""
                .Item("LoginDate") = drDocument.Item("LoginDate")
                .Item("CompanyID") = drDocument.Item("CompanyID")
                ' The document row's "User" column becomes UserID, and MonthID below takes the
                ' period ID passed in.
                .Item("UserID") = drDocument.Item("User")
                .Item("YearID") = drDocument.Item("YearID")
                .Item("MonthID") = strYearPeriodID
                .Item("isRecurring") = "N"
                .Item("DocumentID") = strFaDocumentID
                .Item("GRNDataID") = strGRNDataID
            End With
            dtHdr.Rows.Add(drNew)

        Catch Excp As Exception
            ErrObj = Excp
        End Try
        If Not ErrObj Is Nothing Then
            Throw New ApplicationException(ErrObj.Message & vbNewLine & _
            TypeName(Me) & ":" & ErrObj.TargetSite.Name)
        End If
        ErrObj = Nothing
    End Sub


    ''' <summary>
    ''' Returns the exchange rate for a charge. It finds the item row with the same StockDocumentID,
    ''' PurchaseOrderID and ProductID, then takes GRNExcRate when that row's ExcRateCalc is "GRN"
    ''' and POExcRate otherwise. When no item row matches, Item(0) raises and the caller receives
    ''' the wrapped exception.
    ''' </summary>
    Private Function GetExchangeRate(ByVal drItemCharge As DataRow, ByVal dtItem As DataTable) As Double
        Dim dblExchangeRate As Double
        Dim strSelect As String
        Dim ErrObj As Exception = Nothing

        Try
            With drItemCharge
                strSelect = "PurchaseOrderID = '" & .Item("PurchaseOrderID").ToString & _
                "' and ProductID = '" & .Item("ProductID").ToString & "'"
                ' StockDocumentID is put in front, so the filter matches on all three keys.
                strSelect = "StockDocumentID = '" & .Item("StockDocumentID").ToString & "' and " & strSelect
            End With
            dtItem.DefaultView.RowFilter = strSelect
            With dtItem.DefaultView.Item(0)
                If .Item("ExcRateCalc") = "GRN" Then
                    dblExchangeRate = .Item("GRNExcRate")
                Else
                    dblExchangeRate = .Item("POExcRate")
                End If
            End With
            ' The filter is cleared only on the success path, before the return.
            dtItem.DefaultView.RowFilter = ""
            Return dblExchangeRate
        Catch Excp As Exception
            ErrObj = Excp
        End Try
        If Not ErrObj Is Nothing Then
            Throw New ApplicationException(ErrObj.Message & vbNewLine & _
            TypeName(Me) & ":" & ErrObj.TargetSite.Name)
        End If
        ErrObj = Nothing
    End Function

    ''' <summary>
    ''' Adds six empty tables to dstTemp: HDR, GLDR, Anal, AnalDtls, TDS and Tax. Tables.Add raises
    ''' if dstTemp already holds a table with one of these names, so this can run only once per
    ''' DataSet.
    ''' </summary>
    Private Sub CreateDataset(ByVal dstTemp As DataSet)
        Dim dtGldr As New DataTable
        Dim dtAnal As New DataTable
        Dim dtAnalDtls As New DataTable
        Dim dtHdr As New DataTable
        Dim dtTemp As Object

        Dim ErrObj As Exception = Nothing

        Try

            'define datatable 
            With dtHdr
                .TableName = "HDR"
                .Columns.Add("Docdate", System.Type.GetType("System.DateTime"))
                ' Date columns default to gConstMinimumDate, so a header row with no date set
                ' still holds a date rather than DBNull.
                .Columns.Item("Docdate").DefaultValue = gConstMinimumDate

                .Columns.Add("DocNo", System.Type.GetType("System.String"))
                .Columns.Add("DOCTYPE", System.Type.GetType("System.String"))
                .Columns.Add("Narration", System.Type.GetType("System.String"))

                .Columns.Add("RefNo", System.Type.GetType("System.String"))
                .Columns.Add("RefDate", System.Type.GetType("System.DateTime"))
                .Columns.Item("RefDate").DefaultValue = gConstMinimumDate

                .Columns.Add("RefNo1", System.Type.GetType("System.String"))
                .Columns.Add("RefDate1", System.Type.GetType("System.DateTime"))
                .Columns.Item("RefDate1").DefaultValue = gConstMinimumDate

                .Columns.Add("LocShortName", System.Type.GetType("System.String"))
                .Columns.Add("Duedate", System.Type.GetType("System.DateTime"))
                .Columns.Item("Duedate").DefaultValue = gConstMinimumDate

                .Columns.Add("Logindate", System.Type.GetType("System.DateTime"))
                .Columns.Add("CompanyID", System.Type.GetType("System.String"))
                .Columns.Item("CompanyID").DefaultValue = ""
                .Columns.Add("LocationID", System.Type.GetType("System.String"))
                .Columns.Add("AccountCode", System.Type.GetType("System.String"))
                .Columns.Add("AccountID", System.Type.GetType("System.String"))
                .Columns.Add("RefID", System.Type.GetType("System.String"))
                .Columns.Item("RefID").DefaultValue = ""

                .Columns.Add("UserID", System.Type.GetType("System.String"))
                .Columns.Item("UserID").DefaultValue = ""

                .Columns.Add("YearID", System.Type.GetType("System.String"))
                .Columns.Add("MonthID", System.Type.GetType("System.String"))

                .Columns.Add("isRecurring", System.Type.GetType("System.String"))
                .Columns.Add("DocumentID", System.Type.GetType("System.String"))
                .Columns.Item("DocumentID").DefaultValue = ""
                .Columns.Add("GRNDataID", System.Type.GetType("System.String"))
                dstTemp.Tables.Add(dtHdr)
            End With

            'define datatable 
            With dtGldr
                .TableName = "GLDR"
                .Columns.Add("AccountType", System.Type.GetType("System.String"))
                .Columns.Add("AccountID", System.Type.GetType("System.String"))
                .Columns.Add("MainAccountID", System.Type.GetType("System.String"))
                .Columns.Item("MainAccountID").DefaultValue = ""
                ' GLDR stores credit and Debit as Decimal, while Anal's Amount below is a Double.
                .Columns.Add("credit", System.Type.GetType("System.Decimal"))
                .Columns.Add("Debit", System.Type.GetType("System.Decimal"))
                .Columns.Add("Narration", System.Type.GetType("System.String"))
                .Columns.Add("TdsValue", System.Type.GetType("System.String"))
                dstTemp.Tables.Add(dtGldr)
            End With

            With dtAnal
                .Columns.Add("AccountID", System.Type.GetType("System.String"))
                .Columns.Add("LOBID", System.Type.GetType("System.String"))
                .Columns.Add("LOBName", System.Type.GetType("System.String"))
                .Columns.Add("CostCenterGroupCode", System.Type.GetType("System.String"))
                ' Every Anal code and name column defaults to "", and Amount defaults to 0. New
                ' analysis rows start from these values before UpdateGlAnalysisTbl fills them.
                .Columns.Item("CostCenterGroupCode").DefaultValue = ""
                .Columns.Add("CostCenterGroupName", System.Type.GetType("System.String"))
                .Columns.Item("CostCenterGroupName").DefaultValue = ""
                .Columns.Add("CostCenterCode", System.Type.GetType("System.String"))
                .Columns.Item("CostCenterCode").DefaultValue = ""
                .Columns.Add("CostCenterName", System.Type.GetType("System.String"))
                .Columns.Item("CostCenterName").DefaultValue = ""
                .Columns.Add("GroupLevel1Code", System.Type.GetType("System.String"))
                .Columns.Item("GroupLevel1Code").DefaultValue = ""
                .Columns.Add("GroupLevel2Code", System.Type.GetType("System.String"))
                .Columns.Item("GroupLevel2Code").DefaultValue = ""
                .Columns.Add("GroupLevel1Name", System.Type.GetType("System.String"))
                .Columns.Item("GroupLevel1Name").DefaultValue = ""
                .Columns.Add("GroupLevel2Name", System.Type.GetType("System.String"))
                .Columns.Item("GroupLevel2Name").DefaultValue = ""
                .Columns.Add("Amount", System.Type.GetType("System.Double"))
                .Columns.Item("Amount").DefaultValue = 0


                .TableName = "Anal"
                dstTemp.Tables.Add(dtAnal)
            End With

            With dtAnalDtls
                .TableName = "AnalDtls"
                .Columns.Add("AccountID", System.Type.GetType("System.String"))
                .Columns.Add("CostCenterGroupCode", System.Type.GetType("System.String"))
                .Columns.Add("CostCenterCode", System.Type.GetType("System.String"))
                .Columns.Add("GroupLevel1Code", System.Type.GetType("System.String"))
                .Columns.Add("GroupLevel2Code", System.Type.GetType("System.String"))
                .Columns.Add("LOBID", System.Type.GetType("System.String"))


                dstTemp.Tables.Add(dtAnalDtls)
            End With

            ' dtTemp is declared as Object, so these member calls are late-bound under Option
            ' Strict Off. TDS and Tax each get only a DocNo column.
            dtTemp = New DataTable
            dtTemp.TableName = "TDS"
            dtTemp.Columns.Add("DocNo", System.Type.GetType("System.String"))
            dstTemp.Tables.Add(dtTemp)
            dtTemp = New DataTable
            dtTemp.TableName = "Tax"
            dtTemp.Columns.Add("DocNo", System.Type.GetType("System.String"))
            dstTemp.Tables.Add(dtTemp)

        Catch Excp As Exception
            ErrObj = Excp
        End Try
        If Not ErrObj Is Nothing Then
            Throw New ApplicationException(ErrObj.Message & vbNewLine & _
            TypeName(Me) & ":" & ErrObj.TargetSite.Name)
        End If
    End Sub


    ''' <summary>
    ''' Returns the PlantID of the first ProductPlant row whose semiProductId equals the given
    ''' product. It returns Nothing when no row matches.
    ''' </summary>
    Private Function GetPlantID(ByVal tstrProductID As String, ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlClient.SqlTransaction) As String
        Dim ErrObj As Exception = Nothing
        Dim tdsTmp As DataSet
        Dim tdaTmp As SqlDataAdapter
        Dim tcmdTmp As SqlCommand
        Dim tstrSql As String
        Dim tstrPlantID As String

        Try

            tdsTmp = New DataSet
            tdaTmp = New SqlDataAdapter
            tcmdTmp = New SqlCommand
            tstrSql = "Select PlantID from ProductPlant where semiProductId =  @ProductID"

            With tcmdTmp
                .CommandType = CommandType.Text
                .CommandText = tstrSql
                ' A Nothing product ID is sent as "", which matches only rows whose semiProductId
                ' is empty.
                .Parameters.AddWithValue("@ProductID", If(tstrProductID, ""))
                .Connection = ObjConn
                .Transaction = sqltrans
            End With
            ' When ObjConn is Nothing the adapter never fills. tdsTmp then has no table, so
            ' Tables(0) below raises and the caller receives the wrapped exception.
            If Not IsNothing(tcmdTmp.Connection) Then
                tdaTmp.SelectCommand = tcmdTmp
                tdaTmp.Fill(tdsTmp, "Plant")
            End If

            If tdsTmp.Tables(0).Rows.Count > 0 Then
                ' The Object value is converted to String implicitly. A DBNull PlantID raises an
                ' InvalidCastException here.
                tstrPlantID = tdsTmp.Tables(0).Rows(0).Item("PlantID")
                Return tstrPlantID
            End If
        Catch Excp As Exception
            ErrObj = Excp
        End Try

        If Not ErrObj Is Nothing Then
            Throw New ApplicationException(ErrObj.Message & vbNewLine & _
            TypeName(Me) & ":" & ErrObj.TargetSite.Name)
        End If
        ErrObj = Nothing
        Return tstrPlantID
    End Function
    ''' <summary>
    ''' Returns results through its ByRef arguments. strDefaultCurrID becomes the first currency
    ''' flagged DEFAULT = 'Y' for the company, and dblDefaultExgRate always becomes the string "1".
    ''' </summary>
    Public Sub GetDefaultCurrency(ByVal dtgrndate As DateTime, ByVal strCompanyID As String, ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlClient.SqlTransaction, ByRef strDefaultCurrID As String, ByRef dblDefaultExgRate As String)
        Dim tdsTmp As New DataSet
        Dim tdaTmp As New SqlDataAdapter
        Dim tcmdTmp As New SqlCommand
        Dim strSql As String
        Dim ErrObj As Exception = Nothing
        Try
            strSql = " Select cast(CurrencyID as varchar(50)) as CurrencyID From Currency Where [DEFAULT] = 'Y'" & _
                    " And CompanyID = @CompanyID"

            With tcmdTmp
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Connection = ObjConn
                .Transaction = sqltrans

            End With
            tdaTmp.SelectCommand = tcmdTmp
            tdaTmp.Fill(tdsTmp, "Cur")


            ' With no default currency for the company, Rows(0) raises and strDefaultCurrID keeps
            ' its old value.
            strDefaultCurrID = tdsTmp.Tables(0).Rows(0).Item("CurrencyID")
            dblDefaultExgRate = CStr(1)

        Catch Excp As Exception
            ErrObj = Excp
        End Try
        If Not ErrObj Is Nothing Then
            Throw New ApplicationException(ErrObj.Message & vbNewLine & _
            TypeName(Me) & ":" & ErrObj.TargetSite.Name)
        End If
        ErrObj = Nothing
    End Sub

    Private Function GetLandedCost(ByVal sqlCmd As SqlCommand, ByVal strPOID As String, ByVal strProductID As String, ByVal strLocationID As String, ByVal InQuantity As Double, ByVal ConversionFactor As Double, ByVal tstrStandardID As String, ByVal ExchangeRate As Double, ByRef dblLandedRateByRef As Double, ByVal strProcSourceID As String, ByVal dtDocDate As DateTime) As Double
        Dim ErrObj As Exception = Nothing
        Dim strSql As String
        Dim dsTmp As New DataSet
        Dim daTmp As New SqlDataAdapter
        Dim dsTmp1 As DataSet
        Dim daTmp1 As SqlDataAdapter
        Dim strSql1 As String
        Dim dblLandedRate, dblBasicPrice, dblLandedCost As Double
        Dim i As Integer
        Dim dr As DataRow
        Dim prmPOID, prmProductID, prmLocationID, prmStandardID As SqlParameter

        Try
            dsTmp1 = New DataSet
            daTmp1 = New SqlDataAdapter

            prmPOID = sqlCmd.Parameters.AddWithValue("@LcPurchaseOrderID", If(strPOID, ""))
            prmProductID = sqlCmd.Parameters.AddWithValue("@LcProductID", If(strProductID, ""))
            prmLocationID = sqlCmd.Parameters.AddWithValue("@LcLocationID", If(strLocationID, ""))
            ' For a String, = Nothing is also True for "". An empty standard ID therefore takes
            ' this branch, which does not filter on StandardID.
            If tstrStandardID = Nothing Then
                strSql1 = "select LandedCost,BasicPrice from PurchaseOrderProduct"
                strSql1 = strSql1 & " Where PurchaseOrderID = @LcPurchaseOrderID "
                strSql1 = strSql1 & " and ProductID= @LcProductID"
                strSql1 = strSql1 & " and DeliveryTo = @LcLocationID"

            Else
                strSql1 = "select LandedCost,BasicPrice from PurchaseOrderProduct"
                strSql1 = strSql1 & " Where PurchaseOrderID = @LcPurchaseOrderID "
                strSql1 = strSql1 & " and ProductID= @LcProductID"
                strSql1 = strSql1 & " and DeliveryTo = @LcLocationID"
                strSql1 = strSql1 & " and StandardID = @LcStandardID"
                prmStandardID = sqlCmd.Parameters.AddWithValue("@LcStandardID", tstrStandardID)
            End If
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql1
            End With
            daTmp1.SelectCommand = sqlCmd
            daTmp1.Fill(dsTmp1, "PurchaseOrderProduct")

            ' Only the first PO line row is used. If no row matches, Rows(0) raises.
            dblLandedRateByRef = dsTmp1.Tables("PurchaseOrderProduct").Rows(0).Item("LandedCost")
            dblBasicPrice = dsTmp1.Tables("PurchaseOrderProduct").Rows(0).Item("BasicPrice")


            ' An ExchangeRate of zero or less leaves both prices unconverted.
            If ExchangeRate > 0 Then
                dblLandedRateByRef = dblLandedRateByRef * ExchangeRate
                dblBasicPrice = dblBasicPrice * ExchangeRate
            End If

            strSql = ""
            strSql = strSql & " SELECT ProductStandardRate.StandardRate"
            strSql = strSql & " FROM ProductStandardRate INNER JOIN"
            strSql = strSql & " PurchaseOrderProductCharge ON "
            strSql = strSql & " ProductStandardRate.ProductID = PurchaseOrderProductCharge.ProductID And "
            strSql = strSql & " ProductStandardRate.PurchaseChargeID = "
            strSql = strSql & " PurchaseOrderProductCharge.PurchaseChargeID"
            ' The document date is written as yyyyMMdd. BETWEEN includes both FromDate and
            ' ToDate.
            strSql = strSql & " WHERE '" & dtDocDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' "
            strSql = strSql & " between ProductStandardRate.FromDate AND ProductStandardRate.ToDate "
            ' With no wildcard characters in the product ID, LIKE acts as an equality match.
            strSql = strSql & " AND (ProductStandardRate.ProductID LIKE @LcProductID) AND "
            strSql = strSql & "    (PurchaseOrderProductCharge.PurchaseOrderID = @LcPurchaseOrderID)"

            sqlCmd.CommandText = strSql
            daTmp.SelectCommand = sqlCmd
            ' One row comes back for each PurchaseOrderProductCharge row of the order whose charge
            ' has a ProductStandardRate for this product in effect on the document date.
            daTmp.Fill(dsTmp, "ProductStandardRate")

            ' Removing the parameters lets the same command be passed to this method again without
            ' duplicate @Lc parameter names.
            sqlCmd.Parameters.Remove(prmPOID)
            sqlCmd.Parameters.Remove(prmProductID)
            sqlCmd.Parameters.Remove(prmLocationID)
            If Not prmStandardID Is Nothing Then sqlCmd.Parameters.Remove(prmStandardID)

            For i = 0 To dsTmp.Tables("ProductStandardRate").Rows.Count - 1
                dr = dsTmp.Tables("ProductStandardRate").Rows(i)
                ' Each StandardRate is a percentage of the converted BasicPrice. All of them are
                ' summed into dblLandedCost, which starts at 0.
                dblLandedCost = dblLandedCost + ((dblBasicPrice * dr("StandardRate")) / 100)
            Next i

            ' A ConversionFactor of zero or less skips the division, so the rate stays per
            ' purchase unit.
            If ConversionFactor > 0 Then
                dblLandedRateByRef = (dblLandedRateByRef + dblLandedCost) / ConversionFactor
            Else
                dblLandedRateByRef = dblLandedRateByRef + dblLandedCost
            End If

            GetLandedCost = dblLandedRateByRef * InQuantity

        Catch Excp As Exception
            ErrObj = Excp
        End Try
        If Not ErrObj Is Nothing Then
            Throw New ApplicationException(ErrObj.Message & vbNewLine & _
              TypeName(Me) & ":" & ErrObj.TargetSite.Name)
        End If
        ErrObj = Nothing
    End Function

End Class
