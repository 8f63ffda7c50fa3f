' Stand-in for the municipality of Meltario's property tax service (proxy 006
' wsIusiMeltario.WSIUSIMIXCO): a consult answers the property as one "|" record tagged IU with the
' amount due (overdue quarters and fine) and a secuencial; a payment names that secuencial as its
' document and lowers what is due, a reversal puts it back (schema iusi). "0000" is success.
<WebService(Namespace:="http://tempuri.org/")>
Public Class WSIUSIMIXCO
    Inherits WebService

    Public Class objRespuesta
        Public GCodigoRetorno As String, GMensaje As String, GSecuencial As String
    End Class

    Private Shared Function Answer(ByVal code As String, ByVal message As String, Optional ByVal secuencial As Object = Nothing) As objRespuesta
        Return New objRespuesta With {.GCodigoRetorno = code, .GMensaje = message, .GSecuencial = Convert.ToString(secuencial)}
    End Function

    Private Shared Function Consult(ByVal where As String, ByVal agencia As String, ByVal cajero As String, ByVal ParamArray args() As Object) As objRespuesta
        Dim p = Db.Row("select cuenta, nombre, direccion, finca, folio, libro, valor, cuota, trimestre, anio, atrasadas, multa, " &
                       "atrasadas * cuota + multa as total from iusi.inmueble where " & where, args)
        If p Is Nothing Then Return Answer("0001", "EL INMUEBLE NO EXISTE EN EL REGISTRO DEL IUSI")
        Dim taken = Db.Row("insert into iusi.consulta (cuenta, agencia, cajero) values (@p0, @p1, @p2) returning secuencial", p("cuenta"), agencia, cajero)
        Dim fields As New List(Of String) From {"IU"}
        For Each name As String In {"cuenta", "nombre", "direccion", "finca", "folio", "libro", "valor", "cuota", "trimestre", "anio", "atrasadas", "multa"}
            fields.Add(Convert.ToString(p(name), Globalization.CultureInfo.InvariantCulture))
        Next
        fields.Add("0.00")
        fields.Add(CDec(p("total")).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
        Return Answer("0000", String.Join("|", fields), taken("secuencial"))
    End Function

    <WebMethod()>
    Public Function ConsultaCuenta(ByVal PNumeroCuenta As Integer, ByVal Agencia As String, ByVal cajero As String) As objRespuesta
        Return Consult("cuenta = @p0", Agencia, cajero, PNumeroCuenta)
    End Function

    <WebMethod()>
    Public Function ConsultaFincaFolioLibro(ByVal PFinca As String, ByVal PFolio As String, ByVal PLibro As String, ByVal Agencia As String, ByVal Cajero As String) As objRespuesta
        Return Consult("finca = @p0 and folio = @p1 and libro = @p2", Agencia, Cajero, PFinca, PFolio, PLibro)
    End Function

    <WebMethod()>
    Public Function Pago_Iusi(ByVal PNumeroDocumento As Integer, ByVal PNumeroCuenta As Long, ByVal PMulta As Decimal, ByVal PagoTotal As Decimal, ByVal intSecuencial As Integer) As objRespuesta
        If Db.Row("select 1 from iusi.consulta where secuencial = @p0 and cuenta = @p1", PNumeroDocumento, CInt(PNumeroCuenta)) Is Nothing Then Return Answer("0002", "NO HAY CONSULTA " & PNumeroDocumento & " DE LA CUENTA " & PNumeroCuenta)
        If Db.Row("select 1 from iusi.pago where secuencial = @p0 and estado = 'A'", PNumeroDocumento) IsNot Nothing Then Return Answer("0003", "EL DOCUMENTO " & PNumeroDocumento & " YA FUE PAGADO")
        Dim due = Db.Row("select cuota, multa, atrasadas * cuota + multa as total from iusi.inmueble where cuenta = @p0", CInt(PNumeroCuenta))
        If PagoTotal <= 0 OrElse PagoTotal > CDec(due("total")) OrElse PMulta <> CDec(due("multa")) Then Return Answer("0004", "EL MONTO A PAGAR NO CORRESPONDE A LO ADEUDADO: " & CDec(due("total")).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
        Dim paid = Db.Row("insert into iusi.pago (secuencial, cuenta, multa, total) values (@p0, @p1, @p2, @p3) returning id", PNumeroDocumento, CInt(PNumeroCuenta), PMulta, PagoTotal)
        Db.Execute("update iusi.inmueble set multa = 0, atrasadas = atrasadas - floor((@p1 - multa) / cuota)::smallint where cuenta = @p0", CInt(PNumeroCuenta), PagoTotal)
        Return Answer("0000", "PAGO DE IUSI APLICADO, DOCUMENTO " & PNumeroDocumento, paid("id"))
    End Function

    <WebMethod()>
    Public Function Reversion_Iusi(ByVal PNumeroCuenta As Long, ByVal PNumeroDocumento As Long, ByVal PagoTotal As Decimal, ByVal PMulta As Decimal, ByVal intSecuencial As Integer) As objRespuesta
        Dim reversed = Db.Row("update iusi.pago set estado = 'R' where secuencial = @p0 and cuenta = @p1 and total = @p2 and estado = 'A' returning id", CInt(PNumeroDocumento), CInt(PNumeroCuenta), PagoTotal)
        If reversed Is Nothing Then Return Answer("0005", "NO EXISTE PAGO DEL DOCUMENTO " & PNumeroDocumento)
        Db.Execute("update iusi.inmueble set multa = @p2, atrasadas = atrasadas + floor((@p1 - @p2) / cuota)::smallint where cuenta = @p0", CInt(PNumeroCuenta), PagoTotal, PMulta)
        Return Answer("0000", "PAGO " & CStr(reversed("id")) & " REVERTIDO", reversed("id"))
    End Function
End Class
