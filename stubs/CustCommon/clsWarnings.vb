''' <summary>
''' Stand-in for the warning manager of the customer library CustCommon.dll, which the launcher loads
''' when messaging is on: it polls the signed-in user's unread messages in tblMessages (user database),
''' raises StatusChanged when their count changes, and ShowUI lists the user's messages and marks
''' them read.
''' </summary>
Public Class clsWarnings
    Implements IWarningMgr

    Public Event StatusChanged(ByVal count As Integer) Implements IWarningMgr.StatusChanged

    Private WithEvents mTimer As New Timer With {.Interval = 2000, .Enabled = True}
    ''' <summary>The count last reported; -1 before the first poll, so that it is always reported.</summary>
    Private mCount As Integer = -1

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        Dim count As Integer = CInt(MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteScalar(
            "SELECT COUNT(*) FROM tblMessages WHERE UserUCode=@PARAM0 AND IsRead=0", CommonRes.CurrentUser.UserUCode))
        If count <> mCount Then
            mCount = count
            RaiseEvent StatusChanged(count)
        End If
    End Sub

    ''' <summary>Shows the user's messages, newest first, and marks them read.</summary>
    Public Sub ShowUI() Implements IWarningMgr.ShowUI
        Dim db As MSSqlHelper = MSSqlHelper.UserDbGlobalMSSqlHelper
        Dim rows As DataTable = db.LoadDataTable(
            "SELECT Created, Subject, Body, IsRead FROM tblMessages WHERE UserUCode=@PARAM0 ORDER BY Created DESC, MessageID DESC", False, CommonRes.CurrentUser.UserUCode)
        db.ExecuteNonQuery("UPDATE tblMessages SET IsRead=1 WHERE UserUCode=@PARAM0 AND IsRead=0", CommonRes.CurrentUser.UserUCode)
        Dim frmMessages As New Form With {.Name = "frmMessages", .Text = CommonRes.CommonResManager.GetString("strMessages"), .ClientSize = New Size(640, 300)}
        frmMessages.Controls.Add(New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .DataSource = rows})
        mTimer_Tick(Nothing, EventArgs.Empty)
        frmMessages.ShowDialog()
    End Sub
End Class
