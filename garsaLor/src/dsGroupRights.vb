' Data-access routines behind a group-rights screen: they read the per-form permission grid,
' search user groups, and save a group together with its form permissions in one transaction. Each
' method gets its own connection from a new DataBaseAccessSystem, builds parameterised SQL text,
' and returns results in a DataSet under fixed table names (GroupRights, find, Rights) that
' callers look up. CmdSave_Click expects input shaped like the grid the read methods return: a
' SaveGroup table whose first row holds the group, and a SaveRights table with one row per form
' carrying FormID and every Can... flag column. Every method turns a failure into an
' ApplicationException carrying the message, the class name and the failing method name.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Public Class dsGroupRights

    ''' <summary>
    ''' Returns one row per non-system form with its permission flags for the group matched by
    ''' GroupID LIKE 1; because of the right outer join and ISNULL, a form with no matching rights
    ''' row still appears, with a null GroupRightsID and 'N' in every flag column.
    ''' </summary>
    Function fill_Rights() As DataSet
        Dim strSql As String = ""
        Dim ds As New DataSet
        Dim e As Exception = Nothing
        '--------------------------------------------------
        Dim db As New DataBaseAccessSystem
        Dim cn As SqlConnection = db.dbConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Try
            strSql = " SELECT cast(comRights.GroupRightsID as varchar(100)) as GroupRightsID, cast(ComForm.FormID as varchar(100)) as FormID, ComForm.FormName, ISNULL(comRights.CanAdd, 'N') AS CanAdd, ISNULL(comRights.CanEdit, 'N') AS CanEdit ,"
            strSql &= " ISNULL(comRights.CanDelete, 'N') AS CanDelete , ISNULL(comRights.CanUpdate, 'N') AS CanUpdate ,ISNULL(comRights.CanFind, 'N') AS CanFind, "
            strSql &= " ISNULL(comRights.CanRefresh, 'N') AS CanRefresh , ISNULL(comRights.CanPrint, 'N') AS CanPrint,ISNULL(comRights.CanSubmit, 'N') AS CanSubmit, "
            strSql &= " ISNULL(comRights.CanApprove, 'N') AS CanApprove , ISNULL(comRights.CanVoucher, 'N') AS CanVoucher, ISNULL(comRights.CanReverse, 'N') AS CanReverse ,"
            strSql &= " ISNULL(comRights.CanEmail, 'N') AS CanEmail , ISNULL(comRights.CanReject, 'N') AS CanReject "
            strSql &= " FROM comRights RIGHT OUTER JOIN"
            ' The group condition sits in the ON clause rather than in WHERE so that forms without
            ' a matching rights row are kept; moving it to WHERE would drop those forms from the
            ' grid.
            strSql &= " ComForm ON comRights.FormID = ComForm.FormID AND comRights.GroupID LIKE 1 "
            ' This filter tests only ComForm columns, so it narrows the form list without undoing
            ' the outer join.
            strSql &= " Where ComForm.IsSystem='0'"

            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            cmd.Parameters.Clear()
            da.SelectCommand = cmd
            ' Fill opens the connection itself when it finds it closed and closes it again
            ' afterwards; the check in Finally covers a connection that was already open.
            da.Fill(ds, "GroupRights")
            ' The return value is taken here, so clearing ds in Finally does not change what the
            ' caller receives.
            Return ds
        Catch ex As Exception
            ' The exception is stored and rethrown from Finally after cleanup, so callers never
            ' receive the Nothing assigned here.
            fill_Rights = Nothing
            e = ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
            cn = Nothing
            db = Nothing
            cmd = Nothing
            ds = Nothing
            da = Nothing
            If Not e Is Nothing Then
                ' The new exception keeps only the message, the class name and the TargetSite
                ' method name; the original exception is not attached as InnerException.
                Throw New ApplicationException(e.Message & vbNewLine & TypeName(Me) & ":" & e.TargetSite.Name)
            End If
            e = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Searches groups by a substring of Name, or failing that of Description. A non-empty strName
    ''' wins and strDescription is then ignored, and when both are empty (or Nothing, which VB
    ''' compares equal to "") every group is returned. For example strName "adm" gives WHERE name
    ''' LIKE '%adm%'.
    ''' </summary>
    Function cmdFind_Click(ByVal strName As String, ByVal strDescription As String) As DataSet
        Dim strSql As String = ""
        Dim ds As New DataSet
        Dim e As Exception = Nothing
        '============================================
        Dim db As New DataBaseAccessSystem
        Dim cn As SqlConnection = db.dbConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Try
            strSql = " select cast(comgroupmstr.GroupID as varchar(100)) as GroupID, "
            strSql &= " Name , Description from comgroupmstr"

            If Not strName = "" Then
                ' The wildcards are joined in SQL around the parameter, so the search text never
                ' becomes part of the statement; % or _ typed by the user still act as LIKE
                ' wildcards.
                strSql = strSql & " where name like '%' + @Name + '%'"
                cmd.Parameters.Add("@Name", SqlDbType.VarChar).Value = strName
            ElseIf Not strDescription = "" Then

                strSql = strSql & " where description like '%' + @Description + '%'"
                cmd.Parameters.Add("@Description", SqlDbType.VarChar).Value = strDescription
            End If
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            da.SelectCommand = cmd
            da.Fill(ds, "find")
            Return ds
        Catch ex As Exception
            cmdFind_Click = Nothing
            e = ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
            cn = Nothing
            db = Nothing
            cmd = Nothing
            ds = Nothing
            da = Nothing
            If Not e Is Nothing Then
                Throw New ApplicationException(e.Message & vbNewLine & TypeName(Me) & ":" & e.TargetSite.Name)
            End If
            e = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the permission grid for one group. Unlike fill_Rights it applies no IsSystem filter,
    ''' so every ComForm row appears, with the stored flags where the group has a rights row and 'N'
    ''' with a null GroupRightsID otherwise.
    ''' </summary>
    Function flxList_DblClick(ByVal strGroupID As String) As DataSet
        Dim strSql As String = ""
        Dim ds As New DataSet
        Dim e As Exception = Nothing
        '============================================
        Dim db As New DataBaseAccessSystem
        Dim cn As SqlConnection = db.dbConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Try
            strSql = " SELECT cast(comRights.GroupRightsID as varchar(100)) as GroupRightsID, cast(ComForm.FormID as varchar(100)) as FormID, ComForm.FormName, ISNULL(comRights.CanAdd, 'N') AS CanAdd, ISNULL(comRights.CanEdit, 'N') AS CanEdit ,  "
            strSql &= " ISNULL(comRights.CanDelete, 'N') AS CanDelete , ISNULL(comRights.CanUpdate, 'N') AS CanUpdate ,ISNULL(comRights.CanFind, 'N') AS CanFind, "
            strSql &= " ISNULL(comRights.CanRefresh, 'N') AS CanRefresh , ISNULL(comRights.CanPrint, 'N') AS CanPrint,ISNULL(comRights.CanSubmit, 'N') AS CanSubmit, "
            strSql &= " ISNULL(comRights.CanApprove, 'N') AS CanApprove , ISNULL(comRights.CanVoucher, 'N') AS CanVoucher, ISNULL(comRights.CanReverse, 'N') AS CanReverse , "
            strSql &= " ISNULL(comRights.CanEmail, 'N') AS CanEmail , ISNULL(comRights.CanReject, 'N') AS CanReject"
            strSql &= " FROM comRights RIGHT OUTER JOIN"
            strSql &= " ComForm ON comRights.FormID = ComForm.FormID AND "
            strSql = strSql & " comRights.GroupID = @GroupID"
            ' If() turns a Nothing ID into an empty string, so the parameter always carries a
            ' value instead of being left unset.
            cmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = If(strGroupID, "")

            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            da.SelectCommand = cmd
            da.Fill(ds, "Rights")
            Return ds
        Catch ex As Exception
            flxList_DblClick = Nothing
            e = ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
            cn = Nothing
            db = Nothing
            cmd = Nothing
            ds = Nothing
            da = Nothing
            If Not e Is Nothing Then
                Throw New ApplicationException(e.Message & vbNewLine & TypeName(Me) & ":" & e.TargetSite.Name)
            End If
            e = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Saves one group and its rights in a single transaction and returns a status message. A null
    ''' GroupID in SaveGroup means a new group; any other value means an edit of that group. A
    ''' duplicate name ends the call early with a message and a rollback, while any other failure
    ''' rolls back and surfaces as an ApplicationException.
    ''' </summary>
    Function CmdSave_Click(ByVal dstFlx As DataSet) As String
        Dim strSql As String = ""

        Dim i As Integer
        Dim e As Exception = Nothing
        '--------------------------------------------------
        Dim db As New DataBaseAccessSystem
        Dim cn As SqlConnection = db.dbConnection
        ' BeginTransaction needs an open connection, so the connection from dbConnection must
        ' already be open here. Every command below is enlisted in tran, which SqlClient requires
        ' while a transaction is pending on the connection.
        Dim tran As SqlTransaction = cn.BeginTransaction
        Dim cmd As New SqlCommand
        Dim key As String

        Try
            strSql = ""
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = tran
            End With
            ' Only the first SaveGroup row is read; an empty table raises an error that lands in
            ' Catch and rolls back.
            Dim drFlx As DataRow = dstFlx.Tables("SaveGroup").Rows(0)

            If IsDBNull(drFlx("GroupID")) Then
                cmd.Parameters.Clear()
                cmd.CommandText = "Select newid()"
                ' The new group key comes from SQL Server newid() inside the transaction. It is
                ' kept as a string and used both for the group insert and for every rights row
                ' inserted below.
                key = cmd.ExecuteScalar.ToString

                ' Names must be unique, so any existing group with the same name aborts the
                ' insert.
                strSql = "select count(*) from comgroupmstr where name = @GroupName"
                cmd.Parameters.Clear()
                cmd.CommandText = strSql
                cmd.Parameters.Add("@GroupName", SqlDbType.VarChar).Value = drFlx("GroupName")
                Dim cnt As Integer = cmd.ExecuteScalar
                If cnt < 1 Then
                    strSql = "insert into comgroupmstr (GroupID,Name,Description) values"
                    strSql = strSql & " (@GroupID, @Name, @Description ) "
                    cmd.Parameters.Clear()
                    cmd.CommandText = strSql
                    cmd.Parameters.Add("@Name", SqlDbType.VarChar).Value = drFlx("GroupName")
                    cmd.Parameters.Add("@Description", SqlDbType.VarChar).Value = drFlx("GroupDescription")
                    cmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = key
                    cmd.ExecuteNonQuery()
                Else
                    CmdSave_Click = "duplicate entries not allowed"
                    ' Nothing has been written yet on this path; the rollback ends the transaction
                    ' before Exit Function, and Finally still runs and closes the connection.
                    tran.Rollback()
                    Exit Function
                End If
            Else

                cmd.Parameters.Clear()
                cmd.CommandText = "Select newid()"
                ' This generated key is replaced by the existing GroupID before anything is
                ' written, so on the edit path rights are always stored under the group's own ID.
                key = cmd.ExecuteScalar.ToString

                ' The GroupID <> @GroupID test lets a group keep its own name while still blocking
                ' a rename onto another group's name.
                strSql = "select count(*) from comgroupmstr where name = @GroupName and GroupID <> @GroupID "
                cmd.Parameters.Clear()
                cmd.CommandText = strSql
                cmd.Parameters.Add("@GroupName", SqlDbType.VarChar).Value = drFlx("GroupName")
                cmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = drFlx("GroupID")
                Dim cnt As Integer = cmd.ExecuteScalar

                If cnt < 1 Then

                    key = drFlx("GroupID")
                    strSql = "update comGroupMstr set Name =  @Name, "
                    strSql = strSql & " Description = @Description"
                    strSql = strSql & " where GroupID = @GroupID"
                    cmd.Parameters.Clear()
                    cmd.CommandText = strSql
                    cmd.Parameters.Add("@Name", SqlDbType.VarChar).Value = drFlx("GroupName")
                    cmd.Parameters.Add("@Description", SqlDbType.VarChar).Value = drFlx("GroupDescription")
                    cmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = key
                    cmd.ExecuteNonQuery()

                Else
                    CmdSave_Click = "Cannot alter. Duplicate entry!"
                    ' As on the insert path, no write has happened yet, so the rollback only ends
                    ' the transaction before returning the message.
                    tran.Rollback()
                    Exit Function
                End If
                Dim drRights1 As DataRow
                ' Existing rights are deleted only for the forms listed in SaveRights, and the
                ' loop below re-inserts them; forms absent from SaveRights keep their stored rows.
                ' With three rows this runs three deletes followed by three inserts, all in the
                ' same transaction.
                For i = 0 To dstFlx.Tables("SaveRights").Rows.Count - 1
                    drRights1 = dstFlx.Tables("SaveRights").Rows(i)
                    strSql = " delete from comrights where GroupID = @GroupID and FormID = @FormID"
                    cmd.Parameters.Clear()
                    cmd.CommandText = strSql
                    cmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = key
                    cmd.Parameters.Add("@FormID", SqlDbType.VarChar).Value = drRights1("FormID")
                    cmd.ExecuteNonQuery()
                    drRights1 = Nothing
                Next

            End If

            Dim drRights As DataRow
            ' Runs for both new and edited groups. Each row gets a fresh GroupRightsID from
            ' newid(), and its flag values are passed through as given, so every Can... column
            ' must exist in SaveRights or the row lookup throws and the whole save rolls back.
            For i = 0 To dstFlx.Tables("SaveRights").Rows.Count - 1
                drRights = dstFlx.Tables("SaveRights").Rows(i)
                strSql = "insert into comrights ( GroupRightsID, GroupID, FormID, CanAdd, CanEdit,"
                strSql &= " CanDelete, CanUpdate, CanFind, CanRefresh, CanPrint, CanSubmit, CanApprove, CanVoucher, "
                strSql = strSql & " CanReverse, CanEmail, CanReject) values (newid(), @groupId, @FormID, @CanAdd, @CanEdit,"
                strSql &= " @CanDelete, @CanUpdate, @CanFind, @CanRefresh, @CanPrint, @CanSubmit, @CanApprove, "
                strSql = strSql & " @CanVoucher, @CanReverse,@CanEmail, @CanReject ) "
                cmd.Parameters.Clear()
                cmd.CommandText = strSql
                cmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = key
                cmd.Parameters.Add("@FormID", SqlDbType.VarChar).Value = drRights("FormID")
                cmd.Parameters.Add("@CanAdd", SqlDbType.Char).Value = drRights("CanAdd")
                cmd.Parameters.Add("@CanEdit", SqlDbType.Char).Value = drRights("CanEdit")
                cmd.Parameters.Add("@CanDelete", SqlDbType.Char).Value = drRights("CanDelete")
                cmd.Parameters.Add("@CanUpdate", SqlDbType.Char).Value = drRights("CanUpdate")
                cmd.Parameters.Add("@CanFind", SqlDbType.Char).Value = drRights("CanFind")
                cmd.Parameters.Add("@CanRefresh", SqlDbType.Char).Value = drRights("CanRefresh")
                cmd.Parameters.Add("@CanPrint", SqlDbType.Char).Value = drRights("CanPrint")
                cmd.Parameters.Add("@CanSubmit", SqlDbType.Char).Value = drRights("CanSubmit")
                cmd.Parameters.Add("@CanApprove", SqlDbType.Char).Value = drRights("CanApprove")
                cmd.Parameters.Add("@CanVoucher", SqlDbType.Char).Value = drRights("CanVoucher")
                cmd.Parameters.Add("@CanReverse", SqlDbType.Char).Value = drRights("CanReverse")
                cmd.Parameters.Add("@CanEmail", SqlDbType.Char).Value = drRights("CanEmail")
                cmd.Parameters.Add("@CanReject", SqlDbType.Char).Value = drRights("CanReject")
                cmd.ExecuteNonQuery()
                drRights = Nothing
            Next
            drFlx = Nothing
            ' The commit is reached only after every statement has succeeded; a failure anywhere
            ' before it lands in Catch and rolls back.
            tran.Commit()
            Return "Data saved sucessfully"
        Catch ex As Exception
            ' Because the error is rethrown from Finally, callers see the ApplicationException
            ' rather than the "Error" string assigned next.
            tran.Rollback()
            CmdSave_Click = "Error"
            e = ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
            cn = Nothing
            tran = Nothing
            db = Nothing
            cmd = Nothing
            If Not e Is Nothing Then
                Throw New ApplicationException(e.Message & vbNewLine & TypeName(Me) & ":" & e.TargetSite.Name)
            End If
            e = Nothing
        End Try
    End Function
End Class
