Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Each method opens its own connection through DataBaseAccessSystem, closes it if still open and
''' turns any failure into an ApplicationException carrying the original message, the class name and
''' the failing method's name. Writes run inside one ReadCommitted transaction, so an order's
''' Document, PVCOrder and PVCOrderDetails rows commit or roll back together.
''' </summary>
Public Class dsOrder
 ''' <summary>
 ''' Header fields come from the first row of the first table, and every row, including the first,
 ''' becomes one detail line. Three rows give one Document row, one PVCOrder row and three
 ''' PVCOrderDetails rows under the same DocumentID. With no rows nothing is written, the empty
 ''' transaction commits and the message reads Order No. : 0, because the number keeps its default.
 ''' </summary>
 Public Function InsertData(ByVal StrCom_Id As String, ByVal strLoc_Id As String, ByVal strLob_Id As String, _
           ByVal dsInsert As DataSet, ByVal StrCurrencyId As String, ByVal strExchangeRate As String) As String
  Dim objDBAccess As New DataBaseAccessSystem
  Dim objDSMISC As New dsMiscelleanous
  Dim SqlCmd As New SqlCommand
  Dim da As New SqlDataAdapter
  Dim cnSQL As SqlConnection
  cnSQL = objDBAccess.dbConnection
  ' BeginTransaction needs an open connection, so dbConnection must hand one back already open.
  ' Every command below is tied to this transaction, because SqlClient rejects a command on this
  ' connection that lacks it.
  Dim trnSQL As SqlTransaction = cnSQL.BeginTransaction(IsolationLevel.ReadCommitted)

  Dim ex As Exception = Nothing
  Dim strOrderID, strDocId, strQuery, strRetunMessage As String
  Dim intDocNumber As Integer
  Try
   strOrderID = objDSMISC.GetNewID(cnSQL, trnSQL)
   With dsInsert
    If .Tables(0).Rows.Count > 0 Then
     With .Tables(0).Rows(0)
      ' The new ID becomes DocumentID in all three tables. Both helper calls receive the
      ' transaction, which they need to run commands on this connection while it is pending.
      strDocId = objDSMISC.GetNewID(cnSQL, trnSQL)
      intDocNumber = objDSMISC.Get_Doc_ID(cnSQL, trnSQL, StrCom_Id, strLoc_Id, "PVPO", .Item("YearID"), .Item("DocumentDate"), "", "", "")

      strQuery = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
      strQuery &= " ,DocumentDate,DocumentNumber,UserDocumentNumber,CurrencyID"
      strQuery &= " ,ExchangeRate,Remarks,Preparedby, PreparedDate) VALUES("
      strQuery &= " '" & strDocId & "', @CompanyID,@LocationID,"
      strQuery &= " @LOBID,"
      strQuery &= " @YearID,'" & "PVPO" & "',"
      ' The same number goes in twice: unquoted into DocumentNumber and quoted into
      ' UserDocumentNumber.
      strQuery &= " @DocumentDate," & intDocNumber & " ,"
      strQuery &= " '" & intDocNumber & "' ,"
      strQuery &= " @CurrencyID, "
      strQuery &= " @ExchangeRate, "
      strQuery &= " @Remarks,"
      strQuery &= " @Preparedby,"
      strQuery &= " @PreparedDate"
      strQuery &= " )"
      SqlCmd.Parameters.Clear()
      SqlCmd.Parameters.AddWithValue("@CompanyID", If(StrCom_Id, ""))
      SqlCmd.Parameters.AddWithValue("@LocationID", If(strLoc_Id, ""))
      SqlCmd.Parameters.AddWithValue("@LOBID", If(strLob_Id, ""))
      SqlCmd.Parameters.AddWithValue("@YearID", "" & .Item("YearID"))
      ' Dates leave as text in month/day/four-digit-year order rather than as date values, and
      ' every date column in this class uses that same format.
      SqlCmd.Parameters.AddWithValue("@DocumentDate", CDate(.Item("DocumentDate")).ToString("MM/dd/yyyy"))
      SqlCmd.Parameters.AddWithValue("@CurrencyID", If(StrCurrencyId, ""))
      SqlCmd.Parameters.AddWithValue("@ExchangeRate", If(strExchangeRate, ""))
      ' Prefixing with an empty string turns DBNull cells into empty text, and If(x, "") does the
      ' same for Nothing arguments.
      SqlCmd.Parameters.AddWithValue("@Remarks", "" & .Item("Remarks"))
      SqlCmd.Parameters.AddWithValue("@Preparedby", Trim(.Item("User")))
      SqlCmd.Parameters.AddWithValue("@PreparedDate", CDate(.Item("LoginDate")).ToString("MM/dd/yyyy"))
      With SqlCmd
       .Connection = cnSQL
       .CommandType = CommandType.Text
       .CommandText = strQuery
       .Transaction = trnSQL
       .ExecuteNonQuery()
      End With

      strQuery = ""
      ' PVCOrder holds the order-level fields under the same DocumentID. The parameter collection
      ' is cleared first because the command object is reused from the Document insert.
      strQuery = "INSERT INTO PVCOrder (DocumentId, CompanyId ,LocationId,LobId, AccountId, RefNo, RefDate, Status) VALUES ("
      strQuery &= "'" & strDocId & "'"
      strQuery &= ",@CompanyId"
      strQuery &= ",@LocationId"
      strQuery &= ",@LobId"
      strQuery &= ",@AccountId"
      strQuery &= ",@RefNo"
      strQuery &= ",@RefDate"
      strQuery &= ",@Status"
      strQuery &= ")"
      SqlCmd.Parameters.Clear()
      SqlCmd.Parameters.AddWithValue("@CompanyId", If(StrCom_Id, ""))
      SqlCmd.Parameters.AddWithValue("@LocationId", If(strLoc_Id, ""))
      SqlCmd.Parameters.AddWithValue("@LobId", If(strLob_Id, ""))
      SqlCmd.Parameters.AddWithValue("@AccountId", "" & .Item("AccountID"))
      SqlCmd.Parameters.AddWithValue("@RefNo", "" & .Item("RefNo"))
      SqlCmd.Parameters.AddWithValue("@RefDate", CDate(.Item("RefDate")).ToString("MM/dd/yyyy"))
      SqlCmd.Parameters.AddWithValue("@Status", "" & .Item("Status"))
      With SqlCmd
       .Connection = cnSQL
       .CommandType = CommandType.Text
       .CommandText = strQuery
       .Transaction = trnSQL
       .ExecuteNonQuery()
      End With
     End With

     For i As Integer = 0 To dsInsert.Tables(0).Rows.Count - 1
      With dsInsert.Tables(0).Rows(i)
       strQuery = ""
       strQuery = " INSERT INTO PVCOrderDetails (DocumentId,CompanyId,LocationId,LobId,ProdutId,Quantity) VALUES ("
       strQuery &= "'" & strDocId & "'"
       strQuery &= ",@CompanyId"
       strQuery &= ",@LocationId"
       strQuery &= ",@LobId"
       strQuery &= ",@ProductId"
       strQuery &= ",@Quantity"
       strQuery &= ")"
       ' Company, location and Lob values are repeated on every detail line.
       SqlCmd.Parameters.Clear()
       SqlCmd.Parameters.AddWithValue("@CompanyId", If(StrCom_Id, ""))
       SqlCmd.Parameters.AddWithValue("@LocationId", If(strLoc_Id, ""))
       SqlCmd.Parameters.AddWithValue("@LobId", If(strLob_Id, ""))
       SqlCmd.Parameters.AddWithValue("@ProductId", "" & .Item("ProductId"))
       SqlCmd.Parameters.AddWithValue("@Quantity", "" & .Item("Quantity"))
       With SqlCmd
        .Connection = cnSQL
        .CommandType = CommandType.Text
        .CommandText = strQuery
        .Transaction = trnSQL
        .ExecuteNonQuery()
       End With
      End With
     Next
    End If
   End With
   ' Commit runs only after every insert has succeeded. Any exception skips it and reaches the
   ' Rollback in the handler.
   trnSQL.Commit()

   strRetunMessage = "Order No. : " & intDocNumber & " Inserted Successfully"
  Catch exError As Exception
   strRetunMessage = "ERROR : " & exError.Message
   trnSQL.Rollback()
   ' The exception is kept rather than rethrown here so the connection can be closed first. It is
   ' rethrown afterwards as an ApplicationException.
   ex = exError
  End Try
  If cnSQL.State = ConnectionState.Open Then
   cnSQL.Close()
  End If
  cnSQL = Nothing
  objDBAccess = Nothing
  If Not ex Is Nothing Then
   ' TargetSite names the method where the original exception was raised, which can be inside
   ' SqlClient rather than this class.
   Throw New ApplicationException(ex.Message & ControlChars.NewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
  End If
  ex = Nothing
  Return strRetunMessage
 End Function
 ''' <summary>
 ''' Lists customer accounts linked to one location. An account counts when its AccountID equals a
 ''' CustomerID, its AccountType is CUST and the customer has a comcustomerloc row for that
 ''' location. A customer linked to the location more than once appears once per link, in a table
 ''' named Customers.
 ''' </summary>
 Public Function FillCustomers(ByVal StrCom_Id As String, ByVal strLoc_Id As String) As DataSet
  Dim objDBAccess As New DataBaseAccessSystem
  Dim SqlCmd As New SqlCommand
  Dim da As New SqlDataAdapter
  Dim cnSQL As SqlConnection
  cnSQL = objDBAccess.dbConnection
  Dim ex As Exception = Nothing
  Dim ds As New DataSet
  Dim strQuery As String
  Try
   strQuery = "SELECT faChartOfAccounts.AccountID, faChartOfAccounts.AccountCode, faChartOfAccounts.AccountName, faChartOfAccounts.AccountType, "
   strQuery &= " comcustomerloc.LocationID FROM comcustomerloc INNER JOIN"
   strQuery &= " comCustomerMstr ON comcustomerloc.CustomerID = comCustomerMstr.CustomerID INNER JOIN"
   strQuery &= " faChartOfAccounts ON comCustomerMstr.CustomerID = faChartOfAccounts.AccountID"
   strQuery &= " WHERE (faChartOfAccounts.AccountType = 'CUST') AND (comcustomerloc.LocationID = @LocationID)"

   With SqlCmd
    .CommandType = CommandType.Text
    .CommandText = strQuery
    .Connection = cnSQL
    .Parameters.AddWithValue("@LocationID", If(strLoc_Id, ""))
    da.SelectCommand = SqlCmd
    da.Fill(ds, "Customers")
   End With
   FillCustomers = ds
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
 ''' <summary>
 ''' Rewrites an existing order identified by the first row's DocumentID. The header fields in
 ''' Document and PVCOrder are updated in place, then all detail lines are deleted and re-inserted
 ''' from every row, so afterwards the detail lines match the rows passed in. Company, location,
 ''' Lob, currency and document number stay as they were.
 ''' </summary>
 Public Function UpdateData(ByVal StrCom_Id As String, ByVal strLoc_Id As String, ByVal strLob_Id As String, ByVal dsUpdate As DataSet) As String
  Dim objDBAccess As New DataBaseAccessSystem
  Dim SqlCmd As New SqlCommand
  Dim cnSQL As SqlConnection
  cnSQL = objDBAccess.dbConnection
  Dim trnSQL As SqlTransaction = cnSQL.BeginTransaction(IsolationLevel.ReadCommitted)

  Dim ex As Exception = Nothing
  Dim strDocId, strQuery, strRetunMessage As String
  Dim intDocNumber As Integer
  Try
   With dsUpdate
    If .Tables(0).Rows.Count > 0 Then
     With .Tables(0).Rows(0)
      strDocId = "" & .Item("DocumentID")
      ' Connection, command type and transaction are set once here, because one command carries
      ' every statement in this method.
      SqlCmd.Connection = cnSQL
      SqlCmd.CommandType = CommandType.Text
      SqlCmd.Transaction = trnSQL

      strQuery = " UPDATE Document SET YearID = @YearID, DocumentDate = @DocumentDate, Remarks = @Remarks,"
      strQuery &= " Preparedby = @Preparedby, PreparedDate = @PreparedDate"
      strQuery &= " WHERE DocumentID = @DocumentID"
      SqlCmd.Parameters.Clear()
      SqlCmd.Parameters.AddWithValue("@DocumentID", strDocId)
      SqlCmd.Parameters.AddWithValue("@YearID", "" & .Item("YearID"))
      SqlCmd.Parameters.AddWithValue("@DocumentDate", CDate(.Item("DocumentDate")).ToString("MM/dd/yyyy"))
      SqlCmd.Parameters.AddWithValue("@Remarks", "" & .Item("Remarks"))
      SqlCmd.Parameters.AddWithValue("@Preparedby", Trim(.Item("User")))
      SqlCmd.Parameters.AddWithValue("@PreparedDate", CDate(.Item("LoginDate")).ToString("MM/dd/yyyy"))
      SqlCmd.CommandText = strQuery
      SqlCmd.ExecuteNonQuery()

      ' The parameters are not cleared, so @DocumentID from the update above still binds this
      ' lookup. If no Document row matches, the scalar is Nothing and converts to 0 in the success
      ' message.
      SqlCmd.CommandText = "SELECT DocumentNumber FROM Document WHERE DocumentID = @DocumentID"
      intDocNumber = SqlCmd.ExecuteScalar()

      strQuery = "UPDATE PVCOrder SET AccountId = @AccountId, RefNo = @RefNo, RefDate = @RefDate, Status = @Status"
      strQuery &= " WHERE DocumentId = @DocumentID"
      SqlCmd.Parameters.Clear()
      SqlCmd.Parameters.AddWithValue("@DocumentID", strDocId)
      SqlCmd.Parameters.AddWithValue("@AccountId", "" & .Item("AccountID"))
      SqlCmd.Parameters.AddWithValue("@RefNo", "" & .Item("RefNo"))
      SqlCmd.Parameters.AddWithValue("@RefDate", CDate(.Item("RefDate")).ToString("MM/dd/yyyy"))
      SqlCmd.Parameters.AddWithValue("@Status", "" & .Item("Status"))
      SqlCmd.CommandText = strQuery
      SqlCmd.ExecuteNonQuery()

      ' This runs with the PVCOrder parameters still attached and relies on the @DocumentID among
      ' them. The statement does not use the other parameters.
      SqlCmd.CommandText = "DELETE FROM PVCOrderDetails WHERE DocumentId = @DocumentID"
      SqlCmd.ExecuteNonQuery()
     End With

     For i As Integer = 0 To dsUpdate.Tables(0).Rows.Count - 1
      With dsUpdate.Tables(0).Rows(i)
       ' Unlike InsertData, DocumentID is bound here as a parameter, and each row, including the
       ' first, is inserted again.
       strQuery = " INSERT INTO PVCOrderDetails (DocumentId,CompanyId,LocationId,LobId,ProdutId,Quantity) VALUES ("
       strQuery &= "@DocumentID,@CompanyId,@LocationId,@LobId,@ProductId,@Quantity)"
       SqlCmd.Parameters.Clear()
       SqlCmd.Parameters.AddWithValue("@DocumentID", strDocId)
       SqlCmd.Parameters.AddWithValue("@CompanyId", If(StrCom_Id, ""))
       SqlCmd.Parameters.AddWithValue("@LocationId", If(strLoc_Id, ""))
       SqlCmd.Parameters.AddWithValue("@LobId", If(strLob_Id, ""))
       SqlCmd.Parameters.AddWithValue("@ProductId", "" & .Item("ProductId"))
       SqlCmd.Parameters.AddWithValue("@Quantity", "" & .Item("Quantity"))
       SqlCmd.CommandText = strQuery
       SqlCmd.ExecuteNonQuery()
      End With
     Next
    End If
   End With
   trnSQL.Commit()

   strRetunMessage = "Order No. : " & intDocNumber & " Updated Successfully"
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
 ''' Returns Document rows joined to PVCOrder on DocumentID, company, Lob and location, in a table
 ''' named Order. StrFilter is appended verbatim as the WHERE clause, so callers write SQL
 ''' conditions against these column names. Only the filter narrows the result, and an empty or
 ''' Nothing filter returns every order.
 ''' </summary>
 Public Function OpenOrders(ByVal StrCom_Id As String, ByVal strLoc_Id As String, ByVal strLob_Id As String, ByVal StrFilter As String) As DataSet
  Dim objDBAccess As New DataBaseAccessSystem
  Dim SqlCmd As New SqlCommand
  Dim da As New SqlDataAdapter
  Dim cnSQL As SqlConnection
  cnSQL = objDBAccess.dbConnection
  Dim ex As Exception = Nothing
  Dim ds As New DataSet
  Dim strQuery As String
  Try
   strQuery = "select document.*,PvcOrder.AccountId ,PvcOrder.status,PvcOrder.RefNo ,PvcOrder.RefDate   "
   strQuery &= " from document"
   strQuery &= " inner join PVCOrder on Document.DocumentID=PvcOrder.DocumentId "
   strQuery &= " and Document.CompanyID = PvcOrder.CompanyId "
   strQuery &= " and Document.LOBID = PvcOrder.LobId "
   strQuery &= " and Document.LocationID = PvcOrder.LocationId "

   If StrFilter <> "" Then
    strQuery &= " WHERE " & StrFilter
   End If
   With SqlCmd
    .CommandType = CommandType.Text
    .CommandText = strQuery
    .Connection = cnSQL
    da.SelectCommand = SqlCmd
    da.Fill(ds, "Order")
   End With
   OpenOrders = ds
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

 ''' <summary>
 ''' Returns one row per PVCOrderDetails line of the given document, each repeating the Document and
 ''' PVCOrder header columns. The company, Lob and location conditions sit in the second join's ON
 ''' clause but compare Document with PVCOrder. A document with no detail lines yields no rows,
 ''' because both joins are inner.
 ''' </summary>
 Public Function OpenOrderDetails(ByVal StrCom_Id As String, ByVal strLoc_Id As String, ByVal strLob_Id As String, ByVal StrDocumentId As String) As DataSet
  Dim objDBAccess As New DataBaseAccessSystem
  Dim SqlCmd As New SqlCommand
  Dim da As New SqlDataAdapter
  Dim cnSQL As SqlConnection
  cnSQL = objDBAccess.dbConnection
  Dim ex As Exception = Nothing
  Dim ds As New DataSet
  Dim strQuery As String
  Try
   strQuery = "select document.*,PvcOrder.AccountId ,PvcOrder.status,PvcOrder.RefNo ,PvcOrder.RefDate,PVCOrderDetails.*   "
   strQuery &= " from document"
   strQuery &= " inner join PVCOrder on Document.DocumentID=PvcOrder.DocumentId "
   strQuery &= " inner join PVCOrderDetails on Document.DocumentID=PVCOrderDetails.DocumentId "
   strQuery &= " and Document.CompanyID = PvcOrder.CompanyId "
   strQuery &= " and Document.LOBID = PvcOrder.LobId "
   strQuery &= " and Document.LocationID = PvcOrder.LocationId "

   strQuery &= " WHERE  Document.DocumentID=@DocumentID"

   With SqlCmd
    .CommandType = CommandType.Text
    .CommandText = strQuery
    .Connection = cnSQL
    .Parameters.AddWithValue("@DocumentID", If(StrDocumentId, ""))
    da.SelectCommand = SqlCmd
    da.Fill(ds, "OrderDetails")
   End With
   OpenOrderDetails = ds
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
