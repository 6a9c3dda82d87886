''' <summary>Shell until issue 6 lands.</summary>
Public Class AboutBoxRedKey
    Inherits Form

    Public Sub New()
        Throw New NotImplementedException("issue 6")
    End Sub
End Class
