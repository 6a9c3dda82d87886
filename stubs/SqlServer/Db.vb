' Stand-in for Microsoft SQL Server (not the real server): one SQLite file per database name,
' created from db/schema.sql on first use, with the functions that the T-SQL rewrite relies on.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Friend Module Db
    Public Folder As String, SchemaPath As String
    Private ReadOnly CreateLock As New Object()

    Function Open(name As String) As SqliteConnection
        If Not Regex.IsMatch(name, "^[A-Za-z0-9_\-]{1,100}$") Then Throw New ArgumentException("bad database name")
        Dim path = IO.Path.Combine(Folder, name.ToLowerInvariant() & ".db") ' names compare case-insensitively
        SyncLock CreateLock
            If Not File.Exists(path) Then Create(path)
        End SyncLock
        Dim c As New SqliteConnection("Data Source=" & path & ";Pooling=False;Default Timeout=15")
        c.Open()
        AddFunctions(c)
        Return c
    End Function

    ' Builds the new database in a side file from the translated schema, then moves it in place.
    Private Sub Create(path As String)
        Dim tmp = path & ".new"
        File.Delete(tmp)
        Using c As New SqliteConnection("Data Source=" & tmp & ";Pooling=False")
            c.Open()
            AddFunctions(c)
            Run(c, "BEGIN")
            For Each st In TSql.SplitBatch(File.ReadAllText(SchemaPath))
                If Regex.IsMatch(st, "^\s*(set|use)\b", RegexOptions.IgnoreCase) Then Continue For
                Run(c, TSql.Rewrite(st, Nothing, False))
            Next
            Run(c, "COMMIT")
            Run(c, "PRAGMA journal_mode=WAL")
        End Using
        File.Move(tmp, path)
        Console.WriteLine("created database " & path)
    End Sub

    Sub Run(c As SqliteConnection, sql As String)
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddFunctions(c As SqliteConnection)
        ' GETDATE(): local time in steps of 1/300 s as SQL Server's datetime keeps it, so that a
        ' value read back and compared (optimistic concurrency) still matches.
        c.CreateFunction("rk_now", Function()
                                       Dim n = DateTime.Now, ms = Math.Round(Math.Round(n.TimeOfDay.TotalMilliseconds * 0.3) / 0.3)
                                       Return n.Date.AddMilliseconds(ms).ToString("yyyy-MM-dd HH:mm:ss.fff")
                                   End Function, False)
        ' exact.IsInRole(employee, role, flag): 1 when EmployeeRoleMember holds (employee, role).
        c.CreateFunction(Of Object, Object, Object, Integer)("IsInRole",
            Function(emp, role, flag)
                Using cmd = c.CreateCommand()
                    cmd.CommandText = "SELECT count(*) FROM EmployeeRoleMember WHERE EmployeeID=$e AND RoleCode=$r"
                    cmd.Parameters.AddWithValue("$e", If(emp, DBNull.Value))
                    cmd.Parameters.AddWithValue("$r", If(role, DBNull.Value))
                    Return If(CLng(cmd.ExecuteScalar()) > 0, 1, 0)
                End Using
            End Function, False)
        ' LIKE as SQL Server's default collation does it: case-insensitive, with [set] classes.
        c.CreateFunction(Of String, String, Object)("like", Function(p, v) [Like](p, v, Nothing), True)
        c.CreateFunction(Of String, String, String, Object)("like", Function(p, v, e) [Like](p, v, e), True)
    End Sub

    Private ReadOnly Patterns As New Concurrent.ConcurrentDictionary(Of String, Regex)()

    Private Function [Like](pattern As String, value As String, esc As String) As Object
        If pattern Is Nothing OrElse value Is Nothing Then Return Nothing
        Dim rx = Patterns.GetOrAdd(pattern & ChrW(0) & esc, Function(key)
                Dim sb As New Text.StringBuilder("^"), i = 0
                While i < pattern.Length
                    Dim ch = pattern(i)
                    If esc IsNot Nothing AndAlso esc.Length > 0 AndAlso ch = esc(0) AndAlso i + 1 < pattern.Length Then
                        i += 1 : sb.Append(Regex.Escape(CStr(pattern(i))))
                    ElseIf ch = "%"c Then
                        sb.Append(".*")
                    ElseIf ch = "_"c Then
                        sb.Append(".")
                    ElseIf ch = "["c AndAlso pattern.IndexOf("]"c, i + 1) > i + 1 Then
                        Dim j = pattern.IndexOf("]"c, i + 1), cls = pattern.Substring(i + 1, j - i - 1)
                        sb.Append("[" & If(cls.StartsWith("^"), "^" & cls.Substring(1).Replace("\", "\\"), cls.Replace("\", "\\")) & "]")
                        i = j
                    Else
                        sb.Append(Regex.Escape(CStr(ch)))
                    End If
                    i += 1
                End While
                Return New Regex(sb.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
            End Function)
        Return If(rx.IsMatch(value), 1, 0)
    End Function
End Module
