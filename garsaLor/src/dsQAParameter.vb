Imports System.Data.SqlClient
''' <summary>
''' Loads the quality-control parameters attached to one product, joining ProductQCParameter to
''' Product and Parameter so each row carries the codes and names of both. FillGrid takes its
''' connection from DataBaseAccessSystem and fills a single unnamed table. It then closes the
''' connection if it is open and rethrows any failure as ApplicationException, naming the class and
''' the failing method.
''' </summary>
Public Class dsQAParameter
    Function FillGrid(ByVal strProductID As String) As DataSet
        Dim strSelect As String
        Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
        Dim sqlCommand As New SqlClient.SqlCommand
        Dim DS As New DataSet
        Dim cntRows As Integer
        Dim DBAcc As New DataBaseAccessSystem
        Dim cn As SqlClient.SqlConnection
        Dim Ex As Exception = Nothing
        cn = DBAcc.dbConnection
        Try
            ' IDs are cast to varchar(50) so they reach the grid as text. strProductID is bound as
            ' @ProductID rather than concatenated into the SQL.
            strSelect = "SELECT cast(Product.ProductID as varchar(50)) as ProductID, Product.Code AS ProductCode,"
            strSelect = strSelect & " Product.Name AS ProductName,cast(ProductQCParameter.ParameterID as varchar(50)) as ParameterID,"
            strSelect = strSelect & " Parameter.Code AS ParameterCode, Parameter.Name AS ParameterName"
            strSelect = strSelect & " FROM ProductQCParameter INNER JOIN"
            strSelect = strSelect & " Product ON ProductQCParameter.ProductID = Product.ProductID INNER JOIN"
            strSelect = strSelect & " Parameter ON ProductQCParameter.ParameterID = Parameter.ParameterID"
            strSelect = strSelect & " where ProductQCParameter.ProductID=@ProductID"
            With sqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = cn
                .Parameters.AddWithValue("@ProductID", strProductID)
            End With

            ' With no connection the fill is skipped and an empty DataSet is returned instead of
            ' an error.
            If IsNothing(sqlCommand.Connection) = False Then
                sqlDataAdapter.SelectCommand = sqlCommand
                sqlDataAdapter.Fill(DS)
            End If
            FillGrid = DS
            DS = Nothing
            sqlCommand = Nothing
            sqlDataAdapter = Nothing
        Catch exp As Exception
            DS = Nothing
            sqlCommand = Nothing
            sqlDataAdapter = Nothing
            Ex = exp
        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        DBAcc = Nothing
        ' The exception is held until the connection has been checked and closed, so a failed
        ' query does not leave an open connection behind.
        If Not Ex Is Nothing Then
            Throw New ApplicationException(Ex.Message + vbCrLf + TypeName(Me) + ":" + Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Function
End Class
