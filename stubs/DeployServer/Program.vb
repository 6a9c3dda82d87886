' Stand-in for the RedKey deployment service (the cloud service behind RKbaseCommon's
' ServiceClient.GlobalDeployClient), which cannot be had here. It serves the files of a folder on
' 127.0.0.1: GET /<client>/<path> answers <folder>/<client>/<path> with its write time as
' Last-Modified, 304 when the request's If-Modified-Since is not older than that time, 404 when the
' folder holds no such file.
' Usage: DeployServer <port> <folder>
Imports System.Globalization
Imports System.IO
Imports System.Net

Module Program
    Sub Main(ByVal args As String())
        Dim root As String = Path.GetFullPath(args(1))
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Console.WriteLine($"Serving {root} on port {args(0)}")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim response As HttpListenerResponse = context.Response
            Dim file As String = Path.Combine(root, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c))
            If Not IO.File.Exists(file) Then
                response.StatusCode = 404
            Else
                ' HTTP dates hold whole seconds.
                Dim written As Date = IO.File.GetLastWriteTimeUtc(file)
                written = written.AddTicks(-(written.Ticks Mod TimeSpan.TicksPerSecond))
                Dim since As Date
                If Date.TryParse(context.Request.Headers("If-Modified-Since"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, since) AndAlso written <= since Then
                    response.StatusCode = 304
                Else
                    Dim bytes As Byte() = IO.File.ReadAllBytes(file)
                    response.Headers("Last-Modified") = written.ToString("R")
                    response.ContentLength64 = bytes.Length
                    response.OutputStream.Write(bytes, 0, bytes.Length)
                End If
            End If
            response.Close()
        Loop
    End Sub
End Module
