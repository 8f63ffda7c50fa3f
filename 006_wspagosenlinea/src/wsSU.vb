' Looks up the holder of an insurance policy for a jTeller request and writes the answer back into
' the same XML. consultarPoliza reads five policy fields from the root element and joins them with
' suStr into a fixed-width, zero-padded key. It sends that key to the su.Comunicacion service,
' through a proxy built from configuration when one is enabled, and adds status nodes through
' jTellerCommon.addJTellerNodes. Every path returns the document's XML text, and failures are
' reported inside that text rather than thrown.
Imports UFSpayclient.ClsPayClient

Public Class wsSU

    Public Shared Function consultarPoliza(jTellerXml As String) As String

        Dim xml As New System.Xml.XmlDocument()
        Dim origenIn As String
        Dim respuesta As String
        Dim webService As New su.Comunicacion()

        Dim userProxy As String = System.Configuration.ConfigurationSettings.AppSettings.Get("UserProxy")
        Dim passProxy As String = System.Configuration.ConfigurationSettings.AppSettings.Get("PassProxy")
        Dim domainProxy As String = System.Configuration.ConfigurationSettings.AppSettings.Get("DomainProxy")
        Dim numberProxy As String = System.Configuration.ConfigurationSettings.AppSettings.Get("NumberProxy")
        Dim portProxy As String = System.Configuration.ConfigurationSettings.AppSettings.Get("PortProxy")
        Dim isProxy As String = System.Configuration.ConfigurationSettings.AppSettings.Get("UsaProxy")

        Try

            'Proxy code begin
            'Es necesario crear usuario en el servidor de aplicaciones para la compu de desarrollo
            'Duplicar usuario y clave del servidor de APP en el web.config para
            'escribir en duro.
            If CDbl(isProxy) = 1 Then
                ' This branch runs only when UsaProxy converts to 1; a value that does not convert
                ' throws into the Catch before any request is sent.
                Dim proxyCredential As New System.Net.NetworkCredential(userProxy, _
                                                                        passProxy, _
                                                                        domainProxy)
                Dim proxyObject As New System.Net.WebProxy(numberProxy, CInt(portProxy))
                proxyObject.Credentials = proxyCredential

                'proxy code end
                webService.Proxy = proxyObject
            End If

            xml.LoadXml(jTellerXml)
            ' ChildNodes(1) must be the root element after an XML declaration; a document without
            ' a declaration or without the agencia attribute throws here.
            origenIn = xml.ChildNodes(1).Attributes("agencia").InnerText

            Dim InfoCliente As Xml.XmlNode
            InfoCliente = xml.ChildNodes.Item(1) '0 = xmlDeclaracion
            Dim suRamo, suSubRamo, suOficina, suPoliza, suModulo As String
            Dim suStrRequest, suStrRequest2 As String
            ' A missing element makes Item return Nothing, and reading InnerXml then throws into
            ' the Catch.
            suRamo = Trim(InfoCliente.Item("QN03-RAMO").InnerXml)
            suSubRamo = Trim(InfoCliente.Item("QN02-SUBRAMO").InnerXml)
            suOficina = Trim(InfoCliente.Item("QN03-OFICINA").InnerXml)
            suPoliza = Trim(InfoCliente.Item("QA10-POLIZA").InnerXml)
            suModulo = Trim(InfoCliente.Item("QN02-MODULO").InnerXml)
            ' Example: ramo 1, subramo 2, oficina 3, poliza 456 and modulo 7 give the 20-character
            ' key 00102003000000045607, and suStr2 gives 001|02|003|0000000456|07.
            suStrRequest = suStr(suRamo, suSubRamo, suOficina, suPoliza, suModulo)
            suStrRequest2 = suStr2(suRamo, suSubRamo, suOficina, suPoliza, suModulo)
            respuesta = webService.consulta(suStrRequest)

            ' Only requests from agencia 9999 get the pipe-separated form written into
            ' POLIZAFORMATEADA.
            If origenIn = "9999" Then
                InfoCliente.Item("POLIZAFORMATEADA").InnerText = suStrRequest2
            End If

            ' A reply shorter than five characters after trimming is compared as it is and is
            ' taken as a holder name.
            If Left(respuesta.Trim.ToUpper, 5) = "ERROR" Then
                jTellerCommon.addJTellerNodes(xml, "1", "No existe la poliza", "N", "No existe la poliza " & suStr(suRamo, suSubRamo, suOficina, suPoliza, suModulo))
                InfoCliente.Item("NOMBRE").InnerXml = " "
            Else
                jTellerCommon.addJTellerNodes(xml, "0", "", "S", "Poliza a nombre de: " + respuesta)
                ' The status message keeps the full reply, while NOMBRE is trimmed and cut to 40
                ' characters.
                InfoCliente.Item("NOMBRE").InnerText = Left(Trim(respuesta), 40)

            End If

            Return xml.InnerXml
        Catch ex As Exception
            jTellerCommon.addJTellerNodes(xml, "1", "Error, threw: " + ex.Message, "N", "0")
            Return xml.InnerXml
        Finally
            ' The return value is already computed when Finally runs, so clearing xml here does
            ' not affect it.
            xml = Nothing
        End Try
    End Function

    Private Shared Function suStr(ramo As String, subRamo As String, oficina As String, poliza As String, modulo As String)
        Return padZerosLeft(ramo, 3) & padZerosLeft(subRamo, 2) & padZerosLeft(oficina, 3) & _
                padZerosLeft(poliza, 10) & padZerosLeft(modulo, 2)
    End Function
    Private Shared Function suStr2(ramo As String, subRamo As String, oficina As String, poliza As String, modulo As String)
        Return padZerosLeft(ramo, 3) & "|" & padZerosLeft(subRamo, 2) & "|" & padZerosLeft(oficina, 3) & "|" & _
                padZerosLeft(poliza, 10) & "|" & padZerosLeft(modulo, 2)
    End Function
    ''' <summary>
    ''' PadLeft never truncates, so a value longer than length is kept whole and the key grows past
    ''' 20 characters.
    ''' </summary>
    Private Shared Function padZerosLeft(ByVal txtToPad As String, ByVal length As Integer) As String
        Return txtToPad.PadLeft(length, "0"c)
    End Function

End Class
