' Maintains transporter records in SQL Server and the location list used to assign them. Each
' method opens its own connection from DataBaseAccessSystem and closes it in Finally.
' frmSpTransport_Load returns a company's locations, cmdFind_Click searches transporters by
' optional exact-match criteria, and CmdSave_Click inserts or updates one transporter inside a
' transaction. TransporterID alone identifies a transporter, since the duplicate check and the
' update both match on it. Each method turns a failure into an ApplicationException thrown from
' Finally, so the Nothing or "Error" set in Catch never reaches the caller.
Imports System.Data.SqlClient

Public Class dsSpTransport
    ''' <summary>
    ''' Returns table "Location" with LocationID as text, code, and the Name column aliased as
    ''' LocationName for the given company, ordered by Name. A Nothing company id is bound as an
    ''' empty string.
    ''' </summary>
    Function frmSpTransport_Load(ByVal strCompanyID As String) As DataSet
        Dim strSQLstring As String = ""
        Dim dbsql As New DataBaseAccessSystem
        Dim cnSQL As SqlConnection = dbsql.dbConnection
        Dim dstTransport As New DataSet
        Dim cmdSQL As New SqlCommand
        Dim dadSQL As New SqlDataAdapter
        Dim objException As Exception = Nothing
        Try
            strSQLstring = "select cast(locationid as varchar(100)) as LocationID,code, Name as LocationName from comlocmstr where companyid = @CompanyID  order by Name"

            With cmdSQL
                .Connection = cnSQL
                .CommandType = CommandType.Text
                .CommandText = strSQLstring
            End With
            cmdSQL.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, "")

            dadSQL.SelectCommand = cmdSQL
            dadSQL.Fill(dstTransport, "Location")

            frmSpTransport_Load = dstTransport

        Catch ex As Exception
            frmSpTransport_Load = Nothing
            dstTransport = Nothing
            objException = ex
        Finally
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
            cnSQL = Nothing
            dbsql = Nothing
            cmdSQL = Nothing
            ' Clearing the local variable leaves the result intact, since frmSpTransport_Load
            ' already references the same DataSet.
            dstTransport = Nothing
            dadSQL = Nothing

            If Not objException Is Nothing Then
                ' The rethrow keeps the message plus the class name and the name of the method
                ' where the exception was raised. The original exception is not attached as
                ' InnerException.
                Throw New ApplicationException(objException.Message + ControlChars.NewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
            End If

            objException = Nothing
        End Try
        Return frmSpTransport_Load
    End Function

    ''' <summary>
    ''' Saves only row 0 of the "Transporter" table in dstData, inside a transaction. A saveMode of
    ''' "add" inserts after checking that the TransporterID is unused anywhere in the transporter
    ''' table. Any other value updates the row with that TransporterID.
    ''' </summary>
    Function CmdSave_Click(ByVal dstData As DataSet, ByVal saveMode As String) As String
        Dim strSQLString As String = ""
        Dim objException As Exception = Nothing
        Dim intFlags As Integer
        Dim intFlagCheck As Integer

        Dim dbsql As New DataBaseAccessSystem
        Dim cnSQL As SqlConnection = dbsql.dbConnection()
        ' The transaction starts outside Try, so dbConnection has to return an open connection. A
        ' failure here is neither rolled back nor wrapped.
        Dim sqlTrnsaction As SqlTransaction = cnSQL.BeginTransaction
        Dim cmdSQL As New SqlCommand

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
            Dim drwFlxRow As DataRow = dstData.Tables("Transporter").Rows(0)

            If saveMode = "add" Then
                strSQLString = " select count(*) from transporter where transporterid = @TransporterID "
                cmdSQL.Parameters.Clear()
                cmdSQL.CommandText = strSQLString
                cmdSQL.Parameters.Add("@TransporterID", SqlDbType.VarChar).Value = drwFlxRow("TransporterID")
                ' The count is converted to Integer. A value of 0 means no transporter has this
                ' code yet.
                intFlagCheck = cmdSQL.ExecuteScalar

                'if function returns 0 then entry does not exist
                If intFlagCheck < 1 Then
                    'insert statement to be executed when add mode has been selected
                    strSQLString = " insert into transporter(LocationID, TransporterID, TransporterName,"
                    strSQLString = strSQLString + " Person, Add1, Add2, City, Pin, TelNo, FaxNo, EmailID, URL) "

                    strSQLString = strSQLString + " values (@LocationID, @TransporterID, @TransporterName, "
                    strSQLString = strSQLString + " @Person, @Add1, @Add2, @City, @Pin, @TelNo, @FaxNo, @EmailID, @URL) "


                    cmdSQL.Parameters.Clear()
                    cmdSQL.CommandText = strSQLString
                    ' LocationID is converted with ToString, so a DBNull location becomes an empty
                    ' string. The other eleven fields are passed as stored, and DBNull values
                    ' reach the database as NULL.
                    cmdSQL.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = drwFlxRow("LocationID").ToString()
                    cmdSQL.Parameters.Add("@TransporterID", SqlDbType.VarChar).Value = drwFlxRow("TransporterID")
                    cmdSQL.Parameters.Add("@TransporterName", SqlDbType.VarChar).Value = drwFlxRow("TransporterName")
                    cmdSQL.Parameters.Add("@Person", SqlDbType.VarChar).Value = drwFlxRow("Person")
                    cmdSQL.Parameters.Add("@Add1", SqlDbType.VarChar).Value = drwFlxRow("Add1")
                    cmdSQL.Parameters.Add("@Add2", SqlDbType.VarChar).Value = drwFlxRow("Add2")
                    cmdSQL.Parameters.Add("@City", SqlDbType.VarChar).Value = drwFlxRow("City")
                    cmdSQL.Parameters.Add("@Pin", SqlDbType.VarChar).Value = drwFlxRow("Pin")
                    cmdSQL.Parameters.Add("@TelNo", SqlDbType.VarChar).Value = drwFlxRow("TelNo")
                    cmdSQL.Parameters.Add("@FaxNo", SqlDbType.VarChar).Value = drwFlxRow("FaxNo")
                    cmdSQL.Parameters.Add("@EmailID", SqlDbType.VarChar).Value = drwFlxRow("EmailID")
                    cmdSQL.Parameters.Add("@URL", SqlDbType.VarChar).Value = drwFlxRow("URL")

                    cmdSQL.ExecuteNonQuery()
                Else
                    CmdSave_Click = "This Transporter Code Exists. Please try another "
                    ' Rollback ends the transaction before Exit Function. Finally still runs and
                    ' closes the connection, and the duplicate message is returned, not thrown.
                    sqlTrnsaction.Rollback()

                    Exit Function
                End If
            Else
                'update statement to be executed when edit mode has been selected
                strSQLString = "update transporter set LocationID = @LocationID,  "
                strSQLString = strSQLString + " TransporterName = @TransporterName, Person = @Person, Add1 = @Add1, "
                strSQLString = strSQLString + " Add2 = @Add2, City = @City, Pin = @Pin, TelNo = @TelNo, FaxNo = @FaxNo, EmailID = @EmailID, URL = @URL where TransporterID = @TransporterID"

                cmdSQL.Parameters.Clear()
                cmdSQL.CommandText = strSQLString
                cmdSQL.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = drwFlxRow("LocationID").ToString()
                cmdSQL.Parameters.Add("@TransporterID", SqlDbType.VarChar).Value = drwFlxRow("TransporterID")
                cmdSQL.Parameters.Add("@TransporterName", SqlDbType.VarChar).Value = drwFlxRow("TransporterName")
                cmdSQL.Parameters.Add("@Person", SqlDbType.VarChar).Value = drwFlxRow("Person")
                cmdSQL.Parameters.Add("@Add1", SqlDbType.VarChar).Value = drwFlxRow("Add1")
                cmdSQL.Parameters.Add("@Add2", SqlDbType.VarChar).Value = drwFlxRow("Add2")
                cmdSQL.Parameters.Add("@City", SqlDbType.VarChar).Value = drwFlxRow("City")
                cmdSQL.Parameters.Add("@Pin", SqlDbType.VarChar).Value = drwFlxRow("Pin")
                cmdSQL.Parameters.Add("@TelNo", SqlDbType.VarChar).Value = drwFlxRow("TelNo")
                cmdSQL.Parameters.Add("@FaxNo", SqlDbType.VarChar).Value = drwFlxRow("FaxNo")
                cmdSQL.Parameters.Add("@EmailID", SqlDbType.VarChar).Value = drwFlxRow("EmailID")
                cmdSQL.Parameters.Add("@URL", SqlDbType.VarChar).Value = drwFlxRow("URL")
                cmdSQL.ExecuteNonQuery()
            End If

            drwFlxRow = Nothing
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

    ''' <summary>
    ''' Returns table "Transporter" with transporters joined to their location names, using one
    ''' exact-match condition per non-empty argument. Nothing counts as empty under VB string
    ''' comparison. No company condition is applied, so when every argument is empty, every
    ''' transporter in the table is returned.
    ''' </summary>
    Function cmdFind_Click(ByVal strLocation As String, ByVal strTransporterCode As String, ByVal strTransporterName As String, _
                            ByVal strPerson As String, ByVal strCity As String) As DataSet
        Dim strSQLString As String = ""
        Dim dstTransporter As New DataSet
        Dim objException As Exception = Nothing

        Dim dbsql As New DataBaseAccessSystem
        Dim cnSQL As SqlConnection = dbsql.dbConnection()
        Dim cmdSQL As SqlCommand = New SqlCommand
        Dim dadSQL As SqlDataAdapter = New SqlDataAdapter
        Try
            If strLocation <> "" Then
                strSQLString = strSQLString & " and transporter.LocationID = @LocationID"
                cmdSQL.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocation
            End If

            If strTransporterCode <> "" Then
                strSQLString = strSQLString & " and transporter.transporterID = @TransporterID"
                cmdSQL.Parameters.Add("@TransporterID", SqlDbType.VarChar).Value = strTransporterCode
            End If

            If strTransporterName <> "" Then
                strSQLString = strSQLString & " and transporter.TransporterName = @TransporterName"
                cmdSQL.Parameters.Add("@TransporterName", SqlDbType.VarChar).Value = strTransporterName
            End If

            If strPerson <> "" Then
                ' person is unqualified, so it resolves only while comlocmstr has no column of the
                ' same name.
                strSQLString = strSQLString & " and person = @Person"
                cmdSQL.Parameters.Add("@Person", SqlDbType.VarChar).Value = strPerson
            End If

            If strCity <> "" Then
                strSQLString = strSQLString & " and transporter.City = @City"
                cmdSQL.Parameters.Add("@City", SqlDbType.VarChar).Value = strCity
            End If
            ' Each condition starts with " and", so Substring(4) removes those four characters
            ' from the first one. Example: with only a city given, " and transporter.City = @City"
            ' becomes " transporter.City = @City", and the clause reads " where  transporter.City
            ' = @City". With no arguments, the where clause is left out entirely.
            If strSQLString <> "" Then
                strSQLString = " where " & strSQLString.Substring(4, strSQLString.Length - 4)
            End If

            ' The filter text is built first and appended after the join. The parameters already
            ' added stay on cmdSQL and match the names that text uses.
            strSQLString = " select transporter.LocationID, l.LocName as LocationName,TransporterID, TransporterName, Person, " & _
                " transporter.Add1, transporter.Add2, transporter.City, transporter.Pin, transporter.TelNo, transporter.FaxNo, transporter.EmailID, transporter.URL  " & _
                " from transporter inner join comlocmstr l on transporter.locationid = l.locationID " & strSQLString
            With cmdSQL
                .Connection = cnSQL
                .CommandType = CommandType.Text
                .CommandText = strSQLString
            End With


            dadSQL.SelectCommand = cmdSQL
            dadSQL.Fill(dstTransporter, "Transporter")

            cmdFind_Click = dstTransporter
        Catch ex As Exception
            cmdFind_Click = Nothing
            objException = ex
        Finally
            If cnSQL.State = ConnectionState.Open Then
                cnSQL.Close()
            End If
            cnSQL = Nothing
            dbsql = Nothing
            cmdSQL = Nothing
            dstTransporter = Nothing
            dadSQL = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message + ControlChars.NewLine + TypeName(Me) + ":" + objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
        Return cmdFind_Click
    End Function

End Class
