''' <summary>
''' Approves production items picked on a form: BMR stage declarations and PTN stock entries. It
''' reads header values from row 0 of the "Doc" table and one item from each row of the "Approve"
''' table. cmdView_Click loads the candidate rows, and cmdApprove_Click routes the approval by the
''' header's DOCTYPE. Each approval runs on one SqlTransaction, checks that every item is still in
''' its expected status, writes the follow-on records and commits, and only then may it email
''' through dsBMRPropose. On the BMR path GetLotNumber hands its lot text back through an instance
''' field, and the document writers pick rows through a status RowFilter on the Approve view.
''' </summary>
Public Class dsProductionRelease
    ''' <summary>
    ''' Lot text built by the most recent GetLotNumber call. ApproveBMR reads it as the ArNumber
    ''' straight after each call, so the call and the read must stay in that order, and one instance
    ''' should not serve two approvals at the same time.
    ''' </summary>
    Private mstrNewLotNumber As String
    ''' <summary>
    ''' Serial number that GetLotNumber last wrote to LotNumbers; it stays on the instance after the
    ''' call returns.
    ''' </summary>
    Private mdblCurrentLotNo As Double
    ''' <summary>
    ''' Approves BMR stage rows in one transaction. Each Approve row needs ProductionOrderStageID,
    ''' SampleQty, Status and ProductionOrderID. The Doc row needs UserName, LocationID, CompanyID,
    ''' YearID, LoginDate, LOBID, CurrencyID and DocumentDate. A stage that is no longer 'Declared'
    ''' aborts the whole batch. After commit, the ProductionOrder document IDs are emailed only when
    ''' StrEmailID is non-empty and the SampleInvoiceEmail parameter converts to True.
    ''' </summary>
    Public Function ApproveBMR(ByVal dstForm As DataSet, ByVal StrEmailID As String, ByRef Errmsg As String, ByVal gstrUserID As String) As DataSet
        Dim mdblcurrentLotnumber As Double
        Dim mthrowException As Exception
        Dim cnAdmin As SqlClient.SqlConnection
        Dim cmdTemp As New SqlClient.SqlCommand
        Dim myData As DataBaseAccessSystem
        myData = New DataBaseAccessSystem
        ' The connection must come back open, because BeginTransaction is called on it straight
        ' away and a closed SqlConnection refuses that.
        cnAdmin = myData.dbConnection
        Dim intcount As Integer
        mthrowException = Nothing
        Dim tmptrans As SqlClient.SqlTransaction
        ' This runs before the Try, so a failure here reaches the caller without the
        ' class-and-method wrapping done at the end. While this transaction is pending, SqlClient
        ' rejects any command on the connection that does not carry it, which is why every command
        ' below sets Transaction.
        tmptrans = cnAdmin.BeginTransaction

        Try

            Dim mSTRQuery As String
            Dim sStageID As String
            Dim strStoreID As String
            Dim MStandardID As String


            ' First pass, one iteration per Approve row: claim the stage, look up its batch,
            ' output product, standard and WIP store, take a new lot number and insert a
            ' ProductArWIP record. A failure in any iteration rolls back every earlier one,
            ' because they all share the single transaction.
            For intcount = 0 To dstForm.Tables("Approve").Rows.Count - 1
                Dim mrowFormStatus As DataRow
                mrowFormStatus = dstForm.Tables("Approve").Rows(intcount)

                ' The Status = 'Declared' guard makes this an optimistic check: if another user
                ' has already moved the stage on, zero rows match and the loop throws. The new
                ' Status comes from the form row, so Approved, Sampling and Rejected rows are all
                ' written by this one statement.
                mSTRQuery = " UPDATE ProductionOrderStage "
                mSTRQuery = mSTRQuery & " SET "
                mSTRQuery = mSTRQuery & " SampleQty = @SampleQty, "
                mSTRQuery = mSTRQuery & " Status = @Status,"
                mSTRQuery = mSTRQuery & " Approvedby = @Approvedby"
                mSTRQuery = mSTRQuery & " where ProductionOrderStageID = @ProductionOrderStageID and "
                mSTRQuery = mSTRQuery & " Status = 'Declared'"

                With cmdTemp
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Connection = cnAdmin
                    .Transaction = tmptrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@SampleQty", mrowFormStatus.Item("SampleQty"))
                    .Parameters.AddWithValue("@Status", mrowFormStatus.Item("Status"))
                    ' ApprovedBy is the header's UserName, the same for every row of the batch.
                    .Parameters.AddWithValue("@Approvedby", dstForm.Tables("Doc").Rows(0).Item("UserName"))
                    .Parameters.AddWithValue("@ProductionOrderStageID", mrowFormStatus.Item("ProductionOrderStageID"))
                    If .ExecuteNonQuery() = 0 Then
                        ' The item number in the message is the zero-based row index, so the first
                        ' row is reported as item 0.
                        Throw New ApplicationException("Approved Item " & intcount & " status has been changed. Please reload the form and check")
                    End If
                End With

                If mrowFormStatus.Item("Status") = "Approved" Then
                Else
                End If
                mrowFormStatus = Nothing

                'SFG Updation
                Dim strBatchNo As String
                ' BatchNo of the stage's production order. When no row matches, ExecuteScalar
                ' returns Nothing and the .ToString call throws, which rolls everything back. A
                ' NULL BatchNo comes back as DBNull, whose text is empty, and that later selects
                ' the NULL branch of the insert.
                mSTRQuery = " Select BatchNo from ProductionOrder "
                mSTRQuery = mSTRQuery & " inner join ProductionOrderStage on ProductionOrder.ProductionOrderID=ProductionOrderStage.ProductionOrderID "
                mSTRQuery = mSTRQuery & " Where ProductionOrderStageID=@ProductionOrderStageID"

                With cmdTemp
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Connection = cnAdmin
                    .Transaction = tmptrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductionOrderStageID", dstForm.Tables("Approve").Rows(intcount).Item("ProductionOrderStageID"))
                    strBatchNo = .ExecuteScalar.ToString
                End With

                ' sStageID receives the ProductID of the stage's BOM line with MovementType
                ' 'Output'. With more than one Output line for that BomStage, ExecuteScalar keeps
                ' only the first row returned, and no ORDER BY fixes which one that is.
                mSTRQuery = " Select BomStageProduct.ProductID from Document inner join ProductionOrder on Document.DocumentID=ProductionOrder.DocumentID"
                mSTRQuery = mSTRQuery & " inner join ProductionOrderStage on ProductionOrder.ProductionOrderID=ProductionOrderStage.ProductionOrderID"
                mSTRQuery = mSTRQuery & " inner join BomStageProduct on BomStageProduct.BomStageID=ProductionOrderStage.BomStageID and MovementType='Output'"
                mSTRQuery = mSTRQuery & " Where ProductionOrderStageID = @ProductionOrderStageID"

                With cmdTemp
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Connection = cnAdmin
                    .Transaction = tmptrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductionOrderStageID", dstForm.Tables("Approve").Rows(intcount).Item("ProductionOrderStageID"))
                    sStageID = .ExecuteScalar.ToString
                End With

                ' Same join as above, but it reads the Output line's StandardID. The ISNULL
                ' fallback turns a missing standard into exactly the literal that the INSERT below
                ' tests for, so that case writes NULL instead of binding @StandardID.
                mSTRQuery = " Select isNULL(BomStageProduct.StandardID,'00000000-0000-0000-0000-000000000000') as StandardID from Document inner join ProductionOrder on Document.DocumentID=ProductionOrder.DocumentID"
                mSTRQuery = mSTRQuery & " inner join ProductionOrderStage on ProductionOrder.ProductionOrderID=ProductionOrderStage.ProductionOrderID"
                mSTRQuery = mSTRQuery & " inner join BomStageProduct on BomStageProduct.BomStageID=ProductionOrderStage.BomStageID and MovementType='Output'"
                mSTRQuery = mSTRQuery & " Where ProductionOrderStageID = @ProductionOrderStageID"

                With cmdTemp
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Connection = cnAdmin
                    .Transaction = tmptrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductionOrderStageID", dstForm.Tables("Approve").Rows(intcount).Item("ProductionOrderStageID"))
                    MStandardID = .ExecuteScalar.ToString
                End With


                ' WIP store for the header location: a Store whose Type code belongs to the
                ' CodeType named 'WIP Store'. The result depends only on the Doc row, so every
                ' iteration gets the same StoreID. If nothing matches, .ToString throws and the
                ' approval is rolled back.
                mSTRQuery = " Select Storeid from Store inner join "
                mSTRQuery = mSTRQuery & " code on code.CodeID=store.Type inner join CodeType on code.CodeTypeID=CodeType.CodeTypeID"
                mSTRQuery = mSTRQuery & " Where CodeType.Name ='WIP Store' and Store.LocationID=@LocationID"
                With cmdTemp
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Connection = cnAdmin
                    .Transaction = tmptrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", dstForm.Tables("Doc").Rows(0).Item("LocationID"))
                    strStoreID = .ExecuteScalar.ToString
                End With


                Dim mrowDocApp As DataRow
                mrowDocApp = dstForm.Tables("Doc").Rows(0)

                ' Runs inside the same transaction, so the LotNumbers row it locks and bumps stays
                ' locked until commit or rollback. The product type text and ProductTypeID are
                ' fixed for this path. The lot text is not returned; it is left in
                ' mstrNewLotNumber, which the insert below reads.
                Call GetLotNumber(mrowDocApp("CompanyID"), mrowDocApp("LocationID"), "SFG", "B9B2C0C0-8383-48D2-B9F2-EEDB06AD6DD5", mrowDocApp("YearID"), mrowDocApp("LoginDate"), tmptrans, cnAdmin)
                mrowDocApp = Nothing


                Dim mrowParent As DataRow
                mrowParent = dstForm.Tables("Doc").Rows(0)

                ' Writes one ProductArWIP row per stage, always with status 'Sampling' and the
                ' form's SampleQty; ApprovedQty, AllocatedQty, WIPQty, ReserveQty and LandedRate
                ' are 0. GRNDocumentID holds the ProductionOrderStageID, which ties the record
                ' back to the stage. ApprovedDate, ExpiryDate, MfgDate, ManufacturerID and
                ' SupplierID are NULL.
                mSTRQuery = "INSERT INTO ProductArWIP(ProductArWIPID, LocationID,ProductID, "
                mSTRQuery = mSTRQuery & " StandardID, StoreID, ArNumber,ArDate,ApprovedDate, LandedRate,"
                mSTRQuery = mSTRQuery & " ExpiryDate,SamplingQty,ApprovedQty,AllocatedQty,WIPQty,ReserveQty,Status,BatchNo,MfgDate,ManufacturerID,GRNDocumentID,SupplierID)"
                mSTRQuery = mSTRQuery & " VALUES ( Newid(), "
                mSTRQuery = mSTRQuery & "@LocationID, "
                mSTRQuery = mSTRQuery & "@ProductID,"
                ' When the value is absent, a NULL literal goes into the SQL text instead of a
                ' placeholder. @StandardID and @BatchNo are still added below, and SqlClient
                ' accepts parameters that the text does not use.
                If MStandardID = "00000000-0000-0000-0000-000000000000" Then
                    mSTRQuery = mSTRQuery & "Null, "
                Else
                    mSTRQuery = mSTRQuery & "@StandardID, "
                End If
                mSTRQuery = mSTRQuery & "@StoreID,"
                mSTRQuery = mSTRQuery & "@ArNumber,  "
                mSTRQuery = mSTRQuery & "@ArDate, "
                mSTRQuery = mSTRQuery & " NULL, "
                mSTRQuery = mSTRQuery & " 0,"
                mSTRQuery = mSTRQuery & "Null , "

                mSTRQuery = mSTRQuery & "@SamplingQty,0,0,0,0,'Sampling', "
                ' A DBNull BatchNo has already become "" through ToString above, so it takes this
                ' NULL branch as well.
                If IsDBNull(strBatchNo) = True Or strBatchNo = "" Then
                    mSTRQuery = mSTRQuery & "Null, "
                Else
                    mSTRQuery = mSTRQuery & "@BatchNo,"
                End If
                mSTRQuery = mSTRQuery & "Null, "
                mSTRQuery = mSTRQuery & "Null, "
                mSTRQuery = mSTRQuery & "@GRNDocumentID,"
                mSTRQuery = mSTRQuery & "Null "
                mSTRQuery = mSTRQuery & " )"

                cmdTemp.Parameters.Clear()
                cmdTemp.Parameters.AddWithValue("@LocationID", mrowParent("LocationID"))
                cmdTemp.Parameters.AddWithValue("@ProductID", sStageID)
                cmdTemp.Parameters.AddWithValue("@StandardID", MStandardID)
                cmdTemp.Parameters.AddWithValue("@StoreID", strStoreID)
                ' If() binds an empty string when the field is Nothing, because an AddWithValue
                ' parameter whose value is Nothing counts as not supplied when the command runs.
                cmdTemp.Parameters.AddWithValue("@ArNumber", If(mstrNewLotNumber, ""))
                ' ArDate is only the date part of the header's LoginDate, not the current time.
                cmdTemp.Parameters.AddWithValue("@ArDate", CDate(mrowParent("Logindate")).Date)
                cmdTemp.Parameters.AddWithValue("@SamplingQty", dstForm.Tables("Approve").Rows(intcount).Item("SampleQty"))
                cmdTemp.Parameters.AddWithValue("@BatchNo", strBatchNo)
                cmdTemp.Parameters.AddWithValue("@GRNDocumentID", dstForm.Tables("Approve").Rows(intcount).Item("ProductionOrderStageID"))

                ' The row reference can be dropped here because the parameters already hold their
                ' values. The insert text is attached to the command only now, after all binding
                ' is done.
                mrowParent = Nothing
                With cmdTemp
                    .Connection = cnAdmin
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Transaction = tmptrans
                    .ExecuteNonQuery()
                End With
            Next


            ' Each writer is called only when its group has rows, because CreateSampleDocument
            ' throws on an empty view. The filter is state on the caller's DataSet and is left set
            ' to 'Rejected' after these steps. Rows whose Status is anything else get no document.
            dstForm.Tables("Approve").DefaultView.RowFilter = "Status = 'Sampling'"
            If dstForm.Tables("Approve").DefaultView.Count > 0 Then
                ' cmdTemp is passed so the writer reuses the connection and the pending
                ' transaction already bound to it.
                CreateSampleDocument(dstForm, cnAdmin, tmptrans, cmdTemp, gstrUserID)
            End If
            ' CreateSampleDocument writes the rows this filter leaves, so the approved rows get
            ' their own sample document.
            dstForm.Tables("Approve").DefaultView.RowFilter = "Status = 'Approved'"
            ' A batch holding both Sampling and Approved rows therefore gets two separate SPL
            ' documents, each with its own number from Get_Doc_ID.
            If dstForm.Tables("Approve").DefaultView.Count > 0 Then
                CreateSampleDocument(dstForm, cnAdmin, tmptrans, cmdTemp, gstrUserID)
            End If
            ' CreateRejectionDocument sets this same filter itself, so the filter set here only
            ' serves the emptiness check.
            dstForm.Tables("Approve").DefaultView.RowFilter = "Status = 'Rejected'"
            If dstForm.Tables("Approve").DefaultView.Count > 0 Then
                CreateRejectionDocument(dstForm, cnAdmin, tmptrans, cmdTemp, gstrUserID)
            End If

            Dim strsampleinvoice As String
            ' Read before the commit on the same connection. cmdTemp still carries the transaction
            ' and the last writer's parameters, which this query ignores. The value is kept as
            ' text and tested only after the commit.
            mSTRQuery = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"

            With cmdTemp
                .Connection = cnAdmin
                .CommandType = CommandType.Text
                .CommandText = mSTRQuery
                strsampleinvoice = .ExecuteScalar
            End With

            Dim strapprovebatch, strProdReleasedocid As String
            strapprovebatch = ""
            ' Second pass builds the mail argument: ProductionOrder DocumentIDs joined with the
            ' separator ','. IDs A, B and C give A','B','C, which is text meant to sit inside one
            ' outer pair of quotes. Two stages of the same order add the same ID twice.
            For intcount = 0 To dstForm.Tables("Approve").Rows.Count - 1
                Dim mrowFormStatus As DataRow
                mrowFormStatus = dstForm.Tables("Approve").Rows(intcount)

                mSTRQuery = " Select Documentid from ProductionOrder"
                mSTRQuery = mSTRQuery & " where ProductionOrderID = @ProductionOrderID"
                With cmdTemp
                    .Connection = cnAdmin
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Parameters.Clear()
                    ' cmdTemp keeps the transaction set earlier, which the pending transaction
                    ' requires. ProductionOrderID comes straight from the row, as supplied by the
                    ' BMR view.
                    .Parameters.AddWithValue("@ProductionOrderID", mrowFormStatus.Item("ProductionOrderID"))
                    strProdReleasedocid = .ExecuteScalar.ToString
                End With
                If Not strapprovebatch = "" Then
                    strapprovebatch = strapprovebatch & "','" & strProdReleasedocid
                Else
                    strapprovebatch = strProdReleasedocid
                End If
                mrowFormStatus = Nothing
            Next
            ' The commit comes before the email. Clearing tmptrans makes a mail failure skip the
            ' rollback in the Catch, but such a failure is still rethrown to the caller even
            ' though the approval is already saved.
            tmptrans.Commit()
            tmptrans = Nothing

            ' An empty StrEmailID skips mailing entirely, and this method then leaves Errmsg as it
            ' was.
            If Not StrEmailID = "" Then
                Dim strAction As String = "PrdApprove"
                Dim dsBMRPro As dsBMRPropose
                ' strsampleinvoice is compared with a Boolean, so its text is converted first.
                ' Only text that converts to True sends the mail, and text that cannot be
                ' converted throws after the commit.
                If strsampleinvoice = True Then
                    dsBMRPro = New dsBMRPropose()
                    ' Errmsg is passed by reference, so whatever the mailer writes into it reaches
                    ' this method's caller.
                    dsBMRPro.Email(strapprovebatch, StrEmailID, strAction, Errmsg)
                End If
            End If
            tmptrans = Nothing

        Catch Ex As Exception
            ' Rolls back only when the failure came before the commit; after the commit tmptrans
            ' is Nothing.
            If Not tmptrans Is Nothing Then
                tmptrans.Rollback()
                tmptrans = Nothing
            End If
            mthrowException = Ex
        End Try

        ' Runs after the Catch, so the connection is closed on success and after a caught failure
        ' alike.
        If cnAdmin.State = ConnectionState.Open Then cnAdmin.Close()
        cnAdmin = Nothing
        myData = Nothing
        cmdTemp = Nothing

        If Not mthrowException Is Nothing Then
            ' The new exception carries the original message plus the class name and the failing
            ' method from TargetSite; the original exception is not attached as InnerException.
            Throw New ApplicationException(mthrowException.Message & vbNewLine & TypeName(Me) & ":" & mthrowException.TargetSite.Name)
        End If

        mthrowException = Nothing
    End Function

    ''' <summary>
    ''' Takes the next serial from LotNumbers for the key of company, location, product type,
    ''' location prefix and calendar year. It writes the serial back, keeps it in mdblCurrentLotNo
    ''' and builds the lot text into mstrNewLotNumber. It uses the caller's open connection and
    ''' transaction and wraps any failure in an ApplicationException.
    ''' </summary>
    Public Sub GetLotNumber(ByVal strCompanyID As String, ByVal strLocationID As String, ByVal strProductType As String, ByVal strProductTypeID As String, ByVal strYearID As String, ByVal dtDocumentDate As Date, ByVal sqltrans As SqlClient.SqlTransaction, ByVal ObjConn As SqlClient.SqlConnection)
        Dim strLotPrefix As String
        Dim strPTypePrefix As String
        Dim strFinYear As String
        Dim mdblLastLotNo As Double
        Dim mstrLotNo As String
        Dim mstrSQLQuery As String
        Dim strInsertSQL As String
        Dim dsLotSet As New DataSet
        Dim dsTempLotSet As New DataSet
        Dim mintYear As Integer
        Dim mrcvException As Exception = Nothing
        Dim da As New SqlClient.SqlDataAdapter
        Dim cmd As New SqlClient.SqlCommand
        Try

            'Get Location Data
            mstrSQLQuery = " Select ISNULL(LotNoPrefix, 'L' ) as LotNoPrefix From comLocMstr Where LocationID = @LocationID"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = mstrSQLQuery
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", strLocationID)
            End With


            ' cmd.Connection was just set to ObjConn, so this Fill runs whenever a connection
            ' object was passed; the adapter leaves an already open connection open.
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(dsTempLotSet, "Loc")
            End If

            ' Tables(0) is the 'Loc' table, because it was the first table filled into
            ' dsTempLotSet.
            If dsTempLotSet.Tables(0).Rows.Count > 0 Then
                If Not Trim(dsTempLotSet.Tables(0).Rows(0).Item("LotNoPrefix")) = "" Then
                    strLotPrefix = Trim(dsTempLotSet.Tables(0).Rows(0).Item("LotNoPrefix"))
                Else
                    strLotPrefix = ""
                End If
            End If

            'Get Production Order Type
            mstrSQLQuery = " Select Prefix From ProductType Where ProductTypeID = @ProductTypeID"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = mstrSQLQuery
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductTypeID", strProductTypeID)
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                ' Filled into the same DataSet under its own table name, next to 'Loc'.
                da.Fill(dsTempLotSet, "PType")
            End If

            ' With no ProductType row, strPTypePrefix stays Nothing and that part of the lot text
            ' becomes empty through Trim.
            If dsTempLotSet.Tables("PType").Rows.Count > 0 Then
                strPTypePrefix = dsTempLotSet.Tables("PType").Rows(0).Item("Prefix")
            End If

            'Get Financial Year
            mstrSQLQuery = " Select * From comYearMstr Where YearPK = @YearID " & _
                            "And LocationID = @LocationID"
            With cmd
                .CommandType = CommandType.Text
                .CommandText = mstrSQLQuery
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@YearID", strYearID)
                .Parameters.AddWithValue("@LocationID", strLocationID)
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(dsTempLotSet, "YrMstr")
            End If
            ' Without a comYearMstr row strFinYear is not set here; the assignment just below sets
            ' it in either case.
            If dsTempLotSet.Tables("YrMstr").Rows.Count > 0 Then
                strFinYear = Mid(Trim(dsTempLotSet.Tables("YrMstr").Rows(0).Item("FinYear")), 3, 2)
            End If

            ' The calendar year of dtDocumentDate replaces the FinYear slice, so both the counter
            ' key and the lot text use the document date's four-digit year.
            mintYear = Year(dtDocumentDate)
            strFinYear = mintYear.ToString


            ' UPDLOCK with HOLDLOCK keeps the matched counter row, or the empty key range, locked
            ' until the caller's transaction ends. Two approvals for the same key therefore cannot
            ' read the same SerialNumber.
            mstrSQLQuery = " SELECT * FROM LotNumbers WITH (UPDLOCK, HOLDLOCK) "
            mstrSQLQuery = mstrSQLQuery & " WHERE CompanyID = @CompanyID"
            mstrSQLQuery = mstrSQLQuery & " AND LocationID = @LocationID"
            mstrSQLQuery = mstrSQLQuery & " AND ProductTypeID = @ProductTypeID"
            mstrSQLQuery = mstrSQLQuery & " AND LocationPrefix = @LocationPrefix"
            mstrSQLQuery = mstrSQLQuery & " AND Year = @Year"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = mstrSQLQuery
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", strCompanyID)
                .Parameters.AddWithValue("@LocationID", strLocationID)
                .Parameters.AddWithValue("@ProductTypeID", strProductTypeID)
                .Parameters.AddWithValue("@LocationPrefix", Trim(strLotPrefix))
                .Parameters.AddWithValue("@Year", strFinYear)
            End With

            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(dsLotSet, "LotNo")
            End If

            ' First lot for this key: a counter row is created with SerialNumber 0, so the first
            ' lot number is 1.
            If dsLotSet.Tables("LotNo").Rows.Count = 0 Then
                strInsertSQL = ""
                strInsertSQL = " insert into LotNumbers "
                strInsertSQL = strInsertSQL & " ( LotNumberID, CompanyID, LocationID, ProductType, ProductTypeID, SerialNumber, YearID, DocumentDate, LocationPrefix, Year)"
                strInsertSQL = strInsertSQL & " values ( "
                strInsertSQL = strInsertSQL & " NewID(), "
                strInsertSQL = strInsertSQL & " @CompanyID, "
                strInsertSQL = strInsertSQL & " @LocationID, "
                strInsertSQL = strInsertSQL & " @ProductType, "
                strInsertSQL = strInsertSQL & " @ProductTypeID, "
                strInsertSQL = strInsertSQL & " 0 "
                strInsertSQL = strInsertSQL & " ,@YearID"
                strInsertSQL = strInsertSQL & " ,@DocumentDate"
                strInsertSQL = strInsertSQL & " ,@LocationPrefix "
                strInsertSQL = strInsertSQL & " ,@Year "
                strInsertSQL = strInsertSQL & ") "
                With cmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strInsertSQL
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CompanyID", strCompanyID)
                    .Parameters.AddWithValue("@LocationID", strLocationID)
                    .Parameters.AddWithValue("@ProductType", If(strProductType, ""))
                    .Parameters.AddWithValue("@ProductTypeID", strProductTypeID)
                    .Parameters.AddWithValue("@YearID", strYearID)
                    .Parameters.AddWithValue("@DocumentDate", dtDocumentDate.Date)
                    .Parameters.AddWithValue("@LocationPrefix", Trim(strLotPrefix))
                    .Parameters.AddWithValue("@Year", Trim(strFinYear))
                    .ExecuteNonQuery()
                End With
                mdblLastLotNo = 0
                mdblCurrentLotNo = mdblLastLotNo + 1
            Else
                ' Val parses the stored SerialNumber; for example, a stored 41 gives a current lot
                ' of 42.
                mdblLastLotNo = Val(dsLotSet.Tables("LotNo").Rows(0).Item("SerialNumber"))
                mdblCurrentLotNo = mdblLastLotNo + 1
            End If

            ' mstrLotNo is the serial as text and is used only for its length in the padding
            ' below.
            mstrLotNo = mdblCurrentLotNo

            strInsertSQL = ""
            ' Writes the new serial back. This UPDATE matches on YearID rather than on
            ' LocationPrefix and Year, so it sets every counter row that shares the company,
            ' location, product type and YearID.
            strInsertSQL = strInsertSQL & "Update LotNumbers set SerialNumber = @SerialNumber, "
            strInsertSQL = strInsertSQL & "DocumentDate = @DocumentDate"

            strInsertSQL = strInsertSQL & " WHERE CompanyID = @CompanyID"
            strInsertSQL = strInsertSQL & " AND LocationID = @LocationID"
            strInsertSQL = strInsertSQL & " AND ProductTypeID = @ProductTypeID"
            strInsertSQL = strInsertSQL & " AND YearID = @YearID"

            With cmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strInsertSQL
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@SerialNumber", mdblCurrentLotNo)
                .Parameters.AddWithValue("@DocumentDate", dtDocumentDate.Date)
                .Parameters.AddWithValue("@CompanyID", strCompanyID)
                .Parameters.AddWithValue("@LocationID", strLocationID)
                .Parameters.AddWithValue("@ProductTypeID", strProductTypeID)
                .Parameters.AddWithValue("@YearID", strYearID)
                .ExecuteNonQuery()
            End With

            ' Serials of four or more digits are appended unpadded, with no dash before them.
            ' Shorter serials are padded to four digits after an extra dash. With lot prefix L,
            ' type prefix SF and year text Y, serial 7 gives LY-SF-0007, because Left("0000", 3)
            ' is 000. Serial 1234 gives LY-SF1234.
            If Len(Trim(mstrLotNo)) > 3 Then
                mstrNewLotNumber = Trim(strLotPrefix) & Trim(strFinYear) & "-" & Trim(strPTypePrefix) & mdblCurrentLotNo
            Else
                mstrNewLotNumber = Trim(strLotPrefix) & Trim(strFinYear) & "-" & Trim(strPTypePrefix) & "-" & Left(Trim("0000"), 4 - Len(mstrLotNo)) & mdblCurrentLotNo
            End If
        Catch Ex As Exception
            mrcvException = Ex
        End Try

        ' Wrapped like the public methods. The caller's Catch then rolls back the shared
        ' transaction, including the counter insert or update.
        If Not mrcvException Is Nothing Then
            Throw New ApplicationException(mrcvException.Message & vbNewLine & TypeName(Me) & ":" & mrcvException.TargetSite.Name)
        End If
        mrcvException = Nothing
    End Sub
    ''' <summary>
    ''' Routes by the header's DOCTYPE. Exactly "BMR" goes to ApproveBMR together with the user ID.
    ''' Any other value, not only "PTN", goes to ApprovePTN, which takes no user ID.
    ''' </summary>
    Public Function cmdApprove_Click(ByVal dstForm As DataSet, ByVal StrEmailID As String, ByRef Errmsg As String, ByVal gstrUserID As String) As DataSet
        If dstForm.Tables("Doc").Rows(0).Item("DOCTYPE") = "BMR" Then
            ApproveBMR(dstForm, StrEmailID, Errmsg, gstrUserID)
        Else
            ApprovePTN(dstForm, StrEmailID, Errmsg)
        End If
    End Function


    ''' <summary>
    ''' Approves PTN stock entries in one transaction; each Approve row needs StockID, ProductArID,
    ''' Status and Quantity. A Stock row that is no longer 'New' aborts the batch. Otherwise the row
    ''' is marked 'Updated' and posted, and its ProductAr record takes the form's Status with
    ''' ApprovedQty set to the form's Quantity.
    ''' </summary>
    Public Function ApprovePTN(ByVal dstForm As DataSet, ByVal StrEmailID As String, ByRef Errmsg As String) As DataSet
        Dim mthrowException As Exception
        Dim cnAdmin As SqlClient.SqlConnection
        Dim cmdTemp As New SqlClient.SqlCommand
        Dim myData As DataBaseAccessSystem
        myData = New DataBaseAccessSystem
        cnAdmin = myData.dbConnection
        Dim intcount As Integer
        mthrowException = Nothing
        Dim tmptrans As SqlClient.SqlTransaction
        ' Begun before the Try as in ApproveBMR, so a failure here is not wrapped.
        tmptrans = cnAdmin.BeginTransaction

        Try

            Dim rowsaffected As Integer
            Dim strapprovebatch As String
            Dim strsampleinvoice, strDocno As String
            strapprovebatch = ""
            Dim mSTRQuery As String
            For intcount = 0 To dstForm.Tables("Approve").Rows.Count - 1
                Dim mrowFormStatus As DataRow
                mrowFormStatus = dstForm.Tables("Approve").Rows(intcount)

                ' The Status = 'New' guard detects items that another user has already posted.
                ' Zero updated rows throws, with the zero-based row index in the message.
                mSTRQuery = " UPDATE Stock  "
                mSTRQuery = mSTRQuery & " SET "
                mSTRQuery = mSTRQuery & " Status = 'Updated',IsPosted=1"
                mSTRQuery = mSTRQuery & " where StockID = @StockID and "
                mSTRQuery = mSTRQuery & " Status = 'New'"

                With cmdTemp
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Connection = cnAdmin
                    .Transaction = tmptrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@StockID", mrowFormStatus.Item("StockID"))
                    If .ExecuteNonQuery = 0 Then
                        Throw New ApplicationException("Approved Item " & intcount & " status has been changed. Please reload the form and check")
                    End If
                End With


                ' Unlike the Stock update, a ProductAr row that is no longer 'New' is simply left
                ' unchanged; rowsaffected is read and the batch carries on.
                mSTRQuery = " UPDATE ProductAr  "
                mSTRQuery = mSTRQuery & " SET "
                mSTRQuery = mSTRQuery & " Status = @Status,"
                mSTRQuery = mSTRQuery & " ApprovedQty = @ApprovedQty "
                mSTRQuery = mSTRQuery & " where ProductArID = @ProductArID and "
                mSTRQuery = mSTRQuery & " Status = 'New'"

                With cmdTemp
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Connection = cnAdmin
                    .Transaction = tmptrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@Status", mrowFormStatus.Item("Status"))
                    .Parameters.AddWithValue("@ApprovedQty", mrowFormStatus.Item("Quantity"))
                    .Parameters.AddWithValue("@ProductArID", mrowFormStatus.Item("ProductArID"))
                    rowsaffected = .ExecuteNonQuery()

                End With

                ' Document of the posted stock row, collected for the mail. cmdTemp keeps the
                ' transaction set above, which the pending transaction requires.
                mSTRQuery = " Select Documentid from Stock"
                mSTRQuery = mSTRQuery & " where StockID = @StockID"

                With cmdTemp
                    .Connection = cnAdmin
                    .CommandType = CommandType.Text
                    .CommandText = mSTRQuery
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@StockID", mrowFormStatus.Item("StockID").ToString)
                    strDocno = .ExecuteScalar.ToString
                End With
                ' Same quote-separated list as in ApproveBMR. Lines from one PTN document repeat
                ' that document's ID.
                If Not strapprovebatch = "" Then
                    strapprovebatch = strapprovebatch & "','" & strDocno
                Else
                    strapprovebatch = strDocno
                End If
                mrowFormStatus = Nothing
            Next


            mSTRQuery = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"

            With cmdTemp
                .Connection = cnAdmin
                .CommandType = CommandType.Text
                .CommandText = mSTRQuery
                ' Clears the stock parameters left from the loop; this query has none.
                .Parameters.Clear()
                strsampleinvoice = .ExecuteScalar
            End With

            ' Committed before the optional email, so a mail failure is rethrown to the caller but
            ' cannot undo the approval.
            tmptrans.Commit()
            tmptrans = Nothing

            ''Email Function
            If Not StrEmailID = "" Then
                Dim strAction As String = "PTNApprove"
                Dim dsBMRPro As dsBMRPropose
                ' Mailing depends on the SampleInvoiceEmail text converting to True; the action
                ' name passed tells the mailer that this is a PTN approval.
                If strsampleinvoice = True Then
                    dsBMRPro = New dsBMRPropose()
                    dsBMRPro.Email(strapprovebatch, StrEmailID, strAction, Errmsg)
                End If
            End If
            tmptrans = Nothing

        Catch Ex As Exception
            ' Rolls back only if the commit has not happened yet.
            If Not tmptrans Is Nothing Then
                tmptrans.Rollback()
                tmptrans = Nothing
            End If
            mthrowException = Ex
        End Try

        ' Reached on both success and caught failure; the connection opened by
        ' DataBaseAccessSystem is closed here.
        If cnAdmin.State = ConnectionState.Open Then cnAdmin.Close()
        cnAdmin = Nothing
        myData = Nothing
        cmdTemp = Nothing

        If Not mthrowException Is Nothing Then
            ' Same wrapping as ApproveBMR: message, class name and failing method.
            Throw New ApplicationException(mthrowException.Message & vbNewLine & TypeName(Me) & ":" & mthrowException.TargetSite.Name)
        End If

        mthrowException = Nothing
    End Function

    ''' <summary>
    ''' Writes one SPL Document and, for each Approve row with Status 'Approved', a Stock line
    ''' copied from that row's source stock line, with OutQuantity set to SampleQty. It runs inside
    ''' the caller's transaction, sets the view filter itself and leaves it on 'Approved'.
    ''' </summary>
    Private Sub CreateSampleDocumentPTN(ByVal dstData As DataSet, ByVal ObjConn As SqlClient.SqlConnection, ByVal sqltrans As SqlClient.SqlTransaction, ByVal sqlcmd As SqlClient.SqlCommand, ByVal gstrUserID As String)
        Dim mData As dsMiscelleanous
        mData = New dsMiscelleanous
        Dim mrcvException As Exception = Nothing
        Dim intID As Integer
        Dim strSQLQuery, strDocumentID, strDocumentType As String
        Dim intRowCount As Integer

        Try
            ''Document
            sqlcmd.CommandText = "Select cast(NewID() as varchar(50))"
            strDocumentID = sqlcmd.ExecuteScalar
            Dim mrowMain As DataRow = dstData.Tables("Doc").Rows(0)
            strDocumentType = "SPL"
            ' Get_Doc_ID receives the same connection and transaction. Its integer result becomes
            ' DocumentNumber and is placed into the SQL text as a literal rather than as a
            ' parameter.
            intID = mData.Get_Doc_ID(ObjConn, sqltrans, _
                                    mrowMain("CompanyID"), mrowMain("LocationID"), _
                                    strDocumentType, mrowMain("YearID"), _
                                    mrowMain("LoginDate"), "", _
                                    "", "")
            strSQLQuery = ""
            ' PreparedBy and ApprovedBy both take UserName, PreparedDate and ApprovedDate both
            ' take the LoginDate date, and ExchangeRate is fixed at 1.
            strSQLQuery = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
            strSQLQuery = strSQLQuery & " ,DocumentDate,DocumentNumber, CurrencyID, ExchangeRate, PreparedBy, "
            strSQLQuery = strSQLQuery & " PreparedDate, ApprovedBy, ApprovedDate, CreatedBy) VALUES("

            strSQLQuery = strSQLQuery & " @DocumentID, "
            strSQLQuery = strSQLQuery & " @CompanyID,"
            strSQLQuery = strSQLQuery & " @LocationID,"
            strSQLQuery = strSQLQuery & " @LOBID,"
            strSQLQuery = strSQLQuery & " @YearID,"
            strSQLQuery = strSQLQuery & " @DocumentType,"

            strSQLQuery = strSQLQuery & " @DocumentDate, "
            strSQLQuery = strSQLQuery & " " & intID
            strSQLQuery = strSQLQuery & ", @CurrencyID, 1 "
            strSQLQuery = strSQLQuery & ", @UserName"
            strSQLQuery = strSQLQuery & ", @DocumentDate"

            strSQLQuery = strSQLQuery & ", @UserName"
            strSQLQuery = strSQLQuery & ", @DocumentDate"
            strSQLQuery = strSQLQuery & ", @CreatedBy"

            strSQLQuery = strSQLQuery & " )"

            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
            sqlcmd.Parameters.AddWithValue("@CompanyID", mrowMain("CompanyID"))
            sqlcmd.Parameters.AddWithValue("@LocationID", mrowMain("LocationID"))
            sqlcmd.Parameters.AddWithValue("@LOBID", mrowMain("LOBID"))
            sqlcmd.Parameters.AddWithValue("@YearID", mrowMain("YearID"))
            sqlcmd.Parameters.AddWithValue("@DocumentType", strDocumentType)
            sqlcmd.Parameters.AddWithValue("@DocumentDate", CDate(mrowMain("LoginDate")).Date)
            sqlcmd.Parameters.AddWithValue("@CurrencyID", mrowMain("CurrencyID"))
            sqlcmd.Parameters.AddWithValue("@UserName", mrowMain("UserName"))
            sqlcmd.Parameters.AddWithValue("@CreatedBy", If(gstrUserID, ""))

            mrowMain = Nothing
            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With

            ' The Document is already inserted when this check throws, so an empty group relies on
            ' the caller rolling back the transaction.
            dstData.Tables("Approve").DefaultView.RowFilter = "Status = 'Approved'"
            If dstData.Tables("Approve").DefaultView.Count = 0 Then
                Throw New ApplicationException("Error while creating sampling document")
            End If

            ' Iterates the filtered view, so only 'Approved' rows become stock lines.
            For intRowCount = 0 To dstData.Tables("Approve").DefaultView.Count - 1
                Dim mrowChild As DataRowView = dstData.Tables("Approve").DefaultView(intRowCount)

                ' INSERT ... SELECT copies product, AR, store, account, standard, batch,
                ' InQuantity and Cost from the source stock line; only OutQuantity comes from the
                ' form. A StockID with no matching row inserts nothing and raises no error.
                strSQLQuery = " INSERT INTO Stock (StockID,DocumentID,ProductID, productArID, StoreID,AccountID, "
                strSQLQuery &= " StandardID,Batch,InQuantity, OutQuantity, Source,Status, isPosted,Cost)"
                strSQLQuery &= " select "
                strSQLQuery &= " newid(), @DocumentID,ProductID, "
                strSQLQuery &= " productArID, "
                strSQLQuery &= " StoreID, "
                strSQLQuery &= " AccountID, "
                strSQLQuery &= " StandardID,Batch,InQuantity, @OutQuantity, "
                strSQLQuery &= " 'S', 'Updated', 1 , Cost from stock where stockid =@StockID"

                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
                sqlcmd.Parameters.AddWithValue("@OutQuantity", mrowChild.Item("SampleQty"))
                sqlcmd.Parameters.AddWithValue("@StockID", mrowChild.Item("StockID"))
                mrowChild = Nothing

                With sqlcmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With
            Next intRowCount
        Catch Ex As Exception
            mrcvException = Ex
        End Try

        ' Any failure is wrapped and rethrown so that the caller's Catch can roll back the shared
        ' transaction.
        mData = Nothing

        If Not mrcvException Is Nothing Then
            Throw New ApplicationException(mrcvException.Message & vbNewLine & TypeName(Me) & ":" & mrcvException.TargetSite.Name)
        End If

        mrcvException = Nothing

    End Sub

    ''' <summary>
    ''' Writes one SPL Document, then an out-only StockWip entry of SampleQty for each row of
    ''' the Approve view as the caller filtered it ('Sampling' or 'Approved'), against the next BOM
    ''' stage. It runs inside the caller's transaction. The Document is inserted before the row
    ''' check, so an empty view throws and the caller's rollback removes the Document.
    ''' </summary>
    Private Sub CreateSampleDocument(ByVal dstData As DataSet, ByVal ObjConn As SqlClient.SqlConnection, ByVal sqltrans As SqlClient.SqlTransaction, ByVal sqlcmd As SqlClient.SqlCommand, ByVal gstrUserID As String)
        Dim mData As dsMiscelleanous
        mData = New dsMiscelleanous
        Dim mrcvException As Exception = Nothing
        Dim intID As Integer
        Dim strSQLQuery, strDocumentID, strDocumentType As String
        Dim intRowCount As Integer

        Try
            ''Document
            sqlcmd.CommandText = "Select cast(NewID() as varchar(50))"
            ' As in the PTN variant, this runs on the command exactly as the caller left it bound.
            strDocumentID = sqlcmd.ExecuteScalar
            Dim mrowMain As DataRow = dstData.Tables("Doc").Rows(0)
            strDocumentType = "SPL"
            ' Each call asks for a fresh number, so every SPL document written in one approval
            ' gets its own DocumentNumber.
            intID = mData.Get_Doc_ID(ObjConn, sqltrans, _
                                    mrowMain("CompanyID"), mrowMain("LocationID"), _
                                    strDocumentType, mrowMain("YearID"), _
                                    mrowMain("LoginDate"), "", _
                                    "", "")
            strSQLQuery = ""
            strSQLQuery = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
            strSQLQuery = strSQLQuery & " ,DocumentDate,DocumentNumber, CurrencyID, ExchangeRate, PreparedBy, "
            strSQLQuery = strSQLQuery & " PreparedDate, ApprovedBy, ApprovedDate, CreatedBy) VALUES("

            strSQLQuery = strSQLQuery & " @DocumentID, "
            strSQLQuery = strSQLQuery & " @CompanyID,"
            strSQLQuery = strSQLQuery & " @LocationID,"
            strSQLQuery = strSQLQuery & " @LOBID,"
            strSQLQuery = strSQLQuery & " @YearID,"
            strSQLQuery = strSQLQuery & " @DocumentType,"

            strSQLQuery = strSQLQuery & " @DocumentDate, "
            strSQLQuery = strSQLQuery & " " & intID
            strSQLQuery = strSQLQuery & ", @CurrencyID, 1 "
            strSQLQuery = strSQLQuery & ", @UserName"
            strSQLQuery = strSQLQuery & ", @DocumentDate"

            strSQLQuery = strSQLQuery & ", @UserName"
            strSQLQuery = strSQLQuery & ", @DocumentDate"
            strSQLQuery = strSQLQuery & ", @CreatedBy"

            strSQLQuery = strSQLQuery & " )"

            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
            sqlcmd.Parameters.AddWithValue("@CompanyID", mrowMain("CompanyID"))
            sqlcmd.Parameters.AddWithValue("@LocationID", mrowMain("LocationID"))
            sqlcmd.Parameters.AddWithValue("@LOBID", mrowMain("LOBID"))
            sqlcmd.Parameters.AddWithValue("@YearID", mrowMain("YearID"))
            sqlcmd.Parameters.AddWithValue("@DocumentType", strDocumentType)
            sqlcmd.Parameters.AddWithValue("@DocumentDate", CDate(mrowMain("LoginDate")).Date)
            sqlcmd.Parameters.AddWithValue("@CurrencyID", mrowMain("CurrencyID"))
            sqlcmd.Parameters.AddWithValue("@UserName", mrowMain("UserName"))
            sqlcmd.Parameters.AddWithValue("@CreatedBy", If(gstrUserID, ""))

            mrowMain = Nothing
            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With

            If dstData.Tables("Approve").DefaultView.Count = 0 Then
                Throw New ApplicationException("Error while creating sampling document")
            End If

            Dim strSFGStageID As String
            For intRowCount = 0 To dstData.Tables("Approve").DefaultView.Count - 1
                Dim mrowChild As DataRowView = dstData.Tables("Approve").DefaultView(intRowCount)

                ' Next stage of the same BOM, meaning the lowest StageOrder above the row's own.
                ' For stages ordered 10, 20 and 30, a row at 20 gets the stage at 30. A row at 30
                ' finds none, ExecuteScalar returns Nothing, and the row's own BomStageID is used.
                strSQLQuery = " select top 1 cast(BomStageID as varchar(50)) from BomStage "
                strSQLQuery = strSQLQuery & " where bomid =@BomID"
                strSQLQuery = strSQLQuery & " and StageOrder>@StageOrder order by StageOrder"

                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@BomID", mrowChild("BomID"))
                sqlcmd.Parameters.AddWithValue("@StageOrder", mrowChild("StageOrder"))
                sqlcmd.CommandText = strSQLQuery
                strSFGStageID = sqlcmd.ExecuteScalar
                If strSFGStageID Is Nothing Then
                    strSFGStageID = mrowChild("BomStageID")
                End If

                Dim strSFGProdID As String
                ' The product is the Output of the row's own BomStageID, not of the next stage
                ' picked above. When there is none, strSFGProdID is Nothing and an empty string is
                ' bound.
                strSQLQuery = " select cast(ProductID as varchar(50)) from bomstageproduct " & _
                " where bomstageid =@BomStageID" & _
                " and movementtype='Output' "
                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@BomStageID", mrowChild("BomStageID"))
                sqlcmd.CommandText = strSQLQuery
                strSFGProdID = sqlcmd.ExecuteScalar

                ' InQuantity is 0, ProductArID is NULL, and RefdocID repeats the new DocumentID.
                ' BomID, StageOrder, PlantID and ProductionOrderID come from the BMR columns that
                ' cmdView_Click returns.
                strSQLQuery = " insert into stockWip"
                strSQLQuery = strSQLQuery & " (StockWipID, DocumentID, PlantID, ProductionOrderID, BomStageID, "
                strSQLQuery = strSQLQuery & " ProductID, ProductArID, Source, InQuantity, OutQuantity, Status, RefdocID)"
                strSQLQuery = strSQLQuery & " values"
                strSQLQuery = strSQLQuery & " (newid(), @DocumentID, @PlantID, "
                strSQLQuery = strSQLQuery & " @ProductionOrderID, @BomStageID, "
                strSQLQuery = strSQLQuery & " @ProductID, Null, "
                strSQLQuery = strSQLQuery & " 'S', 0, "
                strSQLQuery = strSQLQuery & " @OutQuantity, 'Updated', @DocumentID )"

                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
                sqlcmd.Parameters.AddWithValue("@PlantID", mrowChild("PlantID"))
                sqlcmd.Parameters.AddWithValue("@ProductionOrderID", mrowChild("ProductionOrderID"))
                sqlcmd.Parameters.AddWithValue("@BomStageID", If(strSFGStageID, ""))
                sqlcmd.Parameters.AddWithValue("@ProductID", If(strSFGProdID, ""))
                sqlcmd.Parameters.AddWithValue("@OutQuantity", mrowChild("SampleQty"))
                mrowChild = Nothing

                With sqlcmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With
            Next intRowCount
        Catch Ex As Exception
            mrcvException = Ex
        End Try

        mData = Nothing

        If Not mrcvException Is Nothing Then
            Throw New ApplicationException(mrcvException.Message & vbNewLine & TypeName(Me) & ":" & mrcvException.TargetSite.Name)
        End If

        mrcvException = Nothing

    End Sub
    ''' <summary>
    ''' Same steps as CreateSampleDocumentPTN but with document type REJ and the filter set to
    ''' 'Rejected'. Each rejected row copies its source stock line with OutQuantity taken from
    ''' SampleQty.
    ''' </summary>
    Private Sub CreateRejectionDocumentPTN(ByVal dstData As DataSet, ByVal ObjConn As SqlClient.SqlConnection, ByVal sqltrans As SqlClient.SqlTransaction, ByVal sqlcmd As SqlClient.SqlCommand, ByVal gstrUserID As String)
        Dim mData As dsMiscelleanous
        mData = New dsMiscelleanous
        Dim mrcvException As Exception = Nothing
        Dim intID As Integer
        Dim strSQLQuery, strDocumentID, strDocumentType As String
        Dim intRowCount As Integer

        Try
            ''Document
            sqlcmd.CommandText = "Select cast(NewID() as varchar(50))"
            strDocumentID = sqlcmd.ExecuteScalar
            Dim mrowMain As DataRow = dstData.Tables("Doc").Rows(0)
            strDocumentType = "REJ"
            ' The number is requested with the header's DocumentDate, while the Document row
            ' itself stores the LoginDate date below.
            intID = mData.Get_Doc_ID(ObjConn, sqltrans, _
                                    mrowMain("CompanyID"), mrowMain("LocationID"), _
                                    strDocumentType, mrowMain("YearID"), _
                                    mrowMain("DocumentDate"), "", _
                                    "", "")
            strSQLQuery = ""
            strSQLQuery = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
            strSQLQuery = strSQLQuery & " ,DocumentDate,DocumentNumber, CurrencyID, ExchangeRate, PreparedBy, "
            strSQLQuery = strSQLQuery & " PreparedDate, ApprovedBy, ApprovedDate, CreatedBy) VALUES("

            strSQLQuery = strSQLQuery & " @DocumentID, "
            strSQLQuery = strSQLQuery & " @CompanyID,"
            strSQLQuery = strSQLQuery & " @LocationID,"
            strSQLQuery = strSQLQuery & " @LOBID,"
            strSQLQuery = strSQLQuery & " @YearID,"
            strSQLQuery = strSQLQuery & " @DocumentType,"

            strSQLQuery = strSQLQuery & " @DocumentDate, "
            strSQLQuery = strSQLQuery & " " & intID
            strSQLQuery = strSQLQuery & ", @CurrencyID, 1 "
            strSQLQuery = strSQLQuery & ", @UserName"
            strSQLQuery = strSQLQuery & ", @DocumentDate"

            strSQLQuery = strSQLQuery & ", @UserName"
            strSQLQuery = strSQLQuery & ", @DocumentDate"
            strSQLQuery = strSQLQuery & ", @CreatedBy"

            strSQLQuery = strSQLQuery & " )"

            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
            sqlcmd.Parameters.AddWithValue("@CompanyID", mrowMain("CompanyID"))
            sqlcmd.Parameters.AddWithValue("@LocationID", mrowMain("LocationID"))
            sqlcmd.Parameters.AddWithValue("@LOBID", mrowMain("LOBID"))
            sqlcmd.Parameters.AddWithValue("@YearID", mrowMain("YearID"))
            sqlcmd.Parameters.AddWithValue("@DocumentType", strDocumentType)
            sqlcmd.Parameters.AddWithValue("@DocumentDate", CDate(mrowMain("LoginDate")).Date)
            sqlcmd.Parameters.AddWithValue("@CurrencyID", mrowMain("CurrencyID"))
            sqlcmd.Parameters.AddWithValue("@UserName", mrowMain("UserName"))
            sqlcmd.Parameters.AddWithValue("@CreatedBy", If(gstrUserID, ""))

            mrowMain = Nothing
            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With

            ' The filter is set here whatever the caller left. The Document insert still comes
            ' before the emptiness check, so an empty group relies on the caller's rollback.
            dstData.Tables("Approve").DefaultView.RowFilter = "Status = 'Rejected'"
            If dstData.Tables("Approve").DefaultView.Count = 0 Then
                Throw New ApplicationException("Error while creating Rejected document")
            End If

            For intRowCount = 0 To dstData.Tables("Approve").DefaultView.Count - 1
                Dim mrowChild As DataRowView = dstData.Tables("Approve").DefaultView(intRowCount)

                ' Copied stock lines are inserted already 'Updated' and posted, with Source 'S'.
                strSQLQuery = " INSERT INTO Stock (StockID,DocumentID,ProductID, productArID, StoreID,AccountID, "
                strSQLQuery &= " StandardID,Batch,InQuantity, OutQuantity, Source,Status, isPosted,Cost)"
                strSQLQuery &= " select "
                strSQLQuery &= " newid(), @DocumentID,ProductID, "
                strSQLQuery &= " productArID, "
                strSQLQuery &= " StoreID, "
                strSQLQuery &= " AccountID, "
                strSQLQuery &= " StandardID,Batch,InQuantity, @OutQuantity, "
                strSQLQuery &= " 'S', 'Updated', 1 , Cost from stock where stockid =@StockID"

                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
                sqlcmd.Parameters.AddWithValue("@OutQuantity", mrowChild.Item("SampleQty"))
                sqlcmd.Parameters.AddWithValue("@StockID", mrowChild.Item("StockID"))
                mrowChild = Nothing

                With sqlcmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With
            Next intRowCount
        Catch Ex As Exception
            mrcvException = Ex
        End Try

        mData = Nothing

        If Not mrcvException Is Nothing Then
            Throw New ApplicationException(mrcvException.Message & vbNewLine & TypeName(Me) & ":" & mrcvException.TargetSite.Name)
        End If

        mrcvException = Nothing

    End Sub
    ''' <summary>
    ''' Writes one REJ Document and a stockWip out-entry for every row with Status 'Rejected',
    ''' reusing the caller's command and transaction. Unlike the sample writer, it keeps the row's
    ''' own BomStageID and ProductID, binds the row's ProductArID, and moves the full Qty rather
    ''' than SampleQty.
    ''' </summary>
    Private Sub CreateRejectionDocument(ByVal dstData As DataSet, ByVal ObjConn As SqlClient.SqlConnection, ByVal sqltrans As SqlClient.SqlTransaction, ByVal sqlcmd As SqlClient.SqlCommand, ByVal gstrUserID As String)
        Dim mData As dsMiscelleanous
        mData = New dsMiscelleanous
        Dim mrcvException As Exception = Nothing
        Dim intID As Integer
        Dim strSQLQuery, strDocumentID, strDocumentType As String
        Dim intRowCount As Integer

        Try
            ''Document
            sqlcmd.CommandText = "Select cast(NewID() as varchar(50))"
            strDocumentID = sqlcmd.ExecuteScalar
            Dim mrowMain As DataRow = dstData.Tables("Doc").Rows(0)
            strDocumentType = "REJ"
            ' Numbering again uses the header's DocumentDate, while the stored DocumentDate is the
            ' LoginDate date.
            intID = mData.Get_Doc_ID(ObjConn, sqltrans, _
                                    mrowMain("CompanyID"), mrowMain("LocationID"), _
                                    strDocumentType, mrowMain("YearID"), _
                                    mrowMain("DocumentDate"), "", _
                                    "", "")
            strSQLQuery = ""
            strSQLQuery = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
            strSQLQuery = strSQLQuery & " ,DocumentDate,DocumentNumber, CurrencyID, ExchangeRate, PreparedBy, "
            strSQLQuery = strSQLQuery & " PreparedDate, ApprovedBy, ApprovedDate, CreatedBy) VALUES("

            strSQLQuery = strSQLQuery & " @DocumentID, "
            strSQLQuery = strSQLQuery & " @CompanyID,"
            strSQLQuery = strSQLQuery & " @LocationID,"
            strSQLQuery = strSQLQuery & " @LOBID,"
            strSQLQuery = strSQLQuery & " @YearID,"
            strSQLQuery = strSQLQuery & " @DocumentType,"

            strSQLQuery = strSQLQuery & " @DocumentDate, "
            strSQLQuery = strSQLQuery & " " & intID
            strSQLQuery = strSQLQuery & ", @CurrencyID, 1 "
            strSQLQuery = strSQLQuery & ", @UserName"
            strSQLQuery = strSQLQuery & ", @DocumentDate"

            strSQLQuery = strSQLQuery & ", @UserName"
            strSQLQuery = strSQLQuery & ", @DocumentDate"
            strSQLQuery = strSQLQuery & ", @CreatedBy"

            strSQLQuery = strSQLQuery & " )"

            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
            sqlcmd.Parameters.AddWithValue("@CompanyID", mrowMain("CompanyID"))
            sqlcmd.Parameters.AddWithValue("@LocationID", mrowMain("LocationID"))
            sqlcmd.Parameters.AddWithValue("@LOBID", mrowMain("LOBID"))
            sqlcmd.Parameters.AddWithValue("@YearID", mrowMain("YearID"))
            sqlcmd.Parameters.AddWithValue("@DocumentType", strDocumentType)
            sqlcmd.Parameters.AddWithValue("@DocumentDate", CDate(mrowMain("LoginDate")).Date)
            sqlcmd.Parameters.AddWithValue("@CurrencyID", mrowMain("CurrencyID"))
            sqlcmd.Parameters.AddWithValue("@UserName", mrowMain("UserName"))
            sqlcmd.Parameters.AddWithValue("@CreatedBy", If(gstrUserID, ""))

            mrowMain = Nothing
            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With

            ' Set here regardless of the caller's filter. The Document already exists at this
            ' point, so an empty group throws and relies on the caller's rollback.
            dstData.Tables("Approve").DefaultView.RowFilter = "Status = 'Rejected'"
            If dstData.Tables("Approve").DefaultView.Count = 0 Then
                Throw New ApplicationException("Error while creating Rejected document")
            End If

            For intRowCount = 0 To dstData.Tables("Approve").DefaultView.Count - 1
                Dim mrowChild As DataRowView = dstData.Tables("Approve").DefaultView(intRowCount)

                strSQLQuery = " insert into stockWip"
                strSQLQuery = strSQLQuery & " (StockWipID, DocumentID, PlantID, ProductionOrderID, BomStageID, "
                strSQLQuery = strSQLQuery & " ProductID, ProductArID, Source, InQuantity, OutQuantity, Status)"
                strSQLQuery = strSQLQuery & " values"
                strSQLQuery = strSQLQuery & " (newid(), @DocumentID, @PlantID, "
                strSQLQuery = strSQLQuery & " @ProductionOrderID, @BomStageID, "
                strSQLQuery = strSQLQuery & " @ProductID, @ProductArID, "
                strSQLQuery = strSQLQuery & " 'S', 0, "
                strSQLQuery = strSQLQuery & " @OutQuantity, @Status)"

                sqlcmd.Parameters.Clear()
                sqlcmd.Parameters.AddWithValue("@DocumentID", strDocumentID)
                sqlcmd.Parameters.AddWithValue("@PlantID", mrowChild("PlantID"))
                sqlcmd.Parameters.AddWithValue("@ProductionOrderID", mrowChild("ProductionOrderID"))
                sqlcmd.Parameters.AddWithValue("@BomStageID", mrowChild("BomStageID"))
                sqlcmd.Parameters.AddWithValue("@ProductID", mrowChild("ProductID"))
                sqlcmd.Parameters.AddWithValue("@ProductArID", mrowChild("ProductArID"))
                sqlcmd.Parameters.AddWithValue("@OutQuantity", mrowChild("Qty"))
                ' Status is bound from the row, which this filter guarantees is 'Rejected'.
                sqlcmd.Parameters.AddWithValue("@Status", mrowChild("Status"))
                mrowChild = Nothing

                With sqlcmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With
            Next intRowCount
        Catch Ex As Exception
            mrcvException = Ex
        End Try

        mData = Nothing

        If Not mrcvException Is Nothing Then
            Throw New ApplicationException(mrcvException.Message & vbNewLine & TypeName(Me) & ":" & mrcvException.TargetSite.Name)
        End If

        mrcvException = Nothing

    End Sub
    ''' <summary>
    ''' Loads approval candidates into table "BMRBatchDetails" of a new DataSet. The query is chosen
    ''' by DocType and filtered by LocationID, both read from row 0 of the form's first table, and
    ''' it runs without a transaction. Any other DocType leaves the query text Nothing, so the Fill
    ''' fails and the error is rethrown wrapped.
    ''' </summary>
    Public Function cmdView_Click(ByVal dstForm As DataSet) As DataSet
        Dim mSTRQuery As String
        Dim daImpact As New SqlClient.SqlDataAdapter()
        Dim sqlcmd As New SqlClient.SqlCommand()
        Dim mthrowException As Exception
        Dim cnAdmin As SqlClient.SqlConnection
        Dim myData As DataBaseAccessSystem
        myData = New DataBaseAccessSystem
        cnAdmin = myData.dbConnection
        Dim dsMain As DataSet = New DataSet()
        mthrowException = Nothing
        Try
            Select Case dstForm.Tables(0).Rows(0).Item("DocType")
                Case "BMR"
                    ' BMR candidates: stages still 'Declared' on BMR orders whose production
                    ' status is 'Prdn' or 'PrdnPack' and whose issue status is neither 'New' nor
                    ' 'Approved'. SampleQty, Approve and Reject are constant columns for the grid
                    ' to fill in. BomStageID, PlantID, BomID and StageOrder are read back by the
                    ' sample step.
                    mSTRQuery = " SELECT CAST(PO.ProductionOrderID AS varchar(50)) AS ProductionOrderID, "
                    mSTRQuery = mSTRQuery & " CAST(POS.ProductionOrderStageID AS varchar(50)) AS ProductionOrderStageID, "
                    mSTRQuery = mSTRQuery & " CAST(PO.DocumentID AS varchar(50)) AS DocumentID,  DOC.DocumentNumber, "
                    mSTRQuery = mSTRQuery & " DOC.DocumentDate, "
                    mSTRQuery = mSTRQuery & " PO.BatchNo,  Product.Name as ProductName ,Plant.Name AS PlantName, Code.Name AS Stage, "
                    mSTRQuery = mSTRQuery & " POS.EquivalentQuantity AS QTY, "
                    mSTRQuery = mSTRQuery & " CAST(0 AS decimal(18, 4)) AS SampleQty, CAST(0 AS bit) AS Approve,"
                    mSTRQuery = mSTRQuery & "  CAST(0 AS bit) AS Reject, POS.BomStageID, Plant.PlantID , BomStage.BomID, BomStage.StageOrder"
                    mSTRQuery = mSTRQuery & " FROM ProductionOrder AS PO INNER JOIN"
                    mSTRQuery = mSTRQuery & " [Document] AS DOC ON PO.DocumentID = DOC.DocumentID INNER JOIN"
                    mSTRQuery = mSTRQuery & " Plant ON PO.PlantID = Plant.PlantID INNER JOIN"
                    mSTRQuery = mSTRQuery & " ProductionOrderStage AS POS ON "
                    mSTRQuery = mSTRQuery & " PO.ProductionOrderID = POS.ProductionOrderID INNER JOIN"
                    mSTRQuery = mSTRQuery & " BomStage ON POS.BomStageID = BomStage.BomStageID INNER JOIN"
                    mSTRQuery = mSTRQuery & " Code ON BomStage.StageID = Code.CodeID Inner join Product on PO.SemiProductID=Product.ProductID"
                    mSTRQuery = mSTRQuery & " WHERE (PO.StatusProduction = 'PrdnPack' OR"
                    mSTRQuery = mSTRQuery & " PO.StatusProduction = 'Prdn') AND (PO.StatusIssue <> 'New') "
                    mSTRQuery = mSTRQuery & " AND (PO.StatusIssue <> 'Approved') AND (POS.Status = 'Declared') AND "
                    mSTRQuery = mSTRQuery & " (DOC.LocationID = @LocationID) "
                    mSTRQuery = mSTRQuery & " AND (DOC.DocumentType = 'BMR') "
                    mSTRQuery = mSTRQuery & " ORDER BY PO.BatchNo"
                Case "PTN"
                    ' PTN candidates: lines of PTN documents whose stock entry is still 'New'.
                    ' BulkQty multiplies packs by the pack size matched on product and on the
                    ' order's semi product; for example, 3 packs of 50 give 150. A product with
                    ' several matching ProductPack rows appears once per match.
                    mSTRQuery = " SELECT [Document].DocumentNumber, [Document].DocumentDate, ProductionOrder.BatchNo, "
                    mSTRQuery = mSTRQuery & " Plant.Name AS PlantName, Store.Name AS StoreName, "
                    mSTRQuery = mSTRQuery & " PTNType.Name AS PTNType, Product.Code AS ProductCode, Product.Name AS ProductName, "
                    mSTRQuery = mSTRQuery & " PTNData.Quantity, PTNData.Quantity * ProductPack.Packsize AS BulkQty, PTNData.StockID, "
                    mSTRQuery = mSTRQuery & " Stock.ProductArID, CAST(0 AS bit) AS Approve"
                    mSTRQuery = mSTRQuery & " FROM [Document] INNER JOIN"
                    mSTRQuery = mSTRQuery & " ProductionDocument ON [Document].DocumentID = ProductionDocument.DocumentID INNER JOIN"
                    mSTRQuery = mSTRQuery & " ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID "
                    mSTRQuery = mSTRQuery & " INNER JOIN"
                    mSTRQuery = mSTRQuery & " Plant ON ProductionOrder.PlantID = Plant.PlantID INNER JOIN"
                    mSTRQuery = mSTRQuery & " PTNData ON [Document].DocumentID = PTNData.DocumentID INNER JOIN"
                    mSTRQuery = mSTRQuery & " Product ON PTNData.ProductID = Product.ProductID INNER JOIN"
                    mSTRQuery = mSTRQuery & " Store ON ProductionDocument.ToStoreID = Store.StoreID INNER JOIN"
                    mSTRQuery = mSTRQuery & " PTNType ON PTNData.PTNTypeID = PTNType.PTNTypeID INNER JOIN"
                    mSTRQuery = mSTRQuery & " Stock ON PTNData.StockID = Stock.StockID"
                    mSTRQuery = mSTRQuery & " INNER JOIN ProductPack ON Product.ProductID = ProductPack.ProductID AND "
                    mSTRQuery = mSTRQuery & " ProductionOrder.SemiProductID = ProductPack.SemiProductID"
                    mSTRQuery = mSTRQuery & " WHERE ([Document].DocumentType = 'PTN') AND (Stock.Status = 'New') AND "
                    mSTRQuery = mSTRQuery & " ([Document].LocationID LIKE @LocationID) "
            End Select

            ' One @LocationID parameter serves both queries: the BMR query compares it with =, and
            ' the PTN query with LIKE, so wildcards in the value widen the PTN match.
            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = mSTRQuery
                .Connection = cnAdmin
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", dstForm.Tables(0).Rows(0).Item("LocationID"))
            End With


            ' Fill opens a closed connection itself and closes it again afterwards; the check
            ' below closes the connection only if it was left open.
            If Not IsNothing(sqlcmd.Connection) Then
                daImpact.SelectCommand = sqlcmd
                daImpact.Fill(dsMain, "BMRBatchDetails")
            End If

            ' The function's return value keeps its own reference, so clearing dsMain later does
            ' not empty the result.
            cmdView_Click = dsMain
        Catch ex As Exception
            mthrowException = ex
        End Try

        If cnAdmin.State = ConnectionState.Open Then cnAdmin.Close()
        cnAdmin = Nothing
        myData = Nothing
        daImpact = Nothing
        sqlcmd = Nothing
        dsMain = Nothing


        If Not mthrowException Is Nothing Then
            ' Wrapped the same way as the approval methods, so callers see one
            ' ApplicationException shape.
            Throw New ApplicationException(mthrowException.Message & vbNewLine & TypeName(Me) & ":" & mthrowException.TargetSite.Name)
        End If

        mthrowException = Nothing

    End Function

End Class
