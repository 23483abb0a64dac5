Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Public Class dsHfmActivitySchedule
    ''' <summary>
    ''' Returns group rows sorted by name in a table named "Group", with GroupID cast to text.
    ''' StrFilter is added verbatim after Where, so it must be a valid SQL condition on
    ''' HorseGroupMaster columns. Blank or whitespace-only input returns every group.
    ''' </summary>
    Public Function FillGroup(ByVal StrFilter As String) As DataSet
        Dim objHfmActivitySchedulex As New DataSet
        Dim dsx As DataSet
        Dim objError As Exception
        Dim dbConn As SqlConnection
        Dim sqlDa As SqlDataAdapter
        Dim objDb As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim sqlCmd As SqlCommand = New SqlCommand
        sqlDa = New SqlDataAdapter
        dbConn = objDb.dbConnection()
        objError = Nothing
        Try
            Dim StrSql As String
            StrSql = "SELECT CAST(GroupID AS VARCHAR(50)) AS GroupID, GroupCode , GroupName FROM HorseGroupMaster "
            If Trim(StrFilter) <> "" Then
                StrSql = StrSql + " Where " + StrFilter + " Order By GroupName "
            Else
                StrSql = StrSql + " Order By GroupName "
            End If

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = dbConn
            End With
            ' When the connection is Nothing, the Fill is skipped and an empty DataSet with no
            ' "Group" table comes back.
            If Not IsNothing(sqlCmd.Connection) Then
                sqlDa.SelectCommand = sqlCmd
                sqlDa.Fill(objHfmActivitySchedulex, "Group")
            End If
            dsx = objHfmActivitySchedulex
            objHfmActivitySchedulex = Nothing

            sqlCmd = Nothing
            sqlDa = Nothing
        Catch excError As Exception
            objHfmActivitySchedulex = Nothing
            sqlCmd = Nothing
            sqlDa = Nothing
            objError = excError
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        objDb = Nothing
        ' Errors are rethrown only after the connection is closed. The new message joins the
        ' original text, a line break, the class name and the name of the method where the error
        ' arose.
        If Not (objError Is Nothing) Then
            Throw New System.ApplicationException(objError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
        Return dsx
    End Function


End Class
