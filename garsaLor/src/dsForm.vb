' Returns SQL text rather than a value; running that text on SQL Server yields a fresh GUID.
Imports System.Data.SqlClient
Public Class dsForm
    Friend Function GetNewGuid() As String
        Return "Select NewID()"
    End Function

End Class
