' Reads and advances a multi-level document approval workflow stored in SQL Server tables.
' FrmApprovals_Load lists the document types that need approval, and cmdView_Click lists the
' pending Approvals rows one user may act on; each fills a DataSet through a new
' DataBaseAccessSystem connection. cmdApprove_Click takes rows shaped like the cmdView_Click
' result and marks them approved inside one transaction. For each row it either calls
' InsertNewApproval to open the next approval level or sets the purchase order or purchase indent
' status to Approved. The three methods that obtain their own connection close it when it is still
' open, and rethrow failures as an ApplicationException carrying the class and method name.
Imports System.Data.SqlClient
Public Class dsApprovals
    ''' <summary>
    ''' Returns a DataSet whose "DocType" table holds DocumentType and Description for every type
    ''' flagged IsAppreq=1. The table is empty when no type is flagged. On failure the method throws
    ''' instead of returning.
    ''' </summary>
    Public Function FrmApprovals_Load() As DataSet
        Dim dsData As DataSet = New DataSet
        Dim dbData As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim sqlcmdCommand As SqlCommand = New SqlCommand
        Dim sqldaData As SqlDataAdapter = New SqlDataAdapter
        Dim sqlconData As SqlConnection = dbData.dbConnection
        Dim ObjExcception As Exception = Nothing
        Try
            Dim strQuery As String
            strQuery = " Select DocumentType, Description from documentType where IsAppreq=1 "
            With sqlcmdCommand
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = sqlconData
            End With
            ' When dbConnection gives no connection, Fill is skipped and an empty DataSet with no
            ' "DocType" table is returned, so Tables("DocType") is Nothing for the caller.
            If IsNothing(sqlcmdCommand.Connection) = False Then
                With sqldaData
                    .SelectCommand = sqlcmdCommand
                    .Fill(dsData, "DocType")
                End With
            End If
            FrmApprovals_Load = dsData
            dsData = Nothing
            sqlcmdCommand = Nothing
            sqldaData = Nothing
        Catch ex As Exception
            dsData = Nothing
            FrmApprovals_Load = Nothing
            sqlcmdCommand = Nothing
            sqldaData = Nothing
            ObjExcception = ex
        End Try
        ' Fill opens a closed connection and closes it again, so this only matters when
        ' dbConnection handed back an already open connection.
        If sqlconData.State = ConnectionState.Open Then
            sqlconData.Close()
        End If
        sqlconData = Nothing
        dbData = Nothing
        If Not (ObjExcception Is Nothing) Then
            ' The new message is the original text, a line break, then "dsApprovals:" and the name
            ' of the method where the exception was raised.
            Throw New ApplicationException(ObjExcception.Message & vbCrLf & TypeName(Me) & ":" & ObjExcception.TargetSite.Name)
        End If
        ObjExcception = Nothing
    End Function
    ''' <summary>
    ''' Returns table "View" with one row per Approvals record still pending at a level assigned to
    ''' StrUserID. An empty strDocType means every document type.
    ''' </summary>
    Public Function cmdView_Click(ByVal strDocType As String, ByVal StrUserID As String) As DataSet
        Dim dsData As DataSet = New DataSet
        Dim dbData As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim sqlcmdCommand As SqlCommand = New SqlCommand
        Dim sqldaData As SqlDataAdapter = New SqlDataAdapter
        Dim sqlconData As SqlConnection = dbData.dbConnection
        Dim ObjExcception As Exception = Nothing
        Try
            Dim strQuery As String
            strQuery = " Select comlocmstr.LocName,Document.UserDocumentNumber, Document.DocumentDate,Approvals.*,  Document.DocumentType  "
            ' Every row gets a bit column YN fixed at 0, so the DataSet carries a boolean column
            ' alongside the approval data.
            strQuery = strQuery & " , CAST(0 as BIT) as YN"
            strQuery = strQuery & " from Approvals inner join Document on Approvals.DocumentID=Document.DocumentID "
            strQuery = strQuery & " inner join comlocmstr on comlocmstr.LocationID=Document.LocationID"
            ' The matrix is selected by the document's location, type and creator. Its detail rows
            ' are then matched on the Approvals row's level, so a document appears only for the
            ' user assigned to its current level.
            strQuery = strQuery & " inner join ApprovalMatrix on ApprovalMatrix.LocationID=Document.LocationID and ApprovalMatrix.DocumentType=Document.DocumentType "
            strQuery = strQuery & " and ApprovalMatrix.cruserid=Document.CreatedBy "
            strQuery = strQuery & " inner join ApprovalMatrixdtls on ApprovalMatrixdtls.MatrixID=ApprovalMatrix.MatrixID "
            strQuery = strQuery & " and Approvals.App_level=ApprovalMatrixdtls.App_Level "
            ' BETWEEN is inclusive, so a Doc_value of 5000 matches a detail band of 1000 to 5000
            ' as well as 1000 to 10000.
            strQuery = strQuery & " where Doc_value between min and max "
            strQuery = strQuery & " AND ApprovalMatrixdtls.App_UserID=@UserID and isApproved=0"
            ' The filter text and the @DocType parameter (added below) are guarded by the same
            ' test, so the placeholder and its value always appear together.
            If strDocType <> "" Then
                strQuery = strQuery & " and  Document.Documenttype=@DocType"
            End If
            With sqlcmdCommand
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = sqlconData
                .Parameters.Clear()
                .Parameters.AddWithValue("@UserID", StrUserID)
                If strDocType <> "" Then
                    .Parameters.AddWithValue("@DocType", strDocType)
                End If
            End With

            If IsNothing(sqlcmdCommand.Connection) = False Then
                With sqldaData
                    .SelectCommand = sqlcmdCommand
                    .Fill(dsData, "View")
                End With
            End If
            cmdView_Click = dsData
            dsData = Nothing
            sqlcmdCommand = Nothing
            sqldaData = Nothing
        Catch ex As Exception
            dsData = Nothing
            cmdView_Click = Nothing
            sqlcmdCommand = Nothing
            sqldaData = Nothing
            ObjExcception = ex
        End Try
        If sqlconData.State = ConnectionState.Open Then
            sqlconData.Close()
        End If
        sqlconData = Nothing
        dbData = Nothing
        If Not (ObjExcception Is Nothing) Then
            Throw New ApplicationException(ObjExcception.Message & vbCrLf & TypeName(Me) & ":" & ObjExcception.TargetSite.Name)
        End If
        ObjExcception = Nothing
    End Function
    ''' <summary>
    ''' Approves every row of DstData.Tables(0), using its DocumentID, App_Level,
    ''' UserDocumentNumber, Doc_value and DocumentType columns. The YN column is not consulted.
    ''' Returns a success message, or throws after rolling everything back.
    ''' </summary>
    Public Function cmdApprove_Click(ByVal DstData As DataSet, ByVal StrUserID As String, ByVal dtloginDate As Date) As String
        Dim dsData As DataSet = New DataSet
        Dim dbData As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim sqlcmdCommand As SqlCommand = New SqlCommand
        Dim sqldaData As SqlDataAdapter = New SqlDataAdapter
        Dim sqlconData As SqlConnection = dbData.dbConnection
        Dim ObjExcception As Exception = Nothing
        Dim sqlTransData As SqlTransaction
        Try
            Dim strQuery As String
            Dim intcount As Integer
            Dim intcounter As Integer
            Dim intReturn As Integer
            Dim intApprovalLevel As Integer
            ' BeginTransaction needs an open connection. Every command below, including those
            ' InsertNewApproval runs on the shared command, uses this transaction, so Commit or
            ' Rollback covers the whole batch.
            sqlTransData = sqlconData.BeginTransaction
            ' The first pass checks all rows before anything is updated, so a single row already
            ' approved at its level aborts the whole batch.
            For intcount = 0 To DstData.Tables(0).Rows.Count - 1
                strQuery = " Select Count(*) from Approvals "
                strQuery = strQuery & " Where DocumentID=@DocumentID"
                strQuery = strQuery & " AND App_Level=@AppLevel"
                strQuery = strQuery & " AND isApproved=1"
                With sqlcmdCommand
                    .CommandType = CommandType.Text
                    .CommandText = strQuery
                    .Connection = sqlconData
                    .Transaction = sqlTransData
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", DstData.Tables(0).Rows(intcount).Item("DocumentID").ToString)
                    .Parameters.AddWithValue("@AppLevel", DstData.Tables(0).Rows(intcount).Item("App_Level").ToString)
                    ' The Count(*) result is turned into text and converted implicitly to Integer.
                    intReturn = .ExecuteScalar.ToString
                End With
                If intReturn > 0 Then
                    Throw New ApplicationException("Document Number : " & DstData.Tables(0).Rows(intcount).Item("UserDocumentNumber").ToString & "is Already Approved!!")
                End If
            Next
            For intcounter = 0 To DstData.Tables(0).Rows.Count - 1
                strQuery = " Update Approvals"
                strQuery = strQuery & " Set App_User_ID=@UserID, IsApproved='1', ApprovedDate=@ApprovedDate"
                strQuery = strQuery & " Where DocumentID=@DocumentID"
                strQuery = strQuery & " AND App_Level=@AppLevel"
                ' The isApproved=0 condition limits the update to the pending record at that
                ' level.
                strQuery = strQuery & " AND isApproved=0"

                With sqlcmdCommand
                    .CommandType = CommandType.Text
                    .CommandText = strQuery
                    .Connection = sqlconData
                    .Transaction = sqlTransData
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@UserID", StrUserID)
                    ' The approval date is sent as month/day/year text, and any time of day is
                    ' dropped.
                    .Parameters.AddWithValue("@ApprovedDate", dtloginDate.ToString("MM/dd/yyyy"))
                    .Parameters.AddWithValue("@DocumentID", DstData.Tables(0).Rows(intcounter).Item("DocumentID").ToString)
                    .Parameters.AddWithValue("@AppLevel", DstData.Tables(0).Rows(intcounter).Item("App_Level").ToString)
                    .ExecuteNonQuery()
                End With
                ' NoOfApprovals is the number of levels the document's matrix requires. It is read
                ' after the update but inside the same transaction.
                strQuery = " Select NoOfApprovals"
                strQuery = strQuery & " from Approvals inner join Document on Approvals.DocumentID=Document.DocumentID  "
                strQuery = strQuery & " inner join ApprovalMatrix on ApprovalMatrix.LocationID=Document.LocationID and ApprovalMatrix.DocumentType=Document.DocumentType  "
                ' This matrix join uses Document.CreatedBy, as cmdView_Click does, so both
                ' select the same matrix.
                strQuery = strQuery & " and ApprovalMatrix.cruserid=Document.CreatedBy "
                strQuery = strQuery & " Where Document.DocumentID=@DocumentID"

                With sqlcmdCommand
                    .CommandType = CommandType.Text
                    .CommandText = strQuery
                    .Connection = sqlconData
                    .Transaction = sqlTransData
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", DstData.Tables(0).Rows(intcounter).Item("DocumentID").ToString)
                    intApprovalLevel = .ExecuteScalar.ToString
                End With
                ' With NoOfApprovals 3, a row at level 1 or 2 gets a new pending record at the
                ' next level, while a row at level 3 takes the final branch and sets the document
                ' status.
                If intApprovalLevel > CInt(DstData.Tables(0).Rows(intcounter).Item("App_level").ToString) Then
                    With DstData.Tables(0).Rows(intcounter)
                        ' The command passed here still holds the transaction, so the insert and
                        ' reads inside InsertNewApproval join it. An error there lands in the
                        ' catch below and rolls back the batch.
                        InsertNewApproval(.Item("DocumentID").ToString, .Item("Doc_value").ToString, CInt(.Item("App_level").ToString), sqlconData, sqlcmdCommand)
                    End With
                Else
                    ' "PO" documents update PurchaseOrder and "PIN" documents update
                    ' PurchaseIndent, both keyed by DocumentID.
                    If DstData.Tables(0).Rows(intcounter).Item("DocumentType").ToString() = "PO" Then
                        strQuery = " Update PurchaseOrder Set Status='Approved'"
                        strQuery = strQuery & " Where DocumentID=@DocumentID"
                    ElseIf DstData.Tables(0).Rows(intcounter).Item("DocumentType").ToString() = "PIN" Then
                        strQuery = " Update PurchaseIndent Set Status='Approved'"
                        strQuery = strQuery & " Where DocumentID=@DocumentID"
                    End If
                    With sqlcmdCommand
                        .CommandType = CommandType.Text
                        .CommandText = strQuery
                        .Connection = sqlconData
                        .Transaction = sqlTransData
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", DstData.Tables(0).Rows(intcounter).Item("DocumentID").ToString)
                        .ExecuteNonQuery()
                    End With
                End If
            Next
            ' The result text is set before Commit. If Commit throws, the catch replaces it with
            ' Nothing and rethrows.
            cmdApprove_Click = "Document Approved Sucessfully"
            sqlTransData.Commit()
        Catch ex As Exception
            ' Rolling back undoes every update and insert of the batch, including rows processed
            ' before the failing one.
            sqlTransData.Rollback()
            dsData = Nothing
            cmdApprove_Click = Nothing
            sqlcmdCommand = Nothing
            sqldaData = Nothing
            ObjExcception = ex
        End Try
        If sqlconData.State = ConnectionState.Open Then
            sqlconData.Close()
        End If
        sqlconData = Nothing
        dbData = Nothing
        If Not (ObjExcception Is Nothing) Then
            Throw New ApplicationException(ObjExcception.Message & vbCrLf & TypeName(Me) & ":" & ObjExcception.TargetSite.Name)
        End If
        ObjExcception = Nothing
    End Function
    ''' <summary>
    ''' Has no declared return type, so it returns Object, which holds a success string. It runs on
    ''' the caller's connection and command, never opens or closes the connection, and leaves the
    ''' command's transaction as the caller set it.
    ''' </summary>
    Public Function InsertNewApproval(ByVal StrDocID As String, ByVal StrDocValue As String, ByVal intLevel As Integer, ByVal ObjConn As SqlConnection, ByVal sqlcmd As SqlCommand)
        Dim dsData As DataSet = New DataSet
        Dim sqlda As SqlDataAdapter = New SqlDataAdapter
        Dim ObjExcception As Exception = Nothing
        Try
            Dim strQuery, Temp, BName, strMessage, strSubject As String
            Dim I As Integer
            ' With no column list, the values fill the Approvals columns in table order: document
            ' id, document value, new level, NULL, 0, NULL.
            strQuery = " Insert into Approvals values(@DocID,@DocValue"
            strQuery = strQuery & " , @Level,NULL,0,NULL)"

            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = ObjConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocID", StrDocID)
                .Parameters.AddWithValue("@DocValue", StrDocValue)
                ' The new record sits one level above the one just approved, so level 2 becomes
                ' "3".
                .Parameters.AddWithValue("@Level", CStr(intLevel + 1))
                .ExecuteNonQuery()
            End With


            'Code for Fetching Company Name
            strQuery = "Select Distinct CompanyName From comCompanyMstr Inner Join Document On Document.CompanyId = comCompanyMstr.CompanyId"
            ' IN with a single parameter behaves as equality. ExecuteScalar keeps the first
            ' company name if the join yields several.
            strQuery = strQuery & " Where Document.DocumentId in (@DocID)"

            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocID", StrDocID)
                Temp = .ExecuteScalar
            End With
            'Code Fetching Company Name Completed..
            'cODE FOR fETCHING EMAIL iNVOICE HEADING
            strQuery = " select paramvalue from comparameter where paramname = 'InvoiceEmailHeading' "
            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strQuery
            End With
            sqlcmd.CommandText = strQuery
            ' BName holds the InvoiceEmailHeading parameter value, or Nothing when no such row
            ' exists.
            BName = sqlcmd.ExecuteScalar

            ' Selects the still-pending records for this one document, now including the record
            ' inserted above. It adds each assigned approver's user id, name and email and the
            ' document type description.
            strQuery = " Select comlocmstr.LocName,Document.UserDocumentNumber as DocNo, Document.DocumentDate as DocDate,Approvals.*,  Document.DocumentType  "
            strQuery = strQuery & " ,Comusermstr.UserId,comusermstr.FullName,Document.CreatedBy, comusermstr.Email, DocumentType.description as DocType , CAST(0 as BIT) as YN"
            strQuery = strQuery & " from Approvals inner join Document on Approvals.DocumentID=Document.DocumentID "
            strQuery = strQuery & " inner join comlocmstr on comlocmstr.LocationID=Document.LocationID"
            strQuery = strQuery & " inner join ApprovalMatrix on ApprovalMatrix.LocationID=Document.LocationID and ApprovalMatrix.DocumentType=Document.DocumentType "
            strQuery = strQuery & " and ApprovalMatrix.cruserid=Document.Preparedby "
            strQuery = strQuery & " inner join ApprovalMatrixdtls on ApprovalMatrixdtls.MatrixID=ApprovalMatrix.MatrixID "
            strQuery = strQuery & " and Approvals.App_level=ApprovalMatrixdtls.App_Level "
            strQuery = strQuery & " inner join comUserMstr on comusermstr.userid=ApprovalMatrixdtls.App_UserID"
            strQuery = strQuery & " inner join DocumentType on Document.DocumentType=DocumentType.DocumentType           "
            strQuery = strQuery & " where Doc_value between min and max "
            strQuery = strQuery & " AND Document.DocumentID=@DocID "
            strQuery = strQuery & " and isApproved=0"
            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = ObjConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocID", StrDocID)
            End With
            If IsNothing(sqlcmd.Connection) = False Then
                With sqlda
                    .SelectCommand = sqlcmd
                    ' Because the connection is already open within the transaction, Fill leaves
                    ' it open for the caller.
                    .Fill(dsData, "View")
                End With
            End If
            strSubject = " PENDING FOR APPROVAL "
            ' For each pending row, an HTML message is built with the heading, the company name, a
            ' header row and one data row of type, location, number, date and creator. Each row's
            ' text replaces the previous one in strMessage.
            If dsData.Tables("View").Rows.Count > 0 Then
                For I = 0 To dsData.Tables("View").Rows.Count - 1
                    With dsData.Tables("View").Rows(I)
                        strMessage = "<p>" & BName & "<p>"
                        strMessage = strMessage & "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> <tr>"
                        strMessage = strMessage & "<th style='border-bottom:1px solid #000000' align='center' colspan='5'>" & Temp & "</th></tr> "
                        strMessage = strMessage & "<tr><th style='border-bottom:1px solid #000000' colspan='5' align = 'center'> PENDING FOR APPROVALS </th></tr>"
                        strMessage = strMessage & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Document Type</th>"
                        strMessage = strMessage & "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Location </th>"
                        strMessage = strMessage & "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Document No</th>"
                        strMessage = strMessage & "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Document Date</th>"
                        strMessage = strMessage & "<th style='border-bottom:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Created By</th> "
                        strMessage = strMessage & "</tr>"
                        strMessage = strMessage & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("DocTYpe").ToString & "</td>"
                        strMessage = strMessage & "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("locName").ToString & "</td>"
                        strMessage = strMessage & "<td colspan='2' style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("DocNo").ToString & "</td>"
                        strMessage = strMessage & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & .Item("DocDate").ToString & "</td>"
                        strMessage = strMessage & "<td style='padding-left:10px;'>" & .Item("CreatedBy").ToString & "</td> </tr>"
                        strMessage = strMessage & "</table>"
                    End With
                Next
            End If

            ' The success text becomes the return value only when every step above has run.
            InsertNewApproval = "Document Approved Sucessfully"
        Catch ex As Exception
            dsData = Nothing
            InsertNewApproval = Nothing
            sqlcmd = Nothing
            sqlda = Nothing
            ObjExcception = ex
        End Try
        ' Rethrowing lets cmdApprove_Click's catch roll back the transaction. That catch wraps the
        ' message again, so the final text names both methods.
        If Not (ObjExcception Is Nothing) Then
            Throw New ApplicationException(ObjExcception.Message & vbCrLf & TypeName(Me) & ":" & ObjExcception.TargetSite.Name)
        End If
        ObjExcception = Nothing
    End Function
End Class
