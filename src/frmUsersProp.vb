' Edits one user or one group and the rights attached to it, in a dialog whose mode comes from
' UsersLVSel and whose record key comes from CurrItem.Tag. On load the record is read into a
' one-row DataTable, or a row with defaults is made for a new one, and text boxes are bound to it.
' A tree of root, modules, categories and menus is then built from APPMGR, and the stored rights
' are painted onto that tree. Mouse, keyboard and check box handlers change node images and
' NodeData tags in place; nothing reaches the database until SaveData writes the row, SaveScheme
' writes the link rows on the same transaction, and LogUsers is called. Conn must be set before
' the form loads, and InitModulesTree must fill mcollNodes before any scheme is loaded or saved.
Option Compare Text
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports RKbaseControlLib
Imports RKbaseCommon
Imports RKbaseCommon.CommonRes
Imports RKbaseCommon.PasswordHelper

Partial Public Class frmUsersProp
    Inherits System.Windows.Forms.Form
    Dim mcollTabs1() As TabPage
    Dim mcollTabs2() As TabPage
    Dim mConn As SqlConnection
    ''' <summary>
    ''' True edits a user through tblUsers and the user link tables; False edits a group. Read on
    ''' load and at every save, so it must be set before the form is shown.
    ''' </summary>
    Dim mUsersLVSel As Boolean
    Dim mCurrItem As ListViewItem
    Dim mIsNew As Boolean
    ''' <summary>
    ''' User key read from row 0 on load and again after the row is saved; it is the key of every
    ''' user link row.
    ''' </summary>
    Dim miUserUCode As Integer
    Dim miUserGroupUCode As Integer
    ''' <summary>
    ''' Set by MouseDown when the icon of the already selected node was clicked; the expand and
    ''' collapse handlers then toggle that node as well.
    ''' </summary>
    Dim mSelectFlag As Boolean
    Protected WithEvents mtblUsers As DataTable = New DataTable
    Protected WithEvents mtblGroups As DataTable = New DataTable
    ''' <summary>
    ''' Module and menu nodes keyed by their APPMGR COUNTER as text. InitModulesTree fills it,
    ''' LoadScheme looks nodes up in it and SaveScheme walks it. Root and category nodes are not in
    ''' it.
    ''' </summary>
    Private mcollNodes As New RKbaseDictionary
    Private miGroupUCode As Integer
    ''' <summary>
    ''' Begun in SaveData and given to SaveScheme's command, so the row update and the link-row
    ''' statements sent on that command commit or roll back together.
    ''' </summary>
    Private mTrans As SqlTransaction
    Private mChangesOccur As Boolean
    ''' <summary>
    ''' Stays True when a mouse down hits no node or the area left of the icon; AfterSelect toggles
    ''' only while it is False.
    ''' </summary>
    Private mPlusSelectFlag As Boolean 'External loop breaker
    Private mFlagOptions As Boolean
    ''' <summary>
    ''' When False, ToggleCheck only refreshes the option boxes and flips no node image. Cleared for
    ''' clicks on the label text, right clicks and keyboard selection.
    ''' </summary>
    Private mCheckArea As Boolean = True


    ''' <summary>
    ''' Becomes True on any column change, a password change, a successful save, or when IsNew is
    ''' set.
    ''' </summary>
    Public ReadOnly Property ChangesOccur() As Boolean
        Get
            Return mChangesOccur
        End Get
    End Property

    ''' <summary>
    ''' Selects insert or update for the row and for the link tables. Setting it also marks
    ''' ChangesOccur.
    ''' </summary>
    Public Property IsNew() As Boolean
        Get
            Return mIsNew
        End Get
        Set(ByVal NewValue As Boolean)
            mIsNew = NewValue
            mChangesOccur = True
        End Set
    End Property

    Public Property Conn() As SqlConnection
        Get
            Return mConn
        End Get
        Set(ByVal Value As SqlConnection)
            mConn = Value
        End Set
    End Property
    Public Property CurrItem() As ListViewItem
        Get
            Return mCurrItem
        End Get
        Set(ByVal Value As ListViewItem)
            mCurrItem = Value
        End Set
    End Property

    Public Property UsersLVSel() As Boolean
        Get
            Return mUsersLVSel
        End Get
        Set(ByVal Value As Boolean)
            mUsersLVSel = Value
        End Set
    End Property

    ''' <summary>
    ''' Order matters here: miUserGroupUCode is read before InitControls so the group drop-down can
    ''' preselect it, and InitModulesTree fills mcollNodes before LoadScheme looks nodes up in it.
    ''' </summary>
    Private Sub frmUsersProp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim drAdd As DataRow
        Me.Cursor = Cursors.WaitCursor
        mcollTabs1 = {tabGeneral1, tabChgPwd, tabConf}
        mcollTabs2 = {tabGeneral2, tabConf}
        'Open adapters
        daUsers.SelectCommand.Connection = mConn
        daUsers.UpdateCommand.Connection = mConn
        daUsers.InsertCommand.Connection = mConn
        daUsers.DeleteCommand.Connection = mConn

        ' Both adapters are wired even though only one is used per mode, because SaveData sets its
        ' transaction on all six write commands.
        daGroups.SelectCommand.Connection = mConn
        daGroups.UpdateCommand.Connection = mConn
        daGroups.InsertCommand.Connection = mConn
        daGroups.DeleteCommand.Connection = mConn

        If mUsersLVSel Then
            tbcProperties.TabPages.Clear()
            tbcProperties.TabPages.AddRange(mcollTabs1)
            If Not mIsNew Then
                'For existing item we fill schema from source
                daUsers.SelectCommand.Parameters("@UserUCode").Value = mCurrItem.Tag
                ' Rows(0) is read right after this, so the key must match a row.
                daUsers.Fill(mtblUsers)
            Else
                'For new item we need to read columns structure and set default values
                daUsers.SelectCommand.Parameters("@UserUCode").Value = -1
                daUsers.FillSchema(mtblUsers, SchemaType.Mapped)
                mtblUsers.Columns("GroupUCode").DefaultValue = 1
                mtblUsers.Columns("UserName").DefaultValue = "New User"
                mtblUsers.Columns("UserFullName").DefaultValue = "New User"
                ' A new user gets a fresh salt and the value CreatePassword gives for an empty
                ' password with it. btnChgPwd later reuses this same salt.
                Dim sSalt As String = CreateSalt(8)
                mtblUsers.Columns("Salt").DefaultValue = sSalt
                mtblUsers.Columns("Password").DefaultValue = CreatePassword("", sSalt)
                mtblUsers.Columns("UserDescription").DefaultValue = "Description"
                mtblUsers.Columns("ConnectionUCode").DefaultValue = 1
                'In new record mode we need to create DataRow for binding
                drAdd = mtblUsers.NewRow
                mtblUsers.Rows.Add(drAdd)
            End If
            miUserUCode = GetInt(mtblUsers.Rows(0)("UserUCode"))
            miUserGroupUCode = GetInt(mtblUsers.Rows(0)("GroupUCode"))
            InitControls(True)
            InitModulesTree(mtblUsers.Rows(0)("UserName"))
            ' False selects the user link tables, tblUsers2Menus and tblUsers2Modules.
            LoadScheme(miUserUCode, False)
            ' Templates from other groups apply only in group mode.
            drdSchemes.Enabled = False
        Else
            tbcProperties.TabPages.Clear()
            tbcProperties.TabPages.AddRange(mcollTabs2)
            If Not mIsNew Then
                'For existing item we fill schema from source
                daGroups.SelectCommand.Parameters("@GroupUCode").Value = mCurrItem.Tag
                daGroups.Fill(mtblGroups)
            Else
                'For new item we need to read columns structure and set default values
                daGroups.SelectCommand.Parameters("@GroupUCode").Value = -1
                daGroups.FillSchema(mtblGroups, SchemaType.Mapped)
                mtblGroups.Columns("GroupName").DefaultValue = "New Group"
                mtblGroups.Columns("GroupDescription").DefaultValue = "Description"
                mtblGroups.Columns("GroupConfigurationRight").DefaultValue = ""
                'In new record mode we need to create DataRow for binding
                drAdd = mtblGroups.NewRow
                mtblGroups.Rows.Add(drAdd)
            End If
            miGroupUCode = GetInt(mtblGroups.Rows(0)("GroupUCode"))
            InitControls(False)
            InitModulesTree(mtblGroups.Rows(0)("GroupName"))
            ' True selects the group link tables.
            LoadScheme(mtblGroups.Rows(0)("GroupUCode"), True)
        End If

        drdStatus.Items.Add(New RKbaseControlLib.ListItem("Активен", "Active"))
        drdStatus.Items.Add(New RKbaseControlLib.ListItem("Неактивен", "Cancel"))
        drdStatus.DisplayMember = "ItemText"
        drdStatus.ValueMember = "ItemVal"
        drdStatus.SelectedIndex = 0

        PictureBox1.Image = ImageList2.Images(0)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Binds the text boxes to row 0 of the mode's table and fills the drop-downs. In user mode the
    ''' same ListItem objects go to drdGroup and drdSchemes, and drdGroup selects the entry whose
    ''' GroupUCode equals miUserGroupUCode; with no match it stays on the first entry. Example:
    ''' groups with codes 1, 3 and 7 and a user in group 3 select index 1.
    ''' </summary>
    Private Sub InitControls(ByVal IsUser As Boolean)
        Dim li As RKbaseControlLib.ListItem
        Dim iSelectedIndex As Integer = 0
        Dim strSQL As String
        Dim dtGroups As New DataTable
        Dim dr As DataRow
        ' This local adapter shadows the form's daGroups field of the same name, so the queries
        ' here leave the bound adapter untouched.
        Dim daGroups As New System.Data.SqlClient.SqlDataAdapter
        Dim comm As SqlCommand
        If IsUser Then
            txtName.DataBindings.Add("Text", mtblUsers, "UserName")
            txtFullName.DataBindings.Add("Text", mtblUsers, "UserFullName")
            txtDescr.DataBindings.Add("Text", mtblUsers, "UserDescription")
            strSQL = "SELECT * FROM tblGroups"
            comm = New SqlCommand(strSQL, mConn)
            daGroups.SelectCommand = comm
            daGroups.Fill(dtGroups)
            For Each dr In dtGroups.Rows
                li = New RKbaseControlLib.ListItem(dr("GroupName"), dr("GroupUCode"))
                drdGroup.Items.Add(li)
                drdSchemes.Items.Add(li)
                If dr("GroupUCode") = miUserGroupUCode Then
                    iSelectedIndex = drdGroup.Items.Count - 1
                End If
            Next
            drdGroup.SelectedIndex = iSelectedIndex
        Else
            txtGroup.DataBindings.Add("Text", mtblGroups, "GroupName")
            txtGroupDescr.DataBindings.Add("Text", mtblGroups, "GroupDescription")
            li = New RKbaseControlLib.ListItem("No Rights", "N")
            drdRights.Items.Add(li)
            li = New RKbaseControlLib.ListItem("Full Rights", "Y")
            drdRights.Items.Add(li)
            ' A new group's empty default shows No Rights. Only "Y", compared case-insensitively
            ' under Option Compare Text, shows Full Rights.
            If mtblGroups.Rows(0)("GroupConfigurationRight") = "Y" Then
                drdRights.SelectedIndex = 1
            Else
                drdRights.SelectedIndex = 0
            End If
            strSQL = "SELECT * FROM tblGroups"
            comm = New SqlCommand(strSQL, mConn)
            daGroups.SelectCommand = comm
            daGroups.Fill(dtGroups)
            For Each dr In dtGroups.Rows
                li = New RKbaseControlLib.ListItem(dr("GroupName"), dr("GroupUCode"))
                drdSchemes.Items.Add(li)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds four levels: a root named strName (level 1), one node per module row (level 2),
    ''' category nodes made per module on first use (level 3), and menu nodes under them (level 4).
    ''' Module and menu nodes carry a NodeData with the APPMGR COUNTER and join mcollNodes; category
    ''' nodes carry no Tag.
    ''' </summary>
    Public Function InitModulesTree(ByVal strName As String) As Boolean
        Dim tn As TreeNode
        Dim tnModule As TreeNode
        Dim tnMenu As TreeNode
        Dim strModule As String
        Dim intCategory As Integer
        Dim strSQL As String
        ' Indexes 0 to 6, one slot per category name. Index 7 stands for an unknown function
        ' letter, and such rows are skipped.
        Dim blCategoryExist(6) As Boolean
        Dim strCategoryNames() As String = {"Enter", "View", "Report", "Report(More)", "Posting", "Custom", "Tools"}
        Dim tnCategoryNodes(6) As TreeNode
        Dim daAll As New SqlDataAdapter
        Dim dtAll As New DataTable
        Dim dtTmp As New DataTable
        Dim dr1 As DataRow
        Dim dr2 As DataRow
        Dim nd As NodeData
        Dim comm As SqlCommand

        tn = tvModules.Nodes.Add(strName)
        ' nd has not been assigned yet, so the root's Tag holds a NodeData with zero values, not
        ' Nothing.
        tn.Tag = nd
        tn.ImageIndex = 2
        strSQL = "SELECT [COUNTER],[MENU],[MENU_KEY],[FUNCTION],[MODULE],[GRP_SEQ],[SEQ_Num],[JUMP_TO] " & _
                       "FROM APPMGR WHERE [FUNCTION] = '0' OR ([FUNCTION] = '1'  AND [GRP_SEQ] <>'0') "

        comm = New SqlCommand(strSQL, mConn)
        daAll.SelectCommand = comm
        daAll.Fill(dtAll)
        For Each dr1 In dtAll.Rows
            ' Rows with a JUMP_TO value get no node, so no rights are loaded or saved for them.
            If Trim(GetStr(dr1("JUMP_TO"))) = "" Then
                tnModule = tn.Nodes.Add(Trim(GetStr(dr1("MENU"))))
                ' NodeData is a structure, so each Tag assignment boxes a copy, and reusing nd
                ' does not change earlier nodes.
                nd.iCounter = dr1("COUNTER")
                tnModule.Tag = nd
                tnModule.ImageIndex = 3
                tnModule.SelectedImageIndex = 3
                mcollNodes.Add(tnModule, GetStr(dr1("COUNTER")))
                strModule = GetStr(dr1("MODULE"))
                strSQL = "SELECT [COUNTER],[MENU],[MENU_KEY],[FUNCTION],[MODULE],[GRP_SEQ],[SEQ_Num],[JUMP_TO] " & _
                          "FROM APPMGR WHERE [FUNCTION] <> '0' AND [FUNCTION] <> '1' AND [MODULE]=@Module " & _
                          " ORDER BY [MODULE],[FUNCTION],[SEQ_Num]"
                ' The same command is reused with new text. Clearing the parameters keeps @Module
                ' from being added twice on the next module.
                comm.CommandText = strSQL
                comm.Parameters.Clear()
                comm.Parameters.AddWithValue("@Module", strModule)
                daAll.SelectCommand = comm
                ' Drops the previous module's menus before refilling.
                dtTmp.Clear()
                daAll.Fill(dtTmp)
                ' Reset per module so each module gets its own category nodes.
                Array.Clear(blCategoryExist, 0, 7)
                Array.Clear(tnCategoryNodes, 0, 7)
                For Each dr2 In dtTmp.Rows
                    ' Function letters place a menu under one of seven categories in
                    ' strCategoryNames order. The tree is Sorted, so categories display
                    ' alphabetically.
                    Select Case UCase(Trim(GetStr(dr2("FUNCTION"))))
                        Case "E"
                            intCategory = 0
                        Case "V"
                            intCategory = 1
                        Case "R"
                            intCategory = 2
                        Case "M"
                            intCategory = 3
                        Case "P"
                            intCategory = 4
                        Case "C"
                            intCategory = 5
                        Case "T"
                            intCategory = 6
                        Case Else
                            intCategory = 7
                    End Select
                    If intCategory < 7 Then
                        If blCategoryExist(intCategory) = False Then
                            tnCategoryNodes(intCategory) = tnModule.Nodes.Add(strCategoryNames(intCategory))
                            tnCategoryNodes(intCategory).ImageIndex = 5
                            tnCategoryNodes(intCategory).SelectedImageIndex = 5
                            blCategoryExist(intCategory) = True
                        End If
                        tnMenu = tnCategoryNodes(intCategory).Nodes.Add(GetStr(dr2("MENU")))
                        tnMenu.ImageIndex = 5
                        tnMenu.SelectedImageIndex = 5
                        nd.iCounter = dr2("COUNTER")
                        tnMenu.Tag = nd
                        tnMenu.ContextMenuStrip = cmsToMenus
                        mcollNodes.Add(tnMenu, GetStr(dr2("COUNTER")))
                    End If
                Next
            End If
        Next
        tn.Expand()
    End Function

    ''' <summary>
    ''' Counts levels from a FullPath: 0 for an empty path, otherwise one more than the number of
    ''' backslashes. Example: "Admin\Sales\View\Orders" gives 4, a menu node, and "Admin\Sales"
    ''' gives 2, a module. It needs the tree to use a backslash as path separator and no node text
    ''' to contain one.
    ''' </summary>
    Private Function GetNodeLevel(ByVal NodePath As String) As Integer
        Dim ii As Integer
        Dim iLevelCount As Integer
        If NodePath = "" Then
            iLevelCount = 0
        Else
            iLevelCount = 1
            For ii = 1 To Len(NodePath)
                If Mid(NodePath, ii, 1) = "\" Then
                    iLevelCount += 1
                End If
            Next
        End If
        Return iLevelCount
    End Function

    ''' <summary>
    ''' Summarises child images for a parent: 0 when no child has image 5, 1 when no child has image
    ''' 6, and 2 when both occur. The test for 1 runs last, so a parent with no children, or with
    ''' only other images, gets 1. Example: children 6 and 6 give 0; children 5 and 6 give 2.
    ''' </summary>
    Private Function TestAllChildren(ByVal ParentNode As TreeNode) As Integer
        Dim tn As TreeNode
        Dim bAllOff As Boolean = True
        Dim bAllOn As Boolean = True
        For Each tn In ParentNode.Nodes
            Select Case tn.ImageIndex
                Case 5
                    bAllOff = False
                Case 6
                    bAllOn = False
            End Select
        Next
        tn = Nothing
        Dim intReturnMode As Integer = 2
        If bAllOff Then intReturnMode = 0
        If bAllOn Then intReturnMode = 1
        Return intReturnMode
    End Function

    ''' <summary>
    ''' Shows the options of the module that owns the selected node: its own Tag at levels 1 and 2,
    ''' the parent's at a category, and the grandparent's at a menu. iOptions is split greedily,
    ''' from 16 down to 1, into chkAdd, chkDel, chkUpd, chkRead and chkNo. Example: 28 checks Add
    ''' (16), Del (8) and Upd (4) and clears the rest. With no selected node iOptions is 0 and every
    ''' box is cleared.
    ''' </summary>
    Private Sub InitChkOptions()
        Dim iOptions As Integer
        If tvModules.SelectedNode IsNot Nothing Then
            Select Case GetNodeLevel(tvModules.SelectedNode.FullPath)
                Case 1, 2
                    iOptions = CType(tvModules.SelectedNode.Tag, NodeData).iOptions
                Case 3
                    iOptions = CType(tvModules.SelectedNode.Parent.Tag, NodeData).iOptions
                Case 4
                    iOptions = CType(tvModules.SelectedNode.Parent.Parent.Tag, NodeData).iOptions
            End Select
        End If
        Dim ctlCollection As Collection = New Collection()
        ctlCollection.Add(chkNo)
        ctlCollection.Add(chkRead)
        ctlCollection.Add(chkUpd)
        ctlCollection.Add(chkDel)
        ctlCollection.Add(chkAdd)
        Dim ii As Integer
        For ii = 4 To 0 Step -1
            ' The Collection is 1-based, so bit 2^ii maps to item ii + 1: ii = 0 is chkNo and ii =
            ' 4 is chkAdd.
            If 2 ^ ii <= iOptions Then
                CType(ctlCollection(ii + 1), CheckBox).Checked = True
                iOptions -= 2 ^ ii
            Else
                CType(ctlCollection(ii + 1), CheckBox).Checked = False
            End If
        Next
    End Sub
    ''' <summary>
    ''' Tag payload of module and menu nodes. iCounter is the APPMGR COUNTER used as the link-row
    ''' key, iOptions holds module rights bits (1 No, 2 Read, 4 Upd, 8 Del, 16 Add), and bReadOnly
    ''' marks a menu saved as "R". Being a structure, it is read, changed as a copy and assigned
    ''' back to Tag.
    ''' </summary>
    Private Structure NodeData
        Public iCounter As Integer
        Public iOptions As Integer
        Public bReadOnly As Boolean
    End Structure
    Private Sub tvModules_BeforeLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles tvModules.BeforeLabelEdit

    End Sub

    ''' <summary>
    ''' Classifies a click before selection happens. No node, or a point more than 20 pixels left of
    ''' the label, keeps mPlusSelectFlag True so AfterSelect does not toggle. Within 20 pixels left
    ''' of the label is the icon area, which toggles. On the label itself mCheckArea is False, so
    ''' selecting only shows options. Example: with a label Left of 60, x 50 toggles, x 70 only
    ''' selects and x 30 does neither.
    ''' </summary>
    Private Sub tvModules_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvModules.MouseDown
        mCheckArea = True
        mSelectFlag = False
        mPlusSelectFlag = True
        If e.Button = MouseButtons.Left Then
            Dim tn As TreeNode = tvModules.GetNodeAt(e.X, e.Y)
            If tn Is Nothing Then
                mPlusSelectFlag = False
            ElseIf tn.Bounds.Left - e.X < 20 Then
                If tn.Bounds.Left - e.X < 0 Then mCheckArea = False
                ' An unselected node toggles from AfterSelect. An already selected one raises no
                ' AfterSelect, so it toggles here, and the next selection (by the arrow keys) shows
                ' its options again.
                If Not tn.IsSelected Then
                    mPlusSelectFlag = False
                Else
                    ToggleCheck(tn)
                    Debug.WriteLine(tn.Text & " " & mCheckArea)
                    mSelectFlag = True
                    mPlusSelectFlag = False
                    Return
                End If
            End If
        ElseIf e.Button = MouseButtons.Right Then
            ' A right click selects the menu under the cursor, so Read only acts on that menu; the
            ' selection only shows its options.
            mCheckArea = False
            mPlusSelectFlag = False
            tvModules.SelectedNode = tvModules.GetNodeAt(e.X, e.Y)
        End If

    End Sub

    ''' <summary>
    ''' Runs ToggleCheck for selections that MouseDown did not block. Keyboard selections clear
    ''' mCheckArea, so they only refresh the option boxes.
    ''' </summary>
    Private Sub tvModules_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvModules.AfterSelect
        If e.Action = TreeViewAction.ByKeyboard Then mCheckArea = False
        If Not mPlusSelectFlag Then ToggleCheck(e.Node)
    End Sub

    ''' <summary>
    ''' Acts by level. A module (2) enables the option boxes. A category (3) flips between 5 and 6,
    ''' with 7 becoming 6, and gives all its menus the same image. A menu (4) flips between 5 and 6
    ''' and sets its category to 6, 5 or 7 from TestAllChildren. Image 6 is saved as allowed and 5
    ''' as not. Images flip only while mCheckArea is True, and the option boxes stay disabled at
    ''' every level but 2.
    ''' </summary>
    Private Sub ToggleCheck(ByVal Node As TreeNode)
        InitChkOptions()
        Dim iImageIndex As Integer
        Dim bAllowOptions As Boolean = False
        Select Case GetNodeLevel(Node.FullPath)
            Case 2
                bAllowOptions = True
            Case 3
                If mCheckArea Then
                    btnApply.Enabled = True
                    If Node.ImageIndex = 5 Or Node.ImageIndex = 7 Then
                        iImageIndex = 6
                    ElseIf Node.ImageIndex = 6 Or Node.ImageIndex = 7 Then
                        iImageIndex = 5
                    End If

                    Node.ImageIndex = iImageIndex
                    Node.SelectedImageIndex = iImageIndex
                    Dim tnTmp As TreeNode
                    For Each tnTmp In Node.Nodes
                        tnTmp.ImageIndex = iImageIndex
                        tnTmp.SelectedImageIndex = iImageIndex
                    Next
                End If
            Case 4
                If mCheckArea Then
                    btnApply.Enabled = True
                    If Node.ImageIndex = 5 Then
                        Node.SelectedImageIndex = 6
                        Node.ImageIndex = 6
                    Else
                        Node.SelectedImageIndex = 5
                        Node.ImageIndex = 5
                    End If
                    'Adjust  parent element
                    Select Case TestAllChildren(tvModules.SelectedNode.Parent)
                        Case 0
                            Node.Parent.ImageIndex = 6
                            Node.Parent.SelectedImageIndex = 6
                        Case 1
                            Node.Parent.ImageIndex = 5
                            Node.Parent.SelectedImageIndex = 5
                        Case 2
                            Node.Parent.ImageIndex = 7
                            Node.Parent.SelectedImageIndex = 7
                    End Select
                End If
        End Select
        chkAdd.Enabled = bAllowOptions
        chkDel.Enabled = bAllowOptions
        chkNo.Enabled = bAllowOptions
        chkRead.Enabled = bAllowOptions
        chkUpd.Enabled = bAllowOptions
        btnApply.Enabled = True
    End Sub
    ''' <summary>
    ''' Paints stored rights for a user or group key onto the existing tree. Each menu row sets the
    ''' menu image to 6 for "Y" or "R" and to 5 otherwise, recalculates its category and stores
    ''' bReadOnly for "R". Each module row sets iOptions from its Rights letter. Nodes with no row
    ''' keep their current state. With bAdminFlag no query runs: every menu at image 5 becomes 6 and
    ''' every module gets 28.
    ''' </summary>
    Private Function LoadScheme(ByVal UCode As Integer, ByVal bGroupFlag As Boolean, Optional ByVal bAdminFlag As Boolean = False) As Boolean
        Dim strSQL As String
        Dim iImageIndex As Integer
        Dim iOptions As Integer
        Dim daSchemeData As New SqlDataAdapter
        Dim comm As SqlCommand
        Dim dtSchemeData As New DataTable
        Dim dr As DataRow
        Dim nd As NodeData
        Dim tnLevel4 As TreeNode
        Dim strCode As String

        If bAdminFlag Then
            For Each strCode In mcollNodes.Dictionary.Keys
                tnLevel4 = mcollNodes(strCode)
                If tnLevel4.ImageIndex = 5 Then
                    tnLevel4.ImageIndex = 6
                    tnLevel4.SelectedImageIndex = 6
                    If tnLevel4.Parent.ImageIndex = 5 Then
                        tnLevel4.Parent.ImageIndex = 6
                        tnLevel4.Parent.SelectedImageIndex = 6
                    End If
                ElseIf tnLevel4.ImageIndex = 3 Then
                    If tnLevel4.Tag IsNot Nothing Then
                        nd = tnLevel4.Tag
                        nd.iOptions = 28
                        tnLevel4.Tag = nd
                    End If
                End If
            Next
            InitChkOptions()
            Return True
        End If
        If bGroupFlag Then
            strSQL = "SELECT * FROM tblGroups2Menus WHERE [GroupUCode] =" & UCode
        Else
            strSQL = "SELECT * FROM tblUsers2Menus WHERE [UserUCode] =" & UCode
        End If
        comm = New SqlCommand(strSQL, mConn)
        daSchemeData.SelectCommand = comm
        daSchemeData.Fill(dtSchemeData)
        For Each dr In dtSchemeData.Rows
            If dr("MenuAllowed") = "Y" Or dr("MenuAllowed") = "R" Then
                iImageIndex = 6
            Else
                iImageIndex = 5
            End If
            tnLevel4 = mcollNodes(CStr(dr("COUNTER")))
            ' A COUNTER whose lookup yields no node is skipped.
            If tnLevel4 IsNot Nothing Then
                tnLevel4.ImageIndex = iImageIndex
                tnLevel4.SelectedImageIndex = iImageIndex
                Select Case TestAllChildren(tnLevel4.Parent)
                    Case 0
                        tnLevel4.Parent.ImageIndex = 6
                        tnLevel4.Parent.SelectedImageIndex = 6
                    Case 1
                        tnLevel4.Parent.ImageIndex = 5
                        tnLevel4.Parent.SelectedImageIndex = 5
                    Case 2
                        tnLevel4.Parent.ImageIndex = 7
                        tnLevel4.Parent.SelectedImageIndex = 7
                End Select
                If tnLevel4.Tag IsNot Nothing Then
                    nd = tnLevel4.Tag
                    nd.bReadOnly = (dr("MenuAllowed") = "R")
                    tnLevel4.Tag = nd
                End If
            End If
        Next
        If bGroupFlag Then
            strSQL = "SELECT * FROM tblGroups2Modules WHERE [GroupUCode] =" & UCode
        Else
            strSQL = "SELECT * FROM tblUsers2Modules WHERE [UserUCode] =" & UCode
        End If
        ' Drops the menu rows before the module query refills the same table on the same command.
        dtSchemeData.Clear()
        comm.CommandText = strSQL
        daSchemeData.SelectCommand = comm
        daSchemeData.Fill(dtSchemeData)
        For Each dr In dtSchemeData.Rows
            ' The inverse of SaveScheme's mapping. Single letters are single bits; F = 4+8+16 =
            ' 28, X = 4+8, Y = 4+16 and Z = 8+16. Any other letter, "N" included, gives 1, shown
            ' as No.
            Select Case dr("Rights")
                Case "R"
                    iOptions = 2
                Case "U"
                    iOptions = 4
                Case "D"
                    iOptions = 8
                Case "A"
                    iOptions = 16
                Case "F"
                    iOptions = 28
                Case "X"
                    iOptions = 12
                Case "Y"
                    iOptions = 20
                Case "Z"
                    iOptions = 24
                Case Else
                    iOptions = 1
            End Select
            tnLevel4 = mcollNodes(CStr(dr("COUNTER")))
            If tnLevel4 IsNot Nothing Then
                nd = CType(tnLevel4.Tag, NodeData)
                nd.iOptions = iOptions
                tnLevel4.Tag = nd
            End If
        Next
        ' Refreshes the option boxes for the selected node with the newly loaded values.
        InitChkOptions()
        Return True
    End Function


    Private Sub SelectAllTree(ByVal CurrNode As TreeNode)
        Dim tn As TreeNode
        For Each tn In CurrNode.Nodes
            If tn.Nodes.Count > 0 Then
                SelectAllTree(tn)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the row and the tree in one transaction. The drop-down value is copied into the row,
    ''' EndCurrentEdit pushes pending text box edits, change flags compare current and original
    ''' values, the adapter sends the row, AcceptChanges marks it saved, and the key is read back
    ''' before SaveScheme uses it. Returns True after the commit; after a SqlException it returns
    ''' False, the default of an unset Function result.
    ''' </summary>
    Private Function SaveData() As Boolean
        Dim strSQL As String
        Dim blGroupChanged As Boolean
        Dim blStatusChanged As Boolean
        Try
            mTrans = Nothing
            ' Opened before the transaction begins; Finally closes it on every exit.
            mConn.Open()

            mTrans = MSSqlHelper.UserDbGlobalMSSqlHelper.BeginTransaction
            daUsers.UpdateCommand.Transaction = mTrans
            daUsers.InsertCommand.Transaction = mTrans
            daUsers.DeleteCommand.Transaction = mTrans
            daGroups.UpdateCommand.Transaction = mTrans
            daGroups.InsertCommand.Transaction = mTrans
            daGroups.DeleteCommand.Transaction = mTrans

            If mUsersLVSel Then
                Dim dr = mtblUsers.Rows(0)

                mtblUsers.Rows(0)("GroupUCode") = CType(drdGroup.SelectedItem, RKbaseControlLib.ListItem).ItemVal
                Me.BindingContext(mtblUsers).EndCurrentEdit()
                If Not mIsNew Then
                    ' GroupUCode was just assigned from drdGroup, so this compares the pick with
                    ' the loaded value.
                    blGroupChanged = GetInt(dr("GroupUCode")) <> GetInt(dr("GroupUCode", DataRowVersion.Original))
                    ' By value: the assignments above mark the row Modified even when nothing changed.
                    blStatusChanged = mtblUsers.Columns.Cast(Of DataColumn).Any(Function(c) Not Equals(dr(c), dr(c, DataRowVersion.Original)))
                End If
                daUsers.Update(mtblUsers)
                mtblUsers.AcceptChanges()
                ' After an insert this holds the new key, which the link rows in SaveScheme need.
                miUserUCode = mtblUsers.Rows(0)("UserUCode")

                ' A new user gets INSERTs for every module and menu; an existing one gets UPDATEs.
                SaveScheme(Not mIsNew)

                strSQL = "select GroupName from appmgr.tblGroups where GroupUCode=@PARAM0"
                Dim strGroupName As String = GetStr(MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteScalar(strSQL, dr("GroupUCode")))

                ' One log action is chosen in priority order: AddUser, then UserGroup, then
                ' UserData for any other column change, else UserRights. Example: an existing user
                ' whose only edit was in the tree logs UserRights.
                If mIsNew Then
                    LogUsers(GetStr(dr("UserName")), Nothing, "AddUser", strGroupName)
                ElseIf blGroupChanged Then
                    LogUsers(GetStr(dr("UserName")), Nothing, "UserGroup", strGroupName)
                ElseIf blStatusChanged Then
                    LogUsers(GetStr(dr("UserName")), Nothing, "UserData", strGroupName)
                Else
                    LogUsers(GetStr(dr("UserName")), Nothing, "UserRights", strGroupName)
                End If
            Else
                Dim dr = mtblGroups.Rows(0)
                mtblGroups.Rows(0)("GroupConfigurationRight") = CType(drdRights.SelectedItem, RKbaseControlLib.ListItem).ItemVal
                Me.BindingContext(mtblGroups).EndCurrentEdit()
                If Not mIsNew Then blGroupChanged = mtblGroups.Columns.Cast(Of DataColumn).Any(Function(c) Not Equals(dr(c), dr(c, DataRowVersion.Original)))
                daGroups.Update(mtblGroups)
                mtblGroups.AcceptChanges()
                miGroupUCode = GetInt(mtblGroups.Rows(0)("GroupUCode"))

                SaveScheme(Not mIsNew)

                ' Builds a one-line summary of the group's module rights. FOR XML PATH('') joins
                ' ";MENU:Rights" items sorted by menu, and substring from 2 drops the leading
                ' semicolon, keeping at most 1000 characters. Example: Sales F and Stock R give
                ' "Sales:F;Stock:R".
                strSQL = "select substring((select ';'+v.MENU+':'+v.Rights from " & vbCrLf & _
                    "                (select DISTINCT am.MENU,gm.Rights COLLATE DATABASE_DEFAULT AS Rights from  appmgr.tblGroups2Modules gm,appmgr.APPMGR am " & vbCrLf & _
                    "                where am.COUNTER=gm.COUNTER and gm.GroupUCode=@PARAM0 and am.[FUNCTION] in ('0','1')) v " & vbCrLf & _
                    "                order by v.MENU for XML PATH('')),2,1000)"
                Dim strScheme As String = GetStr(MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteScalar(strSQL, miGroupUCode))

                ' Same priority for groups: AddGroup, then GroupData when any column changed, else
                ' GroupRights.
                If mIsNew Then
                    LogUsers(Nothing, GetStr(dr("GroupName")), "AddGroup", strScheme)
                ElseIf blGroupChanged Then
                    LogUsers(Nothing, GetStr(dr("GroupName")), "GroupData", strScheme)
                Else
                    LogUsers(Nothing, GetStr(dr("GroupName")), "GroupRights", strScheme)
                End If
            End If
            mTrans.Commit()
            ' Cleared after the commit so the next Apply updates instead of inserting again.
            mIsNew = False
            mChangesOccur = True
            Return True
        Catch ex As SqlException
            ' Only SqlException rolls back here. Other exceptions leave this method, and Finally
            ' still closes the connection. No transaction when the connection did not open.
            If mTrans IsNot Nothing Then mTrans.Rollback()
            ' The row that Update accepted is not saved: the next save sends it again.
            Dim drSent As DataRow = If(mUsersLVSel, mtblUsers, mtblGroups).Rows(0)
            If drSent.RowState = DataRowState.Unchanged Then If mIsNew Then drSent.SetAdded() Else drSent.SetModified()
            MsgBox(ex.Message, , "User Properties")
        Finally
            mConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes one link row per module and menu node for the current user or group. Module
    ''' statements run one by one as each node is reached. Menu statements are collected and sent as
    ''' one batch at the end, on the same connection and transaction. bUpdate True updates existing
    ''' rows; False inserts, as for a record saved the first time.
    ''' </summary>
    Private Function SaveScheme(ByVal bUpdate As Boolean) As Boolean
        Dim tn As TreeNode
        Dim sbSQL As New StringBuilder
        Dim strSQL As String
        Dim strOptions As String

        Dim comm As SqlCommand = New SqlCommand
        comm.Connection = mConn
        comm.Transaction = mTrans
        For Each tn In mcollNodes.Dictionary.Values
            Dim iLevel As Integer = GetNodeLevel(tn.FullPath)
            If bUpdate And (iLevel = 2 Or iLevel = 4) Then
                ' A module or menu that has no link row yet gets one, which the UPDATE below sets.
                strSQL = "tbl" & If(mUsersLVSel, "Users2", "Groups2") & If(iLevel = 2, "Modules", "Menus")
                MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteNonQuery("INSERT INTO " & strSQL & " SELECT @PARAM0, @PARAM1, 'N' WHERE NOT EXISTS (SELECT * FROM " & strSQL &
                    " WHERE " & If(mUsersLVSel, "[UserUCode]", "[GroupUCode]") & "=@PARAM0 AND [COUNTER]=@PARAM1)", If(mUsersLVSel, miUserUCode, miGroupUCode), CType(tn.Tag, NodeData).iCounter)
            End If
            Select Case iLevel
                Case 2
                    ' Turns iOptions back into a letter, the inverse of LoadScheme: 28 gives F, 12
                    ' X, 20 Y and 24 Z, and single bits give R, U, D or A. 1, 0 and any other
                    ' value give N. Example: Upd plus Add is 20, saved as Y.
                    Select Case CType(tn.Tag, NodeData).iOptions
                        Case "2"
                            strOptions = "R"
                        Case "4"
                            strOptions = "U"
                        Case "8"
                            strOptions = "D"
                        Case "16"
                            strOptions = "A"
                        Case "28"
                            strOptions = "F"
                        Case "12"
                            strOptions = "X"
                        Case "20"
                            strOptions = "Y"
                        Case "24"
                            strOptions = "Z"
                        Case Else
                            strOptions = "N"
                    End Select
                    If mUsersLVSel Then
                        If bUpdate Then
                            strSQL = "UPDATE tblUsers2Modules  SET [Rights]='" & strOptions & _
                                        "' WHERE [UserUCode] =" & miUserUCode & _
                                        " AND [COUNTER] =" & CType(tn.Tag, NodeData).iCounter
                        Else
                            strSQL = "INSERT INTO tblUsers2Modules  VALUES (" & miUserUCode & ", " & _
                                        CType(tn.Tag, NodeData).iCounter & ",'" & strOptions & "')"
                        End If
                    Else
                        If bUpdate Then
                            strSQL = "UPDATE tblGroups2Modules  SET [Rights]='" & strOptions & _
                                        "' WHERE [GroupUCode]=" & miGroupUCode & _
                                        " AND [COUNTER] =" & CType(tn.Tag, NodeData).iCounter

                        Else
                            strSQL = "INSERT INTO tblGroups2Modules  VALUES (" & miGroupUCode & ", " & _
                                        CType(tn.Tag, NodeData).iCounter & ",'" & strOptions & "')"
                        End If
                    End If
                    comm.CommandText = strSQL
                    comm.ExecuteNonQuery()
                Case 4
                    ' Only image 6 counts as allowed; 5 saves N. bReadOnly turns an allowed menu
                    ' into "R".
                    If tn.ImageIndex = 6 And Not CType(tn.Tag, NodeData).bReadOnly Then
                        strOptions = "Y"
                    ElseIf tn.ImageIndex = 6 And CType(tn.Tag, NodeData).bReadOnly Then
                        strOptions = "R"
                    Else
                        strOptions = "N"
                    End If
                    If mUsersLVSel Then
                        If bUpdate Then
                            strSQL = "UPDATE tblUsers2Menus  SET [MenuAllowed]='" & strOptions & _
                                        "' WHERE [UserUCode]=" & miUserUCode & _
                                        " AND [COUNTER] =" & CType(tn.Tag, NodeData).iCounter
                        Else
                            strSQL = "INSERT INTO tblUsers2Menus  VALUES (" & miUserUCode & ", " & _
                                        CType(tn.Tag, NodeData).iCounter & ",'" & strOptions & "')"
                        End If
                    Else
                        If bUpdate Then
                            strSQL = "UPDATE tblGroups2Menus  SET [MenuAllowed]='" & strOptions & _
                                        "' WHERE [GroupUCode]=" & miGroupUCode & _
                                        " AND [COUNTER] =" & CType(tn.Tag, NodeData).iCounter
                        Else
                            strSQL = "INSERT INTO tblGroups2Menus  VALUES (" & miGroupUCode & ", " & _
                                        CType(tn.Tag, NodeData).iCounter & ",'" & strOptions & "')"
                        End If
                    End If
                    ' Each statement ends with ";" and a line break so the batch runs as one
                    ' command text.
                    sbSQL.Append(strSQL)
                    sbSQL.Append(";")
                    sbSQL.AppendLine()

            End Select
        Next
        ' The batch is empty when the tree has no menu nodes; it is then not sent.
        comm.CommandText = sbSQL.ToString
        If sbSQL.Length > 0 Then comm.ExecuteNonQuery()
        Return True
    End Function


    ''' <summary>
    ''' Expanding always resets mCheckArea. If the last mouse down was on the selected node's icon,
    ''' the node is toggled here too.
    ''' </summary>
    Private Sub tvModules_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvModules.AfterExpand
        mCheckArea = True
        If mSelectFlag Then
            ToggleCheck(e.Node)
        End If
    End Sub

    Private Sub tvModules_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvModules.AfterCollapse
        If mSelectFlag Then
            mCheckArea = True
            ToggleCheck(e.Node)
        End If
    End Sub

    ''' <summary>
    ''' Space toggles the selected node as a click on its icon would.
    ''' </summary>
    Private Sub tvModules_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tvModules.KeyUp
        If tvModules.SelectedNode Is Nothing Then Return
        mCheckArea = True
        If e.KeyCode = Keys.Space Then
            ToggleCheck(tvModules.SelectedNode)
        End If
    End Sub

    ''' <summary>
    ''' Copies a group's stored rights onto the tree as a template; nothing is written until Apply
    ''' or OK. The "Admin" entry loads full rights without querying that group's rows.
    ''' </summary>
    Private Sub drdSchemes_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles drdSchemes.SelectionChangeCommitted
        If CType(drdSchemes.SelectedItem, ListItem).ItemText <> "Admin" Then
            LoadScheme(CType(drdSchemes.SelectedItem, ListItem).ItemVal, True)
        Else
            ' Option Compare Text makes the "Admin" comparisons case-insensitive. For a new group
            ' named Admin, mIsNew is set, so the next save inserts link rows and logs AddGroup; an
            ' existing one keeps its rows, which the save updates.
            If txtGroup.Text = "Admin" AndAlso mtblGroups.Rows(0).RowState = DataRowState.Added Then mIsNew = True
            LoadScheme(CType(drdSchemes.SelectedItem, ListItem).ItemVal, True, True)
        End If
        btnApply.Enabled = True
    End Sub


    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        ' A failed save has already shown its message, and the dialog stays open.
        SaveData()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The dialog closes after this save unless the save reported an error.
        If SaveData() Then DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Shared by both tables. Any column change, including the drop-down copies in SaveData and the
    ''' new password value, marks changes and enables Apply.
    ''' </summary>
    Private Sub mtblUsers_ColumnChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) Handles mtblUsers.ColumnChanged, mtblGroups.ColumnChanged
        mChangesOccur = True
        btnApply.Enabled = True
    End Sub
    Private Sub txtName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtName.TextChanged, txtGroup.TextChanged, txtGroupDescr.TextChanged, txtDescr.TextChanged, txtFullName.TextChanged
        btnApply.Enabled = True
    End Sub

    Private Sub GroupBox3_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBox3.Enter

    End Sub
    Private Sub drdGroup_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles drdGroup.SelectionChangeCommitted, drdRights.SelectionChangeCommitted
        btnApply.Enabled = True
    End Sub

    ''' <summary>
    ''' The new password is trimmed and combined with the row's existing salt, so Salt is not
    ''' changed. The assignment also raises ColumnChanged.
    ''' </summary>
    Private Sub btnChgPwd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChgPwd.Click
        Dim res As DialogResult
        Dim fChgPwd As New frmChgPassword
        res = fChgPwd.ShowDialog
        If res = DialogResult.OK Then
            mtblUsers.Rows(0)("Password") = CreatePassword(Trim(fChgPwd.txtNewPwd.Text), mtblUsers.Rows(0)("Salt"))
            mChangesOccur = True
            btnApply.Enabled = True
        End If
        fChgPwd.Dispose()
    End Sub

    ''' <summary>
    ''' Edits the rights bits of the selected node. No and Read exclude the rest: each sets iOptions
    ''' to 1 or 2 (0 when unchecked) and clears the other boxes. Upd, Del and Add combine: shifting
    ''' right and then left by 2 drops the No and Read bits, and then the box's bit is set, or
    ''' turned off with Xor on uncheck. Example: 2 (Read), then Upd gives 4, then Add gives 20.
    ''' </summary>
    Private Sub chkAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAdd.Click, chkDel.Click, chkNo.Click, chkRead.Click, chkUpd.Click
        btnApply.Enabled = True
        If tvModules.SelectedNode Is Nothing Then Return
        Dim nd As NodeData
        Dim strName As String

        nd = CType(tvModules.SelectedNode.Tag, NodeData)
        strName = CType(sender, CheckBox).Name
        Select Case strName
            Case "chkNo"
                If CType(sender, CheckBox).Checked Then
                    nd.iOptions = 1
                Else
                    nd.iOptions = 0
                End If
                chkRead.Checked = False
                chkUpd.Checked = False
                chkDel.Checked = False
                chkAdd.Checked = False
            Case "chkRead"
                If CType(sender, CheckBox).Checked Then
                    nd.iOptions = 2
                Else
                    nd.iOptions = 0
                End If
                chkNo.Checked = False
                chkUpd.Checked = False
                chkDel.Checked = False
                chkAdd.Checked = False
            Case "chkUpd"
                chkNo.Checked = False
                chkRead.Checked = False
                nd.iOptions = nd.iOptions >> 2
                nd.iOptions = nd.iOptions << 2
                If CType(sender, CheckBox).Checked Then
                    nd.iOptions = nd.iOptions Or 4
                Else
                    nd.iOptions = nd.iOptions Xor 4
                End If
            Case "chkDel"
                chkNo.Checked = False
                chkRead.Checked = False
                nd.iOptions = nd.iOptions >> 2
                nd.iOptions = nd.iOptions << 2
                If CType(sender, CheckBox).Checked Then
                    nd.iOptions = nd.iOptions Or 8
                Else
                    nd.iOptions = nd.iOptions Xor 8
                End If
            Case "chkAdd"
                chkNo.Checked = False
                chkRead.Checked = False
                nd.iOptions = nd.iOptions >> 2
                nd.iOptions = nd.iOptions << 2
                If CType(sender, CheckBox).Checked Then
                    nd.iOptions = nd.iOptions Or 16
                Else
                    nd.iOptions = nd.iOptions Xor 16
                End If
        End Select
        ' Writes the changed copy back, since NodeData is a structure.
        tvModules.SelectedNode.Tag = nd

    End Sub

    Private Sub tvModules_DrawNode(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles tvModules.DrawNode
        Dim bFlag As Boolean
        If e.Node.Tag IsNot Nothing Then
            bFlag = CType(e.Node.Tag, NodeData).bReadOnly
        Else
            bFlag = False
        End If
        ' Read-only menus are drawn in italics. Category nodes have no Tag and draw normally. The font
        ' is set only when it changes: under Mono setting it paints the node again, without end.
        If bFlag <> (e.Node.NodeFont IsNot Nothing) Then e.Node.NodeFont = If(bFlag, New Font(tvModules.Font, FontStyle.Italic), Nothing)
        e.DrawDefault = True
    End Sub

    ''' <summary>
    ''' Flips the read-only flag of the selected menu. SaveScheme writes "R" for it only while its
    ''' image is 6.
    ''' </summary>
    Private Sub mnuReadOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReadOnly.Click
        Dim tn As TreeNode = tvModules.SelectedNode
        If tn.Tag IsNot Nothing Then
            Dim nd As NodeData = CType(tn.Tag, NodeData)
            nd.bReadOnly = Not nd.bReadOnly

            tn.Tag = nd
        End If
    End Sub

    ''' <summary>
    ''' A right click in MouseDown selects the node under the cursor, so the check mark shows the
    ''' flag of the clicked menu.
    ''' </summary>
    Private Sub cmsToMenus_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmsToMenus.Opening
        Dim tn As TreeNode = tvModules.SelectedNode
        If tn.Tag IsNot Nothing Then
            Dim nd As NodeData = CType(tn.Tag, NodeData)
            mnuReadOnly.Checked = nd.bReadOnly
        End If
    End Sub
End Class
