' Reads and writes road permit rows for a company's locations in SQL Server. Each method opens its
' own connection from DataBaseAccessSystem and closes it in Finally. Fillcombo loads the location
' list and cmdFind_Click returns permits filtered by optional criteria. CmdSave_Click and
' CmdDelete_Click change roadpermit inside a transaction that is committed on success and rolled
' back on error. A permit is identified by the pair LocationID and PermitNumber, which the
' duplicate check, the update and the delete all match on. Every method catches a failure and
' rethrows it from Finally as an ApplicationException, so callers get an exception rather than the
' error value set in Catch.
Imports System.Data.SqlClient

Public Class dsSpRoadPermit
    ''' <summary>
    ''' Returns a DataSet with one table named "Location" that holds LocationID as text, code and
    ''' LocName for the given company, sorted by LocName. A Nothing company id is bound as an empty
    ''' string instead of a null parameter.
    ''' </summary>
    Function Fillcombo(ByVal strCOM_ID As String) As DataSet
        Dim strSQLstring As String = ""
        Dim dstLocation As New DataSet
        Dim objException As Exception = Nothing


        Dim dbsql As New DataBaseAccessSystem
        Dim cnSQL As SqlConnection = dbsql.dbConnection()
        Dim cmdSQL As SqlCommand = New SqlCommand
        Dim dadSQL As SqlDataAdapter = New SqlDataAdapter

        Try
            ' LocationID is cast to varchar(100) so the column reaches the caller as a string.
            ' This matches the VarChar parameters that the delete, find and save methods bind
            ' LocationID with.
            strSQLstring = "select cast(LocationID as varchar(100)) as LocationID, code, LocName from comlocmstr where companyid = @CompanyID order by locname "
            With cmdSQL
                .Connection = cnSQL
                .CommandType = CommandType.Text
                .CommandText = strSQLstring
            End With
            cmdSQL.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCOM_ID, "")
            dadSQL.SelectCommand = cmdSQL
            ' Fill opens the connection itself if it is closed and leaves it in the state it found
            ' it. The check in Finally covers a connection that dbConnection returned already
            ' open.
            dadSQL.Fill(dstLocation, "Location")
            Fillcombo = dstLocation
        Catch ex As Exception
            Fillcombo = Nothing
            dstLocation = Nothing
            objException = ex
        Finally
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
            cnSQL = Nothing
            dbsql = Nothing
            cmdSQL = Nothing
            ' Clearing the local variable does not affect the result, because Fillcombo already
            ' holds a reference to the same DataSet.
            dstLocation = Nothing
            dadSQL = Nothing
            If Not objException Is Nothing Then
                ' Only the message is kept, followed by the class name and the name of the method
                ' where the exception was raised, which may be a SqlClient method rather than
                ' Fillcombo. The original exception is not attached as InnerException. Because the
                ' throw happens here, the Nothing set in Catch is never returned.
                Throw New ApplicationException(objException.Message + ControlChars.NewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

        Return Fillcombo

    End Function

    ''' <summary>
    ''' Deletes the permit identified by location and permit number inside a transaction and returns
    ''' a status text. On success it returns "Data deleted successfully"; on failure it throws from
    ''' Finally.
    ''' </summary>
    Function CmdDelete_Click(ByVal strLocation As String, ByVal strPermit As String) As String

        Dim strSQLString As String = ""
        Dim objException As Exception = Nothing

        Dim dbsql As New DataBaseAccessSystem
        Dim cnSQL As SqlConnection = dbsql.dbConnection()
        ' BeginTransaction runs before Try, so dbConnection has to hand back an open connection.
        ' If the call fails here, the error propagates unwrapped and the Finally cleanup never
        ' runs.
        Dim sqlTrnsaction As SqlTransaction = cnSQL.BeginTransaction
        Dim cmdSQL As New SqlCommand
        Try
            strSQLString = ""
            With cmdSQL
                .Connection = cnSQL
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Transaction = sqlTrnsaction
            End With
            'Delete Permit for the Selected Location
            strSQLString = "delete from roadpermit"
            strSQLString = strSQLString + " where LocationID = @LocationID and PermitNumber = @PermitNumber"

            'assign parameter and execute delete query
            cmdSQL.Parameters.Clear()
            cmdSQL.CommandText = strSQLString
            cmdSQL.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocation
            cmdSQL.Parameters.Add("@PermitNumber", SqlDbType.VarChar).Value = strPermit
            ' The affected row count is not checked, so a location and permit pair that matches no
            ' row still reports success.
            cmdSQL.ExecuteNonQuery()

            sqlTrnsaction.Commit()
            CmdDelete_Click = "Data deleted successfully"
        Catch ex As Exception
            ' Rollback undoes the delete. The "Error" text is then superseded by the
            ' ApplicationException thrown in Finally.
            sqlTrnsaction.Rollback()
            CmdDelete_Click = "Error"
            objException = ex
        Finally
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
            cnSQL = Nothing
            sqlTrnsaction = Nothing
            dbsql = Nothing
            cmdSQL = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message + ControlChars.NewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
        Return CmdDelete_Click

    End Function

    Function cmdFind_Click(ByVal strLocation As String, ByVal strPermit As String, ByVal strDescription As String, _
                            ByVal strStatus As String, ByVal StrCOM_ID As String) As DataSet
        Dim strSQLString As String = ""
        Dim dstRoadPermit As New DataSet
        Dim objException As Exception = Nothing

        Dim dbSql As New DataBaseAccessSystem
        Dim cnSQL As SqlConnection = dbSql.dbConnection()
        Dim cmdSQL As SqlCommand = New SqlCommand
        Dim dadSQL As SqlDataAdapter = New SqlDataAdapter
        Try
            strSQLString = " SELECT  cast(roadpermit.LocationID as varchar(100)) as LocationID, comlocmstr.locname AS LocationName,  "
            strSQLString = strSQLString & " roadpermit.PermitNumber as RoadPermitNumber,  "
            strSQLString = strSQLString & " roadpermit.Description, roadpermit.Active  "
            strSQLString = strSQLString & " from roadpermit inner join comlocmstr on  "
            strSQLString = strSQLString & " roadpermit.locationID = comlocmstr.locationid  "
            strSQLString = strSQLString & " where comlocmstr.CompanyID = @CompanyID "
            ' The company condition is always present, so results never cross companies, whatever
            ' the other arguments are.
            cmdSQL.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(StrCOM_ID, "")
            If strLocation <> "" Then
                strSQLString = strSQLString & " and roadpermit.LocationID = @LocationID "
                cmdSQL.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocation
            End If

            If strPermit <> "" Then
                strSQLString = strSQLString & " and roadpermit.PermitNumber = @PermitNumber "
                cmdSQL.Parameters.Add("@PermitNumber", SqlDbType.VarChar).Value = strPermit
            End If

            If strDescription <> "" Then
                strSQLString = strSQLString & " and roadpermit.Description = @Description "
                cmdSQL.Parameters.Add("@Description", SqlDbType.VarChar).Value = strDescription
            End If

            If strStatus <> "" Then
                strSQLString = strSQLString & " and roadpermit.Active = @Active "
                cmdSQL.Parameters.Add("@Active", SqlDbType.VarChar).Value = strStatus
            End If

            ' The parameters were added before the command text was assigned. Their order does not
            ' matter, because SqlClient binds them by name.
            With cmdSQL
                .Connection = cnSQL
                .CommandType = CommandType.Text
                .CommandText = strSQLString
            End With

            dadSQL.SelectCommand = cmdSQL
            dadSQL.Fill(dstRoadPermit, "find")

            cmdFind_Click = dstRoadPermit
        Catch ex As Exception
            cmdFind_Click = Nothing
            objException = ex
        Finally
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
            cnSQL = Nothing
            dbSql = Nothing
            cmdSQL = Nothing
            dstRoadPermit = Nothing
            dadSQL = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message + ControlChars.NewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
        Return cmdFind_Click
    End Function

    ''' <summary>
    ''' Saves the rows of table "SaveRoadPermit" in dstFlx inside one transaction and returns a
    ''' status text. A saveMode of "edit" runs updates. Any other value takes the insert path, which
    ''' inserts row 0 only after checking that its location and permit pair is not already in
    ''' roadpermit.
    ''' </summary>
    Function CmdSave_Click(ByVal dstFlx As DataSet, ByVal saveMode As String) As String
        Dim strSQLString As String = ""
        Dim objException As Exception = Nothing
        Dim intFlags As Integer
        Dim intFlagCheck As Integer

        Dim dbsql As New DataBaseAccessSystem
        Dim cnSQL As SqlConnection = dbsql.dbConnection()
        Dim sqlTrnsaction As SqlTransaction = cnSQL.BeginTransaction
        Dim cmdSQL As New SqlCommand
        Dim intCountRow As Integer

        intFlags = 0
        intFlagCheck = 0

        Try
            strSQLString = ""

            With cmdSQL
                .Connection = cnSQL
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Transaction = sqlTrnsaction
            End With
            'assign variables with parameters 
            Dim drwFlxRow As DataRow = dstFlx.Tables("SaveRoadPermit").Rows(0)

            If saveMode = "add" Then
                intFlags = 0

            ElseIf saveMode = "edit" Then
                intFlags = 1
            End If

            ' intFlags stays 0 unless saveMode is "edit", so an unrecognised mode such as "" is
            ' handled as an add.
            If intFlags < 1 Then
                strSQLString = " select count (*) from roadpermit "
                strSQLString = strSQLString + " where locationid = @LocationID and "
                strSQLString = strSQLString + " PermitNumber = @PermitNumber "
                cmdSQL.Parameters.Clear()
                cmdSQL.CommandText = strSQLString
                cmdSQL.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = drwFlxRow("LocationID")
                cmdSQL.Parameters.Add("@PermitNumber", SqlDbType.VarChar).Value = drwFlxRow("RoadPermitNumber")
                ' The count(*) result is converted to Integer. A value of 0 means the pair is
                ' free; 1 or more means it already exists.
                intFlagCheck = cmdSQL.ExecuteScalar
                If intFlagCheck < 1 Then
                    strSQLString = "insert into roadpermit"
                    strSQLString = strSQLString + " (LocationID, PermitNumber, Description, Active) values "
                    strSQLString = strSQLString + " (@LocationID, @PermitNumber, @Description, @Active) "
                    cmdSQL.Parameters.Clear()
                    cmdSQL.CommandText = strSQLString
                    ' LocationID goes through ToString here, so a DBNull location becomes an empty
                    ' string. The other fields are passed as stored, and a DBNull value reaches
                    ' the database as NULL.
                    cmdSQL.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = drwFlxRow("LocationID").ToString()
                    cmdSQL.Parameters.Add("@PermitNumber", SqlDbType.VarChar).Value = drwFlxRow("RoadPermitNumber")
                    cmdSQL.Parameters.Add("@Description", SqlDbType.VarChar).Value = drwFlxRow("Description")
                    cmdSQL.Parameters.Add("@Active", SqlDbType.VarChar).Value = drwFlxRow("Active")
                    cmdSQL.ExecuteNonQuery()
                Else
                    ' Exit Function inside Try still runs Finally, which closes the connection.
                    ' objException is Nothing at this point, so the duplicate message is returned
                    ' rather than thrown.
                    CmdSave_Click = "This combination for location and Permit Number exists. Please change the permit number "
                    sqlTrnsaction.Rollback()
                    Exit Function
                End If

            Else
                ' With a single row the update uses drwFlxRow. With several rows it loops over all
                ' of them, and each update runs in the same transaction, so one failure rolls back
                ' every earlier row.
                If dstFlx.Tables("SaveRoadPermit").Rows.Count = 1 Then
                    ' LocationID and PermitNumber are matched against and set to the same
                    ' parameter values, so only Description and Active actually change. A pair
                    ' that is not in the table updates no row and is still reported as saved.
                    strSQLString = "update RoadPermit set LocationID = @LocationID, PermitNumber = @PermitNumber, "
                    strSQLString = strSQLString + " Description = @Description, Active = @Active "
                    strSQLString = strSQLString + " where LocationID = @LocationID and PermitNumber = @PermitNumber "

                    cmdSQL.Parameters.Clear()
                    cmdSQL.CommandText = strSQLString
                    cmdSQL.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = drwFlxRow("LocationID").ToString()
                    cmdSQL.Parameters.Add("@PermitNumber", SqlDbType.VarChar).Value = drwFlxRow("RoadPermitNumber")
                    cmdSQL.Parameters.Add("@Description", SqlDbType.VarChar).Value = drwFlxRow("Description")
                    cmdSQL.Parameters.Add("@Active", SqlDbType.VarChar).Value = drwFlxRow("Active")
                    cmdSQL.ExecuteNonQuery()
                Else

                    For intCountRow = 0 To dstFlx.Tables("SaveRoadPermit").Rows.Count - 1
                        Dim drwFlxRow1 As DataRow = dstFlx.Tables("SaveRoadPermit").Rows(intCountRow)
                        strSQLString = "update RoadPermit set LocationID = @LocationID, PermitNumber = @PermitNumber, "
                        strSQLString = strSQLString + " Description = @Description, Active = @Active "
                        strSQLString = strSQLString + " where LocationID = @LocationID and PermitNumber = @PermitNumber "
                        cmdSQL.Parameters.Clear()
                        cmdSQL.CommandText = strSQLString
                        cmdSQL.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = drwFlxRow1("LocationID").ToString()
                        cmdSQL.Parameters.Add("@PermitNumber", SqlDbType.VarChar).Value = drwFlxRow1("RoadPermitNumber")
                        cmdSQL.Parameters.Add("@Description", SqlDbType.VarChar).Value = drwFlxRow1("Description")
                        cmdSQL.Parameters.Add("@Active", SqlDbType.VarChar).Value = drwFlxRow1("Active")
                        cmdSQL.ExecuteNonQuery()
                        drwFlxRow1 = Nothing
                    Next
                End If

            End If

            drwFlxRow = Nothing
            ' Commit runs only after every statement on the chosen path has succeeded. The success
            ' text is set after it.
            sqlTrnsaction.Commit()
            CmdSave_Click = "Data saved successfully"
        Catch ex As Exception
            sqlTrnsaction.Rollback()
            CmdSave_Click = "Error"
            objException = ex
        Finally
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
            cnSQL = Nothing
            sqlTrnsaction = Nothing
            dbsql = Nothing
            cmdSQL = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message + ControlChars.NewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
        Return CmdSave_Click

    End Function

End Class
