''' <summary>
''' Stand-in for the postings of the customer library CustCommon.dll, which the launcher's
''' StartPosting calls as &lt;TRANS_DEF&gt;_Posting(PostingItem): each records the posting in tblPostings.
''' </summary>
Public Class Postings
    ''' <summary>The posting of TRANS_DEF "Invoice".</summary>
    Public Sub Invoice_Posting(ByVal it As CommonRes.PostingItem)
        Call New MSSqlHelper(it.Connection).ExecuteNonQuery(
            "INSERT INTO tblPostings (PostDate, PostName, ItemCounter, UserName) VALUES (GETDATE(), @PARAM0, @PARAM1, @PARAM2)",
            CommonRes.GetStr(it.ItemProperties("TRANS_DEF")), it.ItemProperties("COUNTER"), it.ItemProperties("UserName"))
    End Sub
End Class
