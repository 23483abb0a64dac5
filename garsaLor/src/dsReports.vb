''' <summary>
''' Loads report definitions from IbisReports along with the NetworkCredentials entry of
''' comParameter, and runs SQL text supplied by the caller into a DataSet. Both methods open their
''' own connection, close it after the Try, and rethrow failures as an ApplicationException naming
''' the class and method.
''' </summary>
Public Class dsReports
    ''' <summary>
    ''' Fills table IbisReports with the module's reports and table comParameter with the
    ''' NetworkCredentials value, in one DataSet. In VB a Nothing strReportid compares equal to "",
    ''' so it also skips the report filter.
    ''' </summary>
    Public Function frmReport_Load(ByVal strModuleName As String, ByVal strReportid As String) As DataSet
        Dim strSql As String = ""
        Dim ds As New DataSet
        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Dim objcmd As New SqlClient.SqlCommand
        Dim objDa As New SqlClient.SqlDataAdapter
        Dim strFind As String
        Try
            strSql = " Select * from IbisReports where modulename =@ModuleName "
            If Not strReportid = "" Then
                strSql = strSql & " and reportid = @ReportID "

            End If
            With objcmd
                .Connection = objCon
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Parameters.AddWithValue("@ModuleName", If(strModuleName, ""))
                ' @ReportID is always added; when the filter is left out, the query does not refer
                ' to it and the server does not use it.
                .Parameters.AddWithValue("@ReportID", If(strReportid, ""))
            End With
            objDa.SelectCommand = objcmd
            objDa.Fill(ds, "IbisReports")

            strSql = " select ParamValue from comParameter where ParamName = 'NetworkCredentials' "
            ' The same command and adapter are reused. The earlier parameters stay attached, but
            ' this query does not refer to them.
            With objcmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objCon
            End With
            objDa.SelectCommand = objcmd
            objDa.Fill(ds, "comParameter")
            frmReport_Load = ds

        Catch Ex1 As Exception
            frmReport_Load = Nothing
            ex = Ex1
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        ObjDatabase = Nothing
        objcmd = Nothing
        ds = Nothing
        objDa = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing

    End Function
    ''' <summary>
    ''' Runs strSpName as plain SQL text, so a bare procedure name runs only because SQL Server
    ''' executes a procedure named as the first statement of a batch. Fill without a table name
    ''' names the result tables Table, Table1 and so on.
    ''' </summary>
    Public Overloads Function ExecuteSP(ByVal strSpName As String) As DataSet
        Dim strSql As String = ""
        Dim ds As New DataSet
        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Dim objcmd As New SqlClient.SqlCommand
        Dim objDa As New SqlClient.SqlDataAdapter
        Dim strFind As String
        Try

            With objcmd
                .Connection = objCon
                .CommandType = CommandType.Text
                .CommandText = strSpName
            End With
            objDa.SelectCommand = objcmd
            objDa.Fill(ds)
            objcmd = Nothing
            ExecuteSP = ds
        Catch Ex1 As Exception
            ex = Ex1
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        ObjDatabase = Nothing
        objcmd = Nothing
        ds = Nothing
        objDa = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing

    End Function
End Class
