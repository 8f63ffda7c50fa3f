' Stand-in for the single-insurance policy service (proxy 006 su.Comunicacion, RPC/encoded with an
' empty SOAPAction): the holder of a policy, from the policies it keeps (schema su).
<SoapRpcService(RoutingStyle:=SoapServiceRoutingStyle.RequestElement)>
<WebService(Namespace:="http://ws/Consulta.wsdl")>
Public Class Comunicacion
    Inherits WebService

    ' param1: ramo(3) subramo(2) oficina(3) poliza(10) modulo(2).
    <WebMethod(), SoapRpcMethod("", RequestNamespace:="Comunicacion", ResponseNamespace:="Comunicacion")>
    Public Function consulta(ByVal param1 As String) As <System.Xml.Serialization.SoapElement("return")> String
        Dim row = Db.Row("select nombre from su.poliza where clave = @p0", param1)
        Return If(row Is Nothing, "ERROR: POLIZA " & param1 & " NO EXISTE", CStr(row("nombre")))
    End Function
End Class
