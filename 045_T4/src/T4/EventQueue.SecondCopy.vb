Namespace T4
''' <summary>
''' Untyped base: batches reach the callback as an ICollection. The constructor throws on a Nothing
''' callback, so subclasses never check it.
''' </summary>
Public MustInherit Class EventQueue
	'### class EventQueue
    '### Delegate OnMessages
	Public Delegate Sub OnMessages(ByVal poMsgs As ICollection)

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
		'### Set delegate
        moCallbacks = poCallbacks
		'### Set name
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
    Public Overridable Sub Dispose()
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
				' Cleared after disposal so a second Dispose or JoinAndDispose skips it. Errors
				' from disposing are ignored.
				moTimer = Nothing
			End If
		Catch ex As Exception
			'### ignore
		End Try
	End Sub

    '### Enqueue
    Public MustOverride Sub Enqueue(ByVal poMsg As Object)
    '### EnqueueRange
    Public MustOverride Sub EnqueueRange(ByVal poMsgs As ICollection)
	
	'### Count
	Public MustOverride ReadOnly Property Count() As Integer
End Class
End Namespace
