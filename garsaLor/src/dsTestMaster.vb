' Saves and searches QC test master records in SQL Server. Saving writes a QCTestmstr row and a
' matching Code row under one ReadCommitted transaction and one ID from GetNewID, so both commit
' or neither does. The duplicate check and the search each fill a DataSet table named "test" from
' a connection supplied by DataBaseAccessSystem. Each method traps any error, closes the
' connection, then rethrows the error as an ApplicationException carrying the message, the class
' name and the name of the failing method.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient

Public Class dsTestMaster
    ''' <summary>
    ''' Code-type value written as the sixth column of each Code row that CmdSave_Click inserts.
    ''' </summary>
    Private StrCodeTypeID As String = "6B3A6B2D-0BD1-11D6-B36E-0050BA899FDD"

    ''' <summary>
    ''' Returns "Saved Sucessfully" only when both inserts commit; any failure ends in an exception
    ''' instead of a return value.
    ''' </summary>
    Public Function CmdSave_Click(ByVal StrCode As String, ByVal StrName As String, ByVal StrComID As String) As String
        Dim dbAcc As New garsaLor.DataBaseAccessSystem()
        Dim dbAcss As New garsaLor.dsMiscelleanous()
        Dim da As SqlDataAdapter
        Dim cmd As SqlCommand
        Dim tran As SqlTransaction
        Dim con As SqlConnection
        Dim strSQL, newID As String
        Dim objerr As Exception
        con = dbAcc.dbConnection
        tran = con.BeginTransaction(IsolationLevel.ReadCommitted)
        da = New SqlDataAdapter()
        cmd = New SqlCommand()
        objerr = Nothing
        Try
            ' The ID is fetched on the same connection and transaction as the inserts that use it.
            newID = dbAcss.GetNewID(con, tran)


            ' The values are positional, so the table's columns must be ID, Code and Name in that
            ' order.
            strSQL = "Insert into QCTestmstr Values(@ID,@Code,@Name)"

            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = tran
                .Parameters.Clear()
                ' A Nothing argument is stored as an empty string, not NULL.
                .Parameters.AddWithValue("@ID", If(newID, ""))
                .Parameters.AddWithValue("@Code", If(StrCode, ""))
                .Parameters.AddWithValue("@Name", If(StrName, ""))
                .ExecuteNonQuery()
            End With

            ' The parameters are not cleared, so @ID, @Code and @Name from the first insert are
            ' reused here and only @ComID is added. The shared @ID links the two rows. GetDate()
            ' stores the server time, the next column is NULL and the last is 1.
            strSQL = "Insert into Code Values" & "(@ID,@Code,@Name, GetDate(), NULL, '" & StrCodeTypeID & "' , @ComID,1)"
            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = tran
                .Parameters.AddWithValue("@ComID", If(StrComID, ""))
                .ExecuteNonQuery()
            End With


            ' The result is set before Commit. If Commit throws, the catch block rolls back and
            ' the exception replaces this result.
            CmdSave_Click = "Saved Sucessfully" 'save the data
            tran.Commit()

        Catch ex As Exception
            ' The server may already have ended the transaction; the original error is kept.
            Try
                tran.Rollback()
            Catch
            End Try
            dbAcss = Nothing
            tran = Nothing
            da = Nothing
            cmd = Nothing
            objerr = ex
        End Try
        If con.State = ConnectionState.Open Then con.Close()
        con = Nothing
        dbAcc = Nothing
        If Not objerr Is Nothing Then
            ' TargetSite names the method that raised the original error, which can be an ADO.NET
            ' method rather than one in this class.
            Throw New ApplicationException(objerr.Message & Chr(13) & Chr(10) & (TypeName(Me) & ":" & objerr.TargetSite.Name))
        End If
        objerr = Nothing
    End Function

    Public Function isExisting(ByVal StrCode As String) As Boolean
        Dim dbAcc As New garsaLor.DataBaseAccessSystem()
        Dim cmd As New SqlCommand()
        Dim da As New SqlDataAdapter()
        Dim con As SqlConnection
        Dim ds As New DataSet()
        Dim strSQL As String
        Dim objerr As Exception
        con = dbAcc.dbConnection
        objerr = Nothing
        Try
            isExisting = False
            'check whether code is duplicate
            strSQL = " Select * from QcTestmstr Where code=@Code"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = con
                .Parameters.AddWithValue("@Code", If(StrCode, ""))
            End With

            ' With no connection, Fill is skipped and no "test" table exists, so the row check
            ' below throws and the method ends in the rethrown exception.
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "test")
            End If
            If ds.Tables("test").Rows.Count > 0 Then
                isExisting = True

            Else
                isExisting = False
            End If

            ds = Nothing
            cmd = Nothing
            da = Nothing
        Catch ex As Exception
            ds = Nothing
            isExisting = False
            cmd = Nothing
            da = Nothing
            objerr = ex
        End Try
        If con.State = ConnectionState.Open Then con.Close()
        con = Nothing
        dbAcc = Nothing
        If Not objerr Is Nothing Then
            Throw New ApplicationException(objerr.Message & Chr(13) & Chr(10) & (TypeName(Me) & ":" & objerr.TargetSite.Name))
        End If
        objerr = Nothing
    End Function


    Public Function cmdFind_Click(ByVal StrCode As String, ByVal StrName As String) As DataSet
        Dim ds As New DataSet()
        Dim dbAcc As New garsaLor.DataBaseAccessSystem()
        Dim cmd As New SqlCommand()
        Dim da As New SqlDataAdapter()

        Dim con As SqlConnection
        Dim strFilter, strSQL As String
        Dim objerr As Exception
        con = dbAcc.dbConnection
        objerr = Nothing
        Try


            ' VB string comparison treats Nothing as "", so a Nothing argument adds no filter. The
            ' same rule lets the still-unset strFilter pass the tests below.
            If StrCode <> "" Then
                strFilter = "CODE like @Code"
                cmd.Parameters.AddWithValue("@Code", StrCode & "%")
            End If
            If StrName <> "" Then
                If strFilter = "" Then
                    strFilter = ("Name like @Name")
                Else
                    strFilter = strFilter & " and Name like @Name"
                End If
                cmd.Parameters.AddWithValue("@Name", StrName & "%")
            End If


            strSQL = " Select * from QcTestmstr "
            If strFilter <> "" Then
                strSQL = strSQL & " Where " & strFilter
            End If

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = con
            End With

            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "test")
            End If
            ' Clearing ds afterwards only drops the local reference; the caller still gets the
            ' filled DataSet.
            cmdFind_Click = ds
            ds = Nothing
            cmd = Nothing
            da = Nothing
        Catch ex As Exception
            ds = Nothing
            cmdFind_Click = Nothing
            cmd = Nothing
            da = Nothing
            objerr = ex
        End Try
        If con.State = ConnectionState.Open Then con.Close()
        con = Nothing
        dbAcc = Nothing
        If Not objerr Is Nothing Then
            Throw New ApplicationException(objerr.Message & Chr(13) & Chr(10) & (TypeName(Me) & ":" & objerr.TargetSite.Name))
        End If
        objerr = Nothing

    End Function


End Class
