' Reads purchase-order reference data from SQL Server: suppliers, products and their standards,
' the lookup tables an order screen loads together, the latest counter document date, and who
' prepared a document. Every method follows one pattern. It gets a connection from
' DataBaseAccessSystem, builds parameterised SQL text, and either fills named tables of a new
' DataSet or reads one scalar, then closes the connection. Errors are caught into a local, cleanup
' runs, and the error is then rethrown as an ApplicationException. The "Show All" row that GetData
' adds to its SupplierType table is the same value getSupplier treats as no filter.
Imports System.Data.SqlClient
Imports System
Imports System.Data.SqlTypes

Partial Public Class dsPurchaseOrder

    ''' <summary>
    ''' Returns approved suppliers, sorted by name, in a table named Vendor. Passing "Show All"
    ''' returns every approved supplier. Any other value filters on that exact supplier type, and
    ''' that includes Nothing: VB compares Nothing as an empty string, so it filters on SupplierType
    ''' = ''.
    ''' </summary>
    Public Function getSupplier(ByVal strSupplierType As String) As DataSet
        Dim da As New System.Data.SqlClient.SqlDataAdapter
        Dim Command As New System.Data.SqlClient.SqlCommand
        Dim dsData As New DataSet
        Dim myConnection As SqlConnection
        Dim db As New DataBaseAccessSystem
        myConnection = db.dbConnection()
        ' The exception is held here rather than thrown at once, so that the connection is closed
        ' below before the caller sees the error.
        Dim objException As Exception = Nothing
        Try
            ' IDs are cast to varchar(50) so the DataSet columns are strings, matching the String
            ' ID arguments the other methods take.
            Dim strTemp As String = " Select SupplierCode,SupplierName,cast(SupplierID as varchar(50)) as SupplierID "
            strTemp += " from comsuppmstr where Approved = 'Y' "
            If strSupplierType <> "Show All" Then
                strTemp = strTemp + " And  SupplierType = @SupplierType"
                Command.Parameters.AddWithValue("@SupplierType", If(strSupplierType, ""))
            End If
            strTemp += " Order by SupplierName"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "Vendor")
            getSupplier = dsData
        Catch Ex As Exception
            objException = Ex
        End Try
        ' This runs on both success and failure, because the Catch only records the error. Fill
        ' closes a connection it opened itself, so this step matters when the connection was
        ' already open.
        If myConnection.State = ConnectionState.Open Then myConnection.Close()
        myConnection = Nothing
        db = Nothing
        If Not objException Is Nothing Then
            ' The new exception carries only text from the original: its message, the class name
            ' and the failing method's name from TargetSite. The original exception object is not
            ' attached to it.
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
    ''' <summary>
    ''' Fills two tables. Product holds active products that have a ProductMaterial row, with their
    ''' purchase unit name taken from Code through POUOM. Standard holds every product-standard
    ''' pair, keyed by ProductID, so the caller can match the two tables. When strSuppApprvdProducts
    ''' is "Y", the ProductVendor inner join keeps only products with at least one vendor row.
    ''' </summary>
    Public Function GetProductList(ByVal strProductTypeID As String, ByVal strSuppApprvdProducts As String) As DataSet
        Dim da As New System.Data.SqlClient.SqlDataAdapter
        Dim Command As New System.Data.SqlClient.SqlCommand
        Dim dsData As New DataSet
        Dim myConnection As SqlConnection
        Dim db As New DataBaseAccessSystem
        myConnection = db.dbConnection()
        Dim objException As Exception = Nothing
        Try
            Dim strTemp As String = " SELECT Product.Name As ProductName, cast(Product.ProductID as varchar(50)) as ProductID, "
            strTemp += "Product.Code As ProductCode, Product.OldCode,  "
            strTemp += "cast (Code.CodeID as Varchar(50)) as UnitID, Code.Name AS UnitName"
            strTemp += " ,ProductMaterial.IsStandardRequired"
            strTemp += " FROM Product INNER JOIN"
            strTemp += " Code ON Product.POUOM = Code.CodeID "
            strTemp += " INNER JOIN ProductMaterial ON Product.ProductID = ProductMaterial.ProductID"
            If strSuppApprvdProducts = "Y" Then
                strTemp += " Inner Join ProductVendor on ProductVendor.PRODUCTID =  Product.PRODUCTID"
            End If
            strTemp += " WHERE Product.IsActive = '1'"
            ' An empty string or Nothing skips the type filter, since VB compares Nothing as "".
            ' Because LIKE is used, % or _ in the value act as wildcards; for example, "%" matches
            ' every non-null type ID.
            If strProductTypeID <> "" Then
                strTemp = strTemp + "  and Product.ProductTypeID like @ProductTypeID"
                Command.Parameters.AddWithValue("@ProductTypeID", strProductTypeID)
            End If
            strTemp += " Order By Product.Name "
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "Product")



            ' The same command is reused, so @ProductTypeID stays attached even though this text
            ' never references it. The Standard rows are not limited to the products returned
            ' above.
            strTemp = " select code.name  as StandardName, cast(code.codeid as varchar(50))  as ProductStandardID,productstandard.ProductID from code, ProductStandard  "
            strTemp += " WHERE "
            strTemp += " productstandard.StandardID = Code.CodeID"
            strTemp += " ORDER BY StandardName"

            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection

                da.SelectCommand = Command
                da.Fill(dsData, "Standard")
            End With

            GetProductList = dsData
        Catch Ex As Exception
            objException = Ex
        End Try
        If myConnection.State = ConnectionState.Open Then myConnection.Close()
        myConnection = Nothing
        db = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
    Public Function GetProductStandard(ByVal strProductID As String) As DataSet

        Dim da As New System.Data.SqlClient.SqlDataAdapter
        Dim Command As New System.Data.SqlClient.SqlCommand
        Dim dsData As New DataSet
        Dim myConnection As SqlConnection
        Dim db As New DataBaseAccessSystem
        myConnection = db.dbConnection()
        Dim objException As Exception = Nothing
        Try

            Dim strTemp As String = " select code.name  as StandardName, cast(code.codeid as varchar(50))  as ProductStandardID,productstandard.ProductID from code, ProductStandard  "
            strTemp = strTemp + " WHERE ProductID = @ProductID"
            strTemp += " and productstandard.StandardID = Code.CodeID"

            strTemp += " ORDER BY StandardName"

            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
                .Parameters.AddWithValue("@ProductID", If(strProductID, ""))

                da.SelectCommand = Command
                da.Fill(dsData, "Standard")
            End With
            GetProductStandard = dsData
        Catch Ex As Exception
            objException = Ex
        End Try
        If myConnection.State = ConnectionState.Open Then myConnection.Close()
        myConnection = Nothing
        db = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing


    End Function
    ''' <summary>
    ''' Loads, into one DataSet, the lookup tables for a purchase-order screen. These are: order
    ''' definitions for the location (PODefn), all product standards, four single-setting
    ''' ComParameter queries each in its own table, product types, payment terms, transports,
    ''' currencies with the rate valid on the login date, supplier types, cost-center roots, the
    ''' print-status setting and non-company lines of business. A missing setting row leaves its
    ''' table empty rather than causing a failure.
    ''' </summary>
    Public Function GetData(ByVal strLocationID As String, ByVal dtLoginDate As Date, ByVal strCompanyID As String) As DataSet
        Dim da As New System.Data.SqlClient.SqlDataAdapter
        Dim Command As New System.Data.SqlClient.SqlCommand
        Dim dsData As New DataSet
        Dim myConnection As SqlConnection
        Dim db As New DataBaseAccessSystem
        myConnection = db.dbConnection()
        Dim objException As Exception = Nothing

        ' Used only to fill the CostCenter table through FillGroupRootElements further down.
        Dim objFA As New dsFaGLAnalysis
        Try
            Dim strTemp As String = " select Name,cast(PurchaseOrderDefinationID as varchar(50)) as  PurchaseOrderDefinationID from PurchaseOrderDefination "
            strTemp = strTemp + " WHERE LocationID=@LocationID"
            strTemp = strTemp + " order by Name "
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "PODefn")
            ' Cleared because every later query reuses this command; otherwise the stale
            ' @LocationID would travel with each of them.
            Command.Parameters.Clear()

            strTemp = " select code.name  as StandardName, cast(code.codeid as varchar(50))  as ProductStandardID,productstandard.ProductID from code, ProductStandard  "
            strTemp += " WHERE "
            strTemp += " productstandard.StandardID = Code.CodeID"

            strTemp += " ORDER BY StandardName"

            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection

                da.SelectCommand = Command
                da.Fill(dsData, "Standard")
            End With


            strTemp = ""
            ' Each setting goes into its own table, so a caller reads it from row 0 of that table
            ' and has to allow for zero rows when the parameter is not configured.
            strTemp = "Select ParamName,ParamValue From ComParameter Where ParamName in('IsPOProdTypeUnique')"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "Parameter")

            strTemp = ""
            strTemp = "Select ParamName,ParamValue From ComParameter Where ParamName in('IsPaymentTermList')"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "Parameter1")

            strTemp = ""
            strTemp = "Select ParamName,ParamValue From ComParameter Where ParamName in('MANDATORYCCINPO')"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "CCINPO")

            strTemp = "Select ParamName,ParamValue From ComParameter Where ParamName in('blnMultiLevelAnal')"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "IsMultilevelCC")

            strTemp = "select cast(producttypeid as varchar(50)) as producttypeid,name from producttype"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "producttype")

            strTemp = ""
            ' Payment terms are the Code rows whose CodeType has the code 'Payment Terms', ordered
            ' by their short code rather than by name.
            strTemp = "SELECT code.name as Payterms, code.code as code,cast(Code.CodeID as varchar(50)) as codeid FROM Code INNER JOIN CodeType ON Code.CodeTypeID = CodeType.CodeTypeID WHERE (CodeType.Code = 'Payment Terms') order by code.code"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "PayTerms")

            strTemp = " Select Code,Name,cast(TransportID as varchar(50)) as TransportID from Transport order by name"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "Transport")


            strTemp = " "
            strTemp = strTemp + " SELECT CAST(Currency.CurrencyID AS varchar(50)) AS CurrencyID, Currency.Code, CurrencyDtls.PExchangeRate, [DEFAULT]"
            ' The LEFT JOIN keeps every currency of the company even when no CurrencyDtls row
            ' covers the date; such currencies come back with a null PExchangeRate.
            strTemp = strTemp + " FROM Currency Left JOIN"
            strTemp = strTemp + " CurrencyDtls ON Currency.CurrencyID = CurrencyDtls.CurrencyId"
            ' The login date, without its time of day, is passed as a parameter. The rate row
            ' joins only when that date falls between FromDate and ToDate.
            strTemp = strTemp + " AND (@LoginDate between FromDate and ToDate)"
            strTemp = strTemp + " WHERE (Currency.CompanyID = @CompanyID) "
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                ' For example, a login at 14:30 is sent as midnight of that day. It therefore
                ' still falls inside a range whose ToDate is that same midnight.
                .Parameters.AddWithValue("@LoginDate", dtLoginDate.Date)
                da.SelectCommand = Command
                da.Fill(dsData, "Currency")
            End With
            ' Cleared before the command is handed to the remaining queries in this method and to
            ' FillGroupRootElements; the queries written here take no parameters.
            Command.Parameters.Clear()

            strTemp = " select LookUpData,DataDesc from comlookup where lookuptype ='PartyType' order by DataDesc"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "SupplierType")

            ' A "Show All" row, with that text in both columns, is inserted at index 0 ahead of
            ' the ordered comlookup rows. getSupplier recognises this value and drops its
            ' supplier-type filter. The row exists only in the DataSet, not in comlookup.
            Dim dr As DataRow
            dr = dsData.Tables("SupplierType").NewRow()
            dr("LookUpData") = "Show All"
            dr("DataDesc") = "Show All"
            dsData.Tables("SupplierType").Rows.InsertAt(dr, 0)

            ' Hands over the shared command, adapter and DataSet with the code "CC" and the target
            ' table CostCenter. The queries after this call set CommandText and Connection again,
            ' so they do not depend on what the call leaves in the command.
            objFA.FillGroupRootElements(Command, "CC", da, dsData, "CostCenter")

            ' Selects every column of that one setting into the Print table.
            strTemp = " select * from comParameter where ParamName ='AllowPOPrintOFStatus'"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "Print")

            strTemp = " select Cast(LOBID as varchar(50)) as LOBID, LOBNAME  from comlineofbusiness where isCompanylob='N'"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
            End With
            da.SelectCommand = Command
            da.Fill(dsData, "LOB")


        Catch Ex As Exception
            objException = Ex
        End Try
        ' Assigned outside the Try, so the return value is set even after a failure. Because of
        ' the rethrow below, though, a caller receives the DataSet only when every fill succeeded.
        GetData = dsData
        If myConnection.State = ConnectionState.Open Then myConnection.Close()
        myConnection = Nothing
        db = Nothing
        objFA = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function
    ''' <summary>
    ''' Returns the latest DocumentDate among the Counters rows for the company and location. MAX
    ''' always yields exactly one row, so when no counters match, that row's DocumentDate is DBNull.
    ''' No table name is given, so Fill names the table "Table".
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim da As New System.Data.SqlClient.SqlDataAdapter
        Dim Command As New System.Data.SqlClient.SqlCommand
        Dim dsData As New DataSet
        Dim myConnection As SqlConnection
        Dim db As New DataBaseAccessSystem
        myConnection = db.dbConnection()
        Dim objException As Exception = Nothing
        Dim strTemp As String
        Try

            strTemp = " Select max(DocumentDate) as DocumentDate from Counters where"
            strTemp = strTemp & " Counters.CompanyID = @CompanyID"
            strTemp = strTemp & " And Counters.LocationID = @LocationID"
            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If Not IsNothing(Command.Connection) Then
                da.SelectCommand = Command
                da.Fill(dsData)
            End If
            GetDocDat = dsData
            ' Clearing these locals does not affect the result, because the return value already
            ' refers to the same DataSet object.
            dsData = Nothing
            da = Nothing
        Catch Ex As Exception
            objException = Ex
        End Try
        Command = Nothing
        If myConnection.State = ConnectionState.Open Then myConnection.Close()
        myConnection = Nothing
        db = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing


    End Function
    ''' <summary>
    ''' Returns the Preparedby value of one Document row as text. It returns an empty string when no
    ''' row matches or the column is null, because Convert.ToString turns both Nothing and DBNull
    ''' into an empty string.
    ''' </summary>
    Public Function CreatedBy(ByVal StrDocumentID As String) As String
        Dim dsmisc As New dsMiscelleanous
        Dim da As New System.Data.SqlClient.SqlDataAdapter
        Dim Command As New System.Data.SqlClient.SqlCommand
        Dim dsData As New DataSet
        Dim myConnection As SqlConnection
        Dim db As New DataBaseAccessSystem
        myConnection = db.dbConnection()
        Dim objException As Exception = Nothing
        Try
            Dim strTemp As String = " Select Preparedby from Document where DocumentID =@DocumentID  "

            With Command
                .CommandType = System.Data.CommandType.Text
                .CommandText = strTemp
                .Connection = myConnection
                .Parameters.AddWithValue("@DocumentID", If(StrDocumentID, ""))

                ' Unlike Fill, ExecuteScalar does not open the connection itself, so this call
                ' depends on dbConnection returning a connection that is already open.
                CreatedBy = Convert.ToString(.ExecuteScalar())
            End With
            If IsNothing(CreatedBy) Then
                CreatedBy = ""
            End If
        Catch Ex As Exception
            objException = Ex
        End Try
        If myConnection.State = ConnectionState.Open Then myConnection.Close()
        myConnection = Nothing
        db = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

End Class
