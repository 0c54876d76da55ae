Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports T4.Messages


Namespace T4.Connections

#Region "SSLFIX Socket Connections 2"
    ''' <summary>
    ''' The connection type FIXSSLConnectionSvr builds for each accepted socket. It records the
    ''' begin string of the message about to be read, then leaves reading to FIXSSLConnection.
    ''' </summary>
    Public Class FIXSSLConnection2
        Inherits FIXSSLConnection

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, pbUseReceiveQueue)
        End Sub

        ''' <summary>
        ''' Server-side constructor: the accepted socket and the listener's certificate go to
        ''' BaseSSLConnection.
        ''' </summary>
        Friend Sub New(ByVal poSocket As Socket, _
                    ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                    ByVal poCertificate As X509Certificate, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poSocket, poConfig, poCertificate, pbUseReceiveQueue)
        End Sub

        ''' <summary>
        ''' Nothing until a call finds a complete tag 8 field first in the buffer. Each later such
        ''' call overwrites it, so it holds the begin string of the most recently started message.
        ''' </summary>
        Private msConnectionFixBeginString As String
        Public ReadOnly Property ConnectionFixMessageVersion As String
            Get
                Return Me.msConnectionFixBeginString
            End Get
        End Property

        ''' <summary>
        ''' Keeps the begin string (tag 8) the peer's messages carry, "FIX.4.2" for "8=FIX.4.2", as
        ''' ConnectionFixMessageVersion, then reads the message as FIXSSLConnection does.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Dim liEnd As Integer
            ' The slice runs from Position through Length-1 inclusive, because GetBuffer can
            ' return an array longer than the data. When nothing is buffered the slice is empty
            ' and ParseTagFromArray returns -1.
            Dim lbBuffer() As Byte = SliceArray(Me.moReadStream.GetBuffer(), CInt(Me.moReadStream.Position), CInt(Me.moReadStream.Length) - 1)
            ' If the first field's SOH has not arrived yet, the tag comes back as -1 and the
            ' stored value stays as it was. This check runs before MyBase reads the message, so it
            ' sees the message the base is about to consume.
            If ParseTagFromArray(lbBuffer, 0, liEnd) = 8 Then Me.msConnectionFixBeginString = ParseStringMessageValue(lbBuffer, 0, liEnd)
            Return MyBase.ProcessBufferImp()
        End Function

        ''' <summary>
        ''' iEnd is inclusive: iStart 5 and iEnd 9 give a 5-byte copy of bytes 5 to 9.
        ''' </summary>
        Private Function SliceArray(ByVal arrData As Byte(), iStart As Integer, iEnd As Integer) As Byte()
            Dim arrReturn(iEnd - iStart) As Byte
            Array.Copy(arrData, iStart, arrReturn, 0, iEnd - iStart + 1)
            Return arrReturn
        End Function

        ''' <summary>
        ''' Skips to the first '=' at or after iStart, then folds the bytes up to, but not
        ''' including, iEnd into a decimal value, with no digit check. For "9=123" plus SOH and iEnd
        ''' 5, the result is 123. The ByRef arguments are left unchanged.
        ''' </summary>
        Private Function ParseIntegerMessageValue(arrData As Byte(), ByRef iStart As Integer, ByRef iEnd As Integer) As Integer
            Dim lintStartIndex As Integer = iStart
            While arrData(lintStartIndex) <> Asc("=")
                lintStartIndex += 1
            End While
            lintStartIndex += 1
            Dim lintValue As Integer = 0
            While lintStartIndex < iEnd
                lintValue = lintValue * 10 + arrData(lintStartIndex) - Asc("0")
                lintStartIndex += 1
            End While
            Return lintValue
        End Function

        ''' <summary>
        ''' Returns the ASCII text between the first '=' after iStart and iEnd, where iEnd is the
        ''' index of the field's SOH. For "8=FIX.4.2" plus SOH and iEnd 9, the start is 2 and the
        ''' length 7, giving "FIX.4.2".
        ''' </summary>
        Private Function ParseStringMessageValue(arrData As Byte(), ByRef iStart As Integer, ByRef iEnd As Integer) As String
            Dim lintStartIndex As Integer = iStart
            While arrData(lintStartIndex) <> Asc("=")
                lintStartIndex += 1
            End While
            lintStartIndex += 1

            Return System.Text.Encoding.ASCII.GetString(arrData, lintStartIndex, iEnd - lintStartIndex)
        End Function

        ''' <summary>
        ''' Reads the tag number at iStart and sets iEnd to the index of that field's SOH. Leading
        ''' digits build the tag, so "35=" gives 35.
        ''' </summary>
        Private Function ParseTagFromArray(arrBuff As Byte(), iStart As Integer, ByRef iEnd As Integer) As Integer
            Dim lintStartIndex As Integer = iStart
            iEnd = iStart
            Dim lintTag As Integer = 0
            While lintStartIndex <= arrBuff.Length - 1
                If (arrBuff(lintStartIndex) >= Asc("0") AndAlso arrBuff(lintStartIndex) <= Asc("9")) Then
                    lintTag = lintTag * 10 + arrBuff(lintStartIndex) - Asc("0")
                    lintStartIndex += 1
                ElseIf arrBuff(lintStartIndex) = Asc("=") Then
                    ' After '=', scans to the field's SOH. The tag counts only if that SOH is
                    ' inside the buffer.
                    While lintStartIndex <= arrBuff.Length - 1
                        If arrBuff(lintStartIndex) = 1 Then
                            iEnd = lintStartIndex
                            Exit While
                        End If
                        lintStartIndex += 1
                    End While

                    ' iEnd equals the scan index only when an SOH was found. If the buffer ends
                    ' first, iEnd is still iStart and the field is reported as incomplete with -1.
                    If iEnd = lintStartIndex Then
                        Return lintTag
                    Else
                        Return -1
                    End If
                Else
                    ' A byte that is neither a digit nor '=' before the '=' yields 58, Asc(":").
                    ' iEnd is then set to the field's SOH, or to the last byte when no SOH
                    ' follows.
                    lintTag = Asc(":")
                    While lintStartIndex <= arrBuff.Length - 1
                        If arrBuff(lintStartIndex) = 1 Then
                            lintStartIndex += 1
                            Exit While
                        End If
                        lintStartIndex += 1
                    End While
                    iEnd = lintStartIndex - 1
                    Return lintTag
                End If
            End While
            ' Reached only when the range is empty or holds digits alone, such as a tag still
            ' arriving.
            Return -1
        End Function

    End Class
#End Region

#Region "FIX Socket Connections"
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The FIX Socket Connection connects to, or accepts connections from, a FIX Server.
    ''' The begin string defaults to FIX 4.2.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class FIXSocketConnection
        Inherits BaseSocketConnection

        Protected menFixMessageVersion As FIXUtil.FixMessageVersion
        ''' <summary>
        ''' Written verbatim as the first field of every outgoing message, so a replacement must
        ''' keep the "8=" prefix.
        ''' </summary>
        Protected msFixBegingString As String = "8=FIX.4.2"

        Public Property FixMessageVersion() As FIXUtil.FixMessageVersion
            Get
                Return menFixMessageVersion
            End Get
            Set(ByVal Value As FIXUtil.FixMessageVersion)
                menFixMessageVersion = Value
            End Set
        End Property

        Public Property FixBeginString() As String
            Get
                Return msFixBegingString
            End Get
            Set(ByVal value As String)
                msFixBegingString = value
            End Set
        End Property


        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                       ByVal pbUseReceiveQueue As Boolean)
            ' A plain TCP link with no batching. Each Message goes out as its own FIX frame.
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 1000000, 100000)

            Me.Batching = Connection.BatchSetting.None

        End Sub


        ''' ------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Send a FIX Message to the server. The message body is wrapped with the begin string,
        ''' body length, message type and a checksum trailer. Messages whose type has no FIX
        ''' equivalent are not sent.
        ''' </summary>
        ''' <param name="poMessage">The message to send.</param>
        ''' ------------------------------------------------------------------------------------------
        Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean

            Try

                ' An empty code means the type has no FIX form. Nothing is sent and the function
                ' returns False by default.
                Dim lstrMsgType As String = FIXUtil.MsgTypeToFIX(poMessage.MessageType)
                'translatedmsgtype           
                If lstrMsgType <> "" Then

                    Dim lstbdData As New StringBuilder()

                    'start with the header
                    lstbdData.Append(Me.FixBeginString)

                    ''write out bodyLength
                    lstbdData.Append(ControlChars.Soh)
                    lstbdData.Append("9=")
                    ' The 9 value counts "35=", the type, its SOH and the body bytes. For type "D"
                    ' and 6 body bytes, the value is 6 + 1 + 3 + 1 = 11. ReadFIXMessage relies on
                    ' this count to find the "10=" trailer.
                    lstbdData.Append(poMessage.Bytes.Length + lstrMsgType.Length + Len("35=") + 1)

                    ''write out msgtype
                    lstbdData.Append(ControlChars.Soh)
                    lstbdData.Append("35=")
                    lstbdData.Append(lstrMsgType)

                    '' write the rest of the message body
                    lstbdData.Append(ControlChars.Soh)
                    ' The bytes are taken as ASCII. The trailer follows them directly, so
                    ' Message.Bytes must already end with its own SOH.
                    lstbdData.Append(System.Text.Encoding.ASCII.GetString(poMessage.Bytes))

                    ''trailer
                    '' at this point let's calculate the checksum
                    Dim lstrData As String = lstbdData.ToString()
                    ' The checksum covers everything written so far, from the begin string through
                    ' the body's last SOH.
                    Dim lstrChecksum As String = FIXUtil.CalcChecksum(lstrData)

                    lstrData += "10=" + lstrChecksum + ControlChars.Soh

                    If goSwitchTrace.TraceVerbose = True Then
                        Trace.WriteLine("FIXSocketConnection::OnSendMessage " & Me.GetDescription() & " " & lstrData, "T4Connection")
                    End If

                    Return Me.OnSendMessageImp(System.Text.Encoding.ASCII.GetBytes(lstrData))
                End If
            Catch ex As Exception
                ' After a failure the link is dropped through StandardDisconnectOnError, and the
                ' function returns False.
                Me.StandardDisconnectOnError("FIXSocketConnection::OnSendMessage", "Error", ex)
            End Try

        End Function

        ''' <summary>
        ''' Cuts one FIX message out of the read stream (FIXFraming.ReadFIXMessage) and hands it on
        ''' decoded as the type its 35 field names in this link's FIX version.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                Dim lstrMsgType As String = Nothing
                Dim lbData() As Byte = Nothing
                ' False leaves the stream position unchanged, so a later call can retry once more
                ' bytes have arrived.
                If Not FIXFraming.ReadFIXMessage(Me.moReadStream, lstrMsgType, lbData) Then Return False
                ' The 35 string is mapped to a MessageType for this link's version. The body then
                ' goes to ProcessMessage with that version.
                Me.ProcessMessage(CShort(FIXUtil.FIXToMsgType(lstrMsgType, Me.menFixMessageVersion)), CShort(Me.menFixMessageVersion), lbData)
                Return True
            Catch ex As Exception
                Me.StandardDisconnectOnError("FIXSocketConnection::ProcessBufferImp", "Error", ex)
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Sends and receives exactly as FIXSocketConnection does. Its constructor passes straight
    ''' through, and the private helpers below match FIXSSLConnection2's.
    ''' </summary>
    Public Class FIXSocketConnection2
        Inherits FIXSocketConnection

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                       ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, pbUseReceiveQueue)
        End Sub

        Private Function SliceArray(ByVal arrData As Byte(), iStart As Integer, iEnd As Integer) As Byte()            
            Dim arrReturn(iEnd - iStart) As Byte
            Array.Copy(arrData, iStart, arrReturn, 0, iEnd - iStart + 1)
            Return arrReturn
        End Function

        Private Function ParseIntegerMessageValue(arrData As Byte(), ByRef iStart As Integer, ByRef iEnd As Integer) As Integer
            Dim lintStartIndex As Integer = iStart
            While arrData(lintStartIndex) <> Asc("=")
                lintStartIndex += 1
            End While
            lintStartIndex += 1
            Dim lintValue As Integer = 0
            While lintStartIndex < iEnd
                lintValue = lintValue * 10 + arrData(lintStartIndex) - Asc("0")
                lintStartIndex += 1
            End While
            Return lintValue
        End Function

        Private Function ParseStringMessageValue(arrData As Byte(), ByRef iStart As Integer, ByRef iEnd As Integer) As String
            Dim lintStartIndex As Integer = iStart
            While arrData(lintStartIndex) <> Asc("=")
                lintStartIndex += 1
            End While
            lintStartIndex += 1

            Return System.Text.Encoding.ASCII.GetString(arrData, lintStartIndex, iEnd - lintStartIndex)
        End Function


        Private Function ParseTagFromArray(arrBuff As Byte(), iStart As Integer, ByRef iEnd As Integer) As Integer
            Dim lintStartIndex As Integer = iStart
            iEnd = iStart
            Dim lintTag As Integer = 0
            While lintStartIndex <= arrBuff.Length - 1
                If (arrBuff(lintStartIndex) >= Asc("0") AndAlso arrBuff(lintStartIndex) <= Asc("9")) Then
                    lintTag = lintTag * 10 + arrBuff(lintStartIndex) - Asc("0")
                    lintStartIndex += 1
                ElseIf arrBuff(lintStartIndex) = Asc("=") Then
                    While lintStartIndex <= arrBuff.Length - 1
                        If arrBuff(lintStartIndex) = 1 Then
                            iEnd = lintStartIndex
                            Exit While
                        End If
                        lintStartIndex += 1
                    End While

                    If iEnd = lintStartIndex Then
                        Return lintTag
                    Else
                        Return -1
                    End If
                Else
                    lintTag = Asc(":")
                    While lintStartIndex <= arrBuff.Length - 1
                        If arrBuff(lintStartIndex) = 1 Then
                            lintStartIndex += 1
                            Exit While
                        End If
                        lintStartIndex += 1
                    End While
                    iEnd = lintStartIndex - 1
                    Return lintTag
                End If
            End While
            Return -1
        End Function
        
    End Class

#End Region

#Region "SSLFIX Socket Connections"
    ''' <summary>
    ''' The SSL counterpart of FIXSocketConnection, with the same framing and fields. One
    ''' constructor opens an outbound link from configuration; the other takes a socket already
    ''' accepted by a listener.
    ''' </summary>
    Public Class FIXSSLConnection
        Inherits BaseSSLConnection

        Protected menFixMessageVersion As FIXUtil.FixMessageVersion
        Protected msFixBegingString As String = "8=FIX.4.2"

        Public Property FixMessageVersion() As FIXUtil.FixMessageVersion
            Get
                Return menFixMessageVersion
            End Get
            Set(ByVal Value As FIXUtil.FixMessageVersion)
                menFixMessageVersion = Value
            End Set
        End Property

        Public Property FixBeginString() As String
            Get
                Return msFixBegingString
            End Get
            Set(ByVal value As String)
                msFixBegingString = value
            End Set
        End Property

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                       ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 1000000, 100000)

            Me.Batching = Connection.BatchSetting.None

        End Sub

        Friend Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                       ByVal poCertificate As X509Certificate, ByVal pbUseReceiveQueue As Boolean)
            ' Accepted links trace under "T4Connection" and take the listener's certificate for
            ' the server side of the SSL handshake.
            MyBase.New(poSocket, poConfig, poCertificate, "T4Connection", False, pbUseReceiveQueue)
        End Sub


        ''' ------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Send a FIX Message to the server over SSL. The message body is wrapped with the begin
        ''' string, body length, message type and a checksum trailer. Messages whose type has no
        ''' FIX equivalent are not sent.
        ''' </summary>
        ''' <param name="poMessage">The message to send.</param>
        ''' ------------------------------------------------------------------------------------------
        Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean

            Try

                Dim lstrMsgType As String = FIXUtil.MsgTypeToFIX(poMessage.MessageType)
                'translatedmsgtype           
                If lstrMsgType <> "" Then

                    Dim lstbdData As New StringBuilder()

                    'start with the header
                    lstbdData.Append(Me.FixBeginString)

                    ''write out bodyLength
                    lstbdData.Append(ControlChars.Soh)
                    lstbdData.Append("9=")
                    ' Same body-length rule as the plain link: the 35 field and its SOH plus the
                    ' body bytes.
                    lstbdData.Append(poMessage.Bytes.Length + lstrMsgType.Length + Len("35=") + 1)

                    ''write out msgtype
                    lstbdData.Append(ControlChars.Soh)
                    lstbdData.Append("35=")
                    lstbdData.Append(lstrMsgType)

                    '' write the rest of the message body
                    lstbdData.Append(ControlChars.Soh)
                    lstbdData.Append(System.Text.Encoding.ASCII.GetString(poMessage.Bytes))

                    ''trailer
                    '' at this point let's calculate the checksum
                    Dim lstrData As String = lstbdData.ToString()
                    Dim lstrChecksum As String = FIXUtil.CalcChecksum(lstrData)

                    lstrData += "10=" + lstrChecksum + ControlChars.Soh

                    If goSwitchTrace.TraceVerbose = True Then
                        Trace.WriteLine("FIXSSLConnection::OnSendMessage " & Me.GetDescription() & " " & lstrData, "T4Connection")
                    End If

                    Return Me.OnSendMessageImp(System.Text.Encoding.ASCII.GetBytes(lstrData))
                End If
            Catch ex As Exception
                Me.StandardDisconnectOnError("FIXSSLConnection::OnSendMessage", "Error", ex)
            End Try

        End Function

        ''' <summary>
        ''' Cuts one FIX message out of the read stream (FIXFraming.ReadFIXMessage) and hands it on
        ''' decoded as the type its 35 field names in this link's FIX version.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                Dim lstrMsgType As String = Nothing
                Dim lbData() As Byte = Nothing
                If Not FIXFraming.ReadFIXMessage(Me.moReadStream, lstrMsgType, lbData) Then Return False
                ' The type and version come from menFixMessageVersion, as on the plain link.
                ' FIXSSLConnection2 may first have recorded the peer's begin string.
                Me.ProcessMessage(CShort(FIXUtil.FIXToMsgType(lstrMsgType, Me.menFixMessageVersion)), CShort(Me.menFixMessageVersion), lbData)
                Return True
            Catch ex As Exception
                Me.StandardDisconnectOnError("FIXSSLConnection::ProcessBufferImp", "Error", ex)
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Listens on TCP, wraps each accepted socket in a FIXSSLConnection2 using the loaded
    ''' certificate, and passes it on with RaiseConnection. Each accept callback starts the next
    ''' accept.
    ''' </summary>
    Public Class FIXSSLConnectionSvr
        Inherits ConnectionSvr

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
            MyBase.New(poConfig)

        End Sub

        Private moSocket As Socket
        Private mbIsListening As Boolean = False
        ''' <summary>
        ''' Set by OnListen. While it is Nothing, Socket_Accept closes every accepted socket.
        ''' </summary>
        Private moCertificate As X509Certificate = Nothing

        ''' <summary>
        ''' Masks everything after the third colon-separated part in trace text.
        ''' "host:9000:cert.pfx:pw" is traced as "host:9000:cert.pfx:****", and a value with three
        ''' parts or fewer is traced unchanged.
        ''' </summary>
        Private Shared Function GetTraceAddress(ByVal psHostAddress As String) As String
            Dim lstrParts() As String = Split(psHostAddress, ":")
            If lstrParts.Length > 3 Then
                Return String.Join(":", lstrParts, 0, 3) & ":****"
            End If
            Return psHostAddress
        End Function

        Protected Overrides Function OnListen() As Boolean
            ' Expected format is <IP Address>:<Port>:<Cert>[:<Password>], as the exception below
            ' states.
            Dim lstrHostAddress As String = Config.Item("HostAddress")

            Try

                If goSwitchTrace.TraceInfo = True Then
                    Trace.WriteLine("FIXSSLConnectionSvr::OnListen Going to Listen on " & GetTraceAddress(lstrHostAddress), "T4Connection")
                End If
                Dim Args() As String = Split(lstrHostAddress, ":")
                ' This exception is caught below, so a malformed HostAddress makes OnListen return
                ' False instead of throwing. A port that is not numeric fails the same way at
                ' Convert.ToInt32.
                If Args.Length < 3 Then
                    Throw New ApplicationException(String.Format("HostAddress '{0}' is not in the expected format of <IP Address>:<Port>:<Cert>[:<Password>]", lstrHostAddress))
                End If
                Dim lstrIpAddress As String = Args(0)
                Dim lintPort As Integer = Convert.ToInt32(Args(1))
                Dim lstrCert As String = Args(2)
                Dim lstrPass As String = ""
                ' The password is the fourth colon-separated part only. Any later parts are
                ' ignored.
                If Args.Length > 3 Then
                    lstrPass = Args(3)
                End If

                ' The certificate name is resolved against the application's startup folder, with
                ' a backslash added only when the folder path lacks one.
                If Microsoft.VisualBasic.Right(System.Windows.Forms.Application.StartupPath, 1) <> "\" Then
                    lstrCert = System.Windows.Forms.Application.StartupPath + "\" + lstrCert
                Else
                    lstrCert = System.Windows.Forms.Application.StartupPath + lstrCert
                End If

                ' A missing file is only traced. Listening still starts, and each connection is
                ' then refused in Socket_Accept.
                If File.Exists(lstrCert) Then
                    If lstrPass <> "" Then
                        moCertificate = New X509Certificate(lstrCert, lstrPass)
                    Else
                        moCertificate = New X509Certificate(lstrCert)
                    End If

                    If moCertificate Is Nothing Then
                        Trace.WriteLine("FIXSSLConnectionSvr::OnListen Certificate file does not contain any server certificates", "EMail")
                    Else
                        Trace.WriteLine("FIXSSLConnectionSvr::OnListen Using Certificate: " + moCertificate.ToString(True), "T4Connection")
                    End If
                Else
                    Trace.WriteLine("FIXSSLConnectionSvr::OnListen No certificate found", "EMail")
                End If

                ' The port comes from HostAddress. The address is IPAddress.Any.
                Dim lipEP As IPEndPoint = New IPEndPoint(IPAddress.Any, lintPort)
                moSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                ' Bind to all local IP Addresses
                moSocket.Bind(lipEP)

                ' Start listening with a backlog of up to 1000 pending connections
                moSocket.Listen(1000)

                ' Create the call back for any client connections...
                moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)

                If goSwitchTrace.TraceInfo = True Then
                    Trace.WriteLine("FIXSSLConnectionSvr::OnListen Listening on " & GetTraceAddress(lstrHostAddress), "T4Connection")
                End If

                ' Set only after bind, listen and the first BeginAccept have all succeeded. It is
                ' what IsListening reports.
                mbIsListening = True

            Catch ex As Exception
                Trace.WriteLine("FIXSSLConnectionSvr::OnListen [" & GetTraceAddress(lstrHostAddress) & "] Error: " & ex.ToString, "EMail")

                ' On failure the half-built socket is closed, with errors from the close ignored,
                ' and dropped in Finally. A later OnListen then starts from a fresh socket.
                mbIsListening = False
                Try
                    Try
                        If Not moSocket Is Nothing Then moSocket.Close()
                    Catch exClose As Exception
                    End Try
                Finally
                    moSocket = Nothing
                End Try
            End Try

            Return mbIsListening
        End Function


        Protected Overrides Sub OnStopListening()
            If goSwitchTrace.TraceInfo = True Then
                Trace.WriteLine("FIXSSLConnectionSvr::OnStopListening", "T4Connection")
            End If
            Try
                If Not moSocket Is Nothing Then
                    ' Closing the socket completes the pending BeginAccept. EndAccept then throws
                    ' in Socket_Accept, where the exception is handled.
                    moSocket.Close()
                    moSocket = Nothing
                End If
            Catch ex As Exception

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
                If goSwitchTrace.TraceInfo = True Then
                    Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept New Connection", "T4Connection")
                End If


                ' Ends the accept begun in OnListen or by the previous callback.
                Dim loSocket As Socket = moSocket.EndAccept(ar)
                If (Me.ShouldBeListening) Then
                    If Not loSocket Is Nothing Then
                        If Not moCertificate Is Nothing Then
                            ' Accepted links are built with pbUseReceiveQueue False, whatever the
                            ' outbound links use.
                            Dim loConnection As Connection = _
                                  New FIXSSLConnection2(loSocket, Me.Config, moCertificate, False)
                            If goSwitchTrace.TraceInfo = True Then
                                Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept New Connection from " & loConnection.HostAddress, "T4Connection")
                            End If

                            Me.RaiseConnection(loConnection)
                        Else
                            Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept No Certificate is loaded", "Error")
                            loSocket.Close()
                        End If
                    Else
                        Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept No Socket was obtained", "Error")
                    End If
                End If
            Catch ex As Exception
                ' Errors are traced only while ShouldBeListening is True. An exception raised by
                ' OnStopListening's close is therefore not traced.
                If (Me.ShouldBeListening) Then
                    Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept Error: " & ex.ToString, "T4Connection")
                End If
            Finally
                If (Me.ShouldBeListening) Then
                    ' Started again in Finally, so a failed accept does not end the accept chain.
                    ' The chain stops once ShouldBeListening is False.
                    moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
                End If
            End Try
        End Sub
    End Class
#End Region


    ''' <summary>
    ''' Receive side of the FIX links. A message is "8=begin|9=length|", then length body bytes
    ''' starting with "35=type|", then the "10=checksum|" trailer (| is SOH), as OnSendMessage
    ''' writes it.
    ''' </summary>
    Friend Module FIXFraming

        ''' <summary>
        ''' Reads the message at the stream's position and moves past it: psType gets the 35 value
        ''' and pbData the fields after it (what OnSendMessage takes from Message.Bytes). Returns
        ''' False, the position unchanged, while the message is not all buffered. A message whose
        ''' second field is not 9 throws, as its length is unknown.
        ''' </summary>
        Friend Function ReadFIXMessage(ByVal poStream As MemoryStream, ByRef psType As String, ByRef pbData() As Byte) As Boolean
            ' GetBuffer can be longer than the data. Every search below is therefore bounded by
            ' Length, not by the array size.
            Dim lbBuffer() As Byte = poStream.GetBuffer()
            Dim liStart As Integer = CInt(poStream.Position)
            Dim liLength As Integer = CInt(poStream.Length)

            ' Trace for "8=FIX.4.2|9=11|35=D|11=AB|10=123|", where | is SOH and Position is 0. The
            ' begin field ends at 9 and the length field at 14, so the body starts at 15 and the
            ' body end is 26.
            Dim liBeginEnd As Integer = Array.IndexOf(lbBuffer, CByte(1), liStart, liLength - liStart)
            If liBeginEnd < 0 Then Return False
            Dim liLengthEnd As Integer = Array.IndexOf(lbBuffer, CByte(1), liBeginEnd + 1, liLength - liBeginEnd - 1)
            If liLengthEnd < 0 Then Return False
            Dim lstrField As String = Encoding.ASCII.GetString(lbBuffer, liBeginEnd + 1, liLengthEnd - liBeginEnd - 1)
            ' Thrown into the caller's Catch, which drops the link through
            ' StandardDisconnectOnError. The tag 8 field before it is not checked.
            If Not lstrField.StartsWith("9=") Then Throw New InvalidDataException("FIX BodyLength (9) expected, but [" & lstrField & "] received")

            Dim liBody As Integer = liLengthEnd + 1
            ' The 9 value counts the bytes from just after its own SOH up to the "1" of "10=". In
            ' the example, 15 + 11 = 26.
            Dim liBodyEnd As Integer = liBody + Convert.ToInt32(lstrField.Substring(2))
            ' At least the first trailer byte must be buffered before the trailer's SOH is
            ' searched for.
            If liBodyEnd >= liLength Then Return False
            Dim liTrailerEnd As Integer = Array.IndexOf(lbBuffer, CByte(1), liBodyEnd, liLength - liBodyEnd)
            If liTrailerEnd < 0 Then Return False

            ' The body begins with the 35 field: "35=D|" gives type "D".
            Dim liTypeEnd As Integer = Array.IndexOf(lbBuffer, CByte(1), liBody, liBodyEnd - liBody)
            If liTypeEnd < 0 Then Throw New InvalidDataException("FIX MsgType (35) missing")
            ' The first three characters are dropped, so "35=D" gives "D". In the example the type
            ' field's SOH is at 19.
            psType = Encoding.ASCII.GetString(lbBuffer, liBody, liTypeEnd - liBody).Substring(3)
            ' The upper bound is liBodyEnd - liTypeEnd - 2, so the length is the bytes between the
            ' type field's SOH and the trailer. In the example that is 26 - 19 - 1 = 6 bytes,
            ' "11=AB|", exactly what OnSendMessage took from Message.Bytes.
            ReDim pbData(liBodyEnd - liTypeEnd - 2)
            Array.Copy(lbBuffer, liTypeEnd + 1, pbData, 0, pbData.Length)

            ' The position moves past the trailer's SOH, 33 in the example, so the next call
            ' starts at the next message. The checksum value is not compared here.
            poStream.Position = liTrailerEnd + 1
            Return True
        End Function

    End Module

    ''' <summary>
    ''' Written for the build: the FIX links write ControlChars.Soh, the FIX field separator, which
    ''' Visual Basic's ControlChars does not hold. In this namespace the name means this class.
    ''' </summary>
    Friend NotInheritable Class ControlChars
        ''' <summary>
        ''' Character code 1, the same byte that ReadFIXMessage and ParseTagFromArray search for
        ''' with CByte(1) and "= 1".
        ''' </summary>
        Public Const Soh As Char = ChrW(1)
    End Class

End Namespace
