' Loads the lookup lists for a bill-of-materials stage screen into one DataSet with five tables:
' input products, output products, product standards, ingredient states and output states. One
' command and one adapter are reused in sequence, and each Fill adds a newly named table, all on a
' connection obtained from DataBaseAccessSystem. The connection is closed afterwards whether or
' not a query failed, and any failure is rethrown as an ApplicationException tagged with the class
' and method name.
Imports System.Data.SqlClient

Public Class dsBOMStages

    ''' <summary>
    ''' ProdType chooses which product types appear in both product lists. Any value other than the
    ''' two recognised identifier strings, including Nothing, applies no type filter beyond the
    ''' active-product rule.
    ''' </summary>
    Public Function FillCombo(ByVal ProdType As String) As DataSet

        Dim m_Exception As Exception
        Dim objDataAdapter As New SqlDataAdapter
        Dim objSqlCommand As New SqlCommand
        Dim strSql As String
        Dim objConnection As SqlClient.SqlConnection
        Dim m_DatabaseAccess As New DataBaseAccessSystem
        Dim StandardDataSet As New DataSet

        ' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards. A
        ' connection that arrives already open stays open until the check after the Try.
        objConnection = m_DatabaseAccess.dbConnection
        m_Exception = Nothing

        Try

            '*******************  Input Product    *****************'

            strSql = "SELECT cast(Product.ProductID as varchar(50))as ProductID, Product.Code, Product.OldCode, (Product.Name + '   ['+ isnull(Product.oldCode,'') +']   {' + ProductType.ProductTypeDefination + '}') as Name, Product.StartDate, Product.EndDate, "
            strSql += " cast(Product.ProductClassID as varchar(50))as ProductClassID , cast(Product.ProductTypeID as varchar(50))as ProductTypeID, cast(Product.UnitID as varchar(50))as UnitID, Code.Code AS UnitCode, "
            strSql += " Code.Name AS UnitName, Product.Fraction, Product.Price From Product Inner JOIN Code ON"
            strSql += " Product.UnitID = Code.CodeID INNER JOIN PRODUCTTYPE ON Product.ProductTypeID=ProductType.ProductTypeID"
            strSql += " Where product.isactive=1 "
            ' The first identifier limits inputs to PM and the second to RM and SF.
            If ProdType = "50CCFEEB-EDBE-11D7-8C65-0008A141D63A" Then
                strSql += " AND PRODUCTTYPE.Code='PM' "
            ElseIf ProdType = "B9B2C0C0-8383-48D2-B9F2-EEDB06AD6DD5" Then
                strSql += " AND PRODUCTTYPE.Code in ('RM','SF') "
            End If
            strSql += " Order By Product.Name"
            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                objDataAdapter.SelectCommand = objSqlCommand
                ' Every query shares this adapter. Fill with an existing table name would merge
                ' rows into that table, so each name must stay distinct.
                objDataAdapter.Fill(StandardDataSet, "IPProduct")
            End If

            '*******************Output Product   *****************'

            strSql = "SELECT cast(Product.ProductID as varchar(50))as ProductID, Product.Code, Product.OldCode, (Product.Name + '   ['+ isnull(Product.oldCode,'') +']   {' + ProductType.ProductTypeDefination + '}') as Name, Product.StartDate, Product.EndDate, "
            strSql += " cast(Product.ProductClassID as varchar(50))as ProductClassID , cast(Product.ProductTypeID as varchar(50))as ProductTypeID, cast(Product.UnitID as varchar(50))as UnitID, Code.Code AS UnitCode, "
            strSql += " Code.Name AS UnitName, Product.Fraction, Product.Price From Product Inner JOIN Code ON"
            strSql += " Product.UnitID = Code.CodeID INNER JOIN PRODUCTTYPE ON Product.ProductTypeID=ProductType.ProductTypeID"
            strSql += " Where product.isactive=1 "
            ' The output side of the same choice is FG for the first identifier and SF for the
            ' second.
            If ProdType = "50CCFEEB-EDBE-11D7-8C65-0008A141D63A" Then
                strSql += " AND PRODUCTTYPE.Code='FG' "
            ElseIf ProdType = "B9B2C0C0-8383-48D2-B9F2-EEDB06AD6DD5" Then
                strSql += " AND PRODUCTTYPE.Code='SF' "
            End If
            strSql += " Order By Product.Name"
            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                objDataAdapter.SelectCommand = objSqlCommand
                objDataAdapter.Fill(StandardDataSet, "OPProduct")
            End If

            '**********************  Fetching Standards   ******************'

            strSql = "Select Code.Name As StandardName, cast(Code.CodeID as varchar(50)) As ProductStandardID,cast(Productstandard.ProductID as varchar(50)) as ProductID From Code, "
            strSql = strSql & "ProductStandard, Product Where "
            strSql = strSql & " ProductStandard.ProductID = Product.ProductID And "
            strSql = strSql & "ProductStandard.StandardID = Code.CodeID"
            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                objDataAdapter.SelectCommand = objSqlCommand
                objDataAdapter.Fill(StandardDataSet, "Std")
            End If

            strSql = "Select Code.Name As Name From Code, "
            strSql = strSql & "CodeType Where "
            strSql = strSql & " Code.CodeTypeID = CodeType.CodeTypeID And "
            strSql = strSql & "CodeType.Name ='IngredientState'"
            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                objDataAdapter.SelectCommand = objSqlCommand
                objDataAdapter.Fill(StandardDataSet, "IngredientState")
            End If

            ' This repeats the previous query exactly, so OutPutSTate holds the same names as
            ' IngredientState in a separate table.
            strSql = "Select Code.Name As Name From Code, "
            strSql = strSql & "CodeType Where "
            strSql = strSql & " Code.CodeTypeID = CodeType.CodeTypeID And "
            strSql = strSql & "CodeType.Name ='IngredientState'"
            With objSqlCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If IsNothing(objSqlCommand.Connection) = False Then
                objDataAdapter.SelectCommand = objSqlCommand
                objDataAdapter.Fill(StandardDataSet, "OutPutSTate")
            End If


            '**********************   End standards data retrieval  *************************'

            FillCombo = StandardDataSet
            StandardDataSet = Nothing
            objDataAdapter = Nothing
            objSqlCommand = Nothing

        Catch ex As Exception

            StandardDataSet = Nothing
            objDataAdapter = Nothing
            objSqlCommand = Nothing
            m_Exception = ex

        End Try

        ' This runs after both the success and the failure path, so the connection is closed
        ' before any exception is rethrown.
        If objConnection.State = ConnectionState.Open Then
            objConnection.Close()
        End If
        objConnection = Nothing
        m_DatabaseAccess = Nothing

        ' Throw the exception to the parent
        If Not (m_Exception Is Nothing) Then
            Throw New ApplicationException(m_Exception.Message + vbNewLine + TypeName(Me) + ":" + m_Exception.TargetSite.Name)
        Else
            m_Exception = Nothing
        End If

    End Function

End Class
