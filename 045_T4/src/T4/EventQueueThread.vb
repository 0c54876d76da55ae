Imports System.Threading

Namespace T4
''' <summary>
''' One dedicated thread delivers batches in enqueue order. The callback runs outside the lock, so
''' it may enqueue more messages itself.
''' </summary>
Public Class EventQueueThread
    Inherits EventQueue
    '### class EventQueueThread

    '### var moList
    Private moList As New ArrayList
    '### var moThread
    Private moThread As Thread
    '### var mbQuit
    Private mbQuit As Boolean = False

    '### ctor
    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        MyBase.New(psName, poCallbacks)

        moThread = ThreadUtil.CreateThread(AddressOf OnThread, String.Format("EventQueue-{0}", psName))
        moThread.Start()
    End Sub
	
	'### JoinAndDispose
    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()
        '### set quit flag
        mbQuit = True
        '### if already running a thread
        If moThread IsNot Nothing Then
            ' Wakes a waiting thread so it sees the quit flag. Unlike Dispose, the pending list is
            ' kept and delivered before the loop ends.
            SyncCtl.EnterLock("EventQueueThread::JoinAndDispose")
            Try
                SyncCtl.PulseAll()
            Finally
                SyncCtl.ExitLock("EventQueueThread::JoinAndDispose")
            End Try
            '### release thread
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    '### Dispose
    Public Overrides Sub Dispose()
        '### call base
        MyBase.Dispose()
        '### set quit flag
        mbQuit = True
        '### if already running a thread
        If moThread IsNot Nothing Then
			'### lock mutex
            SyncCtl.EnterLock("EventQueueThread::Dispose")
            ' The list is cleared before the wake-up, so nothing further is delivered and the
            ' thread leaves its loop.
            Try
				'### clear list
                moList.Clear()
				'### pulse all threads
                SyncCtl.PulseAll()
			'### end lock
            Finally
                SyncCtl.ExitLock("EventQueueThread::Dispose")
            End Try
            '### release thread
            ThreadUtil.StopThread(moThread)
		End If
    End Sub

    '### Enqueue
    Public Overrides Sub Enqueue(ByVal poMsg As Object)
		'### lock mutex
        SyncCtl.EnterLock("EventQueueThread::Enqueue")
        Try
			'### add to list
            moList.Add(poMsg)
			'### pulse for async thread
            SyncCtl.PulseAll()
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueThread::Enqueue")
        End Try
    End Sub

    '### EnqueueRange
    Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
		'### lock mutex
        SyncCtl.EnterLock("EventQueueThread::EnqueueRange")
        Try
			'### add to list
            moList.AddRange(poMsgs)
			'### pulse for async thread
            SyncCtl.PulseAll()
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueThread::EnqueueRange")
        End Try
    End Sub

    '### Count
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

    '### OnThread
    Private Sub OnThread()
        '### loop forever, until queue is disposed
        Dim liLastCount As Integer = 1 ' 1, so the first pass runs even when JoinAndDispose comes before the thread starts
        ' After quit the loop runs again while the last pass delivered something. One pass with an
        ' empty batch ends it, which drains messages queued before the join.
        While Not mbQuit OrElse liLastCount > 0
            '### lock mutex
            SyncCtl.EnterLock("EventQueueThread::OnThread")
            Dim loTempList As ArrayList = Nothing
            Try
                '### if has any messages
                If moList.Count > 0 Then
                    '### swap list
                    loTempList = moList
                    ' Swapping instead of copying lets the lock be released before the callback.
                    ' The handed list is never touched by the queue again.
                    moList = New ArrayList
                Else
                    '### if not quiting
                    If Not mbQuit Then
                        '### wait for next message
                        SyncCtl.Wait()
                    End If
                    '### swap list
                    loTempList = moList
                    ' After a quit wake-up the list may be empty. That empty batch is swapped but
                    ' not delivered, and ends the loop.
                    moList = New ArrayList
                End If
			Finally
				'### end lock
                SyncCtl.ExitLock("EventQueueThread::OnThread")
			End Try
            
			'### if has messages
            liLastCount = loTempList.Count
            ' Called outside the lock, so other threads can keep enqueuing while the batch is
            ' processed.
            If loTempList.Count > 0 Then
                '### dispatch callback
                moCallbacks.Invoke(loTempList)
            End If
        End While
    End Sub
End Class
End Namespace
