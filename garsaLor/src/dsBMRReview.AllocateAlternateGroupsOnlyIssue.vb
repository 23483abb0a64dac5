' Allocates stock lots to one BOM item from the alternate products of a stage product, writing the
' results into in-memory tables of DsDetails. It reads the alternates in Priority order, then
' reads each alternate's lots at the given location in expiry order, and takes from those lots
' until the class-level balance dBalQty reaches zero. Each allocation adds a BMRAllocation row
' built from BOM row i and the lot, raises that lot's AllocQty in the ProductAr table, and adds to
' a Shortage row. Lots that expire on or before the product's expiry date are not used; a
' BMRAllocationLog row is written for each of them instead. The code reads dBalQty, iRoundOffVal
' and the BOM, ProductAr, Shortage and BMRAllocationLog tables, so these must be set or loaded
' before the call. Any exception is rethrown as an ApplicationException.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType

Imports children = System.Collections.SortedList
Partial Public Class dsBMRReview


    ''' <summary>
    ''' i is a row index into DsDetails.Tables("BOM") and selects the item being allocated. The
    ''' amount still needed comes from dBalQty, not from a parameter, and this method lowers dBalQty
    ''' as it allocates. Both queries run on ObjConn inside sqlTran.
    ''' </summary>
    Public Sub AllocateAlternateGroupsOnlyIssue(ByVal StrStgProdID As String, ByVal StrLocID As String, ByVal ObjConn As SqlConnection, ByVal i As Integer, ByVal sqlTran As SqlTransaction)

        Dim datatable As New DataSet
        Dim sqlComm As New SqlCommand
        Dim sqlAdapter As New SqlDataAdapter
        Dim objDsmisc As New dsMiscelleanous

        Dim Dt As DateTime
        Dim FincialYearID As String
        Dim StrTrimStart, StrTrimEnd, StrSelect As String
        Dim NewRow, TempRow, ApprovedRow, AllocatedRow As DataRow
        Dim ErrGen As Exception = Nothing
        Dim iRow As Integer
        Dim objsqlCmd As SqlCommand
        Dim iArRow As Integer
        Dim objCmd As SqlCommand
        Dim iBomRow As Integer
        Dim _Row As DataRow
        Dim objDate As DateTime
        Dim shRow As Integer
        Dim Tmprow1 As DataRow
        Dim iFActVal As Integer
        Dim k As Integer
        Dim aryGenInfo() As String
        Dim FirstIter As Boolean
        Dim bIsOrdered As Boolean
        Dim dblAllocatedQty As Double
        Dim dblTotAlloc As Double

        Try
            Dim sSql As String

            ' The inner join returns one row per alternate of the stage product, so a stage
            ' product with no alternates gives no rows and nothing is allocated. Rows are ordered
            ' by ascending Priority, and the loop below tries them in that order. IDs are cast to
            ' varchar(50), so they reach the parameters and row filters below as strings.
            sSql = "SELECT Cast(BomStageProduct.BomStageProductID as Varchar(50)) as BomStageProductID,"
            sSql = sSql + "Cast(BomStageProduct.BomStageID as Varchar(50)) BomStageID,"
            sSql = sSql + "BomStageProduct.MovementType,"
            sSql = sSql + "Cast(BomStageProduct.ProductID as Varchar(50)) as ProductID,"
            sSql = sSql + "Cast(BomStageProduct.StandardID as Varchar(50)) as StandardID,"
            sSql = sSql + "BomStageProduct.ExplosionOrder, BomStageProduct.Quantity,"
            sSql = sSql + "Cast(BomStageProduct.FormulaID as Varchar(50)) as FormulaID,"
            sSql = sSql + "BomStageProduct.IsMain,BomStageProduct.IngredientState,"
            sSql = sSql + "Cast(BomStageAlternateProduct.BomStageAlternateProductID as Varchar(50)) as BomStageAlternateProductID,"
            sSql = sSql + "Cast(BomStageAlternateProduct.ProductID as Varchar(50)) AS AltProductID,"
            sSql = sSql + "Cast(BomStageAlternateProduct.StandardID as Varchar(50)) AS AltProductStdID,"
            sSql = sSql + "BomStageAlternateProduct.Quantity AS AltProductQty,"
            sSql = sSql + "BomStageAlternateProduct.Priority"
            sSql = sSql + " From BomStageProduct INNER JOIN BomStageAlternateProduct "
            sSql = sSql + "ON BomStageProduct.BomStageProductID=BomStageAlternateProduct.BomStageProductID"
            sSql = sSql + " WHERE(BomStageProduct.BomStageProductID = @BomStageProductID)"
            sSql = sSql + " Order by BomStageAlternateProduct.Priority"

            With sqlComm
                .CommandType = CommandType.Text
                .CommandText = sSql
                .Connection = ObjConn
                .Transaction = sqlTran
                .Parameters.Clear()
                ' A Nothing stage product ID is sent as an empty string rather than as a null
                ' parameter.
                .Parameters.AddWithValue("@BomStageProductID", If(StrStgProdID, String.Empty))
            End With

            ' Fill adds to any BomStage rows already in DsDetails, so they are cleared first.
            ' Without a connection, the table must already exist or the next line fails.
            If Not IsNothing(ObjConn) Then
                sqlAdapter.SelectCommand = sqlComm
                If DsDetails.Tables.Contains("BomStage") Then DsDetails.Tables("BomStage").Clear()
                sqlAdapter.Fill(DsDetails, "BomStage")
            End If

            ' Each BomStage row is one alternate. The loop moves on to the next alternate only
            ' while dBalQty is still above zero after the current one (see the exit at the end of
            ' the loop body).
            If DsDetails.Tables("BomStage").Rows.Count > 0 Then
                For iBomRow = 0 To DsDetails.Tables("BomStage").Rows.Count - 1

                    StrSelect = ""

                    ' AvlQty is computed as the reserved quantity minus what is already allocated
                    ' on the lot. The join through ProductArReserveDetails keeps only lots
                    ' reserved for a given product.
                    StrSelect = "SELECT Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID, ProductAr.ProductID, ProductAr.StandardID, ProductAr.StoreID, ProductAr.ApprovedDate, ProductAr.ExpiryDate, ProductAr.Status, "
                    StrSelect = StrSelect & " ProductArReserve.ReservQty - ProductAr.AllocatedQty AS AvlQty, ProductArReserveDetails.ProductID AS ReservedForProducts, ProductAr.AllocatedQty, ProductAr.ARNumber"
                    StrSelect = StrSelect & " FROM ProductAr INNER JOIN ProductArReserve ON ProductAr.ProductArID = ProductArReserve.ProductArID INNER JOIN"
                    StrSelect = StrSelect & " ProductArReserveDetails ON ProductArReserve.ProductArReserveID = ProductArReserveDetails.ProductArReserveID"
                    StrSelect = StrSelect & " WHERE (ProductAr.ProductID = @AltProductID)"

                    ' The standard filter and its parameter are both added only when the alternate
                    ' has a StandardID, so the SQL text and the parameter list stay in step. When
                    ' the alternate has no StandardID, lots of any standard qualify.
                    If Not IsDBNull(DsDetails.Tables("BomStage").Rows(iBomRow).Item("AltProductStdID")) Then
                        StrSelect = StrSelect & " AND (ProductAr.StandardID = @AltProductStdID)"
                    End If

                    StrSelect = StrSelect & " AND (ProductAr.Status = 'Approved' OR ProductAr.Status = 'Open')"
                    ' @ReservedForProductID is filled from the stage's own ProductID, not the
                    ' alternate's. A lot of the alternate product therefore qualifies only if it
                    ' was reserved for the main product.
                    StrSelect = StrSelect & " AND (ProductArReserveDetails.ProductID = @ReservedForProductID)"

                    StrSelect = StrSelect & " AND (ProductAr.LocationID = @LocationID) and (ProductAr.Hold=0) "

                    ' The balance is rounded to 6 places before the test, so a tiny leftover such
                    ' as 0.0000001 does not count as stock. ORDER BY ExpiryDate takes the
                    ' earliest-expiring lots first. In SQL Server's ascending order, lots with a
                    ' null ExpiryDate come before all dated ones.
                    StrSelect = StrSelect & " AND (ROUND(ProductAr.BalanceQty, 6) > 0)"
                    StrSelect = StrSelect & " ORDER BY ProductAr.ExpiryDate"

                    With sqlComm
                        .CommandType = CommandType.Text
                        .CommandText = StrSelect
                        .Connection = ObjConn
                        .Transaction = sqlTran
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@AltProductID", DsDetails.Tables("BomStage").Rows(iBomRow).Item("AltProductID").ToString())
                        If Not IsDBNull(DsDetails.Tables("BomStage").Rows(iBomRow).Item("AltProductStdID")) Then
                            .Parameters.AddWithValue("@AltProductStdID", DsDetails.Tables("BomStage").Rows(iBomRow).Item("AltProductStdID").ToString())
                        End If
                        .Parameters.AddWithValue("@ReservedForProductID", DsDetails.Tables("BomStage").Rows(iBomRow).Item("ProductID").ToString())
                        .Parameters.AddWithValue("@LocationID", If(StrLocID, String.Empty))
                    End With


                    If Not IsNothing(ObjConn) Then
                        sqlAdapter.SelectCommand = sqlComm
                        ' Fill adds rows to an existing table, so it is cleared first and holds
                        ' only this alternate's lots.
                        If DsDetails.Tables.Contains("ProductArRev1") Then DsDetails.Tables("ProductArRev1").Clear()
                        sqlAdapter.Fill(DsDetails, "ProductArRev1")
                    End If
                    If DsDetails.Tables("ProductArRev1").Rows.Count > 0 Then
                        For iArRow = 0 To DsDetails.Tables("ProductArRev1").Rows.Count - 1
                            Dim DtTmpExpiryDate As Date
                            ' A lot with no expiry date is treated as expiring 100 years from now,
                            ' so it always passes the expiry check below.
                            If IsDBNull(DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("ExpiryDate")) Then
                                DtTmpExpiryDate = DateAdd("yyyy", 100, Now)
                            Else
                                DtTmpExpiryDate = CDate(DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("ExpiryDate"))
                            End If
                            ' The lot must expire strictly after the product's expiry date on BOM
                            ' row i. A lot expiring on the same date goes to the log branch. The
                            ' comparison depends on Option Strict Off to convert the BOM item.
                            If DtTmpExpiryDate > DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate") Then
                                ' This branch handles a lot that can cover the whole remaining
                                ' balance. Example: dBalQty 6 and AvlQty 8 allocates 6 and ends
                                ' the search; with AvlQty 4, the next branch allocates 4 and
                                ' leaves 2.
                                If DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("AvlQty") >= dBalQty Then


                                    BMRTable()
                                    NewRow = DsDetails.Tables("BMRAllocation").NewRow

                                    With DsDetails.Tables("BOM").Rows(i)
                                        NewRow("PlantID") = .Item("PlantID")
                                        NewRow("ProductionOrderID") = .Item("ProductionOrderID")
                                        NewRow("ProductID") = .Item("ProductID")
                                        NewRow("ProductBatchSize") = .Item("ProductBatchSize")
                                        NewRow("ProductExpiryDate") = .Item("ProductExpiryDate")
                                        NewRow("BOMID") = .Item("BOMID")
                                        NewRow("BOMStageID") = .Item("BOMStageID")
                                        ' Most fields are copied from BOM row i. StoreID,
                                        ' ProductArID and ARNumber come from the lot instead.
                                        NewRow("StoreID") = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("StoreID")
                                        NewRow("StageOrder") = .Item("StageOrder")
                                        NewRow("MovementType") = .Item("MovementType")
                                        NewRow("ItemID") = .Item("ItemID")

                                        ' StandardID is left unset when the BOM item has none.
                                        If Not IsDBNull(.Item("StandardID")) Then
                                            NewRow("StandardID") = .Item("StandardID")
                                        End If


                                        NewRow("ExplosionOrder") = .Item("ExplosionOrder")
                                        NewRow("ProductArID") = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("ProductArID")

                                        NewRow("ApprovedQty") = dBalQty
                                        ' TotAllocatedQty is the lot's running total after this
                                        ' allocation. For example, a lot with AllocatedQty 12.5
                                        ' and dBalQty 3.25 gives 15.75. It is rounded to
                                        ' iRoundOffVal decimals only when that value is positive.
                                        dblTotAlloc = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("AllocatedQty") + dBalQty
                                        If Val(iRoundOffVal) > 0 Then
                                            NewRow("TotAllocatedQty") = Math.Round(dblTotAlloc, iRoundOffVal)
                                        Else
                                            NewRow("TotAllocatedQty") = dblTotAlloc
                                        End If

                                        NewRow("AllocatedQty") = dBalQty
                                        ' These three columns receive the literal text "NULL", not
                                        ' DBNull.
                                        NewRow("NewPharmaGrpID") = "NULL"
                                        NewRow("ItemRoundOffValue") = iRoundOffVal
                                        NewRow("IsMain") = "NULL"
                                        NewRow("IngredientState") = "NULL"

                                        NewRow("DocumentNumber") = .Item("DocumentNumber")
                                        ' DocumentDate is stored as day/month/year text, not as a
                                        ' date.
                                        NewRow("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                        NewRow("ProductName") = .Item("ProductName")
                                        NewRow("ProductCode") = .Item("ProductCode")
                                        NewRow("ProductOldCode") = .Item("ProductOldCode")
                                        NewRow("ItemCode") = .Item("ItemCode")
                                        NewRow("ItemOldCode") = .Item("ItemOldCode")
                                        NewRow("ItemName") = .Item("ItemName")
                                        NewRow("ItemType") = .Item("ItemType")
                                        NewRow("UnitName") = .Item("UnitName")
                                        NewRow("PharmaGroup") = .Item("PharmaGrp")
                                        NewRow("ARNumber") = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("ARNumber")
                                    End With

                                    DsDetails.Tables("BMRAllocation").Rows.Add(NewRow)
                                    If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                                        ' The in-memory ProductAr row for this lot is found
                                        ' through its DefaultView. This keeps its AllocQty in step
                                        ' with what has been allocated in this session, so later
                                        ' lookups see the reduced stock. The RowFilter remains set
                                        ' on the view after this method returns.
                                        DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductArID ='" & DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("ProductArID") & "'"
                                        If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                            dblAllocatedQty = DsDetails.Tables("ProductAr").DefaultView.Item(0).Item("AllocQty") + dBalQty

                                            If Val(iRoundOffVal > 0) <> 0 Then
                                                dblTotAlloc = Math.Round(dblAllocatedQty, iRoundOffVal)
                                            Else
                                                dblTotAlloc = dblAllocatedQty
                                            End If

                                            DsDetails.Tables("ProductAr").DefaultView.Item(0).Item("AllocQty") = dblTotAlloc
                                        End If
                                    End If
                                    ' The whole remaining balance was taken from this lot, so
                                    ' nothing is left to allocate.
                                    dBalQty = 0
                                    ' The row just added is added to the Shortage row with the
                                    ' same ItemID. Only the first matching Shortage row is
                                    ' updated.
                                    For iRow = DsDetails.Tables("BMRAllocation").Rows.Count - 1 To DsDetails.Tables("BMRAllocation").Rows.Count - 1
                                        If DsDetails.Tables("Shortage").Rows.Count > 0 Then
                                            ' The filter matches the Shortage row on the BOM
                                            ' item's ItemID. The same filter stays in place for
                                            ' the partial-lot branch below, which sets none of its
                                            ' own.
                                            DsDetails.Tables("Shortage").DefaultView.RowFilter = "ItemID='" & DsDetails.Tables("BMRAllocation").Rows(iRow).Item("ItemID") & "'"
                                            If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                                DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(iRow).Item("AllocatedQty"))
                                                DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(iRow).Item("ApprovedQty"))
                                            End If
                                        End If
                                    Next
                                    ' Stops scanning lots once the balance is covered. The loop
                                    ' over alternates then stops as well.
                                    Exit For
                                End If
                                ' This branch handles a lot that covers only part of the balance.
                                ' It allocates the lot's entire AvlQty and keeps scanning lots for
                                ' the rest.
                                If DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("AvlQty") < dBalQty Then

                                    BMRTable()
                                    NewRow = DsDetails.Tables("BMRAllocation").NewRow

                                    With DsDetails.Tables("BOM").Rows(i)
                                        NewRow("PlantID") = .Item("PlantID")
                                        NewRow("ProductionOrderID") = .Item("ProductionOrderID")
                                        NewRow("ProductID") = .Item("ProductID")
                                        NewRow("ProductBatchSize") = .Item("ProductBatchSize")
                                        NewRow("ProductExpiryDate") = .Item("ProductExpiryDate")
                                        NewRow("BOMID") = .Item("BOMID")
                                        NewRow("BOMStageID") = .Item("BOMStageID")
                                        NewRow("StoreID") = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("StoreID")
                                        NewRow("StageOrder") = .Item("StageOrder")
                                        NewRow("MovementType") = .Item("MovementType")
                                        NewRow("ItemID") = .Item("ItemID")

                                        If Not IsDBNull(.Item("StandardID")) Then
                                            NewRow("StandardID") = .Item("StandardID")
                                        End If


                                        NewRow("ExplosionOrder") = .Item("ExplosionOrder")
                                        NewRow("ProductArID") = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("ProductArID")

                                        ' Both ApprovedQty and AllocatedQty are set to the lot's
                                        ' full available quantity.
                                        NewRow("ApprovedQty") = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("AvlQty")
                                        ' For example, a lot with AllocatedQty 12.5 and AvlQty 4
                                        ' gives a TotAllocatedQty of 16.5.
                                        dblTotAlloc = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("AllocatedQty") + DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("AvlQty")
                                        If Val(iRoundOffVal) > 0 Then
                                            NewRow("TotAllocatedQty") = Math.Round(dblTotAlloc, iRoundOffVal)
                                        Else
                                            NewRow("TotAllocatedQty") = dblTotAlloc

                                        End If

                                        NewRow("AllocatedQty") = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("AvlQty")
                                        NewRow("NewPharmaGrpID") = "NULL"
                                        NewRow("ItemRoundOffValue") = iRoundOffVal
                                        NewRow("IsMain") = "NULL"
                                        NewRow("IngredientState") = "NULL"

                                        NewRow("DocumentNumber") = .Item("DocumentNumber")
                                        NewRow("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                        NewRow("ProductName") = .Item("ProductName")
                                        NewRow("ProductCode") = .Item("ProductCode")
                                        NewRow("ProductOldCode") = .Item("ProductOldCode")
                                        NewRow("ItemCode") = .Item("ItemCode")
                                        NewRow("ItemOldCode") = .Item("ItemOldCode")
                                        NewRow("ItemName") = .Item("ItemName")
                                        NewRow("ItemType") = .Item("ItemType")
                                        NewRow("UnitName") = .Item("UnitName")
                                        NewRow("PharmaGroup") = .Item("PharmaGrp")
                                        NewRow("ARNumber") = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("ARNumber")
                                    End With

                                    DsDetails.Tables("BMRAllocation").Rows.Add(NewRow)

                                    If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                                        DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductArID ='" & DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("ProductArID") & "'"

                                        If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                            ' The lot's AllocQty rises by its whole AvlQty,
                                            ' because everything available on it is now taken.
                                            dblAllocatedQty = DsDetails.Tables("ProductAr").DefaultView.Item(0).Item("AllocQty") + DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("AvlQty")

                                            If Val(iRoundOffVal > 0) <> 0 Then
                                                dblTotAlloc = Math.Round(dblAllocatedQty, iRoundOffVal)
                                            Else
                                                dblTotAlloc = dblAllocatedQty

                                            End If

                                            DsDetails.Tables("ProductAr").DefaultView.Item(0).Item("AllocQty") = dblTotAlloc
                                        End If
                                    End If

                                    ' The allocated amount is subtracted here. For example,
                                    ' dBalQty 10 with AvlQty 4 leaves 6 for the next lot or
                                    ' alternate.
                                    dBalQty = dBalQty - (DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("AvlQty"))
                                    For iRow = DsDetails.Tables("BMRAllocation").Rows.Count - 1 To DsDetails.Tables("BMRAllocation").Rows.Count - 1
                                        ' No Shortage filter is set in this branch, and the row
                                        ' count is not checked. The update goes to the first row
                                        ' of the Shortage view under whatever RowFilter is already
                                        ' in place.
                                        If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                            DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("AllocatedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(iRow).Item("AllocatedQty"))
                                            DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty") = Val(DsDetails.Tables("Shortage").DefaultView(0).Item("ApprovedQty")) + Val(DsDetails.Tables("BMRAllocation").Rows(iRow).Item("ApprovedQty"))
                                        End If
                                    Next
                                End If
                            Else

                                ' A lot that fails the expiry check is not allocated. One log row
                                ' records both dates as day/month/year text, and the loop goes on
                                ' to the next lot.
                                Tmprow1 = DsDetails.Tables("BMRAllocationLog").NewRow
                                Tmprow1("ProductID") = DsDetails.Tables("BOM").Rows(i).Item("ProductID")
                                Tmprow1("ItemID") = DsDetails.Tables("BOM").Rows(i).Item("ItemID")
                                Tmprow1("ProductArID") = DsDetails.Tables("ProductArRev1").Rows(iArRow).Item("ProductArID")
                                Tmprow1("LogData") = "Below Expiry : Expiry date of the product is " & CDate(DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")).ToString("dd/MM/yyyy") & " and the expiry date of the item is " & DtTmpExpiryDate.ToString("dd/MM/yyyy") & ""
                                DsDetails.Tables("BMRAllocationLog").Rows.Add(Tmprow1)

                            End If

                        Next

                    End If
                    ' Once the balance is covered, the remaining lower-priority alternates are
                    ' skipped. If no alternate covers it, dBalQty keeps the unallocated remainder
                    ' for the caller.
                    If dBalQty = 0 Then Exit For
                Next
            End If
        Catch Excep As Exception
            ' The exception is held here and rethrown after the Try block.
            ErrGen = Excep
        End Try

        If Not ErrGen Is Nothing Then
            ' Only the message, the class name and the name of the failing method are passed to
            ' the caller; the original exception is not attached as an inner exception.
            Throw New ApplicationException(ErrGen.Message & vbNewLine & TypeName(Me) & ":" & ErrGen.TargetSite.Name)
        End If
        ErrGen = Nothing
    End Sub
End Class
