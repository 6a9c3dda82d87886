''' <summary>Asks for a password: an item's own, or the signed-in user's before the admin screens.</summary>
Public Class frmItemPassword
    Inherits Form

    ''' <summary>
    ''' It is Public because the caller reads the typed password after the dialog returns OK.
    ''' </summary>
    Public WithEvents txtPassword As New TextBox With {.Location = New Point(12, 12), .Size = New Size(200, 20), .UseSystemPasswordChar = True}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(56, 44), .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(137, 44), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        SetUpDialog(Me, "Password", New Size(224, 79), btnOK, btnCancel, txtPassword, btnOK, btnCancel)
    End Sub

    ''' <summary>
    ''' Clearing on every Shown, not once in New, empties the field each time the same instance is
    ''' shown again.
    ''' </summary>
    Private Sub frmItemPassword_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        txtPassword.Clear()
        txtPassword.Focus()
    End Sub
End Class
