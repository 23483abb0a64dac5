' Reads and rewrites purchase order data for the dsPurchaseOrder class through ADO.NET SQL
' commands. ReceivedQtyofProduct looks up one product line's received quantity. UpdateData
' rewrites a purchase order inside one read-committed transaction: the document header, the order
' header, and its charges, indents and product lines. It also passes the same connection,
' transaction and command to InsertPoDetails, insertCCAnalysis, InsertAdvancePayment and
' UpdateDocumentTracking. QuoProductSchemaRS and AddRowtoDataTableQuo copy quotation detail rows
' into a new all-string table, with each value already written as quoted SQL text. Each method
' catches any exception and rethrows it as an ApplicationException carrying the message, the class
' name and the failing method's name, closing its connection first where it has one.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient


Partial Public Class dsPurchaseOrder


    ''' <summary>
    ''' Returns the ReceivedQuantity of one PurchaseOrderProduct row as a string. A blank or
    ''' all-space ID returns "0" without touching the database.
    ''' </summary>
    Public Function ReceivedQtyofProduct(ByVal strPOProductID As String) As String

        Dim dsRecQty As DataSet = New DataSet

        Dim strRecdQty As String

        Dim inOutDataAdapter As New SqlClient.SqlDataAdapter
        Dim inOutSqlCommand As New SqlClient.SqlCommand
        Dim dataBaseAccessSystem As New DataBaseAccessSystem

        Dim dbConnection As SqlConnection = dataBaseAccessSystem.dbConnection

        Dim strSqlQueryString As String

        Dim aException As Exception = Nothing

        Try
            ' Trim makes an ID of only spaces count as blank, so that case also takes the "0"
            ' branch.
            If Trim(strPOProductID) <> "" Then

                strSqlQueryString = "Select [ReceivedQuantity] From [PurchaseOrderProduct] "
                strSqlQueryString = strSqlQueryString & "Where PurchaseOrderProductID = @PurchaseOrderProductID "

                With inOutSqlCommand
                    .CommandType = CommandType.Text
                    .CommandText = strSqlQueryString
                    .Connection = dbConnection
                    .Parameters.AddWithValue("@PurchaseOrderProductID", strPOProductID)

                End With

                ' When the connection is Nothing, Fill is skipped and the DataSet stays empty.
                ' Tables(0) below then throws, and the error surfaces as the ApplicationException
                ' at the end.
                If Not IsNothing(inOutSqlCommand.Connection) Then
                    inOutDataAdapter.SelectCommand = inOutSqlCommand
                    ' The adapter opens a closed connection for the fill and restores its prior
                    ' state afterwards. The explicit close below covers a connection that arrived
                    ' already open.
                    inOutDataAdapter.Fill(dsRecQty, "RevQty")
                End If

                ' Only the first matching row is read. With no match, Rows(0) throws. A DBNull
                ' quantity fails the implicit conversion to String (Option Strict Off). Either
                ' case ends in the rethrow below.
                strRecdQty = dsRecQty.Tables(0).Rows(0).Item("ReceivedQuantity")

            Else
                ' The integer 0 is converted implicitly to the string "0".
                strRecdQty = 0
            End If

        Catch exc As Exception
            aException = exc
        End Try

        ' The connection is closed before any rethrow, so a failed lookup does not leave it open.
        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If

        dbConnection = Nothing
        dataBaseAccessSystem = Nothing

        If Not aException Is Nothing Then
            ' Only the message, the class name and TargetSite.Name (the method where the original
            ' exception arose, possibly a library method) are carried over. A caller sees, for
            ' example, the message followed by "dsPurchaseOrder:Fill" on a new line.
            Throw New System.ApplicationException(aException.Message + ControlChars.NewLine + TypeName(Me) + ":" + aException.TargetSite.Name)
        End If

        aException = Nothing

        Return strRecdQty
    End Function

    ''' <summary>
    ''' Rewrites an existing purchase order from DsInsert and returns "Document Number: &lt;n&gt;
    ''' Updated Successfully", where &lt;n&gt; is the last Document row's UserDocumentNumber.
    ''' Product lines are not patched: they are deleted and reinserted. Any failure rolls the whole
    ''' transaction back and is rethrown.
    ''' </summary>
    Public Function UpdateData(ByVal DsInsert As DataSet, ByVal txtDocumentNo As String, ByVal txtOrderNo As String, ByVal txtAmndtNo As String, ByVal mstrDeleteRow As String, ByVal mstrDeleteRow1 As String, ByVal gstrLocCode As String, ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrUserName As String, ByVal gstrIsHOF As String, ByVal gstrFinanialYear As String) As String


        Dim DocNumber As String
        Dim strSQLString As String
        Dim drDocument As DataRow
        Dim drPurchaseOrder As DataRow

        Dim strDocID As String
        Dim ptoDocID As String

        Dim strPOUniqueID As String
        Dim strCustID As String
        Dim strDocName As String
        Dim strOK As String
        Dim strPreviousID As String
        Dim aException As Exception = Nothing
        Dim dblNRValue As Double
        Dim nr As Integer
        Dim i As Integer
        Dim dataBaseAccessSystem As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim mgarsaLor As dsMiscelleanous = New dsMiscelleanous
        Dim sqlCommand As SqlCommand = New SqlCommand
        Dim dbConnection As SqlConnection = dataBaseAccessSystem.dbConnection
        ' BeginTransaction needs the connection to be open already. Every statement below, and the
        ' helper calls, share this one command object, which carries this transaction.
        Dim SQLTransactionU As SqlTransaction = dbConnection.BeginTransaction(IsolationLevel.ReadCommitted)

        Try
            strDocID = ""
            ' strDocID and ptoDocID are trimmed once and used as the key for every row in every
            ' table, whatever IDs the rows themselves hold.
            strDocID = Trim(txtDocumentNo)

            ptoDocID = ""
            ptoDocID = Trim(txtOrderNo)

            ' Updates, deletes and reinsertion run only when DsInsert has Document rows. Otherwise
            ' only the advance payment step can run. DsInsert must contain a "Document" table, or
            ' this line throws.
            If DsInsert.Tables("Document").Rows.Count <> 0 Then


                ' Each Document row runs its own UPDATE. DocNumber ends up holding the last row's
                ' number, which goes into the success message.
                For Each drDocument In DsInsert.Tables("Document").Rows

                    DocNumber = drDocument.Item("UserDocumentNumber")

                    strSQLString = " UPDATE Document SET DocumentDate = @DocumentDate"
                    sqlCommand.Parameters.AddWithValue("@DocumentDate", CDate(drDocument.Item("DocumentDate")).Date)

                    strSQLString = strSQLString & ", Remarks = @Remarks"
                    sqlCommand.Parameters.AddWithValue("@Remarks", IIf(Trim(drDocument.Item("Remarks")) <> "", Trim(CStr(drDocument.Item("Remarks"))), DBNull.Value))


                    strSQLString = strSQLString & " where UserDocumentNumber = @UserDocumentNumber"
                    ' A blank UserDocumentNumber is sent as DBNull. An equality test against NULL
                    ' matches no row, so nothing is updated.
                    sqlCommand.Parameters.AddWithValue("@UserDocumentNumber", IIf(Trim(drDocument.Item("UserDocumentNumber")) <> "", Trim(drDocument.Item("UserDocumentNumber")), DBNull.Value))

                    strSQLString = strSQLString & " and PreparedBy = @UserName"
                    ' PreparedBy and IssuedBy must both equal the current user. SQL Server allows
                    ' one @UserName parameter to be referenced twice. If no row matches every
                    ' condition, nothing changes and no error is raised.
                    strSQLString = strSQLString & " and IssuedBy = @UserName"
                    ' A Nothing user name is sent as an empty string rather than NULL.
                    sqlCommand.Parameters.AddWithValue("@UserName", If(gstrUserName, ""))
                    strSQLString = strSQLString & " and CompanyID =  @CompanyID"
                    sqlCommand.Parameters.AddWithValue("@CompanyID", drDocument.Item("CompanyID").ToString())
                    strSQLString = strSQLString & " and LocationID =@LocationID"
                    sqlCommand.Parameters.AddWithValue("@LocationID", drDocument.Item("LocationID").ToString())
                    strSQLString = strSQLString & " and LOBID =@LOBID"
                    sqlCommand.Parameters.AddWithValue("@LOBID", drDocument.Item("LOBID").ToString())
                    strSQLString = strSQLString & " and YearID = @YearID"
                    sqlCommand.Parameters.AddWithValue("@YearID", drDocument.Item("YearID").ToString())


                    strSQLString = strSQLString & " and  DocumentType = 'PO'"

                    strSQLString = strSQLString & " and Document.DocumentID = @DocumentID"
                    sqlCommand.Parameters.AddWithValue("@DocumentID", strDocID)

                    With sqlCommand
                        .Connection = dbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strSQLString
                        .Transaction = SQLTransactionU
                        .ExecuteNonQuery()
                        ' Clearing here lets the next statement re-add the same parameter names.
                        ' Otherwise it would also carry this statement's parameters.
                        .Parameters.Clear()
                    End With
                Next drDocument


                ' Every PODetails row updates the same PurchaseOrderID (ptoDocID), so with several
                ' rows the last one's values remain.
                For Each drPurchaseOrder In DsInsert.Tables("PODetails").Rows
                    strSQLString = " UPDATE PurchaseOrder SET PurchaseOrderDefinationID = @PurchaseOrderDefinationID"
                    sqlCommand.Parameters.AddWithValue("@PurchaseOrderDefinationID", drPurchaseOrder.Item("PurchaseOrderDefinationID").ToString())

                    strSQLString = strSQLString & ", AmendmentNo = @AmendmentNo"
                    sqlCommand.Parameters.AddWithValue("@AmendmentNo", IIf(Trim(txtAmndtNo) <> "", Trim(txtAmndtNo), DBNull.Value))

                    strSQLString = strSQLString & ", RefNo = @RefNo"
                    sqlCommand.Parameters.AddWithValue("@RefNo", IIf(Trim(drPurchaseOrder.Item("RefNo")) <> "", Trim(CStr(drPurchaseOrder.Item("RefNo"))), DBNull.Value))
                    strSQLString = strSQLString & ", AccountID = @AccountID"
                    sqlCommand.Parameters.AddWithValue("@AccountID", drPurchaseOrder.Item("AccountID").ToString())

                    strSQLString = strSQLString & ", AddressID = @AddressID"
                    ' AddressID, TransportID and PaymentTermsID are passed as the raw column
                    ' objects, so DBNull reaches SQL as NULL. Most other fields go through
                    ' ToString.
                    sqlCommand.Parameters.AddWithValue("@AddressID", drPurchaseOrder.Item("AddressID"))

                    strSQLString = strSQLString & ", TransportID =  @TransportID"
                    sqlCommand.Parameters.AddWithValue("@TransportID", drPurchaseOrder.Item("TransportID"))
                    strSQLString = strSQLString & ", PaymentTerms = @PaymentTerms"
                    sqlCommand.Parameters.AddWithValue("@PaymentTerms", drPurchaseOrder.Item("PaymentTerms").ToString())
                    strSQLString = strSQLString & ", PaymentTermsID = @PaymentTermsID"
                    sqlCommand.Parameters.AddWithValue("@PaymentTermsID", drPurchaseOrder.Item("PaymentTermsID"))

                    strSQLString = strSQLString & ", DeliveryInstructions = @DeliveryInstructions"
                    sqlCommand.Parameters.AddWithValue("@DeliveryInstructions", drPurchaseOrder.Item("DeliveryInstructions").ToString())
                    strSQLString = strSQLString & ", SuppApprvdProducts = @SuppApprvdProducts"
                    sqlCommand.Parameters.AddWithValue("@SuppApprvdProducts", drPurchaseOrder.Item("SuppApprvdProducts").ToString())
                    ' An empty ProductTypeID writes a literal NULL and adds no parameter. The
                    ' parameter list therefore differs between the two branches.
                    If drPurchaseOrder.Item("ProductTypeID") = "" Then
                        strSQLString = strSQLString & ", ProductTypeID = NULL"
                    Else
                        strSQLString = strSQLString & ", ProductTypeID = @ProductTypeID"
                        sqlCommand.Parameters.AddWithValue("@ProductTypeID", drPurchaseOrder.Item("ProductTypeID").ToString())
                    End If
                    strSQLString = strSQLString & ", SpecialInstructions =  @SpecialInstructions"
                    sqlCommand.Parameters.AddWithValue("@SpecialInstructions", drPurchaseOrder.Item("SpecialInstructions").ToString())

                    strSQLString = strSQLString & ", CreditDays =  @CreditDays"
                    sqlCommand.Parameters.AddWithValue("@CreditDays", drPurchaseOrder.Item("CreditDays").ToString())
                    strSQLString = strSQLString & ", AcknowledgementRemarks =  @AcknowledgementRemarks"
                    sqlCommand.Parameters.AddWithValue("@AcknowledgementRemarks", drPurchaseOrder.Item("AcknowledgementRemarks").ToString())

                    ' gConstMinimumDate marks an unset date and is written as NULL. Any other date
                    ' is sent as a date parameter, without its time of day.
                    If CDate(drPurchaseOrder.Item("ValidFromDate")) = gConstMinimumDate Then
                        strSQLString = strSQLString & ", ValidFromDate =  NULL"
                    Else
                        strSQLString = strSQLString & ", ValidFromDate =  @ValidFromDate"
                        sqlCommand.Parameters.AddWithValue("@ValidFromDate", CDate(drPurchaseOrder.Item("ValidFromDate")).Date)
                    End If
                    If CDate(drPurchaseOrder.Item("ValidUptodate")) = gConstMinimumDate Then
                        strSQLString = strSQLString & ", ValidUptodate =  NULL"
                    Else
                        strSQLString = strSQLString & ", ValidUptodate =  @ValidUptodate"
                        sqlCommand.Parameters.AddWithValue("@ValidUptodate", CDate(drPurchaseOrder.Item("ValidUptodate")).Date)
                    End If

                    strSQLString = strSQLString & ", isServicePO =  @IsServicePO"
                    sqlCommand.Parameters.AddWithValue("@IsServicePO", drPurchaseOrder.Item("IsServicePO").ToString())

                    strSQLString = strSQLString & " where PurchaseOrder.PurchaseOrderID = @PurchaseOrderID"
                    sqlCommand.Parameters.AddWithValue("@PurchaseOrderID", ptoDocID)

                    With sqlCommand
                        .Connection = dbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strSQLString
                        .Transaction = SQLTransactionU
                        .ExecuteNonQuery()
                        .Parameters.Clear()
                    End With
                    ' Runs once per PODetails row with the whole DsInsert. The command still has
                    ' this connection and transaction set from the With block above.
                    insertCCAnalysis(DsInsert, ptoDocID, sqlCommand)

                Next drPurchaseOrder

                ' Child rows are removed before PurchaseOrderProduct: charges first, then indents,
                ' then the product lines themselves.
                strSQLString = "DELETE FROM PurchaseOrderProductCharge WHERE PurchaseOrderID =@PurchaseOrderID"
                sqlCommand.Parameters.AddWithValue("@PurchaseOrderID", ptoDocID)
                With sqlCommand
                    .Connection = dbConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSQLString
                    .Transaction = SQLTransactionU
                    .ExecuteNonQuery()
                    .Parameters.Clear()
                End With

                ' Indents are found through their product lines, so this must run before the
                ' PurchaseOrderProduct delete below. Afterwards the subquery would find nothing
                ' and the indents would remain.
                strSQLString = "delete from PurchaseOrderProductIndent Where PurchaseOrderProductID in (Select PurchaseOrderProductID from PurchaseOrderProduct WHERE PurchaseOrderID=@PurchaseOrderID) "
                sqlCommand.Parameters.AddWithValue("@PurchaseOrderID", ptoDocID)
                With sqlCommand
                    .Connection = dbConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSQLString
                    .Transaction = SQLTransactionU
                    .ExecuteNonQuery()
                    .Parameters.Clear()
                End With


                strSQLString = "DELETE FROM PurchaseOrderProduct WHERE PurchaseOrderID=@PurchaseOrderID"
                sqlCommand.Parameters.AddWithValue("@PurchaseOrderID", ptoDocID)
                With sqlCommand
                    .Connection = dbConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSQLString
                    .Transaction = SQLTransactionU
                    .ExecuteNonQuery()
                    .Parameters.Clear()
                End With


                ' Rebuilds the product lines just deleted from DsInsert, on the same transaction
                ' and command, with the "New" mode argument.
                InsertPoDetails(DsInsert, ptoDocID, dbConnection, SQLTransactionU, sqlCommand, "New")

            End If

            ' This step runs even when the Document table is empty. It still uses the trimmed
            ' order number as the key.
            If DsInsert.Tables.Contains("Advance") = True Then
                InsertAdvancePayment(DsInsert, ptoDocID, dbConnection, SQLTransactionU, sqlCommand)
            End If


            ' After For Each, drDocument keeps the last Document row. It is Nothing only when that
            ' table had no rows, and tracking is then skipped. The tracking call uses that last
            ' row's DocumentDate.
            If Not drDocument Is Nothing Then Call UpdateDocumentTracking(strDocID, "Update", drDocument.Item("DocumentDate"), gstrUserName, sqlCommand)

            ' Nothing is committed until every update, delete, reinsertion and helper call has
            ' succeeded.
            SQLTransactionU.Commit()

            strOK = "Document Number: " & DocNumber & " Updated Successfully"

        Catch exc As Exception
            ' strOK is filled here, but the exception is rethrown below, so a caller never
            ' receives this text as a return value.
            strOK = exc.Message
            ' Undoes every statement run on this transaction, including the deletes of product
            ' lines.
            SQLTransactionU.Rollback()
            aException = exc

        End Try

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If

        dbConnection = Nothing
        dataBaseAccessSystem = Nothing

        If Not aException Is Nothing Then
            Throw New System.ApplicationException(aException.Message + ControlChars.NewLine + TypeName(Me) + ":" + aException.TargetSite.Name)
        End If

        aException = Nothing

        Return strOK
    End Function

    ''' <summary>
    ''' Builds a new DataSet holding one "QuoProducts" table and fills it from dstPO's "QuoDetails"
    ''' view via AddRowtoDataTableQuo. It returns the filled DataSet.
    ''' </summary>
    Public Function QuoProductSchemaRS(ByVal dstPO As DataSet) As DataSet

        Dim dstQuoroductSchema As DataSet = New DataSet

        Dim DTNewQuoProducts As DataTable = New DataTable

        Dim aException As Exception = Nothing
        Dim dsProdSchema As DataSet

        Try
            If dstQuoroductSchema.Tables.Count = 0 Then

                ' All 16 columns are strings because each value is stored as ready-made SQL text,
                ' either quoted or the word Null.
                With DTNewQuoProducts.Columns
                    .Add("ProductID", Type.GetType("System.String"))
                    .Add("StandardID", Type.GetType("System.String"))
                    .Add("ChargeID", Type.GetType("System.String"))
                    .Add("ChargeName", Type.GetType("System.String"))
                    .Add("ChargeBasis", Type.GetType("System.String"))
                    .Add("ChargePosition", Type.GetType("System.String"))
                    .Add("Effect", Type.GetType("System.String"))
                    .Add("FormulaID", Type.GetType("System.String"))
                    .Add("FormulaName", Type.GetType("System.String"))
                    .Add("ChargeValue", Type.GetType("System.String"))
                    .Add("ChargeOn", Type.GetType("System.String"))
                    .Add("Quantity", Type.GetType("System.String"))
                    .Add("Netvalue", Type.GetType("System.String"))
                    .Add("BasicPrice", Type.GetType("System.String"))
                    .Add("LandedCost", Type.GetType("System.String"))
                    .Add("QuotationID", Type.GetType("System.String"))
                End With

                DTNewQuoProducts.TableName = "QuoProducts"
                dstQuoroductSchema.Tables.Add(DTNewQuoProducts)

                ' AddRowtoDataTableQuo fills and returns this same DataSet. ChargePosition is
                ' never assigned there, so it stays DBNull in every row.
                dsProdSchema = AddRowtoDataTableQuo(dstQuoroductSchema, dstPO)

            End If

        Catch exc As Exception
            aException = exc
        End Try

        If Not aException Is Nothing Then
            Throw New System.ApplicationException(aException.Message + ControlChars.NewLine + TypeName(Me) + ":" + aException.TargetSite.Name)
        End If

        aException = Nothing

        ' If the copy fails, the exception is rethrown above and this line is not reached.
        Return dsProdSchema
    End Function
    ''' <summary>
    ''' Appends one QuoProducts row per visible QuoDetails row and returns the same
    ''' dstQuoroductSchema object it was given, changed in place.
    ''' </summary>
    Public Function AddRowtoDataTableQuo(ByVal dstQuoroductSchema As DataSet, ByVal dstPO As DataSet) As DataSet
        Dim ProductIndex As Integer
        Dim drPOProduct As DataRow
        Dim drQuoProduct As DataRowView
        Dim aException As Exception = Nothing

        Try

            ' DefaultView applies any RowFilter or Sort the caller set on QuoDetails, so only
            ' visible rows are copied, in view order.
            If dstPO.Tables("QuoDetails").DefaultView.Count > 0 Then

                For ProductIndex = 0 To dstPO.Tables("QuoDetails").DefaultView.Count - 1

                    drPOProduct = dstQuoroductSchema.Tables("QuoProducts").NewRow

                    With drPOProduct

                        drQuoProduct = dstPO.Tables("QuoDetails").DefaultView.Item(ProductIndex)
                        ' Each value is wrapped in single quotes, or replaced by the text "Null"
                        ' when DBNull. For example, ProductID P01 becomes 'P01', and a missing
                        ' StandardID becomes Null.
                        .Item("ProductID") = IIf(Not IsDBNull(drQuoProduct.Item("ProductID")), "'" & drQuoProduct.Item("ProductID") & "'", "Null")
                        .Item("StandardID") = IIf(Not IsDBNull(drQuoProduct.Item("StandardID")), "'" & drQuoProduct.Item("StandardID") & "'", "Null")
                        ' Source and target names differ: PurchaseChargeID goes to ChargeID, and
                        ' Basis goes to ChargeBasis.
                        .Item("ChargeID") = IIf(Not IsDBNull(drQuoProduct.Item("PurchaseChargeID")), "'" & drQuoProduct.Item("PurchaseChargeID") & "'", "Null")
                        .Item("ChargeName") = IIf(Not IsDBNull(drQuoProduct.Item("ChargeName")), "'" & drQuoProduct.Item("ChargeName") & "'", "Null")
                        .Item("ChargeBasis") = IIf(Not IsDBNull(drQuoProduct.Item("Basis")), "'" & drQuoProduct.Item("Basis") & "'", "Null")
                        .Item("FormulaID") = IIf(Not IsDBNull(drQuoProduct.Item("PurchaseChargeFormulaID")), "'" & drQuoProduct.Item("PurchaseChargeFormulaID") & "'", "Null")
                        .Item("FormulaName") = IIf(Not IsDBNull(drQuoProduct.Item("FormulaName")), "'" & drQuoProduct.Item("FormulaName") & "'", "Null")

                        ' ChargeRate goes into ChargeValue, while the source's ChargeValue goes
                        ' into Netvalue below.
                        .Item("ChargeValue") = IIf(Not IsDBNull(drQuoProduct.Item("ChargeRate")), "'" & drQuoProduct.Item("ChargeRate") & "'", "Null")

                        .Item("ChargeOn") = IIf(Not IsDBNull(drQuoProduct.Item("ChargeOn")), "'" & drQuoProduct.Item("ChargeOn") & "'", "Null")

                        .Item("Quantity") = IIf(Not IsDBNull(drQuoProduct.Item("Quantity")), "'" & drQuoProduct.Item("Quantity") & "'", "Null")
                        .Item("Netvalue") = IIf(Not IsDBNull(drQuoProduct.Item("ChargeValue")), "'" & drQuoProduct.Item("ChargeValue") & "'", "Null")

                        ' IsAdd is stored as Effect, quoted like the other fields.
                        .Item("Effect") = IIf(Not IsDBNull(drQuoProduct.Item("IsAdd")), "'" & drQuoProduct.Item("IsAdd") & "'", "Null")

                        .Item("BasicPrice") = IIf(Not IsDBNull(drQuoProduct.Item("BasicPrice")), "'" & drQuoProduct.Item("BasicPrice") & "'", "Null")

                        .Item("LandedCost") = IIf(Not IsDBNull(drQuoProduct.Item("LandedCost")), "'" & drQuoProduct.Item("LandedCost") & "'", "Null")

                        .Item("QuotationID") = IIf(Not IsDBNull(drQuoProduct.Item("QuotationID")), "'" & drQuoProduct.Item("QuotationID") & "'", "Null")

                    End With

                    dstQuoroductSchema.Tables("QuoProducts").Rows.Add(drPOProduct)
                    ' Clears any filter on the target view after each add, so every copied row
                    ' stays visible.
                    dstQuoroductSchema.Tables("QuoProducts").DefaultView.RowFilter = ""

                Next ProductIndex

            End If

            Return dstQuoroductSchema

        Catch exc As Exception

            ' A message box is shown before the rethrow, so a failure here both interrupts the
            ' user and raises an ApplicationException.
            MsgBox(exc.Message)
            aException = exc

        End Try

        If Not aException Is Nothing Then
            Throw New System.ApplicationException(aException.Message + ControlChars.NewLine + TypeName(Me) + ":" + aException.TargetSite.Name)
        End If

        aException = Nothing

    End Function
End Class
