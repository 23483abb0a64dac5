' Supports a mapping of document type and location pairs to debit and credit accounts. Fillcombo
' loads the lookup lists, cmdView_Click reads existing rows of faSndElementMappingStock filtered
' by any chosen values, and CmdSave_Click writes one row of fachargesmstr. Each method gets its
' own DataBaseAccessSystem connection, runs plain-text SQL and closes the connection in Finally. A
' caught error is kept in a local and rethrown from Finally as an ApplicationException carrying
' the message, the class name and the failing method's name. Callers therefore see that exception
' rather than the Nothing that the Catch returns.
Imports System.Data
Imports System.Data.SqlClient

Public Class dsElementMapping
    ''' <summary>
    ''' Fills one DataSet with five lookup tables: DocType, DocLocation, AccountLocation,
    ''' DebitAccount and CreditAccount. A single command and adapter are reused, and only the SQL
    ''' text changes between fills. Each Fill adds a new table under its own name, so the table
    ''' names are what callers bind to.
    ''' </summary>
    Public Function Fillcombo() As DataSet
        Dim strSql As String = ""
        Dim dstCombo As New DataSet
        Dim ex As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        ' The same connection serves every query below. The adapter opens it for a Fill when it is
        ' closed, and Finally closes it if it is still open.
        Dim SqlCon As SqlConnection = objDBA.dbConnection
        Dim cmdselect As New SqlCommand
        Dim sdaselect As New SqlDataAdapter
        Try
            strSql = "select doctype as DocTypeID , description as DocTypeDescription from fadoctypemstr"
            With cmdselect
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sdaselect.SelectCommand = cmdselect
            sdaselect.Fill(dstCombo, "DocType")

            ' The location list is read twice under different column aliases. This makes the
            ' document location list and the account location list separate tables that can be
            ' bound and selected independently.
            strSql = "select loc_id as DocLocationID, loc_name as DocLocationName from sndholocation"
            With cmdselect
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sdaselect.SelectCommand = cmdselect
            sdaselect.Fill(dstCombo, "DocLocation")

            strSql = " select loc_id as AccountLocationID, loc_name as AccountLocationName from sndholocation "
            With cmdselect
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sdaselect.SelectCommand = cmdselect
            sdaselect.Fill(dstCombo, "AccountLocation")

            ' AccountID is cast to varchar(100) here and in cmdView_Click. The IDs in the lists
            ' are therefore strings that match the mapping grid's string columns and the VarChar
            ' filter parameters.
            strSql = "select cast(AccountID as varchar(100)) as DebitAccountID, accountName as DebitAccountName from fachartofaccounts"
            With cmdselect
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sdaselect.SelectCommand = cmdselect
            sdaselect.Fill(dstCombo, "DebitAccount")

            strSql = "select cast(AccountID as varchar(100)) as CreditAccountID, accountName as CreditAccountName from fachartofaccounts"
            With cmdselect
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sdaselect.SelectCommand = cmdselect
            sdaselect.Fill(dstCombo, "CreditAccount")

            ' The reference returned here is already captured, so setting dstCombo to Nothing in
            ' Finally does not change what the caller receives.
            Return dstCombo

        Catch ez As Exception
            ' Any failure discards the partly filled DataSet. The exception is kept in ex so
            ' Finally can release the objects first and then rethrow it.
            dstCombo = Nothing
            ex = ez
            Return Nothing
        Finally
            If SqlCon.State = ConnectionState.Open Then SqlCon.Close()
            SqlCon = Nothing
            objDBA = Nothing
            cmdselect = Nothing
            dstCombo = Nothing
            sdaselect = Nothing

            If Not ex Is Nothing Then
                ' Throwing from Finally replaces the pending Return. The caller receives an
                ' ApplicationException whose message is the original text, a line break, then the
                ' class name and the name of the method that failed.
                Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns one table named View holding the mapping rows joined to their lookup names, narrowed
    ''' by each argument that is not empty. An empty string or Nothing leaves that column
    ''' unfiltered, because VB compares Nothing equal to "". Five empty arguments therefore return
    ''' every mapping.
    ''' </summary>
    Public Function cmdView_Click(ByVal strDoctypeView As String, ByVal strDoclocationView As String, ByVal strAccountlocationView As String, ByVal strDebitAccountView As String, ByVal strCreditAccountView As String) As DataSet
        Dim strSql As String = ""
        Dim dstView As New DataSet
        Dim ex As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim SqlCon As SqlConnection = objDBA.dbConnection
        Dim cmdselect As New SqlCommand
        Dim sdaselect As New SqlDataAdapter
        Try
            strSql = " SELECT faSndElementMappingStock.DocType AS DocTypeID, faDocTypeMstr.Description AS DocTypeDescription,  "
            strSql = strSql & " faSndElementMappingStock.DocLocID AS DocLocationID, SndHoLocation.LOC_NAME AS DocLocationName,"
            strSql = strSql & " faSndElementMappingStock.AccLocID as AccLocationID, SndHoLocation_1.LOC_NAME AS AccLocationName, "
            strSql = strSql & " cast (faSndElementMappingStock.DebitAccountID as varchar(100)) as DebitAccountID ,faChartOfAccounts.AccountName AS DebitAccountName, "
            strSql = strSql & " cast (faSndElementMappingStock.CreditAccountID as varchar(100)) as CreditAccountID ,faChartOfAccounts_1.AccountName AS CreditAccountName "
            ' The joins are nested, so the ON clauses resolve inside out. faDocTypeMstr joins the
            ' mapping first, then SndHoLocation on the document location, then faChartOfAccounts
            ' on the debit account. The _1 aliases then bring in the credit account name and the
            ' account location name. All joins are inner, so a mapping with no lookup row for its
            ' document type, either location or either account is left out.
            strSql = strSql & " FROM faChartOfAccounts INNER JOIN SndHoLocation INNER JOIN faSndElementMappingStock INNER JOIN"
            strSql = strSql & " faDocTypeMstr ON faSndElementMappingStock.DocType = faDocTypeMstr.DocType ON "
            strSql = strSql & " SndHoLocation.LOC_ID = faSndElementMappingStock.DocLocID ON "
            strSql = strSql & " faChartOfAccounts.AccountID = faSndElementMappingStock.DebitAccountID INNER JOIN "
            strSql = strSql & " faChartOfAccounts faChartOfAccounts_1 ON faSndElementMappingStock.CreditAccountID = faChartOfAccounts_1.AccountID INNER JOIN "
            strSql = strSql & " SndHoLocation SndHoLocation_1 ON faSndElementMappingStock.AccLocID = SndHoLocation_1.LOC_ID "
            ' The base where clause matches every row, so only the filters added below narrow
            ' the result.
            strSql = strSql & " where 1 = 1  "

            ' Each filter appends its own AND clause together with a matching parameter, which
            ' keeps the text and the parameter list in step. For example, strDoctypeView = "X"
            ' with the other arguments empty ends the SQL with "and
            ' faSndElementMappingStock.DocType = @DocType" and adds one parameter holding X.
            If strDoctypeView <> "" Then
                strSql = strSql & " and faSndElementMappingStock.DocType = @DocType "
                cmdselect.Parameters.Add("@DocType", SqlDbType.VarChar).Value = strDoctypeView
            End If

            If strDoclocationView <> "" Then
                strSql = strSql & " and faSndElementMappingStock.DocLocID = @DocLocID "
                cmdselect.Parameters.Add("@DocLocID", SqlDbType.VarChar).Value = strDoclocationView
            End If

            If strAccountlocationView <> "" Then
                strSql = strSql & " and faSndElementMappingStock.AccLocID = @AccLocID "
                cmdselect.Parameters.Add("@AccLocID", SqlDbType.VarChar).Value = strAccountlocationView
            End If

            If strDebitAccountView <> "" Then
                strSql = strSql & " and faSndElementMappingStock.DebitAccountID = @DebitAccountID "
                cmdselect.Parameters.Add("@DebitAccountID", SqlDbType.VarChar).Value = strDebitAccountView
            End If

            If strCreditAccountView <> "" Then
                strSql = strSql & " and faSndElementMappingStock.CreditAccountID = @CreditAccountID "
                cmdselect.Parameters.Add("@CreditAccountID", SqlDbType.VarChar).Value = strCreditAccountView
            End If

            ' The parameters were added above while the SQL was still being built. They stay on
            ' the command, so setting the text last is enough.
            With cmdselect
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sdaselect.SelectCommand = cmdselect
            sdaselect.Fill(dstView, "View")

            Return dstView

        Catch ez As Exception
            ex = ez
            Return Nothing
        Finally
            If SqlCon.State = ConnectionState.Open Then SqlCon.Close()
            SqlCon = Nothing
            objDBA = Nothing
            cmdselect = Nothing
            dstView = Nothing
            sdaselect = Nothing

            If Not ex Is Nothing Then
                Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Saves the first row of the faChargesTable table into fachargesmstr inside one transaction:
    ''' it inserts when ChargeID is DBNull and updates otherwise. Other rows of that table are not
    ''' read. Returns the success text, or a duplicate message after rolling back.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet) As String

        Dim strSql As String = ""
        Dim strErrorMsg As String
        Dim intRowAffected As Integer
        Dim GenChargeID As Guid
        Dim strChargeID As String
        Dim ex As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim SqlCon As SqlConnection = objDBA.dbConnection
        ' BeginTransaction is called at once, so dbConnection must return a connection that is
        ' already open. Every command below is enlisted in this transaction.
        Dim objTrans As SqlTransaction = SqlCon.BeginTransaction
        Dim cmdSave As New SqlCommand
        intRowAffected = 0

        Try
            strSql = ""
            With cmdSave
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = objTrans
            End With
            Dim dr As DataRow
            dr = dstFlx.Tables("faChargesTable").Rows(0)
            If IsDBNull(dr("ChargeID")) = True Then
                cmdSave.Parameters.Clear()
                ' The new key comes from the server's newid(). It is read back as a Guid and later
                ' sent in its string form.
                cmdSave.CommandText = "Select newid()"
                GenChargeID = cmdSave.ExecuteScalar()
                ' A new charge is refused when an existing row already has the same ProductTypeID,
                ' AccountID and PurchaseChargeID. intRowAffected holds that count, not a number of
                ' changed rows.
                strSql = "select count(*) from fachargesmstr"
                strSql = strSql & " where ProductTypeID = @ProductTypeID and "
                strSql = strSql & " AccountID = @AccountID and "
                strSql = strSql & " PurchaseChargeID = @PurchaseChargeID"
                cmdSave.Parameters.Clear()
                cmdSave.CommandText = strSql
                cmdSave.Parameters.Add("@PurchaseChargeID", SqlDbType.VarChar).Value = dr("PurchaseChargeID")
                cmdSave.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = dr("AccountID")
                cmdSave.Parameters.Add("@ProductTypeID", SqlDbType.VarChar).Value = dr("ProductTypeID")
                intRowAffected = cmdSave.ExecuteScalar()
                If intRowAffected < 1 Then
                    ' DocType is written as an empty string, and DebitCredit takes the row's
                    ' TypeID column.
                    strSql = "insert into fachargesmstr"
                    strSql = strSql & " (ChargeID, DocType, DebitCredit, PurchaseChargeID, AccountID, ProductTypeID) values"
                    strSql = strSql & " (@ChargeID,'', @DebitCredit, @PurchaseChargeID, @AccountID, @ProductTypeID) "
                    cmdSave.Parameters.Clear()
                    cmdSave.CommandText = strSql
                    cmdSave.Parameters.Add("@ChargeID", SqlDbType.VarChar).Value = GenChargeID.ToString
                    cmdSave.Parameters.Add("@PurchaseChargeID", SqlDbType.VarChar).Value = dr("PurchaseChargeID")
                    cmdSave.Parameters.Add("@DebitCredit", SqlDbType.VarChar).Value = dr("TypeID")
                    cmdSave.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = dr("AccountID")
                    cmdSave.Parameters.Add("@ProductTypeID", SqlDbType.VarChar).Value = dr("ProductTypeID")
                    cmdSave.ExecuteNonQuery()
                Else
                    ' The duplicate path rolls back and jumps to errDetect, skipping Commit and
                    ' the success message. The method then returns this text without throwing.
                    strErrorMsg = "duplicate entries not allowed"
                    objTrans.Rollback()
                    GoTo errDetect
                End If
            Else
                strSql = "select count(*) from fachargesmstr"
                strSql = strSql & " where ProductTypeID = @ProductTypeID and "
                strSql = strSql & " AccountID = @AccountID and "
                ' The edited row's own ChargeID is excluded from the count, so saving a row
                ' unchanged does not clash with itself. For example, if row A is saved while row B
                ' already holds the same three values, the count is 1 and the update is refused.
                strSql = strSql & " PurchaseChargeID = @PurchaseChargeID and ChargeID != @ChargeID"
                cmdSave.Parameters.Clear()
                cmdSave.CommandText = strSql
                cmdSave.Parameters.Add("@PurchaseChargeID", SqlDbType.VarChar).Value = dr("PurchaseChargeID")
                cmdSave.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = dr("AccountID")
                cmdSave.Parameters.Add("@ProductTypeID", SqlDbType.VarChar).Value = dr("ProductTypeID")
                cmdSave.Parameters.Add("@ChargeID", SqlDbType.VarChar).Value = dr("ChargeID")
                intRowAffected = cmdSave.ExecuteScalar()
                If intRowAffected < 1 Then
                    strChargeID = dr("ChargeID")
                    strSql = "update fachargesmstr set DebitCredit =  @DebitCredit, "
                    strSql = strSql & " DocType = '', PurchaseChargeID = @PurchaseChargeID, AccountID = @AccountID,"
                    strSql = strSql & " ProductTypeID = @ProductTypeID where ChargeID = @ChargeID"
                    cmdSave.Parameters.Clear()
                    cmdSave.CommandText = strSql
                    cmdSave.Parameters.Add("@PurchaseChargeID", SqlDbType.VarChar).Value = dr("PurchaseChargeID")
                    cmdSave.Parameters.Add("@DebitCredit", SqlDbType.VarChar).Value = dr("TypeID")
                    cmdSave.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = dr("AccountID")
                    cmdSave.Parameters.Add("@ProductTypeID", SqlDbType.VarChar).Value = dr("ProductTypeID")
                    cmdSave.Parameters.Add("@ChargeID", SqlDbType.VarChar).Value = strChargeID
                    cmdSave.ExecuteNonQuery()
                Else
                    strErrorMsg = "Cannot alter. Duplicate entry!"
                    objTrans.Rollback()
                    GoTo errDetect
                End If
            End If
            dr = Nothing
            ' Commit is reached only after the insert or update has run. Both duplicate branches
            ' leave through errDetect instead.
            objTrans.Commit()
            strErrorMsg = "Data saved successfully"
errDetect:

        Catch ez As Exception
            ' Any database error rolls back the transaction. The Error text set here is not
            ' returned, because Finally rethrows.
            objTrans.Rollback()
            strErrorMsg = "Error"
            ex = ez

        Finally
            If SqlCon.State = ConnectionState.Open Then SqlCon.Close()
            SqlCon = Nothing
            objTrans = Nothing
            objDBA = Nothing
            cmdSave = Nothing
            If Not ex Is Nothing Then
                Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
        ' This line is reached only without an exception. The result is the success text or one of
        ' the two duplicate messages.
        Return strErrorMsg
    End Function

End Class
