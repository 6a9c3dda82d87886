Imports System.Data.SqlClient

''' <summary>Runs statements on one connection, with values bound as @PARAM0, @PARAM1, ...; a closed
''' connection is opened for the call and closed again, and a pending transaction is joined.</summary>
Public Class MSSqlHelper
    ''' <summary>
    ''' Set by InitGlobalMSSqlHelper. The rights, log and view loaders in CommonRes use
    ''' UserDbGlobalMSSqlHelper, which InitUserDbGlobalMSSqlHelper must set before they run.
    ''' </summary>
    Public Shared GlobalMSSqlHelper As MSSqlHelper
    Public Shared UserDbGlobalMSSqlHelper As MSSqlHelper
    ''' <summary>
    ''' Once set, every later command of this helper joins it while its Connection is not Nothing;
    ''' after a commit or rollback that property is Nothing, so commands run outside it again.
    ''' </summary>
    Private mTransaction As SqlTransaction

    Public ReadOnly Property Connection As SqlConnection

    Public Sub New(ByVal conn As SqlConnection)
        Connection = conn
    End Sub

    Public Shared Sub InitGlobalMSSqlHelper(ByVal conn As SqlConnection)
        GlobalMSSqlHelper = New MSSqlHelper(conn)
    End Sub

    Public Shared Sub InitUserDbGlobalMSSqlHelper(ByVal conn As SqlConnection)
        UserDbGlobalMSSqlHelper = New MSSqlHelper(conn)
    End Sub

    ''' <summary>Begins a transaction on the connection, which the caller opened.</summary>
    Public Function BeginTransaction() As SqlTransaction
        ' The connection must already be open and must stay open until the transaction ends, since
        ' Run closes only the connections it opened itself.
        mTransaction = Connection.BeginTransaction()
        Return mTransaction
    End Function

    Private Function Run(Of T)(ByVal sql As String, ByVal values() As Object, ByVal work As Func(Of SqlCommand, T)) As T
        Using cmd As New SqlCommand(sql, Connection)
            For i As Integer = 0 To values.Length - 1
                ' Values bind by position: ExecuteScalar(sql, 5, Nothing) binds @PARAM0 to 5 and
                ' @PARAM1 to NULL.
                cmd.Parameters.AddWithValue("@PARAM" & i, If(values(i), DBNull.Value))
            Next
            If mTransaction IsNot Nothing AndAlso mTransaction.Connection IsNot Nothing Then cmd.Transaction = mTransaction
            ' Only a closed connection is opened and closed here; an open one, as under a
            ' transaction, is left open, and Finally closes the connection even when the statement
            ' throws.
            Dim opened As Boolean = Connection.State = ConnectionState.Closed
            If opened Then Connection.Open()
            Try
                Return work(cmd)
            Finally
                If opened Then Connection.Close()
            End Try
        End Using
    End Function

    Public Function ExecuteScalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Return CommonRes.GetObject(Run(sql, values, Function(cmd) cmd.ExecuteScalar()))
    End Function

    Public Function ExecuteNonQuery(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Return Run(sql, values, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    ''' <summary>The rows of the query; withKey also reads the table's key and identity.</summary>
    Public Function LoadDataTable(ByVal sql As String, ByVal withKey As Boolean, ByVal ParamArray values() As Object) As DataTable
        Return Run(sql, values, Function(cmd)
                                    Dim table As New DataTable
                                    Using adapter As New SqlDataAdapter(cmd)
                                        ' AddWithKey makes Fill also read the key columns and the
                                        ' identity flags into the table's schema.
                                        If withKey Then adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                        adapter.Fill(table)
                                    End Using
                                    Return table
                                End Function)
    End Function
End Class
