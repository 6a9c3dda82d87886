Imports RKbaseCommon
Imports RKbaseCommon.CommonRes

''' <summary>Asks a new password and its confirmation, which must match. With ImmediateUpdate the
''' signed-in user's new hash is stored at once (the salt stays); otherwise the caller reads
''' txtNewPwd after OK.</summary>
Public Class frmChgPassword
    Inherits Form

    Public Conn As SqlClient.SqlConnection
    Public ImmediateUpdate As Boolean
    Public WithEvents txtNewPwd As New TextBox With {.Location = New Point(130, 12), .Size = New Size(150, 20), .UseSystemPasswordChar = True}
    Friend WithEvents txtConfirmPwd As New TextBox With {.Location = New Point(130, 42), .Size = New Size(150, 20), .UseSystemPasswordChar = True}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(124, 76)}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(205, 76), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        SetUpDialog(Me, "Change password", New Size(294, 111), btnOK, btnCancel,
                    New Label With {.Text = "New password:", .Location = New Point(12, 15), .AutoSize = True},
                    New Label With {.Text = "Confirm password:", .Location = New Point(12, 45), .AutoSize = True},
                    txtNewPwd, txtConfirmPwd, btnOK, btnCancel)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If txtNewPwd.Text <> txtConfirmPwd.Text Then
            MessageBox.Show("The new password and its confirmation do not match.", "RedKey", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtConfirmPwd.Clear()
            txtConfirmPwd.Focus()
            Return
        End If
        Try
            If ImmediateUpdate Then
                ' Trimmed as frmUsersProp does when it sets a password.
                Dim sHash As String = PasswordHelper.CreatePassword(Trim(txtNewPwd.Text), CurrentUser.Salt)
                Call New MSSqlHelper(Conn).ExecuteNonQuery("UPDATE tblUsers SET Password=@PARAM0 WHERE UserUCode=@PARAM1", sHash, CurrentUser.UserUCode)
                ' The admin screens re-check the password against this copy.
                CurrentUser.Password = sHash
            End If
            DialogResult = DialogResult.OK
        Catch ex As Exception
            ErrHandler.ShowErr(ex, "")
        End Try
    End Sub
End Class
