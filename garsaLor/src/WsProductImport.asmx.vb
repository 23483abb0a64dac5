Imports System.Web.Services

''' <summary>
''' The product import web service: each method hands on to the dsProductImport method of the same
''' name.
''' </summary>
<WebService(Namespace:="http://tempuri.org/WsProductImport")> _
<WebServiceBinding(Name:="WsProductImportSoap")> _
Public Class WsProductImport
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function cmdValidate_Click(ByVal dsProductDtls As DataSet) As DataSet
        Return New dsProductImport().cmdValidate_Click(dsProductDtls)
    End Function

    <WebMethod()> _
    Public Function cmdImport_Click(ByVal dsProductData As DataSet, ByVal datasetplant As DataSet) As String
        Return New dsProductImport().cmdImport_Click(dsProductData, datasetplant)
    End Function
End Class
