' Maps a pair of keys to a value through a dictionary of per-row dictionaries, keyed first by
' TKey1 and then by TKey2. Add and the indexer setter create a row on first use and overwrite any
' existing value; readers check for the row before the column.
Namespace T4
Public Class TableDictionary(Of TKey1, TKey2, TValue)

    Private moRows As New Dictionary(Of TKey1, Dictionary(Of TKey2, TValue))

    Public Sub New()
    End Sub

    Public Sub Clear()
        moRows.Clear()
    End Sub

    ''' <summary>
    ''' Only rows are counted, so a row emptied by the two-key Remove still makes this False.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return (moRows.Count = 0)
    End Function

    Public Sub Add(ByVal key1 As TKey1, ByVal key2 As TKey2, ByVal value As TValue)
        Dim loDict2 As Dictionary(Of TKey2, TValue) = Nothing
        If moRows.TryGetValue(key1, loDict2) = False Then
            loDict2 = New Dictionary(Of TKey2, TValue)
            moRows(key1) = loDict2
        End If
        loDict2(key2) = value
    End Sub

    Public Function ContainsKey(ByVal key1 As TKey1, ByVal key2 As TKey2) As Boolean
        Dim loDict2 As Dictionary(Of TKey2, TValue) = Nothing
        If moRows.TryGetValue(key1, loDict2) Then
            Return (loDict2.ContainsKey(key2))
        Else
            Return False
        End If
    End Function

    Default Public Property Item(ByVal key1 As TKey1, ByVal key2 As TKey2) As TValue
        Get
            Dim loDict2 As Dictionary(Of TKey2, TValue) = Nothing
            If moRows.TryGetValue(key1, loDict2) Then
                ' A missing row yields the type's default value, but a missing column in an
                ' existing row throws KeyNotFoundException from the inner dictionary.
                Return loDict2(key2)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As TValue)
            Dim loDict2 As Dictionary(Of TKey2, TValue) = Nothing
            If moRows.TryGetValue(key1, loDict2) = False Then
                loDict2 = New Dictionary(Of TKey2, TValue)
                moRows(key1) = loDict2
            End If
            loDict2(key2) = value
        End Set
    End Property

    ''' <summary>
    ''' Removes a whole row with every column in it. When the row is absent no Return runs, so the
    ''' function yields False, the Boolean default.
    ''' </summary>
    Public Function Remove(ByVal key1 As TKey1) As Boolean
        Dim loDict2 As Dictionary(Of TKey2, TValue) = Nothing
        If moRows.TryGetValue(key1, loDict2) Then
            Return moRows.Remove(key1)
        End If
    End Function

    Public Function Remove(ByVal key1 As TKey1, ByVal key2 As TKey2) As Boolean
        Dim loDict2 As Dictionary(Of TKey2, TValue) = Nothing
        If moRows.TryGetValue(key1, loDict2) Then
            Return loDict2.Remove(key2)
        End If
    End Function

    Public Function TryGetValue(ByVal key1 As TKey1, ByVal key2 As TKey2, ByRef value As TValue) As Boolean
        Dim loDict2 As Dictionary(Of TKey2, TValue) = Nothing
        If moRows.TryGetValue(key1, loDict2) Then
            Return loDict2.TryGetValue(key2, value)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Hands out the row dictionary itself, so changes made to it show up in this table.
    ''' </summary>
    Public Function TryGetValue(ByVal key1 As TKey1, ByRef value As Dictionary(Of TKey2, TValue)) As Boolean
        Return moRows.TryGetValue(key1, value)
    End Function
End Class
End Namespace
