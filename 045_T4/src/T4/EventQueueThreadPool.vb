Imports System.Threading

Namespace T4
''' <summary>
''' At most one thread-pool work item is out at a time, so batches never overlap and keep enqueue
''' order.
''' </summary>
Public Class EventQueueThreadPool
	Inherits EventQueue
	'### class EventQueueThreadPool

    '### var moList
	Private moList As New ArrayList
	'### var mbThreadPool
	Private mbThreadPool As Boolean

	'### ctor
	Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        MyBase.New(psName, poCallbacks)
    End Sub

	'### JoinAndDispose
    Public Overrides Sub JoinAndDispose()
        ' Stops the timer, then polls every 5 ms until the list is empty and no work item is out.
        ' Every queued message is delivered before this returns.
        MyBase.JoinAndDispose()
        '### Left over asynchronous thread was started in the message callback, then loop here until complete
        While moList.Count > 0 OrElse mbThreadPool
            Call Thread.Sleep(5)
        End While
    End Sub

    '### Dispose
    Public Overrides Sub Dispose()
        '### call base
        MyBase.Dispose()
		'### lock mutex
        SyncCtl.EnterLock("EventQueueThreadPool::Dispose")
        ' Pending messages are dropped. A work item already queued finds an empty list, skips the
        ' callback and clears the flag.
        Try
			'### clear list
            moList.Clear()
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::Dispose")
        End Try
    End Sub

    '### Enqueue
    Public Overrides Sub Enqueue(ByVal poMsg As Object)
        '### lock mutex
        SyncCtl.EnterLock("EventQueueThreadPool::Enqueue")
        Try
            '### add to list
            moList.Add(poMsg)
            '### if not yet dispatching a thread on the thread pool
            If Not mbThreadPool Then
                '### dispatch onto thread pool
                mbThreadPool = ThreadPool.QueueUserWorkItem(AddressOf OnThreadPool)
            End If
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::Enqueue")
        End Try
    End Sub

    '### EnqueueRange
    Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
        '### lock mutex
        SyncCtl.EnterLock("EventQueueThreadPool::EnqueueRange")
        Try
            '### add to list
            moList.AddRange(poMsgs)
            '### if not yet dispatching a thread on the thread pool
            If Not mbThreadPool Then
                '### dispatch onto thread pool
                mbThreadPool = ThreadPool.QueueUserWorkItem(AddressOf OnThreadPool)
            End If
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::EnqueueRange")
        End Try
    End Sub
	
	'### Count
	Public Overrides ReadOnly Property Count() As Integer
		Get
			Return moList.Count
		End Get
	End Property

    '### OnThreadPool
    Private Sub OnThreadPool(ByVal state As Object)
        '### lock mutex
        SyncCtl.EnterLock("EventQueueThreadPool::OnThreadPool")
        Dim loTempList As ArrayList
        Try
            '### swap list
            loTempList = moList
            ' Swapped under the lock so the callback gets a list no other thread writes to.
            moList = New ArrayList
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::OnThreadPool")
        End Try

        '### if has messages
        If loTempList.Count > 0 Then
            '### calback
            moCallbacks.Invoke(loTempList)
        End If

        '### lock mutex
        SyncCtl.EnterLock("EventQueueThreadPool::OnThreadPool2")
        ' Messages that arrived during the callback saw the flag set and were not dispatched. This
        ' check queues the next work item for them.
        Try
            '### if has more messages
            If moList.Count > 0 Then
                '### dispatch onto thread pool again
                mbThreadPool = ThreadPool.QueueUserWorkItem(AddressOf OnThreadPool)
            Else
                '### otherwise set as done
                mbThreadPool = False
            End If
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::OnThreadPool2")
        End Try
    End Sub
End Class
End Namespace
