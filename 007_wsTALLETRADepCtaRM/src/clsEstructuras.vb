''' <summary>
''' Groups plain value fields in one public structure: string header and account fields, plus three
''' numeric amounts held as Double.
''' </summary>
Public Class clsEstructuras

    ''' <summary>
    ''' As a Structure it is copied on assignment, so setting a field on a copy leaves the original
    ''' unchanged.
    ''' </summary>
    Public Structure XMLEntrada
        ' Cabecera de la transacción
        Dim Codigo As String
        Dim User As String
        Dim Pass As String
        Dim Channel As String
        Dim Cashier As String
        Dim Subsidiary As String
        Dim Agent As String
        Dim OriginCountry As String
        Dim Idremittance As String
        Dim NumeroCuenta As String
        Dim MontoaPagar As Double
        Dim DocIdentificacion As String
        Dim NombreCuenta As String
        Dim TipoCuenta As String
        Dim CodigoRespuesta As String
        Dim MensajeRespuesta As String
        Dim MontoOrigen As Double
        Dim TasaCambio As Double
    End Structure
End Class
