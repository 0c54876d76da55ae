Imports System.IO
Imports System.Net.Sockets
Imports T4.Messages


Namespace T4.Connections

#Region "LMESource Socket Connections"
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The LMESource Socket Connection connects to an LMESource Server and sends sequenced,
    ''' timestamped LMESource messages and heartbeats.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class LMESourceSocketConnection
        Inherits BaseSocketConnection


        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                       ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)

            Me.Batching = Connection.BatchSetting.None

        End Sub

        ''' <summary>
        ''' This is the sequence number of the message the last time we sent it
        ''' </summary>
        Private miSendSeq As UInt32 = 0

        ''' <summary>
        ''' This is the last sequence number we read
        ''' </summary>
        Private miLastRecvSeqNum As Long = 0

        ''' <summary>
        ''' This is the sequence number we use in a heartbeat we send.
        ''' </summary>
        Dim miHeartbeatSeq As UInt32?

        ''' ------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Send a LMESource byte-array message to the server.  
        ''' </summary>
        ''' <param name="poMessage">The message to send.</param>
        ''' ------------------------------------------------------------------------------------------
        Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean

            Try
                'If heartbeat or timer, use a different message envelope
                If poMessage.MessageType = MessageType.TimerHeartbeat OrElse poMessage.MessageType = MessageType.ConnectionHeartbeat Then
                    ' The heartbeat is 16 bytes, all little-endian: 2-byte length (16), type 0,
                    ' pad, 4-byte sequence and 8-byte timestamp.
                    Using stream As New System.IO.MemoryStream(16)
                        Using writer As New System.IO.BinaryWriter(stream)
                            writer.Write(CType(16, UInt16)) 'len
                            writer.Write(CType(0, Byte)) 'hb
                            writer.Write(CType(0, Byte)) 'pad

                            Dim seqnum As UInt32 = 0 'heartbeat seq is 0.
                            If miHeartbeatSeq.HasValue Then
                                seqnum = miHeartbeatSeq.Value
                                miHeartbeatSeq += 1UI
                            End If
                            writer.Write(seqnum)
                            Trace.WriteLine("LMESourceSocketConnection.OnSendMessage(), Sending heartbeat SeqNum: " & seqnum.ToString(),"T4Connection")

                            Dim ldtNow As DateTime = HighResolutionDateTime.UtcNow
                            Dim ldtEpoch As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                            Dim ltsSinceEpoch As TimeSpan = ldtNow.Subtract(ldtEpoch)
                            ' The value is UTC nanoseconds since 1970, derived from a Double. Near
                            ' 1.7e18 ns a Double resolves only about 256 ns, so the low digits are
                            ' not exact.
                            Dim lUtcNanoseconds As ULong = CULng(ltsSinceEpoch.TotalMilliseconds * 1000000.0)

                            writer.Write(lUtcNanoseconds) 'timestamp
                        End Using

                        Return Me.OnSendMessageImp(stream.ToArray)
                    End Using
                Else
                    Dim pktData() As Byte = poMessage.Bytes

                    Using stream As New System.IO.MemoryStream(pktData.Length + 20)
                        Using writer As New System.IO.BinaryWriter(stream)
                            ' The outer header is 20 bytes: 2 length + 1 type + 1 pad + 4 sequence
                            ' + 8 timestamp + 2 inner length + 2 message type. A 50-byte body
                            ' gives 70, and the total must fit in a UInt16.
                            writer.Write(CType(pktData.Length + 20, UInt16)) 'len
                            writer.Write(CType(1, Byte)) 'not hb
                            writer.Write(CType(0, Byte)) 'pad

                            writer.Write(miSendSeq)
                            System.Diagnostics.Trace.WriteLine("LMESourceSocketConnection.OnSendMessage(), Sending message (" & poMessage.MessageType.ToString & ") with Seq: " & miSendSeq.ToString(), "T4Connection")
                            ' The sequence advances before the send, so a failed send still uses
                            ' up its number.
                            miSendSeq += CType(1, UInt32)

                            Dim ldtNow As DateTime = HighResolutionDateTime.UtcNow
                            Dim ldtEpoch As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                            Dim ltsSinceEpoch As TimeSpan = ldtNow.Subtract(ldtEpoch)
                            Dim lUtcNanoseconds As ULong = CULng(ltsSinceEpoch.TotalMilliseconds * 1000000.0)

                            writer.Write(lUtcNanoseconds) 'timestamp

                            ' The inner length counts its own 2 bytes and the 2-byte type. A
                            ' 50-byte body gives 54.
                            writer.Write(CType(pktData.Length + 4, UInt16)) '2 for length, 2 for message type

                            writer.Write(CType(LMESource.GetLMESourceMessageTypeCodeFromMessageType(poMessage.MessageType), UInt16)) 'message type
                            writer.Write(pktData, 0, pktData.Length)
                        End Using

                        Return Me.OnSendMessageImp(stream.ToArray)
                    End Using
                End If
            Catch ex As Exception
                Me.StandardDisconnectOnError("LMESourceSocketConnection::OnSendMessage", "Error", ex)
            End Try

        End Function

        ''' <summary>
        ''' Receive side, the envelope OnSendMessage writes: UInt16 packet length, message count
        ''' (0 is a heartbeat), pad, UInt32 sequence number, UInt64 timestamp; then each message as
        ''' UInt16 length (its 4 header bytes included), UInt16 LMESource type code and the body.
        ''' Messages carry the packet's sequence number onwards; a heartbeat is handed on as
        ''' MsgLMESourceHeartbeat with the packet's number.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                If Me.moReadStream.Position + 16 > Me.moReadStream.Length Then Return False
                Dim llStart As Long = Me.moReadStream.Position
                Dim loReader As New BinaryReader(Me.moReadStream)
                Dim liPacketLength As Integer = loReader.ReadUInt16()
                ' A length shorter than the header means the framing is lost.
                If liPacketLength < 16 Then Throw New IO.InvalidDataException("Packet length " & liPacketLength & " is shorter than its header")
                If llStart + liPacketLength > Me.moReadStream.Length Then
                    Me.moReadStream.Position = llStart
                    Return False
                End If
                Dim liCount As Integer = loReader.ReadByte()
                loReader.ReadByte() 'pad
                Dim liSeqNum As UInt32 = loReader.ReadUInt32()
                loReader.ReadUInt64() 'timestamp

                If liCount = 0 Then
                    Dim loHeartbeat As MsgLMESource = CType(Messages.Message.GetMessageFromMessageType(MessageType.ConnectionHeartbeat, 0, New Byte() {}), MsgLMESource)
                    loHeartbeat.SeqNum = liSeqNum
                    Me.ProcessMessage(loHeartbeat)
                End If

                For liMsg As Integer = 0 To liCount - 1
                    Dim liLength As Integer = loReader.ReadUInt16()
                    Dim liTypeCode As Integer = loReader.ReadUInt16()
                    Dim lbData() As Byte = loReader.ReadBytes(liLength - 4)
                    Dim lenMsgType As MessageType? = LMESource.GetMessageTypeFromLMESourceMessageTypeCode(liTypeCode)
                    Me.miLastRecvSeqNum = liSeqNum + liMsg
                    If lenMsgType.HasValue Then
                        Dim loMessage As MsgLMESource = CType(Messages.Message.GetMessageFromMessageType(lenMsgType.Value, 0, lbData), MsgLMESource)
                        loMessage.SeqNum = CUInt(Me.miLastRecvSeqNum)
                        Me.ProcessMessage(loMessage)
                    Else
                        Trace.WriteLine("LMESourceSocketConnection::ProcessBufferImp " & Me.GetDescription() & " Unrecognised LMESource message type: " & liTypeCode, "Error")
                    End If
                Next

                Me.moReadStream.Position = llStart + liPacketLength
                Return True
            Catch ex As Exception
                Me.StandardDisconnectOnError("LMESourceSocketConnection::ProcessBufferImp", "Error", ex)
                Return False
            End Try
        End Function


    End Class

#End Region


End Namespace
