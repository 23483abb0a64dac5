Imports System.Data.SqlClient

Partial Public Class dsProduct
    ''' <summary>
    ''' Returns one table, "Product", holding the Code, the ProductID (cast to text) and the Name of
    ''' products. When strfilter is blank, every row is returned.
    ''' </summary>
    Public Function GetUniqueProduct(Optional ByVal strfilter As String = "", Optional ByVal strProductID As String = "") As DataSet
        Dim ds As DataSet
        Dim dbEx As Exception
        Dim dsres As DataSet
        Dim dbConn As SqlConnection
        Dim drCom As SqlDataAdapter
        Dim dbAccesscom As New DataBaseAccessSystem
        Dim cmdCom As New SqlCommand 'Command
        drCom = New SqlDataAdapter
        ds = New DataSet
        dbConn = dbAccesscom.dbConnection()
        dbEx = Nothing

        Try
            With cmdCom
                .CommandType = CommandType.Text
                ' strfilter is placed verbatim after WHERE, so it must be a complete SQL condition
                ' that refers to product columns, for example "IsActive=1". A filter that is only
                ' spaces is trimmed to nothing, and then no WHERE clause is added.
                .CommandText = "Select Code,cast(product.ProductID as varchar(50)) as ProductID,Name from product" & If(Trim(strfilter) <> "", " where " & strfilter, "")
                .Connection = dbConn
            End With
            ' Fill runs only when the connection helper returned a connection. Otherwise the
            ' DataSet comes back with no tables.
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "Product")
            End If
        Catch dbExp As Exception
            ' The exception is held here rather than rethrown at once. This lets the connection be
            ' closed first; it is rethrown further down.
            dbEx = dbExp
        End Try
        dsres = ds
        ds = Nothing
        drCom = Nothing
        cmdCom = Nothing
        ' Fill restores the connection to the state it found it in. The explicit close therefore
        ' matters only when dbConnection hands back a connection that is already open.
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccesscom = Nothing
        If Not dbEx Is Nothing Then
            ' The rethrown ApplicationException carries the original message, a line break, this
            ' class's type name and the name of the method that raised the error. The original
            ' exception object and its stack trace are not kept.
            Throw New ApplicationException(dbEx.Message & vbCrLf & TypeName(Me) & ":" & dbEx.TargetSite.Name)
        End If
        dbEx = Nothing
        GetUniqueProduct = dsres
    End Function

    ''' <summary>
    ''' Returns True when no active product other than the one with strProductCode already uses
    ''' strProductName. A form can call it while editing a product without that product counting as
    ''' its own duplicate.
    ''' </summary>
    Public Function IsUniqueProductName(ByVal strProductName As String, ByVal strProductCode As String) As Boolean
        Dim intCount As Integer
        Dim ds As DataSet
        Dim dbEx As Exception
        Dim blnUnique As Boolean
        Dim dbConn As SqlConnection
        Dim drCom As SqlDataAdapter
        Dim dbAccesscom As DataBaseAccessSystem
        Dim cmdCom As SqlCommand
        Dim strsql As String = ""
        dbAccesscom = New DataBaseAccessSystem
        cmdCom = New SqlCommand
        drCom = New SqlDataAdapter
        ds = New DataSet
        dbConn = dbAccesscom.dbConnection()
        dbEx = Nothing

        Try
            With cmdCom
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strsql
            End With
            ' The count excludes the row whose code equals @Code and counts only rows with
            ' IsActive=1. For example, renaming product "P01" to "Tablet" counts the other active
            ' products named "Tablet". Inactive products with that name are ignored.
            strsql = "Select count(*) from product where name = @Name and code <> @Code And IsActive=1"
            cmdCom.Parameters.Clear()
            cmdCom.CommandText = strsql
            cmdCom.Parameters.Add("@Name", SqlDbType.VarChar).Value = strProductName
            cmdCom.Parameters.Add("@Code", SqlDbType.VarChar).Value = strProductCode
            ' ExecuteScalar, unlike Fill, does not open the connection itself. It therefore needs
            ' dbConnection to return an open connection. count(*) always yields exactly one row,
            ' so the scalar is never empty.
            intCount = CInt(cmdCom.ExecuteScalar())
            ' A count of 0 means the name is free. Any count of 1 or more, for example 2 other
            ' active products with the name, gives False.
            If intCount < 1 Then
                blnUnique = True
            Else
                blnUnique = False
            End If
        Catch dbExp As Exception
            ' If the query fails, blnUnique stays False. That value is never returned, because the
            ' stored exception is rethrown below.
            dbEx = dbExp
        End Try
        ds = Nothing
        drCom = Nothing
        cmdCom = Nothing
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccesscom = Nothing
        If Not dbEx Is Nothing Then
            Throw New ApplicationException(dbEx.Message & vbCrLf & TypeName(Me) & ":" & dbEx.TargetSite.Name)
        End If
        dbEx = Nothing
        IsUniqueProductName = blnUnique
    End Function

    ''' <summary>
    ''' Lists the product classes that belong to one product group, sorted by class name. They go
    ''' into a table named "ProductClass1", with ProductClassID returned as text.
    ''' </summary>
    Public Function FillProductClass(ByVal StrGroupID As String) As DataSet
        Dim ds As DataSet
        Dim dbEx As Exception
        Dim dsres As DataSet
        Dim dbConn As SqlConnection
        Dim drCom As SqlDataAdapter
        Dim dbAccesscom As New DataBaseAccessSystem
        Dim cmdCom As New SqlCommand 'Command
        drCom = New SqlDataAdapter
        ds = New DataSet
        dbConn = dbAccesscom.dbConnection()
        dbEx = Nothing
        Dim strsql As String

        Try
            ' The inner join with ProductGroup drops any class whose ProductGroupID has no
            ' matching group row. The join adds no columns to the result.
            strsql = "SELECT Productclass.Name as Name,cast(ProductClassID as varchar(50)) as ProductClassID, Productclass.Code as Code FROM ProductClass "
            strsql += " INNER JOIN ProductGroup  ON ProductClass.ProductGroupID = ProductGroup.ProductGroupID"
            strsql = strsql + " where ProductClass.ProductGroupID=@GroupID Order By Name"

            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
            End With
            ' A Nothing group ID is sent as an empty string, so the query matches no real group
            ' instead of failing on a null parameter value.
            cmdCom.Parameters.Add("@GroupID", SqlDbType.VarChar).Value = If(StrGroupID, "")
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "ProductClass1")
            End If
            dsres = ds
            drCom = Nothing
            cmdCom = Nothing
            ds = Nothing
        Catch dbExp As Exception
            drCom = Nothing
            cmdCom = Nothing
            ds = Nothing
            dbEx = dbExp
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccesscom = Nothing
        If Not dbEx Is Nothing Then
            Throw New ApplicationException(dbEx.Message & vbCrLf & TypeName(Me) & ":" & dbEx.TargetSite.Name)
        End If
        dbEx = Nothing
        FillProductClass = dsres
    End Function

    ''' <summary>
    ''' Returns one table, "Product", of products with the names of their class, type, primary unit
    ''' and secondary unit. The rows are narrowed by an optional caller-supplied SQL condition and
    ''' ordered by type name, then product name.
    ''' </summary>
    Public Function OpenProduct(ByVal strfilter As String, ByVal strProdid As String) As DataSet
        Dim ds As DataSet
        Dim dbEx As Exception = Nothing
        Dim dsres As DataSet
        Dim dbAccesscom As New DataBaseAccessSystem
        Dim dbConn As SqlConnection
        Dim cmdCom As New SqlCommand 'Command
        Dim drCom As SqlDataAdapter
        drCom = New SqlDataAdapter
        Dim strsql As String
        ds = New DataSet
        Dim strTmpFil As String = ""
        dbConn = dbAccesscom.dbConnection()

        Try
            ' Class, type and group use inner joins, so a product missing any of them is not
            ' returned. The unit joins are left outer joins, so a product without a unit still
            ' appears, with CodeTypeName or SecUom set to NULL.
            strsql = "SELECT cast(Product.Productid as varchar(50)) as ProductID,Product.code,Product.name,Product.Price,ProductClass.Name AS ProductClassName,"
            strsql += "Code.Name AS CodeTypeName,ProductType.Name AS ProductTypeName, OldCode,"
            strsql += " SecUom.Name as SecUom, product.Formula"
            strsql += " FROM         Product INNER JOIN"
            strsql += " ProductClass ON Product.ProductClassID = ProductClass.ProductClassID INNER JOIN"
            strsql += " ProductType ON Product.ProductTypeID = ProductType.ProductTypeID INNER JOIN"
            strsql += " ProductGroup ON ProductClass.ProductGroupID = ProductGroup.ProductGroupID LEFT OUTER JOIN"
            strsql += " Code ON Product.UnitID = Code.CodeID "
            ' The Code table is joined twice. The alias SecUom keeps the secondary-unit name apart
            ' from the primary-unit name taken from Code.
            strsql += " LEFT OUTER JOIN Code SecUom ON Product.SecUnitID = SecUom.CodeID"

            ' Each condition is added with a trailing " AND " so that several could be chained.
            ' The last " AND " is then cut off below.
            If Trim(strfilter) <> "" Then
                strTmpFil = strTmpFil + strfilter + " AND "
            End If

            If Trim(strTmpFil) <> "" Then
                ' The last 5 characters are removed, which is the length of " AND ". For example,
                ' strfilter "IsActive=1" becomes "IsActive=1 AND ", which has 15 characters. LSet
                ' to 10 gives back "IsActive=1".
                strTmpFil = Trim(LSet(strTmpFil, Len(strTmpFil) - 5))
            End If

            ' The WHERE clause is added only when a non-blank filter remains, so an empty filter
            ' returns every joined product.
            If strTmpFil <> "" Then
                strsql = strsql + " WHERE " + strTmpFil

            End If


            strsql += " Order By ProductType.Name, Product.Name  "

            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
            End With
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "Product")
            End If
            dsres = ds
            drCom = Nothing
            cmdCom = Nothing
            ds = Nothing
        Catch dbExp As Exception
            drCom = Nothing
            cmdCom = Nothing
            ds = Nothing
            dbEx = dbExp
        End Try
        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccesscom = Nothing
        If Not dbEx Is Nothing Then
            Throw New ApplicationException(dbEx.Message & vbCrLf & TypeName(Me) & ":" & dbEx.TargetSite.Name)
        End If
        dbEx = Nothing
        OpenProduct = dsres


    End Function
    ''' <summary>
    ''' Builds one DataSet describing a single product. It fills several named tables from the main
    ''' connection, then adds copies of the tables from GetProductParameter. Finally, when the
    ''' product has a SND_PROD_ID, it adds the "SND" table from GetSndData, which uses a connection
    ''' of its own.
    ''' </summary>
    Public Function GetProduct(Optional ByVal strfilter As String = "", Optional ByVal strProductID As String = "") As DataSet
        Dim dsres1 As DataSet
        Dim dbEx As Exception = Nothing
        Dim dbAccesscom As New DataBaseAccessSystem
        Dim dbConn As SqlConnection
        Dim cmdCom As New SqlCommand 'Command
        Dim drCom As SqlDataAdapter
        drCom = New SqlDataAdapter
        Dim strsql As String
        Dim ds As DataSet
        ds = New DataSet
        dbConn = dbAccesscom.dbConnection()
        Dim dsMul As DataSet
        dsMul = New DataSet
        Dim prodTypeName As String
        Dim prodSndCode As String

        Try
            ' Every ID column is cast to varchar(50), so callers receive IDs as text. BatchPrefix
            ' is wrapped in isnull, so it reads as an empty string instead of NULL.
            strsql = "SELECT cast(Product.Productid as varchar(50)) as ProductID,Product.code,Product.Oldcode,Product.name,Product.Price, ProductClass.Name AS ProductClassName," & _
                     "  Product.Fraction , Product.Price , Product.Specification ,  product.LobID, l.LobName, " & _
                     "      Product.ShelfLifeInMonths , Product.IsContractorProduct , cast(Product.POUOM as varchar(50)) as POUOM , cast(Product.StoreUOM as varchar(50)) as StoreUOM , Product.ConvFactor , Product.IsActive, " & _
                     " ProductGroup.Name AS ProductGroupName," & _
                     " ProductType.Name AS ProductTypeName,Code.Name AS CodeTypeName," & _
                     " SecUom.Name as SecUom, product.Formula," & _
                     " ProductPrice.Price1, ProductPrice.Price2," & _
                     " cast(ProductMaterial.ProductMaterialID as varchar(50)) as ProductMaterialID, ProductMaterial.PurchaseMaxTolerance," & _
                     " ProductMaterial.PurchaseMinTolerance, ProductMaterial.RetestDays, ProductMaterial.SamplingQuantity," & _
                     " ProductMaterial.RoundOffValue, ProductMaterial.IsArRequired, ProductMaterial.IsStandardRequired," & _
                     " ProductMaterial.UpperCoverNorm, ProductMaterial.LowerCoverNorm, ProductMaterial.BagSize,Code_1.Name as POUOMName,Code_2.Name as StoreUOMName, Product.PYCNumber, isnull(Product.BatchPrefix,'') as BatchPrefix"
            strsql += " FROM         Product INNER JOIN"
            strsql += " ProductClass ON Product.ProductClassID = ProductClass.ProductClassID INNER JOIN"
            strsql += " ProductType ON Product.ProductTypeID = ProductType.ProductTypeID INNER JOIN"
            strsql += " ProductGroup ON ProductClass.ProductGroupID = ProductGroup.ProductGroupID LEFT OUTER JOIN"
            strsql += " Code ON Product.UnitID = Code.CodeID LEFT OUTER JOIN"
            ' Code is joined three more times under the aliases Code_2, Code_1 and SecUom. These
            ' give the store-unit, purchase-unit and secondary-unit names beside the primary unit
            ' name.
            strsql += " Code Code_2 ON Product.StoreUOM = Code_2.CodeID LEFT OUTER JOIN"
            strsql += " Code Code_1 ON Product.POUOM = Code_1.CodeID LEFT OUTER JOIN"
            ' ProductMaterial, ProductPrice and comlineofbusiness are outer-joined. A product
            ' lacking rows in those tables is still returned, with NULL in their columns.
            strsql += " ProductMaterial ON Product.ProductID = ProductMaterial.ProductID LEFT OUTER JOIN"
            strsql += " ProductPrice ON Product.ProductID = ProductPrice.ProductID LEFT OUTER JOIN comlineofbusiness l ON l.lobID = Product.lobID"
            strsql += " LEFT OUTER JOIN Code SecUom ON Product.SecUnitID = SecUom.CodeID"
            strsql = strsql + " where Product.Productid = @ProductID "

            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
            End With
            cmdCom.Parameters.Clear()
            ' @ProductID stays attached to cmdCom after this Fill. The ProductPack query below
            ' therefore reuses it without adding it again.
            cmdCom.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProductID, "")
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "Product")
            End If

            ' ProductPack rows are matched on SemiProductID, not ProductID. This lists the packs
            ' whose SemiProductID is the requested product, each with the name of its own product.
            strsql = "SELECT cast(ProductPack.ProductPackID as varchar(50)) as ProductPackID, cast(ProductPack.ProductID as varchar(50)) as ProductID, Product.Name,"
            strsql += " ProductPack.Packsize,cast(ProductPack.SemiProductID as varchar(50)) as SemiProductID"
            strsql += " FROM ProductPack INNER JOIN Product ON ProductPack.ProductID = Product.ProductID"
            ' When strProductID is blank, no WHERE clause is added, and every pack row is
            ' returned.
            If Len(Trim(strProductID)) > 0 Then
                strsql += " Where ProductPack.SemiProductID = @ProductID"
            End If
            strsql += " Order By Product.ProductOrderBy "

            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
            End With
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "ProductPack")
            End If
            ' The parameters are cleared before cmdCom and drCom are handed to
            ' GetProductParameter. This gives that method an empty parameter list to fill.
            cmdCom.Parameters.Clear()
            dsMul = Me.GetProductParameter(strProductID, cmdCom, drCom)
            ' Each table is copied because a DataTable can belong to only one DataSet. Adding the
            ' originals from dsMul would raise an ArgumentException.
            For I As Integer = 0 To dsMul.Tables.Count - 1
                ds.Tables.Add(dsMul.Tables(I).Copy)
            Next
            cmdCom.Parameters.Clear()
            ' The parameter is added again after GetProductParameter, because the standard,
            ' vendor, plant and scalar queries below all reference @ProductID.
            cmdCom.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProductID, "")

            ' Each standard row gets the standard's name from Code. It also gets UserStdName from
            ' ProductStandard's own Name column.
            strsql = "SELECT cast(ProductStandard.ProductStandardID as varchar(50)) as ProductStandardID, cast(ProductStandard.StandardID as varchar(50)) as StandardID,Code.Name, "
            strsql += " cast(ProductStandard.ProductID as varchar(50)) as Productid, ProductStandard.Name AS UserStdName"
            strsql += " FROM ProductStandard INNER JOIN Code ON ProductStandard.StandardID = Code.CodeID"
            If Len(Trim(strProductID)) > 0 Then
                strsql += " WHERE (ProductStandard.ProductID = @ProductID)"
            End If
            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
            End With
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "ProductStandard")
            End If


            ' Vendor rows pair ProductVendor with the supplier's code and name from ComSuppMstr,
            ' together with the vendor's own item code and name.
            strsql = "SELECT cast(ProductVendor.ProductVendorID as varchar(50)) as ProductVendorID, cast(ProductVendor.VendorID as varchar(50)) as VendorID, ComSuppMstr.SupplierCode,"
            strsql += " ComSuppMstr.SupplierName, ProductVendor.VendorItemCode, "
            strsql += " ProductVendor.VendorItemName, ProductVendor.ProductID FROM ProductVendor "
            strsql += " INNER JOIN ComSuppMstr ON ProductVendor.VendorID = ComSuppMstr.SupplierID"
            If Len(Trim(strProductID)) > 0 Then
                strsql += " WHERE (ProductVendor.ProductID = @ProductID)"
            End If
            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
            End With
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "Vendor")
            End If

            ' Like ProductPack, ProductPlant is matched on SemiProductID. It yields the batch
            ' size, unit and yield for each plant tied to the product.
            strsql = "SELECT cast(ProductPlant.PlantProductID as varchar(50)) as PlantProductID , cast(ProductPlant.PlantID as varchar(50)) as Plantid, Plant.Code, Plant.Name,"
            strsql += " ProductPlant.BatchSize, ProductPlant.BatchUnit, ProductPlant.Yield,"
            strsql += " cast(ProductPlant.SemiProductID as varchar(50)) as SemiProductID "
            strsql += " FROM ProductPlant INNER JOIN Plant ON ProductPlant.PlantID = Plant.PlantID"
            If Len(Trim(strProductID)) > 0 Then
                strsql += " WHERE (ProductPlant.SemiProductID = @ProductID)"
            End If
            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
            End With
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "ProductPlant")
            End If

            ' This query has no WHERE clause. The "CoverNorm" table holds location cover norms for
            ' every product, ordered by ProductOrderBy, whatever product was requested.
            strsql = "SELECT cast(ProductLocCN.LocationCNID as varchar(50)) as LocationCNID, cast(ProductLocCN.ProductID as varchar(50)) as ProductID, cast(ProductLocCN.LocationID as varchar(50)) as LocationID,"
            strsql += " ProductLocCN.CoverNorm, Product.Code, Product.Name As ProductName, Location.Name"
            strsql += " FROM Product INNER JOIN ProductLocCN ON Product.ProductID = ProductLocCN.ProductID"
            strsql += " INNER JOIN comlocMstr Location ON ProductLocCN.LocationID = Location.LocationID"
            strsql += " Order By Product.ProductOrderBy"
            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
            End With
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "CoverNorm")
            End If

            ' isnull turns a NULL SND_PROD_ID into an empty string. When no product row matches,
            ' ExecuteScalar returns Nothing, and Convert.ToString turns that into an empty string
            ' as well. Either way, prodSndCode is "".
            strsql = "Select isnull(SND_PROD_ID,'') SND_PROD_ID  from Product "
            strsql += " where productid = @ProductID"
            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
                prodSndCode = Convert.ToString(.ExecuteScalar)
            End With

            ' getting product type name from Product Type table
            strsql = "select ProductType.Name from Product inner join ProductType ON ProductType.ProductTypeID=Product.ProductTypeID"
            strsql += " where productid = @ProductID"
            With cmdCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConn
                ' The type name read here is passed to GetSndData, which picks its connection
                ' according to whether this name contains "Export".
                prodTypeName = Convert.ToString(.ExecuteScalar)
            End With


            ' The main connection is closed before GetSndData runs, because that method obtains
            ' and closes its own connection.
            If dbConn.State = ConnectionState.Open Then
                dbConn.Close()
            End If

            ' dbConn is set to Nothing after the close. That is why the cleanup after the Try
            ' checks for Nothing before reading State.
            dbConn = Nothing

            ' The "SND" table is added only when the product has a non-empty SND_PROD_ID.
            ' Otherwise the returned DataSet simply lacks that table.
            If prodSndCode <> "" Then
                ds.Tables.Add(Me.GetSndData(prodSndCode, prodTypeName).Tables("SND").Copy)
            End If


            dsres1 = ds
            drCom = Nothing
            cmdCom = Nothing
            ds = Nothing
        Catch dbExp As Exception
            drCom = Nothing
            cmdCom = Nothing
            ds = Nothing
            dbEx = dbExp
        End Try
        ' On success dbConn is already Nothing. On failure before the early close it may still be
        ' open, so both cases are handled here.
        If Not dbConn Is Nothing AndAlso dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbAccesscom = Nothing
        If Not dbEx Is Nothing Then
            Throw New ApplicationException(dbEx.Message & vbCrLf & TypeName(Me) & ":" & dbEx.TargetSite.Name)
        End If
        dbEx = Nothing
        GetProduct = dsres1


    End Function


    ''' <summary>
    ''' Reads one SndHoProduct row into a table named "SND". It renames the columns to the names
    ''' GetProduct's callers use and adds an empty PYCNumber column.
    ''' </summary>
    Public Function GetSndData(ByVal strSndID As String, ByVal strProdTypeID As String) As DataSet


        Dim dbEx As Exception = Nothing
        Dim dsres As DataSet
        Dim da As New SqlDataAdapter

        Dim dbAccess As New DataBaseAccessSystem
        Dim dbConn As SqlConnection
        Dim drCom As New SqlDataAdapter
        dbConn = Nothing
        ' String.Contains is case-sensitive. A type name such as "Export Tablets" uses the main
        ' connection, while "export" or any other name uses dbConnection_SND_POSTING.
        If strProdTypeID.Contains("Export") Then
            dbConn = dbAccess.dbConnection
        Else
            dbConn = dbAccess.dbConnection_SND_POSTING
        End If

        Dim dbTrans As SqlClient.SqlTransaction
        ' BeginTransaction needs an open connection, so this relies on both connection helpers
        ' returning connections that are already open.
        dbTrans = dbConn.BeginTransaction

        Dim cmdCom As New SqlCommand 'Command
        Dim strsql As String
        Dim ds As DataSet
        ds = New DataSet

        Try
            strsql = "select  sp.prod_id as SndProdID, sp.prod_code as ProdCode, sp.prod_short_name "
            strsql += " as ProductShortName, sp.prod_identity as ProductIdentity, "
            strsql += " sp.prod_near_exp_month as NearExpMnths, sp.Weight, sp.carton_per_Shipper as CartonsPerShipper, "
            strsql += " sp.packs_per_carton as PacksPerCarton, sp.IsCombi_Pack as IsCombiPack, "
            ' PYCNumber is a constant empty column. It gives the "SND" table the same PYCNumber
            ' column that GetProduct's main query returns.
            strsql += " sp.batch_item as IsBatchControl, sp.stck_margin as StockMargin , '' as PYCNumber"
            strsql += " from SndHoProduct sp "

            strsql = strsql + " where sp.PROD_ID = @SndID"

            With cmdCom
                .Connection = dbConn
                .CommandType = CommandType.Text
                .CommandText = strsql
                ' A command run on a connection with a pending local transaction must have that
                ' transaction assigned. Otherwise SqlClient raises an InvalidOperationException.
                .Transaction = dbTrans
            End With
            cmdCom.Parameters.Add("@SndID", SqlDbType.VarChar).Value = If(strSndID, "")
            If Not IsNothing(cmdCom.Connection) Then
                drCom.SelectCommand = cmdCom
                drCom.Fill(ds, "SND")
            End If
            ' The transaction is not committed here. Only a read is done inside it, and closing
            ' the connection below ends it.
            dsres = ds
            ds = Nothing
            cmdCom = Nothing

        Catch dbExp As Exception

            cmdCom = Nothing
            dbEx = dbExp
        End Try

        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing
        dbAccess = Nothing
        If Not dbEx Is Nothing Then
            Throw New ApplicationException(dbEx.Message & vbCrLf & TypeName(Me) & ":" & dbEx.TargetSite.Name)
        End If
        dbEx = Nothing
        GetSndData = dsres


    End Function


    ''' <summary>
    ''' Returns a table named "Attributes" with every column of SndHoProduct, its attribute rows,
    ''' the matching SndIBISProductAttribute rows and the analysis rows, for one PROD_ID.
    ''' </summary>
    Public Function GetAttributes(ByVal strProductID As String) As DataSet
        Dim dbConn As SqlConnection
        Dim dbEx As Exception = Nothing
        Dim ds As New DataSet
        Dim dsres As DataSet
        Dim cmdCom As New SqlCommand
        Dim drCom As New SqlDataAdapter
        Dim dbAccess As New DataBaseAccessSystem
        Dim strsql As String


        Try
            ' The connection is obtained inside the Try, so an error from the connection helper is
            ' caught and rethrown in the same wrapped form as query errors.
            dbConn = dbAccess.dbConnection()
            ' All four tables are inner-joined. An attribute row is returned only if it has both a
            ' matching SndIBISProductAttribute row and a matching SndHoProductAnalysis row.
            strsql = "SELECT * from SndHoProduct Inner Join  SndHoProductAttribute ON SndHoProduct.PROD_ID = SndHoProductAttribute.PROD_ID INNER JOIN  SndIBISProductAttribute ON SndIBISProductAttribute.PROD_ATTB_ID = SndHoProductAttribute.PROD_ATTB_ID INNER JOIN  SndHoProductAnalysis ON SndHoProductAttribute.PROD_ANAL_ID = SndHoProductAnalysis.PROD_ANAL_ID  WHERE (SndHoProduct.PROD_ID = @ProductID) ORDER BY SndHoProduct.PROD_ID "


            With cmdCom
                .CommandType = CommandType.Text
                .Connection = dbConn
                .CommandText = strsql
            End With
            cmdCom.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProductID, "")

            drCom.SelectCommand = cmdCom
            drCom.Fill(ds, "Attributes")
            dsres = ds
        Catch dbExp As Exception
            dbEx = dbExp
        End Try

        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing

        ds = Nothing
        dbAccess = Nothing
        drCom = Nothing

        If Not dbEx Is Nothing Then
            Throw New ApplicationException(dbEx.Message & vbCrLf & TypeName(Me) & ":" & dbEx.TargetSite.Name)
        End If
        dbEx = Nothing


        GetAttributes = dsres

    End Function


    ''' <summary>
    ''' Lists the component products of one combination product. Each row carries the component's
    ''' ID, code, name, quantity and free quantity.
    ''' </summary>
    Public Function GetProdCombination(ByVal strProductID As String) As DataSet
        Dim dbConn As SqlConnection
        Dim dbEx As Exception = Nothing
        Dim ds As New DataSet
        Dim dsres As DataSet
        Dim cmdCom As New SqlCommand
        Dim drCom As New SqlDataAdapter
        Dim dbAccess As New DataBaseAccessSystem
        Dim strsql As String

        Try
            dbConn = dbAccess.dbConnection()
            ' SndHoProduct appears twice. The unaliased copy is the combination product filtered
            ' by @ProductID, and SndHoProduct_1 is each component reached through COMP_PROD_ID.
            strsql = " SELECT SndHoProduct_1.PROD_ID as ProdID, SndHoProduct_1.PROD_CODE as ProdCode, " & _
                    " SndHoProduct_1.Prod_Name as ProdName, " & _
                    " SndHoProductCombination.Qty,SndHoProductCombination.FREE_QTY as FreeQty " & _
                    " FROM  SndHoProduct INNER JOIN " & _
                    " SndHoProductCombination ON " & _
                    " SndHoProduct.PROD_ID = SndHoProductCombination.PROD_ID INNER JOIN " & _
                    " SndHoProduct SndHoProduct_1 ON SndHoProductCombination.COMP_PROD_ID = SndHoProduct_1.PROD_ID  " & _
                    " WHERE (SndHoProduct.PROD_ID = @ProductID) " & _
                    " ORDER BY SndHoProduct.PROD_ID "


            With cmdCom
                .CommandType = CommandType.Text
                .Connection = dbConn
                .CommandText = strsql
            End With
            cmdCom.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProductID, "")

            drCom.SelectCommand = cmdCom
            ' Fill is called without a table name, so the result lands in the adapter's default
            ' table name, "Table". Callers must read Tables(0) or "Table".
            drCom.Fill(ds)
            dsres = ds
        Catch dbExp As Exception
            dbEx = dbExp
        End Try

        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing

        ds = Nothing
        dbAccess = Nothing
        drCom = Nothing

        If Not dbEx Is Nothing Then
            Throw New ApplicationException(dbEx.Message & vbCrLf & TypeName(Me) & ":" & dbEx.TargetSite.Name)
        End If
        dbEx = Nothing


        GetProdCombination = dsres
    End Function


    ''' <summary>
    ''' Returns the SndHoProductAnalysis rows whose PROD_Attb_ID matches a LIKE pattern, in a table
    ''' named "Table". With the default pattern, every row with a non-null PROD_Attb_ID is returned.
    ''' </summary>
    Public Function OpenProductAnalysis(Optional ByVal strProductAnalID As String = "%") As DataSet
        Dim dbConn As SqlConnection
        Dim dbEx As Exception = Nothing
        Dim ds As New DataSet
        Dim dsres As DataSet
        Dim cmdCom As New SqlCommand
        Dim drCom As New SqlDataAdapter
        Dim dbAccess As New DataBaseAccessSystem
        Dim strsql As String

        Try
            dbConn = dbAccess.dbConnection()
            strsql = " SELECT * FROM SndHoProductAnalysis   "
            ' LIKE lets the argument act as a pattern. "%" matches every non-null value, and an ID
            ' without % or _ matches only that exact ID.
            strsql += " WHERE SndHoProductAnalysis.PROD_Attb_ID like @ProductAnalID"

            With cmdCom
                .CommandType = CommandType.Text
                .Connection = dbConn
                .CommandText = strsql
            End With
            ' A Nothing argument is sent as an empty pattern, which matches only empty
            ' PROD_Attb_ID values, not every row.
            cmdCom.Parameters.Add("@ProductAnalID", SqlDbType.VarChar).Value = If(strProductAnalID, "")

            drCom.SelectCommand = cmdCom
            drCom.Fill(ds)
            dsres = ds
        Catch dbExp As Exception
            dbEx = dbExp
        End Try

        If dbConn.State = ConnectionState.Open Then
            dbConn.Close()
        End If
        dbConn = Nothing

        ds = Nothing
        dbAccess = Nothing
        drCom = Nothing

        If Not dbEx Is Nothing Then
            Throw New ApplicationException(dbEx.Message & vbCrLf & TypeName(Me) & ":" & dbEx.TargetSite.Name)
        End If
        dbEx = Nothing


        OpenProductAnalysis = dsres
    End Function
End Class
