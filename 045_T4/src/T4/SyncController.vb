' Wraps a Monitor on a private object as a named, reentrant lock. It records which thread and
' which tags hold the lock so that slow acquisitions can be traced with their likely cause.
' EnterLock, and the EnterReadLock/EnterWriteLock aliases that take the same exclusive lock, wait
' without limit and log while waiting. ExitLock must be called once per entry with the matching
' tag, last in first out. Pulse, PulseAll and Wait act on the same monitor.
Namespace T4
  Public Class SyncController
    Private ReadOnly moSyncRoot As New Object
    Private moLockOwner As Threading.Thread
    ''' <summary>
    ''' These owner records are written only by a thread that has just acquired the lock or is about
    ''' to release it. Waiting threads read them only to build log messages.
    ''' </summary>
    Private msLockOwnerTag As String
    Private moLockOwnerTags As New List(Of String)
    ''' <summary>
    ''' In milliseconds: the first attempt waits 1ms before EnterLock falls into its logging loop.
    ''' </summary>
    Private Const cInitialTimeout = 1 ' Default initial time to wait for the lock
    Public ReadOnly Name As String

    Public Sub New(psName As String)
      Name = psName
    End Sub

    ' New names that match most other things
    Public Sub EnterWriteLock(psTag As String, Optional piTimeout As Integer = -1)
      EnterLock(psTag)
    End Sub

    Public Sub EnterReadLock(psTag As String, Optional piTimeout As Integer = -1)
      EnterLock(psTag)
    End Sub

    ''' <summary>
    ''' Returns at once with a zero timeout. On success it records owner and tag exactly as
    ''' EnterLock does, so it needs a matching ExitLock with the same tag.
    ''' </summary>
    Public Function TryEnterLock(psTag As String) As Boolean
      Dim bLocked As Boolean = Threading.Monitor.TryEnter(moSyncRoot, 0)
      If bLocked Then
        moLockOwner = Threading.Thread.CurrentThread
        moLockOwnerTags.Add(psTag)
        msLockOwnerTag &= psTag & ", "
      End If
      Return bLocked

    End Function

    ''' <summary>
    ''' Obsolete with error set to True, so any call to this overload fails to compile.
    ''' </summary>
    <Obsolete("Do not use", True)>
    Public Function TryEnterLock(ByVal psTag As String, ByVal piMillisecondsTimeout As Integer) As Boolean
      Dim bLocked As Boolean = Threading.Monitor.TryEnter(moSyncRoot, piMillisecondsTimeout)
      If bLocked Then
        moLockOwner = Threading.Thread.CurrentThread
        moLockOwnerTags.Add(psTag)
        msLockOwnerTag &= psTag & ", "
      End If
      Return bLocked

    End Function

    ''' <summary>
    ''' Monitor is reentrant, so the owning thread may enter again. Each entry pushes psTag onto
    ''' moLockOwnerTags and appends "tag, " to msLockOwnerTag. Example: entering with "A" then "B"
    ''' gives the text "A, B, ".
    ''' </summary>
    Public Sub EnterLock(ByVal psTag As String)

      Dim sLastOwnerTag As String = msLockOwnerTag

      If Not Threading.Monitor.TryEnter(moSyncRoot, cInitialTimeout) Then

        Dim oTimer As New PerformanceTimer(True)
        Dim iErrorLockingThreshold As Integer = 0

        ' The first acquistion did not work, so now we will try and starve  off other threads while we report on delays
        If Not String.IsNullOrEmpty(msLockOwnerTag) Then
          sLastOwnerTag = msLockOwnerTag ' In case the thread owning the lock releases it while we are in this loop
        End If
        Dim iInitialTimeout As Integer = 10
        Dim iElapsedTime As Integer
        Dim bLocked As Boolean

        Do
          ' The loop ends only once the lock is obtained; there is no time-out. Each try waits up
          ' to 10ms, and the elapsed time is read after every try.
          bLocked = Threading.Monitor.TryEnter(moSyncRoot, iInitialTimeout)

          iElapsedTime = CInt(oTimer.StopMilliseconds) + 1

          If bLocked Then
            ' Reached only after the 1ms first try failed, so every delayed acquisition logs a
            ' warning naming the tag that last held the lock.
            Trace.WriteLine(String.Format("SyncController::EnterLock [{0}] Thread [{1}, {2}] Tag [{3}] lock obtained after {4}ms. Was locked by [{5}]",
                              Name, Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag, iElapsedTime, sLastOwnerTag), "Warning")
            Exit Do
          Else
            ' Save the last owner tag as the current owner sometimes clears as it releases the lock before we get a chance to grab it
            If Not String.IsNullOrEmpty(msLockOwnerTag) Then
              sLastOwnerTag = msLockOwnerTag
            End If

            Dim oLocalLockOwner As Threading.Thread = moLockOwner

            ' Past 5000ms an error with this thread's stack is logged at most once per extra
            ' second. Between 1000 and 5000ms a warning is logged at most once per extra 100ms.
            ' Both share iErrorLockingThreshold: if the last warning set it to 4950, the first
            ' error appears only after 5950ms.
            If iElapsedTime > 5000 Then

              Dim sLockOwner As String
              If oLocalLockOwner Is Nothing Then
                sLockOwner = "<error>"
              Else
                sLockOwner = String.Format("[{0}, {1}]", oLocalLockOwner.GetHashCode.ToString, oLocalLockOwner.Name)
              End If

              If iElapsedTime > iErrorLockingThreshold + 1000 Then
                Trace.WriteLine(String.Format("SyncController::EnterLock [{0}] Thread [{1}, {2}] Tag [{3}] unable to obtain lock after {4}ms.{7}Lock owner: {5} {8}, Last blocked by: {9}{7}My stack: {6}", Name, Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag, iElapsedTime, sLockOwner, Environment.StackTrace, Environment.NewLine, msLockOwnerTag, sLastOwnerTag), "Error")
                iErrorLockingThreshold = iElapsedTime
              End If

            ElseIf iElapsedTime > 1000 Then

              Dim sLockOwner As String
              If oLocalLockOwner Is Nothing Then
                sLockOwner = "<error>"
              Else
                sLockOwner = String.Format("[{0}, {1}]", oLocalLockOwner.GetHashCode.ToString, oLocalLockOwner.Name)
              End If
              If iElapsedTime > iErrorLockingThreshold + 100 Then
                Trace.WriteLine(String.Format("SyncController::EnterLock [{0}] Thread [{1}, {2}] Tag [{3}] unable to obtain lock after {4}ms.{6}Lock owner: {5}, Last blocked by: {7}", Name, Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag, iElapsedTime, sLockOwner, Environment.NewLine, sLastOwnerTag), "Warning")
                iErrorLockingThreshold = iElapsedTime
              End If

            End If

          End If
        Loop

      End If
      ' Recorded after the lock is held, on both the fast path and the slow path.
      moLockOwner = Threading.Thread.CurrentThread
      moLockOwnerTags.Add(psTag)
      msLockOwnerTag &= psTag & ", "
    End Sub

    ''' <summary>
    ''' Pops the most recent tag; a mismatched tag is logged, but the top entry is still removed.
    ''' The owner is cleared only when the last nested entry leaves.
    ''' </summary>
    Public Sub ExitLock(psTag As String)

      If moLockOwnerTags.Count = 0 Then
        Trace.WriteLine(String.Format("SyncController::ExitLock [{0}] Tag [{1}] Called without previous EnterLock!", Name, psTag), "Error")
      Else

        Dim sLastTag = moLockOwnerTags(moLockOwnerTags.Count - 1)
        If sLastTag <> psTag Then
          Trace.WriteLine(String.Format("SyncController::ExitLock [{0}] Tag [{1}] Called but last tag is [{2}]!", Name, psTag, sLastTag), "Error")
        End If

        moLockOwnerTags.RemoveAt(moLockOwnerTags.Count - 1)

        If moLockOwnerTags.Count = 0 Then
          moLockOwner = Nothing
        End If

        ' Cuts the text at the last occurrence of psTag, dropping the tag and anything after it:
        ' "A, B, " exiting B leaves "A, ".
        Dim nLastIndexOf = msLockOwnerTag.LastIndexOf(psTag)
        If nLastIndexOf >= 0 Then
          msLockOwnerTag = Left(msLockOwnerTag, nLastIndexOf)
        End If
      End If

      ' Runs in every branch. Monitor throws SynchronizationLockException if the calling thread
      ' does not hold the lock.
      Threading.Monitor.Exit(moSyncRoot)

    End Sub

    ''' <summary>
    ''' Pulse, PulseAll and Wait require the caller to hold the lock. Wait releases it while blocked
    ''' and reacquires it before returning, without changing the owner and tag records.
    ''' </summary>
    Public Sub Pulse()
      Threading.Monitor.Pulse(moSyncRoot)
    End Sub

    Public Sub PulseAll()
      Threading.Monitor.PulseAll(moSyncRoot)
    End Sub

    Public Function Wait() As Boolean
      Return Threading.Monitor.Wait(moSyncRoot)
    End Function

    ''' <summary>
    ''' Returns False if piTimeout milliseconds pass without a pulse. The lock is reacquired in
    ''' either case.
    ''' </summary>
    Public Function Wait(ByVal piTimeout As Integer) As Boolean
      Return Threading.Monitor.Wait(moSyncRoot, piTimeout)
    End Function

  End Class

End Namespace
