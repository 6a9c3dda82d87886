''' <summary>The base form of every view assembly (issue 4 and issue 5 fill it).</summary>
Public Class frmView
    Inherits Form
    Implements RKbaseCommon.CommonRes.IRKbaseItemObject

    Private ReadOnly mProperties As New RKbaseCommon.CommonRes.RKbaseDictionary

    Public Property Connection As Object Implements RKbaseCommon.CommonRes.IRKbaseItemObject.Connection

    Public ReadOnly Property ItemProperties As RKbaseCommon.CommonRes.RKbaseDictionary Implements RKbaseCommon.CommonRes.IRKbaseItemObject.ItemProperties
        Get
            Return mProperties
        End Get
    End Property

    Public Sub Execute() Implements RKbaseCommon.CommonRes.IRKbaseItemObject.Execute
        Throw New NotImplementedException("Views: issue 4")
    End Sub
End Class
