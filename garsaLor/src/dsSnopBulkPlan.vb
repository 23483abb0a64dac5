' Serves a bulk production plan screen. Each function takes a fresh connection from
' DataBaseAccessSystem, runs parameterised SQL or stored procedures, and returns a DataSet, a
' count or a message. Lookup data and computed plan rows are read into named DataSet tables.
' Saving writes a Document header, a SnopVersion row and bulkproduction detail rows in one
' transaction, and a saved plan can be searched for and reloaded by its DocumentID. Every function
' has the same shape: work inside Try, record any exception, close the connection in cleanup after
' End Try, then rethrow it as an ApplicationException carrying the message plus the class and
' method name. Option Strict Off lets the late-bound comparisons on DataRow items and the implicit
' Object-to-Integer conversions compile.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Public Class dsSnopBulkPlan

    ''' <summary>
    ''' Builds the form's lookup tables from the financial year key and the company. The year key is
    ''' first turned into a YearID, which the location query needs, so the order of the first two
    ''' queries matters. All results land in one DataSet as the tables Location, Month and Status.
    ''' </summary>
    Function frmSnopBulkPlan_Load(ByVal gStrComPanyID As String, ByVal gStrFinancialyearID As String) As DataSet
        Dim strsql As String = ""
        Dim dstForm As New DataSet
        Dim exception As Exception = Nothing
        ' Each call creates its own DataBaseAccessSystem and connection, so calls to this class
        ' share no connection or command state.
        Dim dbsql As New DataBaseAccessSystem
        Dim sqlConnection As SqlConnection = dbsql.dbConnection
        Dim objCommand As New SqlCommand
        Dim objDataAdapter As New SqlDataAdapter
        Try
            ' If no month row has this yearpk, ExecuteScalar returns Nothing and .ToString throws
            ' a NullReferenceException; the Catch turns that into the ApplicationException raised
            ' at the end.
            strsql = "Select YearID from commonthmstr where yearpk = @YearPK  "
            Dim strYearID As String
            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Parameters.Clear()
                .Parameters.Add("@YearPK", SqlDbType.VarChar).Value = gStrFinancialyearID
                strYearID = .ExecuteScalar.ToString
            End With

            ' Only locations whose type code is 'M' and which have a comyearmstr row for the
            ' resolved YearID are returned. LocationID is cast to text, and the YearPK column is
            ' exposed under the name YearID, so callers see YearID holding a YearPK value.
            strsql = "select cast(comlocmstr.LocationID as varchar(100)) as LocationID, comlocmstr.name as LocationName, YearPK as YearID "
            strsql += " from comlocmstr inner join locationtype on comlocmstr.LocType=LocationType.LocationTypeID and LocationType.Code ='M' "
            strsql += " inner join comyearmstr on comyearmstr.LocationID=comlocmstr.locationID and comyearmstr.Yearid=@YearID"
            strsql += " where comlocmstr.companyid = @CompanyID"
            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Parameters.Clear()
                .Parameters.Add("@YearID", SqlDbType.VarChar).Value = strYearID
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrComPanyID
                objDataAdapter.SelectCommand = objCommand
                ' Fill creates the Location table here; a later Fill with the same table name
                ' would add rows to it instead of creating a second table.
                objDataAdapter.Fill(dstForm, "Location")
            End With

            ' Months come straight from the year key passed in, not from the YearID found above;
            ' MonthID here is the YearPeriodID that isBulkPlanExist and gridLoad compare with
            ' @MonthID.
            strsql = "select YearPeriodID as MonthID, name as Month from commonthmstr where yearpk = @YearPK "
            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Parameters.Clear()
                .Parameters.Add("@YearPK", SqlDbType.VarChar).Value = gStrFinancialyearID
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(dstForm, "Month")
            End With

            ' No Parameters.Clear is done here, so @YearPK from the month query stays on the
            ' command, but this text does not refer to it. The subquery must yield at most one
            ' codetypeid named 'SNOP Status', or SQL Server raises an error that ends in the
            ' ApplicationException below.
            strsql = " select code as StatusID, name as Status from code "
            strsql += " where codetypeid = (select codetypeid from codetype where name = 'SNOP Status')"
            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(dstForm, "Status")
            End With

            frmSnopBulkPlan_Load = dstForm

        Catch objException As Exception
            ' The stored exception makes the function throw after cleanup, so the caller never
            ' receives this Nothing.
            frmSnopBulkPlan_Load = Nothing
            dstForm = Nothing
            exception = objException
        End Try
        ' Cleanup sits after End Try rather than in a Finally block, and it runs on both paths
        ' because the Catch only records the exception.
        If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
        sqlConnection = Nothing
        dbsql = Nothing
        objCommand = Nothing
        ' Clearing the local does not affect the caller, because the function result already holds
        ' its own reference to the same DataSet.
        dstForm = Nothing
        objDataAdapter = Nothing
        ' Only the message, the class name and the name of the method where the original exception
        ' arose are carried into the new ApplicationException, so callers receive that type rather
        ' than a SqlException.
        If exception IsNot Nothing Then Throw New ApplicationException(exception.Message & vbCrLf & TypeName(Me) & ":" & exception.TargetSite.Name)
        exception = Nothing

    End Function

    ''' <summary>
    ''' Counts documents of type 'BULK' at the given location that have a SnopVersion for the given
    ''' month. A nonzero result means at least one such document exists for that location and month
    ''' pair.
    ''' </summary>
    Function isBulkPlanExist(ByVal strLocationID As String, ByVal strMonthID As String) As Integer
        Dim strsql As String = ""
        Dim dstForm As New DataSet
        Dim exception As Exception = Nothing
        Dim dbsql As New DataBaseAccessSystem
        Dim sqlConnection As SqlConnection = dbsql.dbConnection
        Dim objCommand As New SqlCommand
        Dim objDataAdapter As New SqlDataAdapter
        Try
            strsql = " SELECT Count(*) FROM [Document] INNER JOIN SnopVersion ON [Document].DocumentID = SnopVersion.DocumentID"
            strsql += " WHERE ([Document].DocumentType = 'BULK') AND (SnopVersion.YearPeriodID = @MonthID)"
            strsql += " AND [Document].LocationID=@LocationID"
            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Parameters.Clear()
                .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = strMonthID
                .Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocationID
            End With
            ' The Object from ExecuteScalar is converted to Integer implicitly, which Option
            ' Strict Off allows. COUNT(*) always yields exactly one row, so the scalar is never
            ' Nothing here.
            isBulkPlanExist = objCommand.ExecuteScalar
        Catch objException As Exception
            ' The caller never sees this 0, because the recorded exception is rethrown after
            ' cleanup.
            isBulkPlanExist = 0
            exception = objException
        End Try
        If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
        sqlConnection = Nothing
        dbsql = Nothing
        objCommand = Nothing
        dstForm = Nothing
        objDataAdapter = Nothing
        If exception IsNot Nothing Then Throw New ApplicationException(exception.Message & vbCrLf & TypeName(Me) & ":" & exception.TargetSite.Name)
        exception = Nothing
    End Function

    ''' <summary>
    ''' Computes a bulk plan for one location and month in steps that must run in order. It collects
    ''' the month's 'drp' document numbers, passes them as a list to two stored procedures, then
    ''' reads aggregated rows and products from tempSnopBulkPlan. The returned DataSet holds the
    ''' tables Document, BulkPlan, BulkPlan_New and Product.
    ''' </summary>
    Function gridLoad(ByVal strLocationID As String, ByVal strMonthID As String, ByVal gStrComPanyID As String) As DataSet
        Dim strsql As String = ""
        Dim dstForm As New DataSet
        Dim exception As Exception = Nothing
        Dim dbsql As New DataBaseAccessSystem
        Dim sqlConnection As SqlConnection = dbsql.dbConnection
        Dim objCommand As New SqlCommand
        Dim objDataAdapter As New SqlDataAdapter
        Dim strDocumentNo As String = ""
        Dim strDocNo As String = ""
        Try
            ' The drp lookup filters by month only, not by location or company, so document
            ' numbers from every location for that month go into the list.
            strsql = " SELECT  [Document].DocumentNumber"
            strsql += " FROM [Document] INNER JOIN SnopVersion ON [Document].DocumentID = SnopVersion.DocumentID"
            strsql += " WHERE ([Document].DocumentType = 'drp') AND (SnopVersion.YearPeriodID = @MonthID)"
            strsql += " ORDER BY [Document].DocumentNumber DESC"
            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Parameters.Clear()
                .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = strMonthID
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(dstForm, "Document")
            End With
            Dim i As Int32
            ' Builds a bracketed list of quoted numbers. For rows holding 7 and 5, the loop yields
            ' "('7'", then "('7','5'", and the closing bracket gives "('7','5')". With no rows,
            ' strDocNo stays empty and is sent to both procedures as such.
            If dstForm.Tables("Document").Rows.Count > 0 Then
                For i = 0 To dstForm.Tables("Document").Rows.Count - 1
                    If strDocNo = "" Then
                        strDocNo = "('" & dstForm.Tables("Document").Rows(i).Item(0).ToString & "'"
                    Else
                        strDocNo = strDocNo & ",'" & dstForm.Tables("Document").Rows(i).Item(0).ToString & "'"
                    End If
                Next
                strDocNo += ")"
            End If
            ' Getting Bulk Plan and Lot no
            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.StoredProcedure
                ' spSnopBulkPlan receives the company, the location, the month and the quoted list
                ' as a single VarChar value; whatever it returns becomes the BulkPlan table.
                .CommandText = "spSnopBulkPlan"
                .Parameters.Clear()
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrComPanyID
                .Parameters.Add("@GivenLocationID", SqlDbType.VarChar).Value = strLocationID
                .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = strMonthID
                .Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = strDocNo
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(dstForm, "BulkPlan")
            End With

            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.StoredProcedure
                ' The second procedure takes the same four values. Its result set is filled and
                ' then dropped at once, so later steps keep only the call itself, not its rows.
                .CommandText = "spSnopBulkPlan_new"
                .Parameters.Clear()
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrComPanyID
                .Parameters.Add("@GivenLocationID", SqlDbType.VarChar).Value = strLocationID
                .Parameters.Add("@MonthID", SqlDbType.VarChar).Value = strMonthID
                .Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = strDocNo
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(dstForm, "BulkPlan_not_use")
            End With
            dstForm.Tables.Remove("BulkPlan_not_use")
            ' SnopVerID is an empty placeholder column. Rows are grouped by product, month, CN,
            ' batch size, yield and month start date, and the balances, requirement, production
            ' and batch counts are summed. Two temp rows for one product and month with different
            ' CN therefore stay separate. The inner join supplies FromDate and drops temp rows
            ' whose monthID has no month entry.
            strsql = " select '' as SnopVerID, cast(ProductID as varchar(100)) as ProductID, ProductName, "
            strsql += " MonthID, CN, Sum(OpBal) as OpBal, Sum(Reqt) Reqt, Sum(ClosingBal) ClosingBal, "
            strsql += " Sum(ToBeProduced) ToBeProduced, BatchSize, Sum(NoOfBatches) NoOfBatches, Yield, FromDate"
            strsql += " from tempSnopBulkPlan inner join commonthmstr on tempSnopBulkPlan.monthID=commonthmstr.YearPEriodID"
            strsql += " group by cast(ProductID as varchar(100)),ProductName,MonthID, CN, BatchSize,Yield, fromDate "
            With objCommand
                .Connection = sqlConnection
                ' The four procedure parameters are still on the command, but with
                ' CommandType.Text this query does not use them.
                .CommandType = CommandType.Text
                .CommandText = strsql
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(dstForm, "BulkPlan_New")

            End With

            ' Product lists each ProductID in tempSnopBulkPlan once, without the varchar cast
            ' applied in BulkPlan_New.
            strsql = " select distinct ProductID"
            strsql += " from tempSnopBulkPlan"
            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(dstForm, "Product")

            End With
            gridLoad = dstForm
        Catch objException As Exception
            gridLoad = Nothing
            dstForm = Nothing
            exception = objException
        End Try
        If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
        sqlConnection = Nothing
        dbsql = Nothing
        objCommand = Nothing
        dstForm = Nothing
        objDataAdapter = Nothing
        If exception IsNot Nothing Then Throw New ApplicationException(exception.Message & vbCrLf & TypeName(Me) & ":" & exception.TargetSite.Name)
        exception = Nothing
    End Function

    ''' <summary>
    ''' Saves one plan in a single transaction: a header in Document, a version in SnopVersion, then
    ''' one bulkproduction row for each BulkPlan row. dstData must contain the tables Document,
    ''' snopVersion and BulkPlan, and only row 0 of the first two is read. On success it returns a
    ''' message that includes the document number.
    ''' </summary>
    Function CmdSave_Click(ByVal dstData As DataSet, ByVal strDocument As String) As String
        Dim strsql As String = ""
        Dim exception As Exception = Nothing
        Dim dbsql As New DataBaseAccessSystem
        Dim sqlConnection As SqlConnection = dbsql.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must already return one open.
        ' This line is outside the Try, so a failure here escapes without the ApplicationException
        ' wrapping.
        Dim objSqlTransaction As SqlTransaction = sqlConnection.BeginTransaction
        Dim objCommand As New SqlCommand
        Dim objSysDate As New dsMiscelleanous
        Dim dblDocID As Double
        Dim strDocID As String
        Dim intCnt As Integer = 0
        Dim strSnopVeriD As String = ""
        Dim strBulkPlanID As String = ""
        Try
            ' Every command below runs in this transaction, so all inserts and updates commit or
            ' roll back together.
            With objCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Transaction = objSqlTransaction
            End With
            With dstData.Tables("Document").Rows(0)
                ' A new Document row is written when there is no DocumentID yet or the version is
                ' above zero. For example, DocumentID "" with Version 0 inserts, an existing ID
                ' with Version 2 also inserts a fresh document, and an existing ID with Version 0
                ' updates in place. Or evaluates both sides, so both items are read every time.
                If .Item("DocumentID") = "" Or dstData.Tables("snopVersion").Rows(0).Item("Version") > 0 Then
                    objCommand.Parameters.Clear()
                    objCommand.CommandText = "Select newid()"
                    ' The new DocumentID is a GUID generated by the server's newid() and kept as
                    ' text.
                    strDocID = objCommand.ExecuteScalar.ToString()
                    ' The document number comes from Get_Doc_ID, which receives the same
                    ' connection and transaction together with the header's company, location,
                    ' type, year and date.
                    dblDocID = objSysDate.Get_Doc_ID(sqlConnection, objSqlTransaction, dstData.Tables("Document").Rows(0).Item("CompanyID"), dstData.Tables("Document").Rows(0).Item("LocationID"), dstData.Tables("Document").Rows(0).Item("DocumentType"), dstData.Tables("Document").Rows(0).Item("YearID"), dstData.Tables("Document").Rows(0).Item("DocumentDate"), "", "", "")
                    ' CInt rounds to the nearest whole number, with halves going to the even
                    ' neighbour, so 12.5 becomes 12 and 13.5 becomes 14; the result is stored back
                    ' into the Double.
                    dblDocID = CInt(dblDocID)
                    strsql = "insert into document (DocumentID, CompanyID, LocationID, LOBID, YearID, "
                    strsql += " DocumentType, DocumentDate, DocumentNumber, UserDocumentNumber, CurrencyID,"
                    strsql += " ExchangeRate, Remarks, ImportStatus, SysDate, Status)"
                    strsql += " values (@DocumentID, @CompanyID, @LocationID, @LOBID, @YearID, "
                    ' The generated number fills both DocumentNumber and UserDocumentNumber;
                    ' ImportStatus starts as 'Pending' and SysDate takes the server's current
                    ' time.
                    strsql += " @DocumentType, @DocumentDate, @DocumentNumber, @DocumentNumber,"
                    strsql += " @CurrencyID,@ExchangeRate,"
                    strsql += " @Remarks, 'Pending', getdate(), @Status)"
                    objCommand.Parameters.Clear()
                    objCommand.CommandText = strsql
                    ' ToString turns DBNull into an empty string, so a missing company, location,
                    ' LOB, year, currency, rate or status is stored as ''.
                    objCommand.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = .Item("CompanyID").ToString
                    objCommand.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = .Item("LocationID").ToString
                    objCommand.Parameters.Add("@LOBID", SqlDbType.VarChar).Value = .Item("LOBID").ToString
                    objCommand.Parameters.Add("@YearID", SqlDbType.VarChar).Value = .Item("YearID").ToString
                    objCommand.Parameters.Add("@DocumentType", SqlDbType.VarChar).Value = .Item("DocumentType")
                    ' The date is sent as a typed date value without its time part, so SQL
                    ' Server's date settings do not affect it.
                    objCommand.Parameters.Add("@DocumentDate", SqlDbType.DateTime).Value = CDate(.Item("DocumentDate")).Date
                    ' The Double goes to a VarChar parameter, so its text form is sent; for
                    ' example, 42 is sent as "42".
                    objCommand.Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = dblDocID
                    objCommand.Parameters.Add("@Remarks", SqlDbType.VarChar).Value = .Item("Remarks")
                    objCommand.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocID
                    objCommand.Parameters.Add("@CurrencyID", SqlDbType.VarChar).Value = .Item("CurrencyID").ToString
                    objCommand.Parameters.Add("@ExchangeRate", SqlDbType.VarChar).Value = .Item("ExchangeRate").ToString
                    objCommand.Parameters.Add("@Status", SqlDbType.VarChar).Value = .Item("Status").ToString
                    With objCommand
                        .ExecuteNonQuery()
                    End With
                Else
                    ' The update path keeps the existing ID and takes the stored number, which
                    ' also appears in the success message.
                    strDocID = .Item("DocumentID").ToString
                    dblDocID = .Item("DocumentNumber")

                    strsql = "update document set documentdate = @DocumentDate, DocumentNumber = @DocumentNumber, "
                    strsql += " UserDocumentNumber= @DocumentNumber,Remarks = @Remarks, "
                    strsql += " ImportStatus = 'Pending', SysDate = getdate(), Status = @Status where DocumentID = @DocumentID"
                    objCommand.Parameters.Clear()
                    objCommand.CommandText = strsql
                    objCommand.Parameters.Add("@DocumentDate", SqlDbType.DateTime).Value = CDate(.Item("DocumentDate")).Date
                    objCommand.Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = .Item("DocumentNumber")
                    objCommand.Parameters.Add("@Remarks", SqlDbType.VarChar).Value = .Item("Remarks")
                    objCommand.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocID
                    ' @CurrencyID and @ExchangeRate are sent, but the update text does not name
                    ' them, so the stored currency and rate keep their values.
                    objCommand.Parameters.Add("@CurrencyID", SqlDbType.VarChar).Value = .Item("CurrencyID").ToString
                    objCommand.Parameters.Add("@ExchangeRate", SqlDbType.VarChar).Value = .Item("ExchangeRate").ToString
                    objCommand.Parameters.Add("@Status", SqlDbType.VarChar).Value = .Item("Status").ToString
                    With objCommand
                        .ExecuteNonQuery()
                    End With
                End If
            End With
            With dstData.Tables("snopVersion").Rows(0)
                ' SnopVersion follows the same rule, keyed on its own SnopVerID: a new row with a
                ' new GUID is written when the ID is empty or Version is above zero. A version
                ' above zero therefore produces both a new Document and a new SnopVersion that
                ' points at it.
                If .Item("SnopVerID") = "" Or .Item("Version") > 0 Then
                    objCommand.Parameters.Clear()
                    objCommand.CommandText = "Select newid()"
                    strSnopVeriD = objCommand.ExecuteScalar.ToString
                    strsql = "INSERT INTO SnopVersion(SnopVerID, DocumentID, Version, YearPeriodID)"
                    strsql += " VALUES (@SnopVerID, @DocumentID, @Version, @YearPeriodID) "
                    objCommand.Parameters.Clear()
                    objCommand.CommandText = strsql
                    objCommand.Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVeriD
                    objCommand.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocID
                    objCommand.Parameters.Add("@Version", SqlDbType.VarChar).Value = .Item("Version")
                    objCommand.Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = .Item("YearPeriodID")
                    With objCommand
                        .ExecuteNonQuery()
                    End With
                Else
                    ' The update path changes only Version. @DocumentID and @YearPeriodID are sent
                    ' but unused by the statement, so the row keeps its document and month.
                    strSnopVeriD = .Item("SnopVerID")
                    strsql = "update SnopVersion set version = @Version"
                    strsql += " where SnopVerID = @SnopVerID"
                    objCommand.Parameters.Clear()
                    objCommand.CommandText = strsql
                    objCommand.Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVeriD
                    objCommand.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocID
                    objCommand.Parameters.Add("@Version", SqlDbType.VarChar).Value = .Item("Version")
                    objCommand.Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = .Item("YearPeriodID")
                    With objCommand
                        .ExecuteNonQuery()
                    End With
                End If
            End With

            ' The same test as for the header decides the detail path: a new document inserts
            ' every BulkPlan row, and otherwise existing rows are updated in place.
            If dstData.Tables("Document").Rows(0).Item("DocumentID") = "" Or dstData.Tables("snopVersion").Rows(0).Item("Version") > 0 Then
                Dim i As Integer
                For i = 0 To dstData.Tables("BulkPlan").Rows.Count - 1
                    With dstData.Tables("BulkPlan").Rows(i)
                        objCommand.Parameters.Clear()
                        objCommand.CommandText = "Select newid()"
                        ' Each detail row makes its own round trip to the server for a new GUID
                        ' ProdPlanID before it is inserted.
                        strBulkPlanID = objCommand.ExecuteScalar.ToString()
                        strsql = " INSERT INTO bulkproduction (ProdPlanID, SnopVerID, ProductID, MonthID, CN, OpStk, "
                        strsql += " ReqQty, CloStk, PlanQty,BatchSize, AgainstWhichPlan, NoOfBatches, Yield) values "
                        strsql += " (@ProdPlanID, @SnopVerID, @ProductID, @MonthID, @CN, @OpStk,  "
                        strsql += " @ReqQty, @CloStk, @PlanQty, @BatchSize, @AgainstWhichPlan, @NoOfBatches, @Yield)"
                        objCommand.Parameters.Clear()
                        objCommand.CommandText = strsql
                        objCommand.Parameters.Add("@ProdPlanID", SqlDbType.VarChar).Value = strBulkPlanID
                        objCommand.Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVeriD
                        objCommand.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID").ToString
                        ' A row without a MonthID is inserted under the version's YearPeriodID.
                        If IsDBNull(.Item("MonthID")) Then
                            objCommand.Parameters.Add("@MonthID", SqlDbType.VarChar).Value = dstData.Tables("snopVersion").Rows(0).Item("YearPeriodID")
                        Else
                            objCommand.Parameters.Add("@MonthID", SqlDbType.VarChar).Value = .Item("MonthID").ToString
                        End If
                        ' A DBNull item passed as a parameter value is sent as SQL NULL, so empty
                        ' quantity cells are stored as NULL rather than zero.
                        objCommand.Parameters.Add("@CN", SqlDbType.Float).Value = .Item("CN")
                        objCommand.Parameters.Add("@OpStk", SqlDbType.Float).Value = .Item("OpBal")
                        objCommand.Parameters.Add("@ReqQty", SqlDbType.Float).Value = .Item("Reqt")
                        objCommand.Parameters.Add("@CloStk", SqlDbType.Float).Value = .Item("ClosingBal")
                        objCommand.Parameters.Add("@PlanQty", SqlDbType.Float).Value = .Item("ToBeProduced")
                        objCommand.Parameters.Add("@BatchSize", SqlDbType.Float).Value = .Item("BatchSize")
                        ' BulkPlan must have an AgainstPlanDocumentID column. The BulkPlan_New
                        ' query in dgList_CellDoubleClick selects it; the one in gridLoad does
                        ' not.
                        objCommand.Parameters.Add("@AgainstWhichPlan", SqlDbType.VarChar).Value = .Item("AgainstPlanDocumentID")
                        objCommand.Parameters.Add("@NoOfBatches", SqlDbType.Float).Value = .Item("NoOfBatches")
                        objCommand.Parameters.Add("@Yield", SqlDbType.Float).Value = .Item("Yield")
                        With objCommand
                            .ExecuteNonQuery()
                        End With
                    End With
                Next
            Else
                Dim j As Integer
                For j = 0 To dstData.Tables("BulkPlan").Rows.Count - 1
                    With dstData.Tables("BulkPlan").Rows(j)
                        ' Rows are matched by version, product, month and source plan. A BulkPlan
                        ' row with no matching record updates nothing and is not inserted, so this
                        ' path cannot add products.
                        strsql = " update bulkproduction set CN = @CN, OpStk = @OpStk, ReqQty = @ReqQty, CloStk = @CloStk, "
                        strsql += " PlanQty = @PlanQty, BatchSize = @BatchSize, NoOfBatches = @NoOfBatches, Yield = @Yield where SnopVerID = @SnopVerID and ProductID = @ProductID "
                        strsql += " and MonthID = @MonthID and AgainstWhichPlan = @AgainstWhichPlan"
                        objCommand.Parameters.Clear()
                        objCommand.CommandText = strsql
                        objCommand.Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strSnopVeriD
                        objCommand.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = .Item("ProductID").ToString
                        ' Here a missing MonthID becomes an empty string rather than the header
                        ' month, so such a row matches only a record whose MonthID is ''.
                        objCommand.Parameters.Add("@MonthID", SqlDbType.VarChar).Value = .Item("MonthID").ToString
                        objCommand.Parameters.Add("@CN", SqlDbType.Float).Value = .Item("CN")
                        objCommand.Parameters.Add("@OpStk", SqlDbType.Float).Value = .Item("OpBal")
                        objCommand.Parameters.Add("@ReqQty", SqlDbType.Float).Value = .Item("Reqt")
                        objCommand.Parameters.Add("@CloStk", SqlDbType.Float).Value = .Item("ClosingBal")
                        objCommand.Parameters.Add("@PlanQty", SqlDbType.Float).Value = .Item("ToBeProduced")
                        objCommand.Parameters.Add("@BatchSize", SqlDbType.Float).Value = .Item("BatchSize")
                        objCommand.Parameters.Add("@AgainstWhichPlan", SqlDbType.VarChar).Value = .Item("AgainstPlanDocumentID")
                        objCommand.Parameters.Add("@NoOfBatches", SqlDbType.Float).Value = .Item("NoOfBatches")
                        objCommand.Parameters.Add("@Yield", SqlDbType.Float).Value = .Item("Yield")
                        With objCommand
                            .ExecuteNonQuery()
                        End With
                    End With
                Next
            End If

            ' Commit makes all the writes permanent together. Clearing the reference right after
            ' keeps the Catch from calling Rollback on a transaction that has already committed.
            objSqlTransaction.Commit()
            objSqlTransaction = Nothing
            ' With a document number of 42, the result reads "Document Number 42 Saved
            ' successfully".
            CmdSave_Click = "Document Number " & dblDocID & " Saved successfully"
        Catch objException As Exception
            ' Rollback undoes the header, version and detail writes made so far in this call.
            If objSqlTransaction IsNot Nothing Then objSqlTransaction.Rollback()
            ' The message is set here, but the exception is rethrown after cleanup, so callers
            ' receive the ApplicationException rather than this string.
            CmdSave_Click = objException.Message
            exception = objException
        End Try

        If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
        sqlConnection = Nothing
        objSqlTransaction = Nothing
        dbsql = Nothing
        objCommand = Nothing

        If Not (exception Is Nothing) Then Throw New ApplicationException(exception.Message & vbCrLf & TypeName(Me) & ":" & exception.TargetSite.Name)
        exception = Nothing

    End Function

    ''' <summary>
    ''' Searches saved 'Bulk' plans for a company; any filter argument that is an empty string is
    ''' left out of the WHERE clause. For example, an empty strVersion with a location set gives
    ''' only the company, type and location conditions. Rows go into a List table, sorted by
    ''' document number.
    ''' </summary>
    Function cmdFind_Click(ByVal strVersion As String, ByVal strYearPeriodID As String, ByVal strDocumentNumber As String, ByVal strLocationID As String, ByVal gStrComPanyID As String) As DataSet
        Dim strsql As String = ""
        Dim exception As Exception = Nothing
        Dim dstBulkPlan As New DataSet
        Dim dbsql As New DataBaseAccessSystem
        Dim sqlConnection As SqlConnection = dbsql.dbConnection
        Dim sqlCommand As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter
        Try
            ' Each parameter is added together with its clause, before the text is placed on the
            ' command, so every placeholder in the final text has a matching parameter.
            sqlCommand.Parameters.Clear()
            ' The inner joins bring in the month and location names, and they leave out documents
            ' that lack a SnopVersion, location or month entry.
            strsql = " SELECT     [Document].DocumentID, [Document].DocumentNumber, [Document].DocumentDate, " & _
                    " SnopVersion.SnopVerID, SnopVersion.Version, SnopVersion.YearPeriodID, comMonthMstr.NAME AS Month, " & _
                    " [Document].LocationID, comLocMstr.LocName AS LocationName, [Document].Status FROM [Document] INNER JOIN " & _
                    " SnopVersion ON [Document].DocumentID = SnopVersion.DocumentID INNER JOIN " & _
                    " comLocMstr ON [Document].LocationID = comLocMstr.LocationID INNER JOIN " & _
                    " comMonthMstr ON SnopVersion.YearPeriodID = comMonthMstr.YearPeriodID" & _
                    " WHERE ([Document].CompanyID = @CompanyID) AND ([Document].DocumentType = 'Bulk') "
            sqlCommand.Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = gStrComPanyID
            If strVersion <> "" Then
                strsql += " AND (SnopVersion.Version = @Version)"
                sqlCommand.Parameters.Add("@Version", SqlDbType.VarChar).Value = strVersion
            End If
            If strYearPeriodID <> "" Then
                strsql += " AND  (SnopVersion.YearPeriodID = @YearPeriodID)"
                sqlCommand.Parameters.Add("@YearPeriodID", SqlDbType.VarChar).Value = strYearPeriodID
            End If
            If strLocationID <> "" Then
                strsql += " AND  (Document.LocationID = @LocationID)"
                sqlCommand.Parameters.Add("@LocationID", SqlDbType.VarChar).Value = strLocationID
            End If
            If strDocumentNumber <> "" Then
                strsql += " AND ([Document].DocumentNumber = @DocumentNumber)"
                sqlCommand.Parameters.Add("@DocumentNumber", SqlDbType.VarChar).Value = strDocumentNumber
            End If
            strsql += " order by documentnumber "
            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                sqlDataAdapter.SelectCommand = sqlCommand
                sqlDataAdapter.Fill(dstBulkPlan, "List")
            End With
            cmdFind_Click = dstBulkPlan
        Catch objException As Exception
            cmdFind_Click = Nothing
            exception = objException
        End Try
        If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
        sqlConnection = Nothing
        dbsql = Nothing
        sqlCommand = Nothing
        dstBulkPlan = Nothing
        sqlDataAdapter = Nothing
        If exception IsNot Nothing Then Throw New ApplicationException(exception.Message & vbCrLf & TypeName(Me) & ":" & exception.TargetSite.Name)
        exception = Nothing
    End Function

    ''' <summary>
    ''' Reloads a saved plan from its DocumentID. It finds the SnopVerID, runs spsnopGetBulkPlan for
    ''' it, then reads the TempBulkProduction rows and their distinct products. The result holds the
    ''' tables BulkPlan, BulkPlan_New and Product.
    ''' </summary>
    Function dgList_CellDoubleClick(ByVal strDocumentID As String) As DataSet
        Dim strsql As String = ""
        Dim exception As Exception = Nothing
        Dim dstBulkPlan As New DataSet
        Dim dbsql As New DataBaseAccessSystem
        Dim sqlConnection As SqlConnection = dbsql.dbConnection
        Dim sqlCommand As New SqlCommand
        Dim sqlDataAdapter As New SqlDataAdapter
        Dim strsnopverid As String = ""
        Dim strBulkPlan As String = ""
        Try
            ' CommandType is not set, so the default Text applies. ExecuteScalar returns the first
            ' SnopVerId the server yields, in no set order, when the document has several
            ' versions. When it has none, ToString on Nothing throws and the call ends in an
            ' ApplicationException.
            strsql = "select SnopVerId from snopversion where documentid = @DocumentID"
            With sqlCommand
                .CommandText = strsql
                .Connection = sqlConnection
                .Parameters.Clear()
                .Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocumentID
                strsnopverid = .ExecuteScalar.ToString
            End With
            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "spsnopGetBulkPlan"
                .Parameters.Clear()
                .Parameters.Add("@SnopVerID", SqlDbType.VarChar).Value = strsnopverid
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(dstBulkPlan, "BulkPlan")

            ' @SnopVerID stays on the command, but these text queries do not use it. Unlike
            ' gridLoad, the rows are not aggregated; they are sorted by the month's FROMDATE, and
            ' the inner join drops rows whose month is unknown.
            strsql = " select '' as SnopVerID, cast(ProductID as varchar(100)) as ProductID, ProductName, "
            strsql += " cast (AgainstPlanDocumentID as varchar(100)) as AgainstPlanDocumentID, MonthID,CN, OpBal,Reqt,ClosingBal,"
            strsql += " ToBeProduced, BatchSize, NoOfBatches, Yield"
            strsql += " from TempBulkProduction inner join commonthmstr on TempBulkProduction.monthID=commonthmstr.YearPEriodID"
            strsql += " Order by comMonthMstr.FROMDATE"
            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                sqlDataAdapter.SelectCommand = sqlCommand
                sqlDataAdapter.Fill(dstBulkPlan, "BulkPlan_New")
            End With

            ' Product lists each ProductID in TempBulkProduction once.
            strsql = " select distinct ProductID"
            strsql += " from TempBulkProduction"
            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strsql
                sqlDataAdapter.SelectCommand = sqlCommand
                sqlDataAdapter.Fill(dstBulkPlan, "Product")
            End With
            dgList_CellDoubleClick = dstBulkPlan
        Catch objException As Exception
            dgList_CellDoubleClick = Nothing
            exception = objException
        End Try
        If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
        sqlConnection = Nothing
        dbsql = Nothing
        sqlCommand = Nothing
        dstBulkPlan = Nothing
        sqlDataAdapter = Nothing
        If exception IsNot Nothing Then Throw New ApplicationException(exception.Message & vbCrLf & TypeName(Me) & ":" & exception.TargetSite.Name)
        exception = Nothing
    End Function

End Class
