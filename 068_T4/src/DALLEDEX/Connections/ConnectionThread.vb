' Spreads connections across worker groups and drives their periodic callbacks. AddConnection puts
' each connection into a ThreadGroup of the same runtime type that still has room. If no group has
' room, it creates a new one, and it records which group holds each SessionID. RemoveConnection
' uses that record to find the group, and it disposes the group once the group is empty. Each
' ThreadGroup owns two threads that, about once a second, call OnConnectTimer and OnHeartbeatTimer
' on each of its connections that is ready for messages. Both public methods take the same lock
' through EnterLock and ExitLock, so group lists and counts change under one lock.
Imports T4.Connections
Imports T4.Message
Imports System.Collections.Concurrent
Imports System.Configuration


Namespace T4.Connections
Friend Class ConnectionThread

    ''' <summary>
    ''' We use a hash table for fast access
    ''' </summary>
    ''' <remarks></remarks>
    Private moGroups As New HashArrayList
    ''' <summary>
    ''' Maps SessionID to the ThreadGroup holding that connection. It has one entry per connection,
    ''' and its SyncRoot is the lock object for AddConnection and RemoveConnection.
    ''' </summary>
    Private moConGroups As New Hashtable
    ''' <summary>
    ''' Group capacity. It stays at 1000 only when the constructor cannot parse the setting;
    ''' otherwise the constructor clamps it to the range 5 to 1000.
    ''' </summary>
    Private miMaxConnectionsPerThreadGroup As Integer = 1000

    ''' <summary>
    ''' Counts connections across all groups, not the number of groups, because moConGroups has one
    ''' entry per SessionID.
    ''' </summary>
    Public ReadOnly Property ConnectionCount() As Integer
        Get
            Return Me.moConGroups.Count
        End Get
    End Property

    Public Sub New()
        Try
            ' A missing setting converts to 0 and so becomes 10. A value of 3 clamps up to 5, and
            ' 5000 clamps down to 1000. A non-numeric value throws, the catch swallows it, and the
            ' field keeps its initial 1000.
            Dim iMax As Integer = Convert.ToInt32(ConfigurationManager.AppSettings("MaxConnectionsPerThreadGroup"))
            If iMax > 0 Then
                miMaxConnectionsPerThreadGroup = iMax
            Else
                miMaxConnectionsPerThreadGroup = 10
            End If
            miMaxConnectionsPerThreadGroup = Math.Min(1000, Math.Max(miMaxConnectionsPerThreadGroup, 5))
        Catch ex As Exception
        End Try
        If goSwitchTrace.TraceInfo Then
            System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::New MaxConnectionsPerThreadGroup: {0}", miMaxConnectionsPerThreadGroup), gcsCatagory)
        End If
    End Sub

    ''' <summary>
    ''' Groups are matched by the connection's runtime type name, and the first enumerated matching
    ''' group below capacity takes the connection.
    ''' </summary>
    Public Sub AddConnection(ByVal poConnection As T4.Connections.BaseConnection)

        ' Taken before the Try, so the Finally only releases a lock that EnterLock actually
        ' acquired.
        EnterLock("ConnectionThread::AddConnection")

        Try
            If goSwitchTrace.TraceVerbose Then
                System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}]", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID), gcsCatagory)
            End If
            ' Get or create a listening thread for this connection

            Dim bAdded As Boolean = False
            For Each oGroup As ThreadGroup In moGroups
                If oGroup.GroupType = poConnection.GetType().Name Then
                    If oGroup.Count < miMaxConnectionsPerThreadGroup Then
                        If goSwitchTrace.TraceVerbose Then
                            System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Adding to group [{3}] with count [{4}]", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, oGroup.GroupType, oGroup.Count), gcsCatagory)
                        End If
                        bAdded = True
                        oGroup.Add(poConnection)
                        ' Hashtable.Add throws when this SessionID is already mapped, and the
                        ' catch below traces that as an error.
                        moConGroups.Add(poConnection.SessionID, oGroup)
                        Exit For
                    Else
                        ' too many items
                        If goSwitchTrace.TraceVerbose Then
                            System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Group [{3}] with count [{4}] is already full",
                                                                             poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, oGroup.GroupType, oGroup.Count), gcsCatagory)
                        End If
                    End If
                End If
            Next
            ' Reached when no group of this type exists or every group of this type is full. For
            ' example, with a limit of 10 and two full groups, the 21st connection starts a third
            ' group.
            If Not bAdded Then
                ' didn't find anything appropriate OR ALL Containers are full
                If goSwitchTrace.TraceVerbose Then
                    System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Creating new group", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID), gcsCatagory)
                End If
                ' Constructing a ThreadGroup starts its two worker threads at once, before the
                ' group is registered in moGroups.
                Dim oListener As New ThreadGroup(poConnection.GetType().Name)
                ' Keyed by the group's ID so RemoveConnection can unregister it when it empties.
                moGroups.Add(oListener, oListener.ID)
                oListener.Add(poConnection)
                moConGroups.Add(poConnection.SessionID, oListener)
            End If

            If goSwitchTrace.TraceInfo Then
                System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Connection added, total now: {3}, Groups: {4}", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, Me.ConnectionCount, moGroups.Count), gcsCatagory)
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Error: {3}", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, ex.ToString), gcsErrorCatagory)
        Finally
            ExitLock("ConnectionThread::AddConnection")
        End Try

    End Sub

    Public Sub RemoveConnection(ByVal poConnection As T4.Connections.BaseConnection)

        EnterLock("ConnectionThread::RemoveConnection")

        Try
            If goSwitchTrace.TraceInfo Then
                System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::RemoveConnection [{0}, {1}, {2}]", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID), gcsCatagory)
            End If
            ' The Hashtable indexer returns Nothing for an unknown key, so removing a connection
            ' that was never added, or was already removed, does nothing.
            Dim oGroup As ThreadGroup = moConGroups(poConnection.SessionID)
            If oGroup IsNot Nothing Then
                moConGroups.Remove(poConnection.SessionID)
                oGroup.Remove(poConnection)
                ' An emptied group is unregistered and disposed, which stops its threads. A later
                ' AddConnection of the same type then creates a fresh group.
                If oGroup.Count = 0 Then
                    If goSwitchTrace.TraceVerbose Then
                        System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::RemoveConnection [{0}, {1}, {2}] Removing group as empty", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID), gcsCatagory)
                    End If
                    moGroups.Remove(oGroup.ID)
                    oGroup.Dispose()
                End If
                If goSwitchTrace.TraceVerbose Then
                    System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::RemoveConnection [{0}, {1}, {2}] Connection removed, total now: {3}, Groups: {4}", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, Me.ConnectionCount, moGroups.Count), gcsCatagory)
                End If
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::RemoveConnection [{0}, {1}, {2}] Error: {3}", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, ex.ToString), gcsErrorCatagory)
        Finally
            ExitLock("ConnectionThread::RemoveConnection")
        End Try

    End Sub

    ''' <summary>
    ''' Blocks on moConGroups.SyncRoot, and it must be paired with ExitLock on the same thread
    ''' because Monitor ownership belongs to a thread. With verbose tracing it also times the wait,
    ''' and it logs under the warning category when the wait exceeds 1 ms.
    ''' </summary>
    Private Sub EnterLock(ByVal psTag As String)
        If goSwitchTrace.TraceVerbose Then
            System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", System.Threading.Thread.CurrentThread.GetHashCode().ToString, System.Threading.Thread.CurrentThread.Name, psTag), gcsCatagory)
            Dim oTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Enter(moConGroups.SyncRoot)
            System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode().ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, gcsWarningCatagory, gcsCatagory))
        Else
            System.Threading.Monitor.Enter(moConGroups.SyncRoot)
        End If

    End Sub

    ''' <summary>
    ''' Releases the monitor taken by EnterLock. Monitor.Exit throws SynchronizationLockException if
    ''' the calling thread does not hold it.
    ''' </summary>
    Private Sub ExitLock(ByVal psTag As String)
        If goSwitchTrace.TraceVerbose Then
            System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", System.Threading.Thread.CurrentThread.GetHashCode().ToString, System.Threading.Thread.CurrentThread.Name, psTag), gcsCatagory)
            Dim oTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Exit(moConGroups.SyncRoot)
            System.Diagnostics.Trace.WriteLine(String.Format("ConnectionThread::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode().ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, gcsWarningCatagory, gcsCatagory))
        Else
            System.Threading.Monitor.Exit(moConGroups.SyncRoot)
        End If

    End Sub

    ''' <summary>
    ''' Holds connections of one runtime type keyed by SessionID, and runs two polling threads over
    ''' them until Dispose sets mbQuit.
    ''' </summary>
    Private Class ThreadGroup
        Implements IDisposable

        Private moThreadConnection As System.Threading.Thread
        Private moThreadHeartbeat As System.Threading.Thread
        ''' <summary>
        ''' Both worker threads check this flag on each pass and before each connection, so setting
        ''' it in Dispose cuts the current pass short and ends both loops.
        ''' </summary>
        Private mbQuit As Boolean = False
        ''' <summary>
        ''' We use a hash table for fast access
        ''' </summary>
        ''' <remarks></remarks>
        Private moHash As ConcurrentDictionary(Of String, BaseConnection)

        ''' <summary>
        ''' Runtime type name given at creation; ConnectionThread only adds connections whose type
        ''' name equals it.
        ''' </summary>
        Public ReadOnly GroupType As String
        ''' <summary>
        ''' GUID string used as the key in the owner's moGroups and as part of both thread names.
        ''' </summary>
        Public ReadOnly ID As String

        Private moRawList As New ArrayList


        Friend Sub New(ByVal psGroupType As String)
            moHash = New ConcurrentDictionary(Of String, BaseConnection)
            Me.GroupType = psGroupType
            Me.ID = System.Guid.NewGuid.ToString

            If goSwitchTrace.TraceInfo Then
                System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::New Type [" & Me.GroupType & "]", gcsCatagory)
            End If

            ' The threads start inside the constructor, so polling begins over an empty dictionary
            ' until Add is called.
            Me.moThreadConnection = ThreadUtil.CreateThread(AddressOf Me.OnThreadConnection, "ConnectionThread::Connection-" & Me.ID)
            Me.moThreadConnection.Start()
            Me.moThreadHeartbeat = ThreadUtil.CreateThread(AddressOf Me.OnThreadHeartbeat, "ConnectionThread::Heartbeat-" & Me.ID)
            Me.moThreadHeartbeat.Start()

        End Sub

        ''' <summary>
        ''' Sets mbQuit first so the loops can stop by themselves, then asks ThreadUtil to stop each
        ''' thread.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.mbQuit = True
            System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::Dispose Start Type [" & GroupType & ", " & Me.ID & "], Count: " & Count, gcsCatagory)
            ThreadUtil.StopThread(moThreadConnection)
            ThreadUtil.StopThread(moThreadHeartbeat)
            System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::Dispose Complete Type [" & GroupType & ", " & Me.ID & "], Count: " & Count, gcsCatagory)
        End Sub

        Friend Sub Add(ByVal poCon As BaseConnection)
            ' TryAdd returns False when the SessionID is already in this group. The existing entry
            ' is kept, and only an error trace results.
            If moHash.TryAdd(poCon.SessionID, poCon) Then
                If goSwitchTrace.TraceVerbose Then
                    System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::Add Type [" & GroupType & ", " & Me.ID & "], Count: " & Count, gcsCatagory)
                End If
            Else
                System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::Add Failed to add Type [" & GroupType & ", " & Me.ID & "], Count: " & Count, gcsErrorCatagory)
            End If
        End Sub

        Friend Sub Remove(ByVal poCon As BaseConnection)
            Dim oCon As BaseConnection = Nothing
            ' TryRemove returns False when the SessionID is absent, and the only effect is an
            ' error trace.
            If moHash.TryRemove(poCon.SessionID, oCon) Then
                If goSwitchTrace.TraceVerbose Then
                    System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::Remove Type [" & GroupType & ", " & Me.ID & "], Count: " & Count, gcsCatagory)
                End If
            Else
                System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::Remove Failed to remove Type [" & GroupType & ", " & Me.ID & "], Count: " & Count, gcsErrorCatagory)
            End If
        End Sub

        Friend ReadOnly Property Count() As Integer
            Get
                Return moHash.Count
            End Get
        End Property

        ''' <summary>
        ''' Each pass is paced to about one second. A pass that takes 300 ms sleeps 700 ms, and one
        ''' that takes 1200 ms sleeps 0 ms, so passes never overlap but can run longer than a
        ''' second.
        ''' </summary>
        Private Sub OnThreadConnection()
            If goSwitchTrace.TraceVerbose Then
                System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadConnection [" & GroupType & ", " & Me.ID & "] Starting", gcsCatagory)
            End If

            Dim oTimer As New PerformanceTimer
            Do While Not mbQuit
                Try
                    oTimer.Start()
                    ' Loop through all records monitoring for new data
                    For Each oCon As BaseConnection In moHash.Values
                        If Not mbQuit AndAlso oCon.ReadyForMessages Then
                            oCon.OnConnectTimer()
                        End If
                    Next

                    If Not mbQuit Then
                        System.Threading.Thread.Sleep(Math.Max(0, 1000 - Convert.ToInt32(oTimer.StopMilliseconds)))
                    End If

                Catch ex As System.Threading.ThreadAbortException
                    System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadConnection [" & GroupType & ", " & Me.ID & "] Error: " & ex.ToString, gcsCatagory)
                Catch ex As Exception
                    If mbQuit Then
                        System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadConnection [" & GroupType & ", " & Me.ID & "] Error: " & ex.ToString, gcsCatagory)
                    Else
                        System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadConnection [" & GroupType & ", " & Me.ID & "] Error: " & ex.ToString, gcsErrorCatagory)
                    End If
                End Try
            Loop

            moThreadConnection = Nothing
            If goSwitchTrace.TraceVerbose Then
                System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadConnection [" & GroupType & ", " & Me.ID & "] Exited", gcsCatagory)
            End If
        End Sub

        ''' <summary>
        ''' Same loop and timing as OnThreadConnection but calls OnHeartbeatTimer. Running it on its
        ''' own thread keeps a slow connect pass from delaying heartbeats, and the reverse.
        ''' </summary>
        Private Sub OnThreadHeartbeat()
            If goSwitchTrace.TraceVerbose Then
                System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadHeartbeat [" & GroupType & ", " & Me.ID & "] Starting", gcsCatagory)
            End If

            Dim oTimer As New PerformanceTimer
            Do While Not mbQuit
                Try
                    oTimer.Start()
                    ' Loop through all records monitoring for new data
                    For Each oCon As BaseConnection In moHash.Values
                        If Not mbQuit AndAlso oCon.ReadyForMessages Then
                            oCon.OnHeartbeatTimer()
                        End If
                    Next

                    If Not mbQuit Then
                        System.Threading.Thread.Sleep(Math.Max(0, 1000 - Convert.ToInt32(oTimer.StopMilliseconds)))
                    End If

                Catch ex As System.Threading.ThreadAbortException
                    System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadHeartbeat [" & GroupType & ", " & Me.ID & "] Error: " & ex.ToString, gcsCatagory)
                Catch ex As Exception
                    If mbQuit Then
                        System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadHeartbeat [" & GroupType & ", " & Me.ID & "] Error: " & ex.ToString, gcsCatagory)
                    Else
                        System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadHeartbeat [" & GroupType & ", " & Me.ID & "] Error: " & ex.ToString, gcsErrorCatagory)
                    End If
                End Try
            Loop

            moThreadHeartbeat = Nothing
            If goSwitchTrace.TraceVerbose Then
                System.Diagnostics.Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadHeartbeat [" & GroupType & ", " & Me.ID & "] Exited", gcsCatagory)
            End If
        End Sub
    End Class
End Class
End Namespace
