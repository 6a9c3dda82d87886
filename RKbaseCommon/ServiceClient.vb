Namespace ServiceClient
    ''' <summary>The deployment service's client (issue: cloud deployment and messaging).</summary>
    Public Class GlobalDeployClient
        Public Shared Function CheckIfFileIsNeeded(ByVal client As String, ByVal file As String) As Boolean
            Throw New NotImplementedException("Cloud deployment: issue 8")
        End Function

        Public Shared Sub DownloadFile(ByVal client As String, ByVal filePath As String)
            Throw New NotImplementedException("Cloud deployment: issue 8")
        End Sub

        Public Shared Sub DownloadFileIfNeeded(ByVal client As String, ByVal file As String)
            Throw New NotImplementedException("Cloud deployment: issue 8")
        End Sub
    End Class
End Namespace
