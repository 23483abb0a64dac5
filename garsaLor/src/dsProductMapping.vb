' Reads and writes product-to-country mappings in SQL Server for a company. FillCombo loads the
' country and product lists into one DataSet. GetProductMapping pairs every country with the
' company's products and overlays any stored mapping, which gives a default expiry date and
' inactive flag to pairs that have none. InsertMapping takes rows of that shape and inserts or
' updates each one in ExpProductMapping inside a single transaction. Each method gets its own
' connection from DataBaseAccessSystem, closes it in Finally and rethrows any failure as an
' ApplicationException, so no state is shared between calls.
#Region " Namespace and Imports "

Imports System.Data.SqlClient
#End Region


#Region " Class dsProductMapping "

Public Class dsProductMapping

#Region "FillCombo"
    ''' <summary>
    ''' One command and one adapter are reused for both queries, and each Fill adds a separately
    ''' named table to the same DataSet.
    ''' </summary>
    Public Function FillCombo() As DataSet 
        Dim objException As Exception = Nothing

        Dim dbCon As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim cmdDB As SqlCommand = New SqlCommand
        Dim strQuery As String

        Dim sqlCon As SqlConnection = dbCon.dbConnection()
        Dim sqlAdpt As SqlDataAdapter = New SqlDataAdapter
        Dim dsSubSysLevel As DataSet = New DataSet()

        Try
            strQuery = "SELECT  * from ComCountryMstr Order by COUNTRY_NAME"

            With cmdDB
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = sqlCon
            End With
            sqlAdpt.SelectCommand = cmdDB
            ' The "Country" table gets the full rows of ComCountryMstr sorted by name. The next
            ' Fill adds "Product" next to it, so callers pick each table by name.
            sqlAdpt.Fill(dsSubSysLevel, "Country")
           
            strQuery = "select  ProductID,Code,Name  from product  "
            With cmdDB
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = sqlCon
            End With
            sqlAdpt.SelectCommand = cmdDB
            sqlAdpt.Fill(dsSubSysLevel, "Product")


            ' Returning from inside Try still runs Finally. On failure nothing is returned,
            ' because Finally throws instead.
            Return dsSubSysLevel
        Catch ex As Exception
            objException = ex
        Finally

            If sqlCon.State = ConnectionState.Open Then
                sqlCon.Close()
            End If
            sqlCon = Nothing
            sqlAdpt = Nothing
            cmdDB = Nothing
            dbCon = Nothing

            ' The wrapped exception keeps only the message, the class name and the failing
            ' method's name. The original exception is not attached to it.
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If
        End Try
    End Function
#End Region
    
#Region " GetMapping"

    ''' <summary>
    ''' An empty country or product ID drops that filter. In VB, Nothing compares equal to "", so
    ''' Nothing drops it too. For example, company "C1" with country "IN" and product "" returns
    ''' every product of C1 paired with IN. A Nothing company ID is sent as an empty string.
    ''' </summary>
    Public Function GetProductMapping(ByVal strCompanyID As String, ByVal strProductID As String, ByVal strCountryID As String) As DataSet
        Dim objException As Exception = Nothing
        Dim dbCon As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim cmdDB As SqlCommand = New SqlCommand
        Dim strQuery As String

        Dim sqlCon As SqlConnection = dbCon.dbConnection()
        Dim sqlAdpt As SqlDataAdapter = New SqlDataAdapter
        Dim dsSubSysLevel As DataSet = New DataSet()

        Try
            strQuery = " SELECT  Product.CompanyID,ComCountryMstr.Country_ID,Country_Name, "
            strQuery += " Product.ProductID,Product.Code as ProductCode,Product.Name as ProductName,ISNULL(ValidUpto,'03/31/2040') as ValidUpto,"
            ' The cross join yields one row per country and company product. The left join keeps
            ' pairs that have no stored mapping, and these show ValidUpto 03/31/2040 and Active
            ' 'N'.
            strQuery += " Isnull(Active,'N') as Active from  ComCountryMstr   cross join Product left Outer join ExpProductMapping on "
            strQuery += " ExpProductMapping.Country_ID=ComCountryMstr.Country_ID "
            strQuery += " And ExpProductMapping.ProductID =product.ProductID "

            strQuery &= " Where Product.CompanyID=@CompanyID"
            cmdDB.Parameters.AddWithValue("@CompanyID", If(strCompanyID, String.Empty))

            If strCountryID <> "" Then
                strQuery &= " AND ComCountryMstr.Country_ID=@Country_ID"
                cmdDB.Parameters.AddWithValue("@Country_ID", strCountryID)
            End If

            If strProductID <> "" Then
                strQuery &= " AND Product.ProductID=@ProductID"
                cmdDB.Parameters.AddWithValue("@ProductID", strProductID)
            End If

            With cmdDB
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = sqlCon
            End With
            sqlAdpt.SelectCommand = cmdDB
            sqlAdpt.Fill(dsSubSysLevel, "ProductMapping")

            Return dsSubSysLevel
        Catch ex As Exception
            objException = ex
        Finally

            If sqlCon.State = ConnectionState.Open Then
                sqlCon.Close()
            End If
            sqlCon = Nothing
            sqlAdpt = Nothing
            cmdDB = Nothing
            dbCon = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If
        End Try
    End Function

#End Region
#Region "Insert "
    ''' <summary>
    ''' dtDtls must supply the columns CompanyID, Country_ID, ProductID, ValidUpto and Active, as in
    ''' GetProductMapping's result. An empty table commits nothing and returns the success message.
    ''' On any failure the exception is rethrown, so the "ERROR :" text is never returned to the
    ''' caller.
    ''' </summary>
    Public Function InsertMapping(ByVal dtDtls As DataTable, ByVal strSystemIP As String) As String
        Dim objException As Exception = Nothing
        Dim dbCon As DataBaseAccessSystem = New DataBaseAccessSystem()
        Dim sqlCon As SqlConnection = dbCon.dbConnection()
        Dim sqlTrans As SqlTransaction = sqlCon.BeginTransaction()
        Dim objdsMiscelleanous As dsMiscelleanous = New dsMiscelleanous()
        Dim strQuery As String
        Dim strSave As String
        Dim sqlComm As SqlCommand = New SqlCommand()
        Dim dsInsert As DataSet = New DataSet()

        Dim sqlDataAdapter As SqlDataAdapter = New SqlDataAdapter()

        Try
            Dim i As Integer = 0
            Dim dRow As DataRow
            For i = 0 To dtDtls.Rows.Count - 1
                dRow = dtDtls.Rows(i)

                strQuery = "Select * from ExpProductMapping where CompanyID=@CompanyID"

                strQuery &= " AND Country_ID=@Country_ID"

                strQuery &= " AND ProductID=@ProductID"

                With sqlComm
                    .CommandType = CommandType.Text
                    .CommandText = strQuery
                    .Transaction = sqlTrans
                    .Connection = sqlCon
                    ' The command is reused for every row, so the previous row's parameters are
                    ' cleared. The three key parameters added here stay on the command for the
                    ' following insert or update, which only adds ValidUpto and Active.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CompanyID", dRow("CompanyID").ToString)
                    .Parameters.AddWithValue("@Country_ID", dRow("Country_ID").ToString)
                    .Parameters.AddWithValue("@ProductID", dRow("ProductID").ToString)
                End With
                sqlDataAdapter.SelectCommand = sqlComm
                ' The lookup runs inside the open transaction. It therefore also sees rows that
                ' earlier loop iterations wrote but have not yet committed.
                sqlDataAdapter.Fill(dsInsert, "ProductMapping")

                If dsInsert.Tables("ProductMapping").Rows.Count = 0 Then
                    strQuery = "Insert Into ExpProductMapping "

                    strQuery += " (CompanyID,Country_ID,ProductID,ValidUpto,Active) "
                    strQuery &= " VALUES  (@CompanyID,"

                    strQuery &= "@Country_ID,"

                    strQuery &= "@ProductID,"
                    strQuery &= "@ValidUpto,"
                    ' The date is sent as text, so a ValidUpto of 31 March 2040 becomes
                    ' "03/31/2040". This is the same form GetProductMapping uses as its default.
                    sqlComm.Parameters.AddWithValue("@ValidUpto", Format(dRow("ValidUpto"), "MM/dd/yyyy"))

                    strQuery &= "@Active)"
                    sqlComm.Parameters.AddWithValue("@Active", dRow("Active").ToString)
                Else
                    strQuery = "Update ExpProductMapping SET "
                    strQuery &= " ValidUpto=@ValidUpto,"
                    sqlComm.Parameters.AddWithValue("@ValidUpto", Format(dRow("ValidUpto"), "MM/dd/yyyy"))
                    strQuery &= " Active=@Active"
                    sqlComm.Parameters.AddWithValue("@Active", dRow("Active").ToString)

                    strQuery &= " where CompanyID=@CompanyID"
                    strQuery &= " AND Country_ID=@Country_ID"
                    strQuery &= " AND ProductID=@ProductID"
                End If

                ' Clearing the tables lets the next row's Fill build a fresh "ProductMapping"
                ' table. Otherwise the rows would pile up, the check above would find the previous
                ' row's match, and a new pair would be updated instead of inserted.
                dsInsert.Tables.Clear()
                sqlComm.CommandText = strQuery
                sqlComm.Connection = sqlCon
                sqlComm.Transaction = sqlTrans
                sqlComm.ExecuteNonQuery()
                dRow = Nothing
            Next
            sqlTrans.Commit()
            strSave = "Data Updated Successfully"
        Catch ex As Exception
            strSave = "ERROR : " & ex.Message
            ' The rollback discards every row written earlier in the loop, so a batch is saved
            ' either entirely or not at all.
            sqlTrans.Rollback()
            objException = ex
        Finally

            If sqlCon.State = ConnectionState.Open Then
                sqlCon.Close()
            End If
            sqlCon = Nothing
            dbCon = Nothing
            sqlTrans = Nothing
            objdsMiscelleanous = Nothing
            sqlComm = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            Else
                objException = Nothing
            End If
        End Try
        ' This is reached only when the loop and the commit succeed, so the value is always the
        ' success message.
        Return strSave
    End Function
#End Region

End Class

#End Region
