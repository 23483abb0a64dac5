Imports System.Web.Services

''' <summary>
''' The production approval web service: each method hands on to the dsProductionApprove method of
''' the same name.
''' </summary>
<WebService(Namespace:="http://tempuri.org/IBISERPWebServices/WsProductionApprove")> _
<WebServiceBinding(Name:="WsProductionApproveSoap")> _
Public Class WsProductionApprove
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function OpenBatches(ByVal FormTag As String, ByVal StrLocationID As String) As DataSet
        Return New dsProductionApprove().OpenBatches(FormTag, StrLocationID)
    End Function

    <WebMethod()> _
    Public Function UpdateData(ByVal DsInsert As DataSet) As String
        Return New dsProductionApprove().UpdateData(DsInsert)
    End Function
End Class
