' Provides goods-receipt numbering helpers on the partial class dsGRN, and each one runs its SQL
' on the connection and transaction the caller supplies. One copies an approved product AR row
' from an in-transit stock record to a destination location. One reserves the next lot serial in
' LotNumbers under update locks and builds a lot number. One looks up a product's type ID and
' code. One formats a GRN number from a prefix, a caller-given serial and the financial year.
' Results are handed back through class fields (mdblCurrentLotNo, mstrNewLotNumber,
' mstrProductTypeID, mstrProductTypeCode) or a return value. Failures are rethrown as
' ApplicationException.
Imports System.Data.SqlClient

Partial Public Class dsGRN

    ''' <summary>
    ''' Inserts a new PRODUCTAR row for the destination location, using the AR row behind the
    ''' in-transit stock record, and returns the new ProductArID. The caller's command object is
    ''' reused, so its connection, text and transaction are overwritten here.
    ''' </summary>
    Private Function GetArNoForInterLocPlantGRN(ByVal sqlcmd As SqlCommand, ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction, ByVal dRow As System.Data.DataRow, ByVal strLocationID As String) As String
        Dim objException As Exception = Nothing
        Dim objDataSet As New DataSet()

        Try

            ' The ID is generated inside the same transaction before the insert, so the value
            ' returned is the key of the row just written. If the stock ID matches no row, nothing
            ' is inserted but the ID is still returned.
            Dim strNewID As String = objMisc.GetNewID(ObjConn, SqlTrans)
            Dim strceSql As String
            strceSql = ""
            strceSql = " INSERT INTO PRODUCTAR (ProductArID,LocationID,ProductID,"
            strceSql = strceSql & " StandardID,StoreID,ArNumber,"
            strceSql = strceSql & " ArDate,ApprovedDate,ApprovedQty,"
            strceSql = strceSql & " LandedRate,ExpiryDate,SamplingQty,"
            strceSql = strceSql & " AllocatedQty,WIPQty,ReserveQty,"
            strceSql = strceSql & " Status,BatchNo,MfgDate,"
            strceSql = strceSql & " ManufacturerID,GRNDocumentID,SupplierID)"
            ' INSERT ... SELECT copies the AR number, dates, landed rate, expiry, batch,
            ' manufacturer, GRN document and supplier from the source AR row. It zeroes the
            ' approved, sampling, allocated, WIP and reserve quantities and marks the new row
            ' 'Approved'. Only the location, item and store come from the arguments.
            strceSql = strceSql & " Select  @ArNewID, @ArLocationID, @ArItemID, "
            strceSql = strceSql & " Stock.StandardID,@ArStoreID,ProductAr.ArNumber,"
            strceSql = strceSql & " ProductAr.ArDate,ProductAr.ApprovedDate, 0, "
            strceSql = strceSql & " ProductAr.LandedRate, ProductAr.ExpiryDate,0,"
            strceSql = strceSql & " 0, 0, 0, "
            strceSql = strceSql & "'Approved', ProductAr.BatchNo, ProductAr.MfgDate,"
            strceSql = strceSql & " ManufacturerID,GRNDocumentID,SupplierID"
            strceSql = strceSql & " FROM Stock INNER JOIN"
            strceSql = strceSql & " ProductAr ON Stock.ProductArID = ProductAr.ProductArID"
            strceSql = strceSql & " WHERE (Stock.StockID = @ArInTransitStockID)"

            With sqlcmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strceSql
                .Transaction = SqlTrans
                .Parameters.AddWithValue("@ArNewID", If(strNewID, ""))
                .Parameters.AddWithValue("@ArLocationID", If(strLocationID, ""))
                .Parameters.AddWithValue("@ArItemID", dRow.Item("ItemID"))
                ' StoreID may arrive wrapped in single quotes, so they are trimmed from both ends,
                ' e.g. "'S01'" becomes "S01".
                .Parameters.AddWithValue("@ArStoreID", dRow.Item("StoreID").ToString().Trim("'"c))
                .Parameters.AddWithValue("@ArInTransitStockID", dRow.Item("InTransitStockID"))
                .ExecuteNonQuery()
                ' The five parameters are removed by name so the caller can reuse the same command
                ' object without duplicate-name clashes. If ExecuteNonQuery throws, these removals
                ' are skipped and the parameters stay on the command.
                .Parameters.RemoveAt("@ArNewID")
                .Parameters.RemoveAt("@ArLocationID")
                .Parameters.RemoveAt("@ArItemID")
                .Parameters.RemoveAt("@ArStoreID")
                .Parameters.RemoveAt("@ArInTransitStockID")
            End With
            Return strNewID
        Catch ex As Exception
            objException = ex
        End Try

        If Not (objException Is Nothing) Then
            ' The original exception is replaced, not wrapped. Only its message, this class's type
            ' name and the name of the method where it was raised are carried into the new
            ' ApplicationException.
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function

    ''' <summary>
    ''' Works out the next lot number for a company, location, product type and year, storing the
    ''' serial in mdblCurrentLotNo and the formatted text in mstrNewLotNumber. The caller's
    ''' transaction must stay open until commit so the counter lock below holds.
    ''' </summary>
    Public Sub GetLotNumber(ByVal strCompanyID As String, ByVal strLocationID As String, ByVal strProductType As String, ByVal strProductTypeID As String, ByVal strYearID As String, ByVal dtDocumentDate As Date, ByVal sqltrans As SqlTransaction, ByVal ObjConn As SqlConnection)
        Dim objException As Exception = Nothing
        Dim objDataSet As DataSet
        Dim objDataSet1 As DataSet
        Dim strYear As String
        Dim intCurrentLotNo As Double
        Dim strprdTypePrefix As String
        Dim strSqlString As String
        Dim strLocPrefix As String
        Dim objdataadapter As SqlDataAdapter
        Dim objsqlcommand As SqlCommand
        Dim LocName As String
        Dim strClause As String


        Try


            objDataSet = New DataSet()
            objDataSet1 = New DataSet()

            objdataadapter = New SqlDataAdapter
            objsqlcommand = New SqlCommand
            ' ISNULL turns a NULL prefix into 'L'. A stored blank or space-only prefix becomes an
            ' empty string instead.
            strSqlString = " Select ISNULL(LotNoPrefix, 'L' ) as LotNoPrefix From comLocMstr Where LocationID = @LocationID"
            With objsqlcommand
                .CommandType = CommandType.Text
                .CommandText = strSqlString
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If Not IsNothing(objsqlcommand.Connection) Then
                objdataadapter.SelectCommand = objsqlcommand
                objdataadapter.Fill(objDataSet1, "Loc")
            End If
            ' If the location row is missing, strLocPrefix stays Nothing. VB's Trim later turns
            ' that into "", so the counter key and lot number then carry no location prefix.
            If objDataSet1.Tables(0).Rows.Count > 0 Then
                If Trim(objDataSet1.Tables(0).Rows(0).Item("LotNoPrefix")) <> "" Then
                    strLocPrefix = Trim(objDataSet1.Tables(0).Rows(0).Item("LotNoPrefix"))
                Else
                    strLocPrefix = ""
                End If
            End If
            strSqlString = " Select Prefix From ProductType Where ProductTypeID = @ProductTypeID"
            With objsqlcommand
                .CommandType = CommandType.Text
                .CommandText = strSqlString
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
            End With
            If Not IsNothing(objsqlcommand.Connection) Then
                objdataadapter.SelectCommand = objsqlcommand
                ' This fill adds "PType" to the same DataSet, so Tables(0) above always remains
                ' the "Loc" result.
                objdataadapter.Fill(objDataSet1, "PType")
            End If

            strSqlString = " Select LocName from comLocMstr where LocationID = @LocationID"
            With objsqlcommand
                .CommandType = CommandType.Text
                .CommandText = strSqlString
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                ' If the location does not exist, ExecuteScalar returns Nothing. ToString then
                ' throws, and the method fails through the catch block.
                LocName = .ExecuteScalar().ToString
            End With

            ' A location named exactly "R & D" uses prefix "RD" whatever the product type.
            ' Otherwise the product type's Prefix is used. If neither applies, strprdTypePrefix
            ' stays Nothing.
            If LocName = "R & D" Then
                strprdTypePrefix = "RD"
            ElseIf objDataSet1.Tables("PType").Rows.Count > 0 Then
                strprdTypePrefix = objDataSet1.Tables("PType").Rows(0).Item("Prefix")
            End If
            strSqlString = " Select * From comYearMstr Where YearPK = @YearID" & " And LocationID = @LocationID"
            With objsqlcommand
                .CommandType = CommandType.Text
                .CommandText = strSqlString
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@YearID", If(strYearID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If Not IsNothing(objsqlcommand.Connection) Then
                objdataadapter.SelectCommand = objsqlcommand
                objdataadapter.Fill(objDataSet1, "YrMstr")
            End If
            If objDataSet1.Tables("YrMstr").Rows.Count > 0 Then
                strYear = Mid(Trim(objDataSet1.Tables("YrMstr").Rows(0).Item("FinYear")), 3, 2)
            End If

            ' The year segment used in the counter key and in the lot number is the four-digit
            ' calendar year of the document date.
            strYear = Year(dtDocumentDate).ToString

            ' Product type prefix "FG" bypasses the counter entirely. The lot number is the
            ' literal "FG", and mdblCurrentLotNo keeps whatever value it had. A Nothing prefix is
            ' not "FG", so it takes the counter path with an empty product type.
            If strprdTypePrefix <> "FG" Then

                ' UPDLOCK with HOLDLOCK locks the matching counter row, or the key range when no
                ' row exists yet, until the caller's transaction ends. Two concurrent receipts
                ' therefore read and bump the serial one after the other and cannot get the same
                ' number.
                strSqlString = " SELECT * FROM LotNumbers WITH (UPDLOCK, HOLDLOCK) "
                strSqlString = strSqlString & " WHERE CompanyID = @CompanyID"

                strSqlString = strSqlString & " AND LocationID = @LocationID"
                strSqlString = strSqlString & " AND ProductType = @ProductType"
                strSqlString = strSqlString & " AND LocationPrefix = @LocationPrefix"
                strSqlString = strSqlString & " AND Year = @Year"

                With objsqlcommand
                    .CommandType = CommandType.Text
                    .CommandText = strSqlString
                    .Connection = ObjConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                    .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                    .Parameters.AddWithValue("@ProductType", If(strprdTypePrefix, ""))
                    .Parameters.AddWithValue("@LocationPrefix", Trim(strLocPrefix))
                    .Parameters.AddWithValue("@Year", If(strYear, ""))
                End With
                If Not IsNothing(objsqlcommand.Connection) Then
                    objdataadapter.SelectCommand = objsqlcommand
                    objdataadapter.Fill(objDataSet, "LotNo")
                End If

                ' The first request for a new company, location, type, prefix and year key creates
                ' its counter row with SerialNumber 0, so the first lot issued for that key is 1.
                If objDataSet.Tables("LotNo").Rows.Count = 0 Then
                    Dim strSql As String
                    Dim strNewID As String
                    strSql = ""
                    strNewID = ""

                    strSql = " insert into LotNumbers "
                    strSql += " ( LotNumberID, CompanyID, LocationID, ProductType, ProductTypeID, SerialNumber, YearID, DocumentDate, LocationPrefix, Year)"
                    strSql += " values ( "
                    strNewID = objMisc.GetNewID(ObjConn, sqltrans)
                    strSql = strSql & " @LotNumberID, "
                    strSql = strSql & " @CompanyID, "
                    strSql = strSql & " @LocationID, "
                    strSql = strSql & " @ProductType, "
                    strSql = strSql & " @ProductTypeID, "
                    strSql += " 0 "
                    strSql = strSql & " ,@YearID"
                    strSql = strSql & " ,@DocumentDate"
                    strSql = strSql & " ,@LocationPrefix "
                    strSql = strSql & " ,@Year "
                    strSql += ")"


                    With objsqlcommand
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Transaction = sqltrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@LotNumberID", If(strNewID, ""))
                        .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                        .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                        .Parameters.AddWithValue("@ProductType", If(strprdTypePrefix, ""))
                        .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
                        .Parameters.AddWithValue("@YearID", If(strYearID, ""))
                        ' The date is sent as an MM/dd/yyyy string, so SQL Server converts it to
                        ' the column type.
                        .Parameters.AddWithValue("@DocumentDate", dtDocumentDate.ToString("MM/dd/yyyy"))
                        .Parameters.AddWithValue("@LocationPrefix", Trim(strLocPrefix))
                        .Parameters.AddWithValue("@Year", Trim(strYear))
                        .ExecuteNonQuery()
                    End With

                    intCurrentLotNo = 0
                    mdblCurrentLotNo = intCurrentLotNo + 1

                Else
                    ' Val reads the stored serial, e.g. 41. The next lot serial is then 42, and it
                    ' is written back below.
                    intCurrentLotNo = Val(objDataSet.Tables("LotNo").Rows(0).Item("SerialNumber"))
                    mdblCurrentLotNo = intCurrentLotNo + 1

                End If

                strSqlString = ""

                ' The new serial is placed directly into the SQL text, while the rest of the WHERE
                ' clause uses the same key parameters as the locked select. That way the row read
                ' earlier is the row updated.
                strSqlString = "Update LotNumbers set SerialNumber = " & mdblCurrentLotNo & ", "
                strSqlString = strSqlString & "DocumentDate = @DocumentDate"
                strSqlString = strSqlString & " WHERE CompanyID = @CompanyID"

                strSqlString = strSqlString & " AND LocationID = @LocationID"
                strSqlString = strSqlString & " AND ProductType = @ProductType"
                strSqlString = strSqlString & " AND LocationPrefix = @LocationPrefix"
                strSqlString = strSqlString & " AND Year = @Year"

                With objsqlcommand
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSqlString
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentDate", dtDocumentDate.ToString("MM/dd/yyyy"))
                    .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                    .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                    .Parameters.AddWithValue("@ProductType", If(strprdTypePrefix, ""))
                    .Parameters.AddWithValue("@LocationPrefix", Trim(strLocPrefix))
                    .Parameters.AddWithValue("@Year", If(strYear, ""))
                    .ExecuteNonQuery()
                End With


                ' Serials shorter than four characters are zero-padded to four. For example, 42
                ' has length 2, Left("0000", 2) gives "00", and with location prefix L and product
                ' prefix P the result is L + year + "-P-0042". A serial such as 12345 is used as
                ' is.
                strClause = mdblCurrentLotNo
                If Len(Trim(strClause)) > 3 Then
                    'READ & update in database
                    mstrNewLotNumber = Trim(strLocPrefix) & Trim(strYear) & "-" & Trim(strprdTypePrefix) & "-" & mdblCurrentLotNo
                Else
                    'READ & update in database
                    mstrNewLotNumber = Trim(strLocPrefix) & Trim(strYear) & "-" & Trim(strprdTypePrefix) & "-" & Left(Trim("0000"), 4 - Len(strClause)) & mdblCurrentLotNo
                End If

            Else
                ' Finished-goods receipts get no serial-based lot number; the literal "FG" is
                ' stored instead.
                mstrNewLotNumber = "FG"
            End If
        Catch ex As Exception
            objException = ex
        End Try
        If Not (objException Is Nothing) Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Sub

    ''' <summary>
    ''' Looks up the product's type ID, then that type's ID and Code, and stores them in
    ''' mstrProductTypeID and mstrProductTypeCode. If either lookup returns no row, both fields keep
    ''' their previous values.
    ''' </summary>
    Public Sub GetProductTypeAndID(ByVal strProductID As String, ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction)
        Dim objException As Exception = Nothing
        Dim objDataSet As DataSet
        Dim strSqlString As String
        Dim strPTypeID As String
        Dim objdataadapter As SqlDataAdapter
        Dim objsqlcommand As SqlCommand

        Try

            objDataSet = New DataSet()
            objdataadapter = New SqlDataAdapter
            objsqlcommand = New SqlCommand

            ' The IDs are cast to varchar(50) so they come back as strings and can be assigned to
            ' the String fields directly.
            strSqlString = "Select cast(ProductId as varchar(50))as ProductID,Name,cast(ProductTypeId as varchar(50))as ProductTypeID from Product Where ProductID = @ProductID"

            With objsqlcommand
                .CommandType = CommandType.Text
                .CommandText = strSqlString
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductID", If(strProductID, ""))
            End With

            If Not IsNothing(objsqlcommand.Connection) Then
                objdataadapter.SelectCommand = objsqlcommand
                objdataadapter.Fill(objDataSet, "PType")
            End If

            ' The table was filled as "PType" but is read as "Ptype". DataTableCollection falls
            ' back to a case-insensitive match when no exact-case name exists, so this finds the
            ' same table.
            If objDataSet.Tables("Ptype").Rows.Count > 0 Then
                ' A NULL ProductTypeID cannot be converted to String. It raises an exception,
                ' which is rethrown from the catch block.
                strPTypeID = objDataSet.Tables("Ptype").Rows(0).Item("ProductTypeID")
                strSqlString = "Select cast(ProductTypeId as varchar(50))as ProductTypeID,Code,Name from ProductType Where ProductTypeID = @ProductTypeID"

                With objsqlcommand
                    .CommandType = CommandType.Text
                    .CommandText = strSqlString
                    .Connection = ObjConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductTypeID", If(strPTypeID, ""))
                End With

                If Not IsNothing(objsqlcommand.Connection) Then
                    objdataadapter.SelectCommand = objsqlcommand
                    objdataadapter.Fill(objDataSet, "PTypeID")
                End If

                If objDataSet.Tables("PtypeID").Rows.Count > 0 Then
                    mstrProductTypeID = objDataSet.Tables("PtypeID").Rows(0).Item("ProductTypeID")
                    mstrProductTypeCode = objDataSet.Tables("PtypeID").Rows(0).Item("Code")
                End If
            End If

        Catch ex As Exception
            objException = ex

        End Try
        If Not (objException Is Nothing) Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Sub

    ''' <summary>
    ''' Formats a GRN number from a serial the caller already holds. It reads and updates no
    ''' counter. The result has the form prefix/serial/financial year.
    ''' </summary>
    Public Function AssignGRNNo(ByVal strLocationID As String, ByVal strYearID As String, ByVal intGrnNo As Integer _
                                 , ByVal strGRNDefinationID As String, ByVal ObjConn As SqlConnection, ByVal sqltrans As SqlTransaction, ByVal strGrnTypeID As String) As String
        Dim objException As Exception
        Dim objDataSet As New DataSet()
        Dim objDataSet1 As New DataSet()
        Dim strGRNPrefix As String
        Dim strYear As String
        Dim strProductTypePrefix As String
        Dim strSqlString As String
        Dim strClause As String
        Dim oDataadapter As New SqlDataAdapter()
        Dim strSqlcommand As New SqlCommand()
        Dim strGrn As String
        Dim intGt As Integer
        Dim strProductTypeID As String
        Dim strField As String
        Dim intpm As Integer
        objException = Nothing
        Try
            'GET GRN PREFIX
            strGrn = "G"
            strSqlString = " Select * From comLocMstr Where LocationID =@LocationID"

            With strSqlcommand
                .CommandType = CommandType.Text
                .CommandText = strSqlString
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If Not IsNothing(strSqlcommand.Connection) Then
                oDataadapter.SelectCommand = strSqlcommand
                oDataadapter.Fill(objDataSet, "Loc")
            End If

            If objDataSet.Tables(0).Rows.Count > 0 Then
                If (Not IsDBNull(objDataSet.Tables(0).Rows(0).Item("GRNPrefix"))) Then
                    If Trim(objDataSet.Tables(0).Rows(0).Item("GRNPrefix")) <> "" Then
                        strGRNPrefix = Trim(objDataSet.Tables(0).Rows(0).Item("GRNPrefix"))
                    Else
                        strGRNPrefix = ""
                    End If
                Else
                    strGRNPrefix = ""
                End If
            End If

            ' The GRNNumberOn parameter text controls two things. If it contains
            ' "GRNDefinationID", the definition is looked up by that ID; otherwise it is looked up
            ' by GRN type. If it contains "ProductTypeID", the prefix is the linked product type's
            ' Prefix; otherwise it is the definition's GrnPrefix.
            strField = objMisc.getParameterValue("GRNNumberOn")
            If strField.Contains("GRNDefinationID") = True Then
                strSqlString = " Select * From GRNDefination Where GRNDefinationID = @GRNDefinationID"
            Else
                strSqlString = " Select * From GRNDefination Where GRNTypeID = @GRNTypeID"
            End If

            With strSqlcommand
                .CommandType = CommandType.Text
                .CommandText = strSqlString
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                ' Both parameters are always added so the same parameter list fits whichever query
                ' text was chosen above. The query only references one of them.
                .Parameters.AddWithValue("@GRNDefinationID", If(strGRNDefinationID, ""))
                .Parameters.AddWithValue("@GRNTypeID", If(strGrnTypeID, ""))
            End With

            If Not IsNothing(strSqlcommand.Connection) Then
                oDataadapter.SelectCommand = strSqlcommand
                oDataadapter.Fill(objDataSet, "GRNDef")
            End If

            ' A definition with no row, a NULL ProductTypeID or a blank ProductTypeID leaves the
            ' prefix empty or unset. The GRN number then starts with "/".
            If strField.Contains("ProductTypeID") = True Then
                If objDataSet.Tables("GRNDef").Rows.Count > 0 Then
                    If (Not IsDBNull(objDataSet.Tables("GRNDef").Rows(0).Item("ProductTypeID"))) Then
                        If Trim(objDataSet.Tables("GRNDef").Rows(0).Item("ProductTypeID").ToString) <> "" Then
                            strProductTypeID = Trim(objDataSet.Tables("GRNDef").Rows(0).Item("ProductTypeID").ToString)
                            strSqlString = " Select * From ProductType Where ProductTypeID = @ProductTypeID"
                            With strSqlcommand
                                .CommandType = CommandType.Text
                                .CommandText = strSqlString
                                .Connection = ObjConn
                                .Transaction = sqltrans
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
                            End With
                            If Not IsNothing(strSqlcommand.Connection) Then
                                oDataadapter.SelectCommand = strSqlcommand
                                oDataadapter.Fill(objDataSet, "PType")
                            End If
                            If strField.Contains("ProductTypeID") = True Then
                                If objDataSet.Tables("PType").Rows.Count > 0 Then
                                    strProductTypePrefix = Trim(objDataSet.Tables("PType").Rows(0).Item("Prefix"))
                                End If
                            End If
                        Else
                            strProductTypePrefix = ""

                        End If
                    Else
                        strProductTypePrefix = ""
                    End If
                End If
            Else
                ' If no GRNDefination row is found, Rows(0) throws, and the call fails through the
                ' catch block.
                strProductTypePrefix = Trim(objDataSet.Tables("GRNDef").Rows(0).Item("GrnPrefix"))
            End If

            strSqlString = "Select * From comYearMstr Where YearPK = @YearID And LocationID = @LocationID"
            With strSqlcommand
                .CommandType = CommandType.Text
                .CommandText = strSqlString
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@YearID", If(strYearID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If Not IsNothing(strSqlcommand.Connection) Then
                oDataadapter.SelectCommand = strSqlcommand
                oDataadapter.Fill(objDataSet, "YrMstr")
            End If
            If objDataSet.Tables("YrMstr").Rows.Count > 0 Then
                ' Unlike lot numbers, GRN numbers carry the whole trimmed FinYear text from the
                ' year master.
                strYear = Trim(objDataSet.Tables("YrMstr").Rows(0).Item("FinYear"))
            End If

            ' Serials shorter than four characters are zero-padded to four, e.g. intGrnNo 7 with
            ' prefix P gives "P/0007/" followed by the financial year. Serials of four or more
            ' digits are used unchanged.
            strClause = intGrnNo
            If Len(Trim(strClause)) > 3 Then
                'READ & update in database
                AssignGRNNo = Trim(strProductTypePrefix) & "/" & intGrnNo & "/" & Trim(strYear)
            Else
                'READ & update in database
                AssignGRNNo = Trim(strProductTypePrefix) & "/" & Left(Trim("0000"), 4 - Len(strClause)) & intGrnNo & "/" & Trim(strYear)
            End If
        Catch ex As Exception
            objException = ex
        End Try
        ' Any failure in the lookups surfaces to the caller as an ApplicationException carrying
        ' the original message and the failing method's name.
        If Not (objException Is Nothing) Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function


End Class
