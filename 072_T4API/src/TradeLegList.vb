Imports T4.Connections
Imports T4.Messages
Imports System.Collections.Concurrent

''' <summary>
''' Keeps legs in arrival order. Adding from several threads needs no lock.
''' </summary>
Public Class TradeLegList
    Implements IEnumerable(Of TradeLeg)

    Private moQueue As New ConcurrentQueue(Of TradeLeg)

    Friend Sub New()

    End Sub

    Friend Sub Add(ByVal poTradeLeg As TradeLeg)
        moQueue.Enqueue(poTradeLeg)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As TradeLeg
        Get
            ' Copies the whole queue on each call, so a loop by index costs O(n²). An index
            ' out of range throws IndexOutOfRangeException.
            Return moQueue.ToArray()(index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moQueue.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of TradeLeg) Implements IEnumerable(Of TradeLeg).GetEnumerator
        ' Enumerates a snapshot, so legs added meanwhile are not seen.
        Return moQueue.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moQueue.GetEnumerator
    End Function

End Class
