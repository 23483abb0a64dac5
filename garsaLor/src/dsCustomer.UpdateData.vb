Partial Public Class dsCustomer


#Region "SP UPDATE DATA FROM WEB TO STANDARD"

    Public Function UpdateData(ByVal dsLocDtls As System.Data.DataSet, ByVal dsTeamDtls As System.Data.DataSet, ByVal dsAddress As System.Data.DataSet, ByVal strCustomerID As String, ByVal strSystemIP As String) As String
        Dim intLoc As Integer
        Dim strMsg, strSQLQuery, strLocId, strBADDRID, strAdd, strCustomerCode As String
        Dim com As SqlClient.SqlCommand
        Dim ds As DataSet
        Dim drLoc As DataRow
        Dim sdad As SqlClient.SqlDataAdapter
        Dim dba As New DataBaseAccessSystem
        Dim cnSND As SqlClient.SqlConnection = dba.dbConnection
        Dim objException As Exception = Nothing
        Dim dt As SqlClient.SqlTransaction
        Dim dsMC As dsMiscelleanous
        Dim Lob As Integer
        dsMC = New dsMiscelleanous
        ds = New DataSet
        com = New SqlClient.SqlCommand
        sdad = New SqlClient.SqlDataAdapter
        Try
            dt = cnSND.BeginTransaction
            '05/01/2013
            drLoc = dsLocDtls.Tables("Loc").Rows(0)
            dsMC.UpdateAuditLog(drLoc.Item("LOGINLOC_ID"), drLoc.Item("USER_ID"), CDate(drLoc.Item("LOGIN_DATE")), "FrmCustomerMaster", "EDIT", strSystemIP, dt, cnSND)
            drLoc = Nothing
            '05/01/2013
            For intLoc = 0 To dsLocDtls.Tables("Loc").Rows.Count - 1
                With com
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Connection = cnSND
                    .Transaction = dt

                End With
                'Check the Location Exist in Database
                com.CommandText = "SELECT LocationID " & _
                " FROM comLocMstr" & _
                " WHERE " & _
                " SND_LOC_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID") & "'"
                strLocId = com.ExecuteScalar.ToString
                'Check Customer is extist on in Databasse for location
                Dim dsCustExist As New DataSet
                strSQLQuery = "Select * from comcustomerloc where "
                strSQLQuery = strSQLQuery & " CustomerID='" & strCustomerID & "' and LocationId='" & strLocId & "'"
                With com
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Connection = cnSND
                    .Transaction = dt
                End With
                sdad.SelectCommand = com
                sdad.Fill(dsCustExist, "Cust")
                If dsCustExist.Tables("Cust").Rows.Count = 0 Then
                    InsertExistingCustData(strCustomerID, intLoc, dsLocDtls, dsTeamDtls, dsAddress, strSystemIP, dt, cnSND)
                    dsCustExist.Tables.Remove("Cust")
                Else
                    If Not dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) Is Nothing Then
                        If dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0).item("BBILL_TO") = "Y" Then
                            strBADDRID = "B"
                        ElseIf dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0).item("DBILL_TO") = "Y" Then
                            strBADDRID = "D"
                        End If
                    End If
                    If ds.Tables.Contains("Company") = True Then
                        ds.Tables.Remove("Company")
                    End If
                    strSQLQuery = "select COM_ID from SndHoLocation where loc_id ='" & Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) & "' "

                    With com
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = cnSND
                        .Transaction = dt

                    End With
                    sdad.SelectCommand = com
                    sdad.Fill(ds, "Company")


                    strSQLQuery = "UPDATE COMCUSTOMERMSTR "
                    strSQLQuery = strSQLQuery & " set CustomerCode='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"), False) & "',"
                    strSQLQuery = strSQLQuery & " CustomerName='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_NAME"), False) & "', "
                    strSQLQuery = strSQLQuery & " CustomerShortName='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"), False) & "'"
                    strSQLQuery = strSQLQuery & " where customerID='" & strCustomerID & "'"
                    With com
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = cnSND
                        .Transaction = dt

                    End With
                    com.ExecuteNonQuery()

                    '04/02/2013
                    If Not dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) Is Nothing Then
                        With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0)

                            strSQLQuery = "UPDATE COMCUSTOMERMSTR "
                            strSQLQuery = strSQLQuery & " set CustomerCode='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"), False) & "',"
                            strSQLQuery = strSQLQuery & " CustomerName='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_NAME"), False) & "', "
                            strSQLQuery = strSQLQuery & " CustomerShortName='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"), False) & "', "
                            strSQLQuery = strSQLQuery & " Address1=" & IIf(.Item("BADD1") <> "", "'" & ReplaceQuote(.Item("BADD1"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Address2=" & IIf(.Item("BADD2") <> "", "'" & ReplaceQuote(.Item("BADD2"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " City=" & IIf(.Item("BCITY") <> "", "'" & ReplaceQuote(.Item("BCITY"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " State=" & IIf(.Item("BSTATE_ID") <> "", "'" & ReplaceQuote(.Item("BSTATE_ID"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Country=" & IIf(.Item("BCOUNTRY_ID") <> "", "'" & ReplaceQuote(.Item("BCOUNTRY_ID"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Phone=" & IIf(.Item("BTEL_NO") <> "", "'" & ReplaceQuote(.Item("BTEL_NO"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Fax=" & IIf(.Item("BFAX_NO") <> "", "'" & ReplaceQuote(.Item("BFAX_NO"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Email=" & IIf(.Item("BEMAIL") <> "", "'" & ReplaceQuote(.Item("BEMAIL"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " PIN=" & IIf(.Item("BPIN") <> "", "'" & ReplaceQuote(.Item("BPIN"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " LST=" & IIf(.Item("LST") <> "", "'" & .Item("LST") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " CST=" & IIf(.Item("CST") <> "", "'" & .Item("CST") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " DLNO1=" & IIf(.Item("DLN") <> "", "'" & .Item("DLN") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " DLNO2=" & IIf(.Item("DLN1") <> "", "'" & .Item("DLN1") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " DLNO3=" & IIf(.Item("DLN2") <> "", "'" & .Item("DLN2") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " PANo=" & IIf(.Item("PAN_NO") <> "", "'" & .Item("PAN_NO") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " CentralExNo=" & IIf(.Item("CE_NO") <> "", "'" & .Item("CE_NO") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " CEDiv=" & IIf(.Item("CE_DIVISION") <> "", "'" & .Item("CE_DIVISION") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Range= " & IIf(.Item("RANGE") <> "", "'" & .Item("RANGE") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " IEC_NO= " & IIf(.Item("IEC_NO") <> "", "'" & .Item("IEC_NO") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " HS_NO= " & IIf(.Item("HS_NO") <> "", "'" & .Item("HS_NO") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " AD_CODE= " & IIf(.Item("AD_CODE") <> "", "'" & .Item("AD_CODE") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " TAN_NO= " & IIf(.Item("TAN_NO") <> "", "'" & .Item("TAN_NO") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " TIN_NO= " & IIf(.Item("TIN_NO") <> "", "'" & .Item("TIN_NO") & "'", "Null") & ""

                            strSQLQuery = strSQLQuery & " where customerID='" & strCustomerID & "'"
                            With com
                                .CommandType = CommandType.Text
                                .CommandText = strSQLQuery
                                .Connection = cnSND
                                .Transaction = dt
                            End With
                            com.ExecuteNonQuery()


                            strSQLQuery = "UPDATE comcustomerloc SET "
                            strSQLQuery = strSQLQuery & " Address1=" & IIf(.Item("BADD1") <> "", "'" & ReplaceQuote(.Item("BADD1"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Address2=" & IIf(.Item("BADD2") <> "", "'" & ReplaceQuote(.Item("BADD2"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " City=" & IIf(.Item("BCITY") <> "", "'" & ReplaceQuote(.Item("BCITY"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " State=" & IIf(.Item("BSTATE_ID") <> "", "'" & ReplaceQuote(.Item("BSTATE_ID"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Country=" & IIf(.Item("BCOUNTRY_ID") <> "", "'" & ReplaceQuote(.Item("BCOUNTRY_ID"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Phone=" & IIf(.Item("BTEL_NO") <> "", "'" & ReplaceQuote(.Item("BTEL_NO"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Fax=" & IIf(.Item("BFAX_NO") <> "", "'" & ReplaceQuote(.Item("BFAX_NO"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Email=" & IIf(.Item("BEMAIL") <> "", "'" & ReplaceQuote(.Item("BEMAIL"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " PIN=" & IIf(.Item("BPIN") <> "", "'" & ReplaceQuote(.Item("BPIN"), False) & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " LST=" & IIf(.Item("LST") <> "", "'" & .Item("LST") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " CST=" & IIf(.Item("CST") <> "", "'" & .Item("CST") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " DLNO1=" & IIf(.Item("DLN") <> "", "'" & .Item("DLN") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " DLNO2=" & IIf(.Item("DLN1") <> "", "'" & .Item("DLN1") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " DLNO3=" & IIf(.Item("DLN2") <> "", "'" & .Item("DLN2") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " PANo=" & IIf(.Item("PAN_NO") <> "", "'" & .Item("PAN_NO") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " CentralExNo=" & IIf(.Item("CE_NO") <> "", "'" & .Item("CE_NO") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " CEDiv=" & IIf(.Item("CE_DIVISION") <> "", "'" & .Item("CE_DIVISION") & "'", "Null") & ","
                            strSQLQuery = strSQLQuery & " Range= " & IIf(.Item("RANGE") <> "", "'" & .Item("RANGE") & "'", "Null") & ""
                            strSQLQuery = strSQLQuery & " where customerID='" & strCustomerID & "' and LocationID='" & strLocId & "'"
                            With com
                                .CommandType = CommandType.Text
                                .CommandText = strSQLQuery
                                .Connection = cnSND
                                .Transaction = dt
                            End With
                            com.ExecuteNonQuery()
                        End With
                    End If


                    For intS As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        strAdd = Space(5)
                        strAdd = ""
                        strAdd = "UPDATE SndAccounts SET "
                        strAdd = strAdd & " ACC_CODE='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"), False) & "', "
                        strAdd = strAdd & " ACC_NAME='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_NAME"), False) & "', "
                        strAdd = strAdd & " ACC_ADDR_ID='" & strBADDRID & "',"

                        strAdd = strAdd & " CASH_DISC='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("CASH_DISC") & "',"
                        strAdd = strAdd & " TRADE_DISC='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("TRADE_DISC") & "',"
                        strAdd = strAdd & " ISTAX_DISC='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("TAX_DISC") & "',"
                        strAdd = strAdd & " SP_DISC='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("SP_DISC") & "',"
                        strAdd = strAdd & " CHEQUE_DEPOSIT_PERIOD=" & IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("DEP_PERIOD") <> "", "'" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("DEP_PERIOD") & "'", 0) & ","
                        strAdd = strAdd & " LEDGER_POSTING_PERIOD= " & IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("CLR_PERIOD") <> "", "'" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("CLR_PERIOD") & "'", 0) & ","
                        strAdd = strAdd & " CUST_SUB_TYPE= " & IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUST_SUBTYPE_ID") <> "", "'" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUST_SUBTYPE_ID") & "'", "Null") & ""
                        strAdd = strAdd & " where  ACC_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID") & "' and  LOC_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID") & "'"
                        strAdd = strAdd & " AND COM_ID='" & ds.Tables(0).Rows(intS).Item("COM_ID") & "'"

                        With com
                            .CommandType = CommandType.Text
                            .CommandText = strAdd
                            .Connection = cnSND
                            .Transaction = dt

                        End With
                        com.ExecuteNonQuery()

                        If Not dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) Is Nothing Then
                            With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0)
                                strAdd = Space(5)
                                strAdd = ""
                                strAdd = "UPDATE SndAccounts SET"
                                strAdd = strAdd & " ACC_CODE='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"), False) & "', "
                                strAdd = strAdd & " ACC_NAME='" & ReplaceQuote(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_NAME"), False) & "', "
                                '17/02/2012
                                strAdd = strAdd & " ACC_ADDR_ID='" & strBADDRID & "',"
                                '17/02/2012
                                strAdd = strAdd & " LST =" & IIf(.Item("LST") <> "", "'" & .Item("LST") & "'", "Null") & ","
                                strAdd = strAdd & " CST = " & IIf(.Item("CST") <> "", "'" & .Item("CST") & "'", "Null") & ","
                                strAdd = strAdd & " DLN = " & IIf(.Item("DLN") <> "", "'" & .Item("DLN") & "'", "Null") & ","
                                strAdd = strAdd & " TAX_BASE= " & IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("TAX_BASE") <> "", "'" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("TAX_BASE") & "'", "Null") & ","
                                strAdd = strAdd & " PAN_NO=" & IIf(.Item("PAN_NO") <> "", "'" & .Item("PAN_NO") & "'", "Null") & ","
                                strAdd = strAdd & " CE_NO=" & IIf(.Item("CE_NO") <> "", "'" & .Item("CE_NO") & "'", "Null") & ","
                                strAdd = strAdd & " CE_DIVISION=" & IIf(.Item("CE_DIVISION") <> "", "'" & .Item("CE_DIVISION") & "'", "Null") & ","
                                strAdd = strAdd & " RANGE=" & IIf(.Item("RANGE") <> "", "'" & .Item("RANGE") & "'", "Null") & ","
                                strAdd = strAdd & " DLN1=" & IIf(.Item("DLN1") <> "", "'" & .Item("DLN1") & "'", "Null") & ","
                                strAdd = strAdd & " LST_VALID_UPTO =" & IIf(.Item("LST_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("LST_VALID")) & "", "Null") & ","
                                strAdd = strAdd & " CST_VALID_UPTO=" & IIf(.Item("CST_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("CST_VALID")) & "", "Null") & ","
                                strAdd = strAdd & " DLN_VALID_UPTO= " & IIf(.Item("DLN_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("DLN_VALID")) & "", "Null") & ","
                                strAdd = strAdd & " DLN1_VALID_UPTO= " & IIf(.Item("DLN1_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("DLN1_VALID")) & "", "Null") & ","
                                strAdd = strAdd & " DLN2_VALID_UPTO=" & IIf(.Item("DLN2_VALID") <> "", "" & DateInDBFormatFromDDMMYYYY(.Item("DLN2_VALID")) & "", "Null") & ","
                                strAdd = strAdd & " DLN2=" & IIf(.Item("DLN2") <> "", "'" & .Item("DLN2") & "'", "Null") & ","
                                strAdd = strAdd & " CASH_DISC='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("CASH_DISC") & "',"
                                strAdd = strAdd & " TRADE_DISC='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("TRADE_DISC") & "',"
                                strAdd = strAdd & " ISTAX_DISC='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("TAX_DISC") & "',"
                                strAdd = strAdd & " SP_DISC='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("SP_DISC") & "',"

                                strAdd = strAdd & " CUST_SUB_TYPE= " & IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUST_SUBTYPE_ID") <> "", "'" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUST_SUBTYPE_ID") & "'", "Null") & ","

                                strAdd = strAdd & " IEC_NO= " & IIf(.Item("IEC_NO") <> "", "'" & .Item("IEC_NO") & "'", "Null") & ","
                                strAdd = strAdd & " HS_NO= " & IIf(.Item("HS_NO") <> "", "'" & .Item("HS_NO") & "'", "Null") & ","
                                strAdd = strAdd & " AD_CODE= " & IIf(.Item("AD_CODE") <> "", "'" & .Item("AD_CODE") & "'", "Null") & ","
                                strAdd = strAdd & " TAN_NO= " & IIf(.Item("TAN_NO") <> "", "'" & .Item("TAN_NO") & "'", "Null") & ","
                                strAdd = strAdd & " TIN_NO= " & IIf(.Item("TIN_NO") <> "", "'" & .Item("TIN_NO") & "'", "Null") & ""

                                strAdd = strAdd & " where  ACC_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID") & "' and  LOC_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID") & "'"
                                strAdd = strAdd & " AND COM_ID='" & ds.Tables(0).Rows(intS).Item("COM_ID") & "'"
                                With com
                                    .CommandType = CommandType.Text
                                    .CommandText = strAdd
                                    .Connection = cnSND
                                    .Transaction = dt
                                End With
                                com.ExecuteNonQuery()

                                strAdd = "UPDATE SndAccountsAddress SET "
                                strAdd = strAdd & " PERSON= " & IIf(.Item("DPERSON") <> "", "'" & ReplaceQuote(.Item("DPERSON"), False) & "'", "Null") & ","
                                strAdd = strAdd & " ADD1=" & IIf(.Item("DADD1") <> "", "'" & ReplaceQuote(.Item("DADD1"), False) & "'", "Null") & ","
                                strAdd = strAdd & " ADD2=" & IIf(.Item("DADD2") <> "", "'" & ReplaceQuote(.Item("DADD2"), False) & "'", "Null") & ","
                                strAdd = strAdd & " CITY=" & IIf(.Item("DCITY") <> "", "'" & ReplaceQuote(.Item("DCITY"), False) & "'", "Null") & ","
                                strAdd = strAdd & " STATE_ID=" & IIf(.Item("DSTATE_ID") <> "", "'" & ReplaceQuote(.Item("DSTATE_ID"), False) & "'", "Null") & ","
                                strAdd = strAdd & " COUNTRY_ID=" & IIf(.Item("DCOUNTRY_ID") <> "", "'" & ReplaceQuote(.Item("DCOUNTRY_ID"), False) & "'", "Null") & ","
                                strAdd = strAdd & " PIN=" & IIf(.Item("DPIN") <> "", "'" & ReplaceQuote(.Item("DPIN"), False) & "'", "Null") & ","
                                strAdd = strAdd & " TEL_NO= " & IIf(.Item("DTEL_NO") <> "", "'" & ReplaceQuote(.Item("DTEL_NO"), False) & "'", "Null") & ","
                                strAdd = strAdd & " FAX_NO=" & IIf(.Item("DFAX_NO") <> "", "'" & ReplaceQuote(.Item("DFAX_NO"), False) & "'", "Null") & ","
                                strAdd = strAdd & " EMAIL_ID=" & IIf(.Item("DEMAIL") <> "", "'" & ReplaceQuote(.Item("DEMAIL"), False) & "'", "Null") & ","
                                strAdd = strAdd & " URL= " & IIf(.Item("DURL") <> "", "'" & ReplaceQuote(.Item("DURL"), False) & "'", "Null") & ""

                                strAdd = strAdd & " where ACC_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID") & "' and  LOC_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID") & "'"
                                strAdd = strAdd & " AND COM_ID='" & ds.Tables(0).Rows(intS).Item("COM_ID") & "' and ACC_ADDR_ID='D'"

                                With com
                                    .CommandType = CommandType.Text
                                    .CommandText = strAdd
                                    .Connection = cnSND
                                    .Transaction = dt

                                End With
                                com.ExecuteNonQuery()

                                strAdd = "UPDATE SndAccountsAddress SET "
                                strAdd = strAdd & " PERSON= " & IIf(.Item("BPERSON") <> "", "'" & ReplaceQuote(.Item("BPERSON"), False) & "'", "Null") & ","
                                strAdd = strAdd & " ADD1=" & IIf(.Item("BADD1") <> "", "'" & ReplaceQuote(.Item("BADD1"), False) & "'", "Null") & ","
                                strAdd = strAdd & " ADD2=" & IIf(.Item("BADD2") <> "", "'" & ReplaceQuote(.Item("BADD2"), False) & "'", "Null") & ","
                                strAdd = strAdd & " CITY=" & IIf(.Item("BCITY") <> "", "'" & ReplaceQuote(.Item("BCITY"), False) & "'", "Null") & ","
                                strAdd = strAdd & " STATE_ID=" & IIf(.Item("BSTATE_ID") <> "", "'" & ReplaceQuote(.Item("BSTATE_ID"), False) & "'", "Null") & ","
                                strAdd = strAdd & " COUNTRY_ID=" & IIf(.Item("BCOUNTRY_ID") <> "", "'" & ReplaceQuote(.Item("BCOUNTRY_ID"), False) & "'", "Null") & ","
                                strAdd = strAdd & " PIN=" & IIf(.Item("BPIN") <> "", "'" & ReplaceQuote(.Item("BPIN"), False) & "'", "Null") & ","
                                strAdd = strAdd & " TEL_NO= " & IIf(.Item("BTEL_NO") <> "", "'" & ReplaceQuote(.Item("BTEL_NO"), False) & "'", "Null") & ","
                                strAdd = strAdd & " FAX_NO=" & IIf(.Item("BFAX_NO") <> "", "'" & ReplaceQuote(.Item("BFAX_NO"), False) & "'", "Null") & ","
                                strAdd = strAdd & " EMAIL_ID=" & IIf(.Item("BEMAIL") <> "", "'" & ReplaceQuote(.Item("BEMAIL"), False) & "'", "Null") & ","
                                strAdd = strAdd & " URL= " & IIf(.Item("BURL") <> "", "'" & ReplaceQuote(.Item("BURL"), False) & "'", "Null") & ""

                                strAdd = strAdd & " where ACC_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID") & "' and  LOC_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID") & "'"
                                strAdd = strAdd & " AND COM_ID='" & ds.Tables(0).Rows(intS).Item("COM_ID") & "' and ACC_ADDR_ID='B'"

                                With com
                                    .CommandType = CommandType.Text
                                    .CommandText = strAdd
                                    .Connection = cnSND
                                    .Transaction = dt

                                End With
                                com.ExecuteNonQuery()
                            End With
                        End If


                        'Table 4 Account Limit
                        If Not dsTeamDtls.Tables("Team" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) Is Nothing Then
                            With dsTeamDtls.Tables("Team" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID"))
                                For Lob = 0 To .rows.count - 1
                                    If IsDBNull(.Rows(Lob).Item("Lob_Id")) = False AndAlso .Rows(Lob).Item("Lob_Id") <> "" Then
                                        If Not dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) Is Nothing Then
                                            'ADDED ON 01/01/2013
                                            strAdd = "UPDATE SndAccountLimit SET "
                                            strAdd = strAdd & " CQ_DD='" & dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0).item("PAYMENT_MODE") & "'"
                                            strAdd = strAdd & " WHERE ACC_ID='" & Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID")) & "' "
                                            strAdd = strAdd & " AND LOC_ID='" & Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) & "' "
                                            strAdd = strAdd & " AND COM_ID='" & ds.Tables(0).Rows(intS).Item("COM_ID") & "' AND LOB_ID='" & .Rows(Lob).Item("Lob_Id") & "' "
                                            'ADDED ON 01/01/2013
                                        End If
                                        With com
                                            .CommandType = CommandType.Text
                                            .CommandText = strAdd
                                            .Connection = cnSND
                                            .Transaction = dt
                                        End With
                                        com.ExecuteNonQuery()

                                        strAdd = "UPDATE SndAccountLimit SET "
                                        strAdd = strAdd & " CUST_TYPE_ID='" & dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUSTTYPE_ID") & "', "
                                        strAdd = strAdd & " CUST_CREDIT_LIMIT= " & IIf(.rows(Lob).Item("CUST_CREDIT_LIMIT") > 0, Val(.rows(Lob).Item("CUST_CREDIT_LIMIT")), 0) & ","
                                        strAdd = strAdd & " CUST_MIN_DESP_LIMIT =" & IIf(.rows(Lob).Item("CUST_MIN_DESP_LIMIT") > 0, Val(.rows(Lob).Item("CUST_MIN_DESP_LIMIT")), 0) & ","
                                        strAdd = strAdd & " CUST_MAX_INV_LIMIT = " & IIf(.rows(Lob).Item("CUST_MAX_DESP_LIMIT") > 0, Val(.rows(Lob).Item("CUST_MAX_DESP_LIMIT")), 0) & ","
                                        strAdd = strAdd & " CUST_CREDIT_DAYS = " & IIf(.rows(Lob).Item("CUST_CREDIT_DAYS") > 0, Val(.rows(Lob).Item("CUST_CREDIT_DAYS")), 0) & ","
                                        strAdd = strAdd & " CUST_MKTH_ANAL_ID=" & IIf(.rows(Lob).Item("CUST_MKTH_ANAL_ID") <> "", "'" & .rows(Lob).Item("CUST_MKTH_ANAL_ID") & "'", "Null") & ","
                                        strAdd = strAdd & " ISACTIVE='" & .rows(Lob).Item("ACTIVE") & "',"
                                        strAdd = strAdd & " TRANSPORTER_ID =" & IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("TRANSPORTER_ID") <> "", "'" & Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("TRANSPORTER_ID")) & "'", "Null") & ","
                                        strAdd = strAdd & " BANK_ACC_ID =" & IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("BANK_ACC_ID") <> "NULL", "'" & Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("BANK_ACC_ID")) & "'", "Null") & ""

                                        strAdd = strAdd & " WHERE ACC_ID='" & Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID")) & "' "
                                        strAdd = strAdd & " AND LOC_ID='" & Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) & "' "
                                        strAdd = strAdd & " AND COM_ID='" & ds.Tables(0).Rows(intS).Item("COM_ID") & "' AND LOB_ID='" & .Rows(Lob).Item("Lob_Id") & "' "

                                        With com
                                            .CommandType = CommandType.Text
                                            .CommandText = strAdd
                                            .Connection = cnSND
                                            .Transaction = dt
                                        End With
                                        com.ExecuteNonQuery()
                                    End If
                                Next 'LOB
                            End With
                        End If
                    Next
                End If
            Next 'LOCATION
            dt.Commit()
            strMsg = "Customer Code " & strCustomerCode & " Updated."
        Catch ex As Exception
            strMsg = "ERROR : " & ex.Message
            If Not dt Is Nothing Then
                dt.Rollback()
            End If
            objException = ex
        Finally
            If cnSND.State = ConnectionState.Open Then
                cnSND.Close()
            End If
        End Try

        cnSND = Nothing
        dba = Nothing
        dt = Nothing
        dsMC = Nothing
        ds = Nothing
        com = Nothing
        sdad = Nothing


        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        Return strMsg
    End Function
    'END: Update Data from SND web to Standard 
#End Region

End Class
