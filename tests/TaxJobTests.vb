' Job W03: the tax authority's vehicle taxes, consulted and recorded in banca_sat.sat_pagos:
' the sticker (928, form 4019), a circulation card box (988, form 8209) and new plates (992, form 4015).
Public Class TaxJobTests

    ''' <summary>
    ''' These are the 928 answer fields without PERIODO1; appending PERIODO1 marks a teller that has
    ''' the packages.
    ''' </summary>
    Private Shared ReadOnly StickerFields As String() = {"IMPUESTO", "", "INTERESES", "", "MORA", "", "TOTAL-IMPUESTO", "", "NOMBRE", "", "NO.-FORMULARIO", "",
        "PERIODO", "", "MULTA", "", "COD.VEHICULO", "", "CEROS", "", "MARCA-DE-CAJA", "", "ALZA", "", "IDENTIFICADOR", "", "VERIFICADOR", ""}

    <Fact>
    Public Sub ConsultsAndRecordsAVehicleStickerOnce()
        Dim owner As String() = {"NIT", "1234567-8", "CODIGO-DE-PLACA", "1", "NO.-DE-PLACA", "456DEF"}
        ' A teller without the packages that bring PERIODO1.
        Dim old = Host.XMLIn(Host.Request("928", "", "0", owner.Concat(StickerFields).ToArray()))
        ' Without PERIODO1, the request is refused as an outdated format.
        Assert.Equal("Formato de XML invalido, favor aplique paquetes, transaccion 9024.", Host.Field(old, "texto_error"))

        ' Even as a consult with an empty flag, the sticker is recorded in sat_pagos under form
        ' 4019.
        Dim sticker = Host.XMLIn(Host.Request("928", "", "0", owner.Concat(StickerFields).Concat({"PERIODO1", ""}).ToArray()))
        Assert.Equal("450.00", Host.Field(sticker, "IMPUESTO"))
        ' TOTAL-IMPUESTO is 20 above IMPUESTO.
        Assert.Equal("470.00", Host.Field(sticker, "TOTAL-IMPUESTO"))
        Assert.Equal(1L, Host.Stored("banca_sat", "select count(*) from sat_pagos where placa = '456DEF' and tipoformulario = '4019'"))
        Assert.NotEqual("", Host.Field(sticker, "MARCA-DE-CAJA"))
        Dim again = Host.XMLIn(Host.Request("928", "", "0", owner.Concat(StickerFields).Concat({"PERIODO1", ""}).ToArray()))
        ' The same consult again is refused, because a payment for that plate is on record.
        Assert.Equal("Ya existe pago con la informacion ingresada. Favor verificar.", Host.Field(again, "texto_error"))
        ' A payment on record without its sticker number does not block the plate.
        Host.Stored("banca_sat", "update sat_pagos set calcomania = null where placa = '456DEF'")
        ' Once calcomania is null, the earlier row no longer blocks the plate, and the consult
        ' answers the same total.
        Assert.Equal("470.00", Host.Field(Host.XMLIn(Host.Request("928", "", "0", owner.Concat(StickerFields).Concat({"PERIODO1", ""}).ToArray())), "TOTAL-IMPUESTO"))
    End Sub

    <Fact>
    Public Sub ConsultsACardBoxAndNewPlates()
        ' Consults card box 11 for the same plate.
        Dim box = Host.XMLIn(Host.Request("988", "", "0", "NIT", "1234567-8", "CODIGO-DE-PLACA", "1", "NO.-DE-PLACA", "456DEF", "CODIGO-CASILLA", "11",
                                          "MONTO-CASILLA", "", "TOTAL-IMPUESTO", "", "NOMBRE", "", "NO.-FORMULARIO", "", "VCODIGO-CASILLA", ""))
        Assert.Equal("120", Host.Field(box, "MONTO-CASILLA"))
        Dim plates = Host.XMLIn(Host.Request("992", "", "0", "ANIO-DE-ALZA", "2026", "IDENTIFICADOR-VEHICULO", "NV7788", "DIGITO-VERIFICADOR-VEHICULO", "3", "NIT", "7654321-0",
                                             "NOMBRE", "", "NUMERO-DE-PLACA--ALFA-", "", "IMPUESTO", "", "MORA", "", "QN10-INTERESES", "", "TOTAL-IMPUESTO", "", "TIPO-FORMULARIO", ""))
        Assert.Equal("MARIA DEL CARMEN SOLIS", Host.Field(plates, "NOMBRE"))
        Assert.Equal("600.00", Host.Field(plates, "TOTAL-IMPUESTO"))
        ' One row comes from each of the 988 and 992 calls above, under forms 8209 and 4015.
        Assert.Equal(2L, Host.Stored("banca_sat", "select count(*) from sat_pagos where tipoformulario in ('8209', '4015')"))
        ' The stored request keeps the service password masked.
        Assert.Contains("<CLAVE_USUARIO>****</CLAVE_USUARIO>", CStr(Host.Stored("banca_sat", "select xmlmessage from sat_pagos where tipoformulario = '4015'")))
    End Sub
End Class
