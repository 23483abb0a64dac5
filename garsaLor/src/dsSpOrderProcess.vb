' Supports an invoice screen for SmplInvoice records: it loads lookup lists, lists open invoices,
' saves their transport fields (LR number and date, road permit, transporter, mode, cases,
' weight), edits sub-invoice remarks, and cancels an invoice by posting a reversing document that
' returns its stock and restores order and productar quantities. Each method opens its own
' connection through DataBaseAccessSystem and runs parameterised SQL through a single SqlCommand,
' whose parameter collection carries over from one statement to the next. Read methods return
' DataSets, and callers find the results by table names such as OrderProcess, RoadPermit,
' Transport, STADetails and SmplSubInvoice. Write methods run all their statements inside one
' SqlTransaction. Methods that have a Try block record any failure, close the connection in
' Finally, and then throw an ApplicationException.
Imports System.Data.SqlClient
Public Class dsSpOrderProcess

    ''' <summary>
    ''' Builds the form's lookup tables in one DataSet. The first query uses TOP 0, so OrderProcess
    ''' arrives with the invoice grid's columns but no rows; cmdViewInvoice_Click later returns rows
    ''' under the same column names. TransporterName is a literal here because only the column
    ''' layout is needed.
    ''' </summary>
    Public Function frmSpOrderProcess_Load(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet

        Dim strSQL As String = ""
        Dim dstData As New DataSet
        Dim objException As Exception = Nothing
        Dim objDb As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDb.dbConnection()
        Dim oCmd As New SqlCommand
        Dim oDap As New SqlDataAdapter

        Try

            ' Both parameters are added once and stay on oCmd for every query below; a query that
            ' does not mention one of them ignores it. A Nothing ID is sent as an empty string
            ' rather than DBNull.
            oCmd.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            oCmd.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))

            strSQL = " SELECT top 0 CAST(d.DocumentID AS varchar(100)) AS DocumentID,  "
            strSQL &= " d.UserDocumentNumber AS InvoiceNo, d.DocumentDate AS InvoiceDate, "
            strSQL &= " CAST(d.LocationID AS varchar(100)) AS LocationID, l.Name AS LocationName, si.TransporterID, 'TransporterName' AS 'TransporterName', "
            strSQL &= " si.RoadPermitNo, si.LR_No AS LRNo, si.LR_Date AS LRDate, "
            strSQL &= " si.ModeID as ModeID, Code.Name AS ModeOfTransport, si.Cases, si.Weight, SUM(s.Cost) AS Amt, CAST(si.RefOrderID AS varchar(100)) AS OrderID, "
            strSQL &= " d2.DocumentNumber AS OrderNo FROM [Document] AS d INNER JOIN"
            strSQL &= " Stock AS s ON d.DocumentID = s.DocumentID INNER JOIN "
            strSQL &= " comLocMstr AS l ON l.LocationID = d.LocationID INNER JOIN "
            strSQL &= " SmplInvoice AS si ON si.DocumentID = d.DocumentID INNER JOIN "
            strSQL &= " [Document] AS d2 ON si.RefOrderID = d2.DocumentID LEFT OUTER JOIN "
            strSQL &= " Code ON si.ModeID = Code.CodeID "
            strSQL &= " where l.CompanyID = @CompanyID"
            strSQL &= " GROUP BY d.UserDocumentNumber, d.DocumentDate, d.LocationID, l.Name, "
            strSQL &= " si.LR_No, si.LR_Date, d2.DocumentNumber, d.DocumentID, si.RefOrderID,  "
            strSQL &= " si.TransporterID, si.RoadPermitNo, Code.Name, si.ModeID, si.Cases, si.Weight "

            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            ' Fill opens the connection if it is closed and closes it again afterwards, and leaves
            ' an open connection open, so every Fill in this method can share dbConnection.
            oDap.SelectCommand = oCmd
            oDap.Fill(dstData, "OrderProcess")

            ' Only active permits (active = 'Y') of the location are listed, whereas getDetails
            ' lists every permit of a location.
            strSQL = " select cast(locationid as varchar(100)) as LocationID, PermitNumber as RoadPermitNo from roadpermit where locationid =@LocationID and active = 'Y' order by PermitNumber "

            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            oDap.SelectCommand = oCmd
            oDap.Fill(dstData, "RoadPermit")

            strSQL = " select cast(locationid as varchar(100)) as LocationID, TransporterID, TransporterName from transporter where locationid =@LocationID order by TransporterName"

            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            oDap.SelectCommand = oCmd
            oDap.Fill(dstData, "Transport")

            ' Locations are limited to the company and sorted by name, with the code returned as
            ' LocationCode.
            strSQL = "select cast(locationid as varchar(100)) as LocationID, Code as LocationCode, Name as LocationName from comlocmstr where companyid = @CompanyID " & _
                     " order by Name"

            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            oDap.SelectCommand = oCmd
            oDap.Fill(dstData, "Location")

            ' Only lines of business flagged iscompanylob = 'Y' for the company are offered.
            strSQL = " select cast(lobid as varchar(100)) as LOBID, LobName " & _
                    " from comlineofbusiness where iscompanylob = 'Y' and companyid = @CompanyID order by LobName"

            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            oDap.SelectCommand = oCmd
            oDap.Fill(dstData, "LOB")

            ' Transport modes are Code rows whose type is the CodeType named 'modeoftransport';
            ' the subquery must yield a single CodeTypeID, because '=' against a subquery that
            ' returns several rows raises an error.
            strSQL = " select CodeID as ModeID, Name as ModeOfTransport from Code where CodeTypeID = " & _
                     " ( select CodeTypeID from CodeType where Name = 'modeoftransport') "
            strSQL = strSQL & "  and CompanyID = @CompanyID order by name "

            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            oDap.SelectCommand = oCmd
            oDap.Fill(dstData, "ModeOfTransport")

            ' Return takes the DataSet reference before Finally runs, so setting dstData to
            ' Nothing there does not change what the caller receives.
            Return dstData

        Catch ex As Exception
            ' The exception is only recorded here. Finally then closes the connection and throws
            ' an ApplicationException, so the caller receives that exception and never the Nothing
            ' returned on the next line.
            objException = ex
            Return Nothing
        Finally
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
            End If
            ' Setting these to Nothing releases the references only; the connection is the only
            ' object explicitly closed.
            dbConnection = Nothing
            objDb = Nothing
            oCmd = Nothing
            dstData = Nothing
            oDap = Nothing
            If objException IsNot Nothing Then
                ' The new message is the original message, a line break, then the class name, a
                ' colon and the name of the method that threw. Only these texts carry over; the
                ' original exception is not attached as InnerException.
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns up to intCount open invoices of DocumentType 'smst' that were raised at the login
    ''' location (d.LocationID) and whose SmplInvoice location is strLocation, newest first. The
    ''' result goes into an OrderProcess table shaped like the empty one from
    ''' frmSpOrderProcess_Load. strPending = "Pending" selects the variant that keeps only invoices
    ''' without an LR number; any other value, Nothing included, returns all of them.
    ''' </summary>
    Public Function cmdViewInvoice_Click(ByVal strLoginLocationID As String, ByVal strLocation As String, ByVal intCount As Integer, ByVal strPending As String, ByVal gStrComPanyID As String) As DataSet

        Dim strSQL As String = ""
        Dim dstData As New DataSet
        Dim objException As Exception = Nothing
        Dim objDb As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDb.dbConnection()
        Dim oCmd As New SqlCommand
        Dim oDap As New SqlDataAdapter

        Try

            If strPending <> "Pending" Then

                ' intCount is an Integer joined straight into TOP, so 25 gives 'top 25'; 0 returns
                ' no rows and a negative count is rejected by SQL Server. Amt is the sum of
                ' Stock.Cost over the invoice's stock rows, which is why every other selected
                ' column is listed in GROUP BY. The HAVING test on l.locationid is valid because
                ' that column is grouped, and it keeps the same rows a WHERE test would.
                strSQL = "SELECT  top " & intCount & "  CAST(d.DocumentID AS varchar(100)) AS DocumentID,  " & _
                        "d.UserDocumentNumber AS InvoiceNo, d.DocumentDate AS InvoiceDate,  " & _
                        " CAST(l.LocationID AS varchar(100)) AS LocationID, l.Name AS LocationName,  " & _
                        "si.TransporterID, t.TransporterName AS TransporterName,  " & _
                        "si.RoadPermitNo, si.LR_No AS LRNo, si.LR_Date AS LRDate, si.ModeID,si.Cases, si.Weight, Code.Name AS ModeOfTransport,  " & _
                        "SUM(s.Cost) AS Amt, CAST(si.RefOrderID AS varchar(100)) AS OrderID, d2.UserDocumentNumber AS OrderNo " & _
                        "FROM [Document] AS d INNER JOIN " & _
                        "Stock AS s ON d.DocumentID = s.DocumentID INNER JOIN SmplInvoice AS si ON si.DocumentID = d.DocumentID INNER JOIN " & _
                        " comLocMstr AS l ON l.LocationID = si.LocationID INNER JOIN " & _
                        " [Document] AS d2 ON si.RefOrderID = d2.DocumentID LEFT OUTER JOIN " & _
                        " Code ON si.ModeID = Code.CodeID LEFT OUTER JOIN Transporter AS t " & _
                        "ON t.TransporterID = si.TransporterID " & _
                        "WHERE     (d.Status = 'open') AND (d.DocumentType = 'smst') " & _
                        "and d.companyid = @CompanyID " & _
                        "and d.locationID = @LoginLocationID " & _
                        "GROUP BY d.UserDocumentNumber, d.DocumentDate, l.LocationID, l.Name, " & _
                        "si.LR_No, si.LR_Date, d2.UserDocumentNumber, d.DocumentID, si.RefOrderID,  " & _
                        "si.TransporterID, si.RoadPermitNo, d.LOBID, t.TransporterName, Code.Name, si.ModeID, si.Cases, si.Weight having l.locationid = @Location " & _
                        "ORDER BY d.DocumentDate desc, InvoiceNo desc"

            Else

                ' This text matches the branch above except for 'si.LR_No is null'. Any change to
                ' the columns, joins or grouping must be made in both strings so the two results
                ' keep the same shape.
                strSQL = "SELECT  top " & intCount & "  CAST(d.DocumentID AS varchar(100)) AS DocumentID,  " & _
                        "d.UserDocumentNumber AS InvoiceNo, d.DocumentDate AS InvoiceDate,  " & _
                        " CAST(l.LocationID AS varchar(100)) AS LocationID, l.Name AS LocationName,  " & _
                        "si.TransporterID, t.TransporterName AS TransporterName,  " & _
                        "si.RoadPermitNo, si.LR_No AS LRNo, si.LR_Date AS LRDate, si.ModeID,si.Cases, si.Weight, Code.Name AS ModeOfTransport,  " & _
                        "SUM(s.Cost) AS Amt, CAST(si.RefOrderID AS varchar(100)) AS OrderID, d2.UserDocumentNumber AS OrderNo " & _
                        "FROM [Document] AS d INNER JOIN " & _
                        "Stock AS s ON d.DocumentID = s.DocumentID INNER JOIN SmplInvoice AS si ON si.DocumentID = d.DocumentID INNER JOIN " & _
                        " comLocMstr AS l ON l.LocationID = si.LocationID INNER JOIN " & _
                        " [Document] AS d2 ON si.RefOrderID = d2.DocumentID LEFT OUTER JOIN " & _
                        " Code ON si.ModeID = Code.CodeID LEFT OUTER JOIN Transporter AS t " & _
                        "ON t.TransporterID = si.TransporterID " & _
                        "WHERE     (d.Status = 'open') AND (d.DocumentType = 'smst') " & _
                        "and d.companyid = @CompanyID " & _
                        "and d.locationID = @LoginLocationID " & _
                        "and si.LR_No is null " & _
                        "GROUP BY d.UserDocumentNumber, d.DocumentDate, l.LocationID, l.Name, " & _
                        "si.LR_No, si.LR_Date, d2.UserDocumentNumber, d.DocumentID, si.RefOrderID,  " & _
                        "si.TransporterID, si.RoadPermitNo, d.LOBID, t.TransporterName, Code.Name, si.ModeID, si.Cases, si.Weight having l.locationid = @Location " & _
                        "ORDER BY d.DocumentDate desc, InvoiceNo desc"

            End If

            ' The parameters are added after the text is chosen because both variants use the same
            ' three names.
            oCmd.Parameters.AddWithValue("@CompanyID", If(gStrComPanyID, ""))
            oCmd.Parameters.AddWithValue("@LoginLocationID", If(strLoginLocationID, ""))
            oCmd.Parameters.AddWithValue("@Location", If(strLocation, ""))

            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            oDap.SelectCommand = oCmd
            ' A failure here reaches the Catch, and Finally then turns it into an
            ' ApplicationException.
            oDap.Fill(dstData, "OrderProcess")

            Return dstData

        Catch ex As Exception
            objException = ex
            Return Nothing
        Finally
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
            End If
            dbConnection = Nothing
            objDb = Nothing
            oCmd = Nothing
            dstData = Nothing
            oDap = Nothing
            If objException IsNot Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes the transport fields of every row in the 'smplInvoice' table back to SmplInvoice,
    ''' matching on DocumentID, all within one transaction. Each row must have the columns LR_No,
    ''' LR_Date, RoadPermitNo, DocumentID, TransporterID, ModeID, Cases, Weight and Amt; the value
    ''' of Amt is stored in Amount. An empty table commits nothing and still returns "Data saved
    ''' successfully".
    ''' </summary>
    Public Function CmdSave_Click(ByVal dstData As DataSet) As String


        Dim strSQL As String = ""
        Dim objException As Exception = Nothing
        Dim objDb As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDb.dbConnection()
        ' BeginTransaction needs an open connection, so this relies on dbConnection() returning
        ' one that is already open. The call sits before Try, so a failure here is not handled by
        ' the Catch below.
        Dim dbTrans As SqlTransaction = dbConnection.BeginTransaction()
        Dim oCmd As New SqlCommand

        Try

            ' CommandText starts empty and is replaced for each row. The Connection and
            ' Transaction set once here serve every update in the loop, and a command on a
            ' connection with a pending transaction must carry that transaction.
            strSQL = ""
            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = dbTrans
            End With

            Dim TblRow As DataRow
            Dim i As Integer
            For i = 0 To dstData.Tables("smplInvoice").Rows.Count - 1

                TblRow = dstData.Tables("smplInvoice").Rows(i)

                strSQL = "update smplinvoice set LR_No = @LR_No, LR_Date = @LR_Date, RoadPermitNo = @RoadPermitNo, Amount = @Amt, "
                strSQL = strSQL & " Cases = @Cases, Weight = @Weight, TransporterID = @TransporterID, ModeID = @ModeID where DocumentID = @DocumentID"

                ' The collection is cleared on each pass because every row adds the same nine
                ' names, and a name declared twice makes SQL Server reject the statement.
                oCmd.Parameters.Clear()
                oCmd.CommandText = strSQL
                ' Cell values go in unchanged, so a DBNull cell writes NULL. Cases, Weight and Amt
                ' are sent as VarChar, and the server converts them if the column types differ.
                oCmd.Parameters.Add("@LR_No", SqlDbType.VarChar).Value = TblRow("LR_No")
                oCmd.Parameters.Add("@LR_Date", SqlDbType.DateTime).Value = TblRow("LR_Date")
                oCmd.Parameters.Add("@RoadPermitNo", SqlDbType.VarChar).Value = TblRow("RoadPermitNo")
                oCmd.Parameters.Add("@DocumentID", SqlDbType.VarChar).Value = TblRow("DocumentID").ToString
                oCmd.Parameters.Add("@TransporterID", SqlDbType.VarChar).Value = TblRow("TransporterID")
                oCmd.Parameters.Add("@ModeID", SqlDbType.VarChar).Value = TblRow("ModeID")
                oCmd.Parameters.Add("@Cases", SqlDbType.VarChar).Value = TblRow("Cases")
                oCmd.Parameters.Add("@Weight", SqlDbType.VarChar).Value = TblRow("Weight")
                oCmd.Parameters.Add("@Amt", SqlDbType.VarChar).Value = TblRow("Amt")

                oCmd.ExecuteNonQuery()
                TblRow = Nothing
            Next

            ' The commit comes only after every row has been updated; if the third of five rows
            ' fails, the rollback in Catch also undoes the first two.
            dbTrans.Commit()

            Return "Data saved successfully"

        Catch ex As Exception
            ' Rollback undoes every update made by this call. The "Error" returned below is
            ' replaced by the ApplicationException thrown from Finally.
            dbTrans.Rollback()
            objException = ex
            Return "Error"
        Finally
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
            End If
            dbConnection = Nothing
            dbTrans = Nothing
            objDb = Nothing
            oCmd = Nothing
            If objException IsNot Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reloads the permit and transporter lists for one location, as used when another location is
    ''' picked. Unlike the load method, it lists permits regardless of their active flag. There is
    ''' no Try block, so a database error reaches the caller as the original exception, and the
    ''' closing steps below run only on the success path.
    ''' </summary>
    Public Function getDetails(ByVal strLocation As String) As DataSet

        Dim strSQL As String = ""
        Dim dstData As New DataSet
        Dim objDb As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDb.dbConnection()
        Dim oCmd As New SqlCommand
        Dim oDap As New SqlDataAdapter

        ' One parameter serves both queries because oCmd is reused.
        oCmd.Parameters.AddWithValue("@Location", If(strLocation, ""))

        strSQL = " select cast(locationid as varchar(100)) as LocationID, PermitNumber as RoadPermitNo from roadpermit "
        strSQL = strSQL & " where locationid = @Location order by PermitNumber"

        With oCmd
            .Connection = dbConnection
            .CommandType = CommandType.Text
            .CommandText = strSQL
        End With

        oDap.SelectCommand = oCmd
        oDap.Fill(dstData, "RoadPermit")

        strSQL = " select cast(locationid as varchar(100)) as LocationID, TransporterID, TransporterName from transporter  "
        strSQL = strSQL & " where locationid = @Location order by transporterName"
        With oCmd
            .Connection = dbConnection
            .CommandType = CommandType.Text
            .CommandText = strSQL
        End With

        oDap.SelectCommand = oCmd
        oDap.Fill(dstData, "Transport")

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDb = Nothing
        oCmd = Nothing

        Return dstData

    End Function

    ''' <summary>
    ''' Cancels an invoice and posts a reversing document of type 'RSMST' in one transaction. The
    ''' invoice is marked Cancelled. A new header copies it, and its stock rows are copied as
    ''' receipts. The referenced order lines' pendingqty and productar's approvedqty are raised by
    ''' the invoiced quantities, and the order's ImportStatus is reset to Pending. Returns "Data
    ''' deleted successfully" after the commit.
    ''' </summary>
    Public Function CmdDelete_Click(ByVal strDocumentID As String, ByVal strusername As String, ByVal dtLoginDate As Date) As String

        Dim strSQL As String = ""
        Dim objException As Exception = Nothing
        Dim objDb As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDb.dbConnection()
        Dim strOrderID As String = ""
        ' As in CmdSave_Click, the transaction is started before Try and needs the connection to
        ' be open already.
        Dim dbTrans As SqlTransaction = dbConnection.BeginTransaction()
        Dim oCmd As New SqlCommand
        Dim objDS As New dsMiscelleanous
        Dim oDap As New SqlDataAdapter
        Dim dstData As New DataSet
        Dim dblNarrationID As Double

        Try

            strSQL = ""
            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = dbTrans
            End With

            ' @DocumentID and @UserName stay on oCmd for every statement below. @CopyDocID and
            ' @OrderID are added only once their values are known, and each exactly once, because
            ' a name may appear on the command only one time.
            oCmd.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
            oCmd.Parameters.AddWithValue("@UserName", If(strusername, ""))

            ' The cancel runs first. The header select and the header copy below still read this
            ' same row, but they use columns this update does not change, and the copy sets its
            ' own status.
            strSQL = "update document set status = 'Cancelled', ImportStatus = 'Cancelled' where documentid = @DocumentID"

            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()

            strSQL = "select cast(CompanyID as varchar(100)) as CompanyID, cast(LocationID as varchar(100)) as LocationID, cast(YearID as varchar(100)) as YearID, DocumentDate from Document where DocumentID =  @DocumentID "

            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            oDap.SelectCommand = oCmd
            ' Rows(0) below assumes the document exists. An unknown DocumentID makes it throw, and
            ' the whole cancellation is rolled back.
            oDap.Fill(dstData, "Reverse")


            ' Get_Doc_ID receives the same connection and transaction as this method. Its result
            ' becomes both the user and the system document number of the reversal.
            dblNarrationID = objDS.Get_Doc_ID(dbConnection, dbTrans, dstData.Tables("Reverse").Rows(0).Item("CompanyID"), dstData.Tables("Reverse").Rows(0).Item("LocationID"), "RSMST", dstData.Tables("Reverse").Rows(0).Item("YearID"), dtLoginDate, "", "", "")
            ' CInt rounds to a whole number, with halves going to the even number, and the result
            ' is stored back into the Double. A value of 12 is therefore written into the SQL text
            ' as '12', with no decimals.
            dblNarrationID = CInt(dblNarrationID)

            Dim strCopyDocID As String

            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                ' The new GUID is fetched first so the reversal's DocumentID is known before the
                ' insert and can be reused as @CopyDocID for its stock rows.
                .CommandText = "Select NewID()"
            End With

            strCopyDocID = oCmd.ExecuteScalar.ToString
            oCmd.Parameters.AddWithValue("@CopyDocID", strCopyDocID)

            ' The reversal header copies company, location, LOB, year, exchange rate, currency and
            ' refdate from the invoice, points referenceid at the invoice, and sets type RSMST,
            ' status Open and ImportStatus Pending. documentdate is the login date written as
            ' month/day/year text, while PreparedDate and IssuedDate use the Date's default string
            ' form for the current culture.
            strSQL = "insert into document(documentid,companyid,locationid,lobid,referenceid,"
            strSQL = strSQL & " yearid,documenttype,documentdate,userdocumentnumber,documentnumber," & _
             " exchangerate,status,currencyid,importstatus,sysdate,refdate, PreparedBy, IssuedBy, PreparedDate, IssuedDate)" & _
             " (select @CopyDocID,companyid,locationid,lobid,@DocumentID,"
            strSQL = strSQL & " yearid,'RSMST','" & _
           dtLoginDate.ToString("MM/dd/yyyy") & "' ,'" & _
           dblNarrationID & "','" & _
           dblNarrationID & "',exchangerate, 'Open',"
            strSQL = strSQL & " currencyid, 'Pending', getdate(),refdate, @UserName, @UserName,'" & dtLoginDate & "','" & dtLoginDate & "' from document "
            strSQL = strSQL & " where documentid = @DocumentID )"

            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()

            ' Every stock row of the invoice is copied under the reversal with a new StockID. Its
            ' outquantity moves into inquantity and outquantity becomes 0, so a row that issued 10
            ' units becomes a row receiving 10, with cost, status and isposted unchanged.
            strSQL = "insert into stock(stockid,documentid, productid, productarid, batch, storeid,"
            strSQL = strSQL & " accountid, inquantity, outquantity,source, cost, status, isposted, refquantity)"
            strSQL = strSQL & " (select newid(),@CopyDocID, productid, productarid, batch, storeid, accountid,"
            strSQL = strSQL & " outquantity, 0, source, cost, status, isposted, refquantity from stock "
            strSQL = strSQL & " where documentid = @DocumentID)"

            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()

            strSQL = "select reforderid from smplinvoice where documentid = @DocumentID"
            oCmd.CommandText = strSQL
            ' ExecuteScalar returns Nothing when the document has no SmplInvoice row, and calling
            ' ToString on it then throws, which rolls back everything done above.
            strOrderID = oCmd.ExecuteScalar.ToString
            oCmd.Parameters.AddWithValue("@OrderID", strOrderID)

            ' Invoice lines are summed per order, product, marketing hierarchy and employee, and
            ' each sum is added back to the matching order line's pendingqty. Two lines of 4 and 6
            ' with the same product, hierarchy and employee raise that order line by 10. Order
            ' lines with no matching invoice lines are left unchanged.
            strSQL = " update smplorderdtls set smplorderdtls.pendingqty = smplorderdtls.pendingqty + SmplInvDtls.qty "
            strSQL = strSQL & " from smplorderdtls inner join "
            strSQL = strSQL & " (select sum(qty) as qty, RefOrderID, ProductID, MarketingHierarchyID,EmployeeID "
            strSQL = strSQL & " from SmplInvDtls where documentid = @DocumentID "
            strSQL = strSQL & " group by RefOrderID,ProductID, MarketingHierarchyID,EmployeeID) as "
            strSQL = strSQL & " SmplInvDtls on smplorderdtls.DocumentID = SmplInvDtls.RefOrderID "
            strSQL = strSQL & " and SmplOrderDtls.ProductID = SmplInvDtls.ProductID and "
            strSQL = strSQL & " SmplOrderDtls.MarketingHierarchyID = SmplInvDtls.MarketingHierarchyID and "
            strSQL = strSQL & " SmplOrderDtls.Employeeid = SmplInvDtls.EmployeeID "
            strSQL = strSQL & " and smplorderdtls.documentid = @OrderID "

            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()


            ' approvedqty rises by the invoiced quantity summed per product and productarid,
            ' joined to productar on productarid only.
            strSQL = "  update productar set productar.approvedqty = productar.approvedqty + smplinvdtls.Qty from productar inner join "
            strSQL = strSQL & " (select sum(qty) as Qty, productid,productarid from smplinvdtls where documentid = @DocumentID"
            strSQL = strSQL & " group by productid,productarid) smplinvdtls on productar.productarid = smplinvdtls.productarid"

            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()

            ' Only the order's ImportStatus is reset; its Status column is left as it is.
            strSQL = "update document set ImportStatus = 'Pending' where documentid = @OrderID"

            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()

            ' The cancellation, the reversal and all quantity changes become permanent only here.
            ' Any earlier failure reaches the Catch and is rolled back as a whole.
            dbTrans.Commit()
            Return "Data deleted successfully"

        Catch ex As Exception
            dbTrans.Rollback()
            objException = ex
            Return "Error"
        Finally
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
            End If
            dbConnection = Nothing
            dbTrans = Nothing
            objDb = Nothing
            oCmd = Nothing
            If objException IsNot Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads one invoice's lines with product, employee and marketing hierarchy (STADetails), and
    ''' its sub-invoices with employee and address details (SmplSubInvoice).
    ''' </summary>
    Public Function getInvoiceDetails(ByVal strDocumentID As String, ByVal strLocationID As String) As DataSet

        Dim strSQL As String = ""
        Dim dstData As New DataSet
        Dim objException As Exception = Nothing
        Dim objDb As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDb.dbConnection()
        Dim oCmd As New SqlCommand
        Dim oDap As New SqlDataAdapter

        Try

            oCmd.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
            oCmd.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))

            ' A line without an employee shows 'VACANT' as both ID and name, because of the left
            ' join and ISNULL. The document and location tests sit in the ON clause of the inner
            ' join to cmsmarketinghierarchy, which filters the same way a WHERE clause would.
            ' Lines whose hierarchy ID has no match are dropped.
            strSQL = " select cast(sid.DocumentID as varchar(100)) as DocumentID, cast(sid.ProductID as varchar(100)) as ProductID," & _
                     " p.code as ProductCode, p.name as ProductName, sid.batchID as BatchNo," & _
                     " sid.Qty as AllocQty, isnull(sid.EmployeeID,'VACANT') as EmployeeID, isnull(e.EmployeeName,'VACANT') as EmployeeName," & _
                     " sid.MarketingHierarchyID, mh.MarketingHierarchyCode, mh.MarketingHierarchyName" & _
                     " from smplinvdtls sid inner join product p on sid.productid = p.productid " & _
                     " left outer join cmsemployee e on sid.employeeid = e.employeeid" & _
                     " inner join cmsmarketinghierarchy mh on sid.MarketingHierarchyID = mh.MarketingHierarchyID and " & _
                     " sid.DocumentID =@DocumentID and sid.locationID = @LocationID"
            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            oDap.SelectCommand = oCmd
            oDap.Fill(dstData, "STADetails")


            ' YN is the constant 'N' on every row, giving the caller a flag column to set. Only
            ' addresses with AddressTypeID '22' are joined. City and state names come from
            ' cmsMarketingHierarchy, joined twice under the aliases city and state. A sub-invoice
            ' without such an address still appears with NULL address fields, and one with several
            ' such addresses appears once per address.
            strSQL = " SELECT 'N' as YN, SmplSubInvoice.DocumentID, SmplSubInvoice.SubInvoiceNo, cmsMarketingHierarchy.MarketingHierarchyCode, "
            strSQL &= " cmsMarketingHierarchy.MarketingHierarchyName, "
            strSQL &= " cmsEmployee.EmployeeCode, cmsEmployee.EmployeeName, ISNULL(SmplSubInvoice.REMARKS,'') AS REMARKS, cmsAddress.Address, "
            strSQL &= " cmsAddress.CityID,city.marketinghierarchyname as City, cmsAddress.StateID,state.marketinghierarchyname as State, cmsAddress.ZipCode, "
            strSQL &= " cmsAddress.CountryID, SmplSubInvoice.MarketingHierarchyID, SmplSubInvoice.EmployeeID"
            strSQL &= " FROM SmplSubInvoice LEFT OUTER JOIN"
            strSQL &= " cmsMarketingHierarchy ON SmplSubInvoice.MarketingHierarchyID = cmsMarketingHierarchy.MarketingHierarchyID "
            strSQL &= " LEFT OUTER JOIN"
            strSQL &= " cmsEmployee ON SmplSubInvoice.EmployeeID = cmsEmployee.EmployeeID LEFT OUTER JOIN"
            strSQL &= " cmsAddress ON SmplSubInvoice.EmployeeID = cmsAddress.SourceID AND "
            strSQL &= " cmsAddress.AddressTypeID = '22'  "
            strSQL &= " Left Outer join cmsMarketingHierarchy city on cmsAddress.CityID = city.MarketingHierarchyID   "
            strSQL &= " Left Outer join cmsMarketingHierarchy state on cmsAddress.StateID  =state .MarketingHierarchyID"
            strSQL &= " where SmplSubInvoice.DocumentID =@DocumentID "
            strSQL &= " ORDER BY SmplSubInvoice.SubInvoiceNo"
            With oCmd
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSQL
            End With

            oDap.SelectCommand = oCmd
            oDap.Fill(dstData, "SmplSubInvoice")

            Return dstData

        Catch ex As Exception
            objException = ex
            Return Nothing
        Finally
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
            End If
            dbConnection = Nothing
            objDb = Nothing
            oCmd = Nothing
            dstData = Nothing
            oDap = Nothing
            If objException IsNot Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the latest DocumentDate held in Counters for the company and location.
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As Date

        Dim objCommand As New SqlCommand
        Dim objDatabase As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDatabase.dbConnection()
        Dim objDataReader As SqlDataReader = Nothing
        Dim objException As Exception = Nothing
        Dim strSQL As String

        Try

            ' MAX always yields exactly one row, so the loop reads at most one value. With no
            ' matching Counters rows, that value is NULL.
            strSQL = " Select max(DocumentDate) as DocumentDate from Counters where"
            strSQL = strSQL & " Counters.CompanyID = @CompanyID"
            strSQL = strSQL & " And Counters.LocationID = @LocationID"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = dbConnection
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With

            ' Unlike Fill, ExecuteReader does not open the connection itself, so this relies on
            ' dbConnection() returning an open connection.
            objDataReader = objCommand.ExecuteReader()

            While objDataReader.Read()
                ' Assigning to the function name sets the return value. For NULL, IIf gives
                ' Nothing, which converts to the default Date (Date.MinValue), so callers get that
                ' value rather than an error. IIf evaluates both branches, which is harmless here
                ' because reading the same column twice from the current row is allowed.
                GetDocDat = IIf(IsDBNull(objDataReader("DocumentDate")) = True, Nothing, objDataReader("DocumentDate"))
                Exit While
            End While
            objDataReader.Close()

            objCommand = Nothing

        Catch ex As Exception
            ' The reader is closed here too because the normal close above is skipped when an
            ' exception happens before it.
            If objDataReader IsNot Nothing Then
                objDataReader.Close()
            End If
            objCommand = Nothing
            objException = ex
        Finally
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
            End If
            dbConnection = Nothing
            objDatabase = Nothing
            If objException IsNot Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the products, batches and quantities of one sub-invoice, with manufacture date, expiry
    ''' date and rate from ProductBatch. A sub-invoice's lines are the invoice lines that share its
    ''' DocumentID, EmployeeID and MarketingHierarchyID. Lines with no matching Product or
    ''' ProductBatch row are dropped by the inner joins. There is no Try block, so errors reach the
    ''' caller unchanged.
    ''' </summary>
    Public Function cmdInvoiceDetails_Click(ByVal strDocumentID As String, ByVal strSubInvoiceNo As String) As DataSet

        Dim strSQL As String = ""
        Dim dstData As New DataSet
        Dim objDb As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDb.dbConnection()
        Dim oCmd As New SqlCommand
        Dim oDap As New SqlDataAdapter

        oCmd.Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
        oCmd.Parameters.AddWithValue("@SubInvoiceNo", If(strSubInvoiceNo, ""))

        strSQL = " SELECT Product.Code, Product.Name, SmplInvDtls.BatchID, SmplInvDtls.Qty, "
        strSQL &= "  ProductBatch.MfgDate, ProductBatch.ExpDate, ProductBatch.Rate"
        strSQL &= " FROM SmplSubInvoice INNER JOIN"
        strSQL &= " SmplInvDtls ON SmplSubInvoice.DocumentID = SmplInvDtls.DocumentID "
        strSQL &= " AND SmplSubInvoice.EmployeeID = SmplInvDtls.EmployeeID AND "
        strSQL &= " SmplSubInvoice.MarketingHierarchyID = SmplInvDtls.MarketingHierarchyID INNER JOIN"
        strSQL &= " Product ON SmplInvDtls.ProductID = Product.ProductID INNER JOIN"
        strSQL &= " ProductBatch ON SmplInvDtls.ProductID = ProductBatch.ProductID "
        strSQL &= " AND SmplInvDtls.BatchID = ProductBatch.BatchID"
        strSQL &= " WHERE (SmplSubInvoice.DocumentID = @DocumentID)  and"
        strSQL &= " (SmplSubInvoice.SubInvoiceNo = @SubInvoiceNo)"
        With oCmd
            .Connection = dbConnection
            .CommandType = CommandType.Text
            .CommandText = strSQL
        End With

        oDap.SelectCommand = oCmd
        ' Fill opens and closes the connection itself, so the check below usually finds it already
        ' closed.
        oDap.Fill(dstData, "SmplInvDtls")

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDb = Nothing
        oCmd = Nothing

        Return dstData

    End Function

    ''' <summary>
    ''' Saves the Remarks of every row in the 'smplInvoiceDtls' table to SmplSubInvoice in one
    ''' transaction, matching on DocumentID and EmployeeID only, so every sub-invoice of that
    ''' employee in the document receives the same text. ToString turns a DBNull remark into an
    ''' empty string, so an empty cell clears the remark rather than writing NULL.
    ''' </summary>
    Public Function CmdUpdateRemarks_Click(ByVal dstData As DataSet) As String

        Dim strSQL As String = ""
        Dim objException As Exception = Nothing
        Dim objDb As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDb.dbConnection()
        ' As in CmdSave_Click, the transaction starts before Try and needs an open connection.
        Dim dbTrans As SqlTransaction = dbConnection.BeginTransaction()
        Dim oCmd As New SqlCommand

        Try

            Dim TblRow As DataRow

            Dim i As Integer

            For i = 0 To dstData.Tables("smplInvoiceDtls").Rows.Count - 1

                TblRow = dstData.Tables("smplInvoiceDtls").Rows(i)

                strSQL = "update SmplSubInvoice set Remarks=@Remarks"
                strSQL = strSQL & " where DocumentID = @DocumentID" & " And EmployeeID=@EmployeeID"

                ' Clearing stops the three names from piling up across rows, which would make the
                ' server reject the statement.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("@Remarks", TblRow("Remarks").ToString)
                oCmd.Parameters.AddWithValue("@DocumentID", TblRow("DocumentID").ToString)
                oCmd.Parameters.AddWithValue("@EmployeeID", TblRow("EmployeeID").ToString)

                ' Connection and Transaction are set on every pass; a command that runs on a
                ' connection with a pending transaction must carry that transaction or SqlClient
                ' refuses to execute it.
                oCmd.Connection = dbConnection
                oCmd.Transaction = dbTrans
                oCmd.CommandText = strSQL
                oCmd.ExecuteNonQuery()
                TblRow = Nothing
            Next

            ' The commit covers all rows together. If any row fails, the Catch rolls back all
            ' earlier remark updates of this call.
            dbTrans.Commit()

            Return "Remarks Updated Successfully"

        Catch ex As Exception
            ' Rollback restores every remark changed so far. Finally then throws an
            ' ApplicationException in place of the "Error" string.
            dbTrans.Rollback()
            objException = ex
            Return "Error"
        Finally
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
            End If
            dbConnection = Nothing
            dbTrans = Nothing
            objDb = Nothing
            oCmd = Nothing
            If objException IsNot Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function
End Class
