' Shared helpers for document processing: status codes and fixed identifier strings, quote
' escaping for SQL text, an audit insert into DocumentTracking, and HTML mail sending.
' UpdateDocumentTracking runs two statements on the caller's SqlCommand, so that command must
' already have an open connection. EmailToEmployee reads its SMTP settings from comparameter,
' sends one message, and records undeliverable recipients in a local table that ErrorMailName
' turns into employee names for ErrMsg. The three database methods rethrow any failure as an
' ApplicationException carrying the message and the failing method's name.
Imports System.Data.SqlClient
Imports System.Net.Mail

Module ModuleCommon

    Public Const constfaDocStatusReversed As String = "X"
    Public Const constfaDocStatusRejected As String = "R"
    Public Const constfaDocStatusDeleted As String = "D"
    Public Const constfaDocStatusNew As String = "N"
    Public Const constfaDocStatusSubmitted As String = "S"
    Public Const constfaDocStatusApproved As String = "A"
    Public Const constfaDocStatusVouchered As String = "V"
    ''' <summary>
    ''' These identifiers are kept as String constants rather than Guid values, so any comparison
    ''' against them is a text comparison unless the caller converts.
    ''' </summary>
    Public Const constCaptiveInvoice As String = "64D2F5C6-9DC5-40C2-BD71-160E7DDAB6AB"

    Public Const constDcTypeRejection As String = "B78AF37B-F497-11D7-A0F4-0000E873C734"

    Public Const BSR As String = "C013FA8E-3FA9-11D6-B3AE-0050BA899FDD"

    Public Const constRejectStore As String = "C013FA8D-3FA9-11D6-B3AE-0050BA899FDD"
    Public Const constPGRN As String = "0B0F8892-6BD2-11D6-9EF3-0000E873C734"
    Public Const constCapGRN As String = "458525F0-472A-4F94-B9B4-E78D6ADA0039"
    Public Const constSuppGRN As String = "0B0F8891-6BD2-11D6-9EF3-0000E873C734"
    Public Const constSTMIn As String = "22516CFC-E42B-4C26-9AFD-D5D40F63B752"
    Public Const constSTMIn_WCR As String = "32516CFC-E42B-4C26-9AFD-D5D40F63B752"
    ''' <summary>
    ''' A writable module field rather than a Const, because a DateSerial call cannot appear in a
    ''' constant expression, so any code can reassign it.
    ''' </summary>
    Public gConstMinimumDate As Date = DateSerial(1899, 12, 31)
    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a SQL string literal, for example
    ''' O'Neil becomes O''Neil. When blnReturnNullIfBlank is True and str is empty or whitespace, it
    ''' returns the bare word NULL, which the caller must not wrap in quotes. A Nothing str throws
    ''' on Replace.
    ''' </summary>
    Public Function ReplaceQuote(ByVal str As String, _
         ByVal blnReturnNullIfBlank As Boolean) As _
              String

        Dim strNewStr As String
        strNewStr = str.Replace("'", "''")

        ' Blankness is tested on the original text after trimming, so "   " counts as blank and
        ' the escaped text is discarded.
        If blnReturnNullIfBlank And Trim(str) = "" Then strNewStr = "NULL"

        Return strNewStr


    End Function
    ''' <summary>
    ''' Adds one DocumentTracking row per call. LoginDate comes from the server's getdate(), not
    ''' from dLogindate. The row key is fetched first with a separate NEWID() query so it can be
    ''' passed as a parameter.
    ''' </summary>
    Public Sub UpdateDocumentTracking(ByVal strDocid As String, ByVal strStatus As String, ByVal dLogindate As Date, ByVal strUserID As String, ByVal SqlCmd As SqlCommand)

        Dim strCmd As String
        Dim strTrackinID As String
        Dim ex As Exception = Nothing
        Try

            strCmd = "Select NEWID()"
            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strCmd
                strTrackinID = .ExecuteScalar.ToString
            End With
            strCmd = ""
            strCmd = strCmd & " Insert Into DocumentTracking(TrackinID, DocumentID, Status, UpdatedBy, LoginDate)"
            strCmd = strCmd & " Values(@TrackinID, @DocumentID, @Status, @UpdatedBy, getdate())"

            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strCmd
                ' Nothing is replaced with an empty string so every parameter carries a value.
                .Parameters.AddWithValue("@TrackinID", If(strTrackinID, ""))
                .Parameters.AddWithValue("@DocumentID", If(strDocid, ""))
                .Parameters.AddWithValue("@Status", If(strStatus, ""))
                .Parameters.AddWithValue("@UpdatedBy", If(strUserID, ""))
                Try
                    .ExecuteNonQuery()
                Finally
                    .Parameters.RemoveAt("@TrackinID")
                    .Parameters.RemoveAt("@DocumentID")
                    .Parameters.RemoveAt("@Status")
                    .Parameters.RemoveAt("@UpdatedBy")
                End Try
            End With
        Catch exAppn As Exception
            ex = exAppn
        End Try


        If Not (ex Is Nothing) Then

            ' Only the message and method name survive; the original exception type and stack are
            ' not kept.
            Throw New System.ApplicationException(ex.Message & vbCrLf & "dsFaCommon" & ":" & ex.TargetSite.Name)

        End If
        ex = Nothing


    End Sub
    ''' <summary>
    ''' Sends one HTML mail using SMTP settings read from comparameter over the already open
    ''' ObjConn. ErrMsg is set when an address is recorded as unusable or the send fails.
    ''' </summary>
    Public Function EmailToEmployee(ByVal strEmailBody As String, ByVal StrEmail As String, ByVal StrSubject As String, ByVal ObjConn As SqlClient.SqlConnection, ByRef ErrMsg As String)


        Dim SmptpMail As New SmtpClient
        Dim ObjMailMessage As New System.Net.Mail.MailMessage
        Dim Ex As Exception = Nothing
        Dim dsDBaccess As New garsaLor.DataBaseAccessSystem
        Dim ds As New DataSet
        Dim ObjDataAdapter As New SqlClient.SqlDataAdapter
        Dim ObjCommand As New SqlClient.SqlCommand
        Dim strFrmEmailId, strCcEmail, StrPassword, StrEmaillHost, strCmd, StrPort As String
        Dim Emplid As String = ""
        Dim entID As Integer = 0

        Dim EmpIdOfEmptymailId As New DataTable
        Dim EmpId As New DataColumn("EmpId", Type.GetType("System.String"))
        EmpIdOfEmptymailId.Columns.Add(EmpId)
        Dim EmptymailName As String
        Dim FlagSsl As Boolean
        Try
            If StrSubject = "BPR APPROVAL" Then
            End If
            ' Each setting is a separate ExecuteScalar on the same command. A missing row yields
            ' Nothing, which becomes an empty String here and False for FlagSsl under implicit
            ' conversion.
            strCmd = " select paramvalue from comparameter where paramname = 'CredentialEMAILID' "
            With ObjCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strCmd
            End With
            ObjCommand.CommandText = strCmd
            strFrmEmailId = ObjCommand.ExecuteScalar
            strCmd = " select paramvalue from comparameter where paramname = 'CCEMAILID' "
            With ObjCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strCmd
            End With
            ObjCommand.CommandText = strCmd
            strCcEmail = ObjCommand.ExecuteScalar

            strCmd = " select paramvalue from comparameter where paramname = 'CredentialPASSWORD' "
            With ObjCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strCmd
            End With
            ObjCommand.CommandText = strCmd
            StrPassword = ObjCommand.ExecuteScalar
            strCmd = " select paramvalue from comparameter where paramname = 'CredentialPORT' "
            With ObjCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strCmd
            End With
            ObjCommand.CommandText = strCmd
            StrPort = ObjCommand.ExecuteScalar
            strCmd = " select paramvalue from comparameter where paramname = 'CredentialHOST' "
            With ObjCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strCmd
            End With
            ObjCommand.CommandText = strCmd
            StrEmaillHost = ObjCommand.ExecuteScalar
            strCmd = " select paramvalue from comparameter where paramname = 'EnableSsl' "
            With ObjCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strCmd
            End With
            ObjCommand.CommandText = strCmd
            FlagSsl = ObjCommand.ExecuteScalar
            ' The sender address doubles as the SMTP login name.
            SmptpMail.Credentials = New System.Net.NetworkCredential(strFrmEmailId, StrPassword)
            ' The port text converts implicitly, for example "587" becomes 587. Non-numeric text
            ' throws, and so does a number outside 0 to 65535; either reaches the outer catch.
            SmptpMail.Port = StrPort
            SmptpMail.Host = StrEmaillHost
            SmptpMail.EnableSsl = FlagSsl
            ' In Visual Basic, Nothing = "" is True, so a Nothing address takes the no-send branch
            ' as well.
            If Not StrEmail = "" Then
                Try
                    ObjMailMessage = New System.Net.Mail.MailMessage
                    ObjMailMessage.From = New MailAddress(strFrmEmailId)
                    ObjMailMessage.[To].Add(StrEmail)
                    ' A missing or malformed CC value throws here and is handled by the inner
                    ' catch, so it ends up in ErrMsg instead of escaping as an exception.
                    ObjMailMessage.CC.Add(strCcEmail)
                    ObjMailMessage.Subject = StrSubject
                    ObjMailMessage.Body = strEmailBody
                    ObjMailMessage.IsBodyHtml = True
                    SmptpMail.Send(ObjMailMessage)

                Catch sx As Exception
                    ' This matches the exact English message text, so it applies only when the
                    ' framework reports that wording. Other send failures are reported in ErrMsg.
                    If sx.Message = "The specified string is not in the form required for an e-mail address." Then
                        ' The table is created empty in this call and only this point or the
                        ' no-address branch adds to it, so here the Else branch is the one that
                        ' adds the row. The For bound is fixed when the loop starts, so rows added
                        ' inside it are not revisited.
                        If EmpIdOfEmptymailId.Rows.Count > 0 Then

                            For mailcount As Integer = 0 To EmpIdOfEmptymailId.Rows.Count - 1
                                If EmpIdOfEmptymailId.Rows(mailcount).Item("EmpId") <> Emplid Then
                                    Dim dr As DataRow
                                    dr = EmpIdOfEmptymailId.NewRow
                                    dr("EmpId") = Emplid
                                    EmpIdOfEmptymailId.Rows.Add(dr)
                                End If
                            Next
                        Else
                            Dim dr As DataRow
                            dr = EmpIdOfEmptymailId.NewRow
                            dr("EmpId") = Emplid
                            EmpIdOfEmptymailId.Rows.Add(dr)
                        End If

                    Else
                        ' Because no row was recorded on this path, the check after the Try leaves
                        ' this message in place.
                        ErrMsg = sx.Message
                    End If
                End Try

            Else


                If EmpIdOfEmptymailId.Rows.Count > 0 Then

                    For mailcount As Integer = 0 To EmpIdOfEmptymailId.Rows.Count - 1
                        If EmpIdOfEmptymailId.Rows(mailcount).Item("EmpId") <> Emplid Then
                            Dim dr As DataRow
                            dr = EmpIdOfEmptymailId.NewRow
                            dr("EmpId") = Emplid
                            EmpIdOfEmptymailId.Rows.Add(dr)
                        End If
                    Next
                Else
                    Dim dr As DataRow
                    dr = EmpIdOfEmptymailId.NewRow
                    dr("EmpId") = Emplid
                    EmpIdOfEmptymailId.Rows.Add(dr)
                End If
            End If

            ' Any recorded row produces the error text, including the case where StrEmail was
            ' empty and nothing was sent. The function declares no return type and never returns a
            ' value, so callers get Nothing and learn the outcome only through ErrMsg or an
            ' exception.
            If EmpIdOfEmptymailId.Rows.Count > 0 Then
                EmptymailName = ErrorMailName(EmpIdOfEmptymailId, ObjConn)
                ErrMsg = "Email id not in proper format : Email not send to " & EmptymailName
            End If


        Catch exAppn As Exception
            Ex = exAppn
        End Try

        If Not (Ex Is Nothing) Then
            Throw New System.ApplicationException(Ex.Message & vbCrLf & ":" & Ex.TargetSite.Name)

        End If
        Ex = Nothing

    End Function

    ''' <summary>
    ''' Looks up each EmpId in cmsEmployee and joins the names, each preceded by a space. For rows
    ''' E1 and E2 with names A and B, the result is " A B". An ID with no match adds only the space,
    ''' and an empty table returns "".
    ''' </summary>
    Public Function ErrorMailName(ByVal EmpIdOfEmptymailId As DataTable, ByVal ObjConn As SqlClient.SqlConnection) As String

        Dim ObjCommand As New SqlClient.SqlCommand
        Dim Ex As Exception = Nothing
        Dim strCmd, NameOfEmptymail As String
        NameOfEmptymail = ""
        Try

            For mailid As Integer = 0 To EmpIdOfEmptymailId.Rows.Count - 1
                strCmd = " Select EmployeeName from cmsEmployee   "
                strCmd = strCmd & " Where cmsEmployee.EmployeeID = @EmpId"
                With ObjCommand
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strCmd
                    ' Clearing the parameters first keeps exactly one @EmpId on the reused command
                    ' for each iteration.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@EmpId", EmpIdOfEmptymailId.Rows(mailid).Item("EmpId").ToString)
                End With
                NameOfEmptymail = NameOfEmptymail & " " & ObjCommand.ExecuteScalar
            Next
            ' The return sits inside the Try, so a failed lookup skips it and reaches the rethrow
            ' below.
            Return NameOfEmptymail
        Catch exAppn As Exception
            Ex = exAppn
        End Try
        If Not (Ex Is Nothing) Then
            Throw New System.ApplicationException(Ex.Message & vbCrLf & ":" & Ex.TargetSite.Name)

        End If
        Ex = Nothing

    End Function

End Module
