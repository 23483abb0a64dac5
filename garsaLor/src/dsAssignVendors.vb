' Builds the two lists used to assign vendors to a product within a company: suppliers already
' linked to the product, and that company's suppliers not yet linked. Both queries run through one
' command and adapter into one DataSet. Errors are rethrown as an ApplicationException after the
' connection is closed.
Option Strict On
Imports System.Data
Imports System.Data.SqlClient
Imports System

Public Class dsAssignVendors
    ''' <summary>
    ''' Returns "Vendor" (linked vendors, with ID and name) and "Vendor1" (remaining suppliers, with
    ''' ID, name and code). Both are sorted by supplier name, and both cast IDs to text of up to 50
    ''' characters. A null product or company ID is sent as an empty string.
    ''' </summary>
    Public Function FillLists(ByVal strProductID As String, ByVal strCompanyID As String) As DataSet
        Dim dadAccessData As New SqlDataAdapter
        Dim objException As Exception
        Dim dcmCommand As SqlCommand = New SqlCommand()
        Dim dsData As DataSet = New DataSet()
        Dim dconObj As SqlConnection
        Dim objDB As DataBaseAccessSystem = New DataBaseAccessSystem()
        dconObj = objDB.dbConnection()
        objException = Nothing
        Dim strSQLQuery As String
        Try
            strSQLQuery = " SELECT  cast(ProductVendor.VendorID as varchar(50)) as  VendorID, comSuppMstr.SupplierName as VendorName"
            strSQLQuery += " From ProductVendor, comSuppMstr"
            strSQLQuery += " Where ProductVendor.VendorID = comSuppMstr.SupplierID "
            strSQLQuery = strSQLQuery & " AND ProductVendor.ProductID = @ProductID"
            strSQLQuery = strSQLQuery & " And comSuppMstr.CompanyID=@CompanyID"
            strSQLQuery += " ORDER BY comSuppMstr.SupplierName"
            With dcmCommand
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dconObj
                .Parameters.Add("@ProductID", SqlDbType.VarChar).Value = If(strProductID, String.Empty)
                .Parameters.Add("@CompanyID", SqlDbType.VarChar).Value = If(strCompanyID, String.Empty)
            End With
            If Not IsNothing(dcmCommand.Connection) Then
                dadAccessData.SelectCommand = dcmCommand
                dadAccessData.Fill(dsData, "Vendor")
            End If
            strSQLQuery = ""
            ' The inner select has no company filter, so a supplier linked to the product is left
            ' out whatever its company; CompanyID limits only the outer supplier list.
            strSQLQuery = " SELECT cast(SupplierID as Varchar(50)) as SupplierID ,SupplierName,SupplierCode from comSuppMstr where SupplierID not in ("
            strSQLQuery += " SELECT  ProductVendor.VendorID From ProductVendor, comSuppMstr "
            strSQLQuery += " Where ProductVendor.VendorID = comSuppMstr.SupplierID  "
            strSQLQuery = strSQLQuery & " AND ProductVendor.ProductID = @ProductID) "
            strSQLQuery = strSQLQuery & " And comSuppMstr.CompanyID=@CompanyID"
            strSQLQuery += " ORDER BY comSuppMstr.SupplierName "
            ' The @ProductID and @CompanyID parameters added for the first query stay on the
            ' command and are reused here.
            With dcmCommand
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = dconObj
            End With
            If Not IsNothing(dcmCommand.Connection) Then
                dadAccessData.SelectCommand = dcmCommand
                dadAccessData.Fill(dsData, "Vendor1")
            End If

            FillLists = dsData
        Catch ex As Exception
            objException = ex
        End Try
        ' Clearing dsData after FillLists was assigned drops only the local reference; the caller
        ' still receives the filled DataSet.
        dsData = Nothing
        dadAccessData = Nothing
        dcmCommand = Nothing

        If dconObj.State = ConnectionState.Open Then
            dconObj.Close()
        End If

        dconObj = Nothing
        objDB = Nothing
        'Throw exception which captured while processing the Main Block
        If Not objException Is Nothing Then
            Throw New System.ApplicationException(objException.Message & ControlChars.NewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

End Class
