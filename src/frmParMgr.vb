Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports RKbaseCommon

''' <summary>
''' The parameter window of a report: one field for each @parameter of the item's QUERY_DEF; Run
''' runs the query with those values and shows its rows in a window of their own. With
''' CloseSmallQM the parameter window closes once the rows show. An empty field is NULL.
''' </summary>
Public Class frmParMgr
    Inherits Form
    Implements CommonRes.IRKbaseItemObject

    Public WithEvents btnRun As New Button With {.Text = "Run", .Size = New Size(75, 23)}

    Public Property Connection As Object Implements CommonRes.IRKbaseItemObject.Connection

    Public ReadOnly Property ItemProperties As New CommonRes.RKbaseDictionary Implements CommonRes.IRKbaseItemObject.ItemProperties

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
    End Sub

    Public Sub Execute() Implements CommonRes.IRKbaseItemObject.Execute
        Dim y As Integer = 12
        ' "@@" starts a server value such as @@ROWCOUNT, not a parameter.
        For Each name As String In Regex.Matches(CommonRes.GetStr(ItemProperties("QUERY_DEF")), "(?<!@)@\w+").Cast(Of Match).Select(Function(m) m.Value).Distinct(StringComparer.OrdinalIgnoreCase)
            Controls.Add(New Label With {.Text = name.Substring(1), .Location = New Point(12, y + 3), .AutoSize = True})
            Controls.Add(New TextBox With {.Name = name, .Location = New Point(140, y), .Size = New Size(160, 20)})
            y += 28
        Next
        btnRun.Location = New Point(225, y)
        Controls.Add(btnRun)
        AcceptButton = btnRun
        ClientSize = New Size(312, y + 35)
        Text = Trim(CommonRes.GetStr(ItemProperties("MENU")))
        Show()
    End Sub

    Private Sub btnRun_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRun.Click
        Dim rows As New DataTable
        Try
            Using cmd As New SqlCommand(CommonRes.GetStr(ItemProperties("QUERY_DEF")), CType(Connection, SqlConnection))
                For Each txtValue As TextBox In Controls.OfType(Of TextBox)()
                    cmd.Parameters.AddWithValue(txtValue.Name, CommonRes.GetForParam(txtValue.Text))
                Next
                Using adapter As New SqlDataAdapter(cmd)
                    adapter.Fill(rows)
                End Using
            End Using
        Catch ex As Exception
            ErrHandler.ShowErr(ex, "")
            Exit Sub
        End Try
        Dim frmRows As New Form With {.Name = "frmParMgrRows", .Text = Text, .ClientSize = New Size(640, 400)}
        frmRows.Controls.Add(New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .DataSource = rows})
        frmRows.Show()
        If CBool(ItemProperties("CloseSmallQM")) Then Close()
    End Sub
End Class
