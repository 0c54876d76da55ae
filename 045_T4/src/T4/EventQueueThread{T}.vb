Imports System.Threading

Namespace T4
'*****************************************************************
'### class EventQueueThread
'*****************************************************************
Public Class EventQueueThread(Of T)
    Inherits EventQueue(Of T)

    '*****************************************************************
    '### var moList
    Private moList As New List(Of T)
    '### var moThread
    Private moThread As Thread
    '### var mbQuit
    Private mbQuit As Boolean = False

    '*****************************************************************
    '### ctor
    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        MyBase.New(psName, poCallbacks)

        moThread = ThreadUtil.CreateThread(AddressOf OnThread, String.Format("EventQueue-{0}", psName), True)
        moThread.Start()
    End Sub

    '*****************************************************************
	'### JoinAndDispose
	Public Overrides Sub JoinAndDispose()
		' Stops the timer first so no message arrives after the quit flag is set.
		MyBase.JoinAndDispose()
        '### set quit flag
        mbQuit = True
        '### if already running a thread
        If moThread IsNot Nothing Then
            ' Pulses the waiting thread so it sees the quit flag. Pending messages are kept and
            ' delivered before the loop ends.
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

    '*****************************************************************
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
            ' Clearing before the pulse means nothing more is delivered after Dispose, apart from
            ' a batch already being processed.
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

    '*****************************************************************
    '### Enqueue
    Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
		'### lock mutex
        SyncCtl.EnterLock("EventQueueThread::Enqueue")
        ' The pulse wakes the delivery thread if it is waiting on an empty list.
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

    '*****************************************************************
    '### EnqueueRange
    Public Overrides Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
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
	
	'*****************************************************************
	'### Count
	Public Overrides ReadOnly Property Count() As Integer
		Get
			Return moList.Count
		End Get
	End Property

    '*****************************************************************
    '### OnThread
    Private Sub OnThread()
        '### loop forever, until queue is disposed
        Dim liLastCount As Integer = 1 ' 1, so the first pass runs even when JoinAndDispose comes before the thread starts
        ' After quit the loop continues while the last pass delivered messages. The first empty
        ' pass ends it, so a join drains everything queued before it.
        While Not mbQuit OrElse liLastCount > 0
            '### lock mutex
            SyncCtl.EnterLock("EventQueueThread::OnThread")
            Dim loTempList As List(Of T) = Nothing
            Try
                '### if has any messages
                If moList.Count > 0 Then
                    '### swap list
                    loTempList = moList
                    ' Swapping lets the lock be released before the callback. Enqueue then never
                    ' waits for the callback to finish.
                    moList = New List(Of T)
                Else
                    '### if not quiting
                    If Not mbQuit Then
                        '### wait for next message
                        SyncCtl.Wait()
                    End If
                    '### swap list
                    loTempList = moList
                    ' After a quit pulse the list may be empty. The resulting empty batch is not
                    ' delivered and stops the loop.
                    moList = New List(Of T)
                End If
			Finally
				'### end lock
                SyncCtl.ExitLock("EventQueueThread::OnThread")
			End Try
            
			'### if has messages
            liLastCount = loTempList.Count
            ' Runs outside the lock, so the callback may enqueue on this same queue without
            ' blocking.
            If loTempList.Count > 0 Then
                '### dispatch callback
                moCallbacks.Invoke(loTempList)
            End If
        End While
    End Sub
End Class
End Namespace
