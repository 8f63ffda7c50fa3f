' Acts as a SOAP client for a service with four operations: account lookup, lookup by three string
' keys, payment and reversal. All four return an objRespuesta. Unlike the other clients, these
' operations take typed arguments. They are packed into an object array in the exact order the
' service expects, so the argument order in each array must match the remote parameter order. The
' endpoint is chosen once in the constructor, from an application setting or a fallback address.
' Each operation also has a Begin/End pair, and End must be given the IAsyncResult from its
' matching Begin.
Option Strict Off
Option Explicit On


Namespace wsIusiMeltario

    <System.Web.Services.WebServiceBindingAttribute(Name:="WSIUSIMIXCOSoap", [Namespace]:="http://tempuri.org/"), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Diagnostics.DebuggerStepThroughAttribute()> _
    Public Class WSIUSIMIXCO
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsIusiMeltario.WSIUSIMIXCO")
            ' A key that exists with an empty value is taken as the URL; only a missing key uses
            ' the fallback.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://websvrbk/WebSetupIUSI/WSIusiMeltario.asmx"
            End If
        End Sub

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConsultaCuenta", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ConsultaCuenta(ByVal PNumeroCuenta As Integer, ByVal Agencia As String, ByVal cajero As String) As objRespuesta
            ' The base class serializes the three values as wrapped child elements in this order
            ' and deserializes the reply into objRespuesta. PNumeroCuenta is an Integer here, so
            ' an account number above 2,147,483,647 cannot be sent through this call, though
            ' Pago_Iusi accepts it as a Long.
            Dim results() As Object = Me.Invoke("ConsultaCuenta", New Object() {PNumeroCuenta, Agencia, cajero})
            Return CType(results(0), objRespuesta)
        End Function

        Public Function BeginConsultaCuenta(ByVal PNumeroCuenta As Integer, ByVal Agencia As String, ByVal cajero As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ConsultaCuenta", New Object() {PNumeroCuenta, Agencia, cajero}, callback, asyncState)
        End Function

        Public Function EndConsultaCuenta(ByVal asyncResult As System.IAsyncResult) As objRespuesta
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), objRespuesta)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConsultaFincaFolioLibro", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ConsultaFincaFolioLibro(ByVal PFinca As String, ByVal PFolio As String, ByVal PLibro As String, ByVal Agencia As String, ByVal Cajero As String) As objRespuesta
            ' All five values are strings, so leading zeros in finca, folio or libro reach the
            ' service unchanged.
            Dim results() As Object = Me.Invoke("ConsultaFincaFolioLibro", New Object() {PFinca, PFolio, PLibro, Agencia, Cajero})
            Return CType(results(0), objRespuesta)
        End Function

        Public Function BeginConsultaFincaFolioLibro(ByVal PFinca As String, ByVal PFolio As String, ByVal PLibro As String, ByVal Agencia As String, ByVal Cajero As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ConsultaFincaFolioLibro", New Object() {PFinca, PFolio, PLibro, Agencia, Cajero}, callback, asyncState)
        End Function

        Public Function EndConsultaFincaFolioLibro(ByVal asyncResult As System.IAsyncResult) As objRespuesta
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), objRespuesta)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Pago_Iusi", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function Pago_Iusi(ByVal PNumeroDocumento As Integer, ByVal PNumeroCuenta As Long, ByVal PMulta As Decimal, ByVal PagoTotal As Decimal, ByVal intSecuencial As Integer) As objRespuesta
            ' The array order is document, account, fine, total, sequence. Swapping two entries of
            ' the same type, such as PMulta and PagoTotal, would still serialize without error,
            ' but it would send the amounts under the wrong element names' positions.
            Dim results() As Object = Me.Invoke("Pago_Iusi", New Object() {PNumeroDocumento, PNumeroCuenta, PMulta, PagoTotal, intSecuencial})
            Return CType(results(0), objRespuesta)
        End Function

        Public Function BeginPago_Iusi(ByVal PNumeroDocumento As Integer, ByVal PNumeroCuenta As Long, ByVal PMulta As Decimal, ByVal PagoTotal As Decimal, ByVal intSecuencial As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The callback runs on completion; EndPago_Iusi must then be called with the returned
            ' IAsyncResult to get the objRespuesta.
            Return Me.BeginInvoke("Pago_Iusi", New Object() {PNumeroDocumento, PNumeroCuenta, PMulta, PagoTotal, intSecuencial}, callback, asyncState)
        End Function

        Public Function EndPago_Iusi(ByVal asyncResult As System.IAsyncResult) As objRespuesta
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), objRespuesta)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Reversion_Iusi", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function Reversion_Iusi(ByVal PNumeroCuenta As Long, ByVal PNumeroDocumento As Long, ByVal PagoTotal As Decimal, ByVal PMulta As Decimal, ByVal intSecuencial As Integer) As objRespuesta
            ' The order here differs from Pago_Iusi: account comes before document, and PagoTotal
            ' before PMulta. Both document and account are Long in this call.
            Dim results() As Object = Me.Invoke("Reversion_Iusi", New Object() {PNumeroCuenta, PNumeroDocumento, PagoTotal, PMulta, intSecuencial})
            Return CType(results(0), objRespuesta)
        End Function

        Public Function BeginReversion_Iusi(ByVal PNumeroCuenta As Long, ByVal PNumeroDocumento As Long, ByVal PagoTotal As Decimal, ByVal PMulta As Decimal, ByVal intSecuencial As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Reversion_Iusi", New Object() {PNumeroCuenta, PNumeroDocumento, PagoTotal, PMulta, intSecuencial}, callback, asyncState)
        End Function

        Public Function EndReversion_Iusi(ByVal asyncResult As System.IAsyncResult) As objRespuesta
            ' Blocks until the reversal reply arrives, or throws the fault it produced.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), objRespuesta)
        End Function
    End Class

    ''' <summary>
    ''' Holds the reply of every operation in this client. It is deserialized by matching element
    ''' names in the given XML namespace to the public fields.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")> _
    Public Class objRespuesta

        ''' <summary>
        ''' The return code is kept as text, so callers compare strings rather than numbers. A reply
        ''' that omits this element leaves the field as Nothing.
        ''' </summary>
        Public GCodigoRetorno As String

        Public GMensaje As String

        ''' <summary>
        ''' The sequence number is returned as a String, even though Pago_Iusi and Reversion_Iusi
        ''' send intSecuencial as an Integer.
        ''' </summary>
        Public GSecuencial As String
    End Class

End Namespace
