' Allocates stock lots reserved for a bill-of-materials row's product against that row's
' outstanding quantity, earliest expiry first, and reads the round-off parameter. OnlyIssueTo
' loads the matching lots into DsDetails table ProductArRev. It walks them in order: allocations
' go to BMRAllocation, rejected lots go to BMRAllocationLog, and the updated lot totals are copied
' into the ProductAr and Shortage tables. The field dBalQty is read as the quantity still owed and
' is left reduced by what was allocated. Any remainder goes to AllocateAlternateGroupsOnlyIssue.
' The code in this file only runs SELECTs and changes in-memory DataSet tables; all errors come
' back as ApplicationException.
Imports System.Data.SqlClient

Partial Public Class dsBPRApprove


#Region "Allocate and Save The Product For OnlyIssueTo"

    ''' <summary>
    ''' Works on one BOM row, picked by row1, and runs its query on the caller's connection and
    ''' transaction. On entry dBalQty must hold that row's open quantity, because every allocation
    ''' is sized from it.
    ''' </summary>
    Private Sub OnlyIssueTo(ByVal StrLocID As String, ByVal ObjConn As SqlClient.SqlConnection, ByVal row1 As Integer, ByVal SqlTran As SqlTransaction)


        Dim DsProductAR As New DataSet
        Dim sqlCmd As New SqlCommand
        Dim sqlDAr As New SqlDataAdapter
        Dim objMiscDS As New dsMiscelleanous

        ' The caught exception is kept here and rethrown after the Try block, so every failure
        ' leaves as one ApplicationException.
        Dim ExcepObj As Exception = Nothing

        Try

            ' The parameter value goes through CBool, so a value that does not convert throws, and
            ' the catch block reports it like any other failure.
            Dim blnIsCheckExpDateForActiveProdOnly As Boolean = CBool(objMiscDS.getParameterValue("blnCheckExpDateForActiveProdOnly"))

            ' AvlQty is the lot's reserved quantity minus what is already allocated. The ID
            ' columns are cast to text so that ProductArID can later be quoted inside a DataView
            ' RowFilter string.
            Dim StrSelect As String = "SELECT Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            StrSelect += "Cast(ProductAr.StandardID as Varchar(50)) as StandardID,Cast(ProductAr.StoreID as Varchar(50)) as StoreID,"
            StrSelect += "ProductAr.ApprovedDate, ProductAr.ExpiryDate, ProductAr.Status,ProductArReserve.ReservQty - ProductAr.AllocatedQty AS AvlQty,"
            StrSelect += "Cast(ProductArReserveDetails.ProductID as Varchar(50)) AS ReservedForProducts,ProductAr.AllocatedQty as TotAllocatedQty, ProductArReserve.ReservQty, ProductAr.ArNumber"
            StrSelect += " FROM ProductAr INNER JOIN ProductArReserve ON ProductAr.ProductArID = ProductArReserve.ProductArID INNER JOIN"
            StrSelect += " ProductArReserveDetails ON ProductArReserve.ProductArReserveID = ProductArReserveDetails.ProductArReserveID"
            StrSelect += " WHERE (ProductAr.ProductID = @ItemID)  "
            ' The table is named "Bom" here and "BOM" elsewhere. DataTableCollection falls back to
            ' a case-insensitive match, so both names find the same table when no other table
            ' differs only by case.
            sqlCmd.Parameters.AddWithValue("@ItemID", DsDetails.Tables("Bom").Rows(row1).Item("ITEMID"))
            ' The standard filter is added only when the BOM row names a StandardID. Otherwise
            ' lots of every standard for the item qualify.
            If IsDBNull(DsDetails.Tables("BOM").Rows(row1).Item("StandardID")) = False Then
                StrSelect += " and (ProductAr.StandardID=@StandardID)"
                sqlCmd.Parameters.AddWithValue("@StandardID", DsDetails.Tables("BOM").Rows(row1).Item("StandardID"))
            End If
            StrSelect += " AND (ProductAr.Status = 'Approved' OR ProductAr.Status = 'Open')"
            ' Only lots whose reservation detail names this BOM row's product are returned, so
            ' stock reserved for other products is never drawn on here.
            StrSelect += " AND (ProductArReserveDetails.ProductID = @ProductID ) AND (ProductAr.LocationID = @LocationID)"
            sqlCmd.Parameters.AddWithValue("@ProductID", DsDetails.Tables("BOM").Rows(row1).Item("ProductID"))
            ' A Nothing location is sent as an empty string rather than a database null.
            sqlCmd.Parameters.AddWithValue("@LocationID", If(StrLocID, String.Empty))
            ' Lots are sorted by expiry date, earliest first. In ascending order SQL Server puts
            ' null expiry dates first.
            StrSelect += " ORDER BY ProductAr.ExpiryDate"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = ObjConn
                .Transaction = SqlTran
            End With
            ' The adapter fills only when a connection was supplied.
            If IsNothing(ObjConn) = False Then
                sqlDAr.SelectCommand = sqlCmd
                ' Fill adds rows to an existing table, so it is cleared first and holds only
                ' this BOM row's lots.
                If Me.DsDetails.Tables.Contains("ProductArRev") Then Me.DsDetails.Tables("ProductArRev").Clear()
                sqlDAr.Fill(Me.DsDetails, "ProductArRev")


            End If
            ' An empty result sends the whole balance straight to the alternate-group allocation
            ' in the Else branch.
            If Me.DsDetails.Tables("ProductArRev").Rows.Count > 0 Then

                Dim newRow As DataRow
                Dim TotQty As Double

                Dim ValidExpiry As Boolean
                ' Each lot is checked in expiry order until the balance is covered, a lot covers
                ' it, or the last lot has been handled.
                For i As Integer = 0 To Me.DsDetails.Tables("ProductArRev").Rows.Count - 1
                    Dim ExpDate As Date
                    'Product Expiry related Validation
                    If (IsDBNull(Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ExpiryDate"))) Then
                        ' A lot with no expiry date is treated as expiring a hundred years from
                        ' now, so the expiry check treats it as a far-future date.
                        ExpDate = DateAdd("yyyy", 100, Now)
                    Else
                        ExpDate = CDate(Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ExpiryDate"))
                    End If


                    ' Compares the lot's expiry with the finished product's expiry and the
                    ' ingredient state. ProductExpiryDate goes through CDate, so a null there
                    ' throws and is rethrown by the catch block.
                    ValidExpiry = ValidateExpiryDate(blnIsCheckExpDateForActiveProdOnly, CDate(DsDetails.Tables("BOM").Rows(row1).Item("ProductExpiryDate")), ExpDate, DsDetails.Tables("BOM").Rows(row1).Item("IngredientState"))

                    If ValidExpiry Then

                        ' For a row with a FormulaID, the first valid lot sets bAssayCalcII to
                        ' True, and either branch resets bCalcFail to False.
                        If (IsDBNull(DsDetails.Tables("BOM").Rows(row1).Item("FormulaID")) = False And bAssayCalcII = False) Then
                            bCalcFail = False
                            If bCalcFail = True Then
                            End If
                            bAssayCalcII = True
                        ElseIf (IsDBNull(DsDetails.Tables("BOM").Rows(row1).Item("FormulaID")) = False And bAssayCalcII = True) Then
                            bCalcFail = False
                            If bCalcFail = True Then
                            End If
                        End If

                        ' If this lot covers the rest of the balance, one row takes it all and the
                        ' loop ends. Because the test is >=, a dBalQty of zero on entry still adds
                        ' a zero-quantity row for the first valid lot.
                        If Me.DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty") >= dBalQty Then

                            BMRTable()
                            newRow = Me.DsDetails.Tables("BMRAllocation").NewRow
                            With Me.DsDetails.Tables("BOM").Rows(row1)
                                newRow.Item("PlantID") = .Item("PlantID")
                                newRow.Item("ProductionOrderID") = .Item("ProductionOrderID")
                                newRow.Item("ProductID") = .Item("ProductID")
                                newRow.Item("ProductBatchSize") = .Item("ProductBatchSize")
                                newRow.Item("ProductExpiryDate") = .Item("ProductExpiryDate")
                                newRow.Item("BOMID") = .Item("BOMID")
                                newRow.Item("BOMStageID") = .Item("BOMStageID")
                                newRow.Item("StoreID") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("StoreID")
                                newRow.Item("StageOrder") = .Item("StageOrder")
                                newRow.Item("MovementType") = .Item("MovementType")
                                newRow.Item("ItemID") = .Item("ItemID")
                                If IsDBNull(.Item("StandardID")) = False Then
                                    newRow.Item("StandardID") = .Item("StandardID")
                                End If
                                newRow.Item("ExplosionOrder") = .Item("ExplosionOrder")
                                newRow.Item("ProductArID") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID")
                                ' Worked case: dBalQty 6 against a lot with TotAllocatedQty 2 and
                                ' AvlQty 8 records 6 as approved and allocated and 8 as the lot's
                                ' new total.
                                newRow.Item("ApprovedQty") = dBalQty
                                TotQty = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("TotAllocatedQty") + dBalQty
                                ' The lot total is rounded to iRoundOffVal decimals only when that
                                ' value is positive. For example, 3 decimals turns 8.12345 into
                                ' 8.123.
                                If Val(iRoundOffVal) > 0 Then
                                    newRow.Item("TotAllocatedQty") = Math.Round(TotQty, iRoundOffVal)
                                Else
                                    newRow.Item("TotAllocatedQty") = TotQty
                                End If
                                newRow.Item("AllocatedQty") = dBalQty
                                ' These columns get the literal text "NULL", not DBNull.
                                newRow.Item("NewPharmaGrpID") = "NULL"
                                newRow.Item("ItemRoundOffValue") = iRoundOffVal
                                newRow.Item("IsMain") = "NULL"
                                newRow.Item("IngredientState") = "NULL"
                                newRow.Item("DocumentNumber") = .Item("DocumentNumber")
                                ' The document date is stored as dd/MM/yyyy text, so CDate throws
                                ' on a null or non-date value.
                                newRow.Item("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                newRow.Item("ProductCode") = .Item("ProductCode")
                                newRow.Item("ProductOldCode") = .Item("ProductOldCode")
                                newRow.Item("ProductName") = .Item("ProductName")
                                newRow.Item("ItemType") = .Item("ItemType")
                                newRow.Item("ItemOldCode") = .Item("ItemOldCode")
                                newRow.Item("ItemCode") = .Item("ItemCode")
                                newRow.Item("ItemName") = .Item("ItemName")
                                newRow.Item("UnitName") = .Item("UnitName")
                                newRow.Item("PharmaGroup") = .Item("PharmaGrp")
                                newRow.Item("ARNumber") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ARNumber")
                            End With
                            Me.DsDetails.Tables("BMRAllocation").Rows.Add(newRow)
                            ' The new lot total is copied into the matching ProductAr row, so that
                            ' table matches the allocation. The row is found through the
                            ' DefaultView filter, which stays set on that view afterwards.
                            If Me.DsDetails.Tables("ProductAr").Rows.Count > 0 Then

                                Dim dAlloQty As Double = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("TotAllocatedQty") + dBalQty
                                If Val(iRoundOffVal > 0) <> 0 Then
                                    TotQty = Math.Round(dAlloQty, iRoundOffVal)
                                Else
                                    TotQty = dAlloQty
                                End If
                                ' The lot is found in ProductAr by its ProductArID.
                                Me.DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductArID ='" & Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID") & "'"
                                If Me.DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then Me.DsDetails.Tables("ProductAr").DefaultView(0).Item("AllocatedQty") = TotQty
                            End If

                            ' The balance is fully met, so nothing remains for later lots or
                            ' alternate groups.
                            dBalQty = 0
                            ' Added new code for enter sortage qty @ sortage datatable in 2005th version
                            For j As Integer = Me.DsDetails.Tables("BMRAllocation").Rows.Count - 1 To Me.DsDetails.Tables("BMRAllocation").Rows.Count - 1
                                ' The loop runs exactly once, for the row just added. That row's
                                ' quantities are added to whichever Shortage row is first in that
                                ' table's current DefaultView; if the view is empty, nothing
                                ' changes.
                                If Me.DsDetails.Tables("Shortage").DefaultView.Count > 0 Then

                                    Me.DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = Val(Me.DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty")) + Val(Me.DsDetails.Tables("BMRAllocation").Rows(j).Item("AllocatedQty"))
                                    Me.DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty") = Val(Me.DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty")) + Val(Me.DsDetails.Tables("BMRAllocation").Rows(j).Item("ApprovedQty"))
                                End If
                            Next
                            ' The loop stops at the covering lot, so the remaining lots, including
                            ' the last-lot alternate check below, are not reached.
                            Exit For
                        ElseIf Me.DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty") < dBalQty Then

                            BMRTable()
                            newRow = Me.DsDetails.Tables("BMRAllocation").NewRow
                            With Me.DsDetails.Tables("BOM").Rows(row1)
                                newRow.Item("PlantID") = .Item("PlantID")
                                newRow.Item("ProductionOrderID") = .Item("ProductionOrderID")
                                newRow.Item("ProductID") = .Item("ProductID")
                                newRow.Item("ProductBatchSize") = .Item("ProductBatchSize")
                                newRow.Item("ProductExpiryDate") = .Item("ProductExpiryDate")
                                newRow.Item("BOMID") = .Item("BOMID")

                                newRow.Item("BOMStageID") = .Item("BOMStageID")
                                newRow.Item("StoreID") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("StoreID")
                                newRow.Item("StageOrder") = .Item("StageOrder")
                                newRow.Item("MovementType") = .Item("MovementType")
                                newRow.Item("ItemID") = .Item("ItemID")
                                If IsDBNull(.Item("StandardID")) = False Then
                                    newRow.Item("StandardID") = .Item("StandardID")
                                End If
                                newRow.Item("ExplosionOrder") = .Item("ExplosionOrder")
                                newRow.Item("ProductArID") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID")

                                ' A lot smaller than the balance is used up completely. A lot with
                                ' AvlQty of zero still lands here while a balance remains and adds
                                ' a zero-quantity row.
                                newRow.Item("ApprovedQty") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")
                                TotQty = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("TotAllocatedQty") + Me.DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")

                                If Val(iRoundOffVal) > 0 Then
                                    newRow.Item("TotAllocatedQty") = Math.Round(TotQty, iRoundOffVal)
                                Else
                                    newRow.Item("TotAllocatedQty") = TotQty
                                End If

                                newRow.Item("AllocatedQty") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")
                                newRow.Item("NewPharmaGrpID") = "NULL"
                                newRow.Item("ItemRoundOffValue") = iRoundOffVal
                                newRow.Item("IsMain") = "NULL"
                                newRow.Item("IngredientState") = "NULL"
                                newRow.Item("DocumentNumber") = .Item("DocumentNumber")
                                newRow.Item("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                newRow.Item("ProductCode") = .Item("ProductCode")
                                newRow.Item("ProductOldCode") = .Item("ProductOldCode")
                                newRow.Item("ProductName") = .Item("ProductName")
                                newRow.Item("ItemType") = .Item("ItemType")
                                newRow.Item("ItemOldCode") = .Item("ItemOldCode")
                                newRow.Item("ItemCode") = .Item("ItemCode")
                                newRow.Item("ItemName") = .Item("ItemName")
                                newRow.Item("UnitName") = .Item("UnitName")
                                newRow.Item("PharmaGroup") = .Item("PharmaGrp")
                                newRow.Item("ARNumber") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ARNumber")
                            End With
                            Me.DsDetails.Tables("BMRAllocation").Rows.Add(newRow)
                            If Me.DsDetails.Tables("ProductAr").Rows.Count > 0 Then

                                Dim dAlloQty As Double = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("TotAllocatedQty") + Me.DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")
                                If Val(iRoundOffVal > 0) <> 0 Then
                                    TotQty = Math.Round(dAlloQty, iRoundOffVal)
                                Else
                                    TotQty = dAlloQty
                                End If
                                Me.DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductArID ='" & Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID") & "'"
                                If Me.DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then Me.DsDetails.Tables("ProductAr").DefaultView(0).Item("AllocatedQty") = TotQty
                            End If

                            ' Worked case: a balance of 10 and a lot with AvlQty 4 leaves 6 for
                            ' the next lot in expiry order.
                            dBalQty = dBalQty - Me.DsDetails.Tables("ProductArRev").Rows(i).Item("AvlQty")
                            ' Added new code for enter sortage qty @ sortage datatable in 2005th version
                            For j As Integer = Me.DsDetails.Tables("BMRAllocation").Rows.Count - 1 To Me.DsDetails.Tables("BMRAllocation").Rows.Count - 1
                                If Me.DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                    Me.DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = Val(Me.DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty")) + Val(Me.DsDetails.Tables("BMRAllocation").Rows(j).Item("AllocatedQty"))
                                    Me.DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty") = Val(Me.DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty")) + Val(Me.DsDetails.Tables("BMRAllocation").Rows(j).Item("ApprovedQty"))
                                End If
                            Next
                        End If
                        ' Only after the last lot, with quantity still owed, is the remainder
                        ' passed to alternate groups. Exit For then ends the loop.
                        If i = Me.DsDetails.Tables("ProductArRev").Rows.Count - 1 And dBalQty > 0 Then
                            'in case the qty is not met from available RM
                            AllocateAlternateGroupsOnlyIssue(DsDetails.Tables("BOM").Rows(row1).Item("BomStageProductID"), StrLocID, ObjConn, row1, SqlTran)
                            Exit For
                        End If

                    Else ''---expiry date validation for allocation failed: log the lot
                        ' A lot that fails the expiry check is skipped for allocation but logged
                        ' with its AR number and ID.
                        Dim newBmrAllocationLogRow As DataRow
                        newBmrAllocationLogRow = DsDetails.Tables("BMRAllocationLog").NewRow
                        newBmrAllocationLogRow.Item("ProductID") = DsDetails.Tables("BOM").Rows(row1).Item("ProductID")
                        newBmrAllocationLogRow.Item("ProductCode") = DsDetails.Tables("BOM").Rows(row1).Item("ProductCode")
                        newBmrAllocationLogRow.Item("ProductOldCode") = DsDetails.Tables("BOM").Rows(row1).Item("ProductOldCode")
                        newBmrAllocationLogRow.Item("ProductName") = DsDetails.Tables("BOM").Rows(row1).Item("ProductName")
                        newBmrAllocationLogRow.Item("ItemID") = DsDetails.Tables("BOM").Rows(row1).Item("ItemID")
                        newBmrAllocationLogRow.Item("ItemOldCode") = DsDetails.Tables("BOM").Rows(row1).Item("ItemOldCode")
                        newBmrAllocationLogRow.Item("ItemType") = DsDetails.Tables("BOM").Rows(row1).Item("ItemType")
                        newBmrAllocationLogRow.Item("ItemCode") = DsDetails.Tables("BOM").Rows(row1).Item("ItemCode")
                        newBmrAllocationLogRow.Item("ItemName") = DsDetails.Tables("BOM").Rows(row1).Item("ItemName")
                        newBmrAllocationLogRow.Item("ArNumber") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ArNumber")
                        newBmrAllocationLogRow.Item("ProductArID") = Me.DsDetails.Tables("ProductArRev").Rows(i).Item("ProductArID")
                        ' The message gives the product's raw expiry value and the lot's expiry as
                        ' dd/MM/yyyy. A null-expiry lot shows its hundred-year substitute date.
                        newBmrAllocationLogRow.Item("LogData") = "Below Expiry : Expiry date of the product is " & DsDetails.Tables("BOM").Rows(row1).Item("ProductExpiryDate") & " and the expiry date of the item is " & ExpDate.ToString("dd/MM/yyyy") & ""
                        Me.DsDetails.Tables("BMRAllocationLog").Rows.Add(newBmrAllocationLogRow)
                        ' Alternate groups are also tried when the last lot is a rejected one. So
                        ' if every lot fails the expiry check, the whole balance goes to them
                        ' once.
                        If i = Me.DsDetails.Tables("ProductArRev").Rows.Count - 1 And dBalQty > 0 Then
                            AllocateAlternateGroupsOnlyIssue(DsDetails.Tables("BOM").Rows(row1).Item("BomStageProductID"), StrLocID, ObjConn, row1, SqlTran)
                        End If

                    End If
                Next

            Else

                ' No qualifying lots, so the whole outstanding balance goes to alternate groups.
                AllocateAlternateGroupsOnlyIssue(DsDetails.Tables("BOM").Rows(row1).Item("BomStageProductID"), StrLocID, ObjConn, row1, SqlTran)

            End If


        Catch ex As Exception
            ' Rows already added to the DsDetails tables before the failure stay in place; only
            ' the exception is kept.
            ExcepObj = ex
        End Try

        If Not ExcepObj Is Nothing Then
            ' The new exception carries the original message, this object's type name and the
            ' failing method's name, but not the original exception as its inner exception.
            Throw New ApplicationException(ExcepObj.Message & vbNewLine & TypeName(Me) & ":" & ExcepObj.TargetSite.Name)
        End If
        ExcepObj = Nothing
    End Sub
#End Region

#Region "Get Value For RoundOff Value form COmParameter Table"
    ''' <summary>
    ''' Sets the field RoundOffValue from the ComParameter table, using the caller's connection and
    ''' transaction.
    ''' </summary>
    Private Sub GetRoundOffvalue(ByVal ObjConn As SqlConnection, ByVal sqlTran As SqlTransaction)
        Dim sqlComm As New SqlCommand
        Dim Str As String
        Dim sqlRead As SqlDataReader = Nothing
        Dim ExcepObj As Exception = Nothing

        Try
            ' The parameter name is fixed in the SQL text, so the query has no parameters.
            Str = "Select ParamValue From ComParameter Where ParamName = 'RoundOffValue'"
            With sqlComm
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = ObjConn
                .Transaction = sqlTran
                sqlRead = .ExecuteReader(CommandBehavior.Default)

            End With

            ' If several rows match, the last one read wins. If none match, RoundOffValue keeps
            ' its earlier value. A ParamValue that does not convert to Double throws and is
            ' rethrown below.
            While sqlRead.Read()
                RoundOffValue = CDbl(sqlRead("ParamValue"))

            End While
            ' The reader is closed on both the success and failure paths, so the shared connection
            ' is free for the caller's next command.
            sqlRead.Close()
            sqlComm = Nothing
        Catch ex As Exception
            If sqlRead IsNot Nothing Then sqlRead.Close()
            sqlComm = Nothing
            ExcepObj = ex

        End Try
        ' Failures come back the same way as in OnlyIssueTo: an ApplicationException with the
        ' message, type name and failing method name.
        If Not ExcepObj Is Nothing Then
            Throw New ApplicationException(ExcepObj.Message & vbNewLine & TypeName(Me) & ":" & ExcepObj.TargetSite.Name)
        End If
        ExcepObj = Nothing
    End Sub
#End Region

End Class
