' Reads and writes two kinds of links: account locations to groups, and an account's cost centers
' to groups. The load methods return lookup tables. tvw_DoubleClick and cmdView_Click return the
' current links for a chosen account location or account. CmdAddRemove_Click and CmdSave_Click
' write changes inside a transaction. Each method uses its own DataBaseAccessSystem connection,
' closes it in Finally, and rethrows any error from Finally as an ApplicationException with the
' message, class name and failing method name.
Imports System.Data
Imports System.Data.SqlClient

Public Class dsFaAccountGroup

    ''' <summary>
    ''' Lists every group not marked deleted. AccountLocationID is filled only where the group is
    ''' already linked to the given account location and is NULL otherwise, so a caller can tell
    ''' linked groups from the rest.
    ''' </summary>
    Public Function tvw_DoubleClick(ByVal strAccountLocationID As String) As DataSet

        Dim ex As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim SqlCon As SqlConnection = objDBA.dbConnection
        Dim sdaSelect As New SqlDataAdapter
        Dim cmdSelect As New SqlCommand
        Dim dsSelect As New DataSet
        Dim strSql As String
        Try

            cmdSelect.Connection = SqlCon
            cmdSelect.CommandType = CommandType.Text
            strSql = " SELECT faGroup.GroupCode, faGroup.GroupName, faAccountLocationGroup.AccountLocationID"
            strSql = strSql & " FROM faAccountLocationGroup RIGHT OUTER JOIN"
            strSql = strSql & " faGroup ON faAccountLocationGroup.GroupCode = faGroup.GroupCode  "
            ' The location test sits in the ON clause of the right outer join, so unlinked groups
            ' still appear with a NULL AccountLocationID. Moved into WHERE, it would drop those
            ' groups and leave only the linked ones.
            strSql = strSql & " AND faAccountLocationGroup.AccountLocationID = @AccountLocationID "
            strSql = strSql & " where faGroup.IsDeleted = '0'"
            strSql = strSql & " order by  faGroup.GroupName, faGroup.GroupCode"

            cmdSelect.CommandText = strSql
            ' Nothing is turned into an empty string so the parameter always carries a string. An
            ' empty ID matches no link, and every group then comes back unlinked.
            cmdSelect.Parameters.Add("@AccountLocationID", SqlDbType.VarChar).Value = If(strAccountLocationID, "")
            sdaSelect.SelectCommand = cmdSelect
            sdaSelect.Fill(dsSelect, "faAccountLocationGroup")
            Return dsSelect

        Catch ex1 As Exception
            ex = ex1
            Return Nothing

        Finally
            If SqlCon.State = ConnectionState.Open Then SqlCon.Close()
            SqlCon = Nothing
            objDBA = Nothing
            dsSelect = Nothing
            sdaSelect = Nothing
            cmdSelect = Nothing
            If ex IsNot Nothing Then
                Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the account-location pairs offered for grouping, each with its location name. Only
    ''' GLDR accounts that are neither system nor control accounts are included, sorted by account
    ''' name and then location.
    ''' </summary>
    Public Function frmfaAccountGroup_Load() As DataSet

        Dim ex As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim SqlCon As SqlConnection = objDBA.dbConnection
        Dim sdaSelect As New SqlDataAdapter
        Dim cmdSelect As New SqlCommand
        Dim dsSelect As New DataSet
        Dim strSql As String
        Try

            strSql = " SELECT comLocMstr.LocName, faChartOfAccounts.AccountCode,  "
            strSql = strSql & " faChartOfAccounts.AccountName, faChartOfAccounts.AccountID, "
            strSql = strSql & " faAccountLocation.LocationID, faAccountLocation.AccountLocationID"
            strSql = strSql & " FROM comLocMstr INNER JOIN "
            strSql = strSql & " faAccountLocation ON comLocMstr.LocationID = faAccountLocation.LocationID INNER JOIN "
            strSql = strSql & "  faChartOfAccounts ON faAccountLocation.AccountID = faChartOfAccounts.AccountID"
            strSql = strSql & " WHERE (faChartOfAccounts.AccountType = 'GLDR') and (faChartOfAccounts.isSystem = 0)"
            strSql = strSql & " AND (faChartOfAccounts.isCtrlAccount = 0)"
            strSql = strSql & " order by faChartOfAccounts.AccountName, faAccountLocation.AccountID, "
            strSql = strSql & " comLocMstr.LocName, faAccountLocation.LocationID"

            cmdSelect.CommandText = strSql
            sdaSelect.SelectCommand = cmdSelect
            ' The connection is set after the command is handed to the adapter. The adapter holds
            ' that same command object, so it still sees the connection.
            cmdSelect.Connection = SqlCon
            sdaSelect.Fill(dsSelect, "faAccountLocation")
            Return dsSelect

        Catch ex1 As Exception
            ex = ex1
            Return Nothing

        Finally
            If SqlCon.State = ConnectionState.Open Then SqlCon.Close()
            SqlCon = Nothing
            objDBA = Nothing
            dsSelect = Nothing
            sdaSelect = Nothing
            cmdSelect = Nothing
            If ex IsNot Nothing Then
                Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds or removes, in one transaction, a link between the given account location and the
    ''' GroupCode of each row in the first table of dstData. blnAdd chooses insert or delete for all
    ''' rows alike. A failing row rolls back every change. An empty table commits nothing but still
    ''' returns the success text.
    ''' </summary>
    Public Function CmdAddRemove_Click(ByVal dstData As DataSet, ByVal strAccountLocationID As String, ByVal blnAdd As Boolean) As String

        Dim strSql As String
        Dim strMsg As String
        Dim ex As Exception = Nothing

        Dim objDBA As New DataBaseAccessSystem
        Dim SqlCon As SqlConnection = objDBA.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must return one that is
        ' already open.
        Dim objTrans As SqlTransaction = SqlCon.BeginTransaction
        Dim cmdSave As New SqlCommand
        Dim i As Integer
        Dim objRow As DataRow

        cmdSave.Connection = SqlCon
        cmdSave.Transaction = objTrans

        Try
            For i = 0 To dstData.Tables(0).Rows.Count - 1
                objRow = dstData.Tables(0).Rows(i)
                If blnAdd = True Then
                    strSql = "INSERT INTO faAccountLocationGroup "
                    strSql = strSql & " ( AccountLocationGroupID, AccountLocationID, GroupCode)"
                    strSql = strSql & " VALUES     "
                    ' The server generates the link's own key with NewID().
                    strSql = strSql & " (NewID(), @AccountLocationID, @GroupCode)"
                Else
                    strSql = "DELETE FROM faAccountLocationGroup"
                    strSql = strSql & " WHERE     (AccountLocationID = @AccountLocationID) "
                    strSql = strSql & " AND (GroupCode = @GroupCode)     "
                End If

                cmdSave.CommandType = CommandType.Text
                cmdSave.CommandText = strSql
                ' Parameters are cleared on each pass because the same command is reused for every
                ' row.
                cmdSave.Parameters.Clear()
                cmdSave.Parameters.Add("@AccountLocationID", SqlDbType.VarChar).Value = If(strAccountLocationID, "")
                cmdSave.Parameters.Add("@GroupCode", SqlDbType.VarChar).Value = objRow("GroupCode").ToString
                cmdSave.ExecuteNonQuery()
                objRow = Nothing
            Next

            objTrans.Commit()
            ' The message text begins with a space.
            strMsg = " Data Saved Successfully"
        Catch ex1 As Exception
            objTrans.Rollback()
            ex = ex1
        Finally
            If SqlCon.State = ConnectionState.Open Then SqlCon.Close()
            SqlCon = Nothing
            objDBA = Nothing
            cmdSave = Nothing

            If ex IsNot Nothing Then
                Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
        Return strMsg

    End Function
    ''' <summary>
    ''' Returns, in a table named Account, the accounts whose Subtype is one of the two listed
    ''' codes, ordered by name.
    ''' </summary>
    Public Function frmFaGroupAccount_Load() As DataSet
        Dim strSql As String = ""
        Dim dsSelect As New DataSet
        Dim ex As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim SqlCon As SqlConnection = objDBA.dbConnection
        Dim cmdselect As New SqlCommand
        Dim sdaselect As New SqlDataAdapter
        Try
            strSql = "Select AccountID, AccountCode, Accountname from fachartofaccounts where Subtype in ('LKGLT0003','LKGLT0004') order by AccountName"
            With cmdselect
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sdaselect.SelectCommand = cmdselect
            sdaselect.Fill(dsSelect, "Account")
            Return dsSelect

        Catch ez As Exception
            dsSelect = Nothing
            ex = ez
            Return Nothing
        Finally
            If SqlCon.State = ConnectionState.Open Then SqlCon.Close()
            SqlCon = Nothing
            objDBA = Nothing
            cmdselect = Nothing
            dsSelect = Nothing
            sdaselect = Nothing

            If Not ex Is Nothing Then
                Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
    End Function

    ''' <summary>
    ''' strFilter is an account ID. Returns two tables. AccountGroup has one row per non-deleted
    ''' cost center with the group assigned to it for that account. Groups holds the non-deleted
    ''' groups of one fixed group type, offered as choices.
    ''' </summary>
    Public Function cmdView_Click(ByVal strFilter As String) As DataSet
        Dim strSql As String = ""
        Dim dstView As New DataSet
        Dim ex As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim SqlCon As SqlConnection = objDBA.dbConnection
        Dim cmdselect As New SqlCommand
        Dim sdaselect As New SqlDataAdapter
        Try

            strSql = " SELECT derivedtbl_1.*, fagroup.GroupName"
            ' The derived table lists each faGroup row whose ParentCode is 'cc'. It left joins
            ' that account's faGroupAccount link where FunctionCode equals the cost center's code,
            ' and the outer join to faGroup then adds the assigned group's name. A cost center
            ' with no link still appears, with GroupCode and GroupName NULL.
            strSql = strSql & " FROM (SELECT CostCenter.GroupCode AS CostCenterCode, CostCenter.GroupName AS CostCenterName, faGroupAccount.GroupCode "
            strSql = strSql & " FROM faGroup AS CostCenter LEFT OUTER JOIN"
            strSql = strSql & " faGroupAccount ON CostCenter.GroupCode = faGroupAccount.FunctionCode AND faGroupAccount.AccountID = @AccountID"
            strSql = strSql & " WHERE (CostCenter.ParentCode = 'cc') AND (CostCenter.isDeleted = 0)) AS derivedtbl_1 LEFT OUTER JOIN"
            strSql = strSql & " faGroup ON derivedtbl_1.GroupCode = faGroup.GroupCode"

            cmdselect.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = If(strFilter, "")
            With cmdselect
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sdaselect.SelectCommand = cmdselect
            sdaselect.Fill(dstView, "AccountGroup")

            ' The second fill reuses the command and adapter with new text, and its result goes
            ' into its own table.
            strSql = "Select GroupCode,GroupName from fagroup where grouptypeid='47C6B9A9-082E-4F92-9CCC-FBA9B739E125' and isdeleted=0"
            With cmdselect
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            sdaselect.SelectCommand = cmdselect
            sdaselect.Fill(dstView, "Groups")

            Return dstView

        Catch ez As Exception
            dstView = Nothing
            ex = ez
            Return Nothing
        Finally
            If SqlCon.State = ConnectionState.Open Then SqlCon.Close()
            SqlCon = Nothing
            objDBA = Nothing
            cmdselect = Nothing
            dstView = Nothing
            sdaselect = Nothing

            If Not ex Is Nothing Then
                Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces the cost-center assignments of strAccountID. It deletes that account's
    ''' faGroupAccount rows that have a Functioncode, then inserts one row per grid row. Both steps
    ''' run in one transaction, so a failure keeps the old set.
    ''' </summary>
    Public Function CmdSave_Click(ByVal strAccountID As String, ByVal dstFlx As DataSet) As String

        Dim strSql As String = ""
        Dim strErrorMsg As String
        Dim intRowAffected As Integer
        Dim GenAccountID As Guid
        Dim strGroupAccountID As String
        Dim ex As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim SqlCon As SqlConnection = objDBA.dbConnection
        Dim objTrans As SqlTransaction = SqlCon.BeginTransaction
        Dim cmdSave As New SqlCommand
        intRowAffected = 0

        Try

            With cmdSave
                .Connection = SqlCon
                .CommandType = CommandType.Text
                .Transaction = objTrans
            End With

            ' Rows with a NULL Functioncode are kept, so only cost-center links are replaced.
            strSql = "Delete FagroupAccount where AccountID = @AccountID and Functioncode is not null"
            cmdSave.CommandText = strSql
            cmdSave.Parameters.Clear()
            cmdSave.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = If(strAccountID, "")
            cmdSave.ExecuteNonQuery()

            Dim i As Integer
            Dim objRow As DataRow

            For i = 0 To dstFlx.Tables(0).Rows.Count - 1
                objRow = dstFlx.Tables(0).Rows(i)

                ' Rows whose AccountID is DBNull are skipped, so a cost center left without a
                ' group loses its link. The inserted AccountID comes from the row, not from
                ' strAccountID, and Sr is written as 0.
                If IsDBNull(objRow("AccountID")) = False Then

                    strSql = "insert into faGroupAccount"
                    strSql = strSql & " (GroupAccountID, GroupCode, AccountID, Sr, Functioncode) values"
                    strSql = strSql & " (newid(), @GroupCode, @AccountID,0, @Functioncode)"
                    cmdSave.CommandText = strSql
                    cmdSave.Parameters.Clear()
                    cmdSave.Parameters.Add("@GroupCode", SqlDbType.VarChar).Value = objRow("GroupCode").ToString
                    cmdSave.Parameters.Add("@AccountID", SqlDbType.VarChar).Value = objRow("AccountID").ToString
                    cmdSave.Parameters.Add("@Functioncode", SqlDbType.VarChar).Value = objRow("Functioncode").ToString
                    cmdSave.ExecuteNonQuery()

                End If
                objRow = Nothing
            Next
            strSql = ""
            objTrans.Commit()
            ' Clearing objTrans after Commit keeps the Catch from calling Rollback on a committed
            ' transaction.
            objTrans = Nothing
            strErrorMsg = "Data saved successfully"

        Catch ez As Exception
            If Not objTrans Is Nothing Then
                objTrans.Rollback()
            End If
            objTrans = Nothing
            ' This text is not returned, because Finally rethrows the stored exception.
            strErrorMsg = "Error"
            ex = ez

        Finally
            If SqlCon.State = ConnectionState.Open Then SqlCon.Close()
            SqlCon = Nothing
            objTrans = Nothing
            objDBA = Nothing
            cmdSave = Nothing
            If Not ex Is Nothing Then
                Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
            End If
            ex = Nothing
        End Try
        Return strErrorMsg
    End Function

End Class
