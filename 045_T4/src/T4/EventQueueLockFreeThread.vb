' Delivers queued messages in batches to the callback from one dispatcher thread. Enqueue and
' EnqueueRange append to a LockFreeQueue and signal an AutoResetEvent; the thread wakes, removes
' everything with DequeueAll and passes the whole collection to the callback in one call. Dispose
' clears pending messages first, while JoinAndDispose lets the final pass deliver them.
Imports System.Threading

Namespace T4
Public Class EventQueueLockFreeThread
    Inherits EventQueue

    Private moQueue As New LockFreeQueue
    Private moThread As Thread
    Private mbQuit As Boolean = False
    Private moWaitHandle As New AutoResetEvent(False)

    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        MyBase.New(psName, poCallbacks)
        moThread = ThreadUtil.CreateThread(AddressOf OnThread, String.Format("EventQueue-{0}", psName))
        moThread.Start()
    End Sub

    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()

        mbQuit = True
        If moThread IsNot Nothing Then
            moWaitHandle.Set()
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()

        mbQuit = True
        If moThread IsNot Nothing Then
            moQueue.Clear()

            moWaitHandle.Set()
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    Public Overrides Sub Enqueue(ByVal poMsg As Object)
        moQueue.Enqueue(poMsg)

        moWaitHandle.Set()
    End Sub

    Public Overrides Sub EnqueueRange(ByVal poMsgs As System.Collections.ICollection)
        moQueue.EnqueueRange(poMsgs)

        moWaitHandle.Set()
    End Sub

    Public Overrides ReadOnly Property Count As Integer
        Get
            ' GetCount walks the linked list, so the value is a snapshot that other threads can
            ' change at once.
            Return moQueue.GetCount()
        End Get
    End Property

    Private Sub OnThread()
        Do Until mbQuit
            moWaitHandle.WaitOne()

            Dim loItems As ICollection = moQueue.DequeueAll()
            ' DequeueAll returns Nothing for an empty queue, so the callback is skipped when a
            ' signal finds no messages.
            If loItems IsNot Nothing Then moCallbacks(loItems)
        Loop

        Dim loAllItems As ICollection = moQueue.DequeueAll()
        If loAllItems IsNot Nothing Then moCallbacks(loAllItems)
    End Sub
End Class
End Namespace
