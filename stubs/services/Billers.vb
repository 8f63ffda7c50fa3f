' Stand-ins for the billers the program consults, pays and reverses with a jTeller document, each
' on the accounts it keeps in its own schema (Ledger in Common.vb). Proxies in part 006:
' wsSyvodex.Syvodex, WebServiceLORLETIX.LORLETIX_mod, wsUAldezo.wsUnionAldezo, wsCallaDex.Service,
' wsCarreraCobanTC.ProcesaTran, wsQualalia.wsQualalia and wsSports.Service1.

<WebService(Namespace:="http://tempuri.org/")>
Public Class Syvodex
    Inherits WebService
    Private Shared ReadOnly Clients As New Ledger("syvodex", "CODIGO-CLIENTE", "QN10-VALOR", "Cliente")

    <WebMethod()>
    Public Function ConsultaSyvodex(ByVal jTellerXml As String) As String
        Return Clients.Consult(New JTeller(jTellerXml))
    End Function

    <WebMethod()>
    Public Function PagoSyvodex(ByVal jTellerXml As String) As String
        Dim j As New JTeller(jTellerXml)
        Return Clients.Pay(j, j.Amount("QN10-VALOR"))
    End Function

    <WebMethod()>
    Public Function ReversaSyvodex(ByVal jTellerXml As String) As String
        Return Clients.Reverse(New JTeller(jTellerXml))
    End Function
End Class

' Social-security forms (344-349): the option is the jTeller code; consult, pay or reverse a form.
<WebService(Namespace:="http://tempuri.org/")>
Public Class LORLETIX_mod
    Inherits WebService
    Private Shared ReadOnly Forms As New Ledger("lorletix", "NO.-FORMULARIO", "QN10-VALOR", "Formulario")

    <WebMethod()>
    Public Function Ejecutar(ByVal opcion As String, ByVal Xml As String) As String
        Dim j As New JTeller(Xml)
        Return Forms.Process(j, j.Amount("QN10-VALOR"))
    End Function
End Class

' The electricity distributor: bills by supply number (NIS); its proxy sends each call bare.
<WebService(Namespace:="http://tempuri.org/")>
Public Class wsUnionAldezo
    Inherits WebService
    Private Shared ReadOnly Supplies As New Ledger("ualdezo", "NIS", "QN10-VALOR", "NIS")

    <WebMethod(), SoapDocumentMethod("http://tempuri.org/realizarConsulta", ParameterStyle:=SoapParameterStyle.Bare)>
    Public Function realizarConsulta(ByVal xmlIn As String) As String
        Return Supplies.Consult(New JTeller(xmlIn))
    End Function

    <WebMethod(), SoapDocumentMethod("http://tempuri.org/realizaPago", ParameterStyle:=SoapParameterStyle.Bare)>
    Public Function realizaPago(ByVal xmlIn As String) As String
        Dim j As New JTeller(xmlIn)
        Return Supplies.Pay(j, j.Amount("QN10-VALOR"))
    End Function

    <WebMethod(), SoapDocumentMethod("http://tempuri.org/realizaReversion", ParameterStyle:=SoapParameterStyle.Bare)>
    Public Function realizaReversion(ByVal xmlIn As String) As String
        Return Supplies.Reverse(New JTeller(xmlIn))
    End Function
End Class

<WebService(Namespace:="http://tempuri.org/")>
Public Class CallaDex
    Inherits WebService
    Private Shared ReadOnly Accounts As New Ledger("calladex", "CODIGO", "QN10-VALOR", "Codigo")

    <WebMethod()>
    Public Function RealizarConsulta(ByVal xmlIn As String) As String
        Return Accounts.Consult(New JTeller(xmlIn))
    End Function

    <WebMethod()>
    Public Function RealizaPago(ByVal xmlIn As String) As String
        Dim j As New JTeller(xmlIn)
        Return Accounts.Pay(j, j.Amount("QN10-VALOR"))
    End Function

    <WebMethod()>
    Public Function RealizaReversion(ByVal xmlIn As String) As String
        Return Accounts.Reverse(New JTeller(xmlIn))
    End Function
End Class

' Card transactions (888, 889) on the cards it keeps.
<WebService(Namespace:="http://tempuri.org/")>
Public Class ProcesaTran
    Inherits WebService
    Private Shared ReadOnly Cards As New Ledger("procesatran", "QN16-NO.-DE-RECIBO-TARJETA", "QN10-VALOR", "Tarjeta")

    <WebMethod()>
    Public Function ProcesaTransaccion(ByVal sXML As String) As String
        Dim j As New JTeller(sXML)
        Return Cards.Process(j, j.Amount("QN10-VALOR"))
    End Function
End Class

' The cooperative bank's loans (825).
<WebService(Namespace:="http://tempuri.org/")>
Public Class wsQualalia
    Inherits WebService
    Private Shared ReadOnly Loans As New Ledger("qualalia", "QN10-NO.-DE-CUENTA", "QN10-VALOR", "Cuenta")

    <WebMethod()>
    Public Function XMLIn(ByVal pXML As String) As String
        Dim j As New JTeller(pXML)
        Return Loans.Process(j, j.Amount("QN10-VALOR"))
    End Function
End Class

' The insurance delegation's policies (377, 379-382).
<WebService(Namespace:="http://tempuri.org/")>
Public Class Sports
    Inherits WebService
    Private Shared ReadOnly Policies As New Ledger("delegacion", "NO.-POLIZA", "QN10-VALOR", "Poliza")

    <WebMethod()>
    Public Function Consulta(ByVal xmlIn As String) As String
        Return Policies.Consult(New JTeller(xmlIn))
    End Function

    <WebMethod()>
    Public Function Pago(ByVal xmlIn As String) As String
        Dim j As New JTeller(xmlIn)
        Return Policies.Pay(j, j.Amount("QN10-VALOR"))
    End Function

    <WebMethod()>
    Public Function Reversa(ByVal xmlIn As String) As String
        Return Policies.Reverse(New JTeller(xmlIn))
    End Function
End Class
