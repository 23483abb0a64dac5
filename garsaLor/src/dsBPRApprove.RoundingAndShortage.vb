' Rounds quantities and builds a "Shortage" table in DsDetails that mirrors the "Bom" table row by
' row. GetShortage must run before GetShortageRow, because GetShortageRow looks up the "Shortage"
' table by name. Each call to GetShortageRow(i) copies identifying fields and the rounded required
' quantity from Bom row i, with allocation, approval and shortage all starting at zero. Both subs
' rethrow any error as an ApplicationException carrying the page's type name and the method name.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Partial Public Class dsBPRApprove
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Math.Round uses banker's rounding by default. For example, RoundOff(2.34567, 2) gives 2.35,
    ''' while an iRoundOff of 0 or below falls back to 3 digits and gives 2.346.
    ''' </summary>
    Private Function RoundOff(ByVal dblVal As Double, ByVal iRoundOff As Int32) As Double
        If iRoundOff > 0 Then
            dblVal = Math.Round(dblVal, iRoundOff)
        Else
            dblVal = Math.Round(dblVal, 3)
        End If
        Return dblVal
    End Function
    Private Sub GetShortage()
        Dim objTable As New DataTable
        Dim objException As Exception = Nothing
        Try
            ' The table is built only when it is absent, so repeated calls keep the existing table
            ' and its rows.
            If IsNothing(DsDetails.Tables("Shortage")) = True Then
                With objTable
                    ' Every column is typed String, so numeric values such as Quantity are stored
                    ' as text.
                    .Columns.Add("ItemName", Type.GetType("System.String"))
                    .Columns.Add("ProductionOrderID", Type.GetType("System.String"))
                    .Columns.Add("ItemType", Type.GetType("System.String"))
                    .Columns.Add("ItemOldCode", Type.GetType("System.String"))
                    .Columns.Add("ItemCode", Type.GetType("System.String"))
                    .Columns.Add("UnitName", Type.GetType("System.String"))
                    .Columns.Add("Quantity", Type.GetType("System.String"))
                    .Columns.Add("AllocatedQty", Type.GetType("System.String"))
                    .Columns.Add("Shortage", Type.GetType("System.String"))
                    .Columns.Add("ApprovedQty", Type.GetType("System.String"))
                    .Columns.Add("PlantID", Type.GetType("System.String"))
                    .Columns.Add("ItemID", Type.GetType("System.String"))
                    .Columns.Add("StandardID", Type.GetType("System.String"))
                    .Columns.Add("PharmaGrp", Type.GetType("System.String"))
                End With
                objTable.TableName = "Shortage"
                DsDetails.Tables.Add(objTable)
            End If
        Catch ex As Exception
            objException = ex
        End Try
        If Not objException Is Nothing Then
            ' TargetSite.Name is the method where the exception was raised, which can be a
            ' framework method rather than this sub.
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Sub
    Private Sub GetShortageRow(ByVal i As Integer)
        Dim dr As DataRow
        Dim objException As Exception = Nothing
        Try
            dr = DsDetails.Tables("Shortage").NewRow
            dr("ItemType") = DsDetails.Tables("Bom").Rows(i)("ItemType")
            dr("ItemCode") = DsDetails.Tables("Bom").Rows(i)("ItemCode")
            dr("ItemOldCode") = DsDetails.Tables("Bom").Rows(i)("ItemOldCode")
            dr("ProductionOrderID") = DsDetails.Tables("Bom").Rows(i)("ProductionOrderID")
            dr("ItemName") = DsDetails.Tables("Bom").Rows(i)("ItemName")
            dr("UnitName") = DsDetails.Tables("Bom").Rows(i)("UnitName")
            ' ReqQty is rounded straight to iRoundOffVal digits, without RoundOff's 3-digit
            ' fallback.
            dr("Quantity") = Math.Round(DsDetails.Tables("Bom").Rows(i)("ReqQty"), iRoundOffVal)
            dr("PlantID") = DsDetails.Tables("Bom").Rows(i)("PlantID")
            ' These start at zero and are stored as "0" in their string columns.
            dr("AllocatedQty") = 0
            dr("ApprovedQty") = 0
            dr("Shortage") = 0
            dr("ItemID") = DsDetails.Tables("Bom").Rows(i)("ItemID")
            dr("StandardID") = DsDetails.Tables("Bom").Rows(i)("StandardID")
            dr("PharmaGrp") = DsDetails.Tables("Bom").Rows(i)("PharmaGrp")
            DsDetails.Tables("Shortage").Rows.Add(dr)
        Catch ex As Exception
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Sub
End Class
