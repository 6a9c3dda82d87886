Imports Launcher
Imports RKbaseControlLib

''' <summary>The views: a view item opens its assembly's frmView, which shows and writes its rows.</summary>
Public Class ViewTests
    Inherits UiTest

    Public Sub New()
        AddModule("PT", "Projects")
        Exec(DataDb, "INSERT INTO Project (Name) VALUES ('Alpha'), ('Beta')")
    End Sub

    ''' <summary>Signs in, selects the Projects module and clicks its view item.</summary>
    Public Shared Function ClickViewItem(ByVal main As frmMain) As frmMain
        ' Only a fresh start signs in, selects the first module node and waits for its submenu;
        ' when a main form is passed in, the submenu it already shows is reused as is.
        If main Is Nothing Then
            main = StartSignedIn()
            OnUi(main, Sub() main.tvModules.SelectedNode = main.tvModules.Nodes(0))
            WaitUntil(Function() OnUi(main, Function() main.mnuSubMenu.Visible), "the module's views")
        End If
        ' Clicks the first item of the submenu, which is the one item each test adds with AddItem.
        Click(main, OnUi(main, Function() main.mnuSubMenu.DropDownItems(0)))
        Return main
    End Function

    ''' <summary>
    ''' Joins the Name cell of each grid row in display order, read on the UI thread, so the seeded
    ''' grid gives "Alpha,Beta".
    ''' </summary>
    Private Shared Function Names(ByVal view As frmView) As String
        Return OnUi(view, Function() String.Join(",", view.RKbaseGrid1.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells("Name").Value)))
    End Function

    ''' <summary>
    ''' Ordered by ProjectID, so a renamed row keeps its place and a new row comes last: renaming
    ''' Alpha gives "Alpha 2,Beta", and adding Gamma gives "Alpha,Beta,Gamma".
    ''' </summary>
    Private Shared Function DbNames() As String
        Return String.Join(",", Rows(DataDb, "SELECT Name FROM Project ORDER BY ProjectID").Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
    End Function

    Private Shared Sub Press(ByVal view As frmView, ByVal button As String)
        Click(view, OnUi(view, Function() view.RKbasePageMgt1.Items(button)))
    End Sub

    ''' <summary>Through X as a user does: clicks the cell of the row and column and types.</summary>
    Private Shared Sub TypeCell(ByVal view As frmView, ByVal row As Integer, ByVal column As String, ByVal text As String)
        Dim grid As RKbaseGrid = view.RKbaseGrid1
        ' The rectangle is read on the UI thread, and the click lands 5 pixels inside its top-left
        ' corner so that it hits the cell and not its border.
        Dim cell As Rectangle = OnUi(grid, Function() grid.GetCellDisplayRectangle(grid.Columns(column).Index, row, False))
        XClick(grid, New Point(cell.X + 5, cell.Y + 5))
        ' Each key is sent 20 ms apart; a trailing tab in the text leaves the cell, which ends the
        ' edit and makes the grid check the value.
        RunTool("xdotool", $"type --delay 20 ""{text}""")
    End Sub

    ''' <summary>Gives the Admin group the module rights and the menu mark, opens the view item anew and
    ''' returns the view.</summary>
    Private Shared Function OpenWithRights(ByRef main As frmMain, ByVal rights As String, ByVal menuAllowed As String) As frmView
        ' With no WHERE, every row of both tables gets the same rights letter and menu mark.
        Exec(UsersDb, "UPDATE tblGroups2Modules SET Rights = @p0; UPDATE tblGroups2Menus SET MenuAllowed = @p1", rights, menuAllowed)
        ' An open view is only brought back by a click, so each one is closed first to make the
        ' click build a new view that reads the new rights.
        For Each open As frmView In OpenForms().OfType(Of frmView)()
            OnUi(open, Sub() open.Close())
        Next
        ' main is ByRef, so the first call, with Nothing, starts the application and later calls
        ' reuse that main form.
        main = ClickViewItem(main)
        ' Closed views are skipped, so the view found is the one just opened.
        Return WaitForm(Of frmView)(Function(f) Not f.IsDisposed)
    End Function

    ''' <summary>The buttons that the view's toolbar allows, and whether its grid is read-only.</summary>
    Private Shared Function Allowed(ByVal view As frmView) As String
        ' Enabled buttons are listed in this fixed order, then "|ReadOnly" is added if the grid is
        ' read-only; a view that allows nothing gives just "|ReadOnly".
        Return OnUi(view, Function() String.Join(",", {"btnNew", "btnSave", "btnDelete"}.Where(Function(b) view.RKbasePageMgt1.Items(b).Enabled)) & If(view.RKbaseGrid1.ReadOnly, "|ReadOnly", ""))
    End Function

    <Fact>
    Public Sub ViewItem_OpensFrmOfItsAssembly_Registered_BroughtBack_OpensAnewOnceClosed()
        ' DATA1 is "7", which becomes the suffix of the key the view is registered under.
        AddItem("PT", "V", "See projects", New With {.VIEWNAME = "ProjectTracking.Project", .DATA1 = "7"})
        Dim main As frmMain = ClickViewItem(Nothing)
        Dim view As frmView = WaitForm(Of frmView)()

        ' The form built is the item assembly's own frmView subclass, not frmView itself.
        Assert.Equal("ProjectTracking.frmProjectTracking", view.GetType().FullName)
        Assert.Equal("ProjectTracking.Project", view.ItemProperties("ViewName"))
        Assert.Equal("Projects", view.ItemProperties("ModuleDir"))
        Assert.Equal(True, view.ItemProperties("VIEWONLY"))
        ' The view is registered under its class name, a dot and DATA1.
        Assert.Same(view, CommonRes.ActiveForms.Forms("frmProjectTracking.7"))
        OnUi(view, Sub()
                       Assert.True(view.RKbaseGrid1.ReadOnly)
                       Assert.False(view.RKbasePageMgt1.Items("btnNew").Enabled OrElse view.RKbasePageMgt1.Items("btnSave").Enabled OrElse view.RKbasePageMgt1.Items("btnDelete").Enabled)
                       ' Minimizing lets the next click be seen bringing this same view back.
                       view.WindowState = FormWindowState.Minimized
                   End Sub)

        ClickViewItem(main)
        WaitUntil(Function() OnUi(view, Function() view.WindowState) = FormWindowState.Normal, "the view to come back")
        ' The second click restored the view instead of opening another one.
        Assert.Single(OpenForms().OfType(Of frmView)())

        OnUi(view, Sub() view.Close())
        ' Closing removes the registration, so the next click has to build a new form.
        Assert.False(CommonRes.ActiveForms.Forms.Exist("frmProjectTracking.7"))
        ClickViewItem(main)
        ' Waits for a view other than the closed one.
        Dim again As frmView = WaitForm(Of frmView)(Function(f) f IsNot view)
        Assert.Same(again, CommonRes.ActiveForms.Forms("frmProjectTracking.7"))
    End Sub

    <Fact>
    Public Sub View_ShowsItsTable_WritesNewChangedAndDeletedRows()
        AddItem("PT", "E", "Projects", New With {.VIEWNAME = "ProjectTracking.Project"})
        ClickViewItem(Nothing)
        Dim view As frmView = WaitForm(Of frmView)()
        Assert.Equal("Alpha,Beta", Names(view))

        Press(view, "btnNew")
        ' btnNew adds the row asynchronously; the cell is set only once the data set reports
        ' Insert mode.
        WaitUntil(Function() OnUi(view, Function() view.RKbasePageMgt1.DS.DataSetMode) = RKbaseCommon.RKbaseDataSet.RKbaseDataSetModes.Insert, "insert mode")
        OnUi(view, Sub() view.RKbaseGrid1.CurrentRow.Cells("Name").Value = "Gamma")
        Press(view, "btnSave")
        ' The new row is last by ProjectID.
        WaitUntil(Function() DbNames() = "Alpha,Beta,Gamma", "the new row")

        ' The new row holds the number the server gave it, so a change to it finds it.
        OnUi(view, Sub() view.RKbaseGrid1.CurrentRow.Cells("Name").Value = "Gamma 2")
        Press(view, "btnSave")
        WaitUntil(Function() DbNames() = "Alpha,Beta,Gamma 2", "the changed row")

        ' The row that a click on its header marks is the one deleted.
        XClick(view.RKbaseGrid1, OnUi(view, Function() view.RKbaseGrid1.GetCellDisplayRectangle(-1, 0, False).Location + New Size(5, 5)))
        Press(view, "btnDelete")
        WaitUntil(Function() DbNames() = "Beta,Gamma 2", "the deleted row")
        ' The grid drops the deleted row too.
        Assert.Equal("Beta,Gamma 2", Names(view))
    End Sub

    <Fact>
    Public Sub View_ShowsTheSelectOfQueryDef_AndSavesToItsTable()
        ' QUERY_DEF narrows the rows to names starting with A, so Beta is not shown.
        AddItem("PT", "E", "A projects", New With {.VIEWNAME = "ProjectTracking.Project", .QUERY_DEF = "SELECT * FROM Project WHERE Name LIKE 'A%'"})
        ClickViewItem(Nothing)
        Dim view As frmView = WaitForm(Of frmView)()
        Assert.Equal("Alpha", Names(view))
        ' The data set still names its table Project, and the save writes to that table.
        Assert.True(view.RKbasePageMgt1.DS.Tables.Contains("Project"))

        OnUi(view, Sub() view.RKbaseGrid1.CurrentRow.Cells("Name").Value = "Alpha 2")
        Press(view, "btnSave")
        ' Beta, which the query hid, is left unchanged.
        WaitUntil(Function() DbNames() = "Alpha 2,Beta", "the changed row")
    End Sub

    ''' <summary>The module rights letter that frmMain hands a view decides what it changes.</summary>
    <Fact>
    Public Sub ModuleRights_DecideWhatTheViewChanges_AMenuMarkedReadOnlyOpensReadOnly()
        AddItem("PT", "E", "Projects", New With {.VIEWNAME = "ProjectTracking.Project"})
        Dim main As frmMain = Nothing
        ' Rights R allow nothing, and a menu marked R opens read-only even with rights F.
        Assert.Equal("|ReadOnly", Allowed(OpenWithRights(main, "R", "Y")))
        Assert.Equal("|ReadOnly", Allowed(OpenWithRights(main, "F", "R")))

        ' Update alone: an existing row is typed over and saved; nothing is added or deleted.
        Dim view As frmView = OpenWithRights(main, "U", "Y")
        Assert.Equal("btnSave", Allowed(view))
        ' Typed through X rather than set in code, so the grid's own edit rules are what is
        ' tested.
        TypeCell(view, 0, "Name", "Alpha 2")
        Press(view, "btnSave")
        WaitUntil(Function() DbNames() = "Alpha 2,Beta", "the changed row")

        ' Add alone: an existing row takes no typing, a new one is typed and saved.
        view = OpenWithRights(main, "A", "Y")
        Assert.Equal("btnNew,btnSave", Allowed(view))
        TypeCell(view, 0, "Name", "x")
        ' Gives the typed keys time to arrive before checking that no edit began on the existing
        ' row.
        Threading.Thread.Sleep(500)
        Assert.False(OnUi(view, Function() view.RKbaseGrid1.IsCurrentCellInEditMode))
        Press(view, "btnNew")
        ' Rows 0 and 1 are Alpha 2 and Beta, so the new row has index 2.
        WaitUntil(Function() OnUi(view, Function() view.RKbaseGrid1.CurrentRow.Index) = 2, "the new row")
        TypeCell(view, 2, "Name", "Gamma")
        Press(view, "btnSave")
        WaitUntil(Function() DbNames() = "Alpha 2,Beta,Gamma", "the new row saved")
    End Sub

    ''' <summary>Mono's grid showed nothing for a value that its column refuses, and Save went
    ''' on, wrote a row without it and left the grid pointing at no row.</summary>
    <Fact>
    Public Sub RefusedValue_IsNamed_SaveWritesNothing_TheCorrectedRowIsSaved()
        AddItem("PT", "E", "Task notes", New With {.VIEWNAME = "ProjectTracking.TaskNote"})
        ClickViewItem(Nothing)
        Dim view As frmView = WaitForm(Of frmView)()
        Press(view, "btnNew")
        WaitUntil(Function() OnUi(view, Function() view.RKbaseGrid1.Rows.Count) > 0, "the new row")
        ' The tab leaves the cell, so the grid checks "abc" at once and names the refusal.
        TypeCell(view, 0, "TaskID", "abc" & vbTab)
        Assert.StartsWith("TaskID: abc", AnswerMessage())
        ' Save names the refused value again and then says that nothing is saved, as two messages
        ' in turn.
        Press(view, "btnSave")
        Assert.StartsWith("TaskID: abc", AnswerMessage())
        Assert.StartsWith("Nothing is saved", AnswerMessage())
        ' No row is written while a refused value remains.
        Assert.Equal(0, Scalar(DataDb, "SELECT COUNT(*) FROM TaskNote"))

        ' Retyping a value the column accepts lets the same new row be saved as exactly one row.
        TypeCell(view, 0, "TaskID", "2" & vbTab)
        Press(view, "btnSave")
        WaitUntil(Function() CInt(Scalar(DataDb, "SELECT COUNT(*) FROM TaskNote WHERE TaskID = 2")) = 1, "the corrected row")
    End Sub

    <Fact>
    Public Sub Save_ThatTheServerRefuses_ShowsItsMessage_AndLeavesTheRow()
        AddItem("PT", "E", "Projects", New With {.VIEWNAME = "ProjectTracking.Project"})
        ClickViewItem(Nothing)
        Dim view As frmView = WaitForm(Of frmView)()
        ' The row is deleted behind the view's back, so the saved change to Alpha finds no row on
        ' the server.
        Exec(DataDb, "DELETE FROM Project WHERE Name = 'Alpha'")

        OnUi(view, Sub() view.RKbaseGrid1.CurrentRow.Cells("Name").Value = "Alpha 2")
        Press(view, "btnSave")
        ' The server's concurrency message is shown to the user.
        Assert.Contains("Concurrency", AnswerMessage(), StringComparison.OrdinalIgnoreCase)
        Assert.Equal("Beta", DbNames())
        ' The database keeps only Beta, while the grid keeps the user's edit.
        Assert.Equal("Alpha 2,Beta", Names(view))
    End Sub
End Class
