Imports System.Reflection
Imports Launcher

''' <summary>The Admin and Help menus: user manager and rights, passwords, preferences,
''' global preferences, system tables, slide show, error log switch, about and help.</summary>
Public Class AdminTests
    Inherits UiTest

    ''' <summary>Waits for the form once its Load has run (done tells by what Load leaves).</summary>
    Private Shared Function Loaded(Of T As Form)(ByVal done As Func(Of T, Boolean)) As T
        ' The predicate runs through OnUi on the form itself, so it reads control state that Load
        ' has just set; WaitForm keeps waiting until a form of type T makes it true.
        Return WaitForm(Of T)(Function(f) OnUi(f, Function() done(f)))
    End Function

    ''' <summary>Answers the password re-check once it shows (empty, as every showing starts).</summary>
    Private Shared Sub EnterPassword(ByVal password As String)
        ' The dialog is taken only once its box is empty, so the answer cannot be typed before
        ' Load has cleared it; after a wrong answer it shows again emptied, and the same wait
        ' holds.
        Dim dlg As frmItemPassword = Loaded(Of frmItemPassword)(Function(f) f.txtPassword.Text = "")
        ' The OK click is posted rather than awaited, because its handler may open the next window
        ' (the user manager or the system editor) before it returns.
        Post(dlg, Sub()
                      dlg.txtPassword.Text = password
                      dlg.btnOK.PerformClick()
                  End Sub)
    End Sub

    ''' <summary>Types the text into the box and leaves it, so its data binding takes the value.</summary>
    Private Shared Sub TypeText(ByVal box As TextBox, ByVal text As String)
        OnUi(box, Sub() box.Text = text)
        ' Setting Text alone does not push the value through the binding; the Validating step
        ' does. Raise posts it, so it runs after the text is set.
        Raise(box, "OnValidating", New ComponentModel.CancelEventArgs())
    End Sub

    Private Shared Function WaitProp() As frmUsersProp
        ' The picture is assigned during frmUsersProp's Load, so a non-empty image marks a
        ' properties window ready for input; every test that opens one waits on it.
        Return Loaded(Of frmUsersProp)(Function(f) f.PictureBox1.Image IsNot Nothing)
    End Function

    Private Shared Function OpenUserManager(ByVal main As frmMain) As frmUsers
        Click(main, main.mnuAdminUserManager)
        EnterPassword("admin")
        ' The Admin group is in the groups list in every test here, so a count above zero means
        ' the list has been filled.
        Return Loaded(Of frmUsers)(Function(f) f.lvGroups.Items.Count > 0)
    End Function

    Private Shared Function Names(ByVal lv As ListView) As String
        ' Item texts are joined with "|" in list order (for example "Admin|Clerk"), so the
        ' assertions check the order as well as the names.
        Return OnUi(lv, Function() String.Join("|", lv.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text)))
    End Function

    ''' <summary>Selects the list entry as a click does.</summary>
    Private Shared Sub SelectItem(ByVal lv As ListView, ByVal text As String)
        ' The match is on the exact text, and First throws when no item has it; setting Selected
        ' gives the item that mnuDel and mnuProp act on.
        OnUi(lv, Sub() lv.Items.Cast(Of ListViewItem)().First(Function(i) i.Text = text).Selected = True)
    End Sub

    ''' <summary>Raises a control's protected On... method, as the user's key, click or choice does;
    ''' posted, for it may open a modal window (later calls on the form run after it).</summary>
    Private Shared Sub Raise(ByVal ctl As Control, ByVal method As String, ByVal e As EventArgs)
        ' The protected On... method is found by name on the control's runtime type, and e is
        ' passed as its only argument; the whole call runs inside the posted action.
        Post(ctl, Sub() ctl.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, {e}))
    End Sub

    ''' <summary>Makes opening the user database connection fail, with a sign-in that the server
    ''' refuses; False makes it work again.</summary>
    Private Shared Sub OpenFails(ByVal main As frmMain, ByVal fails As Boolean)
        ' Both calls start again from the UsersDb string, so OpenFails(main, False) undoes an
        ' earlier True by rebuilding the string without the changed user.
        Dim cs As New SqlClient.SqlConnectionStringBuilder(ConnectionString(UsersDb)) With {.MultipleActiveResultSets = True}
        ' The server refuses this sign-in name, so the next open of ConnUsers fails; the tests
        ' then expect a message that contains "Login failed".
        If fails Then cs.UserID = "nobody"
        ' The new string goes onto the launcher's own connection object, so launcher code opening
        ' ConnUsers after this uses it.
        OnUi(main, Sub() main.ConnUsers.ConnectionString = cs.ToString())
    End Sub

    Private Shared Function UsersLog() As String
        ' Rows come in LogID order as "UserName,GroupName,Action,Details", with DBNull written as
        ' "-". A group entry therefore reads like "-,Clerks,AddGroup,Projects:X;Staff:N", and
        ' entries are joined with "|".
        Return String.Join("|", Rows(UsersDb, "SELECT UserName, GroupName, Action, Details FROM tblUsersLog ORDER BY LogID").Rows.Cast(Of DataRow)().
                           Select(Function(r) String.Join(",", r.ItemArray.Select(Function(v) If(IsDBNull(v), "-", CStr(v))))))
    End Function

    Private Shared Function AddUser(ByVal userName As String, ByVal password As String) As Integer
        ' The user goes into group 1 with the fixed salt "s1", hashed by
        ' PasswordHelper.CreatePassword so CheckPassword can verify it later. The value AddRow
        ' returns is used as the user's UserUCode in the link-table inserts.
        Return AddRow(UsersDb, "tblUsers", New With {.GroupUCode = 1, .UserName = userName, .UserFullName = userName, .EmployeeID = 1, .Salt = "s1", .Password = PasswordHelper.CreatePassword(password, "s1")})
    End Function

    ''' <summary>Through X as a user does: clicks the editor's New, then the column's cell of the new
    ''' row, and types the text (a tab moves to the next cell); returns once the grid shows it all.</summary>
    Private Shared Sub TypeNewRow(ByVal editor As frmSystem, ByVal column As String, ByVal text As String)
        Dim grid As DataGridView = editor.grdData
        ' The new row's index is the table's row count before New is clicked: two existing rows
        ' put the new one at index 2.
        Dim row As Integer = OnUi(grid, Function() editor.tblData.Rows.Count)
        ' The click is a real pointer event 5 pixels inside the button's corner, so the editor
        ' handles it as it would a user's.
        XClick(editor.btnNew, New Point(5, 5))
        ' The cell rectangle cannot be read until the grid has a row at the new index.
        WaitUntil(Function() OnUi(grid, Function() grid.Rows.Count > row), "the new row")
        ' False keeps the cell's full rectangle, not cut to its visible part; the click goes 5
        ' pixels inside its top-left corner.
        Dim cell As Rectangle = OnUi(grid, Function() grid.GetCellDisplayRectangle(grid.Columns(column).Index, row, False))
        XClick(grid, New Point(cell.X + 5, cell.Y + 5))
        ' The text, tabs included, goes to the focused cell as keystrokes 20 ms apart, so each tab
        ' moves the edit to the next column.
        RunTool("xdotool", $"type --delay 20 ""{text}""")
        Dim parts() As String = text.Split(ControlChars.Tab)
        ' Typing is done when the current cell sits one column per tab right of the start and
        ' shows the last part. "Ledger", tab, tab, "E", tab, "FI" has three tabs, so the test
        ' waits for MENU's index + 3 showing "FI"; a trailing tab leaves an empty last part.
        WaitUntil(Function() OnUi(grid, Function() grid.CurrentCell.ColumnIndex = grid.Columns(column).Index + parts.Length - 1 AndAlso CStr(grid.CurrentCell.EditedFormattedValue) = parts.Last()), "the typed row")
    End Sub

    <Fact>
    Public Sub UserManager_RechecksPassword_WrongAsksAgain_CancelOpensNothing_ListsUsersAndGroups_SavesWithoutMenus_ExitCloses()
        Dim main As frmMain = StartSignedIn()
        Click(main, main.mnuAdminUserManager)
        EnterPassword("wrong")
        ' Read without Invoke: the dialog hides and shows again, emptied, in between.
        Dim dlg As frmItemPassword = OpenForms().OfType(Of frmItemPassword)().Single()
        ' A wrong answer must bring the same dialog back, visible and emptied, not open the user
        ' manager.
        WaitUntil(Function() dlg.Visible AndAlso dlg.txtPassword.Text = "", "the question again")
        ' Setting DialogResult on the modal dialog closes it as Cancel does.
        Post(dlg, Sub() dlg.DialogResult = DialogResult.Cancel)
        WaitUntil(Function() Not dlg.Visible, "the re-check to close")
        ' A cancelled re-check must leave no user manager open.
        Assert.Empty(OpenForms().OfType(Of frmUsers)())

        Dim users As frmUsers = OpenUserManager(main)
        Assert.Equal("Admin", Names(users.lvUsers))
        Assert.Equal("Admin", Names(users.lvGroups))
        ' No APPMGR rows: the group's rights tree has no menus, and it saves all the same.
        Post(users, Sub() users.mnuNewGrp.PerformClick())
        ' The new group's properties are saved with their defaults; the list then has to show "New
        ' Group" after Admin.
        Click(WaitProp().btnOK)
        WaitUntil(Function() Names(users.lvGroups) = "Admin|New Group", "the new group")
        ' Exit must dispose the manager, not only hide it.
        Post(users, Sub() users.mnuExit.PerformClick())
        WaitUntil(Function() users.IsDisposed, "the manager to close")
    End Sub

    <Fact>
    Public Sub NewUser_DefaultsAndClickedMenu_SavedWithOneLogEntry_ListShowsIt()
        AddModule("PT", "Projects")
        Dim tasks As Integer = AddItem("PT", "V", "Tasks")
        ' A row left under the key that the new user gets: the first save fails after its user row.
        Exec(UsersDb, "INSERT INTO tblUsers2Menus VALUES (2, @p0, 'N')", tasks)
        Dim main As frmMain = StartSignedIn()
        Dim users As frmUsers = OpenUserManager(main)
        Post(users, Sub() users.mnuNewUser.PerformClick())
        Dim prop As frmUsersProp = WaitProp()
        OnUi(prop, Sub()
                       Assert.Equal("New User", prop.txtName.Text)
                       Assert.Equal("Admin", prop.drdGroup.Text)
                   End Sub)
        TypeText(prop.txtName, "Clerk")
        OnUi(prop, Sub()
                       prop.tbcProperties.SelectedTab = prop.tabConf
                       ' A click on the menu's picture selects it: allowed.
                       prop.tvModules.SelectedNode = prop.tvModules.Nodes(0).Nodes(0).Nodes(0).Nodes(0)
                   End Sub)
        Click(prop.btnApply)
        ' Dismisses the error from the failed Apply. The user row was written before the clash
        ' with the planted link row.
        AnswerMessage()
        ' Clearing the planted row lets the OK save insert the link rows; the test expects one
        ' user row and one log entry afterwards.
        Exec(UsersDb, "DELETE FROM tblUsers2Menus")
        Click(prop.btnOK)
        WaitUntil(Function() Names(users.lvUsers) = "Admin|Clerk", "the new user in the list")

        Dim user As DataRow = Rows(UsersDb, "SELECT * FROM tblUsers WHERE UserName = 'Clerk'").Rows(0)
        Assert.Equal(1, user("GroupUCode"))
        ' A new user keeps the empty default password, so CheckPassword accepts "" with the stored
        ' salt.
        Assert.True(PasswordHelper.CheckPassword(user("Password"), user("Salt"), ""))
        ' The Tasks menu selected in the tree is saved as "Y" for the new user.
        Assert.Equal("Y", Scalar(UsersDb, "SELECT MenuAllowed FROM tblUsers2Menus WHERE UserUCode = @p0 AND [COUNTER] = @p1", user("UserUCode"), tasks))
        ' Only one AddUser entry is in the log after the failed Apply and the save that followed
        ' it.
        Assert.Equal("Clerk,-,AddUser,Admin", UsersLog())
    End Sub

    <Fact>
    Public Sub GroupRights_ClicksSpaceCategoryOptionsReadOnly_SavedAsTheTreeShows()
        Dim projects As Integer = AddModule("PT", "Projects")
        Dim tasks As Integer = AddItem("PT", "V", "Tasks")
        Dim hours As Integer = AddItem("PT", "V", "Hours")
        AddModule("HR", "Staff")
        Dim main As frmMain = StartSignedIn()
        Dim users As frmUsers = OpenUserManager(main)
        Post(users, Sub() users.mnuNewGrp.PerformClick())
        Dim prop As frmUsersProp = WaitProp()
        Dim tv As TreeView = prop.tvModules
        ' Root, then the Projects module, then its V category.
        Dim view As TreeNode = OnUi(prop, Function() tv.Nodes(0).Nodes(0).Nodes(0))
        ' The category's children come as Hours, then Tasks, though Tasks was added first.
        Dim hoursNode As TreeNode = OnUi(prop, Function() view.Nodes(0))
        Dim tasksNode As TreeNode = OnUi(prop, Function() view.Nodes(1))
        TypeText(prop.txtGroup, "Clerks")
        OnUi(prop, Sub()
                       prop.tbcProperties.SelectedTab = prop.tabConf
                       tv.SelectedNode = tasksNode
                       ' The image indexes before any change: 6 on the item and 7 on its category.
                       Assert.Equal(6, tasksNode.ImageIndex)
                       Assert.Equal(7, view.ImageIndex)
                   End Sub)
        ' Space on the selected Tasks node is expected to change both Tasks and its category to
        ' index 5.
        Raise(tv, "OnKeyUp", New KeyEventArgs(Keys.Space))
        OnUi(prop, Sub()
                       Assert.Equal(5, tasksNode.ImageIndex)
                       Assert.Equal(5, view.ImageIndex)
                       tv.SelectedNode = view
                       ' With the category selected, the test expects both of its items at index
                       ' 6.
                       Assert.Equal(6, hoursNode.ImageIndex)
                       Assert.Equal(6, tasksNode.ImageIndex)
                       ' The module node is selected so that the Update and Delete boxes apply to
                       ' Projects; together they are saved as the module right "X".
                       tv.SelectedNode = view.Parent
                   End Sub)
        Raise(prop.chkUpd, "OnClick", EventArgs.Empty)
        Raise(prop.chkDel, "OnClick", EventArgs.Empty)
        OnUi(prop, Sub() tv.SelectedNode = hoursNode)
        Raise(tv, "OnKeyUp", New KeyEventArgs(Keys.Space))
        ' Selecting Hours and pressing space still leaves it at index 6.
        Assert.Equal(6, OnUi(prop, Function() hoursNode.ImageIndex))
        ' Under Mono a NodeFont set on every draw repainted the tree without end, and no menu opened.
        Dim draws As Integer
        ' The handler counts every DrawNode on the UI thread; the test thread reads the count
        ' later.
        OnUi(prop, Sub() AddHandler tv.DrawNode, Sub() draws += 1)
        Threading.Thread.Sleep(1000)
        Dim settled As Integer = draws
        Threading.Thread.Sleep(1000)
        ' Equal counts one second apart mean the tree has stopped repainting.
        Assert.Equal(settled, draws)
        ' Clicked twice, then left by the arrow key: the boxes show the options of the menu above.
        Dim staff As TreeNode = OnUi(prop, Function() tv.Nodes(0).Nodes(1))
        Dim box As Rectangle = OnUi(prop, Function() staff.Bounds)
        ' The click lands 5 pixels in from the node's left edge, at half its height.
        XClick(tv, New Point(box.X + 5, box.Y + box.Height \ 2))
        WaitUntil(Function() OnUi(prop, Function() staff.IsSelected), "the module to be selected")
        XClick(tv, New Point(box.X + 5, box.Y + box.Height \ 2))
        ' The arrow key leaves Staff for the node above it.
        RunTool("xdotool", "key Up")
        WaitUntil(Function() OnUi(prop, Function() Not staff.IsSelected), "the menu above")
        Assert.True(OnUi(prop, Function() prop.chkUpd.Checked))
        box = OnUi(prop, Function() tasksNode.Bounds)
        ' X button 3 is the right button, so this opens the tree's context menu on Tasks.
        XClick(tv, New Point(box.X + 5, box.Y + box.Height \ 2), 3)
        WaitUntil(Function() OnUi(prop, Function() prop.cmsToMenus.Visible), "the Read only menu")
        box = OnUi(prop, Function() prop.mnuReadOnly.Bounds)
        ' The click lands 20 pixels into the Read only entry, at half its height.
        XClick(prop.cmsToMenus, New Point(box.X + 20, box.Y + box.Height \ 2))
        ' An italic node font is how the tree shows a read-only menu.
        WaitUntil(Function() OnUi(prop, Function() tasksNode.NodeFont IsNot Nothing AndAlso tasksNode.NodeFont.Italic), "the read-only menu in italics")
        Click(prop.btnOK)
        WaitUntil(Function() Names(users.lvGroups) = "Admin|Clerks", "the new group in the list")

        Dim group As Integer = CInt(Scalar(UsersDb, "SELECT GroupUCode FROM tblGroups WHERE GroupName = 'Clerks'"))
        Dim menus As String = String.Join("|", Rows(UsersDb, "SELECT [COUNTER], MenuAllowed FROM tblGroups2Menus WHERE GroupUCode = @p0 ORDER BY [COUNTER]", group).Rows.Cast(Of DataRow)().Select(Function(r) $"{r(0)}{r(1)}"))
        ' Each link row is written as its COUNTER followed by MenuAllowed, ordered by COUNTER:
        ' Tasks read-only ("R"), Hours allowed ("Y").
        Assert.Equal($"{tasks}R|{hours}Y", menus)
        ' Update and Delete chosen on the module node are stored together as the right "X".
        Assert.Equal("X", Scalar(UsersDb, "SELECT Rights FROM tblGroups2Modules WHERE GroupUCode = @p0 AND [COUNTER] = @p1", group, projects))
        ' A new group is saved without the configuration right.
        Assert.Equal("N", Scalar(UsersDb, "SELECT GroupConfigurationRight FROM tblGroups WHERE GroupUCode = @p0", group))
        ' The group entry has no user name, and its details list each module as Name:Right, joined
        ' with ";".
        Assert.Equal("-,Clerks,AddGroup,Projects:X;Staff:N", UsersLog())
    End Sub

    <Fact>
    Public Sub NewGroup_SchemeOfOtherGroup_AdminScheme_ApplyThenOK_InsertsOnceThenUpdates()
        Dim projects As Integer = AddModule("PT", "Projects")
        Dim tasks As Integer = AddItem("PT", "V", "Tasks")
        Dim clerks As Integer = AddRow(UsersDb, "tblGroups", New With {.GroupName = "Clerks", .GroupConfigurationRight = "N"})
        ' Clerks gets module right "R" on Projects and "Y" on Tasks, so its scheme differs from
        ' Admin's.
        Exec(UsersDb, "INSERT INTO tblGroups2Modules VALUES (@p0, @p1, 'R'); INSERT INTO tblGroups2Menus VALUES (@p0, @p2, 'Y')", clerks, projects, tasks)
        Dim main As frmMain = StartSignedIn()
        Dim users As frmUsers = OpenUserManager(main)
        Post(users, Sub() users.mnuNewGrp.PerformClick())
        Dim prop As frmUsersProp = WaitProp()
        TypeText(prop.txtGroup, "Leads")
        ' SelectionChangeCommitted is raised by hand because setting SelectedIndex in code does
        ' not raise it; the form loads the scheme only on that event.
        Dim choose = Sub(scheme As String)
                         OnUi(prop, Sub()
                                        prop.tbcProperties.SelectedTab = prop.tabConf
                                        prop.drdSchemes.SelectedIndex = prop.drdSchemes.FindStringExact(scheme)
                                    End Sub)
                         Raise(prop.drdSchemes, "OnSelectionChangeCommitted", EventArgs.Empty)
                     End Sub
        For Each scheme As String In {"Clerks", "Admin"}
            choose(scheme)
            If scheme = "Clerks" Then
                OnUi(prop, Sub()
                               prop.tvModules.SelectedNode = prop.tvModules.Nodes(0).Nodes(0)
                               ' After the Clerks scheme, Tasks is expected at index 6 and the
                               ' Read box checked on the Projects node.
                               Assert.Equal(6, prop.tvModules.Nodes(0).Nodes(0).Nodes(0).Nodes(0).ImageIndex)
                               Assert.True(prop.chkRead.Checked)
                           End Sub)
            End If
        Next
        Click(prop.btnApply)
        ' The first Apply inserts the group; the wait makes sure it has finished before the
        ' connection is broken.
        WaitUntil(Function() UsersLog() <> "", "the first save")
        OpenFails(main, True)
        Click(prop.btnApply)
        ' With the sign-in refused, the second Apply must report the failure rather than lose it.
        Assert.Contains("Login failed", AnswerMessage())
        OpenFails(main, False)
        ' The OK save after the connection works again is logged as GroupRights, not as a second
        ' AddGroup.
        Click(prop.btnOK)
        WaitUntil(Function() Names(users.lvGroups) = "Admin|Clerks|Leads", "the group in the list")

        Assert.Equal("-,Leads,AddGroup,Projects:F|-,Leads,GroupRights,Projects:F", UsersLog())
        ' One Projects row among groups created after Clerks means the repeated saves updated the
        ' row instead of inserting it again.
        Assert.Equal(1, CInt(Scalar(UsersDb, "SELECT COUNT(*) FROM tblGroups2Modules WHERE [COUNTER] = @p0 AND GroupUCode > @p1", projects, clerks)))

        ' The Admin group, which has its rows, keeps them: they are updated.
        SelectItem(users.lvGroups, "Admin")
        Raise(users.lvGroups, "OnItemActivate", EventArgs.Empty)
        ' Waiting for txtGroup "Admin" means a form still showing Leads cannot satisfy the wait.
        prop = Loaded(Of frmUsersProp)(Function(f) f.txtGroup.Text = "Admin" AndAlso f.PictureBox1.Image IsNot Nothing)
        choose("Admin")
        Click(prop.btnOK)
        ' Admin already has link rows, and the save is logged as GroupRights.
        WaitUntil(Function() UsersLog().EndsWith("|-,Admin,GroupRights,Projects:F"), "the Admin group's save")
    End Sub

    <Fact>
    Public Sub Properties_DoubleClickAndMenu_OpenSelectedUser_LogRightsOrGroupChange()
        Dim clerks As Integer = AddRow(UsersDb, "tblGroups", New With {.GroupName = "Clerks", .GroupConfigurationRight = "N"})
        AddModule("PT", "Projects")
        Dim tasks As Integer = AddItem("PT", "V", "Tasks")
        Dim bob As Integer = AddUser("Bob", "old")
        ' Bob starts with Tasks not allowed ("N").
        Exec(UsersDb, "INSERT INTO tblUsers2Menus VALUES (@p0, @p1, 'N')", bob, tasks)
        Dim main As frmMain = StartSignedIn()
        Dim users As frmUsers = OpenUserManager(main)
        SelectItem(users.lvUsers, "Bob")
        ' Activating the selected item is what a double-click does.
        Raise(users.lvUsers, "OnItemActivate", EventArgs.Empty)
        Dim prop As frmUsersProp = WaitProp()
        OnUi(prop, Sub()
                       Assert.Equal("Bob", prop.txtName.Text)
                       prop.tbcProperties.SelectedTab = prop.tabConf
                       prop.tvModules.SelectedNode = prop.tvModules.Nodes(0).Nodes(0).Nodes(0).Nodes(0)
                   End Sub)
        Click(prop.btnOK)
        ' The save is done once the log has an entry and the window has closed.
        WaitUntil(Function() UsersLog() <> "" AndAlso Not prop.Visible, "the first save")
        ' Selecting the item in the tree turned Bob's "N" into "Y".
        Assert.Equal("Y", Scalar(UsersDb, "SELECT MenuAllowed FROM tblUsers2Menus WHERE UserUCode = @p0", bob))

        ' The menu command opens the selected user, still Bob.
        Post(users, Sub() users.mnuProp.PerformClick())
        Dim first As frmUsersProp = prop
        ' The earlier window is excluded, so the wait takes the newly opened one.
        prop = Loaded(Of frmUsersProp)(Function(f) f IsNot first AndAlso f.PictureBox1.Image IsNot Nothing)
        OnUi(prop, Sub()
                       ' Index 1 is Clerks; the assertion on GroupUCode below checks this.
                       prop.drdGroup.SelectedIndex = 1
                       prop.tbcProperties.SelectedTab = prop.tabChgPwd
                   End Sub)
        Click(prop.btnChgPwd)
        Dim chg As frmChgPassword = WaitForm(Of frmChgPassword)()
        OnUi(chg, Sub()
                      chg.txtNewPwd.Text = "new"
                      chg.txtConfirmPwd.Text = "new"
                  End Sub)
        Click(chg.btnOK)
        WaitUntil(Function() Not chg.Visible, "the password dialog to close")
        Click(prop.btnOK)
        WaitUntil(Function() UsersLog().Contains("|"), "the second save")

        Dim user As DataRow = Rows(UsersDb, "SELECT * FROM tblUsers WHERE UserName = 'Bob'").Rows(0)
        Assert.Equal(clerks, user("GroupUCode"))
        ' The new password is hashed with Bob's existing salt "s1".
        Assert.True(PasswordHelper.CheckPassword(user("Password"), "s1", "new"))
        ' The second save logs only the group change, and only once.
        Assert.Equal("Bob,-,UserRights,Admin|Bob,-,UserGroup,Clerks", UsersLog())
    End Sub

    <Fact>
    Public Sub Delete_RefusesAdmin_AsksFirst_RemovesUserWithLinks()
        Dim counter As Integer = AddModule("PT", "Projects")
        Dim bob As Integer = AddUser("Bob", "pw")
        AddRow(UsersDb, "tblGroups", New With {.GroupName = "Clerks", .GroupConfigurationRight = "N"})
        Exec(UsersDb, "INSERT INTO tblUsers2Modules VALUES (@p0, @p1, 'F'); INSERT INTO tblUsers2Menus VALUES (@p0, @p1, 'Y')", bob, counter)
        Dim main As frmMain = StartSignedIn()
        Dim users As frmUsers = OpenUserManager(main)
        SelectItem(users.lvUsers, "Admin")
        Post(users, Sub() users.mnuDel.PerformClick())
        ' The Admin user and the Admin group are refused before any confirmation is asked.
        Assert.Equal("You can't delete Admin user!", AnswerMessage())
        SelectItem(users.lvGroups, "Admin")
        Post(users, Sub() users.mnuDel.PerformClick())
        Assert.Equal("You can't delete Admin group!", AnswerMessage())
        OpenFails(main, True)
        For Each item As String In {"Clerks", "Bob"}
            ' Clerks comes from the groups list and Bob from the users list; each asks "Yes" first
            ' and then reports the failed connection.
            SelectItem(If(item = "Bob", users.lvUsers, users.lvGroups), item)
            Post(users, Sub() users.mnuDel.PerformClick())
            AnswerMessage(DialogResult.Yes)
            Assert.Contains("Login failed", AnswerMessage())
        Next
        OpenFails(main, False)
        ' After the failures both lists are unchanged.
        Assert.Equal("Admin|Clerks", Names(users.lvGroups))

        SelectItem(users.lvUsers, "Bob")
        Post(users, Sub() users.mnuDel.PerformClick())
        ' Answering No keeps Bob.
        AnswerMessage(DialogResult.No)
        Assert.Equal("Admin|Bob", Names(users.lvUsers))
        ' Bob is still selected, so Delete asks again.
        Post(users, Sub() users.mnuDel.PerformClick())
        AnswerMessage(DialogResult.Yes)
        WaitUntil(Function() Names(users.lvUsers) = "Admin", "the user to leave the list")
        ' The three counts add to zero only if the user row and both of its link-table rows are
        ' gone.
        Assert.Equal(0, CInt(Scalar(UsersDb, "SELECT (SELECT COUNT(*) FROM tblUsers WHERE UserUCode = @p0) + (SELECT COUNT(*) FROM tblUsers2Menus WHERE UserUCode = @p0) + (SELECT COUNT(*) FROM tblUsers2Modules WHERE UserUCode = @p0)", bob)))
    End Sub

    <Fact>
    Public Sub ChangePassword_ConfirmationMustMatch_ThenOnlyTheNewOneSignsIn()
        Dim main As frmMain = StartSignedIn()
        Click(main, main.mnuAdminChangePWD)
        Dim chg As frmChgPassword = WaitForm(Of frmChgPassword)()
        OnUi(chg, Sub()
                      chg.txtNewPwd.Text = "secret"
                      chg.txtConfirmPwd.Text = "secrets"
                  End Sub)
        Click(chg.btnOK)
        ' A mismatch is refused with a message, and the stored password is left as it was.
        Assert.Equal("The new password and its confirmation do not match.", AnswerMessage())
        ' Admin's stored hash still verifies "admin" with the fixed salt passed here.
        Assert.True(PasswordHelper.CheckPassword(Scalar(UsersDb, "SELECT Password FROM tblUsers WHERE UserName = 'Admin'"), "Rk4Salt8", "admin"))
        OnUi(chg, Sub() chg.txtConfirmPwd.Text = "secret")
        Click(chg.btnOK)
        WaitUntil(Function() Not chg.Visible, "the dialog to close")

        Click(main, main.mnuFileLogDiffUser)
        ' The old password is now refused; the message is dismissed and the sign-in is tried
        ' again.
        LogIn("Admin", "admin")
        AnswerMessage()
        LogIn("Admin", "secret")
        ' The sign-in succeeded once no login window is visible.
        WaitUntil(Function() OpenForms().OfType(Of frmLogin)().All(Function(f) Not f.Visible), "the sign-in")
    End Sub

    <Fact>
    Public Sub ResetPassword_ChosenUserSignsInWithEmptyPassword()
        AddUser("Bob", "pw")
        Dim main As frmMain = StartSignedIn()
        Click(main, main.mnuResetPassword)
        ' More than one name means Bob has been listed after Admin.
        Dim dlg As frmResetPassword = Loaded(Of frmResetPassword)(Function(f) f.drdUser.Items.Count > 1)
        OnUi(dlg, Sub() dlg.drdUser.SelectedIndex = dlg.drdUser.FindStringExact("Bob"))
        Click(dlg.btnOK)
        WaitUntil(Function() Not dlg.Visible, "the dialog to close")

        Click(main, main.mnuFileLogDiffUser)
        ' After the reset Bob signs in with an empty password.
        LogIn("Bob", "")
        WaitUntil(Function() CommonRes.CurrentUser.UserName = "Bob", "Bob's sign-in")
    End Sub

    <Fact>
    Public Sub GeneratePassword_NewRandomOneEachTime()
        Dim main As frmMain = StartSignedIn()
        Click(main, main.mnuGeneratePassword)
        Dim dlg As frmGeneratePassword = Loaded(Of frmGeneratePassword)(Function(f) f.txtPassword.Text <> "")
        Dim first As String = OnUi(dlg, Function() dlg.txtPassword.Text)
        Click(dlg.btnGenerate)
        ' Each Generate must produce a value other than the one shown.
        WaitUntil(Function() OnUi(dlg, Function() dlg.txtPassword.Text) <> first, "another password")
        ' A generated password is ten letters or digits.
        Assert.Matches("^[A-Za-z0-9]{10}$", first)
        Click(dlg.btnClose)
        WaitUntil(Function() Not dlg.Visible, "the dialog to close")
    End Sub

    <Fact>
    Public Sub Preferences_StoredShownAgain_ToolbarAndFontAtNextStart()
        AddModule("PT", "Projects")
        Dim tasks As Integer = AddItem("PT", "V", "Tasks")
        Dim main As frmMain = StartSignedIn()
        ' Read before the change, to compare with the size after a restart.
        Dim fontSize As Single = OnUi(main, Function() main.tvModules.Font.Size)
        Click(main, main.mnuAdminSystemPreferences)
        Dim pref As frmPreferences = WaitForm(Of frmPreferences)()
        OnUi(pref, Sub()
                       pref.chkCloseSmallQM.Checked = True
                       ' Any change enables Apply.
                       Assert.True(pref.btnApp.Enabled)
                       pref.txtServer.Text = "smtp.example"
                       pref.chkAuth.Checked = True
                       pref.txtPassword.Text = "mailpw"
                       pref.numFontIncrease.Value = 2
                       pref.TabControl1.SelectedTab = pref.tbToolbar
                       pref.chkShowToolbar.Checked = True
                       pref.tvModules.SelectedNode = pref.tvModules.Nodes(0).Nodes(0).Nodes(0).Nodes(0)
                   End Sub)
        Click(pref.btnOK)
        WaitUntil(Function() Not pref.Visible, "the preferences to close")
        ' The selected Tasks item becomes the toolbar row.
        Assert.Equal(tasks, CInt(Scalar(UsersDb, "SELECT ItemCounter FROM tblToolbar")))
        ' The mail password is stored under the current user's registry key as a binary value, not
        ' as a string.
        Assert.IsType(Of Byte())(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences").GetValue("Password"))

        Click(main, main.mnuAdminSystemPreferences)
        ' Waits until Load has restored the saved preferences.
        pref = Loaded(Of frmPreferences)(Function(f) f.chkCloseSmallQM.Checked)
        OnUi(pref, Sub()
                       Assert.True(pref.chkCloseSmallQM.Checked)
                       Assert.True(pref.chkShowToolbar.Checked)
                       Assert.Equal(2D, pref.numFontIncrease.Value)
                       Assert.Equal("smtp.example", pref.txtServer.Text)
                       Assert.Equal("mailpw", pref.txtPassword.Text)
                       ' A freshly opened window starts with Apply disabled.
                       Assert.False(pref.btnApp.Enabled)
                       pref.chkShowToolbar.Checked = False
                       ' Turning the toolbar off and on again must rebuild the tree with one root,
                       ' and still show the saved Tasks item at index 6.
                       pref.chkShowToolbar.Checked = True
                       Assert.Equal(1, pref.tvModules.Nodes.Count)
                       Assert.Equal(6, pref.tvModules.Nodes(0).Nodes(0).Nodes(0).Nodes(0).ImageIndex)
                       pref.tvModules.SelectedNode = pref.tvModules.Nodes(0).Nodes(0).Nodes(0).Nodes(0)
                   End Sub)
        OpenFails(main, True)
        ' Apply reports a refused connection instead of closing.
        Click(pref.btnApp)
        Assert.Contains("Login failed", AnswerMessage())
        OpenFails(main, False)
        Click(pref.btnCancel)
        WaitUntil(Function() Not pref.Visible, "the preferences to close")
        ' The UI is stopped and started again so the saved preferences are read at the next start.
        StopUi()

        main = StartSignedIn()
        OnUi(main, Sub()
                       Assert.True(main.tlbShorts.Visible)
                       Assert.Equal(tasks, CInt(main.tlbShorts.Buttons(0).Tag))
                       ' The font grows by the stored increase: size s before gives s + 2 after.
                       Assert.Equal(fontSize + 2, main.tvModules.Font.Size)
                   End Sub)
    End Sub

    <Fact>
    Public Sub GlobalPreferences_EditsRows_UsedAtNextStart()
        Dim main As frmMain = StartSignedIn()
        Click(main, main.mnuGlobalPref)
        Dim dlg As frmGlobalPrefernces = Loaded(Of frmGlobalPrefernces)(Function(f) f.tblData.Rows.Count > 0)
        ' The first row's Value is set directly in the bound table.
        OnUi(dlg, Sub() dlg.tblData.Rows(0)("Value") = "Acme")
        ' The new row is typed as Name, tab, Value.
        TypeNewRow(dlg, "Name", "SystemTitle" & vbTab & "Acme Desk")
        Click(dlg.btnOK)
        WaitUntil(Function() Not dlg.Visible, "the dialog to close")
        StopUi()
        CommonRes.GlobalSettings.Clear() ' as in a new process

        main = StartSignedIn()
        ' Both the edited row and the new row come from the database, not from the cleared cache.
        Assert.Equal("Acme", CommonRes.SettingStr("Company"))
        Assert.Equal("Acme Desk", CommonRes.SettingStr("SystemTitle"))
    End Sub

    <Fact>
    Public Sub System_AfterRecheck_AddsTypedModuleAndItem_AdminGroupGetsThem_TreeShowsThemAfterNewSignIn_SystemNewSameRows()
        AddModule("PT", "Projects")
        Dim main As frmMain = StartSignedIn()
        Click(main, main.mnuAdminSystem)
        EnterPassword("admin")
        Dim sys As frmSystem = Loaded(Of frmSystem)(Function(f) f.tblData.Rows.Count > 0)
        ' Under Mono the grid's own new-row line put typed text into another row or failed in BeginEdit.
        TypeNewRow(sys, "MENU", "Finance" & vbTab & vbTab & "0" & vbTab & "FI" & vbTab & vbTab & "2" & vbTab)
        TypeNewRow(sys, "MENU", "Ledger" & vbTab & vbTab & "E" & vbTab & "FI")
        Click(sys.btnOK)
        ' OK must save and dispose the editor.
        WaitUntil(Function() sys.IsDisposed, "the editor to close")
        ' Admin > User manager gives them to the Admin group, which has no link rows for them yet.
        Dim users As frmUsers = OpenUserManager(main)
        SelectItem(users.lvGroups, "Admin")
        Raise(users.lvGroups, "OnItemActivate", EventArgs.Empty)
        Dim prop As frmUsersProp = WaitProp()
        OnUi(prop, Sub()
                       prop.tbcProperties.SelectedTab = prop.tabConf
                       prop.tvModules.SelectedNode = prop.tvModules.Nodes(0).Nodes(0)
                   End Sub)
        ' The Read box on the selected module node gives the Admin group that module.
        Raise(prop.chkRead, "OnClick", EventArgs.Empty)
        OnUi(prop, Sub() prop.tvModules.SelectedNode = prop.tvModules.Nodes(0).Nodes(0).Nodes(0).Nodes(0))
        Click(prop.btnOK)
        WaitUntil(Function() Not prop.Visible, "the rights to be saved")
        ' Close is posted so the test does not wait on the form's closing handlers.
        Post(users, Sub() users.Close())
        Click(main, main.mnuFileLogDiffUser)
        LogIn("Admin", "admin")
        ' The main tree is rebuilt only at a new sign-in, and then lists the new module after
        ' Projects.
        WaitUntil(Function() OnUi(main, Function() String.Join("|", main.tvModules.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))) = "Projects|Finance", "the new module")
        OnUi(main, Sub() main.tvModules.SelectedNode = main.tvModules.Nodes(1))
        ' Selecting Finance must offer its item Ledger as the first entry of the submenu.
        WaitUntil(Function() OnUi(main, Function() main.mnuSubMenu.Visible AndAlso main.mnuSubMenu.DropDownItems(0).Text = "Ledger"), "its view item")

        Click(main, main.mnuAdminSystemNew)
        Dim sys2 As frmSystem2 = Loaded(Of frmSystem2)(Function(f) f.tblData.Rows.Count > 0)
        ' frmSystem2 lists the same MENU rows: Projects, the new Finance module and its item
        ' Ledger.
        Assert.Equal("Projects|Finance|Ledger", OnUi(sys2, Function() String.Join("|", sys2.tblData.Rows.Cast(Of DataRow)().Select(Function(r) r("MENU")))))
        Post(sys2, Sub() sys2.Close())
        WaitUntil(Function() Not sys2.Visible, "the editor to close")
    End Sub

    <Fact>
    Public Sub SlideShow_BringsOtherWindowsToFrontInTurn_UntilStopped()
        Dim main As frmMain = StartSignedIn()
        Dim other As New Form With {.Text = "Other"}
        ' The extra window is shown on the UI thread, so the slide show has two windows to rotate.
        OnUi(main, Sub() other.Show())
        Click(main, main.mnuSlideShow)
        Dim show As frmRotate = WaitForm(Of frmRotate)()
        ' The interval is set to 1 so the windows change within the test's waits.
        OnUi(show, Sub() show.numInterval.Value = 1)
        Click(show.btnStart)
        WaitUntil(Function() TopWindow(main.Text, "Other") = main.Text, "the launcher in front")
        ' Each window must come to the front in turn.
        WaitUntil(Function() TopWindow(main.Text, "Other") = "Other", "the other window in front")
        ' The same button stops the show, and its text returns to "Start".
        Click(show.btnStart)
        WaitUntil(Function() OnUi(show, Function() show.btnStart.Text) = "Start", "the stop")
        Threading.Thread.Sleep(1500)
        Dim top As String = TopWindow(main.Text, "Other")
        Threading.Thread.Sleep(1500)
        ' The same top window 1.5 seconds apart means the rotation has stopped.
        Assert.Equal(top, TopWindow(main.Text, "Other"))
    End Sub

    ''' <summary>Of the named windows, the one highest in the X stacking order (xwininfo lists top first).</summary>
    Private Shared Function TopWindow(ByVal ParamArray titles() As String) As String
        ' The output is split into lines; each line is matched against the titles in quotes, and
        ' the first line that names one gives the result. If none is found, Nothing is returned.
        Return RunTool("xwininfo", "-root -children").Split(ChrW(10)).Select(Function(l) titles.FirstOrDefault(Function(t) l.Contains("""" & t & """"))).FirstOrDefault(Function(t) t IsNot Nothing)
    End Function

    <Fact>
    Public Sub SaveToLog_SwitchesErrorLogging_AboutShowsTitleVersionCopyright_HelpSilent()
        Dim main As frmMain = StartSignedIn()
        Click(main, main.mnuAdminSaveToLog)
        ' The menu switches the ErrHandler.Logging flag, and a second click switches it back.
        WaitUntil(Function() ErrHandler.Logging, "logging on")
        Assert.True(OnUi(main, Function() main.mnuAdminSaveToLog.Checked))
        Click(main, main.mnuAdminSaveToLog)
        WaitUntil(Function() Not ErrHandler.Logging, "logging off")

        Click(main, main.mnuHelpAbout)
        Dim about As AboutBoxRedKey = WaitForm(Of AboutBoxRedKey)()
        OnUi(about, Sub()
                        Assert.Equal("RedKey", about.lblTitle.Text)
                        ' The version is shown with four numeric parts.
                        Assert.Matches("^Version \d+\.\d+\.\d+\.\d+$", about.lblVersion.Text)
                        Assert.StartsWith("Copyright", about.lblCopyright.Text)
                    End Sub)
        Click(about.btnOK)
        WaitUntil(Function() Not about.Visible, "the about box to close")

        Click(main, main.mnuHelpHelp)
        ' Help opens no visible window, so only the main window is visible.
        OnUi(main, Sub() Assert.Equal(1, OpenForms().Where(Function(f) f.Visible).Count()))
    End Sub
End Class
