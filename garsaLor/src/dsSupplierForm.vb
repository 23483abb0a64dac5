''' <summary>
''' Reads and writes supplier master data in a SQL Server database through ADO.NET, using
''' connections handed out by DataBaseAccessSystem. The read methods each build a command, fill a
''' DataSet or read a scalar, close the connection, and rethrow any failure as an
''' ApplicationException that carries the class name and the failing method name. InsertData and
''' UpdateData write the supplier row and its own chart-of-accounts row inside one transaction. They
''' then hand the same command and transaction to insertupdateDetails, which replaces location links
''' and inserts or updates addresses and registrations. FillDetails produces the "Adr" and "Reg"
''' tables that insertupdateDetails later reads from dsAddrType, and InsertData reuses the new
''' SupplierID as the AccountID of the supplier's faChartOfAccounts row, which is how UpdateData
''' finds that row again.
''' </summary>
Public Class dsSupplierForm

#Region "Function to Get Account Type"
    ''' <summary>
    ''' Returns a new DataSet whose "Supplier" table holds every comSuppMstr column for suppliers
    ''' whose SupplierType equals StrType exactly. When nothing matches, the table is still created
    ''' but has no rows.
    ''' </summary>
    Public Function GetAccounts(ByVal StrType As String) As DataSet
        Dim sqlDataAdapter As SqlClient.SqlDataAdapter
        Dim SqlCmd As New SqlClient.SqlCommand
        sqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim DsAccount As New DataSet
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        Dim objException As Exception = Nothing
        Try
            With SqlCmd
                .CommandType = CommandType.Text
                ' Doubling each single quote keeps a quote in the value inside the SQL literal, so
                ' O'Neil is sent as 'O''Neil'.
                .CommandText = "SELECT * FROM comSuppMstr WHERE SupplierType='" & Replace(StrType, "'", "''") & "'"
                .Connection = sqlConn
            End With
            ' The command is filled only when the access class supplied a connection object. The
            ' adapter opens a closed connection itself for the fill.
            If Not IsNothing(SqlCmd.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmd
                sqlDataAdapter.Fill(DsAccount, "Supplier")
            End If
        Catch ExceptionObj As Exception
            objException = ExceptionObj
        End Try
        ' The return value is assigned before DsAccount is set to Nothing. Clearing the local
        ' variable afterwards only drops this reference and does not affect the DataSet the caller
        ' receives.
        GetAccounts = DsAccount
        SqlCmd = Nothing
        sqlDataAdapter = Nothing
        DsAccount = Nothing
        ' A fill leaves the connection in the state it found it, so this close matters mainly when
        ' dbConnection returned a connection that was already open.
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDataAccess = Nothing
        If Not objException Is Nothing Then
            ' The wrapped message is the original message, a newline, then "dsSupplierForm:" and
            ' the name of the method that raised the exception, which may be a library method
            ' rather than this one. The original exception is not attached as the inner exception.
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
            ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Function

#End Region
#Region " Function to Fill locations,Suppliertype,Addres type in to combo box "
    ''' <summary>
    ''' Fills three caller-supplied DataSets in a fixed order: active locations of the company into
    ''' "Location", PartyType lookups into "dsSupplierType", and lookups of type lktype into
    ''' "AddType". The caller must pass created DataSet objects, because Fill needs a target. If one
    ''' query fails, the tables filled before it remain filled and the rest are skipped before the
    ''' error is rethrown.
    ''' </summary>
    Public Sub FillComboData(ByVal strCompanyID As String, ByVal lktype As String, ByRef dsLocation As DataSet, ByRef dsSupplierType As DataSet, ByRef dsAddrType As DataSet)
        Dim sqlDataAdapter As SqlClient.SqlDataAdapter
        Dim SqlCmd As New SqlClient.SqlCommand
        sqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        Dim objException As Exception = Nothing

        Try
            With SqlCmd
                .CommandType = CommandType.Text
                ' LocationId is cast to varchar(50) so that the combo key arrives as text. Only
                ' rows with IsActive='Y' are included, and they are sorted by location name.
                .CommandText = "SELECT cast(locationid as varchar(50)) as LocationId , locshortname,locname  FROM comLocMstr WHERE COMPANYID='" & Replace(strCompanyID, "'", "''") & "' and IsActive='Y' order by locname"
                .Connection = sqlConn
            End With
            If Not IsNothing(SqlCmd.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmd
                ' The one command and adapter are reused for all three queries; only CommandText
                ' changes between fills.
                sqlDataAdapter.Fill(dsLocation, "Location")
            End If

            With SqlCmd
                .CommandType = CommandType.Text
                ' This query has no user input, so it is the same for every company.
                .CommandText = "select * from comLookUp where lookuptype='PartyType'"
                .Connection = sqlConn
            End With
            If Not IsNothing(SqlCmd.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmd
                sqlDataAdapter.Fill(dsSupplierType, "dsSupplierType")
            End If

            With SqlCmd
                .CommandType = CommandType.Text
                ' The address-type lookup category comes from the caller. Only LookUpData and
                ' DataDesc are returned, sorted by description.
                .CommandText = "select LookUpData,DataDesc from comlookup where lookuptype ='" & Replace(lktype, "'", "''") & "' order by datadesc"
                .Connection = sqlConn
            End With
            If Not IsNothing(SqlCmd.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmd
                sqlDataAdapter.Fill(dsAddrType, "AddType")
            End If

        Catch ExceptionObj As Exception
            objException = ExceptionObj
        End Try
        SqlCmd = Nothing
        sqlDataAdapter = Nothing
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDataAccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
            ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Sub

#End Region
#Region " Function to bring account"
    ''' <summary>
    ''' Adds the control accounts from faChartOfAccounts (isctrlaccount = 1), ordered by
    ''' AccountCode, to the caller's DataSet and returns that same instance. Supplier accounts
    ''' created by InsertData have IsctrlAccount 0, so they never appear in this list.
    ''' </summary>
    Public Function GetAccount(ByVal DsAccount As DataSet) As DataSet
        Dim sqlDataAdapter As SqlClient.SqlDataAdapter
        Dim SqlCmd As New SqlClient.SqlCommand
        sqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        Dim objException As Exception = Nothing
        Try
            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = "SELECT AccountCode,AccountName, cast(AccountID as varchar(50)) as AccountID FROM faChartOfAccounts where isctrlaccount = 1 ORDER BY AccountCode"
                .Connection = sqlConn
            End With
            If Not IsNothing(SqlCmd.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmd
                ' The table is named "Location" even though it holds accounts. Callers must read
                ' it under that name, and a second call on the same DataSet appends rows to the
                ' existing table.
                sqlDataAdapter.Fill(DsAccount, "Location")
            End If
        Catch ExceptionObj As Exception
            objException = ExceptionObj
        End Try
        GetAccount = DsAccount
        SqlCmd = Nothing
        sqlDataAdapter = Nothing
        DsAccount = Nothing
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDataAccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
            ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Function
#End Region
#Region " Functions "
    ''' <summary>
    ''' Runs SearchSupplierProcedure in its "Hdr" mode and returns the result in a new DataSet as
    ''' table "Hdr". The location and filter strings are passed as procedure parameters unchanged.
    ''' </summary>
    Public Function SearchSupplier(ByVal cmbLocation As String, ByVal strFilter As String) As DataSet
        Dim sqlDataAdapter As SqlClient.SqlDataAdapter
        Dim SqlCmd As New SqlClient.SqlCommand
        sqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim objDataAccess As New DataBaseAccessSystem
        Dim DsSupplier As New DataSet
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        Dim objException As Exception = Nothing
        Dim strQuery As String
        Try
            With SqlCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "SearchSupplierProcedure"
                .Connection = sqlConn
                ' @HdrDtl chooses which result the procedure returns. FillDetails calls the same
                ' procedure with "Adr", "Reg" and "Dtl".
                .Parameters.Add(New SqlClient.SqlParameter("@HdrDtl", "Hdr"))
                .Parameters.Add(New SqlClient.SqlParameter("@Filter", strFilter))
                .Parameters.Add(New SqlClient.SqlParameter("@Location", cmbLocation))
            End With
            If Not IsNothing(SqlCmd.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmd
                sqlDataAdapter.Fill(DsSupplier, "Hdr")
            End If
            SearchSupplier = DsSupplier
            SqlCmd = Nothing
            sqlDataAdapter = Nothing
            DsSupplier = Nothing
        Catch ExceptionObj As Exception
            SqlCmd = Nothing
            sqlDataAdapter = Nothing
            DsSupplier = Nothing
            objException = ExceptionObj
        End Try
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDataAccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
            ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds one DataSet with the tables "Adr", "Reg" and "Dtl" from three calls of
    ''' SearchSupplierProcedure that share the location and filter arguments. Only the "Dtl" call is
    ''' narrowed further, to the given company.
    ''' </summary>
    Public Function FillDetails(ByVal Cmblocation As String, ByVal strfilter As String, ByVal gStrComPanyID As String) As DataSet
        Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
        Dim objDataAccess As New DataBaseAccessSystem
        Dim SqlCmd As New SqlClient.SqlCommand
        Dim DsSupplier As New DataSet
        ' Each mode gets its own command because a SqlCommand keeps its Parameters collection.
        ' Reusing one command would add @HdrDtl, @Filter and @Location a second time, and the call
        ' would fail.
        Dim SqlCmdAddr As New SqlClient.SqlCommand
        Dim SqlCmdReg As New SqlClient.SqlCommand
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        Dim objException As Exception = Nothing

        Try
            With SqlCmdAddr
                .CommandType = CommandType.StoredProcedure
                .CommandText = "SearchSupplierProcedure"
                .Connection = sqlConn
                .Parameters.Add(New SqlClient.SqlParameter("@HdrDtl", "Adr"))
                .Parameters.Add(New SqlClient.SqlParameter("@Filter", strfilter))
                .Parameters.Add(New SqlClient.SqlParameter("@Location", Cmblocation))
            End With
            If Not IsNothing(SqlCmdAddr.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmdAddr
                ' The table names "Adr" and "Reg" are the ones insertupdateDetails looks up when
                ' this data comes back as dsAddrType.
                sqlDataAdapter.Fill(DsSupplier, "Adr")
            End If
            With SqlCmdReg
                .CommandType = CommandType.StoredProcedure
                .CommandText = "SearchSupplierProcedure"
                .Connection = sqlConn
                .Parameters.Add(New SqlClient.SqlParameter("@HdrDtl", "Reg"))
                .Parameters.Add(New SqlClient.SqlParameter("@Filter", strfilter))
                .Parameters.Add(New SqlClient.SqlParameter("@Location", Cmblocation))
            End With
            If Not IsNothing(SqlCmdReg.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmdReg
                sqlDataAdapter.Fill(DsSupplier, "Reg")
            End If
            With SqlCmd
                strfilter = strfilter
                .CommandType = CommandType.StoredProcedure
                .CommandText = "SearchSupplierProcedure"
                .Connection = sqlConn
                .Parameters.Add(New SqlClient.SqlParameter("@HdrDtl", "Dtl"))
                ' The appended text is a SQL predicate, so the filter is expected to be one as
                ' well. For example, a filter of SupplierID='X' with company C1 becomes
                ' SupplierID='X' and comlocmstr.CompanyID = 'C1'. The change happens after the
                ' "Adr" and "Reg" calls, so those two calls get the unnarrowed filter.
                strfilter = strfilter & " and comlocmstr.CompanyID = '" & Replace(gStrComPanyID, "'", "''") & "'"
                .Parameters.Add(New SqlClient.SqlParameter("@Filter", strfilter))
                .Parameters.Add(New SqlClient.SqlParameter("@Location", Cmblocation))
            End With
            If Not IsNothing(SqlCmd.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmd
                ' The adapter is shared, so each fill simply uses whichever command was assigned
                ' just before it.
                sqlDataAdapter.Fill(DsSupplier, "Dtl")
            End If

            FillDetails = DsSupplier
            SqlCmd = Nothing
            SqlCmdAddr = Nothing
            SqlCmdReg = Nothing
            sqlDataAdapter = Nothing
            DsSupplier = Nothing
        Catch ExceptionObj As Exception
            SqlCmd = Nothing
            SqlCmdAddr = Nothing
            SqlCmdReg = Nothing
            sqlDataAdapter = Nothing
            DsSupplier = Nothing
            objException = ExceptionObj
        End Try
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDataAccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
            ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Function
    ''' <summary>
    ''' Creates a supplier from row 0 of the first table in DsDetail and returns the supplier code
    ''' that was stored. The supplier row, its faChartOfAccounts row and all detail rows are written
    ''' in one ReadCommitted transaction. If any step fails, everything is rolled back and the error
    ''' is rethrown wrapped.
    ''' </summary>
    Public Function InsertData(ByVal DsDetail As DataSet, ByVal dsAddrType As DataSet, ByVal flxLocation As DataSet, ByVal StrcomId As String, ByVal strAccname As String) As String
        Dim SqlCmd As New SqlClient.SqlCommand
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        ' BeginTransaction needs an open connection, so this call depends on dbConnection
        ' returning one already opened.
        Dim ObjSqlTrans As SqlClient.SqlTransaction = sqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objException As Exception = Nothing

        Try
            InsertData = ""
            Dim objLocationDtl As dsMiscelleanous = New dsMiscelleanous
            ' One new ID is drawn inside the transaction and used both as SupplierID and as the
            ' AccountID of the supplier's own account row. UpdateData later relies on this to
            ' locate that account row.
            Dim strNewID As String = objLocationDtl.GetNewID(sqlConn, ObjSqlTrans)
            Dim strSuppCode As String
            Dim strInsert As String
            ' The command is tied to the connection and transaction before getSupplierCode runs.
            ' Any command executed on a connection with a pending transaction must carry that
            ' transaction.
            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strInsert
                .Connection = sqlConn
                .Transaction = ObjSqlTrans
            End With

            ' The placeholder code "NEW" asks for a generated code; any other value is trimmed and
            ' stored as entered.
            If Trim(DsDetail.Tables(0).Rows(0).Item("SupplierCode")) = "NEW" Then
                strSuppCode = getSupplierCode(SqlCmd, DsDetail.Tables(0).Rows(0).Item("SupplierName"))
            Else
                strSuppCode = Trim(DsDetail.Tables(0).Rows(0).Item("SupplierCode"))
            End If

            With DsDetail.Tables(0).Rows(0)

                ' The statement is built only after the code is known, because the code is part of
                ' the VALUES list.
                strInsert = "INSERT INTO comSuppMstr"
                strInsert = strInsert & " (SupplierID,SupplierCode, SupplierName, SupplierShortName, SupplierType, "
                strInsert = strInsert & " Approved, LocImp,AccountCode,CompanyID, AccountID)"
                strInsert = strInsert & " VALUES('" & strNewID & "'"
                strInsert = strInsert & ", '" & strSuppCode.Replace("'", "''") & "'"
                strInsert = strInsert & ", '" & .Item("SupplierName").ToString.Replace("'", "''") & "'"
                strInsert = strInsert & ", '" & .Item("SupplierShortName").ToString.Replace("'", "''") & "'"
                strInsert = strInsert & ", '" & .Item("SupplierType").ToString.Replace("'", "''") & "'"
                ' Any Approved value other than "Y", including an empty one, is stored as 'N'.
                If .Item("Approved") = "Y" Then
                    strInsert = strInsert & ", 'Y' "
                Else
                    strInsert = strInsert & ", 'N'"
                End If
                ' LocImp is reduced to two values: "I" stays 'I' and everything else becomes 'L'.
                If .Item("LocImp") = "I" Then
                    strInsert = strInsert & ", 'I'"
                Else
                    strInsert = strInsert & ", 'L'"
                End If
                strInsert = strInsert & ", '" & .Item("AccountCode").ToString.Replace("'", "''") & "'"
                strInsert = strInsert & ",'" & Replace(StrcomId, "'", "''") & "'"
                strInsert = strInsert & ", '" & .Item("AccountID").ToString.Replace("'", "''") & "')"
            End With

            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strInsert
                .Connection = sqlConn
                .Transaction = ObjSqlTrans
                .ExecuteNonQuery()
            End With

            strInsert = ""
            ' Each supplier also gets its own account with the same ID, using the supplier code as
            ' AccountCode and the supplier name as AccountName.
            strInsert &= " INSERT INTO faChartOfAccounts"
            strInsert &= " (AccountID,AccountCode,AccountName, Type, AccountType, IsctrlAccount)"
            strInsert &= " VALUES('" & strNewID & "', "
            strInsert &= " '" & strSuppCode.Replace("'", "''") & "'"
            strInsert &= ",'" & DsDetail.Tables(0).Rows(0).Item("SupplierName").ToString.Replace("'", "''") & "'"
            ' The constants 'S' and 'SUPP' mark this as a supplier account. IsctrlAccount 0 keeps
            ' it out of the control-account list that GetAccount reads.
            strInsert &= ", 'S', 'SUPP', 0)"
            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = strInsert
                .Connection = sqlConn
                .Transaction = ObjSqlTrans
                .ExecuteNonQuery()
            End With

            ' The details are written on the same command, connection and transaction, so a
            ' failure in them also rolls back the two inserts above.
            insertupdateDetails(strNewID, strSuppCode, SqlCmd, flxLocation, dsAddrType, sqlConn, ObjSqlTrans)

            ' The commit runs only after all three stages have succeeded.
            ObjSqlTrans.Commit()
            InsertData = strSuppCode
            objLocationDtl = Nothing
            ObjSqlTrans = Nothing
        Catch ex As Exception
            ' The rollback undoes the supplier row, the account row and any detail rows written
            ' before the failure.
            ObjSqlTrans.Rollback()
            InsertData = ex.Message
            ObjSqlTrans = Nothing
            objException = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDataAccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns True when no other supplier of the company has the same code or the same name. This
    ''' is a single check, so a clash on either field alone makes the result False.
    ''' </summary>
    Public Function IsUniqueCode(ByVal StrSuppcode As String, ByVal StrSuppName As String, ByVal StrSupplierID As String, ByVal strCompanyID As String) As Boolean
        Dim SqlCmd As New SqlClient.SqlCommand
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        Dim objException As Exception = Nothing
        Dim strSQLQuery As String
        Dim DsSupp As New DataSet
        Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
        Try
            With SqlCmd
                .CommandType = CommandType.Text
                strSQLQuery = "Select SupplierCode,SupplierName From ComSuppmstr where "
                strSQLQuery = strSQLQuery & " comPanyID ='" & Replace(strCompanyID, "'", "''") & "'"
                ' An empty StrSupplierID means a new supplier, so every row of the company is
                ' compared. When editing, the supplier's own row is excluded so that keeping its
                ' current code or name is allowed. For example, editing ID X that already has code
                ' A00001 returns True unless another supplier uses A00001 or the same name.
                If Not StrSupplierID = "" Then
                    strSQLQuery = strSQLQuery & " and SupplierID <>'" & Replace(StrSupplierID, "'", "''") & "'"
                End If
                ' Both fields are compared with plain equality, so how case and trailing spaces
                ' are treated depends on the column collation.
                strSQLQuery = strSQLQuery & " and (SupplierCode = '" & Replace(StrSuppcode, "'", "''") & "' Or SupplierName = '" & Replace(StrSuppName, "'", "''") & "')"
                .CommandText = strSQLQuery
                .Connection = sqlConn
            End With
            If Not IsNothing(SqlCmd.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmd
                sqlDataAdapter.Fill(DsSupp, "Supplier")
            End If
            ' Any returned row means a clash.
            IsUniqueCode = DsSupp.Tables(0).Rows.Count = 0
        Catch ExceptionObj As Exception
            objException = ExceptionObj
        End Try

        SqlCmd = Nothing
        sqlDataAdapter = Nothing
        DsSupp = Nothing
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDataAccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
            ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns RegId and RegName from RegType for one registration type, in the table
    ''' "Registration" of a new DataSet.
    ''' </summary>
    Public Function FillReg(ByVal StrType As String) As DataSet
        Dim SqlCmd As New SqlClient.SqlCommand
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        Dim objException As Exception = Nothing
        Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
        Dim DsReg As New DataSet
        Try
            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = "select RegId, RegName from RegType where regtype='" & Replace(StrType, "'", "''") & "'"
                .Connection = sqlConn
            End With
            If Not IsNothing(SqlCmd.Connection) Then
                sqlDataAdapter.SelectCommand = SqlCmd
                sqlDataAdapter.Fill(DsReg, "Registration")
            End If
        Catch ExceptionObj As Exception
            objException = ExceptionObj
        End Try

        FillReg = DsReg
        SqlCmd = Nothing
        sqlDataAdapter = Nothing
        DsReg = Nothing
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDataAccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
                                           ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Updates the supplier in row 0 of the first table in DsDetail and its own account row, then
    ''' rebuilds its details, all in one ReadCommitted transaction. It returns an empty string on
    ''' success; any failure is rolled back and rethrown wrapped.
    ''' </summary>
    Public Function UpdateData(ByVal DsDetail As DataSet, ByVal dsAddrType As DataSet, ByVal flxLocation As DataSet, ByVal strAccname As String) As String
        Dim SqlCmd As New SqlClient.SqlCommand
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        Dim ObjSqlTrans As SqlClient.SqlTransaction = sqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objException As Exception = Nothing

        Try
            Dim strSuppCode As String
            Dim strSuppID As String
            With DsDetail.Tables(0).Rows(0)
                ' SupplierCode is read only to update the account row and the detail rows. The SET
                ' list below does not change SupplierCode, AccountCode or CompanyID in
                ' comSuppMstr.
                strSuppCode = .Item("SupplierCode")
                strSuppID = .Item("SupplierID")
                Dim strUpdate As String

                ' Approved and LocImp are normalized to two values each, as in InsertData.
                strUpdate = "UPDATE comSuppMstr SET "
                strUpdate = strUpdate & " SupplierName ='" & .Item("SupplierName").ToString.Replace("'", "''") & "'"
                strUpdate = strUpdate & ",SupplierShortName = '" & .Item("SupplierShortName").ToString.Replace("'", "''") & "'"
                strUpdate = strUpdate & ",AccountID = '" & .Item("AccountID").ToString.Replace("'", "''") & "', SupplierType ='" & .Item("SupplierType").ToString.Replace("'", "''") & "'"
                If .Item("Approved") = "Y" Then
                    strUpdate = strUpdate & ", Approved='Y' "
                Else
                    strUpdate = strUpdate & ", Approved='N'"
                End If
                If .Item("LocImp") = "I" Then
                    strUpdate = strUpdate & ", LocImp ='I'"
                Else
                    strUpdate = strUpdate & ", LocImp='L'"
                End If
                strUpdate = strUpdate & "  where SupplierID='" & strSuppID.Replace("'", "''") & "'"
                With SqlCmd
                    .CommandType = CommandType.Text
                    .CommandText = strUpdate
                    .Connection = sqlConn
                    .Transaction = ObjSqlTrans
                    .ExecuteNonQuery()
                End With
                ' The account row is found by AccountId = SupplierID, which matches the way
                ' InsertData created it with the same ID.
                strUpdate = "update faChartOFAccounts set AccountCode= '" & strSuppCode.Replace("'", "''") & "' , AccountName ='" & .Item("SupplierName").ToString.Replace("'", "''") & "' where AccountId = '" & strSuppID.Replace("'", "''") & "'"
                With SqlCmd
                    .CommandType = CommandType.Text
                    .CommandText = strUpdate
                    .Connection = sqlConn
                    .Transaction = ObjSqlTrans
                    .ExecuteNonQuery()
                End With
            End With
            ' Detail rows follow the same replace-and-upsert path as on insert, keyed by the
            ' existing SupplierID.
            insertupdateDetails(strSuppID, strSuppCode, SqlCmd, flxLocation, dsAddrType, sqlConn, ObjSqlTrans)
            ObjSqlTrans.Commit()
            UpdateData = ""
            ObjSqlTrans = Nothing
        Catch ex As Exception
            ObjSqlTrans.Rollback()
            UpdateData = ex.Message
            ObjSqlTrans = Nothing
            objException = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        objDataAccess = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Function
#End Region

    ''' <summary>
    ''' Runs inside the caller's transaction and neither commits nor rolls back. Errors are wrapped
    ''' and rethrown so that the caller rolls back. It fully replaces location links and
    ''' registrations, and for addresses it updates the existing row of each type or inserts a new
    ''' one. Addresses whose type is missing from the "Adr" table are left in place.
    ''' </summary>
    Private Sub insertupdateDetails(ByVal strSupplierId As String, ByVal strSupplierCode As String, ByVal sqlcmd As SqlClient.SqlCommand, ByVal flxLocation As DataSet, ByVal dsAddrType As DataSet, ByVal ObjConn As SqlClient.SqlConnection, ByVal SqlTrans As SqlClient.SqlTransaction)
        Dim strInsert As String

        Dim objException As Exception = Nothing
        Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
        Dim objAccessMst As dsMiscelleanous = New dsMiscelleanous
        Try
            Dim strAddID As String

            strInsert = ""
            ' All location links of the supplier are removed first, so after the loop the table
            ' holds exactly the rows of flxLocation. An empty flxLocation leaves the supplier with
            ' no locations.
            strInsert = "Delete comSuppLocDtl  where SupplierID='" & Replace(strSupplierId, "'", "''") & "'"
            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strInsert
                .ExecuteNonQuery()
            End With

            Dim r As Integer
            ' Each row of the first table in flxLocation must provide LocShortName and LocationID.
            For r = 0 To flxLocation.Tables(0).Rows.Count - 1
                With flxLocation.Tables(0).Rows(r)
                    strInsert = "INSERT INTO comSuppLocDtl"
                    strInsert = strInsert & " (SupplierCode, LocShortName,SupplierID,LocationID)"
                    strInsert = strInsert & " VALUES("
                    strInsert = strInsert & " '" & strSupplierCode.Replace("'", "''") & "'"
                    strInsert = strInsert & ", '" & .Item("LocShortName").ToString.Replace("'", "''") & "'"
                    strInsert = strInsert & ", '" & Replace(strSupplierId, "'", "''") & "'"
                    strInsert = strInsert & ", '" & .Item("LocationID").ToString.Replace("'", "''") & "'"
                    strInsert = strInsert & ")"
                End With
                With sqlcmd
                    .CommandType = CommandType.Text
                    .CommandText = strInsert
                    .ExecuteNonQuery()
                End With
            Next

            ' This removes every registration attached to any address of this party. The loop
            ' below reinserts registrations from the "Reg" table, so registrations are replaced
            ' rather than merged.
            strInsert = "Delete from  comregistration FROM comRegistration INNER JOIN comAddress ON comRegistration.AddressID = comAddress.AddressID "
            strInsert = strInsert & " AND (PartyID ='" & Replace(strSupplierId, "'", "''") & "')"
            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strInsert
                .ExecuteNonQuery()
            End With

            ' Existing addresses are loaded into a "COMADDRESS" table inside the caller's
            ' dsAddrType. If that table already exists, Fill adds to it rather than replacing it.
            strInsert = " Select addressid,AddrType from  COMADDRESS where PartyID = '" & Replace(strSupplierId, "'", "''") & "' "
            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strInsert
                sqlDataAdapter.SelectCommand = sqlcmd
                sqlDataAdapter.Fill(dsAddrType, "COMADDRESS")
            End With
            ' With no "Adr" table, only locations and the registration delete take effect, and no
            ' addresses or registrations are written.
            If Not dsAddrType.Tables("Adr") Is Nothing Then
                Dim i As Integer
                For i = 0 To dsAddrType.Tables("Adr").Rows.Count - 1
                    ' The row filter finds the stored address of the same type. For example, with
                    ' "Adr" types X and Y where only X is already stored, X is updated and Y is
                    ' inserted with a new ID.
                    dsAddrType.Tables("COMADDRESS").DefaultView.RowFilter = "AddrType='" & dsAddrType.Tables("Adr").Rows(i).Item("AddrType") & "'"
                    If dsAddrType.Tables("COMADDRESS").DefaultView.Count = 0 Then
                        ' The new address ID is drawn inside the caller's transaction, like the
                        ' supplier ID, and is needed below to attach registrations.
                        strAddID = objAccessMst.GetNewID(ObjConn, SqlTrans)

                        strInsert = "INSERT INTO COMADDRESS "
                        strInsert = strInsert & " (Addressid,PartyType,PartyCode,AddrType,ContactPerson,Address1,Address2,"
                        strInsert = strInsert & " Address3,City,State,Country,Phone,Fax,Email,PIN,PartyID, Mobile, website)"
                        strInsert = strInsert & " VALUES("
                        strInsert = strInsert & "'" & strAddID & "'"
                        strInsert = strInsert & ", 'S' "
                        strInsert = strInsert & ", '" & strSupplierCode.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("AddrType").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("ContactPerson").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("Address1").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("Address2").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("Address3").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("City").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("State").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("Country").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("Phone").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("Fax").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("Email").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("PIN").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & Replace(strSupplierId, "'", "''") & "' "
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("Mobile").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & ", '" & dsAddrType.Tables("Adr").Rows(i).Item("Website").ToString.Replace("'", "''") & "')"
                    Else
                        ' The existing AddressID is kept, so registrations reinserted below point
                        ' at the address that was updated.
                        strAddID = dsAddrType.Tables("COMADDRESS").DefaultView.Item(0).Item("AddressID").ToString
                        strInsert = " UPDATE TOP (200) comAddress"
                        strInsert = strInsert & " SET ContactPerson ='" & dsAddrType.Tables("Adr").Rows(i).Item("ContactPerson").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " Address1 ='" & dsAddrType.Tables("Adr").Rows(i).Item("Address1").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " Address2 ='" & dsAddrType.Tables("Adr").Rows(i).Item("Address2").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " Address3 ='" & dsAddrType.Tables("Adr").Rows(i).Item("Address3").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " City ='" & dsAddrType.Tables("Adr").Rows(i).Item("City").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " State ='" & dsAddrType.Tables("Adr").Rows(i).Item("State").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " Country ='" & dsAddrType.Tables("Adr").Rows(i).Item("Country").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " Phone ='" & dsAddrType.Tables("Adr").Rows(i).Item("Phone").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " Fax ='" & dsAddrType.Tables("Adr").Rows(i).Item("Fax").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " Email ='" & dsAddrType.Tables("Adr").Rows(i).Item("Email").ToString.Replace("'", "''") & "', "
                        strInsert = strInsert & " PIN ='" & dsAddrType.Tables("Adr").Rows(i).Item("PIN").ToString.Replace("'", "''") & "',"
                        strInsert = strInsert & " Mobile ='" & dsAddrType.Tables("Adr").Rows(i).Item("Mobile").ToString.Replace("'", "''") & "',"
                        strInsert = strInsert & " Website ='" & dsAddrType.Tables("Adr").Rows(i).Item("website").ToString.Replace("'", "''") & "'"
                        strInsert = strInsert & " WHERE (PartyID = '" & Replace(strSupplierId, "'", "''") & "')"
                        strInsert = strInsert & " and AddrType ='" & dsAddrType.Tables("Adr").Rows(i).Item("AddrType").ToString.Replace("'", "''") & "'"
                    End If

                    With sqlcmd
                        .CommandType = CommandType.Text
                        .CommandText = strInsert
                        .Connection = ObjConn
                        .Transaction = SqlTrans
                        .ExecuteNonQuery()
                    End With
                    ' Registrations are written only when a "Reg" table with rows exists. They are
                    ' filtered to the current address type and attached to strAddID, whether that
                    ' address was just inserted or updated.
                    If Not dsAddrType.Tables("Reg") Is Nothing Then
                        If dsAddrType.Tables("Reg").Rows.Count > 0 Then
                            dsAddrType.Tables("Reg").DefaultView.RowFilter = "AddrType='" & dsAddrType.Tables("Adr").Rows(i).Item("AddrType") & "'"
                            Dim j As Integer
                            For j = 0 To dsAddrType.Tables("Reg").DefaultView.Count - 1
                                With dsAddrType.Tables("Reg").DefaultView.Item(j)
                                    strInsert = "INSERT INTO comRegistration "
                                    strInsert = strInsert & " (AddressID,RegId,RegValue)"
                                    strInsert = strInsert & " VALUES("
                                    strInsert = strInsert & "'" & strAddID & "'"
                                    strInsert = strInsert & ",'" & .Item("RegId").ToString.Replace("'", "''") & "'"
                                    strInsert = strInsert & ",'" & .Item("RegValue").ToString.Replace("'", "''") & "')"
                                End With
                                With sqlcmd
                                    .CommandType = CommandType.Text
                                    .CommandText = strInsert
                                    .ExecuteNonQuery()
                                End With
                            Next
                        End If
                    End If
                Next
            End If


        Catch ex As Exception
            ' Exceptions are kept here and rethrown after the try block, so the caller's Catch
            ' handles the rollback.
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
                                           ":" & objException.TargetSite.Name)
            objException = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Generates the next supplier code as a prefix followed by a five-digit number. The prefix is
    ''' either the first N characters of the name in upper case, where N is the comParameter
    ''' SupplierCodeChar value, or "A" when N is 0. The caller must supply a command with a
    ''' connection and, when one is pending, its transaction, because this method only changes
    ''' CommandText and executes.
    ''' </summary>
    Public Function getSupplierCode(ByVal SqlCmd As SqlClient.SqlCommand, ByVal strSupplierName As String) As String
        Dim strSQLQueryselect As String = ""
        Dim objException As Exception = Nothing
        Dim strActMaxCode As String = ""
        Dim strMaxCode As String = ""
        Dim strCode As String = "A"
        Dim strBaseCode As String = "00001"
        Dim strDig As String
        Try
            ' The value is read as text and converted to a number below; a non-numeric value makes
            ' the conversion throw.
            strSQLQueryselect = "select paramvalue from comParameter where ParamName ='SupplierCodeChar'" & vbTab
            SqlCmd.CommandText = strSQLQueryselect
            strDig = CStr(SqlCmd.ExecuteScalar)
            ' Math.Min keeps Substring in range for short names. With N = 3, the name "Al" gives
            ' the prefix "AL".
            If Not CDbl(strDig) = 0 Then
                strCode = strSupplierName.Substring(0, Math.Min(CInt(strDig), strSupplierName.Length)).ToUpper
            End If

            ' Only codes that start with the prefix and have the length of prefix plus "00001" are
            ' considered. With prefix NOR, only eight-character codes beginning NOR count, and '0'
            ' is returned when there are none.
            strSQLQueryselect = " select isnull(max(suppliercode),'0') from comsuppmstr where "
            strSQLQueryselect = strSQLQueryselect & " suppliercode like '" & strCode.Replace("'", "''") & "%' "
            strSQLQueryselect = strSQLQueryselect & " AND len(suppliercode ) = len('" & strCode.Replace("'", "''") & strBaseCode & "')"
            SqlCmd.CommandText = strSQLQueryselect
            strActMaxCode = CStr(SqlCmd.ExecuteScalar)
            ' When there is no existing code, numbering starts at 00001, so the first NOR code is
            ' NOR00001.
            If strActMaxCode = "0" Then
                strMaxCode = strCode & strBaseCode
            Else
                ' The prefix is removed and the rest is parsed and incremented. For example,
                ' NOR00041 becomes "00041", then 41, then 42.
                strMaxCode = CInt(strActMaxCode.ToUpper.Replace(strCode.ToUpper, "")) + 1
                ' The number is left-padded from strBaseCode to five digits, so 42 becomes
                ' NOR00042. Once the number needs six digits, the Substring length becomes
                ' negative and the call throws.
                strMaxCode = strCode & strBaseCode.Substring(0, strBaseCode.Length - strMaxCode.Length) & strMaxCode
            End If
            getSupplierCode = strMaxCode.ToUpper
        Catch ex As Exception
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
                                           ":" & objException.TargetSite.Name)
            objException = Nothing
        End If

    End Function
    ''' <summary>
    ''' Returns the comParameter value named IsSupplierAuto as a string. When no such row exists,
    ''' ExecuteScalar yields Nothing and that is what is returned.
    ''' </summary>
    Public Function getParam() As String

        Dim strSQLQuery As String = ""
        Dim objException As Exception = Nothing
        Dim objDataAccess As New DataBaseAccessSystem
        Dim sqlConn As SqlClient.SqlConnection = objDataAccess.dbConnection
        Dim strinsertsql As String = ""
        Dim ObjSqlTrans As SqlClient.SqlTransaction
        ObjSqlTrans = sqlConn.BeginTransaction()

        Dim maxval As String = ""
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            strSQLQuery = ""
            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Transaction = ObjSqlTrans
            End With

            ' The query runs on a command bound to a transaction opened just before, so it also
            ' depends on dbConnection returning an open connection.
            strSQLQuery = " select paramvalue from comparameter where paramname = 'IsSupplierAuto' "
            sqlCmd.CommandText = strSQLQuery
            maxval = sqlCmd.ExecuteScalar()
            getParam = maxval

        Catch ex As Exception
            ' On failure the transaction is rolled back and the error is rethrown wrapped, so the
            ' caller gets an exception rather than a value.
            ObjSqlTrans.Rollback()
            getParam = "Error"
            objException = ex
        End Try
        If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
        sqlConn = Nothing
        ObjSqlTrans = Nothing
        objDataAccess = Nothing
        sqlCmd = Nothing

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & _
            ":" & objException.TargetSite.Name)
            objException = Nothing
        End If

    End Function


End Class
