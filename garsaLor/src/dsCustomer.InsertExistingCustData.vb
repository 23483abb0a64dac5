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
        ' j walks the company rows returned for the location, and iCount is declared but not read
        ' by any statement here.
        Dim j, iCount As Integer

        Dim strSQLQuery, strMsg As String
        Dim sCurrDate, strAccID, strBill_To As String
        ' The login date is read from the first Loc row, not from row iLoc. It becomes the
        ' START_DATE of every SndAccounts row this call writes, whichever location is being
        ' processed.
        Dim dtCurrDate As Date = CDate(dsLocDtls.Tables("Loc").Rows(0).Item("LOGIN_DATE"))
        Dim myCMD As New SqlClient.SqlCommand
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        Dim mydataset As dsMiscelleanous = New dsMiscelleanous()
        ' The caught exception is parked here instead of being thrown from the Catch, so the local
        ' references can be released first and the exception rethrown afterwards.
        Dim MyException As Exception
        Dim iRow As Integer
        Try
            ' The call gets the column ACC_ID, the table SndAccounts and a prefix of "D" plus the
            ' first letter of the trimmed account name. strAccID is only read after this call, as
            ' ACC_ID / SND_ACC_ID in every row inserted below. So the same generated id ties
            ' together the customer-location row and all per-company account, address and limit
            ' rows.
            mGenerateID(strAccID, "ACC_ID", "SndAccounts", "D" & Left(Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("ACC_NAME")), 1), _
                        10, 0, conn, sqltrans)

            ' The address data for a location is a table named after that location's LOC_ID, and
            ' only its first row is used. Every later block reads the same row.
            With dsAddress.Tables.Item(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")).Rows(0)
                ' If both BBILL_TO and DBILL_TO are "Y", the ElseIf is not reached and "B" wins.
                ' If neither is "Y", strBill_To stays unset until the address block inside the
                ' company loop changes it.
                If .Item("BBILL_TO") = "Y" Then
                    strBill_To = "B"
                ElseIf .Item("DBILL_TO") = "Y" Then
                    strBill_To = "D"
                End If
            End With

            ' This clears out any earlier "Company" table, so Fill below builds the table only
            ' from this query's rows.
            If dsCompany.Tables.Contains("Company") Then dsCompany.Tables.Remove("Company")
            ' Each SndHoLocation row for the location supplies one COM_ID. The loop further down
            ' writes a full set of account rows per company.
            strSQLQuery = "select COM_ID from SndHoLocation where loc_id = @LocId "

            With myCMD

                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = conn
                ' SqlClient requires a command on a connection with a pending local transaction to
                ' carry that transaction. The same rule applies to every later statement, which is
                ' why each ExecuteNonQuery block sets it again.
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocId", Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")))
                myDataAdapter.SelectCommand = myCMD
                ' Fill goes through the adapter's SelectCommand, so it runs inside sqltrans on
                ' conn, as set above.
                myDataAdapter.Fill(dsCompany, "Company")
            End With

            ' strLoc is the LocationID in comLocMstr that matches this location's LOC_ID. It is
            ' written as LocationID in ComCustomerloc.
            Dim strLoc As String
            myCMD.CommandText = "SELECT LocationID " & _
                                " FROM comLocMstr " & _
                                "WHERE SND_LOC_ID=@LocId"
            myCMD.Parameters.Clear()
            myCMD.Parameters.AddWithValue("@LocId", dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID"))
            ' If no comLocMstr row matches, ExecuteScalar returns Nothing and ToString throws.
            ' Control then goes to the Catch, which rolls back the whole transaction.
            strLoc = myCMD.ExecuteScalar.ToString

            ' The ComCustomerloc row is written once per call, before and outside the company
            ' loop, and it uses only the billing-side (B-prefixed) address columns. CustomerID is
            ' the caller's AccountID and SND_ACC_ID is the generated id, so this row links the
            ' existing customer to the new account.
            With dsAddress.Tables.Item(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")).Rows(0)
                strSQLQuery = "INSERT INTO ComCustomerloc (CustomerID,LocationID,SND_ACC_ID"
                strSQLQuery = strSQLQuery & ",Address1,Address2,Address3,City,State,Country,Phone,Fax,Email,PIN,LST,CST,DLNO1,DLNO2,DLNO3,PANo,CentralExNo,CEDiv,Range) VALUES( "
                strSQLQuery = strSQLQuery & "@CustomerID,"
                strSQLQuery = strSQLQuery & "@LocationID,"
                strSQLQuery = strSQLQuery & "@SND_ACC_ID,"
                strSQLQuery = strSQLQuery & "@Address1,"
                ' Address3 gets a literal '-', not a parameter.
                strSQLQuery = strSQLQuery & "@Address2,'-',"
                strSQLQuery = strSQLQuery & "@City,"
                ' Country gets a literal '-' as well.
                strSQLQuery = strSQLQuery & "@State,'-',"
                strSQLQuery = strSQLQuery & "@Phone,"
                strSQLQuery = strSQLQuery & "@Fax,"
                strSQLQuery = strSQLQuery & "@Email,"


                strSQLQuery = strSQLQuery & "@PIN,"
                strSQLQuery = strSQLQuery & "@LST,"
                strSQLQuery = strSQLQuery & "@CST,"

                strSQLQuery = strSQLQuery & "@DLNO1,"
                strSQLQuery = strSQLQuery & "@DLNO2,"
                strSQLQuery = strSQLQuery & "@DLNO3,"

                strSQLQuery = strSQLQuery & "@PANo,"
                strSQLQuery = strSQLQuery & "@CentralExNo,"
                strSQLQuery = strSQLQuery & "@CEDiv,"
                strSQLQuery = strSQLQuery & "@Range)"

                ' The command object is reused for every statement, so the parameters must be
                ' cleared before each new set is added. Otherwise the names would collide with the
                ' previous statement's values.
                myCMD.Parameters.Clear()
                myCMD.Parameters.AddWithValue("@CustomerID", AccountID)
                myCMD.Parameters.AddWithValue("@LocationID", strLoc)
                myCMD.Parameters.AddWithValue("@SND_ACC_ID", strAccID)
                ' Throughout this method an empty string in a source column is sent as DBNull, so
                ' the database stores NULL instead of an empty value. For example, BADD1 = ""
                ' gives NULL, and BADD1 = "12 Main Rd" is sent as is.
                myCMD.Parameters.AddWithValue("@Address1", IIf(.Item("BADD1") <> "", .Item("BADD1"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@Address2", IIf(.Item("BADD2") <> "", .Item("BADD2"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@City", IIf(.Item("BCITY") <> "", .Item("BCITY"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@State", IIf(.Item("BSTATE_ID") <> "", .Item("BSTATE_ID"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@Phone", IIf(.Item("BTEL_NO") <> "", .Item("BTEL_NO"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@Fax", IIf(.Item("BFAX_NO") <> "", .Item("BFAX_NO"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@Email", IIf(.Item("BEMAIL") <> "", .Item("BEMAIL"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@PIN", IIf(.Item("BPIN") <> "", .Item("BPIN"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@LST", IIf(.Item("LST") <> "", .Item("LST"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@CST", IIf(.Item("CST") <> "", .Item("CST"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@DLNO1", IIf(.Item("DLN") <> "", .Item("DLN"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@DLNO2", IIf(.Item("DLN1") <> "", .Item("DLN1"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@DLNO3", IIf(.Item("DLN2") <> "", .Item("DLN2"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@PANo", IIf(.Item("PAN_NO") <> "", .Item("PAN_NO"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@CentralExNo", IIf(.Item("CE_NO") <> "", .Item("CE_NO"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@CEDiv", IIf(.Item("CE_DIVISION") <> "", .Item("CE_DIVISION"), DBNull.Value))
                myCMD.Parameters.AddWithValue("@Range", IIf(.Item("RANGE") <> "", .Item("RANGE"), DBNull.Value))


                With myCMD
                    .CommandType = CommandType.Text
                    .CommandText = strSQLQuery
                    .Connection = conn
                    .Transaction = sqltrans
                    .ExecuteNonQuery()
                End With

            End With

            ' When SndHoLocation has no row for the location, this loop body never runs. Only the
            ' ComCustomerloc row is then written.
            For j = 0 To dsCompany.Tables(0).Rows.Count - 1
                'inserting into accounts

                With dsAddress.Tables.Item(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")).Rows(0)

                    ' The SQL text is rebuilt from scratch each iteration because the sub-type
                    ' choice below can change which tail the statement ends with.
                    strSQLQuery = Space$(5)
                    strSQLQuery = ""
                    strSQLQuery = "INSERT INTO SndAccounts (LOC_ID,COM_ID,ACC_ID, ACC_CODE, ACC_NAME, ACC_TYPE,START_DATE, OP_BAL,OL_BAL, ACC_ADDR_ID, LST, CST, DLN, TAX_BASE, PAN_NO, CE_NO, CE_DIVISION, RANGE,CHEQUE_DEPOSIT_PERIOD,LEDGER_POSTING_PERIOD,DLN1,LST_VALID_UPTO,CST_VALID_UPTO,DLN_VALID_UPTO,DLN1_VALID_UPTO,DLN2_VALID_UPTO,DLN2,ISCREDIT,CASH_DISC,TRADE_DISC,ISTAX_DISC,SP_DISC,CUST_SUB_TYPE) VALUES("

                    strSQLQuery = strSQLQuery & "@LOC_ID,"
                    strSQLQuery = strSQLQuery & "@COM_ID,"
                    strSQLQuery = strSQLQuery & "@ACC_ID,"

                    strSQLQuery = strSQLQuery & "@ACC_CODE,"

                    strSQLQuery = strSQLQuery & "@ACC_NAME,"
                    ' ACC_TYPE is the literal 'D'. START_DATE is put into the SQL text as a quoted
                    ' string built by DateInDBFormat, not passed as a parameter. The two zeros
                    ' that follow are OP_BAL and OL_BAL.
                    strSQLQuery = strSQLQuery & "'D','" & DateInDBFormat(dtCurrDate, False) & "',"
                    strSQLQuery = strSQLQuery & "0,"
                    strSQLQuery = strSQLQuery & "0,"
                    strSQLQuery = strSQLQuery & "@ACC_ADDR_ID,"

                    strSQLQuery = strSQLQuery & "@LST,"
                    strSQLQuery = strSQLQuery & "@CST,"

                    strSQLQuery = strSQLQuery & "@DLN,"

                    strSQLQuery = strSQLQuery & "@TAX_BASE,"

                    strSQLQuery = strSQLQuery & "@PAN_NO,"

                    strSQLQuery = strSQLQuery & "@CE_NO,"
                    strSQLQuery = strSQLQuery & "@CE_DIVISION,"

                    strSQLQuery = strSQLQuery & "@RANGE,"

                    strSQLQuery = strSQLQuery & "@CHEQUE_DEPOSIT_PERIOD,"
                    strSQLQuery = strSQLQuery & "@LEDGER_POSTING_PERIOD,"
                    strSQLQuery = strSQLQuery & "@DLN1,"

                    strSQLQuery = strSQLQuery & "@LST_VALID_UPTO,"
                    strSQLQuery = strSQLQuery & "@CST_VALID_UPTO,"
                    strSQLQuery = strSQLQuery & "@DLN_VALID_UPTO,"
                    strSQLQuery = strSQLQuery & "@DLN1_VALID_UPTO,"
                    strSQLQuery = strSQLQuery & "@DLN2_VALID_UPTO,"

                    ' The 0 after @DLN2 is the literal ISCREDIT value.
                    strSQLQuery = strSQLQuery & "@DLN2,0, "

                    strSQLQuery = strSQLQuery & "@CASH_DISC,"
                    strSQLQuery = strSQLQuery & "@TRADE_DISC,"
                    strSQLQuery = strSQLQuery & "@ISTAX_DISC,"
                    strSQLQuery = strSQLQuery & "@SP_DISC,"

                    ' An empty CUST_SUBTYPE_ID puts a literal NULL into the SQL text. In that case
                    ' the @CUST_SUB_TYPE parameter added below is still supplied, but the
                    ' statement does not refer to it.
                    If dsLocDtls.Tables("Loc").Rows(iLoc).Item("CUST_SUBTYPE_ID") = "" Then
                        strSQLQuery = strSQLQuery & " NULL)"
                    Else
                        strSQLQuery = strSQLQuery & "@CUST_SUB_TYPE)"
                    End If

                    myCMD.Parameters.Clear()
                    myCMD.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")))
                    myCMD.Parameters.AddWithValue("@COM_ID", IIf(IsDBNull(dsCompany.Tables(0).Rows(j).Item("COM_ID")), "", dsCompany.Tables(0).Rows(j).Item("COM_ID")))
                    myCMD.Parameters.AddWithValue("@ACC_ID", strAccID)
                    myCMD.Parameters.AddWithValue("@ACC_CODE", dsLocDtls.Tables("Loc").Rows(iLoc).Item("ACC_CODE"))
                    myCMD.Parameters.AddWithValue("@ACC_NAME", dsLocDtls.Tables("Loc").Rows(iLoc).Item("ACC_NAME"))
                    ' strBill_To holds whatever the previous iteration left in it. On the first
                    ' company it comes from the checks at the top of the method, and on later
                    ' companies it reflects the reassignments made after the destination insert.
                    myCMD.Parameters.AddWithValue("@ACC_ADDR_ID", strBill_To)
                    myCMD.Parameters.AddWithValue("@LST", IIf(.Item("LST") <> "", .Item("LST"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@CST", IIf(.Item("CST") <> "", .Item("CST"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@DLN", IIf(.Item("DLN") <> "", .Item("DLN"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@TAX_BASE", IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("TAX_BASE") <> "", dsLocDtls.Tables("Loc").Rows(iLoc).Item("TAX_BASE"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@PAN_NO", IIf(.Item("PAN_NO") <> "", .Item("PAN_NO"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@CE_NO", IIf(.Item("CE_NO") <> "", .Item("CE_NO"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@CE_DIVISION", IIf(.Item("CE_DIVISION") <> "", .Item("CE_DIVISION"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@RANGE", IIf(.Item("RANGE") <> "", .Item("RANGE"), DBNull.Value))
                    ' An empty deposit or clearing period is stored as 0, not NULL, unlike the tax
                    ' and licence columns.
                    myCMD.Parameters.AddWithValue("@CHEQUE_DEPOSIT_PERIOD", IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("DEP_PERIOD") <> "", dsLocDtls.Tables("Loc").Rows(iLoc).Item("DEP_PERIOD"), 0))
                    myCMD.Parameters.AddWithValue("@LEDGER_POSTING_PERIOD", IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("CLR_PERIOD") <> "", dsLocDtls.Tables("Loc").Rows(iLoc).Item("CLR_PERIOD"), 0))
                    myCMD.Parameters.AddWithValue("@DLN1", IIf(.Item("DLN1") <> "", .Item("DLN1"), DBNull.Value))
                    ' Each validity date goes through DateInDBFormatFromDDMMYYYY. If the result
                    ' trims to the text NULL, DBNull is sent. Otherwise the single quotes are
                    ' stripped from the result, so the bare date text is passed as the parameter
                    ' value.
                    myCMD.Parameters.AddWithValue("@LST_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("LST_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("LST_VALID")), "'", "")))
                    myCMD.Parameters.AddWithValue("@CST_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("CST_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("CST_VALID")), "'", "")))
                    myCMD.Parameters.AddWithValue("@DLN_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("DLN_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("DLN_VALID")), "'", "")))
                    myCMD.Parameters.AddWithValue("@DLN1_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("DLN1_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("DLN1_VALID")), "'", "")))
                    myCMD.Parameters.AddWithValue("@DLN2_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.Item("DLN2_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.Item("DLN2_VALID")), "'", "")))
                    myCMD.Parameters.AddWithValue("@DLN2", IIf(.Item("DLN2") <> "", .Item("DLN2"), DBNull.Value))
                    ' The four discount values are passed from the Loc row unchanged, with no
                    ' empty-to-NULL mapping.
                    myCMD.Parameters.AddWithValue("@CASH_DISC", dsLocDtls.Tables("Loc").Rows(iLoc).Item("CASH_DISC"))
                    myCMD.Parameters.AddWithValue("@TRADE_DISC", dsLocDtls.Tables("Loc").Rows(iLoc).Item("TRADE_DISC"))
                    myCMD.Parameters.AddWithValue("@ISTAX_DISC", dsLocDtls.Tables("Loc").Rows(iLoc).Item("TAX_DISC"))
                    myCMD.Parameters.AddWithValue("@SP_DISC", dsLocDtls.Tables("Loc").Rows(iLoc).Item("SP_DISC"))
                    myCMD.Parameters.AddWithValue("@CUST_SUB_TYPE", dsLocDtls.Tables("Loc").Rows(iLoc).Item("CUST_SUBTYPE_ID"))

                    With myCMD
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = conn
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With

                    'Insert destination address
                    If (.Item("DBILL_TO") = "Y") = True Then strBill_To = "D"

                    ' This is the destination address row, with ACC_ADDR_ID fixed to 'D' and
                    ' values taken from the D-prefixed columns of the address row.
                    strSQLQuery = Space$(5)
                    strSQLQuery = "INSERT INTO SndAccountsAddress (LOC_ID,COM_ID, ACC_ID, ACC_ADDR_ID, PERSON, ADD1, ADD2, CITY, STATE_ID,PIN, TEL_NO, FAX_NO, EMAIL_ID, URL) VALUES("

                    strSQLQuery = strSQLQuery & "@LOC_ID,"
                    strSQLQuery = strSQLQuery & "@COM_ID,"

                    strSQLQuery = strSQLQuery & "@ACC_ID,"
                    strSQLQuery = strSQLQuery & "'D',"

                    strSQLQuery = strSQLQuery & "@PERSON,"
                    strSQLQuery = strSQLQuery & "@ADD1,"
                    strSQLQuery = strSQLQuery & "@ADD2,"

                    strSQLQuery = strSQLQuery & "@CITY,"
                    strSQLQuery = strSQLQuery & "@STATE_ID,"
                    strSQLQuery = strSQLQuery & "@PIN,"
                    strSQLQuery = strSQLQuery & "@TEL_NO,"
                    strSQLQuery = strSQLQuery & "@FAX_NO,"
                    strSQLQuery = strSQLQuery & "@EMAIL_ID,"
                    strSQLQuery = strSQLQuery & "@URL)"

                    ' LOC_ID is trimmed and a null COM_ID is sent as an empty string, matching the
                    ' SndAccounts insert. This keeps the address rows under the same key values as
                    ' their account row.
                    myCMD.Parameters.Clear()
                    myCMD.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")))
                    myCMD.Parameters.AddWithValue("@COM_ID", IIf(IsDBNull(dsCompany.Tables(0).Rows(j).Item("COM_ID")), "", dsCompany.Tables(0).Rows(j).Item("COM_ID")))
                    myCMD.Parameters.AddWithValue("@ACC_ID", strAccID)
                    myCMD.Parameters.AddWithValue("@PERSON", IIf(.Item("DPERSON") <> "", .Item("DPERSON"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@ADD1", IIf(.Item("DADD1") <> "", .Item("DADD1"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@ADD2", IIf(.Item("DADD2") <> "", .Item("DADD2"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@CITY", IIf(.Item("DCITY") <> "", .Item("DCITY"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@STATE_ID", IIf(.Item("DSTATE_ID") <> "", .Item("DSTATE_ID"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@PIN", IIf(.Item("DPIN") <> "", .Item("DPIN"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@TEL_NO", IIf(.Item("DTEL_NO") <> "", .Item("DTEL_NO"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@FAX_NO", IIf(.Item("DFAX_NO") <> "", .Item("DFAX_NO"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@EMAIL_ID", IIf(.Item("DEMAIL") <> "", .Item("DEMAIL"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@URL", IIf(.Item("DURL") <> "", .Item("DURL"), DBNull.Value))

                    With myCMD
                        .CommandType = CommandType.Text
                        .CommandText = strSQLQuery
                        .Connection = conn
                        .Transaction = sqltrans
                        .ExecuteNonQuery()
                    End With


                    ' When both flags are "N", this writes "Y" into BBILL_TO of the caller's
                    ' address row. The change lasts for the remaining company iterations and stays
                    ' in dsAddress after the method returns.
                    If .Item("BBILL_TO") = "N" And .Item("DBILL_TO") = "N" Then .Item("BBILL_TO") = "Y"
                    ' strBill_To becomes "B" only if BBILL_TO is still "N" here, which after the
                    ' line above means DBILL_TO was not "N". For example, with BBILL_TO "N" and
                    ' DBILL_TO "Y", the value goes from "D" to "B", and the next company's
                    ' SndAccounts row receives "B".
                    If .Item("BBILL_TO") = "N" Then strBill_To = "B"
                    'Insert billing address

                    strSQLQuery = Space$(5)
                    ' This is the billing address row, with ACC_ADDR_ID fixed to 'B' and values
                    ' from the B-prefixed columns. So every company gets both a 'D' and a 'B'
                    ' address row, whatever the flags say.
                    strSQLQuery = "INSERT INTO SndAccountsAddress (LOC_ID,COM_ID, ACC_ID, ACC_ADDR_ID, PERSON, ADD1, ADD2, CITY, STATE_ID,PIN, TEL_NO, FAX_NO, EMAIL_ID, URL) VALUES("


                    strSQLQuery = strSQLQuery & "@LOC_ID,"

                    strSQLQuery = strSQLQuery & "@COM_ID,"
                    strSQLQuery = strSQLQuery & "@ACC_ID,"
                    strSQLQuery = strSQLQuery & "'B',"
                    strSQLQuery = strSQLQuery & "@PERSON,"
                    strSQLQuery = strSQLQuery & "@ADD1,"
                    strSQLQuery = strSQLQuery & "@ADD2,"

                    strSQLQuery = strSQLQuery & "@CITY,"
                    strSQLQuery = strSQLQuery & "@STATE_ID,"
                    strSQLQuery = strSQLQuery & "@PIN,"
                    strSQLQuery = strSQLQuery & "@TEL_NO,"
                    strSQLQuery = strSQLQuery & "@FAX_NO,"
                    strSQLQuery = strSQLQuery & "@EMAIL_ID,"
                    strSQLQuery = strSQLQuery & "@URL)"

                    myCMD.Parameters.Clear()
                    myCMD.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")))
                    myCMD.Parameters.AddWithValue("@COM_ID", IIf(IsDBNull(dsCompany.Tables(0).Rows(j).Item("COM_ID")), "", dsCompany.Tables(0).Rows(j).Item("COM_ID")))
                    myCMD.Parameters.AddWithValue("@ACC_ID", strAccID)
                    myCMD.Parameters.AddWithValue("@PERSON", IIf(.Item("BPERSON") <> "", .Item("BPERSON"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@ADD1", IIf(.Item("BADD1") <> "", .Item("BADD1"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@ADD2", IIf(.Item("BADD2") <> "", .Item("BADD2"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@CITY", IIf(.Item("BCITY") <> "", .Item("BCITY"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@STATE_ID", IIf(.Item("BSTATE_ID") <> "", .Item("BSTATE_ID"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@PIN", IIf(.Item("BPIN") <> "", .Item("BPIN"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@TEL_NO", IIf(.Item("BTEL_NO") <> "", .Item("BTEL_NO"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@FAX_NO", IIf(.Item("BFAX_NO") <> "", .Item("BFAX_NO"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@EMAIL_ID", IIf(.Item("BEMAIL") <> "", .Item("BEMAIL"), DBNull.Value))
                    myCMD.Parameters.AddWithValue("@URL", IIf(.Item("BURL") <> "", .Item("BURL"), DBNull.Value))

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
                    ' Team rows come from the table named "Team" plus the LOC_ID. Each qualifying
                    ' row adds one SndAccountLimit row per company.
                    For iRow = 0 To .Rows.Count - 1
                        ' AndAlso stops the check when Lob_Id is DBNull, so the empty-string
                        ' comparison is never made against a null value. Rows without a line of
                        ' business write nothing.
                        If Not IsDBNull(.Rows(iRow).Item("Lob_Id")) AndAlso .Rows(iRow).Item("Lob_Id") <> "" Then

                            strSQLQuery = "INSERT INTO SndAccountLimit (LOC_ID,COM_ID,ACC_ID, LOB_ID, CUST_TYPE_ID, CUST_CREDIT_LIMIT, CUST_MIN_DESP_LIMIT, CUST_MAX_INV_LIMIT, CUST_CREDIT_DAYS, CUST_MKTH_ANAL_ID, OCTROI,OVERDUE_INTEREST ,CQ_DD ,OP_BAL,OL_BAL,ISACTIVE,TRANSPORTER_ID,BANK_ACC_ID) VALUES("


                            strSQLQuery = strSQLQuery & "@LOC_ID,"


                            strSQLQuery = strSQLQuery & "@COM_ID,"


                            strSQLQuery = strSQLQuery & "@ACC_ID,"

                            strSQLQuery = strSQLQuery & "@LOB_ID,"
                            strSQLQuery = strSQLQuery & "@CUST_TYPE_ID,"
                            ' The four limit and day values are put directly into the SQL text as
                            ' numbers, not as parameters. Any value not above 0 becomes 0. For
                            ' example, a credit limit of "5000" gives "5000," and "-10" gives
                            ' "0,". IIf evaluates both branches, so Val runs either way.
                            strSQLQuery = strSQLQuery & IIf(.Rows(iRow).Item("CUST_CREDIT_LIMIT") > 0, Val(.Rows(iRow).Item("CUST_CREDIT_LIMIT")), 0) & ","

                            strSQLQuery = strSQLQuery & IIf(.Rows(iRow).Item("CUST_MIN_DESP_LIMIT") > 0, Val(.Rows(iRow).Item("CUST_MIN_DESP_LIMIT")), 0) & ","

                            strSQLQuery = strSQLQuery & IIf(.Rows(iRow).Item("CUST_MAX_DESP_LIMIT") > 0, Val(.Rows(iRow).Item("CUST_MAX_DESP_LIMIT")), 0) & ","

                            strSQLQuery = strSQLQuery & IIf(.Rows(iRow).Item("CUST_CREDIT_DAYS") > 0, Val(.Rows(iRow).Item("CUST_CREDIT_DAYS")), 0) & ","
                            ' The two zeros are OCTROI and OVERDUE_INTEREST. The next two literal
                            ' zeros are OP_BAL and OL_BAL.
                            strSQLQuery = strSQLQuery & "@CUST_MKTH_ANAL_ID,0,0,@CQ_DD,"
                            strSQLQuery = strSQLQuery & "0,"
                            strSQLQuery = strSQLQuery & "0,"
                            strSQLQuery = strSQLQuery & "@ISACTIVE,"
                            strSQLQuery = strSQLQuery & "@TRANSPORTER_ID,"
                            strSQLQuery = strSQLQuery & "@BANK_ACC_ID)"

                            myCMD.Parameters.Clear()
                            myCMD.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")))
                            myCMD.Parameters.AddWithValue("@COM_ID", IIf(IsDBNull(dsCompany.Tables(0).Rows(j).Item("COM_ID")), "", dsCompany.Tables(0).Rows(j).Item("COM_ID")))
                            myCMD.Parameters.AddWithValue("@ACC_ID", strAccID)
                            myCMD.Parameters.AddWithValue("@LOB_ID", IIf(IsDBNull(.Rows(iRow).Item("Lob_Id")), "", .Rows(iRow).Item("Lob_Id")))
                            myCMD.Parameters.AddWithValue("@CUST_TYPE_ID", dsLocDtls.Tables("Loc").Rows(iLoc).Item("CUSTTYPE_ID"))
                            myCMD.Parameters.AddWithValue("@CUST_MKTH_ANAL_ID", IIf(.Rows(iRow).Item("CUST_MKTH_ANAL_ID") <> "", .Rows(iRow).Item("CUST_MKTH_ANAL_ID"), DBNull.Value))
                            ' CQ_DD takes payment_mode from the same per-location address row used
                            ' for the address inserts.
                            myCMD.Parameters.AddWithValue("@CQ_DD", dsAddress.Tables.Item(dsLocDtls.Tables("Loc").Rows(iLoc).Item("LOC_ID")).Rows(0).Item("payment_mode"))
                            myCMD.Parameters.AddWithValue("@ISACTIVE", .Rows(iRow).Item("ACTIVE"))
                            ' An empty transporter id is stored as NULL, and a non-empty one is
                            ' trimmed first.
                            myCMD.Parameters.AddWithValue("@TRANSPORTER_ID", IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("TRANSPORTER_ID") <> "", Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("TRANSPORTER_ID")), DBNull.Value))
                            ' The bank account is compared with the text "NULL" instead of an
                            ' empty string. Only that exact text is sent as DBNull, and any other
                            ' value, including "", is trimmed and stored.
                            myCMD.Parameters.AddWithValue("@BANK_ACC_ID", IIf(dsLocDtls.Tables("Loc").Rows(iLoc).Item("BANK_ACC_ID") <> "NULL", Trim(dsLocDtls.Tables("Loc").Rows(iLoc).Item("BANK_ACC_ID")), DBNull.Value))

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
            ' strMsg is set only on this path. A successful run never assigns it, so the method
            ' then returns Nothing, and failure is reported by the exception rethrown below
            ' instead of by the message.
            strMsg = "ERROR : " & ex.Message
            ' The rollback happens on the caller's transaction. After a failure the caller is left
            ' with a transaction that has already been rolled back and must not commit it.
            sqltrans.Rollback()
            MyException = ex
        End Try
        mydataset = Nothing
        dsCompany = Nothing
        myDataAdapter = Nothing


        ' The rethrown ApplicationException carries the original message, this class's type name
        ' and the name of the method where the exception arose. The original exception object
        ' itself is not attached as the inner exception.
        If Not (MyException Is Nothing) Then Throw New System.ApplicationException(MyException.Message & vbCrLf & TypeName(Me) & ":" & MyException.TargetSite.Name)
        MyException = Nothing
        ' On success the caller still owns the open transaction and must commit it for any of the
        ' rows written above to persist.
        Return strMsg

    End Function
End Class
