' Wraps a remote SOAP service for querying and paying installment extras on a card account, built
' on the framework's SoapHttpClientProtocol. Each operation appears three times: a blocking method
' that calls Invoke, and a Begin/End pair that runs the same call asynchronously. End must receive
' the IAsyncResult returned by the matching Begin on the same instance. Arguments travel as an
' object array in parameter order, and the reply comes back as element 0 of the result array, cast
' to one of the plain field classes below, which the XmlSerializer fills from the response body.
' The endpoint is chosen once, in the constructor.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsAdmEXVC

    ''' <summary>
    ''' Wire names come from the SoapDocumentMethod attributes, which use literal, wrapped document
    ''' style, so each call sends one request element holding one child element per parameter.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Pagos anticipados EX/VCSoap", [Namespace]:="http://tc.banco.example/extras"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class PagosanticipadosEXVC
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Reads the endpoint from the application settings key. AppSettings yields Nothing when
        ''' the key is absent, and then the built-in default address is used. The Url property can
        ''' still be reassigned after construction, before any call.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsAdmEXVC.Pagos anticipados EX/VC")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = (urlSetting & "")
            Else
                Me.Url = "http://nt-wsprod/wstarjetas/wsadmexvc/opeexvc.asmx"
            End If
        End Sub

        ''' <summary>
        ''' The SOAP action and element names differ from the VB method name: on the wire the
        ''' request is ConsultaExtrasVigentes and the result element is
        ''' ConsultaExtrasVigentesResult.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tc.banco.example/extras/ConsultaExtrasVigentes", RequestElementName:="ConsultaExtrasVigentes", RequestNamespace:="http://tc.banco.example/extras", ResponseElementName:="ConsultaExtrasVigentesResponse", ResponseNamespace:="http://tc.banco.example/extras", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultaExtrafinanciamientos(ByVal Cuenta As String, ByVal Moneda As Monedas, ByVal IncluyeVC As IncluirVC, ByVal Licencia As String) As <System.Xml.Serialization.XmlElementAttribute("ConsultaExtrasVigentesResult")> RespuestaExtras
            ' Invoke finds this operation's metadata by this string, so it must equal the VB
            ' method name exactly. The array order must match the parameter list, so Cuenta,
            ' Moneda, IncluyeVC and Licencia become the first through fourth child elements.
            Dim results() As Object = Me.Invoke("ConsultaExtrafinanciamientos", New Object() {Cuenta, Moneda, IncluyeVC, Licencia})
            Return CType(results(0),RespuestaExtras)
        End Function

        ''' <summary>
        ''' Starts the same request without blocking. The callback, if given, fires when the reply
        ''' arrives, and asyncState is handed back through the IAsyncResult.
        ''' </summary>
        Public Function BeginConsultaExtrafinanciamientos(ByVal Cuenta As String, ByVal Moneda As Monedas, ByVal IncluyeVC As IncluirVC, ByVal Licencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ConsultaExtrafinanciamientos", New Object() {Cuenta, Moneda, IncluyeVC, Licencia}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Blocks until the call started by BeginConsultaExtrafinanciamientos completes. Any SOAP
        ''' fault or transport error is thrown here rather than at Begin.
        ''' </summary>
        Public Function EndConsultaExtrafinanciamientos(ByVal asyncResult As System.IAsyncResult) As RespuestaExtras
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RespuestaExtras)
        End Function

        ''' <summary>
        ''' Maps to the wire operation ConsultaExtraEspecifico. The reply is a single RespuestaExtra
        ''' whose Extra field carries the detail for the authorization number sent in NoAuto.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tc.banco.example/extras/ConsultaExtraEspecifico", RequestElementName:="ConsultaExtraEspecifico", RequestNamespace:="http://tc.banco.example/extras", ResponseElementName:="ConsultaExtraEspecificoResponse", ResponseNamespace:="http://tc.banco.example/extras", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultaExtrafinanciamiento(ByVal Cuenta As String, ByVal Moneda As Monedas, ByVal NoAuto As String, ByVal TipoPago As TipoPagoExtra, ByVal NoCuotas As Integer, ByVal CobraRecargo As CobraRecargo, ByVal Licencia As String) As <System.Xml.Serialization.XmlElementAttribute("ConsultaExtraEspecificoResult")> RespuestaExtra
            Dim results() As Object = Me.Invoke("ConsultaExtrafinanciamiento", New Object() {Cuenta, Moneda, NoAuto, TipoPago, NoCuotas, CobraRecargo, Licencia})
            Return CType(results(0),RespuestaExtra)
        End Function

        Public Function BeginConsultaExtrafinanciamiento(ByVal Cuenta As String, ByVal Moneda As Monedas, ByVal NoAuto As String, ByVal TipoPago As TipoPagoExtra, ByVal NoCuotas As Integer, ByVal CobraRecargo As CobraRecargo, ByVal Licencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ConsultaExtrafinanciamiento", New Object() {Cuenta, Moneda, NoAuto, TipoPago, NoCuotas, CobraRecargo, Licencia}, callback, asyncState)
        End Function

        Public Function EndConsultaExtrafinanciamiento(ByVal asyncResult As System.IAsyncResult) As RespuestaExtra
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RespuestaExtra)
        End Function

        ''' <summary>
        ''' Wire operation AnticipoPago. The reply is a DatosRespuesta array read from the
        ''' AnticipoPagoResult wrapper element, with one item per child element and items declared
        ''' non-nullable.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tc.banco.example/extras/AnticipoPago", RequestElementName:="AnticipoPago", RequestNamespace:="http://tc.banco.example/extras", ResponseElementName:="AnticipoPagoResponse", ResponseNamespace:="http://tc.banco.example/extras", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AnticipoPago01(ByVal Medio As Medio, ByVal Tarjeta As String, ByVal Moneda As Monedas, ByVal Efectivo As Double, ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, ByVal NoAuto As String, ByVal TipoPago As TipoPagoExtra, ByVal CorreFec As CorreFechas, ByVal CobraRec As CobraRecargo, ByVal Licencia As String, ByVal Agencia As Integer, ByVal usuario As String) As <System.Xml.Serialization.XmlArrayAttribute("AnticipoPagoResult"), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> DatosRespuesta()
            ' The four amounts Efectivo, ChequeP, ChequeL and ChequeE are sent as separate Double
            ' elements in that order, followed by the authorization, payment options, Licencia,
            ' Agencia and usuario. That makes fourteen entries in all, matching the fourteen
            ' parameters.
            Dim results() As Object = Me.Invoke("AnticipoPago01", New Object() {Medio, Tarjeta, Moneda, Efectivo, ChequeP, ChequeL, ChequeE, NoAuto, TipoPago, CorreFec, CobraRec, Licencia, Agencia, usuario})
            Return CType(results(0),DatosRespuesta())
        End Function

        Public Function BeginAnticipoPago01(ByVal Medio As Medio, ByVal Tarjeta As String, ByVal Moneda As Monedas, ByVal Efectivo As Double, ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, ByVal NoAuto As String, ByVal TipoPago As TipoPagoExtra, ByVal CorreFec As CorreFechas, ByVal CobraRec As CobraRecargo, ByVal Licencia As String, ByVal Agencia As Integer, ByVal usuario As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("AnticipoPago01", New Object() {Medio, Tarjeta, Moneda, Efectivo, ChequeP, ChequeL, ChequeE, NoAuto, TipoPago, CorreFec, CobraRec, Licencia, Agencia, usuario}, callback, asyncState)
        End Function

        Public Function EndAnticipoPago01(ByVal asyncResult As System.IAsyncResult) As DatosRespuesta()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DatosRespuesta())
        End Function

        ''' <summary>
        ''' Wire operation AnticipoPagoReversa. It takes the card, currency, total amount and
        ''' document reference, and returns the same DatosRespuesta array shape as AnticipoPago01.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tc.banco.example/extras/AnticipoPagoReversa", RequestElementName:="AnticipoPagoReversa", RequestNamespace:="http://tc.banco.example/extras", ResponseElementName:="AnticipoPagoReversaResponse", ResponseNamespace:="http://tc.banco.example/extras", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AnticipoPago02(ByVal Tarjeta As String, ByVal Moneda As Monedas, ByVal MontoTotal As Double, ByVal Documento As String, ByVal Licencia As String) As <System.Xml.Serialization.XmlArrayAttribute("AnticipoPagoReversaResult"), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> DatosRespuesta()
            Dim results() As Object = Me.Invoke("AnticipoPago02", New Object() {Tarjeta, Moneda, MontoTotal, Documento, Licencia})
            Return CType(results(0),DatosRespuesta())
        End Function

        Public Function BeginAnticipoPago02(ByVal Tarjeta As String, ByVal Moneda As Monedas, ByVal MontoTotal As Double, ByVal Documento As String, ByVal Licencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Uses the same Invoke name and argument order as AnticipoPago02, so both paths share
            ' that method's SOAP metadata.
            Return Me.BeginInvoke("AnticipoPago02", New Object() {Tarjeta, Moneda, MontoTotal, Documento, Licencia}, callback, asyncState)
        End Function

        Public Function EndAnticipoPago02(ByVal asyncResult As System.IAsyncResult) As DatosRespuesta()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DatosRespuesta())
        End Function
    End Class

    ''' <summary>
    ''' Reply of ConsultaExtrafinanciamientos: CodigoRes and Descripcion come back alongside NoAuto,
    ''' and Extras holds the returned DatosExtras items.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tc.banco.example/extras")>  _
    Public Class RespuestaExtras

        Public CodigoRes As Integer

        Public Descripcion As String

        Public NoAuto As String

        ''' <summary>
        ''' Serialized as an Extras wrapper element with one DatosExtras child per entry, and the
        ''' items are declared non-nullable.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Extras() As DatosExtras
    End Class

    ''' <summary>
    ''' One entry of the list reply. Dates and the rate arrive as strings, so any parsing or
    ''' formatting is left to the caller, and numeric fields absent from the reply keep their
    ''' default zero.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tc.banco.example/extras")>  _
    Public Class DatosExtras

        Public Correlativo As Integer

        Public NoAuto As String

        Public FechaInicio As String

        Public FechaFinal As String

        Public NoCuotas As Integer

        Public CuotasP As Integer

        Public Descripcion As String

        Public CuotaCapital As Double

        Public SaldoWareHouse As Double

        Public Tasa As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tc.banco.example/extras")>  _
    Public Class DatosRespuesta

        Public Codigo As Integer

        Public Descripcion As String

        Public ErrorInterno As String

        Public NoAuto As String
    End Class

    ''' <summary>
    ''' Detail carried inside RespuestaExtra.Extra. As in DatosExtras, the dates stay strings, while
    ''' MontoPago, NuevoSaldo and ValorRecargo are Doubles and therefore subject to binary
    ''' floating-point rounding.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tc.banco.example/extras")>  _
    Public Class DatosExtra

        Public NoAuto As String

        Public FechaInicio As String

        Public FechaFinal As String

        Public NoCuotas As Integer

        Public MontoPago As Double

        Public NuevoSaldo As Double

        Public FechaReinicioCFechas As String

        Public FechaReinicioSFechas As String

        Public ValorRecargo As Double
    End Class

    ''' <summary>
    ''' Reply of ConsultaExtrafinanciamiento. Extra stays Nothing when the reply has no Extra
    ''' element, so check it before reading its fields.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tc.banco.example/extras")>  _
    Public Class RespuestaExtra

        Public CodigoRes As Integer

        Public Descripcion As String

        Public NoAuto As String

        Public Extra As DatosExtra
    End Class

End Namespace
