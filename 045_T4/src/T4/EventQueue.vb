Imports System.Threading

Namespace T4
''' <summary>
''' Base for queues that hand messages to a callback on a background thread. Subclasses own the
''' queue and thread, while this class holds the name, the callback and an optional repeating timer.
''' </summary>
Public MustInherit Class EventQueue
    Implements IDisposable

#Region " Delegate "

    ''' <summary>
    ''' Delegate for registered callbacks.
    ''' </summary>
    ''' <param name="poMsgs">the list of messages dsipatched</param>
    Public Delegate Sub OnMessages(ByVal poMsgs As ICollection)

#End Region

#Region " Member Variables "

    Public ReadOnly Name As String
    Protected ReadOnly moCallbacks As OnMessages
    Protected ReadOnly SyncCtl As SyncController

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="psName">to name this publisher</param>
    ''' <param name="poCallbacks">the list of callbacks to dispatch events to</param>
    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        ' The callback is checked once here so subclasses can invoke it without null checks.
        If poCallbacks Is Nothing Then Throw New Exception("Callback cannot be Nothing")

        moCallbacks = poCallbacks
        Name = psName
        SyncCtl = New SyncController(String.Format("EventQueue-{0}", Name))
    End Sub

#End Region

#Region " Interface "

    ''' <summary>
    ''' Enqueue the given message to be dispatched to registered listeners.
    ''' </summary>
    ''' <param name="poMsg">the message to enqueue</param>
    ''' <remarks>the message should be already initialisd before it is queued</remarks>
    Public MustOverride Sub Enqueue(ByVal poMsg As Object)

    ''' <summary>Add the given collection of messages to be dispatched to registered listeners.</summary>
    ''' <param name="poMsgs">The collection of messages to enqueue for dispatching.</param>
    Public MustOverride Sub EnqueueRange(ByVal poMsgs As ICollection)

    ''' <summary>Dispose the service when it is no longer required.</summary>
    ''' <remarks>
    ''' This method performs cleanup of the resources and enforces a join
    ''' on all threads before returning.
    ''' </remarks>
    Public Overridable Sub JoinAndDispose()
        'stop the timer
        DisposeTimer()
    End Sub

    ''' <summary>Dispose the service when it is no longer required.</summary>
    ''' <remarks>
    ''' This method performs cleanup of the resources and DOES NOT enforce 
    ''' a join on all threads before exiting.  This method is an immediate 
    ''' shutdown of the service.
    ''' </remarks>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        'stop the timer
        DisposeTimer()
    End Sub

    ''' <summary>
    ''' Both dispose paths and StopTimer go through here. Setting moTimer to Nothing makes repeat
    ''' calls harmless, and errors are swallowed so shutdown carries on.
    ''' </summary>
    Private Sub DisposeTimer()
        Try
            If moTimer IsNot Nothing Then
                moTimer.Dispose()
                moTimer = Nothing
            End If
        Catch ex As Exception
            'don't care
        End Try
    End Sub

    ''' <summary>Get the number of items waiting to be dispatched.</summary>
    Public MustOverride ReadOnly Property Count() As Integer

#Region " Timer "

    Private moTimer As Timer

    ''' <summary>
    ''' Start a timer to dispatch to registered callbacks at regular intervals.
    ''' </summary>
    ''' <param name="piDueTime">The delay, in milliseconds, before the first dispatch</param>
    ''' <param name="piPeriod">The interval between dispatches</param>
    ''' <param name="poMsg">The message to dispatch.</param>
    Public Sub StartTimer(ByVal piDueTime As Integer, ByVal piPeriod As Integer, ByVal poMsg As Object)
        ' Only one timer runs per queue; a new start replaces the old one.
        If moTimer IsNot Nothing Then DisposeTimer()

        'create a new timer
        moTimer = New Timer(New TimerCallback(AddressOf OnTimer), poMsg, piDueTime, piPeriod)
    End Sub

    Private Sub OnTimer(ByVal state As Object)
        ' The timer message goes through the normal Enqueue, so it is delivered on the dispatch
        ' thread after messages already queued.
        Enqueue(state)
    End Sub

    ''' <summary>Stop a previously started timer.</summary>
    Public Sub StopTimer()
        DisposeTimer()
    End Sub

#End Region

#End Region

End Class
End Namespace
