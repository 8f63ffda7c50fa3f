' Typed SOAP client for a remote service with two operations, TC_VerifyCard and TC_Transaction.
' Each operation can be called synchronously or as a Begin/End asynchronous pair built on
' SoapHttpClientProtocol. The constructor sets the endpoint from the application settings when the
' key exists, and otherwise uses a built-in address. Callers fill ReqData or TCMessage, the base
' class serializes it into document/literal wrapped SOAP, and the reply is deserialized into
' RetData or TCResponse. Each payload class is a set of public fields whose names become XML
' element names, so renaming a field changes the wire format.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace BrinoTia
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service_TransactionSoap", [Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class Service_Transaction
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The endpoint is resolved once here; assigning Url afterwards redirects only this
        ''' instance and leaves the configuration unchanged.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' AppSettings returns Nothing when the key is absent, which is the only case that
            ' falls through to the default address.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.BrinoTia.Service_Transaction")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = (urlSetting & "")
            Else
                ' To change the target without recompiling, set the application setting read above
                ' rather than editing this default.
                Me.Url = "http://cardservice.example/Financial_Transactions_TC/Service_Transaction.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' The SOAP action and Wrapped style make the request body a TC_VerifyCard element holding
        ''' a CARD_FILE element built from the argument. The reply's CARD_FILE element is read back
        ''' as RetData.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://microsoft.com/webservices/TC_VerifyCard", RequestNamespace:="http://microsoft.com/webservices/", ResponseNamespace:="http://microsoft.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TC_VerifyCard(ByVal CARD_FILE As ReqData) As <System.Xml.Serialization.XmlElementAttribute("CARD_FILE")> RetData
            ' Invoke performs the HTTP round trip and blocks until it completes; a SOAP fault from
            ' the server is thrown here as a SoapException rather than returned.
            Dim results() As Object = Me.Invoke("TC_VerifyCard", New Object() {CARD_FILE})
            ' Invoke puts the return value first in the results array, and this method has no out
            ' parameters, so element 0 is the whole RetData.
            Return CType(results(0),RetData)
        End Function
        
        ''' <summary>
        ''' Starts the same call without blocking; the returned IAsyncResult must later be passed to
        ''' EndTC_VerifyCard, where the result or any fault surfaces.
        ''' </summary>
        Public Function BeginTC_VerifyCard(ByVal CARD_FILE As ReqData, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("TC_VerifyCard", New Object() {CARD_FILE}, callback, asyncState)
        End Function
        
        Public Function EndTC_VerifyCard(ByVal asyncResult As System.IAsyncResult) As RetData
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RetData)
        End Function
        
        ''' <summary>
        ''' Same wrapped document/literal shape as TC_VerifyCard, but the CARD_FILE payload is a
        ''' TCMessage and the reply is read as TCResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://microsoft.com/webservices/TC_Transaction", RequestNamespace:="http://microsoft.com/webservices/", ResponseNamespace:="http://microsoft.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TC_Transaction(ByVal CARD_FILE As TCMessage) As <System.Xml.Serialization.XmlElementAttribute("CARD_FILE")> TCResponse
            Dim results() As Object = Me.Invoke("TC_Transaction", New Object() {CARD_FILE})
            Return CType(results(0),TCResponse)
        End Function
        
        ''' <summary>
        ''' Pair with EndTC_Transaction, passing it the IAsyncResult returned here.
        ''' </summary>
        Public Function BeginTC_Transaction(ByVal CARD_FILE As TCMessage, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("TC_Transaction", New Object() {CARD_FILE}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks until the call started by BeginTC_Transaction finishes; element 0 of the results
        ''' is the TCResponse.
        ''' </summary>
        Public Function EndTC_Transaction(ByVal asyncResult As System.IAsyncResult) As TCResponse
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),TCResponse)
        End Function
    End Class
    
    ''' <summary>
    ''' Argument of TC_VerifyCard; RetData has the same HEADER_RQ plus DATA_CON shape, so the reply
    ''' mirrors the request.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class ReqData
        
        Public HEADER As HEADER_RQ
        
        Public DATA As DATA_CON
    End Class
    
    ''' <summary>
    ''' Request header used by both operations; TCResponse carries HEADER instead, which has no
    ''' timeOut.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class HEADER_RQ
        
        Public TRANS_CODE As String
        
        ''' <summary>
        ''' Brackets are needed because Date is a Visual Basic keyword; the serialized element is
        ''' still named DATE.
        ''' </summary>
        Public [DATE] As String
        
        Public TIME As String
        
        Public MESSAGE_ORIG As String
        
        Public SOURCE As LOCATION
        
        Public DESTIN As LOCATION
        
        Public TYPE As String
        
        ''' <summary>
        ''' Being an Integer, it is always serialized, written as 0 when never set, whereas String
        ''' fields left as Nothing are omitted.
        ''' </summary>
        Public timeOut As Integer
    End Class
    
    ''' <summary>
    ''' Serves as both SOURCE and DESTIN in either header type.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class LOCATION
        
        Public COUNTRY As String
        
        Public INSTITUTION As String
    End Class
    
    ''' <summary>
    ''' Reply data of TC_Transaction: it repeats REFERENCE, TRANSACCION, NUM_AUTOR and FECHA from
    ''' DATA_RQ and adds RSP_CODE and RETURN_MESSAGE.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class DATA
        
        Public REFERENCE As String
        
        Public TRANSACCION As String
        
        Public RSP_CODE As String
        
        Public NUM_AUTOR As String
        
        Public RETURN_MESSAGE As String
        
        Public FECHA As String
    End Class
    
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class HEADER
        
        Public TRANS_CODE As String
        
        Public [DATE] As String
        
        Public TIME As String
        
        Public MESSAGE_ORIG As String
        
        Public SOURCE As LOCATION
        
        Public DESTIN As LOCATION
        
        Public TYPE As String
    End Class
    
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class TCResponse
        
        Public HEADER As HEADER
        
        Public DATA As DATA
    End Class
    
    ''' <summary>
    ''' Data part of a TC_Transaction request; every field is a String, so amounts and dates travel
    ''' as text in whatever format the caller supplies.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class DATA_RQ
        
        Public REFERENCE As String
        
        Public TRANSACCION As String
        
        Public PLASTICO As String
        
        Public DOCUMENTO As String
        
        Public MONEDA_ORIGEN As String
        
        Public MONEDA_DESTINO As String
        
        Public MONTO_ORIGEN As String
        
        Public MONTO_DESTINO As String
        
        Public TIPO_TRANSACCION As String
        
        Public DESCRIPCION As String
        
        Public SUCURSAL As String
        
        Public USUARIO As String
        
        Public NUM_CHEQUE As String
        
        Public NUM_BANCO As String
        
        Public NUM_CUENTA As String
        
        Public CHQ_ORIGEN As String
        
        Public NUM_AUTOR As String
        
        Public FECHA As String
    End Class
    
    ''' <summary>
    ''' Argument of TC_Transaction, pairing the shared request header with DATA_RQ.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class TCMessage
        
        Public HEADER As HEADER_RQ
        
        Public DATA As DATA_RQ
    End Class
    
    ''' <summary>
    ''' Reply to TC_VerifyCard; because it reuses HEADER_RQ, a deserialized reply can carry timeOut
    ''' too.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class RetData
        
        Public HEADER As HEADER_RQ
        
        Public DATA As DATA_CON
    End Class
    
    ''' <summary>
    ''' Used in both the TC_VerifyCard request and its reply, so the same fields carry input and
    ''' returned values.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://microsoft.com/webservices/")>  _
    Public Class DATA_CON
        
        Public CARD_NUMBER As String
        
        Public RSP_CODE As String
        
        Public NUM_AUTOR As String
        
        Public RETURN_MESSAGE As String
        
        Public FECHA As String
    End Class
End Namespace
