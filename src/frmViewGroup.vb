' Builds an MDI group window from an XML group definition: one master view plus dependent views,
' each loaded as an MDI child with its own toggle button on ToolBar1. The caller fills
' ItemProperties (VIEWNAME, DESCRIPTION, ASMDIR) and then calls Execute. While mLoadFlag is set,
' activation handling is skipped. Afterwards, activating a dependent view moves it to the record
' whose key matches its parent's current record, and master saves or deletes refresh flagged
' dependents, with mIsNew carried from BeforeSave to AfterSave. Option Compare Text makes every
' string = and <> here case-insensitive, including view-name and button-tag matching.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Xml
Imports RKbaseCommon.CommonRes

Public Class frmViewGroup
    Implements RKbaseCommon.CommonRes.IRKbaseItemObject
    ''' <summary>
    ''' Set only through Connection, which casts the value with CType, so anything other than a
    ''' SqlConnection throws InvalidCastException.
    ''' </summary>
    Protected mConn As SqlConnection
    Protected mProperties As New RKbaseCommon.CommonRes.RKbaseDictionary
    ''' <summary>
    ''' Master view from the MasterView element; dependents with no ParentView attribute fall back
    ''' to it in GetMasterKeyVal, and closing it closes the group.
    ''' </summary>
    Protected mMasterView As RKbaseControlLib.frmView
    ''' <summary>
    ''' True only while Execute builds and shows the children, so MDIChild_Activated ignores their
    ''' activation until relations and key values are in place.
    ''' </summary>
    Protected mLoadFlag As Boolean
    ''' <summary>
    ''' Set by BeforeSave and read by AfterSave, so dependent refreshes happen only after an insert.
    ''' </summary>
    Protected mIsNew As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region "IRKbaseItemObject"
    Public Property Connection As Object Implements RKbaseCommon.CommonRes.IRKbaseItemObject.Connection
        Get
            Return mConn
        End Get
        Set(ByVal Value As Object)
            mConn = CType(Value, SqlConnection)
        End Set
    End Property

    ''' <summary>
    ''' Execute reads VIEWNAME, DESCRIPTION and ASMDIR from this dictionary, so they must be filled
    ''' before Execute runs.
    ''' </summary>
    Public ReadOnly Property ItemProperties As RKbaseCommon.CommonRes.RKbaseDictionary Implements RKbaseCommon.CommonRes.IRKbaseItemObject.ItemProperties
        Get
            Return mProperties
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns the first MDI child whose VIEWNAME matches ignoring case, or Nothing when none does;
    ''' a view becomes a child only once its MdiParent is set. Each child is cast to frmView, so any
    ''' other MDI child type makes the loop throw.
    ''' </summary>
    Private Function FindView(ByVal strName As String) As RKbaseControlLib.frmView
        For Each child As RKbaseControlLib.frmView In Me.MdiChildren
            If child.ItemProperties("VIEWNAME") = strName Then
                Return child
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the definition, creates the master and then each View in document order, adds a button
    ''' per view, shows the children with their starting key values, and finally hooks the master's
    ''' save and delete events.
    ''' </summary>
    Public Sub Execute() Implements RKbaseCommon.CommonRes.IRKbaseItemObject.Execute
        Dim xmlDoc As New XmlDocument
        Dim strGroupDefFile As String
        Dim xmlMasterView As XmlElement
        Dim xmlView As XmlElement
        Dim xmlRelation As XmlElement
        Dim oView As RKbaseControlLib.frmView
        Dim Child As RKbaseControlLib.frmView
        Dim MenuButton As ToolBarButton

        mLoadFlag = True

        Text = GetStr(Me.mProperties("DESCRIPTION"))
        Name = GetStr(Me.mProperties("VIEWNAME"))
        ' With ASMDIR "C:\Defs" and VIEWNAME "Orders" the path is "C:\Defs\OrdersGroupDef.xml";
        ' String.Contains and Replace are case-sensitive, so only the exact token "%AppData%" is
        ' expanded.
        strGroupDefFile = GetStr(Me.mProperties("ASMDIR")) & "\" & GetStr(Me.mProperties("VIEWNAME")) & "GroupDef.xml"
        If strGroupDefFile.Contains("%AppData%") Then
            strGroupDefFile = strGroupDefFile _
                .Replace("%AppData%", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        End If
        xmlDoc.Load(strGroupDefFile)
        ' Only the first MasterView element is used; if there is none, the indexer gives Nothing
        ' and the next line throws.
        xmlMasterView = xmlDoc.GetElementsByTagName("MasterView")(0)
        mMasterView = LoadView(xmlMasterView.GetAttribute("Name"), xmlMasterView.GetAttribute("Module"))
        mMasterView.RKbaseDynHolder1.BorderStyle = BorderStyle.Fixed3D
        mMasterView.MaximizeBox = True
        mMasterView.MdiParent = Me
        mMasterView.WindowState = FormWindowState.Maximized
        ' GetAttribute returns "" for a missing attribute, and VB treats Nothing and "" as equal,
        ' so only a non-empty ReadOnly is converted and tested against True.
        If xmlMasterView.GetAttribute("ReadOnly") <> Nothing Then
            If xmlMasterView.GetAttribute("ReadOnly") = True Then
                mMasterView.ItemProperties("VIEWONLY") = True
            End If
        End If
        AddHandler mMasterView.Activated, AddressOf MDIChild_Activated
        AddHandler mMasterView.Closed, AddressOf MDIChild_Closed
        MenuButton = New ToolBarButton
        If xmlMasterView.GetAttribute("Caption") <> "" Then
            MenuButton.Text = xmlMasterView.GetAttribute("Caption")
            MenuButton.ToolTipText = GetStr(mMasterView.ItemProperties("MENU"))

        Else
            MenuButton.Text = GetStr(mMasterView.ItemProperties("MENU"))
            MenuButton.ToolTipText = GetStr(mMasterView.ItemProperties("MENU"))
        End If
        MenuButton.Style = ToolBarButtonStyle.ToggleButton
        MenuButton.ImageIndex = 0
        ' The tag holds the view's Name; button clicks, activation and closing all find the
        ' matching view or button by this tag.
        MenuButton.Tag = mMasterView.Name
        Me.ToolBar1.Buttons.Add(MenuButton)
        ' The master button starts pressed because the master is the view activated at the end of
        ' Execute.
        MenuButton.Pushed = True

        ' Views are created in file order, and FindView only sees views that already exist, so a
        ' view named as ParentView must appear earlier in the file; otherwise the CType on Nothing
        ' below throws.
        For Each xmlView In xmlDoc.GetElementsByTagName("View")
            oView = LoadView(xmlView.GetAttribute("Name"), xmlView.GetAttribute("Module"))
            oView.RKbaseDynHolder1.BorderStyle = BorderStyle.Fixed3D
            oView.MaximizeBox = True
            oView.MdiParent = Me
            ' The element is stored under "xmlViewDef" (value first, key second) so that later
            ' handlers can read its Relation and RefreshOnMasterChanges.
            oView.ItemProperties.Add(xmlView, "xmlViewDef")
            ' Only the first Relation element is used; a View without one makes the next line
            ' throw.
            xmlRelation = xmlView.GetElementsByTagName("Relation")(0)
            oView.ItemProperties("InputKeyField") = xmlRelation.GetAttribute("RelField")
            If xmlView.GetAttribute("ReadOnly") <> Nothing Then
                If xmlView.GetAttribute("ReadOnly") = True Then
                    oView.ItemProperties("VIEWONLY") = True
                End If
            End If
            ' For a nested parent, this group's handlers are also attached to that parent's page
            ' manager, so its saves and deletes refresh every flagged dependent, not only its own
            ' children.
            If xmlRelation.GetAttribute("ParentView") <> "" Then
                oView.ItemProperties.Add(FindView(xmlRelation.GetAttribute("ParentView")), "ParentView")
                AddHandler CType(oView.ItemProperties("ParentView"), RKbaseControlLib.frmView).RKbasePageMgt1.BeforeSave, AddressOf BeforeSave
                AddHandler CType(oView.ItemProperties("ParentView"), RKbaseControlLib.frmView).RKbasePageMgt1.AfterSave, AddressOf AfterSave
                AddHandler CType(oView.ItemProperties("ParentView"), RKbaseControlLib.frmView).RKbasePageMgt1.AfterDelete2, AddressOf AfterDelete
            Else
                oView.ItemProperties.Add(mMasterView, "ParentView")
            End If

            MenuButton = New ToolBarButton
            If xmlView.GetAttribute("Caption") <> "" Then
                MenuButton.Text = xmlView.GetAttribute("Caption")
                MenuButton.ToolTipText = GetStr(oView.ItemProperties("MENU"))
            Else
                MenuButton.Text = GetStr(oView.ItemProperties("MENU"))
                MenuButton.ToolTipText = GetStr(oView.ItemProperties("MENU"))
            End If
            MenuButton.Tag = oView.Name
            MenuButton.Style = ToolBarButtonStyle.ToggleButton
            MenuButton.ImageIndex = 0
            Me.ToolBar1.Buttons.Add(MenuButton)
        Next
        Show()
        mMasterView.Show()
        ' Each dependent gets its InputKeyVal from its parent's current record before it is shown;
        ' the master's Activated and Closed handlers were already attached when it was created.
        For Each Child In Me.MdiChildren
            If Child.Name <> mMasterView.Name Then
                xmlView = Child.ItemProperties("xmlViewDef")
                xmlRelation = xmlView.GetElementsByTagName("Relation")(0)
                Child.ItemProperties("InputKeyVal") = GetMasterKeyVal(xmlRelation)
                AddHandler Child.Activated, AddressOf MDIChild_Activated
                AddHandler Child.Closed, AddressOf MDIChild_Closed
                Child.Show()
            End If
        Next
        mMasterView.Focus()
        Me.ActivateMdiChild(mMasterView)
        Me.mMasterView.RKbasePageMgt1.SetHighlight()
        ' The master's save and delete handlers are attached only after all children exist,
        ' because the handlers walk every MDI child.
        AddHandler Me.mMasterView.RKbasePageMgt1.BeforeSave, AddressOf BeforeSave
        AddHandler Me.mMasterView.RKbasePageMgt1.AfterSave, AddressOf AfterSave
        AddHandler Me.mMasterView.RKbasePageMgt1.AfterDelete2, AddressOf AfterDelete

        mLoadFlag = False
        Me.Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Records whether the pending save is an insert; the cancel flag is neither read nor changed.
    ''' </summary>
    Private Sub BeforeSave(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        mIsNew = CType(sender, RKbaseControlLib.RKbasePageMgt).DS.DataSetMode = RKbaseCommon.RKbaseDataSet.RKbaseDataSetModes.Insert
    End Sub
    ''' <summary>
    ''' Refreshes only non-master views whose RefreshOnMasterChanges converts to True, and only when
    ''' the save was an insert; any error is shown in a message box instead of being raised.
    ''' </summary>
    Private Sub AfterSave(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim oView As RKbaseControlLib.frmView
            Dim xmlView As XmlElement
            For Each oView In Me.MdiChildren
                If oView.Name <> Me.mMasterView.Name Then
                    xmlView = oView.ItemProperties("xmlViewDef")
                    If xmlView.GetAttribute("RefreshOnMasterChanges") <> Nothing Then
                        If xmlView.GetAttribute("RefreshOnMasterChanges") = True Then
                            If mIsNew Then
                                oView.RefreshView()
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "AfterSave")
        End Try
    End Sub
    ''' <summary>
    ''' Same selection as AfterSave, but refreshes whatever the value of mIsNew.
    ''' </summary>
    Private Sub AfterDelete(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim oView As RKbaseControlLib.frmView
            Dim xmlView As XmlElement
            For Each oView In Me.MdiChildren
                If oView.Name <> Me.mMasterView.Name Then
                    xmlView = oView.ItemProperties("xmlViewDef")
                    If xmlView.GetAttribute("RefreshOnMasterChanges") <> Nothing Then
                        If xmlView.GetAttribute("RefreshOnMasterChanges") = True Then
                            oView.RefreshView()
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "AfterSave")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the parent's key value for a relation. The parent is the ParentView when given,
    ''' otherwise the master. For RelType "1" the value is read from row 0 of the dataset; any other
    ''' type reads the current row of the grid named by MasterControlName. Returns Nothing if the
    ''' control is missing, is not a grid, or has no rows.
    ''' </summary>
    Private Function GetMasterKeyVal(ByVal xmlRel As XmlElement) As Object
        Dim oView As RKbaseControlLib.frmView = Me.mMasterView
        Dim oCtrl As Object

        Dim strMasterTable As String, strMasterCol As String

        If xmlRel.GetAttribute("ParentView") <> Nothing Then
            oView = FindView(xmlRel.GetAttribute("ParentView"))
        End If

        ' MasterField "Orders.OrderID" gives table "Orders" and column "OrderID"; a value without
        ' a dot makes the (1) index throw.
        strMasterTable = xmlRel.GetAttribute("MasterField").Split("."c)(0)
        strMasterCol = xmlRel.GetAttribute("MasterField").Split("."c)(1)

        If xmlRel.GetAttribute("RelType") = "1" Then
            Return oView.RKbasePageMgt1.DS.SafeGet(strMasterTable, strMasterCol, 0)
        Else
            oCtrl = oView.RKbaseDynHolder1.FindControl(oView.RKbaseDynHolder1, xmlRel.GetAttribute("MasterControlName"))
            If oCtrl IsNot Nothing Then
                If TypeOf oCtrl Is RKbaseControlLib.RKbaseGrid Then
                    If CType(oCtrl, RKbaseControlLib.RKbaseGrid).BindingData.Count > 0 Then
                        Dim oRow As DataRowView = CType(CType(oCtrl, RKbaseControlLib.RKbaseGrid).BindingData.Current, DataRowView)
                        If oRow IsNot Nothing Then
                            Return RKbaseCommon.CommonRes.GetObject(oRow(strMasterCol))
                        Else
                        End If
                    Else
                    End If
                Else
                End If
            Else
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps exactly one button pressed: pressing a button releases all others and brings its view
    ''' forward; clicking the pressed button again just presses it back.
    ''' </summary>
    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        Dim oButton As ToolBarButton
        Dim Child As RKbaseControlLib.frmView
        If e.Button.Pushed Then
            For Each oButton In ToolBar1.Buttons
                If oButton.Tag <> e.Button.Tag Then
                    oButton.Pushed = False
                End If
            Next
            For Each Child In Me.MdiChildren
                If Child.Name = e.Button.Tag Then
                    Child.Focus()
                    Me.ActivateMdiChild(Child)
                    ' Mono raises Activated only the first time a child is brought forward so.
                    MDIChild_Activated(Child, EventArgs.Empty)
                End If
            Next
        Else
            e.Button.Pushed = True
        End If

    End Sub
    ''' <summary>
    ''' Syncs the buttons first, then, unless the view is being edited, moves a dependent view to
    ''' the row whose key matches its parent's current record.
    ''' </summary>
    Private Sub MDIChild_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        If mLoadFlag Then Return
        Dim oButton As ToolBarButton
        For Each oButton In ToolBar1.Buttons
            If CType(sender, RKbaseControlLib.frmView).Name = oButton.Tag Then
                oButton.Pushed = True
            Else
                oButton.Pushed = False
            End If
        Next

        Dim NewCell As Object
        Dim xmlRel As XmlElement
        Dim tabNam As String
        Dim colNam As String
        Dim oView As RKbaseControlLib.frmView
        Dim ParentView As RKbaseControlLib.frmView
        oView = sender

        ParentView = CType(oView.ItemProperties("ParentView"), RKbaseControlLib.frmView)
        If oView.RKbaseDynHolder1.EditMode Then
            Return
        End If
        If CType(sender, RKbaseControlLib.frmView).Name <> mMasterView.Name Then
            xmlRel = CType(CType(oView.ItemProperties("xmlViewDef"), XmlElement).GetElementsByTagName("Relation")(0), XmlElement)
            NewCell = Me.GetMasterKeyVal(xmlRel)
            tabNam = xmlRel.GetAttribute("RelField").Split("."c)(0)
            colNam = xmlRel.GetAttribute("RelField").Split("."c)(1)

            ' A new sort on RelField is set up only when the current sort, after ClearBrackets,
            ' names a different field, so repeated activations keep the existing sort.
            If xmlRel.GetAttribute("RelField") <> ClearBrackets(oView.RKbasePageMgt1.SortDataVal.FullName) Then
                oView.RKbasePageMgt1.EstablishSort(tabNam, colNam)
            End If
            oView.FindKeyValue(NewCell)
            oView.RKbasePageMgt1.SetHighlight()
        Else
            oView.RKbasePageMgt1.SetHighlight()
        End If
    End Sub

    ''' <summary>
    ''' Removes the button of the closed view; Exit For stops the loop right after the removal, so
    ''' enumeration does not continue over the changed collection.
    ''' </summary>
    Private Sub MDIChild_Closed(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim oButton As ToolBarButton
        For Each oButton In ToolBar1.Buttons
            If CType(sender, RKbaseControlLib.frmView).Name = oButton.Tag Then
                ToolBar1.Buttons.Remove(oButton)
                If mMasterView.Name = CType(sender, RKbaseControlLib.frmView).Name Then
                    ' Once the master's own close has ended, for Mono still works on the group in it.
                    Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
                End If
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Restores the window position under the key "Group_" plus VIEWNAME, the same key
    ''' frmViewGroup_Closed saves to.
    ''' </summary>
    Private Sub frmViewGroup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RKbaseCommon.CommonRes.LoadFormPos(Me, "Group_" & RKbaseCommon.CommonRes.GetStr(mProperties("VIEWNAME")))

    End Sub

    Private Sub frmViewGroup_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Mono closes the master inside the group's own closing; its Closed must not close the group again.
        RemoveHandler mMasterView.Closed, AddressOf MDIChild_Closed
    End Sub

    Private Sub frmViewGroup_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        RKbaseCommon.CommonRes.SaveFormPos(Me, "Group_" & RKbaseCommon.CommonRes.GetStr(mProperties("VIEWNAME")))

    End Sub
End Class
