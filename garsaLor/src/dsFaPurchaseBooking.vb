' Books supplier purchase bills against GRNs or purchase orders, and supplies the lookups and
' searches the booking screen needs. CmdSave_Click opens one connection and transaction and hands
' a single SqlCommand down through the document insert, GL, TDS and tax posting, UpdatefaGrnItem
' (which calls InsertfaGrnItemCharge for each item line) and RaiseDebitNote, so everything commits
' or rolls back together. RaiseDebitNote adds the working tables HDRDN, GLDRDN, ANALDN and TAXDN
' to the caller's DataSet, fills them through the schema helpers, GetGLDataTableForDebitNote and
' UpdateGLTableForDebitNote, then writes them as a separate debit-note document. The read methods
' each open their own connection, fill named tables in a new DataSet and close the connection.
' Failures are caught and rethrown as ApplicationException carrying the original message and the
' name of the method that threw.
Imports System.Data.SqlClient

Public Class dsFaPurchaseBooking
    ''' <summary>
    ''' Matched against PurchaseCharge.TaxCatg in FrmPurchaseBooking_Load, so the "Rate" table holds
    ''' only tax charges of this one category.
    ''' </summary>
    Private Const StrBasic As String = "445EA47B-C95B-11D7-9313-0050BA8C68AC"
    Private blnAutoCalculateDueDate As String

    ''' <summary>
    ''' Saves one purchase booking from the HDR, TDS, Tax, GrnItem and ItemCharge tables of dstFlx.
    ''' It returns a message with the new document number, plus the debit note's EntryNo when
    ''' RaiseDebitNote produced one. Header values come from HDR row 0 rather than from the string
    ''' parameters, and intMonthID and blnOpening are passed on to InsertDocument1. On any failure
    ''' the transaction is rolled back, the connection is closed and an ApplicationException is
    ''' thrown, so no message is returned.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet, ByVal blnOpening As Boolean, ByVal strYearID As String, ByVal strLoginLocShortName As String, ByVal strMonthID As String, ByVal intMonthID As Integer) As String
        Dim strSQL As String = ""
        Dim strMsg As String
        Dim strDebitNoteNo As String
        Dim strDebitNoteNoTemp As String
        Dim strDebitNoteID As String

        Dim ObjException As Exception = Nothing
        Dim cn As SqlClient.SqlConnection
        Dim da As DataBaseAccessSystem
        Dim trn As SqlClient.SqlTransaction
        Dim cmd As SqlClient.SqlCommand
        Dim strDocNo As String
        Dim strDocID As String
        Dim strLocationID As String
        Dim strDNLocationID As String
        cn = Nothing
        da = New DataBaseAccessSystem()
        cn = da.dbConnection()
        cmd = New SqlCommand()
        ' BeginTransaction requires an open connection, so dbConnection is relied on to return one
        ' already opened. cmd is bound to this transaction, so every helper that receives it
        ' writes inside the same unit of work.
        trn = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = trn
        Try
            ' The new document's ID comes from the server through GetNewGuid. It keys every child
            ' row written below: GL lines, TDS, tax, faGrnItem rows and the debit note's
            ' back-reference.
            strDocID = dsFaCommon.GetNewGuid(cmd)
            With dstFlx.Tables("HDR").Rows(0)
                ' Kept apart so it can be handed to RaiseDebitNote, which uses it as the default
                ' LocationID of the debit note's GL lines.
                strDNLocationID = CStr(.Item("LocationID"))
            End With
            ' InsertDocument1 returns the generated document number used in the success message.
            ' DueDate, RefDate and RefDate1 go through CDate, so HDR must carry real dates there;
            ' DBNull would fail the save.
            With dstFlx.Tables("HDR").Rows(0)

                ' Inserting into faDocument table
                strDocNo = dsFaCommon.InsertDocument1(strDocID.ToString, CDate(.Item("DocDate")), CStr(.Item("CompanyID")), _
                    CStr(.Item("LocationID")), CDate(.Item("DueDate")), CStr(.Item("UserID")), _
                    CStr(.Item("YearID")), CStr(.Item("MonthID")), CDate(.Item("DocDate")), _
                    CStr(.Item("DocType")), CStr(.Item("Narration")), CStr(.Item("RefNo")), _
                    CDate(.Item("RefDate")), CStr(.Item("RefNo1")), CDate(.Item("RefDate1")), "", "", _
                    cmd, intMonthID, blnOpening, "", CStr(.Item("isRecurring")))
            End With

            '''Generating General Ledger table for Purchase booking
            dsFaCommon.InsertGLDetails(dstFlx, cmd, strDocID.ToString)
            ''''Inserting TDS Details into faTDAdetails

            If dstFlx.Tables("TDS").Rows.Count > 0 Then
                ' TDS and tax rows are written only when the screen supplied any, and they are
                ' keyed to the same DocumentID.
                Call dsFaCommon.InsertTDS(dstFlx.Tables("TDS"), cmd, strDocID.ToString)
            End If

            If dstFlx.Tables("Tax").Rows.Count > 0 Then
                dsFaCommon.InsertTax(dstFlx.Tables("Tax"), cmd, strDocID.ToString)
            End If
            ' Writes the faGrnItem and faGrnItemCharge rows and updates PO or GRN status. It must
            ' come before UpdateDueDate, whose query joins these new faGrnItem rows. It leaves a
            ' row filter on ItemCharge's default view, which RaiseDebitNote replaces with its own
            ' filters before reading the view.
            UpdatefaGrnItem(dstFlx, strDocID.ToString, cmd, CStr(dstFlx.Tables("HDR").Rows(0).Item("DocType")))
            ' Returns the debit note's DocumentID, or Nothing when no note is needed. VB's string
            ' comparison treats Nothing as equal to "", so the block below is skipped in that
            ' case.
            strDebitNoteNoTemp = RaiseDebitNote(dstFlx, strDocID, strDocNo, strDNLocationID, intMonthID, cmd)
            If strDebitNoteNoTemp <> "" Then
                ' Cross-links the two documents: this booking's RefID points to the debit note,
                ' and the next statement points the debit note's RefID back to the booking.
                strSQL = " update fadocuments set RefID = @RefID where DocumentID = @DocumentID"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@RefID", strDebitNoteNoTemp)
                cmd.Parameters.AddWithValue("@DocumentID", strDocID)
                dsFaCommon.checkConnectionInTransaction(cmd)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

                strSQL = " update fadocuments set RefID = @RefID where DocumentID = @DocumentID"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@RefID", strDocID)
                cmd.Parameters.AddWithValue("@DocumentID", strDebitNoteNoTemp)
                dsFaCommon.checkConnectionInTransaction(cmd)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

                ' The debit note's EntryNo is read back inside the same transaction only to show
                ' it in the success message.
                strSQL = " Select EntryNo from fadocuments where documentid = @DocumentID"

                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@DocumentID", strDebitNoteNoTemp)
                dsFaCommon.checkConnectionInTransaction(cmd)
                strDebitNoteNo = CStr(cmd.ExecuteScalar)
                cmd.Parameters.Clear()


            End If
            Dim dsMisc As New dsMiscelleanous
            ' Read through dsMiscelleanous, not through cmd. The stored value must convert with
            ' CBool, otherwise the whole save fails and rolls back.
            Dim blnAutoCalculateDueDateInPurchaseBooking As Boolean = CBool(dsMisc.getParameterValue("AutoCalculateDueDateInPurchaseBooking"))
            If blnAutoCalculateDueDateInPurchaseBooking Then
                ' Only doc types containing PBGR get a recomputed due date. UpdateDueDate
                ' inner-joins faGrnItem.StockDocumentID to Document, so items without a GRN stock
                ' document would find nothing.
                If dstFlx.Tables("HDR").Rows(0).Item("DocType").ToString.Contains("PBGR") Then
                    UpdateDueDate(cmd, strDocID)
                End If
            End If

            ' The commit comes only after the due-date update, so every write above, including the
            ' debit note, becomes visible together.
            trn.Commit()
            ' strDebitNoteNo is assigned only when a debit note was raised. Otherwise it is
            ' Nothing, which compares equal to "" here.
            If strDebitNoteNo = "" Then
                strMsg = " Document No " & strDocNo & " Created Successfully"
            Else
                strMsg = " Document No " & strDocNo & " Created Successfully " & Chr(13) & Chr(10) & " Debit Note no " & strDebitNoteNo & " has been raised"
            End If


        Catch Ex As Exception
            ' Undoes the booking, GL postings, GRN/PO updates and any debit note at once. The
            ' error is rethrown only after the connection is closed below.
            trn.Rollback()
            ObjException = Ex
        End Try
        ' Runs on both paths, so the connection is closed whether the save committed or rolled
        ' back.
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing

        da = Nothing
        cmd = Nothing
        If Not ObjException Is Nothing Then
            Throw New System.ApplicationException(ObjException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & ObjException.TargetSite.Name)
        End If
        ObjException = Nothing
        Return strMsg
    End Function

    ''' <summary>
    ''' Replaces the booking's DueDate with the earliest GRN document date plus the largest
    ''' PurchaseOrder.CreditDays found through its faGrnItem and faGrnItemCharge rows, with the
    ''' integer added as days. Example: GRNs dated 1 Mar and 5 Mar on POs with 30 and 45 credit days
    ''' give 1 Mar + 45 = 15 Apr. It runs on the caller's transaction command and must follow
    ''' UpdatefaGrnItem, whose rows it reads.
    ''' </summary>
    Private Sub UpdateDueDate(ByVal sqlcmd As SqlClient.SqlCommand, _
                                    ByVal strDocid As String)
        Dim strSql As String
        Dim objException As Exception = Nothing
        Dim dd As Date

        Try
            strSql = " SELECT MIN([Document].DocumentDate) + MAX(PurchaseOrder.CreditDays) AS DueDate"
            strSql += " FROM faGrnItem INNER JOIN"
            strSql += " faGrnItemCharge ON faGrnItem.GrnItemID = faGrnItemCharge.GrnItemID INNER JOIN"
            strSql += " PurchaseOrder ON faGrnItemCharge.amendPoID = PurchaseOrder.PurchaseOrderID INNER JOIN"
            strSql += " [Document] ON faGrnItem.StockDocumentID = [Document].DocumentID"
            strSql += " WHERE (faGrnItem.DocumentID = @DocumentID)"
            strSql += " GROUP BY faGrnItem.DocumentID"

            sqlcmd.CommandText = strSql
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", strDocid)
            Dim objDueDate As Object = sqlcmd.ExecuteScalar
            ' No row means that no charge of this booking links to a PurchaseOrder through
            ' amendPoID, or that the items carry no GRN stock document. The due date is then left
            ' as entered.
            If objDueDate Is Nothing OrElse IsDBNull(objDueDate) Then
                sqlcmd.Parameters.Clear()
                Exit Try
            End If
            dd = CDate(objDueDate)

            strSql = " UPDATE faDocuments"
            strSql += " SET DueDate = @DueDate"
            strSql += " WHERE (DocumentID = @DocumentID)"

            ' Only the command text changes. @DocumentID from the SELECT stays in the collection
            ' and is reused by the UPDATE, and @DueDate is added with its time part stripped by
            ' .Date.
            sqlcmd.CommandText = strSql
            sqlcmd.Parameters.AddWithValue("@DueDate", dd.Date)
            dd = CDate(sqlcmd.ExecuteScalar)
            sqlcmd.Parameters.Clear()

        Catch ex As Exception
            objException = ex
        End Try


        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Sub

    ''' <summary>
    ''' Builds the empty GLDRDN table that collects the debit note's ledger lines. Credit and Debit
    ''' default to 0, so a row that sets only one side can still be summed and compared with 0 in
    ''' GetGLDataTableForDebitNote. LocationID defaults to the given location, so rows added by
    ''' UpdateGLTableForDebitNote inherit it. MainAccountID defaults to "", so RaiseDebitNote's CStr
    ''' on it does not meet DBNull.
    ''' </summary>
    Private Function GetGLSchemaForDebitNote(ByVal strLoginLocationID As String) As DataTable
        Dim dtGLSchema As DataTable
        Dim objException As Exception = Nothing

        Try
            dtGLSchema = New DataTable
            dtGLSchema.TableName = "GLDRDN"
            With dtGLSchema
                .Columns.Add("AccountType", System.Type.GetType("System.String"))
                .Columns.Add("AccountID", System.Type.GetType("System.String"))
                .Columns.Add("Narration", System.Type.GetType("System.String"))
                .Columns("Narration").DefaultValue = ""
                .Columns.Add("credit", System.Type.GetType("System.Double"))
                .Columns("credit").DefaultValue = 0
                .Columns.Add("Debit", System.Type.GetType("System.Double"))
                .Columns("Debit").DefaultValue = 0
                .Columns.Add("LocationID", System.Type.GetType("System.String"))
                .Columns("LocationID").DefaultValue = strLoginLocationID
                .Columns.Add("isTax", System.Type.GetType("System.Double"))
                .Columns("Debit").DefaultValue = 0
                .Columns.Add("MainAccountID", System.Type.GetType("System.String"))
                .Columns("MainAccountID").DefaultValue = ""
            End With

        Catch Ex As Exception
            objException = Ex
        End Try

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

        Return dtGLSchema
    End Function

    ''' <summary>
    ''' Builds the empty TAXDN table that groups the debit note's tax amounts by purchase charge and
    ''' rate. Later code names it "TaxDN". DataTableCollection falls back to a case-insensitive
    ''' match when no table has the exact name, so both names reach this table.
    ''' </summary>
    Private Function GetTaxSchemaForDebitNote() As DataTable
        Dim dtTaxschema As DataTable
        Dim objException As Exception = Nothing
        Try
            dtTaxschema = New DataTable
            With dtTaxschema
                .TableName = "TAXDN"
                .Columns.Add("TaxCode", System.Type.GetType("System.String"))
                .Columns.Add("PurchaseChargeID", System.Type.GetType("System.String"))
                .Columns.Add("Name", System.Type.GetType("System.String"))
                .Columns.Add("TaxableAmt", System.Type.GetType("System.Double"))
                .Columns.Add("TaxAmt", System.Type.GetType("System.Double"))
                .Columns.Add("TaxRate", System.Type.GetType("System.Double"))
                .Columns.Add("TaxFormName", System.Type.GetType("System.String"))
                .Columns.Add("TaxFormID", System.Type.GetType("System.String"))
            End With
        Catch ex As Exception
            objException = ex
        End Try

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        Return dtTaxschema

    End Function
    ''' <summary>
    ''' Builds the empty ANALDN table, which holds one amount per account and cost-center
    ''' combination for faGLAnalysis. Amount is a String column. UpdateGLTableForDebitNote adds to
    ''' it through late-bound arithmetic, which converts the text to a number and stores the sum
    ''' back as text.
    ''' </summary>
    Private Function GetGLAnalSchemaForDebitNote() As DataTable
        Dim dtGLSchema As DataTable
        Dim ObjException As Exception = Nothing
        Try
            dtGLSchema = New DataTable
            dtGLSchema.TableName = "ANALDN"
            With dtGLSchema
                .Columns.Add("AccountID", System.Type.GetType("System.String"))
                .Columns.Add("MainAccountID", System.Type.GetType("System.String"))
                .Columns.Add("LOBID", System.Type.GetType("System.String"))
                .Columns.Add("LOBName", System.Type.GetType("System.String"))
                .Columns.Add("CostCenterGroupCode", System.Type.GetType("System.String"))
                .Columns.Add("CostCenterGroupName", System.Type.GetType("System.String"))
                .Columns.Add("CostCenterCode", System.Type.GetType("System.String"))
                .Columns.Add("CostCenterName", System.Type.GetType("System.String"))
                .Columns.Add("GroupLevel1Code", System.Type.GetType("System.String"))
                .Columns.Add("GroupLevel2Code", System.Type.GetType("System.String"))
                .Columns.Add("GroupLevel1Name", System.Type.GetType("System.String"))
                .Columns.Add("GroupLevel2Name", System.Type.GetType("System.String"))
                .Columns.Add("Amount", System.Type.GetType("System.String"))
            End With
        Catch Ex As Exception
            ObjException = Ex
        End Try

        If Not ObjException Is Nothing Then
            Throw New System.ApplicationException(ObjException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & ObjException.TargetSite.Name)
        End If
        ObjException = Nothing

        Return dtGLSchema

    End Function

    ''' <summary>
    ''' Adds a one-row HDRDN table to dstFlx that copies the booking header under doc type DNCS, for
    ''' RaiseDebitNote to read when it inserts the debit note document. Adding a second table with
    ''' this name throws, so this can run only once per DataSet.
    ''' </summary>
    Private Sub GetHeaderDataTableForDebitNote(ByVal dstFlx As DataSet, ByVal strLoginLocationID As String)
        Dim drNewRow As DataRow
        Dim dtHeader As DataTable
        Dim objException As Exception = Nothing

        Try
            dtHeader = New DataTable
            dtHeader.TableName = "HDRDN"


            dtHeader.Columns.Add("Docdate", System.Type.GetType("System.DateTime"))
            dtHeader.Columns("Docdate").DefaultValue = gConstMinimumDate
            dtHeader.Columns.Add("DOCTYPE", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("Narration", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("RefNo", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("RefDate", System.Type.GetType("System.DateTime"))
            dtHeader.Columns.Add("RefNo1", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("RefDate1", System.Type.GetType("System.DateTime"))
            dtHeader.Columns.Add("LocShortName", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("Duedate", System.Type.GetType("System.DateTime"))
            dtHeader.Columns.Add("Logindate", System.Type.GetType("System.DateTime"))
            dtHeader.Columns.Add("CompanyID", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("LocationID", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("AccountID", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("RefID", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("UserID", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("YearID", System.Type.GetType("System.String"))
            dtHeader.Columns.Add("MonthID", System.Type.GetType("System.String"))
            drNewRow = dtHeader.NewRow
            With drNewRow

                .Item("Docdate") = dstFlx.Tables("HDR").Rows(0).Item("Docdate")
                .Item("DOCTYPE") = "DNCS"
                .Item("Narration") = dstFlx.Tables("HDR").Rows(0).Item("Narration")
                .Item("RefNo") = dstFlx.Tables("HDR").Rows(0).Item("RefNo")
                .Item("RefDate") = dstFlx.Tables("HDR").Rows(0).Item("RefDate")
                ' RefNo1 is blank and RefDate1 gets gConstMinimumDate rather than DBNull, because
                ' RaiseDebitNote passes RefDate1 through CDate.
                .Item("RefNo1") = ""
                .Item("RefDate1") = gConstMinimumDate
                .Item("DueDate") = dstFlx.Tables("HDR").Rows(0).Item("DueDate")
                .Item("LocShortName") = dstFlx.Tables("HDR").Rows(0).Item("LocShortName")
                .Item("LocationID") = dstFlx.Tables("HDR").Rows(0).Item("LocationID")
                ' HDR's AccountCode column is stored under AccountID.
                .Item("AccountID") = dstFlx.Tables("HDR").Rows(0).Item("AccountCode")
                ' Column lookup ignores case when no exact match exists, so this writes the same
                ' column as DueDate above. It leaves gConstMinimumDate, the same due date
                ' RaiseDebitNote passes to InsertDocument1.
                .Item("Duedate") = gConstMinimumDate
                .Item("LoginDate") = dstFlx.Tables("HDR").Rows(0).Item("LoginDate")
                .Item("CompanyID") = dstFlx.Tables("HDR").Rows(0).Item("CompanyID")
                .Item("UserID") = dstFlx.Tables("HDR").Rows(0).Item("UserID")
                .Item("YearID") = dstFlx.Tables("HDR").Rows(0).Item("YearID")
                .Item("MonthID") = dstFlx.Tables("HDR").Rows(0).Item("MonthID")


            End With
            dtHeader.Rows.Add(drNewRow)
            dstFlx.Tables.Add(dtHeader)
        Catch Ex As Exception
            objException = Ex
        End Try

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Sub

    ''' <summary>
    ''' Fills the debit note's GL, analysis and tax tables from the ItemCharge rows that carry a
    ''' rejection or shortage, or a rate difference when blnApplyRateDiff is True. It returns the
    ''' narration built from the GRN and PO numbers it meets. UpdateGLTableForDebitNote accumulates
    ''' each charge row's signed value per account into Credit. Afterwards, accounts that net to
    ''' zero are dropped, negative credits become debits and one SUPP line balances the rest. It
    ''' returns Nothing when no ItemCharge row passes the filter.
    ''' </summary>
    Private Function GetGLDataTableForDebitNote(ByVal dstFlx As DataSet, ByVal strLoginLocationID As String, ByVal blnApplyRateDiff As Boolean, ByVal sqlcmd As SqlClient.SqlCommand) As String
        Dim dblValue As Double
        Dim objException As Exception = Nothing
        Dim strGLNarration As String
        Dim strPoID As String
        Dim strProductID As String
        Dim strAccountID As String
        Dim drNewRow As DataRow
        Dim strFilterString As String
        Dim intColumn As Integer
        Dim intColumn1 As Integer
        Dim drCurrItemCharge As DataRowView
        Dim strDocumentID As String
        Dim drNextItemCharge As DataRowView
        Try
            dstFlx.Tables.Add(Me.GetGLSchemaForDebitNote(strLoginLocationID))

            'This method is getting GL Analysis Schema
            dstFlx.Tables.Add(Me.GetGLAnalSchemaForDebitNote)
            dstFlx.Tables.Add(Me.GetTaxSchemaForDebitNote)
            If blnApplyRateDiff = True Then
                ' RateDifference <> 0 also lets through rows whose only figure is a negative rate
                ' difference. Those rows reach UpdateGLTableForDebitNote with 0, because the block
                ' further down adds only positive rate differences.
                dstFlx.Tables("ItemCharge").DefaultView.RowFilter = "RejectionAmt > 0 Or ShortageAmt  > 0 Or RateDifference <> 0"
            Else
                dstFlx.Tables("ItemCharge").DefaultView.RowFilter = "RejectionAmt > 0 Or ShortageAmt  > 0 "
            End If
            ' Sorting by GRN, PO and product keeps rows of the same GRN and PO together. The
            ' narration below adds a GRN number only when StockDocumentID changes and a PO number
            ' only when PurchaseOrderID changes. Example: rows (G1,P1), (G1,P1), (G1,P2), (G2,P2)
            ' give " GRN NO/g1 PO NO p1 PO NO p2 GRN NO/g2".
            dstFlx.Tables("ItemCharge").DefaultView.Sort = "StockDocumentID, PurchaseOrderID, ProductID"
            If dstFlx.Tables("ItemCharge").DefaultView.Count > 0 Then
                drCurrItemCharge = dstFlx.Tables("ItemCharge").DefaultView.Item(0)
                strDocumentID = ""
                strPoID = ""
                strProductID = ""
                For intColumn = 0 To dstFlx.Tables("ItemCharge").DefaultView.Count - 1
                    dblValue = 0
                    strFilterString = ""
                    drCurrItemCharge = dstFlx.Tables("ItemCharge").DefaultView.Item(intColumn)
                    Debug.Print(CStr(drCurrItemCharge.Item("PurchaseChargeName")))
                    If Not IsDBNull(drCurrItemCharge.Item("StockDocumentID")) Then
                        ' The Item view is filtered to this GRN so that its first row supplies
                        ' GRNNo. Item must hold a row for every GRN in ItemCharge, otherwise
                        ' indexing the empty view throws and the save rolls back.
                        If strDocumentID <> drCurrItemCharge.Item("StockDocumentID").ToString Then
                            strFilterString = " StockDocumentID = '" & drCurrItemCharge.Item("StockDocumentID").ToString & "'"
                            dstFlx.Tables("Item").DefaultView.RowFilter = strFilterString
                            strGLNarration = strGLNarration & " GRN NO/"
                            strGLNarration = strGLNarration & dstFlx.Tables("Item").DefaultView(0).Item("GRNNo")
                        End If
                    End If
                    ' When the GRN changed as well, the Item filter combines both IDs, so the PO
                    ' number comes from a row of this GRN; otherwise only the PO is filtered.
                    If strPoID <> drCurrItemCharge.Item("PurchaseOrderID").ToString Then
                        If strFilterString = "" Then
                            strFilterString = " PurchaseOrderID = '" & drCurrItemCharge.Item("PurchaseOrderID").ToString & "'"
                        Else
                            strFilterString = strFilterString & " And PurchaseOrderID = '" & drCurrItemCharge.Item("PurchaseOrderID").ToString & "'"
                        End If
                        dstFlx.Tables("Item").DefaultView.RowFilter = strFilterString
                        strGLNarration = strGLNarration & " PO NO "
                        strGLNarration = strGLNarration & dstFlx.Tables("Item").DefaultView.Item(0).Item("PoNo")
                    End If

                    ' The sign rule is shared by all three amounts: DebitCredit "D" adds and
                    ' anything else subtracts. Example: rejection 100 and shortage 20 give 120 on
                    ' a D row and -120 on a C row.
                    If drCurrItemCharge.Item("RejectionAmt") > 0 Then
                        If drCurrItemCharge.Item("DebitCredit") = "D" Then
                            dblValue = dblValue + drCurrItemCharge.Item("RejectionAmt")
                        Else
                            dblValue = dblValue - drCurrItemCharge.Item("RejectionAmt")
                        End If
                    End If

                    If drCurrItemCharge.Item("ShortageAmt") > 0 Then
                        If drCurrItemCharge.Item("DebitCredit") = "D" Then
                            dblValue = dblValue + drCurrItemCharge.Item("ShortageAmt")
                        Else
                            dblValue = dblValue - drCurrItemCharge.Item("ShortageAmt")
                        End If
                    End If

                    ' Only positive rate differences count here, and only when RaiseDebitNote
                    ' found the net rate difference positive.
                    If drCurrItemCharge.Item("RateDifference") > 0 And blnApplyRateDiff = True Then
                        If drCurrItemCharge.Item("DebitCredit") = "D" Then
                            dblValue = dblValue + drCurrItemCharge.Item("RateDifference")
                        Else
                            dblValue = dblValue - drCurrItemCharge.Item("RateDifference")
                        End If
                    End If


                    ' Remembered for comparison with the next row. A null GRN is kept as "", so
                    ' the next row that has a GRN counts as a change.
                    strDocumentID = IIf(IsDBNull(drCurrItemCharge.Item("StockDocumentID")), "", drCurrItemCharge.Item("StockDocumentID").ToString)
                    strPoID = drCurrItemCharge.Item("PurchaseOrderID").ToString
                    strProductID = drCurrItemCharge.Item("ProductID").ToString
                    ' intColumn is an index into ItemCharge's filtered and sorted default view,
                    ' which UpdateGLTableForDebitNote reads again. The filter and sort must
                    ' therefore not change before this call.
                    Call UpdateGLTableForDebitNote(dstFlx.Tables("GLDRDN"), dstFlx.Tables("ItemCharge"), intColumn, dblValue, dstFlx.Tables("ANALDN"), sqlcmd, dstFlx.Tables("TaxDN"))


                Next
                ' Runs backwards because RemoveAt shifts the rows after the removed one. Accounts
                ' whose credits netted to 0 are dropped, and a negative credit moves to Debit:
                ' Credit -30 becomes Debit 30 with Credit 0.
                For intColumn1 = dstFlx.Tables("GLDRDN").Rows.Count - 1 To 0 Step -1
                    With dstFlx.Tables("GLDRDN").Rows(intColumn1)
                        If .Item("Credit") = 0 Then
                            dstFlx.Tables("GLDRDN").Rows.RemoveAt(intColumn1)
                        ElseIf .Item("Credit") < 0 Then
                            .Item("Debit") = 0 - .Item("Credit")
                            .Item("Credit") = 0
                        End If
                    End With
                Next
                ' The supplier account comes from the first SUPP line of the booking's own GL
                ' table GLDR. Without such a line, DefaultView(0) throws and the save rolls back.
                dstFlx.Tables("GLDR").DefaultView.RowFilter = "AccountType = 'SUPP'"
                ' The supplier line takes total credits minus total debits as its debit, so the
                ' note balances. Example: credits 120 and debits 30 give a supplier debit of 90. A
                ' negative result stays a negative debit.
                dblValue = CDbl(dstFlx.Tables("GLDRDN").Compute("Sum(Credit)", "") - dstFlx.Tables("GLDRDN").Compute("Sum(Debit)", ""))

                drNewRow = dstFlx.Tables("GLDRDN").NewRow
                With drNewRow
                    .Item("AccountType") = "SUPP"
                    .Item("AccountID") = dstFlx.Tables("GLDR").DefaultView(0).Item("AccountID")
                    .Item("MainAccountID") = dstFlx.Tables("GLDR").DefaultView(0).Item("MainAccountID")
                    .Item("Debit") = dblValue
                    .Item("credit") = 0
                End With
                dstFlx.Tables("GLDRDN").Rows.Add(drNewRow)
            End If
            Return strGLNarration
        Catch Ex As Exception
            objException = Ex
        End Try

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing


    End Function

    ''' <summary>
    ''' Decides whether the booking needs a debit note and, if so, writes it as a DNCS document on
    ''' the caller's transaction command and returns its DocumentID. When no note is needed the
    ''' return value stays Nothing. strPBID is the booking's DocumentID, recorded on the note
    ''' through InsertDocument1. strDocNo is ByVal, so overwriting it with the note's generated
    ''' number leaves the caller's value unchanged.
    ''' </summary>
    Private Function RaiseDebitNote(ByVal dstFlx As DataSet, ByVal strPBID As String, ByVal strDocNo As String, _
    ByVal strLoginLocationID As String, ByVal intMonthID As Integer, ByVal sqlcmd As SqlClient.SqlCommand) As String
        Dim strGLID As String
        Dim strGLAnalID As String
        Dim strGLNarration As String
        Dim strGeneralLedgerID As String
        Dim strSQL As String
        Dim objConfig As dsMiscelleanous
        Dim blnApplyRateDiff As Boolean


        Dim dstTemp1 As DataTable
        Dim dstTemp2 As DataTable
        Dim objException As Exception = Nothing
        Dim dblValue As Double


        Dim drGLTable As DataRow
        Dim drGLAnal As DataRow
        Dim dtDocumentDate As DateTime

        Dim drNewRow As DataRow
        Dim intColumn As Integer

        Dim intColumn2 As Integer
        Dim drCurrItemCharge As DataRowView


        Try

            ' Takes the net rate difference over every ItemCharge row, ignoring any view filter,
            ' with the rule that D adds and anything else subtracts. Example: 50 on a D row and 20
            ' on a C row give 30.
            For intColumn = 0 To dstFlx.Tables("ItemCharge").Rows.Count - 1
                With dstFlx.Tables("ItemCharge").Rows(intColumn)
                    If .Item("DebitCredit") = "D" Then
                        dblValue = dblValue + .Item("RateDifference")
                    Else
                        dblValue = dblValue - .Item("RateDifference")
                    End If
                End With
            Next
            ' A rate difference takes part only when that net is positive. If it is not, and there
            ' are also no rejection or shortage rows, no note is raised.
            blnApplyRateDiff = dblValue > 0
            If blnApplyRateDiff = False Then
                dstFlx.Tables("ItemCharge").DefaultView.RowFilter = "RejectionAmt > 0 Or ShortageAmt  > 0 "
                If dstFlx.Tables("ItemCharge").DefaultView.Count = 0 Then
                    Exit Try
                End If
            End If

            ' This is the amount tested against the tolerance. It is the net rate difference, even
            ' when negative and not applied, plus every row's rejection and shortage regardless of
            ' DebitCredit. Example: a net rate difference of -10, rejections of 100 and shortages
            ' of 0 give 90.
            dblValue = CDbl(dblValue + dstFlx.Tables("ItemCharge").Compute("Sum(RejectionAmt)", "") + dstFlx.Tables("ItemCharge").Compute("Sum(ShortageAmt)", ""))
            objConfig = New dsMiscelleanous

            ' gstrTolrance is read through Val, so non-numeric text counts as 0. A total below the
            ' tolerance raises no note.
            If dblValue < Val(objConfig.getParameterValue("gstrTolrance")) Then
                Exit Try
            End If

            ' The note's DocumentID, which is also the parent of its faGeneralLedger lines and its
            ' tax rows.
            strGLID = dsFaCommon.GetNewGuid(sqlcmd)
            ' HDRDN must exist before the document insert below reads it.
            ' GetGLDataTableForDebitNote must fill GLDRDN, ANALDN and TAXDN before the ledger loop
            ' runs.
            GetHeaderDataTableForDebitNote(dstFlx, strLoginLocationID)

            ''This method is getting Item data for Debit Note
            strGLNarration = GetGLDataTableForDebitNote(dstFlx, strLoginLocationID, blnApplyRateDiff, sqlcmd)
            ' strLoginLocationID is reset from HDR's LocationID, the same column CmdSave_Click
            ' passed in.
            With dstFlx.Tables("HDR").Rows(0)
                strLoginLocationID = CStr(.Item("LocationID"))

                ''This code is for Debit Note
                strDocNo = dsFaCommon.GenerateDocNo("faDocuments", "DocNo", "DNCS", CStr(.Item("YearID")), _
                    CStr(.Item("LocationID")), CStr(.Item("MonthID")), "%", _
                    CDate(.Item("DocDate")).Month.ToString, sqlcmd, CDate(.Item("DocDate")))
            End With
            If strDocNo = "" Or strDocNo = "O" Or strDocNo Is Nothing Or strDocNo = Nothing Then
                Throw New System.ApplicationException("Debit Note Doc Type not configured for this Location/Financial Year. Please contact system administrator")
            End If
            With dstFlx.Tables("HDRDN").Rows(0)

                ' The note reuses the HDRDN values, with gConstMinimumDate as due date, the GRN/PO
                ' narration, opening set to False and recurring set to "N". strPBID goes in the
                ' slot where CmdSave_Click passes "", which ties the note to the booking.
                dsFaCommon.InsertDocument1(strGLID.ToString, CDate(.Item("DocDate")), CStr(.Item("CompanyID")), _
                strLoginLocationID, gConstMinimumDate, CStr(.Item("UserID")), CStr(.Item("YearID")), _
                CStr(.Item("MonthID")), CDate(.Item("DocDate")), _
                .Item("DocType"), strGLNarration, .Item("RefNo"), CDate(.Item("RefDate")), .Item("RefNo1"), _
                CDate(.Item("RefDate1")), strPBID, "", sqlcmd, intMonthID, False, "", "N")
            End With

            ' One faGeneralLedger line is written per GLDRDN row. Its returned ID is the parent of
            ' the analysis rows written for that account.
            For intColumn = 0 To dstFlx.Tables("GLDRDN").Rows.Count - 1
                drGLTable = dstFlx.Tables("GLDRDN").Rows(intColumn)
                strGeneralLedgerID = dsFaCommon.InsertfaGeneralLedger(CStr(drGLTable.Item("AccountType")), strGLID, _
                    CStr(drGLTable.Item("AccountID")), CDbl(drGLTable.Item("Debit")), _
                    CDbl(drGLTable.Item("Credit")), "", sqlcmd, CStr(drGLTable.Item("LocationID")), _
                    CStr(0), CStr(drGLTable.Item("MainAccountID")))

                ' Analysis rows are matched by AccountID alone, so the SUPP line gets analysis
                ' rows only if its account also appears in ANALDN.
                dstFlx.Tables("ANALDN").DefaultView.RowFilter = "AccountID = '" & drGLTable.Item("AccountID") & "'"
                For intColumn2 = 0 To dstFlx.Tables("ANALDN").DefaultView.Count - 1
                    drCurrItemCharge = dstFlx.Tables("ANALDN").DefaultView.Item(intColumn2)

                    strGLAnalID = dsFaCommon.GetNewGuid(sqlcmd)
                    Dim strLobID As String
                    Dim strCostCenterGroupCode As String
                    Dim strCostCenterCode As String
                    Dim strLevel1 As String
                    Dim strLevel2 As String
                    Dim strCostCenterGroupName As String
                    Dim strCostCenterName As String
                    Dim strLevel1Name As String
                    Dim strLevel2Name As String

                    ' LobID is read without a DBNull check, while the other codes and names fall
                    ' back to "" when they are null.
                    strLobID = CStr(drCurrItemCharge.Item("LobID"))
                    strCostCenterGroupCode = ""
                    strCostCenterCode = ""
                    strCostCenterGroupName = ""
                    strCostCenterName = ""
                    strLevel1 = ""
                    strLevel2 = ""
                    strLevel1Name = ""
                    strLevel2Name = ""
                    If Not IsDBNull(drCurrItemCharge.Item("CostCenterGroupCode")) Then
                        strCostCenterGroupCode = CStr(drCurrItemCharge.Item("CostCenterGroupCode"))
                    End If
                    If Not IsDBNull(drCurrItemCharge.Item("CostCenterCode")) Then
                        strCostCenterCode = CStr(drCurrItemCharge.Item("CostCenterCode"))
                    End If

                    If Not IsDBNull(drCurrItemCharge.Item("CostCenterGroupName")) Then
                        strCostCenterGroupName = CStr(drCurrItemCharge.Item("CostCenterGroupName"))
                    End If

                    If Not IsDBNull(drCurrItemCharge.Item("CostCenterName")) Then
                        strCostCenterName = CStr(drCurrItemCharge.Item("CostCenterName"))
                    End If
                    If Not IsDBNull(drCurrItemCharge.Item("GroupLevel1Code")) Then
                        strLevel1 = CStr(drCurrItemCharge.Item("GroupLevel1Code"))
                    End If
                    If Not IsDBNull(drCurrItemCharge.Item("GroupLevel2Code")) Then
                        strLevel2 = CStr(drCurrItemCharge.Item("GroupLevel2Code"))
                    End If

                    If Not IsDBNull(drCurrItemCharge.Item("GroupLevel1Name")) Then
                        strLevel1Name = CStr(drCurrItemCharge.Item("GroupLevel1Name"))
                    End If
                    If Not IsDBNull(drCurrItemCharge.Item("GroupLevel2Name")) Then
                        strLevel2Name = CStr(drCurrItemCharge.Item("GroupLevel2Name"))
                    End If

                    strSQL = " INSERT INTO  faGLAnalysis(GLAnalysisID,  GeneralLedgerID,  "
                    strSQL += "  LobID, CostCenterGroupCode, CostCenterCode, CostCenterGroupName, CostCenterName, "
                    strSQL += "  GroupLevel1Code, GroupLevel2Code, GroupLevel1Name, GroupLevel2Name,"
                    strSQL += "  Amount ,SeqNo) values("
                    strSQL += " @GLAnalysisID"
                    strSQL += ", @GeneralLedgerID"
                    strSQL += ", @LobID"
                    strSQL += ", @CostCenterGroupCode"
                    strSQL += ", @CostCenterCode"
                    strSQL += ", @CostCenterGroupName"
                    strSQL += ", @CostCenterName"
                    strSQL += ", @GroupLevel1Code"
                    strSQL += ", @GroupLevel2Code"
                    strSQL += ", @GroupLevel1Name"
                    strSQL += ", @GroupLevel2Name"
                    strSQL += ", @Amount"
                    strSQL += ", @SeqNo"
                    strSQL += ")"


                    sqlcmd.CommandText = strSQL
                    sqlcmd.Parameters.Clear()
                    sqlcmd.Parameters.AddWithValue("@GLAnalysisID", strGLAnalID.ToString)
                    sqlcmd.Parameters.AddWithValue("@GeneralLedgerID", If(strGeneralLedgerID, ""))
                    sqlcmd.Parameters.AddWithValue("@LobID", If(strLobID, ""))
                    sqlcmd.Parameters.AddWithValue("@CostCenterGroupCode", strCostCenterGroupCode)
                    sqlcmd.Parameters.AddWithValue("@CostCenterCode", strCostCenterCode)
                    sqlcmd.Parameters.AddWithValue("@CostCenterGroupName", strCostCenterGroupName)
                    sqlcmd.Parameters.AddWithValue("@CostCenterName", strCostCenterName)
                    sqlcmd.Parameters.AddWithValue("@GroupLevel1Code", strLevel1)
                    sqlcmd.Parameters.AddWithValue("@GroupLevel2Code", strLevel2)
                    sqlcmd.Parameters.AddWithValue("@GroupLevel1Name", strLevel1Name)
                    sqlcmd.Parameters.AddWithValue("@GroupLevel2Name", strLevel2Name)
                    ' Amount comes from ANALDN's String column, so it is sent as text.
                    sqlcmd.Parameters.AddWithValue("@Amount", drCurrItemCharge.Item("Amount"))
                    ' SeqNo restarts at 1 for each ledger line.
                    sqlcmd.Parameters.AddWithValue("@SeqNo", CStr(intColumn2 + 1))
                    dsFaCommon.checkConnectionInTransaction(sqlcmd)
                    sqlcmd.ExecuteNonQuery()
                    sqlcmd.Parameters.Clear()
                Next

            Next

            ' The return value is set only after every ledger and analysis row is written. The
            ' early exits above leave it Nothing.
            RaiseDebitNote = strGLID
            ' Tax rows are written only when UpdateGLTableForDebitNote collected tax charges.
            If dstFlx.Tables("TaxDN").Rows.Count > 0 Then
                dsFaCommon.InsertTax(dstFlx.Tables("TaxDN"), sqlcmd, strGLID.ToString)
            End If

        Catch Ex As Exception
            objException = Ex
        End Try
Exitme:
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    ''' <summary>
    ''' Adds the signed value dblDebitValue of one ItemCharge view row into the three debit-note
    ''' tables. It goes to Credit of the GLDRDN line for its AccountID and to the ANALDN row for
    ''' that account and its four cost-center levels. For a tax charge with a positive BillAmt it
    ''' also goes to the TAXDN row for its PurchaseChargeID and rate. Each table gets a new row the
    ''' first time a key is met.
    ''' </summary>
    Private Sub UpdateGLTableForDebitNote(ByVal dtGLDN As DataTable, _
    ByVal dtItemCharge As DataTable, ByVal iRowView As Integer, _
        ByVal dblDebitValue As Double, ByVal dtGlAnalysis As DataTable, _
        ByVal sqlCmd As SqlClient.SqlCommand, ByVal dtTax As DataTable)

        Dim objException As Exception = Nothing
        Dim strAccountId As String
        Dim strSQL As String
        Dim drGLDN As DataRowView
        Dim drNewGLDN As DataRow
        Dim strGrnItemChargeID As String
        Dim drGLAnal As DataRowView
        Dim drNewGLAnal As DataRow
        Dim drTax As DataRowView
        Dim drNewTax As DataRow


        Dim strCCGCdOfLvl1 As String
        Dim strCCCdoflvl1 As String
        Dim strCCGNameOfLvl1 As String
        Dim strCCNameOfLvl1 As String

        Dim strCCGCdOfLvl2 As String
        Dim strCCCdoflvl2 As String
        Dim strCCGNameOfLvl2 As String
        Dim strCCNameOfLvl2 As String
        Dim strFilter As String
        Dim StrLobID As String

        Try

            strAccountId = dtItemCharge.DefaultView.Item(iRowView).Item("AccountID").ToString

            ' To Find Account ID

            dtGLDN.DefaultView.RowFilter = " AccountID = '" & strAccountId & "'"

            ' The LOB ID comes from ComParameter and is fetched again for every charge row. It is
            ' used only when a new ANALDN row is created.
            strSQL = "Select Paramvalue from comparameter where paramname ='LobIDforGRNPSJVAnalysis'"
            ' CommandType is set on the shared transaction command, so later users of sqlCmd
            ' inherit Text.
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strSQL
            StrLobID = CStr(sqlCmd.ExecuteScalar)
            ' An existing line for this account just accumulates the value. A new line is a GLDR
            ' line whose LocationID and MainAccountID take the schema defaults.
            ' GetGLDataTableForDebitNote later turns a negative running total into a debit.
            If dtGLDN.DefaultView.Count > 0 Then
                drGLDN = dtGLDN.DefaultView.Item(0)
                drGLDN.Item("credit") = drGLDN.Item("credit") + dblDebitValue

            Else

                drNewGLDN = dtGLDN.NewRow
                With drNewGLDN
                    .Item("AccountType") = "GLDR"
                    .Item("AccountID") = strAccountId
                    .Item("Debit") = 0
                    .Item("credit") = dblDebitValue

                End With
                dtGLDN.Rows.Add(drNewGLDN)

            End If

            strCCGCdOfLvl1 = ""
            strCCCdoflvl1 = ""
            strCCGNameOfLvl1 = ""
            strCCNameOfLvl1 = ""

            strCCGCdOfLvl2 = ""
            strCCCdoflvl2 = ""
            strCCGNameOfLvl2 = ""
            strCCNameOfLvl2 = ""
            ' To Analysis Of GL Table

            With dtItemCharge.DefaultView.Item(iRowView)
                ' Level1 to Level4 map to CostCenterGroupCode, CostCenterCode, GroupLevel1Code and
                ' GroupLevel2Code, each with its name. A null level stays "", which is also what
                ' the filter below looks for.
                If Not IsDBNull(.Item("Level1")) Then
                    strCCGCdOfLvl1 = CStr(.Item("Level1"))
                    strCCGNameOfLvl1 = CStr(.Item("Level1Name"))
                End If
                If Not IsDBNull(.Item("Level2")) Then
                    strCCCdoflvl1 = CStr(.Item("Level2"))
                    strCCNameOfLvl1 = CStr(.Item("Level2Name"))
                End If
                If Not IsDBNull(.Item("Level3")) Then
                    strCCGCdOfLvl2 = CStr(.Item("Level3"))
                    strCCGNameOfLvl2 = CStr(.Item("Level3Name"))
                End If
                If Not IsDBNull(.Item("Level4")) Then
                    strCCCdoflvl2 = CStr(.Item("Level4"))
                    strCCNameOfLvl2 = CStr(.Item("Level4Name"))
                End If

                strFilter = " AccountID = '" & strAccountId & "' "
                strFilter = strFilter & " and CostCenterGroupCode = '" & strCCGCdOfLvl1 & "' "
                strFilter = strFilter & " and CostCenterCode = '" & strCCCdoflvl1 & "' "
                strFilter = strFilter & " and GroupLevel1Code = '" & strCCGCdOfLvl2 & "' "
                strFilter = strFilter & " and GroupLevel2Code = '" & strCCCdoflvl2 & "' "
                ' Example: two charges to account A with the same four codes and values of 50 and
                ' 20 leave one ANALDN row with Amount 70.
                dtGlAnalysis.DefaultView.RowFilter = strFilter

                If dtGlAnalysis.DefaultView.Count > 0 Then
                    drGLAnal = dtGlAnalysis.DefaultView.Item(0)
                    drGLAnal.Item("Amount") = drGLAnal.Item("Amount") + dblDebitValue
                Else
                    drNewGLAnal = dtGlAnalysis.NewRow
                    drNewGLAnal.Item("AccountID") = strAccountId
                    drNewGLAnal.Item("Amount") = dblDebitValue
                    drNewGLAnal.Item("MainAccountID") = ""
                    drNewGLAnal.Item("LOBID") = StrLobID
                    drNewGLAnal.Item("CostCenterGroupCode") = strCCGCdOfLvl1
                    drNewGLAnal.Item("CostCenterCode") = strCCCdoflvl1
                    drNewGLAnal.Item("GroupLevel1Code") = strCCGCdOfLvl2
                    drNewGLAnal.Item("GroupLevel2Code") = strCCCdoflvl2
                    drNewGLAnal.Item("CostCenterGroupName") = strCCGNameOfLvl1
                    drNewGLAnal.Item("CostCenterName") = strCCNameOfLvl1
                    drNewGLAnal.Item("GroupLevel1Name") = strCCGNameOfLvl2
                    drNewGLAnal.Item("GroupLevel2Name") = strCCNameOfLvl2
                    dtGlAnalysis.Rows.Add(drNewGLAnal)

                End If


                ' Tax rows are grouped by charge and rate, and the taxable base is worked back as
                ' value × 100 / rate, so 18 at rate 18 adds 100. A zero rate makes this Double
                ' division give infinity rather than an error.
                If .Item("isTax") And .Item("BillAmt") > 0 Then

                    dtTax.DefaultView.RowFilter = "PurchaseChargeID = '" & .Item("PurchaseChargeID").ToString & "' and TaxRate = '" & .Item("ChargeRate") & "'"

                    If dtTax.DefaultView.Count > 0 Then
                        drTax = dtTax.DefaultView.Item(0)
                        drTax.Item("TaxAmt") = drTax.Item("TaxAmt") + dblDebitValue
                        drTax.Item("TaxableAmt") = drTax.Item("TaxableAmt") + (Val(dblDebitValue) * 100 / Val(drTax.Item("TaxRate")))
                    Else
                        drNewTax = dtTax.NewRow
                        drNewTax.Item("PurchaseChargeID") = .Item("PurchaseChargeID").ToString
                        drNewTax.Item("TaxAmt") = dblDebitValue
                        drNewTax.Item("TaxRate") = .Item("ChargeRate")
                        drNewTax.Item("TaxableAmt") = Val(drNewTax.Item("TaxAmt")) * 100 / Val(drNewTax.Item("TaxRate"))
                        drNewTax.Item("TaxFormName") = .Item("TaxFormName")
                        drNewTax.Item("TaxFormID") = .Item("TaxFormID")
                        dtTax.Rows.Add(drNewTax)
                    End If
                End If
            End With


        Catch Ex As Exception
            objException = Ex
        End Try

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Sub

    ''' <summary>
    ''' Writes one faGrnItem row per GrnItem row of dstFlx, then its charges through
    ''' InsertfaGrnItemCharge, then a follow-up for the item's source. For a PO line with no
    ''' StockDocumentID, the billed quantity is added to PurchaseOrderProduct. For a GRN line, the
    ''' GRNData record is marked. All statements run on the caller's transaction command.
    ''' </summary>
    Private Sub UpdatefaGrnItem(ByVal dstFlx As DataSet, ByVal strDocumentID As String, ByVal sqlCmd As SqlClient.SqlCommand, ByVal strDocType As String)
        Dim objException As Exception = Nothing
        Dim strSQL As String
        Dim intRowCount As Integer
        Dim strFilter As String
        Dim dblTaxableAmt As Double
        Dim strGrnItemID As String
        Try
            strFilter = ""
            For intRowCount = 0 To dstFlx.Tables("GrnItem").Rows.Count - 1
                With dstFlx.Tables("GrnItem").Rows(intRowCount)
                    ' Each item gets a server-generated ID, which InsertfaGrnItemCharge uses as
                    ' the parent of its charge rows.
                    strGrnItemID = dsFaCommon.GetNewGuid(sqlCmd)
                    strSQL = " INSERT INTO faGrnItem"
                    strSQL = strSQL & " (GrnItemID, DocumentID, billqty, ChallanQty, PurchaseOrderID, "
                    strSQL += " ProductID, StockDocumentID,SeqNo)"
                    strSQL = strSQL & " VALUES("
                    strSQL = strSQL & " @GrnItemID"
                    strSQL = strSQL & ", @DocumentID"
                    strSQL = strSQL & ", @BillQty"
                    strSQL = strSQL & ", @ChallanQty"
                    strSQL = strSQL & ", @PurchaseOrderID"
                    strSQL = strSQL & ", @ProductID"

                    ' A line without a GRN inserts a literal Null and drops the GRN part of the
                    ' charge filter. strFilter is reset for every row because it is appended to
                    ' below.
                    If IsDBNull(.Item("StockDocumentID")) Then
                        strSQL = strSQL & ", Null"
                        strFilter = ""
                    Else
                        strSQL = strSQL & ", @StockDocumentID"
                        strFilter = " and StockDocumentID = '" & .Item("StockDocumentID") & "'"


                    End If
                    ' SeqNo is the 1-based position in GrnItem, written directly into the SQL
                    ' text.
                    strSQL = strSQL & ", " & CStr(intRowCount + 1) & ""
                    strSQL = strSQL & ")"

                    sqlCmd.CommandText = strSQL
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("@GrnItemID", strGrnItemID.ToString)
                    sqlCmd.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
                    sqlCmd.Parameters.AddWithValue("@BillQty", .Item("billqty"))
                    sqlCmd.Parameters.AddWithValue("@ChallanQty", .Item("ChallanQty"))
                    sqlCmd.Parameters.AddWithValue("@PurchaseOrderID", .Item("PurchaseOrderID").ToString)
                    sqlCmd.Parameters.AddWithValue("@ProductID", .Item("ProductID").ToString)
                    If Not IsDBNull(.Item("StockDocumentID")) Then
                        sqlCmd.Parameters.AddWithValue("@StockDocumentID", .Item("StockDocumentID").ToString)
                    End If
                    dsFaCommon.checkConnectionInTransaction(sqlCmd)
                    sqlCmd.ExecuteNonQuery()
                    sqlCmd.Parameters.Clear()
                    ' Charges belong to this line by PO and product, plus GRN when present.
                    ' Example: PO p1, product x and GRN g give "PurchaseOrderID = 'p1' and
                    ' ProductID = 'x' and StockDocumentID = 'g'".
                    strFilter = "PurchaseOrderID = '" & .Item("PurchaseOrderID") & "' and ProductID = '" & .Item("ProductID") & "'" & strFilter
                    dstFlx.Tables("ItemCharge").DefaultView.RowFilter = strFilter
                    ' ToTable copies only the filtered rows, so InsertfaGrnItemCharge sees this
                    ' line's charges alone. It must run after the faGrnItem insert above, because
                    ' its RateFile query joins on that row.
                    dblTaxableAmt = Me.InsertfaGrnItemCharge(dstFlx.Tables("ItemCharge").DefaultView.ToTable, strGrnItemID.ToString, sqlCmd)

                    If IsDBNull(.Item("StockDocumentID")) Then

                        ' isnull treats a missing BillQty as 0, so billing 5 against an empty
                        ' quantity stores 5. Repeated bookings keep adding to it.
                        strSQL = " Update PurchaseOrderProduct SET BillQty = isnull(BillQty, 0) + @BillQty"
                        strSQL = strSQL & " WHERE PurchaseOrderID = @PurchaseOrderID and ProductID = @ProductID"

                        dsFaCommon.checkConnectionInTransaction(sqlCmd)
                        sqlCmd.CommandText = strSQL
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@BillQty", .Item("billqty"))
                        sqlCmd.Parameters.AddWithValue("@PurchaseOrderID", .Item("PurchaseOrderID").ToString)
                        sqlCmd.Parameters.AddWithValue("@ProductID", .Item("ProductID").ToString)
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Parameters.Clear()
                    Else

                        ' For a non-import doc type, the GRN is only marked Bill Passed. Otherwise
                        ' actualsposted is set once no unposted srno 0 RateFile row remains on a
                        ' Basis 'A' charge of this GRN, and a doc type missing from fadoctypemstr
                        ' also takes this branch. It runs after InsertfaGrnItemCharge has flagged
                        ' this booking's matching RateFile rows as posted, so they no longer block
                        ' the flag. cmdViewGrn_Click lists only GRNs whose ActualsPosted is still
                        ' 0.
                        strSQL = " if exists(select * from fadoctypemstr where doctype = @DocType and isimport=0)"
                        strSQL = strSQL & " update GRNData set  Status='Bill Passed' where documentid = @StockDocumentID"
                        strSQL = strSQL + " Else "

                        strSQL = strSQL + " if not exists (select RateFile.isposted"
                        strSQL = strSQL + " FROM RateFile INNER JOIN"
                        strSQL = strSQL + " PurchaseCharge ON RateFile.PurchaseChargeID = PurchaseCharge.PurchaseChargeID"
                        strSQL = strSQL & " WHERE (RateFile.documentid = @StockDocumentID) "
                        strSQL = strSQL + " AND (RateFile.srno = 0) AND (PurchaseCharge.Basis = 'A') "
                        strSQL = strSQL + " AND (RateFile.isposted = 0))"
                        strSQL = strSQL & " update grndata set actualsposted=1 where DocumentID = @StockDocumentID"


                        dsFaCommon.checkConnectionInTransaction(sqlCmd)
                        sqlCmd.CommandText = strSQL
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@DocType", If(strDocType, ""))
                        sqlCmd.Parameters.AddWithValue("@StockDocumentID", .Item("StockDocumentID").ToString)
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Parameters.Clear()

                        ' Runs for every GRN line whatever the branch above chose, so import
                        ' bookings also end with status Bill Passed.
                        strSQL = " update GRNData set Status='Bill Passed' where documentid = @StockDocumentID"
                        dsFaCommon.checkConnectionInTransaction(sqlCmd)
                        sqlCmd.CommandText = strSQL
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@StockDocumentID", .Item("StockDocumentID").ToString)
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Parameters.Clear()
                    End If


                End With
            Next
        Catch Ex As Exception
            objException = Ex
        End Try



        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & Chr(13) & Chr(10) & "dsFaCommon:" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Sub

    ''' <summary>
    ''' Writes the non-zero charges of one item line as faGrnItemCharge rows and returns their
    ''' signed sum: DebitCredit "D" adds and anything else subtracts, so D 500 and C 50 give 450.
    ''' For each written charge it copies the GRN's pending RateFile rows for that charge into new
    ''' srno 1 rows priced per unit of billed quantity. It then marks the original rows as posted.
    ''' </summary>
    Private Function InsertfaGrnItemCharge(ByVal dtGrnItemCharge As DataTable, ByVal strGrnItemID As String, ByVal sqlCmd As SqlClient.SqlCommand) As Double


        Dim objException As Exception = Nothing
        Dim strSQL As String
        Dim intRowCount As Integer
        Dim intRow As Integer
        Dim strFilter As String
        Dim dblValue As Double
        Try
            strFilter = ""


            For intRowCount = 0 To dtGrnItemCharge.Rows.Count - 1

                With dtGrnItemCharge.Rows(intRowCount)

                    ' Zero bill amounts write nothing. SeqNo keeps the row's position, so charges
                    ' at positions 1 and 3 get SeqNo 1 and 3.
                    If .Item("billamt") <> 0 Then
                        strSQL = " INSERT INTO faGrnItemCharge"
                        strSQL = strSQL & " (GrnItemChargeID, GrnItemID, PurchaseChargeID, billamt,SeqNo,amendPoID)"
                        strSQL = strSQL & " VALUES("
                        strSQL = strSQL & " newid()"
                        strSQL = strSQL & ", @GrnItemID"
                        strSQL = strSQL & ", @PurchaseChargeID"
                        strSQL = strSQL & ", @BillAmt"
                        strSQL = strSQL & ", " & CStr(intRowCount + 1) & ""
                        strSQL = strSQL & ", @AmendPoID"
                        strSQL = strSQL & ")"

                        If .Item("DebitCredit") = "D" Then
                            dblValue = dblValue + .Item("billamt")
                        Else
                            dblValue = dblValue - .Item("billamt")
                        End If

                        dsFaCommon.checkConnectionInTransaction(sqlCmd)
                        sqlCmd.CommandText = strSQL
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@GrnItemID", If(strGrnItemID, ""))
                        sqlCmd.Parameters.AddWithValue("@PurchaseChargeID", .Item("PurchaseChargeID").ToString)
                        sqlCmd.Parameters.AddWithValue("@BillAmt", .Item("billamt"))
                        sqlCmd.Parameters.AddWithValue("@AmendPoID", .Item("amendPoID").ToString)
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Parameters.Clear()

                        'ratefile insertion here


                        strSQL = " insert into RateFile"
                        ' The new RateFile rows copy the GRN's srno 0 unposted rows for this
                        ' product and charge. Each gets CalcChargeRate = bill amount / billqty
                        ' (500 over 50 gives 10), the booking's DocumentID and DocDate, srno 1 and
                        ' isposted 0. The rows are found through the faGrnItem row just inserted
                        ' and the booking's faDocuments row, so both must already exist.
                        strSQL = strSQL & " (RateFileID, ProductArID, PurchaseChargeID, CalcChargeRate, documentid, "
                        strSQL = strSQL & " DocDate, SystemDate, srno, isposted)"
                        strSQL = strSQL & " select"
                        strSQL = strSQL & " newid(), RateFile.ProductArID, RateFile.PurchaseChargeID, "
                        strSQL = strSQL & " @BillAmt/billqty, "
                        strSQL = strSQL & " faGrnItem.documentid, faDocuments.docdate, "
                        strSQL = strSQL & " getdate(), 1, 0"
                        strSQL = strSQL & " FROM Stock INNER JOIN"
                        strSQL = strSQL & " RateFile ON Stock.DocumentID = RateFile.documentid "
                        strSQL = strSQL & " AND Stock.ProductArID = RateFile.ProductArID "
                        strSQL = strSQL & " INNER JOIN faGrnItem ON Stock.DocumentID = faGrnItem.StockDocumentID "
                        strSQL = strSQL & " AND Stock.ProductID = faGrnItem.ProductID"
                        strSQL = strSQL & " INNER JOIN faDocuments ON faDocuments.DocumentID = faGrnItem.DocumentID "
                        strSQL = strSQL & " WHERE faGrnItem.GrnItemID = @GrnItemID "
                        strSQL = strSQL & " and RateFile.PurchaseChargeID = @PurchaseChargeID "
                        strSQL = strSQL & " and (RateFile.srno = 0) AND (RateFile.isposted = 0)"

                        dsFaCommon.checkConnectionInTransaction(sqlCmd)
                        sqlCmd.CommandText = strSQL
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@BillAmt", .Item("billamt"))
                        sqlCmd.Parameters.AddWithValue("@GrnItemID", If(strGrnItemID, ""))
                        sqlCmd.Parameters.AddWithValue("@PurchaseChargeID", .Item("PurchaseChargeID").ToString)

                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Parameters.Clear()

                        ' The originals are flagged only after being copied. Both statements
                        ' select srno 0 rows with isposted 0, so reversing their order would leave
                        ' nothing to copy.
                        strSQL = " update RateFile set isposted = 1"
                        strSQL = strSQL & " FROM Stock INNER JOIN"
                        strSQL = strSQL & " RateFile ON Stock.DocumentID = RateFile.documentid "
                        strSQL = strSQL & " AND Stock.ProductArID = RateFile.ProductArID "
                        strSQL = strSQL & " INNER JOIN faGrnItem ON Stock.DocumentID = faGrnItem.StockDocumentID "
                        strSQL = strSQL & " AND Stock.ProductID = faGrnItem.ProductID"
                        strSQL = strSQL & " WHERE faGrnItem.GrnItemID = @GrnItemID "
                        strSQL = strSQL & " and RateFile.PurchaseChargeID = @PurchaseChargeID "
                        strSQL = strSQL & " and (RateFile.srno = 0) AND (RateFile.isposted = 0)"

                        dsFaCommon.checkConnectionInTransaction(sqlCmd)
                        sqlCmd.CommandText = strSQL
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@GrnItemID", If(strGrnItemID, ""))
                        sqlCmd.Parameters.AddWithValue("@PurchaseChargeID", .Item("PurchaseChargeID").ToString)

                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Parameters.Clear()


                    End If

                End With
            Next
            InsertfaGrnItemCharge = dblValue
        Catch Ex As Exception
            objException = Ex
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & Chr(13) & Chr(10) & "dsFaCommon:" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function


    ''' <summary>
    ''' Loads the booking screen's lookup tables into one DataSet: DocType, Parameter, Rate,
    ''' TaxForm, Suppliers and DocStatus. One command and one adapter serve every query. Parameters
    ''' are added without being cleared, so later queries carry earlier parameters they do not
    ''' reference.
    ''' </summary>
    Public Function FrmPurchaseBooking_Load(ByVal strTaxFormCatagory As String, ByVal strLocationID As String, _
    ByVal strDocType As String) As DataSet


        Dim objException As Exception = Nothing
        Dim strSQL As String

        Dim cn As SqlClient.SqlConnection
        Dim da As DataBaseAccessSystem
        Dim adp As SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand
        Dim ds As DataSet
        cn = Nothing
        da = New DataBaseAccessSystem()
        cn = da.dbConnection()
        adp = New SqlClient.SqlDataAdapter
        cmd = New SqlClient.SqlCommand
        ds = New DataSet
        Try


            strSQL = "Select * From FADocTypeMstr  where doctype = @DocType Order By DocType"
            cmd.Parameters.AddWithValue("@DocType", If(strDocType, ""))
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
            End With
            If Not IsNothing(cmd.Connection) Then
                adp.SelectCommand = cmd
                adp.Fill(ds, "DocType")
            End If

            ' These are the four switches the screen uses, including
            ' AutoCalculateDueDateInPurchaseBooking, which CmdSave_Click also reads when saving.
            strSQL = "Select ParamName,ParamValue From ComParameter Where ParamName in('GRNDelinking','APEdit','AutoCalculateDueDateInPurchaseBooking','AutoDisplayBillQtyInBillBooking')"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            If Not IsNothing(cmd.Connection) Then
                adp.SelectCommand = cmd
                adp.Fill(ds, "Parameter")
            End If


            ' Selects tax charges whose TaxCatg equals StrBasic. IDs are cast to varchar(50) so
            ' they come back as text.
            strSQL = " SELECT DISTINCT Cast(PurchaseChargeID as Varchar(50)) as PurchaseChargeID, Code, Name, TaxValue, TaxCatg From PurchaseCharge"
            strSQL = strSQL & " WHERE (PurchaseCharge.ISTax = '1') " _
            & " AND (PurchaseCharge.TaxCatg ='" & StrBasic & "' )"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            If Not IsNothing(cmd.Connection) Then
                adp.SelectCommand = cmd
                adp.Fill(ds, "Rate")
            End If

            'For Filling Tax form (basic tax,adt,cess etc)
            Dim strTAX As String = "SELECT cast(CodeID as varchar(50)) as CodeId,Name FROM Code"
            strTAX = strTAX & " WHERE CodeTypeID=@TaxFormCatagory"
            strTAX = strTAX & " ORDER BY NAME"
            cmd.Parameters.AddWithValue("@TaxFormCatagory", If(strTaxFormCatagory, ""))

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strTAX
            End With
            If Not IsNothing(cmd.Connection) Then
                adp.SelectCommand = cmd
                adp.Fill(ds, "TaxForm")
            End If

            'for filling supplier in the pb header details (first tab in pb form)
            strSQL = "SELECT cast(comSuppMstr.SupplierID as varchar(50))as SupplierID, comSuppMstr.SupplierCode, "
            strSQL = strSQL & " comSuppMstr.SupplierName,'N' as YN"
            strSQL = strSQL & " FROM comSuppMstr INNER JOIN"
            strSQL = strSQL & " comSuppLocDtl ON comSuppMstr.SupplierID = comSuppLocDtl.SupplierID"
            strSQL = strSQL & " WHERE" _
            & "(comSuppLocDtl.LocationID = @LocationID) Order By SupplierName"
            cmd.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
            End With
            If Not IsNothing(cmd.Connection) Then
                adp.SelectCommand = cmd
                adp.Fill(ds, "Suppliers")
            End If

            'for filling status
            strSQL = " SELECT faStatus.Status, faStatus.StatusName, faStatus.StatusLevel"
            strSQL = strSQL & " FROM faStatus INNER JOIN"
            strSQL = strSQL & " faDocTypeStatusMapping ON faStatus.Status = faDocTypeStatusMapping.Status"
            ' Statuses mapped to this doc type, in StatusLevel order.
            strSQL = strSQL & " where doctype ='" & ModuleCommon.ReplaceQuote(strDocType, False) & "'"
            strSQL = strSQL & " ORDER BY faStatus.StatusLevel"

            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            adp.SelectCommand = cmd
            adp.Fill(ds, "DocStatus")
            ' The DataSet is still returned even though ds is set to Nothing below, because that
            ' assignment only clears the local reference.
            FrmPurchaseBooking_Load = ds
        Catch Ex As Exception
            objException = Ex
        End Try


        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing

        da = Nothing
        adp = Nothing
        cmd = Nothing
        ds = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    Public Function cmdViewItems_click(ByVal strDocType As String, ByVal strDocIDs As String, ByVal blnImport As Boolean) As DataSet
        Dim objException As Exception = Nothing

        Dim cn As SqlClient.SqlConnection
        Dim da As DataBaseAccessSystem
        Dim adp As SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand
        Dim ds As DataSet
        cn = Nothing
        da = New DataBaseAccessSystem()
        cn = da.dbConnection()
        adp = New SqlClient.SqlDataAdapter
        cmd = New SqlClient.SqlCommand
        ds = New DataSet
        Try
            With cmd

                .Connection = cn
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                .Parameters.Add(New SqlClient.SqlParameter("@DocIDs", strDocIDs))

                If strDocType.ToString.Contains("PBPO") Then
                    .CommandText = "spFaGetPurchaseBookingPoItem"
                Else
                    .CommandText = "spFaGetPurchaseBookingGrnItem"
                End If

            End With
            adp.SelectCommand = cmd
            adp.Fill(ds, "Item")

            If strDocType.ToString.Contains("PBPO") Then
                cmd.Parameters.Add(New SqlClient.SqlParameter("@import", IIf(blnImport, 1, 0)))
                cmd.CommandText = "spFaGetPurchaseBookingPoBillElem"
            Else
                cmd.Parameters.Add(New SqlClient.SqlParameter("@import", IIf(blnImport, 1, 0)))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Provision", 0))
                cmd.CommandText = "spFaGetPurchaseBookingGrnBillElem"
            End If
            adp.SelectCommand = cmd
            adp.Fill(ds, "ItemCharge")

            cmdViewItems_click = ds


        Catch Ex As Exception
            objException = Ex
        End Try

        If cn.State = ConnectionState.Open Then cn.Close()

        cn = Nothing

        da = Nothing
        ds = Nothing
        adp = Nothing
        cmd = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

    ''' <summary>
    ''' Lists GRNs or POs for a supplier at a location into table GrnPo. A doc type containing PBPO
    ''' selects the PO procedure and anything else selects the GRN one, with blnImport sent as 1 or
    ''' 0.
    ''' </summary>
    Public Function cmdView_click(ByVal strSupplierID As String, ByVal strLocationID As String, ByVal StrDocTYpe As String, ByVal blnImport As Boolean) As DataSet


        Dim objException As Exception = Nothing

        Dim cn As SqlClient.SqlConnection
        Dim da As DataBaseAccessSystem
        Dim adp As SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand
        Dim ds As DataSet
        cn = Nothing
        da = New DataBaseAccessSystem()
        cn = da.dbConnection()
        adp = New SqlClient.SqlDataAdapter
        cmd = New SqlClient.SqlCommand
        ds = New DataSet

        Try
            With cmd
                .Connection = cn
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlClient.SqlParameter("@LocationID", strLocationID))
                .Parameters.Add(New SqlClient.SqlParameter("@SupplierID", strSupplierID))
                .Parameters.Add(New SqlClient.SqlParameter("@Import", IIf(blnImport, 1, 0)))

                If StrDocTYpe.ToString.Contains("PBPO") Then
                    .CommandText = "spFaGetPurchaseBookingPo"
                Else
                    .CommandText = "spFaGetPurchaseBookingGrn"
                End If
            End With

            adp.SelectCommand = cmd
            adp.Fill(ds, "GrnPo")


            cmdView_click = ds


        Catch Ex As Exception
            objException = Ex
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing

        da = Nothing
        ds = Nothing
        adp = Nothing
        cmd = Nothing


        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function


    ''' <summary>
    ''' Searches saved bookings using the criteria in row 0 of dsHdr's first table and returns them
    ''' in table Documents. DocNo, RefNo, RefNo1 and EntryNo match by prefix, so an empty value
    ''' matches anything. Location, company, doc type and status use LIKE without an added %, so
    ''' they match exactly unless the value itself holds wildcards. DISTINCT removes the duplicate
    ''' rows the faGrnItem join produces, one per item line.
    ''' </summary>
    Public Function cmdFind_Click(ByVal dsHdr As DataSet, ByVal strCompanyID As String, ByVal strLocationId As String, ByVal strDocType As String) As DataSet


        Dim strSQL As String

        Dim objException As Exception = Nothing
        Dim cn As SqlClient.SqlConnection
        Dim da As DataBaseAccessSystem
        Dim adp As SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand
        Dim ds As DataSet
        cn = Nothing
        da = New DataBaseAccessSystem()
        cn = da.dbConnection()
        adp = New SqlClient.SqlDataAdapter
        cmd = New SqlClient.SqlCommand
        ds = New DataSet

        Try
            With dsHdr.Tables(0).Rows(0)

                strSQL = " SELECT distinct D.DocumentID, D.DocNo, D.DocDate, D.RefNo, D.RefDate, D.DueDate, "
                strSQL = strSQL & " D.Narration, D.RefNo1 as BillRefNo, D.RefDate1 as BillRefDate, D.EntryNo, D.EntryDate "
                strSQL = strSQL & ", comSuppMstr.SupplierName, s.StatusName,comUserMstr.FullName, SystemDate,ApprovedBy.FullName as ApprovedByName,D.ApprovedDate "
                strSQL = strSQL & " FROM faDocuments D "
                strSQL = strSQL + " inner Join faDocTypeStatusMapping  "
                strSQL = strSQL + " on D.DocType = faDocTypeStatusMapping.DocTYpe and D.Status = faDocTypeStatusMapping.Status "
                strSQL = strSQL + " inner Join faStatus  S"
                strSQL = strSQL + " on S.Status = faDocTypeStatusMapping.Status  "
                ' The supplier is reached through GRNData for doc types containing PBGR and
                ' through PurchaseOrder otherwise. The SupplierID filter below follows the same
                ' choice.
                If strDocType.ToString.Contains("PBGR") Then
                    strSQL = strSQL & " INNER Join "
                    strSQL = strSQL & " faGrnItem ON D.DocumentID = faGrnItem.DocumentID INNER JOIN "
                    strSQL = strSQL & " GRNData ON faGrnItem.StockDocumentID = GRNData.DocumentID "
                    strSQL = strSQL & " INNER Join "
                    strSQL = strSQL & " comSuppMstr ON GRNData.AccountID = comSuppMstr.SupplierID "
                Else
                    strSQL = strSQL & " INNER Join "
                    strSQL = strSQL & " faGrnItem ON D.DocumentID = faGrnItem.DocumentID INNER JOIN "
                    strSQL = strSQL & " PurchaseOrder ON faGrnItem.PurchaseOrderID = PurchaseOrder.PurchaseOrderID "
                    strSQL = strSQL & " INNER Join "
                    strSQL = strSQL & " comSuppMstr ON PurchaseOrder.AccountID = comSuppMstr.SupplierID "
                End If
                strSQL = strSQL & " left join comUserMstr on comUserMstr.UserID =D.UserID"
                strSQL = strSQL & " left join comUserMstr as ApprovedBy on ApprovedBy.UserID =D.Approvedby"
                strSQL = strSQL & " WHERE (D.LocationID LIKE @LocationID)AND "
                cmd.Parameters.AddWithValue("@LocationID", If(strLocationId, ""))
                strSQL = strSQL & " (D.CompanyID LIKE @CompanyID)  AND "
                cmd.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                strSQL = strSQL & " (D.DocType Like @DocType) AND  "
                cmd.Parameters.AddWithValue("@DocType", strDocType)
                strSQL = strSQL & " (isnull(D.DocNo,'') like @DocNo + '%') AND "
                cmd.Parameters.AddWithValue("@DocNo", .Item("DocNo").ToString)
                strSQL = strSQL & " (isnull(D.RefNo,'') Like @RefNo + '%') AND "
                cmd.Parameters.AddWithValue("@RefNo", .Item("RefNo").ToString)
                strSQL = strSQL & " (isnull(D.RefNo1,'') Like @RefNo1 + '%') AND "
                cmd.Parameters.AddWithValue("@RefNo1", .Item("RefNo1").ToString)
                strSQL = strSQL & " (isnull(D.EntryNo,'') Like @EntryNo + '%')  And "
                cmd.Parameters.AddWithValue("@EntryNo", .Item("EntryNo").ToString)
                If Not IsDBNull(.Item("EntryDate")) Then
                    ' Dates are written into the SQL as MM/dd/yyyy literals and compared with =,
                    ' so a stored value that has a time part does not match.
                    strSQL = strSQL & " (D.EntryDate = '" & CDate(.Item("EntryDate")).ToString("MM/dd/yyyy") & "') AND "
                End If
                If Not IsDBNull(.Item("DocDate")) Then
                    strSQL = strSQL & " (D.DocDate = '" & CDate(.Item("DocDate")).ToString("MM/dd/yyyy") & "') AND  "
                End If

                If Not IsDBNull(.Item("RefDate")) Then
                    strSQL = strSQL & " (D.RefDate = '" & CDate(.Item("RefDate")).ToString("MM/dd/yyyy") & "') AND  "
                End If
                If Not IsDBNull(.Item("DueDate")) Then
                    strSQL = strSQL & " (D.DueDate = '" & CDate(.Item("DueDate")).ToString("MM/dd/yyyy") & "') AND  "
                End If
                If Not IsDBNull(.Item("RefDate1")) Then
                    strSQL = strSQL & " (D.RefDate1 = '" & CDate(.Item("RefDate1")).ToString("MM/dd/yyyy") & "') AND  "
                End If
                ' Unlike the other text fields, Narration is not wrapped in isnull. Documents with
                ' a NULL narration therefore never match, even for an empty search value.
                strSQL = strSQL & " (D.Narration Like @Narration + '%') "
                cmd.Parameters.AddWithValue("@Narration", .Item("Narration").ToString)
                If Not IsDBNull(.Item("SupplierID")) Then
                    If strDocType.ToString.Contains("PBGR") Then
                        strSQL = strSQL & " AND (GRNData.AccountID LIKE @SupplierID)"
                    Else
                        strSQL = strSQL & " AND (PurchaseOrder.AccountID LIKE @SupplierID)"
                    End If
                    cmd.Parameters.AddWithValue("@SupplierID", .Item("SupplierID").ToString)
                End If
                strSQL = strSQL & " AND (D.Status LIKE @Status)"
                cmd.Parameters.AddWithValue("@Status", .Item("Status").ToString)


                With cmd

                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = cn
                End With

                If Not IsNothing(cmd.Connection) Then
                    adp.SelectCommand = cmd
                    adp.Fill(ds, "Documents")
                End If

                cmdFind_Click = ds

            End With

        Catch Ex As Exception
            objException = Ex
        End Try


        ds = Nothing
        adp = Nothing
        cmd = Nothing

        If cn.State = ConnectionState.Open Then cn.Close()

        cn = Nothing

        da = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    Public Function FlxList_DblClick(ByVal strDocID As String, ByVal strDocType As String, _
    ByVal strLoginLocationID As String, ByVal blnIsLoginLocDocLocSame As Boolean) As DataSet

        Dim strSQL As String
        Dim objException As Exception = Nothing

        Dim cn As SqlClient.SqlConnection
        Dim da As DataBaseAccessSystem
        Dim adp As SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand
        Dim ds As DataSet
        cn = Nothing
        da = New DataBaseAccessSystem()
        cn = da.dbConnection()
        adp = New SqlClient.SqlDataAdapter
        cmd = New SqlClient.SqlCommand
        ds = New DataSet

        Try

            With cmd

                .CommandType = CommandType.StoredProcedure
                .Connection = cn

                .Parameters.Add(New SqlClient.SqlParameter("@DocumentID", strDocID))
            End With

            If strDocType.ToString.Contains("PBGR") Then
                cmd.CommandText = "spFaFindPurchaseBookingGrn"
            Else
                cmd.CommandText = "spFaFindPurchaseBookingPo"
            End If

            adp.SelectCommand = cmd
            adp.Fill(ds, "GrnPo")
            If strDocType.ToString.Contains("PBGR") Then
                cmd.CommandText = "spFaFindPurchaseBookingGrnItem"
            Else
                cmd.CommandText = "spFaFindPurchaseBookingPoItem"
            End If
            adp.SelectCommand = cmd
            adp.Fill(ds, "Item")

            If strDocType.ToString.Contains("PBGR") Then
                cmd.CommandText = "spFaFindPurchaseBookingGrnItemCharge"
            Else
                cmd.CommandText = "spFaFindPurchaseBookingPoItemCharge"
            End If

            adp.SelectCommand = cmd
            adp.Fill(ds, "ItemCharge")

            ds.Tables.Add(dsFaCommon.GetGLDataTable(strDocID, strLoginLocationID, blnIsLoginLocDocLocSame))
            ds.Tables.Add(dsFaCommon.GetTaxDataTable(strDocID))

            FlxList_DblClick = ds

        Catch Ex As Exception
            objException = Ex
        End Try

        ds = Nothing
        adp = Nothing
        cmd = Nothing

        If cn.State = ConnectionState.Open Then cn.Close()

        cn = Nothing

        da = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing


    End Function

    ''' <summary>
    ''' Returns the bill date plus the supplier's CreditP days, converted to text with CStr. ISNULL
    ''' turns a missing CreditP into 0. An unknown supplier makes ExecuteScalar return Nothing,
    ''' which CInt turns into 0, so the bill date itself comes back. Example: 10 Jan with 30 days
    ''' gives 9 Feb.
    ''' </summary>
    Public Function GetCreditP(ByVal dtBillDate As Date, ByVal strSupplierID As String, ByVal dtDueDate As Date) As String

        Dim strSQL As String

        Dim objException As Exception = Nothing
        Dim CreditP As Integer
        Dim dtDate As String

        Dim cn As SqlClient.SqlConnection
        Dim da As DataBaseAccessSystem
        Dim cmd As SqlClient.SqlCommand
        cn = Nothing
        da = New DataBaseAccessSystem()
        cn = da.dbConnection()
        cmd = New SqlClient.SqlCommand

        Try
            strSQL = "SELECT ISNULL(CreditP, 0) as CreditP From comSuppMstr WHERE (SupplierID = @SupplierID)"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
                .Parameters.AddWithValue("@SupplierID", If(strSupplierID, ""))
                CreditP = CInt(.ExecuteScalar)
            End With
            dtDate = CStr(DateAdd(DateInterval.Day, CreditP, dtBillDate))
            cmd = Nothing
            GetCreditP = dtDate

        Catch Ex As Exception
            objException = Ex
        End Try

        cmd = Nothing
        If cn.State = ConnectionState.Open Then cn.Close()

        cn = Nothing

        da = Nothing
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing


    End Function

    ''' <summary>
    ''' Lists into table GrnPo the posted GRNs that have a PO link and ActualsPosted still 0, belong
    ''' to the suppliers in the first table of dstSuppliers, and are dated on or before LoginDt.
    ''' </summary>
    Public Function cmdViewGrn_Click(ByVal dstSuppliers As DataSet, ByVal LoginDt As Date) As DataSet
        Dim objException As Exception = Nothing

        Dim cn As SqlClient.SqlConnection
        Dim da As DataBaseAccessSystem
        Dim adp As SqlClient.SqlDataAdapter
        Dim cmd As SqlClient.SqlCommand
        Dim ds As DataSet
        cn = Nothing
        da = New DataBaseAccessSystem()
        cn = da.dbConnection()
        adp = New SqlClient.SqlDataAdapter
        cmd = New SqlClient.SqlCommand
        ds = New DataSet

        Try
            Dim intRowcount As Integer
            Dim strSupplier As String
            With cmd

                .CommandType = CommandType.Text
                .Connection = cn

                For intRowcount = 0 To dstSuppliers.Tables(0).Rows.Count - 1
                    ' Builds @Supplier0, @Supplier1 and so on, one parameter per row. With no
                    ' rows, strSupplier stays Nothing and is set to NULL below, so nothing matches.
                    strSupplier = strSupplier & "@Supplier" & CStr(intRowcount) & ","
                    .Parameters.AddWithValue("@Supplier" & CStr(intRowcount), dstSuppliers.Tables(0).Rows(intRowcount).Item("SupplierID").ToString)
                Next
                If strSupplier Is Nothing Then strSupplier = "NULL,"
                ' Drops the trailing comma, so "@Supplier0,@Supplier1," becomes
                ' "@Supplier0,@Supplier1", ready to go inside IN ( ).
                strSupplier = strSupplier.Substring(0, strSupplier.Length - 1)
                Dim strSQL As String
                ' DISTINCT collapses the rows produced by the Stock and StockPurchase joins, one
                ' per stock line, into one row per GRN.
                strSQL = " SELECT distinct cast(Document.DocumentID as varchar(50)) AS DocumentID, "
                strSQL = strSQL & " Document.UserDocumentNumber AS DocNo, Document.DocumentDate, "
                strSQL = strSQL & " GRNData.ChallanNumber AS challanno, GRNData.ChallanDate, "
                strSQL = strSQL & " comLocMstr.LocShortName, comLocMstr.LocationID "
                strSQL = strSQL & " FROM Document INNER JOIN "
                strSQL = strSQL & " GRNData ON Document.DocumentID = GRNData.DocumentID INNER JOIN "
                strSQL = strSQL & " Stock ON Document.DocumentID = Stock.DocumentID INNER JOIN "
                strSQL = strSQL & " comLocMstr ON Document.LocationID = comLocMstr.LocationID INNER JOIN "
                strSQL = strSQL & " StockPurchase ON Stock.StockID = StockPurchase.StockID "
                strSQL = strSQL & " WHERE (Document.DocumentType = 'GRN') "
                strSQL = strSQL & " AND (Stock.IsPosted = 1) "
                strSQL = strSQL & " AND (StockPurchase.PurchaseOrderID IS NOT NULL) "
                ' A GRN drops out of this list once UpdatefaGrnItem sets its actualsposted to 1.
                strSQL = strSQL & " AND GRNData.ActualsPosted=0"
                strSQL = strSQL & " AND (GRNData.AccountID  in (" & strSupplier & ")) And (Document.DocumentDate<=@LoginDt) "
                .Parameters.AddWithValue("@LoginDt", LoginDt)

                .CommandText = strSQL
            End With
            adp.SelectCommand = cmd
            adp.Fill(ds, "GrnPo")


            cmdViewGrn_Click = ds


        Catch Ex As Exception
            objException = Ex
        End Try

        ds = Nothing
        adp = Nothing
        cmd = Nothing


        If cn.State = ConnectionState.Open Then cn.Close()

        cn = Nothing


        da = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & Chr(13) & Chr(10) & Me.GetType.Name & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
End Class
