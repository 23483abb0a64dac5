Option Strict Off
Option Explicit On 

Imports System.Data.SqlClient

''' <summary>
''' Two small code/name lists are handled here: horse groups and activities. Each method opens its
''' own connection through DataBaseAccessSystem, runs one text SQL statement and closes the
''' connection. Any error is rethrown wrapped in an ApplicationException.
''' </summary>
Public Class dsHfmHorseGrpMstr

#Region "SELECT DATA FROM DB"

    ''' <summary>
    ''' Returns HorseGroupMaster rows in a table named "Group", sorted by GroupName. StrFilter is
    ''' appended verbatim after WHERE and must be a valid predicate on that table's columns.
    ''' </summary>
    Function OpenData(ByVal StrFilter As String) As DataSet
        Dim DBConnection As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim DsDetails As DataSet = New DataSet
        Dim aCommand As SqlCommand = New SqlCommand
        Dim DaDetails As SqlDataAdapter = New SqlDataAdapter
        Dim ConnDetails As SqlConnection = DBConnection.dbConnection
        Dim errobj As System.Exception = Nothing

        Try
            Dim strsql As String

            ' GroupID is cast to VARCHAR(50) so callers receive it as a string, the form
            ' UpdateData later quotes in its WHERE clause.
            strsql = "SELECT CAST(GroupID AS VARCHAR(50)) AS GroupID, GroupCode , GroupName " & _
                     "FROM HorseGroupMaster "

            ' A blank or whitespace-only filter means no WHERE clause, and every group is
            ' returned.
            If Trim(StrFilter) <> "" Then
                strsql = strsql & " Where " & StrFilter & " Order By GroupName "
            Else
                strsql = strsql & " Order By GroupName "
            End If


            With aCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = ConnDetails
            End With

            ' Without a connection the adapter is never filled, and the returned DataSet has no
            ' tables.
            If Not IsNothing(aCommand.Connection) Then
                DaDetails.SelectCommand = aCommand
                DaDetails.Fill(DsDetails, "Group")
            End If
            OpenData = DsDetails
            DsDetails = Nothing
            aCommand = Nothing
            DaDetails = Nothing

        Catch ex As System.Exception
            DsDetails = Nothing
            aCommand = Nothing
            DaDetails = Nothing
            errobj = ex
        End Try

        ' This runs after the Try, so the connection is closed whether or not Fill failed; Fill
        ' itself already closes a connection it had to open.
        If ConnDetails.State = ConnectionState.Open Then ConnDetails.Close()
        ConnDetails = Nothing
        DBConnection = Nothing

        ' The message carries the original text, a newline, "dsHfmHorseGrpMstr:" and the name of
        ' the method where the exception arose.
        If Not errobj Is Nothing Then Throw New ApplicationException(errobj.Message & ControlChars.NewLine & TypeName(Me) & ":" & errobj.TargetSite.Name)
        errobj = Nothing

    End Function

    ''' <summary>
    ''' Same pattern as OpenData but against ActivityMaster, sorted by Name. The result table is
    ''' also named "Group", so callers read activities under that name.
    ''' </summary>
    Function OpenDataAct(ByVal StrFilter As String) As DataSet
        Dim DBConnection As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim DsDetails As DataSet = New DataSet
        Dim aCommand As SqlCommand = New SqlCommand
        Dim DaDetails As SqlDataAdapter = New SqlDataAdapter
        Dim ConnDetails As SqlConnection = DBConnection.dbConnection
        Dim errobj As System.Exception = Nothing

        Try
            Dim strsql As String

            ' ActivityID is cast to a string just as GroupID is, so both lists expose their key
            ' the same way.
            strsql = "SELECT CAST(ActivityID AS VARCHAR(50)) AS ActivityID, Code , Name " & _
                     "FROM ActivityMaster "

            If Trim(StrFilter) <> "" Then
                strsql = strsql & " Where " & StrFilter & " Order By Name "
            Else
                strsql = strsql & " Order By Name "
            End If


            With aCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = ConnDetails
            End With

            If Not IsNothing(aCommand.Connection) Then
                DaDetails.SelectCommand = aCommand
                DaDetails.Fill(DsDetails, "Group")
            End If
            OpenDataAct = DsDetails
            DsDetails = Nothing
            aCommand = Nothing
            DaDetails = Nothing

        Catch ex As System.Exception
            DsDetails = Nothing
            aCommand = Nothing
            DaDetails = Nothing
            errobj = ex
        End Try

        If ConnDetails.State = ConnectionState.Open Then ConnDetails.Close()
        ConnDetails = Nothing
        DBConnection = Nothing

        If Not errobj Is Nothing Then Throw New ApplicationException(errobj.Message & ControlChars.NewLine & TypeName(Me) & ":" & errobj.TargetSite.Name)
        errobj = Nothing

    End Function

#End Region

#Region "Insert Data"

    ' adds a new record and return the error description
    'Parameter DsDetails, the dataset containing data to be inserted
    'Parameter strmnuitem, the details of MenuItem which is selected
    Function InsertData(ByVal DsDetails As DataSet, ByVal strmnuitem As String) As String

        ' strmnuitem picks the target table: exactly "Horse Group Master" inserts into
        ' HorseGroupMaster, and any other value, including empty, inserts into ActivityMaster. In
        ' either case row 0 of table 0 must have Code and Name columns. Success returns "";
        ' failure rolls back and throws.
        Dim ErrDesc As String
        Dim ConnDetails As SqlConnection
        Dim errobj As System.Exception = Nothing
        Dim DBConnection As DataBaseAccessSystem
        Dim Misc As dsMiscelleanous
        Dim aCommand As SqlCommand = New SqlCommand
        DBConnection = New DataBaseAccessSystem
        ConnDetails = DBConnection.dbConnection
        Misc = New dsMiscelleanous
        ' BeginTransaction requires an already open connection. It sits outside the Try, so a
        ' failure here is neither wrapped nor cleaned up below.
        Dim Tanx As SqlTransaction = ConnDetails.BeginTransaction(IsolationLevel.ReadCommitted)

        Try
            Dim strsql, newID As String

            ErrDesc = ""

            ' The ID is obtained before the branch, on the same transaction, and becomes GroupID
            ' or ActivityID depending on strmnuitem.
            newID = Misc.GetNewID(ConnDetails, Tanx)
            If strmnuitem = "Horse Group Master" Then

                strsql = "INSERT INTO HorseGroupMaster( [GroupID], [GroupCode], [GroupName]) VALUES("
                strsql &= "  '" & newID & "'"
                ' An empty Code or Name becomes SQL Null; otherwise quotes are doubled and the
                ' value is trimmed and quoted, e.g. " a'b " becomes 'a''b'.
                strsql &= ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
                strsql &= ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Name") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Name"), "'", "''")) & "'", "Null")
                strsql &= " )"
            Else
                ' The activity branch writes the dataset's same Code and Name columns into
                ' ActivityMaster's Code and Name.
                strsql = "INSERT INTO ActivityMaster( [ActivityID], [Code], [Name]) VALUES("
                strsql &= "  '" & newID & "'"
                strsql &= ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
                strsql &= ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Name") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Name"), "'", "''")) & "'", "Null")
                strsql &= " )"

            End If

            With aCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = ConnDetails
                .Transaction = Tanx
                .ExecuteNonQuery()
            End With
            ' Commit happens only if the INSERT did not throw; otherwise the Catch rolls back.
            Tanx.Commit()

            ErrDesc = ""

            Misc = Nothing
            Tanx = Nothing
        Catch ex As System.Exception
            ' Rollback undoes the insert together with anything GetNewID did on Tanx. The error is
            ' then rethrown after the connection closes.
            Tanx.Rollback()
            ErrDesc = ex.Message
            Tanx = Nothing
            errobj = ex
        End Try

        If ConnDetails.State = ConnectionState.Open Then ConnDetails.Close()
        ConnDetails = Nothing
        DBConnection = Nothing

        If Not errobj Is Nothing Then Throw New ApplicationException(errobj.Message & ControlChars.NewLine & TypeName(Me) & ":" & errobj.TargetSite.Name)
        errobj = Nothing
        Return ErrDesc
    End Function

#End Region

#Region "Update Data"

    ' Updates an existing record and return the description )
    'Parameter DsDetails, the dataset containing data to be Updated
    'Parameter strmnuitem, the details of MenuItem which is selected
    Function UpdateData(ByVal DsDetails As DataSet, ByVal strmnuitem As String) As String

        ' Uses the same table switch on strmnuitem as InsertData. Both branches take the key from
        ' row 0's "CodeID" column and overwrite Code and Name, turning empty values into Null.
        ' Affected rows are not counted, so an unmatched key still commits and returns "".
        Dim ErrDesc As String
        Dim ConnDetails As SqlConnection
        Dim errobj As System.Exception = Nothing
        Dim aCommand As SqlCommand = New SqlCommand
        Dim DBConnection As DataBaseAccessSystem
        Dim Misc As dsMiscelleanous
        DBConnection = New DataBaseAccessSystem
        ConnDetails = DBConnection.dbConnection
        Misc = New dsMiscelleanous
        Dim Tanx As SqlTransaction = ConnDetails.BeginTransaction(IsolationLevel.ReadCommitted)

        Try
            Dim strsql As String

            ErrDesc = ""
            If strmnuitem = "Horse Group Master" Then


                strsql = "UPDATE Horsegroupmaster SET "
                strsql &= "  [GroupCode] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
                strsql &= ", [GroupName] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Name") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Name"), "'", "''")) & "'", "Null")
                strsql &= " "

                ' CodeID is quote-escaped but not trimmed; a DBNull CodeID becomes an empty
                ' string.
                strsql &= " WHERE [GroupID] = '" & Replace(Convert.ToString(DsDetails.Tables(0).Rows(0).Item("CodeID")), "'", "''") & "'"
            Else

                strsql = "UPDATE ActivityMaster SET "
                strsql &= "  [Code] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
                strsql &= ", [Name] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Name") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Name"), "'", "''")) & "'", "Null")
                strsql &= " "

                ' The activity branch matches the same CodeID value against ActivityID.
                strsql &= " WHERE [ActivityID] = '" & Replace(Convert.ToString(DsDetails.Tables(0).Rows(0).Item("CodeID")), "'", "''") & "'"
            End If

            With aCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = ConnDetails
                .Transaction = Tanx
                .ExecuteNonQuery()
            End With
            ' Reached only when the UPDATE succeeded; a failed statement goes to the Catch and is
            ' rolled back.
            Tanx.Commit()
            ErrDesc = ""
            Misc = Nothing
            Tanx = Nothing
        Catch ex As System.Exception
            Tanx.Rollback()
            ErrDesc = ex.Message
            Tanx = Nothing
            errobj = ex
        End Try

        If ConnDetails.State = ConnectionState.Open Then ConnDetails.Close()
        ConnDetails = Nothing
        DBConnection = Nothing

        ' The connection is already closed by this point; only then is the wrapped exception, with
        ' class and method name, thrown.
        If Not errobj Is Nothing Then Throw New ApplicationException(errobj.Message & ControlChars.NewLine & TypeName(Me) & ":" & errobj.TargetSite.Name)
        errobj = Nothing
        Return ErrDesc
    End Function


#End Region
End Class
