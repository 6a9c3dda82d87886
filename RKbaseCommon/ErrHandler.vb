''' <summary>Shows errors to the user and writes them to RedKey.log beside the program.</summary>
Public Class ErrHandler
    ''' <summary>When on, every error shown is also written to the log.</summary>
    Public Shared Logging As Boolean

    Public Shared Sub ShowErr(ByVal ex As Exception, ByVal text As String)
        If Logging Then LogErr(ex)
        MessageBox.Show(If(String.IsNullOrEmpty(text), "", text & vbCrLf) & ex.Message, "RedKey", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Shared Sub LogErr(ByVal ex As Exception)
        File.AppendAllText(Path.Combine(Application.StartupPath, "RedKey.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.ToString() & Environment.NewLine)
    End Sub
End Class

''' <summary>What functions outside the launcher reach: the data connection.</summary>
Public Class ExternalFunc
    Public Shared Conn As Data.SqlClient.SqlConnection
End Class

''' <summary>Connection passwords that hold "-" are stored hidden; this machine has no key to them.</summary>
Public Class ConnectionPassword
    Public Shared Function Decrypt(ByVal value As String) As String
        Throw New NotSupportedException("Hidden connection passwords cannot be read here: give the password as it is.")
    End Function
End Class
