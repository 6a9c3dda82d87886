Imports Launcher

''' <summary>Command-line actions, the start screen, custom mode, role-based window, login actions.</summary>
Public Class StartModeTests
    Inherits UiTest

    ''' <summary>The TeamViewer ids that the RemoteSupport program (stubs/RemoteSupport) logged, in order.</summary>
    Private Shared Function SupportSessions() As String()
        ' A session logged without an id has a DBNull ObjectName. It is mapped to "" so the
        ' asserts can compare it.
        Return Rows(UsersDb, "SELECT ObjectName FROM tblAccessLog WHERE Action = 'RemoteSupport' ORDER BY LogID").Rows.Cast(Of DataRow)().Select(Function(r) If(TypeOf r(0) Is DBNull, "", CStr(r(0)))).ToArray()
    End Function

    ''' <summary>Turns the start screen on; with configuredUser, App.config signs Admin in.</summary>
    Private Shared Sub UseStartScreen(ByVal configuredUser As Boolean)
        ' The start screen is shown only when ShowStartScreen is in tblPreferences. The Company
        ' row is changed first.
        Exec(UsersDb, "UPDATE tblPreferences SET Value = 'lorrobex' WHERE Name = 'Company'")
        Exec(UsersDb, "INSERT INTO tblPreferences (Name, Value) VALUES ('ShowStartScreen', 'True')")
        If configuredUser Then
            SetSetting("UserName", "Admin")
            SetSetting("Password", "admin")
        End If
    End Sub

    ''' <summary>Presses the start screen's button and returns the launcher window it opens, activated.</summary>
    Private Shared Function OpenLauncherFromStartScreen() As frmMain
        ' The start screen is the open window whose type is exactly Form, not a derived form.
        Dim screen As Form = WaitForm(Of Form)(Function(f) f.GetType() Is GetType(Form))
        Click(CType(screen.AcceptButton, Button))
        ' The main window is activated by hand before it is returned, because its sign-in work
        ' waits on the Activated event.
        Return Activated(WaitForm(Of frmMain)())
    End Function

    ''' <summary>Raises the launcher's Activated as a window manager's focus would (Xvfb has none).</summary>
    Private Shared Function Activated(ByVal main As frmMain) As frmMain
        ' OnActivated is posted to the form's UI thread, as a real activation would run there.
        Post(main, AddressOf main.OnActivated)
        Return main
    End Function

    <Fact>
    Public Sub CommandLine_SignsIn_RunsActionWithTeamViewerId_AndEnds()
        ' The arguments are user, password, action and the action's argument. The launcher must
        ' sign in, run the action once with that id, and then exit on its own.
        StartLauncher("Admin", "admin", "System.RemoteSupport", "123 456 789")
        Assert.True(UiEnded())
        Assert.Equal({"123 456 789"}, SupportSessions())
        Assert.Equal("Admin", CStr(Scalar(UsersDb, "SELECT UserName FROM tblAccessLog WHERE Action = 'RemoteSupport'")))
    End Sub

    <Fact>
    Public Sub CommandLine_WrongPassword_RunsNothing()
        StartLauncher("Admin", "wrong", "System.RemoteSupport")
        Assert.True(UiEnded())
        ' With a wrong password the launcher still ends, but the action never runs.
        Assert.Empty(SupportSessions())
    End Sub

    <Fact>
    Public Sub StartScreen_WithConfiguredUser_OpensSignedInLauncher_FileExitEnds()
        UseStartScreen(True)
        StartLauncher()
        Dim main As frmMain = OpenLauncherFromStartScreen()
        WaitUntil(Function() OnUi(main, Function() main.mnuFileDisconnect.Enabled), "the sign-in")
        ' The credentials come from the UserName and Password settings, so no login dialog is
        ' shown.
        Assert.Equal({"Admin", "admin"}, {main.UserName, main.Password})
        Assert.Empty(OpenForms().OfType(Of frmLogin)())

        Click(main, main.mnuFileExit)
        ' With the start screen in use, exiting asks a question, which is answered Yes.
        AnswerMessage(DialogResult.Yes)
        Assert.True(UiEnded())
    End Sub

    <Fact>
    Public Sub StartScreen_WithoutConfiguredUser_AsksForSignIn_CancelEnds()
        UseStartScreen(False)
        StartLauncher()
        LogIn("Admin", "admin")
        Dim main As frmMain = OpenLauncherFromStartScreen()
        WaitUntil(Function() OnUi(main, Function() main.mnuFileDisconnect.Enabled), "the sign-in")
        Assert.Equal("Admin", main.UserName)
        ' StopUi and Reset end the first launcher and restore the databases and settings, so the
        ' second half starts fresh. The start screen therefore has to be turned on again.
        StopUi()

        Reset()
        UseStartScreen(False)
        StartLauncher()
        Dim dlg As frmLogin = WaitForm(Of frmLogin)()
        Post(dlg, Sub() dlg.DialogResult = DialogResult.Cancel)
        Assert.True(UiEnded())
        ' Cancelling the login ends the program without ever showing the start screen.
        Assert.Empty(OpenForms().Where(Function(f) f.GetType() Is GetType(Form)))
    End Sub

    <Fact>
    Public Sub CustomMode_HidesLauncher_OpensViewAndProgram_ClosingViewEnds()
        AddModule("PT", "Projects")
        AddItem("PT", "E", "Projects", New With {.VIEWNAME = "ProjectTracking.Project"})
        SetSetting("CustomMode", "True")
        ' The user and password are given together as "Admin.admin", and the resulting sign-in is
        ' user Admin.
        SetSetting("CustomModeUser", "Admin.admin")
        SetSetting("ViewName", "ProjectTracking.Project")
        SetSetting("ProgramName", "System.RemoteSupport")
        StartLauncher()
        Dim view As Form = WaitForm(Of Form)(Function(f) f.Name = "ProjectTracking.Project")
        WaitUntil(Function() SupportSessions().Length = 1, "the program")
        Assert.Equal("Admin", CommonRes.CurrentUser.UserName)
        ' In custom mode the main window exists but stays hidden while the view and program run.
        Assert.False(OnUi(view, Function() OpenForms().OfType(Of frmMain)().Single().Visible))
        Post(view, Sub() view.Close())
        Assert.True(UiEnded())
    End Sub

    <Fact>
    Public Sub CustomMode_Failure_ClosesLauncher()
        SetSetting("CustomMode", "True")
        SetSetting("CustomModeUser", "Admin.admin")
        ' The view named here does not exist, so startup fails and the launcher closes on its own.
        SetSetting("ViewName", "ProjectTracking.Missing")
        StartLauncher()
        Assert.True(UiEnded())
    End Sub

    <Fact>
    Public Sub RoleBasedRights_StartsRoleBasedWindow()
        Exec(UsersDb, "INSERT INTO tblPreferences (Name, Value) VALUES ('RoleBasedRights', 'True')")
        Dim main As frmMain = StartSignedIn()
        Assert.IsType(Of frmMain2)(main)
    End Sub

    <Fact>
    Public Sub LoginActions_RunOncePerDistinctActionOfTheUsersRoles()
        ' Employee 1 belongs to Support and Helpdesk, which share one action, and to Plain, which
        ' has none. The Other role with System.Missing belongs to employee 2 only.
        Exec(DataDb, "INSERT INTO EmployeeRole (Code, LoginAction) VALUES ('Support', 'System.RemoteSupport'), ('Helpdesk', 'System.RemoteSupport'), ('Other', 'System.Missing'), ('Plain', NULL)")
        Exec(DataDb, "INSERT INTO EmployeeRoleMember (EmployeeID, RoleCode) VALUES (1, 'Support'), (1, 'Helpdesk'), (1, 'Plain'), (2, 'Other')")
        UseStartScreen(True)
        StartLauncher()
        Dim main As frmMain = OpenLauncherFromStartScreen()
        WaitUntil(Function() OnUi(main, Function() main.mnuFileDisconnect.Enabled), "the sign-in")
        ' The shared action runs once and with no id, hence a single "".
        Assert.Equal({""}, SupportSessions())
    End Sub

    <Fact>
    Public Sub LoginActions_FailingOneShowsError_WindowStays()
        ' Employee 1's only role has an action that cannot run.
        Exec(DataDb, "INSERT INTO EmployeeRole (Code, LoginAction) VALUES ('Other', 'System.Missing')")
        Exec(DataDb, "INSERT INTO EmployeeRoleMember (EmployeeID, RoleCode) VALUES (1, 'Other')")
        UseStartScreen(True)
        StartLauncher()
        Dim screen As Form = WaitForm(Of Form)(Function(f) f.GetType() Is GetType(Form))
        Click(CType(screen.AcceptButton, Button))
        ' The failure is reported in a message. Once it is answered, the main window still opens
        ' and the sign-in completes.
        AnswerMessage()
        Dim main As frmMain = Activated(WaitForm(Of frmMain)())
        WaitUntil(Function() OnUi(main, Function() main.mnuFileDisconnect.Enabled), "the sign-in")
    End Sub
End Class
