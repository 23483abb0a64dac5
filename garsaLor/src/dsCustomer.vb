' Loads lookup and detail data for customer screens into untyped DataSets, one query per named
' table. Every function follows the same shape: it takes a connection from a new
' DataBaseAccessSystem, reuses one SqlCommand for each query by swapping its text and parameters,
' points one SqlDataAdapter at it and fills a named table, then closes the connection. A failure
' is caught, cleanup runs first, and the error is rethrown as an ApplicationException carrying the
' original message plus the class and failing member names. Callers find their data by the table
' names passed to Fill, so those names must stay in step with the code that reads them.
Imports System.Data.SqlClient
Partial Public Class dsCustomer
    ''' <summary>
    ''' Builds the combo-box sources: four tables read from the database (CustType, Country, State,
    ''' CustSubType) and two fixed tables built in memory (TaxBase, PaymentMode).
    ''' </summary>
    Public Function FillCombo(ByVal StrCom_Id As String, ByVal StrLob_Id As String) As DataSet
        Dim Dbcommand As New SqlClient.SqlCommand
        Dim ExcepErr As Exception = Nothing
        Dim DsCustomer As DataSet
        Dim DbConnection As SqlClient.SqlConnection
        Dim DB As New DataBaseAccessSystem
        DbConnection = DB.dbConnection
        Dim dscustomers As DataSet = New DataSet
        Dim DaCustomers As New SqlDataAdapter
        Try
            ' DISTINCT collapses repeated attribute rows, so each ATTB_NAME, CUST_TYPE and KEY_ID
            ' combination appears once, ordered by customer type.
            Dim StrQry As String = "SELECT distinct ATTB_NAME,CUST_TYPE,KEY_ID FROM SndIBISNamingAttributes WHERE COM_ID = @COM_ID ORDER BY CUST_TYPE"
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                ' The command object is shared by every query below, so parameters are cleared
                ' each time; otherwise a later Fill would carry values meant for an earlier query.
                .Parameters.Clear()
                ' If(x, "") sends an empty string instead of Nothing, so a missing company id
                ' simply matches no rows rather than leaving the parameter without a value.
                .Parameters.AddWithValue("@COM_ID", If(StrCom_Id, ""))
            End With
            DaCustomers.SelectCommand = Dbcommand
            ' Fill opens the connection when it finds it closed and closes it again afterwards,
            ' and creates the table under the name given here.
            DaCustomers.Fill(dscustomers, "CustType")

            StrQry = "SELECT * FROM ComCountryMstr ORDER BY COUNTRY_NAME"
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
            End With
            DaCustomers.SelectCommand = Dbcommand
            DaCustomers.Fill(dscustomers, "Country")

            StrQry = "SELECT * FROM SndHoState ORDER BY STATE_NAME"
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
            End With
            DaCustomers.SelectCommand = Dbcommand
            DaCustomers.Fill(dscustomers, "State")


            StrQry = "SELECT * FROM SndIBISCustomerSubType"
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
            End With
            DaCustomers.SelectCommand = Dbcommand
            DaCustomers.Fill(dscustomers, "CustSubType")

            Dim dtTax As DataTable
            Dim drTax As DataRow

            ' The tax basis table is built by hand with string ID and NAME columns, so it binds
            ' the same way as the database tables: L is Local, O is Outside, W is Within-State.
            dtTax = New DataTable
            dtTax.TableName = "TaxBase"
            dtTax.Columns.Add("ID", Type.GetType("System.String"))
            dtTax.Columns.Add("NAME", Type.GetType("System.String"))

            drTax = dtTax.NewRow
            drTax("ID") = "L"
            drTax("NAME") = "Local"
            dtTax.Rows.Add(drTax)

            drTax = dtTax.NewRow
            drTax("ID") = "O"
            drTax("NAME") = "Outside"
            dtTax.Rows.Add(drTax)

            drTax = dtTax.NewRow
            drTax("ID") = "W"
            drTax("NAME") = "Within-State"
            dtTax.Rows.Add(drTax)

            dscustomers.Tables.Add(dtTax)

            Dim dtPayment As DataTable
            Dim drPayment As DataRow

            ' Payment modes are likewise fixed in code: C is Cheque and D is D.D.
            dtPayment = New DataTable
            dtPayment.TableName = "PaymentMode"
            dtPayment.Columns.Add("ID", Type.GetType("System.String"))
            dtPayment.Columns.Add("NAME", Type.GetType("System.String"))

            drPayment = dtPayment.NewRow
            drPayment("ID") = "C"
            drPayment("NAME") = "Cheque"
            dtPayment.Rows.Add(drPayment)

            drPayment = dtPayment.NewRow
            drPayment("ID") = "D"
            drPayment("NAME") = "D.D"
            dtPayment.Rows.Add(drPayment)

            dscustomers.Tables.Add(dtPayment)

            ' DsCustomer is assigned only once every table has loaded; on any failure the rethrow
            ' below runs before Return, so a half-filled DataSet is never returned.
            DsCustomer = dscustomers
        Catch sqlerror As Exception
            ExcepErr = sqlerror
        End Try
        If DbConnection.State = ConnectionState.Open Then
            DbConnection.Close()
        End If
        DbConnection = Nothing
        DaCustomers = Nothing

        Dbcommand = Nothing
        DB = Nothing

        If Not (ExcepErr Is Nothing) Then
            ' The message joins the original text, a line break, the class name from TypeName(Me)
            ' and TargetSite.Name, which names the member where the exception was raised; that
            ' member may sit inside the data provider rather than this class.
            Throw New System.ApplicationException(ExcepErr.Message & vbCrLf & Microsoft.VisualBasic.TypeName(Me) & ":" & ExcepErr.TargetSite.Name)
        End If
        ExcepErr = Nothing
        Return DsCustomer
    End Function

    ''' <summary>
    ''' Fills Transporter, BankBook and Location for one company and location.
    ''' </summary>
    Public Function FillLocationDetails(ByVal StrCom_Id As String, ByVal StrLoc_Id As String, ByVal StrLob_Id As String) As DataSet
        Dim Dbcommand As New SqlClient.SqlCommand
        Dim ExcepErr As Exception = Nothing
        Dim DsCustomer As DataSet
        Dim DbConnection As SqlClient.SqlConnection
        Dim DB As New DataBaseAccessSystem
        DbConnection = DB.dbConnection
        Dim dscustomers As DataSet = New DataSet
        Dim DaCustomers As New SqlDataAdapter
        Try
            Dim StrQry As String = ""

            'TRANSPORTER
            StrQry = "SELECT * FROM SndTransporter "
            ' Transporters are filtered by location only, not by company.
            StrQry = StrQry & " WHERE LOC_ID = @LOC_ID "
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@LOC_ID", If(StrLoc_Id, ""))
            End With
            DaCustomers.SelectCommand = Dbcommand
            DaCustomers.Fill(dscustomers, "Transporter")

            'BANKBOOK
            StrQry = "SELECT *,BANKNAME +'-'+ISNULL(BANKACCOUNT,'') as BANKBOOK FROM [SndCASHBANK] WHERE CashbANK ='B' AND "
            ' Only bank entries (CashbANK = 'B') are returned, with a BANKBOOK column of bank
            ' name, a hyphen and account; ISNULL keeps the label as "name-" when the account is
            ' null, since concatenating NULL would otherwise blank it.
            StrQry = StrQry & " Loc_ID = @LOC_ID AND COM_ID=@COM_ID"
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@LOC_ID", If(StrLoc_Id, ""))
                .Parameters.AddWithValue("@COM_ID", If(StrCom_Id, ""))
            End With
            DaCustomers.SelectCommand = Dbcommand
            DaCustomers.Fill(dscustomers, "BankBook")

            'OUTLET
            StrQry = "SELECT cast('0' as bit) as [Active], LOC_ID,LOC_NAME,LOC_TYPE_ID,LOC_STATE FROM SndHoLocation"
            ' The constant false bit column Active gives every row an unticked flag the caller can
            ' set; the head office HDOF row is always left out.
            StrQry = StrQry & " WHERE COM_ID = @COM_ID And Loc_id <> 'HDOF' "
            ' A head office caller (StrLoc_Id = "HDOF") gets every other location in the company;
            ' any other caller gets only its own row. For example "BR01" adds "and loc_id =
            ' @LOC_ID" and returns at most that one outlet. Nothing also compares unequal to
            ' "HDOF" here, so it filters on an empty id.
            If StrLoc_Id <> "HDOF" Then
                StrQry = StrQry & " and loc_id =@LOC_ID"
            End If
            StrQry = StrQry & " ORDER BY LOC_NAME"
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@COM_ID", If(StrCom_Id, ""))
                .Parameters.AddWithValue("@LOC_ID", If(StrLoc_Id, ""))
            End With
            DaCustomers.SelectCommand = Dbcommand
            DaCustomers.Fill(dscustomers, "Location")

            DsCustomer = dscustomers
        Catch sqlerror As Exception
            ExcepErr = sqlerror
        End Try

        If DbConnection.State = ConnectionState.Open Then
            DbConnection.Close()
        End If

        DbConnection = Nothing
        DaCustomers = Nothing
        Dbcommand = Nothing
        DB = Nothing
        If Not (ExcepErr Is Nothing) Then
            Throw New System.ApplicationException(ExcepErr.Message & vbCrLf & Microsoft.VisualBasic.TypeName(Me) & ":" & ExcepErr.TargetSite.Name)
        End If
        ExcepErr = Nothing
        Return DsCustomer
    End Function

    ''' <summary>
    ''' Fills Territory and Team; the territory query depends on a value read first, so the two
    ''' steps must stay in this order.
    ''' </summary>
    Public Function FillTeamDetails(ByVal StrCom_Id As String, ByVal StrLoc_Id As String, ByVal StrLob_Id As String) As DataSet
        Dim Dbcommand As New SqlClient.SqlCommand
        Dim ExcepErr As Exception = Nothing
        Dim DsCustomer As DataSet
        Dim DbConnection As SqlClient.SqlConnection
        Dim DB As New DataBaseAccessSystem
        DbConnection = DB.dbConnection
        Dim dscustomers As DataSet = New DataSet
        Dim DaCustomers As New SqlDataAdapter
        ' The attribute id is read from the head office parameter row and used as the filter for
        ' territories.
        Dim strRegAttributeId As String
        Try
            Dim StrQry As String = ""

            StrQry = "SELECT PARAM_VALUE from SndIBISParameter where COM_ID=@COM_ID and LOB_ID=@LOB_ID AND LOC_ID='HDOF' AND PARAM_ID='gstrLastRegionAttribute'"
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@COM_ID", If(StrCom_Id, ""))
                .Parameters.AddWithValue("@LOB_ID", If(StrLob_Id, ""))
                ' ExecuteScalar returns the first column of the first row; when the company and
                ' line of business have no such parameter, the value comes back Nothing and the If
                ' below sends an empty string, which yields no territories. Unlike Fill,
                ' ExecuteScalar does not open the connection itself, so this step depends on the
                ' state in which dbConnection hands it over.
                strRegAttributeId = CStr(.ExecuteScalar)
            End With

            ' Only active analysis entries for the line of business whose attribute id matches the
            ' stored parameter are kept, sorted by name.
            StrQry = "SELECT * FROM SndHoMarketingAnalysis WHERE LOB_ID = @LOB_ID "
            StrQry = StrQry & " AND MKTH_ATTB_ID = @MKTH_ATTB_ID "
            StrQry = StrQry & " AND IS_ACTIVE='Y'  "
            StrQry = StrQry & "ORDER BY MKTH_ANAL_NAME"
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@LOB_ID", If(StrLob_Id, ""))
                .Parameters.AddWithValue("@MKTH_ATTB_ID", If(strRegAttributeId, ""))
            End With
            DaCustomers.SelectCommand = Dbcommand
            DaCustomers.Fill(dscustomers, "Territory")

            ' Teams are the active lines of business of the company that are not company-level
            ' ones (IS_COM_LOB = 'N'), each with an unticked Active flag for selection.
            StrQry = "SELECT  cast('0' as bit) as [Active],LOB_ID, LOB_NAME FROM SndIBISLineOfBusiness WHERE (COM_ID = @COM_ID) AND (LOB_ACTIVE = 'Y') AND (IS_COM_LOB = 'N')"
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@COM_ID", If(StrCom_Id, ""))
            End With
            DaCustomers.SelectCommand = Dbcommand
            DaCustomers.Fill(dscustomers, "Team")

            DsCustomer = dscustomers
        Catch sqlerror As Exception
            ExcepErr = sqlerror
        End Try

        If DbConnection.State = ConnectionState.Open Then
            DbConnection.Close()
        End If

        DbConnection = Nothing
        DaCustomers = Nothing
        Dbcommand = Nothing
        DB = Nothing
        If Not (ExcepErr Is Nothing) Then
            Throw New System.ApplicationException(ExcepErr.Message & vbCrLf & Microsoft.VisualBasic.TypeName(Me) & ":" & ExcepErr.TargetSite.Name)
        End If
        ExcepErr = Nothing
        Return DsCustomer
    End Function

    ''' <summary>
    ''' Returns the Address table for a company and location, optionally narrowed to one account.
    ''' </summary>
    Public Function GetAddressDetails(ByVal strCOM_ID As String, ByVal strLOC_ID As String, ByVal strACC_ID As String) As DataSet
        Dim Dbcommand As New SqlClient.SqlCommand
        Dim ExcepErr As Exception = Nothing
        Dim DsCustomer As DataSet
        Dim DbConnection As SqlClient.SqlConnection
        Dim DB As New DataBaseAccessSystem
        DbConnection = DB.dbConnection
        Dim dscustomers As DataSet = New DataSet
        Dim DaCustomers As New SqlDataAdapter
        Try
            Dim StrQry As String = ""
            ' The inner join to SndHoState drops any address whose STATE_ID has no state row,
            ' while the left join to the country table keeps addresses without a country. SELECT *
            ' over joined tables repeats column names such as STATE_ID; Fill gives such repeats
            ' numbered names in the DataTable.
            StrQry = "SELECT * FROM SndAccountsAddress INNER JOIN SndHoState ON SndHoState.STATE_ID=SndAccountsAddress.STATE_ID "
            StrQry = StrQry & " Left Outer join ComCountryMstr on SndAccountsAddress.COUNTRY_ID=ComCountryMstr.COUNTRY_ID "
            StrQry = StrQry & " WHERE SndAccountsAddress.LOC_ID = @LOC_ID AND SndAccountsAddress.COM_ID = @COM_ID"
            ' An empty account id returns every address for the location; Nothing also equals ""
            ' in this comparison, so it gives the same result.
            If strACC_ID <> "" Then
                StrQry = StrQry & " AND SndAccountsAddress.ACC_ID = @ACC_ID"
            End If
            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@LOC_ID", If(strLOC_ID, ""))
                .Parameters.AddWithValue("@COM_ID", If(strCOM_ID, ""))
                ' @ACC_ID is always added, even when the text above does not use it, which keeps
                ' the parameter list the same in both cases.
                .Parameters.AddWithValue("@ACC_ID", If(strACC_ID, ""))
            End With
            DaCustomers.SelectCommand = Dbcommand
            DaCustomers.Fill(dscustomers, "Address")
            DsCustomer = dscustomers
        Catch sqlerror As Exception
            ExcepErr = sqlerror
        End Try

        If DbConnection.State = ConnectionState.Open Then
            DbConnection.Close()
        End If

        DbConnection = Nothing
        DaCustomers = Nothing
        Dbcommand = Nothing
        DB = Nothing
        If Not (ExcepErr Is Nothing) Then
            Throw New System.ApplicationException(ExcepErr.Message & vbCrLf & Microsoft.VisualBasic.TypeName(Me) & ":" & ExcepErr.TargetSite.Name)
        End If
        ExcepErr = Nothing
        Return DsCustomer
    End Function

    ''' <summary>
    ''' Same lookup as GetAddressDetails without the country join, returned as the Registration
    ''' table.
    ''' </summary>
    Public Function GetRegistrationDetails(ByVal strCOM_ID As String, ByVal strLOC_ID As String, ByVal strACC_ID As String) As DataSet
        Dim Dbcommand As New SqlClient.SqlCommand
        Dim ExcepErr As Exception = Nothing
        Dim DsCustomer As DataSet
        Dim DbConnection As SqlClient.SqlConnection
        Dim DB As New DataBaseAccessSystem
        DbConnection = DB.dbConnection
        Dim dscustomers As DataSet = New DataSet
        Dim DaCustomers As New SqlDataAdapter
        Try
            Dim StrQry As String = ""

            ' Addresses with no matching state are left out by the inner join, exactly as in the
            ' address query.
            StrQry = "SELECT * FROM SndAccountsAddress INNER JOIN SndHoState ON SndHoState.STATE_ID=SndAccountsAddress.STATE_ID WHERE SndAccountsAddress.LOC_ID = @LOC_ID AND SndAccountsAddress.COM_ID = @COM_ID"
            If strACC_ID <> "" Then
                StrQry = StrQry & " AND SndAccountsAddress.ACC_ID = @ACC_ID"
            End If

            With Dbcommand
                .CommandType = CommandType.Text
                .CommandText = StrQry
                .Connection = DbConnection
                .Parameters.Clear()
                .Parameters.AddWithValue("@LOC_ID", If(strLOC_ID, ""))
                .Parameters.AddWithValue("@COM_ID", If(strCOM_ID, ""))
                .Parameters.AddWithValue("@ACC_ID", If(strACC_ID, ""))
            End With
            DaCustomers.SelectCommand = Dbcommand
            ' Callers read this result by the table name Registration, not Address, although the
            ' rows come from the same address table.
            DaCustomers.Fill(dscustomers, "Registration")

            DsCustomer = dscustomers
        Catch sqlerror As Exception
            ExcepErr = sqlerror
        End Try

        If DbConnection.State = ConnectionState.Open Then
            DbConnection.Close()
        End If

        DbConnection = Nothing
        DaCustomers = Nothing
        Dbcommand = Nothing
        DB = Nothing
        If Not (ExcepErr Is Nothing) Then
            Throw New System.ApplicationException(ExcepErr.Message & vbCrLf & Microsoft.VisualBasic.TypeName(Me) & ":" & ExcepErr.TargetSite.Name)
        End If
        ExcepErr = Nothing
        Return DsCustomer
    End Function

End Class
