' Stand-ins for the counterparties' web services (ESB, insurers, telephone companies, billers,
' remittance companies), which can't be had here. Each .asmx answers with the wire names its
' proxy in part 006 uses, and does the counterparty's work from its input and the data it keeps
' in its own PostgreSQL schema (stubs/db/services.sql). This file holds what they share (and stubs/Db.vb).


' A jTeller document as the counterparties answer it: the request with its nodes filled.
Public Class JTeller
    Public ReadOnly Document As New XmlDocument()

    Public Sub New(ByVal xml As String)
        Document.LoadXml(xml)
    End Sub

    Public ReadOnly Property Root As XmlNode
        Get
            Return Document.DocumentElement
        End Get
    End Property

    Public Function Attribute(ByVal name As String) As String
        Return If(Root.Attributes(name)?.Value, "")
    End Function

    Public Function Field(ByVal name As String) As String
        Return If(Root(name)?.InnerText, "").Trim()
    End Function

    Public Sub SetField(ByVal name As String, ByVal value As Object)
        If Root(name) Is Nothing Then Root.AppendChild(Document.CreateElement(name))
        Root(name).InnerText = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Sub

    ' The answer: retorno, texto_error and Dialogo added, VALIDACION set.
    Public Function Answer(ByVal retorno As String, ByVal textoError As String, ByVal validacion As String, ByVal dialogo As String) As String
        SetField("VALIDACION", validacion)
        SetField("retorno", retorno)
        SetField("texto_error", textoError)
        SetField("Dialogo", dialogo)
        Return Document.OuterXml
    End Function

    Public Function Amount(ByVal name As String) As Decimal
        Dim value As Decimal
        Decimal.TryParse(Field(name), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, value)
        Return value
    End Function
End Class

' The accounts a counterparty keeps for jTeller transactions (its schema's tables cuenta(clave,
' nombre, saldo) and pago(id, clave, monto, estado, ...)): consult fills NOMBRE and the balance,
' pay records a payment and lowers the balance, reverse undoes the payment SECUENCIA names.
Public Class Ledger
    Private ReadOnly _schema As String, _keyField As String, _balanceField As String, _label As String

    Public Sub New(ByVal schema As String, ByVal keyField As String, ByVal balanceField As String, ByVal label As String)
        _schema = schema
        _keyField = keyField
        _balanceField = balanceField
        _label = label
    End Sub

    ' Consult (VALIDACION ""), pay (VALIDACION "S", SECUENCIA "0") or reverse (VALIDACION "S").
    Public Function Process(ByVal j As JTeller, ByVal amount As Decimal) As String
        If j.Field("VALIDACION") = "" Then Return Consult(j)
        If j.Field("SECUENCIA") = "0" Then Return Pay(j, amount)
        Return Reverse(j)
    End Function

    Public Function Consult(ByVal j As JTeller) As String
        Dim key As String = j.Field(_keyField)
        Dim row = Db.Row("select nombre, saldo from " & _schema & ".cuenta where clave = @p0", key)
        If row Is Nothing Then Return j.Answer("1", _label.ToUpperInvariant() & " " & key & " NO EXISTE", "N", "0")
        j.SetField("NOMBRE", row("nombre"))
        j.SetField(_balanceField, row("saldo"))
        Return j.Answer("0", "", "S", _label & ": " & key & vbCrLf & "Nombre: " & CStr(row("nombre")) & vbCrLf & "Saldo: " & CStr(row("saldo")))
    End Function

    Public Function Pay(ByVal j As JTeller, ByVal amount As Decimal) As String
        Dim key As String = j.Field(_keyField)
        If Db.Row("select 1 from " & _schema & ".cuenta where clave = @p0", key) Is Nothing Then Return j.Answer("1", _label.ToUpperInvariant() & " " & key & " NO EXISTE", "N", "0")
        If amount <= 0 Then Return j.Answer("1", "MONTO DEL PAGO INVALIDO", "N", "0")
        Dim paid = Db.Row("insert into " & _schema & ".pago (clave, monto, codigo, agencia, cajero) values (@p0, @p1, @p2, @p3, @p4) returning id",
                          key, amount, j.Attribute("code"), j.Attribute("agencia"), j.Attribute("cajero"))
        Db.Execute("update " & _schema & ".cuenta set saldo = saldo - @p1 where clave = @p0", key, amount)
        j.SetField("SECUENCIA", paid("id"))
        Return j.Answer("0", "", "S", "Pago registrado: " & CStr(paid("id")))
    End Function

    Public Function Reverse(ByVal j As JTeller) As String
        Dim key As String = j.Field(_keyField)
        Dim id As Integer
        Integer.TryParse(j.Field("SECUENCIA"), id)
        Dim reversed = Db.Row("update " & _schema & ".pago set estado = 'R' where id = @p0 and clave = @p1 and estado = 'A' returning monto", id, key)
        If reversed Is Nothing Then Return j.Answer("1", "PAGO " & id & " NO EXISTE", "N", "0")
        Db.Execute("update " & _schema & ".cuenta set saldo = saldo + @p1 where clave = @p0", key, reversed("monto"))
        Return j.Answer("0", "", "S", "Pago reversado: " & id)
    End Function
End Class
