Imports System.Data.SqlClient
''' <summary>
''' Data access for purchase indents, which are 'PIN' documents. Each public method builds its own
''' DataBaseAccessSystem connection, SqlCommand and adapter, and the class keeps no fields between
''' calls. Read methods return DataSets with fixed table names. Write methods run every statement on
''' one connection inside a single ReadCommitted transaction and return a status message. Every
''' method handles a failure the same way: it records the exception, closes the connection, then
''' throws an ApplicationException.
''' </summary>
Public Class dsPurchaseIndent
    ''' <summary>
    ''' Builds the dataset for a new indent. It returns ProductType rows (all of them, or the one
    ''' matching StrProductTypeId) and the PIN counter date for the company and location. It adds
    ''' three empty tables whose columns match what OpenIndentOrder fills for an existing indent,
    ''' plus a CostCenter table filled through dsFaGLAnalysis. strCompanyID and StrLocationID filter
    ''' only the counter query.
    ''' </summary>
    Public Function GetData(ByVal strCompanyID As String, ByVal StrLocationID As String, Optional ByVal StrProductTypeId As String = "") As DataSet
        Dim dsData As New DataSet
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim strSqlQueryString As String
        Dim mobjDataBase As New DataBaseAccessSystem
        ' The connection is used as dbConnection returns it. Fill opens a closed connection for
        ' each call and closes it again, and it leaves an already open one open, so the state
        ' check at the end covers both cases.
        Dim mobjSqlConn As SqlConnection = mobjDataBase.dbConnection
        Dim mobjException As Exception = Nothing
        Dim DsCombo As dsFaGLAnalysis = New dsFaGLAnalysis
        Try
            strSqlQueryString = " select Name,cast(ProductTypeID as varchar(50)) as ProductTypeID from producttype "
            ' A blank or whitespace-only id leaves the WHERE off and returns every product type.
            ' Trim of Nothing gives an empty string, so Nothing behaves the same way.
            If Trim(StrProductTypeId) <> "" Then
                strSqlQueryString = strSqlQueryString & " WHERE ProductTypeId=@ProductTypeId"
            End If
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                ' One command object is reused for every query below. Each block resets its text,
                ' and the blocks that bind parameters first clear those left by the previous
                ' query.
                .Parameters.Clear()
                ' The parameter is added even when no WHERE clause was appended; the server then
                ' receives it unused. If() turns Nothing into an empty string, so the parameter
                ' always carries a value.
                .Parameters.AddWithValue("@ProductTypeId", If(StrProductTypeId, ""))
            End With
            ' The fill is skipped when the command has no connection, and the ProductType table is
            ' then absent from the dataset.
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(dsData, "ProductType")
            End If

            ' Reads the stored document date of the 'PIN' counter for this company and location.
            ' GetDocDate runs the same query on its own but returns the first value as a Date
            ' instead of a table.
            strSqlQueryString = " Select DocumentDate from Counters where DocumentType = 'PIN'"
            strSqlQueryString = strSqlQueryString & " And Counters.CompanyID = @CompanyID"
            strSqlQueryString = strSqlQueryString & " And Counters.LocationID = @LocationID"
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(StrLocationID, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(dsData, "DocumentDate")
            End If

            ' TOP 0 returns typed columns but no rows. GridData therefore gets the same columns
            ' and types as OpenIndentOrder's IndentDetails table, minus PurchaseIndentProductID,
            ' and 'from Code' only supplies a FROM clause.
            strSqlQueryString = "Select top 0 cast(NULL as varchar(50)) as ProductTypeID,Cast(NULL as Varchar(500)) as ProductType,Cast(NULL as varchar(50)) as ProductID, Cast(NULL as Varchar(500)) as ProductCode, "
            strSqlQueryString = strSqlQueryString & " Cast(NULL as Varchar(500)) as ProductName,Cast(NULL as varchar(50)) as UnitID, Cast(NULL as Varchar(500)) as UnitName, Cast(NULL as varchar(50)) as ProductStandardID, Cast(NULL as Varchar(500)) as PharmaGroupName,"
            strSqlQueryString = strSqlQueryString & " Cast(NULL as Decimal(18,2)) as Quantity,Cast(NULL as DateTime) as ReqDate, Cast(NULL as bit) as isStandardRequired from Code "
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(dsData, "GridData")
            End If
            ' Empty Product table whose columns match GetProductCombo's filtered branch and
            ' OpenIndentOrder's Product table, so rows from either fit it.
            strSqlQueryString = "Select top 0 cast(NULL as varchar(50)) as ProductTypeID,Cast(NULL as varchar(50)) as ProductID, Cast(NULL as Varchar(500)) as ProductCode,Cast(NULL as Varchar(500)) as ProductName "
            strSqlQueryString = strSqlQueryString & " ,cast(NULL as varchar(50)) as UnitID,  cast(NULL as varchar(50)) AS UnitName, Cast(NULL as bit) as IsStandardRequired "
            strSqlQueryString = strSqlQueryString & " from Product "
            ' Parameters are not cleared here. The previous block already cleared them and added
            ' none, so the command carries no parameters.
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(dsData, "Product")
            End If

            ' Empty PharmaGroupName table, shaped like the Standard table from FillStandard and
            ' the PharmaGroupName table from OpenIndentOrder.
            strSqlQueryString = "Select top 0 Cast(NULL as varchar(50)) as ProductID, Cast(NULL as varchar(50)) as ProductStandardID , Cast(NULL as Varchar(500)) as PharmaGroupName from Code"
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(dsData, "PharmaGroupName")
            End If

            ' Hands the shared command, adapter and dataset to dsFaGLAnalysis with the code "CC"
            ' and the target table name "CostCenter". It runs after all local queries, so it works
            ' with the command as they left it.
            DsCombo.FillGroupRootElements(mobjSqlCommand, "CC", mObjSqlAdapter, dsData, "CostCenter")

            ' The result is assigned only on success. On failure it is never set, and the method
            ' ends by throwing.
            GetData = dsData
            dsData = Nothing
            mObjSqlAdapter = Nothing
            mobjSqlCommand = Nothing
        Catch ex As Exception
            Dim strExcpMessage As String
            strExcpMessage = ex.Message
            dsData = Nothing
            mObjSqlAdapter = Nothing
            mobjSqlCommand = Nothing
            mobjException = ex
        End Try
        ' Runs after the Try block on both paths, so the connection is closed whether the queries
        ' succeeded or failed.
        If mobjSqlConn.State = Data.ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not mobjException Is Nothing Then
            ' The new message is the original message, a line break, then "dsPurchaseIndent:" and
            ' the name of the method that raised the error. The original exception is not attached
            ' as InnerException, so its type and stack trace are not passed on.
            Throw New ApplicationException(mobjException.Message & vbCrLf & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns a single Product table for choosing products. An empty type id lists every product
    ''' with its UnitCode; VB compares Nothing equal to "", so Nothing does the same. Any other
    ''' value restricts the list to that type and returns ProductTypeID instead of UnitCode, so the
    ''' two branches give different columns.
    ''' </summary>
    Public Function GetProductCombo(ByVal strProducttypeId As String) As DataSet
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim mobjSqlDataSet As New DataSet
        Dim mobjSqlConn As SqlConnection = mobjDataBase.dbConnection
        Dim strProductInfo As String
        Dim mobjException As Exception = Nothing
        Try
            If strProducttypeId = "" Then
                strProductInfo = " SELECT cast(Product.ProductID as varchar(50)) as ProductID, Product.Code As ProductCode, Product.Name As ProductName, "
                strProductInfo = strProductInfo & " cast(Product.UnitID as varchar(50)) as UnitID, Code.Code AS UnitCode, Code.Name AS UnitName,isNULL(IsStandardRequired,0) as IsStandardRequired "
                strProductInfo = strProductInfo & " FROM Product INNER JOIN"
                ' The LEFT JOIN keeps products that have no ProductMaterial row, and isNULL
                ' reports their IsStandardRequired as 0. A product with two ProductMaterial rows
                ' appears twice.
                strProductInfo = strProductInfo & " Code ON Product.UnitID = Code.CodeID LEFT JOIN productMaterial on productMaterial.productID=Product.ProductID"
            Else
                strProductInfo = " SELECT cast(Product.ProductTypeID as varchar(50)) as ProductTypeID,Cast(Product.ProductID as varchar(50)) as ProductID, Product.Code As ProductCode, Product.Name As ProductName "
                strProductInfo = strProductInfo & " ,cast(Product.UnitID as varchar(50)) as UnitID,  Code.Name AS UnitName,isNULL(IsStandardRequired,0) as IsStandardRequired  "
                strProductInfo = strProductInfo & " FROM Product INNER JOIN"
                strProductInfo = strProductInfo & " Code ON Product.UnitID = Code.CodeID LEFT JOIN productMaterial on productMaterial.productID=Product.ProductID "
                strProductInfo = strProductInfo & " WHERE Product.ProductTypeID = @ProductTypeID"
            End If
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strProductInfo
                .Connection = mobjSqlConn
                .Parameters.Clear()
                ' The parameter is added in both branches, but only the filtered query refers to
                ' it.
                .Parameters.AddWithValue("@ProductTypeID", If(strProducttypeId, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(mobjSqlDataSet, "Product")
            End If
            GetProductCombo = mobjSqlDataSet
            mobjSqlDataSet = Nothing
            mobjSqlCommand = Nothing
            mObjSqlAdapter = Nothing
        Catch Ex As Exception
            Dim strExcepMsg As String
            strExcepMsg = Ex.Message
            mobjSqlDataSet = Nothing
            mobjSqlCommand = Nothing
            mObjSqlAdapter = Nothing
            mobjException = Ex
        End Try
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & vbCrLf & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns a ProductInfo table. With an empty argument it lists every product with its unit and
    ''' no IsStandardRequired column. Otherwise the argument is compared with Product.ProductTypeID,
    ''' and IsStandardRequired is added, defaulting to 0 when no ProductMaterial row exists.
    ''' </summary>
    Public Function GetProductInfo(ByVal strProductId As String) As DataSet
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim mobjSqlDataSet As New DataSet
        Dim mobjSqlConn As SqlConnection = mobjDataBase.dbConnection
        Dim strProductInfo As String
        Dim mobjException As Exception = Nothing
        Try
            If strProductId = "" Then
                strProductInfo = " SELECT cast(Product.ProductID as varchar(50)) as ProductID, Product.Code As ProductCode, Product.Name As ProductName, "
                strProductInfo = strProductInfo & " cast(Product.UnitID as varchar(50)) as UnitID, Code.Code AS UnitCode, Code.Name AS UnitName"
                strProductInfo = strProductInfo & " FROM Product INNER JOIN"
                strProductInfo = strProductInfo & " Code ON Product.UnitID = Code.CodeID"
            Else
                strProductInfo = " SELECT cast(Product.ProductID as varchar(50)) as ProductID, Product.Code As ProductCode, Product.Name As ProductName, "
                strProductInfo = strProductInfo & " cast(Product.UnitID as varchar(50)) as UnitID, Code.Code AS UnitCode, Code.Name AS UnitName,isNULL(ProductMaterial.IsStandardRequired,0)  as IsStandardRequired  "
                strProductInfo = strProductInfo & " FROM Product INNER JOIN"
                strProductInfo = strProductInfo & " Code ON Product.UnitID = Code.CodeID Left join ProductMaterial on  Product.ProductID=ProductMaterial.ProductID "
                strProductInfo = strProductInfo & " WHERE Product.ProductTypeID = @ProductTypeID"
            End If
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strProductInfo
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductTypeID", If(strProductId, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(mobjSqlDataSet, "ProductInfo")
            End If
            GetProductInfo = mobjSqlDataSet
            mobjSqlDataSet = Nothing
            mobjSqlCommand = Nothing
            mObjSqlAdapter = Nothing
        Catch Ex As Exception
            Dim strExcepMsg As String
            strExcepMsg = Ex.Message
            mobjSqlDataSet = Nothing
            mobjSqlCommand = Nothing
            mObjSqlAdapter = Nothing
            mobjException = Ex
        End Try
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & vbCrLf & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If
    End Function

#Region "Indent Open Order"
    ' *********************************************************************************
    '   Function           : OpenIndentOrder
    '   Function Type      : Function
    '   Input Parameters   : StrCompanyID,Filter
    '   Output Parameters  : Data Set
    ' *********************************************************************************
    Public Function OpenIndentOrder(ByVal strCompanyID As String, Optional ByVal strFilter As String = "", Optional ByVal strLocationId As String = "") As DataSet
        ' Loads existing indents into six tables: Indent, IndentDetails, CC, ProductType, Product
        ' and PharmaGroupName. strFilter is appended as SQL text to five of the queries.
        ' PurchaseIndent is the only table present in all five, so a predicate on table-qualified
        ' PurchaseIndent columns is one that every query can resolve.
        Dim objDsIndent As New DataSet
        Dim objException As Exception = Nothing
        Dim mobjSqlConn As SqlConnection
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim strSqlQueryString As String
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim objdsMiscelleanous As dsMiscelleanous = New dsMiscelleanous
        mobjSqlConn = mobjDataBase.dbConnection
        objException = Nothing
        Try
            strSqlQueryString = " SELECT  cast(PurchaseIndent.PurchaseIndentID  as varchar(50)) AS IndentID, cast(PurchaseIndent.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, cast(Document.LOBID as varchar(50)) as LOBID,"
            strSqlQueryString = strSqlQueryString & " cast(Document.YearID as varchar(50)) as YearID, Document.DocumentType, cast(Document.BookID as varchar(50)) as BookID, Document.DocumentDate AS IndentDate,"
            strSqlQueryString = strSqlQueryString & " Document.DocumentNumber AS IndentNumber, Document.DueDate, Document.ReconcilationDate, cast(Document.CurrencyID as varchar(50)) as CurrencyID,"
            strSqlQueryString = strSqlQueryString & " Document.ExchangeRate, Document.Remarks AS IndentReamrks, cast(Document.UserDocumentNumber as integer)As ReferenceNo,  "
            strSqlQueryString = strSqlQueryString & " cast(PurchaseIndent.UserID as varchar(50)) as UserID, PurchaseIndent.Status AS IndentStatus, Location.Code as LocationCode, Location.Name As Location, ProductType.Name as ProductTypeName, cast (Product.ProductTypeID as varchar(50))as ProductTypeID"
            strSqlQueryString = strSqlQueryString & " FROM  PurchaseIndent INNER JOIN"
            strSqlQueryString = strSqlQueryString & " Document ON PurchaseIndent.DocumentID = Document.DocumentID INNER JOIN"
            strSqlQueryString = strSqlQueryString & " comlocmstr Location ON Location.LocationID = Document.LocationID "
            strSqlQueryString = strSqlQueryString & " INNER JOIN PurchaseIndentProduct ON PurchaseIndent.PurchaseIndentID = PurchaseIndentProduct.PurchaseIndentID "
            strSqlQueryString = strSqlQueryString & " INNER JOIN Product ON PurchaseIndentProduct.ProductID = Product.ProductID "
            strSqlQueryString = strSqlQueryString & " INNER JOIN ProductType ON Product.ProductTypeID = ProductType.ProductTypeID "
            strSqlQueryString = strSqlQueryString & " WHERE (Document.CompanyID = @CompanyID) "
            ' When the ViewAllLocation setting is 'Y', the location condition is dropped and
            ' indents from every location of the company are listed. @LocationID is still added
            ' below but then goes unused.
            If Not objdsMiscelleanous.getParameterValue("ViewAllLocation") = "Y" Then
                strSqlQueryString = strSqlQueryString & " And Document.LocationID = @LocationID"
            End If
            If Trim(strFilter) <> "" Then
                strSqlQueryString = strSqlQueryString & " AND " & strFilter
            End If

            ' The joins to PurchaseIndentProduct and Product give one row per line, and grouping
            ' collapses them to one row per indent and product type. An indent with three lines of
            ' one type yields one row; lines of two types yield two rows, each with its
            ' ProductTypeName.
            strSqlQueryString = strSqlQueryString & " GROUP BY PurchaseIndent.PurchaseIndentID, PurchaseIndent.DocumentID, Document.CompanyID, Document.LocationID, Document.LOBID, Document.YearID, "
            strSqlQueryString = strSqlQueryString & " Document.DocumentType, Document.BookID, Document.DocumentDate, Document.DocumentNumber, Document.DueDate, "
            strSqlQueryString = strSqlQueryString & " Document.ReconcilationDate, Document.CurrencyID, Document.ExchangeRate, Document.Remarks, Document.UserDocumentNumber, "
            strSqlQueryString = strSqlQueryString & " PurchaseIndent.DepartmentID,  PurchaseIndent.UserID, PurchaseIndent.Status, Location.Code, Location.Name, ProductType.Name, Product.ProductTypeID "
            ' Sorts newest date first, then by reference number as an integer. In descending order
            ' '10' comes before '9', where a text sort would put '9' first. A non-numeric
            ' UserDocumentNumber makes the cast, and so the query, fail.
            strSqlQueryString = strSqlQueryString & " Order By Document.DocumentDate desc ,cast(Document.UserDocumentNumber as integer) desc"

            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationId, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(objDsIndent, "Indent")
            End If

            ' Returns one row per indent line. The unit name comes from Code_1 through an inner
            ' join, so a product needs a matching unit code. The standard name comes from Code_2
            ' through a LEFT JOIN, so lines without a StandardID keep a NULL PharmaGroupName.
            ' isStandardRequired is 0 when the product has no ProductMaterial row.
            strSqlQueryString = " SELECT  cast(PurchaseIndentProduct.PurchaseIndentProductID as varchar(50)) AS PurchaseIndentProductID,Cast(ProductType.ProductTypeID as varchar(50)) as ProductTypeID ,ProductType.name as ProductType, " _
                                    & " cast(PurchaseIndentProduct.ProductID as varchar(50)) AS ProductID,  Product.Code AS ProductCode, Product.Name AS ProductName," _
                                    & "cast(Product.UnitID as varchar(50)) as UnitID, Code_1.Name as UnitName, " _
                                    & " cast(PurchaseIndentProduct.StandardID as varchar(50)) AS ProductStandardID, Code_2.Name AS PharmaGroupName,PurchaseIndentProduct.Quantity AS Quantity  , PurchaseIndentProduct.RequiredDate AS ReqDate, ISNULL(isStandardRequired,0) as isStandardRequired  " _
                                    & " FROM    PurchaseIndent" _
                                    & " INNER JOIN Document ON PurchaseIndent.DocumentID = Document.DocumentID" _
                                    & " INNER JOIN PurchaseIndentProduct ON PurchaseIndent.PurchaseIndentID = PurchaseIndentProduct.PurchaseIndentID" _
                                    & " INNER JOIN Product ON PurchaseIndentProduct.ProductID = Product.ProductID" _
                                    & " INNER JOIN ProductType ON ProductType.ProductTypeID=Product.ProductTypeID" _
                                    & " INNER join  Code Code_1 ON Product.UnitID = Code_1.CodeID" _
                                    & " LEFT OUTER JOIN Code Code_2 ON PurchaseIndentProduct.StandardID = Code_2.CodeID" _
                                    & " left join ProductMaterial on ProductMaterial.ProductID=Product.ProductID" _
                                    & " WHERE (Document.CompanyID = @CompanyID) "
            ' Here LocationID is cast to varchar(50) before the comparison, so both sides compare
            ' as text, unlike the header query.
            If Not objdsMiscelleanous.getParameterValue("ViewAllLocation") = "Y" Then
                strSqlQueryString = strSqlQueryString & " And cast(Document.LocationID as varchar(50)) = @LocationID"
            End If
            If Trim(strFilter) <> "" Then
                strSqlQueryString = strSqlQueryString & " AND " & strFilter
            End If
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationId, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(objDsIndent, "IndentDetails")
            End If


            '''Code Combo
            strSqlQueryString = " select purchaseIndent.purchaseindentID, purchaseIndent.DocumentID, l1, Level1.GroupName as Level1Name ,l2,Level2.GroupName as Level2Name,"
            ' The CC table pairs each indent's L1 to L4 codes with their fagroup names. The LEFT
            ' JOINs keep indents with empty levels and return NULL names for them.
            strSqlQueryString = strSqlQueryString & " l3,Level3.GroupName as Level3Name,l4,Level4.GroupName as Level4Name  from purchaseIndent left outer join fagroup  as level1 on level1.groupcode=l1"
            strSqlQueryString = strSqlQueryString & " left outer join fagroup as level2 on level2.GroupCode=L2"
            strSqlQueryString = strSqlQueryString & " left outer join fagroup as level3 on level3.GroupCode=L3"
            strSqlQueryString = strSqlQueryString & " left outer join fagroup as level4 on level4.GroupCode=L4"
            ' Only this query checks for a blank filter. Without a filter it returns the group
            ' levels of every indent.
            If Trim(strFilter) <> "" Then
                strSqlQueryString = strSqlQueryString & " Where " & strFilter
            End If
            ' Parameters from the details query are still attached, but this text refers to none
            ' of them.
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(objDsIndent, "CC")
            End If
            ' Unfiltered ProductType list, with the same shape as the one GetData returns.
            strSqlQueryString = " select Name,cast(ProductTypeID as varchar(50)) as ProductTypeID from producttype "
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
            End With
            '' getting producttype combo
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(objDsIndent, "ProductType")
            End If

            ' product_1 is joined on a matching ProductTypeID, so the table lists every product of
            ' each type already on the indent. Two lines of a type that has five products give ten
            ' rows, each product appearing twice.
            strSqlQueryString = " SELECT cast(product_1.ProductTypeID as varchar(50)) as ProductTypeID,Cast(product_1.ProductID as varchar(50)) as ProductID, product_1.Code As ProductCode, product_1.Name As ProductName "
            strSqlQueryString = strSqlQueryString & " ,cast(product_1.UnitID as varchar(50)) as UnitID,  Code.Name AS UnitName,isNULL(IsStandardRequired,0) as IsStandardRequired  "
            strSqlQueryString = strSqlQueryString & " FROM  PurchaseIndent"
            strSqlQueryString = strSqlQueryString & " inner join PurchaseIndentProduct on PurchaseIndent.PurchaseIndentID=PurchaseIndentProduct.PurchaseIndentID"
            strSqlQueryString = strSqlQueryString & " inner join product on PurchaseIndentProduct.ProductID=product.ProductID"
            strSqlQueryString = strSqlQueryString & " inner join product as product_1 on product_1.productTypeID=product.ProductTypeID"
            strSqlQueryString = strSqlQueryString & " INNER JOIN Code ON product_1.UnitID = Code.CodeID LEFT JOIN productMaterial on productMaterial.productID=product_1.ProductID"
            ' This query and the next append WHERE without checking for a blank filter, so both
            ' expect strFilter to be non-empty.
            strSqlQueryString = strSqlQueryString & " WHERE " & strFilter
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(objDsIndent, "Product")
            End If
            ' Lists the standards (ProductStandard rows, named from Code) of each product on the
            ' matched indents. A product that sits on several lines repeats its standards once per
            ' line.
            strSqlQueryString = " select cast(ProductStandard.ProductID as varchar(50)) as ProductID ,cast(code.codeid as varchar(50))  as ProductStandardID, code.name  as PharmaGroupName "
            strSqlQueryString = strSqlQueryString & " from PurchaseIndent"
            strSqlQueryString = strSqlQueryString & " inner join PurchaseIndentProduct on PurchaseIndent.PurchaseIndentID=PurchaseIndentProduct.PurchaseIndentID inner join product on PurchaseIndentProduct.ProductID=product.ProductID"
            strSqlQueryString = strSqlQueryString & " inner join ProductStandard   on ProductStandard.ProductID=product.ProductID"
            strSqlQueryString = strSqlQueryString & " inner join code on code.CodeID=ProductStandard.StandardID  "
            strSqlQueryString = strSqlQueryString & " WHERE " & strFilter
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(objDsIndent, "PharmaGroupName")
            End If
        Catch ex As Exception
            ' Tables already filled are not returned on failure, because the method throws below
            ' after cleanup.
            objException = ex
        End Try
        OpenIndentOrder = objDsIndent
        objDsIndent = Nothing
        mObjSqlAdapter = Nothing
        mobjSqlCommand = Nothing
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function
#End Region
    ' *********************************************************************************
    '   Function           : OpenIndent
    '   Function Type      : Function
    '   Input Parameters   : StrCompanyID,Filter
    '   Output Parameters  : Data Set
    ' *********************************************************************************
    Public Function OpenIndent(ByVal strCompanyID As String, Optional ByVal strFilter As String = "", Optional ByVal strLocationId As String = "") As DataSet
        ' Returns only the Indent header table, one row per indent with no product joins. The L1
        ' to L4 codes and names come as columns here rather than in a separate CC table. The
        ' location switch and strFilter are handled as in OpenIndentOrder's header query.
        Dim objDsIndent As New DataSet
        Dim objException As Exception = Nothing
        Dim mobjSqlConn As SqlConnection
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim strSqlQueryString As String
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim objdsMiscelleanous As dsMiscelleanous = New dsMiscelleanous
        mobjSqlConn = mobjDataBase.dbConnection
        objException = Nothing
        Try
            strSqlQueryString = " SELECT  cast(PurchaseIndent.PurchaseIndentID  as varchar(50)) AS IndentID, cast(PurchaseIndent.DocumentID as varchar(50)) as DocumentID, cast(Document.CompanyID as varchar(50)) as CompanyID, cast(Document.LocationID as varchar(50)) as LocationID, cast(Document.LOBID as varchar(50)) as LOBID,"
            strSqlQueryString = strSqlQueryString & " cast(Document.UserDocumentNumber as integer)As ReferenceNo,Document.DocumentNumber AS IndentNumber,Document.DocumentDate AS IndentDate,"
            strSqlQueryString = strSqlQueryString & " cast(PurchaseIndent.DepartmentID as varchar(50)) as DepartmentID, Location.Code as LocationCode, Location.Name As Location, "
            strSqlQueryString = strSqlQueryString & " cast(PurchaseIndent.UserID as varchar(50)) as UserID, PurchaseIndent.Status AS IndentStatus,"

            ''L1,L2,L3,L4 group levels
            strSqlQueryString = strSqlQueryString & " l1.GroupCode as l1code, l1.GroupName as L1Name, l2.GroupCode as l2code, l2.GroupName as L2Name ,l3.GroupCode as l3code, l3.GroupName as L3Name, l4.GroupCode as l4code, l4.GroupName as L4Name"
            strSqlQueryString = strSqlQueryString & " FROM  PurchaseIndent INNER JOIN"
            strSqlQueryString = strSqlQueryString & " Document ON PurchaseIndent.DocumentID = Document.DocumentID INNER JOIN"
            strSqlQueryString = strSqlQueryString & " comlocmstr Location ON Location.LocationID = Document.LocationID "

            ''L1,L2,L3,L4 group levels
            strSqlQueryString = strSqlQueryString & " left outer join fagroup as l1 on l1.GroupCode=PurchaseIndent.L1 "
            strSqlQueryString = strSqlQueryString & " left outer join fagroup as l2 on l2.GroupCode=PurchaseIndent.L2 "
            strSqlQueryString = strSqlQueryString & " left outer join fagroup as l3 on l3.GroupCode=PurchaseIndent.L3 "
            strSqlQueryString = strSqlQueryString & " left outer join fagroup as l4 on l4.GroupCode=PurchaseIndent.L4 "

            ' Because the fagroup joins are LEFT OUTER, an indent with no group levels still
            ' appears, with its level code and name columns NULL.
            strSqlQueryString = strSqlQueryString & " WHERE (Document.CompanyID = @CompanyID) "
            ' Same ViewAllLocation switch as in OpenIndentOrder: 'Y' drops the location condition.
            If Not objdsMiscelleanous.getParameterValue("ViewAllLocation") = "Y" Then
                strSqlQueryString = strSqlQueryString & " And Document.LocationID = @LocationID"
            End If
            If Trim(strFilter) <> "" Then
                strSqlQueryString = strSqlQueryString & " AND " & strFilter
            End If
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationId, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(objDsIndent, "Indent")
            End If

        Catch ex As Exception
            objException = ex
        End Try
        OpenIndent = objDsIndent
        objDsIndent = Nothing
        mObjSqlAdapter = Nothing
        mobjSqlCommand = Nothing
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns a Standard table with the standards of one product, using the same columns as the
    ''' PharmaGroupName tables. The comma join with Product requires the product row to exist but
    ''' selects none of its columns.
    ''' </summary>
    Public Function FillStandard(ByVal strProductId As String) As DataSet
        Dim mdsIndent As New DataSet
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim mobjSqlDataAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim toDssResult As DataSet
        Dim mobjSqlConn As SqlConnection = mobjDataBase.dbConnection
        Dim strSqlQueryString As String
        Dim mobjException As Exception = Nothing
        Try
            strSqlQueryString = " select cast(ProductStandard.ProductID as varchar(50)) as ProductID ,cast(code.codeid as varchar(50))  as ProductStandardID, code.name  as PharmaGroupName from code, ProductStandard, product where "
            strSqlQueryString = strSqlQueryString & " ProductStandard.ProductID = Product.ProductID and"
            strSqlQueryString = strSqlQueryString & " productstandard.StandardID = Code.CodeID AND ProductStandard.ProductID=@ProductID"
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductID", If(strProductId, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mobjSqlDataAdapter.SelectCommand = mobjSqlCommand
                mobjSqlDataAdapter.Fill(mdsIndent, "Standard")
            End If
            ' toDssResult holds on to the dataset after mdsIndent is cleared. On failure it stays
            ' unset, but the method throws before reaching the Return.
            toDssResult = mdsIndent
            mobjSqlDataAdapter = Nothing
            mdsIndent = Nothing
            mobjSqlCommand = Nothing
        Catch ex As Exception
            mdsIndent = Nothing
            mobjSqlDataAdapter = Nothing
            mobjSqlCommand = Nothing
            mobjException = ex
        End Try
        If mobjSqlConn.State = Data.ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & vbCrLf & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If
        Return toDssResult
    End Function
    ' *********************************************************************************
    '   Function           : GetDocDate
    '   Function Type      : Function
    '   Input Parameters   : Strcompid,strLocId
    '   Output Parameters  : datetime
    '   Change             :Function to get the indent document date from Counters
    ' *********************************************************************************
    Public Function GetDocDate(ByVal strCompanyID As String, ByVal strLocationID As String) As Date
        ' Returns the 'PIN' counter date for a company and location as a Date. When no counter row
        ' exists it falls back to gConstMinimumDate.
        Dim mobjDataSet As New DataSet
        Dim mobjException As Exception = Nothing
        Dim mdtDefaultDate As Date
        Dim mobjSqlConn As SqlConnection
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim strSqlQueryString As String
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim objdsMiscelleanous As dsMiscelleanous = New dsMiscelleanous
        '''Getting Connection
        mobjSqlConn = mobjDataBase.dbConnection
        mobjException = Nothing
        Try
            strSqlQueryString = " Select DocumentDate from Counters where DocumentType = 'PIN'"
            strSqlQueryString = strSqlQueryString & " And Counters.CompanyID = @CompanyID"
            strSqlQueryString = strSqlQueryString & " And Counters.LocationID = @LocationID"
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(mobjDataSet)
            End If
            ' Only the first row is read if several counters match. A NULL DocumentDate cannot
            ' convert to Date, so it surfaces as the ApplicationException below.
            If mobjDataSet.Tables(0).Rows.Count > 0 Then
                mdtDefaultDate = mobjDataSet.Tables(0).DefaultView(0).Item(0)
            Else
                mdtDefaultDate = gConstMinimumDate
            End If

        Catch Ex As Exception
            mobjException = Ex
        End Try
        mobjDataSet = Nothing
        mObjSqlAdapter = Nothing
        mobjSqlCommand = Nothing
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & vbCrLf & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If
        Return mdtDefaultDate
    End Function

    ''' <summary>
    ''' Returns one table with exactly one row, because MAX without GROUP BY always yields a single
    ''' row. When the company and location have no counters, DocumentDate is NULL rather than the
    ''' table being empty. Unlike GetDocDate, it covers every document type, not just 'PIN'.
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim mobjDataSet As New DataSet
        Dim mobjException As Exception = Nothing
        Dim mobjSqlConn As SqlConnection
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim strSqlQueryString As String
        Dim mobjDataBase As New DataBaseAccessSystem
        '''Getting Connection
        mobjSqlConn = mobjDataBase.dbConnection
        mobjException = Nothing
        Try
            strSqlQueryString = " Select max(DocumentDate) as DocumentDate from Counters where"
            strSqlQueryString = strSqlQueryString & " Counters.CompanyID = @CompanyID"
            strSqlQueryString = strSqlQueryString & " And Counters.LocationID = @LocationID"
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(mobjDataSet)
            End If

        Catch Ex As Exception
            mobjException = Ex
        End Try
        GetDocDat = mobjDataSet
        mobjDataSet = Nothing
        mObjSqlAdapter = Nothing
        mobjSqlCommand = Nothing
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & vbCrLf & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If

    End Function

    ' *********************************************************************************
    '   Function           : InsertIndent
    '   Function Type      : Function
    '   Input Parameters   : Data Set
    '   Output Parameters  : Error Message
    ' *********************************************************************************
    Public Function InsertIndent(ByVal DsInsert As DataSet, _
                                    ByVal gstrLocCode As String, _
                                    ByVal gStrLocationID As String, _
                                    ByVal gstrCompCode As String, _
                                    ByVal gstrFinanialYearid As String, _
                                    ByVal gstrUserName As String, _
                                    ByVal dtdate As Date, _
                                    ByVal gstrIsHOF As String, _
                                    ByVal dtIndentDate As Date, ByVal AutoDocumentNumber As String, ByVal strIndentNo As String, _
                                    ByVal gstrFinanialYear As String, ByVal gstrUserID As String) As String
        ' Saves a new indent. Tables(0) holds the header columns: DocumentDate, Remarks,
        ' CompanyID, LocationID, LOBID, YearID, UserDocumentNumber, CurrencyID, ExchangeRate and
        ' Level1 to Level4. Tables(1) holds the lines: ProductID, StandardID, RequiredDate,
        ' Quantity and Remark. The method writes the Document, PurchaseIndent and
        ' PurchaseIndentProduct rows, totals the cost for the approvals entry, commits, and
        ' returns a message with the new document number.
        Dim strSqlQueryString, strIndentMc, strIndentPRc, strIndentProductID As String
        Dim DsDocument As DataSet
        Dim dblDocumentnumber As Double
        Dim objException As Exception = Nothing
        Dim mobjSqlConn As SqlConnection
        Dim Drow As DataRow
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim dsMis As dsMiscelleanous = New dsMiscelleanous
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        mobjSqlConn = mobjDataBase.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must return one already open.
        ' Each command below is bound to this transaction.
        Dim mobjSqlTrans As SqlTransaction = mobjSqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim dsDate As New DataSet
        DsDocument = New DataSet
        ''''''''Transaction Begins
        '''Filling Document Information
        ''Funtion to get Document Number
        dblDocumentnumber = dsMis.Get_Doc_ID(mobjSqlConn, mobjSqlTrans, gstrCompCode, gStrLocationID, "PIN", gstrFinanialYearid, dtIndentDate, "", "", "")
        ' The number comes from dsMis.Get_Doc_ID, which is given the connection, the open
        ' transaction, type 'PIN', the year id and the indent date. CInt rounds it to a whole
        ' number, taking the even neighbour on a half: 12.5 becomes 12 and 13.5 becomes 14.
        dblDocumentnumber = CInt(dblDocumentnumber)
        Dim msgStr As String = ""
        Dim dsApp As dsApprovals
        Try
            ' Both new keys are drawn once, before the loop, and reused for every header row, so
            ' Tables(0) is expected to carry a single header. strIndentMc becomes the Document key
            ' and strIndentPRc the PurchaseIndent key that the lines point to.
            If DsInsert.Tables(0).Rows.Count <> 0 Then ''If Document 
                strIndentMc = dsMis.GetNewID(mobjSqlConn, mobjSqlTrans)
                strIndentPRc = dsMis.GetNewID(mobjSqlConn, mobjSqlTrans)
                For Each Drow In DsInsert.Tables(0).Rows
                    ''''Document Master
                    strSqlQueryString = " INSERT INTO Document([DocumentID], [CompanyID], [LocationID], [LOBID], " _
                                        & " [YearID], [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber], [DueDate], " _
                                        & " [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],[PreparedBy], [ApprovedBy], [IssuedBy], [CreatedBy]) VALUES("
                    ''''Insert Statement
                    strSqlQueryString = strSqlQueryString & "  '" & strIndentMc & "'"
                    strSqlQueryString = strSqlQueryString & ",  @CompanyID"
                    strSqlQueryString = strSqlQueryString & ",  @LocationID"
                    strSqlQueryString = strSqlQueryString & ",  @LOBID"
                    strSqlQueryString = strSqlQueryString & ",  @YearID"
                    strSqlQueryString = strSqlQueryString & ",  'PIN', Null"
                    ' The document date is written as a month-first literal, so the server's date
                    ' format setting must read it month first. BookID above, and DueDate and
                    ' ReconcilationDate below, are stored as NULL.
                    strSqlQueryString = strSqlQueryString & ", '" & CDate(Drow("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                    ' The counter number goes into DocumentNumber as a bare numeric literal.
                    strSqlQueryString = strSqlQueryString & ", " & dblDocumentnumber & ""
                    strSqlQueryString = strSqlQueryString & ",  @UserDocumentNumber"
                    strSqlQueryString = strSqlQueryString & ",  Null, Null "
                    strSqlQueryString = strSqlQueryString & ", @CurrencyID"
                    strSqlQueryString = strSqlQueryString & ", @ExchangeRate"
                    ' Blank or whitespace-only remarks become NULL. Otherwise single quotes are
                    ' doubled so the literal stays intact: it's becomes 'it''s'.
                    strSqlQueryString = strSqlQueryString & ", " & IIf(Trim(Drow("Remarks")) <> "", "'" & Trim(Replace(Drow("Remarks"), "'", "''")) & "'", "Null")
                    ' The user name fills PreparedBy, ApprovedBy and IssuedBy alike, and the user
                    ' id fills CreatedBy.
                    strSqlQueryString = strSqlQueryString & ",  @UserName"
                    strSqlQueryString = strSqlQueryString & ",  @UserName"
                    strSqlQueryString = strSqlQueryString & ",  @UserName"
                    strSqlQueryString = strSqlQueryString & ",  @UserID"
                    strSqlQueryString = strSqlQueryString & ")"
                    With mobjSqlCommand
                        .Connection = mobjSqlConn
                        .CommandType = CommandType.Text
                        .CommandText = strSqlQueryString
                        .Transaction = mobjSqlTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@CompanyID", Drow("CompanyID"))
                        .Parameters.AddWithValue("@LocationID", Drow("LocationID"))
                        .Parameters.AddWithValue("@LOBID", Drow("LOBID"))
                        .Parameters.AddWithValue("@YearID", Drow("YearID"))
                        ' AutoDocumentNumber is a string converted to Boolean here. "True" stores
                        ' the counter number as UserDocumentNumber, and "False" keeps the row's
                        ' own value. Text that converts to neither raises an error, which rolls
                        ' the insert back.
                        .Parameters.AddWithValue("@UserDocumentNumber", IIf(AutoDocumentNumber, dblDocumentnumber, Drow("UserDocumentNumber")))
                        .Parameters.AddWithValue("@CurrencyID", Drow("CurrencyID"))
                        .Parameters.AddWithValue("@ExchangeRate", Drow("ExchangeRate"))
                        .Parameters.AddWithValue("@UserName", If(gstrUserName, ""))
                        .Parameters.AddWithValue("@UserID", If(gstrUserID, ""))
                        .ExecuteNonQuery()
                    End With

                    ''''Indent Master
                    strSqlQueryString = " INSERT INTO [PurchaseIndent]([PurchaseIndentID], [DocumentID], [DepartmentID], " _
                                        & "[UserID], [Status],[L1],[L2],[L3],[L4])  VALUES("
                    ''''Insert Statement
                    strSqlQueryString = strSqlQueryString & "  '" & strIndentPRc & "'"
                    ' DocumentID links the indent to the Document row just inserted. DepartmentID
                    ' and UserID are stored as NULL, and Status starts as 'New'.
                    strSqlQueryString = strSqlQueryString & ",  '" & strIndentMc & "'" & ",NULL"
                    strSqlQueryString = strSqlQueryString & ",  Null, 'New',"
                    ' Each level is NULL when the row holds DBNull, otherwise a quoted string with
                    ' its quotes doubled. L2 to L4 follow the same pattern, and UpdateIndent uses
                    ' it again.
                    strSqlQueryString = strSqlQueryString & " " & IIf(IsDBNull(Drow("Level1")), "NULL", "'" & Drow("Level1").ToString.Replace("'", "''") & "'") & ","
                    strSqlQueryString = strSqlQueryString & " " & IIf(IsDBNull(Drow("Level2")), "NULL", "'" & Drow("Level2").ToString.Replace("'", "''") & "'") & ","
                    strSqlQueryString = strSqlQueryString & " " & IIf(IsDBNull(Drow("Level3")), "NULL", "'" & Drow("Level3").ToString.Replace("'", "''") & "'") & ","
                    strSqlQueryString = strSqlQueryString & " " & IIf(IsDBNull(Drow("Level4")), "NULL", "'" & Drow("Level4").ToString.Replace("'", "''") & "'") & ""
                    strSqlQueryString = strSqlQueryString & " )"
                    ' Parameters from the Document insert are still attached, but this text refers
                    ' to none of them.
                    With mobjSqlCommand
                        .Connection = mobjSqlConn
                        .CommandType = CommandType.Text
                        .CommandText = strSqlQueryString
                        .Transaction = mobjSqlTrans
                        .ExecuteNonQuery()
                    End With
                Next
            End If

            ' Lines are inserted after the header. Each one gets a fresh key and is stored under
            ' strIndentPRc with POQuantity 0 and Status 'New'.
            If DsInsert.Tables(1).Rows.Count <> 0 Then
                For Each Drow In DsInsert.Tables(1).Rows
                    ' Rows with a blank ProductID are skipped, so an empty line never becomes a
                    ' record.
                    If Not Trim(Drow("Productid")) = "" Then
                        strIndentProductID = dsMis.GetNewID(mobjSqlConn, mobjSqlTrans)
                        ''''Indent Product
                        strSqlQueryString = " INSERT INTO [PurchaseIndentProduct]([PurchaseIndentProductID],  " _
                                                & "[PurchaseIndentID], [ProductID], [StandardID], [RequiredDate], [Quantity], [POQuantity],  " _
                                                & "[Remark], [Status])  VALUES("
                        ''''Insert Statement
                        strSqlQueryString = strSqlQueryString & "  '" & strIndentProductID & "'"
                        strSqlQueryString = strSqlQueryString & ",  '" & strIndentPRc & "'"
                        strSqlQueryString = strSqlQueryString & ", @ProductID"
                        ' A DBNull StandardID is written as a NULL literal; the @StandardID
                        ' parameter is still added below and is then unused.
                        If Not IsDBNull(Drow("StandardID")) Then
                            strSqlQueryString = strSqlQueryString & ",  @StandardID"
                        Else
                            strSqlQueryString = strSqlQueryString & ",  NULL "
                        End If
                        ' RequiredDate uses the same month-first literal as DocumentDate. Its
                        ' closing quote is opened on this line and finished at the start of the
                        ' next.
                        strSqlQueryString = strSqlQueryString & ", '" & CDate(Drow("RequiredDate")).ToString("MM/dd/yyyy")
                        strSqlQueryString = strSqlQueryString & "',  @Quantity"
                        strSqlQueryString = strSqlQueryString & ",  0"
                        strSqlQueryString = strSqlQueryString & ", " & IIf(Trim(Drow("Remark")) <> "", "'" & Trim(Replace(Drow("Remark"), "'", "''")) & "'", "Null")
                        strSqlQueryString = strSqlQueryString & ",  'New'"
                        strSqlQueryString = strSqlQueryString & " )"
                        With mobjSqlCommand
                            .Connection = mobjSqlConn
                            .CommandType = CommandType.Text
                            .CommandText = strSqlQueryString
                            .Transaction = mobjSqlTrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ProductID", Drow("ProductID"))
                            .Parameters.AddWithValue("@StandardID", Drow("StandardID"))
                            .Parameters.AddWithValue("@Quantity", Drow("Quantity"))
                            .ExecuteNonQuery()
                        End With
                    End If
                Next
            End If

            ''code to update the total cost in approvals table
            strSqlQueryString = " Select document.DocumentType,document.DocumentID, SUM(Quantity*Product.Price) as Cost  from document "
            strSqlQueryString = strSqlQueryString & " inner join PurchaseIndent on PurchaseIndent.DocumentID=Document.DocumentID"
            strSqlQueryString = strSqlQueryString & " inner join PurchaseIndentProduct on PurchaseIndentProduct.PurchaseIndentID=PurchaseIndent.PurchaseIndentID"
            strSqlQueryString = strSqlQueryString & " inner join Product on Product.ProductID=PurchaseIndentProduct.ProductID"
            ' Totals Quantity times Product.Price over the new document's lines: 4 units at 2.50
            ' plus 10 at 1.00 gives 20.00. The command still carries the transaction set above,
            ' which SqlClient requires while a transaction is pending, and this lets the read see
            ' the uncommitted inserts.
            strSqlQueryString = strSqlQueryString & " where Document.documentID='" & strIndentMc & "'"
            strSqlQueryString = strSqlQueryString & " group by document.DocumentType,document.DocumentID"
            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
            End With

            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(dsDate)
            End If
            dsApp = New dsApprovals
            Dim drDocument As DataRow
            ' The cost query returns a row only when the document has at least one line. An indent
            ' with no lines therefore raises an error here, and the whole insert rolls back.
            drDocument = dsDate.Tables(0).Rows(0)
            ' dsApprovals.InsertNewApproval receives the document key, the cost as text, 0, the
            ' connection, and the command that is still bound to the transaction. It runs before
            ' Commit.
            dsApp.InsertNewApproval(strIndentMc, drDocument("Cost").ToString(), 0, mobjSqlConn, mobjSqlCommand)
            drDocument = Nothing
            ' Commit comes only after every header, line and approval step has run.
            mobjSqlTrans.Commit()
            ''''''''Transaction Ends
            msgStr = "Document No.  " & dblDocumentnumber & " Inserted Successfully"
            DsDocument = Nothing
            mObjSqlAdapter = Nothing
            dsMis = Nothing
            mobjSqlTrans = Nothing
            mobjSqlCommand = Nothing
        Catch ex As Exception
            ' The ERROR text is never returned, because the method rethrows after cleanup. The
            ' rollback below undoes everything run on this transaction.
            msgStr = "ERROR : " & ex.Message
            ''''Transaction Rollback
            mobjSqlTrans.Rollback()
            DsDocument = Nothing
            mObjSqlAdapter = Nothing
            dsMis = Nothing
            mobjSqlTrans = Nothing
            mobjSqlCommand = Nothing
            objException = ex
        End Try
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
        Return msgStr
    End Function
    ' *********************************************************************************
    '   Function           : UpdateIndent
    '   Function Type      : Function
    '   Input Parameters   : Data Set
    '   Output Parameters  : Error Message
    ' *********************************************************************************
    Public Function UpdateIndent(ByVal dsUpdate As DataSet, _
                                   ByVal gstrLocCode As String, _
                                   ByVal gStrLocationID As String, _
                                   ByVal gstrCompCode As String, _
                                   ByVal gstrFinanialYearid As String, _
                                   ByVal gstrUserName As String, _
                                   ByVal dtdate As Date, _
                                   ByVal gstrIsHOF As String, _
                                   ByVal HOCode As String, _
                                   ByVal gstrFinanialYear As String, _
                                   ByVal Deleterow As String) As String
        ' Applies edits to an existing indent in one transaction. Header rows in Tables(0) update
        ' Document (date, remarks, reference number) and PurchaseIndent's group levels. Rows in
        ' Tables(1) update existing lines or add new ones. Deleterow carries extra statements that
        ' run before Commit. The returned message names the last header row's UserDocumentNumber.
        Dim lintCnt As Integer
        Dim DsDocument As New DataSet
        Dim objException As Exception = Nothing
        Dim mobjSqlConn As SqlConnection
        Dim strMsg As String, Drow As DataRow
        Dim mobjDataBase As New DataBaseAccessSystem, strArrDeleteCode() As String
        Dim objdsMiscelleanous As dsMiscelleanous = New dsMiscelleanous
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        mobjSqlConn = mobjDataBase.dbConnection
        Dim mobjSqlTrans As SqlTransaction = mobjSqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim strSqlQueryString As String
        Dim DBDocumentNo As String
        Dim strDetailID, strFAGLID As String
        strMsg = Nothing
        Try
            If dsUpdate.Tables(0).Rows.Count <> 0 Then
                For Each Drow In dsUpdate.Tables(0).Rows
                    ' DBDocumentNo is used only for the success message. With no header rows it
                    ' stays Nothing, and the message then carries no number.
                    DBDocumentNo = CStr(Drow("UserDocumentNumber"))
                    '''Update Document Master Table
                    strSqlQueryString = " UPDATE Document SET DocumentDate ='" & CDate(Drow("DocumentDate")).ToString("MM/dd/yyyy") & "'"
                    strSqlQueryString = strSqlQueryString & ", Remarks = " & IIf(Trim(Drow("Remarks")) <> "", "'" & Trim(Replace(Drow("Remarks"), "'", "''")) & "'", "Null")
                    ' UserDocumentNumber is stored as a quoted string, or NULL when blank.
                    ' OpenIndentOrder later casts it to integer for sorting.
                    strSqlQueryString = strSqlQueryString & ", UserDocumentNumber = " & IIf(Trim(Drow("UserDocumentNumber")) <> "", "'" & Trim(Replace(Drow("UserDocumentNumber"), "'", "''")) & "'", "Null")
                    strSqlQueryString = strSqlQueryString & " where CompanyID = @CompanyID"
                    strSqlQueryString = strSqlQueryString & " and LocationID = @LocationID"
                    strSqlQueryString = strSqlQueryString & " and LOBID = @LOBID"
                    strSqlQueryString = strSqlQueryString & " and YearID = @YearID"
                    ' The match uses company, location, LOB, year and type 'PIN' as well as
                    ' DocumentID. A row whose keys disagree with the stored document therefore
                    ' updates nothing, without an error.
                    strSqlQueryString = strSqlQueryString & " and  DocumentType = 'PIN'"
                    strSqlQueryString = strSqlQueryString & " and Document.DocumentID = @DocumentID"
                    With mobjSqlCommand
                        .Connection = mobjSqlConn
                        .CommandType = CommandType.Text
                        .CommandText = strSqlQueryString
                        .Transaction = mobjSqlTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@CompanyID", Drow("CompanyID"))
                        .Parameters.AddWithValue("@LocationID", Drow("LocationID"))
                        .Parameters.AddWithValue("@LOBID", Drow("LOBID"))
                        .Parameters.AddWithValue("@YearID", Drow("YearID"))
                        .Parameters.AddWithValue("@DocumentID", Drow("DocumentID"))
                        .ExecuteNonQuery()
                    End With
                    ''' IndentMaster Update
                    strSqlQueryString = " UPDATE PurchaseIndent SET "
                    ' Levels use the same DBNull-to-NULL and quote-doubling rule as InsertIndent,
                    ' overwriting all four on every update.
                    strSqlQueryString = strSqlQueryString & " L1=" & IIf(IsDBNull(Drow("Level1")), "NULL", "'" & Drow("Level1").ToString.Replace("'", "''") & "'") & ","
                    strSqlQueryString = strSqlQueryString & " L2=" & IIf(IsDBNull(Drow("Level2")), "NULL", "'" & Drow("Level2").ToString.Replace("'", "''") & "'") & ","
                    strSqlQueryString = strSqlQueryString & " L3=" & IIf(IsDBNull(Drow("Level3")), "NULL", "'" & Drow("Level3").ToString.Replace("'", "''") & "'") & ","
                    strSqlQueryString = strSqlQueryString & " L4=" & IIf(IsDBNull(Drow("Level4")), "NULL", "'" & Drow("Level4").ToString.Replace("'", "''") & "'") & ""
                    strSqlQueryString = strSqlQueryString & " where PurchaseIndent.PurchaseIndentID = @PurchaseIndentID"
                    With mobjSqlCommand
                        .Connection = mobjSqlConn
                        .CommandType = CommandType.Text
                        .CommandText = strSqlQueryString
                        .Transaction = mobjSqlTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@PurchaseIndentID", Drow("PurchaseIndentID"))
                        .ExecuteNonQuery()
                    End With
                Next
            End If
            If dsUpdate.Tables(1).Rows.Count <> 0 Then
                For Each Drow In dsUpdate.Tables(1).Rows
                    ' A line whose PurchaseIndentProductID equals the literal on this line takes
                    ' the insert branch and gets a fresh key. Any other id updates the existing
                    ' line in place and resets its Status to 'New'.
                    If Not Drow("PurchaseIndentProductID") = "00000000-0000-0000-0000-000000000000" Then '''Update the record
                        '''Indent Product Update
                        strSqlQueryString = " Update PurchaseIndentProduct Set"
                        strSqlQueryString = strSqlQueryString & " ProductID = " & Drow("ProductID") & ""
                        strSqlQueryString = strSqlQueryString & ", StandardID = " & Drow("StandardID") & ""
                        strSqlQueryString = strSqlQueryString & ", RequiredDate = '" & CDate(Drow("RequiredDate")).ToString("MM/dd/yyyy") & "'"
                        strSqlQueryString = strSqlQueryString & ", Quantity =  " & Drow("Quantity") & ""
                        strSqlQueryString = strSqlQueryString & ", Remark = " & IIf(Trim(Drow("Remark")) <> "", "'" & Trim(Replace(Drow("Remark"), "'", "''")) & "'", "Null")
                        strSqlQueryString = strSqlQueryString & ", Status = 'New'"
                        strSqlQueryString = strSqlQueryString & " where PurchaseIndentProduct.PurchaseIndentProductID = " & Drow("PurchaseIndentProductID") & ""
                        With mobjSqlCommand
                            .Connection = mobjSqlConn
                            .CommandType = CommandType.Text
                            .CommandText = strSqlQueryString
                            .Transaction = mobjSqlTrans
                            .ExecuteNonQuery()
                        End With
                    Else
                        ' As in InsertIndent, new rows with a blank ProductID are skipped. New
                        ' lines get POQuantity 0 and Status 'New'.
                        If Not Trim(Drow("Productid")) = "" Then
                            strDetailID = objdsMiscelleanous.GetNewID(mobjSqlConn, mobjSqlTrans)
                            strFAGLID = objdsMiscelleanous.GetNewID(mobjSqlConn, mobjSqlTrans)
                            ''''Indent Product
                            strSqlQueryString = " INSERT INTO [PurchaseIndentProduct]([PurchaseIndentProductID],  " _
                                                & "[PurchaseIndentID], [ProductID], [StandardID], [RequiredDate], [Quantity], [POQuantity],  " _
                                                & "[Remark], [Status])  VALUES("
                            ''''Insert Statement
                            strSqlQueryString = strSqlQueryString & "  '" & strDetailID & "'"
                            strSqlQueryString = strSqlQueryString & ", " & Drow("PurchaseIndentID") & ""
                            strSqlQueryString = strSqlQueryString & ", " & Drow("ProductID") & ""
                            strSqlQueryString = strSqlQueryString & ",  " & Drow("StandardID") & ""
                            strSqlQueryString = strSqlQueryString & ", '" & CDate(Drow("RequiredDate")).ToString("MM/dd/yyyy")
                            strSqlQueryString = strSqlQueryString & "',  " & Drow("Quantity") & ""
                            strSqlQueryString = strSqlQueryString & ",  0"
                            strSqlQueryString = strSqlQueryString & ", " & IIf(Trim(Drow("Remark")) <> "", "'" & Trim(Replace(Drow("Remark"), "'", "''")) & "'", "Null")
                            strSqlQueryString = strSqlQueryString & ",  'New'"
                            strSqlQueryString = strSqlQueryString & " )"
                            With mobjSqlCommand
                                .Connection = mobjSqlConn
                                .CommandType = CommandType.Text
                                .CommandText = strSqlQueryString
                                .Transaction = mobjSqlTrans
                                .ExecuteNonQuery()
                            End With
                        End If
                    End If
                Next
            End If
            If Not Trim(Deleterow) = "" Then
                ' Deleterow is split on '^' and the last piece is left out of the loop. 'A^B^'
                ' splits into A, B and an empty item, so only A and B run.
                strArrDeleteCode = Split(Trim(Deleterow), "^")
                For lintCnt = LBound(strArrDeleteCode) To UBound(strArrDeleteCode) - 1
                    With mobjSqlCommand
                        .Connection = mobjSqlConn
                        .CommandType = CommandType.Text
                        .CommandText = Trim(strArrDeleteCode(lintCnt))
                        .Transaction = mobjSqlTrans
                        .ExecuteNonQuery()
                    End With
                Next
            End If
            ' Commit follows the header, line and Deleterow steps, so a failure in any of them
            ' rolls all of them back.
            mobjSqlTrans.Commit()
            ''''''''Transaction Ends
            strMsg = "Document No.  " & DBDocumentNo & " Updated Successfully"
            DsDocument = Nothing
            mObjSqlAdapter = Nothing
            objdsMiscelleanous = Nothing
            mobjSqlTrans = Nothing
            mobjSqlCommand = Nothing
        Catch ex As Exception
            strMsg = "ERROR : " & ex.Message
            ''''Transaction Rollback
            mobjSqlTrans.Rollback()
            DsDocument = Nothing
            mObjSqlAdapter = Nothing
            objdsMiscelleanous = Nothing
            mobjSqlTrans = Nothing
            mobjSqlCommand = Nothing
            objException = ex
        End Try
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
        Return strMsg
    End Function
    ' *********************************************************************************
    '   Function           : ApproveIndent
    '   Function Type      : Function
    '   Input Parameters   : Data Set
    '   Output Parameters  : Error Message
    ' *********************************************************************************
    Public Function ApproveIndent(ByVal dsApprove As DataSet, _
                                 ByVal gstrLocCode As String, _
                                 ByVal gStrLocationID As String, _
                                 ByVal gstrCompCode As String, _
                                 ByVal gstrFinanialYearid As String, _
                                 ByVal gstrUserName As String, _
                                 ByVal dtdate As Date, _
                                 ByVal gstrIsHOF As String, _
                                 ByVal HOCode As String, _
                                 ByVal gstrFinanialYear As String, _
                                 ByVal gStrDOCID As String, _
                                 Optional ByVal Deleterow As String = "") As String
        ' Marks the lines in Tables(1) 'Approved', sets Document.ApprovedBy to the user for
        ' gStrDOCID, then marks the indent 'Approved', all in one transaction. Apart from
        ' dsApprove, gstrUserName and gStrDOCID, no parameter is read.
        Dim objException As Exception = Nothing
        Dim mobjSqlConn As SqlConnection
        Dim strMsg As String, Drow As DataRow
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim objdsMiscelleanous As dsMiscelleanous = New dsMiscelleanous
        Dim strSqlQueryString As String
        Dim mobjSqlCommand As New SqlCommand
        mobjSqlConn = mobjDataBase.dbConnection
        Dim mobjSqlTrans As SqlTransaction = mobjSqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
        strMsg = Nothing
        Try
            If dsApprove.Tables(1).Rows.Count <> 0 Then
                For Each Drow In dsApprove.Tables(1).Rows
                    Dim strProductId As String = ""
                    strProductId = CStr(Drow("PurchaseIndentProductID"))
                    strSqlQueryString = " Update PurchaseIndentProduct set Status = 'Approved' where "
                    ' Mid drops the first and last characters of the id: a 38-character value
                    ' wrapped in braces yields its 36 inner characters. An id shorter than two
                    ' characters gives Mid a negative length, which raises an error and rolls
                    ' everything back.
                    strSqlQueryString = strSqlQueryString & " PurchaseIndentProduct.PurchaseIndentProductID in('" & Mid(strProductId, 2, Len(strProductId) - 2) & "') And "
                    strSqlQueryString = strSqlQueryString & " PurchaseIndentProduct.ProductID =  " & Drow("ProductId") & ""
                    With mobjSqlCommand
                        .Connection = mobjSqlConn
                        .CommandType = CommandType.Text
                        .CommandText = strSqlQueryString
                        .Transaction = mobjSqlTrans
                        .ExecuteNonQuery()
                    End With
                Next
            End If
            ''''Document Master Update
            strSqlQueryString = ""
            ' The Document update is limited to DocumentType 'PIN', so a gStrDOCID of any other
            ' type changes nothing.
            strSqlQueryString = " UPDATE Document SET ApprovedBy = @ApprovedBy"
            strSqlQueryString = strSqlQueryString & " where  DocumentType = 'PIN'"
            strSqlQueryString = strSqlQueryString & " and Document.DocumentID = @DocumentID"
            With mobjSqlCommand
                .Connection = mobjSqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Transaction = mobjSqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@ApprovedBy", If(gstrUserName, ""))
                .Parameters.AddWithValue("@DocumentID", If(gStrDOCID, ""))
                .ExecuteNonQuery()
            End With
            ''''Indent Master Update
            strSqlQueryString = " Update PurchaseIndent set Status = 'Approved' where "
            ' Drow here is the row left over from the loop, so the indent updated is the one named
            ' by the last line in Tables(1).
            strSqlQueryString = strSqlQueryString & " PurchaseIndent.PurchaseIndentID = " & Drow("PurchaseIndentID") & ""
            With mobjSqlCommand
                .Connection = mobjSqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Transaction = mobjSqlTrans
                .ExecuteNonQuery()
            End With
            mobjSqlTrans.Commit()
            ''''''''Transaction Ends
            strMsg = "Document Approved Successfully"
            objdsMiscelleanous = Nothing
            mobjSqlTrans = Nothing
            mobjSqlCommand = Nothing
        Catch ex As Exception
            strMsg = "ERROR : " & ex.Message
            ''''Transaction Rollback
            mobjSqlTrans.Rollback()
            objdsMiscelleanous = Nothing
            mobjSqlTrans = Nothing
            mobjSqlCommand = Nothing
            objException = ex
        End Try
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
        Return strMsg
    End Function
    ' *********************************************************************************
    '   Function           : Doc_Status_Update
    '   Function Type      : Function
    '   Input Parameters   : Data Set
    '   Output Parameters  : Error Message
    '   Change             :Updating Document Status As Closed
    ' *********************************************************************************
    Public Function Doc_Status_Update(ByVal DsStatusUpdate As DataSet, _
                                 ByVal gstrLocCode As String, _
                                 ByVal gStrLocationID As String, _
                                 ByVal gstrCompCode As String, _
                                 ByVal gstrFinanialYeariD As String, _
                                 ByVal gstrUserName As String, _
                                 ByVal dtdate As Date, _
                                 ByVal gstrIsHOF As String, _
                                 ByVal HOCode As String, _
                                 ByVal gstrFinanialYear As String, _
                                 Optional ByVal Deleterow As String = "") As String
        ' Closes an indent by setting each line in Tables(1), and then the indent itself, to
        ' 'Closed' in one transaction. Line ids are stripped of their outer characters as in
        ' ApproveIndent. Document is not touched, and only DsStatusUpdate is read.
        Dim objException As Exception = Nothing
        Dim mobjSqlConn As SqlConnection
        Dim strMsg As String, Drow As DataRow
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim strSqlQueryString As String
        Dim objdsMiscelleanous As dsMiscelleanous = New dsMiscelleanous
        Dim mobjSqlCommand As New SqlCommand
        mobjSqlConn = mobjDataBase.dbConnection
        Dim mobjSqlTrans As SqlTransaction = mobjSqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
        strMsg = Nothing
        Try
            ''''''''Transaction Begins
            If DsStatusUpdate.Tables(1).Rows.Count <> 0 Then
                For Each Drow In DsStatusUpdate.Tables(1).Rows
                    Dim strProductId As String = ""
                    strProductId = CStr(Drow("PurchaseIndentProductID"))
                    strSqlQueryString = " Update PurchaseIndentProduct set Status = 'Closed' where "
                    strSqlQueryString = strSqlQueryString & " PurchaseIndentProduct.PurchaseIndentProductID in('" & Mid(strProductId, 2, Len(strProductId) - 2) & "') And "
                    strSqlQueryString = strSqlQueryString & " PurchaseIndentProduct.ProductID =  " & Drow("ProductID") & ""
                    With mobjSqlCommand
                        .Connection = mobjSqlConn
                        .CommandType = CommandType.Text
                        .CommandText = strSqlQueryString
                        .Transaction = mobjSqlTrans
                        .ExecuteNonQuery()
                    End With
                Next
            End If
            ''''Indent Master Update
            strSqlQueryString = " Update PurchaseIndent set Status = 'Closed' where "
            ' As in ApproveIndent, the indent closed is the one named by the last row the loop
            ' visited.
            strSqlQueryString = strSqlQueryString & " PurchaseIndent.PurchaseIndentID = " & Drow("PurchaseIndentID") & ""
            With mobjSqlCommand
                .Connection = mobjSqlConn
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Transaction = mobjSqlTrans
                .ExecuteNonQuery()
            End With
            mobjSqlTrans.Commit()
            ''''''''Transaction Ends
            strMsg = "Document Closed  Successfully"
            objdsMiscelleanous = Nothing
            mobjSqlTrans = Nothing
            mobjSqlCommand = Nothing
        Catch ex As Exception
            strMsg = "ERROR : " & ex.Message
            ''''Transaction Rollback
            mobjSqlTrans.Rollback()
            objdsMiscelleanous = Nothing
            mobjSqlTrans = Nothing
            mobjSqlCommand = Nothing
            objException = ex
        End Try
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
        Return strMsg
    End Function
    ' ********************************************************************************************
    '   Function           : SetRightsLabels
    '   Function Type      : Function
    '   Input Parameters   : StrFormName
    '   Output Parameters  : DataSet
    '   Change             : Set Rights Labels
    '*********************************************************************************************
    Public Function SetRightsLabels(ByVal StrFormName As String, _
                            ByVal StrLocId As String, _
                            ByVal StrLobId As String, _
                            ByVal StrCompId As String, _
                            ByVal StrUserId As String) As DataSet
        ' Returns an ExsistInfo table with every IBISRights column for one form, location, user
        ' and company. StrLobId is accepted but not used in the filter.
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim mObjSqlAdapter As SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim mobjSqlDataSet As DataSet
        Dim mobjSqlConn As SqlConnection = mobjDataBase.dbConnection
        Dim strSqlQueryString As String
        Dim mobjException As Exception = Nothing
        mObjSqlAdapter = New SqlDataAdapter
        mobjSqlDataSet = New DataSet
        Try
            ' Only the column side is upper-cased, so under a case-sensitive collation the form
            ' name must be passed in upper case.
            strSqlQueryString = "SELECT * FROM IBISRights WHERE UPPER(FormName) = @FormName" & _
                                " AND LOC_ID = @LocId" & _
                                " and USER_ID = @UserId" & _
                                " AND COM_ID = @CompId "

            With mobjSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSqlQueryString
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@FormName", If(StrFormName, ""))
                .Parameters.AddWithValue("@LocId", If(StrLocId, ""))
                .Parameters.AddWithValue("@UserId", If(StrUserId, ""))
                .Parameters.AddWithValue("@CompId", If(StrCompId, ""))
            End With
            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(mobjSqlDataSet, "ExsistInfo")
            End If
            SetRightsLabels = mobjSqlDataSet
            mObjSqlAdapter = Nothing
            mobjSqlDataSet = Nothing
            mobjSqlCommand = Nothing
        Catch Ex As Exception
            mObjSqlAdapter = Nothing
            mobjSqlDataSet = Nothing
            mobjSqlCommand = Nothing
            mobjException = Ex
        End Try
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing
        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & vbCrLf & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the IsStandardRequired flag from the product's ProductMaterial row, or False when
    ''' there is none. With several rows, the first one returned decides. A NULL flag fails CBool
    ''' and surfaces as an exception.
    ''' </summary>
    Public Function isStandardRequired(ByVal mstrProductID As String) As Boolean
        Dim mdsTemp As New DataSet
        Dim mobjException As Exception = Nothing
        Dim mobjDataBase As New DataBaseAccessSystem
        Dim mObjSqlAdapter As New SqlDataAdapter
        Dim mobjSqlCommand As New SqlCommand
        Dim mstrSqlQueryString As String
        Dim mobjSqlConn As SqlConnection = mobjDataBase.dbConnection
        isStandardRequired = False
        Try
            mstrSqlQueryString = "SELECT IsStandardRequired FROM ProductMaterial"
            mstrSqlQueryString = mstrSqlQueryString & " WHERE ProductID =@ProductID"
            With mobjSqlCommand
                .CommandText = mstrSqlQueryString
                .CommandType = CommandType.Text
                .Connection = mobjSqlConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductID", If(mstrProductID, ""))
            End With

            If Not IsNothing(mobjSqlCommand.Connection) Then
                mObjSqlAdapter.SelectCommand = mobjSqlCommand
                mObjSqlAdapter.Fill(mdsTemp)
            End If
            If Not IsNothing(mdsTemp) Then
                If mdsTemp.Tables(0).DefaultView.Count > 0 Then
                    isStandardRequired = CBool(mdsTemp.Tables(0).DefaultView(0).Item(0))
                End If
            End If

        Catch Ex As Exception
            mobjException = Ex
        End Try
        mObjSqlAdapter = Nothing
        mobjSqlCommand = Nothing
        mdsTemp = Nothing
        If mobjSqlConn.State = ConnectionState.Open Then mobjSqlConn.Close()
        mobjSqlConn = Nothing
        mobjDataBase = Nothing

        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message & vbCrLf & TypeName(Me) & ":" & mobjException.TargetSite.Name)
        Else
            mobjException = Nothing
        End If
    End Function
End Class
