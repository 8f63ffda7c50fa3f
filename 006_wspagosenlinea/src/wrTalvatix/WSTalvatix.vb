' Client for a remote SOAP service with operations that query remisiones by plate or by series and
' number, pay one, and reverse a payment given a receipt. Every operation uses RPC-style encoded
' SOAP with one request and response namespace, sends the caller's user name and password as
' ordinary parameters on each call, and returns the service's reply as a single string that
' nothing here parses. The endpoint comes from application settings when the key exists, otherwise
' from a built-in address, and each operation also has a Begin/End pair.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wrTalvatix
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WSTalvatixBinding", [Namespace]:="http://meltario/WSTalvatix.wsdl"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class WSTalvatix
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' Read once per instance; a present key replaces the fallback even when empty, because
            ' only Nothing selects the Else branch.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wrTalvatix.WSTalvatix")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://remisiones.example/wstalvatix/WSTalvatix"
            End If
        End Sub
        
        ''' <summary>
        ''' The empty first argument sends an empty SOAPAction header. The name given to Invoke
        ''' becomes the request element in the WSTalvatix namespace, and the reply is read from an
        ''' accessor named return.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="WSTalvatix", ResponseNamespace:="WSTalvatix")>  _
        Public Function consultaRemision(ByVal tipoPlaca As String, ByVal numeroPlaca As String, ByVal usuario As String, ByVal passw As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Arguments are encoded under accessors named after this method's parameters, so
            ' renaming tipoPlaca or numeroPlaca changes what the service receives.
            Dim results() As Object = Me.Invoke("consultaRemision", New Object() {tipoPlaca, numeroPlaca, usuario, passw})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginconsultaRemision(ByVal tipoPlaca As String, ByVal numeroPlaca As String, ByVal usuario As String, ByVal passw As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' BeginInvoke sends the same four arguments without blocking; EndconsultaRemision must
            ' receive the IAsyncResult returned here.
            Return Me.BeginInvoke("consultaRemision", New Object() {tipoPlaca, numeroPlaca, usuario, passw}, callback, asyncState)
        End Function
        
        Public Function EndconsultaRemision(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' EndInvoke rethrows any fault or transport error from the call, and the value of the
            ' return accessor sits at index 0.
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="WSTalvatix", ResponseNamespace:="WSTalvatix")>  _
        Public Function pagaRemision(ByVal pFechaPago As Date, ByVal pMonto As Decimal, ByVal pTipoRemision As String, ByVal pNumeroRemision As String, ByVal pRecibo As String, ByVal pUsuario As String, ByVal pPassw As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' pFechaPago goes out as an encoded dateTime and pMonto as a decimal, so the amount
            ' keeps its exact decimal digits. pRecibo is the only transaction value
            ' reversaTransaccion accepts, so a caller that may need to reverse this payment must
            ' keep it.
            Dim results() As Object = Me.Invoke("pagaRemision", New Object() {pFechaPago, pMonto, pTipoRemision, pNumeroRemision, pRecibo, pUsuario, pPassw})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginpagaRemision(ByVal pFechaPago As Date, ByVal pMonto As Decimal, ByVal pTipoRemision As String, ByVal pNumeroRemision As String, ByVal pRecibo As String, ByVal pUsuario As String, ByVal pPassw As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Sends the seven arguments in pagaRemision's order; EndpagaRemision returns the
            ' string reply or rethrows a failure.
            Return Me.BeginInvoke("pagaRemision", New Object() {pFechaPago, pMonto, pTipoRemision, pNumeroRemision, pRecibo, pUsuario, pPassw}, callback, asyncState)
        End Function
        
        Public Function EndpagaRemision(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="WSTalvatix", ResponseNamespace:="WSTalvatix")>  _
        Public Function reversaTransaccion(ByVal pRecibo As String, ByVal pUsuario As String, ByVal pPassw As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Takes only the receipt and credentials, so no amount or plate is checked on this
            ' side before the request goes out.
            Dim results() As Object = Me.Invoke("reversaTransaccion", New Object() {pRecibo, pUsuario, pPassw})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginreversaTransaccion(ByVal pRecibo As String, ByVal pUsuario As String, ByVal pPassw As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("reversaTransaccion", New Object() {pRecibo, pUsuario, pPassw}, callback, asyncState)
        End Function
        
        Public Function EndreversaTransaccion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="WSTalvatix", ResponseNamespace:="WSTalvatix")>  _
        Public Function consultaRemisionXNumeroxml(ByVal pSerie As String, ByVal pNumeroRemision As String, ByVal usuario As String, ByVal passw As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Same arguments and types as consultaRemisionXNumero; the two differ only in the
            ' remote operation name, which becomes the request element.
            Dim results() As Object = Me.Invoke("consultaRemisionXNumeroxml", New Object() {pSerie, pNumeroRemision, usuario, passw})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginconsultaRemisionXNumeroxml(ByVal pSerie As String, ByVal pNumeroRemision As String, ByVal usuario As String, ByVal passw As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("consultaRemisionXNumeroxml", New Object() {pSerie, pNumeroRemision, usuario, passw}, callback, asyncState)
        End Function
        
        Public Function EndconsultaRemisionXNumeroxml(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="WSTalvatix", ResponseNamespace:="WSTalvatix")>  _
        Public Function consultaRemisionXml(ByVal pTipoPlaca As String, ByVal pNumeroPlaca As String, ByVal usuario As String, ByVal passw As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Same shape as consultaRemision, but its first two parameters are named pTipoPlaca
            ' and pNumeroPlaca, and those names become the encoded accessor names sent to the
            ' service.
            Dim results() As Object = Me.Invoke("consultaRemisionXml", New Object() {pTipoPlaca, pNumeroPlaca, usuario, passw})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginconsultaRemisionXml(ByVal pTipoPlaca As String, ByVal pNumeroPlaca As String, ByVal usuario As String, ByVal passw As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("consultaRemisionXml", New Object() {pTipoPlaca, pNumeroPlaca, usuario, passw}, callback, asyncState)
        End Function
        
        Public Function EndconsultaRemisionXml(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="WSTalvatix", ResponseNamespace:="WSTalvatix")>  _
        Public Function consultaRemisionXNumero(ByVal pSerie As String, ByVal pNumeroRemision As String, ByVal usuario As String, ByVal passw As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Every operation here sends an empty SOAPAction, so the string passed to Invoke is
            ' what tells this request apart from consultaRemisionXNumeroxml on the wire.
            Dim results() As Object = Me.Invoke("consultaRemisionXNumero", New Object() {pSerie, pNumeroRemision, usuario, passw})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginconsultaRemisionXNumero(ByVal pSerie As String, ByVal pNumeroRemision As String, ByVal usuario As String, ByVal passw As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("consultaRemisionXNumero", New Object() {pSerie, pNumeroRemision, usuario, passw}, callback, asyncState)
        End Function
        
        Public Function EndconsultaRemisionXNumero(ByVal asyncResult As System.IAsyncResult) As String
            ' Returns the reply text unchanged; any parsing of it is left to the caller.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
