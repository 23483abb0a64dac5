' Backs a designation-maintenance screen with SQL Server queries: it lists lines of business and
' their designations, searches designations by optional filters, saves one designation as an
' insert or update, soft-deletes by ID, and lists the marketing attributes of one line of
' business. Each method creates its own DataBaseAccessSystem, takes a connection from it and
' builds parameterised text commands, so the methods share no state and need no call order. All of
' them handle errors the same way: the exception is held in objEx, the connection is closed, and
' an ApplicationException is thrown carrying the message, the class name and the failing method's
' name. Saves and deletes run inside a transaction; the reads do not.
Imports System.Data.SqlClient
Public Class dsSpDesignation

    Public Function frmDesignation_Load(ByVal gStrComPanyID As String) As DataSet

        Dim strSQL As String = ""
        Dim dstReturn As New DataSet
        Dim objEx As Exception = Nothing
        Dim dbAccess As New DataBaseAccessSystem()
        Dim con As SqlConnection = dbAccess.dbConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter

        Try
            ' Active lines of business that are not the company LOB, with the ID cast to a string
            ' column. A Nothing company ID is sent as an empty string, which matches no row rather
            ' than failing.
            strSQL = "select cast(lobid as varchar(100)) as LobID, LobName AS LobName from comLineOfBusiness where CompanyID = @CompanyID And ISCOMPANYLOB <> 'Y' And lob_active = 'Y' Order by LobName"
            cmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrComPanyID, "")

            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            da.SelectCommand = cmd
            da.Fill(dstReturn, "Division")

            ' The parameter collection is not cleared, so the @CompanyID value added for the first
            ' query is reused by this second query on the same command.
            strSQL = "select cast(l.lobid as varchar(100)) as LobID,l.lobname, d.Desig_Code, d.Desig_Name " & _
                     "from Designation d inner join comLineOfBusiness l on d.lobid = l.lobid " & _
                     "where l.CompanyID = @CompanyID"

            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            da.SelectCommand = cmd
            da.Fill(dstReturn, "Designation")

            ' Returns a DataSet with two tables, "Division" and "Designation". The second table
            ' lists designations across all lines of the company, including deleted ones, with no
            ' IsDeleted filter.
            frmDesignation_Load = dstReturn

        Catch ex As Exception
            ' The caller never actually receives Nothing here, because the stored exception is
            ' rethrown after cleanup.
            frmDesignation_Load = Nothing

            dstReturn = Nothing
            objEx = ex
        End Try

        If con.State = ConnectionState.Open Then
            con.Close()
        End If
        con = Nothing
        dbAccess = Nothing
        cmd = Nothing
        ' Clearing the local does not affect the DataSet already assigned as the function's
        ' result.
        dstReturn = Nothing
        da = Nothing
        If Not objEx Is Nothing Then
            ' The wrapper keeps the original message and the name of the method where it failed,
            ' so callers see one exception type from every method.
            Throw New ApplicationException(objEx.Message & vbNewLine & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function

    Public Function frmDesignationCmdFind_Click(ByVal strDivision As String, ByVal strCode As String, ByVal strName As String, ByVal gStrComPanyID As String) As DataSet

        Dim strSQL As String = ""
        Dim strWhere As String = ""
        Dim dstReturn As New DataSet
        Dim objEx As Exception = Nothing
        Dim dbAccess As New DataBaseAccessSystem()
        Dim con As SqlConnection = dbAccess.dbConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter

        Try

            ' Comparing a Nothing string with "" is True in VB, so a Nothing filter is skipped
            ' just like an empty one. All filters are exact matches, not patterns.
            If Not strDivision = "" Then
                strWhere = strWhere & " and l.lobid = @LobID "
                cmd.Parameters.Add("@LobID", SqlDbType.VarChar).Value = strDivision
            End If

            If Not strCode = "" Then
                strWhere = strWhere & " and d.Desig_Code = @DesigCode "
                cmd.Parameters.Add("@DesigCode", SqlDbType.VarChar).Value = strCode
            End If

            If Not strName = "" Then
                strWhere = strWhere & " and d.Desig_Name = @DesigName "
                cmd.Parameters.Add("@DesigName", SqlDbType.VarChar).Value = strName
            End If

            If Not strWhere = "" Then
                ' Each clause starts with " and", so dropping the first four characters leaves a
                ' valid condition. Example: division "X" and name "Mgr" give " where  l.lobid =
                ' @LobID  and d.Desig_Name = @DesigName ".
                strWhere = " where " & strWhere.Substring(4, strWhere.Length - 4)
            End If

            Dim strCommon As String = ""
            strCommon = strWhere

            strSQL = "select cast(d.designationid as varchar(100)) as designationid, cast(l.lobid as varchar(100)) as LobID,l.lobname, d.Desig_Code, d.Desig_Name, d.AttributeID, "
            strSQL = strSQL & " m.MarketingAttributeCode as AttributeCode, m.MarketingAttributeName as AttributeName from Designation d inner join "
            strSQL = strSQL & " comLineOfBusiness l on d.lobid = l.lobid inner join cmsMarketingAttribute m on l.LOBCODE = m.lobid and l.COMPANYCODE = m.CompanyID and d.AttributeID = m.MarketingAttributeID "
            ' This text lands after the last ON condition, so the company and not-deleted tests
            ' join the marketing-attribute ON clause rather than the WHERE. With an empty company
            ' ID neither test is added, so deleted designations of every company can appear.
            If Not gStrComPanyID = "" Then
                strSQL = strSQL & " and l.CompanyID = @CompanyID and d.IsDeleted <> 'Y'"
                cmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrComPanyID
            End If
            strSQL = strSQL & strCommon & " Order by l.lobname "

            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            da.SelectCommand = cmd
            da.Fill(dstReturn, "DesigFind")

            frmDesignationCmdFind_Click = dstReturn

        Catch ex As Exception
            frmDesignationCmdFind_Click = Nothing

            objEx = ex
        End Try

        If con.State = ConnectionState.Open Then
            con.Close()
        End If
        con = Nothing
        dbAccess = Nothing
        cmd = Nothing
        dstReturn = Nothing
        da = Nothing
        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbNewLine & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function


    Public Function frmDesignationCmdSave_Click(ByVal dstFlx As DataSet) As String

        Dim strSQL As String = ""
        Dim intRowCount As Integer
        Dim strMessage As String
        Dim objEx As Exception = Nothing
        Dim dbAccess As New DataBaseAccessSystem()
        Dim con As SqlConnection = dbAccess.dbConnection
        ' BeginTransaction sits outside the Try, so a failure to start the transaction escapes
        ' without the ApplicationException wrapping or the connection cleanup below.
        Dim tran As SqlTransaction = con.BeginTransaction()
        Dim strNewDesigID As String
        Dim cmd As New SqlCommand
        intRowCount = 0

        Try
            strSQL = ""
            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = tran
            End With

            ' Only the first row of "DesigTable" is saved. A missing or empty DesignationID
            ' selects the insert path; any other value selects the update path.
            Dim drRowDesig As DataRow = dstFlx.Tables("DesigTable").Rows(0)

            If IsDBNull(drRowDesig("DesignationID")) OrElse drRowDesig("DesignationID") = "" Then
                cmd.Parameters.Clear()
                cmd.CommandText = "Select newid()"
                ' The new GUID is generated by the server inside the same transaction and used as
                ' the row's DesignationID.
                strNewDesigID = cmd.ExecuteScalar().ToString()

                ' The duplicate check for a new row looks at non-deleted rows with the same line
                ' of business and code, without regard to company. Example: an active "MGR"
                ' already in that line gives a count of 1, and the save is refused.
                strSQL = "select count(*) from Designation "
                strSQL = strSQL & " where IsDeleted <> 'Y' and LobID = @LobID "
                strSQL = strSQL & " and Desig_Code = @DesigCode "
                cmd.Parameters.Clear()
                cmd.CommandText = strSQL
                cmd.Parameters.Add("@LobID", SqlDbType.VarChar).Value = drRowDesig("LobID")
                cmd.Parameters.Add("@DesigCode", SqlDbType.VarChar).Value = drRowDesig("DesigCode")
                cmd.Parameters.Add("@DesigName", SqlDbType.VarChar).Value = drRowDesig("DesigName")
                intRowCount = cmd.ExecuteScalar()

                If intRowCount < 1 Then
                    strSQL = "insert into Designation"
                    strSQL = strSQL & " (companyid, lobid, desig_code, desig_name, designationid, IsDeleted, AttributeID) values"
                    strSQL = strSQL & " (@companyid, @lobid, @DesigCode, @DesigName, @designationid, @IsActive, @AttributeID ) "
                    cmd.Parameters.Clear()
                    cmd.CommandText = strSQL
                    cmd.Parameters.Add("@companyid", SqlDbType.VarChar).Value = drRowDesig("companyid")
                    cmd.Parameters.Add("@lobid", SqlDbType.VarChar).Value = drRowDesig("lobid")
                    cmd.Parameters.Add("@DesigCode", SqlDbType.VarChar).Value = drRowDesig("DesigCode")
                    cmd.Parameters.Add("@DesigName", SqlDbType.VarChar).Value = drRowDesig("DesigName")
                    cmd.Parameters.Add("@designationid", SqlDbType.VarChar).Value = strNewDesigID
                    ' New rows are stored with IsDeleted set to "N", so they count in later
                    ' duplicate checks and searches.
                    cmd.Parameters.Add("@IsActive", SqlDbType.VarChar).Value = "N"
                    cmd.Parameters.Add("@AttributeID", SqlDbType.VarChar).Value = drRowDesig("AttributeID")
                    cmd.ExecuteNonQuery()
                Else
                    strMessage = " Designation Code already exists!."
                    tran.Rollback()
                    ' Exit Try skips the Commit below, so the returned message stays the duplicate
                    ' warning and no exception is raised.
                    Exit Try
                End If

            Else
                strSQL = "select count(*) from Designation "
                strSQL = strSQL & " where IsDeleted <> 'Y' and CompanyID = @CompanyID "
                strSQL = strSQL & " and LobID = @LobID "
                strSQL = strSQL & " and Desig_Code = @DesigCode "
                ' Excluding the row's own ID lets a designation be saved with its unchanged code
                ' without counting itself as a duplicate. Unlike the insert check, this one is
                ' also scoped to the company.
                strSQL = strSQL & " and DesignationID <> @DesignationID "
                cmd.Parameters.Clear()
                cmd.CommandText = strSQL
                cmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = drRowDesig("CompanyID")
                cmd.Parameters.Add("@LobID", SqlDbType.VarChar).Value = drRowDesig("LobID")
                cmd.Parameters.Add("@DesigCode", SqlDbType.VarChar).Value = drRowDesig("DesigCode")
                cmd.Parameters.Add("@DesignationID", SqlDbType.VarChar).Value = drRowDesig("DesignationID")
                intRowCount = cmd.ExecuteScalar()

                If intRowCount < 1 Then
                    Dim strNewID As String
                    strNewID = drRowDesig("DesignationID").ToString()
                    ' The update rewrites company, line, code, name and attribute but leaves
                    ' IsDeleted as it was.
                    strSQL = "update Designation set CompanyID = @CompanyID, LobID = @LobID,"
                    strSQL = strSQL & " Desig_Code = @DesigCode, Desig_Name = @DesigName, AttributeID = @AttributeID "
                    strSQL = strSQL & " where DesignationID = @DesignationID "
                    cmd.Parameters.Clear()
                    cmd.CommandText = strSQL
                    cmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = drRowDesig("CompanyID")
                    cmd.Parameters.Add("@LobID", SqlDbType.VarChar).Value = drRowDesig("LobID")
                    cmd.Parameters.Add("@DesigCode", SqlDbType.VarChar).Value = drRowDesig("DesigCode")
                    cmd.Parameters.Add("@DesigName", SqlDbType.VarChar).Value = drRowDesig("DesigName")
                    cmd.Parameters.Add("@DesignationID", SqlDbType.VarChar).Value = strNewID
                    cmd.Parameters.Add("@AttributeID", SqlDbType.VarChar).Value = drRowDesig("AttributeID")
                    cmd.ExecuteNonQuery()
                Else
                    strMessage = " Designation Code already exists!."
                    tran.Rollback()
                    Exit Try
                End If
            End If

            tran.Commit()
            strMessage = "Data saved successfully"

        Catch ex As Exception
            ' Any failure, including a duplicate-check or insert error, undoes the whole save. The
            ' "Error" message is never returned because the exception is rethrown after cleanup.
            tran.Rollback()
            strMessage = "Error"

            objEx = ex
        End Try

        If con.State = ConnectionState.Open Then
            con.Close()
        End If
        con = Nothing
        tran = Nothing
        dbAccess = Nothing
        cmd = Nothing
        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbNewLine & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing

        Return (strMessage)
    End Function

    Public Function frmDesignationCmdDelete_Click(ByVal strDesignationID As String) As String

        Dim strSQL As String = ""
        Dim strMessage As String
        Dim objEx As Exception = Nothing
        Dim dbAccess As New DataBaseAccessSystem()
        Dim con As SqlConnection = dbAccess.dbConnection
        Dim tran As SqlTransaction = con.BeginTransaction()
        Dim cmd As New SqlCommand

        Try
            strSQL = ""
            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = tran
            End With

            ' A soft delete: the row stays in the table and is only flagged. The searches with a
            ' company and the duplicate checks in the save ignore flagged rows.
            strSQL = "Update Designation set IsDeleted = 'Y' where DesignationID = @DesignationID "
            cmd.Parameters.Clear()
            cmd.CommandText = strSQL
            cmd.Parameters.Add("@DesignationID", SqlDbType.VarChar).Value = strDesignationID
            ' The affected row count is not checked, so an ID that matches nothing still commits
            ' and returns the success message.
            cmd.ExecuteNonQuery()

            tran.Commit()
            strMessage = "Data Deleted successfully"

        Catch ex As Exception
            tran.Rollback()
            strMessage = "Error"

            objEx = ex
        End Try

        If con.State = ConnectionState.Open Then
            con.Close()
        End If
        con = Nothing
        tran = Nothing
        dbAccess = Nothing
        cmd = Nothing
        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbNewLine & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing

        Return (strMessage)
    End Function

    Public Function GetHierarchy(ByVal strCompanyID As String, ByVal strLobID As String) As DataSet

        Dim strSQL As String = ""
        Dim dstReturn As New DataSet
        Dim objEx As Exception = Nothing
        Dim dbAccess As New DataBaseAccessSystem()
        Dim con As SqlConnection = dbAccess.dbConnection
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter

        Try
            ' The two cast columns have no alias, so callers must read them by position.
            ' Attributes are matched to the line of business through company code and LOB code,
            ' not through the ID columns.
            strSQL = " select  a.MarketingAttributeID, a.MarketingAttributeName,cast(l.LOBID as varchar(100)) ,cast(l.CompanyID as varchar(100)) "
            strSQL = strSQL & " from cmsMarketingAttribute a inner join comLineOfBusiness l "
            strSQL = strSQL & " on a.CompanyID = l.COMPANYCODE and a.LOBID = l.LOBCODE "
            ' Only active lines are used, and both IDs must match exactly. A Nothing argument is
            ' sent as an empty string and returns an empty "Hierarchy" table.
            strSQL = strSQL & " where l.lob_active = 'Y' and l.companyID = @CompanyID and l.lobid = @LobID"
            cmd.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, "")
            cmd.Parameters.Add("@LobID", SqlDbType.VarChar).Value = If(strLobID, "")

            With cmd
                .Connection = con
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            da.SelectCommand = cmd
            da.Fill(dstReturn, "Hierarchy")

            GetHierarchy = dstReturn

        Catch ex As Exception
            GetHierarchy = Nothing

            objEx = ex
        End Try

        If con.State = ConnectionState.Open Then
            con.Close()
        End If
        con = Nothing
        dbAccess = Nothing
        cmd = Nothing
        dstReturn = Nothing
        da = Nothing
        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbNewLine & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function

End Class
