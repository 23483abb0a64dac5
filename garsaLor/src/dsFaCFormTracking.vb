Imports System.Data.SqlClient

Public Class dsFaCFormTracking
    ''' <summary>
    ''' Returns a DataSet with two tables filled on one connection. "TaxForm" holds the Code rows
    ''' whose CodeTypeID equals strTaxFormCatagory, and a Nothing argument is sent as an empty
    ''' string. "Supp" holds every supplier, ordered by name. IDs are cast to varchar(50), so they
    ''' arrive as strings.
    ''' </summary>
    Public Function FillCombo(ByVal strTaxFormCatagory As String) As DataSet
        Dim dstData As New DataSet
        Dim objConnection As SqlClient.SqlConnection
        Dim objDataBaseAccess As New DataBaseAccessSystem
        Dim strSQLstring As String

        Dim adpCommand As New SqlDataAdapter
        Dim cmdToExecute As SqlCommand
        cmdToExecute = New SqlCommand
        objConnection = objDataBaseAccess.dbConnection

        Dim PeekException As Exception = Nothing
        Try
            strSQLstring = "SELECT cast(CodeID as varchar(50)) as CodeId,Name FROM Code"
            strSQLstring = strSQLstring & " WHERE CodeTypeID=@CodeTypeID "
            strSQLstring = strSQLstring & "ORDER BY NAME"

            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQLstring
                .Connection = objConnection
                .Parameters.AddWithValue("@CodeTypeID", If(strTaxFormCatagory, ""))
            End With
            ' Each Fill runs only when the connection object exists; without one, the matching
            ' table is simply absent from the returned DataSet.
            If Not IsNothing(cmdToExecute.Connection) Then
                adpCommand.SelectCommand = cmdToExecute
                adpCommand.Fill(dstData, "TaxForm")
            End If


            ' The same command and adapter are reused with only the text changed; the leftover
            ' @CodeTypeID parameter is not referenced by this query.
            strSQLstring = " Select cast(supplierId as varchar(50)) as supplierId,supplierName,supplierCode from comsuppmstr Order by supplierName"
            'Supplier
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQLstring
                .Connection = objConnection
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                adpCommand.SelectCommand = cmdToExecute
                adpCommand.Fill(dstData, "Supp")
            End If
            FillCombo = dstData
        Catch objException As Exception
            PeekException = objException
            FillCombo = Nothing
        End Try
        ' Cleanup runs after both success and failure because the catch only records the
        ' exception. The exception is rethrown below once the connection is closed, so the Nothing
        ' assigned in the catch never reaches a caller.
        If objConnection.State = ConnectionState.Open Then objConnection.Close()
        objConnection = Nothing
        objDataBaseAccess = Nothing
        If Not PeekException Is Nothing Then
            ' The wrapped message is the original text, a line break, then this class name, a
            ' colon and the name of the method that threw.
            Throw New ApplicationException(PeekException.Message & ControlChars.CrLf & TypeName(Me) & ":" & PeekException.TargetSite.Name)
        End If
        PeekException = Nothing
    End Function
    ''' <summary>
    ''' Lists documents that carry a tax detail for strTaxFormID and a supplier ('SUPP') ledger line
    ''' for strAccountID, that belong to the given company and location, and that are not yet in
    ''' FaTaxFormTrack, ordered by DocNo.
    ''' </summary>
    Public Function cmdView_Click(ByVal strAccountID As String, ByVal strTaxFormID As String, ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim cnPCtrls As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim cnConnection As SqlClient.SqlConnection = cnPCtrls.dbConnection
        Dim cmdCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim adpCommand As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim dstData As DataSet = New DataSet
        Dim strSQLString As String
        Dim PeekException As Exception = Nothing

        Try
            cmdCommand.Connection = cnConnection
            cmdCommand.CommandType = CommandType.Text
            cmdCommand.Parameters.AddWithValue("@TaxFormID", If(strTaxFormID, ""))
            cmdCommand.Parameters.AddWithValue("@AccountID", If(strAccountID, ""))
            cmdCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            cmdCommand.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))

            ' TaxFormNo comes back as an empty string column so the caller has a place for the
            ' form number, and InsertData reads a column of that name. Because of the inner joins,
            ' a document with several matching tax or ledger rows appears once per match.
            strSQLString = " Select  fadocuments.DocumentID,DocNo , '' TaxFormNo  From faDocuments inner join faTaxDetails on faTaxDetails.DocumentID=faDocuments.DocumentID And faTaxDetails.TaxFormID=@TaxFormID " & _
                " inner join faGeneralLedger  on faGeneralLedger.DocumentID=faDocuments.DocumentID And AccountType='SUPP' And faGeneralLedger.AccountID=@AccountID And fadocuments.CompanyID =@CompanyID  And fadocuments.LocationID =@LocationID" & _
                " aND faDocuments.DocumentID NOT IN( sELECT DocumentID fROM  FaTaxFormTrack ) order by fadocuments.DocNo"

            cmdCommand.CommandText = strSQLString
            adpCommand.SelectCommand = cmdCommand
            adpCommand.Fill(dstData, "faCFormTracking")

            cmdView_Click = dstData
        Catch objException As Exception
            cmdView_Click = Nothing
            PeekException = objException
        End Try

        'cleaning up code
        If cnConnection.State = ConnectionState.Open Then cnConnection.Close()
        cnConnection = Nothing
        cnPCtrls = Nothing
        ' Clearing the local does not affect the result, which already holds its own reference to
        ' the DataSet.
        dstData = Nothing
        adpCommand = Nothing
        cmdCommand = Nothing
        'Throwing Exceptions
        If Not PeekException Is Nothing Then Throw New ApplicationException(PeekException.Message & ControlChars.CrLf & TypeName(Me) & ":" & PeekException.TargetSite.Name)
        PeekException = Nothing
    End Function
    ''' <summary>
    ''' Writes one FaTaxFormTrack row per row of DstData. Each row's DocumentID, TaxFormNo and
    ''' TaxFormDt are paired with the shared account and tax form IDs. All inserts run in one
    ''' transaction, so either every row is stored or none is.
    ''' </summary>
    Public Function InsertData(ByVal DstData As DataTable, ByVal strAccountID As String, ByVal strTaxFormID As String) As String
        'Declaring connections and other variables 
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim cnConnection As SqlConnection = objDataBaseAccessSystem.dbConnection
        Dim cmdCommand As New SqlCommand
        Dim adpCommand As New SqlDataAdapter
        Dim strQuery As String, intCart As Integer
        Dim dtrDocumentID As DataRow
        Dim trnTrans As SqlTransaction
        ' The transaction is begun before the Try, so a failure to begin it propagates directly
        ' rather than as the wrapped ApplicationException below.
        trnTrans = cnConnection.BeginTransaction
        Dim PeekException As Exception = Nothing
        'SQL String to insert value
        Try
            For intCart = 0 To DstData.Rows.Count - 1
                dtrDocumentID = DstData.Rows(intCart)
                ' The insert names no columns, so the table's column order must be DocumentID,
                ' AccountID, TaxFormID, TaxFormNo, TaxFormDt.
                strQuery = " INSERT INTO FaTaxFormTrack  Values( @DocumentID, @AccountID, @TaxFormID, @TaxFormNo, @TaxFormDt)"

                'Associating command with connection and transaction
                With cmdCommand
                    .Connection = cnConnection
                    .CommandType = CommandType.Text
                    .CommandText = strQuery
                    .Transaction = trnTrans
                    ' Parameters are cleared on each pass because the one command is reused for
                    ' every row.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", dtrDocumentID.Item("DocumentID").ToString)
                    .Parameters.AddWithValue("@AccountID", If(strAccountID, ""))
                    .Parameters.AddWithValue("@TaxFormID", If(strTaxFormID, ""))
                    .Parameters.AddWithValue("@TaxFormNo", dtrDocumentID.Item("TaxFormNo").ToString)
                    ' TaxFormDt must convert with CDate; a DBNull or unparsable value throws,
                    ' which rolls back every row already inserted. The value is sent as
                    ' month/day/year text with a two-digit, zero-padded month and day.
                    .Parameters.AddWithValue("@TaxFormDt", CDate(dtrDocumentID.Item("TaxFormDt")).ToString("MM/dd/yyyy"))
                    'Executing command
                    .ExecuteNonQuery()
                End With
            Next
            ' An empty table skips the loop, yet still commits and returns this message.
            InsertData = "Document Intserted "
            trnTrans.Commit()
            cmdCommand = Nothing
            trnTrans = Nothing
        Catch objException As Exception
            ' Any failed insert rolls back the rows already sent. The exception is then rethrown
            ' below, after the connection is closed.
            trnTrans.Rollback()
            InsertData = objException.Message
            cmdCommand = Nothing
            trnTrans = Nothing
            PeekException = objException
        End Try
        If cnConnection.State = ConnectionState.Open Then cnConnection.Close()
        cnConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If Not PeekException Is Nothing Then Throw New ApplicationException(PeekException.Message & ControlChars.CrLf & TypeName(Me) & ":" & PeekException.TargetSite.Name)
        PeekException = Nothing

    End Function
End Class
