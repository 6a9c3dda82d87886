<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUsers
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents mnuUser As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOpt As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNewUser As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNewGrp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDel As System.Windows.Forms.MenuItem
    Friend WithEvents mnuProp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents lvUsers As System.Windows.Forms.ListView
    Friend WithEvents lvGroups As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUsers))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.mnuUser = New System.Windows.Forms.MenuItem()
        Me.mnuNewUser = New System.Windows.Forms.MenuItem()
        Me.mnuNewGrp = New System.Windows.Forms.MenuItem()
        Me.mnuSep1 = New System.Windows.Forms.MenuItem()
        Me.mnuDel = New System.Windows.Forms.MenuItem()
        Me.mnuProp = New System.Windows.Forms.MenuItem()
        Me.mnuSep2 = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.mnuOpt = New System.Windows.Forms.MenuItem()
        Me.mnuHelp = New System.Windows.Forms.MenuItem()
        Me.lvUsers = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lvGroups = New System.Windows.Forms.ListView()
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuUser, Me.mnuOpt, Me.mnuHelp})
        resources.ApplyResources(Me.MainMenu1, "MainMenu1")
        '
        'mnuUser
        '
        resources.ApplyResources(Me.mnuUser, "mnuUser")
        Me.mnuUser.Index = 0
        Me.mnuUser.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuNewUser, Me.mnuNewGrp, Me.mnuSep1, Me.mnuDel, Me.mnuProp, Me.mnuSep2, Me.mnuExit})
        '
        'mnuNewUser
        '
        resources.ApplyResources(Me.mnuNewUser, "mnuNewUser")
        Me.mnuNewUser.Index = 0
        '
        'mnuNewGrp
        '
        resources.ApplyResources(Me.mnuNewGrp, "mnuNewGrp")
        Me.mnuNewGrp.Index = 1
        '
        'mnuSep1
        '
        resources.ApplyResources(Me.mnuSep1, "mnuSep1")
        Me.mnuSep1.Index = 2
        '
        'mnuDel
        '
        resources.ApplyResources(Me.mnuDel, "mnuDel")
        Me.mnuDel.Index = 3
        '
        'mnuProp
        '
        resources.ApplyResources(Me.mnuProp, "mnuProp")
        Me.mnuProp.Index = 4
        '
        'mnuSep2
        '
        resources.ApplyResources(Me.mnuSep2, "mnuSep2")
        Me.mnuSep2.Index = 5
        '
        'mnuExit
        '
        resources.ApplyResources(Me.mnuExit, "mnuExit")
        Me.mnuExit.Index = 6
        '
        'mnuOpt
        '
        resources.ApplyResources(Me.mnuOpt, "mnuOpt")
        Me.mnuOpt.Index = 1
        '
        'mnuHelp
        '
        resources.ApplyResources(Me.mnuHelp, "mnuHelp")
        Me.mnuHelp.Index = 2
        '
        'lvUsers
        '
        resources.ApplyResources(Me.lvUsers, "lvUsers")
        Me.lvUsers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.lvUsers.FullRowSelect = True
        Me.lvUsers.MultiSelect = False
        Me.lvUsers.Name = "lvUsers"
        Me.lvUsers.SmallImageList = Me.ImageList1
        Me.lvUsers.UseCompatibleStateImageBehavior = False
        Me.lvUsers.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        resources.ApplyResources(Me.ColumnHeader1, "ColumnHeader1")
        '
        'ColumnHeader2
        '
        resources.ApplyResources(Me.ColumnHeader2, "ColumnHeader2")
        '
        'ColumnHeader3
        '
        resources.ApplyResources(Me.ColumnHeader3, "ColumnHeader3")
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Lime
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "")
        '
        'lvGroups
        '
        resources.ApplyResources(Me.lvGroups, "lvGroups")
        Me.lvGroups.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader4, Me.ColumnHeader5})
        Me.lvGroups.FullRowSelect = True
        Me.lvGroups.MultiSelect = False
        Me.lvGroups.Name = "lvGroups"
        Me.lvGroups.SmallImageList = Me.ImageList1
        Me.lvGroups.UseCompatibleStateImageBehavior = False
        Me.lvGroups.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader4
        '
        resources.ApplyResources(Me.ColumnHeader4, "ColumnHeader4")
        '
        'ColumnHeader5
        '
        resources.ApplyResources(Me.ColumnHeader5, "ColumnHeader5")
        '
        'frmUsers
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.lvGroups)
        Me.Controls.Add(Me.lvUsers)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmUsers"
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)

    End Sub

End Class
