' Extends the dsGRN class with helpers that run against SQL Server. GetNewID gets a fresh GUID as
' text by running a one-row query on its own connection from DataBaseAccessSystem, then closes
' that connection if it is open. UpdateStockWIP looks up the product's plant ID on the caller's
' connection and transaction. Both rethrow any caught error as an ApplicationException carrying
' the message, class name and failing method.
Imports System.Data.SqlClient
Partial Public Class dsGRN
    Private Function UpdateStockWIP(tstrProductID As String, tstrDocumentID As String, ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction) As String


        ' Runs inside the caller's transaction, so committing or rolling back is left to the
        ' caller.
        Dim lstrPlantID As String = GetPlantID(tstrProductID, ObjConn, sqltrans)

        Dim objException As Exception = Nothing


        Try

        Catch ex As Exception
            objException = ex
        End Try
        If objException Is Nothing Then

        Else
            Throw New ApplicationException(objException.Message + vbCrLf + TypeName(Me) + ":" + objException.TargetSite.Name)

        End If
        objException = Nothing


    End Function

    Private Function GetLandedCostforJobWork(tstrPOID As String, tstrProductID As String, Optional ByVal tstrStandardID As String = "") As Double


    End Function

    Public Function GetNewID() As String
        Dim ds As DataSet
        Dim objException As Exception
        Dim strID As String
        Dim ObjConn As SqlConnection
        Dim da As New SqlDataAdapter
        Dim objDB As DataBaseAccessSystem
        Dim cmd As New SqlCommand
        objDB = New DataBaseAccessSystem
        ObjConn = objDB.dbConnection()
        objException = Nothing
        ds = New DataSet
        Dim strSQL As String

        Try
            ' newid() yields a new uniqueidentifier on each call; casting it to varchar(50)
            ' returns it as text in a column named ID, which is read back below.
            strSQL = "select cast(newid() as varchar(50))  AS ID "
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = ObjConn
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds)
            End If
        Catch ex As Exception
            objException = ex
        End Try

        ' The ID is read only when no error was caught, and the connection is closed before any
        ' rethrow.
        If objException Is Nothing Then strID = CStr(ds.Tables(0).DefaultView(0)("ID"))
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        objDB = Nothing

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message + vbCrLf + TypeName(Me) + ":" + objException.TargetSite.Name)
        End If
        objException = Nothing
        Return strID
    End Function

End Class
