' Serves a planning screen: it loads its lookup lists and planning grid, checks whether a plan
' already exists for a month, line of business and location, saves a plan, and searches and
' reopens saved plans. Each public method opens its own connection from DataBaseAccessSystem,
' reuses one SqlCommand for its queries, closes the connection afterwards and rethrows any failure
' as an ApplicationException. gridLoad and dgList_CellDoubleClick both return a DRP table with the
' same key columns, so either can feed the grid that CmdSave_Click later saves. CmdSave_Click also
' expects one-row Document and snopVersion tables and a SnopDPRIDST transfer table, and writes all
' of them inside a single transaction.
Imports System.Data.SqlClient

''' <summary>
''' The class holds no fields, so no state carries from one call to the next; each method gets
''' everything it needs from its arguments.
''' </summary>
Public Class dsPlanningDRP

    ''' <summary>
    ''' Returns a DataSet with three lookup tables: Months (MonthID, Month) for the given year,
    ''' Division (lobID, lobName) for the company, and Status (StatusID, Status) drawn from the
    ''' codes of the 'SNOP Status' code type.
    ''' </summary>
    Public Function frmPlanningDRP_Load(ByVal gStrComPanyID As String, ByVal gstrYearID As String) As DataSet
        Dim strSQLString As String = ""
        Dim dsData As New DataSet
        Dim Exc As Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        ' Every method takes a fresh connection here and closes it in the cleanup after its Try
        ' block, so no connection is shared between calls.
        Dim cnDatabase As SqlConnection = DBAccess.dbConnection
        Dim SqlCom As New SqlCommand
        Dim SA As New SqlDataAdapter
        Try
            strSQLString = "select YearPeriodID as MonthID, name as Month from commonthmstr where yearpk = @YearPK "

            ' The same command and adapter serve every query in this method, so Parameters.Clear
            ' runs before each parameterised query to drop names left by the previous one.
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Parameters.Clear()
                ' If(x, "") turns a Nothing argument into an empty string, so the parameter always
                ' has a value; an empty year then matches no rows instead of failing.
                .Parameters.Add("@YearPK", SqlDbType.VarChar).Value = If(gstrYearID, "")
            End With
            SA.SelectCommand = SqlCom
            ' SqlDataAdapter.Fill opens a closed connection itself and returns it to the state it
            ' found, so the lookups work whether or not dbConnection hands back an open
            ' connection.
            SA.Fill(dsData, "Months")
            'code to get the LOBS
            strSQLString = "select lobID, lobName from comlineofbusiness where companyid = @CompanyID"
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Parameters.Clear()
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrComPanyID, "")
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "Division")
            'code to get the Statuses
            strSQLString = " select code as StatusID, name as Status from code "
            ' The subquery is compared with '=', so it must yield at most one codetype row with
            ' that name; two rows raise a SQL error, and none leaves the Status table empty.
            strSQLString = strSQLString & " where codetypeid = (select codetypeid from codetype where name = 'SNOP Status')"
            ' Parameters are not cleared here, so @CompanyID from the previous query is still on
            ' the command; this statement does not reference it.
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "Status")
            frmPlanningDRP_Load = dsData
        Catch ex As Exception
            frmPlanningDRP_Load = Nothing
            dsData = Nothing
            Exc = ex
        End Try
        ' This cleanup runs after both success and failure, because the Catch only records the
        ' exception instead of leaving the method.
        If cnDatabase.State = ConnectionState.Open Then
            cnDatabase.Close()
        End If
        cnDatabase = Nothing
        DBAccess = Nothing
        SqlCom = Nothing
        ' Clearing dsData does not affect the caller, because the function's return value already
        ' holds its own reference to the DataSet.
        dsData = Nothing
        SA = Nothing
        If Not Exc Is Nothing Then
            ' The new message is the original text, a line break, then "dsPlanningDRP:" and the
            ' name of the method that threw. Only the message is passed on; the original exception
            ' is not attached as an inner exception.
            Throw New ApplicationException(Exc.Message & vbCrLf + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing
    End Function

    ''' <summary>
    ''' Builds the planning grid for a line of business, starting at the chosen month. It returns
    ''' the DRP table from spSnopPlanning plus the LocationNames, Product and PeriodID lookup
    ''' tables.
    ''' </summary>
    Public Function gridLoad(ByVal strLOBID As String, ByVal strMonthID As String, ByVal gStrFinancialyearID As String, ByVal gStrComPanyID As String, ByVal gstrUserId As String) As DataSet
        Dim strSQLString As String = ""
        Dim dsData As New DataSet
        Dim Exc As Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cnDatabase As SqlConnection = DBAccess.dbConnection
        Dim SqlCom As New SqlCommand
        Dim SA As New SqlDataAdapter

        Dim intMonths As Integer
        Dim intFromMonth As Integer

        Try
            strSQLString = " select paramvalue from comparameter where paramname = 'RSFMonths' "
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
            End With
            ' ExecuteScalar needs an open connection, so this line depends on dbConnection
            ' returning one already open. The value is converted to Integer implicitly: no
            ' matching row returns Nothing, which becomes 0, and non-numeric text throws.
            intMonths = SqlCom.ExecuteScalar
            strSQLString = "select periodid from commonthmstr where yearperiodid = @YearPeriodID"
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Parameters.Clear()
                .Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = If(strMonthID, "")
            End With
            ' Looks up the PeriodID of the chosen month. It is converted the same way as the month
            ' count above, so an unknown month gives 0.
            intFromMonth = SqlCom.ExecuteScalar
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spSnopPlanning"
                .Parameters.Clear()
                ' Unlike the other queries in this class, these arguments are passed without the
                ' If(x, "") substitution.
                .Parameters.Add("@YearPK", SqlDbType.VarChar).Value = gStrFinancialyearID
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrComPanyID
                .Parameters.Add("@LOBID", SqlDbType.VarChar).Value = strLOBID
                .Parameters.Add("@FromMonths", SqlDbType.VarChar).Value = intFromMonth
                ' The window covers intMonths periods, counting the first: with intFromMonth = 4
                ' and intMonths = 12, @ToMonths is 4 + 12 - 1 = 15. Both bounds are sent as
                ' VarChar text.
                .Parameters.Add("@ToMonths", SqlDbType.VarChar).Value = intFromMonth + intMonths - 1
                .Parameters.Add("@UserID", SqlDbType.VarChar).Value = gstrUserId
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "DRP")
            ' These three empty columns match the names that dgList_CellDoubleClick selects, so
            ' the grid and CmdSave_Click see the same columns whichever method loaded the data.
            ' Here they hold DBNull, which ToString turns into "".
            dsData.Tables("DRP").Columns.Add("SnopDprProductID")
            dsData.Tables("DRP").Columns.Add("SnopVerID")
            dsData.Tables("DRP").Columns.Add("OffsetMonthID")
            ' Code to fill the locations
            strSQLString = " SELECT CAST(snopLocMapping.LocationID AS varchar(100)) AS LocationID, snopLocMapping.LocShortName, comLocMstr.Name"
            strSQLString = strSQLString & " FROM snopLocMapping INNER JOIN"
            strSQLString = strSQLString & " comLocMstr ON snopLocMapping.LocationID = comLocMstr.LocationID where snopLocMapping.locationid <> ''"
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "LocationNames")
            'Code to fill the product names on the scren and get the Product ID
            strSQLString = " select cast(ProductID as varchar(100)) as ProductID, Name from product where lobid = @LOBID order by name"
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Parameters.Clear()
                .Parameters.Add("@LOBID", SqlDbType.VarChar).Value = If(strLOBID, "")
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "Product")

            ' Lists the distinct PeriodID values held in the DRP table for this user.
            strSQLString = " select distinct PeriodID from DRP where Userid = @UserID"
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Parameters.Clear()
                .Parameters.Add("@UserID", SqlDbType.VarChar).Value = If(gstrUserId, "")
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "PeriodID")

            gridLoad = dsData
        Catch ex As Exception
            gridLoad = Nothing
            dsData = Nothing
            Exc = ex
        End Try
        If cnDatabase.State = ConnectionState.Open Then
            cnDatabase.Close()
        End If
        cnDatabase = Nothing
        DBAccess = Nothing
        SqlCom = Nothing
        dsData = Nothing
        SA = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message & vbCrLf + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing
    End Function

    ''' <summary>
    ''' Returns how many DRP documents already have a version for the given month, line of business
    ''' and location, so 0 means none exist. The transaction wraps only this single read and is
    ''' committed straight after it.
    ''' </summary>
    Public Function ValiDate(ByVal StrLocationID As String, ByVal StrMonthID As String, ByVal StrLobID As String) As Integer
        Dim strSQLString As String = ""
        Dim Exc As Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cnDatabase As SqlConnection = DBAccess.dbConnection
        Dim tnSaveChanges As SqlTransaction
        Dim SqlCom As New SqlCommand
        Dim intcount As Integer
        ' The transaction starts before the Try, so a failure here leaves the method directly,
        ' without the ApplicationException wrapping used below. BeginTransaction also requires an
        ' open connection.
        tnSaveChanges = cnDatabase.BeginTransaction()
        Try
            strSQLString = " SELECT Count(*) FROM [Document] INNER JOIN SnopVersion ON [Document].DocumentID = SnopVersion.DocumentID"
            strSQLString = strSQLString & " WHERE ([Document].DocumentType = 'drp') AND (SnopVersion.YearPeriodID = @YearPeriodID)"
            strSQLString = strSQLString & " AND [Document].LobID=@LobID AND [Document].LocationID=@LocationID"

            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                ' While the connection has a pending local transaction, SqlClient rejects a
                ' command whose Transaction property is not set, so this assignment is required.
                .Transaction = tnSaveChanges
                .Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = If(StrMonthID, "")
                .Parameters.Add("@LobID", SqlDbType.VarChar).Value = If(StrLobID, "")
                .Parameters.Add("@LocationID", SqlDbType.VarChar).Value = If(StrLocationID, "")
            End With
            ' Count(*) always returns exactly one row, so the scalar is never Nothing here.
            intcount = SqlCom.ExecuteScalar
            ValiDate = intcount
            tnSaveChanges.Commit()
        Catch ex As Exception
            tnSaveChanges.Rollback()
            ' The exception is rethrown below, so a caller receives the exception rather than this
            ' 0.
            ValiDate = 0
            Exc = ex
        End Try
        If cnDatabase.State = ConnectionState.Open Then
            cnDatabase.Close()
        End If
        cnDatabase = Nothing
        tnSaveChanges = Nothing
        DBAccess = Nothing
        SqlCom = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message & vbCrLf + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing
    End Function

    ''' <summary>
    ''' Saves a plan in one transaction: the Document header, its SnopVersion row, one
    ''' SnopDPRProduct row per DRP grid row, and the matching inter-location transfer rows. It
    ''' returns a status message. The DataSet is passed ByRef but is not reassigned here.
    ''' </summary>
    Public Function CmdSave_Click(ByRef dstData As DataSet) As String
        Dim strSQLString As String = ""
        Dim Exc As Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cnDatabase As SqlConnection = DBAccess.dbConnection
        Dim tnSaveChanges As SqlTransaction
        Dim SqlCom As New SqlCommand
        Dim strDocID As String = ""
        Dim strSnopVerID As String = ""
        Dim strSPnopDPRProductID As String = ""
        Dim dsMisc As New dsMiscelleanous
        Dim DocNum As Double
        ' All writes below share this transaction, so a failure at any step rolls back the whole
        ' save.
        tnSaveChanges = cnDatabase.BeginTransaction()
        Dim intLoop As Integer
        Dim ValueNew As String
        Dim PramName As String
        Dim MonID As Integer
        Dim Row As Integer
        Dim ColL As String
        Dim StrParamName As String
        Dim Rw As Integer
        Dim Rows As Integer
        Try
            ' Connection and Transaction are set once, and every later statement reuses SqlCom
            ' with only new text and parameters, so all of them run in this transaction.
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Transaction = tnSaveChanges
            End With

            With dstData.Tables("Document").Rows(0)
                ' A new document is inserted when there is no DocumentID yet or the version is
                ' above zero. Only version 0 with an existing id is updated in place. For example,
                ' DocumentID "abc" with Version 0 is updated, but Version 1 creates a new
                ' document. VB's Or evaluates both sides.
                If .Item("DocumentID") = "" Or dstData.Tables("snopVersion").Rows(0).Item("Version") > 0 Then
                    SqlCom.Parameters.Clear()
                    ' The new id is a GUID generated by the server and kept as text.
                    SqlCom.CommandText = "Select newid()"
                    strDocID = SqlCom.ExecuteScalar.ToString

                    ' Get_Doc_ID receives the open connection, the active transaction, the
                    ' header's company, location, year and date, the type "DRP" and three empty
                    ' strings. Its Double result becomes the document number.
                    DocNum = dsMisc.Get_Doc_ID(cnDatabase, tnSaveChanges, dstData.Tables("Document").Rows(0).Item("CompanyID"), dstData.Tables("Document").Rows(0).Item("LocationID"), "DRP", dstData.Tables("Document").Rows(0).Item("YearID"), dstData.Tables("Document").Rows(0).Item("DocumentDate"), "", "", "")
                    ' CInt rounds half to even, so 41.5 becomes 42 and 42.5 becomes 42. The result
                    ' is stored back in the Double.
                    DocNum = CInt(DocNum)
                    strSQLString = "insert into document (DocumentID, CompanyID, LocationID, LOBID, YearID, "
                    strSQLString = strSQLString & " DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber, CurrencyID,"
                    strSQLString = strSQLString & " ExchangeRate, Remarks, ImportStatus, SysDate, Status)"
                    strSQLString = strSQLString & " values (@DocumentID, @CompanyID, @LocationID, @LOBID, @YearID, "
                    ' The same generated number fills both DocumentNumber and UserDocumentNumber.
                    strSQLString = strSQLString & " @DocumentType, @DocumentDate, @DocumentNumber, @DocumentNumber,"
                    strSQLString = strSQLString & " @CurrencyID,@ExchangeRate,"
                    ' Both the insert and the update reset ImportStatus to 'Pending' and stamp
                    ' SysDate with the server time.
                    strSQLString = strSQLString & " @Remarks, 'Pending', getdate(), @Status)"
                    SqlCom.Parameters.Clear()
                    SqlCom.CommandText = strSQLString
                    SqlCom.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = .Item("CompanyID").ToString
                    SqlCom.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = .Item("LocationID").ToString
                    SqlCom.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = .Item("LOBID").ToString
                    SqlCom.Parameters.Add("@YearID", SqlDbType.VarChar).Value = .Item("YearID").ToString
                    ' DocumentType is read from the row, while the numbering call above was given
                    ' the fixed type "DRP".
                    SqlCom.Parameters.Add("@DocumentType", SqlDbType.VarChar).Value = .Item("DocumentType")
                    ' The date is sent as a typed date value, so neither the client culture nor
                    ' the session's date format changes how it is read.
                    SqlCom.Parameters.Add("@DocumentDate", SqlDbType.DateTime).Value = CDate(.Item("DocumentDate")).Date
                    ' The numeric document number is sent as text through a VarChar parameter.
                    SqlCom.Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = DocNum
                    SqlCom.Parameters.Add("@Remarks", SqlDbType.VarChar).Value = .Item("Remarks")
                    SqlCom.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocID
                    SqlCom.Parameters.Add("@CurrencyID", SqlDbType.VarChar).Value = .Item("CurrencyID").ToString
                    SqlCom.Parameters.Add("@ExchangeRate", SqlDbType.VarChar).Value = .Item("ExchangeRate").ToString
                    SqlCom.Parameters.Add("@Status", SqlDbType.VarChar).Value = .Item("Status").ToString
                    SqlCom.ExecuteNonQuery()
                Else
                    ' The update keeps the existing DocumentID and takes DocumentNumber from the
                    ' row, so no new number is drawn. Company, location, LOB and year are left
                    ' unchanged.
                    strDocID = .Item("DocumentID").ToString
                    strSQLString = "update document set documentdate = @DocumentDate, DocumentNumber = @DocumentNumber, "
                    strSQLString = strSQLString & " UserDocumentNumber= @DocumentNumber,Remarks = @Remarks, "
                    strSQLString = strSQLString & " ImportStatus = 'Pending', SysDate = getdate(), Status = @Status where DocumentID = @DocumentID"
                    SqlCom.Parameters.Clear()
                    SqlCom.CommandText = strSQLString
                    SqlCom.Parameters.Add("@DocumentDate", SqlDbType.DateTime).Value = CDate(.Item("DocumentDate")).Date
                    SqlCom.Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = .Item("DocumentNumber")
                    SqlCom.Parameters.Add("@Remarks", SqlDbType.VarChar).Value = .Item("Remarks")
                    SqlCom.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocID
                    SqlCom.Parameters.Add("@CurrencyID", SqlDbType.VarChar).Value = .Item("CurrencyID").ToString
                    SqlCom.Parameters.Add("@ExchangeRate", SqlDbType.VarChar).Value = .Item("ExchangeRate").ToString
                    SqlCom.Parameters.Add("@Status", SqlDbType.VarChar).Value = .Item("Status").ToString
                    SqlCom.ExecuteNonQuery()
                End If
            End With
            With dstData.Tables("snopVersion").Rows(0)
                ' The version row follows the same rule, keyed on SnopVerID. A new version row
                ' links to strDocID, which is the freshly inserted document whenever the Version >
                ' 0 condition also created one above.
                If .Item("SnopVerID") = "" Or .Item("Version") > 0 Then
                    SqlCom.Parameters.Clear()
                    SqlCom.CommandText = "Select newid()"
                    strSnopVerID = SqlCom.ExecuteScalar.ToString

                    strSQLString = "INSERT INTO SnopVersion(SnopVerID, DocumentID, Version, YearPeriodID)"
                    strSQLString = strSQLString & " VALUES (@SnopVerID, @DocumentID, @Version, @YearPeriodID) "
                    SqlCom.Parameters.Clear()
                    SqlCom.CommandText = strSQLString
                    SqlCom.Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVerID
                    SqlCom.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocID
                    SqlCom.Parameters.Add("@Version", SqlDbType.VarChar).Value = .Item("Version")
                    SqlCom.Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = .Item("YearPeriodID")
                    SqlCom.ExecuteNonQuery()
                Else
                    ' The update changes only the Version column, so the row stays attached to its
                    ' existing document and period.
                    strSnopVerID = .Item("SnopVerID")
                    strSQLString = "update SnopVersion set version = @Version"
                    strSQLString = strSQLString & " where SnopVerID = @SnopVerID"
                    SqlCom.Parameters.Clear()
                    SqlCom.CommandText = strSQLString
                    SqlCom.Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVerID
                    SqlCom.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocID
                    SqlCom.Parameters.Add("@Version", SqlDbType.VarChar).Value = .Item("Version")
                    SqlCom.Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = .Item("YearPeriodID")
                    SqlCom.ExecuteNonQuery()
                End If
                ' Inside this With block, .Item reads the snopVersion row, so the DocumentID
                ' tested here is that table's column, not the Document row tested earlier.
                If .Item("DocumentID") = "" Or dstData.Tables("snopVersion").Rows(0).Item("Version") > 0 Then
                    ' Insert branch: each DRP row becomes a new SnopDPRProduct row with its own
                    ' server-generated GUID, under the version id chosen above, with SrNo left
                    ' NULL.
                    For intLoop = 0 To dstData.Tables("DRP").Rows.Count - 1
                        With dstData.Tables("DRP").Rows(intLoop)
                            SqlCom.Parameters.Clear()
                            SqlCom.CommandText = "Select newid()"
                            strSPnopDPRProductID = SqlCom.ExecuteScalar.ToString

                            strSQLString = " INSERT  INTO SnopDPRProduct(SnopDPRProductID, SnopVerID, ProductID, MonthID, Type, SrNo, L1, L2, L3, L4, L5, "
                            strSQLString = strSQLString & " L6, L7, L8, L9, L10, L11, L12, L13, L14, L15, L16,  "
                            strSQLString = strSQLString & " L17, L18, L19, L20, L21, L22, L23, L24, L25, L26, L27, L28, L29, "
                            strSQLString = strSQLString & " L30, L31, L32, L33, L34, L35, L36, L37, L38, L39, L40, CWH)"
                            strSQLString = strSQLString & " VALUES (@SnopDPRProductID, @SnopVerID, @ProductID, @MonthID, @Type, NULL, @L1, @L2, @L3, @L4, @L5,"
                            strSQLString = strSQLString & " @L6, @L7, @L8, @L9, @L10, @L11, @L12, @L13, @L14, @L15, @L16,  "
                            strSQLString = strSQLString & " @L17, @L18, @L19, @L20, @L21, @L22, @L23, @L24, @L25, @L26, @L27, @L28, @L29, "
                            strSQLString = strSQLString & " @L30, @L31, @L32, @L33, @L34, @L35, @L36, @L37, @L38, @L39, @L40, @CWH)"
                            SqlCom.Parameters.Clear()
                            SqlCom.CommandText = strSQLString
                            SqlCom.Parameters.Add("@SnopDPRProductID", SqlDbType.VarChar).Value = strSPnopDPRProductID
                            SqlCom.Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVerID
                            SqlCom.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID").ToString
                            ' A grid row without its own YearPeriodID falls back to the version's
                            ' period.
                            If IsDBNull(.Item("YearPeriodID")) Then
                                SqlCom.Parameters.Add("@MonthID", SqlDbType.VarChar).Value = dstData.Tables("snopVersion").Rows(0).Item("YearPeriodID")
                            Else
                                SqlCom.Parameters.Add("@MonthID", SqlDbType.VarChar).Value = .Item("YearPeriodID").ToString
                            End If
                            SqlCom.Parameters.Add("@Type", SqlDbType.VarChar).Value = .Item("DetailsID").ToString
                            ' CWH is passed through unchanged, and Type is taken from the row's
                            ' DetailsID.
                            SqlCom.Parameters.Add("@CWH", SqlDbType.VarChar).Value = .Item("CWH")
                            ValueNew = ""
                            PramName = ""
                            ' The grid may have fewer than forty L columns: if DRP has only L1 to
                            ' L12, then @L13 to @L40 are sent as NULL.
                            For MonID = 1 To 40
                                ValueNew = "L" & MonID.ToString
                                PramName = "@" & ValueNew
                                If dstData.Tables("DRP").Columns.Contains(ValueNew) Then
                                    SqlCom.Parameters.Add(PramName, SqlDbType.VarChar).Value = .Item(ValueNew)
                                Else
                                    SqlCom.Parameters.Add(PramName, SqlDbType.VarChar).Value = DBNull.Value
                                End If
                            Next
                            SqlCom.ExecuteNonQuery()
                            ' For every grid row, the whole transfer table is scanned. A transfer
                            ' matches on ProductID (compared upper-cased), on Type equal to
                            ' DetailsID, and on MonthID equal to PeriodID, all as strings. The
                            ' table is read as "SnopDPRIDST" but loaded as "SnopDprIDST"; this
                            ' still works because DataSet table lookup falls back to a
                            ' case-insensitive match.
                            For Row = 0 To dstData.Tables("SnopDPRIDST").Rows.Count - 1
                                If dstData.Tables("SnopDPRIDST").Rows(Row).Item("ProductID").ToString.ToUpper = .Item("ProductID").ToString.ToUpper And dstData.Tables("SnopDPRIDST").Rows(Row).Item("Type").ToString = .Item("DetailsID") And dstData.Tables("SnopDPRIDST").Rows(Row).Item("MonthID").ToString = .Item("PeriodID") Then
                                    ' Each matching transfer is linked to the version and to the
                                    ' product row just inserted, and its own id comes from newid()
                                    ' in the statement. Qty is sent as text.
                                    strSQLString = " insert into snopdpridst(SnopIDSTID, SnopVerID, SnopDPRProductID, OutLocationID, InLocationID, Qty) "
                                    strSQLString = strSQLString & " values (newid(), @SnopVerID, @SnopDPRProductID, @OutLocationID, @InLocationID, @Qty) "
                                    SqlCom.Parameters.Clear()
                                    SqlCom.CommandText = strSQLString
                                    SqlCom.Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVerID
                                    SqlCom.Parameters.Add("@SnopDPRProductID", SqlDbType.VarChar).Value = strSPnopDPRProductID
                                    SqlCom.Parameters.Add("@OutLocationID", SqlDbType.VarChar).Value = dstData.Tables("SnopDPRIDST").Rows(Row).Item("OutLocationID").ToString
                                    SqlCom.Parameters.Add("@InLocationID", SqlDbType.VarChar).Value = dstData.Tables("SnopDPRIDST").Rows(Row).Item("InLocationID").ToString
                                    SqlCom.Parameters.Add("@Qty", SqlDbType.VarChar).Value = dstData.Tables("SnopDPRIDST").Rows(Row).Item("Qty")
                                    SqlCom.ExecuteNonQuery()
                                End If
                            Next
                        End With
                    Next
                Else
                    ' Update branch: existing product rows are rewritten in place by id. Transfer
                    ' rows are not written in this branch.
                    For Rw = 0 To dstData.Tables("DRP").Rows.Count - 1
                        With dstData.Tables("DRP").Rows(Rw)
                            ' The id comes from the grid row. An id that matches no stored row
                            ' updates nothing and raises no error.
                            strSPnopDPRProductID = .Item("SnopDPRProductID").ToString
                            strSQLString = " update SnopDPRProduct set L1 = @L1, L2 = @L2 , L3 = @L3, L4 = @L4, L5 = @L5, "
                            strSQLString = strSQLString & " L6 = @L6, L7 = @L7, L8 = @L8, L9 = @L9, L10 = @L10, L11= @L11, L12 = @L12, L13 = @L13, "
                            strSQLString = strSQLString & " L14 = @L14, L15 = @L15, L16 = @L16,  L17 = @L17, L18 = @L18, L19 = @L19, L20 = @L20 ,  "
                            strSQLString = strSQLString & " L21 = @L21 , L22 = @L22 ,L23 = @L23 , L24 = @L24 , L25 = @L25, L26 = @L26,"
                            strSQLString = strSQLString & " L27 = @L27, L28 = @L28, L29 = @L29, L30 = @L30, L31 = @L31, L32 = @L32,"
                            strSQLString = strSQLString & " L33 = @L33, L34 = @L34, L35 = @L35, L36 = @L36, L37 = @L37, L38 = @L38, L39 = @L39, L40 = @L40, CWH = @CWH "
                            strSQLString = strSQLString & " where snopDPRProductID = @SnopDPRProductID "
                            SqlCom.Parameters.Clear()
                            SqlCom.CommandText = strSQLString
                            SqlCom.Parameters.Add("@SnopDPRProductID", SqlDbType.VarChar).Value = strSPnopDPRProductID
                            ColL = ""
                            StrParamName = ""

                            ' Any L column missing from the grid is written as NULL, which
                            ' overwrites the stored value in that column.
                            For Rows = 1 To 40
                                ColL = "L" & Rows.ToString

                                StrParamName = "@" & ColL

                                If dstData.Tables("DRP").Columns.Contains(ColL) Then
                                    SqlCom.Parameters.Add(StrParamName, SqlDbType.VarChar).Value = .Item(ColL)
                                Else
                                    SqlCom.Parameters.Add(StrParamName, SqlDbType.VarChar).Value = DBNull.Value
                                End If
                            Next
                            SqlCom.Parameters.Add("@CWH", SqlDbType.VarChar).Value = .Item("CWH")
                            SqlCom.ExecuteNonQuery()
                        End With
                    Next
                End If
            End With
            ' The commit happens only after every statement above has succeeded.
            tnSaveChanges.Commit()
            CmdSave_Click = "Data saved successfully"

        Catch ex As Exception
            tnSaveChanges.Rollback()
            ' Because the exception is rethrown below, "Error" never reaches a caller; only the
            ' success message is ever returned.
            CmdSave_Click = "Error"
            Exc = ex
        End Try
        If cnDatabase.State = ConnectionState.Open Then
            cnDatabase.Close()
        End If
        cnDatabase = Nothing
        tnSaveChanges = Nothing
        DBAccess = Nothing
        SqlCom = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message & vbCrLf + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing
    End Function
    ''' <summary>
    ''' Searches saved DRP documents of a company. Each filter argument is optional, and the result
    ''' is a List table ordered by document number.
    ''' </summary>
    Public Function cmdFind_Click(ByVal strVersion As String, ByVal strYearPeriodID As String, ByVal strLOBID As String, ByVal strDocumentNumber As String, ByVal gStrComPanyID As String) As DataSet
        Dim strSQLString As String = ""
        Dim dsData As New DataSet
        Dim Exc As Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cnDatabase As SqlConnection = DBAccess.dbConnection
        Dim SqlCom As New SqlCommand
        Dim SA As New SqlDataAdapter
        Try
            ' Because comMonthMstr is joined on both location and period, a document is listed
            ' only when its location has a month row for the version's period.
            strSQLString = " SELECT [Document].DocumentID, [Document].DocumentNumber, [Document].DocumentDate, SnopVersion.SnopVerID, SnopVersion.Version, " & _
                            " SnopVersion.YearPeriodID, comMonthMstr.NAME AS Month, " & _
                            " [Document].LocationID, [Document].LOBID, comLineOfBusiness.LOBNAME, [Document].Status " & _
                            " FROM [Document] INNER JOIN " & _
                            " SnopVersion ON [Document].DocumentID = SnopVersion.DocumentID INNER JOIN " & _
                            " comMonthMstr ON [Document].LocationID = comMonthMstr.LocationID  " & _
                            " AND SnopVersion.YearPeriodID = comMonthMstr.YearPeriodID INNER JOIN " & _
                            " comLineOfBusiness ON [Document].LOBID = comLineOfBusiness.LOBID" & _
                            " WHERE ([Document].CompanyID = @CompanyID) AND ([Document].DocumentType = 'DRP') "
            ' A filter is appended only when its argument is non-empty. VB's <> treats Nothing as
            ' equal to "", so a Nothing argument also skips its filter. With only strVersion =
            ' "2", the query keeps the company and DRP conditions and adds Version = '2'.
            If strVersion <> "" Then strSQLString = strSQLString & " AND (SnopVersion.Version = @Version)"
            If strYearPeriodID <> "" Then strSQLString = strSQLString & " AND  (SnopVersion.YearPeriodID = @YearPeriodID)"
            If strLOBID <> "" Then strSQLString = strSQLString & " AND ([Document].LOBID = @LOBID)"
            If strDocumentNumber <> "" Then strSQLString = strSQLString & " AND ([Document].DocumentNumber = @DocumentNumber)"
            strSQLString = strSQLString & " order by documentnumber "

            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                ' All five parameters are always added. Those whose filter was not appended are
                ' declared with the statement but not used by it.
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrComPanyID, "")
                .Parameters.Add("@Version", SqlDbType.VarChar).Value = If(strVersion, "")
                .Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = If(strYearPeriodID, "")
                .Parameters.Add("@LOBID", SqlDbType.VarChar).Value = If(strLOBID, "")
                .Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = If(strDocumentNumber, "")
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "List")
            cmdFind_Click = dsData
        Catch ex As Exception
            cmdFind_Click = Nothing
            Exc = ex
        End Try
        If cnDatabase.State = ConnectionState.Open Then
            cnDatabase.Close()
        End If
        cnDatabase = Nothing
        DBAccess = Nothing
        SqlCom = Nothing
        dsData = Nothing
        SA = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message & vbCrLf + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing
    End Function

    ''' <summary>
    ''' Reopens one saved document. It fills DRP in the grid's shape, plus LocationNames, Product
    ''' for the document's line of business, and SnopDprIDST holding its transfers.
    ''' </summary>
    Public Function dgList_CellDoubleClick(ByVal strDocumentID As String) As DataSet
        Dim strSQLString As String = ""
        Dim dsData As New DataSet
        Dim Exc As Exception = Nothing
        Dim DBAccess As New DataBaseAccessSystem
        Dim cnDatabase As SqlConnection = DBAccess.dbConnection
        Dim SqlCom As New SqlCommand
        Dim SA As New SqlDataAdapter
        Dim strLOBID As String = ""
        Dim strSnopVerID As String = ""
        Try
            ' ExecuteScalar takes the first row's SnopVerId. If the document has no version, it
            ' returns Nothing and .ToString throws, which ends up wrapped in the
            ' ApplicationException.
            strSQLString = "select SnopVerId from snopversion where documentid = @DocumentID"
            With SqlCom
                .CommandText = strSQLString
                .Connection = cnDatabase
                .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = If(strDocumentID, "")
                strSnopVerID = .ExecuteScalar.ToString
            End With
            strSQLString = " SELECT cast(SnopDPRProduct.ProductID as varchar(100)) as ProductID , "
            strSQLString = strSQLString & " Product.Name AS ProductName, SnopDPRProduct.Type AS DetailsID, "
            strSQLString = strSQLString & " snopParameters.parameter AS Details, comMonthMstr.PERIODID, SnopDPRProduct.MonthID AS YearPeriodID, "
            strSQLString = strSQLString & " comMonthMstr.NAME AS Month, SnopDPRProduct.L1, SnopDPRProduct.L2, SnopDPRProduct.L3, "
            strSQLString = strSQLString & " SnopDPRProduct.L4, SnopDPRProduct.L5, SnopDPRProduct.L6, SnopDPRProduct.L7, "
            strSQLString = strSQLString & " SnopDPRProduct.L8, SnopDPRProduct.L9, SnopDPRProduct.L10, SnopDPRProduct.L11,"
            strSQLString = strSQLString & " SnopDPRProduct.L12, SnopDPRProduct.L13, SnopDPRProduct.L14,SnopDPRProduct.L15, "
            strSQLString = strSQLString & " SnopDPRProduct.L16, SnopDPRProduct.L17, SnopDPRProduct.L18, SnopDPRProduct.L19, "
            strSQLString = strSQLString & " SnopDPRProduct.L20, SnopDPRProduct.L21, SnopDPRProduct.L22, SnopDPRProduct.L23, "
            strSQLString = strSQLString & " SnopDPRProduct.L24, SnopDPRProduct.L25, SnopDPRProduct.L26,SnopDPRProduct.L27, "
            strSQLString = strSQLString & " SnopDPRProduct.L28, SnopDPRProduct.L29, SnopDPRProduct.L30, SnopDPRProduct.L31, "
            strSQLString = strSQLString & " SnopDPRProduct.L32, SnopDPRProduct.L33, SnopDPRProduct.L34, SnopDPRProduct.L35, "
            strSQLString = strSQLString & " SnopDPRProduct.L36, SnopDPRProduct.L37, SnopDPRProduct.L38, SnopDPRProduct.L39, SnopDPRProduct.L40, SnopDPRProduct.CWH,"
            ' UserID and OffsetMonthID are returned blank to match the grid's columns.
            ' SnopDPRProductID and SnopVerID carry the stored ids that the update branch of
            ' CmdSave_Click needs.
            strSQLString = strSQLString & " '' as UserID,SnopDPRProduct.SnopDPRProductID, SnopDPRProduct.SnopVerID, '' as OffsetMonthID  "
            strSQLString = strSQLString & " FROM SnopDPRProduct INNER JOIN "
            strSQLString = strSQLString & " SnopVersion ON SnopDPRProduct.SnopVerID = SnopVersion.SnopVerID INNER JOIN "
            strSQLString = strSQLString & " [Document] ON SnopVersion.DocumentID = [Document].DocumentID INNER JOIN"
            strSQLString = strSQLString & " Product ON SnopDPRProduct.ProductID = Product.ProductID INNER JOIN "
            strSQLString = strSQLString & " comMonthMstr ON [Document].LocationID = comMonthMstr.LocationID  "
            ' Because these joins are inner joins, a product row whose month, location month row
            ' or parameter is missing is left out of the grid.
            strSQLString = strSQLString & " AND SnopDPRProduct.MonthID = comMonthMstr.YearPeriodID INNER JOIN"
            strSQLString = strSQLString & " snopParameters ON SnopDPRProduct.Type = snopParameters.ParaID"
            strSQLString = strSQLString & " WHERE ([Document].DocumentID = @DocumentID) order by product.name, " & _
                          " SnopDPRProduct.Type, comMonthMstr.PERIODID"

            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Parameters.Clear()
                .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = If(strDocumentID, "")
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "DRP")
            ' Parameters are not cleared from here on. Each following query adds a different name,
            ' and @DocumentID rides along unused.
            strSQLString = " select lobid from product where productid = @ProductID"
            With SqlCom
                .Connection = cnDatabase
                .CommandText = strSQLString
                ' The line of business is taken from the first product row. A document with no
                ' product rows makes Rows(0) throw, which is wrapped like any other failure.
                .Parameters.Add("@ProductID", SqlDbType.VarChar).Value = dsData.Tables("DRP").Rows(0).Item("ProductID").ToString
                strLOBID = .ExecuteScalar.ToString
            End With
            ' Code to fill the locations
            strSQLString = " SELECT CAST(snopLocMapping.LocationID AS varchar(100)) AS LocationID, snopLocMapping.LocShortName, comLocMstr.Name"
            strSQLString = strSQLString & " FROM snopLocMapping INNER JOIN"
            strSQLString = strSQLString & " comLocMstr ON snopLocMapping.LocationID = cast(comLocMstr.LocationID as varchar(100))"
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "LocationNames")
            'Code to fill the product names on the scren and get the Product ID
            strSQLString = " select cast(ProductID as varchar(100)) as ProductID, Name from product where lobid = @LOBID order by name"
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Parameters.Add("@LOBID", SqlDbType.VarChar).Value = If(strLOBID, "")
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "Product")

            ' The location name comes from the receiving location (InLocationId). MonthID is the
            ' PERIODID, which CmdSave_Click compares with the grid's PeriodID when it re-links
            ' transfers.
            strSQLString = " SELECT DISTINCT comLocMstr.Name, SnopDPRIDST.SnopIDSTID, SnopDPRIDST.SnopVerID, SnopDPRIDST.SnopDPRProductID, SnopDPRIDST.OutLocationID, "
            strSQLString = strSQLString & " SnopDPRIDST.InLocationId, SnopDPRIDST.Qty, SnopDPRProduct.ProductID, SnopDPRProduct.Type, comMonthMstr.PERIODID as MonthID"
            strSQLString = strSQLString & " FROM comLocMstr INNER JOIN "
            strSQLString = strSQLString & " SnopDPRIDST ON comLocMstr.LocationID = SnopDPRIDST.InLocationId INNER JOIN "
            strSQLString = strSQLString & " SnopDPRProduct ON SnopDPRIDST.SnopDPRProductID = SnopDPRProduct.SnopDPRProductID AND "
            strSQLString = strSQLString & " SnopDPRIDST.SnopVerID = SnopDPRProduct.SnopVerID INNER JOIN "
            strSQLString = strSQLString & " comMonthMstr ON SnopDPRProduct.MonthID = comMonthMstr.YearPeriodID "
            strSQLString = strSQLString & " where SnopDPRProduct.snopverid = @SnopVerID"
            With SqlCom
                .Connection = cnDatabase
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = If(strSnopVerID, "")
            End With
            SA.SelectCommand = SqlCom
            SA.Fill(dsData, "SnopDprIDST")

            ' The DataSet is returned only after all five queries have succeeded; any failure
            ' rethrows instead.
            dgList_CellDoubleClick = dsData

        Catch ex As Exception
            dgList_CellDoubleClick = Nothing
            Exc = ex
        End Try
        If cnDatabase.State = ConnectionState.Open Then
            cnDatabase.Close()
        End If
        cnDatabase = Nothing
        DBAccess = Nothing
        SqlCom = Nothing
        dsData = Nothing
        SA = Nothing
        If Not Exc Is Nothing Then
            Throw New ApplicationException(Exc.Message & vbCrLf + TypeName(Me) + ":" + Exc.TargetSite.Name)
        End If
        Exc = Nothing
    End Function
End Class
