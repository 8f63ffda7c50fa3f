' Wraps a remote SOAP service on SoapHttpClientProtocol with four operations. Each has a blocking
' call and a Begin/End pair, and End must get the IAsyncResult from Begin on the same instance.
' Every operation returns a single string, and two of them also take a single string, so the XML
' content of those messages is built and parsed by callers rather than by this class. The endpoint
' comes from application settings at construction, with a built-in fallback.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace wsCalcomanias

    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ConsultaCalcomaniasSoap", [Namespace]:="http://sat.banco.example/icv"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ConsultaCalcomanias
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' When the settings key is missing, AppSettings returns Nothing and the hard-coded default
        ''' host is used. The Url property may still be changed before the first call.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.wsCalcomanias.ConsultaCalcomanias")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = (urlSetting & "")
            Else
                Me.Url = "http://websvrbk/wsCalcomanias/Service.asmx"
            End If
        End Sub

        ''' <summary>
        ''' No RequestElementName is given, so the request element takes the method name
        ''' NewSendToSAT and the result element defaults to NewSendToSATResult.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sat.banco.example/icv/NewSendToSAT", RequestNamespace:="http://sat.banco.example/icv", ResponseNamespace:="http://sat.banco.example/icv", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function NewSendToSAT(ByVal nit As String, ByVal tipoPlaca As String, ByVal numeroPlaca As String, ByVal numeroCalcomania As String) As String
            ' The four strings go out as nit, tipoPlaca, numeroPlaca and numeroCalcomania child
            ' elements, in that order. Invoke finds the operation by this name, so it must equal
            ' the VB method name.
            Dim results() As Object = Me.Invoke("NewSendToSAT", New Object() {nit, tipoPlaca, numeroPlaca, numeroCalcomania})
            Return CType(results(0),String)
        End Function

        ''' <summary>
        ''' Begin variant: the callback runs when the reply is ready, and EndNewSendToSAT must then
        ''' be called to get the string or the error.
        ''' </summary>
        Public Function BeginNewSendToSAT(ByVal nit As String, ByVal tipoPlaca As String, ByVal numeroPlaca As String, ByVal numeroCalcomania As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("NewSendToSAT", New Object() {nit, tipoPlaca, numeroPlaca, numeroCalcomania}, callback, asyncState)
        End Function

        Public Function EndNewSendToSAT(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        ''' <summary>
        ''' Takes one prepared XML document as text. Because the parameter is a String, the
        ''' serializer escapes its markup, so the service receives it as the text content of xmlIn
        ''' rather than as child elements.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sat.banco.example/icv/NewSendToSAT8209", RequestNamespace:="http://sat.banco.example/icv", ResponseNamespace:="http://sat.banco.example/icv", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function NewSendToSAT8209(ByVal xmlIn As String) As String
            Dim results() As Object = Me.Invoke("NewSendToSAT8209", New Object() {xmlIn})
            Return CType(results(0),String)
        End Function

        Public Function BeginNewSendToSAT8209(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("NewSendToSAT8209", New Object() {xmlIn}, callback, asyncState)
        End Function

        Public Function EndNewSendToSAT8209(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        ''' <summary>
        ''' Same shape as NewSendToSAT8209 but bound to the NewSendToSAT4015 action; the two differ
        ''' only in the operation they reach.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sat.banco.example/icv/NewSendToSAT4015", RequestNamespace:="http://sat.banco.example/icv", ResponseNamespace:="http://sat.banco.example/icv", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function NewSendToSAT4015(ByVal xmlIn As String) As String
            Dim results() As Object = Me.Invoke("NewSendToSAT4015", New Object() {xmlIn})
            Return CType(results(0),String)
        End Function

        Public Function BeginNewSendToSAT4015(ByVal xmlIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("NewSendToSAT4015", New Object() {xmlIn}, callback, asyncState)
        End Function

        Public Function EndNewSendToSAT4015(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        ''' <summary>
        ''' The VB name differs from the wire name here: the request element is SendToSAT and the
        ''' answer is read from SendToSATResult. Invoke below still uses the VB name
        ''' consultaCalcomanias to find this metadata.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sat.banco.example/icv/SendToSAT", RequestElementName:="SendToSAT", RequestNamespace:="http://sat.banco.example/icv", ResponseElementName:="SendToSATResponse", ResponseNamespace:="http://sat.banco.example/icv", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function consultaCalcomanias(ByVal nit As String, ByVal tipoPlaca As String, ByVal numeroPlaca As String, ByVal numeroCalcomania As String) As <System.Xml.Serialization.XmlElementAttribute("SendToSATResult")> String
            Dim results() As Object = Me.Invoke("consultaCalcomanias", New Object() {nit, tipoPlaca, numeroPlaca, numeroCalcomania})
            Return CType(results(0),String)
        End Function

        Public Function BeginconsultaCalcomanias(ByVal nit As String, ByVal tipoPlaca As String, ByVal numeroPlaca As String, ByVal numeroCalcomania As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("consultaCalcomanias", New Object() {nit, tipoPlaca, numeroPlaca, numeroCalcomania}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Blocks until the matching Begin call finishes, and faults raised by the service surface
        ''' here.
        ''' </summary>
        Public Function EndconsultaCalcomanias(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class

End Namespace
