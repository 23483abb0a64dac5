Partial Public Class dsCustomer


#Region "SP UPDATE DATA FROM WEB TO STANDARD"

    ''' <summary>
    ''' Writes an edited customer back inside one transaction. It logs an audit entry, then walks
    ''' the "Loc" table of dsLocDtls, one row per location. A location with no comcustomerloc link
    ''' for strCustomerID goes to InsertExistingCustData. A linked location has its master record,
    ''' link row, accounts, addresses and account limits updated. Address data comes from dsAddress
    ''' tables named by LOC_ID, and limit data from dsTeamDtls tables named "Team" plus LOC_ID.
    ''' Nothing is committed before the last location; any exception rolls back and is rethrown.
    ''' </summary>
    Public Function UpdateData(ByVal dsLocDtls As System.Data.DataSet, ByVal dsTeamDtls As System.Data.DataSet, ByVal dsAddress As System.Data.DataSet, ByVal strCustomerID As String, ByVal strSystemIP As String) As String
        Dim intLoc As Integer
        Dim strMsg, strSQLQuery, strLocId, strBADDRID, strAdd, strCustomerCode As String
        Dim com As SqlClient.SqlCommand
        Dim ds As DataSet
        Dim drLoc As DataRow
        Dim sdad As SqlClient.SqlDataAdapter
        Dim dba As New DataBaseAccessSystem
        ' BeginTransaction below needs an open connection, so this relies on dbConnection
        ' returning one already open.
        Dim cnSND As SqlClient.SqlConnection = dba.dbConnection
        Dim objException As Exception = Nothing
        Dim dt As SqlClient.SqlTransaction
        Dim dsMC As dsMiscelleanous
        Dim Lob As Integer
        dsMC = New dsMiscelleanous
        ds = New DataSet
        ' One command and one adapter serve every statement in the method. Each use therefore
        ' clears the parameters and sets the text, connection and transaction again.
        com = New SqlClient.SqlCommand
        sdad = New SqlClient.SqlDataAdapter
        Try
            ' Every statement below is bound to this transaction, including the calls that receive
            ' dt. Nothing is committed until all locations have been processed.
            dt = cnSND.BeginTransaction
            '05/01/2013
            drLoc = dsLocDtls.Tables("Loc").Rows(0)
            dsMC.UpdateAuditLog(drLoc.Item("LOGINLOC_ID"), drLoc.Item("USER_ID"), CDate(drLoc.Item("LOGIN_DATE")), "FrmCustomerMaster", "EDIT", strSystemIP, dt, cnSND)
            drLoc = Nothing
            '05/01/2013
            For intLoc = 0 To dsLocDtls.Tables("Loc").Rows.Count - 1
                ' Binds the connection and transaction for this iteration; the command text is
                ' replaced straight after.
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
                " SND_LOC_ID=@LocId"
                ' Parameters are cleared because com still holds those of the previous statement
                ' or location.
                com.Parameters.Clear()
                com.Parameters.AddWithValue("@LocId", dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID"))
                ' Maps the location's LOC_ID to the LocationID used by comcustomerloc. With no
                ' comLocMstr row, ExecuteScalar returns Nothing, ToString throws, and the whole
                ' update is rolled back.
                strLocId = com.ExecuteScalar.ToString
                'Check Customer is extist on in Databasse for location
                Dim dsCustExist As New DataSet
                ' Link rows are matched on the customer ID and the LocationID from comLocMstr, not
                ' on LOC_ID itself.
                strSQLQuery = "Select * from comcustomerloc where "
                strSQLQuery = strSQLQuery & " CustomerID=@CustomerID and LocationId=@LocationID"
                With com
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Connection = cnSND
                    .Transaction = dt
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CustomerID", strCustomerID)
                    .Parameters.AddWithValue("@LocationID", strLocId)
                End With
                sdad.SelectCommand = com
                sdad.Fill(dsCustExist, "Cust")
                ' No link row means the customer is new at this location. Its rows are then
                ' created by InsertExistingCustData, which gets the row index, the source DataSets
                ' and the same transaction, instead of being updated.
                If dsCustExist.Tables("Cust").Rows.Count = 0 Then
                    InsertExistingCustData(strCustomerID, intLoc, dsLocDtls, dsTeamDtls, dsAddress, strSystemIP, dt, cnSND)
                    dsCustExist.Tables.Remove("Cust")
                Else
                    ' The bill-to address id is "B" when BBILL_TO is "Y", otherwise "D" when
                    ' DBILL_TO is "Y". strBADDRID is declared outside the loop. If neither flag is
                    ' "Y", or the location has no address table, it keeps an earlier location's
                    ' value, or Nothing on the first.
                    If Not dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) Is Nothing Then
                        If dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0).item("BBILL_TO") = "Y" Then
                            strBADDRID = "B"
                        ElseIf dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0).item("DBILL_TO") = "Y" Then
                            strBADDRID = "D"
                        End If
                    End If
                    ' Filling an existing table appends rows, so the previous location's company
                    ' list is dropped first. That leaves only this location's company rows in
                    ' ds.Tables(0), which the account loop below reads. Without the Remove, a
                    ' second location would also update the first location's companies.
                    If ds.Tables.Contains("Company") = True Then
                        ds.Tables.Remove("Company")
                    End If
                    ' One location can return several COM_ID rows. The account, address and limit
                    ' updates below repeat once for each of them.
                    strSQLQuery = "select COM_ID from SndHoLocation where loc_id = @LocId "

                    With com
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = cnSND
                        .Transaction = dt
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@LocId", Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")))

                    End With
                    sdad.SelectCommand = com
                    sdad.Fill(ds, "Company")


                    ' Sets the master record's code and name from this location's row, using
                    ' ACC_CODE as the short name too. This runs for every linked location, so with
                    ' several "Loc" rows the last one processed decides the stored values.
                    strSQLQuery = "UPDATE COMCUSTOMERMSTR "
                    strSQLQuery = strSQLQuery & " set CustomerCode=@CustomerCode,"
                    strSQLQuery = strSQLQuery & " CustomerName=@CustomerName, "
                    strSQLQuery = strSQLQuery & " CustomerShortName=@CustomerShortName"
                    strSQLQuery = strSQLQuery & " where customerID=@customerID"
                    With com
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = cnSND
                        .Transaction = dt
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@CustomerCode", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"))
                        .Parameters.AddWithValue("@CustomerName", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_NAME"))
                        .Parameters.AddWithValue("@CustomerShortName", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"))
                        .Parameters.AddWithValue("@customerID", strCustomerID)

                    End With
                    ' The row count is not checked, so a customerID with no master row updates
                    ' nothing and processing continues.
                    com.ExecuteNonQuery()

                    '04/02/2013
                    If Not dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) Is Nothing Then
                        ' Inside this block .Item reads row 0 of the location's address table,
                        ' which holds both the B- and D-prefixed address fields.
                        With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0)

                            ' Repeats the name columns and adds the B-prefixed address fields and
                            ' the registration numbers to the master record.
                            strSQLQuery = "UPDATE COMCUSTOMERMSTR "
                            strSQLQuery = strSQLQuery & " set CustomerCode=@CustomerCode,"
                            strSQLQuery = strSQLQuery & " CustomerName=@CustomerName, "
                            strSQLQuery = strSQLQuery & " CustomerShortName=@CustomerShortName, "
                            strSQLQuery = strSQLQuery & " Address1=@Address1,"
                            strSQLQuery = strSQLQuery & " Address2=@Address2,"
                            strSQLQuery = strSQLQuery & " City=@City,"
                            strSQLQuery = strSQLQuery & " State=@State,"
                            strSQLQuery = strSQLQuery & " Country=@Country,"
                            strSQLQuery = strSQLQuery & " Phone=@Phone,"
                            strSQLQuery = strSQLQuery & " Fax=@Fax,"
                            strSQLQuery = strSQLQuery & " Email=@Email,"
                            strSQLQuery = strSQLQuery & " PIN=@PIN,"
                            strSQLQuery = strSQLQuery & " LST=@LST,"
                            strSQLQuery = strSQLQuery & " CST=@CST,"
                            strSQLQuery = strSQLQuery & " DLNO1=@DLNO1,"
                            strSQLQuery = strSQLQuery & " DLNO2=@DLNO2,"
                            strSQLQuery = strSQLQuery & " DLNO3=@DLNO3,"
                            strSQLQuery = strSQLQuery & " PANo=@PANo,"
                            strSQLQuery = strSQLQuery & " CentralExNo=@CentralExNo,"
                            strSQLQuery = strSQLQuery & " CEDiv=@CEDiv,"
                            strSQLQuery = strSQLQuery & " Range= @Range,"
                            strSQLQuery = strSQLQuery & " IEC_NO= @IEC_NO,"
                            strSQLQuery = strSQLQuery & " HS_NO= @HS_NO,"
                            strSQLQuery = strSQLQuery & " AD_CODE= @AD_CODE,"
                            strSQLQuery = strSQLQuery & " TAN_NO= @TAN_NO,"
                            strSQLQuery = strSQLQuery & " TIN_NO= @TIN_NO"

                            strSQLQuery = strSQLQuery & " where customerID=@customerID"
                            ' Throughout these updates an empty string is sent as DBNull.Value, so
                            ' the column becomes NULL rather than ''. Non-empty text is sent
                            ' unchanged. The parameters are set before the text, which works
                            ' because nothing runs until ExecuteNonQuery.
                            com.Parameters.Clear()
                            com.Parameters.AddWithValue("@CustomerCode", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"))
                            com.Parameters.AddWithValue("@CustomerName", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_NAME"))
                            com.Parameters.AddWithValue("@CustomerShortName", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"))
                            com.Parameters.AddWithValue("@Address1", IIf(.Item("BADD1") <> "", .Item("BADD1"), DBNull.Value))
                            com.Parameters.AddWithValue("@Address2", IIf(.Item("BADD2") <> "", .Item("BADD2"), DBNull.Value))
                            com.Parameters.AddWithValue("@City", IIf(.Item("BCITY") <> "", .Item("BCITY"), DBNull.Value))
                            com.Parameters.AddWithValue("@State", IIf(.Item("BSTATE_ID") <> "", .Item("BSTATE_ID"), DBNull.Value))
                            com.Parameters.AddWithValue("@Country", IIf(.Item("BCOUNTRY_ID") <> "", .Item("BCOUNTRY_ID"), DBNull.Value))
                            com.Parameters.AddWithValue("@Phone", IIf(.Item("BTEL_NO") <> "", .Item("BTEL_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@Fax", IIf(.Item("BFAX_NO") <> "", .Item("BFAX_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@Email", IIf(.Item("BEMAIL") <> "", .Item("BEMAIL"), DBNull.Value))
                            com.Parameters.AddWithValue("@PIN", IIf(.Item("BPIN") <> "", .Item("BPIN"), DBNull.Value))
                            com.Parameters.AddWithValue("@LST", IIf(.Item("LST") <> "", .Item("LST"), DBNull.Value))
                            com.Parameters.AddWithValue("@CST", IIf(.Item("CST") <> "", .Item("CST"), DBNull.Value))
                            com.Parameters.AddWithValue("@DLNO1", IIf(.Item("DLN") <> "", .Item("DLN"), DBNull.Value))
                            com.Parameters.AddWithValue("@DLNO2", IIf(.Item("DLN1") <> "", .Item("DLN1"), DBNull.Value))
                            com.Parameters.AddWithValue("@DLNO3", IIf(.Item("DLN2") <> "", .Item("DLN2"), DBNull.Value))
                            com.Parameters.AddWithValue("@PANo", IIf(.Item("PAN_NO") <> "", .Item("PAN_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@CentralExNo", IIf(.Item("CE_NO") <> "", .Item("CE_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@CEDiv", IIf(.Item("CE_DIVISION") <> "", .Item("CE_DIVISION"), DBNull.Value))
                            com.Parameters.AddWithValue("@Range", IIf(.Item("RANGE") <> "", .Item("RANGE"), DBNull.Value))
                            com.Parameters.AddWithValue("@IEC_NO", IIf(.Item("IEC_NO") <> "", .Item("IEC_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@HS_NO", IIf(.Item("HS_NO") <> "", .Item("HS_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@AD_CODE", IIf(.Item("AD_CODE") <> "", .Item("AD_CODE"), DBNull.Value))
                            com.Parameters.AddWithValue("@TAN_NO", IIf(.Item("TAN_NO") <> "", .Item("TAN_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@TIN_NO", IIf(.Item("TIN_NO") <> "", .Item("TIN_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@customerID", strCustomerID)
                            With com
                                .CommandType = CommandType.Text
                                .CommandText = strSQLQuery
                                .Connection = cnSND
                                .Transaction = dt
                            End With
                            com.ExecuteNonQuery()


                            ' Writes the same address and registration fields to this customer's
                            ' link row for this location only, found by the LocationID looked up
                            ' above. The IEC, HS, AD, TAN and TIN numbers go only to the master
                            ' record.
                            strSQLQuery = "UPDATE comcustomerloc SET "
                            strSQLQuery = strSQLQuery & " Address1=@Address1,"
                            strSQLQuery = strSQLQuery & " Address2=@Address2,"
                            strSQLQuery = strSQLQuery & " City=@City,"
                            strSQLQuery = strSQLQuery & " State=@State,"
                            strSQLQuery = strSQLQuery & " Country=@Country,"
                            strSQLQuery = strSQLQuery & " Phone=@Phone,"
                            strSQLQuery = strSQLQuery & " Fax=@Fax,"
                            strSQLQuery = strSQLQuery & " Email=@Email,"
                            strSQLQuery = strSQLQuery & " PIN=@PIN,"
                            strSQLQuery = strSQLQuery & " LST=@LST,"
                            strSQLQuery = strSQLQuery & " CST=@CST,"
                            strSQLQuery = strSQLQuery & " DLNO1=@DLNO1,"
                            strSQLQuery = strSQLQuery & " DLNO2=@DLNO2,"
                            strSQLQuery = strSQLQuery & " DLNO3=@DLNO3,"
                            strSQLQuery = strSQLQuery & " PANo=@PANo,"
                            strSQLQuery = strSQLQuery & " CentralExNo=@CentralExNo,"
                            strSQLQuery = strSQLQuery & " CEDiv=@CEDiv,"
                            strSQLQuery = strSQLQuery & " Range= @Range"
                            strSQLQuery = strSQLQuery & " where customerID=@customerID and LocationID=@LocationID"
                            com.Parameters.Clear()
                            com.Parameters.AddWithValue("@Address1", IIf(.Item("BADD1") <> "", .Item("BADD1"), DBNull.Value))
                            com.Parameters.AddWithValue("@Address2", IIf(.Item("BADD2") <> "", .Item("BADD2"), DBNull.Value))
                            com.Parameters.AddWithValue("@City", IIf(.Item("BCITY") <> "", .Item("BCITY"), DBNull.Value))
                            com.Parameters.AddWithValue("@State", IIf(.Item("BSTATE_ID") <> "", .Item("BSTATE_ID"), DBNull.Value))
                            com.Parameters.AddWithValue("@Country", IIf(.Item("BCOUNTRY_ID") <> "", .Item("BCOUNTRY_ID"), DBNull.Value))
                            com.Parameters.AddWithValue("@Phone", IIf(.Item("BTEL_NO") <> "", .Item("BTEL_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@Fax", IIf(.Item("BFAX_NO") <> "", .Item("BFAX_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@Email", IIf(.Item("BEMAIL") <> "", .Item("BEMAIL"), DBNull.Value))
                            com.Parameters.AddWithValue("@PIN", IIf(.Item("BPIN") <> "", .Item("BPIN"), DBNull.Value))
                            com.Parameters.AddWithValue("@LST", IIf(.Item("LST") <> "", .Item("LST"), DBNull.Value))
                            com.Parameters.AddWithValue("@CST", IIf(.Item("CST") <> "", .Item("CST"), DBNull.Value))
                            com.Parameters.AddWithValue("@DLNO1", IIf(.Item("DLN") <> "", .Item("DLN"), DBNull.Value))
                            com.Parameters.AddWithValue("@DLNO2", IIf(.Item("DLN1") <> "", .Item("DLN1"), DBNull.Value))
                            com.Parameters.AddWithValue("@DLNO3", IIf(.Item("DLN2") <> "", .Item("DLN2"), DBNull.Value))
                            com.Parameters.AddWithValue("@PANo", IIf(.Item("PAN_NO") <> "", .Item("PAN_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@CentralExNo", IIf(.Item("CE_NO") <> "", .Item("CE_NO"), DBNull.Value))
                            com.Parameters.AddWithValue("@CEDiv", IIf(.Item("CE_DIVISION") <> "", .Item("CE_DIVISION"), DBNull.Value))
                            com.Parameters.AddWithValue("@Range", IIf(.Item("RANGE") <> "", .Item("RANGE"), DBNull.Value))
                            com.Parameters.AddWithValue("@customerID", strCustomerID)
                            com.Parameters.AddWithValue("@LocationID", strLocId)
                            With com
                                .CommandType = CommandType.Text
                                .CommandText = strSQLQuery
                                .Connection = cnSND
                                .Transaction = dt
                            End With
                            com.ExecuteNonQuery()
                        End With
                    End If


                    ' Runs once per company returned for the location. If SndHoLocation had no row
                    ' for the LOC_ID, no account, address or limit is updated for this location.
                    For intS As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        strAdd = Space(5)
                        strAdd = ""
                        ' This first account update runs even without an address table. It sets
                        ' code, name, bill-to address id, discounts, the two periods and the
                        ' sub-type.
                        strAdd = "UPDATE SndAccounts SET "
                        strAdd = strAdd & " ACC_CODE=@ACC_CODE, "
                        strAdd = strAdd & " ACC_NAME=@ACC_NAME, "
                        strAdd = strAdd & " ACC_ADDR_ID=@ACC_ADDR_ID,"

                        strAdd = strAdd & " CASH_DISC=@CASH_DISC,"
                        strAdd = strAdd & " TRADE_DISC=@TRADE_DISC,"
                        strAdd = strAdd & " ISTAX_DISC=@ISTAX_DISC,"
                        strAdd = strAdd & " SP_DISC=@SP_DISC,"
                        strAdd = strAdd & " CHEQUE_DEPOSIT_PERIOD=@CHEQUE_DEPOSIT_PERIOD,"
                        strAdd = strAdd & " LEDGER_POSTING_PERIOD= @LEDGER_POSTING_PERIOD,"
                        strAdd = strAdd & " CUST_SUB_TYPE= @CUST_SUB_TYPE"
                        strAdd = strAdd & " where  ACC_ID=@ACC_ID and  LOC_ID=@LOC_ID"
                        strAdd = strAdd & " AND COM_ID=@COM_ID"

                        com.Parameters.Clear()
                        com.Parameters.AddWithValue("@ACC_CODE", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"))
                        com.Parameters.AddWithValue("@ACC_NAME", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_NAME"))
                        com.Parameters.AddWithValue("@ACC_ADDR_ID", strBADDRID)
                        com.Parameters.AddWithValue("@CASH_DISC", dsLocDtls.Tables("Loc").Rows(intLoc).Item("CASH_DISC"))
                        com.Parameters.AddWithValue("@TRADE_DISC", dsLocDtls.Tables("Loc").Rows(intLoc).Item("TRADE_DISC"))
                        com.Parameters.AddWithValue("@ISTAX_DISC", dsLocDtls.Tables("Loc").Rows(intLoc).Item("TAX_DISC"))
                        com.Parameters.AddWithValue("@SP_DISC", dsLocDtls.Tables("Loc").Rows(intLoc).Item("SP_DISC"))
                        ' DEP_PERIOD feeds CHEQUE_DEPOSIT_PERIOD and CLR_PERIOD feeds
                        ' LEDGER_POSTING_PERIOD. An empty value is stored as 0, not NULL.
                        com.Parameters.AddWithValue("@CHEQUE_DEPOSIT_PERIOD", IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("DEP_PERIOD") <> "", dsLocDtls.Tables("Loc").Rows(intLoc).Item("DEP_PERIOD"), 0))
                        com.Parameters.AddWithValue("@LEDGER_POSTING_PERIOD", IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("CLR_PERIOD") <> "", dsLocDtls.Tables("Loc").Rows(intLoc).Item("CLR_PERIOD"), 0))
                        ' An empty CUST_SUBTYPE_ID is stored as NULL.
                        com.Parameters.AddWithValue("@CUST_SUB_TYPE", IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUST_SUBTYPE_ID") <> "", dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUST_SUBTYPE_ID"), DBNull.Value))
                        com.Parameters.AddWithValue("@ACC_ID", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID"))
                        com.Parameters.AddWithValue("@LOC_ID", dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID"))
                        ' The account row is chosen by the location row's ACC_ID and LOC_ID
                        ' together with the company of the current company row.
                        com.Parameters.AddWithValue("@COM_ID", ds.Tables(0).Rows(intS).Item("COM_ID"))
                        With com
                            .CommandType = CommandType.Text
                            .CommandText = strAdd
                            .Connection = cnSND
                            .Transaction = dt

                        End With
                        ' When an address table exists, the fuller update below writes these same
                        ' columns again with the same values.
                        com.ExecuteNonQuery()

                        If Not dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) Is Nothing Then
                            With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0)
                                strAdd = Space(5)
                                strAdd = ""
                                ' With an address table present, the account is updated a second
                                ' time. The update repeats the columns set above and adds the
                                ' registrations, their validity dates and TAX_BASE.
                                strAdd = "UPDATE SndAccounts SET"
                                strAdd = strAdd & " ACC_CODE=@ACC_CODE, "
                                strAdd = strAdd & " ACC_NAME=@ACC_NAME, "
                                '17/02/2012
                                strAdd = strAdd & " ACC_ADDR_ID=@ACC_ADDR_ID,"
                                '17/02/2012
                                strAdd = strAdd & " LST =@LST,"
                                strAdd = strAdd & " CST = @CST,"
                                strAdd = strAdd & " DLN = @DLN,"
                                strAdd = strAdd & " TAX_BASE= @TAX_BASE,"
                                strAdd = strAdd & " PAN_NO=@PAN_NO,"
                                strAdd = strAdd & " CE_NO=@CE_NO,"
                                strAdd = strAdd & " CE_DIVISION=@CE_DIVISION,"
                                strAdd = strAdd & " RANGE=@RANGE,"
                                strAdd = strAdd & " DLN1=@DLN1,"
                                strAdd = strAdd & " LST_VALID_UPTO =@LST_VALID_UPTO,"
                                strAdd = strAdd & " CST_VALID_UPTO=@CST_VALID_UPTO,"
                                strAdd = strAdd & " DLN_VALID_UPTO= @DLN_VALID_UPTO,"
                                strAdd = strAdd & " DLN1_VALID_UPTO= @DLN1_VALID_UPTO,"
                                strAdd = strAdd & " DLN2_VALID_UPTO=@DLN2_VALID_UPTO,"
                                strAdd = strAdd & " DLN2=@DLN2,"
                                strAdd = strAdd & " CASH_DISC=@CASH_DISC,"
                                strAdd = strAdd & " TRADE_DISC=@TRADE_DISC,"
                                strAdd = strAdd & " ISTAX_DISC=@ISTAX_DISC,"
                                strAdd = strAdd & " SP_DISC=@SP_DISC,"

                                strAdd = strAdd & " CUST_SUB_TYPE= @CUST_SUB_TYPE,"

                                strAdd = strAdd & " IEC_NO= @IEC_NO,"
                                strAdd = strAdd & " HS_NO= @HS_NO,"
                                strAdd = strAdd & " AD_CODE= @AD_CODE,"
                                strAdd = strAdd & " TAN_NO= @TAN_NO,"
                                strAdd = strAdd & " TIN_NO= @TIN_NO"

                                strAdd = strAdd & " where  ACC_ID=@ACC_ID and  LOC_ID=@LOC_ID"
                                strAdd = strAdd & " AND COM_ID=@COM_ID"
                                com.Parameters.Clear()
                                com.Parameters.AddWithValue("@ACC_CODE", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_CODE"))
                                com.Parameters.AddWithValue("@ACC_NAME", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_NAME"))
                                com.Parameters.AddWithValue("@ACC_ADDR_ID", strBADDRID)
                                com.Parameters.AddWithValue("@LST", IIf(.Item("LST") <> "", .Item("LST"), DBNull.Value))
                                com.Parameters.AddWithValue("@CST", IIf(.Item("CST") <> "", .Item("CST"), DBNull.Value))
                                com.Parameters.AddWithValue("@DLN", IIf(.Item("DLN") <> "", .Item("DLN"), DBNull.Value))
                                ' TAX_BASE comes from the location row, not the address row; an
                                ' empty value becomes NULL.
                                com.Parameters.AddWithValue("@TAX_BASE", IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("TAX_BASE") <> "", dsLocDtls.Tables("Loc").Rows(intLoc).Item("TAX_BASE"), DBNull.Value))
                                com.Parameters.AddWithValue("@PAN_NO", IIf(.Item("PAN_NO") <> "", .Item("PAN_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@CE_NO", IIf(.Item("CE_NO") <> "", .Item("CE_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@CE_DIVISION", IIf(.Item("CE_DIVISION") <> "", .Item("CE_DIVISION"), DBNull.Value))
                                com.Parameters.AddWithValue("@RANGE", IIf(.Item("RANGE") <> "", .Item("RANGE"), DBNull.Value))
                                com.Parameters.AddWithValue("@DLN1", IIf(.Item("DLN1") <> "", .Item("DLN1"), DBNull.Value))
                                ' Each validity date goes through DateInDBFormatFromDDMMYYYY. A
                                ' blank or mask value comes back as " NULL ", which trimmed equals
                                ' "NULL" and becomes DBNull. Otherwise the quotes are stripped,
                                ' and the month/day/year text is converted by SQL Server to the
                                ' column type under the session's date format. So "07/11/" plus a
                                ' year, typed day first, is sent as "11/07/" plus that year.
                                com.Parameters.AddWithValue("@LST_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("LST_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("LST_VALID")), "'", "")))
                                com.Parameters.AddWithValue("@CST_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("CST_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("CST_VALID")), "'", "")))
                                com.Parameters.AddWithValue("@DLN_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("DLN_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("DLN_VALID")), "'", "")))
                                com.Parameters.AddWithValue("@DLN1_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("DLN1_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("DLN1_VALID")), "'", "")))
                                com.Parameters.AddWithValue("@DLN2_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("DLN2_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("DLN2_VALID")), "'", "")))
                                com.Parameters.AddWithValue("@DLN2", IIf(.Item("DLN2") <> "", .Item("DLN2"), DBNull.Value))
                                com.Parameters.AddWithValue("@CASH_DISC", dsLocDtls.Tables("Loc").Rows(intLoc).Item("CASH_DISC"))
                                com.Parameters.AddWithValue("@TRADE_DISC", dsLocDtls.Tables("Loc").Rows(intLoc).Item("TRADE_DISC"))
                                com.Parameters.AddWithValue("@ISTAX_DISC", dsLocDtls.Tables("Loc").Rows(intLoc).Item("TAX_DISC"))
                                com.Parameters.AddWithValue("@SP_DISC", dsLocDtls.Tables("Loc").Rows(intLoc).Item("SP_DISC"))
                                com.Parameters.AddWithValue("@CUST_SUB_TYPE", IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUST_SUBTYPE_ID") <> "", dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUST_SUBTYPE_ID"), DBNull.Value))
                                com.Parameters.AddWithValue("@IEC_NO", IIf(.Item("IEC_NO") <> "", .Item("IEC_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@HS_NO", IIf(.Item("HS_NO") <> "", .Item("HS_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@AD_CODE", IIf(.Item("AD_CODE") <> "", .Item("AD_CODE"), DBNull.Value))
                                com.Parameters.AddWithValue("@TAN_NO", IIf(.Item("TAN_NO") <> "", .Item("TAN_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@TIN_NO", IIf(.Item("TIN_NO") <> "", .Item("TIN_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@ACC_ID", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID"))
                                com.Parameters.AddWithValue("@LOC_ID", dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID"))
                                com.Parameters.AddWithValue("@COM_ID", ds.Tables(0).Rows(intS).Item("COM_ID"))
                                With com
                                    .CommandType = CommandType.Text
                                    .CommandText = strAdd
                                    .Connection = cnSND
                                    .Transaction = dt
                                End With
                                com.ExecuteNonQuery()

                                ' The account's 'D' address row gets the D-prefixed fields. The
                                ' row count is not checked, so an account without a 'D' row is
                                ' left unchanged.
                                strAdd = "UPDATE SndAccountsAddress SET "
                                strAdd = strAdd & " PERSON= @PERSON,"
                                strAdd = strAdd & " ADD1=@ADD1,"
                                strAdd = strAdd & " ADD2=@ADD2,"
                                strAdd = strAdd & " CITY=@CITY,"
                                strAdd = strAdd & " STATE_ID=@STATE_ID,"
                                strAdd = strAdd & " COUNTRY_ID=@COUNTRY_ID,"
                                strAdd = strAdd & " PIN=@PIN,"
                                strAdd = strAdd & " TEL_NO= @TEL_NO,"
                                strAdd = strAdd & " FAX_NO=@FAX_NO,"
                                strAdd = strAdd & " EMAIL_ID=@EMAIL_ID,"
                                strAdd = strAdd & " URL= @URL"

                                strAdd = strAdd & " where ACC_ID=@ACC_ID and  LOC_ID=@LOC_ID"
                                strAdd = strAdd & " AND COM_ID=@COM_ID and ACC_ADDR_ID='D'"

                                com.Parameters.Clear()
                                com.Parameters.AddWithValue("@PERSON", IIf(.Item("DPERSON") <> "", .Item("DPERSON"), DBNull.Value))
                                com.Parameters.AddWithValue("@ADD1", IIf(.Item("DADD1") <> "", .Item("DADD1"), DBNull.Value))
                                com.Parameters.AddWithValue("@ADD2", IIf(.Item("DADD2") <> "", .Item("DADD2"), DBNull.Value))
                                com.Parameters.AddWithValue("@CITY", IIf(.Item("DCITY") <> "", .Item("DCITY"), DBNull.Value))
                                com.Parameters.AddWithValue("@STATE_ID", IIf(.Item("DSTATE_ID") <> "", .Item("DSTATE_ID"), DBNull.Value))
                                com.Parameters.AddWithValue("@COUNTRY_ID", IIf(.Item("DCOUNTRY_ID") <> "", .Item("DCOUNTRY_ID"), DBNull.Value))
                                com.Parameters.AddWithValue("@PIN", IIf(.Item("DPIN") <> "", .Item("DPIN"), DBNull.Value))
                                com.Parameters.AddWithValue("@TEL_NO", IIf(.Item("DTEL_NO") <> "", .Item("DTEL_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@FAX_NO", IIf(.Item("DFAX_NO") <> "", .Item("DFAX_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@EMAIL_ID", IIf(.Item("DEMAIL") <> "", .Item("DEMAIL"), DBNull.Value))
                                com.Parameters.AddWithValue("@URL", IIf(.Item("DURL") <> "", .Item("DURL"), DBNull.Value))
                                com.Parameters.AddWithValue("@ACC_ID", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID"))
                                com.Parameters.AddWithValue("@LOC_ID", dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID"))
                                com.Parameters.AddWithValue("@COM_ID", ds.Tables(0).Rows(intS).Item("COM_ID"))
                                With com
                                    .CommandType = CommandType.Text
                                    .CommandText = strAdd
                                    .Connection = cnSND
                                    .Transaction = dt

                                End With
                                com.ExecuteNonQuery()

                                ' The 'B' address row gets the B-prefixed fields, the same values
                                ' written to the master record and the link row above.
                                strAdd = "UPDATE SndAccountsAddress SET "
                                strAdd = strAdd & " PERSON= @PERSON,"
                                strAdd = strAdd & " ADD1=@ADD1,"
                                strAdd = strAdd & " ADD2=@ADD2,"
                                strAdd = strAdd & " CITY=@CITY,"
                                strAdd = strAdd & " STATE_ID=@STATE_ID,"
                                strAdd = strAdd & " COUNTRY_ID=@COUNTRY_ID,"
                                strAdd = strAdd & " PIN=@PIN,"
                                strAdd = strAdd & " TEL_NO= @TEL_NO,"
                                strAdd = strAdd & " FAX_NO=@FAX_NO,"
                                strAdd = strAdd & " EMAIL_ID=@EMAIL_ID,"
                                strAdd = strAdd & " URL= @URL"

                                strAdd = strAdd & " where ACC_ID=@ACC_ID and  LOC_ID=@LOC_ID"
                                strAdd = strAdd & " AND COM_ID=@COM_ID and ACC_ADDR_ID='B'"

                                com.Parameters.Clear()
                                com.Parameters.AddWithValue("@PERSON", IIf(.Item("BPERSON") <> "", .Item("BPERSON"), DBNull.Value))
                                com.Parameters.AddWithValue("@ADD1", IIf(.Item("BADD1") <> "", .Item("BADD1"), DBNull.Value))
                                com.Parameters.AddWithValue("@ADD2", IIf(.Item("BADD2") <> "", .Item("BADD2"), DBNull.Value))
                                com.Parameters.AddWithValue("@CITY", IIf(.Item("BCITY") <> "", .Item("BCITY"), DBNull.Value))
                                com.Parameters.AddWithValue("@STATE_ID", IIf(.Item("BSTATE_ID") <> "", .Item("BSTATE_ID"), DBNull.Value))
                                com.Parameters.AddWithValue("@COUNTRY_ID", IIf(.Item("BCOUNTRY_ID") <> "", .Item("BCOUNTRY_ID"), DBNull.Value))
                                com.Parameters.AddWithValue("@PIN", IIf(.Item("BPIN") <> "", .Item("BPIN"), DBNull.Value))
                                com.Parameters.AddWithValue("@TEL_NO", IIf(.Item("BTEL_NO") <> "", .Item("BTEL_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@FAX_NO", IIf(.Item("BFAX_NO") <> "", .Item("BFAX_NO"), DBNull.Value))
                                com.Parameters.AddWithValue("@EMAIL_ID", IIf(.Item("BEMAIL") <> "", .Item("BEMAIL"), DBNull.Value))
                                com.Parameters.AddWithValue("@URL", IIf(.Item("BURL") <> "", .Item("BURL"), DBNull.Value))
                                com.Parameters.AddWithValue("@ACC_ID", dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID"))
                                com.Parameters.AddWithValue("@LOC_ID", dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID"))
                                com.Parameters.AddWithValue("@COM_ID", ds.Tables(0).Rows(intS).Item("COM_ID"))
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
                                    ' Rows whose Lob_Id is NULL or empty are skipped, so each
                                    ' update below targets one named line of business.
                                    If IsDBNull(.Rows(Lob).Item("Lob_Id")) = False AndAlso .Rows(Lob).Item("Lob_Id") <> "" Then
                                        ' The address row's PAYMENT_MODE is written to CQ_DD for
                                        ' the account, location, company and current line of
                                        ' business.
                                        If Not dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")) Is Nothing Then
                                            'ADDED ON 01/01/2013
                                            strAdd = "UPDATE SndAccountLimit SET "
                                            strAdd = strAdd & " CQ_DD=@CQ_DD"
                                            strAdd = strAdd & " WHERE ACC_ID=@ACC_ID "
                                            strAdd = strAdd & " AND LOC_ID=@LOC_ID "
                                            strAdd = strAdd & " AND COM_ID=@COM_ID AND LOB_ID=@LOB_ID "
                                            com.Parameters.Clear()
                                            com.Parameters.AddWithValue("@CQ_DD", dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")).rows(0).item("PAYMENT_MODE"))
                                            ' ACC_ID and LOC_ID are trimmed for the limit updates,
                                            ' while the account updates above send them untrimmed.
                                            com.Parameters.AddWithValue("@ACC_ID", Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID")))
                                            com.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")))
                                            com.Parameters.AddWithValue("@COM_ID", ds.Tables(0).Rows(intS).Item("COM_ID"))
                                            com.Parameters.AddWithValue("@LOB_ID", .Rows(Lob).Item("Lob_Id"))
                                            'ADDED ON 01/01/2013
                                        End If
                                        With com
                                            .CommandType = CommandType.Text
                                            .CommandText = strAdd
                                            .Connection = cnSND
                                            .Transaction = dt
                                        End With
                                        com.ExecuteNonQuery()

                                        ' The four limit values go into the SQL text as numbers,
                                        ' not as parameters. A value above 0 passes through Val,
                                        ' and anything else becomes 0. A credit limit of "1500.50"
                                        ' is written as 1500.5, and "-10" as 0. Text that cannot
                                        ' be compared as a number throws, and everything rolls
                                        ' back.
                                        strAdd = "UPDATE SndAccountLimit SET "
                                        strAdd = strAdd & " CUST_TYPE_ID=@CUST_TYPE_ID, "
                                        strAdd = strAdd & " CUST_CREDIT_LIMIT= " & IIf(.rows(Lob).Item("CUST_CREDIT_LIMIT") > 0, Val(.rows(Lob).Item("CUST_CREDIT_LIMIT")), 0) & ","
                                        strAdd = strAdd & " CUST_MIN_DESP_LIMIT =" & IIf(.rows(Lob).Item("CUST_MIN_DESP_LIMIT") > 0, Val(.rows(Lob).Item("CUST_MIN_DESP_LIMIT")), 0) & ","
                                        strAdd = strAdd & " CUST_MAX_INV_LIMIT = " & IIf(.rows(Lob).Item("CUST_MAX_DESP_LIMIT") > 0, Val(.rows(Lob).Item("CUST_MAX_DESP_LIMIT")), 0) & ","
                                        strAdd = strAdd & " CUST_CREDIT_DAYS = " & IIf(.rows(Lob).Item("CUST_CREDIT_DAYS") > 0, Val(.rows(Lob).Item("CUST_CREDIT_DAYS")), 0) & ","
                                        strAdd = strAdd & " CUST_MKTH_ANAL_ID=@CUST_MKTH_ANAL_ID,"
                                        strAdd = strAdd & " ISACTIVE=@ISACTIVE,"
                                        strAdd = strAdd & " TRANSPORTER_ID =@TRANSPORTER_ID,"
                                        strAdd = strAdd & " BANK_ACC_ID =@BANK_ACC_ID"

                                        strAdd = strAdd & " WHERE ACC_ID=@ACC_ID "
                                        strAdd = strAdd & " AND LOC_ID=@LOC_ID "
                                        strAdd = strAdd & " AND COM_ID=@COM_ID AND LOB_ID=@LOB_ID "

                                        com.Parameters.Clear()
                                        ' CUST_TYPE_ID comes from the location row, so every line
                                        ' of business of the account gets the same type.
                                        com.Parameters.AddWithValue("@CUST_TYPE_ID", dsLocDtls.Tables("Loc").Rows(intLoc).Item("CUSTTYPE_ID"))
                                        ' An empty marketing-analysis id is stored as NULL.
                                        com.Parameters.AddWithValue("@CUST_MKTH_ANAL_ID", IIf(.rows(Lob).Item("CUST_MKTH_ANAL_ID") <> "", .rows(Lob).Item("CUST_MKTH_ANAL_ID"), DBNull.Value))
                                        ' ISACTIVE is written from the team row's ACTIVE column as
                                        ' given, with no default applied here.
                                        com.Parameters.AddWithValue("@ISACTIVE", .rows(Lob).Item("ACTIVE"))
                                        ' An empty TRANSPORTER_ID is stored as NULL; any other
                                        ' value is trimmed first.
                                        com.Parameters.AddWithValue("@TRANSPORTER_ID", IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("TRANSPORTER_ID") <> "", Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("TRANSPORTER_ID")), DBNull.Value))
                                        ' BANK_ACC_ID becomes NULL only when the row holds the
                                        ' literal text "NULL". An empty string is stored as ''.
                                        com.Parameters.AddWithValue("@BANK_ACC_ID", IIf(dsLocDtls.Tables("Loc").Rows(intLoc).Item("BANK_ACC_ID") <> "NULL", Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("BANK_ACC_ID")), DBNull.Value))
                                        com.Parameters.AddWithValue("@ACC_ID", Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("ACC_ID")))
                                        com.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(intLoc).Item("LOC_ID")))
                                        com.Parameters.AddWithValue("@COM_ID", ds.Tables(0).Rows(intS).Item("COM_ID"))
                                        ' The limit row is identified by account, location,
                                        ' company and Lob_Id, so each team row updates only its
                                        ' own line of business.
                                        com.Parameters.AddWithValue("@LOB_ID", .Rows(Lob).Item("Lob_Id"))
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
            ' One commit covers every statement run on dt across all locations and companies.
            dt.Commit()
            ' This message is reached only on success; a failure leaves through the throw below.
            strMsg = "Customer Code " & strCustomerCode & " Updated."
        Catch ex As Exception
            ' This text is not returned, because setting objException makes the method throw after
            ' cleanup.
            strMsg = "ERROR : " & ex.Message
            ' dt is still Nothing if BeginTransaction itself failed, so there is nothing to roll
            ' back.
            If Not dt Is Nothing Then
                dt.Rollback()
            End If
            objException = ex
        Finally
            ' Closes the connection whether the transaction was committed or rolled back.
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
            ' Wrapped like the other methods: the original message, the class name and the name of
            ' the method that failed.
            Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        Return strMsg
    End Function
    'END: Update Data from SND web to Standard 
#End Region

End Class
