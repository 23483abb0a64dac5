Imports System.Data.SqlClient

''' <summary>
''' Stores immunization records together with the activities mapped to each one, using SQL Server
''' through a connection from DataBaseAccessSystem. frmFaCharges_Load returns every activity marked
''' 'N' and the existing immunizations. The caller marks chosen activity rows 'Y' and passes the
''' DataSet back to CmdSave_Click, which inserts the master row and its mappings in one transaction.
''' find lists immunizations, and findclick rebuilds the activity list for one IMID with its current
''' marks. Each method opens its own connection, closes it if still open, and rethrows any failure
''' as an ApplicationException that adds the class and failing method names.
''' </summary>
Public Class dsHfmImmunizationMaster

    Public Function CmdSave_Click(ByVal dstFlx As DataSet) As String
        Dim StrSQL As String = ""
        Dim objException As Exception = Nothing
        Dim cnAdmin As SqlConnection
        Dim clsDBConnectionObj As DataBaseAccessSystem
        Dim clsMiscObj As dsMiscelleanous
        Dim sqlTranx As SqlTransaction
        Dim sqlCmd As SqlCommand
        Dim StrMaxid As String
        Dim StrReturnValue As String
        Dim i As Integer

        clsDBConnectionObj = New DataBaseAccessSystem
        cnAdmin = clsDBConnectionObj.dbConnection()
        ' BeginTransaction needs an open connection, so dbConnection is relied on to return one
        ' already open; every later command must join this transaction.
        sqlTranx = cnAdmin.BeginTransaction
        sqlCmd = New SqlCommand

        clsMiscObj = New dsMiscelleanous

        Try
            ' The new IMID comes from dsMiscelleanous inside the same transaction, so the ID is
            ' discarded if a later insert fails and rolls back.
            StrMaxid = clsMiscObj.GetNewID(cnAdmin, sqlTranx)

            With sqlCmd
                .Connection = cnAdmin
                .CommandType = CommandType.Text
                .Transaction = sqlTranx
            End With

            ' Only the first row of the "IM" table is saved; any further rows are ignored, and an
            ' empty table makes Rows(0) throw, which rolls back.
            Dim drMst As DataRow = dstFlx.Tables("IM").Rows(0)
            StrSQL = "insert into ImmunizationMaster"
            StrSQL += " (IMID, IMCode, IMName) values"
            StrSQL += " (@IMID, @IMCode, @IMName) "
            sqlCmd.CommandText = StrSQL
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.AddWithValue("@IMID", StrMaxid & "")
            sqlCmd.Parameters.AddWithValue("@IMCode", drMst("IMCode").ToString())
            sqlCmd.Parameters.AddWithValue("@IMName", drMst("IMName").ToString())
            sqlCmd.ExecuteNonQuery()

            ' Only rows whose YN is "Y" become mappings. For example, three activity rows with two
            ' marked "Y" give one master insert and two mapping inserts, committed together.
            For i = 0 To dstFlx.Tables("Activity").Rows.Count - 1
                Dim DtrCheck As DataRow
                DtrCheck = dstFlx.Tables("Activity").Rows(i)
                If DtrCheck("YN") = "Y" Then
                    StrSQL = "insert into Activitymapping"
                    StrSQL += " (MappingID, ActivityID, IMID) values"
                    ' newid() makes each MappingID on the server, so no ID is needed from the
                    ' caller.
                    StrSQL += " (newid(), @ActivityID, @IMID) "
                    sqlCmd.CommandText = StrSQL
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("@ActivityID", DtrCheck("ActivityID").ToString())
                    sqlCmd.Parameters.AddWithValue("@IMID", StrMaxid & "")
                    sqlCmd.ExecuteNonQuery()
                End If
            Next
            StrSQL = ""
            sqlTranx.Commit()
            ' Clearing the transaction after Commit stops the Catch block from trying to roll back
            ' a committed transaction.
            sqlTranx = Nothing
            StrReturnValue = "Data saved successfully"
        Catch ex As Exception
            If Not sqlTranx Is Nothing Then
                sqlTranx.Rollback()
            End If
            sqlTranx = Nothing
            ' This "Error" value never reaches the caller, because the stored exception is
            ' rethrown below; a normal return always carries the success message.
            StrReturnValue = "Error"
            objException = ex
        End Try

        If cnAdmin.State = ConnectionState.Open Then
            cnAdmin.Close()
        End If

        cnAdmin = Nothing
        sqlTranx = Nothing
        clsDBConnectionObj = Nothing
        sqlCmd = Nothing

        If Not objException Is Nothing Then
            ' The rethrown message joins the original text, this class name and the method where
            ' the first exception was raised.
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

        Return StrReturnValue

    End Function
    Public Function frmFaCharges_Load() As DataSet
        Dim StrSQL As String = ""
        Dim DsDisp As New DataSet
        Dim objException As Exception = Nothing
        Dim cnAdmin As SqlConnection
        Dim clsDBConnectionObj As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim sqlDAdp As SqlDataAdapter

        clsDBConnectionObj = New DataBaseAccessSystem
        cnAdmin = clsDBConnectionObj.dbConnection()
        sqlCmd = New SqlCommand
        sqlDAdp = New SqlDataAdapter

        Try
            ' Every activity starts as 'N', with ActivityID cast to text, giving the checklist
            ' shape that CmdSave_Click later reads through the ActivityID and YN columns.
            StrSQL = "select cast(ActivityID as varchar(100)) as ActivityID, Code,Name AS Name, 'N' as YN  from ActivityMaster order by Name"
            With sqlCmd
                .Connection = cnAdmin
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                sqlDAdp.SelectCommand = sqlCmd
                ' Fill opens and closes the connection itself when it finds it closed, so the
                ' check below closes it only when it was already open.
                sqlDAdp.Fill(DsDisp, "Activity")
            End With

            StrSQL = "select Distinct cast(IMID as varchar(100)) as IMID, IMCode,IMName AS IMName  from ImmunizationMaster order by IMName"
            With sqlCmd
                .Connection = cnAdmin
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                sqlDAdp.SelectCommand = sqlCmd
                sqlDAdp.Fill(DsDisp, "IM")
            End With

            ' The function result holds its own reference to the DataSet, so setting DsDisp to
            ' Nothing afterwards does not empty what is returned.
            frmFaCharges_Load = DsDisp
        Catch ex As Exception
            frmFaCharges_Load = Nothing
            DsDisp = Nothing
            objException = ex
        End Try

        If cnAdmin.State = ConnectionState.Open Then
            cnAdmin.Close()
        End If

        cnAdmin = Nothing
        clsDBConnectionObj = Nothing
        sqlCmd = Nothing
        DsDisp = Nothing
        sqlDAdp = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    Public Function find(ByVal StrFilter As String) As DataSet
        Dim StrSQL As String = ""
        Dim objException As Exception = Nothing
        Dim cnAdmin As SqlConnection
        Dim clsDBConnectionObj As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim DsUserList As DataSet
        Dim sqlDAdp As SqlDataAdapter

        clsDBConnectionObj = New DataBaseAccessSystem
        cnAdmin = clsDBConnectionObj.dbConnection()
        sqlCmd = New SqlCommand
        DsUserList = New DataSet
        sqlDAdp = New SqlDataAdapter

        Try
            StrSQL = "Select ImID, ImCode, ImName from ImmunizationMaster"
            If Not StrFilter = "" Then
                ' A non-empty filter is appended as-is after " Where ", so it must be valid SQL
                ' over ImID, ImCode and ImName; an empty string returns every immunization.
                StrSQL = StrSQL & " Where " & StrFilter
            End If
            With sqlCmd
                .Connection = cnAdmin
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                sqlDAdp.SelectCommand = sqlCmd
                sqlDAdp.Fill(DsUserList, "IM")
            End With

            find = DsUserList

        Catch ex As Exception
            find = Nothing
            objException = ex
            DsUserList = Nothing

        End Try

        If cnAdmin.State = ConnectionState.Open Then
            cnAdmin.Close()
        End If

        cnAdmin = Nothing
        clsDBConnectionObj = Nothing
        sqlCmd = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
    Public Function findclick(ByVal strImID As String) As DataSet
        Dim StrSQL As String = ""
        Dim objException As Exception = Nothing
        Dim cnAdmin As SqlConnection
        Dim clsDBConnectionObj As DataBaseAccessSystem
        Dim sqlCmd As SqlCommand
        Dim DsUserList As DataSet
        Dim sqlDAdp As SqlDataAdapter

        clsDBConnectionObj = New DataBaseAccessSystem
        cnAdmin = clsDBConnectionObj.dbConnection()
        sqlCmd = New SqlCommand
        DsUserList = New DataSet
        sqlDAdp = New SqlDataAdapter

        Try
            StrSQL = "Select ActivityMaster.ActivityID, ActivityMaster.Code as AcCode, ActivityMaster.Name,  "
            ' YN is 'Y' only when the outer join found a mapping row for this IMID.
            StrSQL += "CAse When (activitymapping.mappingid is NULL)Then 'N' Else 'Y' END  as YN"
            StrSQL += " from ActivityMaster left outer join activitymapping on activitymaster.ActivityID=activitymapping.activityid"
            ' The IMID test sits in the ON clause, not in a WHERE clause, so activities with no
            ' mapping still appear with 'N'. For example, with activities A, B and C and only A
            ' mapped to X, X gives A 'Y' and B and C 'N'.
            StrSQL = StrSQL & " and activitymapping.ImID=@ImID"
            With sqlCmd
                .Connection = cnAdmin
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Parameters.Clear()
                .Parameters.AddWithValue("@ImID", strImID & "")
                sqlDAdp.SelectCommand = sqlCmd
                ' The rows land in a "Mapping" table whose code column is named AcCode, unlike the
                ' Code column in the "Activity" table from frmFaCharges_Load.
                sqlDAdp.Fill(DsUserList, "Mapping")
            End With

            findclick = DsUserList

        Catch ex As Exception
            findclick = Nothing
            objException = ex
            DsUserList = Nothing

        End Try

        If cnAdmin.State = ConnectionState.Open Then
            cnAdmin.Close()
        End If

        cnAdmin = Nothing
        clsDBConnectionObj = Nothing
        sqlCmd = Nothing

        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
End Class
