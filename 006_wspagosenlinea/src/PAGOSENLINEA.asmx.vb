Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

''' <summary>
''' Client proxy that sends one XML string to a SOAP endpoint and returns the XML string it answers
''' with. Each call goes through SoapHttpClientProtocol, which serializes XMLIn_t as the request
''' body and deserializes XMLInResponse_t from the reply.
''' </summary>
<System.Web.Services.WebServiceBindingAttribute(Name:="TALLETRA_ESB_CONSUMERADAPTER_WSSOAP_HTTP_Binding", [Namespace]:="http://schemas.xmlsoap.org/soap/envelope/"), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Diagnostics.DebuggerStepThroughAttribute()> _
Public Class PAGOSENLINEASERVICE
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    Public Sub New()
        MyBase.New()
        ' Every new instance targets this fixed endpoint. Assign Url after construction to use
        ' another one.
        Me.Url = "http://esb.example:7801/esb/consumeradapter/cajas"


    End Sub

    ''' <summary>
    ''' The Bare parameter style makes the XMLIn element itself the SOAP body, with no wrapper
    ''' element named after the method. The first entry of the result array is the deserialized
    ''' response.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.xmlsoap.org/soap/envelope/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)> _
    Public Function XMLIn(<System.Xml.Serialization.XmlElementAttribute("XMLIn", [Namespace]:="http://lorsalin/wspagosenlinea")> ByVal XMLIn1 As XMLIn_t) As <System.Xml.Serialization.XmlElementAttribute("XMLInResponse", [Namespace]:="http://lorsalin/wspagosenlinea")> XMLInResponse_t

        Dim results() As Object = Me.Invoke("XMLIn", New Object() {XMLIn1})
        Return CType(results(0), XMLInResponse_t)

    End Function

    ''' <summary>
    ''' Asynchronous pair: passing the IAsyncResult from BeginXMLIn to EndXMLIn returns the same
    ''' response that XMLIn returns.
    ''' </summary>
    Public Function BeginXMLIn(ByVal XMLIn1 As XMLIn_t, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("XMLIn", New Object() {XMLIn1}, callback, asyncState)
    End Function

    Public Function EndXMLIn(ByVal asyncResult As System.IAsyncResult) As XMLInResponse_t
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0), XMLInResponse_t)
    End Function

End Class

<System.SerializableAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.xmlsoap.org/soap/envelope/"), _
 System.Diagnostics.DebuggerStepThroughAttribute()> _
Public Class XMLIn_t

    ''' <summary>
    ''' Raw XML request text, serialized as a namespace-qualified xml element.
    ''' </summary>
    Private xmlField As String

    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Qualified)> _
    Public Property xml() As String
        Get
            Return Me.xmlField
        End Get
        Set(ByVal value As String)
            Me.xmlField = value
        End Set
    End Property

End Class

<System.SerializableAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.xmlsoap.org/soap/envelope/")> _
Public Class XMLInResponse_t

    ''' <summary>
    ''' Raw XML answer text, read from a namespace-qualified XMLInResult element.
    ''' </summary>
    Private xMLInResultField As String

    <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Qualified)> _
    Public Property XMLInResult() As String
        Get
            Return Me.xMLInResultField
        End Get
        Set(ByVal value As String)
            Me.xMLInResultField = value
        End Set
    End Property

End Class
