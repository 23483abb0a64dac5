' Saves one product, with its attribute and combination rows, to the SndHoProduct tables inside a
' single SQL transaction. It inserts when the product row's Prod_id is empty and updates
' otherwise. The ProductType of the first ProductSND row decides which DataBaseAccessSystem
' connection is used. One SqlCommand carries every statement this method runs: its parameters are
' cleared and its CommandText reset before each execution, always on the same transaction. On
' success the product ID is returned; on failure the work is rolled back, the connection is closed
' and an ApplicationException is thrown.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.SqlTypes




Partial Public Class dsProduct


    ''' <summary>
    ''' Only row 0 of ProductSND is saved. The result is the new or existing product ID. A failure
    ''' inside the Try surfaces as an exception rather than as a return value.
    ''' </summary>
    Public Function SaveProductSND(ByVal DsInsertSND As DataSet) As String
        Dim strSQL As String = ""
        Dim strProdID As String = ""

        Dim da As New SqlDataAdapter
        Dim DB As New DataBaseAccessSystem
        Dim cnn As SqlConnection = Nothing
        ' String.Contains is case-sensitive, so "Export Sales" goes to dbConnection while "export"
        ' or "Local" goes to dbConnection_SND_POSTING. An empty ProductSND table throws here,
        ' before any transaction exists.
        If DsInsertSND.Tables("ProductSND").Rows(0).Item("PRoductType").ToString.Contains("Export") = True Then
            cnn = DB.dbConnection()
        Else
            cnn = DB.dbConnection_SND_POSTING()
        End If

        ' BeginTransaction needs an open connection, so the connection returned above must already
        ' be open. This call sits outside the Try, so a failure here skips the rollback and
        ' rethrow handling below.
        Dim trans As SqlTransaction = cnn.BeginTransaction
        Dim cmd As New SqlCommand
        Dim i As Integer

        ' Holds a caught exception so that the connection is closed before the exception is
        ' rethrown at the end.
        Dim Exception As System.Exception = Nothing
        Try

            With cmd
                .Connection = cnn
                .CommandType = CommandType.Text
                ' strSQL is still empty at this point; every branch sets CommandText again before
                ' it executes anything.
                .CommandText = strSQL
                .Transaction = trans
            End With

            With DsInsertSND.Tables("ProductSND").Rows(0)
                ' An empty Prod_id selects the insert path, which creates a new ID. Any other
                ' value is taken as an existing product to update.
                If .Item("Prod_id") = "" Then

                    ' The open connection and transaction are handed over so that ID generation
                    ' runs inside this transaction and is undone by the same rollback.
                    strProdID = mGenerateID(cnn, trans, strProdID, "Prod_ID", "SndHoProduct", "", 18, 0)
                    strSQL = "INSERT INTO SndHoProduct (PROD_ID, PROD_CODE, PROD_NAME, PROD_SHORT_NAME, "
                    strSQL &= " COMPOSITE, BATCH_ITEM, SCHEDULED, UCP, PROD_EXP_MONTH, PROD_IDENTITY, UOM, BATCH_MASK,"
                    strSQL &= "  SO_UOM, SO_UNITS, GRA_UOM, GRA_UNITS, WEIGHT, VOLUME, PROD_NEAR_EXP_MONTH, SHIPPER_ID, SHIPPER_UNITS, "

                    ' Values are matched to columns by position, so this column list and the
                    ' VALUES list below must stay in the same order. The STCK_MARGIN column takes
                    ' @STOCK_MARGIN.
                    strSQL &= " RgaUOM, RgaUnits, ISACTIVE ,PACKS_PER_CARTON , CARTON_PER_SHIPPER,STCK_MARGIN,ISCOMBI_PACK) VALUES"
                    strSQL &= " ( @PROD_ID, @PROD_CODE, @PROD_NAME, @PROD_SHORT_NAME, "
                    strSQL &= " @COMPOSITE, @BATCH_ITEM, @SCHEDULED, @UCP, @PROD_EXP_MONTH, @PROD_IDENTITY, @UOM, @BATCH_MASK,"
                    strSQL &= " @SO_UOM, @SO_UNITS, @GRA_UOM, @GRA_UNITS, @WEIGHT, @VOLUME, @PROD_NEAR_EXP_MONTH, @SHIPPER_ID, @SHIPPER_UNITS, "

                    strSQL &= " @RgaUOM, @RgaUnits, @ISACTIVE ,@PACKS_PER_CARTON , @CARTON_PER_SHIPPER, @STOCK_MARGIN, @ISCOMBI_PACK) "


                    cmd.Parameters.Clear()
                    cmd.CommandText = strSQL
                    cmd.Parameters.Add("@PROD_ID", SqlDbType.VarChar).Value = strProdID
                    cmd.Parameters.Add("@PROD_CODE", SqlDbType.VarChar).Value = .Item("PROD_CODE")
                    cmd.Parameters.Add("@PROD_NAME", SqlDbType.VarChar).Value = .Item("PROD_NAME")
                    cmd.Parameters.Add("@PROD_SHORT_NAME", SqlDbType.VarChar).Value = .Item("PROD_SHORT_NAME")
                    ' COMPOSITE and SCHEDULED are always stored as "N" for new products, whatever
                    ' the DataSet holds.
                    cmd.Parameters.Add("@COMPOSITE", SqlDbType.Char).Value = "N"
                    cmd.Parameters.Add("@BATCH_ITEM", SqlDbType.Char).Value = .Item("BATCH_ITEM")
                    cmd.Parameters.Add("@SCHEDULED", SqlDbType.Char).Value = "N"
                    cmd.Parameters.Add("@UCP", SqlDbType.Char).Value = .Item("UCP")
                    cmd.Parameters.Add("@PROD_EXP_MONTH", SqlDbType.SmallInt).Value = .Item("PROD_EXP_MONTH")
                    cmd.Parameters.Add("@PROD_IDENTITY", SqlDbType.VarChar).Value = .Item("PROD_IDENTITY")
                    cmd.Parameters.Add("@UOM", SqlDbType.Char).Value = .Item("UOM")
                    cmd.Parameters.Add("@BATCH_MASK", SqlDbType.VarChar).Value = .Item("BATCH_MASK")
                    cmd.Parameters.Add("@SO_UOM", SqlDbType.Char).Value = .Item("SO_UOM")
                    cmd.Parameters.Add("@SO_UNITS", SqlDbType.Decimal).Value = .Item("SO_UNITS")
                    cmd.Parameters.Add("@GRA_UOM", SqlDbType.Char).Value = .Item("GRA_UOM")
                    cmd.Parameters.Add("@GRA_UNITS", SqlDbType.Decimal).Value = .Item("GRA_UNITS")
                    cmd.Parameters.Add("@WEIGHT", SqlDbType.Decimal).Value = .Item("WEIGHT")
                    cmd.Parameters.Add("@VOLUME", SqlDbType.Decimal).Value = .Item("VOLUME")
                    cmd.Parameters.Add("@PROD_NEAR_EXP_MONTH", SqlDbType.SmallInt).Value = .Item("PROD_NEAR_EXP_MONTH")
                    ' SHIPPER_ID is a fixed literal with a trailing space. SHIPPER_UNITS is the
                    ' string "1", which is converted to Decimal when the command runs.
                    cmd.Parameters.Add("@SHIPPER_ID", SqlDbType.VarChar).Value = "Standard "
                    cmd.Parameters.Add("@SHIPPER_UNITS", SqlDbType.Decimal).Value = "1"

                    cmd.Parameters.Add("@RgaUOM", SqlDbType.Char).Value = .Item("RgaUOM")
                    cmd.Parameters.Add("@RgaUnits", SqlDbType.Decimal).Value = .Item("RgaUnits")
                    cmd.Parameters.Add("@ISACTIVE", SqlDbType.Char).Value = "Y"

                    cmd.Parameters.Add("@PACKS_PER_CARTON", SqlDbType.Decimal).Value = .Item("PACKS_PER_CARTON")
                    cmd.Parameters.Add("@CARTON_PER_SHIPPER", SqlDbType.Decimal).Value = .Item("CARTON_PER_SHIPPER")
                    cmd.Parameters.Add("@STOCK_MARGIN", SqlDbType.VarChar).Value = .Item("STOCK_MARGIN")
                    ' The ISCOMBI_PACK column is filled from the DataSet column named COMBIPACK.
                    cmd.Parameters.Add("@ISCOMBI_PACK", SqlDbType.Char).Value = .Item("COMBIPACK")
                    cmd.ExecuteNonQuery()

                    With DsInsertSND
                        ' On insert, every row of the Attribute table is written as it is, with no
                        ' skipping of blank IDs. This differs from the update path below.
                        For i = 0 To .Tables("Attribute").Rows.Count - 1

                            With .Tables("Attribute").Rows(i)

                                strSQL = " Insert Into SndHoProductAttribute (Prod_Id, Prod_Anal_ID, PROD_ATTB_ID) Values "
                                strSQL &= " (@Prod_Id, @Prod_Anal_ID, @PROD_ATTB_ID)"

                                cmd.Parameters.Clear()
                                cmd.CommandText = strSQL
                                cmd.Parameters.Add("@Prod_Id", SqlDbType.VarChar).Value = strProdID
                                cmd.Parameters.Add("@Prod_Anal_ID", SqlDbType.VarChar).Value = .Item("Prod_Anal_ID")
                                cmd.Parameters.Add("@PROD_ATTB_ID", SqlDbType.VarChar).Value = .Item("PROD_ATTB_ID")

                                cmd.ExecuteNonQuery()

                            End With
                        Next
                    End With

                    With DsInsertSND
                        ' Each combination row is linked to the newly generated ID, so all of
                        ' these rows belong to the product inserted above.
                        For i = 0 To .Tables("CombiProducts").Rows.Count - 1
                            With .Tables("CombiProducts").Rows(i)


                                strSQL = "INSERT INTO SndHoProductCombination (PROD_ID,COMP_PROD_ID,QTY,FREE_QTY) Values "
                                strSQL &= "(@PROD_ID, @COMP_PROD_ID, @QTY, @FREE_QTY)"
                                cmd.Parameters.Clear()
                                cmd.CommandText = strSQL
                                cmd.Parameters.Add("@PROD_ID", SqlDbType.VarChar).Value = strProdID
                                cmd.Parameters.Add("@COMP_PROD_ID", SqlDbType.VarChar).Value = .Item("COMBI_PROD_ID")
                                cmd.Parameters.Add("@QTY", SqlDbType.Decimal).Value = .Item("QTY")
                                cmd.Parameters.Add("@FREE_QTY", SqlDbType.Decimal).Value = .Item("FREE_QTY")

                                With cmd
                                    .CommandType = CommandType.Text
                                    .Connection = cnn
                                    .CommandText = strSQL
                                    .Transaction = trans
                                    .ExecuteNonQuery()
                                End With

                            End With
                        Next
                    End With

                Else

                    strSQL = ""
                    ' The ID is read from Tables(0) by index, while the insert test read
                    ' ProductSND by name. The two only match when ProductSND is the first table in
                    ' the DataSet.
                    strProdID = DsInsertSND.Tables(0).Rows(0).Item("Prod_id")
                    ' The SET list leaves out BATCH_MASK, SHIPPER_ID and SHIPPER_UNITS, so an
                    ' update keeps their stored values. COMPOSITE and SCHEDULED are written as the
                    ' literal 'N'.
                    strSQL = "UPDATE SndHoProduct SET " & _
                        " PROD_NAME = @PROD_NAME, PROD_CODE = @PROD_CODE, PROD_SHORT_NAME = @PROD_SHORT_NAME, " & _
                        " COMPOSITE = 'N', BATCH_ITEM = @BATCH_ITEM, SCHEDULED = 'N', UCP = @UCP, PROD_IDENTITY = @PROD_IDENTITY, " & _
                        " PROD_EXP_MONTH = @PROD_EXP_MONTH, UOM = @UOM, SO_UOM = @SO_UOM, SO_UNITS = @SO_UNITS, " & _
                        " GRA_UOM = @GRA_UOM, GRA_UNITS = @GRA_UNITS, WEIGHT = @WEIGHT, CARTON_PER_SHIPPER  = @CARTON_PER_SHIPPER, " & _
                        " PACKS_PER_CARTON  = @PACKS_PER_CARTON, VOLUME = @VOLUME, PROD_NEAR_EXP_MONTH = @PROD_NEAR_EXP_MONTH, RgaUoM = @RgaUOM, RgaUnits = @RgaUnits, STCK_MARGIN = @STOCK_MARGIN, ISCOMBI_PACK = @ISCOMBI_PACK, ISACTIVE = @ISACTIVE " & _
                        " WHERE PROD_ID = @PROD_ID"

                    cmd.Parameters.Clear()
                    cmd.CommandText = strSQL
                    cmd.Parameters.Add("@PROD_ID", SqlDbType.VarChar).Value = strProdID
                    cmd.Parameters.Add("@PROD_CODE", SqlDbType.VarChar).Value = .Item("PROD_CODE")
                    cmd.Parameters.Add("@PROD_NAME", SqlDbType.VarChar).Value = .Item("PROD_NAME")
                    cmd.Parameters.Add("@PROD_SHORT_NAME", SqlDbType.VarChar).Value = .Item("PROD_SHORT_NAME")
                    cmd.Parameters.Add("@COMPOSITE", SqlDbType.Char).Value = "N"
                    cmd.Parameters.Add("@BATCH_ITEM", SqlDbType.Char).Value = .Item("BATCH_ITEM")
                    cmd.Parameters.Add("@SCHEDULED", SqlDbType.Char).Value = "N"
                    cmd.Parameters.Add("@UCP", SqlDbType.Char).Value = .Item("UCP")
                    cmd.Parameters.Add("@PROD_EXP_MONTH", SqlDbType.SmallInt).Value = .Item("PROD_EXP_MONTH")
                    cmd.Parameters.Add("@PROD_IDENTITY", SqlDbType.VarChar).Value = .Item("PROD_IDENTITY")
                    cmd.Parameters.Add("@UOM", SqlDbType.Char).Value = .Item("UOM")
                    cmd.Parameters.Add("@BATCH_MASK", SqlDbType.VarChar).Value = .Item("BATCH_MASK")
                    cmd.Parameters.Add("@SO_UOM", SqlDbType.Char).Value = .Item("SO_UOM")
                    cmd.Parameters.Add("@SO_UNITS", SqlDbType.Decimal).Value = .Item("SO_UNITS")
                    cmd.Parameters.Add("@GRA_UOM", SqlDbType.Char).Value = .Item("GRA_UOM")
                    cmd.Parameters.Add("@GRA_UNITS", SqlDbType.Decimal).Value = .Item("GRA_UNITS")
                    cmd.Parameters.Add("@WEIGHT", SqlDbType.Decimal).Value = .Item("WEIGHT")
                    cmd.Parameters.Add("@VOLUME", SqlDbType.Decimal).Value = .Item("VOLUME")
                    cmd.Parameters.Add("@PROD_NEAR_EXP_MONTH", SqlDbType.SmallInt).Value = .Item("PROD_NEAR_EXP_MONTH")
                    cmd.Parameters.Add("@SHIPPER_ID", SqlDbType.VarChar).Value = "Standard "
                    cmd.Parameters.Add("@SHIPPER_UNITS", SqlDbType.Decimal).Value = "1"

                    cmd.Parameters.Add("@RgaUOM", SqlDbType.Char).Value = .Item("RgaUOM")
                    cmd.Parameters.Add("@RgaUnits", SqlDbType.Decimal).Value = .Item("RgaUnits")
                    ' ISACTIVE is bound to "Y", so saving an existing product always marks it
                    ' active again.
                    cmd.Parameters.Add("@ISACTIVE", SqlDbType.Char).Value = "Y"

                    cmd.Parameters.Add("@PACKS_PER_CARTON", SqlDbType.Decimal).Value = .Item("PACKS_PER_CARTON")
                    cmd.Parameters.Add("@CARTON_PER_SHIPPER", SqlDbType.Decimal).Value = .Item("CARTON_PER_SHIPPER")
                    cmd.Parameters.Add("@STOCK_MARGIN", SqlDbType.VarChar).Value = .Item("STOCK_MARGIN")
                    cmd.Parameters.Add("@ISCOMBI_PACK", SqlDbType.Char).Value = .Item("COMBIPACK")

                    cmd.ExecuteNonQuery()

                    ''save attrribute
                    strSQL = " Delete SndHoProductAttribute where Prod_ID = @Prod_ID"
                    ' Attributes are replaced rather than merged: all stored rows for the product
                    ' are deleted before the current set is inserted. For example, three stored
                    ' rows and a view of two rows, one with a blank Prod_Anal_ID, leave exactly
                    ' one attribute after the save.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add("@Prod_ID", SqlDbType.VarChar).Value = strProdID
                    With cmd
                        .Connection = cnn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = trans
                        .ExecuteNonQuery()

                    End With

                    ' This reads Tables(1) by index through its DefaultView. The default view
                    ' shows only current rows, so rows marked Deleted are never visited here.
                    For i = 0 To DsInsertSND.Tables(1).DefaultView.Count - 1
                        ' A Prod_Anal_ID that is blank after trimming skips the row. The ID and
                        ' both attribute values are trimmed before they are bound.
                        If Trim(DsInsertSND.Tables(1).DefaultView(i)("Prod_Anal_ID")) = "" Then
                        Else
                            strSQL = " Insert Into SndHoProductAttribute (Prod_Id, Prod_Anal_ID, PROD_ATTB_ID) Values( "
                            strSQL &= "@Prod_Id, "
                            strSQL &= "@Prod_Anal_ID, "
                            strSQL &= "@PROD_ATTB_ID"
                            strSQL &= ")"
                            cmd.Parameters.Clear()
                            cmd.Parameters.Add("@Prod_Id", SqlDbType.VarChar).Value = Trim(strProdID)
                            cmd.Parameters.Add("@Prod_Anal_ID", SqlDbType.VarChar).Value = Trim(DsInsertSND.Tables(1).DefaultView(i)("Prod_Anal_ID"))
                            cmd.Parameters.Add("@PROD_ATTB_ID", SqlDbType.VarChar).Value = Trim(DsInsertSND.Tables(1).DefaultView(i)("PROD_ATTB_ID"))
                            With cmd
                                .Connection = cnn
                                .CommandType = CommandType.Text
                                .CommandText = strSQL
                                .Transaction = trans
                                .ExecuteNonQuery()
                            End With

                        End If

                    Next

                    'replace with new combiproduct 

                    strSQL = " Delete SndHoProductCombination where Prod_ID = @Prod_ID"
                    ' Combination rows are also replaced wholesale. Leaving out this delete would
                    ' duplicate existing rows, or keep rows the user removed.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add("@Prod_ID", SqlDbType.VarChar).Value = strProdID

                    With cmd
                        .Connection = cnn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = trans
                        .ExecuteNonQuery()

                    End With

                    ' Unlike the attribute loop, this reads Rows directly, so rows marked Deleted in
                    ' the table are skipped here.
                    For i = 0 To DsInsertSND.Tables("CombiProducts").Rows.Count - 1

                        ' OrElse short-circuits, so COMBI_PROD_ID is never read from a Deleted
                        ' row; reading a deleted row's current value throws. The RowState test
                        ' must therefore stay first.
                        If DsInsertSND.Tables("CombiProducts").Rows(i).RowState = DataRowState.Deleted OrElse Trim(DsInsertSND.Tables("CombiProducts").Rows(i)("COMBI_PROD_ID")) = "" Then

                        Else

                            strSQL = "INSERT INTO SndHoProductCombination (PROD_ID,COMP_PROD_ID,QTY,FREE_QTY) Values ( "
                            strSQL &= "@PROD_ID,"
                            strSQL &= "@COMP_PROD_ID,"
                            strSQL &= "@QTY,"
                            strSQL &= "@FREE_QTY)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.Add("@PROD_ID", SqlDbType.VarChar).Value = Trim(strProdID)
                            ' The blank test trims COMBI_PROD_ID, but the value bound here is the
                            ' raw column value. QTY and FREE_QTY are converted to Decimal when the
                            ' command runs.
                            cmd.Parameters.Add("@COMP_PROD_ID", SqlDbType.VarChar).Value = DsInsertSND.Tables("CombiProducts").Rows(i)("COMBI_PROD_ID")
                            cmd.Parameters.Add("@QTY", SqlDbType.Decimal).Value = DsInsertSND.Tables("CombiProducts").Rows(i)("QTY")
                            cmd.Parameters.Add("@FREE_QTY", SqlDbType.Decimal).Value = DsInsertSND.Tables("CombiProducts").Rows(i)("FREE_QTY")
                            With cmd
                                .CommandType = CommandType.Text
                                .Connection = cnn
                                .CommandText = strSQL
                                .Transaction = trans
                                .ExecuteNonQuery()
                            End With
                        End If
                    Next


                End If

            End With

            ' Nothing is committed until every insert, update and delete above has succeeded, so a
            ' failure part-way through leaves neither the product nor its child rows changed.
            trans.Commit()
            ' On insert this is the generated ID; on update it is the Prod_id taken from
            ' Tables(0).
            SaveProductSND = strProdID
        Catch Ex As Exception
            ' Undoes every statement run on this transaction, including the work of mGenerateID,
            ' because it was given the same transaction.
            trans.Rollback()
            ' A caller never receives this value, because the stored exception is rethrown below
            ' after cleanup.
            SaveProductSND = "Error"
            Exception = Ex
        End Try

        ' Runs on both success and failure, so the connection is released before any exception
        ' leaves the method.
        If cnn.State = ConnectionState.Open Then cnn.Close()
        cnn = Nothing
        DsInsertSND = Nothing
        trans = Nothing

        If Not Exception Is Nothing Then
            ' Only the message, this class's type name and the failing method name are carried on.
            ' The original exception is not attached as an inner exception, so its stack trace is
            ' not kept.
            Throw New ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        End If
        Exception = Nothing


    End Function


End Class
