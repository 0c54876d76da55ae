' Creates named threads, keeps a registry of them so they can be stopped one at a time or all
' together at shutdown, and tears down trace listeners. CreateThread configures a thread,
' registers it and returns it unstarted. StopThread unregisters a thread, waits up to a timeout,
' then aborts it. StopAllThreads stops each registered thread with a 10 ms wait. Each stopping
' step swallows its own exceptions so the later steps still run.
Namespace T4
    Public Class ThreadUtil
        ''' <summary>
        ''' Used as a thread-safe set, with each thread as both key and value; a thread that ends on
        ''' its own stays registered until StopThread removes it.
        ''' </summary>
        Private Shared moThreads As New Concurrent.ConcurrentDictionary(Of Threading.Thread, Threading.Thread)

        Public Shared Function CreateThread(start As Threading.ThreadStart,
                                            psName As String) As Threading.Thread
            Return CreateThread(start, psName, False, Threading.ThreadPriority.Normal)
        End Function

        Public Shared Function CreateThread(start As Threading.ThreadStart,
                                            psName As String,
                                            pbIsBackground As Boolean) As Threading.Thread
            Return CreateThread(start, psName, pbIsBackground, Threading.ThreadPriority.Normal)
        End Function

        Public Shared Function CreateThread(start As Threading.ThreadStart,
                                            psName As String,
                                            pbIsBackground As Boolean,
                                            penPriority As System.Threading.ThreadPriority) As Threading.Thread
            ' The caller must still call Start; background threads do not keep the process alive.
            Dim oThread As New Threading.Thread(start)
            oThread.Name = psName
            oThread.Priority = penPriority
            oThread.IsBackground = pbIsBackground

            moThreads.TryAdd(oThread, oThread)
            Trace.WriteLine($"ThreadUtil::CreateThread {GetThreadDescription(oThread)}")

            Return oThread
        End Function

        Public Shared Sub StopAllThreads()
            Trace.WriteLine($"ThreadUtil::StopAllThreads Remaining: {moThreads.Count}")
            ' Values is a snapshot, so StopThread removing entries inside the loop does not
            ' disturb the iteration. IsAlive only decides whether to log a warning.
            For Each oThread In moThreads.Values
                Try
                    If (oThread.IsAlive()) Then
                        Trace.WriteLine($"ThreadUtil::StopAllThreads {GetThreadDescription(oThread)}", "Warning")
                    End If
                Catch ex As Exception
                End Try
                StopThread(oThread, 10)
            Next
            Trace.WriteLine("ThreadUtil::StopAllThreads Complete")
        End Sub

        Public Shared Sub StopThread(ByRef poThread As Threading.Thread)
            StopThread(poThread, 10000)
        End Sub
        Public Shared Sub StopThread(ByRef poThread As Threading.Thread, piTimeout As Integer)
            If (Not poThread Is Nothing) Then
                ' Calling this from the thread being stopped is reported with a stack trace but
                ' not prevented, and the steps below still run.
                If (Threading.Thread.CurrentThread.ManagedThreadId = poThread.ManagedThreadId) Then
                    Tracing.EmailTrace("ThreadUtil::StopThread [{0}], StopThread() called on the thread that is to be stopped. (This is probably a coding mistake.) Called from: {1}", GetThreadDescription(poThread), Environment.StackTrace)
                End If
                Try
                    Trace.WriteLine($"ThreadUtil::StopThread {GetThreadDescription(poThread)}")
                    ' Removal comes first, so the thread leaves the registry even if Join or Abort
                    ' fails.
                    moThreads.TryRemove(poThread, Nothing)
                Catch ex As Exception
                End Try
                Try
                    If (Not poThread Is Nothing) Then
                        ' Waits at most piTimeout milliseconds before falling through to Abort.
                        poThread.Join(piTimeout)
                    End If
                Catch ex As Exception
                End Try
                Try
                    If (Not poThread Is Nothing) Then
                        poThread.Abort()
                    End If
                Catch ex As Exception
                End Try
                Try
                    Trace.WriteLine($"ThreadUtil::StopThread {GetThreadDescription(poThread)} Finished")
                Catch ex As Exception
                End Try
                ' Clears the caller's variable, since the parameter is ByRef.
                poThread = Nothing
            End If
        End Sub

        Public Shared Function GetThreadDescription(poThread As Threading.Thread) As String
            Try
                If (poThread Is Nothing) Then
                    Return "[Nothing]"
                End If
                Return $"[{poThread.ManagedThreadId}, {poThread.Name}]"
            Catch ex As Exception
                Return "[Error]"
            End Try
        End Function

        ''' <summary>
        ''' These attributes let the catch below also receive corrupted-state exceptions raised
        ''' while disposing listeners.
        ''' </summary>
        <Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
        <Security.SecurityCritical>
        Public Shared Sub ShutdownTrace()
            Trace.WriteLine("ThreadUtil::ShutdownTrace")
            Threading.Thread.Sleep(1000)
            Try
                ' Removing from the highest index down keeps the indices still to visit valid, and
                ' each listener is disposed only after it is removed, so no further writes reach
                ' it.
                For i = Trace.Listeners.Count - 1 To 0 Step -1
                    Dim oListener = Trace.Listeners(i)
                    Trace.Listeners.RemoveAt(i)
                    oListener.Dispose()
                Next
            Catch ex As Exception
            End Try
            Threading.Thread.Sleep(1000)
        End Sub
    End Class

End Namespace
