Imports System.Data.SqlClient

''' <summary>Makes and reads the rows a test needs, on the stand-in's catalogs.</summary>
Public Module Db
    Public Function Query(sql As String, ParamArray values() As Object) As DataTable
        Return Run("ERP", sql, values)
    End Function

    ''' <summary>Runs SQL on the SND posting catalog.</summary>
    Public Function Snd(sql As String, ParamArray values() As Object) As DataTable
        Return Run("ERP_SND", sql, values)
    End Function

    Private Function Run(catalog As String, sql As String, values() As Object) As DataTable
        Dim table As New DataTable
        Using connection As New SqlConnection(DatabaseFixture.ConnectionString(catalog)), command As New SqlCommand(sql, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            table.Load(command.ExecuteReader())
        End Using
        Return table
    End Function

    ''' <summary>A table of text columns, as the screens hand their grids to the ds classes.</summary>
    Public Function Table(name As String, ParamArray columns() As String) As DataTable
        Dim result As New DataTable(name)
        For Each column As String In columns
            result.Columns.Add(column)
        Next
        Return result
    End Function

    Public Sub Execute(sql As String, ParamArray values() As Object)
        Query(sql, values)
    End Sub
End Module
