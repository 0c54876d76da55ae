Namespace T4
Public Module CollectionExtensions

    ''' <summary>
    ''' Processes all values with a consumer <paramref name="action"/>
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="aEnumerable"></param>
    ''' <param name="action"></param>
    ''' <remarks>forces processing of the collection items, rather than later</remarks>
    <Runtime.CompilerServices.Extension()>
    Public Sub ForEach(Of T)(aEnumerable As IEnumerable(Of T), action As Action(Of T))

        ' Runs the action on every item immediately, in enumeration order, so a deferred query is
        ' evaluated here.
        For Each item As T In aEnumerable
            action(item)
        Next
    End Sub

    ''' <summary>
    ''' Also passes each item's zero-based position: 0, 1, 2 for three items.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub ForEach(Of T)(aEnumerable As IEnumerable(Of T), action As Action(Of Int32, T))

        Dim i As Int32 = 0
        For Each item As T In aEnumerable
            action(i, item)
            i += 1
        Next
    End Sub

End Module
End Namespace
