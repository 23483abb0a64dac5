' Runs the database side of account-group maintenance: listing group types and groups, listing
' accounts that can join a group, saving or soft-deleting a group, and adding or removing account
' mappings. Each public method gets its own connection from DataBaseAccessSystem, runs its SQL and
' closes the connection on both the success and the failure path. Any failure is rethrown as an
' ApplicationException carrying the message plus class and method name. Every write runs in one
' transaction per call. The delete, save and position methods finish by calling UpdateHierarchy,
' which rewrites tree positions from the caller's "Hierarchy" table on the same command and
' transaction. The write methods call BeginTransaction straight away, so they expect dbConnection
' to hand back an open connection.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System
Public Class dsfaGroup

    ''' <summary>
    ''' Refuses the delete while the group still has rows in faGroupAccount or
    ''' faAccountLocationGroup (both are checked whatever the flag says). Otherwise it flags the
    ''' group deleted and reapplies the hierarchy, all in one transaction.
    ''' </summary>
    Public Function cmdDeleteGroup_Click(ByVal strGroupCode As String, ByVal mblnHasAccountLocationMapping As Boolean, ByVal dstData As DataSet) As String
        Dim strSQLString As String
        Dim exError As Exception = Nothing
        Dim dbTrans As SqlTransaction
        Dim objDataBaseAccess As New DataBaseAccessSystem()
        Dim cnnConnection As SqlClient.SqlConnection = objDataBaseAccess.dbConnection()
        Dim sqlcmd As New SqlCommand
        dbTrans = cnnConnection.BeginTransaction
        sqlcmd.Connection = cnnConnection
        sqlcmd.Transaction = dbTrans
        Try
            ' The single @GroupCode parameter serves all three statements below, because only
            ' CommandText changes between them.
            sqlcmd.Parameters.AddWithValue("@GroupCode", If(strGroupCode, String.Empty))

            strSQLString = "select count(*)  from  faGroupAccount"
            strSQLString += " WHERE (GroupCode = @GroupCode) "
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQLString
            ' ExecuteScalar returns Object, so the comparison relies on late binding. A group
            ' with, say, 2 mapped accounts gives 2 > 0, and the throw lands in Catch. That path
            ' rolls back, though nothing has been written yet, and the caller gets "Account
            ' Mapping Found" plus the class and method name.
            If sqlcmd.ExecuteScalar > 0 Then Throw New ApplicationException("Account Mapping Found")

            strSQLString = "select count(*)  from  faAccountLocationGroup"
            strSQLString += " WHERE (GroupCode = @GroupCode) "
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQLString
            If sqlcmd.ExecuteScalar > 0 Then Throw New ApplicationException("Account Mapping Found")

            ' This is a soft delete: the row stays with IsDeleted = '1', and frmfaGroup_Load hides
            ' it by filtering on IsDeleted = '0'.
            strSQLString = "Update   faGroup Set IsDeleted = '1' "
            strSQLString += " WHERE (GroupCode = @GroupCode)     "

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQLString
            sqlcmd.ExecuteNonQuery()

            ' Runs inside the same transaction, so a failing hierarchy row also undoes the
            ' IsDeleted update.
            Call UpdateHierarchy(sqlcmd, dstData)

            dbTrans.Commit()
            cmdDeleteGroup_Click = " Data Deleted Successfully"
        Catch ex As Exception
            dbTrans.Rollback()
            exError = ex
        End Try
        ' The cleanup below runs for both outcomes because Catch only stores the exception instead
        ' of rethrowing it.
        If cnnConnection.State = ConnectionState.Open Then
            cnnConnection.Close()
        End If
        cnnConnection = Nothing
        objDataBaseAccess = Nothing
        sqlcmd = Nothing
        If Not exError Is Nothing Then
            ' Only the message text is carried over; the original exception is not attached as
            ' InnerException. The text after the colon is the TargetSite of the original
            ' exception, meaning the method where it was raised.
            Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing
    End Function

    ''' <summary>
    ''' Returns a DataSet whose "faChartOfAccounts" table lists the accounts a group can hold.
    ''' GroupCode is filled only on rows already mapped to this group, because the outer joins leave
    ''' it null elsewhere.
    ''' </summary>
    Public Function tvw_DoubleClick(ByVal strGroupCode As String, ByVal strSubType As String, ByVal mblnHasAccountLocationMapping As Boolean) As DataSet
        Dim exError As Exception
        Dim strSQLString As String
        Dim objDataBaseAccess As New DataBaseAccessSystem()
        Dim cnnConnection As SqlClient.SqlConnection = objDataBaseAccess.dbConnection()

        Dim dadDataAdapter As New SqlDataAdapter
        Dim sqlcmd As New SqlCommand
        Dim DstData As New DataSet
        Dim mstrGroupType As String
        Dim strsubtypes As Object
        exError = Nothing
        Try

            sqlcmd.Connection = cnnConnection
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.Parameters.AddWithValue("@GroupCode", If(strGroupCode, String.Empty))


            ' In location-mapping mode, every non-system GLDR account is paired with each of its
            ' locations. The @GroupCode test sits in the LEFT JOIN's ON clause rather than in
            ' WHERE, so pairs that are not mapped still appear, with a null GroupCode.
            If mblnHasAccountLocationMapping Then
                strSQLString = " "
                strSQLString += " SELECT faAccountLocation.AccountLocationID, comLocMstr.LocationID, faChartOfAccounts.AccountType, "
                strSQLString += " comLocMstr.LocName, faChartOfAccounts.AccountName, "
                strSQLString += " faChartOfAccounts.AccountCode, faChartOfAccounts.AccountID, "
                strSQLString += " faAccountLocationGroup.GroupCode"
                strSQLString += " FROM faAccountLocation "
                strSQLString += " INNER JOIN faChartOfAccounts"
                strSQLString += "  ON faAccountLocation.AccountID = faChartOfAccounts.AccountID "
                strSQLString += " INNER JOIN comLocMstr"
                strSQLString += "  ON faAccountLocation.LocationID = comLocMstr.LocationID "
                strSQLString += " LEFT OUTER JOIN faAccountLocationGroup"
                strSQLString += "  ON faAccountLocation.AccountLocationID = faAccountLocationGroup.AccountLocationID"
                strSQLString += "   AND faAccountLocationGroup.GroupCode = @GroupCode"
                strSQLString += " WHERE (faChartOfAccounts.AccountType = 'GLDR')  AND (faChartOfAccounts.isSystem = 0) "
                strSQLString += "  order by faChartOfAccounts.AccountCode,faChartOfAccounts.AccountID, "
                strSQLString += "  comLocMstr.LocName, comLocMstr.LocationID"

            Else
                ' Contains below is a plain substring test on this parameter value. For example,
                ' "GLDR,CASH" adds the CASH block but not the BANK block.
                strSQLString = "select ParamValue from comParameter where paramname ='AccountTypesInFaGroup'"
                sqlcmd.commandtext = strSQLString
                mstrGroupType = sqlcmd.ExecuteScalar
                strSQLString = " "
                ' The group type's Exclude value is spliced raw into an IN (...) list further
                ' down, so it must already be valid SQL list text.
                strSQLString += " SELECT Exclude FROM faGroupTypeMstr INNER JOIN"
                strSQLString += " faGroup ON faGroupTypeMstr.GroupTypeID = faGroup.GroupTypeID"
                strSQLString += " WHERE (faGroup.GroupCode =@GroupCode)"
                sqlcmd.commandtext = strSQLString
                Dim exclude As Object = sqlcmd.ExecuteScalar
                strSQLString = ""
                ' IncludeAccSubtype is likewise spliced raw into Subtype IN (...), and it narrows
                ' only the GLDR part of the union.
                strSQLString += " Select IncludeAccSubtype from fagroup inner join fagrouptypemstr on fagroup.grouptypeid= fagrouptypemstr.grouptypeid"
                strSQLString += " where groupcode=@GroupCode"
                sqlcmd.commandtext = strSQLString
                strsubtypes = sqlcmd.ExecuteScalar

                strSQLString = " "

                ' tblMain is built from a RIGHT OUTER JOIN, which keeps every qualifying chart
                ' account. GroupCode comes through only where faGroupAccount links that account to
                ' @GroupCode, since that condition is in the join and not in WHERE.
                strSQLString += " SELECT tblMain.AccountID, tblMain.AccountCode, tblMain.AccountType, tblMain.AccountName, tblMain.GroupCode"
                strSQLString += " FROM ("
                strSQLString += " SELECT faChartOfAccounts.AccountCode, faChartOfAccounts.AccountID, "
                strSQLString += " faChartOfAccounts.AccountName, faGroupAccount.GroupCode, faChartOfAccounts.AccountType "
                strSQLString += " FROM faGroupAccount "
                strSQLString += " INNER JOIN faGroup AS faGroup_1 "
                strSQLString += " ON faGroupAccount.GroupCode = faGroup_1.GroupCode "
                strSQLString += " AND faGroupAccount.GroupCode = @GroupCode "
                strSQLString += " INNER JOIN faGroupTypeMstr "
                strSQLString += " ON faGroup_1.GroupTypeID = faGroupTypeMstr.GroupTypeID "
                strSQLString += " RIGHT OUTER JOIN faChartOfAccounts"
                strSQLString += " ON faGroupAccount.AccountID = faChartOfAccounts.AccountID"
                strSQLString += " WHERE (fachartofAccounts.isSystem=0)and(faChartOfAccounts.AccountType ='GLDR') "

                ' When the column holds DBNull the subtype filter is left off, and all non-system
                ' GLDR accounts qualify.
                If Not IsDBNull(strsubtypes) Then
                    strSQLString = strSQLString & " and (faChartOfAccounts.Subtype in(" & strsubtypes & "))"
                End If

                ' Each added block has the same column shape as the GLDR query, so UNION ALL can
                ' stack them. These blocks carry no subtype filter.
                If mstrGroupType.Contains("CASH") Then
                    strSQLString += " UNION ALL"
                    strSQLString += " SELECT faChartOfAccounts.AccountCode, faChartOfAccounts.AccountID, "
                    strSQLString += " faChartOfAccounts.AccountName, faGroupAccount.GroupCode, faChartOfAccounts.AccountType "
                    strSQLString += " FROM faGroupAccount "
                    strSQLString += " INNER JOIN faGroup AS faGroup_1 "
                    strSQLString += " ON faGroupAccount.GroupCode = faGroup_1.GroupCode "
                    strSQLString += " AND faGroupAccount.GroupCode = @GroupCode "
                    strSQLString += " INNER JOIN faGroupTypeMstr "
                    strSQLString += " ON faGroup_1.GroupTypeID = faGroupTypeMstr.GroupTypeID "
                    strSQLString += " RIGHT OUTER JOIN faChartOfAccounts"
                    strSQLString += " ON faGroupAccount.AccountID = faChartOfAccounts.AccountID"
                    strSQLString += " WHERE (fachartofAccounts.isSystem=0)and(faChartOfAccounts.AccountType ='CASH')"
                End If

                If mstrGroupType.Contains("BANK") Then
                    strSQLString += " UNION ALL"
                    strSQLString += " SELECT faChartOfAccounts.AccountCode, faChartOfAccounts.AccountID, "
                    strSQLString += " faChartOfAccounts.AccountName, faGroupAccount.GroupCode, faChartOfAccounts.AccountType "
                    strSQLString += " FROM faGroupAccount "
                    strSQLString += " INNER JOIN faGroup AS faGroup_1 "
                    strSQLString += " ON faGroupAccount.GroupCode = faGroup_1.GroupCode "
                    strSQLString += " AND faGroupAccount.GroupCode = @GroupCode "
                    strSQLString += " INNER JOIN faGroupTypeMstr "
                    strSQLString += " ON faGroup_1.GroupTypeID = faGroupTypeMstr.GroupTypeID "
                    strSQLString += " RIGHT OUTER JOIN faChartOfAccounts"
                    strSQLString += " ON faGroupAccount.AccountID = faChartOfAccounts.AccountID"
                    strSQLString += " WHERE (fachartofAccounts.isSystem=0)and(faChartOfAccounts.AccountType ='BANK')"
                End If


                strSQLString += " ) AS tblMain "


                ' This is an anti-join: accounts already held by another group whose type code is
                ' in the Exclude list are dropped. The current group is kept out of tbl2 by "<>
                ' @GroupCode", so its own accounts still show. Example: account 5 sits in group X,
                ' whose type code is in Exclude, so tbl2 contains 5 and account 5 is filtered out.
                If Not IsDBNull(exclude) AndAlso exclude <> "" Then
                    strSQLString += " LEFT OUTER JOIN"
                    strSQLString += " (SELECT DISTINCT faGroupAccount_1.AccountID"
                    strSQLString += " FROM faGroupAccount AS faGroupAccount_1 INNER JOIN"
                    strSQLString += " faGroup ON faGroupAccount_1.GroupCode = faGroup.GroupCode INNER JOIN"
                    strSQLString += " faGroupTypeMstr ON faGroup.GroupTypeID = faGroupTypeMstr.GroupTypeID"
                    strSQLString += " WHERE faGroup.GroupCode <> @GroupCode and "
                    strSQLString = strSQLString & " (faGroupTypeMstr.GroupTypeCode IN (" & exclude & "))) as tbl2 "
                    strSQLString += " ON tblMain.AccountID = tbl2.AccountID"
                    strSQLString += " WHERE (tbl2.AccountID IS NULL)"

                End If


                strSQLString += "  order by tblMain.AccountName"
            End If

            sqlcmd.CommandText = strSQLString
            dadDataAdapter.SelectCommand = sqlcmd
            ' Both modes fill the same table name, so the caller reads one table either way.
            dadDataAdapter.Fill(DstData, "faChartOfAccounts")
            tvw_DoubleClick = DstData

        Catch ex As Exception
            tvw_DoubleClick = Nothing
            exError = ex
        End Try
        If cnnConnection.State = ConnectionState.Open Then
            cnnConnection.Close()
        End If
        cnnConnection = Nothing
        objDataBaseAccess = Nothing
        ' Clearing the local variable does not affect the return value, which already holds the
        ' DataSet, so the caller still receives it.
        DstData = Nothing
        dadDataAdapter = Nothing
        sqlcmd = Nothing
        If Not exError Is Nothing Then
            Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing
    End Function

    ''' <summary>
    ''' Fills two tables: "faGroupTypeMstr" with the group types matching the mapping flag, and
    ''' "faGroup" with the non-deleted, non-query groups of those types.
    ''' </summary>
    Public Function frmfaGroup_Load(ByVal blnHasAccountLocationMapping As Boolean) As DataSet
        Dim exError As Exception
        Dim strSQLString As String
        Dim objDataBaseAccess As New DataBaseAccessSystem()
        Dim cnnConnection As SqlClient.SqlConnection = objDataBaseAccess.dbConnection()

        Dim dadDataAdapter As New SqlDataAdapter
        Dim sqlcmd As New SqlCommand
        Dim DstData As New DataSet
        exError = Nothing
        Try

            sqlcmd.Connection = cnnConnection
            sqlcmd.CommandType = CommandType.Text


            ' The flag becomes the literal 1 or 0, built only from the Boolean. The next query
            ' compares the same column with the quoted form '1' or '0'.
            strSQLString = "Select * from faGroupTypeMstr where HasAccountLocationMapping = " & IIf(blnHasAccountLocationMapping, "1", "0") & ""
            sqlcmd.CommandText = strSQLString
            dadDataAdapter.SelectCommand = sqlcmd
            dadDataAdapter.Fill(DstData, "faGroupTypeMstr")


            strSQLString = " Select   faGroup.GroupCode, faGroup.GroupName, "
            ' A top-level group with a null ParentCode takes its type's GroupTypeCode as parent,
            ' so groups can hang under their type node. For example, a type with code T gives each
            ' root group ParentCode T.
            strSQLString += " ISNULL(faGroup.ParentCode, faGroupTypeMstr.GroupTypeCode) AS ParentCode "
            strSQLString += " from faGroup "
            strSQLString += " inner join faGroupTypeMstr on faGroup.GroupTypeID =  faGroupTypeMstr.GroupTypeID  "
            strSQLString += " where HasAccountLocationMapping = '" & IIf(blnHasAccountLocationMapping, "1", "0") & "' and IsDeleted = '0' "
            strSQLString += " and isQuery <> 'Y'"

            strSQLString += " order by faGroup.GroupName "
            sqlcmd.CommandText = strSQLString
            ' The same adapter and command are reused; this second Fill adds the "faGroup" table
            ' next to the first one.
            dadDataAdapter.SelectCommand = sqlcmd
            dadDataAdapter.Fill(DstData, "faGroup")
            frmfaGroup_Load = DstData

        Catch ex As Exception
            frmfaGroup_Load = Nothing
            exError = ex
        End Try
        If cnnConnection.State = ConnectionState.Open Then
            cnnConnection.Close()
        End If
        cnnConnection = Nothing
        objDataBaseAccess = Nothing
        DstData = Nothing
        dadDataAdapter = Nothing
        sqlcmd = Nothing
        If Not exError Is Nothing Then
            Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing
    End Function

    ''' <summary>
    ''' Adds or removes one mapping per row of the caller's "Accounts" table. The flag picks the
    ''' target: faAccountLocationGroup keyed by AccountLocationID, or faGroupAccount keyed by
    ''' AccountID. The whole batch shares one transaction, so a failing row undoes the earlier rows
    ''' too.
    ''' </summary>
    Public Function CmdAddRemove_Click(ByVal dstData As DataSet, ByVal strGroupCode As String, ByVal blnAdd As Boolean, ByVal blnHasAccountLocationMapping As Boolean) As String
        Dim strSQLString As String
        Dim exError As Exception = Nothing
        Dim dbTrans As SqlTransaction
        Dim objDataBaseAccess As New DataBaseAccessSystem()
        Dim cnnConnection As SqlClient.SqlConnection = objDataBaseAccess.dbConnection()
        Dim sqlcmd As New SqlCommand
        dbTrans = cnnConnection.BeginTransaction
        sqlcmd.Connection = cnnConnection
        sqlcmd.Transaction = dbTrans
        Try
            ' An empty "Accounts" table skips the loop, and the empty transaction still commits
            ' and reports success.
            For mintCount As Integer = 0 To dstData.Tables("Accounts").Rows.Count - 1
                Dim drList As DataRow = dstData.Tables("Accounts").Rows(mintCount)
                ' Parameters are cleared each time because AddWithValue would otherwise append a
                ' second parameter with the same name.
                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@GroupCode", If(strGroupCode, String.Empty))
                If blnHasAccountLocationMapping Then
                    sqlcmd.Parameters.AddWithValue("@AccountLocationID", drList("AccountLocationID"))
                    If blnAdd Then
                        strSQLString = "INSERT INTO faAccountLocationGroup"
                        strSQLString += " (AccountLocationGroupID, GroupCode, AccountLocationID)"
                        strSQLString += " VALUES     "
                        ' NewID() builds the key on the server, so the caller supplies no ID.
                        strSQLString += " (NewID(), @GroupCode, @AccountLocationID)"
                    Else
                        strSQLString = "DELETE FROM faAccountLocationGroup"
                        strSQLString += " WHERE     (GroupCode = @GroupCode) "
                        strSQLString += " AND (AccountLocationID = @AccountLocationID)     "
                    End If
                Else
                    sqlcmd.Parameters.AddWithValue("@AccountID", drList("AccountID"))
                    If blnAdd Then
                        strSQLString = "INSERT INTO faGroupAccount"
                        strSQLString += " (GroupAccountID, GroupCode, AccountID, Sr)"
                        strSQLString += " VALUES     "
                        ' Every new account mapping gets Sr = 1.
                        strSQLString += " (NewID(), @GroupCode, @AccountID, 1)"
                    Else
                        ' A delete that matches no row affects zero rows without raising an error.
                        strSQLString = "DELETE FROM faGroupAccount"
                        strSQLString += " WHERE     (GroupCode = @GroupCode) "
                        strSQLString += " AND (AccountID = @AccountID)     "
                    End If

                End If

                sqlcmd.CommandType = CommandType.Text
                sqlcmd.CommandText = strSQLString
                sqlcmd.ExecuteNonQuery()
                drList = Nothing
            Next

            dbTrans.Commit()
            CmdAddRemove_Click = " Data Saved Successfully"
        Catch ex As Exception
            dbTrans.Rollback()
            exError = ex
        End Try
        If cnnConnection.State = ConnectionState.Open Then
            cnnConnection.Close()
        End If
        cnnConnection = Nothing
        objDataBaseAccess = Nothing
        sqlcmd = Nothing
        If Not exError Is Nothing Then
            Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing
    End Function


    ''' <summary>
    ''' Inserts a new group, or renames an existing one given its old code in strOriginalCode. A
    ''' code clash is reported through the return string instead of an exception.
    ''' </summary>
    Public Function CmdOk_Click(ByVal strGroupCode As String, ByVal strGroupName As String, ByVal strParentCode As String, ByVal intLevelInTree As Integer, ByVal strGroupTypeID As String, ByVal strOriginalCode As String, ByVal blnAdd As Boolean, ByVal dstData As DataSet) As String
        Dim strSQLString As String
        Dim exError As Exception = Nothing
        Dim dbTrans As SqlTransaction
        Dim intCount As Int32
        Dim objDataBaseAccess As New DataBaseAccessSystem()
        Dim cnnConnection As SqlClient.SqlConnection = objDataBaseAccess.dbConnection()
        Dim sqlcmd As New SqlCommand

        dbTrans = cnnConnection.BeginTransaction
        sqlcmd.Connection = cnnConnection
        sqlcmd.Transaction = dbTrans

        ' These parameters are set once and shared by the count and the insert or update.
        ' UpdateHierarchy clears them afterwards, so they only last until that call.
        sqlcmd.Parameters.AddWithValue("@GroupCode", If(strGroupCode, String.Empty))
        sqlcmd.Parameters.AddWithValue("@GroupName", If(strGroupName, String.Empty))
        sqlcmd.Parameters.AddWithValue("@ParentCode", If(strParentCode, String.Empty))
        sqlcmd.Parameters.AddWithValue("@LevelInTree", intLevelInTree)
        sqlcmd.Parameters.AddWithValue("@GroupTypeID", If(strGroupTypeID, String.Empty))
        sqlcmd.Parameters.AddWithValue("@OriginalCode", If(strOriginalCode, String.Empty))

        Try
            strSQLString = "SELECT COUNT(*) FROM faGroup WHERE (GroupCode = @GroupCode)"
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQLString
            ' The count has no IsDeleted filter, so a soft-deleted group's code still counts as in
            ' use.
            intCount = sqlcmd.ExecuteScalar


            If blnAdd Then
                ' Exit Try skips the commit and UpdateHierarchy. No exception is stored, so the
                ' cleanup runs and the caller receives the clash message.
                If intCount > 0 Then
                    CmdOk_Click = "This Code is already in use"
                    dbTrans.Rollback()
                    Exit Try
                End If

                strSQLString = "INSERT INTO faGroup"
                strSQLString += " (GroupCode, GroupName, ParentCode, "
                strSQLString += " LevelInTree,  GroupTypeID)"
                strSQLString += " VALUES "
                strSQLString += " (@GroupCode, @GroupName, "
                strSQLString += " @ParentCode,@LevelInTree, "
                strSQLString += "  @GroupTypeID)"
            Else
                ' A clash counts only when the code actually changes. Editing G1 and keeping G1
                ' gives count 1 but equal codes, so it proceeds. Changing G1 to an existing G2
                ' gives count 1 and different codes, so it is rejected.
                If intCount > 0 And strGroupCode <> strOriginalCode Then
                    CmdOk_Click = "This Code is already in use"
                    dbTrans.Rollback()
                    Exit Try
                End If

                ' An edit rewrites only GroupCode and GroupName and leaves ParentCode, LevelInTree
                ' and GroupTypeID as stored.
                strSQLString = "UPDATE    faGroup"
                strSQLString += " SET  GroupCode = @GroupCode, "
                strSQLString += " GroupName = @GroupName "
                strSQLString += " WHERE (GroupCode = @OriginalCode)     "
            End If

            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = strSQLString
            sqlcmd.ExecuteNonQuery()

            ' Runs after the insert or rename in the same transaction, so "Hierarchy" rows must
            ' already use the new code.
            Call UpdateHierarchy(sqlcmd, dstData)

            dbTrans.Commit()

            CmdOk_Click = " Data Saved Successfully"

        Catch ex As Exception
            dbTrans.Rollback()
            exError = ex
        End Try

        If cnnConnection.State = ConnectionState.Open Then
            cnnConnection.Close()
        End If
        cnnConnection = Nothing
        objDataBaseAccess = Nothing
        sqlcmd = Nothing
        If Not exError Is Nothing Then
            Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing
    End Function

    ''' <summary>
    ''' Only reapplies the caller's "Hierarchy" table, as a single transaction of its own.
    ''' </summary>
    Public Function SetPosition(ByVal dstData As DataSet) As String
        Dim exError As Exception = Nothing
        Dim dbTrans As SqlTransaction
        Dim objDataBaseAccess As New DataBaseAccessSystem()
        Dim cnnConnection As SqlClient.SqlConnection = objDataBaseAccess.dbConnection()
        Dim sqlcmd As New SqlCommand

        dbTrans = cnnConnection.BeginTransaction
        sqlcmd.Connection = cnnConnection
        sqlcmd.Transaction = dbTrans

        Try
            Call UpdateHierarchy(sqlcmd, dstData)

            dbTrans.Commit()

            SetPosition = " Data set Successfully"

        Catch ex As Exception
            dbTrans.Rollback()
            exError = ex
        End Try

        If cnnConnection.State = ConnectionState.Open Then
            cnnConnection.Close()
        End If
        cnnConnection = Nothing
        objDataBaseAccess = Nothing
        sqlcmd = Nothing
        If Not exError Is Nothing Then
            Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing

    End Function

    ''' <summary>
    ''' Updates PositionInBranch and Hierarchy for each row of the caller's "Hierarchy" table. It
    ''' uses the caller's command, so it joins the caller's transaction and never commits or rolls
    ''' back itself. A row whose GroupCode matches nothing updates zero rows silently.
    ''' </summary>
    Private Sub UpdateHierarchy(ByVal sqlcmd As SqlClient.SqlCommand, ByVal dstData As DataSet)
        Dim exError As Exception = Nothing
        Try
            Dim strSQLString As String
            For mintCount As Integer = 0 To dstData.Tables("Hierarchy").Rows.Count - 1
                Dim drList As DataRow = dstData.Tables("Hierarchy").Rows(mintCount)

                strSQLString = " update fagroup set PositionInBranch = @PositionInBranch, "
                strSQLString += " Hierarchy = @Hierarchy"
                strSQLString += " WHERE (GroupCode = @GroupCode)     "

                ' Clearing drops the caller's parameters too; every caller runs this only after
                ' its own statements.
                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@PositionInBranch", drList("PositionInBranch"))
                sqlcmd.Parameters.AddWithValue("@Hierarchy", drList("Hierarchy"))
                sqlcmd.Parameters.AddWithValue("@GroupCode", drList("GroupCode"))

                sqlcmd.CommandType = CommandType.Text
                sqlcmd.CommandText = strSQLString
                sqlcmd.ExecuteNonQuery()

                drList = Nothing
            Next

        Catch ex As Exception
            exError = ex
        End Try
        If Not exError Is Nothing Then
            ' The caller catches this exception and wraps it again. A failed row therefore ends as
            ' the original message, then "dsfaGroup:" with the failing site, then
            ' "dsfaGroup:UpdateHierarchy", each on its own line.
            Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing

    End Sub


End Class
