' Serves the pack plan screen with data. Each function gets its own connection from
' DataBaseAccessSystem, runs parameterised SQL or stored procedures, and returns either a DataSet
' of named tables or a single value. frmSnopPackPlan_Load supplies the location, month and status
' lists. gridLoad builds a proposed plan through spSnopPackPlan and tempSnopPackPlan, and the
' PackPlan_New columns it returns carry the names that CmdSave_Click reads from its PackPlan
' table. CmdSave_Click writes Document, SnopVersion and ProductionPlan rows in one transaction,
' while cmdFind_Click, IsPackPlanExist and dgList_CellDoubleClick search, count and reload saved
' PACK plans. No state is kept between calls, and every function closes its connection and raises
' any failure inside its Try as an ApplicationException.
Imports garsaLor.dsMiscelleanous
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Public Class dsSnopPackPlan
    ''' <summary>
    ''' Builds the screen's lookup lists as the tables Location, Month and Status in one DataSet.
    ''' The financial year key is first resolved to the YearID that comyearmstr uses, so that step
    ''' has to run before the location query.
    ''' </summary>
    Function frmSnopPackPlan_Load(ByVal gStrComPanyID As String, _
        ByVal gStrFinancialyearID As String) As DataSet

        Dim strSQL As String = ""
        Dim dstSnopPackPlan As New DataSet
        Dim objError As Exception = Nothing
        Dim objDAS As New DataBaseAccessSystem
        ' No Open call appears, so the connection returned by dbConnection must already be open
        ' for ExecuteScalar to work; Finally closes it.
        Dim cnnCon As SqlConnection = objDAS.dbConnection
        Dim cmdDataCommand As New SqlCommand
        Dim adpCommand As New SqlDataAdapter
        Try
            'TO get YEarId from fininancial Year
            strSQL = "Select YearID from commonthmstr where yearpk = @FinancialYearID  "
            Dim strYearID As String
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                ' If(x, "") turns a Nothing argument into an empty string, because SqlClient does
                ' not send a parameter whose Value is Nothing and the query would then fail for a
                ' missing parameter.
                .Parameters.Add("@FinancialYearID", SqlDbType.VarChar).Value = If(gStrFinancialyearID, "")
                ' ExecuteScalar returns the first column of the first row; when no month row has
                ' this year key it returns Nothing, ToString throws, and the error surfaces as the
                ' wrapped ApplicationException.
                strYearID = .ExecuteScalar.ToString
            End With

            'for the location -CO and CP combo
            strSQL = "select cast(comlocmstr.LocationID as varchar(100)) as LocationID, " & _
            "comlocmstr.name as LocationName, YearPK as YearID "
            ' Only locations whose location type code is 'M' are listed.
            strSQL += " from comlocmstr inner join locationtype on comlocmstr.LocType=LocationType.LocationTypeID and LocationType.Code ='M' "
            ' A location also needs a comyearmstr row for the resolved YearID, so a location not
            ' set up for that year is left out of the list.
            strSQL += " inner join comyearmstr on comyearmstr.LocationID=comlocmstr.locationID and comyearmstr.Yearid=@YearID"
            strSQL += " where comlocmstr.companyid = @CompanyID"
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.Add("@YearID", SqlDbType.VarChar).Value = strYearID
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrComPanyID, "")
                adpCommand.SelectCommand = cmdDataCommand
                ' The same command and adapter are reused for every table; each later query sets
                ' its own CommandText before filling.
                adpCommand.Fill(dstSnopPackPlan, "Location")
            End With

            'For month
            strSQL = "select YearPeriodID as MonthID, name as Month from commonthmstr " & _
            "where yearpk = @FinancialYearID "
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.Add("@FinancialYearID", SqlDbType.VarChar).Value = If(gStrFinancialyearID, "")
                adpCommand.SelectCommand = cmdDataCommand
                adpCommand.Fill(dstSnopPackPlan, "Month")
            End With

            'FOr Status
            strSQL = " select code as StatusID, name as Status from code "
            ' StatusID is the code text itself, taken from the codes whose code type is named
            ' 'SNOP Status'.
            strSQL += " where codetypeid = (select codetypeid from codetype where name = 'SNOP Status')"
            ' Parameters is not cleared here, so @FinancialYearID from the month query stays
            ' attached and is sent; this text does not reference it, and any parameter added for
            ' this query would need a Clear first.
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                adpCommand.SelectCommand = cmdDataCommand
                adpCommand.Fill(dstSnopPackPlan, "Status")
            End With

            ' The DataSet is captured as the return value here, so setting dstSnopPackPlan to
            ' Nothing in Finally does not change what the caller receives.
            Return dstSnopPackPlan
        Catch Ex As Exception
            dstSnopPackPlan = Nothing
            ' The exception is held rather than thrown so that Finally can close the connection
            ' first and then raise it wrapped.
            objError = Ex
        Finally
            If cnnCon.State = ConnectionState.Open Then cnnCon.Close()
            cnnCon = Nothing
            objDAS = Nothing
            cmdDataCommand = Nothing
            dstSnopPackPlan = Nothing
            adpCommand = Nothing
            If Not objError Is Nothing Then
                ' The wrapped message joins the original text, the class name from TypeName(Me)
                ' and TargetSite.Name, which names the method that threw and may be a library
                ' method rather than this one.
                Throw New ApplicationException(objError.Message & vbNewLine & _
                TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a proposed pack plan for one location and month. It finds the newest 'drp' document
    ''' number for the month, passes it to spSnopPackPlan, then reads tempSnopPackPlan into the
    ''' PackPlan_New and Product tables; PackPlan holds whatever the procedure itself returns.
    ''' </summary>
    Function gridLoad(ByVal strLocationID As String, ByVal strMonthID As String, _
    ByVal gStrComPanyID As String) As DataSet
        Dim strSQL As String = ""
        Dim dstgridLoad As New DataSet
        Dim objError As Exception = Nothing
        Dim objDAS As New DataBaseAccessSystem
        Dim cnnCon As SqlConnection = objDAS.dbConnection
        Dim cmdDataCommand As New SqlCommand
        Dim adpCommand As New SqlDataAdapter
        Dim strCN As String = ""
        Try
            'To get the pack Plan

            strSQL = " SELECT TOP (1) [Document].DocumentNumber"
            strSQL += " FROM [Document] INNER JOIN SnopVersion ON [Document].DocumentID = SnopVersion.DocumentID"
            ' TOP (1) with the descending order keeps the highest drp number for the month; for
            ' example, numbers 7 and 12 give 12.
            strSQL += " WHERE ([Document].DocumentType = 'drp') AND (SnopVersion.YearPeriodID = @MonthID)"
            strSQL += " ORDER BY [Document].DocumentNumber DESC"
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = If(strMonthID, "")
            End With

            ' With no drp document for the month, ExecuteScalar returns Nothing, and assigning
            ' Nothing to an Integer gives 0, so the procedure then receives 0.
            Dim intDocumentNumber As Integer = cmdDataCommand.ExecuteScalar

            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spSnopPackPlan"
                .Parameters.Clear()
                .Parameters.Add("@GivenLocationID", SqlDbType.VarChar).Value = strLocationID
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrComPanyID
                .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = strMonthID
                ' The integer is sent as VarChar, so the procedure receives its text form, for
                ' example "12".
                .Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = intDocumentNumber
                adpCommand.SelectCommand = cmdDataCommand
                ' Both queries below read tempSnopPackPlan after this call on the same connection;
                ' moving them above it would read the table as it stood before the procedure ran.
                adpCommand.Fill(dstgridLoad, "PackPlan")
            End With

            'Dispaly pack plan
            strSQL = " Select '' as SnopVerID, cast(ProductID as varchar(100)) as ProductID, ProductName, CN, cast (DocumentID as varchar(100)) as AgainstPlanDocumentID,"
            strSQL += " MonthID, Month, OpBal, Reqt, ClosingBal, ToBeProduced"
            ' The inner join drops temp rows whose monthID has no commonthmstr entry and supplies
            ' the month name and the FROMDATE used for ordering.
            strSQL += " from tempSnopPackPlan inner join commonthmstr on tempSnopPackPlan.monthID=commonthmstr.YearPEriodID"
            strSQL += " Order by comMonthMstr.FROMDATE"
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                ' Parameters is not cleared before this text query, so the four procedure
                ' parameters remain attached and are sent unused; the same holds for the Product
                ' query.
                adpCommand.SelectCommand = cmdDataCommand
                adpCommand.Fill(dstgridLoad, "PackPlan_New")
            End With

            ' Product lists each ProductID once, however many months it has in the temp table.
            strSQL = " select distinct ProductID"
            strSQL += " from tempSnopPackPlan"
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                adpCommand.SelectCommand = cmdDataCommand
                adpCommand.Fill(dstgridLoad, "Product")
            End With


            Return dstgridLoad
        Catch Ex As Exception
            dstgridLoad = Nothing
            objError = Ex
        Finally
            If cnnCon.State = ConnectionState.Open Then cnnCon.Close()
            cnnCon = Nothing
            objDAS = Nothing
            cmdDataCommand = Nothing
            dstgridLoad = Nothing
            adpCommand = Nothing
            If Not objError Is Nothing Then
                Throw New ApplicationException(objError.Message & vbNewLine & _
                TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves one pack plan from dstData in a single transaction. It writes the Document row from
    ''' row 0 of the Document table, then the SnopVersion row from row 0 of snopVersion, then one
    ''' ProductionPlan row per PackPlan row, and returns a message containing the document number.
    ''' </summary>
    Function CmdSave_Click(ByVal dstData As DataSet, ByVal strDocument As String) As String

        Dim strSQL As String = ""
        Dim objError As Exception = Nothing
        Dim intSrNo As Integer
        Dim objDAS As New DataBaseAccessSystem
        Dim cnnCon As SqlConnection = objDAS.dbConnection
        ' BeginTransaction runs before the Try. Every command below must carry trnCon, because
        ' SqlClient refuses to run a command without the transaction on a connection that has a
        ' pending local transaction.
        Dim trnCon As SqlTransaction = cnnCon.BeginTransaction
        Dim cmdCon As New SqlCommand
        Dim objMisc As New dsMiscelleanous
        Dim intCount As Integer = 0
        ' Holds the number reported in the final message: it comes from Get_Doc_ID for a new
        ' document or from the row for an existing one.
        Dim dblDocumentNumber As Double
        Dim strDocumentID As String
        Dim strSnopVerID As String = ""
        Dim strPackPlanID As String = ""
        Try
            With cmdCon
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = trnCon
            End With
            Dim rowDoc As DataRow
            rowDoc = dstData.Tables("Document").Rows(0)
            ' A blank DocumentID marks a plan never saved, and a Version above 0 also forces a new
            ' Document, so each revision gets its own document and number. For example, a set
            ' DocumentID with Version 0 updates, while the same row with Version 1 inserts under a
            ' new id. Or evaluates both sides, so snopVersion must have a row even when DocumentID
            ' is blank.
            If rowDoc("DocumentID") = "" Or dstData.Tables("snopVersion").Rows(0).Item("Version") > 0 Then
                cmdCon.Parameters.Clear()
                ' The new key is a SQL Server GUID read back as text inside the transaction, so it
                ' can be used in this insert and then passed on to SnopVersion.
                cmdCon.CommandText = "Select newid()"
                strDocumentID = cmdCon.ExecuteScalar.ToString
                ' Get_Doc_ID is given the connection and the transaction, so its work belongs to
                ' this save and is undone by the rollback below; its last three arguments are
                ' passed as empty strings.
                dblDocumentNumber = objMisc.Get_Doc_ID(cnnCon, trnCon, _
                dstData.Tables("Document").Rows(0).Item("CompanyID"), _
                dstData.Tables("Document").Rows(0).Item("LocationID"), _
                dstData.Tables("Document").Rows(0).Item("DocumentType"), _
                dstData.Tables("Document").Rows(0).Item("YearID"), _
                dstData.Tables("Document").Rows(0).Item("DocumentDate"), _
                "", "", "")
                ' CInt rounds to a whole number using banker's rounding on .5; for example, 15.0
                ' stays 15.
                dblDocumentNumber = CInt(dblDocumentNumber)
                strSQL = "insert into document (DocumentID, CompanyID, LocationID, LOBID, YearID, "
                strSQL += " DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber, CurrencyID,"
                strSQL += " ExchangeRate, Remarks, ImportStatus, SysDate, Status)"
                strSQL += " values (@DocumentID, @CompanyID, @LocationID, @LOBID, @YearID, "
                ' The same generated number fills both DocumentNumber and UserDocumentNumber.
                strSQL += " @DocumentType, @DocumentDate, @DocumentNumber, @DocumentNumber,"
                strSQL += " @CurrencyID,@ExchangeRate,"
                ' New documents start with ImportStatus 'Pending' and the server's current time as
                ' SysDate.
                strSQL += " @Remarks, 'Pending', getdate(), @Status)"
                With cmdCon
                    .Parameters.Clear()
                    .CommandText = strSQL
                    .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = rowDoc.Item("CompanyID").ToString
                    .Parameters.Add("@LocationID", SqlDbType.VarChar).Value = rowDoc.Item("LocationID").ToString
                    .Parameters.Add("@LOBID", SqlDbType.VarChar).Value = rowDoc.Item("LOBID").ToString
                    .Parameters.Add("@YearID", SqlDbType.VarChar).Value = rowDoc.Item("YearID").ToString
                    .Parameters.Add("@DocumentType", SqlDbType.VarChar).Value = rowDoc.Item("DocumentType")
                    ' The date is sent as MM/dd/yyyy text, and SQL Server converts it according to
                    ' its date format setting.
                    .Parameters.Add("@DocumentDate", SqlDbType.VarChar).Value = CDate(rowDoc.Item("DocumentDate")).ToString("MM/dd/yyyy")
                    .Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = dblDocumentNumber
                    .Parameters.Add("@Remarks", SqlDbType.VarChar).Value = rowDoc.Item("Remarks")
                    .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocumentID
                    .Parameters.Add("@CurrencyID", SqlDbType.VarChar).Value = rowDoc.Item("CurrencyID").ToString()
                    .Parameters.Add("@ExchangeRate", SqlDbType.VarChar).Value = rowDoc.Item("ExchangeRate").ToString()
                    .Parameters.Add("@Status", SqlDbType.VarChar).Value = rowDoc.Item("Status").ToString()
                    .ExecuteNonQuery()
                End With
            Else
                ' For an existing document, the id and number are taken from the row instead of
                ' being generated.
                strDocumentID = rowDoc.Item("DocumentID").ToString()
                dblDocumentNumber = rowDoc.Item("DocumentNumber")
                strSQL = "update document set documentdate = @DocumentDate, DocumentNumber = @DocumentNumber, "
                strSQL += " UserDocumentNumber= @DocumentNumber,Remarks = @Remarks, "
                ' Saving again resets ImportStatus to 'Pending' and refreshes SysDate.
                strSQL += " ImportStatus = 'Pending', SysDate = getdate(), Status = @Status where DocumentID = @DocumentID"
                With cmdCon
                    .Parameters.Clear()
                    .CommandText = strSQL
                    .Parameters.Add("@DocumentDate", SqlDbType.VarChar).Value = CDate(rowDoc.Item("DocumentDate")).ToString("MM/dd/yyyy")
                    .Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = rowDoc.Item("DocumentNumber")
                    .Parameters.Add("@Remarks", SqlDbType.VarChar).Value = rowDoc.Item("Remarks")
                    .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocumentID
                    ' The update text sets neither CurrencyID nor ExchangeRate, so these
                    ' parameters go unused and the stored values remain as they are.
                    .Parameters.Add("@CurrencyID", SqlDbType.VarChar).Value = rowDoc.Item("CurrencyID").ToString()
                    .Parameters.Add("@ExchangeRate", SqlDbType.VarChar).Value = rowDoc.Item("ExchangeRate").ToString()
                    .Parameters.Add("@Status", SqlDbType.VarChar).Value = rowDoc.Item("Status").ToString()
                    .ExecuteNonQuery()
                End With
            End If
            rowDoc = Nothing

            Dim rowSnopVersion As DataRow
            rowSnopVersion = dstData.Tables("snopVersion").Rows(0)
            ' Applies the same rule as the document, but tested on this row's own SnopVerID: a
            ' blank id or a Version above 0 inserts a fresh version tied to strDocumentID.
            If rowSnopVersion("SnopVerID") = "" Or rowSnopVersion.Item("Version") > 0 Then
                cmdCon.Parameters.Clear()
                cmdCon.CommandText = "Select newid()"
                strSnopVerID = cmdCon.ExecuteScalar.ToString
                strSQL = "INSERT INTO SnopVersion(SnopVerID, DocumentID, Version, YearPeriodID)"
                strSQL += " VALUES (@SnopVerID, @DocumentID, @Version, @YearPeriodID) "
                With cmdCon
                    .Parameters.Clear()
                    .CommandText = strSQL
                    .Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVerID
                    .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocumentID
                    .Parameters.Add("@Version", SqlDbType.VarChar).Value = rowSnopVersion.Item("Version")
                    .Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = rowSnopVersion.Item("YearPeriodID")
                    .ExecuteNonQuery()
                End With
            Else
                strSnopVerID = rowSnopVersion.Item("SnopVerID")
                ' Only Version changes on update; the DocumentID and YearPeriodID parameters added
                ' below are not referenced by this statement.
                strSQL = "update SnopVersion set version = @Version"
                strSQL += " where SnopVerID = @SnopVerID"
                With cmdCon
                    .Parameters.Clear()
                    .CommandText = strSQL
                    .Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVerID
                    .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocumentID
                    .Parameters.Add("@Version", SqlDbType.VarChar).Value = rowSnopVersion.Item("Version")
                    .Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = rowSnopVersion.Item("YearPeriodID")
                    .ExecuteNonQuery()
                End With
            End If
            rowSnopVersion = Nothing
            ' SrNo numbers the inserted plan lines from 1, in table order.
            intSrNo = 1
            '============================================================================================
            Dim rowPackPlan As DataRow
            ' Plan lines use the Document row's test, not the SnopVersion test, to choose between
            ' inserting and updating.
            If dstData.Tables("Document").Rows(0)("DocumentID") = "" Or dstData.Tables("snopVersion").Rows(0).Item("Version") > 0 Then
                For i As Integer = 0 To dstData.Tables("PackPlan").Rows.Count - 1
                    rowPackPlan = dstData.Tables("PackPlan").Rows(i)
                    cmdCon.Parameters.Clear()
                    cmdCon.CommandText = "Select newid()"
                    strPackPlanID = cmdCon.ExecuteScalar.ToString
                    ' Each inserted line gets its own GUID as ProdPlanID.
                    strSQL = " INSERT INTO ProductionPlan (ProdPlanID, SnopVerID, ProductID, MonthID,SrNo, CN, OpStk, "
                    strSQL += " ReqQty, CloStk, PlanQty, AgainstWhichPlan) values "
                    strSQL += " (@ProdPlanID, @SnopVerID, @ProductID, @MonthID,@SrNo, @CN, @OpStk, "
                    strSQL += " @ReqQty, @CloStk, @PlanQty, @AgainstWhichPlan)"
                    With cmdCon
                        .Parameters.Clear()
                        .CommandText = strSQL
                        .Parameters.Add("@ProdPlanID", SqlDbType.VarChar).Value = strPackPlanID
                        .Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVerID
                        .Parameters.Add("@ProductID", SqlDbType.VarChar).Value = rowPackPlan.Item("ProductID").ToString
                        ' A line without a month falls back to the YearPeriodID of the version.
                        If IsDBNull(rowPackPlan.Item("MonthID")) = True Then
                            .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = dstData.Tables("snopVersion").Rows(0).Item("YearPeriodID")
                        Else
                            .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = rowPackPlan.Item("MonthID").ToString
                        End If
                        ' For example, three PackPlan rows are stored with SrNo 1, 2 and 3.
                        .Parameters.Add("@SrNo", SqlDbType.VarChar).Value = intSrNo
                        .Parameters.Add("@CN", SqlDbType.VarChar).Value = rowPackPlan.Item("CN")
                        .Parameters.Add("@OpStk", SqlDbType.VarChar).Value = rowPackPlan.Item("OpBal")
                        .Parameters.Add("@ReqQty", SqlDbType.VarChar).Value = rowPackPlan.Item("Reqt")
                        .Parameters.Add("@CloStk", SqlDbType.VarChar).Value = rowPackPlan.Item("ClosingBal")
                        .Parameters.Add("@PlanQty", SqlDbType.VarChar).Value = rowPackPlan.Item("ToBeProduced")
                        .Parameters.Add("@AgainstWhichPlan", SqlDbType.VarChar).Value = rowPackPlan.Item("AgainstPlanDocumentID")
                        .ExecuteNonQuery()
                    End With
                    rowPackPlan = Nothing
                    intSrNo = intSrNo + 1
                Next
            Else
                ' Existing lines are matched on SnopVerID, ProductID, MonthID and
                ' AgainstWhichPlan, and SrNo is not touched. A row that matches no stored line
                ' changes nothing, because the affected row count is not checked.
                For i As Integer = 0 To dstData.Tables("PackPlan").Rows.Count - 1
                    rowPackPlan = dstData.Tables("PackPlan").Rows(i)
                    strSQL = " update productionplan set CN = @CN, OpStk = @OpStk, ReqQty = @ReqQty, CloStk = @CloStk, "
                    strSQL += " PlanQty = @PlanQty where SnopVerID = @SnopVerID and ProductID = @ProductID "
                    strSQL += " and MonthID = @MonthID and AgainstWhichPlan = @AgainstWhichPlan "
                    With cmdCon
                        .Parameters.Clear()
                        .CommandText = strSQL
                        .Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVerID
                        .Parameters.Add("@ProductID", SqlDbType.VarChar).Value = rowPackPlan.Item("ProductID").ToString
                        .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = rowPackPlan.Item("MonthID").ToString
                        .Parameters.Add("@CN", SqlDbType.VarChar).Value = rowPackPlan.Item("CN")
                        .Parameters.Add("@OpStk", SqlDbType.VarChar).Value = rowPackPlan.Item("OpBal")
                        .Parameters.Add("@ReqQty", SqlDbType.VarChar).Value = rowPackPlan.Item("Reqt")
                        .Parameters.Add("@CloStk", SqlDbType.VarChar).Value = rowPackPlan.Item("ClosingBal")
                        .Parameters.Add("@PlanQty", SqlDbType.VarChar).Value = rowPackPlan.Item("ToBeProduced")
                        .Parameters.Add("@AgainstWhichPlan", SqlDbType.VarChar).Value = rowPackPlan.Item("AgainstPlanDocumentID")
                        .ExecuteNonQuery()
                    End With
                    rowPackPlan = Nothing
                Next
            End If

            '=================================================================================================


            '======================================================================================================================================
            trnCon.Commit()
            ' The transaction is cleared after Commit so that the Catch does not try to roll back
            ' a transaction that is already committed.
            trnCon = Nothing
            ' For example, number 15 gives "Document Number 15 Saved successfully".
            Return "Document Number " & dblDocumentNumber & " Saved successfully"

        Catch Ex As Exception
            If Not trnCon Is Nothing Then
                ' Rollback undoes every insert and update above, including any work Get_Doc_ID did
                ' on this transaction.
                trnCon.Rollback()
            End If
            ' Finally raises the wrapped exception afterwards, so the caller receives that
            ' exception and not this message.
            CmdSave_Click = Ex.Message
            objError = Ex
        Finally
            If cnnCon.State = ConnectionState.Open Then cnnCon.Close()
            cnnCon = Nothing
            trnCon = Nothing
            objDAS = Nothing
            cmdCon = Nothing
            If Not objError Is Nothing Then
                Throw New ApplicationException(objError.Message & vbNewLine & _
                TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists saved PACK documents of the company with their version, month and location. Each
    ''' non-empty argument adds both a filter clause and its parameter, so a new filter needs both
    ''' halves under the same test.
    ''' </summary>
    Public Function cmdFind_Click(ByVal strVersion As String, ByVal strYearPeriodID As String, ByVal strDocumentNumber _
    As String, ByVal strLocationID As String, ByVal gStrComPanyID As String) As DataSet
        Dim strSQL As String = ""
        Dim dscmdFind_Click As New DataSet
        Dim objError As Exception = Nothing
        Dim objDAS As New DataBaseAccessSystem
        Dim cnnCon As SqlConnection = objDAS.dbConnection
        Dim cmdDataCommand As New SqlCommand
        Dim sdaAdapter As New SqlDataAdapter
        Try
            ' The inner joins drop documents that lack a SnopVersion, location or month row, and a
            ' document with several SnopVersion rows appears once per version.
            strSQL = " SELECT     [Document].DocumentID, [Document].DocumentNumber, [Document].DocumentDate, "
            strSQL += " SnopVersion.SnopVerID, SnopVersion.Version, SnopVersion.YearPeriodID, comMonthMstr.NAME AS Month, " & _
                      " [Document].LocationID, comLocMstr.LocName AS LocationName, [Document].Status " & _
                      "FROM [Document] INNER JOIN " & _
                      " SnopVersion ON [Document].DocumentID = SnopVersion.DocumentID INNER JOIN " & _
                      " comLocMstr ON [Document].LocationID = comLocMstr.LocationID INNER JOIN " & _
                      " comMonthMstr ON SnopVersion.YearPeriodID = comMonthMstr.YearPeriodID " & _
                      "WHERE ([Document].CompanyID = @CompanyID) AND ([Document].DocumentType = 'PACK') "
            ' In VB a Nothing string compares equal to "", so passing Nothing also means no
            ' filter.
            If strVersion <> "" Then
                strSQL += " AND (SnopVersion.Version = @Version)"
            End If
            If strYearPeriodID <> "" Then
                strSQL += " AND  (SnopVersion.YearPeriodID = @YearPeriodID)"
            End If
            If strLocationID <> "" Then
                strSQL += " AND  (Document.LocationID = @LocationID)"
            End If
            If strDocumentNumber <> "" Then
                strSQL += " AND ([Document].DocumentNumber = @DocumentNumber)"
            End If
            strSQL += " order by documentnumber "
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(gStrComPanyID, "")
                If strVersion <> "" Then
                    .Parameters.Add("@Version", SqlDbType.VarChar).Value = strVersion
                End If
                If strYearPeriodID <> "" Then
                    .Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = strYearPeriodID
                End If
                If strLocationID <> "" Then
                    .Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocationID
                End If
                If strDocumentNumber <> "" Then
                    .Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = strDocumentNumber
                End If
                sdaAdapter.SelectCommand = cmdDataCommand
                sdaAdapter.Fill(dscmdFind_Click, "List")
            End With
            Return dscmdFind_Click
        Catch ex As Exception
            cmdFind_Click = Nothing
            objError = ex
        Finally
            If cnnCon.State = ConnectionState.Open Then cnnCon.Close()
            cnnCon = Nothing
            objDAS = Nothing
            cmdDataCommand = Nothing
            dscmdFind_Click = Nothing
            sdaAdapter = Nothing
            If Not objError Is Nothing Then
                Throw New ApplicationException(objError.Message & vbNewLine & _
                TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts PACK documents that have a SnopVersion row for the given month and location. The
    ''' result is 0 when there are none, and since a revision saved with Version above 0 gets its
    ''' own document, two saved versions can give 2.
    ''' </summary>
    Function IsPackPlanExist(ByVal StrLocationID As String, ByVal StrMonthID As String) As Integer
        Dim strSQL As String = ""
        Dim dsPackPlanExist As New DataSet
        Dim objError As Exception = Nothing
        Dim objDAS As New DataBaseAccessSystem
        Dim cnnCon As SqlConnection = objDAS.dbConnection
        Dim cmdDataCommand As New SqlCommand
        Dim adpCommand As New SqlDataAdapter
        Try
            strSQL = " SELECT Count(*) FROM [Document] INNER JOIN SnopVersion ON [Document].DocumentID = SnopVersion.DocumentID"
            strSQL += " WHERE ([Document].DocumentType = 'PACK') AND (SnopVersion.YearPeriodID = @MonthID)"
            strSQL += " AND [Document].LocationID=@LocationID"
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Parameters.Clear()
                .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = If(StrMonthID, "")
                .Parameters.Add("@LocationID", SqlDbType.VarChar).Value = If(StrLocationID, "")
            End With
            ' Count(*) always returns exactly one row, so ExecuteScalar has a value to convert to
            ' the Integer result.
            Return cmdDataCommand.ExecuteScalar
        Catch Ex As Exception
            IsPackPlanExist = 0
            objError = Ex
        Finally
            If cnnCon.State = ConnectionState.Open Then cnnCon.Close()
            cnnCon = Nothing
            objDAS = Nothing
            cmdDataCommand = Nothing
            dsPackPlanExist = Nothing
            adpCommand = Nothing
            If Not objError Is Nothing Then
                Throw New ApplicationException(objError.Message & vbNewLine & _
                TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reloads a saved plan: it looks up the document's SnopVerID, then fills PackPlan from
    ''' spsnopGetPackPlan for that version.
    ''' </summary>
    Function dgList_CellDoubleClick(ByVal strDocumentID As String) As DataSet
        Dim strSQL As String = ""
        Dim dstDisplay As New DataSet
        Dim objError As Exception = Nothing
        Dim objDAS As New DataBaseAccessSystem
        Dim cnnCon As SqlConnection = objDAS.dbConnection
        Dim cmdDataCommand As New SqlCommand
        Dim adpCommand As New SqlDataAdapter
        Dim strResult As String = ""
        Dim strSnopVerID As String = ""
        Try
            ' CommandType is not set, so the default Text applies.
            strSQL = "select SnopVerId from snopversion where documentid = @DocumentID"
            With cmdDataCommand
                .CommandText = strSQL
                .Connection = cnnCon
                .Parameters.Clear()
                .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = If(strDocumentID, "")
                ' If the document has several SnopVersion rows, only the first one returned is
                ' used; with none, ExecuteScalar returns Nothing and ToString throws.
                strSnopVerID = .ExecuteScalar.ToString
            End With

            ' The same command is switched to a stored procedure, and clearing Parameters leaves
            ' @SnopVerID as the only parameter sent.
            With cmdDataCommand
                .Connection = cnnCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spsnopGetPackPlan"
                .Parameters.Clear()
                .Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVerID
            End With
            adpCommand.SelectCommand = cmdDataCommand
            adpCommand.Fill(dstDisplay, "PackPlan")
            Return dstDisplay
        Catch Ex As Exception
            dstDisplay = Nothing
            objError = Ex
        Finally
            If cnnCon.State = ConnectionState.Open Then cnnCon.Close()
            cnnCon = Nothing
            objDAS = Nothing
            cmdDataCommand = Nothing
            dstDisplay = Nothing
            adpCommand = Nothing
            If Not objError Is Nothing Then
                Throw New ApplicationException(objError.Message & vbNewLine & _
                TypeName(Me) & ":" & objError.TargetSite.Name)
            End If
            objError = Nothing
        End Try
    End Function

End Class
