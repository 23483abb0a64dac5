Imports System.Data.SqlClient

''' <summary>Makes and reads the rows a test needs, on the stand-in's catalogs.</summary>
Public Module Db
    Public Function Query(sql As String, ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using connection As New SqlConnection(DatabaseFixture.ConnectionString("ERP")), command As New SqlCommand(sql, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            table.Load(command.ExecuteReader())
        End Using
        Return table
    End Function

    Public Sub Execute(sql As String, ParamArray values() As Object)
        Query(sql, values)
    End Sub
End Module
