Imports T4.Connections
Imports T4.Messages
Imports System.Collections.Concurrent

Public Class TradeList
    Implements IEnumerable(Of Trade)

    Private moQueue As New ConcurrentQueue(Of Trade)

    Friend Sub New()

    End Sub

    Friend Sub Add(ByVal poTrade As Trade)
        moQueue.Enqueue(poTrade)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Trade
        Get
            Return moQueue.ToArray()(index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moQueue.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Trade) Implements IEnumerable(Of Trade).GetEnumerator
        Return moQueue.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moQueue.GetEnumerator
    End Function

    ''' <summary>
    ''' Shadows rather than Overrides, so this runs only through a TradeList reference; through
    ''' Object the default ToString is used. Trades are joined with ", ", and an empty list
    ''' gives "".
    ''' </summary>
    Public Shadows Function ToString() As String

        Dim lsRes As String = ""

        For Each loTrade As Trade In moQueue

            If lsRes <> "" Then lsRes += ", "
            lsRes += loTrade.ToString

        Next

        Return lsRes

    End Function

End Class
