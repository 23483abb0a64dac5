Imports System.Data.SqlClient

''' <summary>
''' Data-access class for purchase inquiries. Each public method gets its own connection from
''' DataBaseAccessSystem, runs one or more SQL statements and closes the connection. If anything
''' failed, it then rethrows the caught exception wrapped in an ApplicationException that adds the
''' class name and the failing method's name. Read methods return DataSets with named tables. The
''' three write methods run all their statements inside one ReadCommitted transaction and return a
''' status string.
''' </summary>
Public Class dsPurchaseInquiry
    ''' <summary>
    ''' Returns one DataSet with two tables: "Vendor" holds the company's suppliers and "Product"
    ''' holds products with their unit code and unit name, both ordered by name. IDs are cast to
    ''' varchar(50), so they arrive as strings rather than as their database type.
    ''' </summary>
    Public Function FillCombo(ByVal strCompanyID As String, ByVal strProducttypeID As String) As DataSet
        Dim DtSet As DataSet = New DataSet
        Dim DaAccount As SqlDataAdapter = New SqlDataAdapter
        Dim DbAccesCommand As New SqlCommand
        Dim DbSystem As DataBaseAccessSystem
        Dim DbConnection As SqlConnection
        Dim StrQuery As String
        ' Holds the exception caught in the Try block, so cleanup and closing can run first and
        ' the error can be rethrown afterwards; every method in the class uses this pattern.
        Dim mobjException As Exception = Nothing
        DbSystem = New DataBaseAccessSystem()
        ' dbConnection is called outside the Try block, so a failure to get a connection
        ' propagates unwrapped. The cleanup below reads DbConnection.State, so it assumes a
        ' non-Nothing connection came back.
        DbConnection = DbSystem.dbConnection()
        Try
            StrQuery = " Select cast(SupplierID as varchar(50)) as supplierID,SupplierCode,SupplierName from comsuppMstr "
            StrQuery = StrQuery + " WHERE CompanyID=@CompanyID"
            StrQuery = StrQuery + " order by suppliername"
            ' If(x, "") turns a Nothing company ID into an empty string, so the parameter always
            ' has a value; with a Nothing value SQL Server would report the parameter as not
            ' supplied.
            DbAccesCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            With DbAccesCommand
                .CommandText = StrQuery
                .CommandType = CommandType.Text
                .Connection = DbConnection
            End With
            ' The fill runs only when the command has a connection; otherwise the table is absent
            ' from the returned DataSet.
            If Not IsNothing(DbAccesCommand.Connection) Then
                DaAccount.SelectCommand = DbAccesCommand
                DaAccount.Fill(DtSet, "Vendor")
            End If

            StrQuery = " SELECT cast(Product.ProductID as varchar(50)) as ProductID, Product.Code  as ProductCode, Product.Name as ProductName, Product.StartDate, Product.EndDate, cast(Product.ProductClassID as varchar(50)) as ProductClassID,"
            StrQuery = StrQuery + " cast(Product.ProductTypeID as varchar(50)) as ProductTypeID, cast(Product.UnitID as varchar(50)) as UnitID, Product.Fraction, Product.Price, Product.ShelfLifeInMonths,"
            StrQuery = StrQuery + " Product.IsContractorProduct, Code.Code AS unitCode, Code.Name AS UnitName"
            ' The INNER JOIN on Code leaves out any product whose UnitID has no matching Code row.
            StrQuery = StrQuery + " FROM Product INNER JOIN"
            StrQuery = StrQuery + " Code ON Product.UnitID = Code.CodeID "
            ' A blank or empty product type lists every product; Trim(Nothing) returns "" in VB,
            ' so Nothing behaves the same way.
            If Trim(strProducttypeID) <> "" Then
                StrQuery = StrQuery + " WHERE Product.ProductTypeID=@ProductTypeID"
                DbAccesCommand.Parameters.AddWithValue("@ProductTypeID", strProducttypeID)
            End If
            StrQuery = StrQuery + " Order By Product.Name"
            ' The same command object is reused with new text; the @CompanyID parameter added for
            ' the vendor query is still attached, but the product query does not reference it.
            With DbAccesCommand
                .CommandText = StrQuery
                .CommandType = CommandType.Text
                .Connection = DbConnection
            End With
            If Not IsNothing(DbAccesCommand.Connection) Then
                DaAccount.SelectCommand = DbAccesCommand
                DaAccount.Fill(DtSet, "Product")
            End If
        Catch Exp As Exception
            mobjException = Exp
        End Try
        ' The result is assigned before the error check, but when an exception was caught the
        ' method throws below and the caller never receives this partly filled DataSet.
        FillCombo = DtSet
        DtSet = Nothing
        DaAccount = Nothing
        DbAccesCommand = Nothing

        ' The connection is closed on both the success and the failure path, because the Catch
        ' block only records the exception.
        If DbConnection.State = ConnectionState.Open Then DbConnection.Close()
        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            ' The new message is the original message, a line break, "dsPurchaseInquiry:" and the
            ' TargetSite name. That is the method that actually threw, which for database errors
            ' is inside the data provider. Only the message is carried over, not the original
            ' exception type or stack.
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If
        mobjException = Nothing
    End Function
    ''' <summary>
    ''' Returns a DataSet with the latest DocumentDate in Counters for the company and location,
    ''' across all document types. MAX without GROUP BY always yields exactly one row, and its value
    ''' is DBNull when no counter row matches. Compare GetDocDate, which restricts to 'INQ' and
    ''' returns every matching row.
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim DtSet As DataSet = New DataSet
        Dim DaAccount As SqlDataAdapter = New SqlDataAdapter
        Dim DbAccesCommand As New SqlCommand
        Dim DbSystem As DataBaseAccessSystem
        Dim DbConnection As SqlConnection
        Dim StrQuery As String
        Dim mobjException As Exception = Nothing
        DbSystem = New DataBaseAccessSystem()
        DbConnection = DbSystem.dbConnection()
        Try
            StrQuery = " Select max(DocumentDate) as DocumentDate from Counters where"
            StrQuery = StrQuery + " Counters.CompanyID = @CompanyID"
            StrQuery = StrQuery + " And Counters.LocationID = @LocationID"
            DbAccesCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            DbAccesCommand.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            With DbAccesCommand
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                .Connection = DbConnection
            End With
            If Not IsNothing(DbAccesCommand.Connection) Then
                DaAccount.SelectCommand = DbAccesCommand
                ' No table name is passed, so the adapter names the table "Table".
                DaAccount.Fill(DtSet)

            End If
        Catch Exp As Exception
            mobjException = Exp
        End Try
        GetDocDat = DtSet
        DtSet = Nothing
        DaAccount = Nothing
        DbAccesCommand = Nothing

        If DbConnection.State = ConnectionState.Open Then DbConnection.Close()
        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If
        mobjException = Nothing
    End Function
    ''' <summary>
    ''' Returns table "Standard" with every product/standard pairing: each ProductStandard row
    ''' joined to its Product and to the Code row that names the standard, ordered by standard name.
    ''' The query has no WHERE filter beyond the joins. Each row carries its ProductID as a string.
    ''' </summary>
    Public Function GetStandard(ByVal strProductID As String) As DataSet
        Dim DaStandard As SqlDataAdapter = New SqlDataAdapter
        Dim DbStandardCommand As New SqlCommand
        Dim DtSetStandard As New DataSet
        Dim DbSystem As DataBaseAccessSystem
        Dim DbConnection As SqlConnection
        Dim mstrSqlQry As String
        Dim mobjException As Exception = Nothing

        DbSystem = New DataBaseAccessSystem()
        DbConnection = DbSystem.dbConnection()
        Try
            ' The comma joins with their conditions in WHERE act as inner joins, so a
            ' ProductStandard row without a matching Product or Code row is dropped.
            mstrSqlQry = " select code.name  as StandardName, cast(code.codeid as varchar(50))  as ProductStandardID,cast(ProductStandard.ProductID as varchar(50)) as ProductID from code, ProductStandard, product where "
            mstrSqlQry = mstrSqlQry + " ProductStandard.ProductID = Product.ProductID and"
            mstrSqlQry = mstrSqlQry + " productstandard.StandardID = Code.CodeID Order by code.Name"
            With DbStandardCommand
                .CommandText = mstrSqlQry
                .CommandType = CommandType.Text
                .Connection = DbConnection
            End With
            If Not IsNothing(DbStandardCommand.Connection) Then
                DaStandard.SelectCommand = DbStandardCommand
                DaStandard.Fill(DtSetStandard, "Standard")
            End If
        Catch Exp As Exception
            mobjException = Exp
        End Try
        GetStandard = DtSetStandard
        DtSetStandard = Nothing
        DaStandard = Nothing
        DbStandardCommand = Nothing
        If DbConnection.State = ConnectionState.Open Then
            DbConnection.Close()
        End If

        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If

        mobjException = Nothing
    End Function
    ''' <summary>
    ''' Returns two tables: "Inquiry" has one row per purchase inquiry header with document and
    ''' vendor fields, and "InquiryDetails" has one row per product line. The location condition is
    ''' left out of both queries when the "ViewAllLocation" value read through dsMiscelleanous
    ''' equals "Y".
    ''' </summary>
    Public Function OpenInquiry(ByVal strCompanyID As String, ByVal strLocationID As String, ByVal strProducttypeID As String, ByVal strFilter As String) As DataSet
        Dim DtSet As DataSet = New DataSet
        Dim DaAccount As SqlDataAdapter = New SqlDataAdapter
        Dim DbAccesCommand As New SqlCommand
        Dim DbSystem As DataBaseAccessSystem
        Dim DbConnection As SqlConnection
        Dim StrQuery As String
        Dim mobjException As Exception = Nothing
        Dim dsMisc As New dsMiscelleanous
        DbSystem = New DataBaseAccessSystem()
        DbConnection = DbSystem.dbConnection()
        Try
            ' The header query joins through the product lines so that it can filter by product
            ' type, and the GROUP BY collapses the repeated header rows back to one per inquiry.
            ' Because every join is INNER, an inquiry with no PurchaseInquiryProduct rows never
            ' appears.
            StrQuery = " SELECT  cast(PurchaseInquiry.PurchaseInquiryID as varchar(50)) AS InquiryID, cast(PurchaseInquiry.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, cast(Document.LOBID as varchar(50)) as LOBID,"
            StrQuery = StrQuery + " cast(Document.YearID as varchar(50)) as YearID, Document.DocumentType, cast(Document.BookID as varchar(50)) as BookID, Document.DocumentDate AS InquiryDate, cast(Document.UserDocumentNumber as integer)as UserDocumentNumber, "
            StrQuery = StrQuery + " Document.DocumentNumber AS InquiryNumber, Document.DueDate, Document.ReconcilationDate, cast(Document.CurrencyID as varchar(50)) as CurrencyID,"
            StrQuery = StrQuery + " Document.ExchangeRate, Document.Remarks AS InquiryReamrks, cast(PurchaseInquiry.VendorID as varchar(50)) as VendorID, Vendor.SupplierCode AS VendorCode, Vendor.SupplierName AS VendorName,"
            StrQuery = StrQuery + " PurchaseInquiry.ReferenceNo, PurchaseInquiry.Status "
            StrQuery = StrQuery + " FROM  PurchaseInquiry INNER JOIN"
            StrQuery = StrQuery + " Document ON PurchaseInquiry.DocumentID = Document.DocumentID INNER JOIN"
            StrQuery = StrQuery + " comSuppMstr Vendor ON PurchaseInquiry.VendorID = Vendor.SupplierID INNER JOIN"
            StrQuery = StrQuery + " PurchaseInquiryProduct ON PurchaseInquiry.PurchaseInquiryID = PurchaseInquiryProduct.PurchaseInquiryID INNER JOIN"
            StrQuery = StrQuery + " Product ON PurchaseInquiryProduct.ProductID = Product.ProductID"
            StrQuery = StrQuery + " WHERE (Document.CompanyID = @CompanyID) "
            DbAccesCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            ' Any value other than exactly "Y", including an empty string, restricts the results
            ' to the caller's location.
            If dsMisc.getParameterValue("ViewAllLocation") <> "Y" Then
                StrQuery = StrQuery + " And Document.LocationID = @LocationID"
                DbAccesCommand.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End If
            ' With a product type, an inquiry is kept if at least one of its lines matches, and
            ' the GROUP BY still shows it once.
            If Trim(strProducttypeID) <> "" Then
                StrQuery = StrQuery + " And Product.ProductTypeID = @ProductTypeID"
                DbAccesCommand.Parameters.AddWithValue("@ProductTypeID", strProducttypeID)
            End If
            ' strFilter is appended verbatim after AND, so it must be a complete SQL boolean
            ' expression over the joined tables and aliases, such as Vendor.SupplierName or
            ' Document.DocumentDate. It sits before GROUP BY, so it filters rows, not groups.
            If Trim(strFilter) <> "" Then StrQuery = StrQuery + " AND " + strFilter
            StrQuery = StrQuery + " GROUP BY PurchaseInquiry.PurchaseInquiryID, PurchaseInquiry.DocumentID, Document.CompanyID, Document.LocationID, Document.LOBID,"
            StrQuery = StrQuery + " Document.YearID, Document.DocumentType, Document.BookID, Document.DocumentDate, Document.UserDocumentNumber, "
            StrQuery = StrQuery + " Document.DocumentNumber, Document.DueDate, Document.ReconcilationDate, Document.CurrencyID,"
            StrQuery = StrQuery + " Document.ExchangeRate, Document.Remarks, PurchaseInquiry.VendorID, Vendor.SupplierCode, Vendor.SupplierName,"
            StrQuery = StrQuery + " PurchaseInquiry.ReferenceNo, PurchaseInquiry.Status "
            ' UserDocumentNumber is cast to integer for sorting, so within one date 10 comes
            ' before 9 in descending order, whereas a text sort would put "9" first. A non-numeric
            ' value makes the cast fail, and that surfaces as the wrapped exception.
            StrQuery = StrQuery + " Order By Document.DocumentDate desc,cast(UserDocumentNumber as integer ) desc "
            With DbAccesCommand
                .CommandText = StrQuery
                .CommandType = CommandType.Text
                .Connection = DbConnection
            End With
            If Not IsNothing(DbAccesCommand.Connection) Then
                DaAccount.SelectCommand = DbAccesCommand
                ' The header table is named "Inquiry"; callers read it and "InquiryDetails" below
                ' by these names.
                DaAccount.Fill(DtSet, "Inquiry")
            End If


            ' The detail query applies only the company and location filters, not the product type
            ' or strFilter, so InquiryDetails can hold lines of inquiries missing from the Inquiry
            ' table. The standard's Code row is LEFT JOINed, so a line without a StandardID keeps
            ' a DBNull StandardName, while the unit Code join is inner.
            StrQuery = " SELECT  cast(PurchaseInquiry.PurchaseInquiryID as varchar(50)) AS InquiryID, cast(PurchaseInquiry.DocumentID as varchar(50)) AS DocumentID,  cast(PurchaseInquiry.VendorID as varchar(50)) AS VendorID, Vendor.SUPPLIERName AS VendorName,  PurchaseInquiry.ReferenceNo AS ReferenceNo, cast(PurchaseInquiryProduct.PurchaseInquiryProductID as varchar(50)) AS PurchaseInquiryProductID, cast(PurchaseInquiryProduct.ProductID as varchar(50)) AS ProductID, Product.Code AS ProductCode, Product.Name AS ProductName, cast(Product.UnitID as varchar(50)) as UnitID, Code_1.Name as UnitName, cast(PurchaseInquiryProduct.StandardID as varchar(50)) AS StandardID, Code_2.Name AS StandardName, PurchaseInquiryProduct.DeliveryDate AS DeliveryDate, PurchaseInquiryProduct.MinOrderQuantity AS MinOrderQuantity, PurchaseInquiryProduct.Status as Status,  cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, cast(Document.LOBID as varchar(50)) as LOBID, cast(Document.YearID as varchar(50)) as YearID , Document.DocumentType, Document.BookID, Document.DocumentDate AS InquiryDate, Document.DocumentNumber AS InquiryNumber,  Document.DueDate, Document.ReconcilationDate, cast(Document.CurrencyID as varchar(50)) as CurrencyID, Document.ExchangeRate, Document.Remarks AS InquiryRemarks FROM    PurchaseInquiry INNER JOIN Document ON PurchaseInquiry.DocumentID = Document.DocumentID INNER JOIN PurchaseInquiryProduct ON PurchaseInquiry.PurchaseInquiryID = PurchaseInquiryProduct.PurchaseInquiryID INNER JOIN Product ON PurchaseInquiryProduct.ProductID = Product.ProductID INNER JOIN comSuppMstr Vendor ON PurchaseInquiry.VendorID = Vendor.SupplierID INNER JOIN Code Code_1 ON Product.UnitID = Code_1.CodeID LEFT OUTER JOIN Code Code_2 ON PurchaseInquiryProduct.StandardID = Code_2.CodeID WHERE (Document.CompanyID = @CompanyID) "
            ' Parameters are cleared so that only @CompanyID and, when needed, @LocationID are
            ' attached; the header's @ProductTypeID is dropped.
            DbAccesCommand.Parameters.Clear()
            DbAccesCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            If dsMisc.getParameterValue("ViewAllLocation") <> "Y" Then
                StrQuery = StrQuery + " And Document.LocationID=@LocationID"
                DbAccesCommand.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End If
            With DbAccesCommand
                .CommandText = StrQuery
                .CommandType = CommandType.Text
                .Connection = DbConnection
            End With
            If Not IsNothing(DbAccesCommand.Connection) Then
                DaAccount.SelectCommand = DbAccesCommand
                DaAccount.Fill(DtSet, "InquiryDetails")
            End If
        Catch Exp As Exception
            mobjException = Exp
        End Try
        OpenInquiry = DtSet
        DtSet = Nothing
        DaAccount = Nothing
        DbAccesCommand = Nothing
        dsMisc = Nothing
        If DbConnection.State = ConnectionState.Open Then DbConnection.Close()
        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If
        mobjException = Nothing
    End Function
    ''' <summary>
    ''' Returns the IsStandardRequired flag from the product's ProductMaterial row. Only the first
    ''' row is read, and no row gives False. A DBNull flag makes CBool throw, and the caller gets
    ''' that back as the wrapped ApplicationException.
    ''' </summary>
    Public Function isStandardRequired(ByVal mstrProductID As String) As Boolean
        Dim DaAccount As SqlDataAdapter = New SqlDataAdapter
        Dim DbAccesCommand As New SqlCommand
        Dim DtSet As New DataSet
        Dim DbSystem As DataBaseAccessSystem
        Dim DbConnection As SqlConnection
        Dim StrQuery As String
        Dim mobjException As Exception = Nothing

        DbSystem = New DataBaseAccessSystem()
        DbConnection = DbSystem.dbConnection()
        ' The result defaults to False before the query, so a query that finds no row returns
        ' False.
        isStandardRequired = False

        Try
            StrQuery = "SELECT IsStandardRequired FROM ProductMaterial"
            StrQuery = StrQuery & " WHERE ProductID =@ProductID"
            DbAccesCommand.Parameters.AddWithValue("@ProductID", If(mstrProductID, ""))
            With DbAccesCommand
                .CommandText = StrQuery
                .CommandType = CommandType.Text
                .Connection = DbConnection
            End With
            If Not IsNothing(DbAccesCommand.Connection) Then
                DaAccount.SelectCommand = DbAccesCommand
                DaAccount.Fill(DtSet)
            End If
            If Not IsNothing(DtSet) Then
                ' The default view has no filter here, so its Count equals the number of rows
                ' returned.
                If DtSet.Tables(0).DefaultView.Count > 0 Then
                    isStandardRequired = CBool(DtSet.Tables(0).DefaultView.Item(0).Item(0))
                End If
            End If

        Catch Exp As Exception
            mobjException = Exp
        End Try
        DtSet = Nothing
        DaAccount = Nothing
        DbAccesCommand = Nothing
        If DbConnection.State = Data.ConnectionState.Open Then DbConnection.Close()
        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If
        mobjException = Nothing
    End Function
    ''' <summary>
    ''' Returns the DocumentDate of every 'INQ' Counters row for the company and location in an
    ''' unnamed table. Unlike GetDocDat there is no MAX, so zero or several rows can come back.
    ''' </summary>
    Public Function GetDocDate(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim DtSet As DataSet = New DataSet
        Dim DaAccount As SqlDataAdapter = New SqlDataAdapter
        Dim DbAccesCommand As New SqlCommand
        Dim DbSystem As DataBaseAccessSystem
        Dim DbConnection As SqlConnection
        Dim StrQuery As String
        Dim mobjException As Exception = Nothing
        DbSystem = New DataBaseAccessSystem()
        DbConnection = DbSystem.dbConnection()
        Try
            StrQuery = " Select DocumentDate from Counters where DocumentType = 'INQ'"
            StrQuery = StrQuery + " And Counters.CompanyID = @CompanyID"
            StrQuery = StrQuery + " And Counters.LocationID = @LocationID"
            DbAccesCommand.Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
            DbAccesCommand.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            With DbAccesCommand
                .CommandType = CommandType.Text
                .CommandText = StrQuery
                .Connection = DbConnection
            End With
            If Not IsNothing(DbAccesCommand.Connection) Then
                DaAccount.SelectCommand = DbAccesCommand
                DaAccount.Fill(DtSet)
                ' The result is assigned only inside the connection check, so if the command has
                ' no connection the function returns Nothing instead of a DataSet.
                GetDocDate = DtSet
            End If
        Catch Exp As Exception
            mobjException = Exp
        End Try
        DtSet = Nothing
        DaAccount = Nothing
        DbAccesCommand = Nothing
        If DbConnection.State = ConnectionState.Open Then DbConnection.Close()
        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If
        mobjException = Nothing
    End Function
    ''' <summary>
    ''' Returns the IBISRights rows for one form, location, user and company in a table named
    ''' "ExsistInfo".
    ''' </summary>
    Public Function SetRightsLabels(ByVal StrFormName As String, ByVal StrLocId As String, ByVal StrLobId As String, ByVal StrCompId As String, ByVal StrUserId As String) As DataSet
        Dim DbSystem As New DataBaseAccessSystem
        Dim DsSystemCtrl As DataSet = Nothing
        Dim DbSysCommand As New SqlCommand
        Dim DaSystemCtrl As New SqlDataAdapter
        Dim DtSysctrl As New DataSet
        Dim DbConnection As SqlConnection
        Dim mobjException As Exception = Nothing
        Dim StrSql As String
        DbConnection = DbSystem.dbConnection()
        Try

            ' UPPER is applied only to the column side, so StrFormName must already be upper case
            ' to match.
            StrSql = "SELECT * FROM IBISRights WHERE UPPER(FormName) = @FormName" & " AND LOC_ID = @LocId and " & "USER_ID = @UserId" & " AND COM_ID = @CompId "
            DbSysCommand.Parameters.AddWithValue("@FormName", If(StrFormName, ""))
            DbSysCommand.Parameters.AddWithValue("@LocId", If(StrLocId, ""))
            DbSysCommand.Parameters.AddWithValue("@UserId", If(StrUserId, ""))
            DbSysCommand.Parameters.AddWithValue("@CompId", If(StrCompId, ""))
            With DbSysCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = DbConnection

            End With
            If Not IsNothing(DbSysCommand.Connection) Then
                DaSystemCtrl.SelectCommand = DbSysCommand
                DaSystemCtrl.Fill(DtSysctrl, "ExsistInfo")
            End If
            ' On success DsSystemCtrl takes the filled DataSet. On failure it stays Nothing, but
            ' the method then throws, so a failed call never returns Nothing.
            DsSystemCtrl = DtSysctrl
            DtSysctrl = Nothing
            DaSystemCtrl = Nothing
            DbSysCommand = Nothing

        Catch Exp As Exception
            DtSysctrl = Nothing
            DaSystemCtrl = Nothing
            DbSysCommand = Nothing
            mobjException = Exp

        End Try

        If DbConnection.State = Data.ConnectionState.Open Then DbConnection.Close()
        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If
        mobjException = Nothing
        Return DsSystemCtrl

    End Function

    ''' <summary>
    ''' Writes one new inquiry in a single transaction. Each row of DsInsert.Tables(0) produces a
    ''' Document row and a PurchaseInquiry row. Each line of Tables(1) with a non-blank ProductID
    ''' produces a PurchaseInquiryProduct row, and all of them link to the same new inquiry ID. On
    ''' success it commits and returns a message with the document number; on failure it rolls back
    ''' and rethrows.
    ''' </summary>
    Public Function InsertInquiry(ByVal DsInsert As DataSet, _
                                  ByVal gstrLocCode As String, _
                                  ByVal gStrLocationID As String, _
                                  ByVal gstrCompCode As String, _
                                  ByVal gstrFinanialYearid As String, _
                                  ByVal gstrUserName As String, _
                                  ByVal dtdate As Date, _
                                  ByVal gstrIsHOF As String, _
                                  ByVal dtIndentDate As Date, _
                                  ByVal AutoDocumentNumber As String, _
                                  ByVal strIndentNo As String, _
                                  ByVal gstrFinanialYear As String _
                                  ) As String
        Dim DsInqInsert As New DataSet
        Dim DbSystem As New DataBaseAccessSystem
        Dim dsMisc As New dsMiscelleanous
        Dim DaAccount As New SqlDataAdapter
        Dim DbConnection As SqlConnection
        Dim DbAccesCommand As New SqlCommand
        Dim DbDataTrans As SqlTransaction
        Dim StrMasterGuid As String
        Dim StridGuid As String
        Dim intWaterMarkCount As Double
        Dim mobjException As Exception = Nothing
        Dim StrQuery As String
        DbConnection = DbSystem.dbConnection()
        ' BeginTransaction needs an open connection, so dbConnection must hand back one that is
        ' already open. The transaction start and the two GetNewID calls come before the Try
        ' block, so a failure here is not handled below and propagates unwrapped.
        DbDataTrans = DbConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        ' StrMasterGuid becomes the new DocumentID and strIndmasterid the new PurchaseInquiryID;
        ' every header row and detail line written by this call reuses these two values.
        StrMasterGuid = dsMisc.GetNewID(DbConnection, DbDataTrans)
        Dim strIndmasterid = dsMisc.GetNewID(DbConnection, DbDataTrans)
        mobjException = Nothing
        Try
            ' Get_Doc_ID receives the same connection and transaction, the document type "INQ",
            ' the year ID and the inquiry date, and its result is used as the document number.
            intWaterMarkCount = CDbl(dsMisc.Get_Doc_ID(DbConnection, DbDataTrans, gstrCompCode, gStrLocationID, "INQ", gstrFinanialYearid, dtIndentDate, "", "", ""))
            ' CInt rounds to the nearest integer with ties to even (7.5 becomes 8, 6.5 becomes 6),
            ' and the result is stored back in the Double, so CStr later prints it as a whole
            ' number.
            intWaterMarkCount = CInt(intWaterMarkCount)
            StrQuery = ""
            ' Every header row reuses the same two keys, so Tables(0) is expected to hold a single
            ' row.
            For Each drow As DataRow In DsInsert.Tables(0).Rows
                StrQuery = " INSERT INTO Document([DocumentID], [CompanyID], [LocationID], [LOBID],  [YearID], [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber], [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],[PreparedBy], [ApprovedBy], [IssuedBy]) VALUES("
                StrQuery = StrQuery & "  '" & StrMasterGuid & "'"
                StrQuery = StrQuery & ",  '" & drow("CompanyID") & "'"
                StrQuery = StrQuery & ",  '" & drow("LocationID") & "'"
                StrQuery = StrQuery & ",  '" & drow("LOBID") & "'"
                StrQuery = StrQuery & ",  '" & drow("YearID") & "'"
                StrQuery = StrQuery & ",  'INQ', Null"
                ' The date is written as a quoted, month-first string with a four-digit year.
                StrQuery = StrQuery & ", '" & CDate(drow("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                ' DocumentNumber always gets the generated number. UserDocumentNumber on the next
                ' line also gets it when AutoDocumentNumber converts to True, and otherwise takes
                ' the user-entered value from the row.
                StrQuery = StrQuery & ", " & CStr(intWaterMarkCount) & ""
                ' CBool must accept AutoDocumentNumber, for example "True" or "False"; a value
                ' such as "Y" raises InvalidCastException and rolls back the whole insert. The
                ' user-entered number is spliced in unquoted, so it must be numeric text.
                StrQuery = StrQuery & ",  " & IIf(CBool(AutoDocumentNumber), intWaterMarkCount, drow("UserDocumentNumber"))
                StrQuery = StrQuery & ",  Null, Null "
                StrQuery = StrQuery & ", '" & drow("CurrencyID") & "'"
                StrQuery = StrQuery & ", " & drow("ExchangeRate")
                ' Remarks is trimmed, single quotes are doubled (it's becomes it''s) and a blank
                ' result becomes NULL. IIf evaluates both arguments, so a DBNull Remarks fails
                ' inside CStr before the blank check is reached.
                StrQuery = StrQuery & ", " & IIf(Trim(CStr(drow("Remarks"))) <> "", "'" & Trim(Replace(CStr(drow("Remarks")), "'", "''")) & "'", "Null")
                ' The same user name fills PreparedBy, ApprovedBy and IssuedBy.
                StrQuery = StrQuery & ",  '" & gstrUserName & "'"
                StrQuery = StrQuery & ",  '" & gstrUserName & "'"
                StrQuery = StrQuery & ",  '" & gstrUserName & "'"
                StrQuery = StrQuery & ")"
                With DbAccesCommand
                    .Connection = DbConnection
                    .CommandType = CommandType.Text
                    .CommandText = StrQuery
                    .Transaction = DbDataTrans
                    .ExecuteNonQuery()
                End With
                StrQuery = " INSERT INTO [PurchaseInquiry]([PurchaseInquiryID], [DocumentID], [VendorID], [ReferenceNo], [SpecialInstructions], [Status])  VALUES("
                StrQuery = StrQuery & "  '" & strIndmasterid & "'"
                StrQuery = StrQuery & ",  '" & StrMasterGuid & "'"
                StrQuery = StrQuery & ", '" & drow("VendorID") & "'"
                ' ReferenceNo becomes NULL when it is DBNull or empty, and otherwise a quoted
                ' string with single quotes doubled. A new inquiry header always gets the status
                ' 'New'.
                If Not IsDBNull(drow("ReferenceNo")) Then
                    StrQuery = StrQuery & ", " & IIf(CBool(Not (drow("ReferenceNo") = "")), "'" & Replace(CStr(drow("ReferenceNo")), "'", "''") & "'", "Null")
                Else
                    StrQuery = StrQuery & ", NULL"
                End If
                StrQuery = StrQuery & ",  Null, 'New'"
                StrQuery = StrQuery & " )"
                With DbAccesCommand
                    .Connection = DbConnection
                    .CommandType = CommandType.Text
                    .CommandText = StrQuery
                    .Transaction = DbDataTrans
                    .ExecuteNonQuery()
                End With
            Next

            'Update the Inquiry Details Grid to the table PurchaseInquiryProduct

            If DsInsert.Tables(1).Rows.Count <> 0 Then
                ' Lines with a blank ProductID are skipped.
                For Each drow As DataRow In DsInsert.Tables(1).Rows
                    If Not Trim(drow("Productid")) = "" Then
                        ' Each line gets its own new key from GetNewID, and every line points at
                        ' strIndmasterid, the inquiry inserted above.
                        StridGuid = dsMisc.GetNewID(DbConnection, DbDataTrans)
                        StrQuery = " INSERT INTO [PurchaseInquiryProduct]([PurchaseInquiryProductID],  [PurchaseInquiryID], [ProductID], [StandardID], [MinOrderQuantity], [DeliveryDate], [DeliveryTo], [Status])  VALUES("
                        StrQuery = StrQuery & "  '" & StridGuid & "'"
                        StrQuery = StrQuery & ",  '" & strIndmasterid & "'"
                        ' ProductID, StandardID and MinOrderQuantity are spliced in without
                        ' quotes, so the row must already carry them as SQL-ready literals, such
                        ' as a quoted key, NULL or a plain number. DeliveryDate and DeliveryTo are
                        ' left NULL, and the line status is 'New'.
                        StrQuery = StrQuery & ", " & drow("ProductID")
                        StrQuery = StrQuery & ",  " & drow("StandardID")
                        StrQuery = StrQuery & ",  " & drow("MinOrderQuantity")
                        StrQuery = StrQuery & "  , Null,Null,'New'"
                        StrQuery = StrQuery & " )"
                        With DbAccesCommand
                            .Connection = DbConnection
                            .CommandType = CommandType.Text
                            .CommandText = StrQuery
                            .Transaction = DbDataTrans
                            .ExecuteNonQuery()
                        End With
                    End If
                Next
            End If
            ' Commit runs only after every header and line insert has succeeded; any earlier
            ' failure jumps to the handler, which rolls back all of them together.
            DbDataTrans.Commit()
            ' The message shows the generated number even when the user-entered UserDocumentNumber
            ' was the one stored.
            InsertInquiry = " Document No. " & CStr(intWaterMarkCount) & " Inserted Successfully"
            DsInqInsert = Nothing
            DaAccount = Nothing
            DbAccesCommand = Nothing
            dsMisc = Nothing
            DbDataTrans = Nothing
        Catch ex As System.Exception
            ' The "ERROR" text is assigned, but mobjException is also set and the method throws
            ' below, so callers get the ApplicationException rather than this string.
            InsertInquiry = "ERROR : " & ex.Message
            DbDataTrans.Rollback()
            DsInqInsert = Nothing
            DaAccount = Nothing
            DbAccesCommand = Nothing
            dsMisc = Nothing
            DbDataTrans = Nothing
            mobjException = ex
        End Try
        If DbConnection.State = ConnectionState.Open Then
            DbConnection.Close()
        End If
        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If
        mobjException = Nothing
    End Function
    ''' <summary>
    ''' Applies edits to an existing inquiry in one transaction. It rewrites the Document and
    ''' PurchaseInquiry rows for each header row in Tables(0) and updates or inserts each line in
    ''' Tables(1). It then runs the SQL statements packed into Deleterow. On success it commits and
    ''' returns a message with the last header's user document number; on failure it rolls back and
    ''' rethrows.
    ''' </summary>
    Public Function UpdateInquiry(ByVal dsUpdate As DataSet, _
                                  ByVal gstrLocCode As String, _
                                  ByVal gStrLocationID As String, _
                                  ByVal gstrCompCode As String, _
                                  ByVal gstrFinanialYearid As String, _
                                  ByVal gstrUserName As String, _
                                  ByVal dtdate As Date, _
                                  ByVal gstrIsHOF As String, _
                                  ByVal HOCode As String, _
                                  ByVal gstrFinanialYear As String, _
                                  ByVal Deleterow As String _
                                  ) As String

        Dim DbSystem As New DataBaseAccessSystem
        Dim DbConnection As SqlConnection
        Dim DbAccesCommand As New SqlCommand
        Dim DbDataTrans As SqlTransaction
        Dim StrUpdBatchNo As String = Nothing
        Dim mobjException As Exception = Nothing
        Dim StrQuery As String
        Dim i As Integer
        Dim strval() As String
        Dim dsMisc As New dsMiscelleanous
        DbConnection = DbSystem.dbConnection()
        DbDataTrans = DbConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        mobjException = Nothing
        Try
            If dsUpdate.Tables(0).Rows.Count <> 0 Then
                For Each drow As DataRow In dsUpdate.Tables(0).Rows
                    ' StrUpdBatchNo keeps only the last header row's number for the message; if
                    ' Tables(0) is empty it stays Nothing and the message reads "Document No.
                    ' Updated Successfully".
                    StrUpdBatchNo = CStr(drow("UserDocumentNumber"))
                    ' The WHERE clause matches the row by DocumentID plus company, location, LOB,
                    ' year and type 'INQ'. If any of these differ from the stored values, the
                    ' update changes no rows and the transaction still commits.
                    StrQuery = " UPDATE Document SET DocumentDate = '" & CDate(drow("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                    StrQuery = StrQuery & ", Remarks = " & IIf(Trim(CStr(drow("Remarks"))) <> "", "'" & Trim(Replace(CStr(drow("Remarks")), "'", "''")) & "'", "Null")
                    StrQuery = StrQuery & ", PreparedBy = '" & gstrUserName & "'"
                    StrQuery = StrQuery & ", ApprovedBy = '" & gstrUserName & "'"
                    StrQuery = StrQuery & ", IssuedBy = '" & gstrUserName & "'"
                    ' Here UserDocumentNumber is written as a quoted string, and a blank value
                    ' becomes NULL. Because IIf evaluates both branches, Remarks and
                    ' UserDocumentNumber must not be DBNull.
                    StrQuery = StrQuery & ", UserDocumentNumber = " & IIf(Trim(CStr(drow("UserDocumentNumber"))) <> "", "'" & Trim(Replace(CStr(drow("UserDocumentNumber")), "'", "''")) & "'", "Null")
                    StrQuery = StrQuery & " where CompanyID = '" & drow("CompanyID") & "'"
                    StrQuery = StrQuery & " and LocationID = '" & drow("LocationID") & "'"
                    StrQuery = StrQuery & " and LOBID = '" & drow("LOBID") & "'"
                    StrQuery = StrQuery & " and YearID = '" & drow("YearID") & "'"
                    StrQuery = StrQuery & " and  DocumentType = 'INQ'"
                    StrQuery = StrQuery & " and Document.DocumentID = '" & drow("DocumentID") & "'"
                    With DbAccesCommand
                        .Connection = DbConnection
                        .CommandType = CommandType.Text
                        .CommandText = StrQuery
                        .Transaction = DbDataTrans
                        .ExecuteNonQuery()

                    End With
                    StrQuery = " UPDATE PurchaseInquiry SET VendorID =  '" & drow("VendorID") & "'"
                    ' ReferenceNo goes through ToString, so DBNull becomes an empty string stored
                    ' as '' rather than NULL, unlike the insert path.
                    StrQuery = StrQuery & ", ReferenceNo =   '" & Replace(drow("ReferenceNo").ToString(), "'", "''") & "'"
                    StrQuery = StrQuery & " where PurchaseInquiry.PurchaseInquiryID = '" & drow("PurchaseInquiryID") & "'"
                    With DbAccesCommand
                        .Connection = DbConnection
                        .CommandType = CommandType.Text
                        .CommandText = StrQuery
                        .Transaction = DbDataTrans
                        .ExecuteNonQuery()
                    End With
                Next

            End If

            'Update the Inquiry Details Grid to the table PurchaseInquiryProduct

            If dsUpdate.Tables(1).Rows.Count <> 0 Then
                For Each drow As DataRow In dsUpdate.Tables(1).Rows
                    ' A line whose PurchaseInquiryProduct key differs from the GUID literal in
                    ' this comparison is updated in place. Otherwise, if it has a non-blank
                    ' ProductID, it is inserted as a new line.
                    If CBool(Not (drow("PurchaseInquiryProduct") = "00000000-0000-0000-0000-000000000000")) Then
                        StrQuery = " Update PurchaseInquiryProduct Set"
                        ' The values and the key are spliced in unquoted, so the row must carry
                        ' them as SQL literals, for example the key already wrapped in quotes.
                        StrQuery = StrQuery & " ProductID = " & drow("ProductID")
                        StrQuery = StrQuery & ", StandardID = " & drow("StandardID")
                        StrQuery = StrQuery & ", MinOrderQuantity = " & drow("MinOrderQuantity")
                        StrQuery = StrQuery & " where PurchaseInquiryProduct.PurchaseInquiryProductID = " & drow("PurchaseInquiryProduct")
                        With DbAccesCommand
                            .Connection = DbConnection
                            .CommandType = CommandType.Text
                            .CommandText = StrQuery
                            .Transaction = DbDataTrans
                            .ExecuteNonQuery()

                        End With
                    ElseIf Not Trim(drow("Productid")) = "" Then
                        Dim strproid As String = ""
                        strproid = dsMisc.GetNewID(DbConnection, DbDataTrans)
                        StrQuery = " INSERT INTO [PurchaseInquiryProduct]([PurchaseInquiryProductID],  [PurchaseInquiryID], [ProductID], [StandardID], [MinOrderQuantity], [DeliveryDate], [DeliveryTo], [Status])  VALUES("
                        StrQuery = StrQuery & "  '" & strproid & "'"
                        ' A new line takes PurchaseInquiryID from the row itself, unquoted, so the
                        ' row must hold it as a quoted literal of an existing inquiry. The line
                        ' gets a fresh key and the status 'New', as in InsertInquiry.
                        StrQuery = StrQuery & ",  " & drow("PurchaseInquiryID")
                        StrQuery = StrQuery & ", " & drow("ProductID")
                        StrQuery = StrQuery & ",  " & drow("StandardID")
                        StrQuery = StrQuery & ",  " & drow("MinOrderQuantity")
                        StrQuery = StrQuery & "  , Null,Null,'New'"
                        StrQuery = StrQuery & " )"
                        With DbAccesCommand
                            .Connection = DbConnection
                            .CommandType = CommandType.Text
                            .CommandText = StrQuery
                            .Transaction = DbDataTrans
                            .ExecuteNonQuery()
                        End With
                    End If
                Next
            End If  ' Grid Info end

            ' Deleterow holds SQL statements separated by "^", and each one runs as given in the
            ' same transaction after the updates and inserts. The loop stops one short of the last
            ' split element, so each statement needs a trailing "^". For example, "A^B^" splits
            ' into A, B and an empty string, and only A and B run; without the final caret the
            ' last statement is skipped.
            If Not Trim(Deleterow) = "" Then
                strval = Split(Trim(Deleterow), "^")
                For i = LBound(strval) To UBound(strval) - 1
                    With DbAccesCommand
                        .Connection = DbConnection
                        .CommandType = CommandType.Text
                        .CommandText = Trim(strval(i))
                        .Transaction = DbDataTrans
                        .ExecuteNonQuery()

                    End With
                Next
            End If
            ' Header updates, line changes and the Deleterow statements are committed together, or
            ' all of them are rolled back by the handler.
            DbDataTrans.Commit()
            UpdateInquiry = "Document No. " & StrUpdBatchNo & " Updated Successfully"
            DbAccesCommand = Nothing
            dsMisc = Nothing
            DbDataTrans = Nothing
        Catch ex As System.Exception
            UpdateInquiry = "ERROR : " & ex.Message
            DbDataTrans.Rollback()
            DbAccesCommand = Nothing
            dsMisc = Nothing
            DbDataTrans = Nothing
            mobjException = ex
        End Try

        If DbConnection.State = ConnectionState.Open Then
            DbConnection.Close()
        End If
        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If
        mobjException = Nothing

    End Function

    ''' <summary>
    ''' Closes an inquiry in one transaction. Each line in Tables(1) that has both a ProductID and a
    ''' PurchaseInquiryProduct value is marked 'Closed', then the header named by the first row of
    ''' Tables(0) is marked 'Closed'. Rows are read through DefaultView, so any RowFilter or sort
    ''' set on that view decides which lines are visited.
    ''' </summary>
    Public Function Doc_Status_Update(ByVal dsCloseDoc As DataSet, _
                                  ByVal gstrLocCode As String, _
                                  ByVal gStrLocationID As String, _
                                  ByVal gstrCompCode As String, _
                                  ByVal gstrFinanialYearid As String, _
                                  ByVal gstrUserName As String, _
                                  ByVal dtdate As Date, _
                                  ByVal gstrIsHOF As String, _
                                  ByVal HOCode As String, _
                                  ByVal gstrFinanialYear As String, _
                                  Optional ByVal Deleterow As String = "" _
                                  ) As String

        Dim DbSystem As New DataBaseAccessSystem
        Dim DbConnection As SqlConnection
        Dim DbAccesCommand As New SqlCommand
        Dim DbDataTrans As SqlTransaction
        Dim mobjException As Exception = Nothing

        Dim StrQuery As String
        Dim i As Integer
        Dim dsMisc As New dsMiscelleanous
        DbConnection = DbSystem.dbConnection()
        DbDataTrans = DbConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        mobjException = Nothing
        Try

            ' The loop walks the default view rather than Rows, so rows hidden by the view's
            ' filter are not closed.
            For i = 0 To dsCloseDoc.Tables(1).DefaultView.Count - 1
                ' VB's And evaluates both comparisons, and a line is closed only when both fields
                ' are non-empty.
                If CBool(Not (dsCloseDoc.Tables(1).DefaultView.Item(i).Item("ProductID") = "") And _
                   Not (dsCloseDoc.Tables(1).DefaultView.Item(i).Item("PurchaseInquiryProduct") = "")) Then
                    Dim strproductdetailid As String = ""
                    strproductdetailid = CStr(dsCloseDoc.Tables(1).DefaultView.Item(i).Item("PurchaseInquiryProduct"))
                    StrQuery = " Update PurchaseInquiryProduct set Status = 'Closed' where "
                    ' Mid drops the first and last characters of the stored key before it is
                    ' quoted; for example, the five-character value "{abc}" becomes 'abc'. So the
                    ' key must arrive with one extra character at each end. The ProductID
                    ' condition is spliced in unquoted and must match as well.
                    StrQuery = StrQuery + " PurchaseInquiryProduct.PurchaseInquiryProductID in('" & Mid(strproductdetailid, 2, Len(strproductdetailid) - 2) & "') And "
                    StrQuery = StrQuery & " PurchaseInquiryProduct.ProductID = " & dsCloseDoc.Tables(1).DefaultView.Item(i).Item("ProductID")

                    With DbAccesCommand
                        .CommandText = StrQuery
                        .CommandType = CommandType.Text
                        .Connection = DbConnection
                        .Transaction = DbDataTrans
                        .ExecuteNonQuery()
                    End With
                End If
            Next

            StrQuery = " Update PurchaseInquiry set Status = 'Closed' where "
            ' Only the first view row of Tables(0) is used, and the header is closed even if no
            ' line qualified above. An empty view throws, which rolls back any line updates.
            StrQuery = StrQuery & " PurchaseInquiry.PurchaseInquiryID = '" & dsCloseDoc.Tables(0).DefaultView.Item(0).Item("PurchaseInquiryID") & "'"

            With DbAccesCommand
                .CommandText = StrQuery
                .CommandType = CommandType.Text
                .Connection = DbConnection
                .Transaction = DbDataTrans
                .ExecuteNonQuery()
            End With
            ' Line and header status changes are committed together; a failure in either rolls
            ' both back.
            DbDataTrans.Commit()
            Doc_Status_Update = "Data Closed Successfully"
            DbAccesCommand = Nothing
            dsMisc = Nothing
            DbDataTrans = Nothing
        Catch ex As System.Exception
            Doc_Status_Update = "ERROR : " & ex.Message
            DbDataTrans.Rollback()
            DbAccesCommand = Nothing
            dsMisc = Nothing
            DbDataTrans = Nothing
            mobjException = ex
        End Try
        If DbConnection.State = ConnectionState.Open Then
            DbConnection.Close()
        End If
        DbConnection = Nothing
        DbSystem = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If
        mobjException = Nothing

    End Function
End Class
