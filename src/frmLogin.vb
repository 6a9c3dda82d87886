Imports RKbaseCommon
Imports RKbaseCommon.CommonRes

''' <summary>Signs a user in; as a dialog it answers OK only after a good sign-in.</summary>
Public Class frmLogin

    ''' <summary>Signs the user in and makes him the current user; Nothing when the user name is
    ''' empty or unknown or the password is wrong.</summary>
    Public Function CheckPassword(ByVal userName As String, ByVal password As String) As RKbaseUser
        ' An empty or Nothing user name returns before any query runs.
        If String.IsNullOrEmpty(userName) Then Return Nothing
        ' The INNER JOIN drops a user whose GroupUCode has no tblGroups row, so such a user counts
        ' as unknown.
        Dim rows As DataTable = MSSqlHelper.UserDbGlobalMSSqlHelper.LoadDataTable(
            "SELECT u.UserUCode, u.UserName, u.UserFullName, u.Password, u.Salt, u.EmployeeID, u.GroupUCode, g.GroupName, g.GroupConfigurationRight " &
            "FROM tblUsers u INNER JOIN tblGroups g ON g.GroupUCode = u.GroupUCode WHERE u.UserName = @PARAM0", False, userName)
        ' Only the first row with this user name is checked.
        If rows.Rows.Count = 0 Then Return Nothing
        Dim row As DataRow = rows.Rows(0)
        ' A wrong password returns Nothing and leaves CurrentUser as it was.
        If Not PasswordHelper.CheckPassword(GetStr(row("Password")), GetStr(row("Salt")), password) Then Return Nothing
        Dim user As New RKbaseUser With {
            .UserUCode = GetInt(row("UserUCode")), .UserName = GetStr(row("UserName")), .UserFullName = GetStr(row("UserFullName")),
            .UserGroupUCode = GetInt(row("GroupUCode")), .UserGroupName = GetStr(row("GroupName")),
            .UserRights = GetStr(row("GroupConfigurationRight")), .Password = GetStr(row("Password")), .Salt = GetStr(row("Salt")),
            .EmployeeID = GetStr(row("EmployeeID"))}
        ' The employee name is read from the global database, while the user row comes from the
        ' user database.
        user.EmployeeFullName = GetStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT FullName FROM Employee WHERE EmployeeID = @PARAM0", GetInt(row("EmployeeID"))))
        ' With no employee name found, the user's full name is used in its place.
        If user.EmployeeFullName = "" Then user.EmployeeFullName = user.UserFullName
        ' CurrentUser is set only after every check passes; frmChgPassword later reads its Salt
        ' and UserUCode.
        CurrentUser = user
        Return user
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            If CheckPassword(txtUserName.Text, txtPassword.Text) IsNot Nothing Then
                DialogResult = DialogResult.OK
            Else
                MessageBox.Show("Wrong user name or password.", "RedKey", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' The user name is kept and only the password cleared, and DialogResult stays
                ' unset, so the dialog stays open for another try.
                txtPassword.Clear()
                txtPassword.Focus()
            End If
        Catch ex As Exception
            ErrHandler.ShowErr(ex, "")
        End Try
    End Sub
End Class
