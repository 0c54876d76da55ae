' Delivers messages in batches to the callback from one dispatcher thread. Enqueue and
' EnqueueRange append to a LockFreeQueue(Of T) and signal an AutoResetEvent; each wake takes every
' queued message with DequeueAll and passes the list to the callback in one call. Either
' constructor starts the thread, and the second also passes background and priority settings.
' After mbQuit is set, one last batch delivers what is left; Dispose clears the queue first, so
' that batch is empty.
Imports System.Threading

Namespace T4
Public Class EventQueueLockFreeThread(Of T As Class)
    Inherits EventQueue(Of T)

    Private moQueue As New LockFreeQueue(Of T)
    Private moThread As Thread
    Private mbQuit As Boolean = False
    Private moWaitHandle As New AutoResetEvent(False)

    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        MyBase.New(psName, poCallbacks)
        moThread = ThreadUtil.CreateThread(AddressOf OnThread, String.Format("EventQueue-{0}", psName))
        moThread.Start()
    End Sub

    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages, ByVal pbIsBackground As Boolean,
                   ByVal penThreadPriority As ThreadPriority)
        MyBase.New(psName, poCallbacks)
        moThread = ThreadUtil.CreateThread(AddressOf OnThread, String.Format("EventQueue-{0}", psName), pbIsBackground, penThreadPriority)
        moThread.Start()
    End Sub

    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()

        mbQuit = True
        If moThread IsNot Nothing Then
            moWaitHandle.Set()
            ThreadUtil.StopThread(moThread)
        End If
        moWaitHandle.Close()
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()

        mbQuit = True
        If moThread IsNot Nothing Then
            moQueue.Clear()

            moWaitHandle.Set()
            ThreadUtil.StopThread(moThread)
        End If
        moWaitHandle.Close()
    End Sub

    Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
        moQueue.Enqueue(poMsg)

        moWaitHandle.Set()
    End Sub

    Public Overrides Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
        moQueue.EnqueueRange(poMsgs)

        moWaitHandle.Set()
    End Sub

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return -1
        End Get
    End Property

    Private Sub OnThread()
        Do Until mbQuit
            moWaitHandle.WaitOne()

            Dim loItems As IEnumerable(Of T) = moQueue.DequeueAll
            ' The callback is invoked on every wake, even when DequeueAll returns an empty list,
            ' for example when a Set arrives after its message was already taken in the previous
            ' batch.
            moCallbacks(loItems)
        Loop

        moCallbacks(moQueue.DequeueAll)
    End Sub
End Class
End Namespace
