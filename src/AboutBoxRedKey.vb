''' <summary>Help > About: the program's title, version and copyright, from its assembly attributes.</summary>
Public Class AboutBoxRedKey
    Inherits Form

    Friend lblTitle As New Label With {.Location = New Point(12, 12), .AutoSize = True, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
    Friend lblVersion As New Label With {.Location = New Point(12, 40), .AutoSize = True}
    Friend lblCopyright As New Label With {.Location = New Point(12, 62), .AutoSize = True}
    ''' <summary>
    ''' btnOK is both the accept and the cancel button given to SetUpDialog, and its DialogResult is
    ''' OK, so Enter, Escape and a click all close the box when it is shown modally.
    ''' </summary>
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(205, 92), .DialogResult = DialogResult.OK}

    Public Sub New()
        With My.Application.Info
            lblTitle.Text = .ProductName
            lblVersion.Text = "Version " & .Version.ToString
            lblCopyright.Text = .Copyright
            ' The client size of 294 by 127 leaves a margin round the button: 205 + 75 = 280 wide
            ' and 92 + 23 = 115 high.
            SetUpDialog(Me, "About " & .ProductName, New Size(294, 127), btnOK, btnOK, lblTitle, lblVersion, lblCopyright, btnOK)
        End With
    End Sub
End Class
