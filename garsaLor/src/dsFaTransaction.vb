' Serves a finance voucher screen: it loads lookup lists and menu entries, searches for documents,
' opens one document's ledger and tax lines, saves vouchers and moves documents between statuses.
' Each public method builds its own connection from DataBaseAccessSystem and closes it in Finally.
' Save and ChangeStatus run all their writes on one SqlCommand enlisted in one SqlTransaction, so
' every helper they call shares that command and commits or rolls back with it.
' SetDocumentIDCommand resets that shared command before each statement. Every method turns a
' caught exception into an ApplicationException carrying the message, the class name and the
' failing method's name.
Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' Stateless data-access class: there are no fields, so any instance can serve any call and nothing
''' carries over between calls.
''' </summary>
Public Class dsFaTransaction


    ''' <summary>
    ''' Fills one DataSet with four lookup tables on one connection: document types, tax forms, TDS
    ''' types with their ledger accounts, and tax-type purchase charges. One command and one adapter
    ''' are reused for every query.
    ''' </summary>
    Public Function frmFaTransaction_Load() As DataSet

        Dim strSql As String = ""
        Dim dstFlx As New DataSet
        Dim objException As System.Exception = Nothing
        Dim dbAccessObj As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = dbAccessObj.dbConnection()
        Dim cmdGeneral As New SqlCommand
        Dim sqlDataAd As New SqlDataAdapter


        Try


            strSql = " "
            strSql = strSql & " Select DocType, Description, isnull(TaxReq,'N') as TaxReq, isnull(IsMatching,'0') as IsMatching"
            strSql = strSql & " from faDocTypeMstr "
            strSql = strSql & " order by doctype "

            With cmdGeneral
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With

            sqlDataAd.SelectCommand = cmdGeneral
            ' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards,
            ' so the connection does not need to be opened here. The Finally block still closes it
            ' in case it was handed back already open.
            sqlDataAd.Fill(dstFlx, "faDocTypeMstr")


            '***************************Tax Changes******************************************
            strSql = " select cast(CodeID as varchar(50)) as TaxFormID,Name As TaxFormName from Code where CodeTypeID ='87C386EB-D785-11D7-9323-0050BA8C68AC'"
            ' The ID is cast to varchar(50) so the client receives text rather than a GUID value;
            ' the same cast is used for the other IDs below.
            With cmdGeneral
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sqlDataAd.SelectCommand = cmdGeneral
            sqlDataAd.Fill(dstFlx, "TaxForm")

            ' The inner join keeps only TDS entries whose AccountID exists in faChartOfAccounts,
            ' so a TDS type without a ledger account never appears in the TdsType table.
            strSql = " SELECT  faTdsMstr.TDSID, faTdsMstr.TDSname, faChartOfAccounts.AccountCode, "
            strSql = strSql & " cast(faTdsMstr.AccountID as varchar(50)) as AccountID, "
            strSql = strSql & " faChartOfAccounts.AccountName FROM faTdsMstr "
            strSql = strSql & " INNER JOIN faChartOfAccounts ON "
            strSql = strSql & " faTdsMstr.AccountID = faChartOfAccounts.AccountID "
            ' Only CommandText changes here; the connection and CommandType set on the earlier
            ' queries stay on the reused command.
            With cmdGeneral
                .CommandText = strSql
            End With
            sqlDataAd.SelectCommand = cmdGeneral
            sqlDataAd.Fill(dstFlx, "TdsType")


            ' DISTINCT removes repeated charge rows, and a missing TaxValue is returned as a
            ' TaxRate of 0.
            strSql = " SELECT DISTINCT cast(PurchaseChargeID as varchar(50))as PurchaseChargeID, "
            strSql = strSql & " Code, Name, isnull(TaxValue,0) as TaxRate, TaxCatg From PurchaseCharge"
            strSql = strSql & " WHERE (PurchaseCharge.ISTax = '1')  AND "
            strSql = strSql & " (PurchaseCharge.TaxCatg = '{445EA47B-C95B-11D7-9313-0050BA8C68AC}')"

            With cmdGeneral
                .CommandText = strSql
            End With
            sqlDataAd.SelectCommand = cmdGeneral
            sqlDataAd.Fill(dstFlx, "SalesRate")

            ' The returned reference is taken here, so clearing dstFlx in Finally does not empty
            ' what the caller receives.
            Return dstFlx


        Catch objException

            ' Once this Catch has run, objException is set and Finally throws, so the caller
            ' receives an ApplicationException and never this Nothing.
            Return Nothing

        Finally

            ' Runs on both success and failure, so the connection is released even when a Fill
            ' throws part way through.
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If

            sqlConn = Nothing
            dbAccessObj = Nothing
            cmdGeneral = Nothing
            dstFlx = Nothing
            sqlDataAd = Nothing

            If Not objException Is Nothing Then
                ' TargetSite is the method in which the original exception was raised, which may
                ' be inside the data provider and not this class.
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns the document-type and status rows that drive the menu, plus the MenuList rows
    ''' flagged as hidden, in a single DataSet.
    ''' </summary>
    Public Function GetMenuItems() As DataSet

        Dim strSql As String = ""
        Dim dstFlx As New DataSet
        Dim objException As System.Exception = Nothing
        Dim dbAccessObj As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = dbAccessObj.dbConnection()
        Dim cmd As New SqlCommand
        Dim sqlDataAd As New SqlDataAdapter


        Try

            strSql = " "
            ' Gives one row per mapped pair of document type and status with StatusLevel above 0,
            ' sorted by MenuOrder and then StatusLevel. IsEntryForm is always a false bit, and
            ' PreviousStatus repeats the status code under a second name.
            strSql = strSql & " Select faDocTypeMstr.*,faStatus.*,CAST(0 AS bit) as IsEntryForm,SubMenuName,faStatus.Status as PreviousStatus  from faDocTypeMstr INNER JOIN"
            strSql = strSql & " faDocTypeStatusMapping ON faDocTypeMstr.DocType = faDocTypeStatusMapping.DocType"
            strSql = strSql & " INNER JOIN faStatus ON faDocTypeStatusMapping.Status = faStatus.Status"
            strSql = strSql & " where isMenuItem = 1 and StatusLevel>0"
            strSql = strSql & " order by MenuOrder,StatusLevel "

            With cmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With

            sqlDataAd.SelectCommand = cmd
            sqlDataAd.Fill(dstFlx, "faDocTypeMstr")

            ' Only MenuList rows with Hidden = 'Y' are loaded, as a separate table the caller can
            ' check menu entries against.
            strSql = " select * from MenuList where Hidden = 'Y' "
            With cmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With

            sqlDataAd.SelectCommand = cmd
            sqlDataAd.Fill(dstFlx, "MenuList")

            Return dstFlx

        Catch objException

            Return Nothing

        Finally

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If

            sqlConn = Nothing
            dbAccessObj = Nothing
            cmd = Nothing
            dstFlx = Nothing
            sqlDataAd = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Lists the statuses mapped to the given document type, lowest StatusLevel first, in a
    ''' DocStatus table. An unknown type gives an empty table, not an error.
    ''' </summary>
    Public Function cmbDocType_Click(ByVal strDocType As String) As DataSet

        Dim strSql As String = ""
        Dim dstFlx As New DataSet
        Dim objException As System.Exception = Nothing
        Dim dbAccessObj As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = dbAccessObj.dbConnection()
        Dim cmdGeneral As New SqlCommand
        Dim sqlDataAd As New SqlDataAdapter


        strSql = Left(" ", 1)

        Try

            strSql = " SELECT faStatus.Status, faStatus.StatusName, faStatus.StatusLevel"
            strSql = strSql & " FROM faStatus INNER JOIN"
            strSql = strSql & " faDocTypeStatusMapping ON faStatus.Status = faDocTypeStatusMapping.Status"
            ' The value is spliced into the SQL text, so ReplaceQuote doubles any single quote to
            ' keep the string literal closed; with False, a blank type stays an empty literal.
            strSql = strSql & " where doctype ='" & ReplaceQuote(strDocType, False) & "'"
            strSql = strSql & " ORDER BY faStatus.StatusLevel"

            With cmdGeneral
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With

            sqlDataAd.SelectCommand = cmdGeneral
            sqlDataAd.Fill(dstFlx, "DocStatus")

            Return dstFlx


        Catch objException

            Return Nothing

        Finally

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If

            sqlConn = Nothing
            dbAccessObj = Nothing
            cmdGeneral = Nothing
            dstFlx = Nothing
            sqlDataAd = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If

        End Try


    End Function

    ''' <summary>
    ''' Saves the voucher in dstFlx through dsFaCommon.SaveFinanceData inside one transaction and
    ''' returns a message for the user. strLoginLocShortName is not used here.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet, ByVal blnOpening As Boolean, ByVal strLoginLocShortName As String, ByVal intMonthID As Integer) As String

        Dim strSql As String = ""
        Dim strRefNo As String
        Dim strMessage As String
        Dim dstGen As New DataSet
        Dim objException As System.Exception = Nothing
        Dim dbAccessObj As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = dbAccessObj.dbConnection()
        ' BeginTransaction needs an open connection, so dbConnection is relied on to return one
        ' already opened. This call sits outside the Try, so a failure here reaches the caller
        ' unwrapped.
        Dim sqlTx As SqlTransaction = sqlConn.BeginTransaction()
        Dim sqlCmd As New SqlCommand
        Dim sqlDataAd As New SqlDataAdapter


        ' Every statement run through sqlCmd must carry this transaction, because SQL Server
        ' rejects commands on a connection with a pending local transaction unless they are
        ' enlisted in it.
        sqlCmd.Connection = sqlConn
        sqlCmd.Transaction = sqlTx


        Try

            ''***********************To generate new document number************************
            strRefNo = dsFaCommon.SaveFinanceData(dstFlx, sqlCmd, intMonthID, blnOpening)
            ' Commit comes only after SaveFinanceData returns, so a failure at any point in the
            ' save leaves nothing written.
            sqlTx.Commit()

            ' The message is chosen from the first HDR row's DocumentID as it stands after the
            ' save: an empty value gives the created message with the returned number, anything
            ' else gives the updated message.
            If dstFlx.Tables("HDR").Rows(0).Item("DocumentID") = "" Then
                strMessage = " Document No " & strRefNo & " Created Successfully"
            Else
                strMessage = " Document Updated  Successfully"
            End If

            Return strMessage

        Catch objException

            ' Undoes all of the save's writes. Finally then throws, so the Nothing returned here
            ' never reaches the caller.
            sqlTx.Rollback()
            Return Nothing


        Finally

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If

            sqlConn = Nothing
            dbAccessObj = Nothing
            sqlCmd = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Makes text safe to place inside a SQL single-quoted literal by doubling each quote, so ab'c
    ''' becomes ab''c. If blnReturnNullIfBlank is True and the text is empty or only spaces, the
    ''' bare word NULL is returned instead, meant to be used without surrounding quotes. A Nothing
    ''' argument throws on Replace.
    ''' </summary>
    Public Function ReplaceQuote(ByVal str As String, ByVal blnReturnNullIfBlank As Boolean) As String
        ReplaceQuote = str.Replace("'", "''")
        If blnReturnNullIfBlank And Trim(str) = "" Then
            ReplaceQuote = "NULL"
        End If
    End Function

    ''' <summary>
    ''' Tells whether a live document already uses this reference number while posting to this
    ''' account, so a caller can catch a duplicate reference.
    ''' </summary>
    Public Function CheckRefrenceno(ByVal Refno As String, ByVal Accountid As String) As Boolean

        Dim strSql As String = ""
        Dim dstFlx As New DataSet
        Dim objException As System.Exception = Nothing
        Dim dbAccessObj As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = dbAccessObj.dbConnection()
        Dim cmd As New SqlCommand
        Dim sqlDataAd As New SqlDataAdapter


        Try

            cmd.Connection = sqlConn
            ' An empty reference number returns False at once, without querying.
            If Refno <> "" Then

                strSql = "Select fadocuments.DocumentID from fadocuments inner join fageneralledger on fadocuments.documentid=fageneralledger.documentid "
                ' Appending "" turns a Nothing account into an empty string, so ReplaceQuote never
                ' receives Nothing here.
                strSql = strSql & " where fadocuments.refno ='" & ReplaceQuote(Refno, False) & "' and fageneralledger.AccountID='" & ReplaceQuote(Accountid & "", False) & "'"
                ' Documents in any other status do not count, so a reference held only by such
                ' documents can be used again.
                strSql = strSql & " and fadocuments.Status in ('N', 'S', 'V', 'A')"

                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = sqlConn
                End With

                If Not IsNothing(cmd.Connection) Then
                    sqlDataAd.SelectCommand = cmd
                    sqlDataAd.Fill(dstFlx, "Documents")
                End If

                ' True when at least one matching ledger line exists; several lines of the same
                ' document still give True.
                Return dstFlx.Tables("Documents").Rows.Count > 0

            Else

                Return False
            End If

        Catch objException

        Finally

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If

            sqlConn = Nothing
            dbAccessObj = Nothing
            cmd = Nothing


            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If

        End Try
    End Function


    ''' <summary>
    ''' Searches faDocuments using the filter values in the first row of dstHDR's first table and
    ''' returns one summary row per document, newest SystemDate first.
    ''' </summary>
    Public Function cmdFind_Click(ByVal dstHDR As DataSet) As DataSet

        Dim strSql As String = ""
        Dim dstFlx As New DataSet
        Dim objException As System.Exception = Nothing
        Dim dbAccessObj As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = dbAccessObj.dbConnection()
        Dim cmd As New SqlCommand
        Dim sqlDataAd As New SqlDataAdapter


        Try

            Dim dr As DataRow
            Dim tempDate As Date
            strSql = " "

            ' Only the first row is read. It must contain every column referenced below, even when
            ' the value is DBNull, or Item throws.
            dr = dstHDR.Tables(0).Rows(0)

            ' YN is a constant empty column on every row.
            strSql = strSql & " Select '' as YN, "
            strSql = strSql & " cast(faDocuments.DocumentID as varchar(50)) as DocumentID, ComLocMstr.LocShortName,  "
            strSql = strSql & " isnull(faDocuments.EntryNo,'') as EntryNo,faDocuments.EntryDate,   "
            strSql = strSql & " isnull(faDocuments.RefNo,'') as RefNo , faDocuments.RefDate, "
            strSql = strSql & " isnull(faDocuments.DocNo,'') as DocNo, faDocuments.DocDate, faDocuments.DueDate, "
            strSql = strSql & " faDocuments.Narration,fastatus.StatusName,isRecurring,"
            ' DocValue is the sum of Credit over the document's ledger lines at the filtered
            ' location, since the rows are joined to fageneralLedger and grouped per document.
            strSql = strSql & " sum(Credit) as DocValue,comUserMstr.FullName, SystemDate,ApprovedBy.FullName as ApprovedByName,fadocuments.ApprovedDate   from faDocuments  "
            strSql = strSql & " inner join ComLocMstr on faDocuments.LocationID = ComLocMstr.LocationID  "
            strSql = strSql & " inner join fageneralLedger on faDocuments.DocumentID = fageneralLedger.DocumentID  "
            strSql = strSql & " inner join fadoctypestatusmapping on  "
            strSql = strSql & " faDocuments.Status = fadoctypestatusmapping.Status  "
            strSql = strSql & " and faDocuments.DocType = fadoctypestatusmapping.DocType "
            strSql = strSql & " inner join fastatus on fastatus.Status = fadoctypestatusmapping.Status "
            strSql = strSql & " and faDocuments.DocType = fadoctypestatusmapping.DocType "
            strSql = strSql & " left join comUserMstr on comUserMstr.UserID =fadocuments.UserID"
            strSql = strSql & " left join comUserMstr as ApprovedBy on ApprovedBy.UserID =fadocuments.Approvedby"

            ' DocType and LocationID are always applied; every other filter below is added only
            ' when its column is not DBNull.
            strSql = strSql & " where faDocuments.DocType = '" & ReplaceQuote(dr.Item("DocType").ToString, False) & "' "
            strSql = strSql & " and fageneralLedger.LocationID  = '" & ReplaceQuote(dr.Item("LocationID").ToString, False) & "' "
            ' Dates are written as MM/dd/yyyy literals, month first: day 5 of month 3 gives
            ' 03/05/yyyy. Only whole-day equality is tested, so a stored time part stops the row
            ' from matching.
            If Not IsDBNull(dr.Item("DocDate")) Then
                tempDate = CDate(dr.Item("DocDate"))
                strSql = strSql & " and faDocuments.DocDate  = '" & tempDate.ToString("MM/dd/yyyy") & "' "
            End If

            If Not IsDBNull(dr.Item("DocNo")) Then
                ' LIKE is used on the text filters, so % and _ typed by the user act as wildcards,
                ' while text without them matches only the exact value.
                strSql = strSql & " and faDocuments.DocNo  like '" & ReplaceQuote(dr.Item("DocNo").ToString, False) & "' "
            End If

            If Not IsDBNull(dr.Item("EntryDate")) Then
                tempDate = CDate(dr.Item("EntryDate"))
                strSql = strSql & " and faDocuments.EntryDate  = '" & tempDate.ToString("MM/dd/yyyy") & "' "
            End If

            If Not IsDBNull(dr.Item("EntryNo")) Then
                strSql = strSql & " and faDocuments.EntryNo  like '" & ReplaceQuote(dr.Item("EntryNo").ToString, False) & "' "
            End If

            If Not IsDBNull(dr.Item("RefNo")) Then
                strSql = strSql & " and faDocuments.RefNo  like '" & ReplaceQuote(dr.Item("RefNo").ToString, False) & "' "
            End If

            If Not IsDBNull(dr.Item("RefDate")) Then
                tempDate = CDate(dr.Item("RefDate"))
                strSql = strSql & " and faDocuments.RefDate  = '" & tempDate.ToString("MM/dd/yyyy") & "' "
            End If

            If Not IsDBNull(dr.Item("DueDate")) Then
                tempDate = CDate(dr.Item("DueDate"))
                strSql = strSql & " and faDocuments.DueDate  = '" & tempDate.ToString("MM/dd/yyyy") & "' "
            End If

            If Not IsDBNull(dr.Item("Narration")) Then
                strSql = strSql & " and faDocuments.Narration  like '" & ReplaceQuote(dr.Item("Narration").ToString, False) & "' "
            End If

            If Not IsDBNull(dr.Item("Status")) Then
                strSql = strSql & " and faDocuments.Status  = '" & ReplaceQuote(dr.Item("Status").ToString, False) & "' "
            End If

            ' Only 'Y' narrows the search; any other value, including DBNull, returns recurring
            ' and non-recurring documents alike.
            If dr.Item("isRecurring").ToString = "Y" Then
                strSql = strSql & " and faDocuments.isRecurring  = 'Y' "
            End If

            dr = Nothing

            ' Every non-aggregated column in the select list is grouped here; adding a column to
            ' the select without adding it here makes SQL Server reject the query.
            strSql = strSql & " group by ComLocMstr.LocShortName, faDocuments.DocumentID, "
            strSql = strSql & " faDocuments.DocNo, faDocuments.DocDate, SystemDate, faDocuments.DueDate, "
            strSql = strSql & " faDocuments.EntryNo,faDocuments.EntryDate,   "
            strSql = strSql & " faDocuments.RefNo, faDocuments.RefDate, "
            strSql = strSql & " faDocuments.Narration,"
            strSql = strSql & " fastatus.StatusName,isRecurring,comUserMstr.FullName,"
            strSql = strSql & " ApprovedBy.FullName ,fadocuments.ApprovedDate "
            strSql = strSql & " order by SystemDate desc"

            With cmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With

            sqlDataAd.SelectCommand = cmd
            sqlDataAd.Fill(dstFlx, "faDocuments")

            Return dstFlx

        Catch objException

            Return Nothing

        Finally

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If

            sqlConn = Nothing
            dbAccessObj = Nothing
            cmd = Nothing
            dstFlx = Nothing
            sqlDataAd = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns the ledger table and the tax table for one document, both built by dsFaCommon,
    ''' together in one DataSet.
    ''' </summary>
    Public Function flxView_DblClick(ByVal strDocID As String, ByVal strLoginLocationAccountID As String, _
    ByVal strLoginLocationID As String, ByVal blnIsLoginLocDocLocSame As Boolean) As DataSet

        Dim strSql As String = ""
        Dim dstGen As New DataSet
        Dim objException As System.Exception = Nothing
        Dim dbAccessObj As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = dbAccessObj.dbConnection()
        Dim cmdGeneral As New SqlCommand
        Dim sqlDataAd As New SqlDataAdapter


        Try

            ' The GL table is added first and the tax table second, so callers can reach them by
            ' position as well as by name. The connection created above is only closed in Finally;
            ' neither table is loaded through it.
            dstGen.Tables.Add(dsFaCommon.GetGLDataTable(strDocID, strLoginLocationID, blnIsLoginLocDocLocSame))
            dstGen.Tables.Add(dsFaCommon.GetTaxDataTable(strDocID))

            Return dstGen


        Catch objException

            Return Nothing

        Finally

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If

            sqlConn = Nothing
            dbAccessObj = Nothing
            cmdGeneral = Nothing
            dstGen = Nothing
            sqlDataAd = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Sets a document's status within the caller's transaction, records the change through
    ''' dsFaCommon.UpdateFaDocumentTracking, and for status V also stamps the approval date on the
    ''' bank details and matching references.
    ''' </summary>
    Private Sub UpdateStatus(ByVal strDocID As String, ByVal strStatus As String, ByVal sqlCmd As SqlCommand, ByVal strApprovedBy As String, ByVal dtApprovedOn As Date)
        Dim objException As System.Exception = Nothing
        Try

            Dim strSql As String = " update fadocuments set status=@Status"
            ' Approver and approval date are written only for status V; for other statuses the
            ' existing values are left as they are.
            If strStatus = "V" Then
                strSql = strSql & ", ApprovedBy = @ApprovedBy"
                strSql = strSql & ", approveddate = '" & dtApprovedOn.ToString("MM/dd/yyyy") & "'"
            End If
            strSql = strSql & " where DocumentID=@DocumentID"
            ' SetDocumentIDCommand clears the parameters first, so @Status and @ApprovedBy must be
            ' added after it, not before.
            SetDocumentIDCommand(sqlCmd, strSql, strDocID & "")
            sqlCmd.Parameters.AddWithValue("@Status", strStatus & "")
            ' @ApprovedBy is added for every status; the statement names it only when status is V.
            sqlCmd.Parameters.AddWithValue("@ApprovedBy", strApprovedBy & "")

            'Calling Function For Checking Connection in Transaction
            dsFaCommon.checkConnectionInTransaction(sqlCmd)
            sqlCmd.ExecuteNonQuery()
            ' Parameters are cleared so the shared command passes no leftovers to
            ' UpdateFaDocumentTracking, which receives the same command.
            sqlCmd.Parameters.Clear()

            ' Tracking is recorded only after the status update succeeds, so a failed update
            ' leaves no tracking entry.
            dsFaCommon.UpdateFaDocumentTracking(strDocID, strStatus, dtApprovedOn, strApprovedBy, sqlCmd)
            If strStatus = "V" Then
                ' UDF02 is written as text in dd/MM/yyyy order, unlike the MM/dd/yyyy literals
                ' used in the other statements.
                strSql = " UPDATE FaBankDtls SET UDF02 = '" & dtApprovedOn.ToString("dd/MM/yyyy") & "'"
                strSql = strSql & " WHERE (DocumentID = @DocumentID)"
                SetDocumentIDCommand(sqlCmd, strSql, strDocID & "")
                'Calling Function For Checking Connection in Transaction
                dsFaCommon.checkConnectionInTransaction(sqlCmd)
                sqlCmd.ExecuteNonQuery()
                sqlCmd.Parameters.Clear()

                ' Matching rows are updated when the document is on either side of the match,
                ' DocumentID or RefDocumentId.
                strSql = " UPDATE faMatchingReference SET LoginDate = '" & dtApprovedOn.ToString("MM/dd/yyyy") & "', isPosted = 1"
                strSql = strSql & " WHERE (DocumentID = @DocumentID) or (RefDocumentId = @DocumentID)"
                SetDocumentIDCommand(sqlCmd, strSql, strDocID & "")
                'Calling Function For Checking Connection in Transaction
                dsFaCommon.checkConnectionInTransaction(sqlCmd)
                sqlCmd.ExecuteNonQuery()
                sqlCmd.Parameters.Clear()

            End If

        Catch objException

        Finally

            ' Any failure is rethrown as an ApplicationException so the caller, ChangeStatus,
            ' rolls back the whole batch.
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Applies the action strStatus to every document listed in the HDR table inside one
    ''' transaction, with extra bookkeeping per action and for bill-booking types, and returns a
    ''' message for the user.
    ''' </summary>
    Public Function ChangeStatus(ByVal dstFlx As DataSet, ByVal strStatus As String) As String
        Dim strSql As String = ""
        Dim strMessage As String
        Dim strRefNo As String
        Dim i As Integer
        Dim objException As System.Exception = Nothing
        Dim dbAccessObj As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = dbAccessObj.dbConnection()
        Dim sqlCmd As New SqlCommand
        ' Created before the Try, so a failure to begin the transaction is not wrapped like the
        ' errors below.
        Dim sqlTx As SqlTransaction = sqlConn.BeginTransaction()
        Dim sqlDataAd As New SqlDataAdapter
        Dim dstFillCmd As DataSet = New DataSet

        sqlCmd.Connection = sqlConn
        sqlCmd.Transaction = sqlTx

        Try


            Dim dr As DataRow

            'check insert Posting voucher in Finance Setting into Comparameter table
            strSql = "select ParamValue from comParameter where paramname like 'FaInvPosting'"
            sqlCmd.Parameters.Clear()
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strSql
            dsFaCommon.checkConnectionInTransaction(sqlCmd)
            ' Read once for the whole batch. If the parameter row is missing, ExecuteScalar gives
            ' Nothing, which never equals "True", so the SJV step below is skipped.
            Dim strParamValue As String = CType(sqlCmd.ExecuteScalar(), String)


            ' The row count comes from the first table while rows are read from HDR, so HDR is
            ' expected to be that first table.
            For i = 0 To dstFlx.Tables(0).Rows.Count - 1
                dr = dstFlx.Tables("HDR").Rows(i)
                ' DataRow column lookup ignores case, so DocID and DOCID further down reach the
                ' same column.
                Dim strDocID As String = dr.Item("DocID").ToString
                ' strStatus is the action being applied. A value not listed here leaves strMessage
                ' unset, so Nothing is returned, yet the status update below still runs.
                Select Case strStatus ' preceding action
                    Case "A"
                        strMessage = " Entry Document(s) have been approved sucessfully"
                    Case "S"
                        strMessage = " Entry Document(s) have been submitted sucessfully"
                    Case "D", "R"
                        ' Deleting or rejecting a document removes every matching link in which it
                        ' is either the document or the reference.
                        strSql = " Delete from faMatchingReference "
                        strSql = strSql & " Where (DocumentID = @DocumentID "
                        strSql = strSql & " or RefDocumentID = @DocumentID) "
                        dsFaCommon.checkConnectionInTransaction(sqlCmd)
                        SetDocumentIDCommand(sqlCmd, strSql, strDocID)
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Parameters.Clear()
                        If strStatus = "D" Then
                            strMessage = "Entry Document(s) have been deleted sucessfully"
                        Else
                            strMessage = "Entry Document(s)have been rejected sucessfully"
                        End If
                    Case "X"
                        ' Called once for each HDR row, each time with the whole dataset. X skips
                        ' UpdateStatus below, so the status column is left to DeleteFaDocument.
                        dsFaCommon.DeleteFaDocument(dstFlx, sqlCmd)
                        strMessage = "Voucher(s) have been reversed sucessfully"
                    Case "V"
                        ' The bank branch code feeds document numbering. A ledger line whose
                        ' AccountID is a bank branch supplies it, and ExecuteScalar takes the
                        ' first such row.
                        Dim strCode As String = ""
                        strSql = " SELECT faBankBranchMstr.Code"
                        strSql = strSql & " FROM faBankBranchMstr INNER JOIN"
                        strSql = strSql & " faGeneralLedger ON faBankBranchMstr.BankBranchID = faGeneralLedger.AccountID"
                        strSql = strSql & " WHERE (faGeneralLedger.DocumentID = @DocumentID)"
                        SetDocumentIDCommand(sqlCmd, strSql, strDocID)
                        ' No bank line gives Nothing, which is turned into an empty code so
                        ' GenerateDocNo always gets a string.
                        strCode = CType(sqlCmd.ExecuteScalar(), String)
                        sqlCmd.Parameters.Clear()
                        If strCode Is Nothing Then
                            strCode = ""
                        End If
                        ' The month passed comes from LoginDate, not DocDate, and the same
                        ' LoginDate then becomes the new DocDate, so a voucher approved in a later
                        ' month is numbered and dated in the month it was approved.
                        strRefNo = dsFaCommon.GenerateDocNo("faDocuments", "DocNo", _
                        CType(dr.Item("DocType"), String), CType(dr.Item("YearID"), String), CType(dr.Item("LocationID"), String), _
                        CType(dr.Item("MonthID"), String), strCode, _
                        CType(dr.Item("LoginDate"), Date).Month.ToString, sqlCmd, CType(dr.Item("DocDate"), Date))

                        'update the document number
                        strSql = " Update faDocuments set DocNo = @DocNo, DocDate = '" & _
                        Format(dr.Item("LoginDate"), "MM/dd/yyyy") & _
                        "' where DocumentID = @DocumentID"

                        dsFaCommon.checkConnectionInTransaction(sqlCmd)
                        SetDocumentIDCommand(sqlCmd, strSql, strDocID)
                        ' strRefNo stays set after this row and is later handed to the SJV and
                        ' PSJV documents as their reference number.
                        sqlCmd.Parameters.AddWithValue("@DocNo", strRefNo & "")
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Parameters.Clear()


                        strMessage = "New voucher(s) have been created sucessfully"

                End Select

                ' Read before UpdateStatus runs, so it holds the status the document had before
                ' this action. A missing document makes ExecuteScalar return Nothing and ToString
                ' throw, which rolls back the whole batch.
                strSql = "Select Status from fadocuments where DocumentID LIKE @DocumentID"
                SetDocumentIDCommand(sqlCmd, strSql, strDocID)
                dsFaCommon.checkConnectionInTransaction(sqlCmd)
                Dim strPreviousStatus As String = sqlCmd.ExecuteScalar.ToString
                sqlCmd.Parameters.Clear()

                ' UpdateStatus also records the approver and the LoginDate as the approval date
                ' when the action is V.
                If strStatus <> "X" Then
                    UpdateStatus(CType(dr.Item("DOCID"), String), _
                    strStatus, sqlCmd, CType(dr.Item("UserID"), String), CType(dr.Item("LoginDate"), Date))
                End If


                '***********************Bill Booking/Credit Note Change********************
                If (dr.Item("DOCTYPE").ToString.Contains("PBPO") Or dr.Item("DOCTYPE").ToString.Contains("PBGR")) Then
                    ' Only document types containing PBPO or PBGR reach this block; the two are
                    ' told apart by the same Contains test.
                    Select Case strStatus
                        Case "D", "R", "X"
                            ' The debit-note reversal runs before the quantity or GRN status
                            ' rollback below, on the same command and transaction.
                            dsFaCommon.DebitNoteReversalForBillBooking(CStr(dr.Item("DOCID")), sqlCmd, dstFlx, CDate(dr.Item("LoginDate")), CStr(dr.Item("UserID")))
                            If dr.Item("DOCTYPE").ToString.Contains("PBPO") Then
                                ' Takes the billed quantities of this bill's GRN items off the
                                ' purchase-order lines, matched by order and product: a line with
                                ' billqty 10 and an item billqty 4 drops to 6.
                                strSql = " update PurchaseOrderProduct set billqty = PurchaseOrderProduct.billqty - faGrnItem.billqty "
                                strSql = strSql & " FROM PurchaseOrderProduct INNER JOIN "
                                strSql = strSql & " faGrnItem ON faGrnItem.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID AND "
                                strSql = strSql & " faGrnItem.ProductID = PurchaseOrderProduct.ProductID"
                                strSql = strSql & " WHERE (faGrnItem.DocumentID LIKE @DocumentID)"
                            ElseIf (dr.Item("DOCTYPE").ToString.Contains("PBGR") And strPreviousStatus <> "R") Then
                                ' GRNs behind a PBGR bill are marked UPDATED again, except when
                                ' the document was already rejected, because rejection had marked
                                ' them the first time.
                                strSql = " update GRNData set   Status='UPDATED' from faGrnItem INNER JOIN "
                                strSql = strSql & " GRNData ON faGrnItem.StockDocumentID = GRNData.DocumentID where faGrnItem.documentid = @DocumentID"
                            End If
                            SetDocumentIDCommand(sqlCmd, strSql, strDocID)
                            dsFaCommon.checkConnectionInTransaction(sqlCmd)
                            sqlCmd.ExecuteNonQuery()
                            sqlCmd.Parameters.Clear()

                        Case "V"

                            ' On approval, only PBGR bills create the extra journal documents
                            ' below.
                            If dr.Item("DOCTYPE").ToString.Contains("PBGR") Then
                                strSql = "select cast(faDocumentID as varchar(50)) as faDocumentID, "
                                strSql = strSql & " cast(StockDocumentID as varchar(50)) as StockDocumentID from faGrnItem INNER JOIN "
                                strSql = strSql & " GRNData ON faGrnItem.StockDocumentID = GRNData.DocumentID "
                                strSql = strSql & " where faGrnItem.documentid = @DocumentID"
                                SetDocumentIDCommand(sqlCmd, strSql, strDocID)
                                sqlDataAd.SelectCommand = sqlCmd
                                ' Clear empties the rows but keeps the table, so the Fill below
                                ' does not pile onto rows left by an earlier document in the loop.
                                dstFillCmd.Clear()
                                sqlDataAd.Fill(dstFillCmd, "faDocumentID")
                                sqlCmd.Parameters.Clear()
                                ' Reads only the first row, so at least one linked GRN must exist
                                ' or Rows(0) throws. A GRN that already carries a finance document
                                ' triggers the PSJV document.
                                If Not IsDBNull(dstFillCmd.Tables("faDocumentID").Rows(0).Item("FadocumentID")) Then
                                    CreateRPSJVDocument(sqlCmd, dstFlx.Tables("HDR").Rows(i), strRefNo, CStr(dr.Item("DocID")))
                                End If
                                ' The SJV document is created only when the FaInvPosting setting
                                ' holds exactly "True".
                                If strParamValue = "True" Then
                                    CreateSJVDocument(sqlCmd, dstFlx.Tables("HDR").Rows(i), strRefNo, CStr(dr.Item("DocID")))
                                End If

                            End If

                    End Select
                End If
                dr = Nothing
            Next i

            ' One commit for all rows, so the documents change together or, after any failure, not
            ' at all.
            sqlTx.Commit()

            Return strMessage

        Catch objException
            sqlTx.Rollback()
            ' The rollback undoes every row processed so far. Finally then throws, so this message
            ' is not what the caller receives.
            Return objException.Message
        Finally

            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If

            sqlConn = Nothing
            dbAccessObj = Nothing
            sqlCmd = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If

        End Try
    End Function


    ''' <summary>
    ''' Creates an SJV document for an approved PBGR bill, referencing the bill's number and ID, and
    ''' posts two groups of ledger lines valued at LandedRate × InQuantity: one per purchase account
    ''' and one per inventory control account.
    ''' </summary>
    Private Sub CreateSJVDocument(ByVal sqlCmd As SqlCommand, ByVal drFlx As DataRow, ByVal strRefNo As String, ByVal strRefID As String)
        Dim dstFillCmd As DataSet = New DataSet
        Dim objException As System.Exception = Nothing
        Dim sqlDataAd As New SqlDataAdapter
        Dim strSql As String
        Dim strSJVID As String
        Dim i As Integer, j As Integer
        Try
            With drFlx
                ' The new ID comes through the shared command, so it belongs to the same
                ' transaction as the ledger lines that use it.
                strSJVID = dsFaCommon.GetNewGuid(sqlCmd)
                dsFaCommon.InsertDocument1(strSJVID, CType(.Item("LoginDate"), Date), CType(.Item("CompanyID"), String), _
                CType(.Item("LocationID"), String), gConstMinimumDate, CType(.Item("UserID"), String), _
                CType(.Item("YearID"), String), CType(.Item("MonthID"), String), CType(.Item("LoginDate"), Date), _
                "SJV", "", strRefNo, CType(.Item("LoginDate"), Date), "", gConstMinimumDate, strRefID, "", _
                sqlCmd, CType(.Item("intMonthID"), Integer), False, "", "N")


                ' One row per purchase account and product type, carrying the value as Credit. Two
                ' stock lines at rate 10 × 3 and rate 5 × 4 on the same account give Credit 50.
                strSql = "  Select faGrnItem.DocumentID,  GRNDefination.PurchaseAccountID, ProductType.Name,  Document.LocationID, 0 as Debit, " _
                & " SUM(Productar.LandedRate*Stock.InQuantity) as Credit from faGrnItem"
                strSql = strSql & " inner join GRNData on GRNData.DocumentID=faGrnItem.StockDocumentID"
                strSql = strSql & " inner join Document on Document.DocumentID=faGrnItem.StockDocumentID"
                strSql = strSql & " inner join product on Product.ProductID=faGrnItem.ProductID"
                strSql = strSql & " inner join ProductType on ProductType.ProductTypeID=Product.ProductTypeID"
                strSql = strSql & " inner join grndefination on GRNDefination.GrnDefinationID=GRNData.GRNDefinationID"
                strSql = strSql & " inner join Stock on Stock.DocumentID=GRNData.DocumentID and Stock.ProductID=Product.ProductID"
                strSql = strSql & " inner join Productar on Productar.ProductArID=Stock.ProductArID "
                strSql = strSql & " where (faGrnItem.DocumentID = @DocumentID)"
                strSql = strSql & " group by faGrnItem.DocumentID,  GRNDefination.PurchaseAccountID," _
                & "ProductType.Name,Document.LocationID"
                SetDocumentIDCommand(sqlCmd, strSql, .Item("DocID").ToString)
                sqlDataAd.SelectCommand = sqlCmd
                sqlDataAd.Fill(dstFillCmd, "GrnDef")
                sqlCmd.Parameters.Clear()
                ' Each grouped row becomes one ledger line on the new document; the Credit and
                ' Debit values are passed in that order.
                For i = 0 To dstFillCmd.Tables("GrnDef").Rows.Count - 1
                    dsFaCommon.InsertfaGeneralLedger("GLDR", strSJVID, dstFillCmd.Tables("GrnDef").Rows(i).Item("PurchaseAccountID").ToString, _
                    CType(dstFillCmd.Tables("GrnDef").Rows(i).Item("Credit").ToString, Double), _
                    CType(dstFillCmd.Tables("GrnDef").Rows(i).Item("Debit").ToString, Double), "", sqlCmd, CType(.Item("LocationID"), String), "0", "")

                Next


                ' Same joins and filter as the query above, grouped by inventory control account
                ' with the value as Debit, so both groups add up to the same total: the 50 of the
                ' example appears again here as Debit.
                strSql = "Select faGrnItem.DocumentID,  ProductType.Name,  Document.LocationID,ProductType.InvCntlAccountID, SUM(Productar.LandedRate*Stock.InQuantity) as Debit,  0 as Credit from faGrnItem"
                strSql = strSql & " inner join GRNData on GRNData.DocumentID=faGrnItem.StockDocumentID"
                strSql = strSql & " inner join Document on Document.DocumentID=faGrnItem.StockDocumentID"
                strSql = strSql & " inner join product on Product.ProductID=faGrnItem.ProductID"
                strSql = strSql & " inner join ProductType on ProductType.ProductTypeID=Product.ProductTypeID"
                strSql = strSql & " inner join grndefination on GRNDefination.GrnDefinationID=GRNData.GRNDefinationID"
                strSql = strSql & " inner join Stock on Stock.DocumentID=GRNData.DocumentID and Stock.ProductID=Product.ProductID"
                strSql = strSql & " inner join Productar on Productar.ProductArID=Stock.ProductArID "
                strSql = strSql & " where (faGrnItem.DocumentID = @DocumentID)"
                strSql = strSql & " group by faGrnItem.DocumentID,  ProductType.Name,Document.LocationID" _
                 & ",ProductType.InvCntlAccountID"

                SetDocumentIDCommand(sqlCmd, strSql, .Item("DocID").ToString)
                sqlDataAd.SelectCommand = sqlCmd
                sqlDataAd.Fill(dstFillCmd, "ProductType")
                sqlCmd.Parameters.Clear()
                ' As above, Credit is passed before Debit, keeping the argument order the same for
                ' both groups of lines.
                For j = 0 To dstFillCmd.Tables("ProductType").Rows.Count - 1
                    dsFaCommon.InsertfaGeneralLedger("GLDR", strSJVID, dstFillCmd.Tables("ProductType").Rows(j).Item("InvCntlAccountID").ToString, _
                    CType(dstFillCmd.Tables("ProductType").Rows(j).Item("Credit").ToString, Double), _
                    CType(dstFillCmd.Tables("ProductType").Rows(j).Item("Debit").ToString, Double), "", sqlCmd, CType(.Item("LocationID"), String), "0", "")

                Next
            End With

        Catch objException

        End Try
        ' The exception is rethrown after the Try, so ChangeStatus still rolls back when any step
        ' here fails.
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Creates a PSJV document for an approved PBGR bill. It sums the ledger lines of the finance
    ''' documents already linked to the bill's GRNs per account, posts those sums on the new
    ''' document and copies their cost analysis across.
    ''' </summary>
    Private Sub CreateRPSJVDocument(ByVal sqlCmd As SqlCommand, ByVal drFlx As DataRow, ByVal strRefNo As String, ByVal strRefID As String)
        Dim dstFillCmd As DataSet = New DataSet
        Dim objException As System.Exception = Nothing
        Dim sqlDataAd As New SqlDataAdapter
        Dim strSql As String
        Dim strSJVID As String
        Dim i As Integer
        Try
            With drFlx
                strSJVID = dsFaCommon.GetNewGuid(sqlCmd)
                dsFaCommon.InsertDocument1(strSJVID, CType(.Item("LoginDate"), Date), CType(.Item("CompanyID"), String), _
                CType(.Item("LocationID"), String), gConstMinimumDate, CType(.Item("UserID"), String), _
                CType(.Item("YearID"), String), CType(.Item("MonthID"), String), CType(.Item("LoginDate"), Date), _
                "PSJV", "", strRefNo, CType(.Item("LoginDate"), Date), "", gConstMinimumDate, strRefID, "", _
                sqlCmd, CType(.Item("intMonthID"), Integer), False, "", "N")


                ' The subquery finds the finance documents set on the GRNs behind this bill's
                ' items, and the outer query totals their Debit and Credit per AccountID.
                strSql = " Select fageneralLedger.Accountid, Sum(fageneralLedger.Debit) as Debit , "
                strSql = strSql & " Sum(fageneralLedger.Credit) as Credit "
                strSql = strSql & " from fageneralLedger where documentid in("
                strSql = strSql & " select GrnPsJv.Documentid from fadocuments as GrnPsJv "
                strSql = strSql & " inner join grndata on GrnPsJv.documentid=grndata.fadocumentid"
                strSql = strSql & " inner join fagrnitem on grndata.documentid=fagrnitem.stockdocumentid"
                strSql = strSql & " inner join fadocuments on faGrnItem.DocumentID = fadocuments.DocumentID"
                strSql = strSql & " where (faGrnItem.DocumentID = @DocumentID))"
                strSql = strSql & " group by fageneralLedger.Accountid"
                SetDocumentIDCommand(sqlCmd, strSql, .Item("DocID").ToString)
                sqlDataAd.SelectCommand = sqlCmd
                sqlDataAd.Fill(dstFillCmd, "GrnDef")
                sqlCmd.Parameters.Clear()
                ' As in CreateSJVDocument, Credit is passed before Debit for each summed account.
                For i = 0 To dstFillCmd.Tables("GrnDef").Rows.Count - 1
                    dsFaCommon.InsertfaGeneralLedger("GLDR", strSJVID, dstFillCmd.Tables("GrnDef").Rows(i).Item("AccountID").ToString, _
                    CType(dstFillCmd.Tables("GrnDef").Rows(i).Item("Credit").ToString, Double), _
                    CType(dstFillCmd.Tables("GrnDef").Rows(i).Item("Debit").ToString, Double), "", sqlCmd, CType(.Item("LocationID"), String), "0", "")

                Next


                'Analysis Entry Added
                strSql = " insert into faGlAnalysis"
                ' Must run after the ledger lines above are inserted, because the new analysis
                ' rows attach to the new document's lines found through @SJVID.
                strSql = strSql & " (GlAnalysisID, GeneralLedgerID, LOBID, CostCenterCode, "
                strSql = strSql & " CostCenterGroupCode, CostCenterName, CostCenterGroupName, "
                strSql = strSql & " Amount, SeqNo, GroupLevel1Code, GroupLevel2Code, "
                strSql = strSql & " GroupLevel1Name, GroupLevel2Name)"
                strSql = strSql & " SELECT newid(), NewPsJvGL.GeneralLedgerID, faGLAnalysis.LOBID, faGLAnalysis.CostCenterCode, "
                strSql = strSql & " faGLAnalysis.CostCenterGroupCode, faGLAnalysis.CostCenterName, "
                strSql = strSql & " faGLAnalysis.CostCenterGroupName, SUM(faGLAnalysis.Amount) AS Amount, 1 AS SeqNo, "
                strSql = strSql & " faGLAnalysis.GroupLevel1Code, "
                strSql = strSql & " faGLAnalysis.GroupLevel2Code, faGLAnalysis.GroupLevel1Name, faGLAnalysis.GroupLevel2Name"
                strSql = strSql & " FROM faGeneralLedger INNER JOIN"
                strSql = strSql & " faGLAnalysis ON faGeneralLedger.GeneralLedgerID = faGLAnalysis.GeneralLedgerID INNER JOIN"
                strSql = strSql & " faGeneralLedger AS NewPsJvGL ON faGeneralLedger.AccountID = NewPsJvGL.AccountID"
                strSql = strSql & " WHERE (faGeneralLedger.DocumentID IN"
                strSql = strSql & " (SELECT GrnPsJv.DocumentID"
                strSql = strSql & " FROM faDocuments AS GrnPsJv INNER JOIN"
                strSql = strSql & " GRNData ON GrnPsJv.DocumentID = GRNData.FaDocumentID INNER JOIN"
                strSql = strSql & " faGrnItem ON GRNData.DocumentID = faGrnItem.StockDocumentID INNER JOIN"
                strSql = strSql & " faDocuments ON faGrnItem.DocumentID = faDocuments.DocumentID"
                strSql = strSql & " WHERE (faGrnItem.DocumentID = @DocumentID))) "
                ' Source analysis rows are linked to the new ledger line with the same AccountID
                ' and summed per cost-centre grouping: amounts 40 and 60 for one cost centre on an
                ' account become one row of 100, with SeqNo fixed at 1.
                strSql = strSql & " AND (NewPsJvGL.DocumentID =@SJVID)"
                strSql = strSql & " GROUP BY faGeneralLedger.AccountID, faGLAnalysis.LOBID, faGLAnalysis.CostCenterCode, faGLAnalysis.CostCenterGroupCode, faGLAnalysis.CostCenterName,"
                strSql = strSql & " faGLAnalysis.CostCenterGroupName, faGLAnalysis.GroupLevel1Code, faGLAnalysis.GroupLevel2Code, faGLAnalysis.GroupLevel1Name, "
                strSql = strSql & " faGLAnalysis.GroupLevel2Name, NewPsJvGL.GeneralLedgerID"

                ' @SJVID is added after SetDocumentIDCommand because that call clears all
                ' parameters first.
                SetDocumentIDCommand(sqlCmd, strSql, .Item("DocID").ToString)
                sqlCmd.Parameters.AddWithValue("@SJVID", strSJVID & "")
                sqlCmd.ExecuteNonQuery()
                sqlCmd.Parameters.Clear()

            End With

        Catch objException

        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If

    End Sub

    Private Sub SetDocumentIDCommand(ByVal sqlCmd As SqlCommand, ByVal strSql As String, ByVal strDocID As String)
        sqlCmd.Parameters.Clear()
        sqlCmd.CommandType = CommandType.Text
        sqlCmd.CommandText = strSql
        sqlCmd.Parameters.AddWithValue("@DocumentID", strDocID)
    End Sub

    ''' <summary>
    ''' Builds a one-row HDR table from the first row of dtHdrGRN, with the given finance document
    ''' ID and the type PSJV, in the column layout that CreateSJVDocument and CreateRPSJVDocument
    ''' read.
    ''' </summary>
    Private Function GetFaGRNDataSet(ByVal dtHdrGRN As DataTable, ByVal strfaDocumentID As String) As DataSet

        Dim dstfaGrn As DataSet = New DataSet
        Dim dtHdr As New DataTable

        dtHdr.TableName = "HDR"
        dtHdr.Columns.Add("DocID", Type.GetType("System.String"))
        dtHdr.Columns.Add("LoginDate", Type.GetType("System.DateTime"))
        dtHdr.Columns.Add("CompanyID", Type.GetType("System.String"))
        dtHdr.Columns.Add("LocationID", Type.GetType("System.String"))
        dtHdr.Columns.Add("YearID", Type.GetType("System.String"))
        dtHdr.Columns.Add("MonthID", Type.GetType("System.String"))
        dtHdr.Columns.Add("UserID", Type.GetType("System.String"))
        dtHdr.Columns.Add("intMonthID", Type.GetType("System.String"))
        dtHdr.Columns.Add("DocType", Type.GetType("System.String"))

        Dim drvHDR As DataRow
        drvHDR = dtHdr.NewRow()
        With drvHDR
            .Item("DocID") = strfaDocumentID
            .Item("LoginDate") = dtHdrGRN.Rows(0).Item("LoginDate")
            .Item("CompanyID") = dtHdrGRN.Rows(0).Item("CompanyID")
            .Item("LocationID") = dtHdrGRN.Rows(0).Item("LocationID")
            .Item("YearID") = dtHdrGRN.Rows(0).Item("YearID")
            ' The names MonthId and DOCTYPE used here resolve case-insensitively to the MonthID
            ' and DocType columns added above.
            .Item("MonthId") = dtHdrGRN.Rows(0).Item("MonthId")
            .Item("UserID") = dtHdrGRN.Rows(0).Item("UserID")
            .Item("intMonthID") = dtHdrGRN.Rows(0).Item("intMonthID")
            .Item("DOCTYPE") = "PSJV"

        End With
        dtHdr.Rows.Add(drvHDR)
        dstfaGrn.Tables.Add(dtHdr)

        ' The DataSet is returned through the function name, so setting the locals to Nothing
        ' afterwards does not affect what the caller gets.
        GetFaGRNDataSet = dstfaGrn

        dstfaGrn = Nothing
        dtHdr = Nothing

    End Function

End Class
