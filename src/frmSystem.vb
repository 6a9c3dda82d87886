''' <summary>Shell until issue 6 lands.</summary>
Public Class frmSystem
    Inherits Form
    Public Conn As SqlClient.SqlConnection
    Public Sub New()
        Throw New NotImplementedException("issue 6")
    End Sub
End Class
