' Collects messages on a LockFreeQueue(Of T) and, on one dispatcher thread, hands each batch to
' Parallel.ForEach, so the callback runs once per message, possibly concurrently and out of order.
' Enqueue and EnqueueRange append and signal an AutoResetEvent; the thread wakes, takes everything
' with DequeueAll and processes it. After mbQuit is set the thread makes one last DequeueAll pass.
Imports System.Threading

Namespace T4
Public Class EventQueueLockFreeMultiThread(Of T As Class)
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
            ' Dispose empties the queue before waking the thread, so its final pass finds nothing;
            ' JoinAndDispose skips this and lets pending messages be dispatched.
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
            ' Several Sets before a wake collapse into one signal, which is enough because
            ' DequeueAll takes every queued message.
            moWaitHandle.WaitOne()
            ProcessInParallel(moQueue.DequeueAll)
        Loop
        ProcessInParallel(moQueue.DequeueAll)
    End Sub

    Private Sub ProcessInParallel(ByVal poList As IEnumerable(Of T))
        Parallel.ForEach(poList,
                         Sub(oMsg As T)
                             moCallbacks(New T() {oMsg})
                         End Sub)
    End Sub
End Class
End Namespace
