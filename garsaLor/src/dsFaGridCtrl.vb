Imports System.Data.SqlClient
Imports System.Data.SqlTypes
''' <summary>
''' Supplies the lookup lists that a document-entry grid needs for one document type and location.
''' </summary>
Public Class dsFaGridCtrl


    ''' <summary>
    ''' Reads DocType and LocationID from the first row of dstData's first table, so that table
    ''' needs at least one row or the call fails. Returns a new DataSet with four tables.
    ''' AccountType holds the account types allowed for the document type, Account the selectable
    ''' accounts, MainAccount the control accounts, and isBank the document type's bank flag.
    ''' </summary>
    Public Function FillAccType(ByVal dstData As DataSet) As DataSet
        Dim SrlNoCon As SqlConnection
        Dim accessSystem As New DataBaseAccessSystem
        SrlNoCon = accessSystem.dbConnection()
        Dim AccTypeAdp As New SqlDataAdapter
        Dim AccTypecmd As New SqlCommand
        Dim ds1Data As New DataSet
        Dim exp As Exception = Nothing
        Dim strSQL As String
        Try
            strSQL = " SELECT faDoctypeDtls.AccountType, faDoctypeDtls.Mandatory, faDoctypeDtls.DrCrPosition, "
            strSQL += " faDoctypeDtls.Multiple, faDoctypeDtls.HasTds,faDoctypeDtls.HasGRN, DtlsReq , "
            strSQL += " ComLookUp.LookUpData AS Code, ComLookUp.DataDesc AS Name,faDoctypeDtls.DocType, isnull(DtlsReqType,'') as DtlsReqType"
            strSQL += " FROM faDoctypeDtls INNER JOIN comLookUp ON faDoctypeDtls.AccountType = comLookUp.LookUpData"
            strSQL += " where DocType = @DocType"
            ' @DocType is bound once here and reused by the mapped-account and isBank queries that
            ' later run on this same command.
            AccTypecmd.Parameters.AddWithValue("@DocType", ParamText(dstData.Tables(0).Rows(0).Item("DocType")))
            strSQL += " order by DocType,Name"
            With AccTypecmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = SrlNoCon
            End With

            AccTypeAdp.SelectCommand = AccTypecmd
            AccTypeAdp.Fill(ds1Data, "AccountType")

            Dim bByPassGLMapping As String
            strSQL = "select ParamValue from comParameter where paramname='GLDocTypeMapping'"
            AccTypecmd.CommandText = strSQL
            ' Unlike Fill, ExecuteScalar does not open the connection, so this step needs the
            ' connection to be open already. A missing comParameter row yields Nothing, which is
            ' not "Y", so the unmapped branch runs.
            bByPassGLMapping = CType(AccTypecmd.ExecuteScalar, String)
            ' With "Y", GLDR accounts are limited to those mapped to this document type at the
            ' location with YN 'Y'. Otherwise every non-control GLDR account linked to the
            ' location is offered. Exactly one @LocationID is added on either path.
            If bByPassGLMapping = "Y" Then
                Dim drCurrent As DataRow
                drCurrent = dstData.Tables(0).Rows(0)
                strSQL = "SELECT CAST(faChartOfAccounts.AccountID AS varchar(50)) AS ID,"
                strSQL += "  faChartOfAccounts.AccountCode AS Code,"
                ' Name joins the account name and code: AccountName "Cash" with AccountCode "1001"
                ' gives "Cash (1001)". The same expression is used for sorting.
                strSQL += "  faChartOfAccounts.AccountName + ' (' + faChartOfAccounts.AccountCode + ')' AS Name, "
                ' The blank MainAccountName and the defaulted SubType keep the column set
                ' identical to the later fills into Account.
                strSQL += "  faChartOfAccounts.AccountType,'' as MainAccountName, isnull(faChartOfAccounts.SubType,'') as SubType  "
                strSQL += " FROM faAccountLocationDocType "
                strSQL += " INNER JOIN faAccountLocation ON "
                strSQL += " faAccountLocationDocType.AccountLocationID = faAccountLocation.AccountLocationID "
                strSQL += " INNER JOIN faChartOfAccounts ON faAccountLocation.AccountID = faChartOfAccounts.AccountID"
                strSQL += " WHERE (faAccountLocation.LocationID = @LocationID) "
                AccTypecmd.Parameters.AddWithValue("@LocationID", ParamText(drCurrent.Item("LocationID")))
                strSQL += " AND (faAccountLocation.YN = 'Y') "
                strSQL += " AND (faChartOfAccounts.isCtrlAccount = 0) "
                strSQL += " AND (faAccountLocationDocType.DocType =   @DocType) "
                strSQL += " AND (faChartOfAccounts.AccountType = 'GLDR')"
                strSQL += " ORDER BY faChartOfAccounts.AccountName + ' (' + faChartOfAccounts.AccountCode + ')' "

                AccTypecmd.CommandText = strSQL
                AccTypeAdp.Fill(ds1Data, "Account")
                drCurrent = Nothing
            Else

                ' DISTINCT collapses an account that is linked to the location through several
                ' faAccountLocation rows into one entry.
                strSQL = "Select Distinct cast(A.ACCOUNTID as varchar(50)) as ID, A.AccountCode as Code, "
                strSQL += " A.AccountName + ' (' + A.AccountCode + ')' as Name, A.AccountType,'' as MainAccountName, isnull(A.SubType,'') as SubType  From faChartOfAccounts A"
                strSQL += " Inner Join faAccountLocation GLA on "
                strSQL += " GLA.ACCOUNTID = A.ACCOUNTID "
                strSQL += " where A.AccountType = 'GLDR' and A.isCtrlAccount = 0 "
                strSQL += " and GLA.LocationID = @LocationID"
                AccTypecmd.Parameters.AddWithValue("@LocationID", ParamText(dstData.Tables(0).Rows(0).Item("LocationID")))
                strSQL += " Order By A.AccountName + ' (' + A.AccountCode + ')' "
                AccTypecmd.CommandText = strSQL
                AccTypeAdp.Fill(ds1Data, "Account")

            End If

            ' Filling "Account" again appends rows: every non-GLDR, non-control account,
            ' regardless of location. MainAccountName comes from the supplier master's linked
            ' account when there is one, and is "" otherwise.
            strSQL = " Select cast(A.ACCOUNTID as varchar(50)) as ID, A.AccountCode as Code,  "
            strSQL += " A.AccountName + ' (' + A.AccountCode + ')' as Name, A.AccountType,isnull(M.AccountName + ' (' + M.AccountCode + ')','')   as MainAccountName, isnull(A.SubType,'') as SubType From faChartOfAccounts A "
            strSQL += " Left Join ComSuppMstr on ComSuppMstr.SupplierID = A.AccountID"
            strSQL += " Left Join faChartOfAccounts M on ComSuppMstr.AccountID = M.AccountID"
            strSQL += " where A.AccountType <> 'GLDR' and A.isCtrlAccount = 0  "
            strSQL += " Order By A.AccountName + ' (' + A.AccountCode + ')'  "
            AccTypecmd.CommandText = strSQL
            AccTypeAdp.Fill(ds1Data, "Account")

            ' GLDR control accounts go to their own MainAccount table and are never mixed into
            ' Account.
            strSQL = "Select cast(A.ACCOUNTID as varchar(50)) as ID, A.AccountCode as Code, "
            strSQL += " A.AccountName + ' (' + A.AccountCode + ')' as Name, A.AccountType,"
            strSQL += "'' as MainAccountName, isnull(A.SubType,'') as SubType   From faChartOfAccounts A"
            strSQL += " where A.AccountType = 'GLDR' and A.isCtrlAccount = 1 "
            strSQL += " Order By A.AccountName + ' (' + A.AccountCode + ')' "
            AccTypecmd.CommandText = strSQL
            AccTypeAdp.Fill(ds1Data, "MainAccount")

            ' This reuses the @DocType parameter bound at the start.
            strSQL = "select isBank from faDocTypeMstr where DocType =@DocType"
            AccTypecmd.CommandText = strSQL
            AccTypeAdp.Fill(ds1Data, "isBank")

            FillAccType = ds1Data
        Catch exp
            ' Nothing is returned here, because the exception is rethrown below once the
            ' connection is closed.
            FillAccType = Nothing
        End Try
        If SrlNoCon.State = ConnectionState.Open Then SrlNoCon.Close()
        SrlNoCon = Nothing
        accessSystem = Nothing
        ds1Data = Nothing
        AccTypeAdp = Nothing
        AccTypecmd = Nothing

        If Not exp Is Nothing Then
            Throw New ApplicationException(exp.Message & vbCrLf & TypeName(Me) & ":" & exp.TargetSite.Name)
        End If
        exp = Nothing
    End Function

    Private Shared Function ParamText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString()
    End Function
End Class
