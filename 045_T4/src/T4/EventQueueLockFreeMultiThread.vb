' Dispatches messages to the callback from a pool of worker threads that share one LockFreeQueue
' and one AutoResetEvent. Enqueue and EnqueueRange push and signal; each worker dequeues one
' message at a time, invokes the callback with a one-element array, and waits when the queue is
' empty. Setting mbQuit refuses new messages and ends the worker loops, and each worker then
' drains what remains. Obsolete with True makes any reference to the class a compile error.
Imports System.Threading

Namespace T4
<Obsolete("DO NOT USE", True)>
Public Class EventQueueLockFreeMultiThread
    Inherits EventQueue

    Private moQueue As New LockFreeQueue
    Private moThreads As New List(Of Thread)
    Private mbQuit As Boolean = False
    Private moWaitHandle As New AutoResetEvent(False)

    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages, ByVal iThreadCount As Integer)
        MyBase.New(psName, poCallbacks)

        For i As Integer = 0 To iThreadCount - 1
            Dim loThread As Thread = ThreadUtil.CreateThread(AddressOf OnThread, String.Format("EventQueue-{0}-{1}", psName, i + 1), True)
            moThreads.Add(loThread)
            loThread.Start()
        Next i
    End Sub

    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()

        ' A second JoinAndDispose or Dispose call returns here.
        If mbQuit Then Return
        mbQuit = True

        ' An AutoResetEvent frees one waiter per Set, so it is set once per worker to wake every
        ' sleeping thread.
        For Each loThread In moThreads
            moWaitHandle.Set()
        Next

        For Each loThread In moThreads
            moWaitHandle.Set()
            ThreadUtil.StopThread(loThread)
        Next
        moThreads.Clear()
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()

        If mbQuit Then Return
        mbQuit = True

        For Each loThread In moThreads
            moWaitHandle.Set()
        Next

        For Each loThread As Threading.Thread In moThreads
            moWaitHandle.Set()
            ThreadUtil.StopThread(loThread)
        Next
        moThreads.Clear()
    End Sub

    Public Overrides Sub Enqueue(ByVal poMsg As Object)
        If mbQuit Then Return

        moQueue.Enqueue(poMsg)
        moWaitHandle.Set()
    End Sub

    Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
        If mbQuit Then Return

        moQueue.EnqueueRange(poMsgs)
        moWaitHandle.Set()
    End Sub

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return -1
        End Get
    End Property

    Private Sub OnThread()
        Dim loMsg As Object = Nothing

        Do Until mbQuit
            'get the top call-back
            loMsg = moQueue.Dequeue()
            If loMsg Is Nothing Then
                moWaitHandle.WaitOne()
            Else
                'dispatch
                moCallbacks.Invoke(New Object() {loMsg})
            End If
        Loop

        ' Draining after quit still dispatches messages that were queued before mbQuit was set.
        loMsg = moQueue.Dequeue()
        Do While loMsg IsNot Nothing
            moCallbacks.Invoke(New Object() {loMsg})
            loMsg = moQueue.Dequeue()
        Loop
    End Sub
End Class
End Namespace
