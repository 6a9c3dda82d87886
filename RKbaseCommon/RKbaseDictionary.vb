Partial Public Class CommonRes
    ''' <summary>
    ''' Values by key, keys compared without regard to case ("ViewName" and "VIEWNAME" are one key),
    ''' in the order they were added. A missing key reads as Nothing.
    ''' </summary>
    Public Class RKbaseDictionary
        ''' <summary>
        ''' Holds the values, while mKeys holds the same keys in order; Add, Remove and Clear keep
        ''' the two in step.
        ''' </summary>
        Private ReadOnly mItems As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mKeys As New List(Of String)

        ''' <summary>Adds the value under the key, or replaces the value an existing key holds.</summary>
        Public Overridable Sub Add(ByVal Value As Object, ByVal Key As String, Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
            ' An existing key keeps its place and its first spelling: after Add(1, "ViewName"),
            ' Add(2, "VIEWNAME") only replaces the value and Count stays 1. Before and After place
            ' only a new key: with keys A and C, Add(v, "B", After:="A") gives A, B, C, and a
            ' Before or After that is not found appends. A Nothing key throws from ContainsKey.
            If Not mItems.ContainsKey(Key) Then
                If Before IsNot Nothing AndAlso IndexOf(Before) >= 0 Then
                    mKeys.Insert(IndexOf(Before), Key)
                ElseIf After IsNot Nothing AndAlso IndexOf(After) >= 0 Then
                    mKeys.Insert(IndexOf(After) + 1, Key)
                Else
                    mKeys.Add(Key)
                End If
            End If
            mItems(Key) = Value
        End Sub

        Public Overridable Sub Remove(ByVal Key As String)
            ' A missing key removes nothing; the key's place in the order is found without regard
            ' to case, since its spelling may differ.
            If mItems.Remove(Key) Then mKeys.RemoveAt(mKeys.FindIndex(Function(k) String.Equals(k, Key, StringComparison.OrdinalIgnoreCase)))
        End Sub

        Public Sub Clear()
            mItems.Clear()
            mKeys.Clear()
        End Sub

        Public Function Contains(ByVal Key As String) As Boolean
            ' Nothing is checked first because ContainsKey would throw on it.
            Return Key IsNot Nothing AndAlso mItems.ContainsKey(Key)
        End Function

        Public Function Exist(ByVal Key As String) As Boolean
            Return Contains(Key)
        End Function

        Public Function IndexOf(ByVal Key As String) As Integer
            Return mKeys.FindIndex(Function(k) String.Equals(k, Key, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mKeys.Count
            End Get
        End Property

        Default Public Property Item(ByVal Key As String) As Object
            Get
                Dim value As Object = Nothing
                If Key IsNot Nothing Then mItems.TryGetValue(Key, value)
                Return value
            End Get
            Set(ByVal Value As Object)
                ' Assigning through the indexer adds a missing key at the end.
                Add(Value, Key)
            End Set
        End Property

        Public ReadOnly Property Dictionary As Dictionary(Of String, Object)
            Get
                ' Changes made through this dictionary do not reach mKeys, so Count and IndexOf
                ' leave them out.
                Return mItems
            End Get
        End Property
    End Class

    ''' <summary>The open views, by the key StartForm gives them; a form leaves the list when it closes.</summary>
    Public Class ActiveFormList
        Public ReadOnly Forms As New FormDictionary

        Public Sub Clear()
            Forms.Clear()
        End Sub
    End Class

    Public Class FormDictionary
        Inherits RKbaseDictionary

        Public Overrides Sub Add(ByVal Value As Object, ByVal Key As String, Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
            MyBase.Add(Value, Key, Before, After)
            If TypeOf Value Is Form Then
                ' The handler removes the key only while it still holds the closing form, so when
                ' a form is replaced under the same key, closing the old form later does not take
                ' its successor out of the list.
                AddHandler CType(Value, Form).FormClosed, Sub(sender, e) If Item(Key) Is sender Then Remove(Key)
            End If
        End Sub
    End Class
End Class
