' Allocates approved or open stock lots to a single bill-of-materials line of a production order,
' working entirely on the class-level DsDetails dataset. The caller passes the BOM row index i,
' and the routine filters the ProductAr table to the lots matching that row's item and optional
' standard. It then walks those lots in view order, drawing from the class-level dBalQty balance
' until it reaches zero or the lots run out. Each draw adds a BMRAllocation row, raises the lot's
' AllocatedQty and adds to the first visible Shortage row. Lots failing the expiry check are
' written to BMRAllocationLog instead, and an item with no matching lots is passed to
' AllocateAlternateGroups.
Imports System.Data.sqlclient
Partial Public Class dsBPRApprove
    'General Issue without AR
    Private Sub GeneralIssue(ByVal StoreID As String, ByVal ObjConn As SqlConnection, ByVal StrLocID As String, ByVal Tag As String, ByVal i As Integer, ByVal sqlTran As SqlTransaction)
        ' Running amount still to be issued for this BOM row comes from the class field dBalQty,
        ' not from this variable; this one is unused scratch.
        Dim dRequiredQty As Double
        Dim dTotApprovedQty As Double
        Dim drr As DataRow
        Dim drr1 As DataRow
        ' Multiplier applied to the balance before comparing with a lot; 1 means the balance is
        ' taken as is.
        Dim dCalcPercent As Double = 1
        Dim bCheckExpDateForActive As Boolean
        Dim dtExpiryDate As Date
        Dim sStageID As String
        Dim m_Error As Exception = Nothing
        Dim bmrdset As New dsBMRReview
        Try
            ' Parameter text is converted with CBool, so a value that is not a recognisable
            ' Boolean throws here and surfaces through the rethrow at the end.
            bCheckExpDateForActive = CBool(ObjMisc.getParameterValue("blnCheckExpDateForActiveProdOnly")) 'Checking parameter value from table
            If Not IsNothing(DsDetails) Then
                ' When ProductAr holds no rows at all, the routine does nothing, and even the
                ' alternate-group fallback is skipped.
                If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                    ' StrLot decides which lot status is eligible: "OPEN" selects open lots, and
                    ' anything else selects lots with Status 'Approved'.
                    If StrLot = "OPEN" Then
                        ' A StandardID on the BOM row narrows the filter to lots of that standard;
                        ' without one, any standard of the item matches.
                        If Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("StandardID")) Then
                            DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BOM").Rows(i).Item("ITEMID") & "' And StandardID='" & DsDetails.Tables("BOM").Rows(i).Item("StandardID") & "'"
                        Else
                            DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='OPEN' And ProductID='" & DsDetails.Tables("BOM").Rows(i).Item("ITEMID") & "'"
                        End If
                    Else
                        If Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("StandardID")) Then
                            DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BOM").Rows(i).Item("ITEMID") & "' And StandardID='" & DsDetails.Tables("BOM").Rows(i).Item("StandardID") & "'"
                        Else
                            DsDetails.Tables("ProductAr").DefaultView.RowFilter = "Status='Approved' And ProductID='" & DsDetails.Tables("BOM").Rows(i).Item("ITEMID") & "'"
                        End If
                    End If
                    BMRTable()
                    If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                        ' Lots are consumed in the order the filtered view presents them, and the
                        ' loop exits early once the balance is fully covered.
                        For j As Integer = 0 To DsDetails.Tables("ProductAr").DefaultView.Count - 1
                            ' Reset per lot so a QC factor computed for the previous lot is never
                            ' applied to this one.
                            dCalcPercent = 1
                            If IsDBNull(DsDetails.Tables("ProductAr").DefaultView(j).Item("ExpiryDate")) Then
                                ' A lot without an expiry date is treated as expiring a hundred
                                ' years from now, so it is compared like a long-dated lot rather
                                ' than rejected.
                                dtExpiryDate = DateAdd("yyyy", 100, Now) 'Added to select the products with no expiry date( non stable products)
                            Else
                                dtExpiryDate = DsDetails.Tables("ProductAr").DefaultView(j).Item("ExpiryDate")
                            End If
                            ' CDate and CStr throw on a DBNull ProductExpiryDate or
                            ' IngredientState, and that error reaches the caller as the
                            ' ApplicationException built below.
                            If ValidateExpiryDate(bCheckExpDateForActive, CDate(DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")), dtExpiryDate, CStr(DsDetails.Tables("BOM").Rows(i).Item("IngredientState"))) Then 'Call validatexpirydate function for validation
                                ' bAssayCalcII is class state. The first lot seen for a
                                ' formula-bearing row only sets it and keeps dCalcPercent at 1,
                                ' and later lots, or later calls, take the Else branch.
                                If Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("FormulaID")) And bAssayCalcII = False Then
                                    bCalcFail = False
                                    bAssayCalcII = True
                                Else
                                    bCalcFail = False
                                    ' The QC factor is computed only when IsReqQCCal holds the
                                    ' text "TRUE"; otherwise dCalcPercent stays 1.
                                    If DsDetails.Tables("BOM").Rows(i).Item("IsReqQCCal") = "TRUE" Then

                                        ' The returned factor scales dBalQty for this lot only,
                                        ' and the same factor is reused in the quantity comparison
                                        ' and in the balance update further down.
                                        dCalcPercent = FormulaCalculation_IBIS( _
                                                         CStr(DsDetails.Tables("ProductAr").DefaultView(j).Item("ProductArID")), _
                                                         CStr(DsDetails.Tables("ProductAr").DefaultView(j).Item("ProductID")), _
                                                         "", _
                                                         CStr(DsDetails.Tables("ProductAr").DefaultView(j).Item("ArNumber")), _
                                                        dBalQty, _
                                                        ObjConn, _
                                                        sqlTran, i)

                                    End If
                                End If

                                ' Free stock in the lot (AvlQty minus AllocatedQty) is compared
                                ' with the rounded scaled need. For example, AvlQty 500,
                                ' AllocatedQty 120 and dBalQty 200 at factor 1 give 380 >= 200, so
                                ' this lot covers the whole need.
                                If (DsDetails.Tables("ProductAr").DefaultView(j).Item("AvlQty") - DsDetails.Tables("ProductAr").DefaultView(j).Item("AllocatedQty")) >= RoundOff(((dBalQty) * (dCalcPercent)), iRoundOffVal) Then
                                    drr = DsDetails.Tables("BMRAllocation").NewRow
                                    With DsDetails.Tables("BOM").Rows(i)
                                        drr.Item("PlantID") = .Item("PlantID")
                                        drr.Item("ProductionOrderID") = DsDetails.Tables("BOM").Rows(i).Item("ProductionOrderID")
                                        drr.Item("ProductID") = DsDetails.Tables("BOM").Rows(i).Item("ProductID")
                                        drr.Item("ProductBatchSize") = DsDetails.Tables("BOM").Rows(i).Item("ProductBatchSize")
                                        drr.Item("ProductExpiryDate") = DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")
                                        drr.Item("BOMID") = DsDetails.Tables("BOM").Rows(i).Item("BOMID")
                                        drr.Item("BOMStageID") = DsDetails.Tables("BOM").Rows(i).Item("BOMStageID")
                                        ' ReqQty is rounded with the item's round-off digits
                                        ' before being stored.
                                        drr.Item("ReqQty") = RoundOff(DsDetails.Tables("BOM").Rows(i).Item("ReqQty"), iRoundOffVal)  'Calculating decimal digits in AR
                                        drr.Item("StoreID") = DsDetails.Tables("ProductAr").DefaultView(j).Item("StoreID")
                                        drr.Item("StageOrder") = DsDetails.Tables("BOM").Rows(i).Item("StageOrder")
                                        drr.Item("MovementType") = DsDetails.Tables("BOM").Rows(i).Item("MovementType")
                                        drr.Item("ItemID") = DsDetails.Tables("BOM").Rows(i).Item("ItemID")
                                        If Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("StandardID")) Then
                                            drr.Item("StandardID") = DsDetails.Tables("BOM").Rows(i).Item("StandardID")
                                        End If
                                        drr.Item("ExplosionOrder") = DsDetails.Tables("BOM").Rows(i).Item("ExplosionOrder")
                                        drr.Item("ProductArID") = DsDetails.Tables("ProductAr").DefaultView(j).Item("ProductArID")
                                        ' ApprovedQty records the lot's free stock before this
                                        ' issue (380 in the example), not the amount taken.
                                        drr.Item("ApprovedQty") = DsDetails.Tables("ProductAr").DefaultView(j).Item("AvlQty") - _
                                                                    DsDetails.Tables("ProductAr").DefaultView(j).Item("AllocatedQty")

                                        ' Lot total after this issue: the earlier allocation plus
                                        ' the rounded need, 120 + 200 = 320 in the example.
                                        dTotApprovedQty = DsDetails.Tables("ProductAr").DefaultView(j).Item("AllocatedQty") + _
                                                        RoundOff(((dBalQty) * (dCalcPercent)), iRoundOffVal)
                                        ' A positive round-off value rounds the total to that many
                                        ' decimals; zero or less stores the sum unrounded.
                                        If Val(iRoundOffVal) > 0 Then
                                            drr.Item("TotAllocatedQty") = Math.Round(dTotApprovedQty, iRoundOffVal)
                                        Else
                                            drr.Item("TotAllocatedQty") = dTotApprovedQty
                                        End If
                                        ' The amount actually issued from this lot equals the full
                                        ' scaled need, 200 in the example.
                                        drr.Item("AllocatedQty") = RoundOff(((dBalQty) * (dCalcPercent)), iRoundOffVal)
                                        ' These columns receive the literal text "NULL", not
                                        ' DBNull.
                                        drr.Item("NewPharmaGrpID") = "NULL"
                                        drr.Item("ItemRoundOffValue") = iRoundOffVal
                                        drr.Item("IsMain") = "NULL"
                                        drr.Item("IngredientState") = "NULL"
                                        drr.Item("DocumentNumber") = DsDetails.Tables("BOM").Rows(i).Item("DocumentNumber")
                                        ' DocumentDate is stored as dd/MM/yyyy text, so the column
                                        ' holds a formatted string rather than a date value.
                                        drr.Item("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                        drr.Item("ProductCode") = .Item("ProductCode")
                                        drr.Item("ProductOldCode") = .Item("ProductOldCode")
                                        drr.Item("ProductName") = .Item("ProductName")
                                        drr.Item("ItemType") = .Item("ItemType")
                                        drr.Item("ItemOldCode") = .Item("ItemOldCode")
                                        drr.Item("ItemCode") = .Item("ItemCode")
                                        drr.Item("ItemName") = .Item("ItemName")
                                        drr.Item("UnitName") = .Item("UnitName")
                                        drr.Item("PharmaGroup") = .Item("PharmaGrp")
                                        drr.Item("ProductPackID") = .Item("ProductID").ToString
                                        drr.Item("WorkOrderNo") = .Item("WorkOrderNo").ToString
                                        drr.Item("BatchQty") = .Item("BatchQty").ToString
                                        drr.Item("BatchNo") = .Item("BatchNo").ToString
                                        drr.Item("StageName") = .Item("StageName").ToString
                                        drr.Item("StoreName") = DsDetails.Tables("ProductAr").DefaultView(j).Item("StoreName")
                                        drr.Item("DocumentID") = .Item("DocumentID")
                                        drr.Item("LandedRate") = DsDetails.Tables("ProductAr").DefaultView(j).Item("LandedRate")
                                        drr.Item("ARNumber") = DsDetails.Tables("ProductAr").DefaultView(j).Item("ARNumber")
                                    End With
                                    ' The row joins BMRAllocation only after every column has been
                                    ' filled.
                                    DsDetails.Tables("BMRAllocation").Rows.Add(drr)

                                    If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                        Dim AllocatedQty As Double = DsDetails.Tables("ProductAr").DefaultView(j).Item("AllocatedQty") + _
                                        RoundOff(((dBalQty) * (dCalcPercent)), iRoundOffVal)
                                        If Val(iRoundOffVal > 0) Then
                                            dTotApprovedQty = Math.Round(AllocatedQty, iRoundOffVal)
                                        Else
                                            dTotApprovedQty = AllocatedQty
                                        End If
                                        ' The write goes through the view to the underlying
                                        ' ProductAr row. Because the filter does not involve
                                        ' AllocatedQty, the lot stays visible and index j remains
                                        ' valid.
                                        DsDetails.Tables("ProductAr").DefaultView(j).Item("AllocatedQty") = dTotApprovedQty
                                    End If
                                    'Reseting Quantity
                                    dBalQty = 0
                                    ' Running totals go to the first row of the Shortage table's
                                    ' current view. This needs at least one visible row; otherwise
                                    ' the indexing throws and is rethrown below.
                                    DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty")) + Val(drr.Item("AllocatedQty"))
                                    DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty")) + Val(drr.Item("ApprovedQty"))
                                    ' The need is met, so no further lots are examined for this
                                    ' BOM row.
                                    Exit For
                                ElseIf (DsDetails.Tables("ProductAr").DefaultView(j).Item("AvlQty") - DsDetails.Tables("ProductAr").DefaultView(j).Item("AllocatedQty")) < RoundOff(((dBalQty) * (dCalcPercent)), iRoundOffVal) Then
                                    drr1 = DsDetails.Tables("BMRAllocation").NewRow
                                    With DsDetails.Tables("BOM").Rows(i)
                                        drr1.Item("PlantID") = .Item("PlantID")
                                        drr1.Item("ProductionOrderID") = .Item("ProductionOrderID")
                                        drr1.Item("ProductID") = .Item("ProductID")
                                        drr1.Item("ProductBatchSize") = .Item("ProductBatchSize")
                                        drr1.Item("ProductExpiryDate") = .Item("ProductExpiryDate")
                                        drr1.Item("BOMID") = .Item("BOMID")
                                        drr1.Item("BOMStageID") = .Item("BOMStageID")
                                        drr1.Item("StoreID") = DsDetails.Tables("ProductAr").DefaultView(j).Item("StoreID")
                                        drr1.Item("StageOrder") = .Item("StageOrder")
                                        drr1.Item("MovementType") = .Item("MovementType")
                                        drr1.Item("ItemID") = .Item("ItemID")
                                        If Not IsDBNull(.Item("StandardID")) Then
                                            drr1.Item("StandardID") = .Item("StandardID")
                                        End If
                                        drr1.Item("ExplosionOrder") = .Item("ExplosionOrder")
                                        drr1.Item("ProductArID") = DsDetails.Tables("ProductAr").DefaultView(j).Item("ProductArID")
                                        ' As in the full-cover branch, ApprovedQty is the lot's
                                        ' free stock before issue.
                                        drr1.Item("ApprovedQty") = DsDetails.Tables("ProductAr").DefaultView(j).Item("AvlQty") - _
                                                                        DsDetails.Tables("ProductAr").DefaultView(j).Item("AllocatedQty")
                                        ' The lot is drained entirely, so its new total equals
                                        ' AvlQty.
                                        dTotApprovedQty = DsDetails.Tables("ProductAr").DefaultView(j).Item("AvlQty")
                                        If Val(iRoundOffVal) > 0 Then
                                            drr1.Item("TotAllocatedQty") = Math.Round(dTotApprovedQty, iRoundOffVal)
                                        Else
                                            drr1.Item("TotAllocatedQty") = dTotApprovedQty
                                        End If
                                        ' Everything still free in the lot is issued. With AvlQty
                                        ' 50 and AllocatedQty 20, this row takes 30.
                                        drr1.Item("AllocatedQty") = DsDetails.Tables("ProductAr").DefaultView(j).Item("AvlQty") - _
                                                                    DsDetails.Tables("ProductAr").DefaultView(j).Item("AllocatedQty")
                                        drr1.Item("NewPharmaGrpID") = "NULL"
                                        drr1.Item("ItemRoundOffValue") = iRoundOffVal
                                        drr1.Item("IsMain") = "NULL"
                                        drr1.Item("IngredientState") = "NULL"

                                        drr1.Item("DocumentID") = .Item("DocumentID")
                                        drr1.Item("DocumentNumber") = .Item("DocumentNumber")
                                        drr1.Item("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                        drr1.Item("ProductCode") = .Item("ProductCode")
                                        drr1.Item("ProductOldCode") = .Item("ProductOldCode")
                                        drr1.Item("ProductName") = .Item("ProductName")
                                        drr1.Item("ItemType") = .Item("ItemType")
                                        drr1.Item("ItemOldCode") = .Item("ItemOldCode")
                                        drr1.Item("ItemCode") = .Item("ItemCode")
                                        drr1.Item("ItemName") = .Item("ItemName")
                                        drr1.Item("UnitName") = .Item("UnitName")
                                        drr1.Item("PharmaGroup") = .Item("PharmaGrp")
                                        drr1.Item("ProductPackID") = .Item("ProductID").ToString
                                        drr1.Item("BatchNo") = .Item("BatchNo").ToString
                                        drr1.Item("WorkOrderNo") = .Item("WorkOrderNo").ToString
                                        drr1.Item("BatchQty") = .Item("BatchQty").ToString
                                        drr1.Item("StageName") = .Item("StageName").ToString
                                        drr1.Item("StoreName") = DsDetails.Tables("ProductAr").DefaultView(j).Item("StoreName")
                                        drr1.Item("LandedRate") = DsDetails.Tables("ProductAr").DefaultView(j).Item("LandedRate")
                                        drr1.Item("ARNumber") = DsDetails.Tables("ProductAr").DefaultView(j).Item("ARNumber")
                                    End With
                                    DsDetails.Tables("BMRAllocation").Rows.Add(drr1)
                                    If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                        ' The lot's AllocatedQty becomes AvlQty, leaving no free
                                        ' stock for later allocations in this run.
                                        Dim AllocatedQty As Double = DsDetails.Tables("ProductAr").DefaultView(j).Item("AvlQty")
                                        If Val(iRoundOffVal > 0) Then
                                            dTotApprovedQty = Math.Round(AllocatedQty, iRoundOffVal)
                                        Else
                                            dTotApprovedQty = AllocatedQty
                                        End If
                                        DsDetails.Tables("ProductAr").DefaultView(j).Item("AllocatedQty") = dTotApprovedQty
                                    End If

                                    ' The remaining need is the scaled balance minus what this lot
                                    ' gave. With dBalQty 100 at factor 1 and 30 issued, 70 is
                                    ' carried to the next lot.
                                    dBalQty = (dBalQty * (dCalcPercent)) - drr1.Item("AllocatedQty")

                                    ' A non-unit factor gets a further proportional reduction
                                    ' before rounding; at factor 1 the balance is only rounded.
                                    If dCalcPercent <> 1 Then
                                        dBalQty = dBalQty - dBalQty * dCalcPercent / (100 + dCalcPercent)
                                        dBalQty = RoundOff(dBalQty, iRoundOffVal)
                                    Else
                                        dBalQty = RoundOff(dBalQty, iRoundOffVal)
                                    End If
                                    ' Partial issues accumulate into the same first Shortage row
                                    ' as full ones, so the row ends with the sum over all lots
                                    ' used.
                                    DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty")) + Val(drr1.Item("AllocatedQty"))
                                    DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty")) + Val(drr1.Item("ApprovedQty"))

                                End If
                            Else ' if date validation
                                ' A lot rejected by ValidateExpiryDate is not allocated; a log row
                                ' records the product and lot instead, and the loop moves on to
                                ' the next lot.
                                Dim drr4 As DataRow = DsDetails.Tables("BMRAllocationLog").NewRow
                                drr4.Item("ProductID") = DsDetails.Tables("BOM").Rows(i).Item("ProductID")
                                drr4.Item("ProductOldCode") = DsDetails.Tables("BOM").Rows(i).Item("ProductOldCode")
                                drr4.Item("ProductCode") = DsDetails.Tables("BOM").Rows(i).Item("ProductCode")
                                drr4.Item("ProductName") = DsDetails.Tables("BOM").Rows(i).Item("ProductName")
                                drr4.Item("ItemName") = DsDetails.Tables("BOM").Rows(i).Item("ItemName")
                                drr4.Item("ItemOldCode") = DsDetails.Tables("BOM").Rows(i).Item("ItemOldCode")
                                drr4.Item("ItemType") = DsDetails.Tables("BOM").Rows(i).Item("ItemType")
                                drr4.Item("ItemCode") = DsDetails.Tables("BOM").Rows(i).Item("ItemCode")
                                drr4.Item("ItemID") = DsDetails.Tables("BOM").Rows(i).Item("ItemID")
                                drr4.Item("ArNumber") = DsDetails.Tables("ProductAr").DefaultView(j).Item("ArNumber")
                                drr4.Item("ProductArID") = DsDetails.Tables("ProductAr").DefaultView(j).Item("ProductArID")
                                ' Message carries both expiry dates as dd/MM/yyyy text so the
                                ' rejection can be read without the lot data.
                                drr4.Item("LogData") = "Below Expiry : Expiry date of the product is " & CDate(DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")).ToString("dd/MM/yyyy") + " and the expiry date of the item is " & dtExpiryDate.ToString("dd/MM/yyyy") & ""
                                DsDetails.Tables("BMRAllocationLog").Rows.Add(drr4)
                            End If
                        Next
                    Else ' if bmr's empty
                        ' No lot matched the filter; the row's BOMStageProductID and Tag go to
                        ' AllocateAlternateGroups, and the same call is made whether or not Tag is
                        ' blank.
                        If Trim(Tag) <> "" Then
                            ' If Alternate group exists-
                            AllocateAlternateGroups(DsDetails.Tables("BOM").Rows(i).Item("BOMStageProductID"), Tag, ObjConn, StrLocID, i, sqlTran)
                        Else
                            AllocateAlternateGroups(DsDetails.Tables("BOM").Rows(i).Item("BOMStageProductID"), Tag, ObjConn, StrLocID, i, sqlTran)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception is held here and raised after the Try block, so every failure inside
            ' it reaches the caller the same way.
            m_Error = ex
        End Try
        If Not m_Error Is Nothing Then
            ' The caller receives a new ApplicationException whose text is the original message
            ' plus this class's type name and the name of the failing method; the original
            ' exception is not attached as its inner exception.
            Throw New ApplicationException(m_Error.Message & vbCrLf & TypeName(Me) & ":" & m_Error.TargetSite.Name)
        End If
        ' Cleared after the check; it is a local, so it holds no state between calls.
        m_Error = Nothing
    End Sub

End Class
