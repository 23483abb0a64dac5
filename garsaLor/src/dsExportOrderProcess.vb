Imports System.Data.SqlClient

'-- Namespace starts
Public Class dsExportOrderProcess
    ''' <summary>
    ''' Builds one DataSet for an export screen with two tables. "Customer" holds the debtor
    ''' accounts tied to the given location. "TBpackingdtls" holds the packing-list parameter value.
    ''' Only the location argument reaches the SQL. Both fills share one command and one adapter.
    ''' Any failure comes back as an ApplicationException carrying the original message, the class
    ''' name and the name of the failing method.
    ''' </summary>
    Public Function FillCustomer(ByVal StrCom_Id As String, ByVal StrLoc_Id As String, ByVal StrLob_Id As String) As DataSet

        'Declaration Part
        Dim objException As Exception = Nothing
        Dim dstCustomer As DataSet
        Dim sqlDBConnection As SqlClient.SqlConnection
        Dim daCustomer As SqlClient.SqlDataAdapter
        Dim DBConnection As New DataBaseAccessSystem
        Dim sqlCmd As New SqlCommand
        'Initilising Connection Part
        sqlDBConnection = DBConnection.dbConnection
        daCustomer = New SqlClient.SqlDataAdapter
        dstCustomer = New DataSet
        Try
            'Declaring Local Variable
            Dim strSQLQuery As String = ""

            ' The joins keep a customer only when its location row points at an SndAccounts row of
            ' the same SND location, and that account has a limit row. DISTINCT folds the repeats
            ' that arise when one account has several matching limit rows. CustomerID is cast to
            ' varchar(36) so the column arrives as text, not as a uniqueidentifier.
            strSQLQuery = "select distinct sndaccounts.ACC_ID ,sndaccounts.ACC_CODE,cast(comCustomerMstr.CustomerID as varchar(36)) as CustomerID, "
            strSQLQuery += " comCustomerMstr.CustomerCode, comCustomerMstr.CustomerName, sndaccounts.ACC_NAME"
            strSQLQuery += " from comCustomerMstr inner join comcustomerloc ON comCustomerMstr.CustomerID=comcustomerloc.CustomerID "
            strSQLQuery += " inner join comLocMstr on comcustomerloc.LocationID =comLocMstr.LocationID  "
            strSQLQuery += " inner join SndAccounts ON "
            strSQLQuery += " SndAccounts.ACC_ID = comcustomerloc.SND_ACC_ID And SndAccounts.LOC_ID = comLocMstr.SND_LOC_ID"
            ' The location filter sits in the join condition instead of WHERE. With an inner join
            ' the rows returned are the same either way.
            strSQLQuery = strSQLQuery + " and  comcustomerloc.LocationID=@LocationID "
            strSQLQuery += " inner join SndAccountLimit on SndAccountLimit.acc_id = SndAccounts.acc_id"
            strSQLQuery += " and SndAccountLimit.LOC_ID = SndAccounts.LOC_ID and SndAccountLimit.COM_ID = SndAccounts.COM_ID"
            ' Only accounts of type 'D' whose limit row is active ('Y') are listed, sorted by
            ' account name.
            strSQLQuery += " WHERE  (SndAccounts.ACC_TYPE = 'D') AND "
            strSQLQuery += "  (SndAccountLimit.ISACTIVE = 'Y') order by ACC_NAME ASC"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = sqlDBConnection
                ' If(...) gives the parameter a String even when the caller passes Nothing.
                .Parameters.AddWithValue("@LocationID", If(StrLoc_Id, ""))
            End With
            daCustomer.SelectCommand = sqlCmd
            ' If the connection is handed over closed, Fill opens it and closes it again. If it is
            ' already open, Fill leaves it open. Finally closes it in both cases.
            daCustomer.Fill(dstCustomer, "Customer")

            ' The same command object is reused. @LocationID stays attached but is not referenced
            ' by this text.
            strSQLQuery = "select ParamValue from comParameter where ParamName='gStrPackingList'"
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = strSQLQuery
            sqlCmd.Connection = sqlDBConnection

            daCustomer.SelectCommand = sqlCmd
            ' Yields a single ParamValue column. The table has zero rows when gStrPackingList is
            ' not defined in comParameter.
            daCustomer.Fill(dstCustomer, "TBpackingdtls")

            ' The return value is fixed here. Finally still runs before the caller receives it.
            Return dstCustomer
        Catch ex As Exception
            'Setting Object into Exception Object for Throwing Exception
            objException = ex
        Finally
            'destroying of objects
            If sqlDBConnection.State = ConnectionState.Open Then sqlDBConnection.Close()
            sqlDBConnection = Nothing
            daCustomer = Nothing
            sqlCmd = Nothing
            DBConnection = Nothing

            If Not (objException Is Nothing) Then
                ' The message is built as: original message, a line break, then
                ' "dsExportOrderProcess:" and the name of the method where the original exception
                ' was raised. That method may belong to ADO.NET rather than this class.
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists posted export invoices (document type EXIN, status 'Y') for one company and location
    ''' in a date range, with the customer and the originating sales order. Filters come from the
    ''' first row of the "Param" table: intNoOfDoc, Com_Id, Loc_Id, From_date, To_Date and Acc_Id.
    ''' Each editable shipping value is selected twice, once as OldX and once as X. The grid edits
    ''' X, and UpdateLrDetails compares it with OldX to decide what to write and how to adjust the
    ''' ledger.
    ''' </summary>
    Public Function GetInvoices(ByVal dsParameter As DataSet) As DataSet
        Dim objException As Exception = Nothing
        Dim dsInvoices As DataSet
        Dim sqlDBConnection As SqlClient.SqlConnection
        Dim sqlDataAdapterCommand As SqlClient.SqlDataAdapter
        Dim DBConnection As New DataBaseAccessSystem
        Dim sqlCmd As New SqlCommand
        'Initilising Connection Part
        sqlDBConnection = DBConnection.dbConnection
        sqlDataAdapterCommand = New SqlClient.SqlDataAdapter
        dsInvoices = New DataSet
        Try
            Dim strSQLQuery As String = ""
            Dim drParam As DataRow

            ' Throws when the "Param" table is missing or empty. The Catch and Finally below turn
            ' that into an ApplicationException.
            drParam = dsParameter.Tables("Param").Rows(0)
            ' intNoOfDoc passes through CInt before it enters the text, so only an integer reaches
            ' TOP. For example, 50 gives "Select top 50". A non-numeric value makes CInt throw,
            ' and 0 returns an empty table.
            strSQLQuery = " Select top " & CInt(drParam("intNoOfDoc")) & " document.DocumentID ,document.DocumentNumber ,document.UserDocumentNumber ,document.LobID,ExpInvoice.InvoiceID,"
            strSQLQuery += " document.DocumentDate,ExpInvoice .AccountID,comCustomerMstr.CustomerCode , "
            strSQLQuery += " comCustomerMstr.CustomerName,OrderDoc.DocumentID as OrderID,OrderDoc.DocumentNumber as OrderDocNo ,"
            strSQLQuery += " OrderDoc.UserDocumentNumber as OrderUserDocNo,"
            strSQLQuery += " OrderDoc.DocumentDate  as OrderDate ,ExpInvoice.doc_value,"
            ' Freight, Lr_No, Lr_Date, Transporter_Id, Transporter_Name, Packages (as Cases) and
            ' Insurance each get an Old copy. A grid edit changes only the plain copy, so the pair
            ' shows what the user altered.
            strSQLQuery += " isnull(ExpInvoice.Freight,0) as OldFreight ,isnull(ExpInvoice.Freight,0) as Freight,isnull(ExpInvoice.Lr_No,'') as OldLr_No ,isnull(ExpInvoice.Lr_No,'') as Lr_No,ExpInvoice .Lr_Date as OldLr_Date ,"
            strSQLQuery += " ExpInvoice.Lr_Date, isnull(ExpInvoice.Transporter_Id,'') as OldTransporter_Id, isnull(ExpInvoice.Transporter_Id,'') as Transporter_Id, "
            strSQLQuery += " isnull(ExpInvoice.Transporter_Name,'') as OldTransporter_Name,isnull(ExpInvoice.Transporter_Name,'') as Transporter_Name,isnull(ExpInvoice.Packages,0) as OldCases,"
            strSQLQuery += " isnull(ExpInvoice.Packages,0) as Cases,ExpInvoice.PreCarriage_by,ExpInvoice.Receipt_PreCarrier,ExpInvoice.Vessel,ExpInvoice.Flight_NO,ExpInvoice.Port_Loading,"
            strSQLQuery += " ExpInvoice.Port_Discharge,ExpInvoice.Final_Destination,ExpInvoice.Airway_BillNO,isnull(ExpInvoice.Bill_Date,'') as Bill_Date,ExpInvoice.Country,"
            strSQLQuery += " ExpInvoice.Prod_Register,isnull(ExpInvoice.Letter_Credit_No,'') as Letter_Credit_No,ExpInvoice.Container_NO,ExpInvoice.Seal_NO,isnull(ExpInvoice.Shipping_Mark,'') as Shipping_Mark,isnull(ExpInvoice.Box_Name,'') as Box_Name,isnull(ExpInvoice.Payment_Term,0) as Payment_Term,isnull(ExpInvoice.HS_Code,'') as HS_Code,isnull(ExpInvoice.Drawback_No,'') as Drawback_No,isnull(ExpInvoice.Terms_Shipment,'') as Terms_Shipment,isnull(ExpInvoice.LC_No,'') as LC_No,isnull(ExpInvoice.LC_Date,'') as LC_Date"
            strSQLQuery += " ,isnull(ExpInvoice.Insurance,0) as OldInsurance,isnull(ExpInvoice.Insurance,0) as Insurance"
            strSQLQuery += ",isnull(ExpInvoice.Nett_Weight,0) as Nett_Weight,isnull(ExpInvoice.Gross_Weight,0) as Gross_Weight"
            ' Exchange_rate comes from the sales order. UpdateLrDetails multiplies the freight and
            ' insurance figures by it before posting them to the ledger.
            strSQLQuery += ",isnull(ExpInvoice.PALLETS,0) as PALLETS,ExpSalesOrder.Exchange_rate"
            strSQLQuery += " from document "
            strSQLQuery += " inner join ExpInvoice on document.DocumentID =ExpInvoice.DocumentID   "
            strSQLQuery += " inner join comCustomerMstr on ExpInvoice.AccountID =comCustomerMstr .CustomerID "
            strSQLQuery += " inner join ExpSalesOrder on ExpInvoice .OrderID =ExpSalesOrder .DocumentID"
            ' The document table is joined a second time under the alias OrderDoc, to read the
            ' sales order's own id, numbers and date.
            strSQLQuery += " inner join document OrderDoc on ExpSalesOrder.DocumentID =OrderDoc.DocumentID     "
            strSQLQuery += " Where Document.CompanyID=@CompanyID and Document.LocationID=@LocationID "
            ' The values are concatenated onto an empty string, so each parameter is sent as text.
            sqlCmd.Parameters.AddWithValue("@CompanyID", "" & drParam("Com_Id"))
            sqlCmd.Parameters.AddWithValue("@LocationID", "" & drParam("Loc_Id"))
            strSQLQuery += " and document.documenttype  ='EXIN' and document.status ='Y'"
            ' Both dates are sent as month/day/year text. BETWEEN includes both ends of the range.
            strSQLQuery = strSQLQuery & " and Document.DocumentDate between @FromDate and @ToDate"
            sqlCmd.Parameters.AddWithValue("@FromDate", Format(drParam("From_date"), "MM/dd/yyyy"))
            sqlCmd.Parameters.AddWithValue("@ToDate", Format(drParam("To_Date"), "MM/dd/yyyy"))
            ' An Acc_Id of "%" means all customers. For any other value the filter text and its
            ' parameter are added together, which keeps the SQL and the parameter list in step.
            If drParam("Acc_Id") <> "%" Then
                strSQLQuery = strSQLQuery + " and ExpInvoice.AccountID=@AccountID"
                sqlCmd.Parameters.AddWithValue("@AccountID", "" & drParam("Acc_Id"))
            End If


            ' TOP is applied after this ORDER BY, so the earliest invoices in the range are kept.
            ' For example, with three matching invoices and intNoOfDoc = 2, the two oldest are
            ' returned.
            strSQLQuery += " Order by document.DocumentDate,document.DocumentNumber"
            drParam = Nothing

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = sqlDBConnection
            End With
            sqlDataAdapterCommand.SelectCommand = sqlCmd
            ' The result table is named "Invoices". Its rows are the ones UpdateLrDetails later
            ' expects in its "Details" table.
            sqlDataAdapterCommand.Fill(dsInvoices, "Invoices")


            Return dsInvoices
        Catch ex As Exception
            'Setting Object into Exception Object for Throwing Exception
            objException = ex
        Finally
            'destroying of objects
            If sqlDBConnection.State = ConnectionState.Open Then sqlDBConnection.Close()
            sqlDBConnection = Nothing
            sqlDataAdapterCommand = Nothing
            sqlCmd = Nothing
            DBConnection = Nothing

            If Not (objException Is Nothing) Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the line items of one export invoice document in the table "ProdDetails". Each line
    ''' carries its customer, product code and name, batch, dates, quantity, rate, value, package
    ''' range and packaging text. The package and packaging columns are the ones the ProdDtls loop
    ''' of UpdateLrDetails writes back.
    ''' </summary>
    Public Function GetInvoiceProductDetails(ByVal strDocumentID As String) As DataSet

        'Declaration Part
        Dim objException As Exception = Nothing
        Dim dsProdDetails As DataSet
        Dim sqlDBConnection As SqlClient.SqlConnection
        Dim daProdDetails As SqlClient.SqlDataAdapter
        Dim DBConnection As New DataBaseAccessSystem
        Dim sqlCmd As New SqlCommand
        'Initilising Connection Part
        sqlDBConnection = DBConnection.dbConnection
        daProdDetails = New SqlClient.SqlDataAdapter
        dsProdDetails = New DataSet
        Try
            'Declaring Local Variable
            Dim strSQLQuery As String = ""

            strSQLQuery = " Select  document.DocumentID ,document.DocumentNumber ,document.UserDocumentNumber ,"
            strSQLQuery += " document.DocumentDate,ExpInvoice .AccountID,comCustomerMstr.CustomerCode , "
            strSQLQuery += " comCustomerMstr.CustomerName,Product.ProductID ,Product.Code as [Product Code],Product.Name as [Product Name],"
            ' The displayed Qty includes Free_Qty, but Value uses only the charged Qty. For
            ' example, Qty 10, Free_Qty 2 and Rate 5 give Qty 12 and Value 50.00.
            strSQLQuery += " BatchNo as [Batch],MfgDate as [Mfg Date],ExpiryDate as [Expiry Date],Qty+Free_Qty as Qty,Rate,cast(Qty*Rate as decimal(18,2)) as Value"
            ' isnull gives the package range 0 and the packaging text a value when nothing is
            ' stored, so the grid cells are never DBNull.
            strSQLQuery += " ,isnull(From_Packages,0) as From_Package,isnull(ExpInvoiceData.To_Packages,0) as To_Package"
            strSQLQuery += " ,isnull(KIND_PACKAGING,'') as KIND_PACKAGING"
            strSQLQuery += " ,isnull(Dimension,'') as Dimension"
            strSQLQuery += " from document inner join ExpInvoice on document.DocumentID =ExpInvoice.DocumentID   "
            strSQLQuery += " inner join comCustomerMstr on ExpInvoice.AccountID =comCustomerMstr .CustomerID "
            strSQLQuery += " inner join ExpInvoiceData on ExpInvoice.InvoiceID=ExpInvoiceData.InvoiceID"
            strSQLQuery += " inner join Product on ExpInvoiceData.ProductID=product.ProductID"
            strSQLQuery = strSQLQuery & " Where Document.DocumentID=@DocumentID "
            ' Because of the EXIN filter, an id that belongs to some other document type returns
            ' an empty table rather than an error.
            strSQLQuery += " and document.documenttype  ='EXIN'"


            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = sqlDBConnection
                ' The document id is bound as a parameter. A Nothing argument is replaced so
                ' AddWithValue always gets a String.
                .Parameters.AddWithValue("@DocumentID", If(strDocumentID, ""))
            End With
            daProdDetails.SelectCommand = sqlCmd
            daProdDetails.Fill(dsProdDetails, "ProdDetails")

            Return dsProdDetails
        Catch ex As Exception
            'Setting Object into Exception Object for Throwing Exception
            objException = ex
        Finally
            'destroying of objects
            If sqlDBConnection.State = ConnectionState.Open Then sqlDBConnection.Close()
            sqlDBConnection = Nothing
            daProdDetails = Nothing
            sqlCmd = Nothing
            DBConnection = Nothing

            If Not (objException Is Nothing) Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Saves edited shipping details in one transaction. For each qualifying row of "Details" it
    ''' rewrites the ExpInvoice columns. When freight or insurance changed, it also adjusts the
    ''' invoice's accounting voucher in faGeneralLedger, rebuilds its faGLAnalysis rows and
    ''' refreshes the matching ExpTaxData values. It then writes the packaging columns for every row
    ''' of the optional "ProdDtls" table. New ledger lines take their LocationID from the first row
    ''' of "FADtls". Commit happens only after both loops. Any failure rolls back all changes and
    ''' throws.
    ''' </summary>
    Public Function UpdateLrDetails(ByVal dsDetails As DataSet, ByVal strSystemIP As String) As String

        'Declaration Part
        Dim objException As Exception = Nothing
        Dim strSQLQuery As String
        Dim sqlDBConnection As SqlClient.SqlConnection
        Dim DBConnection As New DataBaseAccessSystem
        'Initialising Connection Part
        sqlDBConnection = DBConnection.dbConnection
        'starting transaction
        Dim sqlTrans As SqlClient.SqlTransaction = sqlDBConnection.BeginTransaction

        Dim dsDocumentID As New dsMiscelleanous
        Dim strResult As String
        Dim strLobID As String
        Dim strDocID As String
        Dim strOldLrNo As String
        Dim strExpFreightAC As String
        Dim strExpInsAC As String

        Dim dsInvoice As New DataSet
        Dim daInvoice As New SqlDataAdapter
        Dim sqlCmd As New SqlClient.SqlCommand
        Try

            Dim intRowCount As Integer
            ' Each row needs the OldX/X pairs produced by GetInvoices, plus Exchange_rate and
            ' DocumentID. A missing column throws, and the Catch then rolls back.
            For intRowCount = 0 To dsDetails.Tables("Details").Rows.Count - 1
                Dim drDetails As DataRow

                'getting all other details
                drDetails = dsDetails.Tables("Details").Rows(intRowCount)

                ' A row is written when its LR number, transporter name, freight or cases differ
                ' from the Old copies, or when it has any LR date or payment term at all. For
                ' example, a row where only Vessel was edited, with Lr_Date and Payment_Term both
                ' DBNull, is skipped entirely.
                If drDetails("OldLR_No") <> drDetails("Lr_No") OrElse Not IsDBNull(drDetails("Lr_Date")) OrElse _
                        drDetails("OldTransporter_Name") <> drDetails("Transporter_Name") OrElse _
                        drDetails("OldFreight") <> drDetails("Freight") OrElse _
                        drDetails("OldCases") <> drDetails("Cases") OrElse _
                        Not IsDBNull(drDetails("Payment_Term")) Then

                    ' Parameters are cleared once per row. Adding the same parameter name a second
                    ' time would break the next execute.
                    sqlCmd.Parameters.Clear()
                    strSQLQuery = "UPDATE ExpInvoice SET "
                    strSQLQuery = strSQLQuery + " Lr_No=@Lr_No,"
                    ' Concatenating onto "" turns the field into text, so DBNull never reaches the
                    ' parameter. SQL Server converts the text to each column's type.
                    sqlCmd.Parameters.AddWithValue("@Lr_No", "" & drDetails("Lr_No"))
                    'updating lr_date
                    'to update other than null.
                    If Not IsDBNull(drDetails("Lr_Date")) Then
                        strSQLQuery = strSQLQuery & " Lr_date=@Lr_Date,"
                        sqlCmd.Parameters.AddWithValue("@Lr_Date", Format(drDetails("Lr_Date"), "MM/dd/yyyy"))
                    End If


                    strSQLQuery = strSQLQuery + " Freight=@Freight,"
                    sqlCmd.Parameters.AddWithValue("@Freight", "" & drDetails("Freight"))
                    strSQLQuery = strSQLQuery + " Transporter_ID=@Transporter_ID,Transporter_Name=@Transporter_Name,"
                    sqlCmd.Parameters.AddWithValue("@Transporter_ID", "" & drDetails("Transporter_ID"))
                    sqlCmd.Parameters.AddWithValue("@Transporter_Name", "" & drDetails("Transporter_Name"))

                    strSQLQuery = strSQLQuery + " Packages=@Packages,"
                    sqlCmd.Parameters.AddWithValue("@Packages", "" & drDetails("Cases"))
                    strSQLQuery = strSQLQuery + " PreCarriage_by=@PreCarriage_by,"
                    sqlCmd.Parameters.AddWithValue("@PreCarriage_by", "" & drDetails("PreCarriage_by"))
                    strSQLQuery = strSQLQuery + " Receipt_PreCarrier=@Receipt_PreCarrier,"
                    sqlCmd.Parameters.AddWithValue("@Receipt_PreCarrier", "" & drDetails("Receipt_PreCarrier"))
                    strSQLQuery = strSQLQuery + " Vessel=@Vessel,"
                    sqlCmd.Parameters.AddWithValue("@Vessel", "" & drDetails("Vessel"))
                    strSQLQuery = strSQLQuery + " Flight_NO=@Flight_NO,"
                    sqlCmd.Parameters.AddWithValue("@Flight_NO", "" & drDetails("Flight_NO"))
                    strSQLQuery = strSQLQuery + " Port_Loading=@Port_Loading,"
                    sqlCmd.Parameters.AddWithValue("@Port_Loading", "" & drDetails("Port_Loading"))

                    strSQLQuery = strSQLQuery + " Port_Discharge=@Port_Discharge,"
                    sqlCmd.Parameters.AddWithValue("@Port_Discharge", "" & drDetails("Port_Discharge"))
                    strSQLQuery = strSQLQuery + " Final_Destination=@Final_Destination,"
                    sqlCmd.Parameters.AddWithValue("@Final_Destination", "" & drDetails("Final_Destination"))
                    strSQLQuery = strSQLQuery + " Airway_BillNO=@Airway_BillNO,"
                    sqlCmd.Parameters.AddWithValue("@Airway_BillNO", "" & drDetails("Airway_BillNO"))
                    'update code for bill_date. but to update other than null.
                    If Not IsNothing(drDetails("Bill_Date")) Then
                        If Not IsDBNull(drDetails("Bill_Date")) Then
                            If drDetails("Bill_Date") = "01/01/0001 00:00:00" Then
                                strSQLQuery = strSQLQuery & " Bill_Date=NULL,"
                            Else
                                strSQLQuery = strSQLQuery & " Bill_Date=@Bill_Date,"
                                sqlCmd.Parameters.AddWithValue("@Bill_Date", Format(drDetails("Bill_Date"), "MM/dd/yyyy"))
                            End If
                        Else
                            strSQLQuery = strSQLQuery & " Bill_Date=NULL,"
                        End If
                    Else
                        strSQLQuery = strSQLQuery & " Bill_Date=NULL,"
                    End If

                    strSQLQuery = strSQLQuery + " Country=@Country,"
                    sqlCmd.Parameters.AddWithValue("@Country", "" & drDetails("Country"))
                    strSQLQuery = strSQLQuery + " Prod_Register=@Prod_Register,"
                    sqlCmd.Parameters.AddWithValue("@Prod_Register", "" & drDetails("Prod_Register"))
                    strSQLQuery = strSQLQuery + " Letter_Credit_No=@Letter_Credit_No,"
                    sqlCmd.Parameters.AddWithValue("@Letter_Credit_No", "" & drDetails("Letter_Credit_No"))
                    strSQLQuery = strSQLQuery + " Container_NO=@Container_NO,"
                    sqlCmd.Parameters.AddWithValue("@Container_NO", "" & drDetails("Container_NO"))
                    strSQLQuery = strSQLQuery + " Seal_NO=@Seal_NO,"
                    sqlCmd.Parameters.AddWithValue("@Seal_NO", "" & drDetails("Seal_NO"))
                    strSQLQuery = strSQLQuery + " Shipping_Mark=@Shipping_Mark,"
                    sqlCmd.Parameters.AddWithValue("@Shipping_Mark", "" & drDetails("Shipping_Mark"))
                    strSQLQuery = strSQLQuery + " Box_Name=@Box_Name,"
                    sqlCmd.Parameters.AddWithValue("@Box_Name", "" & drDetails("Box_Name"))
                    strSQLQuery = strSQLQuery + " Payment_Term=@Payment_Term,"
                    sqlCmd.Parameters.AddWithValue("@Payment_Term", "" & drDetails("Payment_Term"))
                    strSQLQuery = strSQLQuery + " HS_Code=@HS_Code,"
                    sqlCmd.Parameters.AddWithValue("@HS_Code", "" & drDetails("HS_Code"))
                    strSQLQuery = strSQLQuery + " Drawback_No=@Drawback_No,"
                    sqlCmd.Parameters.AddWithValue("@Drawback_No", "" & drDetails("Drawback_No"))
                    ' Terms_Shipment is the last item without a trailing comma, and every item
                    ' after it starts with a leading comma. New columns must follow the same
                    ' pattern to keep the SET list valid.
                    strSQLQuery = strSQLQuery & " Terms_Shipment=@Terms_Shipment"
                    sqlCmd.Parameters.AddWithValue("@Terms_Shipment", "" & drDetails("Terms_Shipment"))
                    'updating code for LC_no & date
                    'to update other than null.
                    strSQLQuery = strSQLQuery & " ,LC_No=@LC_No"
                    sqlCmd.Parameters.AddWithValue("@LC_No", "" & drDetails("LC_No"))
                    If Not IsNothing(drDetails("LC_Date")) Then
                        If Not IsDBNull(drDetails("LC_Date")) Then
                            If drDetails("LC_Date") = "01/01/0001 00:00:00" Then
                                strSQLQuery = strSQLQuery & " ,LC_Date=NULL"
                            Else
                                strSQLQuery = strSQLQuery & " ,LC_Date=@LC_Date"
                                sqlCmd.Parameters.AddWithValue("@LC_Date", Format(drDetails("LC_Date"), "MM/dd/yyyy"))
                            End If
                        Else
                            strSQLQuery = strSQLQuery & " ,LC_Date=NULL"
                        End If
                    Else
                        strSQLQuery = strSQLQuery & " ,LC_Date=NULL"
                    End If
                    strSQLQuery = strSQLQuery + " ,Insurance=@Insurance"
                    sqlCmd.Parameters.AddWithValue("@Insurance", "" & drDetails("Insurance"))
                    strSQLQuery = strSQLQuery + " ,Nett_Weight=@Nett_Weight"
                    sqlCmd.Parameters.AddWithValue("@Nett_Weight", "" & drDetails("Nett_Weight"))
                    strSQLQuery = strSQLQuery + " ,Gross_Weight=@Gross_Weight"
                    sqlCmd.Parameters.AddWithValue("@Gross_Weight", "" & drDetails("Gross_Weight"))
                    strSQLQuery = strSQLQuery + " ,PALLETS=@PALLETS"
                    sqlCmd.Parameters.AddWithValue("@PALLETS", "" & drDetails("PALLETS"))


                    ' @DocumentID stays on the command after this UPDATE. The Fadocuments lookup
                    ' and both ExpTaxData updates below rely on it, which is why the parameters
                    ' are not cleared until the next row.
                    strSQLQuery = strSQLQuery + " Where DocumentID=@DocumentID"
                    sqlCmd.Parameters.AddWithValue("@DocumentID", drDetails("DocumentID").ToString)
                    With sqlCmd
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = sqlDBConnection
                        .Transaction = sqlTrans
                        .ExecuteNonQuery()
                    End With

                    ' Finds the accounting voucher whose snd_DOC_ID points at this invoice
                    ' document. The transaction set inside the With above still applies. If no
                    ' voucher exists, ExecuteScalar returns Nothing, .ToString throws, and the
                    ' whole save rolls back.
                    strSQLQuery = " Select DocumentID from Fadocuments Where snd_DOC_ID=@DocumentID"
                    sqlCmd.CommandType = CommandType.Text
                    sqlCmd.CommandText = strSQLQuery
                    sqlCmd.Connection = sqlDBConnection
                    strDocID = sqlCmd.ExecuteScalar.ToString

                    ' Three comParameter values are read for each written row: the freight ledger
                    ' account, the insurance ledger account and the line-of-business id used for
                    ' the analysis rows. A missing parameter throws the same way as above.
                    strSQLQuery = "select ParamValue from comParameter where ParamName='gStrFreight'"
                    sqlCmd.CommandType = CommandType.Text
                    sqlCmd.CommandText = strSQLQuery
                    sqlCmd.Connection = sqlDBConnection
                    strExpFreightAC = sqlCmd.ExecuteScalar.ToString

                    strSQLQuery = "select ParamValue from comParameter where ParamName='gStrInsurance'"
                    sqlCmd.CommandType = CommandType.Text
                    sqlCmd.CommandText = strSQLQuery
                    sqlCmd.Connection = sqlDBConnection
                    strExpInsAC = sqlCmd.ExecuteScalar.ToString

                    strSQLQuery = "select ParamValue from comParameter where ParamName='gStrExportLobId'"
                    sqlCmd.CommandType = CommandType.Text
                    sqlCmd.CommandText = strSQLQuery
                    sqlCmd.Connection = sqlDBConnection
                    strLobID = sqlCmd.ExecuteScalar.ToString

                    ' The ledger is touched only when freight or insurance differs from its Old
                    ' copy. Both customer-debit updates below run in that case, and the unchanged
                    ' one simply adds 0.
                    If drDetails("OldFreight") <> drDetails("Freight") Or drDetails("OldInsurance") <> drDetails("Insurance") Then
                        ' Raises the customer (CUST) debit by the freight change times the
                        ' exchange rate, rounded to 2 places. For example, OldFreight 100, Freight
                        ' 150 and Exchange_rate 80 add 4000. A reduction adds a negative amount,
                        ' so 150 going to 100 adds -4000.
                        strSQLQuery = " Update Fageneralledger Set Debit=Debit+ '" & Math.Round(Val(drDetails("Freight") - drDetails("OldFreight")) * Val(drDetails("Exchange_rate")), 2) & "' Where DocumentID='" & strDocID & "' and Accounttype='CUST'"
                        sqlCmd.CommandText = strSQLQuery
                        sqlCmd.Connection = sqlDBConnection
                        sqlCmd.Transaction = sqlTrans
                        sqlCmd.ExecuteNonQuery()

                        ' Same adjustment for insurance, applied to the same customer line.
                        ' Freight and insurance changes are therefore added to one debit figure.
                        strSQLQuery = " Update Fageneralledger Set Debit=Debit+ '" & Math.Round(Val(drDetails("Insurance") - drDetails("OldInsurance")) * Val(drDetails("Exchange_rate")), 2) & "'  Where DocumentID='" & strDocID & "' and Accounttype='CUST'"
                        sqlCmd.CommandText = strSQLQuery
                        sqlCmd.Connection = sqlDBConnection
                        sqlCmd.Transaction = sqlTrans
                        sqlCmd.ExecuteNonQuery()

                        ' With no earlier freight there is no freight GLDR line yet, so a new
                        ' credit line is inserted. Otherwise the existing line's credit moves by
                        ' the same change. Either way the customer debit and the freight credit
                        ' shift by equal amounts. For example, OldFreight 0, Freight 150 and rate
                        ' 80 give debit +12000 and a new credit line of 12000.
                        If Val(drDetails("OldFreight")) = 0 Then
                            If Val(drDetails("Freight")) > 0 Then
                                strSQLQuery = "INSERT INTO faGeneralLedger "
                                strSQLQuery = strSQLQuery & " (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry, MainAccountID)  VALUES("
                                ' The new line has Debit 0, Credit equal to the converted freight,
                                ' AccountType 'GLDR', the gStrFreight account and the FADtls
                                ' location. Narration is empty and SeqNo is 1.
                                strSQLQuery = strSQLQuery + " Newid(),'" & strDocID & "',0," & Math.Round(Val(drDetails("Freight")) * Val(drDetails("Exchange_rate")), 2) & " ,'GLDR',"
                                strSQLQuery = strSQLQuery & "'" & strExpFreightAC & "',"
                                strSQLQuery = strSQLQuery & "'" & dsDetails.Tables("FADtls").Rows(0)("LocationID") & "','',1,0,NULL)"
                                sqlCmd.CommandText = strSQLQuery
                                sqlCmd.Connection = sqlDBConnection
                                sqlCmd.Transaction = sqlTrans
                                sqlCmd.ExecuteNonQuery()
                            End If
                        Else
                            ' The existing freight line is found by voucher, 'GLDR' type and
                            ' freight account. If freight drops back to 0, the credit falls by the
                            ' whole old amount: 150 going to 0 at rate 80 adds -12000, and the
                            ' line remains with that total.
                            strSQLQuery = " Update Fageneralledger Set Credit=Credit+ '" & Math.Round(Val(drDetails("Freight") - drDetails("OldFreight")) * Val(drDetails("Exchange_rate")), 2) & "' "
                            strSQLQuery = strSQLQuery & " Where DocumentID='" & strDocID & "' and Accounttype='GLDR' and AccountID='" & strExpFreightAC & "'"
                            sqlCmd.CommandText = strSQLQuery
                            sqlCmd.Connection = sqlDBConnection
                            sqlCmd.Transaction = sqlTrans
                            sqlCmd.ExecuteNonQuery()
                        End If

                        ' Mirrors the freight branch for insurance, using the gStrInsurance
                        ' account as the credit side.
                        If Val(drDetails("OldInsurance")) = 0 Then
                            If Val(drDetails("Insurance")) > 0 Then
                                strSQLQuery = "INSERT INTO faGeneralLedger "
                                strSQLQuery = strSQLQuery & " (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry, MainAccountID)  VALUES("
                                strSQLQuery = strSQLQuery + " Newid(),'" & strDocID & "',0," & Math.Round(Val(drDetails("Insurance")) * Val(drDetails("Exchange_rate")), 2) & " ,'GLDR',"
                                strSQLQuery = strSQLQuery & "'" & strExpInsAC & "',"
                                strSQLQuery = strSQLQuery & "'" & dsDetails.Tables("FADtls").Rows(0)("LocationID") & "','',1,0,NULL)"
                                sqlCmd.CommandText = strSQLQuery
                                sqlCmd.Connection = sqlDBConnection
                                sqlCmd.Transaction = sqlTrans
                                sqlCmd.ExecuteNonQuery()
                            End If
                        Else
                            strSQLQuery = " Update Fageneralledger Set Credit=Credit+ '" & Math.Round(Val(drDetails("Insurance") - drDetails("OldInsurance")) * Val(drDetails("Exchange_rate")), 2) & "' "
                            strSQLQuery = strSQLQuery & " Where DocumentID='" & strDocID & "' and Accounttype='GLDR' and AccountID='" & strExpInsAC & "'"
                            sqlCmd.CommandText = strSQLQuery
                            sqlCmd.Connection = sqlDBConnection
                            sqlCmd.Transaction = sqlTrans
                            sqlCmd.ExecuteNonQuery()
                        End If

                        ' Whenever freight or insurance is above 0, the analysis is rebuilt. First
                        ' every faGLAnalysis row of any ledger line on this voucher is deleted.
                        ' Then one row is re-created for each GLDR line. Running the delete first
                        ' keeps repeated saves from stacking duplicate analysis rows.
                        If Val(drDetails("Freight")) > 0 Or Val(drDetails("Insurance")) > 0 Then
                            strSQLQuery = "Delete faGLAnalysis where GeneralLedgerID in (Select GeneralLedgerID from faGeneralLedger  where faGeneralLedger.DocumentID= '" & strDocID & "')"

                            sqlCmd.CommandText = strSQLQuery
                            sqlCmd.Connection = sqlDBConnection
                            sqlCmd.Transaction = sqlTrans
                            sqlCmd.ExecuteNonQuery()

                            ' Each new analysis row takes the gStrExportLobId value, fixed
                            ' cost-centre codes and names, and Amount = abs(Debit - Credit). For
                            ' example, a GLDR line with Credit 12000 and Debit 0 gets Amount
                            ' 12000.
                            strSQLQuery = "INSERT INTO faGLAnalysis(GLAnalysisID,GeneralLedgerID,LOBID,"
                            strSQLQuery = strSQLQuery & " CostCenterCode,CostCenterGroupCode, CostCenterName,CostCenterGroupName,"
                            strSQLQuery = strSQLQuery & " Amount, SeqNo,  GroupLevel1Code, GroupLevel2Code,GroupLevel1Name,"
                            strSQLQuery = strSQLQuery & "  GroupLevel2Name) "
                            strSQLQuery = strSQLQuery & " Select newid(),GeneralLedgerID,'" & strLobID & "' LOBID"
                            strSQLQuery = strSQLQuery & " ,'1000' CostCenterCode,'2000' CostCenterGroupCode"
                            strSQLQuery = strSQLQuery & " ,'Group 1' CostCenterName,'Export'CostCenterGroupName"
                            strSQLQuery = strSQLQuery & " ,abs(Debit-Credit)Amount,1 as SeqNo,''GroupLevel1Code,''GroupLevel2Code "
                            strSQLQuery = strSQLQuery & " ,''GroupLevel1Name,''GroupLevel2Name from faGeneralLedger where"
                            strSQLQuery = strSQLQuery & " faGeneralLedger.DocumentID= '" & strDocID & "' and faGeneralLedger.ACCOUNTTYPE='GLDR' "

                            sqlCmd.CommandText = strSQLQuery
                            sqlCmd.Connection = sqlDBConnection
                            sqlCmd.Transaction = sqlTrans
                            sqlCmd.ExecuteNonQuery()
                        End If

                        ' Writes the converted freight into element '28' of this invoice's
                        ' ExpTaxData, using the @DocumentID still attached from the ExpInvoice
                        ' update. When freight is 0 this step does not run and the stored element
                        ' value stays as it was.
                        If Val(drDetails("Freight")) > 0 Then
                            strSQLQuery = "update ExpTaxData set ELE_VALUE='" & Math.Round(Val(drDetails("Freight")) * Val(drDetails("Exchange_rate")), 2) & "' "
                            strSQLQuery = strSQLQuery & " where DocumentID=@DocumentID"
                            strSQLQuery = strSQLQuery & " and Element_ID='28'"
                            sqlCmd.CommandText = strSQLQuery
                            sqlCmd.Connection = sqlDBConnection
                            sqlCmd.Transaction = sqlTrans
                            sqlCmd.ExecuteNonQuery()
                        End If

                        ' Same step for insurance, written into element '30'.
                        If Val(drDetails("Insurance")) > 0 Then
                            strSQLQuery = "update ExpTaxData set ELE_VALUE='" & Math.Round(Val(drDetails("Insurance")) * Val(drDetails("Exchange_rate")), 2) & "' "
                            strSQLQuery = strSQLQuery & " where DocumentID=@DocumentID"
                            strSQLQuery = strSQLQuery & " and Element_ID='30'"
                            sqlCmd.CommandText = strSQLQuery
                            sqlCmd.Connection = sqlDBConnection
                            sqlCmd.Transaction = sqlTrans
                            sqlCmd.ExecuteNonQuery()
                        End If
                    End If
                End If

                drDetails = Nothing
            Next

            ' "ProdDtls" is optional. Each of its rows updates the package range, packaging kind
            ' and dimension of the invoice line matching its document, batch and product. This
            ' happens whether or not any header row qualified for the update above.
            If dsDetails.Tables.Contains("ProdDtls") Then
                Dim intRow As Integer
                For intRow = 0 To dsDetails.Tables("ProdDtls").Rows.Count - 1

                    ' Clears the parameters left on the command by the header loop, so the names
                    ' can be added again here.
                    sqlCmd.Parameters.Clear()
                    strSQLQuery = "UPDATE Expinvoicedata SET "
                    strSQLQuery = strSQLQuery + " From_Packages=@From_Packages,"
                    sqlCmd.Parameters.AddWithValue("@From_Packages", "" & dsDetails.Tables("ProdDtls").Rows(intRow)("From_Package"))
                    strSQLQuery = strSQLQuery + " To_Packages=@To_Packages"
                    sqlCmd.Parameters.AddWithValue("@To_Packages", "" & dsDetails.Tables("ProdDtls").Rows(intRow)("To_Package"))

                    strSQLQuery = strSQLQuery + " ,KIND_PACKAGING=@KIND_PACKAGING"
                    sqlCmd.Parameters.AddWithValue("@KIND_PACKAGING", "" & dsDetails.Tables("ProdDtls").Rows(intRow)("KIND_PACKAGING"))
                    strSQLQuery = strSQLQuery + " ,Dimension=@Dimension"
                    sqlCmd.Parameters.AddWithValue("@Dimension", "" & dsDetails.Tables("ProdDtls").Rows(intRow)("Dimension"))


                    strSQLQuery = strSQLQuery + " Where DocumentID=@DocumentID"
                    sqlCmd.Parameters.AddWithValue("@DocumentID", dsDetails.Tables("ProdDtls").Rows(intRow)("DocumentID").ToString)
                    strSQLQuery = strSQLQuery + " and BatchNo=@BatchNo"
                    ' The row's "Batch" column is the alias that GetInvoiceProductDetails gives to
                    ' BatchNo.
                    sqlCmd.Parameters.AddWithValue("@BatchNo", dsDetails.Tables("ProdDtls").Rows(intRow)("Batch").ToString)
                    strSQLQuery = strSQLQuery + " and ProductID=@ProductID"
                    sqlCmd.Parameters.AddWithValue("@ProductID", dsDetails.Tables("ProdDtls").Rows(intRow)("ProductID").ToString)
                    With sqlCmd
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = sqlDBConnection
                        .Transaction = sqlTrans
                        .ExecuteNonQuery()
                    End With
                Next
            End If

            ' Committed only after both loops. An exception anywhere earlier goes to the Catch,
            ' and Rollback undoes every header, ledger, analysis, tax and line change made in this
            ' call.
            sqlTrans.Commit()

            strResult = "Lr Details " & strOldLrNo & " Updated Successfully!!!"
        Catch ex As Exception
            ' Finally rethrows the wrapped exception after this, so the method either returns the
            ' success text or throws.
            strResult = "ERROR : " & ex.Message
            sqlTrans.Rollback()
            'Setting Object into Exception Object for Throwing Exception
            objException = ex
        Finally
            'destroying of objects
            If sqlDBConnection.State = ConnectionState.Open Then sqlDBConnection.Close()
            sqlDBConnection = Nothing
            DBConnection = Nothing
            sqlTrans = Nothing
            dsDocumentID = Nothing
            dsInvoice = Nothing
            sqlCmd = Nothing
            daInvoice = Nothing

            If Not (objException Is Nothing) Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

        Return strResult


    End Function

    ''' <summary>
    ''' Loads the tax elements (SndElement) defined for a location into the table "Element". The
    ''' rows get zero ELE_VALUE, ELE_RATE and Based_On columns. Elements '28' and '30' are then
    ''' given the supplied freight and insurance with EFFECT 'A'. The method throws when the
    ''' location has no elements. It runs on the caller's connection and transaction and never
    ''' closes them.
    ''' </summary>
    Private Sub CalculateElements(ByVal strDocumentID As String, ByVal strLocID As String, _
                                  ByVal iFreight As Double, ByVal iInsurance As Double, _
                                  ByVal ObjConn As SqlClient.SqlConnection, ByVal SqlTrans As SqlClient.SqlTransaction)
        Try
            Dim dsElement, dsDocument As DataSet
            Dim daElement As New SqlClient.SqlDataAdapter
            Dim sqlCmd As New SqlClient.SqlCommand
            Dim sqlQuery As String
            Dim i As Integer

            'Initilising Connection Part
            dsElement = New DataSet
            dsDocument = New DataSet


            ' The location id is concatenated into the text. The literal 0.00 columns give the
            ' DataTable writable decimal columns to fill in below.
            sqlQuery = "Select ELE_ID,ELE_NAME,BASIS4CAL,EFFECT,ELE_POSITION,ROUNDING,0.00 as ELE_VALUE" & _
                ",0.00 as ELE_RATE,0.00 as Based_On " & _
                " From SndElement where LOC_ID='" & strLocID & "' "
            With sqlCmd
                .CommandText = sqlQuery
                .Connection = ObjConn
                .Transaction = SqlTrans
            End With
            daElement.SelectCommand = sqlCmd
            daElement.Fill(dsElement, "Element")

            If dsElement.Tables("Element").Rows.Count > 0 Then
                Dim intLoop As Integer
                For intLoop = 0 To dsElement.Tables("Element").Rows.Count - 1
                    ' ELE_ID is compared with the string cases through late binding. All rows
                    ' other than '28' and '30' keep their zero values.
                    Select Case dsElement.Tables("Element").Rows(intLoop)("ELE_ID")
                        Case "28"
                            dsElement.Tables("Element").Rows(intLoop)("EFFECT") = "A"
                            dsElement.Tables("Element").Rows(intLoop)("ELE_VALUE") = iFreight
                        Case "30"
                            dsElement.Tables("Element").Rows(intLoop)("EFFECT") = "A"
                            dsElement.Tables("Element").Rows(intLoop)("ELE_VALUE") = iInsurance

                    End Select
                Next
            Else
                ' This throw is caught by the method's own Catch and wrapped again, so the final
                ' message ends with a class:method suffix added there.
                Throw New ApplicationException("Elements not defined in Table SndElement : dsExportInvoice : CalculateElement")
            End If

            ' "ELement" still finds the table named "Element", because DataTableCollection matches
            ' names case-insensitively when only one table could match.
            For i = 0 To dsElement.Tables("ELement").Rows.Count - 1

                Dim dr As DataRow
                Dim strStockID As String
                sqlCmd.CommandText = "Select newid()"
                sqlCmd.Connection = ObjConn
                sqlCmd.Transaction = SqlTrans
                strStockID = sqlCmd.ExecuteScalar.ToString

                dr = dsElement.Tables("ELement").Rows(i)
                sqlQuery = "update ExpTaxData set ELE_VALUE='" & dr("ELE_VALUE") & "' "
                With sqlCmd
                    .CommandText = sqlQuery
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    .ExecuteNonQuery()
                End With

                dr = Nothing

            Next
        Catch ex As Exception
            ' Every failure leaves as an ApplicationException. The caller's transaction is left
            ' for the caller to roll back.
            Throw New ApplicationException(ex.Message & ControlChars.CrLf & TypeName(Me) & ":" & ex.TargetSite.Name)

        End Try
    End Sub

    ''' <summary>
    ''' Reverses a posted export invoice in one transaction. It checks the open period, marks the
    ''' original document 'N' and creates a new Document that references it. It copies the
    ''' ExpInvoice row and its lines, re-enters the stock movements with in and out quantities
    ''' swapped, and lowers the sales order's invoiced quantities. It then creates a reversing
    ''' voucher with debits and credits swapped, copies the tax rows, and marks the original voucher
    ''' as reversed. If that last step finds nothing to mark, everything is rolled back.
    ''' </summary>
    Public Function ReverseInvoice(ByVal dsInvoiceHeader As DataSet, ByVal strSystemIP As String) As String

        Dim strSQLQuery As String
        Dim objException As Exception = Nothing
        Dim sqlDBConnection As SqlClient.SqlConnection
        Dim DBConnection As New DataBaseAccessSystem
        'Initilising Connection Part
        sqlDBConnection = DBConnection.dbConnection
        'starting transaction
        Dim sqlTrans As SqlClient.SqlTransaction = sqlDBConnection.BeginTransaction

        Dim dsDocumentID As New dsMiscelleanous
        Dim strInvoiceNumber As String
        Dim dsDetails As New DataSet
        Dim strInvoiceID As String
        Dim strResult As String
        Dim strSalesInvoicNo As String

        Dim strNewGeneralLedgerID As String

        Dim strDocumentNumber As String
        Dim strStockRefID As String
        Dim strInvoiceDataID As String

        Dim dsInvoice As New DataSet
        Dim daInvoiceDtls As New SqlDataAdapter
        Dim strOrderRefID As String
        Dim sqlCmd As New SqlClient.SqlCommand


        Try

            ' The first "Header" row must supply DocumentDate, InvoiceDate, LocationID, CompanyID,
            ' DocumentType, YearID, MonthID, InvoiceID, DocumentID, OrderID, LobID, CurrencyID,
            ' ExchangeRate and UserID.
            With dsInvoiceHeader.Tables("Header").Rows(0)
                ' IsInvCurrentMonth checks on its own connection, outside this transaction. Exit
                ' Try skips every write and goes to Finally. Closing the connection there ends the
                ' still-open transaction without changes, and the caller receives this message as
                ' the result.
                If Not IsInvCurrentMonth(CDate(.Item("DocumentDate")), CDate(.Item("InvoiceDate")), .Item("LocationID")) Then
                    strResult = "Invoice Not Of Current Month"
                    Exit Try
                End If
                ' strInvoiceNumber receives a server newid() and becomes the DocumentID of the
                ' reversing Document row. strInvoiceID, generated next, is the key of the copied
                ' ExpInvoice row.
                sqlCmd.CommandText = "Select newid()"
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                strInvoiceNumber = sqlCmd.ExecuteScalar.ToString

                sqlCmd.CommandText = "Select newid()"
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                strInvoiceID = sqlCmd.ExecuteScalar.ToString


                ' Get_Doc_ID works inside this connection and transaction. Its result is used as
                ' both the document and user number of the new Document, and as DocNo and RefNo of
                ' the new voucher.
                strDocumentNumber = dsDocumentID.Get_Doc_ID(sqlDBConnection, sqlTrans, .Item("CompanyID"), .Item("LocationID"), .Item("DocumentType"), .Item("YearID"), CDate(.Item("DocumentDate")), "", "", "")

                strSalesInvoicNo = dsInvoiceHeader.Tables("Header").Rows(0)("InvoiceID")
                strOrderRefID = dsInvoiceHeader.Tables("Header").Rows(0)("DocumentID")
                ' These parameters are added once and reused by every statement that follows.
                ' Re-adding any of these names on this command would make the next execute fail.
                sqlCmd.Parameters.AddWithValue("@DocumentID", strOrderRefID)
                sqlCmd.Parameters.AddWithValue("@InvoiceID", strSalesInvoicNo)
                sqlCmd.Parameters.AddWithValue("@OrderID", "" & .Item("OrderID"))
                sqlCmd.Parameters.AddWithValue("@CompanyID", "" & .Item("CompanyID"))
                sqlCmd.Parameters.AddWithValue("@LocationID", "" & .Item("LocationID"))
                sqlCmd.Parameters.AddWithValue("@LobID", "" & .Item("LobID"))
                sqlCmd.Parameters.AddWithValue("@YearID", "" & .Item("YearID"))
                sqlCmd.Parameters.AddWithValue("@MonthID", "" & .Item("MonthID"))
                sqlCmd.Parameters.AddWithValue("@DocumentType", "" & .Item("DocumentType"))
                sqlCmd.Parameters.AddWithValue("@DocumentDate", Format(.Item("DocumentDate"), "MM/dd/yyyy"))
                sqlCmd.Parameters.AddWithValue("@CurrencyID", "" & .Item("CurrencyID"))
                sqlCmd.Parameters.AddWithValue("@ExchangeRate", "" & .Item("ExchangeRate"))
                sqlCmd.Parameters.AddWithValue("@UserID", "" & .Item("UserID"))
                'Updating Document Table For Document ID
                strSQLQuery = "Update Document set Status='N' where DocumentID=@DocumentID"
                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                sqlCmd.ExecuteNonQuery()


                ' The new Document row stores the original DocumentID in ReferenceID. PreparedDate
                ' uses the document date, while SysDate uses the server clock.
                strSQLQuery = "Insert Into Document "
                strSQLQuery = strSQLQuery & " (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType,DocumentDate,DocumentNumber,UserDocumentNumber, "
                strSQLQuery = strSQLQuery & " DueDate,CurrencyID,ExchangeRate,Remarks,Status,Preparedby,PreparedDate,SysDate,CreatedBy,ReferenceID) "
                strSQLQuery = strSQLQuery & " VALUES ( '" & strInvoiceNumber & "',"
                strSQLQuery = strSQLQuery & "@CompanyID,"
                strSQLQuery = strSQLQuery & "@LocationID,"
                strSQLQuery = strSQLQuery & "@LobID,"
                strSQLQuery = strSQLQuery & "@YearID,"
                strSQLQuery = strSQLQuery & "@DocumentType,"
                strSQLQuery = strSQLQuery & "@DocumentDate,"
                strSQLQuery = strSQLQuery & "'" & strDocumentNumber & "',"
                strSQLQuery = strSQLQuery & "'" & strDocumentNumber & "',NULL,"
                strSQLQuery = strSQLQuery & "@CurrencyID,"
                strSQLQuery = strSQLQuery & "@ExchangeRate,'Reverse Export Invoice','Y',"
                strSQLQuery = strSQLQuery & "@UserID,@DocumentDate,"
                strSQLQuery = strSQLQuery & " getdate(),@UserID,@DocumentID) "

                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                sqlCmd.ExecuteNonQuery()



                ' INSERT ... SELECT copies every shipping column from the original ExpInvoice row
                ' found by @InvoiceID. Only the two keys change, so freight and insurance carry
                ' over as they were.
                strSQLQuery = " Insert into ExpInvoice"
                strSQLQuery = strSQLQuery & " (InvoiceID,DocumentID,AccountID,Bill_Base,Cust_Type,Cr_Days,Lr_No,Lr_Date,Transporter_Id,Transporter_Name,"
                strSQLQuery = strSQLQuery & " Freight, RoadPermit, Disc_Per, Cash_Disc, Cash_DiscPer,OrderID"
                strSQLQuery = strSQLQuery & " ,PreCarriage_by,Receipt_PreCarrier,Vessel,Flight_NO,Port_Loading"
                strSQLQuery = strSQLQuery & " ,Port_Discharge,Final_Destination,Airway_BillNO,Bill_Date,Country,Prod_Register"
                strSQLQuery = strSQLQuery & " ,Letter_Credit_No,Container_NO,Seal_NO,Shipping_Mark,Box_Name,Payment_Term,Drawback_No,Terms_Shipment,LC_No,LC_Date,Insurance"
                strSQLQuery = strSQLQuery & " ,Nett_Weight,Gross_Weight,HS_Code,PALLETS)  "
                strSQLQuery = strSQLQuery & " select '" & strInvoiceID & "',"
                strSQLQuery = strSQLQuery & "'" & strInvoiceNumber & "',"
                strSQLQuery = strSQLQuery & " AccountID, Bill_Base, Cust_Type, Cr_Days, Lr_No, Lr_Date, Transporter_Id, Transporter_Name, "
                strSQLQuery = strSQLQuery & " Freight, RoadPermit, Disc_Per, Cash_Disc, Cash_DiscPer,OrderID "
                strSQLQuery = strSQLQuery & " ,PreCarriage_by,Receipt_PreCarrier,Vessel,Flight_NO,Port_Loading"
                strSQLQuery = strSQLQuery & " ,Port_Discharge,Final_Destination,Airway_BillNO,Bill_Date,Country,Prod_Register"
                strSQLQuery = strSQLQuery & " ,Letter_Credit_No,Container_NO,Seal_NO,Shipping_Mark,Box_Name,Payment_Term,Drawback_No,Terms_Shipment,LC_No,LC_Date,Insurance"
                strSQLQuery = strSQLQuery & " ,Nett_Weight,Gross_Weight,HS_Code,PALLETS"
                strSQLQuery = strSQLQuery & " from ExpInvoice where InvoiceID=@InvoiceID"

                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                sqlCmd.ExecuteNonQuery()


                ' The original lines are read first. Each one is then copied under a freshly
                ' generated InvoiceDataID, with the new invoice and document ids.
                strSQLQuery = "Select * from ExpInvoiceData where InvoiceID=@InvoiceID"
                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                daInvoiceDtls.SelectCommand = sqlCmd
                daInvoiceDtls.Fill(dsDetails, "Details")

                Dim intRow As Integer
                For intRow = 0 To dsDetails.Tables("Details").Rows.Count - 1
                    Dim drDetails As DataRow
                    drDetails = dsDetails.Tables("Details").Rows(intRow)


                    sqlCmd.CommandText = "Select newid()"
                    sqlCmd.Connection = sqlDBConnection
                    sqlCmd.Transaction = sqlTrans
                    strInvoiceDataID = sqlCmd.ExecuteScalar.ToString


                    strSQLQuery = "Insert Into ExpInvoiceData "
                    strSQLQuery = strSQLQuery & " (InvoiceDataID,InvoiceID,DocumentID,ProductID,BatchNo,MfgDate,ExpiryDate,Qty,Rate,From_Packages,To_Packages,KIND_PACKAGING,Dimension)"
                    strSQLQuery = strSQLQuery & " Select '" & strInvoiceDataID & "','" & strInvoiceID & "','" & strInvoiceNumber & "',"
                    strSQLQuery = strSQLQuery & " ProductID,BatchNo,MfgDate,ExpiryDate,Qty,Rate,From_Packages,To_Packages,KIND_PACKAGING,Dimension From ExpInvoiceData "

                    strSQLQuery = strSQLQuery & " Where ExpInvoiceData.InvoiceID=@InvoiceID"
                    ' The source line is picked by original invoice, product and batch. Product
                    ' and batch are concatenated into the text.
                    strSQLQuery = strSQLQuery & " And ExpInvoiceData.ProductID='" & drDetails("ProductId").ToString & "'"
                    strSQLQuery = strSQLQuery & " And ExpInvoiceData.BatchNo='" & drDetails("BatchNo") & "'"

                    sqlCmd.CommandText = strSQLQuery
                    sqlCmd.Connection = sqlDBConnection
                    sqlCmd.Transaction = sqlTrans
                    sqlCmd.ExecuteNonQuery()

                    drDetails = Nothing
                Next

                ' Removes the tables so "Details" can be filled again with stock rows. A Fill into
                ' the existing table would append to the invoice lines instead.
                dsDetails.Tables.Clear()


                ' Stock Entries

                ' Reversing the Stock Entries..!!!


                strSQLQuery = "Select * from Stock where DocumentID=@DocumentID"
                ' Reads every stock movement recorded under the original document id.
                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                daInvoiceDtls.SelectCommand = sqlCmd
                daInvoiceDtls.Fill(dsDetails, "Details")


                Dim intStoRowCount As Integer
                For intStoRowCount = 0 To dsDetails.Tables("Details").Rows.Count - 1

                    sqlCmd.CommandText = "Select newid()"
                    sqlCmd.Connection = sqlDBConnection
                    sqlCmd.Transaction = sqlTrans
                    strStockRefID = sqlCmd.ExecuteScalar.ToString

                    strSQLQuery = "Insert into Stock"
                    strSQLQuery = strSQLQuery & " (StockID,DocumentID,ProductID,StandardID,ProductArID,Batch,StoreID,AccountID,InQuantity,OutQuantity,"
                    strSQLQuery = strSQLQuery & " Source, Cost, ReasonID, Status, IsPosted, RefQuantity, LCostFactor)"
                    strSQLQuery = strSQLQuery & " Select '" & strStockRefID & "', "
                    strSQLQuery = strSQLQuery & "'" & strInvoiceNumber & "',"
                    ' OutQuantity is selected into the InQuantity column and InQuantity into
                    ' OutQuantity, so each copy cancels its source. For example, a row with In 0
                    ' and Out 10 is re-entered as In 10 and Out 0 under the new document.
                    strSQLQuery = strSQLQuery & " ProductID, StandardID, ProductArID, Batch, StoreID, AccountID, OutQuantity,InQuantity,  "
                    strSQLQuery = strSQLQuery & " Source, Cost, ReasonID, Status, IsPosted, RefQuantity, LCostFactor"
                    strSQLQuery = strSQLQuery & " from stock where stockid='" & dsDetails.Tables("Details").Rows(intStoRowCount)("StockID").ToString & "' and DocumentID=@DocumentID"
                    sqlCmd.CommandText = strSQLQuery
                    sqlCmd.Connection = sqlDBConnection
                    sqlCmd.Transaction = sqlTrans
                    sqlCmd.ExecuteNonQuery()

                    'updating sales order details docqty ,invqty
                    strSQLQuery = "Update ExpSalesOrderDtls Set Inv_Qty=isnull(Inv_Qty,0) - " & Val(dsDetails.Tables("Details").Rows(intStoRowCount)("OutQuantity")) & ""
                    ' Lowers the order line's Inv_Qty by the movement's OutQuantity, treating a
                    ' null Inv_Qty as 0. For example, Inv_Qty 25 and OutQuantity 10 give 15.
                    ' Several movements of one product each subtract their own quantity.
                    strSQLQuery = strSQLQuery & " where DocumentID=@OrderID and ProductID='" & dsDetails.Tables("Details").Rows(intStoRowCount)("ProductID").ToString & "' "
                    sqlCmd.CommandText = strSQLQuery
                    sqlCmd.Connection = sqlDBConnection
                    sqlCmd.Transaction = sqlTrans
                    sqlCmd.ExecuteNonQuery()
                Next

                '-- Update Sales Order Status
                strSQLQuery = "Select sum(Qty) -sum(Inv_qty) as Qty from ExpSalesOrderDtls "
                ' Sums ordered minus invoiced quantity across the order's lines. ExecuteScalar
                ' returns Nothing when the order has no lines, and the implicit conversion to
                ' Double then yields 0.
                strSQLQuery = strSQLQuery & " Where DocumentID=@OrderID group by DocumentID"
                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                Dim dQuantityBalance As Double = sqlCmd.ExecuteScalar


                'Reset Detail Freeqty
                strSQLQuery = "Update ExpSalesOrderDtls set Free_Inv_Qty=0"
                ' Free invoiced quantity is reset to 0 on every line of the order.
                strSQLQuery = strSQLQuery & " Where DocumentID=@OrderID"
                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                sqlCmd.ExecuteNonQuery()


                'Update the Order Status

                strSQLQuery = "Update ExpSalesOrder set Status='P'"
                ' After a reversal the order status is set to 'P' whatever balance remains.
                strSQLQuery = strSQLQuery & " Where DocumentID=@OrderID"
                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                sqlCmd.ExecuteNonQuery()


                sqlCmd.CommandText = "Select newid()"
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                ' This id becomes the new voucher's DocumentID, and is later stored as RevDocID on
                ' the original voucher.
                strNewGeneralLedgerID = sqlCmd.ExecuteScalar.ToString

                strSQLQuery = "Insert Into fadocuments"
                strSQLQuery = strSQLQuery & " (DocumentID,DocNo,DocDate,DocType,RefNo,RefDate,DueDate,Narration,Status,UserID,"
                ' The voucher gets type 'RSBCU' and status 'V'. Its SND_DOC_ID points at the new
                ' reversing Document, the same link UpdateLrDetails follows to find a voucher.
                strSQLQuery = strSQLQuery & " SystemDate,IsPDC,CompanyID,LocationID,YearID,MonthID,isRecurring,SND_DOC_ID) Values ("

                strSQLQuery = strSQLQuery & " '" & strNewGeneralLedgerID & "',"
                strSQLQuery = strSQLQuery & " '" & strDocumentNumber & "',@DocumentDate,'RSBCU','" & strDocumentNumber & "',@DocumentDate,NULL,"
                strSQLQuery = strSQLQuery & " 'Reverse Export Invoice','V',@UserID,getdate(),'N',@CompanyID,@LocationID,@YearID,@MonthID,'N','" & strInvoiceNumber & "')"
                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                sqlCmd.ExecuteNonQuery()

                strSQLQuery = "Insert Into ExpTaxData"
                strSQLQuery = strSQLQuery & " (TaxID,DocumentID,Element_ID,Seq_ID,Ele_Position,Effect,Ele_Rate,Based_On,Ele_Value)  "
                ' Tax element rows are copied to the new document with unchanged values.
                strSQLQuery = strSQLQuery & " Select newid(),'" & strInvoiceNumber & "',Element_ID,Seq_ID,Ele_Position,Effect,Ele_Rate,Based_On,Ele_Value "
                strSQLQuery = strSQLQuery & " From ExpTaxData where DocumentID=@DocumentID"
                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                sqlCmd.ExecuteNonQuery()


                ' Only vouchers of the original document with no RevDocID are marked 'X'. Zero
                ' affected rows means the invoice was already reversed, or has no voucher, and the
                ' throw rolls back everything above. A second reversal of the same invoice
                ' therefore stops here.
                strSQLQuery = " update fadocuments set status='X',RevDocID ='" & strNewGeneralLedgerID.ToString & "' where SND_DOC_ID=@DocumentID and RevDocID is NULL"
                sqlCmd.CommandType = CommandType.Text
                sqlCmd.CommandText = strSQLQuery
                dsFaCommon.checkConnectionInTransaction(sqlCmd)
                If sqlCmd.ExecuteNonQuery = 0 Then
                    Throw New ApplicationException("Document alredy Reverserd!!!!")
                End If

                ' Copies every ledger line of the original document's vouchers under the new
                ' voucher, with Debit and Credit swapped. For example, a CUST line with Debit 4000
                ' and Credit 0 is copied as Debit 0, Credit 4000, so the two vouchers net to zero.
                ' The new voucher's own SND_DOC_ID differs, so its lines are not picked up.
                strSQLQuery = "INSERT INTO faGeneralLedger "
                strSQLQuery = strSQLQuery & " (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID, LocationID, Narration, SeqNo, isContraEntry, MainAccountID)  "
                strSQLQuery = strSQLQuery & " Select newid(),'" & strNewGeneralLedgerID & "',Credit,Debit,AccountType,"
                strSQLQuery = strSQLQuery & " AccountID, faGeneralLedger.LocationID, faGeneralLedger.Narration, SeqNo, isContraEntry, MainAccountID from faGeneralLedger"
                strSQLQuery = strSQLQuery & " Inner join faDocuments on faGeneralLedger.DocumentID=faDocuments.DocumentID "
                strSQLQuery = strSQLQuery & " and faDocuments.SND_DOC_ID=@DocumentID"
                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                sqlCmd.ExecuteNonQuery()

                ' Reads the finance group linked to the invoice's line of business. If none is
                ' found, ExecuteScalar returns Nothing, .ToString throws, and everything rolls
                ' back.
                sqlCmd.CommandText = "Select FaGroupID from comLineOfBusiness where LOBID=@LobID"
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                Dim strMainGroupCode As String = sqlCmd.ExecuteScalar.ToString

                ' Writes analysis rows for the new voucher's GLDR lines only. L1 to L4 walk the
                ' faGroup tree from top-level groups of one fixed group type. A path qualifies
                ' when the LOB's group sits at tree level 1, 2 or 3. faGeneralLedger is
                ' cross-joined, so each qualifying path meets each GLDR line. Missing deeper
                ' levels are filled with empty codes and names. LOBID is a fixed literal, not
                ' @LobID.
                strSQLQuery = "INSERT INTO faGLAnalysis(LOBID,GLAnalysisID, GeneralLedgerID, "
                strSQLQuery = strSQLQuery & " CostCenterGroupCode, CostCenterGroupName , CostCenterCode, CostCenterName,"
                strSQLQuery = strSQLQuery & " Amount, SeqNo,  GroupLevel1Code, GroupLevel1Name,"
                strSQLQuery = strSQLQuery & " GroupLevel2Code, GroupLevel2Name) "
                strSQLQuery = strSQLQuery & " SELECT 'BCA0926A-FAE0-11D7-A0FB-0000E873C734' as LOBID ,newid(), GeneralLedgerID,"
                strSQLQuery = strSQLQuery & " L1.GroupCode, L1.GroupName, L2.GroupCode, L2.GroupName,"
                strSQLQuery = strSQLQuery & " abs(DEBIT-CREDIT), 1,"
                strSQLQuery = strSQLQuery & " isnull(L3.GroupCode,''), isnull(L3.GroupName,''), "
                strSQLQuery = strSQLQuery & " isnull(L4.GroupCode,''), isnull(L4.GroupName,'')"
                strSQLQuery = strSQLQuery & " FROM faGroup AS L1 INNER JOIN "
                strSQLQuery = strSQLQuery & " faGroup AS L2 ON L1.GroupCode = L2.ParentCode Left JOIN "
                strSQLQuery = strSQLQuery & " faGroup AS L3 ON L2.GroupCode = L3.ParentCode Left JOIN "
                strSQLQuery = strSQLQuery & " faGroup AS L4 ON L3.GroupCode = L4.ParentCode, faGeneralLedger "
                strSQLQuery = strSQLQuery & " WHERE(L1.isDeleted = 0)"
                strSQLQuery = strSQLQuery & " AND (L1.GroupTypeID = '841C4AB6-0A11-409D-B405-9226361B36E1') AND "
                strSQLQuery = strSQLQuery & " ("
                strSQLQuery = strSQLQuery & " (L2.GroupCode = '" & strMainGroupCode & "' AND L2.isDeleted = 0 AND L2.LevelInTree = 1) or "
                strSQLQuery = strSQLQuery & " (L3.GroupCode = '" & strMainGroupCode & "' AND L3.isDeleted = 0 AND L3.LevelInTree = 2) or "
                strSQLQuery = strSQLQuery & " (L4.GroupCode = '" & strMainGroupCode & "' AND L4.isDeleted = 0 AND L4.LevelInTree = 3) "
                strSQLQuery = strSQLQuery & " )"
                strSQLQuery = strSQLQuery & " and faGeneralLedger.DocumentID= '" & strNewGeneralLedgerID & "' and faGeneralLedger.ACCOUNTTYPE='GLDR' "

                sqlCmd.CommandText = strSQLQuery
                sqlCmd.Connection = sqlDBConnection
                sqlCmd.Transaction = sqlTrans
                sqlCmd.ExecuteNonQuery()

            End With
            ' All inserts and updates above become permanent together. An exception before this
            ' line leads to the Rollback in the Catch.
            sqlTrans.Commit()

            strResult = "Invoice Reversed Successfully"
        Catch ex As Exception
            ' The error text is set, but Finally then throws the wrapped exception, so the caller
            ' sees an exception, not this text.
            strResult = "ERROR : " & ex.Message
            sqlTrans.Rollback()
            objException = ex
        Finally
            If sqlDBConnection.State = ConnectionState.Open Then sqlDBConnection.Close()
            sqlDBConnection = Nothing
            DBConnection = Nothing
            sqlTrans = Nothing
            dsDocumentID = Nothing
            dsInvoice = Nothing
            sqlCmd = Nothing
            daInvoiceDtls = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Returns True only when at least one unlocked comMonthMstr period of the location contains
    ''' both the login date and the invoice date. For example, both dates inside one open period
    ''' give True. An invoice date in an earlier period, or in a locked period, gives False. The
    ''' check runs on its own connection, so it sees only committed rows.
    ''' </summary>
    Public Function IsInvCurrentMonth(ByVal dtLoginDate As Date, ByVal dtInvoiceDate As Date, ByVal strLOC_ID As String) As Boolean
        Dim objException As Exception = Nothing
        Dim strSQLQuery As String
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim DBConnection As New DataBaseAccessSystem
        Dim daMonth As New SqlClient.SqlDataAdapter
        Dim dsMonth As New DataSet
        Dim dsDocumentID As New dsMiscelleanous
        Dim sqlDBConnection As SqlClient.SqlConnection = DBConnection.dbConnection
        Try
            ' Starts at False so that no matching row, or an early failure, never yields True.
            IsInvCurrentMonth = False

            ' to get the current month
            strSQLQuery = " SELECT * FROM comMonthMstr"
            ' Both dates are sent as month/day/year text and compared inclusively against fromdate
            ' and upto_date.
            strSQLQuery = strSQLQuery & "  where @LoginDate between fromdate and upto_date"
            strSQLQuery = strSQLQuery & "  and @InvoiceDate between fromdate and upto_date"
            strSQLQuery = strSQLQuery & " AND LocationID=@LocationID AND LOCKED='N'"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = sqlDBConnection
                .Parameters.AddWithValue("@LoginDate", Format(dtLoginDate, "MM/dd/yyyy"))
                .Parameters.AddWithValue("@InvoiceDate", Format(dtInvoiceDate, "MM/dd/yyyy"))
                .Parameters.AddWithValue("@LocationID", If(strLOC_ID, ""))
            End With
            daMonth.SelectCommand = sqlCmd
            daMonth.Fill(dsMonth, "Month")


            ' Any matching row counts. More than one matching period row still gives True.
            If dsMonth.Tables("Month").Rows.Count > 0 Then
                IsInvCurrentMonth = True
            End If

            sqlCmd = Nothing
            DBConnection = Nothing
            daMonth = Nothing
            dsMonth = Nothing
        Catch ex As Exception
            sqlCmd = Nothing
            DBConnection = Nothing
            daMonth = Nothing
            dsMonth = Nothing

            objException = ex
        Finally
            ' closing connection
            If sqlDBConnection.State = ConnectionState.Open Then sqlDBConnection.Close()
            ' The connection is closed here on success and on failure. The wrapped exception is
            ' thrown only after that.
            sqlDBConnection = Nothing

            If Not (objException Is Nothing) Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet whose "comParameter" table holds the ParamValue stored under
    ''' 'NetworkCredentials'. The table has zero rows when no such parameter exists. Errors come
    ''' back as an ApplicationException, as elsewhere in the class.
    ''' </summary>
    Public Function ReportCredentials() As DataSet
        Dim strSQLQuery As String = ""
        Dim objException As Exception = Nothing
        Dim sqlConnection As SqlClient.SqlConnection
        Dim DBConnection As New DataBaseAccessSystem
        sqlConnection = DBConnection.dbConnection
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sqlAdapter As New SqlClient.SqlDataAdapter
        Dim dsReport As New DataSet
        Try
            strSQLQuery = " select ParamValue from comParameter where ParamName = 'NetworkCredentials' "
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = sqlConnection
            End With
            sqlAdapter.SelectCommand = sqlCmd
            sqlAdapter.Fill(dsReport, "comParameter")
            ' The DataSet reference is taken here, before Finally runs, so setting dsReport to
            ' Nothing below does not affect what the caller gets.
            Return dsReport
        Catch ex As Exception
            ReportCredentials = Nothing
            'Setting Object into Exception Object for Throwing Exception
            objException = ex
        Finally
            If sqlConnection.State = ConnectionState.Open Then sqlConnection.Close()
            sqlConnection = Nothing
            DBConnection = Nothing
            sqlCmd = Nothing
            dsReport = Nothing
            sqlAdapter = Nothing
            If Not (objException Is Nothing) Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the "ReportDataConnection" entry from the application's appSettings. If the key is
    ''' absent, the settings collection returns Nothing. Errors are rethrown wrapped, like the other
    ''' methods.
    ''' </summary>
    Public Function ReportConnection() As String
        Dim objException As Exception = Nothing
        Try
            Return System.Configuration.ConfigurationSettings.AppSettings("ReportDataConnection")
        Catch ex As Exception
            ReportConnection = ""
            'Setting Object into Exception Object for Throwing Exception
            objException = ex
        Finally
            If Not (objException Is Nothing) Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function


End Class
