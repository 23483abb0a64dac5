' Processes each bill-of-materials row in the shared DsDetails data set. It rounds the row's
' required quantity, then adds that quantity to a matching shortage row or lets GetShortageRow
' create one. It then issues stock through OnlyIssueTo and GeneralIssue, using the caller's
' connection and transaction. The quantity passes between these calls in the class-level dBalQty
' field, and the rounding places in iRoundOffVal. When no tag is given and dBalQty is still
' positive after the general issue, BMRTable makes sure the allocation tables exist and the
' balance is recorded as one BMRAllocation row per production order, product, item and optional
' standard.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Runtime.InteropServices
Partial Public Class dsBPRApprove


#Region "Constant Variables"
    Private Const StoreID As String = "{505B61F8-CB24-4528-8DA1-8C12BEE2DD8E}"
#End Region

#Region "BMR Allocation"
    ''' <summary>
    ''' Tag chooses the path: a non-blank tag only issues stock, while a blank one also records any
    ''' remaining balance as an allocation row. ObjConn and sqlTran are passed unchanged to every
    ''' helper that takes them, so all their work joins the caller's transaction; this method
    ''' neither commits nor rolls back.
    ''' </summary>
    Private Sub BMRAllocation(ByVal Tag As String, ByVal StrLocID As String, ByVal ObjConn As SqlClient.SqlConnection, ByVal sqlTran As SqlClient.SqlTransaction)
        Dim objsqlCmd As New SqlClient.SqlCommand
        Dim objsqlAdapt As New SqlClient.SqlDataAdapter
        Dim dsTempStock As New DataSet
        Dim dsAllocation As New DataSet
        Dim dRow, dNewRow As DataRow
        Dim ex As Exception = Nothing
        Dim ir As Integer
        Dim StrProductionOrderID As String
        Dim StrProductID As String
        Dim StrItemID As String
        Dim bNewShortage As Boolean

        Try
            ' "Bom" and "BOM" reach the same table because DataSet table lookups fall back to a
            ' case-insensitive match. An empty BOM table skips the loop entirely, and a missing
            ' one raises an error that is rethrown below.
            If DsDetails.Tables("Bom").Rows.Count > 0 Then
                For ir = 0 To DsDetails.Tables("Bom").Rows.Count - 1
                    ' A per-item ItemRoundOffValue overrides the class-level RoundOffValue, so
                    ' items in one BOM can be rounded to different numbers of decimals.
                    If Not IsDBNull(DsDetails.Tables("BOM").Rows(ir).Item("ItemRoundOffValue")) Then
                        iRoundOffVal = CInt(DsDetails.Tables("BOM").Rows(ir).Item("ItemRoundOffValue"))
                    Else
                        iRoundOffVal = CInt(RoundOffValue)
                    End If
                    ' Example: ReqQty 12.3456 with ItemRoundOffValue 2 gives dBalQty 12.35.
                    ' Math.Round accepts only 0 to 15 digits, so a round-off value outside that
                    ' range raises an error that aborts the whole loop through the catch below.
                    dBalQty = Math.Round(DsDetails.Tables("Bom").Rows(ir)("ReqQty"), iRoundOffVal)

                    If DsDetails.Tables("BOM").Rows.Count > 0 Then
                        ' GetShortage runs once for every BOM row, before the filter, so the
                        ' Shortage table is looked up again on each iteration.
                        Call GetShortage()
                        If Not IsNothing(DsDetails.Tables("Shortage")) Then

                            If Not IsDBNull(DsDetails.Tables("BOM").Rows(ir)("StandardID")) Then
                                ' With a StandardID the match needs both item and standard;
                                ' without one only the item is matched, so a shortage row for that
                                ' item under any standard absorbs the quantity. The filter stays
                                ' set on the shared table's DefaultView after this method ends.
                                DsDetails.Tables("Shortage").DefaultView.RowFilter = "ItemID='" & DsDetails.Tables("BOM").Rows(ir)("ItemID") & "' And StandardID='" & DsDetails.Tables("BOM").Rows(ir)("StandardID") & "'"
                            Else
                                DsDetails.Tables("Shortage").DefaultView.RowFilter = "ItemID='" & DsDetails.Tables("BOM").Rows(ir)("ItemID") & "'"
                            End If
                            If DsDetails.Tables("Shortage").DefaultView.Count > 0 Then
                                ' Only the first matching shortage row grows, and no new row is
                                ' made: for example Quantity 5 plus dBalQty 12.35 becomes 17.35.
                                DsDetails.Tables("Shortage").DefaultView.Item(0)("Quantity") = DsDetails.Tables("Shortage").DefaultView.Item(0)("Quantity") + dBalQty
                            Else
                                Call GetShortageRow(ir)
                            End If
                        Else
                            Call GetShortageRow(ir)
                        End If
                    End If

                    ' These two calls run for every BOM row whatever the tag is, always before any
                    ' general issue, and OnlyIssueTo gets the same row index ir as the rest of the
                    ' iteration.
                    Call GetRoundOffvalue(ObjConn, sqlTran)
                    bNewShortage = False
                    Call OnlyIssueTo(StrLocID, ObjConn, ir, sqlTran)
                    '---------Allocation from Stock-----------
                    If Not Trim(Tag) = "" Then
                        ' With a non-blank tag a positive balance is issued and the iteration ends
                        ' there; nothing is written to BMRAllocation on this path. A zero or
                        ' negative balance skips the issue.
                        If dBalQty > 0 Then
                            ' The shared StrLot field is set to CLOSE just before each
                            ' GeneralIssue call, which receives an empty first argument together
                            ' with the tag and the current row index.
                            StrLot = "CLOSE"
                            Call GeneralIssue("", ObjConn, StrLocID, Tag, ir, sqlTran)

                        End If
                    Else
                        If dBalQty > 0 Then
                            StrLot = "CLOSE"
                            Call GeneralIssue("", ObjConn, StrLocID, Tag, ir, sqlTran)

                            ' BMRTable runs on every qualifying row but adds its tables only the
                            ' first time, so allocation rows added in earlier iterations are kept.
                            Call BMRTable()
                            ' dBalQty is a class-level field, so it is tested again after
                            ' GeneralIssue; an allocation row is added only if the value it then
                            ' holds is positive.
                            If dBalQty > 0 Then
                                If Not IsNothing(DsDetails.Tables("BMRAllocation")) Then
                                    If DsDetails.Tables("BMRAllocation").Rows.Count > 0 Then
                                        If Not IsDBNull(DsDetails.Tables("BOM").Rows(ir)("StandardID")) Then
                                            ' At most one allocation row is kept per production
                                            ' order, product, item and standard. When a match
                                            ' exists nothing is added and its AllocatedQty stays
                                            ' as it was, so a later BOM row with the same key does
                                            ' not add its balance. Without a StandardID the
                                            ' standard is left out of the filter, and any row for
                                            ' that item blocks a new one.
                                            DsDetails.Tables("BMRAllocation").DefaultView.RowFilter = "ProductionOrderID='" & DsDetails.Tables("BOM").Rows(ir)("ProductionOrderID") & "' And" & _
                                                                                                     " ProductID='" & DsDetails.Tables("BOM").Rows(ir)("ProductID") & "' And" & _
                                                                                                     " ItemID='" & DsDetails.Tables("BOM").Rows(ir)("ItemID") & "' And " & _
                                                                                                     " StandardID='" & DsDetails.Tables("BOM").Rows(ir)("StandardID") & "'"
                                        Else
                                            DsDetails.Tables("BMRAllocation").DefaultView.RowFilter = "ProductionOrderID='" & DsDetails.Tables("BOM").Rows(ir)("ProductionOrderID") & "' And" & _
                                                                                                     " ProductID='" & DsDetails.Tables("BOM").Rows(ir)("ProductID") & "' And" & _
                                                                                                     " ItemID='" & DsDetails.Tables("BOM").Rows(ir)("ItemID") & "'"
                                        End If
                                        If DsDetails.Tables("BMRAllocation").DefaultView.Count = 0 Then
                                            ' Identifying fields are copied from the BOM row,
                                            ' while the store, AR and grouping fields start as
                                            ' empty strings and the approved and total allocated
                                            ' quantities start at 0. AllocatedQty takes the
                                            ' remaining dBalQty. Names such as BOMStageID and
                                            ' ARNumber reach the BomStageID and ArNumber columns
                                            ' because column lookups ignore case.
                                            dNewRow = DsDetails.Tables("BMRAllocation").NewRow
                                            With DsDetails.Tables("BOM").Rows(ir)
                                                dNewRow("PlantID") = .Item("PlantID")
                                                dNewRow("ProductionOrderID") = .Item("ProductionOrderID")
                                                dNewRow("ProductID") = .Item("ProductID")
                                                dNewRow("ProductBatchSize") = .Item("ProductBatchSize")
                                                dNewRow("ProductExpiryDate") = .Item("ProductExpiryDate")
                                                dNewRow("BOMID") = .Item("BOMID")
                                                dNewRow("BOMStageID") = .Item("BOMStageID")
                                                dNewRow("StoreID") = ""
                                                dNewRow("StageOrder") = .Item("StageOrder")
                                                dNewRow("MovementType") = .Item("MovementType")
                                                dNewRow("ItemID") = .Item("ItemID")

                                                ' StandardID is left as DBNull when the BOM row has
                                                ' none, which matches the filter above that leaves
                                                ' the standard out in that case.
                                                If Not IsDBNull(.Item("StandardID")) Then
                                                    dNewRow("StandardID") = .Item("StandardID")
                                                End If

                                                dNewRow("ExplosionOrder") = .Item("ExplosionOrder")
                                                dNewRow("ProductArID") = ""
                                                dNewRow("ApprovedQty") = 0
                                                dNewRow("TotAllocatedQty") = 0
                                                dNewRow("AllocatedQty") = dBalQty
                                                dNewRow("NewPharmaGrpID") = ""
                                                dNewRow("ItemRoundOffValue") = iRoundOffVal
                                                dNewRow("IsMain") = ""
                                                dNewRow("IngredientState") = ""

                                                dNewRow("DocumentNumber") = .Item("DocumentNumber")
                                                ' The date is stored as day/month/four-digit-year
                                                ' text because the column is typed String; CDate
                                                ' reads the source value with the current culture,
                                                ' so a value it cannot parse raises an error caught
                                                ' below.
                                                dNewRow("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                                dNewRow("ProductCode") = .Item("ProductCode")
                                                dNewRow("ProductOldCode") = .Item("ProductOldCode")
                                                dNewRow("ProductName") = .Item("ProductName")
                                                dNewRow("ItemType") = .Item("ItemType")
                                                dNewRow("ItemOldCode") = .Item("ItemOldCode")
                                                dNewRow("ItemCode") = .Item("ItemCode")
                                                dNewRow("ItemName") = .Item("ItemName")
                                                dNewRow("UnitName") = .Item("UnitName")
                                                dNewRow("PharmaGroup") = .Item("PharmaGrp")

                                                dNewRow("ARNumber") = ""
                                            End With

                                            DsDetails.Tables("BMRAllocation").Rows.Add(dNewRow)
                                        End If

                                    Else
                                        ' When the allocation table has no rows there is nothing
                                        ' to match against, so a row is built the same way and
                                        ' added directly.
                                        dNewRow = DsDetails.Tables("BMRAllocation").NewRow
                                        With DsDetails.Tables("BOM").Rows(ir)
                                            dNewRow("PlantID") = .Item("PlantID")
                                            dNewRow("ProductionOrderID") = .Item("ProductionOrderID")
                                            dNewRow("ProductID") = .Item("ProductID")
                                            dNewRow("ProductBatchSize") = .Item("ProductBatchSize")
                                            dNewRow("ProductExpiryDate") = .Item("ProductExpiryDate")
                                            dNewRow("BOMID") = .Item("BOMID")
                                            dNewRow("BOMStageID") = .Item("BOMStageID")
                                            dNewRow("StoreID") = ""
                                            dNewRow("StageOrder") = .Item("StageOrder")
                                            dNewRow("MovementType") = .Item("MovementType")
                                            dNewRow("ItemID") = .Item("ItemID")

                                            If Not IsDBNull(.Item("StandardID")) Then
                                                dNewRow("StandardID") = .Item("StandardID")
                                            End If

                                            dNewRow("ExplosionOrder") = .Item("ExplosionOrder")
                                            dNewRow("ProductArID") = ""
                                            dNewRow("ApprovedQty") = 0
                                            dNewRow("TotAllocatedQty") = 0
                                            dNewRow("AllocatedQty") = dBalQty
                                            dNewRow("NewPharmaGrpID") = ""
                                            dNewRow("ItemRoundOffValue") = iRoundOffVal
                                            dNewRow("IsMain") = ""
                                            dNewRow("IngredientState") = ""

                                            dNewRow("DocumentNumber") = .Item("DocumentNumber")
                                            dNewRow("DocumentDate") = CDate(.Item("DocumentDate")).ToString("dd/MM/yyyy")
                                            dNewRow("ProductName") = .Item("ProductName")
                                            dNewRow("ProductCode") = .Item("ProductCode")
                                            dNewRow("ProductOldCode") = .Item("ProductOldCode")
                                            dNewRow("ItemType") = .Item("ItemType")
                                            dNewRow("ItemCode") = .Item("ItemCode")
                                            dNewRow("ItemOldCode") = .Item("ItemOldCode")
                                            dNewRow("ItemName") = .Item("ItemName")
                                            dNewRow("UnitName") = .Item("UnitName")
                                            dNewRow("PharmaGroup") = .Item("PharmaGrp")

                                            dNewRow("ARNumber") = ""
                                        End With

                                        DsDetails.Tables("BMRAllocation").Rows.Add(dNewRow)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Catch exp As Exception
            ' The error is held and rethrown after the Try block, so callers see a single
            ' exception type from this method.
            ex = exp
        End Try
        If Not ex Is Nothing Then
            ' Only the message is carried over, with the class name and the name of the method
            ' where the error arose appended after a line break.
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Sub

    ''' <summary>
    ''' Defines the column layouts of the BMRAllocation and BMRAllocationLog tables. Each table is
    ''' added to DsDetails only if no table of that name exists, so the first call fixes both
    ''' schemas, and later calls discard the table they built and leave the existing tables and rows
    ''' alone.
    ''' </summary>
    Private Sub BMRTable()
        Dim dtBMRAllocation As New DataTable
        Dim dtbMRAllocationLog As DataTable
        Dim ex As Exception = Nothing

        Try
            With dtBMRAllocation
                .Columns.Add("PlantID", Type.GetType("System.String"))
                .Columns.Add("NewID", Type.GetType("System.String"))
                .Columns.Add("ProductionOrderID", Type.GetType("System.String"))
                .Columns.Add("ProductID", Type.GetType("System.String"))
                .Columns.Add("ProductBatchSize", Type.GetType("System.String"))
                .Columns.Add("ProductExpiryDate", Type.GetType("System.DateTime"))
                .Columns.Add("BOMID", Type.GetType("System.String"))
                .Columns.Add("BomStageID", Type.GetType("System.String"))
                .Columns.Add("StoreID", Type.GetType("System.String"))
                .Columns.Add("StageOrder", Type.GetType("System.String"))
                .Columns.Add("MovementType", Type.GetType("System.String"))
                .Columns.Add("ItemID", Type.GetType("System.String"))
                .Columns.Add("ReqQty", Type.GetType("System.String"))
                .Columns.Add("StandardID", Type.GetType("System.String"))
                .Columns.Add("ExplosionOrder", Type.GetType("System.String"))
                .Columns.Add("ProductArID", Type.GetType("System.String"))
                .Columns.Add("ApprovedQty", Type.GetType("System.String"))
                .Columns.Add("TotAllocatedQty", Type.GetType("System.String"))
                ' AllocatedQty and LandedRate are the only Double columns here. Other quantities
                ' such as ReqQty, ApprovedQty and TotAllocatedQty are typed String, so numbers
                ' assigned to them are stored as text; for example 0 becomes "0".
                .Columns.Add("AllocatedQty", Type.GetType("System.Double"))
                .Columns.Add("NewPharmaGrpID", Type.GetType("System.String"))
                .Columns.Add("ItemRoundOffValue", Type.GetType("System.String"))
                .Columns.Add("IsMain", Type.GetType("System.String"))
                .Columns.Add("IngredientState", Type.GetType("System.String"))

                .Columns.Add("DocumentID", Type.GetType("System.String"))
                .Columns.Add("DocumentNumber", Type.GetType("System.String"))
                .Columns.Add("DocumentDate", Type.GetType("System.String"))
                .Columns.Add("ProductCode", Type.GetType("System.String"))
                .Columns.Add("ProductOldCode", Type.GetType("System.String"))
                .Columns.Add("ProductName", Type.GetType("System.String"))
                .Columns.Add("ItemType", Type.GetType("System.String"))
                .Columns.Add("ItemCode", Type.GetType("System.String"))
                .Columns.Add("ItemOldCode", Type.GetType("System.String"))
                .Columns.Add("ItemName", Type.GetType("System.String"))
                .Columns.Add("UnitName", Type.GetType("System.String"))
                .Columns.Add("ArNumber", Type.GetType("System.String"))
                .Columns.Add("PharmaGroup", Type.GetType("System.String"))
                .Columns.Add("StageName", Type.GetType("System.String"))
                .Columns.Add("StoreName", Type.GetType("System.String"))
                .Columns.Add("LandedRate", Type.GetType("System.Double"))
                .Columns.Add("ProductPackID", Type.GetType("System.String"))
                .Columns.Add("BatchQty", Type.GetType("System.String"))
                .Columns.Add("BatchNo", Type.GetType("System.String"))
                .Columns.Add("WorkOrderNo", Type.GetType("System.String"))
            End With
            dtBMRAllocation.TableName = "BMRAllocation"
            ' The empty Then branch is what preserves an existing table: the freshly built one is
            ' simply dropped, and any rows already added stay in place.
            If DsDetails.Tables.Contains("BMRAllocation") Then
            Else
                DsDetails.Tables.Add(dtBMRAllocation)
            End If

            '------------BMRAllocation Log-------------
            dtbMRAllocationLog = New DataTable
            ' The log table holds product, item and AR identifiers plus a free-text LogData
            ' column. Nothing in this method adds rows to it; the method only ensures the table
            ' exists.
            With dtbMRAllocationLog
                .Columns.Add("ProductID", Type.GetType("System.String"))
                .Columns.Add("ProductCode", Type.GetType("System.String"))
                .Columns.Add("ProductOldCode", Type.GetType("System.String"))
                .Columns.Add("ProductName", Type.GetType("System.String"))

                .Columns.Add("ItemID", Type.GetType("System.String"))
                .Columns.Add("ItemType", Type.GetType("System.String"))
                .Columns.Add("ItemCode", Type.GetType("System.String"))
                .Columns.Add("ItemoldCode", Type.GetType("System.String"))
                .Columns.Add("ItemName", Type.GetType("System.String"))


                .Columns.Add("ArNumber", Type.GetType("System.String"))
                .Columns.Add("ProductArID", Type.GetType("System.String"))
                .Columns.Add("LogData", Type.GetType("System.String"))
            End With
            dtbMRAllocationLog.TableName = "BMRAllocationLog"
            If DsDetails.Tables.Contains("BMRAllocationLog") Then
            Else
                DsDetails.Tables.Add(dtbMRAllocationLog)
            End If
        Catch exp As Exception
            ex = exp
        End Try
        ' This uses the same rethrow pattern as BMRAllocation, so a failure while building either
        ' schema reaches the caller as an ApplicationException naming this class.
        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Sub

#End Region

End Class
