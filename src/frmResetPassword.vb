Imports RKbaseCommon
Imports RKbaseCommon.CommonRes

''' <summary>Sets the chosen user's password back to the default a new user gets: the hash of an
''' empty password with the user's own salt.</summary>
Public Class frmResetPassword
    Inherits Form

    Public Conn As SqlClient.SqlConnection
    ''' <summary>
    ''' The list shows UserName, but each item is a DataRowView that also carries the UserUCode and
    ''' Salt the reset needs.
    ''' </summary>
    Friend WithEvents drdUser As New ComboBox With {.Location = New Point(12, 12), .Size = New Size(268, 21), .DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "UserName"}
    Friend WithEvents btnOK As New Button With {.Text = "Reset", .Location = New Point(124, 46)}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(205, 46), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        SetUpDialog(Me, "Reset password", New Size(294, 81), btnOK, btnCancel, drdUser, btnOK, btnCancel)
    End Sub

    Private Sub frmResetPassword_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Conn must be set before the form loads. The salt is loaded with the list, so no second
        ' query is needed to hash the reset password.
        drdUser.DataSource = New MSSqlHelper(Conn).LoadDataTable("SELECT UserUCode, UserName, Salt FROM tblUsers ORDER BY UserName", False)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        ' SelectedItem is Nothing when no user is listed, and then Reset does nothing.
        Dim drvUser As DataRowView = drdUser.SelectedItem
        If drvUser Is Nothing Then Return
        Try
            ' The new hash is made from an empty password and the chosen user's salt. The row is
            ' matched by UserUCode, and its Salt column is left unchanged.
            Call New MSSqlHelper(Conn).ExecuteNonQuery("UPDATE tblUsers SET Password=@PARAM0 WHERE UserUCode=@PARAM1",
                                                       PasswordHelper.CreatePassword("", GetStr(drvUser("Salt"))), drvUser("UserUCode"))
            ' The dialog closes with OK only after the update succeeds; on an error the message
            ' shows and the dialog stays open.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            ErrHandler.ShowErr(ex, "")
        End Try
    End Sub
End Class
