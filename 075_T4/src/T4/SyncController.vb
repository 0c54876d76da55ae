' Wraps one Monitor on a private object as a named, re-entrant, exclusive lock, and records which
' tags hold it for diagnostics. EnterLock, which both the read and write variants call, waits
' without limit and traces warnings and then errors while blocked; once the lock is held it pushes
' the caller's tag. ExitLock pops that tag and releases one level. Each successful entry needs
' exactly one ExitLock on the same thread, in reverse order of entry. Pulse and Wait use Monitor
' signalling on the same object, so they must be called while the lock is held.
Namespace T4
Public Class SyncController

    ''' <summary>
    ''' Private, so no outside code can lock the same object.
    ''' </summary>
    Private ReadOnly moSyncRoot As New Object
    Private moLockOwner As System.Threading.Thread
    ''' <summary>
    ''' Readable text of the same tags: entering "A" then "B" gives "A, B, ".
    ''' </summary>
    Private msLockOwnerTag As String
    ''' <summary>
    ''' Stack with one tag per entry, nested entries by the owning thread included; ExitLock
    ''' compares its tag against the top.
    ''' </summary>
    Private moLockOwnerTags As New List(Of String)

    ''' <summary>
    ''' The first attempt in EnterLock waits 1 ms before the slow path with logging begins.
    ''' </summary>
    Const cInitialTimeout = 1

    Public ReadOnly Name As String

    Sub New(psName As String)
        Name = psName
    End Sub

    ''' <summary>
    ''' Read and write entries take the same exclusive lock, so readers also exclude each other.
    ''' </summary>
    Sub EnterWriteLock(psTag As String, Optional piTimeout As Integer = -1)
        Me.EnterLock(psTag)
    End Sub

    Sub EnterReadLock(psTag As String, Optional piTimeout As Integer = -1)
        Me.EnterLock(psTag)
    End Sub

    ''' <summary>
    ''' Returns at once; on True the caller owns the lock and must call ExitLock with the same tag.
    ''' </summary>
    Function TryEnterLock(psTag As String) As Boolean

        Dim lblnOK As Boolean
        lblnOK = Threading.Monitor.TryEnter(moSyncRoot, 0)

        If lblnOK Then
            moLockOwner = System.Threading.Thread.CurrentThread
            moLockOwnerTags.Add(psTag)

            msLockOwnerTag &= psTag & ", "
        End If

        Return lblnOK

    End Function

    ''' <summary>
    ''' Marked obsolete as an error, so any call to this overload fails to compile.
    ''' </summary>
    <Obsolete("Do not use", True)> _
    Function TryEnterLock(psTag As String, piMillisecondsTimeout As Integer) As Boolean

        Dim lblnOK As Boolean

        lblnOK = Threading.Monitor.TryEnter(moSyncRoot, piMillisecondsTimeout)

        If lblnOK Then
            moLockOwner = System.Threading.Thread.CurrentThread
            moLockOwnerTags.Add(psTag)

            msLockOwnerTag &= psTag & ", "
        End If

        Return lblnOK

    End Function

    ''' <summary>
    ''' Monitor is re-entrant, so a thread that already holds the lock gets in on the first attempt
    ''' and adds another tag.
    ''' </summary>
    Sub EnterLock(psTag As String)
        Dim lsLockOwnerTag As String
        Dim lsCurrentOwnerTag As String
        Dim liTimeout As Integer
        Dim loThread As System.Threading.Thread
        Dim loLockTimer As PerformanceTimer
        Dim liCurrentTimeout As Integer
        Dim liElapsed As Integer
        Dim lblnLocked As Boolean
        Dim liWarningOutputTimeout As Integer

        ' Snapshot of the holders, read without the lock and used only in trace messages.
        lsLockOwnerTag = Me.msLockOwnerTag

        liTimeout = cInitialTimeout
        If Not Threading.Monitor.TryEnter(moSyncRoot, liTimeout) Then

            loLockTimer = New PerformanceTimer(True)

            liWarningOutputTimeout = 0

            ' Thread already locked... Is this our thread?

            lsCurrentOwnerTag = Me.msLockOwnerTag
            If Not String.IsNullOrEmpty(lsCurrentOwnerTag) Then
                lsLockOwnerTag = lsCurrentOwnerTag
            End If

            ' Later attempts wait 10 ms each. There is no overall limit, so the loop ends only
            ' when the lock is obtained.
            liCurrentTimeout = 10

            Do
                ' Thread not locked. But who has it?
                lblnLocked = Threading.Monitor.TryEnter(moSyncRoot, liCurrentTimeout)
                ' Milliseconds elapsed since blocking began, plus one.
                liElapsed = Convert.ToInt32(loLockTimer.StopMilliseconds()) + 1
                If lblnLocked Then
                    Trace.WriteLine($"SyncController::EnterLock [{Me.Name}] Thread [{System.Threading.Thread.CurrentThread.GetHashCode.ToString}, {System.Threading.Thread.CurrentThread.Name}] Tag [{psTag}] lock obtained after {liElapsed}ms. Was locked by [{lsLockOwnerTag}]", "Warning")
                    Exit Do
                Else

                    lsCurrentOwnerTag = Me.msLockOwnerTag
                    If Not String.IsNullOrEmpty(lsCurrentOwnerTag) Then
                        lsLockOwnerTag = lsCurrentOwnerTag
                    End If

                    loThread = moLockOwner

                    ' Past 5 s, an error with this thread's stack is traced at most once a second;
                    ' between 1 and 5 s, a warning at most every 100 ms. The last output time
                    ' carries over, so a warning at 4950 ms delays the first error until after
                    ' 5950 ms.
                    If liElapsed > 5000 Then ' > 5 seconds
                        If liElapsed > (liWarningOutputTimeout + 1000) Then

                            Trace.WriteLine($"SyncController::EnterLock [{Me.Name}] Thread [{System.Threading.Thread.CurrentThread.GetHashCode.ToString}, {System.Threading.Thread.CurrentThread.Name}] Tag [{psTag}] unable to obtain lock after {liElapsed}ms.{System.Environment.NewLine}Lock owner: {If(loThread IsNot Nothing, $"[{loThread.GetHashCode.ToString}, {loThread.Name}]", "<error>")} {Me.msLockOwnerTag}, Last blocked by: {lsLockOwnerTag}{System.Environment.NewLine}My stack: {System.Environment.StackTrace}", "Error")
                            liWarningOutputTimeout = liElapsed
                        End If
                    ElseIf liElapsed > 1000 Then ' > 1 seconds

                        If liElapsed > (liWarningOutputTimeout + 100) Then
                            Trace.WriteLine($"SyncController::EnterLock [{Me.Name}] Thread [{System.Threading.Thread.CurrentThread.GetHashCode.ToString}, {System.Threading.Thread.CurrentThread.Name}] Tag [{psTag}] unable to obtain lock after {liElapsed}ms.{System.Environment.NewLine}Lock owner: {If(loThread IsNot Nothing, $"[{loThread.GetHashCode.ToString}, {loThread.Name}]", "<error>")}, Last blocked by: {lsLockOwnerTag}", "Warning")
                            liWarningOutputTimeout = liElapsed
                        End If

                    End If
                End If
            Loop

        End If

        ' Owner details are updated only after the lock is held, so they describe the current
        ' holder.
        moLockOwner = System.Threading.Thread.CurrentThread
        moLockOwnerTags.Add(psTag)

        msLockOwnerTag &= psTag & ", "


    End Sub

    ''' <summary>
    ''' A mismatched tag is traced, but the top tag is still removed, so the stack shrinks by one.
    ''' </summary>
    Sub ExitLock(psTag As String)

        Dim lsLastTag As String
        Dim liPosn As Integer

        If moLockOwnerTags.Count = 0 Then
            Trace.WriteLine($"SyncController::ExitLock [{Me.Name}] Tag [{psTag}] Called without previous EnterLock!", "Error")
        Else

            lsLastTag = moLockOwnerTags(moLockOwnerTags.Count - 1)
            If lsLastTag <> psTag Then
                Trace.WriteLine($"SyncController::ExitLock [{Me.Name}] Tag [{psTag}] Called but last tag is [{lsLastTag}]!", "Error")
            End If

            moLockOwnerTags.RemoveAt(moLockOwnerTags.Count - 1)

            If moLockOwnerTags.Count = 0 Then
                moLockOwner = Nothing
            End If

            ' With "A, B, " and tag "B", LastIndexOf gives 3 and Left keeps "A, ".
            liPosn = msLockOwnerTag.LastIndexOf(psTag)
            If liPosn >= 0 Then
                msLockOwnerTag = Left(msLockOwnerTag, liPosn)
            End If
        End If

        ' Runs in every branch; Monitor.Exit throws SynchronizationLockException when the calling
        ' thread does not hold the lock.
        Threading.Monitor.Exit(moSyncRoot)

    End Sub

    Sub Pulse()

        Threading.Monitor.Pulse(moSyncRoot)

    End Sub

    Sub PulseAll()

        Threading.Monitor.PulseAll(moSyncRoot)

    End Sub

    ''' <summary>
    ''' Monitor.Wait releases the lock fully, even if it was entered more than once, and takes it
    ''' back before returning; the tag records are left unchanged meanwhile.
    ''' </summary>
    Function Wait() As Boolean

        Return Threading.Monitor.Wait(moSyncRoot)

    End Function

    ''' <summary>
    ''' Returns False if the timeout in milliseconds passed before a pulse; the lock is taken back
    ''' either way.
    ''' </summary>
    Function Wait(piTimeout As Integer) As Boolean

        Return Threading.Monitor.Wait(moSyncRoot, piTimeout)

    End Function

End Class
End Namespace
