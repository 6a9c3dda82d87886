''' <summary>Admin > System (new): the APPMGR editor on the user database's connection.</summary>
Public Class frmSystem2
    Inherits frmSystem

    Public Sub New()
        Conn = RKbaseCommon.MSSqlHelper.UserDbGlobalMSSqlHelper.Connection
        Text = "System (new)"
    End Sub
End Class
