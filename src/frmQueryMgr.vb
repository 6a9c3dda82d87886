Imports System.Data.SqlClient
Imports RKbaseCommon

''' <summary>The query window: the SELECT the user types runs on Connection, its rows show in the grid.</summary>
Public Class frmQueryMgr
    Inherits Form
    Implements CommonRes.IRKbaseItemObject

    Public WithEvents txtQuery As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Top, .Height = 100, .AcceptsReturn = True}
    Public WithEvents btnRun As New Button With {.Text = "Run", .Dock = DockStyle.Top}
    Public WithEvents grdRows As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}

    Public Property Connection As Object Implements CommonRes.IRKbaseItemObject.Connection

    Public ReadOnly Property ItemProperties As New CommonRes.RKbaseDictionary Implements CommonRes.IRKbaseItemObject.ItemProperties

    Public Sub New()
        ' The grid comes first so that it fills what the two docked at the top leave.
        Controls.AddRange(New Control() {grdRows, btnRun, txtQuery})
        ClientSize = New Size(640, 420)
        Text = "Query Manager"
    End Sub

    Public Sub Execute() Implements CommonRes.IRKbaseItemObject.Execute
        Show()
    End Sub

    Private Sub btnRun_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRun.Click
        Dim rows As New DataTable
        Try
            Using adapter As New SqlDataAdapter(txtQuery.Text, CType(Connection, SqlConnection))
                adapter.Fill(rows)
            End Using
            grdRows.DataSource = rows
        Catch ex As Exception
            ' A bad statement shows the server's message.
            ErrHandler.ShowErr(ex, "")
        End Try
    End Sub
End Class
