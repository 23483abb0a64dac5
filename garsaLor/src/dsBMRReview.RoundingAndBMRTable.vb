' Reads a product's approved assay value as a potency, rounds numbers either upward or to the
' nearest value at a chosen number of decimals, and prepares three empty tables in the DsDetails
' dataset. NewPOtency runs on the caller's connection and transaction, so it sees any uncommitted
' changes made in that transaction. BMRTable only adds a table when DsDetails has none of that
' name. Each method catches any exception and rethrows an ApplicationException holding the
' original message, the type name and the name of the method where the error arose.
Imports System.Data.SqlClient

Partial Public Class dsBMRReview
    ''' <summary>
    ''' Joins ProductArQCParameterValue to Parameter, keeping only the 'ASSAY' parameter for the
    ''' given ProductArID, and returns its ApprvdValue as a Double. Exactly one matching row is
    ''' required. A Nothing ID is sent as an empty string.
    ''' </summary>
    Private Function NewPOtency(ByVal StrPRoductarID As String, ByVal ObjConn As SqlConnection, ByVal sqlTran As SqlTransaction) As Double
        Dim StrSelect As String
        Dim ObjSqlCmdSelect As New SqlCommand
        Dim ObjSqlDaSelect As New SqlDataAdapter
        Dim DsSelect As New DataSet
        Dim ObjException As Exception = Nothing
        Dim dblPotency As Double
        Try
            StrSelect = ""
            StrSelect = "Select Cast(ProductArQCParameterValue.ProductArQCParameterValueID as Varchar(50)) as ProductArQCParameterValueID,"
            StrSelect = StrSelect + "Cast(ProductArQCParameterValue.ProductArID as varchar(50)) as ProductArID,Cast(ProductArQCParameterValue.ProductQCParameterID as Varchar(50)) as ParameterID,"
            StrSelect = StrSelect + "ProductArQCParameterValue.ApprvdValue as param_value, Parameter.Code param_code, Parameter.Name as param_name "
            StrSelect = StrSelect + "FROM ProductArQCParameterValue INNER JOIN Parameter ON ProductArQCParameterValue.ProductQCParameterID = Parameter.ParameterID "
            StrSelect = StrSelect + "WHERE (ProductArID = @ProductArID) and Parameter.name='ASSAY'"
            With ObjSqlCmdSelect
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Parameters.AddWithValue("@ProductArID", If(StrPRoductarID, String.Empty))
                .Connection = ObjConn
                .Transaction = sqlTran
            End With
            ' When ObjConn is Nothing, no fill happens and DsSelect has no "QCParameter" table.
            ' Reading its Rows then raises a NullReferenceException, which is wrapped below like
            ' any other error.
            If IsNothing(ObjConn) = False Then
                ObjSqlDaSelect.SelectCommand = ObjSqlCmdSelect
                ObjSqlDaSelect.Fill(DsSelect, "QCParameter")
            End If
            ' No row and more than one row each raise their own ApplicationException. The Catch
            ' below wraps it again, so callers see the original message followed by the location.
            If DsSelect.Tables("QCParameter").Rows.Count > 0 Then
                If DsSelect.Tables("QCParameter").Rows.Count = 1 Then
                    ' A DBNull or non-numeric ApprvdValue makes CDbl throw an
                    ' InvalidCastException, which is wrapped the same way.
                    dblPotency = CDbl(DsSelect.Tables("QCParameter").Rows(0).Item("param_value"))
                Else
                    Throw New ApplicationException("Please check the QC Parameter for Active(more than 1)!!!!")
                End If

            Else
                Throw New ApplicationException("Please check the QC Parameter for Active(0)!!!!")
            End If
        Catch ex As Exception
            ObjException = ex
        End Try
        ' Only the message of the original exception is copied into the new one; it is not
        ' attached as the inner exception, so its stack trace is lost.
        If Not ObjException Is Nothing Then
            Throw New ApplicationException(ObjException.Message + vbCrLf + _
            TypeName(Me) + ":" + ObjException.TargetSite.Name)
        End If
        ObjException = Nothing
        Return dblPotency
    End Function
    ''' <summary>
    ''' Rounds toward positive infinity at iRoundOff decimals, using 3 decimals when iRoundOff is
    ''' zero or negative. The loop builds i as 10 to the power iRoundOff, e.g. 2.3412 with 2 gives
    ''' 234.12, then 235, then 2.35; -2.3412 gives -2.34. The multiplication is done in Decimal, so
    ''' values outside Decimal range fail in CDec, and iRoundOff above 9 overflows i.
    ''' </summary>
    Private Function UpperRoundOff(ByVal dblVal As Double _
    , ByVal iRoundOff As Integer) As Double
        Dim i As Integer = 1
        If iRoundOff > 0 Then
            For j As Integer = 1 To iRoundOff
                i = i * 10
            Next
            dblVal = CDbl(Math.Ceiling(CDec(dblVal) * i) / i)
            i = 1
        Else
            dblVal = CDbl(Math.Ceiling(CDec(dblVal) * 1000) / 1000)
        End If
        Return dblVal
    End Function
    ''' <summary>
    ''' Double Math.Round rounds midpoints to even by default, e.g. 0.125 with 2 gives 0.12, not
    ''' 0.13. Zero or negative iRoundOff means 3 decimals, and more than 15 digits makes Math.Round
    ''' throw.
    ''' </summary>
    Private Function RoundOff(ByVal dblVal As Double _
    , ByVal iRoundOff As Integer) As Double
        If iRoundOff > 0 Then
            dblVal = Math.Round(dblVal, iRoundOff)
        Else
            dblVal = Math.Round(dblVal, 3)
        End If
        Return dblVal
    End Function
    ''' <summary>
    ''' Defines the BMRAllocation, BMRAllocationLog and OutPut schemas. Each is added to DsDetails
    ''' only when absent, so calling this again keeps the existing tables and their rows, and the
    ''' newly built table is dropped.
    ''' </summary>
    Private Sub BMRTable()
        Dim dtbBMRAllocation As New DataTable
        Dim ObjException As Exception = Nothing
        Try
            With dtbBMRAllocation
                .Columns.Add("PlantID", Type.GetType("System.String"))
                .Columns.Add("NewID", Type.GetType("System.String"))
                .Columns.Add("ProductionOrderID", Type.GetType("System.String"))
                .Columns.Add("ProductID", Type.GetType("System.String"))
                .Columns.Add("ProductBatchSize", Type.GetType("System.String"))
                ' Only ProductExpiryDate (DateTime), ApprovedQty and AllocatedQty (Double) are
                ' typed columns. Quantities such as ReqQty and TotAllocatedQty are stored as
                ' strings and need conversion before arithmetic.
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
                .Columns.Add("ApprovedQty", Type.GetType("System.Double"))
                .Columns.Add("TotAllocatedQty", Type.GetType("System.String"))
                .Columns.Add("AllocatedQty", Type.GetType("System.Double"))
                .Columns.Add("NewPharmaGrpID", Type.GetType("System.String"))
                .Columns.Add("ItemRoundOffValue", Type.GetType("System.String"))
                .Columns.Add("IsMain", Type.GetType("System.String"))
                .Columns.Add("IngredientState", Type.GetType("System.String"))
                .Columns.Add("DocumentNumber", Type.GetType("System.String"))
                .Columns.Add("DocumentDate", Type.GetType("System.String"))
                .Columns.Add("ProductCode", Type.GetType("System.String"))
                .Columns.Add("ProductOldCode", Type.GetType("System.String"))
                .Columns.Add("ProductName", Type.GetType("System.String"))
                .Columns.Add("ItemCode", Type.GetType("System.String"))
                .Columns.Add("ItemOldCode", Type.GetType("System.String"))
                .Columns.Add("ItemName", Type.GetType("System.String"))
                .Columns.Add("ItemType", Type.GetType("System.String"))
                .Columns.Add("UnitName", Type.GetType("System.String"))
                .Columns.Add("ArNumber", Type.GetType("System.String"))
                .Columns.Add("PharmaGroup", Type.GetType("System.String"))
                .Columns.Add("StageName", Type.GetType("System.String"))
            End With

            dtbBMRAllocation.TableName = "BMRAllocation"
            ' The empty Then branch keeps an existing BMRAllocation table as it is, even if its
            ' columns differ from this schema.
            If DsDetails.Tables.Contains("BMRAllocation") = True Then
            Else
                DsDetails.Tables.Add(dtbBMRAllocation)
            End If

            ' One row per product, item and AR, with LogData as free text.
            Dim dtbBMRAllocationLog As New DataTable
            With dtbBMRAllocationLog
                .Columns.Add("ProductID", Type.GetType("System.String"))
                .Columns.Add("ProductName", Type.GetType("System.String"))
                .Columns.Add("ProductCode", Type.GetType("System.String"))
                .Columns.Add("ProductOldCode", Type.GetType("System.String"))
                .Columns.Add("ItemID", Type.GetType("System.String"))
                .Columns.Add("ItemCode", Type.GetType("System.String"))
                .Columns.Add("ItemOldCode", Type.GetType("System.String"))
                .Columns.Add("ItemName", Type.GetType("System.String"))
                .Columns.Add("ItemType", Type.GetType("System.String"))
                .Columns.Add("ArNumber", Type.GetType("System.String"))
                .Columns.Add("ProductArID", Type.GetType("System.String"))
                .Columns.Add("LogData", Type.GetType("System.String"))
            End With
            dtbBMRAllocationLog.TableName = "BMRAllocationLog"
            If DsDetails.Tables.Contains("BMRAllocationLog") = True Then
            Else
                DsDetails.Tables.Add(dtbBMRAllocationLog)
            End If

            ' Holds an output quantity and a BOM-variant flag per production order, all as
            ' strings.
            Dim dtbOutPut As New DataTable
            With dtbOutPut
                .Columns.Add("ProductionOrderID", Type.GetType("System.String"))
                .Columns.Add("IsBomVariant", Type.GetType("System.String"))
                .Columns.Add("OutputQty", Type.GetType("System.String"))
            End With

            dtbOutPut.TableName = "OutPut"
            If DsDetails.Tables.Contains("OutPut") = True Then
            Else
                DsDetails.Tables.Add(dtbOutPut)
            End If
        Catch ex As Exception
            ObjException = ex
        End Try
        ' Same wrapping as in NewPOtency. Errors here come mostly from adding a table to
        ' DsDetails, such as when DsDetails is Nothing.
        If Not ObjException Is Nothing Then
            Throw New ApplicationException(ObjException.Message + vbCrLf + _
            TypeName(Me) + ":" + ObjException.TargetSite.Name)
        End If
        ObjException = Nothing
    End Sub
End Class
