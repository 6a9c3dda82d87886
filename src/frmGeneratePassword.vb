Imports RKbaseCommon

''' <summary>Makes a random password to hand out: a new one when it opens and on every Generate.</summary>
Public Class frmGeneratePassword
    Inherits Form

    Friend txtPassword As New TextBox With {.Location = New Point(12, 12), .Size = New Size(268, 20), .ReadOnly = True}
    Friend WithEvents btnGenerate As New Button With {.Text = "Generate", .Location = New Point(124, 44)}
    Friend WithEvents btnClose As New Button With {.Text = "Close", .Location = New Point(205, 44), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        SetUpDialog(Me, "Generate password", New Size(294, 79), btnGenerate, btnClose, txtPassword, btnGenerate, btnClose)
    End Sub

    Private Sub btnGenerate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGenerate.Click, Me.Load
        ' Random letters and digits, the same alphabet the salts use.
        txtPassword.Text = PasswordHelper.CreateSalt(10)
    End Sub
End Class
