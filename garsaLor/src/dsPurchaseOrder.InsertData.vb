' Reads supplier addresses, a product's standard-required flag and the PO document date from SQL
' Server, and saves a new purchase order inside one transaction. Each reader gets its own
' connection from DataBaseAccessSystem, fills a DataSet, closes the connection after the Try
' block, and rethrows any captured error as an ApplicationException carrying the message plus type
' and method name. InsertData opens a transaction, builds the document number, gets two new IDs,
' then calls InsertDocument, InsertPurchaseOrder, InsertPoDetails and, when present,
' InsertAdvancePayment, all on one shared SqlCommand and transaction. It commits only after every
' step succeeds and rolls back otherwise.
Imports System.Data.SqlClient

Partial Public Class dsPurchaseOrder

    ''' <summary>
    ''' Returns supplier addresses (PartyType 'S') in an "Address" table; each filter is added only
    ''' for a non-empty argument, so two empty strings return every supplier address. Addr joins the
    ''' three lines with no separator and '-' for nulls, so "A", null, "C" gives "A-C".
    ''' </summary>
    Public Function GetAddress(ByVal pstrAddressID As String, ByVal pstrSupplierCode As String) As DataSet

        Dim objDBAccess As New DataBaseAccessSystem
        Dim objSqlCmd As New SqlClient.SqlCommand
        Dim objSda As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objMISLookup As New dsMiscelleanous
        Dim strSql As String
        Dim sqlCnt As SqlClient.SqlConnection = objDBAccess.dbConnection
        Dim objex As Exception = Nothing

        Try

            strSql = "SELECT cast(cA.AddressID as varchar(50)) as AddressID, cL.DataDesc, IsNull(cA.Address1, '-') + IsNull(cA.Address2, '-') + IsNull(cA.Address3, '-') as Addr"
            strSql = strSql + " FROM comAddress cA INNER JOIN comLookUp cL ON "
            strSql = strSql + " cA.AddrType = cL.LookUpData And cL.LookUpType='AddrType'"
            strSql = strSql + " WHERE cA.PartyType ='S' "

            ' Parameters are added only alongside their placeholder, so the command never carries
            ' a value the SQL text does not use.
            If pstrSupplierCode <> "" Then
                strSql = strSql + " And cA.PartyCode = @PartyCode"
                objSqlCmd.Parameters.AddWithValue("@PartyCode", pstrSupplierCode)
            End If

            If pstrAddressID <> "" Then
                strSql = strSql + " And cA.AddressID = @AddressID"
                objSqlCmd.Parameters.AddWithValue("@AddressID", pstrAddressID)
            End If

            With objSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = sqlCnt

                ' With no connection nothing is filled and an empty DataSet without an "Address"
                ' table comes back.
                If Not IsNothing(objSqlCmd.Connection) Then
                    objSda.SelectCommand = objSqlCmd
                    objSda.Fill(objDs, "Address")
                End If
            End With

        Catch ex As Exception

            objex = ex

        End Try

        GetAddress = objDs
        ' Runs after the Try block, so the connection is closed on success and on error; the
        ' exception was captured above instead of thrown so this cleanup still happens.
        If sqlCnt.State = ConnectionState.Open Then sqlCnt.Close()
        sqlCnt = Nothing
        objDBAccess = Nothing

        If Not objex Is Nothing Then
            ' Only the message and failing method name survive; the original exception is not
            ' attached as InnerException.
            Throw New System.ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If

        objex = Nothing

    End Function

    ''' <summary>
    ''' Returns False for a blank or whitespace ID or an unknown product. The LEFT JOIN keeps
    ''' products without a ProductMaterial row, and IsNull turns their flag into 0, so they also
    ''' give False.
    ''' </summary>
    Public Function GetIsStandardRequired(ByVal strProductID As String) As Boolean

        Dim objDBAccess As New DataBaseAccessSystem
        Dim objSqlCmd As New SqlClient.SqlCommand
        Dim objSda As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objMISLookup As New dsMiscelleanous
        Dim strSql As String
        Dim sqlCnt As SqlClient.SqlConnection = objDBAccess.dbConnection
        Dim objex As Exception = Nothing

        Try

            GetIsStandardRequired = False

            ' Exit Try skips the query but still falls through to the connection cleanup below.
            If Trim(strProductID) = "" Then Exit Try

            strSql = "SELECT IsNUll(ProductMaterial.IsStandardRequired, 0),cast( Product.ProductID as varchar(50)) as ProductID  FROM "
            strSql = strSql + " Product LEFT OUTER JOIN ProductMaterial ON Product.ProductID = ProductMaterial.ProductID"
            strSql = strSql + " WHERE Product.ProductID = @ProductID"
            objSqlCmd.Parameters.AddWithValue("@ProductID", strProductID)


            With objSqlCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = sqlCnt
            End With

            If Not IsNothing(objSqlCmd.Connection) Then
                objSda.SelectCommand = objSqlCmd
                objSda.Fill(objDs, "Standard")
            End If

            ' Only the first row's first column is read; further rows are ignored.
            If objDs.Tables(0).DefaultView.Count = 0 Then
                GetIsStandardRequired = False
            Else
                ' CBool maps the bit value, so 1 gives True and 0 gives False.
                GetIsStandardRequired = CBool(objDs.Tables(0).DefaultView.Item(0).Item(0))
            End If


        Catch ex As Exception
            ' The message box appears before the rethrow, so the user sees the raw message and the
            ' caller still receives an ApplicationException.
            MsgBox(ex.Message)
            objex = ex

        End Try

        If sqlCnt.State = ConnectionState.Open Then sqlCnt.Close()
        sqlCnt = Nothing
        objDBAccess = Nothing

        If Not objex Is Nothing Then
            Throw New System.ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If

        objex = Nothing

    End Function

    ''' <summary>
    ''' Returns the DocumentDate rows from Counters for document type 'PO' at the given company and
    ''' location, in a "DocDate" table that may hold zero or several rows.
    ''' </summary>
    Public Function GetDocDate(ByVal strCompanyID As String, ByVal strLocationID As String) As DataSet
        Dim objDa As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCmd As New SqlClient.SqlCommand
        Dim objex As Exception = Nothing
        Dim objSqlCon As SqlClient.SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem

        objSqlCon = objDBAccess.dbConnection

        Try

            Dim strSql As String

            strSql = " select DocumentDate from Counters where DocumentType = 'PO'"
            strSql = strSql & " And Counters.CompanyID = @CompanyID"
            strSql = strSql & " And Counters.LocationID = @LocationID"
            objCmd.Parameters.AddWithValue("@CompanyID", strCompanyID)
            objCmd.Parameters.AddWithValue("@LocationID", strLocationID)
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objSqlCon
            End With

            If Not IsNothing(objCmd.Connection) Then
                objDa.SelectCommand = objCmd
                objDa.Fill(objDs, "DocDate")
            End If

            GetDocDate = objDs

        Catch ex As Exception
            objex = ex
        End Try

        If objSqlCon.State = ConnectionState.Open Then objSqlCon.Close()
        objSqlCon = Nothing
        objDBAccess = Nothing
        If Not objex Is Nothing Then
            Throw New System.ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name)
        Else
            objex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns "Document Number: ... Inserted Successfully" on success. On failure the transaction
    ''' is rolled back and an ApplicationException is thrown, so the "ERROR :" text set in the Catch
    ''' never reaches the caller.
    ''' </summary>
    Public Function InsertData(ByVal DsInsert As DataSet, ByVal gstrLocCode As String, ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrFinanialYearid As String, ByVal gstrUserName As String, ByVal dtAmendmentDate As Date, ByVal gstrIsHOF As String, ByVal dtLoginDate As Date, ByVal strIndentNo As String, ByVal AutoDocumentNumber As String, ByVal gstrFinanialYear As String, ByVal strBookID As String, ByVal strProdType As String, ByVal strProdTypeID As String, ByVal gstrUserID As String) As String
        Dim strMessage As String = ""
        Dim objex As Exception = Nothing
        Dim objLoginDs As New dsLoginData
        Dim objdbaccess As New DataBaseAccessSystem
        Dim objMis As New dsMiscelleanous
        Dim objCmd As New SqlClient.SqlCommand
        Dim objCon As SqlClient.SqlConnection
        objCon = objdbaccess.dbConnection()
        Dim trans As SqlClient.SqlTransaction = Nothing
        Dim strSQL As String = ""

        Try

            ' BeginTransaction needs an open connection, so dbConnection must hand back one
            ' already opened.
            trans = objCon.BeginTransaction
            With objCmd
                .Connection = objCon
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = trans
            End With

            Dim strDocID, strPONO, strPONY, strOrderID, strAdvID As String
            Dim strSeries As String

            ' Unless IsPODefID is "N", the first PODetails row's definition ID and the product
            ' type ID feed the counter, so PODetails must contain at least one row.
            If objMis.getParameterValue("IsPODefID") = "N" Then
                strDocID = objMis.Get_Doc_ID(objCon, trans, gstrCompCode, gStrLocationID, "PO", gstrFinanialYearid, dtLoginDate, strBookID, "", "")
            Else
                strDocID = objMis.Get_Doc_ID(objCon, trans, gstrCompCode, gStrLocationID, "PO", gstrFinanialYearid, dtLoginDate, strBookID, DsInsert.Tables("PODetails").Rows(0).Item("PurchaseOrderDefinationID"), strProdTypeID)
            End If

            strPONO = strDocID

            ' Fetches the financial-year text used as the "/year" suffix in the PoDef format;
            ' parameters are cleared afterwards because the command is shared by every later step.
            strSQL = "select FinYear from comyearmstr where yearpk = @YearPK"
            objCmd.CommandText = strSQL
            objCmd.Parameters.AddWithValue("@YearPK", gstrFinanialYearid)
            strPONY = objCmd.ExecuteScalar.ToString
            objCmd.Parameters.Clear()
            strSeries = objMis.getMandatoryParameterValue("PoSeriesPrefix", objCmd)
            ' PoSeriesPrefix picks the number format. With location code "K1", product type "Raw",
            ' login month 3 and doc ID "17", the result is "KR3", then the four-digit year, then
            ' "17". The month is not zero-padded, so the prefix length varies with the month.
            If strSeries = "ProdType" Then
                strPONO = Left(gstrLocCode, 1) & Left(strProdType, 1) & Month(dtLoginDate) & Year(dtLoginDate) & strDocID
            ElseIf strSeries = "PoDef" Then
                strSQL = "select Code from PurchaseOrderDefination where PurchaseOrderDefinationID = @PODefID"
                objCmd.CommandText = strSQL
                objCmd.Parameters.AddWithValue("@PODefID", DsInsert.Tables("PODetails").Rows(0).Item("PurchaseOrderDefinationID").ToString)
                ' Definition code, doc ID, "/", year: code "IMP", doc ID "17" and FinYear "FY1"
                ' give "IMP17/FY1".
                strPONO = objCmd.ExecuteScalar & strDocID & "/" & strPONY
                objCmd.Parameters.Clear()
            Else
                ' Here the PO number keeps the raw counter text set above while the doc ID is
                ' normalised, so "0017" stays "0017" as the PO number and becomes "17" as the doc
                ' ID. A non-numeric value makes CInt throw and rolls everything back.
                strDocID = CInt(strDocID)
                If CBool(AutoDocumentNumber) Then
                    strIndentNo = CInt(strDocID)
                End If
            End If

            ' strOrderID identifies the document record. strAdvID is used both as the purchase
            ' order ID and as the key for its details and advance payment.
            strOrderID = objMis.GetNewID(objCon, trans)
            strAdvID = objMis.GetNewID(objCon, trans)
            ' Order matters: document, then order header, then details, then advance. All share
            ' objCmd and the transaction, so each step must leave the command reusable.
            InsertDocument(DsInsert, strOrderID, strDocID, strPONO, objLoginDs, gstrUserName, objCmd, objCon, trans, "PO", gstrUserID)
            InsertPurchaseOrder(DsInsert, strAdvID, strOrderID, "0", strAdvID, "New", dtLoginDate, objCmd, objCon, trans)
            InsertPoDetails(DsInsert, strAdvID, objCon, trans, objCmd, "New")

            ' The advance step runs only if the dataset has an "Advance" table, because
            ' InsertAdvancePayment reads it without checking.
            If DsInsert.Tables.Contains("Advance") Then
                InsertAdvancePayment(DsInsert, strAdvID, objCon, trans, objCmd)
            End If
            ' Commits only after every insert has succeeded, so a partial purchase order is never
            ' saved.
            trans.Commit()
            strMessage = "Document Number: " + strPONO & " Inserted Successfully"

        Catch ex As Exception
            strMessage = "ERROR : " + ex.Message
            Try
                ' The rollback has its own empty Catch so a rollback failure cannot replace the
                ' original exception.
                If Not trans Is Nothing Then trans.Rollback()
            Catch
            End Try
            objex = ex
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objdbaccess = Nothing
        objLoginDs = Nothing
        objMis = Nothing
        If Not objex Is Nothing Then
            Throw New System.ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If
        objex = Nothing
        Return strMessage
    End Function

    ''' <summary>
    ''' Replaces a purchase order's advance payment within the caller's transaction: deletes
    ''' existing rows, then inserts the first "Advance" row. The delete and insert are committed or
    ''' rolled back together by the caller.
    ''' </summary>
    Public Sub InsertAdvancePayment(ByVal DsInsert As DataSet, ByVal strPurchaseorderid As String, ByVal ObjConn As SqlClient.SqlConnection, ByVal SqlTrans As SqlClient.SqlTransaction, ByVal sqlCmd As SqlClient.SqlCommand)

        Dim objDBAccess As New DataBaseAccessSystem
        Dim objMISLookup As New dsMiscelleanous
        Dim strAdvancePaymentID As String
        Dim strSql As String
        Dim objex As Exception = Nothing

        Try
            ' Deleting first means this method leaves at most one advance row per purchase order.
            strSql = "Delete PurchaseorderAdvancePayment where Purchaseorderid = @PurchaseorderID"
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.AddWithValue("@PurchaseorderID", strPurchaseorderid)
            With sqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = SqlTrans
                .ExecuteNonQuery()
            End With

            ' The command is not cleared here, so @PurchaseorderID from the delete is reused by
            ' the insert below.
            strSql = "Select Newid()"
            With sqlCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = SqlTrans
                strAdvancePaymentID = .ExecuteScalar.ToString
            End With

            ' With an empty "Advance" table only the delete runs, removing any earlier advance.
            If DsInsert.Tables("Advance").Rows.Count > 0 Then

                Dim drRow As DataRow

                ' Only the first row is saved; any further rows are ignored.
                drRow = DsInsert.Tables("Advance").Rows(0)

                strSql = ""
                strSql = strSql + " Insert into PurchaseorderAdvancePayment (AdvancePaymentID, PurchaseorderID, CompanyID, LocationID, LOBID, YearID, PONO, Amount, Payableat, For_adv, ReqBY, USERname, "
                strSql = strSql + " CurrencyID, ExchangeRate, Remarks, LoginDate,Status)"
                strSql = strSql + " Values(@AdvancePaymentID, @PurchaseorderID, @CompanyID,"
                strSql = strSql + "@LocationID, @LOBID, @YearID, @PONO, @Amount, @Payableat, @For_adv, @ReqBY, @USERname,"
                ' Status is always written as 0 by the SQL text itself.
                strSql = strSql + "@CurrencyID, @ExchangeRate, @Remarks, @LoginDate,0)"

                With sqlCmd.Parameters
                    .AddWithValue("@AdvancePaymentID", strAdvancePaymentID)
                    .AddWithValue("@CompanyID", drRow.Item("CompanyID").ToString)
                    .AddWithValue("@LocationID", drRow.Item("LocationID").ToString)
                    .AddWithValue("@LOBID", drRow.Item("LOBID").ToString)
                    .AddWithValue("@YearID", drRow.Item("YearID").ToString)
                    ' Appending "" turns DBNull into an empty string, so these values, including
                    ' Amount and ExchangeRate, are sent as strings for SQL Server to convert.
                    .AddWithValue("@PONO", drRow.Item("PONO") & "")
                    .AddWithValue("@Amount", drRow.Item("Adv_amt") & "")
                    .AddWithValue("@Payableat", drRow.Item("Payableat") & "")
                    .AddWithValue("@For_adv", drRow.Item("For_Adv") & "")
                    .AddWithValue("@ReqBY", drRow.Item("ReqBY") & "")
                    .AddWithValue("@USERname", drRow.Item("USERName") & "")
                    .AddWithValue("@CurrencyID", drRow.Item("CurrencyID").ToString)
                    .AddWithValue("@ExchangeRate", drRow.Item("ExchangeRate") & "")
                    .AddWithValue("@Remarks", drRow.Item("Remarks") & "")
                    ' A null LoginDate is sent as an empty string rather than DBNull.
                    .AddWithValue("@LoginDate", IIf(IsDBNull(drRow.Item("LoginDate")), "", drRow.Item("LoginDate")))
                End With

                drRow = Nothing

                With sqlCmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Transaction = SqlTrans
                    .ExecuteNonQuery()
                End With

            End If

            ' Clears the shared command's parameters so the next caller starts with none.
            sqlCmd.Parameters.Clear()

        Catch ex As Exception
            objex = ex
        End Try

        If Not objex Is Nothing Then
            ' The rethrow reaches InsertData's Catch, which rolls back and wraps the message a
            ' second time.
            Throw New System.ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name)
        End If
        objex = Nothing
        objMISLookup = Nothing

    End Sub

End Class
