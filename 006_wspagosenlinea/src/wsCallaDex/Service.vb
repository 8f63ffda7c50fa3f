' Acts as a SOAP client for a remote service with three operations, each sending one XML string
' and returning one string. The constructor picks the endpoint once, from an application setting
' or a fixed fallback address. Every later call on the instance goes to Me.Url. Each operation has
' three forms: a blocking call through Invoke, and a Begin/End pair through BeginInvoke and
' EndInvoke. The End method must receive the IAsyncResult returned by its own Begin method. The
' name string passed to Invoke must match the method that carries the SoapDocumentMethod
' attribute, because the base class reads the SOAP action and message shape from that method.
Option Strict Off
Option Explicit On


Namespace wsCallaDex

    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://tempuri.org/"), _
     System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            ' When the key is missing, AppSettings returns Nothing, and the fixed address below is
            ' used instead.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsCallaDex.Service")
            If (Not (urlSetting) Is Nothing) Then
                ' A key that is present but empty is not Nothing, so the empty text becomes the
                ' URL and there is no fallback.
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://10.16.134.144/wsCallaDex/CallaDex.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RealizarConsulta", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function RealizarConsulta(ByVal xmlIn As String) As String
            ' Invoke wraps xmlIn as the single request element and blocks until the reply arrives.
            ' Element 0 of the result array is the operation's return value. SOAP faults and
            ' transport errors are thrown here, not returned.
            Dim results() As Object = Me.Invoke("RealizarConsulta", New Object() {xmlIn})
            Return CType(results(0), String)
        End Function

        Public Function BeginRealizarConsulta(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once. The optional callback runs when the reply arrives, and asyncState
            ' comes back through IAsyncResult.AsyncState.
            Return Me.BeginInvoke("RealizarConsulta", New Object() {xmlIn}, callback, asyncState)
        End Function

        Public Function EndRealizarConsulta(ByVal asyncResult As System.IAsyncResult) As String
            ' Blocks until the matching BeginRealizarConsulta finishes. Any fault from that call
            ' is raised here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RealizaPago", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function RealizaPago(ByVal xmlIn As String) As String
            ' Works the same way as RealizarConsulta, but sends to the RealizaPago action.
            Dim results() As Object = Me.Invoke("RealizaPago", New Object() {xmlIn})
            Return CType(results(0), String)
        End Function

        Public Function BeginRealizaPago(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("RealizaPago", New Object() {xmlIn}, callback, asyncState)
        End Function

        Public Function EndRealizaPago(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RealizaReversion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function RealizaReversion(ByVal xmlIn As String) As String
            ' Works the same way as RealizarConsulta, but sends to the RealizaReversion action.
            Dim results() As Object = Me.Invoke("RealizaReversion", New Object() {xmlIn})
            Return CType(results(0), String)
        End Function

        Public Function BeginRealizaReversion(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("RealizaReversion", New Object() {xmlIn}, callback, asyncState)
        End Function

        Public Function EndRealizaReversion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function
    End Class

End Namespace
