' A client proxy that posts one XML string to a remote SOAP operation and returns the string
' reply, either by blocking or through a Begin/End pair. The constructor fixes the endpoint, and
' each call goes through the base SoapHttpClientProtocol, which serializes the request as
' document/literal wrapped under the tempuri namespace.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


'''<remarks/>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="ProcesaMensajeLORLETIX_WebServiceSoap", [Namespace]:="http://tempuri.org/")>  _
Public Class ProcesaMensajeLORLETIX_WebService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    '''<remarks/>
    Public Sub New()
        MyBase.New
        ' This is the default endpoint; a caller can assign Url after construction to target
        ' another host.
        Me.Url = "http://203.0.113.20/wsLORLETIX_V2/LORLETIX_WWF.ProcesaMensajeLORLETIX_WebService.asmx"
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ProcesaMensajeLORLETIX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function ProcesaMensajeLORLETIX(ByVal iXML As String) As String
        ' The single argument becomes the wrapped request element, and the reply array carries the
        ' return value at index 0.
        Dim results() As Object = Me.Invoke("ProcesaMensajeLORLETIX", New Object() {iXML})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Function BeginProcesaMensajeLORLETIX(ByVal iXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Returns at once without the reply; the result is read by passing this IAsyncResult to
        ' EndProcesaMensajeLORLETIX.
        Return Me.BeginInvoke("ProcesaMensajeLORLETIX", New Object() {iXML}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndProcesaMensajeLORLETIX(ByVal asyncResult As System.IAsyncResult) As String
        ' Must receive the IAsyncResult returned by BeginProcesaMensajeLORLETIX. A SOAP fault or
        ' transport error from the call is raised here, not in Begin.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
End Class
