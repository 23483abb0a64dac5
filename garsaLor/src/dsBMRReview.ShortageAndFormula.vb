' Builds the BMR review's shortage list and works out formula-driven factors from a product AR's
' QC values, all inside the shared DsDetails DataSet. GetShortage must create the Shortage table
' before GetShortageRow copies a row of the Bom table into it. FormulaCalculation and
' FormulaCalculation_IBIS read QC parameter values for an AR from the database: the first
' substitutes them into a BOM formula text and logs the first missing one to BMRAllocationLog, the
' second turns assay and LOD values into one multiplier. Every method wraps a caught error in an
' ApplicationException carrying the message, class name and failing method name.
Imports System.Data.SqlClient

Partial Public Class dsBMRReview

    ''' <summary>
    ''' Creates the Shortage table schema in DsDetails only when no table of that name exists, so
    ''' calling it again keeps any rows already added. GetShortageRow relies on this having run
    ''' first.
    ''' </summary>
    Private Sub GetShortage()
        Dim dtShortage As New DataTable
        Dim ObjException As Exception = Nothing
        Try
            If IsNothing(DsDetails.Tables("Shortage")) = True Then
                With dtShortage
                    .Columns.Add("ItemCode", Type.GetType("System.String"))
                    .Columns.Add("ItemOldCode", Type.GetType("System.String"))
                    .Columns.Add("ItemName", Type.GetType("System.String"))
                    .Columns.Add("ItemType", Type.GetType("System.String"))
                    .Columns.Add("ProductionOrderID", Type.GetType("System.String"))
                    .Columns.Add("UnitName", Type.GetType("System.String"))
                    .Columns.Add("Quantity", Type.GetType("System.Double"))
                    .Columns.Add("AllocatedQty", Type.GetType("System.Double"))
                    .Columns.Add("Shortage", Type.GetType("System.Double"))
                    .Columns.Add("ApprovedQty", Type.GetType("System.Double"))
                    .Columns.Add("PlantID", Type.GetType("System.String"))
                    .Columns.Add("ItemID", Type.GetType("System.String"))
                    .Columns.Add("StandardID", Type.GetType("System.String"))
                    .Columns.Add("PharmaGrp", Type.GetType("System.String"))
                End With
                dtShortage.TableName = "Shortage"
                DsDetails.Tables.Add(dtShortage)
            End If
        Catch ex As Exception
            ObjException = ex
        End Try
        If ObjException IsNot Nothing Then
            ' TargetSite names the method where the original error was raised, so the caller sees
            ' both the message and the failing member.
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Appends one Shortage row built from row i of the Bom table; i must be a valid index there,
    ''' and the Bom row must carry every column read below.
    ''' </summary>
    Private Sub GetShortageRow(ByVal i As Integer)
        Dim ObjException As Exception = Nothing
        Dim dRow As DataRow
        Try
            dRow = DsDetails.Tables("Shortage").NewRow
            dRow("ItemCode") = DsDetails.Tables("Bom").Rows(i)("ItemCode")
            dRow("ItemOldCode") = DsDetails.Tables("Bom").Rows(i)("ItemOldCode")
            dRow("ProductionOrderID") = DsDetails.Tables("Bom").Rows(i)("ProductionOrderID")
            dRow("ItemName") = DsDetails.Tables("Bom").Rows(i)("ItemName")
            dRow("ItemType") = DsDetails.Tables("Bom").Rows(i)("ItemType")
            dRow("UnitName") = DsDetails.Tables("Bom").Rows(i)("UnitName")
            ' Quantity and Shortage both start at ReqQty rounded to iRoundOffVal decimals, with
            ' nothing yet allocated or approved. For example ReqQty 12.34567 with iRoundOffVal 3
            ' gives 12.346; Math.Round uses banker's rounding by default, so 2.5 at 0 decimals
            ' becomes 2.
            dRow("Quantity") = Math.Round(DsDetails.Tables("Bom").Rows(i)("ReqQty"), iRoundOffVal)
            dRow("PlantID") = DsDetails.Tables("Bom").Rows(i)("PlantID")
            dRow("AllocatedQty") = 0
            dRow("ApprovedQty") = 0
            dRow("Shortage") = Math.Round(DsDetails.Tables("Bom").Rows(i)("ReqQty"), iRoundOffVal)
            dRow("ItemID") = DsDetails.Tables("Bom").Rows(i)("ItemID")
            dRow("StandardID") = DsDetails.Tables("Bom").Rows(i)("StandardID")
            dRow("PharmaGrp") = DsDetails.Tables("Bom").Rows(i)("PharmaGrp")
            DsDetails.Tables("Shortage").Rows.Add(dRow)
        Catch ex As Exception
            ObjException = ex
        End Try
        If ObjException IsNot Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Takes the FormulaText of BOM row i, replaces the batch size token, then replaces each other
    ''' formula parameter name with the QC value recorded for AR StrArID. Stops at the first
    ''' parameter with no recorded value and writes a reason row to BMRAllocationLog instead.
    ''' </summary>
    Private Sub FormulaCalculation(ByVal StrArID As String, ByVal sItemID As String, ByVal StrArNo As String, ByVal dBatchSize As Double, ByVal ObjConn As SqlClient.SqlConnection, ByVal i As Integer)
        Dim SqlCmd As New SqlCommand
        Dim Da As New SqlDataAdapter
        Dim DsTemp As New DataSet
        Dim ObjException As Exception = Nothing

        ''Get formula text from BOM Table in DataSet
        Dim FormulaTemp As String
        Dim parameter As String
        Dim Value_R As String
        Dim strQuery As String
        Dim drAlLog As DataRow

        Try
            FormulaTemp = DsDetails.Tables("BOM").Rows(i)("FormulaText")
            ' VB converts dBatchSize to text with the current culture, so a batch size of 500
            ' makes "[Batch Size] * 2" read "500 * 2".
            FormulaTemp = Replace(FormulaTemp, "[Batch Size]", dBatchSize)

            ' Ids are cast to varchar so the later RowFilter can compare ParameterID as quoted
            ' text; GetOrder fixes the order in which names are substituted.
            strQuery = "Select Cast(FormulaParameter.FormulaParameterID as Varchar(50)) as FormulaParameterID,Cast(FormulaParameter.FormulaID as Varchar(50)) as FormulaID,"
            strQuery = strQuery & "Cast(FormulaParameter.ParameterID as Varchar(50)) as ParameterID,Parameter.Name as ParameterName,"
            strQuery = strQuery & "FormulaParameter.GetOrder From FormulaParameter INNER JOIN Parameter ON FormulaParameter.ParameterID=Parameter.ParameterID"
            strQuery = strQuery & " Where (FormulaParameter.FormulaID = @FormulaID) ORDER BY FormulaParameter.GetOrder"

            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = ObjConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@FormulaID", DsDetails.Tables("BOM").Rows(i)("FormulaID"))
            End With

            If IsNothing(SqlCmd.Connection) = False Then
                Da.SelectCommand = SqlCmd
                Da.Fill(DsTemp, "FormulaParameter")
            End If
            ''''''''Get QC parameter values from the ProductArQCParameterValue Table in DataSet
            strQuery = "Select Cast(ProductArQCParameterValue.ProductArQCParameterValueID as Varchar(50)) as ProductArQCParameterValueID,"
            strQuery = strQuery & "Cast(ProductArQCParameterValue.ProductArID as varchar(50)) as ProductArID,Cast(ProductArQCParameterValue.ProductQCParameterID as Varchar(50)) as ParameterID,"
            strQuery = strQuery & "ProductArQCParameterValue.QCParameterValue FROM ProductArQCParameterValue WHERE (ProductArID = @ProductArID)"

            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = ObjConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductArID", If(StrArID, ""))
            End With

            If IsNothing(SqlCmd.Connection) = False Then
                Da.SelectCommand = SqlCmd
                Da.Fill(DsTemp, "QCParameter")
            End If


            If DsTemp.Tables("FormulaParameter").Rows.Count > 0 Then
                For j As Integer = 0 To DsTemp.Tables("FormulaParameter").Rows.Count - 1
                    ' The batch size token was already replaced above, so it is skipped here
                    ' rather than looked up among QC values.
                    If DsTemp.Tables("FormulaParameter").Rows(j)("ParameterName") <> "[Batch Size]" Then
                        DsTemp.Tables("QCParameter").DefaultView.RowFilter = "ParameterID='" & DsTemp.Tables("FormulaParameter").Rows(j)("ParameterID") & "'"
                        ' No QC value for this parameter: the log row records product, item and AR
                        ' so the reason can be shown, and Exit For leaves any later parameters
                        ' unsubstituted.
                        If DsTemp.Tables("QCParameter").DefaultView.Count = 0 Then
                            'Maintain the AllocationLog (Write the reason).
                            drAlLog = DsDetails.Tables("BMRAllocationLog").NewRow()

                            drAlLog("ProductID") = DsDetails.Tables("BOM").Rows(i)("ProductID")
                            drAlLog("ProductCode") = DsDetails.Tables("BOM").Rows(i)("ProductCode")
                            drAlLog("ProductOldCode") = DsDetails.Tables("BOM").Rows(i)("ProductOldCode")
                            drAlLog("ProductName") = DsDetails.Tables("BOM").Rows(i)("ProductName")
                            drAlLog("ItemID") = DsDetails.Tables("BOM").Rows(i)("ItemID")
                            drAlLog("ItemCode") = DsDetails.Tables("BOM").Rows(i)("ItemCode")
                            drAlLog("ItemOldCode") = DsDetails.Tables("BOM").Rows(i)("ItemOldCode")
                            drAlLog("ItemName") = DsDetails.Tables("BOM").Rows(i)("ItemName")
                            drAlLog("ItemType") = DsDetails.Tables("BOM").Rows(i)("ItemType")

                            drAlLog("ArNumber") = StrArNo
                            drAlLog("ProductArID") = StrArID

                            drAlLog("LogData") = "Value is not available for the parameter - " & DsTemp.Tables("FormulaParameter").Rows(j)("ParameterName")

                            DsDetails.Tables("BMRAllocationLog").Rows.Add(drAlLog)

                            Exit For
                        End If

                        parameter = DsTemp.Tables("FormulaParameter").Rows(j)("ParameterName")
                        ' When several QC rows match the filter, only the first in the view is
                        ' used.
                        Value_R = DsTemp.Tables("QCParameter").DefaultView(0)("QCparameterValue")

                        ' Replace swaps every occurrence of the parameter name, so a name that is
                        ' a substring of another name also changes text inside that longer name.
                        FormulaTemp = Replace(FormulaTemp, parameter, Value_R)
                    End If
                Next
            End If

        Catch ex As Exception
            ObjException = ex
        End Try

        If ObjException IsNot Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns a quantity multiplier for an item from the AR's QC values on the given transaction:
    ''' the LOD percentage as a fraction plus a base-over-assay factor, falling back to 1.0 when
    ''' both are zero.
    ''' </summary>
    Private Function FormulaCalculation_IBIS(ByVal StrArID As String, ByVal sItemID As String, ByVal sBOMStageID As String, ByVal StrArNo As String, ByVal dReqQty As Double, ByVal ObjConn As SqlClient.SqlConnection, ByVal sqlTran As SqlTransaction, ByVal i As Integer) As Double

        Dim SqlCmd As New SqlCommand
        Dim Da As New SqlDataAdapter
        Dim DsTemp As New DataSet
        Dim ObjException As Exception = Nothing

        Dim parameter As String
        Dim Value_R As String
        Dim strQuery As String
        Dim dt As String

        Dim LOD_Value As Double
        Dim Potency_value As Double
        Dim COA_value As Double

        Dim splcase As Boolean

        Try

            strQuery = ""
            ' QCCalcOn names the parameter to read; it is placed inside a quoted IN list, so a
            ' single name is matched. Without a matching row ExecuteScalar yields Nothing and the
            ' ToString call fails, which surfaces as the wrapped ApplicationException.
            strQuery = " Select ParamValue From comparameter where paramname ='QCCalcOn'"
            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = ObjConn
                .Transaction = sqlTran
                dt = .ExecuteScalar.ToString
            End With
            'Get QC parameter values from the ProductArQCParameterValue Table in DataSet
            strQuery = "Select Cast(ProductArQCParameterValue.ProductArQCParameterValueID as Varchar(50)) as ProductArQCParameterValueID,"
            strQuery = strQuery & " Cast(ProductArQCParameterValue.ProductArID as varchar(50)) as ProductArID,Cast(ProductArQCParameterValue.ProductQCParameterID as Varchar(50)) as ParameterID,"
            strQuery = strQuery & " ProductArQCParameterValue.QCParameterValue as param_value, Parameter.Code param_code, Parameter.Name as param_name , isnull(ProductQCParameter.BaseValue,100) as BaseValue"
            strQuery = strQuery & " FROM ProductArQCParameterValue INNER JOIN Parameter ON ProductArQCParameterValue.ProductQCParameterID = Parameter.ParameterID "
            strQuery = strQuery & " inner join Productar on ProductArQCParameterValue.ProductArID=Productar.ProductArID"
            ' Left join keeps QC rows that have no product-level setting, and BaseValue then
            ' defaults to 100.
            strQuery = strQuery & " left outer join ProductQCParameter on ProductQCParameter.ProductID=Productar.ProductID and Parameter.ParameterID=ProductQCParameter.ParameterID"
            strQuery = strQuery & " WHERE (ProductArQCParameterValue.ProductArID = @ProductArID) and Parameter.name in  ('" + dt + "')"

            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = ObjConn
                .Transaction = sqlTran
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductArID", If(StrArID, ""))
            End With

            If IsNothing(ObjConn) = False Then
                Da.SelectCommand = SqlCmd
                Da.Fill(DsTemp, "QCParameter")
            End If


            ' A row here marks the item as a special case when the SplCaseforQcCal value contains
            ' the item id anywhere within it.
            strQuery = " Select ParamValue From comparameter where paramname ='SplCaseforQcCal' and paramvalue like '%' + @ItemID + '%'"


            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = ObjConn
                .Transaction = sqlTran
                .Parameters.Clear()
                .Parameters.AddWithValue("@ItemID", If(sItemID, ""))
                .ExecuteNonQuery()
            End With


            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = ObjConn
                .Transaction = sqlTran
            End With

            If IsNothing(ObjConn) = False Then
                Da.SelectCommand = SqlCmd
                Da.Fill(DsTemp, "splcase")
            End If

            ' splcase only changes the assay branch below, for assays above their base value.
            If DsTemp.Tables("splcase").Rows.Count > 0 Then

                splcase = True
            Else
                splcase = False
            End If




            If DsTemp.Tables("QCParameter").Rows.Count > 0 Then


                ' These defaults apply only when QC rows exist; with no rows both stay 0, so the
                ' function returns 1.0.
                COA_value = 0.0
                LOD_Value = 1.0
                For i = 0 To DsTemp.Tables("QCParameter").Rows.Count - 1


                    ' Any parameter code containing LOD, in any case, sets COA_value to its
                    ' percentage as a fraction, e.g. 2.5 becomes 0.025. When several rows match,
                    ' the last one wins.
                    If UCase(DsTemp.Tables("QCParameter").Rows(i)("param_code")).ToString.Contains("LOD") Then

                        COA_value = DsTemp.Tables("QCParameter").Rows(i)("param_value") / 100
                    End If
                    If UCase(DsTemp.Tables("QCParameter").Rows(i)("param_code")) = "ASSAY" Then
                        If Val(DsTemp.Tables("QCParameter").Rows(i)("param_value")) > 0 Then

                            ' Assay above base value: a special-case item keeps factor 1,
                            ' otherwise base/assay is used, e.g. base 100 and assay 102 give about
                            ' 0.9804.
                            If Val(DsTemp.Tables("QCParameter").Rows(i)("param_value")) > DsTemp.Tables("QCParameter").Rows(i)("basevalue") Then
                                If splcase Then
                                    LOD_Value = 1
                                Else
                                    LOD_Value = (1 / DsTemp.Tables("QCParameter").Rows(i)("param_value")) * DsTemp.Tables("QCParameter").Rows(i)("baseValue")
                                End If

                            Else
                                ' Assay at or below base scales up, e.g. base 100 and assay 98
                                ' give about 1.0204; with LOD 2.5 the result is 0.025 + 1.0204 =
                                ' 1.0454.
                                LOD_Value = (1 / DsTemp.Tables("QCParameter").Rows(i)("param_value")) * DsTemp.Tables("QCParameter").Rows(i)("baseValue")
                            End If
                        End If

                    End If
                Next

            End If

            ' A zero sum can only come from an empty QC result, so 1.0 leaves the required
            ' quantity unchanged.
            If COA_value + LOD_Value = 0 Then

                Return 1.0
            Else

                Return (COA_value + LOD_Value)
            End If


        Catch ex As Exception
            ObjException = ex
        End Try

        If ObjException IsNot Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Lists the distinct product names in the BOM that use the item, each trimmed and followed by
    ''' a comma, e.g. "Alpha,Beta,". Returns Nothing when the BOM table is missing, empty or has no
    ''' row for the item.
    ''' </summary>
    Private Function ReqForProd(ByVal StrItemID As String) As String
        Dim ObjException As Exception = Nothing
        Dim result As String
        Try

            If IsNothing(DsDetails.Tables("BOM")) = False Then
                If DsDetails.Tables("BOM").Rows.Count > 0 Then
                    ' The filter stays applied to the BOM DefaultView after this method returns.
                    DsDetails.Tables("BOM").DefaultView.RowFilter = "ItemID='" & StrItemID & "'"
                    If DsDetails.Tables("BOM").DefaultView.Count > 0 Then
                        For i As Integer = 0 To DsDetails.Tables("BOM").DefaultView.Count - 1
                            ' result starts as Nothing, so InStr returns 0 and the first name is
                            ' added. Compare mode 1 is a case-insensitive text match, so a name
                            ' already contained anywhere in result, as a whole or as a substring,
                            ' is not added again.
                            If InStr(1, result, Trim(DsDetails.Tables("BOM").DefaultView(i)("ProductName")), 1) > 0 Then
                            Else
                                result = result & Trim(DsDetails.Tables("BOM").DefaultView(i)("ProductName")) & ","
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ObjException = ex
        End Try

        If ObjException IsNot Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If

        Return result
    End Function

    ''' <summary>
    ''' Loads RoundOffValue from ComParameter on the given transaction. If several rows come back
    ''' the last one read wins; with none the field keeps its previous value.
    ''' </summary>
    Private Sub GetRoundOffvalue(ByVal ObjConn As SqlConnection, ByVal sqlTran As SqlTransaction)
        Dim ObjCmd As New SqlCommand
        Dim ObjDataRow As SqlDataReader = Nothing
        Dim ObjException As Exception = Nothing
        Dim str As String

        Try
            str = "Select ParamValue From ComParameter Where ParamName = 'RoundOffValue'"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = str
                .Connection = ObjConn
                .Transaction = sqlTran
                ObjDataRow = .ExecuteReader(CommandBehavior.Default)
            End With

            While ObjDataRow.Read
                RoundOffValue = ObjDataRow("ParamValue")
            End While
            ObjDataRow.Close()
            ObjCmd = Nothing
        Catch ex As Exception
            ' The reader is closed on failure too; an open reader would block other commands on
            ' the same connection.
            If ObjDataRow IsNot Nothing Then ObjDataRow.Close()
            ObjCmd = Nothing
            ObjException = ex
        End Try
        If ObjException IsNot Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sums received quantity of a product at a location over open GRN documents, one row per
    ''' StockPurchase status, in a table named Stock. SUM over no stock yields 0 through IsNull,
    ''' though a status with no rows produces no row at all.
    ''' </summary>
    Public Function GetQty(ByVal strProductid As String, ByVal strLocationid As String) As DataSet
        Dim ObjCmd As New SqlCommand
        Dim ObjDa As New SqlDataAdapter
        Dim ObjDs As New DataSet
        Dim ObjDb As New DataBaseAccessSystem
        ' The connection comes from DataBaseAccessSystem; Fill opens a closed connection and
        ' closes it again, and the check after the Try closes it if it was left open, on success
        ' and failure alike.
        Dim objConn As SqlClient.SqlConnection = ObjDb.dbConnection()
        Dim ObjException As Exception = Nothing

        Dim str As String
        Try
            'Group condition is added extra

            str = "Select IsNull(SUM(Stock.InQuantity),0) as InQuantity ,StockPurchase.Status as Status " & _
                  "From Stock INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID " & _
                   "inner join Document on Document.documentid=Stock.documentid"

            str = str & " WHERE Document.Documenttype='GRN'and productid=@ProductID and document.Locationid=@LocationID and Document.Status='Open' Group By StockPurchase.Status"

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = str
                .Connection = objConn
                .Parameters.AddWithValue("@ProductID", If(strProductid, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationid, ""))
            End With

            If IsNothing(ObjCmd.Connection) = False Then
                ObjDa.SelectCommand = ObjCmd
                ObjDa.Fill(ObjDs, "Stock")
            End If


            ' The returned DataSet keeps its contents; setting the local variables to Nothing
            ' afterwards only drops these references.
            GetQty = ObjDs

            ObjCmd = Nothing
            ObjDs = Nothing
            ObjDa = Nothing
        Catch ex As Exception
            ObjCmd = Nothing
            ObjDs = Nothing
            ObjDa = Nothing
            ObjException = ex
        End Try
        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        ObjDb = Nothing
        If ObjException IsNot Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        Else
            ObjException = Nothing
        End If
    End Function

End Class
