Imports Launcher
Imports Microsoft.Win32

''' <summary>Start, sign-in, the module tree and menus, the File menu.</summary>
Public Class StartupTests
    Inherits UiTest

    Private Shared Function MenuTexts(ByVal main As frmMain, ByVal menu As ToolStripMenuItem) As String
        ' Separators are shown as "-", so a single string shows both item order and grouping.
        Return OnUi(main, Function() String.Join("|", menu.DropDownItems.Cast(Of ToolStripItem)().Select(Function(i) If(TypeOf i Is ToolStripSeparator, "-", i.Text))))
    End Function

    ''' <summary>
    ''' A new "Clerks" group with the given configuration right, plus one user whose password is
    ''' "pw" under salt "s". The group's id is returned, not the user's, so rights can be granted to
    ''' the group.
    ''' </summary>
    Private Shared Function AddUser(ByVal userName As String, ByVal groupRight As String) As Integer
        Dim group As Integer = AddRow(UsersDb, "tblGroups", New With {.GroupName = "Clerks", .GroupConfigurationRight = groupRight})
        AddRow(UsersDb, "tblUsers", New With {.GroupUCode = group, .UserName = userName, .UserFullName = "A Clerk", .Salt = "s", .Password = PasswordHelper.CreatePassword("pw", "s")})
        Return group
    End Function

    <Fact>
    Public Sub Start_RewritesConnections_LoadsFirstPreference_EmptiesTemp_AndShowsLauncher()
        ' Two rows share the name SystemTitle, and the title must use the first one, "First".
        Exec(UsersDb, "INSERT INTO tblPreferences (Name, Value) VALUES ('SystemTitle', 'First'), ('SystemTitle', 'Second')")
        ' A leftover file in the temp folder under the startup path must be gone after startup.
        Dim tempFile As String = Path.Combine(Application.StartupPath, "temp", "old.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(tempFile))
        File.WriteAllText(tempFile, "x")

        StartLauncher()
        LogIn("Admin", "admin")
        Dim main As frmMain = WaitForm(Of frmMain)()
        WaitUntil(Function() OnUi(main, Function() main.Text) = "RedKey [First] - Administrator", "the title")

        ' Both connection strings are rewritten at start, the data one with a workstation id and
        ' the users one with multiple active result sets.
        Assert.Contains("Workstation ID=", main.Conn.ConnectionString)
        Assert.Contains("MultipleActiveResultSets=True", main.ConnUsers.ConnectionString)
        Assert.False(File.Exists(tempFile))
    End Sub

    <Fact>
    Public Sub SignIn_Silently_WithConfiguredUser()
        SetSetting("UserName", "Admin")
        SetSetting("Password", "admin")
        StartLauncher()
        Dim main As frmMain = WaitForm(Of frmMain)()
        WaitUntil(Function() OnUi(main, Function() main.mnuFileDisconnect.Enabled), "the sign-in")
        Assert.Empty(OpenForms().OfType(Of frmLogin)())
        Assert.Equal("Admin", CommonRes.CurrentUser.UserName)
    End Sub

    <Fact>
    Public Sub SignIn_RefusesWrongPasswordUnknownUserAndEmptyName_CancelLeavesSignedOut()
        StartLauncher()
        ' Each refused attempt shows a message, and the login dialog must then be visible again
        ' for the next try.
        For Each attempt In {({"Admin", "wrong"}), ({"Nobody", "admin"}), ({"", ""})}
            LogIn(attempt(0), attempt(1))
            AnswerMessage()
            Assert.True(WaitForm(Of frmLogin)().Visible)
        Next
        Dim dialog As frmLogin = WaitForm(Of frmLogin)()
        Post(dialog, Sub() dialog.DialogResult = DialogResult.Cancel)
        ' Cancelling still opens the main window, but signed out, with only Connect enabled and an
        ' empty module tree.
        Dim main As frmMain = WaitForm(Of frmMain)()
        WaitUntil(Function() OpenForms().OfType(Of frmLogin)().All(Function(f) Not f.Visible), "the dialog to close")
        OnUi(main, Sub()
                       Assert.True(main.mnuFileConnect.Enabled)
                       Assert.False(main.mnuFileDisconnect.Enabled)
                       Assert.False(main.mnuFileLogDiffUser.Enabled)
                       Assert.Equal(0, main.tvModules.Nodes.Count)
                   End Sub)
        Assert.Null(CommonRes.CurrentUser)
    End Sub

    <Fact>
    Public Sub AfterSignIn_TreeFollowsRights_TitleFromCompany_AdminItems_LogInWritten()
        AddModule("PT", "Projects")
        ' The "N" right hides the People module.
        AddModule("HR", "People", "N")
        ' The group "Empty group" has right F, but its only child, Secret, has right N. With no
        ' visible child the group itself is hidden. JUMP_TO "GRP7" links it to children with
        ' GRP_SEQ "7".
        Dim hidden As Integer = AddRow(UsersDb, "APPMGR", New With {.MENU = "Empty group", .FUNCTION = "0", .MODULE = "G1", .SEQ_NUM = 2, .JUMP_TO = "GRP7"})
        Exec(UsersDb, "INSERT INTO tblGroups2Modules VALUES (1, @p0, 'F')", hidden)
        Dim inner As Integer = AddRow(UsersDb, "APPMGR", New With {.MENU = "Secret", .FUNCTION = "1", .MODULE = "SC", .GRP_SEQ = "7", .SEQ_NUM = 1})
        Exec(UsersDb, "INSERT INTO tblGroups2Modules VALUES (1, @p0, 'N')", inner)
        ' Finance and its child Ledger both have right R, so Finance shows with Ledger under it.
        Dim shown As Integer = AddRow(UsersDb, "APPMGR", New With {.MENU = "Finance", .FUNCTION = "0", .MODULE = "G2", .SEQ_NUM = 3, .JUMP_TO = "GRP8"})
        Exec(UsersDb, "INSERT INTO tblGroups2Modules VALUES (1, @p0, 'R')", shown)
        Dim ledger As Integer = AddRow(UsersDb, "APPMGR", New With {.MENU = "Ledger", .FUNCTION = "1", .MODULE = "GL", .GRP_SEQ = "8", .SEQ_NUM = 1})
        Exec(UsersDb, "INSERT INTO tblGroups2Modules VALUES (1, @p0, 'R')", ledger)
        Exec(DataDb, "UPDATE Company SET CompanyName = 'Acme'")

        Dim main As frmMain = StartSignedIn()

        OnUi(main, Sub()
                       Assert.Equal({"Projects", "Finance"}, main.tvModules.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
                       Assert.Equal("Ledger", main.tvModules.Nodes(1).Nodes(0).Text)
                       ' The bracketed part of the title comes from the Company table's name.
                       Assert.Equal("RedKey [Acme] - Administrator", main.Text)
                       Assert.True(main.mnuAdminUserManager.Available)
                   End Sub)
        ' Signing in writes exactly one LogIn row.
        Assert.Equal(1, CInt(Scalar(UsersDb, "SELECT COUNT(*) FROM tblAccessLog WHERE Action = 'LogIn'")))
    End Sub

    <Fact>
    Public Sub AdminItemsAndAtReports_HiddenOutsideTheAdminGroup()
        Dim group As Integer = AddUser("clerk", "N")
        Dim m As Integer = AddModule("PT", "Projects")
        Exec(UsersDb, "INSERT INTO tblGroups2Modules VALUES (@p0, @p1, 'F')", group, m)
        ' The clerk's group is granted both report items. The one whose name starts with "@" must
        ' still be hidden, because the clerk is outside the admin group.
        For Each menu In {"@Internal", "Sales"}
            Exec(UsersDb, "INSERT INTO tblGroups2Menus VALUES (@p0, @p1, 'Y')", group, AddItem("PT", "R", menu))
        Next
        StartLauncher()
        LogIn("clerk", "pw")
        Dim main As frmMain = WaitForm(Of frmMain)()
        WaitUntil(Function() OnUi(main, Function() main.mnuReport.Available), "the reports menu")
        Assert.Equal("Sales", MenuTexts(main, main.mnuReport))
        OnUi(main, Sub() Assert.False(main.mnuAdminUserManager.Available))
    End Sub

    <Fact>
    Public Sub SelectingModule_BuildsMenusFromRights_StatusShowsView_ContextMenuListsViews()
        Dim other As Integer = AddModule("XX", "Other")
        ' SEQ_NUM 0 makes the "Other" module sort first. Projects is then Nodes(1).
        Exec(UsersDb, "UPDATE APPMGR SET SEQ_NUM = 0 WHERE [COUNTER] = @p0", other)
        AddItem("XX", "E", "Other view", New With {.VIEWNAME = "ProjectTracking.Project"})
        AddModule("PT", "Projects")
        AddItem("PT", "E", "Edit projects", New With {.VIEWNAME = "ProjectTracking.Project"})
        AddItem("PT", "V", "See projects", New With {.VIEWNAME = "ProjectTracking.Project"})
        AddItem("PT", "V", "Not mine", New With {.VIEWNAME = "ProjectTracking.Project"})
        ' This removes the rights row of the last item added, "Not mine", so that item must not
        ' appear.
        Exec(UsersDb, "DELETE FROM tblGroups2Menus WHERE [COUNTER] = (SELECT MAX([COUNTER]) FROM APPMGR)")
        ' "Monthly" is an S item, shown as a submenu. "January" has the same MISC1 "M" and is
        ' listed under it.
        AddItem("PT", "R", "Monthly", New With {.MENU_TYPE = "S", .MISC1 = "M"})
        AddItem("PT", "R", "January", New With {.MISC1 = "M", .REPORT1 = "jan.rpt", .QUERY_DEF = "select 1"})
        AddItem("PT", "C", "Run")
        AddItem("PT", "P", "Post")
        AddItem("PT", "T", "Tool")

        Dim main As frmMain = StartSignedIn()
        OnUi(main, Sub() main.tvModules.SelectedNode = main.tvModules.Nodes(1))
        WaitUntil(Function() OnUi(main, Function() main.mnuTools.Available), "the module's menus")

        ' A separator divides the E items from the V items.
        Assert.Equal("Edit projects|-|See projects", MenuTexts(main, main.mnuSubMenu))
        Assert.Equal("Monthly", MenuTexts(main, main.mnuReport))
        OnUi(main, Sub()
                       Dim monthly As ToolStripMenuItem = CType(main.mnuReport.DropDownItems(0), ToolStripMenuItem)
                       Assert.Equal("January", monthly.DropDownItems(0).Text)
                       Assert.True(main.mnuProgram.Available AndAlso main.mnuPosting.Available)
                       ' ToolStripItem's protected OnMouseHover is called through reflection, and
                       ' the status bar must then describe the hovered report.
                       GetType(ToolStripItem).GetMethod("OnMouseHover", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(monthly.DropDownItems(0), {EventArgs.Empty})
                       Assert.Equal("report: jan.rpt, query:select 1", main.ToolStripStatusLabel1.Text)
                       ' Selecting the other module first shows that the right click below uses
                       ' the clicked node, not the selected one.
                       main.tvModules.SelectedNode = main.tvModules.Nodes(0)
                   End Sub)
        ' A right click on another module's node lists that module's views.
        XClick(main.tvModules, OnUi(main, Function() main.tvModules.Nodes(1).Bounds.Location + New Size(5, 5)), 3)
        ' The right click is sent to the Projects node's bounds. The menu must list Projects'
        ' views, with "Not mine" still left out.
        WaitUntil(Function() OnUi(main, Function() main.ContextMenu1.Visible), "the context menu")
        Assert.Equal({"Edit projects", "See projects"}, OnUi(main, Function() main.ContextMenu1.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToArray()))
        OnUi(main, Sub() main.ContextMenu1.Close())
    End Sub

    <Fact>
    Public Sub FileMenu_DisconnectConnectDifferentUserExit_AndWindowComesBack()
        Dim groupCounter As Integer = AddRow(UsersDb, "APPMGR", New With {.MENU = "Finance", .FUNCTION = "0", .MODULE = "G2", .SEQ_NUM = 3, .JUMP_TO = "GRP8"})
        Exec(UsersDb, "INSERT INTO tblGroups2Modules VALUES (1, @p0, 'R')", groupCounter)
        ' A Finance group with a Ledger child gives the tree exactly one node after signing in
        ' again.
        Exec(UsersDb, "INSERT INTO tblGroups2Modules VALUES (1, @p0, 'R')", AddRow(UsersDb, "APPMGR", New With {.MENU = "Ledger", .FUNCTION = "1", .MODULE = "GL", .GRP_SEQ = "8"}))
        AddUser("Bob", "N")
        Dim main As frmMain = StartSignedIn()

        Click(main, main.mnuFileDisconnect)
        ' Disconnecting writes one LogOut row.
        WaitUntil(Function() CInt(Scalar(UsersDb, "SELECT COUNT(*) FROM tblAccessLog WHERE Action = 'LogOut'")) = 1, "LogOut in the log")
        OnUi(main, Sub() Assert.True(main.mnuFileConnect.Enabled))

        Click(main, main.mnuFileConnect)
        LogIn("Admin", "admin")
        WaitUntil(Function() OnUi(main, Function() main.mnuFileDisconnect.Enabled AndAlso main.tvModules.Nodes.Count = 1), "the new sign-in")

        Dim other As New Form With {.Text = "Other window"}
        OnUi(main, Sub() other.Show())
        ' The extra window is registered in ActiveForms under the key "frmOther.1". From then on,
        ' disconnecting asks first and can be declined with No.
        CommonRes.ActiveForms.Forms.Add(other, "frmOther.1")
        Click(main, main.mnuFileDisconnect)
        AnswerMessage(DialogResult.No)
        OnUi(main, Sub() Assert.True(main.mnuFileDisconnect.Enabled))

        ' Declined, the old user stays signed in; the logout written is the old user's.
        Click(main, main.mnuFileLogDiffUser)
        LogIn("Bob", "pw")
        ' Declining the switch to Bob keeps Admin signed in.
        AnswerMessage(DialogResult.No)
        Assert.Equal("Admin", CommonRes.CurrentUser.UserName)
        Click(main, main.mnuFileLogDiffUser)
        LogIn("Admin", "admin")
        ' Accepting closes the other window and writes a LogOut for Admin. Together with the first
        ' disconnect, that makes two Admin rows.
        AnswerMessage(DialogResult.Yes)
        WaitUntil(Function() other.IsDisposed, "the other window to close")
        Assert.Equal("Admin|Admin", String.Join("|", Rows(UsersDb, "SELECT UserName FROM tblAccessLog WHERE Action = 'LogOut'").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))

        OnUi(main, Sub()
                       ' The expanded node and the window bounds set here must be restored at the
                       ' next start after exiting.
                       main.tvModules.Nodes(0).Expand()
                       main.WindowState = FormWindowState.Normal
                       main.SetBounds(40, 50, 640, 480)
                   End Sub)
        Click(main, main.mnuFileExit)
        Assert.True(UiEnded())
        ' Exiting writes exactly one Exit row.
        Assert.Equal(1, CInt(Scalar(UsersDb, "SELECT COUNT(*) FROM tblAccessLog WHERE Action = 'Exit'")))

        main = StartSignedIn()
        OnUi(main, Sub()
                       Assert.Equal(New Rectangle(40, 50, 640, 480), main.Bounds)
                       Assert.True(main.tvModules.Nodes(0).IsExpanded)
                   End Sub)
    End Sub

    <Fact>
    Public Sub Fonts_GrowByGlobalPlusLocalIncrease()
        Dim plain As Single
        ' A fresh, unsigned main window gives the menu font size with no increase applied.
        Using unchanged As New frmMain()
            plain = unchanged.MainMenu.Font.Size
        End Using
        Exec(UsersDb, "INSERT INTO tblPreferences (Name, Value) VALUES ('GlobalFontSizeIncrease', '1.5')")
        Registry.CurrentUser.CreateSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences").SetValue("LocalFontSizeIncrease", "0.5")
        Dim main As frmMain = StartSignedIn()
        ' The global 1.5 plus the local 0.5 add 2 points to that size.
        OnUi(main, Sub() Assert.Equal(plain + 2, main.MainMenu.Font.Size))
    End Sub

    <Fact>
    Public Sub OneRunningInstance_EndsASecondCopyAfterItsMessage()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences")
            key.SetValue("OneRunningInstance", True)
        End Using
        Dim first As Process = StartCopy()
        Dim second As Process = Nothing
        Try
            ' The first copy is waited for until its window, titled exactly with the program's
            ' name, is visible.
            WaitUntil(Function() RunTool("xdotool", "search --onlyvisible --name ^RedKey$") <> "", "the first copy's window")
            second = StartCopy()
            ' The second copy shows a message window titled "OK" and does not exit until it is
            ' answered.
            WaitUntil(Function() RunTool("xdotool", "search --onlyvisible --name ^OK$") <> "", "the second copy's message")
            Assert.False(second.HasExited)
            ' Return pressed on that window must make the second copy exit within 20 seconds,
            ' while the first keeps running.
            RunTool("xdotool", "search --onlyvisible --name ^OK$ windowfocus key Return")
            Assert.True(second.WaitForExit(20000))
            Assert.False(first.HasExited)
        Finally
            ' Copies still running at the end are killed, even after a failed assert.
            For Each copy As Process In {first, second}
                If copy IsNot Nothing AndAlso Not copy.HasExited Then copy.Kill()
            Next
        End Try
    End Sub

    ''' <summary>Starts a copy of the program as the start command does: bin/Launcher, the Mono
    ''' runtime under the program's name, runs Launcher.exe with bin's App.config.</summary>
    Private Shared Function StartCopy() As Process
        Dim bin As String = Path.Combine(RepoRoot, "bin")
        ' Runs bin's Launcher with Launcher.exe as its argument, with bin as the working
        ' directory, so bin's App.config is used.
        Return Process.Start(New ProcessStartInfo(Path.Combine(bin, "Launcher"), "Launcher.exe") With {.WorkingDirectory = bin, .UseShellExecute = False})
    End Function
End Class
