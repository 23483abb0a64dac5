' Allocates a BOM item's outstanding balance from substitute products, working through each
' substitute's lots until the balance is covered. The first query loads the substitutes of one
' stage product into the shared BomStage table, in Priority order. For each substitute, a second
' query loads lots reserved for the main product at the given location into ProductArRev1,
' earliest expiry first. Each lot that outlives the finished product gets a BMRAllocation row and
' updates the ProductAr and Shortage tables. Other lots are written to BMRAllocationLog. The
' class-level dBalQty must hold the quantity still needed on entry, and DsDetails must already
' hold the BOM, ProductAr and Shortage tables, with row i of BOM being the item in hand.
Imports System.Data.SqlClient
Partial Public Class dsBPRApprove

#Region "FileLevelVariable"
#End Region

#Region "Allocation of Materials"
    '25-Jul-2014
    Private Sub AllocateAlternateGroupsOnlyIssue(ByVal StrStgProdID As String, ByVal StrLocID As String, ByVal ObjConn As SqlClient.SqlConnection, ByVal i As Integer, ByVal sqlTran As SqlClient.SqlTransaction)

        ' Holds the lot's allocated total after this call's share is added (the lot's AllocatedQty
        ' plus the quantity taken now); it is computed again for the ProductAr update.
        Dim sBal As Double
        Dim DsProductArRev As New System.Data.DataSet
        Dim CtxException As Exception = Nothing
        Dim selectIndex As Integer
        Dim dsMis As New dsMiscelleanous
        ' Expiry date used to compare each lot with the finished product; a lot with no expiry
        ' gets a date far in the future, so it always passes the check.
        Dim BufferDate As Date
        Dim dAllocQty As Double
        ' i1 walks the substitute rows in BomStage, and i2 walks the lots of the current
        ' substitute in ProductArRev1.
        Dim i1 As Integer
        Dim i2 As Integer
        ' One adapter and one command serve both queries, so the second query must clear and
        ' rebuild the parameters each time.
        Dim da As New SqlClient.SqlDataAdapter
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim strqa As String
            ' Joins the stage product to its substitutes, so each returned row pairs the main
            ' ProductID with one alternate product, its standard and its priority.
            strqa = "SELECT Cast(BomStageProduct.BomStageProductID as Varchar(50)) as BomStageProductID,Cast(BomStageProduct.BomStageID as Varchar(50)) BomStageID,"
            strqa = strqa & "BomStageProduct.MovementType,Cast(BomStageProduct.ProductID as Varchar(50)) as ProductID,"
            strqa = strqa & "Cast(BomStageProduct.StandardID as Varchar(50)) as StandardID,BomStageProduct.ExplosionOrder, BomStageProduct.Quantity,"
            strqa = strqa & "Cast(BomStageProduct.FormulaID as Varchar(50)) as FormulaID,BomStageProduct.IsMain,BomStageProduct.IngredientState,"
            strqa = strqa & "Cast(BomStageAlternateProduct.BomStageAlternateProductID as Varchar(50)) as BomStageAlternateProductID,"
            strqa = strqa & "Cast(BomStageAlternateProduct.ProductID as Varchar(50)) AS AltProductID,Cast(BomStageAlternateProduct.StandardID as Varchar(50)) AS AltProductStdID,"
            strqa = strqa & "BomStageAlternateProduct.Quantity AS AltProductQty,BomStageAlternateProduct.Priority"
            strqa = strqa & " From BomStageProduct INNER JOIN BomStageAlternateProduct ON BomStageProduct.BomStageProductID=BomStageAlternateProduct.BomStageProductID"
            ' Ascending Priority, so the substitute with the lowest priority value is tried first
            ' and later ones are used only while a balance remains.
            strqa = strqa & " WHERE(BomStageProduct.BomStageProductID = @BomStageProductID) Order by BomStageAlternateProduct.Priority"  '14-May-2013
            With Cmd
                .CommandType = CommandType.Text
                .CommandText = strqa
                .Connection = ObjConn
                .Transaction = sqlTran
                .Parameters.Clear()
                ' A Nothing stage product ID is sent as an empty string, so the parameter always
                ' has a value when the command runs.
                .Parameters.AddWithValue("@BomStageProductID", If(StrStgProdID, ""))
            End With
            If Not IsNothing(ObjConn) Then
                da.SelectCommand = Cmd
                ' Fill adds rows to BomStage if DsDetails already holds that table, so it is
                ' cleared first and holds only this stage product's substitutes.
                If DsDetails.Tables.Contains("BomStage") Then DsDetails.Tables("BomStage").Clear()
                da.Fill(DsDetails, "BomStage")
            End If

            ' With no substitute rows nothing is allocated and dBalQty is left as it was.
            If DsDetails.Tables("BomStage").Rows.Count > 0 Then
                For i1 = 0 To DsDetails.Tables("BomStage").Rows.Count - 1 '6-aug-2013
                    strqa = ""

                    ' AvlQty is the reserved quantity minus what the lot already has allocated.
                    ' For example, ReservQty 50 and AllocatedQty 30 give 20 free.
                    strqa = "SELECT Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID, ProductAr.ProductID, ProductAr.StandardID, ProductAr.StoreID, ProductAr.ApprovedDate, ProductAr.ExpiryDate, ProductAr.Status, ProductAr.AllocatedQty, ProductAr.ARNumber, "
                    strqa = strqa & " ProductArReserve.ReservQty - ProductAr.AllocatedQty AS AvlQty, ProductArReserveDetails.ProductID AS ReservedForProducts"
                    strqa = strqa & " FROM ProductAr INNER JOIN ProductArReserve ON ProductAr.ProductArID = ProductArReserve.ProductArID INNER JOIN"
                    strqa = strqa & " ProductArReserveDetails ON ProductArReserve.ProductArReserveID = ProductArReserveDetails.ProductArReserveID"
                    strqa = strqa & " WHERE (ProductAr.ProductID = @AltProductID)"
                    Cmd.Parameters.Clear()
                    ' The command still holds the previous query's parameters, so they are cleared
                    ' before this substitute's values are added.
                    Cmd.Parameters.AddWithValue("@AltProductID", DsDetails.Tables("BomStage").Rows(i1).Item("AltProductID"))

                    ' When the substitute has no standard, lots of every standard for that product
                    ' are accepted.
                    If Not IsDBNull(DsDetails.Tables("BomStage").Rows(i1).Item("AltProductStdID")) Then
                        strqa = strqa & " AND (ProductAr.StandardID = @AltProductStdID)"
                        Cmd.Parameters.AddWithValue("@AltProductStdID", DsDetails.Tables("BomStage").Rows(i1).Item("AltProductStdID"))
                    End If
                    strqa = strqa & " AND (ProductAr.Status = 'Approved' OR ProductAr.Status = 'Open')"
                    ' Only quantities reserved for the main stage product count, so a lot of the
                    ' substitute reserved for some other product is not picked up.
                    strqa = strqa & " AND (ProductArReserveDetails.ProductID = @ReservedProductID)"
                    Cmd.Parameters.AddWithValue("@ReservedProductID", DsDetails.Tables("BomStage").Rows(i1).Item("ProductID"))
                    strqa = strqa & " AND (ProductAr.LocationID = @LocationID)"
                    ' As with the stage product ID, a Nothing location is sent as an empty string.
                    Cmd.Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
                    ' Earliest expiry first, so lots close to expiry are used before later ones.
                    ' SQL Server sorts NULL first in ascending order, so lots with no expiry come
                    ' ahead of dated ones.
                    strqa = strqa & " ORDER BY ProductAr.ExpiryDate"
                    With Cmd
                        .CommandType = CommandType.Text
                        .CommandText = strqa
                        .Connection = ObjConn
                        .Transaction = sqlTran
                    End With
                    If Not IsNothing(ObjConn) Then
                        da.SelectCommand = Cmd
                        ' Fill adds rows to the existing ProductArRev1 table, so it is cleared
                        ' first and holds only this substitute's lots.
                        If DsDetails.Tables.Contains("ProductArRev1") Then DsDetails.Tables("ProductArRev1").Clear()
                        da.Fill(DsDetails, "ProductArRev1")
                    End If
                    If DsDetails.Tables("ProductArRev1").Rows.Count > 0 Then
                        For i2 = 0 To DsDetails.Tables("ProductArRev1").Rows.Count - 1
                            ' A missing expiry is treated as one hundred years from now.
                            If IsDBNull(DsDetails.Tables("ProductArRev1").Rows(i2).Item("ExpiryDate")) Then
                                BufferDate = DateAdd("yyyy", 100, Now())
                            Else
                                BufferDate = DsDetails.Tables("ProductArRev1").Rows(i2).Item("ExpiryDate")
                            End If
                            ' Only a lot that expires strictly after the finished product can be
                            ' used. A lot expiring on the same day takes the logging branch below.
                            If BufferDate > DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate") Then
                                ' When the BOM item has a FormulaID, both branches set the
                                ' class-level bCalcFail to False, and the first time through
                                ' bAssayCalcII is set to True, which later lots and later calls
                                ' then see.
                                If Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("FormulaID")) And bAssayCalcII = False Then '06Mar08
                                    bCalcFail = False       '22-Feb-2008
                                    '31-Mar-2010
                                    If bCalcFail = False Then

                                    End If
                                    bAssayCalcII = True '22-Feb-2008
                                ElseIf Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("FormulaID")) And bAssayCalcII = True Then '06Mar08
                                    bCalcFail = False       '22-Feb-2008
                                    '31-Mar-2010
                                    If bCalcFail = False Then

                                    End If
                                End If
                                ' The lot covers the whole balance. For example, with dBalQty 6
                                ' and a lot with AvlQty 8 and AllocatedQty 2, the row gets
                                ' ApprovedQty 6 and TotAllocatedQty 8, and the balance drops to
                                ' zero.
                                If DsDetails.Tables("ProductArRev1").Rows(i2).Item("AvlQty") >= dBalQty Then
                                    ' BMRTable runs before every NewRow on BMRAllocation, in this
                                    ' branch and the next.
                                    BMRTable()
                                    Dim row As DataRow
                                    row = DsDetails.Tables("BMRAllocation").NewRow
                                    With DsDetails.Tables("BOM").Rows(i)
                                        ' Header fields come from the BOM row being allocated.
                                        ' Store, lot ID and AR number come from the lot.
                                        row("PlantID") = .Item("PlantID")
                                        row("ProductionOrderID") = .Item("ProductionOrderID")
                                        row("ProductID") = .Item("ProductID")
                                        row("ProductBatchSize") = .Item("ProductBatchSize")
                                        row("ProductExpiryDate") = .Item("ProductExpiryDate")
                                        row("BOMID") = .Item("BOMID")
                                        row("BOMStageID") = .Item("BOMStageID")
                                        row("StoreID") = DsDetails.Tables("ProductArRev1").Rows(i2).Item("StoreID")
                                        row("StageOrder") = .Item("StageOrder")
                                        row("MovementType") = .Item("MovementType")
                                        row("ItemID") = .Item("ItemID")
                                        If Not IsDBNull(.Item("StandardID")) Then
                                            row("StandardID") = .Item("StandardID")
                                        End If
                                        'Added on 25/Jul/2014
                                        row("ExplosionOrder") = .Item("ExplosionOrder")
                                        row("ProductArID") = DsDetails.Tables("ProductArRev1").Rows(i2).Item("ProductArID")
                                        ' Only the remaining balance is taken, even when the lot
                                        ' has more free quantity.
                                        row("ApprovedQty") = dBalQty
                                        ' The new running total for the lot is its current
                                        ' AllocatedQty plus this allocation.
                                        sBal = DsDetails.Tables("ProductArRev1").Rows(i2).Item("AllocatedQty") + dBalQty     '11-Apr-2011
                                        ' Rounds to iRoundOffVal decimal places only when that
                                        ' setting is positive; otherwise the raw sum is stored.
                                        If Val(iRoundOffVal) > 0 Then
                                            row("TotAllocatedQty") = Math.Round(sBal, iRoundOffVal)
                                        Else
                                            row("TotAllocatedQty") = sBal
                                        End If
                                        row("AllocatedQty") = dBalQty 'current allocation and total allocation wise
                                        ' The literal text "NULL" is stored here, not a database
                                        ' null; the same holds for IsMain and IngredientState
                                        ' below.
                                        row("NewPharmaGrpID") = "NULL"
                                        row("ItemRoundOffValue") = iRoundOffVal 'Changed here for displaying the value while approving details 31-Jan-2006
                                        '25-Jul-2014
                                        'Adding Headers 
                                        row("IsMain") = "NULL"
                                        row("IngredientState") = "NULL"
                                        'End


                                        row("DocumentNumber") = .Item("DocumentNumber")
                                        ' The document date is kept as a day/month/year string,
                                        ' not as a date value.
                                        row("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                        row("ProductCode") = .Item("ProductCode")
                                        row("ProductOldCode") = .Item("ProductOldCode")
                                        row("ProductName") = .Item("ProductName")
                                        row("ItemType") = .Item("ItemType")
                                        row("ItemOldCode") = .Item("ItemOldCode")
                                        row("ItemCode") = .Item("ItemCode")
                                        row("ItemName") = .Item("ItemName")
                                        row("UnitName") = .Item("UnitName")
                                        row("PharmaGroup") = .Item("PharmaGrp")
                                        row("ARNumber") = DsDetails.Tables("ProductArRev1").Rows(i2).Item("ARNumber") '05-Mar-2002
                                    End With
                                    DsDetails.Tables("BMRAllocation").Rows.Add(row)
                                    ' The matching lot in the ProductAr table gets the new
                                    ' allocated total, so later allocations in the same session
                                    ' see the reduced free quantity. The RowFilter stays on that
                                    ' view after this method returns.
                                    If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                                        DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductArID ='" & DsDetails.Tables("ProductArRev1").Rows(i2).Item("ProductArID") & "'"
                                        If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                            dAllocQty = DsDetails.Tables("ProductArRev1").Rows(i2).Item("AllocatedQty") + dBalQty
                                            If Not Val(iRoundOffVal > 0) = 0 Then sBal = Math.Round(dAllocQty, iRoundOffVal) Else sBal = dAllocQty
                                            DsDetails.Tables("ProductAr").DefaultView(0)("AllocatedQty") = sBal
                                        End If
                                    End If
                                    ' A zero balance makes the outer loop stop after this lot loop
                                    ' exits.
                                    dBalQty = 0
                                    'Added on 10-Jul-2014
                                    For selectIndex = (DsDetails.Tables("BMRAllocation").Rows.Count - 1) To (DsDetails.Tables("BMRAllocation").Rows.Count - 1)
                                        ' This adds the quantities of the row just added to
                                        ' BMRAllocation. They go into
                                        ' the first row visible in the Shortage view. Nothing
                                        ' changes when that view is empty.
                                        If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                            DsDetails.Tables("Shortage").DefaultView(0)("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0)("AllocatedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(selectIndex).Item("AllocatedQty"))
                                            DsDetails.Tables("Shortage").DefaultView(0)("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0)("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(selectIndex).Item("ApprovedQty"))
                                        End If
                                    Next
                                    ' This leaves the lot loop. The outer loop then stops as well,
                                    ' since the balance is now zero.
                                    Exit For
                                ElseIf DsDetails.Tables("ProductArRev1").Rows(i2).Item("AvlQty") < dBalQty Then
                                    ' The lot covers only part of the balance, so all of its free
                                    ' quantity is taken and the remainder is carried to the next
                                    ' lot or substitute.
                                    BMRTable()
                                    Dim row As DataRow
                                    row = DsDetails.Tables("BMRAllocation").NewRow
                                    With DsDetails.Tables("BOM").Rows(i) 'i is dynamic 09Aug07

                                        row("PlantID") = .Item("PlantID")
                                        row("ProductionOrderID") = .Item("ProductionOrderID")
                                        row("ProductID") = .Item("ProductID")
                                        row("ProductBatchSize") = .Item("ProductBatchSize")
                                        row("ProductExpiryDate") = .Item("ProductExpiryDate")
                                        row("BOMID") = .Item("BOMID")
                                        row("BOMStageID") = .Item("BOMStageID")
                                        row("StoreID") = DsDetails.Tables("ProductArRev1").Rows(i2).Item("StoreID") '28/02/2001
                                        row("StageOrder") = .Item("StageOrder")
                                        row("MovementType") = .Item("MovementType")
                                        row("ItemID") = .Item("ItemID")
                                        If Not IsDBNull(.Item("StandardID")) Then
                                            row("StandardID") = .Item("StandardID")
                                        End If
                                        'Added on 25/Jul/2014
                                        row("ExplosionOrder") = .Item("ExplosionOrder")
                                        row("ProductArID") = DsDetails.Tables("ProductArRev1").Rows(i2).Item("ProductArID")
                                        ' Approved and allocated quantities are the lot's whole
                                        ' AvlQty.
                                        row("ApprovedQty") = DsDetails.Tables("ProductArRev1").Rows(i2).Item("AvlQty")

                                        ' Taking everything that is free brings the lot's total up
                                        ' to its AllocatedQty plus AvlQty. This equals its
                                        ' reserved quantity.
                                        sBal = DsDetails.Tables("ProductArRev1").Rows(i2).Item("AllocatedQty") + DsDetails.Tables("ProductArRev1").Rows(i2).Item("AvlQty")
                                        If Val(iRoundOffVal) > 0 Then
                                            row("TotAllocatedQty") = Math.Round(sBal, iRoundOffVal)
                                        Else
                                            row("TotAllocatedQty") = sBal
                                        End If
                                        row("AllocatedQty") = DsDetails.Tables("ProductArRev1").Rows(i2).Item("AvlQty")
                                        row("NewPharmaGrpID") = "NULL"
                                        row("ItemRoundOffValue") = iRoundOffVal 'Changed here for displaying the value while approving details 31-Jan-2006
                                        '25-Jul-2014
                                        'Adding Headers 
                                        row("IsMain") = "NULL"
                                        row("IngredientState") = "NULL"
                                        'End
                                        row("DocumentNumber") = .Item("DocumentNumber")
                                        row("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                        row("ProductCode") = .Item("ProductCode")
                                        row("ProductOldCode") = .Item("ProductOldCode")
                                        row("ProductName") = .Item("ProductName")
                                        row("ItemType") = .Item("ItemType")
                                        row("ItemOldCode") = .Item("ItemOldCode")
                                        row("ItemCode") = .Item("ItemCode")
                                        row("ItemName") = .Item("ItemName")
                                        row("UnitName") = .Item("UnitName")
                                        row("PharmaGroup") = .Item("PharmaGrp") '04/03/2001

                                        row("ARNumber") = DsDetails.Tables("ProductArRev1").Rows(i2).Item("ARNumber") '05-Mar-2002

                                    End With
                                    DsDetails.Tables("BMRAllocation").Rows.Add(row)
                                    If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                                        ' Same mirror update as in the full-cover branch, using
                                        ' the lot's whole free quantity.
                                        DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductArID ='" & DsDetails.Tables("ProductArRev1").Rows(i2).Item("ProductArID") & "'"
                                        If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                            dAllocQty = DsDetails.Tables("ProductArRev1").Rows(i2).Item("AllocatedQty") + DsDetails.Tables("ProductArRev1").Rows(i2).Item("AvlQty")
                                            If Not Val(iRoundOffVal > 0) = 0 Then sBal = Math.Round(dAllocQty, iRoundOffVal) Else sBal = dAllocQty
                                            DsDetails.Tables("ProductAr").DefaultView(0)("AllocatedQty") = sBal

                                        End If
                                    End If

                                    ' For example, a balance of 10 against a lot with AvlQty 4
                                    ' leaves 6, and the next lot in expiry order is tried with
                                    ' that 6.
                                    dBalQty = dBalQty - DsDetails.Tables("ProductArRev1").Rows(i2).Item("AvlQty")
                                    'Set Further Lot Me for Balance amt
                                    For selectIndex = (DsDetails.Tables("BMRAllocation").Rows.Count - 1) To (DsDetails.Tables("BMRAllocation").Rows.Count - 1)
                                        ' The partial quantity is added to the first visible
                                        ' Shortage row, as in the full-cover branch.
                                        If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                            'Val() 30-Jul-2010 
                                            DsDetails.Tables("Shortage").DefaultView(0)("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0)("AllocatedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(selectIndex).Item("AllocatedQty"))
                                            DsDetails.Tables("Shortage").DefaultView(0)("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0)("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(selectIndex).Item("ApprovedQty"))
                                        End If
                                    Next
                                End If
                            Else
                                'Added on 24/Jul/2014
                                'Added on 18/Jul/2014
                                'Handling Expiry date
                                Dim row As DataRow
                                ' A lot rejected for expiry is logged with the product, item and
                                ' lot, and no quantity is taken from it.
                                row = DsDetails.Tables("BMRAllocationLog").NewRow
                                row.Item("ProductID") = DsDetails.Tables("BOM").Rows(i).Item("ProductID")
                                row.Item("ItemID") = DsDetails.Tables("BOM").Rows(i).Item("ItemID")
                                row.Item("ProductArID") = DsDetails.Tables("ProductArRev1").Rows(i2).Item("ProductArID")
                                ' The message gives both the product's and the lot's expiry in
                                ' day/month/year form.
                                row.Item("LogData") = "Below Expiry : " + "Expiry date of the product is " & CDate(DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")).ToString("dd/MM/yyyy") & " and the expiry date of the item is " + BufferDate.ToString("dd/MM/yyyy") + ""
                                DsDetails.Tables("BMRAllocationLog").Rows.Add(row)
                            End If
                        Next
                    End If
                    ' When the last lot is used up with a balance still left, the loop moves to
                    ' the next substitute in priority order.
                    If dBalQty = 0 Then Exit For
                Next
            End If
        Catch ex As Exception
            ' Any failure inside the block is kept and handled after the Try, so the caller gets
            ' one exception type.
            CtxException = ex
        End Try
        If Not CtxException Is Nothing Then
            ' Rethrows with the original message plus this class's name and the name of the method
            ' that failed; the original exception is not attached as an inner exception.
            Throw New ApplicationException(CtxException.Message & vbCrLf & TypeName(Me) & ":" & CtxException.TargetSite.Name)
        End If
        CtxException = Nothing
    End Sub
#End Region

End Class
