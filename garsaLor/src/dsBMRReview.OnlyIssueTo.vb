' Allocates one BOM line's outstanding quantity, held in the class field dBalQty, from reserved
' stock lots, earliest expiry first. OnlyIssueTo loads the ProductAr lots that match the BOM row's
' item, status and location into the ProductArRev table, running the query inside the caller's
' transaction. It then walks those lots in order. Each lot that passes ValidateExpiryDate gives
' either the whole remaining need or all it has free, which adds a BMRAllocation row, raises the
' lot's AllocQty in the ProductAr table and adds to the first visible Shortage row; each lot that
' fails gets a BMRAllocationLog row. Any need left after the last lot, or when no lot is found,
' goes to AllocateAlternateGroupsOnlyIssue, and dBalQty is left holding what remains.
Option Strict Off
Option Explicit On

Imports System.Data.SqlTypes
Partial Public Class dsBMRReview
#Region "Variable Declarations"
#End Region

#Region "Only Issue Transaction"

#Region "Only Issue Transaction"
    ''' <summary>
    ''' Method to perform only issue transaction
    ''' </summary>
    Private Sub OnlyIssueTo(ByVal StrLocID As String, ByVal ObjConn As SqlClient.SqlConnection, ByVal row1 As Integer, ByVal SqlTran As SqlClient.SqlTransaction)
        Dim strAQ As String
        Dim row As DataRow
        Dim DsTemp As New DataSet
        Dim dTempDate As Date
        Dim SQlCmd As New SqlClient.SqlCommand
        Dim SqlDa As New SqlClient.SqlDataAdapter
        ' Dstemp1 is used only to read the two named settings below.
        Dim Dstemp1 As New dsMiscelleanous
        ' ex keeps a caught exception so that it can be rethrown after the Try block ends.
        Dim ex As Exception = Nothing
        Try
            ' Both settings are read by name and converted with CBool, so a value that cannot
            ' convert throws and is wrapped by the handler at the end. They go unchanged to
            ' ValidateExpiryDate for every lot.
            Dim BlnChk As Boolean = CBool(Dstemp1.getParameterValue("blnCheckExpDateForActiveProdOnly"))
            Dim blnIgnoreItemExp As Boolean = CBool(Dstemp1.getParameterValue("IgnoreItemExpDateInBmr"))

            ' The IDs are cast to varchar so they arrive as strings, and the ProductAr RowFilter
            ' later quotes ProductArID as text. AvlQty is the reserved quantity minus what
            ' ProductAr already records as allocated, so ReservQty 500 and AllocatedQty 320 give
            ' 180.
            strAQ = "SELECT Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            strAQ += "Cast(ProductAr.StandardID as Varchar(50)) as StandardID,Cast(ProductAr.StoreID as Varchar(50)) as StoreID,"
            strAQ += "ProductAr.ApprovedDate, ProductAr.ExpiryDate, ProductAr.Status,ProductArReserve.ReservQty - ProductAr.AllocatedQty AS AvlQty,"
            strAQ += "Cast(ProductArReserveDetails.ProductID as Varchar(50)) AS ReservedForProducts,ProductAr.AllocatedQty as TotAllocatedQty, ProductAr.AllocatedQty, ProductArReserve.ReservQty, ProductAr.ARNumber"
            strAQ += " FROM ProductAr INNER JOIN ProductArReserve ON ProductAr.ProductArID = ProductArReserve.ProductArID INNER JOIN"
            strAQ += " ProductArReserveDetails ON ProductArReserve.ProductArReserveID = ProductArReserveDetails.ProductArReserveID"
            strAQ += " WHERE (ProductAr.ProductID = @ItemID)  "
            ' The item is always a condition. The table is named "Bom" here and "BOM" elsewhere,
            ' and DataTableCollection matches these case-insensitively when only one table fits.
            SQlCmd.Parameters.AddWithValue("@ItemID", DsDetails.Tables("Bom").Rows(row1).Item("ITEMID"))
            ' StandardID narrows the lots only when the BOM row carries one.
            If Not IsDBNull(DsDetails.Tables("BOM").Rows(row1).Item("StandardID")) Then
                strAQ = strAQ & " and (ProductAr.StandardID=@StandardID)"
                SQlCmd.Parameters.AddWithValue("@StandardID", DsDetails.Tables("BOM").Rows(row1).Item("StandardID"))
            End If
            strAQ += " AND (ProductAr.Status = 'Approved' OR ProductAr.Status = 'Open')"

            ' When the BOM row has no ProductID, the literal NULL is written into the comparison
            ' and no @ProductID parameter is added. Otherwise the lot's reservation must be for
            ' that product.
            strAQ = strAQ & " AND (ProductArReserveDetails.ProductID = " & IIf(Not IsDBNull(DsDetails.Tables("BOM").Rows(row1).Item("ProductID")), "@ProductID", "NULL") & " ) AND (ProductAr.LocationID = @LocationID)"
            If Not IsDBNull(DsDetails.Tables("BOM").Rows(row1).Item("ProductID")) Then
                SQlCmd.Parameters.AddWithValue("@ProductID", DsDetails.Tables("BOM").Rows(row1).Item("ProductID"))
            End If
            ' A Nothing location is sent as an empty string.
            SQlCmd.Parameters.AddWithValue("@LocationID", If(StrLocID, String.Empty))
            ' Ascending expiry order makes the loop use the earliest-expiring lots first. SQL
            ' Server places null expiry dates before all others in this order.
            strAQ += " ORDER BY ProductAr.ExpiryDate"

            With SQlCmd
                .CommandType = CommandType.Text
                .CommandText = strAQ
                .Connection = ObjConn
                ' The command joins the caller's transaction, so it has to use that transaction's
                ' connection, and it sees changes the transaction has not yet committed.
                .Transaction = SqlTran
            End With

            ' With no connection the query is skipped, and the row count below reads ProductArRev
            ' as it already stands.
            If Not IsNothing(ObjConn) Then
                SqlDa.SelectCommand = SQlCmd
                ' Fill adds rows to an existing table, so it is cleared first and holds only this
                ' item's lots.
                If DsDetails.Tables.Contains("ProductArRev") Then DsDetails.Tables("ProductArRev").Clear()
                ' On first use, Fill creates ProductArRev with columns taken from the query.
                SqlDa.Fill(DsDetails, "ProductArRev")
            End If

            'The value bln will be true if we have to check items expiry date with active production.
            'If the items expiry is greater than the active production then only the item will be allocated.
            If DsDetails.Tables("ProductArRev").Rows.Count > 0 Then

                'now comparing the qty available in the bin with the batchsize

                For i As Integer = 0 To DsDetails.Tables("ProductArRev").Rows.Count - 1

                    ' A lot with no expiry date counts as expiring 100 years from now, so it takes
                    ' part in the expiry check as a far-future date.
                    If IsDBNull(DsDetails.Tables("ProductArRev").Rows(i).Item("ExpiryDate")) Then
                        dTempDate = DateAdd("yyyy", 100, Now)
                    Else
                        dTempDate = CDate(DsDetails.Tables("ProductArRev").Rows(i).Item("ExpiryDate"))
                    End If

                    ' ValidateExpiryDate decides whether this lot may be used, from the two flags,
                    ' the product's expiry, the lot's expiry and the BOM row's ingredient state. A
                    ' false result skips allocation and writes a log row instead.
                    If ValidateExpiryDate(BlnChk, CDate(DsDetails.Tables("BOM").Rows(row1).Item("ProductExpiryDate")), dTempDate, CStr(DsDetails.Tables("BOM").Rows(row1).Item("IngredientState")), blnIgnoreItemExp) = True Then
                        'checking avlqty with batchsize
                        If DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty") >= dBalQty Then
                            ' This is the full-cover branch: the lot has at least the outstanding
                            ' need. For example, AvlQty 80 with dBalQty 20 allocates 20 here and
                            ' ends the loop.
                            BMRTable()
                            Dim dTotQty As Double

                            row = DsDetails.Tables("BMRAllocation").NewRow
                            With DsDetails.Tables("BOM").Rows(row1)
                                row("PlantID") = .Item("PlantID")
                                row("ProductionOrderID") = .Item("ProductionOrderID")
                                row("ProductID") = .Item("ProductID")
                                row("ProductBatchSize") = .Item("ProductBatchSize")
                                row("ProductExpiryDate") = .Item("ProductExpiryDate")
                                row("BOMID") = .Item("BOMID")
                                row("BOMStageID") = .Item("BOMStageID")
                                row("StoreID") = DsDetails.Tables("ProductArRev").Rows(i).Item("StoreID")
                                row("StageOrder") = .Item("StageOrder")
                                row("MovementType") = .Item("MovementType")
                                row("ItemID") = .Item("ItemID")
                                If Not IsDBNull(.Item("StandardID")) Then row("StandardID") = .Item("StandardID")
                                row("ExplosionOrder") = .Item("ExplosionOrder")
                                row("ProductArID") = DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID")
                                ' The approved and the allocated quantity are both the whole
                                ' outstanding need.
                                row("ApprovedQty") = dBalQty
                                ' TotAllocatedQty is the lot's allocation from the database plus
                                ' this issue, so 40 + 20 = 60. It is rounded to iRoundOffVal
                                ' decimal places when that value is positive.
                                dTotQty = DsDetails.Tables("ProductArRev").Rows(i).Item("AllocatedQty") + dBalQty
                                If Val(iRoundOffVal) > 0 Then
                                    row("TotAllocatedQty") = Math.Round(dTotQty, iRoundOffVal)
                                Else
                                    row("TotAllocatedQty") = dTotQty
                                End If
                                row("AllocatedQty") = dBalQty
                                ' These three columns receive the text NULL, not a database null.
                                row("NewPharmaGrpID") = "NULL"
                                row("ItemRoundOffValue") = iRoundOffVal
                                row("IsMain") = "NULL"
                                row("IngredientState") = "NULL"
                                row("DocumentNumber") = .Item("DocumentNumber")
                                ' DocumentDate is stored as dd/MM/yyyy text, and CDate throws if
                                ' the BOM value is null or not a date.
                                row("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                row("ProductName") = .Item("ProductName")
                                row("ProductCode") = .Item("ProductCode")
                                row("ProductOldCode") = .Item("ProductOldCode")
                                row("ItemCode") = .Item("ItemCode")
                                row("ItemOldCode") = .Item("ItemOldCode")
                                row("ItemName") = .Item("ItemName")
                                row("ItemType") = .Item("ItemType")
                                row("UnitName") = .Item("UnitName")
                                row("PharmaGroup") = .Item("PharmaGrp")
                                row("ARNumber") = DsDetails.Tables("ProductArRev").Rows(i).Item("ARNumber")

                            End With


                            DsDetails.Tables("BMRAllocation").Rows.Add(row)

                            ' The lot's row in ProductAr is found by its ID; its AllocQty holds
                            ' what this run has taken from it.
                            DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductArID='" & DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID") & "'"
                            If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                Dim dTotQty1 As Double
                                ' The lot's in-memory AllocQty grows by the amount taken, so 10 +
                                ' 20 gives 30, and the total is written back through the view to
                                ' the underlying row.
                                dTotQty1 = DsDetails.Tables("ProductAr").DefaultView.Item(0).Item("AllocQty") + dBalQty

                                If Val(iRoundOffVal > 0) Then
                                    dTotQty = Math.Round(dTotQty1, iRoundOffVal)
                                Else
                                    dTotQty = dTotQty1
                                End If
                                DsDetails.Tables("ProductAr").DefaultView.Item(0).Item("AllocQty") = dTotQty
                            End If

                            ' A need of zero marks the line as covered. The Exit For below ends
                            ' the loop before the alternate-group check, which could not fire
                            ' anyway with nothing outstanding.
                            dBalQty = 0

                            ' Only the row added above is added, and the sums go into the first
                            ' row visible in the Shortage view.
                            ' Nothing is added when that view is empty.
                            For k As Integer = DsDetails.Tables("BMRAllocation").Rows.Count - 1 To DsDetails.Tables("BMRAllocation").Rows.Count - 1

                                If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                    DsDetails.Tables("Shortage").DefaultView(0)("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0)("AllocatedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(k)("AllocatedQty"))
                                    DsDetails.Tables("Shortage").DefaultView(0)("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0)("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(k)("ApprovedQty"))
                                End If
                            Next k
                            Exit For

                        ElseIf DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty") < dBalQty Then

                            ' This is the partial branch: the lot has less than the need, so all
                            ' of its AvlQty is taken and the loop goes on to the next lot. For
                            ' example, dBalQty 100 with lots of 30 and 50 leaves 70 and then 20.
                            BMRTable()
                            Dim dTotQty As Double

                            row = DsDetails.Tables("BMRAllocation").NewRow
                            With DsDetails.Tables("BOM").Rows(row1)
                                row("PlantID") = .Item("PlantID")
                                row("ProductionOrderID") = .Item("ProductionOrderID")
                                row("ProductID") = .Item("ProductID")
                                row("ProductBatchSize") = .Item("ProductBatchSize")
                                row("ProductExpiryDate") = .Item("ProductExpiryDate")
                                row("BOMID") = .Item("BOMID")
                                row("BOMStageID") = .Item("BOMStageID")
                                row("StoreID") = DsDetails.Tables("ProductArRev").Rows(i).Item("StoreID")
                                row("StageOrder") = .Item("StageOrder")
                                row("MovementType") = .Item("MovementType")
                                row("ItemID") = .Item("ItemID")
                                If Not IsDBNull(.Item("StandardID")) Then row("StandardID") = .Item("StandardID")
                                row("ExplosionOrder") = .Item("ExplosionOrder")
                                row("ProductArID") = DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID")
                                ' The approved and the allocated quantity are both the lot's whole
                                ' available quantity.
                                row("ApprovedQty") = DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")
                                ' TotAllocatedQty is the lot's database allocation plus everything
                                ' it had free, so 320 + 180 = 500, which equals its reserved
                                ' quantity.
                                dTotQty = DsDetails.Tables("ProductArRev").Rows(i).Item("AllocatedQty") + DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")
                                If Val(iRoundOffVal) > 0 Then
                                    row("TotAllocatedQty") = Math.Round(dTotQty, iRoundOffVal)
                                Else
                                    row("TotAllocatedQty") = dTotQty
                                End If
                                row("AllocatedQty") = DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")
                                row("NewPharmaGrpID") = "NULL"
                                row("ItemRoundOffValue") = iRoundOffVal
                                row("IsMain") = "NULL"
                                row("IngredientState") = "NULL"
                                row("DocumentNumber") = .Item("DocumentNumber")
                                row("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                row("ProductName") = .Item("ProductName")
                                row("ProductCode") = .Item("ProductCode")
                                row("ItemCode") = .Item("ItemCode")
                                row("ItemOldCode") = .Item("ItemOldCode")
                                row("ItemName") = .Item("ItemName")
                                row("ItemType") = .Item("ItemType")
                                row("UnitName") = .Item("UnitName")
                                row("PharmaGroup") = .Item("PharmaGrp")
                                row("ARNumber") = DsDetails.Tables("ProductArRev").Rows(i).Item("ARNumber")

                            End With


                            DsDetails.Tables("BMRAllocation").Rows.Add(row)

                            ' This is the same lookup as in the full-cover branch: the lot's
                            ' AllocQty in ProductAr grows by what was taken from it here.
                            DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductArID='" & DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID") & "'"
                            If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                Dim dTotQty1 As Double
                                dTotQty1 = DsDetails.Tables("ProductAr").DefaultView.Item(0).Item("AllocQty") + DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")

                                If Val(iRoundOffVal > 0) Then
                                    dTotQty = Math.Round(dTotQty1, iRoundOffVal)
                                Else
                                    dTotQty = dTotQty1
                                End If
                                DsDetails.Tables("ProductAr").DefaultView.Item(0).Item("AllocQty") = dTotQty
                            End If
                            ' The remaining need shrinks by this lot's quantity and carries over
                            ' to the next lot.
                            dBalQty = dBalQty - DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")
                            ' As in the full-cover branch, only the new allocation row is added
                            ' into the first visible Shortage row.
                            For k As Integer = DsDetails.Tables("BMRAllocation").Rows.Count - 1 To DsDetails.Tables("BMRAllocation").Rows.Count - 1

                                If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                    DsDetails.Tables("Shortage").DefaultView(0)("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0)("AllocatedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(k)("AllocatedQty"))
                                    DsDetails.Tables("Shortage").DefaultView(0)("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0)("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(k)("ApprovedQty"))
                                End If
                            Next k
                        End If

                    Else
                        'add logmessage for itemid
                        Dim drLog As DataRow

                        ' The log row records the product, the item and the rejected lot, and
                        ' LogData gives both expiry dates as dd/MM/yyyy.
                        drLog = DsDetails.Tables("BMRAllocationLog").NewRow

                        drLog("ProductID") = DsDetails.Tables("BOM").Rows(row1).Item("ProductID")
                        drLog("ProductCode") = DsDetails.Tables("BOM").Rows(row1).Item("ProductCode")
                        drLog("ProductOldCode") = DsDetails.Tables("BOM").Rows(row1).Item("ProductOldCode")
                        drLog("ProductName") = DsDetails.Tables("BOM").Rows(row1).Item("ProductName")
                        drLog("ItemID") = DsDetails.Tables("BOM").Rows(row1).Item("ItemID")
                        drLog("ItemCode") = DsDetails.Tables("BOM").Rows(row1).Item("ItemCode")
                        drLog("ItemOldCode") = DsDetails.Tables("BOM").Rows(row1).Item("ItemOldCode")
                        drLog("ItemName") = DsDetails.Tables("BOM").Rows(row1).Item("ItemName")
                        drLog("ItemType") = DsDetails.Tables("BOM").Rows(row1).Item("ItemType")
                        drLog("ArNumber") = DsDetails.Tables("ProductArRev").Rows(i).Item("ArNumber")

                        drLog("ProductArID") = DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID")
                        ' For a lot without an expiry date, dTempDate is the 100-year date, so
                        ' that date is what appears in the message.
                        drLog("LogData") = "Below Expiry : Expiry date of the product is " & CDate(DsDetails.Tables("BOM").Rows(row1).Item("ProductExpiryDate")).ToString("dd/MM/yyyy") & " and the expiry date of the item is " & CDate(dTempDate).ToString("dd/MM/yyyy") & ""

                        DsDetails.Tables("BMRAllocationLog").Rows.Add(drLog)

                    End If

                    'checking of alternate group
                    If i = DsDetails.Tables("ProductArRev").Rows.Count - 1 And dBalQty > 0 Then
                        ' After the last lot, any need still outstanding goes to
                        ' AllocateAlternateGroupsOnlyIssue with the BOM row's BomStageProductID.
                        ' The same call is made directly when the query returns no lots. For
                        ' example, dBalQty 100 with lots of 30 and 50 leaves 20 for the alternate
                        ' groups.
                        AllocateAlternateGroupsOnlyIssue(CStr(DsDetails.Tables("BOM").Rows(row1).Item("BomStageProductID")), StrLocID, ObjConn, row1, SqlTran)
                        Exit For
                    End If

                Next i
            Else
                'checking of alternate group
                AllocateAlternateGroupsOnlyIssue(CStr(DsDetails.Tables("BOM").Rows(row1).Item("BomStageProductID")), StrLocID, ObjConn, row1, SqlTran)
            End If

        Catch exp As Exception
            ex = exp
        End Try
        If Not ex Is Nothing Then
            ' Any failure, including one from the alternate-group call, is rethrown as an
            ' ApplicationException whose message adds the class name and the name of the failing
            ' method. Only the message text of the original exception is kept.
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Sub


#End Region
#End Region

End Class
