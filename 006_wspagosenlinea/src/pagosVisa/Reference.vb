' Client for a remote SOAP service with six operations: GenericSocket, which takes a string and a
' license, PagoTarjeta and AdelantoEfectivo, which take card, currency, amount and document
' arguments, one Rev operation for each of those two, and IsGood, which takes a card and a
' currency number. Each operation has a blocking form and a Begin/End pair that sends the same
' argument array. All operations except GenericSocket and IsGood return an array of
' DatosRespuesta, the reply record declared at the end of the file, and IsGood returns one record.
' The endpoint is fixed in the constructor and is not read from settings.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace pagosVisa
    
    <System.Web.Services.WebServiceBindingAttribute(Name:="WS_T_VisaSoap", [Namespace]:="http://tempuri.org/vianet_visa/WS_T_Visa"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class WS_T_Visa
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' No application setting is consulted, so pointing this client at another host means
            ' assigning Url after construction and before the first call.
            Me.Url = "http://visaweb.example/web/vianet_visa/ws_t_visa.asmx"
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/vianet_visa/WS_T_Visa/GenericSocket", RequestNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", ResponseNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GenericSocket(ByVal Trama As String, ByVal Licencia As String) As String
            ' Trama and Licencia are sent as two wrapped elements in the service namespace, and
            ' the reply string is returned unchanged.
            Dim results() As Object = Me.Invoke("GenericSocket", New Object() {Trama, Licencia})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGenericSocket(ByVal Trama As String, ByVal Licencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GenericSocket", New Object() {Trama, Licencia}, callback, asyncState)
        End Function
        
        Public Function EndGenericSocket(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/vianet_visa/WS_T_Visa/PagoTarjeta", RequestNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", ResponseNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PagoTarjeta(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Efectivo As Double, ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, ByVal NoDoc As String, ByVal Agencia As Integer, ByVal Usuario As String, ByVal Licencia As String) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> DatosRespuesta()
            ' The array must follow this method's parameter order because Invoke maps it to the
            ' signature by position; swapping Efectivo and ChequeP would send each amount under
            ' the other's element name.
            Dim results() As Object = Me.Invoke("PagoTarjeta", New Object() {Medio, Moneda, Tarjeta, Efectivo, ChequeP, ChequeL, ChequeE, NoDoc, Agencia, Usuario, Licencia})
            ' The cast only retypes the deserialized array; its length is whatever the reply
            ' contained, so callers must check it before reading an element.
            Return CType(results(0),DatosRespuesta())
        End Function
        
        Public Function BeginPagoTarjeta(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Efectivo As Double, ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, ByVal NoDoc As String, ByVal Agencia As Integer, ByVal Usuario As String, ByVal Licencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Sends exactly the argument array of PagoTarjeta; the outcome is read by passing the
            ' returned IAsyncResult to EndPagoTarjeta on this same instance.
            Return Me.BeginInvoke("PagoTarjeta", New Object() {Medio, Moneda, Tarjeta, Efectivo, ChequeP, ChequeL, ChequeE, NoDoc, Agencia, Usuario, Licencia}, callback, asyncState)
        End Function
        
        Public Function EndPagoTarjeta(ByVal asyncResult As System.IAsyncResult) As DatosRespuesta()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' EndInvoke blocks until the reply arrives and rethrows any fault raised while the
            ' call ran, so those errors surface here.
            Return CType(results(0),DatosRespuesta())
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/vianet_visa/WS_T_Visa/RevPagoTarjeta", RequestNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", ResponseNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RevPagoTarjeta(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, ByVal NoDoc As String, ByVal Licencia As String) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> DatosRespuesta()
            ' Carries one Monto in place of the four amounts of PagoTarjeta and no Agencia or
            ' Usuario; Medio, Moneda, Tarjeta and NoDoc are sent as given, with no lookup of an
            ' earlier payment on this side.
            Dim results() As Object = Me.Invoke("RevPagoTarjeta", New Object() {Medio, Moneda, Tarjeta, Monto, NoDoc, Licencia})
            Return CType(results(0),DatosRespuesta())
        End Function
        
        Public Function BeginRevPagoTarjeta(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, ByVal NoDoc As String, ByVal Licencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("RevPagoTarjeta", New Object() {Medio, Moneda, Tarjeta, Monto, NoDoc, Licencia}, callback, asyncState)
        End Function
        
        Public Function EndRevPagoTarjeta(ByVal asyncResult As System.IAsyncResult) As DatosRespuesta()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DatosRespuesta())
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/vianet_visa/WS_T_Visa/AdelantoEfectivo", RequestNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", ResponseNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdelantoEfectivo(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, ByVal FechaVence As String, ByVal NoDoc As String, ByVal Agencia As Integer, ByVal Usuario As String, ByVal Licencia As String) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> DatosRespuesta()
            ' FechaVence is a string and goes out exactly as passed, so its format is up to the
            ' caller; unlike its Rev operation, this one takes no Medio.
            Dim results() As Object = Me.Invoke("AdelantoEfectivo", New Object() {Moneda, Tarjeta, Monto, FechaVence, NoDoc, Agencia, Usuario, Licencia})
            Return CType(results(0),DatosRespuesta())
        End Function
        
        Public Function BeginAdelantoEfectivo(ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, ByVal FechaVence As String, ByVal NoDoc As String, ByVal Agencia As Integer, ByVal Usuario As String, ByVal Licencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The order matches AdelantoEfectivo, which has no Medio, so an argument array copied
            ' from the payment methods would shift every value by one position.
            Return Me.BeginInvoke("AdelantoEfectivo", New Object() {Moneda, Tarjeta, Monto, FechaVence, NoDoc, Agencia, Usuario, Licencia}, callback, asyncState)
        End Function
        
        Public Function EndAdelantoEfectivo(ByVal asyncResult As System.IAsyncResult) As DatosRespuesta()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DatosRespuesta())
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/vianet_visa/WS_T_Visa/RevAdelantoEfectivo", RequestNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", ResponseNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RevAdelantoEfectivo(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, ByVal NoDoc As String, ByVal Licencia As String) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> DatosRespuesta()
            ' Same argument list as RevPagoTarjeta, sent under a different operation name and
            ' SOAPAction.
            Dim results() As Object = Me.Invoke("RevAdelantoEfectivo", New Object() {Medio, Moneda, Tarjeta, Monto, NoDoc, Licencia})
            Return CType(results(0),DatosRespuesta())
        End Function
        
        Public Function BeginRevAdelantoEfectivo(ByVal Medio As VMedio, ByVal Moneda As VMoneda, ByVal Tarjeta As String, ByVal Monto As Double, ByVal NoDoc As String, ByVal Licencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("RevAdelantoEfectivo", New Object() {Medio, Moneda, Tarjeta, Monto, NoDoc, Licencia}, callback, asyncState)
        End Function
        
        Public Function EndRevAdelantoEfectivo(ByVal asyncResult As System.IAsyncResult) As DatosRespuesta()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DatosRespuesta())
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/vianet_visa/WS_T_Visa/IsGood", RequestNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", ResponseNamespace:="http://tempuri.org/vianet_visa/WS_T_Visa", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsGood(ByVal Tarjeta As String, ByVal Moneda As Integer) As DatosRespuesta
            ' Moneda is an Integer here, not the VMoneda the other operations take, and the reply
            ' is one DatosRespuesta rather than an array.
            Dim results() As Object = Me.Invoke("IsGood", New Object() {Tarjeta, Moneda})
            Return CType(results(0),DatosRespuesta)
        End Function
        
        Public Function BeginIsGood(ByVal Tarjeta As String, ByVal Moneda As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("IsGood", New Object() {Tarjeta, Moneda}, callback, asyncState)
        End Function
        
        Public Function EndIsGood(ByVal asyncResult As System.IAsyncResult) As DatosRespuesta
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DatosRespuesta)
        End Function
    End Class
    
    ''' <summary>
    ''' Each public field is read from a child element of the same name in the service namespace; an
    ''' element missing from the reply leaves its field at the default, 0 for the numbers and
    ''' Nothing for the strings.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/vianet_visa/WS_T_Visa")>  _
    Public Class DatosRespuesta
        
        ''' <summary>
        ''' A reply value outside the Int32 range makes deserialization throw instead of being
        ''' truncated.
        ''' </summary>
        Public Codigo As Integer
        
        Public Atributo As String
        
        Public Monto As Double
        
        Public Mensajes As String
    End Class
End Namespace
