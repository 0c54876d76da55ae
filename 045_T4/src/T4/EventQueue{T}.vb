Namespace T4
''' <summary>
''' A Nothing callback is rejected at construction, so subclasses invoke it without a check.
''' StartTimer replaces any running timer and re-enqueues the same message at priority 0. It first
''' fires after piDueTime ms, then every piPeriod ms, on a thread-pool thread. Enqueue and
''' EnqueueRange without a priority pass 0.
''' </summary>
Public MustInherit Class EventQueue(Of T)
    Implements IDisposable
    '### class EventQueue(Of T)
	'### Delegate OnMessages
	Public Delegate Sub OnMessages(ByVal poMsgs As IEnumerable(Of T))

    '### var Name
    Public ReadOnly Name As String
    '### var moCallbacks
    Protected ReadOnly moCallbacks As OnMessages
    '### var SyncCtl
    Protected ReadOnly SyncCtl As SyncController
    '### var moTimer
    Private moTimer As System.Threading.Timer

    '### ctor
    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        '### if given callback is null
        If poCallbacks Is Nothing Then
            '### throw exception
            Throw New Exception("Callback cannot be Nothing")
        End If
        '### set callback delegate
        moCallbacks = poCallbacks
        '### set queu name
        Name = psName
		'### construct SyncController
        SyncCtl = New SyncController(String.Format("EventQueue-{0}", Name))
    End Sub
	
	'### JoinAndDispose
    Public Overridable Sub JoinAndDispose()
        '### release timer
        DisposeTimer()
    End Sub

    '### Dispose
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        '### release timer
        DisposeTimer()
    End Sub

    '### DisposeTimer
	Private Sub DisposeTimer()
		'### try
		Try
			'### if timer
			If moTimer IsNot Nothing Then
				'### dispose and release
                moTimer.Dispose()
				' Cleared so that StopTimer, Dispose and StartTimer can all run repeatedly.
				' Exceptions from disposing the timer are swallowed.
				moTimer = Nothing
			End If
		Catch ex As Exception
			'### ignore
		End Try
	End Sub

    '### Enqueue
    Public Sub Enqueue(ByVal poMsg As T)
        '### call implimentation
		Enqueue(poMsg, 0)
    End Sub
	
	 '### EnqueueRange
    Public Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T))
        '### call implimentation
		EnqueueRange(poMsgs, 0)
    End Sub
    
	'### StartTimer
    Public Sub StartTimer(ByVal piDueTime As Integer, ByVal piPeriod As Integer, ByVal poMsg As T)
		'### if timer
		If moTimer IsNot Nothing Then
			'### dispose existing
			DisposeTimer()
		End If
		'### creare new timer
		moTimer = New System.Threading.Timer(Sub(o) Enqueue(poMsg), poMsg, piDueTime, piPeriod)
    End Sub
	
    '### Enqueue
    Public MustOverride Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
    '### EnqueueRange
    Public MustOverride Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
	'### Count
	Public MustOverride ReadOnly Property Count() As Integer

    '### StopTimer
	Public Sub StopTimer()
        '### release timer
        DisposeTimer()
    End Sub
End Class
End Namespace
