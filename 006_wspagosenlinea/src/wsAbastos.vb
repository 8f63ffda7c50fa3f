' Runs credit-line balance queries and payments through an external abastos web service. abastos
' branches on VALIDACION. When it is empty, consultaAbastos fetches balances, and the currency,
' name, balance, interest, arrears and other amounts plus a confirmation text are filled in. When
' it is not empty, pagoAbastos posts cash, own-cheque and other-bank-cheque amounts, and capital
' and interest are filled in. Both helpers pad the credit line to 10 digits, parse the service
' reply and hand its second child node back ByRef. They set returnCode true only when CodRet is
' "0". The payment branch reads MONEDA, the field the query branch fills from CodMoneda.
Imports System.Xml
Imports Microsoft.Web.Services2
Imports Microsoft.Web.Services2.Messaging
Imports wspagosenlinea.Utilitarios.wsutil
Imports Sybase.Data.AseClient
Imports System.Data.OleDb
Public Class wsAbastos
    ''' <summary>
    ''' On success addJTellerNodes receives "0" and "S". On a failed query it receives "1" with the
    ''' service's Error text. No Try is used here, so parse or conversion errors propagate to the
    ''' caller.
    ''' </summary>
    Public Shared Function abastos(ByVal jTellerXml As String, ByVal tran As String) As String

        Dim xmlDoc As New xmlDocument
        Dim returnCode As Boolean

        xmlDoc.LoadXml(jTellerXml)
        Dim node As XmlNode = xmlDoc.ChildNodes.Item(1)

        ' This trimmed value feeds the query only. The payment at 223 passes the untrimmed element
        ' text.
        Dim lineaDeCredito As String = Trim(node.Item("QN10-NO.-DE-CUENTA").InnerXml)
        If Trim(node.Item("VALIDACION").InnerXml) = "" Then
            Dim xmlN As XmlNode

            consultaAbastos(lineaDeCredito, returnCode, xmlN)
            If returnCode = True Then
                node.Item("MONEDA").InnerXml = xmlN.Item("CodMoneda").InnerXml
                ' NOMBRE is cut to 40 characters. The confirmation text below keeps the full name.
                node.Item("NOMBRE").InnerXml = Left(xmlN.Item("Nombre").InnerText, 40)

                ' Builds five lines of confirmation text from the service reply, each ended by a
                ' newline.
                Dim textConf As String = "Nombre: " & xmlN.Item("Nombre").InnerText & "" & ControlChars.NewLine
                textConf = textConf & "Moneda: " & xmlN.Item("Moneda").InnerXml & "" & ControlChars.NewLine
                textConf = textConf & "Saldo: " & xmlN.Item("Saldo").InnerXml & "" & ControlChars.NewLine
                textConf = textConf & "Interes: " & xmlN.Item("Interes").InnerXml & "" & ControlChars.NewLine
                textConf = textConf & "Mora: " & xmlN.Item("Mora").InnerXml & "" & ControlChars.NewLine

                node.Item("SALDO").InnerXml = xmlN.Item("Saldo").InnerXml
                node.Item("INTERESES").InnerXml = xmlN.Item("Interes").InnerXml
                node.Item("MORA").InnerXml = xmlN.Item("Mora").InnerXml
                node.Item("OTROS").InnerXml = xmlN.Item("Otros").InnerXml
                addJTellerNodes(xmlDoc, "0", "", "S", textConf)
            Else
                addJTellerNodes(xmlDoc, "1", xmlN.Item("Error").InnerXml, "N", "")
            End If
        Else
            Dim xmlN As XmlNode

            ' CDbl is applied to each amount, so an empty or non-numeric field throws before the
            ' service is called.
            pagoAbastos(node.Item("QN10-NO.-DE-CUENTA").InnerXml, _
                                CDbl(node.Item("EFECTIVO").InnerXml), CDbl(node.Item("CHEQUE-PROPIO").InnerXml), _
                                CDbl(node.Item("CHEQUES-O-BANCOS").InnerXml), node.Item("MONEDA").InnerXml, _
                                returnCode, xmlN)
            If returnCode = True Then
                node.Item("QN10-CAPITAL").InnerXml = xmlN.Item("Capital").InnerXml
                node.Item("INTERESES").InnerXml = xmlN.Item("Interes").InnerXml
                addJTellerNodes(xmlDoc, "0", "", "S", "0")
            Else
                ' On a failed payment, the service's own CodRet becomes the teller return code
                ' instead of a fixed "1".
                addJTellerNodes(xmlDoc, xmlN.Item("CodRet").InnerXml, xmlN.Item("Error").InnerXml, "N", "0")
            End If
        End If
        Return xmlDoc.OuterXml
    End Function

    ''' <summary>
    ''' ConsultaSaldos runs before the Try, and the Catch rethrows unchanged, so service and parse
    ''' errors both reach abastos. xmlN is set before CodRet is tested, which lets the caller read
    ''' Error on failure.
    ''' </summary>
    Private Shared Sub consultaAbastos(ByVal lineaDeCredito As String, ByRef returnCode As Boolean, ByRef xmlN As XmlNode)
        Dim servicio As New wspagosenlinea.abastos.Service
        Dim xmlS As String = servicio.ConsultaSaldos(lineaDeCredito.PadLeft(10, "0"))
        Dim xmlD As New XmlDocument
        Try
            xmlD.LoadXml(xmlS)
            Dim respNode As XmlNode = xmlD.ChildNodes.Item(1)
            xmlN = respNode
            If respNode.Item("CodRet").InnerXml = "0" Then
                returnCode = True
            Else
                returnCode = False
            End If
        Catch
            Throw
        Finally
            servicio = Nothing
            xmlD = Nothing
        End Try

    End Sub

    Private Shared Sub pagoAbastos(ByVal LC As String, ByVal efectivo As Double, ByVal chqPropios As Double, _
                                                            ByVal chqAjenos As Double, ByVal moneda As String, _
                                                            ByRef returnCode As Boolean, ByRef xmlN As XmlNode)
        Dim servicio As New wspagosenlinea.abastos.Service
        ' Pago takes cash, own cheques, other-bank cheques, the padded credit line and the
        ' currency as an integer. CInt throws if MONEDA is empty or not numeric.
        Dim xmlS As String = servicio.Pago(efectivo, chqPropios, chqAjenos, LC.PadLeft(10, "0"), CInt(moneda))
        Dim xmlD As New XmlDocument
        Try
            xmlD.LoadXml(xmlS)
            Dim respNode As XmlNode = xmlD.ChildNodes.Item(1)
            xmlN = respNode
            If respNode.Item("CodRet").InnerXml = "0" Then
                returnCode = True
            Else
                returnCode = False
            End If
        Catch
            Throw
        Finally
            servicio = Nothing
        End Try

    End Sub

    Private Shared Function erroresPago(ByVal ret As Single) As String

    End Function


End Class
