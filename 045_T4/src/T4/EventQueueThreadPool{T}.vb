Imports System.Threading

Namespace T4
'*****************************************************************
'### class EventQueueThreadPool
'*****************************************************************
Public Class EventQueueThreadPool(Of T)
    Inherits EventQueue(Of T)

    '*****************************************************************
    '### var moList
	Private moList As New List(Of T)
	'### var mbThreadPool
	Private mbThreadPool As Boolean
	
	'*****************************************************************
	'### ctor
    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        ' Batches are handed to the callback on a thread-pool thread. The flag ensures only one
        ' work item is queued or running at a time.
        MyBase.New(psName, poCallbacks)
    End Sub

    '*****************************************************************
	'### JoinAndDispose
	Public Overrides Sub JoinAndDispose()
		' Stops the timer first so it cannot add more messages.
		MyBase.JoinAndDispose()
		'### Left over asynchronous thread was started in the message callback, then loop here until complete
		While moList.Count > 0 OrElse mbThreadPool
			' Polls every 5 ms until nothing is queued and no work item is out. Calling this from
			' inside the callback never returns, because the flag stays set.
			Call Thread.Sleep(5)
		End While
    End Sub

    '*****************************************************************
    '### Dispose
    Public Overrides Sub Dispose()
        '### call base
        MyBase.Dispose()
		'### lock mutex
        SyncCtl.EnterLock("EventQueueThreadPool::Dispose")
        ' Pending messages are discarded. A queued work item then sees an empty list and clears
        ' the flag without calling back.
        Try
			'### clear list
            moList.Clear()
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::Dispose")
        End Try
    End Sub

    '*****************************************************************
    '### Enqueue
    Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
        '### lock mutex
        SyncCtl.EnterLock("EventQueueThreadPool::Enqueue")
        ' Only the first Enqueue after the flag clears queues a work item. Later ones just add to
        ' the list.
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

    '*****************************************************************
    '### EnqueueRange
    Public Overrides Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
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
	
	'*****************************************************************
	'### Count
	Public Overrides ReadOnly Property Count() As Integer
		Get
			Return moList.Count
		End Get
	End Property

    '*****************************************************************
    '### OnThreadPool
    Private Sub OnThreadPool(ByVal state As Object)
        '### lock mutex
        SyncCtl.EnterLock("EventQueueThreadPool::OnThreadPool")
        Dim loTempList As List(Of T)
        Try
            '### swap list
            loTempList = moList
            ' The callback owns the swapped-out list. New messages go to a fresh list.
            moList = New List(Of T)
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
        ' Rechecked after the callback: anything added while it ran gets a new work item.
        ' Otherwise the flag clears so the next Enqueue dispatches.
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
