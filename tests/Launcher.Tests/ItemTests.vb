Imports System.IO.Compression
Imports Launcher
Imports Microsoft.Win32

''' <summary>Programs, reports, password items, item properties, postings, tools, task list, toolbar.</summary>
Public Class ItemTests
    Inherits UiTest

    ''' <summary>
    ''' The process id in the name keeps the folders of two concurrent test runs apart.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "ItemTests" & Process.GetCurrentProcess().Id)

    Public Sub New()
        Directory.CreateDirectory(mFolder)
        ' Items loaded without a folder of their own get AltViewsPath as ASMDIR.
        SetSetting("AltViewsPath", mFolder)
        AddModule("AC", "Accounting")
        ' Two postings, Ann (ItemCounter 1) and Bob (ItemCounter 2), are the rows that the queries
        ' and reports below select from. Their names never match the program names counted by
        ' Postings.
        AddRow(DataDb, "tblPostings", New With {.PostDate = Now, .PostName = "Ann", .ItemCounter = 1, .UserName = "x"})
        AddRow(DataDb, "tblPostings", New With {.PostDate = Now, .PostName = "Bob", .ItemCounter = 2, .UserName = "x"})
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Directory.Delete(mFolder, True)
    End Sub

    ''' <summary>
    ''' Reads the menu on its UI thread and polls until an item with exactly this text exists,
    ''' because menus are filled after sign-in. The first match is returned.
    ''' </summary>
    Private Shared Function MenuItem(ByVal main As frmMain, ByVal menu As ToolStripMenuItem, ByVal text As String) As ToolStripMenuItem
        Dim found As ToolStripMenuItem = Nothing
        WaitUntil(Function()
                      found = OnUi(main, Function() menu.DropDownItems.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(i) i.Text = text))
                      Return found IsNot Nothing
                  End Function, "the menu item " & text)
        Return found
    End Function

    ''' <summary>
    ''' Joins the first column of the form's first grid with "|". An empty grid yields "", so a poll
    ''' keeps waiting until rows arrive.
    ''' </summary>
    Private Shared Function GridTexts(ByVal frm As Form) As String
        Return OnUi(frm, Function()
                             Dim grid As DataGridView = frm.Controls.OfType(Of DataGridView)().First()
                             Return String.Join("|", grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)))
                         End Function)
    End Function

    ''' <summary>
    ''' Counts the postings a program or posting item wrote under the given name.
    ''' </summary>
    Private Shared Function Postings(ByVal postName As String) As Integer
        Return CInt(Scalar(DataDb, "SELECT COUNT(*) FROM tblPostings WHERE PostName = @p0", postName))
    End Function

    <Fact>
    Public Sub QueryManager_RunsTypedSelect_ShowsServerMessage_ItemGetsWhatStartFormPasses()
        ' DATA1 is set so the form can be checked for receiving it. VIEWNAME is left unset, so it
        ' must arrive as an empty string.
        Dim counter As Integer = AddItem("AC", "C", "Query", New With {.MENU_TYPE = "C", .PROJECT = "DFQ_MGR", .DATA1 = "d1"})
        Dim main As frmMain = StartSignedIn()
        Click(main, MenuItem(main, main.mnuProgram, "Query"))
        Dim qm As frmQueryMgr = WaitForm(Of frmQueryMgr)()
        OnUi(qm, Sub()
                     Dim p As CommonRes.RKbaseDictionary = qm.ItemProperties
                     Assert.Equal(counter, CInt(p("COUNTER")))
                     Assert.Equal("d1", p("DATA1"))
                     Assert.Equal("", p("VIEWNAME"))
                     ' CObj(1) makes the array Object-typed, so each property is compared as a
                     ' boxed value. ASMDIR must be mFolder, taken from AltViewsPath.
                     Assert.Equal({CObj(1), "Admin", "Administrator", "F", mFolder}, {p("UserID"), p("UserName"), p("UserFullName"), p("DataControlMode"), p("ASMDIR")})
                     Assert.Same(main, p("frmMain"))
                     Assert.Same(main, p("ParentLauncher"))
                     Assert.Same(main.ConnUsers, p("ConnUsers"))
                     Assert.Same(CommonRes.CurrentUser, p("CurrentUser"))
                     Assert.Same(main.Conn, qm.Connection)
                     qm.txtQuery.Text = "SELECT PostName FROM tblPostings ORDER BY PostName"
                 End Sub)
        Click(qm.btnRun)
        ' Rows come back ordered by name, so the expected text is "Ann|Bob".
        WaitUntil(Function() GridTexts(qm) = "Ann|Bob", "the rows")

        OnUi(qm, Sub() qm.txtQuery.Text = "SELECT * FROM NoSuchTable")
        Click(qm.btnRun)
        ' A failing query must surface the server's error, which names the missing table.
        Assert.Contains("NoSuchTable", AnswerMessage())
    End Sub

    <Fact>
    Public Sub Program_LoadsAndExecutesItsProject_WithoutProjectShowsConfigurationError()
        AddItem("AC", "C", "Post all", New With {.MENU_TYPE = "C", .PROJECT = "PostDocuments"})
        ' This item has no PROJECT, so clicking it must give a configuration error rather than run
        ' anything.
        AddItem("AC", "C", "Broken", New With {.MENU_TYPE = "C"})
        Dim main As frmMain = StartSignedIn()
        Click(main, MenuItem(main, main.mnuProgram, "Post all"))
        ' PostDocuments writes one posting under its own name, which is how the test sees that the
        ' program ran.
        WaitUntil(Function() Postings("PostDocuments") = 1, "the program's work")
        Click(main, MenuItem(main, main.mnuProgram, "Broken"))
        Assert.Contains("There is no Project Name", AnswerMessage())
    End Sub

    <Fact>
    Public Sub Wizard_ShowsTaskList_TaskOpensItsItem_SecondClickHides()
        Dim post As Integer = AddItem("AC", "C", "Post all", New With {.MENU_TYPE = "C", .PROJECT = "PostDocuments"})
        Dim query As Integer = AddItem("AC", "C", "Query", New With {.MENU_TYPE = "C", .PROJECT = "DFQ_MGR"})
        AddItem("AC", "C", "Month end", New With {.MENU_TYPE = "C", .PROJECT = "Wizards", .CUSTOM_START = "7 more"})
        ' Only rows with Key 7 belong to this wizard, from CUSTOM_START "7 more". The Key 8 row
        ' must not appear. Number 1 ("Post") sorts before Number 2 ("Look up").
        Exec(DataDb, "INSERT INTO WizardDetail ([Key], Number, MenuName, AppMgrCounter) VALUES (7, 2, 'Look up', @p0), (7, 1, 'Post', @p1), (8, 1, 'Other', @p1)", query, post)
        Dim main As frmMain = StartSignedIn()
        Dim wizard As ToolStripMenuItem = MenuItem(main, main.mnuProgram, "Month end")
        Click(main, wizard)
        WaitUntil(Function() OnUi(main, Function() main.mnuTaskList.Visible), "the task list")
        Assert.True(OnUi(main, Function() wizard.Checked))

        Dim task As ToolStripMenuItem = MenuItem(main, main.mnuTaskList, "Look up")
        ' The list follows Number, not insertion order: "Post|Look up".
        Assert.Equal("Post|Look up", OnUi(main, Function() String.Join("|", main.mnuTaskList.DropDownItems.Cast(Of ToolStripItem)().Select(Function(i) i.Text))))
        Click(main, task)
        Dim qm As frmQueryMgr = WaitForm(Of frmQueryMgr)()
        ' A task opens the item whose COUNTER is the task's AppMgrCounter, here the Query item.
        Assert.Equal(query, CInt(OnUi(qm, Function() qm.ItemProperties("COUNTER"))))
        Assert.True(OnUi(main, Function() task.Checked))

        ' A second click on the checked wizard hides the task list and unchecks it.
        Click(main, wizard)
        WaitUntil(Function() OnUi(main, Function() Not main.mnuTaskList.Visible AndAlso Not wizard.Checked), "the task list to hide")
    End Sub

    <Fact>
    Public Sub Reports_DfqOpensQueryManager_XmlRunsReportProgram_ProjectRunsItsClass()
        ' QUERY_DEF "dfq" must open the query manager even though REPORT1 is also set.
        AddItem("AC", "R", "Free query", New With {.QUERY_DEF = "dfq", .REPORT1 = "x.xml"})
        AddItem("AC", "R", "Names", New With {.REPORT1 = "names.xml", .PROJECT = "PostDocuments"})
        ' An M item with a PROJECT is looked for in the Reports menu, and it runs that project.
        AddItem("AC", "M", "Posted", New With {.PROJECT = "PostDocuments"})
        ' The report file sits in mFolder, which is the item's ASMDIR. Its query keeps only
        ' ItemCounter 2, so the grid must show just "Bob", and the window title comes from the
        ' Title attribute.
        File.WriteAllText(Path.Combine(mFolder, "names.xml"), "<Report Title=""Names""><Query>SELECT PostName FROM tblPostings WHERE ItemCounter = 2</Query></Report>")
        Dim main As frmMain = StartSignedIn()
        Click(main, MenuItem(main, main.mnuReport, "Free query"))
        WaitForm(Of frmQueryMgr)()

        Click(main, MenuItem(main, main.mnuReport, "Names"))
        Dim report As Form = WaitForm(Of Form)(Function(f) f.Name = "frmReport")
        Assert.Equal("Names", OnUi(report, Function() report.Text))
        WaitUntil(Function() GridTexts(report) = "Bob", "the report's rows")

        Click(main, MenuItem(main, main.mnuReport, "Posted"))
        WaitUntil(Function() Postings("PostDocuments") = 1, "the report's program")
    End Sub

    <Fact>
    Public Sub Report_Xlsx_WritesQueryRowsIntoWorkbook()
        AddItem("AC", "R", "Book", New With {.REPORT1 = "book.xlsx", .QUERY_DEF = "SELECT PostName FROM tblPostings ORDER BY PostName"})
        Dim book As String = Path.Combine(mFolder, "book.xlsx")
        Dim main As frmMain = StartSignedIn()
        Click(main, MenuItem(main, main.mnuReport, "Book"))
        Dim text As String = ""
        WaitUntil(Function()
                      Try
                          ' The workbook may not exist yet, or may still be half written. Opening
                          ' it can then throw an IOException, which is swallowed so the poll
                          ' simply tries again.
                          Using zip As ZipArchive = ZipFile.OpenRead(book)
                              ' All entries' text is joined, so the asserts only check that the
                              ' values appear somewhere in the package, not in which part.
                              text = String.Concat(zip.Entries.Select(Function(e) New StreamReader(e.Open()).ReadToEnd()))
                          End Using
                      Catch ex As IOException
                      End Try
                      Return text.Contains(">Bob<")
                  End Function, "the workbook")
        Assert.Contains(">Ann<", text)
        ' The text name="Data" must appear somewhere in the workbook's entries.
        Assert.Contains("name=""Data""", text)
    End Sub

    <Fact>
    Public Sub ParameterReport_AsksParameters_ShowsRows_CloseSmallQMClosesParameterWindow()
        Registry.CurrentUser.CreateSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences").SetValue("CloseSmallQM", True)
        ' @Item and @item differ only in case, and they yield a single field under the first
        ' spelling. The expected fields are therefore just "@Item" and "@Name".
        AddItem("AC", "R", "By item", New With {.QUERY_DEF = "SELECT PostName FROM tblPostings WHERE ItemCounter = @Item OR PostName = @Name OR ItemCounter = @item"})
        Dim main As frmMain = StartSignedIn()
        Click(main, MenuItem(main, main.mnuReport, "By item"))
        Dim pm As frmParMgr = WaitForm(Of frmParMgr)()
        Dim fields As TextBox() = OnUi(pm, Function() pm.Controls.OfType(Of TextBox)().ToArray())
        Assert.Equal({"@Item", "@Name"}, fields.Select(Function(t) t.Name).ToArray())
        ' Only @Item is filled. ItemCounter = 2 selects Bob.
        OnUi(pm, Sub() fields(0).Text = "2")
        Click(pm.btnRun)
        Dim rows As Form = WaitForm(Of Form)(Function(f) f.Name = "frmParMgrRows")
        WaitUntil(Function() GridTexts(rows) = "Bob", "the rows")
        ' With CloseSmallQM set, the parameter window closes once it has shown the rows.
        WaitUntil(Function() pm.IsDisposed, "the parameter window to close")
    End Sub

    <Fact>
    Public Sub PasswordItem_WrongAsksAgain_CancelOpensNothing()
        AddItem("AC", "C", "Locked", New With {.MENU_TYPE = "C", .PROJECT = "DFQ_MGR", .PASSWORD = "open"})
        Dim main As frmMain = StartSignedIn()
        Dim locked As ToolStripMenuItem = MenuItem(main, main.mnuProgram, "Locked")
        ' Three attempts in order. A wrong password asks again and is then cancelled, Nothing
        ' cancels outright, and "open" opens the item.
        For Each attempt In {"wrong", Nothing, "open"}
            Click(main, locked)
            Dim dlg As frmItemPassword = WaitForm(Of frmItemPassword)()
            If attempt Is Nothing Then
                Post(dlg, Sub() dlg.DialogResult = DialogResult.Cancel)
                WaitUntil(Function() Not dlg.Visible, "the dialog to close")
                Continue For
            End If
            OnUi(dlg, Sub() dlg.txtPassword.Text = attempt)
            Click(dlg.btnOK)
            If attempt = "wrong" Then
                ' After a wrong password, the same dialog stays visible with its box emptied.
                WaitUntil(Function() OnUi(dlg, Function() dlg.Visible AndAlso dlg.txtPassword.Text = ""), "the question again")
                Post(dlg, Sub() dlg.DialogResult = DialogResult.Cancel)
                WaitUntil(Function() Not dlg.Visible, "the dialog to close")
            End If
        Next
        WaitForm(Of frmQueryMgr)()
        ' Exactly one query manager is open, so neither the wrong attempt nor the cancel opened
        ' one.
        Assert.Single(OpenForms().OfType(Of frmQueryMgr)())
    End Sub

    <Fact>
    Public Sub Posting_TransDefCallsCustCommon_OtherwiseRunsModuleProgram()
        ' TRANS_DEF sends the posting to the Invoice routine. The routine writes a posting named
        ' Invoice that carries the item's counter and the signed-in user.
        Dim invoice As Integer = AddItem("AC", "P", "Invoices", New With {.TRANS_DEF = "Invoice"})
        AddItem("AC", "P", "Documents", New With {.PROJECT = "PostDocuments"})
        Dim main As frmMain = StartSignedIn()
        Click(main, MenuItem(main, main.mnuPosting, "Invoices"))
        WaitUntil(Function() Postings("Invoice") = 1, "the posting")
        Assert.Equal(invoice, CInt(Scalar(DataDb, "SELECT ItemCounter FROM tblPostings WHERE PostName = 'Invoice' AND UserName = 'Admin'")))
        Click(main, MenuItem(main, main.mnuPosting, "Documents"))
        WaitUntil(Function() Postings("PostDocuments") = 1, "the posting program")
    End Sub

    <Fact>
    Public Sub ToolsItem_StartsItsItem()
        AddItem("AC", "T", "Ask", New With {.MENU_TYPE = "C", .PROJECT = "DFQ_MGR"})
        ' A Tools item with the Wizards project must behave as it does from the Programs menu and
        ' show the task list.
        AddItem("AC", "T", "Month end", New With {.MENU_TYPE = "C", .PROJECT = "Wizards", .CUSTOM_START = "7"})
        Dim main As frmMain = StartSignedIn()
        Click(main, MenuItem(main, main.mnuTools, "Ask"))
        WaitForm(Of frmQueryMgr)()
        Click(main, MenuItem(main, main.mnuTools, "Month end"))
        WaitUntil(Function() OnUi(main, Function() main.mnuTaskList.Visible), "the task list")
    End Sub

    <Fact>
    Public Sub Toolbar_OneButtonPerRow_IconWherePictureExists_ClickOpensItem()
        ' A real icon file is needed because buttons only get an image where the picture file
        ' exists.
        Dim icon As String = Path.Combine(mFolder, "q.ico")
        Using stream As FileStream = File.Create(icon)
            SystemIcons.Application.Save(stream)
        End Using
        Dim first As Integer = AddItem("AC", "C", "First", New With {.MENU_TYPE = "C", .PROJECT = "DFQ_MGR"})
        Dim second As Integer = AddItem("AC", "C", "Second", New With {.MENU_TYPE = "C", .PROJECT = "DFQ_MGR"})
        ' Rows pair First with the icon, Second with the icon, and First with a missing file. The
        ' last row, with 2 in its first column, is left out, so three buttons are expected.
        Exec(UsersDb, "INSERT INTO tblToolbar VALUES (1, @p0, @p1), (1, @p2, @p1), (1, @p0, @p3), (2, @p0, @p1)", first, icon, second, Path.Combine(mFolder, "none.ico"))
        Registry.CurrentUser.CreateSubKey("SOFTWARE\\LANMEVIO\\RedKey\\Preferences").SetValue("ShowToolbar", True)
        Dim main As frmMain = StartSignedIn()
        WaitUntil(Function() OnUi(main, Function() main.tlbShorts.Buttons.Count = 3), "the buttons")
        Dim buttons As ToolBarButton() = OnUi(main, Function() main.tlbShorts.Buttons.Cast(Of ToolBarButton)().ToArray())
        OnUi(main, Sub()
                       Assert.True(main.tlbShorts.Visible)
                       Assert.Equal({"First", "Second", "First"}, buttons.Select(Function(b) b.ToolTipText).ToArray())
                       ' Both buttons whose picture exists point at the image list's last image.
                       ' The button whose file is missing gets -1.
                       Assert.Equal({main.ImageList2.Images.Count - 1, main.ImageList2.Images.Count - 1, -1}, buttons.Select(Function(b) b.ImageIndex).ToArray())
                   End Sub)
        ' ToolBar's protected OnButtonClick is called through reflection on the UI thread. This
        ' raises ButtonClick for the second button without a real mouse click.
        Post(main, Sub() GetType(ToolBar).GetMethod("OnButtonClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main.tlbShorts, {New ToolBarButtonClickEventArgs(buttons(1))}))
        Dim qm As frmQueryMgr = WaitForm(Of frmQueryMgr)()
        Assert.Equal(second, CInt(OnUi(qm, Function() qm.ItemProperties("COUNTER"))))
    End Sub
End Class
