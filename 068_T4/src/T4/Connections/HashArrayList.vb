' Written for the build: the keyed list ConnectionThread keeps its thread groups in, defined in no
' part. Items enumerate in the order they were added; Remove takes the key given to Add.
Namespace T4.Connections

  Friend Class HashArrayList
    Implements IEnumerable

    Private ReadOnly moItems As New ArrayList()
    Private ReadOnly moByKey As New Hashtable()

    Public Sub Add(ByVal poItem As Object, ByVal poKey As Object)
      moByKey.Add(poKey, poItem)
      moItems.Add(poItem)
    End Sub

    Public Sub Remove(ByVal poKey As Object)
      If moByKey.ContainsKey(poKey) Then
        moItems.Remove(moByKey(poKey))
        moByKey.Remove(poKey)
      End If
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return moItems.Count
      End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return moItems.GetEnumerator()
    End Function
  End Class

End Namespace
