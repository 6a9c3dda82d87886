''' <summary>The slide show: brings the program's other open windows to the front one after
''' another, every given number of seconds, until stopped. It stays on top itself.</summary>
Public Class frmRotate
    Inherits Form

    ''' <summary>
    ''' The seconds are multiplied by 1000 for the timer: 10 gives 10000 ms, and the maximum of 3600
    ''' gives 3600000, well within Integer.
    ''' </summary>
    Friend numInterval As New NumericUpDown With {.Location = New Point(110, 12), .Size = New Size(60, 20), .Minimum = 1, .Maximum = 3600, .Value = 10}
    Friend WithEvents btnStart As New Button With {.Text = "Start", .Location = New Point(180, 10)}
    Friend WithEvents tmrRotate As New Timer
    Private miNext As Integer

    Public Sub New()
        Controls.AddRange(New Control() {New Label With {.Text = "Seconds:", .Location = New Point(12, 15), .AutoSize = True}, numInterval, btnStart})
        ClientSize = New Size(267, 45)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        TopMost = True
        Text = "Slide show"
    End Sub

    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
        ' The timer's Enabled flag serves as the running state, so one button both starts and
        ' stops the show.
        If tmrRotate.Enabled Then
            tmrRotate.Stop()
            btnStart.Text = "Start"
        Else
            tmrRotate.Interval = CInt(numInterval.Value * 1000)
            tmrRotate.Start()
            btnStart.Text = "Stop"
        End If
    End Sub

    Private Sub tmrRotate_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrRotate.Tick
        ' The list is rebuilt on every tick, so windows opened or closed since the last tick
        ' count; hidden windows and this one are skipped.
        Dim frmOthers() As Form = (From frm As Form In Application.OpenForms Where frm IsNot Me AndAlso frm.Visible).ToArray
        If frmOthers.Length = 0 Then Return
        ' The index wraps against the current count. With 3 windows it runs 0, 1, 2, 0; if miNext
        ' is 4 and only 2 windows remain, 4 Mod 2 = 0.
        miNext = miNext Mod frmOthers.Length
        frmOthers(miNext).BringToFront()
        miNext += 1
    End Sub

    Private Sub frmRotate_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Disposing the timer stops it, so no tick fires after the window has closed.
        tmrRotate.Dispose()
    End Sub
End Class
