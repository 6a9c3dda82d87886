' Shows every user and group from the database in two list views and lets the user add, edit or
' delete them. The last item picked in either list is kept in mUsersLVSel and mCurrItem. The menus
' and double-clicks pass that choice and the shared connection to a frmUsersProp dialog, and both
' lists are reloaded only when the dialog reports changes. A delete removes the user's or group's
' menu and module link rows and the main row in one transaction. Under Option Compare Text, every
' string "=" in this file ignores case.
Option Compare Text

Imports System.Data.SqlClient
Imports RKbaseCommon

Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region " Private Data "

    ''' <summary>
    ''' Set through Conn by the code that opens this form, before Load, which queries with it at
    ''' once; the delete methods expect it to be closed when they are called.
    ''' </summary>
    Private mConn As SqlConnection
    ''' <summary>
    ''' True when the last pick was in lvUsers and False for lvGroups; it decides which list the
    ''' Properties dialog and Delete act on.
    ''' </summary>
    Private mUsersLVSel As Boolean
    ''' <summary>
    ''' The last item selected in either list, handed to the Properties dialog; a pick in one list
    ''' replaces it even while the other list still shows a selection.
    ''' </summary>
    Private mCurrItem As ListViewItem
    ''' <summary>
    ''' Shared by DeleteUser and DeleteGroup and reset at the start of each, so the rollback test in
    ''' Catch sees only the current call's transaction.
    ''' </summary>
    Private mTrans As SqlTransaction

#End Region

#Region " Methods "

    Public Property Conn() As SqlConnection
        Get
            Return mConn
        End Get
        Set(ByVal Value As SqlConnection)
            mConn = Value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds both lists from scratch, users first and then groups, with one adapter and one
    ''' table. Fill opens mConn itself when it is closed and leaves it closed again, so the delete
    ''' methods can still call Open.
    ''' </summary>
    Private Sub InitUsersAndGroups()
        Dim SQL As String
        Dim SQLCmd As SqlCommand
        Dim Adp As SqlDataAdapter = New SqlDataAdapter
        Dim Dt As DataTable = New DataTable
        Dim Dr As DataRow
        Dim LVI As ListViewItem

        lvUsers.Items.Clear()

        SQL = "SELECT * FROM tblUsers ORDER BY UserName"

        SQLCmd = New SqlCommand(SQL, mConn)
        Adp.SelectCommand = SQLCmd
        Adp.Fill(Dt)

        For Each Dr In Dt.Rows

            LVI = New ListViewItem(CommonRes.GetStr(Dr("UserName")))
            LVI.SubItems.Add(CommonRes.GetStr(Dr("UserFullName")))
            LVI.SubItems.Add(CommonRes.GetStr(Dr("UserDescription")))

            ' The row key rides in Tag; mnuDel_Click reads it back with CInt to choose the row to
            ' delete.
            LVI.Tag = Dr("UserUCode")
            LVI.ImageIndex = 0

            lvUsers.Items.Add(LVI)

        Next

        lvGroups.Items.Clear()

        ' Clear drops only the rows, so Fill adds the group columns next to the kept user columns,
        ' and the loop below reads only the group ones.
        Dt.Clear()

        SQL = "SELECT * FROM tblGroups ORDER BY GroupName"

        SQLCmd = New SqlCommand(SQL, mConn)
        Adp.SelectCommand = SQLCmd
        Adp.Fill(Dt)

        For Each Dr In Dt.Rows

            LVI = New ListViewItem(CommonRes.GetStr(Dr("GroupName")))
            LVI.SubItems.Add(CommonRes.GetStr(Dr("GroupDescription")))

            LVI.Tag = Dr("GroupUCode")
            LVI.ImageIndex = 2

            lvGroups.Items.Add(LVI)

        Next

    End Sub
    ''' <summary>
    ''' Returns True only after the commit. On a SqlException it rolls back, shows the message and
    ''' falls out of the function with the Boolean default, False. Any other exception reaches the
    ''' caller after Finally has closed the connection.
    ''' </summary>
    Private Function DeleteUser(ByVal UserUCode As Integer) As Boolean
        Dim L_SQLCmd As SqlCommand
        Dim SQL As String

        L_SQLCmd = New SqlCommand

        Try

            ' mConn must be closed on entry, because Open throws on an open connection. Finally
            ' closes it again for the next caller. No transaction is left from an earlier delete.
            mTrans = Nothing
            mConn.Open()

            ' All three deletes run on this transaction, so either the user and both of its link
            ' sets are gone, or none is.
            mTrans = mConn.BeginTransaction

            L_SQLCmd.Connection = mConn
            L_SQLCmd.Transaction = mTrans
            ' One parameter serves all three statements, since only CommandText changes on the
            ' reused command.
            L_SQLCmd.Parameters.AddWithValue("@UserUCode", UserUCode)

            ' Delete menu links
            SQL = "DELETE FROM tblUsers2Menus WHERE [UserUCode] = @UserUCode"

            L_SQLCmd.CommandText = SQL
            L_SQLCmd.ExecuteNonQuery()

            ' Delete module links
            SQL = "DELETE FROM tblUsers2Modules WHERE [UserUCode] = @UserUCode"

            L_SQLCmd.CommandText = SQL

            L_SQLCmd.ExecuteNonQuery()

            ' Delete the user
            SQL = "DELETE FROM tblUsers WHERE [UserUCode] = @UserUCode"

            L_SQLCmd.CommandText = SQL

            L_SQLCmd.ExecuteNonQuery()

            mTrans.Commit()
            Return True

        Catch SQLEx As SqlException

            ' No transaction when the connection did not open.
            If mTrans IsNot Nothing Then mTrans.Rollback()

            MsgBox(SQLEx.Message, , "UserManager")
        Finally

            mConn.Close()

        End Try

    End Function
    ''' <summary>
    ''' Same steps and results as DeleteUser, for a group key and its rows in tblGroups2Menus and
    ''' tblGroups2Modules.
    ''' </summary>
    Private Function DeleteGroup(ByVal GroupUCode As Integer) As Boolean
        Dim L_SQLCmd As SqlCommand
        Dim SQL As String

        L_SQLCmd = New SqlCommand

        Try

            mTrans = Nothing
            mConn.Open()

            mTrans = mConn.BeginTransaction

            L_SQLCmd.Connection = mConn
            L_SQLCmd.Transaction = mTrans
            L_SQLCmd.Parameters.AddWithValue("@GroupUCode", GroupUCode)

            ' Delete menu links
            SQL = "DELETE FROM tblGroups2Menus WHERE [GroupUCode] = @GroupUCode"

            L_SQLCmd.CommandText = SQL

            L_SQLCmd.ExecuteNonQuery()

            ' Delete module links
            SQL = "DELETE FROM tblGroups2Modules WHERE [GroupUCode] = @GroupUCode"

            L_SQLCmd.CommandText = SQL

            L_SQLCmd.ExecuteNonQuery()

            ' Delete the group
            SQL = "DELETE FROM tblGroups WHERE [GroupUCode] = @GroupUCode"

            L_SQLCmd.CommandText = SQL

            L_SQLCmd.ExecuteNonQuery()

            mTrans.Commit()
            Return True

        Catch SQLEx As SqlException

            ' No transaction when the connection did not open.
            If mTrans IsNot Nothing Then mTrans.Rollback()

            MsgBox(SQLEx.Message, , "UserManager")
        Finally

            mConn.Close()

        End Try

    End Function

#End Region

#Region " Event Handlers "

    Private Sub frmUsers_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If WindowState <> FormWindowState.Minimized Then

            lvUsers.Width = Width - 16
            lvGroups.Width = Width - 16

            ' The lists share the height left after 64 pixels of chrome. For Height 464 each gets
            ' 200; for 465 each gets 200.5, which CInt rounds to even, giving 200.
            lvUsers.Height = CInt((Height - 64) / 2)
            lvGroups.Height = CInt((Height - 64) / 2)

            ' Puts lvGroups 8 pixels below the bottom of lvUsers, so with Height 464 it starts 208
            ' below lvUsers.Top.
            lvGroups.Top = lvUsers.Top + lvUsers.Height + 8

        End If

    End Sub
    Private Sub frmUsers_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitUsersAndGroups()
    End Sub
    ''' <summary>
    ''' The dialog opens on whichever list was picked last, through mUsersLVSel and mCurrItem.
    ''' </summary>
    Private Sub mnuProp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProp.Click
        Dim Fm As frmUsersProp = New frmUsersProp

        Fm.UsersLVSel = mUsersLVSel
        Fm.CurrItem = mCurrItem
        Fm.Conn = mConn
        Fm.ShowDialog()

        If Fm.ChangesOccur Then
            InitUsersAndGroups()
        End If

    End Sub
    ''' <summary>
    ''' Delete and Properties are always switched together, since both need a current item.
    ''' </summary>
    Private Sub SetMenus(ByVal bEnabled As Boolean)
        mnuDel.Enabled = bEnabled
        mnuProp.Enabled = bEnabled
    End Sub
    Private Sub lvUsers_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvUsers.ItemActivate
        Dim Fm As frmUsersProp = New frmUsersProp

        Fm.UsersLVSel = True
        Fm.CurrItem = mCurrItem
        Fm.Conn = mConn
        Fm.ShowDialog()

        If Fm.ChangesOccur Then
            InitUsersAndGroups()
        End If

    End Sub
    Private Sub lvGroups_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvGroups.ItemActivate
        Dim Fm As frmUsersProp = New frmUsersProp

        Fm.UsersLVSel = False
        Fm.CurrItem = mCurrItem
        Fm.Conn = mConn
        Fm.ShowDialog()

        If Fm.ChangesOccur Then
            InitUsersAndGroups()
        End If

    End Sub
    ''' <summary>
    ''' When the selection empties, Count is 0, so the flag, the item and the menus keep their last
    ''' values.
    ''' </summary>
    Private Sub lvUsers_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvUsers.SelectedIndexChanged
        If lvUsers.SelectedIndices.Count > 0 Then
            mUsersLVSel = True
            mCurrItem = lvUsers.SelectedItems(0)
            SetMenus(True)
        End If
    End Sub
    Private Sub lvGroups_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvGroups.SelectedIndexChanged
        If lvGroups.SelectedIndices.Count > 0 Then
            mUsersLVSel = False
            mCurrItem = lvGroups.SelectedItems(0)
            SetMenus(True)
        End If
    End Sub
    ''' <summary>
    ''' No CurrItem is passed; IsNew with UsersLVSel True asks the dialog for a new user.
    ''' </summary>
    Private Sub mnuNewUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewUser.Click
        Dim Fm As frmUsersProp = New frmUsersProp

        Fm.UsersLVSel = True
        Fm.Conn = mConn
        Fm.IsNew = True

        Fm.ShowDialog()

        If Fm.ChangesOccur Then
            InitUsersAndGroups()
        End If

    End Sub
    Private Sub mnuNewGrp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewGrp.Click
        Dim Fm As frmUsersProp = New frmUsersProp

        Fm.UsersLVSel = False
        Fm.Conn = mConn
        Fm.IsNew = True

        Fm.ShowDialog()

        If Fm.ChangesOccur Then
            InitUsersAndGroups()
        End If
    End Sub
    ''' <summary>
    ''' Acts on the list named by mUsersLVSel, and uses that list's own current selection rather
    ''' than mCurrItem.
    ''' </summary>
    Private Sub mnuDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDel.Click
        Dim Res As MsgBoxResult

        If mUsersLVSel Then
            If lvUsers.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            ' With Option Compare Text, "admin" or "ADMIN" matches too, so the name is protected
            ' in any casing.
            If lvUsers.SelectedItems(0).Text = "Admin" Then
                MsgBox("You can't delete Admin user!", , "UserManager")
                Exit Sub
            End If
        Else
            If lvGroups.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            If lvGroups.SelectedItems(0).Text = "Admin" Then
                MsgBox("You can't delete Admin group!", , "UserManager")
                Exit Sub
            End If
        End If


        If mUsersLVSel Then
            Res = MsgBox("Do you want to delete selected user?", vbYesNo + vbQuestion, "UserManager")
        Else
            Res = MsgBox("Do you want to delete selected group?", vbYesNo + vbQuestion, "UserManager")
        End If

        If Res = vbYes Then

            If mUsersLVSel Then
                ' The item leaves the list only when the delete returns True, so a failed delete
                ' leaves the list as it was.
                If DeleteUser(CInt(lvUsers.SelectedItems(0).Tag)) Then lvUsers.Items.Remove(lvUsers.SelectedItems(0))
            Else
                If DeleteGroup(CInt(lvGroups.SelectedItems(0).Tag)) Then lvGroups.Items.Remove(lvGroups.SelectedItems(0))
            End If

            ' The deleted item was the selection, so Delete and Properties are disabled until a
            ' new item is selected; an item that is not deleted stays selected, with both.
            SetMenus(If(mUsersLVSel, lvUsers, lvGroups).SelectedItems.Count > 0)

        End If


    End Sub
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Close()
    End Sub
    Private Sub mnuOpt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpt.Click

    End Sub

#End Region

End Class
