' Publishes wm_Pago_Cuenta as a SOAP web method, which passes the raw XML string to a new
' clsPagoCuenta and returns its reply unchanged.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class wsDepositoCuenta
    Inherits System.Web.Services.WebService

 
    <WebMethod()> _
    Public Function wm_Pago_Cuenta(ByVal xmlIn As String) As String

        Dim x_clase As New clsPagoCuenta
        Return x_clase.PagoCuenta(xmlIn)
    End Function

End Class
