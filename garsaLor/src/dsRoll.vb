Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Reads and writes ROLLMSTR rows using the same pattern as dsOrder: one connection per call, a
''' ReadCommitted transaction around writes, and failures rethrown as ApplicationException after the
''' connection is closed.
''' </summary>
Public Class dsRoll
''' <summary>
''' Inserts one ROLLMSTR row per row of the first table, each with its own ID from GetNewID taken
''' inside the transaction. Two rows give two inserts, yet the message names only the first row's
''' ROLL_NO.
''' </summary>
Public Function InsertData(ByVal dsInsert As DataSet) As String
  Dim objDBAccess As New DataBaseAccessSystem
  Dim objDSMISC As New dsMiscelleanous
  Dim SqlCmd As New SqlCommand
  Dim da As New SqlDataAdapter
  Dim cnSQL As SqlConnection
  cnSQL = objDBAccess.dbConnection
  Dim trnSQL As SqlTransaction = cnSQL.BeginTransaction(IsolationLevel.ReadCommitted)

  Dim ex As Exception = Nothing
  Dim strNewID, strQuery, strRetunMessage As String
  Try
   With dsInsert
    If .Tables(0).Rows.Count > 0 Then
     For i As Integer = 0 To dsInsert.Tables(0).Rows.Count - 1
      strNewID = objDSMISC.GetNewID(cnSQL, trnSQL)
      strQuery = "INSERT INTO ROLLMSTR([ROLL_ID],[ROLL_NO],[WEIGHT]) VALUES ("
      strQuery &= "'" & strNewID & "'"
      ' ROLL_NO goes through ReplaceQuote with False and is embedded as a quoted literal, while
      ' WEIGHT travels as a parameter.
      strQuery &= ",'" & ReplaceQuote(dsInsert.Tables(0).Rows(i)("ROLL_NO"), False) & "'"
      strQuery &= ",@WEIGHT)"
      With SqlCmd
       .Connection = cnSQL
       .CommandType = CommandType.Text
       .CommandText = strQuery
       .Transaction = trnSQL
       ' Clearing on each pass keeps one @WEIGHT per execution, because the single command is
       ' reused for every row.
       .Parameters.Clear()
       .Parameters.AddWithValue("@WEIGHT", "" & dsInsert.Tables(0).Rows(i)("WEIGHT"))
       .ExecuteNonQuery()
      End With
     Next
    End If
   End With
   trnSQL.Commit()
   strRetunMessage = "Roll No. : " & dsInsert.Tables(0).Rows(0)("ROLL_NO") & " Inserted Successfully"
  Catch exError As Exception
   strRetunMessage = "ERROR : " & exError.Message
   trnSQL.Rollback()
   ex = exError
  End Try
  If cnSQL.State = ConnectionState.Open Then
   cnSQL.Close()
  End If
  cnSQL = Nothing
  objDBAccess = Nothing
  If Not ex Is Nothing Then
   Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
  End If
  ex = Nothing
  Return strRetunMessage
 End Function
 ''' <summary>
 ''' Updates only the weight of the roll in the first row, matched by ROLL_ID. The message uses that
 ''' row's ROLL_NO as passed in, not a value read from the table. If no row matches, nothing changes
 ''' and success is still reported.
 ''' </summary>
 Public Function UpdateData(ByVal dsUpdate As DataSet) As String
  Dim objDBAccess As New DataBaseAccessSystem
  Dim SqlCmd As New SqlCommand
  Dim da As New SqlDataAdapter
  Dim cnSQL As SqlConnection
  cnSQL = objDBAccess.dbConnection
  Dim trnSQL As SqlTransaction = cnSQL.BeginTransaction(IsolationLevel.ReadCommitted)

  Dim ex As Exception = Nothing
  Dim strQuery, strRetunMessage As String
  Try
   With dsUpdate
    strQuery = " Update RollMstr SET WEIGHT = @WEIGHT "
    strQuery &= " WHERE ROLL_ID=@ROLL_ID"
    With SqlCmd
     .Connection = cnSQL
     .CommandType = CommandType.Text
     .CommandText = strQuery
     .Transaction = trnSQL
     .Parameters.AddWithValue("@WEIGHT", "" & dsUpdate.Tables(0).Rows(0)("WEIGHT"))
     .Parameters.AddWithValue("@ROLL_ID", "" & dsUpdate.Tables(0).Rows(0)("ROLL_ID"))
     .ExecuteNonQuery()
    End With
    trnSQL.Commit()
    strRetunMessage = "Roll No. : " & .Tables(0).Rows(0)("ROLL_NO") & " Updated Successfully"
   End With
  Catch exError As Exception
   strRetunMessage = "ERROR : " & exError.Message
   trnSQL.Rollback()
   ex = exError
  End Try
  If cnSQL.State = ConnectionState.Open Then
   cnSQL.Close()
  End If
  cnSQL = Nothing
  objDBAccess = Nothing
  If Not ex Is Nothing Then
   Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
  End If
  ex = Nothing
  Return strRetunMessage
 End Function
 ''' <summary>
 ''' An empty ROLL_NO, or Nothing, which VB compares as equal to an empty string, returns every
 ''' roll. Otherwise the query returns only rows with that exact ROLL_NO, in a table named RollMstr.
 ''' </summary>
 Public Function OpenRollDetails(ByVal strROLL_NO As String) As DataSet
  Dim objDBAccess As New DataBaseAccessSystem
  Dim SqlCmd As New SqlCommand
  Dim da As New SqlDataAdapter
  Dim cnSQL As SqlConnection
  cnSQL = objDBAccess.dbConnection
  Dim ex As Exception = Nothing
  Dim ds As New DataSet
  Dim strQuery As String
  Try
   strQuery = "SELECT * FROM RollMstr"
   If strROLL_NO <> "" Then
    strQuery &= " WHERE ROLL_NO=@ROLL_NO"
    SqlCmd.Parameters.AddWithValue("@ROLL_NO", strROLL_NO)
   End If
   With SqlCmd
    .CommandType = CommandType.Text
    .CommandText = strQuery
    .Connection = cnSQL
    da.SelectCommand = SqlCmd
    da.Fill(ds, "RollMstr")
   End With
   OpenRollDetails = ds
  Catch exError As Exception
   ex = exError
  End Try
  If cnSQL.State = ConnectionState.Open Then
   cnSQL.Close()
  End If
  cnSQL = Nothing
  objDBAccess = Nothing
  If Not ex Is Nothing Then
   Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
  End If
  ex = Nothing
 End Function
End Class
