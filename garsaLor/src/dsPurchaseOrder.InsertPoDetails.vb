#Region " Imports "
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
#End Region

Partial Public Class dsPurchaseOrder

#Region " Private Member Functions "


    ''' <summary>
    ''' Writes the lines of a purchase order. For each POProduct row it inserts one
    ''' PurchaseOrderProduct row per matching Delivery row, and, when that delivery row carries an
    ''' IndentID, an indent link and an indent quantity update. It then inserts one
    ''' PurchaseOrderProductCharge row per matching Charges row. Every statement runs on the
    ''' caller's connection and transaction through the one shared command, so nothing here commits,
    ''' and any failure is rethrown for the caller to roll back.
    ''' </summary>
    Private Sub InsertPoDetails(ByVal DsInsert As DataSet, ByVal strPurchaseOrderID As String, ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction, ByVal sqlcmd As SqlCommand, ByVal strStatus As String)

        ' Holds a caught exception so it can be rethrown after the Try block, wrapped with the
        ' class name and the failing method name.
        Dim ObjException As Exception = Nothing
        Dim ObjMiscelleanous As New dsMiscelleanous
        Dim strPurchaseOrderProductID As String
        Dim strSQL As String
        Dim ObjRow As DataRow
        Dim iCtr2 As Integer

        Dim PoStandardID As String
        Dim iCtr5 As Integer
        Dim PoProductID As String
        Dim Objex As Exception

        Dim Ddate As Date

        Dim ObjRowView As DataRowView
        Dim ObjRowView1 As DataRowView
        ' strn carries the TaxForm of the latest delivery row into the charge inserts further
        ' down. It is reset only when a delivery row's TaxForm is DBNull, so charges for a product
        ' with no delivery rows reuse the value left by the previous product.
        Dim strn As String
        Try

            ' With no product rows the method leaves the Try block at once and returns without
            ' touching the database.
            If DsInsert.Tables("POProduct").Rows.Count = 0 Then
                Exit Try
            End If

            For Each ObjRow In DsInsert.Tables("POProduct").Rows

                If DsInsert.Tables("Delivery").Rows.Count > 0 Then
                    ' StandardID is concatenated into the filter, and later into the SQL text,
                    ' without added quotes, so a non-blank value must already carry its own SQL
                    ' quotes.
                    If ObjRow("StandardID") <> "" Then
                        DsInsert.Tables("Delivery").DefaultView.RowFilter = ""
                        DsInsert.Tables("Delivery").DefaultView.RowFilter = "ProductID='" & ObjRow("ProductID") & "' and  " & "StandardID=" & ObjRow("StandardID")
                    Else
                        ' A blank StandardID is written back into the POProduct row as a fixed
                        ' quoted key, so the Charges filter below and the SQL text both see that
                        ' literal rather than a blank. The change stays in the caller's DataSet.
                        PoStandardID = "'00000000-0000-0000-0000-000000000000'"
                        ObjRow("StandardID") = "'00000000-0000-0000-0000-000000000000'"
                        DsInsert.Tables("Delivery").DefaultView.RowFilter = ""
                        DsInsert.Tables("Delivery").DefaultView.RowFilter = "ProductID='" & ObjRow("ProductID") & "' and  " & "StandardID=" & PoStandardID
                    End If

                    ' Each matching delivery row becomes its own PurchaseOrderProduct row. A
                    ' product with three delivery rows yields three order lines that share
                    ' ProductID but each have their own quantity, date and destination.
                    If DsInsert.Tables("Delivery").DefaultView.Count > 0 Then
                        With DsInsert.Tables("Delivery")

                            For iCtr2 = 0 To DsInsert.Tables("Delivery").DefaultView.Count - 1
                                ' A fresh key is taken for each delivery row. The same value is
                                ' reused as PurchaseOrderProductID in the indent link below, so it
                                ' must be taken before either insert.
                                strPurchaseOrderProductID = ObjMiscelleanous.GetNewID(ObjConn, SqlTrans)
                                ObjRowView = .DefaultView.Item(iCtr2)
                                ' The command is shared by every statement in the transaction, so
                                ' the previous statement's parameters are cleared before this one
                                ' is built.
                                sqlcmd.Parameters.Clear()

                                ' Values are positional, so the VALUES list built below must stay
                                ' in the same order as these 21 columns.
                                strSQL = " INSERT INTO [PurchaseOrderProduct]([PurchaseOrderProductID], [PurchaseOrderID], " & _
                                "[ProductCQCQuotationID], [QuotationID], [RateContractProductID], [ProductID], [Description], " & _
                                "[StandardID], [Quantity], [FQty],  [ReceivedQuantity], [DeliveryDate], " & _
                                "[DeliveryTo], [BasicPrice], [Per],  [LandedCost], [Status], [IsAmended], TaxForm, BrandID,UOMID ) VALUES( "

                                strSQL = strSQL & "  @PurchaseOrderProductID"
                                strSQL = strSQL & ",  @PurchaseOrderID"
                                sqlcmd.Parameters.AddWithValue("@PurchaseOrderProductID", AsSqlText(strPurchaseOrderProductID))
                                sqlcmd.Parameters.AddWithValue("@PurchaseOrderID", AsSqlText(strPurchaseOrderID))
                                ' ProductCQCQuotationID and QuotationID come from the product row
                                ' and are pasted in as raw SQL, so they must already be valid
                                ' literals such as a quoted id or Null. RateContractProductID is
                                ' always Null.
                                strSQL = strSQL & ", " & ObjRow("ProductCQCQuotationID")
                                strSQL = strSQL & "," & ObjRow("QuotationID")

                                strSQL = strSQL & ", " & "Null"

                                strSQL = strSQL & ", @ProductID"
                                sqlcmd.Parameters.AddWithValue("@ProductID", AsSqlText(ObjRowView("ProductID")))

                                strSQL = strSQL & ", @Description"
                                sqlcmd.Parameters.AddWithValue("@Description", AsSqlText(ObjRowView("Description")))
                                strSQL = strSQL & ",  " & IIf(ObjRow("StandardID") <> "", ObjRow("StandardID"), "Null")

                                ' Val reads the leading number of the text and gives 0 when there
                                ' is none, so "12 kg" becomes 12 and "" becomes 0.
                                ' ReceivedQuantity always starts at 0.
                                strSQL = strSQL & ",  " & Val(ObjRowView("Quantity"))
                                strSQL = strSQL & ",  " & Val(ObjRowView("FQty"))
                                strSQL = strSQL & ", 0"

                                Ddate = ObjRowView("DeliveryDate")
                                ' Formatting as yyyyMMdd with the invariant culture gives an
                                ' eight-digit unseparated date that SQL Server reads the same way
                                ' under any language setting.
                                strSQL = strSQL & ", '" & Ddate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"


                                strSQL = strSQL & ", @DeliveryTo"
                                sqlcmd.Parameters.AddWithValue("@DeliveryTo", AsSqlText(ObjRowView("DeliveryToID")))
                                strSQL = strSQL & ",  " & Val(ObjRowView("BasicPrice"))
                                ' Per is fixed at 1, while LandedCost and IsAmended are pasted in
                                ' raw from the product row.
                                strSQL = strSQL & ",  1"
                                strSQL = strSQL & ",  " & ObjRow("LandedCost")
                                strSQL = strSQL & ", @Status"
                                sqlcmd.Parameters.AddWithValue("@Status", AsSqlText(strStatus))
                                strSQL = strSQL & ", " & ObjRow("IsAmended") & ""

                                ' A TaxForm of "0" is written as SQL Null. The @TaxForm parameter
                                ' is still added and is simply not referenced by the text in that
                                ' case.
                                If Not IsDBNull(ObjRowView("TaxForm")) Then
                                    strSQL = strSQL & ", " & IIf(Not ObjRowView("TaxForm") = "0", "@TaxForm", "Null")
                                    sqlcmd.Parameters.AddWithValue("@TaxForm", AsSqlText(ObjRowView("TaxForm")))
                                Else
                                    strSQL = strSQL & ", NULL"
                                    strn = Nothing
                                End If

                                strSQL = strSQL & ",@BrandID"
                                sqlcmd.Parameters.AddWithValue("@BrandID", AsSqlText(ObjRowView("BrandID")))
                                strSQL = strSQL & ", @UOMID"
                                sqlcmd.Parameters.AddWithValue("@UOMID", AsSqlText(ObjRowView("UOM")))

                                strSQL = strSQL & " )"
                                ' Recorded after the statement text is built, so the charge
                                ' inserts for this product pick up this row's TaxForm.
                                If Not IsDBNull(ObjRowView("TaxForm")) Then
                                    strn = ObjRowView("TaxForm")
                                End If
                                ObjRowView = Nothing

                                With sqlcmd
                                    .Connection = ObjConn
                                    .CommandType = CommandType.Text
                                    .CommandText = strSQL
                                    .Transaction = SqlTrans
                                    .ExecuteNonQuery()
                                End With
                                ' This is the same view index as ObjRowView, so it is the delivery
                                ' row just inserted.
                                ObjRowView1 = DsInsert.Tables("Delivery").DefaultView.Item(iCtr2)
                                ' An IndentID that is DBNull or empty means the line is not linked
                                ' to an indent, and both indent statements are skipped.
                                If Not IsDBNull(ObjRowView1("IndentID")) Then
                                    If ObjRowView1("IndentID") <> "" Then 'Append in PurchaseOrderProductIndent if Order against indent


                                        sqlcmd.Parameters.Clear()
                                        strSQL = " INSERT INTO [PurchaseOrderProductIndent]([PurchaseorderProductIndentID],[PurchaseOrderProductID], [PurchaseIndentID], [IndentQuantity], [POQuantity], [Status]) VALUES( "
                                        ' The link row's own key comes from NEWID() on the server.
                                        ' It points at the order line through the key generated
                                        ' above.
                                        strSQL = strSQL & " NewID()"
                                        strSQL = strSQL & ",  @PurchaseOrderProductID"
                                        sqlcmd.Parameters.AddWithValue("@PurchaseOrderProductID", AsSqlText(strPurchaseOrderProductID))
                                        If ObjRowView1("IndentID") <> "" Then
                                            strSQL = strSQL & ",  @PurchaseIndentID"
                                            sqlcmd.Parameters.AddWithValue("@PurchaseIndentID", AsSqlText(ObjRowView1("IndentID")))
                                        Else
                                            strSQL = strSQL & ",  NULL "
                                        End If
                                        ' A blank IndentQty is stored as 0. IndentQty and Quantity
                                        ' are passed to the parameters as they are, not through
                                        ' AsSqlText.
                                        If ObjRowView1("IndentQty") <> "" Then
                                            strSQL = strSQL & ", @IndentQuantity"
                                            sqlcmd.Parameters.AddWithValue("@IndentQuantity", ObjRowView1("IndentQty"))
                                        Else
                                            strSQL = strSQL & ", 0 "
                                        End If
                                        strSQL = strSQL & ",@POQuantity"
                                        sqlcmd.Parameters.AddWithValue("@POQuantity", ObjRowView1("Quantity"))
                                        strSQL = strSQL & ", 'New'"
                                        strSQL = strSQL & " )"

                                        With sqlcmd
                                            .Connection = ObjConn
                                            .CommandType = CommandType.Text
                                            .CommandText = strSQL
                                            .Transaction = SqlTrans
                                            .ExecuteNonQuery()
                                        End With

                                        sqlcmd.Parameters.Clear()
                                        ' This sets, rather than adds to, the indent product's
                                        ' POQuantity. When several delivery rows name the same
                                        ' indent and product, the quantity of the last one
                                        ' processed remains.
                                        strSQL = "Update PurchaseIndentProduct "
                                        strSQL = strSQL & " Set POQuantity=@POQuantity"
                                        strSQL = strSQL & " Where PurchaseIndentID=@PurchaseIndentID and ProductID=@ProductID"
                                        sqlcmd.Parameters.AddWithValue("@POQuantity", AsSqlText(ObjRowView1("Quantity")))
                                        sqlcmd.Parameters.AddWithValue("@PurchaseIndentID", AsSqlText(ObjRowView1("IndentID")))
                                        sqlcmd.Parameters.AddWithValue("@ProductID", AsSqlText(ObjRowView1("ProductID")))

                                        With sqlcmd
                                            .Connection = ObjConn
                                            .CommandType = CommandType.Text
                                            .CommandText = strSQL
                                            .Transaction = SqlTrans
                                            .ExecuteNonQuery()
                                        End With

                                    End If
                                End If
                                ObjRowView1 = Nothing

                            Next
                        End With
                    End If
                End If

                ' Charges are processed for every product row, whether or not it had delivery
                ' rows, using the same ProductID and StandardID filter.
                If DsInsert.Tables("Charges").Rows.Count > 0 Then

                    If ObjRow("StandardID") <> "" Then
                        DsInsert.Tables("Charges").DefaultView.RowFilter = ""
                        DsInsert.Tables("Charges").DefaultView.RowFilter = "ProductID='" & ObjRow("ProductID") & "' and  " & "StandardID=" & ObjRow("StandardID")
                    Else
                        ' This is the same blank-StandardID handling as for Delivery. It is
                        ' reached only when the Delivery table has no rows, since otherwise a
                        ' blank row was already given the fixed key above.
                        PoProductID = "'00000000-0000-0000-0000-000000000000'"
                        ObjRow("StandardID") = "'00000000-0000-0000-0000-000000000000'"
                        DsInsert.Tables("Charges").DefaultView.RowFilter = ""
                        DsInsert.Tables("Charges").DefaultView.RowFilter = "ProductID='" & ObjRow("ProductID") & "' and  " & "StandardID=" & PoProductID & " "
                    End If


                    If DsInsert.Tables("Charges").DefaultView.Count > 0 Then
                        With DsInsert.Tables("Charges")
                            For iCtr5 = 0 To DsInsert.Tables("Charges").DefaultView.Count - 1
                                ' strPurchaseOrderProductID is reused as the charge row's own key.
                                ' Charge rows are tied to the order by PurchaseOrderID, ProductID
                                ' and StandardID, not to a PurchaseOrderProduct row.
                                strPurchaseOrderProductID = ObjMiscelleanous.GetNewID(ObjConn, SqlTrans)
                                ObjRowView1 = .DefaultView.Item(iCtr5)
                                sqlcmd.Parameters.Clear()

                                strSQL = " INSERT INTO [PurchaseOrderProductCharge]([PurchaseOrderProductChargeID], " & _
                                " [PurchaseOrderID], [ProductID], [StandardID], [PurchaseChargeID], [Sr_No], [PurchaseChargeFormulaID], " & _
                                "[ChargeRate], [ChargeOn], [ChargeValue], [CalcChargeRate], [TaxForm] ) VALUES("

                                strSQL = strSQL & "  @PurchaseOrderProductChargeID"
                                strSQL = strSQL & ",  @PurchaseOrderID"
                                sqlcmd.Parameters.AddWithValue("@PurchaseOrderProductChargeID", AsSqlText(strPurchaseOrderProductID))
                                sqlcmd.Parameters.AddWithValue("@PurchaseOrderID", AsSqlText(strPurchaseOrderID))

                                strSQL = strSQL & ",  @ProductID"
                                sqlcmd.Parameters.AddWithValue("@ProductID", AsSqlText(ObjRowView1("ProductID")))
                                ' This is the product row's StandardID, possibly the fixed key set
                                ' above, pasted in raw.
                                strSQL = strSQL & ",  " & ObjRow("StandardID")
                                strSQL = strSQL & ",  @PurchaseChargeID"
                                sqlcmd.Parameters.AddWithValue("@PurchaseChargeID", AsSqlText(ObjRowView1("ChargeID")))
                                If Not IsDBNull(ObjRowView1("Sr_no")) Then
                                    strSQL = strSQL & ",  @SrNo"
                                    sqlcmd.Parameters.AddWithValue("@SrNo", AsSqlText(ObjRowView1("Sr_no")))
                                Else
                                    strSQL = strSQL & ",  0"
                                End If
                                If Not IsDBNull(ObjRowView1("FormulaID")) Then
                                    ' A blank FormulaID writes Null. A DBNull FormulaID writes
                                    ' NULL without adding the parameter.
                                    strSQL = strSQL & ",  " & IIf(ObjRowView1("FormulaID") <> "", "@FormulaID", "Null")
                                    sqlcmd.Parameters.AddWithValue("@FormulaID", AsSqlText(ObjRowView1("FormulaID")))
                                Else
                                    strSQL = strSQL & ", NULL"
                                End If

                                ' ChargeRate receives ChargeValue and ChargeOn receives ChargeOn.
                                ' The two computed values that follow go to ChargeValue and
                                ' CalcChargeRate.
                                strSQL = strSQL & ",  " & Val(ObjRowView1("ChargeValue"))
                                strSQL = strSQL & ",  " & Val(ObjRowView1("ChargeOn"))

                                ' When the product Quantity is blank, both computed values are 0.
                                If Not ObjRow("Quantity") = "" Then
                                    ' The basis code is trimmed and upper-cased, so " p" matches
                                    ' "P". A code outside the listed cases gives 0, 0.
                                    Select Case Trim(UCase(ObjRowView1("ChargeBasis")))
                                        Case "A"
                                            strSQL = strSQL & ",  " & 0
                                            strSQL = strSQL & ",  " & 0
                                        Case "P"
                                            ' The first value is ChargeValue × ChargeOn / 100,
                                            ' rounded to 8 places. The second divides that by
                                            ' Quantity − FQty: ChargeValue 5 and ChargeOn 200 give
                                            ' 10, and with Quantity 12 and FQty 2 the second value
                                            ' is 1.
                                            strSQL = strSQL & ",  " & Math.Round(Val(Val(ObjRowView1("ChargeValue")) * Val(ObjRowView1("ChargeOn")) / 100), 8)
                                            ' Quantity and FQty are compared as text. When they
                                            ' are equal the divisor would be zero, so 0 is written
                                            ' instead; note that "10" and "10.0" do not count as
                                            ' equal.
                                            If ObjRow("Quantity") = ObjRow("FQty") Then
                                                strSQL = strSQL & ",0"
                                            Else
                                                strSQL = strSQL & ",  " & Val(ObjRowView1("ChargeValue")) * Val(ObjRowView1("ChargeOn")) / 100 / (Val(ObjRow("Quantity")) - Val(ObjRow("FQty")))
                                            End If
                                        Case "V"
                                            ' ChargeValue itself is the first value, and it is
                                            ' spread over Quantity − FQty: ChargeValue 30 with
                                            ' Quantity 12 and FQty 2 gives 30 and 3.
                                            strSQL = strSQL & ",  " & Math.Round(Val(ObjRowView1("ChargeValue")), 8)
                                            If ObjRow("Quantity") = ObjRow("FQty") Then
                                                strSQL = strSQL & ", 0"
                                            Else
                                                strSQL = strSQL & ",  " & Val(ObjRowView1("ChargeValue")) / (Val(ObjRow("Quantity")) - Val(ObjRow("FQty")))
                                            End If
                                        Case "U", ""
                                            ' The first value is ChargeValue × (Quantity − FQty).
                                            ' The second scales ChargeValue by the charged share
                                            ' of Quantity: ChargeValue 2, Quantity 12 and FQty 2
                                            ' give 20 and 2 × 10/12 = 1.66666667. An empty basis
                                            ' code is handled the same way.
                                            strSQL = strSQL & ",  " & Math.Round(Val(ObjRowView1("ChargeValue")) * (Val(ObjRow("Quantity")) - Val(ObjRow("FQty"))), 8)
                                            strSQL = strSQL & ",  " & Math.Round(Val(ObjRowView1("ChargeValue")) * ((Val(ObjRow("Quantity")) - Val(ObjRow("FQty"))) / Val(ObjRow("Quantity"))), 8)
                                        Case Else
                                            strSQL = strSQL & ", 0, 0"
                                    End Select

                                Else
                                    strSQL = strSQL & ", 0, 0"
                                End If
                                strSQL = strSQL & ", @TaxForm"
                                ' A Nothing strn becomes DBNull, so the column is NULL. Otherwise
                                ' the TaxForm text of the last delivery row processed is used.
                                sqlcmd.Parameters.AddWithValue("@TaxForm", AsSqlText(IIf(strn Is Nothing, DBNull.Value, strn)))
                                strSQL = strSQL & ")"

                                ObjRowView1 = Nothing
                                With sqlcmd
                                    .Connection = ObjConn
                                    .CommandType = CommandType.Text
                                    .CommandText = strSQL
                                    .Transaction = SqlTrans
                                    .ExecuteNonQuery()

                                End With

                            Next
                        End With
                    End If
                End If
            Next


        Catch Objex
            ObjException = Objex
        End Try
        If ObjException IsNot Nothing Then
            ' The wrapper keeps the original message and adds the class name and TargetSite's
            ' method name, which can name a framework method rather than this one. The original
            ' exception is not attached as the inner exception.
            Throw New ApplicationException(ObjException.Message & vbNewLine & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        End If

        ObjException = Nothing
        ObjMiscelleanous = Nothing

    End Sub

    ''' <summary>
    ''' Converts a value for use as a parameter. DBNull stays DBNull.Value so the column gets NULL,
    ''' and anything else becomes text through Convert.ToString, which gives "" for Nothing. Unlike
    ''' ParameterText, it never turns DBNull into an empty string.
    ''' </summary>
    Private Shared Function AsSqlText(ByVal Value As Object) As Object
        If Value IsNot Nothing AndAlso IsDBNull(Value) Then
            Return DBNull.Value
        End If
        Return Convert.ToString(Value)
    End Function

#End Region

End Class
