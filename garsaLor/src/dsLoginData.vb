' Reads login-time lookups and settings from a SQL Server database through SqlClient, and checks a
' user's login through a stored procedure. Most methods take a connection from
' DataBaseAccessSystem.dbConnection, run one or more queries, and return a DataSet or a string.
' They then close the connection if it is still open. A caught error is held in a local until
' after that close, then rethrown as an ApplicationException carrying the message, this class's
' name and the name of the method that raised it. Twelve methods use the shared field below and
' set it to Nothing when they finish; six others create their own DataBaseAccessSystem.
Imports System.Data.OleDb
Public Class dsLoginData
    ''' <summary>
    ''' Shared connection source for twelve of the methods. Each of them assigns Nothing to this
    ''' field before returning, so on a given instance the field stays set only until the first of
    ''' those calls completes.
    ''' </summary>
    Public objdbas As New DataBaseAccessSystem

    ''' <summary>
    ''' Returns the ParamValue stored under the name gstrQueryBuildPath in ComParameter, taken from
    ''' the first row returned. If no row exists, or nothing was filled because the connection is
    ''' Nothing, indexing Tables(0).Rows(0) throws. The broad catch below turns that into an
    ''' ApplicationException rather than returning an empty path.
    ''' </summary>
    Public Function GetQueryBuilderPath() As String
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Dim spQueryBuildPath As String
        Try
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = "select ParamValue from ComParameter WHERE ParamName='gstrQueryBuildPath'"
                .Connection = cnSQL
                ' Fill opens a closed connection itself and restores its earlier state afterwards,
                ' so this step works whether or not dbConnection hands back an open connection.
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = cmdToExecute
                    apdter.Fill(ds, "Mytable")
                End If
            End With
            spQueryBuildPath = CType(ds.Tables(0).Rows(0)("ParamValue"), String)
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As Exception
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
            err = exp
        End Try
        ' The close runs on both the success and the failure path because the catch only records
        ' the error. It has to stay before the throw below, or a failure would leave the
        ' connection open.
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            ' err.TargetSite is the method in which the exception was first raised, so the
            ' appended name may be a library method rather than one of this class's. The CrLf puts
            ' it on its own line below the message.
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return spQueryBuildPath
    End Function
    ''' <summary>
    ''' Reports the database and server names of the connection returned by dbConnection through the
    ''' two ByRef arguments; no query runs, and the function declares no return type. The catch
    ''' rethrows at once with only the message, so on that path the close below is skipped.
    ''' </summary>
    Public Function GetDBDetails(ByRef StrDBName As String, ByRef StrServerName As String)
        Dim err As Exception = Nothing
        Dim dbAccessSystem As New DataBaseAccessSystem
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = dbAccessSystem.dbConnection()
        Try
            StrDBName = cnSQL.Database
            StrServerName = cnSQL.DataSource
        Catch exp As Exception
            Throw New ApplicationException(exp.Message)
        End Try
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        dbAccessSystem = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function

    ''' <summary>
    ''' Builds one DataSet of named tables: Mytable holds the company list, Mytable1 the start
    ''' dates, Mytable2 the Auto_DocNumber setting, Mytable3 the company LOB id, and ServerDate is
    ''' added only when enabled. The same command and adapter are reused, with CommandText swapped
    ''' before each Fill, so every Fill adds a new table to the same DataSet.
    ''' </summary>
    Public Function GetCompanyInfo() As DataSet
        Dim myCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        Dim err As Exception = Nothing
        cnSQL = objdbas.dbConnection()
        Try
            With myCommand
                .CommandType = CommandType.Text
                ' Companyid is cast to varchar(50) so callers receive it as text whatever its
                ' column type.
                .CommandText = "SELECT companyName, cast(Companyid as varchar(50)) as Companyid,logo ,CompanyCode" & _
                " FROM comcompanymstr"
                .Connection = cnSQL
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = myCommand
                    apdter.Fill(ds, "Mytable")
                End If
            End With
            ' Assigning the function name sets the return value. The later assignments point it at
            ' the same DataSet again, which by then holds more tables.
            GetCompanyInfo = ds
            With myCommand
                .CommandType = CommandType.Text
                ' Mytable1 is a separate table from the company list, holding startdate for every
                ' comcompanymstr row in the order the server returns them.
                .CommandText = "SELECT startdate FROM" & _
                " comcompanymstr"
                .Connection = cnSQL
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = myCommand
                    apdter.Fill(ds, "Mytable1")
                End If
            End With
            GetCompanyInfo = ds
            With myCommand
                .CommandType = CommandType.Text
                .CommandText = "SELECT paramValue FROM comParameter WHERE ParamName ='Auto_DocNumber'"
                .Connection = cnSQL
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = myCommand
                    apdter.Fill(ds, "Mytable2")
                End If
            End With
            GetCompanyInfo = ds
            With myCommand
                .CommandType = CommandType.Text
                ' Only the line of business flagged ISCOMPANYLOB = 'Y' with code COM is selected;
                ' an empty Mytable3 means no such row exists.
                .CommandText = "SELECT cast(lobid as varchar(50))as lobid FROM comLineOfBusiness WHERE (ISCOMPANYLOB = 'Y') AND (LOBCODE = 'COM')"
                .Connection = cnSQL
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = myCommand
                    apdter.Fill(ds, "Mytable3")
                End If
                ' Unlike Fill, ExecuteScalar needs the connection to be open, so this step relies
                ' on dbConnection returning an open connection. The count is of rows where
                ' ServerDateAtLogin is 'True'. For example, one such row gives 1, which passes the
                ' test and adds a ServerDate table holding the server's getdate(); 0 leaves that
                ' table out, so readers must check that it exists.
                .CommandText = "select count(ParamValue) from comparameter where paramname ='ServerDateAtLogin' and ParamValue='True'"
                If .ExecuteScalar > 0 Then
                    .CommandText = "select getdate() as ServerDate "
                    apdter.SelectCommand = myCommand
                    apdter.Fill(ds, "ServerDate")
                End If
            End With
            GetCompanyInfo = ds
            myCommand = Nothing
            apdter = Nothing
            ' Clearing ds does not clear the result: the function's return variable still refers
            ' to the DataSet.
            ds = Nothing
        Catch exp As SqlClient.SqlException
            myCommand = Nothing
            apdter = Nothing
            ds = Nothing
            err = exp
        End Try

        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function
    ''' <summary>
    ''' Defaults of "%" make both LIKE filters match every value, so a call with no arguments lists
    ''' all locations with Show = 'Y', ordered by Name. A specific id matches only that id unless it
    ''' contains LIKE wildcards. LocationID comes back as text.
    ''' </summary>
    Public Function GetLocationInfo(Optional ByVal strComId As String = "%", Optional ByVal strLocId As String = "%") As DataSet
        Dim myCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Try
            With myCommand
                .CommandType = CommandType.Text
                .CommandText = "SELECT  Name, cast(LocationID as varchar(50)) as Locationid, Code, IsHOF, State, AccountCode, AccountID, IsServerDate" & _
                " FROM comlocmstr where CompanyID Like  @ComId" & _
                " and Locationid like @LocId AND Show = 'Y' ORDER BY NAME "
                ' Here and in the methods below, a Nothing argument is sent as an empty string,
                ' which matches only empty stored values.
                .Parameters.AddWithValue("@ComId", If(strComId, ""))
                .Parameters.AddWithValue("@LocId", If(strLocId, ""))
                .Connection = cnSQL
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = myCommand
                    apdter.Fill(ds, "Mytable")
                End If
            End With
            GetLocationInfo = ds
            myCommand = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As SqlClient.SqlException
            myCommand = Nothing
            apdter = Nothing
            ds = Nothing
            err = exp
        End Try
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function
    ''' <summary>
    ''' Returns the unlocked periods (LOCKED = 'N') of comMonthMstr for one module, location and
    ''' year, ordered by PERIODID. The inner join to comYearMstr contributes no columns; it only
    ''' drops months whose YearPK has no matching year row. DISTINCT removes any duplicates the join
    ''' produces.
    ''' </summary>
    Public Function GetAccPeriod(Optional ByVal StrLocID As String = "%", Optional ByVal StrFinYearID As String = "%", Optional ByVal strModuleid As String = "%") As DataSet
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        Dim dr As SqlClient.SqlDataReader
        Dim ssql As String
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Try
            With cmdToExecute
                .Connection = cnSQL
                .CommandType = CommandType.Text
                ' YearPeriodID and YearPK are cast to varchar(50) so callers get them as text.
                ssql = "SELECT    distinct comMonthMstr.NAME, cast(comMonthMstr.YearPeriodID as varchar(50)) as YearPeriodID , "
                ssql = ssql & " comMonthMstr.FROMDATE, comMonthMstr.UPTO_DATE, comMonthMstr.PERIODID, "
                ssql = ssql & " cast(comMonthMstr.YearPK as varchar(50)) as YearPK  FROM         "
                ssql = ssql & " comMonthMstr INNER JOIN comYearMstr ON "
                ssql = ssql & " comMonthMstr.YearPK = comYearMstr.YearPK"
                ssql = ssql & " where (comMonthMstr.LOCKED = 'N') "
                ssql = ssql & " AND (comMonthMstr.ModuleID = @ModuleID) AND "
                ssql = ssql & " (comMonthMstr.LocationID = @LocationID)  "
                ssql = ssql & "    AND  (comMonthMstr.YearPK  = @YearPK)"
                ssql = ssql & " ORDER BY comMonthMstr.PERIODID"
                .CommandText = ssql
                .Parameters.AddWithValue("@ModuleID", If(strModuleid, ""))
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
                .Parameters.AddWithValue("@YearPK", If(StrFinYearID, ""))
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = cmdToExecute
                    apdter.Fill(ds, "Mytable")
                End If
            End With
            GetAccPeriod = ds
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As Exception
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
            err = exp
        End Try
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function

    ''' <summary>
    ''' Lists the users enabled (YN = 'Y') for one location through comUserGroupLocation, each user
    ''' once because of DISTINCT, ordered by FullName.
    ''' </summary>
    Public Function GetUserInfo(Optional ByVal strLocId As String = "%", Optional ByVal strModuleID As String = "%") As DataSet
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Try
            With cmdToExecute
                .CommandType = CommandType.Text
                Dim StrSQuery As String
                StrSQuery = " SELECT distinct comUserMstr.UserID, comUserMstr.FullName, comUserGroupLocation.YN"
                StrSQuery = StrSQuery & " FROM comUserMstr INNER JOIN"
                StrSQuery = StrSQuery & " comUserGroupLocation ON comUserMstr.UserID = comUserGroupLocation.UserID"
                StrSQuery = StrSQuery & " WHERE (comUserGroupLocation.YN = 'Y') AND (comUserGroupLocation.LocationID =@LocationID)"
                StrSQuery = StrSQuery & " order by comUserMstr.FullName"
                .CommandText = StrSQuery
                .Parameters.AddWithValue("@LocationID", If(strLocId, ""))
                .Connection = cnSQL
                apdter.SelectCommand = cmdToExecute
                If Not (IsNothing(.Connection)) Then
                    apdter.Fill(ds, "Mytable")
                    GetUserInfo = ds
                End If
            End With
            apdter = New SqlClient.SqlDataAdapter(cmdToExecute)
            apdter.Fill(ds)
            GetUserInfo = ds
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As SqlClient.SqlException
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
            err = exp
        End Try

        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function
    ''' <summary>
    ''' Lists the open financial years (Locked = 'N') together with their location's company,
    ''' ordered by Name descending. The WHERE clause is assembled from the arguments: "%" for
    ''' company or location drops that filter, while the module filter is always present.
    ''' </summary>
    Public Function GetFinYear(ByVal strLocId As String, ByVal strModuleID As String, ByVal strCompanyID As String) As DataSet
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        Dim objdbsystem As New DataBaseAccessSystem
        cnSQL = objdbsystem.dbConnection()
        Dim strsql As String
        Dim err As Exception = Nothing
        Dim strWhere As String
        Try

            strsql = "SELECT  comYearMstr.YearID, cast(yearpk as varchar(50)) as YearPK,comYearMstr.Name as Name,comYearMstr.FinYear as Code,"
            strsql = strsql & "comYearMstr.FinYearStart ,comYearMstr.FinYearEnd as uptodate,comYearMstr.Locked as YearClosed,"
            strsql = strsql & "comYearMstr.userId,comYearMstr.EntryDate,comYearMstr.LocationID,comLocMstr.CompanyID"
            strsql = strsql & " FROM comYearMstr INNER JOIN "
            ' Locked = 'N' sits in the inner join condition, which filters rows the same way a
            ' WHERE test would.
            strsql = strsql & " comLocMstr ON comYearMstr.LocationID = comLocMstr.LocationID and comYearMstr.Locked ='N'"
            ' strWhere starts as Nothing, which VB concatenation treats as an empty string, so the
            ' first clause added needs no special case.
            If Not Trim(strCompanyID) = "%" Then strWhere = strWhere & "comLocMstr.CompanyID = @CompanyID AND "
            If Not Trim(strLocId) = "%" Then strWhere = strWhere & "comLocMstr.LocationID = @LocationID AND "
            strWhere = strWhere & "comYearMstr.ModuleID=@ModuleID And "
            If Not Trim(strWhere) = "" Then
                ' Every clause ends in a five-character " AND " (the module clause in " And "), so
                ' cutting five characters removes the last one. With company "%" and location L1,
                ' "comLocMstr.LocationID = @LocationID AND comYearMstr.ModuleID=@ModuleID And "
                ' becomes "comLocMstr.LocationID = @LocationID AND
                ' comYearMstr.ModuleID=@ModuleID". Because the module clause is always appended,
                ' this branch always runs.
                strWhere = Trim(Left(strWhere, Len(strWhere) - 5))
                strsql = strsql & " WHERE " & strWhere
            End If

            strsql = strsql & " ORDER BY comYearMstr.Name Desc "

            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strsql
                ' All three parameters are added even when their clause was left out; SQL Server
                ' accepts declared parameters that the statement text does not use.
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocId, ""))
                .Parameters.AddWithValue("@ModuleID", If(strModuleID, ""))
                .Connection = cnSQL
                apdter.SelectCommand = cmdToExecute
                If Not (IsNothing(.Connection)) Then
                    apdter.Fill(ds, "Mytable")
                    GetFinYear = ds
                End If
            End With
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As SqlClient.SqlException
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
            err = exp
        End Try
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbsystem = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function

    Public Function ValidateLogin(ByVal strComId As String, ByVal strLOBId As String, ByVal strLOCId As String, ByVal strUserId As String, ByVal strPassword As String, ByVal strPeriodId As String, ByVal strYearId As String, ByVal dtLoginDt As System.DateTime) As String
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Try
            Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
            Dim cmdComParameter As SqlClient.SqlCommand = New SqlClient.SqlCommand
            Dim paramReturnValue As SqlClient.SqlParameter
            Dim strval As String
            ' Output string parameters need an explicit size; a longer message from the procedure
            ' is cut to 1000 characters.
            paramReturnValue = New SqlClient.SqlParameter("@ERRMESSAGE", SqlDbType.NVarChar, 1000)
            paramReturnValue.Direction = ParameterDirection.Output
            With cmdToExecute
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spSndValidateUser"
                .Connection = cnSQL
                .Parameters.Add(New SqlClient.SqlParameter("@COMID", strComId))
                .Parameters.Add(New SqlClient.SqlParameter("@LOBID", strLOBId))
                .Parameters.Add(New SqlClient.SqlParameter("@LOCID", strLOCId))
                .Parameters.Add(New SqlClient.SqlParameter("@USERID", strUserId))
                .Parameters.Add(New SqlClient.SqlParameter("@PASSWORD", strPassword))
                .Parameters.Add(New SqlClient.SqlParameter("@PERIODID", strPeriodId))
                .Parameters.Add(New SqlClient.SqlParameter("@YEARID", strYearId))
                .Parameters.Add(New SqlClient.SqlParameter("@LOGINDATE", dtLoginDt))
                .Parameters.Add(paramReturnValue)
                ' The output value is only filled in once ExecuteNonQuery returns, so the check
                ' below must follow it. This call also needs the connection to be open.
                .ExecuteNonQuery()
            End With
            ' Trim treats the value as a string, so a message made only of spaces also counts as
            ' acceptance.
            If (Trim(paramReturnValue.Value)).ToString = "" Then
                strval = paramReturnValue.Value
                Dim dr As SqlClient.SqlDataReader = Nothing
                With cmdComParameter
                    .CommandType = CommandType.Text
                    .CommandText = "UPDATE ComParameter SET PARAMVALUE =@LastLoginDate WHERE PARAMNAME = 'Last_LoginDate'"
                    ' The date is stored as text in day/month/year form, with two-digit day and
                    ' month and a four-digit year, and the time of day is dropped. Code that reads
                    ' Last_LoginDate must parse that layout.
                    .Parameters.AddWithValue("@LastLoginDate", Format(dtLoginDt, "dd/MM/yyyy"))
                    .Connection = cnSQL
                    ' ExecuteReader runs the UPDATE as soon as it is called; the returned reader
                    ' is never read.
                    dr = .ExecuteReader
                End With
                cmdComParameter = Nothing
                dr = Nothing
            Else
                strval = paramReturnValue.Value
            End If
            ' The raw output value is returned in both branches; the branch only decides whether
            ' the login date is written.
            ValidateLogin = strval
        Catch Exp As Exception
            err = Exp
        End Try
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function

    ''' <summary>
    ''' Returns PARAM_VALUE of the gStrTag_No row in SndIBISParameter for the given company and LOB,
    ''' or an empty string when no row matches.
    ''' </summary>
    Public Function GetLastTagNo(ByVal strComId As String, ByVal strLOBId As String) As String
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Try
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = "SELECT PARAM_VALUE FROM SndIBISParameter WHERE (PARAM_ID = 'gStrTag_No') AND COM_ID=@ComId AND LOB_ID=@LobId"
                .Parameters.AddWithValue("@ComId", If(strComId, ""))
                .Parameters.AddWithValue("@LobId", If(strLOBId, ""))
                .Connection = cnSQL
                dr = .ExecuteReader()
            End With
            ' Set before reading so that an empty result returns "" rather than Nothing.
            GetLastTagNo = ""
            ' Exit While ends the loop after the first row, so only one value is ever taken even
            ' if several rows match.
            While dr.Read
                GetLastTagNo = dr.Item("PARAM_VALUE")
                Exit While
            End While
        Catch exp As Exception
            err = exp
        End Try

        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function
    ''' <summary>
    ''' Returns every PARAM_ID, PARAM_NAME and PARAM_VALUE row of SndIbisParameter for one company,
    ''' LOB and location, matched by equality, in table Mytable.
    ''' </summary>
    Public Function GetAllParameter(ByVal StrCompId As String, ByVal StrLobId As String, ByVal StrLocId As String) As DataSet
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Try
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = "SELECT PARAM_ID,PARAM_NAME,PARAM_VALUE FROM SndIbisParameter WHERE COM_ID=@ComId" & _
                " and LoB_id = @LobId" & _
                "   and Loc_id = @LocId "
                .Parameters.AddWithValue("@ComId", If(StrCompId, ""))
                .Parameters.AddWithValue("@LobId", If(StrLobId, ""))
                .Parameters.AddWithValue("@LocId", If(StrLocId, ""))
                .Connection = cnSQL
                apdter.SelectCommand = cmdToExecute
                If Not (IsNothing(.Connection)) Then
                    apdter.Fill(ds, "Mytable")
                    GetAllParameter = ds
                End If
            End With
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As SqlClient.SqlException
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
            err = exp
        End Try
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function
    ''' <summary>
    ''' Runs the same Auto_DocNumber lookup that GetCompanyInfo places in Mytable2, but on its own,
    ''' in table Mytable.
    ''' </summary>
    Public Function GetAutoDocumentNumber() As DataSet
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Try
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = "SELECT paramValue FROM comParameter WHERE ParamName ='Auto_DocNumber'"
                .Connection = cnSQL
                apdter.SelectCommand = cmdToExecute
                If Not (IsNothing(.Connection)) Then
                    apdter.Fill(ds, "Mytable")
                    GetAutoDocumentNumber = ds
                End If
            End With
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As SqlClient.SqlException
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
            err = exp
        End Try
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function
    ''' <summary>
    ''' Returns the DocumentDate rows from Counters for a company and location, or Nothing when none
    ''' match, because the function value is set only when the table has rows.
    ''' </summary>
    Public Function GetLastLoginDate(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim strsql As String
        Dim objdbsystem As New DataBaseAccessSystem
        Dim apdter As New SqlClient.SqlDataAdapter
        Dim cmdToexecute As New SqlClient.SqlCommand
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbsystem.dbConnection
        Dim ds As New DataSet
        Dim err As Exception = Nothing
        Try
            ' VB binds Not tighter than And, so this reads as "company is not a single space and
            ' location is not empty". If the test fails, strsql stays Nothing and the command has
            ' no text. Fill then throws, and the caller receives an ApplicationException instead
            ' of Nothing.
            If Not strCompanyID = " " And strLocationID <> "" Then
                strsql = "SELECT DocumentDate FROM Counters WHERE CompanyID=@CompanyID"
                strsql = strsql & " And LocationID=@LocationID"
            End If
            With cmdToexecute
                .CommandText = strsql
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                .CommandType = CommandType.Text
                .Connection = cnSQL
            End With
            If Not IsNothing(cmdToexecute.Connection) Then
                apdter.SelectCommand = cmdToexecute
                ' Without a table name Fill creates a table called Table, which Tables(0) reads
                ' below.
                apdter.Fill(ds)
            End If
            If ds.Tables(0).Rows.Count > 0 Then
                GetLastLoginDate = ds
            End If
        Catch exp As Exception
            err = exp
        End Try
        ds = Nothing
        apdter = Nothing
        cmdToexecute = Nothing
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbsystem = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function

    ''' <summary>
    ''' Looks up one comParameter value by ParamName; any setting name can be passed. Returns ""
    ''' when no row matches or the stored value is NULL, and the first row's value otherwise.
    ''' </summary>
    Public Function getParameterValue(ByVal strBackDatedEntry As String) As String
        Dim strsql As String
        Dim objdbsystem As New DataBaseAccessSystem
        Dim apdter As New SqlClient.SqlDataAdapter
        Dim cmdToexecute As New SqlClient.SqlCommand
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbsystem.dbConnection
        Dim ds As New DataSet
        Dim err As Exception = Nothing
        Try
            getParameterValue = ""
            strsql = "SELECT ParamValue FROM comParameter WHERE ParamName=@ParamName"
            With cmdToexecute
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Parameters.AddWithValue("@ParamName", If(strBackDatedEntry, ""))
                .Connection = cnSQL
            End With
            If Not IsNothing(cmdToexecute.Connection) Then
                apdter.SelectCommand = cmdToexecute
                apdter.Fill(ds, "ComParameter")
            End If

            If ds.Tables(0).Rows.Count > 0 Then
                ' The query selects ParamValue while this reads PARAMVALUE. DataRow column lookup
                ' falls back to a case-insensitive match, so both name the same column. IIf
                ' evaluates both branches, which is harmless here because the row was already
                ' checked to exist.
                getParameterValue = IIf(IsDBNull(ds.Tables(0).Rows(0)("PARAMVALUE")), "", ds.Tables(0).Rows(0)("PARAMVALUE"))
            End If
        Catch exp As Exception
            err = exp
        End Try
        cmdToexecute = Nothing
        apdter = Nothing
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbsystem = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function


    ''' <summary>
    ''' Lists product types, with the id cast to text, ordered by Name, in table Mytable.
    ''' </summary>
    Public Function GetProductType() As DataSet
        Dim cmdToExecute As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Try
            Dim sSQL As String
            sSQL = "SELECT cast(ProductTypeID as varchar(50)) as ProductTypeID, Code,Name,"
            sSQL = sSQL & "startdate FROM ProductType Order By Name"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = sSQL
                .Connection = cnSQL
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = cmdToExecute
                    apdter.Fill(ds, "Mytable")
                End If
                GetProductType = ds
            End With
            cmdToExecute = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As SqlClient.SqlException
            err = exp
        End Try

        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function
    ''' <summary>
    ''' Lists the currencies of one company, with the id cast to text plus code and name, in table
    ''' Mytable.
    ''' </summary>
    Public Function GetCurrency(ByVal strCompanyID As String) As DataSet
        Dim myCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Try
            With myCommand
                .CommandType = CommandType.Text
                .CommandText = "SELECT cast(CurrencyId as varchar(50)) as CurrencyId,code,name " & _
                " FROM Currency where companyid = @CompanyID"
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Connection = cnSQL
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = myCommand
                    apdter.Fill(ds, "Mytable")
                End If
                GetCurrency = ds
            End With
            myCommand = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As SqlClient.SqlException
            err = exp
        End Try

        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function
    ''' <summary>
    ''' Returns one currency's rate on a document date as text. The result is "1" when the currency
    ''' row has Default = 'Y'. Otherwise it is the PExchangeRate from the CurrencyDtls row whose
    ''' FromDate to Todate range covers the date.
    ''' </summary>
    Public Function GetExchangeRate(ByVal strCompanyID As String, ByVal strBaseCurrencyID As String, ByVal dtDocumentDate As Date) As String
        Dim myCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim apdter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As DataSet = New DataSet
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbas.dbConnection()
        Dim err As Exception = Nothing
        Dim strsql As String
        Try
            ' IsNull turns a missing rate into 0, so a non-default currency with no range covering
            ' the date yields "0". Default is bracketed because DEFAULT is a reserved word in
            ' T-SQL.
            strsql = "SELECT IsNull(CurrencyDtls.PExchangeRate,0) AS PExchangeRate,[Default]"
            strsql = strsql & " FROM Currency Left JOIN CurrencyDtls ON Currency.CurrencyID = CurrencyDtls.CurrencyId"
            ' The date test sits in the LEFT JOIN condition, so the currency row is still returned
            ' when no rate range matches; the same test in the WHERE clause would drop it.
            strsql = strsql & " and  (@DocumentDate between FromDate And Todate) "
            strsql = strsql & " WHERE Currency.CompanyID = @CompanyID AND "
            strsql = strsql & "Currency.CurrencyID = @CurrencyID"
            ' When several ranges cover the date, the one with the latest FromDate comes first and
            ' is the one read below. For example, an earlier-starting range at 1.20 and a
            ' later-starting one at 1.25 that both cover the date give "1.25".
            strsql = strsql & " ORDER BY FromDate DESC"
            With myCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                ' The date is sent as a date value at midnight, so no text conversion by the
                ' session's date format or the current culture is involved.
                .Parameters.AddWithValue("@DocumentDate", dtDocumentDate.Date)
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@CurrencyID", If(strBaseCurrencyID, ""))
                .Connection = cnSQL
                If Not (IsNothing(.Connection)) Then
                    apdter.SelectCommand = myCommand
                    apdter.Fill(ds, "Mytable")
                End If
            End With
            ' Only the first row is read. If the currency is not found for the company there is no
            ' row, Rows(0) throws, and the broad catch turns that into an ApplicationException.
            If ds.Tables(0).Rows(0).Item("Default") = "Y" Then
                GetExchangeRate = "1"
            Else
                If IsDBNull(ds.Tables(0).Rows(0).Item("PExchangeRate")) Then
                    GetExchangeRate = ""
                Else
                    GetExchangeRate = ds.Tables(0).Rows(0).Item("PExchangeRate")
                End If
            End If
            myCommand = Nothing
            apdter = Nothing
            ds = Nothing
        Catch exp As Exception
            err = exp
        End Try

        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbas = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function

    ''' <summary>
    ''' Returns the Value of the DBVersion row in IBISErpSystemProperties, or Nothing when that row
    ''' is absent, since ExecuteScalar gives Nothing for an empty result. The command keeps the
    ''' default Text command type and needs the connection to be open.
    ''' </summary>
    Public Function GetDBVersion() As String
        Dim objdbsystem As New DataBaseAccessSystem
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbsystem.dbConnection()
        Dim cmdToexecute As New SqlClient.SqlCommand
        Dim err As Exception = Nothing
        Dim strversion As String
        Try
            cmdToexecute.Connection = cnSQL
            cmdToexecute.CommandText = "Select Value from IBISErpSystemProperties where Name = 'DBVersion'"
            strversion = cmdToexecute.ExecuteScalar()
        Catch exp As Exception
            err = exp
        End Try

        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbsystem = Nothing
        objdbsystem = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return strversion
    End Function
    ''' <summary>
    ''' Returns the first store id found for a location, as text, or Nothing when the location has
    ''' no store. When a location has several stores the query has no ORDER BY, so the server
    ''' decides which row comes first.
    ''' </summary>
    Public Function GetStoreIDForLocation(ByVal strLocationID As String) As String
        Dim objdbsystem As New DataBaseAccessSystem
        Dim cnSQL As SqlClient.SqlConnection
        cnSQL = objdbsystem.dbConnection()
        Dim cmdToexecute As New SqlClient.SqlCommand
        Dim err As Exception = Nothing
        Dim StrStoreID As String
        Try
            cmdToexecute.Connection = cnSQL
            cmdToexecute.CommandText = "select cast(storeid as varchar(100)) as StoreID from store " & _
                                        " where locationid = @LocationID"
            cmdToexecute.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            StrStoreID = cmdToexecute.ExecuteScalar()
        Catch exp As Exception
            err = exp
        End Try
        If cnSQL.State = ConnectionState.Open Then
            cnSQL.Close()
        End If
        cnSQL = Nothing
        objdbsystem = Nothing
        objdbsystem = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message + ControlChars.CrLf + TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        GetStoreIDForLocation = StrStoreID
    End Function
End Class
