' Client-side SOAP proxy for a remote form service: it looks up and validates forms, posts
' payments for them, and resends a payment by a cash-desk mark. The classes that carry the results
' are defined alongside it. Every operation comes in three forms: a blocking method that calls
' Invoke, and a BeginX/EndX pair that runs the same call asynchronously. The EndX call must
' receive the IAsyncResult that its own BeginX returned. The endpoint URL is fixed once, at
' construction, from application settings or a built-in fallback. Response classes mostly derive
' from BaseRetorno, and each optional value-type field is paired with a Specified flag that says
' whether it is present in the XML.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace DeclaraGuate
    
    ''' <summary>
    ''' The binding name must match the binding in the service description that the requests target.
    ''' XmlInclude of BaseRetorno brings the whole result hierarchy into the serializer, so derived
    ''' types named in responses can be recognized. DebuggerStepThrough makes the debugger step over
    ''' these methods instead of into them.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_IDeclaraGuate", [Namespace]:="http://tempuri.org/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseRetorno)),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class DeclaraGuate
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Chooses the endpoint before any call is made. Url can still be reassigned on the
        ''' instance afterwards, and later calls use the new value.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' AppSettings returns Nothing when the key is absent from the configuration file, and
            ' that decides which branch runs below.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("wspagosenlinea.DeclaraGuate.DeclaraGuate")
            ' Not applies to the whole Is comparison here. So this branch runs whenever the key
            ' exists, whatever its text.
            If (Not (urlSetting) Is Nothing) Then
                ' Concatenating with an empty literal leaves the configured text unchanged, so Url
                ' becomes exactly the setting value.
                Me.Url = String.Concat(urlSetting, "")
            Else
                ' Fallback endpoint, used only when the configuration key is missing.
                Me.Url = "http://172.16.70.162/BankServiceDG/DeclaraGuate.svc"
            End If
        End Sub
        
        ''' <summary>
        ''' Document/literal wrapped style: the request body is one element named after the
        ''' operation, with one child per serialized parameter in declared order. IsNullable strings
        ''' that are Nothing are sent as nil elements rather than left out. Each XmlIgnore'd
        ''' Specified flag is not sent itself; it decides whether the value-type parameter before it
        ''' (producto, iPlan, monto, procesoid) is written at all.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IDeclaraGuate/PagoDeclaraGuate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PagoDeclaraGuate(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal canal As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal codigousuario As String, ByVal producto As Long, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal productoSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal cuenta As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal moneda As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal szFormulario As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal szContingencia As String, ByVal iPlan As Short, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal iPlanSpecified As Boolean, ByVal monto As Decimal, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal montoSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal Contrato As String, ByVal procesoid As Long, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal procesoidSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal IP As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal agente As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> PagoDeclaraGuateData
            ' Invoke pairs this array with the method's parameters by position, so the order must
            ' follow the signature exactly, Specified flags included. For example, monto = 150.25
            ' with montoSpecified = False sends no monto element. Inserting or reordering a
            ' parameter without changing this array would misalign every later value.
            Dim results() As Object = Me.Invoke("PagoDeclaraGuate", New Object() {canal, codigousuario, producto, productoSpecified, cuenta, moneda, szFormulario, szContingencia, iPlan, iPlanSpecified, monto, montoSpecified, Contrato, procesoid, procesoidSpecified, IP, agente})
            ' The first element of results is the deserialized return element. A nil response
            ' element gives Nothing here, so callers should check for Nothing before reading
            ' Codigo or ReciboID.
            Return CType(results(0),PagoDeclaraGuateData)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking. The object array must mirror the one in
        ''' PagoDeclaraGuate. The callback runs on completion, and asyncState comes back through the
        ''' result's AsyncState.
        ''' </summary>
        Public Function BeginPagoDeclaraGuate(ByVal canal As String, ByVal codigousuario As String, ByVal producto As Long, ByVal productoSpecified As Boolean, ByVal cuenta As String, ByVal moneda As String, ByVal szFormulario As String, ByVal szContingencia As String, ByVal iPlan As Short, ByVal iPlanSpecified As Boolean, ByVal monto As Decimal, ByVal montoSpecified As Boolean, ByVal Contrato As String, ByVal procesoid As Long, ByVal procesoidSpecified As Boolean, ByVal IP As String, ByVal agente As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("PagoDeclaraGuate", New Object() {canal, codigousuario, producto, productoSpecified, cuenta, moneda, szFormulario, szContingencia, iPlan, iPlanSpecified, monto, montoSpecified, Contrato, procesoid, procesoidSpecified, IP, agente}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke blocks until the call finishes if it has not already. Any fault from the
        ''' service or the transport is raised here, not in the Begin method.
        ''' </summary>
        Public Function EndPagoDeclaraGuate(ByVal asyncResult As System.IAsyncResult) As PagoDeclaraGuateData
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),PagoDeclaraGuateData)
        End Function
        
        ''' <summary>
        ''' Looks up a single form by its code. The result is a ConsultaDeclaraGuateData, which
        ''' carries the handler field from BaseRetornoHandler in addition to Codigo and Mensaje.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IDeclaraGuate/ConsultaDeclaraGuate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultaDeclaraGuate(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal codigoformulario As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ConsultaDeclaraGuateData
            Dim results() As Object = Me.Invoke("ConsultaDeclaraGuate", New Object() {codigoformulario})
            Return CType(results(0),ConsultaDeclaraGuateData)
        End Function
        
        Public Function BeginConsultaDeclaraGuate(ByVal codigoformulario As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ConsultaDeclaraGuate", New Object() {codigoformulario}, callback, asyncState)
        End Function
        
        Public Function EndConsultaDeclaraGuate(ByVal asyncResult As System.IAsyncResult) As ConsultaDeclaraGuateData
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ConsultaDeclaraGuateData)
        End Function
        
        ''' <summary>
        ''' Same lookup as ConsultaDeclaraGuate, with a contingency number sent second. Both values
        ''' are nullable strings, and the result type is shared with the online lookup.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IDeclaraGuate/ConsultaDeclaraGuateFueradeLinea", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultaDeclaraGuateFueradeLinea(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal codigoformulario As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal numerodecontingencia As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ConsultaDeclaraGuateData
            Dim results() As Object = Me.Invoke("ConsultaDeclaraGuateFueradeLinea", New Object() {codigoformulario, numerodecontingencia})
            Return CType(results(0),ConsultaDeclaraGuateData)
        End Function
        
        Public Function BeginConsultaDeclaraGuateFueradeLinea(ByVal codigoformulario As String, ByVal numerodecontingencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ConsultaDeclaraGuateFueradeLinea", New Object() {codigoformulario, numerodecontingencia}, callback, asyncState)
        End Function
        
        Public Function EndConsultaDeclaraGuateFueradeLinea(ByVal asyncResult As System.IAsyncResult) As ConsultaDeclaraGuateData
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),ConsultaDeclaraGuateData)
        End Function
        
        ''' <summary>
        ''' Declared as a Sub with ByRef outputs because the boolean answer is optional in the
        ''' response. One output carries the value and the other says whether the element was
        ''' actually present.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IDeclaraGuate/ValidaModulo97", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ValidaModulo97(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal numeroformulario As String, ByRef ValidaModulo97Result As Boolean, <System.Xml.Serialization.XmlIgnoreAttribute()> ByRef ValidaModulo97ResultSpecified As Boolean)
            ' results(0) is the boolean and results(1) is its presence flag. If the response omits
            ' the element, both come back False. Callers must therefore check
            ' ValidaModulo97ResultSpecified before treating False as a failed validation.
            Dim results() As Object = Me.Invoke("ValidaModulo97", New Object() {numeroformulario})
            ValidaModulo97Result = CType(results(0),Boolean)
            ValidaModulo97ResultSpecified = CType(results(1),Boolean)
        End Sub
        
        Public Function BeginValidaModulo97(ByVal numeroformulario As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ValidaModulo97", New Object() {numeroformulario}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Fills the same two ByRef outputs as ValidaModulo97, from the completed asynchronous
        ''' call. The IAsyncResult must be the one BeginValidaModulo97 returned.
        ''' </summary>
        Public Sub EndValidaModulo97(ByVal asyncResult As System.IAsyncResult, ByRef ValidaModulo97Result As Boolean, ByRef ValidaModulo97ResultSpecified As Boolean)
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ValidaModulo97Result = CType(results(0),Boolean)
            ValidaModulo97ResultSpecified = CType(results(1),Boolean)
        End Sub
        
        ''' <summary>
        ''' Cash-desk payment that sends no contingency number, unlike the PlanC and PlanABC
        ''' variants below. The monto element is sent only when montoSpecified is True.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IDeclaraGuate/PagoDeclaraGuateCajaAB", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PagoDeclaraGuateCajaAB(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal szFormulario As String, ByVal monto As Decimal, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal montoSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal Receptor As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal jornada As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal agencia As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> PagoDeclaraGuateCajaData
            Dim results() As Object = Me.Invoke("PagoDeclaraGuateCajaAB", New Object() {szFormulario, monto, montoSpecified, Receptor, jornada, agencia})
            Return CType(results(0),PagoDeclaraGuateCajaData)
        End Function
        
        Public Function BeginPagoDeclaraGuateCajaAB(ByVal szFormulario As String, ByVal monto As Decimal, ByVal montoSpecified As Boolean, ByVal Receptor As String, ByVal jornada As String, ByVal agencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("PagoDeclaraGuateCajaAB", New Object() {szFormulario, monto, montoSpecified, Receptor, jornada, agencia}, callback, asyncState)
        End Function
        
        Public Function EndPagoDeclaraGuateCajaAB(ByVal asyncResult As System.IAsyncResult) As PagoDeclaraGuateCajaData
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),PagoDeclaraGuateCajaData)
        End Function
        
        ''' <summary>
        ''' Takes the same parameters as PagoDeclaraGuateCajaPlanABC; the two differ only in the
        ''' operation name and SOAP action they send. The contingency number goes second, before the
        ''' amount.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IDeclaraGuate/PagoDeclaraGuateCajaPlanC", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PagoDeclaraGuateCajaPlanC(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal szFormulario As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal numerocontingencia As String, ByVal monto As Decimal, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal montoSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal Receptor As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal jornada As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal agencia As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> PagoDeclaraGuateCajaData
            Dim results() As Object = Me.Invoke("PagoDeclaraGuateCajaPlanC", New Object() {szFormulario, numerocontingencia, monto, montoSpecified, Receptor, jornada, agencia})
            Return CType(results(0),PagoDeclaraGuateCajaData)
        End Function
        
        Public Function BeginPagoDeclaraGuateCajaPlanC(ByVal szFormulario As String, ByVal numerocontingencia As String, ByVal monto As Decimal, ByVal montoSpecified As Boolean, ByVal Receptor As String, ByVal jornada As String, ByVal agencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("PagoDeclaraGuateCajaPlanC", New Object() {szFormulario, numerocontingencia, monto, montoSpecified, Receptor, jornada, agencia}, callback, asyncState)
        End Function
        
        Public Function EndPagoDeclaraGuateCajaPlanC(ByVal asyncResult As System.IAsyncResult) As PagoDeclaraGuateCajaData
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),PagoDeclaraGuateCajaData)
        End Function
        
        ''' <summary>
        ''' Its argument array follows the same order as PagoDeclaraGuateCajaPlanC. Mixing up the
        ''' operation name string here would reach the other operation while still compiling.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IDeclaraGuate/PagoDeclaraGuateCajaPlanABC", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PagoDeclaraGuateCajaPlanABC(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal szFormulario As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal numerocontingencia As String, ByVal monto As Decimal, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal montoSpecified As Boolean, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal Receptor As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal jornada As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal agencia As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> PagoDeclaraGuateCajaData
            Dim results() As Object = Me.Invoke("PagoDeclaraGuateCajaPlanABC", New Object() {szFormulario, numerocontingencia, monto, montoSpecified, Receptor, jornada, agencia})
            Return CType(results(0),PagoDeclaraGuateCajaData)
        End Function
        
        Public Function BeginPagoDeclaraGuateCajaPlanABC(ByVal szFormulario As String, ByVal numerocontingencia As String, ByVal monto As Decimal, ByVal montoSpecified As Boolean, ByVal Receptor As String, ByVal jornada As String, ByVal agencia As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("PagoDeclaraGuateCajaPlanABC", New Object() {szFormulario, numerocontingencia, monto, montoSpecified, Receptor, jornada, agencia}, callback, asyncState)
        End Function
        
        Public Function EndPagoDeclaraGuateCajaPlanABC(ByVal asyncResult As System.IAsyncResult) As PagoDeclaraGuateCajaData
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),PagoDeclaraGuateCajaData)
        End Function
        
        ''' <summary>
        ''' Resends a payment identified by a cash-desk mark. Its result type does not derive from
        ''' BaseRetorno, so the status comes back in CodigoRetorno rather than Codigo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/IDeclaraGuate/ReenvioDeclaraGuate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReenvioDeclaraGuate(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal szmarcadecaja As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> RetornoPagoDeclaraGuate
            Dim results() As Object = Me.Invoke("ReenvioDeclaraGuate", New Object() {szmarcadecaja})
            Return CType(results(0),RetornoPagoDeclaraGuate)
        End Function
        
        Public Function BeginReenvioDeclaraGuate(ByVal szmarcadecaja As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ReenvioDeclaraGuate", New Object() {szmarcadecaja}, callback, asyncState)
        End Function
        
        Public Function EndReenvioDeclaraGuate(ByVal asyncResult As System.IAsyncResult) As RetornoPagoDeclaraGuate
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RetornoPagoDeclaraGuate)
        End Function
    End Class
    
    ''' <summary>
    ''' Result of PagoDeclaraGuate. It inherits Codigo and Mensaje from BaseRetorno and adds
    ''' receipt, reference and transaction identifiers, all kept as text.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
    Public Class PagoDeclaraGuateData
        Inherits BaseRetorno
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public ReciboID As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public ReferenciaID As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public szNoTransaccion As String
    End Class
    
    ''' <summary>
    ''' Each XmlInclude registers a subclass, so a response element carrying an xsi:type of any of
    ''' them deserializes to that class instead of failing. A new subclass has to be listed here as
    ''' well.
    ''' </summary>
    <System.Xml.Serialization.XmlIncludeAttribute(GetType(PagoDeclaraGuateData)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ConsultaDeclaraGuateData)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseRetornoHandler)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(PagoDeclaraGuateCajaData)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/teBanking.Authorization.DataContract")>  _
    Public Class BaseRetorno
        
        ''' <summary>
        ''' A value type cannot be nil, so presence is tracked separately. On send, Codigo is
        ''' written only when CodigoSpecified is True. After receive, CodigoSpecified tells whether
        ''' the response held it, because a Codigo of 0 with the flag False means the element was
        ''' absent.
        ''' </summary>
        Public Codigo As Integer
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public CodigoSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Mensaje As String
    End Class
    
    ''' <summary>
    ''' Standalone result of ReenvioDeclaraGuate, outside the BaseRetorno hierarchy. The date and
    ''' time of the response are kept as strings and are not parsed here.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
    Public Class RetornoPagoDeclaraGuate
        
        ''' <summary>
        ''' Presence of this field is read from CodigoRetornoSpecified, following the same pattern
        ''' as Codigo.
        ''' </summary>
        Public CodigoRetorno As Integer
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public CodigoRetornoSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public FechaRespuesta As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public HoraRespuesta As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Mensaje As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public szTransaccion As String
    End Class
    
    ''' <summary>
    ''' Result shared by the three cash-desk payment operations. Here plan is a string, while in
    ''' ConsultaDeclaraGuateData it is a Short, so copying between the two needs a conversion.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
    Public Class PagoDeclaraGuateCajaData
        Inherits BaseRetorno
        
        ''' <summary>
        ''' CuentaAcreditar, Monto and TipoFormulario each depend on the Specified flag that follows
        ''' them. Any of them may read as 0 even though the service sent nothing.
        ''' </summary>
        Public CuentaAcreditar As Integer
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public CuentaAcreditarSpecified As Boolean
        
        Public Monto As Decimal
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public MontoSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public NumeroFormulario As String
        
        Public TipoFormulario As Integer
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public TipoFormularioSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public fechamaximarecepcion As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public plan As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public szNoTransaccion As String
    End Class
    
    ''' <summary>
    ''' Intermediate level of the hierarchy that adds a handler number. Its XmlInclude lets
    ''' ConsultaDeclaraGuateData be recognized when a response is typed against this class.
    ''' </summary>
    <System.Xml.Serialization.XmlIncludeAttribute(GetType(ConsultaDeclaraGuateData)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
    Public Class BaseRetornoHandler
        Inherits BaseRetorno
        
        ''' <summary>
        ''' iHandler is serialized only while iHandlerSpecified is True, and after deserialization
        ''' that flag shows whether the service sent it.
        ''' </summary>
        Public iHandler As Integer
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public iHandlerSpecified As Boolean
    End Class
    
    ''' <summary>
    ''' Result of both lookup operations. It carries the fields of BaseRetorno and
    ''' BaseRetornoHandler plus the form's account, amount, type, authorization date and time, and
    ''' plan.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/")>  _
    Public Class ConsultaDeclaraGuateData
        Inherits BaseRetornoHandler
        
        ''' <summary>
        ''' As in PagoDeclaraGuateCajaData, each numeric field here has a companion flag, and its
        ''' value is meaningful only when that flag is True.
        ''' </summary>
        Public CuentaAcreditar As Integer
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public CuentaAcreditarSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public FechaAutorizacion As String
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public HoraAutorizacion As String
        
        Public Monto As Decimal
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public MontoSpecified As Boolean
        
        Public TipoFormulario As Integer
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public TipoFormularioSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public fechamaximarecepcion As String
        
        ''' <summary>
        ''' Plan as a Short, present only when planSpecified is True. A value larger than 32767 in
        ''' the response would fail deserialization of the whole result.
        ''' </summary>
        Public plan As Short
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public planSpecified As Boolean
    End Class
End Namespace
