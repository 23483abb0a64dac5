' Reads and deletes product master data in SQL Server through ADO.NET, using a connection from
' DataBaseAccessSystem.dbConnection. GetProductGroup runs a series of SELECTs on one shared
' command and adapter, filling named tables of a single DataSet with lookup lists. It then passes
' the same command and adapter to GetProductParameter and copies that method's two tables in.
' DeleteProduct binds one @ProductID parameter and runs a DELETE against each product-related
' table, ending with the Product row itself. Each public method closes its connection if it is
' still open and rethrows any failure as an ApplicationException tagged with the class name and
' the failing method.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System

Partial Public Class dsProduct

#Region "dsProduct.vb Property"

#End Region

    ''' <summary>
    ''' Returns one DataSet whose tables are read by name: ProductGroup, ProductClass, ProductType,
    ''' ProductUOM, ProductPack, ProductStandard, Vendor, ProductPlant, Location, productQcParameter
    ''' and ProductParameter.
    ''' </summary>
    Public Function GetProductGroup() As DataSet

        Dim dsAccessSystem As New DataBaseAccessSystem
        ' One command and one adapter serve every query. Each block below overwrites CommandText
        ' before its own Fill, so a block's text must be set before that Fill runs.
        Dim sqlCmd As New SqlCommand
        Dim sqlDa As New SqlDataAdapter
        Dim I As Integer

        Dim ocat As DataSet = New DataSet

        ' get the complete database connection object
        Dim sqlConn As SqlConnection = dsAccessSystem.dbConnection()
        ' Holds any exception caught below so that the connection cleanup runs before the
        ' exception is rethrown.
        Dim err As Exception = Nothing

        Dim rs As DataSet = New DataSet
        Dim statement As String

        ' Every query casts its ID column to varchar(50), so each ID reaches the DataSet as a
        ' string rather than in its stored column type.
        Try

            '===================================================================
            statement = "SELECT Name,cast( ProductGroupID as varchar(50)) as ProductGroupID, Code  " & _
                        " From ProductGroup  Order By Name"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
            End With

            sqlDa.SelectCommand = sqlCmd
            ' Fill opens the connection itself when it is closed and closes it again afterwards,
            ' leaving an already open connection open. The rows go into a table named by the
            ' second argument, which is created if absent.
            sqlDa.Fill(ocat, "ProductGroup")
            '===================================================================
            ' Class
            '===================================================================
            statement = "SELECT Productclass.Name as Name,cast(ProductClassID as varchar(50)) as ProductClassID, " & _
                        "Productclass.Code as Code FROM ProductClass "
            ' The inner join keeps only classes whose ProductGroupID matches an existing group
            ' row; classes without a matching group are left out of the list.
            statement &= " INNER JOIN ProductGroup  ON ProductClass.ProductGroupID = " & _
                         "ProductGroup.ProductGroupID Order By Name"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
            End With

            sqlDa.SelectCommand = sqlCmd
            sqlDa.Fill(ocat, "ProductClass")
            '===================================================================
            ' Product Type
            '===================================================================
            statement = "SELECT name,cast(producttypeid as varchar(50)) as ProductTypeID,Code,ProductTypeDefination FROM ProductTYpe "
            statement &= " Order By Name"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
            End With

            sqlDa.SelectCommand = sqlCmd
            sqlDa.Fill(ocat, "ProductType")


            '===================================================================
            ' Product UOM
            '===================================================================
            With sqlCmd
                .CommandType = CommandType.Text
                ' Units of measure are the Code rows whose CodeType has the name 'Unit'. The
                ' Standard list further down filters on CodeType.Code instead.
                .CommandText = "SELECT code.name as Name ,cast(Codeid as varchar(50)) as CodeID,Code.Code as Code " & _
                               " FROM Code INNER JOIN CodeType ON Code.CodeTypeID = CodeType.CodeTypeID " & _
                               "WHERE CodeType.Name = 'Unit' Order By Code.Name"
                .Connection = sqlConn
            End With

            sqlDa.SelectCommand = sqlCmd
            sqlDa.Fill(ocat, "ProductUOM")
            '===================================================================
            ' ProductPack
            '===================================================================
            statement = ""
            ' Only products whose type definition is 'FG' are listed. The display name appends the
            ' type code in braces: a product named 'Bolt' with type code 'X1' gives 'Bolt   {X1}',
            ' with three spaces. If either part is NULL, the whole Name is NULL under SQL Server's
            ' default concatenation setting.
            statement = "SELECT Product.Code,cast(Product.ProductID as varchar(50)) as ProductID," & _
                            "(Product.Name + '   {' + ProductType.Code + '}') As Name  " & _
                            "FROM Product INNER JOIN " & _
                            "ProductType ON Product.ProductTypeID = ProductType.ProductTypeID " & _
                            "WHERE (ProductType.ProductTypeDefination ='FG') Order By Product.Name"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
            End With

            sqlDa.SelectCommand = sqlCmd
            sqlDa.Fill(ocat, "ProductPack")
            '===================================================================
            'Product Standard
            '===================================================================
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = "SELECT  Code.Code,cast(Code.CodeID as varchar(50)) as CodeID," & _
                               " Code.Name FROM Code INNER JOIN CodeType ON " & _
                               "Code.CodeTypeID = CodeType.CodeTypeID WHERE " & _
                               "(CodeType.Code = 'Standard') Order by Code.Code"

                .Connection = sqlConn
            End With

            sqlDa.SelectCommand = sqlCmd
            sqlDa.Fill(ocat, "ProductStandard")
            '===================================================================
            'Product Vendor
            '===================================================================
            With sqlCmd
                .CommandType = CommandType.Text
                ' Only suppliers with Approved = 'Y' appear in the Vendor table.
                .CommandText = "SELECT  SupplierCode,cast(SupplierID as varchar(50)) as SupplierID, SupplierName From ComSuppMstr WHERE  " & _
                               "(Approved = 'Y') ORDER BY SupplierCode"

                .Connection = sqlConn
            End With

            sqlDa.SelectCommand = sqlCmd
            sqlDa.Fill(ocat, "Vendor")
            ' Plant
            '===================================================================
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = "SELECT  Plant.Code,cast(PlantID as varchar(50)) as PlantID, Plant.Name " & _
                                "FROM Plant ORDER BY Plant.Code"

                .Connection = sqlConn
            End With

            sqlDa.SelectCommand = sqlCmd
            sqlDa.Fill(ocat, "ProductPlant")
            'Location
            '===================================================================
            With sqlCmd
                .CommandType = CommandType.Text
                ' comlocMstr is aliased as Location, so the ORDER BY can refer to Location.Code.
                .CommandText = "SELECT code,cast(LocationID as varchar(50)) as LocationID,name " & _
                                " FROM comlocMstr Location ORDER BY Location.Code"

                .Connection = sqlConn
            End With

            sqlDa.SelectCommand = sqlCmd
            sqlDa.Fill(ocat, "Location")
            ' GetProductParameter reuses this command and adapter, which still carry the
            ' connection and CommandType set above. Passing an empty ID makes it substitute its
            ' fixed placeholder ID.
            rs = GetProductParameter("", sqlCmd, sqlDa)

            For I = 0 To rs.Tables.Count - 1
                ' A DataTable can belong to only one DataSet, and each of these is still owned by
                ' rs. Adding the original would throw, so each table is copied, rows included,
                ' before being added to ocat.
                ocat.Tables.Add(rs.Tables(I).Copy())
            Next
            ' The function's return value takes the reference here, so clearing ocat below does
            ' not change what the caller receives.
            GetProductGroup = ocat

        Catch e As Exception
            err = e
        End Try

        ' This runs after both success and failure, because the Catch only stores the exception.
        ' It matters when the connection is already open, since Fill leaves the connection in the
        ' state it found it.
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        dsAccessSystem = Nothing
        rs = Nothing
        sqlDa = Nothing
        sqlCmd = Nothing
        ocat = Nothing

        If err IsNot Nothing Then
            ' The exception is replaced by an ApplicationException whose message is the original
            ' text, a line break, then 'dsProduct:' and the TargetSite name of the method that
            ' threw. The original exception is not attached as an inner exception.
            Throw New System.ApplicationException(err.Message + vbCrLf + TypeName(Me) + ":" + err.TargetSite.Name)
        End If
        err = Nothing

    End Function

    ''' <summary>
    ''' Precondition: sqlcmd must already have its Connection and CommandType set, since only
    ''' CommandText and the parameters change here. It returns productQcParameter, the parameters
    ''' linked to one product with their baseValue, and ProductParameter, every parameter ordered by
    ''' Code.
    ''' </summary>
    Private Function GetProductParameter(ByVal strProductID As String, ByVal sqlcmd As sqlcommand, _
                                           ByVal sqlDa As sqlDataAdapter) As DataSet
        Dim ocat As DataSet = New DataSet
        Dim err As Exception = Nothing
        Dim statement As String

        Try
            ' An empty ID is replaced by a fixed GUID-formatted string, so @QCProductID is always
            ' bound to a value of that shape.
            If strProductID = "" Then
                strProductID = "00000000-0000-0000-0000-000000000000"
            End If
            statement = "SELECT cast(ProductQCParameter.ParameterID as varchar(50)) as ParameterID, "
            statement &= " Parameter.Name,baseValue FROM ProductQCParameter "
            statement &= " INNER JOIN Parameter ON ProductQCParameter.ParameterID = Parameter.ParameterID"
            statement &= " Where (ProductQCParameter.ProductID = @QCProductID)"

            sqlcmd.CommandText = statement
            ' AddWithValue infers the parameter type from the String value, so the ID is sent as
            ' text and SQL Server performs the comparison with ProductID.
            Dim prmProduct As SqlParameter = sqlcmd.Parameters.AddWithValue("@QCProductID", strProductID)
            sqlDa.SelectCommand = sqlcmd
            sqlDa.Fill(ocat, "productQcParameter")
            ' The parameter is removed right after its Fill, so the shared command goes back to
            ' the caller with the same parameter collection it arrived with.
            sqlcmd.Parameters.Remove(prmProduct)

            ' This query takes no parameters. It orders by Code even though only ParameterID and
            ' Name are returned.
            statement = "SELECT  cast(ParameterID as varchar(50)) as ParameterID, Name From Parameter ORDER BY Code"
            sqlcmd.CommandText = statement
            sqlDa.SelectCommand = sqlcmd
            sqlDa.Fill(ocat, "ProductParameter")

            GetProductParameter = ocat

        Catch e As Exception
            err = e
        End Try

        ' When called from GetProductGroup, a failure is wrapped twice. The final message is the
        ' original text, then 'dsProduct:' plus the failing method, then a second
        ' 'dsProduct:GetProductParameter' suffix, each on its own line.
        If err IsNot Nothing Then
            Throw New System.ApplicationException(err.Message + vbCrLf + TypeName(Me) + ":" + err.TargetSite.Name)
        End If
        err = Nothing
        ocat = Nothing

    End Function

    ''' <summary>
    ''' Deletes one product and its dependent rows and returns the text "True" on success, because
    ''' Visual Basic converts the Boolean assigned to the String result.
    ''' </summary>
    Public Function DeleteProduct(ByVal strProductID As String) As String

        Dim dsAccessSystem As New DataBaseAccessSystem
        Dim sqlCmd As New SqlCommand
        Dim sqlDa As New SqlDataAdapter
        ' Unlike Fill, ExecuteNonQuery does not open the connection itself, so this method relies
        ' on dbConnection returning a connection that is already open.
        Dim sqlConn As SqlConnection = dsAccessSystem.dbConnection()

        Dim err As Exception = Nothing
        Dim statement As String

        Try
            ' One parameter, bound once to the trimmed ID, serves every DELETE below, since only
            ' CommandText changes between them. For example, '  ABC ' is matched as 'ABC'.
            sqlCmd.Parameters.AddWithValue("@ProductID", Trim(strProductID))
            'Delete ProductPrice
            '=====================================================================
            statement = "DELETE FROM [ProductPrice] "
            statement += "WHERE [ProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                ' The affected-row count is ignored, so a table with no rows for this product
                ' simply produces no change.
                .ExecuteNonQuery()
            End With

            'Delete ProductPack
            '=====================================================================
            statement = "DELETE FROM [ProductPack] "
            statement += "WHERE [ProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With

            ' Delete Product Material
            '=====================================================================
            statement = "DELETE FROM [ProductMaterial] "
            statement += "WHERE [ProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With

            ' Delete Product sales
            '=====================================================================
            statement = "DELETE FROM [ProductSales] "
            statement += "WHERE [ProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With

            ' Delete Product QC Parameter
            '=====================================================================
            statement = "DELETE FROM [ProductQCParameter] "
            statement += "WHERE [ProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With

            ' Delete ProductStandard
            '=====================================================================
            statement = "DELETE FROM [ProductStandard] "
            statement += "WHERE [ProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With

            ' Delete ProductVendor
            '=====================================================================
            statement = "DELETE FROM [ProductVendor] "
            statement += "WHERE [ProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With

            ' Delete ProductPlant
            '=====================================================================
            statement = "DELETE FROM [ProductPlant] "
            ' ProductPlant identifies the product by its SemiProductID column, but the same
            ' @ProductID value is used to match it.
            statement += "WHERE [SemiProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With

            ' Delete ProductLocCN
            '=====================================================================
            statement = "DELETE FROM [ProductLocCN] "
            statement += "WHERE [ProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With

            ' Delete Product
            '=====================================================================
            statement = "DELETE FROM [Product] "
            ' The Product row is deleted last, after every table above that holds rows keyed by
            ' this ID. Each DELETE runs as a separate command and no transaction is started here,
            ' so if one fails, the deletions before it have already taken effect.
            statement += "WHERE [ProductID] = @ProductID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = statement
                .Connection = sqlConn
                .ExecuteNonQuery()
            End With


            sqlCmd = Nothing
            sqlDa = Nothing
            DeleteProduct = True

        Catch e As Exception
            DeleteProduct = False
            sqlCmd = Nothing
            sqlDa = Nothing
            err = e

        End Try

        ' Cleanup runs after both outcomes, because the Catch only records the error.
        If sqlConn.State = ConnectionState.Open Then
            sqlConn.Close()
        End If
        sqlConn = Nothing
        dsAccessSystem = Nothing

        If err IsNot Nothing Then
            ' Uses the same wrapping as GetProductGroup: the original message, a line break, then
            ' 'dsProduct:' and the name of the method that raised the exception.
            Throw New System.ApplicationException(err.Message + vbCrLf + TypeName(Me) + ":" + err.TargetSite.Name)
        End If

        err = Nothing

    End Function

End Class
