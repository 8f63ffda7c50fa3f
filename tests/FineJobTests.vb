' Jobs on traffic fines: W05 consults by plate (929, 998, 940 and the WebMethod ConsultaMultas)
' and W04 the payment of Talvatix fines (962), on the fines databases and the city's service.
Public Class FineJobTests

    ''' <summary>
    ''' These are name, value pairs that follow the fine-type pair: plate type "1", plate 123ABC,
    ''' and two output fields sent empty for the host to fill. Request reads the pairs two at a
    ''' time, so the array must keep an even length.
    ''' </summary>
    Private Shared ReadOnly Plate As String() = {"CODIGO-DE-PLACA", "1", "NO.-DE-PLACA", "123ABC", "QA10-RE-INGRESO-NO.-PLACA", "", "QN10-VALOR-TOTAL-MULTA", ""}

    <Fact>
    Public Sub ConsultsEmetraAndSenecasaFinesByPlate()
        ' Fine type 81 asks the Emetra side and 13 the Senecasa side for the same plate, and each
        ' gives its own total.
        Dim emetra = Host.XMLIn(Host.Request("929", "", "0", {"QA02-TIPO-MULTA", "81"}.Concat(Plate).ToArray()))
        Assert.Equal("750.00", Host.Field(emetra, "QN10-VALOR-TOTAL-MULTA"))
        Dim senecasa = Host.XMLIn(Host.Request("929", "", "0", {"QA02-TIPO-MULTA", "13"}.Concat(Plate).ToArray()))
        Assert.Equal("125.50", Host.Field(senecasa, "QN10-VALOR-TOTAL-MULTA"))
        ' A plate of type 2 gets no total, only the notice to appear in person.
        Dim inPerson = Host.XMLIn(Host.Request("929", "", "0", "QA02-TIPO-MULTA", "81", "CODIGO-DE-PLACA", "2", "NO.-DE-PLACA", "555XYZ", "QA10-RE-INGRESO-NO.-PLACA", "", "QN10-VALOR-TOTAL-MULTA", ""))
        Assert.Equal("Esta persona debe presentarse a la municipalidad para solventar.", Host.Field(inPerson, "texto_error"))
        ' A plate without fines still gets a total, 0.00, along with the dialogue text.
        Dim clean = Host.XMLIn(Host.Request("929", "", "0", "QA02-TIPO-MULTA", "81", "CODIGO-DE-PLACA", "1", "NO.-DE-PLACA", "999ZZZ", "QA10-RE-INGRESO-NO.-PLACA", "", "QN10-VALOR-TOTAL-MULTA", ""))
        Assert.Equal("No existen multas de Emetra para esta placa", Host.Field(clean, "Dialogo"))
        Assert.Equal("0.00", Host.Field(clean, "QN10-VALOR-TOTAL-MULTA"))
    End Sub

    ' 998 consults both and logs each consult; the teller gets the Senecasa reply.
    <Fact>
    Public Sub LogsBothConsultsOfAPlate()
        Dim reply = Host.XMLIn(Host.Request("998", "", "0", "CODIGO-DE-PLACA", "1", "NO.-DE-PLACA", "000777", "QA10-RE-INGRESO-NO.-PLACA", "", "QN10-VALOR-TOTAL-MULTA", ""))
        Assert.Equal("Monto total de multas para esta placa: 40.00", Host.Field(reply, "Dialogo"))
        ' The log key joins plate type and number, so "1" and "000777" give '1000777'. The two
        ' rows, one per consult and ordered by tipo, show 0.00 for type 1 and 40.00 for type 3.
        Assert.Equal("1:0.00|3:40.00", Host.Stored("cob_remesas", "select string_agg(tipo || ':' || valor, '|' order by tipo) from bv_consulta_multa where placa = '1000777'"))
    End Sub

    <Fact>
    Public Sub ListsAllFinesOfAPlate()
        ' Code 940 writes every fine into one Dialogo text, with a total line for each source.
        Dim all As String = Host.Field(Host.XMLIn(Host.Request("940", "", "0", "CODIGO-DE-PLACA", "1", "NO.-DE-PLACA", "123ABC")), "Dialogo")
        Assert.Contains("El monto total de multas es el siguiente Q 750.00", all)
        Assert.Contains("Remision: A-100201, fecha: 02/10/2026, nombre consignado: CARLOS LOPEZ, monto: Q250.00", all)
        Assert.Contains("El monto total de multas es el siguiente Q 125.50", all)
        ' The WebMethod takes the plate type as the city names it.
        Dim byName As String = Host.Invoke("WebService1.asmx", Host.ServiceNamespace, "ConsultaMultas", "TipoPlaca", "M", "NoPlaca", "0M987")
        ' Plate 0M987 of type M has a remission on one side and none in either of the other two
        ' messages.
        Assert.Contains("Remision: B-300400", byName)
        Assert.Contains("El vehículo ingresado no tiene multas en la municipalidad de Guatemala", byName)
        Assert.Contains("El vehículo ingresado no tiene multas en Senecasa", byName)
    End Sub

    ' The plate types as the code compares them (as text against numbers).
    <Fact>
    Public Sub MapsPlateTypesBothWays()
        ' A number that has a name maps to it, "1" to "P" and "13" to "MO". Any other text, in
        ' either direction, comes back unchanged.
        Assert.Equal("P", wspagosenlinea.jTellerCommon.plateNameFromType("1"))
        Assert.Equal("MO", wspagosenlinea.jTellerCommon.plateNameFromType("13"))
        Assert.Equal("Z", wspagosenlinea.jTellerCommon.plateNameFromType("Z"))
        Assert.Equal("13", wspagosenlinea.jTellerCommon.plateTypeFromName("MO"))
        Assert.Equal("XX", wspagosenlinea.jTellerCommon.plateTypeFromName("XX"))
    End Sub

    Private Shared Function Payment(ByVal tipo As String, ByVal serie As String, ByVal remision As String, ByVal total As String, ByVal plateType As String, ByVal plate As String) As String
        ' TIPO-DE-PAGO selects the kind of payment. The last four fields go out empty and come
        ' back filled by the host.
        Return Host.Request("962", "", "0", "TIPO-DE-PAGO", tipo, "SERIE-REMISION", serie, "NO-REMISION-CANT.-REMISIONES", remision, "TOTAL", total,
                            "CODIGO-DE-PLACA", plateType, "NO.-DE-PLACA", plate, "ID-PAGO-REMISION", "", "ID-PAGO-IMPRESION-TALVATIX", "", "QN10-VALOR", "", "VALORQ", "")
    End Function

    <Fact>
    Public Sub RegistersTalvatixFinePayments()
        ' One remission, as the city service gives it.
        Dim one = Host.XMLIn(Payment("2", "B", "300400", "", "1", ""))
        ' Only the series and remission are sent; the plate comes back from the city service.
        Assert.Equal("0", Host.Field(one, "retorno"))
        Assert.Equal("0M987", Host.Field(one, "NO.-DE-PLACA"))
        ' The print id is the payment id with an "R" in front.
        Assert.Equal("R" & Host.Field(one, "ID-PAGO-REMISION"), Host.Field(one, "ID-PAGO-IMPRESION-TALVATIX"))
        ' Payment type 2 is stored as PR with the remission's amount, 400.00.
        Assert.Equal("PR|400.00", Host.Stored("talvatix", "select tipo_pago || '|' || monto from pago_remision where serie = 'B' and remision = '300400'"))
        ' Paying the same remission again is refused.
        Assert.Equal("La remision B-300400 ya fue pagada", Host.Field(Host.XMLIn(Payment("2", "B", "300400", "", "1", "")), "texto_error"))
        Assert.Equal("Esta remision no existe", Host.Field(Host.XMLIn(Payment("2", "B", "1", "", "1", "")), "texto_error"))
        ' Every remission of a plate.
        Dim all = Host.XMLIn(Payment("3", "", "", "", "1", "123ABC"))
        ' Type 3 pays every remission of the plate at once, 2 of them for 400 in all.
        Assert.Equal("400", Host.Field(all, "QN10-VALOR"))
        Assert.Equal("2", Host.Field(all, "NO-REMISION-CANT.-REMISIONES"))
        ' Both rows share a consult id equal to the ID-PAGO-REMISION of the reply.
        Assert.Equal(2L, Host.Stored("talvatix", "select count(*) from pago_remision where id_consulta = '" & Host.Field(all, "ID-PAGO-REMISION") & "'"))
        ' A free payment keyed in by the teller, and a payment type that does not exist.
        Dim free = Host.XMLIn(Payment("1", "C", "9001", "75.00", "1", "777AAA"))
        ' Type 1 is stored as PL, and plate type "1" is stored by its name "P". Here the reply's
        ' ID-PAGO-REMISION is the row's numeric id.
        Assert.Equal("PL|P|777AAA", Host.Stored("talvatix", "select tipo_pago || '|' || tipo_placa || '|' || placa from pago_remision where id = " & CInt(Host.Field(free, "ID-PAGO-REMISION"))))
        ' Type 7 matches no payment type and is refused by name.
        Assert.Equal("Tipo de pago enviado no esta definido", Host.Field(Host.XMLIn(Payment("7", "C", "9001", "75.00", "1", "777AAA")), "texto_error"))
    End Sub
End Class
