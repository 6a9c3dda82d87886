''' <summary>
''' Stand-in for the Report program of module System, which StartForm loads for a REPORT1 *.xml.
''' ReportName is the report definition, looked for in ASMDIR, then beside this assembly:
''' &lt;Report Title="..."&gt;&lt;Query&gt;SELECT ...&lt;/Query&gt;&lt;/Report&gt;. Its query runs on Connection and
''' the rows show in a window.
''' </summary>
Public Class clsReport
    Implements CommonRes.IRKbaseItemObject

    Public Property Connection As Object Implements CommonRes.IRKbaseItemObject.Connection

    Public ReadOnly Property ItemProperties As New CommonRes.RKbaseDictionary Implements CommonRes.IRKbaseItemObject.ItemProperties

    Public Sub Execute() Implements CommonRes.IRKbaseItemObject.Execute
        Dim reportName As String = Trim(CommonRes.GetStr(ItemProperties("ReportName")))
        Dim reportFile As String = Path.Combine(CommonRes.GetStr(ItemProperties("ASMDIR")), reportName)
        If Not File.Exists(reportFile) Then reportFile = Path.Combine(Path.GetDirectoryName(GetType(clsReport).Assembly.Location), reportName)
        Dim definition As XElement = XElement.Load(reportFile)
        Dim rows As DataTable = New MSSqlHelper(Connection).LoadDataTable(definition.<Query>.Value, False)
        Dim frmReport As New Form With {.Name = "frmReport", .Text = definition.@Title, .ClientSize = New Size(640, 400)}
        frmReport.Controls.Add(New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .DataSource = rows})
        frmReport.Show()
    End Sub
End Class
