Imports System.Data.SqlClient
Module dsFaCommon
    ''' <summary>
    ''' Runs a configurable stored procedure that returns outstanding customer or supplier items and
    ''' hands the rows back in a DataSet table named "ARAP". It uses its own connection from
    ''' DataBaseAccessSystem and no transaction, so it can be called before a save starts. The five
    ''' string arguments go to the procedure unchanged as its parameters.
    ''' </summary>
    Friend Function GetOutCustSuppDetails(ByVal strPartyID As String, ByVal strLocationID As String, ByVal strGeneralLedgerID As String, ByVal strIsMatching As String, ByVal strMainAccountID As String) As DataSet
        Dim sqlcmd As SqlCommand
        Dim ObjDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = ObjDataAccess.dbConnection
        Dim sqlAdapt As New SqlDataAdapter
        Dim objDs As New DataSet
        sqlcmd = New SqlCommand
        ' Catch assigns the failure to this local instead of a new variable, so the Finally block
        ' can test it and rethrow after the connection has been closed.
        Dim objEx As Exception = Nothing 'Normally this one should be nothing

        Dim strspforOutsatnding As String
        Try


            sqlcmd.CommandType = CommandType.Text
            ' The procedure name comes from the Comparameter row gstrSpforOutstanding, so which
            ' procedure runs is set in data rather than in code. If no such row exists,
            ' ExecuteScalar yields Nothing, CommandText becomes Nothing, and the Fill below fails,
            ' which reaches the caller as an ApplicationException.
            sqlcmd.CommandText = "SELECT ParamValue From Comparameter where ParamName='gstrSpforOutstanding'"
            sqlcmd.Connection = sqlConn
            strspforOutsatnding = CType(sqlcmd.ExecuteScalar(), String)

            ' The same command object is reused after the scalar lookup. It is switched to
            ' StoredProcedure here, and because it was created fresh in this method, its parameter
            ' collection holds only the five parameters added below.
            With sqlcmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = strspforOutsatnding
                .Connection = sqlConn
                .Parameters.Add(New SqlParameter("@PartyID", strPartyID))
                .Parameters.Add(New SqlParameter("@LocationID", strLocationID))
                .Parameters.Add(New SqlParameter("@RefGeneralLedgerID", strGeneralLedgerID))
                .Parameters.Add(New SqlParameter("@IsMatching", strIsMatching))
                .Parameters.Add(New SqlParameter("@MainAccountID", strMainAccountID))
            End With
            If Not IsNothing(sqlcmd.Connection) Then
                sqlAdapt.SelectCommand = sqlcmd
                ' The table name "ARAP" is the same name that InsertGLDetails filters when it
                ' posts adjustments against open items. A DataSet built here can therefore feed
                ' that method once it is placed into the save DataSet.
                sqlAdapt.Fill(objDs, "ARAP")
            End If

            ' The return variable takes the reference first. Setting objDs to Nothing on the next
            ' lines only drops the local variable, so the DataSet returned to the caller stays
            ' filled.
            GetOutCustSuppDetails = objDs

            objDs = Nothing
            sqlcmd = Nothing
            sqlAdapt = Nothing
        Catch objEx
            ' On failure the return value stays Nothing, but the Finally block then throws. A
            ' caller therefore gets an exception, never a Nothing result.
            objDs = Nothing
            sqlcmd = Nothing
            sqlAdapt = Nothing
        Finally

            ' The connection is closed only if it is open, and this runs on both the success path
            ' and the failure path.
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
            sqlConn = Nothing
            ObjDataAccess = Nothing
            If Not (objEx Is Nothing) Then
                ' The rethrown ApplicationException carries the original message, the module name
                ' and the name of the method that failed (TargetSite). The original exception is
                ' not attached as an inner exception, so its type and stack trace do not reach the
                ' caller. Most methods in this module end with this same catch-then-rethrow
                ' pattern.
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the matching links after a reversal. It first removes every link in which the
    ''' original document appears on either side. It then pairs each SUPP/CUST ledger line of the
    ''' reversal with the original's line for the same account, once in each direction. It runs on
    ''' the caller's command and transaction, and it needs the reversal's faGeneralLedger rows to
    ''' exist already.
    ''' </summary>
    Private Sub ReverseMatchingRef(ByVal strReverseDocID As String, ByVal strOriginalDocID As String, ByVal sqlcmd As SqlCommand, ByVal dtLoginDate As Date)
        Dim objEx As Exception = Nothing
        Dim strSQL As String

        Try
            ' The command is shared by every helper inside one transaction. Clearing it here
            ' removes parameter names left over from the previous statement before the two
            ' document IDs are added again.
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@ReverseDocID", strReverseDocID)
            AddCommandParameter(sqlcmd, "@OriginalDocID", strOriginalDocID)

            ' strSQL starts as Nothing, and VB concatenation treats Nothing as an empty string, so
            ' this first append yields the statement text. The delete drops links in both
            ' directions: where the original is the document and where it is the reference.
            strSQL = strSQL & " Delete from faMatchingReference "
            strSQL = strSQL & " Where (DocumentID = @OriginalDocID "
            strSQL = strSQL & " or RefDocumentID = @OriginalDocID) "

            checkConnectionInTransaction(sqlcmd)

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()


            ' This first insert takes the reversal's party lines as PK and the original's as
            ' REFPK. AdjustedDr is filled from PK.Credit and AdjustedCr from PK.Debit. For
            ' example, a reversal SUPP line with Debit 1000 and Credit 0 gives AdjustedDr 0 and
            ' AdjustedCr 1000 against the original.
            strSQL = "  insert into faMatchingReference"
            strSQL = strSQL & "  (MatchingReferenceID,  GeneralLedgerID, DocumentID, RefGeneralLedgerID, RefDocumentID,"
            strSQL = strSQL & "  AdjustedDr, AdjustedCr, LoginDate)"
            strSQL = strSQL & "  Select newid(),PK.GeneralLedgerID, PK.DocumentID, REFPK.GeneralLedgerID, REFPK.DocumentID,"
            strSQL = strSQL & "  Pk.Credit, PK.Debit, '" & dtLoginDate.ToString("MM/dd/yyyy") & "'"
            strSQL = strSQL & "  from (select * from fageneralLedger where DocumentID = @ReverseDocID"
            ' Without wildcards, LIKE compares the text as a plain match here. Only SUPP and CUST
            ' lines are paired in this method; EMPL lines get no links.
            strSQL = strSQL & "  and (AccountType like 'SUPP' or accountType like 'CUST'))PK"
            strSQL = strSQL & "  inner  Join"
            strSQL = strSQL & "  (select * from fageneralLedger where DocumentID = @OriginalDocID"
            strSQL = strSQL & "  and (AccountType like 'SUPP' or accountType like 'CUST'))REFPK"
            ' Lines pair when their AccountID is the same and their main account is the same. A
            ' NULL main account falls back to the line's own AccountID, so two lines with no main
            ' account still pair.
            strSQL = strSQL & "  on PK.AccountID = REFPK.AccountID and IsNULL(pk.mainAccountID,pk.AccountID)=isNULL(REFPK.mainAccountID,REFPK.AccountID)  "
            checkConnectionInTransaction(sqlcmd)

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()

            ' This second insert mirrors the first with the roles swapped: the original is PK and
            ' the reversal is REFPK. An original SUPP line with Credit 1000 gets AdjustedDr 1000
            ' and AdjustedCr 0, so the two documents offset each other in full.
            strSQL = "  insert into faMatchingReference"
            strSQL = strSQL & "  (MatchingReferenceID,  GeneralLedgerID, DocumentID, RefGeneralLedgerID, RefDocumentID,"
            strSQL = strSQL & "  AdjustedDr, AdjustedCr, LoginDate)"
            strSQL = strSQL & "  Select newid(), PK.GeneralLedgerID, PK.DocumentID, REFPK.GeneralLedgerID, REFPK.DocumentID,"
            strSQL = strSQL & "  Pk.Credit, PK.Debit,'" & dtLoginDate.ToString("MM/dd/yyyy") & "'"
            strSQL = strSQL & "  from (select * from fageneralLedger where DocumentID = @OriginalDocID"
            strSQL = strSQL & "  and (AccountType like 'SUPP' or accountType like 'CUST'))PK"
            strSQL = strSQL & "  inner  Join"
            strSQL = strSQL & "  (select * from fageneralLedger where DocumentID = @ReverseDocID"
            strSQL = strSQL & "  and (AccountType like 'SUPP' or accountType like 'CUST'))REFPK"
            strSQL = strSQL & "  on PK.AccountID = REFPK.AccountID and IsNULL(pk.mainAccountID,pk.AccountID)=isNULL(REFPK.mainAccountID,REFPK.AccountID)  "


            checkConnectionInTransaction(sqlcmd)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()

        Catch objEx
        Finally
            If objEx IsNot Nothing Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Copies the original document's ledger, analysis, bank, TDS and tax rows to the reversal
    ''' document. Debit and credit are swapped, and TDS amounts are negated. The analysis, bank and
    ''' TDS copies reach the reversal through faDocuments.RevDocID. The original's RevDocID must
    ''' already point at the reversal, and the reversal's ledger lines must be inserted first, which
    ''' is the order ReverseDocument and this method keep.
    ''' </summary>
    Private Sub ReverseGLDetails(ByVal strReverseDocID As String, ByVal strOriginalDocID As String, ByVal sqlcmd As SqlCommand)
        Dim objEx As Exception = Nothing
        Dim sqlAdpt As New SqlDataAdapter
        Dim objDs As New DataSet
        Dim strSQL As String
        Dim intCOunter As Integer

        Try
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@ReverseDocID", strReverseDocID)
            AddCommandParameter(sqlcmd, "@OriginalDocID", strOriginalDocID)

            'New GeneralLedger
            strSQL = " insert into faGeneralLedger "
            strSQL = strSQL & " (GeneralLedgerID, DocumentID, Debit, Credit, "
            strSQL = strSQL & " AccountType, Narration, AccountID, LocationID, isContraEntry, TdsValue, SeqNo,MainAccountID)"
            ' Debit and Credit are listed in swapped order in the select, so each copied line is
            ' the mirror of the original. An original line with Debit 500 and Credit 0 becomes
            ' Debit 0 and Credit 500. Every other column, including SeqNo, is copied as it is.
            strSQL = strSQL & " select newID(),@ReverseDocID,  Credit, Debit, "
            strSQL = strSQL & " AccountType, Narration, AccountID, LocationID, isContraEntry, TdsValue, SeqNo,MainAccountID"
            strSQL = strSQL & " from faGeneralLedger "
            strSQL = strSQL & " where DocumentID = @OriginalDocID"

            checkConnectionInTransaction(sqlcmd)

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()

            ' Analysis rows are copied only for the original's GLDR lines. Each original line is
            ' paired with the reversal line that has the same AccountID and MainAccountID, reached
            ' through Doc.RevDocID. The Amount is copied with its sign unchanged, and each copy
            ' gets a new GLAnalysisID.
            strSQL = " insert into faGLAnalysis "
            strSQL = strSQL & " (GLAnalysisID, GeneralLedgerID, LOBID, CostCenterCode, CostCenterGroupCode, "
            strSQL = strSQL & " CostCenterName, CostCenterGroupName, Amount, SeqNo, GroupLevel1Code, "
            strSQL = strSQL & " GroupLevel2Code, GroupLevel1Name, GroupLevel2Name)"
            strSQL = strSQL & " select NewiD() as GLAnalysisID, RevGL.GeneralLedgerID,"
            strSQL = strSQL & " GlAnal.LOBID, GlAnal.CostCenterCode, GlAnal.CostCenterGroupCode, "
            strSQL = strSQL & " GlAnal.CostCenterName, GlAnal.CostCenterGroupName, "
            strSQL = strSQL & " GlAnal.Amount, GlAnal.SeqNo, GlAnal.GroupLevel1Code, GlAnal.GroupLevel2Code, "
            strSQL = strSQL & " GlAnal.GroupLevel1Name, GlAnal.GroupLevel2Name"
            strSQL = strSQL & " from faDocuments Doc"
            strSQL = strSQL & " inner join faGeneralLedger GL on Doc.DocumentID = GL.DocumentID"
            strSQL = strSQL & " inner join faGlAnalysis GLAnal on GLAnal.generalLedgerID = GL.generalLedgerID "
            strSQL = strSQL & " Inner Join FADOCUMENTS rev  ON Doc.RevDocID = Rev.DocumentID"
            strSQL = strSQL & " Inner Join faGeneralledger RevGL on RevGl.DocumentID = rev.DocumentID "
            strSQL = strSQL & " and RevGl.AccountID = Gl.AccountID"
            ' The same isnull replacement is applied on both sides, so lines whose MainAccountID
            ' is NULL on both documents still join. A plain NULL = NULL comparison in SQL would
            ' not match them.
            strSQL = strSQL & " and isnull(RevGl.MainAccountID,'00000000-0000-0000-0000-000000000000') = isnull(Gl.MainAccountID,'00000000-0000-0000-0000-000000000000')"
            strSQL = strSQL & " where GL.DocumentID = @OriginalDocID"
            strSQL = strSQL & " and RevGl.DocumentID =  @ReverseDocID "
            strSQL = strSQL & " and GL.AccountType='GLDR'"
            checkConnectionInTransaction(sqlcmd)

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()

            ' Bank details are copied with their printed flag. Each copy is attached to the
            ' reversal document and to the reversal ledger line found by the same account pairing
            ' as above.
            strSQL = " insert into FaBankDtls "
            strSQL = strSQL & " (BankDtlsID, DocumentID, GeneralLedgerID, UDF01, UDF02, UDF03, UDF04, UDF05, printed)"
            strSQL = strSQL & " Select NewID() as  BankDtlsID, @ReverseDocID, REVGL.GeneralLedgerID, UDF01, UDF02, UDF03, UDF04, UDF05, printed"
            strSQL = strSQL & " from faDocuments Doc"
            strSQL = strSQL & " inner join faGeneralLedger GL on Doc.DocumentID = GL.DocumentID"
            strSQL = strSQL & " inner join FaBankDtls Bnk on Bnk.generalLedgerID = GL.generalLedgerID "
            strSQL = strSQL & " Inner Join FADOCUMENTS rev  ON Doc.RevDocID = Rev.DocumentID"
            strSQL = strSQL & " Inner Join faGeneralledger RevGL on RevGl.DocumentID = rev.DocumentID "
            strSQL = strSQL & " and RevGl.AccountID = Gl.AccountID"
            strSQL = strSQL & " and isnull(RevGl.MainAccountID,'00000000-0000-0000-0000-000000000000') = isnull(Gl.MainAccountID,'00000000-0000-0000-0000-000000000000')"
            strSQL = strSQL & " where GL.DocumentID = @OriginalDocID"
            strSQL = strSQL & " and RevGl.DocumentID =  @ReverseDocID "
            checkConnectionInTransaction(sqlcmd)

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()

            ' Lists the names of triggers on FaTDSDtls that are currently enabled, using
            ' OBJECTPROPERTY ExecIsTriggerDisabled = 0. Only these triggers are disabled before
            ' the copy and enabled again after it, so a trigger that was already off stays off.
            strSQL = " select Name from sysobjects where xtype='tr' and parent_obj ="
            strSQL = strSQL & " (select id from sysobjects where name ='FaTDSDtls')"
            strSQL = strSQL & " and OBJECTPROPERTY(OBJECT_ID(Name), 'ExecIsTriggerDisabled') =0"
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            sqlAdpt.SelectCommand = sqlcmd
            ' The trigger names are loaded into a DataSet first. The same command can then be
            ' reused for each ALTER statement while the loop reads names from memory.
            sqlAdpt.Fill(objDs)
            For intCOunter = 0 To objDs.Tables(0).Rows.Count - 1
                ' A trigger name cannot be passed as a SQL parameter in ALTER TABLE, so the name
                ' read from sysobjects is appended to the statement text.
                strSQL = "Alter table FaTDSDtls disable trigger " & objDs.Tables(0).Rows(intCOunter).Item("Name")
                checkConnectionInTransaction(sqlcmd)
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.CommandText = strSQL
                sqlcmd.ExecuteNonQuery()
            Next

            ' TDS rows for the reversal are inserted with every amount negated as 0 minus the
            ' value, while the rates are kept. For example, TaxableAmt 10000 and BasicRate 2
            ' become -10000 and 2. This insert runs while the listed triggers are disabled.
            strSQL = " insert into faTDsDtls "
            strSQL = strSQL & " (GeneralLedgerID, TdsID, TaxableAmt, BasicRate, BasicAmt, SurchargeRate, SurchargeAmt, CESSRATE, CESSAMT, SeqNo)"
            strSQL = strSQL & " Select REVGL.GeneralLedgerID, TdsID, 0-TaxableAmt, BasicRate, 0-BasicAmt, SurchargeRate, 0-SurchargeAmt, CESSRATE, 0-CESSAMT, faTdsDtls.SeqNo"
            strSQL = strSQL & " from faDocuments Doc"
            strSQL = strSQL & " inner join faGeneralLedger GL on Doc.DocumentID = GL.DocumentID"
            strSQL = strSQL & " inner join faTDsDtls faTdsDtls on faTdsDtls.generalLedgerID = GL.generalLedgerID "
            strSQL = strSQL & " Inner Join FADOCUMENTS rev  ON Doc.RevDocID = Rev.DocumentID"
            strSQL = strSQL & " Inner Join faGeneralledger RevGL on RevGl.DocumentID = rev.DocumentID "
            strSQL = strSQL & " and RevGl.AccountID = Gl.AccountID"
            strSQL = strSQL & " and isnull(RevGl.MainAccountID,'00000000-0000-0000-0000-000000000000') = isnull(Gl.MainAccountID,'00000000-0000-0000-0000-000000000000')"
            strSQL = strSQL & " where GL.DocumentID = @OriginalDocID"
            strSQL = strSQL & " and RevGl.DocumentID =  @ReverseDocID "

            checkConnectionInTransaction(sqlcmd)

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()
            ' The same list of triggers is enabled again in the same order. The list was captured
            ' before the copy, so any trigger disabled elsewhere is left as it was.
            For intCOunter = 0 To objDs.Tables(0).Rows.Count - 1
                strSQL = "Alter table FaTDSDtls enable trigger " & objDs.Tables(0).Rows(intCOunter).Item("Name")
                checkConnectionInTransaction(sqlcmd)
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.CommandText = strSQL
                sqlcmd.ExecuteNonQuery()
            Next


            ' Tax detail rows are copied by DocumentID alone, with amounts unchanged and not
            ' negated. Unlike the copies above, this one does not depend on RevDocID.
            strSQL = " insert into faTaxDetails "
            strSQL = strSQL & " (TaxDetailsID, DocumentID, TaxableAmt, TaxAmt, PurchaseChargeID, SeqNo, TaxRate, TaxFormID, taxbase)"
            strSQL = strSQL & " select newid(), @ReverseDocID, TaxableAmt, TaxAmt, PurchaseChargeID, SeqNo, TaxRate, TaxFormID, taxbase"
            strSQL = strSQL & " from faTaxDetails "
            strSQL = strSQL & " where DocumentID = @OriginalDocID"
            checkConnectionInTransaction(sqlcmd)

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            sqlcmd.ExecuteNonQuery()


        Catch objEx
        Finally
            objDs = Nothing
            sqlAdpt = Nothing
            If objEx IsNot Nothing Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the reversal document type configured for a document type in faDoctypeMstr. It runs
    ''' on the caller's command, so it shares the caller's transaction. DeleteFaDocument treats an
    ''' empty or Nothing result as missing configuration.
    ''' </summary>
    Friend Function GetRevDocType(ByVal strDocType As String, ByVal sqlCmd As SqlCommand) As String

        Dim objEx As Exception = Nothing
        Dim strRevDocTypeID As String
        Dim strSQL As String
        Try
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.Parameters.Clear()
            AddCommandParameter(sqlCmd, "@DocType", strDocType)
            strSQL = "SELECT RevDocType From faDoctypeMstr where doctype=@DocType"
            sqlCmd.CommandText = strSQL
            ' When no row matches, ExecuteScalar returns Nothing, and converting it to String
            ' keeps it as Nothing.
            strRevDocTypeID = CType(sqlCmd.ExecuteScalar(), String)

        Catch objEx
        Finally
            If objEx IsNot Nothing Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
        ' This return is reached only when no exception occurred, because on failure the Finally
        ' block throws first.
        Return strRevDocTypeID
    End Function

    ''' <summary>
    ''' Creates a reversal document for strDocId inside the caller's transaction. The steps run in
    ''' this order: insert the reversal header, mark the original with status 'X' and link it to the
    ''' reversal, record tracking, copy the ledger details, then rebuild the matching links. dtHDR
    ''' row 0 must supply LoginDate, CompanyID, LocationID, UserID, YearID, MonthID and Narration.
    ''' intMonthID must be text that CInt can parse.
    ''' </summary>
    Friend Sub ReverseDocument(ByVal strRevDocID As String, ByVal strRevDocType As String, ByVal intMonthID As String, ByVal sqlcmd As SqlCommand, ByVal dtHDR As DataTable, ByVal strBankCode As String, ByVal strDocId As String)
        Dim objEx As Exception = Nothing
        Dim strSQL As String
        Try

            With dtHDR.Rows(0)
                ' The reversal header is dated with LoginDate, not the original's date. The due
                ' date and reference dates use gConstMinimumDate and the reference numbers are
                ' empty, so InsertDocument1 stores them as NULL. RevDocID is passed as "", which
                ' leaves the reversal's own RevDocID NULL. The document number comes from
                ' GenerateDocNo for strRevDocType and strBankCode.
                InsertDocument1(strRevDocID, CType(.Item("LoginDate"), Date), CType(.Item("CompanyID"), String), CType(.Item("LocationID"), String), ModuleCommon.gConstMinimumDate, CType(.Item("UserID"), String), CType(.Item("YearID"), String), CType(.Item("MonthID"), String), CType(.Item("LoginDate"), Date), strRevDocType, CType(.Item("Narration"), String), "", ModuleCommon.gConstMinimumDate, "", ModuleCommon.gConstMinimumDate, "", "", sqlcmd, CInt(intMonthID), False, strBankCode, "N")
            End With


            ' The RevDocID IS NULL condition allows a document to be reversed only once. A second
            ' attempt updates zero rows and throws. The reversal header inserted just above
            ' already exists within the transaction at that point.
            strSQL = " update fadocuments set status='X',RevDocID =@RevDocID where DocumentID=@DocumentID and RevDocID is NULL"
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@RevDocID", strRevDocID.ToString)
            AddCommandParameter(sqlcmd, "@DocumentID", strDocId)

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            ' ExecuteNonQuery returns the number of affected rows. Zero means either the document
            ' was already reversed or no document has this ID.
            If sqlcmd.ExecuteNonQuery() = 0 Then
                Throw New System.ApplicationException("Document alredy Reverserd!!!!", Nothing)
            End If

            ' Tracking records status 'X' for the original at the login date.
            UpdateFaDocumentTracking(strDocId, "X", dtHDR.Rows(0).Item("LoginDate"), dtHDR.Rows(0).Item("UserID"), sqlcmd)
            ' This must follow the RevDocID update, because ReverseGLDetails finds the reversal
            ' through faDocuments.RevDocID. The matching links come last because they join on the
            ' reversal's ledger lines, which ReverseGLDetails has just inserted.
            ReverseGLDetails(strRevDocID, strDocId, sqlcmd)
            ReverseMatchingRef(strRevDocID, strDocId, sqlcmd, dtHDR.Rows(0).Item("LoginDate"))
        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Sub

    Private Sub ReverseReferencedDocument(ByVal strMainDocID As String, ByVal strYearID As String, ByVal strMonthID As String, ByVal intMonthID As String, ByVal sqlcmd As SqlCommand)

    End Sub

    ''' <summary>
    ''' Saves one finance document from dstFlx inside the caller's transaction. A blank HDR
    ''' DocumentID creates a new document with a generated number. Otherwise the existing header is
    ''' updated and all its child rows are deleted. Both paths then rebuild the ledger lines, TDS
    ''' and tax from the GLDR, TDS and Tax tables. The generated number is returned only on the
    ''' insert path; on the update path strEntryID is never assigned, so the result is Nothing.
    ''' </summary>
    Friend Function SaveFinanceData(ByVal dstFlx As DataSet, ByVal sqlCmd As SqlCommand, ByVal intMonthID As Integer, ByVal blnOpening As Boolean) As String
        Dim objEx As Exception = Nothing
        Dim strDocuemntID As String
        Dim strEntryID As String
        Dim strTDS As String
        Dim strTax As String
        Dim strDocType As String
        Dim strVDocumentID As String
        Dim strEntryNo As String = ""
        objEx = Nothing
        Dim strBankCode As String

        Try

            With dstFlx
                ' An empty DocumentID in the HDR row selects the insert path. The comparison is
                ' late-bound on the row value.
                If .Tables("HDR").Rows(0).Item("DocumentID") = "" Then 'Insert
                    strVDocumentID = GetNewGuid(sqlCmd)
                    ' The first BANK line in GLDR supplies the account ID used to look up the bank
                    ' code for numbering. getBankCode opens its own connection outside the
                    ' transaction. The RowFilter stays set on the view afterwards, but
                    ' InsertGLDetails iterates GLDR.Rows, not the view, so it is not affected.
                    .Tables("GLDR").DefaultView.RowFilter = "AccountType='BANK'"
                    strBankCode = ""
                    If .Tables("GLDR").DefaultView.Count > 0 Then
                        strBankCode = getBankCode(.Tables("GLDR").DefaultView.Item(0).Item("AccountID"))
                    End If
                    With .Tables("HDR").Rows(0)
                        ' DocDate is passed both as the document date and as the entry date.
                        ' InsertDocument1 returns the generated document or entry number, which
                        ' becomes the method's result.
                        strEntryID = CType(InsertDocument1(strVDocumentID.ToString, CType(.Item("DocDate"), Date), CType(.Item("CompanyID"), String), CType(.Item("LocationID"), String), CType(.Item("DueDate"), Date), CType(.Item("UserID"), String), CType(.Item("YearID"), String), CType(.Item("MonthID"), String), CType(.Item("DocDate"), Date), CType(.Item("DocType"), String), CType(.Item("Narration"), String), CType(.Item("RefNo"), String), CType(.Item("RefDate"), Date), CType(.Item("RefNo1"), String), CType(.Item("RefDate1"), Date), "", "", sqlCmd, intMonthID, blnOpening, strBankCode, CType(.Item("isRecurring"), String)), String)

                        ' Only the first link column found is used, checked in this order:
                        ' GRNDataID, AdvPurchaseorderID, DeliveryChallanID. The source row gets
                        ' the new document ID. These statements do not set CommandType; they rely
                        ' on the command being left as Text by the last helper InsertDocument1
                        ' ran.
                        If dstFlx.Tables("HDR").Columns.Contains("GRNDataID") Then
                            strEntryNo = " UPDATE GRNData SET FaDocumentID = @FaDocumentID WHERE (GRNDataID LIKE @GRNDataID)"
                            sqlCmd.Parameters.Clear()
                            AddCommandParameter(sqlCmd, "@FaDocumentID", strVDocumentID)
                            AddCommandParameter(sqlCmd, "@GRNDataID", .Item("GRNDataID").ToString)
                            sqlCmd.CommandText = strEntryNo
                            sqlCmd.ExecuteNonQuery()
                        ElseIf dstFlx.Tables("HDR").Columns.Contains("AdvPurchaseorderID") Then
                            ' The purchase order ID is written into the IN list as literal text.
                            ' FaDocumentID is set to the new ID and Status to '1'. Parameters left
                            ' over from earlier calls stay on the command but are not referenced
                            ' by this statement.
                            strEntryNo = " UPDATE PurchaseorderAdvancePayment SET FaDocumentID = '" & strVDocumentID & "', Status='1' WHERE (PurchaseOrderID  in  ('" & .Item("AdvPurchaseorderID") & "'))"
                            sqlCmd.CommandText = strEntryNo
                            sqlCmd.ExecuteNonQuery()
                        ElseIf dstFlx.Tables("HDR").Columns.Contains("DeliveryChallanID") Then
                            strEntryNo = " UPDATE DeliveryChallan SET FaDocumentID = @FaDocumentID WHERE (DeliveryChallanID LIKE @DeliveryChallanID)"
                            sqlCmd.Parameters.Clear()
                            AddCommandParameter(sqlCmd, "@FaDocumentID", strVDocumentID)
                            AddCommandParameter(sqlCmd, "@DeliveryChallanID", .Item("DeliveryChallanID").ToString)
                            sqlCmd.CommandText = strEntryNo
                            sqlCmd.ExecuteNonQuery()
                        End If

                    End With
                Else
                    ' On the update path, UpdateDocument rewrites the header and deletes the
                    ' document's ledger, analysis, bank, matching, TDS and tax rows. The calls
                    ' below can therefore insert everything again as if the document were new.
                    strVDocumentID = CStr(.Tables("HDR").Rows(0).Item("DocumentID"))
                    With .Tables("HDR").Rows(0)
                        UpdateDocument(strVDocumentID, CType(.Item("DueDate"), Date), CType(.Item("UserID"), String), CType(.Item("Narration"), String), CType(.Item("RefNo"), String), CType(.Item("RefDate"), Date), sqlCmd, CType(.Item("isRecurring"), String), CType(.Item("DocType"), String))
                    End With
                End If
                ' Ledger lines must be written before TDS, because InsertTDS attaches each TDS row
                ' to the ledger line it finds by account.
                InsertGLDetails(dstFlx, sqlCmd, strVDocumentID.ToString)
                ' The TDS and tax tables are written only when they have rows. For a new document
                ' an empty table simply means no rows.
                If dstFlx.Tables("TDS").Rows.Count > 0 Then
                    InsertTDS(dstFlx.Tables("TDS"), sqlCmd, strVDocumentID.ToString)
                End If
                If dstFlx.Tables("Tax").Rows.Count > 0 Then
                    InsertTax(dstFlx.Tables("Tax"), sqlCmd, strVDocumentID.ToString)
                End If
                SaveFinanceData = strEntryID
            End With
        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes the ledger lines for a document from the GLDR table. Party lines (CUST, SUPP, EMPL)
    ''' are split by their adjustments against open items in ARAP, and each adjustment gets matching
    ''' links. GLDR lines get cost analysis rows and their details from ANAL and ANALDtls. BANK
    ''' lines get one bank-details row from BankDtls. Every write goes through the caller's command
    ''' and transaction. The RowFilters set here stay on the DataSet's views after the method
    ''' returns.
    ''' </summary>
    Friend Sub InsertGLDetails(ByVal dstFlx As DataSet, ByVal sqlcmd As SqlCommand, ByVal strDocID As String)
        Dim strBankDtls1, strBankDtls2, strBankDtls3, strBankDtls4, strBankDtls5 As String
        Dim strAccountType As String
        Dim blnMultiLevelAnal As Boolean
        Dim dtLoginDate As Date
        Dim objEx As Exception = Nothing
        Dim i As Integer
        Dim strAccountID As String = ""
        Dim strCostGroupID, strCostGroupCode, strCostCenterID, strCostCenterCode As String
        Dim strCostGroupName, strCostCenterName, strGlAnalysisID, strGeneralLedgerID As String
        Dim strLobID, strSQL, strAmount As String
        Dim sSubCode1Code, sSubCode2Code, sSubCode1name, sSubCode2name As String
        Dim strNarration As String = ""
        Dim strLocID, status As String
        Dim dblDebit, dblCredit As Double
        Dim j, k As Integer
        ' These HDR reads run before the Try block, so a missing or null LoginDate, AccountID or
        ' LocationID fails without the module's usual rewrap. The header AccountID is used below
        ' as the contra account for cross-location adjustments.
        dtLoginDate = CType(dstFlx.Tables("HDR").Rows(0).Item("LoginDate"), Date)
        strAccountID = CType(dstFlx.Tables("HDR").Rows(0).Item("AccountID"), String)
        strLocID = CType(dstFlx.Tables("HDR").Rows(0).Item("LocationID"), String)
        Try
            ' The comParameter flag blnMultiLevelAnal decides which keys match analysis detail
            ' rows to an analysis row. If no row exists, converting Nothing to Boolean gives
            ' False, and the LOB-based filter is used.
            strSQL = "select ParamValue from comParameter where paramname like 'blnMultiLevelAnal'"
            sqlcmd.Parameters.Clear()
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            blnMultiLevelAnal = CType(sqlcmd.ExecuteScalar(), Boolean)
            For i = 0 To dstFlx.Tables("GLDR").Rows.Count - 1

                ' A fresh ID is generated for each GLDR row, but every branch that posts a line
                ' replaces it with the ID returned by InsertfaGeneralLedger. That returned ID may
                ' belong to an existing line that was merged into.
                strGeneralLedgerID = GetNewGuid(sqlcmd)

                With dstFlx.Tables("GLDR").Rows(i)
                    strAccountType = CType(.Item("AccountType"), String)
                    dblDebit = CType(.Item("Debit"), Double)
                    dblCredit = CType(.Item("Credit"), Double)
                    strNarration = CType(.Item("Narration"), String)


                    ' Party lines are reduced by whatever is adjusted against open items. The
                    ' matched amounts are posted as separate calls, and only the remainder is
                    ' posted as the line's own amount.
                    If strAccountType = "CUST" Or strAccountType = "SUPP" Or strAccountType = "EMPL" Then
                        'Try Changing ONly Login location AccountID
                        dstFlx.Tables("ARAP").DefaultView.RowFilter = "AccountID = '" & .Item("AccountID") & "' and MainAccountID = '" & .Item("MainAccountID") & "' and (isnull(AdjustedCr,'0') <>0 or isnull(AdjustedDr,'0')<>0) "
                        If dstFlx.Tables("ARAP").DefaultView.Count > 0 Then
                            For j = 0 To dstFlx.Tables("ARAP").DefaultView.Count - 1
                                With dstFlx.Tables("ARAP").DefaultView.Item(j)
                                    ' An adjusted credit on the open item reduces this line's
                                    ' debit, and an adjusted debit reduces its credit. For
                                    ' example, Debit 1000 with an item AdjustedCr of 600 leaves
                                    ' dblDebit at 400.
                                    dblDebit = dblDebit - .Item("AdjustedCr")
                                    dblCredit = dblCredit - .Item("AdjustedDr")
                                    ' The location IDs are compared case-insensitively as text.
                                    ' When the open item belongs to the document's location, a
                                    ' single party line at that location carries the adjustment.
                                    If .Item("LocationID").ToString.ToUpper = strLocID.ToString.ToUpper Then
                                        strGeneralLedgerID = InsertfaGeneralLedger(strAccountType, strDocID, .Item("AccountID"), CDbl(.Item("AdjustedCr")), CDbl(.Item("AdjustedDr")), strNarration, sqlcmd, strLocID, "0", .Item("MainAccountID"))
                                    Else
                                        ' For an item at another location, three lines are posted.
                                        ' A contra GLDR line goes on the item's LocationAccountID
                                        ' at the document location, with the same sides as the
                                        ' party line. A contra GLDR line goes on the header
                                        ' AccountID at the item's location, with the sides
                                        ' swapped. The party line goes at the item's location. For
                                        ' example, AdjustedCr 600 gives Debit 600, then Credit
                                        ' 600, then party Debit 600. The contra lines are flagged
                                        ' "1", which GetGLDataTable filters on.
                                        strGeneralLedgerID = InsertfaGeneralLedger("GLDR", strDocID, .Item("LocationAccountID"), CDbl(.Item("AdjustedCr")), CDbl(.Item("AdjustedDr")), strNarration, sqlcmd, strLocID, "1", .Item("MainAccountID"))
                                        strGeneralLedgerID = InsertfaGeneralLedger("GLDR", strDocID, strAccountID, CDbl(.Item("AdjustedDr")), CDbl(.Item("AdjustedCr")), strNarration, sqlcmd, CType(.Item("LocationID"), String), "1", .Item("MainAccountID"))
                                        strGeneralLedgerID = InsertfaGeneralLedger(strAccountType, strDocID, .Item("AccountID"), CDbl(.Item("AdjustedCr")), CDbl(.Item("AdjustedDr")), strNarration, sqlcmd, CType(.Item("LocationID"), String), "0", .Item("MainAccountID"))
                                    End If
                                    ' strGeneralLedgerID now holds the party line posted last.
                                    ' InsertMatchRef links it to the open item's document and
                                    ' ledger line in both directions, with isMatching "N".
                                    InsertMatchRef(strDocID, strGeneralLedgerID, CType(.Item("DocumentID"), String), CType(.Item("GeneralLedgerID"), String), CDbl(.Item("AdjustedDr")), CDbl(.Item("AdjustedCr")), dtLoginDate, sqlcmd, "N")
                                End With
                            Next
                        End If

                        ' Whatever was not adjusted is posted at the document's location. Because
                        ' InsertfaGeneralLedger merges lines with the same document, location,
                        ' account and main account, a Debit 600 adjustment followed by a 400
                        ' remainder ends as one line of Debit 1000.
                        If dblDebit > 0 Or dblCredit > 0 Then
                            strGeneralLedgerID = InsertfaGeneralLedger(strAccountType, strDocID, dstFlx.Tables("GLDR").Rows(i).Item("AccountID"), dblDebit, dblCredit, dstFlx.Tables("GLDR").Rows(i).Item("Narration"), sqlcmd, strLocID, "0", dstFlx.Tables("GLDR").Rows(i).Item("MainAccountID"))
                        End If
                    Else
                        ' Non-party lines are posted with their Debit and Credit exactly as given,
                        ' at the document's location, as non-contra lines.
                        strGeneralLedgerID = InsertfaGeneralLedger(strAccountType, strDocID, dstFlx.Tables("GLDR").Rows(i).Item("AccountID"), dstFlx.Tables("GLDR").Rows(i).Item("Debit"), dstFlx.Tables("GLDR").Rows(i).Item("Credit"), dstFlx.Tables("GLDR").Rows(i).Item("Narration"), sqlcmd, strLocID, "0", CStr(.Item("MainAccountID")))
                    End If
                    ' Analysis rows attach to the line ID just returned. After a merge, that is
                    ' the existing line for the same account and location.
                    If strAccountType = "GLDR" Then
                        'Insert into faGlAnalysis 
                        dstFlx.Tables("ANAL").DefaultView.RowFilter = "AccountID = '" & dstFlx.Tables("GLDR").Rows(i).Item("AccountID") & "'"
                        For j = 0 To dstFlx.Tables("ANAL").DefaultView.Count - 1
                            With dstFlx.Tables("ANAL").DefaultView.Item(j)

                                strGlAnalysisID = GetNewGuid(sqlcmd)
                                strLobID = CType(.Item("LobID"), String)
                                strCostGroupCode = CType(.Item("CostCenterGroupCode"), String)
                                strCostCenterCode = CType(.Item("CostCenterCode"), String)
                                strCostGroupName = CType(.Item("CostCenterGroupName"), String)
                                strCostCenterName = CType(.Item("CostCenterName"), String)
                                sSubCode1Code = CType(.Item("GroupLevel1Code"), String)
                                sSubCode2Code = CType(.Item("GroupLevel2Code"), String)
                                sSubCode1name = CType(.Item("GroupLevel1Name"), String)
                                sSubCode2name = CType(.Item("GroupLevel2Name"), String)


                                strSQL = " INSERT INTO  faGLAnalysis(GLAnalysisID,  GeneralLedgerID,  "
                                strSQL = strSQL & "  LobID, CostCenterGroupCode, CostCenterCode, CostCenterGroupName, CostCenterName, "
                                strSQL = strSQL & "  GroupLevel1Code, GroupLevel2Code, GroupLevel1Name, GroupLevel2Name,"
                                strSQL = strSQL & "  Amount ,SeqNo) values("
                                strSQL = strSQL & " @GLAnalysisID"
                                strSQL = strSQL & ", @GeneralLedgerID"
                                strSQL = strSQL & ", @LobID"
                                strSQL = strSQL & ", @CostCenterGroupCode"
                                strSQL = strSQL & ", @CostCenterCode"
                                ' Cost centre and group names go into the statement as text with
                                ' single quotes doubled. The codes, IDs and amount go in as
                                ' parameters.
                                strSQL = strSQL & ", '" & Replace(strCostGroupName, "'", "''") & "'"
                                strSQL = strSQL & ", '" & Replace(strCostCenterName, "'", "''") & "'"
                                strSQL = strSQL & ", @GroupLevel1Code"
                                strSQL = strSQL & ", @GroupLevel2Code"
                                strSQL = strSQL & ", '" & Replace(sSubCode1name, "'", "''") & "'"
                                strSQL = strSQL & ", '" & Replace(sSubCode2name, "'", "''") & "'"
                                strSQL = strSQL & ", @Amount"
                                ' SeqNo counts from 1 within the filtered analysis rows of this
                                ' account.
                                strSQL = strSQL & ", '" & CStr(j + 1) & "'"
                                strSQL = strSQL & ")"

                                sqlcmd.Parameters.Clear()
                                AddCommandParameter(sqlcmd, "@GLAnalysisID", strGlAnalysisID.ToString)
                                AddCommandParameter(sqlcmd, "@GeneralLedgerID", strGeneralLedgerID)
                                AddCommandParameter(sqlcmd, "@LobID", strLobID)
                                AddCommandParameter(sqlcmd, "@CostCenterGroupCode", strCostGroupCode)
                                AddCommandParameter(sqlcmd, "@CostCenterCode", strCostCenterCode)
                                AddCommandParameter(sqlcmd, "@GroupLevel1Code", sSubCode1Code)
                                AddCommandParameter(sqlcmd, "@GroupLevel2Code", sSubCode2Code)
                                AddCommandParameter(sqlcmd, "@Amount", .Item("Amount"))
                                sqlcmd.CommandText = strSQL
                                checkConnectionInTransaction(sqlcmd)
                                sqlcmd.ExecuteNonQuery()


                                ' With multi-level analysis on, detail rows are matched by
                                ' account, cost-centre group and code, and both group levels. With
                                ' it off, they are matched by account, LOB and cost-centre group
                                ' and code.
                                If blnMultiLevelAnal Then
                                    dstFlx.Tables("ANALDtls").DefaultView.RowFilter = "AccountID = '" & .Item("AccountID") & "' and CostCenterGroupCode = '" & .Item("CostCenterGroupCode") & "' and CostCenterCode = '" & .Item("CostCenterCode") & "'  and GroupLevel1Code = '" & .Item("GroupLevel1Code") & "'  and GroupLevel2Code = '" & .Item("GroupLevel2Code") & "'"
                                Else
                                    dstFlx.Tables("ANALDtls").DefaultView.RowFilter = "AccountID = '" & .Item("AccountID") & "' and LOBID = '" & .Item("LOBID") & "' and CostCenterGroupCode = '" & .Item("CostCenterGroupCode") & "' and CostCenterCode = '" & .Item("CostCenterCode") & "'  "
                                End If
                                For k = 0 To dstFlx.Tables("ANALDtls").DefaultView.Count - 1
                                    With dstFlx.Tables("ANALDtls").DefaultView.Item(k)

                                        ' Each detail row is linked to the analysis row inserted
                                        ' just above, with SeqNo counting from 1 within the
                                        ' filtered details.
                                        strSQL = " INSERT INTO  faGLAnalysisDtls(GLAnalysisID,    "
                                        strSQL = strSQL & "  AnalysisCode,  GroupCode ,DtlsCode ,AnalysisName,  GroupNAme ,DtlsName ,Amount ,"
                                        strSQL = strSQL & "  SeqNo) values("
                                        strSQL = strSQL & " '" & strGlAnalysisID.ToString & "'"
                                        strSQL = strSQL & ", '" & .Item("AnalysisCode").ToString.Replace("'", "''") & "'"
                                        strSQL = strSQL & ", '" & .Item("GroupCode").ToString.Replace("'", "''") & "'"
                                        strSQL = strSQL & ", '" & .Item("DtlsCode").ToString.Replace("'", "''") & "'"
                                        strSQL = strSQL & ", '" & .Item("AnalysisName").ToString.Replace("'", "''") & "'"
                                        strSQL = strSQL & ", '" & .Item("GroupName").ToString.Replace("'", "''") & "'"
                                        strSQL = strSQL & ", '" & .Item("DtlsName").ToString.Replace("'", "''") & "'"
                                        strSQL = strSQL & ", @DtlsAmount"
                                        strSQL = strSQL & ", '" & CStr(k + 1) & "'"
                                        strSQL = strSQL & ")"
                                        sqlcmd.Parameters.Clear()
                                        AddCommandParameter(sqlcmd, "@DtlsAmount", .Item("Amount"))
                                    End With
                                    sqlcmd.CommandText = strSQL
                                    checkConnectionInTransaction(sqlcmd)
                                    sqlcmd.ExecuteNonQuery()
                                Next
                            End With
                        Next
                    ElseIf strAccountType = "BANK" Then
                        ' The five bank fields are reset for each BANK line, so values from one
                        ' bank line never carry into the next.
                        strBankDtls1 = "" : strBankDtls2 = "" : strBankDtls3 = "" : strBankDtls4 = "" : strBankDtls5 = ""
                        dstFlx.Tables("BankDtls").DefaultView.RowFilter = "AccountID = '" & .Item("AccountID") & "'"
                        If dstFlx.Tables("BankDtls").DefaultView.Count > 0 Then
                            For j = 0 To dstFlx.Tables("BankDtls").DefaultView.Count - 1
                                With dstFlx.Tables("BankDtls").DefaultView.Item(j)
                                    ' BankDtlsID values 1 to 5 fill UDF01 to UDF05; any other ID
                                    ' is ignored. When two rows share an ID, the later row wins.
                                    Select Case .Item("BankDtlsID")
                                        Case 1
                                            strBankDtls1 = CType(.Item("BankDtlsDesc"), String)
                                        Case 2
                                            strBankDtls2 = CType(.Item("BankDtlsDesc"), String)
                                        Case 3
                                            strBankDtls3 = CType(.Item("BankDtlsDesc"), String)
                                        Case 4
                                            strBankDtls4 = CType(.Item("BankDtlsDesc"), String)
                                        Case 5
                                            strBankDtls5 = CType(.Item("BankDtlsDesc"), String)
                                    End Select
                                End With
                            Next
                            ' The payee is filled in only when the document has a BANK line with
                            ' Credit above zero and at least one party line. The name comes from
                            ' the first party line the view returns. These filters replace the
                            ' view's RowFilter, but the outer loop reads GLDR.Rows and is not
                            ' disturbed.
                            dstFlx.Tables("GLDR").DefaultView.RowFilter = "AccountType='BANK' and Credit>0.0"
                            If dstFlx.Tables("GLDR").DefaultView.Count > 0 Then
                                dstFlx.Tables("GLDR").DefaultView.RowFilter = "AccountType='SUPP' or AccountType='CUST' or AccountType='EMPL'"
                                If dstFlx.Tables("GLDR").DefaultView.Count > 0 Then
                                    strSQL = " select AccountName from fachartofaccounts where accountid =@AccountID"
                                    sqlcmd.Parameters.Clear()
                                    AddCommandParameter(sqlcmd, "@AccountID", dstFlx.Tables("GLDR").DefaultView.Item(0).Item("AccountID"))
                                    sqlcmd.CommandText = strSQL
                                    checkConnectionInTransaction(sqlcmd)
                                    Dim strPartyName As String
                                    strPartyName = sqlcmd.ExecuteScalar
                                    ' The master row whose name contains "Pay To" decides which of
                                    ' the five slots gets the party's account name. The slot is
                                    ' filled only if no BankDtls row already set it.
                                    strSQL = " select bankdtlsid from faBankDtlsMstr where bankdtlsname like '%Pay To%'"
                                    sqlcmd.CommandText = strSQL
                                    checkConnectionInTransaction(sqlcmd)
                                    sqlcmd.ExecuteNonQuery()
                                    If Not sqlcmd.ExecuteScalar() Is Nothing Then
                                        Select Case sqlcmd.ExecuteScalar()
                                            Case "1"
                                                If strBankDtls1 = "" Then
                                                    strBankDtls1 = strPartyName
                                                End If
                                            Case "2"
                                                If strBankDtls2 = "" Then
                                                    strBankDtls2 = strPartyName
                                                End If
                                            Case "3"
                                                If strBankDtls3 = "" Then
                                                    strBankDtls3 = strPartyName
                                                End If
                                            Case "4"
                                                If strBankDtls4 = "" Then
                                                    strBankDtls4 = strPartyName
                                                End If
                                            Case "5"
                                                If strBankDtls5 = "" Then
                                                    strBankDtls5 = strPartyName
                                                End If

                                        End Select
                                    End If
                                End If
                            End If
                            ' The bank-details row is written only when the bank account had
                            ' BankDtls rows. It is tied to this document and to the BANK line's
                            ' ledger ID.
                            strSQL = "INSERT INTO FaBankDtls"
                            strSQL = strSQL & " (BankDtlsID, DocumentID, GeneralLedgerID, UDF01, UDF02, UDF03, UDF04, UDF05)"
                            strSQL = strSQL & " VALUES (newid()"
                            strSQL = strSQL & ", @DocID"
                            strSQL = strSQL & ", @GeneralLedgerID"
                            strSQL = strSQL & ", '" & Replace(strBankDtls1, "'", "''") & "'"
                            strSQL = strSQL & ", '" & Replace(strBankDtls2, "'", "''") & "'"
                            strSQL = strSQL & ", '" & Replace(strBankDtls3, "'", "''") & "'"
                            strSQL = strSQL & ", '" & Replace(strBankDtls4, "'", "''") & "'"
                            strSQL = strSQL & ", '" & Replace(strBankDtls5, "'", "''") & "')"
                            sqlcmd.Parameters.Clear()
                            AddCommandParameter(sqlcmd, "@DocID", strDocID)
                            AddCommandParameter(sqlcmd, "@GeneralLedgerID", strGeneralLedgerID)
                            sqlcmd.CommandText = strSQL
                            checkConnectionInTransaction(sqlcmd)
                            sqlcmd.ExecuteNonQuery()
                        End If
                    End If


                End With
            Next
        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Gets a new ID from the server's NEWID() through the shared command, so the call also
    ''' requires the command's transaction. It clears the parameters and sets CommandType to Text,
    ''' so each caller sets its own statement and parameters again afterwards.
    ''' </summary>
    Friend Function GetNewGuid(ByVal sqlCmd As SqlCommand) As String
        sqlCmd.Parameters.Clear()
        sqlCmd.CommandType = CommandType.Text
        sqlCmd.CommandText = "Select NewID()"
        checkConnectionInTransaction(sqlCmd)
        Return sqlCmd.ExecuteScalar.ToString
    End Function

    ''' <summary>
    ''' Writes a pair of mirrored matching rows linking a ledger line of one document to a line of
    ''' another. The first row carries the amounts as given; the second row swaps both the sides and
    ''' the amounts. For example, AdjustedDr 0 and AdjustedCr 600 give (doc to ref, 0, 600) and (ref
    ''' to doc, 600, 0). Both rows share the login date and isMatching value.
    ''' </summary>
    Sub InsertMatchRef(ByVal strDocumentID As String, ByVal strGeneralLedgerID As String, ByVal strRefDocumentID As String, ByVal strRefGeneralLedgerID As String, ByVal dblAdjustedDr As Double, ByVal dblAdjustedCr As Double, ByVal dtLoginDate As Date, ByVal sqlcmd As SqlCommand, ByVal isMatching As String)
        Dim objEx As Exception = Nothing
        Dim strSQL As String

        Try
            strSQL = " INSERT INTO faMatchingReference"
            strSQL = strSQL & " (MatchingReferenceID, DocumentID, GeneralLedgerID, "
            strSQL = strSQL & " RefDocumentID, RefGeneralLedgerID, "
            strSQL = strSQL & " AdjustedDr, AdjustedCr,logindate,isMatching) values (newid()"
            strSQL = strSQL & ", @DocumentID"
            strSQL = strSQL & ", @GeneralLedgerID"
            strSQL = strSQL & ", @RefDocumentID"
            strSQL = strSQL & ", @RefGeneralLedgerID"
            ' The amounts are written as numeric text produced by converting the Double to String.
            ' The login date is written as MM/dd/yyyy text.
            strSQL = strSQL & ", " & dblAdjustedDr & ""
            strSQL = strSQL & ", " & dblAdjustedCr & ""
            strSQL = strSQL & ", '" & dtLoginDate.ToString("MM/dd/yyyy") & "'"
            strSQL = strSQL & ", @isMatching"
            strSQL = strSQL & ")"
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@DocumentID", strDocumentID)
            AddCommandParameter(sqlcmd, "@GeneralLedgerID", strGeneralLedgerID)
            AddCommandParameter(sqlcmd, "@RefDocumentID", strRefDocumentID)
            AddCommandParameter(sqlcmd, "@RefGeneralLedgerID", strRefGeneralLedgerID)
            AddCommandParameter(sqlcmd, "@isMatching", isMatching)
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            sqlcmd.ExecuteNonQuery()

            ' The second statement reuses the five parameters from the first without clearing
            ' them. The same names are placed in swapped columns, which is what makes the row a
            ' mirror.
            strSQL = " INSERT INTO faMatchingReference"
            strSQL = strSQL & " (MatchingReferenceID, DocumentID, GeneralLedgerID, "
            strSQL = strSQL & " RefDocumentID, RefGeneralLedgerID, "
            strSQL = strSQL & " AdjustedDr, AdjustedCr,logindate,isMatching) values (newid()"
            strSQL = strSQL & ", @RefDocumentID"
            strSQL = strSQL & ", @RefGeneralLedgerID"
            strSQL = strSQL & ", @DocumentID"
            strSQL = strSQL & ", @GeneralLedgerID"
            strSQL = strSQL & ", " & dblAdjustedCr & ""
            strSQL = strSQL & ", " & dblAdjustedDr & ""
            strSQL = strSQL & ",'" & dtLoginDate.ToString("MM/dd/yyyy") & "' "
            strSQL = strSQL & ", @isMatching"
            strSQL = strSQL & ")"
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            sqlcmd.ExecuteNonQuery()

        Catch objEx
        Finally
            If objEx IsNot Nothing Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' This is the precondition every write helper here checks before executing. The shared command
    ''' must already have a transaction attached; if it does not, the call stops with an exception
    ''' instead of writing outside a transaction.
    ''' </summary>
    Friend Sub checkConnectionInTransaction(ByVal sqlcmd As SqlCommand)
        If sqlcmd.Transaction Is Nothing Then
            Throw New ApplicationException("Transaction was rolled back for unknown reasons")
        End If
    End Sub

    ''' <summary>
    ''' Nothing and DBNull values become an empty string before AddWithValue, so for example a null
    ''' MainAccountID cell is sent as "". AddWithValue infers the SQL type from the runtime type of
    ''' the value.
    ''' </summary>
    Private Sub AddCommandParameter(ByVal sqlcmd As SqlCommand, ByVal strName As String, ByVal objValue As Object)
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then
            objValue = String.Empty
        End If
        sqlcmd.Parameters.AddWithValue(strName, objValue)
    End Sub
    ''' <summary>
    ''' Posts an amount to the document's ledger line for an account at a location, merging into an
    ''' existing line when one is found. The lookup key is DocumentID, LocationID and AccountID,
    ''' plus MainAccountID when it is non-empty. A match gets the debit and credit added; otherwise
    ''' a new line is inserted with the next SeqNo. Either way, the line's ID is returned so callers
    ''' can attach analysis, bank or matching rows to it.
    ''' </summary>
    Friend Function InsertfaGeneralLedger(ByVal strAccountType As String, ByVal strDocumentID As String, ByVal strAccountID As String, ByVal dblDebit As Double, ByVal dblCredit As Double, ByVal strNarration As String, ByVal sqlcmd As SqlCommand, ByVal strLocationID As String, ByVal isContraEntry As String, ByVal strMainAccountID As String) As String
        Dim strGeneralLedgerID As String
        Dim intCOunter As Integer
        strGeneralLedgerID = ""
        Dim strSQL As String
        Dim objEx As Exception = Nothing

        Try
            strSQL = "select cast(GeneralLedgerID as varchar(50)) as GeneralLedgerID "
            strSQL = strSQL & " from faGeneralLedger where "
            strSQL = strSQL & " DocumentID=@DocumentID and "
            strSQL = strSQL & " LocationID = @LocationID and "
            strSQL = strSQL & " AccountID = @AccountID "
            ' With an empty main account, the main-account condition is left out, so any line for
            ' this account at this location matches, whatever its MainAccountID.
            If strMainAccountID <> "" Then
                strSQL = strSQL & " and MainAccountID = @MainAccountID"
            End If
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@DocumentID", strDocumentID)
            AddCommandParameter(sqlcmd, "@LocationID", strLocationID)
            AddCommandParameter(sqlcmd, "@AccountID", strAccountID)
            AddCommandParameter(sqlcmd, "@MainAccountID", strMainAccountID)
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            strGeneralLedgerID = CStr(sqlcmd.ExecuteScalar)
            ' When no line matches, ExecuteScalar yields Nothing and the next SeqNo is computed. A
            ' document whose lines have SeqNo 1 and 2 gives 3, and an empty document gives 1.
            If strGeneralLedgerID Is Nothing Then
                strSQL = "select isnull(max(SeqNo),0) from faGeneralLedger "
                strSQL = strSQL & " where DocumentID=@DocumentID "

                sqlcmd.CommandText = strSQL
                checkConnectionInTransaction(sqlcmd)
                intCOunter = CInt(sqlcmd.ExecuteScalar)
                intCOunter = intCOunter + 1
            End If
            If strGeneralLedgerID Is Nothing Then
                strGeneralLedgerID = GetNewGuid(sqlcmd)


                strSQL = "INSERT INTO faGeneralLedger"
                strSQL = strSQL & " (GeneralLedgerID, AccountType,DocumentID, /*AccountCode,*/ AccountID, Debit, Credit, Narration,LocationID,isContraEntry,seqNo,MainAccountID) "
                strSQL = strSQL & " VALUES("
                strSQL = strSQL & " @GeneralLedgerID"
                strSQL = strSQL & ", @AccountType"
                strSQL = strSQL & ", @DocumentID"
                strSQL = strSQL & ", @AccountID"
                ' Debit, credit and SeqNo are written as literal text. Narration has its single
                ' quotes doubled.
                strSQL = strSQL & ", " & dblDebit & ""
                strSQL = strSQL & ", " & dblCredit & ""
                strSQL = strSQL & ", '" & strNarration.Replace("'", "''") & "'"
                strSQL = strSQL & ", @LocationID"
                strSQL = strSQL & ", @isContraEntry"
                strSQL = strSQL & ", '" & CStr(intCOunter) & "'"
                ' An empty main account is stored as NULL, not as an empty string.
                If strMainAccountID = "" Then
                    strSQL = strSQL & ", NULL"
                Else
                    strSQL = strSQL & ", @MainAccountID"
                End If
                strSQL = strSQL & " )"

            Else
                ' A merge adds to the existing amounts and replaces the narration with the latest
                ' one. AccountType, isContraEntry and SeqNo keep the values from the first insert.
                strSQL = "update faGeneralLedger set "
                strSQL = strSQL & " Debit = Debit  + " & dblDebit & ""
                strSQL = strSQL & ", Credit = Credit + " & dblCredit & ""
                strSQL = strSQL & ", Narration = '" & strNarration.Replace("'", "''") & "'"
                strSQL = strSQL & " where  GeneralLedgerID = @GeneralLedgerID  "
            End If


            ' All seven parameters are added for both statements. The update references only
            ' @GeneralLedgerID, and the extra parameters are not referenced by it.
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@GeneralLedgerID", strGeneralLedgerID)
            AddCommandParameter(sqlcmd, "@AccountType", strAccountType)
            AddCommandParameter(sqlcmd, "@DocumentID", strDocumentID)
            AddCommandParameter(sqlcmd, "@AccountID", strAccountID)
            AddCommandParameter(sqlcmd, "@LocationID", strLocationID)
            AddCommandParameter(sqlcmd, "@isContraEntry", isContraEntry)
            AddCommandParameter(sqlcmd, "@MainAccountID", strMainAccountID)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            sqlcmd.ExecuteNonQuery()
            ' Returning inside Try still runs the Finally block, which does nothing here because
            ' no exception was recorded.
            Return strGeneralLedgerID
        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gets the next document number from the GenerateFaDocNo stored procedure through the caller's
    ''' command and transaction. The procedure receives the counter key (table, field, doc type,
    ''' year, location, month, bank code), the document date and the month number. The number comes
    ''' back in a 20-character output parameter. The command is left as StoredProcedure; callers
    ''' here set CommandType again before their next statement.
    ''' </summary>
    Friend Function GenerateDocNo(ByVal strTableName As String, ByVal strFieldName As String, ByVal strDocType As String, ByVal strYearID As String, ByVal strLocationID As String, ByVal strMonthID As String, ByVal strbankcode As String, ByVal intMonthId As String, ByVal sqlcmd As SqlCommand, ByVal dtDocDate As Date) As String
        Dim objEx As Exception = Nothing

        Try
            sqlcmd.Parameters.Clear()

            sqlcmd.CommandType = CommandType.StoredProcedure
            sqlcmd.CommandText = "GenerateFaDocNo"
            Dim newparam As SqlParameter = sqlcmd.Parameters.Add("@UserDocumentNumber", SqlDbType.VarChar, 20)
            newparam.Direction = ParameterDirection.Output
            sqlcmd.Parameters.Add("@DocType", strDocType)
            sqlcmd.Parameters.Add("@FieldName", strFieldName)
            sqlcmd.Parameters.Add("@TableName", strTableName)
            sqlcmd.Parameters.Add("@YearID", strYearID)
            sqlcmd.Parameters.Add("@LocationID", strLocationID)
            sqlcmd.Parameters.Add("@MonthID", strMonthID)
            sqlcmd.Parameters.Add("@BankCode", strbankcode)
            sqlcmd.Parameters.Add("@DocDate", dtDocDate)
            sqlcmd.Parameters.Add("@iMonthID", intMonthId)
            sqlcmd.ExecuteNonQuery()


            ' The number is read from the output parameter after execution.
            Return CType(sqlcmd.Parameters("@UserDocumentNumber").Value, String)
        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a document number from the comPkGeneration counter table in SQL. It reads the
    ''' user-facing doc type and the bank flag, refuses a date earlier than the last number issued,
    ''' increments or creates the counter row, and then either formats a DocNo or returns the bare
    ''' counter.
    ''' </summary>
    Friend Function GenerateDocNoOld(ByVal strTableName As String, ByVal strFieldName As String, ByVal strDocType As String, ByVal strYearID As String, ByVal strLocationID As String, ByVal strMonthID As String, ByVal strbankcode As String, ByVal intMonthId As String, ByVal sqlcmd As SqlCommand, ByVal dtDocDate As Date) As String
        Dim strVDocumentNumber As String
        Dim grandCounter As String
        Dim recentDate As Date
        Dim strVoucherFullNo As String
        Dim objEx As Exception = Nothing
        Dim CounterNo As Object
        Dim strCounter As String
        Dim strPaddingWidth As String
        Dim strFieldHdrValue As String
        Dim strLocShortName As String
        Dim strSQL As String
        Dim strDocTypeID As String
        Dim sqlAdapt As New System.Data.SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim intPaddingWidth As Integer
        Dim blnIsBank As Boolean
        Dim strUserDocType As String

        Try

            strUserDocType = "" : strDocTypeID = ""

            strSQL = "select UserDocType from faDocTypeMstr where DocType =@DocTypeCode"
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@DocTypeCode", strDocType)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            ' Falls back to the internal doc type when faDocTypeMstr has no UserDocType row.
            strUserDocType = CType(sqlcmd.ExecuteScalar(), String)
            If strUserDocType Is Nothing Then
                strUserDocType = strDocType
            End If

            ' The bank flag is found whether strDocType is a document type or a reversal type. No
            ' row converts to False.
            strSQL = "select isBank from faDocTypeMstr where DocType =@DocTypeCode or RevDocType =@DocTypeCode"
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@DocTypeCode", strDocType)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            blnIsBank = CType(sqlcmd.ExecuteScalar(), Boolean)
            If UCase(strFieldName) = "DOCNO" Then
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.Add("@TableName", strTableName)
                sqlcmd.Parameters.Add("@FieldName", strFieldName)
                sqlcmd.Parameters.Add("@YearID", strYearID)
                sqlcmd.Parameters.Add("@LocationID", strLocationID)
                sqlcmd.Parameters.Add("@MonthID", strMonthID)
                ' Bank documents keep one counter per bank code with an empty DocType. Other
                ' documents keep one per DocType with an empty bank code.
                If blnIsBank Then
                    sqlcmd.Parameters.Add("@bankcode", strbankcode)
                    sqlcmd.Parameters.Add("@DocType", "")
                Else
                    sqlcmd.Parameters.Add("@bankcode", "")
                    sqlcmd.Parameters.Add("@DocType", strDocType)
                End If
                ' Without a counter row, max(DocDate) falls back to the fixed date '01/01/2001'.
                ' Any later document date passes the check that follows.
                strSQL = " Select isnull(max(DocDate),'01/01/2001') as DocDate from comPkGeneration "
                strSQL = strSQL & " where TableName = @TableName and FieldName = @FieldName"
                strSQL = strSQL & " and YearID = @YearID and LocationID= @LocationID and"
                strSQL = strSQL & " MonthID = @MonthID "
                strSQL = strSQL & " and BankCode = @BankCode  and DocType = @DocType"
                sqlcmd.CommandText = strSQL
                recentDate = CDate(sqlcmd.ExecuteScalar())
                If recentDate > dtDocDate Then
                    Throw New ApplicationException("Cannot Create Document before " & dtDocDate.ToString("dd/MM/yyyy"))
                End If
                ' The counter is incremented and the date stamped in one statement. Zero rows
                ' affected means no counter exists yet for this key.
                strSQL = "update comPkGeneration set FieldCounter = FieldCounter + 1, DocDate = '" & dtDocDate.ToString("MM/dd/yyyy") & "' "
                strSQL = strSQL & " where TableName = @TableName and FieldName = @FieldName"
                strSQL = strSQL & " and YearID = @YearID and LocationID= @LocationID and"
                strSQL = strSQL & " MonthID = @MonthID "
                strSQL = strSQL & " and BankCode = @BankCode  and DocType = @DocType"
                sqlcmd.CommandText = strSQL
                checkConnectionInTransaction(sqlcmd)

                If sqlcmd.ExecuteNonQuery() = 0 Then
                    ' A new counter row starts at FieldCounter 1 with padding width 5, so this
                    ' call returns the first number.
                    strSQL = " INSERT INTO comPKGeneration"
                    strSQL = strSQL & " (TableName, FieldName, DocType, Fieldhdrvalue, ModuleName, "
                    strSQL = strSQL & " FieldCounter, Paddingwidth, LocationID, YearID, "
                    strSQL = strSQL & " PreFix, PaddingWith, MonthID,  BankCode,DocDate)"
                    strSQL = strSQL & " VALUES "
                    strSQL = strSQL & " (@TableName,@FieldName, @DocType, "
                    strSQL = strSQL & " '', 'fa', "
                    strSQL = strSQL & " '1', '5',  @LocationID , @YearID , "
                    strSQL = strSQL & " '', '0', @MonthID ,  @BankCode,'" & dtDocDate.ToString("MM/dd/yyyy") & "')"
                    sqlcmd.CommandText = strSQL
                    sqlcmd.ExecuteNonQuery()
                End If

                ' The counter row is read back together with the location's DocNoPrefix and short
                ' name, by joining ComLocMstr on LocationID.
                strSQL = " select comPkGeneration.*, ComLocMstr.DocNoPrefix, ComLocMstr.LocShortName from comPkGeneration "
                strSQL = strSQL & " inner join ComLocMstr on ComLocMstr.LocationID = comPkGeneration.LocationID "
                strSQL = strSQL & " where comPkGeneration.TableName = @TableName "
                strSQL = strSQL & " and comPkGeneration.FieldName = @FieldName "
                strSQL = strSQL & " "
                strSQL = strSQL & " and comPkGeneration.YearID = @YearID "
                strSQL = strSQL & " and comPkGeneration.LocationID= @LocationID "
                strSQL = strSQL & " and comPkGeneration.MonthID = @MonthID "
                strSQL = strSQL & " and comPkGeneration.BankCode = @BankCode "
                strSQL = strSQL & " and comPkGeneration.DocType = @DocType"
                sqlcmd.CommandText = strSQL
                sqlAdapt.SelectCommand = sqlcmd
                sqlAdapt.Fill(objDs)
                If objDs.Tables(0).Rows.Count > 0 Then
                    With objDs.Tables(0).Rows(0)
                        strCounter = CType(.Item("FieldCounter"), String)
                        strFieldHdrValue = CType(.Item("FieldhdrValue"), String)
                        intPaddingWidth = CType(.Item("PaddingWidth"), Integer)
                        strLocShortName = CType(.Item("LocShortName"), String)
                        If blnIsBank Then
                            strVDocumentNumber = CStr(.Item("DocNoPrefix")) & strbankcode & "/"
                        Else
                            strVDocumentNumber = CStr(.Item("DocNoPrefix")) & strUserDocType & "/"
                        End If
                        ' A one-digit month is padded to two digits, so "4" becomes "04".
                        If intMonthId.Length = 1 Then
                            strVDocumentNumber = strVDocumentNumber & "0" & intMonthId & "/"
                        Else
                            strVDocumentNumber = strVDocumentNumber & intMonthId & "/"
                        End If
                        ' For example, DocNoPrefix "HO", user doc type "PV", month "4", counter 27
                        ' and width 5 give "HOPV/04/00027". A bank document uses the bank code in
                        ' place of "PV".
                        strVDocumentNumber = strVDocumentNumber & strCounter.PadLeft(intPaddingWidth, "0"c)
                    End With

                Else
                    ' If no counter row joins to a location, the result is Nothing, which
                    ' InsertDocument1 rejects.
                    strVDocumentNumber = Nothing
                End If
            Else
                ' For any field other than DocNo, the same date guard and increment run, but the
                ' bare FieldCounter is returned as text without a prefix or padding.
                sqlcmd.CommandType = CommandType.Text
                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.Add("@TableName", strTableName)
                sqlcmd.Parameters.Add("@FieldName", strFieldName)
                sqlcmd.Parameters.Add("@YearID", strYearID)
                sqlcmd.Parameters.Add("@LocationID", strLocationID)
                sqlcmd.Parameters.Add("@MonthID", strMonthID)
                If blnIsBank Then
                    sqlcmd.Parameters.Add("@bankcode", strbankcode)
                    sqlcmd.Parameters.Add("@DocType", "")
                Else
                    sqlcmd.Parameters.Add("@bankcode", "")
                    sqlcmd.Parameters.Add("@DocType", strDocType)
                End If
                strSQL = " Select isnull(max(DocDate),'01/01/2001') as DocDate from comPkGeneration "
                strSQL = strSQL & " where TableName = @TableName and FieldName = @FieldName "
                strSQL = strSQL & " and YearID = @YearID and LocationID= @LocationID and"
                strSQL = strSQL & " MonthID = @MonthID and BankCode = @BankCode and DocType = @DocType"
                sqlcmd.CommandText = strSQL
                recentDate = CDate(sqlcmd.ExecuteScalar())
                If recentDate > dtDocDate Then
                    Throw New ApplicationException("Cannot Create Document before " & dtDocDate.ToString("dd/MM/yyyy"))
                End If
                strSQL = "update comPkGeneration set FieldCounter = FieldCounter + 1,DocDate = '" & dtDocDate.ToString("MM/dd/yyyy") & "' "
                strSQL = strSQL & " where TableName = @TableName and FieldName = @FieldName "
                strSQL = strSQL & " and YearID = @YearID and LocationID= @LocationID and"
                strSQL = strSQL & " MonthID = @MonthID and BankCode = @BankCode and DocType = @DocType"
                sqlcmd.CommandText = strSQL
                checkConnectionInTransaction(sqlcmd)

                If sqlcmd.ExecuteNonQuery() = 0 Then
                    strSQL = " INSERT INTO comPKGeneration"
                    strSQL = strSQL & " (TableName, FieldName, DocType, Fieldhdrvalue, ModuleName, "
                    strSQL = strSQL & " FieldCounter, Paddingwidth, LocationID, YearID, "
                    strSQL = strSQL & " PreFix, PaddingWith, MonthID,  BankCode,DocDate)"
                    strSQL = strSQL & " VALUES "
                    strSQL = strSQL & " (@TableName,@FieldName, @DocType, "
                    strSQL = strSQL & " '', 'fa', "
                    strSQL = strSQL & " '1', '5',  @LocationID , @YearID , "
                    strSQL = strSQL & " '', '0', @MonthID ,  @BankCode,'" & dtDocDate.ToString("MM/dd/yyyy") & "')"
                    sqlcmd.CommandText = strSQL
                    sqlcmd.ExecuteNonQuery()
                End If

                strSQL = " select FieldCounter from comPkGeneration "
                strSQL = strSQL & " where comPkGeneration.TableName = @TableName "
                strSQL = strSQL & " and comPkGeneration.FieldName = @FieldName "
                strSQL = strSQL & " and comPkGeneration.DocType = @DocType"
                strSQL = strSQL & " and comPkGeneration.YearID = @YearID "
                strSQL = strSQL & " and comPkGeneration.LocationID= @LocationID "
                strSQL = strSQL & " and comPkGeneration.MonthID = @MonthID "
                strSQL = strSQL & " and comPkGeneration.BankCode = @BankCode "
                sqlcmd.CommandText = strSQL
                strVDocumentNumber = CType(sqlcmd.ExecuteScalar, String)
            End If

            Return strVDocumentNumber

        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Rewrites an existing document's header and removes all of its child rows so they can be
    ''' posted again. Status is reset to the first mapped status for the doc type, and minimum dates
    ''' become NULL. The function's return value is never assigned, so callers get Nothing.
    ''' </summary>
    Friend Function UpdateDocument(ByVal strDocumentID As String, ByVal dtDueDate As Date, ByVal strUserID As String, ByVal strNarration As String, ByVal strRefNo As String, ByVal dtRefDate As Date, ByVal sqlcmd As SqlCommand, ByVal strIsRecurring As String, ByVal strDocType As String) As String
        Dim objEx As Exception = Nothing
        Dim lngReturn As Long
        Dim strUpdDocumentID As String
        Dim strSQL As String
        Dim strStatus As String
        Try

            ' Picks the status with the lowest StatusLevel above zero mapped to the doc type. No
            ' mapping gives Nothing, which AddCommandParameter sends as "".
            strSQL = "SELECT TOP 1 faDocTypeStatusMapping.Status"
            strSQL = strSQL & " FROM faDocTypeStatusMapping INNER JOIN"
            strSQL = strSQL & " faStatus ON faDocTypeStatusMapping.Status = faStatus.Status"
            strSQL = strSQL & " WHERE (faDocTypeStatusMapping.DocType = @DocType) "
            strSQL = strSQL & " AND (faStatus.StatusLevel > 0)"
            strSQL = strSQL & " ORDER BY faStatus.StatusLevel"
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@DocType", strDocType)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            strStatus = CType(sqlcmd.ExecuteScalar(), String)

            strSQL = " UPDATE faDocuments"
            strSQL = strSQL & " SET RefNo ='" & Replace(strRefNo, "'", "''") & "', "
            strSQL = strSQL & " RefDate = "
            ' gConstMinimumDate means "no date" and is stored as NULL.
            If Not dtRefDate = gConstMinimumDate Then
                strSQL = strSQL & " '" & dtRefDate.ToString("MM/dd/yyyy") & "',"
            Else
                strSQL = strSQL & " NULL,"
            End If
            strSQL = strSQL & " DueDate = "
            If Not dtDueDate = gConstMinimumDate Then
                strSQL = strSQL & " '" & dtDueDate.ToString("MM/dd/yyyy") & "',"
            Else
                strSQL = strSQL & " NULL,"
            End If
            strSQL = strSQL & " Narration = '" & Replace(strNarration, "'", "''") & "', Status = @Status, UserID = @UserID, "
            strSQL = strSQL & " isRecurring = @IsRecurring, SystemDate = getdate()"
            ' LIKE without wildcards compares the DocumentID as plain text. The @DocumentID
            ' parameter added here is reused by every delete that follows.
            strSQL = strSQL & " WHERE (DocumentID LIKE @DocumentID)"
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@Status", strStatus)
            AddCommandParameter(sqlcmd, "@UserID", strUserID)
            AddCommandParameter(sqlcmd, "@IsRecurring", strIsRecurring)
            AddCommandParameter(sqlcmd, "@DocumentID", strDocumentID)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)

            lngReturn = sqlcmd.ExecuteNonQuery()

            ' Child rows are deleted before the ledger lines. Analysis details, analysis and TDS
            ' rows are found through subqueries on faGeneralLedger, so they must go while those
            ' lines still exist.
            strSQL = " delete FROM faTaxDetails"
            strSQL = strSQL & " WHERE DocumentID = @DocumentID"
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            lngReturn = sqlcmd.ExecuteNonQuery()

            strSQL = " delete FaBankDtls"
            strSQL = strSQL & " WHERE DocumentID = @DocumentID"
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            lngReturn = sqlcmd.ExecuteNonQuery()

            ' Analysis details are reached through their analysis rows, which in turn are reached
            ' through the document's ledger lines.
            strSQL = " delete faGLAnalysisDtls where GlAnalysisID in("
            strSQL = strSQL & " select GlAnalysisID from faGlAnalysis where generalLedgerID in("
            strSQL = strSQL & " select generalLedgerID from faGeneralLedger"
            strSQL = strSQL & " where documentid = @DocumentID))"
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            lngReturn = sqlcmd.ExecuteNonQuery()

            strSQL = " delete from faGlAnalysis where generalLedgerID in("
            strSQL = strSQL & " select generalLedgerID from faGeneralLedger"
            strSQL = strSQL & " where documentid = @DocumentID)"
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            lngReturn = sqlcmd.ExecuteNonQuery()

            ' Matching links are removed in both directions, so other documents' links to this one
            ' also go.
            strSQL = " delete faMatchingReference"
            strSQL = strSQL & " WHERE DocumentID = @DocumentID"
            strSQL = strSQL & " or  refDocumentID = @DocumentID"
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            lngReturn = sqlcmd.ExecuteNonQuery()

            strSQL = " delete faTDsDtls where generalLedgerID in("
            strSQL = strSQL & " select generalLedgerID from faGeneralLedger"
            strSQL = strSQL & " where documentid = @DocumentID)"
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            lngReturn = sqlcmd.ExecuteNonQuery()

            strSQL = " delete faTaxDetails"
            strSQL = strSQL & " WHERE DocumentID = @DocumentID"
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            lngReturn = sqlcmd.ExecuteNonQuery()

            ' The ledger lines go last, after everything that is found through them.
            strSQL = " delete fageneralLedger"
            strSQL = strSQL & " WHERE DocumentID = @DocumentID"

            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            lngReturn = sqlcmd.ExecuteNonQuery()

        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Inserts a new faDocuments header and returns its generated number. The initial status
    ''' decides whether the number fills DocNo/DocDate or EntryNo/EntryDate, and GenerateDocNo draws
    ''' it from the matching counter. Opening entries get an "O" prefix. Minimum dates and empty
    ''' references become NULL. A tracking row is written for the new status.
    ''' </summary>
    Friend Function InsertDocument1(ByVal strDocumentID As String, ByVal dtDocDate As Date, ByVal strCompanyID As String, ByVal strLocationID As String, ByVal dtDueDate As Date, ByVal strUserID As String, ByVal strYearID As String, ByVal strMonthID As String, ByVal dtEntryDocDate As Date, ByVal strDocType As String, ByVal strNarration As String, ByVal strRefNo As String, ByVal dtRefDate As Date, ByVal strRefNo1 As String, ByVal dtRefDate1 As Date, ByVal strRefID As String, ByVal strRevDocID As String, ByVal sqlcmd As SqlCommand, ByVal intMonthID As Integer, ByVal blnOpening As Boolean, ByVal strbankcode As String, ByVal strIsRecurring As String) As String
        Dim strVDocumentID As String
        Dim strColName As String
        Dim objEx As Exception = Nothing
        Dim strStatus As String
        Dim strSQL As String
        Try


            strSQL = "SELECT TOP 1 faDocTypeStatusMapping.Status"
            strSQL = strSQL & " FROM faDocTypeStatusMapping INNER JOIN"
            strSQL = strSQL & " faStatus ON faDocTypeStatusMapping.Status = faStatus.Status"
            strSQL = strSQL & " WHERE (faDocTypeStatusMapping.DocType = @DocType) "
            strSQL = strSQL & " AND (faStatus.StatusLevel > 0)"
            strSQL = strSQL & " ORDER BY faStatus.StatusLevel"
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@DocType", strDocType)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            strStatus = CType(sqlcmd.ExecuteScalar(), String)
            ' Status "V" numbers the document in DocNo; any other status, including no mapping,
            ' uses EntryNo.
            If strStatus = "V" Then
                strColName = "DocNo"
            Else
                strColName = "EntryNo"
            End If
            ' The month passed for numbering comes from the document date, not from strMonthID.
            ' Single quotes in the bank code are doubled first.
            strVDocumentID = GenerateDocNo("faDocuments", strColName, strDocType, strYearID, strLocationID, strMonthID, strbankcode.Replace("'", "''"), dtDocDate.Month.ToString, sqlcmd, dtDocDate)
            If blnOpening Then
                strVDocumentID = "O" & strVDocumentID
            End If
            ' "O" & Nothing gives "O", so a missing number is rejected even for opening entries.
            ' The comparisons also cover an empty string.
            If strVDocumentID = "" Or strVDocumentID = "O" Or strVDocumentID Is Nothing Or strVDocumentID = Nothing Then
                Throw New ApplicationException("Doc Type not configured for this Location/Financial Year. Please contact system administrator")
            End If

            strSQL = "INSERT INTO faDocuments"
            strSQL = strSQL & "(DocumentID,DocNo,  DocDate, EntryNo, EntryDate, CompanyID, LocationID, "
            strSQL = strSQL & " DocType,  Status, Narration, Refid,RefNo, RefDate, RefNo1, RefDate1, "
            strSQL = strSQL & " dueDate, userID, YearID, MonthID, RevDocID,isRecurring ) VALUES("
            strSQL = strSQL & "@DocumentID"
            ' Only one number/date pair is filled; the other pair is NULL.
            If strStatus = "V" Then
                strSQL = strSQL & ", @VDocumentID"
                strSQL = strSQL & ", '" & Format(dtDocDate, "MM/dd/yyyy") & "'"
                strSQL = strSQL & ", NULL"
                strSQL = strSQL & ", NULL"
            Else
                strSQL = strSQL & ", NULL"
                strSQL = strSQL & ", NULL"
                strSQL = strSQL & ", @VDocumentID"
                strSQL = strSQL & ", '" & Format(dtDocDate, "MM/dd/yyyy") & "'"
            End If
            strSQL = strSQL & ", @CompanyID"
            strSQL = strSQL & ", @LocationID"
            strSQL = strSQL & ", @DocType"
            strSQL = strSQL & ", @Status"
            strSQL = strSQL & ", '" & ReplaceQuote(strNarration, False) & "'"
            If Not strRefID = "" Then
                strSQL = strSQL & ", @RefID"
            Else
                strSQL = strSQL & ", NULL"
            End If
            ' In VB, an empty string compares equal to Nothing, so an empty reference number is
            ' stored as NULL.
            If Not strRefNo = Nothing Then
                strSQL = strSQL & ", '" & ReplaceQuote(strRefNo, False) & "'"
            Else
                strSQL = strSQL & ", NULL"
            End If
            If Not dtRefDate = gConstMinimumDate Then
                strSQL = strSQL & ", '" & Format(dtRefDate, "MM/dd/yyyy") & "'"
            Else
                strSQL = strSQL & ", NULL"
            End If
            If Not strRefNo1 = Nothing Then
                strSQL = strSQL & ", '" & ReplaceQuote(strRefNo1, False) & "'"
            Else
                strSQL = strSQL & ", NULL"
            End If
            If Not dtRefDate1 = gConstMinimumDate Then
                strSQL = strSQL & ", '" & Format(dtRefDate1, "MM/dd/yyyy") & "'"
            Else
                strSQL = strSQL & ", NULL"
            End If
            If Not dtDueDate = gConstMinimumDate Then
                strSQL = strSQL & ", '" & Format(dtDueDate, "MM/dd/yyyy") & "'"
            Else
                strSQL = strSQL & ", NULL"
            End If
            strSQL = strSQL & ", @UserID"
            strSQL = strSQL & ", @YearID"
            strSQL = strSQL & ", @MonthID"

            ' An empty RevDocID stores NULL, which leaves the new document eligible for reversal
            ' by ReverseDocument.
            If Not strRevDocID = "" Then
                strSQL = strSQL & ", @RevDocID"
            Else
                strSQL = strSQL & ", NULL"
            End If

            strSQL = strSQL & ", @IsRecurring"

            strSQL = strSQL & ") "



            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@DocumentID", strDocumentID)
            AddCommandParameter(sqlcmd, "@VDocumentID", strVDocumentID)
            AddCommandParameter(sqlcmd, "@CompanyID", strCompanyID)
            AddCommandParameter(sqlcmd, "@LocationID", strLocationID)
            AddCommandParameter(sqlcmd, "@DocType", strDocType)
            AddCommandParameter(sqlcmd, "@Status", strStatus)
            AddCommandParameter(sqlcmd, "@RefID", strRefID)
            AddCommandParameter(sqlcmd, "@UserID", strUserID)
            AddCommandParameter(sqlcmd, "@YearID", strYearID)
            AddCommandParameter(sqlcmd, "@MonthID", strMonthID)
            AddCommandParameter(sqlcmd, "@RevDocID", strRevDocID)
            AddCommandParameter(sqlcmd, "@IsRecurring", strIsRecurring)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)

            sqlcmd.ExecuteNonQuery()

            ' The number is assigned before tracking runs. If tracking fails, the Finally block
            ' still throws, so no number is returned.
            InsertDocument1 = strVDocumentID


            UpdateFaDocumentTracking(strDocumentID, strStatus, dtDocDate, strUserID, sqlcmd)

        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Replaces the document's tax rows with the rows of dtTax, numbering SeqNo from 1 in table
    ''' order. Each row gets a new ID from the server.
    ''' </summary>
    Friend Sub InsertTax(ByVal dtTax As DataTable, ByVal sqlcmd As SqlCommand, ByVal strDocID As String)
        Dim objEx As Exception = Nothing
        Dim strTaxID As String
        Dim intCount As Integer
        Dim strSQL As String
        Try

            strSQL = "delete FROM faTaxDetails"
            strSQL = strSQL & " WHERE DocumentID = @DocID"
            sqlcmd.Parameters.Clear()
            AddCommandParameter(sqlcmd, "@DocID", strDocID)
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQL
            checkConnectionInTransaction(sqlcmd)
            sqlcmd.ExecuteNonQuery()
            For intCount = 0 To dtTax.Rows.Count - 1
                With dtTax.Rows(intCount)
                    strTaxID = GetNewGuid(sqlcmd)
                    strSQL = " INSERT INTO faTaxDetails"
                    strSQL = strSQL & " (TaxDetailsID, DocumentID, PurchaseChargeID, TaxableAmt, TaxAmt, TaxFormID,  seqNo ,TaxRate)"
                    strSQL = strSQL & " VALUES("
                    strSQL = strSQL & " @TaxDetailsID"
                    strSQL = strSQL & ", @DocID"
                    strSQL = strSQL & ", @PurchaseChargeID"
                    strSQL = strSQL & ", @TaxableAmt"
                    strSQL = strSQL & ", @TaxAmt"
                    strSQL = strSQL & ", @TaxFormID"
                    ' SeqNo is the row's position in dtTax plus one.
                    strSQL = strSQL & ", " & CStr(intCount + 1) & ""
                    strSQL = strSQL & ", @TaxRate"
                    strSQL = strSQL & ")"
                    sqlcmd.Parameters.Clear()
                    AddCommandParameter(sqlcmd, "@TaxDetailsID", strTaxID.ToString)
                    AddCommandParameter(sqlcmd, "@DocID", strDocID)
                    AddCommandParameter(sqlcmd, "@PurchaseChargeID", .Item("PurchaseChargeID"))
                    AddCommandParameter(sqlcmd, "@TaxableAmt", .Item("TaxableAmt"))
                    AddCommandParameter(sqlcmd, "@TaxAmt", .Item("TaxAmt"))
                    AddCommandParameter(sqlcmd, "@TaxFormID", .Item("TaxFormID"))
                    AddCommandParameter(sqlcmd, "@TaxRate", .Item("TaxRate"))
                    sqlcmd.CommandText = strSQL
                    checkConnectionInTransaction(sqlcmd)
                    sqlcmd.ExecuteNonQuery()
                End With
            Next
        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Attaches each TDS row to the document's ledger line for its account, matching MainAccountID
    ''' too when it is non-empty. A row whose account has no ledger line is skipped without error.
    ''' If several lines match, ExecuteScalar takes the first.
    ''' </summary>
    Friend Sub InsertTDS(ByVal dtTDS As DataTable, ByVal sqlcmd As SqlCommand, ByVal strDocID As String)
        Dim objEx As Exception = Nothing
        Dim strGeneralLedgerID As String
        Dim strSQL As String
        Dim strGLTDSID As String
        Dim strAccountID As String
        Dim strMainAccountID As String
        Dim i As Integer
        Try

            For i = 0 To dtTDS.Rows.Count - 1
                With dtTDS.Rows(i)
                    strGLTDSID = "select cast(GeneralLedgerID as varchar(50)) as GeneralLedgerID from faGeneralLedger where "
                    strGLTDSID = strGLTDSID & "DocumentID =@DocID and "
                    strGLTDSID = strGLTDSID & "AccountID = @AccountID"
                    ' A non-empty main account narrows the lookup. The parameter is added in both
                    ' cases but only referenced when this condition is added.
                    If .Item("MainAccountID") <> "" Then
                        strGLTDSID = strGLTDSID & " And MainAccountID = @MainAccountID"
                    End If

                    sqlcmd.Parameters.Clear()
                    AddCommandParameter(sqlcmd, "@DocID", strDocID)
                    AddCommandParameter(sqlcmd, "@AccountID", .Item("AccountID"))
                    AddCommandParameter(sqlcmd, "@MainAccountID", .Item("MainAccountID"))
                    sqlcmd.CommandType = CommandType.Text
                    sqlcmd.CommandText = strGLTDSID
                    checkConnectionInTransaction(sqlcmd)
                    strGeneralLedgerID = CType(sqlcmd.ExecuteScalar(), String)
                    If Not strGeneralLedgerID Is Nothing Then

                        strSQL = "INSERT INTO faTDsDtls"
                        strSQL = strSQL & "( GeneralLedgerID,  TdsID, TaxableAmt, "
                        strSQL = strSQL & " BasicRate, BasicAmt, "
                        strSQL = strSQL & " SurchargeRate, SurchargeAmt, CESSRATE, CESSAMT, "
                        strSQL = strSQL & "  SeqNo) VALUES("
                        strSQL = strSQL & " @GeneralLedgerID"
                        strSQL = strSQL & ", @TdsID"
                        strSQL = strSQL & ", @TaxableAmt"
                        strSQL = strSQL & ", @BasicRate"
                        strSQL = strSQL & ", @BasicAmt "
                        strSQL = strSQL & ", @SurchargeRate "
                        strSQL = strSQL & ", @SurchargeAmt "
                        strSQL = strSQL & ", @CESSRATE "
                        strSQL = strSQL & ", @CESSAMT "
                        ' SeqNo follows the row's position in dtTax, so a skipped row leaves a gap
                        ' in the numbering.
                        strSQL = strSQL & ", '" & CStr(i + 1) & "' "
                        strSQL = strSQL & " )"
                        sqlcmd.Parameters.Clear()
                        AddCommandParameter(sqlcmd, "@GeneralLedgerID", strGeneralLedgerID)
                        AddCommandParameter(sqlcmd, "@TdsID", .Item("TdsID"))
                        AddCommandParameter(sqlcmd, "@TaxableAmt", .Item("TaxableAmt"))
                        AddCommandParameter(sqlcmd, "@BasicRate", .Item("BasicRate"))
                        AddCommandParameter(sqlcmd, "@BasicAmt", .Item("BasicAmt"))
                        AddCommandParameter(sqlcmd, "@SurchargeRate", .Item("SurchargeRate"))
                        AddCommandParameter(sqlcmd, "@SurchargeAmt", .Item("SurchargeAmt"))
                        AddCommandParameter(sqlcmd, "@CESSRATE", .Item("CESSRATE"))
                        AddCommandParameter(sqlcmd, "@CESSAMT", .Item("CESSAMT"))
                        sqlcmd.CommandType = CommandType.Text
                        sqlcmd.CommandText = strSQL
                        checkConnectionInTransaction(sqlcmd)
                        sqlcmd.ExecuteNonQuery()
                    End If


                End With
            Next

        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Sub



    ''' <summary>
    ''' Reads a document's ledger lines for display on its own connection. It adds account names,
    ''' main-account names and the account type description from comLookUP, and orders the lines by
    ''' SeqNo. When the login location is the document's location, contra lines are hidden.
    ''' Otherwise only the lines posted at the login location are shown, contra lines included.
    ''' </summary>
    Friend Function GetGLDataTable(ByVal strDocID As String, ByVal strLoginLocationID As String, ByVal blnIsLoginLocDocLocSame As Boolean) As DataTable

        Dim strSQL As String = ""
        Dim objDs As New DataSet
        Dim objEx As Exception = Nothing
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDataAccess.dbConnection
        Dim sqlCmd As New SqlCommand
        Dim objAdapt As New SqlDataAdapter
        Try


            strSQL = " "
            strSQL = strSQL & " select GeneralLedgerID,sum(GL.Debit) as Debit, Sum(GL.Credit)as Credit, "
            strSQL = strSQL & " A.AccountName + ' (' + A.AccountCode  + ')' as AccountName, A.AccountID, A.AccountCode, "
            strSQL = strSQL & " isnull(M.AccountName + ' (' + M.AccountCode + ')','') as MainAccountName, M.AccountID MainAccountID, M.AccountCode MainAccountCode, "
            strSQL = strSQL & " comLookUP.DataDesc as AccountTypeName,"
            strSQL = strSQL & " GL.AccountType, GL.DocumentID, sum(isnull(GL.tdsValue,0)) as tdsValue, "
            strSQL = strSQL & " GL.narration, isnull(A.SubType,'') as SubType from fageneralLedger GL "
            strSQL = strSQL & " inner join faChartOfAccounts A on "
            strSQL = strSQL & " GL.AccountID = A.AccountID "
            strSQL = strSQL & " Left join faChartOfAccounts M on "
            strSQL = strSQL & " GL.MainAccountID = M.AccountID "
            strSQL = strSQL & " inner join comLookUP  on  "
            strSQL = strSQL & " comLookUP.LookUpData = GL.AccountType "
            strSQL = strSQL & " where GL.DocumentID = @DocID "
            ' The contra lines flagged by InsertGLDetails for cross-location adjustments are the
            ' ones this condition hides.
            If blnIsLoginLocDocLocSame Then
                strSQL = strSQL & " and GL.isContraEntry=0 "
            Else
                strSQL = strSQL & " and GL.LocationID = @LoginLocationID "
            End If
            AddCommandParameter(sqlCmd, "@DocID", strDocID)
            AddCommandParameter(sqlCmd, "@LoginLocationID", strLoginLocationID)
            ' Grouping includes GeneralLedgerID, so each output row is one ledger line and its
            ' sums equal that line's own amounts.
            strSQL = strSQL & " group by  GeneralLedgerID,A.AccountName + ' (' + A.AccountCode  + ')', "
            strSQL = strSQL & " A.AccountID, A.AccountCode,  "
            strSQL = strSQL & " isnull(M.AccountName + ' (' + M.AccountCode + ')',''), "
            strSQL = strSQL & " M.AccountID, M.AccountCode, "
            strSQL = strSQL & " comLookUP.DataDesc ,"
            strSQL = strSQL & " GL.AccountType, GL.DocumentID, "
            strSQL = strSQL & " GL.narration,GL.seqNo, isnull(A.SubType,'')  order by GL.seqNo"
            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            objAdapt.SelectCommand = sqlCmd
            objAdapt.Fill(objDs, "GLDR")
            ' A copy of the table is returned, so releasing the local DataSet does not affect the
            ' caller.
            GetGLDataTable = objDs.Tables("GLDR").Copy
        Catch objEx
            ' This assignment is overridden by the throw in the Finally block, so the caller
            ' receives the exception rather than Nothing.
            GetGLDataTable = Nothing
        Finally
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
            sqlConn = Nothing
            objDataAccess = Nothing
            sqlCmd = Nothing
            objDs = Nothing
            objAdapt = Nothing
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a document's tax rows with TaxAmt above zero on its own connection, adding the
    ''' charge's code and name and the tax form name. Rows with no matching PurchaseCharge are
    ''' dropped by the inner join. A missing form gives an empty name.
    ''' </summary>
    Friend Function GetTaxDataTable(ByVal strDocID As String) As DataTable

        Dim strSQL As String = ""
        Dim objDs As New DataSet
        Dim objEx As Exception = Nothing
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDataAccess.dbConnection
        Dim sqlCmd As New SqlCommand
        Dim objAdapt As New SqlDataAdapter
        Try

            strSQL = " select T.TaxDetailsID, T.PurchaseChargeID, P.Code as TaxCode, P.Name, "
            strSQL = strSQL & " T.TaxableAmt, T.TaxAmt, T.TaxRate, isnull(C.Name,'') as TaxFormName, T.TaxFormID "
            strSQL = strSQL & " from faTaxDetails T"
            strSQL = strSQL & " inner join PurchaseCharge P on"
            strSQL = strSQL & " T.PurchaseChargeID = P.PurchaseChargeID "
            strSQL = strSQL & " Left join Code C on"
            strSQL = strSQL & " C.CodeID = T.TaxFormID "
            strSQL = strSQL & " where T.DocumentID = @DocID and T.TaxAmt>0"
            AddCommandParameter(sqlCmd, "@DocID", strDocID)

            sqlCmd.Connection = sqlConn
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strSQL

            objAdapt.SelectCommand = sqlCmd
            objAdapt.Fill(objDs, "TAX")
            GetTaxDataTable = objDs.Tables("TAX").Copy
        Catch objEx
            GetTaxDataTable = Nothing
        Finally
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
            sqlConn = Nothing
            objDataAccess = Nothing
            sqlCmd = Nothing
            objDs = Nothing
            objAdapt = Nothing
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the bank branch code for an account ID on a separate connection, outside any
    ''' transaction. No match gives Nothing. Any failure still reaches the caller as an exception,
    ''' because the Finally block throws after the Return Nothing.
    ''' </summary>
    Public Function getBankCode(ByVal strAccountID As Object) As String

        Dim strSQL As String = ""
        Dim objEx As Exception = Nothing
        Dim strBankCode As String

        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDataAccess.dbConnection
        Dim sqlCmd As New SqlCommand

        Try
            strSQL = "select code from fabankbranchmstr where BankBranchID = @BankBranchID  "
            AddCommandParameter(sqlCmd, "@BankBranchID", strAccountID)


            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                strBankCode = CStr(.ExecuteScalar)
            End With

            Return strBankCode
        Catch objEx
            Return Nothing
        Finally
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
            End If
            sqlConn = Nothing
            objDataAccess = Nothing
            sqlCmd = Nothing
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes a finance document by posting a reversal inside the caller's transaction. It reads
    ''' the reversal type and the document's bank code, then calls ReverseDocument. A document whose
    ''' type contains "PBGR" also has its linked PSJV document with status 'V' reversed. The HDR row
    ''' must carry DocType, DocID, intMonthID and the header fields that ReverseDocument reads.
    ''' </summary>
    Public Sub DeleteFaDocument(ByVal dstDeleteDocument As DataSet, ByVal sqlCmd As SqlCommand)
        Dim strDocType As String : Dim strParentDocumentID As String : Dim strReverseDocType As String : Dim intMonthID As String = ""
        Dim dtLoginDate As Date
        Dim objEx As Exception = Nothing
        Dim strRevDocID As String
        Dim strBankCode As String
        Try
            ' The reversal's ID is fixed before any lookup, so the same value reaches
            ' ReverseDocument.
            strRevDocID = GetNewGuid(sqlCmd)
            With dstDeleteDocument.Tables("HDR").Rows(0)
                strReverseDocType = GetRevDocType(CType(.Item("DocType"), String), sqlCmd)
                ' Comparing a Nothing string with "" is already true in VB, so both checks catch a
                ' missing reversal type.
                If strReverseDocType = "" Or strReverseDocType Is Nothing Then
                    Throw New System.ApplicationException("Reversal Document Type Not Found", Nothing)
                End If
                Dim strSQL As String = ""

                strBankCode = ""

                ' The bank code comes from the first ledger line whose account is a bank branch;
                ' no such line leaves it empty.
                strSQL = " SELECT faBankBranchMstr.Code"
                strSQL = strSQL & " FROM faBankBranchMstr INNER JOIN"
                strSQL = strSQL & " faGeneralLedger ON faBankBranchMstr.BankBranchID = faGeneralLedger.AccountID"
                strSQL = strSQL & " WHERE (faGeneralLedger.DocumentID = @DocID)"
                sqlCmd.Parameters.Clear()
                AddCommandParameter(sqlCmd, "@DocID", .Item("DocID"))
                sqlCmd.CommandType = CommandType.Text
                sqlCmd.CommandText = strSQL
                strBankCode = CType(sqlCmd.ExecuteScalar(), String)
                If strBankCode Is Nothing Then
                    strBankCode = ""
                End If


                ReverseDocument(strRevDocID.ToString, strReverseDocType, CType(.Item("intMonthID"), String), sqlCmd, dstDeleteDocument.Tables("HDR"), strBankCode, CStr(dstDeleteDocument.Tables("HDR").Rows(0).Item("DocID")))
                ''If Document is created from PDN Also Reveswe PSJV against it
                If .Item("DocType").ToString.Contains("PBGR") Then
                    ' The related PSJV document is found by RefId equal to this document and
                    ' status 'V'. Only the first one is reversed, and the reversal uses "PSJV" as
                    ' its own type.
                    Dim str As String = ""
                    str = " Select cast(Documentid as varchar(50)) from faDocuments where  DocType='PSJV' and RefId=@DocID"
                    str = str & " and Status='V'"
                    Dim objCmd As SqlCommand
                    ' objCmd is the same object as sqlCmd, so clearing its parameters affects the
                    ' shared command. Setting it to Nothing afterwards only drops the alias.
                    objCmd = sqlCmd
                    objCmd.Parameters.Clear()
                    AddCommandParameter(objCmd, "@DocID", .Item("DocID"))
                    objCmd.CommandType = CommandType.Text
                    objCmd.CommandText = str
                    Dim strDocumentID2 As String
                    strDocumentID2 = CType(objCmd.ExecuteScalar(), String)
                    objCmd = Nothing
                    Dim strRevDocID2 As String
                    strRevDocID2 = GetNewGuid(sqlCmd)
                    Dim strReverseDocType2 As String
                    strReverseDocType2 = "PSJV"
                    ' With no PSJV document found, the ID generated above is not used.
                    If Not IsNothing(strDocumentID2) Then
                        ReverseDocument(strRevDocID2.ToString, strReverseDocType2, CType(.Item("intMonthID"), String), sqlCmd, dstDeleteDocument.Tables("HDR"), strBankCode, strDocumentID2)
                    End If
                End If
            End With
        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Handles the DNCS debit notes whose RefId is this document. Notes with status 'V' are
    ''' reversed with type "RDNV" and no bank code. Notes with status 'S', 'N' or 'A' are set to 'D'
    ''' and tracked. Notes with any other status are left as they are. The header for each reversal
    ''' comes from dstDeleteDocument.
    ''' </summary>
    Public Sub DebitNoteReversalForBillBooking(ByVal strDocid As String, ByVal sqlCmd As SqlCommand, ByVal dstDeleteDocument As DataSet, ByVal dtLoginDate As Date, ByVal strUserID As String)
        Dim dsSJV As New DataSet
        Dim objEx As Exception = Nothing
        Dim sqlAdpt As New SqlDataAdapter
        Dim strRevDocID, str As String
        Dim int As Integer
        Dim strDocStatus As Object
        Try
            str = " select cast(documentid as varchar(50)) as DocumentID, status from fadocuments where DocType='DNCS' and RefId=@RefID"
            sqlCmd.Parameters.Clear()
            AddCommandParameter(sqlCmd, "@RefID", strDocid)
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = str
            End With
            sqlAdpt.SelectCommand = sqlCmd
            ' The notes are loaded into memory before the loop, so no data reader is open on the
            ' connection while the reversals run further commands on it.
            sqlAdpt.Fill(dsSJV, "DNCS")
            For int = 0 To dsSJV.Tables("DNCS").Rows.Count - 1
                With dsSJV.Tables("DNCS").Rows(int)
                    strDocStatus = .Item("Status")
                    If strDocStatus = "V" Then
                        strRevDocID = GetNewGuid(sqlCmd)
                        ReverseDocument(strRevDocID.ToString, "RDNV", CType(dstDeleteDocument.Tables("HDR").Rows(0).Item("intMonthID"), String), sqlCmd, dstDeleteDocument.Tables("HDR"), "", CStr(.Item("Documentid")))
                    ElseIf strDocStatus = "S" OrElse strDocStatus = "N" OrElse strDocStatus = "A" Then
                        ' The status change is written straight to faDocuments and then recorded
                        ' through UpdateFaDocumentTracking with status 'D'.
                        str = " Update Fadocuments set Status='D'"
                        str = str & " where Documentid=@DocumentID"

                        Dim objCmd As SqlCommand
                        objCmd = sqlCmd
                        objCmd.Parameters.Clear()
                        AddCommandParameter(objCmd, "@DocumentID", .Item("DocumentID"))
                        objCmd.CommandType = CommandType.Text
                        objCmd.CommandText = str
                        objCmd.ExecuteNonQuery()
                        objCmd = Nothing
                        ' dtLoginDate is passed as text via CStr, and UpdateFaDocumentTracking
                        ' parses it back with CDate.
                        UpdateFaDocumentTracking(CStr(.Item("DocumentID")), "D", CStr(dtLoginDate), strUserID, sqlCmd)

                    End If
                End With
            Next
        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends a status history row for a document through the shared command. It gets a new ID
    ''' from the server, then inserts the document, status, user and login date. StrLogindate must
    ''' be text that CDate can parse; it is stored as MM/dd/yyyy.
    ''' </summary>
    Public Sub UpdateFaDocumentTracking(ByVal strDocid As String, ByVal strStatus As String, ByVal StrLogindate As String, ByVal strUserID As String, ByVal SqlCmd As SqlCommand)
        Dim objEx As Exception = Nothing
        Dim strTrackingID As String
        Dim str As String
        Try
            str = "Select NEWID()"
            Dim objCmd As SqlCommand
            objCmd = SqlCmd
            objCmd.CommandType = CommandType.Text
            objCmd.CommandText = str
            ' The NEWID query runs without clearing old parameters; they are not referenced by
            ' this query.
            strTrackingID = objCmd.ExecuteScalar.ToString
            objCmd = Nothing
            str = ""
            str = str & " Insert Into FaDocumentTracking(TrackinID, DocumentID, Status, UpdatedBy, LoginDate)"
            ' The column is spelled TrackinID in the table, and the login date goes in as literal
            ' text.
            str = str & " Values(@TrackingID,@DocumentID,@Status,@UpdatedBy,'" & CDate(StrLogindate).ToString("MM/dd/yyyy") & "')"
            objCmd = SqlCmd
            objCmd.Parameters.Clear()
            AddCommandParameter(objCmd, "@TrackingID", strTrackingID)
            AddCommandParameter(objCmd, "@DocumentID", strDocid)
            AddCommandParameter(objCmd, "@Status", strStatus)
            AddCommandParameter(objCmd, "@UpdatedBy", strUserID)
            objCmd.CommandType = CommandType.Text
            objCmd.CommandText = str
            objCmd.ExecuteNonQuery()
            objCmd = Nothing
        Catch objEx
        Finally
            If Not (objEx Is Nothing) Then
                Throw New System.ApplicationException(objEx.Message & vbCrLf & "dsFaCommon:" & objEx.TargetSite.name, Nothing)
            End If
            objEx = Nothing
        End Try
    End Sub

End Module
