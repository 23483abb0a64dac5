Imports System.Data.SqlClient
Imports System.Data
Imports System

Partial Public Class dsPurchaseOrder
    ''' <summary>
    ''' Approves a purchase order in one transaction: it stamps the approving user on the document,
    ''' records an "Approve" tracking entry, then marks the order header and all its product lines
    ''' 'Approved'. Either all of these writes commit together or all are rolled back, and a failure
    ''' reaches the caller as an ApplicationException.
    ''' </summary>
    Public Function ApproveOrder(ByVal strDocumentID As String, ByVal strPurchaseOrderID As String, ByVal strUserName As String, ByVal dLogindate As Date) As String
        Dim mobjDataBaseAccess As New DataBaseAccessSystem
        Dim mobjSqlConn As SqlConnection = mobjDataBaseAccess.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must return one already
        ' opened; every command below is enlisted in this transaction.
        Dim mobjSqlTrans As SqlTransaction = mobjSqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim mobjDataAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim mobjException As Exception = Nothing
        Dim MstrResult As String
        Try
            Dim strQuery As String = ""

            strQuery = ""
            ' Only a row whose DocumentType is 'PO' is touched, so an ID that belongs to another
            ' document type updates zero rows without raising an error.
            strQuery = " UPDATE Document SET ApprovedBy = @UserName"
            strQuery = strQuery & " where  DocumentType = 'PO'"
            strQuery = strQuery & " and Document.DocumentID = @DocumentID"
            With mobjSqlCommand
                .Connection = mobjSqlConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = mobjSqlTrans
                .Parameters.Clear()
                ' A Nothing argument is sent as an empty string rather than as a missing parameter
                ' value, which would make the command fail.
                .Parameters.AddWithValue("@UserName", If(strUserName, ""))
                .Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With
            ' The tracking step gets the same command object, which still carries this connection
            ' and transaction, with its parameters already cleared for reuse.
            UpdateDocumentTracking(strDocumentID, "Approve", dLogindate, strUserName, mobjSqlCommand)

            strQuery = ""
            ' The header status and the line status are set by separate statements, both keyed by
            ' the same PurchaseOrderID.
            strQuery = " Update PurchaseOrder set Status = 'Approved' where "
            strQuery = strQuery & " PurchaseOrderID = @PurchaseOrderID"
            With mobjSqlCommand
                .Connection = mobjSqlConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = mobjSqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@PurchaseOrderID", If(strPurchaseOrderID, ""))
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

            strQuery = ""
            ' Every product line of the order is set to 'Approved', not only the lines that still
            ' have quantity open.
            strQuery = " Update PurchaseOrderProduct set Status = 'Approved' where "
            strQuery = strQuery & " PurchaseOrderID = @PurchaseOrderID"
            With mobjSqlCommand
                .Connection = mobjSqlConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = mobjSqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@PurchaseOrderID", If(strPurchaseOrderID, ""))
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

            ' Commit runs only after all three updates and the tracking call have finished, so a
            ' failure in any one of them leaves nothing half applied.
            mobjSqlTrans.Commit()
        Catch ex As Exception
            MstrResult = "Aprove" & ex.Message
            ' The error text is kept in MstrResult, but the saved exception is rethrown further
            ' down, so that text is never returned to the caller.
            mobjSqlTrans.Rollback()
            mobjException = ex
        End Try
        ' The connection is closed on both the success path and the failure path before the error
        ' is rethrown.
        If mobjSqlConn.State = ConnectionState.Open Then
            mobjSqlConn.Close()
        End If
        mobjSqlConn = Nothing
        mobjDataBaseAccess = Nothing
        ' The wrapped message adds the class name and the name of the method that threw, taken
        ' from TargetSite.
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & ControlChars.NewLine & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
            Return MstrResult
        End If
    End Function


    ''' <summary>
    ''' Spreads a purchase order quantity over the product's open indent lines, earliest
    ''' RequiredDate first, by raising each line's POQuantity. It runs on the caller's connection
    ''' and transaction and neither commits nor closes them, so the caller decides whether the
    ''' changes are kept.
    ''' </summary>
    Public Function UpdatePOQty(ByVal strProductID As String, ByVal dblPOQuantity As String, ByVal sqltrans As SqlTransaction, ByVal ObjConn As SqlConnection, ByVal gStrLocCode As String, ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrFinancialYear As String, ByVal gstrUserName As String, ByVal gstrIsHOF As String) As String
        Dim mObjDtSet As New DataSet()
        Dim mObjSqlDtAdapter As New SqlDataAdapter
        Dim mObjSqlCmd As New SqlCommand
        Dim objMisc As New dsMiscelleanous
        Dim dblPOQty As Double
        Dim dblQty As Double
        Dim mObjException As Exception = Nothing
        Dim MstrResult As String
        Dim strDTrack As String
        Try
            Dim strSql As String
            With Me
                ' The quantity arrives as a string; CDbl throws on text that is not numeric, and
                ' that error is rethrown as an ApplicationException.
                dblPOQty = CDbl(dblPOQuantity)
                strSql = ""
                ' Only lines with open quantity (Quantity − POQuantity > 0) that are not 'Closed'
                ' are fetched, ordered by RequiredDate so the earliest requirement is filled
                ' first.
                strSql = " Select * from PurchaseIndentProduct where "
                strSql = strSql & " PurchaseIndentProduct.ProductID = @ProductID And "
                strSql = strSql & " (PurchaseIndentProduct.Quantity - PurchaseIndentProduct.POQuantity > 0) AND (PurchaseIndentProduct.Status <> 'Closed') Order by RequiredDate"
                With mObjSqlCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    ' The read runs inside the caller's transaction, so it sees changes the caller
                    ' has made but not yet committed.
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductID", If(strProductID, ""))
                End With
                If Not IsNothing(mObjSqlCmd.Connection) Then
                    mObjSqlDtAdapter.SelectCommand = mObjSqlCmd
                    mObjSqlDtAdapter.Fill(mObjDtSet, "PurIndentProduct")
                End If
                ' With no open indent lines, nothing is updated and the method returns an empty
                ' string.
                If mObjDtSet.Tables(0).Rows.Count > 0 Then
                    For i = 0 To mObjDtSet.Tables(0).Rows.Count - 1
                        ' Once the whole quantity has been placed, the remaining rows are walked
                        ' but left unchanged.
                        If dblPOQty > 0 Then
                            ' If a line's open quantity is strictly larger than what is left to
                            ' place, the line takes everything that is left. A line whose open
                            ' quantity exactly equals the remainder goes to the Else branch, which
                            ' also uses it up in full.
                            If mObjDtSet.Tables(0).Rows(i)("Quantity") - mObjDtSet.Tables(0).Rows(i)("POQuantity") > dblPOQty Then
                                ' Example: 10 to place. Line A has Quantity 6, POQuantity 0: open
                                ' 6 is not > 10, so the Else branch places 6 and 4 remain. Line B
                                ' has Quantity 8, POQuantity 2: open 6 > 4, so here dblQty = 4,
                                ' B's POQuantity becomes 6, and the remainder is 0.
                                dblQty = dblPOQty
                                dblPOQty = dblPOQty - dblQty
                                strSql = ""
                                strSql = " Update PurchaseIndentProduct Set POQuantity = " & Val(dblQty + mObjDtSet.Tables(0).Rows(i)("POQuantity")) & ""
                                strSql = strSql & " Where PurchaseIndentProduct.PurchaseIndentProductID = @PurchaseIndentProductID "
                                strSql = strSql & " And PurchaseIndentProduct.PurchaseIndentID = @PurchaseIndentID "
                                strSql = strSql & " And PurchaseIndentProduct.ProductID = @ProductID "
                                With mObjSqlCmd
                                    .Connection = ObjConn
                                    .CommandType = CommandType.Text
                                    .CommandText = strSql
                                    .Transaction = sqltrans
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@PurchaseIndentProductID", mObjDtSet.Tables(0).Rows(i)("PurchaseIndentProductID").ToString)
                                    .Parameters.AddWithValue("@PurchaseIndentID", mObjDtSet.Tables(0).Rows(i)("PurchaseIndentID").ToString)
                                    .Parameters.AddWithValue("@ProductID", mObjDtSet.Tables(0).Rows(i)("ProductID").ToString)
                                    .ExecuteNonQuery()
                                End With

                            Else
                                ' When POQuantity is 0, Quantity is the whole open amount, so both
                                ' branches compute the same dblQty.
                                If mObjDtSet.Tables(0).Rows(i)("POQuantity") = 0 Then
                                    dblQty = mObjDtSet.Tables(0).Rows(i)("Quantity")
                                    dblPOQty = dblPOQty - dblQty

                                Else
                                    ' The line is filled completely, so its new POQuantity equals
                                    ' its Quantity.
                                    dblQty = mObjDtSet.Tables(0).Rows(i)("Quantity") - mObjDtSet.Tables(0).Rows(i)("POQuantity")
                                    dblPOQty = dblPOQty - dblQty

                                End If
                                strSql = ""
                                ' The new POQuantity value is written into the SQL text itself,
                                ' while the row keys are passed as parameters. The update is
                                ' matched on the line ID, the indent ID and the product ID
                                ' together.
                                strSql = " Update PurchaseIndentProduct Set POQuantity = " & Val(dblQty + mObjDtSet.Tables(0).Rows(i)("POQuantity")) & ""
                                strSql = strSql & " Where PurchaseIndentProduct.PurchaseIndentProductID = @PurchaseIndentProductID "
                                strSql = strSql & " And PurchaseIndentProduct.PurchaseIndentID = @PurchaseIndentID "
                                strSql = strSql & " And PurchaseIndentProduct.ProductID = @ProductID "
                                With mObjSqlCmd
                                    .Connection = ObjConn
                                    .CommandType = CommandType.Text
                                    .CommandText = strSql
                                    .Transaction = sqltrans
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@PurchaseIndentProductID", mObjDtSet.Tables(0).Rows(i)("PurchaseIndentProductID").ToString)
                                    .Parameters.AddWithValue("@PurchaseIndentID", mObjDtSet.Tables(0).Rows(i)("PurchaseIndentID").ToString)
                                    .Parameters.AddWithValue("@ProductID", mObjDtSet.Tables(0).Rows(i)("ProductID").ToString)
                                    .ExecuteNonQuery()
                                End With

                            End If

                        End If

                    Next
                End If
            End With
            ' An empty string means success; on failure the method throws instead of returning.
            MstrResult = ""
        Catch ex As Exception
            ' This text is never returned, because the exception saved on the next line is
            ' rethrown below.
            MstrResult = "UpdatePOQty" & ex.Message
            mObjException = ex
        End Try

        ' No rollback happens here; undoing the partial updates is left to whoever owns the
        ' transaction.
        If Not mObjException Is Nothing Then
            Throw New ApplicationException(mObjException.Message & ControlChars.NewLine & TypeName(Me) & ":" & mObjException.TargetSite.Name)
        Else
            mObjException = Nothing
            Return MstrResult
        End If
    End Function

    ''' <summary>
    ''' Returns the purchase orders that match a company, line of business and optional filters, as
    ''' a DataSet table named "PO" with one row per distinct order. It opens its own connection and
    ''' closes it before returning.
    ''' </summary>
    Public Function OpenOrderFind(ByVal strCompanyID As String, ByVal strLocationID As String, ByVal StrLobID As String, ByVal strProductTypeID As String, ByVal strPOAMDID As String, ByVal IsPOAmend As Boolean, Optional ByVal strFilter As String = "") As DataSet
        Dim objMisc As New dsMiscelleanous
        Dim mobjDataAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim ObjDtSet As New DataSet
        Dim objDatabase As New DataBaseAccessSystem
        Dim objSqlConn As SqlConnection = objDatabase.dbConnection
        Dim mobjException As Exception = Nothing
        Try
            Dim StrSql As String
            StrSql = ""
            ' ID columns are cast to varchar so that every ID comes back as a string.
            StrSql = " SELECT DISTINCT cast(PurchaseOrder.PurchaseOrderID as varchar(50)) as PurchaseOrderID, cast(PurchaseOrder.RefId as varchar(50)) as RefId, cast(PurchaseOrder.DocumentID as varchar(50)) as DocumentID, cast(PurchaseOrder.PurchaseOrderDefinationID as varchar(50)) as PurchaseOrderDefinationID, "
            StrSql = StrSql & " Document.UserDocumentNumber  As OrderNumber, Document.DocumentDate AS OrderDate, ComSuppMstr.SupplierName AS VendorName,PurchaseOrder.AmendmentNo, PurchaseOrder.RefNo,cast(PurchaseOrder.AccountID as varchar(50)) as AccountID, cast(PurchaseOrder.AddressID as varchar(50)) as AddressID, "
            StrSql = StrSql & " PurchaseOrder.PaymentTermsID, Code.Code+' - '+Code.Name as payterms,PurchaseOrder.DeliveryInstructions, PurchaseOrder.SpecialInstructions, PurchaseOrder.CreditDays,"
            StrSql = StrSql & " PurchaseOrder.AcknowledgementNo As AckNo, PurchaseOrder.AcknowledgementDate As AckDate, PurchaseOrder.AcknowledgementRemarks As AckRemarks,comAddress.Address1 + comAddress.Address2 + comAddress.Address1 as Supp_Addr, cast(PurchaseOrder.TransportID as varchar(50)) as TransportID, PurchaseOrder.PaymentTerms,"
            StrSql = StrSql & " PurchaseOrder.ValidFromDate, PurchaseOrder.ValidUptodate, PurchaseOrder.Status As POStatus,  "
            StrSql = StrSql & " Document.Remarks, PurchaseOrderDefination.Name As OrderDefinition, cast(ComSuppMstr.SupplierID as varchar(50)) as SupplierID, ComSuppMstr.SupplierCode as VendorCode,  Transport.Code AS TransportCode,"
            StrSql = StrSql & " Transport.Name AS TransportName "
            StrSql = StrSql & " FROM         PurchaseOrder INNER JOIN"
            StrSql = StrSql & " Document ON PurchaseOrder.DocumentID = Document.DocumentID Left Outer JOIN"
            StrSql = StrSql & " PurchaseOrderDefination ON PurchaseOrder.PurchaseOrderDefinationID = PurchaseOrderDefination.PurchaseOrderDefinationID INNER JOIN"
            StrSql = StrSql & " comSuppMstr ON PurchaseOrder.AccountID = comSuppMstr.SupplierID LEFT OUTER JOIN"
            StrSql = StrSql & " faChartOfAccounts ON comSuppMstr.AccountCode = faChartOfAccounts.AccountCode LEFT OUTER JOIN"
            StrSql = StrSql & " Transport ON PurchaseOrder.TransportID = Transport.TransportID INNER JOIN"
            ' Joining the product lines gives one row per product; DISTINCT collapses these back
            ' into a single row per order, provided the selected columns agree.
            StrSql = StrSql & " PurchaseOrderProduct ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID INNER JOIN"
            StrSql = StrSql & " Product ON PurchaseOrderProduct.ProductID = Product.ProductID LEFT OUTER JOIN"
            StrSql = StrSql & " Code ON PurchaseOrder.PaymentTermsID = Code.CodeID LEFT OUTER JOIN"
            StrSql = StrSql & " comAddress ON PurchaseOrder.AddressID = comAddress.AddressID "
            StrSql = StrSql & " WHERE (Document.CompanyID = @CompanyID) "
            ' Parameters are added while the SQL text is being built; the command text itself is
            ' set only after every condition has been appended.
            mobjSqlCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            ' Unless the "ViewAllLocation" setting is exactly "Y", the results are limited to the
            ' given location.
            If objMisc.getParameterValue("ViewAllLocation") <> "Y" Then
                StrSql = StrSql & " And Document.LocationID = @LocationID"
                mobjSqlCommand.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End If
            StrSql = StrSql & " And Document.LOBID = @LobID"
            mobjSqlCommand.Parameters.AddWithValue("@LobID", If(StrLobID, ""))
            ' The product type is compared with LIKE, so a caller may pass wildcard patterns.
            If Trim(strProductTypeID) <> "" Then
                StrSql = StrSql & " And Product.ProductTypeID like @ProductTypeID"
                mobjSqlCommand.Parameters.AddWithValue("@ProductTypeID", strProductTypeID)
            End If
            ' strFilter is added to the query word for word, so it must be a valid SQL condition
            ' that uses the table names from the joins above.
            If Trim(strFilter) <> "" Then
                StrSql = StrSql & " AND " & strFilter
            End If
            ' In amendment mode the result is narrowed to the single order given by strPOAMDID.
            If IsPOAmend = True Then
                StrSql = StrSql & " AND PurchaseOrder.PurchaseOrderID = @POAMDID"
                mobjSqlCommand.Parameters.AddWithValue("@POAMDID", If(strPOAMDID, ""))
            End If

            ' The newest orders come first; within the same order number, the highest amendment
            ' number comes first.
            StrSql = StrSql & " Order by Document.DocumentDate desc,Document.UserDocumentNumber desc, PurchaseOrder.AmendmentNo desc"

            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = objSqlConn
            End With
            ' A table is filled only when the connection exists; otherwise the DataSet returned
            ' holds no tables.
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mobjDataAdapter.SelectCommand = mobjSqlCommand
                mobjDataAdapter.Fill(ObjDtSet, "PO")
            End If
        Catch ex As Exception
            mobjException = ex
        End Try
        If objSqlConn.State = ConnectionState.Open Then
            objSqlConn.Close()
        End If
        objSqlConn = Nothing
        objDatabase = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & ControlChars.NewLine & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If
        ' This line is reached only on success, because any error is rethrown just above.
        Return ObjDtSet
    End Function
#Region "Delivery Schedule"

    ''' <summary>
    ''' Closes a purchase order by setting its product lines and then its header to 'Closed', looks
    ''' up the order's document, and records a "Closed" tracking entry, all in one transaction. The
    ''' returned string is "Closed " on success.
    ''' </summary>
    Public Function Doc_Status_Update(ByVal txtOrderNo_tag As String, ByVal dLogindate As Date, ByVal StrUserName As String) As String
        Dim strQuery As String
        Dim mobjDataBaseAccess As New DataBaseAccessSystem
        Dim mobjSqlConn As SqlConnection = mobjDataBaseAccess.dbConnection
        ' As in ApproveOrder, BeginTransaction relies on dbConnection handing back an open
        ' connection.
        Dim mobjSqlTrans As SqlTransaction = mobjSqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim mobjDataAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim mobjException As Exception = Nothing
        Dim strDocumentID As String
        Try

            strQuery = " Update PurchaseOrderProduct set Status = 'Closed' where "
            strQuery = strQuery & " PurchaseOrderID = @PurchaseOrderID"
            With mobjSqlCommand
                .Connection = mobjSqlConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = mobjSqlTrans
                .Parameters.Clear()
                ' This @PurchaseOrderID parameter is added only once and stays on the command for
                ' the header update and the document lookup that follow.
                .Parameters.AddWithValue("@PurchaseOrderID", If(txtOrderNo_tag, ""))
                .ExecuteNonQuery()
            End With

            ' The command keeps the transaction assigned above, so this update and the lookup
            ' below stay inside the same transaction.
            strQuery = " Update PurchaseOrder set Status = 'Closed' where "
            strQuery = strQuery & " PurchaseOrderID = @PurchaseOrderID"
            With mobjSqlCommand
                .Connection = mobjSqlConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = mobjSqlTrans
                .ExecuteNonQuery()
            End With

            ' Finds the DocumentID of the order so that the tracking entry can be written against
            ' that document.
            strQuery = " Select Document.Documentid from document inner join purchaseorder on document.documentid=purchaseorder.documentid where "
            strQuery = strQuery & " PurchaseOrderID = @PurchaseOrderID"
            With mobjSqlCommand
                .Connection = mobjSqlConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                ' If no order matches, ExecuteScalar returns Nothing and ToString throws, which
                ' rolls back both Closed updates.
                strDocumentID = .ExecuteScalar.ToString
                ' The parameters are cleared so the command can be handed on clean to the tracking
                ' step.
                .Parameters.Clear()
            End With

            'Transaction status update
            UpdateDocumentTracking(strDocumentID, "Closed", dLogindate, StrUserName, mobjSqlCommand)

            ' The status changes and the tracking entry are committed together.
            mobjSqlTrans.Commit()
            ' Assigning to the function name sets the return value.
            Doc_Status_Update = "Closed "
        Catch ex As Exception
            ' This text is overwritten in effect, because the exception is rethrown below and the
            ' caller never receives the string.
            Doc_Status_Update = "Close" & ex.Message
            mobjSqlTrans.Rollback()
            mobjException = ex
        End Try
        If mobjSqlConn.State = ConnectionState.Open Then
            mobjSqlConn.Close()
        End If
        mobjSqlConn = Nothing
        mobjDataBaseAccess = Nothing
        ' The error is rethrown only after the rollback and after the connection has been closed.
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & ControlChars.NewLine & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If
    End Function

#End Region
End Class
