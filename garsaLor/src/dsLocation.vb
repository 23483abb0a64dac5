Option Explicit On
Imports System.Data.SqlClient.SqlException
Imports System.Data.SqlClient.SqlConnection
Imports System.Data.SqlClient.SqlDataAdapter
Imports System.Data.SqlClient.SqlCommand
Imports System.Data.SqlClient

''' <summary>
''' Data-access class for location records. Each public method gets its own connection from
''' DataBaseAccessSystem, runs its SQL, closes the connection if it is still open, and rethrows any
''' caught error as an ApplicationException.
''' </summary>
Public Class dsLocation
    ''' <summary>
    ''' Loads every row of LocationType into a table named "LocType" and returns the DataSet; on
    ''' failure the caller gets an ApplicationException instead of a result.
    ''' </summary>
    Public Function FillCombos() As DataSet
        'connection object

        Dim cnLocation As SqlConnection
        Dim ds As DataSet
        Dim objError As Exception = Nothing
        Dim da As SqlDataAdapter
        Dim FillComboDatabase As New DataBaseAccessSystem
        Dim cmd As New SqlCommand
        'initialize the values
        cnLocation = New SqlConnection
        da = New SqlDataAdapter
        ds = New DataSet


        Try
            ' The SqlConnection created just above is replaced by the one from dbConnection. Fill
            ' opens a closed connection itself and closes it again afterwards, so this query works
            ' whether or not that connection arrives open.
            cnLocation = FillComboDatabase.dbConnection
            Dim strSQL As String = ""


            ' Casting the ID to varchar(50) makes the LocationTypeID column come back as a String
            ' rather than the key's native type.
            strSQL = " SELECT cast(LocationTypeID AS varchar(50)) as LocationTypeID,Name FROM LocationType "
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cnLocation
                da.SelectCommand = cmd
                da.Fill(ds, "LocType")
            End With

            ' The function's return variable keeps its own reference to the DataSet, so setting ds
            ' to Nothing further down does not empty the result.
            FillCombos = ds

        Catch ex As Exception
            'collect the exception
            objError = ex
        End Try
        ' This runs after the Try block whether or not it failed, so the connection is released
        ' before any error is rethrown.
        If cnLocation.State = ConnectionState.Open Then
            cnLocation.Close()
        End If
        'release the objects for scvagenger

        cnLocation = Nothing
        da = Nothing
        cmd = Nothing
        FillComboDatabase = Nothing
        ds = Nothing
        'Throw collected exceptkion if any

        If Not objError Is Nothing Then
            ' The rethrown message is the original message, a line break, the class name
            ' (dsLocation), a colon and the name of the method where the exception was raised. The
            ' original exception object itself is not attached.
            Throw New ApplicationException(objError.Message & _
                                            vbCrLf & TypeName(Me) & ":" & _
                                            objError.TargetSite.Name)
        End If
        objError = Nothing

    End Function
    ''' <summary>
    ''' Writes one location's details to comLocMstr once for each company row in dsCompany, all
    ''' inside one transaction. The location values come from Location.Tables(0).Rows(0). IsActive
    ''' and Show come from each company row as Booleans. On success it returns "Data Updated
    ''' Sucessfully"; any failure rolls back every update and raises an ApplicationException.
    ''' </summary>
    Public Function updateData(ByVal dsCompany As DataSet, ByVal Location As DataSet) As String
        'connection object
        Dim cnLoc As SqlConnection
        Dim ds As DataSet
        Dim objError As Exception = Nothing
        Dim AddUpComDB As New DataBaseAccessSystem
        Dim cmd As New SqlCommand
        Dim ModL As dsMiscelleanous
        'shared transaction 
        cnLoc = AddUpComDB.dbConnection
        ' BeginTransaction needs an open connection. It sits outside the Try, so if it fails the
        ' error reaches the caller directly, with no rollback and no wrapping.
        Dim trans As SqlTransaction = cnLoc.BeginTransaction
        'initialize the values
        ModL = New dsMiscelleanous
        Dim da As New SqlDataAdapter
        ds = New DataSet
        Dim StrMessage As String
        Try
            StrMessage = ""


            Dim query, i As Integer


            ' Each pass issues one UPDATE keyed by location Code and that row's CompanyID. With
            ' three company rows, three UPDATEs run on the same command and transaction, and an
            ' empty company table commits without changing anything.
            For i = 0 To dsCompany.Tables(0).Rows.Count - 1
                ' Every iteration reads the same first location row; only the company-specific
                ' values (IsActive, Show, CompanyID) change between passes.
                Dim drLocation As DataRow = Location.Tables(0).Rows(0)
                Dim strSQL As String
                Dim LocId As String

                strSQL = "UPDATE  [comLocMstr] SET "
                strSQL += "[LocName]='" & Replacequotes(drLocation("LocName")) & "',"
                strSQL += "[Name]='" & Replacequotes(drLocation("Name")) & "',"
                strSQL += "[LocType]='" & Replacequotes(drLocation("LocType")) & "',"

                ' gConstMinimumDate works as the "no date" marker: a date equal to it is stored as
                ' SQL NULL. Any other value is written as a quoted month/day/year string using
                ' two-digit month and day and a four-digit year.
                If drLocation("StartDate") = gConstMinimumDate Then
                    strSQL += "[StartDate]=null,"
                Else
                    strSQL += "[StartDate]='" & CDate(drLocation("StartDate")).ToString("MM/dd/yyyy") & "',"

                End If

                strSQL += "[Address1]='" & Replacequotes(drLocation("Address1")) & "',"
                strSQL += "[Address2]='" & Replacequotes(drLocation("Address2")) & "',"
                strSQL += "[City]='" & Replacequotes(drLocation("City")) & "',"
                strSQL += "[Division]='" & Replacequotes(drLocation("Division")) & "',"
                strSQL += "[Range]='" & Replacequotes(drLocation("Range")) & "',"
                strSQL += "[State]='" & Replacequotes(drLocation("State")) & "',"
                strSQL += "[Phone]='" & Replacequotes(drLocation("Phone")) & "',"
                strSQL += "[MstNo]='" & Replacequotes(drLocation("MstNo")) & "',"
                strSQL += "[BSTNo]='" & Replacequotes(drLocation("MstNo")) & "',"
                strSQL += "[CSTNO]='" & Replacequotes(drLocation("CSTNO")) & "',"
                strSQL += "[DrugLicNo1]='" & Replacequotes(drLocation("DrugLicNo1")) & "',"
                strSQL += "[DrugLicNo2]='" & Replacequotes(drLocation("DrugLicNo2")) & "',"
                strSQL += "[InsPolicy]='" & Replacequotes(drLocation("InsPolicy")) & "',"
                strSQL += "[EccNo]='" & Replacequotes(drLocation("EccNo")) & "',"
                strSQL += "[Remarks]='" & Replacequotes(drLocation("Remarks")) & "',"
                If drLocation("EndDate") = gConstMinimumDate Then
                    strSQL += "[EndDate]=null,"
                Else
                    strSQL += "[EndDate]='" & CDate(drLocation("EndDate")).ToString("MM/dd/yyyy") & "',"

                End If
                ' IIf turns the company row's Boolean into "Y" or "N", the same values that
                ' openLocations_List maps back to bit with its CASE expressions.
                strSQL += "[IsActive]='" & (Replacequotes(IIf(dsCompany.Tables(0).Rows(i)("IsActive"), "Y", "N"))) & "',"
                strSQL += "[Show]='" & (Replacequotes(IIf(dsCompany.Tables(0).Rows(i)("Show"), "Y", "N"))) & "',"
                strSQL += "[Fax]='" & Replacequotes(drLocation("Fax")) & "',"
                strSQL += "[Email]='" & Replacequotes(drLocation("Email")) & "',"
                strSQL += "[Pin]='" & Replacequotes(drLocation("Pin")) & "',"
                strSQL += "[Pan_no]='" & Replacequotes(drLocation("Pan_no")) & "'"
                strSQL += "WHERE [Code]='" & Replacequotes(drLocation("Code")) & "' AND"
                ' The CompanyID is read through the table named "Company", while the loop bound
                ' uses Tables(0). Both name the same table when dsCompany comes from
                ' GetCompanyInfo or openLocations_List, which each fill only a "Company" table.
                strSQL += "[CompanyID]='" & Replacequotes(dsCompany.Tables("Company").Rows(i)("CompanyID").ToString()) & "'"

                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = cnLoc
                    .Transaction = trans
                    ' Each UPDATE runs under the shared transaction. If one fails, the Catch rolls
                    ' back all earlier rows of this loop as well.
                    .ExecuteNonQuery()

                End With
            Next

            StrMessage = ("Data Updated Sucessfully")
            ' Commit happens only after every company row has been written, so callers see either
            ' all updates or none.
            trans.Commit()
            updateData = StrMessage
        Catch ex As Exception
            'collect the exception
            trans.Rollback()
            ' Rollback has already run by this point. The connection is closed and the error
            ' wrapped below, exactly as in the read methods.
            objError = ex
        End Try
        If cnLoc.State = ConnectionState.Open Then
            cnLoc.Close()
        End If
        'release the objects for scvagenger

        cnLoc = Nothing
        cmd = Nothing
        AddUpComDB = Nothing


        'Throw collected exceptkion if any

        If Not objError Is Nothing Then
            Throw New ApplicationException(objError.Message & _
                                            vbCrLf & TypeName(Me) & ":" & _
                                            objError.TargetSite.Name)
        End If
        objError = Nothing

    End Function
    ''' <summary>
    ''' Creates a new location. It first adds one ledger row to fachartofaccounts under a new GUID,
    ''' then adds one comLocMstr row per company row in dsComapny, each linked to that GUID as
    ''' AccountId. Everything shares one transaction, so a failure at any step leaves neither table
    ''' changed.
    ''' </summary>
    Public Function InsertData(ByVal dsComapny As DataSet, ByVal Location As DataSet) As String
        'connection object
        Dim cnLoc As SqlConnection
        Dim ds As DataSet
        Dim objError As Exception = Nothing
        Dim AddUpComDB As New DataBaseAccessSystem
        Dim cmd As New SqlCommand
        Dim ModL As dsMiscelleanous
        'shared transaction 
        cnLoc = AddUpComDB.dbConnection
        ' As in updateData, the transaction is started before the Try, so it relies on
        ' dbConnection handing back an open connection.
        Dim trans As SqlTransaction = cnLoc.BeginTransaction
        'initialize the values
        ModL = New dsMiscelleanous
        Dim da As New SqlDataAdapter
        ds = New DataSet
        Dim StrMessage As String
        Try
            StrMessage = ""


            'insert first
            Dim query, i As Integer


            'insert fachartofaccounts
            Dim LocId As String
            Dim strSQL As String
            With cmd
                .CommandType = CommandType.Text
                ' The GUID is generated by the server inside the transaction and read back as a
                ' string. It is then used both as the new AccountID and as every inserted
                ' location's AccountId.
                .CommandText = ("select NewID()")
                .Connection = cnLoc
                .Transaction = trans
                LocId = .ExecuteScalar.ToString()

            End With

            ' The ledger entry takes its AccountCode from the location Code and its AccountName
            ' from LocName. The other columns get fixed values: Type 'G', AccountType 'GLDR',
            ' isCtrlAccount 1 and isSystem 0.
            strSQL = "Insert into fachartofaccounts(AccountID,AccountCode,AccountName,ParentCode,Level,Type,SubType,AccountType,isCtrlAccount,isSystem)"
            strSQL = strSQL & " Values(" & "'" & LocId & "','" & Replacequotes(Location.Tables(0).Rows(0).Item("Code").ToString()) & "','"
            strSQL = strSQL & Replacequotes(Location.Tables(0).Rows(0).Item("LocName").ToString()) & "',NULL,NULL,'G', NULl, 'GLDR', 1,0)"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cnLoc
                .Transaction = trans
                .ExecuteNonQuery()

            End With


            ' One INSERT per company row. With two companies, comLocMstr gains two rows sharing
            ' Code and AccountId, each with its own server-generated LocationID from Newid().
            For i = 0 To dsComapny.Tables(0).Rows.Count - 1

                Dim drLocation As DataRow = Location.Tables(0).Rows(0)


                strSQL = "INSERT INTO [comLocMstr]([LocationID],[LocShortName], [Code], [LocName], "
                strSQL += " [Name], [LocType], [StartDate], [CompanyID], [Address1], [Address2], [City],"
                strSQL += "  [Division],  [Range],   [State], [Phone],  [MSTNo], [BSTNo], [CSTNO],"
                strSQL += "   [DrugLicNo1], [DrugLicNo2], [InsPolicy], [EccNo],[REMARKS]"
                strSQL += " ,[EndDate],[IsActive],[Fax],[Email],[Pin],[Pan_no],"
                strSQL += " [AccountId],[AccountCode],[SHOW]) VALUES("
                strSQL += " Newid(),"
                ' The location Code fills three columns: LocShortName here, Code next, and
                ' AccountCode near the end of the VALUES list.
                strSQL += " '" & Replacequotes(drLocation("Code")) & "',"
                strSQL += "'" & Replacequotes(drLocation("Code")) & "',"
                strSQL += "'" & (Replacequotes(drLocation("LocName"))) & "',"
                strSQL += "'" & Replacequotes(drLocation("Name")) & "',"
                strSQL += "'" & Replacequotes(drLocation("LocType")) & "',"
                If drLocation("StartDate") = gConstMinimumDate Then
                    strSQL += "null,"
                Else
                    strSQL += "'" & CDate(drLocation("StartDate")).ToString("MM/dd/yyyy") & "',"

                End If
                strSQL += "'" & (Replacequotes(dsComapny.Tables(0).Rows(i)("COMPANYID").ToString())) & "',"
                strSQL += "'" & Replacequotes(drLocation("Address1")) & "',"
                strSQL += "'" & Replacequotes(drLocation("Address2")) & "',"
                strSQL += "'" & Replacequotes(drLocation("City")) & "',"
                strSQL += "'" & Replacequotes(drLocation("Division")) & "',"
                strSQL += "'" & Replacequotes(drLocation("Range")) & "',"
                strSQL += "'" & Replacequotes(drLocation("State")) & "',"
                strSQL += "'" & Replacequotes(drLocation("Phone")) & "',"
                strSQL += "'" & Replacequotes(drLocation("MSTNo")) & "',"
                strSQL += "'" & Replacequotes(drLocation("MSTNo")) & "',"
                strSQL += "'" & Replacequotes(drLocation("CSTNO")) & "',"
                strSQL += "'" & Replacequotes(drLocation("DrugLicNo1")) & "',"
                strSQL += "'" & Replacequotes(drLocation("DrugLicNo2")) & "',"
                strSQL += "'" & Replacequotes(drLocation("InsPolicy")) & "',"
                strSQL += "'" & Replacequotes(drLocation("EccNo")) & "',"
                strSQL += "'" & Replacequotes(drLocation("Remarks")) & "',"




                If drLocation("EndDate") = gConstMinimumDate Then
                    strSQL += "null,"
                Else
                    strSQL += "'" & CDate(drLocation("EndDate")).ToString("MM/dd/yyyy") & "',"

                End If

                strSQL += "'" & (Replacequotes(IIf(dsComapny.Tables(0).Rows(i)("ISACTIVE"), "Y", "N"))) & "',"
                strSQL += "'" & Replacequotes(drLocation("Fax")) & "',"
                strSQL += "'" & Replacequotes(drLocation("Email")) & "',"
                strSQL += "'" & Replacequotes(drLocation("PIN")) & "',"
                strSQL += "'" & Replacequotes(drLocation("Pan_no")) & "',"

                ' LocId ties each location row to the single fachartofaccounts row inserted above.
                strSQL += "'" & Replacequotes(LocId) & "',"
                strSQL += "'" & Replacequotes(drLocation("Code")) & "',"
                ' The closing parenthesis completes the VALUES list. The values must stay in the
                ' same order as the column list built at the top of the loop, or data lands in the
                ' wrong columns.
                strSQL += "'" & Replacequotes(IIf(dsComapny.Tables(0).Rows(i)("SHOW"), "Y", "N")) & "')"

                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = cnLoc
                    .Transaction = trans
                    .ExecuteNonQuery()
                End With
            Next
            StrMessage = ("Data Saved Sucessfully")
            ' Commit covers the ledger row and all location rows together, since every command
            ' used the same transaction.
            trans.Commit()
            InsertData = StrMessage
        Catch ex As Exception
            'collect the exception
            trans.Rollback()
            objError = ex
        End Try
        If cnLoc.State = ConnectionState.Open Then
            cnLoc.Close()
        End If
        'release the objects for scvagenger

        cnLoc = Nothing
        cmd = Nothing
        AddUpComDB = Nothing


        'Throw collected exceptkion if any

        If Not objError Is Nothing Then
            Throw New ApplicationException(objError.Message & _
                                            vbCrLf & TypeName(Me) & ":" & _
                                            objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Returns a DataSet with two tables. "Location" holds the comLocMstr rows for the given Code
    ''' and company, joined to their LocationType name. "Company" holds every company linked to that
    ''' Code, with IsActive and Show turned into bit columns.
    ''' </summary>
    Public Function openLocations_List(ByVal StrCOM_ID As String, ByVal strLOC_ID As String) As DataSet
        'connection object

        Dim cnLocation As SqlConnection
        Dim ds As DataSet
        Dim objError As Exception = Nothing
        Dim da As SqlDataAdapter
        Dim FillComboDatabase As New DataBaseAccessSystem
        Dim cmd As New SqlCommand
        'initialize the values
        cnLocation = FillComboDatabase.dbConnection
        da = New SqlDataAdapter
        ds = New DataSet

        Try
            Dim strSQL As String = ""
            ' The inner join drops any location whose LocType has no matching LocationType row,
            ' leaving the "Location" table empty for it.
            strSQL = " SELECT ComLocMstr.*,LocationType.LocationTypeId,LocationType.Name as LocationTypeName FROM ComLocMstr"
            strSQL += " Inner Join LocationType on ComLocMstr.LocType=LocationType.LocationTypeId "
            strSQL += " Where ComLocMstr.Code=@Code and ComLocMstr.Companyid  = @CompanyID"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cnLocation
                ' A Nothing argument is sent as an empty string, so the query finds no rows
                ' instead of failing on a missing parameter value.
                .Parameters.AddWithValue("@Code", If(strLOC_ID, ""))
                .Parameters.AddWithValue("@CompanyID", If(StrCOM_ID, ""))
                da.SelectCommand = cmd
                da.Fill(ds, "Location")
            End With

            ' The second query reuses the same command. Both parameters stay attached, but only
            ' @Code appears in this SQL, so the rows cover every company for that location code.
            strSQL = "Select ComLocMstr.CompanyId,ComCompanyMstr.CompanyName,"
            ' The 'Y'/'N' text flags become bits, giving IsActive and Show as Booleans like the
            ' columns GetCompanyInfo produces. This lets the result feed updateData's IIf checks
            ' directly.
            strSQL += " IsActive = cast( case when ComLocMstr.IsActive ='Y' then 1 else 0 end as bit), "
            strSQL += " Show = cast( case when ComLocMstr.Show ='Y' then 1 else 0 end as bit) "
            strSQL += " from ComLocMstr INNER JOin "
            strSQL += "  ComCompanyMstr On ComLocMstr.CompanyId=ComCompanyMstr.CompanyId "
            strSQL += " Where ComLocMstr.Code=@Code"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cnLocation
                da.SelectCommand = cmd
                da.Fill(ds, "Company")
            End With


            openLocations_List = ds

        Catch ex As Exception
            'collect the exception
            objError = ex
        End Try
        If cnLocation.State = ConnectionState.Open Then
            cnLocation.Close()
        End If
        'release the objects for scvagenger

        cnLocation = Nothing
        da = Nothing
        cmd = Nothing
        FillComboDatabase = Nothing
        ds = Nothing
        'Throw collected exception if any

        If Not objError Is Nothing Then
            Throw New ApplicationException(objError.Message & _
                                            vbCrLf & TypeName(Me) & ":" & _
                                            objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function


    ''' <summary>
    ''' Returns Code and LocName from ComLocMstr in a table named "Location". Only strFilter changes
    ''' the query; the first two parameters are not read.
    ''' </summary>
    Public Function openLocations(ByVal StrCOM_ID As String, ByVal strLOB_ID As String, Optional ByVal strFilter As String = "") As DataSet
        Dim cnLocation As SqlConnection
        Dim ds As DataSet
        Dim objError As Exception = Nothing
        Dim da As SqlDataAdapter
        Dim FillComboDatabase As New DataBaseAccessSystem
        Dim cmd As New SqlCommand
        'initialize the values
        cnLocation = FillComboDatabase.dbConnection
        da = New SqlDataAdapter
        ds = New DataSet

        Try
            Dim strSQL As String = ""
            strSQL = " SELECT Code,LocName"
            strSQL += " FROM ComLocMstr"
            ' A non-empty strFilter is placed after WHERE exactly as given, so it must be a
            ' complete SQL condition such as a column comparison. An empty string returns every
            ' location.
            If strFilter <> "" Then
                strSQL = strSQL & " Where " & strFilter & ""
            End If
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cnLocation
                da.SelectCommand = cmd
                da.Fill(ds, "Location")
            End With

            openLocations = ds

        Catch ex As Exception
            'collect the exception
            objError = ex
        End Try
        If cnLocation.State = ConnectionState.Open Then
            cnLocation.Close()
        End If
        'release the objects for scvagenger
        cnLocation = Nothing
        da = Nothing
        cmd = Nothing
        FillComboDatabase = Nothing
        ds = Nothing
        'Throw collected exception if any

        If Not objError Is Nothing Then
            Throw New ApplicationException(objError.Message & _
                                            vbCrLf & TypeName(Me) & ":" & _
                                            objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function 'End of openLOCATION

    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal: it trims surrounding spaces and doubles
    ''' each apostrophe. For example, " St. John's " becomes "St. John''s".
    ''' </summary>
    Public Function Replacequotes(ByVal strString As String) As String
        ' Trim is called on the argument directly, so a Nothing string throws here. Inside the
        ' insert and update methods, that exception triggers their rollback.
        Return strString.Trim.Replace("'", "''")
    End Function 'end of Replacequotes()

    ''' <summary>
    ''' Lists every company from comcompanymstr in a table named "Company". It adds IsACTIVE and
    ''' Show columns that are always false bits, so each row starts unchecked and can be set before
    ''' being passed to InsertData or updateData.
    ''' </summary>
    Public Function GetCompanyInfo() As DataSet
        ' This function will get data of all companies ----------------------------------

        Dim sCmd As New SqlCommand     ' For executing SQL commands
        Dim sDataAdapter As New SqlDataAdapter
        Dim sDataSet As New DataSet
        Dim objError As Exception = Nothing

        Dim sqlConnect As DataBaseAccessSystem
        Dim sqlCnn As SqlConnection

        sqlConnect = New DataBaseAccessSystem
        sqlCnn = sqlConnect.dbConnection

        ' Select all company info 
        Try

            With sCmd
                .CommandType = CommandType.Text
                ' CompanyID is cast to varchar(50), so it reaches callers as a string. It is later
                ' written back through Replacequotes inside quotes.
                .CommandText = "SELECT companyName, cast(Companyid as varchar(50)) as Companyid,CompanyCode,Cast(0 as Bit) as IsACTIVE,Cast(0 as Bit) as Show FROM comcompanymstr"
                .Connection = sqlCnn
                If Not IsNothing(.Connection) Then
                    sDataAdapter.SelectCommand = sCmd
                    sDataAdapter.Fill(sDataSet, "Company")         ' Table name is specified 
                End If

                ' The result is assigned before sDataSet is cleared, so the caller still gets the
                ' filled DataSet. If the connection is Nothing, the DataSet is returned with no
                ' tables.
                GetCompanyInfo = sDataSet
            End With
            sCmd = Nothing
            sDataAdapter = Nothing
            sDataSet = Nothing

        Catch e As SqlException
            sCmd = Nothing
            sDataAdapter = Nothing
            sDataSet = Nothing
            ' Only SqlException is caught here; any other exception type leaves the method
            ' directly without reaching the close-and-wrap code below.
            objError = e
        End Try
        ' --------------------------------------------------------------------------------------
        If sqlCnn.State = ConnectionState.Open Then
            sqlCnn.Close()
        End If
        sqlCnn = Nothing
        sqlConnect = Nothing

        If Not objError Is Nothing Then
            Throw New ApplicationException(objError.Message & _
            vbCrLf & TypeName(Me) & ":" & _
            objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function

    'Purpose: To Check That Locations Exist or Not
    Public Function IsLocationExist(ByVal strlocId As String) As Boolean
        ' Checks whether any comLocMstr row has the given Code. It reads only the first column of
        ' the first row rather than counting.
        Dim sCmd As New SqlCommand     ' For executing SQL commands
        Dim sDataAdapter As New SqlDataAdapter
        Dim sDataSet As New DataSet
        Dim objError As Exception = Nothing
        ' This String holds the first Code found by ExecuteScalar, not a row count.
        Dim intRowsAffected As String

        Dim sqlConnect As DataBaseAccessSystem
        Dim sqlCnn As SqlConnection

        sqlConnect = New DataBaseAccessSystem
        sqlCnn = sqlConnect.dbConnection

        Try

            With sCmd
                .CommandType = CommandType.Text
                .CommandText = "SELECT Code from comLocMstr where Code=@Code"
                .Parameters.AddWithValue("@Code", If(strlocId, ""))
                .Connection = sqlCnn
                If Not IsNothing(.Connection) Then
                    ' With no matching row, ExecuteScalar returns Nothing, and assigning that to a
                    ' String leaves it Nothing.
                    intRowsAffected = .ExecuteScalar
                End If
                ' In Visual Basic, Nothing compares equal to "", so a missing row gives False. A
                ' found Code such as "L01" gives True, while a stored empty Code would also read
                ' as not existing.
                If intRowsAffected <> "" Then
                    IsLocationExist = True
                Else
                    IsLocationExist = False
                End If

            End With
            sCmd = Nothing
            sDataAdapter = Nothing
            sDataSet = Nothing

        Catch e As SqlException
            sCmd = Nothing
            sDataAdapter = Nothing
            sDataSet = Nothing
            objError = e
        End Try
        ' --------------------------------------------------------------------------------------
        If sqlCnn.State = ConnectionState.Open Then
            sqlCnn.Close()
        End If
        sqlCnn = Nothing
        sqlConnect = Nothing

        ' As in GetCompanyInfo, only SqlExceptions are collected and wrapped. Other errors have
        ' already propagated unchanged.
        If Not objError Is Nothing Then
            Throw New ApplicationException(objError.Message & _
            vbCrLf & TypeName(Me) & ":" & _
            objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function 'end IsLocationExist
End Class
