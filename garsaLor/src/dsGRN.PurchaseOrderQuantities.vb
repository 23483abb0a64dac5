' Updates received quantities on purchase order product lines. UpdateRcdQtyinPO spreads a newly
' received quantity over the open lines of a purchase order's latest amendment. ReversePOQty
' subtracts the quantities that a goods-received document had posted. Both group amendments by
' ISNULL(RefId, PurchaseOrderID) and work on the amendment with the highest AmendmentNo.
' UpdateRcdQtyinPO runs on a command the caller supplies, so its connection and transaction belong
' to the caller, while ReversePOQty binds its own command to the connection and transaction passed
' in. Both turn any failure into an ApplicationException that carries the message, the class name
' and the failing method's name.
Imports System.Data.SqlClient

Partial Public Class dsGRN

#Region " Function "
    ''' <summary>
    ''' Returns "Successful" once every statement has run. Any exception is rethrown below, so a
    ''' caller never receives "Failed".
    ''' </summary>
    Public Function UpdateRcdQtyinPO(ByVal sqlCmd As SqlClient.SqlCommand, ByVal strLocationID As String, ByVal strPOID As String, ByVal strProductID As String, ByVal dblRecdQty As Double, ByVal dblConvFactor As Double, ByVal strStandardID As String) As String

        Dim objException As Exception = Nothing
        Dim objDataSet As New DataSet
        Dim sqlDap As New SqlDataAdapter
        UpdateRcdQtyinPO = ""

        Try
            ' Converts the quantity into purchase order units; for example, 24 received with a
            ' factor of 12 becomes 2. A zero or negative factor leaves the quantity unchanged and
            ' avoids a division by zero.
            If Val(dblConvFactor) > 0 Then
                dblRecdQty = dblRecdQty / dblConvFactor
            End If
            ' Finds the root of the amendment chain, which is RefID when it is set and otherwise
            ' the order's own ID.
            Dim strSQL As String = "Select cast(isnull(RefID,PurchaseOrderID) as varchar(50)) as RefID from PurchaseOrder where PurchaseOrderID = @POID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.AddWithValue("@POID", strPOID)
            End With

            ' If no order matches, ExecuteScalar returns Nothing and ToString throws, which ends
            ' in the rethrow below.
            strPOID = sqlCmd.ExecuteScalar.ToString
            ' ExecuteScalar takes the first row, so descending AmendmentNo order yields the newest
            ' amendment in the chain.
            strSQL = "Select cast(PurchaseOrderID as varchar(50)) as PurchaseOrderID from PurchaseOrder where isnull(RefID,PurchaseOrderID) = @POID order by AmendmentNo desc"
            sqlCmd.CommandText = strSQL
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.AddWithValue("@POID", strPOID)
            strPOID = CType(sqlCmd.ExecuteScalar(), String)

            ' Loads only lines that are still open (Quantity greater than ReceivedQuantity) for
            ' this product and delivery location. Ordering by DeliveryDate makes the earliest
            ' deliveries fill first.
            strSQL = " SELECT PurchaseOrderProductID, Quantity, "
            strSQL &= " ProductID, StandardID, DeliveryTo, ReceivedQuantity"
            strSQL &= " FROM PurchaseOrderProduct"
            strSQL &= " WHERE (PurchaseOrderID = @POID) "
            strSQL &= " AND (ProductID = @ProductID) "
            ' The StandardID condition and its parameter below are added together; an empty
            ' strStandardID skips both.
            If strStandardID <> "" Then
                strSQL &= " AND (StandardID = @StandardID) "
            End If
            strSQL &= " AND (DeliveryTo = @LocationID)"
            strSQL &= " and Quantity> ReceivedQuantity"
            strSQL &= " ORDER BY DeliveryDate"

            sqlCmd.CommandText = strSQL
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.AddWithValue("@POID", strPOID)
            sqlCmd.Parameters.AddWithValue("@ProductID", strProductID)
            If strStandardID <> "" Then
                sqlCmd.Parameters.AddWithValue("@StandardID", strStandardID)
            End If
            sqlCmd.Parameters.AddWithValue("@LocationID", strLocationID)
            sqlDap.SelectCommand = sqlCmd
            sqlDap.Fill(objDataSet, "POP")

            Dim iRcd As Integer
            ' Allocation example: receiving 7 against lines open by 5 and 4 fills the first line
            ' completely and leaves 2. The second line then gets +2, the remainder becomes 0 and
            ' the loop exits.
            For iRcd = 0 To objDataSet.Tables(0).Rows.Count - 1
                With objDataSet.Tables(0).Rows(iRcd)
                    If dblRecdQty > (.Item("Quantity") - .Item("ReceivedQuantity")) Then
                        strSQL = " UPDATE PurchaseOrderProduct"
                        strSQL &= " SET ReceivedQuantity = Quantity"
                        strSQL &= " WHERE (PurchaseOrderProductID = @POPID)"
                        sqlCmd.CommandText = strSQL
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@POPID", .Item("PurchaseOrderProductID").ToString)
                        sqlCmd.ExecuteNonQuery()
                        ' The remainder is computed from the DataSet snapshot, whose values the
                        ' UPDATE just run does not change.
                        dblRecdQty = dblRecdQty - (.Item("Quantity") - .Item("ReceivedQuantity"))
                    Else
                        ' A remainder exactly equal to the open amount lands here, so the whole
                        ' remainder is added and the line becomes fully received.
                        strSQL = " UPDATE PurchaseOrderProduct"
                        strSQL &= " SET ReceivedQuantity = ReceivedQuantity + @RecdQty"
                        strSQL &= " WHERE (PurchaseOrderProductID = @POPID)"
                        sqlCmd.CommandText = strSQL
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@RecdQty", dblRecdQty)
                        sqlCmd.Parameters.AddWithValue("@POPID", .Item("PurchaseOrderProductID").ToString)
                        sqlCmd.ExecuteNonQuery()
                        dblRecdQty = 0
                    End If
                End With
                ' Leaves the loop once nothing remains. Any quantity still left after the last
                ' open line is not written anywhere.
                If dblRecdQty = 0 Then Exit For
            Next
            UpdateRcdQtyinPO = "Successful"
        Catch Ex As Exception
            UpdateRcdQtyinPO = "Failed"
            objException = Ex
        End Try

        ' Rethrown outside the Try, so the caller sees only the message text and the method name,
        ' not the original exception object.
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If

    End Function
    ''' <summary>
    ''' For each Stock row of the document that StockPurchase links to a purchase order, subtracts
    ''' its InQuantity from ReceivedQuantity on matching lines of that order's current amendment.
    ''' </summary>
    Private Sub ReversePOQty(ByVal ObjConn As SqlClient.SqlConnection, _
                                                ByVal sqltrans As SqlClient.SqlTransaction, _
                                                ByVal locationid As String, ByVal strDocumentID As String)
        Dim objDataSet As New DataSet
        Dim objException As Exception = Nothing
        Dim sqlDap As New SqlClient.SqlDataAdapter
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim strSQL As String
        Dim row As Integer
        Try
            strSQL = " select stock.productid,StockPurchase.PurchaseOrderID,"
            strSQL &= " isnull(Stock.standardid,'00000000-0000-0000-0000-000000000000') as standardid,"
            strSQL &= " Stock.InQuantity"
            strSQL &= " from Stock inner join StockPurchase on"
            strSQL &= " Stock.StockID=StockPurchase.StockID"
            strSQL &= " where Stock.DocumentID = @DocumentID"

            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", strDocumentID)
            End With
            sqlDap.SelectCommand = sqlcmd
            sqlDap.Fill(objDataSet, "GRNProduct")

            Dim iGRN As Integer
            For iGRN = 0 To objDataSet.Tables("GRNProduct").Rows.Count - 1
                Dim strPOID As String
                Dim strProductID As String
                Dim strStandardID As String
                Dim strPOPID As String
                Dim dblQty, dblRecdQty As Double
                Dim iPOP As Integer
                With objDataSet.Tables("GRNProduct").Rows(iGRN)
                    strPOID = .Item("PurchaseOrderID").ToString
                    strProductID = .Item("productid").ToString
                    ' InQuantity is read in stock units and converted per purchase order line
                    ' further down.
                    dblQty = Val(.Item("InQuantity"))
                    strStandardID = .Item("standardid").ToString

                End With

                strSQL = " "
                strSQL &= " SELECT CAST(PurchaseOrderProduct.PurchaseOrderProductID AS varchar(50)) AS PurchaseOrderProductID, "
                strSQL &= " CAST(PurchaseOrderProduct.PurchaseOrderID AS varchar(50)) AS PurchaseOrderID, CAST(PurchaseOrderProduct.ProductID AS varchar(50)) "
                strSQL &= " AS ProductID, CAST(PurchaseOrderProduct.StandardID AS varchar(50)) AS StandardID, PurchaseOrderProduct.Quantity, "
                strSQL &= " PurchaseOrderProduct.ReceivedQuantity, PurchaseOrderProduct.DeliveryDate, CAST(PurchaseOrderProduct.DeliveryTo AS varchar(50)) AS DeliveryTo, "
                strSQL &= " ISNULL(Product.ConvFactor, 1) AS ConvFactor"
                ' The derived table tbl holds the chain root and the highest amendment number for
                ' the order. Joining it back to PurchaseOrder on RefId and AmendmentNo reaches the
                ' current amendment's lines. Product supplies ConvFactor, which defaults to 1 when
                ' null.
                strSQL &= " FROM (SELECT ISNULL(RefId, PurchaseOrderID) AS RefID, MAX(AmendmentNo) AS AmendmentNo"
                strSQL &= " FROM PurchaseOrder"
                strSQL &= " WHERE (PurchaseOrderID = @POID)"
                strSQL &= " GROUP BY ISNULL(RefId, PurchaseOrderID)) AS tbl INNER JOIN"
                strSQL &= " PurchaseOrder AS PurchaseOrder_1 ON tbl.AmendmentNo = PurchaseOrder_1.AmendmentNo AND tbl.RefID = PurchaseOrder_1.RefId INNER JOIN"
                strSQL &= " PurchaseOrderProduct ON PurchaseOrder_1.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID INNER JOIN"
                strSQL &= " Product ON PurchaseOrderProduct.ProductID = Product.ProductID "
                strSQL &= " where PurchaseOrderProduct.ProductID = @ProductID and PurchaseOrderProduct.DeliveryTo = @LocationID"
                strSQL &= " order by PurchaseOrderProduct.DeliveryDate "
                With sqlcmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = ObjConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@POID", strPOID)
                    .Parameters.AddWithValue("@ProductID", strProductID)
                    .Parameters.AddWithValue("@LocationID", locationid)
                End With
                ' The DataSet and adapter are reused for every GRN row, and Fill would append to
                ' the existing POProd rows, so the previous row's lines are cleared first.
                If objDataSet.Tables.Contains("POProd") Then
                    objDataSet.Tables("POProd").Clear()
                End If
                sqlDap.SelectCommand = sqlcmd
                sqlDap.Fill(objDataSet, "POProd")

                ' In Visual Basic, comparing a string with Nothing treats Nothing as an empty
                ' string, so an empty standard leaves the view unfiltered. Resetting the filter
                ' first drops the previous iteration's filter.
                If Not strStandardID = Nothing Then
                    objDataSet.Tables("POProd").DefaultView.RowFilter = ""
                    objDataSet.Tables("POProd").DefaultView.RowFilter = " StandardID = '" & strStandardID & "'"
                End If

                ' Walks the view backwards, so lines with the latest delivery date give back
                ' quantity first, which is the reverse of the forward fill in UpdateRcdQtyinPO.
                For iPOP = objDataSet.Tables("POProd").DefaultView.Count - 1 To 0 Step -1
                    With objDataSet.Tables("POProd").DefaultView(iPOP)
                        strPOPID = .Item("PurchaseOrderProductID")
                        dblRecdQty = .Item("ReceivedQuantity")

                        ' Converts the remaining quantity using this line's product factor; a
                        ' factor of zero or less leaves it unchanged.
                        If .Item("ConvFactor") > 0 Then
                            dblQty = dblQty / .Item("ConvFactor")
                        End If
                        ' Once the remainder reaches 0, the remaining lines are still visited but
                        ' left untouched.
                        If dblQty > 0 Then
                            ' The whole remainder fits in this line; for example, 5 received minus
                            ' 3 leaves 2 and the remainder becomes 0.
                            If dblRecdQty >= dblQty Then
                                strSQL = ""
                                strSQL &= " Update PurchaseOrderProduct set "
                                strSQL &= " ReceivedQuantity = ReceivedQuantity - @Qty "
                                strSQL &= " Where PurchaseOrderProductID = @POPID"
                                With sqlcmd
                                    .CommandType = CommandType.Text
                                    .CommandText = strSQL
                                    .Connection = ObjConn
                                    .Transaction = sqltrans
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@Qty", dblQty)
                                    .Parameters.AddWithValue("@POPID", strPOPID)
                                End With
                                row = sqlcmd.ExecuteNonQuery()
                                ' Keeps the in-memory view row consistent with the value now in
                                ' the database.
                                .Item("ReceivedQuantity") = .Item("ReceivedQuantity") - dblQty
                                dblQty = 0
                            Else
                                ' The line holds less than the remainder, so it is zeroed and the
                                ' difference carries on; for example, 2 received against 5 leaves
                                ' the line at 0 and carries 3.
                                strSQL = ""
                                strSQL &= " Update PurchaseOrderProduct set "
                                strSQL &= " ReceivedQuantity = 0 "
                                strSQL &= " Where PurchaseOrderProductID = @POPID"
                                With sqlcmd
                                    .CommandType = CommandType.Text
                                    .CommandText = strSQL
                                    .Connection = ObjConn
                                    .Transaction = sqltrans
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@POPID", strPOPID)
                                End With
                                row = sqlcmd.ExecuteNonQuery()
                                ' Has to run before the cached value is zeroed on the next line,
                                ' otherwise nothing would be subtracted from the remainder.
                                dblQty = dblQty - .Item("ReceivedQuantity")
                                .Item("ReceivedQuantity") = 0
                            End If
                        End If
                    End With
                Next
            Next
        Catch Ex As Exception
            objException = Ex
        End Try

        ' Same wrapping as in UpdateRcdQtyinPO. Because the updates run on the caller's
        ' transaction, the caller decides whether to roll back.
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If

    End Sub

#End Region

End Class
