' Allocates stock lots to one bill-of-materials line of a batch record, working inside the shared
' DsDetails dataset and the quantity still owed in dBalQty. GeneralIssue filters the ProductAr
' lots for the line's item by the OPEN or Approved status that StrLot selects, then walks the
' matching lots in view order. Lots that fail ValidateExpiryDate are written to BMRAllocationLog
' instead. Each usable lot produces a BMRAllocation row, raises the lot's AllocQty and updates the
' first row of the Shortage view. A lot that covers the whole remainder ends the walk, a partial
' lot lowers dBalQty and the walk goes on, and anything still owed afterwards is handed to
' AllocateAlternateGroups.
Imports System.Data.SqlClient

Partial Public Class dsBMRReview


#Region "Methods"
    ''' <summary>
    ''' Works on BOM row i and on item 0 of the Shortage default view, so that view is expected to
    ''' be narrowed to this line's shortage record before the call. dBalQty must already hold the
    ''' quantity still required for the line; it is reduced here as lots are consumed. The
    ''' connection and transaction are only passed on to FormulaCalculation_IBIS, NewPOtency and
    ''' AllocateAlternateGroups. Tag is only passed on to AllocateAlternateGroups.
    ''' </summary>
    Private Sub GeneralIssue(ByVal StoreID As String, ByVal ObjConn As SqlClient.SqlConnection, ByVal StrLocID As String, ByVal Tag As String, ByVal i As Integer, ByVal sqlTran As SqlClient.SqlTransaction)
        ' Both flags are read once per call from ObjMisc and only steer ValidateExpiryDate.
        Dim blnCheckExpDateForActiveProdOnly As Boolean
        Dim blnIgnoreItemExpDate As Boolean

        ' Expiry date of the lot being checked; a lot with no expiry gets a date 100 years ahead
        ' so it is compared as if it never expires soon.
        Dim dtArExpAfter As Date
        ' Holds any exception caught in the Try block so it can be rethrown in wrapped form after
        ' the block ends.
        Dim ex As Exception = Nothing
        Dim dblAllocateQty As Double
        Dim j As Integer
        ' Potency factor for the current lot; 1 means no adjustment, any other value comes from
        ' FormulaCalculation_IBIS and scales the quantity taken from the lot.
        Dim dblPotency As Double
        Dim dblNewPotency As Double
        ' Reused for two meanings: first the lot's new running allocated total, and later, in the
        ' full-cover branch, the potency-free quantity credited to the Shortage record.
        Dim dblTotAllocQty As Double
        Dim objOldRow, objNewRow, objNewRow1 As DataRow
        Try

            blnCheckExpDateForActiveProdOnly = ObjMisc.getParameterValue("blnCheckExpDateForActiveProdOnly")
            blnIgnoreItemExpDate = ObjMisc.getParameterValue("IgnoreItemExpDateInBmr")

            ' When DsDetails is Nothing or ProductAr has no rows, nothing is allocated, dBalQty is
            ' left as it was and no alternate allocation is attempted.
            If Not IsNothing(DsDetails) Then
                If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                    ' StrLot equal to "OPEN" draws on lots whose Status is OPEN; any other value
                    ' draws on Approved lots only.
                    If StrLot = "OPEN" Then
                        ' When the BOM line names a standard, a lot must match both the line's
                        ' ITEMID and that StandardID; otherwise lots of any standard for the item
                        ' qualify. The lot's ProductID is compared with the consumed item, not
                        ' with the finished product.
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
                    Call BMRTable()
                    ' With no matching lot the loop is skipped and the full dBalQty falls through
                    ' to the alternate allocation after the loop.
                    If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                        ' Lots are consumed in the view's current order, so earlier lots are drawn
                        ' down first and later ones are only reached while a balance remains.
                        For j = 0 To DsDetails.Tables("ProductAr").DefaultView.Count - 1
                            ' Reset for every lot so a potency factor computed for the previous
                            ' lot is not applied to this one.
                            dblPotency = 1
                            If IsDBNull(DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ExpiryDate")) Then
                                dtArExpAfter = DateAdd("yyyy", 100, Now())
                            Else
                                dtArExpAfter = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ExpiryDate")
                            End If
                            ' A False result sends the lot to the BMRAllocationLog branch below;
                            ' the lot is then not allocated and the loop moves on to the next lot.
                            If ValidateExpiryDate(blnCheckExpDateForActiveProdOnly, DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate"), dtArExpAfter, DsDetails.Tables("BOM").Rows(i).Item("IngredientState"), blnIgnoreItemExpDate) = True Then

                                ' IsReqQCCal is compared as the string "TRUE"; only those lines
                                ' get a lot-specific potency factor.
                                If DsDetails.Tables("BOM").Rows(i).Item("IsReqQCCal") = "TRUE" Then
                                    ' The factor is computed for this lot's ProductArID and
                                    ' ArNumber from the current dBalQty, and multiplies the
                                    ' quantity to take from the lot.
                                    dblPotency = Me.FormulaCalculation_IBIS(DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ProductArID"), DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ProductID"), "", DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ArNumber"), dBalQty, ObjConn, sqlTran, i)
                                End If
                                ' Quantity to take from this lot, scaled by potency. Example:
                                ' dBalQty 10 and dblPotency 1.25 give 12.5 before UpperRoundOff
                                ' applies iRoundOffVal.
                                dblAllocateQty = UpperRoundOff(dBalQty * dblPotency, iRoundOffVal)
                                ' Free quantity of a lot is BalanceQty minus AllocQty; a lot with
                                ' nothing free is skipped without any log row.
                                If (DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty")) > 0 Then
                                    ' Full-cover case. Example: BalanceQty 50 and AllocQty 30
                                    ' leave 20 free; a need of 12.5 fits, so one row is written
                                    ' and the lot's AllocQty becomes 42.5.
                                    If (DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty")) >= dblAllocateQty Then

                                        ' The allocation row copies the BOM line's identity and
                                        ' display fields and adds the lot's store, ProductArID and
                                        ' ARNumber.
                                        objOldRow = DsDetails.Tables("BMRAllocation").NewRow()
                                        With DsDetails.Tables("BOM").Rows(i)
                                            objOldRow.Item("PlantID") = .Item("PlantID")
                                            objOldRow.Item("ProductionOrderID") = DsDetails.Tables("BOM").Rows(i).Item("ProductionOrderID")
                                            objOldRow.Item("StageName") = DsDetails.Tables("BOM").Rows(i).Item("StageName")
                                            objOldRow.Item("ProductID") = DsDetails.Tables("BOM").Rows(i).Item("ProductID")
                                            objOldRow.Item("ProductBatchSize") = DsDetails.Tables("BOM").Rows(i).Item("ProductBatchSize")
                                            objOldRow.Item("ProductExpiryDate") = DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")
                                            objOldRow.Item("BOMID") = DsDetails.Tables("BOM").Rows(i).Item("BOMID")
                                            objOldRow.Item("BOMStageID") = DsDetails.Tables("BOM").Rows(i).Item("BOMStageID")
                                            ' In this branch ReqQty holds the whole BOM line
                                            ' requirement, whereas the partial branch stores the
                                            ' amount asked of the lot.
                                            objOldRow.Item("ReqQty") = RoundOff(DsDetails.Tables("BOM").Rows(i).Item("ReqQty"), iRoundOffVal)

                                            objOldRow.Item("StoreID") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("StoreID")
                                            objOldRow.Item("StageOrder") = DsDetails.Tables("BOM").Rows(i).Item("StageOrder")
                                            objOldRow.Item("MovementType") = DsDetails.Tables("BOM").Rows(i).Item("MovementType")
                                            objOldRow.Item("ItemID") = DsDetails.Tables("BOM").Rows(i).Item("ItemID")
                                            If Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("StandardID")) Then
                                                objOldRow.Item("StandardID") = DsDetails.Tables("BOM").Rows(i).Item("StandardID")
                                            End If
                                            objOldRow.Item("ExplosionOrder") = .Item("ExplosionOrder")
                                            objOldRow.Item("ProductArID") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ProductArID")
                                            ' ApprovedQty records the lot's free quantity before
                                            ' this allocation, not the amount taken from it.
                                            objOldRow.Item("ApprovedQty") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty")
                                            ' New running total for the lot; it goes into
                                            ' TotAllocatedQty and is written back to the lot's
                                            ' AllocQty below.
                                            dblTotAllocQty = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty") + dblAllocateQty
                                            objOldRow.Item("TotAllocatedQty") = dblTotAllocQty
                                            objOldRow.Item("AllocatedQty") = dblAllocateQty
                                            ' These columns receive the literal text "NULL", not
                                            ' DBNull.
                                            objOldRow.Item("NewPharmaGrpID") = "NULL"
                                            objOldRow.Item("ItemRoundOffValue") = iRoundOffVal
                                            objOldRow.Item("IsMain") = "NULL"
                                            objOldRow.Item("IngredientState") = "NULL"
                                            objOldRow.Item("DocumentNumber") = .Item("DocumentNumber")
                                            ' DocumentDate is stored as text in dd/MM/yyyy form.
                                            objOldRow.Item("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                            objOldRow.Item("ProductName") = .Item("ProductName")
                                            objOldRow.Item("ProductCode") = .Item("ProductCode")
                                            objOldRow.Item("ProductOldCode") = .Item("ProductOldCode")
                                            objOldRow.Item("ItemCode") = .Item("ItemCode")
                                            objOldRow.Item("ItemOldCode") = .Item("ItemOldCode")
                                            objOldRow.Item("ItemName") = .Item("ItemName")
                                            objOldRow.Item("ItemType") = .Item("ItemType")
                                            objOldRow.Item("UnitName") = .Item("UnitName")
                                            objOldRow.Item("PharmaGroup") = .Item("PharmaGrp")
                                            objOldRow.Item("ARNumber") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ARNumber")

                                        End With

                                        DsDetails.Tables("BMRAllocation").Rows.Add(objOldRow)


                                        If Val(iRoundOffVal > 0) <> 0 Then
                                            ' Writing the new total back into the ProductAr row
                                            ' means any later allocation in the same dataset sees
                                            ' less free quantity on this lot.
                                            DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty") = dblTotAllocQty
                                        Else
                                            DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty") = dblTotAllocQty
                                        End If

                                        ' Only Active ingredients marked IsVariant adjust the
                                        ' batch figures. dblnewbatchSize accumulates across lots,
                                        ' dblBufferSize is its excess over ReqQty and
                                        ' dblNewBatchFactor its ratio to ReqQty. Example: 12.5
                                        ' allocated at new potency 98 against StandardPotency 100
                                        ' adds 12.25.
                                        If DsDetails.Tables("BOM").Rows(i).Item("IngredientState") = "Active" And DsDetails.Tables("BOM").Rows(i).Item("IsVariant") = True Then
                                            dblNewPotency = NewPOtency(DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ProductARID").ToString, ObjConn, sqlTran)
                                            dblnewbatchSize = dblnewbatchSize + ((dblAllocateQty * dblNewPotency) / DsDetails.Tables("BOM").Rows(i).Item("StandardPotency"))
                                            dblBufferSize = dblnewbatchSize - DsDetails.Tables("BOM").Rows(i).Item("ReqQty")
                                            dblNewBatchFactor = dblnewbatchSize / DsDetails.Tables("BOM").Rows(i).Item("ReqQty")
                                        End If
                                        ' Save the original required and allocated quantities
                                        dBalQty = 0
                                        ' Converts the allocated quantity back to unadjusted units
                                        ' for the Shortage record. Example: 12.5 allocated at
                                        ' potency 1.25 gives 10.
                                        dblTotAllocQty = Val(objOldRow.Item("AllocatedQty"))
                                        If dblPotency <> 1 Then
                                            dblTotAllocQty = dblTotAllocQty / dblPotency
                                            dblTotAllocQty = UpperRoundOff(dblTotAllocQty, iRoundOffVal)
                                        Else
                                            dblTotAllocQty = UpperRoundOff(dblTotAllocQty, iRoundOffVal)
                                        End If
                                        ' The line is now fully covered, so AllocatedQty grows by
                                        ' the unadjusted amount and Shortage is set to zero.
                                        DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty")) + dblTotAllocQty
                                        DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty") = RoundOff(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty"), iRoundOffVal)
                                        DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Shortage") = 0
                                        ' ApprovedQty on the Shortage record sums the free
                                        ' quantity of every lot used for the line.
                                        DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty")) + Val(objOldRow.Item("ApprovedQty"))

                                        ' Leaves the loop after the first lot that covers the
                                        ' remainder; dBalQty is already zero, so no alternate
                                        ' allocation follows.
                                        Exit For

                                    ElseIf (DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty")) < dblAllocateQty Then

                                        ' Partial case: the lot has less free quantity than
                                        ' needed, so all of it is taken and the loop continues
                                        ' with the next lot.
                                        objNewRow = DsDetails.Tables("BMRAllocation").NewRow()
                                        With DsDetails.Tables("BOM").Rows(i)
                                            objNewRow.Item("PlantID") = .Item("PlantID")
                                            objNewRow.Item("StageName") = DsDetails.Tables("BOM").Rows(i).Item("StageName")
                                            objNewRow.Item("ProductionOrderID") = DsDetails.Tables("BOM").Rows(i).Item("ProductionOrderID")
                                            objNewRow.Item("ProductID") = DsDetails.Tables("BOM").Rows(i).Item("ProductID")
                                            objNewRow.Item("ProductBatchSize") = DsDetails.Tables("BOM").Rows(i).Item("ProductBatchSize")
                                            objNewRow.Item("ProductExpiryDate") = DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")
                                            objNewRow.Item("BOMID") = .Item("BOMID")
                                            objNewRow.Item("BOMStageID") = .Item("BOMStageID")
                                            ' ReqQty here is the rounded quantity asked of this
                                            ' lot, not the BOM line's requirement.
                                            objNewRow.Item("ReqQty") = RoundOff(dblAllocateQty, iRoundOffVal)
                                            objNewRow.Item("StoreID") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("StoreID")
                                            objNewRow.Item("StageOrder") = .Item("StageOrder")
                                            objNewRow.Item("MovementType") = .Item("MovementType")
                                            objNewRow.Item("ItemID") = .Item("ItemID")
                                            If Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("StandardID")) Then
                                                objNewRow.Item("StandardID") = .Item("StandardID")
                                            End If
                                            objNewRow.Item("ExplosionOrder") = .Item("ExplosionOrder")
                                            objNewRow.Item("ProductArID") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ProductArID")
                                            objNewRow.Item("ApprovedQty") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty")
                                            ' The lot's total becomes AllocQty plus its free
                                            ' quantity, which equals BalanceQty, so the lot is
                                            ' used up. Example: BalanceQty 38 and AllocQty 30 give
                                            ' 8 taken and AllocQty 38.
                                            dblTotAllocQty = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty") + objNewRow.Item("ApprovedQty")
                                            objNewRow.Item("TotAllocatedQty") = dblTotAllocQty
                                            ' AllocatedQty equals the free quantity, the same
                                            ' value stored in ApprovedQty.
                                            objNewRow.Item("AllocatedQty") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("BalanceQty") - DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty")
                                            objNewRow.Item("NewPharmaGrpID") = "NULL"
                                            objNewRow.Item("ItemRoundOffValue") = iRoundOffVal
                                            objNewRow.Item("IsMain") = "NULL"
                                            objNewRow.Item("IngredientState") = "NULL"
                                            objNewRow.Item("DocumentNumber") = .Item("DocumentNumber")
                                            objNewRow.Item("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                            objNewRow.Item("ProductName") = .Item("ProductName")
                                            objNewRow.Item("ProductCode") = .Item("ProductCode")
                                            objNewRow.Item("ProductOldCode") = .Item("ProductOldCode")
                                            objNewRow.Item("ItemCode") = .Item("ItemCode")
                                            objNewRow.Item("ItemOldCode") = .Item("ItemOldCode")
                                            objNewRow.Item("ItemName") = .Item("ItemName")
                                            objNewRow.Item("ItemType") = .Item("ItemType")
                                            objNewRow.Item("UnitName") = .Item("UnitName")
                                            objNewRow.Item("PharmaGroup") = .Item("PharmaGrp")
                                            objNewRow.Item("ARNumber") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ARNumber")
                                        End With
                                        DsDetails.Tables("BMRAllocation").Rows.Add(objNewRow)

                                        If Val(iRoundOffVal > 0) <> 0 Then
                                            DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty") = dblTotAllocQty
                                        Else
                                            DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("AllocQty") = dblTotAllocQty
                                        End If

                                        ' Same batch-size adjustment as in the full-cover case,
                                        ' but based on the amount actually taken from this lot.
                                        If DsDetails.Tables("BOM").Rows(i).Item("IngredientState") = "Active" And DsDetails.Tables("BOM").Rows(i).Item("IsVariant") = True Then
                                            dblNewPotency = NewPOtency(DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ProductARID").ToString, ObjConn, sqlTran)
                                            dblnewbatchSize = dblnewbatchSize + ((Val(objNewRow.Item("AllocatedQty")) * dblNewPotency) / DsDetails.Tables("BOM").Rows(i).Item("StandardPotency"))
                                            dblBufferSize = dblnewbatchSize - DsDetails.Tables("BOM").Rows(i).Item("ReqQty")
                                            dblNewBatchFactor = dblnewbatchSize / DsDetails.Tables("BOM").Rows(i).Item("ReqQty")
                                        End If

                                        ' Lowers the balance by the unadjusted equivalent of what
                                        ' was taken. Example: dBalQty 10, 8 taken at potency 1.25,
                                        ' leaves 10 - 6.4 = 3.6 for the next lot, whose own
                                        ' potency then rescales the need.
                                        If dblPotency <> 1 Then
                                            dBalQty = dBalQty - (objNewRow.Item("AllocatedQty") / dblPotency)
                                        Else
                                            dBalQty = dBalQty - (objNewRow.Item("AllocatedQty"))
                                        End If
                                        '''''Added routine to calculate variable BalQty above only for BulkArNo starting with APT ( where ReqQCCal is False)
                                        If DsDetails.Tables("BOM").Rows(i).Item("IsReqQCCal") = "TRUE" Then
                                            ' QC-calculated lines round the remaining balance with
                                            ' UpperRoundOff; other lines use RoundOff.
                                            dBalQty = UpperRoundOff(dBalQty, iRoundOffVal)
                                        Else
                                            dBalQty = RoundOff(dBalQty, iRoundOffVal)
                                        End If
                                        ' AllocatedQty is raised and Shortage lowered by the same
                                        ' unadjusted amount, rounded with the same rule that was
                                        ' applied to dBalQty, so the two figures stay in step.
                                        If DsDetails.Tables("BOM").Rows(i).Item("IsReqQCCal") = "TRUE" Then
                                            If dblPotency <> 1 Then
                                                DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty")) + UpperRoundOff(Val(objNewRow.Item("AllocatedQty")) / dblPotency, iRoundOffVal)
                                                DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Shortage") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Shortage")) - UpperRoundOff(Val(objNewRow.Item("AllocatedQty")) / dblPotency, iRoundOffVal)
                                            Else
                                                DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty")) + UpperRoundOff(objNewRow.Item("AllocatedQty"), iRoundOffVal)
                                                DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Shortage") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Shortage")) - UpperRoundOff(objNewRow.Item("AllocatedQty"), iRoundOffVal)
                                            End If
                                        Else
                                            If dblPotency <> 1 Then
                                                DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty")) + RoundOff(Val(objNewRow.Item("AllocatedQty")) / dblPotency, iRoundOffVal)
                                                DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Shortage") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Shortage")) - RoundOff(Val(objNewRow.Item("AllocatedQty")) / dblPotency, iRoundOffVal)
                                            Else
                                                DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty")) + RoundOff(objNewRow.Item("AllocatedQty"), iRoundOffVal)
                                                DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Shortage") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Shortage")) - RoundOff(objNewRow.Item("AllocatedQty"), iRoundOffVal)
                                            End If
                                        End If
                                        ' Adds this lot's free quantity to ApprovedQty, then
                                        ' rounds both running totals to iRoundOffVal.
                                        DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty")) + Val(objNewRow.Item("ApprovedQty"))
                                        DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty") = RoundOff(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("AllocatedQty"), iRoundOffVal)
                                        DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty") = RoundOff(DsDetails.Tables("Shortage").DefaultView.Item(0).Item("ApprovedQty"), iRoundOffVal)
                                    End If
                                End If
                                ' Alternate 
                                If (j = DsDetails.Tables("ProductAr").Rows.Count) And dBalQty > 0 Then
                                    If Tag <> "" Then
                                        AllocateAlternateGroups(DsDetails.Tables("BOM").Rows(i).Item("BOMStageProductID"), Tag, ObjConn, StrLocID, i, sqlTran)
                                        Exit For
                                    Else
                                        AllocateAlternateGroups(DsDetails.Tables("BOM").Rows(i).Item("BOMStageProductID"), Tag, ObjConn, StrLocID, i, sqlTran)
                                        Exit For
                                    End If
                                Else
                                End If
                            Else
                                ' A lot that fails the expiry check is recorded in
                                ' BMRAllocationLog with the item and lot identifiers and a
                                ' message; nothing is allocated from it.
                                objNewRow1 = DsDetails.Tables("BMRAllocationLog").NewRow
                                objNewRow1.Item("ProductID") = DsDetails.Tables("BOM").Rows(i).Item("ProductID")
                                objNewRow1.Item("ProductCode") = DsDetails.Tables("BOM").Rows(i).Item("ProductCode")
                                objNewRow1.Item("ProductName") = DsDetails.Tables("BOM").Rows(i).Item("ProductName")
                                objNewRow1.Item("ItemName") = DsDetails.Tables("BOM").Rows(i).Item("ItemName")
                                objNewRow1.Item("ItemType") = DsDetails.Tables("BOM").Rows(i).Item("ItemType")
                                objNewRow1.Item("ItemCode") = DsDetails.Tables("BOM").Rows(i).Item("ItemCode")
                                objNewRow1.Item("ItemID") = DsDetails.Tables("BOM").Rows(i).Item("ItemID")
                                objNewRow1.Item("ArNumber") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ArNumber")
                                objNewRow1.Item("ProductArID") = DsDetails.Tables("ProductAr").DefaultView.Item(j).Item("ProductArID")

                                ' The message shows the product expiry from the BOM line and
                                ' dtArExpAfter, which is the 100-year date when the lot has no
                                ' expiry.
                                objNewRow1.Item("LogData") = "Below Expiry : Expiry date of the product is " & CDate(DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")).ToString("dd/MM/yyyy") & " and the expiry date of the item is " & dtArExpAfter.ToString("dd/MM/yyyy") & ""
                                DsDetails.Tables("BMRAllocationLog").Rows.Add(objNewRow1)
                            End If
                        Next
                    Else
                    End If
                    ' A balance left after the loop, including the case where no lot matched the
                    ' filter, is passed to AllocateAlternateGroups for this line's
                    ' BOMStageProductID.
                    If dBalQty > 0 Then
                        If Trim(Tag) <> "" Then
                            AllocateAlternateGroups(DsDetails.Tables("BOM").Rows(i).Item("BOMStageProductID"), Tag, ObjConn, StrLocID, i, sqlTran)
                            AllocateAlternateGroups(DsDetails.Tables("BOM").Rows(i).Item("BOMStageProductID"), Tag, ObjConn, StrLocID, i, sqlTran)
                        Else
                            AllocateAlternateGroups(DsDetails.Tables("BOM").Rows(i).Item("BOMStageProductID"), Tag, ObjConn, StrLocID, i, sqlTran)
                        End If
                    End If
                End If
            End If
        Catch exc As Exception
            ' The exception is only stored here and rethrown after the Try block.
            ex = exc
        End Try
        If Not ex Is Nothing Then
            ' The new ApplicationException carries the original message, the class name from
            ' TypeName(Me) and the name of the method that threw, read from TargetSite.
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Sub
#End Region

End Class
