Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports T4.Messages

Namespace T4.Connections

#Region "LiffeXDP Socket Connections"

    ''' ----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The LiffeXDP Socket Connection connects to, or accepts connections from,
    ''' a server (or some other LiffeXDP Server).  
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class LiffeXDPSocketConnection
        Inherits BaseSocketConnection

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                       ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)

            Me.Batching = Connection.BatchSetting.None

        End Sub


        ''' ------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Send a Liffe XDP message that is prebuilt to LiffeXDP
        ''' </summary>
        ''' <param name="poMessage">The message to send.</param>
        ''' ------------------------------------------------------------------------------------------
        Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean

            Try
                ' The bytes are sent unchanged, so the message must already be a complete XDP
                ' packet.
                Return Me.OnSendMessageImp(poMessage.Bytes)
            Catch ex As Exception
                ' The connection disconnects on error. The function then returns False, the
                ' default for a Boolean function with no Return.
                Me.StandardDisconnectOnError("LiffeXDPSocketConnection::OnSendMessage", "Error", ex)
            End Try
        End Function

        ''' <summary>
        ''' Receive side. Each packet starts with the 16-byte XDP header, big-endian: Int16 length
        ''' (header included), Int16 packet type, ... The whole packet goes to the message its
        ''' packet type names (LiffeXDP.GetMessageTypeForPacketType), which parses the header too.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                If Me.moReadStream.Position + 16 > Me.moReadStream.Length Then Return False
                Dim llStart As Long = Me.moReadStream.Position
                Dim loReader As New IO.BinaryReader(Me.moReadStream)
                Dim liLength As Integer = System.Net.IPAddress.NetworkToHostOrder(loReader.ReadInt16()) And &HFFFF
                Dim liPacketType As Short = System.Net.IPAddress.NetworkToHostOrder(loReader.ReadInt16())
                ' A length shorter than the header means the framing is lost.
                If liLength < 16 Then Throw New IO.InvalidDataException("Packet length " & liLength & " is shorter than its header")
                If llStart + liLength > Me.moReadStream.Length Then
                    Me.moReadStream.Position = llStart
                    Return False
                End If
                Me.moReadStream.Position = llStart
                Dim lbPacket() As Byte = loReader.ReadBytes(liLength)
                Me.ProcessMessage(CShort(LiffeXDP.GetMessageTypeForPacketType(liPacketType)), 0, lbPacket)
                Return True
            Catch ex As Exception
                Me.StandardDisconnectOnError("LiffeXDPSocketConnection::ProcessBufferImp", "Error", ex)
                Return False
            End Try
        End Function


    End Class

#End Region


End Namespace
