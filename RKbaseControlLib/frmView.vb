Imports RKbaseCommon.CommonRes

''' <summary>
''' The base form of every view assembly (&lt;Dir&gt;.frm&lt;Dir&gt; inherits it): the rows of its view
''' in a grid, from QUERY_DEF where that is a SELECT, else from the table named by the part of
''' VIEWNAME after the dot; the toolbar writes new, changed and deleted rows back as far as the
''' item's DataControlMode allows, and not at all with VIEWONLY.
''' </summary>
Public Class frmView
    Inherits Form
    Implements IRKbaseItemObject

    Public ReadOnly RKbasePageMgt1 As New RKbasePageMgt
    Public ReadOnly RKbaseDynHolder1 As New RKbaseDynHolder With {.Dock = DockStyle.Fill}
    Public ReadOnly RKbaseGrid1 As New RKbaseGrid With {.Name = "RKbaseGrid1", .Dock = DockStyle.Fill}
    Private ReadOnly mProperties As New RKbaseDictionary

    Public Sub New()
        RKbaseDynHolder1.Controls.Add(RKbaseGrid1)
        Controls.Add(RKbaseDynHolder1)
        Controls.Add(RKbasePageMgt1)
        RKbasePageMgt1.Grid = RKbaseGrid1
        RKbasePageMgt1.Holder = RKbaseDynHolder1
        Size = New Size(640, 400)
    End Sub

    Public Property Connection As Object Implements IRKbaseItemObject.Connection

    Public ReadOnly Property ItemProperties As RKbaseDictionary Implements IRKbaseItemObject.ItemProperties
        Get
            Return mProperties
        End Get
    End Property

    Public Sub Execute() Implements IRKbaseItemObject.Execute
        Show()
    End Sub

    ''' <summary>Loads the rows; InputKeyField ("Table.Column") and InputKeyVal place the view on the related record.</summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim tableName As String = GetStr(mProperties("VIEWNAME")).Split("."c).Last()
        Dim sql As String = GetStr(mProperties("QUERY_DEF"))
        If Not sql.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then sql = "SELECT * FROM [" & tableName & "]"
        Text = GetStr(mProperties("MENU"))
        RKbasePageMgt1.Open(If(Connection, DataConnection), sql, tableName)
        RKbaseGrid1.BindingData.DataSource = RKbasePageMgt1.DS.Tables(tableName)
        RKbaseGrid1.DataSource = RKbaseGrid1.BindingData
        If mProperties("DataControlMode") IsNot Nothing Then
            ' The module rights letter that the launcher hands the view: existing rows change only with
            ' Update, New (and its row) only with Add, Delete only with Delete; Read allows none.
            Dim rights As Integer = RightsValue(GetStr(mProperties("DataControlMode")))
            RKbasePageMgt1.AllowUpdate = (rights And 4) <> 0
            RKbasePageMgt1.Items("btnNew").Enabled = (rights And 16) <> 0
            RKbasePageMgt1.Items("btnDelete").Enabled = (rights And 8) <> 0
            RKbasePageMgt1.Items("btnSave").Enabled = (rights And 20) <> 0
            RKbaseGrid1.ReadOnly = (rights And 20) = 0
        End If
        If mProperties("VIEWONLY") IsNot Nothing AndAlso CBool(mProperties("VIEWONLY")) Then
            RKbaseGrid1.ReadOnly = True
            For Each name As String In {"btnNew", "btnSave", "btnDelete"}
                RKbasePageMgt1.Items(name).Enabled = False
            Next
        End If
        Dim keyField() As String = GetStr(mProperties("InputKeyField")).Split("."c)
        If keyField.Length = 2 Then
            RKbasePageMgt1.EstablishSort(keyField(0), keyField(1))
            FindKeyValue(mProperties("InputKeyVal"))
        End If
        RKbasePageMgt1.SetHighlight()
        MyBase.OnLoad(e)
    End Sub

    Public Sub RefreshView()
        RKbasePageMgt1.Refill()
    End Sub

    ''' <summary>Moves to the first row whose sort column holds the value.</summary>
    Public Sub FindKeyValue(ByVal value As Object)
        Dim rows As BindingSource = RKbaseGrid1.BindingData
        For i As Integer = 0 To rows.Count - 1
            If GetStr(rows(i)(RKbasePageMgt1.SortDataVal.Column)) = GetStr(value) Then
                rows.Position = i
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>Opens the view whose VIEWNAME is &lt;assemblyName&gt;.&lt;viewName&gt; on a new record.</summary>
    Public Shared Sub OpenViewAsNew(ByVal viewName As String, ByVal assemblyName As String, ByVal windowState As FormWindowState)
        Dim view As frmView = LoadView(viewName, assemblyName)
        view.WindowState = windowState
        view.Execute()
        view.RKbasePageMgt1.NewRecord()
    End Sub
End Class
