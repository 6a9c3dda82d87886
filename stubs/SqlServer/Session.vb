' Stand-in for Microsoft SQL Server (not the real server): one client connection. It answers
' PRELOGIN, LOGIN7, SQL batches, RPC sp_executesql, transaction manager requests and attention,
' and runs every statement on its own SQLite connection.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Microsoft.Data.Sqlite

Friend Class Prm
    Public Name As String, Value As Object, IsText As Boolean
End Class

Friend Class SqlError
    Inherits Exception
    Public Number As Integer
    Sub New(number As Integer, text As String)
        MyBase.New(text) : Me.Number = number
    End Sub
End Class

Friend Class Session
    Const DONE = &HFD, DONEPROC = &HFE, DONEINPROC = &HFF
    Private ReadOnly tcp As TcpClient, ns As NetworkStream
    Private packetSize As Integer = 4096, conn As SqliteConnection, dbName As String
    Private fmtOnly, browse As Boolean, txId As Long
    Private Shared ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") = "1"

    Sub New(client As TcpClient)
        tcp = client : ns = client.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim m = Wire.Read(ns)
                If m Is Nothing Then Exit Do
                Dim o As New TdsOut()
                If (m.Status And &H18) <> 0 Then ResetSession()
                Select Case m.Type
                    Case 18 : Prelogin(o)
                    Case 16
                        If Not Login(m.Data, o) Then Wire.Send(ns, o.ToArray(), packetSize) : Exit Do
                    Case 1
                        Dim hl = BitConverter.ToInt32(m.Data, 0)
                        ExecBatch(Encoding.Unicode.GetString(m.Data, hl, m.Data.Length - hl), Nothing, o)
                        o.EndBatch()
                    Case 3 : Rpc(m.Data, o)
                    Case 14 : TransactionRequest(m.Data, o)
                    Case 6 : o.Done(DONE, &H20, 0, 0)
                    Case Else
                        o.Error(50000, 16, "The SQL Server stand-in does not handle TDS message type " & m.Type & ".") : o.Done(DONE, 2, 0, 0)
                End Select
                Wire.Send(ns, o.ToArray(), packetSize)
            Loop
        Catch ex As Exception When Not Trace AndAlso (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException)
        Catch ex As Exception
            Console.Error.WriteLine("session error: " & ex.ToString())
        Finally
            conn?.Dispose() ' an open SQLite transaction rolls back
            tcp.Close()
        End Try
    End Sub

    Private Sub ResetSession()
        If InTx() Then Db.Run(conn, "ROLLBACK")
        fmtOnly = False : browse = False
    End Sub

    Private Function InTx() As Boolean
        Return conn IsNot Nothing AndAlso SQLitePCL.raw.sqlite3_get_autocommit(conn.Handle) = 0
    End Function

    ' PRELOGIN answer: VERSION, ENCRYPTION = not supported, INSTOPT, THREADID, MARS = off.
    Private Sub Prelogin(o As TdsOut)
        Dim opts = {(0, 6), (1, 1), (2, 1), (3, 0), (4, 1)}, pos = opts.Length * 5 + 1
        For Each op In opts
            o.U8(op.Item1) : o.U8(pos >> 8) : o.U8(pos) : o.U8(0) : o.U8(op.Item2)
            pos += op.Item2
        Next
        o.U8(&HFF)
        o.Bytes({16, 0, 7, &HD0, 0, 0}) : o.U8(2) : o.U8(0) : o.U8(0)
    End Sub

    Private Function Login(d As Byte(), o As TdsOut) As Boolean
        Dim str = Function(off As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, off), BitConverter.ToUInt16(d, off + 2) * 2)
        Dim pw = CType(d.Clone(), Byte()), pwOff = CInt(BitConverter.ToUInt16(d, 44))
        For i = pwOff To pwOff + BitConverter.ToUInt16(d, 46) * 2 - 1
            Dim b = pw(i) Xor &HA5
            pw(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim user = str(40), pass = Encoding.Unicode.GetString(pw, pwOff, BitConverter.ToUInt16(d, 46) * 2)
        dbName = str(68)
        If dbName = "" Then dbName = "master"
        If Not String.Equals(user, "redkey", StringComparison.OrdinalIgnoreCase) OrElse pass <> "RedKeyPass1" Then
            o.Error(18456, 14, "Login failed for user '" & user & "'.") : o.Done(DONE, 2, 0, 0)
            Return False
        End If
        Try
            conn = Db.Open(dbName)
        Catch ex As Exception
            Console.Error.WriteLine("cannot open database " & dbName & ": " & ex.Message)
            o.Error(4060, 11, "Cannot open database """ & dbName & """ requested by the login. The login failed.") : o.Done(DONE, 2, 0, 0)
            Return False
        End Try
        Dim requested = BitConverter.ToInt32(d, 8)
        Dim size = If(requested >= 512 AndAlso requested <= 32767, requested, 4096)
        o.EnvStr(1, dbName, "master")
        o.EnvBytes(7, TdsOut.Collation, {})
        o.EnvStr(2, "us_english", "")
        o.EnvStr(4, size.ToString(), packetSize.ToString())
        o.LoginAck()
        o.Done(DONE, 0, 0, 0)
        packetSize = size
        Return True
    End Function

    Private Sub TransactionRequest(d As Byte(), o As TdsOut)
        Dim r As New BinaryReader(New MemoryStream(d))
        r.BaseStream.Position = r.ReadInt32()
        Dim kind = r.ReadUInt16()
        Try
            Select Case kind
                Case 5 : BeginTx(o)
                Case 7, 8
                    r.ReadBytes(r.ReadByte() * 2) ' name
                    Dim flags = If(r.BaseStream.Position < d.Length, r.ReadByte(), 0)
                    EndTx(kind = 7, o)
                    If (flags And 1) <> 0 Then BeginTx(o)
                Case 9 ' save point: accepted, not kept
                Case Else : Throw New SqlError(50000, "Distributed transactions are not supported by the SQL Server stand-in.")
            End Select
            o.Done(DONE, 0, 0, 0)
        Catch ex As Exception
            ErrorOut(ex, o) : o.Done(DONE, 2, 0, 0)
        End Try
    End Sub

    Private Sub BeginTx(o As TdsOut)
        ' A BEGIN TRAN inside an open transaction does nothing in this stub, so the first COMMIT
        ' or ROLLBACK ends the whole transaction. SQL Server instead counts nested BEGIN TRAN in
        ' @@TRANCOUNT and commits only at the outermost COMMIT.
        If InTx() Then Return
        Db.Run(conn, "BEGIN")
        txId += 1
        o.EnvBytes(8, BitConverter.GetBytes(txId), {})
    End Sub

    Private Sub EndTx(commit As Boolean, o As TdsOut)
        ' A COMMIT or ROLLBACK with no open transaction returns quietly in this stub and still
        ' answers DONE without an error. SQL Server raises an error for it.
        If Not InTx() Then Return
        Db.Run(conn, If(commit, "COMMIT", "ROLLBACK"))
        o.EnvBytes(If(commit, 9, 10), {}, BitConverter.GetBytes(txId))
    End Sub

    ' RPC: sp_executesql (by id 10 or by name); several RPCs may come in one message.
    Private Sub Rpc(d As Byte(), o As TdsOut)
        Dim r As New BinaryReader(New MemoryStream(d)), more = 1
        r.BaseStream.Position = r.ReadInt32()
        Try
            While more = 1
                Dim nl = r.ReadUInt16()
                Dim proc = If(nl = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(nl * 2)))
                r.ReadUInt16() ' option flags
                Dim ps As New List(Of Prm)
                While r.BaseStream.Position < d.Length
                    Dim b = d(CInt(r.BaseStream.Position))
                    If b = &HFF OrElse b = &H80 OrElse b = &HFE Then r.ReadByte() : Exit While
                    Dim p As New Prm With {.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).ToLowerInvariant()}
                    r.ReadByte() ' status
                    ReadValue(r, p)
                    ps.Add(p)
                End While
                more = If(r.BaseStream.Position < d.Length, 1, 0)
                Try
                    ' Only sp_executesql is run in this stub; every other procedure name fails
                    ' with 2812. SQL Server runs any procedure it has, system procedures included.
                    If Not {"#10", "sp_executesql", "dbo.sp_executesql"}.Contains(proc.ToLowerInvariant()) Then
                        Throw New SqlError(2812, "Could not find stored procedure '" & proc & "'.")
                    End If
                    ExecBatch(CStr(ps(0).Value), ps.Skip(2).ToList(), o)
                    o.U8(&H79) : o.I32(0) ' RETURNSTATUS
                    o.Done(DONEPROC, more, &HE0, 0)
                Catch ex As Exception
                    ErrorOut(ex, o) : o.Done(DONEPROC, 2 Or more, &HE0, 0)
                End Try
            End While
        Catch ex As Exception ' a request that does not parse
            ErrorOut(ex, o) : o.Done(DONEPROC, 2, &HE0, 0)
        End Try
    End Sub

    ' One RPC parameter: TYPE_INFO then value, as .NET values that SQLite binds.
    Private Shared Sub ReadValue(r As BinaryReader, p As Prm)
        Dim t = r.ReadByte()
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN BITN FLTN MONEYN DATETIMN GUID
                r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return
                Dim b = r.ReadBytes(len)
                Select Case t
                    Case &H26 : p.Value = If(len = 1, b(0), If(len = 2, BitConverter.ToInt16(b, 0), If(len = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                    Case &H68 : p.Value = If(b(0) <> 0, 1L, 0L)
                    Case &H6D : p.Value = If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6E : p.Value = If(len = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000.0
                    Case &H24 : p.Value = New Guid(b).ToString() : p.IsText = True
                    Case Else
                        Dim dt = If(len = 4, New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                            New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0)))
                        p.Value = dt.ToString("yyyy-MM-dd HH:mm:ss.fff")
                End Select
            Case &H1F ' NULL
            Case &H6A, &H6C ' DECIMALN NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), len = r.ReadByte()
                If len = 0 Then Return
                Dim sign = r.ReadByte(), mag = r.ReadBytes(len - 1).Concat({CByte(0)}).ToArray()
                p.Value = CDbl(New BigInteger(mag)) / Math.Pow(10, scale) * If(sign = 0, -1, 1)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                Dim max = r.ReadUInt16()
                If t <> &HA5 AndAlso t <> &HAD Then r.ReadBytes(5) ' collation
                Dim b As Byte()
                If max = &HFFFF Then
                    Dim total = r.ReadUInt64()
                    If total = UInt64.MaxValue Then Return
                    Dim ms As New MemoryStream()
                    Do
                        Dim n = r.ReadInt32()
                        If n = 0 Then Exit Do
                        ms.Write(r.ReadBytes(n), 0, n)
                    Loop
                    b = ms.ToArray()
                Else
                    Dim n = r.ReadUInt16()
                    If n = &HFFFF Then Return
                    b = r.ReadBytes(n)
                End If
                If t = &HA5 OrElse t = &HAD Then p.Value = b : Return
                p.IsText = True
                p.Value = If(t = &HA7 OrElse t = &HAF, Encoding.GetEncoding(1252).GetString(b), Encoding.Unicode.GetString(b))
            Case Else
                Throw New SqlError(50000, "The SQL Server stand-in does not take parameters of TDS type 0x" & t.ToString("X2") & ".")
        End Select
    End Sub

    ' Runs the statements of a batch (or of sp_executesql when ps is not Nothing). An error ends it.
    Private Sub ExecBatch(sql As String, ps As List(Of Prm), o As TdsOut)
        Dim token = If(ps Is Nothing, DONE, DONEINPROC), saved = (fmtOnly, browse)
        Dim textParams = If(ps Is Nothing, Nothing, ps.Where(Function(p) p.IsText).Select(Function(p) p.Name).ToList())
        Try
            For Each st In TSql.SplitBatch(sql)
                ExecOne(st, ps, textParams, token, o)
            Next
        Catch ex As Exception
            If ps IsNot Nothing Then Throw
            ' In this stub the first failing statement ends the batch. SQL Server goes on with the
            ' next statement after most statement-level errors unless XACT_ABORT is on.
            ErrorOut(ex, o) : o.Done(DONE, 2 Or 1, 0, 0)
        Finally
            ' SET options made inside sp_executesql end with it, as in SQL Server.
            If ps IsNot Nothing Then fmtOnly = saved.Item1 : browse = saved.Item2
        End Try
    End Sub

    Private Sub ExecOne(st As String, ps As List(Of Prm), textParams As List(Of String), token As Integer, o As TdsOut)
        Dim words = RegularExpressions.Regex.Matches(st.ToLowerInvariant(), "[a-z_@]+").Select(Function(m) m.Value).Take(3).ToArray()
        Dim w0 = If(words.Length > 0, words(0), ""), w1 = If(words.Length > 1, words(1), ""), w2 = If(words.Length > 2, words(2), "")
        Select Case w0
            ' Only FMTONLY and NO_BROWSETABLE are kept in this stub; any other SET statement is
            ' accepted and has no effect. SQL Server applies the option.
            Case "set"
                If w1 = "fmtonly" Then fmtOnly = (w2 = "on")
                If w1 = "no_browsetable" Then browse = (w2 = "on")
                Return
            Case "begin"
                If w1.StartsWith("tran") Then BeginTx(o) : o.Done(token, 1, 0, 0) : Return
            Case "commit", "rollback"
                EndTx(w0 = "commit", o) : o.Done(token, 1, 0, 0) : Return
            ' In this stub USE is ignored, so the session stays on the database named at login,
            ' and PRINT sends nothing. SQL Server switches the database for USE and returns the
            ' PRINT text as an informational message.
            Case "use", "print"
                Return
        End Select
        Dim browseHere = False
        Dim sql = TSql.Rewrite(st, textParams, browseHere)
        If Trace Then Console.WriteLine("[" & dbName & "] " & If(fmtOnly, "(fmtonly) ", "") & If(browse, "(browse) ", "") & sql)
        If fmtOnly AndAlso w0 <> "select" Then Return
        Using cmd = conn.CreateCommand()
            cmd.CommandText = sql
            If ps IsNot Nothing Then
                For Each p In ps ' names compare case-insensitively in T-SQL: the first of a name wins
                    If Not cmd.Parameters.Contains(p.Name) Then cmd.Parameters.AddWithValue(p.Name, If(p.Value, DBNull.Value))
                Next
            End If
            Try
                Using r = cmd.ExecuteReader()
                    If r.FieldCount > 0 Then
                        WriteResult(r, browse OrElse browseHere, token, o)
                    ElseIf {"insert", "update", "delete"}.Contains(w0) Then
                        o.Done(token, &H11, If(w0 = "insert", &HC3, If(w0 = "update", &HC5, &HC4)), r.RecordsAffected)
                    Else
                        o.Done(token, 1, 0, 0)
                    End If
                End Using
            Catch ex As SqliteException
                Console.Error.WriteLine("[" & dbName & "] " & ex.Message & " in: " & sql)
                Throw
            End Try
        End Using
    End Sub

    Private Sub WriteResult(r As SqliteDataReader, browseMode As Boolean, token As Integer, o As TdsOut)
        Dim schema = r.GetSchemaTable(), n = r.FieldCount, cols(n - 1) As Col, infos As New Dictionary(Of String, Dictionary(Of String, String()))
        For i = 0 To n - 1
            Dim sr = schema.Rows(i), table = TryCast(sr("BaseTableName"), String), baseCol = TryCast(sr("BaseColumnName"), String)
            Dim decl As String() = Nothing
            If Not String.IsNullOrEmpty(table) AndAlso Not String.IsNullOrEmpty(baseCol) Then
                If Not infos.ContainsKey(table) Then infos(table) = TableInfo(table)
                infos(table).TryGetValue(baseCol, decl)
            End If
            Dim c = If(decl Is Nothing, Nothing, Col.FromDecl(decl(0)))
            If c IsNot Nothing Then
                c.BaseTable = table : c.BaseCol = baseCol
                c.Identity = sr("IsAutoIncrement").Equals(True)
                c.Key = sr("IsKey").Equals(True)
                c.Nullable = decl(1) = "0" AndAlso Not c.Key
            End If
            cols(i) = c
        Next
        Dim rows As New List(Of Object())
        If Not fmtOnly Then
            While r.Read()
                Dim vals(n - 1) As Object
                r.GetValues(vals)
                rows.Add(vals)
            End While
        End If
        For i = 0 To n - 1
            If cols(i) Is Nothing Then cols(i) = Col.FromValues(rows, i)
            cols(i).Name = r.GetName(i)
            ' SQLite names an unnamed expression by its text; SQL Server leaves it without a name.
            If cols(i).BaseTable Is Nothing AndAlso (cols(i).Name.Length > 128 OrElse cols(i).Name.IndexOfAny("()'+|*".ToCharArray()) >= 0) Then cols(i).Name = ""
            For Each row In rows
                row(i) = cols(i).Conv(row(i))
                If row(i) Is Nothing Then cols(i).Nullable = True
            Next
        Next
        o.ColMetadata(cols, browseMode)
        If browseMode Then o.BrowseInfo(cols)
        For Each row In rows
            o.Row(cols, row)
        Next
        o.Done(token, &H11, &HC1, rows.Count)
    End Sub

    ' Column name -> {declared type, notnull} from PRAGMA table_info.
    Private Function TableInfo(table As String) As Dictionary(Of String, String())
        Dim res As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "PRAGMA table_info(""" & table.Replace("""", """""") & """)"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    res(r.GetString(1)) = {r.GetString(2), r.GetInt64(3).ToString()}
                End While
            End Using
        End Using
        Return res
    End Function

    ' ERROR token for a failure, numbered and worded as SQL Server would where the cause is known.
    Private Sub ErrorOut(ex As Exception, o As TdsOut)
        Dim num = 50000, text = ex.Message
        If TypeOf ex Is SqlError Then
            num = CType(ex, SqlError).Number
        ElseIf TypeOf ex Is SqliteException Then
            text = RegularExpressions.Regex.Replace(ex.Message, "^SQLite Error \d+: '(.*)'\.?$", "$1", RegularExpressions.RegexOptions.Singleline)
            Dim m = RegularExpressions.Regex.Match(text, "^no such (table|column): (.*)$")
            If m.Success Then
                num = If(m.Groups(1).Value = "table", 208, 207)
                text = "Invalid " & If(num = 208, "object", "column") & " name '" & m.Groups(2).Value & "'."
            ElseIf text.StartsWith("UNIQUE constraint failed") Then
                num = 2627 : text = "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key (" & text & ")."
            ElseIf text.StartsWith("NOT NULL constraint failed: ") Then
                Dim tc = text.Substring(28).Split("."c)
                num = 515 : text = "Cannot insert the value NULL into column '" & tc.Last() & "', table '" & tc.First() & "'; column does not allow nulls."
            ElseIf text.Contains("syntax error") Then
                num = 102
            End If
        End If
        ' Every error goes out with severity 16 in this stub. SQL Server gives each error its own
        ' severity.
        o.Error(num, 16, text)
    End Sub
End Class
