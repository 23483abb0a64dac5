Imports System.Data ' To call ADO.Net
Imports System.Data.SqlClient ' To Call SQL Server
Public Class dsChangePharma
    ''' <summary>
    ''' Code type identifier that FillStandardCombo concatenates into its query as the CodeTypeID
    ''' filter, so only Code rows of this one type are offered as standards.
    ''' </summary>
    Const StrTypeID As String = "C1DA23E5-0C94-11D6-B36F-0050BA899FDD" 'C1DA23E5-0C94-11D6-B36F-0050BA899FDD
    ''' <summary>
    ''' Instance-level dsMiscelleanous helper. InsertData and InsertDataOld each declare a local
    ''' objCommon of the same name, so within those two methods the local instance, not this field,
    ''' receives the Get_Doc_ID and GetNewID calls.
    ''' </summary>
    Private objCommon As New dsMiscelleanous()

    ' ****************************************************************************************************
    ' Subroutine Name     :	Get all Stores with respect to Locations. 
    ' Purpose             :	This is the method use to get all the StoreCoed and StoreName, and the products in stock at the location
    ' ****************************************************************************************************
    Public Function FillCombo(ByVal LocationID As String) As DataSet
        ' Returns one DataSet with two tables filled through the same command: "StoreTable" holds
        ' the stores of the location and "Item" holds the products that have stock there. The
        ' caller gets both combo sources from a single call on one connection.
        Dim ds As New DataSet
        Dim mobjSqlCommand As New SqlClient.SqlCommand
        Dim sdaItem As New SqlClient.SqlDataAdapter
        Dim strSqlDetails As String
        ' ex keeps any caught exception so the connection can be closed after the Try block before
        ' the error is rethrown as an ApplicationException. Every method in this class follows the
        ' same pattern.
        Dim ex As Exception
        Dim dbAccess As New DataBaseAccessSystem
        ' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards, but
        ' it leaves an already open connection open. The state check after the Try block closes
        ' the connection in that second case.
        Dim dbCon As SqlClient.SqlConnection = dbAccess.dbConnection
        Try
            ' Store rows of the location are sorted by name. StoreID is cast to varchar(50), so
            ' the GUID reaches the DataSet as text that callers can compare and pass back as a
            ' plain string.
            strSqlDetails = " Select Name,cast(StoreID as varchar(50)) as StoreID,Code from Store where LocationID = @LocationID Order by Store.Name "
            ' A Nothing LocationID is bound as an empty string rather than DBNull. The parameter
            ' stays on the command and is picked up again by the product query below, which uses
            ' the same @LocationID name.
            mobjSqlCommand.Parameters.AddWithValue("@LocationID", If(LocationID, ""))
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlDetails
                .Connection = dbCon
            End With
            ' Fill runs only when a connection object exists. With Nothing, "StoreTable" is simply
            ' absent from the returned DataSet.
            If Not IsNothing(dbCon) Then
                sdaItem.SelectCommand = mobjSqlCommand
                sdaItem.Fill(ds, "StoreTable")
            End If
            ' The product query yields one row per product and AR store combination with stock,
            ' including the unit id and the unit name from Code_1. Distinct collapses several AR
            ' rows of the same product in the same store into one row.
            strSqlDetails = " select Distinct Cast(Product.ProductID as Varchar(50)) as ProductID,Product.Code As ProductCode,Product.Name As ProductName,"
            strSqlDetails = strSqlDetails & "Cast(Product.UnitID as Varchar(50)) as UnitID,Cast(ProductAr.StoreID as Varchar(50)) as StoreID,Code_1.Name As UnitName "
            strSqlDetails = strSqlDetails & " FROM Product INNER JOIN ProductAr ON Product.ProductID = ProductAr.ProductID "
            strSqlDetails = strSqlDetails & " INNER JOIN Code Code_1 ON Product.UnitID = Code_1.CodeID "
            strSqlDetails = strSqlDetails & " inner join store on ProductAr.StoreId = Store.StoreId "
            strSqlDetails = strSqlDetails & " LEFT OUTER JOIN Code ON ProductAr.StandardID = Code.CodeID "
            strSqlDetails = strSqlDetails & " where ProductAr.LocationID = @LocationID "
            ' IsNull treats a missing BalanceQty as 0, so an AR with a NULL balance is excluded
            ' just like one with a zero balance. Example: three ARs of one product in one store
            ' with balances 0, NULL and 5 give a single product row, from the AR holding 5.
            strSqlDetails = strSqlDetails & " And IsNull(ProductAr.BalanceQty,0) > 0  Order By Product.Name"
            ' The command and adapter objects are reused for the second query. Only the text
            ' changes, and the @LocationID parameter bound earlier still applies.
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlDetails
                .Connection = dbCon
            End With
            If Not IsNothing(dbCon) Then
                sdaItem.SelectCommand = mobjSqlCommand
                ' The second Fill goes into "Item". Its StoreID column lets the caller narrow the
                ' product list to the store selected from "StoreTable".
                sdaItem.Fill(ds, "Item")
            End If
            ' The return value is set before the locals are cleared. The returned DataSet keeps
            ' its reference even though ds is set to Nothing on the next line.
            FillCombo = ds
            ds = Nothing
            mobjSqlCommand = Nothing
            sdaItem = Nothing

        Catch e As Exception
            ds = Nothing
            mobjSqlCommand = Nothing
            sdaItem = Nothing
            ex = e
        End Try
        ' This runs after both the success path and the Catch path, so an open connection is
        ' closed whether or not Fill threw.
        If dbCon.State = ConnectionState.Open Then dbCon.Close()
        dbCon = Nothing
        dbAccess = Nothing


        ' The rethrown ApplicationException carries the original message, then a line break, then
        ' this class's type name and a colon, then the name of the method recorded in TargetSite.
        ' Only that text is carried, not the original exception object.
        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message + vbCrLf + _
                TypeName(Me) + ":" + ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ' ****************************************************************************************************
    ' Subroutine Name     :	Get the details of the Change Pharma Group / Return documents
    ' Purpose             :	This is the method use to get all the Details of views selected document 
    ' ****************************************************************************************************
    Public Function GetDetails(ByVal strCompanyID As String, ByVal DocType As String, ByVal LocationID As String, Optional ByVal strFilter As String = "") As DataSet
        ' Lists change records of one company and location for either CPG or RTS documents, newest
        ' document number first. Each record is joined with its document header, store, product,
        ' unit, old and new AR, and standard names.
        Dim ds As New DataSet
        Dim sdaCat As New SqlClient.SqlDataAdapter
        Dim mobjSqlCommand As New SqlClient.SqlCommand
        Dim strSql As String
        Dim ex As Exception
        Dim dbAccess As New DataBaseAccessSystem
        Dim dbCon As SqlClient.SqlConnection = dbAccess.dbConnection
        Try
            strSql = ""
            ' ChangePharmaGroup.ProductArID is returned as OldProductArID, and NewProdutArID is
            ' returned as NewProductArID. The plain ProductAr columns (ArNumber as NewArNo, the
            ' dates, quantities and rate) describe the new AR, while OldArNo comes from
            ' ProductAr_1.
            strSql = " SELECT ChangePharmaGroup.TransferQty,Cast(ChangePharmaGroup.ChangePharmaGroupID as Varchar(50)) as ChangePharmaGroupID, Cast(ChangePharmaGroup.DocumentID as Varchar(50)) as DocumentID,"
            strSql = strSql & "ChangePharmaGroup.Type,Cast(ChangePharmaGroup.StoreID as Varchar(50)) as StoreID, Cast(ChangePharmaGroup.ProductID as Varchar(50)) as ProductID,"
            strSql = strSql & "Cast(ChangePharmaGroup.ProductArID as Varchar(50)) As OldProductArID, ChangePharmaGroup.BalanceQty, ChangePharmaGroup.SamplingQty, ChangePharmaGroup.NoOfContainers,"
            strSql = strSql & "Cast(ChangePharmaGroup.NewProdutArID as Varchar(50)) as NewProductArID,ChangePharmaGroup.NewPharmaGroup, ChangePharmaGroup.ApprovedQty, ChangePharmaGroup.RejectQty,"
            strSql = strSql & " Cast(ChangePharmaGroup.RejectionReasonID as Varchar(50)) as RejectionReasonID, ChangePharmaGroup.Status, Cast(ProductAr.LocationID as Varchar(50)) as LocationID, "
            strSql = strSql & " Cast(ProductAr.StandardID as Varchar(50)) As OldStandardID,ProductAr.ArNumber As NewArNo, ProductAr.ArDate, ProductAr.ApprovedDate, ProductAr.ApprovedQty AS ArAppQty, ProductAr.LandedRate,"
            strSql = strSql & " ProductAr.ExpiryDate, ProductAr.SamplingQty AS ArSmpQty, ProductAr.AllocatedQty, ProductAr.WipQty, ProductAr.ReserveQty,"
            strSql = strSql & " ProductAr.BalanceQty AS ArBalQty, ProductAr.Status AS ArStatus, Document.DocumentDate, Document.UserDocumentNumber,"
            strSql = strSql & " Document.DocumentNumber, Code.Name As OldStandardName, Store.Name AS StoreName, Product.Name AS ProductName, Product.Code As ProductCode,"
            strSql = strSql & " Store.Code AS StoreCode, Cast(Product.UnitID as Varchar(50)) as UnitID, Code_1.Name AS UnitName, Code_2.Name AS NewStandardName, ProductAr_1.ArNumber AS OldArNo, Document.Remarks"
            ' ProductAr, the new AR, is left joined, so a record whose NewProdutArID is NULL still
            ' appears with empty new AR columns. Document, Store, Product, unit Code_1 and
            ' ProductAr_1 are inner joined, so a record lacking any of those rows is dropped.
            strSql = strSql & " FROM ChangePharmaGroup left JOIN"
            strSql = strSql & " ProductAr ON ChangePharmaGroup.NewProdutArID = ProductAr.ProductArID INNER JOIN"
            strSql = strSql & " Document ON ChangePharmaGroup.DocumentID = Document.DocumentID left JOIN"
            ' Code is matched on the StandardID of the left-joined new AR and returned as
            ' OldStandardName. It is a left join, so a missing code leaves the name empty instead
            ' of dropping the row.
            strSql = strSql & " Code ON ProductAr.StandardID = Code.CodeID INNER JOIN"
            strSql = strSql & " Store ON ChangePharmaGroup.StoreID = Store.StoreID INNER JOIN"
            strSql = strSql & " Product ON ChangePharmaGroup.ProductID = Product.ProductID INNER JOIN"
            strSql = strSql & " Code Code_1 ON Product.UnitID = Code_1.CodeID LEFT OUTER JOIN"
            ' Code_2 turns NewPharmaGroup into NewStandardName. The outer join keeps rows whose
            ' NewPharmaGroup is NULL, as InsertData writes for RTS documents.
            strSql = strSql & " Code Code_2 ON ChangePharmaGroup.NewPharmaGroup = Code_2.CodeID INNER JOIN"
            strSql = strSql & " ProductAr ProductAr_1 ON ChangePharmaGroup.ProductArID = ProductAr_1.ProductArID"
            strSql = strSql & " WHERE (Document.CompanyID = @CompanyID) "
            ' Company and location are bound as parameters, and a Nothing argument becomes an
            ' empty string.
            mobjSqlCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            strSql = strSql & " And Document.LocationID = @LocationID "
            mobjSqlCommand.Parameters.AddWithValue("@LocationID", If(LocationID, ""))
            ' Only the exact text "CPG" selects CPG documents; the default binary comparison is
            ' case-sensitive. Any other value, such as "cpg" or "", lists RTS documents.
            If DocType = "CPG" Then
                strSql = strSql & " And Document.DocumentType = 'CPG'"
            Else
                strSql = strSql & " And Document.DocumentType = 'RTS'"
            End If
            ' A non-blank filter is added as one more condition after "And". It must be a complete
            ' SQL predicate over the joined tables, such as a comparison on Store.Code, and it is
            ' evaluated inside the WHERE clause before the ordering.
            If Not Trim(strFilter) = "" Then
                strSql = strSql & " And " & strFilter
            End If
            strSql = strSql & " order by Document.DocumentNumber DESC "
            With mobjSqlCommand
                .Connection = dbCon
                .CommandType = CommandType.Text
                .CommandText = strSql
            End With
            Dim bln As Boolean = Not IsNothing(dbCon)
            sdaCat.SelectCommand = mobjSqlCommand
            ' Fill without a table name puts the rows into a table named "Table", which callers
            ' read by that name or by index 0.
            sdaCat.Fill(ds)
            GetDetails = ds
            ds = Nothing
            mobjSqlCommand = Nothing
            sdaCat = Nothing

        Catch e As Exception
            ds = Nothing
            mobjSqlCommand = Nothing
            sdaCat = Nothing
            ex = e
        End Try
        ' The connection is closed on both paths, as in the other readers.
        If dbCon.State = ConnectionState.Open Then dbCon.Close()
        dbCon = Nothing
        dbAccess = Nothing


        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message + vbCrLf + _
                TypeName(Me) + ":" + ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ' ****************************************************************************************************
    ' Subroutine Name     :	Insert the details of the Change Pharma Group / Return document
    ' Purpose             :	This is the method use to save the document, the change record and the stock movements into the DataBase
    ' ****************************************************************************************************
#Region " InsertData "
    ''' <summary>
    ''' Saves one change document in a single transaction: a DOCUMENT header, a ChangePharmaGroup
    ''' record with status 'New', and two STOCK rows. The STOCK rows move TransferQty out of the old
    ''' AR and back in under the new standard. Only row 0 of the DsDetails tables "Document" and
    ''' "Data" is read. The method returns a success message with the document number, or rolls back
    ''' and throws.
    ''' </summary>
    Public Function InsertData(ByVal DsDetails As DataSet, ByVal gstrUserID As String) As String
        Dim strSql As String
        Dim StrItem As String
        Dim StrSpace As String
        Dim StrPayee As String
        Dim DocumentID As String
        'Insert Into ChangePharmaGroup
        Dim ChangePharmaGroupID As String
        'Insert Into ProductAr
        Dim NewArID As String
        Dim strArNo As String
        Dim DocNo As Double
        Dim mobjSqlCommand As New SqlClient.SqlCommand
        Dim sdaItem As New SqlClient.SqlDataAdapter
        Dim strDocumentDate As String

        Dim dbAccess As New DataBaseAccessSystem
        Dim dbCon As SqlClient.SqlConnection = dbAccess.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must return one already
        ' opened. Every later command, and the Get_Doc_ID and GetNewID calls, receive trnCheck, so
        ' the numbering and the inserts commit or roll back together.
        Dim trnCheck As SqlClient.SqlTransaction = dbCon.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objCommon As New dsMiscelleanous()
        Dim Obj_Chan As New dsGRNSampling()
        Dim DocNum As String
        Dim ex As Exception


        Try
            strArNo = ""
            ' If DsDetails is Nothing or "Document" has no rows, no statement runs. The empty
            ' transaction still commits, and the message reports document number 0.
            If Not IsNothing(DsDetails) Then
                If DsDetails.Tables("Document").Rows.Count > 0 Then
                    ' The next document number comes from Get_Doc_ID, keyed by company, location,
                    ' type, year and date. It is drawn inside trnCheck, so a rollback discards it
                    ' together with the inserts.
                    DocNo = objCommon.Get_Doc_ID(dbCon, trnCheck, DsDetails.Tables("Document").Rows(0)("CompanyID"), DsDetails.Tables("Document").Rows(0)("LocationID"), DsDetails.Tables("Document").Rows(0)("DocumentType"), DsDetails.Tables("Document").Rows(0)("YearID"), DsDetails.Tables("Document").Rows(0)("DocumentDate"), "", "", "")
                    ' CInt rounds to a whole number (banker's rounding: 2.5 becomes 2), and the
                    ' result is stored back into the Double. It therefore concatenates into the
                    ' SQL without decimals; for example, 42 produces ",42".
                    DocNo = CInt(DocNo)
                    ' DocumentID ties the DOCUMENT, ChangePharmaGroup and both STOCK rows
                    ' together. It is placed in quotes directly in each statement rather than
                    ' bound as a parameter.
                    DocumentID = objCommon.GetNewID(dbCon, trnCheck)

                    Dim drDocument As DataRow
                    drDocument = DsDetails.Tables("Document").Rows(0)
                    Dim strSqlDocument As String
                    strSqlDocument = "INSERT INTO DOCUMENT(DocumentID,CompanyID,LocationID,LOBID,YearID,"
                    strSqlDocument = strSqlDocument & " DocumentType, BookID, DocumentDate, "
                    strSqlDocument = strSqlDocument & "DocumentNumber,UserDocumentNumber,DueDate,ReconcilationDate, "
                    strSqlDocument = strSqlDocument & " CurrencyID, ExchangeRate, Remarks, ReferenceID, IsRecurring,"
                    strSqlDocument = strSqlDocument & " Preparedby,PreparedDate,CreatedBy)"
                    strSqlDocument = strSqlDocument & " VALUES("
                    ' Values are positional. Each appended item must line up with the column list
                    ' above, so adding a column means adding its value at the same place.
                    strSqlDocument = strSqlDocument & "'" & DocumentID & "'"
                    strSqlDocument = strSqlDocument & ",@CompanyID"
                    mobjSqlCommand.Parameters.AddWithValue("@CompanyID", drDocument("CompanyID").ToString())
                    strSqlDocument = strSqlDocument & ",@LocationID"
                    mobjSqlCommand.Parameters.AddWithValue("@LocationID", drDocument("LocationID").ToString())
                    strSqlDocument = strSqlDocument & ",@LOBID"
                    mobjSqlCommand.Parameters.AddWithValue("@LOBID", drDocument("LOBID").ToString())
                    strSqlDocument = strSqlDocument & ",@YearID"
                    mobjSqlCommand.Parameters.AddWithValue("@YearID", drDocument("YearID").ToString())
                    ' Using the same case-sensitive test as GetDetails, "CPG" is stored as CPG and
                    ' every other type as RTS. BookID follows as NULL.
                    If drDocument("DocumentType") = "CPG" Then
                        strSqlDocument = strSqlDocument & ", 'CPG',"
                    Else
                        strSqlDocument = strSqlDocument & ", 'RTS',"

                    End If
                    strSqlDocument = strSqlDocument & "NULL"
                    ' The document date is written as a quoted month-first literal. The same
                    ' expression is reused for PreparedDate at the end of the statement.
                    strSqlDocument = strSqlDocument & ",'" & CDate(drDocument("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                    ' DocumentNumber and UserDocumentNumber both receive the same numeric DocNo.
                    ' DueDate and ReconcilationDate follow as NULL.
                    strSqlDocument = strSqlDocument & "," & DocNo & ""
                    strSqlDocument = strSqlDocument & "," & DocNo & ""
                    strSqlDocument = strSqlDocument & ",NULL,NULL"
                    strSqlDocument = strSqlDocument & ",@CurrencyID"
                    mobjSqlCommand.Parameters.AddWithValue("@CurrencyID", drDocument("CurrencyID").ToString())
                    strSqlDocument = strSqlDocument & ",@ExchangeRate"
                    mobjSqlCommand.Parameters.AddWithValue("@ExchangeRate", drDocument("ExchangeRate"))
                    ' An empty Remarks writes NULL in place of the placeholder, although @Remarks
                    ' is still bound. ReferenceID and IsRecurring are always NULL.
                    strSqlDocument = strSqlDocument & "," & IIf(drDocument("Remarks") = "", "NULL", "@Remarks") & ",NULL,NULL"
                    mobjSqlCommand.Parameters.AddWithValue("@Remarks", drDocument("Remarks"))
                    ' Preparedby takes the row's UserName, while CreatedBy takes gstrUserID, with
                    ' Nothing bound as "".
                    strSqlDocument = strSqlDocument & ",@UserName"
                    mobjSqlCommand.Parameters.AddWithValue("@UserName", drDocument("UserName"))
                    strSqlDocument = strSqlDocument & ",'" & CDate(drDocument("DocumentDate")).ToString("MM/dd/yyyy") & "',@CreatedBy)"
                    mobjSqlCommand.Parameters.AddWithValue("@CreatedBy", If(gstrUserID, ""))
                    With mobjSqlCommand
                        .CommandType = CommandType.Text
                        .CommandText = strSqlDocument
                        .Connection = dbCon
                        .Transaction = trnCheck
                        .ExecuteNonQuery()
                        ' Clearing after execution stops the header's parameters from travelling
                        ' with the next statement on this reused command.
                        .Parameters.Clear()
                    End With
                    drDocument = Nothing
                    Dim drData As DataRow
                    ' Only the first "Data" row is saved. That row must exist, or the indexer
                    ' throws and the Catch rolls the transaction back.
                    drData = DsDetails.Tables("Data").Rows(0)
                    strSql = " INSERT INTO ChangePharmaGroup (ChangePharmaGroupID, DocumentID, Type, StoreID, "
                    strSql = strSql & " ProductID, ProductArID, BalanceQty, SamplingQty, NoOfContainers, "
                    strSql = strSql & " NewProdutArID, NewPharmaGroup, ApprovedQty, RejectQty, "
                    strSql = strSql & " RejectionReasonID, Status, TransferQty)"
                    strSql = strSql & " VALUES ("
                    ' SQL Server generates the record key with NEWID(). DocumentID links the
                    ' record to the header inserted above.
                    strSql = strSql & " NEWID(),"
                    strSql = strSql & " '" & DocumentID & "',"
                    strSql = strSql & "@ChangeType"
                    mobjSqlCommand.Parameters.AddWithValue("@ChangeType", drData("ChangeType").ToString())
                    strSql = strSql & ",@StoreID"
                    mobjSqlCommand.Parameters.AddWithValue("@StoreID", drData("StoreID").ToString())
                    strSql = strSql & ",@ProductID"
                    mobjSqlCommand.Parameters.AddWithValue("@ProductID", drData("ProductID").ToString())
                    strSql = strSql & ",@ProductArID"
                    mobjSqlCommand.Parameters.AddWithValue("@ProductArID", drData("ProductArID").ToString())
                    strSql = strSql & ",@BalanceQty"
                    ' BalanceQty stores the row's AVlQty value, and SamplingQty is written as a
                    ' fixed 0.
                    mobjSqlCommand.Parameters.AddWithValue("@BalanceQty", drData("AVlQty"))
                    strSql = strSql & ",0"
                    strSql = strSql & ",@NoOfContainers"
                    mobjSqlCommand.Parameters.AddWithValue("@NoOfContainers", drData("NoOfCont"))

                    ' With an empty strArNo, NewProdutArID is stored as NULL. A non-empty value
                    ' would be bound as @NewArNo.
                    If strArNo = "" Then
                        strSql = strSql & ",NULL,"
                    Else
                        strSql = strSql & ", @NewArNo,"
                        mobjSqlCommand.Parameters.AddWithValue("@NewArNo", strArNo)
                    End If

                    ' For CPG, the chosen new standard NewPharmaID is stored as NewPharmaGroup;
                    ' for RTS it is NULL. GetDetails joins this column to Code_2 for the name.
                    If DsDetails.Tables("Document").Rows(0)("DocumentType") = "CPG" Then
                        strSql = strSql & "@NewPharmaGroup"
                        mobjSqlCommand.Parameters.AddWithValue("@NewPharmaGroup", drData("NewPharmaID").ToString())
                    Else
                        strSql = strSql & "NULL"
                    End If
                    strSql = strSql & ",0"
                    strSql = strSql & ",0"
                    strSql = strSql & ",NULL"
                    ' ApprovedQty and RejectQty are 0, RejectionReasonID is NULL and Status is
                    ' 'New'. The record is saved unapproved and holds only the requested
                    ' TransferQty.
                    strSql = strSql & ",'New',@TransferQty)"
                    mobjSqlCommand.Parameters.AddWithValue("@TransferQty", drData("TransferQty"))
                    With mobjSqlCommand
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = dbCon
                        .Transaction = trnCheck
                        .ExecuteNonQuery()
                    End With

                    ' The first STOCK row is the outgoing movement: TransferQty leaves the old AR
                    ' under its current StandardID.
                    strSql = "INSERT INTO STOCK (StockID,DocumentID,ProductID,StandardID,"
                    strSql = strSql & " ProductArID, Batch, StoreID, "
                    strSql = strSql & " AccountID,InQuantity,OutQuantity,Source,Cost,ReasonID,"
                    strSql = strSql & " Status,IsPosted,RefQuantity)"
                    strSql = strSql & " VALUES ("
                    ' The parameters are cleared before new ones are added. Otherwise the
                    ' ChangePharmaGroup parameters, which use the same names such as @ProductID
                    ' and @StoreID, would still be attached.
                    mobjSqlCommand.Parameters.Clear()
                    strSql = strSql & "newid(),'" & DocumentID & "'"
                    strSql = strSql & ",@ProductID"
                    mobjSqlCommand.Parameters.AddWithValue("@ProductID", drData("ProductID").ToString())
                    ' Both DBNull and a blank StandardID write NULL. Trim is reached only for
                    ' non-null values, since converting DBNull to a string would fail.
                    If IsDBNull(drData("StandardID")) Then
                        strSql = strSql & ", NULL"
                    Else
                        If Trim(drData("StandardID")) = "" Then
                            strSql = strSql & ", NULL"
                        Else
                            strSql = strSql & ", @StandardID"
                            mobjSqlCommand.Parameters.AddWithValue("@StandardID", drData("StandardID").ToString())
                        End If
                    End If
                    strSql = strSql & ",@ProductArID"
                    mobjSqlCommand.Parameters.AddWithValue("@ProductArID", drData("ProductArID").ToString())
                    strSql = strSql & ",NULL "
                    strSql = strSql & ",@StoreID"
                    mobjSqlCommand.Parameters.AddWithValue("@StoreID", drData("StoreID").ToString())
                    strSql = strSql & ",@AccountID"
                    ' AccountID is filled with the document's LocationID, so the movement is
                    ' booked against the location.
                    mobjSqlCommand.Parameters.AddWithValue("@AccountID", DsDetails.Tables("Document").Rows(0)("LocationID").ToString())
                    ' InQuantity is 0 and OutQuantity is the transfer quantity. Batch was written
                    ' as NULL just above.
                    strSql = strSql & ",0 "
                    strSql = strSql & ",@OutQuantity"
                    mobjSqlCommand.Parameters.AddWithValue("@OutQuantity", drData("transferqty"))
                    strSql = strSql & ",'S'"
                    strSql = strSql & ",@Cost"
                    ' Cost is the moved quantity times the row's LandedRate. For example,
                    ' transferqty 10 with LandedRate 2.5 gives 25.
                    mobjSqlCommand.Parameters.AddWithValue("@Cost", drData("transferqty") * drData("LandedRate"))
                    ' For the outgoing row, ReasonID is NULL, Status is 'Updated', IsPosted is 1
                    ' and RefQuantity is 0.
                    strSql = strSql & ",Null,'Updated',1,0)"
                    With mobjSqlCommand
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = dbCon
                        .Transaction = trnCheck
                        .ExecuteNonQuery()
                    End With

                    ' The second STOCK row is the incoming counterpart, with the same quantity,
                    ' cost and store. It carries NewPharmaID as its StandardID, so the stock
                    ' reappears under the new standard.
                    strSql = "INSERT INTO STOCK (StockID,DocumentID,ProductID,StandardID,"
                    strSql = strSql & " ProductArID, Batch, StoreID, "
                    strSql = strSql & " AccountID,InQuantity,OutQuantity,Source,Cost,ReasonID,"
                    strSql = strSql & " Status,IsPosted,RefQuantity)"
                    strSql = strSql & " VALUES ("
                    strSql = strSql & "newid(),'" & DocumentID & "'"
                    ' The parameters are cleared again because this statement rebinds @ProductID,
                    ' @StoreID, @AccountID and @Cost.
                    mobjSqlCommand.Parameters.Clear()
                    strSql = strSql & ",@ProductID"
                    mobjSqlCommand.Parameters.AddWithValue("@ProductID", drData("ProductID").ToString())
                    ' This uses the same DBNull and blank test as the outgoing row, but on
                    ' NewPharmaID. An RTS row without a new standard therefore gets a NULL
                    ' StandardID.
                    If IsDBNull(drData("NewPharmaID")) Then
                        strSql = strSql & ", NULL"
                    Else
                        If Trim(drData("NewPharmaID")) = "" Then
                            strSql = strSql & ", NULL"
                        Else
                            strSql = strSql & ", @StandardID"
                            mobjSqlCommand.Parameters.AddWithValue("@StandardID", drData("NewPharmaID").ToString())
                        End If
                    End If
                    ' ProductArID and Batch are both NULL here, whereas the outgoing row carries
                    ' the old AR.
                    strSql = strSql & ",NULL "
                    strSql = strSql & ",NULL "
                    strSql = strSql & ",@StoreID"
                    mobjSqlCommand.Parameters.AddWithValue("@StoreID", drData("StoreID").ToString())
                    strSql = strSql & ",@AccountID"
                    mobjSqlCommand.Parameters.AddWithValue("@AccountID", DsDetails.Tables("Document").Rows(0)("LocationID").ToString())
                    ' InQuantity holds the transfer quantity and OutQuantity is 0, the reverse of
                    ' the outgoing row. The two rows together net to zero quantity.
                    strSql = strSql & ",@InQuantity "
                    mobjSqlCommand.Parameters.AddWithValue("@InQuantity", drData("transferqty"))
                    strSql = strSql & ",0"
                    strSql = strSql & ",'S'"
                    strSql = strSql & ",@Cost"
                    mobjSqlCommand.Parameters.AddWithValue("@Cost", drData("transferqty") * drData("LandedRate"))
                    ' IsPosted is 0 on the incoming row, while the outgoing row was written with
                    ' 1.
                    strSql = strSql & ",Null,'Updated',0,0)"
                    With mobjSqlCommand
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Connection = dbCon
                        .Transaction = trnCheck
                        .ExecuteNonQuery()
                    End With
                    drData = Nothing
                End If
            End If
            ' The commit happens only after the header, the change record and both stock rows
            ' succeed. Any failure jumps to the Catch and undoes all of them, including the
            ' document number draw.
            trnCheck.Commit()
            ' For example, DocNo 42 gives "Data Of Document Number 42 Is Successfully Saved."
            InsertData = ("Data Of Document Number " + CStr(DocNo) + " Is Successfully Saved.")

            trnCheck = Nothing
        Catch e As Exception
            ' The rollback runs before the connection is closed below, so no partial document
            ' survives a failure.
            trnCheck.Rollback()
            trnCheck = Nothing
            ex = e
        End Try
        ' The connection is closed on both paths, and the command reference is dropped afterwards.
        If dbCon.State = ConnectionState.Open Then dbCon.Close()
        dbCon = Nothing
        dbAccess = Nothing
        mobjSqlCommand = Nothing

        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message + vbCrLf + _
                TypeName(Me) + ":" + ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
#End Region

    ''' <summary>
    ''' Saves a change document and approves it in the same step, all inside one transaction. It may
    ''' first generate a new AR number. It then inserts the DOCUMENT header and a new ProductAr that
    ''' copies batch data from the old AR. It also writes an 'Approved' ChangePharmaGroup record and
    ''' three STOCK rows, and copies the old AR's ratefile rows to the new AR. Only row 0 of
    ''' "Document" and "Data" is used.
    ''' </summary>
    Public Function InsertDataOld(ByVal DsDetails As DataSet, ByVal gstrUserID As String) As String
        Dim strSql As String
        Dim StrItem As String
        Dim StrSpace As String
        Dim StrPayee As String
        Dim DocumentID As String
        'Insert Into ChangePharmaGroup
        Dim ChangePharmaGroupID As String
        'Insert Into ProductAr
        Dim NewArID As String
        Dim strArNo As String
        Dim DocNo As Double
        Dim datadata As New DataSet
        Dim mobjSqlCommand As New SqlClient.SqlCommand
        Dim sdaItem As New SqlClient.SqlDataAdapter
        Dim strSqlDetails As String
        Dim strDocumentDate As String

        Dim dbAccess As New DataBaseAccessSystem
        Dim dbCon As SqlClient.SqlConnection = dbAccess.dbConnection
        Dim trnCheck As SqlClient.SqlTransaction = dbCon.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objCommon As New dsMiscelleanous()
        Dim Obj_Chan As New dsGRNSampling()
        Dim DocNum As String
        Dim ex As Exception


        Try
            If Not IsNothing(DsDetails) Then
                If DsDetails.Tables("Document").Rows.Count > 0 Then
                    ' A NewArNumber supplied in the first data row is used as given. Only an empty
                    ' value starts generation.
                    strArNo = DsDetails.Tables("Data").Rows(0)("NewArNumber")
                    If strArNo = "" Then
                        Dim dr As DataRow
                        dr = DsDetails.Tables("Document").Rows(0)
                        ' When the ArNoByChangePharma parameter is "Y" and the type is CPG, the
                        ' number comes from the "ACH" document series. Otherwise AssignNewARNo
                        ' builds it.
                        If objCommon.getParameterValue("ArNoByChangePharma") = "Y" And dr("DocumentType") = "CPG" Then
                            strArNo = objCommon.Get_Doc_ID(dbCon, trnCheck, dr("CompanyID"), dr("LocationID"), "ACH", dr("YearID"), dr("DocumentDate"), "", "", "")
                            ' The series value is padded to at least four digits after "TAR". For
                            ' example, 7 gives "TAR0007" and 12345 gives "TAR12345".
                            strArNo = "TAR" & CInt(strArNo).ToString("0000")
                        Else
                            mobjSqlCommand.CommandType = CommandType.Text
                            ' This read runs while a local transaction is pending on the
                            ' connection. A SqlCommand on such a connection must have its
                            ' Transaction set, which is why trnCheck is attached here.
                            mobjSqlCommand.CommandText = "select ParamValue from Comparameter where ParamName ='GenerateArNoSupplierGrn'"
                            mobjSqlCommand.Connection = dbCon
                            mobjSqlCommand.Transaction = trnCheck
                            Dim str As String = mobjSqlCommand.ExecuteScalar
                            ' AssignNewARNo receives the product, location, login date, company,
                            ' year and the GenerateArNoSupplierGrn value read just above.
                            strArNo = Obj_Chan.AssignNewARNo(dbCon, trnCheck, DsDetails.Tables("Data").Rows(0)("ProductID"), dr("LocationID"), dr("LoginDate"), dr("CompanyID"), dr("YearID"), str)
                        End If
                        dr = Nothing
                        ' If generation yields nothing, the method raises an error before any
                        ' insert. The Catch rolls back, and the caller sees "AR No Not Generated"
                        ' in the wrapped message.
                        If strArNo = "" Then
                            Throw New ApplicationException("AR No Not Generated")
                        End If
                    End If

                    ' The document number and DocumentID are drawn only after the AR number
                    ' exists. They run on trnCheck, so a later failure discards them too.
                    DocNo = objCommon.Get_Doc_ID(dbCon, trnCheck, DsDetails.Tables("Document").Rows(0)("CompanyID"), DsDetails.Tables("Document").Rows(0)("LocationID"), DsDetails.Tables("Document").Rows(0)("DocumentType"), DsDetails.Tables("Document").Rows(0)("YearID"), DsDetails.Tables("Document").Rows(0)("DocumentDate"), "", "", "")
                    DocNo = CInt(DocNo)
                    DocumentID = objCommon.GetNewID(dbCon, trnCheck)

                    Dim drDocument As DataRow
                    drDocument = DsDetails.Tables("Document").Rows(0)
                    Dim strSqlDocument As String
                    strSqlDocument = "INSERT INTO DOCUMENT(DocumentID,CompanyID,LocationID,LOBID,YearID,"
                    strSqlDocument = strSqlDocument & " DocumentType, BookID, DocumentDate, "
                    strSqlDocument = strSqlDocument & "DocumentNumber,UserDocumentNumber,DueDate,ReconcilationDate, "
                    strSqlDocument = strSqlDocument & " CurrencyID, ExchangeRate, Remarks, ReferenceID, IsRecurring,"
                    strSqlDocument = strSqlDocument & " Preparedby,PreparedDate,CreatedBy)"
                    strSqlDocument = strSqlDocument & " VALUES("
                    strSqlDocument = strSqlDocument & "'" & DocumentID & "'"
                    strSqlDocument = strSqlDocument & ",@CompanyID"
                    mobjSqlCommand.Parameters.AddWithValue("@CompanyID", drDocument("CompanyID").ToString())
                    strSqlDocument = strSqlDocument & ",@LocationID"
                    mobjSqlCommand.Parameters.AddWithValue("@LocationID", drDocument("LocationID").ToString())
                    strSqlDocument = strSqlDocument & ",@LOBID"
                    mobjSqlCommand.Parameters.AddWithValue("@LOBID", drDocument("LOBID").ToString())
                    strSqlDocument = strSqlDocument & ",@YearID"
                    mobjSqlCommand.Parameters.AddWithValue("@YearID", drDocument("YearID").ToString())
                    If drDocument("DocumentType") = "CPG" Then
                        strSqlDocument = strSqlDocument & ", 'CPG',"
                    Else
                        strSqlDocument = strSqlDocument & ", 'RTS',"

                    End If
                    strSqlDocument = strSqlDocument & "NULL"
                    strSqlDocument = strSqlDocument & ",'" & CDate(drDocument("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                    strSqlDocument = strSqlDocument & "," & DocNo & ""
                    strSqlDocument = strSqlDocument & "," & DocNo & ""
                    strSqlDocument = strSqlDocument & ",NULL,NULL"
                    strSqlDocument = strSqlDocument & ",@CurrencyID"
                    mobjSqlCommand.Parameters.AddWithValue("@CurrencyID", drDocument("CurrencyID").ToString())
                    strSqlDocument = strSqlDocument & ",@ExchangeRate"
                    mobjSqlCommand.Parameters.AddWithValue("@ExchangeRate", drDocument("ExchangeRate"))
                    strSqlDocument = strSqlDocument & "," & IIf(drDocument("Remarks") = "", "NULL", "@Remarks") & ",NULL,NULL"
                    mobjSqlCommand.Parameters.AddWithValue("@Remarks", drDocument("Remarks"))
                    strSqlDocument = strSqlDocument & ",@UserName"
                    mobjSqlCommand.Parameters.AddWithValue("@UserName", drDocument("UserName"))
                    strSqlDocument = strSqlDocument & ",'" & CDate(drDocument("DocumentDate")).ToString("MM/dd/yyyy") & "',@CreatedBy)"
                    mobjSqlCommand.Parameters.AddWithValue("@CreatedBy", If(gstrUserID, ""))
                    drDocument = Nothing
                    With mobjSqlCommand
                        .CommandType = CommandType.Text
                        .CommandText = strSqlDocument
                        .Connection = dbCon
                        .Transaction = trnCheck
                        .ExecuteNonQuery()
                        ' The header parameters are cleared before the lookup below adds its own
                        ' @ProductID and @StoreID.
                        .Parameters.Clear()
                    End With
                    Dim strBatchNo As String
                    Dim dtExpiryDate As DateTime
                    Dim dtMfgDate As DateTime
                    Dim strManufacturerID As String
                    Dim strGRNDocumentID As String
                    Dim dtSupplierID As String
                    ' This lookup reads the old AR's batch, expiry date, manufacturing date,
                    ' manufacturer, GRN document and supplier. The AR is matched by product, old
                    ' AR number and store, so the new AR inherits these values.
                    strSqlDetails = "Select BatchNo,ExpiryDate, MfgDate,Cast(ManufacturerID as Varchar(50)) as ManufacturerID,Cast(GRNDocumentID as Varchar(50)) as GRNDocumentID,"
                    strSqlDetails = strSqlDetails & "Cast(SupplierID as Varchar(50)) as SupplierID From ProductAr Where  ProductID = @ProductID And"
                    strSqlDetails = strSqlDetails & " ArNUmber=@OldArNo And StoreID=@StoreID"
                    mobjSqlCommand.Parameters.AddWithValue("@ProductID", DsDetails.Tables("Data").Rows(0)("ProductID").ToString())
                    mobjSqlCommand.Parameters.AddWithValue("@OldArNo", DsDetails.Tables("Data").Rows(0)("OldArNo").ToString())
                    mobjSqlCommand.Parameters.AddWithValue("@StoreID", DsDetails.Tables("Data").Rows(0)("StoreID").ToString())
                    With mobjSqlCommand
                        .CommandType = CommandType.Text
                        .CommandText = strSqlDetails
                        .Connection = dbCon
                        .Transaction = trnCheck
                    End With
                    If Not IsNothing(mobjSqlCommand.Connection) Then
                        sdaItem.SelectCommand = mobjSqlCommand
                        ' The results go into table "ProductAr" of datadata. Rows(0) is read
                        ' further down, so finding no matching AR raises an exception and
                        ' everything rolls back.
                        sdaItem.Fill(datadata, "ProductAr")
                    End If
                    If DsDetails.Tables("Data").Rows.Count > 0 Then
                        ' NewArID is the key of the new AR. It is reused in the ChangePharmaGroup
                        ' record, the incoming STOCK row and the copied ratefile rows.
                        NewArID = objCommon.GetNewID(dbCon, trnCheck)
                        strSql = "INSERT INTO ProductAr(ProductArID,LocationID,ProductID,StandardID,"
                        strSql = strSql & " StoreID, ArNumber, ArDate, ApprovedDate, "
                        strSql = strSql & " ApprovedQty,LandedRate,SamplingQty,AllocatedQty,"
                        strSql = strSql & " WipQty, ReserveQty,Status,BatchNo, ExpiryDate, MfgDate,"
                        strSql = strSql & " ManufacturerID,GRNDocumentID,SupplierID,OldArNumber)"
                        strSql = strSql & " VALUES ("
                        mobjSqlCommand.Parameters.Clear()
                        strSql = strSql & " '" & NewArID & "',"
                        strSql = strSql & "@LocationID"
                        mobjSqlCommand.Parameters.AddWithValue("@LocationID", DsDetails.Tables("Document").Rows(0)("LocationID").ToString())
                        Dim drDetailsPharma As DataRow
                        drDetailsPharma = DsDetails.Tables("Data").Rows(0)
                        strSql = strSql & ",@ProductID"
                        mobjSqlCommand.Parameters.AddWithValue("@ProductID", drDetailsPharma("ProductID").ToString())
                        ' For CPG, the new AR takes NewPharmaID as its StandardID. For other types
                        ' it keeps the data row's existing StandardID.
                        If DsDetails.Tables("Document").Rows(0)("DocumentType") = "CPG" Then
                            strSql = strSql & ",@StandardID"
                            mobjSqlCommand.Parameters.AddWithValue("@StandardID", drDetailsPharma("NewPharmaID").ToString())
                        Else
                            strSql = strSql & ",@StandardID"
                            mobjSqlCommand.Parameters.AddWithValue("@StandardID", drDetailsPharma("StandardID").ToString())
                        End If
                        strSql = strSql & ",@StoreID"
                        mobjSqlCommand.Parameters.AddWithValue("@StoreID", drDetailsPharma("StoreID").ToString())
                        strSql = strSql & ",@ArNumber"
                        mobjSqlCommand.Parameters.AddWithValue("@ArNumber", If(strArNo, ""))
                        ' ArDate and ApprovedDate come from the data row and are written as
                        ' month-first literals.
                        strSql = strSql & ",'" & CDate(drDetailsPharma("ArDate")).ToString("MM/dd/yyyy") & "'"
                        strSql = strSql & ",'" & CDate(drDetailsPharma("ApprovedDate")).ToString("MM/dd/yyyy") & "'"
                        ' ApprovedQty is written as 0, followed by LandedRate and SamplingQty from
                        ' the data row.
                        strSql = strSql & ",0"
                        strSql = strSql & ",@LandedRate"
                        mobjSqlCommand.Parameters.AddWithValue("@LandedRate", drDetailsPharma("LandedRate"))
                        strSql = strSql & ",@SamplingQty"
                        mobjSqlCommand.Parameters.AddWithValue("@SamplingQty", drDetailsPharma("SamplingQty"))
                        drDetailsPharma = Nothing
                        ' AllocatedQty, WipQty and ReserveQty are 0, and the new AR starts as
                        ' 'Approved'.
                        strSql = strSql & ",0,0,0,'Approved'"
                        Dim dr As DataRow
                        dr = datadata.Tables("ProductAr").Rows(0)
                        strSql = strSql & ",  @BatchNo"
                        mobjSqlCommand.Parameters.AddWithValue("@BatchNo", dr("BatchNo"))
                        ' A NULL expiry or manufacturing date on the old AR stays NULL. Otherwise
                        ' the date is written as a month-first literal.
                        If IsDBNull(dr("ExpiryDate")) Then
                            strSql = strSql & ",  NULL"
                        Else
                            strSql = strSql & ",  '" & CDate(dr("ExpiryDate")).ToString("MM/dd/yyyy") & "'"
                        End If
                        If IsDBNull(dr("MfgDate")) Then
                            strSql = strSql & ",  NULL"
                        Else
                            strSql = strSql & ",  '" & CDate(dr("MfgDate")).ToString("MM/dd/yyyy") & "'"
                        End If
                        strSql = strSql & ",  @ManufacturerID"
                        mobjSqlCommand.Parameters.AddWithValue("@ManufacturerID", dr("ManufacturerID"))
                        strSql = strSql & ",  @GRNDocumentID"
                        mobjSqlCommand.Parameters.AddWithValue("@GRNDocumentID", dr("GRNDocumentID"))
                        strSql = strSql & ",  @SupplierID"
                        mobjSqlCommand.Parameters.AddWithValue("@SupplierID", dr("SupplierID"))
                        dr = Nothing
                        ' OldArNumber links the new AR back to the AR it was split from, using the
                        ' number the lookup matched on.
                        strSql = strSql & ",@OldArNumber"
                        mobjSqlCommand.Parameters.AddWithValue("@OldArNumber", DsDetails.Tables("Data").Rows(0)("OldArNo").ToString())
                        strSql = strSql & ")"

                        With mobjSqlCommand
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = dbCon
                            .Transaction = trnCheck
                            .ExecuteNonQuery()
                        End With
                        ' Here the record key comes from GetNewID inside the transaction, rather
                        ' than from NEWID() as in InsertData.
                        ChangePharmaGroupID = objCommon.GetNewID(dbCon, trnCheck)

                        Dim drData As DataRow
                        drData = DsDetails.Tables("Data").Rows(0)
                        strSql = " INSERT INTO ChangePharmaGroup (ChangePharmaGroupID, DocumentID, Type, StoreID, "
                        strSql = strSql & " ProductID, ProductArID, BalanceQty, SamplingQty, NoOfContainers, "
                        strSql = strSql & " NewProdutArID, NewPharmaGroup, ApprovedQty, RejectQty, "
                        strSql = strSql & " RejectionReasonID, Status)"
                        strSql = strSql & " VALUES ("
                        mobjSqlCommand.Parameters.Clear()
                        strSql = strSql & " '" & ChangePharmaGroupID & "',"
                        strSql = strSql & " '" & DocumentID & "',"
                        strSql = strSql & "@ChangeType"
                        mobjSqlCommand.Parameters.AddWithValue("@ChangeType", drData("ChangeType").ToString())
                        strSql = strSql & ",@StoreID"
                        mobjSqlCommand.Parameters.AddWithValue("@StoreID", drData("StoreID").ToString())
                        strSql = strSql & ",@ProductID"
                        mobjSqlCommand.Parameters.AddWithValue("@ProductID", drData("ProductID").ToString())
                        strSql = strSql & ",@ProductArID"
                        mobjSqlCommand.Parameters.AddWithValue("@ProductArID", drData("ProductArID").ToString())
                        strSql = strSql & ",@BalanceQty"
                        ' BalanceQty takes AVlQty, while SamplingQty takes the data row's actual
                        ' sampling quantity rather than 0.
                        mobjSqlCommand.Parameters.AddWithValue("@BalanceQty", drData("AVlQty"))
                        strSql = strSql & ",@SamplingQty"
                        mobjSqlCommand.Parameters.AddWithValue("@SamplingQty", drData("SamplingQty"))
                        strSql = strSql & ",@NoOfContainers"
                        mobjSqlCommand.Parameters.AddWithValue("@NoOfContainers", drData("NoOfCont"))
                        ' NewProdutArID points at the AR just inserted, so GetDetails can join it
                        ' as the new AR.
                        strSql = strSql & ", '" & NewArID & "',"
                        If DsDetails.Tables("Document").Rows(0)("DocumentType") = "CPG" Then
                            strSql = strSql & "@NewPharmaGroup"
                            mobjSqlCommand.Parameters.AddWithValue("@NewPharmaGroup", drData("NewPharmaID").ToString())
                        Else
                            strSql = strSql & "NULL"
                        End If
                        ' ApprovedQty equals TransferQty, RejectQty is 0, RejectionReasonID is
                        ' NULL and Status is 'Approved'. The record is final when saved, unlike
                        ' the 'New' status InsertData writes.
                        strSql = strSql & ",@ApprovedQty"
                        mobjSqlCommand.Parameters.AddWithValue("@ApprovedQty", drData("TransferQty"))
                        strSql = strSql & ",0,NULL,'Approved')"
                        drData = Nothing

                        With mobjSqlCommand
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = dbCon
                            .Transaction = trnCheck
                            .ExecuteNonQuery()
                        End With

                        Dim drPharmaToTransfer As DataRow
                        drPharmaToTransfer = DsDetails.Tables("Data").Rows(0)
                        Dim strNewArNo As String


                        ' This GetNewID value becomes the StockID of the row, whatever the
                        ' variable's name suggests.
                        strNewArNo = objCommon.GetNewID(dbCon, trnCheck)

                        ' The first outgoing STOCK row takes TransferQty out of the old AR under
                        ' the StandardID given in the data row.
                        strSql = "INSERT INTO STOCK (StockID,DocumentID,ProductID,StandardID,"
                        strSql = strSql & " ProductArID, Batch, StoreID, "
                        strSql = strSql & " AccountID,InQuantity,OutQuantity,Source,Cost,ReasonID,"
                        strSql = strSql & " Status,IsPosted,RefQuantity)"
                        strSql = strSql & " VALUES ("
                        strSql = strSql & "'" & strNewArNo & "','" & DocumentID & "'"
                        mobjSqlCommand.Parameters.Clear()
                        strSql = strSql & ",@ProductID"
                        mobjSqlCommand.Parameters.AddWithValue("@ProductID", drPharmaToTransfer("ProductID").ToString())
                        strSql = strSql & ",@StandardID"
                        mobjSqlCommand.Parameters.AddWithValue("@StandardID", drPharmaToTransfer("StandardID").ToString())
                        strSql = strSql & ",@ProductArID"
                        mobjSqlCommand.Parameters.AddWithValue("@ProductArID", drPharmaToTransfer("ProductArID").ToString())
                        strSql = strSql & ",Null "
                        strSql = strSql & ",@StoreID"
                        mobjSqlCommand.Parameters.AddWithValue("@StoreID", drPharmaToTransfer("StoreID").ToString())
                        strSql = strSql & ",@AccountID"
                        mobjSqlCommand.Parameters.AddWithValue("@AccountID", DsDetails.Tables("Document").Rows(0)("LocationID").ToString())
                        strSql = strSql & ",0 "
                        strSql = strSql & ",@OutQuantity"
                        mobjSqlCommand.Parameters.AddWithValue("@OutQuantity", drPharmaToTransfer("transferqty"))
                        strSql = strSql & ",'S'"
                        strSql = strSql & ",@Cost"
                        mobjSqlCommand.Parameters.AddWithValue("@Cost", drPharmaToTransfer("transferqty") * drPharmaToTransfer("LandedRate"))
                        strSql = strSql & ",Null,'Updated',1,0)"
                        drPharmaToTransfer = Nothing
                        With mobjSqlCommand
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = dbCon
                            .Transaction = trnCheck
                            .ExecuteNonQuery()
                        End With

                        ' The second outgoing row removes SamplingQty from the old AR. For CPG it
                        ' is tagged with the new standard, otherwise with NULL.
                        Dim drSampleToTransfer As DataRow
                        drSampleToTransfer = DsDetails.Tables("Data").Rows(0)


                        strNewArNo = objCommon.GetNewID(dbCon, trnCheck)

                        strSql = "INSERT INTO STOCK (StockID,DocumentID,ProductID,StandardID,ProductArID,Batch,"
                        strSql = strSql & " StoreID,AccountID,InQuantity,OutQuantity,"
                        strSql = strSql & " Source,Cost,ReasonID,Status,IsPosted,RefQuantity)"
                        strSql = strSql & " VALUES ("
                        strSql = strSql & "'" & strNewArNo & "','" & DocumentID & "'"
                        mobjSqlCommand.Parameters.Clear()
                        strSql = strSql & ",@ProductID"
                        mobjSqlCommand.Parameters.AddWithValue("@ProductID", drSampleToTransfer("ProductID").ToString())
                        If DsDetails.Tables("Document").Rows(0)("DocumentType") = "CPG" Then
                            strSql = strSql & ",@StandardID"
                            mobjSqlCommand.Parameters.AddWithValue("@StandardID", drSampleToTransfer("NewPharmaID").ToString())
                        Else
                            strSql = strSql & ",NULL"
                        End If
                        strSql = strSql & ",@ProductArID"
                        mobjSqlCommand.Parameters.AddWithValue("@ProductArID", drSampleToTransfer("ProductArID").ToString())
                        strSql = strSql & ",Null "
                        strSql = strSql & ",@StoreID"
                        mobjSqlCommand.Parameters.AddWithValue("@StoreID", drSampleToTransfer("StoreID").ToString())
                        strSql = strSql & ",@AccountID"
                        mobjSqlCommand.Parameters.AddWithValue("@AccountID", DsDetails.Tables("Document").Rows(0)("LocationID").ToString())
                        strSql = strSql & ",0 "
                        strSql = strSql & ",@OutQuantity"
                        mobjSqlCommand.Parameters.AddWithValue("@OutQuantity", drSampleToTransfer("SamplingQty"))
                        strSql = strSql & ",'S'"
                        strSql = strSql & ",@Cost"
                        ' Cost uses the sampling quantity. For example, SamplingQty 3 with
                        ' LandedRate 2.5 gives 7.5.
                        mobjSqlCommand.Parameters.AddWithValue("@Cost", drSampleToTransfer("SamplingQty") * drSampleToTransfer("LandedRate"))
                        strSql = strSql & ",Null,'Updated',1,0)"
                        drSampleToTransfer = Nothing

                        With mobjSqlCommand
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = dbCon
                            .Transaction = trnCheck
                            .ExecuteNonQuery()
                        End With

                        ' The incoming row puts TransferQty into the new AR NewArID. With
                        ' TransferQty 10 and SamplingQty 2, the old AR loses 12 and the new AR
                        ' gains 10.
                        Dim drToTransfer As DataRow
                        drToTransfer = DsDetails.Tables("Data").Rows(0)

                        strNewArNo = objCommon.GetNewID(dbCon, trnCheck)

                        strSql = "INSERT INTO STOCK (StockID,DocumentID,ProductID,StandardID,ProductArID,Batch,StoreID,AccountID,InQuantity,OutQuantity,Source,Cost,ReasonID,Status,IsPosted,RefQuantity)"
                        strSql = strSql & " VALUES ("
                        strSql = strSql & "'" & strNewArNo & "','" & DocumentID & "'"
                        mobjSqlCommand.Parameters.Clear()
                        strSql = strSql & ",@ProductID"
                        mobjSqlCommand.Parameters.AddWithValue("@ProductID", drToTransfer("ProductID").ToString())
                        If DsDetails.Tables("Document").Rows(0)("DocumentType") = "CPG" Then
                            strSql = strSql & ",@StandardID"
                            mobjSqlCommand.Parameters.AddWithValue("@StandardID", drToTransfer("NewPharmaID").ToString())
                        Else
                            strSql = strSql & ",NULL"
                        End If
                        strSql = strSql & ",'" & NewArID & "'"
                        strSql = strSql & ",Null "
                        strSql = strSql & ",@StoreID"
                        mobjSqlCommand.Parameters.AddWithValue("@StoreID", drToTransfer("StoreID").ToString())
                        strSql = strSql & ",@AccountID"
                        mobjSqlCommand.Parameters.AddWithValue("@AccountID", DsDetails.Tables("Document").Rows(0)("LocationID").ToString())
                        strSql = strSql & ",@InQuantity"
                        mobjSqlCommand.Parameters.AddWithValue("@InQuantity", drToTransfer("TransferQty"))
                        strSql = strSql & ",0 "
                        strSql = strSql & ",'S'"
                        strSql = strSql & ",@Cost"
                        mobjSqlCommand.Parameters.AddWithValue("@Cost", drToTransfer("TransferQty") * drToTransfer("LandedRate"))
                        ' All three STOCK rows in this method are written with IsPosted 1.
                        strSql = strSql & ",Null,'Updated',1,0)"
                        drToTransfer = Nothing
                        With mobjSqlCommand
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = dbCon
                            .Transaction = trnCheck
                            .ExecuteNonQuery()
                        End With

                        Dim drRateFileDataNew As DataRow
                        drRateFileDataNew = DsDetails.Tables("Data").Rows(0)

                        ' INSERT ... SELECT copies every ratefile row of the old AR to the new AR.
                        ' Each copy gets a fresh id, this DocumentID, the document date and the
                        ' server's current time, and keeps the charge id, rate, srno and isposted.
                        ' If the old AR has no rows, nothing is copied.
                        strSql = " insert into ratefile"
                        strSql = strSql & " (RateFileID, ProductArID, PurchaseChargeID, CalcChargeRate, "
                        strSql = strSql & " documentid, DocDate, SystemDate, srno, isposted)"
                        strSql = strSql & " select  newid(), '" & NewArID & "', "
                        strSql = strSql & " PurchaseChargeID, CalcChargeRate, '" & DocumentID & "', "
                        strSql = strSql & " '" & CDate(DsDetails.Tables("Document").Rows(0)("DocumentDate")).ToString("MM/dd/yyyy") & "', getdate(), srno, "
                        strSql = strSql & " isposted from ratefile where ProductArID = @ProductArID"
                        mobjSqlCommand.Parameters.Clear()
                        mobjSqlCommand.Parameters.AddWithValue("@ProductArID", drRateFileDataNew("ProductArID").ToString())
                        drRateFileDataNew = Nothing

                        With mobjSqlCommand
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Connection = dbCon
                            .Transaction = trnCheck
                            .ExecuteNonQuery()
                        End With
                    End If
                End If
            End If
            ' The commit follows the ratefile copy, so all seven writes either persist together or
            ' not at all.
            trnCheck.Commit()
            InsertDataOld = ("Data Of Document Number " + CStr(DocNo) + " Is Successfully Saved.")

            datadata = Nothing
            trnCheck = Nothing
            mobjSqlCommand = Nothing
        Catch e As Exception
            trnCheck.Rollback()
            ' The failure text is assigned here, but the wrapped exception thrown below means the
            ' caller gets the exception rather than this string.
            InsertDataOld = "Insertion Failed"
            datadata = Nothing
            trnCheck = Nothing
            mobjSqlCommand = Nothing
            ex = e
        End Try
        If dbCon.State = ConnectionState.Open Then dbCon.Close()
        dbCon = Nothing
        dbAccess = Nothing


        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message + vbCrLf + _
                TypeName(Me) + ":" + ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function


    ' ****************************************************************************************************
    ' Subroutine Name     :	Get all ArNo with respect to ProductID, Locations and stores
    ' Purpose             :	This is the method use to get all the ArNo with respect to ProductID, Locations and stores.
    ' ****************************************************************************************************
    Public Function FillArNumber(ByVal cmbItemCode As String, ByVal LocationID As String, ByVal cmbStoreCode As String) As DataSet
        ' Lists the ARs of one product in one store and location that still have approved,
        ' unallocated quantity and a positive balance. Results are ordered by AR number and
        ' returned in table "Table".
        Dim ds As New DataSet
        Dim mobjSqlCommand As New SqlClient.SqlCommand
        Dim sdaItem As New SqlClient.SqlDataAdapter
        Dim strSqlDetails As String
        Dim ex As Exception
        Dim dbAccess As New DataBaseAccessSystem
        Dim dbCon As SqlClient.SqlConnection = dbAccess.dbConnection
        Dim strSql As String
        Try
            strSqlDetails = ""
            strSqlDetails = " SELECT ProductAr.ArNumber, cast(ProductAr.ProductArID as varchar(50)) as ProductArID,"
            strSqlDetails = strSqlDetails & " IsNull(ProductAr.BalanceQty,0) As BalanceQty, ProductAr.LandedRate, "
            strSqlDetails = strSqlDetails & " cast(ProductAr.StandardID as varchar(50)) as StandardID, ProductAr.ExpiryDate, "
            ' A NULL BatchNo comes back as '', and the IDs come back as varchar text.
            strSqlDetails = strSqlDetails & "  isnull(ProductAr.BatchNo,'') as BatchNo "
            strSqlDetails = strSqlDetails & " FROM ProductAr LEFT OUTER JOIN"
            strSqlDetails = strSqlDetails & " Code ON ProductAr.StandardID = Code.CodeID"
            strSqlDetails = strSqlDetails & " Where ProductAr.ProductID = @ProductID"
            strSqlDetails = strSqlDetails & " And ProductAr.LocationID = @LocationID "
            strSqlDetails = strSqlDetails & " And ProductAr.StoreID = @StoreID"
            ' Free quantity is ApprovedQty minus AllocatedQty, with NULLs treated as 0. For
            ' example, approved 100 and allocated 60 leaves 40, which qualifies; approved 100 and
            ' allocated 100 leaves 0, which is excluded.
            strSqlDetails = strSqlDetails & " And IsNull(Isnull(ProductAr.ApprovedQty,0) - Isnull(ProductAr.AllocatedQty,0),0) > 0 "
            strSqlDetails = strSqlDetails & " And  IsNull(ProductAr.BalanceQty,0) > 0"
            strSqlDetails = strSqlDetails & " Order By ProductAr.ArNumber "
            ' The product, location and store arguments are bound as parameters, and Nothing
            ' becomes an empty string.
            mobjSqlCommand.Parameters.AddWithValue("@ProductID", If(cmbItemCode, ""))
            mobjSqlCommand.Parameters.AddWithValue("@LocationID", If(LocationID, ""))
            mobjSqlCommand.Parameters.AddWithValue("@StoreID", If(cmbStoreCode, ""))
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlDetails
                .Connection = dbCon
            End With
            If Not IsNothing(dbCon) Then
                sdaItem.SelectCommand = mobjSqlCommand
                sdaItem.Fill(ds)
            End If
            FillArNumber = ds
            mobjSqlCommand = Nothing
            sdaItem = Nothing
            ds = Nothing

        Catch e As Exception
            mobjSqlCommand = Nothing
            sdaItem = Nothing
            ds = Nothing
            ex = e
        End Try
        ' The connection is closed on both paths.
        If dbCon.State = ConnectionState.Open Then dbCon.Close()
        dbCon = Nothing
        dbAccess = Nothing


        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message + vbCrLf + _
                TypeName(Me) + ":" + ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ' ****************************************************************************************************
    ' Subroutine Name     :	Get all Standards (pharma groups)
    ' Purpose             :	This is the method use to get all the Standards of the pharma group code type
    ' ****************************************************************************************************
    Public Function FillStandardCombo(ByVal txtPharmaGroup As String) As DataSet
        ' Returns every Code row whose CodeTypeID equals StrTypeID, with its name and its CodeID
        ' as text. Rows are sorted by name and returned in table "Table".
        Dim ds As New DataSet
        Dim mobjSqlCommand As New SqlClient.SqlCommand
        Dim sdaItem As New SqlClient.SqlDataAdapter
        Dim strSqlDetails As String
        Dim ex As Exception
        Dim dbAccess As New DataBaseAccessSystem
        Dim dbCon As SqlClient.SqlConnection = dbAccess.dbConnection
        Dim strSql As String
        Try
            strSqlDetails = ""
            ' StrTypeID is a class constant, so it is placed in quotes directly in the query text.
            strSqlDetails = " Select Name,cast(Code.CodeID as varchar(50)) as CodeID from Code where CodeTypeID = '" & StrTypeID & "'"
            strSqlDetails = strSqlDetails & " Order By Code.Name"
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlDetails
                .Connection = dbCon
            End With
            If Not IsNothing(dbCon) Then
                sdaItem.SelectCommand = mobjSqlCommand
                sdaItem.Fill(ds)
            End If
            FillStandardCombo = ds
            mobjSqlCommand = Nothing
            sdaItem = Nothing
            ds = Nothing

        Catch e As Exception
            mobjSqlCommand = Nothing
            sdaItem = Nothing
            ds = Nothing
            ex = e
        End Try
        ' The connection is closed whether or not Fill threw, and then the error, if any, is
        ' rethrown.
        If dbCon.State = ConnectionState.Open Then dbCon.Close()
        dbCon = Nothing
        dbAccess = Nothing


        If Not ex Is Nothing Then
            Throw New ApplicationException(ex.Message + vbCrLf + _
                TypeName(Me) + ":" + ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

End Class
