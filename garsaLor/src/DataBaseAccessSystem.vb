' Opens SQL Server connections from connection strings kept in the application settings, with one
' method for each settings key. Each method opens the connection before returning it, so the
' caller gets an open connection and must close it. Any failure is caught and then raised again as
' an ApplicationException that names this class and the method where the error began.
Option Strict On
Public Class DataBaseAccessSystem

    Public Function dbConnection() As SqlClient.SqlConnection

        Dim ex As Exception = Nothing

        Try


            ' Reading the setting and opening the connection are both inside the Try, so errors
            ' from either step reach the same rethrow below.
            Dim strConnection As String = _
            System.Configuration.ConfigurationSettings.AppSettings("DataConnectionString")
            Dim sqlConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(strConnection)
            sqlConn.Open()
            ' Assigning to the function name sets the return value, and nothing later in this
            ' method closes the connection.
            dbConnection = sqlConn
            sqlConn = Nothing
        Catch ex1 As Exception
            dbConnection = Nothing
            ex = ex1
        End Try
        If Not ex Is Nothing Then
            ' The new exception keeps only the original message text; TargetSite adds the name of
            ' the method that raised the error.
            Throw New ApplicationException(ex.Message & vbCrLf & _
            TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' This method takes the same steps as dbConnection but reads the
    ''' DataConnectionString_JV_POSTING key.
    ''' </summary>
    Public Function dbConnection_JV_POSTING() As SqlClient.SqlConnection

        Dim ex As Exception = Nothing

        Try


            Dim strConnection As String = _
            System.Configuration.ConfigurationSettings.AppSettings("DataConnectionString_JV_POSTING")
            Dim sqlConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(strConnection)
            sqlConn.Open()
            dbConnection_JV_POSTING = sqlConn
            sqlConn = Nothing
        Catch ex1 As Exception
            dbConnection_JV_POSTING = Nothing
            ex = ex1
        End Try
        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & _
            TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' This method takes the same steps but reads the DataConnectionString_SND_POSTING key.
    ''' </summary>
    Public Function dbConnection_SND_POSTING() As SqlClient.SqlConnection

        Dim ex As Exception = Nothing

        Try


            Dim strConnection As String = _
            System.Configuration.ConfigurationSettings.AppSettings("DataConnectionString_SND_POSTING")
            Dim sqlConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(strConnection)
            sqlConn.Open()
            dbConnection_SND_POSTING = sqlConn
            sqlConn = Nothing
        Catch ex1 As Exception
            dbConnection_SND_POSTING = Nothing
            ex = ex1
        End Try
        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & _
            TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

End Class
