Imports Launcher
Imports RKbaseControlLib

''' <summary>A view group (stubs/ProjectTracking's group definition) and Help > Create support ticket.</summary>
Public Class ViewGroupTests
    Inherits UiTest

    ''' <summary>
    ''' Runs after UiTest's constructor, so Reset has already made fresh databases and settings;
    ''' this constructor only seeds them for the group.
    ''' </summary>
    Public Sub New()
        ' As the start command runs the launcher: in bin/, with the shipped relative ViewsPath.
        Environment.CurrentDirectory = Path.Combine(RepoRoot, "bin")
        ' Replaces the absolute bin/views path that Reset wrote with App.config's own ViewsPath
        ' value, which resolves against the folder set above. Single stops the test if App.config
        ' holds no such key or more than one. AltViewsPath stays as Reset set it.
        SetSetting("ViewsPath", Xml.Linq.XDocument.Load(Path.Combine(RepoRoot, "src", "App.config")).Descendants("add").Single(Function(a) a.@key = "ViewsPath").@value)
        AddModule("PT", "Projects")
        ' The four views get APPMGR rows through AddRow alone, so unlike AddItem no
        ' tblGroups2Menus grant is written for them.
        For Each view As String In {"Project", "ProjectTask", "TaskNote", "MaintenanceRequest"}
            AddRow(UsersDb, "APPMGR", New With {.MENU = view & " list", .FUNCTION = "E", .MODULE = "PT", .VIEWNAME = "ProjectTracking." & view})
        Next
        ' The group item: AddItem writes VIEWNAME, OPTION and DESCRIPTION with one UPDATE each and
        ' grants the item to group 1.
        AddItem("PT", "E", "Project group", New With {.VIEWNAME = "ProjectTracking.Projects", .OPTION = "G", .DESCRIPTION = "Projects and tasks"})
        ' The tests take these to be ProjectID 1 (Alpha) and 2 (Beta) in the fresh database.
        Exec(DataDb, "INSERT INTO Project (Name) VALUES ('Alpha'), ('Beta')")
        ' Tasks go in out of project order: B1 is TaskID 1 (Beta), A1 is TaskID 2 (Alpha) and B2
        ' is TaskID 3 (Beta). A tasks view that stands on A1 for Alpha has therefore followed the
        ' master rather than staying on the first row inserted.
        Exec(DataDb, "INSERT INTO ProjectTask (ProjectID, Name) VALUES (2, 'B1'), (1, 'A1'), (2, 'B2')")
        ' Notes hang on TaskID, so 'on B1' belongs to task 1 and 'on A1' to task 2.
        Exec(DataDb, "INSERT INTO TaskNote (TaskID, Note) VALUES (1, 'on B1'), (2, 'on A1')")
    End Sub

    ''' <summary>
    ''' Returns the last visible frmViewGroup once one exists, and fails after TestHost.Timeout (20
    ''' s) if none shows.
    ''' </summary>
    Private Shared Function OpenGroup(Optional ByVal main As frmMain = Nothing) As frmViewGroup
        ViewTests.ClickViewItem(main)
        Return WaitForm(Of frmViewGroup)()
    End Function

    ''' <summary>
    ''' Runs on the group's UI thread. Single fails if the group holds no child of that name, or
    ''' two, and the cast fails on any child that is not a frmView.
    ''' </summary>
    Private Shared Function View(ByVal group As frmViewGroup, ByVal name As String) As frmView
        Return OnUi(group, Function() group.MdiChildren.Cast(Of frmView)().Single(Function(v) v.Name = "ProjectTracking." & name))
    End Function

    ''' <summary>The value of the column in the view's current row.</summary>
    Private Shared Function Current(ByVal view As frmView, ByVal column As String) As Object
        ' The row is read through the binding's Current, so it follows the grid's position rather
        ' than the database.
        Return OnUi(view, Function() CType(view.RKbaseGrid1.BindingData.Current, DataRowView)(column))
    End Function

    Private Shared Function Pushed(ByVal group As frmViewGroup) As String
        ' Lists the toolbar buttons in order with a star on each pushed one, e.g.
        ' 'Projects*,Tasks,TaskNote list' when the master is in front.
        Return OnUi(group, Function() String.Join(",", group.ToolBar1.Buttons.Cast(Of ToolBarButton)().Select(Function(b) b.Text & If(b.Pushed, "*", ""))))
    End Function

    Private Shared Sub Activate(ByVal group As frmViewGroup, ByVal index As Integer, ByVal name As String)
        ' A real X click 8 pixels right of and below the button's top left, inside its rectangle,
        ' then a wait until the named view is the active MDI child.
        XClick(group.ToolBar1, OnUi(group, Function() group.ToolBar1.Buttons(index).Rectangle.Location + New Size(8, 8)))
        WaitUntil(Function() OnUi(group, Function() group.ActiveMdiChild.Name) = "ProjectTracking." & name, name & " in front")
    End Sub

    Private Shared Sub Press(ByVal view As frmView, ByVal button As String)
        ' Click posts PerformClick and returns at once, so callers wait on the outcome, such as
        ' the database or a row count, rather than on the press.
        Click(view, OnUi(view, Function() view.RKbasePageMgt1.Items(button)))
    End Sub

    Private Shared Function RowCount(ByVal view As frmView) As Integer
        Return OnUi(view, Function() view.RKbaseGrid1.BindingData.Count)
    End Function

    <Fact>
    Public Sub Group_ShowsMasterAndDependents_OneButtonEachPushedAlone_AClickBringsItsView()
        Dim group As frmViewGroup = OpenGroup()
        Assert.Equal("Projects*,Tasks,TaskNote list", Pushed(group))
        Assert.Equal("ProjectTracking.Project", OnUi(group, Function() group.ActiveMdiChild.Name))

        Activate(group, 1, "ProjectTask")
        Assert.Equal("Projects,Tasks*,TaskNote list", Pushed(group))
        Activate(group, 0, "Project")
        Assert.Equal("Projects*,Tasks,TaskNote list", Pushed(group))
    End Sub

    <Fact>
    Public Sub Dependents_FollowTheirMaster_ByRelFieldAndParentView_UnlessInEditMode()
        Dim group As frmViewGroup = OpenGroup()
        Dim master As frmView = View(group, "Project"), tasks As frmView = View(group, "ProjectTask"), notes As frmView = View(group, "TaskNote")
        ' Master position 0 is taken to be Alpha, so the tasks stand on A1 (TaskID 2) and the
        ' notes on its note.
        Assert.Equal("A1", Current(tasks, "Name"))
        Assert.Equal("on A1", Current(notes, "Note"))

        ' Beta is ProjectID 2. Once the tasks are brought forward they sort by
        ' ProjectTask.ProjectID and stand on B1, the first Beta task, and the notes follow B1.
        OnUi(master, Sub() master.RKbaseGrid1.BindingData.Position = 1)
        Activate(group, 1, "ProjectTask")
        Assert.Equal("ProjectTask.ProjectID", OnUi(tasks, Function() tasks.RKbasePageMgt1.SortDataVal.FullName))
        Assert.Equal("B1", Current(tasks, "Name"))
        Activate(group, 2, "TaskNote")
        Assert.Equal("on B1", Current(notes, "Note"))
        ' And each time again.
        Activate(group, 0, "Project")
        OnUi(master, Sub() master.RKbaseGrid1.BindingData.Position = 0)
        Activate(group, 1, "ProjectTask")
        Assert.Equal("A1", Current(tasks, "Name"))

        ' Puts the tasks grid into cell editing; while it edits, moving the master to Beta must
        ' leave the tasks on A1.
        OnUi(tasks, Sub()
                        tasks.RKbaseGrid1.CurrentCell = tasks.RKbaseGrid1.CurrentRow.Cells("Name")
                        tasks.RKbaseGrid1.BeginEdit(False)
                    End Sub)
        Activate(group, 0, "Project")
        OnUi(master, Sub() master.RKbaseGrid1.BindingData.Position = 1)
        Activate(group, 1, "ProjectTask")
        Assert.Equal("A1", Current(tasks, "Name"))
    End Sub

    <Fact>
    Public Sub SavingANewMaster_AndDeleting_RefreshDependents_SavingAChange_DoesNot()
        Dim group As frmViewGroup = OpenGroup()
        Dim master As frmView = View(group, "Project"), tasks As frmView = View(group, "ProjectTask"), notes As frmView = View(group, "TaskNote")
        ' A2 goes straight into the database after the group has loaded. The tasks count therefore
        ' grows only when that view reloads: 3 after a changed master is saved, 4 after a new one,
        ' and 5 after a delete with A3 also added.
        Exec(DataDb, "INSERT INTO ProjectTask (ProjectID, Name) VALUES (1, 'A2')")

        OnUi(master, Sub() master.RKbaseGrid1.CurrentRow.Cells("Name").Value = "Alpha 2")
        Press(master, "btnSave")
        WaitUntil(Function() CStr(Scalar(DataDb, "SELECT Name FROM Project WHERE ProjectID = 1")) = "Alpha 2", "the change")
        Assert.Equal(3, RowCount(tasks))

        Press(master, "btnNew")
        OnUi(master, Sub() master.RKbaseGrid1.CurrentRow.Cells("Name").Value = "Gamma")
        Press(master, "btnSave")
        WaitUntil(Function() RowCount(tasks) = 4, "the tasks to refresh")

        Exec(DataDb, "INSERT INTO ProjectTask (ProjectID, Name) VALUES (1, 'A3')")
        Press(master, "btnDelete")
        WaitUntil(Function() RowCount(tasks) = 5, "the tasks to refresh")
        ' Alpha, Beta and Gamma, less the one deleted, leaves two.
        Assert.Equal(2, CInt(Scalar(DataDb, "SELECT COUNT(*) FROM Project")))
        OnUi(notes, Sub()
                        Assert.True(notes.RKbaseGrid1.ReadOnly)
                        Assert.False(notes.RKbasePageMgt1.Items("btnSave").Enabled)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ClosingADependentDropsItsButton_ClosingTheMasterClosesTheGroup_PositionKept()
        Dim group As frmViewGroup = OpenGroup()
        Dim tasks As frmView = View(group, "ProjectTask")
        OnUi(tasks, Sub() tasks.Close())
        Assert.Equal("Projects*,TaskNote list", Pushed(group))

        ' These bounds must survive the group's closing, since the group reopened at the end has
        ' to come back with them.
        OnUi(group, Sub() group.SetBounds(30, 40, 700, 500))
        ' The close button of the maximized master, at the group's top right; the first click
        ' brings the group forward, as a window manager would.
        XClick(group, OnUi(group, Function() group.PointToClient(New Point(group.Right - 16, group.Top + 8))))
        ' A second click at the same pointer place, with no move, hits the close button now that
        ' the group is in front.
        RunTool("xdotool", "click 1")
        WaitUntil(Function() group.IsDisposed, "the group to close")
        ' Single also checks that exactly one launcher window is open.
        Dim main As frmMain = OpenForms().OfType(Of frmMain)().Single()
        Assert.Equal({"frmMain"}, OnUi(main, Function() OpenForms().Select(Function(f) f.GetType().Name).ToArray()))

        group = OpenGroup(main)
        Assert.Equal(New Rectangle(30, 40, 700, 500), OnUi(group, Function() group.Bounds))
    End Sub

    <Fact>
    Public Sub SupportTicket_OpensMaintenanceRequestOnANewRecord_SavingWritesIt()
        ' This test signs in through the login dialog and uses the Help menu item, not the view
        ' group.
        Dim main As frmMain = StartSignedIn()
        Click(main, main.CreateSupportTicketToolStripMenuItem)
        Dim ticket As frmView = WaitForm(Of frmView)()
        Assert.Equal("ProjectTracking.MaintenanceRequest", ticket.Name)
        ' In Insert mode the view starts on a new record, whose Subject is set below through the
        ' bound row.
        Assert.Equal(RKbaseCommon.RKbaseDataSet.RKbaseDataSetModes.Insert, ticket.RKbasePageMgt1.DS.DataSetMode)

        OnUi(ticket, Sub() CType(ticket.RKbaseGrid1.BindingData.Current, DataRowView)("Subject") = "Printer jams")
        Press(ticket, "btnSave")
        ' While no MaintenanceRequest row exists, Scalar returns Nothing and the wait goes on;
        ' only the first row's Subject is checked.
        WaitUntil(Function() CStr(Scalar(DataDb, "SELECT Subject FROM MaintenanceRequest")) = "Printer jams", "the ticket")
    End Sub
End Class
