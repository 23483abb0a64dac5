Imports System.Web.Services

''' <summary>
''' The month close web service: each method hands on to the dsMonthClose method of the same name.
''' </summary>
<WebService(Namespace:="http://tempuri.org/IBISERPWebServices/wsMonthClose")> _
<WebServiceBinding(Name:="wsMonthCloseSoap")> _
Public Class wsMonthClose
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function CheckDate(ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date, ByVal gstrYearPeriodID As String) As String
        ' A new dsMonthClose is built for each request, so nothing held in one instance carries
        ' over to the next web call.
        Return New dsMonthClose().CheckDate(gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate, gstrYearPeriodID)
    End Function

    <WebMethod()> _
    Public Function ChangeMonth(ByVal gstrCompanyID As String, ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date) As String
        ' The arguments pass through in the order received; here the company ID comes first,
        ' unlike CheckDate, which takes none.
        Return New dsMonthClose().ChangeMonth(gstrCompanyID, gStrModuleID, gstrLocationID, gstrYearID, gdtLoginDate)
    End Function

    <WebMethod()> _
    Public Function GetMonthsDetails(ByVal strLocationID As String, ByVal strYearID As String) As DataSet
        ' The DataSet built by dsMonthClose goes back to the SOAP caller unchanged.
        Return New dsMonthClose().GetMonthsDetails(strLocationID, strYearID)
    End Function

    <WebMethod()> _
    Public Function FillLoc(ByVal strLocationID As String, ByVal StrLocCode As String) As DataSet
        Return New dsMonthClose().FillLoc(strLocationID, StrLocCode)
    End Function

    <WebMethod()> _
    Public Function FillYear(ByVal strLocationID As String) As DataSet
        Return New dsMonthClose().FillYear(strLocationID)
    End Function

    ''' <summary>
    ''' Despite its name, dsMonthClosing is a DataTable, and it is handed whole to
    ''' dsMonthClose.updateData.
    ''' </summary>
    <WebMethod()> _
    Public Function updateData(ByVal dsMonthClosing As DataTable) As String
        ' The caller gets dsMonthClose's string result unchanged, with no checking at this layer.
        Return New dsMonthClose().updateData(dsMonthClosing)
    End Function
End Class
