' Sends XML payloads, held as strings, to a remote SOAP service through three operations: ACKT,
' Confronta and IngresaRecarga. Each has a blocking method and a BeginX/EndX pair. All calls take
' one string named iXML and return one string, so the structure of the inner XML is set by callers
' and the server. The endpoint is chosen once per instance from configuration, with a built-in
' fallback.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace wsTIGOv2
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiciosTIGOSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class ServiciosTIGO
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' A configured value replaces the built-in address for this instance; the fallback
            ' applies only when the key is absent.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsTIGOv2.ServiciosTIGO")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "http://172.16.4.20/TIGO/wsTIGO/wsTIGO/ServiciosTIGO.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' The single argument goes out as escaped text inside the wrapper element, so &lt;x/&gt;
        ''' in iXML is sent as &amp;lt;x/&amp;gt;.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ACKT", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ACKT(ByVal iXML As String) As String
            Dim results() As Object = Me.Invoke("ACKT", New Object() {iXML})
            ' The cast only checks at run time, and a reply without a return value yields Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginACKT(ByVal iXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' BeginInvoke finds ACKT's SOAP metadata through this name string, so the string must
            ' match the method name exactly.
            Return Me.BeginInvoke("ACKT", New Object() {iXML}, callback, asyncState)
        End Function
        
        Public Function EndACKT(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Confronta shares ACKT's one-string contract; only the operation name and SOAP action
        ''' differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Confronta", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Confronta(ByVal iXML As String) As String
            Dim results() As Object = Me.Invoke("Confronta", New Object() {iXML})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginConfronta(ByVal iXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The callback, if given, receives the IAsyncResult that EndConfronta expects.
            Return Me.BeginInvoke("Confronta", New Object() {iXML}, callback, asyncState)
        End Function
        
        Public Function EndConfronta(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' IngresaRecarga returns the server's reply as an unparsed string, and a SOAP fault from
        ''' the server is raised as an exception.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IngresaRecarga", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IngresaRecarga(ByVal iXML As String) As String
            Dim results() As Object = Me.Invoke("IngresaRecarga", New Object() {iXML})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginIngresaRecarga(ByVal iXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Pass the returned IAsyncResult to EndIngresaRecarga on this same instance.
            Return Me.BeginInvoke("IngresaRecarga", New Object() {iXML}, callback, asyncState)
        End Function
        
        Public Function EndIngresaRecarga(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke waits here if the request is still running, then gives the result array
            ' with the return value at index 0.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
