Imports NotificacionesCumpleañeros

' Job P1 behind the captcha: the birthday page's own methods on an instance of the page, with the
' promotion codes of stubs/db/cob_bvirtual.sql (tag PRD_CUMPLE) and the SMS/e-mail gateway stand-in.
Public Class PromotionPageTests

    Shared Sub New()
        ' Part 004 reads its settings when first used, and under Mono a SOAP client hides them once
        ' one exists: the page builds its gateway client as it is made.
        Assert.NotNull(MODDECLAR.vrgDominio)
    End Sub

    <Fact>
    Public Sub P1_CodeInForceIsActivatedAndMarketingNotified()
        Dim page As New index()
        Dim existe As String = "", vigencia As String = "", estado As String = ""
        page.codigoExiste("CUM7K2PA", existe)
        page.obtieneVigenciaCodigo("CUM7K2PA", vigencia)
        page.obtieneEstadoCodigo("CUM7K2PA", estado)
        Assert.Equal({"1", "1", "I"}, {existe, vigencia, estado})
        Dim nombre As String = "", dpi As String = "", correo As String = "", telefono As String = "", fechaVigencia As String = ""
        page.obtieneDatosCliente("CUM7K2PA", nombre, dpi, correo, telefono, fechaVigencia)
        page.activaCodigo("CUM7K2PA")
        Assert.Equal("A", Stored("cob_bvirtual", "select estado from bv_codigo_campania where codigo = 'CUM7K2PA'"))
        page.enviaNotificacion("CUM7K2PA", nombre, dpi, telefono, correo, "", "", "mercadeo@banco.example", fechaVigencia)
        Assert.Equal(1, CInt(Stored("gestor_sms", "select count(*) from notificacion where destino = 'mercadeo@banco.example' " &
                                    "and mensaje like '%ANDREA MARIA LOPEZ CIFUENTES%' and mensaje like '%" & fechaVigencia & "%'")))
    End Sub

    <Fact>
    Public Sub P1_UnknownCodeDoesNotExist()
        Dim existe As String = ""
        Dim page As New index()
        page.codigoExiste("CUM0NADA", existe)
        Assert.Equal("0", existe)
    End Sub
End Class
