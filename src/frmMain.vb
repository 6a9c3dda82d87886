' The launcher's main window signs a user in when it is first activated, either with stored
' credentials or through a login dialog, and then fills the module tree from APPMGR rows the user
' has rights to. Selecting a module node rebuilds the view, report, posting, program and tools
' menus for that module. A click on a menu item, toolbar button or task-list entry passes that
' row's COUNTER to StartForm or StartPosting. Those methods reread the full row, create the item
' object (a built-in form or a class loaded from an assembly by reflection), copy every column
' into its ItemProperties and call Execute. State shared across methods includes
' CommonRes.CurrentUser, the ConnUsers connection, MenuOrderBy and per-user registry keys for
' preferences and expanded nodes. Option Compare Text makes every = and <> between strings here
' case-insensitive, so a UserRights value of "y" passes the "Y" checks.
Option Compare Text
#Region "Imports"
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Configuration
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Globalization
Imports RKbaseCommon
Imports RKbaseCommon.CommonRes
Imports RKbaseControlLib
Imports Microsoft.Win32

#End Region

Public Class frmMain
#Region "Variables"
    ''' <summary>
    ''' Report items come from both the R and M keys. When GetModuleMenu inserts the separator
    ''' before the first M item it adds a Nothing entry here. All four item lists are cleared on
    ''' every module selection.
    ''' </summary>
    Protected mReportData As New ArrayList
    Protected mPostingData As New ArrayList
    Protected mProgramData As New ArrayList
    Protected mToolsData As New ArrayList
    ''' <summary>
    ''' Parallel to mnuTaskList.DropDownItems: entry i holds the APPMGR counter of drop-down item i,
    ''' and TaskListItem_Click finds it by the clicked item's index.
    ''' </summary>
    Protected mTaskListData As New ArrayList
    Protected mODBCConnStr As String
    Protected mOneRunningInstance As Boolean
    Protected mShowToolbar As Boolean
    ''' <summary>
    ''' COUNTER of the menu item last hovered over, set by SubMenuItem_Select. Every top-level menu
    ''' click resets it to 0.
    ''' </summary>
    Protected miCurrCounter As Integer
    Protected mMessaging As Boolean
    ''' <summary>
    ''' Created by reflection in SetMenuAfterLogin only when messaging is on. It is declared
    ''' WithEvents so that mfrmWarnings_StatusChanged receives its StatusChanged events.
    ''' </summary>
    Protected WithEvents mfrmWarnings As IWarningMgr

    ''' <summary>
    ''' Read from the registry preferences and handed to frmParMgr as the "CloseSmallQM" item
    ''' property.
    ''' </summary>
    Protected mbCloseSmallQM As Boolean
    Private mbShiftKeyDown As Boolean
    ''' <summary>
    ''' Set in the Load handler from the CustomMode app setting. When true, the launcher stays
    ''' hidden and opens only the configured view or program.
    ''' </summary>
    Protected mCustomMode As Boolean
    ''' <summary>
    ''' Raw SQL appended after ORDER BY in every APPMGR menu query. The Load handler and GetModules
    ''' fill it from the Launcher_MenuOrderBy setting, with "[SEQ_NUM]" as the default.
    ''' </summary>
    Private Property MenuOrderBy As String
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The UI culture is set before InitializeComponent so that the designer resources load in that
    ''' culture. Window position, registry preferences and font scaling are applied after the
    ''' controls exist, because LoadPreferences touches tlbShorts.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            Dim RsSettings As New System.Configuration.AppSettingsReader
            Dim stringCultureInfo As String = CStr(RsSettings.GetValue("CultureInfo", GetType(String)))
            ' In VB an empty string equals Nothing, so an empty CultureInfo value also leaves the
            ' thread culture unchanged. A missing key makes AppSettingsReader throw
            ' InvalidOperationException, which is caught below.
            If stringCultureInfo <> Nothing Then
                Thread.CurrentThread.CurrentUICulture = New CultureInfo(stringCultureInfo)
            End If
        Catch objException As InvalidOperationException
            ' Handle errors reading the application File here.
            MsgBox(objException.Message)
        End Try

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.StartPosition = FormStartPosition.Manual
        ' The Load handler reads the saved position again for non-custom mode. The value saved in
        ' the Closed handler under the same "Launcher" name is what both reads restore.
        LoadFormPos(Me, "Launcher")
        LoadPreferences()
        Dim globalFontSizeIncrease As Double = SettingDbl("GlobalFontSizeIncrease", 0)
        Dim localFontSizeIncrease As Double = RegistryDbl("Preferences", "LocalFontSizeIncrease", 0.0)
        ' Global and local increases add up. For example, 1.5 + 0.5 = 2 turns a 9 pt menu font
        ' into 11 pt. Only a positive total is applied, and the style is forced to Regular.
        Dim totalIncrease As Single = globalFontSizeIncrease + localFontSizeIncrease
        If totalIncrease > 0F Then
            MainMenu.Font = New Drawing.Font(MainMenu.Font.FontFamily, CSng(MainMenu.Font.Size) + totalIncrease, Drawing.FontStyle.Regular)
            tvModules.Font = New Drawing.Font(tvModules.Font.FontFamily, CSng(tvModules.Font.Size) + totalIncrease, Drawing.FontStyle.Regular)
        End If
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Backing fields for credentials that a caller may set before the first activation. If
    ''' UserName is still empty, OnActivated fills both fields from the UserName and Password app
    ''' settings.
    ''' </summary>
    Private mUserName As String
    Private mPassword As String


    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal Value As String)
            mUserName = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal Value As String)
            mPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter also copies the string into CommonRes.ODBCConnStr, so code that reads the shared
    ''' value sees the same connection string.
    ''' </summary>
    Public Property ODBCConnStr() As String
        Get
            Return mODBCConnStr
        End Get
        Set(ByVal Value As String)
            mODBCConnStr = Value
            CommonRes.ODBCConnStr = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Activated fires each time the window gains focus. OnActivated relies on its Static flag so
    ''' that the login flow runs only once.
    ''' </summary>
    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        OnActivated()
    End Sub

    ''' <summary>
    ''' bMessage is Static, so it keeps its value across calls. The first call runs the sign-in,
    ''' later activations only stop the taskbar flashing, and the flag is never reset.
    ''' </summary>
    Public Sub OnActivated()
        Static bMessage As Boolean
        ' Set the Stop flag in the FlashWindowEx function
        FlashWindow(Me, enuFlashOptions.FLASHW_STOP, 0)

        ' Custom mode hides the launcher and sets bMessage so the normal login below is skipped.
        ' It then signs in with the CustomModeUser value and opens the configured view or program.
        ' Any exception in this block closes the launcher.
        If mCustomMode Then
            Try
                Me.Hide()
                bMessage = True
                Dim fLogin As New frmLogin
                Dim LoginCredentials As String = System.Configuration.ConfigurationManager.AppSettings("CustomModeUser")
                fLogin.Owner = Me
                ' CustomModeUser holds two dot-separated parts: the text before the first dot is
                ' the user name and the next part is the password.
                fLogin.CheckPassword(LoginCredentials.Split("."c)(0), LoginCredentials.Split("."c)(1))
                Dim ViewName As String = System.Configuration.ConfigurationManager.AppSettings("ViewName")
                If ViewName <> "" Then
                    ' ViewName is split on its dots. The second part is passed as LoadView's first
                    ' argument and the first part as its second.
                    Dim frmCustomView As Form = RKbaseCommon.CommonRes.LoadView(ViewName.Split("."c)(1), ViewName.Split("."c)(0))
                    ' The launcher is hidden in custom mode, so closing the custom view closes the
                    ' launcher as well.
                    AddHandler frmCustomView.FormClosed, AddressOf CustomFormClosed
                    frmCustomView.Show()
                End If
                Dim programName As String = System.Configuration.ConfigurationManager.AppSettings("ProgramName")
                If programName <> "" Then
                    Dim frmProgram As RKbaseCommon.CommonRes.IRKbaseItemObject = RKbaseCommon.CommonRes.LoadProgram(programName.Split("."c)(1), programName.Split("."c)(0))
                    frmProgram.Execute()
                End If
            Catch ex As Exception
                Me.Close()
            End Try
        End If

        If Not bMessage Then
            Dim fLogin As New frmLogin
            Dim res As DialogResult
            bMessage = True
            ' App-setting credentials are used only when no user name was set beforehand. The
            ' Password setting is taken together with it.
            If String.IsNullOrEmpty(Me.UserName) AndAlso System.Configuration.ConfigurationManager.AppSettings("UserName") IsNot Nothing Then
                Me.UserName = System.Configuration.ConfigurationManager.AppSettings("UserName")
                Me.Password = System.Configuration.ConfigurationManager.AppSettings("Password")
            End If
            If Not String.IsNullOrEmpty(Me.UserName) Then
                fLogin.Owner = Me
                ' A non-Nothing result from CheckPassword counts as a successful silent login. If
                ' the stored credentials fail, the login dialog is shown instead.
                If fLogin.CheckPassword(Me.UserName, Me.Password) IsNot Nothing Then
                    res = DialogResult.OK
                Else
                    res = fLogin.ShowDialog(Me)
                End If
            Else
                res = fLogin.ShowDialog(Me)
            End If


            ' The module tree and menus are built only after a successful login. LoadToolbar is
            ' called either way, but it exits at once when no user is current.
            If res = DialogResult.OK Then
                GetModules()
                SetMenuAfterLogin()
            End If

            LoadToolbar()
        End If
    End Sub

    Private Sub CustomFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Enables the connected state of the File menu. It shows the administrative items only to
    ''' users whose UserRights is "Y"; Preferences is shown to everyone.
    ''' </summary>
    Private Sub SetMenuAfterLogin()
        mnuFileDisconnect.Enabled = True
        mnuFileLogDiffUser.Enabled = True
        mnuFileConnect.Enabled = False
        mnuAdmin.Visible = True
        mnuAdminSaveToLog.Visible = (CommonRes.CurrentUser.UserRights = "Y")
        mnuAdminSystem.Visible = (CommonRes.CurrentUser.UserRights = "Y")
        mnuAdminSystemNew.Visible = (CommonRes.CurrentUser.UserRights = "Y")
        mnuAdminSep1.Visible = (CommonRes.CurrentUser.UserRights = "Y")
        mnuAdminSystemPreferences.Visible = True
        mnuAdminUserManager.Visible = (CommonRes.CurrentUser.UserRights = "Y")
        mnuResetPassword.Visible = (CommonRes.CurrentUser.UserRights = "Y")
        mnuGeneratePassword.Visible = (CommonRes.CurrentUser.UserRights = "Y")
        mnuGlobalPref.Visible = (CommonRes.CurrentUser.UserRights = "Y")
        mnuSlideShow.Visible = (CommonRes.CurrentUser.UserRights = "Y")
        ' With no SystemTitle setting, the window caption falls back to the name in the first row
        ' of the Company table.
        If CommonRes.SettingStr("SystemTitle", "") = "" Then
            Me.Text = "RedKey [" & RKbaseCommon.MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("select top 1 CompanyName from Company") & "] - " & CommonRes.CurrentUser.EmployeeFullName
        Else
            Me.Text = "RedKey [" & CommonRes.SettingStr("SystemTitle", "") & "] - " & CommonRes.CurrentUser.EmployeeFullName
        End If
        ' When messaging is on, the warnings manager is created from CustCommon.dll in the
        ' launcher's own folder. If loading fails the exception is swallowed: mfrmWarnings stays
        ' unset and the status label keeps its previous visibility.
        If mMessaging Then
            Try
                Dim assm As Assembly = Assembly.LoadFrom(System.IO.Path.Combine(AssemblyPath(), "CustCommon.dll"))
                mfrmWarnings = CType(assm.CreateInstance("CustCommon.clsWarnings"), IWarningMgr)
                ToolStripStatusLabel2.Visible = True
            Catch ex As Exception
            End Try
        Else
            ToolStripStatusLabel2.Visible = False
        End If
        ' The login is written with id 0. Only the user switch passes a parsed employee id when it
        ' logs the previous user out.
        RKbaseCommon.CommonRes.LogAccess("LogIn", Nothing, 0)
    End Sub

    Private Function AssemblyPath() As String
        Dim codeBase As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        Dim uriCodeBase As UriBuilder = New UriBuilder(codeBase)
        Dim Path As String = Uri.UnescapeDataString(uriCodeBase.Path)

        Return System.IO.Path.GetDirectoryName(Path)
    End Function

    Private Sub mnuFileConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileConnect.Click
        Dim fLogin As New frmLogin
        Dim res As DialogResult
        res = fLogin.ShowDialog(Me)
        If res = DialogResult.OK Then
            GetModules()
            SetMenuAfterLogin()
        End If
    End Sub

    ''' <summary>
    ''' The user is asked only when tracked item forms are open, and answering No leaves everything
    ''' as it was. After disconnecting, the menus and tree are cleared, but CommonRes.CurrentUser is
    ''' not reset here.
    ''' </summary>
    Private Sub mnuFileDisconnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileDisconnect.Click
        If RKbaseCommon.CommonRes.ActiveForms.Forms.Count > 0 Then
            If MsgBox(RKbaseCommon.CommonRes.CommonResManager.GetString("strAMClosing"), _
            MsgBoxStyle.YesNo, "RedKey") <> MsgBoxResult.Yes Then
                Exit Sub
            Else
                CloseOpenForms()
            End If
        End If

        mnuAdmin.Visible = False
        HideMenus()
        tvModules.Nodes.Clear()
        mnuFileDisconnect.Enabled = False
        mnuFileLogDiffUser.Enabled = False
        mnuFileConnect.Enabled = True
        RKbaseCommon.CommonRes.LogAccess("LogOut", Nothing, 0)
    End Sub

    ''' <summary>
    ''' Closing a form removes it from Application.OpenForms and shifts later forms down, so the
    ''' index steps back to test the same slot again. The upper bound is fixed when the loop starts,
    ''' and the guard skips indexes past the shrunken count. For example, with [Launcher, A, B], A
    ''' is closed at i=1, then B is closed at i=1 again, and i=2 is skipped. Forms tagged "Launcher"
    ''' are kept.
    ''' </summary>
    Private Sub CloseOpenForms()
        For i As Integer = 0 To Application.OpenForms.Count - 1
            If i < Application.OpenForms.Count Then
                If Application.OpenForms(i).Tag Is Nothing OrElse Application.OpenForms(i).Tag <> "Launcher" Then
                    Application.OpenForms(i).Close()
                    i -= 1
                End If
            End If
        Next
        ' Empties the CommonRes list of tracked item forms so that it agrees with the forms just
        ' closed.
        RKbaseCommon.CommonRes.ActiveForms.Clear()
    End Sub

    ''' <summary>
    ''' Shows the login dialog. On success the previous user's forms are closed and the logout is
    ''' written under the previous user before the new user becomes current.
    ''' </summary>
    Private Sub mnuFileLogDiffUser_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileLogDiffUser.Click
        Dim fLogin As New frmLogin
        Dim res As DialogResult
        Dim oldUser As RKbaseUser = CommonRes.CurrentUser
        res = fLogin.ShowDialog(Me)
        If res = DialogResult.OK Then
            ' The sign-in made the new user current: the old one stays until its forms are closed
            ' and its logout is written.
            Dim newUser As RKbaseUser = CommonRes.CurrentUser
            CommonRes.CurrentUser = oldUser
            Dim id As Integer
            If Not Integer.TryParse(CommonRes.CurrentUser.EmployeeID, id) Then
                MsgBox("User account is invalid.", MsgBoxStyle.OkOnly, "RedKey")
            End If
            ' The launcher itself is always in OpenForms, so a count above 1 means another window
            ' is open.
            If RKbaseCommon.CommonRes.ActiveForms.Forms.Count > 0 OrElse Application.OpenForms.Count > 1 Then
                If MsgBox(RKbaseCommon.CommonRes.CommonResManager.GetString("strAMClosing"), _
                MsgBoxStyle.YesNo, "RedKey") <> MsgBoxResult.Yes Then
                    ' Answering No keeps the previous user current. The new sign-in is dropped
                    ' because newUser is never restored.
                    Exit Sub
                Else
                    CloseOpenForms()
                End If
            End If
            ' id is 0 when EmployeeID did not parse, and the logout is still written with that
            ' value.
            RKbaseCommon.CommonRes.LogAccess("LogOut", Nothing, id)
            CommonRes.CurrentUser = newUser

            GetModules()
            SetMenuAfterLogin()

        End If
    End Sub

    ''' <summary>
    ''' Answering No cancels the close. Answering Yes only clears the tracked list; the other forms
    ''' then close with the application. The Exit entry is logged whenever the close is not
    ''' cancelled.
    ''' </summary>
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If RKbaseCommon.CommonRes.ActiveForms.Forms.Count > 0 OrElse Application.OpenForms.Count > 1 Then
            If MsgBox(RKbaseCommon.CommonRes.CommonResManager.GetString("strAMClosing"), _
            MsgBoxStyle.YesNo, "RedKey") <> MsgBoxResult.Yes Then
                e.Cancel = True
                Exit Sub
            Else
                RKbaseCommon.CommonRes.ActiveForms.Clear()
            End If
        End If
        RKbaseCommon.CommonRes.LogAccess("Exit", Nothing, 0)
    End Sub

    ''' <summary>
    ''' Rebuilds the module tree from APPMGR rows whose FUNCTION is '0', in MenuOrderBy order. A row
    ''' with an empty JUMP_TO becomes a leaf for one module. Any other row becomes a group whose
    ''' children are the rows whose GRP_SEQ equals the fourth character of JUMP_TO. Rows whose
    ''' rights are "N" are skipped. A node's Tag holds its ModuleData, and group nodes have a
    ''' Nothing Tag, which AfterSelect reads as "no menus".
    ''' </summary>
    Public Sub GetModules()
        Dim TempDA As New Data.SqlClient.SqlDataAdapter
        Dim TempCmd As New Data.SqlClient.SqlCommand
        Dim TempDT As New Data.DataTable
        Dim TempModulesDT As New Data.DataTable
        Dim myTempDR As Data.DataRow
        Dim myModuleDR As Data.DataRow
        Dim SQL As String
        Dim Rights As String
        tvModules.BeginUpdate()
        tvModules.Nodes.Clear()
        TempCmd.Connection = ConnUsers
        If String.IsNullOrEmpty(Me.MenuOrderBy) Then
            Me.MenuOrderBy = SettingStr("Launcher_MenuOrderBy", "[SEQ_NUM]")
        End If
        SQL = "SELECT [COUNTER],[DESCRIPTION],[MENU],[MENU_KEY],[FUNCTION],[MODULE],[GRP_SEQ],[SEQ_Num],[JUMP_TO],[HELP_FILE] FROM APPMGR WHERE [FUNCTION] = '0'" & _
        "ORDER BY " & Me.MenuOrderBy
        TempCmd.CommandText = SQL
        TempDA.SelectCommand = TempCmd
        TempDA.Fill(TempDT)
        ' The key is opened before the tree is filled and is read only after EndUpdate, when every
        ' top-level node has its final index. It is Nothing when the key was never created.
        Dim regKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Launcher", True)

        For Each myTempDR In TempDT.Rows
            ' CheckUserRights returns the right code for the row's COUNTER. "N" hides the entry
            ' and any other value is stored in ModuleData.Right, which StartPosting later passes
            ' on as DataControlMode.
            Rights = CommonRes.CheckUserRights(myTempDR("COUNTER"))
            If CommonRes.GetStr(myTempDR("JUMP_TO")).Trim() = "" Then
                If Rights <> "N" Then
                    Dim mData As New CommonRes.ModuleData
                    mData.Description = Trim(CommonRes.GetStr(myTempDR("DESCRIPTION")))
                    mData.Right = Rights
                    mData.mType = 0
                    mData.HelpIndex = Trim(CommonRes.GetStr(myTempDR("HELP_FILE")))
                    mData.Module = Trim(CommonRes.GetStr(myTempDR("MODULE")))
                    Dim tnode As New TreeNode(Trim(CommonRes.GetStr(myTempDR("MENU"))))
                    tnode.Tag = mData
                    tnode.ImageIndex = 1
                    tnode.SelectedImageIndex = 1
                    tvModules.Nodes.Add(tnode)
                End If

            Else
                Dim itemsFound As Integer = 0
                ' The child table is reused for every group, so its rows are cleared first.
                ' Without this, the previous group's children would be added to this group as
                ' well.
                TempModulesDT.Clear()
                Dim tnode As New TreeNode(Trim(CommonRes.GetStr(myTempDR("MENU"))))
                tnode.Tag = Nothing
                tvModules.Nodes.Add(tnode)
                SQL = "SELECT [COUNTER],[DESCRIPTION],[MENU],[MENU_KEY],[FUNCTION],[MODULE],[GRP_SEQ],[SEQ_Num],[JUMP_TO],[HELP_FILE] FROM APPMGR WHERE [GRP_SEQ] = @grpSeq" & _
                                       " ORDER BY " & Me.MenuOrderBy
                TempCmd.CommandText = SQL
                TempCmd.Parameters.Clear()
                ' Mid is 1-based, so this takes the fourth character. For example, a JUMP_TO of
                ' "ABC5" selects the rows with GRP_SEQ 5. The command is shared with the top-level
                ' query, so the parameters are cleared before this one is added.
                TempCmd.Parameters.AddWithValue("@grpSeq", Mid(CommonRes.GetStr(myTempDR("JUMP_TO")), 4, 1))
                TempDA.Fill(TempModulesDT)

                For Each myModuleDR In TempModulesDT.Rows
                    Rights = CommonRes.CheckUserRights(myModuleDR("COUNTER"))
                    If Rights <> "N" Then
                        itemsFound += 1
                        Dim mData As New CommonRes.ModuleData
                        mData.Description = Trim(CommonRes.GetStr(myModuleDR("DESCRIPTION")))
                        mData.Right = Rights
                        mData.mType = 0
                        mData.HelpIndex = Trim(CommonRes.GetStr(myModuleDR("HELP_FILE")))
                        mData.Module = Trim(CommonRes.GetStr(myModuleDR("MODULE")))
                        Dim tnode2 As New TreeNode(Trim(CommonRes.GetStr(myModuleDR("MENU"))))
                        tnode2.Tag = mData
                        tnode2.ImageIndex = 1
                        tnode2.SelectedImageIndex = 1
                        tnode.Nodes.Add(tnode2)
                    End If
                Next
                ' A group with no children the user may see is removed, so it never appears empty
                ' in the tree.
                If itemsFound = 0 Then
                    tnode.Remove()
                End If
            End If
        Next
        tvModules.EndUpdate()
        If Not regKey Is Nothing Then
            For Each module1 As TreeNode In tvModules.Nodes
                ' Value names are node indexes, not texts. If rights change which top-level nodes
                ' appear, a remembered expansion moves to another node. A value stored as the text
                ' "True" converts to True, and a missing value gives Nothing, which is False.
                If regKey.GetValue(module1.Index) Then module1.Expand()
            Next
            regKey.Close()
        End If
        ' Selecting the first node raises AfterSelect, which builds the menus for that module.
        If tvModules.Nodes.Count > 0 Then tvModules.SelectedNode = tvModules.Nodes(0)
        TempDT.Dispose()
        TempModulesDT.Dispose()
    End Sub

    ''' <summary>
    ''' Only top-level nodes are recorded. Their expanded state is stored as a value named after the
    ''' node's index.
    ''' </summary>
    Private Sub tvModules_AfterExpandCollapse(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvModules.AfterExpand, tvModules.AfterCollapse
        ' GetModules reads this back: the value name is the top-level node's index.
        If e.Node.Parent Is Nothing Then Registry.CurrentUser.CreateSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Launcher").SetValue(e.Node.Index, e.Node.IsExpanded)
    End Sub

    ''' <summary>
    ''' Ordering by FUNCTION descending prefers a FUNCTION '1' row over a '0' row for the module.
    ''' From that row, PROGDIR is returned when it is set, otherwise MENU. With no matching row the
    ''' function returns Nothing. It opens ConnUsers itself, so the connection must be closed when
    ''' it is called.
    ''' </summary>
    Private Function GetModuleName(ByVal ModuleCode As String) As String
        Dim UsersCmd As New SqlCommand
        UsersCmd.Parameters.AddWithValue("@code", ModuleCode)
        UsersCmd.Connection = ConnUsers
        Dim UsersDR As SqlDataReader
        ConnUsers.Open()
        UsersCmd.CommandText = "select top 1 [MENU],[PROGDIR] from APPMGR where [MODULE]=@code and ([FUNCTION]='0' or [FUNCTION]='1') order by [FUNCTION] desc"
        UsersDR = UsersCmd.ExecuteReader
        If UsersDR.Read Then
            If CommonRes.GetStr(UsersDR("PROGDIR")) <> Nothing Then
                GetModuleName = CommonRes.GetStr(UsersDR("PROGDIR"))
            Else
                GetModuleName = CommonRes.GetStr(UsersDR("MENU"))
            End If
        End If
        UsersDR.Close()
        ConnUsers.Close()
    End Function

    ''' <summary>
    ''' Only applies while the toolbar is shown: the tree is then placed 28 px from the panel top
    ''' and shortened by the same amount. tlbShorts_VisibleChanged also calls this handler.
    ''' </summary>
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        If Not tlbShorts.Visible Then
            Return
        End If

        tvModules.Height = Me.Panel1.Height - 28
        tvModules.Top = 28
    End Sub

    Private Sub HideMenus()
        mnuSubMenu.Visible = False
        mnuProgram.Visible = False
        mnuReport.Visible = False
        mnuPosting.Visible = False
        mnuTools.Visible = False
    End Sub

    ''' <summary>
    ''' Group nodes carry no ModuleData, so selecting one hides the item menus. DoEvents lets the
    ''' selection repaint before the menu queries run.
    ''' </summary>
    Private Sub tvModules_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvModules.AfterSelect
        If e.Node.Tag Is Nothing Then
            HideMenus()
            Exit Sub
        End If
        Application.DoEvents()
        GetModuleMenu(CType(e.Node.Tag, CommonRes.ModuleData))
    End Sub

    ''' <summary>
    ''' Queries APPMGR once for each FUNCTION key in the fixed order E, V, R, M, P, C, T, restricted
    ''' to rows allowed for the user or the user's group in this module. E and V items share
    ''' mnuSubMenu, and R and M share mnuReport. A menu's visibility is decided by its first key, so
    ''' the V and M passes see the result of E and R when they decide on a separator. For example,
    ''' two E items and one V item give Edit1, Edit2, a separator, View1.
    ''' </summary>
    Private Sub GetModuleMenu(ByVal ModData As CommonRes.ModuleData)
        Dim UsersDR As SqlDataReader
        Dim UsersCmd As New SqlCommand
        Dim SQL As String
        Dim Key() As String = {"E", "V", "R", "M", "P", "C", "T"}
        Dim myMenu As ToolStripMenuItem
        Dim bSeparatorInViews As Boolean
        Dim bSeparatorInReports As Boolean
        UsersCmd.Connection = ConnUsers
        UsersCmd.Connection.Open()
        Try
            MainMenu.ImageList = ImageList2
            mnuSubMenu.DropDownItems.Clear()
            mnuReport.DropDownItems.Clear()
            mnuProgram.DropDownItems.Clear()
            mnuPosting.DropDownItems.Clear()
            mnuTools.DropDownItems.Clear()
            mReportData.Clear()
            mPostingData.Clear()
            mProgramData.Clear()
            mToolsData.Clear()
            For I As Integer = 0 To 6
                Dim bAnyValues As Boolean = False
                ' A row is included when either the user table or the group table allows it, that
                ' is, when its MenuAllowed is anything other than 'N'.
                SQL = "SELECT [COUNTER],[Menu],[REPORT1],MENU_TYPE,MISC1 FROM APPMGR WHERE " & _
                "([COUNTER]  IN (SELECT [COUNTER] FROM tblUsers2Menus WHERE [MenuAllowed] <>'N' AND [UserUCode] = @userUCode) " & _
                "OR [COUNTER]  IN (SELECT [COUNTER] FROM tblGroups2Menus WHERE [MenuAllowed] <>'N' AND [GroupUCode] = @groupUCode)) " & _
                " AND [FUNCTION] =@function AND [MODULE] =@module " & _
                "ORDER BY  [FUNCTION] , " & Me.MenuOrderBy
                UsersCmd.CommandText = SQL
                UsersCmd.Parameters.Clear()
                UsersCmd.Parameters.AddWithValue("@userUCode", CommonRes.CurrentUser.UserUCode)
                UsersCmd.Parameters.AddWithValue("@groupUCode", CommonRes.CurrentUser.UserGroupUCode)
                UsersCmd.Parameters.AddWithValue("@function", Key(I))
                UsersCmd.Parameters.AddWithValue("@module", ModData.Module)
                UsersDR = UsersCmd.ExecuteReader
                Dim tMenu As ToolStripMenuItem
                Dim mData As ArrayList
                Dim clickHandler As EventHandler
                Select Case Key(I)
                    Case "E", "V"
                        tMenu = Me.mnuSubMenu
                        clickHandler = AddressOf SubMenuItem_Click
                    Case "R", "M"
                        tMenu = Me.mnuReport
                        mData = mReportData
                        clickHandler = AddressOf ReportItem_Click
                    Case "P"
                        tMenu = Me.mnuPosting
                        mData = Me.mPostingData
                        clickHandler = AddressOf PostingItem_Click
                    Case "C"
                        tMenu = Me.mnuProgram
                        mData = Me.mProgramData
                        clickHandler = AddressOf ProgramItem_Click
                    Case "T"
                        tMenu = Me.mnuTools
                        mData = Me.mToolsData
                        clickHandler = AddressOf ToolsItem_Click
                End Select

                bAnyValues = False
                ' Per key, rows with MENU_TYPE "S" and a MISC1 value become parent items keyed by
                ' MISC1. A later non-S row with the same MISC1 is nested under that parent. If its
                ' parent row comes later in the sort order, or the first S row for that key is the
                ' only one kept, the item goes to the top level instead.
                Dim dic As New Dictionary(Of String, ToolStripMenuItem)()
                While UsersDR.Read
                    Dim subItemsCount As Integer = 0
                    ' Report rows whose menu text starts with "@" are shown only to members of the
                    ' "Admin" group. The comparison is case-insensitive because of Option Compare
                    ' Text.
                    If InList(Key(I), "R", "M") _
                        AndAlso CurrentUser.UserGroupName <> "Admin" _
                        AndAlso Trim(CommonRes.GetStr(UsersDR("Menu"))).StartsWith("@") Then
                        Continue While
                    End If
                    bAnyValues = True

                    ' A separator is added before the first V item only when mnuSubMenu is already
                    ' visible, that is, when the E pass found items.
                    If Not bSeparatorInViews And mnuSubMenu.Visible And Key(I) = "V" Then
                        mnuSubMenu.DropDownItems.Add(New ToolStripSeparator())
                        bSeparatorInViews = True
                    End If
                    If Not bSeparatorInReports And mnuReport.Visible And Key(I) = "M" Then
                        mnuReport.DropDownItems.Add(New ToolStripSeparator())
                        mData.Add(Nothing)
                        bSeparatorInReports = True
                    End If

                    Dim icon As Image = Nothing
                    ' Report rows get the report icon (ImageList2 index 1) unless they are XML
                    ' reports or S-type parent rows.
                    If InList(Key(I), "R", "M") AndAlso
                        Not Trim(CommonRes.GetStr(UsersDR("REPORT1"))).EndsWith(".xml") AndAlso
                        CommonRes.GetStr(UsersDR("MENU_TYPE")) <> "S" Then

                        icon = ImageList2.Images(1)
                    Else
                        icon = Nothing
                    End If
                    ' The item's Name is the row's COUNTER as text. Every click and hover handler
                    ' parses it back with GetInt.
                    myMenu = New ToolStripMenuItem(Trim(CommonRes.GetStr(UsersDR("Menu"))) & If(subItemsCount > 0, String.Format(" ({0})", subItemsCount), ""),
                                                   icon,
                                                   clickHandler,
                                                   CommonRes.GetStr(UsersDR("COUNTER")))
                    If CommonRes.GetStr(UsersDR("MENU_TYPE")) = "S" AndAlso CommonRes.GetStr(UsersDR("MISC1")) <> Nothing Then
                        If Not dic.ContainsKey(CommonRes.GetStr(UsersDR("MISC1"))) Then dic.Add(CommonRes.GetStr(UsersDR("MISC1")), myMenu)
                    End If

                    If CommonRes.GetStr(UsersDR("MISC1")) <> Nothing AndAlso CommonRes.GetStr(UsersDR("MENU_TYPE")) <> "S" Then
                        If dic.ContainsKey(CommonRes.GetStr(UsersDR("MISC1"))) Then
                            dic(CommonRes.GetStr(UsersDR("MISC1"))).DropDownItems.Add(myMenu)
                        Else
                            tMenu.DropDownItems.Add(myMenu)
                        End If
                    Else
                        tMenu.DropDownItems.Add(myMenu)
                    End If
                    AddHandler myMenu.MouseHover, AddressOf SubMenuItem_Select
                End While
                ' The reader must be closed before the next pass calls ExecuteReader on the same
                ' connection.
                UsersDR.Close()
                ' Only the first key of each menu hides it. The V and M passes never hide a menu,
                ' so they cannot undo items added by E or R.
                If Not bAnyValues And (Key(I) = "E" Or Key(I) = "R" Or Key(I) = "P" Or Key(I) = "C" Or Key(I) = "T") Then
                    tMenu.Visible = False
                ElseIf bAnyValues Then
                    tMenu.Visible = True
                End If
            Next
        Finally
            ' A query that fails leaves the shared connection closed for the next caller.
            UsersCmd.Connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Shows the hovered item's view name, or its report file and query, in the status bar. Other
    ''' FUNCTION codes clear the text, and so does a counter with no matching row.
    ''' </summary>
    Private Sub SubMenuItem_Select(ByVal sender As Object, ByVal e As EventArgs)
        Dim cmd As New SqlCommand
        Dim SQL As String
        Dim iCounter As Integer = CommonRes.GetInt(CType(sender, ToolStripMenuItem).Name)
        miCurrCounter = iCounter
        cmd.Connection = ConnUsers
        SQL = "SELECT * FROM APPMGR WHERE [COUNTER]=" & iCounter


        cmd.CommandText = SQL
        cmd.Connection.Open()
        Dim iDr As SqlDataReader
        iDr = cmd.ExecuteReader
        If iDr.Read = False Then
            ToolStripStatusLabel1.Text = ""
            iDr.Close()
            cmd.Connection.Close()
            Exit Sub
        End If
        Select Case CommonRes.GetStr(iDr("FUNCTION"))
            Case "E", "V"
                ToolStripStatusLabel1.Text = "view: " & CommonRes.GetStr(iDr("VIEWNAME"))
            Case "R", "M"
                ToolStripStatusLabel1.Text = "report: " & _
                CommonRes.GetStr(iDr("REPORT1")) & ", query:" & CommonRes.GetStr(iDr("QUERY_DEF"))
            Case Else
                ToolStripStatusLabel1.Text = ""
        End Select
        iDr.Close()
        cmd.Connection.Close()
    End Sub

    ''' <summary>
    ''' View and edit clicks open the item. ProgramItem_Click alone also passes the menu item, which
    ''' the wizards toggle in StartForm uses for its check state.
    ''' </summary>
    Private Sub SubMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        StartForm(CommonRes.GetInt(CType(sender, ToolStripMenuItem).Name))
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub ReportItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        StartForm(CommonRes.GetInt(CType(sender, ToolStripMenuItem).Name))
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub ProgramItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        StartForm(CommonRes.GetInt(CType(sender, ToolStripMenuItem).Name), sender)
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub PostingItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        StartPosting(CommonRes.GetInt(CType(sender, ToolStripMenuItem).Name))
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub ToolsItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        StartForm(CommonRes.GetInt(CType(sender, ToolStripMenuItem).Name))
        ToolStripStatusLabel1.Text = ""
    End Sub

    ''' <summary>
    ''' Only one task-list entry is checked at a time. The clicked item's position in the drop-down
    ''' selects its counter from the parallel mTaskListData list.
    ''' </summary>
    Private Sub TaskListItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim myMenu As ToolStripMenuItem
        For Each myMenu In mnuTaskList.DropDownItems
            myMenu.Checked = False
        Next
        CType(sender, ToolStripMenuItem).Checked = True
        StartForm(CType(mTaskListData(mnuTaskList.DropDownItems.IndexOf(sender)), Integer), sender)
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub tvModules_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvModules.MouseDown
        ' A right click selects the node under the cursor, so the context menu is built for that
        ' node. GetNodeAt gives Nothing over empty space.
        If e.Button = MouseButtons.Right Then tvModules.SelectedNode = tvModules.GetNodeAt(e.X, e.Y)


        ToolStripStatusLabel1.Text = ""
    End Sub

    ''' <summary>
    ''' The context menu copies only the view and edit items. OfType skips the separator between
    ''' them, and each copy keeps the COUNTER name so that SubMenuItem_Click works on it.
    ''' </summary>
    Private Sub ContextMenu1_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenu1.Opening
        ContextMenu1.Items.Clear()
        ' Under Mono a right click opens the menu inside AfterSelect's DoEvents, before that reads
        ' the clicked node's views: they are read here.
        If tvModules.SelectedNode IsNot Nothing AndAlso tvModules.SelectedNode.Tag IsNot Nothing Then GetModuleMenu(CType(tvModules.SelectedNode.Tag, CommonRes.ModuleData))
        Dim myMenu As ToolStripMenuItem
        If mnuSubMenu.Visible Then
            For Each myMenu In mnuSubMenu.DropDownItems.OfType(Of ToolStripMenuItem)()
                ContextMenu1.Items.Add(New ToolStripMenuItem(myMenu.Text, myMenu.Image, AddressOf SubMenuItem_Click, myMenu.Name))
            Next
        End If
        e.Cancel = False
    End Sub

    ''' <summary>
    ''' Reads the APPMGR row for the counter. If the row has a PASSWORD, that password must be
    ''' entered first. The item object is then chosen by MENU_TYPE and, for the remaining rows, by
    ''' FUNCTION. Every branch that produces an object reaches the common block below, which fills
    ''' its properties and executes it. A missing row makes Rows(0) throw, and the exception is
    ''' shown in the catch.
    ''' </summary>
    Private Sub StartForm(ByVal iCounter As Integer, Optional ByVal sender As Object = Nothing)
        Dim TempCmd As New SqlCommand
        Dim TempDA As New SqlDataAdapter
        Dim TempDT As New DataTable
        Dim SQL As String
        Dim myAsm As Assembly
        Dim DirName, ViewModule As String
        Dim NewItem As RKbaseCommon.CommonRes.IRKbaseItemObject = Nothing
        Dim asmDir As String = ""
        Dim CloudClient As String = ConfigStr("CloudClient", "")
        Try
            Me.Cursor = Cursors.WaitCursor
            TempCmd.Connection = ConnUsers
            SQL = "SELECT * FROM APPMGR WHERE [COUNTER]=" & iCounter
            TempCmd.CommandText = SQL
            TempDA.SelectCommand = TempCmd
            TempDA.Fill(TempDT)
            Dim tempDR As DataRow = TempDT.Rows(0)

            If GetStr(tempDR("PASSWORD")) <> Nothing Then
                If Not CheckPassword2(GetStr(tempDR("PASSWORD"))) Then
                    Exit Sub
                End If
            End If

            Select Case UCase(CommonRes.GetStr(tempDR("MENU_TYPE")))

                ' Separator rows open nothing.
                Case "S" ' SEPARATOR
                    Exit Sub

                Case "C" ' PROGRAM
                    Select Case Trim(CommonRes.GetStr(tempDR("PROJECT")))
                        Case "DFQ_MGR"
                            NewItem = New frmQueryMgr()
                        Case Else
                            ' A program whose PROJECT is "wizards" toggles the task list rather
                            ' than creating an object. An unchecked caller shows the list, unless
                            ' one is already visible. A checked caller hides it.
                            If LCase(Trim(CommonRes.GetStr(tempDR("PROJECT")))) = "wizards" Then
                                ' Tools, view and report items and toolbar buttons pass no menu
                                ' item: the task list's own state stands in for its check.
                                If sender Is Nothing Then sender = New ToolStripMenuItem With {.Checked = mnuTaskList.Visible}
                                If Not CType(sender, ToolStripMenuItem).Checked Then
                                    If mnuTaskList.Visible Then
                                        MsgBox("There is already active Task List!")
                                    Else

                                        CType(sender, ToolStripMenuItem).Checked = True
                                        mnuTaskList.Visible = True
                                        ' The wizard key is the first space-separated part of
                                        ' CUSTOM_START. For example, "12 main" loads WizardDetail
                                        ' rows with Key 12.
                                        GetTaskListMenu(CInt(CommonRes.GetStr(tempDR("CUSTOM_START")).Split(" "c)(0)))
                                    End If
                                Else
                                    CType(sender, ToolStripMenuItem).Checked = False
                                    mnuTaskList.Visible = False
                                End If

                            ElseIf Trim(CommonRes.GetStr(tempDR("PROJECT"))) <> "" Then
                                DirName = Trim(CommonRes.GetStr(tempDR("PROJECT")))
                                ViewModule = GetModuleName(CommonRes.GetStr(tempDR("MODULE")))
                                myAsm = CommonRes.LoadAssembly(ViewModule, DirName, True, asmDir)
                                ' The class name is built from the project name. For example,
                                ' PROJECT "Invoices" creates "Invoices.clsInvoices".
                                NewItem = CType(myAsm.CreateInstance(DirName & ".cls" & DirName), CommonRes.IRKbaseItemObject)
                            Else
                                MsgBox("There is no Project Name to Start this Item." & vbCrLf & "Please contact your System Administrator.", MsgBoxStyle.Critical, "Configuration Error:")
                            End If
                    End Select

                Case Else
                    Select Case UCase(CommonRes.GetStr(tempDR("FUNCTION")))
                        Case "E", "V" 'VIEW
                            If Trim(CommonRes.GetStr(tempDR("VIEWNAME"))) <> "" Then
                                ' Views whose OPTION is not "G" come from an assembly named by the
                                ' part of VIEWNAME before the first dot. For example,
                                ' "Orders.Main" loads the Orders assembly and creates
                                ' "Orders.frmOrders".
                                If CommonRes.GetStr(tempDR("OPTION")) <> "G" Then
                                    DirName = CommonRes.GetStr(tempDR("VIEWNAME"))
                                    asmDir = CommonRes.GetStr(tempDR("PROGDIR"))
                                    DirName = DirName.Split("."c)(0)
                                    ViewModule = GetModuleName(CommonRes.GetStr(tempDR("MODULE")))
                                    myAsm = CommonRes.LoadAssembly(ViewModule, DirName, False, asmDir)
                                    ' The ActiveForms key combines the view and the DATA1 column,
                                    ' so a second click on the same item restores and activates
                                    ' the open window instead of creating a new one.
                                    If CommonRes.ActiveForms.Forms.Exist("frm" & DirName & "." & CommonRes.GetStr(tempDR("DATA1"))) Then
                                        CType(CommonRes.ActiveForms.Forms(("frm" & DirName & "." & CommonRes.GetStr(tempDR("DATA1")))), frmView).WindowState = FormWindowState.Normal
                                        CType(CommonRes.ActiveForms.Forms(("frm" & DirName & "." & CommonRes.GetStr(tempDR("DATA1")))), frmView).Activate()
                                        Exit Sub
                                    Else
                                        NewItem = CType(myAsm.CreateInstance(DirName & ".frm" & DirName), CommonRes.IRKbaseItemObject)
                                        NewItem.ItemProperties("ViewName") = CommonRes.GetStr(tempDR("VIEWNAME"))
                                        NewItem.ItemProperties("ModuleDir") = GetModuleName(CommonRes.GetStr(tempDR("MODULE")))
                                        CommonRes.ActiveForms.Forms.Add(NewItem, "frm" & DirName & "." & CommonRes.GetStr(tempDR("DATA1")))
                                        ' "V" items are the read-only form of a view, so they get
                                        ' the VIEWONLY property.
                                        If UCase(CommonRes.GetStr(tempDR("FUNCTION"))) = "V" Then
                                            NewItem.ItemProperties.Add(True, "VIEWONLY")
                                        End If
                                    End If
                                Else
                                    If Not String.IsNullOrEmpty(CloudClient) Then
                                        ' Cloud clients keep their views under the roaming
                                        ' application data folder, in a subfolder per client and
                                        ' per module.
                                        asmDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RedKey", CloudClient, GetModuleName(CommonRes.GetStr(tempDR("MODULE"))))
                                    Else
                                        asmDir = ConfigStr("ViewsPath", "")
                                        ' Adds a backslash only when it is missing. For example,
                                        ' "D:\Views" becomes "D:\Views\" before the module folder
                                        ' is appended.
                                        asmDir = IIf(asmDir.EndsWith("\"), asmDir, asmDir & "\")
                                        asmDir += GetModuleName(CommonRes.GetStr(tempDR("MODULE")))
                                    End If
                                    NewItem = New frmViewGroup
                                End If
                            Else
                                MsgBox("There is no View Name to Start this Item." & vbCrLf & "Please contact your System Administrator.", MsgBoxStyle.Critical, "Configuration Error:")
                            End If

                        Case "R", "M" 'REPORT
                            ' The first matching test decides the report type: a "dfq" query, then
                            ' an XML report, then an XLSX report, then an empty PROJECT (the
                            ' parameter form), and otherwise a project assembly.
                            If CommonRes.GetStr(tempDR("Query_def")) = "dfq" Then
                                NewItem = New frmQueryMgr
                            ElseIf CommonRes.GetStr(tempDR("REPORT1")).Trim().ToLower().EndsWith("xml") Then
                                NewItem = CommonRes.LoadProgram("Report", "System")
                                NewItem.ItemProperties.Add(CommonRes.GetStr(tempDR("REPORT1")), "ReportName")
                            ElseIf CommonRes.GetStr(tempDR("REPORT1")).Trim().ToLower().EndsWith("xlsx") Then
                                NewItem = CommonRes.LoadProgram("ExcelReports", "Accounting")
                                NewItem.ItemProperties.Add(CommonRes.GetStr(tempDR("REPORT1")), "ReportName")
                            ElseIf CommonRes.GetStr(tempDR("PROJECT")) = Nothing Then
                                NewItem = New frmParMgr
                                NewItem.ItemProperties.Add(mbCloseSmallQM, "CloseSmallQM")
                            Else
                                DirName = Trim(CommonRes.GetStr(tempDR("PROJECT")))
                                ViewModule = GetModuleName(CommonRes.GetStr(tempDR("MODULE")))
                                myAsm = CommonRes.LoadAssembly(ViewModule, DirName, True, asmDir)
                                NewItem = CType(myAsm.CreateInstance(DirName & ".cls" & DirName), CommonRes.IRKbaseItemObject)
                            End If
                    End Select
            End Select
            ' Every branch that produced an object reaches this block. It sets the data connection
            ' and copies the row and the module rights into the properties. For cloud clients with
            ' a VIEWNAME it downloads the view's GroupDef XML, then adds ASMDIR and the shared
            ' objects before calling Execute.
            If Not NewItem Is Nothing Then
                NewItem.Connection = Conn
                SetItemObjectProperties(NewItem, tempDR, CommonRes.GetModuleRights(iCounter))
                If Not String.IsNullOrEmpty(CloudClient) AndAlso Not String.IsNullOrEmpty(CommonRes.GetStr(tempDR("VIEWNAME"))) Then
                    RKbaseCommon.ServiceClient.GlobalDeployClient.DownloadFile(CloudClient, IO.Path.Combine(
                                                                               GetModuleName(CommonRes.GetStr(tempDR("MODULE"))),
                                                                               CommonRes.GetStr(tempDR("VIEWNAME")) & "GroupDef" & ".xml"))
                End If
                ' When asmDir is not an existing folder, including its empty starting value, the
                ' AltViewsPath setting is passed as ASMDIR instead.
                If IO.Directory.Exists(asmDir) Then
                    NewItem.ItemProperties.Add(asmDir, "ASMDIR")
                Else
                    Dim AltAsmDir As String = CommonRes.ConfigStr("AltViewsPath", "")
                    NewItem.ItemProperties.Add(AltAsmDir, "ASMDIR")
                End If
                NewItem.ItemProperties.Add(Me, "ParentLauncher")
                NewItem.ItemProperties.Add(Me.ConnUsers, "ConnUsers")
                NewItem.ItemProperties.Add(CommonRes.CurrentUser, "CurrentUser")
                NewItem.Execute()
            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            MsgBox(ex.Message, , "StartForm")
        Finally
            Me.Cursor = Cursors.Default
        End Try
        ' Pumps pending messages after the item has started, whether or not it started
        ' successfully.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A row with TRANS_DEF calls a posting method in CustCommon.Postings. Any other row loads a
    ''' posting assembly from the views folder. Both paths take DataControlMode from the selected
    ''' tree node's ModuleData, so a module node must be selected.
    ''' </summary>
    Private Sub StartPosting(ByVal iCounter As Integer, Optional ByVal sender As Object = Nothing)
        Dim TempCmd As New SqlCommand
        Dim TempDA As New SqlDataAdapter
        Dim TempDT As New DataTable
        Dim SQL As String
        Dim myAsm As Assembly
        Dim DirName, PostName As String
        Dim NewItem As CommonRes.IRKbaseItemObject
        Me.Cursor = Cursors.WaitCursor
        TempCmd.Connection = ConnUsers
        SQL = "SELECT * FROM APPMGR WHERE [COUNTER]=" & iCounter
        TempCmd.CommandText = SQL
        TempDA.SelectCommand = TempCmd
        TempDA.Fill(TempDT)
        Dim tempDR As DataRow = TempDT.Rows(0)
        Try
            If CommonRes.GetStr(tempDR("TRANS_DEF")) <> "" Then ' new posting object based on configurable posting
                'Потребителяя използва предефинирана конфигурация на постинг обект
                Dim PostItem As New CommonRes.PostingItem
                Dim PostEventHandler As CallPostingDelegate
                Dim CustAssm As Assembly = Assembly.Load("CustCommon")
                Dim MyPostingsObject As Object = CustAssm.CreateInstance("CustCommon.Postings")

                PostItem.Connection = Conn
                SetItemObjectProperties(PostItem, tempDR, (CType(Me.tvModules.SelectedNode.Tag, CommonRes.ModuleData).Right))
                PostName = CommonRes.GetStr(tempDR("TRANS_DEF")) & "_Posting"
                ' The method name is TRANS_DEF followed by "_Posting". For example, "Sales" binds
                ' Sales_Posting. The method must match CallPostingDelegate, otherwise
                ' CreateDelegate throws and the catch shows the message.
                PostEventHandler = CType([Delegate].CreateDelegate(GetType(CallPostingDelegate), MyPostingsObject, PostName), CallPostingDelegate)
                PostEventHandler.Invoke(PostItem)
            Else
                'Стандартен модул за постинг на документи
                DirName = ConfigurationManager.AppSettings.GetValues("ViewsPath")(0)
                DirName = IIf(DirName.EndsWith("\"), DirName, DirName & "\")
                PostName = Trim(CommonRes.GetStr(tempDR("PROJECT")))
                ' The path is built from the views folder, the selected node's text and the
                ' project. For example, D:\Views\ plus node "Sales" and project "Post" loads
                ' D:\Views\Sales\Programs\Post\bin\Post.dll and creates "Post.clsPost".
                DirName = DirName & Me.tvModules.SelectedNode.Text & "\Programs\" & PostName
                myAsm = Assembly.LoadFrom(DirName & "\bin\" & PostName & ".dll")
                NewItem = CType(myAsm.CreateInstance(PostName & ".cls" & PostName), CommonRes.IRKbaseItemObject)
                NewItem.Connection = Conn
                SetItemObjectProperties(NewItem, tempDR, (CType(Me.tvModules.SelectedNode.Tag, CommonRes.ModuleData).Right))
                NewItem.ItemProperties.Add(DirName, "ASMDIR")
                NewItem.Execute()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "StartPosting")
        End Try
        Me.Cursor = Cursors.Default
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Adds each column under its column name, in column order, then the current user's code, name
    ''' and full name, the rights as DataControlMode, and the launcher as "frmMain".
    ''' </summary>
    Public Sub SetItemObjectProperties(ByRef CurrItem As CommonRes.IRKbaseItemObject, ByVal dr As DataRow, _
    ByVal DataControlMode As String)
        Dim i As Integer
        For i = 0 To (dr.Table.Columns.Count - 1)
            CurrItem.ItemProperties.Add(CommonRes.SafeGetDBNull(dr(i), dr(i).GetType.Name), dr.Table.Columns(i).ColumnName)
        Next
        CurrItem.ItemProperties.Add(CommonRes.CurrentUser.UserUCode, "UserID")
        CurrItem.ItemProperties.Add(CommonRes.CurrentUser.UserName, "UserName")
        CurrItem.ItemProperties.Add(CommonRes.CurrentUser.UserFullName, "UserFullName")
        CurrItem.ItemProperties.Add(DataControlMode, "DataControlMode")
        CurrItem.ItemProperties.Add(Me, "frmMain")
    End Sub

    ''' <summary>
    ''' Same keys as the DataRow overload, taken from the reader's current row, so the caller must
    ''' have called Read first.
    ''' </summary>
    Public Sub SetItemObjectProperties(ByRef CurrItem As CommonRes.IRKbaseItemObject, ByVal dr As SqlDataReader, _
    ByVal DataControlMode As String)
        Dim i As Integer
        For i = 0 To dr.FieldCount - 1
            CurrItem.ItemProperties.Add(CommonRes.SafeGetDBNull(dr(i), dr(i).GetType.Name), dr.GetName(i))
        Next
        CurrItem.ItemProperties.Add(CommonRes.CurrentUser.UserUCode, "UserID")
        CurrItem.ItemProperties.Add(CommonRes.CurrentUser.UserName, "UserName")
        CurrItem.ItemProperties.Add(CommonRes.CurrentUser.UserFullName, "UserFullName")
        CurrItem.ItemProperties.Add(DataControlMode, "DataControlMode")
        CurrItem.ItemProperties.Add(Me, "frmMain")
    End Sub

    ''' <summary>
    ''' Turns a module folder name into a class name. The text from the first dot onwards is
    ''' dropped, characters that cannot appear in a name are replaced, and ".clsItemObject" is
    ''' appended. For example, "Sales &amp; Stock (old).v2" becomes
    ''' "Sales_And_Stock__old_.clsItemObject".
    ''' </summary>
    Private Function InvalidateDLLName(ByVal Name As String) As String
        ' Name = директория на модула
        Dim MyChar As String
        InvalidateDLLName = Name
        Dim myIndex As Long
        myIndex = InStr(1, InvalidateDLLName, ".")
        ' A dot in the first position (index 1) does not trigger the cut.
        If myIndex > 1 Then
            InvalidateDLLName = Strings.Left(InvalidateDLLName, myIndex - 1)
        End If
        Dim NewName As String = ""
        While InvalidateDLLName <> ""
            ' търсим и подменяме всички символи които подмяна за имена на класове (заради namespace)
            MyChar = Strings.Left(InvalidateDLLName, 1)
            Select Case MyChar
                Case " ", "/", "\", "(", ")", "-", "+", "@", "!", "=", "?", ":" 'MUST REPLACE FOR DIRS
                    NewName = NewName & "_"
                Case "#"
                    NewName = NewName & "Num"
                Case "%"
                    NewName = NewName & "Perc"
                Case "&"
                    NewName = NewName & "And"
                Case Else
                    ' Any character whose Asc code is above 127 or below 32 becomes an underscore.
                    If MyChar <> "" And (Asc(MyChar) > 127 Or Asc(MyChar) < 32) Then
                        NewName = NewName & "_"
                    Else
                        NewName = NewName & MyChar
                    End If
            End Select
            InvalidateDLLName = Mid$(InvalidateDLLName, 2)
        End While
        InvalidateDLLName = NewName + ".clsItemObject"
    End Function

    ''' <summary>
    ''' Asks the signed-in user for their own password again before opening the system settings.
    ''' </summary>
    Private Sub mnuAdminSystem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdminSystem.Click
        If Not CheckPassword(CommonRes.CurrentUser.Password, CommonRes.CurrentUser.Salt) Then
            Exit Sub
        End If
        Dim frmSystem As New frmSystem
        frmSystem.Conn = ConnUsers
        frmSystem.Show()
    End Sub

    ''' <summary>
    ''' Shows the same dialog repeatedly until its text matches the salted hash or the user cancels.
    ''' It returns True only after a match.
    ''' </summary>
    Public Function CheckPassword(ByVal psw As String, ByVal salt As String) As Boolean
        Dim fDlg As New frmItemPassword
        Dim res As DialogResult
        Do
            res = fDlg.ShowDialog
        Loop While Not (res = DialogResult.Cancel Or PasswordHelper.CheckPassword(psw, salt, fDlg.txtPassword.Text))
        Return Not (res = DialogResult.Cancel)
    End Function

    ''' <summary>
    ''' Same loop as CheckPassword, but it compares the dialog text directly with the item's
    ''' PASSWORD column.
    ''' </summary>
    Public Function CheckPassword2(ByVal psw As String) As Boolean
        Dim fDlg As New frmItemPassword
        Dim res As DialogResult
        Do
            res = fDlg.ShowDialog
        Loop While Not (res = DialogResult.Cancel Or psw = fDlg.txtPassword.Text)
        Return Not (res = DialogResult.Cancel)
    End Function

    ''' <summary>
    ''' Rebuilds the task list from WizardDetail rows in Number order. Each entry's counter goes
    ''' into mTaskListData at the same index as its menu item. This query uses Conn, not ConnUsers.
    ''' </summary>
    Private Sub GetTaskListMenu(ByVal WizardKey As Integer)
        Dim RosCmd As New SqlCommand
        Dim RosDR As DataRow
        Dim RosDA As New SqlDataAdapter
        Dim RosDT As New DataTable
        Dim SQL As String
        mnuTaskList.DropDownItems.Clear()
        mTaskListData.Clear()
        SQL = "SELECT * FROM WizardDetail WHERE [Key]=" & WizardKey & " ORDER BY [Number]"
        RosCmd.Connection = Conn
        RosCmd.CommandText = SQL
        RosDA.SelectCommand = RosCmd
        RosDA.Fill(RosDT)
        For Each RosDR In RosDT.Rows
            Dim myMenuItem As New ToolStripMenuItem(Trim(CStr(RosDR("MenuName"))), Nothing,
                                                     AddressOf TaskListItem_Click)
            mnuTaskList.DropDownItems.Add(myMenuItem)
            mTaskListData.Add(RosDR("AppMgrCounter"))
        Next
        mnuTaskList.Visible = True
    End Sub

    ''' <summary>
    ''' Asks for the password again, then opens user management on the user database connection of
    ''' the global helper.
    ''' </summary>
    Private Sub mnuAdminUserManager_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdminUserManager.Click
        If Not CheckPassword(CommonRes.CurrentUser.Password, CommonRes.CurrentUser.Salt) Then
            Exit Sub
        End If
        Dim frmUsers As New frmUsers
        frmUsers.Conn = RKbaseCommon.MSSqlHelper.UserDbGlobalMSSqlHelper.Connection
        frmUsers.Show()
    End Sub

    Private Sub mnuAdminChangePWD_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdminChangePWD.Click
        Dim frmChgPsw As New frmChgPassword
        frmChgPsw.Conn = ConnUsers
        frmChgPsw.ImmediateUpdate = True
        frmChgPsw.ShowDialog()
    End Sub

    Private Sub mnuAdminSaveToLog_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdminSaveToLog.Click
        ' Switches the writing of shown errors to RedKey.log; the check mark tells the state.
        RKbaseCommon.ErrHandler.Logging = Not RKbaseCommon.ErrHandler.Logging
        mnuAdminSaveToLog.Checked = RKbaseCommon.ErrHandler.Logging
    End Sub

    ''' <summary>
    ''' Saves the window position that the constructor and the Load handler read back, and flushes
    ''' trace output.
    ''' </summary>
    Private Sub frmMain_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Closed
        SaveFormPos(Me, "Launcher")
        Trace.Flush()
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.DoubleBuffered = True
        Dim graphForInit As Drawing.Graphics = Me.CreateGraphics()
        ' Scale factors relative to 96 DPI. For example, a 144 DPI screen gives 1.5 for both axes.
        CommonRes.ScaleX = graphForInit.DpiX / 96.0R
        CommonRes.ScaleY = graphForInit.DpiY / 96.0R
        graphForInit.Dispose()
        MenuOrderBy = SettingStr("Launcher_MenuOrderBy", "[SEQ_NUM]")
        ' If another process with the same name is running, this process shows a message and kills
        ' itself.
        If mOneRunningInstance Then
            Dim chkprocs() As Process
            Dim proc As Process
            chkprocs = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
            For Each proc In chkprocs
                If proc.Id <> Diagnostics.Process.GetCurrentProcess.Id Then
                    MsgBox(RKbaseCommon.CommonRes.CommonResManager.GetString("strOneInstance"), MsgBoxStyle.Information, "Launcher")
                    Process.GetCurrentProcess.Kill()
                End If
            Next
        End If

        If System.Configuration.ConfigurationManager.AppSettings("CustomMode") <> "" Then
            ' The setting text goes through VB's string-to-Boolean conversion, so "True" turns
            ' custom mode on.
            mCustomMode = System.Configuration.ConfigurationManager.AppSettings("CustomMode")
        End If

        If mCustomMode Then
            Me.Visible = False
        Else
            If Me.TopLevel Then
                LoadFormPos(Me, "Launcher")
            End If
        End If


        ' Runs through the global helper. A SET statement lasts for the database session that
        ' executes it.
        RKbaseCommon.MSSqlHelper.GlobalMSSqlHelper.ExecuteNonQuery("SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED")


        Dim CloudClient As String = ConfigStr("CloudClient", "")
        ' For two specific client settings, an ODBC system DSN for reports is registered by
        ' running the Windows odbcconf tool hidden. The Wait argument is False, so the process is
        ' not waited for.
        If CloudClient = "Alrenor" Then
            Shell(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\ODBCCONF.exe CONFIGDSN ""SQL Server"" ""DSN=alrenor|Description=RedKey Reports Connection| SERVER=db1.example,14433|Trusted_Connection=No|Database=Alrenor""", AppWinStyle.Hide, False, 1000)
        End If

        If SettingStr("Client") = "Dravovex" Then
            Shell(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\ODBCCONF.exe CONFIGDSN ""SQL Server"" ""DSN=dravovex|Description=RedKey Reports Connection| SERVER=192.168.0.140|Trusted_Connection=No|Database=Dravovex""", AppWinStyle.Hide, False, 1000)
        End If
        ' Update checks run before the login actions. ExecuteActions does nothing unless a user is
        ' already current when the form loads.
        CheckForUpdates()
        ExecuteActions()
    End Sub

    ''' <summary>
    ''' Collects the distinct LoginAction values of every role the current employee belongs to, as
    ''' tested by the database function IsInRole, and runs each one. Any error is shown instead of
    ''' thrown.
    ''' </summary>
    Private Sub ExecuteActions()
        Try
            ' load actions for current user
            If CurrentUser Is Nothing Then Exit Sub
            Dim Q As String = "SELECT DISTINCT r.LoginAction FROM EmployeeRole r" & vbCrLf &
                "WHERE ISNULL(r.LoginAction, '')<>'' AND exact.IsInRole(@PARAM0, r.Code, 0)=1"
            Dim dt = RKbaseCommon.MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(Q, False, CurrentUser.EmployeeID)
            For Each dr As DataRow In dt.Rows
                CommandLine.ExecuteAction(RKbaseCommon.CommonRes.GetStr(dr("LoginAction")), String.Empty)
            Next
        Catch ex As Exception
            RKbaseCommon.ErrHandler.ShowErr(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Skipped while a debugger is attached. VB's Or does not short-circuit, so every file is
    ''' checked and fetched as needed even after an earlier one reported a new copy. A single
    ''' restart message is shown if any file changed.
    ''' </summary>
    Private Sub CheckForUpdates()
        Dim newInstalled As Boolean = False
        Try
            If Not Debugger.IsAttached Then
                Dim CloudClient As String = ConfigStr("CloudClient", "")
                If Not String.IsNullOrEmpty(CloudClient) Then
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "RKbaseCommon.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "RKbaseControlLib.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "CustCommon.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "RedKey.chm")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "ReportViewer.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "Ionic.Zip.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "DocumentFormat.OpenXml.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "ClosedXML.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "Itenso.TimePeriod.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "FastMember.Signed.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "Newtonsoft.Json.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "Launcher.exe")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "OxyPlot.dll")
                    newInstalled = newInstalled Or RKbaseCommon.ServiceClient.GlobalDeployClient.CheckIfFileIsNeeded(CloudClient, "OxyPlot.Wpf.dll")
                    If newInstalled Then
                        MessageBox.Show("Налична е системна актуализация. Моля, рестартирайте RedKey.", "RedKey", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Неуспешна проверка за налични актуализаци!", "RedKey", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            RKbaseCommon.ErrHandler.LogErr(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies only when the source exists and the destination is missing or has a different write
    ''' time. An older source also replaces a newer destination. For example, copy times of 10:00
    ''' versus 10:05 trigger the copy.
    ''' </summary>
    Private Sub ProcessFile(ByVal sourceFile As String, ByVal destFile As String, Optional ByVal subfolder As String = "")
        Dim fileExistsSource As Boolean = IO.File.Exists(sourceFile)
        Dim fileExistsDest As Boolean = IO.File.Exists(destFile)
        Dim sourceFileDate As Date
        If fileExistsSource Then sourceFileDate = IO.File.GetLastWriteTime(sourceFile)
        Dim destFileDate As Date
        If fileExistsDest Then destFileDate = IO.File.GetLastWriteTime(destFile)

        If fileExistsSource AndAlso (Not fileExistsDest OrElse Date.Compare(sourceFileDate, destFileDate) <> 0) Then
            If Not String.IsNullOrEmpty(subfolder) AndAlso Not IO.Directory.Exists(subfolder) Then
                IO.Directory.CreateDirectory(subfolder)
            End If
            IO.File.Copy(sourceFile, destFile, True)
        End If
    End Sub

    ''' <summary>
    ''' Recreates the temp folder under the startup path and empties it. Deletion stops quietly at
    ''' the first file that fails. It then loads tblPreferences into GlobalSettings, rereads the
    ''' registry preferences and sets the current client.
    ''' </summary>
    Public Sub LoadInitData()
        Dim curDir As String = System.Windows.Forms.Application.StartupPath
        My.Computer.FileSystem.CreateDirectory(curDir & "\temp")
        Try
            For Each myfilename As String In My.Computer.FileSystem.GetFiles(curDir & "\temp")
                System.IO.File.Delete(myfilename)
            Next
        Catch ex As Exception

        End Try
        Dim PrefCmd As New SqlCommand("select * from tblPreferences", ConnUsers)
        ConnUsers.Open()
        Dim PrefDR As SqlDataReader = PrefCmd.ExecuteReader()
        While PrefDR.Read
            ' Names already in GlobalSettings keep their values, so the first entry for a name
            ' wins.
            If Not CommonRes.GlobalSettings.Contains(CommonRes.GetStr(PrefDR("Name"))) Then CommonRes.GlobalSettings.Add(CommonRes.GetStr(PrefDR("Value")), CommonRes.GetStr(PrefDR("Name")), Nothing, Nothing)
        End While
        PrefDR.Close()
        ConnUsers.Close()

        LoadPreferences()

        ' The client is taken from the Client setting, or from Company when Client is not set.
        CommonRes.CurrentClient = New CommonRes.RKBaseClient(SettingStr("Client", SettingStr("Company")))

    End Sub

    ''' <summary>
    ''' Forces a full garbage collection whenever the Help menu is clicked. mnuHelp_Select handles
    ''' the same click as well.
    ''' </summary>
    Private Sub mnuHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click
        GC.Collect()
    End Sub

    Private Sub mnuPosting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPosting.Click

    End Sub

    Private Sub mnuAdminSystemPreferences_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdminSystemPreferences.Click
        Dim fPreferences As New frmPreferences
        fPreferences.Conn = ConnUsers
        fPreferences.ShowDialog()
    End Sub

    ''' <summary>
    ''' Reads the per-user preferences key. When the key does not exist nothing here runs, so every
    ''' flag keeps its False default, EnforceMessaging included.
    ''' </summary>
    Private Sub LoadPreferences()
        Dim regKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences", True)

        If regKey Is Nothing Then Exit Sub

        ' A missing value converts to False, and a stored "True" text converts to True.
        Me.mbCloseSmallQM = CType(regKey.GetValue("CloseSmallQM"), Boolean)
        mOneRunningInstance = CType(regKey.GetValue("OneRunningInstance"), Boolean)
        If SettingBool("EnforceMessaging") Then
            mMessaging = True
        Else
            ' The EnforceMessaging setting forces messaging on. Otherwise the registry decides,
            ' and messaging is on when no value is stored.
            mMessaging = RegistryBool("Preferences", "Messaging", True)
        End If
        mShowToolbar = CType(regKey.GetValue("ShowToolbar"), Boolean)
        ' Only shows the toolbar; a False value leaves its designer visibility as it was.
        If mShowToolbar Then
            Me.tlbShorts.Visible = True
        End If
        regKey.Close()
    End Sub

    Private Sub mnuFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub

    Private Sub tlbShorts_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tlbShorts.VisibleChanged
        frmMain_Resize(sender, e)
    End Sub

    ''' <summary>
    ''' Adds a button for each toolbar row of the current user, joined to APPMGR. The button's Tag
    ''' holds the item counter that StartForm receives. Errors are swallowed and the connection is
    ''' closed in Finally.
    ''' </summary>
    Private Sub LoadToolbar()
        Dim cmd As New SqlCommand
        Dim tbButton As ToolBarButton
        Dim I As Integer
        Dim PicList As New RKbaseDictionary

        Try
            If CommonRes.CurrentUser Is Nothing Then Exit Sub
            cmd.Connection = ConnUsers
            cmd.Parameters.AddWithValue("@user", CommonRes.CurrentUser.UserUCode)
            cmd.CommandText = "select t.*,a.* from tblToolbar t,APPMGR a where t.ItemCounter=a.Counter and t.UserUCode=@user"
            ConnUsers.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader
            Dim MyPic As Icon
            While dr.Read
                tbButton = New ToolBarButton
                tbButton.ToolTipText = CType(dr("MENU"), String)
                tbButton.Tag = dr("ItemCounter")
                tlbShorts.Buttons.Add(tbButton)
                If CommonRes.GetStr(dr("Picture")) <> Nothing Then
                    ' Each icon file is loaded once and appended to ImageList2, and PicList
                    ' records it in the same order. A file path that does not exist leaves the
                    ' button without an image.
                    If Not PicList.Exist(CommonRes.GetStr(dr("Picture"))) Then
                        If System.IO.File.Exists(CommonRes.GetStr(dr("Picture"))) Then
                            MyPic = New Icon(CommonRes.GetStr(dr("Picture")))
                            PicList.Add(MyPic, CommonRes.GetStr(dr("Picture")))
                            ImageList2.Images.Add(MyPic)
                            tbButton.ImageIndex = ImageList2.Images.Count - 1
                        End If
                    Else
                        I = PicList.IndexOf(CommonRes.GetStr(dr("Picture")))
                        ' Relies on the cached icons being the last images in ImageList2. For
                        ' example, with 3 base images and 2 icons the count is 5, so the second
                        ' icon (index 1) gets 5 - 2 + 1 = 4.
                        tbButton.ImageIndex = ImageList2.Images.Count - PicList.Count + I
                    End If
                Else
                    tbButton.ImageIndex = 0
                End If
            End While
            ConnUsers.Close()
        Catch ex As Exception
        Finally
            ConnUsers.Close()
        End Try
    End Sub

    Private Sub tlbShorts_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles tlbShorts.ButtonClick
        StartForm(CInt(e.Button.Tag))
    End Sub

    ''' <summary>
    ''' A click on any top-level menu clears the status text and the hovered counter. The handlers
    ''' that follow do the same for the other menus.
    ''' </summary>
    Private Sub mnuAdmin_Select(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdmin.Click
        ToolStripStatusLabel1.Text = ""
        miCurrCounter = 0
    End Sub

    Private Sub mnuFile_Select(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFile.Click
        ToolStripStatusLabel1.Text = ""
        miCurrCounter = 0
    End Sub

    Private Sub mnuHelp_Select(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click
        ToolStripStatusLabel1.Text = ""
        miCurrCounter = 0
    End Sub

    Private Sub mnuPosting_Select(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPosting.Click
        ToolStripStatusLabel1.Text = ""
        miCurrCounter = 0
    End Sub

    Private Sub mnuProgram_Select(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProgram.Click
        ToolStripStatusLabel1.Text = ""
        miCurrCounter = 0
    End Sub

    Private Sub mnuReport_Select(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReport.Click
        ToolStripStatusLabel1.Text = ""
        miCurrCounter = 0
    End Sub

    Private Sub mnuSubMenu_Select(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSubMenu.Click
        ToolStripStatusLabel1.Text = ""
        miCurrCounter = 0
    End Sub

    Private Sub mnuTools_Select(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTools.Click
        ToolStripStatusLabel1.Text = ""
        miCurrCounter = 0
    End Sub

    Private Sub mnuHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpAbout.Click
        My.Forms.AboutBoxRedKey.ShowDialog()
    End Sub

    ''' <summary>
    ''' Both click and double click open the warnings manager's window.
    ''' </summary>
    Private Sub ToolStripStatusLabel2_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripStatusLabel2.DoubleClick, ToolStripStatusLabel2.Click
        mfrmWarnings.ShowUI()
    End Sub

    ' Flash window struct and enumeration
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FlashWindowInfo
        ''' <summary>
        ''' Mirrors the Win32 FLASHWINFO structure in sequential layout. cbSize must hold its
        ''' marshalled size.
        ''' </summary>
        Public cbSize As Integer
        Public hwnd As IntPtr
        Public dwFlags, uCount, dwTimeout As UInteger
    End Structure
    ''' <summary>
    ''' Win32 FLASHW_ flag values, which can be combined: ALL (3) is CAPTION (1) or TRAY (2), and
    ''' TIMERNOFG (12) includes the TIMER (4) bit.
    ''' </summary>
    Public Enum enuFlashOptions As UInteger
        FLASHW_ALL = 3
        FLASHW_CAPTION = 1
        FLASHW_STOP = 0
        FLASHW_TIMER = 4
        FLASHW_TIMERNOFG = 12
        FLASHW_TRAY = 2
    End Enum

    ' Flash windows win32 API
    Public Declare Function FlashWindowEx Lib "user32.dll" (ByRef pInfo As FlashWindowInfo) As Boolean

    ' Flash the passed form
    Public Sub FlashWindow(ByVal frmForm As Form, FlashWindowInfoFlags As enuFlashOptions, Optional intFlashTimes As UInteger = 5)
        ' Flashes only a minimized window, but stop requests always pass. The API call is made
        ' only on Windows NT platforms.
        If frmForm.WindowState = FormWindowState.Minimized Or FlashWindowInfoFlags = enuFlashOptions.FLASHW_STOP Then
            Dim info As FlashWindowInfo = New FlashWindowInfo
            info.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(info)
            info.dwFlags = CType(FlashWindowInfoFlags, UInteger)
            info.dwTimeout = 0
            info.hwnd = frmForm.Handle
            info.uCount = intFlashTimes
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then FlashWindowEx(info)
        End If
    End Sub

    Private Sub mfrmWarnings_StatusChanged(count As Integer) Handles mfrmWarnings.StatusChanged
        ' count is the number of new messages. A positive count shows the warning icon (ImageList3
        ' index 1) and flashes the taskbar once. Zero restores the plain icon (index 0).
        If count > 0 Then
            ToolStripStatusLabel2.Image = ImageList3.Images(1)
            ToolStripStatusLabel2.Text = String.Format(CommonRes.CommonResManager.GetString("strNewMessages"), count)
            FlashWindow(Me, enuFlashOptions.FLASHW_TRAY, 1)

        Else
            ToolStripStatusLabel2.Image = ImageList3.Images(0)
            ToolStripStatusLabel2.Text = CommonRes.CommonResManager.GetString("strMessages")
        End If
    End Sub

    ''' <summary>
    ''' Opens help topic "100". Any failure is ignored.
    ''' </summary>
    Private Sub mnuHelpHelp_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles mnuHelpHelp.Click
        Try
            CommonRes.ShowHelp(Me, "100")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mnuGlobalPref_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGlobalPref.Click
        Dim fGlobalPref As New frmGlobalPrefernces
        fGlobalPref.Conn = ConnUsers
        fGlobalPref.ShowDialog()
    End Sub


    Private Sub mnuSlideShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSlideShow.Click
        Try
            Dim fSlideShow As New frmRotate
            fSlideShow.Show()

        Catch ex As Exception

        End Try
    End Sub


    Private Sub mnuResetPassword_Click(sender As System.Object, e As EventArgs) Handles mnuResetPassword.Click
        Try
            Dim fResetPsw As New frmResetPassword
            fResetPsw.Conn = ConnUsers
            fResetPsw.ShowDialog()

        Catch ex As Exception
            RKbaseCommon.ErrHandler.ShowErr(ex, "")
        End Try
    End Sub

    Private Sub mnuAdminSystemNew_Click(sender As Object, e As EventArgs) Handles mnuAdminSystemNew.Click
        Try
            Dim fSystem As New frmSystem2

            fSystem.ShowDialog()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs after the window has closed and is skipped under a debugger. Cloud clients download the
    ''' updater files. Other clients copy the starter and its config from ViewsPath into the working
    ''' folder when their times differ. An Updater.exe found by its relative path is then started.
    ''' All errors are ignored.
    ''' </summary>
    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try

            If Not Debugger.IsAttached Then
                Dim CloudClient As String = ConfigStr("CloudClient", "")
                If Not String.IsNullOrEmpty(CloudClient) Then
                    RKbaseCommon.ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(CloudClient, "Updater.exe")
                    RKbaseCommon.ServiceClient.GlobalDeployClient.DownloadFileIfNeeded(CloudClient, "Updater.exe.config")
                Else
                    ProcessFile(IO.Path.Combine(ConfigurationManager.AppSettings("ViewsPath"), "RedKeyStarter.exe"), "RedKeyStarter.exe", "")
                    ProcessFile(IO.Path.Combine(ConfigurationManager.AppSettings("ViewsPath"), "RedKeyStarter.exe.config"), "RedKeyStarter.exe.config", "")
                End If
                If IO.File.Exists("Updater.exe") Then
                    System.Diagnostics.Process.Start("Updater.exe")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub mnuGeneratePassword_Click(sender As Object, e As EventArgs) Handles mnuGeneratePassword.Click
        Try
            Dim fGeneratePassword As New frmGeneratePassword
            fGeneratePassword.ShowDialog()
        Catch ex As Exception
            RKbaseCommon.ErrHandler.ShowErr(ex, "")
        End Try
    End Sub


    ''' <summary>
    ''' Signature that every posting method called by StartPosting must match.
    ''' </summary>
    Public Delegate Sub CallPostingDelegate(ByVal it As CommonRes.PostingItem)

    Private Sub CreateSupportTicketToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CreateSupportTicketToolStripMenuItem.Click
        Try
            ' Opens the maintenance request view of the ProjectTracking module as a new, normal
            ' window. Errors are shown.
            RKbaseControlLib.frmView.OpenViewAsNew("MaintenanceRequest", "ProjectTracking", FormWindowState.Normal)
        Catch ex As Exception
            RKbaseCommon.ErrHandler.ShowErr(ex, "")
        End Try
    End Sub
End Class
