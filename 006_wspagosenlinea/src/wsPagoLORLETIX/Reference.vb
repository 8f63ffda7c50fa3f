' Wraps a remote SOAP payment service in one client class whose operations each send a
' document/literal wrapped request and cast the first returned element to the declared result
' type. Every operation comes in three forms: a blocking call through Invoke, and a BeginX/EndX
' pair through BeginInvoke and EndInvoke. The Begin and End methods pass the same operation name,
' so they reuse the blocking method's SOAP metadata and parameter list. The constructor fixes the
' endpoint for each instance from application settings and falls back to a built-in address. Three
' reply classes receive the server's fields through XML serialization in the binding's namespace.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsPagoLORLETIX
    
    ''' <summary>
    ''' Url, timeout and connection settings are per-instance state inherited from
    ''' SoapHttpClientProtocol, so changing them on one object leaves the others alone; each new
    ''' instance reads the configured endpoint again in its constructor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' AppSettings returns Nothing when the key is absent, and only then is the built-in
            ' address used; any value that is present becomes the URL exactly as configured, with
            ' no format check.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsPagoLORLETIX.Service")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://payments-host.example/WSIGSS/Service.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' Invoke finds the client method by this name string and maps the object array onto its
        ''' parameters by position. Each slot must therefore match the declared parameter at the
        ''' same index. The request element is named after the operation, and each argument becomes
        ''' a child element named after its parameter.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Connect_To_LORLETIX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Connect_To_LORLETIX(ByVal vrMethodWSE As String, ByVal vrNoTransaccion As String) As String
            Dim results() As Object = Me.Invoke("Connect_To_LORLETIX", New Object() {vrMethodWSE, vrNoTransaccion})
            ' With Option Strict Off the cast is only checked at run time, and when the response
            ' carries no return value, results(0) is Nothing and Nothing is returned.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Pass the IAsyncResult returned here to EndConnect_To_LORLETIX on the same instance. That
        ''' call returns the result and rethrows any fault from the request.
        ''' </summary>
        Public Function BeginConnect_To_LORLETIX(ByVal vrMethodWSE As String, ByVal vrNoTransaccion As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' No attribute sits on this method; the name string alone ties the call to the SOAP
            ' action and namespaces declared on Connect_To_LORLETIX, so renaming one side without
            ' the other breaks the lookup.
            Return Me.BeginInvoke("Connect_To_LORLETIX", New Object() {vrMethodWSE, vrNoTransaccion}, callback, asyncState)
        End Function
        
        Public Function EndConnect_To_LORLETIX(ByVal asyncResult As System.IAsyncResult) As String
            ' If the request has not finished, EndInvoke waits for it, so calling End straight
            ' after Begin behaves like the blocking call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The three cash and cheque amounts and MontoTotalPagar travel as xsd:double text in
        ''' invariant format, so 150.5 is sent as 150.5 whatever the local culture. OffLine travels
        ''' as true or false. Nothing here checks MontoTotalPagar against the other amounts.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SolicitudPagoLORLETIX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SolicitudPagoLORLETIX(ByVal MedioPago As Medio, ByVal Agencia As String, ByVal CodigoRecibo As String, ByVal NumeroRecibo As String, ByVal Efectivo As Double, ByVal ChequesE As Double, ByVal ChequesP As Double, ByVal MontoTotalPagar As Double, ByVal FechaVencimiento As String, ByVal FirmaElectronica As String, ByVal Usuario As String, ByVal OffLine As Boolean, ByVal Nombre_Patrono As String) As RespuestaSolicitudLORLETIX
            Dim results() As Object = Me.Invoke("SolicitudPagoLORLETIX", New Object() {MedioPago, Agencia, CodigoRecibo, NumeroRecibo, Efectivo, ChequesE, ChequesP, MontoTotalPagar, FechaVencimiento, FirmaElectronica, Usuario, OffLine, Nombre_Patrono})
            ' Reply elements are matched to the public fields of RespuestaSolicitudLORLETIX by
            ' name; a field whose element is missing stays Nothing.
            Return CType(results(0),RespuestaSolicitudLORLETIX)
        End Function
        
        Public Function BeginSolicitudPagoLORLETIX(ByVal MedioPago As Medio, ByVal Agencia As String, ByVal CodigoRecibo As String, ByVal NumeroRecibo As String, ByVal Efectivo As Double, ByVal ChequesE As Double, ByVal ChequesP As Double, ByVal MontoTotalPagar As Double, ByVal FechaVencimiento As String, ByVal FirmaElectronica As String, ByVal Usuario As String, ByVal OffLine As Boolean, ByVal Nombre_Patrono As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' This array is serialized against SolicitudPagoLORLETIX's parameter list, so it must
            ' keep exactly the order used in that method's array.
            Return Me.BeginInvoke("SolicitudPagoLORLETIX", New Object() {MedioPago, Agencia, CodigoRecibo, NumeroRecibo, Efectivo, ChequesE, ChequesP, MontoTotalPagar, FechaVencimiento, FirmaElectronica, Usuario, OffLine, Nombre_Patrono}, callback, asyncState)
        End Function
        
        Public Function EndSolicitudPagoLORLETIX(ByVal asyncResult As System.IAsyncResult) As RespuestaSolicitudLORLETIX
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' A fault raised by the server surfaces here, not in the Begin call, so error handling
            ' for the asynchronous path belongs around this method.
            Return CType(results(0),RespuestaSolicitudLORLETIX)
        End Function
        
        ''' <summary>
        ''' Besides the amounts, this operation sends the two identifiers NoTransaccion and
        ''' NoOperacion plus cheque details: TipoCheque and ChequeBanco as Integers and NumeroCheque
        ''' as text. None of them are range-checked here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConfirmacionPagoLORLETIX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConfirmacionPagoLORLETIX(ByVal MedioPago As Medio, ByVal NoTransaccion As String, ByVal NoOperacion As String, ByVal Agencia As String, ByVal CodigoRecibo As String, ByVal NumeroRecibo As String, ByVal MontoTotalPagar As Double, ByVal Efectivo As Double, ByVal ChequesP As Double, ByVal ChequesE As Double, ByVal FechaVencimiento As String, ByVal FirmaElectronica As String, ByVal Usuario As String, ByVal TipoCheque As Integer, ByVal ChequeBanco As Integer, ByVal NumeroCheque As String, ByVal OffLine As Boolean, ByVal Nombre_Patrono As String) As RespuestaPagoLORLETIX
            ' This order differs from SolicitudPagoLORLETIX: MontoTotalPagar comes before Efectivo,
            ' and ChequesP comes before ChequesE. Keep each array aligned with its own signature
            ' rather than copying one into the other.
            Dim results() As Object = Me.Invoke("ConfirmacionPagoLORLETIX", New Object() {MedioPago, NoTransaccion, NoOperacion, Agencia, CodigoRecibo, NumeroRecibo, MontoTotalPagar, Efectivo, ChequesP, ChequesE, FechaVencimiento, FirmaElectronica, Usuario, TipoCheque, ChequeBanco, NumeroCheque, OffLine, Nombre_Patrono})
            Return CType(results(0),RespuestaPagoLORLETIX)
        End Function
        
        Public Function BeginConfirmacionPagoLORLETIX(ByVal MedioPago As Medio, ByVal NoTransaccion As String, ByVal NoOperacion As String, ByVal Agencia As String, ByVal CodigoRecibo As String, ByVal NumeroRecibo As String, ByVal MontoTotalPagar As Double, ByVal Efectivo As Double, ByVal ChequesP As Double, ByVal ChequesE As Double, ByVal FechaVencimiento As String, ByVal FirmaElectronica As String, ByVal Usuario As String, ByVal TipoCheque As Integer, ByVal ChequeBanco As Integer, ByVal NumeroCheque As String, ByVal OffLine As Boolean, ByVal Nombre_Patrono As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The argument order follows ConfirmacionPagoLORLETIX, not SolicitudPagoLORLETIX,
            ' because this call is serialized against the confirmation method's parameters.
            Return Me.BeginInvoke("ConfirmacionPagoLORLETIX", New Object() {MedioPago, NoTransaccion, NoOperacion, Agencia, CodigoRecibo, NumeroRecibo, MontoTotalPagar, Efectivo, ChequesP, ChequesE, FechaVencimiento, FirmaElectronica, Usuario, TipoCheque, ChequeBanco, NumeroCheque, OffLine, Nombre_Patrono}, callback, asyncState)
        End Function
        
        Public Function EndConfirmacionPagoLORLETIX(ByVal asyncResult As System.IAsyncResult) As RespuestaPagoLORLETIX
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RespuestaPagoLORLETIX)
        End Function
        
        ''' <summary>
        ''' A third argument order applies here: Agencia comes before NoOperacion, and the amounts
        ''' follow NumeroRecibo as MontoTotalPagar, Efectivo, ChequesP, ChequesE. FechaTransaccion
        ''' and MarcaCaja go out as plain strings, so no date or format conversion happens on this
        ''' side.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AnulacionPagoLORLETIX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AnulacionPagoLORLETIX(ByVal MedioPago As Medio, ByVal NoTransaccion As String, ByVal Agencia As String, ByVal NoOperacion As String, ByVal MarcaCaja As String, ByVal FechaTransaccion As String, ByVal Usuario As String, ByVal Motivo As String, ByVal CodigoRecibo As String, ByVal NumeroRecibo As String, ByVal MontoTotalPagar As Double, ByVal Efectivo As Double, ByVal ChequesP As Double, ByVal ChequesE As Double, ByVal FechaVencimiento As String, ByVal FirmaElectronica As String, ByVal OffLine As Boolean) As ReversaPagoLORLETIX
            Dim results() As Object = Me.Invoke("AnulacionPagoLORLETIX", New Object() {MedioPago, NoTransaccion, Agencia, NoOperacion, MarcaCaja, FechaTransaccion, Usuario, Motivo, CodigoRecibo, NumeroRecibo, MontoTotalPagar, Efectivo, ChequesP, ChequesE, FechaVencimiento, FirmaElectronica, OffLine})
            ' The reversal reply has only a code and a message, so callers get no operation number
            ' or timestamp back from this call.
            Return CType(results(0),ReversaPagoLORLETIX)
        End Function
        
        Public Function BeginAnulacionPagoLORLETIX(ByVal MedioPago As Medio, ByVal NoTransaccion As String, ByVal Agencia As String, ByVal NoOperacion As String, ByVal MarcaCaja As String, ByVal FechaTransaccion As String, ByVal Usuario As String, ByVal Motivo As String, ByVal CodigoRecibo As String, ByVal NumeroRecibo As String, ByVal MontoTotalPagar As Double, ByVal Efectivo As Double, ByVal ChequesP As Double, ByVal ChequesE As Double, ByVal FechaVencimiento As String, ByVal FirmaElectronica As String, ByVal OffLine As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' This array must mirror AnulacionPagoLORLETIX's own order, which differs from both
            ' the request and the confirmation arrays.
            Return Me.BeginInvoke("AnulacionPagoLORLETIX", New Object() {MedioPago, NoTransaccion, Agencia, NoOperacion, MarcaCaja, FechaTransaccion, Usuario, Motivo, CodigoRecibo, NumeroRecibo, MontoTotalPagar, Efectivo, ChequesP, ChequesE, FechaVencimiento, FirmaElectronica, OffLine}, callback, asyncState)
        End Function
        
        Public Function EndAnulacionPagoLORLETIX(ByVal asyncResult As System.IAsyncResult) As ReversaPagoLORLETIX
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ReversaPagoLORLETIX)
        End Function
    End Class
    
    ''' <summary>
    ''' The XmlType namespace must equal the ResponseNamespace on the operations, or XmlSerializer
    ''' will not match the reply elements and every field stays Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
    Public Class RespuestaSolicitudLORLETIX
        
        ''' <summary>
        ''' The code is kept as text, so comparisons are textual: "0" and "00" do not match.
        ''' </summary>
        Public CodigoRespuesta As String
        
        Public MensajeRespuesta As String
        
        Public MensajeRespuestaUsuario As String
        
        Public NombrePatrono As String
        
        Public NumeroOperacion As String
        
        ''' <summary>
        ''' Public fields with no constructor let XmlSerializer create the object and fill only the
        ''' elements present; extra reply elements are ignored.
        ''' </summary>
        Public NoTransaccion As String
    End Class
    
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
    Public Class ReversaPagoLORLETIX
        
        ''' <summary>
        ''' Only these two fields are read from a reversal reply.
        ''' </summary>
        Public CodigoRespuesta As String
        
        Public MensajeRespuesta As String
    End Class
    
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
    Public Class RespuestaPagoLORLETIX
        
        Public CodigoRespuesta As String
        
        Public MensajeRespuesta As String
        
        ''' <summary>
        ''' NumeroOperacion, FechaTransaccion and MarcaCaja arrive as unparsed strings, so any date
        ''' handling is up to the caller.
        ''' </summary>
        Public NumeroOperacion As String
        
        Public FechaTransaccion As String
        
        Public MarcaCaja As String
    End Class
End Namespace
