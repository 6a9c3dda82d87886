' Stand-in for Microsoft SQL Server (not the real server): listens for TDS on 127.0.0.1 and
' keeps each database as a SQLite file. Usage: SqlServer <port> <dataFolder> [schema.sql]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        Dim port = If(args.Length > 0, CInt(args(0)), 14330)
        Db.Folder = Path.GetFullPath(If(args.Length > 1, args(1), "data"))
        Db.SchemaPath = If(args.Length > 2, Path.GetFullPath(args(2)), FindSchema())
        If Db.SchemaPath Is Nothing OrElse Not File.Exists(Db.SchemaPath) Then
            Console.Error.WriteLine("db/schema.sql not found; pass its path as the third argument")
            Return 2
        End If
        Directory.CreateDirectory(Db.Folder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", data in " & Db.Folder & ", schema " & Db.SchemaPath)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim s As New Session(client)
            Dim th As New Thread(AddressOf s.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Function

    ' db/schema.sql in the program's folder or a folder above it (or above the current folder).
    Private Function FindSchema() As String
        For Each start In {AppContext.BaseDirectory, Directory.GetCurrentDirectory()}
            Dim d = New DirectoryInfo(start)
            While d IsNot Nothing
                Dim f = Path.Combine(d.FullName, "db", "schema.sql")
                If File.Exists(f) Then Return f
                d = d.Parent
            End While
        Next
        Return Nothing
    End Function
End Module
