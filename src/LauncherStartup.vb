' Starts the desktop application: it installs global error handlers, sets DPI awareness, visual
' styles and the WPF culture, and then prepares both SQL connections through LoadInitData before
' any form exists. LoadInitData has to run first because it hands the connections to the shared
' helpers and fills GlobalSettings from tblPreferences, and the later setting checks read those
' settings. Main then takes one of three paths: a command-line login followed by an action, a
' start screen for one company, or the main form run directly. Errors from the forms thread and
' the app domain go to ShowErr.
Option Compare Text

Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports RKbaseCommon
Imports RKbaseCommon.ErrHandler
Imports RKbaseCommon.ExternalFunc
Imports RKbaseCommon.MSSqlHelper
Imports RKbaseControlLib.RKMessageBoxForm
Imports RKbaseCommon.ConnectionPassword
Imports RKbaseCommon.CommonRes
Imports System.Runtime.InteropServices

Class LauncherStartup

    <DllImport("user32.dll")>
    Private Shared Function SetProcessDPIAware() As Boolean
    End Function

    Public Shared Sub Main(ByVal arguments As String())
        Try
            AddHandler Forms.Application.ThreadException, AddressOf App_ThreadException
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException


            ' SetProcessDPIAware only exists on Windows NT 6 and later, so the call is guarded by
            ' the version check.
            If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6 Then
                SetProcessDPIAware()
            End If
            Forms.Application.EnableVisualStyles()

            ' WinForms requires this call before the first window is created.
            Forms.Application.SetCompatibleTextRenderingDefault(False)
            ' If the culture cannot be applied, the error is swallowed and the application keeps
            ' the default WPF language.
            Try
                Dim sCult As String = RKbaseCommon.CommonRes.ConfigStr("CultureInfo", "bg-BG")
                SetWpfLanguage(sCult)
            Catch ex As Exception

            End Try

            If Debugger.IsAttached Then
                Logging = True
            End If

            Dim conn As New SqlConnection(ConfigStr("Conn.ConnectionString", ""))
            Dim connusers As New SqlConnection(ConfigStr("ConnUsers.ConnectionString", ""))
            LoadInitData(connusers, conn)

            Dim frm As New frmLogin
            Dim MainForm As frmMain
            ' The setting is only available after LoadInitData, because that call loads
            ' tblPreferences into GlobalSettings.
            If RKbaseCommon.CommonRes.SettingBool("RoleBasedRights") OrElse RKbaseCommon.CommonRes.ConfigBool("RoleBasedRights", False) Then
                MainForm = New frmMain2
            Else
                MainForm = New frmMain
            End If
            MainForm.Conn = conn
            MainForm.ConnUsers = connusers
            If Not arguments Is Nothing AndAlso arguments.Length > 2 Then
                frm.Owner = MainForm
                Dim teamviewerid = String.Empty
                ' The arguments are user name, password and action. A fourth argument is optional.
                ' With fewer than three the start is the usual one.
                If arguments.Length > 3 Then
                    teamviewerid = arguments(3)
                End If
                ' CheckPassword returns Nothing when the login fails. In that case no action runs
                ' and Main ends without showing any window.
                Dim retcode = frm.CheckPassword(arguments(0), arguments(1))
                If Not retcode Is Nothing Then
                    CommandLine.ExecuteAction(arguments(2), teamviewerid)
                End If
            Else
                ' Option Compare Text makes this comparison case-insensitive, so "Lorrobex" also
                ' matches.
                If SettingStr("Company") = "lorrobex" AndAlso SettingBool("ShowStartScreen") Then
                    frm.Owner = MainForm

                    ' An automatic login is tried when the app config holds a UserName. If that
                    ' key is missing or the login fails, the login dialog is shown instead.
                    If ConfigurationManager.AppSettings("UserName") IsNot Nothing AndAlso
                        Not frm.CheckPassword(ConfigurationManager.AppSettings("UserName"),
                                              ConfigurationManager.AppSettings("Password")) Is Nothing Then
                        Dim action As IRKbaseAction = LoadProgram("StartScreen", "Start")
                        MainForm.UserName = System.Configuration.ConfigurationManager.AppSettings("UserName")
                        MainForm.Password = System.Configuration.ConfigurationManager.AppSettings("Password")
                        ' The StartScreen action builds the form with MainForm as its context, and
                        ' that form then becomes the message-loop form.
                        Dim startScreen As Forms.Form = action.DoAction("", MainForm)
                        Forms.Application.Run(startScreen)
                    Else
                        ' If the dialog is cancelled, nothing is run and the application exits.
                        If frm.ShowDialog() = Forms.DialogResult.OK Then
                            Dim action As IRKbaseAction = LoadProgram("StartScreen", "Start")
                            MainForm.UserName = frm.txtUserName.Text
                            MainForm.Password = frm.txtPassword.Text
                            Dim startScreen As Forms.Form = action.DoAction("", MainForm)
                            Forms.Application.Run(startScreen)
                        End If
                    End If
                Else
                    ' CommonRes.MainWindow is only set on this path.
                    CommonRes.MainWindow = MainForm
                    Forms.Application.Run(MainForm)
                End If
            End If

        Catch ex As Exception
            ShowErr(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Gives WPF elements the configured culture for formatting, with bg-BG as the default. It
    ''' stands in a Sub of its own so that a runtime without WPF fails only at this call.
    ''' </summary>
    Private Shared Sub SetWpfLanguage(ByVal sCult As String)
        FrameworkElement.LanguageProperty.OverrideMetadata(
            GetType(FrameworkElement),
            New FrameworkPropertyMetadata(
            System.Windows.Markup.XmlLanguage.GetLanguage(sCult)))
    End Sub

    Public Shared Sub LoadInitData(ByRef ConnUsers As SqlConnection, ByRef Conn As SqlConnection)
        ' WSID is only added to Conn. A semicolon is inserted only when one is missing, so
        ' "Server=s;Database=d" becomes "Server=s;Database=d;WSID=PC1;" instead of the WSID being
        ' merged into the Database value.
        Dim cnsb As New SqlConnectionStringBuilder(
            Conn.ConnectionString &
            IIf(Conn.ConnectionString.EndsWith(";"), "", ";") &
            $"WSID={My.Computer.Name};")
        cnsb.MultipleActiveResultSets = True
        ' A password that contains a hyphen is treated as encrypted and decrypted. Any other
        ' password is used as it stands.
        If cnsb.Password.Contains("-") Then cnsb.Password = Decrypt(cnsb.Password)
        Conn.ConnectionString = cnsb.ToString
        cnsb = New SqlConnectionStringBuilder(ConnUsers.ConnectionString)
        cnsb.MultipleActiveResultSets = True
        If cnsb.Password.Contains("-") Then cnsb.Password = Decrypt(cnsb.Password)
        ConnUsers.ConnectionString = cnsb.ToString

        ' These assignments publish the finished connections as shared state, which the helper
        ' initialisers and later code rely on.
        RKbaseCommon.ExternalFunc.Conn = Conn
        DataConnection = Conn
        UserConnection = ConnUsers
        InitGlobalMSSqlHelper(Conn)
        InitUserDbGlobalMSSqlHelper(ConnUsers)

        Dim apppath As String = Forms.Application.StartupPath
        ' CreateDirectory does nothing when the folder already exists. The loop then empties the
        ' folder, and any file that cannot be deleted stops the cleanup silently.
        My.Computer.FileSystem.CreateDirectory(apppath & "\temp")
        Try
            For Each f As String In My.Computer.FileSystem.GetFiles(apppath & "\temp")
                File.Delete(f)
            Next
        Catch ex As Exception

        End Try

        Dim cmd As New SqlCommand("select * from tblPreferences", ConnUsers)
        ConnUsers.Open()
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        While reader.Read()
            ' A row whose Name is already present is skipped, so the first occurrence of a name
            ' wins and settings that are already loaded are kept.
            If Not CommonRes.GlobalSettings.Contains(GetStr(reader.Item("Name"))) Then
                CommonRes.GlobalSettings.Add(GetStr(reader.Item("Value")), GetStr(reader.Item("Name")), Nothing, Nothing)
            End If
        End While
        reader.Close()

        ConnUsers.Close()

        ' The Client setting falls back to the Company setting when it is not present.
        CurrentClient = New RKBaseClient(SettingStr("Client", SettingStr("Company")))
    End Sub

    Private Shared Sub AppDomain_UnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        ' ExceptionObject is not always an Exception. A non-Exception object is shown as plain
        ' text in a WPF message box.
        If TypeOf e.ExceptionObject Is Exception Then
            ShowErr(DirectCast(e.ExceptionObject, Exception), "")
        ElseIf e.ExceptionObject IsNot Nothing Then
            System.Windows.MessageBox.Show(e.ExceptionObject.ToString(), "DraroVo", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Shared Sub App_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        ShowErr(e.Exception, "")
    End Sub

End Class
