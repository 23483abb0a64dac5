' Reads and writes product master data over SQL Server connections supplied by
' DataBaseAccessSystem. UpdateDataSND takes a DataSet holding one product row, its attribute rows
' and its combination rows. Inside one transaction it rewrites the product header, then deletes
' and re-inserts the attribute and combination child rows. Each lookup method opens a connection,
' runs one query for a parameter value, the next product code, the line-of-business list, an
' attribute join or product details, then closes the connection. Every method turns a failure into
' an ApplicationException carrying the original message, the class name and the failing method's
' name.
Imports System.Data.SqlClient
Imports System.data.SqlTypes
Imports garsaLor.dsMicro
Imports garsaLor.dsMasternew
Imports garsaLor.dsMiscelleanous

Partial Public Class dsProduct
    ''' <summary>
    ''' Prepares a value for embedding between single quotes in SQL text. Nothing and DBNull become
    ''' an empty string, and each apostrophe is doubled, so O'Neil becomes O''Neil.
    ''' </summary>
    Private Function QuoteSqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Replace(CStr(value), "'", "''")
    End Function

    ''' <summary>
    ''' Reads the first row of Tables(0) as the product header, Tables(1) through its DefaultView as
    ''' attributes, and the ProductSND and CombiProducts tables. The return statement is reached
    ''' only after a commit; every failure ends in a thrown ApplicationException instead.
    ''' </summary>
    Public Function UpdateDataSND(ByVal DsInsertSND As DataSet) As String

        Dim DBConn As System.Data.SqlClient.SqlConnection
        Dim DBException As System.Exception = Nothing
        Dim DBCommand As New System.Data.SqlClient.SqlCommand()
        Dim DBAdapter As New System.Data.SqlClient.SqlDataAdapter()
        Dim objAccessSystem As New DataBaseAccessSystem
        DBConn = Nothing
        Dim DBTran As System.Data.SqlClient.SqlTransaction
        Dim i As Integer
        Dim lngProductId, strSQL As String

        ' String.Contains is case-sensitive, so only a ProductType containing "Export" selects the
        ' default connection; every other value uses the posting connection. This line sits
        ' outside the Try, so an empty ProductSND table throws directly before any connection is
        ' taken.
        Dim IsExport As Boolean = DsInsertSND.Tables("ProductSND").Rows(0).Item("PRoductType").ToString.Contains("Export")

        If IsExport = True Then
            DBConn = objAccessSystem.dbConnection()
        Else
            DBConn = objAccessSystem.dbConnection_SND_POSTING()
        End If

        ' BeginTransaction throws on a closed SqlConnection, so both dbConnection methods must
        ' hand back an open connection.
        DBTran = DBConn.BeginTransaction(IsolationLevel.ReadCommitted)

        Try
            Dim ObjParam As New garsaLor.dsMiscelleanous
            strSQL = ""
            ' The product id is held as text and is quoted in the WHERE clause and in every child
            ' insert.
            lngProductId = DsInsertSND.Tables(0).Rows(0).Item("Prod_id")

            strSQL = "UPDATE SndHoProduct SET "
            strSQL = strSQL & "PROD_NAME ='" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("prod_name")) & "',"
            strSQL = strSQL & "PROD_CODE = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("PROD_CODE")) & "',"
            strSQL = strSQL & "PROD_SHORT_NAME = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("PROD_SHORT_NAME")) & "',"
            ' COMPOSITE is written as 'N' whatever the input row says. SCHEDULED is handled the
            ' same way below.
            strSQL = strSQL & "COMPOSITE = 'N', "
            strSQL = strSQL & "BATCH_ITEM = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("BATCH_ITEM")) & "',"
            strSQL = strSQL & "SCHEDULED = 'N', "
            strSQL = strSQL & "UCP = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("UCP")) & "',"
            strSQL = strSQL & "PROD_IDENTITY = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("PROD_IDENTITY")) & "', "
            ' Val reads only the leading number and writes it unquoted, so "12 months" becomes 12
            ' and "abc" becomes 0.
            strSQL = strSQL & "PROD_EXP_MONTH = " & Val(DsInsertSND.Tables(0).Rows(0).Item("PROD_EXP_MONTH")) & ","
            strSQL = strSQL & "UOM = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("UOM")) & "',"
            strSQL = strSQL & "SO_UOM = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("SO_UOM")) & "',"
            strSQL = strSQL & "SO_UNITS = " & Val(DsInsertSND.Tables(0).Rows(0).Item("SO_UNITS")) & ","
            strSQL = strSQL & "GRA_UOM = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("GRA_UOM")) & "',"
            strSQL = strSQL & "GRA_UNITS = " & Val(DsInsertSND.Tables(0).Rows(0).Item("GRA_UNITS")) & ","
            strSQL = strSQL & "WEIGHT = " & Val(DsInsertSND.Tables(0).Rows(0).Item("WEIGHT")) & ","
            strSQL = strSQL & "CARTON_PER_SHIPPER  = " & Val(DsInsertSND.Tables(0).Rows(0).Item("CARTON_PER_SHIPPER")) & ","
            strSQL = strSQL & "PACKS_PER_CARTON  = " & Val(DsInsertSND.Tables(0).Rows(0).Item("PACKS_PER_CARTON")) & ","
            strSQL = strSQL & "VOLUME = " & Val(DsInsertSND.Tables(0).Rows(0).Item("VOLUME")) & ","
            strSQL = strSQL & "PROD_NEAR_EXP_MONTH = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("PROD_NEAR_EXP_MONTH")) & "',"
            ' RgaUnits, STCK_MARGIN and the later flags are written as quoted text, unlike the
            ' Val-converted counts above.
            strSQL = strSQL & " RgaUoM = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("RgaUOM")) & "', "
            strSQL = strSQL & " RgaUnits ='" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("RgaUnits")) & "' , "
            ' The input column names differ from the target columns here: STOCK_MARGIN goes to
            ' STCK_MARGIN and COMBIPACK goes to ISCOMBI_PACK.
            strSQL = strSQL & " STCK_MARGIN = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("STOCK_MARGIN")) & "' , "
            strSQL = strSQL & " ISCOMBI_PACK = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("COMBIPACK")) & "' , "
            strSQL = strSQL & " ISACTIVE = '" & QuoteSqlText(DsInsertSND.Tables(0).Rows(0).Item("ISACTIVE")) & "' "
            ' If no product matches, the UPDATE changes nothing and raises no error, because its
            ' row count is ignored. The child-table steps still run.
            strSQL = strSQL & " WHERE PROD_ID ='" & QuoteSqlText(lngProductId) & "'"

            ' One SqlCommand is reused for every statement. Each block reassigns the connection
            ' and transaction, because a command on a connection with a pending transaction must
            ' carry that transaction.
            With DBCommand
                .Connection = DBConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = DBTran
                .ExecuteNonQuery()
            End With

            ' Existing attributes are removed before the inserts below, so the stored set ends up
            ' exactly matching Tables(1). Inserting first would duplicate rows.
            strSQL = " Delete SndHoProductAttribute where Prod_ID ='" & QuoteSqlText(lngProductId) & "'"
            With DBCommand
                .Connection = DBConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = DBTran
                .ExecuteNonQuery()
            End With

            ' A DataView's default RowStateFilter is CurrentRows, so rows deleted in the DataSet
            ' are skipped here without an explicit state check.
            For i = 0 To DsInsertSND.Tables(1).DefaultView.Count - 1
                ' Rows with a blank Prod_Anal_ID are ignored rather than inserted.
                If Trim(DsInsertSND.Tables(1).DefaultView(i).Item("Prod_Anal_ID")) <> "" Then
                    strSQL = " Insert Into SndHoProductAttribute (Prod_Id, Prod_Anal_ID, PROD_ATTB_ID) Values( "
                    strSQL = strSQL & "'" & QuoteSqlText(Trim(lngProductId)) & "', "
                    ' Prod_Anal_ID is written as an unquoted number through Val, while
                    ' PROD_ATTB_ID is quoted text.
                    strSQL = strSQL & Val(Trim(DsInsertSND.Tables(1).DefaultView(i).Item("Prod_Anal_ID"))) & ", '"
                    strSQL = strSQL & QuoteSqlText(Trim(DsInsertSND.Tables(1).DefaultView(i).Item("PROD_ATTB_ID"))) & "'"
                    strSQL = strSQL & ")"
                    With DBCommand
                        .Connection = DBConn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = DBTran
                        .ExecuteNonQuery()
                    End With
                End If
            Next

            ' Combinations follow the same replace-all pattern: every stored row for the product
            ' is deleted, then the current rows are inserted.
            strSQL = " Delete SndHoProductCombination where Prod_ID ='" & QuoteSqlText(lngProductId) & "'"
            With DBCommand
                .Connection = DBConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = DBTran
                .ExecuteNonQuery()
            End With

            ' This loop walks Rows directly, which includes deleted rows, so the state check below
            ' is required.
            For i = 0 To DsInsertSND.Tables("CombiProducts").Rows.Count - 1

                ' Reading Item on a deleted DataRow throws. AndAlso short-circuits, so
                ' COMBI_PROD_ID is never read for a deleted row.
                If DsInsertSND.Tables("CombiProducts").Rows(i).RowState <> DataRowState.Deleted AndAlso Trim(DsInsertSND.Tables("CombiProducts").Rows(i).Item("COMBI_PROD_ID")) <> "" Then
                    strSQL = "INSERT INTO SndHoProductCombination (PROD_ID,COMP_PROD_ID,QTY,FREE_QTY) Values ( "
                    strSQL = strSQL & "'" & QuoteSqlText(Trim(lngProductId)) & "',"
                    ' COMBI_PROD_ID is stored in COMP_PROD_ID as a Val number. QTY and FREE_QTY
                    ' are converted the same way, so blank values become 0.
                    strSQL = strSQL & Val(DsInsertSND.Tables("CombiProducts").Rows(i).Item("COMBI_PROD_ID")) & ","
                    strSQL = strSQL & Val(DsInsertSND.Tables("CombiProducts").Rows(i).Item("QTY")) & ","
                    strSQL = strSQL & Val(DsInsertSND.Tables("CombiProducts").Rows(i).Item("FREE_QTY")) & ")"

                    With DBCommand
                        .CommandType = CommandType.Text
                        .Connection = DBConn
                        .CommandText = strSQL
                        .Transaction = DBTran
                        .ExecuteNonQuery()
                    End With

                End If
            Next

            ' The commit happens only after every statement has succeeded. Any earlier exception
            ' jumps to the Catch with nothing committed.
            DBTran.Commit()
            UpdateDataSND = "Product Updated Successfully"

        Catch ex As Exception
            DBException = ex
            Try
                ' Errors raised by the rollback itself are swallowed, so the exception reported is
                ' the one that caused the failure.
                DBTran.Rollback()
            Catch
            End Try
        End Try
        ' Cleanup runs on both the success path and the failure path before any rethrow.
        If DBConn.State = ConnectionState.Open Then DBConn.Close()
        DBConn = Nothing
        objAccessSystem = Nothing
        DBTran = Nothing
        If DBException IsNot Nothing Then
            ' The rethrown message joins the original text, a line break, the class name and the
            ' name of the method where the original exception was raised.
            Throw New System.ApplicationException(DBException.Message + vbCrLf + TypeName(Me) + ":" + DBException.TargetSite.Name)
        End If
        DBException = Nothing
        Return UpdateDataSND
    End Function
    ''' <summary>
    ''' Returns the product's attribute rows joined to the attribute catalogue and the analysis
    ''' table. The inner joins drop attributes that lack a match in either lookup, and a product
    ''' with no attributes yields an empty table.
    ''' </summary>
    Public Function OpenAttributes(ByVal strProductID As String) As DataSet
        Dim MconnAccounts As System.Data.SqlClient.SqlConnection
        Dim MExcept As System.Exception = Nothing
        Dim dsAttributes As New DataSet
        Dim Ds As DataSet
        Dim DBCommand As New System.Data.SqlClient.SqlCommand()
        Dim DBAdapter As New System.Data.SqlClient.SqlDataAdapter()
        Dim objAccessSystem As New DataBaseAccessSystem
        MconnAccounts = Nothing
        Dim strSQL As String
        Try
            MconnAccounts = objAccessSystem.dbConnection()
            ' SELECT * across four tables returns repeated column names such as PROD_ID.
            ' DataAdapter.Fill keeps them by appending a number, for example PROD_ID1.
            strSQL = "SELECT * from SndHoProduct Inner Join " _
                    & " SndHoProductAttribute ON SndHoProduct.PROD_ID = " _
                    & "SndHoProductAttribute.PROD_ID INNER JOIN " _
                    & " SndIBISProductAttribute ON SndIBISProductAttribute.PROD_ATTB_ID = SndHoProductAttribute.PROD_ATTB_ID INNER JOIN " _
                    & " SndHoProductAnalysis ON SndHoProductAttribute.PROD_ANAL_ID = SndHoProductAnalysis.PROD_ANAL_ID " _
                    & " WHERE (SndHoProduct.PROD_ID = '" & Replace(strProductID, "'", "''") & "') " _
                   & " ORDER BY SndHoProduct.PROD_ID "
            With DBCommand
                .CommandType = CommandType.Text
                .Connection = MconnAccounts
                .CommandText = strSQL
            End With

            ' Fill leaves an already-open connection open, which is why it is closed explicitly
            ' afterwards.
            With DBAdapter
                .SelectCommand = DBCommand
                .Fill(dsAttributes)
            End With
            Ds = dsAttributes
        Catch ex As Exception
            MExcept = ex
        End Try

        If MconnAccounts IsNot Nothing AndAlso MconnAccounts.State = ConnectionState.Open Then MconnAccounts.Close()
        MconnAccounts = Nothing
        ' Clearing dsAttributes does not affect Ds, which still refers to the filled DataSet.
        dsAttributes = Nothing
        objAccessSystem = Nothing
        DBCommand = Nothing
        DBAdapter = Nothing
        If MExcept IsNot Nothing Then
            Throw New System.ApplicationException(MExcept.Message + vbCrLf + TypeName(Me) + ":" + MExcept.TargetSite.Name)
        End If
        MExcept = Nothing
        Return Ds
    End Function
    ''' <summary>
    ''' Returns the paramvalue of the IsPromotional parameter. If no row exists, ExecuteScalar gives
    ''' Nothing and so does this method. A DBNull value fails the String conversion and ends in the
    ''' exception path.
    ''' </summary>
    Public Function getParam() As String
        Dim str As String = ""
        Dim MExcept As System.Exception = Nothing
        Dim objAccessSystem As New DataBaseAccessSystem
        Dim Mconn As System.Data.SqlClient.SqlConnection = objAccessSystem.dbConnection()
        Dim IsCreditApplicable As String = ""
        Dim det1 As New System.Data.SqlClient.SqlCommand
        Dim PrdCode As String = ""
        Try
            ' The empty command text set here is replaced before the command runs.
            str = ""
            With det1
                .Connection = Mconn
                .CommandType = CommandType.Text
                .CommandText = str
            End With
            str = " select paramvalue from comparameter where paramname = 'IsPromotional' "
            det1.CommandText = str

            PrdCode = det1.ExecuteScalar()
            getParam = PrdCode

        Catch ex As Exception
            ' "Error" is assigned, but the exception is rethrown below, so callers never receive
            ' it as a return value.
            getParam = "Error"
            MExcept = ex
        End Try

        If Mconn.State = ConnectionState.Open Then Mconn.Close()
        Mconn = Nothing
        objAccessSystem = Nothing
        det1 = Nothing

        If MExcept IsNot Nothing Then
            Throw New System.ApplicationException(MExcept.Message + vbCrLf + TypeName(Me) + ":" + MExcept.TargetSite.Name)
        End If
        MExcept = Nothing
    End Function
    ''' <summary>
    ''' Computes the next free code in the X series for one fixed product type by taking the highest
    ''' existing code in text order and adding one.
    ''' </summary>
    Public Function getProductCode(ByVal strEmployeeCode As String) As String
        Dim str As String = ""
        Dim MExcept As System.Exception = Nothing
        Dim objAccessSystem As New DataBaseAccessSystem
        Dim Mconn As System.Data.SqlClient.SqlConnection = objAccessSystem.dbConnection()
        Dim IsCreditApplicable As String = ""
        Dim det1 As New System.Data.SqlClient.SqlCommand
        Dim PrdCode As String = ""
        Try
            str = ""
            With det1
                .Connection = Mconn
                .CommandType = CommandType.Text
                .CommandText = str
            End With
            Dim code As Char = "X"

            str = " select top 1 code from product where code like '" & code & "%' and code not like 'P[A-z]%' and producttypeid = 'B4BBD4DB-FF20-4370-A68E-5F9E728B08A8' "
            str = str & " order by code desc"
            det1.CommandText = str

            ' ExecuteScalar returns the first column of the first row, or Nothing when no code
            ' matches.
            IsCreditApplicable = det1.ExecuteScalar

            Dim PNo As String
            If Not IsCreditApplicable Is Nothing Then
                ' Characters 1 to 5 are read as the number. For example, "X00041" gives 41, then
                ' 42, and after padding to five digits the result is "X00042". With no existing
                ' code the result is "X00001". A code shorter than six characters, non-numeric
                ' digits, or a count past 99999 (which makes the padding length negative) throws
                ' and goes to the Catch.
                PNo = CDbl(IsCreditApplicable.Substring(1, 5)) + 1
                PNo = code & "00000".Substring(0, 5 - PNo.Length) & PNo
            Else
                PNo = code & "00001"
            End If
            getProductCode = PNo
        Catch ex As Exception
            getProductCode = "Error"
            MExcept = ex
        End Try

        If Mconn.State = ConnectionState.Open Then Mconn.Close()
        Mconn = Nothing
        objAccessSystem = Nothing
        det1 = Nothing

        If MExcept IsNot Nothing Then
            Throw New System.ApplicationException(MExcept.Message + vbCrLf + TypeName(Me) + ":" + MExcept.TargetSite.Name)
        End If
        MExcept = Nothing
    End Function
    ''' <summary>
    ''' Returns a DataSet with one table named LOB. It lists the company's lines of business with
    ''' the id cast to text. Under SQL comparison rules, rows whose iscompanylob is NULL are
    ''' excluded along with the 'Y' rows.
    ''' </summary>
    Public Function fillLOB(ByVal gStrComPanyID As String) As DataSet
        Dim strSQL As String = ""
        Dim DS As New DataSet
        Dim ExceptionHandle As System.Exception = Nothing
        Dim objAccessSystem As New DataBaseAccessSystem
        Dim DbAdmin As System.Data.SqlClient.SqlConnection = objAccessSystem.dbConnection()
        Dim LinecmdCheck As New System.Data.SqlClient.SqlCommand
        Dim adapter As New System.Data.SqlClient.SqlDataAdapter

        Try
            strSQL = " select cast(lobid as varchar(100)) as LobID, LobName from comlineofbusiness where companyid = '" & Replace(gStrComPanyID, "'", "''") & "' and iscompanylob <> 'Y' order by lobname "
            With LinecmdCheck
                .Connection = DbAdmin
                .CommandType = CommandType.Text
                .CommandText = strSQL

                adapter.SelectCommand = LinecmdCheck
                adapter.Fill(DS, "LOB")
            End With
            fillLOB = DS
        Catch ex As Exception
            fillLOB = Nothing
            ExceptionHandle = ex
        End Try
        If DbAdmin.State = ConnectionState.Open Then DbAdmin.Close()
        DbAdmin = Nothing
        objAccessSystem = Nothing
        LinecmdCheck = Nothing
        ' Clearing DS leaves the function's return value pointing at the filled DataSet.
        DS = Nothing
        adapter = Nothing
        If ExceptionHandle IsNot Nothing Then
            Throw New System.ApplicationException(ExceptionHandle.Message + vbCrLf + TypeName(Me) + ":" + ExceptionHandle.TargetSite.Name)
        End If
        ExceptionHandle = Nothing
    End Function
    ''' <summary>
    ''' Reads the IsSNDEntry parameter using the same pattern as getParam: Nothing when absent, an
    ''' exception on failure.
    ''' </summary>
    Public Function getIsSND() As String
        Dim str As String = ""
        Dim MExcept As System.Exception = Nothing
        Dim objAccessSystem As New DataBaseAccessSystem
        Dim Mconn As System.Data.SqlClient.SqlConnection = objAccessSystem.dbConnection()
        Dim IsSnd As String = ""
        Dim det1 As New System.Data.SqlClient.SqlCommand
        Dim strIsSND As String = ""
        Try
            str = ""
            With det1
                .Connection = Mconn
                .CommandType = CommandType.Text
                .CommandText = str
            End With
            str = " select paramvalue from comparameter where paramname = 'IsSNDEntry' "
            det1.CommandText = str

            strIsSND = det1.ExecuteScalar
            getIsSND = strIsSND

        Catch ex As Exception
            getIsSND = "Error"
            MExcept = ex
        End Try

        If Mconn.State = ConnectionState.Open Then Mconn.Close()
        Mconn = Nothing
        objAccessSystem = Nothing
        det1 = Nothing

        If MExcept IsNot Nothing Then
            Throw New System.ApplicationException(MExcept.Message + vbCrLf + TypeName(Me) + ":" + MExcept.TargetSite.Name)
        End If
        MExcept = Nothing
    End Function
    ''' <summary>
    ''' Returns a table named GetnewProductDetails holding the product with the given code and its
    ''' line-of-business name, with both ids cast to text. An unknown code, or a lobid with no
    ''' matching line of business, gives an empty table.
    ''' </summary>
    Public Function getnewProductDetails(ByVal strProductCode As String) As DataTable
        Dim strSQL As String = ""
        Dim ExceptionHandle As System.Exception = Nothing
        Dim objAccessSystem As New DataBaseAccessSystem
        Dim DbAdmin As System.Data.SqlClient.SqlConnection = objAccessSystem.dbConnection()
        Dim DBCommand As New System.Data.SqlClient.SqlCommand()
        Dim DBAdapter As New System.Data.SqlClient.SqlDataAdapter()

        Dim DtProduct As New DataTable
        DtProduct.TableName = "GetnewProductDetails"

        Try
            strSQL = "  select cast (ProductID as varchar(100)) as ProductID, cast (p.LobID as varchar(100)) as LobID,"
            strSQL = strSQL & " l.lobname as LOB, code as ProductCode, name as ProductName, PYCNumber"
            strSQL = strSQL & " from product p inner join comlineofbusiness l on l.lobid = p.lobid where code = '" & Replace(strProductCode, "'", "''") & "'"

            With DBCommand
                .Connection = DbAdmin
                .CommandType = CommandType.Text
                .CommandText = strSQL

                DBAdapter.SelectCommand = DBCommand
                DBAdapter.Fill(DtProduct)
            End With

            getnewProductDetails = DtProduct

        Catch ex As Exception
            ' The Nothing set here is never returned, because the stored exception is rethrown
            ' below.
            getnewProductDetails = Nothing
            ExceptionHandle = ex
        End Try

        If DbAdmin.State = ConnectionState.Open Then DbAdmin.Close()
        DbAdmin = Nothing
        objAccessSystem = Nothing

        DBCommand = Nothing


        If ExceptionHandle IsNot Nothing Then
            Throw New System.ApplicationException(ExceptionHandle.Message + vbCrLf + TypeName(Me) + ":" + ExceptionHandle.TargetSite.Name)
        End If
        ExceptionHandle = Nothing
    End Function
End Class
