Imports System.Data.SqlClient
Imports RKbaseCommon

''' <summary>Edits the APPMGR rows (modules, menus, items) of Conn in a grid; OK saves the added,
''' changed and deleted rows and closes. frmSystem2 and frmGlobalPrefernces are the same editor
''' on another connection or table.</summary>
Public Class frmSystem
    Inherits Form

    Public Conn As SqlConnection
    ''' <summary>The table, the columns shown, the key column and whether the database numbers the key.</summary>
    Protected msTable As String = "APPMGR"
    Protected msColumns As String = "*"
    Protected msKey As String = "COUNTER"
    Protected mbIdentity As Boolean = True
    Friend tblData As New DataTable
    ''' <summary>New adds a row, as a view's toolbar does: the grid's own new-row line misplaces
    ''' typed text or fails in BeginEdit under Mono.</summary>
    Friend grdData As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
    Friend WithEvents btnNew As New Button With {.Text = "New"}
    Friend WithEvents btnOK As New Button With {.Text = "OK"}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel"}
    Private mAdapter As SqlDataAdapter

    Public Sub New()
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 32, .FlowDirection = FlowDirection.RightToLeft}
        pnlButtons.Controls.AddRange(New Control() {btnCancel, btnOK, btnNew})
        Controls.AddRange(New Control() {grdData, pnlButtons})
        CancelButton = btnCancel
        ClientSize = New Size(800, 500)
        StartPosition = FormStartPosition.CenterParent
        Text = "System"
    End Sub

    Private Sub frmSystem_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        mAdapter = New SqlDataAdapter("SELECT " & msColumns & " FROM " & msTable, Conn)
        mAdapter.Fill(tblData)
        Dim sCols() As String = (From col As DataColumn In tblData.Columns Where Not (mbIdentity AndAlso col.ColumnName = msKey) Select col.ColumnName).ToArray
        mAdapter.InsertCommand = MakeCommand("INSERT INTO " & msTable & " ([" & String.Join("],[", sCols) & "]) VALUES (@" & String.Join(",@", sCols) & ")", sCols, False)
        mAdapter.UpdateCommand = MakeCommand("UPDATE " & msTable & " SET " & String.Join(",", sCols.Select(Function(c) "[" & c & "]=@" & c)) & " WHERE [" & msKey & "]=@Original_Key", sCols, True)
        mAdapter.DeleteCommand = MakeCommand("DELETE FROM " & msTable & " WHERE [" & msKey & "]=@Original_Key", New String() {}, True)
        grdData.DataSource = tblData
    End Sub

    ''' <summary>A command whose @column parameters take the row's values, and @Original_Key the
    ''' row's key as it was read.</summary>
    Private Function MakeCommand(ByVal sql As String, ByVal cols() As String, ByVal withKey As Boolean) As SqlCommand
        Dim cmd As New SqlCommand(sql, Conn)
        For Each sCol As String In cols
            cmd.Parameters.Add(New SqlParameter With {.ParameterName = "@" & sCol, .SourceColumn = sCol})
        Next
        If withKey Then cmd.Parameters.Add(New SqlParameter With {.ParameterName = "@Original_Key", .SourceColumn = msKey, .SourceVersion = DataRowVersion.Original})
        Return cmd
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            grdData.EndEdit()
            BindingContext(tblData).EndCurrentEdit()
            mAdapter.Update(tblData)
            Close()
        Catch ex As Exception
            ErrHandler.ShowErr(ex, "")
        End Try
    End Sub

    Private Sub btnNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNew.Click
        tblData.Rows.Add(tblData.NewRow())
        ' Moves to the new row, the last, as a view's New does.
        BindingContext(tblData).Position = BindingContext(tblData).Count - 1
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class
