''' <summary>
''' Reads and saves the expense-account checklist, and looks up the customer, account and location
''' lists that go with it, using connections from DataBaseAccessSystem.dbConnection. OpenChkViewData
''' lists every checklist item and marks the ones already saved for a company, location and account.
''' InsertData adds the chosen item IDs for that same company, location and account inside one
''' transaction. Each method keeps any exception it catches, closes the connection after the Try,
''' and then rethrows it as an ApplicationException. The class has no fields, so the calls share no
''' state and need no particular order.
''' </summary>
Public Class dsCheckList
    ''' <summary>
    ''' Adds one ExpAccountsCheckList row for each row of the dataset's CheckL table, pairing that
    ''' row's ID with the given company, location and account. A failure on any row rolls back every
    ''' insert made so far. An empty CheckL table commits nothing and still returns the success
    ''' message.
    ''' </summary>
    Public Function InsertData(ByVal strCOM_ID As String, ByVal strLOC_ID As String, ByVal strACC_ID As String, ByVal dsChk As DataSet) As String
        Dim sqlConn As SqlClient.SqlConnection
        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        sqlConn = ObjDatabase.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must return one already open.
        ' This line and the one above sit outside the Try, so a failure here escapes unwrapped.
        Dim sqlTrans As SqlClient.SqlTransaction = sqlConn.BeginTransaction
        Try
            Dim i As Integer
            Dim SqlCmd As New SqlClient.SqlCommand
            Dim strSql As String
            ' The three fixed parameters are added once, and only @ID changes per row. If(x, "")
            ' sends an empty string when an argument is Nothing.
            SqlCmd.Parameters.AddWithValue("@COM_ID", If(strCOM_ID, ""))
            SqlCmd.Parameters.AddWithValue("@LOC_ID", If(strLOC_ID, ""))
            SqlCmd.Parameters.AddWithValue("@ACC_ID", If(strACC_ID, ""))
            SqlCmd.Parameters.AddWithValue("@ID", "")
            ' If the CheckL table is missing, Tables("CheckL") is Nothing, this line throws, and
            ' the catch rolls back.
            For i = 0 To dsChk.Tables("CheckL").Rows.Count - 1
                ' The insert names no columns, so the four values fill the table's columns by
                ' position (company, location, account, ID). The table must have exactly those
                ' four columns in that order.
                strSql = "insert into ExpAccountsCheckList values ("
                strSql = strSql & "@COM_ID,"
                strSql = strSql & "@LOC_ID,"
                strSql = strSql & "@ACC_ID,"
                strSql = strSql & "@ID)"
                ' Appending "" turns a DBNull ID into an empty string instead of failing the
                ' conversion.
                SqlCmd.Parameters("@ID").Value = dsChk.Tables("CheckL").Rows(i)("ID") & ""
                With SqlCmd
                    .CommandType = CommandType.Text
                    ' SqlClient refuses to run a command on a connection that has a pending local
                    ' transaction unless the command is enlisted in it, so every execution must
                    ' carry sqlTrans.
                    .Transaction = sqlTrans
                    .CommandText = strSql
                    .Connection = sqlConn
                    .ExecuteNonQuery()
                End With
            Next
            sqlTrans.Commit()
            InsertData = "Check List Saved Successfully."
            ObjDatabase = Nothing
            sqlTrans = Nothing
        Catch Ex1 As Exception
            ' Undoes every row inserted in this call. The exception is kept in ex and rethrown
            ' only after the connection is closed below.
            sqlTrans.Rollback()
            ObjDatabase = Nothing
            sqlTrans = Nothing
            ex = Ex1
        End Try
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        If Not ex Is Nothing Then
            ' The new message is the original text, a newline, the class name, a colon, and the
            ' name of the method where the exception was raised. That method may be inside
            ' SqlClient rather than this class.
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing

    End Function
    ''' <summary>
    ''' Returns every ExpCheckList item (ID, NAME) in table ExpChk. exs_ID holds the item's ID where
    ''' it is saved for the given company, location and account, and DBNull otherwise. For example,
    ''' items 1, 2 and 3 with only 2 saved give exs_ID values of DBNull, 2 and DBNull. The arguments
    ''' come in the order location, account, company, unlike InsertData.
    ''' </summary>
    Public Function OpenChkViewData(ByVal strLOC_ID As String, ByVal strACC_ID As String, ByVal strCOM_ID As String) As DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection = Nothing
        Dim ex As Exception = Nothing
        Dim oDa As New SqlClient.SqlDataAdapter
        Dim ObjDatabase As New DataBaseAccessSystem
        Try
            Dim ds As New DataSet
            Dim strSql As String = ""
            strSql = "select ExpCheckList.ID,ExpCheckList.NAME,ExpAccountsCheckList.ID as exs_ID"
            strSql = strSql & " from ExpCheckList left outer join "
            ' The company, location and account tests sit in the ON clause rather than a WHERE
            ' clause, so unsaved items still appear with a null exs_ID. Moving them to WHERE would
            ' drop every unsaved item.
            strSql = strSql & " ExpAccountsCheckList ON  ExpCheckList.ID=ExpAccountsCheckList.ID "
            strSql = strSql & " and ExpAccountsCheckList.COM_ID=@COM_ID and "
            strSql = strSql & " ExpAccountsCheckList.LOC_ID=@LOC_ID and ExpAccountsCheckList.ACC_ID=@ACC_ID"
            con = ObjDatabase.dbConnection()
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = con
                .Parameters.AddWithValue("@COM_ID", If(strCOM_ID, ""))
                .Parameters.AddWithValue("@LOC_ID", If(strLOC_ID, ""))
                .Parameters.AddWithValue("@ACC_ID", If(strACC_ID, ""))
            End With
            oDa.SelectCommand = cmd
            oDa.Fill(ds, "ExpChk")
            OpenChkViewData = ds
            ' Clearing the local ds does not affect the return value, which still holds the filled
            ' DataSet.
            ds = Nothing
            cmd = Nothing
            ObjDatabase = Nothing
            oDa = Nothing
        Catch Ex1 As Exception
            cmd = Nothing
            ObjDatabase = Nothing
            oDa = Nothing
            ex = Ex1
        End Try
        If con.State = ConnectionState.Open Then con.Close()
        con = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Returns, as a string, the SndAccounts account linked to the customer at the location. With
    ''' several matches, only the first row's value is returned. With no match, ExecuteScalar gives
    ''' Nothing, ToString throws, and the caller gets the wrapped exception. A DBNull value becomes
    ''' an empty string.
    ''' </summary>
    Public Function GetSndAcc_Id(ByVal StrLocationId As String, ByVal StrCustId As String) As String
        Dim Ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Dim objCmd As New SqlClient.SqlCommand
        Try
            Dim strSql As String = ""
            strSql = "select  SndAccounts.acc_id from sndaccounts"
            strSql = strSql & " inner join comcustomerloc on comcustomerloc.snd_acc_id = sndaccounts.ACC_ID "
            strSql = strSql & " where SndAccounts.LOC_ID=@LOC_ID and comcustomerloc.CustomerID =@CustomerID"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objCon
                ' The VB Trim function strips surrounding spaces and returns an empty string for
                ' Nothing.
                .Parameters.AddWithValue("@LOC_ID", Trim(StrLocationId))
                .Parameters.AddWithValue("@CustomerID", Trim(StrCustId))
                GetSndAcc_Id = .ExecuteScalar().ToString()
            End With
            ObjDatabase = Nothing
            objCmd = Nothing
        Catch Ex1 As Exception
            ObjDatabase = Nothing
            objCmd = Nothing
            Ex = Ex1
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        If Not Ex Is Nothing Then
            Throw New System.ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Function
    ''' <summary>
    ''' Lists the customers attached to the location whose linked account belongs to the company,
    ''' has ACC_TYPE 'D' and has an active SndAccountLimit row. The result is sorted by account name
    ''' in table AccsData, with CustomerID cast to a string.
    ''' </summary>
    Public Function OpenInstCustomers(ByVal strLoc As String, ByVal strCom As String) As DataSet
        Dim objCmd As New SqlClient.SqlCommand
        Dim objCon As SqlClient.SqlConnection = Nothing
        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objDa As New SqlClient.SqlDataAdapter
        Try
            Dim ds As New DataSet
            Dim strSql As String = ""
            strSql = " select cast(comCustomerMstr.CustomerID as varchar(36)) as CustomerID, "
            strSql = strSql & " comCustomerMstr.CustomerCode,comCustomerMstr.CustomerName from comCustomerMstr inner join comcustomerloc "
            strSql = strSql & " ON comCustomerMstr.CustomerID=comcustomerloc.CustomerID "
            strSql = strSql & " inner join comLocMstr on comcustomerloc.LocationID =comLocMstr.LocationID  "
            strSql = strSql & " inner join SndAccounts ON "
            ' The account must match both the customer-location's SND_ACC_ID and the location's
            ' SND_LOC_ID. Because every join is inner, a customer missing any link is left out,
            ' and one with several matching limit rows appears once per row.
            strSql = strSql & " SndAccounts.ACC_ID=comcustomerloc.SND_ACC_ID and SndAccounts.LOC_ID =comLocMstr.SND_LOC_ID  and  comcustomerloc.LocationID=@LocationID "
            strSql = strSql & "  inner join SndAccountLimit on SndAccountLimit.acc_id = SndAccounts.acc_id"
            strSql = strSql & " and SndAccountLimit.LOC_ID = SndAccounts.LOC_ID and SndAccountLimit.COM_ID = SndAccounts.COM_ID"
            strSql = strSql & " WHERE  (SndAccounts.ACC_TYPE = 'D') AND "
            strSql = strSql & " SndAccounts.COM_ID=@COM_ID AND (SndAccountLimit.ISACTIVE = 'Y') order by ACC_NAME ASC"
            objCon = ObjDatabase.dbConnection()
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objCon
                .Parameters.AddWithValue("@LocationID", If(strLoc, ""))
                .Parameters.AddWithValue("@COM_ID", If(strCom, ""))
            End With
            objDa.SelectCommand = objCmd
            objDa.Fill(ds, "AccsData")
            OpenInstCustomers = ds
            ds = Nothing
            objCmd = Nothing
            ObjDatabase = Nothing
            objDa = Nothing
        Catch Ex1 As Exception
            objCmd = Nothing
            ObjDatabase = Nothing
            objDa = Nothing
            ex = Ex1
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing

    End Function
    ''' <summary>
    ''' Returns the company's active locations that have a SndHOLocation row, leaving out Loc_Id
    ''' 'HDOF'. They come back in table LocInfo with LocationID as a string.
    ''' </summary>
    Public Function FillLocation(ByVal StrCompId As String) As DataSet
        Dim Ex As Exception = Nothing
        Dim objCmd As New SqlClient.SqlCommand
        Dim ObjDataAdapter As New SqlClient.SqlDataAdapter
        Dim objDb As New DataBaseAccessSystem
        Dim objPurDs As New DataSet
        Dim objCon As SqlClient.SqlConnection = objDb.dbConnection
        Try
            Dim strSql As String
            strSql = " select LocName,cast(comlocmstr.LocationID as varchar(36)) as LocationID,Code,State from "
            strSql = strSql & " comlocmstr inner join  SndHOLocation on SndHOLocation.LOC_ID=comlocmstr.SND_LOC_ID"
            strSql = strSql & " WHERE Loc_Id <> 'HDOF'"
            strSql = strSql & " AND CompanyID = @CompanyID "
            ' Upper makes the flag test case-insensitive, so 'y' counts as well as 'Y'.
            strSql = strSql & " AND Upper(IsActive) = 'Y' "
            strSql = strSql & " ORDER BY LOC_NAME "
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objCon
                .Parameters.AddWithValue("@CompanyID", If(StrCompId, ""))
            End With
            ObjDataAdapter.SelectCommand = objCmd
            ObjDataAdapter.Fill(objPurDs, "LocInfo")
            FillLocation = objPurDs
        Catch Ex1 As Exception
            Ex = Ex1
        End Try
        ' This cleanup runs after the Try on both paths. Clearing objPurDs leaves the DataSet
        ' already assigned as the return value intact.
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        ObjDataAdapter = Nothing
        objCmd = Nothing
        objDb = Nothing
        objPurDs = Nothing
        If Not Ex Is Nothing Then
            Throw New System.ApplicationException(Ex.Message & vbNewLine & TypeName(Me) & ":" & Ex.TargetSite.Name)
        End If
        Ex = Nothing
    End Function
    ''' <summary>
    ''' Runs stored procedure sndGetCustomer with the line-of-business, location and company keys,
    ''' and returns its first result set as table SND_ACC_MAST.
    ''' </summary>
    Public Function GetAccMasters(ByVal strLobId As String, ByVal strLocId As String, ByVal strcomId As String) As DataSet

        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCmd As New SqlClient.SqlCommand
        Dim ObjDadapter As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Try
            ' Each key is declared as Char of size 4, so SqlClient sends at most four characters
            ' of the value.
            objCmd.Parameters.Add("@LOCID", SqlDbType.Char, 4)
            objCmd.Parameters("@LOCID").Direction = ParameterDirection.Input
            objCmd.Parameters.Add("@LOBID", SqlDbType.Char, 4)
            objCmd.Parameters("@LOBID").Direction = ParameterDirection.Input
            objCmd.Parameters.Add("@COMID", SqlDbType.Char, 4)
            objCmd.Parameters("@COMID").Direction = ParameterDirection.Input

            objCmd.Connection = objCon
            objCmd.CommandType = CommandType.StoredProcedure
            objCmd.CommandText = "sndGetCustomer"
            objCmd.Parameters("@LOCID").Value = strLocId
            objCmd.Parameters("@LOBID").Value = strLobId
            objCmd.Parameters("@COMID").Value = strcomId

            ObjDadapter.SelectCommand = objCmd
            ObjDadapter.Fill(ds, "SND_ACC_MAST")
            GetAccMasters = ds
        Catch Ex1 As Exception
            ex = Ex1
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        ObjDadapter = Nothing
        objCmd = Nothing
        ds = Nothing
        ObjDatabase = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
End Class
