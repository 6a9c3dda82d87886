Imports ClosedXML.Excel

''' <summary>
''' Stand-in for the ExcelReports program of module Accounting, which StartForm loads for a REPORT1
''' *.xlsx: the rows of the item's QUERY_DEF, run on Connection, go into the sheet "Data" (made
''' anew) of the workbook ReportName (in ASMDIR when not a full path; made when missing).
''' </summary>
Public Class clsExcelReports
    Implements CommonRes.IRKbaseItemObject

    Public Property Connection As Object Implements CommonRes.IRKbaseItemObject.Connection

    Public ReadOnly Property ItemProperties As New CommonRes.RKbaseDictionary Implements CommonRes.IRKbaseItemObject.ItemProperties

    Public Sub Execute() Implements CommonRes.IRKbaseItemObject.Execute
        Dim rows As DataTable = New MSSqlHelper(Connection).LoadDataTable(CommonRes.GetStr(ItemProperties("QUERY_DEF")), False)
        Dim workbookFile As String = Path.Combine(CommonRes.GetStr(ItemProperties("ASMDIR")), Trim(CommonRes.GetStr(ItemProperties("ReportName"))))
        Using workbook As XLWorkbook = If(File.Exists(workbookFile), New XLWorkbook(workbookFile), New XLWorkbook())
            If workbook.Worksheets.Contains("Data") Then workbook.Worksheets.Delete("Data")
            workbook.Worksheets.Add(rows, "Data")
            workbook.SaveAs(workbookFile)
        End Using
    End Sub
End Class
