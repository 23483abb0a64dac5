Imports System.Data.SqlClient
Partial Public Class dsCustomer

#Region "Insert Customer"
    ''' <summary>
    ''' Purpose: To save customer details in db and then send to other locations via store procedures
    ''' Date  : 28/04/2006 
    ''' </summary>
    ''' <param name="dsLocDtls">Customer Details Dataset typed </param>
    ''' <param name="dsTeamDtls">Customer LOB details</param>
    ''' <param name="dsAddress">Customer Billing & Delivery address Details</param>
    ''' <param name="strSystemIP"></param>
    ''' <returns>String(mesage delivered successfully or error)</returns>
    ''' <remarks></remarks>
    Public Function InsertData(ByVal dsLocDtls As DataSet, ByVal dsTeamDtls As DataSet, ByVal dsAddress As DataSet, ByVal strSystemIP As String) As String

        Dim objException As Exception = Nothing
        Dim cnAdmin As SqlConnection
        Dim sqlTrans As SqlTransaction
        Dim strErrMsg As String
        Dim i As Integer, j As Integer, k As Integer
        Dim objDataSet As DataSet
        Dim strDtMsg As String
        Dim strCusAccId, strSndAccId, strBillTo, strLocationID As String
        Dim dtStartDate As Date
        Dim dbAccess As New DataBaseAccessSystem
        Dim gStrMainAccountID As String
        Dim dsmisc As dsMiscelleanous
        cnAdmin = dbAccess.dbConnection
        dsmisc = New dsMiscelleanous
        objDataSet = New DataSet()
        Dim sqlCmd As New SqlCommand()
        Dim sqlDataApt As New SqlDataAdapter()
        Try
            sqlTrans = cnAdmin.BeginTransaction
            'Fill Audit Log Table
            Dim dr As DataRow = dsLocDtls.Tables("Loc").Rows(0)
            dtStartDate = dr("LOGIN_DATE")
            dsmisc.UpdateAuditLog(dr("LOGINLOC_ID"), dr("USER_ID"), dtStartDate, "FrmCustomerMaster", "ADD", strSystemIP, sqlTrans, cnAdmin)
            dr = Nothing
            sqlCmd.CommandText = "Select newid()"
            sqlCmd.Connection = cnAdmin
            sqlCmd.Transaction = sqlTrans
            strCusAccId = sqlCmd.ExecuteScalar.ToString


            ' Inserting Into FACHARTOFACCOUNTS table

            strDtMsg = "INSERT INTO FACHARTOFACCOUNTS (AccountID,AccountCode,AccountName,ParentCode,"
            strDtMsg = strDtMsg & " Level,Type,SubType,AccountType,isCtrlAccount,isSystem) VALUES( "
            strDtMsg = strDtMsg & "'" & strCusAccId & "',"
            strDtMsg = strDtMsg & "@AccCode,"
            strDtMsg = strDtMsg & "@AccName,"
            strDtMsg = strDtMsg & " NULL,NULL,'C',NULL,'CUST','0','0')"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strDtMsg
                .Connection = cnAdmin
                .Transaction = sqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@AccCode", dsLocDtls.Tables("Loc").Rows(0).Item("ACC_CODE"))
                .Parameters.AddWithValue("@AccName", dsLocDtls.Tables("Loc").Rows(0).Item("ACC_NAME"))
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

            For i = 0 To dsLocDtls.Tables("Loc").Rows.Count - 1
                mGenerateID(strSndAccId, "ACC_ID", "SndAccounts", "E" & Left(Trim(dsLocDtls.Tables("Loc").Rows(i).Item("ACC_NAME")), 1), 10, 0, _
                                     cnAdmin, sqlTrans)
                'Fetching Billing To option
                With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")).rows(0)
                    If .item("BBILL_TO") = "Y" Then
                        strBillTo = "B"
                    ElseIf .item("DBILL_TO") = "Y" Then
                        strBillTo = "D"
                    End If
                End With

                If objDataSet.Tables.Contains("Company") Then
                    objDataSet.Tables.Remove("Company")
                End If
                strDtMsg = "select COM_ID from SndHoLocation where loc_id = @LocId "
                With sqlCmd
                    .CommandType = CommandType.Text
                    .CommandText = strDtMsg
                    .Connection = cnAdmin
                    .Transaction = sqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocId", Trim(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")))
                End With
                sqlDataApt.SelectCommand = sqlCmd
                sqlDataApt.Fill(objDataSet, "Company")
                sqlCmd.Parameters.Clear()
                'Fetching Main Account ID from ComParameter Table
                sqlCmd.CommandText = "SELECT ParamValue FROM comParameter WHERE ParamName='gStrMainAccountID'"
                gStrMainAccountID = sqlCmd.ExecuteScalar.ToString

                sqlCmd.CommandText = "SELECT LocationID  FROM comLocMstr WHERE SND_LOC_ID=@LocId"
                sqlCmd.Parameters.AddWithValue("@LocId", dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID"))
                strLocationID = sqlCmd.ExecuteScalar.ToString
                sqlCmd.Parameters.Clear()

                With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")).rows(0)
                    'Insert into ComCustomerMstr
                    If i = 0 Then
                        strDtMsg = "INSERT INTO COMCUSTOMERMSTR "
                        strDtMsg = strDtMsg & " (CustomerID,CustomerCode,CustomerName,CustomerShortName,Address1,Address2,Address3,City,State,Country,Phone,Fax, "
                        strDtMsg = strDtMsg & " Email,Approved,LocImp,CustomerType,AccountCode,PIN,LST,CST,DLNO1,DLNO2,DLNO3,PANo,CentralExNo,CEDiv,Range,AccountID,IEC_NO,HS_NO,AD_CODE,TAN_NO,TIN_NO"
                        strDtMsg = strDtMsg & " ) VALUES( "
                        strDtMsg = strDtMsg & " '" & strCusAccId & "','" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(i).Item("ACC_CODE"), False) & "',"
                        strDtMsg = strDtMsg & " '" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(i).Item("ACC_NAME"), False) & "',"
                        strDtMsg = strDtMsg & " '" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(i).Item("ACC_CODE"), False) & "',"
                        strDtMsg = strDtMsg & IIf(.item("BADD1") <> "", "'" & ReplaceQuote(.item("BADD1"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BADD2") <> "", "'" & ReplaceQuote(.item("BADD2"), False) & "'", "Null") & ",'-',"
                        strDtMsg = strDtMsg & IIf(.item("BCITY") <> "", "'" & ReplaceQuote(.item("BCITY"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BSTATE_ID") <> "", "'" & ReplaceQuote(.item("BSTATE_ID"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BCOUNTRY_ID") <> "", "'" & ReplaceQuote(.item("BCOUNTRY_ID"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BTEL_NO") <> "", "'" & ReplaceQuote(.item("BTEL_NO"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BFAX_NO") <> "", "'" & ReplaceQuote(.item("BFAX_NO"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BEMAIL") <> "", "'" & ReplaceQuote(.item("BEMAIL"), False) & "'", "Null") & ",'-','-','-','-',"
                        strDtMsg = strDtMsg & IIf(.item("BPIN") <> "", "'" & ReplaceQuote(.item("BPIN"), False) & "'", "Null") & ","

                        strDtMsg = strDtMsg & IIf(.item("LST") <> "", "'" & .item("LST") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("CST") <> "", "'" & .item("CST") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DLN") <> "", "'" & .item("DLN") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("DLN1") <> "", "'" & .ITEM("DLN1") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("DLN2") <> "", "'" & .ITEM("DLN2") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("PAN_NO") <> "", "'" & .ITEM("PAN_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("CE_NO") <> "", "'" & .ITEM("CE_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("CE_DIVISION") <> "", "'" & .ITEM("CE_DIVISION") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("RANGE") <> "", "'" & .ITEM("RANGE") & "'", "Null") & ",'" & gStrMainAccountID & "',"
                        strDtMsg = strDtMsg & IIf(.item("IEC_NO") <> "", "'" & .item("IEC_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("HS_NO") <> "", "'" & .item("HS_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("AD_CODE") <> "", "'" & .item("AD_CODE") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("TAN_NO") <> "", "'" & .item("TAN_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("TIN_NO") <> "", "'" & .item("TIN_NO") & "'", "Null") & ""
                        strDtMsg = strDtMsg & ")"
                        With sqlCmd
                            .CommandType = CommandType.Text
                            .CommandText = strDtMsg
                            .Connection = cnAdmin
                            .Transaction = sqlTrans
                            .ExecuteNonQuery()
                        End With
                    End If



                    strDtMsg = "INSERT INTO ComCustomerloc (CustomerID,LocationID,SND_ACC_ID,"
                    strDtMsg = strDtMsg & "Address1,Address2,Address3,City,State,Country,Phone,Fax,Email,PIN,LST,CST,DLNO1,DLNO2,DLNO3,PANo,CentralExNo,CEDiv,Range) VALUES( "
                    strDtMsg = strDtMsg & "'" & strCusAccId & "',"
                    strDtMsg = strDtMsg & "'" & strLocationID & "',"
                    strDtMsg = strDtMsg & "'" & strSndAccId & "',"
                    strDtMsg = strDtMsg & IIf(.item("BADD1") <> "", "'" & ReplaceQuote(.item("BADD1"), False) & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("BADD2") <> "", "'" & ReplaceQuote(.item("BADD2"), False) & "'", "Null") & ",'-',"
                    strDtMsg = strDtMsg & IIf(.item("BCITY") <> "", "'" & ReplaceQuote(.item("BCITY"), False) & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("BSTATE_ID") <> "", "'" & ReplaceQuote(.item("BSTATE_ID"), False) & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("BCOUNTRY_ID") <> "", "'" & ReplaceQuote(.item("BCOUNTRY_ID"), False) & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("BTEL_NO") <> "", "'" & ReplaceQuote(.item("BTEL_NO"), False) & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("BFAX_NO") <> "", "'" & ReplaceQuote(.item("BFAX_NO"), False) & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("BEMAIL") <> "", "'" & ReplaceQuote(.item("BEMAIL"), False) & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("BPIN") <> "", "'" & ReplaceQuote(.item("BPIN"), False) & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("LST") <> "", "'" & .item("LST") & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("CST") <> "", "'" & .item("CST") & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.item("DLN") <> "", "'" & .item("DLN") & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.ITEM("DLN1") <> "", "'" & .ITEM("DLN1") & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.ITEM("DLN2") <> "", "'" & .ITEM("DLN2") & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.ITEM("PAN_NO") <> "", "'" & .ITEM("PAN_NO") & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.ITEM("CE_NO") <> "", "'" & .ITEM("CE_NO") & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.ITEM("CE_DIVISION") <> "", "'" & .ITEM("CE_DIVISION") & "'", "Null") & ","
                    strDtMsg = strDtMsg & IIf(.ITEM("RANGE") <> "", "'" & .ITEM("RANGE") & "'", "Null") & ""
                    strDtMsg = strDtMsg & ")"

                    With sqlCmd
                        .CommandType = CommandType.Text
                        .CommandText = strDtMsg
                        .Connection = cnAdmin
                        .Transaction = sqlTrans
                        .ExecuteNonQuery()
                    End With
                End With


                For j = 0 To objDataSet.Tables(0).Rows.Count - 1
                    With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")).rows(0)
                        'Inserting into SndAccounts
                        strDtMsg = Space(5)
                        strDtMsg = ""

                        strDtMsg = "INSERT INTO SndAccounts (LOC_ID,COM_ID,ACC_ID, ACC_CODE, ACC_NAME, ACC_TYPE,START_DATE, OP_BAL,OL_BAL, ACC_ADDR_ID, LST, CST, DLN, TAX_BASE, PAN_NO, CE_NO, CE_DIVISION, RANGE,CHEQUE_DEPOSIT_PERIOD,LEDGER_POSTING_PERIOD,DLN1,LST_VALID_UPTO,CST_VALID_UPTO,DLN_VALID_UPTO,DLN1_VALID_UPTO,DLN2_VALID_UPTO,DLN2,ISCREDIT,CASH_DISC,TRADE_DISC,ISTAX_DISC,SP_DISC,CUST_SUB_TYPE,IEC_NO,HS_NO,AD_CODE,TAN_NO,TIN_NO) VALUES("
                        strDtMsg = strDtMsg & "'" & Trim(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")) & "',"
                        strDtMsg = strDtMsg & "'" & objDataSet.Tables(0).Rows(j).Item("COM_ID") & "',"
                        strDtMsg = strDtMsg & "'" & strSndAccId & "',"
                        strDtMsg = strDtMsg & "'" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(i).Item("ACC_CODE"), False) & "',"
                        strDtMsg = strDtMsg & "'" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(i).Item("ACC_NAME"), False) & "',"
                        strDtMsg = strDtMsg & "'D'," & DateInDBFormat(dtStartDate, True) & ","
                        strDtMsg = strDtMsg & "0,"
                        strDtMsg = strDtMsg & "0,"
                        strDtMsg = strDtMsg & "'" & strBillTo & "',"
                        strDtMsg = strDtMsg & IIf(.item("LST") <> "", "'" & .item("LST") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("CST") <> "", "'" & .item("CST") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DLN") <> "", "'" & .item("DLN") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(dsLocDtls.Tables("Loc").Rows(i).Item("TAX_BASE") <> "", "'" & dsLocDtls.Tables("Loc").Rows(i).Item("TAX_BASE") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("PAN_NO") <> "", "'" & .ITEM("PAN_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("CE_NO") <> "", "'" & .ITEM("CE_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("CE_DIVISION") <> "", "'" & .ITEM("CE_DIVISION") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("RANGE") <> "", "'" & .ITEM("RANGE") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(dsLocDtls.Tables("Loc").Rows(i).Item("DEP_PERIOD") <> "", "'" & dsLocDtls.Tables("Loc").Rows(i).Item("DEP_PERIOD") & "'", 0) & ","
                        strDtMsg = strDtMsg & IIf(dsLocDtls.Tables("Loc").Rows(i).Item("CLR_PERIOD") <> "", "'" & dsLocDtls.Tables("Loc").Rows(i).Item("CLR_PERIOD") & "'", 0) & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("DLN1") <> "", "'" & .ITEM("DLN1") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("LST_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.ITEM("LST_VALID")) & "", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("CST_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.ITEM("CST_VALID")) & "", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("DLN_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.ITEM("DLN_VALID")) & "", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("DLN1_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.ITEM("DLN1_VALID")) & "", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("DLN2_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.ITEM("DLN2_VALID")) & "", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.ITEM("DLN2") <> "", "'" & .ITEM("DLN2") & "'", "Null") & ",0, "
                        strDtMsg = strDtMsg & "'" & dsLocDtls.Tables("Loc").Rows(i).Item("CASH_DISC") & "',"
                        strDtMsg = strDtMsg & "'" & dsLocDtls.Tables("Loc").Rows(i).Item("TRADE_DISC") & "',"
                        strDtMsg = strDtMsg & "'" & dsLocDtls.Tables("Loc").Rows(i).Item("TAX_DISC") & "',"
                        strDtMsg = strDtMsg & "'" & dsLocDtls.Tables("Loc").Rows(i).Item("SP_DISC") & "',"
                        If dsLocDtls.Tables("Loc").Rows(i).Item("CUST_SUBTYPE_ID") = "" Then
                            strDtMsg = strDtMsg & " NULL,"
                        Else
                            strDtMsg = strDtMsg & "'" & dsLocDtls.Tables("Loc").Rows(i).Item("CUST_SUBTYPE_ID") & "',"
                        End If


                        strDtMsg = strDtMsg & IIf(.item("IEC_NO") <> "", "'" & .item("IEC_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("HS_NO") <> "", "'" & .item("HS_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("AD_CODE") <> "", "'" & .item("AD_CODE") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("TAN_NO") <> "", "'" & .item("TAN_NO") & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("TIN_NO") <> "", "'" & .item("TIN_NO") & "'", "Null") & ""


                        strDtMsg = strDtMsg & ")"

                        With sqlCmd
                            .CommandType = CommandType.Text
                            .CommandText = strDtMsg
                            .Connection = cnAdmin
                            .Transaction = sqlTrans
                            .ExecuteNonQuery()
                        End With


                        'To update 4 types of addresses of customer ie. Billing address, delivery address, choosen one & both bill_to promit note
                        ' VALUES  B / D              B             D             N            NO ONE ---------
                        ' ACTION  enable B/D.D       no change    disable B/D    enable B/D   no change
                        ' TABLE   INSERT No Change    No Change   delete option  Insert both  no change
                        ' INTO SNd ACCOUNTS ADDRESS !    !            !             !                !

                        If .item("DBILL_TO") = "Y" = True Then
                            strBillTo = "D"
                        End If


                        'Updating DELIVERY Address
                        strDtMsg = Space(5)
                        strDtMsg = "INSERT INTO SndAccountsAddress (LOC_ID,COM_ID, ACC_ID, ACC_ADDR_ID, PERSON, ADD1, ADD2, CITY, STATE_ID,COUNTRY_ID,PIN, TEL_NO, FAX_NO, EMAIL_ID, URL) VALUES("
                        strDtMsg = strDtMsg & "'" & Trim(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")) & "',"
                        strDtMsg = strDtMsg & "'" & IIf(IsDBNull(objDataSet.Tables(0).Rows(j).Item("COM_ID")), "", objDataSet.Tables(0).Rows(j).Item("COM_ID")) & "',"
                        strDtMsg = strDtMsg & "'" & strSndAccId & "',"
                        strDtMsg = strDtMsg & "'D',"
                        strDtMsg = strDtMsg & IIf(.item("DPERSON") <> "", "'" & ReplaceQuote(.item("DPERSON"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DADD1") <> "", "'" & ReplaceQuote(.item("DADD1"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DADD2") <> "", "'" & ReplaceQuote(.item("DADD2"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DCITY") <> "", "'" & ReplaceQuote(.item("DCITY"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DSTATE_ID") <> "", "'" & ReplaceQuote(.item("DSTATE_ID"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DCOUNTRY_ID") <> "", "'" & ReplaceQuote(.item("DCOUNTRY_ID"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DPIN") <> "", "'" & ReplaceQuote(.item("DPIN"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DTEL_NO") <> "", "'" & ReplaceQuote(.item("DTEL_NO"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DFAX_NO") <> "", "'" & ReplaceQuote(.item("DFAX_NO"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DEMAIL") <> "", "'" & ReplaceQuote(.item("DEMAIL"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("DURL") <> "", "'" & ReplaceQuote(.item("DURL"), False) & "'", "Null") & ")"
                        With sqlCmd
                            .CommandType = CommandType.Text
                            .CommandText = strDtMsg
                            .Connection = cnAdmin
                            .Transaction = sqlTrans
                            .ExecuteNonQuery()
                        End With
                        'Updating Billing Address
                        If .ITEM("BBILL_TO") = "N" And .item("DBILL_TO") = "N" Then
                            .ITEM("BBILL_TO") = "Y"
                        End If
                        If .ITEM("BBILL_TO") = "N" Then
                            strBillTo = "B"
                        End If
                        'Updating item billing address


                        strDtMsg = Space(5)
                        strDtMsg = "INSERT INTO SndAccountsAddress (LOC_ID,COM_ID, ACC_ID, ACC_ADDR_ID, PERSON, ADD1, ADD2, CITY, STATE_ID,COUNTRY_ID,PIN, TEL_NO, FAX_NO, EMAIL_ID, URL) VALUES("
                        strDtMsg = strDtMsg & "'" & Trim(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")) & "',"
                        strDtMsg = strDtMsg & "'" & IIf(IsDBNull(objDataSet.Tables(0).Rows(j).Item("COM_ID")), "", objDataSet.Tables(0).Rows(j).Item("COM_ID")) & "',"
                        strDtMsg = strDtMsg & "'" & strSndAccId & "',"
                        strDtMsg = strDtMsg & "'B',"
                        strDtMsg = strDtMsg & IIf(.item("BPERSON") <> "", "'" & ReplaceQuote(.item("BPERSON"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BADD1") <> "", "'" & ReplaceQuote(.item("BADD1"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BADD2") <> "", "'" & ReplaceQuote(.item("BADD2"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BCITY") <> "", "'" & ReplaceQuote(.item("BCITY"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BSTATE_ID") <> "", "'" & ReplaceQuote(.item("BSTATE_ID"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BCOUNTRY_ID") <> "", "'" & ReplaceQuote(.item("BCOUNTRY_ID"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BPIN") <> "", "'" & ReplaceQuote(.item("BPIN"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BTEL_NO") <> "", "'" & ReplaceQuote(.item("BTEL_NO"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BFAX_NO") <> "", "'" & ReplaceQuote(.item("BFAX_NO"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BEMAIL") <> "", "'" & ReplaceQuote(.item("BEMAIL"), False) & "'", "Null") & ","
                        strDtMsg = strDtMsg & IIf(.item("BURL") <> "", "'" & ReplaceQuote(.item("BURL"), False) & "'", "Null") & ")"

                        With sqlCmd
                            .CommandType = CommandType.Text
                            .CommandText = strDtMsg
                            .Connection = cnAdmin
                            .Transaction = sqlTrans
                            .ExecuteNonQuery()
                        End With
                    End With

                    'Entering limits for customer
                    With dsTeamDtls.Tables("Team" & dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID"))
                        For k = 0 To .rows.count - 1
                            If Not IsDBNull(.Rows(k).Item("Lob_Id")) AndAlso .Rows(k).Item("Lob_Id") <> "" Then
                                strDtMsg = "INSERT INTO SndAccountLimit (LOC_ID,COM_ID,ACC_ID, LOB_ID, CUST_TYPE_ID, CUST_CREDIT_LIMIT, CUST_MIN_DESP_LIMIT, CUST_MAX_INV_LIMIT, CUST_CREDIT_DAYS, CUST_MKTH_ANAL_ID, OCTROI,OVERDUE_INTEREST ,CQ_DD ,OP_BAL,OL_BAL,ISACTIVE,TRANSPORTER_ID,BANK_ACC_ID) VALUES("
                                strDtMsg = strDtMsg & "'" & Trim(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")) & "',"
                                strDtMsg = strDtMsg & "'" & IIf(IsDBNull(objDataSet.Tables(0).Rows(j).Item("COM_ID")), "", objDataSet.Tables(0).Rows(j).Item("COM_ID")) & "',"
                                strDtMsg = strDtMsg & "'" & strSndAccId & "',"
                                strDtMsg = strDtMsg & "'" & IIf(IsDBNull(.Rows(k).Item("Lob_Id")), "", .Rows(k).Item("Lob_Id")) & "',"
                                strDtMsg = strDtMsg & "'" & dsLocDtls.Tables("Loc").Rows(i).Item("CUSTTYPE_ID") & "',"
                                strDtMsg = strDtMsg & IIf(.rows(k).ITEM("CUST_CREDIT_LIMIT") > 0, Val(.rows(k).ITEM("CUST_CREDIT_LIMIT")), 0) & ","
                                strDtMsg = strDtMsg & IIf(.rows(k).ITEM("CUST_MIN_DESP_LIMIT") > 0, Val(.rows(k).ITEM("CUST_MIN_DESP_LIMIT")), 0) & ","
                                strDtMsg = strDtMsg & IIf(.rows(k).ITEM("CUST_MAX_DESP_LIMIT") > 0, Val(.rows(k).ITEM("CUST_MAX_DESP_LIMIT")), 0) & ","
                                strDtMsg = strDtMsg & IIf(.rows(k).ITEM("CUST_CREDIT_DAYS") > 0, Val(.rows(k).ITEM("CUST_CREDIT_DAYS")), 0) & ","
                                strDtMsg = strDtMsg & IIf(.rows(k).ITEM("CUST_MKTH_ANAL_ID") <> "", "'" & .rows(k).ITEM("CUST_MKTH_ANAL_ID") & "'", "Null") & ",0,0,'"
                                strDtMsg = strDtMsg & dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")).rows(0).ITEM("payment_mode") & "',"
                                strDtMsg = strDtMsg & "0,"
                                strDtMsg = strDtMsg & "0,"
                                strDtMsg = strDtMsg & "'" & .rows(k).ITEM("ACTIVE") & "',"
                                strDtMsg = strDtMsg & IIf(dsLocDtls.Tables("Loc").Rows(i).Item("TRANSPORTER_ID") <> "", "'" & Trim(dsLocDtls.Tables("Loc").Rows(i).Item("TRANSPORTER_ID")) & "'", "Null") & ","
                                strDtMsg = strDtMsg & IIf(dsLocDtls.Tables("Loc").Rows(i).Item("BANK_ACC_ID") <> "NULL", "'" & Trim(dsLocDtls.Tables("Loc").Rows(i).Item("BANK_ACC_ID")) & "'", "Null") & ")"

                                With sqlCmd
                                    .CommandType = CommandType.Text
                                    .CommandText = strDtMsg
                                    .Connection = cnAdmin
                                    .Transaction = sqlTrans
                                    .ExecuteNonQuery()
                                End With
                            End If

                        Next
                    End With
                Next

            Next
            sqlTrans.Commit()

            strErrMsg = "Customer Code " & strSndAccId & " Saved."


        Catch ex As Exception
            strErrMsg = "ERROR : " & ex.Message
            If Not sqlTrans Is Nothing Then
                sqlTrans.Rollback()
            End If
            objException = ex
        Finally
            If cnAdmin.State = ConnectionState.Open Then
                cnAdmin.Close()
            End If
        End Try

        cnAdmin = Nothing
        dbAccess = Nothing
        sqlTrans = Nothing
        dsmisc = Nothing
        objDataSet = Nothing
        sqlCmd = Nothing
        sqlDataApt = Nothing

        If Not (objException Is Nothing) Then
            Throw (New System.ApplicationException(objException.Message & vbNewLine & TypeName(Me) & ":" & objException.TargetSite.Name))
        End If

        objException = Nothing
        Return strErrMsg
    End Function
#End Region

End Class
