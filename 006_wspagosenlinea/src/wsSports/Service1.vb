' Sends XML documents, held as strings, to a remote SOAP service for three operations: Consulta,
' Pago and Reversa. Each has a blocking method and a BeginX/EndX pair. Every call takes one string
' and returns one string, so building and parsing the inner XML is left to callers. The endpoint
' comes from configuration, with a built-in fallback.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace wsSports
    
    ''' <summary>
    ''' Another client class in this set is also called Service1; the namespace and the distinct
    ''' configuration key keep the two apart, so references should be fully qualified.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="http://tempuri.org/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Service1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' If this key is missing the built-in address is used, so a deployment that lacks the
            ' setting still targets the fallback endpoint.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsSports.Service1")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.20.247/wssports/Service1.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' xmlIn is serialized as element text, not as child markup, so its angle brackets are
        ''' escaped on the wire: &lt;a&gt; becomes &amp;lt;a&amp;gt;. The server receives the
        ''' original string after unescaping.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Consulta", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Consulta(ByVal xmlIn As String) As String
            Dim results() As Object = Me.Invoke("Consulta", New Object() {xmlIn})
            ' The reply string is returned as received, with no check that it is well-formed XML.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginConsulta(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Consulta", New Object() {xmlIn}, callback, asyncState)
        End Function
        
        Public Function EndConsulta(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Pago", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Pago(ByVal xmlIn As String) As String
            ' Pago uses the same single-string contract as Consulta, so the two differ only in
            ' operation name and SOAP action.
            Dim results() As Object = Me.Invoke("Pago", New Object() {xmlIn})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginPago(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The operation name passed here must match Pago exactly, because BeginInvoke uses
            ' that method's SOAP attribute to build the request.
            Return Me.BeginInvoke("Pago", New Object() {xmlIn}, callback, asyncState)
        End Function
        
        Public Function EndPago(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Reversa", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Reversa(ByVal xmlIn As String) As String
            ' Reversa follows the same string-in, string-out pattern, and any fault from the
            ' server is thrown from this call as a SoapException.
            Dim results() As Object = Me.Invoke("Reversa", New Object() {xmlIn})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginReversa(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Reversa", New Object() {xmlIn}, callback, asyncState)
        End Function
        
        Public Function EndReversa(ByVal asyncResult As System.IAsyncResult) As String
            ' Call this once for each BeginReversa result, on the same instance, to collect the
            ' reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
