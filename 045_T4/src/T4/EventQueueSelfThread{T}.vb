Imports System.Threading

Namespace T4
''' <summary>
''' Same scheme as the untyped queue. The callback gets a List(Of T) and must call CallbackComplete
''' before further batches are delivered.
''' </summary>
Public Class EventQueueSelfThread(Of T)
Inherits EventQueue(Of T)
    '### class EventQueueSelfThread(Of T)

    '### var moList
    Private moList As New List(Of T)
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
        ' Pending messages are discarded. The batch already held by the callback is left alone.
        Try
            '### Clear list of pending msgs
            moList.Clear()
		'### end lock
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::Dispose")
        End Try
    End Sub

    '### Enqueue
    Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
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
    Public Overrides Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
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
            Dim loTempList As List(Of T) = moList
            ' Swapping hands the callback a list that Enqueue no longer writes to.
            moList = New List(Of T)
            '### callback with msgs
            mbAsyncThread = True
            moCallbacks.Invoke(loTempList)
            ' Stays True until CallbackComplete, so later messages wait instead of nesting a
            ' second callback.
            Return mbAsyncThread
        End If
        ' Nothing to deliver, so the in-flight mark is cleared.
        Return False
    End Function

    '### CallbackComplete
    Public Sub CallbackComplete(ByVal pbContinue As Boolean)
        '### lock mutex
        SyncCtl.EnterLock("EventQueueSelfThread::CallbackComplete")
        ' False stops delivery. Queued messages wait for the next Enqueue.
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
