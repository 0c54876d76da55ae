' Keeps one socket connection to a local server on the loopback address alive and passes its
' events and messages on to callers. SetupConnection is the only place that builds a connection,
' and the constructor, Start, FailAndRetry and the ConnectFailed and Disconnected handlers all go
' through it. Each pass that dials a server also moves a server rotation that picks the next port.
' mbShouldBeConnected and mbIsDisposed gate every reconnect, so Stop and Dispose set them before
' the connection drops. On connect, a heartbeat is sent and the Connected event raised.
Imports System.Collections.Generic
Imports T4.Connections
Imports T4.Messages

Friend Class RTDConnection
    Implements IDisposable

    Private mbIsDisposed As Boolean = False
    ''' <summary>
    ''' True while the owner wants a live connection. SetupConnection returns right after tearing
    ''' down when it is False, and the Disconnected handler reconnects only while it is True.
    ''' </summary>
    Private mbShouldBeConnected As Boolean = False
    Private WithEvents moConnection As Connection

    Private moSvrConfig As List(Of ConnectionSvrConfiguration.ConnectionServer)
    Private mbDisconnecting As Boolean = False

    ''' <summary>
    ''' Counts heartbeats the connection accepted. Nothing here resets it, so the count carries
    ''' across reconnects and caps ProcessHeartbeatResponse at five sends in total.
    ''' </summary>
    Private miHeartbeatSent As Integer = 0
    Private miHeartbeatReceived As Integer = 0
    Private miHeartbeatTime As Long = 0

    ''' <summary>
    ''' Starts True. While False, SendMessage lets only heartbeat, heartbeat response, message
    ''' requests and system name messages through.
    ''' </summary>
    Private mbLoggedIn As Boolean = True

    Private mblnIsConnected As Boolean = False

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return mblnIsConnected
        End Get
    End Property

    Public Event Message(ByVal message As Message)
    Public Event Connected()
    Public Event Disconnected(psReason As String)
    Public Event ConnectionFailed(psReason As String)

    Public Sub New()
        MyBase.new()

        mbShouldBeConnected = True
        SetupConnection(True)
    End Sub

    Friend Sub Start()
        If mbIsDisposed Then
            Tracing.InfoTrace("RTDConnection.Start(), Object has been disposed.")
            Return
        End If

        mbShouldBeConnected = True
        SetupConnection(True)
    End Sub

    Friend Sub [Stop]()
        ' Cleared before Disconnect so the Disconnected handler, which reconnects only while this
        ' is True, does not open a new connection.
        mbShouldBeConnected = False
        Disconnect()
    End Sub

    ''' <summary>
    ''' Server to dial on the next SetupConnection. It starts at primary and moves primary,
    ''' failover1, failover2, rtd, then back to primary.
    ''' </summary>
    Private meLastServerType As APIServerType = APIServerType.primary
    Private mstrLastPort As String = ""
    ReadOnly Property LastServerType As APIServerType
        Get
            Return meLastServerType
        End Get
    End Property
    ''' <summary>
    ''' Always tears down the current connection first, so at most one connection is live. Each call
    ''' dials the port of LastServerType and then moves the rotation once.
    ''' </summary>
    Private Sub SetupConnection(Optional ByVal resetport As Boolean = False)
        If mbIsDisposed Then
            Tracing.InfoTrace("RTDConnection.SetUpConnection(), Object has been disposed.")
            Return
        End If

        Disconnect()

        If mbShouldBeConnected = False Then
            Return
        End If

        Dim oConfig As New Hashtable
        oConfig.Add("Type", "SocketConnection")
        Select Case meLastServerType
            Case APIServerType.primary
                ' The port is the enum's integer as two digits after 111, so a value of 3 gives
                ' ":11103".
                mstrLastPort = String.Format(":111{0:00}", CInt(APIServerType.primary))
            Case APIServerType.failover1
                mstrLastPort = String.Format(":111{0:00}", CInt(APIServerType.failover1))
            Case APIServerType.failover2
                mstrLastPort = String.Format(":111{0:00}", CInt(APIServerType.failover2))
            Case APIServerType.rtd
                mstrLastPort = String.Format(":111{0:00}", CInt(APIServerType.rtd))
            ' Any other type wraps back to primary.
            Case Else
                meLastServerType = APIServerType.primary
                mstrLastPort = String.Format(":111{0:00}", CInt(APIServerType.primary))
        End Select

        oConfig.Add("HostAddress", "127.0.0.1" & mstrLastPort)
        oConfig.Add("Timer", "500")
        ' A Nothing result throws below rather than leaving the object without a connection.
        moConnection = Connection.CreateConnection(oConfig, False)

        If (moConnection IsNot Nothing) Then
            moConnection.Name = "T4RTDConnection"
            moConnection.Batching = Connection.BatchSetting.All
            moConnection.ReadyForMessages = True
            mbDisconnecting = False

            Tracing.InfoTrace(String.Format("RTDConnection::SetupConnection Connection Created: {0}, {1}, {2}", moConnection.Name, moConnection.SessionID, moConnection.HostAddress), "T4RTDServer")

            ' Name, batching and readiness are set before Connect so they are in place when the
            ' connection starts raising events.
            moConnection.Connect()
        Else
            Tracing.InfoTrace("RTDConnection::SetupConnection No Connection Created")
            Throw New Exception("No connection could be created")
        End If

        ' The rotation moves even if Connect later fails, so the next SetupConnection, such as the
        ' one from ConnectFailed, tries the following server. rtd falls to Case Else and wraps to
        ' primary.
        Select Case meLastServerType
            Case APIServerType.primary
                meLastServerType = APIServerType.failover1
                mstrLastPort = String.Format(":111{0:00}", CInt(APIServerType.failover1))
            Case APIServerType.failover1
                meLastServerType = APIServerType.failover2
                mstrLastPort = String.Format(":111{0:00}", CInt(APIServerType.failover2))
            Case APIServerType.failover2
                meLastServerType = APIServerType.rtd
                mstrLastPort = String.Format(":111{0:00}", CInt(APIServerType.rtd))
            Case Else
                meLastServerType = APIServerType.primary
                mstrLastPort = String.Format(":111{0:00}", CInt(APIServerType.primary))
        End Select
    End Sub

    Friend Sub Disconnect()
        mbDisconnecting = True

        If moConnection IsNot Nothing Then
            Try
                ' Errors from closing a broken connection are dropped so the reference is always
                ' cleared and a new one can be built.
                moConnection.Disconnect()
                moConnection.Dispose()
            Catch ex As Exception

            End Try
            moConnection = Nothing
        End If
    End Sub

    Private Sub moConnection_Connected(ByVal poConnection As Connection) Handles moConnection.Connected
        Tracing.InfoTrace(String.Format("RTDConnection::moConnection_Connected [{0}]", moConnection.HostAddress), "T4RTDServer")
        ' The first heartbeat goes out before IsConnected is set and Connected is raised.
        SendHeartbeat()
        mblnIsConnected = True
        RaiseEvent Connected()
    End Sub

    Private Sub moConnection_ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.ConnectFailed
        Tracing.ErrorTrace(String.Format("RTDConnection::moConnection_ConnectFailed [{0}]", moConnection.HostAddress))
        mblnIsConnected = False
        ' Reconnects to the next server in the rotation before telling listeners, so
        ' ConnectionFailed handlers run with the new attempt already under way.
        SetupConnection()
        RaiseEvent ConnectionFailed(psReason)
    End Sub

    Private Sub moConnection_Disconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.Disconnected
        Tracing.ErrorTrace(String.Format("RTDConnection::moConnection_Disconnected [{0}]", poConnection.HostAddress))
        mblnIsConnected = False
        ' After Stop or Dispose the drop is silent and no reconnect is tried.
        If mbShouldBeConnected AndAlso (Not mbIsDisposed) Then
            RaiseEvent Disconnected(psReason)
            SetupConnection()
        End If
    End Sub

    Private Sub moConnection_Message(ByVal poConnection As Connection, ByVal poMessage As Message) Handles moConnection.Message

        RaiseEvent Message(poMessage)

    End Sub

    Private Sub moConnection_Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean) Handles moConnection.Verify
        pbValid = True
    End Sub

    Friend Function SendMessage(ByVal poMessage As Message) As Boolean
        If moConnection Is Nothing Then
            Tracing.ErrorTrace(String.Format("RTDConnection::SendMessage No Connection to send message: {0}", poMessage.MessageType.ToString))
            Return False
        ElseIf (mbLoggedIn OrElse poMessage.MessageType = MessageType.Heartbeat OrElse poMessage.MessageType = MessageType.HeartbeatResponse OrElse poMessage.MessageType = MessageType.MessageRequests OrElse poMessage.MessageType = MessageType.SystemName) Then
            Return moConnection.SendMessage(poMessage)
        Else
            Tracing.ErrorTrace(String.Format("RTDConnection::SendMessage [{0}] Not logged in so cannot send message: {1}", moConnection.HostAddress, poMessage.MessageType.ToString))
            Return False
        End If

    End Function

    Private Sub SendHeartbeat()
        Dim oHB As New MsgHeartbeat()

        oHB.TimeStamp = HighResolutionDateTime.Now.Ticks

        If (SendMessage(oHB)) Then miHeartbeatSent += 1
    End Sub

    Private Sub ProcessHeartbeatResponse(ByVal poMessage As Message)
        Dim oHBRsp As MsgHeartbeatResponse = CType(poMessage, MsgHeartbeatResponse)

        ' A response stamped 1,000 ticks ago adds 1,000. A stamp ahead of the current time adds 0
        ' rather than a negative value.
        miHeartbeatTime += Math.Max(0, (HighResolutionDateTime.Now.Ticks - oHBRsp.TimeStamp))
        miHeartbeatReceived += 1

        ' Each response triggers the next heartbeat until five have been sent, and then the
        ' exchange stops.
        If (miHeartbeatSent < 5) Then
            SendHeartbeat()
        End If
    End Sub

    Public Sub FailAndRetry()
        ' Drops the current connection and dials the next server in the rotation, as long as the
        ' object should still be connected and is not disposed.
        SetupConnection(False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Set first so a Disconnected event raised while disposing does not reconnect. The
        ' connection reference is left in place.
        mbIsDisposed = True
        If moConnection IsNot Nothing Then
            moConnection.Dispose()
        End If
    End Sub
End Class
