Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace su
    
    ''' <summary>
    ''' RPC-style SOAP client for the policy service's Comunicacion binding.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="ConsultaBinding", [Namespace]:="http://ws/Consulta.wsdl"),  _
     System.Diagnostics.DebuggerStepThroughAttribute,  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Comunicacion
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Wraps two remote SOAP RPC operations, consulta (one string in) and transaccion (two
        ''' strings in), each returning one string. Every operation has a blocking form plus a
        ''' Begin/End pair for asynchronous use, and all go through the base protocol's Invoke,
        ''' BeginInvoke or EndInvoke using the operation name and a positional argument array. The
        ''' endpoint set in the constructor is the only state the calls share.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThroughAttribute()>  _
        Public Sub New()
            MyBase.New
            ' The endpoint is read from the MelroNia app setting each time an instance is built.
            Me.Url = System.Configuration.ConfigurationSettings.AppSettings.Get("MelroNia")
        End Sub
        
        <System.Diagnostics.DebuggerStepThroughAttribute(),  _
         System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="Comunicacion", ResponseNamespace:="Comunicacion")>  _
        Public Function consulta(ByVal param1 As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Invoke blocks until the reply arrives. The first result is the "return" element.
            Dim results() As Object = Me.Invoke("consulta", New Object() {param1})
            ' The result array holds the decoded reply parts in order, so index 0 is the single
            ' return value cast to String.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Endconsulta must receive the IAsyncResult returned by this call.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThroughAttribute()>  _
        Public Function Beginconsulta(ByVal param1 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once; the request runs in the background and the callback fires on
            ' completion with asyncState available on the result.
            Return Me.BeginInvoke("consulta", New Object() {param1}, callback, asyncState)
        End Function
        
        <System.Diagnostics.DebuggerStepThroughAttribute()>  _
        Public Function Endconsulta(ByVal asyncResult As System.IAsyncResult) As String
            ' Waits if the call has not finished, then yields the same result array the blocking
            ' form would, raising any SOAP fault here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Diagnostics.DebuggerStepThroughAttribute(),  _
         System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="Comunicacion", ResponseNamespace:="Comunicacion")>  _
        Public Function transaccion(ByVal param1 As String, ByVal param2 As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Arguments are serialized in array order, so param1 and param2 must keep this order
            ' to match the service's parameters.
            Dim results() As Object = Me.Invoke("transaccion", New Object() {param1, param2})
            Return CType(results(0),String)
        End Function
        
        <System.Diagnostics.DebuggerStepThroughAttribute()>  _
        Public Function Begintransaccion(ByVal param1 As String, ByVal param2 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Same argument order as the blocking transaccion; the returned handle must be passed
            ' to Endtransaccion.
            Return Me.BeginInvoke("transaccion", New Object() {param1, param2}, callback, asyncState)
        End Function
        
        <System.Diagnostics.DebuggerStepThroughAttribute()>  _
        Public Function Endtransaccion(ByVal asyncResult As System.IAsyncResult) As String
            ' Reads index 0 just as transaccion does.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
