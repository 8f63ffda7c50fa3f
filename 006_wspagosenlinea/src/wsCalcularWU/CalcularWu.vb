Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace wsCalcularWU

    ''' <summary>
    ''' Proxy for remittance pricing and payment. tempuri.org is the ASMX default namespace and must
    ''' still equal what the service declares.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CalcularWuSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class CalcularWu
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The endpoint is read from appSettings. An empty value is kept as the URL; only a missing
        ''' key falls back to the fixed address.
        ''' </summary>
        Public Sub New()
            ' The base constructor has to run before Url is assigned, because the SOAP client
            ' state it sets up is what the Url property writes into.
            MyBase.New
            ' The setting is read again on every construction, and only this exact key is checked.
            ' Renaming the key makes every new proxy use the fixed address below.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsCalcularWU.CalcularWu")
            If (Not (urlSetting) Is Nothing) Then
                ' Nothing has already been excluded, so appending an empty string leaves the value
                ' as it was. Surrounding whitespace in the setting is kept as well.
                Me.Url = (urlSetting & "")
            Else
                ' This branch runs only when the key is absent. The host is compiled in, so
                ' changing it means rebuilding.
                Me.Url = "http://172.16.72.44/paginas/wu_h2h/calcularwu.asmx"
            End If
        End Sub

        ''' <summary>
        ''' Request and reply are XML documents carried as escaped strings, and nothing here
        ''' validates them. The request element takes the function name, so all four names in this
        ''' class are part of the message format.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Pago_Envio", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Pago_Envio(ByVal XmlIn As String) As String
            ' The string must equal the function name, because Invoke looks up the method metadata
            ' by it.
            Dim results() As Object = Me.Invoke("Pago_Envio", New Object() {XmlIn})
            ' With the wrapped parameter style the reply element is unpacked, so results holds
            ' exactly one item: the reply string. A SOAP fault is raised as an exception from
            ' Invoke, and this line is never reached.
            Return CType(results(0),String)
        End Function

        ''' <summary>
        ''' This returns at once, without waiting for the reply. It uses the same operation name and
        ''' single-argument array as the synchronous call. Each IAsyncResult it returns must be
        ''' passed to EndPago_Envio exactly once to collect the reply or the failure.
        ''' </summary>
        Public Function BeginPago_Envio(ByVal XmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Pago_Envio", New Object() {XmlIn}, callback, asyncState)
        End Function

        Public Function EndPago_Envio(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke blocks until the request finishes and rethrows any transport or SOAP
            ' failure. Errors therefore appear in the End call, not in the callback itself.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        ''' <summary>
        ''' The SOAPAction URI in this attribute is sent as an HTTP header, and the service routes
        ''' the request by it. The four operations differ only in this URI and in the name given to
        ''' Invoke, so both must change together.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConsultaPrevia_Envio", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultaPrevia_Envio(ByVal XmlIn As String) As String
            Dim results() As Object = Me.Invoke("ConsultaPrevia_Envio", New Object() {XmlIn})
            Return CType(results(0),String)
        End Function

        Public Function BeginConsultaPrevia_Envio(ByVal XmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ConsultaPrevia_Envio", New Object() {XmlIn}, callback, asyncState)
        End Function

        Public Function EndConsultaPrevia_Envio(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConsultaPrevia_Pay", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultaPrevia_Pay(ByVal XmlIn As String) As String
            ' The request is the same single escaped XML string as in Pago_Envio. Only the
            ' operation name tells the service which action to run on it.
            Dim results() As Object = Me.Invoke("ConsultaPrevia_Pay", New Object() {XmlIn})
            Return CType(results(0),String)
        End Function

        Public Function BeginConsultaPrevia_Pay(ByVal XmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ConsultaPrevia_Pay", New Object() {XmlIn}, callback, asyncState)
        End Function

        Public Function EndConsultaPrevia_Pay(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Pago_Pay", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Pago_Pay(ByVal XmlIn As String) As String
            ' Like the other operations, the call is blocking. Its duration is bounded only by the
            ' Timeout that the proxy inherits from its base class.
            Dim results() As Object = Me.Invoke("Pago_Pay", New Object() {XmlIn})
            Return CType(results(0),String)
        End Function

        Public Function BeginPago_Pay(ByVal XmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Pago_Pay", New Object() {XmlIn}, callback, asyncState)
        End Function

        Public Function EndPago_Pay(ByVal asyncResult As System.IAsyncResult) As String
            ' This mirrors the other End methods: the only element of the result array is cast to
            ' the declared reply type String.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class

End Namespace
