Imports System.Data.SqlClient

''' <summary>
''' Data access for purchase quotations on SQL Server. The read methods open a connection through
''' DataBaseAccessSystem, fill a DataSet through a SqlDataAdapter and return it. InsertData,
''' UpdateData and Doc_Status_Update run all of their statements inside one ReadCommitted
''' transaction, so the statements commit or roll back together. Every public method handles errors
''' the same way: the exception is caught into a local declared before the Try, the connection is
''' closed, and the exception is then re-thrown as an ApplicationException built from the original
''' message, a line break, the class name, a colon and a method name.
''' </summary>
Public Class dsPurchaseQuotation

    ''' <summary>
    ''' Builds one DataSet with three tables for the quotation entry screen: "Supplier" holds the
    ''' company's suppliers, "Product" holds active products with their unit, and "Parameter" holds
    ''' the AllowQuotationEditAfterUse setting. One SqlCommand and one adapter are reused for all
    ''' three queries, so the parameters added at the top stay on the command for each query. A text
    ''' command ignores any parameter that its SQL does not mention.
    ''' </summary>
    Public Function FillCombo(ByVal strCompanyID As String, Optional ByVal strProductTypeID As String = "") As DataSet
        Dim dsFillCombo As New System.Data.DataSet
        Dim ObjSqlCommand As New SqlCommand
        Dim ObjOdbcDataAdapter As New SqlDataAdapter
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim ex As Exception = Nothing
        Try
            Dim strSql As String

            ' Both parameters are added even when the product type is blank. The Product query
            ' mentions @ProductTypeID only when the type is non-blank, and an unused parameter is
            ' harmless. AddParameter sends Nothing as an empty string.
            AddParameter(ObjSqlCommand, "@CompanyID", strCompanyID)
            AddParameter(ObjSqlCommand, "@ProductTypeID", strProductTypeID)
            ' IDs are cast to varchar(50) so the DataTable columns come back as strings, which is
            ' the form the rest of this class compares, filters on and passes back as parameters.
            strSql = " Select cast(SupplierID as varchar(50)) as SupplierID,SupplierCode,SupplierName From comSuppMstr "
            strSql = strSql & " WHERE CompanyID=@CompanyID"
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = dbConnection
            End With
            ' The adapter is wired to the command only when the command has a connection. Without
            ' one, the "Supplier" table is simply not created.
            If IsNothing(ObjSqlCommand.Connection) = False Then
                ObjOdbcDataAdapter.SelectCommand = ObjSqlCommand
                ObjOdbcDataAdapter.Fill(dsFillCombo, "Supplier")
            End If
            ' The INNER JOIN to Code drops any product whose UnitID has no Code row. The LEFT JOIN
            ' to ProductMaterial keeps products that have no material row, and for those
            ' IsStandardRequired comes back as DBNull.
            strSql = " SELECT cast(Product.ProductID as varchar(50)) as ProductID, Product.Code As ProductCode, Product.Name As ProductName, "
            strSql = strSql & " cast(Product.UnitID as varchar(50)) as UnitID, Code.Code AS UnitCode, Code.Name AS UnitName, ProductMaterial.IsStandardRequired"
            strSql = strSql & " FROM Product INNER JOIN"
            strSql = strSql & " Code ON Product.UnitID = Code.CodeID"
            strSql = strSql & " LEFT OUTER JOIN ProductMaterial ON Product.ProductID = ProductMaterial.ProductID"
            ' Trim makes a type made only of spaces count as blank. A blank type lists every
            ' active product; otherwise only products of that type are listed. Both branches
            ' filter on IsActive = '1'.
            If Trim(strProductTypeID) <> "" Then
                strSql = strSql & " WHERE Product.ProductTypeID =@ProductTypeID And IsActive = '1' "
            Else
                strSql = strSql & " WHERE IsActive = '1' "
            End If
            strSql = strSql & " Order By Product.Name"
            ' The command text is replaced while the parameters and the connection from the
            ' Supplier query stay in place. The adapter then fills a second, separately named
            ' table in the same DataSet.
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = dbConnection
            End With
            If IsNothing(ObjSqlCommand.Connection) = False Then
                ObjOdbcDataAdapter.SelectCommand = ObjSqlCommand
                ObjOdbcDataAdapter.Fill(dsFillCombo, "Product")
            End If
            ' The return value is assigned before the Parameter query runs, but it refers to the
            ' same DataSet object. The "Parameter" table filled below is therefore part of what
            ' the caller receives. Setting the local to Nothing afterwards only drops the local
            ' reference.
            FillCombo = dsFillCombo

            strSql = ""
            ' Only one named setting is requested. The result has ParamName and ParamValue columns
            ' and has zero rows if the setting is not defined in ComParameter.
            strSql = "Select ParamName,ParamValue From ComParameter Where ParamName in('AllowQuotationEditAfterUse')"
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = dbConnection
            End With
            ObjOdbcDataAdapter.SelectCommand = ObjSqlCommand
            ObjOdbcDataAdapter.Fill(dsFillCombo, "Parameter")

            dsFillCombo = Nothing
            ObjSqlCommand = Nothing
            ObjOdbcDataAdapter = Nothing

        Catch ex
            ' On failure FillCombo is never assigned. The stored exception is re-thrown after
            ' cleanup, so the caller receives an exception rather than a partly filled DataSet.
            dsFillCombo = Nothing
            ObjSqlCommand = Nothing
            ObjOdbcDataAdapter = Nothing
        End Try

        ' SqlDataAdapter.Fill leaves an already open connection open, so the connection is closed
        ' here on both the success path and the failure path.
        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            ' ex.TargetSite is the method that raised the original exception. This is often a
            ' SqlClient method rather than one of this class, so the suffix names where the error
            ' started, not necessarily FillCombo.
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Returns the latest DocumentDate stored in Counters for the company and location across all
    ''' document types. The result is a single row in an unnamed table, which the adapter names
    ''' "Table". MAX over no matching rows still returns one row, with a DBNull value, so callers
    ''' must test the value for DBNull rather than test the table for rows.
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim dsFillCombo As New System.Data.DataSet
        Dim ObjOdbcDataAdapter As New SqlDataAdapter
        Dim ObjSqlCommand As New SqlCommand
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim ex As Exception = Nothing
        Try
            Dim strSql As String
            ' Each value is sent as a parameter, and AddParameter turns a missing ID into an empty
            ' string. An empty string matches no counter row, so the query returns the single
            ' DBNull row described above.
            AddParameter(ObjSqlCommand, "@CompanyID", strCompanyID)
            AddParameter(ObjSqlCommand, "@LocationID", strLocationID)
            strSql = " Select max(DocumentDate) as DocumentDate from Counters where"
            strSql = strSql & " Counters.CompanyID = @CompanyID"
            strSql = strSql & " And Counters.LocationID = @LocationID"


            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = dbConnection
            End With
            If IsNothing(ObjSqlCommand.Connection) = False Then
                ObjOdbcDataAdapter.SelectCommand = ObjSqlCommand
                ObjOdbcDataAdapter.Fill(dsFillCombo)
            End If
        Catch ex

        End Try
        ' The return value is assigned outside the Try and so runs even after an error. When an
        ' exception was caught, the throw below still replaces this return for the caller.
        GetDocDat = dsFillCombo
        dsFillCombo = Nothing
        ObjOdbcDataAdapter = Nothing
        ObjSqlCommand = Nothing

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Reads the rights rows of one user for one form, location and company from IBISRights into a
    ''' table named "ExsistInfo". SELECT * is used, so the returned columns follow the table's
    ''' definition, and no matching row gives an empty table.
    ''' </summary>
    Public Function SetRightsLabels(ByVal StrFormName As String, ByVal StrLocId As String, ByVal StrLobId As String, ByVal StrCompId As String, ByVal StrUserId As String) As DataSet
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim dsRights As DataSet
        Dim ObjSqlCommand As New SqlCommand
        Dim ObjOdbcDataAdapter As New SqlDataAdapter
        Dim dsFillCombo As New System.Data.DataSet
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim ex As Exception = Nothing

        Try
            Dim strSql As String
            AddParameter(ObjSqlCommand, "@FormName", StrFormName)
            AddParameter(ObjSqlCommand, "@LocId", StrLocId)
            AddParameter(ObjSqlCommand, "@UserId", StrUserId)
            AddParameter(ObjSqlCommand, "@CompId", StrCompId)
            ' UPPER is applied to the stored form name, so callers should pass StrFormName in
            ' upper case. A mixed-case argument matches only if the column's collation ignores
            ' case.
            strSql = "SELECT * FROM IBISRights WHERE UPPER(FormName) = @FormName AND LOC_ID = @LocId and USER_ID = @UserId AND COM_ID = @CompId "
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = dbConnection
                If IsNothing(ObjSqlCommand.Connection) = False Then
                    ObjOdbcDataAdapter.SelectCommand = ObjSqlCommand
                    ObjOdbcDataAdapter.Fill(dsFillCombo, "ExsistInfo")
                End If
            End With
            ' dsRights keeps the filled DataSet after the dsFillCombo local is released. It is
            ' what the method returns once the connection is closed.
            dsRights = dsFillCombo
            dsFillCombo = Nothing
            ObjSqlCommand = Nothing
            ObjOdbcDataAdapter = Nothing
        Catch ex
            dsFillCombo = Nothing
            ObjSqlCommand = Nothing
            ObjOdbcDataAdapter = Nothing
        End Try

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
        Return dsRights
    End Function

    ''' <summary>
    ''' Lists a vendor's purchase inquiries that still have at least one product line with status
    ''' New or Quotation. The result is one row per inquiry in a table named "Inquiry", which also
    ''' carries DocumentID, VendorID and PurchaseInquiryID as strings.
    ''' </summary>
    Public Function FillInquiryCombo(ByVal gStrProductTypeID As String, ByVal strVendorID As String, ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim dsFillCombo As New System.Data.DataSet
        Dim ObjOdbcDataAdapter As New SqlDataAdapter
        Dim ObjSqlCommand As New SqlCommand
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim dsMiscelleanous As New dsMiscelleanous
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim ex As Exception = Nothing
        Try
            Dim strSql As String
            ' All four parameters are added up front. @ProductTypeID and @LocationID matter only
            ' when their conditions are appended below.
            AddParameter(ObjSqlCommand, "@VendorID", strVendorID)
            AddParameter(ObjSqlCommand, "@ProductTypeID", gStrProductTypeID)
            AddParameter(ObjSqlCommand, "@CompanyID", strCompanyID)
            AddParameter(ObjSqlCommand, "@LocationID", strLocationID)
            ' DISTINCT collapses the repeated rows that come from joining each inquiry to its
            ' product lines. Casting UserDocumentNumber to integer gives a numeric order (2 before
            ' 10, where text order would put "10" first). It also means a non-numeric user number
            ' makes the query fail, and that error is re-thrown.
            strSql = " SELECT Distinct cast(Document.UserDocumentNumber as integer) As InquiryNo, cast(PurchaseInquiry.DocumentID as varchar(50)) As DocumentID, cast(PurchaseInquiry.VendorID as varchar(50)) As VendorID, "
            strSql = strSql & " Cast(PurchaseInquiry.PurchaseInquiryID as varchar(50)) As PurchaseInquiryID"
            strSql = strSql & " FROM PurchaseInquiry INNER JOIN"
            strSql = strSql & " Document ON PurchaseInquiry.DocumentID = Document.DocumentID"
            strSql = strSql & " INNER JOIN PurchaseInquiryProduct ON PurchaseInquiry.PurchaseInquiryID = PurchaseInquiryProduct.PurchaseInquiryID"
            strSql = strSql & " INNER JOIN Product ON PurchaseInquiryProduct.ProductID = Product.ProductID "
            strSql = strSql & " WHERE PurchaseInquiry.VendorID = @VendorID"
            strSql = strSql & " AND PurchaseInquiryProduct.Status IN('New','Quotation')"
            ' The product type filter works per line, so an inquiry is listed if any of its open
            ' lines has a product of that type.
            If Trim(gStrProductTypeID) <> "" Then strSql = strSql & " AND Product.ProductTypeID= @ProductTypeID"
            strSql = strSql & " And Document.CompanyID=@CompanyID"
            ' When the company parameter ViewAllLocation is exactly "Y", inquiries from every
            ' location of the company are listed. Any other value limits the list to
            ' strLocationID.
            If dsMiscelleanous.getParameterValue("ViewAllLocation") <> "Y" Then strSql = strSql & " And Document.LocationID=@LocationID"
            strSql = strSql & " order by cast(Document.UserDocumentNumber as integer) "
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = dbConnection
            End With
            If IsNothing(ObjSqlCommand.Connection) = False Then
                ObjOdbcDataAdapter.SelectCommand = ObjSqlCommand
                ObjOdbcDataAdapter.Fill(dsFillCombo, "Inquiry")
            End If
        Catch ex
        End Try
        FillInquiryCombo = dsFillCombo
        dsFillCombo = Nothing
        ObjSqlCommand = Nothing
        ObjOdbcDataAdapter = Nothing
        dsMiscelleanous = Nothing
        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Returns a "Product" table in one of two modes. If strInquiryNo is non-empty, it returns the
    ''' products on inquiry strInquiryID together with each line's MinQty. Otherwise it returns the
    ''' product master, filtered by type when a type is given. Both modes supply Code, Name, UnitID,
    ''' UnitCode, UnitName and IsStandardRequired, so one combo binding can serve either mode.
    ''' </summary>
    Public Function FillProductCombo(ByVal strProductTypeID As String, ByVal strInquiryID As String, Optional ByVal strInquiryNo As String = "") As DataSet
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim ObjSqlCommand As New SqlCommand
        Dim ObjOdbcDataAdapter As New SqlDataAdapter
        Dim dsFillCombo As New System.Data.DataSet
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim ex As Exception = Nothing
        Try
            Dim strSql As String
            AddParameter(ObjSqlCommand, "@InquiryID", strInquiryID)
            AddParameter(ObjSqlCommand, "@ProductTypeID", strProductTypeID)
            ' Only whether strInquiryNo is empty matters here; the query itself filters on
            ' strInquiryID, so both arguments must describe the same inquiry. There is no Trim, so
            ' a value made of spaces still selects inquiry mode.
            If strInquiryNo <> "" Then
                strSql = ""
                strSql = " SELECT cast(PurchaseInquiryProduct.ProductID as varchar(50)) AS ProductID, Product.Name AS Name, cast(PurchaseInquiry.PurchaseInquiryID as varchar(50)) as PurchaseInquiryID, Product.Code AS Code,"
                strSql = strSql & " PurchaseInquiryProduct.MinOrderQuantity as MinQty,cast(Product.UnitID as varchar(50)) as UnitID, Code.Code AS UnitCode, Code.Name AS UnitName, ProductMaterial.IsStandardRequired"
                strSql = strSql & " FROM PurchaseInquiry INNER JOIN"
                strSql = strSql & " PurchaseInquiryProduct ON PurchaseInquiry.PurchaseInquiryID = PurchaseInquiryProduct.PurchaseInquiryID INNER JOIN"
                ' Inquiry mode joins Code with a LEFT JOIN, so inquiry products without a unit
                ' code stay in the list with DBNull unit columns. The master branch below uses an
                ' INNER JOIN and drops such products.
                strSql = strSql & " Product ON PurchaseInquiryProduct.ProductID = Product.ProductID LEFT OUTER JOIN"
                strSql = strSql & " Code ON Product.UnitID = Code.CodeID"
                strSql = strSql & " LEFT OUTER JOIN ProductMaterial ON Product.ProductID = ProductMaterial.ProductID"
                strSql = strSql & " WHERE PurchaseInquiry.PurchaseInquiryID = @InquiryID"
                strSql = strSql & " Order By Product.Name"
            Else
                strSql = " SELECT cast(Product.ProductID as varchar(50)) as ProductID, Product.Code As Code, Product.Name As Name, "
                strSql = strSql & " cast(Product.UnitID as varchar(50)) as UnitID, Code.Code AS UnitCode, Code.Name AS UnitName, ProductMaterial.IsStandardRequired"
                strSql = strSql & " FROM Product"
                strSql = strSql & " INNER JOIN Code ON Product.UnitID = Code.CodeID"
                strSql = strSql & " LEFT OUTER JOIN ProductMaterial ON Product.ProductID = ProductMaterial.ProductID"
                ' This branch applies no IsActive condition, so inactive products are listed here,
                ' whereas FillCombo lists only active ones. A blank type lists every product.
                If Trim(strProductTypeID) <> "" Then strSql = strSql & " WHERE Product.ProductTypeID=@ProductTypeID"
                strSql = strSql & " Order By Product.Name"
            End If
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = dbConnection
            End With
            If IsNothing(ObjSqlCommand.Connection) = False Then
                ObjOdbcDataAdapter.SelectCommand = ObjSqlCommand
                ObjOdbcDataAdapter.Fill(dsFillCombo, "Product")
            End If
        Catch ex
        End Try
        FillProductCombo = dsFillCombo
        dsFillCombo = Nothing
        ObjSqlCommand = Nothing
        ObjOdbcDataAdapter = Nothing

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Returns every product-to-standard pairing in a table named "Standard", ordered by standard
    ''' name. The column named ProductStandardID actually carries the standard's Code.CodeID. Each
    ''' row includes ProductID, so a caller that wants one product's standards can filter the table,
    ''' for example through a DataView RowFilter.
    ''' </summary>
    Public Function FillStandardCombo(ByVal strProductID As String) As DataSet
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim ObjSqlCommand As New SqlCommand
        Dim ObjOdbcDataAdapter As New SqlDataAdapter
        Dim dsFillCombo As New System.Data.DataSet
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim ex As Exception = Nothing
        Try
            Dim strSql As String
            ' The comma-separated tables joined in the WHERE clause act as inner joins. A
            ' ProductStandard row whose product or standard code is missing does not appear.
            strSql = " select code.name  as StandardName, cast(code.codeid as varchar(50)) as ProductStandardID,cast(ProductStandard.ProductID as varchar(50)) as ProductID from code, ProductStandard, product where "
            strSql = strSql & " ProductStandard.ProductID = Product.ProductID and"
            strSql = strSql & " productstandard.StandardID = Code.CodeID"
            strSql = strSql & " ORDER BY Code.name"
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = dbConnection
            End With
            If IsNothing(ObjSqlCommand.Connection) = False Then
                ObjOdbcDataAdapter.SelectCommand = ObjSqlCommand
                ObjOdbcDataAdapter.Fill(dsFillCombo, "Standard")
            End If
        Catch ex
        End Try
        FillStandardCombo = dsFillCombo

        dsFillCombo = Nothing
        ObjSqlCommand = Nothing
        ObjOdbcDataAdapter = Nothing

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' There is no As clause, so the function returns Object, which at run time is the filled
    ''' DataSet. It reads quotation headers for one company and one location into a table named
    ''' "Quotation", ordered by DocumentNumber. The location is always applied, unlike
    ''' OpenQuotation, which can ignore it.
    ''' </summary>
    Public Function CheckUniqueRecord(ByVal strCompanyID As String, ByVal strLocationID As String, Optional ByVal strFilter As String = "")
        Dim dsQuotation As New DataSet
        Dim objOleDbDataAdapter As New SqlDataAdapter
        Dim objSqlCommand As New SqlCommand
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim ex As Exception = Nothing
        Try
            Dim strSql As String = ""
            AddParameter(objSqlCommand, "@CompanyID", strCompanyID)
            AddParameter(objSqlCommand, "@LocationID", strLocationID)
            ' The header is built from Quotation, its Document row and the supplier name. Because
            ' the supplier join is INNER, a quotation whose VendorID has no comSuppMstr row is not
            ' returned.
            strSql = " SELECT  Cast(Quotation.QuotationID as varchar(50)) AS QuotationID, cast(Quotation.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, cast(Document.LOBID as varchar(50)) as LOBID, cast(Document.YearID as varchar(50)) as YearID, Document.DocumentType, cast(Document.BookID as varchar(50)) as BookID,"
            strSql = strSql & " Document.UserDocumentNumber, Document.DocumentDate AS QuotationDate, Document.DocumentNumber AS QuotationNumber, Document.DueDate, Document.ReconcilationDate,"
            strSql = strSql & " cast(Document.CurrencyID as varchar(50)) as CurrencyID, Document.ExchangeRate, Document.Remarks AS QuotationReamrks, cast(Quotation.VendorID as varchar(50)) as VendorID,"
            strSql = strSql & " ComSuppMstr.SupplierName AS VendorName, Quotation.ValidUptoDate As ValidUptoDate,"
            strSql = strSql & " Quotation.ReferenceNumber As ReferenceNo, Quotation.ReferenceDate As ReferenceDate, Quotation.PaymentTerms, Quotation.DeliveryInstructions, Quotation.SpecialInstructions"
            strSql = strSql & " FROM  Quotation INNER JOIN"
            strSql = strSql & " Document ON Quotation.DocumentID = Document.DocumentID INNER JOIN comSuppMstr ON Quotation.VendorID = comSuppMstr.SupplierID "
            strSql = strSql & " WHERE (Document.CompanyID = @CompanyID) " & " And Document.LocationID = @LocationID"
            ' strFilter is inserted as raw SQL after AND, so it must be a complete condition over
            ' the joined tables' columns, such as "Document.UserDocumentNumber = '15'". A blank
            ' filter adds nothing.
            If Trim(strFilter) <> "" Then
                strSql = strSql & " AND " & strFilter
            End If
            strSql = strSql & " Order By Document.DocumentNumber"
            With objSqlCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = dbConnection
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                objOleDbDataAdapter.SelectCommand = objSqlCommand
                objOleDbDataAdapter.Fill(dsQuotation, "Quotation")
            End If
        Catch ex
        End Try
        CheckUniqueRecord = dsQuotation
        dsQuotation = Nothing
        objSqlCommand = Nothing
        objOleDbDataAdapter = Nothing

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Returns the DocumentDate values of the QTN counter for the company and location, in a table
    ''' named "DocDate". The rows are not aggregated and have no ORDER BY, so several matching
    ''' counter rows come back in no guaranteed order. GetDocDat instead returns one MAX over all
    ''' document types.
    ''' </summary>
    Public Function GetDocDate(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim dsQuotation As New System.Data.DataSet
        Dim objOleDbDataAdapter As New SqlDataAdapter
        Dim ObjSqlCommand As New SqlCommand
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim ex As Exception = Nothing
        Try
            Dim strSql As String
            AddParameter(ObjSqlCommand, "@CompanyID", strCompanyID)
            AddParameter(ObjSqlCommand, "@LocationID", strLocationID)
            strSql = " select DocumentDate from Counters where DocumentType = 'QTN'"
            strSql = strSql & " And Counters.CompanyID = @CompanyID"
            strSql = strSql & " And Counters.LocationID = @LocationID"
            With ObjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = dbConnection
            End With
            If IsNothing(ObjSqlCommand.Connection) = False Then
                objOleDbDataAdapter.SelectCommand = ObjSqlCommand
                objOleDbDataAdapter.Fill(dsQuotation, "DocDate")
            End If
            GetDocDate = dsQuotation
            dsQuotation = Nothing
            ObjSqlCommand = Nothing
            objOleDbDataAdapter = Nothing
        Catch ex
            dsQuotation = Nothing
            ObjSqlCommand = Nothing
            objOleDbDataAdapter = Nothing
        End Try

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Loads quotations into five tables in this order: 0 "Quotation" (headers), 1
    ''' "QuotationProduct" (lines), 2 "QuotationProductCharges" (charges other than the basic
    ''' charge), and then 3 "Details" and 4 "Charges", which GetData builds from tables 1 and 2.
    ''' With a blank strQuotationID, the line and charge queries have no quotation condition, so
    ''' they return lines and charges of every quotation.
    ''' </summary>
    Public Function OpenQuotation(ByVal strCompanyID As String, ByVal strLocationid As String, ByVal strProducttypeid As String, ByVal strBasicCharges As String, Optional ByVal strFilter As String = "", Optional ByVal strQuotationID As String = "") As DataSet
        Dim objOleDbDataAdapter As New SqlDataAdapter
        Dim objSqlCommand As New SqlCommand
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim dsMiscelleanous As New dsMiscelleanous
        Dim dsQuotation As New DataSet
        Dim ex As Exception = Nothing
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Try
            Dim strSql As String = ""
            AddParameter(objSqlCommand, "@CompanyID", strCompanyID)
            AddParameter(objSqlCommand, "@LocationID", strLocationid)
            AddParameter(objSqlCommand, "@ProductTypeID", strProducttypeid)
            AddParameter(objSqlCommand, "@QuotationID", strQuotationID)
            ' @BasicCharges is the PurchaseChargeID that the charges query leaves out. It is
            ' compared with <>, so exactly one charge ID is excluded.
            AddParameter(objSqlCommand, "@BasicCharges", strBasicCharges)
            strSql = " SELECT  cast(Quotation.QuotationID as varchar(50)) AS QuotationID, cast(Quotation.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID , cast(Document.LOBID as varchar(50)) as LOBID,"
            strSql = strSql & "cast( Document.YearID as varchar(50)) as YearID, Document.DocumentType, cast(Document.BookID as varchar(50)) as BookID, cast(Document.UserDocumentNumber as integer)as UserDocumentNumber, Document.DocumentDate AS QuotationDate,"
            strSql = strSql & " Document.DocumentNumber AS QuotationNumber, Document.DueDate, Document.ReconcilationDate,cast( Document.CurrencyID as varchar(50)) as CurrencyID,"
            strSql = strSql & " Document.ExchangeRate, Document.Remarks AS QuotationReamrks, cast(Quotation.VendorID as varchar(50)) as VendorID , comSuppMstr.SupplierName AS VendorName,"
            strSql = strSql & " Quotation.ValidUptoDate As ValidUptoDate, isnull(Quotation.ReferenceNumber,' ') As ReferenceNo, Quotation.ReferenceDate As ReferenceDate, Quotation.PaymentTerms, Quotation.DeliveryInstructions, Quotation.SpecialInstructions, "
            strSql = strSql & " Quotation.Status, Quotation.FreeOnRoad "
            strSql = strSql & " FROM  Quotation INNER JOIN"
            strSql = strSql & " Document ON Quotation.DocumentID = Document.DocumentID INNER JOIN"
            strSql = strSql & " comSuppMstr ON Quotation.VendorID = comSuppMstr.SupplierId INNER JOIN"
            ' Lines and products are joined so that the product type filter can act on the header
            ' query. The GROUP BY below collapses the result back to one row per quotation.
            ' Because these joins are INNER, a quotation with no lines is not listed.
            strSql = strSql & " QuotationProduct ON Quotation.QuotationID = QuotationProduct.QuotationId INNER JOIN"
            strSql = strSql & " Product ON QuotationProduct.ProductID = Product.ProductId"
            strSql = strSql & " WHERE (Document.CompanyID = @CompanyID) "
            ' As in FillInquiryCombo, the value "Y" for ViewAllLocation lists quotations from
            ' every location of the company. Any other value restricts the list to strLocationid.
            If dsMiscelleanous.getParameterValue("ViewAllLocation") <> "Y" Then
                strSql = strSql & " And Document.LocationID = @LocationID"
            End If
            ' A quotation is listed when at least one of its lines has a product of the requested
            ' type. All of its other columns come from the grouped header row.
            If Trim(strProducttypeid) <> "" Then
                strSql = strSql & " And Product.ProductTypeID=@ProductTypeID"
            End If
            If Trim(strFilter) <> "" Then
                strSql = strSql & " AND " & strFilter
            End If
            If strFilter <> "" Then
                If Trim(strQuotationID) <> "" Then
                    strSql = strSql & "  Quotation.QuotationID = @QuotationID"
                End If
            Else
                ' With no filter given, a non-blank quotation ID narrows the header list to that
                ' single quotation.
                If Trim(strQuotationID) <> "" Then
                    strSql = strSql & " AND Quotation.QuotationID = @QuotationID"
                End If
            End If
            ' Every non-aggregated column of the SELECT is repeated here. A column added to the
            ' SELECT above must also be added to this GROUP BY, or SQL Server rejects the query.
            strSql = strSql & " GROUP BY  Quotation.QuotationID, Quotation.DocumentID, Document.CompanyID, Document.LocationID, Document.LOBID,"
            strSql = strSql & " Document.YearID, Document.DocumentType, Document.BookID, Document.UserDocumentNumber, Document.DocumentDate,"
            strSql = strSql & " Document.DocumentNumber, Document.DueDate, Document.ReconcilationDate, Document.CurrencyID,"
            strSql = strSql & " Document.ExchangeRate, Document.Remarks, Quotation.VendorID, comSuppMstr.SupplierName,"
            strSql = strSql & " Quotation.ValidUptoDate, Quotation.ReferenceNumber, Quotation.ReferenceDate, Quotation.PaymentTerms, Quotation.DeliveryInstructions, Quotation.SpecialInstructions, "
            strSql = strSql & " Quotation.Status, Quotation.FreeOnRoad "
            ' Newest quotations come first: the highest user document number first, and the later
            ' document date first among equal numbers.
            strSql = strSql & " Order By Document.UserDocumentNumber Desc,Document.DocumentDate Desc "

            With objSqlCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = dbConnection
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                objOleDbDataAdapter.SelectCommand = objSqlCommand
                objOleDbDataAdapter.Fill(dsQuotation, "Quotation")
            End If
            strSql = ""
            ' Line query. Each row carries the product, the unit, the standard (Code_1), the form
            ' (Code_2) and, for lines taken from an inquiry, that inquiry's date and user number.
            ' Quantity is read from the column spelled Qauntity and given the alias Quantity.
            strSql = " SELECT cast(Quotation.QuotationID as varchar(50)) as QuotationID, cast(QuotationProduct.QuotationProductID as varchar(50)) as QuotationProductID , cast(QuotationProduct.PurchaseInquiryID as varchar(50)) As PurchaseInquiryID, cast(QuotationProduct.ProductID as varchar(50)) as ProductID,"
            strSql = strSql & " cast(QuotationProduct.StandardID as varchar(50)) as StandardID, QuotationProduct.Qauntity As Quantity, QuotationProduct.LeadTime, QuotationProduct.BasicPrice As Price,"
            strSql = strSql & " cast(QuotationProduct.FormID as varchar(50)) as FormID,cast(QuotationProduct.CurrencyID as varchar(50)) as CurrencyID, QuotationProduct.ExchangeRate, QuotationProduct.Per, QuotationProduct.LandedCost As LandedPrice,"
            strSql = strSql & " QuotationProduct.Status AS ProductStatus, Document.DocumentDate As InquiryDate, Document.UserDocumentNumber As InquiryNo, Product.Code As ProductCode, Product.Name As productName,"
            strSql = strSql & " cast(Product.UnitID as varchar(50)) as  UnitID, Code.Code AS UnitCode, Code.Name As UnitName,  Code_1.Code AS StandardCode, Code_1.Name AS StandardName, ProductMaterial.IsStandardRequired,code_2.name as FormName"
            strSql = strSql & " FROM         Product INNER JOIN"
            strSql = strSql & "                   Quotation INNER JOIN"
            strSql = strSql & "                 QuotationProduct ON Quotation.QuotationID = QuotationProduct.QuotationID ON Product.ProductID = QuotationProduct.ProductID INNER JOIN"
            strSql = strSql & "                Code ON Product.UnitID = Code.CodeID LEFT OUTER JOIN"
            strSql = strSql & "               Code Code_2 ON QuotationProduct.FormID = Code_2.CodeID LEFT OUTER JOIN"
            strSql = strSql & "              Code Code_1 ON QuotationProduct.StandardID = Code_1.CodeID LEFT OUTER JOIN"
            ' Document and PurchaseInquiry are inner-joined as one unit, and that unit is then
            ' left-joined to the line. InquiryDate and InquiryNo therefore come from the inquiry's
            ' own Document row, and they are DBNull for lines not taken from an inquiry, without
            ' those lines being dropped.
            strSql = strSql & "             Document INNER JOIN"
            strSql = strSql & "            PurchaseInquiry ON Document.DocumentID = PurchaseInquiry.DocumentID ON "
            strSql = strSql & "           QuotationProduct.PurchaseInquiryID = PurchaseInquiry.PurchaseInquiryID LEFT OUTER JOIN"
            strSql = strSql & "          ProductMaterial ON Product.ProductID = ProductMaterial.ProductID "
            ' There is no company or location condition in this query. Only a non-blank quotation
            ' ID limits it.
            If Trim(strQuotationID) <> "" Then
                strSql = strSql & " where Quotation.QuotationID = @QuotationID"
            End If
            ' Sorting by QuotationID keeps each quotation's lines next to each other.
            ' AddRowtoDataTable depends on this when it restarts RowNo for each quotation.
            strSql = strSql & " ORDER BY Quotation.QuotationID, Document.UserDocumentNumber, Product.ProductID"
            With objSqlCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = dbConnection
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                objOleDbDataAdapter.SelectCommand = objSqlCommand
                objOleDbDataAdapter.Fill(dsQuotation, "QuotationProduct")
            End If

            strSql = ""
            ' Charge query. Each charge row repeats its line's values and adds the charge's
            ' sequence, position, formula, rate, base and value, plus the charge's code, name,
            ' basis and IsAdd flag from PurchaseCharge.
            strSql = " SELECT cast(Quotation.QuotationID as varchar(50)) as QuotationID, cast(QuotationProduct.QuotationProductID as varchar(50)) as QuotationProductID, cast(QuotationProduct.ProductID as varchar(50)) as ProductID, cast(QuotationProduct.StandardID as varchar(50)) as StandardID,"
            strSql = strSql & " QuotationProduct.Qauntity As Quantity, QuotationProduct.LeadTime, QuotationProduct.BasicPrice As Price, cast(QuotationProduct.CurrencyID as varchar(50)) as CurrencyID,"
            strSql = strSql & " QuotationProduct.ExchangeRate, QuotationProduct.Per, QuotationProduct.LandedCost As LandedPrice, QuotationProduct.Status AS ProductStatus,"
            strSql = strSql & " cast(QuotationProductCharge.QuotationProductChargeID as varchar(50)) as QuotationProductChargeID,"
            strSql = strSql & " cast(QuotationProductCharge.PurchaseChargeID as varchar(50)) as PurchaseChargeID, QuotationProductCharge.Sr_No, QuotationProductCharge.PurchaseChargePosition,"
            strSql = strSql & " cast(QuotationProductCharge.PurchaseChargeFormulaID as varchar(50)) as PurchaseChargeFormulaID, QuotationProductCharge.ChargeRate, QuotationProductCharge.CalcChargeRate, QuotationProductCharge.ChargeOn,"
            strSql = strSql & " QuotationProductCharge.ChargeValue, PurchaseCharge.Code AS ChargeCode, PurchaseCharge.Name As ChargeName, PurchaseCharge.Basis,"
            strSql = strSql & " PurchaseCharge.IsAdd, PurchaseChargeFormula.Code AS FormulaCode, PurchaseChargeFormula.Name AS FormulaName"
            strSql = strSql & " FROM Quotation INNER JOIN"
            strSql = strSql & " QuotationProduct ON Quotation.QuotationID = QuotationProduct.QuotationID INNER JOIN"
            strSql = strSql & " QuotationProductCharge ON QuotationProduct.QuotationProductID = QuotationProductCharge.QuotationProductID INNER JOIN"
            strSql = strSql & " PurchaseCharge ON QuotationProductCharge.PurchaseChargeID = PurchaseCharge.PurchaseChargeID LEFT OUTER JOIN"
            ' The formula join is LEFT, so a charge without a formula keeps FormulaCode and
            ' FormulaName as DBNull. The join to PurchaseCharge is INNER, so a charge must exist
            ' in PurchaseCharge to be listed.
            strSql = strSql & " PurchaseChargeFormula ON QuotationProductCharge.PurchaseChargeFormulaID = PurchaseChargeFormula.PurchaseChargeFormulaID"
            strSql = strSql & " WHERE QuotationProductCharge.PurchaseChargeID <> @BasicCharges"
            If Trim(strQuotationID) <> "" Then
                strSql = strSql & " AND Quotation.QuotationID = @QuotationID"
            End If
            ' Charges are ordered only by Sr_No, so with several quotations loaded, charges from
            ' different quotations are interleaved by sequence number.
            strSql = strSql & " ORDER BY QuotationProductCharge.Sr_No"
            With objSqlCommand
                .CommandText = strSql
                .CommandType = CommandType.Text
                .Connection = dbConnection
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                objOleDbDataAdapter.SelectCommand = objSqlCommand
                objOleDbDataAdapter.Fill(dsQuotation, "QuotationProductCharges")
            End If

        Catch ex

        End Try
        ' GetData runs after the Try and reads tables 1 and 2 by position. The three Fill calls
        ' above must therefore have created their tables in exactly this order.
        Dim dsData As New DataSet
        dsData = GetData(dsQuotation)
        ' A DataTable can belong to only one DataSet, and the built tables belong to dsData. Copy
        ' makes independent tables with the same schema and rows, which can then be added to
        ' dsQuotation as tables 3 and 4.
        dsQuotation.Tables.Add(dsData.Tables(0).Copy)

        dsQuotation.Tables.Add(dsData.Tables(1).Copy)

        OpenQuotation = dsQuotation
        dsQuotation = Nothing
        objSqlCommand = Nothing
        objOleDbDataAdapter = Nothing
        dsMiscelleanous = Nothing
        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Builds an empty "Details" table with 14 columns and an empty "Charges" table with 18 columns
    ''' in a fresh DataSet, then has AddRowtoDataTable fill them from dsQuotation. Every column is
    ''' typed System.String, so prices, quantities and IDs are stored as text.
    ''' </summary>
    Public Function GetData(ByVal dsQuotation As DataSet) As DataSet
        Dim dsCharges As New DataSet
        Dim dtDetails As New DataTable
        Dim dtCharges As New DataTable
        Dim ex As Exception = Nothing
        Dim dsData As DataSet
        Try
            If dsCharges.Tables.Count = 0 Then
                With dtDetails
                    'Details Table
                    .Columns.Add("QuotationID", Type.GetType("System.String"))
                    .Columns.Add("QuotationProductID", Type.GetType("System.String"))
                    .Columns.Add("InquiryID", Type.GetType("System.String"))
                    .Columns.Add("DetailQuotationID", Type.GetType("System.String"))
                    .Columns.Add("Price", Type.GetType("System.String"))
                    .Columns.Add("Quantity", Type.GetType("System.String"))
                    .Columns.Add("LeadTime", Type.GetType("System.String"))
                    .Columns.Add("NetPrice", Type.GetType("System.String"))
                    .Columns.Add("ProductID", Type.GetType("System.String"))
                    .Columns.Add("StandardID", Type.GetType("System.String"))
                    .Columns.Add("ProductName", Type.GetType("System.String"))
                    .Columns.Add("RowNo", Type.GetType("System.String"))
                    .Columns.Add("FormID", Type.GetType("System.String"))
                    .Columns.Add("FormName", Type.GetType("System.String"))
                End With
                ' These names are the keys by which AddRowtoDataTable, InsertData and UpdateData
                ' reach the tables with Tables("Details") and Tables("Charges").
                dtDetails.TableName = "Details"
                dsCharges.Tables.Add(dtDetails)
                With dtCharges
                    'Charges Table
                    .Columns.Add("ProductID", Type.GetType("System.String"))
                    .Columns.Add("StandardID", Type.GetType("System.String"))
                    .Columns.Add("QuotationID", Type.GetType("System.String"))
                    .Columns.Add("QuotationProductID", Type.GetType("System.String"))
                    .Columns.Add("QtnProductChargeID", Type.GetType("System.String"))
                    .Columns.Add("ProductName", Type.GetType("System.String"))
                    .Columns.Add("ChargeID", Type.GetType("System.String"))
                    .Columns.Add("ChargeName", Type.GetType("System.String"))
                    .Columns.Add("Sr_no", Type.GetType("System.String"))
                    .Columns.Add("ChargeBasis", Type.GetType("System.String"))
                    .Columns.Add("ChargePosition", Type.GetType("System.String"))
                    .Columns.Add("Effect", Type.GetType("System.String"))
                    .Columns.Add("FormulaID", Type.GetType("System.String"))
                    .Columns.Add("FormulaName", Type.GetType("System.String"))
                    .Columns.Add("ChargeValue", Type.GetType("System.String"))
                    .Columns.Add("ChargeOn", Type.GetType("System.String"))
                    .Columns.Add("Netvalue", Type.GetType("System.String"))
                    .Columns.Add("CalcChargeRate", Type.GetType("System.String"))
                    dtCharges.TableName = "Charges"
                    dsCharges.Tables.Add(dtCharges)
                End With
            End If

            ' AddRowtoDataTable returns the DataSet it was given, so dsData and dsCharges refer to
            ' the same object. Setting dsCharges to Nothing leaves dsData intact.
            dsData = AddRowtoDataTable(dsCharges, dsQuotation)
            dsCharges = Nothing
        Catch ex
            dsCharges = Nothing
        End Try
        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
        Return dsData
    End Function

    ''' <summary>
    ''' Copies rows from dsQuotation.Tables(1) (lines) into "Details" and from Tables(2) (charges)
    ''' into "Charges", renaming columns as it goes. It reads each table through a DefaultView with
    ''' no sort or filter, so rows are visited in the order the queries returned them.
    ''' </summary>
    Public Function AddRowtoDataTable(ByVal dstCharges As DataSet, ByVal dsQuotation As DataSet) As DataSet
        Dim drDetails As DataRow
        Dim drCharges As DataRow
        Dim intRow As Integer
        Dim strIndentRow As String
        Dim ex As Exception = Nothing
        Try
            If dsQuotation.Tables(1).DefaultView.Count > 0 Then
                For ICount As Integer = 0 To dsQuotation.Tables(1).DefaultView.Count - 1
                    ' RowNo restarts at 1 whenever QuotationID differs from the previous row's.
                    ' strIndentRow starts as Nothing, which VB compares as an empty string, so the
                    ' first row always starts a new count. For example, rows for Q1, Q1 and Q2 get
                    ' RowNo 1, 2 and 1. This holds only while each quotation's rows are
                    ' contiguous.
                    If dsQuotation.Tables(1).DefaultView(ICount).Item("QuotationID") <> strIndentRow Then
                        intRow = 0
                    End If
                    intRow = intRow + 1
                    drDetails = dstCharges.Tables("Details").NewRow
                    drDetails.Item("ProductID") = dsQuotation.Tables(1).DefaultView(ICount).Item("ProductID")
                    drDetails.Item("StandardID") = dsQuotation.Tables(1).DefaultView(ICount).Item("StandardID")
                    ' The line's QuotationID is written to both QuotationID and DetailQuotationID,
                    ' so the detail grid carries the owning quotation in two columns.
                    drDetails.Item("DetailQuotationID") = dsQuotation.Tables(1).DefaultView(ICount).Item("QuotationID")
                    drDetails.Item("QuotationID") = dsQuotation.Tables(1).DefaultView(ICount).Item("QuotationID")
                    drDetails.Item("QuotationProductID") = dsQuotation.Tables(1).DefaultView(ICount).Item("QuotationProductID")
                    drDetails.Item("ProductName") = dsQuotation.Tables(1).DefaultView(ICount).Item("ProductName")
                    drDetails.Item("Price") = dsQuotation.Tables(1).DefaultView(ICount).Item("Price")
                    drDetails.Item("LeadTime") = dsQuotation.Tables(1).DefaultView(ICount).Item("LeadTime")
                    drDetails.Item("Quantity") = dsQuotation.Tables(1).DefaultView(ICount).Item("Quantity")
                    ' NetPrice is the per-unit landed cost times quantity, rounded to 2 decimals
                    ' with Math.Round's default half-to-even rule (0.125 becomes 0.12). For
                    ' example, a LandedPrice of 125 and a Quantity of 4 give 500, which reverses
                    ' the per-unit division done when saving.
                    drDetails.Item("NetPrice") = Math.Round(dsQuotation.Tables(1).DefaultView(ICount).Item("LandedPrice") * dsQuotation.Tables(1).DefaultView(ICount).Item("Quantity"), 2)
                    drDetails.Item("RowNo") = intRow
                    drDetails.Item("FormID") = dsQuotation.Tables(1).DefaultView(ICount).Item("FormID")
                    drDetails.Item("FormName") = dsQuotation.Tables(1).DefaultView(ICount).Item("FormName")
                    dstCharges.Tables("Details").Rows.Add(drDetails)
                    strIndentRow = dsQuotation.Tables(1).DefaultView(ICount).Item("QuotationID")
                Next ICount
            End If
            If dsQuotation.Tables(2).DefaultView.Count > 0 Then
                ' intRow is reused as the loop counter here. The per-quotation RowNo numbering
                ' applies only to the Details rows above.
                For intRow = 0 To dsQuotation.Tables(2).DefaultView.Count - 1
                    drCharges = dstCharges.Tables("Charges").NewRow
                    drCharges.Item("ProductID") = dsQuotation.Tables(2).DefaultView(intRow).Item("ProductID")
                    drCharges.Item("StandardID") = dsQuotation.Tables(2).DefaultView(intRow).Item("StandardID")
                    drCharges.Item("QuotationID") = dsQuotation.Tables(2).DefaultView(intRow).Item("QuotationID")
                    drCharges.Item("QuotationProductID") = dsQuotation.Tables(2).DefaultView(intRow).Item("QuotationProductID")
                    drCharges.Item("QtnProductChargeID") = dsQuotation.Tables(2).DefaultView(intRow).Item("QuotationProductChargeID")
                    drCharges.Item("ChargeID") = dsQuotation.Tables(2).DefaultView(intRow).Item("PurchaseChargeID")
                    drCharges.Item("ChargeName") = dsQuotation.Tables(2).DefaultView(intRow).Item("ChargeName")
                    drCharges.Item("Sr_no") = dsQuotation.Tables(2).DefaultView(intRow).Item("Sr_no")
                    ' Charge column names change on the way in: ChargeBasis takes Basis,
                    ' ChargePosition takes PurchaseChargePosition, and Effect takes IsAdd.
                    drCharges.Item("ChargeBasis") = dsQuotation.Tables(2).DefaultView(intRow).Item("Basis")
                    drCharges.Item("ChargePosition") = dsQuotation.Tables(2).DefaultView(intRow).Item("PurchaseChargePosition")
                    drCharges.Item("Effect") = dsQuotation.Tables(2).DefaultView(intRow).Item("IsAdd")
                    drCharges.Item("FormulaID") = dsQuotation.Tables(2).DefaultView(intRow).Item("PurchaseChargeFormulaID")
                    drCharges.Item("FormulaName") = dsQuotation.Tables(2).DefaultView(intRow).Item("FormulaName")
                    ' The Charges column named ChargeValue receives the database ChargeRate, and
                    ' Netvalue (below) receives the database ChargeValue. InsertData and
                    ' UpdateData write them back the other way round, so the values survive a load
                    ' and save.
                    drCharges.Item("ChargeValue") = dsQuotation.Tables(2).DefaultView(intRow).Item("ChargeRate")
                    drCharges.Item("ChargeOn") = dsQuotation.Tables(2).DefaultView(intRow).Item("ChargeOn")
                    drCharges.Item("Netvalue") = dsQuotation.Tables(2).DefaultView(intRow).Item("ChargeValue")
                    drCharges.Item("CalcChargeRate") = dsQuotation.Tables(2).DefaultView(intRow).Item("CalcChargeRate")
                    dstCharges.Tables("Charges").Rows.Add(drCharges)
                Next intRow
            End If
            ' The DataSet passed in is filled in place and returned. The caller's dstCharges is
            ' the same object.
            AddRowtoDataTable = dstCharges
        Catch ex
            ' A message box is shown first, and then the stored exception is re-thrown below. In
            ' an interactive session the user sees the message before the caller receives the
            ' ApplicationException.
            MsgBox(ex.Message)
        End Try
        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Saves one new quotation in one transaction. DsInsert table 0 holds the header row(s), table
    ''' 1 the product lines (PurchaseInquiryID, ProductID, StandardID, CurrencyID, BasicPrice,
    ''' LandedCost), table 2 and the table named "Details" supply quantity, lead time and form per
    ''' product, and table 3 holds charges keyed by ProductID and StandardID. On success it returns
    ''' "Document Number &lt;n&gt; Inserted Successfully".
    ''' </summary>
    Public Function InsertData(ByVal DsInsert As DataSet, ByVal gstrLocCode As String, ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrFinanialYearid As String, ByVal gstrUserName As String, ByVal dtdate As Date, ByVal gstrIsHOF As String, ByVal dtQuotationDate As Date, ByVal strIndentNo As String, ByVal AutoDocumentNumber As String, ByVal gstrFinanialYear As String, ByVal ds As DataSet, ByVal strBookID As String) As String
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objMiscellaneous As New dsMiscelleanous
        Dim intRCount As Integer
        Dim DrRow As DataRow
        Dim dblDocumentID As Double
        Dim ObjSqlCommand As New SqlCommand
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        ' BeginTransaction needs an open connection, so dbConnection() must return one already
        ' open. Each command below sets .Transaction to sqlTrans, because SqlClient will not run a
        ' command without it on a connection that has a pending local transaction.
        Dim sqlTrans As SqlTransaction = dbConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim strQuotationId As String
        Dim strQuotationProductId As String
        Dim strQtnProductId As String
        Dim strQuotationProductchargeId As String
        Dim strGatepass As String = ""
        Dim ex As Exception = Nothing
        Try
            ' Get_Doc_ID runs on the same connection and transaction. Any database change it makes
            ' therefore commits or rolls back together with the quotation.
            dblDocumentID = objMiscellaneous.Get_Doc_ID(dbConnection, sqlTrans, gstrCompCode, gStrLocationID, "QTN", gstrFinanialYearid, dtQuotationDate, strBookID, "", "")
            ' CInt rounds to the nearest whole number, with halves going to even, and the result
            ' is stored back into the Double.
            dblDocumentID = CInt(dblDocumentID)
            ' AutoDocumentNumber is a string converted with CBool. "True" and "False" work, as
            ' does a numeric string, where "0" means False and any other number True. Any other
            ' text raises an error, which rolls the transaction back.
            If CBool(AutoDocumentNumber) Then
                strIndentNo = CInt(dblDocumentID)
            End If
            ' The whole insert runs only when the header table has rows. With an empty header
            ' table the transaction commits having written nothing, and the success message is
            ' still returned.
            If DsInsert.Tables(0).Rows.Count = 0 = False Then
                ' Despite their names, strQuotationId becomes the Document row's DocumentID (and
                ' Quotation.DocumentID), while strQuotationProductId becomes Quotation.QuotationID
                ' and, below, every QuotationProduct.QuotationID. Both IDs are drawn once before
                ' the loop, so every header row is written with the same pair.
                strQuotationId = objMiscellaneous.GetNewID(dbConnection, sqlTrans)
                strQuotationProductId = objMiscellaneous.GetNewID(dbConnection, sqlTrans)
                For Each DrRow In DsInsert.Tables(0).Rows
                    strGatepass = ""
                    ' The parameters are cleared before each statement builds its own named set,
                    ' so a name is never declared twice on the shared command.
                    ObjSqlCommand.Parameters.Clear()
                    AddParameter(ObjSqlCommand, "@CompanyID", DrRow.Item("CompanyID"))
                    AddParameter(ObjSqlCommand, "@LocationID", DrRow.Item("LocationID"))
                    AddParameter(ObjSqlCommand, "@LOBID", DrRow.Item("LOBID"))
                    AddParameter(ObjSqlCommand, "@YearID", DrRow.Item("YearID"))
                    AddParameter(ObjSqlCommand, "@UserDocumentNumber", IIf(CBool(AutoDocumentNumber), dblDocumentID, DrRow.Item("UserDocumentNumber")))
                    AddParameter(ObjSqlCommand, "@CurrencyID", DrRow.Item("CurrencyID"))
                    AddParameter(ObjSqlCommand, "@ExchangeRate", DrRow.Item("ExchangeRate"))
                    AddParameter(ObjSqlCommand, "@UserName", gstrUserName)
                    strGatepass = " INSERT INTO Document([DocumentID], [CompanyID], [LocationID], [LOBID], " & _
                            " [YearID], [DocumentType], [BookID], [DocumentDate], [DocumentNumber]," & _
                            " [UserDocumentNumber], [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate]," & _
                            " [Remarks], [PreparedBy], [ApprovedBy], [IssuedBy]) VALUES("
                    strGatepass = strGatepass & "  '" & strQuotationId & "'"
                    strGatepass = strGatepass & ",  @CompanyID"
                    strGatepass = strGatepass & ",  @LocationID"
                    strGatepass = strGatepass & ",  @LOBID"
                    strGatepass = strGatepass & ",  @YearID"
                    strGatepass = strGatepass & ",  'QTN', Null"
                    ' The date is written as a quoted MM/dd/yyyy literal, so SQL Server reads it
                    ' month first according to its date format setting. BookID is written as Null
                    ' here, even though strBookID is passed to Get_Doc_ID.
                    strGatepass = strGatepass & ", '" & CDate(DrRow.Item("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                    ' DocumentNumber always receives the generated number. UserDocumentNumber
                    ' receives the same number in automatic mode and the header row's own
                    ' UserDocumentNumber otherwise.
                    strGatepass = strGatepass & ", " & dblDocumentID
                    strGatepass = strGatepass & ",  @UserDocumentNumber"
                    strGatepass = strGatepass & ",  Null, Null "
                    strGatepass = strGatepass & ", @CurrencyID"
                    strGatepass = strGatepass & ", @ExchangeRate"
                    ' Remarks are trimmed, and each apostrophe is doubled so the text stays a
                    ' single SQL string literal; for example, it's becomes 'it''s'. Blank or
                    ' whitespace-only remarks are stored as Null.
                    strGatepass = strGatepass & ", " & IIf(Trim(DrRow.Item("Remarks")) <> "", "'" & Trim(Replace(DrRow.Item("Remarks"), "'", "''")) & "'", "Null")
                    strGatepass = strGatepass & ",  @UserName"
                    strGatepass = strGatepass & ",  @UserName"
                    strGatepass = strGatepass & ",  @UserName"
                    strGatepass = strGatepass & ")"
                    With ObjSqlCommand
                        .Connection = dbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strGatepass
                        .Transaction = sqlTrans
                        .ExecuteNonQuery()
                    End With
                    ObjSqlCommand.Parameters.Clear()
                    AddParameter(ObjSqlCommand, "@VendorID", DrRow.Item("VendorID"))
                    strGatepass = " INSERT INTO [Quotation]([QuotationID], [DocumentID], " & _
                    " [VendorID], [ReferenceNumber], [ReferenceDate], [PaymentTerms], " & _
                    " [DeliveryInstructions], [SpecialInstructions], [FreeOnRoad], [ValidUptoDate], [Status]) " & _
                    " VALUES("
                    strGatepass = strGatepass & "  '" & strQuotationProductId & "'"
                    strGatepass = strGatepass & ",  '" & strQuotationId & "'"
                    strGatepass = strGatepass & ",  @VendorID"
                    strGatepass = strGatepass & ",  " & IIf(Trim(DrRow.Item("ReferenceNumber")) <> "", "'" & Trim(Replace(DrRow.Item("ReferenceNumber"), "'", "''")) & "'", "Null")
                    ' A ReferenceDate or ValidUptoDate equal to gConstMinimumDate means no date
                    ' and is stored as Null. Any other date is written as an MM/dd/yyyy literal.
                    strGatepass = strGatepass & ",  " & IIf(DrRow.Item("ReferenceDate") <> gConstMinimumDate, "'" & CDate(DrRow.Item("ReferenceDate")).ToString("MM/dd/yyyy") & "'", "Null")
                    strGatepass = strGatepass & ",  " & IIf(Trim(DrRow.Item("PaymentTerms")) <> "", "'" & Trim(Replace(DrRow.Item("PaymentTerms"), "'", "''")) & "'", "Null")
                    strGatepass = strGatepass & ",  " & IIf(Trim(DrRow.Item("DeliveryInstructions")) <> "", "'" & Trim(Replace(DrRow.Item("DeliveryInstructions"), "'", "''")) & "'", "Null")
                    strGatepass = strGatepass & ",  " & IIf(Trim(DrRow.Item("SpecialInstructions")) <> "", "'" & Trim(Replace(DrRow.Item("SpecialInstructions"), "'", "''")) & "'", "Null")
                    strGatepass = strGatepass & ",  " & IIf(Trim(DrRow.Item("FreeOnRoad")) <> "", "'" & Trim(Replace(DrRow.Item("FreeOnRoad"), "'", "''")) & "'", "Null")
                    strGatepass = strGatepass & ",  " & IIf(DrRow.Item("ValidUptoDate") <> gConstMinimumDate, "'" & CDate(DrRow.Item("ValidUptoDate")).ToString("MM/dd/yyyy") & "'", "Null")
                    ' Every new quotation starts with status 'New'. Doc_Status_Update later sets
                    ' it to 'Closed'.
                    strGatepass = strGatepass & ", 'New' )"
                    With ObjSqlCommand
                        .Connection = dbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strGatepass
                        .Transaction = sqlTrans
                        .ExecuteNonQuery()
                    End With

                Next
                intRCount = 1
                If DsInsert.Tables(1).Rows.Count = 0 = False Then
                    For intRCount = 0 To DsInsert.Tables(1).DefaultView.Count - 1
                        ' A line row with a blank ProductID skips the QuotationProduct insert. It
                        ' still reaches the UpdateInquiry call and the charge step below, which
                        ' sit outside this check.
                        If Trim(DsInsert.Tables(1).DefaultView(intRCount).Item("Productid")) <> "" Then
                            DsInsert.Tables(2).DefaultView.RowFilter = ""
                            ' The filter is cleared and then set to a single product, so the table
                            ' 2 view shows only that product's detail rows. Code below reads the
                            ' first of those rows with DefaultView(0).
                            DsInsert.Tables(2).DefaultView.RowFilter = " ProductID = '" & DsInsert.Tables("Details").DefaultView(intRCount).Item("ProductID") & "'"
                            If DsInsert.Tables(2).DefaultView.Count > 0 Then
                                ' Each line gets its own new QuotationProductID. The charges
                                ' inserted below point to it through strQtnProductId.
                                strQtnProductId = objMiscellaneous.GetNewID(dbConnection, sqlTrans)
                                ObjSqlCommand.Parameters.Clear()
                                AddParameter(ObjSqlCommand, "@PurchaseInquiryID", DsInsert.Tables(1).DefaultView(intRCount).Item("PurchaseInquiryID"))
                                AddParameter(ObjSqlCommand, "@ProductID", DsInsert.Tables(1).DefaultView(intRCount).Item("ProductID"))
                                AddParameter(ObjSqlCommand, "@StandardID", DsInsert.Tables(1).DefaultView(intRCount).Item("StandardID"))
                                AddParameter(ObjSqlCommand, "@LeadTime", DsInsert.Tables("Details").DefaultView(0).Item("LeadTime"))
                                AddParameter(ObjSqlCommand, "@CurrencyID", DsInsert.Tables(1).DefaultView(intRCount).Item("CurrencyID"))
                                strGatepass = " INSERT INTO [QuotationProduct]([QuotationProductID], [QuotationID]," & _
                                " [PurchaseInquiryID], [ProductID], [StandardID], [Qauntity], [LeadTime], [BasicPrice], [FormID]," & _
                                " [CurrencyID], [ExchangeRate], [Per], [LandedCost], [Status])" & _
                                " VALUES("
                                strGatepass = strGatepass & "  '" & strQtnProductId & "'"
                                ' The QuotationID column receives strQuotationProductId, which is
                                ' the value written as Quotation.QuotationID above, not the
                                ' Document ID.
                                strGatepass = strGatepass & ", '" & strQuotationProductId & "'"
                                strGatepass = strGatepass & ",  @PurchaseInquiryID"
                                strGatepass = strGatepass & ",  @ProductID"
                                ' A StandardID other than an empty string is sent as a parameter.
                                ' An empty StandardID is stored as NULL.
                                strGatepass = strGatepass & ",  " & IIf(DsInsert.Tables(1).DefaultView(intRCount).Item("StandardID") <> "", "@StandardID", "NULL")
                                ' Val reads the leading numeric part of text: "12.5 kg" gives 12.5
                                ' and "" gives 0. A quantity of zero or less is stored as Null.
                                If Val(DsInsert.Tables("Details").DefaultView(0).Item("Quantity")) > 0 Then
                                    strGatepass = strGatepass & ", " & Val(DsInsert.Tables("Details").DefaultView(0).Item("Quantity")) & ""
                                Else
                                    strGatepass = strGatepass & ", Null"
                                End If
                                ' The lead time is stored only when it is not DBNull and its Val
                                ' is above zero. The parameter then carries the original value,
                                ' not the Val result.
                                If IsDBNull(DsInsert.Tables("Details").DefaultView(0).Item("LeadTime")) = False Then
                                    If Val(DsInsert.Tables("Details").DefaultView(0).Item("LeadTime")) > 0 Then
                                        strGatepass = strGatepass & ", @LeadTime"
                                    Else
                                        strGatepass = strGatepass & ",  Null"
                                    End If
                                Else
                                    strGatepass = strGatepass & ",  Null"
                                End If
                                strGatepass = strGatepass & ",  " & Val(DsInsert.Tables(1).DefaultView(intRCount).Item("BasicPrice"))
                                ' FormID is taken from the first filtered detail row, trimmed, and
                                ' has its apostrophes doubled. A blank FormID becomes Null.
                                strGatepass = strGatepass & ",  " & IIf(Trim(DsInsert.Tables(2).DefaultView(0).Item("FormID")) <> "", "'" & Trim(Replace(DsInsert.Tables(2).DefaultView(0).Item("FormID"), "'", "''")) & "'", "Null")
                                ' CurrencyID comes from the line, while ExchangeRate and Per are
                                ' always stored as 1.
                                strGatepass = strGatepass & ",  @CurrencyID, 1 , 1"
                                ' LandedCost is stored per unit: the line's total landed cost
                                ' divided by the detail quantity. For example, 500 / 4 gives 125,
                                ' and AddRowtoDataTable multiplies it back to 500 when the
                                ' quotation is reopened.
                                strGatepass = strGatepass & ",  " & Val(DsInsert.Tables(1).DefaultView(intRCount).Item("LandedCost")) / Val(DsInsert.Tables(2).DefaultView(0).Item("Quantity")) & ""
                                strGatepass = strGatepass & ", 'New')"
                            End If

                            With ObjSqlCommand
                                .Connection = dbConnection
                                .CommandType = CommandType.Text
                                .CommandText = strGatepass
                                .Transaction = sqlTrans
                                .ExecuteNonQuery()
                            End With
                        End If
                        ' UpdateInquiry receives this connection and transaction, so its inquiry
                        ' status changes roll back with the quotation if a later statement fails.
                        Call UpdateInquiry(DsInsert.Tables(1).DefaultView(intRCount).Item("PurchaseInquiryID"), DsInsert.Tables(1).DefaultView(intRCount).Item("ProductID"), dbConnection, sqlTrans)

                        If DsInsert.Tables(3).Rows.Count <> 0 Then
                            DsInsert.Tables(3).DefaultView.RowFilter = ""
                            ' Table 3's view is filtered to the product and standard of the first
                            ' row in table 2's filtered view. Each matching charge is inserted
                            ' against the line just written.
                            DsInsert.Tables(3).DefaultView.RowFilter = " ProductID = '" & DsInsert.Tables(2).DefaultView(0).Item("ProductID") & "' And StandardID = " & IIf(IsDBNull(DsInsert.Tables(2).DefaultView(0).Item("StandardID")) = True, "Null", "'" & DsInsert.Tables(2).DefaultView(0).Item("StandardID") & "'")
                            If DsInsert.Tables(3).DefaultView.Count > 0 Then
                                For jCount As Integer = 0 To DsInsert.Tables(3).DefaultView.Count - 1
                                    ' Every charge row gets a new QuotationProductChargeID and is
                                    ' linked to strQtnProductId, the ID of the line inserted above
                                    ' for this product.
                                    strQuotationProductchargeId = objMiscellaneous.GetNewID(dbConnection, sqlTrans)
                                    ObjSqlCommand.Parameters.Clear()
                                    AddParameter(ObjSqlCommand, "@ChargeID", DsInsert.Tables(3).DefaultView(jCount).Item("ChargeID"))
                                    AddParameter(ObjSqlCommand, "@SrNo", DsInsert.Tables(3).DefaultView(jCount).Item("Sr_no"))
                                    AddParameter(ObjSqlCommand, "@FormulaID", DsInsert.Tables(3).DefaultView(jCount).Item("FormulaID"))
                                    strGatepass = " INSERT INTO [QuotationProductCharge]([QuotationProductChargeID]," & _
                                        " [QuotationProductID], [PurchaseChargeID], [Sr_No], [PurchaseChargePosition], [PurchaseChargeFormulaID]," & _
                                        " [ChargeRate], [ChargeOn], [ChargeValue], [CalcChargeRate]) VALUES("
                                    strGatepass = strGatepass & "  '" & strQuotationProductchargeId & "'"
                                    strGatepass = strGatepass & ",  '" & strQtnProductId & "'"
                                    strGatepass = strGatepass & ",  " & IIf(IsDBNull(DsInsert.Tables(3).DefaultView(jCount).Item("ChargeID")) = False, "@ChargeID", "Null")
                                    ' A blank Sr_no is stored as 0. A DBNull ChargePosition is
                                    ' stored as 0, and any other value as its Val.
                                    strGatepass = strGatepass & ",  " & IIf(DsInsert.Tables(3).DefaultView(jCount).Item("Sr_no") <> "", "@SrNo", "0")
                                    If IsDBNull(DsInsert.Tables(3).DefaultView(jCount).Item("ChargePosition")) = True Then
                                        strGatepass = strGatepass & ",  " & 0
                                    Else
                                        strGatepass = strGatepass & ",  " & Val(DsInsert.Tables(3).DefaultView(jCount).Item("ChargePosition"))
                                    End If
                                    ' FormulaID is stored as Null when it is DBNull or empty.
                                    ' Otherwise it is sent as the @FormulaID parameter.
                                    If IsDBNull(DsInsert.Tables(3).DefaultView(jCount).Item("FormulaID")) = False Then
                                        strGatepass = strGatepass & ", " & IIf(Not (DsInsert.Tables(3).DefaultView(jCount).Item("FormulaID") = ""), "@FormulaID", "Null")
                                    Else
                                        strGatepass = strGatepass & ", NULL"
                                    End If
                                    ' This reverses the mapping in AddRowtoDataTable: the
                                    ' ChargeRate column receives Val(ChargeValue) and the
                                    ' ChargeValue column receives Val(Netvalue). A blank ChargeOn
                                    ' becomes 0.
                                    strGatepass = strGatepass & ",  " & Val(DsInsert.Tables(3).DefaultView(jCount).Item("ChargeValue"))
                                    strGatepass = strGatepass & ",  " & IIf(DsInsert.Tables(3).DefaultView(jCount).Item("ChargeOn") <> "", Val(DsInsert.Tables(3).DefaultView(jCount).Item("ChargeOn")), "0")
                                    strGatepass = strGatepass & ",  " & Val(DsInsert.Tables(3).DefaultView(jCount).Item("Netvalue"))
                                    strGatepass = strGatepass & ",  " & Val(DsInsert.Tables(3).DefaultView(jCount).Item("CalcChargeRate"))
                                    strGatepass = strGatepass & ")"
                                    With ObjSqlCommand
                                        .Connection = dbConnection
                                        .CommandType = CommandType.Text
                                        .CommandText = strGatepass
                                        .Transaction = sqlTrans
                                        .ExecuteNonQuery()
                                    End With
                                Next jCount
                            End If
                            ' Table 3's filter is cleared after each line so the next line's
                            ' filter starts from the full table.
                            DsInsert.Tables(3).DefaultView.RowFilter = ""
                        End If
                    Next intRCount
                End If
            End If
            ' The commit runs only after every statement has succeeded. Any exception before this
            ' point sends control to the Catch, which rolls everything back, including the
            ' document number step.
            sqlTrans.Commit()

            InsertData = "Document Number " & dblDocumentID & " Inserted Successfully"
            ObjSqlCommand = Nothing
            sqlTrans = Nothing
            objMiscellaneous = Nothing
        Catch ex
            ' The error text is assigned and the transaction rolled back, but the throw below
            ' still runs. Callers therefore receive an ApplicationException rather than this
            ' "ERROR : " string.
            InsertData = "ERROR : " & ex.Message
            sqlTrans.Rollback()
            ObjSqlCommand = Nothing
            sqlTrans = Nothing
            objMiscellaneous = Nothing
        End Try

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Inside the caller's transaction, marks one inquiry line as 'Quotation'. It then reads the
    ''' lines of the same inquiry whose status is still something else, and when at least one such
    ''' line exists, it sets the inquiry header's status to 'Quotation'. Errors are re-thrown, so
    ''' the caller's Catch rolls back.
    ''' </summary>
    Private Sub UpdateInquiry(ByVal pstrInquiryID As String, ByVal pstrProductID As String, ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction)
        Dim objSqlCommand As New SqlCommand
        Dim objDestSystemDocs As New dsMiscelleanous
        Dim OdbcDataAdapter As New SqlDataAdapter
        Dim dsFillCombo As New System.Data.DataSet
        Dim ex As Exception = Nothing
        Try
            Dim strSql As String
            AddParameter(objSqlCommand, "@InquiryID", pstrInquiryID)
            AddParameter(objSqlCommand, "@ProductID", pstrProductID)
            ' The line is matched by both inquiry ID and product ID. If the same product appears
            ' twice on the inquiry, both of those lines change.
            strSql = " Update PurchaseInquiryProduct set Status = 'Quotation'"
            strSql = strSql & " WHERE PurchaseInquiryProduct.PurchaseInquiryID = @InquiryID"
            strSql = strSql & " AND PurchaseInquiryProduct.ProductID = @ProductID"
            With objSqlCommand
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = sqltrans
                .ExecuteNonQuery()
            End With
            strSql = "SELECT     Status "
            strSql = strSql & " FROM PurchaseInquiryProduct "
            strSql = strSql & " WHERE PurchaseInquiryID = @InquiryID"
            strSql = strSql & " AND Status <> 'Quotation'"
            ' The SELECT reuses the command, whose Transaction is still set from the UPDATE above;
            ' SqlClient requires this on a connection inside a transaction. Running in the same
            ' transaction, the query also sees the line status just changed.
            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                OdbcDataAdapter.SelectCommand = objSqlCommand
                OdbcDataAdapter.Fill(dsFillCombo, "PurchaseInquiry")
            End If
            ' Fill creates the table even when no rows come back, so Tables(0) always exists here.
            ' A count above zero means some line of the inquiry still has a status other than
            ' 'Quotation'.
            If dsFillCombo.Tables(0).DefaultView.Count > 0 Then
                strSql = "UPDATE PurchaseInquiry SET Status='Quotation' WHERE PurchaseInquiryID=@InquiryID"
                With objSqlCommand
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With
            End If
        Catch ex
        End Try

        objSqlCommand = Nothing
        ' sqltrans is a ByVal copy of the reference. Setting it to Nothing leaves the caller's
        ' transaction untouched, and the caller still commits or rolls back.
        sqltrans = Nothing
        objDestSystemDocs = Nothing
        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Sub

    ''' <summary>
    ''' Rewrites an existing quotation in one transaction. It updates the Document and Quotation
    ''' header, removes each existing line and its charges, re-inserts lines and charges from
    ''' "Details" and "Charges" with new IDs, and then runs two caret-separated lists of extra
    ''' statements. The tables read are 0 (header), "QuotationProduct", "Details" and "Charges". On
    ''' success it returns "Document Number &lt;strQuotationNo&gt; Updated Successfully".
    ''' </summary>
    Public Function UpdateData(ByVal DsUpdate As DataSet, ByVal strDocumentNo As String, ByVal strQuotationNo As String, ByVal gstrLocCode As String, ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrFinanialYearid As String, ByVal gstrUserName As String, ByVal gstrFinanialYear As String, ByVal gstrIsHOF As String, ByVal StrQuotationID As String, ByVal strDeleteRow1 As String, ByVal strDeleteRow2 As String) As String
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objMISDocs As New dsMiscelleanous
        Dim strQuotationNumber As String
        Dim strDocumentNumber As String
        Dim DrRow As DataRow
        Dim ObjSqlCommand As New SqlCommand
        Dim objOdbcDataAdapter As New SqlDataAdapter
        Dim DsValidate As New DataSet
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim sqlTrans As SqlTransaction = dbConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim ex As Exception = Nothing
        Dim DrRowItem As DataRow
        Dim strItemText() As String
        Dim strPOId As String
        Dim strPurchaseInwardItemChargeID As String
        Dim strComments As String
        Dim i As Integer

        Try
            strDocumentNumber = ""
            strDocumentNumber = Trim(strDocumentNo)
            strQuotationNumber = ""
            strQuotationNumber = Trim(strQuotationNo)
            For Each DrRow In DsUpdate.Tables(0).Rows
                ObjSqlCommand.Parameters.Clear()
                AddParameter(ObjSqlCommand, "@UserName", gstrUserName)
                AddParameter(ObjSqlCommand, "@QuotationNo", strQuotationNo)
                AddParameter(ObjSqlCommand, "@CompanyID", DrRow.Item("CompanyID"))
                AddParameter(ObjSqlCommand, "@LocationID", DrRow.Item("LocationID"))
                AddParameter(ObjSqlCommand, "@LOBID", DrRow.Item("LOBID"))
                AddParameter(ObjSqlCommand, "@YearID", DrRow.Item("YearID"))
                AddParameter(ObjSqlCommand, "@DocumentID", strDocumentNumber)
                AddParameter(ObjSqlCommand, "@QuotationID", StrQuotationID)
                ' The Document row is found by user document number, company, location, LOB, year,
                ' type QTN and DocumentID equal to the trimmed strDocumentNo. If none matches,
                ' nothing is updated and no error is raised.
                strComments = " UPDATE Document SET DocumentDate = '" & CDate(DrRow.Item("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                strComments = strComments & ", PreparedBy = @UserName"
                strComments = strComments & ", ApprovedBy = @UserName"
                strComments = strComments & ", IssuedBy = @UserName"
                strComments = strComments & " WHERE UserDocumentNumber = @QuotationNo"
                strComments = strComments & " and CompanyID = @CompanyID"
                strComments = strComments & " and LocationID = @LocationID"
                strComments = strComments & " and LOBID = @LOBID"
                strComments = strComments & " and YearID = @YearID"
                strComments = strComments & " and  DocumentType = 'QTN'"
                strComments = strComments & " and Document.DocumentID = @DocumentID"
                With ObjSqlCommand
                    .Connection = dbConnection
                    .CommandType = CommandType.Text
                    .CommandText = strComments
                    .Transaction = sqlTrans
                    .ExecuteNonQuery()
                End With

                ' The same empty-value rules as InsertData apply: gConstMinimumDate becomes Null,
                ' and text is trimmed, has its apostrophes doubled, and becomes Null when blank.
                ' The quotation's Status is not changed here.
                strComments = " UPDATE Quotation SET ValidUptoDate = " & IIf(DrRow.Item("ValidUptoDate") <> gConstMinimumDate, "'" & CDate(DrRow.Item("ValidUptoDate")).ToString("MM/dd/yyyy") & "'", "Null")
                strComments = strComments & ", ReferenceNumber = " & IIf(Trim(DrRow.Item("ReferenceNumber")) <> "", "'" & Trim(Replace(DrRow.Item("ReferenceNumber"), "'", "''")) & "'", "Null")
                strComments = strComments & ", ReferenceDate = " & IIf(DrRow.Item("ReferenceDate") <> gConstMinimumDate, "'" & CDate(DrRow.Item("ReferenceDate")).ToString("MM/dd/yyyy") & "'", "Null")
                strComments = strComments & ", PaymentTerms = " & IIf(Trim(DrRow.Item("PaymentTerms")) <> "", "'" & Trim(Replace(DrRow.Item("PaymentTerms"), "'", "''")) & "'", "Null")
                strComments = strComments & ", DeliveryInstructions = " & IIf(Trim(DrRow.Item("DeliveryInstructions")) <> "", "'" & Trim(Replace(DrRow.Item("DeliveryInstructions"), "'", "''")) & "'", "Null")
                strComments = strComments & ", SpecialInstructions = " & IIf(Trim(DrRow.Item("SpecialInstructions")) <> "", "'" & Trim(Replace(DrRow.Item("SpecialInstructions"), "'", "''")) & "'", "Null")
                strComments = strComments & ", FreeOnRoad = " & IIf(Trim(DrRow.Item("FreeOnRoad")) <> "", "'" & Trim(Replace(DrRow.Item("FreeOnRoad"), "'", "''")) & "'", "Null")
                strComments = strComments & " WHERE Quotation.QuotationID = @QuotationID"
                With ObjSqlCommand
                    .Connection = dbConnection
                    .CommandType = CommandType.Text
                    .CommandText = strComments
                    .Transaction = sqlTrans
                    .ExecuteNonQuery()
                End With

            Next
            ObjSqlCommand.Parameters.Clear()
            AddParameter(ObjSqlCommand, "@QuotationID", StrQuotationID)
            ' This map is read before any line is deleted. For each line of this quotation that
            ' came from an inquiry, it pairs the QuotationProductID with the matching inquiry
            ' line's PurchaseInquiryProductID, joined on inquiry ID and product ID.
            strComments = "SELECT cast(QuotationProduct.QuotationProductID as varchar(50)) as QuotationProductID ,cast(PurchaseInquiryProduct.PurchaseInquiryProductID as varchar(50)) as PurchaseInquiryProductID "
            strComments = strComments & " FROM QuotationProduct INNER JOIN PurchaseInquiryProduct"
            strComments = strComments & " ON QuotationProduct.PurchaseInquiryID = PurchaseInquiryProduct.PurchaseInquiryID"
            strComments = strComments & " AND QuotationProduct.ProductID = PurchaseInquiryProduct.ProductID"
            strComments = strComments & " WHERE QuotationProduct.QuotationID =@QuotationID"
            strComments = strComments & " AND QuotationProduct.PurchaseInquiryID IS NOT Null"
            With ObjSqlCommand
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strComments
            End With
            If IsNothing(ObjSqlCommand.Connection) = False Then
                objOdbcDataAdapter.SelectCommand = ObjSqlCommand
                objOdbcDataAdapter.Fill(DsValidate)
            End If

            If DsUpdate.Tables("QuotationProduct").Rows.Count = 0 = False Then
                For Each DrRowItem In DsUpdate.Tables("QuotationProduct").Rows
                    If DsValidate.Tables(0).Rows.Count > 0 Then
                        ' For a line that already exists (non-blank QuotationProductID), the
                        ' linked inquiry line goes back to 'New' before the quotation line is
                        ' deleted. Rows added in the grid have a blank ID and skip both the reset
                        ' and the delete.
                        If DrRowItem.Item("QuotationProductID") <> "" Then
                            DsValidate.Tables(0).DefaultView.RowFilter = "QuotationProductID='" & DrRowItem.Item("QuotationProductID") & "'"
                            If DsValidate.Tables(0).DefaultView.Count > 0 Then
                                ObjSqlCommand.Parameters.Clear()
                                AddParameter(ObjSqlCommand, "@PurchaseInquiryProductID", DsValidate.Tables(0).DefaultView(0).Item("PurchaseInquiryProductID"))
                                strComments = "UPDATE PurchaseInquiryProduct SET Status ='New'"
                                strComments = strComments & " WHERE PurchaseInquiryProductID =@PurchaseInquiryProductID"
                                With ObjSqlCommand
                                    .Connection = dbConnection
                                    .CommandType = CommandType.Text
                                    .CommandText = strComments
                                    .Transaction = sqlTrans
                                    .ExecuteNonQuery()
                                End With
                            End If
                        End If
                    End If
                    If DrRowItem.Item("QuotationProductID") <> "" Then
                        ObjSqlCommand.Parameters.Clear()
                        AddParameter(ObjSqlCommand, "@QuotationProductID", DrRowItem.Item("QuotationProductID"))
                        ' Charges are deleted before their line because they refer to its
                        ' QuotationProductID. Both deletes use the same parameter.
                        strComments = " Delete from QuotationProductCharge where "
                        strComments = strComments & " QuotationProductCharge.QuotationProductID = @QuotationProductID"
                        With ObjSqlCommand
                            .Connection = dbConnection
                            .CommandType = CommandType.Text
                            .CommandText = strComments
                            .Transaction = sqlTrans
                            .ExecuteNonQuery()
                        End With
                        strComments = " Delete from QuotationProduct where "
                        strComments = strComments & " QuotationProduct.QuotationProductID = @QuotationProductID"
                        With ObjSqlCommand
                            .Connection = dbConnection
                            .CommandType = CommandType.Text
                            .CommandText = strComments
                            .Transaction = sqlTrans
                            .ExecuteNonQuery()
                        End With
                    End If
                    ' Re-insertion takes the Details rows for this product, and for this standard
                    ' when one is set. The first matching row supplies quantity, lead time and
                    ' form. When nothing matches, no new line is inserted, so that product stays
                    ' deleted.
                    If DsUpdate.Tables("Details").Rows.Count > 0 Then
                        If DrRowItem.Item("StandardID") <> "" Then
                            DsUpdate.Tables("Details").DefaultView.RowFilter = ""
                            DsUpdate.Tables("Details").DefaultView.RowFilter = " ProductID = '" & DrRowItem.Item("ProductID") & "' And StandardID = '" & DrRowItem.Item("StandardID") & "'"
                        Else
                            DsUpdate.Tables("Details").DefaultView.RowFilter = ""
                            DsUpdate.Tables("Details").DefaultView.RowFilter = "ProductID='" & DrRowItem.Item("ProductID") & "'"
                        End If
                        If DsUpdate.Tables("Details").DefaultView.Count > 0 Then
                            ' A new QuotationProductID is drawn on every save, so a line's ID
                            ' changes each time the quotation is updated.
                            strPOId = objMISDocs.GetNewID(dbConnection, sqlTrans)
                            ObjSqlCommand.Parameters.Clear()
                            AddParameter(ObjSqlCommand, "@QuotationID", StrQuotationID)
                            AddParameter(ObjSqlCommand, "@PurchaseInquiryID", DrRowItem.Item("PurchaseInquiryID"))
                            AddParameter(ObjSqlCommand, "@ProductID", DrRowItem.Item("ProductID"))
                            AddParameter(ObjSqlCommand, "@StandardID", DrRowItem.Item("StandardID"))
                            AddParameter(ObjSqlCommand, "@LeadTime", DsUpdate.Tables("Details").DefaultView(0).Item("LeadTime"))
                            AddParameter(ObjSqlCommand, "@FormID", DsUpdate.Tables("Details").DefaultView(0).Item("FormID"))
                            AddParameter(ObjSqlCommand, "@CurrencyID", DrRowItem.Item("CurrencyID"))
                            strComments = " INSERT INTO [QuotationProduct]([QuotationProductID], [QuotationID]," & _
                                " [PurchaseInquiryID], [ProductID], [StandardID], [Qauntity], [LeadTime], [BasicPrice], [FormID],[CurrencyID]," & _
                                " [ExchangeRate], [Per], [LandedCost], [Status]) VALUES("
                            strComments = strComments & "  '" & strPOId & "'"
                            strComments = strComments & ",  @QuotationID"
                            strComments = strComments & ",  @PurchaseInquiryID"
                            strComments = strComments & ",  @ProductID"
                            ' A StandardID other than an empty string is sent as a parameter. An
                            ' empty StandardID is stored as NULL, as in InsertData.
                            strComments = strComments & ",  " & IIf(DrRowItem.Item("StandardID") <> "", "@StandardID", "NULL")
                            If Val(DsUpdate.Tables("Details").DefaultView(0).Item("Quantity")) > 0 Then
                                strComments = strComments & ", " & Val(DsUpdate.Tables("Details").DefaultView(0).Item("Quantity")) & ""
                            Else
                                strComments = strComments & ", Null"
                            End If
                            If IsDBNull(DsUpdate.Tables("Details").DefaultView(0).Item("LeadTime")) = False Then
                                If Val(DsUpdate.Tables("Details").DefaultView(0).Item("LeadTime")) > 0 Then
                                    strComments = strComments & ", @LeadTime"
                                Else
                                    strComments = strComments & ",  Null"
                                End If
                            Else
                                strComments = strComments & ",  Null"
                            End If
                            strComments = strComments & ",  " & Val(DrRowItem.Item("BasicPrice"))
                            ' Appending "" turns a DBNull FormID into an empty string before Trim.
                            ' A blank form is stored as Null, and any other value is sent as the
                            ' @FormID parameter.
                            strComments = strComments & ",  " & IIf(Trim(DsUpdate.Tables("Details").DefaultView(0).Item("FormID") & "") <> "", "@FormID", "Null")
                            strComments = strComments & ",  @CurrencyID, 1 "
                            strComments = strComments & ",  1"
                            ' As in InsertData, LandedCost is stored per unit: the line total
                            ' divided by the detail quantity, so 500 over 4 stores 125.
                            strComments = strComments & ",  " & Val(DrRowItem.Item("LandedCost")) / Val(DsUpdate.Tables("Details").DefaultView(0).Item("Quantity")) & ""
                            strComments = strComments & ", 'New')"

                            With ObjSqlCommand
                                .Connection = dbConnection
                                .CommandType = CommandType.Text
                                .CommandText = strComments
                                .Transaction = sqlTrans
                                .ExecuteNonQuery()
                            End With

                        End If
                        ' Charges are filtered the same way as Details. Each gets a new ID linked
                        ' to strPOId, and unlike InsertData, the values go in as parameters
                        ' without Val. The ChargeValue column of the grid goes to ChargeRate, and
                        ' Netvalue goes to the ChargeValue column.
                        If DsUpdate.Tables("Charges").Rows.Count > 0 Then
                            If DrRowItem.Item("StandardID") <> "" Then
                                DsUpdate.Tables("Charges").DefaultView.RowFilter = ""
                                DsUpdate.Tables("Charges").DefaultView.RowFilter = " ProductID = '" & DrRowItem.Item("ProductID") & "' And StandardID = '" & DrRowItem.Item("StandardID") & "'"
                            Else
                                DsUpdate.Tables("Charges").DefaultView.RowFilter = ""
                                DsUpdate.Tables("Charges").DefaultView.RowFilter = "ProductID='" & DrRowItem.Item("ProductID") & "'"
                            End If
                            If DsUpdate.Tables("Charges").DefaultView.Count > 0 Then
                                For iCount As Integer = 0 To DsUpdate.Tables("Charges").DefaultView.Count - 1
                                    strPurchaseInwardItemChargeID = objMISDocs.GetNewID(dbConnection, sqlTrans)
                                    ObjSqlCommand.Parameters.Clear()
                                    AddParameter(ObjSqlCommand, "@ChargeID", DsUpdate.Tables("Charges").DefaultView(iCount).Item("ChargeID"))
                                    AddParameter(ObjSqlCommand, "@SrNo", DsUpdate.Tables("Charges").DefaultView(iCount).Item("Sr_no"))
                                    AddParameter(ObjSqlCommand, "@ChargePosition", DsUpdate.Tables("Charges").DefaultView(iCount).Item("ChargePosition"))
                                    AddParameter(ObjSqlCommand, "@FormulaID", DsUpdate.Tables("Charges").DefaultView(iCount).Item("FormulaID"))
                                    AddParameter(ObjSqlCommand, "@ChargeValue", DsUpdate.Tables("Charges").DefaultView(iCount).Item("ChargeValue"))
                                    AddParameter(ObjSqlCommand, "@ChargeOn", DsUpdate.Tables("Charges").DefaultView(iCount).Item("ChargeOn"))
                                    AddParameter(ObjSqlCommand, "@Netvalue", DsUpdate.Tables("Charges").DefaultView(iCount).Item("Netvalue"))
                                    AddParameter(ObjSqlCommand, "@CalcChargeRate", DsUpdate.Tables("Charges").DefaultView(iCount).Item("CalcChargeRate"))
                                    strComments = " INSERT INTO [QuotationProductCharge]([QuotationProductChargeID]," & _
                                        " [QuotationProductID], [PurchaseChargeID], [Sr_No], [PurchaseChargePosition], [PurchaseChargeFormulaID]," & _
                                        " [ChargeRate], [ChargeOn], [ChargeValue], [CalcChargeRate]) VALUES("
                                    strComments = strComments & "  '" & strPurchaseInwardItemChargeID & "'"
                                    strComments = strComments & ",  '" & strPOId & "'"
                                    strComments = strComments & ",  " & IIf(IsDBNull(DsUpdate.Tables("Charges").DefaultView(iCount).Item("ChargeID")) = False, "@ChargeID", "Null")
                                    strComments = strComments & ",  " & IIf(DsUpdate.Tables("Charges").DefaultView(iCount).Item("Sr_no") <> "", "@SrNo", "0")
                                    If IsDBNull(DsUpdate.Tables("Charges").DefaultView(iCount).Item("ChargePosition")) = False Then
                                        ' A ChargePosition that is DBNull or an empty string is
                                        ' stored as 0. Any other value is sent as the
                                        ' @ChargePosition parameter.
                                        strComments = strComments & ",  " & IIf(DsUpdate.Tables("Charges").DefaultView(iCount).Item("ChargePosition") <> "", "@ChargePosition", 0)
                                    Else
                                        strComments = strComments & ",  " & 0
                                    End If
                                    If IsDBNull(DsUpdate.Tables("Charges").DefaultView(iCount).Item("FormulaID")) = False Then
                                        strComments = strComments & ", " & IIf(Not (DsUpdate.Tables("Charges").DefaultView(iCount).Item("FormulaID") = ""), "@FormulaID", "Null")
                                    Else
                                        strComments = strComments & ", NULL"
                                    End If
                                    strComments = strComments & ",  @ChargeValue"
                                    strComments = strComments & ",  @ChargeOn"
                                    strComments = strComments & ",  @Netvalue"
                                    strComments = strComments & ",  @CalcChargeRate"
                                    strComments = strComments & ")"
                                    With ObjSqlCommand
                                        .Connection = dbConnection
                                        .CommandType = CommandType.Text
                                        .CommandText = strComments
                                        .Transaction = sqlTrans
                                        .ExecuteNonQuery()
                                    End With
                                Next iCount
                            End If
                        End If
                    End If

                Next
            End If
            ' strDeleteRow2 and then strDeleteRow1 hold SQL statements separated by "^", each run
            ' as written inside the transaction. The loop stops at UBound - 1, so every statement
            ' must be followed by a caret: "A^B^" splits into A, B and an empty part and runs A
            ' and B, while "A^B" runs only A.
            If Trim(strDeleteRow2) <> "" Then
                strItemText = Split(Trim(strDeleteRow2), "^")
                For i = LBound(strItemText) To UBound(strItemText) - 1
                    With ObjSqlCommand
                        .Connection = dbConnection
                        .CommandType = CommandType.Text
                        .CommandText = Trim(strItemText(i))
                        .Transaction = sqlTrans
                        .ExecuteNonQuery()
                    End With
                Next i
            End If
            If Trim(strDeleteRow1) <> "" Then
                strItemText = Split(Trim(strDeleteRow1), "^")
                For i = LBound(strItemText) To UBound(strItemText) - 1
                    With ObjSqlCommand
                        .Connection = dbConnection
                        .CommandType = CommandType.Text
                        .CommandText = Trim(strItemText(i))
                        .Transaction = sqlTrans
                        .ExecuteNonQuery()
                    End With
                Next i
            End If
            ' Header updates, line replacement and the extra statements all become permanent
            ' together here. A failure anywhere earlier rolls all of them back.
            sqlTrans.Commit()
            UpdateData = "Document Number " & strQuotationNo & " Updated Successfully"
            ObjSqlCommand = Nothing
            sqlTrans = Nothing
            objMISDocs = Nothing
        Catch ex
            ' As in InsertData, the error text is assigned but the exception is still re-thrown
            ' below, so callers receive an ApplicationException.
            UpdateData = "ERROR : " & ex.Message
            sqlTrans.Rollback()
            ObjSqlCommand = Nothing
            sqlTrans = Nothing
            objMISDocs = Nothing
        End Try

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing

    End Function


    ''' <summary>
    ''' Closes a quotation in one transaction. Each row of the "Quotation" table in DsStatusUpdate
    ''' closes that QuotationProduct line, matched by ID and product, and then the quotation header
    ''' itself is set to 'Closed'. On success it returns "Document Closed  Successfully".
    ''' </summary>
    Public Function Doc_Status_Update(ByVal DsStatusUpdate As DataSet, ByVal strDocumentNo As String, ByVal strQuotationNo As String, ByVal gstrLocCode As String, ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrFinanialYearid As String, ByVal gstrUserName As String, ByVal gstrFinanialYear As String, ByVal gstrIsHOF As String, ByVal StrQuotationID As String) As String
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objMISDocs As New dsMiscelleanous
        Dim DrRow As DataRow
        Dim ObjSqlCommand As New SqlCommand
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim sqlTrans As SqlTransaction = dbConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim ex As Exception = Nothing

        Try
            Dim strSql As String
            If DsStatusUpdate.Tables("Quotation").Rows.Count = 0 = False Then
                For Each DrRow In DsStatusUpdate.Tables("Quotation").Rows
                    Dim strwhid As String = ""
                    strwhid = DrRow.Item("QuotationProductID")
                    ObjSqlCommand.Parameters.Clear()
                    AddParameter(ObjSqlCommand, "@ProductID", DrRow.Item("ProductID"))
                    strSql = " Update QuotationProduct set Status = 'Closed' where "
                    ' The line ID is placed as a literal inside IN ('...'). Apostrophes are
                    ' replaced with spaces and the result trimmed, so the value cannot end the
                    ' literal early. Each statement closes a single line.
                    strSql = strSql & " QuotationProduct.QuotationProductID in ('" & Trim(Replace(DrRow.Item("QuotationProductID"), "'", " ")) & "') "
                    strSql = strSql & "And QuotationProduct.ProductID =  @ProductID"
                    With ObjSqlCommand
                        .Connection = dbConnection
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Transaction = sqlTrans
                        .ExecuteNonQuery()
                    End With
                Next
            End If
            ObjSqlCommand.Parameters.Clear()
            AddParameter(ObjSqlCommand, "@QuotationID", StrQuotationID)
            ' The header is closed even when the dataset has no line rows. With no lines listed,
            ' only Quotation.Status changes.
            strSql = " Update Quotation set Status = 'Closed' where "
            strSql = strSql & " Quotation.QuotationID = @QuotationID"
            With ObjSqlCommand
                .Connection = dbConnection
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = sqlTrans
                .ExecuteNonQuery()
            End With

            sqlTrans.Commit()
            Doc_Status_Update = "Document Closed  Successfully"
            ObjSqlCommand = Nothing
            sqlTrans = Nothing
            objMISDocs = Nothing
        Catch ex
            Doc_Status_Update = "ERROR : " & ex.Message
            sqlTrans.Rollback()
            ObjSqlCommand = Nothing
            sqlTrans = Nothing
            objMISDocs = Nothing
        End Try
        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing

    End Function

    ''' <summary>
    ''' Returns True only when the quotation ID is non-blank and no PurchaseOrderProduct row
    ''' referring to it has a status other than 'Closed'. For example, two order lines with statuses
    ''' Closed and Open give a count of 1, so the result is False.
    ''' </summary>
    Public Function canEdit(ByVal pstrQuotationID As String) As Boolean
        Dim dsTemp As New DataSet
        Dim objOleDbDataAdapter As New SqlDataAdapter
        Dim objSqlCommand As New SqlCommand
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim dbConnection As SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim ex As Exception = Nothing

        Dim objMiscellaneous As New dsMiscelleanous
        Dim strSQL As String
        Try
            ' A blank or whitespace-only ID returns False without querying the database.
            If Trim(pstrQuotationID) = "" Then
                canEdit = False
            Else
                canEdit = True
                AddParameter(objSqlCommand, "@QuotationID", Trim(pstrQuotationID))
                strSQL = "SELECT count(*) FROM PurchaseOrderProduct"
                strSQL = strSQL & " WHERE QuotationID=@QuotationID"
                strSQL = strSQL & " And Status <> 'Closed'"

                With objSqlCommand
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = dbConnection
                End With
                If IsNothing(objSqlCommand.Connection) = False Then
                    objOleDbDataAdapter.SelectCommand = objSqlCommand
                    objOleDbDataAdapter.Fill(dsTemp, "DocDate")
                End If
                ' COUNT(*) always returns exactly one row, so on success this check holds, and
                ' Item(0) is the number of order lines that are not closed.
                If (dsTemp.Tables(0).Rows.Count > 0) Then
                    If (dsTemp.Tables(0).Rows(0).Item(0) > 0) Then canEdit = False
                End If
            End If
        Catch ex

        End Try
        dsTemp = Nothing
        objOleDbDataAdapter = Nothing
        objSqlCommand = Nothing

        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If ex Is Nothing = False Then
            Throw New System.ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing

    End Function

    ''' <summary>
    ''' Every parameter in this class goes through this helper. Nothing and DBNull are replaced with
    ''' an empty string, so SQL never receives NULL through a parameter, and the SQL builders write
    ''' a literal Null into the text when they need one. AddWithValue infers the parameter type from
    ''' the value's .NET type, so strings are sent as NVarChar.
    ''' </summary>
    Private Sub AddParameter(ByVal objCommand As SqlCommand, ByVal strName As String, ByVal objValue As Object)
        If objValue Is Nothing OrElse IsDBNull(objValue) Then
            objValue = ""
        End If
        objCommand.Parameters.AddWithValue(strName, objValue)
    End Sub

End Class
