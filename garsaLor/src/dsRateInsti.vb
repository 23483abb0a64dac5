Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Public Class dsRateInsti

    Public Function InsertData(ByVal StrCompId As String, _
                          ByVal StrLocationId As String, _
                          ByVal StrCustId As String, _
                          ByVal dtFromDate As Date, _
                          ByVal dtToDate As Date, _
                          ByVal flxInstPrice As DataSet, _
                          ByVal StrLocId As String, _
                          ByVal StrUserId As String, _
                          ByVal dtLogindate As Date, _
                          ByVal StrSystemIP As String, _
                          ByVal StrCurrencyID As String) As String

        '********************************************************'
        'New field InstPrice is added in ExPproduct table

        '*********************************************
        'Brief description of the various Local variables
        'used in the function
        '*********************************************
        Dim myConnection As SqlConnection
        Dim myException As Exception = Nothing
        Dim oCommand As New SqlCommand()
        Dim strError As String
        '*********************************************
        'Declaration of Object
        '**********************************************
        'Declare the object for DataAccess Component
        'Open the Connetion throught he Function provided in 
        'DataAccess Component
        Dim myDataAccess As New DataBaseAccessSystem()
        myConnection = myDataAccess.dbConnection()
        'Begin Transaction 
        Dim myTransaction As SqlTransaction = myConnection.BeginTransaction()
        Dim StrSQL As String
        Dim myObjMisc As dsMiscelleanous
        Try
            myObjMisc = New dsMiscelleanous()
            myObjMisc.UpdateAuditLog(StrLocId, "ADM", dtLogindate, "FrmRateInsti", "ADD", StrSystemIP, myTransaction, myConnection)
            strError = ""

            Dim iIndex As Integer
            For iIndex = 0 To flxInstPrice.Tables("Product").Rows.Count - 1
                StrSQL = ""
                'Insert Command 
                StrSQL = ""
                StrSQL = "INSERT INTO ExpProductPrice ([LOC_ID], [Acc_ID], [PROD_ID], [Inst_Price], [From_Date], [To_Date],[IsActive],[CurrencyID],[MRP]) VALUES ("
                'Add Values from the Command Line 
                StrSQL = StrSQL & "'" & QuoteText(Trim(StrLocationId)) & "',"
                StrSQL = StrSQL & "'" & QuoteText(Trim(StrCustId)) & "',"
                StrSQL = StrSQL & IIf(Trim(CStr(flxInstPrice.Tables("Product").Rows(iIndex)("ProductID"))) <> "", "'" & QuoteText(Trim(CStr(flxInstPrice.Tables("Product").Rows(iIndex)("ProductID")))) & "'", "0") & ","
                StrSQL = StrSQL & Val(flxInstPrice.Tables("Product").Rows(iIndex)("ProductInstPrice")).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                StrSQL = StrSQL & "'" & dtFromDate.ToString("MM/dd/yyyy") & "',"
                StrSQL = StrSQL & "'" & dtToDate.ToString("MM/dd/yyyy") & "',"

                StrSQL = StrSQL & " 'Y','" & QuoteText(Trim(StrCurrencyID)) & "','" & Val(flxInstPrice.Tables("Product").Rows(iIndex)("MRP")).ToString(System.Globalization.CultureInfo.InvariantCulture) & "')"
                '********************************************

                'Setting the Command to execute different sqlQueries
                With oCommand
                    .CommandType = CommandType.Text
                    'Sets the SQL Statement for excution
                    .CommandText = StrSQL
                    'Sets the database connection
                    .Connection = myConnection
                    .Transaction = myTransaction
                    'Execute the appropriate motive of Query
                    .ExecuteNonQuery()
                End With
                myObjMisc.ExportData(StrCompId, StrLocId, StrSQL, "ExpProductPrice", "dsRateInsti : InsertData", myConnection, myTransaction, False, "%")
            Next
            '******************************************************
            myTransaction.Commit()
            'In case of Sucessful Insertion of the Special Price
            strError = ""
            strError = "Special Price Saved Successfully."
            myTransaction = Nothing
        Catch ex As Exception
            'Rollback the transaction in case of Error Encountered
            myTransaction.Rollback()
            myTransaction = Nothing
            'Throw the Exception to the layer above
            myException = ex
        End Try
        '******************************************************
        'Check the state of the conenction and Close if it is open 
        If myConnection.State = ConnectionState.Open Then
            myConnection.Close()
        End If
        myConnection = Nothing
        myDataAccess = Nothing
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        '******************************************************
        'Return value if any to the Front End 
        'Pass the Appropriate Message
        myException = Nothing
        Return (strError)
        '******************************************************
    End Function

    Public Function DeleteProdPriceDtls(ByVal dsDetails As DataSet, ByVal StrLoc_Id As String, ByVal StrCustId As String) As String

        '********************************************************'
        'Brief description of the various Local variables
        'used in the function

        Dim strError As String
        '*********************************************
        Dim sSql As String
        'Variables Required for Updating or deleting also
        Dim myTransaction As SqlTransaction
        '********************************************************'
        'Declaration of Objects
        Dim myException As Exception
        '********************************************************'
        Dim myConnection As SqlConnection
        Dim oCommand As New SqlCommand()
        'Gets the available connection
        Dim myDataAccess As New DataBaseAccessSystem()
        myConnection = myDataAccess.dbConnection()
        'Start the transaction on the opened connection
        myTransaction = myConnection.BeginTransaction()
        'intialise the object myException
        myException = Nothing
        Try
            '************************************
            'Update Command which deactivates the special price in the table
            '************************************
            Dim iIndex As Integer
            For iIndex = 0 To dsDetails.Tables(0).Rows.Count - 1
                sSql = "Update ExpProductPrice "
                sSql = sSql & " set IsActive = 'N',DeActive_ON = getdate() "
                sSql = sSql & " where LOC_ID=@LocId and ACC_ID =@AccId "
                sSql = sSql & " and PROD_ID=@ProdId "
                sSql = sSql & " and From_DATE ='" & CDate(dsDetails.Tables(0).Rows(iIndex)("From_DATE")).ToString("MM/dd/yyyy") & "' "
                sSql = sSql & " and TO_DATE ='" & CDate(dsDetails.Tables(0).Rows(iIndex)("TO_DATE")).ToString("MM/dd/yyyy") & "' "
                With oCommand
                    .CommandType = CommandType.Text
                    .Transaction = myTransaction
                    'Sets the SQL Statement for excution
                    .CommandText = sSql
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocId", If(StrLoc_Id, ""))
                    .Parameters.AddWithValue("@AccId", Trim(StrCustId))
                    .Parameters.AddWithValue("@ProdId", dsDetails.Tables(0).Rows(iIndex)("PROD_ID").ToString())
                    'Sets the database connection
                    .Connection = myConnection
                    'Execute the appropriate motive of Query
                    .ExecuteNonQuery()
                End With
            Next
            '************************************
            myTransaction.Commit()
            strError = "Special Price Deactivated Successfully."
            myDataAccess = Nothing
            'Free the memory
            myTransaction = Nothing
        Catch ex As Exception
            'Rollback the transaction in case of Error Encountered
            myTransaction.Rollback()
            'Throw the Exception to the layer above
            myException = ex
        End Try
        '******************************************************
        'Check the state of the conenction and Close if it is open 
        If myConnection.State = ConnectionState.Open Then
            myConnection.Close()
        End If
        myConnection = Nothing
        myDataAccess = Nothing
        myTransaction = Nothing
        '******************************************************************
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        '******************************************************************
        'Return value if any to the Front End 
        myException = Nothing
        Return (strError)
        '******************************************************************
    End Function

    Public Function GetSndAcc_Id(ByVal StrLocationId As String, ByVal StrCustId As String) As String
        '********************************************************'
        'Brief description of the various Local variables
        'used in the function
        '*********************************************
        Dim myConnectionOpen As SqlConnection
        Dim myException As Exception = Nothing
        Dim retStr As String
        '*********************************************
        Dim strSql As String = ""
        Dim ocon As DataBaseAccessSystem
        Dim objCmd As SqlCommand
        'Gets the available connection
        ocon = New DataBaseAccessSystem()
        objCmd = New SqlCommand()
        myConnectionOpen = ocon.dbConnection()
        Try
            strSql = "select  SndAccounts.acc_id from sndaccounts"
            strSql = strSql & " inner join comcustomerloc on comcustomerloc.snd_acc_id = sndaccounts.ACC_ID "
            strSql = strSql & " where SndAccounts.LOC_ID=@LocId and comcustomerloc.CustomerID =@CustId"
            '****************************************************************************
            With objCmd
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strSql
                .Parameters.AddWithValue("@LocId", Trim(StrLocationId))
                .Parameters.AddWithValue("@CustId", Trim(StrCustId))
                'Sets the database connection
                .Connection = myConnectionOpen
                retStr = .ExecuteScalar().ToString()
            End With
            ocon = Nothing
            objCmd = Nothing
        Catch ex As Exception
            'Throw the Exception to the layer above
            myException = ex
        End Try
        'Check the state of the conenction and Close if it is open 
        If myConnectionOpen.State = ConnectionState.Open Then
            myConnectionOpen.Close()
        End If
        myConnectionOpen = Nothing
        ocon = Nothing
        objCmd = Nothing
        '***************************************************************************
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        '***************************************************************************
        myException = Nothing
        Return retStr
    End Function

    Public Function getCurrencyDtls(ByVal strCom_ID As String, ByVal strCurrn_ID As String, ByVal dtFromDate As DateTime, ByVal dtToDate As DateTime) As DataSet
        Dim strSql As String
        Dim myConnectionOpen As SqlConnection
        Dim myException As Exception = Nothing
        Dim Ds As New DataSet()
        '*********************************************
        'Declare the object for DataAccess Component
        Dim ocon As New DataBaseAccessSystem()
        'DataAdapter
        Dim objDataAdap As New SqlDataAdapter()
        Dim objCmd As New SqlCommand()
        myConnectionOpen = ocon.dbConnection()
        Try
            'Select Command
            strSql = "select CurrencyDtls.ExchangeRate from CurrencyDtls inner join Currency ON"
            strSql = strSql & " CurrencyDtls.CurrencyId=Currency.CurrencyID where Currency.CompanyID=@ComId "
            strSql = strSql & " and CurrencyDtls.CurrencyId=@CurrencyId"
            strSql = strSql & " and  ('" & dtFromDate.ToString("MM/dd/yyyy") & "' between  CurrencyDtls.FromDate and CurrencyDtls.ToDate or  " _
                            & " '" & dtToDate.ToString("MM/dd/yyyy") & "' between CurrencyDtls.FromDate and CurrencyDtls.ToDate) "
            With objCmd
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strSql
                .Parameters.AddWithValue("@ComId", If(strCom_ID, ""))
                .Parameters.AddWithValue("@CurrencyId", If(strCurrn_ID, ""))
                'Sets the database connection
                .Connection = myConnectionOpen
            End With
            objDataAdap.SelectCommand = objCmd
            objDataAdap.Fill(Ds, "CurrencyDtls")
            getCurrencyDtls = Ds
            'Free the memory
            Ds = Nothing
            objCmd = Nothing
            objDataAdap = Nothing
        Catch ex As Exception
            'Throw the Exception to the layer above
            myException = ex
        End Try
        'Check the state of the conenction and Close if it is open 
        If myConnectionOpen.State = ConnectionState.Open Then
            myConnectionOpen.Close()
        End If
        myConnectionOpen = Nothing
        Ds = Nothing
        objDataAdap = Nothing
        objCmd = Nothing
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        myException = Nothing
    End Function

    Public Function DateInUIFormat(ByVal strDate As DateTime) As String
        '**************
        Dim strDt() As String
        Dim strRetString As String

        '**************
        If Trim(strDate.ToString()) = "" Or _
            Trim(strDate.ToString()) = "__/__/____" Or Trim(strDate.ToString()) = "/  /" Then
            Return " NULL "
        End If

        '**************************************'
        strDt = Split(Format(strDate, "MM/dd/yyyy"), "/")

        '******************************************'
        strRetString = (strDt(0) & "/" & strDt(1) & "/" & strDt(2))
        '*********************************'

        Return (strRetString)
    End Function

    Public Function CheckSProd(ByVal Dsdata As DataSet, ByVal strCurrnID As String, ByVal StrLocId As String, ByVal StrCustId As String, ByVal dtFromDate As DateTime, ByVal dtToDate As DateTime) As DataSet
        Dim strSql As String
        Dim myConnectionOpen As SqlConnection
        Dim myException As Exception = Nothing
        Dim DsTmp As DataSet
        '*********************************************
        'retreives Product Id selected in the flexgrid
        'any time
        '*********************************************
        'Declare the object for DataAccess Component
        Dim ocon As New DataBaseAccessSystem()
        'DataAdapter
        Dim objDataAdap As New SqlDataAdapter()
        Dim objCmd As New SqlCommand()
        myConnectionOpen = ocon.dbConnection()
        Try
            strSql = "Select Prod_ID,IsActive From ExpProductPrice Where IsActive = 'Y' AND LOC_ID=@LocId "
            strSql = strSql & " And ACC_ID=@AccId "
            strSql = strSql & " And CurrencyID=@CurrencyId"
            strSql = strSql & " AND '" & dtFromDate.ToString("MM/dd/yyyy") & "' Between From_DATE  AND To_DATE"
            'Sets the database connection
            With objCmd
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strSql
                .Parameters.AddWithValue("@LocId", If(StrLocId, ""))
                .Parameters.AddWithValue("@AccId", Trim(StrCustId))
                .Parameters.AddWithValue("@CurrencyId", If(strCurrnID, ""))
                'Sets the database connection
                .Connection = myConnectionOpen
            End With
            objDataAdap.SelectCommand = objCmd
            'Fill DataSet
            objDataAdap.Fill(Dsdata, "Special")
            DsTmp = Dsdata
            'Free the memory
            Dsdata = Nothing
            objDataAdap = Nothing
            objCmd = Nothing
        Catch ex As Exception
            'Throw the Exception to the layer above
            myException = ex
        End Try
        'Check the state of the conenction and Close if it is open
        If myConnectionOpen.State = ConnectionState.Open Then
            myConnectionOpen.Close()
        End If
        myConnectionOpen = Nothing
        Dsdata = Nothing
        objDataAdap = Nothing
        objCmd = Nothing
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        myException = Nothing
        Return DsTmp
    End Function

    Public Function DateInDBFormat(ByVal strDate As DateTime) As String
        '**************
        Dim strDt() As String
        Dim strRetString As String

        '**************
        If Trim(strDate) = "" Or _
            Trim(strDate) = "__/__/____" Or Trim(strDate) = "/  /" Then
            Return " NULL "
        End If

        '**************************************'
        strDt = Split(strDate.ToString(), "/")

        '******************************************'
        strRetString = (strDt(1) & "/" & strDt(0) & "/" & strDt(2))
        '*********************************'

        Return (strRetString)
    End Function

    Public Function OpenInstCustomers(ByVal strLoc As String, ByVal strCom As String) As DataSet
        '***************************************
        'This function returns the Customer dataset
        '******************************************
        Dim myException As Exception = Nothing
        Dim myconnectionOpen As SqlConnection = Nothing
        Dim dsCustomer As DataSet
        Dim strsql As String
        '*********************************************
        'Declare the object for DataAccess Component
        Dim ocon As New DataBaseAccessSystem()
        'DataAdapter
        Dim objDataAdap As New SqlDataAdapter()
        Dim objCmd As New SqlCommand()
        '******************************************************************

        Try
            dsCustomer = New DataSet

            strsql = ""
            strsql = " select distinct cast(comCustomerMstr.CustomerID as varchar(36)) as CustomerID, "
            strsql = strsql & " comCustomerMstr.CustomerCode,comCustomerMstr.CustomerName from comCustomerMstr inner join comcustomerloc "
            strsql = strsql & " ON comCustomerMstr.CustomerID=comcustomerloc.CustomerID "
            strsql = strsql & " inner join comLocMstr on comcustomerloc.LocationID =comLocMstr.LocationID  "
            strsql = strsql & " inner join SndAccounts ON "
            strsql = strsql & " SndAccounts.ACC_ID=comcustomerloc.SND_ACC_ID and SndAccounts.LOC_ID =comLocMstr.SND_LOC_ID  and  comcustomerloc.LocationID=@LocationId "
            strsql = strsql & "  inner join SndAccountLimit on SndAccountLimit.acc_id = SndAccounts.acc_id"
            strsql = strsql & " and SndAccountLimit.LOC_ID = SndAccounts.LOC_ID and SndAccountLimit.COM_ID = SndAccounts.COM_ID"
            strsql = strsql & " WHERE  (SndAccounts.ACC_TYPE = 'D') AND "
            strsql = strsql & " SndAccounts.COM_ID=@ComId AND (SndAccountLimit.ISACTIVE = 'Y') order by CustomerName ASC"

            myconnectionOpen = ocon.dbConnection()
            'Sets the database connection
            With objCmd
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strsql
                .Parameters.AddWithValue("@LocationId", If(strLoc, ""))
                .Parameters.AddWithValue("@ComId", If(strCom, ""))
                'Sets the database connection
                .Connection = myconnectionOpen
                'Contains the command for selecting the values in the database
                objDataAdap.SelectCommand = objCmd
                'Fills the Data in the DataAdapter
                objDataAdap.Fill(dsCustomer, "CustData")
            End With
            OpenInstCustomers = dsCustomer
            'Free the memory
            dsCustomer = Nothing
            objCmd = Nothing
            ocon = Nothing
            objDataAdap = Nothing


        Catch ex As Exception
            'Throw the Exception to the layer above
            myException = ex
        End Try
        'Check the state of the conenction and Close if it is open 
        If myconnectionOpen.State = ConnectionState.Open Then
            myconnectionOpen.Close()
        End If
        '*********************************************
        'Free the memory
        myconnectionOpen = Nothing
        objCmd = Nothing
        ocon = Nothing
        objDataAdap = Nothing
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        '*********************************************
        myException = Nothing
    End Function

    Public Function FillLocation(ByVal StrCompId As String) As DataSet
        '******************************************
        'Brief description of the function 
        'Sets the SQL string for accesing the data
        'Open the connection to the opened database
        'and then gets the required Reader object by
        'execution of the command
        '*********************************************
        'Declare the object for DataAccess Component
        Dim myconnectionOpen As SqlConnection
        Dim strsql As String
        Dim myException As Exception = Nothing
        Dim myDataSet As DataSet
        Dim dsReturn As DataSet
        '*********************************************
        'Command Object
        Dim oCommand As New SqlCommand()
        'DataAdapter
        Dim oDataAdap As New SqlDataAdapter()
        Dim myDataAccess As New DataBaseAccessSystem()
        myDataSet = New DataSet
        myconnectionOpen = myDataAccess.dbConnection()
        Try
            'Select Command
            strsql = " select LocName,cast(comlocmstr.LocationID as varchar(36)) as LocationID,Code,State from "
            strsql = strsql & " comlocmstr inner join  SndHOLocation on SndHOLocation.LOC_ID=comlocmstr.SND_LOC_ID"
            strsql = strsql & " WHERE Loc_Id <> 'HDOF'"
            strsql = strsql & " AND CompanyID = @CompanyId "
            strsql = strsql & " AND Upper(IsActive) = 'Y' "
            strsql = strsql & " ORDER BY LOC_NAME "

            'Sets the database connection
            With oCommand
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strsql
                .Parameters.AddWithValue("@CompanyId", If(StrCompId, ""))
                'Sets the database connection
                .Connection = myconnectionOpen
                'Initialise Command Object
                oDataAdap.SelectCommand = oCommand
                'Fill Dataset
                oDataAdap.Fill(myDataSet, "ExsistInfo")
            End With
            dsReturn = myDataSet

        Catch ex As Exception
            'Throw the Exception to the layer above
            myException = ex
        End Try
        'Check the state of the conenction and Close if it is open 
        If myconnectionOpen.State = ConnectionState.Open Then
            myconnectionOpen.Close()
        End If
        myconnectionOpen = Nothing
        oCommand = Nothing
        oDataAdap = Nothing
        myDataAccess = Nothing
        myDataSet = Nothing
        '******************************************************
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        '******************************************************
        'Return value if any to the Front End 
        myException = Nothing
        Return dsReturn
    End Function

    Public Function OpenProductAccData(ByVal strFilter As String, ByVal StrCom_ID As String) As DataSet
        '******************************************
        'Brief description of the function 
        'Sets the SQL string for accesing the data
        'Open the connection to the opened database
        'and then gets the required Reader object by
        'execution of the command
        '*********************************************
        'Declare the object for DataAccess Component
        Dim myconnectionOpen As SqlConnection
        Dim strSql As String
        Dim myException As Exception = Nothing
        '*********************************************
        'Declare the object for DataAccess Component
        Dim ocon As New DataBaseAccessSystem()
        'DataAdapter
        Dim objDataAdap As New SqlDataAdapter()
        Dim objCmd As New SqlCommand()
        Dim dtTmp As DataSet
        '******************************************************************
        Dim Loc_Id As String = ""
        Dim Acc_Id As String = ""
        myconnectionOpen = Nothing

        '******************************************************************
        Try
            dtTmp = New DataSet
            'Pick Account Names from SndAccount Table
            strSql = "select ExpProductPrice.ACC_ID,SndAccounts.ACC_NAME,ExpProductPrice.LOC_ID,Currency.Name,"
            strSql = strSql & " Convert(Char,ExpProductPrice.FROM_DATE,103) as FROM_DATE , Convert(Char,ExpProductPrice.TO_DATE,103) as TO_DATE"
            strSql = strSql & " from ExpProductPrice INNER JOIN"
            strSql = strSql & " SndAccounts ON ExpProductPrice.ACC_ID=SndAccounts.ACC_ID AND ExpProductPrice.LOC_ID=SndAccounts.LOC_ID  "
            strSql = strSql & " inner join Currency on  ExpProductPrice.CurrencyId=Currency.CurrencyId"
            '***************************************
            strSql = strSql & " WHERE SndAccounts.COM_ID = @ComId "
            If Trim(strFilter) <> "" Then
                strSql = strSql & strFilter
            End If
            myconnectionOpen = ocon.dbConnection()
            'Sets the database connection
            With objCmd
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strSql
                .Parameters.AddWithValue("@ComId", If(StrCom_ID, ""))
                'Sets the database connection
                .Connection = myconnectionOpen
                objDataAdap.SelectCommand = objCmd
                objDataAdap.Fill(dtTmp, "ProdAccData")
            End With
            OpenProductAccData = dtTmp
            'Free the memory
            dtTmp = Nothing
            objCmd = Nothing
            ocon = Nothing
            objDataAdap = Nothing
        Catch ex As Exception
            'Throw the Exception to the layer above
            myException = ex
        End Try
        'Check the state of the conenction and Close if it is open 
        If myconnectionOpen.State = ConnectionState.Open Then
            myconnectionOpen.Close()
        End If
        myconnectionOpen = Nothing
        objCmd = Nothing
        ocon = Nothing
        objDataAdap = Nothing
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        myException = Nothing
    End Function

    Public Function OpenProductAccDetails(ByVal strLoc As String, ByVal StrAccID As String, ByVal dtFromDate As DateTime, ByVal dtToDate As DateTime, ByVal strCurr_ID As String, ByVal strCom_ID As String) As DataSet
        '******************************************
        'Function returns the details of account at an Account Level
        'today one account is seleted in using the prodAccId
        '*********************************************
        Dim myconnectionOpen As SqlConnection
        Dim myException As Exception = Nothing
        Dim strSql As String
        Dim dtTmp As DataSet
        '*********************************************
        'Declare the object for DataAccess Component
        Dim ocon As New DataBaseAccessSystem()
        'DataAdapter
        Dim objDataAdap As New SqlDataAdapter()
        Dim objCmd As New SqlCommand()
        myconnectionOpen = Nothing
        Dim strCheckFromDt As String = ""
        Dim strCheckToDt As String = ""
        strCheckFromDt = dtFromDate.ToString("MM/dd/yyyy")
        strCheckToDt = dtToDate.ToString("MM/dd/yyyy")
        '*********************************************
        Try
            dtTmp = New DataSet
            'Retreive only if From Date if >= Date and To_Date <= Date selected
            strSql = "SELECT     ExpProductPrice.PROD_ID,  ExpProductPrice.INST_PRICE, ExpProductPrice.FROM_DATE"
            strSql = strSql & " ,ExpProductPrice.TO_DATE, SndHoProduct.PROD_NAME, SndHoProduct.PROD_CODE,ExpProductPrice.IsActive as Status"
            strSql = strSql & " ,Cast(Case ExpProductPrice.IsActive When 'Y' then 0 Else 1 End as bit) as IsActive"
            strSql = strSql & " ,Str(CurrencyDtls.ExchangeRate * INST_PRICE, 18, 3) as SUM_INST,ExpProductPrice.MRP"
            strSql = strSql & " FROM   ExpProductPrice INNER JOIN  SndHoProduct ON "
            strSql = strSql & " ExpProductPrice.PROD_ID = SndHoProduct.PROD_ID"
            strSql = strSql & " INNER JOIN comcustomerloc on "
            strSql = strSql & " comcustomerloc.CustomerID = ExpProductPrice.Acc_Id and comcustomerloc.LocationID=ExpProductPrice.LOC_ID "
            strSql = strSql & " INNER JOIN comcustomermstr on "
            strSql = strSql & " comcustomermstr.CustomerID = comcustomerloc.CustomerID"
            strSql = strSql & " INNER JOIN comLocMstr ON comLocMstr.LocationID=comcustomerloc.LocationID "
            strSql = strSql & " INNER JOIN CurrencyDtls on CurrencyDtls.CurrencyId=ExpProductPrice.CurrencyID"
            strSql = strSql & " and (ExpProductPrice.FROM_DATE  between  CurrencyDtls.FromDate and CurrencyDtls.ToDate or "
            strSql = strSql & " ExpProductPrice.TO_DATE between CurrencyDtls.FromDate and CurrencyDtls.ToDate)"
            strSql = strSql & " where comLocMstr.CompanyID =  @ComId  "
            strSql = strSql & " AND  (comcustomermstr.CustomerID  = @AccId) "
            strSql = strSql & " AND (ExpProductPrice.LOC_Id = @LocId)"
            strSql = strSql & " AND ExpProductPrice.CurrencyID=@CurrencyId"
            strSql = strSql & " AND ExpProductPrice.From_DATE>= '" & strCheckFromDt & "' AND To_DATE<='" & strCheckToDt & "'"
            myconnectionOpen = ocon.dbConnection()
            'Sets the database connection
            With objCmd
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strSql
                .Parameters.AddWithValue("@ComId", If(strCom_ID, ""))
                .Parameters.AddWithValue("@AccId", If(StrAccID, ""))
                .Parameters.AddWithValue("@LocId", If(strLoc, ""))
                .Parameters.AddWithValue("@CurrencyId", If(strCurr_ID, ""))
                'Sets the database connection
                .Connection = myconnectionOpen
                objDataAdap.SelectCommand = objCmd
                objDataAdap.Fill(dtTmp, "ProdDtls")
            End With
            'Get all the company related products here 
            strSql = ""
            'Shifted from dsproductMaster.vb
            'Return those products which are active and whose identity is F
            strSql = " SELECT     SndHoProduct.PROD_ID, SndHoProduct.PROD_CODE, SndHoProduct.PROD_NAME, "
            strSql = strSql & " SndHoProduct.PROD_SHORT_NAME"
            strSql = strSql & " FROM         SndHoProduct "
            strSql = strSql & " WHERE ISACTIVE = 'Y' and PROD_IDENTITY = 'F' "
            If myconnectionOpen.State = ConnectionState.Open Then myconnectionOpen.Close()
            myconnectionOpen = ocon.dbConnection()
            'Sets the database connection
            With objCmd
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strSql
                'Sets the database connection
                .Connection = myconnectionOpen
                objDataAdap.SelectCommand = objCmd
                objDataAdap.Fill(dtTmp, "ProdCNDtls")
            End With
            '*************************************************
            OpenProductAccDetails = dtTmp
            'Free the memory
            dtTmp = Nothing
            objCmd = Nothing
            ocon = Nothing
            objDataAdap = Nothing

        Catch ex As Exception
            'Throw the Exception to the layer above
            myException = ex
        End Try
        'Check the state of the conenction and Close if it is open 
        If myconnectionOpen.State = ConnectionState.Open Then
            myconnectionOpen.Close()
        End If
        myconnectionOpen = Nothing
        objCmd = Nothing
        ocon = Nothing
        objDataAdap = Nothing
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        myException = Nothing
    End Function

    Public Function OpenProduct(ByVal strNotInProductIds As String) As DataSet
        'Brief description of the function 
        'Sets the SQL string for accesing the data
        'Open the connection to the opened database
        'and then gets the required Reader object by
        'execution of the command
        '*********************************************
        'Declare the object for DataAccess Component
        Dim myconnectionOpen As SqlConnection
        Dim myException As Exception = Nothing
        '*********************************************
        'Declare the object for DataAccess Component
        Dim ocon As New DataBaseAccessSystem()
        'DataAdapter
        Dim objDataAdap As New SqlDataAdapter()
        Dim objCmd As New SqlCommand()
        myconnectionOpen = Nothing
        Dim dsProducts As DataSet
        Dim strSql As String

        '******************************************************************

        Try
            myconnectionOpen = ocon.dbConnection()
            dsProducts = New DataSet
            strSql = " Select top 0 CAST(NULL as varchar(100)) as PROD_ID,CAST(NULL as VARCHAR(50)) as PROD_CODE,"
            strSql = strSql & " CAST(NULL as varchar(200)) as PROD_NAME,CAST(NULL as VARCHAR(50)) as BATCH,"
            strSql = strSql & " CAST(NULL as smalldatetime) as FROM_DATE,CAST(NULL as smalldatetime) as TO_DATE,"
            strSql = strSql & " CAST(NULL as Decimal(18,2)) as INST_PRICE,CAST(NULL as Decimal(18,2)) as MRP,CAST(NULL as Decimal(18,2)) as Prod_Id"
            'Sets the database connection
            With objCmd
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strSql
                'Sets the database connection
                .Connection = myconnectionOpen
                objDataAdap.SelectCommand = objCmd
                objDataAdap.Fill(dsProducts, "Prod")
            End With
            '****************************************************
            'Get all the company related products here 
            'Shifted from dsproductMaster.vb
            'Return those products which are active and whose identity is F
            strSql = " SELECT     SndHoProduct.PROD_ID, SndHoProduct.PROD_CODE, SndHoProduct.PROD_NAME, "
            strSql = strSql & " SndHoProduct.PROD_SHORT_NAME"
            strSql = strSql & " FROM         SndHoProduct "
            strSql = strSql & " WHERE ISACTIVE = 'Y' and PROD_IDENTITY = 'F' "
            'Exclude existed Products
            If strNotInProductIds <> "" Then
                Dim strExclude() As String = Split(strNotInProductIds, "','")
                Dim strNames As String = ""
                Dim iPos As Integer
                objCmd.Parameters.Clear()
                For iPos = 0 To strExclude.Length - 1
                    If iPos > 0 Then strNames = strNames & ","
                    strNames = strNames & "@ExProdId" & iPos
                    objCmd.Parameters.AddWithValue("@ExProdId" & iPos, strExclude(iPos))
                Next
                strSql = strSql & " and (SndHoProduct.PROD_ID not in  (" & strNames & "))"
            End If
            'Sets the database connection
            With objCmd
                .CommandType = CommandType.Text
                'Sets the SQL Statement for excution
                .CommandText = strSql
                'Sets the database connection
                .Connection = myconnectionOpen
                objDataAdap.SelectCommand = objCmd
                objDataAdap.Fill(dsProducts, "ProdDt")
            End With
            OpenProduct = dsProducts
            'Free the memory
            objCmd = Nothing
            ocon = Nothing
            objDataAdap = Nothing
            dsProducts = Nothing

        Catch ex As Exception
            'Throw the Exception to the layer above
            myException = ex
        End Try
        'Check the state of the conenction and Close if it is open 
        If myconnectionOpen.State = ConnectionState.Open Then
            myconnectionOpen.Close()
        End If
        myconnectionOpen = Nothing
        objCmd = Nothing
        ocon = Nothing
        objDataAdap = Nothing
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        myException = Nothing
    End Function

    Public Function GetAccMasters(ByVal strLobId As String, _
            ByVal strLocId As String, ByVal strcomId As String) As DataSet
        Dim myException As Exception = Nothing
        Dim myDataSet As DataSet
        '*********************************************
        'Get the Account 
        '*********************************************
        'Declare the object of the DataAccess Component
        Dim myDataAccess As New DataBaseAccessSystem()
        'Command Object
        Dim oCommand As New SqlCommand()
        'DataAdapter
        Dim oDataAdap As New SqlDataAdapter()
        'Declare the object of the DataSet and Connection
        Dim myconnectionOpen As SqlConnection
        myDataSet = New DataSet()
        myconnectionOpen = myDataAccess.dbConnection()
        Try
            '*********************************************
            'Adding Parameters to the SelectCommand Statement
            With oCommand.Parameters
                .Add("@LOCID", SqlDbType.Char, 4)
                .Item("@LOCID").Direction = ParameterDirection.Input
                .Add("@LOBID", SqlDbType.Char, 4)
                .Item("@LOBID").Direction = ParameterDirection.Input
                .Add("@COMID", SqlDbType.Char, 4)
                .Item("@COMID").Direction = ParameterDirection.Input
            End With
            '*********************************************
            'Identify the connection for the command object
            oCommand.Connection = myconnectionOpen
            'Command object identifies that the CommandText is
            'Name of the Procedure
            oCommand.CommandType = CommandType.StoredProcedure
            'Name of the procedure to be fired
            oCommand.CommandText = "sndGetCustomer"
            'Set the values of the parameters for which
            'the procedure is to be fired
            oCommand.Parameters("@LOCID").Value = strLocId
            oCommand.Parameters("@LOBID").Value = strLobId
            oCommand.Parameters("@COMID").Value = strcomId
            'Set the SelectCommand of the DataAdaptor to the
            'oCommand object
            '*********************************************
            oDataAdap.SelectCommand = oCommand
            'Fill the dataset with the Associates from the
            'SndAccount Table Table after Executing the Stored Procedures
            '***********************************************
            oDataAdap.Fill(myDataSet, "SND_ACC_MAST")
            GetAccMasters = myDataSet
        Catch ex As Exception
            'Throw the Exception to the layer above
            myException = ex
        End Try
        'Check the state of the connection and Close if it is open 
        If myconnectionOpen.State = ConnectionState.Open Then
            myconnectionOpen.Close()
        End If
        '*********************************************
        'Free the memory
        myconnectionOpen = Nothing
        oDataAdap = Nothing
        oCommand = Nothing
        myDataSet = Nothing
        myDataAccess = Nothing
        'In Case of Error Throw the Error Collected in the Catch Block
        If Not myException Is Nothing Then
            Throw New ApplicationException(myException.Message & vbCrLf & TypeName(Me) & ":" & myException.TargetSite.Name)
        End If
        '******************************************************
        'Return value if any to the Front End 
        'Pass the Appropriate Message
        myException = Nothing
    End Function

    Private Function QuoteText(ByVal strValue As String) As String
        Return Replace(strValue, "'", "''")
    End Function

End Class
