Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests' harness: a fresh database pair and settings for each test, the program started on a
''' UI thread of its own, and a driver that works its windows, dialogs and message boxes from the
''' test's thread. The SQL Server stand-in must listen on REDKEY_SQL_PORT (14330 when unset).
''' </summary>
Public Module TestHost
    Public Const DataDb As String = "Data"
    Public Const UsersDb As String = "Users"
    Public ReadOnly Timeout As TimeSpan = TimeSpan.FromSeconds(20)
    Private mDbNumber As Integer
    Private mDatabases As New Dictionary(Of String, String)
    Private mUiThread As Thread
    Private mUiError As Exception
    Private mMarshal As Control

    ''' <summary>The folder that holds RedKey.slnx.</summary>
    Public ReadOnly Property RepoRoot As String
        Get
            Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(folder, "RedKey.slnx"))
                folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            Return folder
        End Get
    End Property

    ''' <summary>Starts a test: new databases (created from db/schema.sql), App.config's settings
    ''' with ViewsPath at bin/views, an empty registry and no signed-in user.</summary>
    Public Sub Reset()
        mDbNumber += 1
        Dim run As String = $"T{Process.GetCurrentProcess().Id}_{mDbNumber}"
        mDatabases(DataDb) = "RedKey_" & run
        mDatabases(UsersDb) = "RedKeyUsers_" & run
        Dim configFile As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        If Not File.Exists(configFile & ".orig") Then File.Copy(configFile, configFile & ".orig")
        File.Copy(configFile & ".orig", configFile, True)
        SetSetting("Conn.ConnectionString", ConnectionString(DataDb))
        SetSetting("ConnUsers.ConnectionString", ConnectionString(UsersDb))
        SetSetting("ViewsPath", Path.Combine(RepoRoot, "bin", "views"))
        SetSetting("AltViewsPath", Path.Combine(RepoRoot, "bin", "views"))
        ' Values only: Mono keeps deleted keys in its cache and fails writing them when made again.
        ClearKey("SOFTWARE\\LANMEVIO")
        CommonRes.GlobalSettings.Clear()
        CommonRes.CurrentUser = Nothing
        CommonRes.ActiveForms.Clear()
        CommonRes.MainWindow = Nothing
        ErrHandler.Logging = False
    End Sub

    ''' <summary>Empties the key and its subkeys, spelled with doubled back slashes as the program
    ''' spells them: Mono caches each spelling of a key apart.</summary>
    Private Sub ClearKey(ByVal path As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(path)
            For Each name As String In key.GetValueNames()
                key.DeleteValue(name)
            Next
            For Each subName As String In key.GetSubKeyNames()
                ClearKey(path & "\\" & subName)
            Next
        End Using
    End Sub

    Public Function ConnectionString(ByVal db As String) As String
        Dim port As String = If(Environment.GetEnvironmentVariable("REDKEY_SQL_PORT"), "14330")
        Return $"Data Source=127.0.0.1,{port};Initial Catalog={mDatabases(db)};User ID=redkey;Password=RedKeyPass1"
    End Function

    ''' <summary>Sets an appSettings key in the test assembly's config file; Nothing removes it.</summary>
    Public Sub SetSetting(ByVal key As String, ByVal value As String)
        Dim map As New ExeConfigurationFileMap With {.ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
        Dim config As Configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
        config.AppSettings.Settings.Remove(key)
        If value IsNot Nothing Then config.AppSettings.Settings.Add(key, value)
        config.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("appSettings")
        ' Mono's RefreshSection keeps the file it loaded: drop it, so that the next read loads the saved one.
        Dim configSystem As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim loaded As FieldInfo = configSystem.GetType().GetField("cfg", BindingFlags.NonPublic Or BindingFlags.Instance)
        If loaded IsNot Nothing Then loaded.SetValue(configSystem, Nothing)
    End Sub

#Region "Database"
    Public Function Exec(ByVal db As String, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Return RunSql(db, sql, values, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    Public Function Scalar(ByVal db As String, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Return RunSql(db, sql, values, Function(cmd) cmd.ExecuteScalar())
    End Function

    Public Function Rows(ByVal db As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Return RunSql(db, sql, values, Function(cmd)
                                           Dim table As New DataTable
                                           table.Load(cmd.ExecuteReader())
                                           Return table
                                       End Function)
    End Function

    Private Function RunSql(Of T)(ByVal db As String, ByVal sql As String, ByVal values() As Object, ByVal work As Func(Of SqlCommand, T)) As T
        Using conn As New SqlConnection(ConnectionString(db)), cmd As New SqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            conn.Open()
            Return work(cmd)
        End Using
    End Function

    ''' <summary>Inserts a row whose columns are the properties of an anonymous object; returns its identity.</summary>
    Public Function AddRow(ByVal db As String, ByVal table As String, ByVal row As Object) As Integer
        Dim props As PropertyInfo() = row.GetType().GetProperties()
        Dim sql As String = $"INSERT INTO {table} ({String.Join(",", props.Select(Function(p) "[" & p.Name & "]"))}) VALUES ({String.Join(",", props.Select(Function(p, i) "@p" & i))}); SELECT SCOPE_IDENTITY()"
        Return CInt(If(Scalar(db, sql, props.Select(Function(p) p.GetValue(row)).ToArray()), 0))
    End Function

    ''' <summary>A module node (FUNCTION 0) that the Admin group may use with the given rights.</summary>
    Public Function AddModule(ByVal moduleCode As String, ByVal menu As String, Optional ByVal rights As String = "F") As Integer
        Dim counter As Integer = AddRow(UsersDb, "APPMGR", New With {.MENU = menu, .DESCRIPTION = menu, .FUNCTION = "0", .MODULE = moduleCode, .SEQ_NUM = 1, .JUMP_TO = ""})
        Exec(UsersDb, "INSERT INTO tblGroups2Modules VALUES (1, @p0, @p1)", counter, rights)
        Return counter
    End Function

    ''' <summary>An item of a module that the Admin group may open; row holds its other APPMGR columns.</summary>
    Public Function AddItem(ByVal moduleCode As String, ByVal functionKey As String, ByVal menu As String, Optional ByVal row As Object = Nothing) As Integer
        Dim counter As Integer = AddRow(UsersDb, "APPMGR", New With {.MENU = menu, .FUNCTION = functionKey, .MODULE = moduleCode, .SEQ_NUM = 1})
        If row IsNot Nothing Then
            For Each p As PropertyInfo In row.GetType().GetProperties()
                Exec(UsersDb, $"UPDATE APPMGR SET [{p.Name}] = @p0 WHERE [COUNTER] = @p1", p.GetValue(row), counter)
            Next
        End If
        Exec(UsersDb, "INSERT INTO tblGroups2Menus VALUES (1, @p0, 'Y')", counter)
        Return counter
    End Function
#End Region

#Region "The program's thread"
    ''' <summary>Runs start (e.g. LauncherStartup.Main) on a UI thread of its own and returns at once.</summary>
    Public Sub StartUi(ByVal start As Action)
        mUiError = Nothing
        mUiThread = New Thread(Sub()
                                   Try
                                       mMarshal = New Control
                                       mMarshal.CreateControl()
                                       start()
                                   Catch ex As Exception
                                       mUiError = ex
                                   End Try
                               End Sub)
        mUiThread.SetApartmentState(ApartmentState.STA)
        mUiThread.IsBackground = True
        mUiThread.Start()
    End Sub

    ''' <summary>Starts LauncherStartup.Main with the arguments. Without arguments it waits for the
    ''' first window and, where that is the launcher, raises its Activated event as a window manager's
    ''' focus would (Xvfb has none).</summary>
    Public Sub StartLauncher(ByVal ParamArray arguments() As String)
        StartUi(Sub() Launcher.LauncherStartup.Main(arguments))
        If arguments.Length > 0 Then Exit Sub
        Dim first As Form = Nothing
        WaitUntil(Function()
                      first = OpenForms().FirstOrDefault(Function(f) f.IsHandleCreated AndAlso f.Visible)
                      Return first IsNot Nothing
                  End Function, "the first window")
        Dim raiseActivated As MethodInfo = GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance)
        If TypeOf first Is Launcher.frmMain Then Post(first, Sub() raiseActivated.Invoke(first, {EventArgs.Empty}))
    End Sub

    ''' <summary>True when the program's thread ended within the time.</summary>
    Public Function UiEnded(Optional ByVal seconds As Integer = 20) As Boolean
        Return mUiThread Is Nothing OrElse mUiThread.Join(TimeSpan.FromSeconds(seconds))
    End Function

    ''' <summary>Ends a test: closes what is open (answering Yes where asked) and waits for the thread.</summary>
    Public Sub StopUi()
        If mUiThread Is Nothing Then Exit Sub
        Dim until As Date = Now.AddSeconds(20)
        Do While mUiThread.IsAlive AndAlso Now < until
            ' The launcher last: under Mono its closing ends the thread but leaves its other windows open.
            For Each frm As Form In OpenForms().OrderBy(Function(f) TypeOf f Is Launcher.frmMain)
                Try
                    If IsMessageBox(frm) Then
                        frm.BeginInvoke(New Action(Sub() frm.DialogResult = If(frm.AcceptButton IsNot Nothing, DialogResult.Yes, DialogResult.OK)))
                    ElseIf frm.Modal Then
                        frm.BeginInvoke(New Action(Sub() frm.DialogResult = DialogResult.Cancel))
                    Else
                        frm.BeginInvoke(New Action(Sub() frm.Close()))
                    End If
                Catch ex As Exception
                End Try
            Next
            ' Mono: a launcher closed while its closing asked something leaves the loop waiting for ever.
            If OpenForms().Count = 0 Then mMarshal.BeginInvoke(New Action(AddressOf Application.ExitThread))
            mUiThread.Join(300)
        Loop
        mUiThread = Nothing
        If mUiError IsNot Nothing Then Throw New Exception("The program's thread failed", mUiError)
    End Sub
#End Region

#Region "Driving the windows"
    Public Function OpenForms() As List(Of Form)
        For attempt As Integer = 1 To 5
            Try
                Return Application.OpenForms.Cast(Of Form)().Where(Function(f) Not f.IsDisposed).ToList()
            Catch ex As InvalidOperationException
                Thread.Sleep(20)
            End Try
        Next
        Return New List(Of Form)
    End Function

    Private Function IsMessageBox(ByVal frm As Form) As Boolean
        Return frm.GetType().Name = "MessageBoxForm"
    End Function

    ''' <summary>Waits until the condition holds, checking it on the test's thread.</summary>
    Public Sub WaitUntil(ByVal condition As Func(Of Boolean), ByVal what As String)
        Dim until As Date = Now + Timeout
        Do Until condition()
            If Now > until Then Throw New TimeoutException($"Waited for {what}; open: {String.Join(", ", OpenForms().Select(Function(f) f.GetType().Name & " '" & OnUi(f, Function() f.Text) & "'" & If(IsMessageBox(f), ": " & MessageText(f), "")))}")
            If mUiError IsNot Nothing Then Throw New Exception("The program's thread failed", mUiError)
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Waits for a shown form of the type (and, if given, the condition) and returns it.</summary>
    Public Function WaitForm(Of T As Form)(Optional ByVal condition As Func(Of T, Boolean) = Nothing) As T
        Dim found As T = Nothing
        WaitUntil(Function()
                      found = OpenForms().OfType(Of T)().LastOrDefault(Function(f) f.IsHandleCreated AndAlso f.Visible AndAlso (condition Is Nothing OrElse condition(f)))
                      Return found IsNot Nothing
                  End Function, GetType(T).Name)
        Return found
    End Function

    ''' <summary>Runs the function on the form's UI thread and returns its result; a window that does
    ''' not answer in time (Mono drops calls to a closing dialog) fails the test instead of hanging it.</summary>
    Public Function OnUi(Of R)(ByVal frm As Control, ByVal work As Func(Of R)) As R
        Dim pending As IAsyncResult = frm.BeginInvoke(work)
        If Not pending.AsyncWaitHandle.WaitOne(Timeout) Then Throw New TimeoutException("No answer from " & frm.GetType().Name)
        Return CType(frm.EndInvoke(pending), R)
    End Function

    Public Sub OnUi(ByVal frm As Control, ByVal work As Action)
        OnUi(frm, Function()
                      work()
                      Return True
                  End Function)
    End Sub

    ''' <summary>Clicks without waiting, for a click may open a modal window.</summary>
    Public Sub Click(ByVal owner As Control, ByVal item As ToolStripItem)
        owner.BeginInvoke(New Action(Sub() item.PerformClick()))
    End Sub

    Public Sub Click(ByVal button As Button)
        button.BeginInvoke(New Action(Sub() button.PerformClick()))
    End Sub

    ''' <summary>Starts an action on the form's thread without waiting for it.</summary>
    Public Sub Post(ByVal frm As Control, ByVal work As Action)
        frm.BeginInvoke(work)
    End Sub

    ''' <summary>Runs an X tool (xwininfo, xdotool) with the arguments and returns what it printed.</summary>
    Public Function RunTool(ByVal program As String, ByVal arguments As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>Clicks the point of the control with the X pointer, as a user does (button 3: right):
    ''' some of Mono's faults show only so.</summary>
    Public Sub XClick(ByVal ctl As Control, ByVal p As Point, Optional ByVal button As Integer = 1)
        Dim onScreen As Point = OnUi(ctl, Function() ctl.PointToScreen(p))
        RunTool("xdotool", $"mousemove {onScreen.X} {onScreen.Y} click {button}")
    End Sub

    Private Function MessageText(ByVal box As Form) As String
        Dim field As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(field Is Nothing, box.Text, CStr(field.GetValue(box)))
    End Function

    ''' <summary>Waits for a message box, answers it and returns its text.</summary>
    Public Function AnswerMessage(Optional ByVal answer As DialogResult = DialogResult.OK) As String
        Dim box As Form = Nothing
        WaitUntil(Function()
                      box = OpenForms().FirstOrDefault(Function(f) IsMessageBox(f) AndAlso f.IsHandleCreated AndAlso f.Visible)
                      Return box IsNot Nothing
                  End Function, "a message box")
        Dim text As String = OnUi(box, Function() MessageText(box))
        Post(box, Sub() box.DialogResult = answer)
        WaitUntil(Function() Not box.Visible OrElse box.IsDisposed, "the message box to close")
        Return text
    End Function

    ''' <summary>Fills the login dialog and presses OK.</summary>
    Public Sub LogIn(ByVal userName As String, ByVal password As String)
        Dim login As Launcher.frmLogin = WaitForm(Of Launcher.frmLogin)()
        OnUi(login, Sub()
                        login.txtUserName.Text = userName
                        login.txtPassword.Text = password
                    End Sub)
        Click(CType(login.AcceptButton, Button))
    End Sub

    ''' <summary>Starts the launcher, signs in as Admin and returns the window once its modules show.</summary>
    Public Function StartSignedIn() As Launcher.frmMain
        StartLauncher()
        LogIn("Admin", "admin")
        Dim main As Launcher.frmMain = WaitForm(Of Launcher.frmMain)()
        WaitUntil(Function() OnUi(main, Function() main.mnuFileDisconnect.Enabled), "the sign-in")
        Return main
    End Function
#End Region
End Module

''' <summary>The base of every test class: each test starts with Reset and ends with StopUi.</summary>
Public MustInherit Class UiTest
    Implements IDisposable

    Public Sub New()
        Reset()
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        StopUi()
    End Sub
End Class
