Imports System.ComponentModel
Imports System.Data.SqlClient
Imports RKbaseCommon.CommonRes
Imports RKbaseCommon.RKbaseDataSet

''' <summary>A view's grid; BindingData is the list it shows.</summary>
Public Class RKbaseGrid
    Inherits DataGridView
    Public ReadOnly BindingData As New BindingSource

    Public Sub New()
        SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' New and deleted rows go through the view's toolbar, which writes them at once.
        AllowUserToAddRows = False
        AllowUserToDeleteRows = False
    End Sub

    ''' <summary>A click on a row's header makes that row the current one, which Delete removes
    ''' (Mono's grid only marks it).</summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim hit As HitTestInfo = HitTest(e.X, e.Y)
        If hit.Type = DataGridViewHitTestType.RowHeader AndAlso hit.RowIndex >= 0 Then BindingData.Position = hit.RowIndex
    End Sub

    ''' <summary>Tells the user which value its column refuses; the cell stays in edit to be corrected
    ''' (Mono's grid shows nothing of its own).</summary>
    Protected Overrides Sub OnDataError(ByVal displayErrorDialogIfNoHandler As Boolean, ByVal e As DataGridViewDataErrorEventArgs)
        MyBase.OnDataError(False, e)
        e.Cancel = True
        MessageBox.Show(Columns(e.ColumnIndex).HeaderText & ": " & e.Exception.Message, "RedKey", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
End Class

''' <summary>The panel that holds a view's controls; EditMode is on while a record is changed or added.</summary>
Public Class RKbaseDynHolder
    Inherits Panel
    Public Property EditMode As Boolean

    Public Function FindControl(ByVal container As Control, ByVal name As String) As Control
        Return container.Controls.Find(name, True).FirstOrDefault()
    End Function
End Class

''' <summary>The sort of a view: FullName is "Table.Column".</summary>
Public Class SortData
    Public FullName As String = ""
    Public Column As String = ""
End Class

''' <summary>
''' A view's toolbar (New, Save, Delete, Refresh) and its data: the data set, the adapter that
''' writes the table back, the sort and the mode. Saving raises BeforeSave (with DS.DataSetMode
''' still Insert for a new record) and AfterSave; deleting raises AfterDelete2.
''' </summary>
Public Class RKbasePageMgt
    Inherits ToolStrip

    Public DS As New RKbaseCommon.RKbaseDataSet
    Public SortDataVal As New SortData
    Public Event BeforeSave As CancelEventHandler
    Public Event AfterSave As EventHandler
    Public Event AfterDelete2 As EventHandler
    Friend WithEvents Grid As RKbaseGrid
    Friend Holder As RKbaseDynHolder
    ''' <summary>False: only a new row may be edited (the view's DataControlMode lacks Update).</summary>
    Public AllowUpdate As Boolean = True
    Private mAdapter As SqlDataAdapter
    Private mBuilder As SqlCommandBuilder
    Private mTableName As String

    Public Sub New()
        MyBase.New()
        For Each action As String In {"New", "Save", "Delete", "Refresh"}
            Items.Add(New ToolStripButton(action, Nothing, AddressOf Button_Click, "btn" & action))
        Next
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Select Case CType(sender, ToolStripItem).Name
                Case "btnNew" : NewRecord()
                Case "btnSave" : Save()
                Case "btnDelete" : Delete()
                Case "btnRefresh" : Refill()
            End Select
        Catch ex As Exception
            RKbaseCommon.ErrHandler.ShowErr(ex, "")
        End Try
    End Sub

    ''' <summary>Fills the table from the statement; Save writes it back through commands built
    ''' from the statement, by key.</summary>
    Public Sub Open(ByVal conn As SqlConnection, ByVal sql As String, ByVal tableName As String)
        mTableName = tableName
        mAdapter = New SqlDataAdapter(sql, conn) With {.MissingSchemaAction = MissingSchemaAction.AddWithKey}
        mBuilder = New SqlCommandBuilder(mAdapter) With {.ConflictOption = ConflictOption.OverwriteChanges}
        mAdapter.Fill(DS, tableName)
    End Sub

    Public Sub Refill()
        ' The rows are read again: an open edit (a refused value too) is dropped with them.
        Grid.CancelEdit()
        Grid.BindingData.CancelEdit()
        DS.Tables(mTableName).Clear()
        mAdapter.Fill(DS, mTableName)
        SetMode(RKbaseDataSetModes.Browse)
    End Sub

    Public Sub NewRecord()
        ' A value that its column refuses stays in its cell, and no row is added beside it.
        If Not Grid.EndEdit() Then Exit Sub
        Grid.BindingData.AddNew()
        ' Mono's BindingSource stays on the old row; the new one is the last.
        Grid.BindingData.Position = Grid.BindingData.Count - 1
        SetMode(RKbaseDataSetModes.Insert)
    End Sub

    Public Sub Save()
        Dim e As New CancelEventArgs
        RaiseEvent BeforeSave(Me, e)
        If e.Cancel Then Exit Sub
        If Not Grid.EndEdit() Then Throw New InvalidOperationException("Nothing is saved: correct the value that its column refuses first.")
        Grid.BindingData.EndEdit()
        Dim identity As DataColumn = DS.Tables(mTableName).Columns.Cast(Of DataColumn)().FirstOrDefault(Function(c) c.AutoIncrement)
        If identity IsNot Nothing AndAlso mAdapter.InsertCommand Is Nothing Then
            ' The server numbers a new row: the insert's batch reads the number back into the row.
            mAdapter.InsertCommand = mBuilder.GetInsertCommand().Clone()
            mAdapter.InsertCommand.CommandText &= "; SELECT SCOPE_IDENTITY() AS [" & identity.ColumnName & "]"
            mAdapter.InsertCommand.UpdatedRowSource = UpdateRowSource.FirstReturnedRecord
        End If
        mAdapter.Update(DS, mTableName)
        ' Mono's grid keeps a blank row beside a new row once it is committed; a reset drops it.
        Grid.BindingData.ResetBindings(False)
        SetMode(RKbaseDataSetModes.Browse)
        RaiseEvent AfterSave(Me, EventArgs.Empty)
    End Sub

    Public Sub Delete()
        If Grid.BindingData.Current Is Nothing Then Exit Sub
        ' The row goes with what its cell holds; an edit left open would point the grid at no row.
        Grid.CancelEdit()
        Grid.BindingData.RemoveCurrent()
        mAdapter.Update(DS, mTableName)
        SetMode(RKbaseDataSetModes.Browse)
        RaiseEvent AfterDelete2(Me, EventArgs.Empty)
    End Sub

    Private Sub SetMode(ByVal mode As RKbaseDataSetModes)
        DS.DataSetMode = mode
        Holder.EditMode = mode <> RKbaseDataSetModes.Browse
    End Sub

    Private Sub Grid_CellBeginEdit(ByVal sender As Object, ByVal e As DataGridViewCellCancelEventArgs) Handles Grid.CellBeginEdit
        Dim row As DataRowView = TryCast(Grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If Not AllowUpdate AndAlso row IsNot Nothing AndAlso Not row.IsNew AndAlso row.Row.RowState <> DataRowState.Added Then
            e.Cancel = True
            Exit Sub
        End If
        If DS.DataSetMode = RKbaseDataSetModes.Browse Then SetMode(RKbaseDataSetModes.Edit)
    End Sub

    ''' <summary>Sorts the table by the column.</summary>
    Public Sub EstablishSort(ByVal tableName As String, ByVal columnName As String)
        DS.Tables(tableName).DefaultView.Sort = "[" & columnName & "]"
        SortDataVal = New SortData With {.FullName = tableName & "." & columnName, .Column = columnName}
    End Sub

    ''' <summary>Marks the current row in the SelectedCellColor of the preferences.</summary>
    Public Sub SetHighlight()
        Grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(RegistryInt("Preferences", "SelectedCellColor", SystemColors.Highlight.ToArgb()))
        If Grid.CurrentRow IsNot Nothing Then Grid.CurrentRow.Selected = True
    End Sub
End Class
