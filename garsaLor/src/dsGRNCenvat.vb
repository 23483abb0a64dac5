' Reads goods receipt notes (GRNs) whose purchase lines are in Sampling or Quarantine status,
' records cenvat duty amounts against them, and updates their invoice details. getCenvat lists a
' supplier's GRNs that still need cenvat, and GetSampledItems returns their line items with empty
' Excise, Ecess, Hncess and Vat columns for the user to fill in. InsertData writes those amounts
' back as GrnAnalysis rows, totals them onto GRNData, and sets a per-unit CenvatRate on
' StockPurchase. When a system parameter allows it, InsertData also builds a journal voucher
' through insertFaDetails, CreateDataset and addFaheaderInfo, on the same command and transaction.
' Each public method gets its own connection, closes it, and rethrows any error as an
' ApplicationException naming the class and the failing method.
Imports System.Data.SqlClient
Public Class dsGRNCenvat

    '********************************************************************
    '** Class             :dsGRNCenvat
    '** Date created      :14 Jan 2008
    '** Purpose           :Provides funtionality to entry Centvat value
    '********************************************************************
    Dim mobjCommon As New dsMiscelleanous
    Dim Seperator As String = "^"
    ''***************************************************************************
    '''' Function Name : GetSampledItems
    '''' Fetches GRNs with detail
    ''***************************************************************************
    Public Function GetSampledItems(ByVal LocationID As String, ByVal strDocumentID As String) As DataSet
        ' Returns one row per stock purchase line for the given GRN documents at the location, in
        ' the table "GrnData". Rows come newest document first and then in line sequence order.
        ' This is the grid the user fills before InsertData reads it back as "CenvatItem".
        Dim cmdRepType As New SqlCommand
        Dim adpRepType As New SqlDataAdapter
        Dim clsDataBaseLink As New DataBaseAccessSystem
        ' Both paths close this connection below, but only if it is still open.
        Dim sqlcon As SqlConnection = clsDataBaseLink.dbConnection
        Dim ds As New DataSet
        ' Holds any caught error so the connection can be closed before the error is rethrown at
        ' the end.
        Dim excep As Exception = Nothing
        Try
            Dim strsql As String = ""
            ' GUIDs are cast to varchar so the DataSet carries them as strings. Value is
            ' LandedRate times ChallanQty, so a rate of 12.5 and a quantity of 40 give 500.0000.
            ' Excise, Ecess, Hncess, Vat and TotalCenvat are null decimal columns that exist only
            ' to be filled by the user.
            strsql = "SELECT cast(Document.DocumentID as varchar(50)) as DocumentID,stockpurchase.stockpurchaseid, "
            strsql &= " Document.DocumentType,Document.UserDocumentNumber AS GRNNo, Document.DocumentDate AS GRNDate, "
            strsql &= " Product.Code AS PRodCode,Product.Name AS ProdName,StoreUom.Name AS UOMName, "
            strsql &= " Code_1.Name AS PharmaGroup, StockPurchase.LotNo as ArNumber, stock.Batch as BatchNo,StockPurchase.ChallanQty, "
            strsql &= " StockPurchase.ReceivedQty as ReceivedQty, "
            strsql &= " cast(Stock.ProductArID as varchar(50)) AS ARID, "
            strsql &= " cast(Product.ProductID as varchar(50)) AS ProdID, "
            strsql &= " cast(Stock.StandardID as varchar(50)) AS PharmaGroupID, StockPurchase.LandedRate, isnull(StockPurchase.Seq,'') as Seq, "
            strsql &= " CAST(StockPurchase.LandedRate * StockPurchase.ChallanQty as decimal(18,4)) as Value,CAST(null as decimal(18,2))as Excise "
            strsql &= " ,CAST(null as decimal(18,2))as Ecess,CAST(null as decimal(18,2))as Hncess,CAST(null as decimal(18,2))as Vat,CAST(null as decimal(18,2))as TotalCenvat"
            strsql &= " FROM Stock INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID "
            strsql &= " INNER JOIN"
            strsql &= " GRNData ON Stock.DocumentID = GRNData.DocumentID "
            strsql &= " INNER JOIN Document ON GRNData.DocumentID = Document.DocumentID "
            strsql &= " INNER JOIN Product ON Stock.ProductID = Product.ProductID "
            strsql &= " Left Outer join Productmaterial on ProductMaterial.ProductID=Product.ProductID "
            strsql &= " LEFT OUTER JOIN "
            strsql &= " Code StoreUom ON Product.StoreUom = StoreUom.CodeID "
            strsql &= " LEFT OUTER JOIN  Code Code_1 ON Stock.StandardID = Code_1.CodeID INNER JOIN"
            strsql &= " GrnDefination ON GRNData.GRNDefinationID = GrnDefination.GrnDefinationID "
            strsql &= " Left Join Code SecUom on SecUom.CODEID = Product.SecUnitID"
            strsql &= " WHERE "
            strsql &= " (Document.LocationID= @LocationID) and "
            ' Only lines still in Sampling or Quarantine status are returned.
            strsql &= " (StockPurchase.Status in ('Sampling','Quarantine')) and "
            Dim strDocumentIDs() As String = strDocumentID.Split(","c)
            Dim strDocParams(strDocumentIDs.Length - 1) As String
            For intDoc As Integer = 0 To strDocumentIDs.Length - 1
                strDocParams(intDoc) = "@DocumentID" & intDoc
            Next
            strsql &= "  Document.Documentid in (" & String.Join(",", strDocParams) & ") "
            strsql &= " order by Document.DocumentNumber DESC, StockPurchase.Seq "
            With cmdRepType
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = sqlcon
                ' Appending "" turns a Nothing argument into an empty string, so AddWithValue
                ' never receives Nothing.
                .Parameters.AddWithValue("@LocationID", LocationID & "")
                For intDoc As Integer = 0 To strDocumentIDs.Length - 1
                    .Parameters.AddWithValue(strDocParams(intDoc), strDocumentIDs(intDoc).Trim().Trim("'"c).Trim())
                Next
            End With
            ' If no connection was assigned, the fill is skipped and an empty DataSet is returned.
            If Not IsNothing(cmdRepType.Connection) Then
                adpRepType.SelectCommand = cmdRepType
                adpRepType.Fill(ds, "GrnData")
            End If

            ' The return value is set before ds is cleared, so clearing the local variable does
            ' not affect what the caller receives.
            GetSampledItems = ds

            ds = Nothing
            cmdRepType = Nothing
            adpRepType = Nothing
        Catch exp As Exception
            ds = Nothing
            cmdRepType = Nothing
            adpRepType = Nothing
            excep = exp
        End Try
        If sqlcon.State = ConnectionState.Open Then
            sqlcon.Close()
        End If
        sqlcon = Nothing
        clsDataBaseLink = Nothing
        If Not excep Is Nothing Then
            ' The new exception carries the original message plus the class name and the failing
            ' method's name. It does not carry the original exception object.
            Throw New ApplicationException(excep.Message & vbCrLf & TypeName(Me) & ":" & excep.TargetSite.Name)
        End If
        excep = Nothing
    End Function


    ''' <summary>
    ''' Returns every supplier ordered by name, in the table "Supp", with supplierId cast to text.
    ''' The query takes no parameters.
    ''' </summary>
    Function FillSuppliers() As DataSet
        Dim cmdRepType As New SqlCommand
        Dim adpRepType As New SqlDataAdapter
        Dim clsDataBaseLink As New DataBaseAccessSystem
        Dim sqlcon As SqlConnection = clsDataBaseLink.dbConnection
        Dim ds As New DataSet
        Dim excep As Exception = Nothing
        Try
            Dim strsql As String = ""
            strsql = ""
            strsql = " Select cast(supplierId as varchar(50)) as supplierId,supplierName,supplierCode from comsuppmstr Order by supplierName"
            With cmdRepType
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = sqlcon
            End With
            If Not IsNothing(cmdRepType.Connection) Then
                adpRepType.SelectCommand = cmdRepType
                adpRepType.Fill(ds, "Supp")
            End If
            FillSuppliers = ds
        Catch exp As Exception
            excep = exp
        End Try
        If sqlcon.State = ConnectionState.Open Then
            sqlcon.Close()
        End If
        sqlcon = Nothing
        clsDataBaseLink = Nothing
        If Not excep Is Nothing Then
            Throw New ApplicationException(excep.Message & vbCrLf & TypeName(Me) & ":" & excep.TargetSite.Name)
        End If
        excep = Nothing
    End Function

    ''' <summary>
    ''' Returns the supplier's GRNs at the location that still need cenvat, in the table "Cenvat".
    ''' It also returns one code list in the table "dsCode". A GRN appears only if its definition
    ''' has isCenvatReq = 1 and isCenvatTaken is 0 or null, so a document drops out once InsertData
    ''' marks it as taken.
    ''' </summary>
    Public Function getCenvat(ByVal LocationID As String, ByVal strSuppID As String) As DataSet
        Dim cmdRepType As New SqlCommand
        Dim adpRepType As New SqlDataAdapter
        Dim clsDataBaseLink As New DataBaseAccessSystem
        Dim sqlcon As SqlConnection = clsDataBaseLink.dbConnection
        Dim ds As New DataSet
        Dim excep As Exception = Nothing
        Try
            Dim strsql As String = ""
            strsql = "SELECT cast(Document.DocumentID as varchar(50)) as DocumentID,"
            strsql &= " Document.DocumentType,Document.UserDocumentNumber AS GRNNo, Document.DocumentDate AS GRNDate, "
            strsql &= " cast(GRNData.GRNDefinationID as varchar(50)) as GRNDefinationID,"
            strsql &= " cast(GRNDefination.GRNtypeID as varchar(50)) as GRNtypeID, GRNData.GateEntryNumber, GRNData.GateEntryDate, "
            ' YN is an empty one-character column that the caller can use as a selection flag.
            strsql &= " GRndata.InvoiceNumber, grnData.InvoiceDate,CAST('' as varchar(1)) as YN "
            strsql &= " FROM Stock INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID "
            strsql &= " INNER JOIN GRNData ON Stock.DocumentID = GRNData.DocumentID "
            strsql &= " INNER JOIN Document ON GRNData.DocumentID = Document.DocumentID "
            strsql &= " INNER JOIN Product ON Stock.ProductID = Product.ProductID "
            strsql &= " Left Outer join Productmaterial on ProductMaterial.ProductID=Product.ProductID "
            strsql &= " LEFT OUTER JOIN Code StoreUom ON Product.StoreUom = StoreUom.CodeID "
            strsql &= " LEFT OUTER JOIN  Code Code_1 ON Stock.StandardID = Code_1.CodeID INNER JOIN"
            strsql &= " GrnDefination ON GRNData.GRNDefinationID = GrnDefination.GrnDefinationID "
            strsql &= " Left Join Code SecUom on SecUom.CODEID = Product.SecUnitID"
            strsql &= " WHERE (Document.LocationID= @LocationID) and "
            strsql &= " grndata.AccountID=@SuppID and"
            strsql &= " (StockPurchase.Status in ('Sampling','Quarantine')) "
            strsql &= " and GrnDefination.isCenvatReq=1 and isnull(GRNData.isCenvatTaken,0)=0"
            ' The GROUP BY collapses a document's many stock lines into a single row per GRN.
            strsql &= " GRoup by Document.DocumentID ,"
            strsql &= " Document.DocumentType,Document.UserDocumentNumber , Document.DocumentDate , "
            strsql &= " GRNData.GRNDefinationID  ,"
            strsql &= " GRNDefination.GRNtypeID, GRNData.GateEntryNumber, GRNData.GateEntryDate, GRndata.InvoiceNumber, grnData.InvoiceDate"
            With cmdRepType
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = sqlcon
                ' The supplier is matched against GRNData.AccountID.
                .Parameters.AddWithValue("@LocationID", LocationID & "")
                .Parameters.AddWithValue("@SuppID", strSuppID & "")
            End With
            If Not IsNothing(cmdRepType.Connection) Then
                adpRepType.SelectCommand = cmdRepType
                adpRepType.Fill(ds, "Cenvat")
            End If

            ' The second query reuses the same command and adapter. The @LocationID and @SuppID
            ' parameters are still attached but are not referenced by this text.
            strsql = ""
            ' Reads the codes that belong to one fixed code type.
            strsql = "Select cast(CodeID as varchar(50)) as CodeID,Name from code where codetypeid='55F7D6C8-7B6E-4446-AC90-2D2260283ACE'"
            With cmdRepType
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = sqlcon
            End With
            If Not IsNothing(cmdRepType.Connection) Then
                adpRepType.SelectCommand = cmdRepType
                adpRepType.Fill(ds, "dsCode")
            End If
            getCenvat = ds
            ds = Nothing
            cmdRepType = Nothing
            adpRepType = Nothing
        Catch exp As Exception
            ds = Nothing
            cmdRepType = Nothing
            adpRepType = Nothing
            excep = exp
        End Try
        If sqlcon.State = ConnectionState.Open Then
            sqlcon.Close()
        End If
        sqlcon = Nothing
        clsDataBaseLink = Nothing
        If Not excep Is Nothing Then
            Throw New ApplicationException(excep.Message & vbCrLf & TypeName(Me) & ":" & excep.TargetSite.Name)
        End If
        excep = Nothing
    End Function


    ''' <summary>
    ''' Expects a "CenvatItem" table with DocumentID, StockPurchaseID, Excise, Ecess, Hncess and Vat
    ''' columns. A "Document" table is also needed when FA posting is enabled. Every write shares
    ''' one transaction and one SqlCommand. On success the method returns "Successfully Updated".
    ''' </summary>
    Public Function InsertData(ByVal dsItem As DataSet) As String
        Dim cmd As New SqlCommand
        Dim clsDataBaseLink As New DataBaseAccessSystem
        Dim sqlcon As SqlConnection = clsDataBaseLink.dbConnection
        ' BeginTransaction needs the connection to be open already. Because the transaction starts
        ' before the Try, everything inside either commits together or rolls back together.
        Dim sqlTran As SqlTransaction = sqlcon.BeginTransaction
        Dim excep As Exception = Nothing
        Dim objCommon As New dsMiscelleanous
        Try
            Dim strDetail As String
            Dim intCtr As Integer = 0
            For intCtr = 0 To dsItem.Tables("CenvatItem").Rows.Count - 1
                Dim drItem As DataRow = Nothing
                drItem = dsItem.Tables("CenvatItem").Rows(intCtr)
                ' Each tax type is stored as its own GrnAnalysis row under its own fixed
                ' AccountID, and only positive amounts are stored. For example, Excise 100, Ecess
                ' 2, Hncess 0 and Vat 0 produce two rows for that line.
                If Val(drItem("Excise")) > 0 Then
                    strDetail = "Insert into GrnAnalysis (GrnAnalysisID,DocumentID,AccountID,StockPurchaseID,Value) values "
                    strDetail += " (NEWID(),@DocumentID,'1F74455A-CB28-4664-A5D4-9AB552B79B00',"
                    strDetail += " @StockPurchaseID,@Value)"
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = strDetail
                        .Connection = sqlcon
                        .Transaction = sqlTran
                        ' The command is reused for every statement, so its parameters must be
                        ' cleared before new ones are added.
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", drItem("DocumentID") & "")
                        .Parameters.AddWithValue("@StockPurchaseID", drItem("StockPurchaseID") & "")
                        .Parameters.AddWithValue("@Value", Val(drItem("Excise")))
                        .ExecuteNonQuery()
                    End With

                End If
                If Val(drItem("Ecess")) > 0 Then
                    strDetail = "Insert into GrnAnalysis (GrnAnalysisID,DocumentID,AccountID,StockPurchaseID,Value) values "
                    strDetail += " (NEWID(),@DocumentID,'B7895C27-5EAC-4383-994B-1823D473A756',"
                    strDetail += " @StockPurchaseID,@Value)"
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = strDetail
                        .Connection = sqlcon
                        .Transaction = sqlTran
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", drItem("DocumentID") & "")
                        .Parameters.AddWithValue("@StockPurchaseID", drItem("StockPurchaseID") & "")
                        .Parameters.AddWithValue("@Value", Val(drItem("Ecess")))
                        .ExecuteNonQuery()
                    End With

                End If
                If Val(drItem("Hncess")) > 0 Then
                    strDetail = "Insert into GrnAnalysis (GrnAnalysisID,DocumentID,AccountID,StockPurchaseID,Value) values "
                    strDetail += " (NEWID(),@DocumentID,'1F74455A-CB28-4664-A5D4-0AB242B79B00',"
                    strDetail += " @StockPurchaseID,@Value)"
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = strDetail
                        .Connection = sqlcon
                        .Transaction = sqlTran
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", drItem("DocumentID") & "")
                        .Parameters.AddWithValue("@StockPurchaseID", drItem("StockPurchaseID") & "")
                        .Parameters.AddWithValue("@Value", Val(drItem("Hncess")))
                        .ExecuteNonQuery()
                    End With

                End If
                If Val(drItem("Vat")) > 0 Then
                    strDetail = "Insert into GrnAnalysis (GrnAnalysisID,DocumentID,AccountID,StockPurchaseID,Value) values "
                    strDetail += " (NEWID(),@DocumentID,'1F74455A-CB28-4664-A5D4-9AB552B79D11',"
                    strDetail += " @StockPurchaseID,@Value)"
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = strDetail
                        .Connection = sqlcon
                        .Transaction = sqlTran
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@DocumentID", drItem("DocumentID") & "")
                        .Parameters.AddWithValue("@StockPurchaseID", drItem("StockPurchaseID") & "")
                        .Parameters.AddWithValue("@Value", Val(drItem("Vat")))
                        .ExecuteNonQuery()
                    End With

                End If
                ' Sums every GrnAnalysis row for the whole document, not just this line. That
                ' includes rows inserted earlier in this loop and rows from earlier runs. If line
                ' one has 102 and line two has 50, the sum after line two is 152. isnull returns 0
                ' when there are no rows.
                strDetail = "select isnull(sum(Value),0) as Value from GrnAnalysis inner join grndata "
                strDetail &= " ON GrnAnalysis.DocumentID=grndata.DocumentID"
                strDetail &= " where GrnAnalysis.DocumentID =@DocumentID "
                Dim dblValue As Double
                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = strDetail
                    .Connection = sqlcon
                    .Transaction = sqlTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", drItem("DocumentID") & "")
                    ' ExecuteScalar returns an Object, which is implicitly converted to Double
                    ' here.
                    dblValue = .ExecuteScalar
                End With

                ' This runs once for every line of a document, each time with the running total.
                ' The last line's pass therefore leaves the full document total. isCenvatTaken is
                ' set to 1 even when the total is 0, which removes the GRN from getCenvat's list.
                strDetail = "update grndata set CenvatAmount=" & dblValue & ",isCenvatTaken=1 where documentid=@DocumentID "
                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = strDetail
                    .Connection = sqlcon
                    .Transaction = sqlTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", drItem("DocumentID") & "")
                    .ExecuteNonQuery()
                End With
                ' dblValue is the document total, not this line's amount. A line with no amounts
                ' of its own still reaches this update, but the inner join then finds no
                ' GrnAnalysis rows for it, so nothing changes.
                If dblValue > 0 Then
                    'update stockPurchase
                    strDetail = "update StockPurchase set CenvatRate=tbl.Value/ChallanQty "
                    ' CenvatRate becomes this line's summed analysis value divided by its
                    ' ChallanQty. For example, 102 over a challan quantity of 40 gives 2.55.
                    strDetail &= " from StockPurchase inner join"
                    strDetail &= " (select sum(value) as Value,StockPurchaseID from grnanalysis"
                    strDetail &= " where grnanalysis.StockPurchaseID=@StockPurchaseID"
                    strDetail &= " group by StockPurchaseID)tbl"
                    strDetail &= " ON StockPurchase.StockPurchaseID=tbl.StockPurchaseID"
                    strDetail &= " where StockPurchase.StockPurchaseID=@StockPurchaseID"
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = strDetail
                        .Connection = sqlcon
                        .Transaction = sqlTran
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@StockPurchaseID", drItem("StockPurchaseID") & "")
                        .ExecuteNonQuery()
                    End With
                End If
            Next
            ' FA posting runs only when the parameter equals the exact string "True". It runs
            ' after all GrnAnalysis rows are written, so the totals it reads include this batch.
            If objCommon.getParameterValue("gstrFAPostCenvatB4AfterApprvl") = "True" Then
                For intLoop As Integer = 0 To dsItem.Tables("Document").Rows.Count - 1
                    With dsItem.Tables("Document")
                        ' The shared command is passed in, so the journal writes join the same
                        ' transaction. The Document row must supply LocationID, LoginDate,
                        ' CompanyID, User and YearID.
                        Call insertFaDetails(.Rows(intLoop), cmd, .Rows(intLoop).Item("DocumenTID").ToString, .Rows(intLoop).Item("GRNno").ToString)
                    End With
                Next
            End If

            sqlTran.Commit()
            InsertData = "Successfully Updated"
            sqlTran = Nothing
        Catch exp As Exception
            ' Rolling back undoes the analysis rows, the GRNData and StockPurchase updates, and
            ' any FA rows written in this call.
            sqlTran.Rollback()
            sqlTran = Nothing
            excep = exp
        End Try

        If sqlcon.State = ConnectionState.Open Then
            sqlcon.Close()
        End If
        sqlcon = Nothing
        clsDataBaseLink = Nothing

        If Not excep Is Nothing Then
            Throw New ApplicationException(excep.Message & vbCrLf & TypeName(Me) & ":" & excep.TargetSite.Name)
        End If

        excep = Nothing
    End Function
    ''' <summary>
    ''' Builds a journal voucher for one GRN from its GrnAnalysis rows, using the caller's command
    ''' and its transaction. It overwrites the command's CommandText and parameters, so the caller
    ''' must not rely on them afterwards. It does nothing when the GRN's analysis total is zero.
    ''' Errors are rethrown wrapped, and InsertData wraps them once more.
    ''' </summary>
    Sub insertFaDetails(ByVal drDocument As DataRow, ByVal sqlcmd As SqlCommand, ByVal strDocumentID As String, ByVal strGrnNo As String)
        Dim sqlda As New SqlDataAdapter
        Dim excep As Exception = Nothing
        Dim dblTotAmt As Double = 0
        Dim dblBankAmt As Double = 0
        Try
            Dim dtGrSt As New DataTable
            Dim dsGrSt As New DataSet
            Dim strFaDocumentID As String = ""
            ' An aggregate with no matching rows still returns one row, holding null, which the
            ' check below turns into 0.
            Dim strSql As String = "select sum(value) as value from grnanalysis where documentID =@DocumentID"
            sqlcmd.CommandText = strSql
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@DocumentID", strDocumentID & "")
            sqlda.SelectCommand = sqlcmd
            ' The adapter runs the shared command, so this read happens inside the caller's
            ' transaction.
            sqlda.Fill(dsGrSt, "GrnAna")
            Dim dblGrnTotAmt As Double
            With dsGrSt.Tables("GrnAna").Rows(0)
                If Not IsDBNull(.Item("value")) Then
                    dblGrnTotAmt = .Item("value")
                Else
                    dblGrnTotAmt = 0
                End If
            End With

            If dblGrnTotAmt = 0 Then
                Exit Sub
            End If


            strSql = " SELECT cast(GRNDataID as varchar(50)) as GRNDataID, cast(FaCenvatDocumentID as varchar(50)) as FaDocumentID from GrnData where documentID =@DocumentID "
            sqlcmd.CommandText = strSql
            sqlda.SelectCommand = sqlcmd
            sqlda.Fill(dsGrSt, "GrnData")
            Dim drHdr As DataRow
            Dim strDocumentNo As String = ""
            Dim strGRNDataID As String = ""
            With dsGrSt.Tables("GrnData").Rows(0)
                strGRNDataID = .Item("GRNDataID")
                If Not IsDBNull(.Item("FaDocumentID")) Then
                    strFaDocumentID = .Item("FaDocumentID")
                End If
            End With

            strSql = " SELECT     YearPeriodID, PERIODID, LocationID"
            strSql &= "  FROM comMonthMstr"
            strSql &= "  WHERE   (LocationID LIKE @LocationID) "
            strSql &= "  and  (@LoginDate BETWEEN FROMDATE AND UPTO_DATE) "
            sqlcmd.CommandText = strSql
            sqlcmd.Parameters.Clear()
            sqlcmd.Parameters.AddWithValue("@LocationID", drDocument("LocationID") & "")
            sqlcmd.Parameters.AddWithValue("@LoginDate", CDate(drDocument("LoginDate")).ToString("MM/dd/yyyy"))
            sqlda.SelectCommand = sqlcmd
            sqlda.Fill(dsGrSt, "comMonthMStr")
            sqlcmd.Parameters.Clear()

            ' This must run before addFaheaderInfo, which adds a row to the HDR table created
            ' here.
            Call CreateDataset(dsGrSt)

            Dim strYearPeriodID As String = dsGrSt.Tables("comMonthMStr").Rows(0)("YearPeriodID").ToString


            Call addFaheaderInfo(dsGrSt.Tables("HDR"), drDocument, strGrnNo, strFaDocumentID, strGRNDataID, strYearPeriodID)


            If dsGrSt.Tables("HDR").Rows(0)("DocumentID") = "" Then

                strFaDocumentID = dsFaCommon.GetNewGuid(sqlcmd)
                With dsGrSt.Tables("HDR").Rows(0)
                    ' PERIODID from the period lookup is passed directly, while YearPeriodID
                    ' travels in the header as MonthID.
                    strDocumentNo = dsFaCommon.InsertDocument1(strFaDocumentID.ToString, .Item("DocDate"), .Item("CompanyID"), .Item("LocationID"), .Item("DueDate"), (.Item("UserID")), (.Item("YearID")), (.Item("MonthID")), .Item("DocDate"), .Item("DocType"), .Item("Narration"), .Item("RefNo"), .Item("RefDate"), .Item("RefNo1"), .Item("RefDate1"), "", "", sqlcmd, dsGrSt.Tables("comMonthMStr").Rows(0)("PERIODID"), False, "", .Item("isRecurring"))
                    strSql = " UPDATE GRNData SET faCenvatDocumentID = @FaDocumentID WHERE (GRNDataID LIKE @GRNDataID)"
                    sqlcmd.CommandText = strSql
                    sqlcmd.Parameters.Clear()
                    sqlcmd.Parameters.AddWithValue("@FaDocumentID", strFaDocumentID & "")
                    sqlcmd.Parameters.AddWithValue("@GRNDataID", .Item("GRNDataID") & "")
                    sqlcmd.ExecuteNonQuery()
                End With
            End If

            ' The first part gives one debit per tax account recorded in GrnAnalysis. The second
            ' part gives credits to the charge account that faChargesMstr maps to each product
            ' type for one fixed purchase charge. For example, Excise 100 and Ecess 2 on a single
            ' product type produce debits of 100 and 2 and a credit of 102.
            strSql = "Select AccountID, Sum(Value) as Debit, 0 as Credit from grnanalysis Where documentID=@DocumentID Group by AccountID"
            strSql &= " union All "
            strSql &= "  Select faChargesMstr.AccountID,0, SUM( GrnAnalysis.Value) from GrnAnalysis "
            strSql &= "  inner join StockPurchase on grnanalysis.StockPurchaseID=StockPurchase.StockPurchaseID "
            strSql &= "  inner join Stock on Stock.DocumentID=GrnAnalysis.DocumentID and StockPurchase.StockID=Stock.StockID"
            strSql &= " inner join product on stock.ProductID=product.ProductID inner join faChargesMstr on faChargesMstr.ProductTypeID=product.ProductTypeID"
            strSql &= " Where PurchaseChargeID='445EA474-C95B-11D7-9313-0050BA8C68AC' and GrnAnalysis.DocumentID=@DocumentID"
            strSql &= " Group by faChargesMstr.AccountID"

            With sqlcmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Parameters.Clear()
                .Parameters.AddWithValue("@DocumentID", strDocumentID & "")
                ' The adapter's SelectCommand is still sqlcmd, so this fill runs the new text.
                sqlda.Fill(dsGrSt, "faChrg")
            End With

            If dsGrSt.Tables("faChrg").Rows.Count > 0 Then
                For intLoopRows As Integer = 0 To dsGrSt.Tables("faChrg").Rows.Count - 1
                    strSql = "INSERT INTO faGeneralLedger"
                    strSql &= " (GeneralLedgerID, AccountType,DocumentID, /*AccountCode,*/ AccountID, Debit, Credit, Narration,LocationID,isContraEntry,seqNo,MainAccountID) "
                    strSql &= " VALUES(NewID()"
                    strSql &= ", 'GLDR'"
                    strSql &= ", @FaDocumentID"
                    strSql &= ", @AccountID"
                    ' A row with a positive Debit is posted on the debit side. Any other row posts
                    ' its Credit, so the first union's rows become debits and the second's become
                    ' credits. A Debit of 102 yields ", 102, 0".
                    If dsGrSt.Tables("faChrg").Rows(intLoopRows)("Debit") > 0 Then
                        strSql &= ", " & dsGrSt.Tables("faChrg").Rows(intLoopRows)("Debit") & ""
                        strSql &= ", 0"
                    Else
                        strSql &= ", 0"
                        strSql &= ", " & dsGrSt.Tables("faChrg").Rows(intLoopRows)("Credit") & ""
                    End If
                    ' Narration is empty, isContraEntry is 0, seqNo is '1' for every line, and
                    ' MainAccountID is NULL.
                    strSql &= ", ''"
                    strSql &= ", @LocationID"
                    strSql &= ", 0"
                    strSql &= ", '1'"
                    strSql &= ", NULL"
                    strSql &= " )"

                    With sqlcmd
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@FaDocumentID", strFaDocumentID & "")
                        .Parameters.AddWithValue("@AccountID", dsGrSt.Tables("faChrg").Rows(intLoopRows)("AccountID").ToString)
                        .Parameters.AddWithValue("@LocationID", dsGrSt.Tables("HDR").Rows(0)("LocationID").ToString)
                        Call dsFaCommon.checkConnectionInTransaction(sqlcmd)
                        .ExecuteNonQuery()
                    End With
                Next
            End If


        Catch exp As Exception
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End Try
    End Sub
    ''' <summary>
    ''' Adds exactly one row to the HDR table. Because dsGrSt is new on each insertFaDetails call,
    ''' the caller's Rows(0) is always this row. DocType is "PSJV" and RefNo reads "GRN No :"
    ''' followed by the GRN number, e.g. "GRN No :G-17". MonthID receives the YearPeriodID.
    ''' </summary>
    Private Sub addFaheaderInfo(ByVal dtHdr As DataTable, ByVal drDocument As DataRow, ByVal strGrnNo As String, ByVal strFaDocumentID As String, ByVal strGRNDataID As String, ByVal strYearPeriodID As String)
        Dim excep As Exception = Nothing
        Try
            Dim drRowHeader As DataRow
            drRowHeader = dtHdr.NewRow
            With drRowHeader
                .Item("DocNo") = ""
                .Item("Docdate") = drDocument("LoginDate")
                .Item("DOCTYPE") = "PSJV"
                .Item("Narration") = ""
                .Item("RefNo") = "GRN No :" & strGrnNo
                .Item("RefNo1") = ""
                .Item("RefDate") = drDocument("LoginDate")
                ' The due date is set to the constant minimum date, matching the HDR date column
                ' defaults.
                .Item("DueDate") = gConstMinimumDate
                .Item("LocShortName") = ""
                .Item("LocationID") = drDocument("LocationID")
                .Item("AccountCode") = ""
                .Item("AccountID") = ""
                .Item("LoginDate") = drDocument("LoginDate")
                .Item("CompanyID") = drDocument("CompanyID")
                .Item("UserID") = drDocument("User")
                .Item("YearID") = drDocument("YearID")
                .Item("MonthID") = strYearPeriodID
                .Item("isRecurring") = "N"
                ' Either the existing FA document ID or an empty string, which insertFaDetails
                ' tests to decide whether to create a new document.
                .Item("DocumentID") = strFaDocumentID
                .Item("GRNDataID") = strGRNDataID

            End With
            dtHdr.Rows.Add(drRowHeader)
        Catch exp As Exception
            excep = exp
        End Try
        If Not excep Is Nothing Then
            Throw New ApplicationException(excep.Message & vbCrLf & TypeName(Me) & ":" & excep.TargetSite.Name)
        End If

        excep = Nothing
    End Sub
    ''' <summary>
    ''' Adds empty HDR, GLDR, Anal, AnalDtls, TDS and Tax tables to the given DataSet, and only HDR
    ''' receives a row in this class. Calling it twice on the same DataSet would fail, because table
    ''' names must be unique there.
    ''' </summary>
    Private Sub CreateDataset(ByVal dstTemp As DataSet)
        Dim dtGLData As New DataTable
        Dim dtAnalysis As New DataTable
        Dim dtAnalysisData As New DataTable
        Dim dtTdsData As New DataTable

        Dim excep As Exception = Nothing
        Try

            Dim dtHdr As DataTable = New DataTable
            With dtHdr

                .TableName = "HDR"
                .Columns.Add("Docdate", Type.GetType("System.DateTime"))
                ' The date columns default to the constant minimum date, so a row that never sets
                ' them still holds a date.
                .Columns("Docdate").DefaultValue = gConstMinimumDate
                .Columns.Add("DocNo", Type.GetType("System.String"))


                .Columns.Add("DOCTYPE", Type.GetType("System.String"))


                .Columns.Add("Narration", Type.GetType("System.String"))

                .Columns.Add("RefNo", Type.GetType("System.String"))
                .Columns.Add("RefDate", Type.GetType("System.DateTime"))
                .Columns("RefDate").DefaultValue = gConstMinimumDate
                .Columns.Add("RefNo1", Type.GetType("System.String"))
                .Columns.Add("RefDate1", Type.GetType("System.DateTime"))
                .Columns("RefDate1").DefaultValue = gConstMinimumDate

                .Columns.Add("LocShortName", Type.GetType("System.String"))

                .Columns.Add("Duedate", Type.GetType("System.DateTime"))
                .Columns("Duedate").DefaultValue = gConstMinimumDate
                .Columns.Add("Logindate", Type.GetType("System.DateTime"))

                .Columns.Add("CompanyID", Type.GetType("System.String"))
                .Columns("CompanyID").DefaultValue = ""

                .Columns.Add("LocationID", Type.GetType("System.String"))
                .Columns.Add("AccountCode", Type.GetType("System.String"))
                .Columns.Add("AccountID", Type.GetType("System.String"))
                .Columns.Add("RefID", Type.GetType("System.String"))
                .Columns("RefID").DefaultValue = ""

                .Columns.Add("UserID", Type.GetType("System.String"))
                .Columns("UserID").DefaultValue = ""


                .Columns.Add("YearID", Type.GetType("System.String"))
                .Columns.Add("MonthID", Type.GetType("System.String"))
                .Columns.Add("isRecurring", Type.GetType("System.String"))

                .Columns.Add("DocumentID", Type.GetType("System.String"))
                ' DocumentID defaults to an empty string, the value insertFaDetails treats as "no
                ' FA document yet".
                .Columns("DocumentID").DefaultValue = ""
                .Columns.Add("GRNDataID", Type.GetType("System.String"))
                dstTemp.Tables.Add(dtHdr)
            End With

            With dtGLData
                .TableName = "GLDR"
                .Columns.Add("AccountType", Type.GetType("System.String"))
                .Columns.Add("AccountID", Type.GetType("System.String"))
                .Columns.Add("MainAccountID", Type.GetType("System.String"))
                .Columns("MainAccountID").DefaultValue = ""
                .Columns.Add("credit", Type.GetType("System.Decimal"))
                .Columns.Add("Debit", Type.GetType("System.Decimal"))
                .Columns.Add("Narration", Type.GetType("System.String"))
                .Columns.Add("TdsValue", Type.GetType("System.String"))

                dstTemp.Tables.Add(dtGLData)
            End With
            With dtAnalysis
                .Columns.Add("AccountID", Type.GetType("System.String"))
                .Columns.Add("LOBID", Type.GetType("System.String"))
                .Columns.Add("LOBName", Type.GetType("System.String"))
                .Columns.Add("CostCenterGroupCode", Type.GetType("System.String"))
                .Columns("CostCenterGroupCode").DefaultValue = ""
                .Columns.Add("CostCenterGroupName", Type.GetType("System.String"))
                .Columns("CostCenterGroupName").DefaultValue = ""
                .Columns.Add("CostCenterCode", Type.GetType("System.String"))
                .Columns("CostCenterCode").DefaultValue = ""
                .Columns.Add("CostCenterName", Type.GetType("System.String"))
                .Columns("CostCenterName").DefaultValue = ""
                .Columns.Add("GroupLevel1Code", Type.GetType("System.String"))
                .Columns("GroupLevel1Code").DefaultValue = ""
                .Columns.Add("GroupLevel2Code", Type.GetType("System.String"))
                .Columns("GroupLevel2Code").DefaultValue = ""
                .Columns.Add("GroupLevel1Name", Type.GetType("System.String"))
                .Columns("GroupLevel1Name").DefaultValue = ""
                .Columns.Add("GroupLevel2Name", Type.GetType("System.String"))
                .Columns("GroupLevel2Name").DefaultValue = ""
                .Columns.Add("Amount", Type.GetType("System.Double"))
                .Columns("Amount").DefaultValue = 0

                .TableName = "Anal"
                dstTemp.Tables.Add(dtAnalysis)
            End With
            With dtAnalysisData
                .TableName = "AnalDtls"
                .Columns.Add("AccountID", Type.GetType("System.String"))
                .Columns.Add("CostCenterGroupCode", Type.GetType("System.String"))
                .Columns.Add("CostCenterCode", Type.GetType("System.String"))

                .Columns.Add("GroupLevel1Code", Type.GetType("System.String"))
                .Columns.Add("GroupLevel2Code", Type.GetType("System.String"))
                .Columns.Add("LOBID", Type.GetType("System.String"))
                dstTemp.Tables.Add(dtAnalysisData)
            End With

            Dim dtTDS As DataTable
            dtTDS = New DataTable

            dtTDS.TableName = "TDS"
            dtTDS.Columns.Add("DocNo", Type.GetType("System.String"))
            dstTemp.Tables.Add(dtTDS)

            Dim dtTax As DataTable
            dtTax = New DataTable
            dtTax.TableName = "Tax"
            dtTax.Columns.Add("DocNo", Type.GetType("System.String"))
            dstTemp.Tables.Add(dtTax)


        Catch excp As Exception
            excep = excp
        End Try

        If Not excep Is Nothing Then
            Throw New ApplicationException(excep.Message & vbCrLf & TypeName(Me) & ":" & excep.TargetSite.Name)
        End If

    End Sub
    ''' <summary>
    ''' For each row of the "dsInv" table, updates the GRN's invoice number, date and type, all in
    ''' one transaction. On success it returns "Successfully Updated", and any failure rolls back
    ''' every row.
    ''' </summary>
    Public Function UpdateInvData(ByVal dsInv As DataSet) As String
        Dim cmd As New SqlCommand
        Dim clsDataBaseLink As New DataBaseAccessSystem
        Dim sqlcon As SqlConnection = clsDataBaseLink.dbConnection
        Dim sqlTran As SqlTransaction = sqlcon.BeginTransaction
        Dim excep As Exception = Nothing
        Dim objCommon As New dsMiscelleanous
        Try
            Dim strDetail As String
            Dim intCtr As Integer = 0
            For intCtr = 0 To dsInv.Tables("dsInv").Rows.Count - 1
                Dim drInv As DataRow = Nothing
                drInv = dsInv.Tables("dsInv").Rows(intCtr)

                strDetail = "update GRNData set InvoiceNumber=@InvoiceNumber," & _
                            "InvoiceDate=@InvoiceDate "
                ' The literal text "NULL" is spliced into the SQL to set InvoiceType to a database
                ' null. Any other value is sent as a parameter.
                If drInv("InvoiceType") = "NULL" Then
                    strDetail = strDetail & " ," & "InvoiceType=" & drInv("InvoiceType") & " "
                Else
                    strDetail = strDetail & " ," & "InvoiceType=@InvoiceType "
                End If

                strDetail = strDetail & " where DocumentID=@DocumentID"


                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = strDetail
                    .Connection = sqlcon
                    .Transaction = sqlTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@InvoiceNumber", drInv("InvoiceNumber") & "")
                    ' The invoice date is sent as a string, and SQL Server converts it to the
                    ' column's date type.
                    .Parameters.AddWithValue("@InvoiceDate", drInv("InvoiceDate") & "")
                    ' @InvoiceType is added in both branches, even though the "NULL" branch does
                    ' not reference it.
                    .Parameters.AddWithValue("@InvoiceType", drInv("InvoiceType") & "")
                    .Parameters.AddWithValue("@DocumentID", drInv("DocumentID") & "")
                    .ExecuteNonQuery()
                End With
            Next
            sqlTran.Commit()
            UpdateInvData = "Successfully Updated"

            sqlTran = Nothing
        Catch exp As Exception
            sqlTran.Rollback()
            sqlTran = Nothing
            excep = exp
        End Try

        If sqlcon.State = ConnectionState.Open Then
            sqlcon.Close()
        End If
        sqlcon = Nothing
        clsDataBaseLink = Nothing

        If Not excep Is Nothing Then
            Throw New ApplicationException(excep.Message & vbCrLf & TypeName(Me) & ":" & excep.TargetSite.Name)
        End If

        excep = Nothing
    End Function
End Class
