' Stand-in for SQL Server (none can be had here): the TDS 7.4 protocol side. Reads client
' messages (packets joined up to the EOM bit), writes tabular-result messages split into packets
' of the negotiated size, and decodes RPC parameter values into SQL literals.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

Public Class TdsMessage
    Public Type As Byte
    Public Data As Byte()
End Class

''' <summary>One TDS connection: whole messages in, packets out.</summary>
Public Class TdsConnection
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _out As New MemoryStream()
    Private _packetId As Byte = 1
    Public PacketSize As Integer = 4096

    Public Sub New(stream As NetworkStream)
        _stream = stream
    End Sub

    ''' <summary>Next message from the client, or Nothing when it has gone.</summary>
    Public Function ReadMessage() As TdsMessage
        Dim msg As New TdsMessage()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExact(header, 8) Then Return Nothing
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim payload(length - 9) As Byte
            If Not ReadExact(payload, length - 8) Then Return Nothing
            msg.Type = header(0)
            body.Write(payload, 0, payload.Length)
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        msg.Data = body.ToArray()
        Return msg
    End Function

    Private Function ReadExact(buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = _stream.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' ---- writing: tokens go to a buffer that is sent in packets ----
    Private Sub SendPackets(final As Boolean)
        Dim max = PacketSize - 8
        Dim data = _out.ToArray()
        Dim pos = 0
        While data.Length - pos > max OrElse (final AndAlso pos <= data.Length)
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = final AndAlso pos + n = data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = 4 : pkt(1) = CByte(If(last, 1, 0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            pkt(4) = 0 : pkt(5) = 51 : pkt(6) = _packetId : pkt(7) = 0
            _packetId = CByte((_packetId + 1) And &HFF)
            Buffer.BlockCopy(data, pos, pkt, 8, n)
            _stream.Write(pkt, 0, pkt.Length)
            pos += n
            If last Then Exit While
        End While
        _out.SetLength(0)
        _out.Write(data, pos, data.Length - pos)
    End Sub

    ''' <summary>Sends what is buffered as the end of the answer.</summary>
    Public Sub EndMessage()
        SendPackets(True)
        _stream.Flush()
    End Sub

    Public Sub WriteByte(b As Integer)
        _out.WriteByte(CByte(b And &HFF))
    End Sub
    Public Sub WriteUInt16(v As Integer)
        WriteByte(v) : WriteByte(v >> 8)
    End Sub
    Public Sub WriteInt32(v As Integer)
        _out.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub
    Public Sub WriteInt64(v As Long)
        _out.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Public Sub WriteBytes(b As Byte())
        _out.Write(b, 0, b.Length)
    End Sub
    ''' <summary>B_VARCHAR: one-byte length in characters, then UCS-2.</summary>
    Public Sub WriteBVarChar(s As String)
        WriteByte(s.Length) : WriteBytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' ---- tokens ----
    Public Sub EnvChangeString(type As Integer, newValue As String, oldValue As String)
        Dim n = Encoding.Unicode.GetBytes(newValue), o = Encoding.Unicode.GetBytes(oldValue)
        WriteByte(&HE3) : WriteUInt16(3 + n.Length + o.Length) : WriteByte(type)
        WriteByte(newValue.Length) : WriteBytes(n) : WriteByte(oldValue.Length) : WriteBytes(o)
    End Sub
    Public Sub EnvChangeBinary(type As Integer, newValue As Byte(), oldValue As Byte())
        WriteByte(&HE3) : WriteUInt16(3 + newValue.Length + oldValue.Length) : WriteByte(type)
        WriteByte(newValue.Length) : WriteBytes(newValue) : WriteByte(oldValue.Length) : WriteBytes(oldValue)
    End Sub

    Public Sub LoginAck()
        ' The server name, TDS version and server version here are fixed, whatever the client
        ' asked for and whatever PostgreSQL runs behind it.
        Dim name = "Microsoft SQL Server"
        WriteByte(&HAD) : WriteUInt16(1 + 4 + 1 + name.Length * 2 + 4)
        WriteByte(1)
        WriteBytes(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(name)
        WriteBytes(New Byte() {15, 0, &H7, &HD0})
    End Sub

    Public Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10
    Public Const TokDone As Integer = &HFD, TokDoneProc As Integer = &HFE, TokDoneInProc As Integer = &HFF

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        WriteByte(token) : WriteUInt16(status) : WriteUInt16(curCmd) : WriteInt64(count)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        WriteByte(&H79) : WriteInt32(value)
    End Sub

    Public Sub ErrorToken(number As Integer, severity As Integer, message As String)
        ' The server name is fixed, the procedure name is empty and the line number is always 1.
        Dim server = "SqlServerStandIn"
        WriteByte(&HAA)
        WriteUInt16(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        WriteInt32(number) : WriteByte(1) : WriteByte(severity)
        WriteUInt16(message.Length) : WriteBytes(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(server) : WriteBVarChar("") : WriteInt32(1)
    End Sub

    ''' <summary>Collation of the answers and the default for VARCHAR: Chinese_Taiwan_Stroke_CI_AS
    ''' (LCID 0x0404, code page 950).</summary>
    Public Shared ReadOnly Collation As Byte() = {&H4, &H4, &HD0, &H0, &H0}

    Public Sub ColMetadata(cols As List(Of ResultColumn))
        WriteByte(&H81) : WriteUInt16(cols.Count)
        For Each c In cols
            WriteInt32(0) : WriteUInt16(&H1) ' user type; flags: nullable
            ' Only integers, decimals and date-times keep such a type. Everything else, booleans
            ' and floating-point numbers included, goes out as NVARCHAR text, where SQL Server
            ' would send bit or float. Decimals are always precision 38, and both date and
            ' timestamp values become DATETIME.
            Select Case c.Kind
                Case ColKind.Int2 : WriteByte(&H26) : WriteByte(2)
                Case ColKind.Int4 : WriteByte(&H26) : WriteByte(4)
                Case ColKind.Int8 : WriteByte(&H26) : WriteByte(8)
                Case ColKind.Dec : WriteByte(&H6A) : WriteByte(17) : WriteByte(38) : WriteByte(c.Scale)
                Case ColKind.DateTime : WriteByte(&H6F) : WriteByte(8)
                Case Else : WriteByte(&HE7) : WriteUInt16(8000) : WriteBytes(Collation)
            End Select
            WriteBVarChar(c.Name)
        Next
    End Sub

    Public Sub Row(cols As List(Of ResultColumn), values As Object())
        WriteByte(&HD1)
        For i = 0 To cols.Count - 1
            Dim c = cols(i), v = values(i)
            If v Is Nothing Then
                If c.Kind = ColKind.NVarChar Then WriteUInt16(&HFFFF) Else WriteByte(0)
                Continue For
            End If
            Select Case c.Kind
                Case ColKind.Int2 : WriteByte(2) : WriteUInt16(CShort(v))
                Case ColKind.Int4 : WriteByte(4) : WriteInt32(CInt(v))
                Case ColKind.Int8 : WriteByte(8) : WriteInt64(CLng(v))
                Case ColKind.Dec : WriteDecimal(CDec(v), c.Scale)
                Case ColKind.DateTime : WriteDateTime(CDate(v))
                Case Else
                    Dim b = Encoding.Unicode.GetBytes(CStr(v))
                    WriteUInt16(b.Length) : WriteBytes(b)
            End Select
        Next
        If _out.Length > PacketSize * 4 Then SendPackets(False)
    End Sub

    Private Sub WriteDecimal(v As Decimal, scale As Integer)
        Dim bits = Decimal.GetBits(v)
        Dim valueScale = (bits(3) >> 16) And &HFF
        Dim mant = New BigInteger(CLng(bits(2)) And &HFFFFFFFFL) << 64 Or New BigInteger(CLng(bits(1)) And &HFFFFFFFFL) << 32 Or New BigInteger(CLng(bits(0)) And &HFFFFFFFFL)
        mant *= BigInteger.Pow(10, scale - valueScale)
        Dim bytes = mant.ToByteArray()
        WriteByte(17) : WriteByte(If(v < 0, 0, 1))
        For i = 0 To 15
            WriteByte(If(i < bytes.Length, bytes(i), 0))
        Next
    End Sub

    Private Shared ReadOnly BaseDate As New DateTime(1900, 1, 1)
    Private Sub WriteDateTime(d As DateTime)
        Dim days = CInt((d.Date - BaseDate).TotalDays)
        Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks / TimeSpan.TicksPerMillisecond * 0.3))
        If ticks >= 25920000 Then days += 1 : ticks = 0
        WriteByte(8) : WriteInt32(days) : WriteInt32(CInt(ticks))
    End Sub
End Class

Public Enum ColKind
    Int2
    Int4
    Int8
    Dec
    DateTime
    NVarChar
End Enum

Public Class ResultColumn
    Public Name As String
    Public Kind As ColKind
    Public Scale As Integer
End Class

''' <summary>Reads the fields of a client message.</summary>
Public Class TdsReader
    Private ReadOnly _b As Byte()
    Public Pos As Integer

    Public Sub New(b As Byte(), Optional start As Integer = 0)
        _b = b : Pos = start
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= _b.Length
        End Get
    End Property
    Public Function Byte1() As Integer
        Pos += 1 : Return _b(Pos - 1)
    End Function
    Public Function UInt16() As Integer
        Pos += 2 : Return _b(Pos - 2) Or (CInt(_b(Pos - 1)) << 8)
    End Function
    Public Function Int16() As Short
        Pos += 2 : Return BitConverter.ToInt16(_b, Pos - 2)
    End Function
    Public Function Int32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(_b, Pos - 4)
    End Function
    Public Function UInt32() As UInteger
        Pos += 4 : Return BitConverter.ToUInt32(_b, Pos - 4)
    End Function
    Public Function Int64() As Long
        Pos += 8 : Return BitConverter.ToInt64(_b, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Buffer.BlockCopy(_b, Pos, r, 0, n) : Pos += n
        Return r
    End Function
    Public Function Ucs2(chars As Integer) As String
        Pos += chars * 2 : Return Encoding.Unicode.GetString(_b, Pos - chars * 2, chars * 2)
    End Function

    ''' <summary>Skips ALL_HEADERS at the start of a batch, RPC or transaction request.</summary>
    Public Sub SkipAllHeaders()
        Pos += BitConverter.ToInt32(_b, Pos)
    End Sub

    ''' <summary>PLP value (several chunks); Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        If Int64() = -1 Then Return Nothing ' PLP_NULL
        Dim ms As New MemoryStream()
        Do
            Dim n = Int32()
            If n = 0 Then Exit Do
            ms.Write(_b, Pos, n) : Pos += n
        Loop
        Return ms.ToArray()
    End Function
End Class

''' <summary>A decoded RPC parameter: its name and the SQL literal of its value.</summary>
Public Class RpcParam
    Public Name As String
    Public Value As Object
    Public Literal As String
End Class

Public Module TdsValues
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly BaseDate As New DateTime(1900, 1, 1)

    ''' <summary>Reads one RPC parameter (name, status, TYPE_INFO, value) of the types the
    ''' project's SqlParameters give: INTN (SmallInt, Int), DECIMALN, DATETIMEN, BIGVARCHAR and
    ''' NVARCHAR (PLP when longer than 8000 bytes).</summary>
    Public Function ReadParam(r As TdsReader) As RpcParam
        Dim p As New RpcParam With {.Name = r.Ucs2(r.Byte1())}
        r.Byte1() ' status flags
        Dim t = r.Byte1()
        Dim v As Object = Nothing
        ' Types outside these cases, such as bit or float, come out as NULL. Their type info and
        ' value bytes are left unread.
        Select Case t
            Case &H26 ' INTN
                r.Byte1()
                Dim n = r.Byte1()
                If n = 2 Then v = CLng(r.Int16())
                If n = 4 Then v = CLng(r.Int32())
            Case &H6F ' DATETIMEN
                r.Byte1()
                If r.Byte1() = 8 Then v = BaseDate.AddDays(r.Int32()).AddMilliseconds(Math.Round(r.UInt32() * 10.0 / 3.0))
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.Byte1() : r.Byte1()
                Dim scale = r.Byte1()
                Dim n = r.Byte1()
                If n > 0 Then
                    Dim negative = r.Byte1() = 0
                    Dim mag = r.Bytes(n - 1).Concat(New Byte(15) {}).ToArray()
                    v = New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), negative, CByte(scale))
                End If
            Case &HA7, &HE7 ' BIGVARCHAR (code page 950 of the collation the login sent), NVARCHAR
                Dim maxLen = r.UInt16()
                r.Bytes(5) ' collation
                ' VARCHAR values are always decoded with code page 950, and the collation bytes
                ' the client sent are skipped. SQL Server decodes by the code page of that
                ' collation.
                Dim enc = If(t = &HE7, Encoding.Unicode, Encoding.GetEncoding(950))
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = r.Plp()
                Else
                    Dim n = r.UInt16()
                    data = If(n = &HFFFF, Nothing, r.Bytes(n))
                End If
                If data IsNot Nothing Then v = enc.GetString(data)
        End Select
        p.Value = v
        p.Literal = ToLiteral(v)
        Return p
    End Function

    ''' <summary>SQL literal for a parameter value. Strings are untyped literals, so that PostgreSQL
    ''' converts them to the column they meet, as SQL Server converts them.</summary>
    Public Function ToLiteral(v As Object) As String
        Select Case True
            Case v Is Nothing : Return "NULL"
            Case TypeOf v Is Long : Return If(CLng(v) < 0, "(" & CLng(v).ToString(Inv) & ")", CLng(v).ToString(Inv))
            Case TypeOf v Is Decimal : Return If(CDec(v) < 0, "(" & CDec(v).ToString(Inv) & ")", CDec(v).ToString(Inv))
            Case TypeOf v Is DateTime
                Return "CAST('" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", Inv).TrimEnd("."c) & "' AS timestamp)"
            Case Else : Return "'" & CStr(v).Replace(ChrW(0), "").Replace("'", "''") & "'"
        End Select
    End Function
End Module
