' Stand-in for Microsoft SQL Server (not the real server): splits T-SQL batches and rewrites
' T-SQL into SQLite's dialect, token by token, never inside string literals.
Imports System.Text

Friend Module TSql
    Public Const NowExpr = "(rk_now())" ' a function of Db.AddFunctions
    Private ReadOnly SetOptions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "fmtonly", "no_browsetable", "nocount", "transaction", "identity_insert", "xact_abort", "implicit_transactions",
        "dateformat", "language", "lock_timeout", "rowcount", "textsize", "deadlock_priority", "quoted_identifier",
        "arithabort", "concat_null_yields_null", "numeric_roundabort", "datefirst", "cursor_close_on_commit"}
    Private ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "select", "from", "where", "and", "or", "not", "in", "exists", "as", "on", "when", "then", "else", "case",
        "values", "like", "is", "by", "set", "into", "join", "union", "all", "distinct", "top", "return", "order", "group"}

    ' Tokens: whitespace, 'strings', "quoted" and [bracketed] names, words, numbers, @params, operators.
    ' Comments become a space; N'..' loses its N.
    Function Lex(s As String) As List(Of String)
        Dim t As New List(Of String), i = 0
        While i < s.Length
            Dim c = s(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < s.Length AndAlso Char.IsWhiteSpace(s(j))
                    j += 1
                End While
            ElseIf c = "-"c AndAlso j < s.Length AndAlso s(j) = "-"c Then
                j = s.IndexOf(ControlChars.Lf, i) : If j < 0 Then j = s.Length
                t.Add(" ") : i = j : Continue While
            ElseIf c = "/"c AndAlso j < s.Length AndAlso s(j) = "*"c Then
                j = s.IndexOf("*/", i + 2) : j = If(j < 0, s.Length, j + 2)
                t.Add(" ") : i = j : Continue While
            ElseIf c = "'"c OrElse c = """"c OrElse c = "["c Then
                Dim close = If(c = "["c, "]"c, c)
                While j < s.Length
                    If s(j) = close Then
                        If j + 1 < s.Length AndAlso s(j + 1) = close Then j += 2 : Continue While
                        Exit While
                    End If
                    j += 1
                End While
                j = Math.Min(j + 1, s.Length)
            ElseIf (c = "N"c OrElse c = "n"c) AndAlso j < s.Length AndAlso s(j) = "'"c Then
                i = j : Continue While
            ElseIf Char.IsLetterOrDigit(c) OrElse "_@#$".Contains(c) Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".Contains(s(j)) OrElse
                        (Char.IsDigit(c) AndAlso s(j) = "."c))
                    j += 1
                End While
            ElseIf j < s.Length AndAlso {"<>", "<=", ">=", "!=", "||"}.Contains(s.Substring(i, 2)) Then
                j += 1
            End If
            t.Add(s.Substring(i, j - i)) : i = j
        End While
        Return t
    End Function

    Private Function Sig(tk As String) As Boolean
        Return tk.Length > 0 AndAlso Not Char.IsWhiteSpace(tk(0))
    End Function
    Private Function IsWord(tk As String) As Boolean
        Return tk.Length > 0 AndAlso (Char.IsLetter(tk(0)) OrElse tk(0) = "_"c)
    End Function
    Private Function NextSig(t As List(Of String), k As Integer) As Integer
        k += 1
        While k < t.Count AndAlso Not Sig(t(k)) : k += 1 : End While
        Return If(k < t.Count, k, -1)
    End Function
    Private Function PrevSig(t As List(Of String), k As Integer) As Integer
        k -= 1
        While k >= 0 AndAlso Not Sig(t(k)) : k -= 1 : End While
        Return k
    End Function
    Private Function Lw(t As List(Of String), k As Integer) As String
        Return If(k >= 0 AndAlso k < t.Count, t(k).ToLowerInvariant(), "")
    End Function
    Private Function MatchClose(t As List(Of String), k As Integer) As Integer
        Dim d = 0
        For i = k To t.Count - 1
            If t(i) = "(" Then d += 1
            If t(i) = ")" Then d -= 1 : If d = 0 Then Return i
        Next
        Return t.Count - 1
    End Function
    Private Function MatchOpen(t As List(Of String), k As Integer) As Integer
        Dim d = 0
        For i = k To 0 Step -1
            If t(i) = ")" Then d += 1
            If t(i) = "(" Then d -= 1 : If d = 0 Then Return i
        Next
        Return 0
    End Function

    ' Splits a batch into statements: at ';', at a SET of a session option, at GO lines, and at a
    ' statement keyword that starts a new line.
    Function SplitBatch(sql As String) As List(Of String)
        Dim t = Lex(sql), res As New List(Of String), cur As New StringBuilder(), depth = 0, first As String = Nothing
        For k = 0 To t.Count - 1
            Dim tk = t(k), w = tk.ToLowerInvariant()
            If tk = "(" Then depth += 1
            If tk = ")" Then depth -= 1
            Dim cut = False, nl = k > 0 AndAlso t(k - 1).Contains(ControlChars.Lf)
            If depth = 0 AndAlso tk = ";" Then
                cut = True : tk = ""
            ElseIf depth = 0 AndAlso first IsNot Nothing AndAlso IsWord(tk) Then
                Dim p = Lw(t, PrevSig(t, k)), nx = Lw(t, NextSig(t, k))
                ' This stub treats GO on a line of its own as a statement break, but SQL Server
                ' itself does not know GO: client tools such as sqlcmd remove it before sending,
                ' and the server would reject it.
                If w = "go" AndAlso nl AndAlso (k = t.Count - 1 OrElse t(k + 1).Contains(ControlChars.Lf)) Then
                    cut = True : tk = ""
                ElseIf w = "set" Then
                    cut = (first <> "update" OrElse RegularExpressions.Regex.IsMatch(cur.ToString(), "\bset\b", RegularExpressions.RegexOptions.IgnoreCase)) AndAlso
                        (SetOptions.Contains(nx) OrElse nx.StartsWith("ansi_") OrElse nl)
                ElseIf nl AndAlso p <> "on" AndAlso {"insert", "update", "delete", "create", "drop", "alter", "exec", "execute",
                        "truncate", "begin", "commit", "rollback", "declare", "print", "use"}.Contains(w) Then
                    cut = True
                ElseIf nl AndAlso w = "select" AndAlso Not {"union", "all", "except", "intersect", "as", "("}.Contains(p) Then
                    cut = first <> "create" AndAlso (first <> "insert" OrElse cur.ToString().ToLowerInvariant().Contains("values"))
                End If
            End If
            If cut Then
                If cur.ToString().Trim() <> "" Then res.Add(cur.ToString())
                cur.Clear() : first = Nothing
            End If
            If first Is Nothing AndAlso IsWord(tk) Then first = w
            cur.Append(tk)
        Next
        If cur.ToString().Trim() <> "" Then res.Add(cur.ToString())
        Return res
    End Function

    ' T-SQL statement -> SQLite statement. textParams: parameter names (lower case) of a text type.
    ' browse comes back True for FOR BROWSE.
    Function Rewrite(sql As String, textParams As ICollection(Of String), ByRef browse As Boolean) As String
        Dim t = Lex(sql)
        For k = 0 To t.Count - 1
            Dim tk = t(k), w = tk.ToLowerInvariant(), nx = NextSig(t, k)
            If tk.StartsWith("[") AndAlso Not ({"[appmgr]", "[exact]", "[dbo]"}.Contains(w) AndAlso Lw(t, nx) = ".") Then
                t(k) = """" & tk.Substring(1, tk.Length - 2).Replace("]]", "]").Replace("""", """""") & """"
            ElseIf {"appmgr", "exact", "dbo"}.Contains(w.Trim("["c, "]"c, """"c)) AndAlso Lw(t, nx) = "." Then
                t(k) = "" : t(nx) = ""
            ElseIf w.StartsWith("@@") Then
                If w = "@@identity" Then t(k) = "last_insert_rowid()"
                ' SQLite changes() counts only rows changed by the last INSERT, UPDATE or DELETE,
                ' while SQL Server's @@ROWCOUNT also counts the rows a SELECT returned.
                If w = "@@rowcount" Then t(k) = "changes()"
            ElseIf w.StartsWith("@") Then
                t(k) = w
            ElseIf w = "isnull" Then
                t(k) = "IFNULL"
            ElseIf w = "substring" Then
                t(k) = "substr"
            ElseIf w = "len" AndAlso Lw(t, nx) = "(" Then
                t(k) = "length"
            ElseIf w = "scope_identity" Then
                t(k) = "last_insert_rowid"
            ElseIf w = "current_timestamp" Then
                t(k) = NowExpr
            ElseIf w = "getdate" AndAlso Lw(t, nx) = "(" Then
                t(k) = NowExpr : t(nx) = "" : t(NextSig(t, nx)) = ""
            ElseIf w = "collate" AndAlso Not {"nocase", "binary", "rtrim"}.Contains(Lw(t, nx)) Then
                t(k) = "" : t(nx) = ""
            ElseIf w = "max" AndAlso Lw(t, nx) = ")" AndAlso Lw(t, PrevSig(t, k)) = "(" AndAlso
                    RegularExpressions.Regex.IsMatch(Lw(t, PrevSig(t, PrevSig(t, k))), "char|binary") Then
                t(k) = "-1"
            ElseIf w = "with" AndAlso Lw(t, nx) = "(" AndAlso Lw(t, NextSig(t, nx)) = "nolock" Then
                ' The NOLOCK hint is simply dropped, so reads here are not the uncommitted reads
                ' that NOLOCK allows in SQL Server.
                For i = k To MatchClose(t, nx) : t(i) = "" : Next
            ElseIf w = "for" AndAlso Lw(t, nx) = "browse" Then
                t(k) = "" : t(nx) = "" : browse = True
            End If
        Next
        For k = 0 To t.Count - 1
            If Lw(t, k) = "top" Then TopToLimit(t, k)
            If Lw(t, k) = "for" AndAlso Lw(t, NextSig(t, k)) = "xml" Then ForXml(t, k)
        Next
        For k = 0 To t.Count - 1
            If t(k) = "+" Then PlusToConcat(t, k, textParams)
        Next
        Dim f = NextSig(t, -1)
        If Lw(t, f) = "create" AndAlso Lw(t, NextSig(t, f)) = "table" Then CreateTable(t, NextSig(t, f))
        Return String.Concat(t)
    End Function

    ' SELECT [DISTINCT] TOP n ... -> SELECT [DISTINCT] ... LIMIT n, at the end of that SELECT.
    Private Sub TopToLimit(t As List(Of String), k As Integer)
        Dim p = PrevSig(t, k)
        If Lw(t, p) = "distinct" OrElse Lw(t, p) = "all" Then p = PrevSig(t, p)
        If Lw(t, p) <> "select" Then Return
        Dim n = NextSig(t, k), v = t(n)
        t(k) = ""
        If v = "(" Then
            Dim c = MatchClose(t, n)
            v = String.Concat(t.GetRange(n + 1, c - n - 1))
            For i = n To c : t(i) = "" : Next
        Else
            t(n) = ""
        End If
        Dim d = 0
        For i = n To t.Count - 1
            If t(i) = "(" Then d += 1
            If t(i) = ")" Then
                d -= 1
                If d < 0 Then t(i) = " LIMIT " & v & ")" : Return
            End If
        Next
        t(t.Count - 1) &= " LIMIT " & v
    End Sub

    ' (SELECT expr FROM ... [ORDER BY o] FOR XML PATH('')) -> (SELECT group_concat(expr, '' ORDER BY o) FROM ...)
    Private Sub ForXml(t As List(Of String), f As Integer)
        Dim open = f, d = 0
        Do
            open = PrevSig(t, open)
            If open < 0 Then Return
            If t(open) = ")" Then d += 1
            If t(open) = "(" Then
                If d = 0 Then Exit Do
                d -= 1
            End If
        Loop
        Dim sel = NextSig(t, open), from = -1, order = -1
        If Lw(t, sel) <> "select" Then Return
        d = 0
        For i = sel To f
            If t(i) = "(" Then d += 1
            If t(i) = ")" Then d -= 1
            If d = 0 AndAlso from < 0 AndAlso Lw(t, i) = "from" Then from = i
            If d = 0 AndAlso Lw(t, i) = "order" AndAlso Lw(t, NextSig(t, i)) = "by" Then order = i
        Next
        If from < 0 Then Return
        Dim ord = ""
        If order > 0 Then
            ord = " ORDER BY " & String.Concat(t.GetRange(NextSig(t, order) + 1, f - NextSig(t, order) - 1))
            For i = order To f - 1 : t(i) = "" : Next
        End If
        Dim pathClose = MatchClose(t, NextSig(t, NextSig(t, NextSig(t, f))))
        For i = f To pathClose : t(i) = "" : Next
        t(sel) = "select group_concat("
        t(from) = ", ''" & ord & ") from"
    End Sub

    Private Function OperandStart(t As List(Of String), k As Integer) As Integer
        If t(k) = ")" Then
            k = MatchOpen(t, k)
            Dim p = PrevSig(t, k)
            If p >= 0 AndAlso IsWord(t(p)) AndAlso Not Keywords.Contains(t(p)) Then k = p
        End If
        While Lw(t, PrevSig(t, k)) = "."
            k = PrevSig(t, PrevSig(t, k))
        End While
        Return k
    End Function

    Private Function OperandEnd(t As List(Of String), k As Integer) As Integer
        While Lw(t, NextSig(t, k)) = "."
            k = NextSig(t, NextSig(t, k))
        End While
        If t(k) = "(" Then Return MatchClose(t, k)
        If IsWord(t(k)) AndAlso Lw(t, NextSig(t, k)) = "(" AndAlso Not Keywords.Contains(t(k)) Then Return MatchClose(t, NextSig(t, k))
        Return k
    End Function

    Private Function IsOperand(tk As String) As Boolean
        Return tk.Length > 0 AndAlso (IsWord(tk) OrElse Char.IsDigit(tk(0)) OrElse "'""@()".Contains(tk(0))) AndAlso Not Keywords.Contains(tk)
    End Function

    ' a + 'x' + b -> a || 'x' || b when one operand of the chain is a string literal or a text parameter.
    Private Sub PlusToConcat(t As List(Of String), k As Integer, textParams As ICollection(Of String))
        Dim l = PrevSig(t, k), r = NextSig(t, k)
        If l < 0 OrElse r < 0 OrElse Not IsOperand(t(l)) OrElse t(l) = "(" OrElse Not IsOperand(t(r)) OrElse t(r) = ")" Then Return
        Dim pluses As New List(Of Integer), isText = False, p = k
        Do ' leftwards
            Dim e = PrevSig(t, p), s = OperandStart(t, e)
            isText = isText OrElse (s = e AndAlso (t(s).StartsWith("'") OrElse (textParams IsNot Nothing AndAlso textParams.Contains(t(s)))))
            pluses.Add(p)
            p = PrevSig(t, s)
            If p < 0 OrElse t(p) <> "+" Then Exit Do
        Loop
        p = k
        Do ' rightwards
            Dim s = NextSig(t, p), e = OperandEnd(t, s)
            isText = isText OrElse (s = e AndAlso (t(s).StartsWith("'") OrElse (textParams IsNot Nothing AndAlso textParams.Contains(t(s)))))
            p = NextSig(t, e)
            If p < 0 OrElse t(p) <> "+" Then Exit Do
            pluses.Add(p)
        Loop
        If isText Then
            For Each i In pluses : t(i) = "||" : Next
        End If
    End Sub

    ' CREATE TABLE: IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT, text columns COLLATE NOCASE,
    ' no CLUSTERED or ON [PRIMARY].
    Private Sub CreateTable(t As List(Of String), tableWord As Integer)
        Dim open = tableWord
        While open < t.Count AndAlso t(open) <> "(" : open += 1 : End While
        If open >= t.Count Then Return
        Dim close = MatchClose(t, open)
        For i = close + 1 To t.Count - 1 : t(i) = "" : Next
        Dim items As New List(Of (S As Integer, E As Integer)), d = 0, st = open + 1
        For i = open + 1 To close
            If t(i) = "(" Then d += 1
            If t(i) = ")" Then d -= 1
            If (d = 0 AndAlso t(i) = ",") OrElse i = close Then items.Add((st, i - 1)) : st = i + 1
        Next
        Dim identityCol As String = Nothing
        For Each it In items
            Dim first = NextSig(t, it.S - 1)
            If first < 0 OrElse first > it.E Then Continue For
            Dim w = Lw(t, first)
            For i = it.S To it.E
                If Lw(t, i) = "clustered" OrElse Lw(t, i) = "nonclustered" Then t(i) = ""
            Next
            If {"constraint", "primary", "unique", "foreign", "check", "index"}.Contains(w) Then Continue For
            Dim typ = NextSig(t, first), typEnd = typ
            t(typ) = t(typ).Trim(""""c) ' [int] came as "int"
            If Lw(t, NextSig(t, typ)) = "(" Then typEnd = MatchClose(t, NextSig(t, typ))
            Dim idn = -1, key = -1
            For i = typEnd + 1 To it.E
                If Lw(t, i) = "identity" Then idn = i
                If Lw(t, i) = "key" AndAlso Lw(t, PrevSig(t, i)) = "primary" Then key = i
            Next
            If idn >= 0 Then
                Dim idnEnd = If(Lw(t, NextSig(t, idn)) = "(", MatchClose(t, NextSig(t, idn)), idn)
                For i = typ To typEnd : t(i) = "" : Next
                ' The IDENTITY(seed, increment) arguments are erased with the keyword, so the
                ' column counts from 1 by 1 under AUTOINCREMENT, whatever seed and increment SQL
                ' Server would have used.
                For i = idn To idnEnd : t(i) = "" : Next
                If key >= 0 Then
                    t(typ) = "INTEGER" : t(key) &= " AUTOINCREMENT"
                Else
                    t(typ) = "INTEGER PRIMARY KEY AUTOINCREMENT" : identityCol = t(first).Trim(""""c).ToLowerInvariant()
                End If
            ElseIf Lw(t, typ).Contains("char") OrElse Lw(t, typ).Contains("text") Then
                ' NOCASE stands in for a case-insensitive collation, but SQLite's NOCASE folds
                ' only ASCII letters, unlike SQL Server's case-insensitive collations.
                If Not Enumerable.Range(typEnd, it.E - typEnd + 1).Any(Function(i) Lw(t, i) = "collate") Then t(typEnd) &= " COLLATE NOCASE"
            End If
        Next
        If identityCol Is Nothing Then Return
        For n = 0 To items.Count - 1 ' the table's PRIMARY KEY on the identity column is now the column's own
            Dim it = items(n), text = String.Concat(t.GetRange(it.S, it.E - it.S + 1)).ToLowerInvariant()
            If RegularExpressions.Regex.IsMatch(text, "primary\s+key\s*\(\s*""?" & identityCol & """?\s*(asc|desc)?\s*\)") Then
                For i = If(n > 0, it.S - 1, it.S) To If(n > 0, it.E, it.E + 1) : t(i) = "" : Next
            End If
        Next
    End Sub
End Module
