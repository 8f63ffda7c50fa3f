' A SOAP client for a remote service that passes XML text as strings to a query, a payment and a
' reversal operation, plus a parameterless call that returns a Boolean. Each operation has a
' blocking method built on Invoke and a Begin/End pair built on BeginInvoke/EndInvoke. The
' endpoint URL is fixed once in the constructor, from application settings or a built-in fallback
' address. Every call is document/literal with bare parameters, so the single string becomes the
' SOAP body element.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsUAldezo
    
    ''' <summary>
    ''' The binding name and namespace here, together with each method's action URI, must match the
    ''' service's WSDL or the server will not recognise the requests.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="wsUnionAldezoSoap", [Namespace]:="http://tempuri.org/"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class wsUnionAldezo
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' AppSettings returns Nothing when the key is absent, which sends construction to the
            ' fallback address below.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsUAldezo.wsUnionAldezo")
            If (Not (urlSetting) Is Nothing) Then
                ' Concatenating with an empty string leaves the configured text unchanged, so the
                ' setting is used as given.
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.4.55/wsUAldezo/wsUnionAldezo.asmx"
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/realizarConsulta", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function realizarConsulta(ByVal xmlIn As String) As String
            ' Invoke looks up the SOAP metadata by this method name, so the string must match the
            ' method's own name. Element 0 of the results holds the return value. A SOAP fault
            ' from the server surfaces here as an exception.
            Dim results() As Object = Me.Invoke("realizarConsulta", New Object() {xmlIn})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Returns at once without waiting for the reply. The callback runs when the reply arrives,
        ''' and the returned IAsyncResult must then be passed to EndrealizarConsulta to get the
        ''' string or the exception.
        ''' </summary>
        Public Function BeginrealizarConsulta(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("realizarConsulta", New Object() {xmlIn}, callback, asyncState)
        End Function
        
        Public Function EndrealizarConsulta(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke blocks if the reply has not yet arrived, and rethrows any fault raised by
            ' the call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/realizaPago", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function realizaPago(ByVal xmlIn As String) As String
            ' Same request pattern as realizarConsulta. The caller's XML is sent as is, without
            ' any checking here.
            Dim results() As Object = Me.Invoke("realizaPago", New Object() {xmlIn})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginrealizaPago(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("realizaPago", New Object() {xmlIn}, callback, asyncState)
        End Function
        
        Public Function EndrealizaPago(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/realizaReversion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function realizaReversion(ByVal xmlIn As String) As String
            ' Reversal uses the same string-in, string-out shape as the payment call.
            Dim results() As Object = Me.Invoke("realizaReversion", New Object() {xmlIn})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginrealizaReversion(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("realizaReversion", New Object() {xmlIn}, callback, asyncState)
        End Function
        
        Public Function EndrealizaReversion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/EcoA", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function EcoA() As Boolean
            ' New Object(-1) {} is an empty array (upper bound -1), so the request carries no
            ' arguments.
            Dim results() As Object = Me.Invoke("EcoA", New Object(-1) {})
            ' The reply is converted to Boolean, so a caller can use this as a yes/no check on the
            ' remote service.
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginEcoA(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EcoA", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Pair only with an IAsyncResult returned by BeginEcoA.
        ''' </summary>
        Public Function EndEcoA(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
    End Class
End Namespace
