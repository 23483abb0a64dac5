Option Explicit On
Imports System.Data
Imports System.Data.SqlClient

Public Class dsCodeMaster

    ''' <summary>
    ''' Reads rows from the Code table into a DataSet whose single table is named "Code" and holds
    ''' the columns CodeID, Code, Name and CodeTypeID, sorted by Name; StrFilter is an optional SQL
    ''' condition that narrows the rows.
    ''' </summary>
    Public Function OpenData(ByVal StrFilter As String) As DataSet
        Dim de_sys As New DataBaseAccessSystem
        Dim rsltCode As New DataSet
        Dim ds_Code As DataSet
        Dim cmd_Code As New SqlCommand
        Dim da_Code As New SqlDataAdapter
        ' Each method in this class takes its own connection from a new DataBaseAccessSystem and
        ' closes it before returning, so no connection is shared between calls.
        Dim connGoldDust As SqlConnection = de_sys.dbConnection

        ' Any failure is stored here instead of being rethrown at once, so that the connection is
        ' closed first and the error is raised only at the end.
        Dim errNo As Exception = Nothing
        Try
            Dim strSqlxx As String
            ' Both ID columns are cast to VARCHAR(50) so that callers receive them as strings.
            strSqlxx = "SELECT CAST(CodeID AS VARCHAR(50)) AS CodeID " & _
                        " , Code , Name" & _
                        " ,Cast(CodeTypeID as Varchar(50)) as CodeTypeID " & _
                        " FROM [Code] "
            ' Trim is used only for this test: a filter of spaces alone adds no WHERE clause,
            ' while any other filter is appended exactly as passed. For example, "Code = 'A1'"
            ' produces "... FROM [Code]  Where Code = 'A1' Order By Name ".
            If Trim$(StrFilter) <> "" Then
                strSqlxx = strSqlxx + (" Where " & StrFilter & " Order By Name ")
            Else
                strSqlxx += " Order By Name "
            End If
            With cmd_Code
                .CommandType = CommandType.Text
                .CommandText = strSqlxx
                .Connection = connGoldDust
            End With
            ' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards,
            ' so this path does not need the connection to be opened beforehand.
            If Not IsNothing(cmd_Code.Connection) Then
                da_Code.SelectCommand = cmd_Code
                da_Code.Fill(rsltCode, "Code")
            End If

            ds_Code = rsltCode
            rsltCode = Nothing
            cmd_Code = Nothing
            da_Code = Nothing
        Catch eX As Exception
            rsltCode = Nothing
            cmd_Code = Nothing
            da_Code = Nothing
            errNo = eX
        End Try
        ' Fill leaves a connection open only if it was already open when Fill started, and that is
        ' the case closed here.
        If connGoldDust.State = ConnectionState.Open Then
            connGoldDust.Close()
        End If
        connGoldDust = Nothing
        de_sys = Nothing
        If Not errNo Is Nothing Then
            ' The caller gets the original message, a line break, then the class name and the
            ' method that threw. That method can be inside SqlClient rather than in this class,
            ' for example "dsCodeMaster:" followed by a library method name.
            Throw New ApplicationException(errNo.Message & vbCrLf & (TypeName(Me)) & ":" & errNo.TargetSite.Name)
        End If
        errNo = Nothing
        Return ds_Code
    End Function
    ''' <summary>
    ''' Lists the codes of one fixed code type for a single company, aliased as StoreTypeID and
    ''' StoretypeName, in a table named "StoreType" that is suited to binding a combo box.
    ''' </summary>
    Public Function fillCombo(ByVal StrCompanyID As String) As DataSet
        Dim de_sys As New DataBaseAccessSystem
        Dim rsltStoreType As New DataSet
        Dim ds_StoreType As DataSet
        Dim cmd_StoreType As New SqlCommand
        Dim da_StoreType As New SqlDataAdapter
        Dim connGoldDust As SqlConnection = de_sys.dbConnection
        Dim errNo As Exception = Nothing
        Try
            Dim strSqlxx As String
            ' The code type is a fixed literal, so this query never returns codes of any other
            ' type.
            strSqlxx = "Select CodeId as StoreTypeID, Name as StoretypeName from Code where CodetypeID='C013FA8B-3FA9-11D6-B3AE-0050BA899FDD'"
            ' Filters
            strSqlxx = strSqlxx + " and CompanyID=@CompanyID"
            strSqlxx += " Order By Name "
            ' If a Nothing company ID were passed straight through, the parameter would carry no
            ' value; If() sends an empty string instead so the command still has a value to bind.
            cmd_StoreType.Parameters.AddWithValue("@CompanyID", If(StrCompanyID, ""))

            With cmd_StoreType
                .CommandType = CommandType.Text
                .CommandText = strSqlxx
                .Connection = connGoldDust
            End With

            If Not IsNothing(cmd_StoreType.Connection) Then
                da_StoreType.SelectCommand = cmd_StoreType
                da_StoreType.Fill(rsltStoreType, "StoreType")
            End If

            ds_StoreType = rsltStoreType
            rsltStoreType = Nothing
            cmd_StoreType = Nothing
            da_StoreType = Nothing
        Catch eX As Exception
            rsltStoreType = Nothing
            cmd_StoreType = Nothing
            da_StoreType = Nothing
            errNo = eX
        End Try

        If connGoldDust.State = ConnectionState.Open Then
            connGoldDust.Close()
        End If
        connGoldDust = Nothing
        de_sys = Nothing
        If Not errNo Is Nothing Then
            Throw New ApplicationException(errNo.Message & vbCrLf & (TypeName(Me)) & ":" & errNo.TargetSite.Name)
        End If
        errNo = Nothing
        Return ds_StoreType
    End Function
    ''' <summary>
    ''' Inserts one Code row built from the first row of the first table in DsDetails. That row must
    ''' have Code, Name, StartDate, CodeTypeID and CompanyID columns. The ID and the insert run in
    ''' one transaction.
    ''' </summary>
    Public Function InsertData(ByVal DsDetails As DataSet) As String
        Dim de_sys As New DataBaseAccessSystem
        Dim connGoldDust As SqlConnection
        connGoldDust = de_sys.dbConnection
        Dim errNo As Exception = Nothing
        Dim cmd_insert As New SqlCommand
        Dim transGoldDust As SqlTransaction
        Dim dbfn As New dsMiscelleanous
        ' BeginTransaction needs the connection to be open already, so dbConnection must hand back
        ' an open connection for this method and the three that follow.
        transGoldDust = connGoldDust.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim StrError As String = ""
        Try
            Dim strSqlxx, strNewID As String

            ' GetNewID receives the same connection and transaction, so any work it does commits
            ' or rolls back together with the insert. Its result is spliced into the SQL as the
            ' quoted CodeID.
            strNewID = dbfn.GetNewID(connGoldDust, transGoldDust)
            ' The VALUES list below must keep the same order as these eight columns.
            strSqlxx = "INSERT INTO Code( [CodeID], [Code], [Name], [StartDate], [EndDate], [CodeTypeID], [CompanyID],[IsSystem]) VALUES("

            'CodeID
            strSqlxx = strSqlxx + "  '" & strNewID & "'"
            ' Code
            strSqlxx = strSqlxx + ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
            ' Name
            strSqlxx = strSqlxx + ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Name") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Name"), "'", "''")) & "'", "Null")
            ' StartDate
            strSqlxx = strSqlxx + ",  " & If(Not IsDBNull(DsDetails.Tables(0).Rows(0).Item("StartDate")), "@StartDate", "Null")
            ' This parameter is always added, but the SQL refers to it only when StartDate is not
            ' DBNull. Otherwise the literal Null is written into the statement instead.
            cmd_insert.Parameters.AddWithValue("@StartDate", If(IsDBNull(DsDetails.Tables(0).Rows(0).Item("StartDate")), CObj(DBNull.Value), CObj(CDate(DsDetails.Tables(0).Rows(0).Item("StartDate")))))
            ' EndDate
            strSqlxx = strSqlxx + ",  Null "
            ' CodeTypeID
            strSqlxx = strSqlxx + ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("CodeTypeID") <> "", "@CodeTypeID", "Null")
            ' When CodeTypeID is an empty string, the SQL holds the literal Null and this
            ' parameter goes unused.
            cmd_insert.Parameters.AddWithValue("@CodeTypeID", DsDetails.Tables(0).Rows(0).Item("CodeTypeID"))


            ' CompanyID follows the same rule as CodeTypeID: an empty string becomes a literal
            ' Null, and any other value is bound through @CompanyID.
            strSqlxx = strSqlxx + ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("CompanyID") <> "", "@CompanyID", "Null")
            cmd_insert.Parameters.AddWithValue("@CompanyID", DsDetails.Tables(0).Rows(0).Item("CompanyID"))
            ' IsSystem is always written as 1 for rows inserted here.
            strSqlxx = strSqlxx + ", 1 )"

            With cmd_insert
                .CommandType = CommandType.Text
                .CommandText = strSqlxx
                .Connection = connGoldDust
                .Transaction = transGoldDust
                .ExecuteNonQuery()
            End With
            cmd_insert = Nothing
            ' Commit happens only after ExecuteNonQuery succeeds. If ExecuteNonQuery throws, the
            ' Catch rolls back the insert and any work GetNewID did in the transaction.
            transGoldDust.Commit()
            StrError = ""
            dbfn = Nothing
            transGoldDust = Nothing
        Catch eX As Exception
            transGoldDust.Rollback()
            StrError = eX.Message
            transGoldDust = Nothing
            errNo = eX
        End Try
        If connGoldDust.State = ConnectionState.Open Then
            connGoldDust.Close()
        End If
        connGoldDust = Nothing
        de_sys = Nothing
        If Not errNo Is Nothing Then
            Throw New ApplicationException(errNo.Message & vbCrLf & (TypeName(Me)) & ":" & errNo.TargetSite.Name)
        End If
        errNo = Nothing
        ' Every failure is rethrown above as an ApplicationException, so a caller that gets a
        ' return value always receives an empty string.
        Return StrError
    End Function
    ''' <summary>
    ''' Overwrites only Code and Name on the Code row whose CodeID matches the first row of
    ''' DsDetails. Other columns are left as they are.
    ''' </summary>
    Public Function UpdateData(ByVal DsDetails As DataSet)
        Dim de_sys As New DataBaseAccessSystem
        Dim connGoldDust As SqlConnection
        connGoldDust = de_sys.dbConnection
        Dim errNo As Exception = Nothing
        Dim cmd_insert As New SqlCommand
        Dim transGoldDust As SqlTransaction
        Dim dbfn As New dsMiscelleanous
        transGoldDust = connGoldDust.BeginTransaction(IsolationLevel.ReadCommitted)
        ' StrError is declared As Object and the function has no return type, so the result
        ' reaches callers as Object.
        Dim StrError As Object = ""
        Try
            Dim strSqlxx As String

            strSqlxx = "UPDATE Code SET "
            ' Single quotes are doubled before trimming and quoting, so O'Brien is written as
            ' 'O''Brien'. The empty test runs before Trim, so a value of only spaces is written as
            ' '' rather than Null.
            strSqlxx = strSqlxx + "  [Code] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
            strSqlxx = strSqlxx + ", [Name] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Name") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Name"), "'", "''")) & "'", "Null")
            strSqlxx += " "

            ' Only the key is bound as a parameter; Code and Name are already inlined as literals
            ' above.
            strSqlxx = strSqlxx & " WHERE [CodeID] = @CodeID"
            cmd_insert.Parameters.AddWithValue("@CodeID", DsDetails.Tables(0).Rows(0).Item("CodeID"))


            With cmd_insert
                .CommandType = CommandType.Text
                .CommandText = strSqlxx
                .Connection = connGoldDust
                .Transaction = transGoldDust
                ' The affected-row count is not checked, so if no row has this CodeID the
                ' transaction still commits and the method returns normally.
                .ExecuteNonQuery()
            End With
            cmd_insert = Nothing
            transGoldDust.Commit()
            StrError = ""
            dbfn = Nothing
            transGoldDust = Nothing
        Catch eX As Exception
            transGoldDust.Rollback()
            StrError = eX.Message
            transGoldDust = Nothing
            errNo = eX
        End Try
        If connGoldDust.State = ConnectionState.Open Then
            connGoldDust.Close()
        End If
        connGoldDust = Nothing
        de_sys = Nothing
        If Not errNo Is Nothing Then
            Throw New ApplicationException(errNo.Message & vbCrLf & (TypeName(Me)) & ":" & errNo.TargetSite.Name)
        End If
        errNo = Nothing
        Return StrError
    End Function
    ''' <summary>
    ''' Inserts one Store row from the first row of DsDetails, which needs Code, Name, StoreTypeID,
    ''' StartDate and LocationID. The store ID and the insert share one transaction, as in
    ''' InsertData.
    ''' </summary>
    Public Function InsertStore(ByVal DsDetails As DataSet) As String
        Dim de_sys As New DataBaseAccessSystem
        Dim connGoldDust As SqlConnection
        connGoldDust = de_sys.dbConnection
        Dim errNo As Exception = Nothing
        Dim cmd_insert As New SqlCommand
        Dim transGoldDust As SqlTransaction
        Dim dbfn As New dsMiscelleanous
        transGoldDust = connGoldDust.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim StrError As String = ""
        Try
            Dim strSqlxx, strNewID As String

            strNewID = dbfn.GetNewID(connGoldDust, transGoldDust)
            ' The StoreTypeID value from DsDetails is stored in the Store table's Type column.
            strSqlxx = "INSERT INTO Store(StoreID,Code,Name,Type,StartDate,EndDate,LocationID) VALUES("
            ' StoreID
            strSqlxx = strSqlxx + "  '" & strNewID & "'"
            ' Code
            strSqlxx = strSqlxx + ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
            ' Name
            strSqlxx = strSqlxx + ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("Name") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Name"), "'", "''")) & "'", "Null")
            ' Type
            strSqlxx = strSqlxx + ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("StoreTypeID") <> "", "@StoreTypeID", "Null")
            ' As with CodeTypeID in InsertData, an empty StoreTypeID leaves this parameter unused
            ' and writes the literal Null.
            cmd_insert.Parameters.AddWithValue("@StoreTypeID", DsDetails.Tables(0).Rows(0).Item("StoreTypeID"))
            ' StartDate
            strSqlxx = strSqlxx + ",  " & If(Not IsDBNull(DsDetails.Tables(0).Rows(0).Item("StartDate")), "'" & CDate(DsDetails.Tables(0).Rows(0).Item("StartDate")).ToString("MM/dd/yyyy") & "'", "Null")
            ' EndDate
            strSqlxx = strSqlxx + ",  Null "
            ' LocationID
            strSqlxx = strSqlxx + ",  " & IIf(DsDetails.Tables(0).Rows(0).Item("LocationID") <> "", "@LocationID", "Null")
            ' LocationID follows the same empty-to-Null rule. The parameter is always added, but
            ' the SQL refers to it only for a value that is not empty.
            cmd_insert.Parameters.AddWithValue("@LocationID", DsDetails.Tables(0).Rows(0).Item("LocationID"))
            ' Unlike InsertData, no IsSystem value is written and StartDate is inlined as a
            ' month/day/four-digit-year literal instead of being bound as a parameter.
            strSqlxx = strSqlxx + ")"

            With cmd_insert
                .CommandType = CommandType.Text
                .CommandText = strSqlxx
                .Connection = connGoldDust
                .Transaction = transGoldDust
                .ExecuteNonQuery()
            End With
            cmd_insert = Nothing
            transGoldDust.Commit()
            StrError = ""
            dbfn = Nothing
            transGoldDust = Nothing
        Catch eX As Exception
            transGoldDust.Rollback()
            StrError = eX.Message
            transGoldDust = Nothing
            errNo = eX
        End Try
        If connGoldDust.State = ConnectionState.Open Then
            connGoldDust.Close()
        End If
        connGoldDust = Nothing
        de_sys = Nothing
        If Not errNo Is Nothing Then
            Throw New ApplicationException(errNo.Message & vbCrLf & (TypeName(Me)) & ":" & errNo.TargetSite.Name)
        End If
        errNo = Nothing
        Return StrError
    End Function
    ''' <summary>
    ''' Overwrites only Code and Name on the Store row whose StoreID matches the first row of
    ''' DsDetails. It uses the same quoting, transaction and error handling as UpdateData.
    ''' </summary>
    Public Function UpdateStore(ByVal DsDetails As DataSet) As String
        Dim de_sys As New DataBaseAccessSystem
        Dim connGoldDust As SqlConnection
        connGoldDust = de_sys.dbConnection
        Dim errNo As Exception = Nothing
        Dim cmd_insert As New SqlCommand
        Dim transGoldDust As SqlTransaction
        Dim dbfn As New dsMiscelleanous
        transGoldDust = connGoldDust.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim StrError As String = ""
        Try
            Dim strSqlxx As String

            strSqlxx = "UPDATE Store SET "
            strSqlxx = strSqlxx + "  [Code] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Code") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Code"), "'", "''")) & "'", "Null")
            strSqlxx = strSqlxx + ", [Name] = " & IIf(DsDetails.Tables(0).Rows(0).Item("Name") <> "", "'" & Trim(Replace(DsDetails.Tables(0).Rows(0).Item("Name"), "'", "''")) & "'", "Null")
            strSqlxx += " "

            strSqlxx = strSqlxx & " WHERE [StoreID] = @StoreID"
            ' StoreID is read from DsDetails as is, so the row must carry the key of an existing
            ' store.
            cmd_insert.Parameters.AddWithValue("@StoreID", DsDetails.Tables(0).Rows(0).Item("StoreID"))


            With cmd_insert
                .CommandType = CommandType.Text
                .CommandText = strSqlxx
                .Connection = connGoldDust
                .Transaction = transGoldDust
                ' A StoreID that matches no row updates nothing and still commits, because the
                ' returned row count is ignored.
                .ExecuteNonQuery()
            End With
            cmd_insert = Nothing
            transGoldDust.Commit()
            StrError = ""
            dbfn = Nothing
            transGoldDust = Nothing
        Catch eX As Exception
            transGoldDust.Rollback()
            StrError = eX.Message
            transGoldDust = Nothing
            errNo = eX
        End Try
        If connGoldDust.State = ConnectionState.Open Then
            connGoldDust.Close()
        End If
        connGoldDust = Nothing
        de_sys = Nothing
        If Not errNo Is Nothing Then
            Throw New ApplicationException(errNo.Message & vbCrLf & (TypeName(Me)) & ":" & errNo.TargetSite.Name)
        End If
        errNo = Nothing
        ' The method returns normally only on success, so this value is always an empty string.
        Return StrError
    End Function
End Class
