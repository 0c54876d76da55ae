' Keeps one managed link to a host server for a single driver mode, and reconnects by itself until
' it is stopped or disposed. Start sets the should-be-connected flag and calls SetupConnection,
' which tears down any previous link, picks a server (a named one or the next in a rotating list)
' and connects. The Connected handler then either runs a short heartbeat exchange or logs in the
' host's master user. Incoming messages go to heartbeat or login handling, or are converted by
' GetSupportedMessage and re-raised through the Message event. Failed connects and dropped links
' loop back into SetupConnection, and SyncRoot serializes the setup and teardown of the underlying
' connection.
Option Explicit On
Option Strict On
Imports T4.Messages
Imports T4.Connections
Imports System.Net.Sockets
Imports System.Threading
Imports T4.Utilities
Imports T4.Properties
Imports T4.Data
Imports T4.Trace
Imports System.IO.Compression

Class HostConnection
    Implements IDisposable
    Friend Event Connected(ByVal poCon As HostConnection)
    Friend Event Disconnected(ByVal poCon As HostConnection, ByVal psReason As String)
    Friend Event Message(ByVal poCon As HostConnection, ByVal poMessage As Messages.Message)
    Friend Event LoginResponse(ByVal poCon As HostConnection, ByVal poMessage As MsgLoginResponse2)
    Friend Event HeartbeatingComplete(ByVal poCon As HostConnection)

    Private menMode As DriverMode
    Private WithEvents moConnection As Connection
    ''' <summary>
    ''' Server list fixed at construction from the configuration's randomized provider list;
    ''' SetupNormalConnection walks it in order.
    ''' </summary>
    Private moSvrConfig As List(Of ConnectionSvrConfiguration.ConnectionServer)
    ''' <summary>
    ''' Index of the last server tried. Starting at -1 makes the first increment select index 0.
    ''' </summary>
    Private miLastSvrConfig As Integer = -1
    ''' <summary>
    ''' Server wanted by the caller, matched against server descriptions; only API_ORDER and
    ''' API_READONLY modes use it.
    ''' </summary>
    Private msSpecificServer As String
    Private msDescription As String
    Private mbDisconnecting As Boolean = False
    Private moHost As Host
    Private mbLoggedIn As Boolean = False
    ''' <summary>
    ''' Heartbeat counters and total round-trip ticks; they are never reset, so the figures cover
    ''' every exchange since construction.
    ''' </summary>
    Private miHeartbeatSent As Integer = 0
    Private miHeartbeatReceived As Integer = 0
    Private miHeartbeatTime As Long = 0

    ''' <summary>
    ''' Decides whether drops and failures trigger a reconnect; Start sets it, while Stop and
    ''' Dispose clear it.
    ''' </summary>
    Private mbShouldBeConnected As Boolean = False
    ''' <summary>
    ''' Consecutive failed connect attempts; it sets the back-off delay and is reset to zero on a
    ''' successful connect.
    ''' </summary>
    Private mlConnectFailedCount As Long = 0
    ''' <summary>
    ''' Guards creation and disposal of moConnection. Monitor is re-entrant, so Disconnect can take
    ''' it again from inside SetupConnection.
    ''' </summary>
    Private ReadOnly SyncRoot As New Object
    Private mbIsDisposed As Boolean = False


    Friend ReadOnly Property Mode() As DriverMode
        Get
            Mode = menMode
        End Get
    End Property
    Friend ReadOnly Property Description() As String
        Get
            Description = msDescription
        End Get
    End Property
    Friend ReadOnly Property IsConnected() As Boolean
        Get
            If moConnection Is Nothing Then
                IsConnected = False
            Else
                IsConnected = moConnection.IsConnected
            End If
        End Get
    End Property
    Friend ReadOnly Property IsLoggedIn() As Boolean
        Get
            If moConnection Is Nothing Then
                IsLoggedIn = False
            Else
                IsLoggedIn = mbLoggedIn
            End If
        End Get
    End Property

    Friend ReadOnly Property HostAddress() As String
        Get
            If moConnection Is Nothing Then
                HostAddress = ""
            Else
                HostAddress = moConnection.HostAddress
            End If
        End Get
    End Property

    ''' <summary>
    ''' Heartbeats sent but not yet answered, e.g. 5 sent and 4 received gives 1.
    ''' </summary>
    Friend ReadOnly Property HeartbeatsDropped() As Integer
        Get
            Return miHeartbeatSent - miHeartbeatReceived
        End Get
    End Property

    ''' <summary>
    ''' Average round trip in ticks (100 ns units). Example: 50000 ticks over 5 responses gives
    ''' 10000 (1 ms). With no responses the divisor is clamped to 1, so the result is 0.
    ''' </summary>
    Friend ReadOnly Property HeartbeatSpeed() As Long
        Get
            Return Convert.ToInt64(miHeartbeatTime / Math.Max(1, miHeartbeatReceived))
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the local high-resolution clock when there is no connection, so callers always
    ''' get a time.
    ''' </summary>
    Friend Function RemoteTime() As Date
        If moConnection Is Nothing Then
            RemoteTime = HighResolutionDateTime.Now
        Else
            RemoteTime = moConnection.RemoteTime()
        End If
    End Function
    Friend Function RemoteTime(ByVal pdTime As Date) As Date
        If moConnection Is Nothing Then
            RemoteTime = HighResolutionDateTime.Now
        Else
            RemoteTime = moConnection.RemoteTime(pdTime)
        End If
    End Function

    '25-Feb-2008 Added friend flag as host should be the only one allowed to created connections
    Friend Sub New(ByVal poHost As Host, ByVal penMode As DriverMode, ByVal poSvr As ConnectionSvrConfiguration, Optional ByVal psSpecificServer As String = "")
        moHost = poHost
        menMode = penMode
        moSvrConfig = poSvr.GetRandomizedBestInternetProviderList()
        msSpecificServer = psSpecificServer
    End Sub

    ''' <summary>
    ''' Clears the reconnect flag before disconnecting so the Disconnected handler does not start a
    ''' new connection; later calls do nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If mbIsDisposed = False Then
            mbIsDisposed = True
            mbShouldBeConnected = False
            Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' Always disconnects first, and then connects again only if the object should be connected.
    ''' penLoginResult is the result sent in the logout message for any logged-in link being
    ''' dropped.
    ''' </summary>
    Private Sub SetupConnection(Optional ByVal pbAdmin As Boolean = False, Optional penLoginResult As LoginResult = LoginResult.ClientRequest)
        If mbIsDisposed Then
            Tracing.ErrorTrace("HostConnection.SetUpConnection(), Object has been disposed.")

            Exit Sub
        End If
        Try
            Threading.Monitor.Enter(SyncRoot)
            ' Disposes any existing connection so that moConnection is Nothing before the setup
            ' helpers test or assign it.
            Disconnect(penLoginResult)
            If mbShouldBeConnected Then
                ' A named server is honored only in the two API modes; every other mode rotates
                ' through the list.
                If (menMode = DriverMode.API_ORDER OrElse menMode = DriverMode.API_READONLY) AndAlso msSpecificServer <> "" Then
                    SetupSpecificConnection()
                Else
                    SetupNormalConnection()
                End If
                If moConnection Is Nothing = False Then
                    ' Names the connection after the host application and mode, e.g.
                    ' "App-Heartbeat", which shows up in the trace output.
                    moConnection.Name = String.Format("{0}-{1}", moHost.AppName, menMode)
                    moConnection.Batching = Connection.BatchSetting.Take
                    moConnection.ReadyForMessages = True
                    mbDisconnecting = False
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::SetupConnection Connection Created: {0}, {1}, {2}", moConnection.Name, moConnection.SessionID, moConnection.HostAddress), "T4API")
                    moConnection.Connect()
                Else
                    Trace.WriteLine("HostConnection::SetupConnection No Connection Created", "Error")
                    ' Reached when the server list is empty, or when a factory call returns
                    ' Nothing; the exception goes to whoever called SetupConnection, including the
                    ' connect-failed handler.
                    Throw New Exception("No connection could be created")
                End If
            End If
        Finally
            Threading.Monitor.Exit(SyncRoot)
        End Try
    End Sub

    ''' <summary>
    ''' Matches server descriptions case-insensitively. If nothing matches, the specific name is
    ''' used directly as the host address of an SSL connection. msDescription is not updated on this
    ''' path.
    ''' </summary>
    Private Sub SetupSpecificConnection()
        For Each loSvr As ConnectionSvrConfiguration.ConnectionServer In moSvrConfig
            If UCase(loSvr.Description) = UCase(msSpecificServer) Then
                moConnection = Connection.CreateConnection(loSvr, False)
                Exit For
            End If
        Next
        If moConnection Is Nothing Then
            Dim loCon As New Hashtable
            loCon.Add("Type", "SSLConnection")
            loCon.Add("HostAddress", msSpecificServer)
            moConnection = Connection.CreateConnection(loCon, False)
        End If
    End Sub

    Private Sub SetupNormalConnection()
        If moSvrConfig.Count > 0 Then
            ' Round-robin over the list: with 3 servers, successive calls use indexes 0, 1, 2, 0,
            ' and so on, so each reconnect moves to the next server.
            miLastSvrConfig += 1
            Dim loSvr As ConnectionSvrConfiguration.ConnectionServer

            If miLastSvrConfig >= moSvrConfig.Count Then
                miLastSvrConfig = 0
            End If
            loSvr = moSvrConfig(miLastSvrConfig)
            moConnection = Connection.CreateConnection(loSvr, False)
            msDescription = loSvr.Description
        Else
            Trace.WriteLine("HostConnection::SetupNormalConnection No Connections to choose from", "Error")
        End If
    End Sub

    ''' <summary>
    ''' A successful connect clears the failure count and announces the link. Heartbeat mode then
    ''' starts pinging, and every other mode logs in the master user.
    ''' </summary>
    Private Sub moConnection_Connected(ByVal poConnection As Connection) Handles moConnection.Connected
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::moConnection_Connected [{0}] {1}", moConnection.HostAddress, menMode), "T4API")
        mlConnectFailedCount = 0
        RaiseEvent Connected(Me)
        Select Case menMode
            Case DriverMode.Heartbeat
                SendHeartbeat()
            Case Else
                LoginMaster()
        End Select
    End Sub

    ''' <summary>
    ''' Back-off by failure count: attempts 1 to 5 retry at once, 6 to 60 wait 1 s, and 61 onward
    ''' wait 5 s. The sleep blocks the thread that raised the event.
    ''' </summary>
    Private Sub moConnection_ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.ConnectFailed
        Trace.WriteLine(String.Format("HostConnection::moConnection_ConnectFailed [{0}] {1}", moConnection.HostAddress, menMode), "Error")
        mlConnectFailedCount += 1
        If mlConnectFailedCount > 60 Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::moConnection_ConnectFailed [{0}] {1}, FailCount: {2}, Sleeping for 5s", moConnection.HostAddress, menMode, mlConnectFailedCount), "T4API")
            Threading.Thread.Sleep(5000)
        ElseIf mlConnectFailedCount > 5 Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::moConnection_ConnectFailed [{0}] {1}, FailCount: {2}, Sleeping for 1s", moConnection.HostAddress, menMode, mlConnectFailedCount), "T4API")
            Threading.Thread.Sleep(1000)
        End If
        ' Retries with the next server; SetupConnection itself skips the reconnect if Stop or
        ' Dispose has run.
        SetupConnection()
    End Sub

    ''' <summary>
    ''' Login state is always cleared. The Disconnected event is raised, and a reconnect attempted,
    ''' only while a connection is still wanted.
    ''' </summary>
    Private Sub moConnection_Disconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.Disconnected
        Trace.WriteLine(String.Format("HostConnection::moConnection_Disconnected [{0}] {1}", poConnection.HostAddress, menMode), "Error")
        mbLoggedIn = False

        If mbShouldBeConnected AndAlso mbIsDisposed = False Then
            RaiseEvent Disconnected(Me, psReason)
            SetupConnection()
        End If
    End Sub

    ''' <summary>
    ''' Heartbeat and login responses are handled here. Everything else goes through
    ''' GetSupportedMessage before it reaches subscribers.
    ''' </summary>
    Private Sub moConnection_Message(ByVal poConnection As Connection, ByVal poMessage As Message) Handles moConnection.Message
        Select Case poMessage.MessageType
            Case MessageType.HeartbeatResponse
                ProcessHeartbeatResponse(poMessage)
            Case MessageType.LoginResponse2
                ProcessLoginResponse(poMessage)
            Case Else
                RaiseEvent Message(Me, GetSupportedMessage(poMessage))
        End Select
    End Sub


    ''' <summary>
    ''' Accepts the remote certificate when the subject starts with one of two wildcard CN prefixes,
    ''' or when the remote or domain name matches the wildcard pattern through Like. Otherwise
    ''' pbValid is left as the caller set it.
    ''' </summary>
    Private Sub moConnection_Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean) Handles moConnection.Verify
        If psRemoteName.StartsWith("CN=*.tradelink.example,") _
          OrElse psRemoteName.StartsWith("CN=*.sim.tradelink.example,") _
          OrElse psRemoteName Like "*.tradelink.example" _
          OrElse psDomainName Like "*.tradelink.example" Then
            pbValid = True
        End If

    End Sub

    ''' <summary>
    ''' Returns False without sending when there is no connection. Before login, only the heartbeat,
    ''' heartbeat response, instrument request and None message types pass the check.
    ''' </summary>
    Friend Function SendMessage(ByVal poMessage As Message) As Boolean
        If moConnection Is Nothing Then
            Trace.WriteLine(String.Format("HostConnection::SendMessage {0} No Connection to send message: {1}", menMode, poMessage.MessageType.ToString), "Error")
            Return False
        ElseIf mbLoggedIn OrElse poMessage.MessageType = MessageType.MsgHeartbeat OrElse poMessage.MessageType = MessageType.MsgHeartbeatResponse OrElse poMessage.MessageType = MessageType.MsgInstrumentRequest OrElse poMessage.MessageType = MessageType.None Then
            Return moConnection.SendMessage(poMessage)
        Else
            Trace.WriteLine(String.Format("HostConnection::SendMessage [{0}] {1} Not logged in so cannot send message: {2}", moConnection.HostAddress, menMode, poMessage.MessageType.ToString), "Error")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Safe to call repeatedly, because it does nothing once moConnection is Nothing. Errors from
    ''' the logout send and from disposal are swallowed so that teardown always completes.
    ''' </summary>
    Friend Sub Disconnect(Optional penLoginResult As LoginResult = LoginResult.ClientRequest)
        mbDisconnecting = True
        SyncLock SyncRoot
            If moConnection Is Nothing = False Then
                Try
                    ' A logout is sent only on a live, logged-in link. It is a login response with
                    ' an empty user ID, carrying penLoginResult as the reason.
                    If moConnection.IsConnected AndAlso mbLoggedIn Then
                        Dim loLogout As New MsgLoginResponse2
                        loLogout.UserID = ""
                        loLogout.Result = penLoginResult 'LoginResult.ClientRequest
                        SendMessage(loLogout)
                    End If
                Catch ex As Exception
                    'failed
                End Try
                ' Cleared before disposal so that SendMessage rejects non-heartbeat traffic during
                ' and after teardown.
                mbLoggedIn = False
                Try
                    moConnection.Dispose()
                Catch ex As Exception

                End Try
                moConnection = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing after Dispose. Otherwise it marks the connection as wanted, so later drops
    ''' reconnect on their own.
    ''' </summary>
    Friend Sub Start()
        If mbIsDisposed Then
            Tracing.ErrorTrace("HostConnection.Start(), Object has been disposed.")

            Exit Sub
        End If

        mbShouldBeConnected = True
        SetupConnection()
    End Sub

    ''' <summary>
    ''' Clears the reconnect flag first so that the drop caused by Disconnect is not followed by a
    ''' reconnect.
    ''' </summary>
    Friend Sub [Stop]()
        mbShouldBeConnected = False
        Disconnect()
    End Sub

    ''' <summary>
    ''' Drops the current link and reports ServerRejectedConnection in the logout. It reconnects to
    ''' the next server only if Start was called and Stop was not.
    ''' </summary>
    Friend Sub FailAndRetry()
        SetupConnection(False, LoginResult.ServerRejectedConnection)
    End Sub

#Region "Master Login"
    ''' <summary>
    ''' Gets the login message from the host's master user; the reply arrives later through
    ''' ProcessLoginResponse.
    ''' </summary>
    Private Sub LoginMaster()
        Dim loLogin As MsgLogin
        loLogin = moHost.MasterUser.GetLoginMaster
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::LoginMaster [{0}] {1} User: {2}\{3}", moConnection.HostAddress, menMode, loLogin.Firm, loLogin.Username), "T4API")
        SendMessage(loLogin)
    End Sub

    Private Sub ProcessLoginResponse(ByVal poMessage As Message)
        Dim loResponse As MsgLoginResponse2

        loResponse = DirectCast(poMessage, MsgLoginResponse2)
        ' Only replies for the master user's username change this connection's login state.
        ' Replies for other users are passed on unconverted through the Message event.
        If loResponse.UserName = moHost.MasterUser.Username Then
            If loResponse.Result = LoginResult.Success Then
                mbLoggedIn = True
            Else
                mbLoggedIn = False
            End If
            RaiseEvent LoginResponse(Me, loResponse)
            ' The LoginResponse event is raised before a failed login tears down the link, so
            ' subscribers still see the result.
            If mbLoggedIn = False Then
                Disconnect()
            End If
        Else
            RaiseEvent Message(Me, poMessage)
        End If
    End Sub
#End Region

#Region "Heartbeating"
    ''' <summary>
    ''' The send time is stored in the message so the response can be timed. The sent count rises
    ''' only when SendMessage succeeds.
    ''' </summary>
    Private Sub SendHeartbeat()
        Dim loHeartbeat As New MsgHeartbeat
        loHeartbeat.TimeStamp = HighResolutionDateTime.Now.Ticks
        If SendMessage(loHeartbeat) Then
            miHeartbeatSent += 1
        End If
    End Sub

    Private Sub ProcessHeartbeatResponse(ByVal poMessage As Message)
        Dim loResponse As MsgHeartbeatResponse

        loResponse = DirectCast(poMessage, MsgHeartbeatResponse)
        ' Negative round trips are clamped to 0 so that a clock adjustment cannot reduce the
        ' running total.
        miHeartbeatTime += Math.Max(0L, HighResolutionDateTime.Now.Ticks - loResponse.TimeStamp)
        miHeartbeatReceived += 1
        ' Heartbeats go one at a time, each sent on receipt of the last response. When the fifth
        ' heartbeat's response arrives, HeartbeatingComplete is raised instead of sending a sixth.
        If miHeartbeatSent < 5 Then
            SendHeartbeat()
        Else
            RaiseEvent HeartbeatingComplete(Me)
        End If
    End Sub
#End Region

    <Obsolete("Not needed when all servers are running 4.7.14", False)>
    Private Function GetSupportedMessage(ByVal poMessage As Message) As Message
        Select Case poMessage.MessageType
            Case MessageType.MarketDepth2
                Return New MsgMarketDepthD(DirectCast(poMessage, MsgMarketDepth2))
            Case MessageType.MarketDepthTrade2
                Return New MsgMarketDepthTradeD(DirectCast(poMessage, MsgMarketDepthTrade2))
            Case MessageType.MarketSettlement
                Return New MsgMarketSettlementD(DirectCast(poMessage, MsgMarketSettlement))
            Case MessageType.MarketSettlement2
                Dim loSettle As MsgMarketSettlement2 = DirectCast(poMessage, MsgMarketSettlement2)
                Return New MsgMarketSettlementD(loSettle.Settlement)
            Case MessageType.MarketSnapshot
                Return New MsgMarketSnapshotD(DirectCast(poMessage, MsgMarketSnapshot))
            Case MessageType.MarketHighLow
                Return New MsgMarketHighLowD(DirectCast(poMessage, MsgMarketHighLow))
            Case MessageType.MarketHighLow2
                Dim loHighLow As MsgMarketHighLow2 = DirectCast(poMessage, MsgMarketHighLow2)
                Return New MsgMarketHighLowD(loHighLow.HighLow)
            Case MessageType.MarketPriceLimits
                Return New MsgMarketPriceLimitsD(DirectCast(poMessage, MsgMarketPriceLimits))
            Case MessageType.MarketTradeVolume
                Return New MsgMarketTradeVolumeD(DirectCast(poMessage, MsgMarketTradeVolume))
            Case MessageType.MarketTradeHistory
                Return New MsgMarketTradeHistoryD(DirectCast(poMessage, MsgMarketTradeHistory))
            Case MessageType.OrderUpdate
                Return New MsgOrderUpdateD(DirectCast(poMessage, MsgOrderUpdate))
            Case MessageType.OrderUpdate2
                Dim loUpdate As MsgOrderUpdate2 = DirectCast(poMessage, MsgOrderUpdate2)
                Return New MsgOrderUpdateD(loUpdate.Update)
            Case MessageType.OrderUpdateFailed
                Return New MsgOrderUpdateFailedD(DirectCast(poMessage, MsgOrderUpdateFailed))
            Case MessageType.OrderUpdateFailed2
                Dim loUpdate As MsgOrderUpdateFailed2 = DirectCast(poMessage, MsgOrderUpdateFailed2)
                Return New MsgOrderUpdateFailedD(loUpdate.Update)
            Case MessageType.OrderUpdateStatus
                Return New MsgOrderUpdateStatusD(DirectCast(poMessage, MsgOrderUpdateStatus))
            Case MessageType.OrderUpdateStatus2
                Dim loUpdate As MsgOrderUpdateStatus2 = DirectCast(poMessage, MsgOrderUpdateStatus2)
                Return New MsgOrderUpdateStatusD(loUpdate.Update)
            Case MessageType.OrderUpdateTrade
                Return New MsgOrderUpdateTradeD(DirectCast(poMessage, MsgOrderUpdateTrade))
            Case MessageType.OrderUpdateTrade2
                Dim loUpdate As MsgOrderUpdateTrade2 = DirectCast(poMessage, MsgOrderUpdateTrade2)
                Return New MsgOrderUpdateTradeD(loUpdate.Update)
            Case MessageType.OrderUpdateTradeLeg
                Return New MsgOrderUpdateTradeLegD(DirectCast(poMessage, MsgOrderUpdateTradeLeg))
            Case MessageType.OrderUpdateTradeLeg2
                Dim loUpdate As MsgOrderUpdateTradeLeg2 = DirectCast(poMessage, MsgOrderUpdateTradeLeg2)
                Return New MsgOrderUpdateTradeLegD(loUpdate.Update)
            Case MessageType.OrderUpdateMulti
                Return New MsgOrderUpdateMultiD(DirectCast(poMessage, MsgOrderUpdateMulti))
            Case MessageType.OrderUpdateMulti2
                Dim loUpdate As MsgOrderUpdateMulti2 = DirectCast(poMessage, MsgOrderUpdateMulti2)
                Return New MsgOrderUpdateMultiD(loUpdate.Update)
            Case MessageType.MsgAccountSnapshot
                Return New MsgAccountSnapshot(DirectCast(poMessage, MsgAccountSnapshot))
            Case Else
                Return poMessage
        End Select
    End Function

End Class
