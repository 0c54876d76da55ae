Imports System.Threading

Namespace T4
''' <summary>
''' Callbacks run on the thread that calls Enqueue, EnqueueRange or CallbackComplete, while the
''' queue lock is held. After a batch is handed out, later messages only pile up until
''' CallbackComplete is called.
''' </summary>
Public Class EventQueueSelfThread
Inherits EventQueue
    '### class EventQueueSelfThread
	'Very similar to class EventQueueThreadPool where there is a callback delegate and state to hold
	'items to be delivered.  However EventQueueSelfThread doesn't hand off to another thread but
	'infact the message is handed off on the immediate caller of Enqueue, but in fact it would
	'be synchronous call-back if Enqueue is only ever called from a single thread and does not
	'nest calls for messages to be delivered.  If the callback does enqueue messages on the
	'same message queue then it saves it up until the primary thread has completed the callback.
	'It is essentially queue with automatic catch-up when messages nest or the Enqueue occurs
	'from multiple threads.

    '### var moList
    Private moList As New ArrayList
    '### var mbAsyncThread
    Private mbAsyncThread As Boolean

    '### ctor
	Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
		MyBase.New(psName, poCallbacks)
	End Sub

    '### JoinAndDispose
    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()
        'Left over asynchronous thread was started in the message callback, then loop here until complete
        While moList.Count > 0 AndAlso mbAsyncThread
            Call Thread.Sleep(5)
        End While
    End Sub

    '### Dispose
    Public Overrides Sub Dispose()
        '### Call base Dispose
        MyBase.Dispose()
		'### lock mutex
        SyncCtl.EnterLock("EventQueueSelfThread::Dispose")
        ' Pending messages are dropped, not delivered. A batch already handed to the callback is
        ' not affected.
        Try
            '### Clear list of pending ArrayList
            moList.Clear()
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::Dispose")
        End Try
    End Sub

    '### Enqueue
    Public Overrides Sub Enqueue(ByVal poMsg As Object)
        '### Lock mutex
        SyncCtl.EnterLock("EventQueueSelfThread::Enqueue")
        Try
            '### add to list of pending msgs
            moList.Add(poMsg)
            '### if not yet dispatching async thread
            If Not mbAsyncThread Then
                '### dispatch async thread
                mbAsyncThread = OnAsyncThread()
            End If
        Finally
            '### end lock
            SyncCtl.ExitLock("EventQueueSelfThread::Enqueue")
        End Try
    End Sub

    '### EnqueueRange
    Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
        '### lock mutex
        SyncCtl.EnterLock("EventQueueSelfThread::EnqueueRange")
        Try
            '### add all
            moList.AddRange(poMsgs)
            '### if not yet dispatching async thread
            If Not mbAsyncThread Then
                '### dispatch async thread
                mbAsyncThread = OnAsyncThread()
            End If
			'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::EnqueueRange")
        End Try
    End Sub

    '### Count
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

    '### OnAsyncThread
    Private Function OnAsyncThread() As Boolean
        '### if has more messages
        If moList.Count > 0 Then
            '### swap list
            Dim loTempList As ArrayList = moList
            ' A fresh list is swapped in so the callback owns the batch it gets. Messages queued
            ' meanwhile go to the new list.
            moList = New ArrayList
            '### callback with msgs
            mbAsyncThread = True
            moCallbacks.Invoke(loTempList)
            ' True marks a batch as in flight. Until CallbackComplete runs, Enqueue only adds to
            ' the list. CallbackComplete may already have run inside the callback.
            Return mbAsyncThread
        End If
        ' False on an empty list clears the in-flight mark, so the next Enqueue delivers at once.
        Return False
    End Function

    '### CallbackComplete
    Public Sub CallbackComplete(ByVal pbContinue As Boolean)
        '### lock mutex
        SyncCtl.EnterLock("EventQueueSelfThread::CallbackComplete")
        ' With False, anything still in the list stays there until the next Enqueue triggers
        ' delivery.
        Try
            '### if has more messages
            If pbContinue Then
                '### callback again
                mbAsyncThread = OnAsyncThread()
            Else
                '### done
                mbAsyncThread = False
            End If
        '### end lock
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::CallbackComplete")
        End Try
    End Sub
End Class
End Namespace
