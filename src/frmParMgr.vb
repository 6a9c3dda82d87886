''' <summary>Shell until issue 4 lands.</summary>
Public Class frmParMgr
    Inherits Form
    Implements RKbaseCommon.CommonRes.IRKbaseItemObject

    Public Property Connection As Object Implements RKbaseCommon.CommonRes.IRKbaseItemObject.Connection

    Public ReadOnly Property ItemProperties As New RKbaseCommon.CommonRes.RKbaseDictionary Implements RKbaseCommon.CommonRes.IRKbaseItemObject.ItemProperties

    Public Sub Execute() Implements RKbaseCommon.CommonRes.IRKbaseItemObject.Execute
        Throw New NotImplementedException("issue 4")
    End Sub
End Class
