' Sends an option string and an XML string to one remote SOAP operation and returns its string
' reply. The endpoint comes from the application setting for this class when present, otherwise
' from a built-in address, and is fixed at construction. BeginEjecutar and EndEjecutar make the
' same call without blocking and must be paired on one instance.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace WebServiceLORLETIX

    <System.Diagnostics.DebuggerStepThroughAttribute(), System.Web.Services.WebServiceBindingAttribute(Name:="LORLETIX_modSoap", [Namespace]:="http://tempuri.org/"), System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class LORLETIX_mod
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.WebServiceLORLETIX.LORLETIX_mod")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://203.0.113.32/LORLETIX_mod/lorletix_mod.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Ejecutar", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function Ejecutar(ByVal opcion As String, ByVal Xml As String) As String
            ' The array must list opcion and Xml in this method's parameter order, because Invoke
            ' maps it to the signature by position; the return value is at index 0.
            Dim results() As Object = Me.Invoke("Ejecutar", New Object() {opcion, Xml})
            Return CType(results(0), String)
        End Function

        Public Function BeginEjecutar(ByVal opcion As String, ByVal Xml As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Ejecutar", New Object() {opcion, Xml}, callback, asyncState)
        End Function

        Public Function EndEjecutar(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke blocks until the call started by BeginEjecutar completes and rethrows any
            ' error that call met.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function
    End Class

End Namespace
