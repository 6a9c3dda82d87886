''' <summary>Shell until issue 7 lands.</summary>
Public Class frmMain2
    Inherits frmMain
End Class
