' Works through each BOM row in DsDetails. For each row it works out a rounded, possibly scaled
' balance in the shared field dBalQty, adds an OutPut row for non-Active variant lines and adds
' that balance to the Shortage table. It then calls the issue helpers in an OPEN pass and then a
' CLOSE pass. When Tag is blank, any balance still positive after the CLOSE pass goes into a
' BMRAllocation row. State moves between the helpers only through class fields such as dBalQty,
' iRoundOffVal, StrLot and StoreID, so the call order inside the loop matters.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Partial Public Class dsBMRReview

    ''' <summary>
    ''' Tag decides the issue path: a non-blank Tag adds StoreID passes, and only a blank Tag writes
    ''' leftover balance to BMRAllocation. ObjConn and sqlTran go to every helper that takes them,
    ''' so all of their work shares one transaction. Any exception stops the loop and is rethrown at
    ''' the end.
    ''' </summary>
    Private Sub BMRAllocation(ByVal Tag As String, ByVal StrLocID As String, ByVal ObjConn As SqlClient.SqlConnection, ByVal sqlTran As SqlClient.SqlTransaction)
        Dim TotBom As New DataSet
        Dim dsTotAlloc As New DataSet
        Dim i As Integer
        Dim IsBalQtyGIssRound As Boolean

        Dim Exp As System.Exception = Nothing
        Dim Objcmd As New SqlCommand
        Dim Objadap As New SqlDataAdapter

        Dim DrowBMRAlloc As DataRow

        Dim drNewRow As DataRow

        Try
            ''Calculate output quantity for a particular BOM order
            With DsDetails
                ' With no BOM rows the loop is skipped, and the method returns without calling any
                ' helper.
                If .Tables.Item("Bom").Rows.Count > 0 Then

                    For iCount As Integer = 0 To DsDetails.Tables("Bom").Rows.Count - 1
                        'Roundoff Calculation
                        If Not IsDBNull(DsDetails.Tables("BOM").Rows(iCount).Item("ItemRoundOffValue")) Then
                            ' A per-item ItemRoundOffValue overrides the class-wide RoundOffValue.
                            ' Either value becomes the digit count used to round the balance
                            ' below.
                            iRoundOffVal = CInt(DsDetails.Tables("BOM").Rows(iCount).Item("ItemRoundOffValue"))
                        Else
                            iRoundOffVal = CInt(RoundOffValue)
                        End If

                        ' Math.Round uses round-half-to-even by default, so a ReqQty of 2.5 with 0
                        ' digits gives 2. A digit count outside 0 to 15 throws and ends the whole
                        ' call.
                        dBalQty = Math.Round(DsDetails.Tables("Bom").Rows(iCount).Item("ReqQty"), iRoundOffVal)


                        ' Scaling and the OutPut row apply only to variant lines whose
                        ' IngredientState is not "Active"; all other lines keep the rounded
                        ' ReqQty.
                        If DsDetails.Tables("BOM").Rows(iCount).Item("IsVariant") = "TRUE" Then 'Variant Batch Factor
                            If DsDetails.Tables("BOM").Rows(iCount).Item("IngredientState") <> "Active" Then
                                If DsDetails.Tables("BOM").Rows(iCount).Item("IsBufferCalc") = True Then 'Buffer Ingredients
                                    ' Buffer lines scale by the buffer size instead of the batch
                                    ' factor; for example, 4 × 2.5 gives a balance of 10.
                                    dBalQty = dBalQty * dblBufferSize
                                Else
                                    ' A batch factor of zero leaves the balance unchanged rather
                                    ' than setting it to zero; for example, 10 × 1.5 gives 15.
                                    If dblNewBatchFactor <> 0 Then
                                        dBalQty = dBalQty * dblNewBatchFactor
                                    End If
                                End If

                                ' For example, dblnewbatchSize 500 and FillVolume 250 give 500 ×
                                ' 1000 / 250 = 2000.
                                dblOutput = (dblnewbatchSize * 1000) / DsDetails.Tables("BOM").Rows(iCount).Item("FillVolume")

                                ' Each qualifying BOM row adds its own OutPut row, so an order
                                ' with three such lines gets three OutPut rows.
                                drNewRow = DsDetails.Tables("OutPut").NewRow
                                drNewRow.Item("ProductionOrderID") = DsDetails.Tables("BOM").Rows(iCount).Item("ProductionOrderID")
                                drNewRow.Item("IsBomVariant") = "TRUE"
                                drNewRow.Item("OutPutQty") = dblOutput
                                DsDetails.Tables("OutPut").Rows.Add(drNewRow)

                            End If
                        End If

                        ''Shortage table already exists
                        If .Tables.Item("BOM").Rows.Count > 0 Then
                            ' GetShortage runs once per BOM row, before the Shortage table is
                            ' looked up for that row.
                            GetShortage()
                            If Not (IsNothing(DsDetails.Tables("Shortage"))) Then
                                If Not IsDBNull(DsDetails.Tables("BOM").Rows(iCount).Item("StandardID")) Then
                                    ' Both branches filter on ItemID only, so lines for the same
                                    ' item under different StandardIDs add to one Shortage row.
                                    DsDetails.Tables("Shortage").DefaultView.RowFilter = "ItemID=" & "'" & DsDetails.Tables("BOM").Rows(iCount).Item("ItemID") & "' "

                                Else
                                    DsDetails.Tables("Shortage").DefaultView.RowFilter = "ItemID=" & "'" & DsDetails.Tables("BOM").Rows(iCount).Item("ItemID") & "'"

                                End If

                                ' The RowFilter stays on the table's DefaultView after this step,
                                ' so later readers of that view see only this item.
                                If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                    ' The balance added here is the figure from before any
                                    ' issuing; for example, an existing Quantity of 3 plus a
                                    ' balance of 2 gives 5.
                                    DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Quantity") = DsDetails.Tables("Shortage").DefaultView.Item(0).Item("Quantity") + dBalQty
                                Else
                                    ' When no Shortage row matches this item, GetShortageRow
                                    ' builds one from this BOM row.
                                    GetShortageRow(iCount)
                                End If
                            Else
                                ' When the Shortage table does not exist, GetShortageRow is the
                                ' only way this line's shortage gets recorded.
                                GetShortageRow(iCount)
                            End If
                        End If

                        ' This runs after dBalQty has already been rounded, on the caller's
                        ' connection and transaction.
                        GetRoundOffvalue(ObjConn, sqlTran)

                        Dim Rflag As Boolean = False
                        ' Rows this line adds already show its balance as ReqQty less AllocatedQty.
                        Dim intAllocRows As Integer = 0
                        ' The row count is taken before any issuing so that the step further down
                        ' can tell whether issuing this line added rows.
                        If Not IsNothing(DsDetails.Tables("BMRAllocation")) Then intAllocRows = DsDetails.Tables("BMRAllocation").Rows.Count

                        ' OnlyIssueTo runs for every BOM row, even when the balance is already
                        ' zero or negative.
                        OnlyIssueTo(StrLocID, ObjConn, iCount, sqlTran)

                        ' StrLot is a field set before each GeneralIssue call instead of being
                        ' passed in, so it must be assigned before every call. The OPEN pass comes
                        ' before the CLOSE pass.
                        If Not Trim(Tag) = "" Then

                            If dBalQty > 0 Then
                                StrLot = "OPEN"
                                ' With a Tag, the first OPEN pass uses StoreID.
                                GeneralIssue(StoreID, ObjConn, StrLocID, Tag, iCount, sqlTran)
                            End If
                            ' The balance is tested again, so the pass with an empty store runs
                            ' only if the balance is still positive after the StoreID pass.
                            If dBalQty > 0 Then
                                StrLot = "OPEN"
                                GeneralIssue("", ObjConn, StrLocID, Tag, iCount, sqlTran)
                            End If

                        Else

                            ' Without a Tag, only the pass with an empty store runs in the OPEN
                            ' phase.
                            If dBalQty > 0 Then
                                StrLot = "OPEN"
                                GeneralIssue("", ObjConn, StrLocID, Tag, iCount, sqlTran)
                            End If

                        End If

                        If Not Trim(Tag) = "" Then
                            If dBalQty > 0 Then
                                ' In the tagged path the CLOSE pass uses StoreID, and BMRTable is
                                ' not called; no BMRAllocation row is written for leftover
                                ' balance.
                                StrLot = "CLOSE" ' Check whether issue value is to be end with CLOSE or OPEN
                                GeneralIssue(StoreID, ObjConn, StrLocID, Tag, iCount, sqlTran)
                            End If
                        Else

                            If dBalQty > 0 Then
                                StrLot = "CLOSE" ' Check whether issue value is to be end with CLOSE or OPEN
                                ' The untagged CLOSE pass uses an empty store, and BMRTable is
                                ' called after it whenever the balance was positive before the
                                ' call.
                                GeneralIssue("", ObjConn, StrLocID, Tag, iCount, sqlTran)
                                BMRTable()

                                ''BMRAllocation table already exists
                                If dBalQty > 0 Then
                                    ' If the BMRAllocation table does not exist, the leftover
                                    ' balance is not recorded anywhere.
                                    If Not (IsNothing(DsDetails.Tables("BMRAllocation"))) Then
                                        If DsDetails.Tables("BMRAllocation").Rows.Count > 0 Then
                                            If Not IsDBNull(DsDetails.Tables("BOM").Rows(iCount).Item("StandardID")) Then
                                                ' A row is added only when no existing row matches
                                                ' the order, product, item and, if present,
                                                ' StandardID; otherwise, when this line added no row
                                                ' of its own, the balance is added to the first
                                                ' matching row's ReqQty. With
                                                ' no StandardID, a row for the same item under any
                                                ' StandardID blocks the new one.
                                                DsDetails.Tables("BMRAllocation").DefaultView.RowFilter = "ProductionOrderID=" & "'" & DsDetails.Tables("BOM").Rows(iCount).Item("ProductionOrderID") & "' And" & " ProductID=" & "'" & DsDetails.Tables("BOM").Rows(iCount).Item("ProductID") & "' And" & " ItemID=" & "'" & DsDetails.Tables("BOM").Rows(iCount).Item("ItemID") & "' And " & " StandardID=" & "'" & DsDetails.Tables("BOM").Rows(iCount).Item("StandardID") & "'"
                                            Else
                                                DsDetails.Tables("BMRAllocation").DefaultView.RowFilter = "ProductionOrderID=" & "'" & DsDetails.Tables("BOM").Rows(iCount).Item("ProductionOrderID") & "' And" & " ProductID=" & "'" & DsDetails.Tables("BOM").Rows(iCount).Item("ProductID") & "' And" & " ItemID=" & "'" & DsDetails.Tables("BOM").Rows(iCount).Item("ItemID") & "'"
                                            End If

                                            ' A new row starts with zero approved and allocated
                                            ' quantities, and only the leftover balance goes into
                                            ' ReqQty.
                                            If DsDetails.Tables("BMRAllocation").DefaultView.Count = 0 Then
                                                DrowBMRAlloc = DsDetails.Tables("BMRAllocation").NewRow
                                                With DsDetails.Tables("BOM").Rows(iCount)
                                                    DrowBMRAlloc("PlantID") = .Item("PlantID")
                                                    DrowBMRAlloc("StageName") = .Item("StageName")
                                                    DrowBMRAlloc("ProductionOrderID") = .Item("ProductionOrderID")
                                                    DrowBMRAlloc("ProductID") = .Item("ProductID")
                                                    DrowBMRAlloc("ProductBatchSize") = .Item("ProductBatchSize")
                                                    DrowBMRAlloc("ProductExpiryDate") = .Item("ProductExpiryDate")
                                                    DrowBMRAlloc("BOMID") = .Item("BOMID")
                                                    DrowBMRAlloc("BOMStageID") = .Item("BOMStageID")
                                                    ' Text fields that the BOM does not supply are set
                                                    ' to empty strings.
                                                    DrowBMRAlloc("StoreID") = "" ''InputText
                                                    DrowBMRAlloc("StageOrder") = .Item("StageOrder")
                                                    DrowBMRAlloc("MovementType") = .Item("MovementType")
                                                    DrowBMRAlloc("ItemID") = .Item("ItemID")
                                                    ' When the BOM line has no StandardID, the new row's
                                                    ' StandardID stays DBNull.
                                                    If Not IsDBNull(.Item("StandardID")) Then
                                                        DrowBMRAlloc("StandardID") = .Item("StandardID")
                                                    End If
                                                    DrowBMRAlloc("ExplosionOrder") = .Item("ExplosionOrder")
                                                    DrowBMRAlloc("ProductArID") = "" ''InputText
                                                    DrowBMRAlloc("ApprovedQty") = 0
                                                    DrowBMRAlloc("TotAllocatedQty") = 0
                                                    DrowBMRAlloc("AllocatedQty") = 0
                                                    DrowBMRAlloc("ReqQty") = dBalQty
                                                    DrowBMRAlloc("NewPharmaGrpID") = "" ''InputText
                                                    DrowBMRAlloc("ItemRoundOffValue") = iRoundOffVal
                                                    DrowBMRAlloc("IsMain") = "" ''InputText
                                                    DrowBMRAlloc("IngredientState") = "" 'inputtext
                                                    DrowBMRAlloc("DocumentNumber") = .Item("DocumentNumber")
                                                    ' The date is stored as text. A DBNull DocumentDate
                                                    ' makes CDate throw, which ends the loop through the
                                                    ' rethrow below.
                                                    DrowBMRAlloc("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                                    DrowBMRAlloc("ProductName") = .Item("ProductName")
                                                    DrowBMRAlloc("ProductCode") = .Item("ProductCode")
                                                    DrowBMRAlloc("ProductOldCode") = .Item("ProductOldCode")
                                                    DrowBMRAlloc("ItemCode") = .Item("ItemCode")
                                                    DrowBMRAlloc("ItemOldCode") = .Item("ItemOldCode")
                                                    DrowBMRAlloc("ItemName") = .Item("ItemName")
                                                    DrowBMRAlloc("ItemType") = .Item("ItemType")
                                                    DrowBMRAlloc("UnitName") = .Item("UnitName")
                                                    DrowBMRAlloc("PharmaGroup") = .Item("PharmaGrp")
                                                    DrowBMRAlloc("ARNumber") = "" ''InputText
                                                End With
                                                DsDetails.Tables("BMRAllocation").Rows.Add(DrowBMRAlloc)
                                            ElseIf DsDetails.Tables("BMRAllocation").Rows.Count = intAllocRows Then
                                                ' For example, the table held 3 rows before issuing
                                                ' and still holds 3, so a matching ReqQty of 4
                                                ' becomes 4 + 1.5 = 5.5. If issuing had added a row,
                                                ' the count would be 4 and nothing would change
                                                ' here.
                                                DsDetails.Tables("BMRAllocation").DefaultView.Item(0).Item("ReqQty") = Val(DsDetails.Tables("BMRAllocation").DefaultView.Item(0).Item("ReqQty").ToString) + dBalQty
                                            End If
                                        Else
                                            ' As in the path above, StageName and ProductOldCode
                                            ' are taken from the BOM row.
                                            DrowBMRAlloc = DsDetails.Tables("BMRAllocation").NewRow
                                            ' When the table has no rows yet, the row is added
                                            ' without any match check.
                                            With DsDetails.Tables("BOM").Rows(iCount)
                                                DrowBMRAlloc("PlantID") = .Item("PlantID")
                                                DrowBMRAlloc("StageName") = .Item("StageName")
                                                DrowBMRAlloc("ProductionOrderID") = .Item("ProductionOrderID")
                                                DrowBMRAlloc("ProductID") = .Item("ProductID")
                                                DrowBMRAlloc("ProductBatchSize") = .Item("ProductBatchSize")
                                                DrowBMRAlloc("ProductExpiryDate") = .Item("ProductExpiryDate")
                                                DrowBMRAlloc("BOMID") = .Item("BOMID")
                                                DrowBMRAlloc("BOMStageID") = .Item("BOMStageID")
                                                DrowBMRAlloc("StoreID") = "" ''InputText
                                                DrowBMRAlloc("StageOrder") = .Item("StageOrder")
                                                DrowBMRAlloc("MovementType") = .Item("MovementType")
                                                DrowBMRAlloc("ItemID") = .Item("ItemID")
                                                If Not IsDBNull(.Item("StandardID")) Then
                                                    DrowBMRAlloc("StandardID") = .Item("StandardID")
                                                End If
                                                DrowBMRAlloc("ExplosionOrder") = .Item("ExplosionOrder")
                                                DrowBMRAlloc("ProductArID") = "" ''InputText
                                                DrowBMRAlloc("ApprovedQty") = 0
                                                DrowBMRAlloc("TotAllocatedQty") = 0
                                                DrowBMRAlloc("AllocatedQty") = 0
                                                DrowBMRAlloc("ReqQty") = dBalQty
                                                DrowBMRAlloc("NewPharmaGrpID") = "" ''InputText
                                                DrowBMRAlloc("ItemRoundOffValue") = iRoundOffVal
                                                DrowBMRAlloc("IsMain") = "" ''InputText
                                                DrowBMRAlloc("IngredientState") = "" 'inputtext
                                                DrowBMRAlloc("DocumentNumber") = .Item("DocumentNumber")
                                                DrowBMRAlloc("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                                DrowBMRAlloc("ProductName") = .Item("ProductName")
                                                DrowBMRAlloc("ProductCode") = .Item("ProductCode")
                                                DrowBMRAlloc("ProductOldCode") = .Item("ProductOldCode")
                                                DrowBMRAlloc("ItemCode") = .Item("ItemCode")
                                                DrowBMRAlloc("ItemOldCode") = .Item("ItemOldCode")
                                                DrowBMRAlloc("ItemName") = .Item("ItemName")
                                                DrowBMRAlloc("ItemType") = .Item("ItemType")
                                                DrowBMRAlloc("UnitName") = .Item("UnitName")
                                                DrowBMRAlloc("PharmaGroup") = .Item("PharmaGrp")
                                                DrowBMRAlloc("ARNumber") = "" ''InputText
                                            End With
                                            DsDetails.Tables("BMRAllocation").Rows.Add(DrowBMRAlloc)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End With
        Catch ex As Exception
            ' Only the first exception is kept, because the Catch ends the whole loop.
            Exp = ex
        End Try

        If Not Exp Is Nothing Then
            ' Callers get an ApplicationException whose text is the original message, a line
            ' break, then the class name and the failing method's name.
            Throw New ApplicationException(Exp.Message & vbNewLine & TypeName(Me) & ":" & Exp.TargetSite.Name)
        Else
            Exp = Nothing
        End If

    End Sub
End Class
