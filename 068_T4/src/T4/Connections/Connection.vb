Option Strict On
Option Explicit On 
Imports System

Imports T4.Messages

Namespace T4.Connections

    ''' <summary>
    ''' This is the base class for all connections.  It provides events to handle 
    ''' standard connection events, and properties and methods to control the general 
    ''' behaviour of a connection.
    ''' </summary>
    Public MustInherit Class Connection
        Implements IDisposable

#Region " Events "

#Region "Message"
        ' Messages received over the connection because they are delivered to the application
        Public Event Message(ByVal poConnection As Connection, ByVal poMessage As Message)
        ''' <summary>
        ''' RaiseEvent runs the handlers synchronously on the raising thread and does nothing when
        ''' none are attached. A slow handler holds up whichever thread raised the event.
        ''' </summary>
        Protected Sub RaiseEventMessage(ByVal poConnection As Connection, ByVal poMessage As Message)
            RaiseEvent Message(poConnection, poMessage)
        End Sub
#End Region

#Region "Connected"
        '   Connected fired when the connection has been established, and is alive
        '           and any initial processing of the connection has been done so that the 
        '           application can use it
        Public Event Connected(ByVal poConnection As Connection)
        Protected Sub RaiseEventConnected(ByVal poConnection As Connection)
            RaiseEvent Connected(poConnection)
        End Sub
#End Region

#Region "Disconnected"
        '   Disconnected fired when the connection is no longer functional.  May fire 
        '           due to error at the connection, via the heartbeat, or just because 
        '           the application requested that it be disconnected.
        Public Event Disconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
        ''' <summary>
        ''' pbRetry is passed ByRef, so handlers can change it and the raising code sees the value
        ''' after RaiseEvent returns. With several handlers, all share the same variable and the
        ''' last one to set it wins.
        ''' </summary>
        Protected Sub RaiseEventDisconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
            RaiseEvent Disconnected(poConnection, psReason, pbRetry)
        End Sub
#End Region

#Region "Send backlog error"
        Public Event SendBacklogError(ByVal poConnection As Connection, ByVal psReason As String)
        Protected Sub RaiseEventSendBacklogError(ByVal poConnection As Connection, ByVal psReason As String)
            RaiseEvent SendBacklogError(poConnection, psReason)
        End Sub
#End Region

#Region "ConnectFailed"
        Public Event ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
        ''' <summary>
        ''' As with Disconnected, a handler's change to pbRetry is seen by the raising code once the
        ''' event returns.
        ''' </summary>
        Protected Sub RaiseEventConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
            RaiseEvent ConnectFailed(poConnection, psReason, pbRetry)
        End Sub
#End Region

#Region "Verify"
        Public Event Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean)
        ''' <summary>
        ''' pbValid comes back to the caller ByRef. If no handler is attached, it keeps whatever
        ''' value the caller passed in.
        ''' </summary>
        Protected Sub RaiseEventVerify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean)
            RaiseEvent Verify(psRemoteName, psDomainName, pbValid)
        End Sub
#End Region

#Region "Heartbeat"
        Public Event Heartbeat(ByVal poConnection As Connection)
        Protected Sub RaiseEventHeartbeat(ByVal poConnection As Connection)
            RaiseEvent Heartbeat(poConnection)
        End Sub
#End Region

#Region "HeartbeatSendNeeded"
        ' This is intended to be one off event when we need to send a heartbeat message
        Public Event HeartbeatSendNeeded(ByVal poConnection As Connection, poMessage As Message, ByRef pbHandled As Boolean)
        ''' <summary>
        ''' pbHandled comes back ByRef. If no handler is attached or none sets it, it keeps the
        ''' caller's initial value.
        ''' </summary>
        Protected Sub RaiseEventHeartbeatSendNeeded(ByVal poConnection As Connection, poMessage As Message, ByRef pbHandled As Boolean)
            RaiseEvent HeartbeatSendNeeded(poConnection, poMessage, pbHandled)
        End Sub
#End Region

#Region "MsgReceivePerformance"
        Public Event MsgReceivePerformance(piCount As Integer, piLength As Integer, pdecMilliseconds As Decimal)
        Protected Sub RaiseEventMsgReceivePerformance(piCount As Integer, piLength As Integer, pdecMilliseconds As Decimal)
            RaiseEvent MsgReceivePerformance(piCount, piLength, pdecMilliseconds)
        End Sub
#End Region

#Region "MsgSentPerformance"
        Public Event MsgSentPerformance(piCount As Integer, piLength As Integer, pdecMilliseconds As Decimal)
        Protected Sub RaiseEventMsgSentPerformance(piCount As Integer, piLength As Integer, pdecMilliseconds As Decimal)
            RaiseEvent MsgSentPerformance(piCount, piLength, pdecMilliseconds)
        End Sub
#End Region

#End Region

        ''' <summary>
        ''' Friend limits derived types to this assembly. Outside code gets connections only through
        ''' CreateConnection.
        ''' </summary>
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' The base holds nothing to release. Derived types that own sockets or threads must
        ''' override this.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            ' Do nothing
        End Sub

        ''' <summary>
        ''' Find out the current connection count across all threads.  
        ''' </summary>
        Public Shared Function TotalConnectionCount() As Integer
            ' This is shared state, not per instance, so the count includes connections created
            ' anywhere in the process.
            Return goThread.ConnectionCount
        End Function

        ''' <summary>
        ''' Create a connection from the given configuration.
        ''' </summary>
        ''' <param name="poConfig">The connection configuration values</param>
        ''' <param name="pbUseReceiveQueue">Normally true, get the connection to handle Message Receives on an independent thread so as to avoid read backlogs holding up the socket</param>
        ''' <remarks>
        ''' Accepted configs are given in the document 
        ''' SocketConnection Configuration
        ''' </remarks>
        Public Shared Function CreateConnection(ByVal poConfig As IDictionary, ByVal pbUseReceiveQueue As Boolean) As Connection

            ' The dictionary is wrapped as a single server, so no random choice is made. This path
            ' calls the server overload directly, outside the Try block, so exceptions from a
            ' connection constructor reach the caller here.
            Return CreateConnection(New ConnectionSvrConfiguration.ConnectionServer(poConfig), pbUseReceiveQueue)

        End Function

        ''' <summary>
        ''' Create a connection from the given configuration.
        ''' </summary>
        ''' <param name="poConfig">A configuration object that may hold several servers, one of which is chosen at random</param>
        ''' <param name="pbUseReceiveQueue">Normally true, get the connection to handle Message Receives on an independent thread so as to avoid read backlogs holding up the socket</param>
        ''' <remarks>
        ''' Accepted configs are given in the document 
        ''' SocketConnection Configuration
        ''' </remarks>
        Public Shared Function CreateConnection(ByVal poConfig As ConnectionSvrConfiguration, ByVal pbUseReceiveQueue As Boolean) As Connection
            Try
                Dim oServerConfig As ConnectionSvrConfiguration.ConnectionServer = Nothing

                ' Randomly choose between configured connections if more than one 
                ' of the ones in the list.
                If poConfig.Count > 1 Then
                    ' Randomize reseeds from the system timer. Rnd returns a value from 0 up to
                    ' but not including 1, so Int(Rnd() * Count) always lies between 0 and Count -
                    ' 1. For example, with 3 servers and Rnd giving 0.7, Int(2.1) = 2 selects the
                    ' last entry.
                    Randomize()
                    ' Step 1, get an index into the set of connections
                    Dim liSvr As Integer = CInt(Int(Rnd() * poConfig.Count))
                    ' Step 2, get the server at that index
                    oServerConfig = poConfig(liSvr)
                ElseIf poConfig.Count = 1 Then
                    ' With exactly one server there is no need to call Rnd.
                    oServerConfig = poConfig(0)
                Else
                    ' With no servers configured, oServerConfig stays Nothing. The overload called
                    ' below returns Nothing for it, so the caller gets Nothing rather than an
                    ' exception.
                    Trace.WriteLine("Connection::CreateConnection No Connections Available", "Error")
                End If

                Return CreateConnection(oServerConfig, pbUseReceiveQueue)

            Catch ex As Exception
                ' Any exception, including one thrown by a connection constructor, is logged and
                ' turned into a Nothing result. Callers must check for Nothing.
                Trace.WriteLine("Connection::CreateConnection Error creating connection: " & ex.ToString, "Error")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Create a connection from the given configuration and type.
        ''' </summary>
        ''' <param name="poConfig">The configuration, must be the type expected by the type mentioned in the config</param>
        ''' <param name="pbUseReceiveQueue">Normally true, get the connection to handle Message Receives on an independent thread so as to avoid read backlogs holding up the socket</param>
        ''' <remarks>
        ''' Accepted configs are given in the document 
        ''' SocketConnection Configuration
        ''' </remarks>
        Public Shared Function CreateConnection(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean) As Connection
            Dim oConnection As Connection = Nothing
            If poConfig IsNot Nothing Then

                ' The target is logged before the type is checked, so a failed lookup can still be
                ' traced to its server.
                Trace.WriteLine(String.Format("Connection::CreateConnection Connecting to [{0}]", poConfig.Description), "T4Connection")

                ' Both sides go through UCase, so the Type value matches regardless of case. A new
                ' connection type needs its own Case here, or it falls to Case Else.
                Select Case UCase(poConfig.Item("Type"))

                    Case UCase("SocketConnection")
                        oConnection = New SocketConnection(poConfig, pbUseReceiveQueue)

                    Case UCase("SocketConnectionRaw")
                        oConnection = New SocketConnectionRaw(poConfig, pbUseReceiveQueue)

                    Case UCase("SSLConnection")
                        oConnection = New SSLConnection(poConfig, pbUseReceiveQueue)

                    Case UCase("SSLConnectionRaw")
                        oConnection = New SSLConnectionRaw(poConfig, pbUseReceiveQueue)

                    Case UCase("FIXSocketConnection")
                        oConnection = New FIXSocketConnection(poConfig, pbUseReceiveQueue)

                    Case UCase("FIXSocketConnection2")
                        oConnection = New FIXSocketConnection2(poConfig, pbUseReceiveQueue)

                    Case UCase("FIXSSLConnection")
                        oConnection = New FIXSSLConnection(poConfig, pbUseReceiveQueue)

                    Case UCase("FIXSSLConnection2")
                        oConnection = New FIXSSLConnection2(poConfig, pbUseReceiveQueue)

                    Case UCase("ICEImpactSocketConnection")
                        oConnection = New ICEImpactSocketConnection(poConfig, pbUseReceiveQueue)

                    Case UCase("ICEImpactSSLConnection")
                        oConnection = New ICEImpactSSLConnection(poConfig, pbUseReceiveQueue)

                    Case UCase("NtKNConnection2")
                        oConnection = New NtKNConnection2(poConfig, pbUseReceiveQueue)

                    Case UCase("LiffeXDPSocketConnection")
                        oConnection = New LiffeXDPSocketConnection(poConfig, pbUseReceiveQueue)

                    Case UCase("LMESourceSocketConnection")
                        oConnection = New LMESourceSocketConnection(poConfig, pbUseReceiveQueue)

                    Case UCase("EurexETISocketConnection")
                        oConnection = New EurexETISocketConnection(poConfig, pbUseReceiveQueue)

                    Case UCase("CFEPITCHSpinSocketConnection")
                        oConnection = New CFEPITCHSpinSocketConnection(poConfig, pbUseReceiveQueue)

                    ' An unrecognised type is only logged. No exception is thrown and oConnection
                    ' stays Nothing.
                    Case Else
                        Trace.WriteLine("Connection::CreateConnection Error: Type [" & poConfig.Item("Type") & "] not recognised", "Error")

                End Select
            End If

            ' Nothing is returned when poConfig is Nothing or the type is not recognised. A
            ' connection is returned unconnected, with no Connect call made.
            Return oConnection

        End Function

#Region "Properties"

        ''' <summary>
        ''' This is the host address that the connection talks to
        ''' </summary>
        Public MustOverride ReadOnly Property HostAddress() As String

        ''' <summary>
        ''' This is the local address (address of this pc) that the connection talks to
        ''' </summary>
        Public MustOverride ReadOnly Property LocalAddress() As String

        ''' <summary>
        ''' This is the remote address (computer name, or ip and port) that the connection talks to
        ''' </summary>
        Public MustOverride ReadOnly Property RemoteAddress() As String

        ''' <summary>
        ''' This is the sessionID of the connection
        ''' </summary>
        Public MustOverride ReadOnly Property SessionID() As String

        ''' <summary>
        ''' Get the name of the connection.  This is used as a logging aid.
        ''' </summary>
        Public MustOverride Property Name() As String

        '   IsConnected Get whether the connection is connected or not
        Public MustOverride ReadOnly Property IsConnected() As Boolean

        '   ShouldBeConnected This says whether we want the connection to be connected
        Public MustOverride ReadOnly Property ShouldBeConnected() As Boolean

        '   PendingHeartbeats
        Public MustOverride ReadOnly Property PendingHeartbeats() As Integer

        '   ReadyForMessages
        Public MustOverride Property ReadyForMessages() As Boolean

        '   RemoteTime()
        '       remote time at the time of the last heartbeat 
        Public MustOverride Function RemoteTime() As DateTime

        Public MustOverride Function RemoteTime(ByVal pdTime As DateTime) As DateTime

        '   ExpectingDisconnect
        Public MustOverride Property ExpectingDisconnect() As Boolean
        '   RespondToHeartbeats Set to true to automatically do the right thing
        Public MustOverride Property RespondToHeartbeats() As Boolean

        '   MessagesSent    in general, apps should get event driven info
        Public MustOverride ReadOnly Property MessagesSent() As Long
        '   MessagesReceived    from performance monitor info
        Public MustOverride ReadOnly Property MessagesReceived() As Long
        '   BytesSent
        Public MustOverride ReadOnly Property BytesSent() As Long
        '   BytesReceived
        Public MustOverride ReadOnly Property BytesReceived() As Long
        '   PeakSendQueueCount
        Public MustOverride ReadOnly Property PeakSendQueueCount() As Long
        '   PeakSendQueueSize
        Public MustOverride ReadOnly Property PeakSendQueueSize() As Long
        '   SendQueueCount
        '       Messages in the queue, to be sent
        Public MustOverride ReadOnly Property SendQueueCount() As Long
        '   SendQueueSize
        '       Byte size of messages in the sendQueue   
        Public MustOverride ReadOnly Property SendQueueSize() As Long

        '   Batching
        Public MustOverride Property Batching() As BatchSetting
        Public Enum BatchSetting
            None = 0
            Any = 1
            AnyNoCompression = 3
            Take = None
            All = Any
        End Enum

#End Region

#Region "Methods"

        '   Connect()       Actively cause the connection to connect
        Public MustOverride Sub Connect()
        '   Disconnect()    Actively cause the connection to disconnect.
        Public MustOverride Sub Disconnect()

        '   SendMessage()   Send a message
        Public MustOverride Function SendMessage(ByVal poMessage As Message) As Boolean
        '   SendMessage()   Send a collection of messages
        Public MustOverride Function SendMessage(ByVal poMessages As ICollection) As Boolean

        Public MustOverride Sub LogMsgSent(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
        Public MustOverride Sub LogMsgReceive(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)

#End Region

    End Class

End Namespace
