Option Strict Off
Option Explicit On
Imports System.Data.sqlClient
Imports System.Data.SqlDbType

Public Class dsHfmCycleMaster

    ''' <summary>
    ''' Saves one new cycle: a header row from the first row of the "CycleMstr" table and one detail
    ''' row for each row of "Cycledtls". All inserts run inside a single transaction, so either
    ''' every insert lands or none does. Every value goes in as a string through AddWithValue and is
    ''' converted by the server.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet) As String

        Dim objError As Exception = Nothing
        Dim dbConn As SqlConnection
        Dim objDb As DataBaseAccessSystem
        Dim sqlDt As SqlClient.SqlTransaction
        Dim sqlCmd As SqlCommand
        Dim strSql As String = ""
        Dim strID As String
        Dim objMiscelleanous As dsMiscelleanous
        Dim Sunday As Integer
        objDb = New DataBaseAccessSystem
        dbConn = objDb.dbConnection()
        ' BeginTransaction needs an open connection. Every command below must carry this
        ' transaction, or its execution fails.
        sqlDt = dbConn.BeginTransaction
        sqlCmd = New SqlCommand()
        objMiscelleanous = New dsMiscelleanous()

        Try
            ' The new CycleID comes from the helper using the same connection and transaction, so
            ' it is drawn inside this unit of work. The header and all detail rows share it.
            strID = objMiscelleanous.GetNewID(dbConn, sqlDt)

            With sqlCmd
                .Connection = dbConn
                .CommandType = CommandType.Text
                .Transaction = sqlDt
            End With

            Dim drCM As DataRow
            ' Only row 0 is read. An empty "CycleMstr" table throws here, and the whole save rolls
            ' back.
            drCM = dstFlx.Tables("CycleMstr").Rows(0)
            strSql = "insert into Cyclemaster"
            strSql = strSql + " (CycleID, GroupID, Status, Version) values"
            strSql = strSql + " (@CycleID, @GroupID, @Status, @Version) "
            sqlCmd.CommandText = strSql
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.AddWithValue("@CycleID", strID)
            sqlCmd.Parameters.AddWithValue("@GroupID", drCM.Item("GroupID").ToString())
            sqlCmd.Parameters.AddWithValue("@Status", drCM.Item("Status").ToString())
            sqlCmd.Parameters.AddWithValue("@Version", drCM.Item("Version").ToString())
            sqlCmd.ExecuteNonQuery()
            drCM = Nothing

            Dim drCD As DataRow

            ' Detail rows are written in DataTable order. Zero rows leaves a header with no
            ' details.
            For Sunday = 0 To dstFlx.Tables("Cycledtls").Rows.Count - 1
                drCD = dstFlx.Tables("Cycledtls").Rows(Sunday)
                strSql = "insert into Cycledtls"
                strSql = strSql + " (CycledtlsID, CycleID, ActivityID, GapDays, Noofdays, SeqNo) values"
                ' Each detail key is generated by the server with newid(), so no ID is taken from
                ' the DataSet.
                strSql = strSql + " (newid(), @CycleID, @ActivityID, @GapDays, @Noofdays, @SeqNo) "
                sqlCmd.CommandText = strSql
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.AddWithValue("@CycleID", strID)
                sqlCmd.Parameters.AddWithValue("@ActivityID", drCD.Item("ActivityID").ToString())
                sqlCmd.Parameters.AddWithValue("@GapDays", drCD.Item("GapDays").ToString())
                sqlCmd.Parameters.AddWithValue("@Noofdays", drCD.Item("Noofdays").ToString())
                ' SeqNo is the one-based position: three detail rows get 1, 2 and 3.
                sqlCmd.Parameters.AddWithValue("@SeqNo", Sunday + 1)
                sqlCmd.ExecuteNonQuery()
                drCD = Nothing

            Next

            strSql = ""

            sqlDt.Commit()
            sqlDt = Nothing
            CmdSave_Click = "Data saved successfully"

        Catch excError As Exception
            ' Rollback undoes the header and any detail rows already inserted.
            If Not sqlDt Is Nothing Then
                sqlDt.Rollback()
            End If
            sqlDt = Nothing
            ' Setting "Error" is followed by the rethrow below, so callers see an exception
            ' instead of this value. Success returns the message set above.
            CmdSave_Click = "Error"
            objError = excError
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        sqlDt = Nothing
        objDb = Nothing
        sqlCmd = Nothing
        If Not (objError Is Nothing) Then
            ' The ApplicationException carries only the original message plus the class and method
            ' name. The original exception is not attached as an inner exception.
            Throw New System.ApplicationException(objError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function

    ''' <summary>
    ''' Loads three tables: the group list as "Group", every existing group and version pair as
    ''' "GroupDTLS", and a "Cycle" table with one row of empty strings for ActivityID, ActivityName,
    ''' GapDays and NoOfDays.
    ''' </summary>
    Public Function frmFaCharges_Load() As DataSet
        Dim strSql As String = ""
        Dim objDataSet As New dataset
        Dim objError As Exception = Nothing
        Dim dbConn As SqlConnection
        Dim objDb As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim sqlDa As SqlDataAdapter
        objDb = New DataBaseAccessSystem
        dbConn = objDb.dbConnection()
        sqlCmd = New SqlCommand
        sqlDa = New SqlDataAdapter

        Try
            strSql = "select  cast(GroupID as varchar(100)) as GroupID, GroupCode,GroupName AS GroupName  from HorseGroupMaster order by groupName"
            With sqlCmd
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                ' One command and one adapter serve all three queries. Each Fill call with a new
                ' table name adds a separate table to the same DataSet.
                sqlDa.SelectCommand = sqlCmd
                sqlDa.Fill(objDataSet, "Group")
            End With

            strSql = " Select GroupID, Version From CycleMaster"
            With sqlCmd
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                sqlDa.SelectCommand = sqlCmd
                sqlDa.Fill(objDataSet, "GroupDTLS")
            End With

            ' Top 1 from HorseGroupMaster only supplies a row count. With no groups in that table,
            ' the "Cycle" table still gets its four columns but no row.
            strSql = "Select Top 1 '' as ActivityID, '' as ActivityName, '' as GapDays, ''as NoOfDays From HorseGroupMaster "

            With sqlCmd
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                sqlDa.SelectCommand = sqlCmd
                sqlDa.Fill(objDataSet, "Cycle")
            End With
            frmFaCharges_Load = objDataSet

        Catch excError As Exception
            frmFaCharges_Load = Nothing
            ' Clearing the local does not clear the value already assigned to the function name.
            ' The rethrow below decides what the caller gets.
            objDataSet = Nothing
            objError = excError
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        objDb = Nothing
        sqlCmd = Nothing
        objDataSet = Nothing
        sqlDa = Nothing

        If Not (objError Is Nothing) Then
            Throw New System.ApplicationException(objError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function

    ''' <summary>
    ''' Returns immunization rows in a table named "IM", unsorted. StrFilter goes in verbatim after
    ''' Where. In Visual Basic, Nothing compares equal to "", so a null filter returns all rows just
    ''' as an empty one does.
    ''' </summary>
    Public Function find(ByVal StrFilter As String) As DataSet
        Dim strSql As String = ""
        Dim objError As Exception = Nothing
        Dim dbConn As SqlConnection
        Dim objDb As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim objDataSetx As DataSet
        Dim sqlDa As SqlDataAdapter
        objDb = New DataBaseAccessSystem
        dbConn = objDb.dbConnection()
        sqlCmd = New SqlCommand
        objDataSetx = New DataSet
        sqlDa = New SqlDataAdapter

        Try
            strSql = "Select ImID, ImCode, ImName from ImmunizationMaster"
            If StrFilter <> "" Then
                strSql = strSql + " Where " + StrFilter
            End If
            With sqlCmd
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                sqlDa.SelectCommand = sqlCmd
                sqlDa.Fill(objDataSetx, "IM")
            End With
            find = objDataSetx

        Catch excError As Exception
            find = Nothing
            objError = excError
            objDataSetx = Nothing
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        objDb = Nothing
        sqlCmd = Nothing

        If Not (objError Is Nothing) Then
            Throw New System.ApplicationException(objError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function

    ''' <summary>
    ''' Prepares a new cycle: the activity list ordered by name as "Activity", and an empty "Cycle"
    ''' table whose columns match the detail rows.
    ''' </summary>
    Public Function CmdView_click() As DataSet
        Dim strSql As String = ""
        Dim objError As Exception = Nothing
        Dim dbConn As SqlConnection
        Dim objDb As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim objDataSet As DataSet
        Dim sqlDa As SqlDataAdapter
        objDb = New DataBaseAccessSystem
        dbConn = objDb.dbConnection()
        sqlCmd = New SqlCommand
        objDataSet = New DataSet
        sqlDa = New SqlDataAdapter

        Try

            strSql = "select cast(ActivityID as varchar(100)) as ActivityID, Code,Name AS ActivityName from ActivityMaster order by Name"
            With sqlCmd
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                sqlDa.SelectCommand = sqlCmd
                sqlDa.Fill(objDataSet, "Activity")
            End With
            ' Top 0 returns no rows but still sets the column types: ActivityID as varchar(100),
            ' GapDays as int and NoOfDays as a string. The 'a' literal only fixes the type.
            strSql = "Select top 0 Cast('a' as Varchar(100)) as ActivityID, Cast(NULL as int) as GapDays, '' as NoOfDays"
            With sqlCmd
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                sqlDa.SelectCommand = sqlCmd
                sqlDa.Fill(objDataSet, "Cycle")
            End With

            CmdView_click = objDataSet

        Catch excError As Exception
            CmdView_click = Nothing
            objError = excError
            objDataSet = Nothing
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        objDb = Nothing
        sqlCmd = Nothing

        If Not (objError Is Nothing) Then
            Throw New System.ApplicationException(objError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function

    ''' <summary>
    ''' Loads one saved cycle of a group as "Cycle", plus the full activity list as "Activity". An
    ''' empty version means the highest saved version is used.
    ''' </summary>
    Public Function CmdView_click(ByVal StrGroupID As String, ByVal StrVersion As String) As DataSet
        Dim strSql As String = ""
        Dim objError As Exception = Nothing
        Dim dbConn As SqlConnection
        Dim objDb As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim objDataSet As DataSet
        Dim sqlDa As SqlDataAdapter
        objDb = New DataBaseAccessSystem
        dbConn = objDb.dbConnection()
        sqlCmd = New SqlCommand
        objDataSet = New DataSet
        sqlDa = New SqlDataAdapter

        Try
            If StrVersion = "" Then
                ' The inner join limits the maximum to cycles that have at least one detail row,
                ' so a version saved with no details is never picked.
                strSql = "Select MAx(Version) from cyclemaster inner join CycleDTLS on CycleMaster.cycleID=CycleDTLS.CycleID "
                strSql = strSql + "Where Cyclemaster.GroupID=@GroupID"
                With sqlCmd
                    .Connection = dbConn
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@GroupID", If(StrGroupID, ""))
                    ' With no matching cycle, MAX yields NULL and ExecuteScalar returns DBNull.
                    ' ToString turns that into "", which is then sent as @Version.
                    StrVersion = .ExecuteScalar.ToString
                End With
            End If
            ' Activities are returned by ID only, and names come from the separate "Activity"
            ' table. No ORDER BY is given, so rows are not sorted by SeqNo.
            strSql = "Select ActivityMaster.ActivityID as ActivityID ,CycleDTLS.GapDays, CycleDTLS.NoOfdays"
            strSql = strSql + " from cyclemaster inner join CycleDTLS on CycleMaster.cycleID=CycleDTLS.CycleID"
            strSql = strSql + " inner join ActivityMaster on ActivityMaster.ActivityID= CycleDTLS.ActivityID"
            strSql = strSql + " Where Cyclemaster.GroupID=@GroupID and Cyclemaster.version=@Version"

            With sqlCmd
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Parameters.Clear()
                ' If() replaces a Nothing argument with "", because a parameter whose value is
                ' Nothing is treated as unsupplied and the query would fail.
                .Parameters.AddWithValue("@GroupID", If(StrGroupID, ""))
                .Parameters.AddWithValue("@Version", If(StrVersion, ""))
                sqlDa.SelectCommand = sqlCmd
                sqlDa.Fill(objDataSet, "Cycle")
            End With
            strSql = "select cast(ActivityID as varchar(100)) as ActivityID, Code,Name AS ActivityName from ActivityMaster order by Name"
            With sqlCmd
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                ' Parameters are cleared because the activity query takes none and the adapter
                ' reuses the same command.
                .Parameters.Clear()
                sqlDa.SelectCommand = sqlCmd
                sqlDa.Fill(objDataSet, "Activity")
            End With

            CmdView_click = objDataSet

        Catch excError As Exception
            CmdView_click = Nothing
            objError = excError
            objDataSet = Nothing
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        objDb = Nothing
        sqlCmd = Nothing

        If Not (objError Is Nothing) Then
            Throw New System.ApplicationException(objError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function

End Class
