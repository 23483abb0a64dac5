#Region "Imports"
Imports System.Data.SqlClient
#End Region

Partial Public Class dsCustomer

#Region "Codes Generator"
    ''' <summary>
    ''' Works out the next code for a table column and returns it through strCode. It reads every
    ''' FieldName value in TableName that starts with Prefix, takes the one with the largest numeric
    ''' tail, adds 1 and left-pads with zeros back to CodeLength. For example, Prefix "CU",
    ''' CodeLength 6 and a highest stored code "CU0041" give tail 41, then 42, then "CU0042". With
    ''' no matching rows the result is "CU0001". The query runs on the caller's connection and
    ''' transaction, so codes already inserted in that same transaction are counted.
    ''' </summary>
    Private Sub mGenerateID(ByRef strCode As String, ByVal FieldName As String, ByVal TableName As String, ByVal Prefix As String, ByVal CodeLength As Integer, ByVal intIsSystem As Integer, ByVal conn As SqlConnection, ByVal sqltrans As SqlTransaction)
        Dim err As Exception = Nothing
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim i As Long
        Dim code As String
        Dim intPrefixLength As Integer
        Dim intCodeLength As Integer
        Dim tmpDs As DataSet
        Dim str As String
        Try
            tmpDs = New DataSet
            ' When intIsSystem is 1 the query also leaves out rows whose ISSYSTEM is 1, so those
            ' rows never supply the highest number. Any other value considers every row that
            ' carries the prefix.
            If intIsSystem <> 1 Then
                ' The SUBSTRING length of LEN(@PREFIX) + CodeLength is never shorter than what
                ' follows the prefix, so the whole tail is taken. Casting it to INTEGER and
                ' ordering by that puts "CU10" after "CU9", which text order would not do. A tail
                ' that is not numeric makes the CAST fail in SQL Server, and the call throws.
                ' FieldName and TableName go into the text as given; only the prefix is a
                ' parameter.
                str = "SELECT " & "[" & FieldName & "]" & ", CAST(SUBSTRING([" & FieldName & "], LEN(@PREFIX) + 1, LEN(@PREFIX) + " & CodeLength & ") AS INTEGER) AS FIELD_VALUE " & _
                            "FROM " & TableName & _
                            " WHERE SUBSTRING(" & FieldName & ",1,LEN(@PREFIX)) = " & "@PREFIX" & _
                            " ORDER BY  CAST(SUBSTRING([" & FieldName & "], LEN(@PREFIX) + 1, LEN(@PREFIX) + " & CodeLength & ") AS INTEGER)"
            Else
                str = "SELECT " & "[" & FieldName & "]" & ", CAST(SUBSTRING([" & FieldName & "], LEN(@PREFIX) + 1, LEN(@PREFIX) + " & CodeLength & ") AS INTEGER) AS FIELD_VALUE " & _
                           "FROM " & TableName & _
                           " WHERE SUBSTRING(" & FieldName & ",1,LEN(@PREFIX)) = " & "@PREFIX" & _
                           " AND (ISSYSTEM <> 1 OR ISSYSTEM IS NULL)" & _
                           " ORDER BY  CAST(SUBSTRING([" & FieldName & "], LEN(@PREFIX) + 1, LEN(@PREFIX) + " & CodeLength & ") AS INTEGER)"
            End If

            With cmd
                .CommandType = CommandType.Text
                .CommandText = str
                .Connection = conn
                .Transaction = sqltrans
                ' A Nothing prefix is sent as an empty string. LEN(@PREFIX) is then 0, the WHERE
                ' compares two empty strings, and every row of the table is read.
                .Parameters.AddWithValue("@PREFIX", If(Prefix, ""))
            End With
            da.SelectCommand = cmd
            da.Fill(tmpDs, "Label")
            code = ""
            If tmpDs.Tables(0).Rows.Count > 0 Then
                code = Trim(tmpDs.Tables(0).Rows(tmpDs.Tables(0).Rows.Count - 1)(0))
                '==== Check the existing code passed in the function is of same length and of correct prefix ==========
                If Len(Trim(code)) <> CodeLength Then
                    ' This check and the prefix check below throw inside the Try, so they reach
                    ' the caller rewrapped with the class and method name, like any other failure.
                    Throw New ApplicationException("Code Length is not matching")
                End If
                intPrefixLength = Len(Prefix)
                '----Total Code length minus prefix length -------
                intCodeLength = CodeLength - intPrefixLength
                ' The prefix comparison ignores case, so a stored "cu0041" still matches Prefix
                ' "CU".
                If UCase(Left(Trim(tmpDs.Tables(0).Rows(tmpDs.Tables(0).Rows.Count - 1)(0)), intPrefixLength)) <> UCase(Prefix) Then
                    Throw New ApplicationException("Code Prefix is not matching")
                End If
                ' Right keeps the last CodeLength-minus-prefix characters, and the string converts
                ' implicitly to Long. With a two-character prefix, "CU0041" yields "0041", which
                ' is 41.
                i = Right(Trim(tmpDs.Tables(0).Rows(tmpDs.Tables(0).Rows.Count - 1)(0)), intCodeLength)
                i = i + 1
                '==== Increament the integer part of code =================
                code = i
                ' Space(n) with its blanks replaced by "0" gives n zeros, where n is the width
                ' left after the prefix and the new number. With Prefix "CU", CodeLength 6 and 42,
                ' n is 6 - 2 - 2 = 2. If the number outgrows the width, say 99 rising to 100 in a
                ' four-character "CU" code, n is -1, Space raises an error and no code is
                ' produced.
                code = Replace(Space(CodeLength - Len(Prefix) - Len(code)), " ", "0") + code
                code = Prefix + code
                strCode = code
            Else
                ' No existing code has this prefix, so numbering starts at 1, padded the same way.
                code = 1
                code = Replace(Space(CodeLength - Len(Prefix) - Len(code)), " ", "0") + code
                code = Prefix + code
                strCode = code
            End If
        Catch MyExcep As Exception
            ' The exception is kept rather than rethrown so the adapter reference is released
            ' before the error leaves the method.
            err = MyExcep
        End Try
        da = Nothing
        If Not err Is Nothing Then
            ' The caller gets an ApplicationException carrying the original message, the class
            ' name from TypeName and the name of the method that failed. The original exception
            ' type and stack trace are not attached.
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Sub
#End Region

#Region "Date Format Setting SetDateInDBFormat"
    'Purpose :: To set date in Database Format
    Friend Function DateInDBFormat(ByVal dtDate As Date, ByVal blnAppendQuotes As Boolean) As String
        ' Builds month/day/year text, padding month and day to two digits: day 5 of month 3 gives
        ' "03/05/" followed by the year. These Integer variables hold the numeric parts despite
        ' their names.
        Dim strDay As Integer
        Dim strMonth As Integer
        Dim strYear As Integer
        strDay = dtDate.Day
        strMonth = dtDate.Month
        strYear = dtDate.Year
        If strMonth.ToString.Length = 1 Then
            DateInDBFormat = "0" & strMonth.ToString & "/"
        Else
            DateInDBFormat = strMonth.ToString & "/"
        End If
        If strDay.ToString.Length = 1 Then
            DateInDBFormat = DateInDBFormat & "0" & strDay.ToString & "/" & strYear.ToString
        Else
            DateInDBFormat = DateInDBFormat & strDay.ToString & "/" & strYear.ToString
        End If
        ' With blnAppendQuotes the text is wrapped in single quotes so it can be spliced straight
        ' into SQL.
        If blnAppendQuotes Then
            DateInDBFormat = "'" & DateInDBFormat & "'"
        End If
    End Function
#End Region

#Region "Date conversion"
    ''' <summary>
    ''' Turns day/month/year text into quoted month/day/year text by swapping the first two
    ''' slash-separated parts. For example, "07/11/" plus a year becomes '11/07/' plus that year,
    ''' quotes included. Only the order changes; the parts are not checked to be numbers.
    ''' </summary>
    Public Function DateInDBFormatFromDDMMYYYY(ByVal strDateinDDMMYYYY As String) As String
        ' Blank input and the two empty-mask forms return the text " NULL ", with its spaces,
        ' instead of a quoted date. UpdateData trims this result and compares it to "NULL" to send
        ' DBNull. A Nothing argument trims to "" and lands here too.
        If Trim(strDateinDDMMYYYY) = "" Or Trim(strDateinDDMMYYYY) = "__/__/____" Or Trim(strDateinDDMMYYYY) = "/  /" Then
            Return " NULL "
        End If
        ' Input with fewer than two slashes splits into fewer than three parts, and the indexing
        ' below then throws IndexOutOfRangeException.
        Dim arrayDateSplit As String() = Split(strDateinDDMMYYYY, "/")
        strDateinDDMMYYYY = (arrayDateSplit(1) + "/" + arrayDateSplit(0) + "/" + arrayDateSplit(2))
        Return "'" & strDateinDDMMYYYY & "'"
    End Function

#End Region

#Region "Get Customer List "
    ''' <summary>
    ''' Returns a DataSet with one table, "List", of customer accounts for company StrCom_Id. The
    ''' list is limited to location StrLoc_Id unless that is "HDOF". The connection is closed on
    ''' every path, and any failure is rethrown as an ApplicationException, so a failed call returns
    ''' nothing.
    ''' </summary>
    Public Function GetCustomerList(ByVal StrCom_Id As String, ByVal StrLoc_Id As String, ByVal strFilter As String) As DataSet
        Dim objclsDataBaseAccess As New DataBaseAccessSystem
        Dim objcmd As New SqlCommand
        Dim objConn As SqlConnection
        Dim err As Exception = Nothing
        Dim ds As DataSet
        objConn = objclsDataBaseAccess.dbConnection()
        Dim objDa As SqlDataAdapter
        objDa = New SqlDataAdapter
        ds = New DataSet
        Dim str As String
        Try
            str = ""
            ' DISTINCT collapses repeats the joins can create. The ACC_ID column is
            ' comcustomerloc.CustomerID, not SndAccounts.ACC_ID, so callers reading "ACC_ID" get
            ' the customer ID.
            str = "  select DISTINCT SndAccounts.COM_ID,comcustomerloc.CustomerID as ACC_ID,ACC_CODE ,ACC_NAME,CUST_SUB_TYPE ,SndIBISCustomerSubType.TYPE_NAME,"
            str = str + " SndAccountLimit.CUST_TYPE_ID, SndIBISNamingAttributes.CUST_TYPE"
            str = str + " From SndAccounts INNER JOIN SndAccountLimit ON SndAccounts.COM_ID=SndAccountLimit.COM_ID "
            str = str + " AND SndAccounts.LOC_ID =SndAccountLimit.LOC_ID AND SndAccounts.ACC_ID =SndAccountLimit.ACC_ID "
            ' The inner joins keep only accounts that have an account-limit row, a matching naming
            ' attribute and a comcustomerloc link. The left join keeps accounts with no sub-type,
            ' whose TYPE_NAME is then NULL.
            str = str + " INNER JOIN SndIBISNamingAttributes ON SndAccountLimit.CUST_TYPE_ID =SndIBISNamingAttributes .KEY_ID "
            str = str + " INNER JOIN comcustomerloc ON SNDACCOUNTS.ACC_ID=comcustomerloc.SND_ACC_ID "
            str = str + " LEFT OUTER JOIN SndIBISCustomerSubType ON "
            str = str + " SndAccountS.COM_ID  =SndIBISCustomerSubType.COM_ID AND"
            str = str + " SndAccountS.CUST_SUB_TYPE = SndIBISCustomerSubType.TYPE_ID"
            str = str + " WHERE SndAccounts.COM_ID=@COM_ID"
            ' "HDOF" skips the location filter, so every location of the company is listed.
            If StrLoc_Id <> "HDOF" Then
                str = str + " AND SndAccounts.LOC_ID=@LOC_ID"
            End If
            If strFilter <> "" Then
                ' strFilter is appended verbatim after the WHERE clause, so it must start with its
                ' own connector, such as " AND ...".
                str = str + strFilter
            End If
            With objcmd
                .CommandType = CommandType.Text
                .CommandText = str
                .Connection = objConn
                .Parameters.AddWithValue("@COM_ID", If(StrCom_Id, ""))
                .Parameters.AddWithValue("@LOC_ID", If(StrLoc_Id, ""))
            End With
            objDa.SelectCommand = objcmd
            objDa.Fill(ds, "List")
            GetCustomerList = ds
        Catch MyExcep As Exception
            err = MyExcep
        End Try
        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing
        objDa = Nothing
        objcmd = Nothing
        objclsDataBaseAccess = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
    End Function

#End Region 'Get Customer
#Region "Get Customer Details "
    ''' <summary>
    ''' Fills three tables into one DataSet from the same command. "Loc" holds each location with
    ''' the customer's account there, "Address" holds registrations and addresses, and "Team" holds
    ''' limits per line of business. The parameters are added once and reused by all three queries,
    ''' so each query carries all three whether it uses them or not. Closing and rethrowing follow
    ''' the pattern of GetCustomerList.
    ''' </summary>
    Public Function GetCustomerDetails(ByVal StrCom_Id As String, ByVal StrLoc_Id As String, ByVal strCustomer_ID As String, ByVal strACC_ID As String, ByVal strFilter As String) As DataSet
        Dim objclsDataBaseAccess As New DataBaseAccessSystem
        Dim objcmd As New SqlCommand
        Dim objConn As SqlConnection
        Dim err As Exception = Nothing
        Dim ds As DataSet
        objConn = objclsDataBaseAccess.dbConnection()
        Dim objDa As SqlDataAdapter
        objDa = New SqlDataAdapter
        ds = New DataSet
        Dim str As String
        Try
            objcmd.Parameters.AddWithValue("@CUSTOMER_ID", If(strCustomer_ID, ""))
            objcmd.Parameters.AddWithValue("@LOC_ID", If(StrLoc_Id, ""))
            objcmd.Parameters.AddWithValue("@ACC_ID", If(strACC_ID, ""))

            str = ""
            ' The customer filter sits in a join condition and SndHoLocation is right-joined. Each
            ' selected location therefore appears even when the customer has no account there; its
            ' account columns are then NULL, with ACC_ID turned into ''.
            str = "select SndHoLocation.LOC_ID,SndHoLocation.LOC_NAME, SndAccounts.COM_ID,ISNULL(SndAccounts.ACC_ID,'') as ACC_ID,ACC_NAME,ACC_CODE,TAX_BASE,"
            str = str + " ISNULL(TRADE_DISC,0) AS TRADE_DISC ,ISNULL(CASH_DISC,0) AS CASH_DISC ,ISNULL(ISTAX_DISC,'') AS TAX_DISC ,ISNULL(SP_DISC,0) AS SP_DISC,ISNULL(CUST_SUB_TYPE,'') AS CUST_SUB_TYPE ,ISNULL(TRANSPORTER_ID,'') AS TRANSPORTER_ID ,ISNULL(BANK_ACC_ID,'') AS BANK_ACC_ID,CUST_TYPE_ID,  "
            str = str + " ISNULL(CHEQUE_DEPOSIT_PERIOD,0) AS CHEQUE_DEPOSIT_PERIOD,ISNULL(LEDGER_POSTING_PERIOD,0) AS LEDGER_POSTING_PERIOD "
            str = str + " From  SndAccounts inner JOIN SndAccountLimit ON SndAccounts.COM_ID=SndAccountLimit.COM_ID "
            str = str + " AND SndAccounts.LOC_ID =SndAccountLimit.LOC_ID AND SndAccounts.ACC_ID =SndAccountLimit.ACC_ID "
            str = str + " INNER JOIN comcustomerloc ON SNDACCOUNTS.ACC_ID=comcustomerloc.SND_ACC_ID "
            str = str + " and comcustomerloc.CustomerID=@CUSTOMER_ID"
            str = str + " right OUTER JOIN SndHoLocation ON SndAccounts.COM_ID =SndHoLocation .COM_ID "
            str = str + " AND SndAccounts.LOC_ID =SndHoLocation.LOC_ID "

            ' For "HDOF" no location filter is applied, so "Loc" lists every location, HDOF
            ' included.
            If StrLoc_Id <> "HDOF" Then
                str = str + " WHERE SndHoLocation.LOC_ID=@LOC_ID"
            End If

            With objcmd
                .CommandType = CommandType.Text
                .CommandText = str
                .Connection = objConn
            End With
            objDa.SelectCommand = objcmd
            objDa.Fill(ds, "Loc")

            str = " select SndHoLocation.LOC_ID,SndHoLocation.LOC_NAME, SndAccounts.COM_ID,SndAccounts.ACC_ID,ISNULL(SndAccounts.LST,'') AS LST ,"
            str = str + " ISNULL(SndAccounts.CST,'') CST,ISNULL(DLN,'') AS DLN ,ISNULL(DLN1,'') AS DLN1,ISNULL(DLN2,'') AS DLN2, LST_VALID_UPTO ,"
            str = str + " CST_VALID_UPTO ,DLN1_VALID_UPTO ,DLN2_VALID_UPTO ,DLN_VALID_UPTO ,ISNULL(SndAccounts.PAN_NO,'') AS PAN_NO ,"
            str = str + " ISNULL(CE_NO,'') AS CE_NO ,ISNULL(CE_DIVISION,'') AS CE_DIVISION , ISNULL(SndAccounts.[RANGE],'') AS [RANGE] ,ISNULL(CQ_DD,'') "
            str = str + " AS PAYMENT_MODE,SndAccountsAddress.ACC_ADDR_ID , ISNULL(ADD1,'') AS ADD1 ,ISNULL(ADD2,'') AS ADD2 ,ISNULL(SndAccountsAddress.CITY,'') "
            str = str + " AS CITY ,ISNULL(EMAIL_ID,'') AS EMAIL_ID , ISNULL(FAX_NO,'') AS FAX_NO ,ISNULL(PERSON,'') AS PERSON ,ISNULL(SndAccountsAddress.PIN,'') "
            str = str + " AS PIN ,ISNULL(TEL_NO,'') AS TEL_NO ,ISNULL(URL,'') AS URL,STATE_ID,COUNTRY_ID,SndAccounts.ACC_ADDR_ID AS BILL_TO "
            str = str + " ,ISNULL(IEC_NO,'') as IEC_NO,ISNULL(HS_NO,'') as HS_NO,ISNULL(AD_CODE,'') as AD_CODE,ISNULL(TAN_NO,'') as TAN_NO,ISNULL(TIN_NO,'') as TIN_NO "
            str = str + " From  SndAccounts inner JOIN SndAccountLimit ON SndAccounts.COM_ID=SndAccountLimit.COM_ID "
            str = str + " AND SndAccounts.LOC_ID =SndAccountLimit.LOC_ID AND SndAccounts.ACC_ID =SndAccountLimit.ACC_ID "
            str = str + " INNER JOIN SndAccountsAddress ON SndAccounts.COM_ID=SndAccountsAddress.COM_ID "
            str = str + " AND SndAccounts.LOC_ID =SndAccountsAddress.LOC_ID AND SndAccounts.ACC_ID =SndAccountsAddress.ACC_ID "
            ' The account filter goes inside the join to SndAccountsAddress, so it only narrows
            ' which accounts join. The right join to SndHoLocation still returns the other
            ' locations, with NULL account columns.
            If strACC_ID <> "" Then
                str = str + " AND SndAccounts.ACC_ID=@ACC_ID"
            End If
            str = str + " INNER JOIN comcustomerloc ON SNDACCOUNTS.ACC_ID=comcustomerloc.SND_ACC_ID "
            str = str + " and comcustomerloc.CustomerID=@CUSTOMER_ID "
            str = str + " right OUTER JOIN SndHoLocation ON SndAccounts.COM_ID =SndHoLocation .COM_ID "
            str = str + " AND SndAccounts.LOC_ID =SndHoLocation.LOC_ID "
            ' Unlike "Loc", "Address" never contains the HDOF location, whatever StrLoc_Id is.
            str = str + " WHERE SndHoLocation .LOC_ID<>'HDOF'"


            If StrLoc_Id <> "HDOF" Then
                str = str + " AND SndHoLocation.LOC_ID=@LOC_ID"
            End If

            With objcmd
                .CommandType = CommandType.Text
                .CommandText = str
                .Connection = objConn
            End With
            objDa.SelectCommand = objcmd
            objDa.Fill(ds, "Address")

            ' "Team" has no location filter, so it holds limit rows for every location of the
            ' customer. Through the right join, it also returns each line of business with
            ' IS_COM_LOB 'N' that has no such row, with NULL account columns. CUST_MAX_INV_LIMIT
            ' is returned as CUST_MAX_DESP_LIMIT, the name UpdateData reads before writing
            ' CUST_MAX_INV_LIMIT.
            str = " Select sndIBISLineOfBusiness.LOB_ID ,sndIBISLineOfBusiness.LOB_NAME ,SndAccountLimit.LOC_ID ,"
            str = str + " SndAccounts.COM_ID,SndAccounts.ACC_ID,ISNULL(CUST_CREDIT_DAYS,0) AS CUST_CREDIT_DAYS ,ISNULL(CUST_CREDIT_LIMIT,0) AS CUST_CREDIT_LIMIT ,ISNULL(CUST_MAX_INV_LIMIT,0) AS CUST_MAX_DESP_LIMIT ,ISNULL(CUST_MIN_DESP_LIMIT,0) AS CUST_MIN_DESP_LIMIT ,"
            str = str + " ISNULL(CUST_MKTH_ANAL_ID,'') AS CUST_MKTH_ANAL_ID ,ISNULL(MKTH_ANAL_NAME,'') AS TERRITORY_NAME,"
            str = str + " case  when SndAccountLimit.ISACTIVE  is null then 'N' else SndAccountLimit.ISACTIVE  end  as active  "
            str = str + " From  SndAccounts inner JOIN SndAccountLimit ON SndAccounts.COM_ID=SndAccountLimit.COM_ID "
            str = str + " AND SndAccounts.LOC_ID =SndAccountLimit.LOC_ID AND SndAccounts.ACC_ID =SndAccountLimit.ACC_ID "
            str = str + " INNER JOIN comcustomerloc ON SNDACCOUNTS.ACC_ID=comcustomerloc.SND_ACC_ID "
            str = str + " and comcustomerloc.CustomerID=@CUSTOMER_ID "
            str = str + " LEFT OUTER JOIN SndHoMarketingAnalysis ON "
            str = str + " SndAccountLimit.COM_ID = SndHoMarketingAnalysis.COM_ID And SndAccountLimit.LOB_ID = SndHoMarketingAnalysis.LOB_ID"
            str = str + " AND SndAccountLimit.CUST_MKTH_ANAL_ID =SndHoMarketingAnalysis.MKTH_ANAL_ID      "
            str = str + " RIGHT OUTER JOIN sndIBISLineOfBusiness ON SndAccountLimit.COM_ID =sndIBISLineOfBusiness.COM_ID "
            str = str + " AND SndAccountLimit.LOB_ID =sndIBISLineOfBusiness.LOB_ID     "
            str = str + " WHERE sndIBISLineOfBusiness.IS_COM_LOB ='N'"

            With objcmd
                .CommandType = CommandType.Text
                .CommandText = str
                .Connection = objConn
            End With
            objDa.SelectCommand = objcmd
            objDa.Fill(ds, "Team")

            GetCustomerDetails = ds
        Catch MyExcep As Exception
            err = MyExcep
        End Try

        If objConn.State = ConnectionState.Open Then
            objConn.Close()
        End If
        objConn = Nothing
        objDa = Nothing
        objcmd = Nothing
        objclsDataBaseAccess = Nothing
        If Not err Is Nothing Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing

    End Function

#End Region

End Class
