Option Strict Off
Option Explicit On 

Imports System.Data.SqlClient

''' <summary>
''' Horse records are read, inserted and updated here. Each call creates its own
''' DataBaseAccessSystem connection, runs one SQL statement built as text, and closes the connection
''' before returning or rethrowing.
''' </summary>
Public Class dsHFMHorseMaster
#Region "SELECT DATA FROM DB"

    ''' <summary>
    ''' Returns a DataSet whose "Horse" table holds one row per horse, joined to its group's name.
    ''' StrFilter is pasted verbatim after WHERE, so it must be a valid SQL predicate and may use
    ''' the HM and HGM aliases, e.g. "HM.Age &gt; 3".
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
            ' The inner join drops any horse whose GroupID has no HorseGroupMaster row. Both IDs
            ' are cast to VARCHAR(50) so callers receive them as strings.
            strsql = "SELECT CAST(HM.HorseID AS VARCHAR(50)) AS HorseID  , hm.HorseCode , HM.Weight,Hm.Height,HM.Age,HM.PurchaseDate, Cast(HM.GroupID as Varchar(50)) as GroupID, HGM.GroupName " & _
                     " FROM HorseMaster as HM inner join HorseGroupMaster as HGM on HM.GroupID=HGM.GroupID"

            ' A filter that is empty or only spaces adds no WHERE clause, so every joined row
            ' comes back; both branches end with the same ORDER BY.
            If Trim(StrFilter) <> "" Then
                strsql = strsql & " Where " & StrFilter & " Order By HorseCode "
            Else
                strsql = strsql & " Order By HorseCode "
            End If


            With aCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = ConnDetails
            End With

            ' If dbConnection gave no connection, Fill is skipped and the returned DataSet has no
            ' tables.
            If Not IsNothing(aCommand.Connection) Then
                DaDetails.SelectCommand = aCommand
                DaDetails.Fill(DsDetails, "Horse")
            End If
            OpenData = DsDetails
            DsDetails = Nothing
            aCommand = Nothing
            DaDetails = Nothing

        Catch ex As System.Exception
            DsDetails = Nothing
            OpenData = Nothing
            aCommand = Nothing
            DaDetails = Nothing
            errobj = ex
        End Try

        ' Fill opens a closed connection itself and closes it again, so this matters only when
        ' dbConnection returned one already open. It sits after the Try so it runs on both success
        ' and failure.
        If ConnDetails.State = ConnectionState.Open Then ConnDetails.Close()
        ConnDetails = Nothing
        DBConnection = Nothing

        ' A captured error is rethrown only after cleanup, as an ApplicationException whose
        ' message is the original text, a newline, then "dsHFMHorseMaster:" and the name of the
        ' method where the exception arose.
        If Not errobj Is Nothing Then Throw New ApplicationException(errobj.Message & ControlChars.NewLine & TypeName(Me) & ":" & errobj.TargetSite.Name)
        errobj = Nothing
    End Function

#End Region


#Region "Insert Data"

    ' adds a new record and return the error description
    'Parameter DsDetails, the dataset containing data to be inserted
    Function InsertData(ByVal DsDetails As DataSet) As String

        ' Only row 0 of table 0 is read; it must carry Code, Weight, Height, Age, PurchaseDate and
        ' GroupID columns. Success returns the empty string, while a failure surfaces as the
        ' thrown exception after rollback rather than as a returned description.
        Dim ErrDesc As String
        Dim ConnDetails As SqlConnection
        Dim errobj As System.Exception = Nothing
        Dim DBConnection As DataBaseAccessSystem
        Dim Misc As dsMiscelleanous
        Dim aCommand As SqlCommand = New SqlCommand
        DBConnection = New DataBaseAccessSystem
        ConnDetails = DBConnection.dbConnection
        Misc = New dsMiscelleanous
        ' BeginTransaction needs an open connection, so dbConnection must hand back one already
        ' open. Because this sits outside the Try, an error here propagates without the cleanup
        ' below.
        Dim Tanx As SqlTransaction = ConnDetails.BeginTransaction(IsolationLevel.ReadCommitted)

        Try
            Dim strsql, newID As String

            ErrDesc = ""

            ' GetNewID receives the same connection and transaction, and its string result is
            ' written, quoted, as the new HorseID.
            newID = Misc.GetNewID(ConnDetails, Tanx)
            strsql = "INSERT INTO HorseMaster( [HorseID], [HorseCode], [Weight], [Height], [Age], [PurchaseDate],[GroupID]) VALUES("
            strsql &= "  '" & newID & "'"
            ' Each text field follows one rule: an empty value becomes SQL Null; otherwise single
            ' quotes are doubled and the result is trimmed and quoted, so " it's " becomes
            ' 'it''s'. IIf evaluates both branches before choosing.
            strsql &= ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
            strsql &= ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Weight") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Weight"), "'", "''")) & "'", "Null")
            strsql &= ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("height") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Height"), "'", "''")) & "'", "Null")
            strsql &= ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Age") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Age"), "'", "''")) & "'", "Null")
            ' If short-circuits, so CDate runs only when PurchaseDate is not DBNull; the date is
            ' then sent as a quoted month/day/four-digit-year string.
            strsql &= ",  " & If(Not IsDBNull(DsDetails.Tables(0).Rows(0).Item("PurchaseDate")), "'" & CDate(DsDetails.Tables(0).Rows(0).Item("PurchaseDate")).ToString("MM/dd/yyyy") & "'", "Null")
            ' GroupID is converted with Convert.ToString and quote-escaped but, unlike the other
            ' fields, not trimmed.
            strsql &= ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("GroupID") <> "", "'" & Replace(Convert.ToString(DsDetails.Tables(0).Rows(0).Item("GroupID")), "'", "''") & "'", "Null")
            strsql &= " )"

            With aCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = ConnDetails
                .Transaction = Tanx
                .ExecuteNonQuery()
            End With
            ' Commit is reached only if ExecuteNonQuery did not throw; otherwise the Catch rolls
            ' back.
            Tanx.Commit()

            ErrDesc = ""

            Misc = Nothing
            Tanx = Nothing
        Catch ex As System.Exception
            ' Rollback undoes everything done on Tanx, including anything GetNewID ran with it.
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
    Function UpdateData(ByVal DsDetails As DataSet) As String

        ' Overwrites all six editable columns of the horse whose HorseID matches row 0's HorseID,
        ' and empty values clear a column to Null. The affected-row count is not checked, so a
        ' HorseID that matches nothing still commits and returns "".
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

            strsql = "UPDATE HorseMaster SET "
            strsql &= "  [HorseCode] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
            strsql &= ", [Weight] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Weight") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Weight"), "'", "''")) & "'", "Null")
            strsql &= ", [Height] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Height") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Height"), "'", "''")) & "'", "Null")
            strsql &= ", [Age] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Age") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Age"), "'", "''")) & "'", "Null")
            ' Same date rule as InsertData: only a non-DBNull PurchaseDate goes through CDate.
            strsql &= ", [Purchasedate] = " & If(Not IsDBNull(DsDetails.Tables(0).Rows(0).Item("PurchaseDate")), "'" & CDate(DsDetails.Tables(0).Rows(0).Item("PurchaseDate")).ToString("MM/dd/yyyy") & "'", "Null")
            ' Unlike the insert, GroupID here is trimmed as well as escaped.
            strsql &= ", [GroupID] = " & IIf(DsDetails.Tables(0).Rows(0).Item("GroupID") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("GroupID"), "'", "''")) & "'", "Null")

            ' HorseID is quote-escaped the same way; a DBNull HorseID converts to an empty string.
            strsql &= " WHERE [HorseID] = '" & Replace(Convert.ToString(DsDetails.Tables(0).Rows(0).Item("HorseID")), "'", "''") & "'"

            With aCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = ConnDetails
                .Transaction = Tanx
                .ExecuteNonQuery()
            End With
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

        ' Same wrap-and-rethrow as the other methods, done only after the connection is closed.
        If Not errobj Is Nothing Then Throw New ApplicationException(errobj.Message & ControlChars.NewLine & TypeName(Me) & ":" & errobj.TargetSite.Name)
        errobj = Nothing
        Return ErrDesc
    End Function


#End Region


End Class
