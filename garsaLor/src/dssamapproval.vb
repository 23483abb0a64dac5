Imports System.Data.SqlClient
''' <summary>
''' Serves approval of production documents still in New status: one method reads the pending
''' headers and their SamData lines, and two others approve or reject a single document. Approval
''' and rejection each begin one read-committed transaction on their connection and route every
''' statement through a single SqlCommand whose parameters and transaction are shared. On approval,
''' when a ComParameter flag is set, that same command is handed to InsertfaDetails, so the journal
''' posting commits or rolls back together with the status changes. Each public method closes its
''' connection if open and rethrows failures as ApplicationException naming the class and failing
''' method.
''' </summary>
Public Class dsSAMApproval
    ''' <summary>
    ''' Returns a DataSet with two tables: SamHdr, holding one row per pending document of DocType,
    ''' and SamData, holding lines of pending documents of that type. Callers match them on
    ''' DocumentID and docid. strFilter is appended as SQL text after the fixed conditions, so it
    ''' must be a complete condition over the joined column names.
    ''' </summary>
    Function OpenAPPISS(ByVal DocType As String, Optional ByVal strFilter As String = "") As DataSet
        Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
        Dim sqlCommand As New SqlClient.SqlCommand
        Dim ds As New DataSet
        Dim DBAcc As New DataBaseAccessSystem
        Dim cn As SqlClient.SqlConnection
        Dim Ex As Exception = Nothing
        Dim Sel As String
        cn = DBAcc.dbConnection
        Try
            ' Store and Product are left-joined, so a document without a from-store or product
            ' still appears, with null Code, Name, ProductCode and ProductName.
            Sel = " select cast(Document.DocumentID as varchar(50))as DocumentID,Document.DocumentNumber,Document.DocumentDate,Store.Code as 'Code', " & _
                  "Store.Name as 'Name' ,   ProductionDocument.Status, cast(ProductionDocument.FromStoreID as varchar(50))as FromStoreID , ProductionDocument.ProductID ,ProductionDocument.ProductionOrderID," & _
                  "Product.Code as 'ProductCode',Product.Name as 'ProductName' From ProductionDocument  INNER JOIN Document ON ProductionDocument.DocumentID = Document.DocumentID " & _
                  "LEFT OUTER JOIN Store ON Store.StoreID = ProductionDocument.FromStoreID LEFT OUTER JOIN Product ON Product.ProductID = ProductionDocument.ProductID " & _
                   " WHERE Document.DocumentType = @DocType and ProductionDocument.Status = 'New'"
            If Trim(strFilter) <> "" Then
                Sel = Sel & " And " & strFilter
            End If
            ' Sel always holds the base query at this point, so this test always passes and
            ' headers always come back newest document number first.
            If Trim(Sel) <> "" Then
                Sel = Sel & " Order By Document.DocumentNumber desc"
            End If
            With sqlCommand
                .CommandType = Data.CommandType.Text
                .CommandText = Sel
                .Connection = cn
                .Parameters.AddWithValue("@DocType", DocType)
            End With
            If IsNothing(sqlCommand.Connection) = False Then
                sqlDataAdapter.SelectCommand = sqlCommand
                sqlDataAdapter.Fill(ds, "SamHdr")
            End If
            ' Reuses the same command, so the @DocType bound for the header query is still in
            ' effect. This query is not narrowed by strFilter. Code is joined three times: a gives
            ' the reason as nm, b the lot standard as Pharma, and c the product unit as uom.
            ' ProductAr is joined twice, with d supplying the transfer target's ArNumber as
            ' ToArNumber.
            Sel = " Select Product.code,cast(Product.ProductID as varchar(50))as ProductID,cast(SamData.ProductArID as varchar(50))as ProductArID,Product.Name, " & _
                  " ProductAr.ArNumber,cast(Samdata.DocumentID as varchar(50))as 'docid',a.Name as 'nm',BookQty, SamData.NewValue, AvailableQty,d.ArNumber as 'ToArNumber', SamData.TransferQty , " & _
                  " Rate,b.name as 'Pharma',c.Name as 'uom',cast(SamData.ReasonID as varchar(50))as ReasonID, SamData.NewRate, " & _
                  " cast(SamData.TransferToArID as varchar(50))as TransferToArID From SamData Inner Join document on document.DocumentID = SamData.DocumentID " & _
                  " Inner Join ProductionDocument on ProductionDocument.DocumentID = SamData.DocumentID  " & _
                  " Inner Join Product on Product.ProductID = SamData.ProductID  left outer Join ProductAr on ProductAr.ProductArID = SamData.ProductArID " & _
                  " left Outer JOIN Code a on a.CodeID = SamData.ReasonID  left Outer JOIN Code b on b.CodeID = ProductAr.StandardID " & _
                  " left Outer JOIN Code c on c.CodeID = Product.unitID   left Outer JOIN ProductAr d on d.ProductArID = SamData.TransferToArID " & _
                  " Where   document.documenttype = @DocType and ProductionDocument.Status = 'NEW'"
            With sqlCommand
                .CommandType = CommandType.Text
                .CommandText = Sel
                .Connection = cn
            End With
            If IsNothing(sqlCommand.Connection) = False Then
                sqlDataAdapter.SelectCommand = sqlCommand
                sqlDataAdapter.Fill(ds, "SamData")
            End If
            ' The function value keeps its own reference to the DataSet, so clearing the local
            ' afterwards does not empty what the caller receives.
            OpenAPPISS = ds
            ds = Nothing
            sqlDataAdapter = Nothing
            sqlCommand = Nothing
        Catch exp As Exception
            ds = Nothing
            sqlDataAdapter = Nothing
            sqlCommand = Nothing
            Ex = exp
        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        DBAcc = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbCrLf & TypeName(Me) & ":" & Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Function
    ''' <summary>
    ''' Approves one document and returns an empty string on success. On failure the transaction is
    ''' rolled back and the exception is rethrown, so callers receive the exception, not the ERROR
    ''' string. DocType SAV copies each line's NewRate into its lot's LandedRate; any other type
    ''' marks the document's Stock rows posted. Both paths then record the approver and may post a
    ''' journal.
    ''' </summary>
    Public Function UpdateData(ByVal Docid As String, ByVal DocType As String, ByVal User As String, ByVal dtLoginDate As Date) As String
        Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
        Dim DBAcc As New DataBaseAccessSystem
        Dim DBCom As New dsMiscelleanous
        Dim sqlCommand As New SqlClient.SqlCommand
        Dim cn As SqlClient.SqlConnection
        Dim trn As SqlClient.SqlTransaction
        Dim SleString As String
        Dim strDocloc As String
        cn = DBAcc.dbConnection
        ' Every statement below must carry trn, because SqlClient refuses to run a command on a
        ' connection with a pending transaction unless the command is enlisted in it; that is why
        ' each With block sets Transaction again.
        trn = cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim Ex As Exception = Nothing
        Try
            ' @DocID and @User are bound once and reused by every statement in both branches.
            ' InsertfaDetails clears them, so nothing here can use them after that call.
            sqlCommand.Parameters.AddWithValue("@DocID", Docid)
            sqlCommand.Parameters.AddWithValue("@User", User)
            Select Case DocType
                Case "SAV"

                    SleString = ""
                    SleString = " UPDATE ProductionDocument SET Status = 'Approved'"
                    SleString = SleString & " Where ProductionDocument.DocumentID = @DocID "
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With
                    SleString = ""
                    ' UPDATE with a FROM clause: each ProductAr row referenced by a SamData line
                    ' of this document takes that line's NewRate as LandedRate, inside the same
                    ' transaction as the status change.
                    SleString = SleString & " Update ProductAr set LandedRate = SamData.NewRate "
                    SleString = SleString & " from SamData,ProductionDocument where SamData.DocumentID = ProductionDocument.DocumentID and "
                    SleString = SleString & " SamData.ProductArID = ProductAr.ProductArID and ProductionDocument.DocumentID = @DocID"
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With

                    SleString = ""
                    SleString = SleString & " UPDATE DOCUMENT SET APPROVEDBY = @User"
                    SleString = SleString & " WHERE DOCUMENT.DOCUMENTID=@DocID "
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With
                Case Else

                    SleString = ""
                    SleString = " UPDATE ProductionDocument SET Status = 'Approved'"
                    SleString = SleString & " Where ProductionDocument.DocumentID = @DocID"
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With

                    'Update the stock
                    SleString = ""
                    ' Flags every Stock row of this document as posted. These are the rows whose
                    ' Cost InsertfaDetails later totals for the journal.
                    SleString = SleString & " UPDATE Stock SET Status = 'Updated' , IsPosted = 1 "
                    SleString = SleString & " Where Stock.DocumentID = @DocID"
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With

                    SleString = ""
                    ' The login date is embedded as a quoted literal in month/day/year order. The
                    ' SAV branch sets only APPROVEDBY and leaves ApprovedDate untouched.
                    SleString = SleString & " UPDATE DOCUMENT SET APPROVEDBY = @User, ApprovedDate = '" & dtLoginDate.ToString("MM/dd/yyyy") & "'"
                    SleString = SleString & " WHERE DOCUMENT.DOCUMENTID=@DocID "
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With
            End Select

            '----------------------- Financial link -------------------------------

            SleString = "Select LocationID from Document WHERE DOCUMENT.DOCUMENTID=@DocID "
            With sqlCommand
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = SleString
                .Transaction = trn
                ' If the document row is absent, ExecuteScalar returns Nothing, ToString throws,
                ' and the whole approval is rolled back. A null LocationID becomes an empty
                ' string.
                strDocloc = .ExecuteScalar.ToString
            End With

            SleString = "Select ParamValue from ComParameter where ParamName = 'faPostingFromErpINV'"
            With sqlCommand
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = SleString
                .Transaction = trn
            End With

            ' ParamValue is compared with True through late binding, so posting happens only when
            ' that value converts to Boolean True. A value that cannot convert raises an error,
            ' which rolls back the approval.
            If sqlCommand.ExecuteScalar = True Then
                ' The posting is tagged SAQ whatever DocType was approved, and it runs on the
                ' command that already carries trn.
                Call InsertfaDetails(Docid, "SAQ", strDocloc, dtLoginDate, User, sqlCommand, cn)
            End If

            ' Commit comes only after the optional journal posting, so status changes, rate or
            ' stock updates and ledger rows become visible together.
            trn.Commit()
            UpdateData = ""
        Catch exp As Exception
            trn.Rollback()
            UpdateData = "ERROR"
            Ex = exp
        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        DBAcc = Nothing
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbCrLf & TypeName(Me) & ":" & Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Function
    '------------------------- Financial link -------------------------
    Public Function InsertfaDetails(ByVal strDocID As String, ByVal strDocType As String, ByVal strLocID As String, ByVal dtLoginDate As String, ByVal StrUserID As String, ByVal sqlCommand As System.Data.SqlClient.SqlCommand, ByVal ObjConn As System.Data.SqlClient.SqlConnection)
        Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
        Dim DBCom As New dsMiscelleanous
        Dim ds As New DataSet
        Dim strPostType As Boolean = False
        Dim ex As Exception = Nothing
        Dim i As Integer
        Dim strDocResult As String
        Dim sleString As String
        Dim strNewFinDocID As String
        Dim JournalNumber As String
        Dim SQlString As String

        Try
            ' Clears the caller's parameters before binding its own; @DocID, @DocType and @LocID
            ' then serve both queries below.
            sqlCommand.Parameters.Clear()
            sqlCommand.Parameters.AddWithValue("@DocID", strDocID)
            sqlCommand.Parameters.AddWithValue("@DocType", strDocType)
            sqlCommand.Parameters.AddWithValue("@LocID", strLocID)
            ' Totals Stock.Cost for the document per product type and account mapping of
            ' strDocType, giving one row per distinct product type and D1/C1/D2/C2 combination. A
            ' product type with no mapping for this document type contributes no row. The result
            ' lands in a table named SamData in this local DataSet.
            SQlString = "Select Product.ProductTypeID,FaInvAccountMapping.D1AccountID, FaInvAccountMapping.C1AccountId,FaInvAccountMapping.D2AccountID, FaInvAccountMapping.C2AccountId,  SUM(Stock.Cost) as Amt" & _
                        " from Stock inner join Product on Stock.ProductID=Product.PRoductID" & _
                         " inner join ProductAr on Stock.ProductArID=ProductAr.ProductArID" & _
                         " inner join FaInvAccountMapping on FaInvAccountMapping.ProductTypeID=Product.ProductTypeID" & _
                         " where documentID=@DocID and FaInvAccountMapping.Doc_type=@DocType"

            SQlString = SQlString & " Group by Product.ProductTypeID,FaInvAccountMapping.D1AccountID, FaInvAccountMapping.C1AccountId,FaInvAccountMapping.D2AccountID, FaInvAccountMapping.C2AccountId "
            With sqlCommand
                .CommandType = CommandType.Text
                .CommandText = SQlString
                .Connection = ObjConn
            End With
            If IsNothing(sqlCommand.Connection) = False Then       'Added here to check whether Connection is Nothing or Not
                sqlDataAdapter.SelectCommand = sqlCommand
                sqlDataAdapter.Fill(ds, "SamData")
            End If

            SQlString = "Select yearpk as YearID,YearPeriodID as MonthID, CompanyID, PeriodID as intMonthID  "
            SQlString = SQlString & " from commonthmstr inner join comLocMstr on comLocMstr.LocationID=commonthmstr.locationID "
            ' Selects the location's period whose Fromdate to upTo_date range contains the login
            ' date, embedded as a month/day/year literal.
            SQlString = SQlString & " where comLocMstr.LocationID=@LocID and '" & CDate(dtLoginDate).ToString("MM/dd/yyyy") & "' between Fromdate and upTo_date"

            With sqlCommand
                .CommandType = CommandType.Text
                .CommandText = SQlString
                .Connection = ObjConn
            End With
            If IsNothing(sqlCommand.Connection) = False Then       'Added here to check whether Connection is Nothing or Not
                sqlDataAdapter.SelectCommand = sqlCommand
                sqlDataAdapter.Fill(ds, "Month")
            End If
            ' Cleared again so the dsFaCommon helpers below start from an empty parameter list on
            ' the shared command.
            sqlCommand.Parameters.Clear()
            strNewFinDocID = dsFaCommon.GetNewGuid(sqlCommand)
            JournalNumber = ""

            ' If no period matched, Month has no rows and Rows(0) throws, which aborts the posting
            ' and rolls back the caller's transaction.
            With ds.Tables("Month").Rows(0)
                strDocResult = dsFaCommon.InsertDocument1(strNewFinDocID, dtLoginDate, .Item("CompanyID").ToString, strLocID, gConstMinimumDate, StrUserID, .Item("YearID").ToString, .Item("MonthID").ToString, dtLoginDate, "JVRG", "JVRG for " & strDocType, "", gConstMinimumDate, "", gConstMinimumDate, "", "", sqlCommand, .Item("intMonthID"), strPostType, JournalNumber, "N")
            End With
            ' Each mapping row posts D1 and C1 always, and D2 and C2 only when the mapping
            ' supplies them, all with the same total. A row with both pairs yields four ledger
            ' lines under strNewFinDocID.
            For i = 0 To ds.Tables("SamData").Rows.Count - 1
                With ds.Tables("SamData").Rows(i)
                    ' The sign of Amt picks which amount argument gets the total. With Amt = 250,
                    ' D accounts get 250 in the first amount argument and C accounts get 250 in
                    ' the second. Zero or below takes the Else branch.
                    If .Item("Amt") > 0 Then
                        sleString = dsFaCommon.InsertfaGeneralLedger("GLDR", strNewFinDocID, .Item("D1AccountID").ToString, CDbl(.Item("Amt")), 0, "SJV for " & strDocType, sqlCommand, strLocID, "0", "")
                        sleString = dsFaCommon.InsertfaGeneralLedger("GLDR", strNewFinDocID, .Item("C1AccountID").ToString, CDbl(0), .Item("Amt"), "SJV for " & strDocType, sqlCommand, strLocID, "0", "")
                        If IsDBNull(.Item("D2AccountID")) = False Then
                            sleString = dsFaCommon.InsertfaGeneralLedger("GLDR", strNewFinDocID, .Item("D2AccountID").ToString, CDbl(.Item("Amt")), 0, "SJV for " & strDocType, sqlCommand, strLocID, "0", "")
                        End If
                        If IsDBNull(.Item("C2AccountID")) = False Then
                            sleString = dsFaCommon.InsertfaGeneralLedger("GLDR", strNewFinDocID, .Item("C2AccountID").ToString, CDbl(0), .Item("Amt"), "SJV for " & strDocType, sqlCommand, strLocID, "0", "")
                        End If
                    Else
                        ' Here the arguments swap and the amount is passed unchanged. Amt = -250
                        ' puts -250 in D1's second amount and C1's first; Amt = 0 still writes
                        ' lines, all with zero amounts.
                        sleString = dsFaCommon.InsertfaGeneralLedger("GLDR", strNewFinDocID, .Item("D1AccountID").ToString, CDbl(0), .Item("Amt"), "SJV for " & strDocType, sqlCommand, strLocID, "0", "")
                        sleString = dsFaCommon.InsertfaGeneralLedger("GLDR", strNewFinDocID, .Item("C1AccountID").ToString, CDbl(.Item("Amt")), 0, "SJV for " & strDocType, sqlCommand, strLocID, "0", "")
                        If IsDBNull(.Item("D2AccountID")) = False Then
                            sleString = dsFaCommon.InsertfaGeneralLedger("GLDR", strNewFinDocID, .Item("D2AccountID").ToString, CDbl(0), .Item("Amt"), "SJV for " & strDocType, sqlCommand, strLocID, "0", "")
                        End If
                        If IsDBNull(.Item("C2AccountID")) = False Then
                            sleString = dsFaCommon.InsertfaGeneralLedger("GLDR", strNewFinDocID, .Item("C2AccountID").ToString, CDbl(.Item("Amt")), 0, "SJV for " & strDocType, sqlCommand, strLocID, "0", "")
                        End If
                    End If

                End With
            Next
        Catch exp As Exception
            ex = exp
        End Try
        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & "dsFaCommon" & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Rejects one document: ProductionDocument becomes Rejected, Document becomes Cancelled, and
    ''' quantity held by its SamData lines is returned to the lots. SAV and every other type run the
    ''' same three statements, and unlike approval, no journal is posted. Success returns an empty
    ''' string; failure rolls back and rethrows.
    ''' </summary>
    Public Function RejectData(ByVal Docid As String, ByVal DocType As String, ByVal User As String, ByVal dtLoginDate As Date) As String
        Dim DBAcc As New DataBaseAccessSystem
        Dim DBCom As New dsMiscelleanous
        Dim sqlCommand As New SqlClient.SqlCommand
        Dim cn As SqlClient.SqlConnection
        Dim trn As SqlClient.SqlTransaction
        Dim SleString As String
        cn = DBAcc.dbConnection
        trn = cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim Ex As Exception = Nothing
        Try
            sqlCommand.Parameters.AddWithValue("@DocID", Docid)
            sqlCommand.Parameters.AddWithValue("@User", User)
            Select Case DocType
                Case "SAV"

                    SleString = ""
                    SleString = " UPDATE ProductionDocument SET Status = 'Rejected'"
                    SleString = SleString & " Where ProductionDocument.DocumentID = @DocID "
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With
                    SleString = ""
                    SleString = SleString & " UPDATE DOCUMENT SET Status = 'Cancelled'"
                    SleString = SleString & " WHERE DOCUMENT.DOCUMENTID=@DocID "
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With

                    'Release the ProductAr allocated qty
                    SleString = ""
                    ' Releases the part of each line that was booked but not available. With
                    ' BookQty 10 and AvailableQty 4, AllocatedQty drops by 6. Lines where BookQty
                    ' does not exceed AvailableQty are skipped, so allocation is only ever reduced
                    ' here.
                    SleString = SleString & " UPDATE Productar SET Allocatedqty = AllocatedQty-(samdata.bookqty-samdata.AvailableQty)"
                    SleString = SleString & " from samdata inner join productar on samdata.productarid=productar.productarid"
                    SleString = SleString & " where (samdata.bookqty-samdata.AvailableQty)>0 and Samdata.DOCUMENTID=@DocID "
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With
                Case Else

                    SleString = ""
                    SleString = " UPDATE ProductionDocument SET Status = 'Rejected'"
                    SleString = SleString & " Where ProductionDocument.DocumentID = @DocID"
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With

                    SleString = ""
                    SleString = SleString & " UPDATE DOCUMENT SET Status = 'Cancelled'"
                    SleString = SleString & " WHERE DOCUMENT.DOCUMENTID=@DocID "
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With

                    'Release the ProductAr allocated qty
                    SleString = ""
                    SleString = SleString & " UPDATE Productar SET Allocatedqty = AllocatedQty-(samdata.bookqty-samdata.AvailableQty)"
                    SleString = SleString & " from samdata inner join productar on samdata.productarid=productar.productarid"
                    SleString = SleString & " where (samdata.bookqty-samdata.AvailableQty)>0 and Samdata.DOCUMENTID=@DocID "
                    With sqlCommand
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = SleString
                        .Transaction = trn
                        .ExecuteNonQuery()
                    End With
            End Select
            ' Reached only after all three statements succeed, so a failure in the allocation
            ' release also leaves both statuses unchanged.
            trn.Commit()
            RejectData = ""
        Catch exp As Exception
            trn.Rollback()
            RejectData = "ERROR"
            Ex = exp
        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        DBAcc = Nothing
        ' Raised after the connection is closed. The message carries the original text plus the
        ' class name and the method that threw.
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message & vbCrLf & TypeName(Me) & ":" & Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Function
End Class
