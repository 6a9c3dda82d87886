Imports System.Net

Namespace ServiceClient
    ''' <summary>
    ''' The deployment service's client. The service, at App.config's DeployServiceUrl, holds each
    ''' client's files as &lt;DeployServiceUrl&gt;&lt;client&gt;/&lt;path&gt;; a fetched file takes the service's
    ''' write time, so a later check fetches it again only when the service holds a newer one.
    ''' </summary>
    Public Class GlobalDeployClient
        ''' <summary>Fetches the client's file into the launcher's folder when the service holds a
        ''' newer one; True when it did.</summary>
        Public Shared Function CheckIfFileIsNeeded(ByVal client As String, ByVal file As String) As Boolean
            Return Fetch(client, file, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), True)
        End Function

        ''' <summary>Fetches a module file (e.g. "Sales\OrdersGroupDef.xml") into
        ''' %AppData%\RedKey\&lt;client&gt;\&lt;path&gt;.</summary>
        Public Shared Sub DownloadFile(ByVal client As String, ByVal filePath As String)
            Fetch(client, filePath, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RedKey", client, filePath), False)
        End Sub

        ''' <summary>Fetches the client's file into the launcher's folder only when newer.</summary>
        Public Shared Sub DownloadFileIfNeeded(ByVal client As String, ByVal file As String)
            CheckIfFileIsNeeded(client, file)
        End Sub

        ''' <summary>Fetches the file to target; False when the service holds none or, with
        ''' onlyIfNewer, none newer than target.</summary>
        Private Shared Function Fetch(ByVal client As String, ByVal filePath As String, ByVal target As String, ByVal onlyIfNewer As Boolean) As Boolean
            Dim request As HttpWebRequest = CType(WebRequest.Create(New Uri(New Uri(CommonRes.ConfigStr("DeployServiceUrl", "")), client & "/" & filePath.Replace("\", "/"))), HttpWebRequest)
            If onlyIfNewer AndAlso File.Exists(target) Then request.IfModifiedSince = File.GetLastWriteTime(target)
            Try
                Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse), data As New MemoryStream
                    response.GetResponseStream().CopyTo(data)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    ' A new file, not the old one rewritten, so that a running copy of it (the launcher's
                    ' own assemblies) keeps its image.
                    File.Delete(target)
                    File.WriteAllBytes(target, data.ToArray())
                    File.SetLastWriteTime(target, response.LastModified)
                End Using
                Return True
            Catch ex As WebException When ex.Response IsNot Nothing AndAlso CommonRes.InList(CType(ex.Response, HttpWebResponse).StatusCode, HttpStatusCode.NotModified, HttpStatusCode.NotFound)
                Return False
            End Try
        End Function
    End Class
End Namespace
