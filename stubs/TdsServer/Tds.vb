' Part of the database stand-in (see Program.vb): the TDS 7.4 wire format. Packets, the tokens
' of a reply, and the data types that SqlClient sends as parameters and reads back.
Imports System.Net.Sockets

Friend Module Packets
    Public Const SqlBatch As Byte = 1, Rpc As Byte = 3, Reply As Byte = 4, Attention As Byte = 6
    Public Const TransactionManager As Byte = 14, Login7 As Byte = 16, PreLogin As Byte = 18

    ' Bits of a packet's status beside end-of-message (1): the client reuses a pooled connection.
    Public Const ResetConnection As Byte = 8, ResetConnectionSkipTran As Byte = 16

    ' A whole message: packets are read until the one whose status has the end-of-message bit;
    ' status is the first packet's.
    Public Function ReadMessage(ByVal s As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream()
        Do
            Dim header As Byte() = ReadExact(s, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            If body.Length = 0 Then status = header(1)
            Dim length As Integer = (CInt(header(2)) << 8) Or header(3)
            Dim data As Byte() = ReadExact(s, length - 8)
            If data Is Nothing Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExact(ByVal s As Stream, ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            Dim r As Integer = s.Read(b, got, n - got)
            If r = 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    Public Sub Send(ByVal s As Stream, ByVal payload As Byte())
        ' Every reply is cut into fixed 4096-byte packets whatever packet size the client asked
        ' for, and header bytes 4 and 5 stay zero. SQL Server instead splits at the negotiated
        ' packet size and writes the session's SPID in those two bytes.
        Const MaxBody As Integer = 4096 - 8
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim n As Integer = Math.Min(MaxBody, payload.Length - offset)
            Dim p(n + 7) As Byte
            p(0) = Reply
            p(1) = CByte(If(offset + n >= payload.Length, 1, 0))
            p(2) = CByte((n + 8) >> 8)
            p(3) = CByte((n + 8) And &HFF)
            p(6) = CByte(packetId And &HFF)
            Array.Copy(payload, offset, p, 8, n)
            s.Write(p, 0, p.Length)
            offset += n
            packetId += 1
        Loop Until offset >= payload.Length
        s.Flush()
    End Sub
End Module

' The tokens of a reply, written one after the other.
Friend Class TokenWriter
    Inherits MemoryStream

    Public Const DoneFinal As Integer = 0, DoneMore As Integer = 1, DoneError As Integer = 2, DoneCount As Integer = &H10, DoneAttention As Integer = &H20
    Public Const CmdSelect As Integer = &HC1, CmdOther As Integer = &HC3

    Public Sub U8(ByVal v As Integer)
        WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(ByVal v As Integer)
        Raw(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Public Sub I32(ByVal v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(ByVal v As Long)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub Raw(ByVal v As Byte())
        Write(v, 0, v.Length)
    End Sub

    ' B_VARCHAR: length in characters (one byte), then UTF-16.
    Public Sub BVarChar(ByVal text As String)
        U8(text.Length)
        Raw(Encoding.Unicode.GetBytes(text))
    End Sub

    ' US_VARCHAR: length in characters (two bytes), then UTF-16.
    Public Sub UsVarChar(ByVal text As String)
        U16(text.Length)
        Raw(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub EnvChange(ByVal type As Integer, ByVal newValue As Byte(), ByVal oldValue As Byte())
        U8(&HE3)
        U16(1 + newValue.Length + oldValue.Length)
        U8(type)
        Raw(newValue)
        Raw(oldValue)
    End Sub

    Public Shared Function BVarCharBytes(ByVal text As String) As Byte()
        Dim w As New TokenWriter()
        w.BVarChar(text)
        Return w.ToArray()
    End Function

    Public Shared Function BVarByte(ByVal v As Byte()) As Byte()
        Dim r(v.Length) As Byte
        r(0) = CByte(v.Length)
        Array.Copy(v, 0, r, 1, v.Length)
        Return r
    End Function

    ' DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF): status, current command, row count.
    Public Sub Done(ByVal token As Integer, ByVal status As Integer, ByVal command As Integer, ByVal rows As Long)
        U8(token)
        U16(status)
        U16(command)
        I64(rows)
    End Sub

    ' ERROR (0xAA) or INFO (0xAB).
    Public Sub Message(ByVal token As Integer, ByVal number As Integer, ByVal severity As Integer, ByVal text As String, ByVal procedure As String)
        Dim body As New TokenWriter()
        body.I32(number)
        ' The state byte written here, the server name "TdsServer" and the line number 1 are
        ' fixed. SQL Server instead sends the error's own state, its instance name and the line in
        ' the batch or procedure that raised the message.
        body.U8(1)
        body.U8(severity)
        body.UsVarChar(text)
        body.BVarChar("TdsServer")
        body.BVarChar(If(procedure, ""))
        body.I32(1)
        U8(token)
        U16(CInt(body.Length))
        Raw(body.ToArray())
    End Sub

    Public Sub ColumnMetadata(ByVal columns As IList(Of Column))
        U8(&H81)
        U16(columns.Count)
        For Each c As Column In columns
            ' The user type is always 0 and the flags are always 1, so every column is reported as
            ' nullable and plain. SQL Server sets these from the column's definition, including
            ' NOT NULL, identity and computed.
            I32(0)
            U16(1)
            c.Type.WriteTypeInfo(Me)
            BVarChar(c.Name)
        Next
    End Sub

    Public Sub Row(ByVal columns As IList(Of Column), ByVal values As Object())
        U8(&HD1)
        For i As Integer = 0 To columns.Count - 1
            columns(i).Type.WriteValue(Me, values(i))
        Next
    End Sub

    Public Sub ReturnStatus(ByVal status As Integer)
        U8(&H79)
        I32(status)
    End Sub

    Public Sub ReturnValue(ByVal ordinal As Integer, ByVal p As RpcParameter, ByVal value As Object)
        U8(&HAC)
        U16(ordinal)
        BVarChar(p.Name)
        U8(1)
        ' As in ColumnMetadata, the user type 0 and flags 1 are fixed, rather than taken from the
        ' parameter's declaration as SQL Server does.
        I32(0)
        U16(1)
        p.Type.WriteTypeInfo(Me)
        p.Type.WriteValue(Me, value)
    End Sub
End Class

Friend Class Column
    Public Name As String
    Public Type As TdsType
End Class

Friend Class RpcParameter
    Public Name As String
    Public IsOutput As Boolean
    Public Type As TdsType
    Public Value As Object
End Class

' A TDS data type (TYPE_INFO): how it is described, read and written.
Friend Class TdsType
    Public Const Int1 As Byte = &H30, Bit As Byte = &H32, Int2 As Byte = &H34, Int4 As Byte = &H38, DateTim4 As Byte = &H3A
    Public Const Flt4 As Byte = &H3B, Money As Byte = &H3C, DateTime As Byte = &H3D, Flt8 As Byte = &H3E, Money4 As Byte = &H7A, Int8 As Byte = &H7F
    Public Const Guid As Byte = &H24, IntN As Byte = &H26, DateN As Byte = &H28, TimeN As Byte = &H29, DateTime2N As Byte = &H2A
    Public Const BitN As Byte = &H68, DecimalN As Byte = &H6A, NumericN As Byte = &H6C, FltN As Byte = &H6D, MoneyN As Byte = &H6E, DateTimN As Byte = &H6F
    Public Const Image As Byte = &H22, Text As Byte = &H23, NText As Byte = &H63
    Public Const BigVarBinary As Byte = &HA5, BigVarChar As Byte = &HA7, BigBinary As Byte = &HAD, BigChar As Byte = &HAF, NVarChar As Byte = &HE7, NChar As Byte = &HEF
    ''' <summary>
    ''' Every character type, whether a column, a parameter or a return value, carries this one
    ''' collation. SQL Server sends the collation of the column or database the value comes from.
    ''' </summary>
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    Public Code As Byte
    Public MaxLength As Integer
    Public Precision As Byte
    Public Scale As Byte

    Public Sub New(ByVal code As Byte, Optional ByVal maxLength As Integer = 0, Optional ByVal precision As Byte = 0, Optional ByVal scale As Byte = 0)
        Me.Code = code
        Me.MaxLength = maxLength
        Me.Precision = precision
        Me.Scale = scale
    End Sub

    Public ReadOnly Property IsPlp As Boolean
        Get
            Return MaxLength = &HFFFF AndAlso (Code = BigVarChar OrElse Code = NVarChar OrElse Code = BigVarBinary)
        End Get
    End Property

    Private ReadOnly Property IsUnicode As Boolean
        Get
            Return Code = NVarChar OrElse Code = NChar OrElse Code = NText
        End Get
    End Property

    Private Shared Function FixedLength(ByVal code As Byte) As Integer
        Select Case code
            Case Int1, Bit : Return 1
            Case Int2 : Return 2
            Case Int4, DateTim4, Flt4, Money4 : Return 4
            Case Money, DateTime, Flt8, Int8 : Return 8
            Case Else : Return -1
        End Select
    End Function

    ' Reads a TYPE_INFO at pos.
    Public Shared Function Read(ByVal m As Byte(), ByRef pos As Integer) As TdsType
        Dim t As New TdsType(m(pos))
        pos += 1
        Select Case t.Code
            Case Guid, IntN, BitN, FltN, MoneyN, DateTimN
                t.MaxLength = m(pos) : pos += 1
            Case DecimalN, NumericN
                t.MaxLength = m(pos) : t.Precision = m(pos + 1) : t.Scale = m(pos + 2) : pos += 3
            Case TimeN, DateTime2N
                t.Scale = m(pos) : pos += 1
            Case BigVarBinary, BigBinary
                t.MaxLength = BitConverter.ToUInt16(m, pos) : pos += 2
            Case BigVarChar, BigChar, NVarChar, NChar
                t.MaxLength = BitConverter.ToUInt16(m, pos) : pos += 2 + 5
            Case Text, NText, Image
                t.MaxLength = BitConverter.ToInt32(m, pos) : pos += 4
                If t.Code <> Image Then pos += 5
            Case Else
                If FixedLength(t.Code) < 0 AndAlso t.Code <> DateN Then Throw New NotSupportedException("TDS type 0x" & t.Code.ToString("X2"))
        End Select
        Return t
    End Function

    ' Reads a value of this type at pos; Nothing for NULL.
    Public Function ReadValue(ByVal m As Byte(), ByRef pos As Integer) As Object
        Dim length As Integer = FixedLength(Code)
        Dim data As Byte()
        If length >= 0 Then
            data = Slice(m, pos, length)
        ElseIf IsPlp Then
            Dim total As Long = BitConverter.ToInt64(m, pos) : pos += 8
            If total = -1 Then Return Nothing
            Dim all As New MemoryStream()
            Do
                Dim chunk As Integer = BitConverter.ToInt32(m, pos) : pos += 4
                If chunk = 0 Then Exit Do
                all.Write(m, pos, chunk) : pos += chunk
            Loop
            Return Decode(all.ToArray())
        ElseIf Code = BigVarChar OrElse Code = BigChar OrElse Code = NVarChar OrElse Code = NChar OrElse Code = BigVarBinary OrElse Code = BigBinary Then
            length = BitConverter.ToUInt16(m, pos) : pos += 2
            If length = &HFFFF Then Return Nothing
            data = Slice(m, pos, length)
        ElseIf Code = Text OrElse Code = NText OrElse Code = Image Then
            length = BitConverter.ToInt32(m, pos) : pos += 4
            If length = -1 Then Return Nothing
            data = Slice(m, pos, length)
        Else
            length = m(pos) : pos += 1
            If length = 0 Then Return Nothing
            data = Slice(m, pos, length)
        End If
        pos += data.Length
        Return Decode(data)
    End Function

    Private Shared Function Slice(ByVal m As Byte(), ByVal pos As Integer, ByVal length As Integer) As Byte()
        Dim r(length - 1) As Byte
        Array.Copy(m, pos, r, 0, length)
        Return r
    End Function

    Private Function Decode(ByVal d As Byte()) As Object
        Select Case Code
            Case Int1, Int2, Int4, Int8, IntN
                Select Case d.Length
                    Case 1 : Return CInt(d(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(d, 0))
                    Case 4 : Return BitConverter.ToInt32(d, 0)
                    Case Else : Return BitConverter.ToInt64(d, 0)
                End Select
            Case Bit, BitN : Return d(0) <> 0
            Case Flt4, Flt8, FltN : Return If(d.Length = 4, CDbl(BitConverter.ToSingle(d, 0)), BitConverter.ToDouble(d, 0))
            Case Money, Money4, MoneyN
                If d.Length = 4 Then Return BitConverter.ToInt32(d, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(d, 0)) << 32) Or BitConverter.ToUInt32(d, 4)) / 10000D
            Case DateTime, DateTim4, DateTimN
                If d.Length = 4 Then Return BaseDate.AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
                Return BaseDate.AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(BitConverter.ToUInt32(d, 4) * 10D / 3D)
            Case DecimalN, NumericN
                Dim magnitude As New System.Numerics.BigInteger(Slice(d, 1, d.Length - 1).Concat(New Byte() {0}).ToArray())
                Dim value As Decimal = CDec(magnitude.ToString()) / CDec(Math.Pow(10, Scale))
                Return If(d(0) = 1, value, -value)
            Case DateN : Return New Date(1, 1, 1).AddDays(d(0) Or (CInt(d(1)) << 8) Or (CInt(d(2)) << 16))
            Case DateTime2N
                Dim timeBytes As Integer = d.Length - 3
                Dim ticks As Long = 0
                For i As Integer = timeBytes - 1 To 0 Step -1
                    ticks = (ticks << 8) Or d(i)
                Next
                Dim days As Integer = d(timeBytes) Or (CInt(d(timeBytes + 1)) << 8) Or (CInt(d(timeBytes + 2)) << 16)
                Return New Date(1, 1, 1).AddDays(days).AddTicks(ticks * CLng(Math.Pow(10, 7 - Scale)))
            Case Guid : Return New System.Guid(d)
            Case BigVarBinary, BigBinary, Image : Return d
            Case Else : Return If(IsUnicode, Encoding.Unicode.GetString(d), Encoding.Latin1.GetString(d))
        End Select
    End Function

    Public Sub WriteTypeInfo(ByVal w As TokenWriter)
        w.U8(Code)
        Select Case Code
            Case Guid, IntN, BitN, FltN, MoneyN, DateTimN
                w.U8(MaxLength)
            Case DecimalN, NumericN
                w.U8(MaxLength) : w.U8(Precision) : w.U8(Scale)
            Case TimeN, DateTime2N
                w.U8(Scale)
            Case BigVarBinary, BigBinary
                w.U16(MaxLength)
            Case BigVarChar, BigChar, NVarChar, NChar
                w.U16(MaxLength) : w.Raw(Collation)
            Case Text, NText, Image
                w.I32(MaxLength)
                If Code <> Image Then w.Raw(Collation)
        End Select
    End Sub

    ' Writes value (Nothing or DBNull for NULL) as this type, converting it as SQL Server would.
    Public Sub WriteValue(ByVal w As TokenWriter, ByVal value As Object)
        Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case Code
            Case IntN, Int1, Int2, Int4, Int8
                Dim size As Integer = If(Code = IntN, MaxLength, FixedLength(Code))
                If isNull Then w.U8(0) : Return
                If Code = IntN Then w.U8(size)
                ' CLng rounds half to even, so 2.7 gives 3 and 3.5 gives 4, while SQL Server
                ' truncates, giving 2 and 3. Take(size) then keeps only the low bytes, so 300 sent
                ' as a one-byte IntN wraps to 44 where SQL Server raises an arithmetic overflow
                ' error.
                Dim n As Long = CLng(Convert.ToDecimal(value, Globalization.CultureInfo.InvariantCulture))
                w.Raw(BitConverter.GetBytes(n).Take(size).ToArray())
            Case BitN, Bit
                If isNull Then w.U8(0) : Return
                If Code = BitN Then w.U8(1)
                w.U8(If(ToBoolean(value), 1, 0))
            Case FltN, Flt8, Flt4
                If isNull Then w.U8(0) : Return
                Dim size As Integer = If(Code = FltN, MaxLength, FixedLength(Code))
                If Code = FltN Then w.U8(size)
                Dim d As Double = Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture)
                w.Raw(If(size = 4, BitConverter.GetBytes(CSng(d)), BitConverter.GetBytes(d)))
            Case MoneyN, Money, Money4
                If isNull Then w.U8(0) : Return
                Dim size As Integer = If(Code = MoneyN, MaxLength, FixedLength(Code))
                If Code = MoneyN Then w.U8(size)
                Dim units As Long = CLng(Math.Round(Convert.ToDecimal(value, Globalization.CultureInfo.InvariantCulture) * 10000D))
                If size = 4 Then
                    w.I32(CInt(units))
                Else
                    w.I32(CInt(units >> 32))
                    w.Raw(BitConverter.GetBytes(CUInt(units And &HFFFFFFFFL)))
                End If
            Case DateTimN, DateTime, DateTim4
                If isNull Then w.U8(0) : Return
                Dim size As Integer = If(Code = DateTimN, MaxLength, FixedLength(Code))
                If Code = DateTimN Then w.U8(size)
                Dim t As Date = Convert.ToDateTime(value, Globalization.CultureInfo.InvariantCulture)
                Dim days As Integer = CInt(Math.Floor((t.Date - BaseDate).TotalDays))
                If size = 4 Then
                    w.U16(days) : w.U16(CInt(t.TimeOfDay.TotalMinutes))
                Else
                    w.I32(days) : w.Raw(BitConverter.GetBytes(CUInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))))
                End If
            Case DecimalN, NumericN
                If isNull Then w.U8(0) : Return
                Dim d As Decimal = Math.Round(Convert.ToDecimal(value, Globalization.CultureInfo.InvariantCulture), Scale)
                Dim magnitude As System.Numerics.BigInteger = System.Numerics.BigInteger.Parse(Math.Abs(d * CDec(Math.Pow(10, Scale))).ToString("0"))
                Dim bytes(MaxLength - 2) As Byte
                Dim raw As Byte() = magnitude.ToByteArray()
                Array.Copy(raw, bytes, Math.Min(raw.Length, bytes.Length))
                w.U8(MaxLength)
                w.U8(If(d < 0, 0, 1))
                w.Raw(bytes)
            Case DateN
                If isNull Then w.U8(0) : Return
                Dim days As Integer = CInt((Convert.ToDateTime(value).Date - New Date(1, 1, 1)).TotalDays)
                w.U8(3) : w.U8(days) : w.U8(days >> 8) : w.U8(days >> 16)
            Case Guid
                If isNull Then w.U8(0) : Return
                w.U8(16) : w.Raw(System.Guid.Parse(value.ToString()).ToByteArray())
            Case Text, NText, Image
                If isNull Then w.I32(-1) : Return
                Dim data As Byte() = Encode(value)
                w.I32(data.Length) : w.Raw(data)
            Case Else
                If isNull Then
                    If IsPlp Then w.I64(-1) Else w.U16(&HFFFF)
                    Return
                End If
                Dim data As Byte() = Encode(value)
                If IsPlp Then
                    w.I64(data.Length)
                    If data.Length > 0 Then w.I32(data.Length) : w.Raw(data)
                    w.I32(0)
                Else
                    If data.Length > MaxLength Then data = data.Take(MaxLength).ToArray()
                    w.U16(data.Length) : w.Raw(data)
                End If
        End Select
    End Sub

    Private Function Encode(ByVal value As Object) As Byte()
        If TypeOf value Is Byte() Then Return DirectCast(value, Byte())
        Dim text As String = ToText(value)
        Return If(IsUnicode, Encoding.Unicode.GetBytes(text), Encoding.Latin1.GetBytes(text))
    End Function

    Public Shared Function ToText(ByVal value As Object) As String
        ' A date becomes text here as yyyy-MM-dd HH:mm:ss.fff, for example "2000-01-01
        ' 00:00:00.000". SQL Server's default cast of datetime to a string uses style 0 instead,
        ' as in "Jan  1 2000 12:00AM".
        If TypeOf value Is Date Then Return DirectCast(value, Date).ToString("yyyy-MM-dd HH:mm:ss.fff")
        If TypeOf value Is Boolean Then Return If(DirectCast(value, Boolean), "1", "0")
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ToBoolean(ByVal value As Object) As Boolean
        If TypeOf value Is Boolean Then Return DirectCast(value, Boolean)
        If TypeOf value Is String Then Return value.ToString().Trim() = "1" OrElse value.ToString().Trim().ToLowerInvariant() = "true"
        Return Convert.ToDecimal(value) <> 0
    End Function

    ' The type a result column is sent as, from the CLR type of its PostgreSQL values.
    Public Shared Function ForColumn(ByVal clrType As System.Type, ByVal scale As Integer, ByVal longest As Integer) As TdsType
        Select Case System.Type.GetTypeCode(clrType)
            Case TypeCode.Boolean : Return New TdsType(BitN, 1)
            Case TypeCode.Byte, TypeCode.SByte : Return New TdsType(IntN, 1)
            Case TypeCode.Int16 : Return New TdsType(IntN, 2)
            Case TypeCode.Int32 : Return New TdsType(IntN, 4)
            Case TypeCode.Int64 : Return New TdsType(IntN, 8)
            Case TypeCode.Single, TypeCode.Double : Return New TdsType(FltN, 8)
            ' Every decimal column is reported with precision 38 and a scale clamped to 0 through
            ' 10, whatever the source column declares. A scale of 12 is therefore sent as 10, and
            ' WriteValue rounds each value to 10 places. SQL Server reports the declared precision
            ' and scale, allowing a scale up to 38.
            Case TypeCode.Decimal : Return New TdsType(DecimalN, 17, 38, CByte(Math.Min(Math.Max(scale, 0), 10)))
            Case TypeCode.DateTime : Return New TdsType(DateTimN, 8)
        End Select
        If clrType Is GetType(Byte()) Then Return New TdsType(BigVarBinary, If(longest > 8000, &HFFFF, 8000))
        Return New TdsType(NVarChar, If(longest > 4000, &HFFFF, 8000))
    End Function
End Class
