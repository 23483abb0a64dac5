''' <summary>
''' Reads purchase-order line data from SQL Server: each public function binds caller strings as
''' parameters, runs one or more text SELECT statements, and returns a filled DataSet or a single
''' value read from one. Every method gets its own connection from DataBaseAccessSystem.dbConnection
''' and closes it afterwards if it is still open. The methods share no state except the
''' hcv_BasicCharge field, so they can be called in any order. GetCharges fills many named tables in
''' one call, while the others fill one table or return a scalar. Any failure inside a method is
''' caught, cleanup runs, and then an ApplicationException is thrown whose message adds the class
''' name and the failing method's name.
''' </summary>
Public Class dsPOProductDetails
    Public hcv_BasicCharge As String = "445EA474-C95B-11D7-9313-0050BA8C68AC"
    ''' <summary>
    ''' Fills one DataSet with tables named Charges, Parameter, Formula, FormulaBase, DeliveryTo,
    ''' Taxes, faChargesMstr, Brand, IsFinanceActive and Indent, in that order. One SqlCommand
    ''' serves every query, so the parameters added at the start stay bound for all later
    ''' statements, and statements that do not use a parameter simply ignore it. If any step fails,
    ''' the tables already filled are dropped with dst and the caller gets only the rethrown
    ''' exception.
    ''' </summary>
    Public Function GetCharges(ByVal strPurchaseTax As String, ByVal strCompanyid As String, ByVal strLocationID As String, ByVal strTaxFormCategory As String, ByVal MultiDeliveryLocation As Boolean, ByVal strProductID As String) As DataSet
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sdad As New SqlClient.SqlDataAdapter
        Dim dst As New DataSet
        Dim dsMiscelleanous As New garsaLor.dsMiscelleanous
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        ' The connection is obtained outside the Try, so an exception from dbConnection reaches
        ' the caller as it is, without the ApplicationException wrapping applied below.
        Dim objConnection As SqlClient.SqlConnection = objDataBaseAccessSystem.dbConnection()

        ' Holds a caught exception so the cleanup after the Try can run before the error is
        ' rethrown.
        Dim objEx As Exception = Nothing

        Try
            Dim strSql, strIndCode As String
            ' If(x, "") turns a Nothing argument into an empty string, so every parameter is bound
            ' with a string value. Each parameter is added once and reused by all the statements
            ' that follow.
            sqlCmd.Parameters.AddWithValue("@PurchaseTax", If(strPurchaseTax, ""))
            sqlCmd.Parameters.AddWithValue("@BasicCharge", If(hcv_BasicCharge, ""))
            sqlCmd.Parameters.AddWithValue("@CompanyID", If(strCompanyid, ""))
            sqlCmd.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            sqlCmd.Parameters.AddWithValue("@TaxFormCategory", If(strTaxFormCategory, ""))
            sqlCmd.Parameters.AddWithValue("@ProductID", If(strProductID, ""))
            ' Charge IDs are cast to varchar(50) so the rows carry them as strings. The join keeps
            ' charges whose tax category is the given code, and rows with Basis 'S' and the basic
            ' charge are excluded.
            strSql = " SELECT PurchaseCharge.Name, cast(PurchaseChargeID as varchar(50)) as PurchaseChargeID, Basis, IsAdd FROM PurchaseCharge "
            strSql = strSql & " INNER JOIN CODE "
            strSql = strSql & " ON PurchaseCharge.TaxCatg = Code.CodeId "
            strSql = strSql & " Where Code.CodeID = @PurchaseTax And BASIS<>'S' And PurchaseChargeID<>@BasicCharge"
            ' The company filter is added only when the IsChageCoWise parameter is "Y". Any other
            ' value, including an empty one, returns matching charges for every company.
            If dsMiscelleanous.getParameterValue("IsChageCoWise") = "Y" Then
                strSql = strSql & " And PurchaseCharge.CompanyID = @CompanyID "
            End If
            strSql = strSql & " Order BY PurchaseCharge.Name"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            ' Fill runs only when the command has a connection. Otherwise no Charges table is
            ' created, and callers reading it by name would find it missing.
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "Charges")
            End If

            ' Both name and value are selected so the caller can find the IsMultipleDeliLoc row by
            ' name in the Parameter table.
            strSql = "Select ParamName,ParamValue From ComParameter Where ParamName in('IsMultipleDeliLoc')"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "Parameter")
            End If

            strSql = ""
            ' Every formula is loaded with no filter by charge. GetFormula returns the same
            ' columns but restricted to one charge.
            strSql = " Select cast(PurchaseChargeFormulaID as varchar(50)) as PurchaseChargeFormulaID ,Name,cast(PurchaseChargeID as varchar(50)) as PurchaseChargeID  from PurchaseChargeFormula "
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "Formula")
            End If
            strSql = ""
            ' Loads every formula-base row. PurchaseChargeFormulaID relates these rows to the
            ' Formula table filled just before, and BasePurchaseChargeID points to the charge each
            ' one builds on.
            strSql = " Select   cast( PurchaseChargeFormulaBaseID  as varchar(50)) as PurchaseChargeFormulaBaseID,cast( PurchaseChargeFormulaID as varchar(50)) as PurchaseChargeFormulaID , IsAdd , cast(BasePurchaseChargeID as varchar(50)) as BasePurchaseChargeID from PurchaseChargeFormulaBase "
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "FormulaBase")
            End If

            strSql = ""
            strSql = " select cast(LocationID as varchar(50)) as LocationID, Code As LocationCode, comLocmstr.Name As LocationName"
            strSql = strSql & " from comLocmstr"
            ' When MultiDeliveryLocation is False, only the given location is returned. When it is
            ' True, every location of the company is returned. For example, True with company C
            ' lists all of C's shown locations, while False with location L lists at most L
            ' itself. In both cases rows need show = 'Y' and are ordered by short name.
            If MultiDeliveryLocation = False Then
                strSql = strSql & " WHERE LocationID=@LocationID"
            Else
                strSql = strSql & " WHERE CompanyID=@CompanyID"
            End If
            strSql = strSql & " and show = 'Y'"
            strSql = strSql & " Order by locshortName"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "DeliveryTo")
            End If
            strSql = ""
            ' Taxes holds the codes whose CodeTypeID equals the TaxFormCategory argument, with
            ' CodeID cast to a string.
            strSql = "SELECT  cast(Code.CodeID as varchar(50)) as CodeID, Code.Code, Code.Name " & _
                    "FROM Code INNER JOIN CodeType ON Code.CodeTypeID = CodeType.CodeTypeID " & _
                    "Where CodeType.CodeTypeID= @TaxFormCategory "
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "Taxes")
            End If
            ' The subquery looks up the product's product type, and the outer query returns the
            ' charge IDs mapped to that type. This fill reuses the command type and connection
            ' already set on sqlCmd by the previous statement.
            strSql = " select PurchaseChargeID from faChargesMstr where producttypeid  = "
            strSql = strSql & " (select productTypeID from product where productid =@ProductID)"
            sqlCmd.CommandText = strSql
            sdad.SelectCommand = sqlCmd
            sdad.Fill(dst, "faChargesMstr")

            'Code added on 13-10-2010
            Dim dtrow As DataRow
            Dim strShowBrandFlag As String
            ' The Brand table is built in memory rather than queried. It has one row and one
            ' column holding the showBrandinPO parameter, and an empty value becomes "N". For
            ' example, an unset parameter gives "" and is stored as "N".
            strShowBrandFlag = dsMiscelleanous.getParameterValue("showBrandinPO")
            If strShowBrandFlag = "" Then
                strShowBrandFlag = "N"
            End If
            Dim dtBrand As New DataTable
            dtBrand.TableName = "Brand"
            ' The table is added to the DataSet before its column, so the later lookup by name
            ' through dst.Tables("Brand") reaches this same table object.
            dst.Tables.Add(dtBrand)
            dtBrand.Columns.Add("Brand", Type.GetType("System.String"))
            dtrow = dst.Tables("Brand").NewRow
            dtrow("Brand") = strShowBrandFlag
            dst.Tables("Brand").Rows.Add(dtrow)

            'Added to incorporate finance module on 9 aug 2011
            strSql = "Select ParamValue From ComParameter Where ParamName in('IsFinanceActive')"
            ' Unlike the Parameter table, IsFinanceActive holds only the ParamValue column, so
            ' callers read the value by column position or name without checking ParamName.
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "IsFinanceActive")
            End If
            'End of code to incorporate finance module on 9 aug 2011

            'Added on 18 May 2011
            strSql = " Select Document.DocumentID as IndentID, Document.UserDocumentNumber as IndentNo ,Sum(Quantity-PoQuantity) as Qty "
            strSql = strSql & " from Document Inner join Purchaseindent on Document.DocumentID=PurchaseIndent.DocumentID"
            strSql = strSql & " inner join comlocmstr on comlocmstr.LocationID=Document.LocationID"
            strSql = strSql & " inner join PurchaseindentProduct on PurchaseindentProduct.PurchaseindentID= Purchaseindent.PurchaseindentID"
            strSql = strSql & " Where productID=@ProductID"
            ' Qty is the outstanding indent quantity. For example, 10 requested with 4 already on
            ' POs gives 6. The HAVING clause drops groups at zero or below, so fully ordered
            ' indents vanish. Grouping also uses location name and RequiredDate, so one document
            ' can appear once per distinct date.
            strSql = strSql & " group by Document.DocumentID, Document.UserDocumentNumber , Document.LocationID,comlocmstr.Locname,RequiredDate"
            strSql = strSql & " having(Sum(Quantity - PoQuantity) > 0)"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "Indent")
            End If
            'Added on 18 May 2011

        Catch ex As Exception
            ' The exception is only recorded here. The Finally block is empty, and all cleanup and
            ' the rethrow happen after End Try.
            objEx = ex
        Finally

        End Try

        ' The result is assigned before the locals are cleared. When objEx is set, the throw below
        ' takes the place of this return value.
        GetCharges = dst
        dst = Nothing
        sdad = Nothing
        sqlCmd = Nothing
        dsMiscelleanous = Nothing
        ' SqlDataAdapter.Fill opens a closed connection and closes it again itself, so this Close
        ' takes effect only if the connection was already open when dbConnection returned it.
        If objConnection.State = ConnectionState.Open Then objConnection.Close()
        objConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If Not objEx Is Nothing Then
            ' The message is the original text, a line break, then "dsPOProductDetails:" and
            ' TargetSite.Name. TargetSite is the method that actually threw, which may be inside
            ' SqlClient rather than in this class.
            Throw New ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function


    ''' <summary>
    ''' Returns one table, Indent, listing approved indents for a product that still have an
    ''' outstanding quantity, optionally narrowed by the four L1 to L4 codes. Rows are grouped per
    ''' indent, delivery location, required date and product.
    ''' </summary>
    Public Function GetDeliveryLoc(ByVal StrProductID As String, ByVal StrCC1Code As String, ByVal strCC2Code As String, ByVal StrCC3Code As String, ByVal StrCC4Code As String) As DataSet
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sdad As New SqlClient.SqlDataAdapter
        Dim dst As New DataSet
        Dim dsMiscelleanous As New garsaLor.dsMiscelleanous
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDataBaseAccessSystem.dbConnection()

        Dim objEx As Exception = Nothing

        Try
            Dim strSql As String
            sqlCmd.Parameters.AddWithValue("@ProductID", If(StrProductID, ""))
            sqlCmd.Parameters.AddWithValue("@CC1", If(StrCC1Code, ""))
            sqlCmd.Parameters.AddWithValue("@CC2", If(strCC2Code, ""))
            sqlCmd.Parameters.AddWithValue("@CC3", If(StrCC3Code, ""))
            sqlCmd.Parameters.AddWithValue("@CC4", If(StrCC4Code, ""))
            'Added on 18 May 2011
            strSql = " Select Purchaseindent.PurchaseindentID as IndentID, Document.UserDocumentNumber as IndentNo, comlocmstr.LocationID as DeliveryToID, comlocmstr.locname as DeliveryToName, RequiredDate as DeliveryDate ,Sum(Quantity-PoQuantity) as Quantity,Sum(Quantity-PoQuantity) as POQuantity ,NULL as PurchaseorderProduct, NULL as PurchaseorderID,productID as ProductID,'' as StandardID, cast(0 as bit) as IsSelect "
            strSql = strSql & " from Document Inner join Purchaseindent on Document.DocumentID=PurchaseIndent.DocumentID"
            strSql = strSql & " inner join comlocmstr on comlocmstr.LocationID=Document.LocationID"
            strSql = strSql & " inner join PurchaseindentProduct on PurchaseindentProduct.PurchaseindentID= Purchaseindent.PurchaseindentID"
            strSql = strSql & " Where Purchaseindent.Status='Approved' and productID=@ProductID"
            ' Each L filter is added only when its argument is non-empty. In VB a Nothing string
            ' compares equal to "", so Nothing also skips the filter. For example, CC1 "A" with
            ' the other three empty adds only L1 = @CC1.
            If StrCC1Code <> "" Then strSql = strSql & " AND Purchaseindent.L1=@CC1"
            If strCC2Code <> "" Then strSql = strSql & " AND Purchaseindent.L2=@CC2"
            If StrCC3Code <> "" Then strSql = strSql & " AND Purchaseindent.L3=@CC3"
            If StrCC4Code <> "" Then strSql = strSql & " AND Purchaseindent.L4=@CC4"
            strSql = strSql & " group by Purchaseindent.PurchaseindentID, Document.UserDocumentNumber , comlocmstr.LocationID,comlocmstr.Locname,RequiredDate,productID"
            strSql = strSql & " having(Sum(Quantity - PoQuantity) > 0)"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "Indent")
            End If
            'Added on 18 May 2011

        Catch ex As Exception
            objEx = ex
        Finally

        End Try

        GetDeliveryLoc = dst
        dst = Nothing
        sdad = Nothing
        sqlCmd = Nothing
        dsMiscelleanous = Nothing
        If objConnection.State = ConnectionState.Open Then objConnection.Close()
        objConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function
    ''' <summary>
    ''' Returns the DocumentDate rows from Counters for document type 'PO'. Fill without a table
    ''' name stores them in the first table, named "Table", so callers read Tables(0).
    ''' </summary>
    Public Function Getdocdate() As DataSet
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sdad As New SqlClient.SqlDataAdapter
        Dim dst As New DataSet
        Dim dsMiscelleanous As New garsaLor.dsMiscelleanous
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim objEx As Exception = Nothing

        Try
            Dim strsql As String
            strsql = "select DocumentDate from Counters where DocumentType = 'PO'"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst)
            End If
        Catch ex As Exception
            objEx = ex
        Finally

        End Try

        Getdocdate = dst
        dst = Nothing
        sdad = Nothing
        sqlCmd = Nothing
        dsMiscelleanous = Nothing
        If objConnection.State = ConnectionState.Open Then objConnection.Close()
        objConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function

    ''' <summary>
    ''' Returns True only when the first P_MultiDelivery row's value, upper-cased, is "Y". For
    ''' example, "y" gives True, "N" gives False, and no row at all gives False. Query errors are
    ''' rethrown as ApplicationException rather than returned as False.
    ''' </summary>
    Public Function isMultiLocationDeliveryAllowed() As Boolean
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sdad As New SqlClient.SqlDataAdapter
        Dim dst As New DataSet
        Dim dsMiscelleanous As New garsaLor.dsMiscelleanous
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim objEx As Exception = Nothing

        Try
            Dim strSql As String
            strSql = "SELECT ParamValue FROM comParameter WHERE ParamName ='P_MultiDelivery'"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst)
            End If
            If Not IsNothing(dst) Then
                If dst.Tables(0).DefaultView.Count > 0 Then
                    ' UCase makes the comparison ignore case. DefaultView(0).Item(0) is the
                    ' ParamValue of the first row in the order the rows were filled.
                    isMultiLocationDeliveryAllowed = IIf(UCase(dst.Tables(0).DefaultView(0).Item(0)) = "Y", True, False)
                Else
                    isMultiLocationDeliveryAllowed = False
                End If
            End If

        Catch ex As Exception
            objEx = ex
        Finally

        End Try

        dst = Nothing
        sdad = Nothing
        sqlCmd = Nothing
        dsMiscelleanous = Nothing
        If objConnection.State = ConnectionState.Open Then objConnection.Close()
        objConnection = Nothing
        objDataBaseAccessSystem = Nothing
        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function
    ''' <summary>
    ''' Returns product-analysis entries whose attribute ID equals the sndBrandID parameter, sorted
    ''' by name, with the ID cast to a string. The parameter lookup is a scalar subquery, so more
    ''' than one sndBrandID row makes SQL Server raise an error, which reaches the caller as
    ''' ApplicationException.
    ''' </summary>
    Public Function fillBrand() As DataSet
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sdad As New SqlClient.SqlDataAdapter
        Dim dst As New DataSet
        Dim dsMiscelleanous As New garsaLor.dsMiscelleanous
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim objEx As Exception = Nothing

        Try
            Dim strSql As String

            strSql = "SELECT cast(Prod_Anal_ID as varchar(50)) AS Prod_Anal_ID, Prod_Anal_Name as Name FROM sndHoProductAnalysis"
            strSql = strSql & " WHERE Prod_Attb_ID= (SELECT ParamValue FROM comParameter WHERE ParamName='sndBrandID')"
            strSql = strSql & " ORDER BY Prod_Anal_Name"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst)
            End If

        Catch ex As Exception
            objEx = ex
        Finally

        End Try

        fillBrand = dst
        dst = Nothing
        sdad = Nothing
        sqlCmd = Nothing
        dsMiscelleanous = Nothing
        If objConnection.State = ConnectionState.Open Then objConnection.Close()
        objConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function
    ''' <summary>
    ''' Returns the Price of the first product row matching the ID, or 0 when there is none. The
    ''' cleanup of command objects here happens in Finally, unlike in the other methods.
    ''' </summary>
    Public Function GetProductPrice(ByVal strProductID As String) As Double
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sdad As New SqlClient.SqlDataAdapter
        Dim dst As New DataSet
        Dim dsMiscelleanous As New garsaLor.dsMiscelleanous
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDataBaseAccessSystem.dbConnection()


        Dim objEx As Exception = Nothing

        Try
            Dim strSql, strIndCode As String
            sqlCmd.Parameters.AddWithValue("@ProductID", If(strProductID, ""))
            strSql = "select code, price from Product where productid = @ProductID "
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst)
            End If

            ' The default of 0 is set before the row check, so an unknown product ID returns 0
            ' rather than raising an error.
            GetProductPrice = 0
            If Not IsNothing(dst) Then
                If dst.Tables(0).DefaultView.Count > 0 Then
                    ' The column value is converted implicitly to Double. A NULL price cannot be
                    ' converted, and the resulting cast exception is rethrown as
                    ' ApplicationException.
                    GetProductPrice = dst.Tables(0).DefaultView(0).Item("Price")
                End If
            End If
        Catch ex As Exception
            objEx = ex
        Finally
            ' These locals are cleared on both the success and the error path. The connection is
            ' still closed after End Try, as in the other methods.
            dst = Nothing
            sdad = Nothing
            sqlCmd = Nothing
            dsMiscelleanous = Nothing
        End Try
        If objConnection.State = ConnectionState.Open Then objConnection.Close()
        objConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing

    End Function
    ''' <summary>
    ''' Returns, in an unnamed first table, the IsAdd flag and base charge ID of each base row
    ''' belonging to one charge formula. An empty or unknown formula ID yields an empty table rather
    ''' than an error.
    ''' </summary>
    Public Function GetPCFormulaBase(ByVal mstrFormulaId As String) As DataSet
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sdad As New SqlClient.SqlDataAdapter
        Dim dst As New DataSet
        Dim dsMiscelleanous As New garsaLor.dsMiscelleanous
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim objEx As Exception = Nothing
        Try
            Dim strSql As String
            sqlCmd.Parameters.AddWithValue("@FormulaID", If(mstrFormulaId, ""))
            strSql = "Select  IsAdd , cast(BasePurchaseChargeID as varchar(50)) as BasePurchaseChargeID from PurchaseChargeFormulaBase  "
            strSql = strSql & "WHERE PurchaseChargeFormulaID = @FormulaID"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst)
            End If
        Catch ex As Exception
            objEx = ex
        Finally

        End Try

        GetPCFormulaBase = dst
        dst = Nothing
        sdad = Nothing
        sqlCmd = Nothing
        dsMiscelleanous = Nothing
        If objConnection.State = ConnectionState.Open Then objConnection.Close()
        objConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function
    ''' <summary>
    ''' Returns the formulas of one purchase charge in a table named Formula, with the same columns
    ''' as GetCharges's Formula table, so code written for that table can read this result too.
    ''' </summary>
    Public Function GetFormula(ByVal strPurchaseChargeID As String) As DataSet
        Dim sqlCmd As New SqlClient.SqlCommand
        Dim sdad As New SqlClient.SqlDataAdapter
        Dim dst As New DataSet
        Dim dsMiscelleanous As New garsaLor.dsMiscelleanous
        Dim objDataBaseAccessSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDataBaseAccessSystem.dbConnection()
        Dim objEx As Exception = Nothing

        Try
            Dim strSql As String
            sqlCmd.Parameters.AddWithValue("@PurchaseChargeID", If(strPurchaseChargeID, ""))
            strSql = ""
            strSql = " Select cast(PurchaseChargeFormulaID as varchar(50)) as PurchaseChargeFormulaID ,Name,cast(PurchaseChargeID as varchar(50)) as PurchaseChargeID  from PurchaseChargeFormula where PurchaseChargeID= @PurchaseChargeID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConnection
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                sdad.SelectCommand = sqlCmd
                sdad.Fill(dst, "Formula")
            End If

        Catch ex As Exception
            objEx = ex
        Finally

        End Try

        GetFormula = dst
        dst = Nothing
        sdad = Nothing
        sqlCmd = Nothing
        dsMiscelleanous = Nothing
        If objConnection.State = ConnectionState.Open Then objConnection.Close()
        objConnection = Nothing
        objDataBaseAccessSystem = Nothing

        If Not objEx Is Nothing Then
            Throw New ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
    End Function

End Class
