' Turns a connection server configuration into listeners and keeps them listening. The constructor
' creates a ConnectionSvr for each enabled configuration entry and relays its Connection and
' ConnectionError events as this object's own. Listen only arms a timer, and each tick restarts
' any server that is not listening and records whether all, some or none are up. StopListening
' clears the flag, drops the timer and stops every server; ticks and StopListening share one lock
' so they never interleave.
Imports System.Threading

Namespace T4.Connections
    Public Class ConnectionSvrList : Implements IDisposable

        ''' <summary>
        ''' Re-raised unchanged for each server's event, so consumers subscribe once here instead of
        ''' once per server.
        ''' </summary>
        Public Event Connection(ByVal poConnectionSvr As Connections.ConnectionSvr, ByVal poConnection As Connections.Connection)
        Public Sub ConnectionHandler(ByVal poConnectionSvr As Connections.ConnectionSvr, ByVal poConnection As Connections.Connection)
            RaiseEvent Connection(poConnectionSvr, poConnection)
        End Sub

        Public Event ConnectionError(ByVal poConnectionSvr As Connections.ConnectionSvr, ByRef Description As String, ByRef Source As String)

        Private moConfig As ConnectionSvrConfiguration
        Private moCol As ArrayList = New ArrayList
        Private msParentID As String
        Private menState As ConnectionSvrState
        Private moTimer As System.Threading.Timer ' Checks if we should be listening.
        Private mbShouldBeListening As Boolean = False
        Private moLock As New Object ' Serialises timer ticks with StopListening.

        Public Sub New(ByVal poConfig As ConnectionSvrConfiguration)
            moConfig = poConfig
            Init()
        End Sub

        ''' <summary>
        ''' Disposes the timer before StopListening stops the servers, and any error is swallowed so
        ''' Dispose itself does not throw.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If moTimer IsNot Nothing Then
                    moTimer.Dispose()
                End If
                StopListening()
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Disabled entries are skipped entirely, so they never appear in Count, the indexer or the
        ''' timer checks.
        ''' </summary>
        Private Sub Init()

            Dim oConfig As ConnectionSvrConfiguration.ConnectionServer
            Dim oConnectionSvr As ConnectionSvr

            For Each oConfig In moConfig
                If oConfig.Enabled Then
                    oConnectionSvr = ConnectionSvr.CreateConnectionSvr(oConfig)
                    moCol.Add(oConnectionSvr)
                    AddHandler oConnectionSvr.Connection, AddressOf ConnectionHandler
                    AddHandler oConnectionSvr.ConnectionError, AddressOf ConnectionErrorHandler
                End If
            Next
        End Sub

        ''' <summary>
        ''' Repeated calls reuse the existing timer and always return True; a due time of 0 makes
        ''' the first check run at once on a thread-pool thread.
        ''' </summary>
        Public Function Listen() As Boolean
            ' Listening is started by the timer; the result of each listen is not checked here.

            mbShouldBeListening = True

            If moTimer Is Nothing Then
                moTimer = New Threading.Timer(AddressOf OnTimer, Nothing, 0, 60000) ' Every 60 seconds we check if something went wrong and try to start again.
            End If
            Return True
        End Function

        ''' <summary>
        ''' Example: with 3 servers of which 2 are listening or start successfully, the state
        ''' becomes PartialOpen; with no servers at all, 0 equals Count and the state is Open.
        ''' </summary>
        Private Sub OnTimer(ByVal state As Object)
            ' Were any not listening
            SyncLock moLock
            ' A tick that was already queued when StopListening ran finds the flag cleared and
            ' only sets Closing, instead of restarting servers.
            If mbShouldBeListening = True Then
                Dim nConnected As Integer = 0
                Dim nNotConnected As Integer = 0
                For Each oConnectionSvr As ConnectionSvr In moCol
                    Dim bResult As Boolean = True
                    ' Servers that are already listening count as connected without being
                    ' restarted.
                    If Not oConnectionSvr.IsListening Then
                        bResult = oConnectionSvr.StartListening
                    End If
                    If bResult = True Then
                        nConnected += 1
                    Else
                        nNotConnected += 1
                    End If
                Next


                If nConnected = moCol.Count Then
                    menState = ConnectionSvrState.Open
                ElseIf nConnected > 0 Then
                    menState = ConnectionSvrState.PartialOpen
                Else
                    menState = ConnectionSvrState.Closed
                End If
            Else
                menState = ConnectionSvrState.Closing
            End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Holding the lock makes this wait for any tick in progress, so no server is restarted
        ''' after it has been stopped.
        ''' </summary>
        Public Sub StopListening()
            SyncLock moLock
            mbShouldBeListening = False
            If moTimer IsNot Nothing Then
                moTimer.Dispose()
                moTimer = Nothing
            End If

            ' Shutdown all Listeners
            For Each oConnectionSvr As ConnectionSvr In moCol
                oConnectionSvr.StopListening()
            Next

            menState = ConnectionSvrState.Closing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Unlike the configuration's indexer, an out-of-range index here throws from the
        ''' ArrayList.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As ConnectionSvr
            Get
                Return CType(moCol(index), ConnectionSvr)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator
            Return moCol.GetEnumerator()
        End Function

        ''' <summary>
        ''' Description and Source stay ByRef through the relay, so a value a handler assigns
        ''' reaches the server that raised the error.
        ''' </summary>
        Public Sub ConnectionErrorHandler(ByVal poConnectionSvr As ConnectionSvr, ByRef Description As String, ByRef Source As String)
            RaiseEvent ConnectionError(poConnectionSvr, Description, Source)
        End Sub

        ''' <summary>
        ''' Set only by timer ticks and StopListening; before the first tick it holds the enum's
        ''' default value.
        ''' </summary>
        Public ReadOnly Property ConnectionState() As ConnectionSvrState
            Get
                Return menState
            End Get
        End Property
    End Class
End Namespace
