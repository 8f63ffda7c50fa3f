' Calls a remote SOAP operation that takes one XML document as a string and returns the service's
' reply as a string. The constructor fixes the endpoint once, from application settings or a
' built-in fallback address, and every later call goes to Me.Url. The call can be made blocking,
' or by calling BeginProcesarTransaccion and then EndProcesarTransaccion on the same instance with
' the IAsyncResult it returned.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace PagoTALRERIO

    <System.ComponentModel.DesignerCategoryAttribute("code"), System.Web.Services.WebServiceBindingAttribute(Name:="PagoTerceroSoap", [Namespace]:="http://tempuri.org/"), System.Diagnostics.DebuggerStepThroughAttribute()> _
    Public Class PagoTercero
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            ' A key that is present wins over the fallback address even if its value is empty,
            ' since only Nothing selects the Else branch.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.PagoTALRERIO.PagoTercero")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://pagotercero.example/wspagotercero/pagotercero.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ProcesarTransaccion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ProcesarTransaccion(ByVal xmlData As String) As String
            ' Invoke finds this method by the name given, wraps xmlData in one element and blocks
            ' for the reply; a SOAP fault or transport error is thrown from here.
            Dim results() As Object = Me.Invoke("ProcesarTransaccion", New Object() {xmlData})
            Return CType(results(0), String)
        End Function

        Public Function BeginProcesarTransaccion(ByVal xmlData As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcesarTransaccion", New Object() {xmlData}, callback, asyncState)
        End Function

        Public Function EndProcesarTransaccion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function
    End Class
End Namespace
