Imports System.Web.Services
Imports System.Web.Services.Protocols

''' <summary>
''' Client of the bank's procedure web service, which runs a stored procedure on a database server
''' with the queued parameters and answers its result sets.
''' </summary>
<WebServiceBinding(Name:="WSProcedimientosSoap", Namespace:="http://tempuri.org/")> _
Public Class WSProcedimientos
    Inherits SoapHttpClientProtocol

    Public Sub New(ByVal pmUrl As String)
        If pmUrl IsNot Nothing Then Me.Url = pmUrl
    End Sub

    ''' <summary>
    ''' pmSoloEjecuta True runs the procedure without loading its rows.
    ''' </summary>
    <SoapDocumentMethod("http://tempuri.org/WMEjcutaProcedimiento")> _
    Public Function WMEjcutaProcedimiento(ByVal pmMapeo As WSMapeo, ByVal pmSoloEjecuta As Boolean) As DataSet
        Return CType(Me.Invoke("WMEjcutaProcedimiento", New Object() {pmMapeo, pmSoloEjecuta})(0), DataSet)
    End Function
End Class

''' <summary>
''' One call of the procedure web service.
''' </summary>
Public Class WSMapeo
    Public PRT_BASE_DATOS As String
    Public PRT_ESTADO_BUSQUEDA As Integer
    Public PRT_PROCEDIMIENTO As String
    Public PRT_SERVIDOR As String
    Public PRT_TABLA_DATOS As DataSet
    Public PRT_PARAMETROS_SYBASE As Object()()
End Class
