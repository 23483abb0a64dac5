Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class dsPurchaseOrder

    ''' <summary>
    ''' Only CommandText is set here, never the connection, transaction or command type. This relies
    ''' on sqlcmd having been set up and its parameters cleared by InsertPurchaseOrder before the
    ''' call.
    ''' </summary>
    Private Sub insertCCAnalysis(ByVal DsInsert As DataSet, ByVal strPurchaseOrderID As String, ByVal sqlcmd As SqlCommand)
        ' **********************************************************************************
        ' Routine:      insertCCAnalysis
        ' Description:  This sub performs inserts into the PurchaseOrderCCAnalysis table.
        ' **********************************************************************************
        Dim objExcep As Exception = Nothing
        Dim strSQL As String
        Try
            ' An empty CCAnalysis table makes this throw, and, like any failure here, it is
            ' rethrown as an ApplicationException.
            Dim dsRow As DataRow = DsInsert.Tables("CCAnalysis").Rows(0)

            ' Deleting first means that running this again for the same order leaves only the
            ' newly inserted row. The order id is pasted into the text inside quotes.
            strSQL = "delete PurchaseOrderCCAnalysis where PurchaseOrderID = '" & strPurchaseOrderID & "'"

            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()

            ' When blnMultiLevelAnal compares equal to "TRUE", all four levels and their names are
            ' stored. Any other value takes the second form.
            If DsInsert.Tables("CCAnalysis").Rows(0).Item("blnMultiLevelAnal") = "TRUE" Then
                strSQL = "INSERT   INTO    PurchaseOrderCCAnalysis(PurchaseOrderID, Level1, Level2, "
                strSQL = strSQL & " Level3, Level4, Level1Name, Level2Name, Level3Name, Level4Name )"
                strSQL = strSQL & " VALUES     ('" & strPurchaseOrderID & "',"
                ' Each value is quoted with any embedded single quotes doubled, so a'b becomes
                ' 'a''b'. DBNull becomes NULL.
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level1")), "NULL", "'" & dsRow.Item("Level1").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level2")), "NULL", "'" & dsRow.Item("Level2").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level3")), "NULL", "'" & dsRow.Item("Level3").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level4")), "NULL", "'" & dsRow.Item("Level4").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level1Name")), "NULL", "'" & dsRow.Item("Level1Name").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level2Name")), "NULL", "'" & dsRow.Item("Level2Name").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level3Name")), "NULL", "'" & dsRow.Item("Level3Name").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level4Name")), "NULL", "'" & dsRow.Item("Level4Name").ToString.Replace("'", "''") & "'") & ""
                strSQL = strSQL & " )"
            Else
                ' The values are positional. In this form Level1 lands in LOBID, Level2 to Level4
                ' in Level1 to Level3, and Level2Name to Level4Name in Level1Name to Level3Name.
                strSQL = "INSERT   INTO    PurchaseOrderCCAnalysis(PurchaseOrderID, LOBID, Level1, Level2, "
                strSQL = strSQL & " Level3,  Level1Name, Level2Name, Level3Name )"
                strSQL = strSQL & " VALUES     ('" & strPurchaseOrderID & "',"
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level1")), "NULL", "'" & dsRow.Item("Level1").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level2")), "NULL", "'" & dsRow.Item("Level2").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level3")), "NULL", "'" & dsRow.Item("Level3").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level4")), "NULL", "'" & dsRow.Item("Level4").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level2Name")), "NULL", "'" & dsRow.Item("Level2Name").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level3Name")), "NULL", "'" & dsRow.Item("Level3Name").ToString.Replace("'", "''") & "'") & ","
                strSQL = strSQL & " " & IIf(IsDBNull(dsRow.Item("Level4Name")), "NULL", "'" & dsRow.Item("Level4Name").ToString.Replace("'", "''") & "'") & ""
                strSQL = strSQL & " )"

            End If

            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()

            dsRow = Nothing

        Catch exExcep As Exception
            objExcep = exExcep
        End Try

        If Not (objExcep Is Nothing) Then
            Throw New ApplicationException(objExcep.Message & vbCrLf & TypeName(Me) & ":" & objExcep.TargetSite.Name)
        Else
            objExcep = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Sets the command's connection and transaction before running and clears its parameters
    ''' afterwards. The later helpers run on that same prepared command.
    ''' </summary>
    Private Sub InsertDocument(ByVal DsInsert As DataSet, ByVal strDocumentID As String, ByVal strDocumentNumber As String, ByVal strUserDocumentNumber As String, _
                              ByVal objdsLogin As Object, ByVal strUserName As String, ByVal sqlcmd As SqlCommand, ByVal ObjConn As SqlConnection, _
                              ByVal SqlTrans As SqlTransaction, ByVal strDocType As String, ByVal gstrUserID As String)

        ' **********************************************************************************
        ' Routine:      InsertDocument
        ' Description:  This sub performs inserts into the Document table.
        ' **********************************************************************************
        'Get the table to use and add/update it

        Dim objExcep As Exception = Nothing
        Dim strSQL As String
        Try

            sqlcmd.Parameters.Clear()
            ' All header values come from the first Document row, and any further rows are
            ' ignored.
            With DsInsert.Tables("Document").Rows(0)

                ' ExchangeRate is the only value not passed as a parameter. GetExchangeRate is
                ' called on the Object objdsLogin, resolved at run time, and its result is
                ' concatenated into the text.
                strSQL = " INSERT INTO Document(" & _
                "[DocumentID], [CompanyID], [LocationID], [LOBID],  [YearID], [DocumentType], " & _
                " [DocumentDate], [DocumentNumber], [UserDocumentNumber], " & _
                " [CurrencyID], [ExchangeRate], [Remarks], [PreparedBy], [IssuedBy], [CreatedBy]" & _
                ") VALUES(" & _
                "  @DocumentID" & _
                ", @CompanyID" & _
                ", @LocationID" & _
                ", @LOBID" & _
                ", @YearID" & _
                ", @DocumentType" & _
                ", @DocumentDate" & _
                ", @DocumentNumber" & _
                ", @UserDocumentNumber" & _
                ", @CurrencyID" & _
                ", " & objdsLogin.GetExchangeRate(.Item("CompanyID"), .Item("CurrencyID"), .Item("DocumentDate")) & "" & _
                ", @Remarks" & _
                ",  @PreparedBy" & _
                ",  @IssuedBy" & _
                ",  @CreatedBy" & _
                 ")"

                ' ParameterText turns DBNull or Nothing into "", so optional text columns such as
                ' Remarks receive an empty string rather than NULL.
                sqlcmd.Parameters.AddWithValue("@DocumentID", ParameterText(strDocumentID))
                sqlcmd.Parameters.AddWithValue("@CompanyID", ParameterText(.Item("CompanyID")))
                sqlcmd.Parameters.AddWithValue("@LocationID", ParameterText(.Item("LocationID")))
                sqlcmd.Parameters.AddWithValue("@LOBID", ParameterText(.Item("LOBID")))
                sqlcmd.Parameters.AddWithValue("@YearID", ParameterText(.Item("YearID")))
                sqlcmd.Parameters.AddWithValue("@DocumentType", ParameterText(strDocType))
                ' .Date drops any time of day, so only the calendar date is stored.
                sqlcmd.Parameters.AddWithValue("@DocumentDate", CDate(.Item("DocumentDate")).Date)
                sqlcmd.Parameters.AddWithValue("@DocumentNumber", ParameterText(strDocumentNumber))
                sqlcmd.Parameters.AddWithValue("@UserDocumentNumber", ParameterText(strUserDocumentNumber))
                sqlcmd.Parameters.AddWithValue("@CurrencyID", ParameterText(.Item("CurrencyID")))
                sqlcmd.Parameters.AddWithValue("@Remarks", ParameterText(.Item("Remarks")))
                ' PreparedBy and IssuedBy both take the user name, while CreatedBy takes the user
                ' id.
                sqlcmd.Parameters.AddWithValue("@PreparedBy", ParameterText(strUserName))
                sqlcmd.Parameters.AddWithValue("@IssuedBy", ParameterText(strUserName))
                sqlcmd.Parameters.AddWithValue("@CreatedBy", ParameterText(gstrUserID))

            End With
            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = SqlTrans
                .ExecuteNonQuery()
                .Parameters.Clear()

            End With
            ' Called after the insert, with a command whose parameters were just cleared. The
            ' tracking entry uses status "New" and the same document date.
            UpdateDocumentTracking(strDocumentID, "New", CDate(DsInsert.Tables("Document").Rows(0).Item("DocumentDate")), strUserName, sqlcmd)

        Catch exExcep As Exception
            objExcep = exExcep
        End Try

        If Not (objExcep Is Nothing) Then
            Throw New ApplicationException(objExcep.Message & vbCrLf & TypeName(Me) & ":" & objExcep.TargetSite.Name)
        Else
            objExcep = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Values the order row needs from outside the DataSet arrive as arguments: the new order and
    ''' document ids, the amendment number, the RefId and the status. strAmndtNo is pasted in as raw
    ''' SQL, so it must be numeric text. After the insert, insertCCAnalysis runs on the same
    ''' command.
    ''' </summary>
    Private Sub InsertPurchaseOrder(ByVal DsInsert As DataSet, ByVal strPurchaseOrderID As String, ByVal strDocumentID As String, _
                                  ByVal strAmndtNo As String, ByVal strRefID As String, _
                                  ByVal strStatus As String, ByVal dtLoginDate As DateTime, _
                                  ByVal sqlcmd As SqlCommand, _
                              ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction)

        ' **********************************************************************************
        ' Routine:      InsertPurchaseOrder
        ' Description:  This sub performs inserts into the PurchaseOrder table.
        ' **********************************************************************************

        Dim objExcep As Exception = Nothing
        Dim strSQL As String
        Try
            sqlcmd.Parameters.Clear()
            With DsInsert.Tables("PODetails").Rows(0)


                strSQL = " INSERT INTO [PurchaseOrder](" & _
                "[PurchaseOrderID], [DocumentID], [PurchaseOrderDefinationID], [AmendmentNo], [AccountID], [AddressID], [TransportID], [PaymentTerms],  [DeliveryInstructions], [SpecialInstructions], [CreditDays],  " & _
                " [AcknowledgementRemarks], [ValidFromDate], [ValidUptodate], [RefId],[Status], [PaymentTermsID],AmendmentDate, ProductTypeID,SuppApprvdProducts,RefNo, IsServicePO)" & _
                "  VALUES(" & _
                "  @PurchaseOrderID" & _
                ",  @DocumentID" & _
                ",  @PurchaseOrderDefinationID" & _
                ",  " & strAmndtNo & "" & _
                ", @AccountID" & _
                ",  @AddressID" & _
                ",  @TransportID" & _
                 ", @PaymentTerms" & _
                ", @DeliveryInstructions" & _
                ", @SpecialInstructions" & _
                ",  @CreditDays" & _
                ",  @AcknowledgementRemarks"

                sqlcmd.Parameters.AddWithValue("@PurchaseOrderID", ParameterText(strPurchaseOrderID))
                sqlcmd.Parameters.AddWithValue("@DocumentID", ParameterText(strDocumentID))
                sqlcmd.Parameters.AddWithValue("@PurchaseOrderDefinationID", ParameterText(.Item("PurchaseOrderDefinationID")))
                sqlcmd.Parameters.AddWithValue("@AccountID", ParameterText(.Item("AccountID")))
                ' AddressID, TransportID and PaymentTermsID are passed without ParameterText, so a
                ' DBNull there stores NULL, whereas the other text values turn DBNull into "".
                sqlcmd.Parameters.AddWithValue("@AddressID", .Item("AddressID"))
                sqlcmd.Parameters.AddWithValue("@TransportID", .Item("TransportID"))
                sqlcmd.Parameters.AddWithValue("@PaymentTerms", ParameterText(.Item("PaymentTerms")))
                sqlcmd.Parameters.AddWithValue("@DeliveryInstructions", ParameterText(.Item("DeliveryInstructions")))
                sqlcmd.Parameters.AddWithValue("@SpecialInstructions", ParameterText(.Item("SpecialInstructions")))
                sqlcmd.Parameters.AddWithValue("@CreditDays", ParameterText(.Item("CreditDays")))
                sqlcmd.Parameters.AddWithValue("@AcknowledgementRemarks", ParameterText(.Item("AcknowledgementRemarks")))

                ' A validity date equal to gConstMinimumDate is stored as NULL. Any other date is
                ' passed without its time of day.
                If CDate(.Item("ValidFromDate")) = gConstMinimumDate Then
                    strSQL &= ",  NULL"
                Else
                    strSQL &= ",  @ValidFromDate"
                    sqlcmd.Parameters.AddWithValue("@ValidFromDate", CDate(.Item("ValidFromDate")).Date)
                End If

                If CDate(.Item("ValidUptodate")) = gConstMinimumDate Then
                    strSQL &= ",  NULL"
                Else
                    strSQL &= ",  @ValidUptodate"
                    sqlcmd.Parameters.AddWithValue("@ValidUptodate", CDate(.Item("ValidUptodate")).Date)
                End If
                strSQL &= ",  @RefId "
                sqlcmd.Parameters.AddWithValue("@RefId", ParameterText(strRefID))
                strSQL &= ", @Status"
                sqlcmd.Parameters.AddWithValue("@Status", ParameterText(strStatus))
                strSQL &= ",  @PaymentTermsID"
                sqlcmd.Parameters.AddWithValue("@PaymentTermsID", .Item("PaymentTermsID"))
                ' An amendment number of "0" leaves AmendmentDate NULL. Otherwise the login date
                ' goes in as eight-digit yyyyMMdd text, which SQL Server reads the same way under
                ' any language setting.
                If strAmndtNo = "0" Then
                    strSQL &= ", Null"
                Else
                    strSQL &= ", '" & dtLoginDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
                End If
                ' A blank ProductTypeID is stored as NULL instead of an empty string.
                If .Item("ProductTypeID") = "" Then
                    strSQL &= ",  NULL "
                Else
                    strSQL &= ",  @ProductTypeID"
                    sqlcmd.Parameters.AddWithValue("@ProductTypeID", ParameterText(.Item("ProductTypeID")))
                End If
                strSQL &= ",  @SuppApprvdProducts"
                sqlcmd.Parameters.AddWithValue("@SuppApprvdProducts", ParameterText(.Item("SuppApprvdProducts")))
                strSQL &= ",  @RefNo"
                sqlcmd.Parameters.AddWithValue("@RefNo", ParameterText(.Item("RefNo")))
                strSQL &= ",  @IsServicePO"
                sqlcmd.Parameters.AddWithValue("@IsServicePO", ParameterText(.Item("IsServicePO")))
                strSQL &= ") "


                With sqlcmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = SqlTrans
                    .ExecuteNonQuery()
                    ' Parameters are cleared before insertCCAnalysis, which builds its statements
                    ' as plain text on this same command.
                    .Parameters.Clear()
                End With

            End With

            insertCCAnalysis(DsInsert, strPurchaseOrderID, sqlcmd)

        Catch exExcep As Exception
            objExcep = exExcep
        End Try

        If Not (objExcep Is Nothing) Then
            Throw New ApplicationException(objExcep.Message & vbCrLf & TypeName(Me) & ":" & objExcep.TargetSite.Name)
        Else
            objExcep = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Nothing or DBNull gives "", and anything else goes through CStr, so columns fed through this
    ''' function never receive NULL.
    ''' </summary>
    Private Shared Function ParameterText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return String.Empty
        End If
        Return CStr(value)
    End Function

    ''' <summary>
    ''' Saves an amendment inside one ReadCommitted transaction. It inserts a new AMN Document and a
    ''' new PurchaseOrder with the next amendment number, flips the old order to Amended, adds a
    ''' tracking entry on the old document, then inserts lines, deliveries and charges through
    ''' InsertPoDetails. The old order must still be Approved, or the whole save is rolled back.
    ''' objCom is shared by every step.
    ''' </summary>
    Public Function InsertAmendedData(ByVal DsInsert As DataSet, ByVal gstrLocCode As String, ByVal gStrLocationID As String, _
                                      ByVal gstrCompCode As String, ByVal gstrFinanialYearid As String, ByVal gstrUserName As String, _
                                      ByVal dtAmendmentDate As Date, ByVal gstrIsHOF As String, ByVal dtLoginDate As DateTime, _
                                      ByVal strIndentNo As String, ByVal AutoDocumentNumber As String, ByVal gstrFinanialYear As String, _
                                      ByVal strBookID As String, _
                                      ByVal txtAmndtNo As String, ByVal txtAmndtNo_tag As String, ByVal gstrUserID As String) As String
        ' ***********************************************************************************************
        ' Routine:      InsertAmendedData()
        ' Description:  Called from the form to save an amendment of a purchase order
        '               as a new revision.
        ' Returns:      A message describing the result of the update.
        ' ***********************************************************************************************
        Dim objDSO As New DataBaseAccessSystem
        Dim objCon As SqlConnection
        Dim objdsMiscelleanous As New dsMiscelleanous
        Dim objCom As New SqlCommand
        Dim objdsLogin As dsLoginData
        Dim lintRows As Integer = 0
        Dim objTran As SqlTransaction = Nothing
        'Open Connection and begin transaction
        objCon = objDSO.dbConnection()
        objdsLogin = New dsLoginData
        Dim lstrSQL As String = ""
        Dim strDocumentID As String
        Dim strDocumentNumber As String
        Dim strPODID As String
        Dim strAmndtNo As String
        Dim objExcep As Exception = Nothing
        Try
            objTran = objCon.BeginTransaction(IsolationLevel.ReadCommitted)

            strDocumentNumber = objdsMiscelleanous.Get_Doc_ID(objCon, objTran, gstrCompCode, gStrLocationID, "AMN", gstrFinanialYearid, _
                                                                        dtLoginDate, strBookID, "", "")
            ' Converting to Integer and back to String normalises the number, so "0042" becomes
            ' "42". Non-numeric text throws and rolls the save back.
            strDocumentNumber = CInt(strDocumentNumber)
            lintRows = 0
            ' Two new keys are taken: one for the Document row and one for the new PurchaseOrder,
            ' which InsertPoDetails later uses as the parent of every line.
            strDocumentID = objdsMiscelleanous.GetNewID(objCon, objTran)
            strPODID = objdsMiscelleanous.GetNewID(objCon, objTran)

            Dim strDocNo As String

            ' AutoDocumentNumber is text used as a Boolean, so it must read as "True" or "False".
            ' True takes the generated number; false takes the user's number from the first
            ' Document row.
            If AutoDocumentNumber Then
                strDocNo = strDocumentNumber
            Else
                strDocNo = DsInsert.Tables("Document").Rows(0).Item("UserDocumentNumber")
            End If

            InsertDocument(DsInsert, strDocumentID, strDocumentNumber, strDocNo, objdsLogin, gstrUserName, objCom, objCon, objTran, "AMN", gstrUserID)


            ' The AutoApproveAmendedPO setting decides whether the new order and its lines start
            ' as Approved or as New.
            Dim blnAutoApprve As Boolean = objdsMiscelleanous.getParameterValue("AutoApproveAmendedPO")
            Dim strApprovStatus As String
            If Not blnAutoApprve Then
                strApprovStatus = "New"
            Else
                strApprovStatus = "Approved"
            End If

            ' The next amendment number is one more than the text box value: "2" gives 3, and a
            ' blank gives 1. txtAmndtNo_tag is stored as the new order's RefId.
            strAmndtNo = CInt(Val(txtAmndtNo) + 1)
            Call InsertPurchaseOrder(DsInsert, strPODID, strDocumentID, strAmndtNo, txtAmndtNo_tag, strApprovStatus, dtLoginDate, _
                                     objCom, objCon, objTran)

            ' The old order is flipped only while it is still Approved. If its status has already
            ' changed, no row matches, and the exception below rolls back the document and order
            ' inserted above.
            lstrSQL = ""
            lstrSQL &= " Update PurchaseOrder Set "
            lstrSQL &= " Status = 'Amended' "
            lstrSQL &= " Where PurchaseOrderId = @PurchaseOrderId"
            lstrSQL &= " And Status ='Approved'"

            With objCom
                .Connection = objCon
                .CommandType = CommandType.Text
                .CommandText = lstrSQL
                .Transaction = objTran
                .Parameters.Clear()
                ' The old order's id comes from the first PODetails row, the same row that
                ' supplied the new order's fields.
                .Parameters.AddWithValue("@PurchaseOrderId", DsInsert.Tables("PODetails").Rows(0).Item("PurchaseOrderId"))
                Dim intRows As Integer
                intRows = .ExecuteNonQuery
                .Parameters.Clear()
                If intRows = 0 Then
                    Throw New ApplicationException("Cannot Save: This Purchase Order cannot be Amended as it has already been modified")
                End If
            End With

            ' This tracking entry is written against the original Document's id with "AMN", while
            ' InsertDocument has already logged "New" for the new document.
            UpdateDocumentTracking(DsInsert.Tables("Document").Rows(0).Item("DocumentID"), "AMN", _
                                   DsInsert.Tables("Document").Rows(0).Item("Documentdate"), gstrUserName, objCom)

            ' Runs last, so the new PurchaseOrder row already exists when its lines are inserted.
            ' The lines take the same approval status.
            InsertPoDetails(DsInsert, strPODID, objCon, objTran, objCom, strApprovStatus)

            'Commit Transaction
            objTran.Commit()

            ' The success message names strIndentNo, not the new document number.
            InsertAmendedData = "Document Number: " & strIndentNo & " Amended Successfully"

        Catch exExcep As Exception
            ' This message is set, but the exception is rethrown after cleanup, so a caller
            ' receives the exception rather than this value. A failing rollback is swallowed, so
            ' the original error is the one reported.
            InsertAmendedData = "ERROR : " & exExcep.Message
            Try
                If objTran IsNot Nothing Then objTran.Rollback()
            Catch
            End Try
            objExcep = exExcep

        End Try
        ' The connection is closed on both success and failure, before any rethrow.
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objDSO = Nothing
        objdsLogin = Nothing

        If Not (objExcep Is Nothing) Then
            Throw New ApplicationException(objExcep.Message & vbCrLf & TypeName(Me) & ":" & objExcep.TargetSite.Name)
        Else
            objExcep = Nothing
        End If

    End Function

End Class
