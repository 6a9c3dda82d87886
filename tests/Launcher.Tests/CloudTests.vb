Imports System.Net
Imports System.Net.Sockets
Imports Launcher
Imports Microsoft.Win32

''' <summary>Cloud deployment (updates, view files, updater) through the deploy stand-in, and messaging.</summary>
Public Class CloudTests
    Inherits UiTest

    ''' <summary>
    ''' The cloud client name. It names the client's subfolder in the served folder and in the
    ''' user's application-data folder, and it is the value written to the CloudClient setting.
    ''' </summary>
    Private Const Client As String = "CloudTest"
    ''' <summary>The deploy stand-in's folder: the client's files are under Client.</summary>
    Private ReadOnly mServed As String = Path.Combine(Path.GetTempPath(), "CloudTests" & Process.GetCurrentProcess().Id)
    ''' <summary>
    ''' This is where the launcher keeps a cloud client's own files. The view-group test expects
    ''' ASMDIR under it, and Dispose deletes it so each test starts without fetched views.
    ''' </summary>
    Private ReadOnly mClientFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RedKey", Client)
    ''' <summary>
    ''' Fetched files land here, next to the test assembly, which is where LauncherFile reads them
    ''' back.
    ''' </summary>
    Private ReadOnly mLauncherFolder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' These are the names a test here can make the launcher fetch or copy into its folder. Dispose
    ''' deletes each one so a later test never finds a copy left behind.
    ''' </summary>
    Private ReadOnly mFetched As String() = {"RedKey.chm", "OxyPlot.Wpf.dll", "Ionic.Zip.dll", "Updater.exe", "Updater.exe.config", "RedKeyStarter.exe", "RedKeyStarter.exe.config"}
    Private mService As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(mServed, Client))
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        If mService IsNot Nothing Then mService.Kill()
        Directory.Delete(mServed, True)
        If Directory.Exists(mClientFolder) Then Directory.Delete(mClientFolder, True)
        ' File.Delete does not throw for a file that is absent, so names that were never fetched
        ' need no check.
        For Each name As String In mFetched
            File.Delete(Path.Combine(mLauncherFolder, name))
        Next
    End Sub

    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Sets CloudClient and points DeployServiceUrl at a port; with serve, the deploy stand-in listens there.</summary>
    Private Sub UseCloud(ByVal serve As Boolean)
        ' A port is picked even when serve is False. Nothing listens on it then, so the launcher's
        ' update check fails, which is the service-down case.
        Dim port As Integer = FreePort()
        If serve Then
            ' Runs the stub DeployServer through dotnet, passing it the port and the served
            ' folder. Standard output is redirected so the next line can wait on it.
            mService = Process.Start(New ProcessStartInfo("dotnet", $"""{Path.Combine(RepoRoot, "stubs", "DeployServer", "bin", "DeployServer.dll")}"" {port} ""{mServed}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            mService.StandardOutput.ReadLine()
        End If
        SetSetting("CloudClient", Client)
        SetSetting("DeployServiceUrl", $"http://127.0.0.1:{port}/")
    End Sub

    ''' <summary>
    ''' filePath may hold subfolders, for example Projects\name.xml, so the folder is created first.
    ''' The write time is set last because the launcher compares write times to decide what is
    ''' newer.
    ''' </summary>
    Private Sub Serve(ByVal filePath As String, ByVal content As String, ByVal written As Date)
        Dim file As String = Path.Combine(mServed, Client, filePath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, content)
        IO.File.SetLastWriteTime(file, written)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing file, so an assert can tell "not fetched" apart from fetched
    ''' content.
    ''' </summary>
    Private Function LauncherFile(ByVal name As String) As String
        Dim file As String = Path.Combine(mLauncherFolder, name)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    <Fact>
    Public Sub UpdateCheck_FetchesEveryNewerFile_AsksForRestart_WindowOpens()
        ' The help and plot files are served an hour old and have no local copy, so both count as
        ' newer. The zip is served two days old while its local copy is written now, so the local
        ' "zip 2" must be kept.
        Serve("RedKey.chm", "help 2", Now.AddHours(-1))
        Serve("OxyPlot.Wpf.dll", "plot 2", Now.AddHours(-1))
        Serve("Ionic.Zip.dll", "zip 1", Now.AddDays(-2))
        File.WriteAllText(Path.Combine(mLauncherFolder, "Ionic.Zip.dll"), "zip 2")
        UseCloud(True)
        StartLauncher()
        LogIn("Admin", "admin")
        ' The update message must come after sign-in and before the main window opens.
        Assert.Contains("актуализация", AnswerMessage())
        WaitForm(Of frmMain)()
        Assert.Equal({"help 2", "plot 2", "zip 2"}, {LauncherFile("RedKey.chm"), LauncherFile("OxyPlot.Wpf.dll"), LauncherFile("Ionic.Zip.dll")})
        ' Comparing the "s" format (to the second) shows that the fetched file took the served
        ' write time, while ignoring sub-second differences.
        Assert.Equal(File.GetLastWriteTime(Path.Combine(mServed, Client, "RedKey.chm")).ToString("s"), File.GetLastWriteTime(Path.Combine(mLauncherFolder, "RedKey.chm")).ToString("s"))
    End Sub

    <Fact>
    Public Sub UpdateCheck_NothingNewer_NoMessage()
        ' The served file is two days old and the local one is written now, so nothing is newer
        ' and the local content must stay "help 2".
        Serve("RedKey.chm", "help 1", Now.AddDays(-2))
        File.WriteAllText(Path.Combine(mLauncherFolder, "RedKey.chm"), "help 2")
        UseCloud(True)
        StartSignedIn()
        Assert.Equal("help 2", LauncherFile("RedKey.chm"))
    End Sub

    <Fact>
    Public Sub UpdateCheck_ServiceDown_ShowsFailure_LogsError_WindowOpens()
        Dim log As String = Path.Combine(Application.StartupPath, "RedKey.log")
        ' Records the log's length before the run, or 0 when there is no log yet. The final assert
        ' then searches only the text this run appended.
        Dim logged As Long = If(File.Exists(log), New FileInfo(log).Length, 0)
        UseCloud(False)
        StartLauncher()
        LogIn("Admin", "admin")
        Assert.Contains("Неуспешна проверка", AnswerMessage())
        WaitForm(Of frmMain)()
        Assert.Contains("WebException", File.ReadAllText(log).Substring(CInt(logged)))
    End Sub

    <Fact>
    Public Sub ViewGroupItem_FetchesItsGroupDef_AndReadsItFromTheClientFolder()
        ' The served group definition is the stub's own with one caption changed. "Cloud tasks" on
        ' the toolbar therefore proves the served copy was read rather than the stub.
        Dim groupDef As String = File.ReadAllText(Path.Combine(RepoRoot, "stubs", "ProjectTracking", "ProjectTracking.ProjectsGroupDef.xml"))
        Serve(Path.Combine("Projects", "ProjectTracking.ProjectsGroupDef.xml"), groupDef.Replace("Caption=""Tasks""", "Caption=""Cloud tasks"""), Now)
        AddModule("PT", "Projects")
        ' One E item per view of the group, followed by the group item itself, which has OPTION
        ' "G".
        For Each view In {"Project", "ProjectTask", "TaskNote"}
            AddItem("PT", "E", view, New With {.VIEWNAME = "ProjectTracking." & view})
        Next
        AddItem("PT", "E", "All projects", New With {.VIEWNAME = "ProjectTracking.Projects", .[OPTION] = "G"})
        UseCloud(True)
        Dim main As frmMain = StartSignedIn()
        ' Selecting the first module node builds its submenu. The item appears later, so it is
        ' polled for.
        OnUi(main, Sub() main.tvModules.SelectedNode = main.tvModules.Nodes(0))
        Dim item As ToolStripItem = Nothing
        WaitUntil(Function()
                      item = OnUi(main, Function() main.mnuSubMenu.DropDownItems.Cast(Of ToolStripItem)().FirstOrDefault(Function(i) i.Text = "All projects"))
                      Return item IsNot Nothing
                  End Function, "the view item")
        Click(main, item)
        Dim group As frmViewGroup = WaitForm(Of frmViewGroup)()
        OnUi(group, Sub()
                        ' ASMDIR must point at the Projects subfolder of the client folder,
                        ' matching where Serve placed the definition.
                        Assert.Equal(Path.Combine(mClientFolder, "Projects"), group.ItemProperties("ASMDIR"))
                        Assert.Equal("Projects|Cloud tasks|TaskNote", String.Join("|", group.ToolBar1.Buttons.Cast(Of ToolBarButton)().Select(Function(b) b.Text)))
                    End Sub)
        ' Close is posted to the form's UI thread. The test then waits for disposal so the window
        ' is gone before the test ends.
        Post(group, Sub() group.Close())
        WaitUntil(Function() group.IsDisposed, "the group to close")
    End Sub

    <Fact>
    Public Sub Closing_WithCloudClient_FetchesUpdaterFilesWhenNewer()
        ' Updater.exe is served an hour old with no local copy, so it is fetched. The config is
        ' served two days old against a local copy written now, so "config 2" stays.
        Serve("Updater.exe", "updater 2", Now.AddHours(-1))
        Serve("Updater.exe.config", "config 1", Now.AddDays(-2))
        File.WriteAllText(Path.Combine(mLauncherFolder, "Updater.exe.config"), "config 2")
        UseCloud(True)
        Dim main As frmMain = StartSignedIn()
        Click(main, main.mnuFileExit)
        Assert.True(UiEnded())
        Assert.Equal({"updater 2", "config 2"}, {LauncherFile("Updater.exe"), LauncherFile("Updater.exe.config")})
    End Sub

    <Fact>
    Public Sub Closing_WithoutCloudClient_CopiesStarterFromViewsPath_WhenWriteTimesDiffer()
        ' No CloudClient is set here, so the starter is taken from ViewsPath instead.
        SetSetting("ViewsPath", mServed)
        File.WriteAllText(Path.Combine(mServed, "RedKeyStarter.exe"), "starter 1")
        ' The served starter is two days older than the local one written below. It is still
        ' copied, because only a difference in write times is needed, not a newer source.
        File.SetLastWriteTime(Path.Combine(mServed, "RedKeyStarter.exe"), Now.AddDays(-2))
        File.WriteAllText(Path.Combine(mServed, "RedKeyStarter.exe.config"), "starter config")
        File.WriteAllText(Path.Combine(Environment.CurrentDirectory, "RedKeyStarter.exe"), "starter 2")
        Dim main As frmMain = StartSignedIn()
        Click(main, main.mnuFileExit)
        Assert.True(UiEnded())
        Assert.Equal({"starter 1", "starter config"}, {File.ReadAllText(Path.Combine(Environment.CurrentDirectory, "RedKeyStarter.exe")), File.ReadAllText(Path.Combine(Environment.CurrentDirectory, "RedKeyStarter.exe.config"))})
    End Sub

    Private Shared Sub AddMessages()
        ' User 1 gets three messages, two of them unread. The unread one for user 2 must not be
        ' counted, so the expected label reads "2 new messages".
        AddRow(UsersDb, "tblMessages", New With {.UserUCode = 1, .Subject = "First", .IsRead = False})
        AddRow(UsersDb, "tblMessages", New With {.UserUCode = 1, .Subject = "Second", .IsRead = False})
        AddRow(UsersDb, "tblMessages", New With {.UserUCode = 1, .Subject = "Old", .IsRead = True})
        AddRow(UsersDb, "tblMessages", New With {.UserUCode = 2, .Subject = "Not mine", .IsRead = False})
    End Sub

    ''' <summary>Sets a value of the user's Preferences key, closed at once.</summary>
    Private Shared Sub SetPreference(ByVal name As String, ByVal value As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences")
            key.SetValue(name, value)
        End Using
    End Sub

    <Fact>
    Public Sub Messaging_CountsUnread_ClickListsThemAndMarksRead()
        AddMessages()
        SetPreference("Messaging", "True")
        Dim main As frmMain = StartSignedIn()
        WaitUntil(Function() OnUi(main, Function() main.ToolStripStatusLabel2.Visible AndAlso main.ToolStripStatusLabel2.Text = "2 new messages"), "the message count")
        Click(main, main.ToolStripStatusLabel2)
        Dim list As Form = WaitForm(Of Form)(Function(f) f.Name = "frmMessages")
        ' The list holds all three of user 1's messages, including the one already read.
        Assert.Equal(3, OnUi(list, Function() list.Controls.OfType(Of DataGridView)().Single().Rows.Count))
        Assert.Equal("Messages", OnUi(main, Function() main.ToolStripStatusLabel2.Text))
        ' After the list opens, user 1's messages are marked read, leaving only user 2's unread
        ' one.
        Assert.Equal(1, CInt(Scalar(UsersDb, "SELECT COUNT(*) FROM tblMessages WHERE IsRead = 0")))
        Post(list, Sub() list.Close())
        WaitUntil(Function() Not list.Visible, "the list to close")
    End Sub

    <Fact>
    Public Sub Messaging_EnforcedOverUsersChoice()
        AddMessages()
        ' The user's own choice is off, but EnforceMessaging in tblPreferences must turn messaging
        ' on regardless.
        SetPreference("Messaging", "False")
        Exec(UsersDb, "INSERT INTO tblPreferences (Name, Value) VALUES ('EnforceMessaging', 'True')")
        Dim main As frmMain = StartSignedIn()
        WaitUntil(Function() OnUi(main, Function() main.ToolStripStatusLabel2.Text = "2 new messages"), "the message count")
    End Sub

    <Fact>
    Public Sub Messaging_Off_LabelHidden()
        AddMessages()
        SetPreference("Messaging", "False")
        Dim main As frmMain = StartSignedIn()
        OnUi(main, Sub() Assert.False(main.ToolStripStatusLabel2.Visible))
    End Sub
End Class
