Option Compare Text

Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports RKbaseCommon.CommonRes

''' <summary>
''' Preferences dialog. Per-user settings are read from and written to one registry key under
''' HKEY_CURRENT_USER. The toolbar choice is a tree of the menu items the current user may open, and
''' its marked leaves are kept in tblToolbar through Conn. Conn must be assigned before the form
''' loads, because Load reads the saved toolbar through it.
''' </summary>
Public Class frmPreferences
    Inherits System.Windows.Forms.Form
    Protected mConn As SqlClient.SqlConnection
    ''' <summary>
    ''' Per-node payload held in TreeNode.Tag. Being a structure, it is boxed into Tag as a copy, so
    ''' every change is made on a local copy and then assigned back to Tag.
    ''' </summary>
    Private Structure NodeData
        Public iCounter As Integer
        Public iOptions As Integer
        Public strPicture As String
    End Structure

    ''' <summary>
    ''' True while the current mouse press should not toggle the node through AfterSelect. MouseDown
    ''' clears it when the press lands on no node, or left of an unselected node's text.
    ''' </summary>
    Private mPlusSelectFlag As Boolean
    ''' <summary>
    ''' True once MouseDown has already toggled the clicked node, so an expand or collapse caused by
    ''' the same click calls ToggleCheck as well.
    ''' </summary>
    Private mSelectFlag As Boolean
    ''' <summary>
    ''' Set by any mark or picture change in the tree; ApplyChanges rewrites tblToolbar only when it
    ''' is set.
    ''' </summary>
    Protected mSTChangesOccur As Boolean
    ''' <summary>
    ''' Shared working list, replaced before each use. SaveToolbar fills it with marked TreeNodes,
    ''' and LoadToolbar fills it with NodeData values read from the table.
    ''' </summary>
    Protected mcolSelNodes As New Collection
    Protected mFlag As Boolean

    Public Property Conn() As SqlClient.SqlConnection
        Get
            Return mConn
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            mConn = Value
        End Set
    End Property

    Private Sub frmPreferences_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim k As RegistryKey
        Dim oObj As Object

        ' The key is opened writable. When it does not exist yet, Load returns at once and the
        ' controls keep their designer values; ApplyChanges creates the key on the first save.
        k = Registry.CurrentUser.OpenSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences", True)
        If k Is Nothing Then Return
        ' A missing value comes back as Nothing, which VB converts to False for a check box and to
        ' an empty string for a text box. Each assignment that changes a box also raises its
        ' CheckedChanged or TextChanged handler.
        chkCloseSmallQM.Checked = k.GetValue("CloseSmallQM")
        chkOneRunning.Checked = k.GetValue("OneRunningInstance")
        chkMessaging.Checked = k.GetValue("Messaging")
        ' When this turns the box on, chkShowToolbar_CheckedChanged builds the module tree. That
        ' way the tree already exists when LoadToolbar marks the saved items further down.
        chkShowToolbar.Checked = k.GetValue("ShowToolbar")
        chkAcceptsReturn.Checked = k.GetValue("AcceptsReturn")
        chkAuth.Checked = k.GetValue("ReqAuthentication")
        chkSSL.Checked = k.GetValue("SSL")
        txtServer.Text = k.GetValue("SMTPServer")
        txtPort.Text = k.GetValue("Port")
        txtDefMail.Text = k.GetValue("DefaultEmail")
        txtDefName.Text = k.GetValue("DefaultName")
        chkBrowsersMaximized.Checked = k.GetValue("BrowsersMaximized")

        numFontIncrease.Value = RegistryInt("Preferences", "LocalFontSizeIncrease", 0)

        ' Account and password are only read back when authentication was on, although
        ' ApplyChanges writes both in every case.
        If chkAuth.Checked Then
            txtAccount.Text = k.GetValue("Account")
            ' Stored encrypted for this Windows user (DPAPI); a value from before that is plain text.
            Dim oPassword As Object = k.GetValue("Password")
            ' A Byte() value is decrypted and decoded as UTF-8, the reverse of ApplyChanges; any
            ' other value is assigned as it is.
            txtPassword.Text = If(TypeOf oPassword Is Byte(), System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(oPassword, Nothing, DataProtectionScope.CurrentUser)), oPassword)
        End If
        ' Colors are stored as the 32-bit ARGB integer from ToArgb. For example, opaque red is
        ' saved as -65536 and FromArgb turns it back into the same color. A missing value leaves
        ' the designer color.
        oObj = k.GetValue("ActiveFieldColor")
        If Not oObj Is Nothing Then txtActiveColor.BackColor = Color.FromArgb(oObj)
        oObj = k.GetValue("SelectedCellColor")
        If Not oObj Is Nothing Then txtSelCell.BackColor = Color.FromArgb(oObj)

        k.Close()
        ' Runs after the check boxes, so it can mark items in the tree when the toolbar box has
        ' built one.
        LoadToolbar()

        ' The programmatic changes above fired handlers that enabled Apply. Disabling it here
        ' makes Apply start off until the user edits something.
        btnApp.Enabled = False
    End Sub

    ''' <summary>
    ''' Shared handler for the check boxes that only need Apply enabled; chkShowToolbar and chkAuth
    ''' have their own handlers because they also enable other controls.
    ''' </summary>
    Private Sub chkCloseSmallQM_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCloseSmallQM.CheckedChanged, chkOneRunning.CheckedChanged, chkMessaging.CheckedChanged, chkAcceptsReturn.CheckedChanged, chkSSL.CheckedChanged, chkBrowsersMaximized.CheckedChanged

        btnApp.Enabled = True
    End Sub
    Private Sub ApplyChanges()
        Dim k As RegistryKey
        k = Registry.CurrentUser.OpenSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences", True)
        If k Is Nothing Then k = Registry.CurrentUser.CreateSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences")

        k.SetValue("CloseSmallQM", chkCloseSmallQM.Checked)
        k.SetValue("OneRunningInstance", chkOneRunning.Checked)
        k.SetValue("Messaging", chkMessaging.Checked)
        k.SetValue("ActiveFieldColor", txtActiveColor.BackColor.ToArgb)
        k.SetValue("SelectedCellColor", txtSelCell.BackColor.ToArgb)
        k.SetValue("ShowToolbar", chkShowToolbar.Checked)
        k.SetValue("AcceptsReturn", chkAcceptsReturn.Checked)
        k.SetValue("ReqAuthentication", chkAuth.Checked)
        k.SetValue("SSL", chkSSL.Checked)
        k.SetValue("SMTPServer", txtServer.Text)
        k.SetValue("Account", txtAccount.Text)
        ' The password is always written as a DPAPI-encrypted byte array tied to the current
        ' Windows user; Load detects the Byte() type and decrypts it.
        k.SetValue("Password", ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(txtPassword.Text), Nothing, DataProtectionScope.CurrentUser))
        k.SetValue("Port", txtPort.Text)
        k.SetValue("DefaultEmail", txtDefMail.Text)
        k.SetValue("DefaultName", txtDefName.Text)
        k.SetValue("BrowsersMaximized", chkBrowsersMaximized.Checked)
        k.SetValue("LocalFontSizeIncrease", numFontIncrease.Value)
        k.Close()

        ' tblToolbar is rewritten only when the toolbar is on and a mark or picture changed.
        ' Turning the toolbar off keeps the stored rows.
        If chkShowToolbar.Checked And mSTChangesOccur Then
            SaveToolbar()
        End If

    End Sub
    Private Sub btnApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApp.Click
        ApplyChanges()
        ' Apply keeps the dialog open and disables itself until the next edit.
        btnApp.Enabled = False
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ApplyChanges()
    End Sub

    Private Sub btnActColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnActColor.Click
        Dim cl As New ColorDialog

        cl.Color = txtActiveColor.BackColor
        ' Cancel keeps the old color and leaves Apply as it was.
        If cl.ShowDialog() = DialogResult.OK Then
            txtActiveColor.BackColor = cl.Color
            btnApp.Enabled = True
        End If
    End Sub

    Private Sub chkShowToolbar_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowToolbar.CheckedChanged
        btnApp.Enabled = True
        If chkShowToolbar.Checked Then
            btnPict.Enabled = True
            tvModules.Enabled = True
            txtPicture.Enabled = True

            ' Built once: checked again, the box keeps the tree with its marks.
            If tvModules.Nodes.Count = 0 Then InitModulesTree(CurrentUser.UserName)
        Else
            btnPict.Enabled = False
            tvModules.Enabled = False
            txtPicture.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Stores the chosen path both in the text box and in the selected node's NodeData. When no
    ''' node is selected, only the text box changes and no tree change is recorded.
    ''' </summary>
    Private Sub btnPict_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPict.Click
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            txtPicture.Text = OpenFileDialog1.FileName
            If tvModules.SelectedNode Is Nothing Then Return
            Dim nd As NodeData = tvModules.SelectedNode.Tag
            nd.strPicture = txtPicture.Text
            tvModules.SelectedNode.Tag = nd
            mSTChangesOccur = True
            btnApp.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Builds three levels under a root named after the user. Module nodes use images 3/4, category
    ''' nodes are named from arrLevelNames and use image 2, and menu items use image 5 when unmarked
    ''' or 6 when marked. DataAdapter.Fill opens and closes a closed connection itself, so mConn is
    ''' closed again whenever CheckUserRights opens it.
    ''' </summary>
    Private Function InitModulesTree(ByVal strName As String) As Boolean
        Dim da As New SqlClient.SqlDataAdapter
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dr, dr1 As DataRow
        Dim nRoot, nModule As TreeNode
        ' Seven slots, indices 0 to 6, one per category letter.
        Dim nLevel1(6), nLevel2 As TreeNode
        Dim nd As NodeData
        Dim arrFlags(6) As Boolean
        Dim arrLevelNames() As String = {"Enter", "View", "Report", "Report(More)", "Posting", "Custom", "Tools"}
        Dim strModule, strCom As String
        Dim iLevel1 As Integer
        Dim sqlComm As SqlClient.SqlCommand

        nRoot = tvModules.Nodes.Add(strName)
        nRoot.Tag = New NodeData
        ' Candidate modules: rows with FUNCTION '0', or with FUNCTION '1' and a group sequence
        ' other than '0'.
        strCom = "SELECT [COUNTER],[MENU],[MENU_KEY],[FUNCTION],[MODULE],[GRP_SEQ],[SEQ_Num],[JUMP_TO] FROM APPMGR WHERE [FUNCTION] = '0' OR ([FUNCTION] = '1'  AND [GRP_SEQ] <>'0')"
        sqlComm = New SqlClient.SqlCommand(strCom, mConn)
        da.SelectCommand = sqlComm
        da.Fill(dt)

        For Each dr In dt.Rows

            ' A row with a JUMP_TO target is skipped, as is a module whose combined rights come
            ' out as "N".
            If Trim(GetStr(dr.Item("JUMP_TO"))) = "" And CheckUserRights(dr.Item("COUNTER")) <> "N" Then
                nModule = nRoot.Nodes.Add(Trim(GetStr(dr.Item("MENU"))))
                ' nd is reused for every node. Assigning it to Tag stores a boxed copy, so later
                ' changes to nd do not reach earlier nodes; strPicture stays Nothing here.
                nd.iCounter = dr.Item("COUNTER")
                nModule.Tag = nd
                nModule.ImageIndex = 3
                nModule.SelectedImageIndex = 4
                strModule = GetStr(dr.Item("MODULE"))

                ' Selects the module's menu items that are allowed to the user directly or through
                ' the user's group. Ordering by FUNCTION and then SEQ_Num keeps each category's
                ' items together and in sequence.
                strCom = "SELECT [COUNTER],[Menu],[FUNCTION] FROM APPMGR WHERE ([COUNTER]  IN (SELECT [COUNTER] FROM tblUsers2Menus WHERE [MenuAllowed] ='Y' AND [UserUCode] = @user) OR " & _
                "[COUNTER] IN (SELECT [COUNTER] FROM tblGroups2Menus WHERE [MenuAllowed] ='Y' AND [GroupUCode] = @group))  AND [MODULE] =@module ORDER BY  [FUNCTION] , [SEQ_Num]"

                sqlComm.CommandText = strCom
                ' The same command object serves every module, so old parameters are removed
                ' before the new ones are added.
                sqlComm.Parameters.Clear()
                sqlComm.Parameters.AddWithValue("@user", CurrentUser.UserUCode)
                sqlComm.Parameters.AddWithValue("@group", CurrentUser.UserGroupUCode)
                sqlComm.Parameters.AddWithValue("@module", strModule)
                da.SelectCommand = sqlComm
                ' dt1 is reused, so the rows of the previous module are cleared first.
                dt1.Clear()
                da.Fill(dt1)

                ' Category nodes belong to one module, so the flags and node slots are reset for
                ' each module.
                Array.Clear(arrFlags, 0, 7)
                Array.Clear(nLevel1, 0, 7)

                For Each dr1 In dt1.Rows
                    ' Maps the function letter to a category slot. For example, "R" gives slot 2
                    ' and a node named "Report"; any other letter gives 7 and the row is left out.
                    Select Case UCase(Trim(GetStr(dr1.Item("FUNCTION"))))
                        Case "E"
                            iLevel1 = 0
                        Case "V"
                            iLevel1 = 1
                        Case "R"
                            iLevel1 = 2
                        Case "M"
                            iLevel1 = 3
                        Case "P"
                            iLevel1 = 4
                        Case "C"
                            iLevel1 = 5
                        Case "T"
                            iLevel1 = 6
                        Case Else
                            iLevel1 = 7
                    End Select
                    If iLevel1 < 7 Then
                        ' A category node is created only when its first item appears, so
                        ' categories without items never show.
                        If arrFlags(iLevel1) = False Then
                            nLevel1(iLevel1) = nModule.Nodes.Add(arrLevelNames(iLevel1))
                            nLevel1(iLevel1).ImageIndex = 2
                            nLevel1(iLevel1).SelectedImageIndex = 2
                            arrFlags(iLevel1) = True
                        End If
                        nLevel2 = nLevel1(iLevel1).Nodes.Add(GetStr(dr1.Item("MENU")))
                        nLevel2.ImageIndex = 5
                        nLevel2.SelectedImageIndex = 5
                        nd.iCounter = dr1.Item("COUNTER")
                        nLevel2.Tag = nd

                    End If
                Next
            End If
        Next
        nRoot.Expand()
    End Function

    ''' <summary>
    ''' A left click on a node's text only selects it. A click left of the text, where Bounds.Left
    ''' is greater than X, acts as a toggle. Example: with the text starting at X=40, a click at
    ''' X=25 gives -15. An already selected node is toggled right here; an unselected node clears
    ''' mPlusSelectFlag, so AfterSelect toggles it.
    ''' </summary>
    Private Sub tvModules_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvModules.MouseDown
        Dim objNode As TreeNode

        mSelectFlag = False
        mPlusSelectFlag = True
        If e.Button = MouseButtons.Left Then
            objNode = tvModules.GetNodeAt(e.X, e.Y)

            If objNode Is Nothing Then
                mPlusSelectFlag = False
                Exit Sub
            End If

            If Not (e.X - objNode.Bounds.Left < 0) Then Exit Sub

            If objNode.IsSelected = False Then
                mPlusSelectFlag = False
                Exit Sub
            End If
            ToggleCheck(objNode)
            mSelectFlag = True
        End If
    End Sub
    ''' <summary>
    ''' Only level-4 nodes (menu items) swap between image 5 (unmarked) and image 6 (marked); nodes
    ''' at other levels keep their image. The picture controls are then enabled only for a marked
    ''' node, and every call counts as a tree change.
    ''' </summary>
    Private Sub ToggleCheck(ByVal Node As TreeNode)
        Dim iLevel As Integer
        Dim bVisible As Boolean
        iLevel = GetNodeLevel(Node.FullPath)
        Select Case iLevel
            Case 2
                bVisible = True
            Case 3
            Case 4
                If Node.ImageIndex = 5 Then
                    Node.SelectedImageIndex = 6
                    Node.ImageIndex = 6
                Else
                    Node.SelectedImageIndex = 5
                    Node.ImageIndex = 5
                End If
        End Select
        If Node.ImageIndex = 6 Then
            btnPict.Enabled = True
            txtPicture.Enabled = True
        Else
            btnPict.Enabled = False
            txtPicture.Enabled = False
        End If
        mSTChangesOccur = True
        btnApp.Enabled = True
    End Sub

    Private Sub tvModules_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvModules.AfterSelect
        ' Category nodes carry no Tag; Nothing converts to an empty NodeData, so the picture box
        ' is cleared.
        Dim nd As NodeData = e.Node.Tag

        txtPicture.Text = nd.strPicture
        If e.Node.ImageIndex = 6 Then
            btnPict.Enabled = True
            txtPicture.Enabled = True
        Else
            btnPict.Enabled = False
            txtPicture.Enabled = False
        End If

        ' Moving with the keyboard never toggles a node; Space does that in KeyUp.
        If e.Action = TreeViewAction.ByKeyboard Then Exit Sub
        If Not mPlusSelectFlag Then
            ToggleCheck(e.Node)
        End If
    End Sub

    Private Sub tvModules_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvModules.AfterExpand
        ' mSelectFlag stays set until the next MouseDown, so this only fires for the node the same
        ' click already handled.
        If mSelectFlag Then ToggleCheck(e.Node)
    End Sub
    Private Sub tvModules_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvModules.AfterCollapse
        If mSelectFlag Then ToggleCheck(e.Node)
    End Sub
    Private Sub tvModules_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tvModules.KeyUp
        If tvModules.SelectedNode Is Nothing Then Exit Sub
        ' Keyboard counterpart of the icon click.
        If e.KeyCode = Keys.Space Then ToggleCheck(tvModules.SelectedNode)
    End Sub

    ''' <summary>
    ''' Counts backslashes in FullPath, matching the TreeView default separator. The root gives 1,
    ''' and "root\Sales\View\Orders" has three separators and gives 4; an empty path gives 0.
    ''' </summary>
    Private Function GetNodeLevel(ByVal NodePath As String) As Integer
        Dim iLevel As Integer
        Dim i As Integer

        If NodePath = "" Then
            GetNodeLevel = 0
        Else
            iLevel = 1
            For i = 1 To Len(NodePath)
                If Mid(NodePath, i, 1) = "\" Then iLevel = iLevel + 1
            Next

            GetNodeLevel = iLevel

        End If

    End Function
    ''' <summary>
    ''' Reads the user's and the group's rights letter for a module counter and maps each letter to
    ''' a number. It then ORs the two and maps the result back to the highest letter whose value is
    ''' reached. A SqlException shows a message and returns "N".
    ''' </summary>
    Private Function CheckUserRights(ByVal iCounter As Integer) As String
        Dim strRightsGroup, strRightsUser As String
        Dim iMR, iUR As Integer
        Dim strComand As String
        Dim sqlComm As New SqlClient.SqlCommand
        Dim ex As SqlClient.SqlException
        Dim iRights As Integer

        Try
            sqlComm.Parameters.AddWithValue("@user", CurrentUser.UserUCode)
            sqlComm.Parameters.AddWithValue("@group", CurrentUser.UserGroupUCode)
            sqlComm.Parameters.AddWithValue("@counter", iCounter)

            'UserRights table
            strComand = "SELECT [Rights] FROM tblUsers2Modules WHERE [UserUCode]=@user AND [COUNTER]=@counter"
            sqlComm.Connection = Conn
            sqlComm.CommandText = strComand
            ' Conn must be closed at this point, because Open throws on an already open
            ' connection.
            sqlComm.Connection.Open()
            ' ExecuteScalar returns Nothing when no row matches.
            strRightsUser = GetStr(sqlComm.ExecuteScalar)

            'GroupRights table
            strComand = "SELECT [Rights] FROM tblGroups2Modules WHERE [GroupUCode]=@group AND [COUNTER]=@counter"
            sqlComm.CommandText = strComand
            strRightsGroup = GetStr(sqlComm.ExecuteScalar)
            sqlComm.Connection.Close()
            sqlComm.Dispose()
        Catch ex
            MsgBox(ex.Message, , "CheckUserRights")
            If sqlComm.Connection.State = ConnectionState.Open Then sqlComm.Connection.Close()
            Return "N"
        End Try

        'convert character for user rights to number for it sumation
        Select Case strRightsGroup
            Case "R"
                iMR = 2
            Case "U"
                iMR = 4
            Case "D"
                iMR = 8
            Case "A"
                iMR = 16
            Case "F"
                iMR = 28
            Case "X"
                iMR = 12
            Case "Y"
                iMR = 20
            Case "Z"
                iMR = 24
            Case Else
                iMR = 1                 'user has no acces to object
        End Select
        Select Case strRightsUser
            Case "R"
                iUR = 2
            Case "U"
                iUR = 4
            Case "D"
                iUR = 8
            Case "A"
                iUR = 16
            Case "F"
                iUR = 28
            Case "X"
                iUR = 12
            Case "Y"
                iUR = 20
            Case "Z"
                iUR = 24
            Case Else
                iUR = 1                 'user has no acces to object
        End Select

        'sumation of rights
        iRights = iMR Or iUR
        'Return in string (N-no rights,F-full control) 
        Select Case iRights
            ' Checked from the top down, so the first threshold reached wins.
            Case Is >= 28
                Return "F"
            Case Is >= 24
                Return "Z"
            Case Is >= 20
                Return "Y"
            Case Is >= 16
                Return "A"
            Case Is >= 12
                Return "X"
            Case Is >= 8
                Return "D"
            Case Is >= 4
                Return "U"
            Case Is >= 2
                Return "R"
            Case Else
                Return "N"
        End Select

    End Function

    ''' <summary>
    ''' Stores a typed path on the selected node when focus leaves the box, using the same
    ''' copy-and-assign-back step as the file button.
    ''' </summary>
    Private Sub txtPicture_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPicture.Validated
        If tvModules.SelectedNode Is Nothing Then Exit Sub
        Dim nd As NodeData = tvModules.SelectedNode.Tag

        nd.strPicture = txtPicture.Text
        tvModules.SelectedNode.Tag = nd
        mSTChangesOccur = True
    End Sub


    ''' <summary>
    ''' Depth-first walk that adds each childless node with image 6 to mcolSelNodes. Nodes with
    ''' children are descended into and never added themselves.
    ''' </summary>
    Private Sub ScanTreeSave(ByVal ParentNode As TreeNode)
        Dim tn As TreeNode

        For Each tn In ParentNode.Nodes
            If tn.Nodes.Count = 0 And tn.ImageIndex = 6 Then
                mcolSelNodes.Add(tn)
            ElseIf tn.Nodes.Count > 0 Then
                ScanTreeSave(tn)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Replaces the user's toolbar rows. It deletes them and then inserts one row per marked leaf,
    ''' with its counter and picture path. Everything runs in one transaction, so a failed insert
    ''' also undoes the delete.
    ''' </summary>
    Private Sub SaveToolbar()
        Dim sqlComm As New SqlClient.SqlCommand
        Dim ex As SqlClient.SqlException
        Dim tn As TreeNode
        Dim nd As NodeData
        mcolSelNodes = New Collection

        ScanTreeSave(tvModules.Nodes(0))

        Try
            mConn.Open()
            sqlComm.Connection = mConn

            sqlComm.Transaction = mConn.BeginTransaction
            ' @user stays in the parameter collection and is reused by the insert below.
            sqlComm.Parameters.Add("@user", CurrentUser.UserUCode)
            sqlComm.CommandText = "delete from tblToolbar where UserUCode=@user"
            sqlComm.ExecuteNonQuery()

            sqlComm.Parameters.Add("@pict", SqlDbType.VarChar)
            sqlComm.Parameters.Add("@counter", SqlDbType.Int)
            ' The insert names no columns, so it depends on the table's column order: user, item
            ' counter, picture.
            sqlComm.CommandText = "insert into tblToolbar values(@user,@counter,@pict)"
            For Each tn In mcolSelNodes
                nd = tn.Tag
                sqlComm.Parameters("@counter").Value = nd.iCounter
                sqlComm.Parameters("@pict").Value = GetForParam(nd.strPicture)

                sqlComm.ExecuteNonQuery()

            Next
            sqlComm.Transaction.Commit()

        Catch ex
            ' No transaction when the connection did not open.
            If sqlComm.Transaction IsNot Nothing Then sqlComm.Transaction.Rollback()
            MsgBox(ex.Message, , "SaveToolbar")
        Finally
            ' Closing in every path keeps mConn closed for the next method that opens it.
            mConn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the user's saved items into mcolSelNodes and marks the matching leaves when a tree has
    ''' been built.
    ''' </summary>
    Private Sub LoadToolbar()
        Dim sqlComm As New SqlClient.SqlCommand
        Dim ex As SqlClient.SqlException
        Dim nd As NodeData
        Dim tr As SqlClient.SqlDataReader

        mcolSelNodes = New Collection    'fill collection with selected node...

        Try
            mConn.Open()
            sqlComm.Connection = mConn
            sqlComm.Parameters.Add("@user", CurrentUser.UserUCode)
            sqlComm.CommandText = "select * from tblToolbar where UserUCode=@user"

            tr = sqlComm.ExecuteReader()
            Do While tr.Read
                nd.iCounter = tr("ItemCounter")
                nd.strPicture = GetStr(tr("Picture"))
                mcolSelNodes.Add(nd)
                ' Resets nd so the next row starts empty; the collection already holds its own
                ' boxed copy.
                nd = Nothing
            Loop

            tr.Close()

            'mark selected...
            If tvModules.Nodes.Count > 0 Then
                For Each nd In mcolSelNodes
                    ScanTreeLoad(tvModules.Nodes(0), nd)
                Next nd
            End If


        Catch ex
            MsgBox(ex.Message, , "SaveToolbar")
        Finally
            mConn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Marks every childless node whose counter matches the saved row and copies the row's picture
    ''' onto it. This is one full walk of the tree per saved row; nodes with children are searched
    ''' but never marked.
    ''' </summary>
    Private Sub ScanTreeLoad(ByVal ParentNode As TreeNode, ByVal nd As NodeData)
        Dim tn As TreeNode
        Dim data As NodeData

        For Each tn In ParentNode.Nodes
            data = tn.Tag
            If tn.Nodes.Count = 0 And data.iCounter = nd.iCounter Then
                tn.ImageIndex = 6
                data.strPicture = nd.strPicture
                tn.Tag = data
            ElseIf tn.Nodes.Count > 0 Then
                ScanTreeLoad(tn, nd)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Shared handler that enables Apply for any of these text changes, including the ones Load
    ''' makes.
    ''' </summary>
    Private Sub txtServer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPort.TextChanged, txtDefName.TextChanged, txtDefMail.TextChanged, txtServer.TextChanged, txtActiveColor.TextChanged, txtPicture.TextChanged
        btnApp.Enabled = True
    End Sub
    ''' <summary>
    ''' Account and password are editable only while authentication is required.
    ''' </summary>
    Private Sub chkAuth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAuth.CheckedChanged
        If chkAuth.Checked Then
            txtAccount.Enabled = True
            txtPassword.Enabled = True
        Else
            txtAccount.Enabled = False
            txtPassword.Enabled = False
        End If
        btnApp.Enabled = True
    End Sub

    Private Sub btnSelCell_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelCell.Click
        Dim cl As New ColorDialog

        cl.AnyColor = True
        ' Limits the dialog to the basic palette; Cancel keeps the current color.
        cl.AllowFullOpen = False
        cl.SolidColorOnly = False
        cl.Color = txtSelCell.BackColor
        If cl.ShowDialog() = DialogResult.OK Then
            txtSelCell.BackColor = cl.Color
            btnApp.Enabled = True
        End If
    End Sub

    Private Sub btnDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefault.Click
        ' Restores the system highlight color; it is saved only by Apply or OK.
        txtSelCell.BackColor = SystemColors.Highlight
        btnApp.Enabled = True
    End Sub

    Private Sub numFontIncrease_ValueChanged(sender As Object, e As EventArgs) Handles numFontIncrease.ValueChanged
        btnApp.Enabled = True
    End Sub
End Class
