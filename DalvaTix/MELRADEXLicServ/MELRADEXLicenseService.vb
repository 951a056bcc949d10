Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace MELRADEXLicServ

    ''' <summary>Client of the licence web service (LicenseService.asmx); its address is the My.Settings value.</summary>
    <WebServiceBinding(Name:="MELRADEXLicenseServiceSoap", [Namespace]:="http://tempuri.org/")>
    Public Class MELRADEXLicenseService
        Inherits SoapHttpClientProtocol

        Public Sub New()
            ' Each client takes its endpoint from the application setting, so editing that setting
            ' redirects later instances.
            Me.Url = My.Settings.DalvaTix_MELRADEXLicServ_MELRADEXLicenseService
        End Sub

        ''' <summary>
        ''' SOAP action and namespaces must match the service description, or the server rejects the
        ''' call.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/GetProductVersionInfo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/",
            Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function GetProductVersionInfo(ProductIntId As DorleTra.MELRADEXCommon.ProductIds) As ProductVersionInfo
            ' Element 0 of Invoke's reply array is the return value; faults and network errors
            ' throw.
            Return CType(Me.Invoke("GetProductVersionInfo", New Object() {ProductIntId})(0), ProductVersionInfo)
        End Function
    End Class
End Namespace
