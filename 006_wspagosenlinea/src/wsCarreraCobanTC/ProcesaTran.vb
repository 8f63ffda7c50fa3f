' Wraps a one-operation SOAP service on SoapHttpClientProtocol that sends an XML document as a
' single string and returns the reply as a string, leaving the structure of both documents to
' callers. The blocking ProcesaTransaccion and the Begin/End pair share one Invoke name. The
' endpoint is read from application settings in the constructor, with a built-in fallback address.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace wsCarreraCobanTC

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ProcesaTranSoap", [Namespace]:="http://tempuri.org/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ProcesaTran
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsCarreraCobanTC.ProcesaTran")
            ' A missing settings key yields Nothing, so the built-in address is used.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = (urlSetting & "")
            Else
                Me.Url = "http://172.16.4.20/wsCarreraCobanTC/ProcesaTran.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ProcesaTransaccion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ProcesaTransaccion(ByVal sXML As String) As String
            ' The string is escaped as text inside the sXML element, and element 0 of the results
            ' is the ProcesaTransaccionResult text.
            Dim results() As Object = Me.Invoke("ProcesaTransaccion", New Object() {sXML})
            Return CType(results(0),String)
        End Function

        Public Function BeginProcesaTransaccion(ByVal sXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcesaTransaccion", New Object() {sXML}, callback, asyncState)
        End Function

        Public Function EndProcesaTransaccion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class

End Namespace
