''' <summary>Shell until issue 7 lands.</summary>
Public Class CommandLine
    Public Shared Sub ExecuteAction(ByVal action As String, ByVal teamViewerId As String)
        Throw New NotImplementedException("issue 7")
    End Sub
End Class
