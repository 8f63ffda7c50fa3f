' Calls a remote SOAP service through three operations that take an XML string plus a
' transaction-type string and return a string. The operations are a reversal, a payment and a
' query. Each has a blocking method and a BeginX/EndX pair built on Invoke, BeginInvoke and
' EndInvoke. The endpoint is set per instance from configuration or a built-in fallback. The
' meaning of both inputs and the reply is fixed by callers and the server.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace wsTigoPostPago
    
    ''' <summary>
    ''' This class shares the name Service1 with the sports client; the namespace and configuration
    ''' key tell the two apart.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="http://tempuri.org/")>  _
    Public Class Service1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' A missing key leaves the built-in address in place; a present value is used exactly
            ' as configured.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsTigoPostPago.Service1")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.20.247/wstigopostpago2/wstigopostpago.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' Arguments map by position, so StrXML must come first and StrTipoTransaccion second.
        ''' StrXML travels as escaped element text, so &amp; inside it is sent as &amp;amp;.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FncReversaTigoPostPagoXML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FncReversaTigoPostPagoXML(ByVal StrXML As String, ByVal StrTipoTransaccion As String) As String
            Dim results() As Object = Me.Invoke("FncReversaTigoPostPagoXML", New Object() {StrXML, StrTipoTransaccion})
            ' The reply string is returned without parsing, and a reply with no return value
            ' yields Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginFncReversaTigoPostPagoXML(ByVal StrXML As String, ByVal StrTipoTransaccion As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The name string links this call to FncReversaTigoPostPagoXML's SOAP action, so the
            ' two must be renamed together.
            Return Me.BeginInvoke("FncReversaTigoPostPagoXML", New Object() {StrXML, StrTipoTransaccion}, callback, asyncState)
        End Function
        
        Public Function EndFncReversaTigoPostPagoXML(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The payment call has the same two-string signature as the reversal and query, so passing
        ''' StrXML and StrTipoTransaccion in the wrong order is not caught at compile time.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FncPagoTigoPostPagoXML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FncPagoTigoPostPagoXML(ByVal StrXML As String, ByVal StrTipoTransaccion As String) As String
            Dim results() As Object = Me.Invoke("FncPagoTigoPostPagoXML", New Object() {StrXML, StrTipoTransaccion})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginFncPagoTigoPostPagoXML(ByVal StrXML As String, ByVal StrTipoTransaccion As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Keep the array order StrXML, StrTipoTransaccion, matching FncPagoTigoPostPagoXML's
            ' parameters.
            Return Me.BeginInvoke("FncPagoTigoPostPagoXML", New Object() {StrXML, StrTipoTransaccion}, callback, asyncState)
        End Function
        
        Public Function EndFncPagoTigoPostPagoXML(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The query operation follows the same contract, and server faults surface as
        ''' SoapException from this call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FncConsultaTigoPostPagoXML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FncConsultaTigoPostPagoXML(ByVal StrXML As String, ByVal StrTipoTransaccion As String) As String
            Dim results() As Object = Me.Invoke("FncConsultaTigoPostPagoXML", New Object() {StrXML, StrTipoTransaccion})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginFncConsultaTigoPostPagoXML(ByVal StrXML As String, ByVal StrTipoTransaccion As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The callback, if given, receives the IAsyncResult that EndFncConsultaTigoPostPagoXML
            ' needs.
            Return Me.BeginInvoke("FncConsultaTigoPostPagoXML", New Object() {StrXML, StrTipoTransaccion}, callback, asyncState)
        End Function
        
        Public Function EndFncConsultaTigoPostPagoXML(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke waits here if the query is still running and rethrows any fault from the
            ' request.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
