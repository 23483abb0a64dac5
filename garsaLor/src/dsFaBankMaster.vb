' Data access for a bank-branch master screen: it loads lookup data, saves new bank branches,
' searches them and saves edits. Each public method gets its own connection from
' DataBaseAccessSystem and closes it in Finally. Saves run inside one SqlTransaction, and its
' SqlCommand is passed to the private helpers, so every insert or update they issue commits or
' rolls back together. When the BankMstrFromErpToSnd parameter reads TRUE, a new or edited branch
' is also written to the Snd account tables, and the generated account code is stored on the
' branch's location row so later edits can find it. Every method turns a failure into an
' ApplicationException that carries the original message plus class and method name.
Imports System.Data.SqlClient

''' <summary>
''' Holds no fields; every method works only with its own locals, so an instance keeps no state
''' between calls.
''' </summary>
Public Class dsFaBankMaster
    ''' <summary>
    ''' Builds one DataSet with three named tables: FaCheckParameter (the BankEntryFromERP value for
    ''' this company and location), CMSAccType and FaLocationMstr (the company's active locations).
    ''' Company and location are first turned into their Snd company id and location code, because
    ''' SndIbisParameter is keyed by those.
    ''' </summary>
    Public Function frmFaBankMaster_Load(ByVal strCompany As String, ByVal strLob As String, ByVal strLocation As String) As DataSet
        Dim DsMaster As New DataSet
        ' Declared outside Try so that Catch ex fills this same variable, which lets Finally see
        ' whether a failure occurred and rethrow it wrapped.
        Dim ex As Exception = Nothing
        Dim dbConnection As SqlConnection
        Dim DbManager As New DataBaseAccessSystem
        ' ExecuteScalar below needs an open connection, so the code relies on dbConnection()
        ' returning one that is already open; Finally closes it.
        dbConnection = DbManager.dbConnection()
        Dim sqlCmd As New SqlCommand
        Dim daManager As New SqlDataAdapter
        Try
            With sqlCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
            End With
            Dim strQuery, snd_company, strLocationCode As String
            strQuery = " Select Snd_Com_Id from comcompanymstr Where CompanyId = '" & strCompany.Replace("'", "''") & "'"
            sqlCmd.CommandText = strQuery
            snd_company = sqlCmd.ExecuteScalar()
            strQuery = " Select Code from comlocmstr Where CompanyId = '" & strCompany.Replace("'", "''") & "' And LocationId = '" & strLocation.Replace("'", "''") & "'"
            sqlCmd.CommandText = strQuery
            strLocationCode = sqlCmd.ExecuteScalar()
            ' If either lookup found no row, its variable is Nothing, which concatenates as an
            ' empty string, so the filter becomes Com_Id = '' and FaCheckParameter comes back with
            ' no rows instead of failing.
            strQuery = " Select Param_Value From SndIbisParameter Where Param_Id = 'BankEntryFromERP' And Com_Id = '" & snd_company & "'"
            strQuery = strQuery & " And Loc_Id = '" & strLocationCode & "'"
            sqlCmd.CommandText = strQuery
            daManager.SelectCommand = sqlCmd
            ' The same command and adapter are reused for every Fill. Because the connection is
            ' already open, Fill leaves it open for the next query.
            daManager.Fill(DsMaster, "FaCheckParameter")

            strQuery = " Select ParamValue From comParameter Where ParamName = 'CMSAccType' "
            sqlCmd.CommandText = strQuery
            daManager.SelectCommand = sqlCmd
            daManager.Fill(DsMaster, "CMSAccType")
            ' LocationId is cast to Varchar(50), so the column comes back as text.
            strQuery = "Select LocName, Cast(LocationId As Varchar(50)) As LocationId From comlocmstr Where CompanyId = '" & strCompany.Replace("'", "''") & "' And IsActive = 'Y'"
            sqlCmd.CommandText = strQuery
            daManager.SelectCommand = sqlCmd
            daManager.Fill(DsMaster, "FaLocationMstr")
            ' The return value is taken before Finally runs, so setting DsMaster to Nothing there
            ' does not affect what the caller receives.
            Return DsMaster
        Catch ex
            'throw an application exception
        Finally
            If dbConnection.State = ConnectionState.Open Then dbConnection.Close()
            dbConnection = Nothing
            DbManager = Nothing
            sqlCmd = Nothing
            DsMaster = Nothing
            daManager = Nothing
            If ex IsNot Nothing Then
                ' Example: a SQL error "Invalid object name" arrives as that message, then a new
                ' line, then "dsFaBankMaster:" plus the name of the method where the exception was
                ' raised.
                Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves a new bank branch from the first row of dataTable. If its BankCode is not yet in
    ''' faBankBranchMstr, it inserts the master row, optionally the Snd accounts, then the location
    ''' and chart-of-accounts rows, and commits. It returns a status message, not a flag.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dataTable As DataTable, ByVal strComPany As String, ByVal strLocation As String, ByVal strLOB As String) As String
        Dim ex As Exception = Nothing
        Dim dbConnection As SqlConnection
        Dim DbManager As New DataBaseAccessSystem
        dbConnection = DbManager.dbConnection()

        Dim sqlTrans As SqlTransaction
        Dim sqlCmd As New SqlCommand

        ' BeginTransaction requires an open connection, and every command run on this connection
        ' must carry the transaction, which is why one sqlCmd is shared with all helpers.
        sqlTrans = dbConnection.BeginTransaction()
        ' Stays empty when Snd sync is off, which makes InsertFaBankBranchLocDtls write NULL for
        ' Snd_Acc_Id.
        Dim AccountId As String = ""
        Dim AccountCashBankId As String
        Dim ObjMiscelleanous As New dsMiscelleanous
        With sqlCmd
            .Connection = dbConnection
            .Transaction = sqlTrans
        End With

        Dim strQry1, strsuccess As String
        Dim isInsert As Boolean
        isInsert = False

        Try
            ' Duplicate check by exact code; only row 0 of dataTable is ever read.
            strQry1 = "Select Code From faBankBranchMstr where Code = '" & dataTable.Rows(0).Item("BankCode").ToString.Replace("'", "''") & "'"
            With sqlCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strQry1

                ' ExecuteScalar returns Nothing when no row matches, which is the only case that
                ' inserts.
                If .ExecuteScalar Is Nothing Then
                    ' Order matters: the master insert produces the BankBranchID, and
                    ' InsertIntoSnd produces the account code, and both are needed by
                    ' InsertFaBankBranchLocDtls.
                    AccountCashBankId = InsertFaBankBranchMstr(dataTable, sqlCmd)

                    ' ToUpper makes the check case-insensitive, so "True" or "true" also enables
                    ' the Snd insert.
                    If ObjMiscelleanous.getParameterValue("BankMstrFromErpToSnd").ToUpper = "TRUE" Then
                        AccountId = InsertIntoSnd(dataTable, sqlCmd, strComPany, strLOB, strLocation)
                    End If
                    InsertFaBankBranchLocDtls(dataTable, AccountCashBankId, AccountId, sqlCmd)

                    sqlTrans.Commit()
                    ' Cleared after Commit so that, if anything later throws, Catch does not call
                    ' Rollback on a committed transaction.
                    sqlTrans = Nothing
                    CmdSave_Click = " Data Saved Successfully"

                Else

                    ' Nothing has been written on this path. The transaction is never committed,
                    ' and closing the connection in Finally rolls it back.
                    CmdSave_Click = " Bank Code Already Exist"
                    isInsert = False
                End If
            End With
        Catch ex
            ' Any helper failure lands here, so the master, Snd and location inserts are undone
            ' together.
            If Not sqlTrans Is Nothing Then
                sqlTrans.Rollback()
            End If
            'throw an application exception
        Finally
            If dbConnection.State = ConnectionState.Open Then dbConnection.Close()
            dbConnection = Nothing
            DbManager = Nothing
            sqlCmd = Nothing
            ObjMiscelleanous = Nothing

            If ex IsNot Nothing Then
                Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Creates the bank's account in three Snd tables, SndHoAccountInterface, SndAccounts and
    ''' SNDCASHBANK, all under one generated code, and returns that code. It runs on the caller's
    ''' transactional command, so it takes part in the same commit or rollback.
    ''' </summary>
    Private Function InsertIntoSnd(ByVal dataTable As DataTable, ByVal sqlCmd As SqlCommand, ByVal strCompany As String, ByVal strLob As String, ByVal strLocation As String) As String
        Dim ex As Exception = Nothing
        Dim strAccId, strAccCode, strCode, strCompanyCode, strLocationCode, strBankCode, AccId, strFinalQuery, AccCode As String
        Dim IntVal As Integer

        Dim Code As String = "00000"
        Try

            strFinalQuery = " Select Snd_Com_Id from comcompanymstr Where CompanyId = '" & strCompany.Replace("'", "''") & "'"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strFinalQuery
            End With
            strCompanyCode = sqlCmd.ExecuteScalar()

            ' The location code is looked up from the LocationId column of the first row.
            strFinalQuery = " Select Code from comlocmstr Where CompanyId = '" & strCompany.Replace("'", "''") & "' And LocationId = '" & dataTable.Rows(0).Item("LocationId").ToString.Replace("'", "''") & "'"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strFinalQuery
            End With
            strLocationCode = sqlCmd.ExecuteScalar()
            ' The next number is derived from the highest Acc_Id already stored for this company
            ' and location; SNDCASHBANK.ACC_ID holds earlier AccCode values, so their last five
            ' characters are digits.
            strFinalQuery = " Select Max(Acc_Id) from SndCashBank Where Com_Id = '" & strCompanyCode & "' And Loc_Id = '" & strLocationCode & "'"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strFinalQuery
                ' Max over no rows yields DBNull, so the first account at a location gets 00001.
                If IsDBNull(.ExecuteScalar) = True Then
                    AccId = "00001"
                Else
                    ' ExecuteScalar runs the query a second time here. Example: max "G01200007"
                    ' gives Right 5 = "00007", then 7 + 1 = 8, stored as the string "8".
                    AccId = .ExecuteScalar
                    AccId = Right(AccId, 5)
                    AccId = CDbl(AccId) + 1
                    ' Left-pads with zeros to five digits: Mid("00000", 1, 4) & "8" gives "00008".
                    ' After 99999 the result has six digits, so Mid gets a negative length, raises
                    ' an error and the whole save rolls back.
                    AccId = Mid(Code, 1, Len(Code) - Len(AccId)) & AccId
                End If
            End With
            ' Example: location code "012" with AccId "00008" gives "G01200008".
            AccCode = "G" & strLocationCode & AccId
            ' Called after AccCode is built but before any insert, so the new SNDCASHBANK row does
            ' not affect its own bank code.
            strBankCode = GetBankCode(strLocationCode, sqlCmd)

            ' The user's BankCode goes into ACC_SHORT, and the generated AccCode goes into ACC_ID.
            strFinalQuery = "INSERT INTO SndHoAccountInterface([ACC_ID],[Acc_TYPE] ,[ACC_NAME], [ACC_SHORT], [ACC_INTERFACE], [ACC_ADD1], [ACC_ADD2], [ACC_CITY], [STATE_ID], [CST], [LST], [DLN] ,[IsCredit]) VALUES("
            With dataTable.Rows(0)
                strFinalQuery = strFinalQuery & "'" & AccCode & "', 'G', '" & .Item("BankName").ToString.Replace("'", "''") & "', '"
                strFinalQuery = strFinalQuery & .Item("BankCode").ToString.Replace("'", "''") & "', "
                strFinalQuery = strFinalQuery & " Null , '" & .Item("Address1").ToString.Replace("'", "''") & "', '" & .Item("Address2").ToString.Replace("'", "''") & "', '"
                strFinalQuery = strFinalQuery & .Item("City").ToString.Replace("'", "''") & "', "
                strFinalQuery = strFinalQuery & " Null ,"
                strFinalQuery = strFinalQuery & " Null ,"
                strFinalQuery = strFinalQuery & " Null ,"
                strFinalQuery = strFinalQuery & " Null ,"
                strFinalQuery = strFinalQuery & "0)"
            End With
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strFinalQuery
                .ExecuteNonQuery()
            End With

            ' AccCode fills both ACC_ID and ACC_CODE, and the opening balances start at zero.
            strFinalQuery = "INSERT INTO SndAccounts (LOC_ID,COM_ID, ACC_ID,ACC_CODE, ACC_NAME, ACC_TYPE, OP_BAL, OL_BAL, LST, CST, DLN, TAX_BASE,IsCredit) VALUES("
            strFinalQuery = strFinalQuery & "'" & strLocationCode & "', '" & strCompanyCode & "', '" & AccCode & "', '" & AccCode & "', '"
            strFinalQuery = strFinalQuery & dataTable.Rows(0).Item("BankName").ToString.Replace("'", "''") & "',"
            strFinalQuery = strFinalQuery & "'G',"
            strFinalQuery = strFinalQuery & "0, 0,"
            strFinalQuery = strFinalQuery & " Null ,"
            strFinalQuery = strFinalQuery & " Null ,"
            strFinalQuery = strFinalQuery & " Null ,"
            strFinalQuery = strFinalQuery & "'L' ,"
            strFinalQuery = strFinalQuery & "0)"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strFinalQuery
                .ExecuteNonQuery()
            End With


            ' BANK_Acc stores the user's bank code and BANKCODE stores the per-location sequence
            ' from GetBankCode; ACC_ID links this row to the two account rows above.
            strFinalQuery = "INSERT INTO SNDCASHBANK([LOC_ID],[COM_ID], [BANKCODE], [CASHBANK], [BANK_Acc], [BANKADD1], [BANKADD2], [BANKName], BankAccountType,BankAccount,[ACC_ID]) VALUES("
            strFinalQuery = strFinalQuery & "'" & strLocationCode & "', '" & strCompanyCode & "',"
            strFinalQuery = strFinalQuery & "'" & Trim(strBankCode) & "',"
            strFinalQuery = strFinalQuery & "'B',"
            With dataTable.Rows(0)
                strFinalQuery = strFinalQuery & "'" & .Item("BankCode").ToString.Replace("'", "''") & "',"
                strFinalQuery = strFinalQuery & "'" & .Item("Address1").ToString.Replace("'", "''") & "',"
                strFinalQuery = strFinalQuery & "'" & .Item("Address2").ToString.Replace("'", "''") & "',"
                strFinalQuery = strFinalQuery & "'" & .Item("BankName").ToString.Replace("'", "''") & "',"
                strFinalQuery = strFinalQuery & "'" & .Item("BankAccountType").ToString.Replace("'", "''") & "',"
                strFinalQuery = strFinalQuery & "'" & .Item("AccountNo").ToString.Replace("'", "''") & "',"
                strFinalQuery = strFinalQuery & "'" & AccCode & "')"
            End With
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strFinalQuery
                .ExecuteNonQuery()
            End With
            ' The caller stores this value as Snd_Acc_Id, which is how UpdateSnd later finds these
            ' three rows.
            InsertIntoSnd = AccCode
        Catch ex
            'throw an application exception
        Finally
            If ex IsNot Nothing Then
                ' A wrapped exception thrown here is wrapped again by the caller, which adds a
                ' further line naming this helper.
                Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts the faBankBranchMstr row with a server-generated GUID as BankBranchID and returns
    ''' that GUID as text, so the caller can link the location and chart-of-accounts rows to it.
    ''' </summary>
    Private Function InsertFaBankBranchMstr(ByVal dtTable As DataTable, ByVal sqlCmd As SqlCommand) As String
        Dim ex As Exception = Nothing
        Dim BankBranchID, strFinalQuery As String
        Try

            ' NEWID() is run on the server to get the key before the insert, because the insert
            ' itself returns nothing.
            strFinalQuery = "Select NewID()"
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strFinalQuery

            BankBranchID = sqlCmd.ExecuteScalar.ToString()

            With dtTable.Rows(0)

                strFinalQuery = "INSERT INTO faBankBranchMstr"
                strFinalQuery = strFinalQuery & " (BankBranchID, Name, Code, Address1, Address2, Address3, City, State, Country, Phone, Fax, Email, AccountNo, Pin, BankAccountType, IfscCode)"
                strFinalQuery = strFinalQuery & " VALUES     "
                strFinalQuery = strFinalQuery & " ('" & BankBranchID & "', '" & .Item("BankName").ToString.Replace("'", "''") & "', '"
                strFinalQuery = strFinalQuery & .Item("BankCode").ToString.Replace("'", "''") & "', '"
                strFinalQuery = strFinalQuery & .Item("Address1").ToString.Replace("'", "''") & "', '" & .Item("Address2").ToString.Replace("'", "''") & "', '"
                strFinalQuery = strFinalQuery & .Item("Address3").ToString.Replace("'", "''") & "', '" & .Item("City").ToString.Replace("'", "''") & "', '"
                strFinalQuery = strFinalQuery & .Item("State").ToString.Replace("'", "''") & "', '" & .Item("Country").ToString.Replace("'", "''") & "', '"
                strFinalQuery = strFinalQuery & .Item("Phone").ToString.Replace("'", "''") & "', '" & .Item("Fax").ToString.Replace("'", "''") & "', '"
                strFinalQuery = strFinalQuery & .Item("Email").ToString.Replace("'", "''") & "', '" & .Item("AccountNo").ToString.Replace("'", "''") & "', '"
                strFinalQuery = strFinalQuery & .Item("Pin").ToString.Replace("'", "''") & "', '" & .Item("BankAccountType").ToString.Replace("'", "''") & "','"
                strFinalQuery = strFinalQuery & .Item("IfscCode").ToString.Replace("'", "''") & "')"
            End With

            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strFinalQuery
            sqlCmd.ExecuteNonQuery()

            InsertFaBankBranchMstr = BankBranchID
        Catch ex
            'throw an application exception
        Finally
            If Not ex Is Nothing Then
                Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Links the branch to the row's location in faBankBranchLocDtls and adds a faChartOfAccounts
    ''' entry. Both use the branch GUID, so the account and the branch share one id.
    ''' </summary>
    Private Function InsertFaBankBranchLocDtls(ByVal dtTable As DataTable, ByVal strBankBranchmstrId As String, ByVal strAccountId As String, ByVal sqlCmd As SqlCommand)
        Dim ex As Exception = Nothing
        Dim BankBranchLocID, strFinalQuery As String
        Try
            strFinalQuery = "Select NewID()"
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strFinalQuery

            BankBranchLocID = sqlCmd.ExecuteScalar.ToString

            strFinalQuery = " Insert Into faBankBranchLocDtls (BankBranchID, LocationId, Snd_Acc_Id) "
            strFinalQuery = strFinalQuery & " Values ('" & strBankBranchmstrId & "', '" & dtTable.Rows(0).Item("LocationId").ToString.Replace("'", "''") & "',"
            ' An empty account id means Snd sync was off; the resulting NULL makes UpdateSnd skip
            ' this bank on later edits.
            If strAccountId = "" Then
                strFinalQuery = strFinalQuery & " NULL"
            Else
                strFinalQuery = strFinalQuery & " '" & strAccountId & "'"
            End If
            strFinalQuery = strFinalQuery & " )"

            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strFinalQuery
            sqlCmd.ExecuteNonQuery()

            With dtTable.Rows(0)
                strFinalQuery = "INSERT INTO faChartOfAccounts (AccountID,AccountCode,AccountName,Type, "
                strFinalQuery = strFinalQuery & "AccountType,isCtrlAccount)"
                ' The branch GUID is reused as AccountID, and BankCode and BankName become the
                ' account code and name.
                strFinalQuery = strFinalQuery & " Values('" & strBankBranchmstrId & "',"
                strFinalQuery = strFinalQuery & "'" & .Item("BankCode").ToString.Replace("'", "''") & "', "
                strFinalQuery = strFinalQuery & "'" & .Item("BankName").ToString.Replace("'", "''") & "', "
                strFinalQuery = strFinalQuery & "'B',"
                strFinalQuery = strFinalQuery & "'BANK' ,'0')"
            End With
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strFinalQuery
            sqlCmd.ExecuteNonQuery()

        Catch ex
            'throw an application exception
        Finally

            If Not ex Is Nothing Then
                Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Searches bank branches by any filled-in field of the first row, using substring LIKE matches
    ''' joined with AND, and returns them in a "Find" table ordered by code. Empty fields are
    ''' ignored, and if every field is empty, all branches are returned.
    ''' </summary>
    Public Function cmdFind_Click(ByVal dataTable As DataTable) As DataSet
        Dim strsuccess As String = ""
        Dim DsUM As New DataSet
        Dim ex As Exception = Nothing
        Dim dbConnection As SqlConnection
        Dim DbManager As New DataBaseAccessSystem
        dbConnection = DbManager.dbConnection()
        Dim sqlCmd As New SqlCommand
        Dim daManager As New SqlDataAdapter
        Dim strWhere As String = ""

        Try
            ' Left joins keep banks that have no location row, with null LocName. A bank linked to
            ' several locations appears once per location.
            strsuccess = " Select faBankBranchMstr.Code, faBankBranchMstr.Name, faBankBranchMstr.Address1, faBankBranchMstr.Address2, "
            strsuccess = strsuccess & " faBankBranchMstr.Address3, faBankBranchMstr.City, faBankBranchMstr.State, faBankBranchMstr.Country, "
            strsuccess = strsuccess & " faBankBranchMstr.Phone, faBankBranchMstr.Fax, faBankBranchMstr.Email, AccountNo, faBankBranchMstr.Pin, BankAccountType, LocName, comLocMstr.LocationID, ifscCode "
            strsuccess = strsuccess & " From faBankBranchMstr Left Join faBankBranchLocDtls On "
            strsuccess = strsuccess & " faBankBranchMstr.BankBranchID = faBankBranchLocDtls.BankBranchID Left Join ComLocMstr On "
            strsuccess = strsuccess & " faBankBranchLocDtls.LocationID = comLocMstr.LocationID  "

            With dataTable.Rows(0)
                ' A % or _ typed by the user is not escaped, so it acts as a LIKE wildcard.
                If dataTable.Rows(0).Item("BankCode").ToString <> "" Then
                    strWhere = strWhere & " faBankBranchMstr.Code Like '%" & .Item("BankCode").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("BankName").ToString <> "" Then
                    strWhere = strWhere & " faBankBranchMstr.Name Like '%" & .Item("BankName").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("Address1").ToString <> "" Then
                    strWhere = strWhere & " faBankBranchMstr.Address1 Like '%" & .Item("Address1").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("Address2").ToString <> "" Then
                    strWhere = strWhere & " faBankBranchMstr.Address2 Like '%" & .Item("Address2").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("Address3").ToString <> "" Then
                    strWhere = strWhere & " faBankBranchMstr.Address3 Like '%" & .Item("Address3").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("City").ToString <> "" Then
                    strWhere = strWhere & " faBankBranchMstr.City Like '%" & .Item("City").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("State").ToString <> "" Then
                    strWhere = strWhere & " faBankBranchMstr.State Like '%" & .Item("State").ToString.Replace("'", "''") & "%' and "
                End If

                If dataTable.Rows(0).Item("Country").ToString <> "" Then
                    strWhere = strWhere & " faBankBranchMstr.Country Like '%" & .Item("Country").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("Phone").ToString <> "" Then
                    strWhere = strWhere & " faBankBranchMstr.Phone Like '%" & .Item("Phone").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("Fax").ToString <> "" Then
                    strWhere = strWhere & " Fax Like '%" & .Item("Fax").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("Email").ToString <> "" Then
                    strWhere = strWhere & " Email Like '%" & .Item("Email").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("AccountNo").ToString <> "" Then
                    strWhere = strWhere & " AccountNo Like '%" & .Item("AccountNo").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("Pin").ToString <> "" Then
                    strWhere = strWhere & " Pin Like '%" & .Item("Pin").ToString.Replace("'", "''") & "%' and "
                End If
                If dataTable.Rows(0).Item("BankAccountType").ToString <> "" Then
                    strWhere = strWhere & " BankAccountType Like '%" & .Item("BankAccountType").ToString.Replace("'", "''") & "%' and "
                End If
                ' With a LocationId filter, banks without a location row drop out, because their
                ' joined LocationId is null.
                If dataTable.Rows(0).Item("LocationId").ToString <> "" Then
                    strWhere = strWhere & " comLocMstr.LocationId Like '%" & .Item("LocationId").ToString.Replace("'", "''") & "%' and "
                End If
            End With

            ' Removes the trailing " and " (5 characters). Example: BankCode "SB" gives "
            ' faBankBranchMstr.Code Like '%SB%' and ", which is cut back to end at '%SB%'.
            If strWhere.Length > 0 Then
                strsuccess = strsuccess & " where " & strWhere.Substring(0, strWhere.Length - 5)
            End If
            strsuccess = strsuccess & " Order By faBankBranchMstr.Code"

            With sqlCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strsuccess
                daManager.SelectCommand = sqlCmd
                daManager.Fill(DsUM, "Find")
            End With
            Return DsUM
        Catch ex
            ' Finally still throws the wrapped exception, which replaces this return, so the
            ' caller gets an exception rather than Nothing.
            Return Nothing
        Finally
            If dbConnection.State = ConnectionState.Open Then dbConnection.Close()
            dbConnection = Nothing
            DbManager = Nothing
            sqlCmd = Nothing
            DsUM = Nothing
            daManager = Nothing
            If Not ex Is Nothing Then
                Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing branch, found by its code, from the first row, optionally pushes the new
    ''' name and address to the Snd tables, and commits both together.
    ''' </summary>
    Public Function CmdSaveEdit_Click(ByVal dataTable As DataTable) As String
        Dim ex As Exception = Nothing
        Dim dbConnection As SqlConnection
        Dim DbManager As New DataBaseAccessSystem
        dbConnection = DbManager.dbConnection()

        Dim sqlTrans As SqlTransaction
        Dim sqlCmd As New SqlCommand

        ' Same precondition as CmdSave_Click: the connection must already be open, and sqlCmd
        ' carries this transaction into UpdateSnd.
        sqlTrans = dbConnection.BeginTransaction()
        Dim ObjMiscelleanous As New dsMiscelleanous
        Dim ObjDataSet As New DataSet
        With sqlCmd
            .Connection = dbConnection
            .Transaction = sqlTrans
        End With
        Dim strQry As String

        Try
            strQry = "Update faBankBranchMstr"
            With dataTable.Rows(0)
                strQry = strQry & " Set Name = '" & .Item("BankName").ToString.Replace("'", "''") & "', Address1 = '"
                strQry = strQry & .Item("Address1").ToString.Replace("'", "''") & "', Address2 = '"
                strQry = strQry & .Item("Address2").ToString.Replace("'", "''") & "', Address3 = '"
                strQry = strQry & .Item("Address3").ToString.Replace("'", "''") & "',   City = '"
                strQry = strQry & .Item("City").ToString.Replace("'", "''") & "', State = '"
                strQry = strQry & .Item("State").ToString.Replace("'", "''") & "', Country = '"
                strQry = strQry & .Item("Country").ToString.Replace("'", "''") & "', Phone = '"
                strQry = strQry & .Item("Phone").ToString.Replace("'", "''") & "', Fax = '"
                strQry = strQry & .Item("Fax").ToString.Replace("'", "''") & "', Email= '"
                strQry = strQry & .Item("Email").ToString.Replace("'", "''") & "', AccountNo = '"
                strQry = strQry & .Item("AccountNo").ToString.Replace("'", "''") & "', Pin = '"
                strQry = strQry & .Item("Pin").ToString.Replace("'", "''") & "', BankAccountType = '"
                strQry = strQry & .Item("BankAccountType").ToString.Replace("'", "''") & "',ifscCode='"
                strQry = strQry & .Item("IfscCode").ToString.Replace("'", "''") & "'"
                ' Code is the key and is never changed here. If no branch has this code, zero rows
                ' are updated and the method still reports success.
                strQry = strQry & " Where Code = '" & .Item("BankCode").ToString.Replace("'", "''") & "'"
            End With
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strQry
            sqlCmd.ExecuteNonQuery()
            ' The master update runs first and UpdateSnd runs second; a failure in either rolls
            ' back both.
            If ObjMiscelleanous.getParameterValue("BankMstrFromErpToSnd").ToUpper = "TRUE" Then
                UpdateSnd(dataTable, sqlCmd)
            End If
            sqlTrans.Commit()
            ' Cleared so Catch will not try to roll back a committed transaction.
            sqlTrans = Nothing
            CmdSaveEdit_Click = " Data Saved Successfully"
        Catch ex
            If Not sqlTrans Is Nothing Then
                sqlTrans.Rollback()
            End If
        Finally
            If dbConnection.State = ConnectionState.Open Then dbConnection.Close()
            dbConnection = Nothing
            DbManager = Nothing
            sqlCmd = Nothing
            ObjMiscelleanous = Nothing
            If ex IsNot Nothing Then
                Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Copies the edited name and address onto the Snd account rows of this bank, located through
    ''' the Snd_Acc_Id stored by CmdSave_Click. It does nothing if the bank was saved while Snd sync
    ''' was off.
    ''' </summary>
    Private Sub UpdateSnd(ByVal dataTable As DataTable, ByVal sqlCmd As SqlCommand)
        Dim ex As Exception = Nothing
        Dim AccId, strFinalQuery As String
        Try
            strFinalQuery = " Select Snd_ACC_ID From FaBankBranchMstr Inner Join faBankBranchLocDtls On "
            strFinalQuery = strFinalQuery & " FaBankBranchMstr.BankBranchID = faBankBranchLocDtls.BankBranchID "
            strFinalQuery = strFinalQuery & " Where FaBankBranchMstr.Code = '" & dataTable.Rows(0).Item("BankCode").ToString.Replace("'", "''") & "'"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strFinalQuery
                ' ExecuteScalar takes only the first row; if the bank has several location rows,
                ' only one account id is used.
                Dim objAccId As Object = .ExecuteScalar
                ' Nothing means no location row was found, and DBNull means the row was saved
                ' without an Snd account. In both cases no Snd table is touched.
                If Not objAccId Is Nothing AndAlso Not IsDBNull(objAccId) Then
                    AccId = objAccId
                    strFinalQuery = " Update SndHoAccountInterface Set "
                    With dataTable.Rows(0)
                        strFinalQuery = strFinalQuery & " Acc_Name = '" & .Item("BankName").ToString.Replace("'", "''") & "', Acc_Add1 = '" & .Item("Address1").ToString.Replace("'", "''") & "', "
                        strFinalQuery = strFinalQuery & " Acc_Add2 = '" & .Item("Address2").ToString.Replace("'", "''") & "', Acc_City = '" & .Item("City").ToString.Replace("'", "''") & "' "
                    End With
                    ' Acc_Id matches because InsertIntoSnd wrote the same AccCode into all three
                    ' Snd tables.
                    strFinalQuery = strFinalQuery & " Where Acc_Id = '" & AccId & "'"
                    .CommandType = CommandType.Text
                    .CommandText = strFinalQuery
                    .ExecuteNonQuery()
                    strFinalQuery = " Update SndAccounts Set Acc_Name = '" & dataTable.Rows(0).Item("BankName").ToString.Replace("'", "''") & "' Where Acc_Id = '" & AccId & "'"
                    .CommandType = CommandType.Text
                    .CommandText = strFinalQuery
                    .ExecuteNonQuery()
                    ' BANKCODE and BANK_Acc are left as they are, since the bank code cannot
                    ' change on edit.
                    strFinalQuery = " Update SndCashBank Set BankName = '" & dataTable.Rows(0).Item("BankName").ToString.Replace("'", "''") & "', BankAdd1 ='" & dataTable.Rows(0).Item("Address1").ToString.Replace("'", "''") & "', "
                    strFinalQuery = strFinalQuery & "  BankAdd2 = '" & dataTable.Rows(0).Item("Address2").ToString.Replace("'", "''") & "', BankAccountType = '" & dataTable.Rows(0).Item("BankAccountType").ToString.Replace("'", "''") & "' Where Acc_Id = '" & AccId & "'"

                    .CommandType = CommandType.Text
                    .CommandText = strFinalQuery
                    .ExecuteNonQuery()
                End If
            End With
        Catch ex
            'throw an application exception
        Finally
            If ex IsNot Nothing Then
                Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns the next per-location bank code for SNDCASHBANK as text: one more than the highest
    ''' numeric BANKCODE at that location, zero-padded to two characters when it is below 10, or
    ''' "01" when none exists.
    ''' </summary>
    Private Function GetBankCode(ByVal StrLocId As String, ByVal SqlCmd As SqlCommand) As String
        Dim ex As Exception = Nothing
        Dim DaSnd As New SqlDataAdapter
        Dim DsTemp As DataSet
        Dim strQuery As String

        Try

            DsTemp = New DataSet
            ' Every BANKCODE at the location must convert to INT, otherwise the query fails and
            ' the save rolls back.
            strQuery = "select MAX(CAST(BANKCODE AS INT)) as BANKCODE from SNDCASHBANK where LOC_ID='" & Trim(StrLocId) & "'"

            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strQuery
                ' MAX over no rows gives DBNull. Otherwise the same query is run again through the
                ' adapter to read the value.
                If IsDBNull(.ExecuteScalar) = True Then
                    GetBankCode = "01"
                    Exit Function
                End If

                DaSnd.SelectCommand = SqlCmd
                DaSnd.Fill(DsTemp, "ExsistInfo")
            End With

            If DsTemp.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(DsTemp.Tables(0).Rows(0).Item("BANKCODE")) Then
                    ' Example: a max of 7 gives 8, which becomes "08"; a max of 12 gives "13"
                    ' unchanged.
                    GetBankCode = DsTemp.Tables(0).Rows(0).Item("BANKCODE") + 1
                    If CDbl(GetBankCode) <= 9 Then GetBankCode = CStr(0) + GetBankCode
                Else
                    GetBankCode = "01"
                End If
            Else
                GetBankCode = "01"
            End If

        Catch ex
            'throw an application exception
        Finally
            ' This only clears the local parameter; the caller's command object stays in use for
            ' the remaining inserts.
            SqlCmd = Nothing
            DaSnd = Nothing
            If Not ex Is Nothing Then
                Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try

    End Function
End Class
