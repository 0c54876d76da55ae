' Implements a TCP connection over a .NET socket, either dialled from a "HostAddress" setting or
' wrapped around an already accepted socket, and hands received bytes to a subclass parser.
' OnConnectRequest starts an asynchronous connect whose callback calls StartSocket, and the
' accepting constructor calls StartSocket directly. StartSocket only starts reading once
' ReadyForMessages is True, and runs at most once per socket. Socket_Read appends incoming bytes
' to the shared moReadStream and calls ProcessBuffer. ProcessBuffer repeatedly calls
' ProcessBufferImp, then keeps any unconsumed tail for the next read. Writes go out with BeginSend
' and are finished synchronously in Socket_Write, and OnDisconnectRequest tears down the socket
' and stream and clears the started flag.
Option Explicit On
Option Strict On
Imports System.Configuration

Namespace T4.Connections

  Public MustInherit Class BaseSocketConnection
                    Inherits BaseConnection

    ''' <summary>
    ''' Per-send state passed through BeginSend, so the callback can find the whole payload and its
    ''' timer.
    ''' </summary>
    Private Class WriteState
      Public Socket As System.Net.Sockets.Socket
      Public Buffer() As Byte
      Public ReadOnly Timer As New PerformanceTimer(True)
    End Class

    ''' <summary>
    ''' Per-socket receive state reused by every BeginReceive on that socket, so its buffer is
    ''' allocated once.
    ''' </summary>
    Private Class ReadState
      Public Socket As System.Net.Sockets.Socket
      Public Buffer() As Byte
      Public Sub New(ByVal poSocket As System.Net.Sockets.Socket, ByVal piReadBufferSize As Integer)
        Socket = poSocket
        ' ReDim takes an upper bound, so the buffer holds piReadBufferSize + 1 bytes, e.g. 250001
        ' for the default.
        ReDim Buffer(piReadBufferSize)
      End Sub
    End Class


    ''' <summary>
    ''' Sizes both the OS socket buffers and the receive buffer, and acts as the trace threshold for
    ''' large reads and sends. Only the dialling constructor overrides these defaults; an accepted
    ''' socket keeps 250000 and 100000.
    ''' </summary>
    Private miReadBufferSize As Integer = 250000
    Private miWriteBufferSize As Integer = 100000


    ''' <summary>
    ''' Dialling side: passes False for the base flag that the accepting constructor sets True.
    ''' Nothing connects here; the socket is only created later in OnConnectRequest.
    ''' </summary>
    Protected Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer,
                      ByVal psDisconnectTrace As String,
                      ByVal pbSendDisconnectMessage As Boolean,
                      ByVal pbUseReceiveQueue As Boolean,
                      Optional ByVal piReadBufferSize As Integer = 250000,
                      Optional ByVal piWriteBufferSize As Integer = 100000)

      MyBase.New(poConfig, False, psDisconnectTrace, pbUseReceiveQueue)

      miReadBufferSize = piReadBufferSize
      miWriteBufferSize = piWriteBufferSize
      msHostAddress = poConfig.Item("HostAddress")
      mbSendDisconnectMessage = pbSendDisconnectMessage

    End Sub

    Protected Sub New(ByVal poSocket As System.Net.Sockets.Socket,
                      ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer,
                      ByVal psDisconnectTrace As String,
                      ByVal pbSendDisconnectMessage As Boolean,
                      ByVal pbUseReceiveQueue As Boolean)

      MyBase.New(poConfig, True, psDisconnectTrace, pbUseReceiveQueue)

      mbSendDisconnectMessage = pbSendDisconnectMessage

      Try

        moSocket = poSocket

        Dim loEndPoint As System.Net.IPEndPoint = CType(moSocket.RemoteEndPoint, System.Net.IPEndPoint)
        msHostAddress = loEndPoint.Address.ToString & ":" & loEndPoint.Port

        SetSocketOptions(moSocket)

        ' Starts reading at once only if ReadyForMessages is already True; otherwise the
        ' ReadyForMessages setter starts it later.
        StartSocket()

      Catch loEx As Exception
        Trace.WriteLine("BaseSocketConnection::New " & GetDescription() & " Error: " & loEx.ToString, GetDisconnectErrorCatagory)
        ' On any failure the base part is disposed before rethrowing, so the caller gets the
        ' exception and no half-built connection.
        MyBase.Dispose()
        Throw loEx
      End Try

    End Sub

#Region " Socket Connect Methods "

    ''' <summary>
    ''' Guards against overlapping connect attempts; it is cleared in the catch below or at the end
    ''' of Socket_Connect, whatever the outcome.
    ''' </summary>
    Private mbConnecting As Boolean = False
    ''' <summary>
    ''' Last address resolved, handed back to GetHostIPAddress on the next attempt.
    ''' </summary>
    Private moLastAddr As System.Net.IPAddress

    Protected Overrides Sub OnConnectRequest()

      If mbConnecting = False Then
        Try
          mbConnecting = True

          ' Re-read on each attempt, so a changed setting takes effect on the next reconnect.
          msHostAddress = Me.Config.Item("HostAddress")
          If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::OnConnectRequest " & GetDescription() & " Connecting...", "T4Connection")

          Dim laPart As String() = Strings.Split(msHostAddress, ":")
          If laPart.Length <> 2 Then Throw New ApplicationException(String.Format("HostAddress '{0}' is not in the expected format of <IP Address>:<Port>.", msHostAddress))

          Dim lsIpAddress As String = laPart(0)
          Dim liPort As Int32 = Convert.ToInt32(laPart(1))

          Dim loHostIP As System.Net.IPAddress = GetHostIPAddress(lsIpAddress, System.Net.Sockets.AddressFamily.InterNetwork, moLastAddr)
          Dim loIPEndPoint As New System.Net.IPEndPoint(loHostIP, liPort)
          moLastAddr = loHostIP

          ' Create a new TCP/IP socket.
          moSocket = New System.Net.Sockets.Socket(
                              loHostIP.AddressFamily,
                              System.Net.Sockets.SocketType.Stream,
                              System.Net.Sockets.ProtocolType.Tcp)

          ' Options are applied before BeginConnect, while the socket is still unconnected.
          SetSocketOptions(moSocket)

          '' Connect to the server. 
          moSocket.BeginConnect(loIPEndPoint,
                                New AsyncCallback(AddressOf Socket_Connect),
                                Nothing)

        Catch loEx As Exception
          Trace.WriteLine("BaseSocketConnection::OnConnectRequest " & GetDescription() & " Error: " & loEx.ToString, "Error")
          ' Failure to even begin the connect is reported through RaiseDisconnectedThread, and the
          ' flag is cleared so a later request can retry.
          RaiseDisconnectedThread("Error: " & loEx.Message)
          mbConnecting = False
        End Try

      Else

        If goSwitchTrace.TraceVerbose Then Trace.WriteLine("BaseSocketConnection::OnConnectRequest " & GetDescription() & " Connection already in progress", "T4Connection")

      End If


    End Sub

    ''' <summary>
    ''' Completion callback for BeginConnect. It does nothing if the socket was already cleared by a
    ''' disconnect.
    ''' </summary>
    Private Sub Socket_Connect(ByVal ar As IAsyncResult)

      If moSocket IsNot Nothing Then
        Try

          ' EndConnect throws if the connect failed; every failure path ends in RaiseDisconnected.
          moSocket.EndConnect(ar)

          StartSocket()

        Catch loObjEx As ObjectDisposedException
          RaiseDisconnected("Socket_Connect Error: " & loObjEx.Message)
        Catch loNullEx As NullReferenceException
          RaiseDisconnected("Socket_Connect Error: " & loNullEx.Message)
        Catch loEx As Exception
          Trace.WriteLine("BaseSocketConnection::Socket_Connect " & GetDescription() & " Error: " & loEx.ToString, "Warning")
          RaiseDisconnected("Error: " & loEx.Message)
        End Try
      End If

      mbConnecting = False

    End Sub

#End Region

#Region " Socket Read / Write Methods "

    Private moSocket As System.Net.Sockets.Socket

    ''' <summary>
    ''' Accumulates received bytes. Subclasses parse it in ProcessBufferImp from the current
    ''' Position; it is replaced on each start and set to Nothing on disconnect.
    ''' </summary>
    Protected moReadStream As System.IO.MemoryStream
    Private mbSocketStarted As Boolean = False
    Private mbSendDisconnectMessage As Boolean

    ''' <summary>
    ''' Hook run inside StartSocket's lock, just before Connected is raised and the first receive is
    ''' posted.
    ''' </summary>
    Protected Overridable Sub StartSocketImp()
    End Sub

    ''' <summary>
    ''' Must parse from moReadStream's current Position and leave Position after whatever it
    ''' consumed. Returning False stops the parsing loop, for example when only a partial message
    ''' remains.
    ''' </summary>
    Protected MustOverride Function ProcessBufferImp() As Boolean

    ''' <summary>
    ''' Returns True once the send is posted. On error it disconnects and falls through to the
    ''' Boolean default, False.
    ''' </summary>
    Protected Function OnSendMessageImp(ByVal poBytes() As Byte) As Boolean
      Try
        Dim loWriteState As New WriteState
        loWriteState.Socket = moSocket
        loWriteState.Buffer = poBytes

        If goSwitchTrace.TraceInfo AndAlso poBytes.Length >= miWriteBufferSize Then Trace.WriteLine("BaseSocketConnection::OnSendMessageImp " & GetDescription() & " Send data size: " & poBytes.Length & " >= write buffer: " & miWriteBufferSize, "T4Connection")

        moSocket.BeginSend(loWriteState.Buffer, 0, loWriteState.Buffer.Length, System.Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf Socket_Write), loWriteState)
        ' The send heartbeat is reset when the send is posted, not when it completes.
        ResetSendHeartbeat()

        Return True
      Catch loEx As Exception
        StandardDisconnectOnError("BaseSocketConnection::OnSendMessageImp", "Error", loEx)
      End Try
    End Function

    ''' <summary>
    ''' Completion callback for each BeginReceive. It appends data, drains extra bytes, parses, then
    ''' posts the next receive with the same ReadState.
    ''' </summary>
    Private Sub Socket_Read(ByVal ar As IAsyncResult)

      If moSocket IsNot Nothing Then

        Dim liBytesRead As Int32
        Try

          liBytesRead = moSocket.EndReceive(ar)
          ResetReceiveHeartbeat()
          ' A zero-byte receive means the peer closed; the thrown exception ends in
          ' StandardDisconnectOnError.
          If liBytesRead < 1 Then Throw New Exception("No bytes read - Connection closed")

          If goSwitchTrace.TraceInfo AndAlso liBytesRead >= miReadBufferSize Then Trace.WriteLine("BaseSocketConnection::Socket_Read " & GetDescription() & " Receive data size: " & liBytesRead & " >= read buffer: " & miReadBufferSize & ", Available: " & moSocket.Available, "T4Connection")

          Dim loState As ReadState = CType(ar.AsyncState, ReadState)

          ' Parsing leaves Position somewhere inside the stream, so seek to the end before
          ' appending.
          moReadStream.Seek(0, IO.SeekOrigin.End)
          moReadStream.Write(loState.Buffer, 0, liBytesRead)

          Dim loTimer As New PerformanceTimer(True)
          Dim liIterations As Integer = 0
          ' The socket is blocking (set in StartSocket), so this synchronous Receive loop only
          ' runs while bytes are already waiting. It stops as soon as the timer reaches 1 ms,
          ' which batches bursts into one ProcessBuffer call.
          Do While moSocket.Available > 0 AndAlso loTimer.StopMilliseconds < 1
            liIterations += 1
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine($"BaseSocketConnection::Socket_Read {GetDescription()} BytesAvailable: {moSocket.Available}, Timer: {loTimer.ElapsedMilliseconds}, Iteration: {liIterations}", "T4Connection")
            Dim liBytes As Integer = moSocket.Receive(loState.Buffer, 0, loState.Buffer.Length, System.Net.Sockets.SocketFlags.None)
            ResetReceiveHeartbeat()
            If liBytes < 1 Then Throw New Exception("No bytes read - Connection closed")
            moReadStream.Seek(0, IO.SeekOrigin.End)
            moReadStream.Write(loState.Buffer, 0, liBytes)
            liBytesRead += liBytes
          Loop

          ProcessBuffer()

          ' The next receive is posted only if ProcessBuffer, or a handler it invoked, did not
          ' disconnect and clear the socket.
          If moSocket IsNot Nothing Then moSocket.BeginReceive(loState.Buffer, 0, loState.Buffer.Length, System.Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf Socket_Read), loState)

        Catch loOutOfMemoryEx As OutOfMemoryException
          ' Out-of-memory is traced under a separate category with the stream length before
          ' disconnecting.
          Trace.WriteLine($"BaseSocketConnection::Socket_Read {GetDescription()} BytesRead: {liBytesRead}, moReadStream.Length: {moReadStream.Length}, Error: {loOutOfMemoryEx.ToString}", "EMail")
          RaiseDisconnected("Socket_Read Error: " & loOutOfMemoryEx.Message)
        Catch loObjEx As ObjectDisposedException
          RaiseDisconnected("Socket_Read Error: " & loObjEx.Message)
        Catch loNullEx As NullReferenceException
          RaiseDisconnected("Socket_Read Error: " & loNullEx.Message)
        Catch ex As Exception
          StandardDisconnectOnError("BaseSocketConnection::Socket_Read", "Error", ex)
        End Try

      End If

    End Sub

    ''' <summary>
    ''' Runs ProcessBufferImp until it declines or everything is consumed, then compacts the stream
    ''' so the unread tail starts at 0.
    ''' </summary>
    Private Sub ProcessBuffer()

      Try


        Dim liLastWritePostion As Long = 0

        moReadStream.Seek(0, System.IO.SeekOrigin.Begin)
        Do While moReadStream.Length > liLastWritePostion
          If ProcessBufferImp() = False Then Exit Do
          ' A handler may have disconnected during parsing and set the stream to Nothing, so it is
          ' re-checked before reading Position.
          If moReadStream IsNot Nothing Then liLastWritePostion = moReadStream.Position
        Loop

        ' Zero means nothing was consumed, so the stream is left untouched and the partial data
        ' waits for more bytes.
        If liLastWritePostion > 0 Then
          If moReadStream IsNot Nothing Then

            If moReadStream.Length = liLastWritePostion Then
              moReadStream.SetLength(0)
            Else

              moReadStream.Seek(liLastWritePostion, IO.SeekOrigin.Begin)
              ' Example: length 100 and consumed 60 gives an array of 41 (upper bound 40). Read
              ' returns 40, and only those 40 bytes are written back after truncating, ready for
              ' the next append.
              Dim lbBuffer(Convert.ToInt32(moReadStream.Length - liLastWritePostion)) As Byte
              Dim liBytesRead As Integer = moReadStream.Read(lbBuffer, 0, lbBuffer.Length)

              moReadStream.SetLength(0)
              moReadStream.Write(lbBuffer, 0, liBytesRead)

            End If

            ' Raised only when at least one message's bytes were consumed in this pass.
            RaiseMessageBatchComplete()

          End If

        End If

      Catch ex As Exception
        StandardDisconnectOnError("BaseSocketConnection::ProcessBuffer", "Error", ex)
      End Try
    End Sub

    ''' <summary>
    ''' Completion callback for BeginSend. A partial send is finished here with blocking Send calls,
    ''' so SendComplete(True) fires only after the whole buffer is out.
    ''' </summary>
    Private Sub Socket_Write(ByVal ar As IAsyncResult)

      Dim iBytesWritten As Integer = 0
      Try
        ' If the socket was already cleared, the count stays 0 and the check below turns that into
        ' a disconnect.
        If moSocket IsNot Nothing Then iBytesWritten = moSocket.EndSend(ar)
        If iBytesWritten < 1 Then Throw New Exception("No bytes written - Connection closed")

        Dim loState As WriteState = CType(ar.AsyncState, WriteState)
        Do While iBytesWritten < loState.Buffer.Length
          Dim iBytes As Integer = moSocket.Send(loState.Buffer, iBytesWritten, loState.Buffer.Length - iBytesWritten, System.Net.Sockets.SocketFlags.None)
          If iBytes < 1 Then
            Throw New Exception("No bytes written - Connection closed")
          End If
          iBytesWritten += iBytes
        Loop

        ' The timer belongs to the WriteState created when the send was posted, so this flags
        ' whole sends that took more than 1 ms.
        If loState.Timer.ElapsedMilliseconds > 1 Then Trace.WriteLine($"BaseSocketConnection::Socket_Write {GetDescription()} Length: {loState.Buffer.Length:#,###,##0}, Duration: {loState.Timer.ElapsedMilliseconds:#,##0}ms", "Warning")

        SendComplete(True)

      Catch loOutOfMemoryEx As OutOfMemoryException
        Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Write {0} BytesWritten: {1}, Error: {2}", GetDescription(), iBytesWritten, loOutOfMemoryEx.ToString), "EMail")
        RaiseDisconnected("Socket_Written Error: " & loOutOfMemoryEx.Message)
      Catch loObjEx As ObjectDisposedException
        RaiseDisconnected("Socket_Write Error: " & loObjEx.Message)
      Catch loNullEx As NullReferenceException
        RaiseDisconnected("Socket_Write Error: " & loNullEx.Message)
      Catch ex As Exception
        StandardDisconnectOnError("BaseSocketConnection::Socket_Write", "Error", ex)
      End Try

    End Sub

    ''' <summary>
    ''' Each teardown step swallows its own errors, so a failed goodbye or Shutdown still closes the
    ''' socket. The Finally resets the fields so a later StartSocket can begin afresh.
    ''' </summary>
    Protected Overrides Sub OnDisconnectRequest()
      Try

        ' Set first, so disconnect events raised by the callbacks failing below can be told apart
        ' from unexpected drops.
        Me.ExpectingDisconnect = True
        Me.SendComplete(False)

        If moSocket IsNot Nothing Then

          If mbSendDisconnectMessage = True Then
            Try
              If moSocket.Connected = True Then
                Dim loDisconnecting As New T4.Messages.MsgDisconnecting
                Me.OnSendMessage(loDisconnecting)

                ' Gives the just-posted disconnecting message a moment to go out before Shutdown.
                System.Threading.Thread.Sleep(10)
              End If
            Catch
            End Try
          End If

          Try
            If moSocket IsNot Nothing Then moSocket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
          Catch
          End Try

          Try
            If moSocket IsNot Nothing Then moSocket.Close()
          Catch
          End Try
          moSocket = Nothing

        End If

        If moReadStream IsNot Nothing Then
          moReadStream.Close()
          moReadStream = Nothing
        End If

      Catch ex As Exception
        Trace.WriteLine("BaseSocketConnection::OnDisconnectRequest " & GetDescription() & " Error: " & ex.ToString, "Error")
      Finally
        mbSocketStarted = False
        moSocket = Nothing
        moReadStream = Nothing
      End Try

    End Sub

    ''' <summary>
    ''' StartSocket is called on any change, including to False, in which case it just skips because
    ''' the connection is not ready.
    ''' </summary>
    Public Overrides Property ReadyForMessages() As Boolean
      Set(value As Boolean)
        Try
          If MyBase.ReadyForMessages <> value Then
            MyBase.ReadyForMessages = value
            StartSocket()
          End If
        Catch ex As Exception
          Trace.WriteLine("BaseSocketConnection::ReadyForMessages " & GetDescription() & " Error: " & ex.ToString, "Error")
          RaiseDisconnected("Error: " & ex.Message)
        End Try
      End Set
      Get
        Return MyBase.ReadyForMessages
      End Get
    End Property

#End Region

#Region " General Methods "

    ''' <summary>
    ''' Buffer sizes come from the fields, and send and receive timeouts are 1000 ms.
    ''' </summary>
    Private Sub SetSocketOptions(ByVal poSocket As System.Net.Sockets.Socket)
      SetSocketOption(poSocket, System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendBuffer, miWriteBufferSize)
      SetSocketOption(poSocket, System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveBuffer, miReadBufferSize)
      SetSocketOption(poSocket, System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveTimeout, 1000)
      SetSocketOption(poSocket, System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendTimeout, 1000)

      ' The TCP-level options below are skipped when the DisableUrgent app setting is "TRUE" in
      ' any case. Each option goes through SetSocketOption, so a rejected one is only traced.
      If UCase(ConfigurationManager.AppSettings("DisableUrgent")) = "TRUE" Then
        Exit Sub
      End If

      SetSocketOption(poSocket, System.Net.Sockets.SocketOptionLevel.Tcp, System.Net.Sockets.SocketOptionName.Debug, -1)
      SetSocketOption(poSocket, System.Net.Sockets.SocketOptionLevel.Tcp, System.Net.Sockets.SocketOptionName.AcceptConnection, -1)
      SetSocketOption(poSocket, System.Net.Sockets.SocketOptionLevel.Tcp, System.Net.Sockets.SocketOptionName.AcceptConnection, -1)
    End Sub

    Private Sub SetSocketOption(ByVal poSocket As System.Net.Sockets.Socket, ByVal penLevel As System.Net.Sockets.SocketOptionLevel, ByVal penName As System.Net.Sockets.SocketOptionName, ByVal piValue As Integer)
      Try

        poSocket.SetSocketOption(penLevel, penName, piValue)

      Catch ex As Exception

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::SetSocketOption " & GetDescription() & " Level: [" & penLevel.ToString & "], Name: [" & penName.ToString & "], Error: " & ex.ToString, "T4Connection")

      End Try
    End Sub

    ''' <summary>
    ''' Called from the accepting constructor, Socket_Connect and the ReadyForMessages setter,
    ''' possibly on different threads. The lock makes the ready/started check and the first
    ''' BeginReceive happen at most once per socket.
    ''' </summary>
    Protected Sub StartSocket()

      If moSocket IsNot Nothing Then

        Try
          Dim loRemoteEndPoint As System.Net.IPEndPoint = CType(moSocket.RemoteEndPoint, System.Net.IPEndPoint)
          ' Address capture is best effort; a failure is traced and the start still proceeds.
          msRemoteAddress = loRemoteEndPoint.Address.ToString & ":" & loRemoteEndPoint.Port

          Dim loLocalEndPoint As System.Net.IPEndPoint = CType(moSocket.LocalEndPoint, System.Net.IPEndPoint)
          msLocalAddress = loLocalEndPoint.Address.ToString & ":" & loLocalEndPoint.Port

        Catch ex As Exception
          Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Error getting local and remote addresses: " & ex.ToString, "T4Connection")
        End Try

        SyncCtl.EnterLock("BaseSocketConnection::StartSocket")

        Try
          ' Servers must signal readyness before we can start sending starting
          If Me.ReadyForMessages Then

            If Not mbSocketStarted Then
              If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Starting Socket", "T4Connection")

              ' Blocking mode is needed by the synchronous Receive and Send loops in Socket_Read
              ' and Socket_Write.
              moSocket.Blocking = True

              ' A new stream discards any bytes left over from a previous socket.
              moReadStream = New IO.MemoryStream()

              Me.ResetReceiveHeartbeat()

              StartSocketImp()

              ' Connected is raised before the first receive is posted: data already waiting (a
              ' client's login sent as soon as it connected) is then handled while IsConnected is
              ' True, so its answer is sent, not dropped.
              Me.RaiseConnected()
              Dim loState As New ReadState(moSocket, miReadBufferSize)
              moSocket.BeginReceive(loState.Buffer, 0, loState.Buffer.Length, System.Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf Socket_Read), loState)

              ' Set only after the receive is posted; an exception before this leaves the flag
              ' False.
              mbSocketStarted = True
            Else
              If goSwitchTrace.TraceVerbose Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Skipping Start as already started", "T4Connection")
            End If
          Else
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Skipping Start as not ready", "T4Connection")
          End If
        Finally
          SyncCtl.ExitLock("BaseSocketConnection::StartSocket")
        End Try
      Else
        If goSwitchTrace.TraceVerbose Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Skipping Start as no socket", "T4Connection")
      End If


    End Sub

#End Region

#Region " Message processing Methods "

    ''' <summary>
    ''' Builds a message from its type, version and raw bytes and passes it to ReceiveMessage. An
    ''' unknown type returns False, and on the server side it also disconnects. An exception from
    ''' ReceiveMessage is only traced, and the result stays True because the flag was already set.
    ''' </summary>
    Protected Function ProcessMessage(ByVal piMsgType As Int16, ByVal piMsgVer As Int16, ByVal pbData() As Byte) As Boolean
      Try

        Dim loMessage As Messages.Message = Messages.Message.GetMessageFromMessageType(piMsgType, piMsgVer, pbData)

        If loMessage IsNot Nothing Then
          ProcessMessage = True
          ReceiveMessage(loMessage, pbData)
        Else
          Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " Unrecognised message type: " & piMsgType, "Error")
          If Me.Server Then RaiseDisconnected("ProcessMessage: Unrecognised message type: " & piMsgType)
          ProcessMessage = False
        End If

      Catch ex As Exception
        Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " Error: " & ex.ToString, "Error")
      End Try
    End Function

    ''' <summary>
    ''' Same flow for an already built message, using its own Bytes as the raw data. Nothing counts
    ''' as unrecognised.
    ''' </summary>
    Protected Function ProcessMessage(ByVal poMessage As Messages.Message) As Boolean
      Try
        If poMessage IsNot Nothing Then
          ProcessMessage = True
          ReceiveMessage(poMessage, poMessage.Bytes)
        Else
          Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " Unrecognised message type.", "Error")
          If Me.Server Then RaiseDisconnected("ProcessMessage: Unrecognised message type.")
          ProcessMessage = False
        End If

      Catch ex As Exception
        Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " Error: " & ex.ToString, "Error")
      End Try
    End Function


#End Region


  End Class

End Namespace
