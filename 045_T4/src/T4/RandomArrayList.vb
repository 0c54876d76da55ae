' Keeps items in a random order by storing each one under a Single key from Rnd in a SortedList,
' so enumeration and indexing follow the random keys, not insertion order. Index-based members map
' directly onto sorted positions, and Insert ignores the requested index and simply adds.
Namespace T4
Public Class RandomArrayList(Of T As Class)
    Implements System.Collections.Generic.IList(Of T)
    Implements System.Collections.Generic.ICollection(Of T)
    Implements System.Collections.Generic.IEnumerable(Of T)

    Private moSorted As New SortedList(Of Single, T)

    ''' <summary>
    ''' Randomize runs once per closed generic type, seeding Rnd from the system timer before any
    ''' Add.
    ''' </summary>
    Shared Sub New()
        Randomize()
    End Sub

    Public Sub Add(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
        Dim lrIndex As Single = Rnd()
        If Not moSorted.ContainsKey(lrIndex) Then
            moSorted.Add(lrIndex, item)
        Else
            ' On a key collision the key is offset by the current count; for example, 0.25 with
            ' three items becomes 3.25. Rnd yields values in [0, 1), so such keys sort after every
            ' ordinary key and the item lands near the end.
            moSorted.Add(lrIndex + moSorted.Count, item)
        End If
    End Sub

    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
        moSorted.Clear()
    End Sub

    Public Function Contains(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
        Return moSorted.ContainsValue(item)
    End Function

    Public Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
        moSorted.Values.CopyTo(array, arrayIndex)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of T).Count
        Get
            Return moSorted.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function Remove(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
        ' IndexOfValue uses the default equality comparer and finds the first match in key order,
        ' so with duplicates only the earliest-sorted one is removed.
        Dim liIndex As Integer = moSorted.IndexOfValue(item)
        If liIndex < 0 Then Return False
        moSorted.RemoveAt(liIndex)
        Return True
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        Return moSorted.Values.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moSorted.Values.GetEnumerator
    End Function

    Public Function IndexOf(ByVal item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
        Return moSorted.IndexOfValue(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As T) Implements System.Collections.Generic.IList(Of T).Insert
        Add(item)
    End Sub

    Default Public Property Item(ByVal index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
        Get
            Return moSorted.Values(index)
        End Get
        Set(ByVal value As T)
            ' The setter replaces the value at that sorted position and keeps its key, so the item
            ' stays in place.
            moSorted(moSorted.Keys(index)) = value
        End Set
    End Property

    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
        moSorted.RemoveAt(index)
    End Sub

End Class
End Namespace
