Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Serves an employee-maintenance screen: every public function opens its own connection through
''' DataBaseAccessSystem, runs SQL against the employee, line-of-business, marketing-hierarchy and
''' code tables, and returns a DataSet or a status string to the caller. frmSpEmployee_Load supplies
''' the lookup lists. cmdAtrribute_Click, cmdLocation_Click and cmdReporting_Click narrow the
''' choices step by step from a line of business to designations, hierarchy nodes and possible
''' managers. CmdSave_Click writes an employee together with its details and address rows in one
''' transaction, drawing new keys from the cmsPKGeneration counters. cmdFind_Click,
''' flxList_DblClick, CmdDelete_Click, cmdCheck_Click and HasParent search, reload, soft-delete and
''' validate. No state is shared between calls, and every function reports failure by rethrowing an
''' ApplicationException after cleanup.
''' </summary>
Public Class dsSpEmployee
    ''' <summary>
    ''' Fills one DataSet with five lookup tables (LOBFill, GenderFill, MaritalStatusFill,
    ''' LocationFill, AccountCodeFill), reusing a single command and adapter for every query. The
    ''' caller picks the lists out by those table names, so renaming a Fill target breaks the screen
    ''' binding.
    ''' </summary>
    Public Function frmSpEmployee_Load(ByVal gStrComPanyID As String) As DataSet 'Add all dataseturce like LOb, marketing attribute, employment type 
        Dim strSQL As String = "" 
        Dim dsSpEmployee As New DataSet
        Dim excError As System.Exception = Nothing

        ' Each call gets its own connection from DataBaseAccessSystem and closes it in the cleanup
        ' below. No connection outlives the function.
        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        Dim sqlComm As New SqlCommand
        Dim sqlDA As New SqlDataAdapter
        'employment type lob attribute and location


        Try
            ' Only lines of business that have at least one marketing attribute survive the inner
            ' join. DISTINCT collapses the duplicate rows the join produces when a line has
            ' several attributes. The LOBID is cast to varchar so the list is keyed by a string.
            strSQL = " select distinct cast(comlineofbusiness.LOBID as varchar(100)) as LobID, comlineofbusiness.LobCode, comlineofbusiness.LobName "
            strSQL &= " from comlineofbusiness inner join cmsMarketingAttribute "
            strSQL &= " on comlineofbusiness.lobcode = cmsMarketingAttribute.lobid "
            strSQL &= " where comlineofbusiness.lob_active = 'Y' and comlineofbusiness.CompanyID = @CompanyID"
            strSQL &= " order by comlineofbusiness.LObName "

            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            ' If(x, "") turns a Nothing company ID into an empty string, so the parameter always
            ' carries a value. This @CompanyID parameter stays on sqlComm and is reused by the
            ' location query further down.
            sqlComm.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrComPanyID, "")

            sqlDA.SelectCommand = sqlComm
            ' Fill opens and closes the connection itself when it is closed, so no explicit Open
            ' is needed here.
            sqlDA.Fill(dsSpEmployee, "LOBFill")

            '''''''''''Gender
            strSQL = " select CodeID as GenderID, CodeDesc as Gender from cmscode where codetypeid = '2'"

            ' The same SqlCommand is reused with new text. The @CompanyID parameter from the first
            ' query is still attached, but this statement does not reference it.
            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDA.SelectCommand = sqlComm
            ' Gender and marital status both come from cmscode and differ only by the codetypeid
            ' filter, '2' here and '8' below.
            sqlDA.Fill(dsSpEmployee, "GenderFill")

            '''''''''''''''''''Marital Status
            strSQL = " select CodeID as MaritalStatusId, CodeDesc as MaritalStatus from cmscode where codetypeid = '8'"

            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(dsSpEmployee, "MaritalStatusFill")
            ''''''''''''''''''''''Location
            strSQL = " select cast(LocationID as varchar(100)) as LocationID, Name as LocationName from comLocMstr where companyid = @CompanyID"

            ' No parameter is added for this query. It depends on the @CompanyID added for the
            ' first query still being on the command, so clearing sqlComm.Parameters before this
            ' point would make the location query fail.
            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(dsSpEmployee, "LocationFill")
            'This query was commneted as Account code will have the code of the control account and not the account child code
            '''''''Glcode
            strSQL = " select cast (AccountID as varchar(100)) as AccountID,AccountCode from fachartofaccounts " & _
                     "where accounttype = 'GLDR' and isctrlaccount = '1' "

            ' Only control accounts of type GLDR are listed. This is the one query here not
            ' limited to the caller's company.
            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(dsSpEmployee, "AccountCodeFill")


            ' Assigning to the function name sets the return value. The local is set to Nothing in
            ' cleanup afterwards, but the DataSet object already returned is unaffected.
            frmSpEmployee_Load = dsSpEmployee

        Catch excep As Exception
            ' The caller does not see this Nothing, because the stored exception is rethrown as an
            ' ApplicationException after cleanup.
            frmSpEmployee_Load = Nothing
            excError = excep
        End Try

        ' Cleanup runs on both the success and the failure path, because the exception was caught
        ' and parked in excError rather than propagated.
        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()

        sqlconn = Nothing
        dacSystem = Nothing
        sqlComm = Nothing
        dsSpEmployee = Nothing
        sqlDA = Nothing

        If Not excError Is Nothing Then
            ' The message is the original text, then CR+LF, then "dsSpEmployee:" and the name of
            ' the method where the error was raised. The original exception object is not attached
            ' as an inner exception.
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing

    End Function
    
    ''' <summary>
    ''' Returns a user-facing sentence saying whether an employee code is already in cmsemployee.
    ''' The lookup ignores company and status, so a code held by a deleted employee or by another
    ''' company also counts as taken.
    ''' </summary>
    Public Function cmdCheck_Click(ByVal strEmployeeCode As String) As String

        Dim strSQL As String = ""
        Dim excError As System.Exception = Nothing

        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        Dim strEmployeeFind As String = ""
        Dim sqlComm As New SqlCommand

        Try

            ' The command is wired to the connection with empty text first, and the real query is
            ' assigned a few lines later.
            strSQL = ""
            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            strSQL = "select employeecode from cmsemployee where employeecode = @EmployeeCode"
            sqlComm.CommandText = strSQL
            sqlComm.Parameters.Add("@EmployeeCode", SqlDbType.VarChar).Value = If(strEmployeeCode, "")

            ' ExecuteScalar runs on the connection obtained from DataBaseAccessSystem, which must
            ' already be open because nothing here opens it. When no row matches, ExecuteScalar
            ' returns Nothing and the String variable receives Nothing.
            strEmployeeFind = sqlComm.ExecuteScalar
            
            ' In Visual Basic, Nothing compares equal to "", so a code that finds no row falls
            ' through to the "can use" message. Any found code, such as "E100", gives the "already
            ' exists" message.
            If strEmployeeFind <> "" Then
                cmdCheck_Click = "This employee code already exists. Please choose another code."
            ElseIf strEmployeeFind = "" Then
                cmdCheck_Click = " Yes , You can use this code"
            End If

        Catch excep As Exception
            ' As in the other functions, this "Error" text is replaced by the ApplicationException
            ' thrown after cleanup.
            cmdCheck_Click = "Error"
            excError = excep
        End Try

        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()

        sqlconn = Nothing
        dacSystem = Nothing
        sqlComm = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing

    End Function
    ''' <summary>
    ''' Returns table DesigFill with the non-deleted designations of one company and line of
    ''' business, each paired with the name of its marketing attribute. A designation whose
    ''' AttributeID has no matching cmsMarketingAttribute row is dropped by the inner join.
    ''' </summary>
    Public Function cmdAtrribute_Click(ByVal strLOBselected As String, ByVal gStrCompCode As String) As DataSet

        Dim strSQL As String = ""
        Dim dsDesignation As New Dataset
        Dim excError As System.Exception = Nothing

        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        Dim sqlComm As New SqlCommand
        Dim sqlDA As New SqlDataAdapter

        Try

            strSQL = ""
            ' Company, LOB and designation IDs are cast to varchar(100), so the caller handles all
            ' keys as strings.
            strSQL = " select cast(d.companyid as varchar(100)) as CompanyID, cast(d.lobid as varchar(100)) as LobID, cast(d.designationid as varchar(100)) as DesignationID, d.desig_code, d.desig_name, d.AttributeID, m.MarketingAttributeName from designation d"
            strSQL &= " inner join cmsMarketingAttribute m on d.AttributeID = m.MarketingAttributeID "

            strSQL &= " where d.IsDeleted <> 'Y' and d.companyid = @CompanyID and d.lobid = @LOBID"

            strSQL &= " order by d.desig_code "
            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            ' The parameter is named @CompanyID, but its value comes from the argument named
            ' gStrCompCode. The caller must pass whatever value designation.companyid actually
            ' stores.
            sqlComm.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrCompCode, "")
            sqlComm.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = If(strLOBselected, "")
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(dsDesignation, "DesigFill")
            cmdAtrribute_Click = dsDesignation

        Catch excep As Exception
            cmdAtrribute_Click = Nothing
            excError = excep
        End Try

        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()

        sqlconn = Nothing
        dacSystem = Nothing
        sqlComm = Nothing
        dsDesignation = Nothing
        sqlDA = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing

    End Function
    ''' <summary>
    ''' Returns the marketing-hierarchy nodes of one marketing attribute in a table named
    ''' cmsmarketinghierarchy. ParentID is included so the caller can relate each node to its
    ''' parent.
    ''' </summary>
    Public Function cmdLocation_Click(ByVal strAttributeSelected As String) As DataSet

        Dim strSQL As String = ""
        Dim dsLocation As New Dataset
        Dim excError As System.Exception = Nothing

        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        Dim sqlComm As New SqlCommand
        Dim sqlDA As New SqlDataAdapter

        Try

            ' The display name is "name(code)", with a NULL part replaced by an empty string. For
            ' example, name North and a NULL code give "North()". The ORDER BY below sorts on this
            ' combined alias.
            strSQL = " select marketinghierarchyid , isnull(marketinghierarchyname,'') + '(' + isnull(marketinghierarchyCode,'') + ')' as marketinghierarchyname  , ParentID  "
            strSQL &= " from cmsmarketinghierarchy where marketingattributeid = @AttributeID order by marketinghierarchyname"
            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlComm.Parameters.Add("@AttributeID", SqlDbType.VarChar).Value = If(strAttributeSelected, "")
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(dsLocation, "cmsmarketinghierarchy")
            cmdLocation_Click = dsLocation

        Catch excep As Exception
            cmdLocation_Click = Nothing
            excError = excep
        End Try

        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()

        sqlconn = Nothing
        dacSystem = Nothing
        sqlComm = Nothing
        dsLocation = Nothing
        sqlDA = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing

    End Function
    Public Function cmdReporting_Click(ByVal strDesignation As String, ByVal strLOB As String, ByVal gStrCompanyCode As String, ByVal ParentID As String) As DataSet

        Dim strSQL As String = ""
        Dim dsReporting As New Dataset
        Dim excError As System.Exception = Nothing

        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        Dim sqlComm As New SqlCommand
        Dim sqlDA As New SqlDataAdapter

        Try
            strSQL = ""
            ' ReportingID is the employee ID. ReportingName is "name(code)", for example
            ' "Asha(E12)", which matches the format cmdFind_Click uses for its ReportingTo column.
            strSQL = " select ed.EmployeeID as ReportingID, isnull(e.EmployeeName,'') + '(' + isnull(e.EmployeeCode,'') + ')' as ReportingName from cmsEmployee e "
            strSQL &= " inner join cmsEmployeeDetails ed on e.EmployeeID = ed.EmployeeID "
            ' The inner join to cmsMarketingHierarchy keeps only employees whose SalesHierarchyID
            ' points at an existing hierarchy node.
            strSQL &= " inner join cmsMarketingHierarchy m on ed.SalesHierarchyID = m.MarketingHierarchyID "
            strSQL &= " where e.status = 'A' And ed.LOBID = @LOBID And e.CompanyID = @CompanyID"

            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlComm.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = If(strLOB, "")
            sqlComm.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrCompanyCode, "")
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(dsReporting, "ReportingFill")
            cmdReporting_Click = dsReporting

        Catch excep As Exception
            cmdReporting_Click = Nothing
            excError = excep
        End Try

        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()

        sqlconn = Nothing
        dacSystem = Nothing
        sqlComm = Nothing
        dsReporting = Nothing
        sqlDA = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing

    End Function
    ''' <summary>
    ''' Saves the first row of tables cmsEmployee and cmsEmployeeDetails and every row of cmsAddress
    ''' from dstFlx inside one transaction. A DBNull key means insert and a present key means
    ''' update. The return value is a status sentence for the user.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstFlx As DataSet) As String

        'This function checks for employess holding the same designation at the same leve in the hierarchy(ie of the same parent). 

        Dim strSQL As String = ""
        Dim excError As System.Exception = Nothing

        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        ' SqlConnection.BeginTransaction needs an open connection, so dbConnection must return one
        ' already opened. This call sits outside the Try, so a failure here escapes without the
        ' ApplicationException wrapping.
        Dim sqlTrans As SqlTransaction = sqlconn.BeginTransaction
        Dim sqlComm As New SqlCommand

        ' blnSave is set to True by both the insert and the update branch for cmsEmployee, before
        ' any details or address row is written.
        Dim blnSave As Boolean = False 'To identify if you have to save in the table or not
        Dim NoOfEmployees As Integer
        Dim NoOfEmployeesinTable As Integer
        Dim strEmployeeNo As String
        Dim strEmployeeDetailsNo As String
        Dim strAddressNo As String
        Dim strDesignationID As String
        Dim strParentID As String
        Dim strLocationID As String


        Try
            strSQL = ""
            ' Every statement run on a connection that has a pending transaction must carry that
            ' transaction, so .Transaction is set once here and the command object is reused for
            ' the whole save.
            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = sqlTrans
            End With

            'Code has been added to check if the employee exists in the table.
            With dstFlx.Tables("cmsEmployeeDetails").Rows(0)
                strDesignationID = .Item("DesignationID").ToString
                ' SalesHierarchyID is the marketing-hierarchy node picked for the employee. The
                ' location stored with the details row is looked up from that node.
                strParentID = .Item("SalesHierarchyID").ToString ' tis needs to be convted to id of that location

                sqlComm.Parameters.Clear()

                strSQL = " select LocationId from cmsMarketingHierarchy "
                strSQL &= " Where MarketingHierarchyID = @SalesHierarchyID "

                sqlComm.CommandText = strSQL
                sqlComm.Parameters.Add("@SalesHierarchyID", SqlDbType.VarChar).Value = strParentID
                ' The .ToString call on the scalar means an unknown hierarchy ID, which returns
                ' Nothing, raises an exception. That goes to the Catch below, rolls back and
                ' returns "Error".
                strLocationID = sqlComm.ExecuteScalar.ToString

                sqlComm.Parameters.Clear()
                ' Counts active employees of the same company and line of business who hold this
                ' designation at the same hierarchy node and location.
                strSQL = " select count(*) from cmsemployeedetails ed inner join cmsemployee e on ed.employeeid = e.employeeid where designationid = @DesignationID and "
                strSQL &= " saleshierarchyid = @SalesHierarchyID and e.companyid = @CompanyID and ed.lobid = @LOBID and e.Status = 'A' and ed.LocationID=@LocationID" 

                sqlComm.CommandText = strSQL 
                sqlComm.Parameters.Add("@DesignationID", SqlDbType.VarChar).Value = strDesignationID
                sqlComm.Parameters.Add("@SalesHierarchyID", SqlDbType.VarChar).Value = strParentID
                sqlComm.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocationID
                
                sqlComm.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = dstFlx.Tables("cmsEmployee").Rows(0).Item("CompanyID")
                sqlComm.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = .Item("LOBID")
                ' ExecuteScalar returns an Object, and COUNT(*) is converted implicitly to the
                ' Integer.
                NoOfEmployees = sqlComm.ExecuteScalar

            End With ' NoofEmployees will have the number of employees at the same designation and location in the table

            With dstFlx.Tables("cmsEmployeeDetails").Rows(0)
                strDesignationID = .Item("DesignationID")
                strParentID = .Item("SalesHierarchyID") ' this needs to be convted to id of that location
                sqlComm.Parameters.Clear()
                ' Same count as above, except the employee being saved is excluded through
                ' @EmployeeID.
                strSQL = " select count(*) from cmsemployeedetails ed inner join cmsemployee e on ed.employeeid = e.employeeid where designationid = @DesignationID and "
                strSQL &= " saleshierarchyid = @SalesHierarchyID and e.companyid = @CompanyID and e.employeeid <> @EmployeeID and ed.lobid = @LOBID and e.Status = 'A'  and ed.LocationID=@LocationID" 

                sqlComm.CommandText = strSQL
                sqlComm.Parameters.Add("@DesignationID", SqlDbType.VarChar).Value = strDesignationID
                sqlComm.Parameters.Add("@SalesHierarchyID", SqlDbType.VarChar).Value = strParentID
                sqlComm.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocationID
                ' EmployeeID is read from the details row, not from the cmsEmployee row.
                sqlComm.Parameters.Add("@EmployeeID", SqlDbType.VarChar).Value = .Item("EmployeeID")
                sqlComm.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = dstFlx.Tables("cmsEmployee").Rows(0).Item("CompanyID")
                sqlComm.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = .Item("LOBID")
                NoOfEmployeesinTable = sqlComm.ExecuteScalar

            End With ' NoOfEmployeesinTable will have the number of employees at the same designation and location in the table. 

            With dstFlx.Tables("cmsEmployee").Rows(0)

                ' A DBNull EmployeeID means the employee has never been saved, so a new key is
                ' generated and a row inserted. Otherwise the existing row is updated.
                If IsDBNull(.Item("EmployeeID")) Then ' first time employee is entered

                    sqlComm.Parameters.Clear()
                    ' The key comes from a counter table: a stored fieldcounter of 41 yields "42",
                    ' which is used as the new EmployeeID and then written back as the counter.
                    ' Because both steps run inside this transaction, a rollback also undoes the
                    ' counter change.
                    sqlComm.CommandText = " select fieldcounter + 1 from cmsPKGeneration where tablename = 'cmsEmployee' "
                    strEmployeeNo = sqlComm.ExecuteScalar.ToString


                    sqlComm.Parameters.Clear()
                    strSQL = " insert into cmsemployee (EmployeeID, CompanyID, EmployeeCode, EmployeeName, Gender, MaritalStatus,Dob, Anniversary, "
                    strSQL &= " Doj, Status, Password, UserRole, ConfirmationDate, UserID, IsAdmin) values "
                    strSQL &= " ( @EmployeeID, @CompanyID , @EmployeeCode, @EmployeeName , @Gender, @MaritalStatus, @Dob, @Anniversary, "
                    ' A new employee always starts with status 'A', a NULL UserRole and IsAdmin
                    ' 'N'. These values cannot be set from dstFlx.
                    strSQL &= " @Doj, 'A' , @Password, null , @ConfirmationDate, @UserID, 'N')"


                    sqlComm.Parameters.Clear()
                    sqlComm.CommandText = strSQL
                    sqlComm.Parameters.Add("@EmployeeID", SqlDbType.VarChar).Value = strEmployeeNo
                    sqlComm.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = .Item("CompanyID")
                    sqlComm.Parameters.Add("@EmployeeCode", SqlDbType.VarChar).Value = .Item("EmployeeCode")
                    sqlComm.Parameters.Add("@EmployeeName", SqlDbType.VarChar).Value = .Item("EmployeeName")
                    sqlComm.Parameters.Add("@Gender", SqlDbType.VarChar).Value = .Item("Gender")
                    sqlComm.Parameters.Add("@MaritalStatus", SqlDbType.VarChar).Value = .Item("MaritalStatus")
                    ' Dates are bound as VarChar, so the server converts the row's values into the
                    ' column types.
                    sqlComm.Parameters.Add("@Dob", SqlDbType.VarChar).Value = .Item("Dob")
                    sqlComm.Parameters.Add("@Anniversary", SqlDbType.VarChar).Value = .Item("Anniversary")
                    sqlComm.Parameters.Add("@Doj", SqlDbType.VarChar).Value = .Item("Doj")
                    sqlComm.Parameters.Add("@Password", SqlDbType.VarChar).Value = .Item("Password")
                    sqlComm.Parameters.Add("@ConfirmationDate", SqlDbType.VarChar).Value = .Item("ConfirmationDate")
                    sqlComm.Parameters.Add("@UserID", SqlDbType.VarChar).Value = .Item("UserID")
                    sqlComm.ExecuteNonQuery()

                    'Update primary key table for cmsEmployee
                    strSQL = " update cmsPKGeneration set fieldcounter = '" & strEmployeeNo & "' where tablename = 'cmsemployee'"
                    sqlComm.CommandText = strSQL
                    sqlComm.ExecuteNonQuery()
                    blnSave = True

                Else ' entry alreday exists then update

                    ' The existing EmployeeID is kept, and later used as the foreign key for the
                    ' details and address rows.
                    strEmployeeNo = .Item("EmployeeID")

                    strSQL = "update cmsemployee set EmployeeCode = @EmployeeCode,EmployeeName = @EmployeeName, "
                    strSQL &= " Gender = @Gender, MaritalStatus = @MaritalStatus, Dob= @Dob , Anniversary = @Anniversary , Doj = @Doj ,  "
                    strSQL &= " Password = @Password , ConfirmationDate = @ConfirmationDate , UserID = @UserID where EmployeeID = @EmployeeID"

                    sqlComm.Parameters.Clear()
                    sqlComm.CommandText = strSQL
                    sqlComm.Parameters.Add("@EmployeeID", SqlDbType.VarChar).Value = strEmployeeNo
                    ' @CompanyID is bound, but the UPDATE text does not set CompanyID, so an
                    ' update never changes the employee's company.
                    sqlComm.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = .Item("CompanyID")
                    sqlComm.Parameters.Add("@EmployeeCode", SqlDbType.VarChar).Value = .Item("EmployeeCode")
                    sqlComm.Parameters.Add("@EmployeeName", SqlDbType.VarChar).Value = .Item("EmployeeName")
                    sqlComm.Parameters.Add("@Gender", SqlDbType.VarChar).Value = .Item("Gender")
                    sqlComm.Parameters.Add("@MaritalStatus", SqlDbType.VarChar).Value = .Item("MaritalStatus")
                    sqlComm.Parameters.Add("@Dob", SqlDbType.VarChar).Value = .Item("Dob")
                    sqlComm.Parameters.Add("@Anniversary", SqlDbType.VarChar).Value = .Item("Anniversary")
                    sqlComm.Parameters.Add("@Doj", SqlDbType.VarChar).Value = .Item("Doj")
                    sqlComm.Parameters.Add("@Password", SqlDbType.VarChar).Value = .Item("Password")
                    sqlComm.Parameters.Add("@ConfirmationDate", SqlDbType.VarChar).Value = .Item("ConfirmationDate")
                    sqlComm.Parameters.Add("@UserID", SqlDbType.VarChar).Value = .Item("UserID")
                    sqlComm.ExecuteNonQuery()
                    blnSave = True
                End If

                With dstFlx.Tables("cmsEmployeeDetails").Rows(0)

                    ' A DBNull EmployeeDetailsID means the employee has no details row yet, and
                    ' one is inserted with a fresh key from cmsPKGeneration.
                    If IsDBNull(.Item("EmployeeDetailsID")) Then 

                        If (blnSave = True) Then 

                            sqlComm.Parameters.Clear()
                            sqlComm.CommandText = " select fieldcounter + 1 from cmsPKGeneration where tablename = 'cmsEmployeeDetails' "
                            ' The key is produced the same way as the employee key, using the
                            ' cmsEmployeeDetails counter.
                            strEmployeeDetailsNo = sqlComm.ExecuteScalar.ToString

                            strSQL = " insert into cmsemployeedetails (EmployeeDetailsID, EmployeeID, DesignationID, SalesHierarchyID, "
                            strSQL &= " FromDate, ReportingTo, LOBID, DesigUID,LocationId ) values "
                            strSQL &= " ( @EmployeeDetailsID, @EmployeeID, @DesignationID, @SalesHierarchyID, "
                            strSQL &= " @FromDate, @ReportingTo, @LOBID, @DesigUID,@LocationID )"


                            sqlComm.Parameters.Clear()
                            sqlComm.CommandText = strSQL
                            sqlComm.Parameters.Add("@EmployeeDetailsID", SqlDbType.VarChar).Value = strEmployeeDetailsNo
                            ' strEmployeeNo holds either the key generated above or the existing
                            ' EmployeeID, which ties the details row to the employee just written.
                            sqlComm.Parameters.Add("@EmployeeID", SqlDbType.VarChar).Value = strEmployeeNo
                            sqlComm.Parameters.Add("@DesignationID", SqlDbType.VarChar).Value = .Item("DesignationID")
                            sqlComm.Parameters.Add("@DesigUID", SqlDbType.VarChar).Value = .Item("DesigUID")
                            sqlComm.Parameters.Add("@SalesHierarchyID", SqlDbType.VarChar).Value = .Item("SalesHierarchyID")
                            ' A missing FromDate is bound as the text "NULL" rather than DBNull,
                            ' following the existing comment below.
                            If Not IsDBNull(.Item("FromDate")) Then
                                sqlComm.Parameters.Add("@FromDate", SqlDbType.VarChar).Value = .Item("FromDate")
                            Else
                                'This default null is needed for from purchase where many prams are not generally entered
                                sqlComm.Parameters.Add("@FromDate", SqlDbType.VarChar).Value = "NULL"
                            End If

                            ' On insert, an empty ReportingTo is also sent as the text "NULL". Any
                            ' other value is passed through as given.
                            If .Item("ReportingTo") = "" Then
                                sqlComm.Parameters.Add("@ReportingTo", SqlDbType.VarChar).Value = "NULL"
                            Else
                                sqlComm.Parameters.Add("@ReportingTo", SqlDbType.VarChar).Value = .Item("ReportingTo")
                            End If

                            sqlComm.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = .Item("LOBID")
                            ' LocationId is stored from the lookup at the top, not from any column
                            ' of dstFlx.
                            sqlComm.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocationID
                            sqlComm.ExecuteNonQuery()

                            'Update primary key table for cmsEmployeeDetails
                            strSQL = " update cmsPKGeneration set fieldcounter = '" & strEmployeeDetailsNo & "' where tablename = 'cmsemployeedetails'"
                            sqlComm.CommandText = strSQL
                            sqlComm.ExecuteNonQuery()
                        Else
                            ' The return value is set before rollback. GoTo Whp leaves the Try and
                            ' goes straight to cleanup, skipping the commit.
                            CmdSave_Click = "Sorry there already exists an entry for this designation and location"
                            sqlTrans.Rollback()
                            GoTo Whp
                        End If
                    Else

                        If (blnSave = True) Then 

                            ' On update, both keys are taken from the details row itself. The
                            ' UPDATE statement uses only EmployeeDetailsID, so the bound
                            ' @EmployeeID has no effect on which row changes.
                            strEmployeeDetailsNo = .Item("EmployeeDetailsID").ToString
                            strEmployeeNo = .Item("EmployeeID").ToString

                            strSQL = "update cmsemployeedetails set DesignationID = @DesignationID,SalesHierarchyID = @SalesHierarchyID,ReportingTo = @ReportingTo, "
                            strSQL &= " LOBID= @LOBID, DesigUID = @DesigUID, FromDate = @FromDate,LocationId=@LocationID where EmployeeDetailsID = @EmployeeDetailsID"

                            sqlComm.Parameters.Clear()
                            sqlComm.CommandText = strSQL
                            sqlComm.Parameters.Add("@EmployeeDetailsID", SqlDbType.VarChar).Value = strEmployeeDetailsNo
                            sqlComm.Parameters.Add("@EmployeeID", SqlDbType.VarChar).Value = strEmployeeNo
                            sqlComm.Parameters.Add("@DesignationID", SqlDbType.VarChar).Value = .Item("DesignationID")
                            sqlComm.Parameters.Add("@DesigUID", SqlDbType.VarChar).Value = .Item("DesigUID")
                            sqlComm.Parameters.Add("@SalesHierarchyID", SqlDbType.VarChar).Value = .Item("SalesHierarchyID")


                            If Not IsDBNull(.Item("FromDate")) Then
                                sqlComm.Parameters.Add("@FromDate", SqlDbType.VarChar).Value = .Item("FromDate")
                            Else
                                sqlComm.Parameters.Add("@FromDate", SqlDbType.VarChar).Value = "NULL"
                            End If

                            ' Unlike the insert path, ReportingTo is passed unchanged here, with
                            ' no substitution for an empty value.
                            sqlComm.Parameters.Add("@ReportingTo", SqlDbType.VarChar).Value = .Item("ReportingTo")
                            sqlComm.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = .Item("LOBID")
                            sqlComm.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocationID

                            sqlComm.ExecuteNonQuery()
                        Else
                            CmdSave_Click = "Sorry there already exists an entry for this designation and location. Cannot update "
                            sqlTrans.Rollback()
                            GoTo Whp
                        End If
                    End If
                End With ' table is cmsemployeedetails


                ' Runs once per row of cmsAddress. With zero rows the loop is skipped, and the
                ' save still commits the employee and details rows.
                For NoOfRows = 0 To dstFlx.Tables("cmsAddress").Rows.Count - 1

                    With dstFlx.Tables("cmsAddress").Rows(NoOfRows)

                        If IsDBNull(.Item("AddressID")) Then

                            If (blnSave = True) Then

                                sqlComm.Parameters.Clear()
                                sqlComm.CommandText = " select fieldcounter + 1 from cmsPKGeneration where tablename = 'cmsAddress' "
                                ' Each address that is inserted draws its own key from the
                                ' cmsAddress counter. Several new addresses in one save therefore
                                ' get consecutive numbers, for example 101, 102 and 103.
                                strAddressNo = sqlComm.ExecuteScalar.ToString


                                strSQL = " insert into cmsAddress(AddressID, SourceID, AddressTypeID, Address, Address1, CityID, StateID,  "
                                strSQL &= " CountryID, ZipCode, Phone1, Phone2, Email, URL, IsDefault, TableName, SourceType ) values "
                                strSQL &= " ( @AddressID, @SourceID, @AddressTypeID, @Add1, @Add2, @City, @State, "
                                ' Every inserted address is linked to the employee through
                                ' SourceID, with IsDefault '1', TableName 'cmsEmployee' and
                                ' SourceType 'E' fixed in the SQL.
                                strSQL &= "  @Country, @ZipCode, @Phone1, @Phone2, @Email, @URL, '1', 'cmsEmployee', 'E' )"


                                sqlComm.Parameters.Clear()
                                sqlComm.CommandText = strSQL
                                sqlComm.Parameters.Add("@AddressID", SqlDbType.VarChar).Value = strAddressNo
                                sqlComm.Parameters.Add("@SourceID", SqlDbType.VarChar).Value = strEmployeeNo
                                sqlComm.Parameters.Add("@AddressTypeID", SqlDbType.VarChar).Value = .Item("AddressTypeID")
                                sqlComm.Parameters.Add("@Add1", SqlDbType.VarChar).Value = .Item("Add1")
                                sqlComm.Parameters.Add("@Add2", SqlDbType.VarChar).Value = .Item("Add2")
                                sqlComm.Parameters.Add("@City", SqlDbType.VarChar).Value = .Item("City")
                                sqlComm.Parameters.Add("@State", SqlDbType.VarChar).Value = .Item("State")
                                sqlComm.Parameters.Add("@Country", SqlDbType.VarChar).Value = .Item("Country")
                                ' Screen columns are mapped to database columns here: Pin to
                                ' ZipCode, Phone to Phone1, Mobile to Phone2 and Fax to URL.
                                ' flxList_DblClick reads Phone1, Phone2 and URL back under the
                                ' aliases Phone, Mobile and Fax.
                                sqlComm.Parameters.Add("@ZipCode", SqlDbType.VarChar).Value = .Item("Pin")
                                sqlComm.Parameters.Add("@Phone1", SqlDbType.VarChar).Value = .Item("Phone")
                                sqlComm.Parameters.Add("@Phone2", SqlDbType.VarChar).Value = .Item("Mobile")
                                sqlComm.Parameters.Add("@Email", SqlDbType.VarChar).Value = .Item("Email")
                                sqlComm.Parameters.Add("@URL", SqlDbType.VarChar).Value = .Item("Fax")
                                sqlComm.ExecuteNonQuery()

                                'Update primary key table for cmsAddress
                                strSQL = " update cmsPKGeneration set fieldcounter = '" & strAddressNo & "' where tablename = 'cmsAddress'"
                                sqlComm.CommandText = strSQL
                                sqlComm.ExecuteNonQuery()
                            Else
                                CmdSave_Click = "Sorry there already exists an entry for this designation and location"
                                sqlTrans.Rollback()
                                GoTo Whp
                            End If
                        Else

                            If (blnSave = True) Then

                                ' Existing addresses are updated in place by AddressID. Their
                                ' SourceID is not rewritten.
                                strAddressNo = .Item("AddressID").ToString

                                strSQL = "update cmsAddress set Address = @Add1,Address1 = @Add2, CityID = @City, StateID = @State,CountryID = @Country,"
                                strSQL &= " ZipCode = @ZipCode,Phone1 = @Phone1, Phone2 = @Phone2,Email = @Email, URL = @URL where AddressID = @AddressID"

                                sqlComm.Parameters.Clear()
                                sqlComm.CommandText = strSQL
                                sqlComm.Parameters.Add("@AddressID", SqlDbType.VarChar).Value = strAddressNo
                                ' @AddressTypeID is bound, but the UPDATE text does not set
                                ' AddressTypeID, so an address keeps its original type.
                                sqlComm.Parameters.Add("@AddressTypeID", SqlDbType.VarChar).Value = .Item("AddressTypeID")
                                sqlComm.Parameters.Add("@Add1", SqlDbType.VarChar).Value = .Item("Add1")
                                sqlComm.Parameters.Add("@Add2", SqlDbType.VarChar).Value = .Item("Add2")
                                sqlComm.Parameters.Add("@City", SqlDbType.VarChar).Value = .Item("City")
                                sqlComm.Parameters.Add("@State", SqlDbType.VarChar).Value = .Item("State")
                                sqlComm.Parameters.Add("@Country", SqlDbType.VarChar).Value = .Item("Country")
                                sqlComm.Parameters.Add("@ZipCode", SqlDbType.VarChar).Value = .Item("Pin")
                                sqlComm.Parameters.Add("@Phone1", SqlDbType.VarChar).Value = .Item("Phone")
                                sqlComm.Parameters.Add("@Phone2", SqlDbType.VarChar).Value = .Item("Mobile")
                                sqlComm.Parameters.Add("@Email", SqlDbType.VarChar).Value = .Item("Email")
                                sqlComm.Parameters.Add("@URL", SqlDbType.VarChar).Value = .Item("Fax")
                                sqlComm.ExecuteNonQuery()

                            Else
                                CmdSave_Click = "Sorry there already exists an entry for this designation and location. Cannot update "
                                sqlTrans.Rollback()
                                GoTo Whp
                            End If
                        End If

                    End With ' table is cmsaddress

                Next

            End With ' table is cmsemployee

            ' Commit happens only after the employee, details and all address rows succeed. Any
            ' exception before this point goes to the Catch and rolls everything back together.
            sqlTrans.Commit()
            CmdSave_Click = "Data saved successfully"


        Catch excep As Exception
            ' Rolling back here also undoes any cmsPKGeneration counter updates made in this save,
            ' so no key numbers are used up.
            sqlTrans.Rollback()
            CmdSave_Click = "Error"
            excError = excep
        End Try
' Both the GoTo exits and the normal flow arrive at this label, so the connection is closed on
' every path.
Whp:
        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()
        sqlconn = Nothing
        sqlTrans = Nothing
        dacSystem = Nothing
        sqlComm = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing

    End Function
    ''' <summary>
    ''' Searches active employees of one company. Any filter argument passed as "" or Nothing is
    ''' left out, because Nothing compares equal to "". The result comes back in table "find".
    ''' </summary>
    Public Function cmdFind_Click( _
        ByVal strLOBID As String, _
        ByVal strAttributeID As String, _
        ByVal strEmployeeCode As String, _
        ByVal strName As String, _
        ByVal strReportingTo As String, _
        ByVal strLocation As String, _
        ByVal gStrCompanyCode As String, _
        ByVal strGender As String, _
        ByVal strMarital As String) As DataSet

        Dim strSQL As String = ""
        Dim dsFind As New DataSet
        Dim excError As System.Exception = Nothing

        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        Dim sqlComm As New SqlCommand
        Dim sqlDA As New SqlDataAdapter

        Try

            strSQL = ""
            ' The optional WHERE conditions are collected first, each with its parameter. The
            ' SELECT is placed in front of them below, so every fragment must begin with " and ".
            If strLOBID <> "" Then
                strSQL &= " and ed.lobid = @LOBID"
                sqlComm.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = strLOBID
            End If

            If strAttributeID <> "" Then
                strSQL &= " and mh.marketingattributeid = @AttributeID"
                sqlComm.Parameters.Add("@AttributeID", SqlDbType.VarChar).Value = strAttributeID
            End If

            If strEmployeeCode <> "" Then
                ' The code and name filters match substrings. For example, "10" matches the codes
                ' E100 and X310.
                strSQL &= " and e.employeecode like '%' + @EmployeeCode + '%'"
                sqlComm.Parameters.Add("@EmployeeCode", SqlDbType.VarChar).Value = strEmployeeCode
            End If

            If strName <> "" Then
                strSQL &= " and e.employeename like '%' + @Name + '%'"
                sqlComm.Parameters.Add("@Name", SqlDbType.VarChar).Value = strName
            End If

            ' The filter named Location compares against ed.saleshierarchyid, the hierarchy node,
            ' not against ed.LocationId.
            If strLocation <> "" Then
                strSQL &= " and ed.saleshierarchyid = @Location"
                sqlComm.Parameters.Add("@Location", SqlDbType.VarChar).Value = strLocation
            End If

            If strReportingTo <> "" Then
                strSQL &= " and ed.reportingto = @ReportingTo"
                sqlComm.Parameters.Add("@ReportingTo", SqlDbType.VarChar).Value = strReportingTo
            End If

            If strMarital <> "" Then
                strSQL &= " and e.maritalstatus = @Marital"
                sqlComm.Parameters.Add("@Marital", SqlDbType.VarChar).Value = strMarital
            End If

            If strGender <> "" Then
                strSQL &= " and e.gender = @Gender"
                sqlComm.Parameters.Add("@Gender", SqlDbType.VarChar).Value = strGender
            End If


            ' Only details rows with a NULL todate are joined, so only the current assignment
            ' appears. The inner joins to gender code, designation (on DesigUID), line of
            ' business, hierarchy and attribute drop any employee missing one of them. The
            ' marital-status and manager joins are outer, so those fields may be empty.
            strSQL = " select e.EmployeeID , e.EmployeeCode, e.EmployeeName,e.CompanyID, isnull(e.DOB,'') as DOB, " & _
                     " e.gender as GenderID , cg.Code as Gender , e.maritalstatus as MaritalStatusID, " & _
                     " cm.Code as MaritalStatus, " & _
                     " isnull(e.Anniversary,'') as Anniversary, isnull(e.UserID,'') as Code, e.Password, isnull(e.DOJ,'') as DOJ, " & _
                     " isnull(e.ConfirmationDate,'') as ConfirmationDate, " & _
                     " ed.EmployeeDetailsID, ed.LOBID, lob.lobname as LOB, " & _
                     " cast( ed.Desiguid as varchar(50)) as Desiguid,ed.DesignationID,dg.desig_code  as Designation, dg.desig_name  as DesignationName," & _
                     " ed.saleshierarchyid as HierarchyID, " & _
                     " isnull(mh.marketinghierarchyname,'') + '(' + isnull(mh.marketinghierarchyCode,'') + ')'  as Hierarchy,mh.marketingattributeid as AttributeID, " & _
                     " ma.marketingattributename as Attribute, isnull(ed.reportingto,'') as ReportingToID, " & _
                     " isnull(e1.EmployeeName,'') + '(' + isnull(e1.EmployeeCode,'') + ')'  as ReportingTo, ed.FromDate, mh.ParentID " & _
                     " FROM cmsEmployee AS e INNER JOIN " & _
                     " cmsCode AS cg ON cg.CodeID = e.Gender LEFT OUTER JOIN " & _
                     " cmsCode AS cm ON cm.CodeID = e.MaritalStatus INNER JOIN " & _
                     " cmsEmployeeDetails AS ed ON e.EmployeeID = ed.EmployeeID and ed.todate is null INNER JOIN " & _
                     " Designation AS dg ON dg.DesignationID = ed.DesigUID INNER JOIN " & _
                     " comLineOfBusiness AS lob ON lob.LOBCODE = ed.LOBId AND dg.LobID = lob.LOBID INNER JOIN " & _
                     " cmsMarketingHierarchy AS mh ON mh.MarketingHierarchyID = ed.SalesHierarchyID INNER JOIN " & _
                     " cmsMarketingAttribute AS ma ON ma.MarketingAttributeID = mh.MarketingAttributeID LEFT OUTER JOIN " & _
                     " cmsEmployee AS e1 ON ed.ReportingTo = e1.EmployeeID " & _
                     " where e.Status = 'A' and e.CompanyID = @CompanyCode" _
                      & strSQL

            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            ' @CompanyCode is added last, after the optional parameters. Parameter order does not
            ' matter because each one is matched by name.
            sqlComm.Parameters.Add("@CompanyCode", SqlDbType.VarChar).Value = If(gStrCompanyCode, "")
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(dsFind, "find")
            cmdFind_Click = dsFind

        Catch excep As Exception
            cmdFind_Click = Nothing
            excError = excep
        End Try

        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()

        sqlconn = Nothing
        dacSystem = Nothing
        sqlComm = Nothing
        dsFind = Nothing
        sqlDA = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing

    End Function

    ''' <summary>
    ''' Returns the address rows of one employee in table cmsAddress, ordered by AddressTypeID, with
    ''' columns aliased toward the names the screen uses. Only SourceID is matched, not TableName or
    ''' SourceType.
    ''' </summary>
    Public Function flxList_DblClick(ByVal strEmployeeID As String) As DataSet

        Dim strSQL As String = ""
        Dim dsFlx As New DataSet
        Dim excError As System.Exception = Nothing

        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        Dim sqlComm As New SqlCommand
        Dim sqlDA As New SqlDataAdapter

        Try
            strSQL = " select AddressID, Address as Address1, address1 as Address2, CityID, StateID,"
            strSQL &= " CountryID, ZipCode, PHone1 as Phone,url as Fax, "
            strSQL &= " Phone2 as Mobile, Email from cmsaddress where sourceid = @EmployeeID order by AddressTypeID"


            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlComm.Parameters.Add("@EmployeeID", SqlDbType.VarChar).Value = If(strEmployeeID, "")
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(dsFlx, "cmsAddress")
            flxList_DblClick = dsFlx

        Catch excep As Exception
            flxList_DblClick = Nothing
            excError = excep
        End Try

        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()

        sqlconn = Nothing
        dacSystem = Nothing
        sqlComm = Nothing
        dsFlx = Nothing
        sqlDA = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing
    End Function

    ''' <summary>
    ''' Soft-deletes an employee by setting status 'D' inside a transaction. The find, reporting,
    ''' duplicate-count and HasParent queries all require status 'A', so a deleted employee drops
    ''' out of them while its details and address rows remain.
    ''' </summary>
    Public Function CmdDelete_Click(ByVal strEmployeeID As String) As String
        'Delete by updating the status 
        Dim strSQL As String = ""
        Dim excError As System.Exception = Nothing

        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        ' As in CmdSave_Click, BeginTransaction needs an already open connection and sits outside
        ' the Try.
        Dim sqlTrans As SqlTransaction = sqlconn.BeginTransaction
        Dim sqlComm As New SqlCommand

        Try
            strSQL = ""
            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = sqlTrans
            End With
            strSQL = " update cmsemployee set status = 'D' where employeeid = @EmployeeID" 'updating the status
            sqlComm.CommandText = strSQL
            sqlComm.Parameters.Add("@EmployeeID", SqlDbType.VarChar).Value = If(strEmployeeID, "")
            ' An unknown EmployeeID updates no rows, and the function still commits and reports
            ' success.
            sqlComm.ExecuteNonQuery()
            sqlTrans.Commit()
            CmdDelete_Click = "Data deleted successfully"

        Catch excep As Exception
            sqlTrans.Rollback()
            CmdDelete_Click = "Error"
            excError = excep
        End Try

        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()
        sqlconn = Nothing
        sqlTrans = Nothing
        dacSystem = Nothing
        sqlComm = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing
    End Function

    ''' <summary>
    ''' Returns "YES" when at least one active employee of the company and line of business sits at
    ''' the given hierarchy node with a non-empty ReportingTo. Otherwise it returns "NO".
    ''' </summary>
    Public Function HasParent(ByVal strDesignation As String, ByVal strLOB As String, ByVal gStrCompanyCode As String) As String

        Dim strSQL As String = ""
        Dim excError As System.Exception = Nothing

        Dim dacSystem As New DataBaseAccessSystem
        Dim sqlconn As SqlConnection = dacSystem.dbConnection
        Dim sqlComm As New SqlCommand
        Dim EmployeeCount As Integer

        Try
            strSQL = " select count(ed.EmployeeID) from cmsEmployee e "
            strSQL &= " inner join cmsEmployeeDetails ed on e.EmployeeID = ed.EmployeeID "
            strSQL &= " inner join cmsMarketingHierarchy m on ed.SalesHierarchyID = m.MarketingHierarchyID "
            ' The condition ReportingTo <> '' excludes both empty values and NULLs, because a NULL
            ' never satisfies the comparison.
            strSQL &= " where e.status = 'A' And ed.LOBID = @LOBID And ed.ReportingTo <> ''"
            ' The argument named strDesignation is compared with m.MarketingHierarchyID, so
            ' callers must pass a hierarchy node ID.
            strSQL &= " And e.CompanyID = @CompanyID And m.MarketingHierarchyID = @Designation"

            With sqlComm
                .Connection = sqlconn
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlComm.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = If(strLOB, "")
            sqlComm.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrCompanyCode, "")
            sqlComm.Parameters.Add("@Designation", SqlDbType.VarChar).Value = If(strDesignation, "")

            EmployeeCount = sqlComm.ExecuteScalar()

            ' For example, a count of 3 gives "YES" and a count of 0 gives "NO". On failure, the
            ' return value is replaced by the rethrown exception.
            If EmployeeCount > 0 Then
                HasParent = "YES"
            Else
                HasParent = "NO"
            End If
           
        Catch excep As Exception
            HasParent = Nothing
            excError = excep
        End Try

        If sqlconn.State = ConnectionState.Open Then sqlconn.Close()
        sqlconn = Nothing
        dacSystem = Nothing
        sqlComm = Nothing

        If Not excError Is Nothing Then
            Throw New ApplicationException(excError.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & excError.TargetSite.Name)
        End If
        excError = Nothing
    End Function

End Class
