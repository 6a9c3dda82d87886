' Stand-in for the StartScreen program of module folder Start (the start screen that the launcher
' shows instead of its own window for the company "lorrobex"), which cannot be had here. Its window
' offers one thing: opening the launcher window it was given; closing that window ends the start
' screen, and with it the program, as File > Exit does in the normal start.
Public Class clsStartScreen
    Implements RKbaseCommon.IRKbaseAction

    ''' <summary>Returns the start screen; its button (the AcceptButton) shows mainForm.</summary>
    Public Function DoAction(ByVal text As String, ByVal mainForm As Form) As Form Implements RKbaseCommon.IRKbaseAction.DoAction
        Dim frmStart As New Form With {.Text = "RedKey"}
        Dim btnLauncher As New Button With {.Text = "Launcher", .AutoSize = True}
        AddHandler btnLauncher.Click, Sub() mainForm.Show()
        AddHandler mainForm.FormClosed, Sub() frmStart.Close()
        frmStart.Controls.Add(btnLauncher)
        frmStart.AcceptButton = btnLauncher
        Return frmStart
    End Function
End Class
