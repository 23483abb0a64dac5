Imports System.Data.SqlClient
''' <summary>
''' Each method gets its own connection from DataBaseAccessSystem and closes it before leaving. A
''' database failure comes back to the caller as an ApplicationException that holds the original
''' message and the name of the failing method, not as a return value.
''' </summary>
Public Class dsUserRights

    ''' <summary>
    ''' Removes a user and every group/location link for that user in one transaction. It returns a
    ''' success message, and any failure is thrown.
    ''' </summary>
    Public Function CmdDelete_Click(ByVal strUserID As String) As String
        Dim strSQL As String = ""

        Dim sysx As Exception = Nothing

        Dim mydbaccesssystem As New DataBaseAccessSystem
        Dim mycon As SqlConnection = mydbaccesssystem.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must return one already
        ' opened. Once a local transaction is pending, SqlClient refuses any command on this
        ' connection that does not carry it.
        Dim myTran As SqlTransaction = mycon.BeginTransaction
        Dim mycmd As New SqlCommand
        Dim res As String
        Try
            ' The command is tied to the connection and transaction once, up front. Each statement
            ' below then only swaps the text and parameters, and still runs inside myTran.
            strSQL = ""
            With mycmd
                .Connection = mycon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = myTran
            End With

            ' The link rows are deleted before the user row, so no comUserGroupLocation row is
            ' left naming a user who no longer exists.
            strSQL = "delete from comUserGroupLocation where UserID = @UserID "
            mycmd.Parameters.Clear()
            mycmd.CommandText = strSQL
            mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = strUserID
            mycmd.ExecuteNonQuery()

            strSQL = "delete from comUserMstr where UserID = @UserID "
            mycmd.Parameters.Clear()
            mycmd.CommandText = strSQL
            mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = strUserID
            mycmd.ExecuteNonQuery()

            ' Both deletes become visible together only here. A failure in either one leaves both
            ' tables untouched.
            myTran.Commit()
            res = "Data deleted successfully"
        Catch ex As Exception
            ' The "Error" set here is never returned, because sysx is now set and the Throw
            ' further down fires first.
            myTran.Rollback()
            res = "Error"
            sysx = ex

        End Try

        If mycon.State = ConnectionState.Open Then mycon.Close()
        mycon = Nothing
        myTran = Nothing
        mydbaccesssystem = Nothing
        mycmd = Nothing
        If Not sysx Is Nothing Then Throw New ApplicationException(sysx.Message & vbCrLf & TypeName(Me) & ":" & sysx.TargetSite.Name)

        sysx = Nothing
        Return res
    End Function


    ''' <summary>
    ''' Builds the two grids CmdSave_Click reads back. "comLocMstr" has one row per location of the
    ''' company, and "comGroupLocMstr" has one row per location and group pair. Each row carries a
    ''' YN flag showing the user's current access.
    ''' </summary>
    Public Function fill_flxlocationGroup(ByVal struserid As String, ByVal strCompanyID As String) As DataSet
        Dim strSQL As String = ""
        Dim ds1 As New DataSet
        Dim sysx As Exception = Nothing

        Dim mydbaccesssystem As New DataBaseAccessSystem
        Dim mycon As SqlConnection = mydbaccesssystem.dbConnection
        Dim mycmd As New SqlCommand
        Dim myDA As New SqlDataAdapter

        Try

            strSQL = " SELECT comLocMstr.LocationID, comLocMstr.Code as LocationCode,comlocmstr.companyid, "
            strSQL = strSQL & " comLocMstr.LocName as LocationName, ISNULL(comUserMstr.YN, 'N') AS YN"
            strSQL = strSQL & " FROM "
            ' Groups collapse to one row per user and location. MAX works because 'Y' sorts after
            ' 'N', so a location with link rows 'N' and 'Y' shows as 'Y'.
            strSQL = strSQL & " (select userid, LocationID,MAX(YN) as YN from comUserGroupLocation group by userid, LocationID)"
            strSQL = strSQL & " comUserMstr "
            ' The right outer join keeps every location of the company even when the user has no
            ' link there, and ISNULL then reports 'N'. The UserID test sits in the ON clause, so
            ' it narrows the matched links without dropping any location.
            strSQL = strSQL & " RIght outer JOIN comLocMstr ON comUserMstr.LocationID = comLocMstr.LocationID "
            strSQL = strSQL & " AND comUserMstr.UserID LIKE @UserID"
            strSQL = strSQL & " where comlocmstr.companyid = @CompanyID"
            strSQL = strSQL & " ORDER BY comLocMstr.LocName"
            With mycmd
                .Connection = mycon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                ' Nothing arguments are sent as empty strings. An empty company ID matches no
                ' location, so both tables come back empty.
                .Parameters.Add("@UserID", SqlDbType.VarChar).Value = If(struserid, "")
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, "")
            End With
            myDA.SelectCommand = mycmd
            myDA.Fill(ds1, "comLocMstr")


            ' Each location is paired with every group, and the user's link is joined in where one
            ' exists. For example, 3 locations and 4 groups give 12 rows, each defaulting to YN
            ' 'N'.
            strSQL = " SELECT  comLocMstr.LocationID,  comGroupMstr.GroupID, comGroupMstr.Name as GroupName,"
            strSQL = strSQL & " comGroupMstr.Description as GroupDescription, ISNULL(comUserGroupLocation.YN, 'N') AS YN"
            strSQL = strSQL & " FROM comLocMstr CROSS JOIN comGroupMstr LEFT OUTER JOIN"
            strSQL = strSQL & " comUserGroupLocation ON comLocMstr.LocationID = comUserGroupLocation.LocationID AND "
            strSQL = strSQL & " comUserGroupLocation.GroupID = comGroupMstr.GroupID AND "
            strSQL = strSQL & " comUserGroupLocation.UserID = @UserID where comlocmstr.companyid = @CompanyID ORDER BY comLocMstr.LocName "
            With mycmd
                .Connection = mycon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.Add("@UserID", SqlDbType.VarChar).Value = If(struserid, "")
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, "")
            End With
            myDA.SelectCommand = mycmd
            ' Both selects fill the same DataSet under the table names CmdSave_Click expects. The
            ' command is reused after clearing its parameters so the second query is bound afresh.
            myDA.Fill(ds1, "comGroupLocMstr")

            fill_flxlocationGroup = ds1
        Catch ex As Exception
            fill_flxlocationGroup = Nothing
            sysx = ex

        End Try

        If mycon.State = ConnectionState.Open Then mycon.Close()
        mycon = Nothing
        mydbaccesssystem = Nothing
        mycmd = Nothing
        ds1 = Nothing
        myDA = Nothing

        If Not sysx Is Nothing Then
            Throw New ApplicationException(sysx.Message & vbCrLf & TypeName(Me) & ":" & sysx.TargetSite.Name)
        End If
        sysx = Nothing
    End Function

    ''' <summary>
    ''' Saves one user and that user's access from the DataSet built by fill_flxlocationGroup, plus
    ''' a "User" table whose row 0 holds the user fields and CompanyID. All writes share one
    ''' transaction.
    ''' </summary>
    Public Function CmdSave_Click(ByVal mdataset As DataSet) As String
        Dim strSQL As String = ""

        Dim sysx As Exception = Nothing

        Dim mydbaccesssystem As New DataBaseAccessSystem
        Dim mycon As SqlConnection = mydbaccesssystem.dbConnection
        Dim myTran As SqlTransaction = mycon.BeginTransaction
        Dim mycmd As New SqlCommand

        Try


            strSQL = ""
            With mycmd
                .Connection = mycon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = myTran
            End With

            ''Insert user
            Dim mdr As System.Data.DataRow = mdataset.Tables("User").Rows(0)
            ' xx walks the location rows and j walks the group rows of the current location.
            Dim xx, iCount, iCount1, i As Integer
            Dim strLocationID As String
            Dim strLocation As String
            Dim j As Integer

            ' When comLocMstr has no rows the loop body never runs. In that case no user row is
            ' inserted or updated, but the cleanup delete below still runs.
            For xx = 0 To mdataset.Tables("comLocMstr").Rows.Count - 1

                ' The existence check is repeated for each location. For a new user only the first
                ' pass finds zero rows and inserts; every later pass sees the new row, because it
                ' is in the same transaction, and takes the update branch.
                strSQL = "select count(*) from comusermstr where UserID = @UserID "
                mycmd.Parameters.Clear()
                mycmd.CommandText = strSQL
                mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = mdr("UserID")
                iCount = mycmd.ExecuteScalar()

                ' On the insert pass, group links are written only when the location itself is
                ' flagged 'Y'. Only groups flagged 'Y' are added, so no 'N' link rows are created
                ' here.
                If iCount < 1 Then


                    strSQL = "insert into comusermstr"
                    strSQL = strSQL & " (UserID, /*LocationID, */ FirstName, MiddleName, LastName, FullName, Department, "
                    strSQL = strSQL & " Title, Designation, Pwd, CPwd,Email, YN )values "
                    strSQL = strSQL & " (@UserID, /*@LocationID, */ @FirstName, @MiddleName, @LastName, @FullName, @Department, "
                    strSQL = strSQL & " @Title, @Designation, @Password, @ConfirmPassword,@Email, 'Y' )"
                    mycmd.Parameters.Clear()
                    mycmd.CommandText = strSQL
                    mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = mdr("UserID")
                    mycmd.Parameters.Add("@FirstName", SqlDbType.VarChar).Value = mdr("FirstName")
                    mycmd.Parameters.Add("@MiddleName", SqlDbType.VarChar).Value = mdr("MiddleName")
                    mycmd.Parameters.Add("@LastName", SqlDbType.VarChar).Value = mdr("LastName")
                    mycmd.Parameters.Add("@FullName", SqlDbType.VarChar).Value = mdr("FullName")
                    mycmd.Parameters.Add("@Department", SqlDbType.VarChar).Value = mdr("Department")
                    mycmd.Parameters.Add("@Title", SqlDbType.VarChar).Value = mdr("Title")
                    mycmd.Parameters.Add("@Designation", SqlDbType.VarChar).Value = mdr("Designation")
                    mycmd.Parameters.Add("@Password", SqlDbType.VarChar).Value = mdr("Password")
                    mycmd.Parameters.Add("@ConfirmPassword", SqlDbType.VarChar).Value = mdr("ConfirmPassword")
                    mycmd.Parameters.Add("@Email", SqlDbType.VarChar).Value = mdr("Email")
                    mycmd.Parameters.Add("@YN", SqlDbType.Char).Value = mdr("YN")

                    ' The user's YN column is written as the literal 'Y' in the statement text
                    ' above.
                    mycmd.ExecuteNonQuery()


                    If mdataset.Tables("comLocMstr").Rows(xx)("YN") = "Y" Then
                        strLocationID = mdataset.Tables("comLocMstr").Rows(xx)("LocationID").ToString
                        ' The filter limits the group view to the current location. For example,
                        ' LocationID 'L1' leaves only the group rows for L1, and j then runs over
                        ' just those rows. The last filter set stays on the caller's DataSet after
                        ' return.
                        mdataset.Tables("comGroupLocMstr").DefaultView.RowFilter = "LocationID = '" & strLocationID & "' "
                        For j = 0 To mdataset.Tables("comGroupLocMstr").DefaultView.Count - 1
                            With mdataset.Tables("comGroupLocMstr").DefaultView(j)
                                If .Item("YN") = "Y" Then

                                    strSQL = "insert into comUserGroupLocation"
                                    strSQL = strSQL & " (UserGroupLocationID, UserID, GroupID, LocationID, CompanyID, YN) "
                                    strSQL = strSQL & " values (newid(), @UserID, @GroupID, @LocationID, @CompanyID, @YN )"
                                    mycmd.Parameters.Clear()
                                    mycmd.CommandText = strSQL
                                    ' UserID and CompanyID come from the "User" row for every
                                    ' link, and LocationID comes from the outer loop's location
                                    ' row.
                                    mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = mdataset.Tables("User").Rows(0)("UserID")
                                    mycmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = .Item("GroupID").ToString
                                    mycmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = mdataset.Tables("comLocMstr").Rows(xx)("LocationID").ToString
                                    mycmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = mdataset.Tables("User").Rows(0)("CompanyID").ToString
                                    mycmd.Parameters.Add("@YN", SqlDbType.Char).Value = .Item("YN")
                                    mycmd.ExecuteNonQuery()
                                End If
                            End With
                        Next

                    End If
                Else
                    ' The user's own fields, password included, are overwritten on every location
                    ' pass. The values are identical each time, so repeated passes give the same
                    ' result.
                    strSQL = "update comusermstr set "
                    strSQL = strSQL & " FirstName = @FirstName, MiddleName = @MiddleName , LastName = @LastName, "
                    strSQL = strSQL & " FullName = @FullName , Department = @Department, Title = @Title,  "
                    strSQL = strSQL & " Designation = @Designation, YN = @YN, Pwd=@Pwd,CPwd=@CPwd,Email=@Email"
                    strSQL = strSQL & " where UserID = @UserID /*and LocationID = @LocationID */"

                    mycmd.Parameters.Clear()
                    mycmd.CommandText = strSQL
                    mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = mdr("UserID")
                    mycmd.Parameters.Add("@FirstName", SqlDbType.VarChar).Value = mdr("FirstName")
                    mycmd.Parameters.Add("@MiddleName", SqlDbType.VarChar).Value = mdr("MiddleName")
                    mycmd.Parameters.Add("@LastName", SqlDbType.VarChar).Value = mdr("LastName")
                    mycmd.Parameters.Add("@FullName", SqlDbType.VarChar).Value = mdr("FullName")
                    mycmd.Parameters.Add("@Department", SqlDbType.VarChar).Value = mdr("Department")
                    mycmd.Parameters.Add("@Title", SqlDbType.VarChar).Value = mdr("Title")
                    mycmd.Parameters.Add("@Designation", SqlDbType.VarChar).Value = mdr("Designation")
                    mycmd.Parameters.Add("@YN", SqlDbType.Char).Value = mdr("YN")
                    mycmd.Parameters.Add("@Pwd", SqlDbType.VarChar).Value = mdr("Password")
                    mycmd.Parameters.Add("@CPwd", SqlDbType.VarChar).Value = mdr("ConfirmPassword")
                    mycmd.Parameters.Add("@Email", SqlDbType.VarChar).Value = mdr("Email")

                    mycmd.ExecuteNonQuery()

                    'User Group Location Relation
                    strLocationID = mdataset.Tables("comLocMstr").Rows(xx)("LocationID").ToString
                    mdataset.Tables("comGroupLocMstr").DefaultView.RowFilter = "LocationID = '" & strLocationID & "' "

                    ' Unlike the insert branch, every group of the location is visited here,
                    ' whatever its flags. Each one ends up with a link row that is inserted or
                    ' updated.
                    For j = 0 To mdataset.Tables("comGroupLocMstr").DefaultView.Count - 1
                        With mdataset.Tables("comGroupLocMstr").DefaultView(j)
                            ' The count decides between insert and update, so at most one link row
                            ' is created per user, location and group triple by this method.
                            strSQL = "select count(*) from comUserGroupLocation where UserID = @UserID and LocationID = @LocationID and GroupID = @GroupID"
                            mycmd.Parameters.Clear()
                            mycmd.CommandText = strSQL
                            mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = mdataset.Tables("User").Rows(0)("UserID")
                            mycmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = mdataset.Tables("comLocMstr").Rows(xx)("LocationID").ToString
                            mycmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = .Item("GroupID").ToString
                            iCount1 = mycmd.ExecuteScalar()

                            If iCount1 < 1 Then
                                'insert
                                strSQL = "insert into comUserGroupLocation"
                                strSQL = strSQL & " (UserGroupLocationID, UserID, GroupID, LocationID, CompanyID, YN) "
                                strSQL = strSQL & " values (newid(), @UserID, @GroupID, @LocationID, @CompanyID, @YN )"
                                mycmd.Parameters.Clear()
                                mycmd.CommandText = strSQL
                                mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = mdataset.Tables("User").Rows(0)("UserID")
                                mycmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = .Item("GroupID").ToString
                                mycmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = mdataset.Tables("comLocMstr").Rows(xx)("LocationID").ToString
                                mycmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = mdataset.Tables("User").Rows(0)("CompanyID").ToString
                                ' A group keeps its own flag only while its location is 'Y'. If
                                ' the location is 'N', every group there is stored as 'N',
                                ' whatever the group row says. For example, location 'N' with
                                ' group 'Y' gives 'N'.
                                mycmd.Parameters.Add("@YN", SqlDbType.Char).Value = If(mdataset.Tables("comLocMstr").Rows(xx)("YN") = "Y", .Item("YN"), "N")

                                mycmd.ExecuteNonQuery()
                            Else
                                'update
                                strSQL = "update comUserGroupLocation set YN = @YN"
                                strSQL = strSQL & " where UserID = @UserID and GroupID = @GroupID and "
                                strSQL = strSQL & " LocationID = @LocationID and CompanyID = @CompanyID"
                                mycmd.Parameters.Clear()
                                mycmd.CommandText = strSQL
                                mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = mdataset.Tables("User").Rows(0)("UserID")
                                mycmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = .Item("GroupID").ToString
                                mycmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = mdataset.Tables("comLocMstr").Rows(xx)("LocationID").ToString
                                mycmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = mdataset.Tables("User").Rows(0)("CompanyID").ToString
                                ' The same flag rule as the insert applies. The update also
                                ' matches on CompanyID, so a link stored under another company is
                                ' counted above but not changed here.
                                mycmd.Parameters.Add("@YN", SqlDbType.Char).Value = If(mdataset.Tables("comLocMstr").Rows(xx)("YN") = "Y", .Item("YN"), "N")
                                mycmd.ExecuteNonQuery()
                            End If
                        End With
                    Next
                End If
            Next
            mdr = Nothing

            ' Every 'N' link written above is removed here, so only granted links remain. This
            ' statement has no UserID filter, so 'N' rows of every user are deleted, not only this
            ' user's.
            strSQL = " delete from comUserGroupLocation where comUserGroupLocation.YN = 'N' "
            mycmd.CommandText = strSQL
            mycmd.ExecuteNonQuery()


            myTran.Commit()
            CmdSave_Click = "Data saved sucessfully"

            ' Clearing myTran after Commit makes the catch skip Rollback for any failure that
            ' happens past this point.
            myTran = Nothing
        Catch ex As Exception
            ' On any earlier failure, every insert, update and delete of this call is undone
            ' together.
            If Not myTran Is Nothing Then myTran.Rollback()
            CmdSave_Click = "Error"
            sysx = ex
        End Try

        If mycon.State = ConnectionState.Open Then mycon.Close()
        mycon = Nothing
        myTran = Nothing
        mydbaccesssystem = Nothing
        mycmd = Nothing
        If Not sysx Is Nothing Then Throw New ApplicationException(sysx.Message & vbCrLf & TypeName(Me) & ":" & sysx.TargetSite.Name)

        sysx = Nothing

    End Function

    ''' <summary>
    ''' Finds users matching the "ToFind" row. Each non-empty field adds an exact-match condition,
    ''' and all conditions are joined with AND.
    ''' </summary>
    Public Function cmdFind_Click(ByVal dstFlx As DataSet) As DataSet
        Dim mdstsearch As New DataSet

        Dim strSQL As String = ""

        Dim sysx As Exception = Nothing

        Dim mydbaccesssystem As New DataBaseAccessSystem
        Dim mycon As SqlConnection = mydbaccesssystem.dbConnection
        ' The search runs inside a transaction only because it is started here. Commit below ends
        ' it after the read.
        Dim myTran As SqlTransaction = mycon.BeginTransaction
        Dim mycmd As New SqlCommand
        Dim mydacmd As New SqlDataAdapter


        Try

            strSQL = ""
            With mycmd
                .Connection = mycon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = myTran
            End With

            Dim mdr As System.Data.DataRow
            mdr = dstFlx.Tables("ToFind").Rows(0)

            strSQL = ""
            ' Each filled field appends " and X = @X" and binds its own parameter. Fields left
            ' empty add nothing, and when every field is empty, every user row is returned.
            If mdr("UserID") <> "" Then
                strSQL = strSQL & " and UserID = @UserID"
                mycmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = mdr("UserID")
            End If
            If mdr("FirstName") <> "" Then
                strSQL = strSQL & " and FirstName = @FirstName"
                mycmd.Parameters.Add("@FirstName", SqlDbType.VarChar).Value = mdr("FirstName")
            End If
            If mdr("MiddleName") <> "" Then
                strSQL = strSQL & " and MiddleName = @MiddleName"
                mycmd.Parameters.Add("@MiddleName", SqlDbType.VarChar).Value = mdr("MiddleName")
            End If
            If mdr("LastName") <> "" Then
                strSQL = strSQL & " and LastName = @LastName"
                mycmd.Parameters.Add("@LastName", SqlDbType.VarChar).Value = mdr("LastName")
            End If
            If mdr("FullName") <> "" Then
                strSQL = strSQL & " and FullName = @FullName"
                mycmd.Parameters.Add("@FullName", SqlDbType.VarChar).Value = mdr("FullName")
            End If
            If mdr("Designation") <> "" Then
                strSQL = strSQL & " and Designation = @Designation"
                mycmd.Parameters.Add("@Designation", SqlDbType.VarChar).Value = mdr("Designation")
            End If
            If mdr("Department") <> "" Then
                strSQL = strSQL & " and Department = @Department"
                mycmd.Parameters.Add("@Department", SqlDbType.VarChar).Value = mdr("Department")
            End If
            If mdr("Title") <> "" Then
                strSQL = strSQL & " and Title = @Title"
                mycmd.Parameters.Add("@Title", SqlDbType.VarChar).Value = mdr("Title")
            End If
            If mdr("Email") <> "" Then
                strSQL = strSQL & " and Email = @Email"
                mycmd.Parameters.Add("@Email", SqlDbType.VarChar).Value = mdr("Email")
            End If
            ' Substring(4) drops the leading " and" (four characters). For example, " and UserID =
            ' @UserID and Email = @Email" becomes " where  UserID = @UserID and Email = @Email".
            If Not strSQL = "" Then strSQL = " where " & strSQL.Substring(4, strSQL.Length - 4)

            ' The password columns are not selected, so search results never carry them.
            strSQL = " select distinct comusermstr.UserID, comusermstr.FirstName, comusermstr.MiddleName, " & _
                    " comusermstr.LastName, comusermstr.FullName, comusermstr.Department, " & _
                    " comusermstr.Title, comusermstr.Designation,comusermstr.Email" & _
                    " from comusermstr " & strSQL
            mdr = Nothing

            With mycmd
                .Connection = mycon
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            mydacmd.SelectCommand = mycmd
            ' Results land in the table "FindResults", which is what the caller reads.
            mydacmd.Fill(mdstsearch, "FindResults")

            cmdFind_Click = mdstsearch

            myTran.Commit()


            cmdFind_Click = mdstsearch

        Catch ex As Exception
            cmdFind_Click = Nothing
            sysx = ex
        End Try

        If mycon.State = ConnectionState.Open Then mycon.Close()
        mycon = Nothing
        mydbaccesssystem = Nothing
        mycmd = Nothing
        mdstsearch = Nothing
        mydacmd = Nothing

        If Not sysx Is Nothing Then Throw New ApplicationException(sysx.Message & vbCrLf & TypeName(Me) & ":" & sysx.TargetSite.Name)

        sysx = Nothing
    End Function



    ''' <summary>
    ''' Changes a password only when the user ID and the old password both match a row. A mismatch
    ''' is reported through the returned text, not an exception.
    ''' </summary>
    Public Function UpdateUserPWD(ByVal strUser_id As String, ByVal strOldPwd As String, ByVal strNewPwd As String) As String
        Dim sysx As Exception = Nothing
        Dim Value As Integer
        Dim mycmd As New SqlCommand
        Dim mydacmd As New SqlDataAdapter
        Dim dtscmn As New DataBaseAccessSystem
        Dim DCNP As New dsProduct
        Dim mycon As SqlConnection = dtscmn.dbConnection
        ' The update runs under ReadCommitted, as an explicit transaction on this connection.
        Dim mytran As SqlTransaction = mycon.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim RecordFound As String = Nothing

        Try
            Dim strSQL As String = ""
            strSQL = ""
            ' Matching on the old password folds the check into the update. A wrong old password
            ' or unknown user simply updates zero rows.
            strSQL = "Update comusermstr set PWD=@NewPwd"
            strSQL = strSQL & " where userid=@UserID"
            strSQL = strSQL & " AND  PWD =@OldPwd"
            With mycmd
                .Connection = mycon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = mytran
                .Parameters.Add("@NewPwd", SqlDbType.VarChar).Value = If(strNewPwd, "")
                .Parameters.Add("@UserID", SqlDbType.VarChar).Value = If(strUser_id, "")
                .Parameters.Add("@OldPwd", SqlDbType.VarChar).Value = If(strOldPwd, "")
            End With
            ' ExecuteNonQuery returns the number of rows changed. That count is the only signal
            ' for whether the old password matched.
            Value = mycmd.ExecuteNonQuery
            ' Commit runs before the count is checked. Committing a zero-row update changes
            ' nothing, so the order is harmless.
            mytran.Commit()

            ' For example, a wrong old password gives Value 0 and the "Please Check" message. A
            ' match on one row gives Value 1 and the success message.
            If Value = 0 Then
                RecordFound = "Please Check User Name Old Password"
            Else
                RecordFound = "Password Updated Successfully"

            End If

        Catch ex As Exception
            ' Only a database failure reaches here. The message text stays Nothing and the Throw
            ' below replaces the return.
            mytran.Rollback()
            sysx = ex
        End Try
        'close the connection

        If mycon.State = ConnectionState.Open Then mycon.Close()

        mycon = Nothing
        mycmd = Nothing
        mydacmd = Nothing
        dtscmn = Nothing
        mytran = Nothing
        DCNP = Nothing
        If Not sysx Is Nothing Then Throw New ApplicationException(sysx.Message & vbCrLf & TypeName(Me) & ":" & sysx.TargetSite.Name)
        sysx = Nothing
        ' On success this is always one of the two messages set above, never Nothing.
        Return RecordFound
    End Function

End Class
