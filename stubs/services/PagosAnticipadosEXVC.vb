' Stand-in for the card processor's early payments of extra-financing (proxy 006
' wsAdmEXVC.PagosanticipadosEXVC). The processor checks the licence that the bank sends through the
' card database, as its services in this code do (dbo.fc_GetLicenseCount, wsVISA.GetLicense); that
' database holds none, so every call gets the processor's refusal (code 1000), and the work behind
' the licence is not stood in.
<WebService(Namespace:="http://tc.banco.example/extras")>
Public Class PagosAnticipadosEXVC
    Inherits WebService

    Public Enum Monedas
        Quetzales
        Dolares
    End Enum
    Public Enum TipoPagoExtra
        Parcial
        Total
    End Enum
    Public Enum CobraRecargo
        SI
        NO
    End Enum
    Public Enum CorreFechas
        SI
        NO
    End Enum
    Public Enum Medio
        Cajas
        Vianet
        Bamcel
    End Enum

    Public Class DatosExtra
        Public NoAuto As String, FechaInicio As String, FechaFinal As String, NoCuotas As Integer, MontoPago As Double, NuevoSaldo As Double
        Public FechaReinicioCFechas As String, FechaReinicioSFechas As String, ValorRecargo As Double
    End Class
    Public Class RespuestaExtra
        Public CodigoRes As Integer, Descripcion As String, NoAuto As String, Extra As DatosExtra
    End Class
    Public Class DatosRespuesta
        Public Codigo As Integer, Descripcion As String, ErrorInterno As String, NoAuto As String
    End Class

    Private Const Refusal As String = "Usted no está autorizado para utilizar este servicio"

    ' The licence check, made as wsVISA.GetLicense makes it: a count of 0 refuses.
    Private Shared Function Licensed(ByVal licencia As String) As Boolean
        Return CInt(Db.Row("select visa.fc_getlicensecount(@p0) as licencias", licencia)("licencias")) > 0
    End Function

    <WebMethod()>
    Public Function ConsultaExtraEspecifico(ByVal Cuenta As String, ByVal Moneda As Monedas, ByVal NoAuto As String, ByVal TipoPago As TipoPagoExtra, ByVal NoCuotas As Integer, ByVal CobraRecargo As CobraRecargo, ByVal Licencia As String) As RespuestaExtra
        If Licensed(Licencia) Then Throw New NotSupportedException("Not stood in: the work behind the licence.")
        Return New RespuestaExtra With {.CodigoRes = 1000, .Descripcion = Refusal}
    End Function

    <WebMethod()>
    Public Function AnticipoPago(ByVal Medio As Medio, ByVal Tarjeta As String, ByVal Moneda As Monedas, ByVal Efectivo As Double, ByVal ChequeP As Double, ByVal ChequeL As Double, ByVal ChequeE As Double, ByVal NoAuto As String, ByVal TipoPago As TipoPagoExtra, ByVal CorreFec As CorreFechas, ByVal CobraRec As CobraRecargo, ByVal Licencia As String, ByVal Agencia As Integer, ByVal usuario As String) As DatosRespuesta()
        If Licensed(Licencia) Then Throw New NotSupportedException("Not stood in: the work behind the licence.")
        Return {New DatosRespuesta With {.Codigo = 1000, .Descripcion = Refusal}}
    End Function

    <WebMethod()>
    Public Function AnticipoPagoReversa(ByVal Tarjeta As String, ByVal Moneda As Monedas, ByVal MontoTotal As Double, ByVal Documento As String, ByVal Licencia As String) As DatosRespuesta()
        If Licensed(Licencia) Then Throw New NotSupportedException("Not stood in: the work behind the licence.")
        Return {New DatosRespuesta With {.Codigo = 1000, .Descripcion = Refusal}}
    End Function
End Class
