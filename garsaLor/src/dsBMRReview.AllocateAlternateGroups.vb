' Allocates the still-unmet quantity of one BOM row (row i of the BOM table) from the stock lots
' of the alternate products defined for a BOM stage product. It loads the alternates into a
' temporary BomStageProduct table in priority order. For each alternate it filters the shared
' ProductAr table to matching lots, then walks those lots: lots that pass the expiry check get a
' BMRAllocation row, lots that fail get a BMRAllocationLog row. Each allocation raises the lot's
' AllocQty, lowers the class-level dBalQty and updates the main item's Shortage row. The caller
' must have filled BOM, ProductAr, Shortage, BMRAllocation and BMRAllocationLog in DsDetails, and
' set dBalQty, StrLot, StoreID and iRoundOffVal, before calling.
Imports System.Data.SqlClient
Partial Public Class dsBMRReview

    ''' <summary>
    ''' StrStgProdID picks the BOM stage product whose alternates are tried. A non-empty Tag limits
    ''' lots to the class-level StoreID. i indexes the BOM row being allocated. The query runs on
    ''' ObjConn inside sqlTran. Results are returned only through changes to DsDetails and dBalQty.
    ''' </summary>
    Public Sub AllocateAlternateGroups(ByVal StrStgProdID As String, ByVal Tag As String, ByVal ObjConn As SqlConnection, ByVal StrLocID As String, ByVal i As Integer, ByVal sqlTran As SqlTransaction)
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim dblTotAllocQty As Double
        Dim DblAltAlloc As Double
        Dim bCheckExpDateForActiveProdOnly As Boolean
        Dim bIgnoreItemExpDateInBmr As Boolean
        Dim dExpirydate As Date
        Dim StrSQl As String
        Dim Err As Exception
        Dim AlternateLoop As Integer
        Dim dblFormulaValues As Double
        Dim retValue As Double
        Dim BMRDataRow As DataRow
        Dim BMRAllocationRow As DataRow
        Dim BMRAllocationLogRow As DataRow
        Dim intAllocRow As Integer

        Try
            ' Both flags are read once here and passed unchanged to ValidateExpiryDate for every
            ' lot examined below.
            bCheckExpDateForActiveProdOnly = ObjMisc.getParameterValue("blnCheckExpDateForActiveProdOnly")
            bIgnoreItemExpDateInBmr = ObjMisc.getParameterValue("IgnoreItemExpDateInBmr")

            'For Alternate
            StrSQl = "SELECT Cast(BomStageProduct.BomStageProductID as Varchar(50)) as BomStageProductID,Cast(BomStageProduct.BomStageID as Varchar(50)) BomStageID,"
            ' IDs are cast to varchar so that they can be spliced as quoted strings into the
            ' DataView RowFilter expressions below.
            StrSQl += "BomStageProduct.MovementType,Cast(BomStageProduct.ProductID as Varchar(50)) as ProductID,"
            StrSQl += "Cast(BomStageProduct.StandardID as Varchar(50)) as StandardID,BomStageProduct.ExplosionOrder, BomStageProduct.Quantity,"
            StrSQl += "Cast(BomStageProduct.FormulaID as Varchar(50)) as FormulaID,BomStageProduct.IsMain,BomStageProduct.IngredientState,"
            StrSQl += "Cast(BomStageAlternateProduct.BomStageAlternateProductID as Varchar(50)) as BomStageAlternateProductID,"
            StrSQl += "Cast(BomStageAlternateProduct.ProductID as Varchar(50)) AS AltProductID,Cast(BomStageAlternateProduct.StandardID as Varchar(50)) AS AltProductStdID,"
            StrSQl += "BomStageAlternateProduct.Quantity AS AltProductQty,BomStageAlternateProduct.Priority,"
            StrSQl += " Product.Code as ItemCode, Product.oldCode as ItemOldCode , Product.Name as ItemName, Producttype.name as ItemType, UOM.Name as Unitname, Standard.Name as PharmaGroup  "
            ' The inner joins to Product, ProductType and the store UOM code drop any alternate
            ' lacking those rows. The Standard join is outer, so PharmaGroup can come back as
            ' DBNull.
            StrSQl += " From BomStageProduct INNER JOIN BomStageAlternateProduct ON BomStageProduct.BomStageProductID=BomStageAlternateProduct.BomStageProductID"
            StrSQl += " inner join Product on  BomStageAlternateProduct.ProductID=Product.ProductID inner join ProductType on ProductType.ProductTypeID=Product.ProductTypeID"
            StrSQl += " left Outer join Code as Standard on Standard.CodeID=BomStageAlternateProduct.StandardID "
            StrSQl += " inner join Code as UOM on UOM.codeID=product.StoreUOM "
            ' Ascending Priority order means the alternate with the lowest Priority value is tried
            ' first, and later ones only while dBalQty stays above zero.
            StrSQl += " WHERE(BomStageProduct.BomStageProductID = @BomStageProductID) Order by BomStageAlternateProduct.Priority"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = StrSQl
                .Connection = ObjConn
                .Transaction = sqlTran
                ' A Nothing stage product ID is sent as an empty string, so the parameter always
                ' carries a value.
                .Parameters.AddWithValue("@BomStageProductID", If(StrStgProdID, String.Empty))
            End With
            If Not IsNothing(ObjConn) Then
                da.SelectCommand = cmd
                ' Fill adds the rows into a table named BomStageProduct inside DsDetails, creating
                ' it if it is not there. That table is removed again at the end of the method so
                ' the next call starts from an empty table.
                da.Fill(DsDetails, "BomStageProduct")
            End If
            If DsDetails.Tables("BomStageProduct").Rows.Count > 0 Then 'Checking Alternate Table
                ' Each pass handles one alternate product. dBalQty, shared with the caller,
                ' carries the remaining requirement from one alternate to the next.
                For AlternateLoop = 0 To DsDetails.Tables("BomStageProduct").Rows.Count - 1
                    ' StrLot decides which lots qualify: "OPEN" selects lots with Status OPEN, any
                    ' other value selects Approved lots.
                    If StrLot = "OPEN" Then 'If Lot Number AS OPEN
                        ' With a non-empty Tag the filter also requires StoreID. An alternate with
                        ' a standard must also match that StandardID, while one without a standard
                        ' accepts lots of any standard.
                        If Tag <> "" Then
                            'For Alternateitem
                            If Not IsDBNull(DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID")) Then
                                ' The filter is set on the shared DefaultView of ProductAr. All
                                ' indexing by ProductArLoop below reads through this view, so the
                                ' filter must stay unchanged until the lot loop ends.
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID") & "' And StandardID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID") & "' And StoreID='" & StoreID & "'"
                            Else
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID") & "' And StoreID='" & StoreID & "'"
                            End If
                        Else
                            If Not IsDBNull(DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID")) Then
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID") & "' And StandardID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID") & "'"
                            Else
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID") & "'"
                            End If
                        End If
                    Else 'If Ar Number
                        If Tag <> "" Then
                            If Not IsDBNull(DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID")) Then
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID") & "' And StandardID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID") & "' And StoreID='" & StoreID & "'"
                            Else
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID") & "' And StoreID='" & StoreID & "'"
                            End If
                        Else
                            If Not IsDBNull(DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID")) Then
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID") & "' And StandardID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID") & "'"
                            Else
                                DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID") & "'"
                            End If
                        End If
                    End If
                    ' An empty view means the alternate has no qualifying lots, and control falls
                    ' through to the dBalQty check for the next alternate.
                    If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                        Dim ProductArLoop As Integer
                        For ProductArLoop = 0 To DsDetails.Tables("ProductAr").DefaultView.Count - 1
                            ' The quantity factor is reset to 1 for each lot so that a factor
                            ' computed for one lot never carries over to the next.
                            dblFormulaValues = 1
                            If (IsDBNull(DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ExpiryDate"))) Then
                                ' A lot without an expiry date is treated as expiring 100 years
                                ' from now for the comparison below.
                                dExpirydate = DateAdd("yyyy", 100, Now())
                            Else
                                dExpirydate = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ExpiryDate")
                            End If

                            ' The finished product's expiry date and ingredient state come from
                            ' BOM row i. Lots failing this check go to the log branch and leave
                            ' dBalQty unchanged.
                            If ValidateExpiryDate(bCheckExpDateForActiveProdOnly, CDate(DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")), dExpirydate, CStr(DsDetails.Tables("BOM").Rows(i).Item("IngredientState")), bIgnoreItemExpDateInBmr) Then
                                ' Only when the BOM row's IsReqQCCal text is "TRUE" is a
                                ' lot-specific factor computed by FormulaCalculation_IBIS from
                                ' this lot's AR data and the current dBalQty. Otherwise the factor
                                ' stays 1.
                                If DsDetails.Tables("BOM").Rows(i).Item("IsReqQCCal") = "TRUE" Then
                                    dblFormulaValues = FormulaCalculation_IBIS(DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ProductArID"), DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ProductID"), "", DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ArNumber"), dBalQty, ObjConn, sqlTran, i)
                                End If
                                ' The quantity needed from this lot is the remaining requirement
                                ' times the factor, rounded by UpperRoundOff. Example: dBalQty 10
                                ' with factor 1 gives 10, and with factor 1.25 gives 12.5 before
                                ' rounding.
                                dblTotAllocQty = UpperRoundOff(dBalQty * dblFormulaValues, iRoundOffVal)
                                ' Free quantity is BalanceQty minus AllocQty. A lot with no free
                                ' quantity matches neither branch below and is skipped silently.
                                If DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty") > 0 Then 'Checking Is there Balance Qty in Alt ProdAr Item
                                    ' This branch runs when the lot covers the whole need.
                                    ' Example: BalanceQty 50, AllocQty 30 leaves 20 free, which
                                    ' covers a need of 12.
                                    If (DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty")) >= dblTotAllocQty Then   'Condition for Checking balanceqty of the product is Equal To or Greater than the Required Qty
                                        Call BMRTable()

                                        BMRAllocationRow = DsDetails.Tables("BMRAllocation").NewRow
                                        ' Order, product, stage and document fields are copied
                                        ' from BOM row i. Item fields come from the alternate, and
                                        ' the store, lot and AR number come from the lot.
                                        BMRDataRow = DsDetails.Tables("BOM").Rows(i)

                                        BMRAllocationRow("PlantID") = BMRDataRow("PlantID")
                                        BMRAllocationRow("ProductionOrderID") = BMRDataRow("ProductionOrderID")
                                        BMRAllocationRow("ProductID") = BMRDataRow("ProductID")
                                        BMRAllocationRow("ProductBatchSize") = BMRDataRow("ProductBatchSize")
                                        BMRAllocationRow("ProductExpiryDate") = BMRDataRow("ProductExpiryDate")
                                        BMRAllocationRow("BOMID") = BMRDataRow("BOMID")
                                        BMRAllocationRow("BOMStageID") = BMRDataRow("BOMStageID")
                                        BMRAllocationRow("StageName") = BMRDataRow("StageName")

                                        BMRAllocationRow("StoreID") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("StoreID")

                                        BMRAllocationRow("StageOrder") = BMRDataRow("StageOrder")
                                        BMRAllocationRow("Reqqty") = dblTotAllocQty
                                        BMRAllocationRow("MovementType") = BMRDataRow("MovementType")
                                        ' ItemID records the alternate product actually issued,
                                        ' not the BOM's main item.
                                        BMRAllocationRow("ItemID") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID")
                                        If Not IsDBNull(DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID")) Then BMRAllocationRow("StandardID") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID")
                                        BMRAllocationRow("ExplosionOrder") = BMRDataRow("ExplosionOrder")
                                        BMRAllocationRow("ProductArID") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ProductArID")
                                        ' ApprovedQty here is the lot's free quantity before this
                                        ' allocation, 20 in the example.
                                        BMRAllocationRow("ApprovedQty") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty")
                                        ' The lot's running total after this allocation: 30 + 12 =
                                        ' 42 in the example.
                                        DblAltAlloc = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty") + dblTotAllocQty

                                        ' Rounding is applied only when iRoundOffVal converts to a
                                        ' positive number; otherwise the sum is stored as is.
                                        If Val(iRoundOffVal) > 0 Then
                                            BMRAllocationRow("TotAllocatedQty") = UpperRoundOff(DblAltAlloc, iRoundOffVal)
                                        Else
                                            BMRAllocationRow("TotAllocatedQty") = DblAltAlloc
                                        End If
                                        BMRAllocationRow("AllocatedQty") = UpperRoundOff(dblTotAllocQty, iRoundOffVal)

                                        ' These columns receive the literal text "NULL", not
                                        ' DBNull.
                                        BMRAllocationRow("NewPharmaGrpID") = "NULL"
                                        BMRAllocationRow("ItemRoundOffValue") = iRoundOffVal
                                        BMRAllocationRow("IsMain") = "NULL"
                                        BMRAllocationRow("IngredientState") = "NULL"
                                        BMRAllocationRow("DocumentNumber") = BMRDataRow("DocumentNumber")
                                        ' DocumentDate is stored as dd/MM/yyyy text, not as a date
                                        ' value.
                                        BMRAllocationRow("DocumentDate") = CDate(BMRDataRow("DocumentDate")).ToString("dd/MM/yyyy")
                                        BMRAllocationRow("ProductName") = BMRDataRow("ProductName")
                                        BMRAllocationRow("ProductCode") = BMRDataRow("ProductCode")
                                        BMRAllocationRow("ProductOldCode") = BMRDataRow("ProductOldCode")
                                        BMRAllocationRow("ItemCode") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemCode")
                                        BMRAllocationRow("ItemOldCode") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemOldCode")
                                        BMRAllocationRow("ItemName") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemName")
                                        BMRAllocationRow("ItemType") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemType")
                                        BMRAllocationRow("UnitName") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("UnitName")
                                        BMRAllocationRow("PharmaGroup") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("PharmaGroup")
                                        BMRAllocationRow("ARNumber") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ARNumber")
                                        BMRDataRow = Nothing

                                        DsDetails.Tables("BMRAllocation").Rows.Add(BMRAllocationRow)
                                        ' The index of the row just added is kept so the Shortage
                                        ' update can read back its ApprovedQty.
                                        intAllocRow = DsDetails.Tables("BMRAllocation").Rows.Count - 1

                                        If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                                            If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                                ' Writing the new total (42 in the example) back
                                                ' into the lot makes later lots, alternates and
                                                ' calls see only the remaining free quantity.
                                                retValue = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty") + dblTotAllocQty
                                                DblAltAlloc = retValue
                                                DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty") = DblAltAlloc
                                            End If
                                        End If

                                        dBalQty = 0
                                        If DsDetails.Tables("Shortage").Rows.Count > 0 Then
                                            ' Shortage is matched by the main ProductID of the
                                            ' stage product, not the alternate's, so alternate
                                            ' allocations are booked against the main item's
                                            ' shortage.
                                            DsDetails.Tables("Shortage").DefaultView.RowFilter = "ItemID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ProductID") & "'"
                                            If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                                ' A full allocation adds the lot-unit quantity,
                                                ' clears the shortage to 0 and adds the lot's free
                                                ' quantity to ApprovedQty. Only AllocatedQty is then
                                                ' rounded.
                                                DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty")) + Val(dblTotAllocQty)
                                                DsDetails.Tables("Shortage").DefaultView(0).Item("Shortage") = 0
                                                DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(intAllocRow).Item("ApprovedQty"))
                                                DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = RoundOff(DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty"), iRoundOffVal)
                                            End If
                                        End If
                                        ' This leaves the lot loop. The alternate loop then
                                        ' stops because dBalQty is zero.
                                        Exit For 'Product Ar item is Allocated So Exit form Loop
                                    ElseIf (DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty")) < dblTotAllocQty Then
                                        ' This branch runs when the lot has less free than needed:
                                        ' its whole free quantity is taken and the rest stays in
                                        ' dBalQty. Example: BalanceQty 50, AllocQty 42 leaves 8
                                        ' free against a need of 12.
                                        Call BMRTable()
                                        BMRAllocationLogRow = DsDetails.Tables("BMRAllocation").NewRow
                                        BMRDataRow = DsDetails.Tables("BOM").Rows(i)

                                        BMRAllocationLogRow("PlantID") = BMRDataRow("PlantID")
                                        BMRAllocationLogRow("ProductionOrderID") = BMRDataRow("ProductionOrderID")
                                        BMRAllocationLogRow("ProductID") = BMRDataRow("ProductID")
                                        BMRAllocationLogRow("ProductBatchSize") = BMRDataRow("ProductBatchSize")
                                        BMRAllocationLogRow("ProductExpiryDate") = BMRDataRow("ProductExpiryDate")
                                        BMRAllocationLogRow("BOMID") = BMRDataRow("BOMID")
                                        BMRAllocationLogRow("BOMStageID") = BMRDataRow("BOMStageID")
                                        BMRAllocationLogRow("StageName") = BMRDataRow("StageName")
                                        BMRAllocationLogRow("StoreID") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("StoreID")
                                        BMRAllocationLogRow("StageOrder") = BMRDataRow("StageOrder")

                                        BMRAllocationLogRow("MovementType") = BMRDataRow("MovementType")


                                        BMRAllocationLogRow("ReqQty") = dblTotAllocQty
                                        BMRAllocationLogRow("ItemID") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID")
                                        If Not IsDBNull(DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID")) Then BMRAllocationLogRow("StandardID") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductStdID")
                                        BMRAllocationLogRow("ExplosionOrder") = BMRDataRow("ExplosionOrder")
                                        BMRAllocationLogRow("ProductArID") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ProductArID")

                                        ' Unlike the full branch, ApprovedQty here is the lot's
                                        ' whole BalanceQty (50 in the example), not its free
                                        ' quantity.
                                        BMRAllocationLogRow("ApprovedQty") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("BalanceQty")

                                        ' DblAltAlloc becomes the rounded free quantity (8 in the
                                        ' example). The lot total, the dBalQty reduction and the
                                        ' shortage update below all use it.
                                        DblAltAlloc = UpperRoundOff(DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty"), iRoundOffVal)

                                        ' TotAllocatedQty is the lot's new total, 42 + 8 = 50.
                                        BMRAllocationLogRow("TotAllocatedQty") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty") + DblAltAlloc

                                        ' AllocatedQty stores the unrounded free quantity, whereas
                                        ' DblAltAlloc above is rounded.
                                        BMRAllocationLogRow("AllocatedQty") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty")

                                        BMRAllocationLogRow("NewPharmaGrpID") = "NULL"
                                        BMRAllocationLogRow("ItemRoundOffValue") = iRoundOffVal
                                        BMRAllocationLogRow("IsMain") = "NULL"
                                        BMRAllocationLogRow("IngredientState") = "NULL"
                                        BMRAllocationLogRow("DocumentNumber") = BMRDataRow("DocumentNumber")
                                        BMRAllocationLogRow("DocumentDate") = CDate(BMRDataRow("DocumentDate")).ToString("dd/MM/yyyy")
                                        BMRAllocationLogRow("ProductName") = BMRDataRow("ProductName")
                                        BMRAllocationLogRow("ProductCode") = BMRDataRow("ProductCode")
                                        BMRAllocationLogRow("ProductOldCode") = BMRDataRow("ProductOldCode")
                                        BMRAllocationLogRow("ItemCode") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemCode")
                                        BMRAllocationLogRow("ItemOldCode") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemOldCode")
                                        BMRAllocationLogRow("ItemName") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemName")
                                        BMRAllocationLogRow("ItemType") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemType")
                                        BMRAllocationLogRow("UnitName") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("UnitName")
                                        BMRAllocationLogRow("PharmaGroup") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("PharmaGroup")
                                        BMRAllocationLogRow("ARNumber") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ARNumber")

                                        BMRDataRow = Nothing

                                        DsDetails.Tables("BMRAllocation").Rows.Add(BMRAllocationLogRow)
                                        intAllocRow = DsDetails.Tables("BMRAllocation").Rows.Count - 1

                                        ' Lot quantity is converted back to requirement units by
                                        ' dividing by the factor. Example: 8 free with factor 1.25
                                        ' lowers dBalQty by 6.4 (10 becomes 3.6). With factor 1 it
                                        ' lowers dBalQty by 8 (10 becomes 2).
                                        If dblFormulaValues <> 1 Then
                                            dBalQty = dBalQty - ((DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty")) / dblFormulaValues)
                                        Else
                                            dBalQty = dBalQty - (DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty"))
                                        End If

                                        ' The remainder is rounded up when QC calculation applies
                                        ' and rounded normally otherwise, before the next lot's
                                        ' need is computed from it.
                                        If DsDetails.Tables("BOM").Rows(i).Item("IsReqQCCal") = "TRUE" Then
                                            dBalQty = UpperRoundOff(dBalQty, iRoundOffVal)
                                        Else
                                            dBalQty = RoundOff(dBalQty, iRoundOffVal)
                                        End If

                                        If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                                            If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                                retValue = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty") + DblAltAlloc
                                                DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("AllocQty") = retValue
                                            End If
                                        End If
                                        If DsDetails.Tables("Shortage").Rows.Count > 0 Then
                                            ' At this point DblAltAlloc holds only the quantity
                                            ' taken from the lot in this pass.
                                            DsDetails.Tables("Shortage").DefaultView.RowFilter = "ItemID='" & DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ProductID") & "'"
                                            If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                                ' AllocatedQty rises and Shortage falls by the same
                                                ' amount, in requirement units: 8 / 1.25 = 6.4 with
                                                ' a factor, 8 without one.
                                                If dblFormulaValues <> 1 Then
                                                    DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty")) + ((Val(DblAltAlloc) / dblFormulaValues))

                                                    DsDetails.Tables("Shortage").DefaultView(0).Item("Shortage") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("Shortage")) - ((Val(DblAltAlloc) / dblFormulaValues))


                                                Else
                                                    DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty")) + Val(DblAltAlloc)

                                                    DsDetails.Tables("Shortage").DefaultView(0).Item("Shortage") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("Shortage")) - (Val(DblAltAlloc))
                                                End If


                                                ' ApprovedQty grows by the value stored in the new
                                                ' allocation row, which in this branch is the lot's
                                                ' BalanceQty.
                                                DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(intAllocRow).Item("ApprovedQty"))
                                                ' Only AllocatedQty is rounded. Shortage keeps its
                                                ' unrounded value.
                                                DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = RoundOff(DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty"), iRoundOffVal)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' A lot failing the expiry check is written to BMRAllocationLog
                                ' with both dates. No stock is allocated and the loop moves on to
                                ' the next lot.
                                BMRAllocationLogRow = DsDetails.Tables("BMRAllocationLog").NewRow
                                'For that Item
                                BMRAllocationLogRow("ProductID") = DsDetails.Tables("BOM").Rows(i).Item("ProductID")
                                BMRAllocationLogRow("ProductName") = DsDetails.Tables("BOM").Rows(i).Item("ProductName")
                                BMRAllocationLogRow("ProductCode") = DsDetails.Tables("BOM").Rows(i).Item("ProductCode")

                                BMRAllocationLogRow("ProductOldCode") = DsDetails.Tables("BOM").Rows(i).Item("ProductOldCode")

                                BMRAllocationLogRow("ItemCode") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemCode")

                                BMRAllocationLogRow("ItemOldCode") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemOldCode")

                                BMRAllocationLogRow("ItemID") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("AltProductID")
                                BMRAllocationLogRow("ItemName") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemName")
                                BMRAllocationLogRow("ItemType") = DsDetails.Tables("BomStageProduct").Rows(AlternateLoop).Item("ItemType")
                                BMRAllocationLogRow("ArNumber") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ARNumber")
                                BMRAllocationLogRow("ProductArID") = DsDetails.Tables("ProductAr").DefaultView(ProductArLoop).Item("ProductArID")
                                ' Both dates are formatted as dd/MM/yyyy. The item date is the
                                ' substituted far-future date when the lot has no expiry.
                                BMRAllocationLogRow("LogData") = "Below Expiry : Expiry date of the product is " & CDate(DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")).ToString("dd/MM/yyyy") & " and the expiry date of the item is " & dExpirydate.ToString("dd/MM/yyyy")

                                DsDetails.Tables("BMRAllocationLog").Rows.Add(BMRAllocationLogRow)

                            End If
                        Next

                    End If
                    ' Once the remainder is zero or less, lower-priority alternates are not
                    ' examined. Otherwise the next alternate's lots are tried for what is left.
                    If dBalQty <= 0 Then Exit For
                Next
            End If
            ' The temporary table is dropped so the next call's Fill does not append to this
            ' call's alternates.
            DsDetails.Tables.Remove("BomStageProduct")
        Catch ex As Exception
            ' The exception is held and rethrown after the Try block.
            Err = ex
        End Try
        ' The new exception carries only the original message plus this class's type name and the
        ' name of the method where the error arose. The original exception is not attached.
        If Not Err Is Nothing Then Throw New ApplicationException(Err.Message & vbCrLf & TypeName(Me) & ":" & Err.TargetSite.Name)
        Err = Nothing
    End Sub

End Class
