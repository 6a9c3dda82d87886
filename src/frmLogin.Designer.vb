<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmLogin
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblUserName As Label
    Friend WithEvents lblPassword As Label
    Public WithEvents txtUserName As TextBox
    Public WithEvents txtPassword As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

    Private Sub InitializeComponent()
        Me.lblUserName = New Label With {.Text = "User name:", .Location = New Point(12, 15), .AutoSize = True}
        Me.lblPassword = New Label With {.Text = "Password:", .Location = New Point(12, 45), .AutoSize = True}
        Me.txtUserName = New TextBox With {.Location = New Point(100, 12), .Size = New Size(180, 20), .TabIndex = 0}
        Me.txtPassword = New TextBox With {.Location = New Point(100, 42), .Size = New Size(180, 20), .TabIndex = 1, .UseSystemPasswordChar = True}
        Me.btnOK = New Button With {.Text = "OK", .Location = New Point(124, 76), .Size = New Size(75, 23), .TabIndex = 2}
        Me.btnCancel = New Button With {.Text = "Cancel", .Location = New Point(205, 76), .Size = New Size(75, 23), .TabIndex = 3, .DialogResult = DialogResult.Cancel}
        SetUpDialog(Me, "RedKey - Log in", New Size(294, 111), btnOK, btnCancel, lblUserName, lblPassword, txtUserName, txtPassword, btnOK, btnCancel)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
