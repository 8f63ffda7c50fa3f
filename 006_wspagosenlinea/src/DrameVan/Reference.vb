' Client proxy for a SOAP service with one operation, transaction, that carries a single string in
' each direction. It uses the Bare parameter style, so the transaction object itself becomes the
' body element and the reply body is read directly as transactionResponse. Each of those classes
' holds one nullable string, so the real payload is text that the caller builds and parses. The
' endpoint comes from an application setting or from a built-in default.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace DrameVan
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CorpoBinding", [Namespace]:="http://talletra.ws.banca.meldero.com/jaws")>  _
    Public Class CorpoService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' Nothing from AppSettings means the key is absent, and the default endpoint below is
            ' used.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.DrameVan.CorpoService")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = (urlSetting & "")
            Else
                Me.Url = "http://corporate-host.example:8080/CorpoWS/Corpo"
            End If
        End Sub
        
        ''' <summary>
        ''' Sends an empty SOAP action. With Bare style the body holds the transaction element
        ''' itself rather than a method-named wrapper, so the element names and namespace given here
        ''' are what the service matches on.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function transaction(<System.Xml.Serialization.XmlElementAttribute("transaction", [Namespace]:="http://talletra.ws.banca.meldero.com/jaws")> ByVal transaction1 As transaction) As <System.Xml.Serialization.XmlElementAttribute("transactionResponse", [Namespace]:="http://talletra.ws.banca.meldero.com/jaws")> transactionResponse
            ' The transaction object is passed whole; its xml field becomes the single child
            ' element of the body element.
            Dim results() As Object = Me.Invoke("transaction", New Object() {transaction1})
            Return CType(results(0),transactionResponse)
        End Function
        
        Public Function Begintransaction(ByVal transaction1 As transaction, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("transaction", New Object() {transaction1}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' The IAsyncResult must come from Begintransaction; element 0 of the results is the
        ''' transactionResponse.
        ''' </summary>
        Public Function Endtransaction(ByVal asyncResult As System.IAsyncResult) As transactionResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),transactionResponse)
        End Function
    End Class
    
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://talletra.ws.banca.meldero.com/jaws")>  _
    Public Class transaction
        
        ''' <summary>
        ''' IsNullable makes a Nothing value serialize as an xsi:nil element instead of being left
        ''' out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public xml As String
    End Class
    
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://talletra.ws.banca.meldero.com/jaws")>  _
    Public Class transactionResponse
        
        ''' <summary>
        ''' An xsi:nil element in the reply deserializes to Nothing, so callers must handle result
        ''' being Nothing as well as text.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public result As String
    End Class
End Namespace
