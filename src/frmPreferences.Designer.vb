<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPreferences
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

    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnApp As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tbViews As System.Windows.Forms.TabPage
    Friend WithEvents tbRep As System.Windows.Forms.TabPage
    Friend WithEvents chkCloseSmallQM As System.Windows.Forms.CheckBox
    Friend WithEvents txtActiveColor As System.Windows.Forms.TextBox
    Friend WithEvents btnActColor As System.Windows.Forms.Button
    Friend WithEvents tbLauncher As System.Windows.Forms.TabPage
    Friend WithEvents chkOneRunning As System.Windows.Forms.CheckBox
    Friend WithEvents tbToolbar As System.Windows.Forms.TabPage
    Friend WithEvents tvModules As System.Windows.Forms.TreeView
    Friend WithEvents chkShowToolbar As System.Windows.Forms.CheckBox
    Friend WithEvents txtPicture As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnPict As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents tbMail As System.Windows.Forms.TabPage
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtAccount As System.Windows.Forms.TextBox
    Friend WithEvents chkAuth As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtDefName As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtDefMail As System.Windows.Forms.TextBox
    Friend WithEvents chkSSL As System.Windows.Forms.CheckBox
    Friend WithEvents txtSelCell As System.Windows.Forms.TextBox
    Friend WithEvents btnSelCell As System.Windows.Forms.Button
    Friend WithEvents btnDefault As System.Windows.Forms.Button
    Friend WithEvents chkMessaging As System.Windows.Forms.CheckBox
    Friend WithEvents chkBrowsersMaximized As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents numFontIncrease As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkAcceptsReturn As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPreferences))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnApp = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tbViews = New System.Windows.Forms.TabPage()
        Me.txtSelCell = New System.Windows.Forms.TextBox()
        Me.chkAcceptsReturn = New System.Windows.Forms.CheckBox()
        Me.btnDefault = New System.Windows.Forms.Button()
        Me.btnSelCell = New System.Windows.Forms.Button()
        Me.btnActColor = New System.Windows.Forms.Button()
        Me.txtActiveColor = New System.Windows.Forms.TextBox()
        Me.tbRep = New System.Windows.Forms.TabPage()
        Me.chkCloseSmallQM = New System.Windows.Forms.CheckBox()
        Me.tbLauncher = New System.Windows.Forms.TabPage()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.numFontIncrease = New System.Windows.Forms.NumericUpDown()
        Me.chkBrowsersMaximized = New System.Windows.Forms.CheckBox()
        Me.chkMessaging = New System.Windows.Forms.CheckBox()
        Me.chkOneRunning = New System.Windows.Forms.CheckBox()
        Me.tbToolbar = New System.Windows.Forms.TabPage()
        Me.btnPict = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtPicture = New System.Windows.Forms.TextBox()
        Me.chkShowToolbar = New System.Windows.Forms.CheckBox()
        Me.tvModules = New System.Windows.Forms.TreeView()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.tbMail = New System.Windows.Forms.TabPage()
        Me.chkSSL = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtDefName = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtDefMail = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtAccount = New System.Windows.Forms.TextBox()
        Me.chkAuth = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TabControl1.SuspendLayout()
        Me.tbViews.SuspendLayout()
        Me.tbRep.SuspendLayout()
        Me.tbLauncher.SuspendLayout()
        CType(Me.numFontIncrease, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbToolbar.SuspendLayout()
        Me.tbMail.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Name = "btnOK"
        '
        'btnApp
        '
        resources.ApplyResources(Me.btnApp, "btnApp")
        Me.btnApp.Name = "btnApp"
        '
        'btnCancel
        '
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Name = "btnCancel"
        '
        'TabControl1
        '
        resources.ApplyResources(Me.TabControl1, "TabControl1")
        Me.TabControl1.Controls.Add(Me.tbViews)
        Me.TabControl1.Controls.Add(Me.tbRep)
        Me.TabControl1.Controls.Add(Me.tbLauncher)
        Me.TabControl1.Controls.Add(Me.tbToolbar)
        Me.TabControl1.Controls.Add(Me.tbMail)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        '
        'tbViews
        '
        resources.ApplyResources(Me.tbViews, "tbViews")
        Me.tbViews.Controls.Add(Me.txtSelCell)
        Me.tbViews.Controls.Add(Me.chkAcceptsReturn)
        Me.tbViews.Controls.Add(Me.btnDefault)
        Me.tbViews.Controls.Add(Me.btnSelCell)
        Me.tbViews.Controls.Add(Me.btnActColor)
        Me.tbViews.Controls.Add(Me.txtActiveColor)
        Me.tbViews.Name = "tbViews"
        Me.tbViews.UseVisualStyleBackColor = True
        '
        'txtSelCell
        '
        resources.ApplyResources(Me.txtSelCell, "txtSelCell")
        Me.txtSelCell.BackColor = System.Drawing.SystemColors.Highlight
        Me.txtSelCell.Name = "txtSelCell"
        '
        'chkAcceptsReturn
        '
        resources.ApplyResources(Me.chkAcceptsReturn, "chkAcceptsReturn")
        Me.chkAcceptsReturn.Name = "chkAcceptsReturn"
        '
        'btnDefault
        '
        resources.ApplyResources(Me.btnDefault, "btnDefault")
        Me.btnDefault.Name = "btnDefault"
        '
        'btnSelCell
        '
        resources.ApplyResources(Me.btnSelCell, "btnSelCell")
        Me.btnSelCell.Name = "btnSelCell"
        '
        'btnActColor
        '
        resources.ApplyResources(Me.btnActColor, "btnActColor")
        Me.btnActColor.Name = "btnActColor"
        '
        'txtActiveColor
        '
        resources.ApplyResources(Me.txtActiveColor, "txtActiveColor")
        Me.txtActiveColor.BackColor = System.Drawing.Color.Azure
        Me.txtActiveColor.Name = "txtActiveColor"
        '
        'tbRep
        '
        resources.ApplyResources(Me.tbRep, "tbRep")
        Me.tbRep.Controls.Add(Me.chkCloseSmallQM)
        Me.tbRep.Name = "tbRep"
        Me.tbRep.UseVisualStyleBackColor = True
        '
        'chkCloseSmallQM
        '
        resources.ApplyResources(Me.chkCloseSmallQM, "chkCloseSmallQM")
        Me.chkCloseSmallQM.Name = "chkCloseSmallQM"
        '
        'tbLauncher
        '
        resources.ApplyResources(Me.tbLauncher, "tbLauncher")
        Me.tbLauncher.Controls.Add(Me.Label8)
        Me.tbLauncher.Controls.Add(Me.numFontIncrease)
        Me.tbLauncher.Controls.Add(Me.chkBrowsersMaximized)
        Me.tbLauncher.Controls.Add(Me.chkMessaging)
        Me.tbLauncher.Controls.Add(Me.chkOneRunning)
        Me.tbLauncher.Name = "tbLauncher"
        Me.tbLauncher.UseVisualStyleBackColor = True
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'numFontIncrease
        '
        resources.ApplyResources(Me.numFontIncrease, "numFontIncrease")
        Me.numFontIncrease.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numFontIncrease.Minimum = New Decimal(New Integer() {2, 0, 0, -2147483648})
        Me.numFontIncrease.Name = "numFontIncrease"
        '
        'chkBrowsersMaximized
        '
        resources.ApplyResources(Me.chkBrowsersMaximized, "chkBrowsersMaximized")
        Me.chkBrowsersMaximized.Name = "chkBrowsersMaximized"
        Me.chkBrowsersMaximized.UseVisualStyleBackColor = True
        '
        'chkMessaging
        '
        resources.ApplyResources(Me.chkMessaging, "chkMessaging")
        Me.chkMessaging.Name = "chkMessaging"
        Me.chkMessaging.UseVisualStyleBackColor = True
        '
        'chkOneRunning
        '
        resources.ApplyResources(Me.chkOneRunning, "chkOneRunning")
        Me.chkOneRunning.Name = "chkOneRunning"
        '
        'tbToolbar
        '
        resources.ApplyResources(Me.tbToolbar, "tbToolbar")
        Me.tbToolbar.Controls.Add(Me.btnPict)
        Me.tbToolbar.Controls.Add(Me.Label1)
        Me.tbToolbar.Controls.Add(Me.txtPicture)
        Me.tbToolbar.Controls.Add(Me.chkShowToolbar)
        Me.tbToolbar.Controls.Add(Me.tvModules)
        Me.tbToolbar.Name = "tbToolbar"
        Me.tbToolbar.UseVisualStyleBackColor = True
        '
        'btnPict
        '
        resources.ApplyResources(Me.btnPict, "btnPict")
        Me.btnPict.Name = "btnPict"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'txtPicture
        '
        resources.ApplyResources(Me.txtPicture, "txtPicture")
        Me.txtPicture.Name = "txtPicture"
        '
        'chkShowToolbar
        '
        resources.ApplyResources(Me.chkShowToolbar, "chkShowToolbar")
        Me.chkShowToolbar.Name = "chkShowToolbar"
        '
        'tvModules
        '
        resources.ApplyResources(Me.tvModules, "tvModules")
        Me.tvModules.ImageList = Me.ImageList1
        Me.tvModules.Name = "tvModules"
        Me.tvModules.Sorted = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.White
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "")
        Me.ImageList1.Images.SetKeyName(3, "")
        Me.ImageList1.Images.SetKeyName(4, "")
        Me.ImageList1.Images.SetKeyName(5, "")
        Me.ImageList1.Images.SetKeyName(6, "")
        Me.ImageList1.Images.SetKeyName(7, "")
        '
        'tbMail
        '
        resources.ApplyResources(Me.tbMail, "tbMail")
        Me.tbMail.Controls.Add(Me.chkSSL)
        Me.tbMail.Controls.Add(Me.Label7)
        Me.tbMail.Controls.Add(Me.txtDefName)
        Me.tbMail.Controls.Add(Me.Label6)
        Me.tbMail.Controls.Add(Me.txtDefMail)
        Me.tbMail.Controls.Add(Me.Label5)
        Me.tbMail.Controls.Add(Me.txtPort)
        Me.tbMail.Controls.Add(Me.Label4)
        Me.tbMail.Controls.Add(Me.txtPassword)
        Me.tbMail.Controls.Add(Me.Label3)
        Me.tbMail.Controls.Add(Me.txtAccount)
        Me.tbMail.Controls.Add(Me.chkAuth)
        Me.tbMail.Controls.Add(Me.Label2)
        Me.tbMail.Controls.Add(Me.txtServer)
        Me.tbMail.Name = "tbMail"
        Me.tbMail.UseVisualStyleBackColor = True
        '
        'chkSSL
        '
        resources.ApplyResources(Me.chkSSL, "chkSSL")
        Me.chkSSL.Name = "chkSSL"
        Me.chkSSL.UseVisualStyleBackColor = True
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'txtDefName
        '
        resources.ApplyResources(Me.txtDefName, "txtDefName")
        Me.txtDefName.Name = "txtDefName"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'txtDefMail
        '
        resources.ApplyResources(Me.txtDefMail, "txtDefMail")
        Me.txtDefMail.Name = "txtDefMail"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'txtPort
        '
        resources.ApplyResources(Me.txtPort, "txtPort")
        Me.txtPort.Name = "txtPort"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'txtPassword
        '
        resources.ApplyResources(Me.txtPassword, "txtPassword")
        Me.txtPassword.Name = "txtPassword"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'txtAccount
        '
        resources.ApplyResources(Me.txtAccount, "txtAccount")
        Me.txtAccount.Name = "txtAccount"
        '
        'chkAuth
        '
        resources.ApplyResources(Me.chkAuth, "chkAuth")
        Me.chkAuth.Name = "chkAuth"
        Me.chkAuth.UseVisualStyleBackColor = True
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'txtServer
        '
        resources.ApplyResources(Me.txtServer, "txtServer")
        Me.txtServer.Name = "txtServer"
        '
        'OpenFileDialog1
        '
        resources.ApplyResources(Me.OpenFileDialog1, "OpenFileDialog1")
        '
        'frmPreferences
        '
        Me.AcceptButton = Me.btnOK
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.btnCancel
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnApp)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPreferences"
        Me.TabControl1.ResumeLayout(False)
        Me.tbViews.ResumeLayout(False)
        Me.tbViews.PerformLayout()
        Me.tbRep.ResumeLayout(False)
        Me.tbLauncher.ResumeLayout(False)
        Me.tbLauncher.PerformLayout()
        CType(Me.numFontIncrease, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbToolbar.ResumeLayout(False)
        Me.tbToolbar.PerformLayout()
        Me.tbMail.ResumeLayout(False)
        Me.tbMail.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
