' Stand-in for Microsoft SQL Server (not the real server): TDS packets, tokens and column types.
Imports System.IO
Imports System.Numerics
Imports System.Text

Friend Class Msg
    Public Type As Integer, Status As Integer, Data As Byte()
End Class

' One result column: its TDS type (Kind), size in characters or bytes (-1 = max) and browse information.
Friend Class Col
    Public Const KInt = 1, KBig = 2, KBit = 3, KDate = 4, KDec = 5, KFlt = 6, KText = 7, KBin = 8
    Public Name As String, Kind As Integer, Size As Integer, Prec As Integer = 18, Scale As Integer
    Public Nullable As Boolean = True, Identity As Boolean, Key As Boolean, BaseTable As String, BaseCol As String

    ' The client reads a column that is not nullable as the fixed-length type, without a length byte.
    ReadOnly Property Fixed As Boolean
        Get
            Return Not Nullable AndAlso Kind <> KDec AndAlso Kind < KText
        End Get
    End Property

    ' A declared SQL type ("varchar(50)", "INTEGER", "decimal(18,2)", "nvarchar(-1)") or Nothing when unknown.
    Shared Function FromDecl(d As String) As Col
        If String.IsNullOrWhiteSpace(d) Then Return Nothing
        Dim m = RegularExpressions.Regex.Match(d.ToLowerInvariant(), "^\s*([a-z_ ]+?)\s*(?:\(\s*(-?\d+|max)\s*(?:,\s*(\d+))?\s*\))?\s*$")
        If Not m.Success Then Return Nothing
        Dim n = m.Groups(1).Value, a1 = m.Groups(2).Value, a2 = m.Groups(3).Value
        Dim size = If(a1 = "", 0, If(a1 = "max", -1, CInt(a1)))
        Dim c As New Col
        If n.Contains("binary") OrElse n = "image" OrElse n = "blob" Then
            c.Kind = KBin : c.Size = If(size = 0 AndAlso n.Contains("binary"), 8000, If(size > 0 AndAlso size <= 8000, size, -1))
        ElseIf n = "bigint" Then
            c.Kind = KBig
        ElseIf n.Contains("int") Then
            c.Kind = KInt
        ElseIf n = "bit" OrElse n = "boolean" Then
            c.Kind = KBit
        ElseIf n.Contains("date") OrElse n.Contains("time") Then
            c.Kind = KDate
        ElseIf n = "decimal" OrElse n = "numeric" OrElse n.Contains("money") Then
            c.Kind = KDec : c.Prec = If(size > 0, Math.Min(size, 38), If(n.Contains("money"), 19, 18))
            c.Scale = If(a2 <> "", CInt(a2), If(n.Contains("money"), 4, 0))
        ElseIf n = "float" OrElse n = "real" OrElse n.StartsWith("double") Then
            c.Kind = KFlt
        ElseIf n.Contains("char") OrElse n.Contains("text") OrElse n.Contains("clob") OrElse n = "uniqueidentifier" OrElse n = "xml" OrElse n = "sysname" Then
            c.Kind = KText
            c.Size = If(n.Contains("text") OrElse n = "xml" OrElse size < 0 OrElse size > 4000, -1, If(size > 0, size, If(n = "sysname", 128, If(n = "uniqueidentifier", 36, 4000))))
        Else
            Return Nothing
        End If
        Return c
    End Function

    ' The column type that fits the values of a column without a declared type.
    Shared Function FromValues(rows As List(Of Object()), i As Integer) As Col
        Dim str = False, dbl = False, lng = False, blob = False, big = False, len = 0
        For Each r In rows
            Dim v = r(i)
            If TypeOf v Is String Then
                str = True : len = Math.Max(len, CStr(v).Length)
            ElseIf TypeOf v Is Double Then
                dbl = True
            ElseIf TypeOf v Is Long Then
                lng = True : big = big OrElse CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue
            ElseIf TypeOf v Is Byte() Then
                blob = True : len = Math.Max(len, CType(v, Byte()).Length)
            End If
        Next
        Dim c As New Col With {.Kind = KText, .Size = If(len > 4000, -1, 4000)}
        If blob AndAlso Not str Then
            c.Kind = KBin : c.Size = If(len > 8000, -1, 8000)
        ElseIf Not str AndAlso dbl Then
            c.Kind = KFlt
        ElseIf Not str AndAlso lng Then
            c.Kind = If(big, KBig, KInt)
        End If
        Return c
    End Function

    ' A SQLite value as the .NET value of this column's type, or Nothing for NULL or what does not convert.
    Function Conv(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Try
            Select Case Kind
                Case KInt, KBig
                    Dim l = If(TypeOf v Is String, CLng(Double.Parse(CStr(v), inv)), CLng(v))
                    Return If(Kind = KInt, CObj(CInt(l)), l)
                Case KBit
                    If TypeOf v Is String Then Return CStr(v) = "1" OrElse CStr(v).ToLowerInvariant() = "true"
                    Return CDbl(v) <> 0
                Case KDate
                    If Not TypeOf v Is String Then Return Nothing
                    Dim d As DateTime
                    If DateTime.TryParse(CStr(v), inv, Globalization.DateTimeStyles.None, d) AndAlso d.Year >= 1753 Then Return d
                    Return Nothing
                Case KDec
                    Return If(TypeOf v Is String, Decimal.Parse(CStr(v), Globalization.NumberStyles.Float, inv), Convert.ToDecimal(v))
                Case KFlt
                    Return If(TypeOf v Is String, Double.Parse(CStr(v), inv), Convert.ToDouble(v))
                Case KText
                    If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
                    Return Convert.ToString(v, inv)
                Case Else
                    Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(Convert.ToString(v, inv)))
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class

' A response under construction: token writers over a growing buffer.
Friend Class TdsOut
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly ms As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(ms)
    Public LastDone As Integer = -1

    Sub U8(v As Integer)
        w.Write(CByte(v And &HFF))
    End Sub
    Sub U16(v As Integer)
        w.Write(CUShort(v And &HFFFF))
    End Sub
    Sub I32(v As Integer)
        w.Write(v)
    End Sub
    Sub I64(v As Long)
        w.Write(v)
    End Sub
    Sub Bytes(b As Byte())
        w.Write(b)
    End Sub
    Sub BStr(s As String)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    ' The last DONE of a batch must not carry DONE_MORE.
    Sub EndBatch()
        If LastDone < 0 Then Done(&HFD, 0, 0, 0) : Return
        Dim b = ms.GetBuffer()
        b(LastDone) = CByte(b(LastDone) And &HFE)
    End Sub

    Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        U8(token) : LastDone = CInt(ms.Position) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Sub EnvStr(type As Integer, nv As String, ov As String)
        U8(&HE3) : U16(3 + 2 * nv.Length + 2 * ov.Length) : U8(type) : BStr(nv) : BStr(ov)
    End Sub

    Sub EnvBytes(type As Integer, nv As Byte(), ov As Byte())
        U8(&HE3) : U16(3 + nv.Length + ov.Length) : U8(type)
        U8(nv.Length) : Bytes(nv) : U8(ov.Length) : Bytes(ov)
    End Sub

    Sub LoginAck()
        Const name = "Microsoft SQL Server"
        U8(&HAD) : U16(10 + 2 * name.Length) : U8(1) : Bytes({&H74, 0, 0, 4}) : BStr(name) : Bytes({16, 0, 7, &HD0})
    End Sub

    Sub [Error](number As Integer, cls As Integer, text As String)
        Const server = "RKSQL"
        ' The error token always names the server RKSQL, with state 1, no procedure and line
        ' number 1, where SQL Server reports the procedure and the line within the batch.
        U8(&HAA) : U16(4 + 1 + 1 + 2 + 2 * text.Length + 1 + 2 * server.Length + 1 + 4)
        I32(number) : U8(1) : U8(cls) : U16(text.Length) : Bytes(Encoding.Unicode.GetBytes(text))
        BStr(server) : BStr("") : I32(1)
    End Sub

    Sub ColMetadata(cols As Col(), browse As Boolean)
        U8(&H81) : U16(cols.Length)
        For Each c In cols
            Dim flags = If(c.Nullable, 1, 0) Or If(c.Identity, &H10, 0)
            If c.BaseTable IsNot Nothing AndAlso Not c.Identity Then flags = flags Or 8 ' updateable: unknown (the client masks read/write off)
            If browse AndAlso c.Key Then flags = flags Or &H4000
            I32(0) : U16(flags)
            If c.Fixed Then ' a NOT NULL int, bigint, bit, datetime or float goes as the fixed-length type
                U8({0, &H38, &H7F, &H32, &H3D, 0, &H3E}(c.Kind))
            Else
                Select Case c.Kind
                Case Col.KInt : U8(&H26) : U8(4)
                Case Col.KBig : U8(&H26) : U8(8)
                Case Col.KBit : U8(&H68) : U8(1)
                ' Every date and time type, DATE and TIME included, is reported as an 8-byte
                ' datetime, where SQL Server would send a date, time or datetime2 column as its
                ' own type.
                Case Col.KDate : U8(&H6F) : U8(8)
                ' Decimals always carry 17 bytes of storage whatever their precision, where SQL
                ' Server sizes them by precision (5, 9, 13 or 17 bytes).
                Case Col.KDec : U8(&H6A) : U8(17) : U8(c.Prec) : U8(c.Scale)
                Case Col.KFlt : U8(&H6D) : U8(8)
                ' Text columns, varchar and uniqueidentifier included, go out as nvarchar with
                ' UTF-16 data, where SQL Server sends varchar as varchar and a uniqueidentifier as
                ' its GUID type.
                Case Col.KText : U8(&HE7) : U16(If(c.Size < 0, &HFFFF, c.Size * 2)) : Bytes(Collation)
                Case Else : U8(&HA5) : U16(If(c.Size < 0, &HFFFF, c.Size))
                End Select
            End If
            BStr(c.Name)
        Next
    End Sub

    ' Browse mode: the base tables (TABNAME) and each column's table, key and expression bits (COLINFO).
    Sub BrowseInfo(cols As Col())
        Dim tables As New List(Of String)
        For Each c In cols
            If c.BaseTable IsNot Nothing AndAlso Not tables.Contains(c.BaseTable) Then tables.Add(c.BaseTable)
        Next
        U8(&HA4) : U16(tables.Sum(Function(t) 3 + 2 * t.Length))
        For Each t In tables
            U8(1) : U16(t.Length) : Bytes(Encoding.Unicode.GetBytes(t))
        Next
        Dim info As New TdsOut
        For i = 0 To cols.Length - 1
            Dim c = cols(i), diff = c.BaseCol IsNot Nothing AndAlso Not String.Equals(c.BaseCol, c.Name, StringComparison.OrdinalIgnoreCase)
            info.U8(i + 1) : info.U8(tables.IndexOf(c.BaseTable) + 1)
            info.U8(If(c.BaseTable Is Nothing, 4, 0) Or If(c.Key, 8, 0) Or If(diff, &H20, 0))
            If diff Then info.BStr(c.BaseCol)
        Next
        Dim b = info.ToArray()
        U8(&HA5) : U16(b.Length) : Bytes(b)
    End Sub

    Private Sub LenByte(c As Col, n As Integer)
        If Not c.Fixed Then U8(n)
    End Sub

    Sub Row(cols As Col(), vals As Object())
        U8(&HD1)
        For i = 0 To cols.Length - 1
            Dim c = cols(i), v = vals(i)
            If v Is Nothing Then
                If c.Kind = Col.KText OrElse c.Kind = Col.KBin Then
                    If c.Size < 0 Then I64(-1) Else U16(&HFFFF)
                Else
                    U8(0)
                End If
                Continue For
            End If
            Select Case c.Kind
                Case Col.KInt : LenByte(c, 4) : I32(CInt(v))
                Case Col.KBig : LenByte(c, 8) : I64(CLng(v))
                Case Col.KBit : LenByte(c, 1) : U8(If(CBool(v), 1, 0))
                Case Col.KFlt : LenByte(c, 8) : w.Write(CDbl(v))
                Case Col.KDate
                    Dim d = CDate(v), ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    ' A time past the day's last 1/300 second is clamped to it. For 23:59:59.999,
                    ' 86399999 ms times 0.3 is 25919999.7, which rounds to 25920000 and is set
                    ' back to 25919999, so the value stays on the same day. SQL Server's datetime
                    ' instead rounds that time to midnight of the next day.
                    If ticks >= 25920000 Then ticks = 25919999
                    LenByte(c, 8) : I32((d.Date - New DateTime(1900, 1, 1)).Days) : w.Write(CUInt(ticks))
                Case Col.KDec
                    Dim dv = CDec(v), big = New BigInteger(Decimal.Round(Math.Abs(dv) * CDec(Math.Pow(10, c.Scale))))
                    Dim raw = big.ToByteArray(), b16(15) As Byte
                    Array.Copy(raw, b16, Math.Min(16, raw.Length))
                    U8(17) : U8(If(dv < 0, 0, 1)) : Bytes(b16)
                Case Else
                    Dim b = If(c.Kind = Col.KText, Encoding.Unicode.GetBytes(CStr(v)), CType(v, Byte()))
                    If c.Size < 0 Then
                        I64(b.Length)
                        If b.Length > 0 Then I32(b.Length) : Bytes(b)
                        I32(0)
                    Else
                        U16(b.Length) : Bytes(b)
                    End If
            End Select
        Next
    End Sub
End Class

Friend Module Wire
    ' One whole message (all packets up to end-of-message), or Nothing when the client has gone.
    Function Read(s As Stream) As Msg
        Dim m As Msg = Nothing, body As New MemoryStream(), hdr(7) As Byte
        Do
            If Not Fill(s, hdr) Then Return Nothing
            Dim len = hdr(2) * 256 + hdr(3), part(len - 9) As Byte
            If Not Fill(s, part) Then Return Nothing
            If m Is Nothing Then m = New Msg With {.Type = hdr(0), .Status = hdr(1)}
            body.Write(part, 0, part.Length)
            If (hdr(1) And 1) <> 0 Then Exit Do
        Loop
        m.Data = body.ToArray()
        Return m
    End Function

    Private Function Fill(s As Stream, b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim k = s.Read(b, n, b.Length - n)
            If k <= 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ' Sends a tabular-result message cut into packets of the negotiated size.
    Sub Send(s As Stream, data As Byte(), packetSize As Integer)
        Dim room = packetSize - 8, pos = 0, id = 1
        Do
            Dim n = Math.Min(room, data.Length - pos), last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            ' Bytes 4 and 5 of each packet header, which carry the SPID in SQL Server's responses,
            ' stay zero here.
            p(0) = 4 : p(1) = If(last, 1, 0) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF) : p(6) = CByte(id And &HFF)
            Array.Copy(data, pos, p, 8, n)
            s.Write(p, 0, p.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub
End Module
