' Client proxy for a SOAP service with one operation, CalcularTasa, which sends a single string
' and returns a string, either blocking or through a Begin/End pair. The endpoint comes from an
' application setting when present, else from a built-in default. Neither side of this class
' parses the payload: any XML in the argument or the reply travels as plain text.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace CalculadoraWU
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="WUCalculadora")>  _
    Public Class Service1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' A missing key yields Nothing, which selects the fallback below; to redirect the
            ' client, set this key instead of editing the default.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.CalculadoraWU.Service1")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = (urlSetting & "")
            Else
                Me.Url = "http://remittance-host.example/wsWU/wswu.asmx"
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("WUCalculadora/CalcularTasa", RequestNamespace:="WUCalculadora", ResponseNamespace:="WUCalculadora", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CalcularTasa(ByVal varJTellerXML As String) As String
            ' The string goes inside a CalcularTasa wrapper element and the serializer escapes it,
            ' so callers pass raw XML text without escaping it themselves.
            Dim results() As Object = Me.Invoke("CalcularTasa", New Object() {varJTellerXML})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginCalcularTasa(ByVal varJTellerXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("CalcularTasa", New Object() {varJTellerXML}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must receive the IAsyncResult from BeginCalcularTasa; a server fault is thrown here, and
        ''' element 0 of the results is the returned string.
        ''' </summary>
        Public Function EndCalcularTasa(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
End Namespace
