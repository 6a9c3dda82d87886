''' <summary>Admin > Global preferences: the tblPreferences rows (Name, Value) of Conn in the
''' frmSystem editor. The launcher reads them when it starts.</summary>
Public Class frmGlobalPrefernces
    Inherits frmSystem

    Public Sub New()
        msTable = "tblPreferences"
        msColumns = "[Name], [Value]"
        msKey = "Name"
        mbIdentity = False
        Text = "Global preferences"
    End Sub
End Class
