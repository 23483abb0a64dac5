' Shared SQL Server helpers for a larger application: null substitution, audit and query logging,
' queueing queries for other locations, document date and year checks, parameter lookups, and
' serial numbers for documents, transfer tags and AR numbers. Most methods follow one pattern.
' They build a SqlCommand and run it on either a connection and transaction passed in by the
' caller or a connection from DataBaseAccessSystem.dbConnection. Any exception is kept in a local,
' resources are released, and it is then rethrown wrapped in an ApplicationException. Methods
' given a transaction leave commit and rollback to the caller; Get_ARNumber begins, commits and
' rolls back its own. ExportData relies on GetTagNo and ExecuteSQL, and Get_Doc_ID and
' Get_ARNumber call GetNewID on their own transaction when they insert counter rows.
Imports System.Data.SqlClient
Imports System.IO



''' <summary>
''' The class has no fields, so every method is stateless: each call builds its own commands,
''' adapters and datasets, and one instance can serve any number of calls.
''' </summary>
Public Class dsMiscelleanous
#Region "Internal Function "
    '-----------------------------------------------------------
    '   Sub / Function Name   : Ifnull()
    '   Parameters            : 2
    '   Return                : Object
    '   Description           : Replace the null value with some string
    '-----------------------------------------------------------
    Friend Function Ifnull(ByVal Parm As Object, ByVal Ret As Object) As Object
        ' The exception is captured rather than left to propagate, so the method can run the
        ' shared wrap-and-rethrow step below once after the Try.
        Dim objException As Exception = Nothing
        Try
            ' IsDBNull matches only DBNull.Value, so a Parm of Nothing is returned unchanged
            ' rather than replaced. IIf evaluates both Ret and Parm before choosing. Example:
            ' Ifnull(DBNull.Value, "") gives "", and Ifnull(5, "") gives 5.
            Ifnull = IIf(IsDBNull(Parm) = True, Ret, Parm)
        Catch ex As Exception
            objException = ex
        End Try
        If Not objException Is Nothing Then
            ' The wrapper keeps only the original message, followed by a line with the class name
            ' and the name of the failing method from TargetSite. The original exception type and
            ' stack trace are not carried over, so callers of every method here see an
            ' ApplicationException.
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function


    '-----------------------------------------------------------
    '   Sub / Function Name   : UpdateAuditLog()
    '   Parameters            : 8
    '   Return                :
    '   Description           : Insert the transaction details into the audit log.
    '-----------------------------------------------------------
    Friend Sub UpdateAuditLog(ByVal StrLocId As String, ByVal StrUserId As String, ByVal strLogindate As Date, ByVal strTranName As String, ByVal strTranMode As String, ByVal strsystemIP As String, ByVal Sqltran As SqlTransaction, ByVal conn As SqlConnection)
        ' Writes one SndAudit row on the caller's connection and transaction, so the audit row
        ' commits or rolls back together with the caller's work; the connection must already be
        ' open.
        Dim objException As Exception = Nothing
        Dim strSQL As String
        Dim objCommand As New SqlCommand
        Dim objDataAdapter As New SqlDataAdapter
        Try
            strSQL = "Insert into SndAudit(LOC_ID, USER_ID, TRAN_NAME, TRAN_MODE, SYSTEMDATE,SYSTEM_IP) values "
            strSQL = strSQL & "(@LOC_ID, @USER_ID, @TRAN_NAME, @TRAN_MODE, @SYSTEMDATE, @SYSTEM_IP)"
            With objCommand
                .CommandType = CommandType.Text
                .Transaction = Sqltran
                .CommandText = strSQL
                .Connection = conn
                ' If(x, "") turns a Nothing string into an empty string. A parameter whose value
                ' is Nothing is not sent to SQL Server, and the insert would then fail for a
                ' missing parameter.
                .Parameters.AddWithValue("@LOC_ID", If(StrLocId, ""))
                .Parameters.AddWithValue("@USER_ID", If(StrUserId, ""))
                .Parameters.AddWithValue("@TRAN_NAME", If(strTranName, ""))
                .Parameters.AddWithValue("@TRAN_MODE", If(strTranMode, ""))
                ' Only the date part is stored, sent as text in month/day/year order for SQL
                ' Server to convert; any time of day in strLogindate is dropped. Example: the
                ' fourth day of the second month is sent as "02/04/" followed by the four-digit
                ' year.
                .Parameters.AddWithValue("@SYSTEMDATE", Format(strLogindate, "MM/dd/yyyy"))
                .Parameters.AddWithValue("@SYSTEM_IP", If(strsystemIP, ""))
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            objException = ex
        End Try
        objDataAdapter = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Sub

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Queues strQuery for other locations of the company by writing one SndQueriesLog row per
    ''' target through ExecuteSQL. ExecuteSQL is called without its blnExecute argument, so its
    ''' default of False applies and the query is logged, not run. Everything uses the caller's
    ''' connection and transaction.
    ''' </summary>
    Public Sub ExportData(ByVal strCOM_ID As String, ByVal strLOC_ID As String, ByVal strQuery As String, ByVal strTableName As String, ByVal strSOURCE As String, ByVal ObjConn As SqlConnection, ByVal ObjTran As SqlTransaction, Optional ByVal blnExecute As Boolean = False, Optional ByVal strExportToLoc As String = "%")
        Dim objException As Exception = Nothing
        Dim strTagNo As String
        Try
            ' The tag is fetched once, so every log row written by this call carries the same tag.
            strTagNo = GetTagNo(strLOC_ID, strCOM_ID)
            ' A specific strExportToLoc targets one location; the default "%" targets every
            ' location of the company except the source.
            If strExportToLoc <> "%" Then
                Dim objSqlCmd As New SqlCommand
                Dim objSqlDat As New SqlDataAdapter
                Dim dsLocations As New DataSet
                With objSqlCmd
                    .CommandType = CommandType.Text
                    ' The existence check is made for the source location strLOC_ID under
                    ' strCOM_ID, on the caller's transaction.
                    .CommandText = "SELECT COM_ID,LOC_ID,LOC_NAME From SndhoLocation WHERE COM_ID=@COM_ID AND LOC_ID=@LOC_ID "
                    .Parameters.AddWithValue("@COM_ID", If(strCOM_ID, ""))
                    .Parameters.AddWithValue("@LOC_ID", If(strLOC_ID, ""))
                    .Connection = ObjConn
                    .Transaction = ObjTran
                End With
                objSqlDat.SelectCommand = objSqlCmd
                objSqlDat.Fill(dsLocations)
                ' And does not short-circuit, so both tests are evaluated. Fill always creates
                ' Tables(0), so an empty result gives a count of zero and no row is written.
                ' Example: source "A", target "B" and a matching row give one ExecuteSQL call with
                ' target "B"; target "A" gives none.
                If dsLocations.Tables(0).Rows.Count > 0 And strLOC_ID <> strExportToLoc Then
                    ExecuteSQL(strQuery, strTableName, strSOURCE, strExportToLoc, ObjConn, ObjTran, strLOC_ID, strTagNo)
                End If

            Else
                Dim objSqlCmd As New SqlCommand
                Dim objSqlDat As New SqlDataAdapter
                Dim dsLocations As New DataSet
                With objSqlCmd
                    .CommandType = CommandType.Text
                    ' Sorting by LOC_ID makes the log rows appear in location order.
                    .CommandText = "SELECT COM_ID,LOC_ID,LOC_NAME From SndhoLocation WHERE COM_ID=@COM_ID  Order by LOC_ID"
                    .Parameters.AddWithValue("@COM_ID", If(strCOM_ID, ""))
                    .Connection = ObjConn
                    .Transaction = ObjTran
                End With
                objSqlDat.SelectCommand = objSqlCmd
                objSqlDat.Fill(dsLocations)

                Dim intCount As Integer
                For intCount = 0 To dsLocations.Tables(0).Rows.Count - 1
                    ' The source location is skipped, so a query is never queued back to where it
                    ' came from. Example: company locations A, B and C with strLOC_ID "B" give two
                    ' calls, first for A, then for C.
                    If strLOC_ID <> dsLocations.Tables(0).Rows(intCount)("LOC_ID") Then
                        ExecuteSQL(strQuery, strTableName, strSOURCE, dsLocations.Tables(0).Rows(intCount)("LOC_ID"), ObjConn, ObjTran, strLOC_ID, strTagNo)
                    End If
                Next
            End If


        Catch ex As Exception
            ' A failure in any ExecuteSQL call ends the loop. Rows already written stay in the
            ' caller's transaction until the caller commits or rolls back.
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If


    End Sub 'End of ExportData()

    ''' <summary>
    ''' Ignores both arguments and returns the same fixed string for every location and company, so
    ''' every row ExportData writes carries that tag.
    ''' </summary>
    Public Function GetTagNo(ByVal strLocId As String, ByVal StrCompId As String) As String
        Return ("9999999999999")
    End Function

    'Purpose:-Executes the given Query
    Friend Sub ExecuteSQL(ByVal SQLQuery As String, ByVal TableName As String, ByVal Source As String, ByVal Export2Loc As String, ByVal conn As SqlConnection, ByVal objSqlTran As SqlTransaction, ByVal strLoginLocation As String, ByVal strTagNo As String, Optional ByVal blnExecute As Boolean = False, Optional ByVal strCall As String = "")
        ' Optionally runs SQLQuery, then records it in SndQueriesLog with source location, target
        ' location, tag, table name and source. Both steps use one command on the caller's
        ' connection and transaction.
        Dim objException As Exception = Nothing
        Dim SqlCmd As New SqlCommand
        Try
            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = SQLQuery
                .Connection = conn
                ' A CommandTimeout of 0 means no time limit. It applies to the query and also to
                ' the log insert, because the insert reuses this command.
                .CommandTimeout = 0
                .Transaction = objSqlTran
            End With
            ' With the default False, the query is only logged here, not executed.
            If blnExecute = True Then
                SqlCmd.ExecuteNonQuery()
            End If
            ' A trailing space is appended before the text is stored. As a side effect, a Nothing
            ' SQLQuery becomes " ", so @SQL_QUERY below is never Nothing.
            SQLQuery = SQLQuery & " "

            With SqlCmd
                ' The same command is reused for the insert. Its text is replaced, and because no
                ' parameters were added for the query itself, only the six log parameters are
                ' bound.
                .CommandText = " INSERT INTO SndQueriesLog(LOC_ID, TO_LOC, TAG_NO, SQL_QUERY, TABLE_NAME, SOURCE)  VALUES(@LOC_ID, @TO_LOC, @TAG_NO, @SQL_QUERY, @TABLE_NAME, @SOURCE) "
                .Parameters.AddWithValue("@LOC_ID", If(strLoginLocation, ""))
                .Parameters.AddWithValue("@TO_LOC", If(Export2Loc, ""))
                .Parameters.AddWithValue("@TAG_NO", If(strTagNo, ""))
                .Parameters.AddWithValue("@SQL_QUERY", SQLQuery)
                .Parameters.AddWithValue("@TABLE_NAME", If(TableName, ""))
                .Parameters.AddWithValue("@SOURCE", If(Source, ""))
            End With
            SqlCmd.ExecuteNonQuery()

            ' The command reference is released on each path; the line after the Try repeats it so
            ' the release also happens after a caught failure.
            SqlCmd = Nothing
        Catch ex As Exception
            SqlCmd = Nothing
            objException = ex
        End Try
        SqlCmd = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Sub

    '-----------------------------------------------------------
    '   Sub / Function Name   : ValidateDocumentDate()
    '
    '   Return                : Boolean
    '   Description           : This function validates document date newly introduced function to validate Document date
    '-----------------------------------------------------------
    ''' <summary>
    ''' This function validates document date newly introduced function to validate Document date
    ''' </summary>
    Friend Function ValidateDocumentDate(ByVal tstrCompanyID As String, ByVal tstrLocationID As String, ByVal tstrDocumentType As String, ByVal tstrBookID As String, ByVal tstrYearID As String, ByVal tdtDocumentDate As Date, ByVal dtLogindate As Date) As Boolean
        ' Checks a document date against the DocumentDate of the first SndIBISCounter row matching
        ' company, location, document type, book (Doc_Sub_Type) and year. With no such row it
        ' checks against the login date instead. Uses its own connection from DataBaseAccessSystem
        ' and closes it before returning or rethrowing.
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        Dim objException As Exception = Nothing
        Dim dsTemp As DataSet
        Dim strSQL, strSysDate As String
        Dim sqlDataAdapter As SqlDataAdapter
        Dim sqlComm As SqlCommand
        Try
            Dim strMSG As String

            strSQL = "Select * From SndIBISCounter Where Com_ID =@Com_ID AND "
            strSQL = strSQL & " Loc_ID =@Loc_ID AND Doc_Type =@Doc_Type AND "
            strSQL = strSQL & " Doc_Sub_Type=@Doc_Sub_Type AND Year_ID =@Year_ID"

            sqlComm = New SqlCommand
            sqlDataAdapter = New SqlDataAdapter
            dsTemp = New DataSet

            With sqlComm
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.AddWithValue("@Com_ID", If(tstrCompanyID, ""))
                .Parameters.AddWithValue("@Loc_ID", If(tstrLocationID, ""))
                .Parameters.AddWithValue("@Doc_Type", If(tstrDocumentType, ""))
                ' The book ID is matched against the Doc_Sub_Type column.
                .Parameters.AddWithValue("@Doc_Sub_Type", If(tstrBookID, ""))
                .Parameters.AddWithValue("@Year_ID", If(tstrYearID, ""))
                .Connection = sqlConn
            End With
            ' Fill runs only when dbConnection produced a connection; the adapter opens and closes
            ' a closed connection itself.
            If IsNothing(sqlComm.Connection) = False Then

                sqlDataAdapter.SelectCommand = sqlComm
                sqlDataAdapter.Fill(dsTemp, "ExsistInfo")

            End If
            ' Only row 0 is used when several rows match. The test is strictly less than. Example:
            ' counter DocumentDate on day 10 and a document on day 9 gives False; a document on
            ' day 10 or later gives True.
            If dsTemp.Tables(0).Rows.Count > 0 Then
                If tdtDocumentDate < dsTemp.Tables(0).Rows(0)("DocumentDate") Then
                    ValidateDocumentDate = False
                Else
                    ValidateDocumentDate = True
                End If
            Else
                ' The same rule applies against dtLogindate: only a document dated before the
                ' login date is rejected.
                If tdtDocumentDate < dtLogindate Then
                    ValidateDocumentDate = False

                Else
                    ValidateDocumentDate = True
                End If
            End If

        Catch ex As Exception
            objException = ex
        End Try

        ' The connection is closed whether the query succeeded or failed, and before any rethrow.
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If

        objDBAcessSystem = Nothing
        sqlConn = Nothing

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    'this function validates document date newly introduced function to validate Document date
    Friend Function ValidateNewDocumentDate(ByVal tstrCompanyID As String, ByVal tstrLocationID As String, ByVal tstrDocumentType As String, ByVal tstrBookID As String) As Boolean
        ' Returns False as soon as any SndIbisCounter row exists for the company, location,
        ' document type and book in any year, and True when none exists; no date is compared. Uses
        ' and closes its own connection.
        Dim objException As Exception = Nothing
        Dim dsTemp As New DataSet
        Dim strSQL As String
        Dim dtSysDate As Date
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlComm As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        Try
            ' True is set first, so an empty result leaves the answer True.
            ValidateNewDocumentDate = True
            strSQL = "Select * From SndIbisCounter Where COM_ID=@COM_ID AND "
            strSQL = strSQL & " Loc_ID =@Loc_ID AND Doc_Type =@Doc_Type AND "
            strSQL = strSQL & " Doc_Sub_Type=@Doc_Sub_Type "

            With sqlComm
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.AddWithValue("@COM_ID", If(tstrCompanyID, ""))
                .Parameters.AddWithValue("@Loc_ID", If(tstrLocationID, ""))
                .Parameters.AddWithValue("@Doc_Type", If(tstrDocumentType, ""))
                .Parameters.AddWithValue("@Doc_Sub_Type", If(tstrBookID, ""))
                .Connection = sqlConn
            End With
            If IsNothing(sqlComm.Connection) = False Then
                sqlDataAdapter.SelectCommand = sqlComm
                sqlDataAdapter.Fill(dsTemp, "ExsistInfo")
            End If
            ' One or more matching rows are enough to return False; their content is not read.
            If dsTemp.Tables(0).Rows.Count > 0 Then
                ValidateNewDocumentDate = False
            End If
            sqlComm = Nothing
            sqlDataAdapter = Nothing
            dsTemp = Nothing
        Catch ex As Exception
            objException = ex
        End Try
        ' Closing here runs on both the success and the failure path, ahead of the rethrow.
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        objDBAcessSystem = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Pure string check with no database access: both values must be accepted by IsDate, must be
    ''' non-blank, and must fall in the same calendar year. DateDiff with "yyyy" counts year
    ''' boundaries crossed. Two dates one day apart on either side of a new year therefore give 1
    ''' and return False, while the first and last day of one year give 0 and return True.
    ''' </summary>
    Friend Function ValidateDocumentYear(ByVal LoginYear As String, ByVal DocumentYear As String) As Boolean
        ValidateDocumentYear = True
        ' IsDate follows the current culture, so which text forms count as dates depends on the
        ' machine's regional settings. An unparsable or blank value on either side gives False.
        If IsDate(DocumentYear) = True And IsDate(LoginYear) = True And Trim(DocumentYear) <> "" And Trim(LoginYear) <> "" Then
            If DateDiff("yyyy", CDate(LoginYear), CDate(DocumentYear)) <> 0 Then
                ValidateDocumentYear = False
            End If
        Else
            ValidateDocumentYear = False
        End If
    End Function

    ''' <summary>
    ''' Runs a fixed query for active SndHoLocation rows of one hard-coded company ID on its own
    ''' connection. The reader is opened with CommandBehavior.CloseConnection, so closing the reader
    ''' also closes the connection.
    ''' </summary>
    Friend Function GetLocation() As SqlDataReader
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlComm As New SqlCommand
        Dim sqlRead As SqlDataReader = Nothing
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        Dim objException As Exception = Nothing
        Dim strSQL As String
        Try
            strSQL = "SELECT LOC_ID, COM_ID, LOC_NAME FROM  SndHoLocation WHERE (LOC_ACTIVE = 'Y') AND (COM_ID = 'KIND')"
            With sqlComm
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlConn
                sqlRead = .ExecuteReader(CommandBehavior.CloseConnection)
            End With
        Catch ex As Exception
            objException = ex
        End Try
        ' The reader reference is copied into the return value before the local is cleared;
        ' clearing the local does not affect the returned reference.
        GetLocation = sqlRead
        sqlComm = Nothing
        sqlRead = Nothing
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        objDBAcessSystem = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a SQL literal for string concatenation. Blank or all-space input, including Nothing
    ''' since Trim of Nothing is empty, gives the bare word NULL. Any other text has each single
    ''' quote doubled, is trimmed, and is wrapped in single quotes. Example: " O'Neil " gives
    ''' 'O''Neil'.
    ''' </summary>
    Friend Function returnString(ByVal str As String) As String
        If Trim(str) = "" Then
            returnString = "NULL"
        Else
            returnString = "'" & Trim(Replace(str, "'", "''")) & "'"
        End If
    End Function

    ''' <summary>
    ''' Builds the folder path strSndPath\strApplicationName\ followed by the session ID and user ID
    ''' joined with no separator. Example: "D:\x", "App", "S1", "U9" give D:\x\App\S1U9.
    ''' Directory.CreateDirectory also creates any missing parent folders; an existing folder is
    ''' left as it is.
    ''' </summary>
    Friend Function CreateDirectory(ByVal strSndPath As String, ByVal strApplicationName As String, ByVal strSessionId As String, ByVal strUserId As String)

        Dim strPath As String
        strPath = strSndPath & "\" & strApplicationName & "\" & strSessionId & strUserId

        If Not Directory.Exists(strPath) Then
            Dim di As DirectoryInfo = Directory.CreateDirectory(strPath)
        End If
    End Function

    ''' <summary>
    ''' Reads the latest Last_Transact_Date in SndIBISCounter for the company and one location. The
    ''' location is strLOC_ID when given, otherwise strMainLocID. Uses its own connection from
    ''' DataBaseAccessSystem.
    ''' </summary>
    Friend Function CheckDocDate(ByRef dtLastTransactDate As Date, ByVal strComID As String, Optional ByVal strLOB_ID As String = "", Optional ByVal strLOC_ID As String = "", Optional ByVal strMainLocID As String = "") As Boolean
        Dim sqlComm As New SqlCommand
        Dim sqlReader As SqlDataReader = Nothing
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        Dim objException As Exception = Nothing
        Dim sqlStr As String
        Dim dtLastTransact As System.Data.SqlTypes.SqlDateTime
        Try
            sqlStr = "Select Max(Last_Transact_Date) as LastTransactDate from SndIBISCounter "
            sqlStr = sqlStr & " where com_id = @com_id"
            sqlComm.Parameters.AddWithValue("@com_id", If(strComID, ""))
            ' Both branches bind @loc_id, so the query text is identical and only the value
            ' differs. A Nothing strLOC_ID trims to "" and so also falls back to strMainLocID.
            If (Trim(strLOC_ID) <> "") Then
                sqlStr = sqlStr & " and loc_id = @loc_id "
                sqlComm.Parameters.AddWithValue("@loc_id", strLOC_ID)
            Else
                sqlStr = sqlStr & " and loc_id = @loc_id "
                sqlComm.Parameters.AddWithValue("@loc_id", If(strMainLocID, ""))
            End If
            With sqlComm
                .CommandType = CommandType.Text
                .CommandText = sqlStr
                .Connection = sqlConn
                sqlReader = .ExecuteReader(CommandBehavior.CloseConnection)
            End With
            ' An aggregate with no GROUP BY always returns exactly one row, holding NULL when no
            ' counter matches, so HasRows is True whenever the query succeeds.
            If sqlReader.HasRows Then
                sqlReader.Read()
                dtLastTransact = sqlReader.GetSqlDateTime(0)
                If Not IsDBNull(dtLastTransact) Then
                    CheckDocDate = False
                End If
            End If
        Catch ex As Exception
            objException = ex
        End Try
        ' The reader was opened with CloseConnection, so closing it also closes sqlConn; the state
        ' check below covers the connection when the reader never opened.
        sqlReader.Close()
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        objDBAcessSystem = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the next two-letter sequence code. Empty input, or Nothing, which VB treats as equal
    ''' to "", gives "AA". Otherwise the last letter advances; after Z the first letter advances and
    ''' the second resets to A. Examples: "AB" gives "AC", "AZ" gives "BA". Only the first and last
    ''' characters are read, so longer input collapses to two characters. The first letter is not
    ''' bounded, so "ZZ" gives "[A".
    ''' </summary>
    Friend Function Get_SEQ_ID(ByVal mstrSEQ_ID As String) As String
        Dim objException As Exception = Nothing
        Try

            If mstrSEQ_ID = "" Then
                Get_SEQ_ID = "AA"
            Else
                If Right(mstrSEQ_ID, 1) <> "Z" Then
                    Get_SEQ_ID = Left(mstrSEQ_ID, 1) & Chr(Asc(Right(mstrSEQ_ID, 1)) + 1)
                Else
                    Get_SEQ_ID = Chr(Asc(Left(mstrSEQ_ID, 1)) + 1) & "A"
                End If
            End If
        Catch ex As Exception
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a quoted SQL literal. Unlike
    ''' returnString, it neither trims nor adds the surrounding quotes. Example: it's becomes it''s.
    ''' </summary>
    Friend Function ReplaceQuotation(ByVal StrParm As String) As String
        Dim objException As Exception = Nothing
        Try
            ReplaceQuotation = Replace(StrParm, "'", "''")
        Catch ex As Exception
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Asks SQL Server for NEWID() cast to varchar, which gives a 36-character GUID string, on the
    ''' caller's connection and transaction. Running on that transaction lets it be called while the
    ''' transaction is pending, as Get_Doc_ID and Get_ARNumber do, because SqlClient rejects a
    ''' command without the transaction on such a connection.
    ''' </summary>
    Friend Function GetNewID(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction) As String

        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim objException As Exception = Nothing
        Dim ds As New DataSet
        Dim sqlStr As String
        Try
            sqlStr = "select cast(newid() as varchar(50))  AS ID "

            With cmd
                .CommandType = CommandType.Text
                .CommandText = sqlStr
                .Connection = ObjConn
                .Transaction = sqltrans
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds)
            End If
        Catch ex As Exception
            objException = ex
        End Try
        ' The single row of the result holds the GUID under the alias ID.
        GetNewID = ds.Tables(0).DefaultView.Item(0)(("ID"))

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Borrows the caller's command, so the lookup runs on whatever connection and transaction that
    ''' command already carries. It overwrites the command's CommandText, which the caller has to
    ''' set again before reusing the command.
    ''' </summary>
    Friend Function getMandatoryParameterValue(ByVal strParamName As String, ByVal sqlcmd As SqlCommand) As String
        Dim objException As Exception = Nothing
        Dim ds As New DataSet
        Dim strParamValue As String
        Try
            Dim sqlStr As String
            sqlStr = "SELECT ParamValue FROM comParameter WHERE ParamName=@ParamName"
            sqlcmd.CommandText = sqlStr
            ' The added parameter is removed after the query, so the borrowed command keeps only
            ' the parameters it came with. If ExecuteScalar throws, the removal is skipped and
            ' @ParamName stays on the command.
            Dim prmParamName As SqlParameter = sqlcmd.Parameters.AddWithValue("@ParamName", If(strParamName, ""))
            ' ExecuteScalar returns the first column of the first row. With no matching row it
            ' returns Nothing, which becomes a Nothing string; a DBNull ParamValue cannot convert
            ' to String and fails.
            getMandatoryParameterValue = sqlcmd.ExecuteScalar
            sqlcmd.Parameters.Remove(prmParamName)
        Catch ex As Exception
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Looks up one comParameter value by name on its own connection. Returns the first matching
    ''' row's ParamValue, or "" when no row matches.
    ''' </summary>
    Public Function getParameterValue(ByVal pstrParamName As String) As String
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim objException As Exception = Nothing
        Dim ds As New DataSet
        Dim sqlStr As String
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        ' The empty default is set before the Try, so a parameter with no row yields "".
        getParameterValue = ""
        Try
            sqlStr = "SELECT ParamValue FROM comParameter WHERE ParamName=@ParamName"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = sqlStr
                .Parameters.AddWithValue("@ParamName", If(pstrParamName, ""))
                .Connection = sqlConn
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds)
            End If
            If ds.Tables(0).Rows.Count > 0 Then
                getParameterValue = ds.Tables(0).DefaultView.Item(0)("ParamValue")
            End If


        Catch ex As Exception
            objException = ex
        End Try

        ' Closing whenever the state is anything but Closed covers states other than Open as well.
        If Not sqlConn.State = ConnectionState.Closed Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        objDBAcessSystem = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns an empty string for any arguments without touching the database or the transaction.
    ''' </summary>
    Friend Function ExportSql(ByVal pstrQuery As String, ByVal sqltrans As SqlTransaction, ByVal ObjConn As SqlConnection, ByVal gStrLocCode As String, ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrFinancialYear As String, ByVal gstrUserName As String, Optional ByVal pstrToLocs As String = "", Optional ByVal pblnAccrossCompany As Boolean = False) As String
        Return ""
    End Function

    ''' <summary>
    ''' Builds a transfer tag from the comDataTag row for a source location short name, a target and
    ''' a year, on the caller's transaction. The tag is company code, source, target and year ID,
    ''' followed by TagNo padded to six digits. Returns "***" when no row matches.
    ''' </summary>
    Friend Function GetTagLoc(ByVal strFrmLoc As String, ByVal strToLoc As String, ByVal intFinFinYear As Integer, ByVal sqltrans As SqlTransaction, ByVal ObjConn As SqlConnection) As String
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ds As New DataSet
        Dim drDataTag As DataRow
        Dim objException As Exception = Nothing
        Dim strTag As String
        Dim strSqlstr As String
        Try

            strSqlstr = "SELECT * from comDataTag where " _
            & " LocShortName = @LocShortName" _
            & " and  TransferTo = @TransferTo" _
            & " and  YearId = '" & intFinFinYear & "'  " _
            & " "

            With cmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .Transaction = sqltrans
                .CommandText = strSqlstr
                .Parameters.AddWithValue("@LocShortName", If(strFrmLoc, ""))
                .Parameters.AddWithValue("@TransferTo", If(strToLoc, ""))
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds)
            End If
            ' An empty result gives the fixed marker "***" instead of a tag.
            If ds.Tables(0).Rows.Count = 0 Then
                GetTagLoc = "***"
            Else
                ' When several rows match, each one overwrites the result, so the last row
                ' returned decides the tag.
                For Each drDataTag In ds.Tables(0).Rows
                    ' Adding 100000000 and then dropping all but the last six characters left-pads
                    ' TagNo with zeros. Example: TagNo 42 gives "100000042", whose first three
                    ' characters are removed, leaving "000042". A TagNo of 1234567 gives
                    ' "101234567" and keeps only "234567".
                    strTag = 100000000 + CInt(drDataTag("TagNo"))
                    strTag = strTag.Remove(0, (Len(strTag) - 6))
                    GetTagLoc = (drDataTag("CompanyCode")) & (drDataTag("LocShortName")) & (drDataTag("TransferTo")) & (drDataTag("YearID")) & strTag
                Next
            End If
            da = Nothing
            cmd = Nothing
            ds = Nothing
        Catch ex As Exception
            ' The message is assigned as the result, but the rethrow below means callers receive
            ' the wrapped exception, not this value.
            GetTagLoc = ex.Message
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function 'End Of Function GetTagLoc

    ''' <summary>
    ''' Issues the next serial number for a Counters row on the caller's transaction. A document
    ''' date earlier than the latest date recorded for the company, location and year is refused.
    ''' Otherwise the matching counter is incremented, or created at 1 when none exists, then read
    ''' back and left-padded with zeros to the row's Padding width.
    ''' </summary>
    Friend Function Get_Doc_ID(ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal strCompanyID As String, ByVal strLocationID As String, ByVal strDocumentType As String, ByVal strYearID As String, ByVal dtDocumentDate As Date, ByVal strBookID As String, ByVal strDefinationID As String, ByVal strProductTypeID As String) As String
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand()
        Dim objException As Exception = Nothing
        Try
            Dim strSql, strSql1, strSql2, strSerialNumber As String
            Dim i As Integer

            'ERP Audit Install 
            'check Document Date
            strSql = "Select max(Documentdate) as Documentdate from Counters  "
            ' The date check covers all document types, books and definitions at this company,
            ' location and year, not only the counter being advanced.
            strSql = strSql & " WHERE CompanyID = @CompanyID"
            strSql = strSql & " AND LocationID = @LocationID"
            strSql = strSql & " AND YearID = @YearID "
            ' Every parameter for the later update, insert and select is bound here once. The same
            ' command is reused for all of them, and a statement that does not reference a bound
            ' parameter ignores it.
            With cmd
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                .Parameters.AddWithValue("@YearID", If(strYearID, ""))
                .Parameters.AddWithValue("@DocumentType", If(strDocumentType, ""))
                .Parameters.AddWithValue("@BookID", If(strBookID, ""))
                .Parameters.AddWithValue("@DefinationID", If(strDefinationID, ""))
                .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
                ' The date is sent as month/day/year text; the update and insert below store it in
                ' DocumentDate.
                .Parameters.AddWithValue("@DocumentDate", dtDocumentDate.ToString("MM/dd/yyyy"))
            End With
            da.SelectCommand = cmd
            da.Fill(ds, "Documentdate")

            ' MAX returns one row even when no counter exists, holding NULL, which skips the
            ' check. Example: latest date on day 20 and a document on day 15 throws "Cannot Create
            ' this Document before" followed by the latest date in day/month/year; equal dates
            ' pass.
            If Not IsDBNull((ds.Tables("Documentdate").Rows(0).Item(("Documentdate")))) Then
                If ds.Tables("Documentdate").Rows(0).Item(("Documentdate")) > dtDocumentDate Then
                    Throw New ApplicationException("Cannot Create this Document before " & CDate(ds.Tables("Documentdate").Rows(0).Item(("Documentdate"))).ToString("dd/MM/yyyy"))
                End If
            End If


            strSql = "Update Counters set Serialnumber= Serialnumber + 1 , "
            strSql = strSql & "  Documentdate= @DocumentDate"
            strSql = strSql & " WHERE CompanyID = @CompanyID"
            strSql = strSql & " AND LocationID = @LocationID"
            strSql = strSql & " AND DocumentType = @DocumentType"
            strSql = strSql & " AND YearID = @YearID "
            ' BookID is filtered only when given. DefinationID and producttypeid must equal the
            ' value when given and be NULL when blank, so blank arguments address the counter row
            ' that has no definition or product type.
            If Trim(strBookID) <> "" Then
                strSql = strSql & " and BookID = @BookID"
            End If
            If Trim(strDefinationID) <> "" Then
                strSql = strSql & " and DefinationID = @DefinationID"
            Else
                strSql = strSql & " and DefinationID is null"
            End If

            If Trim(strProductTypeID) <> "" Then
                strSql = strSql & " and producttypeid = @ProductTypeID"
            Else
                strSql = strSql & " and producttypeid is null"
            End If

            With cmd
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = ObjConn
                .Transaction = sqltrans
            End With

            'ERP Audit Install 
            If cmd.ExecuteNonQuery = 0 Then
                ' Zero rows updated means no counter matched, so one is inserted with SerialNumber
                ' 1. Because the increment is a single UPDATE inside the caller's transaction, the
                ' counter row stays locked until the caller commits.
                strSql1 = ""
                strSql1 = " insert into Counters "
                strSql1 = strSql1 & " ( CounterID, CompanyID, LocationID, DocumentType, BookID, YearID , SerialNumber, DocumentDate, DefinationID, producttypeid )"
                strSql1 = strSql1 & " values ( "
                strSql1 = strSql1 & " @CounterID, "
                strSql1 = strSql1 & " @CompanyID, "
                strSql1 = strSql1 & " @LocationID, "
                strSql1 = strSql1 & " @DocumentType, "
                strSql1 = strSql1 & "  @NewBookID, "
                strSql1 = strSql1 & " @YearID, "
                strSql1 = strSql1 & " 1 ,"
                strSql1 = strSql1 & " @DocumentDate, "
                strSql1 = strSql1 & "  @NewDefinationID, "
                strSql1 = strSql1 & "  @NewProductTypeID "
                strSql1 = strSql1 & ")"
                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql1
                    .Connection = ObjConn
                    .Transaction = sqltrans
                    ' GetNewID runs on the same connection and transaction as this insert.
                    .Parameters.AddWithValue("@CounterID", GetNewID(ObjConn, sqltrans))
                    ' Blank book, definition or product type are stored as NULL. This matches the
                    ' IS NULL tests of the update, so the next call with the same blank values
                    ' finds this row.
                    .Parameters.AddWithValue("@NewBookID", IIf(Trim(strBookID) <> "", Trim(strBookID), DBNull.Value))
                    .Parameters.AddWithValue("@NewDefinationID", IIf(Trim(strDefinationID) <> "", Trim(strDefinationID), DBNull.Value))
                    .Parameters.AddWithValue("@NewProductTypeID", IIf(Trim(strProductTypeID) <> "", Trim(strProductTypeID), DBNull.Value))
                    .ExecuteNonQuery()
                End With
            End If

            ' Unlike the update, a blank definition or product type adds no filter here; only the
            ' first row returned is read below.
            strSql2 = " SELECT * FROM Counters "
            strSql2 = strSql2 & " WHERE CompanyID = @CompanyID"
            strSql2 = strSql2 & " AND LocationID = @LocationID"
            strSql2 = strSql2 & " AND DocumentType = @DocumentType"
            strSql2 = strSql2 & " AND YearID = @YearID "
            If Trim(strBookID) <> "" Then
                strSql2 = strSql2 & " and BookID = @BookID"
            End If
            If Trim(strDefinationID) <> "" Then
                strSql2 = strSql2 & " and DefinationID = @DefinationID"
            End If
            If Trim(strProductTypeID) <> "" Then
                strSql2 = strSql2 & " and producttypeid = @ProductTypeID"
            End If

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSql2
                .Connection = ObjConn
                .Transaction = sqltrans
            End With
            da.SelectCommand = cmd
            ' The result is filled into a second table of the same DataSet, named Counters, beside
            ' the earlier Documentdate table.
            da.Fill(ds, "Counters")
            strSerialNumber = Val(ds.Tables("Counters").DefaultView.Item(0)("SerialNumber"))
            ' Zeros are prepended until the text reaches Padding characters; when it is already
            ' that long or longer, the loop does not run. Example: SerialNumber 7 with Padding 4
            ' gives "0007"; SerialNumber 12345 with Padding 4 stays "12345".
            For i = Len(strSerialNumber) + 1 To ds.Tables("Counters").DefaultView.Item(0)("Padding")
                strSerialNumber = "0" & strSerialNumber
            Next
            Get_Doc_ID = strSerialNumber

        Catch ex As Exception
            ' The message becomes the result, but the rethrow below replaces any return with the
            ' wrapped exception.
            Get_Doc_ID = ex.Message
            objException = ex
        End Try
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function 'End Of Function Get_Doc_ID 

    ''' <summary>
    ''' Reads one comParameter value by name on its own connection and returns True only when the
    ''' first column of the first row equals "Y". The connection is closed before any rethrow.
    ''' </summary>
    Public Function IsCompanyWise(ByVal pstrParamName As String) As Boolean
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ds As New DataSet
        Dim sqlStr As String
        Dim objException As Exception = Nothing
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        ' False is set before the Try as the starting result.
        IsCompanyWise = False
        Try
            sqlStr = "SELECT ParamValue FROM comParameter WHERE ParamName=@ParamName"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = sqlStr
                .Parameters.AddWithValue("@ParamName", If(pstrParamName, ""))
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With
            If Not IsNothing(cmd.Connection) Then

                da.SelectCommand = cmd
                da.Fill(ds)

            End If
        Catch ex As Exception
            objException = ex
        End Try
        IsCompanyWise = IIf(ds.Tables(0).DefaultView(0)(0) = "Y", True, False)
        If Not sqlConn.State = ConnectionState.Closed Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        objDBAcessSystem = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds an AR number on its own connection and transaction. The number is the location prefix
    ''' from comLocMstr.ARNoPrefix, the letter K, two characters of FinYear from comYearMstr, the
    ''' first letter of the ProductType code, and a counter from Counters padded to four digits.
    ''' When that number already exists in ProductAr and a local XML file is present, the serial
    ''' kept in that file is used instead and written back. The transaction commits on success and
    ''' rolls back on failure.
    ''' </summary>
    Friend Function Get_ARNumber(ByVal strCompanyID As String, ByVal strlocationID As String, ByVal strProductTypeID As String, ByVal strDocumentType As String, ByVal dtDocumentDate As Date, ByVal strYearID As String, Optional ByVal strBookID As String = "") As String
        Dim objDataBase As New DataBaseAccessSystem
        Dim DaConnCode As New SqlDataAdapter
        Dim cmdConnCode As New SqlCommand
        Dim dsConnCode As New DataSet
        Dim dsComLoc As New DataSet
        Dim dsYear As New DataSet
        Dim dsExistCounter As New DataSet
        Dim dsProuctLine As New DataSet
        Dim dsArnoData As New DataSet
        Dim strCounter, strARNumber, strLocationPrefix, strItemTypePrefix As String
        Dim intCount As Double

        Dim dbConn As SqlConnection = objDataBase.dbConnection
        ' The transaction begins immediately, so dbConnection must hand back an open connection;
        ' every command below is bound to this transaction.
        Dim dbTran As SqlTransaction = dbConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim strYear As String
        Dim objException As Exception = Nothing

        Try
            cmdConnCode.CommandType = CommandType.Text
            cmdConnCode.CommandText = " Select * From comLocMstr Where LocationID = @LocationID"
            ' cmdConnCode is reused for every statement, and its parameters accumulate.
            ' @LocationID added here stays bound for all later queries, which rely on it without
            ' adding it again.
            cmdConnCode.Parameters.AddWithValue("@LocationID", If(strlocationID, ""))
            cmdConnCode.Connection = dbConn
            cmdConnCode.Transaction = dbTran
            cmdConnCode.ExecuteNonQuery()
            If Not IsNothing(cmdConnCode.Connection) Then

                DaConnCode.SelectCommand = cmdConnCode
                DaConnCode.Fill(dsComLoc)

            End If

            ' With no location row, strLocationPrefix stays Nothing. It still reaches the output
            ' as "", because Trim of Nothing is empty and the parameter below falls back to "".
            If dsComLoc.Tables(0).DefaultView.Count > 0 Then
                If Not IsDBNull(dsComLoc.Tables(0).DefaultView(0).Item("ARNoPrefix")) Then
                    strLocationPrefix = Trim(dsComLoc.Tables(0).DefaultView(0).Item("ARNoPrefix"))
                Else
                    strLocationPrefix = ""
                End If
            End If
            dsComLoc.Dispose()

            cmdConnCode.CommandType = CommandType.Text
            cmdConnCode.CommandText = " Select Code From ProductType Where ProductTypeID = @ProductTypeID"
            cmdConnCode.Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
            cmdConnCode.Connection = dbConn
            cmdConnCode.Transaction = dbTran
            cmdConnCode.ExecuteNonQuery()
            If Not IsNothing(cmdConnCode.Connection) Then

                DaConnCode.SelectCommand = cmdConnCode
                DaConnCode.Fill(dsProuctLine)

            End If

            If dsProuctLine.Tables(0).DefaultView.Count > 0 Then
                ' Only the first character of the product type code goes into the number.
                strItemTypePrefix = Left(dsProuctLine.Tables(0).DefaultView(0).Item("Code"), 1)
            End If
            dsProuctLine.Dispose()

            'Getting Year Codes
            cmdConnCode.CommandType = CommandType.Text
            ' @LocationID from the first query is still bound, so the year row must belong to the
            ' same location.
            cmdConnCode.CommandText = " Select * From comYearMstr Where YearPK = @YearID And LocationID = @LocationID"
            cmdConnCode.Parameters.AddWithValue("@YearID", If(strYearID, ""))
            cmdConnCode.Connection = dbConn
            cmdConnCode.Transaction = dbTran
            cmdConnCode.ExecuteNonQuery()
            If Not IsNothing(cmdConnCode.Connection) Then

                DaConnCode.SelectCommand = cmdConnCode
                DaConnCode.Fill(dsYear)

            End If

            If dsYear.Tables(0).DefaultView.Count > 0 Then
                ' Mid from position 3 for 2 characters takes the third and fourth characters of
                ' the trimmed FinYear. Example: a FinYear of "XY34" gives "34".
                strYear = Mid(Trim(dsYear.Tables(0).DefaultView(0).Item("FinYear")), 3, 2)
            End If
            Dim strExistCounter As String

            strExistCounter = " SELECT * FROM Counters "
            strExistCounter = strExistCounter & " WHERE CompanyID = @CompanyID"
            strExistCounter = strExistCounter & " AND LocationID = @LocationID"
            strExistCounter = strExistCounter & " AND DocumentType = @DocumentType "
            strExistCounter = strExistCounter & " AND YearID = @YearID "
            strExistCounter = strExistCounter & " AND ProductTypeID = @ProductTypeID"
            strExistCounter = strExistCounter & " AND ItemTypePrefix = @ItemTypePrefix"
            strExistCounter = strExistCounter & " AND LocationPrefix = @LocationPrefix"

            If Trim(strBookID) <> "" Then
                strExistCounter = strExistCounter & " and BookID = @BookID"
            End If

            cmdConnCode.CommandType = CommandType.Text
            cmdConnCode.CommandText = strExistCounter
            ' @LocationID, @YearID and @ProductTypeID were added for earlier queries and are
            ' reused here; only the remaining values are added.
            cmdConnCode.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            cmdConnCode.Parameters.AddWithValue("@DocumentType", If(strDocumentType, ""))
            cmdConnCode.Parameters.AddWithValue("@ItemTypePrefix", If(strItemTypePrefix, ""))
            cmdConnCode.Parameters.AddWithValue("@LocationPrefix", If(strLocationPrefix, ""))
            cmdConnCode.Parameters.AddWithValue("@BookID", If(strBookID, ""))
            cmdConnCode.Connection = dbConn
            cmdConnCode.Transaction = dbTran
            cmdConnCode.ExecuteNonQuery()
            If Not IsNothing(cmdConnCode.Connection) Then

                DaConnCode.SelectCommand = cmdConnCode
                DaConnCode.Fill(dsExistCounter)

            End If

            ' With no matching counter, a row is inserted with SerialNumber 1 and the counter is
            ' 1. Otherwise the counter is the stored SerialNumber plus one.
            If dsExistCounter.Tables(0).DefaultView.Count <= 0 Then
                strCounter = ""
                strCounter = " insert into Counters "
                strCounter = strCounter & " ( CounterID, CompanyID, LocationID, DocumentType, BookID, YearID , SerialNumber, DocumentDate, ProductTypeID, ItemTypePrefix,LocationPrefix )"
                strCounter = strCounter & " values ( "
                strCounter = strCounter & " @CounterID, "
                strCounter = strCounter & " @CompanyID, "
                strCounter = strCounter & " @LocationID, "
                strCounter = strCounter & " @DocumentType, "
                strCounter = strCounter & "  @NewBookID, "
                strCounter = strCounter & " @YearID, "
                strCounter = strCounter & " 1 "
                strCounter = strCounter & " ,@DocumentDate ,"
                strCounter = strCounter & " @ProductTypeID ,"
                strCounter = strCounter & "  @NewItemTypePrefix,"
                strCounter = strCounter & "  @NewLocationPrefix "
                strCounter = strCounter & ")"

                cmdConnCode.CommandType = CommandType.Text
                cmdConnCode.CommandText = strCounter
                cmdConnCode.Parameters.AddWithValue("@CounterID", GetNewID(dbConn, dbTran))
                cmdConnCode.Parameters.AddWithValue("@NewBookID", IIf(Trim(strBookID) <> "", Trim(strBookID), DBNull.Value))
                ' CStr formats the date with the current culture, and SQL Server converts that
                ' text.
                cmdConnCode.Parameters.AddWithValue("@DocumentDate", CStr(dtDocumentDate))
                cmdConnCode.Parameters.AddWithValue("@NewItemTypePrefix", IIf(Trim(strItemTypePrefix) <> "", Trim(strItemTypePrefix), DBNull.Value))
                cmdConnCode.Parameters.AddWithValue("@NewLocationPrefix", IIf(Trim(strLocationPrefix) <> "", Trim(strLocationPrefix), DBNull.Value))
                cmdConnCode.Connection = dbConn
                cmdConnCode.Transaction = dbTran
                cmdConnCode.ExecuteNonQuery()
                intCount = 1
            Else
                intCount = Val(dsExistCounter.Tables(0).DefaultView(0)("SerialNumber")) + 1
                dsExistCounter.Tables(0).DefaultView(0)("SerialNumber") = Val(intCount)
                dsExistCounter.Tables(0).DefaultView(0)("DocumentDate") = dtDocumentDate
            End If

            strCounter = intCount
            ' Counters of four or more digits are appended as they are. Shorter ones are
            ' left-padded to four digits with Left("0000", 4 - length). Example: counter 7 gives
            ' "000" followed by 7, so the number ends in "0007"; counter 12345 is appended
            ' unchanged.
            If Len(Trim(strCounter)) > 3 Then
                strARNumber = Trim(strLocationPrefix) & Trim("K") & Trim(strYear) & Trim(strItemTypePrefix) & intCount
            Else
                strARNumber = Trim(strLocationPrefix) & Trim("K") & Trim(strYear) & Trim(strItemTypePrefix) & Left(Trim("0000"), 4 - Len(strCounter)) & intCount
            End If

            Dim dsProductAr As New DataSet
            Dim strArNo As String
            strArNo = strCounter

            cmdConnCode.CommandType = CommandType.Text
            ' @LocationID is still bound from the first query, so the duplicate check is per
            ' location.
            cmdConnCode.CommandText = "Select * from ProductAr where locationid=@LocationID and ArNumber=@ArNumber"
            cmdConnCode.Parameters.AddWithValue("@ArNumber", If(strARNumber, ""))
            cmdConnCode.Connection = dbConn

            If Not IsNothing(cmdConnCode.Connection) Then

                DaConnCode.SelectCommand = cmdConnCode
                DaConnCode.Fill(dsArnoData)

            End If

            ' When the generated number already exists in ProductAr, the XML file supplies the
            ' serial: its first row's SerialNumber plus one is used, and the incremented value is
            ' written back to the file. If the file is absent, the number built above is kept.
            If dsArnoData.Tables(0).Rows.Count > 0 Then
                If File.Exists("C:\ibiserp\Purchase\Admin\Data\ArNOData.xml") = True Then
                    dsProductAr.ReadXml("C:\ibiserp\Purchase\Admin\Data\ArNOData.xml")
                    Dim intArCounter As String
                    intArCounter = dsProductAr.Tables(0).DefaultView(0).Item("SerialNumber") + 1
                    If Len(Trim(intArCounter)) > 3 Then
                        strARNumber = Trim(strLocationPrefix) & Trim("K") & Trim(strYear) & Trim(strItemTypePrefix) & intArCounter
                    Else
                        strARNumber = Trim(strLocationPrefix) & Trim("K") & Trim(strYear) & Trim(strItemTypePrefix) & Left(Trim("0000"), 4 - Len(strArNo)) & intArCounter
                    End If
                    dsProductAr.Tables(0).Rows(0).Item("SerialNumber") = intArCounter
                    dsProductAr.WriteXml("C:\ibiserp\Purchase\Admin\Data\ArNOData.xml")
                End If
            Else
                If dsArnoData.Tables(0).Rows.Count > 0 Then
                    If Not IsNothing(dsArnoData.Tables(0).Rows(0).Item("ArNumber")) Then
                        If dsArnoData.Tables(0).Rows(0).Item("ArNumber") <> "" Then
                            strArNo = strArNo + 1
                            If Len(Trim(strArNo)) > 3 Then
                                strARNumber = Trim(strLocationPrefix) & Trim("K") & Trim(strYear) & Trim(strItemTypePrefix) & strArNo
                            Else
                                strARNumber = Trim(strLocationPrefix) & Trim("K") & Trim(strYear) & Trim(strItemTypePrefix) & Left(Trim("0000"), 4 - Len(strArNo)) & strArNo
                            End If

                            dsExistCounter.Tables(0).Rows(0).Item("SerialNumber") = Val(strArNo)
                            dsExistCounter.WriteXml("C:\ibiserp\Purchase\Admin\Data\ArNOData.xml")
                        End If
                    End If
                End If
            End If


            dsArnoData = Nothing
            dsExistCounter = Nothing
            dsProuctLine = Nothing
            cmdConnCode = Nothing
            DaConnCode = Nothing

            ' The commit comes only after every statement has succeeded. The Catch rolls
            ' everything back, including a newly inserted counter row.
            dbTran.Commit()

        Catch ex As Exception
            dsArnoData = Nothing
            dsExistCounter = Nothing
            dsProuctLine = Nothing
            cmdConnCode = Nothing
            DaConnCode = Nothing
            dbTran.Rollback()
            objException = ex
        End Try

        ' The connection is closed on both paths, after the commit or rollback.
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If

        dbConn = Nothing
        objDataBase = Nothing

        'Handles the Exceptions
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If

        ' The number is returned only when no exception was captured, because the rethrow comes
        ' first.
        Get_ARNumber = strARNumber
    End Function 'End Of Function Get_ARNumber

    ''' <summary>
    ''' Builds the same tag format as the transaction overload, but on its own connection, and it
    ''' reads only the first matching row. Example: TagNo 42 gives Right("100000042", 6), which is
    ''' "000042". Returns "***" when no row matches; the connection is closed before any rethrow.
    ''' </summary>
    Friend Function GetTagLoc(ByVal strFrmLoc As String, ByVal strToLoc As String, ByVal intFinFinYear As Integer) As String
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ds As New DataSet
        Dim objException As Exception = Nothing
        Dim strTag As String
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        Dim strSqlstr As String
        GetTagLoc = ""
        Try
            strSqlstr = "SELECT * from comDataTag where " _
            & " LocShortName = @LocShortName" _
            & " and  TransferTo = @TransferTo" _
            & " and  YearId = '" & intFinFinYear & "'  " _
            & " "
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSqlstr
                .Parameters.AddWithValue("@LocShortName", If(strFrmLoc, ""))
                .Parameters.AddWithValue("@TransferTo", If(strToLoc, ""))
                .Connection = sqlConn
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds)
            End If
            If ds.Tables(0).DefaultView.Count = 0 Then
                GetTagLoc = "***"
            Else
                GetTagLoc = (ds.Tables(0).DefaultView(0)("CompanyCode")) & (ds.Tables(0).DefaultView(0)("LocShortName")) & (ds.Tables(0).DefaultView(0)("TransferTo")) & (ds.Tables(0).DefaultView(0)("YearID")) & Right((100000000 + Val(ds.Tables(0).DefaultView(0)("TagNo"))), 6)
            End If
            ds = Nothing
        Catch ex As Exception
            ds = Nothing
            cmd = Nothing
            da = Nothing
            objException = ex
        End Try
        If Not sqlConn.State = ConnectionState.Closed Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        objDBAcessSystem = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function 'End Of Function GetTagLoc

    Friend Function IsConnectionInTransaction() As Boolean
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ds As New DataSet
        Dim objException As Exception = Nothing
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        Try
            IsConnectionInTransaction = False
            With cmd
                .CommandType = CommandType.Text
                .CommandText = "select @@TranCount"
                .Connection = sqlConn
            End With
            If IsNothing(cmd.Connection) = False Then
                da.SelectCommand = cmd
                da.Fill(ds)

            End If
            If Not IsDBNull(ds.Tables(0).DefaultView.Count) Then
                If Val(ds.Tables(0).DefaultView.Count) > 0 Then
                    IsConnectionInTransaction = True
                End If
            End If
            ds = Nothing
            cmd = Nothing
            da = Nothing
        Catch ex As Exception
            ds = Nothing
            cmd = Nothing
            da = Nothing
            objException = ex
        End Try
        If Not sqlConn.State = ConnectionState.Closed Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        objDBAcessSystem = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds one DataSet on its own connection. Order, Product and orderDtls are filled with top
    ''' 0, so they have columns but no rows. The rest hold active company locations, a distinct
    ''' Designation list with an added ALL row, and active lines of business that are not
    ''' company-level. Each location and line-of-business row carries an extra sel column set to
    ''' "N".
    ''' </summary>
    Friend Function frmSpOrderEntry_Load(ByVal strCompCode As String, ByVal gStrLocationID As String) As DataSet
        Dim strSqlstr As String = ""
        Dim ds As New DataSet
        Dim dr As DataRow
        Dim objException As Exception = Nothing
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        Dim sqlCmd As New SqlCommand
        Dim da As New SqlDataAdapter

        Try
            ' top 0 returns no rows but still gives the table its column names and types.
            strSqlstr = " select top 0 ComLineOFBusiness.LOBID ,LOBNAME as Team, product.ProductID,code as ProductCode,name ProductName,BoxNo , "
            strSqlstr = strSqlstr & " Designation,OrderQty ,TotQty, ImportStatus as DocStatus from product,ComLineOFBusiness, SmplOrder,Document where"
            strSqlstr = strSqlstr & " product.LOBID=ComLineOFBusiness.LOBID and SmplOrder.ProductID = product.ProductID "
            strSqlstr = strSqlstr & " and document.documentid =  SmplOrder.documentid "
            If strCompCode <> "" Then
                strSqlstr = strSqlstr & " and document.CompanyID = @CompanyID"
            End If

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlstr
                ' @CompanyID is bound once and stays on the shared command for every later query.
                ' Queries that do not reference it, such as when strCompCode is empty, ignore it.
                .Parameters.AddWithValue("@CompanyID", If(strCompCode, ""))
                da.SelectCommand = sqlCmd
                da.Fill(ds, "Order")
            End With


            strSqlstr = " Select LocationID,code as LocationCode, name as LocationName, 'N' as  sel from comlocmstr where isActive='Y'"
            If strCompCode <> "" Then
                strSqlstr = strSqlstr & " and comlocmstr.CompanyID = @CompanyID  "
            End If
            strSqlstr = strSqlstr & " order by name"

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlstr
                da.SelectCommand = sqlCmd
                da.Fill(ds, "comlocmstr")
            End With

            strSqlstr = " Select top 0 ProductID,Code as ProductCode,Name as ProductName, L.LOBID,L.LOBNAME as Team from Product "
            strSqlstr = strSqlstr & " Inner Join ComLineOFBusiness L on  L.LOBID = Product.LOBID"
            If strCompCode <> "" Then
                strSqlstr = strSqlstr & " where L.CompanyID = @CompanyID"
            End If
            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlstr
                da.SelectCommand = sqlCmd
                da.Fill(ds, "Product")
            End With

            ' The Designation list is not filtered by company.
            strSqlstr = " select distinct cmsCode.CodeDesc as Designation from cmsMarketingAttribute inner join cmsMarketingHierarchy "
            strSqlstr = strSqlstr & " on cmsMarketingAttribute.MarketingAttributeID = cmsMarketingHierarchy.MarketingAttributeID "
            strSqlstr = strSqlstr & " inner join cmsCode on cmsMarketingAttribute.DesigID = cmsCode.CodeID"
            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlstr
                da.SelectCommand = sqlCmd
                da.Fill(ds, "Designation")
            End With

            ' ALL is added after the distinct list, so it appears last. AcceptChanges marks it
            ' unchanged, so the row is not treated as a pending insert.
            dr = ds.Tables("Designation").NewRow()
            dr("Designation") = "ALL"
            ds.Tables("Designation").Rows.Add(dr)
            ds.AcceptChanges()

            ' Space-padded literals create string columns in the empty orderDtls table alongside
            ' the real employee and quantity columns.
            strSqlstr = " Select top 0 '                    ' as LocationName, '                    ' as Team, "
            strSqlstr = strSqlstr & " smplOrderDtls.ProductID, "
            strSqlstr = strSqlstr & " '  ' as MarketingHierarchyID,'' as MarketingHierarchyCode,'                    ' as MarketingHierarchyName, "
            strSqlstr = strSqlstr & " cmsEmployee.EmployeeID, cmsEmployee.EmployeeName, "
            strSqlstr = strSqlstr & " '                    ' as designation, '                    ' as EmpDesignation, "
            strSqlstr = strSqlstr & " cmsEmployee_1.EmployeeID as ReportingToID, cmsEmployee_1.EmployeeName as ReportingToName, ' ' as OrderDesignation, "
            strSqlstr = strSqlstr & "  OrderDtlsQTY   from smplOrderDtls "
            strSqlstr = strSqlstr & " inner join cmsEmployee on cmsEmployee.EmployeeID=smplOrderDtls.EmployeeID "
            strSqlstr = strSqlstr & " inner join cmsEmployeeDetails on cmsEmployee.EmployeeID=cmsEmployeeDetails.EmployeeID "
            strSqlstr = strSqlstr & " left outer join cmsEmployee cmsEmployee_1 on smplOrderDtls.ReportingTo=cmsEmployee_1.EmployeeID "

            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlstr
                da.SelectCommand = sqlCmd
                da.Fill(ds, "orderDtls")
            End With

            strSqlstr = " Select LobID, LobCode, LobName, 'N' as  sel from comLineOfBusiness where Lob_Active = 'Y' And IsCompanyLob ='N'"
            If strCompCode <> "" Then
                strSqlstr = strSqlstr & " and comLineOfBusiness.CompanyID = @CompanyID"
            End If
            strSqlstr = strSqlstr & " order by lobname"
            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlstr
                da.SelectCommand = sqlCmd
                da.Fill(ds, "Divisions")
            End With

            frmSpOrderEntry_Load = ds

        Catch ex As Exception
            frmSpOrderEntry_Load = Nothing
            objException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        objDBAcessSystem = Nothing
        sqlCmd = Nothing
        ' Clearing the local does not affect the DataSet already returned to the caller.
        ds = Nothing
        da = Nothing

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If

    End Function
    ''' <summary>
    ''' Fills a Divisions table from sqlCmd on its own connection and returns the DataSet. The
    ''' connection is closed on every path before any rethrow.
    ''' </summary>
    Friend Function HideMenuList(ByVal dstLoad As DataSet) As DataSet
        Dim strSqlstr As String = ""
        Dim dsWork As New DataSet
        Dim dr As DataRow
        Dim objException As Exception = Nothing
        Dim objDBAcessSystem As New DataBaseAccessSystem
        Dim sqlConn As SqlConnection = objDBAcessSystem.dbConnection()
        Dim sqlCmd As New SqlCommand
        Dim da As New SqlDataAdapter

        Try
            With sqlCmd
                .Connection = sqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlstr
                da.SelectCommand = sqlCmd
                da.Fill(dsWork, "Divisions")
            End With

            HideMenuList = dsWork

        Catch ex As Exception
            HideMenuList = Nothing
            objException = ex
        End Try

        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        objDBAcessSystem = Nothing
        sqlCmd = Nothing
        dsWork = Nothing
        da = Nothing

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If

    End Function

#End Region

End Class
