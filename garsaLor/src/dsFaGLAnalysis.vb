Imports System.Data.SqlClient
Imports System.Data.SqlTypes
''' <summary>
''' Data-access methods for general-ledger analysis, TDS, bank and matching details. Each public
''' method gets its own connection through DataBaseAccessSystem and fills named tables into a new
''' DataSet. On failure it closes the connection first, then rethrows an ApplicationException
''' carrying the message, the class name and the name of the method that threw.
''' </summary>
Public Class dsFaGLAnalysis


    ''' <summary>
    ''' Returns one DataSet with up to three tables. ANAL holds the analysis rows of one ledger
    ''' account within one document, and is filled only when strDocumentID is not empty. CostCenter
    ''' holds the top-level cost-centre groups, and LOB holds every line of business. With an empty
    ''' document ID the caller still gets the two lookup tables.
    ''' </summary>
    Public Function GetGLAnalysis(ByVal strAccountID As String, ByVal strDocumentID As String) As DataSet
        Dim DtlsCon As SqlConnection
        Dim accessSystem As New DataBaseAccessSystem
        DtlsCon = accessSystem.dbConnection()
        Dim DtlsAdp As New SqlDataAdapter
        Dim ds1Data As New DataSet
        Dim Dtlscmd As New SqlCommand
        ' Any exception lands here through "Catch exp", so the cleanup after the Try block runs
        ' before the exception is rethrown.
        Dim exp As Exception = Nothing
        Dim strSQL As String


        Try


            Dtlscmd.Connection = DtlsCon

            ' A Nothing string also compares equal to "" in VB, so a missing document ID skips
            ' this query too.
            If strDocumentID <> "" Then

                strSQL = " SELECT faGLAnalysis.CostCenterGroupNAme, faGLAnalysis.CostCenterGroupCode, "
                strSQL += " faGLAnalysis.GroupLevel1Code, faGLAnalysis.GroupLevel2Code," & vbTab
                strSQL += " faGLAnalysis.GroupLevel1Name, faGLAnalysis.GroupLevel2Name, "
                strSQL += " " & vbTab & "faGLAnalysis.CostCenterNAme, faGLAnalysis.CostCenterCode, comLineOfBusiness.LOBID,  "
                strSQL += " " & vbTab & "comLineOfBusiness.LOBNAME, faGLAnalysis.Amount,fageneralledger.accountID "
                strSQL += " FROM faGLAnalysis INNER JOIN "
                strSQL += "  faGeneralLedger ON faGLAnalysis.GeneralLedgerID = faGeneralLedger.GeneralLedgerID"
                strSQL += "  INNER JOIN "
                strSQL += "  comLineOfBusiness ON faGLAnalysis.LOBID = comLineOfBusiness.LOBID "
                strSQL += " where faGeneralLedger.DocumentID=@DocumentID"
                strSQL += " and  fageneralledger.accountID=@AccountID"
                ' Sorting by seqno gives the rows a fixed order across calls rather than whatever
                ' order the joins produce.
                strSQL += " order by faGLAnalysis.seqno"
                With Dtlscmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    ' ParamText turns a Nothing argument into an empty string, so AddWithValue
                    ' always receives a string value.
                    .Parameters.AddWithValue("@DocumentID", ParamText(strDocumentID))
                    .Parameters.AddWithValue("@AccountID", ParamText(strAccountID))
                End With
                DtlsAdp.SelectCommand = Dtlscmd
                DtlsAdp.Fill(ds1Data, "ANAL")

            End If
            ' The same command is reused. FillGroupRootElements overwrites its text, but
            ' @DocumentID and @AccountID stay attached and the later queries simply don't
            ' reference them. That call also depends on Dtlscmd.Connection having been set at the
            ' top of the Try block.
            Call FillGroupRootElements(Dtlscmd, "CC", DtlsAdp, ds1Data, "CostCenter")
            ' Casting LobID to varchar(50) gives the LOB table a text key column.
            strSQL = " select Cast(LobID as varchar(50)) as LobID, LobName, ISCOMPANYLOB from ComLineOFBusiness "
            With Dtlscmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = DtlsCon
            End With


            ' Fill opens a closed connection itself and returns it to its prior state, so no
            ' explicit Open is needed in this method.
            If Not IsNothing(Dtlscmd.Connection) Then
                DtlsAdp.SelectCommand = Dtlscmd
                DtlsAdp.Fill(ds1Data, "LOB")
            End If

            ' The result is assigned to the function name before the locals are cleared, so
            ' clearing ds1Data only drops the local reference.
            GetGLAnalysis = ds1Data
            ds1Data = Nothing
            DtlsAdp = Nothing
            Dtlscmd = Nothing
        Catch exp
            ds1Data = Nothing
            DtlsAdp = Nothing
            Dtlscmd = Nothing
        End Try
        ' This runs on both the success and the failure path. It only has an effect when
        ' dbConnection hands back an already open connection, because Fill leaves a closed
        ' connection closed.
        If DtlsCon.State = ConnectionState.Open Then DtlsCon.Close()
        DtlsCon = Nothing
        accessSystem = Nothing
        If Not exp Is Nothing Then
            ' Only the message survives, plus "dsFaGLAnalysis:" and TargetSite's name. TargetSite
            ' is the method where the exception was raised, which can be a framework method deeper
            ' than this one.
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End If
        exp = Nothing

    End Function
    ''' <summary>
    ''' Returns the detail rows, table ANALDtls, under one analysis line. That line is identified by
    ''' seven keys: account, document, line of business, cost-centre group, cost centre and two
    ''' group-level codes, all of which must match exactly. The top-level analysis groups are also
    ''' returned, in table FillAnalGrp. The key columns match those GetGLAnalysis returns in ANAL,
    ''' so a row from there can supply every argument.
    ''' </summary>
    Public Function GetGLAnalysisDtls(ByVal strAccountID As String, ByVal strDocumentID As String, ByVal strCostCenterGroupCode As String, ByVal strCostCenterCode As String, ByVal StrLobID As String, _
            ByVal strGroupLevel1Code As String, ByVal strGroupLevel2Code As String) As DataSet
        Dim DtlsCon As SqlConnection
        Dim accessSystem As New DataBaseAccessSystem
        DtlsCon = accessSystem.dbConnection()
        Dim DtlsAdp As New SqlDataAdapter
        Dim ds1Data As New DataSet
        Dim Dtlscmd As New SqlCommand
        Dim exp As Exception = Nothing
        Dim strSQL As String


        Try
            Dtlscmd.Connection = DtlsCon
            If strDocumentID <> "" Then

                strSQL = " SELECT  "
                strSQL += " faGLAnalysisDtls.AnalysisName,faGLAnalysisDtls.AnalysisCode,"
                strSQL += " faGLAnalysisDtls.DtlsName,faGLAnalysisDtls.DtlsCode,"
                strSQL += " faGLAnalysisDtls.GroupName,faGLAnalysisDtls.GroupCode, fageneralledger.accountID,"
                strSQL += " faGLAnalysis.LOBID, faGLAnalysis.CostCenterGroupCode, faGLAnalysis.CostCenterCode, "
                strSQL += " faGLAnalysis.GroupLevel1Code, faGLAnalysis.GroupLevel2Code,"
                strSQL += " faGLAnalysisDtls.Amount FROM faGLAnalysis INNER JOIN"
                strSQL += " faGeneralLedger ON faGLAnalysis.GeneralLedgerID = faGeneralLedger.GeneralLedgerID INNER JOIN"
                strSQL += " faGLAnalysisDtls ON faGLAnalysis.GLAnalysisID = faGLAnalysisDtls.GLAnalysisID "
                strSQL += " where fageneralledger.accountID=@AccountID"
                strSQL += " and faGeneralLedger.DocumentID=@DocumentID"
                strSQL += " and faGLAnalysis.LOBID=@LobID"
                strSQL += " and faGLAnalysis.CostCenterGroupCode=@CostCenterGroupCode"
                strSQL += " and faGLAnalysis.CostCenterCode=@CostCenterCode"
                strSQL += " and faGLAnalysis.GroupLevel1Code=@GroupLevel1Code"
                ' A stored NULL in any filtered column never equals the bound parameter, so rows
                ' with a NULL key are not returned.
                strSQL += " and faGLAnalysis.GroupLevel2Code=@GroupLevel2Code"
                strSQL += " order by faGLAnalysisDtls.SeqNo"
                With Dtlscmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = DtlsCon
                    .Parameters.AddWithValue("@AccountID", ParamText(strAccountID))
                    .Parameters.AddWithValue("@DocumentID", ParamText(strDocumentID))
                    .Parameters.AddWithValue("@LobID", ParamText(StrLobID))
                    .Parameters.AddWithValue("@CostCenterGroupCode", ParamText(strCostCenterGroupCode))
                    .Parameters.AddWithValue("@CostCenterCode", ParamText(strCostCenterCode))
                    .Parameters.AddWithValue("@GroupLevel1Code", ParamText(strGroupLevel1Code))
                    .Parameters.AddWithValue("@GroupLevel2Code", ParamText(strGroupLevel2Code))
                End With

                If Not IsNothing(Dtlscmd.Connection) Then
                    DtlsAdp.SelectCommand = Dtlscmd
                    DtlsAdp.Fill(ds1Data, "ANALDtls")
                End If
            End If
            ' "an" selects the analysis-group roots, and they are added under the table name
            ' FillAnalGrp. This call runs even when the detail query was skipped.
            Call FillGroupRootElements(Dtlscmd, "an", DtlsAdp, ds1Data, "FillAnalGrp")
            GetGLAnalysisDtls = ds1Data
            ds1Data = Nothing
            DtlsAdp = Nothing
            Dtlscmd = Nothing
        Catch exp
        End Try
        If DtlsCon.State = ConnectionState.Open Then DtlsCon.Close()
        DtlsCon = Nothing
        accessSystem = Nothing
        ' The locals are cleared here for both paths, because the Catch block above is empty.
        ds1Data = Nothing
        DtlsAdp = Nothing
        Dtlscmd = Nothing
        If Not exp Is Nothing Then
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End If
        exp = Nothing

    End Function

    ''' <summary>
    ''' Appends the top-level groups of one group type to dstData under strTableName, using the
    ''' caller's command, adapter and connection. The first half of the union keeps root groups
    ''' (LevelInTree 0) that are not deleted and are the parent of at least one non-deleted group.
    ''' The second half adds root groups marked isQuery 'Y', with no isDeleted filter. UNION drops
    ''' rows found in both halves, and the result is sorted by GroupName.
    ''' </summary>
    Friend Sub FillGroupRootElements(ByVal sqlcmd As SqlCommand, ByVal strGroupTypeCode As String, _
           ByVal SqlAdp As SqlDataAdapter, ByVal dstData As DataSet, ByVal strTableName As String)
        Dim exp As Exception = Nothing
        Try
            Dim strSQL As String
            strSQL = " SELECT GroupCode, GroupName, isQuery, SQLQuery  From faGroup "
            strSQL += " inner Join faGroupTypeMstr on "
            strSQL += " faGroupTypeMstr.GroupTypeID = faGroup.GroupTypeID"
            strSQL += " WHERE (LevelInTree = 0) AND isDeleted = 0 And "
            ' strGroupTypeCode is written into the SQL text between quotes rather than bound as a
            ' parameter. It must therefore be a single code with no quote characters; the callers
            ' here pass the literals "CC" and "an".
            strSQL += " (GroupTypeCode IN ('" & strGroupTypeCode & "')) "
            strSQL += " and (GroupCode IN (SELECT parentcode FROM faGroup where isDeleted = 0 ))"
            strSQL += " union"
            strSQL += " SELECT GroupCode, GroupName, isQuery, SQLQuery  From faGroup  "
            strSQL += " inner Join faGroupTypeMstr on  "
            strSQL += " faGroupTypeMstr.GroupTypeID = faGroup.GroupTypeID "
            strSQL += " WHERE (LevelInTree = 0)  AND "
            strSQL += " (GroupTypeCode IN ('" & strGroupTypeCode & "')) AND  isQuery ='Y'"
            strSQL += " Order By GroupName "
            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            ' With no connection on the command, the fill is skipped silently and the strTableName
            ' table is never created.
            If Not IsNothing(sqlcmd.Connection) Then
                SqlAdp.SelectCommand = sqlcmd
                SqlAdp.Fill(dstData, strTableName)
            End If
        Catch exp
        End Try
        If Not exp Is Nothing Then
            ' The calling method catches this and wraps it again, so the final message ends with
            ' two class:method suffixes.
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End If
        exp = Nothing
    End Sub
    ''' <summary>
    ''' Expands one level of the group tree below StrGrpCode into table Query1. If strIsQuery is
    ''' "Y", the group's own SQL in strSqlQuery is run with its placeholder bound to StrGrpCode. Any
    ''' other value, including "y" or empty, lists the non-deleted child groups by parentcode. The
    ''' child query returns the same four columns as FillGroupRootElements, so each returned row's
    ''' GroupCode, isQuery and SQLQuery can be passed back in for the next level.
    ''' </summary>
    Public Function GetAnal(ByVal StrGrpCode As String, ByVal strIsQuery As String, ByVal strSqlQuery As String, ByVal strLevel As String) As DataSet
        Dim dtlsCon As SqlConnection
        Dim accessSystem As New DataBaseAccessSystem
        dtlsCon = accessSystem.dbConnection()
        Dim dtlsAdp As New SqlDataAdapter
        Dim dsData As New DataSet
        Dim dtlsCmd As New SqlCommand
        Dim exp As Exception = Nothing
        Try
            If strIsQuery = "Y" Then
                With dtlsCmd
                    .CommandType = CommandType.Text
                    ' The stored query may hold its placeholder as a quoted literal, and removing
                    ' the quotes turns it into a real parameter. Example: with strLevel "2", where
                    ' Code = '@GroupCode2' becomes where Code = @GroupCode2. Text without the
                    ' quoted form is left unchanged.
                    strSqlQuery = strSqlQuery.Replace("'@GroupCode" & strLevel & "'", "@GroupCode" & strLevel)
                    .CommandText = strSqlQuery
                    .Connection = dtlsCon
                    ' The parameter is added even when the text has no placeholder; an
                    ' unreferenced parameter is simply unused.
                    .Parameters.AddWithValue("@GroupCode" & strLevel, ParamText(StrGrpCode))
                End With

                If Not IsNothing(dtlsCmd.Connection) Then
                    dtlsAdp.SelectCommand = dtlsCmd
                    dtlsAdp.Fill(dsData, "Query1")
                End If
            Else
                Dim strSQL As String = " SELECT GroupCode, GroupName,isQuery, SQLQuery From faGroup WHERE parentcode=@ParentCode and isDeleted = 0 Order By GroupName"
                With dtlsCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = dtlsCon
                    .Parameters.AddWithValue("@ParentCode", ParamText(StrGrpCode))
                End With

                If Not IsNothing(dtlsCmd.Connection) Then
                    dtlsAdp.SelectCommand = dtlsCmd
                    dtlsAdp.Fill(dsData, "Query1")
                End If
            End If
            GetAnal = dsData
            dsData = Nothing
            dtlsCmd = Nothing
            dtlsAdp = Nothing
        Catch exp
            ' dsData is not cleared on this path, but the rethrow below means the caller never
            ' receives it.
            dtlsCmd = Nothing
            dtlsAdp = Nothing
        End Try
        If dtlsCon.State = ConnectionState.Open Then dtlsCon.Close()
        dtlsCon = Nothing
        accessSystem = Nothing
        If Not exp Is Nothing Then
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End If
        exp = Nothing
    End Function
    ''' <summary>
    ''' Returns table TDS and table TdsType. TDS holds the tax-deduction rows for one ledger account
    ''' in one document: taxable amount plus basic, surcharge and cess rates and amounts. It is
    ''' filled only when StrDocumentID is not empty and is further narrowed by strMainAccountID.
    ''' TdsType lists every TDS master entry with its default rates.
    ''' </summary>
    Public Function GetTdsDetails(ByVal strAccountID As String, ByVal StrDocumentID As String, ByVal strMainAccountID As String) As DataSet
        Dim TDSDtlsCon As SqlConnection
        Dim accessSystem As New DataBaseAccessSystem
        TDSDtlsCon = accessSystem.dbConnection()
        Dim TDSDtlsAdp As New SqlDataAdapter
        Dim ds1Data As New DataSet
        Dim expLocationCmd As New SqlCommand
        Dim exp As Exception = Nothing
        Dim strSQL As String
        Try
            If StrDocumentID <> "" Then
                strSQL = " SELECT  faTdsmstr.TdsName, faTdsmstr.TdsCode, faTdsmstr.TdsID, "
                strSQL += " FaTDSDtls.TaxableAmt, FaTDSDtls.BasicRate, FaTDSDtls.BasicAmt, "
                strSQL += "  FaTDSDtls.SurchargeRate, FaTDSDtls.SurchargeAmt, "
                strSQL += " FaTDSDtls.CESSRATE, FaTDSDtls.CESSAMT, FaTDSDtls.SeqNo,"
                strSQL += " faGeneralLedger.AccountID, MainAccountID"
                strSQL += " FROM FaTDSDtls INNER JOIN"
                strSQL += "  faGeneralLedger ON FaTDSDtls.GeneralLedgerID = faGeneralLedger.GeneralLedgerID INNER JOIN"
                strSQL += "  faTdsmstr ON FaTDSDtls.TdsID = faTdsmstr.TdsID"
                strSQL += " where faGeneralLedger.DocumentID =@DocumentID "
                strSQL += " and faGeneralLedger.AccountID = @AccountID"
                ' Adding the parameters before the command text is set is fine, because they are
                ' only bound when Fill runs.
                expLocationCmd.Parameters.AddWithValue("@DocumentID", ParamText(StrDocumentID))
                expLocationCmd.Parameters.AddWithValue("@AccountID", ParamText(strAccountID))
                ' An empty strMainAccountID selects ledger rows whose main account is NULL, since
                ' comparing with '' would never match NULL. Otherwise only rows with that main
                ' account are returned.
                If strMainAccountID = "" Then
                    strSQL += " and faGeneralLedger.MainAccountID is null"
                Else
                    strSQL += " and faGeneralLedger.MainAccountID = @MainAccountID"
                    expLocationCmd.Parameters.AddWithValue("@MainAccountID", ParamText(strMainAccountID))
                End If
                With expLocationCmd
                    .CommandType = CommandType.Text
                    .Connection = TDSDtlsCon
                    .CommandText = strSQL
                End With
                TDSDtlsAdp.SelectCommand = expLocationCmd
                TDSDtlsAdp.Fill(ds1Data, "TDS")
            End If
            ' The detail parameters stay on the command, but this master query doesn't reference
            ' them.
            strSQL = " SELECT cast(TdsID as varchar(50)) as TdsID, TdsCode, TdsName, AccountID, BasicRate, SurchargeRate, CessRate from  faTdsMstr "

            With expLocationCmd
                .CommandType = CommandType.Text
                .Connection = TDSDtlsCon
                .CommandText = strSQL
            End With

            TDSDtlsAdp.SelectCommand = expLocationCmd
            TDSDtlsAdp.Fill(ds1Data, "TdsType")
            GetTdsDetails = ds1Data
        Catch exp
            ' Setting the result to Nothing has no visible effect, because the exception is
            ' rethrown below.
            GetTdsDetails = Nothing
        End Try
        If TDSDtlsCon.State = ConnectionState.Open Then TDSDtlsCon.Close()
        TDSDtlsCon = Nothing
        accessSystem = Nothing
        TDSDtlsAdp = Nothing
        expLocationCmd = Nothing
        If Not exp Is Nothing Then
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End If
        exp = Nothing
    End Function
    ''' <summary>
    ''' Returns two tables. BankDtls holds the five user-defined fields stored for one account's
    ''' ledger line in a document. BankDtlsMstr holds every row of the master table in BankDtlsID
    ''' order. This method trims strDocumentID, so a whitespace-only ID also skips the detail query.
    ''' </summary>
    Public Function GetBankDtls(ByVal strAccountID As String, ByVal strDocumentID As String) As DataSet
        Dim BnkDtlsCon As SqlConnection
        Dim accessSystem As New DataBaseAccessSystem
        BnkDtlsCon = accessSystem.dbConnection()
        Dim BnkDtlsAdp As New SqlDataAdapter
        Dim ds1Data As New DataSet
        Dim expLocationCmd As New SqlCommand
        Dim exp As Exception = Nothing
        Dim strSQL As String
        Try

            With expLocationCmd
                .CommandType = CommandType.Text
                .Connection = BnkDtlsCon
            End With
            If Trim(strDocumentID) <> "" Then
                ' Convert style 101 renders UDF02 as mm/dd/yyyy text, so the caller receives a
                ' string rather than a date.
                strSQL = " SELECT UDF01, convert(varchar,UDF02,101) as UDF02, UDF03, UDF04, UDF05 FROM FaBankDtls "
                strSQL += " INNER JOIN faGeneralLedger ON "
                strSQL += " FaBankDtls.GeneralLedgerID = faGeneralLedger.GeneralLedgerID"
                strSQL += " Where fageneralledger.accountid=@AccountID "
                strSQL += " and faGeneralLedger.DocumentID=@DocumentID"
                expLocationCmd.CommandText = strSQL
                expLocationCmd.Parameters.AddWithValue("@AccountID", ParamText(strAccountID))
                expLocationCmd.Parameters.AddWithValue("@DocumentID", ParamText(strDocumentID))
                BnkDtlsAdp.SelectCommand = expLocationCmd
                BnkDtlsAdp.Fill(ds1Data, "BankDtls")
            End If
            ' With SELECT *, the returned columns follow the table's schema, so adding a database
            ' column changes this table.
            strSQL = "SELECT * From faBankDtlsMstr Order BY BankDtlsID"
            expLocationCmd.CommandText = strSQL
            BnkDtlsAdp.SelectCommand = expLocationCmd
            BnkDtlsAdp.Fill(ds1Data, "BankDtlsMstr")
            GetBankDtls = ds1Data
            ds1Data = Nothing
            BnkDtlsAdp = Nothing
            expLocationCmd = Nothing
        Catch exp
            ds1Data = Nothing
            BnkDtlsAdp = Nothing
            expLocationCmd = Nothing
        End Try
        If BnkDtlsCon.State = ConnectionState.Open Then BnkDtlsCon.Close()
        BnkDtlsCon = Nothing
        accessSystem = Nothing
        If Not exp Is Nothing Then
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End If
        exp = Nothing
    End Function
    ''' <summary>
    ''' Calls stored procedure spFaShowMatching with the document, account, location and
    ''' main-account IDs, and returns its rows in table Matching.
    ''' </summary>
    Public Function GetMatchingDetails(ByVal StrDocID As String, ByVal strAccountID As String, ByVal strLocationID As String, ByVal strMainAccountID As String) As DataSet
        Dim expTypeCon As SqlConnection
        Dim accessSystem As New DataBaseAccessSystem
        expTypeCon = accessSystem.dbConnection()
        Dim expTypeAdp As New SqlDataAdapter
        Dim ds1Data As New DataSet
        Dim expTypeCmd As New SqlCommand
        Dim exp As Exception = Nothing
        Dim strSQL As String
        Dim ds1Database As New dsMiscelleanous

        Try
            With expTypeCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spFaShowMatching"
                .Connection = expTypeCon
                ' These values are passed as given, without ParamText, so a Nothing argument is
                ' not turned into an empty string here.
                .Parameters.Add(New SqlParameter("@StrDocID", StrDocID))
                .Parameters.Add(New SqlParameter("@AccountID", strAccountID))
                .Parameters.Add(New SqlParameter("@LocationID", strLocationID))
                .Parameters.Add(New SqlParameter("@MainaccountID", strMainAccountID))

                expTypeAdp.SelectCommand = expTypeCmd
                expTypeAdp.Fill(ds1Data, "Matching")
            End With
            ' Assigned before cleanup, so clearing ds1Data below drops only the local reference.
            GetMatchingDetails = ds1Data
        Catch exp
        End Try
        If expTypeCon.State = ConnectionState.Open Then expTypeCon.Close()
        expTypeCon = Nothing
        accessSystem = Nothing
        ds1Data = Nothing
        expTypeAdp = Nothing
        expTypeCmd = Nothing
        If Not exp Is Nothing Then
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End If
        exp = Nothing
    End Function
    ''' <summary>
    ''' Passes all five arguments unchanged to the shared dsFaCommon.GetOutCustSuppDetails, adding
    ''' only this class's exception wrapping.
    ''' </summary>
    Public Function GetOutCustSuppDtls(ByVal strPartyID As String, ByVal strLocationID As String, ByVal strGeneralLedgerID As String, ByVal strIsMatching As String, ByVal strMainAccountID As String) As DataSet
        Dim exp As Exception = Nothing
        Dim ds As DataSet = Nothing
        Try
            ds = dsFaCommon.GetOutCustSuppDetails(strPartyID, strLocationID, strGeneralLedgerID, strIsMatching, strMainAccountID)
        Catch exp
        End Try
        If Not exp Is Nothing Then
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End If
        exp = Nothing
        Return ds
    End Function

    ''' <summary>
    ''' Normalises a value for AddWithValue: Nothing and DBNull become "", and anything else becomes
    ''' its ToString text. Example: a DataRow item holding DBNull yields "", so the query compares
    ''' against an empty string rather than NULL.
    ''' </summary>
    Private Shared Function ParamText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString()
    End Function
End Class
