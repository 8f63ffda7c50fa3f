' Stand-in for Microsoft.Web.Services2 (WSE 2.0), which no registry serves: the base class of
' WSE proxies, as a plain SOAP client with no WS-Security.
Public Class WebServicesClientProtocol
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
End Class
