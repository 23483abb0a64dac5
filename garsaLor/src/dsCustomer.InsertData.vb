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

        ' Any exception caught below is kept here, and after cleanup it is rethrown as an
        ' ApplicationException, so callers get the return string only when the save succeeds.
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
        ' The connection comes from DataBaseAccessSystem and is used for every statement in this
        ' method; the Finally block closes it on both success and failure.
        cnAdmin = dbAccess.dbConnection
        dsmisc = New dsMiscelleanous
        objDataSet = New DataSet()
        Dim sqlCmd As New SqlCommand()
        Dim sqlDataApt As New SqlDataAdapter()
        Try
            ' Opens the single transaction that spans the audit entry, the chart-of-accounts row,
            ' the customer master and every per-location and per-company insert. Nothing is
            ' committed until all loops finish, so a failure anywhere undoes the whole customer.
            sqlTrans = cnAdmin.BeginTransaction
            'Fill Audit Log Table
            Dim dr As DataRow = dsLocDtls.Tables("Loc").Rows(0)
            ' The login date from the first Loc row is used twice: as the audit start date here
            ' and as START_DATE of every SndAccounts row inserted further down.
            dtStartDate = dr("LOGIN_DATE")
            ' The audit writer is handed this method's transaction and connection, so its entry is
            ' part of the same unit of work as the inserts that follow.
            dsmisc.UpdateAuditLog(dr("LOGINLOC_ID"), dr("USER_ID"), dtStartDate, "FrmCustomerMaster", "ADD", strSystemIP, sqlTrans, cnAdmin)
            dr = Nothing
            ' The server generates a GUID that becomes the link key shared by
            ' FACHARTOFACCOUNTS.AccountID, COMCUSTOMERMSTR.CustomerID and every
            ' ComCustomerloc.CustomerID row for this customer.
            sqlCmd.CommandText = "Select newid()"
            sqlCmd.Connection = cnAdmin
            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command carries that transaction, which is why every command setup in
            ' this method assigns sqlTrans again.
            sqlCmd.Transaction = sqlTrans
            strCusAccId = sqlCmd.ExecuteScalar.ToString


            ' Inserting Into FACHARTOFACCOUNTS table

            strDtMsg = "INSERT INTO FACHARTOFACCOUNTS (AccountID,AccountCode,AccountName,ParentCode,"
            strDtMsg = strDtMsg & " Level,Type,SubType,AccountType,isCtrlAccount,isSystem) VALUES( "
            strDtMsg = strDtMsg & "'" & strCusAccId & "',"
            strDtMsg = strDtMsg & "@AccCode,"
            strDtMsg = strDtMsg & "@AccName,"
            ' Fixed values for a customer ledger account: ParentCode, Level and SubType are NULL,
            ' Type is 'C', AccountType is 'CUST', and both flags are '0'.
            strDtMsg = strDtMsg & " NULL,NULL,'C',NULL,'CUST','0','0')"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = strDtMsg
                .Connection = cnAdmin
                .Transaction = sqlTrans
                .Parameters.Clear()
                ' The account code and name come from the first Loc row only, because one
                ' chart-of-accounts row is written per customer, not one per location.
                .Parameters.AddWithValue("@AccCode", dsLocDtls.Tables("Loc").Rows(0).Item("ACC_CODE"))
                .Parameters.AddWithValue("@AccName", dsLocDtls.Tables("Loc").Rows(0).Item("ACC_NAME"))
                .ExecuteNonQuery()
                .Parameters.Clear()
            End With

            ' Each Loc row is one location the customer is opened at. For every row the loop
            ' writes a ComCustomerloc row, and for each company found for that location it writes
            ' SndAccounts, two addresses and the limits. The master row is written only on the
            ' first pass.
            For i = 0 To dsLocDtls.Tables("Loc").Rows.Count - 1
                ' The prefix is "E" plus the first character of the trimmed ACC_NAME, so a name of
                ' " Acme" gives "EA". The value held in strSndAccId after this call is the ACC_ID
                ' or SND_ACC_ID used by every insert for this location.
                mGenerateID(strSndAccId, "ACC_ID", "SndAccounts", "E" & Left(Trim(dsLocDtls.Tables("Loc").Rows(i).Item("ACC_NAME")), 1), 10, 0, _
                                     cnAdmin, sqlTrans)
                'Fetching Billing To option
                With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")).rows(0)
                    ' The billing address wins when both flags are "Y": BBILL_TO "Y" gives "B",
                    ' otherwise DBILL_TO "Y" gives "D". If neither flag is "Y", strBillTo keeps
                    ' whatever value it had before.
                    If .item("BBILL_TO") = "Y" Then
                        strBillTo = "B"
                    ElseIf .item("DBILL_TO") = "Y" Then
                        strBillTo = "D"
                    End If
                End With

                ' The Company table is dropped before each Fill. Without this, Fill would add this
                ' location's rows to the previous location's rows, and the company loop below
                ' would repeat them.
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
                ' The adapter reuses the shared command object, so the SELECT, its @LocId
                ' parameter and the transaction set just above are what it runs. The parameters
                ' are cleared right after, so later statements start without @LocId.
                sqlDataApt.SelectCommand = sqlCmd
                sqlDataApt.Fill(objDataSet, "Company")
                sqlCmd.Parameters.Clear()
                'Fetching Main Account ID from ComParameter Table
                sqlCmd.CommandText = "SELECT ParamValue FROM comParameter WHERE ParamName='gStrMainAccountID'"
                ' This query has no location parameter, yet it runs on every pass. Its value is
                ' used only as AccountID in the master insert on the first pass.
                gStrMainAccountID = sqlCmd.ExecuteScalar.ToString

                ' Translates the location's LOC_ID into the LocationID key of comLocMstr, which
                ' ComCustomerloc needs. @LocId is added again because the parameters were cleared
                ' just before.
                sqlCmd.CommandText = "SELECT LocationID  FROM comLocMstr WHERE SND_LOC_ID=@LocId"
                sqlCmd.Parameters.AddWithValue("@LocId", dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID"))
                strLocationID = sqlCmd.ExecuteScalar.ToString
                sqlCmd.Parameters.Clear()

                With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")).rows(0)
                    'Insert into ComCustomerMstr
                    If i = 0 Then
                        ' The master row is written once, on the first location, with that
                        ' location's billing fields. CustomerShortName reuses ACC_CODE, and
                        ' AccountID takes the value read from comParameter.
                        strDtMsg = "INSERT INTO COMCUSTOMERMSTR "
                        strDtMsg = strDtMsg & " (CustomerID,CustomerCode,CustomerName,CustomerShortName,Address1,Address2,Address3,City,State,Country,Phone,Fax, "
                        strDtMsg = strDtMsg & " Email,Approved,LocImp,CustomerType,AccountCode,PIN,LST,CST,DLNO1,DLNO2,DLNO3,PANo,CentralExNo,CEDiv,Range,AccountID,IEC_NO,HS_NO,AD_CODE,TAN_NO,TIN_NO"
                        strDtMsg = strDtMsg & " ) VALUES( "
                        strDtMsg = strDtMsg & " @CustomerID,@CustomerCode,"
                        strDtMsg = strDtMsg & " @CustomerName,"
                        strDtMsg = strDtMsg & " @CustomerShortName,"
                        strDtMsg = strDtMsg & "@Address1,"
                        ' Address3 is stored as a literal '-' instead of a parameter, here and in
                        ' the ComCustomerloc insert.
                        strDtMsg = strDtMsg & "@Address2,'-',"
                        strDtMsg = strDtMsg & "@City,"
                        strDtMsg = strDtMsg & "@State,"
                        strDtMsg = strDtMsg & "@Country,"
                        strDtMsg = strDtMsg & "@Phone,"
                        strDtMsg = strDtMsg & "@Fax,"
                        ' Approved, LocImp, CustomerType and AccountCode are all filled with the
                        ' literal '-' and are not taken from the input.
                        strDtMsg = strDtMsg & "@Email,'-','-','-','-',"
                        strDtMsg = strDtMsg & "@PIN,"

                        strDtMsg = strDtMsg & "@LST,"
                        strDtMsg = strDtMsg & "@CST,"
                        strDtMsg = strDtMsg & "@DLNO1,"
                        strDtMsg = strDtMsg & "@DLNO2,"
                        strDtMsg = strDtMsg & "@DLNO3,"
                        strDtMsg = strDtMsg & "@PANo,"
                        strDtMsg = strDtMsg & "@CentralExNo,"
                        strDtMsg = strDtMsg & "@CEDiv,"
                        strDtMsg = strDtMsg & "@Range,@AccountID,"
                        strDtMsg = strDtMsg & "@IEC_NO,"
                        strDtMsg = strDtMsg & "@HS_NO,"
                        strDtMsg = strDtMsg & "@AD_CODE,"
                        strDtMsg = strDtMsg & "@TAN_NO,"
                        strDtMsg = strDtMsg & "@TIN_NO"
                        strDtMsg = strDtMsg & ")"
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@CustomerID", strCusAccId)
                        sqlCmd.Parameters.AddWithValue("@CustomerCode", dsLocDtls.Tables("Loc").Rows(i).Item("ACC_CODE"))
                        sqlCmd.Parameters.AddWithValue("@CustomerName", dsLocDtls.Tables("Loc").Rows(i).Item("ACC_NAME"))
                        sqlCmd.Parameters.AddWithValue("@CustomerShortName", dsLocDtls.Tables("Loc").Rows(i).Item("ACC_CODE"))
                        ' Each optional field follows the same rule: an empty string is sent as
                        ' database NULL, and any other value is sent as it stands. A BADD1 of ""
                        ' stores NULL, and "12 Main Rd" stores that text.
                        sqlCmd.Parameters.AddWithValue("@Address1", IIf(.item("BADD1") <> "", .item("BADD1"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@Address2", IIf(.item("BADD2") <> "", .item("BADD2"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@City", IIf(.item("BCITY") <> "", .item("BCITY"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@State", IIf(.item("BSTATE_ID") <> "", .item("BSTATE_ID"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@Country", IIf(.item("BCOUNTRY_ID") <> "", .item("BCOUNTRY_ID"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@Phone", IIf(.item("BTEL_NO") <> "", .item("BTEL_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@Fax", IIf(.item("BFAX_NO") <> "", .item("BFAX_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@Email", IIf(.item("BEMAIL") <> "", .item("BEMAIL"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@PIN", IIf(.item("BPIN") <> "", .item("BPIN"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@LST", IIf(.item("LST") <> "", .item("LST"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@CST", IIf(.item("CST") <> "", .item("CST"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@DLNO1", IIf(.item("DLN") <> "", .item("DLN"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@DLNO2", IIf(.ITEM("DLN1") <> "", .ITEM("DLN1"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@DLNO3", IIf(.ITEM("DLN2") <> "", .ITEM("DLN2"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@PANo", IIf(.ITEM("PAN_NO") <> "", .ITEM("PAN_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@CentralExNo", IIf(.ITEM("CE_NO") <> "", .ITEM("CE_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@CEDiv", IIf(.ITEM("CE_DIVISION") <> "", .ITEM("CE_DIVISION"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@Range", IIf(.ITEM("RANGE") <> "", .ITEM("RANGE"), DBNull.Value))
                        ' The customer master links to the main account read from comParameter,
                        ' not to the new FACHARTOFACCOUNTS row. That row is tied in only through
                        ' the shared GUID in CustomerID.
                        sqlCmd.Parameters.AddWithValue("@AccountID", gStrMainAccountID)
                        sqlCmd.Parameters.AddWithValue("@IEC_NO", IIf(.item("IEC_NO") <> "", .item("IEC_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@HS_NO", IIf(.item("HS_NO") <> "", .item("HS_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@AD_CODE", IIf(.item("AD_CODE") <> "", .item("AD_CODE"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@TAN_NO", IIf(.item("TAN_NO") <> "", .item("TAN_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@TIN_NO", IIf(.item("TIN_NO") <> "", .item("TIN_NO"), DBNull.Value))
                        With sqlCmd
                            .CommandType = CommandType.Text
                            .CommandText = strDtMsg
                            .Connection = cnAdmin
                            .Transaction = sqlTrans
                            .ExecuteNonQuery()
                        End With
                    End If



                    ' One ComCustomerloc row is written per location. It ties the GUID to the
                    ' comLocMstr LocationID and to the account ID generated for this location, and
                    ' it repeats the billing and tax fields of that location's address row.
                    strDtMsg = "INSERT INTO ComCustomerloc (CustomerID,LocationID,SND_ACC_ID,"
                    strDtMsg = strDtMsg & "Address1,Address2,Address3,City,State,Country,Phone,Fax,Email,PIN,LST,CST,DLNO1,DLNO2,DLNO3,PANo,CentralExNo,CEDiv,Range) VALUES( "
                    strDtMsg = strDtMsg & "@CustomerID,"
                    strDtMsg = strDtMsg & "@LocationID,"
                    strDtMsg = strDtMsg & "@SND_ACC_ID,"
                    strDtMsg = strDtMsg & "@Address1,"
                    strDtMsg = strDtMsg & "@Address2,'-',"
                    strDtMsg = strDtMsg & "@City,"
                    strDtMsg = strDtMsg & "@State,"
                    strDtMsg = strDtMsg & "@Country,"
                    strDtMsg = strDtMsg & "@Phone,"
                    strDtMsg = strDtMsg & "@Fax,"
                    strDtMsg = strDtMsg & "@Email,"
                    strDtMsg = strDtMsg & "@PIN,"
                    strDtMsg = strDtMsg & "@LST,"
                    strDtMsg = strDtMsg & "@CST,"
                    strDtMsg = strDtMsg & "@DLNO1,"
                    strDtMsg = strDtMsg & "@DLNO2,"
                    strDtMsg = strDtMsg & "@DLNO3,"
                    strDtMsg = strDtMsg & "@PANo,"
                    strDtMsg = strDtMsg & "@CentralExNo,"
                    strDtMsg = strDtMsg & "@CEDiv,"
                    strDtMsg = strDtMsg & "@Range"
                    strDtMsg = strDtMsg & ")"

                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("@CustomerID", strCusAccId)
                    sqlCmd.Parameters.AddWithValue("@LocationID", strLocationID)
                    sqlCmd.Parameters.AddWithValue("@SND_ACC_ID", strSndAccId)
                    sqlCmd.Parameters.AddWithValue("@Address1", IIf(.item("BADD1") <> "", .item("BADD1"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@Address2", IIf(.item("BADD2") <> "", .item("BADD2"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@City", IIf(.item("BCITY") <> "", .item("BCITY"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@State", IIf(.item("BSTATE_ID") <> "", .item("BSTATE_ID"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@Country", IIf(.item("BCOUNTRY_ID") <> "", .item("BCOUNTRY_ID"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@Phone", IIf(.item("BTEL_NO") <> "", .item("BTEL_NO"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@Fax", IIf(.item("BFAX_NO") <> "", .item("BFAX_NO"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@Email", IIf(.item("BEMAIL") <> "", .item("BEMAIL"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@PIN", IIf(.item("BPIN") <> "", .item("BPIN"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@LST", IIf(.item("LST") <> "", .item("LST"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@CST", IIf(.item("CST") <> "", .item("CST"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@DLNO1", IIf(.item("DLN") <> "", .item("DLN"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@DLNO2", IIf(.ITEM("DLN1") <> "", .ITEM("DLN1"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@DLNO3", IIf(.ITEM("DLN2") <> "", .ITEM("DLN2"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@PANo", IIf(.ITEM("PAN_NO") <> "", .ITEM("PAN_NO"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@CentralExNo", IIf(.ITEM("CE_NO") <> "", .ITEM("CE_NO"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@CEDiv", IIf(.ITEM("CE_DIVISION") <> "", .ITEM("CE_DIVISION"), DBNull.Value))
                    sqlCmd.Parameters.AddWithValue("@Range", IIf(.ITEM("RANGE") <> "", .ITEM("RANGE"), DBNull.Value))
                    With sqlCmd
                        .CommandType = CommandType.Text
                        .CommandText = strDtMsg
                        .Connection = cnAdmin
                        .Transaction = sqlTrans
                        .ExecuteNonQuery()
                    End With
                End With


                ' Objects Tables(0) is the Company table filled above, which is the only table the
                ' DataSet ever holds. Every COM_ID row returned for the location gets its own
                ' SndAccounts row, two address rows and its limit rows. If no rows come back, the
                ' location ends up with only its ComCustomerloc row.
                For j = 0 To objDataSet.Tables(0).Rows.Count - 1
                    With dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")).rows(0)
                        'Inserting into SndAccounts
                        strDtMsg = Space(5)
                        strDtMsg = ""

                        strDtMsg = "INSERT INTO SndAccounts (LOC_ID,COM_ID,ACC_ID, ACC_CODE, ACC_NAME, ACC_TYPE,START_DATE, OP_BAL,OL_BAL, ACC_ADDR_ID, LST, CST, DLN, TAX_BASE, PAN_NO, CE_NO, CE_DIVISION, RANGE,CHEQUE_DEPOSIT_PERIOD,LEDGER_POSTING_PERIOD,DLN1,LST_VALID_UPTO,CST_VALID_UPTO,DLN_VALID_UPTO,DLN1_VALID_UPTO,DLN2_VALID_UPTO,DLN2,ISCREDIT,CASH_DISC,TRADE_DISC,ISTAX_DISC,SP_DISC,CUST_SUB_TYPE,IEC_NO,HS_NO,AD_CODE,TAN_NO,TIN_NO) VALUES("
                        strDtMsg = strDtMsg & "@LOC_ID,"
                        strDtMsg = strDtMsg & "@COM_ID,"
                        strDtMsg = strDtMsg & "@ACC_ID,"
                        strDtMsg = strDtMsg & "@ACC_CODE,"
                        strDtMsg = strDtMsg & "@ACC_NAME,"
                        ' ACC_TYPE is the literal 'D'. START_DATE is spliced into the SQL as text
                        ' from DateInDBFormat and is not sent as a parameter. The two zeros that
                        ' follow set OP_BAL and OL_BAL to zero.
                        strDtMsg = strDtMsg & "'D'," & DateInDBFormat(dtStartDate, True) & ","
                        strDtMsg = strDtMsg & "0,"
                        strDtMsg = strDtMsg & "0,"
                        strDtMsg = strDtMsg & "@ACC_ADDR_ID,"
                        strDtMsg = strDtMsg & "@LST,"
                        strDtMsg = strDtMsg & "@CST,"
                        strDtMsg = strDtMsg & "@DLN,"
                        strDtMsg = strDtMsg & "@TAX_BASE,"
                        strDtMsg = strDtMsg & "@PAN_NO,"
                        strDtMsg = strDtMsg & "@CE_NO,"
                        strDtMsg = strDtMsg & "@CE_DIVISION,"
                        strDtMsg = strDtMsg & "@RANGE,"
                        strDtMsg = strDtMsg & "@CHEQUE_DEPOSIT_PERIOD,"
                        strDtMsg = strDtMsg & "@LEDGER_POSTING_PERIOD,"
                        strDtMsg = strDtMsg & "@DLN1,"
                        strDtMsg = strDtMsg & "@LST_VALID_UPTO,"
                        strDtMsg = strDtMsg & "@CST_VALID_UPTO,"
                        strDtMsg = strDtMsg & "@DLN_VALID_UPTO,"
                        strDtMsg = strDtMsg & "@DLN1_VALID_UPTO,"
                        strDtMsg = strDtMsg & "@DLN2_VALID_UPTO,"
                        ' The 0 after @DLN2 sets ISCREDIT to zero for every new account.
                        strDtMsg = strDtMsg & "@DLN2,0, "
                        strDtMsg = strDtMsg & "@CASH_DISC,"
                        strDtMsg = strDtMsg & "@TRADE_DISC,"
                        strDtMsg = strDtMsg & "@ISTAX_DISC,"
                        strDtMsg = strDtMsg & "@SP_DISC,"
                        ' An empty CUST_SUBTYPE_ID writes a literal NULL into the SQL. The
                        ' @CUST_SUB_TYPE parameter is still added below, but in that case the
                        ' statement never references it.
                        If dsLocDtls.Tables("Loc").Rows(i).Item("CUST_SUBTYPE_ID") = "" Then
                            strDtMsg = strDtMsg & " NULL,"
                        Else
                            strDtMsg = strDtMsg & "@CUST_SUB_TYPE,"
                        End If


                        strDtMsg = strDtMsg & "@IEC_NO,"
                        strDtMsg = strDtMsg & "@HS_NO,"
                        strDtMsg = strDtMsg & "@AD_CODE,"
                        strDtMsg = strDtMsg & "@TAN_NO,"
                        strDtMsg = strDtMsg & "@TIN_NO"


                        strDtMsg = strDtMsg & ")"

                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")))
                        ' When the company row has a DBNull COM_ID, an empty string is sent
                        ' instead of NULL. The same substitution is repeated for both address
                        ' inserts and for the limit insert.
                        sqlCmd.Parameters.AddWithValue("@COM_ID", IIf(IsDBNull(objDataSet.Tables(0).Rows(j).Item("COM_ID")), "", objDataSet.Tables(0).Rows(j).Item("COM_ID")))
                        sqlCmd.Parameters.AddWithValue("@ACC_ID", strSndAccId)
                        sqlCmd.Parameters.AddWithValue("@ACC_CODE", dsLocDtls.Tables("Loc").Rows(i).Item("ACC_CODE"))
                        sqlCmd.Parameters.AddWithValue("@ACC_NAME", dsLocDtls.Tables("Loc").Rows(i).Item("ACC_NAME"))
                        ' ACC_ADDR_ID holds the bill-to letter chosen earlier. On later company
                        ' rows it may already have been changed by the address logic further down
                        ' in this loop.
                        sqlCmd.Parameters.AddWithValue("@ACC_ADDR_ID", strBillTo)
                        sqlCmd.Parameters.AddWithValue("@LST", IIf(.item("LST") <> "", .item("LST"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@CST", IIf(.item("CST") <> "", .item("CST"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@DLN", IIf(.item("DLN") <> "", .item("DLN"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@TAX_BASE", IIf(dsLocDtls.Tables("Loc").Rows(i).Item("TAX_BASE") <> "", dsLocDtls.Tables("Loc").Rows(i).Item("TAX_BASE"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@PAN_NO", IIf(.ITEM("PAN_NO") <> "", .ITEM("PAN_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@CE_NO", IIf(.ITEM("CE_NO") <> "", .ITEM("CE_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@CE_DIVISION", IIf(.ITEM("CE_DIVISION") <> "", .ITEM("CE_DIVISION"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@RANGE", IIf(.ITEM("RANGE") <> "", .ITEM("RANGE"), DBNull.Value))
                        ' The two period fields default to 0, not NULL, when they are empty. A
                        ' DEP_PERIOD of "" stores 0, and "30" stores "30".
                        sqlCmd.Parameters.AddWithValue("@CHEQUE_DEPOSIT_PERIOD", IIf(dsLocDtls.Tables("Loc").Rows(i).Item("DEP_PERIOD") <> "", dsLocDtls.Tables("Loc").Rows(i).Item("DEP_PERIOD"), 0))
                        sqlCmd.Parameters.AddWithValue("@LEDGER_POSTING_PERIOD", IIf(dsLocDtls.Tables("Loc").Rows(i).Item("CLR_PERIOD") <> "", dsLocDtls.Tables("Loc").Rows(i).Item("CLR_PERIOD"), 0))
                        sqlCmd.Parameters.AddWithValue("@DLN1", IIf(.ITEM("DLN1") <> "", .ITEM("DLN1"), DBNull.Value))
                        ' The helper's result is trimmed and compared with the text "NULL" to send
                        ' DBNull.Value. Any other result has its single quotes removed so it can
                        ' go in as a plain parameter value. The same pattern is used for all five
                        ' validity dates.
                        sqlCmd.Parameters.AddWithValue("@LST_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.ITEM("LST_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.ITEM("LST_VALID")), "'", "")))
                        sqlCmd.Parameters.AddWithValue("@CST_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.ITEM("CST_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.ITEM("CST_VALID")), "'", "")))
                        sqlCmd.Parameters.AddWithValue("@DLN_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.ITEM("DLN_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.ITEM("DLN_VALID")), "'", "")))
                        sqlCmd.Parameters.AddWithValue("@DLN1_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.ITEM("DLN1_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.ITEM("DLN1_VALID")), "'", "")))
                        sqlCmd.Parameters.AddWithValue("@DLN2_VALID_UPTO", IIf(Trim(DateInDBFormatFromDDMMYYYY(.ITEM("DLN2_VALID"))) = "NULL", DBNull.Value, Replace(DateInDBFormatFromDDMMYYYY(.ITEM("DLN2_VALID")), "'", "")))
                        sqlCmd.Parameters.AddWithValue("@DLN2", IIf(.ITEM("DLN2") <> "", .ITEM("DLN2"), DBNull.Value))
                        ' The discount values are passed exactly as they appear in the Loc row,
                        ' with no empty-string check, unlike most other fields in this statement.
                        sqlCmd.Parameters.AddWithValue("@CASH_DISC", dsLocDtls.Tables("Loc").Rows(i).Item("CASH_DISC"))
                        sqlCmd.Parameters.AddWithValue("@TRADE_DISC", dsLocDtls.Tables("Loc").Rows(i).Item("TRADE_DISC"))
                        sqlCmd.Parameters.AddWithValue("@ISTAX_DISC", dsLocDtls.Tables("Loc").Rows(i).Item("TAX_DISC"))
                        sqlCmd.Parameters.AddWithValue("@SP_DISC", dsLocDtls.Tables("Loc").Rows(i).Item("SP_DISC"))
                        sqlCmd.Parameters.AddWithValue("@CUST_SUB_TYPE", dsLocDtls.Tables("Loc").Rows(i).Item("CUST_SUBTYPE_ID"))
                        sqlCmd.Parameters.AddWithValue("@IEC_NO", IIf(.item("IEC_NO") <> "", .item("IEC_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@HS_NO", IIf(.item("HS_NO") <> "", .item("HS_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@AD_CODE", IIf(.item("AD_CODE") <> "", .item("AD_CODE"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@TAN_NO", IIf(.item("TAN_NO") <> "", .item("TAN_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@TIN_NO", IIf(.item("TIN_NO") <> "", .item("TIN_NO"), DBNull.Value))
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
                        ' The delivery address ('D') is always inserted, even when every
                        ' D-prefixed field is empty, in which case each empty field is stored as
                        ' NULL.
                        strDtMsg = "INSERT INTO SndAccountsAddress (LOC_ID,COM_ID, ACC_ID, ACC_ADDR_ID, PERSON, ADD1, ADD2, CITY, STATE_ID,COUNTRY_ID,PIN, TEL_NO, FAX_NO, EMAIL_ID, URL) VALUES("
                        strDtMsg = strDtMsg & "@LOC_ID,"
                        strDtMsg = strDtMsg & "@COM_ID,"
                        strDtMsg = strDtMsg & "@ACC_ID,"
                        strDtMsg = strDtMsg & "'D',"
                        strDtMsg = strDtMsg & "@PERSON,"
                        strDtMsg = strDtMsg & "@ADD1,"
                        strDtMsg = strDtMsg & "@ADD2,"
                        strDtMsg = strDtMsg & "@CITY,"
                        strDtMsg = strDtMsg & "@STATE_ID,"
                        strDtMsg = strDtMsg & "@COUNTRY_ID,"
                        strDtMsg = strDtMsg & "@PIN,"
                        strDtMsg = strDtMsg & "@TEL_NO,"
                        strDtMsg = strDtMsg & "@FAX_NO,"
                        strDtMsg = strDtMsg & "@EMAIL_ID,"
                        strDtMsg = strDtMsg & "@URL)"
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")))
                        sqlCmd.Parameters.AddWithValue("@COM_ID", IIf(IsDBNull(objDataSet.Tables(0).Rows(j).Item("COM_ID")), "", objDataSet.Tables(0).Rows(j).Item("COM_ID")))
                        sqlCmd.Parameters.AddWithValue("@ACC_ID", strSndAccId)
                        sqlCmd.Parameters.AddWithValue("@PERSON", IIf(.item("DPERSON") <> "", .item("DPERSON"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@ADD1", IIf(.item("DADD1") <> "", .item("DADD1"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@ADD2", IIf(.item("DADD2") <> "", .item("DADD2"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@CITY", IIf(.item("DCITY") <> "", .item("DCITY"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@STATE_ID", IIf(.item("DSTATE_ID") <> "", .item("DSTATE_ID"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@COUNTRY_ID", IIf(.item("DCOUNTRY_ID") <> "", .item("DCOUNTRY_ID"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@PIN", IIf(.item("DPIN") <> "", .item("DPIN"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@TEL_NO", IIf(.item("DTEL_NO") <> "", .item("DTEL_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@FAX_NO", IIf(.item("DFAX_NO") <> "", .item("DFAX_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@EMAIL_ID", IIf(.item("DEMAIL") <> "", .item("DEMAIL"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@URL", IIf(.item("DURL") <> "", .item("DURL"), DBNull.Value))
                        With sqlCmd
                            .CommandType = CommandType.Text
                            .CommandText = strDtMsg
                            .Connection = cnAdmin
                            .Transaction = sqlTrans
                            .ExecuteNonQuery()
                        End With
                        'Updating Billing Address
                        If .ITEM("BBILL_TO") = "N" And .item("DBILL_TO") = "N" Then
                            ' When neither address is flagged as bill-to, the billing flag is set
                            ' to "Y" directly on the caller's dsAddress row. The change stays in
                            ' place for later company rows and is still there when the method
                            ' returns.
                            .ITEM("BBILL_TO") = "Y"
                        End If
                        ' When the billing flag is still "N" at this point, delivery was the
                        ' flagged address, yet strBillTo is set to "B". For example, BBILL_TO "N"
                        ' with DBILL_TO "Y" gives "D" at first, then "B" here, so a second company
                        ' row would store "B".
                        If .ITEM("BBILL_TO") = "N" Then
                            strBillTo = "B"
                        End If
                        'Updating item billing address


                        strDtMsg = Space(5)
                        ' The billing address ('B') is inserted for every company row, using the
                        ' B-prefixed fields under the same empty-to-NULL rule.
                        strDtMsg = "INSERT INTO SndAccountsAddress (LOC_ID,COM_ID, ACC_ID, ACC_ADDR_ID, PERSON, ADD1, ADD2, CITY, STATE_ID,COUNTRY_ID,PIN, TEL_NO, FAX_NO, EMAIL_ID, URL) VALUES("
                        strDtMsg = strDtMsg & "@LOC_ID,"
                        strDtMsg = strDtMsg & "@COM_ID,"
                        strDtMsg = strDtMsg & "@ACC_ID,"
                        strDtMsg = strDtMsg & "'B',"
                        strDtMsg = strDtMsg & "@PERSON,"
                        strDtMsg = strDtMsg & "@ADD1,"
                        strDtMsg = strDtMsg & "@ADD2,"
                        strDtMsg = strDtMsg & "@CITY,"
                        strDtMsg = strDtMsg & "@STATE_ID,"
                        strDtMsg = strDtMsg & "@COUNTRY_ID,"
                        strDtMsg = strDtMsg & "@PIN,"
                        strDtMsg = strDtMsg & "@TEL_NO,"
                        strDtMsg = strDtMsg & "@FAX_NO,"
                        strDtMsg = strDtMsg & "@EMAIL_ID,"
                        strDtMsg = strDtMsg & "@URL)"

                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")))
                        sqlCmd.Parameters.AddWithValue("@COM_ID", IIf(IsDBNull(objDataSet.Tables(0).Rows(j).Item("COM_ID")), "", objDataSet.Tables(0).Rows(j).Item("COM_ID")))
                        sqlCmd.Parameters.AddWithValue("@ACC_ID", strSndAccId)
                        sqlCmd.Parameters.AddWithValue("@PERSON", IIf(.item("BPERSON") <> "", .item("BPERSON"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@ADD1", IIf(.item("BADD1") <> "", .item("BADD1"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@ADD2", IIf(.item("BADD2") <> "", .item("BADD2"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@CITY", IIf(.item("BCITY") <> "", .item("BCITY"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@STATE_ID", IIf(.item("BSTATE_ID") <> "", .item("BSTATE_ID"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@COUNTRY_ID", IIf(.item("BCOUNTRY_ID") <> "", .item("BCOUNTRY_ID"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@PIN", IIf(.item("BPIN") <> "", .item("BPIN"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@TEL_NO", IIf(.item("BTEL_NO") <> "", .item("BTEL_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@FAX_NO", IIf(.item("BFAX_NO") <> "", .item("BFAX_NO"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@EMAIL_ID", IIf(.item("BEMAIL") <> "", .item("BEMAIL"), DBNull.Value))
                        sqlCmd.Parameters.AddWithValue("@URL", IIf(.item("BURL") <> "", .item("BURL"), DBNull.Value))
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
                        ' The limits come from the table named "Team" followed by the location's
                        ' LOC_ID. Because this loop sits inside the company loop, every company
                        ' row gets its own copy of all qualifying limit rows.
                        For k = 0 To .rows.count - 1
                            ' Rows whose Lob_Id is DBNull or empty are skipped, so only lines of
                            ' business that have an ID produce a limit row.
                            If Not IsDBNull(.Rows(k).Item("Lob_Id")) AndAlso .Rows(k).Item("Lob_Id") <> "" Then
                                strDtMsg = "INSERT INTO SndAccountLimit (LOC_ID,COM_ID,ACC_ID, LOB_ID, CUST_TYPE_ID, CUST_CREDIT_LIMIT, CUST_MIN_DESP_LIMIT, CUST_MAX_INV_LIMIT, CUST_CREDIT_DAYS, CUST_MKTH_ANAL_ID, OCTROI,OVERDUE_INTEREST ,CQ_DD ,OP_BAL,OL_BAL,ISACTIVE,TRANSPORTER_ID,BANK_ACC_ID) VALUES("
                                strDtMsg = strDtMsg & "@LOC_ID,"
                                strDtMsg = strDtMsg & "@COM_ID,"
                                strDtMsg = strDtMsg & "@ACC_ID,"
                                strDtMsg = strDtMsg & "@LOB_ID,"
                                strDtMsg = strDtMsg & "@CUST_TYPE_ID,"
                                ' The four limit values are written into the SQL as numbers, not
                                ' as parameters. A value above zero goes through Val and any other
                                ' value becomes 0, so "2500" gives 2500 and "0" or "-5" gives 0.
                                ' The fourth source column, CUST_MAX_DESP_LIMIT, fills the
                                ' CUST_MAX_INV_LIMIT column.
                                strDtMsg = strDtMsg & IIf(.rows(k).ITEM("CUST_CREDIT_LIMIT") > 0, Val(.rows(k).ITEM("CUST_CREDIT_LIMIT")), 0) & ","
                                strDtMsg = strDtMsg & IIf(.rows(k).ITEM("CUST_MIN_DESP_LIMIT") > 0, Val(.rows(k).ITEM("CUST_MIN_DESP_LIMIT")), 0) & ","
                                strDtMsg = strDtMsg & IIf(.rows(k).ITEM("CUST_MAX_DESP_LIMIT") > 0, Val(.rows(k).ITEM("CUST_MAX_DESP_LIMIT")), 0) & ","
                                strDtMsg = strDtMsg & IIf(.rows(k).ITEM("CUST_CREDIT_DAYS") > 0, Val(.rows(k).ITEM("CUST_CREDIT_DAYS")), 0) & ","
                                ' CUST_MKTH_ANAL_ID is a parameter. OCTROI and OVERDUE_INTEREST
                                ' are fixed at 0, and OP_BAL and OL_BAL are set to 0 a few lines
                                ' below.
                                strDtMsg = strDtMsg & "@CUST_MKTH_ANAL_ID,0,0,"
                                strDtMsg = strDtMsg & "@CQ_DD,"
                                strDtMsg = strDtMsg & "0,"
                                strDtMsg = strDtMsg & "0,"
                                strDtMsg = strDtMsg & "@ISACTIVE,"
                                strDtMsg = strDtMsg & "@TRANSPORTER_ID,"
                                strDtMsg = strDtMsg & "@BANK_ACC_ID)"

                                sqlCmd.Parameters.Clear()
                                sqlCmd.Parameters.AddWithValue("@LOC_ID", Trim(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")))
                                sqlCmd.Parameters.AddWithValue("@COM_ID", IIf(IsDBNull(objDataSet.Tables(0).Rows(j).Item("COM_ID")), "", objDataSet.Tables(0).Rows(j).Item("COM_ID")))
                                sqlCmd.Parameters.AddWithValue("@ACC_ID", strSndAccId)
                                sqlCmd.Parameters.AddWithValue("@LOB_ID", IIf(IsDBNull(.Rows(k).Item("Lob_Id")), "", .Rows(k).Item("Lob_Id")))
                                sqlCmd.Parameters.AddWithValue("@CUST_TYPE_ID", dsLocDtls.Tables("Loc").Rows(i).Item("CUSTTYPE_ID"))
                                sqlCmd.Parameters.AddWithValue("@CUST_MKTH_ANAL_ID", IIf(.rows(k).ITEM("CUST_MKTH_ANAL_ID") <> "", .rows(k).ITEM("CUST_MKTH_ANAL_ID"), DBNull.Value))
                                ' CQ_DD is taken from the payment_mode field of the location's
                                ' address row, not from the team row.
                                sqlCmd.Parameters.AddWithValue("@CQ_DD", dsAddress.Tables(dsLocDtls.Tables("Loc").Rows(i).Item("LOC_ID")).rows(0).ITEM("payment_mode"))
                                sqlCmd.Parameters.AddWithValue("@ISACTIVE", .rows(k).ITEM("ACTIVE"))
                                sqlCmd.Parameters.AddWithValue("@TRANSPORTER_ID", IIf(dsLocDtls.Tables("Loc").Rows(i).Item("TRANSPORTER_ID") <> "", Trim(dsLocDtls.Tables("Loc").Rows(i).Item("TRANSPORTER_ID")), DBNull.Value))
                                ' BANK_ACC_ID is tested against the literal text "NULL" rather
                                ' than an empty string. Only that exact text becomes DBNull.Value,
                                ' and any other value is trimmed and stored.
                                sqlCmd.Parameters.AddWithValue("@BANK_ACC_ID", IIf(dsLocDtls.Tables("Loc").Rows(i).Item("BANK_ACC_ID") <> "NULL", Trim(dsLocDtls.Tables("Loc").Rows(i).Item("BANK_ACC_ID")), DBNull.Value))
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
            ' The commit runs only after every location, company and limit row has been inserted,
            ' so the customer is saved completely or not at all.
            sqlTrans.Commit()

            ' The success message names the account ID generated for the last location processed.
            ' Earlier locations' IDs are not reported.
            strErrMsg = "Customer Code " & strSndAccId & " Saved."


        Catch ex As Exception
            ' This message is overwritten in effect: the exception is rethrown below, so this text
            ' is never returned to the caller.
            strErrMsg = "ERROR : " & ex.Message
            ' sqlTrans is Nothing when the failure happened before or during BeginTransaction, and
            ' then there is nothing to roll back.
            If Not sqlTrans Is Nothing Then
                sqlTrans.Rollback()
            End If
            objException = ex
        Finally
            ' The connection is closed on both the success and failure paths, but only if it is
            ' still open.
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
            ' The rethrown exception carries the original message, then a new line, then this
            ' object's type name and the name of the method where the original exception was
            ' raised.
            Throw (New System.ApplicationException(objException.Message & vbNewLine & TypeName(Me) & ":" & objException.TargetSite.Name))
        End If

        objException = Nothing
        ' Reached only on success, so the returned string is always the "Saved." message.
        Return strErrMsg
    End Function
#End Region

End Class
