' Stand-in for the tax authority's DeclaraGuate service (proxy 006 DeclaraGuate.DeclaraGuate, a WCF
' service's data contracts): the amount, plan and deadline of a form, and its payment at a till, which
' gives it a till mark; a form already paid is answered "ya fue pagado|<mark>|<form>" (schema declaraguate).
<WebService(Namespace:="http://tempuri.org/")>
Public Class DeclaraGuate
    Inherits WebService

    Private Const Action As String = "http://tempuri.org/IDeclaraGuate/"

    <Serialization.XmlInclude(GetType(ConsultaDeclaraGuateData)), Serialization.XmlInclude(GetType(PagoDeclaraGuateCajaData)),
     Serialization.XmlType([Namespace]:="http://schemas.datacontract.org/2004/07/teBanking.Authorization.DataContract")>
    Public Class BaseRetorno
        Public Codigo As Integer
        Public Mensaje As String
    End Class

    <Serialization.XmlType([Namespace]:="http://schemas.datacontract.org/2004/07/")>
    Public Class ConsultaDeclaraGuateData
        Inherits BaseRetorno
        Public CuentaAcreditar As Integer, Monto As Decimal, fechamaximarecepcion As String, plan As Short
    End Class

    <Serialization.XmlType([Namespace]:="http://schemas.datacontract.org/2004/07/")>
    Public Class PagoDeclaraGuateCajaData
        Inherits BaseRetorno
        Public CuentaAcreditar As Integer, Monto As Decimal, NumeroFormulario As String, fechamaximarecepcion As String, plan As String, szNoTransaccion As String
    End Class

    Private Shared Function Form(ByVal numero As String) As Dictionary(Of String, Object)
        Return Db.Row("select numero, contingencia, monto, plan, fecha_maxima, cuenta_acreditar, marca_caja from declaraguate.formulario where numero = @p0", numero)
    End Function

    Private Shared Function Paid(ByVal f As Dictionary(Of String, Object)) As String
        Return "El formulario ya fue pagado|" & CStr(f("marca_caja")) & "|" & CStr(f("numero"))
    End Function

    Private Shared Function Consult(ByVal f As Dictionary(Of String, Object), ByVal numero As String) As ConsultaDeclaraGuateData
        If f Is Nothing Then Return New ConsultaDeclaraGuateData With {.Codigo = 1, .Mensaje = "El formulario " & numero & " no existe"}
        If f("marca_caja") IsNot Nothing Then Return New ConsultaDeclaraGuateData With {.Codigo = 2, .Mensaje = Paid(f)}
        Return New ConsultaDeclaraGuateData With {.Codigo = 0, .Mensaje = "Formulario vigente", .Monto = CDec(f("monto")), .plan = CShort(f("plan")),
                                                  .fechamaximarecepcion = CStr(f("fecha_maxima")), .CuentaAcreditar = CInt(f("cuenta_acreditar"))}
    End Function

    <WebMethod(), SoapDocumentMethod(Action & "ConsultaDeclaraGuate")>
    Public Function ConsultaDeclaraGuate(ByVal codigoformulario As String) As ConsultaDeclaraGuateData
        Return Consult(Form(codigoformulario), codigoformulario)
    End Function

    <WebMethod(), SoapDocumentMethod(Action & "ConsultaDeclaraGuateFueradeLinea")>
    Public Function ConsultaDeclaraGuateFueradeLinea(ByVal codigoformulario As String, ByVal numerodecontingencia As String) As ConsultaDeclaraGuateData
        Dim f = Form(codigoformulario)
        Return Consult(If(f IsNot Nothing AndAlso CStr(f("contingencia")) = numerodecontingencia, f, Nothing), codigoformulario)
    End Function

    ' Pays a form of plan A or B by its number, or of plan C by its number and contingency number.
    Private Shared Function Pay(ByVal numero As String, ByVal contingencia As String, ByVal monto As Decimal, ByVal planC As Boolean) As PagoDeclaraGuateCajaData
        Dim f = Form(numero)
        If f Is Nothing OrElse (planC AndAlso CStr(f("contingencia")) <> contingencia) Then Return New PagoDeclaraGuateCajaData With {.Codigo = 1, .Mensaje = "El formulario " & numero & " no existe"}
        If f("marca_caja") IsNot Nothing Then Return New PagoDeclaraGuateCajaData With {.Codigo = 2, .Mensaje = Paid(f)}
        If (CShort(f("plan")) = 2) <> planC Then Return New PagoDeclaraGuateCajaData With {.Codigo = 3, .Mensaje = "El formulario no es del plan de pago solicitado"}
        If monto <> CDec(f("monto")) Then Return New PagoDeclaraGuateCajaData With {.Codigo = 4, .Mensaje = "El monto no corresponde al del formulario"}
        Dim mark = Db.Row("update declaraguate.formulario set marca_caja = 'DG' || lpad(nextval('declaraguate.marca')::text, 10, '0') where numero = @p0 returning marca_caja", numero)
        Return New PagoDeclaraGuateCajaData With {.Codigo = 0, .Mensaje = "Pago registrado", .NumeroFormulario = numero, .szNoTransaccion = CStr(mark("marca_caja")), .Monto = monto,
                                                  .plan = CStr(f("plan")), .fechamaximarecepcion = CStr(f("fecha_maxima")), .CuentaAcreditar = CInt(f("cuenta_acreditar"))}
    End Function

    <WebMethod(), SoapDocumentMethod(Action & "PagoDeclaraGuateCajaAB")>
    Public Function PagoDeclaraGuateCajaAB(ByVal szFormulario As String, ByVal monto As Decimal, ByVal Receptor As String, ByVal jornada As String, ByVal agencia As String) As PagoDeclaraGuateCajaData
        Return Pay(szFormulario, Nothing, monto, False)
    End Function

    <WebMethod(), SoapDocumentMethod(Action & "PagoDeclaraGuateCajaPlanC")>
    Public Function PagoDeclaraGuateCajaPlanC(ByVal szFormulario As String, ByVal numerocontingencia As String, ByVal monto As Decimal, ByVal Receptor As String, ByVal jornada As String, ByVal agencia As String) As PagoDeclaraGuateCajaData
        Return Pay(szFormulario, numerocontingencia, monto, True)
    End Function
End Class
