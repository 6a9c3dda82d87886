''' <summary>A view's data, with the mode the view is in.</summary>
Public Class RKbaseDataSet
    Inherits DataSet

    Public Enum RKbaseDataSetModes
        Browse
        Edit
        Insert
    End Enum

    Public Property DataSetMode As RKbaseDataSetModes

    ''' <summary>The value at the row of the table, or Nothing where there is none.</summary>
    Public Function SafeGet(ByVal tableName As String, ByVal columnName As String, ByVal row As Integer) As Object
        If Not Tables.Contains(tableName) OrElse Tables(tableName).Rows.Count <= row Then Return Nothing
        Return CommonRes.GetObject(Tables(tableName).Rows(row)(columnName))
    End Function
End Class
