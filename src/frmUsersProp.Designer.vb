<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUsersProp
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

    Private components As System.ComponentModel.IContainer
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnApply As System.Windows.Forms.Button
    Friend WithEvents tbcProperties As System.Windows.Forms.TabControl
    Friend WithEvents tabChgPwd As System.Windows.Forms.TabPage
    Friend WithEvents tabConf As System.Windows.Forms.TabPage
    Friend WithEvents tabGeneral1 As System.Windows.Forms.TabPage
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtFullName As System.Windows.Forms.TextBox
    Friend WithEvents lblFullName As System.Windows.Forms.Label
    Friend WithEvents txtDescr As System.Windows.Forms.TextBox
    Friend WithEvents lblDescr As System.Windows.Forms.Label
    Friend WithEvents drdGroup As System.Windows.Forms.ComboBox
    Friend WithEvents lblGroup As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tabGeneral2 As System.Windows.Forms.TabPage
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtGroupDescr As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtGroup As System.Windows.Forms.TextBox
    Friend WithEvents drdRights As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnChgPwd As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents chkUpd As System.Windows.Forms.CheckBox
    Friend WithEvents chkRead As System.Windows.Forms.CheckBox
    Friend WithEvents chkNo As System.Windows.Forms.CheckBox
    Friend WithEvents chkDel As System.Windows.Forms.CheckBox
    Friend WithEvents chkAdd As System.Windows.Forms.CheckBox
    Friend WithEvents tvModules As System.Windows.Forms.TreeView
    Friend WithEvents daUsers As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand1 As System.Data.SqlClient.SqlCommand
    Friend WithEvents daGroups As System.Data.SqlClient.SqlDataAdapter
    Friend WithEvents SqlSelectCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlInsertCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlUpdateCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents SqlDeleteCommand2 As System.Data.SqlClient.SqlCommand
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents drdSchemes As System.Windows.Forms.ComboBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents cmsToMenus As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuReadOnly As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents drdStatus As System.Windows.Forms.ComboBox
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUsersProp))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.tbcProperties = New System.Windows.Forms.TabControl()
        Me.tabGeneral1 = New System.Windows.Forms.TabPage()
        Me.drdStatus = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblGroup = New System.Windows.Forms.Label()
        Me.drdGroup = New System.Windows.Forms.ComboBox()
        Me.lblDescr = New System.Windows.Forms.Label()
        Me.txtDescr = New System.Windows.Forms.TextBox()
        Me.lblFullName = New System.Windows.Forms.Label()
        Me.txtFullName = New System.Windows.Forms.TextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.tabGeneral2 = New System.Windows.Forms.TabPage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.drdRights = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtGroupDescr = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtGroup = New System.Windows.Forms.TextBox()
        Me.tabChgPwd = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnChgPwd = New System.Windows.Forms.Button()
        Me.tabConf = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.tvModules = New System.Windows.Forms.TreeView()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkAdd = New System.Windows.Forms.CheckBox()
        Me.chkDel = New System.Windows.Forms.CheckBox()
        Me.chkUpd = New System.Windows.Forms.CheckBox()
        Me.chkRead = New System.Windows.Forms.CheckBox()
        Me.chkNo = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.drdSchemes = New System.Windows.Forms.ComboBox()
        Me.daUsers = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand1 = New System.Data.SqlClient.SqlCommand()
        Me.daGroups = New System.Data.SqlClient.SqlDataAdapter()
        Me.SqlDeleteCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlInsertCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlSelectCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.SqlUpdateCommand2 = New System.Data.SqlClient.SqlCommand()
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.cmsToMenus = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuReadOnly = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbcProperties.SuspendLayout()
        Me.tabGeneral1.SuspendLayout()
        Me.tabGeneral2.SuspendLayout()
        Me.tabChgPwd.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabConf.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.cmsToMenus.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.None
        Me.btnOK.Name = "btnOK"
        '
        'btnCancel
        '
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Name = "btnCancel"
        '
        'btnApply
        '
        resources.ApplyResources(Me.btnApply, "btnApply")
        Me.btnApply.Name = "btnApply"
        '
        'tbcProperties
        '
        resources.ApplyResources(Me.tbcProperties, "tbcProperties")
        Me.tbcProperties.Controls.Add(Me.tabGeneral1)
        Me.tbcProperties.Controls.Add(Me.tabGeneral2)
        Me.tbcProperties.Controls.Add(Me.tabChgPwd)
        Me.tbcProperties.Controls.Add(Me.tabConf)
        Me.tbcProperties.Name = "tbcProperties"
        Me.tbcProperties.SelectedIndex = 0
        '
        'tabGeneral1
        '
        resources.ApplyResources(Me.tabGeneral1, "tabGeneral1")
        Me.tabGeneral1.Controls.Add(Me.drdStatus)
        Me.tabGeneral1.Controls.Add(Me.Label1)
        Me.tabGeneral1.Controls.Add(Me.Label8)
        Me.tabGeneral1.Controls.Add(Me.lblGroup)
        Me.tabGeneral1.Controls.Add(Me.drdGroup)
        Me.tabGeneral1.Controls.Add(Me.lblDescr)
        Me.tabGeneral1.Controls.Add(Me.txtDescr)
        Me.tabGeneral1.Controls.Add(Me.lblFullName)
        Me.tabGeneral1.Controls.Add(Me.txtFullName)
        Me.tabGeneral1.Controls.Add(Me.lblName)
        Me.tabGeneral1.Controls.Add(Me.txtName)
        Me.tabGeneral1.Name = "tabGeneral1"
        '
        'drdStatus
        '
        resources.ApplyResources(Me.drdStatus, "drdStatus")
        Me.drdStatus.FormattingEnabled = True
        Me.drdStatus.Name = "drdStatus"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Name = "Label1"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'lblGroup
        '
        resources.ApplyResources(Me.lblGroup, "lblGroup")
        Me.lblGroup.Name = "lblGroup"
        '
        'drdGroup
        '
        resources.ApplyResources(Me.drdGroup, "drdGroup")
        Me.drdGroup.DisplayMember = "ItemText"
        Me.drdGroup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.drdGroup.Name = "drdGroup"
        Me.drdGroup.ValueMember = "ItemVal"
        '
        'lblDescr
        '
        resources.ApplyResources(Me.lblDescr, "lblDescr")
        Me.lblDescr.Name = "lblDescr"
        '
        'txtDescr
        '
        resources.ApplyResources(Me.txtDescr, "txtDescr")
        Me.txtDescr.Name = "txtDescr"
        '
        'lblFullName
        '
        resources.ApplyResources(Me.lblFullName, "lblFullName")
        Me.lblFullName.Name = "lblFullName"
        '
        'txtFullName
        '
        resources.ApplyResources(Me.txtFullName, "txtFullName")
        Me.txtFullName.Name = "txtFullName"
        Me.txtFullName.ReadOnly = True
        '
        'lblName
        '
        resources.ApplyResources(Me.lblName, "lblName")
        Me.lblName.Name = "lblName"
        '
        'txtName
        '
        resources.ApplyResources(Me.txtName, "txtName")
        Me.txtName.Name = "txtName"
        '
        'tabGeneral2
        '
        resources.ApplyResources(Me.tabGeneral2, "tabGeneral2")
        Me.tabGeneral2.Controls.Add(Me.Label2)
        Me.tabGeneral2.Controls.Add(Me.Label3)
        Me.tabGeneral2.Controls.Add(Me.drdRights)
        Me.tabGeneral2.Controls.Add(Me.Label4)
        Me.tabGeneral2.Controls.Add(Me.txtGroupDescr)
        Me.tabGeneral2.Controls.Add(Me.Label6)
        Me.tabGeneral2.Controls.Add(Me.txtGroup)
        Me.tabGeneral2.Name = "tabGeneral2"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label2.Name = "Label2"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'drdRights
        '
        resources.ApplyResources(Me.drdRights, "drdRights")
        Me.drdRights.DisplayMember = "ItemText"
        Me.drdRights.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.drdRights.Name = "drdRights"
        Me.drdRights.ValueMember = "ItemVal"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'txtGroupDescr
        '
        resources.ApplyResources(Me.txtGroupDescr, "txtGroupDescr")
        Me.txtGroupDescr.Name = "txtGroupDescr"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'txtGroup
        '
        resources.ApplyResources(Me.txtGroup, "txtGroup")
        Me.txtGroup.Name = "txtGroup"
        '
        'tabChgPwd
        '
        resources.ApplyResources(Me.tabChgPwd, "tabChgPwd")
        Me.tabChgPwd.Controls.Add(Me.GroupBox1)
        Me.tabChgPwd.Name = "tabChgPwd"
        '
        'GroupBox1
        '
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Controls.Add(Me.PictureBox1)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.btnChgPwd)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'PictureBox1
        '
        resources.ApplyResources(Me.PictureBox1, "PictureBox1")
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'btnChgPwd
        '
        resources.ApplyResources(Me.btnChgPwd, "btnChgPwd")
        Me.btnChgPwd.Name = "btnChgPwd"
        '
        'tabConf
        '
        resources.ApplyResources(Me.tabConf, "tabConf")
        Me.tabConf.Controls.Add(Me.GroupBox2)
        Me.tabConf.Name = "tabConf"
        '
        'GroupBox2
        '
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Controls.Add(Me.tvModules)
        Me.GroupBox2.Controls.Add(Me.GroupBox3)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.drdSchemes)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'tvModules
        '
        resources.ApplyResources(Me.tvModules, "tvModules")
        Me.tvModules.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.tvModules.HideSelection = False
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
        'GroupBox3
        '
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.Controls.Add(Me.chkAdd)
        Me.GroupBox3.Controls.Add(Me.chkDel)
        Me.GroupBox3.Controls.Add(Me.chkUpd)
        Me.GroupBox3.Controls.Add(Me.chkRead)
        Me.GroupBox3.Controls.Add(Me.chkNo)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.TabStop = False
        '
        'chkAdd
        '
        resources.ApplyResources(Me.chkAdd, "chkAdd")
        Me.chkAdd.Name = "chkAdd"
        '
        'chkDel
        '
        resources.ApplyResources(Me.chkDel, "chkDel")
        Me.chkDel.Name = "chkDel"
        '
        'chkUpd
        '
        resources.ApplyResources(Me.chkUpd, "chkUpd")
        Me.chkUpd.Name = "chkUpd"
        '
        'chkRead
        '
        resources.ApplyResources(Me.chkRead, "chkRead")
        Me.chkRead.Name = "chkRead"
        '
        'chkNo
        '
        resources.ApplyResources(Me.chkNo, "chkNo")
        Me.chkNo.Name = "chkNo"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'drdSchemes
        '
        resources.ApplyResources(Me.drdSchemes, "drdSchemes")
        Me.drdSchemes.DisplayMember = "ItemText"
        Me.drdSchemes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.drdSchemes.Name = "drdSchemes"
        Me.drdSchemes.ValueMember = "ItemVal"
        '
        'daUsers
        '
        Me.daUsers.DeleteCommand = Me.SqlDeleteCommand1
        Me.daUsers.InsertCommand = Me.SqlInsertCommand1
        Me.daUsers.SelectCommand = Me.SqlSelectCommand1
        Me.daUsers.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "tblUsers", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("GroupUCode", "GroupUCode"), New System.Data.Common.DataColumnMapping("UserUCode", "UserUCode"), New System.Data.Common.DataColumnMapping("UserName", "UserName"), New System.Data.Common.DataColumnMapping("UserFullName", "UserFullName"), New System.Data.Common.DataColumnMapping("Password", "Password"), New System.Data.Common.DataColumnMapping("Salt", "Salt"), New System.Data.Common.DataColumnMapping("UserDescription", "UserDescription"), New System.Data.Common.DataColumnMapping("ConnectionUCode", "ConnectionUCode")})})
        Me.daUsers.UpdateCommand = Me.SqlUpdateCommand1
        '
        'SqlDeleteCommand1
        '
        Me.SqlDeleteCommand1.CommandText = resources.GetString("SqlDeleteCommand1.CommandText")
        Me.SqlDeleteCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_UserUCode", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "UserUCode", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_ConnectionUCode", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ConnectionUCode", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_GroupUCode", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupUCode", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_UserDescription", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "UserDescription", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_UserFullName", System.Data.SqlDbType.VarChar, 70, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "UserFullName", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_UserName", System.Data.SqlDbType.VarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "UserName", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_Password", System.Data.SqlDbType.VarChar, 128, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "Password", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_Salt", System.Data.SqlDbType.VarChar, 8, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, "")})
        '
        'SqlInsertCommand1
        '
        Me.SqlInsertCommand1.CommandText = resources.GetString("SqlInsertCommand1.CommandText")
        Me.SqlInsertCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@GroupUCode", System.Data.SqlDbType.Int, 4, "GroupUCode"), New System.Data.SqlClient.SqlParameter("@UserName", System.Data.SqlDbType.VarChar, 50, "UserName"), New System.Data.SqlClient.SqlParameter("@UserFullName", System.Data.SqlDbType.VarChar, 70, "UserFullName"), New System.Data.SqlClient.SqlParameter("@Password", System.Data.SqlDbType.VarChar, 128, "Password"), New System.Data.SqlClient.SqlParameter("@Salt", System.Data.SqlDbType.VarChar, 8, "Salt"), New System.Data.SqlClient.SqlParameter("@UserDescription", System.Data.SqlDbType.VarChar, 255, "UserDescription"), New System.Data.SqlClient.SqlParameter("@ConnectionUCode", System.Data.SqlDbType.Int, 4, "ConnectionUCode")})
        '
        'SqlSelectCommand1
        '
        Me.SqlSelectCommand1.CommandText = "SELECT GroupUCode, UserUCode, UserName, UserFullName, Password, Salt, UserDescrip" & _
    "tion, ConnectionUCode FROM appmgr.tblUsers WHERE UserUCode=@UserUCode"
        Me.SqlSelectCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@UserUCode", System.Data.SqlDbType.Int)})
        '
        'SqlUpdateCommand1
        '
        Me.SqlUpdateCommand1.CommandText = resources.GetString("SqlUpdateCommand1.CommandText")
        Me.SqlUpdateCommand1.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@GroupUCode", System.Data.SqlDbType.Int, 4, "GroupUCode"), New System.Data.SqlClient.SqlParameter("@UserName", System.Data.SqlDbType.VarChar, 50, "UserName"), New System.Data.SqlClient.SqlParameter("@UserFullName", System.Data.SqlDbType.VarChar, 70, "UserFullName"), New System.Data.SqlClient.SqlParameter("@Password", System.Data.SqlDbType.VarChar, 128, "Password"), New System.Data.SqlClient.SqlParameter("@Salt", System.Data.SqlDbType.VarChar, 8, "Salt"), New System.Data.SqlClient.SqlParameter("@UserDescription", System.Data.SqlDbType.VarChar, 255, "UserDescription"), New System.Data.SqlClient.SqlParameter("@ConnectionUCode", System.Data.SqlDbType.Int, 4, "ConnectionUCode"), New System.Data.SqlClient.SqlParameter("@Original_UserUCode", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "UserUCode", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_ConnectionUCode", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ConnectionUCode", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_GroupUCode", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupUCode", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_UserDescription", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "UserDescription", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_UserFullName", System.Data.SqlDbType.VarChar, 70, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "UserFullName", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_UserName", System.Data.SqlDbType.VarChar, 50, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "UserName", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_Password", System.Data.SqlDbType.VarChar, 128, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "Password", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_Salt", System.Data.SqlDbType.VarChar, 8, "Salt"), New System.Data.SqlClient.SqlParameter("@UserUCode", System.Data.SqlDbType.Int, 4, "UserUCode")})
        '
        'daGroups
        '
        Me.daGroups.DeleteCommand = Me.SqlDeleteCommand2
        Me.daGroups.InsertCommand = Me.SqlInsertCommand2
        Me.daGroups.SelectCommand = Me.SqlSelectCommand2
        Me.daGroups.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "tblGroups", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("GroupUCode", "GroupUCode"), New System.Data.Common.DataColumnMapping("GroupDescription", "GroupDescription"), New System.Data.Common.DataColumnMapping("GroupName", "GroupName"), New System.Data.Common.DataColumnMapping("GroupConfigurationRight", "GroupConfigurationRight")})})
        Me.daGroups.UpdateCommand = Me.SqlUpdateCommand2
        '
        'SqlDeleteCommand2
        '
        Me.SqlDeleteCommand2.CommandText = resources.GetString("SqlDeleteCommand2.CommandText")
        Me.SqlDeleteCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Original_GroupUCode", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupUCode", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_GroupConfigurationRight", System.Data.SqlDbType.VarChar, 1, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupConfigurationRight", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_GroupDescription", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupDescription", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_GroupName", System.Data.SqlDbType.VarChar, 20, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupName", System.Data.DataRowVersion.Original, Nothing)})
        '
        'SqlInsertCommand2
        '
        Me.SqlInsertCommand2.CommandText = resources.GetString("SqlInsertCommand2.CommandText")
        Me.SqlInsertCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@GroupDescription", System.Data.SqlDbType.VarChar, 255, "GroupDescription"), New System.Data.SqlClient.SqlParameter("@GroupName", System.Data.SqlDbType.VarChar, 20, "GroupName"), New System.Data.SqlClient.SqlParameter("@GroupConfigurationRight", System.Data.SqlDbType.VarChar, 1, "GroupConfigurationRight")})
        '
        'SqlSelectCommand2
        '
        Me.SqlSelectCommand2.CommandText = "SELECT GroupUCode, GroupDescription, GroupName, GroupConfigurationRight FROM appm" & _
    "gr.tblGroups WHERE GroupUCode=@GroupUCode"
        Me.SqlSelectCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@GroupUCode", System.Data.SqlDbType.Int)})
        '
        'SqlUpdateCommand2
        '
        Me.SqlUpdateCommand2.CommandText = resources.GetString("SqlUpdateCommand2.CommandText")
        Me.SqlUpdateCommand2.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@GroupDescription", System.Data.SqlDbType.VarChar, 255, "GroupDescription"), New System.Data.SqlClient.SqlParameter("@GroupName", System.Data.SqlDbType.VarChar, 20, "GroupName"), New System.Data.SqlClient.SqlParameter("@GroupConfigurationRight", System.Data.SqlDbType.VarChar, 1, "GroupConfigurationRight"), New System.Data.SqlClient.SqlParameter("@Original_GroupUCode", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupUCode", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_GroupConfigurationRight", System.Data.SqlDbType.VarChar, 1, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupConfigurationRight", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_GroupDescription", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupDescription", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@Original_GroupName", System.Data.SqlDbType.VarChar, 20, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "GroupName", System.Data.DataRowVersion.Original, Nothing), New System.Data.SqlClient.SqlParameter("@GroupUCode", System.Data.SqlDbType.Int, 4, "GroupUCode")})
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Lime
        Me.ImageList2.Images.SetKeyName(0, "")
        '
        'cmsToMenus
        '
        resources.ApplyResources(Me.cmsToMenus, "cmsToMenus")
        Me.cmsToMenus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReadOnly})
        Me.cmsToMenus.Name = "cmsToMenus"
        '
        'mnuReadOnly
        '
        resources.ApplyResources(Me.mnuReadOnly, "mnuReadOnly")
        Me.mnuReadOnly.CheckOnClick = True
        Me.mnuReadOnly.Name = "mnuReadOnly"
        '
        'frmUsersProp
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.tbcProperties)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUsersProp"
        Me.tbcProperties.ResumeLayout(False)
        Me.tabGeneral1.ResumeLayout(False)
        Me.tabGeneral1.PerformLayout()
        Me.tabGeneral2.ResumeLayout(False)
        Me.tabGeneral2.PerformLayout()
        Me.tabChgPwd.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabConf.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.cmsToMenus.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
