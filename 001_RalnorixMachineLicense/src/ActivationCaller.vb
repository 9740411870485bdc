Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols

''' <summary>
''' SOAP client of a license server's activator.asmx web service.
''' </summary>
<WebServiceBinding(Name:="ActivatorSoap", Namespace:=ActivationCaller.ServiceNamespace)> _
Public Class ActivationCaller
    Inherits SoapHttpClientProtocol

    Public Const ServiceNamespace As String = "http://tempuri.org/"

    ''' <summary>
    ''' Asks the server to register a certificate. Returns the server's reply certificate,
    ''' still transformed, or Nothing; the server's answer comes back in result.
    ''' </summary>
    <SoapDocumentMethod(ServiceNamespace & "Activate", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, _
        Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
    Public Function Activate(ByVal applicationName As String, ByVal licence As Byte(), ByVal signingBits As Byte(), _
            ByRef result As SigningResults) As Byte()
        Dim results() As Object = Me.Invoke("Activate", New Object() {applicationName, licence, signingBits, result})
        result = CType(results(1), SigningResults)
        Return CType(results(0), Byte())
    End Function

End Class
