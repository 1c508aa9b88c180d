' Stand-in for WSE 3.0's Microsoft.Web.Services3.WebServicesClientProtocol, which is not to be
' had here. It adds no WS-Security policy: calls go out as plain SOAP over HTTP.
Namespace Microsoft.Web.Services3

    Public Class WebServicesClientProtocol
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    End Class

End Namespace
