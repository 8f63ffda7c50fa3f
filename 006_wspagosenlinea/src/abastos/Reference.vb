' Provides two client classes for the same remote SOAP service, each exposing five operations
' synchronously and through Begin/End pairs. ServiceWse derives from the WSE 2.0 client protocol,
' while Service derives from the plain SoapHttpClientProtocol. Apart from that, their members
' match one to one. Both constructors read the same app setting, so a single configuration entry
' points either class at the same endpoint, with a built-in address as fallback. Arguments are
' packed into object arrays in signature order, and each result is the string in slot 0 of the
' reply.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic

Namespace abastos
    
    ''' <summary>
    ''' Derives from Microsoft.Web.Services2.WebServicesClientProtocol, the WSE 2.0 client base,
    ''' which passes each message through the WSE pipeline. Before a call, callers can attach
    ''' security tokens or other headers through its request SOAP context. Its binding name,
    ''' namespace and operations equal those of Service below, so calling code can pick either class
    ''' with the same arguments.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://paymentserver.example/")>  _
    Public Class ServiceWse
        Inherits Microsoft.Web.Services2.WebServicesClientProtocol
        
        ''' <summary>
        ''' Reads the key named after the Service class rather than ServiceWse, so both proxies
        ''' share one setting. The built-in address applies only when that key is absent.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.abastos.Service")
            If (Not (urlSetting) Is Nothing) Then
                ' Any present value becomes the endpoint as is, whatever its text. Nothing here
                ' checks that it is a usable address.
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://wsserver.example/Service.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' Binds ConsultaSaldos to its SOAPAction with literal, wrapped encoding. The Begin and End
        ''' methods below rely on this attribute through the shared operation name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/ConsultaSaldos", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultaSaldos(ByVal strLC_Cuenta As String) As String
            ' Invoke blocks the calling thread for the whole round trip and throws a SoapException
            ' on a server fault, so a caller waits on the remote service before continuing.
            Dim results() As Object = Me.Invoke("ConsultaSaldos", New Object() {strLC_Cuenta})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginConsultaSaldos(ByVal strLC_Cuenta As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same call asynchronously. The returned IAsyncResult must later go to
            ' EndConsultaSaldos on this instance to collect the string.
            Return Me.BeginInvoke("ConsultaSaldos", New Object() {strLC_Cuenta}, callback, asyncState)
        End Function
        
        Public Function EndConsultaSaldos(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/Pago", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Pago(ByVal dblEfectivo As Double, ByVal dblChequesPropios As Double, ByVal dblChequesAjenos As Double, ByVal strLC_Cuenta As String, ByVal intMoneda As Integer) As String
            ' Example: Pago(100.5, 0, 0, acct, 1) sends 100.5, 0, 0, the text of acct and 1 as
            ' five child elements in that order. The Doubles and the Integer are written as
            ' xsd:double and xsd:int, with no rounding or formatting added by the proxy.
            Dim results() As Object = Me.Invoke("Pago", New Object() {dblEfectivo, dblChequesPropios, dblChequesAjenos, strLC_Cuenta, intMoneda})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginPago(ByVal dblEfectivo As Double, ByVal dblChequesPropios As Double, ByVal dblChequesAjenos As Double, ByVal strLC_Cuenta As String, ByVal intMoneda As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The Doubles and the Integer are boxed into the array when BeginPago runs, so
            ' changing the caller's variables afterwards does not alter the request already
            ' started.
            Return Me.BeginInvoke("Pago", New Object() {dblEfectivo, dblChequesPropios, dblChequesAjenos, strLC_Cuenta, intMoneda}, callback, asyncState)
        End Function
        
        Public Function EndPago(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' A failed Pago call raises its exception here, not in BeginPago, so the reply string
            ' is only available once this returns without throwing.
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/Reversion", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Reversion(ByVal strLC_Cuenta As String, ByVal strAut390Capital As String, ByVal strAut390Interes As String, ByVal strAut390Mora As String, ByVal strAut390Otros As String) As String
            ' All five arguments are strings. Because they share a type, a wrong order in the
            ' array still compiles yet sends each value under the wrong element, so the array must
            ' mirror the parameter list.
            Dim results() As Object = Me.Invoke("Reversion", New Object() {strLC_Cuenta, strAut390Capital, strAut390Interes, strAut390Mora, strAut390Otros})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginReversion(ByVal strLC_Cuenta As String, ByVal strAut390Capital As String, ByVal strAut390Interes As String, ByVal strAut390Mora As String, ByVal strAut390Otros As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Reversion", New Object() {strLC_Cuenta, strAut390Capital, strAut390Interes, strAut390Mora, strAut390Otros}, callback, asyncState)
        End Function
        
        Public Function EndReversion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/EstadoDeCuentaCF", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EstadoDeCuentaCF(ByVal strCuenta As String, ByVal datFechaIni As Date, ByVal datFechaFin As Date, ByVal bytTipoOp As Byte) As String
            ' Dates go out as xsd:dateTime and the Byte as xsd:unsignedByte, so bytTipoOp can only
            ' carry 0 to 255. Nothing here checks that datFechaIni precedes datFechaFin.
            Dim results() As Object = Me.Invoke("EstadoDeCuentaCF", New Object() {strCuenta, datFechaIni, datFechaFin, bytTipoOp})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginEstadoDeCuentaCF(ByVal strCuenta As String, ByVal datFechaIni As Date, ByVal datFechaFin As Date, ByVal bytTipoOp As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EstadoDeCuentaCF", New Object() {strCuenta, datFechaIni, datFechaFin, bytTipoOp}, callback, asyncState)
        End Function
        
        Public Function EndEstadoDeCuentaCF(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/EstadoDeCuentaCI", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EstadoDeCuentaCI(ByVal strCuenta As String, ByVal datFechaIni As Date, ByVal datFechaFin As Date, ByVal bytTipoOp As Byte) As String
            ' Takes the same four arguments as EstadoDeCuentaCF and differs only in operation name
            ' and SOAPAction. A signature change to one does not carry over to the other.
            Dim results() As Object = Me.Invoke("EstadoDeCuentaCI", New Object() {strCuenta, datFechaIni, datFechaFin, bytTipoOp})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginEstadoDeCuentaCI(ByVal strCuenta As String, ByVal datFechaIni As Date, ByVal datFechaFin As Date, ByVal bytTipoOp As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EstadoDeCuentaCI", New Object() {strCuenta, datFechaIni, datFechaFin, bytTipoOp}, callback, asyncState)
        End Function
        
        Public Function EndEstadoDeCuentaCI(ByVal asyncResult As System.IAsyncResult) As String
            ' Returns whatever string the operation produced, or Nothing if the reply holds no
            ' value.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
    ''' <summary>
    ''' Plain variant with the same binding and operations as ServiceWse but no WSE processing.
    ''' Requests go through the standard SoapHttpClientProtocol pipeline only.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://paymentserver.example/")>  _
    Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Uses the same key and fallback as ServiceWse, so editing that one setting repoints both
        ''' classes.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.abastos.Service")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://wsserver.example/Service.asmx"
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/ConsultaSaldos", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultaSaldos(ByVal strLC_Cuenta As String) As String
            ' Sends the account string alone. A Nothing argument is not stopped here and is handed
            ' to the serializer as is.
            Dim results() As Object = Me.Invoke("ConsultaSaldos", New Object() {strLC_Cuenta})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginConsultaSaldos(ByVal strLC_Cuenta As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ConsultaSaldos", New Object() {strLC_Cuenta}, callback, asyncState)
        End Function
        
        Public Function EndConsultaSaldos(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke waits for completion if needed, and an IAsyncResult from another proxy
            ' instance is rejected.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/Pago", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Pago(ByVal dblEfectivo As Double, ByVal dblChequesPropios As Double, ByVal dblChequesAjenos As Double, ByVal strLC_Cuenta As String, ByVal intMoneda As Integer) As String
            ' Five values go in signature order: three Doubles, the account string and the Integer
            ' intMoneda. The proxy applies no rounding, so amounts go out with the Double's full
            ' serialized precision.
            Dim results() As Object = Me.Invoke("Pago", New Object() {dblEfectivo, dblChequesPropios, dblChequesAjenos, strLC_Cuenta, intMoneda})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginPago(ByVal dblEfectivo As Double, ByVal dblChequesPropios As Double, ByVal dblChequesAjenos As Double, ByVal strLC_Cuenta As String, ByVal intMoneda As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Pago", New Object() {dblEfectivo, dblChequesPropios, dblChequesAjenos, strLC_Cuenta, intMoneda}, callback, asyncState)
        End Function
        
        Public Function EndPago(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Any fault from the Pago request is raised here, and the string in slot 0 is the only
            ' result returned.
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/Reversion", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Reversion(ByVal strLC_Cuenta As String, ByVal strAut390Capital As String, ByVal strAut390Interes As String, ByVal strAut390Mora As String, ByVal strAut390Otros As String) As String
            ' Builds the same five-string request as ServiceWse.Reversion. The two copies must be
            ' kept in step by hand when the operation's parameters change.
            Dim results() As Object = Me.Invoke("Reversion", New Object() {strLC_Cuenta, strAut390Capital, strAut390Interes, strAut390Mora, strAut390Otros})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginReversion(ByVal strLC_Cuenta As String, ByVal strAut390Capital As String, ByVal strAut390Interes As String, ByVal strAut390Mora As String, ByVal strAut390Otros As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Reversion", New Object() {strLC_Cuenta, strAut390Capital, strAut390Interes, strAut390Mora, strAut390Otros}, callback, asyncState)
        End Function
        
        Public Function EndReversion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/EstadoDeCuentaCF", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EstadoDeCuentaCF(ByVal strCuenta As String, ByVal datFechaIni As Date, ByVal datFechaFin As Date, ByVal bytTipoOp As Byte) As String
            ' Dates are serialized with their time of day, so a Date value carrying a time sends
            ' that time too. The Byte is limited to 0 to 255.
            Dim results() As Object = Me.Invoke("EstadoDeCuentaCF", New Object() {strCuenta, datFechaIni, datFechaFin, bytTipoOp})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginEstadoDeCuentaCF(ByVal strCuenta As String, ByVal datFechaIni As Date, ByVal datFechaFin As Date, ByVal bytTipoOp As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EstadoDeCuentaCF", New Object() {strCuenta, datFechaIni, datFechaFin, bytTipoOp}, callback, asyncState)
        End Function
        
        Public Function EndEstadoDeCuentaCF(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://paymentserver.example/EstadoDeCuentaCI", RequestNamespace:="http://paymentserver.example/", ResponseNamespace:="http://paymentserver.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EstadoDeCuentaCI(ByVal strCuenta As String, ByVal datFechaIni As Date, ByVal datFechaFin As Date, ByVal bytTipoOp As Byte) As String
            ' Blocks until the reply arrives, and the string returned is passed through without
            ' parsing.
            Dim results() As Object = Me.Invoke("EstadoDeCuentaCI", New Object() {strCuenta, datFechaIni, datFechaFin, bytTipoOp})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginEstadoDeCuentaCI(ByVal strCuenta As String, ByVal datFechaIni As Date, ByVal datFechaFin As Date, ByVal bytTipoOp As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EstadoDeCuentaCI", New Object() {strCuenta, datFechaIni, datFechaFin, bytTipoOp}, callback, asyncState)
        End Function
        
        Public Function EndEstadoDeCuentaCI(ByVal asyncResult As System.IAsyncResult) As String
            ' Completes BeginEstadoDeCuentaCI and rethrows any failure from the remote call before
            ' the cast to String.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
