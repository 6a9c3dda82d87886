''' <summary>The launcher window when RoleBasedRights is on (in tblPreferences or App.config).</summary>
Public Class frmMain2
    Inherits frmMain
End Class
