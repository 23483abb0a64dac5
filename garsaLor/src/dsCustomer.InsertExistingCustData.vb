#Region " Imports  -- Namespaces " 
Imports System.Data.SqlClient
#End Region

Partial Public Class dsCustomer
    Inherits System.Data.DataSet

    ''' <summary>
    ''' To insert existing customer into SND
    ''' </summary>
    ''' <param name="AccountID">AccountID</param>
    ''' <param name="iLoc">Location No</param>
    ''' <param name="dsLocDtls">Dataset containing Customer Details</param>
    ''' <param name="dsTeamDtls">Dataset containing Team Details</param>
    ''' <param name="dsAddress">Dataset containing Address Details</param>
    ''' <param name="strSystemIP">System IP Address</param>
    ''' <param name="sqltrans">Transaction</param>
    ''' <param name="conn">Connection</param>
    ''' <returns>Message</returns>
    Friend Function InsertExistingCustData(ByVal AccountID As String, ByVal iLoc As Integer, _
                        ByVal dsLocDtls As DataSet, ByVal dsTeamDtls As DataSet, ByVal dsAddress As DataSet, _
                        ByVal strSystemIP As String, _
                        ByVal sqltrans As SqlClient.SqlTransaction, ByVal conn As SqlConnection) As String

        Dim dsCompany As New DataSet
        Dim j, iCount As Integer

        Dim strSQLQuery, strMsg As String
        Dim sCurrDate, strAccID, strBill_To As String
        Dim dtCurrDate As Date
        Dim myCMD As New SqlClient.SqlCommand
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        Dim mydataset As dsMiscelleanous = New dsMiscelleanous()
        Dim MyException As Exception
        Dim iRow As Integer
        Try
            mGenerateID(strAccID, "ACC_ID", "SndAccounts", "D" & Left(Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("ACC_NAME")), 1), _
                        10, 0, conn, sqltrans)

            With dsAddress.Tables.Item(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")).Rows(0)
                If .Item("BBILL_TO") = "Y" Then
                    strBill_To = "B"
                ElseIf .Item("DBILL_TO") = "Y" Then
                    strBill_To = "D"
                End If
            End With

            If dsCompany.Tables.Contains("Company") Then dsCompany.Tables.Remove("Company")
            strSQLQuery = "select COM_ID from SndHoLocation where loc_id ='" & Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")) & "' "

            With myCMD

                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = conn
                .Transaction = sqltrans
                myDataAdapter.SelectCommand = myCMD
                myDataAdapter.Fill(dsCompany, "Company")
            End With

            Dim strLoc As String
            myCMD.CommandText = "SELECT LocationID " & _
                                " FROM comLocMstr " & _
                                "WHERE SND_LOC_ID='" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID") & "'"
            strLoc = myCMD.ExecuteScalar.ToString

            With dsAddress.Tables.Item(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")).Rows(0)
                strSQLQuery = "INSERT INTO ComCustomerloc (CustomerID,LocationID,SND_ACC_ID"
                strSQLQuery = strSQLQuery & ",Address1,Address2,Address3,City,State,Country,Phone,Fax,Email,PIN,LST,CST,DLNO1,DLNO2,DLNO3,PANo,CentralExNo,CEDiv,Range) VALUES( "
                strSQLQuery = strSQLQuery & "'" & AccountID & "',"
                strSQLQuery = strSQLQuery & "'" & strLoc & "',"
                strSQLQuery = strSQLQuery & "'" & strAccID & "',"
                strSQLQuery = strSQLQuery & IIf(.Item("BADD1") <> "", "'" & ReplaceQuote(.Item("BADD1"), False) & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("BADD2") <> "", "'" & ReplaceQuote(.Item("BADD2"), False) & "'", "Null") & ",'-',"
                strSQLQuery = strSQLQuery & IIf(.Item("BCITY") <> "", "'" & ReplaceQuote(.Item("BCITY"), False) & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("BSTATE_ID") <> "", "'" & ReplaceQuote(.Item("BSTATE_ID"), False) & "'", "Null") & ",'-',"
                strSQLQuery = strSQLQuery & IIf(.Item("BTEL_NO") <> "", "'" & ReplaceQuote(.Item("BTEL_NO"), False) & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("BFAX_NO") <> "", "'" & ReplaceQuote(.Item("BFAX_NO"), False) & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("BEMAIL") <> "", "'" & ReplaceQuote(.Item("BEMAIL"), False) & "'", "Null") & ","


                strSQLQuery = strSQLQuery & IIf(.Item("BPIN") <> "", "'" & ReplaceQuote(.Item("BPIN"), False) & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("LST") <> "", "'" & .Item("LST") & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("CST") <> "", "'" & .Item("CST") & "'", "Null") & ","

                strSQLQuery = strSQLQuery & IIf(.Item("DLN") <> "", "'" & .Item("DLN") & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("DLN1") <> "", "'" & .Item("DLN1") & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("DLN2") <> "", "'" & .Item("DLN2") & "'", "Null") & ","

                strSQLQuery = strSQLQuery & IIf(.Item("PAN_NO") <> "", "'" & .Item("PAN_NO") & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("CE_NO") <> "", "'" & .Item("CE_NO") & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("CE_DIVISION") <> "", "'" & .Item("CE_DIVISION") & "'", "Null") & ","
                strSQLQuery = strSQLQuery & IIf(.Item("RANGE") <> "", "'" & .Item("RANGE") & "'", "Null") & ")"


                With myCMD
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Connection = conn
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With

            End With

            For j = 0 To dsCompany.Tables(0).Rows.Count - 1
                'inserting into accounts

                With dsAddress.Tables.Item(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")).Rows(0)

                    strSQLQuery = Space$(5)
                    strSQLQuery = ""
                    strSQLQuery = "INSERT INTO SndAccounts (LOC_ID,COM_ID,ACC_ID, ACC_CODE, ACC_NAME, ACC_TYPE,START_DATE, OP_BAL,OL_BAL, ACC_ADDR_ID, LST, CST, DLN, TAX_BASE, PAN_NO, CE_NO, CE_DIVISION, RANGE,CHEQUE_DEPOSIT_PERIOD,LEDGER_POSTING_PERIOD,DLN1,LST_VALID_UPTO,CST_VALID_UPTO,DLN_VALID_UPTO,DLN1_VALID_UPTO,DLN2_VALID_UPTO,DLN2,ISCREDIT,CASH_DISC,TRADE_DISC,ISTAX_DISC,SP_DISC,CUST_SUB_TYPE) VALUES("

                    strSQLQuery = strSQLQuery & "'" & Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")) & "',"
                    strSQLQuery = strSQLQuery & "'" & dsCompany.Tables(0).Rows(j).Item("COM_ID") & "',"
                    strSQLQuery = strSQLQuery & "'" & strAccID & "',"

                    strSQLQuery = strSQLQuery & "'" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(iLoc).Item("ACC_CODE"), False) & "',"

                    strSQLQuery = strSQLQuery & "'" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(iLoc).Item("ACC_NAME"), False) & "',"
                    strSQLQuery = strSQLQuery & "'D','" & DateInDBFormat(dtCurrDate, False) & "',"
                    strSQLQuery = strSQLQuery & "0,"
                    strSQLQuery = strSQLQuery & "0,"
                    strSQLQuery = strSQLQuery & "'" & strBill_To & "',"

                    strSQLQuery = strSQLQuery & IIf(.Item("LST") <> "", "'" & .Item("LST") & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("CST") <> "", "'" & .Item("CST") & "'", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(.Item("DLN") <> "", "'" & .Item("DLN") & "'", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("TAX_BASE") <> "", "'" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("TAX_BASE") & "'", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(.Item("PAN_NO") <> "", "'" & .Item("PAN_NO") & "'", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(.Item("CE_NO") <> "", "'" & .Item("CE_NO") & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("CE_DIVISION") <> "", "'" & .Item("CE_DIVISION") & "'", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(.Item("RANGE") <> "", "'" & .Item("RANGE") & "'", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("DEP_PERIOD") <> "", "'" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("DEP_PERIOD") & "'", 0) & ","
                    strSQLQuery = strSQLQuery & IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("CLR_PERIOD") <> "", "'" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("CLR_PERIOD") & "'", 0) & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DLN1") <> "", "'" & .Item("DLN1") & "'", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(.Item("LST_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("LST_VALID")) & "", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("CST_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("CST_VALID")) & "", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DLN_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("DLN_VALID")) & "", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DLN1_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("DLN1_VALID")) & "", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DLN2_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("DLN2_VALID")) & "", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(.Item("DLN2") <> "", "'" & .Item("DLN2") & "'", "Null") & ",0, "

                    strSQLQuery = strSQLQuery & "'" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("CASH_DISC") & "',"
                    strSQLQuery = strSQLQuery & "'" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("TRADE_DISC") & "',"
                    strSQLQuery = strSQLQuery & "'" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("TAX_DISC") & "',"
                    strSQLQuery = strSQLQuery & "'" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("SP_DISC") & "',"

                    If dsLocDtls.Tables("Loc").Rows(iLoc).Item("CUST_SUBTYPE_ID") = "" Then
                        strSQLQuery = strSQLQuery & " NULL)"
                    Else
                        strSQLQuery = strSQLQuery & "'" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("CUST_SUBTYPE_ID") & "')"
                    End If

                    With myCMD
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = conn
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With

                    'Insert destination address
                    If (.Item("DBILL_TO") = "Y") = True Then strBill_To = "D"

                    strSQLQuery = Space$(5)
                    strSQLQuery = "INSERT INTO SndAccountsAddress (LOC_ID,COM_ID, ACC_ID, ACC_ADDR_ID, PERSON, ADD1, ADD2, CITY, STATE_ID,PIN, TEL_NO, FAX_NO, EMAIL_ID, URL) VALUES("

                    strSQLQuery = strSQLQuery & "'" & Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")) & "',"
                    strSQLQuery = strSQLQuery & "'" & IIf(IsDBNull(dsCompany.Tables(0).Rows(j).Item("COM_ID")), "", dsCompany.Tables(0).Rows(j).Item("COM_ID")) & "',"

                    strSQLQuery = strSQLQuery & "'" & strAccID & "',"
                    strSQLQuery = strSQLQuery & "'D',"

                    strSQLQuery = strSQLQuery & IIf(.Item("DPERSON") <> "", "'" & ReplaceQuote(.Item("DPERSON"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DADD1") <> "", "'" & ReplaceQuote(.Item("DADD1"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DADD2") <> "", "'" & ReplaceQuote(.Item("DADD2"), False) & "'", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(.Item("DCITY") <> "", "'" & ReplaceQuote(.Item("DCITY"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DSTATE_ID") <> "", "'" & ReplaceQuote(.Item("DSTATE_ID"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DPIN") <> "", "'" & ReplaceQuote(.Item("DPIN"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DTEL_NO") <> "", "'" & ReplaceQuote(.Item("DTEL_NO"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DFAX_NO") <> "", "'" & ReplaceQuote(.Item("DFAX_NO"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DEMAIL") <> "", "'" & ReplaceQuote(.Item("DEMAIL"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("DURL") <> "", "'" & ReplaceQuote(.Item("DURL"), False) & "'", "Null") & ")"

                    With myCMD
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = conn
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With


                    If .Item("BBILL_TO") = "N" And .Item("DBILL_TO") = "N" Then .Item("BBILL_TO") = "Y"
                    If .Item("BBILL_TO") = "N" Then strBill_To = "B"
                    'Insert billing address

                    strSQLQuery = Space$(5)
                    strSQLQuery = "INSERT INTO SndAccountsAddress (LOC_ID,COM_ID, ACC_ID, ACC_ADDR_ID, PERSON, ADD1, ADD2, CITY, STATE_ID,PIN, TEL_NO, FAX_NO, EMAIL_ID, URL) VALUES("


                    strSQLQuery = strSQLQuery & "'" & Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")) & "',"

                    strSQLQuery = strSQLQuery & "'" & IIf(IsDBNull(dsCompany.Tables(0).Rows(j).Item("COM_ID")), "", dsCompany.Tables(0).Rows(j).Item("COM_ID")) & "',"
                    strSQLQuery = strSQLQuery & "'" & strAccID & "',"
                    strSQLQuery = strSQLQuery & "'B',"
                    strSQLQuery = strSQLQuery & IIf(.Item("BPERSON") <> "", "'" & ReplaceQuote(.Item("BPERSON"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("BADD1") <> "", "'" & ReplaceQuote(.Item("BADD1"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("BADD2") <> "", "'" & ReplaceQuote(.Item("BADD2"), False) & "'", "Null") & ","

                    strSQLQuery = strSQLQuery & IIf(.Item("BCITY") <> "", "'" & ReplaceQuote(.Item("BCITY"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("BSTATE_ID") <> "", "'" & ReplaceQuote(.Item("BSTATE_ID"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("BPIN") <> "", "'" & ReplaceQuote(.Item("BPIN"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("BTEL_NO") <> "", "'" & ReplaceQuote(.Item("BTEL_NO"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("BFAX_NO") <> "", "'" & ReplaceQuote(.Item("BFAX_NO"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("BEMAIL") <> "", "'" & ReplaceQuote(.Item("BEMAIL"), False) & "'", "Null") & ","
                    strSQLQuery = strSQLQuery & IIf(.Item("BURL") <> "", "'" & ReplaceQuote(.Item("BURL"), False) & "'", "Null") & ")"

                    With myCMD
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = conn
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With

                End With
                'For setting credit daya & credit limit for SndAccountLimit table 
                With dsTeamDtls.Tables.Item("Team" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID"))
                    For iRow = 0 To .Rows.Count - 1
                        If Not IsDBNull(.Rows(iRow).Item("Lob_Id")) AndAlso .Rows(iRow).Item("Lob_Id") <> "" Then

                            strSQLQuery = "INSERT INTO SndAccountLimit (LOC_ID,COM_ID,ACC_ID, LOB_ID, CUST_TYPE_ID, CUST_CREDIT_LIMIT, CUST_MIN_DESP_LIMIT, CUST_MAX_INV_LIMIT, CUST_CREDIT_DAYS, CUST_MKTH_ANAL_ID, OCTROI,OVERDUE_INTEREST ,CQ_DD ,OP_BAL,OL_BAL,ISACTIVE,TRANSPORTER_ID,BANK_ACC_ID) VALUES("


                            strSQLQuery = strSQLQuery & "'" & Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")) & "',"


                            strSQLQuery = strSQLQuery & "'" & IIf(IsDBNull(dsCompany.Tables(0).Rows(j).Item("COM_ID")), "", dsCompany.Tables(0).Rows(j).Item("COM_ID")) & "',"


                            strSQLQuery = strSQLQuery & "'" & strAccID & "',"

                            strSQLQuery = strSQLQuery & "'" & IIf(IsDBNull(.Rows(iRow).Item("Lob_Id")), "", .Rows(iRow).Item("Lob_Id")) & "',"
                            strSQLQuery = strSQLQuery & "'" & dsLocDtls.Tables("Loc").Rows(iLoc).Item("CUSTTYPE_ID") & "',"
                            strSQLQuery = strSQLQuery & IIf(.Rows(iRow).Item("CUST_CREDIT_LIMIT") > 0, Val(.Rows(iRow).Item("CUST_CREDIT_LIMIT")), 0) & ","

                            strSQLQuery = strSQLQuery & IIf(.Rows(iRow).Item("CUST_MIN_DESP_LIMIT") > 0, Val(.Rows(iRow).Item("CUST_MIN_DESP_LIMIT")), 0) & ","

                            strSQLQuery = strSQLQuery & IIf(.Rows(iRow).Item("CUST_MAX_DESP_LIMIT") > 0, Val(.Rows(iRow).Item("CUST_MAX_DESP_LIMIT")), 0) & ","

                            strSQLQuery = strSQLQuery & IIf(.Rows(iRow).Item("CUST_CREDIT_DAYS") > 0, Val(.Rows(iRow).Item("CUST_CREDIT_DAYS")), 0) & ","
                            strSQLQuery = strSQLQuery & IIf(.Rows(iRow).Item("CUST_MKTH_ANAL_ID") <> "", "'" & .Rows(iRow).Item("CUST_MKTH_ANAL_ID") & "'", "Null") & ",0,0,'" & dsAddress.Tables.Item(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")).Rows(0).Item("payment_mode") & "',"
                            strSQLQuery = strSQLQuery & "0,"
                            strSQLQuery = strSQLQuery & "0,"
                            strSQLQuery = strSQLQuery & "'" & .Rows(iRow).Item("ACTIVE") & "',"
                            strSQLQuery = strSQLQuery & IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("TRANSPORTER_ID") <> "", "'" & Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("TRANSPORTER_ID")) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("BANK_ACC_ID") <> "NULL", "'" & Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("BANK_ACC_ID")) & "'", "Null") & ")"

                            With myCMD
                                .CommandType = CommandType.Text
                                .CommandText = strSQLQuery
                                .Connection = conn
                                .Transaction = sqltrans
                                .ExecuteNonQuery()
                            End With

                        End If
                    Next
                End With
            Next

        Catch ex As Exception
            strMsg = "ERROR : " & ex.Message
            sqltrans.Rollback()
            MyException = ex
        End Try
        mydataset = Nothing
        dsCompany = Nothing
        myDataAdapter = Nothing


        If Not (MyException Is Nothing) Then Throw New System.ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        MyException = Nothing
        Return strMsg

    End Function
End Class
