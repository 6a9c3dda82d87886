''' <summary>
''' Stand-in for the RemoteSupport program of module System, which the launcher runs as an action
''' ("System.RemoteSupport") from its command line or as a role's login action: it opens a support
''' session for the signed-in user, recorded in the access log with the TeamViewer id to reach him by.
''' </summary>
Public Class clsRemoteSupport
    Implements CommonRes.IRKbaseItemObject

    Public Property Connection As Object Implements CommonRes.IRKbaseItemObject.Connection

    Public ReadOnly Property ItemProperties As New CommonRes.RKbaseDictionary Implements CommonRes.IRKbaseItemObject.ItemProperties

    Public Sub Execute() Implements CommonRes.IRKbaseItemObject.Execute
        CommonRes.LogAccess("RemoteSupport", ItemProperties("TeamViewerID"), CommonRes.GetInt(CommonRes.CurrentUser.EmployeeID))
    End Sub
End Class
