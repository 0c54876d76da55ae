' Provides the binary-framed socket connection, a raw pass-through connection, and one TCP
' listener for each of them. SocketConnection validates each frame in turn: the begin string, then
' a header of sequence number, length, type and data size, then the payload and an XOR checksum.
' It delivers a frame only when its sequence number is the next one expected. SocketConnectionRaw
' hands every buffered byte on as a single MsgRawData. Both servers bind to the configured port
' and re-arm an asynchronous accept after each callback, wrapping every accepted socket in their
' matching connection class.
Imports System.Net.Sockets
Imports System.Net
Imports System.IO

Imports T4.Messages

Namespace T4.Connections

  Public Class SocketConnection
    Inherits BaseSocketConnection

    ''' <summary>
    ''' Every frame must start with these five ASCII bytes; the same bytes are kept in mbBeginString
    ''' for length checks.
    ''' </summary>
    Private Const mcBeginString As String = "8=T4|"
    Private mbBeginString() As Byte = System.Text.Encoding.ASCII.GetBytes(mcBeginString)
    Private mlSeqSend As Int64 = 0
    ''' <summary>
    ''' The sequence number expected on the next incoming frame; it starts at zero and is reset
    ''' whenever the socket starts.
    ''' </summary>
    Private mlSeqRec As Int64 = 0

#Region "Constructors"
    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
      MyBase.New(poConfig, "EMail", True, pbUseReceiveQueue)
    End Sub
    Friend Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
      MyBase.New(poSocket, poConfig, "EMail", True, pbUseReceiveQueue)
    End Sub

#End Region

    Protected Overrides Sub StartSocketImp()
      ' Both counters start from zero on every socket start, so the peer's first frame must carry
      ' sequence number 0.
      Me.mlSeqSend = 0
      Me.mlSeqRec = 0
    End Sub

    ''' <summary>
    ''' XORs the bytes into a single byte, running from index 0 to the upper bound minus one, so the
    ''' last byte is not included; for example, {1,2,4} gives 1 Xor 2 = 3, and an empty array gives
    ''' 0.
    ''' </summary>
    Private Function CalcChecksum(ByVal pbBytes() As Byte) As Integer
      Dim lnChecksum As Byte = 0
      For lnPos As Integer = 0 To pbBytes.GetUpperBound(0) - 1
        lnChecksum = lnChecksum Xor pbBytes(lnPos)
      Next
      Return Convert.ToInt32(lnChecksum)
    End Function

    Protected Overrides Function ProcessBufferImp() As Boolean
      Try
        ' A header is 5 begin bytes plus 16 more (Int64 sequence, two Int16 fields, Int32 data
        ' length), so at least 21 bytes must be buffered.
        If Me.moReadStream.Position + Me.mbBeginString.Length + 16 > Me.moReadStream.Length Then
          If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription() & " Incomplete Header", "T4Connection")
          End If
          Return False
        End If

        Dim lnLength As Int16
        Dim lnType As Int16
        ' BinaryReader reads little-endian values and moves moReadStream's position as it reads,
        ' so the checks below compare against what has been consumed so far.
        Dim poBinary As New BinaryReader(Me.moReadStream, System.Text.Encoding.UTF8)
        Dim lsBeginString As String = System.Text.Encoding.UTF8.GetString(poBinary.ReadBytes(Me.mbBeginString.Length))
        If lsBeginString.Length < mcBeginString.Length Then
          If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription() & " Incomplete Begin String", "T4Connection")
          End If
          Return False
        End If
        ' Case-sensitive comparison; any other prefix means the stream is out of step, so the link
        ' is dropped instead of trying to resynchronise.
        If String.Compare(lsBeginString, mcBeginString, False) <> 0 Then
          Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription() & " Begin string [8=T4|] expected, but [" & lsBeginString & "] received", "Error")
          Me.RaiseDisconnected("ProcessBufferImp: Begin string [8=T4|] expected, but [" & lsBeginString & "] received")
          Return False
        End If
        Dim lnSeqNo As Int64 = poBinary.ReadInt64()
        lnLength = poBinary.ReadInt16()
        lnType = poBinary.ReadInt16()
        Dim lnDataLen As Integer = poBinary.ReadInt32()
        ' The extra 4 bytes are the Int32 checksum that follows the payload.
        If Me.moReadStream.Position + lnDataLen + 4 > Me.moReadStream.Length Then
          If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription() & " Incomplete Packet", "T4Connection")
          End If
          Return False
        End If

        Dim lbData() As Byte
        lbData = poBinary.ReadBytes(lnDataLen)
        If lbData.Length < lnDataLen Then
          If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription() & " Incomplete Packet", "T4Connection")
          End If
          Return False 'Not all the data has been received, so go get some more
        End If
        Dim lnHash As Integer = poBinary.ReadInt32()
        Dim lnCalcHash As Integer = CalcChecksum(lbData)
        ' A mismatch disconnects; the trace category only changes to Warning for the exact pair of
        ' a calculated 0 and a received &H2000000.
        If lnHash <> lnCalcHash Then
          Dim lsType As String = "EMail"
          If lnCalcHash = 0 AndAlso lnHash = &H2000000 Then
            lsType = "Warning"
          End If
          Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription() & " Hash code [" & lnHash & "] does not match calculated hash [" & lnCalcHash & "]", lsType)
          Me.RaiseDisconnected("ProcessBufferImp Hash code [" & lnHash & "] does not match calculated hash [" & lnCalcHash & "]")
          Return False
        End If

        ' Only the exact next number is delivered; a gap disconnects, since frames would otherwise
        ' be missing.
        If lnSeqNo = Me.mlSeqRec Then
          Me.mlSeqRec = lnSeqNo + 1
          Me.ProcessMessage(lnLength, lnType, lbData)
        ElseIf lnSeqNo > Me.mlSeqRec Then
          Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription() & " Sequence number [" & Me.mlSeqRec & "] expected, but [" & lnSeqNo & "] received", "Error")
          Me.RaiseDisconnected("ProcessBufferImp: Sequence number [" & Me.mlSeqRec & "] expected, but [" & lnSeqNo & "] received")
          Return False
        ElseIf lnSeqNo < Me.mlSeqRec Then 'Just let it go for now
          Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription() & " Sequence number [" & Me.mlSeqRec & "] expected, but old [" & lnSeqNo & "] received", "Warning")
        End If

        Return True
      Catch ex As Exception
        ' Any exception, such as a negative data length from a corrupt header, drops the link.
        Me.StandardDisconnectOnError("SocketConnection::ProcessBufferImp", "Error", ex)
        Return False
      End Try
    End Function

  End Class

#Region "SocketConnectionRaw"
  Public Class SocketConnectionRaw
    Inherits BaseSocketConnection

#Region "Constructors"
    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
      MyBase.New(poConfig, "Error", False, pbUseReceiveQueue)

      Me.Batching = BatchSetting.None
    End Sub

    Friend Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
      MyBase.New(poSocket, poConfig, "Error", False, pbUseReceiveQueue)

      Me.Batching = BatchSetting.None
    End Sub
#End Region

    Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean
      ' When the connection is not ready, the message is neither sent nor queued, and False is
      ' returned.
      If Me.ReadyForMessages Then
        Try
          Return OnSendMessageImp(poMessage.Bytes)
        Catch ex As Exception
          Me.StandardDisconnectOnError("SocketConnectionRaw::OnSendMessage", "Error", ex)
        End Try
      End If
      Return False
    End Function

    Protected Overrides Function ProcessBufferImp() As Boolean
      Try
        ' No framing is applied: all the stream's bytes become one message, and seeking to the end
        ' marks them all as consumed.
        Dim poRaw As New MsgRawData(Me.moReadStream.ToArray())
        Me.moReadStream.Seek(0, SeekOrigin.End)
        Me.ReceiveMessage(poRaw, poRaw.Bytes)
        Return True
      Catch ex As Exception
        ' Unlike the framed classes, a failure here only returns False and does not disconnect.
        Return False
      End Try
    End Function

  End Class

  Public Class SocketConnectionRawSvr
    Inherits ConnectionSvr

    Private moSocket As Socket
    Private mbIsListening As Boolean = False

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
      MyBase.New(poConfig)
    End Sub

    Protected Overrides Function OnListen() As Boolean
      Dim lsHost As String = Me.Config("HostAddress")
      Dim lsHostAddress As String
      Dim lnPort As Integer
      Try
        If goSwitchTrace.TraceInfo Then
          Trace.WriteLine("SocketConnectionRawSvr::OnListen Going to Listen on " & lsHost, "T4Connection")
        End If
        ' HostAddress must look like host:port; without a colon, lasParts(1) throws and the Catch
        ' reports listening as failed.
        Dim lasParts() As String = Split(lsHost, ":")
        lsHostAddress = lasParts(0)
        lnPort = Convert.ToInt32(lasParts(1))
        ' The socket binds to every local IPv4 interface; only the port from the setting is used.
        Dim localEndPoint As New IPEndPoint(IPAddress.Any, lnPort)
        'Create a TCP/IP socket.
        moSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        'Bind the listen socket to the 
        'port in which the clients will be able 
        'to connect to server
        moSocket.Bind(localEndPoint)
        ' Up to 1000 pending connections can wait in the queue before they are accepted.
        moSocket.Listen(1000)
        ' Starts the first asynchronous accept; each Socket_Accept call then starts the next one
        ' in its Finally block.
        moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)

        If goSwitchTrace.TraceInfo Then
          Trace.WriteLine("SocketConnectionRawSvr::OnListen Listening on " & lsHost, "T4Connection")
        End If
        mbIsListening = True
      Catch ex As Exception
        Trace.WriteLine("SocketConnectionRawSvr::OnListen [" & lsHost & "] Error: " & ex.ToString(), "Error")
        mbIsListening = False
        Try
          If moSocket IsNot Nothing Then
            moSocket.Close()
          End If
        Catch ex2 As Exception
          'Ignore
        Finally
          moSocket = Nothing
        End Try
      End Try
      Return mbIsListening
    End Function

    Protected Overrides Sub OnStopListening()
      If goSwitchTrace.TraceInfo Then
        Trace.WriteLine("SocketConnectionRawSvr::OnStopListening", "T4Connection")
      End If
      Try
        If moSocket IsNot Nothing Then
          moSocket.Close()
          moSocket = Nothing
        End If
      Catch ex As Exception
        'Ignore
      End Try
      mbIsListening = False
    End Sub

    Public Overrides ReadOnly Property IsListening() As Boolean
      Get
        Return mbIsListening
      End Get
    End Property

    Private Sub Socket_Accept(ByVal ar As IAsyncResult)
      Try
        ' EndAccept must run before the ShouldBeListening test, so the pending accept is always
        ' completed.
        Dim poSocket As Socket = Me.moSocket.EndAccept(ar)
        If Me.ShouldBeListening Then
          If poSocket IsNot Nothing Then
            Dim poConnection As Connection = New SocketConnectionRaw(poSocket, Me.Config, False)
            If goSwitchTrace.TraceInfo Then
              Trace.WriteLine("SocketConnectionRawSvr::Socket_Accept New Connection from " & poConnection.HostAddress, "T4Connection")
            End If
            Me.RaiseConnection(poConnection)
          Else
            Trace.WriteLine("SocketConnectionRawSvr::Socket_Accept No Socket was obtained", "Error")
          End If
        End If
      Catch ex As Exception
        If Me.ShouldBeListening Then
          Trace.WriteLine("SocketConnectionRawSvr::Socket_Accept Error: " & ex.ToString(), "Error")
        End If
      Finally
        If Me.ShouldBeListening Then
          ' The next accept is re-armed even after an error, as long as the server should still be
          ' listening.
          Me.moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
        End If
      End Try
    End Sub
  End Class

  Public Class SocketConnectionSvr
    Inherits ConnectionSvr

    Private moSocket As Socket
    Private mbIsListening As Boolean = False

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
      MyBase.New(poConfig)
    End Sub

    Protected Overrides Function OnListen() As Boolean
      Dim lsHost As String = Me.Config("HostAddress")
      Dim lsHostAddress As String
      Dim lnPort As Integer
      Try
        If goSwitchTrace.TraceInfo Then
          Trace.WriteLine("SocketConnectionSvr::OnListen Going to Listen on " & lsHost, "T4Connection")
        End If
        Dim lasParts() As String = Split(lsHost, ":")
        lsHostAddress = lasParts(0)
        lnPort = Convert.ToInt32(lasParts(1))
        Dim localEndPoint As New IPEndPoint(IPAddress.Any, lnPort)
        'Create a TCP/IP socket.
        moSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        'Bind the listen socket to the 
        'port in which the clients will be able 
        'to connect to server
        moSocket.Bind(localEndPoint)
        moSocket.Listen(1000)
        moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)

        If goSwitchTrace.TraceInfo Then
          Trace.WriteLine("SocketConnectionSvr::OnListen Listening on " & lsHost, "T4Connection")
        End If
        mbIsListening = True
      Catch ex As Exception
        Trace.WriteLine("SocketConnectionSvr::OnListen [" & lsHost & "] Error: " & ex.ToString(), "EMail")
        mbIsListening = False
        Try
          If moSocket IsNot Nothing Then
            ' The field is cleared before Close, so an accept callback raised by the close finds
            ' no socket and does not re-arm.
            Dim loSocket As Socket = moSocket
            moSocket = Nothing
            loSocket.Close()
          End If
        Catch ex2 As Exception
          'Ignore
        Finally
          moSocket = Nothing
        End Try
      End Try
      Return mbIsListening
    End Function

    Protected Overrides Sub OnStopListening()
      If goSwitchTrace.TraceInfo Then
        Trace.WriteLine("SocketConnectionSvr::OnStopListening", "T4Connection")
      End If
      Try
        If moSocket IsNot Nothing Then
          Dim poSaveSocket As Socket = moSocket
          moSocket = Nothing
          poSaveSocket.Close()
        End If
      Catch ex As Exception
        'Ignore
      End Try
      mbIsListening = False
    End Sub

    Public Overrides ReadOnly Property IsListening() As Boolean
      Get
        Return mbIsListening
      End Get
    End Property

    Private Sub Socket_Accept(ByVal ar As IAsyncResult)
      Try
        Dim poSocket As Socket = Nothing
        ' After OnStopListening clears moSocket, this callback skips EndAccept and leaves poSocket
        ' as Nothing.
        If moSocket IsNot Nothing Then
          poSocket = moSocket.EndAccept(ar)
        End If
        If Me.ShouldBeListening Then
          If poSocket IsNot Nothing Then
            Dim poConnection As Connection = New SocketConnection(poSocket, Me.Config, False)
            If goSwitchTrace.TraceInfo Then
              Trace.WriteLine("SocketConnectionSvr::Socket_Accept New Connection from " & poConnection.HostAddress, "T4Connection")
            End If
            Me.RaiseConnection(poConnection)
          Else
            Trace.WriteLine("SocketConnectionSvr::Socket_Accept No Socket was obtained", "Error")
          End If
        End If
      Catch ex As Exception
        If Me.ShouldBeListening Then
          Trace.WriteLine("SocketConnectionSvr::Socket_Accept Error: " & ex.ToString(), "Error")
        End If
      Finally
        ' Re-arming needs both the listening flag and a live socket, and a failure here is traced
        ' rather than thrown out of the callback.
        If Me.ShouldBeListening AndAlso moSocket IsNot Nothing Then
          Try
            moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
          Catch ex As Exception
            Trace.WriteLine("SocketConnectionSvr::Socket_Accept Error: " & ex.ToString(), "Error")
          End Try
        End If
      End Try
    End Sub
  End Class
#End Region

End Namespace
