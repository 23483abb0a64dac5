' Serves a sales hierarchy maintenance screen with SQL Server data access. Each function opens its
' own connection from DataBaseAccessSystem, runs parameterized queries, and returns either a
' DataSet of named tables or a status message string. The load, attribute, parent and find
' functions feed the screen's lists in order: lines of business and locations first, then a line
' of business's marketing attributes, then candidate parents at the attribute level directly
' below, and finally search results. CmdSave_Click and CmdDelete_Click run their checks and writes
' inside one transaction and report rule violations as message strings rather than exceptions.
' Every function ends the same way: it closes the connection, drops its references, and rethrows
' any captured error as an ApplicationException that carries the original message, the class name
' and the name of the method that raised it.
Option Strict Off
Option Explicit On


''' <summary>
''' Holds no fields, so no state is shared between calls and each function can be called on its own.
''' </summary>
Public Class dsSpSalesHierarchy

    ''' <summary>
    ''' Fills two tables for the screen's first display. "LOBFill" holds the company's active lines
    ''' of business that have at least one marketing attribute; the inner join plus distinct lists a
    ''' line of business with several attributes only once. "LocationFill" holds the company's
    ''' locations, sorted by name.
    ''' </summary>
    Function frmSpSalesHierarchy_Load(ByVal gStrComPanyID As String) As DataSet

        Dim StrQuery As String = ""
        Dim DsCmsSalesHierarchy As New DataSet()
        Dim Exception As System.Exception = Nothing
        Dim dbaccess As New DataBaseAccessSystem()
        Dim Connection As System.Data.SqlClient.SqlConnection = dbaccess.dbConnection()
        Dim DaCmsSalesHierarchy As New System.Data.SqlClient.SqlCommand
        Dim Adapter As New System.Data.SqlClient.SqlDataAdapter
        Try

            StrQuery = " select distinct cmsMarketingAttribute.LOBID, comlineofbusiness.LobName"
            StrQuery = StrQuery & " from cmsMarketingAttribute inner join comlineofbusiness"
            StrQuery = StrQuery & " on cmsMarketingAttribute.lobid = comlineofbusiness.lobcode"
            StrQuery = StrQuery & " where comlineofbusiness.lob_active = 'Y' and comlineofbusiness.CompanyID = @CompanyID order by lobname"
            ' The parameter stays on the command, so the second query's @CompanyID reuses this
            ' value without being added again.
            DaCmsSalesHierarchy.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrComPanyID
            With DaCmsSalesHierarchy
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                Adapter.SelectCommand = DaCmsSalesHierarchy
                ' SqlDataAdapter.Fill opens the connection itself if it is closed and leaves it in
                ' the state it found it.
                Adapter.Fill(DsCmsSalesHierarchy, "LOBFill")
            End With

            ' LocationID is cast to text so these values have the same string form as the
            ' LocationID column that cmdFind_Click returns, which uses the same cast.
            StrQuery = " select cast(LocationID as varchar(100)) as LocationID, Name as LocationName from comLocMstr where companyid = @CompanyID order by name"
            With DaCmsSalesHierarchy
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                Adapter.SelectCommand = DaCmsSalesHierarchy
                Adapter.Fill(DsCmsSalesHierarchy, "LocationFill")
            End With

            ' Assigning to the function name only sets the return value. Execution continues, so
            ' the cleanup and rethrow below still run.
            frmSpSalesHierarchy_Load = DsCmsSalesHierarchy
        Catch ex As Exception
            frmSpSalesHierarchy_Load = Nothing
            Exception = ex
        End Try
        ' The Catch only records the exception, so this cleanup runs on both the success path and
        ' the failure path.
        If Connection.State = ConnectionState.Open Then Connection.Close()
        Connection = Nothing
        dbaccess = Nothing
        DaCmsSalesHierarchy = Nothing
        ' Setting the variable to Nothing clears only the local reference; the DataSet already
        ' assigned as the return value is still returned.
        DsCmsSalesHierarchy = Nothing
        Adapter = Nothing
        If Not Exception Is Nothing Then
            ' The message reads as the original text, a line break, then "dsSpSalesHierarchy:"
            ' followed by the name of the method that threw. That method may be inside the data
            ' library rather than in this class.
            Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        Else
            Exception = Nothing
        End If
    End Function

    ''' <summary>
    ''' Lists the marketing attributes for one line of business and company into "AttributeFill".
    ''' The query has no ordering clause, so rows come back in whatever order the server returns
    ''' them.
    ''' </summary>
    Function cmdViewAttribute_Click(ByVal strLOBselected As String, ByVal gStrCompCode As String) As DataSet
        Dim StrQuery As String = ""
        Dim DsAttribute As New DataSet()
        Dim Exception As System.Exception = Nothing
        Dim dbaccess As New DataBaseAccessSystem()
        Dim Connection As System.Data.SqlClient.SqlConnection = dbaccess.dbConnection()
        Dim DaCmsSalesHierarchy As New System.Data.SqlClient.SqlCommand
        Dim Adapter As New System.Data.SqlClient.SqlDataAdapter

        Try
            StrQuery = " select ma.MarketingAttributeID, ma.MarketingAttributeName " & _
                        " from cmsMarketingAttribute ma where " & _
                        " ma.lobid = @LobID and ma.companyid = @CompanyID"
            DaCmsSalesHierarchy.Parameters.Add("@LobID", SqlDbType.VarChar).Value = strLOBselected
            DaCmsSalesHierarchy.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrCompCode

            With DaCmsSalesHierarchy
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                Adapter.SelectCommand = DaCmsSalesHierarchy
                Adapter.Fill(DsAttribute, "AttributeFill")
            End With

            cmdViewAttribute_Click = DsAttribute
        Catch ex As Exception
            cmdViewAttribute_Click = Nothing
            Exception = ex
        End Try
        If Connection.State = ConnectionState.Open Then Connection.Close()
        Connection = Nothing
        dbaccess = Nothing
        DaCmsSalesHierarchy = Nothing
        DsAttribute = Nothing
        Adapter = Nothing
        If Not Exception Is Nothing Then
            Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        Else
            Exception = Nothing
        End If
    End Function

    ''' <summary>
    ''' Lists candidate parents for an entry at the selected attribute. It first looks up the
    ''' attribute's line of business, then returns in "ParentFill" the entries whose attribute ID is
    ''' exactly one lower within that line of business. For example, selecting attribute 7 lists the
    ''' entries under attribute 6.
    ''' </summary>
    Function cmdViewParent_Click(ByVal strAttributeSelected As String) As DataSet
        Dim StrQuery As String = ""
        Dim DsParent As New DataSet()
        Dim Exception As System.Exception = Nothing
        Dim dbaccess As New DataBaseAccessSystem()
        Dim Connection As System.Data.SqlClient.SqlConnection = dbaccess.dbConnection()
        Dim DaCmsSalesHierarchy As New System.Data.SqlClient.SqlCommand
        Dim Adapter As New System.Data.SqlClient.SqlDataAdapter
        Try

            StrQuery = "select lobid from cmsmarketingattribute where marketingattributeid = @AttributeID"
            DaCmsSalesHierarchy.Parameters.Add("@AttributeID", SqlDbType.VarChar).Value = strAttributeSelected

            DaCmsSalesHierarchy.CommandText = StrQuery
            DaCmsSalesHierarchy.CommandType = CommandType.Text
            DaCmsSalesHierarchy.Connection = Connection
            ' ExecuteScalar needs an open connection. If the attribute ID has no row, it returns
            ' Nothing, ToString raises an error, and that error ends in the rethrow below.
            Dim strlobid As String = DaCmsSalesHierarchy.ExecuteScalar.ToString

            ' ParentName is built as "Name(Code)", and a null part becomes empty. For example,
            ' name "North" with a null code gives "North()".
            StrQuery = " select marketinghierarchyid as ParentID, isnull(marketinghierarchyname,'') + '(' +  isnull(marketinghierarchyCode,'') + ')' as ParentName "
            StrQuery &= " from cmsmarketinghierarchy inner join cmsmarketingattribute "
            StrQuery &= " on cmsmarketinghierarchy.marketingattributeid = cmsmarketingattribute.marketingattributeid"
            ' SQL Server converts the varchar parameter to a number for the subtraction, so "7"
            ' becomes 6; a non-numeric ID makes the query fail. @AttributeID is still on the
            ' command from the first query.
            StrQuery &= " where cmsmarketinghierarchy.marketingattributeid = @AttributeID - 1 and lobid = @LobID order by  marketinghierarchyname "
            DaCmsSalesHierarchy.Parameters.Add("@LobID", SqlDbType.VarChar).Value = strlobid
            With DaCmsSalesHierarchy
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                Adapter.SelectCommand = DaCmsSalesHierarchy
                Adapter.Fill(DsParent, "ParentFill")
            End With

            cmdViewParent_Click = DsParent
        Catch ex As Exception
            cmdViewParent_Click = Nothing
            Exception = ex
        End Try
        If Connection.State = ConnectionState.Open Then Connection.Close()
        Connection = Nothing
        dbaccess = Nothing
        DaCmsSalesHierarchy = Nothing
        DsParent = Nothing
        Adapter = Nothing
        If Not Exception Is Nothing Then
            Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        Else
            Exception = Nothing
        End If
    End Function

    ''' <summary>
    ''' Searches the company's hierarchy entries and returns each one with its attribute, line of
    ''' business, parent display name and location. Every non-empty filter argument appends an AND
    ''' clause with its own parameter, and an empty string skips that filter. Results go into table
    ''' "find", sorted by hierarchy name.
    ''' </summary>
    Function cmdFind_Click(ByVal strLOBID As String, ByVal strAttributeID As String, ByVal strCode As String, ByVal strHierarchyName As String, ByVal strParent As String, ByVal strLocation As String, ByVal gStrCompanyCode As String) As DataSet
        Dim StrQuery As String = ""
        Dim DsFind As New DataSet()
        Dim Exception As System.Exception = Nothing
        Dim dbaccess As New DataBaseAccessSystem()
        Dim Connection As System.Data.SqlClient.SqlConnection = dbaccess.dbConnection()
        Dim DaCmsSalesHierarchy As New System.Data.SqlClient.SqlCommand
        Dim Adapter As New System.Data.SqlClient.SqlDataAdapter

        Try
            StrQuery = " SELECT m.LOBID, m.MarketingAttributeID, m.MarketingAttributeName, c.MarketingHierarchyID,"
            StrQuery &= " c.MarketingHierarchyCode, c.MarketingHierarchyName,comLineOfBusiness.lobname, "
            StrQuery &= " ISNULL(c.ParentID, '') AS ParentID, isnull(p.marketinghierarchyname,'') + '(' +  isnull(p.marketinghierarchyCode,'') + ')' AS ParentName, "
            StrQuery &= " CAST(c.LocationID AS varchar(100)) AS LocationID, l.Name AS LocationName "
            ' The outer joins keep entries that have no parent or no location. For those,
            ' ParentName comes out as "()" and LocationName is null.
            StrQuery &= " FROM cmsMarketingHierarchy AS c LEFT OUTER JOIN "
            StrQuery &= " cmsMarketingHierarchy AS p ON c.ParentID = p.MarketingHierarchyID INNER JOIN "
            StrQuery &= " cmsMarketingAttribute AS m ON c.MarketingAttributeID = m.MarketingAttributeID left outer JOIN "
            StrQuery &= " comLocMstr AS l ON l.LocationID = c.LocationID INNER JOIN "
            ' This inner join drops any entry whose attribute's line of business has no row with a
            ' matching company code.
            StrQuery &= " comLineOfBusiness ON m.LOBID = comLineOfBusiness.LOBCODE AND m.CompanyID = comLineOfBusiness.COMPANYCODE "
            StrQuery = StrQuery & " where m.companyid = @CompanyID"
            DaCmsSalesHierarchy.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrCompanyCode

            ' Each filter below follows the same pattern, so adding a filter means appending both
            ' the clause and its parameter inside the same If.
            If strLOBID <> "" Then
                StrQuery = StrQuery & " and m.lobid  = @LobID"
                DaCmsSalesHierarchy.Parameters.Add("@LobID", SqlDbType.VarChar).Value = strLOBID
            End If
            If strAttributeID <> "" Then
                StrQuery = StrQuery & " and c.marketingattributeid = @AttributeID"
                DaCmsSalesHierarchy.Parameters.Add("@AttributeID", SqlDbType.VarChar).Value = strAttributeID
            End If
            If strCode <> "" Then
                ' This is a substring match: code "N1" matches "AN12". Percent or underscore
                ' characters in the input also act as LIKE wildcards.
                StrQuery = StrQuery & " and c.marketinghierarchycode like '%' + @Code + '%'"
                DaCmsSalesHierarchy.Parameters.Add("@Code", SqlDbType.VarChar).Value = strCode
            End If
            If strHierarchyName <> "" Then
                StrQuery = StrQuery & " and c.marketinghierarchyname like '%' + @HierarchyName + '%'"
                DaCmsSalesHierarchy.Parameters.Add("@HierarchyName", SqlDbType.VarChar).Value = strHierarchyName
            End If
            If strParent <> "" Then
                ' Parent and location filters need an exact match, unlike the code and name
                ' filters.
                StrQuery = StrQuery & " and c.parentid = @ParentID"
                DaCmsSalesHierarchy.Parameters.Add("@ParentID", SqlDbType.VarChar).Value = strParent
            End If
            If strLocation <> "" Then
                StrQuery = StrQuery & " and c.LocationID = @LocationID"
                DaCmsSalesHierarchy.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocation
            End If

            StrQuery &= " Order by c.MarketingHierarchyName"

            With DaCmsSalesHierarchy
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                Adapter.SelectCommand = DaCmsSalesHierarchy
                Adapter.Fill(DsFind, "find")
            End With

            cmdFind_Click = DsFind
        Catch ex As Exception
            cmdFind_Click = Nothing
            Exception = ex
        End Try
        If Connection.State = ConnectionState.Open Then Connection.Close()
        Connection = Nothing
        dbaccess = Nothing
        DaCmsSalesHierarchy = Nothing
        DsFind = Nothing
        Adapter = Nothing
        If Not Exception Is Nothing Then
            Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        Else
            Exception = Nothing
        End If
    End Function

    ''' <summary>
    ''' Saves the first row of table "cmsMarketingHierarchy" in dstFlx. A null MarketingHierarchyID
    ''' inserts a new entry with a freshly allocated ID; otherwise the existing entry is updated. It
    ''' returns a success message or a duplicate code or duplicate name message; unexpected errors
    ''' roll back and are rethrown. All reads and writes share one transaction.
    ''' </summary>
    Function CmdSave_Click(ByVal dstFlx As DataSet) As String
        Dim strQuery As String = ""
        Dim Connection As System.Data.SqlClient.SqlConnection
        Dim Exception As System.Exception = Nothing
        Dim dbaccess As New DataBaseAccessSystem()
        Connection = dbaccess.dbConnection()
        ' BeginTransaction requires an open connection, so this relies on dbConnection returning
        ' one already open. Every command on this connection must also carry Trans, which is set
        ' just below.
        Dim Trans As System.Data.SqlClient.SqlTransaction = Connection.BeginTransaction()
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Try

            With cmd
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = Trans
            End With


            ' Only row 0 is saved. An empty table raises an error here, which is caught, rolled
            ' back and rethrown.
            Dim DRowListView As DataRow = dstFlx.Tables("cmsMarketingHierarchy").Rows(0)

            strQuery = "select lobid from cmsmarketingattribute where marketingattributeid = @MarketingAttributeID"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@MarketingAttributeID", SqlDbType.VarChar).Value = DRowListView("MarketingAttributeID").ToString()
            cmd.CommandText = strQuery
            cmd.CommandType = CommandType.Text
            cmd.Connection = Connection
            ' The line of business found here scopes the duplicate name check further down.
            Dim strlobid As String = cmd.ExecuteScalar.ToString

            ' Parameters are not cleared, so the @MarketingAttributeID added above is reused for
            ' this lookup.
            strQuery = "select CompanyID from cmsmarketingattribute where marketingattributeid = @MarketingAttributeID"
            cmd.CommandText = strQuery
            cmd.CommandType = CommandType.Text
            cmd.Connection = Connection
            Dim strComId As String = cmd.ExecuteScalar.ToString

            ' Duplicate code check, scoped to the same code, company, attribute and location. For
            ' example, an "N1" at location 3 under attribute 5 blocks another "N1" at location 3
            ' under attribute 5, but not one at location 4.
            strQuery = " select count(*) from cmsmarketinghierarchy MH"
            strQuery &= " Inner Join cmsmarketingAttribute MA"
            strQuery &= " on MH.marketingattributeid = MA.marketingattributeid"
            strQuery = strQuery & " where marketinghierarchycode = @MarketingHierarchyCode"
            strQuery &= " AND MA.CompanyID = @CompanyID"
            strQuery &= " AND MH.marketingattributeid=@MarketingAttributeID"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@MarketingHierarchyCode", SqlDbType.VarChar).Value = DRowListView("MarketingHierarchyCode").ToString()
            cmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = strComId
            cmd.Parameters.Add("@MarketingAttributeID", SqlDbType.VarChar).Value = DRowListView("MarketingAttributeID").ToString()
            ' On an update, the entry's own row is excluded, so saving without changing the code
            ' does not count the entry against itself.
            If Not IsDBNull(DRowListView("MarketingHierarchyID")) Then
                strQuery = strQuery & " And  MH.MarketingHierarchyID <> @MarketingHierarchyID"
                cmd.Parameters.Add("@MarketingHierarchyID", SqlDbType.VarChar).Value = DRowListView("MarketingHierarchyID").ToString()
            End If

            strQuery = strQuery & " and locationID = @LocationID "
            cmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = DRowListView("locationID").ToString()
            cmd.CommandText = strQuery
            ' The count comes back as an Object and is compared late-bound, which Option Strict
            ' Off allows.
            If cmd.ExecuteScalar > 0 Then
                CmdSave_Click = "Sorry! This code already exists. Please choose another code "
                Trans.Rollback()
                ' Exit Try skips the Commit and goes straight to cleanup. The Catch does not run,
                ' so the message is kept and no exception is raised.
                Exit Try
            End If

            ' Duplicate name check, scoped by company, line of business, attribute and location.
            ' It needs an exact name match, unlike the LIKE search in cmdFind_Click.
            strQuery = " select count(*) from cmsmarketinghierarchy MH inner join cmsmarketingattribute MA"
            strQuery = strQuery & " on MH.marketingattributeid = MA.marketingattributeid "
            strQuery = strQuery & " where CompanyID = @CompanyID "
            strQuery = strQuery & " and lobid = @LobID "
            strQuery = strQuery & " AND MH.marketingattributeid=@MarketingAttributeID"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = strComId
            cmd.Parameters.Add("@LobID", SqlDbType.VarChar).Value = strlobid
            cmd.Parameters.Add("@MarketingAttributeID", SqlDbType.VarChar).Value = DRowListView("MarketingAttributeID").ToString()
            If Not IsDBNull(DRowListView("MarketingHierarchyID")) Then
                strQuery = strQuery & " And  MH.MarketingHierarchyID <> @MarketingHierarchyID"
                cmd.Parameters.Add("@MarketingHierarchyID", SqlDbType.VarChar).Value = DRowListView("MarketingHierarchyID").ToString()
            End If
            strQuery = strQuery & " and MarketingHierarchyName = @MarketingHierarchyName "
            strQuery = strQuery & " and locationID = @LocationID "
            cmd.Parameters.Add("@MarketingHierarchyName", SqlDbType.VarChar).Value = DRowListView("MarketingHierarchyName").ToString()
            cmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = DRowListView("locationID").ToString()
            cmd.CommandText = strQuery
            If cmd.ExecuteScalar > 0 Then
                CmdSave_Click = "Sorry! This Name already exists. Please choose another Name "
                Trans.Rollback()
                Exit Try
            End If


            Dim StrMarketingHierarchyID As String
            Dim StrParentID As String
            If IsDBNull(DRowListView("MarketingHierarchyID")) Then

                cmd.Parameters.Clear()
                ' The ID comes from a per-table counter that is incremented and then read inside
                ' the transaction. The update keeps the counter row locked until commit or
                ' rollback, so concurrent saves cannot read the same value, and a rollback undoes
                ' the increment.
                strQuery = " update cmsPKGeneration set fieldcounter = fieldcounter + 1 where tablename = 'cmsMarketingHierarchy'"
                cmd.CommandText = strQuery
                cmd.ExecuteNonQuery()
                cmd.CommandText = " select fieldcounter  from cmsPKGeneration where tablename = 'cmsMarketingHierarchy' "
                ' Worked example: a counter of 41 becomes 42, and the new entry gets ID "42".
                StrMarketingHierarchyID = CStr(cmd.ExecuteScalar)

                If DRowListView("ParentID") = "" Then
                    ' An empty ParentID is stored as a database NULL, so top-level entries have
                    ' no parent value.
                    StrParentID = Nothing
                Else
                    StrParentID = DRowListView("ParentID")
                End If


                strQuery = " insert into cmsmarketinghierarchy(MarketingHierarchyID, MarketingHierarchyCode, MarketingHierarchyName, ParentID, "
                strQuery = strQuery & " MarketingAttributeID, Status, Sysdate, PoolID, LocationID) values "
                ' Status 'A' marks the entry as active, which the delete checks look for. Sysdate
                ' is taken from the server clock.
                strQuery = strQuery & " (@MarketingHierarchyID, @MarketingHierarchyCode, @MarketingHierarchyName, @ParentID , @MarketingAttributeID, 'A', getdate(), 'null', @LocationID) "

                cmd.Parameters.Clear()
                cmd.CommandText = strQuery
                cmd.Parameters.Add("@MarketingHierarchyID", SqlDbType.VarChar).Value = StrMarketingHierarchyID
                cmd.Parameters.Add("@MarketingHierarchyCode", SqlDbType.VarChar).Value = DRowListView("MarketingHierarchyCode")
                cmd.Parameters.Add("@MarketingHierarchyName", SqlDbType.VarChar).Value = DRowListView("MarketingHierarchyName")
                cmd.Parameters.Add("@ParentID", SqlDbType.VarChar).Value = IIf(StrParentID Is Nothing, DBNull.Value, StrParentID)
                cmd.Parameters.Add("@MarketingAttributeID", SqlDbType.VarChar).Value = DRowListView("MarketingAttributeID")
                cmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = DRowListView("LocationID")

                cmd.ExecuteNonQuery()
            Else
                ' Applies the same empty-parent rule as the insert path, so an update can also
                ' move an entry to the top level.
                If DRowListView("ParentID") = "" Then
                    StrParentID = Nothing
                Else
                    StrParentID = DRowListView("ParentID")
                End If

                StrMarketingHierarchyID = DRowListView("MarketingHierarchyID")

                strQuery = "update cmsmarketinghierarchy set MarketingHierarchyCode = @MarketingHierarchyCode,"
                strQuery = strQuery & " MarketingHierarchyName = @MarketingHierarchyName, "
                ' The update leaves MarketingAttributeID and Status unchanged; only code, name,
                ' location and parent can be edited.
                strQuery = strQuery & "  LocationID = @LocationID, ParentID=@ParentID where MarketingHierarchyID = @MarketingHierarchyID"

                cmd.Parameters.Clear()
                cmd.CommandText = strQuery
                cmd.Parameters.Add("@MarketingHierarchyCode", SqlDbType.VarChar).Value = DRowListView("MarketingHierarchyCode")
                cmd.Parameters.Add("@MarketingHierarchyName", SqlDbType.VarChar).Value = DRowListView("MarketingHierarchyName")
                cmd.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = DRowListView("LocationID")
                cmd.Parameters.Add("@MarketingHierarchyID", SqlDbType.VarChar).Value = StrMarketingHierarchyID
                cmd.Parameters.Add("@ParentID", SqlDbType.VarChar).Value = IIf(StrParentID Is Nothing, DBNull.Value, StrParentID)
                cmd.ExecuteNonQuery()

            End If

            DRowListView = Nothing
            ' The commit is reached only when both duplicate checks pass and the write succeeds.
            Trans.Commit()
            CmdSave_Click = "Data saved sucessfully"
        Catch ex As Exception
            ' Any failure after BeginTransaction undoes the counter increment and the write
            ' together.
            Trans.Rollback()
            CmdSave_Click = "Error"
            Exception = ex
        End Try
        If Connection.State = ConnectionState.Open Then Connection.Close()
        Connection = Nothing
        Trans = Nothing
        dbaccess = Nothing
        cmd = Nothing
        If Not Exception Is Nothing Then
            Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        Else
            Exception = Nothing
        End If
    End Function

    ''' <summary>
    ''' Deletes an entry by setting its status to 'D'. The delete is refused with a message if the
    ''' entry has active descendants or active employees with an open assignment. The message is
    ''' returned after cleanup; if an error occurs, an exception is thrown instead.
    ''' </summary>
    Function CmdDelete_Click(ByVal strMarketingHierarchyID As String) As String

        Dim strQuery As String = ""
        Dim Exception As System.Exception = Nothing
        Dim Connection As System.Data.SqlClient.SqlConnection
        Dim dbaccess As New DataBaseAccessSystem()
        Connection = dbaccess.dbConnection()
        Dim Trans As System.Data.SqlClient.SqlTransaction = Connection.BeginTransaction()
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim intEmployeeID As Integer
        Dim message As String
        Try
            strQuery = ""
            With cmd
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Transaction = Trans
            End With
            strQuery = " select count(*) from cmsmarketinghierarchy where ',' + hierarchypath "
            ' Any active entry whose hierarchy path contains this ID as a whole comma-separated
            ' element counts as a child. For example, ID 12 matches path "3,12,45," but ID 2 does
            ' not. The entry itself is excluded.
            strQuery = strQuery & " like '%,' + @MarketingHierarchyID + ',%' and marketinghierarchyid <> @MarketingHierarchyID"
            strQuery = strQuery & " And Status='A'"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@MarketingHierarchyID", SqlDbType.VarChar).Value = strMarketingHierarchyID
            cmd.CommandText = strQuery
            If cmd.ExecuteScalar > 0 Then
                message = "Sorry! Cannot delete this entry. This is a parent entry. You would need to delete its children first "
                Trans.Rollback()
                Exit Try
            End If

            ' Counts active employees whose detail row points to this entry and has no end date
            ' (Todate is null). Assignments that have already ended do not block the delete.
            strQuery = " select count(*) FROM  cmsEmployee AS E INNER JOIN "
            strQuery &= " cmsEmployeeDetails AS ED ON E.EmployeeID = ED.EmployeeID INNER JOIN"
            strQuery &= " cmsMarketingHierarchy AS MH ON ED.SalesHierarchyID = MH.MarketingHierarchyID"
            strQuery = strQuery & " where MH.marketinghierarchyID = @MarketingHierarchyID "
            strQuery = strQuery & " And MH.Status='A' "
            strQuery = strQuery & " and   (E.Status = 'A') "
            strQuery = strQuery & " AND (ED.Todate IS NULL) "


            cmd.Parameters.Clear()
            cmd.Parameters.Add("@MarketingHierarchyID", SqlDbType.VarChar).Value = strMarketingHierarchyID
            cmd.CommandText = strQuery
            If cmd.ExecuteScalar > 0 Then
                message = "Sorry! Cannot delete this entry. Employee Are Assocated with this entry  "
                Trans.Rollback()
                Exit Try
            End If

            If intEmployeeID = 0 Then
                ' The row stays in the table with status 'D'. The child check counts only
                ' Status='A', so a deleted child no longer blocks deleting its parent.
                strQuery = "update cmsmarketinghierarchy set status ='D'"
                strQuery = strQuery & " where marketinghierarchyid = @MarketingHierarchyID"
                cmd.Parameters.Clear()
                cmd.CommandText = strQuery
                cmd.Parameters.Add("@MarketingHierarchyID", SqlDbType.VarChar).Value = strMarketingHierarchyID
                cmd.ExecuteNonQuery()
                ' The commit happens only here, after both refusal checks have passed.
                Trans.Commit()
                message = "Data deleted successfully"
            Else
            End If

        Catch ex As Exception
            Trans.Rollback()
            message = "Error"
            Exception = ex
        End Try
        If Connection.State = ConnectionState.Open Then Connection.Close()
        Connection = Nothing
        Trans = Nothing
        dbaccess = Nothing
        cmd = Nothing
        If Not Exception Is Nothing Then
            Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        Else
            Exception = Nothing
        End If
        ' The message is assigned after cleanup, so both refusal messages and the success message
        ' reach the caller.
        CmdDelete_Click = message
    End Function

    ''' <summary>
    ''' Returns "YES" when the attribute level directly below (attribute ID minus one) in the same
    ''' line of business already has at least one hierarchy entry, and "NO" otherwise. It uses the
    ''' same joins and condition as cmdViewParent_Click, so "YES" means that parent list would not
    ''' be empty.
    ''' </summary>
    Function HasParent(ByVal strAttributeSelected As String) As String
        Dim StrQuery As String = ""
        Dim Exception As System.Exception = Nothing
        Dim dbaccess As New DataBaseAccessSystem()
        Dim Connection As System.Data.SqlClient.SqlConnection = dbaccess.dbConnection()
        Dim DaCmsSalesHierarchy As New System.Data.SqlClient.SqlCommand
        Try
            Dim intHasChild As Integer
            StrQuery = "select lobid from cmsmarketingattribute where marketingattributeid = @AttributeID"
            DaCmsSalesHierarchy.Parameters.Add("@AttributeID", SqlDbType.VarChar).Value = strAttributeSelected
            DaCmsSalesHierarchy.CommandText = StrQuery
            DaCmsSalesHierarchy.CommandType = CommandType.Text
            DaCmsSalesHierarchy.Connection = Connection
            Dim strLob As String = DaCmsSalesHierarchy.ExecuteScalar.ToString

            StrQuery = " select count(*)"
            StrQuery &= " from cmsmarketinghierarchy inner join cmsmarketingattribute "
            StrQuery &= " on cmsmarketinghierarchy.marketingattributeid = cmsmarketingattribute.marketingattributeid"
            StrQuery &= " where cmsmarketinghierarchy.marketingattributeid = @AttributeID - 1 and lobid = @LobID "
            ' @AttributeID is still on the command from the lookup above and is reused in the
            ' count query.
            DaCmsSalesHierarchy.Parameters.Add("@LobID", SqlDbType.VarChar).Value = strLob

            With DaCmsSalesHierarchy
                .Connection = Connection
                .CommandType = CommandType.Text
                .CommandText = StrQuery

            End With

            ' CInt converts the count that ExecuteScalar returns as an Object; count(*) always
            ' yields a row, so the value is never Nothing.
            intHasChild = CInt(DaCmsSalesHierarchy.ExecuteScalar)
            If intHasChild > 0 Then
                HasParent = "YES"
            Else
                HasParent = "NO"
            End If
        Catch ex As Exception
            HasParent = Nothing
            Exception = ex
        End Try
        If Connection.State = ConnectionState.Open Then Connection.Close()
        Connection = Nothing
        dbaccess = Nothing
        DaCmsSalesHierarchy = Nothing
        If Not Exception Is Nothing Then
            Throw New System.ApplicationException(Exception.Message & vbCrLf & TypeName(Me) & ":" & Exception.TargetSite.Name)
        Else
            Exception = Nothing
        End If
    End Function


End Class
