''' <summary>The launcher's module tree.</summary>
Public Class RKbaseTreeView
    Inherits TreeView
End Class

''' <summary>A list entry that shows ItemText and carries ItemVal.</summary>
Public Class ListItem
    Public Property ItemText As String
    Public Property ItemVal As Object

    Public Sub New(ByVal text As String, ByVal value As Object)
        ItemText = text
        ItemVal = value
    End Sub

    Public Overrides Function ToString() As String
        Return ItemText
    End Function
End Class

''' <summary>The library's message window.</summary>
Public Class RKMessageBoxForm
    Inherits Form
End Class
