Imports System.IO
Imports System.Net.Sockets
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports T4.Messages

Namespace T4.Connections

#Region "ICEImpact Socket Connections"

    ''' ----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The ICEImpact Socket Connection connects to, or accepts connections from,
    ''' a server (or some other ICEImpact Server).  
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class ICEImpactSocketConnection
        Inherits BaseSocketConnection

        Private menICEMessageVersion As ICEImpact.MessageVersion
        Public Property ICEMessageVersion As ICEImpact.MessageVersion
            Get
                Return Me.menICEMessageVersion
            End Get
            Set(ByVal value As ICEImpact.MessageVersion)
                Me.menICEMessageVersion = value
            End Set
        End Property

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)

            Me.Batching = Connection.BatchSetting.None
        End Sub

        ''' ------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Send a ICE Admin or Securities messages to the server.
        ''' </summary>
        ''' <param name="poMessage">ICE message to send</param>
        ''' ------------------------------------------------------------------------------------------
        Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
            Try
                ' An empty code means the type has no code for the configured version. The
                ' function returns False without sending or disconnecting.
                Dim lstrMsgTypeCode As String = ICEImpact.GetICEMessageTypeCodeFromMessageType(poMessage.MessageType, Me.menICEMessageVersion)

                If lstrMsgTypeCode = String.Empty Then
                    If goSwitchTrace.TraceVerbose = True Then
                        Trace.WriteLine("ICEImpactSocketConnection::OnSendMessage " & Me.GetDescription() & " Attempted to send invalid message type.", "T4Connection")
                    End If
                    Return False
                End If

                Dim lstream As New MemoryStream()
                Dim lbinWriter As New BinaryWriter(lstream)

                ' Only the first character of the code is written, as one byte for an ASCII
                ' character.
                lbinWriter.Write(lstrMsgTypeCode(0))

                ' The size field is a signed 16-bit value, so bodies longer than 32767 bytes do
                ' not fit.
                Dim lui16MessageSize As Int16 = poMessage.Bytes.Length

                ' BinaryWriter writes little-endian, so the size is swapped to network order. A
                ' 300-byte body (0x012C) goes out as bytes 01 2C.
                If BitConverter.IsLittleEndian = True Then
                    lui16MessageSize = IPAddress.HostToNetworkOrder(lui16MessageSize)
                End If

                ' The wire layout is a 1-byte type, then a 2-byte big-endian size, then the body.
                ' The size excludes those 3 header bytes.
                lbinWriter.Write(lui16MessageSize)
                ''message
                lbinWriter.Write(poMessage.Bytes)

                Return Me.OnSendMessageImp(lstream.ToArray())

            Catch ex As Exception
                Me.StandardDisconnectOnError("ICEImpactSocketConnection::OnSendMessage", "Error", ex)
            End Try

            ' Reached only after an exception has disconnected the connection.
            Return False
        End Function

        ''' <summary>
        ''' Cuts one message out of the read stream (ICEImpactFraming.ReadICEImpactMessage) and
        ''' hands it on decoded as the type its code names in this link's ICE message version.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                Dim lenMsgType As MessageType
                Dim lbData() As Byte = Nothing
                If Not ICEImpactFraming.ReadICEImpactMessage(Me.moReadStream, Me.menICEMessageVersion, lenMsgType, lbData) Then Return False
                Me.ProcessMessage(CShort(lenMsgType), CShort(Me.menICEMessageVersion), lbData)
                Return True
            Catch ex As Exception
                Me.StandardDisconnectOnError("ICEImpactSocketConnection::ProcessBufferImp", "Error", ex)
                Return False
            End Try
        End Function

    End Class

    ''' ----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The ICE Impact SSL Socket Connection connects to, or accepts connections from,
    ''' a server (or some other ICE Impact Server) using SSL.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class ICEImpactSSLConnection
        Inherits BaseSSLConnection

        Private menICEMessageVersion As ICEImpact.MessageVersion
        Public Property ICEMessageVersion As ICEImpact.MessageVersion
            Get
                Return Me.menICEMessageVersion
            End Get
            Set(ByVal value As ICEImpact.MessageVersion)
                Me.menICEMessageVersion = value
            End Set
        End Property

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 100000, 100000)
            Me.Batching = Connection.BatchSetting.None
        End Sub

        ''' ------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Send a ICE Admin or Securities messages to the server using SSL.
        ''' </summary>
        ''' <param name="poMessage">ICE message to send</param>
        ''' ------------------------------------------------------------------------------------------
        Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
            Try
                ' The message type and version mapping is the same as in
                ' ICEImpactSocketConnection. An empty code means nothing is sent.
                Dim lstrMsgTypeCode As String = ICEImpact.GetICEMessageTypeCodeFromMessageType(poMessage.MessageType, Me.menICEMessageVersion)

                If lstrMsgTypeCode = String.Empty Then
                    If goSwitchTrace.TraceVerbose = True Then
                        Trace.WriteLine("ICEImpactSSLConnection::OnSendMessage " & Me.GetDescription() & " Attempted to send invalid message type.", "T4Connection")
                    End If
                    Return False
                End If

                Dim lstream As New MemoryStream()
                Dim lbinWriter As New BinaryWriter(lstream)

                ' Only the first character of the code is written.
                lbinWriter.Write(lstrMsgTypeCode(0))

                ' The size is signed 16-bit, so the limit is 32767 body bytes.
                Dim lui16MessageSize As Int16 = poMessage.Bytes.Length

                ' The size is converted to big-endian on little-endian hosts, because BinaryWriter
                ' writes little-endian.
                If BitConverter.IsLittleEndian = True Then
                    lui16MessageSize = IPAddress.HostToNetworkOrder(lui16MessageSize)
                End If

                lbinWriter.Write(lui16MessageSize)
                ''message
                lbinWriter.Write(poMessage.Bytes)

                Return Me.OnSendMessageImp(lstream.ToArray())

            Catch ex As Exception
                Me.StandardDisconnectOnError("ICEImpactSSLConnection::OnSendMessage", "Error", ex)
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Cuts one message out of the read stream (ICEImpactFraming.ReadICEImpactMessage) and
        ''' hands it on decoded as the type its code names in this link's ICE message version.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                Dim lenMsgType As MessageType
                Dim lbData() As Byte = Nothing
                If Not ICEImpactFraming.ReadICEImpactMessage(Me.moReadStream, Me.menICEMessageVersion, lenMsgType, lbData) Then Return False
                Me.ProcessMessage(CShort(lenMsgType), CShort(Me.menICEMessageVersion), lbData)
                Return True
            Catch ex As Exception
                Me.StandardDisconnectOnError("ICEImpactSSLConnection::ProcessBufferImp", "Error", ex)
                Return False
            End Try
        End Function

    End Class
#End Region


    ''' <summary>
    ''' Receive side of the ICE iMpact links: a 1-byte type code, a 2-byte big-endian body size
    ''' and the body, as OnSendMessage writes it.
    ''' </summary>
    Friend Module ICEImpactFraming

        ''' <summary>
        ''' Reads the message at the stream's position and moves past it; penType is the code's
        ''' MessageType for penVersion (ICEImpact.GetMessageTypeFromICEMessageTypeCode) and pbData
        ''' the body. Returns False, the position unchanged, while the message is not all buffered.
        ''' </summary>
        Friend Function ReadICEImpactMessage(ByVal poStream As MemoryStream, ByVal penVersion As ICEImpact.MessageVersion, ByRef penType As MessageType, ByRef pbData() As Byte) As Boolean
            If poStream.Position + 3 > poStream.Length Then Return False
            Dim llStart As Long = poStream.Position
            Dim loReader As New BinaryReader(poStream)
            Dim lstrMsgTypeCode As String = Chr(loReader.ReadByte())
            Dim liMessageSize As Integer = IPAddress.NetworkToHostOrder(loReader.ReadInt16()) And &HFFFF
            If poStream.Position + liMessageSize > poStream.Length Then
                poStream.Position = llStart
                Return False
            End If
            penType = ICEImpact.GetMessageTypeFromICEMessageTypeCode(lstrMsgTypeCode, penVersion)
            pbData = loReader.ReadBytes(liMessageSize)
            Return True
        End Function

    End Module

End Namespace
