' Puts TLS-wrapped TCP connections on a listening port, and runs a listener that answers plain TCP
' clients with an HTTP redirect. SSLConnection reads framed messages from the read buffer. Each
' frame is a 12-byte header (Int32 sequence, Int16 type, Int16 flags, Int32 payload size), then
' the payload, then an Int32 checksum. A frame is passed to ProcessMessage only when its checksum
' matches and its sequence is the next one expected. SSLConnectionRaw wraps whatever bytes are
' buffered as one raw data message and sends message bytes unframed. The three server classes
' parse the HostAddress setting, bind a TCP socket on every IPv4 address and keep exactly one
' BeginAccept pending by re-arming it from Socket_Accept while ShouldBeListening holds.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Sockets

Namespace T4.Connections

    Partial Public Class SSLConnection
        Inherits BaseSSLConnection

        Dim miSeqSend As Int32 = 0
        ''' <summary>
        ''' Sequence number the next inbound frame must carry. It starts at 0 and rises by one per
        ''' accepted frame.
        ''' </summary>
        Dim miSeqRec As Int32 = 0

        ''' <summary>
        ''' Builds the connection from configuration alone, with no socket or certificate supplied.
        ''' </summary>
        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "Error", True, pbUseReceiveQueue)
        End Sub

        ''' <summary>
        ''' Wraps an already-accepted socket, using the server certificate loaded by
        ''' SSLConnectionSvr.OnListen.
        ''' </summary>
        Friend Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal poCertificate As X509Certificate, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poSocket, poConfig, poCertificate, "T4Connection", True, pbUseReceiveQueue)
        End Sub
        ''' <summary>
        ''' Both counters restart at zero each time the socket starts, so the first frame on a new
        ''' link must carry sequence 0.
        ''' </summary>
        Protected Overrides Sub StartSocketImp()
            miSeqSend = 0
            miSeqRec = 0
        End Sub
        ''' <summary>
        ''' Adds the byte values as unsigned numbers. The loop stops at GetUpperBound(0) - 1, so the
        ''' last byte is not counted. For {1, 2, 3} the upper bound is 2, the loop covers indexes 0
        ''' and 1, and the result is 3. An empty or one-byte array gives 0.
        ''' </summary>
        Private Function CalcChecksum(ByVal pbBytes() As Byte) As Int32
            Dim liHash As Int32 = 0
            For i As Integer = 0 To pbBytes.GetUpperBound(0) - 1
                liHash = liHash + Convert.ToInt32(pbBytes(i))
            Next
            Return liHash
        End Function
        ''' <summary>
        ''' Handles at most one frame per call, reading from moReadStream's current position. The
        ''' header fields are read in the order sequence, type, flags, size, and the sender must
        ''' write them in that order.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                ' The fixed header is 12 bytes: 4 + 2 + 2 + 4. If fewer than that remain, nothing
                ' is read.
                If moReadStream.Position + 12 > moReadStream.Length Then
                    If goSwitchTrace.TraceVerbose Then
                        Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Incomplete Header", "T4Connection")
                    End If
                    Return False
                Else
                    Dim liSeq As Int32
                    Dim lnType As Int16
                    Dim lnFlags As Int16
                    Dim lbBytes As Byte()
                    'Try and read a message
                    Dim loReader As New System.IO.BinaryReader(moReadStream, Text.Encoding.UTF8)
                    ' BinaryReader reads little-endian values, so the sender must lay out the
                    ' header little-endian as well.
                    liSeq = loReader.ReadInt32
                    lnType = loReader.ReadInt16
                    lnFlags = loReader.ReadInt16
                    Dim liSize As Int32 = loReader.ReadInt32
                    ' The extra 4 covers the trailing checksum. Example: with the header ending at
                    ' position 12 and a size of 100, the stream must hold at least 116 bytes
                    ' before the payload is read. At this point the 12 header bytes have already
                    ' been consumed.
                    If moReadStream.Position + liSize + 4 > moReadStream.Length Then
                        If goSwitchTrace.TraceVerbose Then
                            Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Incomplete Packet", "T4Connection")
                        End If
                        Return False
                    Else
                        ' A negative size makes ReadBytes throw, and the outer Catch drops the
                        ' link.
                        lbBytes = loReader.ReadBytes(liSize)
                        ' ReadBytes returns fewer bytes than asked for when the stream runs out,
                        ' so a short array means the frame is still incomplete.
                        If lbBytes.Length < liSize Then
                            If goSwitchTrace.TraceVerbose Then
                                Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Incomplete Packet", "T4Connection")
                            End If
                            Return False
                        Else
                            Dim liCalcCheckSum As Int32
                            'read the hash and check it
                            Dim liHash As Int32 = loReader.ReadInt32
                            ' The checksum is taken over the payload only, never the header, using
                            ' CalcChecksum's rule of skipping the final byte.
                            liCalcCheckSum = CalcChecksum(lbBytes)
                            ' A checksum mismatch is fatal to the link, not just to the frame. The
                            ' connection is reported disconnected and no further frames are
                            ' processed.
                            If liHash <> liCalcCheckSum Then
                                Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Hash code [" & liHash & "] does not match calculated hash [" & liCalcCheckSum & "]", "Warning")
                                RaiseDisconnected("ProcessBufferImp Hash code [" & liHash & "] does not match calculated hash [" & liCalcCheckSum & "]")
                                Return False
                            Else
                                'Check the sequence
                                If liSeq = miSeqRec Then
                                    ' Example: with miSeqRec at 5, a frame numbered 5 is
                                    ' dispatched and the next expected number becomes 6.
                                    miSeqRec = liSeq + 1
                                    ProcessMessage(lnType, lnFlags, lbBytes)
                                Else
                                    ' A gap in the numbering means frames were lost, so the link
                                    ' is dropped. With 5 expected, a frame numbered 7 disconnects.
                                    If liSeq > miSeqRec Then
                                        ' These two values only change the trace category to
                                        ' T4Connection instead of Error. The disconnect that
                                        ' follows is the same.
                                        If liSeq = 542393671 OrElse liSeq = 1414745936 Then 'GET or POST in ascii
                                            Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Sequence number [" & miSeqRec & "] expected, but [" & liSeq & "] received", "T4Connection")
                                        Else
                                            Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Sequence number [" & miSeqRec & "] expected, but [" & liSeq & "] received", "Error")
                                        End If
                                        RaiseDisconnected("ProcessBufferImp: Sequence number [" & miSeqRec & "] expected, but [" & liSeq & "] received")
                                        Return False
                                    ElseIf liSeq < miSeqRec Then
                                        ' With 5 expected, a frame numbered 4 is traced and
                                        ' discarded, miSeqRec stays unchanged, and the method
                                        ' still returns True because the frame was consumed.
                                        Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Sequence number [" & miSeqRec & "] expected, but old [" & liSeq & "] received", "Warning")
                                        'Ignore, probably sent twice
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' True means one frame was consumed. Every False path stops processing for now;
                ' an exception also drops the link.
                Return True
            Catch ex As Exception
                ' Any read or dispatch exception, including the one from a negative size, ends the
                ' connection through the standard error disconnect.
                StandardDisconnectOnError("SSLConnection::ProcessBufferImp", "Error", ex)
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' A TLS connection with no framing, sequence or checksum: inbound bytes are passed on as they
    ''' arrive and outbound message bytes are written as they are.
    ''' </summary>
    Public Class SSLConnectionRaw
        Inherits BaseSSLConnection

        ''' <summary>
        ''' Turns batching off so that each outbound message is written on its own.
        ''' </summary>
        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "Error", False, pbUseReceiveQueue)
            Me.Batching = BatchSetting.None
        End Sub
        ''' <summary>
        ''' Wraps a socket accepted by SSLConnectionRawSvr together with its certificate.
        ''' </summary>
        Friend Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal poCertificate As X509Certificate, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poSocket, poConfig, poCertificate, "Error", False, pbUseReceiveQueue)
        End Sub
        ''' <summary>
        ''' Sends the message's bytes with no header or checksum. When the link is not ready, or the
        ''' send throws, the function ends without a Return and so yields False.
        ''' </summary>
        Protected Overrides Function OnSendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
            If Me.ReadyForMessages Then
                Try
                    ' Any failure here disconnects through the standard error path before False is
                    ' returned.
                    Return OnSendMessageImp(poMessage.Bytes)
                Catch ex As Exception
                    StandardDisconnectOnError("SSLConnection::OnSendMessage", "Error", ex)
                End Try
            End If
        End Function
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                'Create an rdp packet
                Dim loPacket As New T4.Messages.MsgRawData(Me.moReadStream.ToArray)
                ' Moves the read position to the end, the same way SSLConnection advances past
                ' what it consumes, so these bytes count as handled.
                Me.moReadStream.Seek(0, IO.SeekOrigin.End)
                ' The message and its byte form go to ReceiveMessage together. An exception here
                ' returns False without a disconnect, unlike SSLConnection.
                ReceiveMessage(loPacket, CType(loPacket, T4.Messages.Message).Bytes)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Listener that turns each accepted socket into an SSLConnectionRaw using the certificate
    ''' loaded in OnListen.
    ''' </summary>
    Public Class SSLConnectionRawSvr
        Inherits ConnectionSvr

        ''' <summary>
        ''' Listening socket. It is created in OnListen, used by every Socket_Accept, and set to
        ''' Nothing on stop or on a failed start.
        ''' </summary>
        Dim moSocket As Socket
        Dim mbIsListening As Boolean = False
        Dim moCertificate As X509Certificate = Nothing

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
            MyBase.New(poConfig)
        End Sub
        Protected Overrides Function OnListen() As Boolean
            Dim lsBinding As String = Config("HostAddress")
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::OnListen Going to Listen on " & lsBinding, "T4Connection")
                ' Split is not limited, so a password containing ':' keeps only the part before
                ' its first colon.
                Dim laBinding() As String = Split(lsBinding, ":")
                Dim lsAddress As String = laBinding(0)
                Dim lnPort As Integer = Convert.ToInt32(laBinding(1))
                Dim lsCert As String = laBinding(2)
                Dim lsPass As String = ""
                ' Without a fourth part, the certificate file is opened with no password.
                If laBinding.Length > 3 Then
                    lsPass = laBinding(3)
                End If
                ' The certificate name is always joined to the application's startup folder, and
                ' exactly one backslash separates them.
                If Right(System.Windows.Forms.Application.StartupPath, 1) <> "\" Then
                    lsCert = System.Windows.Forms.Application.StartupPath & "\" & lsCert
                Else
                    lsCert = System.Windows.Forms.Application.StartupPath & lsCert
                End If
                ' A missing file is logged, but listening still goes ahead. Socket_Accept then
                ' builds no connection and closes each accepted socket.
                If System.IO.File.Exists(lsCert) Then
                    ' An unreadable file or a wrong password makes the X509Certificate constructor
                    ' throw, so listening fails through the Catch below.
                    If lsPass <> "" Then
                        moCertificate = New X509Certificate(lsCert, lsPass)
                    Else
                        moCertificate = New X509Certificate(lsCert)
                    End If
                    If moCertificate Is Nothing Then
                        Trace.WriteLine("SSLConnectionRawSvr::OnListen Certificate file does not contain any server certificates", "EMail")
                    Else
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::OnListen Using Certificate: " & moCertificate.ToString(True), "T4Connection")
                    End If
                Else
                    'OK, no certificate
                    Trace.WriteLine("SSLConnectionRawSvr::OnListen No certificate found", "EMail")
                End If
                'Listen
                Dim loEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Any, lnPort)
                ' The socket is IPv4 TCP only, bound to IPAddress.Any on the configured port.
                moSocket = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                moSocket.Bind(loEndPoint)
                ' The value 1000 is the backlog: how many pending connections may queue before
                ' they are accepted.
                moSocket.Listen(1000)
                ' Only one accept is outstanding at a time. Socket_Accept starts the next one.
                moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::OnListen Listening on " & lsBinding, "T4Connection")
                ' Set only after bind, listen and the first BeginAccept have all succeeded, so
                ' IsListening never reports a half-built listener.
                mbIsListening = True
            Catch ex As Exception
                ' Parse, certificate and socket errors all arrive here and are logged together
                ' with the binding string.
                Trace.WriteLine("SSLConnectionRawSvr::OnListen [" & lsBinding & "] Error: " & ex.ToString, "EMail")
                mbIsListening = False
                Try
                    If moSocket IsNot Nothing Then
                        moSocket.Close()
                    End If
                Catch ex2 As Exception
                    'Ignore
                Finally
                    ' Clearing the field in Finally means a failed start never leaves a half-open
                    ' socket behind, even when Close itself throws.
                    moSocket = Nothing
                End Try
            End Try
            Return mbIsListening
        End Function
        ''' <summary>
        ''' Closing the socket completes the pending accept. Its EndAccept then fails, and that
        ''' exception is absorbed by Socket_Accept's Catch.
        ''' </summary>
        Protected Overrides Sub OnStopListening()
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::OnStopListening", "T4Connection")
            Try
                If moSocket IsNot Nothing Then
                    ' Close errors are swallowed so that mbIsListening is still cleared below.
                    moSocket.Close()
                    moSocket = Nothing
                End If
            Catch ex As Exception
            End Try
            mbIsListening = False
        End Sub

        ''' <summary>
        ''' Reflects only this class's own start and stop bookkeeping, set by OnListen and
        ''' OnStopListening.
        ''' </summary>
        Public Overrides ReadOnly Property IsListening As Boolean
            Get
                Return mbIsListening
            End Get
        End Property
        ''' <summary>
        ''' Runs on a thread-pool thread for each completed accept. It hands the new socket on, then
        ''' re-arms the accept.
        ''' </summary>
        Private Sub Socket_Accept(ByVal ar As IAsyncResult)
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept New Connection", "T4Connection")
                ' EndAccept must be paired with the BeginAccept whose result is passed in as ar,
                ' and it throws if the listening socket was closed.
                Dim loSocket As Socket = moSocket.EndAccept(ar)
                ' Once ShouldBeListening is False, the accepted socket is not wrapped, and no new
                ' accept is started.
                If ShouldBeListening Then
                    If loSocket IsNot Nothing Then
                        ' Without a loaded certificate no TLS connection can be built, so the
                        ' client socket is closed straight away.
                        If moCertificate IsNot Nothing Then
                            Dim loNewCon As Connection
                            ' The receive queue is turned off for accepted connections: the last
                            ' argument is False.
                            loNewCon = New SSLConnectionRaw(loSocket, Config, moCertificate, False)
                            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept New Connection from " & loNewCon.HostAddress, "T4Connection")
                            RaiseConnection(loNewCon)
                        Else
                            Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept No Certificate is loaded", "Error")
                            loSocket.Close()
                        End If
                    Else
                        Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept No Socket was obtained", "Error")
                    End If
                End If
            Catch ex As Exception
                ' Errors are traced only while listening should continue, so exceptions caused by
                ' closing the socket on stop stay silent.
                If ShouldBeListening Then Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept Error: " & ex.ToString, "T4Connection")
            Finally
                ' Re-arming in Finally keeps the listener accepting even after a failed connection
                ' setup.
                If ShouldBeListening Then moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Same listener logic as SSLConnectionRawSvr, but each accepted socket becomes a framed
    ''' SSLConnection.
    ''' </summary>
    Public Class SSLConnectionSvr
        Inherits ConnectionSvr

        Dim moSocket As Socket
        Dim mbIsListening As Boolean = False
        Dim moCertificate As X509Certificate = Nothing

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
            MyBase.New(poConfig)
        End Sub
        ''' <summary>
        ''' Parses the same address:port:certificate[:password] form as SSLConnectionRawSvr.OnListen
        ''' and loads the certificate from the startup folder in the same way. Any failure leaves no
        ''' socket and returns False.
        ''' </summary>
        Protected Overrides Function OnListen() As Boolean
            Dim lsBinding As String = Config("HostAddress")
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::OnListen Going to Listen on " & lsBinding, "T4Connection")
                Dim laBinding() As String = Split(lsBinding, ":")
                Dim lsAddress As String = laBinding(0)
                Dim lnPort As Integer = Convert.ToInt32(laBinding(1))
                Dim lsCert As String = laBinding(2)
                Dim lsPass As String = ""
                If laBinding.Length > 3 Then
                    lsPass = laBinding(3)
                End If
                If Right(System.Windows.Forms.Application.StartupPath, 1) <> "\" Then
                    lsCert = System.Windows.Forms.Application.StartupPath & "\" & lsCert
                Else
                    lsCert = System.Windows.Forms.Application.StartupPath & lsCert
                End If
                ' A missing certificate is logged, but listening still goes ahead. Socket_Accept
                ' then closes every accepted socket.
                If System.IO.File.Exists(lsCert) Then
                    If lsPass <> "" Then
                        moCertificate = New X509Certificate(lsCert, lsPass)
                    Else
                        moCertificate = New X509Certificate(lsCert)
                    End If
                    If moCertificate Is Nothing Then
                        Trace.WriteLine("SSLConnectionSvr::OnListen Certificate file does not contain any server certificates", "EMail")
                    Else
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::OnListen Using Certificate: " & moCertificate.ToString(True), "T4Connection")
                    End If
                Else
                    'OK, no certificate
                    Trace.WriteLine("SSLConnectionSvr::OnListen No certificate found", "EMail")
                End If
                'Listen
                Dim loEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Any, lnPort)
                moSocket = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                moSocket.Bind(loEndPoint)
                moSocket.Listen(1000)
                ' Exactly one accept is pending at a time. Socket_Accept starts the next one from
                ' its Finally block.
                moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::OnListen Listening on " & lsBinding, "T4Connection")
                mbIsListening = True
            Catch ex As Exception
                Trace.WriteLine("SSLConnectionSvr::OnListen [" & lsBinding & "] Error: " & ex.ToString, "EMail")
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
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::OnStopListening", "T4Connection")
            Try
                If moSocket IsNot Nothing Then
                    moSocket.Close()
                    moSocket = Nothing
                End If
            Catch ex As Exception
            End Try
            mbIsListening = False
        End Sub

        Public Overrides ReadOnly Property IsListening As Boolean
            Get
                Return mbIsListening
            End Get
        End Property
        ''' <summary>
        ''' Same accept cycle as SSLConnectionRawSvr.Socket_Accept: end the pending accept, wrap the
        ''' socket when a certificate exists, then re-arm.
        ''' </summary>
        Private Sub Socket_Accept(ByVal ar As IAsyncResult)
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::Socket_Accept New Connection", "T4Connection")
                Dim loSocket As Socket = moSocket.EndAccept(ar)
                If ShouldBeListening Then
                    If loSocket IsNot Nothing Then
                        If moCertificate IsNot Nothing Then
                            Dim loNewCon As Connection
                            ' Accepted sockets become framed SSLConnection objects, with the
                            ' receive queue turned off.
                            loNewCon = New SSLConnection(loSocket, Config, moCertificate, False)
                            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::Socket_Accept New Connection from " & loNewCon.HostAddress, "T4Connection")
                            RaiseConnection(loNewCon)
                        Else
                            Trace.WriteLine("SSLConnectionSvr::Socket_Accept No Certificate is loaded", "Error")
                            loSocket.Close()
                        End If
                    Else
                        Trace.WriteLine("SSLConnectionSvr::Socket_Accept No Socket was obtained", "Error")
                    End If
                End If
            Catch ex As Exception
                If ShouldBeListening Then Trace.WriteLine("SSLConnectionSvr::Socket_Accept Error: " & ex.ToString, "T4Connection")
            Finally
                ' Re-armed even after an error, as long as ShouldBeListening is still True.
                If ShouldBeListening Then moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Listener without TLS that answers every accepted connection with an HTTP 302 redirect and
    ''' closes it, without reading the request.
    ''' </summary>
    Public Class WebRedirectConnectionSvr
        Inherits ConnectionSvr

        Dim moSocket As Socket
        Dim mbIsListening As Boolean = False
        ''' <summary>
        ''' Redirect target taken from the third part of HostAddress. It is used both in the
        ''' Location header and in the page body.
        ''' </summary>
        Dim msRedirectURL As String = ""

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
            MyBase.New(poConfig)
        End Sub
        ''' <summary>
        ''' HostAddress is read as address:port:URL. Parse or bind errors make this return False
        ''' with the socket cleared.
        ''' </summary>
        Protected Overrides Function OnListen() As Boolean
            Dim lsBinding As String = Config("HostAddress")
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("WebRedirectConnectionSvr::OnListen Going to Listen on " & lsBinding, "T4Connection")
                ' Splitting into at most three parts keeps a URL's own colons, such as the one
                ' after the scheme or before a port, inside the third part.
                Dim laBinding() As String = Split(lsBinding, ":", 3, CompareMethod.Text)
                Dim lsAddress As String = laBinding(0)
                Dim lnPort As Integer = Convert.ToInt32(laBinding(1))
                ' Only this field has to be set before listening begins, because each accepted
                ' connection reads it.
                msRedirectURL = laBinding(2)
                'Listen
                Dim loEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Any, lnPort)
                moSocket = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                moSocket.Bind(loEndPoint)
                moSocket.Listen(1000)
                moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("WebRedirectConnectionSvr::OnListen Listening on " & lsBinding, "T4Connection")
                mbIsListening = True
            Catch ex As Exception
                Trace.WriteLine("WebRedirectConnectionSvr::OnListen [" & lsBinding & "] Error: " & ex.ToString, "EMail")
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
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("WebRedirectConnectionSvr::OnStopListening", "T4Connection")
            Try
                If moSocket IsNot Nothing Then
                    moSocket.Close()
                    moSocket = Nothing
                End If
            Catch ex As Exception
            End Try
            mbIsListening = False
        End Sub

        Public Overrides ReadOnly Property IsListening As Boolean
            Get
                Return mbIsListening
            End Get
        End Property
        Private Sub Socket_Accept(ByVal ar As IAsyncResult)
            Try
                ' The request is never read. Every client gets the same response, whatever it
                ' sent.
                Dim loSocket As Socket = moSocket.EndAccept(ar)
                If ShouldBeListening Then
                    If loSocket IsNot Nothing Then
                        Dim lsBody As String
                        ' The trailing CRLF is part of the body and is counted in Content-Length.
                        lsBody = String.Format("<head><title>Object moved</title></head>" & _
                            "<body><h1>Object Moved</h1>This object may be found <a HREF=""{0}"">here</a>.</body>{1}", msRedirectURL, vbCrLf)
                        Dim lsHead As String
                        ' Content-Length uses the string length in characters. ASCII encoding
                        ' writes one byte per character, and turns any non-ASCII character into
                        ' '?', so the count matches the bytes sent. The blank line from the
                        ' doubled CRLF separates the headers from the body.
                        lsHead = String.Format("HTTP/1.1 302 Object moved{0}" & _
                            "Date: {1:ddd, dd MMM yyyy HH:mm:ss} GMT{0}" & _
                            "Server: T4{0}" & _
                            "Location: {2}{0}" & _
                            "Content-Length: {3}{0}" & _
                            "Content-Type: text/html{0}{0}" & _
                            "{4}", vbCrLf, Now.ToUniversalTime, msRedirectURL, lsBody.Length, lsBody)
                        Try
                            ' Send errors are swallowed so that the socket is still closed and the
                            ' listener re-armed.
                            loSocket.Send(Text.Encoding.ASCII.GetBytes(lsHead))
                        Catch ex As Exception
                        End Try
                        ' Brief pause between sending the response and closing the socket.
                        System.Threading.Thread.Sleep(10)
                        Try
                            loSocket.Close()
                        Catch ex As Exception
                        End Try
                    Else
                        Trace.WriteLine("WebRedirectConnectionSvr::Socket_Accept No Socket was obtained", "Error")
                    End If
                End If
            Catch ex As Exception
                If ShouldBeListening Then Trace.WriteLine("WebRedirectConnectionSvr::Socket_Accept Error: " & ex.ToString, "Error")
            Finally
                ' The next accept is started whether or not this client was served successfully.
                If ShouldBeListening Then moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)
            End Try
        End Sub

    End Class

End Namespace
