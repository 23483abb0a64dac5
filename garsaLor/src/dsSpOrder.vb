' Does the database work behind a sample order entry screen on SQL Server. It loads empty grid
' templates and lookup lists, finds saved orders, loads a chosen order's lines and employee
' splits, and saves new or edited orders. It also cancels orders and works out how far each order
' has been executed. Every method gets its own connection from DataBaseAccessSystem, runs
' parameterized text commands, closes the connection, and on failure throws an
' ApplicationException built from the message, the class name and the failing method name. The
' Order and OrderDtls tables filled by the load methods carry the names that CmdSave_Click reads
' back, alongside a Document table holding the header row. Execution status comes from the ordered
' and pending quantities in smplorderdtls together with the ImportStatus flag on the Document row.
Imports System.Data.SqlClient
''' <summary>
''' Holds no fields, so its methods share no state in memory; they are tied together only through
''' the table names of the DataSets they exchange and the rows they write to the database.
''' </summary>
Public Class dsSpOrder

    ''' <summary>
    ''' Saves a sample order inside one transaction and returns a message. An empty strDocument
    ''' means a new order: a Document header, one smplorder row per Order row and one smplorderdtls
    ''' row per OrderDtls row with a positive quantity are inserted under a newly generated
    ''' DocumentID. A non-empty strDocument means an existing order: its header's RefNo, RefDate and
    ''' Remarks are updated, and its lines and splits are deleted and rebuilt from dstData. The
    ''' insert SQL is assembled in loops and only the parameter values change from row to row.
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstData As DataSet, ByVal gstrUserName As String, ByVal dtdate As Date, ByVal strDocument As String) As String


        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim strReturn As String
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlTransaction As SqlTransaction
        Dim DBCmd As SqlCommand
        Dim dsMisc As dsMiscelleanous
        Dim dtrow As DataRow
        Dim dblDocID As Double
        Dim strNewDocID As String
        Dim intRow As Integer = 0

        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        ' BeginTransaction requires an open connection, so this depends on dbConnection returning
        ' one that is already opened. Every command below is attached to this transaction, so
        ' either all of the writes persist or none do.
        sqlTransaction = sqlConnection.BeginTransaction
        DBCmd = New SqlCommand
        dsMisc = New dsMiscelleanous

        Try

            ' An empty document ID selects the new-order path; anything else is treated as the
            ' DocumentID of a saved order to overwrite.
            If strDocument = "" Then
                ' Only the first Document row is read. It must carry CompCode, CompanyID,
                ' LocationID, LOBID, YearID, DocumentDate, CurrencyID, ExchangeRate, Remarks,
                ' UserName, RefNo and RefDate, and DocumentDate and RefDate must convert with
                ' CDate.
                dtrow = dstData.Tables("Document").Rows(0)
                ' The running number is drawn through the same connection and transaction as the
                ' inserts, for document type SMOE and the row's company, location, year and date.
                ' The number is stored as text in both DocumentNumber and UserDocumentNumber, so a
                ' result of 42 is saved as "42" in each.
                dblDocID = dsMisc.Get_Doc_ID(sqlConnection, sqlTransaction, dtrow("CompCode"), dtrow("LocationID"), "SMOE", dtrow("YearID"), CDate(dtrow("DocumentDate")), "", "", "")
                ' The new DocumentID links the header, every smplorder row and every smplorderdtls
                ' row written on this path; the If operator substitutes an empty string should it
                ' come back as Nothing.
                strNewDocID = dsMisc.GetNewID(sqlConnection, sqlTransaction)
                DBCmd.Parameters.Clear()
                ' Lists 22 columns. The VALUES part is appended piece by piece in exactly this
                ' order, with literals in the places for DocumentType, BookID, DueDate,
                ' ReconcilationDate and ApprovedBy, so adding or moving a column means adding or
                ' moving its value at the same position.
                strSQL = " INSERT INTO Document([DocumentID], [CompanyID], [LocationID], [LOBID], " & _
                         " [YearID], [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber], " & _
                         " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks], [PreparedBy], [ApprovedBy], [IssuedBy], [RefNo], [RefDate],[PreparedDate], [IssuedDate] ) VALUES("

                strSQL = strSQL + "  @DocumentID"
                DBCmd.Parameters.AddWithValue("@DocumentID", If(strNewDocID, ""))
                strSQL = strSQL & ",  @CompanyID"
                DBCmd.Parameters.AddWithValue("@CompanyID", dtrow("CompanyID").ToString)
                strSQL = strSQL & ",  @LocationID"
                DBCmd.Parameters.AddWithValue("@LocationID", dtrow("LocationID").ToString)
                strSQL = strSQL & ",  @LOBID"
                DBCmd.Parameters.AddWithValue("@LOBID", dtrow("LOBID").ToString)
                strSQL = strSQL & ",  @YearID"
                DBCmd.Parameters.AddWithValue("@YearID", dtrow("YearID").ToString)
                ' Fills DocumentType with the fixed code SMOE and BookID with NULL; cmdFind_Click
                ' only lists documents of type SMOE.
                strSQL = strSQL & ",  'SMOE', Null"
                strSQL = strSQL & ", @DocumentDate"
                ' Dates are sent as month/day/four-digit-year text rather than as date values, so
                ' the format does not depend on the client culture and SQL Server converts the
                ' text when it stores it.
                DBCmd.Parameters.AddWithValue("@DocumentDate", CDate(dtrow("DocumentDate")).ToString("MM/dd/yyyy"))
                strSQL = strSQL & ", @DocumentNumber"
                DBCmd.Parameters.AddWithValue("@DocumentNumber", CStr(dblDocID))
                strSQL = strSQL & ", @UserDocumentNumber"
                DBCmd.Parameters.AddWithValue("@UserDocumentNumber", CStr(dblDocID))
                ' DueDate and ReconcilationDate are always NULL for this document type.
                strSQL = strSQL & ",  Null, Null "
                strSQL = strSQL & ", @CurrencyID"
                DBCmd.Parameters.AddWithValue("@CurrencyID", dtrow("CurrencyID").ToString)
                strSQL = strSQL & ", @ExchangeRate"
                DBCmd.Parameters.AddWithValue("@ExchangeRate", dtrow("ExchangeRate"))
                strSQL = strSQL & ", @Remarks"
                ' Remarks that are empty or only spaces are stored as NULL; other remarks are
                ' stored trimmed.
                DBCmd.Parameters.AddWithValue("@Remarks", IIf(Trim(dtrow("Remarks")) <> "", Trim(dtrow("Remarks")), DBNull.Value))
                strSQL = strSQL & ",  @PreparedBy"
                ' The same UserName value fills both PreparedBy and IssuedBy, while ApprovedBy
                ' (the NULL that follows) stays empty.
                DBCmd.Parameters.AddWithValue("@PreparedBy", dtrow("UserName").ToString)
                strSQL = strSQL & ",  NULL"
                strSQL = strSQL & ",  @IssuedBy"
                DBCmd.Parameters.AddWithValue("@IssuedBy", dtrow("UserName").ToString)
                strSQL = strSQL & ",  @RefNo"
                DBCmd.Parameters.AddWithValue("@RefNo", dtrow("RefNo").ToString)
                strSQL = strSQL & ",  @RefDate"
                DBCmd.Parameters.AddWithValue("@RefDate", CDate(dtrow("RefDate")).ToString("MM/dd/yyyy"))
                strSQL = strSQL & ", @PreparedDate"
                ' PreparedDate and IssuedDate reuse the document date instead of the time of
                ' saving.
                DBCmd.Parameters.AddWithValue("@PreparedDate", CDate(dtrow("DocumentDate")).ToString("MM/dd/yyyy"))
                strSQL = strSQL & ", @IssuedDate"
                DBCmd.Parameters.AddWithValue("@IssuedDate", CDate(dtrow("DocumentDate")).ToString("MM/dd/yyyy"))
                strSQL = strSQL & ")"
                dtrow = Nothing

                ' The header executes first so that the child rows written next reference an
                ' existing DocumentID; none of it is visible to other connections until the commit
                ' further down.
                With DBCmd
                    .Connection = sqlConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = sqlTransaction
                    .ExecuteNonQuery()
                End With
                'inserting into docorder table----------------------

                For intRow = 0 To dstData.Tables("Order").Rows.Count - 1
                    ' Writes one smplorder row per Order row, all under the new DocumentID. An
                    ' empty Order table simply produces a header without lines.
                    dtrow = dstData.Tables("Order").Rows(intRow)
                    strSQL = "insert into smplorder"
                    ' The value list supplies @TotQty twice, so pendingQty and TotQty both start
                    ' at the row's TotQty while OrderQty takes its own value.
                    strSQL = strSQL & " (DocumentID, ProductID, BoxNo, Designation, OrderQty,pendingQty, TotQty, LOBID)"
                    strSQL = strSQL & "  values"
                    strSQL = strSQL & " (@DocumentID,"
                    strSQL = strSQL & " @ProductID,"
                    strSQL = strSQL & " @BoxNo,"
                    strSQL = strSQL & " @Designation,"
                    strSQL = strSQL & " @OrderQty,"
                    strSQL = strSQL & " @TotQty,"
                    strSQL = strSQL & " @TotQty,"
                    strSQL = strSQL & " @LOBID)"
                    ' The single command object is reused for every statement, so its parameters
                    ' are cleared before each row to hold exactly that row's values.
                    DBCmd.Parameters.Clear()
                    DBCmd.Parameters.AddWithValue("@DocumentID", If(strNewDocID, ""))
                    DBCmd.Parameters.AddWithValue("@ProductID", dtrow("ProductID").ToString)
                    DBCmd.Parameters.AddWithValue("@BoxNo", dtrow("BoxNo").ToString)
                    DBCmd.Parameters.AddWithValue("@Designation", dtrow("Designation").ToString)
                    DBCmd.Parameters.AddWithValue("@OrderQty", dtrow("OrderQty").ToString)
                    DBCmd.Parameters.AddWithValue("@TotQty", dtrow("TotQty").ToString)
                    DBCmd.Parameters.AddWithValue("@LOBID", dtrow("LOBID").ToString)
                    dtrow = Nothing

                    With DBCmd
                        .Connection = sqlConnection
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = sqlTransaction
                        DBCmd.ExecuteNonQuery()
                    End With

                Next

                ' Writes the per-employee split of each product line. ProductID together with
                ' OrderDesignation is what dgFind_CellDoubleClick later uses to join these rows
                ' back to their smplorder line.
                For intRow = 0 To dstData.Tables("OrderDtls").Rows.Count - 1
                    dtrow = dstData.Tables("OrderDtls").Rows(intRow)
                    ' Rows with a quantity of zero or less are skipped, so an employee grid row
                    ' left at 0 produces no smplorderdtls record.
                    If dtrow("OrderDtlsQTY") > 0 Then 'only for data having Qty > 0
                        strSQL = "insert into smplorderdtls"
                        ' PendingQty receives the same value as OrderDtlsQTY (the parameter
                        ' appears twice below), so a new split starts with nothing executed, which
                        ' is what getOrderStatus and cmdFind_Click read as Pending.
                        strSQL = strSQL & " (DocumentID, ProductID, OrderDesignation, EmployeeID, OrderDtlsQTY, PendingQty, MarketingHierarchyID, ReportingTo, EmployeeName, ReportingToName, Designation)"
                        strSQL = strSQL & "  values"
                        strSQL = strSQL & " (@DocumentID,"
                        strSQL = strSQL & " @ProductID,"
                        strSQL = strSQL & " @OrderDesignation,"
                        strSQL = strSQL & " @EmployeeID,"
                        strSQL = strSQL & " @OrderDtlsQTY,"
                        strSQL = strSQL & " @OrderDtlsQTY,"
                        strSQL = strSQL & " @MarketingHierarchyID,"
                        strSQL = strSQL & " @ReportingTo,"
                        strSQL = strSQL & " @EmployeeName,"
                        strSQL = strSQL & " @ReportingToName,"
                        strSQL = strSQL & " @Designation)"
                        DBCmd.Parameters.Clear()
                        DBCmd.Parameters.AddWithValue("@DocumentID", If(strNewDocID, ""))
                        DBCmd.Parameters.AddWithValue("@ProductID", dtrow("ProductID").ToString)
                        DBCmd.Parameters.AddWithValue("@OrderDesignation", dtrow("OrderDesignation").ToString)
                        DBCmd.Parameters.AddWithValue("@EmployeeID", dtrow("EmployeeID").ToString)
                        DBCmd.Parameters.AddWithValue("@OrderDtlsQTY", dtrow("OrderDtlsQTY").ToString)
                        DBCmd.Parameters.AddWithValue("@MarketingHierarchyID", dtrow("MarketingHierarchyID").ToString)
                        ' The DataSet column is named ReportingToID while the database column is
                        ' ReportingTo; the load methods alias it the same way.
                        DBCmd.Parameters.AddWithValue("@ReportingTo", dtrow("ReportingToID").ToString)
                        DBCmd.Parameters.AddWithValue("@EmployeeName", dtrow("EmployeeName").ToString)
                        DBCmd.Parameters.AddWithValue("@ReportingToName", dtrow("ReportingToName").ToString)
                        DBCmd.Parameters.AddWithValue("@Designation", dtrow("Designation").ToString)

                        With DBCmd
                            .Connection = sqlConnection
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Transaction = sqlTransaction
                            DBCmd.ExecuteNonQuery()
                        End With
                    End If
                    dtrow = Nothing
                Next

                ' Nothing written above persists until this commit. Any exception before it is
                ' caught below and rolls everything back, including the header.
                sqlTransaction.Commit()
                strReturn = "Data saved successfully"

            Else 'when document already saved and now only being edited
                ' Edit path: the header keeps its number, type, dates, currency and preparer, and
                ' only the reference fields and remarks are taken from the Document row.
                dtrow = dstData.Tables("Document").Rows(0)
                DBCmd.Parameters.Clear()
                strSQL = " update document set RefNo = @RefNo, RefDate = @RefDate, Remarks = @Remarks where DocumentID = @DocumentID "
                ' Typed VarChar parameters are used here. Unlike the insert path, Remarks is
                ' passed as it is, without trimming or turning blank into NULL.
                DBCmd.Parameters.Add("@RefNo", SqlDbType.VarChar).Value = dtrow("RefNo")
                DBCmd.Parameters.Add("@RefDate", SqlDbType.VarChar).Value = CDate(dtrow("RefDate")).ToString("MM/dd/yyyy")
                DBCmd.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = strDocument
                DBCmd.Parameters.Add("@Remarks", SqlDbType.VarChar).Value = dtrow("Remarks")
                dtrow = Nothing
                With DBCmd
                    .Connection = sqlConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = sqlTransaction
                    .ExecuteNonQuery()
                End With
                'delete order dtls and order data and reinsert
                strSQL = "delete from smplorderdtls where DocumentID = @DocumentID"
                ' Lines and splits are replaced wholesale rather than matched row by row. Because
                ' the reinserted rows set pending quantities equal to the ordered quantities, any
                ' execution already recorded in pendingqty for this document is reset by an edit.
                DBCmd.Parameters.Clear()
                DBCmd.Parameters.AddWithValue("@DocumentID", strDocument)
                With DBCmd
                    .Connection = sqlConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = sqlTransaction
                    DBCmd.ExecuteNonQuery()
                End With

                ' Splits were deleted before lines, the reverse of the order in which they are
                ' inserted.
                strSQL = "delete from smplorder where DocumentID = @DocumentID"
                DBCmd.Parameters.Clear()
                DBCmd.Parameters.AddWithValue("@DocumentID", strDocument)
                With DBCmd
                    .Connection = sqlConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = sqlTransaction
                    DBCmd.ExecuteNonQuery()
                End With

                'inserting into order table
                For intRow = 0 To dstData.Tables("Order").Rows.Count - 1
                    dtrow = dstData.Tables("Order").Rows(intRow)
                    strSQL = "insert into smplorder"
                    ' The column order differs from the new-order insert, but the values again put
                    ' TotQty into both TotQty and PendingQty.
                    strSQL = strSQL & " (DocumentID, ProductID, BoxNo, Designation, OrderQty, TotQty,PendingQty, LOBID)"
                    strSQL = strSQL & "  values"

                    strSQL = strSQL & " (@DocumentID,"
                    strSQL = strSQL & " @ProductID,"
                    strSQL = strSQL & " @BoxNo,"
                    strSQL = strSQL & " @Designation,"
                    strSQL = strSQL & " @OrderQty,"
                    strSQL = strSQL & " @TotQty,"
                    strSQL = strSQL & " @TotQty,"
                    strSQL = strSQL & " @LOBID)"
                    DBCmd.Parameters.Clear()
                    DBCmd.Parameters.AddWithValue("@DocumentID", strDocument)
                    DBCmd.Parameters.AddWithValue("@ProductID", dtrow("ProductID").ToString)
                    DBCmd.Parameters.AddWithValue("@BoxNo", dtrow("BoxNo").ToString)
                    DBCmd.Parameters.AddWithValue("@Designation", dtrow("Designation").ToString)
                    DBCmd.Parameters.AddWithValue("@OrderQty", dtrow("OrderQty").ToString)
                    DBCmd.Parameters.AddWithValue("@TotQty", dtrow("TotQty").ToString)
                    DBCmd.Parameters.AddWithValue("@LOBID", dtrow("LOBID").ToString)

                    With DBCmd
                        .Connection = sqlConnection
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = sqlTransaction
                        DBCmd.ExecuteNonQuery()
                    End With
                    dtrow = Nothing

                Next

                'inserting into orderdtls
                For intRow = 0 To dstData.Tables("OrderDtls").Rows.Count - 1
                    ' The edit path inserts every OrderDtls row, including those with zero
                    ' quantity, because there is no quantity check in this loop.
                    dtrow = dstData.Tables("OrderDtls").Rows(intRow)
                    strSQL = "insert into smplorderdtls"
                    strSQL = strSQL & " (DocumentID, ProductID, OrderDesignation, EmployeeID, OrderDtlsQTY, PendingQty, MarketingHierarchyID, ReportingTo, EmployeeName, ReportingToName, Designation)"
                    strSQL = strSQL & "  values"

                    strSQL = strSQL & " (@DocumentID,"
                    strSQL = strSQL & " @ProductID,"
                    strSQL = strSQL & " @OrderDesignation,"
                    strSQL = strSQL & " @EmployeeID,"
                    strSQL = strSQL & " @OrderDtlsQTY,"
                    strSQL = strSQL & " @OrderDtlsQTY,"
                    strSQL = strSQL & " @MarketingHierarchyID,"
                    strSQL = strSQL & " @ReportingTo,"
                    strSQL = strSQL & " @EmployeeName,"
                    strSQL = strSQL & " @ReportingToName,"
                    strSQL = strSQL & " @Designation)"
                    DBCmd.Parameters.Clear()
                    DBCmd.Parameters.AddWithValue("@DocumentID", strDocument)
                    DBCmd.Parameters.AddWithValue("@ProductID", dtrow("ProductID").ToString)
                    DBCmd.Parameters.AddWithValue("@OrderDesignation", dtrow("OrderDesignation").ToString)
                    DBCmd.Parameters.AddWithValue("@EmployeeID", dtrow("EmployeeID").ToString)
                    DBCmd.Parameters.AddWithValue("@OrderDtlsQTY", dtrow("OrderDtlsQTY").ToString)
                    DBCmd.Parameters.AddWithValue("@MarketingHierarchyID", dtrow("MarketingHierarchyID").ToString)
                    DBCmd.Parameters.AddWithValue("@ReportingTo", dtrow("ReportingToID").ToString)
                    DBCmd.Parameters.AddWithValue("@EmployeeName", dtrow("EmployeeName").ToString)
                    DBCmd.Parameters.AddWithValue("@ReportingToName", dtrow("ReportingToName").ToString)
                    DBCmd.Parameters.AddWithValue("@Designation", dtrow("Designation").ToString)

                    With DBCmd
                        .Connection = sqlConnection
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = sqlTransaction
                        DBCmd.ExecuteNonQuery()
                    End With
                    dtrow = Nothing

                Next

                sqlTransaction.Commit()
                ' Clearing the reference after the commit keeps the catch block from calling
                ' Rollback on a transaction that has already been committed.
                sqlTransaction = Nothing
                strReturn = "Document Number " & dblDocID & " Saved "

            End If

        Catch ex As Exception
            ' On the new-order path the reference is still set, so any failure there rolls back
            ' every statement issued so far.
            If Not (sqlTransaction Is Nothing) Then
                sqlTransaction.Rollback()
            End If
            ' Because exError is set here, the method ends by throwing, so this message never
            ' reaches the caller as a return value.
            strReturn = ex.Message
            exError = ex
        End Try

        ' The connection is closed whether the save succeeded or failed, before any exception is
        ' rethrown.
        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        sqlTransaction = Nothing
        ObjDBAccess = Nothing
        DBCmd = Nothing

        If exError IsNot Nothing Then
            ' The caller receives an ApplicationException whose text is the original message, a
            ' line break, the class name and the name of the method that failed; the original
            ' exception object is not attached.
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)
        End If

        exError = Nothing

        Return strReturn

    End Function

    ''' <summary>
    ''' Builds the DataSet the entry screen starts from. Order, Product and orderDtls are empty
    ''' tables that carry only column structure; comlocmstr, Designation and Divisions hold lookup
    ''' rows. One command object is reused for all six fills, so any parameter added to it stays
    ''' available to every query.
    ''' </summary>
    Public Function frmSpOrderEntry_Load(ByVal strCompCode As String, ByVal gStrLocationID As String) As DataSet

        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlCommand As SqlCommand
        Dim oDataSet As New DataSet
        Dim NewRowLocation As DataRow
        Dim sqlDataAdapter As SqlDataAdapter
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlCommand = New SqlCommand
        sqlDataAdapter = New SqlDataAdapter

        Try
            ' The @CompCode parameter is added under the same non-empty test that each query uses
            ' to append its company filter; the two tests must stay in step, or a query would
            ' reference a parameter that was never declared.
            If strCompCode <> "" Then
                sqlCommand.Parameters.AddWithValue("@CompCode", strCompCode)
            End If

            ' TOP 0 returns no rows but gives the adapter the column names and types, so Order is
            ' created empty with the shape the grid and CmdSave_Click expect.
            strSQL = " select top 0 ComLineOFBusiness.LOBID ,LOBNAME as Team, product.ProductID,code as ProductCode,name ProductName,BoxNo , "
            strSQL = strSQL & " Designation,OrderQty ,TotQty, ImportStatus as DocStatus from product,ComLineOFBusiness, SmplOrder,Document where"
            strSQL = strSQL & " product.LOBID=ComLineOFBusiness.LOBID and SmplOrder.ProductID = product.ProductID "
            strSQL = strSQL & " and document.documentid =  SmplOrder.documentid "
            If strCompCode <> "" Then
                strSQL = strSQL & " and document.CompanyID = @CompCode"
            End If


            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Order")

            ' Active locations, each with a sel flag preset to 'N' that the screen can switch to
            ' mark chosen locations.
            strSQL = " Select LocationID,code as LocationCode, name as LocationName, 'N' as  sel from comlocmstr where isActive='Y'"
            If strCompCode <> "" Then
                strSQL = strSQL & " and comlocmstr.CompanyID = @CompCode  "
            End If
            strSQL = strSQL & " order by name"

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "comlocmstr")

            ' Another schema-only query: Product starts empty and is filled later, for example
            ' from getProductsForDivisions.
            strSQL = " Select top 0 ProductID,Code as ProductCode,Name as ProductName, L.LOBID,L.LOBNAME as Team from Product "
            strSQL = strSQL & " Inner Join ComLineOFBusiness L on  L.LOBID = Product.LOBID"
            If strCompCode <> "" Then
                strSQL = strSQL & " where L.CompanyID = @CompCode"
            End If

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Product")
            'adding a All type of data to the Designation Table
            strSQL = " select codeDesc as Designation from cmscode where codetypeid ='4' "
            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Designation")
            ' Appends an extra Designation row reading ALL after the rows from cmscode with
            ' codetypeid 4.
            NewRowLocation = oDataSet.Tables("Designation").NewRow
            NewRowLocation("Designation") = "ALL"

            oDataSet.Tables("Designation").Rows.Add(NewRowLocation)
            ' AcceptChanges marks the added ALL row, like the loaded rows, as unchanged, so it
            ' looks like ordinary loaded data to the caller.
            oDataSet.AcceptChanges()

            ' Schema-only template for the employee split grid. The padded string literals create
            ' placeholder text columns such as LocationName and Team that have no database source;
            ' the screen fills them itself.
            strSQL = " Select top 0 '                    ' as LocationName, '                    ' as Team, "
            strSQL = strSQL & " smplOrderDtls.ProductID, "
            strSQL = strSQL & " '  ' as MarketingHierarchyID,'' as MarketingHierarchyCode,'                    ' as MarketingHierarchyName, "
            strSQL = strSQL & " cmsEmployee.EmployeeID, cmsEmployee.EmployeeName, "
            strSQL = strSQL & " '                    ' as designation, '                    ' as EmpDesignation, "
            strSQL = strSQL & " cmsEmployee_1.EmployeeID as ReportingToID, cmsEmployee_1.EmployeeName as ReportingToName, ' ' as OrderDesignation, "
            strSQL = strSQL & "  OrderDtlsQTY   from smplOrderDtls "
            strSQL = strSQL & " inner join cmsEmployee on cmsEmployee.EmployeeID=smplOrderDtls.EmployeeID "
            strSQL = strSQL & " inner join cmsEmployeeDetails on cmsEmployee.EmployeeID=cmsEmployeeDetails.EmployeeID "
            strSQL = strSQL & " left outer join cmsEmployee cmsEmployee_1 on smplOrderDtls.ReportingTo=cmsEmployee_1.EmployeeID "

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            ' Named orderDtls here, while CmdSave_Click reads OrderDtls; DataSet table lookup
            ' ignores case when only one table matches, so both names reach the same table.
            sqlDataAdapter.Fill(oDataSet, "orderDtls")

            ' Active lines of business that are not company-level ones, each with a 'N' sel flag
            ' for selection on the screen.
            strSQL = " Select LobID, LobCode, LobName, 'N' as  sel from comLineOfBusiness " & _
                     "where Lob_Active = 'Y' And IsCompanyLob ='N'"
            If strCompCode <> "" Then
                strSQL = strSQL & " and comLineOfBusiness.CompanyID = @CompCode"
            End If
            strSQL = strSQL & " order by lobname"

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Divisions")

            frmSpOrderEntry_Load = oDataSet

        Catch ex As Exception
            frmSpOrderEntry_Load = Nothing
            exError = ex
        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        sqlCommand = Nothing
        ' The function's return value already refers to the DataSet, so clearing this local does
        ' not empty the result.
        oDataSet = Nothing
        sqlDataAdapter = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)
        End If

        exError = Nothing

    End Function

    ''' <summary>
    ''' Cancels an order by setting the header's ImportStatus to Deleted; no lines or splits are
    ''' removed, and getOrderStatus and cmdFind_Click recognise that flag. An ID that matches no
    ''' document updates nothing and raises no error.
    ''' </summary>
    Public Sub CancelDoc(ByVal strDocID As String)
        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlTransaction As SqlTransaction
        Dim DBCmd As SqlCommand
        Dim dsMisc As dsMiscelleanous
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlTransaction = sqlConnection.BeginTransaction
        DBCmd = New SqlCommand
        dsMisc = New dsMiscelleanous

        Try
            strSQL = ""
            strSQL = "Update Document set ImportStatus = 'Deleted'"
            strSQL = strSQL & " where "
            strSQL = strSQL & " DocumentID = @DocumentID"
            DBCmd.Parameters.AddWithValue("@DocumentID", If(strDocID, ""))

            With DBCmd
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = sqlTransaction
                .ExecuteNonQuery()
            End With

            ' The single update is still run in a transaction, so a failure rolls it back before
            ' the exception is rethrown.
            sqlTransaction.Commit()

        Catch ex As Exception
            sqlTransaction.Rollback()
            exError = ex
        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        sqlTransaction = Nothing
        ObjDBAccess = Nothing
        DBCmd = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)

        End If
        exError = Nothing


    End Sub

    ''' <summary>
    ''' Lists active employees working at any of the chosen locations in any of the chosen lines of
    ''' business, together with their manager, marketing hierarchy and designation. Table 0 of
    ''' dstLocProd supplies LocationID values and table 1 supplies LobID values.
    ''' </summary>
    Public Function cmdGetEmployee_Click(ByVal dstLocProd As DataSet, ByVal strCompCode As String) As DataSet
        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlCommand As SqlCommand
        Dim oDataSet As New DataSet
        Dim sqlDataAdapter As SqlDataAdapter

        Dim strResult_location As String = ""
        Dim strResult_product As String = ""

        Dim dstResult As DataSet

        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlCommand = New SqlCommand
        sqlDataAdapter = New SqlDataAdapter

        Try


            ' Builds one numbered parameter per location, so three rows give the list
            ' "@Loc0,@Loc1,@Loc2". With no rows the list is empty, the query reads "in ()", SQL
            ' Server rejects it, and the method throws.
            For intloc As Integer = 0 To dstLocProd.Tables(0).Rows.Count - 1
                strResult_location = strResult_location & "@Loc" & intloc
                sqlCommand.Parameters.AddWithValue("@Loc" & intloc, dstLocProd.Tables(0).Rows(intloc).Item("LocationID").ToString)
                If intloc <> dstLocProd.Tables(0).Rows.Count - 1 Then
                    strResult_location = strResult_location & ","
                End If
            Next
            ' Same scheme for lines of business: two rows give "@Lob0,@Lob1". At least one row is
            ' needed here as well.
            For intProd As Integer = 0 To dstLocProd.Tables(1).Rows.Count - 1
                strResult_product = strResult_product & "@Lob" & intProd
                sqlCommand.Parameters.AddWithValue("@Lob" & intProd, dstLocProd.Tables(1).Rows(intProd).Item("LobID").ToString)
                If intProd <> dstLocProd.Tables(1).Rows.Count - 1 Then
                    strResult_product = strResult_product & ","
                End If
            Next

            strSQL = "SELECT     cmsEmployee.EmployeeID, cmsEmployee.EmployeeCode, cmsEmployee.EmployeeName, cmsEmployee_1.EmployeeID AS ReportingToId, "
            strSQL = strSQL & " cmsEmployee_1.EmployeeCode AS ReportingToCode, cmsEmployee_1.EmployeeName AS ReportingTo, "
            strSQL = strSQL & " cmsMarketingHierarchy.MarketingHierarchyID, cmsMarketingHierarchy.MarketingHierarchyCode, cmsMarketingHierarchy.MarketingHierarchyName, "
            strSQL = strSQL & " cmsEmployeeDetails.HierarchyID as HierarchyPath, comLineOfBusiness.LOBCODE, comLineOfBusiness.LOBNAME, comLineOfBusiness.LOBID, "
            strSQL = strSQL & " comLocMstr.Code, comLocMstr.LocName as LocationName, comLocMstr.LocationID, Designation.DesignationID, Designation.Desig_Name as Designation, "
            strSQL = strSQL & " comLineOfBusiness.ACCROSS_LOB,'N' as sel "
            strSQL = strSQL & " FROM         comLineOfBusiness INNER JOIN"
            ' Employee details store the line of business by its LOBCODE, not its LOBID, so the
            ' join matches on code while the filter further down tests LOBID.
            strSQL = strSQL & " cmsEmployeeDetails ON comLineOfBusiness.LOBCODE = cmsEmployeeDetails.LOBId INNER JOIN"
            strSQL = strSQL & " comLocMstr ON cmsEmployeeDetails.LocationID = comLocMstr.LocationID INNER JOIN"
            strSQL = strSQL & " cmsEmployee ON cmsEmployeeDetails.EmployeeID = cmsEmployee.EmployeeID INNER JOIN"
            strSQL = strSQL & " comCompanyMstr on cmsEmployee.CompanyId=comCompanyMstr.CompanyCode "
            ' Left joins keep employees who have no marketing hierarchy, no manager or no
            ' designation, leaving those columns NULL.
            strSQL = strSQL & " LEFT OUTER JOIN cmsMarketingHierarchy ON cmsEmployeeDetails.SalesHierarchyID = cmsMarketingHierarchy.MarketingHierarchyID LEFT OUTER JOIN"
            strSQL = strSQL & " cmsEmployee AS cmsEmployee_1 ON cmsEmployeeDetails.ReportingTo = cmsEmployee_1.EmployeeID LEFT OUTER JOIN"
            strSQL = strSQL & " Designation ON cmsEmployeeDetails.DesigUID = Designation.DesignationID"
            ' Only employees with status 'A' whose detail record has no Todate are returned,
            ' meaning each employee's current assignment.
            strSQL = strSQL & " WHERE (comCompanyMstr.CompanyId=@CompCode) AND (cmsEmployee.Status = 'A') AND (cmsEmployeeDetails.Todate IS NULL) "
            sqlCommand.Parameters.AddWithValue("@CompCode", If(strCompCode, ""))
            strSQL = strSQL & " AND comLocMstr.LocationID in (" & strResult_location & ") AND"
            strSQL = strSQL & " comLineOfBusiness.LOBID in ( " & strResult_product & " )"
            strSQL = strSQL & " ORDER BY cmsEmployee.EmployeeName"

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Employee")

            dstResult = oDataSet

        Catch ex As Exception
            dstResult = Nothing
            exError = ex
        End Try
        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        sqlCommand = Nothing
        oDataSet = Nothing
        sqlDataAdapter = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)

        End If
        exError = Nothing

        Return dstResult
    End Function

    ''' <summary>
    ''' Searches SMOE documents for one company, location and year, optionally narrowed by document
    ''' number, a reference substring and a status. The optional filters are collected into strSQL
    ''' first and the base SELECT is placed in front of them afterwards.
    ''' </summary>
    Public Function cmdFind_Click(ByVal gStrCompanyCode As String, ByVal gStrLocationID As String, ByVal gStrFinancialyearID As String, ByVal strDocumentNo As String, ByVal strRefNo As String, ByVal strStatus As String) As DataSet
        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlCommand As SqlCommand
        Dim oDataSet As New DataSet
        Dim sqlDataAdapter As SqlDataAdapter
        Dim dstResult As DataSet
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlCommand = New SqlCommand
        sqlDataAdapter = New SqlDataAdapter

        Try
            strSQL = ""
            If strDocumentNo <> "" Then
                strSQL = strSQL & " and documentnumber = @DocumentNo"
                sqlCommand.Parameters.AddWithValue("@DocumentNo", strDocumentNo)
            End If
            If strRefNo <> "" Then
                ' Wrapping the value in % makes this a substring match, so "12" finds references
                ' such as "A12B"; a % or _ typed by the user also acts as a wildcard.
                strSQL = strSQL & " and RefNo like @RefNo"
                sqlCommand.Parameters.AddWithValue("@RefNo", "%" & strRefNo & "%")
            End If

            ' Status is decided from the split quantities of each document. For example, ordered
            ' 10 and pending 10 gives a difference of 0, which is Pending; ordered 10 and pending
            ' 4 gives 6 with pending non-zero, which is Partly Executed; pending 0 is Executed. A
            ' status outside these four names adds no filter, and documents without split rows
            ' match none of the three quantity statuses.
            If strStatus <> "" Then
                Select Case strStatus
                    Case "Pending"
                        ' Pending: nothing executed, because total ordered minus total pending is
                        ' zero. Cancelled documents are excluded.
                        strSQL = strSQL & " and importstatus <> 'Deleted' and DocumentID in " & _
                            "( select documentid from smplorderdtls group by documentid " & _
                            " having sum(orderdtlsqty) - sum(pendingqty) = 0 )"
                    Case "Partly Executed"
                        ' Partly Executed: something executed but something still pending.
                        strSQL = strSQL & " and importstatus <> 'Deleted' and DocumentID in " & _
                            "( select documentid from smplorderdtls group by documentid " & _
                            " having sum(orderdtlsqty) - sum(pendingqty) > 0 and sum(pendingqty) <> 0 )"
                    Case "Executed"
                        ' Executed: no quantity pending on any split of the document.
                        strSQL = strSQL & " and importstatus <> 'Deleted' and DocumentID in (select documentid from smplorderdtls group by documentid HAVING sum(pendingqty) = 0)"
                    Case "Deleted"
                        ' Deleted covers documents cancelled through CancelDoc.
                        strSQL = strSQL & " and importstatus = 'Deleted'"
                End Select
            End If

            strSQL = strSQL & " order by documentnumber"

            ' The base query goes in front of the collected conditions, which all begin with
            ' "and", and the ORDER BY already placed at their end closes the statement.
            strSQL = "select DocumentID,CompanyID,LocationID,LOBID,DocumentNumber,UserDocumentNumber,DocumentDate,RefNo,RefDate,Remarks, ImportStatus as DocStatus " & _
                        " from document where companyid = @CompanyCode" & _
                        " and locationid = @LocationID" & _
                        " AND DocumentType  ='SMOE' and YearID = @YearID" & _
                        strSQL
            sqlCommand.Parameters.AddWithValue("@CompanyCode", If(gStrCompanyCode, ""))
            sqlCommand.Parameters.AddWithValue("@LocationID", If(gStrLocationID, ""))
            sqlCommand.Parameters.AddWithValue("@YearID", If(gStrFinancialyearID, ""))

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Document")
            dstResult = oDataSet
        Catch ex As Exception
            dstResult = Nothing
            exError = ex
        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        sqlCommand = Nothing
        oDataSet = Nothing
        sqlDataAdapter = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)

        End If
        exError = Nothing

        Return dstResult
    End Function

    ''' <summary>
    ''' Loads a saved order for editing: its lines into Order, its employee splits into OrderDtls,
    ''' plus the location, product and designation lookups. Unlike frmSpOrderEntry_Load, the Product
    ''' query returns real rows. Both document and company parameters are added once and reused by
    ''' each query.
    ''' </summary>
    Public Function dgFind_CellDoubleClick(ByVal strCompCode As String, ByVal getDocumentID As String) As DataSet
        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlCommand As SqlCommand
        Dim oDataSet As New DataSet
        Dim NewRowLocation As DataRow
        Dim sqlDataAdapter As SqlDataAdapter
        Dim dstResult As DataSet
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlCommand = New SqlCommand
        sqlDataAdapter = New SqlDataAdapter

        Try
            sqlCommand.Parameters.AddWithValue("@DocumentID", If(getDocumentID, ""))
            If strCompCode <> "" Then
                sqlCommand.Parameters.AddWithValue("@CompCode", strCompCode)
            End If

            strSQL = ""
            ' Lines are joined to Product and ComLineOFBusiness with inner joins, so a line whose
            ' product or business line no longer exists is not returned.
            strSQL = "select so.DocumentID, so.ProductID,p.Code as ProductCode,p.Name as ProductName, p.LOBID,L.LOBNAME as Team, BoxNo, Designation, OrderQTY,TotQty, ImportStatus as DocStatus  " & _
                        " from Product p  Inner Join ComLineOFBusiness L on  L.LOBID = p.LOBID  inner join smplorder so on so.productid = p.productid " & _
                        " inner join Document d on so.documentid = d.documentid where so.documentid = @DocumentID"

            If strCompCode <> "" Then
                strSQL = strSQL & " and d.CompanyID = @CompCode"
            End If

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Order")

            strSQL = ""
            ' Splits are tied to their line by document, product and designation (OrderDesignation
            ' on the split). Inner joins to the marketing hierarchy and its location drop splits
            ' whose hierarchy record is missing. A NULL ReportingToName is shown as VACANT.
            strSQL = strSQL & " select comLocMstr.Name as locationName, comLineOfBusiness.LOBNAME as Team, cmsMarketingHierarchy.MarketingHierarchyCode,"

            strSQL = strSQL & " cmsMarketingHierarchy.MarketingHierarchyName as MarketingHierarchyName, SmplOrderDtls.Designation as EmpDesignation, "
            strSQL = strSQL & " smplorder.Designation, SmplOrderDtls.OrderDesignation, SmplOrderDtls.OrderDtlsQTY, "
            strSQL = strSQL & " smplorder.ProductID, SmplOrderDtls.MarketingHierarchyID, "
            strSQL = strSQL & " SmplOrderDtls.EmployeeID, smplorderdtls.ReportingTO as ReportingToID, "
            strSQL = strSQL & " smplorderdtls.EmployeeName, isnull(smplorderdtls.ReportingToName,'VACANT') as ReportingToName "
            strSQL = strSQL & " from SmplOrder inner join document on SmplOrder.documentid = document.DocumentID  "
            strSQL = strSQL & " inner join SmplOrderDtls on SmplOrder.documentid = SmplOrderDtls.DocumentID "
            strSQL = strSQL & " and SmplOrder.ProductID = SmplOrderDtls.ProductID and SmplOrder.Designation = SmplOrderDtls.OrderDesignation"
            strSQL = strSQL & "  inner join comLineOfBusiness on SmplOrder.LOBID = comLineOfBusiness.LOBID  "
            strSQL = strSQL & " inner join cmsMarketingHierarchy "
            strSQL = strSQL & " on SmplOrderDtls.MarketingHierarchyID = cmsMarketingHierarchy.MarketingHierarchyID "
            strSQL = strSQL & " inner join comLocMstr on cmsMarketingHierarchy.LocationID = comLocMstr.LocationID "
            strSQL = strSQL & " where SmplOrder.DocumentID = @DocumentID"

            If strCompCode <> "" Then
                strSQL = strSQL & " and document.CompanyID = @CompCode"
            End If


            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "OrderDtls")

            strSQL = ""
            ' Same active location list as frmSpOrderEntry_Load, except that the rows are not
            ' ordered by name.
            strSQL = " Select LocationID,code as LocationCode, name as LocationName, 'N' as  sel from comlocmstr where isActive='Y'"
            If strCompCode <> "" Then
                strSQL = strSQL & " and comlocmstr.CompanyID = @CompCode"
            End If
            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "comlocmstr")

            strSQL = ""
            ' All products of the company, not limited to the order's lines, so lines can be added
            ' while editing.
            strSQL = " Select ProductID,Code as ProductCode,Name as ProductName, L.LOBID,L.LOBNAME as Team from Product "
            strSQL = strSQL & " Inner Join ComLineOFBusiness L on  L.LOBID = Product.LOBID"
            If strCompCode <> "" Then
                strSQL = strSQL & " where L.CompanyID = @CompCode"
            End If
            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Product")

            ' The designations here come from the marketing attributes in use (distinct names),
            ' not from the cmscode list with codetypeid 4 used by frmSpOrderEntry_Load; an ALL row
            ' is appended in the same way.
            strSQL = " select distinct cmsCode.CodeDesc as Designation from cmsMarketingAttribute inner join cmsMarketingHierarchy "
            strSQL = strSQL & " on cmsMarketingAttribute.MarketingAttributeID = cmsMarketingHierarchy.MarketingAttributeID "
            strSQL = strSQL & " inner join cmsCode on cmsMarketingAttribute.DesigID = cmsCode.CodeID"
            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Designation")
            NewRowLocation = oDataSet.Tables("Designation").NewRow
            NewRowLocation("Designation") = "ALL"
            oDataSet.Tables("Designation").Rows.Add(NewRowLocation)
            oDataSet.AcceptChanges()

            dstResult = oDataSet
        Catch ex As Exception
            dstResult = Nothing
            exError = ex
        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        sqlCommand = Nothing
        oDataSet = Nothing
        sqlDataAdapter = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)

        End If
        exError = Nothing

        Return dstResult
    End Function

    ''' <summary>
    ''' Returns the employee splits of one document with each employee's name, territory, manager,
    ''' designation, line of business and location, taken from the employee's current detail record
    ''' rather than the values saved on the split.
    ''' </summary>
    Public Function GetDetails(ByVal getDocumentID As String) As DataSet
        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlCommand As SqlCommand
        Dim oDataSet As New DataSet
        Dim sqlDataAdapter As SqlDataAdapter
        Dim dstResult As DataSet
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlCommand = New SqlCommand
        sqlDataAdapter = New SqlDataAdapter

        Try

            strSQL = ""
            ' Every join except the one for the manager is inner, so a split whose employee lacks
            ' a designation code, line of business, location or sales hierarchy is left out. The
            ' line of business is matched by lobcode, as in cmdGetEmployee_Click.
            strSQL = "select sp.DocumentID, sp.ProductID, sp.EmployeeID, e.EmployeeName as Name, mh.marketinghierarchyname as Territory, " & _
                        "sp.OrderDtlsQty as Qty,  " & _
                        " ed.ReportingTo, e2.EmployeeName as [Reports To], c.CodeDesc as Designation,  " & _
                        "ed.LOBID, lb.lobname as Team, ed.LocationID,l.Name from  smplorderdtls sp inner join cmsEmployee e on e.EmployeeID = sp.EmployeeID  " & _
                        " inner join cmsEmployeeDetails ed on e.EmployeeID = ed.EmployeeID " & _
                        " left outer join cmsEmployee e2 on ed.reportingto = e2.employeeid " & _
                        " INNER JOIN cmsCode c ON ed.DesignationID = c.CodeID " & _
                        " inner join comlineofbusiness lb on lb.lobcode = ed.lobid " & _
                        " inner join comlocmstr l on l.locationid = ed.LocationID " & _
                        " inner join cmsMarketingHierarchy mh on mh.marketinghierarchyid = ed.saleshierarchyid " & _
                        " where documentid = @DocumentID"
            sqlCommand.Parameters.AddWithValue("@DocumentID", If(getDocumentID, ""))

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "OrderDtls")

            dstResult = oDataSet

        Catch ex As Exception
            dstResult = Nothing
            exError = ex
        End Try
        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        sqlCommand = Nothing
        oDataSet = Nothing
        sqlDataAdapter = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)

        End If
        exError = Nothing

        Return dstResult
    End Function

    ''' <summary>
    ''' Returns the raw ImportStatus of a document, for example Deleted after CancelDoc.
    ''' </summary>
    Public Function CheckDocStatus(ByVal strDocID As String) As String

        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim DBCmd As SqlCommand
        Dim strStatus As String
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        DBCmd = New SqlCommand

        Try
            strSQL = ""
            strSQL = "select ImportStatus as DocStatus from Document"
            strSQL = strSQL & " where "
            strSQL = strSQL & " DocumentID = @DocumentID"
            DBCmd.Parameters.AddWithValue("@DocumentID", If(strDocID, ""))

            With DBCmd
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            ' ExecuteScalar yields Nothing when no document has this ID, and that value is
            ' returned as it is.
            strStatus = DBCmd.ExecuteScalar

            CheckDocStatus = strStatus

        Catch ex As Exception
            CheckDocStatus = ""
            exError = ex
        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        DBCmd = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)

        End If
        exError = Nothing

    End Function

    Public Function getOrderStatus(ByVal strDocID As String) As String
        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlCommand As SqlCommand
        Dim strResult As String
        Dim intResult As Integer
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlCommand = New SqlCommand
        Try
            sqlCommand.Parameters.AddWithValue("@DocumentID", If(strDocID, ""))

            strSQL = "select importstatus from document where documentid = @DocumentID"

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            strResult = sqlCommand.ExecuteScalar

            ' A cancelled document is reported as Deleted whatever its quantities are.
            If strResult = "Deleted" Then
                getOrderStatus = "Deleted"
            Else


                ' Counts splits first, because SUM over no rows returns NULL rather than 0 and
                ' would not tell a document without splits apart from an executed one.
                strSQL = "select count(*) from SmplOrderDtls where documentid = @DocumentID"

                With sqlCommand
                    .Connection = sqlConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                End With

                intResult = sqlCommand.ExecuteScalar
                If intResult > 0 Then

                    strSQL = "select sum(pendingqty) from SmplOrderDtls where documentid = @DocumentID"

                    With sqlCommand
                        .Connection = sqlConnection
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                    End With

                    intResult = sqlCommand.ExecuteScalar
                    ' Nothing pending on any split, e.g. ordered 10 and pending 0, means Executed.
                    If intResult = 0 Then
                        getOrderStatus = "Executed"
                    Else
                        ' A positive difference means some quantity has been executed while some
                        ' is still pending: ordered 10 with pending 4 gives 6, which is Partly
                        ' Executed, while pending 10 gives 0, which is Pending.
                        strSQL = "select sum(orderdtlsqty) - sum(pendingqty) from SmplOrderDtls where documentid = @DocumentID"

                        With sqlCommand
                            .Connection = sqlConnection
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                        End With

                        intResult = sqlCommand.ExecuteScalar
                        If intResult = 0 Then
                            getOrderStatus = "Pending"
                        Else
                            getOrderStatus = "Partly Executed"
                        End If
                    End If
                Else
                    ' Documents that have a header but no split rows get this fixed text.
                    getOrderStatus = "Sorry"
                End If
            End If

        Catch ex As Exception
            getOrderStatus = ""
            exError = ex
        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        sqlCommand = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)

        End If
        exError = Nothing

    End Function

    ''' <summary>
    ''' Returns one row per marketing hierarchy position used by a document's splits, with whoever
    ''' currently holds that position, their manager, the location, the line of business and the
    ''' designation. Optionally the result is restricted to one company.
    ''' </summary>
    Public Function getEmployee(ByVal strCompCode As String, ByVal getDocumentID As String) As DataSet
        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlCommand As SqlCommand
        Dim oDataSet As New DataSet
        Dim sqlDataAdapter As SqlDataAdapter
        Dim dstResult As DataSet
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlCommand = New SqlCommand
        sqlDataAdapter = New SqlDataAdapter
        Try
            strSQL = ""
            ' Employee details are left-joined through SalesHierarchyID, so a position nobody
            ' holds still appears, with NULL employee fields and VACANT as both manager name and
            ' manager ID. DISTINCT removes repeats caused by several products sharing a position.
            ' LocationID and LobID are cast to varchar so that they come back as text columns.
            strSQL = strSQL & " select distinct cmsEmployeeDetails.EmployeeID, SmplOrderDtls.MarketinghierarchyID, " & _
                            " cmsMarketingHierarchy.MarketingHierarchyCode, " & _
                            " cmsMarketingHierarchy.HierarchyPath, cast(Document.LocationID as varchar(100)) as LocationID, " & _
                            " isnull(cmsEmployeeDetails.ReportingTo,'VACANT') as ReportingToID, " & _
                            " comLocMstr.Name as locationName, comLineOfBusiness.LOBName, cmsMarketingHierarchy.MarketingHierarchyName, " & _
                            " cmsEmployee.EmployeeName, isnull(e1.EmployeeName,'VACANT') as ReportingTo, cmscode.Code as Designation, " & _
                            " cast(SmplOrder.LobID as varchar(100)) as LobID from SmplOrderDtls " & _
                            " inner join cmsMarketingHierarchy on cmsmarketinghierarchy.marketinghierarchyid = SmplOrderDtls.MarketingHierarchyID" & _
                            " left outer join cmsEmployeeDetails on cmsEmployeeDetails.SalesHierarchyID = SmplOrderDtls.MarketingHierarchyID " & _
                            " left outer join cmsEmployee on cmsEmployee.EmployeeID = cmsEmployeeDetails.employeeid" & _
                            " left outer join cmsEmployee e1 on cmsEmployeeDetails.ReportingTo = e1.EmployeeID " & _
                            " inner join smplorder on SmplOrder.documentid = SmplOrderDtls.DocumentID and smplorder.productID = SmplOrderDtls.productID" & _
                            " inner join comLineOfBusiness on SmplOrder.LOBID = comLineOfBusiness.LOBID " & _
                            " inner join document on SmplOrder.documentid = document.DocumentID" & _
                            " inner join comLocMstr on Document.LocationID = comLocMstr.LocationID " & _
                            " inner join cmsmarketingattribute on cmsMarketingAttribute.marketingattributeid = cmsMarketingHierarchy.marketingattributeid" & _
                            " inner join cmscode on cmsMarketingAttribute.desigid = cmscode.CodeID"
            strSQL = strSQL & " where SmplOrderDtls.DocumentID = @DocumentID"
            sqlCommand.Parameters.AddWithValue("@DocumentID", If(getDocumentID, ""))

            ' The company filter and its parameter are added together, only when a company code is
            ' given.
            If strCompCode <> "" Then
                strSQL = strSQL & " And Document.CompanyID = @CompCode"
                sqlCommand.Parameters.AddWithValue("@CompCode", strCompCode)
            End If

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(oDataSet, "Employee")

            dstResult = oDataSet

        Catch ex As Exception
            dstResult = Nothing
            exError = ex
        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        sqlCommand = Nothing
        oDataSet = Nothing
        sqlDataAdapter = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)

        End If
        exError = Nothing

        Return dstResult
    End Function

    ''' <summary>
    ''' Returns the latest DocumentDate recorded in Counters for a company and location. When there
    ''' is no matching row the aggregate is NULL and the default Date value (Date.MinValue) is
    ''' returned.
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As Date
        Dim strSQL As String
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim sqlCommand As New SqlCommand
        Dim ObjDBAccess As DataBaseAccessSystem
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        Dim sqlDataReader As SqlDataReader = Nothing
        Dim dtDocDat As Date

        Try
            ' MAX without GROUP BY always yields exactly one row, so the read loop below runs once
            ' and exits.
            strSQL = " Select max(DocumentDate) as DocumentDate from Counters where"
            strSQL = strSQL & " Counters.CompanyID = @CompanyID"
            strSQL = strSQL & " And Counters.LocationID = @LocationID"
            sqlCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            sqlCommand.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            With sqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = sqlConnection
                sqlDataReader = sqlCommand.ExecuteReader
            End With

            While sqlDataReader.Read()
                ' A NULL maximum becomes Nothing, which converts to the default Date when
                ' assigned.
                dtDocDat = IIf(IsDBNull(sqlDataReader.Item("DocumentDate")), Nothing, sqlDataReader.Item("DocumentDate"))
                Exit While

            End While
            sqlDataReader.Close()
            sqlCommand = Nothing
        Catch ex As Exception
            If sqlDataReader IsNot Nothing Then
                sqlDataReader.Close()
            End If
            sqlCommand = Nothing
            exError = ex

        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()

        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)
        End If
        exError = Nothing

        Return dtDocDat
    End Function

    ''' <summary>
    ''' Collects products for the chosen lines of business into table getProduct. Each row of
    ''' lobtable must provide both lobcode and lobid. The first line flagged as cross-LOB replaces
    ''' everything gathered so far with all of the company's products and stops the loop; otherwise
    ''' each line's own products are appended. An empty lobtable returns a DataSet with no
    ''' getProduct table at all.
    ''' </summary>
    Public Function getProductsForDivisions(ByVal lobtable As DataTable, ByVal strCompCode As String) As DataSet
        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlCommand As SqlCommand
        Dim DS As DataSet
        Dim strResult As String
        Dim sqlDataAdapter As SqlDataAdapter
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlCommand = New SqlCommand
        sqlDataAdapter = New SqlDataAdapter
        DS = New DataSet
        Try
            ' Worked case: rows A (flag N) then B (flag Y). A appends A's products, then B clears
            ' them, loads every company product and ends the loop. If no row is flagged Y, the
            ' result is the concatenation of each line's products, each batch sorted by name but
            ' not sorted overall.
            For intR As Integer = 0 To lobtable.Rows.Count - 1
                ' Parameters are cleared on every pass because both branches add @CompCode and the
                ' else branch also adds @LobID.
                sqlCommand.Parameters.Clear()
                strSQL = "select accross_lob as YN from comlineofbusiness"
                strSQL = strSQL & " where lobcode = @LobCode"
                sqlCommand.Parameters.AddWithValue("@LobCode", lobtable.Rows(intR)("lobcode").ToString)

                With sqlCommand
                    .Connection = sqlConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                End With

                ' The cross-LOB flag is looked up by code. A code with no match returns Nothing,
                ' which VB compares as an empty string, so that line takes the per-line branch.
                strResult = sqlCommand.ExecuteScalar
                If strResult = "Y" Then
                    ' DataSet table lookup ignores case, so this finds the table filled below as
                    ' getProduct; clearing it keeps rows from earlier lines out of the
                    ' company-wide list.
                    If Not (DS Is Nothing) And DS.Tables.Contains("getproduct") Then
                        DS.Tables("getProduct").Clear()
                    End If
                    strSQL = " Select ProductID,Code as ProductCode,Name as ProductName, L.LOBID,L.LOBNAME as Team from Product "
                    strSQL = strSQL & " Inner Join ComLineOFBusiness L on  L.LOBID = Product.LOBID where"
                    strSQL = strSQL & " L.CompanyID = @CompCode order by name"
                    sqlCommand.Parameters.AddWithValue("@CompCode", If(strCompCode, ""))

                    With sqlCommand
                        .Connection = sqlConnection
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                    End With

                    sqlDataAdapter.SelectCommand = sqlCommand
                    sqlDataAdapter.Fill(DS, "getProduct")
                    ' Once every company product is loaded, further lines could only add
                    ' duplicates, so the loop stops here.
                    Exit For

                Else
                    strSQL = " Select ProductID,Code as ProductCode,Name as ProductName, L.LOBID,L.LOBNAME as Team from Product "
                    strSQL = strSQL & " Inner Join ComLineOFBusiness L on  L.LOBID = Product.LOBID where l.lobid = @LobID"
                    strSQL = strSQL & " and L.CompanyID = @CompCode order by name"
                    sqlCommand.Parameters.AddWithValue("@LobID", lobtable.Rows(intR)("lobid").ToString)
                    sqlCommand.Parameters.AddWithValue("@CompCode", If(strCompCode, ""))

                    With sqlCommand
                        .Connection = sqlConnection
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                    End With

                    sqlDataAdapter.SelectCommand = sqlCommand
                    ' Filling an existing table without a primary key appends rows, so products
                    ' from successive lines accumulate in the one table.
                    sqlDataAdapter.Fill(DS, "getProduct")
                End If

            Next

            ' If an exception occurs before this assignment the function result stays Nothing,
            ' although the method then throws anyway.
            getProductsForDivisions = DS

        Catch ex As Exception
            exError = ex
        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        sqlCommand = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)
        End If

        exError = Nothing
    End Function

    ''' <summary>
    ''' Returns every product of the company, sorted by name, in table getProduct, the same shape
    ''' and table name that getProductsForDivisions uses for its cross-LOB case.
    ''' </summary>
    Public Function getProducts(ByVal strCompCode As String) As DataSet
        Dim strSQL As String = ""
        Dim exError As Exception = Nothing
        Dim sqlConnection As SqlConnection
        Dim ObjDBAccess As DataBaseAccessSystem
        Dim sqlCommand As SqlCommand
        Dim DS As DataSet
        Dim sqlDataAdapter As SqlDataAdapter
        ObjDBAccess = New DataBaseAccessSystem
        sqlConnection = ObjDBAccess.dbConnection
        sqlCommand = New SqlCommand
        sqlDataAdapter = New SqlDataAdapter
        DS = New DataSet
        Try
            ' The company filter always applies; a Nothing company code is sent as an empty
            ' string, which matches only rows whose CompanyID equals it.
            strSQL = " Select ProductID,Code as ProductCode,Name as ProductName, L.LOBID,L.LOBNAME as Team from Product "
            strSQL = strSQL & " Inner Join ComLineOFBusiness L on  L.LOBID = Product.LOBID where"
            strSQL = strSQL & " L.CompanyID = @CompCode order by name"
            sqlCommand.Parameters.AddWithValue("@CompCode", If(strCompCode, ""))

            With sqlCommand
                .Connection = sqlConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(DS, "getProduct")

            getProducts = DS

        Catch ex As Exception
            exError = ex
        End Try

        If sqlConnection.State = ConnectionState.Open Then
            sqlConnection.Close()
        End If

        sqlConnection = Nothing
        ObjDBAccess = Nothing
        sqlCommand = Nothing

        If exError IsNot Nothing Then
            Throw New System.ApplicationException(exError.Message + vbCrLf + TypeName(Me) + ":" + exError.TargetSite.Name)
        End If

        exError = Nothing
    End Function

End Class
