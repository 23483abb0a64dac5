' Allocates stock lots of the alternate items of one BOM stage product against the quantity still
' outstanding in dBalQty, for the row of the BOM table given by i. The alternates are loaded into
' a temporary BomStageProduct table in priority order. For each alternate, the ProductAr view is
' filtered by lot status, item, standard and, optionally, store, and the matching lots are walked.
' A BMRAllocation row is written for each lot that covers all or part of the need, and a
' BMRAllocationLog row for each lot that ValidateExpiryDate turns down. Every allocation raises
' the lot's AllocatedQty, lowers dBalQty and adds to the first row of the Shortage view, so these
' shared tables carry the running state between calls. Errors are caught and rethrown as an
' ApplicationException.
Imports VB = Microsoft.VisualBasic
Imports System
Imports system.IO
Imports Microsoft.Win32
Imports System.Data.SqlClient

Partial Public Class dsBPRApprove
#Region "AutoAllocation General Options"

    ''' <summary>
    ''' StrStgProdID picks the stage product whose alternates are loaded. A non-empty Tag limits
    ''' lots to the class's StoreID. i indexes the BOM row that supplies the header fields, the
    ''' product expiry and the QC flag. ObjConn and sqlTran carry the query into the caller's
    ''' transaction. The BOM, ProductAr, Shortage and BMRAllocationLog tables must already be in
    ''' DsDetails; if one is missing, the call ends in the ApplicationException at the end.
    ''' </summary>
    Public Sub AllocateAlternateGroups(ByVal StrStgProdID As String, ByVal Tag As String, ByVal ObjConn As System.Data.SqlClient.SqlConnection, ByVal StrLocID As String, ByVal i As Integer, ByVal sqlTran As SqlTransaction)
        ' Holds two different things. In the full branch it is the lot's allocated total after
        ' this allocation; in the partial branch it is the lot's free stock, rounded.
        Dim Total_alt_Qty As Double
        Dim blnCheckExpDateForActiveProdOnly As Boolean
        Dim Exp As Boolean
        Dim QCCal As Double
        Dim ExpDate As Date
        Dim exc As Exception = Nothing
        Dim ir As Integer
        Dim k As Integer
        Dim bomqty As Double
        Dim j As Integer
        Dim cmdTmp As New SqlCommand
        Dim da As New SqlDataAdapter
        Try

            ' With nothing outstanding, no query runs and no table is touched.
            If dBalQty = 0 Then Exit Sub
            ' Read from ObjMisc on each call and passed to ValidateExpiryDate for every lot
            ' examined.
            blnCheckExpDateForActiveProdOnly = ObjMisc.getParameterValue("blnCheckExpDateForActiveProdOnly")
            Exp = ObjMisc.getParameterValue("IgnoreItemExpDateInBmr")
            Dim SQLSelectCmd As String
            ' The query returns one row per alternate, with the BomStageProduct columns repeated
            ' on each row. Ordering by Priority makes the j loop try the alternates in that order.
            ' The casts return the ids as text, and the quoted values in the RowFilter strings
            ' below are built from that text. Because of the inner joins, an alternate whose
            ' product, product type or store UOM code is absent yields no row. The left join keeps
            ' alternates without a standard, whose PharmaGroup is then DBNull.
            SQLSelectCmd = "SELECT Cast(BomStageProduct.BomStageProductID as Varchar(50)) as BomStageProductID,Cast(BomStageProduct.BomStageID as Varchar(50)) BomStageID,"
            SQLSelectCmd = SQLSelectCmd & "BomStageProduct.MovementType,Cast(BomStageProduct.ProductID as Varchar(50)) as ProductID,"
            SQLSelectCmd = SQLSelectCmd & "Cast(BomStageProduct.StandardID as Varchar(50)) as StandardID,BomStageProduct.ExplosionOrder, BomStageProduct.Quantity,"
            SQLSelectCmd = SQLSelectCmd & "Cast(BomStageProduct.FormulaID as Varchar(50)) as FormulaID,BomStageProduct.IsMain,BomStageProduct.IngredientState,"
            SQLSelectCmd = SQLSelectCmd & "Cast(BomStageAlternateProduct.BomStageAlternateProductID as Varchar(50)) as BomStageAlternateProductID,"
            SQLSelectCmd = SQLSelectCmd & "Cast(BomStageAlternateProduct.ProductID as Varchar(50)) AS AltProductID,Cast(BomStageAlternateProduct.StandardID as Varchar(50)) AS AltProductStdID,"
            SQLSelectCmd = SQLSelectCmd & "BomStageAlternateProduct.Quantity AS AltProductQty,BomStageAlternateProduct.Priority,"
            SQLSelectCmd = SQLSelectCmd & " Product.Code as ItemCode, Product.oldCode as ItemOldCode , Product.Name as ItemName, Producttype.name as ItemType, UOM.Name as Unitname, Standard.Name as PharmaGroup  "
            SQLSelectCmd = SQLSelectCmd & " From BomStageProduct INNER JOIN BomStageAlternateProduct ON BomStageProduct.BomStageProductID=BomStageAlternateProduct.BomStageProductID"
            SQLSelectCmd = SQLSelectCmd & " inner join Product on  BomStageAlternateProduct.ProductID=Product.ProductID inner join ProductType on ProductType.ProductTypeID=Product.ProductTypeID"
            SQLSelectCmd = SQLSelectCmd & " left Outer join Code as Standard on Standard.CodeID=BomStageAlternateProduct.StandardID "
            SQLSelectCmd = SQLSelectCmd & " inner join Code as UOM on UOM.codeID=product.StoreUOM  WHERE(BomStageProduct.BomStageProductID = @BomStageProductID) Order by BomStageAlternateProduct.Priority"
            With cmdTmp
                .CommandType = CommandType.Text
                .CommandText = SQLSelectCmd
                ' A Nothing id is sent as an empty string, not as DBNull.
                .Parameters.AddWithValue("@BomStageProductID", If(StrStgProdID, String.Empty))
                .Connection = ObjConn
                .Transaction = sqlTran
            End With
            ' Fill creates the BomStageProduct table when it is absent and appends to it when it
            ' is present. Without a connection no Fill happens, so the table must exist already or
            ' the next line fails.
            If IsNothing(ObjConn) = False Then
                da.SelectCommand = cmdTmp
                da.Fill(DsDetails, "BomStageProduct")
            End If

            If DsDetails.Tables("BomStageProduct").Rows.Count > 0 Then
                ' Alternates are taken in priority order. Each one gets its own filter and is
                ' tried only while dBalQty is above zero.
                For j = 0 To (DsDetails.Tables("BomStageProduct").Rows.Count) - 1
                    ' When strLot is "OPEN", lots with Status 'OPEN' are chosen; any other value
                    ' chooses 'Approved'. A non-empty Tag adds the store condition. An alternate
                    ' without a standard filters on product only, so a lot of any standard
                    ' matches. Example: AltProductID X, standard S, Tag non-empty, strLot "OPEN"
                    ' gives "Status='OPEN' And ProductID='X' And StandardID='S' And StoreID='…'"
                    ' with the class's StoreID.
                    If strLot = "OPEN" Then
                        If Tag <> "" Then
                            If IsDBNull(DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID")) = False Then
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID") & "' And StandardID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID") & "' And StoreID='" & StoreID & "'"
                            Else
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID") & "' And StoreID='" & StoreID & "'"
                            End If
                        Else
                            If IsDBNull(DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID")) = False Then
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID") & "' And StandardID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID") & "'"
                            Else
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID") & "'"
                            End If
                        End If
                    Else
                        If Tag <> "" Then
                            If IsDBNull(DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID")) = False Then
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID") & "' And StandardID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID") & "' And StoreID='" & StoreID & "'"
                            Else
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID") & "' And StoreID='" & StoreID & "'"
                            End If
                        Else
                            If IsDBNull(DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID")) = False Then
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID") & "' And StandardID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID") & "'"
                            Else
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID") & "'"
                            End If
                        End If
                    End If
                    ' This also ends the loop when rounding in the partial branch has brought
                    ' dBalQty to zero. The filter just set stays on the shared ProductAr view
                    ' after the method returns.
                    If (dBalQty = 0) Then Exit For
                    ' No Sort is set here, so the lots are visited in whatever order the view
                    ' already has.
                    If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                        For k = 0 To (DsDetails.Tables("ProductAr").DefaultView.Count) - 1
                            ' Reset for each lot because the factor is computed from that lot's
                            ' ids and AR number.
                            QCCal = 1
                            ' A lot without an expiry date is treated as expiring a hundred years
                            ' from now, and that date also appears in the log text below.
                            If IsDBNull((DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ExpiryDate"))) Then
                                ExpDate = DateAdd("yyyy", 100, Now)
                            Else
                                ExpDate = (DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ExpiryDate"))
                            End If
                            ' The lot's date is checked against the BOM row's product expiry and
                            ' ingredient state. A false result allocates nothing from this lot and
                            ' writes a log row instead.
                            If ValidateExpiryDate(blnCheckExpDateForActiveProdOnly, (DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")), ExpDate, DsDetails.Tables("BOM").Rows(i).Item("IngredientState")) = True Then
                                ' The flag is compared with the text "TRUE"; any other value keeps
                                ' the factor at 1. The factor is computed from the current dBalQty
                                ' and this lot.
                                If (DsDetails.Tables("BOM").Rows(i).Item("IsReqQCCal")) = "TRUE" Then
                                    QCCal = FormulaCalculation_IBIS(DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ProductArID"), DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ProductID"), "", DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ArNumber"), dBalQty, ObjConn, sqlTran, i)
                                End If
                                ' Converts the outstanding need into lot quantity. Example:
                                ' dBalQty 10 and QCCal 1.25 give 12.5, before rounding with
                                ' iRoundOffVal.
                                bomqty = RoundOff((dBalQty * QCCal), iRoundOffVal)
                                ' Free stock is BalanceQty minus AllocatedQty, and AllocatedQty
                                ' already includes what earlier allocations against the shared
                                ' ProductAr table placed on the lot. Example: Balance 20,
                                ' Allocated 5 and bomqty 12.5 leave 15 free, which is at least
                                ' 12.5, so this one row covers the whole need.
                                If (DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty")) >= bomqty Then
                                    Dim drAllocation As System.Data.DataRow
                                    ' BMRTable runs before each NewRow. Every assignment below
                                    ' addresses a BMRAllocation column by name, so a column
                                    ' missing from that table would throw.
                                    BMRTable()
                                    drAllocation = DsDetails.Tables("BMRAllocation").NewRow
                                    With DsDetails.Tables("BOM").Rows(i)
                                        drAllocation("PlantID") = .Item("PlantID")
                                        drAllocation("ProductionOrderID") = .Item("ProductionOrderID")
                                        drAllocation("ProductID") = .Item("ProductID")
                                        drAllocation("ProductBatchSize") = .Item("ProductBatchSize")
                                        drAllocation("ProductExpiryDate") = .Item("ProductExpiryDate")
                                        drAllocation("BOMID") = .Item("BOMID")
                                        drAllocation("BOMStageID") = .Item("BOMStageID")
                                        drAllocation("StoreID") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("StoreID")
                                        drAllocation("StageOrder") = .Item("StageOrder")
                                        ' ReqQty is the converted need, ApprovedQty is the lot's
                                        ' free stock before this allocation and TotAllocatedQty is
                                        ' the lot's allocated total after it. Continuing the
                                        ' example: 12.5, 15, 17.5, and AllocatedQty 12.5.
                                        drAllocation("Reqqty") = bomqty
                                        drAllocation("MovementType") = .Item("MovementType")
                                        drAllocation("ItemID") = DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID")
                                        If IsDBNull(DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID")) = False Then drAllocation("StandardID") = DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID")
                                        drAllocation("ExplosionOrder") = .Item("ExplosionOrder")
                                        drAllocation("ProductArID") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ProductArID")
                                        drAllocation("ApprovedQty") = (DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty"))
                                        Total_alt_Qty = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty") + bomqty
                                        ' The total is rounded only when Val(iRoundOffVal) is
                                        ' above zero; otherwise the raw sum is stored.
                                        If (Val(iRoundOffVal) > 0) Then
                                            drAllocation("TotAllocatedQty") = RoundOff(Total_alt_Qty, iRoundOffVal)
                                        Else
                                            drAllocation("TotAllocatedQty") = Total_alt_Qty
                                        End If
                                        drAllocation("AllocatedQty") = RoundOff(bomqty, iRoundOffVal)
                                        ' These columns receive the four-letter text "NULL", not
                                        ' DBNull.Value.
                                        drAllocation("NewPharmaGrpID") = "NULL"
                                        drAllocation("ItemRoundOffValue") = iRoundOffVal
                                        drAllocation("IsMain") = "NULL"
                                        drAllocation("IngredientState") = "NULL"
                                        drAllocation("DocumentNumber") = .Item("DocumentNumber")
                                        ' The date is stored as dd/MM/yyyy text built from the BOM
                                        ' row's value.
                                        drAllocation("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                        drAllocation("ProductName") = .Item("ProductName")
                                        drAllocation("ProductCode") = .Item("ProductCode")
                                        drAllocation("ProductOldCode") = .Item("ProductOldCode")
                                        drAllocation("ItemCode") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemCode")
                                        drAllocation("ItemOldCode") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemOldCode")
                                        drAllocation("ItemName") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemName")
                                        drAllocation("ItemType") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemType")
                                        drAllocation("UnitName") = DsDetails.Tables("BomStageProduct").Rows(j).Item("UnitName")
                                        drAllocation("PharmaGroup") = DsDetails.Tables("BomStageProduct").Rows(j).Item("PharmaGroup")
                                        drAllocation("StoreName") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("StoreName")
                                        drAllocation("LandedRate") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("LandedRate")
                                        drAllocation("ARNumber") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ARNumber")
                                        drAllocation("ProductPackID") = .Item("ProductID").ToString
                                        drAllocation("WorkOrderNo") = .Item("WorkOrderNo").ToString
                                        drAllocation("BatchQty") = .Item("BatchQty").ToString
                                        drAllocation("BatchNo") = .Item("BatchNo").ToString
                                        drAllocation("StageName") = .Item("StageName").ToString
                                        drAllocation("DocumentID") = .Item("DocumentID")
                                        drAllocation("LandedRate") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("LandedRate")
                                    End With
                                    DsDetails.Tables("BMRAllocation").Rows.Add(drAllocation)
                                    If (DsDetails.Tables("ProductAr").Rows.Count > 0) Then
                                        If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                            ' The edit goes through the view into the underlying
                                            ' ProductAr row, so later alternates and later calls
                                            ' see less free stock. Example: 5 + 12.5 = 17.5.
                                            Total_alt_Qty = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty") + bomqty
                                            Total_alt_Qty = Total_alt_Qty
                                            DsDetails.Tables("ProductAr").DefaultView(k).Item("AllocatedQty") = Total_alt_Qty
                                        End If
                                    End If
                                    ' The need is now fully met. Zero stops the next alternate's
                                    ' pass and makes any later call return at its first check.
                                    dBalQty = 0
                                    ' The range starts and ends at the last index, so the body
                                    ' runs once, for the row just added. Only the first row of the
                                    ' Shortage view, as its filter currently stands, receives the
                                    ' totals; if the view is empty, nothing is recorded.
                                    For ir = DsDetails.Tables("BMRAllocation").Rows.Count - 1 To DsDetails.Tables("BMRAllocation").Rows.Count - 1
                                        If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                            DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(ir).Item("AllocatedQty"))
                                            DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(ir).Item("ApprovedQty"))
                                        End If
                                    Next
                                    ' The requirement is met, so the lot loop ends here. The check
                                    ' before the lots of the next alternate then ends the alternate loop.
                                    Exit For
                                ElseIf (DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty")) < bomqty AndAlso (DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty")) > 0 Then
                                    Dim drAllocation1 As System.Data.DataRow
                                    BMRTable()
                                    drAllocation1 = DsDetails.Tables("BMRAllocation").NewRow
                                    With DsDetails.Tables("BOM").Rows(i)
                                        drAllocation1("PlantID") = .Item("PlantID")
                                        drAllocation1("ProductionOrderID") = .Item("ProductionOrderID")
                                        drAllocation1("ProductID") = .Item("ProductID")
                                        drAllocation1("ProductBatchSize") = .Item("ProductBatchSize")
                                        drAllocation1("ProductExpiryDate") = .Item("ProductExpiryDate")
                                        drAllocation1("BOMID") = .Item("BOMID")
                                        drAllocation1("BOMStageID") = .Item("BOMStageID")
                                        drAllocation1("StoreID") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("StoreID")
                                        drAllocation1("StageOrder") = .Item("StageOrder")
                                        drAllocation1("MovementType") = .Item("MovementType")
                                        ' ReqQty still holds the whole converted need, while
                                        ' AllocatedQty and ApprovedQty both hold only the lot's
                                        ' free stock.
                                        drAllocation1("ReqQty") = bomqty
                                        drAllocation1("ItemID") = DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID")
                                        If IsDBNull(DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID")) = False Then drAllocation1("StandardID") = DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductStdID")
                                        drAllocation1("ExplosionOrder") = .Item("ExplosionOrder")
                                        drAllocation1("ProductArID") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ProductArID")
                                        drAllocation1("ApprovedQty") = (DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty"))
                                        ' Unlike the full branch, TotAllocatedQty here is the
                                        ' rounded free stock of the lot, not the lot's allocated
                                        ' total.
                                        Total_alt_Qty = RoundOff(DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty"), iRoundOffVal)
                                        drAllocation1("TotAllocatedQty") = Total_alt_Qty
                                        drAllocation1("AllocatedQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty")
                                        drAllocation1("NewPharmaGrpID") = "NULL"
                                        drAllocation1("ItemRoundOffValue") = iRoundOffVal
                                        drAllocation1("IsMain") = "NULL"
                                        drAllocation1("IngredientState") = "NULL"
                                        drAllocation1("DocumentNumber") = .Item("DocumentNumber")
                                        drAllocation1("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                        drAllocation1("ProductName") = .Item("ProductName")
                                        drAllocation1("ProductCode") = .Item("ProductCode")
                                        drAllocation1("ProductOldCode") = .Item("ProductOldCode")
                                        drAllocation1("ItemCode") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemCode")
                                        drAllocation1("ItemOldCode") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemOldCode")
                                        drAllocation1("ItemName") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemName")
                                        drAllocation1("ItemType") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemType")
                                        drAllocation1("UnitName") = DsDetails.Tables("BomStageProduct").Rows(j).Item("UnitName")
                                        drAllocation1("PharmaGroup") = DsDetails.Tables("BomStageProduct").Rows(j).Item("PharmaGroup")
                                        drAllocation1("LandedRate") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("LandedRate")
                                        drAllocation1("StoreName") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("StoreName")
                                        drAllocation1("ARNumber") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ARNumber")
                                        drAllocation1("ProductPackID") = .Item("ProductID").ToString
                                        drAllocation1("WorkOrderNo") = .Item("WorkOrderNo").ToString
                                        drAllocation1("BatchQty") = .Item("BatchQty").ToString
                                        drAllocation1("BatchNo") = .Item("BatchNo").ToString
                                        drAllocation1("StageName") = .Item("StageName").ToString
                                        drAllocation1("StoreName") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("StoreName")
                                        drAllocation1("DocumentID") = .Item("DocumentID")
                                        drAllocation1("LandedRate") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("LandedRate")
                                    End With
                                    ' The row is added before dBalQty is reduced. The amounts
                                    ' below are taken from the lot's AllocatedQty as it stood
                                    ' before this allocation.
                                    DsDetails.Tables("BMRAllocation").Rows.Add(drAllocation1)
                                    ' The free stock is converted back into the units of dBalQty
                                    ' by dividing by the factor. Example: dBalQty 10, QCCal 1.25
                                    ' and 8 free give 10 − 8 / 1.25 = 3.6. The next lot then needs
                                    ' 3.6 times its own factor. A zero factor never reaches this
                                    ' division: it makes bomqty 0, and free stock cannot be both
                                    ' above zero and below 0.
                                    If Not (QCCal = 1) Then
                                        dBalQty = dBalQty - ((DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty")) / QCCal)
                                    Else
                                        dBalQty = dBalQty - (DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty"))
                                    End If
                                    ' The remaining need is rounded with iRoundOffVal after each
                                    ' partial step.
                                    If (DsDetails.Tables("BOM").Rows(i).Item("IsReqQCCal")) = "TRUE" Then
                                        dBalQty = RoundOff(dBalQty, iRoundOffVal)
                                    Else
                                        dBalQty = RoundOff(dBalQty, iRoundOffVal)
                                    End If
                                    If (DsDetails.Tables("ProductAr").Rows.Count > 0) Then
                                        If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                            ' The lot's allocated total grows by its rounded free
                                            ' stock, which leaves it with no free stock up to
                                            ' rounding. Example: Allocated 0 and Balance 8 give 8,
                                            ' so later passes skip this lot.
                                            Total_alt_Qty = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("AllocatedQty") + Total_alt_Qty
                                            DsDetails.Tables("ProductAr").DefaultView(k).Item("AllocatedQty") = Total_alt_Qty
                                        End If
                                    End If
                                    ' As in the full branch, this runs once for the row just added
                                    ' and adds its quantities to the first Shortage row.
                                    For ir = DsDetails.Tables("BMRAllocation").Rows.Count - 1 To DsDetails.Tables("BMRAllocation").Rows.Count - 1
                                        If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                            DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(ir).Item("AllocatedQty"))
                                            DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(ir).Item("ApprovedQty"))
                                        End If
                                    Next
                                End If
                            Else
                                ' One log row is written for each lot that fails the expiry check
                                ' under each alternate. dBalQty and the lot's totals are left
                                ' unchanged.
                                Dim drAllocationLog As System.Data.DataRow
                                drAllocationLog = DsDetails.Tables("BMRAllocationLog").NewRow()
                                drAllocationLog("ProductID") = DsDetails.Tables("BOM").Rows(i).Item("ProductID")
                                drAllocationLog("ProductName") = DsDetails.Tables("BOM").Rows(i).Item("ProductName")
                                drAllocationLog("ProductCode") = DsDetails.Tables("BOM").Rows(i).Item("ProductCode")
                                drAllocationLog("ProductOldCode") = DsDetails.Tables("BOM").Rows(i).Item("ProductOldCode")
                                drAllocationLog("ItemCode") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemCode")
                                drAllocationLog("ItemOldCode") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemOldCode")
                                drAllocationLog("ItemID") = DsDetails.Tables("BomStageProduct").Rows(j).Item("AltProductID")
                                drAllocationLog("ItemName") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemName")
                                drAllocationLog("ItemType") = DsDetails.Tables("BomStageProduct").Rows(j).Item("ItemType")
                                drAllocationLog("ArNumber") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ArNumber")
                                drAllocationLog("ProductArID") = DsDetails.Tables("ProductAr").DefaultView.Item(k).Item("ProductArID")
                                ' Both dates are written as dd/MM/yyyy. A lot with no expiry shows
                                ' the date a hundred years ahead that was set above.
                                drAllocationLog("LogData") = "Below Expiry : Expiry date of the product is " & CDate(DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")).ToString("dd/MM/yyyy") & " and the expiry date of the item is " & ExpDate.ToString("dd/MM/yyyy") & ""
                                DsDetails.Tables("BMRAllocationLog").Rows.Add(drAllocationLog)
                            End If
                        Next k
                    End If
                Next j
            End If
            ' Dropping the table means the next call's Fill starts from an empty BomStageProduct
            ' table instead of appending to this one.
            DsDetails.Tables.Remove("BomStageProduct")
        Catch exc
        End Try
        ' Any exception from the Try block is rethrown here. The new message joins the original
        ' message, the class name from TypeName(Me) and the name of the method that raised it. The
        ' original exception is not attached as an inner exception.
        If Not (exc Is Nothing) Then
            Throw New System.ApplicationException(exc.Message & vbNewLine & TypeName(Me) & ":" & exc.TargetSite.Name)
        End If
        exc = Nothing
    End Sub
#End Region

End Class
