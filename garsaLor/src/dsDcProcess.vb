' Serves a delivery challan screen; each public method reads its inputs from the first row of the
' first table in the DataSet it is given and gets its own connection from DataBaseAccessSystem.
' frmDcProcess_Load fills the lookup lists the screen needs, cmdView_Click returns matching
' challans, and cmdUpdate_Click writes shipping details onto one challan inside a transaction. A
' challan counts as pending while its VehicleNumber is null: the view's Pending filter and the
' update's guard both test that, so a challan can be updated only once. Every method stores any
' exception, closes the connection in Finally, and then rethrows it wrapped in an
' ApplicationException.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Public Class dsDcProcess
    ''' <summary>
    ''' Fills eight named tables (DCDef, Transport, Customer, Location, Location1, Supplier, PORT,
    ''' PayTerms) into one DataSet, reusing a single adapter and command and swapping CommandText
    ''' for each query; IDs are cast to varchar(50) so they come back as strings.
    ''' </summary>
    Public Function frmDcProcess_Load(ByVal dstForm As DataSet) As DataSet
        Dim dstReturn As New DataSet() '---dataset use to store our retrieved data result

        Dim dtaAdapter As New SqlDataAdapter
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim objDBA As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = objDBA.dbConnection
        Dim objErr As Exception = Nothing
        Dim strLocID As String
        Dim strSQL As String

        Try
            With dstForm.Tables(0).Rows(0)
                ' LocationID is the only input this method reads; an empty input table, a missing
                ' column or a DBNull value throws here and ends up wrapped below.
                strLocID = dstForm.Tables(0).Rows(0).Item("LocationID")
            End With

            'for DeliveryChallanDefination
            With cmdToExecute
                strSQL = " select cast(deliverychallandefinationID as varchar(50)) as deliverychallandefinationID, "
                strSQL &= "Name from deliverychallandefination"

                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlconn
            End With
            dtaAdapter.SelectCommand = cmdToExecute
            dtaAdapter.Fill(dstReturn, "DCDef")

            'for Transport
            strSQL = "Select Cast(Transport.TransportID as Varchar(50)) as TransportID,Code,Name,StartDate,EndDate,"
            strSQL &= "Cast(Transport.LocationID as Varchar(50)) as LocationID From Transport Order By Name"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlconn
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dtaAdapter.SelectCommand = cmdToExecute
                dtaAdapter.Fill(dstReturn, "Transport")
            End If


            'Customer
            strSQL = "Select Cast(comCustomermstr.CustomerID as Varchar(50)) as CustomerID,CustomerCode,CustomerName"
            strSQL &= " From comCustomermstr "
            strSQL &= " Order By CustomerName"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlconn
            End With
            dtaAdapter.SelectCommand = cmdToExecute
            dtaAdapter.Fill(dstReturn, "Customer")

            'Location
            strSQL = "Select Cast(comLocmstr.LocationID as Varchar(50)) as LocationID,Code,Name from comLocmstr where " & _
            "comLocmstr.LocationID <> @LocationID Order By Name"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlconn
                ' The parameter stays in the reused command's Parameters collection, which is how
                ' the Location1 query below gets @LocationID without adding it again; adding it a
                ' second time would declare the name twice.
                .Parameters.AddWithValue("@LocationID", strLocID)
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dtaAdapter.SelectCommand = cmdToExecute
                ' Location lists every location except the caller's own, while Location1 holds
                ' only the caller's own.
                dtaAdapter.Fill(dstReturn, "Location")
            End If

            'Location1
            strSQL = "Select Cast(comLocmstr.LocationID as Varchar(50)) as LocationID,Code,Name from comLocmstr where " & _
                     "LocationID=@LocationID"
            strSQL &= " Order By Name"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlconn
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dtaAdapter.SelectCommand = cmdToExecute
                dtaAdapter.Fill(dstReturn, "Location1")
            End If

            'Supplier
            strSQL = "Select Cast(comSuppmstr.SupplierID as Varchar(50)) as SupplierID,SupplierCode,SupplierName from comSuppmstr"
            strSQL &= " Order By SupplierName"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlconn
            End With
            If Not IsNothing(cmdToExecute.Connection) Then
                dtaAdapter.SelectCommand = cmdToExecute
                dtaAdapter.Fill(dstReturn, "Supplier")
            End If

            'Port
            strSQL = "select cast(Code.CodeID as varchar(50)) as CodeID, Code.Name from Code"
            strSQL &= " inner join codetype on Code.codetypeid = CodeType.CodeTypeid "
            ' Ports are picked by CodeType.Name, while payment terms below are picked by
            ' CodeType.Code.
            strSQL &= " where codetype.Name ='PORT'"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlconn
            End With
            dtaAdapter.SelectCommand = cmdToExecute
            dtaAdapter.Fill(dstReturn, "PORT")


            'Payment Terms
            strSQL = "SELECT code.name as Payterms, cast(Code.CodeID as varchar(50)) as codeid " & _
           "FROM Code INNER JOIN " & _
             "CodeType ON Code.CodeTypeID = CodeType.CodeTypeID " & _
       "WHERE (CodeType.Code = 'Payment Terms') " & _
         "order by code.name"
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlconn
            End With
            dtaAdapter.SelectCommand = cmdToExecute
            dtaAdapter.Fill(dstReturn, "PayTerms")

            ' VB evaluates the returned reference before Finally runs, so setting dstReturn to
            ' Nothing there does not empty the result.
            Return (dstReturn)
        Catch ex As Exception
            ' The exception is held rather than rethrown so the Finally block closes the
            ' connection first.
            objErr = ex
        Finally
            If sqlconn.State = ConnectionState.Open Then
                sqlconn.Close()
            End If

            sqlconn = Nothing
            objDBA = Nothing
            dstReturn = Nothing
        End Try

        ' Reached only after an exception, since the success path has already returned from inside
        ' Try.
        If Not (objErr Is Nothing) Then
            ' The wrapped message is the original text, a new line, then the class name, a colon
            ' and the name of the method where the exception was raised, which may be a
            ' data-provider method rather than one in this class.
            Throw New ApplicationException(objErr.Message & vbNewLine & TypeName(Me) & ":" & objErr.TargetSite.Name)
        Else
            objErr = Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds one query from the filters in the input row (definition, location, date range,
    ''' optional number, status) and returns at most 500 challans in table DC, with buyer,
    ''' consignee, ports and payment term resolved to names.
    ''' </summary>
    Public Function cmdView_Click(ByVal dstForm As DataSet) As DataSet

        Dim dstReturn As New DataSet() '---dataset use to store our retrieved data result

        Dim dtaAdapter As New SqlDataAdapter
        Dim cmdToExecute As SqlCommand = New SqlCommand
        Dim objDBA As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = objDBA.dbConnection
        Dim objErr As Exception = Nothing
        Dim strSQL As String

        Try
            With dstForm.Tables(0).Rows(0)
                strSQL = " SELECT top 500 [Document].DocumentID, [Document].UserDocumentNumber As ChallanNo, "
                strSQL &= " [Document].DocumentDate as ChallanDate, DeliveryChallan.AccountID, "
                strSQL &= " DischargePort.Name AS DischargePortName, LoadingPort.Name AS LoadingPortName, "
                strSQL &= " PayTerm.Name AS PayTermName, comCustomerMstr.CustomerCode as BuyerCode,"
                strSQL &= " comCustomerMstr.CustomerName as BuyerName, DeliveryChallan.VehicleNumber, "
                strSQL &= " ContainerDesc, PackageDesc, Consignee.CustomerCode as ConsigneeCode, "
                strSQL &= " Consignee.CustomerName as ConsigneerName"

                strSQL &= " FROM DeliveryChallan INNER JOIN"
                strSQL &= " [Document] ON DeliveryChallan.DocumentID = [Document].DocumentID INNER JOIN"
                ' The buyer is an inner join, so a challan whose AccountID has no customer row is
                ' left out; the consignee, ports and payment term are outer joins and come back as
                ' nulls when unset.
                strSQL &= " comCustomerMstr ON DeliveryChallan.AccountID = comCustomerMstr.CustomerID "
                strSQL &= " Left JOIN comCustomerMstr Consignee "
                strSQL &= " ON DeliveryChallan.ConsigneeID = Consignee.CustomerID "
                strSQL &= " LEFT OUTER JOIN Code AS LoadingPort ON "
                strSQL &= " DeliveryChallan.LoadingPortID = LoadingPort.CodeID LEFT OUTER JOIN"
                strSQL &= " Code AS DischargePort ON DeliveryChallan.DischargePortID = DischargePort.CodeID LEFT OUTER JOIN"
                strSQL &= " Code AS PayTerm ON DeliveryChallan.PaymentTermsID = PayTerm.CodeID"

                ' The definition ID goes through LIKE, so a plain ID matches exactly, while a
                ' value holding % or _ acts as a wildcard; for example "%" matches every
                ' definition.
                strSQL &= " WHERE (DeliveryChallan.DeliveryChallanDefinationID like @DeliveryChallanDefinationID) "
                cmdToExecute.Parameters.AddWithValue("@DeliveryChallanDefinationID", .Item("DeliveryChallanDefinationID").ToString())
                strSQL &= " AND Document.LocationID = @LocationID"
                cmdToExecute.Parameters.AddWithValue("@LocationID", .Item("LocationID").ToString())
                ' The dates are written into the SQL as MM/dd/yyyy literals rather than
                ' parameters, and BETWEEN includes both ends; CDate throws if either value is
                ' DBNull or cannot be parsed as a date.
                strSQL &= " AND ([Document].DocumentDate BETWEEN '" & CDate(.Item("FromDate")).ToString("MM/dd/yyyy") & "' AND '" & CDate(.Item("ToDate")).ToString("MM/dd/yyyy") & "')"
                ' An empty UserDocumentNumber adds no condition; a non-empty one must match
                ' exactly.
                If .Item("UserDocumentNumber") <> "" Then
                    strSQL &= " AND ([Document].UserDocumentNumber = @UserDocumentNumber) "
                    cmdToExecute.Parameters.AddWithValue("@UserDocumentNumber", .Item("UserDocumentNumber").ToString())
                End If

                ' Pending selects challans that have no vehicle number yet, which are the only
                ' ones cmdUpdate_Click can still change; Updated selects the rest, and any other
                ' status adds no condition.
                Select Case .Item("Status").ToString

                    Case "Pending"
                        strSQL &= " AND (DeliveryChallan.VehicleNumber is null) "

                    Case "Updated"
                        strSQL &= " AND not (DeliveryChallan.VehicleNumber is null) "

                End Select
            End With

            ' The parameters were added before the command text was set; that order is fine
            ' because they are bound only when Fill runs the command.
            With cmdToExecute
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlconn
            End With
            dtaAdapter.SelectCommand = cmdToExecute
            dtaAdapter.Fill(dstReturn, "DC")

            Return (dstReturn)

        Catch ex As Exception
            objErr = ex
        Finally
            If sqlconn.State = ConnectionState.Open Then
                sqlconn.Close()
            End If

            sqlconn = Nothing
            objDBA = Nothing
            dstReturn = Nothing
        End Try

        If Not (objErr Is Nothing) Then
            Throw New ApplicationException(objErr.Message & vbNewLine & TypeName(Me) & ":" & objErr.TargetSite.Name)
        Else
            objErr = Nothing
        End If
    End Function

    ''' <summary>
    ''' Updates one challan by DocumentID and returns a message; every value is sent as the string
    ''' from ToString, so a DBNull input becomes an empty string, not SQL NULL.
    ''' </summary>
    Public Function cmdUpdate_Click(ByVal dstForm As DataSet) As String

        Dim strMsg As String = ""
        Dim objErr As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim msSQLConn As SqlConnection = objDBA.dbConnection
        ' BeginTransaction needs the connection to be open already, and because it runs before
        ' Try, an error here is not wrapped and skips the cleanup in Finally.
        Dim msSqlTrans As SqlTransaction = msSQLConn.BeginTransaction
        Dim cmdToExecute As SqlCommand = New SqlCommand()

        Try
            strMsg = ""
            With cmdToExecute
                .Connection = msSQLConn
                .CommandType = CommandType.Text
                .CommandText = strMsg
                .Transaction = msSqlTrans
            End With

            ' strMsg holds the SQL text first and is reused afterwards for the message returned to
            ' the caller.
            With dstForm.Tables(0).Rows(0)
                strMsg = " UPDATE DeliveryChallan"
                strMsg &= " SET VehicleNumber =@VehicleNumber, "
                cmdToExecute.Parameters.AddWithValue("@VehicleNumber", .Item("VehicleNumber").ToString())
                strMsg &= " PaymentTermsID =@PaymentTermsID, "
                cmdToExecute.Parameters.AddWithValue("@PaymentTermsID", .Item("PaymentTermsID").ToString())
                strMsg &= " LoadingPortID =@LoadingPortID, "
                cmdToExecute.Parameters.AddWithValue("@LoadingPortID", .Item("LoadingPortID").ToString())
                strMsg &= " DischargePortID =@DischargePortID, "
                cmdToExecute.Parameters.AddWithValue("@DischargePortID", .Item("DischargePortID").ToString())

                strMsg &= " ConsigneeID =@ConsigneeID, "
                cmdToExecute.Parameters.AddWithValue("@ConsigneeID", .Item("ConsigneeID").ToString())
                strMsg &= " ContainerDesc =@ContainerDesc, "
                cmdToExecute.Parameters.AddWithValue("@ContainerDesc", .Item("ContainerDesc").ToString())
                strMsg &= " PackageDesc =@PackageDesc"
                cmdToExecute.Parameters.AddWithValue("@PackageDesc", .Item("PackageDesc").ToString())

                strMsg &= " WHERE (DocumentID =@DocumentID)"
                cmdToExecute.Parameters.AddWithValue("@DocumentID", .Item("DocumentID").ToString())
                ' This guard makes the update work only once: after a vehicle number is written,
                ' even an empty string, the row no longer matches.
                strMsg &= " AND (DeliveryChallan.VehicleNumber is null) "

                cmdToExecute.CommandText = strMsg

                ' ExecuteNonQuery returns the count of rows changed, so 0 covers both an unknown
                ' DocumentID and a challan that already has a vehicle number, and both give the
                ' same message.
                If cmdToExecute.ExecuteNonQuery = 0 Then
                    strMsg = "Cannot update data as data has already been update by other user"
                Else
                    strMsg = "Data Updated sucessfully"
                End If

            End With
            ' The commit also runs when no row changed, because zero rows is reported through the
            ' message rather than treated as an error.
            msSqlTrans.Commit()
        Catch ex As Exception
            ' Rolling back undoes the UPDATE if it ran before the failure, and the error is then
            ' wrapped below as in the other methods.
            msSqlTrans.Rollback()
            objErr = ex
        Finally
            If msSQLConn.State = ConnectionState.Open Then
                msSQLConn.Close()
            End If
            msSQLConn = Nothing
            msSqlTrans = Nothing
            objDBA = Nothing
            cmdToExecute = Nothing
        End Try

        If Not (objErr Is Nothing) Then
            Throw New ApplicationException(objErr.Message & vbNewLine & TypeName(Me) & ":" & objErr.TargetSite.Name)
        Else
            objErr = Nothing
        End If
        ' Reached only on success, because every failure path has already thrown above.
        Return (strMsg)
    End Function

End Class
