''' <summary>Lays out the small fixed dialogs that are built in code.</summary>
Friend Module DialogLayout
    ''' <summary>
    ''' Controls are added only from the list, so accept and cancel must appear in it as well to be
    ''' shown.
    ''' </summary>
    Friend Sub SetUpDialog(ByVal dlg As Form, ByVal title As String, ByVal size As Size, ByVal accept As IButtonControl, ByVal cancel As IButtonControl, ByVal ParamArray controls() As Control)
        dlg.Controls.AddRange(controls)
        dlg.AcceptButton = accept
        dlg.CancelButton = cancel
        dlg.ClientSize = size
        dlg.FormBorderStyle = FormBorderStyle.FixedDialog
        dlg.MaximizeBox = False
        dlg.MinimizeBox = False
        ' CenterParent takes effect when the dialog is shown with ShowDialog over an owner.
        dlg.StartPosition = FormStartPosition.CenterParent
        dlg.Text = title
    End Sub
End Module
