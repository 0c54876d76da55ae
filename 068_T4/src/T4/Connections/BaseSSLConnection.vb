' Runs a message connection over TLS on a TCP socket, with the common connection behaviour coming
' from BaseConnection. A socket reaches StartSocket by one of three routes: it is handed to the
' second constructor, it connects directly in OnConnectRequest and completes in Socket_Connect, or
' it connects through an HTTP CONNECT proxy. StartSocket wraps the socket in an SslStream and
' begins server authentication when a certificate is held, or client authentication otherwise. The
' authentication callbacks then call CompleteStartSocket, which starts the read loop. Socket_Read
' appends each chunk to moReadStream and calls ProcessBuffer, which repeatedly lets the subclass's
' ProcessBufferImp consume whole messages and keeps any unconsumed bytes.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Configuration

Imports System.Security.Cryptography.X509Certificates
Imports T4.Messages

Namespace T4.Connections
Public MustInherit Class BaseSSLConnection
    Inherits BaseConnection

    ''' <summary>
    ''' Used as the SO_RCVBUF size and as the size of each ReadState buffer; the constructor can
    ''' replace it.
    ''' </summary>
    Private miReadBufferSize As Integer = 100000
    ''' <summary>
    ''' Used as the SO_SNDBUF size and as the threshold above which a send is traced.
    ''' </summary>
    Private miWriteBufferSize As Integer = 100000
    ''' <summary>
    ''' Holds the SslStream shared by every write, the reads and the disconnect; it is built in
    ''' StartSocket and cleared on disconnect.
    ''' </summary>
    Private moWriteState As WriteState
    Private moSocket As Socket
    ''' <summary>
    ''' Accumulates decrypted bytes that ProcessBufferImp has not consumed yet; it is created in
    ''' CompleteStartSocket and disposed on disconnect.
    ''' </summary>
    Protected moReadStream As MemoryStream
    ''' <summary>
    ''' Guards OnConnectRequest against overlapping attempts; it is cleared on every outcome: the
    ''' proxy result, Socket_Connect, an authentication callback or an exception.
    ''' </summary>
    Private mbConnecting As Boolean = False
    ''' <summary>
    ''' Set only once the first read has been issued, so StartSocket does not start an already
    ''' running socket twice.
    ''' </summary>
    Private mbSocketStarted As Boolean = False
    Private mbSendDisconnectMessage As Boolean
    ''' <summary>
    ''' When set, StartSocket authenticates as the TLS server with this certificate; when Nothing,
    ''' it authenticates as the client.
    ''' </summary>
    Private moCertificate As X509Certificate
    ''' <summary>
    ''' Passed to GetHostIPAddress on each connect and replaced with the address that was used.
    ''' </summary>
    Private moLastAddr As IPAddress

    ' Must Override
    Protected MustOverride Function ProcessBufferImp() As Boolean

    ''' <summary>
    ''' Creates an outbound connection without a socket; nothing is opened until OnConnectRequest
    ''' runs.
    ''' </summary>
    Protected Sub New( _
            ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
            ByVal psDisconnectTrace As String, _
            ByVal pbSendDisconnectMessage As Boolean, _
            ByVal pbUseReceiveQueue As Boolean, _
            Optional ByVal piReadBufferSize As Integer = 100000, _
            Optional ByVal piWriteBufferSize As Integer = 100000)
        MyBase.New(poConfig, False, psDisconnectTrace, pbUseReceiveQueue)
        miReadBufferSize = piReadBufferSize
        miWriteBufferSize = piWriteBufferSize

        ' Expected to be "host:port", since OnConnectRequest splits it on ':' and reads element 1
        ' as the port.
        msHostAddress = poConfig.Item("HostAddress")

        mbSendDisconnectMessage = pbSendDisconnectMessage
    End Sub

    ' The client provides a pre-connected socket upon completion of its .NET asynchronous connect call
    Protected Sub New( _
            ByVal poSocket As Socket, _
            ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
            ByVal poCertificate As X509Certificate, _
            ByVal psDisconnectTrace As String, _
            ByVal pbSendDisconnectMessage As Boolean, _
            ByVal pbUseReceiveQueue As Boolean)

        ' Wraps a socket that is already connected, together with the certificate that decides the
        ' TLS role in StartSocket.
        MyBase.New(poConfig, True, psDisconnectTrace, pbUseReceiveQueue)

        ' Use the socket information on formation of the object for connections initiated by the remote
        mbSendDisconnectMessage = pbSendDisconnectMessage
        ' Must be assigned before StartSocket below, because StartSocket chooses server or client
        ' authentication from it.
        moCertificate = poCertificate

        Try
            moSocket = poSocket
            Dim loEndpoint As IPEndPoint
            loEndpoint = moSocket.RemoteEndPoint
            ' The peer address is stored in the same "ip:port" form that OnConnectRequest parses
            ' for outbound connections.
            msHostAddress = loEndpoint.Address.ToString & ":" & loEndpoint.Port

            ' Set ourselves up behind the scenes
            SetSocketOptions(moSocket)
            ' StartSocket only proceeds if ReadyForMessages is already True; otherwise the
            ' ReadyForMessages setter starts the socket later.
            StartSocket()

        Catch ex As Exception
            Trace.WriteLine("BaseSSLConnection::New " & GetDescription() & " Error: " & ex.ToString, GetDisconnectErrorCatagory)
            ' The object is disposed before the exception is rethrown, so a failed construction
            ' leaves no half-started connection.
            MyBase.Dispose()

            Throw ex
        End Try
    End Sub

    ' The server expects to provide a socket when it calls us back on a new connection using its AcceptConnect wrappers
    Protected Overrides Sub OnConnectRequest()
        ' A second request made while an attempt is in flight is only traced and then ignored.
        If Not mbConnecting Then
            Dim loProxySocket As Socket = Nothing
            Try
                mbConnecting = True

                ' Incase the main server is still valid but the machine IP has been typoed in
                msHostAddress = Config.Item("HostAddress")

                ' Create and connect a socket
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connecting...", "T4Connection")

                ' For "host.example:9000", lsHostName is "host.example" and liPort is 9000. A
                ' value with no ':' makes loSplit(1) throw, which the Catch below reports as a
                ' disconnect.
                Dim loSplit() As String = Split(msHostAddress, ":")
                Dim lsHostName As String = loSplit(0)
                Dim liPort As Integer = Convert.ToInt32(loSplit(1))

                ' Check if out BOX needs the proxy
                Dim loProxy As System.Net.IWebProxy = Net.WebRequest.DefaultWebProxy
                ' The system default proxy decides the route. With no proxy, or a bypassed host,
                ' the connection is direct; otherwise it is tunnelled through the proxy.
                If loProxy Is Nothing OrElse loProxy.IsBypassed(New Uri("http://" & lsHostName)) Then

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " No Proxy Needed for " & lsHostName, "T4Connection")

                    ' No proxy setting needed
                    Dim loIPAddress As System.Net.IPAddress = GetHostIPAddress(lsHostName, System.Net.Sockets.AddressFamily.InterNetwork, moLastAddr)
                    Dim loIPEndpoint As System.Net.IPEndPoint = New System.Net.IPEndPoint(loIPAddress, liPort)
                    moLastAddr = loIPAddress

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " DNS of " & lsHostName & " resolved to " & loIPAddress.ToString, "T4Connection")

                    moSocket = New Socket(loIPAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                    SetSocketOptions(moSocket)

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Calling BeginConnect", "T4Connection")

                    ' The direct connect is asynchronous; Socket_Connect finishes it and clears
                    ' mbConnecting, so this path leaves the flag set.
                    moSocket.BeginConnect(loIPEndpoint, New AsyncCallback(AddressOf Me.Socket_Connect), Nothing)
                Else

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Proxy is Needed for " & lsHostName, "T4Connection")

                    ' Get the proxy server
                    Dim loProxyURI As System.Uri = loProxy.GetProxy(New Uri("http://" & lsHostName))
                    Dim loProxyIPAddress As System.Net.IPAddress = GetHostIPAddress(loProxyURI.Host, System.Net.Sockets.AddressFamily.InterNetwork, moLastAddr)
                    Dim loProxyIPEndpoint As System.Net.IPEndPoint = New System.Net.IPEndPoint(loProxyIPAddress, loProxyURI.Port)
                    moLastAddr = loProxyIPAddress

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connecting to Proxy Server: " & loProxyURI.Host & ":" & loProxyURI.Port, "T4Connection")

                    loProxySocket = New Socket(loProxyIPAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                    SetSocketOptions(loProxySocket)
                    ' The proxy path, unlike the direct path, connects, sends and receives
                    ' synchronously on the calling thread.
                    loProxySocket.Connect(loProxyIPEndpoint)

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connected to Proxy Server", "T4Connection")


                    ' Ok, ive connected to the proxy server, so send it the connection request
                    Dim lsRequest As String = "CONNECT " & lsHostName & ":" & liPort & " HTTP/1.0" & vbNewLine
                    lsRequest = lsRequest & "Content-Type: application/octet-stream" & vbNewLine
                    lsRequest = lsRequest & "Cache-Control: no-cache" & vbNewLine
                    lsRequest = lsRequest & "Pragma: no-cache" & vbNewLine

                    lsRequest = lsRequest & vbNewLine

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Sending Proxy Connect request: " & lsRequest, "T4Connection")

                    loProxySocket.Send(System.Text.ASCIIEncoding.ASCII.GetBytes(lsRequest))

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Waiting for response from Proxy Server", "T4Connection")

                    ' Ok get the response back, this will either be connect or not
                    Dim lbyVerifyReturnData(1000) As Byte
                    Dim liBytesRead As Integer = loProxySocket.Receive(lbyVerifyReturnData)
                    Dim lsVerificationResponse As String = System.Text.ASCIIEncoding.ASCII.GetString(lbyVerifyReturnData, 0, liBytesRead)

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Response from Proxy Server: " & lsVerificationResponse, "T4Connection")

                    ' Any reply containing " 200 " counts as success. The tunnelled socket then
                    ' becomes moSocket, and TLS runs over it as if the connection were direct.
                    If InStr(lsVerificationResponse, " 200 ") > 0 Then
                        ' Yeah - all ok

                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connection Established", "T4Connection")

                        moSocket = loProxySocket
                        StartSocket()
                        mbConnecting = False
                    Else
                        Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connection Failed", "Error")

                        loProxySocket.Close()
                        ' The tunnel was refused, so the proxy socket is closed and a disconnect
                        ' is raised.
                        RaiseDisconnectedThread("Connection Failed")
                        mbConnecting = False
                    End If

                End If
            Catch ex As Exception
                Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Error: " & ex.ToString, "Error")
                ' The proxy socket is closed only if it never became moSocket; once adopted, it
                ' belongs to the connection and disconnect closes it.
                If Not loProxySocket Is Nothing AndAlso Not loProxySocket Is moSocket Then loProxySocket.Close()
                RaiseDisconnectedThread("Error: " & ex.Message)
                mbConnecting = False
            End Try
        Else
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connection already in progress", "T4Connection")
        End If
    End Sub

    ''' <summary>
    ''' Starts an asynchronous write of already-serialised bytes and returns True. If starting the
    ''' write throws, the connection is disconnected and the function returns its default, False.
    ''' </summary>
    Protected Function OnSendMessageImp(ByVal poBytes() As Byte) As Boolean
        Try
            If goSwitchTrace.TraceInfo AndAlso (poBytes.Length >= miWriteBufferSize) Then
                Trace.WriteLine("BaseSSLConnection::OnSendMessageImp " & GetDescription() & " Send data size: " & poBytes.Length & " >= write buffer: " & miWriteBufferSize, "T4Connection")
            End If

            ' Each send gets its own WriteState, so Socket_Write receives that send's length and
            ' timer. All sends share the one SslStream.
            Dim loWriteState As WriteState = New WriteState
            loWriteState.SSLStream = moWriteState.SSLStream
            loWriteState.Length = poBytes.Length
            moWriteState.SSLStream.BeginWrite(poBytes, 0, poBytes.Length, New AsyncCallback(AddressOf Me.Socket_Write), loWriteState)
            ' The send heartbeat is reset when the write is queued, not when it completes.
            ResetSendHeartbeat()

            Return True
        Catch ex As Exception
            StandardDisconnectOnError("BaseSSLConnection::OnSendMessageImp", "Error", ex)
        End Try
    End Function

    ''' <summary>
    ''' Tears the connection down in order: mark the disconnect as expected, end any pending send,
    ''' optionally send MsgDisconnecting, then close the TLS stream and the socket and release the
    ''' buffers.
    ''' </summary>
    Protected Overrides Sub OnDisconnectRequest()
        Try
            ExpectingDisconnect = True
            ' Called with False to end any send still waiting, before the socket goes away.
            SendComplete(False)

            If Not moSocket Is Nothing Then
                If mbSendDisconnectMessage Then
                    Try
                        If moSocket.Connected Then
                            Dim loMsg As New MsgDisconnecting
                            OnSendMessage(loMsg)
                            ' A short pause lets the asynchronous write of MsgDisconnecting get
                            ' under way before the stream is closed.
                            System.Threading.Thread.Sleep(10)
                        End If
                    Catch ex As Exception
                    End Try
                End If
                Try
                    ' The SslStream is closed before the socket is shut down.
                    If Not moWriteState Is Nothing AndAlso Not moWriteState.SSLStream Is Nothing Then
                        moWriteState.SSLStream.Close()
                    End If
                Catch ex As Exception
                End Try
                Try
                    moSocket.Shutdown(SocketShutdown.Both) ' Moved into try catch as usally throws error
                Catch ex As Exception
                    ' Moved into try catch as usally throws error
                End Try
                Try
                    moSocket.Close()
                Catch ex As Exception
                    ' Moved into try catch as usally throws error
                End Try
                moSocket = Nothing

                ' Only the shared write state is cleared here; a ReadState held by a pending read
                ' keeps its own stream reference.
                If Not moWriteState Is Nothing Then
                    moWriteState.SSLStream = Nothing
                    moWriteState = Nothing
                End If
            End If
            If Not moReadStream Is Nothing Then
                moReadStream.Close()
                moReadStream = Nothing
            End If
        Catch ex As Exception
            Trace.WriteLine("BaseSSLConnection::OnDisconnectRequest " & GetDescription() & " Error: " & ex.ToString, "Error")
        Finally
            ' The Finally resets every piece of per-socket state, even after an error, so a later
            ' StartSocket or OnConnectRequest begins from scratch.
            mbSocketStarted = False
            moSocket = Nothing
            moReadStream = Nothing
            moWriteState = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Applies buffer sizes and 1000 ms send and receive timeouts to every socket this class uses,
    ''' including the proxy socket. Each option goes through SetSocketOption, so an option the
    ''' platform rejects is only traced.
    ''' </summary>
    Private Sub SetSocketOptions(ByVal poSocket As Socket)
        SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendBuffer, miWriteBufferSize)
        SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, miReadBufferSize)
        SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1000)
        SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 1000)

        ' The TCP-level options below are skipped when the DisableUrgent app setting equals
        ' "true", compared without regard to case.
        If UCase(System.Configuration.ConfigurationManager.AppSettings("DisableUrgent")) <> "TRUE" Then
            SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.Debug, CInt(True))
            SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, CInt(True))
            SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, CInt(True))
        End If
    End Sub

    ''' <summary>
    ''' Sets one option and traces, rather than throws, on failure, so a rejected option never stops
    ''' a connect.
    ''' </summary>
    Private Sub SetSocketOption(ByVal poSocket As Socket, ByVal penLevel As SocketOptionLevel, ByVal penName As SocketOptionName, ByVal piValue As Integer)
        Try
            poSocket.SetSocketOption(penLevel, penName, piValue)
        Catch ex As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::SetSocketOption " & GetDescription() & " Level: [" & penLevel.ToString & "], Name: [" & penName.ToString & "], Error: " & ex.ToString, "T4Connection")
        End Try
    End Sub

    ''' <summary>
    ''' Begins the TLS handshake on moSocket, but only when a socket exists, ReadyForMessages is
    ''' True and the socket has not already started. When any of these is missing, the call is only
    ''' traced.
    ''' </summary>
    Protected Sub StartSocket()
        If Not moSocket Is Nothing Then
            ' Record local/remote addresses for tracing
            Try
                Dim loEndpoint As IPEndPoint
                loEndpoint = moSocket.RemoteEndPoint
                ' Endpoint lookup errors are caught on their own so that tracing problems never
                ' stop the start.
                msRemoteAddress = loEndpoint.Address.ToString & ":" & loEndpoint.Port
                loEndpoint = moSocket.LocalEndPoint
                msLocalAddress = loEndpoint.Address.ToString & ":" & loEndpoint.Port
            Catch ex As Exception
                Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Error getting local and remote addresses: " & ex.ToString, "T4Connection")
            End Try
            ' The lock serialises this method between the constructor, Socket_Connect, the proxy
            ' path and the ReadyForMessages setter, which can all call it.
            SyncCtl.EnterLock("BaseSSLConnection::StartSocket")

            Try
                If ReadyForMessages Then
                    If Not mbSocketStarted Then
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Starting Socket", "T4Connection")

                        ' Blocking mode is set, which NetworkStream requires.
                        moSocket.Blocking = True
                        moWriteState = New WriteState
                        If Not moCertificate Is Nothing Then
                            moWriteState.SSLStream = New SslStream(New NetworkStream(moSocket), False)
                            ' Completes in SSL_AuthenticateAsServer. Client certificates are not
                            ' requested, and revocation is not checked.
                            moWriteState.SSLStream.BeginAuthenticateAsServer(moCertificate, False, SslProtocols.Tls11 Or SslProtocols.Tls12 Or SslProtocols.Default, False, AddressOf SSL_AuthenticateAsServer, moWriteState)
                        Else
                            ' The outbound role validates the server certificate through
                            ' SSL_RemoteCertificateValidationCallback.
                            moWriteState.SSLStream = New SslStream(New NetworkStream(moSocket), False, AddressOf SSL_RemoteCertificateValidationCallback)

                            Dim lsHost As String = Split(msHostAddress, ":")(0)
                            Dim loSplit() As String = Split(UCase(lsHost), ".")
                            Dim lsDomain As String = ""
                            ' Builds a wildcard name from the last two labels of the host. For
                            ' "a.svc.example.com", loSplit has upper bound 3, giving
                            ' "*.EXAMPLE.COM". A host with only two labels leaves lsDomain as "".
                            If loSplit.GetUpperBound(0) > 1 Then lsDomain = UCase("*." & loSplit(loSplit.GetUpperBound(0) - 1) & "." & loSplit(loSplit.GetUpperBound(0)))
                            ' The wildcard name is passed as the target host; completion arrives
                            ' in SSL_AuthenticateAsClient.
                            moWriteState.SSLStream.BeginAuthenticateAsClient(lsDomain, Nothing, SslProtocols.Tls11 Or SslProtocols.Tls12 Or SslProtocols.Default, False, AddressOf SSL_AuthenticateAsClient, moWriteState)
                        End If
                    Else
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Skipping Start as already started", "T4Connection")
                    End If
                Else
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Skipping Start as not ready", "T4Connection")
                End If
            Finally
                SyncCtl.ExitLock("BaseSSLConnection::StartSocket")
            End Try
        Else
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Skipping Start as no socket", "T4Connection")
        End If
    End Sub

    ''' <summary>
    ''' Runs after a successful handshake. It makes the socket live in this order: a fresh read
    ''' buffer, a receive heartbeat reset, the subclass hook, the Connected event, and then the
    ''' first read.
    ''' </summary>
    Private Sub CompleteStartSocket()
        Try
            ' As we are authenticated start processing
            moReadStream = New MemoryStream

            ' The receive heartbeat is reset here, so the time taken by the handshake does not
            ' count against the peer.
            ResetReceiveHeartbeat()

            ' Allow descendents to start doing stuff   
            StartSocketImp()

            ' Connected first, so data already waiting is handled while IsConnected is True
            RaiseConnected()
            ' kick of the asynchronous 'read'
            Dim loReadState As ReadState = New ReadState(moWriteState.SSLStream, miReadBufferSize)
            ' Only one read is ever outstanding; Socket_Read issues the next one after processing,
            ' which keeps the received data in order.
            loReadState.SSLStream.BeginRead(loReadState.Buffer, 0, loReadState.Buffer.Length, New AsyncCallback(AddressOf Me.Socket_Read), loReadState)
            ' The started flag is set only after everything above has succeeded; on failure it
            ' stays False and a disconnect is raised.
            mbSocketStarted = True
        Catch ex As Exception
            Trace.WriteLine("BaseSSLConnection::CompleteStartSocket " & GetDescription() & " Error: " & ex.ToString, "Error")
            RaiseDisconnected("Error: " & ex.Message)
        End Try
    End Sub

    ' Sub classes have the option of overriding this method to provide other funtionality after starting
    Protected Overridable Sub StartSocketImp()
    End Sub

    ''' <summary>
    ''' Completes the server-side handshake started in StartSocket. On success it starts the socket;
    ''' on failure it disconnects, tracing the expected handshake exceptions under "T4Connection"
    ''' and anything else under "Error".
    ''' </summary>
    Private Sub SSL_AuthenticateAsServer(ByVal ar As IAsyncResult)
        Dim loWriteState As WriteState
        loWriteState = ar.AsyncState
        If Not loWriteState Is Nothing AndAlso Not loWriteState.SSLStream Is Nothing Then
            Try
                'Try to complete the authentication
                loWriteState.SSLStream.EndAuthenticateAsServer(ar)

                ' SSLStream authentication is now complete ok, so 'start' the socket
                CompleteStartSocket()

            Catch ioEx As IOException
                Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsServer " & GetDescription() & " Error: " & ioEx.ToString, "T4Connection")
                RaiseDisconnected("Error: " & ioEx.Message)
            Catch authEx As AuthenticationException
                Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsServer " & GetDescription() & " Error: " & authEx.ToString, "T4Connection")
                RaiseDisconnected("Error: " & authEx.Message)
            Catch ioEx As InvalidOperationException
                Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsServer " & GetDescription() & " Error: " & ioEx.ToString, "T4Connection")
                RaiseDisconnected("Error: " & ioEx.Message)
            Catch ex As Exception
                Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsServer " & GetDescription() & " Error: " & ex.ToString, "Error")
                RaiseDisconnected("Error: " & ex.Message)
            End Try
        End If
        ' The connecting flag is cleared whether the handshake succeeded, failed or was skipped.
        mbConnecting = False
    End Sub

    ''' <summary>
    ''' Client-side version of SSL_AuthenticateAsServer. It checks the current moWriteState rather
    ''' than the callback state before finishing.
    ''' </summary>
    Private Sub SSL_AuthenticateAsClient(ByVal ar As IAsyncResult)
        If Not moWriteState Is Nothing AndAlso Not moWriteState.SSLStream Is Nothing Then
            Dim loWriteState As WriteState
            loWriteState = ar.AsyncState
            Try
                'Try to complete the authentication
                loWriteState.SSLStream.EndAuthenticateAsClient(ar)

                ' SSLStream authentication is now complete ok, so 'start' the socket
                CompleteStartSocket()

            Catch ioEx As IOException
                Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsClient " & GetDescription() & " Error: " & ioEx.ToString, "T4Connection")
                RaiseDisconnected("Error: " & ioEx.Message)
            Catch authEx As AuthenticationException
                Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsClient " & GetDescription() & " Error: " & authEx.ToString, "T4Connection")
                RaiseDisconnected("Error: " & authEx.Message)
            Catch ioEx As InvalidOperationException
                Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsClient " & GetDescription() & " Error: " & ioEx.ToString, "T4Connection")
                RaiseDisconnected("Error: " & ioEx.Message)
            Catch ex As Exception
                Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsClient " & GetDescription() & " Error: " & ex.ToString, "Error")
                RaiseDisconnected("Error: " & ex.Message)
            End Try
        End If
        mbConnecting = False
    End Sub


    ''' <summary>
    ''' Accepts a certificate with no policy errors. For any other result, it derives the same
    ''' wildcard name as StartSocket and leaves the decision to RaiseVerify.
    ''' </summary>
    Private Function SSL_RemoteCertificateValidationCallback(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal penPolicyErrors As SslPolicyErrors) As Boolean
        Select Case penPolicyErrors
            Case SslPolicyErrors.None
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::RemoteCertificateValidationCallback " & GetDescription() & " Received Certificate: " & certificate.Subject & ", " & certificate.Issuer, "T4Connection")
                Return True

            Case Else
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::RemoteCertificateValidationCallback " & GetDescription() & " PolicyErrors: " & penPolicyErrors.ToString & vbNewLine & "Received Certificate: " & certificate.ToString(True), "T4Connection")

                Dim lsHost As String = Split(msHostAddress, ":")(0)
                Dim loSplit() As String = Split(UCase(lsHost), ".")
                Dim lsDomain As String = ""
                If loSplit.GetUpperBound(0) > 1 Then lsDomain = UCase("*." & loSplit(loSplit.GetUpperBound(0) - 1) & "." & loSplit(loSplit.GetUpperBound(0)))
                ' For host "a.svc.example.com", RaiseVerify receives the certificate subject and
                ' "*.EXAMPLE.COM".
                Return RaiseVerify(certificate.Subject, lsDomain)

        End Select
    End Function

    ''' <summary>
    ''' Completes the direct asynchronous connect from OnConnectRequest. If the socket was cleared
    ''' by a disconnect meanwhile, nothing is done except clearing mbConnecting.
    ''' </summary>
    Private Sub Socket_Connect(ByVal ar As System.IAsyncResult)
        If Not moSocket Is Nothing Then
            Try
                'Try to complete the async connect, this will throw an exception if it fails
                moSocket.EndConnect(ar)
                ' StartSocket is reached only after EndConnect succeeds; a failed connect throws
                ' and becomes a disconnect.
                StartSocket()
            Catch ex As ObjectDisposedException
                ' A disposed or null socket here means a disconnect happened during the connect,
                ' so the disconnect is raised without a warning trace.
                RaiseDisconnected("Socket_Connect Error: " & ex.Message)
            Catch ex As NullReferenceException
                RaiseDisconnected("Socket_Connect Error: " & ex.Message)
            Catch ex As Exception
                Trace.WriteLine("BaseSSLConnection::Socket_Connect " & GetDescription() & " Error: " & ex.ToString, "Warning")
                RaiseDisconnected("Error: " & ex.Message)
            End Try
        End If
        mbConnecting = False

    End Sub

    ''' <summary>
    ''' The read loop: take one chunk of decrypted bytes, append it to moReadStream, process whole
    ''' messages, then issue the next read.
    ''' </summary>
    Private Sub Socket_Read(ByVal ar As System.IAsyncResult)
        Dim liAmountRead As Integer
        Try
            Dim loReadState As ReadState = ar.AsyncState

            ' returns the number of bytes available
            liAmountRead = loReadState.SSLStream.EndRead(ar)

            ' Any completed read, even a zero-byte one, resets the receive heartbeat.
            ResetReceiveHeartbeat()

            ' Did the other end initiate a disconnect?
            If liAmountRead < 1 Then
                ' A zero-byte read means the peer closed the stream. Throwing sends this into the
                ' general Catch, which disconnects.
                Throw New System.Exception("No bytes read - Connection closed")
            End If

            ' Trace read buffer use for debug
            If goSwitchTrace.TraceInfo AndAlso (liAmountRead >= miReadBufferSize) Then
                Trace.WriteLine("BaseSSLConnection::Socket_Read " & GetDescription() & " Receive data size: " & liAmountRead & " >= read buffer: " & miReadBufferSize & ", Available: " & moSocket.Available, "T4Connection")
            End If

            ' write the data into the end of our read stream
            moReadStream.Seek(0, SeekOrigin.End)
            ' Only liAmountRead bytes are appended; the rest of the reused buffer still holds
            ' older data.
            moReadStream.Write(loReadState.Buffer, 0, liAmountRead)

            ' try processing out some messages
            ProcessBuffer()

            ' restart the asynchronous read
            If Not loReadState.SSLStream Is Nothing Then
                ' The next read reuses the same ReadState and buffer.
                loReadState.SSLStream.BeginRead(loReadState.Buffer, 0, loReadState.Buffer.Length, New AsyncCallback(AddressOf Me.Socket_Read), loReadState)
            End If
         Catch ex As System.OutOfMemoryException
            ' Out-of-memory errors are traced under "EMail" together with the buffered length,
            ' since moReadStream grows until ProcessBufferImp consumes it.
            Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Read {0} BytesRead: {1}, moReadStream.Length: {2}, Error: {3}", GetDescription(), liAmountRead, moReadStream.Length, ex.ToString), "EMail")
            RaiseDisconnected("Socket_Read Error: " & ex.Message)
         Catch ex As System.ObjectDisposedException
            RaiseDisconnected("Socket_Read Error: " & ex.Message)
         Catch ex As System.NullReferenceException
            RaiseDisconnected("Socket_Read Error: " & ex.Message)
         Catch ex As Exception
            StandardDisconnectOnError("BaseSSLConnection::Socket_Read", "Error", ex)
         End Try
    End Sub

    ''' <summary>
    ''' Finishes one asynchronous write, traces a warning when the write's timer reports more than 1
    ''' ms, and signals SendComplete(True).
    ''' </summary>
    Private Sub Socket_Write(ByVal ar As IAsyncResult)
        Try
            Dim loWriteState As WriteState = CType(ar.AsyncState, WriteState)
            loWriteState.SSLStream.EndWrite(ar)
            If loWriteState.Timer.ElapsedMilliseconds > 1 Then
                Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Write {0} Length: {1:#,###,##0}, Duration: {2:#,##0}ms", GetDescription(), loWriteState.Length, loWriteState.Timer.ElapsedMilliseconds), "Warning")
            End If

            SendComplete(True)
         Catch ex As System.OutOfMemoryException
            Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Write {0} Error: {1}", GetDescription(), ex.ToString), "EMail")
            RaiseDisconnected("Socket_Written Error: " & ex.Message)
         Catch ex As System.ObjectDisposedException
            RaiseDisconnected("Socket_Write Error: " & ex.Message)
         Catch ex As System.NullReferenceException
            RaiseDisconnected("Socket_Write Error: " & ex.Message)
         Catch ex As Exception
            StandardDisconnectOnError("BaseSSLConnection::Socket_Write", "Error", ex)
         End Try
    End Sub

    ''' <summary>
    ''' Lets ProcessBufferImp read messages from the start of moReadStream, then drops the consumed
    ''' bytes. ProcessBufferImp is expected to advance the stream position past each message it
    ''' takes and to return False when only a partial message remains.
    ''' </summary>
    Private Sub ProcessBuffer()
        Dim liPos As Long

        Try
            ' Grab buffer out of stream
            liPos = 0
            ' Processing always restarts at offset 0, because consumed bytes are removed at the
            ' end of each pass.
            moReadStream.Seek(0, SeekOrigin.Begin)

            ' Attempt to process out messages
            While moReadStream.Length > liPos
                ' The loop also stops if moReadStream became Nothing, which happens when a message
                ' caused a disconnect.
                If Not ProcessBufferImp() OrElse moReadStream Is Nothing Then
                    Exit While
                End If

                ' The position after each successful call marks how far the stream has been
                ' consumed.
                liPos = moReadStream.Position
            End While

            ' Did any message processing take place?
            If liPos > 0 AndAlso Not moReadStream Is Nothing Then
                ' Yes, so we are looking for trailing data first
                If moReadStream.Length = liPos Then
                    ' No trailing data
                    moReadStream.SetLength(0)
                Else
                    ' Trim off processed data and keep unprocessed at start of the stream
                    moReadStream.Seek(liPos, SeekOrigin.Begin)
                    ' For a 120-byte stream with 90 bytes consumed, this holds the 30 leftover
                    ' bytes. VB array bounds make it one byte longer than that, but only liRead
                    ' bytes are written back.
                    Dim lbArray(Convert.ToInt32(moReadStream.Length - liPos)) As Byte
                    Dim liRead As Integer
                    liRead = moReadStream.Read(lbArray, 0, lbArray.Length)
                    moReadStream.SetLength(0)
                    moReadStream.Write(lbArray, 0, liRead)
                End If

                ' This is raised once per pass, and only when at least one message was consumed.
                RaiseMessageBatchComplete()
            End If
         Catch ex As Exception
            StandardDisconnectOnError("BaseSSLConnection::ProcessBuffer", "Error", ex)
         End Try
    End Sub

    ''' <summary>
    ''' Turns a raw type, version and payload into a Message and hands it on. It returns True when
    ''' the type is known and False otherwise; when Server is set, an unknown type also disconnects.
    ''' </summary>
    Protected Function ProcessMessage(ByVal piMsgType As Short, ByVal piMsgVer As Short, ByVal pbData() As Byte) As Boolean
        Try
            Dim loMsg As Message
            ' The message factory returns Nothing for unknown type and version pairs.
            loMsg = Messages.Message.GetMessageFromMessageType(piMsgType, piMsgVer, pbData)
            If Not loMsg Is Nothing Then
                ' Process the message
                ProcessMessage = True

                ' We have the message, so process it
                ReceiveMessage(loMsg, pbData)
            Else
                Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Unrecognised message type: " & piMsgType, "Error")

                If Server Then
                    RaiseDisconnected("ProcessMessage: Unrecognised message type: " & piMsgType)
                End If

                ProcessMessage = False
            End If
        Catch ex As Exception
            Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Error: " & ex.ToString, "Error")
        End Try
    End Function

    ''' <summary>
    ''' Same handling as the overload above, but for a message that has already been built; the
    ''' payload comes from the message's own Bytes.
    ''' </summary>
    Protected Function ProcessMessage(ByVal poMessage As Message) As Boolean
        Try
            If Not poMessage Is Nothing Then
                ' Process the message
                ProcessMessage = True

                ' We have the message, so process it
                ReceiveMessage(poMessage, poMessage.Bytes)
            Else
                Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Unrecognised message type.", "Error")

                If Server Then
                    RaiseDisconnected("ProcessMessage: Unrecognised message type.")
                End If

                ProcessMessage = False
            End If
        Catch ex As Exception
            Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Error: " & ex.ToString, "Error")
        End Try
    End Function

    ''' <summary>
    ''' Changing this value re-runs StartSocket, so a socket that arrived before the connection was
    ''' ready starts as soon as it is set to True.
    ''' </summary>
    Public Overrides Property ReadyForMessages() As Boolean
        Get
            Return MyBase.ReadyForMessages
        End Get
        Set(ByVal lbValue As Boolean)
            Try
                ' Setting the value it already holds does nothing.
                If MyBase.ReadyForMessages <> lbValue Then
                    MyBase.ReadyForMessages = lbValue
                    StartSocket()
                End If
            Catch ex As Exception
                Trace.WriteLine("BaseSSLConnection::ReadyForMessages " & GetDescription() & " Error: " & ex.ToString, "Error")
                RaiseDisconnected("Error: " & ex.Message)
            End Try
         End Set
    End Property

    ''' <summary>
    ''' Per-read state passed as the AsyncState of BeginRead. A single instance is reused for every
    ''' read on a connection.
    ''' </summary>
    Private Class ReadState
        Public SSLStream As SslStream
        Public Buffer() As Byte

        Public Sub New(ByVal poSslStream As SslStream, ByVal piReadBufferSize As Integer)
            SSLStream = poSslStream
            ' ReDim takes the upper bound, so the buffer holds piReadBufferSize + 1 bytes, and
            ' each BeginRead asks for that full length.
            ReDim Buffer(piReadBufferSize)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the shared SslStream and, for each send, its length and timer. Socket_Write uses these
    ''' for the slow-write warning.
    ''' </summary>
    Private Class WriteState
        Public SSLStream As SslStream
        Public Length As Long
        Public ReadOnly Timer As PerformanceTimer

        Public Sub New()
            Timer = New PerformanceTimer(True)
        End Sub
    End Class
End Class
End Namespace
