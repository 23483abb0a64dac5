' Read-only lookups for a rights screen: lists that fill location, company, line-of-business,
' form, group and group-user drop-downs, plus a filtered search of user rights. Each method gets a
' connection from a new DataBaseAccessSystem, fills a DataSet under fixed table names and closes
' the connection in Finally if it is still open. IDs are cast to varchar(100), so callers handle
' every key as a string and pass those strings back as filters. Failures surface as an
' ApplicationException naming the class and the failing method.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Public Class dsRights
    ''' <summary>
    ''' Fills five tables (Location, Company, LOB, Form, Group) from one command and one adapter by
    ''' swapping CommandText between fills. The command has no parameters, so reusing it needs no
    ''' clearing. If any query fails, the partly filled DataSet is discarded and nothing is
    ''' returned.
    ''' </summary>
    Function Fillcombo() As DataSet
        Dim strSql As String = ""
        Dim ds As New DataSet
        Dim e As Exception = Nothing
        '--------------------------------------------------
        Dim db As New DataBaseAccessSystem
        Dim cn As SqlConnection = db.dbConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Try
            strSql = "SELECT cast(LocationID as varchar(100)) as LocationID, LocName as LocationName FROM comLocMstr"
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            da.SelectCommand = cmd
            da.Fill(ds, "Location")

            strSql = "SELECT cast(CompanyID as varchar(100)) as CompanyID, CompanyName FROM comCompanyMstr"
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            da.SelectCommand = cmd
            da.Fill(ds, "Company")

            strSql = " SELECT cast(LOBID as varchar(100)) as LOBID, LOBNAME as LOBName FROM comlineofbusiness "
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            da.SelectCommand = cmd
            da.Fill(ds, "LOB")

            ' Forms here come from ibisform, a different table from the ComForm used by
            ' dsGroupRights.
            strSql = "SELECT cast(FormID as varchar(100)) as FormID, FormName FROM ibisform"
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            da.SelectCommand = cmd
            da.Fill(ds, "Form")

            strSql = "select cast(GroupID as varchar(100)) as GroupID,Name as GroupName from comgroupmstr"
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            da.SelectCommand = cmd
            da.Fill(ds, "Group")
            Return ds
        Catch ex As Exception
            Fillcombo = Nothing
            ds = Nothing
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
    ''' Lists the users in one group. The column named UserID holds comGroupUser.GroupUserID and the
    ''' column named UserName holds comGroupUser.UserID, so a combo bound by UserID gets the
    ''' membership row ID, not the user ID.
    ''' </summary>
    Function fill_user_combo(ByVal strGroup As String) As DataSet
        Dim strSql As String = ""
        Dim ds As New DataSet
        Dim e As Exception = Nothing
        '--------------------------------------------------
        Dim db As New DataBaseAccessSystem
        Dim cn As SqlConnection = db.dbConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Try
            strSql = "SELECT cast(comGroupUser.GroupUserID as varchar(100)) as UserID,comGroupUser.UserID as UserName FROM comGroupUser INNER JOIN"
            strSql &= " comGroupMstr ON comGroupUser.GroupID = comGroupMstr.GroupID"
            ' With the inner join, an unknown group or a group without members returns an empty
            ' User table.
            strSql = strSql & " WHERE comGroupMstr.GroupID = @GroupID "
            cmd.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = If(strGroup, "")
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            da.SelectCommand = cmd
            da.Fill(ds, "User")
            Return ds
        Catch ex As Exception
            fill_user_combo = Nothing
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
    Function cmdFind_Click(ByVal strLocation As String, ByVal strCompany As String, ByVal strLOB As String, ByVal strFormName As String, ByVal strUser As String) As DataSet
        Dim strSql As String = ""
        Dim ds As New DataSet
        Dim e As Exception = Nothing
        '============================================
        Dim db As New DataBaseAccessSystem
        Dim cn As SqlConnection = db.dbConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Try
            strSql = " SELECT distinct comUserRights.UserID as UserName,IBISRights.CanAdd, IBISRights.CanEdit, IBISRights.CanDelete, IBISRights.CanUpdate, "
            strSql &= " IBISRights.CanFind, IBISRights.CanPrint, IBISRights.CanApprove, IBISRights.CanSubmit, IBISRights.CanReverse"
            strSql &= " FROM comUserRights INNER JOIN"
            ' The join matches on location only, so every user at the location pairs with every
            ' rights row there; DISTINCT collapses the repeated combinations.
            strSql &= " IBISRights ON comUserRights.LocationID = IBISRights.LOC_ID"
            strSql = strSql & " where IBISRights.LOC_ID = @Location "
            ' Unlike the optional filters, location is always bound; If() maps Nothing to an empty
            ' string.
            cmd.Parameters.Add("@Location", SqlDbType.VarChar).Value = If(strLocation, "")
            If Not strCompany = "" Then
                strSql = strSql & " AND  IBISRights.COM_ID = @Company "
                cmd.Parameters.Add("@Company", SqlDbType.VarChar).Value = strCompany
            End If
            If Not strLOB = "" Then
                strSql = strSql & " AND  IBISRights.LOB_ID = @LOB "
                cmd.Parameters.Add("@LOB", SqlDbType.VarChar).Value = strLOB
            End If
            ' strFormName is compared with IBISRights.FormID, so callers must pass a form ID
            ' rather than a form name.
            If Not strFormName = "" Then
                strSql = strSql & " AND  IBISRights.FormID  = @FormID "
                cmd.Parameters.Add("@FormID", SqlDbType.VarChar).Value = strFormName
            End If
            If Not strUser = "" Then
                strSql = strSql & " and comUserRights.UserID = @User "
                cmd.Parameters.Add("@User", SqlDbType.VarChar).Value = strUser
            End If
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            da.SelectCommand = cmd
            ' Fill opens the connection itself when it finds it closed and closes it again
            ' afterwards.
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

End Class
