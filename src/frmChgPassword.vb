''' <summary>Shell until issue 6 lands.</summary>
Public Class frmChgPassword
    Inherits Form
    Public Conn As SqlClient.SqlConnection
    Public ImmediateUpdate As Boolean
    Public txtNewPwd As TextBox
    Public Sub New()
        Throw New NotImplementedException("issue 6")
    End Sub
End Class
