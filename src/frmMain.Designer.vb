Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim RsSettings As New System.Configuration.AppSettingsReader
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ConnUsers = New System.Data.SqlClient.SqlConnection()
        Me.Conn = New System.Data.SqlClient.SqlConnection()
        Me.MainMenu = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileConnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileDisconnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileLogDiffUser = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSubMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProgram = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPosting = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTaskList = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGeneratePassword = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdminChangePWD = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResetPassword = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdminUserManager = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdminSystem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdminSystemNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdminSystemPreferences = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGlobalPref = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSlideShow = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTLCreator = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAdminSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAdminSaveToLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreateSupportTicketToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.tlbShorts = New System.Windows.Forms.ToolBar()
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ImageList3 = New System.Windows.Forms.ImageList(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.tvModules = New RKbaseControlLib.RKbaseTreeView()
        Me.MainMenu.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ConnUsers
        '
        Me.ConnUsers.ConnectionString = CType(RsSettings.GetValue("ConnUsers.ConnectionString", GetType(System.String)), String)
        Me.ConnUsers.FireInfoMessageEventOnUserErrors = False
        '
        'Conn
        '
        Me.Conn.ConnectionString = CType(RsSettings.GetValue("Conn.ConnectionString", GetType(System.String)), String)
        Me.Conn.FireInfoMessageEventOnUserErrors = False
        '
        'MainMenu
        '
        resources.ApplyResources(Me.MainMenu, "MainMenu")
        Me.MainMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuSubMenu, Me.mnuProgram, Me.mnuReport, Me.mnuPosting, Me.mnuTools, Me.mnuTaskList, Me.mnuAdmin, Me.mnuHelp})
        Me.MainMenu.Name = "MainMenu"
        '
        'mnuFile
        '
        resources.ApplyResources(Me.mnuFile, "mnuFile")
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileConnect, Me.mnuFileDisconnect, Me.mnuFileLogDiffUser, Me.mnuFileSeparator, Me.mnuFileExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Tag = "File"
        '
        'mnuFileConnect
        '
        resources.ApplyResources(Me.mnuFileConnect, "mnuFileConnect")
        Me.mnuFileConnect.Name = "mnuFileConnect"
        '
        'mnuFileDisconnect
        '
        resources.ApplyResources(Me.mnuFileDisconnect, "mnuFileDisconnect")
        Me.mnuFileDisconnect.Name = "mnuFileDisconnect"
        '
        'mnuFileLogDiffUser
        '
        resources.ApplyResources(Me.mnuFileLogDiffUser, "mnuFileLogDiffUser")
        Me.mnuFileLogDiffUser.Name = "mnuFileLogDiffUser"
        '
        'mnuFileSeparator
        '
        resources.ApplyResources(Me.mnuFileSeparator, "mnuFileSeparator")
        Me.mnuFileSeparator.Name = "mnuFileSeparator"
        '
        'mnuFileExit
        '
        resources.ApplyResources(Me.mnuFileExit, "mnuFileExit")
        Me.mnuFileExit.Name = "mnuFileExit"
        '
        'mnuSubMenu
        '
        resources.ApplyResources(Me.mnuSubMenu, "mnuSubMenu")
        Me.mnuSubMenu.Name = "mnuSubMenu"
        Me.mnuSubMenu.Tag = "Views"
        '
        'mnuProgram
        '
        resources.ApplyResources(Me.mnuProgram, "mnuProgram")
        Me.mnuProgram.Name = "mnuProgram"
        Me.mnuProgram.Tag = "Programs"
        '
        'mnuReport
        '
        resources.ApplyResources(Me.mnuReport, "mnuReport")
        Me.mnuReport.Name = "mnuReport"
        Me.mnuReport.Tag = "Reports"
        '
        'mnuPosting
        '
        resources.ApplyResources(Me.mnuPosting, "mnuPosting")
        Me.mnuPosting.Name = "mnuPosting"
        Me.mnuPosting.Tag = "Posting"
        '
        'mnuTools
        '
        resources.ApplyResources(Me.mnuTools, "mnuTools")
        Me.mnuTools.Name = "mnuTools"
        Me.mnuTools.Tag = "Tools"
        '
        'mnuTaskList
        '
        resources.ApplyResources(Me.mnuTaskList, "mnuTaskList")
        Me.mnuTaskList.Name = "mnuTaskList"
        Me.mnuTaskList.Tag = "Task List"
        '
        'mnuAdmin
        '
        resources.ApplyResources(Me.mnuAdmin, "mnuAdmin")
        Me.mnuAdmin.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuGeneratePassword, Me.mnuAdminChangePWD, Me.mnuResetPassword, Me.mnuAdminUserManager, Me.mnuAdminSystem, Me.mnuAdminSystemNew, Me.mnuAdminSystemPreferences, Me.mnuGlobalPref, Me.mnuSlideShow, Me.mnuTLCreator, Me.mnuAdminSep1, Me.mnuAdminSaveToLog})
        Me.mnuAdmin.Name = "mnuAdmin"
        Me.mnuAdmin.Tag = "Admin"
        '
        'mnuGeneratePassword
        '
        resources.ApplyResources(Me.mnuGeneratePassword, "mnuGeneratePassword")
        Me.mnuGeneratePassword.Name = "mnuGeneratePassword"
        Me.mnuGeneratePassword.Tag = "Admin"
        '
        'mnuAdminChangePWD
        '
        resources.ApplyResources(Me.mnuAdminChangePWD, "mnuAdminChangePWD")
        Me.mnuAdminChangePWD.Name = "mnuAdminChangePWD"
        '
        'mnuResetPassword
        '
        resources.ApplyResources(Me.mnuResetPassword, "mnuResetPassword")
        Me.mnuResetPassword.Name = "mnuResetPassword"
        '
        'mnuAdminUserManager
        '
        resources.ApplyResources(Me.mnuAdminUserManager, "mnuAdminUserManager")
        Me.mnuAdminUserManager.Name = "mnuAdminUserManager"
        '
        'mnuAdminSystem
        '
        resources.ApplyResources(Me.mnuAdminSystem, "mnuAdminSystem")
        Me.mnuAdminSystem.Name = "mnuAdminSystem"
        '
        'mnuAdminSystemNew
        '
        resources.ApplyResources(Me.mnuAdminSystemNew, "mnuAdminSystemNew")
        Me.mnuAdminSystemNew.Name = "mnuAdminSystemNew"
        '
        'mnuAdminSystemPreferences
        '
        resources.ApplyResources(Me.mnuAdminSystemPreferences, "mnuAdminSystemPreferences")
        Me.mnuAdminSystemPreferences.Name = "mnuAdminSystemPreferences"
        '
        'mnuGlobalPref
        '
        resources.ApplyResources(Me.mnuGlobalPref, "mnuGlobalPref")
        Me.mnuGlobalPref.Name = "mnuGlobalPref"
        '
        'mnuSlideShow
        '
        resources.ApplyResources(Me.mnuSlideShow, "mnuSlideShow")
        Me.mnuSlideShow.Name = "mnuSlideShow"
        '
        'mnuTLCreator
        '
        resources.ApplyResources(Me.mnuTLCreator, "mnuTLCreator")
        Me.mnuTLCreator.Name = "mnuTLCreator"
        '
        'mnuAdminSep1
        '
        resources.ApplyResources(Me.mnuAdminSep1, "mnuAdminSep1")
        Me.mnuAdminSep1.Name = "mnuAdminSep1"
        '
        'mnuAdminSaveToLog
        '
        resources.ApplyResources(Me.mnuAdminSaveToLog, "mnuAdminSaveToLog")
        Me.mnuAdminSaveToLog.Name = "mnuAdminSaveToLog"
        '
        'mnuHelp
        '
        resources.ApplyResources(Me.mnuHelp, "mnuHelp")
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpAbout, Me.mnuHelpHelp, Me.CreateSupportTicketToolStripMenuItem})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Tag = "Help"
        '
        'mnuHelpAbout
        '
        resources.ApplyResources(Me.mnuHelpAbout, "mnuHelpAbout")
        Me.mnuHelpAbout.Name = "mnuHelpAbout"
        '
        'mnuHelpHelp
        '
        resources.ApplyResources(Me.mnuHelpHelp, "mnuHelpHelp")
        Me.mnuHelpHelp.Name = "mnuHelpHelp"
        '
        'CreateSupportTicketToolStripMenuItem
        '
        resources.ApplyResources(Me.CreateSupportTicketToolStripMenuItem, "CreateSupportTicketToolStripMenuItem")
        Me.CreateSupportTicketToolStripMenuItem.Image = My.Resources.Resources.NewRequestwithPayload_16x
        Me.CreateSupportTicketToolStripMenuItem.Name = "CreateSupportTicketToolStripMenuItem"
        '
        'ContextMenu1
        '
        resources.ApplyResources(Me.ContextMenu1, "ContextMenu1")
        Me.ContextMenu1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenu1.Name = "ContextMenu1"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Lime
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        '
        'tlbShorts
        '
        resources.ApplyResources(Me.tlbShorts, "tlbShorts")
        Me.tlbShorts.ImageList = Me.ImageList2
        Me.tlbShorts.Name = "tlbShorts"
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList2.Images.SetKeyName(0, "")
        Me.ImageList2.Images.SetKeyName(1, "PrintHS.png")
        '
        'StatusStrip1
        '
        resources.ApplyResources(Me.StatusStrip1, "StatusStrip1")
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2})
        Me.StatusStrip1.Name = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        resources.ApplyResources(Me.ToolStripStatusLabel1, "ToolStripStatusLabel1")
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Spring = True
        '
        'ToolStripStatusLabel2
        '
        resources.ApplyResources(Me.ToolStripStatusLabel2, "ToolStripStatusLabel2")
        Me.ToolStripStatusLabel2.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.ToolStripStatusLabel2.DoubleClickEnabled = True
        Me.ToolStripStatusLabel2.IsLink = True
        Me.ToolStripStatusLabel2.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.VisitedLinkColor = System.Drawing.Color.Blue
        '
        'ImageList3
        '
        Me.ImageList3.ImageStream = CType(resources.GetObject("ImageList3.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList3.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList3.Images.SetKeyName(0, "SingleMessage.ico")
        Me.ImageList3.Images.SetKeyName(1, "eventlogWarn.ico")
        '
        'Panel1
        '
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Controls.Add(Me.TableLayoutPanel1)
        Me.Panel1.Name = "Panel1"
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.tlbShorts, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.tvModules, 0, 1)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'tvModules
        '
        resources.ApplyResources(Me.tvModules, "tvModules")
        Me.tvModules.ContextMenuStrip = Me.ContextMenu1
        Me.tvModules.ImageList = Me.ImageList1
        Me.tvModules.Name = "tvModules"
        '
        'frmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MainMenu)
        Me.DoubleBuffered = True
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MainMenu
        Me.Name = "frmMain"
        Me.Tag = "Launcher"
        Me.MainMenu.ResumeLayout(False)
        Me.MainMenu.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Public WithEvents ConnUsers As System.Data.SqlClient.SqlConnection
    Public WithEvents Conn As System.Data.SqlClient.SqlConnection
    Public WithEvents MainMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileConnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileDisconnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileLogDiffUser As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSubMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProgram As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPosting As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdminChangePWD As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdminUserManager As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdminSystem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdminSystemPreferences As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdminSep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAdminSaveToLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents mnuTLCreator As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTaskList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tlbShorts As System.Windows.Forms.ToolBar
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents mnuHelpAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ImageList3 As System.Windows.Forms.ImageList
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuHelpHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGlobalPref As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents tvModules As RKbaseControlLib.RKbaseTreeView
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents mnuSlideShow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuResetPassword As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdminSystemNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents mnuGeneratePassword As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CreateSupportTicketToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
