''' <summary>Runs actions: the one given on the command line and the roles' login actions.</summary>
Public Class CommandLine
    ''' <summary>Runs the program "&lt;module&gt;.&lt;program&gt;" (the convention of ProgramName) with
    ''' the TeamViewer id in its ItemProperties.</summary>
    Public Shared Sub ExecuteAction(ByVal action As String, ByVal teamViewerId As String)
        Dim program As RKbaseCommon.CommonRes.IRKbaseItemObject = RKbaseCommon.CommonRes.LoadProgram(action.Split("."c)(1), action.Split("."c)(0))
        program.ItemProperties.Add(teamViewerId, "TeamViewerID")
        program.Execute()
    End Sub
End Class
