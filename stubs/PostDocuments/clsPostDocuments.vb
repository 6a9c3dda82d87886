''' <summary>
''' Stand-in for a posting program of a module (&lt;ViewsPath&gt;\&lt;module&gt;\Programs\PostDocuments), which
''' StartPosting runs for an item without TRANS_DEF: it records the posting in tblPostings.
''' </summary>
Public Class clsPostDocuments
    Implements CommonRes.IRKbaseItemObject

    Public Property Connection As Object Implements CommonRes.IRKbaseItemObject.Connection

    Public ReadOnly Property ItemProperties As New CommonRes.RKbaseDictionary Implements CommonRes.IRKbaseItemObject.ItemProperties

    Public Sub Execute() Implements CommonRes.IRKbaseItemObject.Execute
        Call New MSSqlHelper(Connection).ExecuteNonQuery(
            "INSERT INTO tblPostings (PostDate, PostName, ItemCounter, UserName) VALUES (GETDATE(), @PARAM0, @PARAM1, @PARAM2)",
            Trim(CommonRes.GetStr(ItemProperties("PROJECT"))), ItemProperties("COUNTER"), ItemProperties("UserName"))
    End Sub
End Class
