Imports System.Net.Sockets
Imports T4.Messages


Namespace T4.Connections

#Region "CFE PITCH Socket Connections"
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The CFEPITCH Spin Socket Connection connects to a CFE PITCH Spin server and sends
    ''' prebuilt PITCH messages.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class CFEPITCHSpinSocketConnection
        Inherits BaseSocketConnection

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                       ByVal pbUseReceiveQueue As Boolean)
            ' The two numeric arguments are passed to the base class unchanged and are the same
            ' for every non-SSL venue connection in this namespace except FIX.
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)

            Me.Batching = Connection.BatchSetting.None

        End Sub

        ''' ------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Send a prebuilt PITCH message to the server.
        ''' </summary>
        ''' <param name="poMessage">The message to send.</param>
        ''' ------------------------------------------------------------------------------------------
        Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean

            Try
                ' The bytes are sent as they are, with no framing added, so the message must
                ' already be a complete PITCH packet.
                Dim lpbyPacket() As Byte = poMessage.Bytes

                Return Me.OnSendMessageImp(lpbyPacket)
            Catch eConvert As InvalidCastException
                Tracing.ErrorTrace("CFEPITCHSpinSocketConnection.OnSendMessage(), [{0}], Message type {1} ({2}) failed to cast to MsgCFEPITCH. This connection can only send/recieve PITCH messages.", Me.GetDescription, poMessage.MessageType, poMessage.GetType)
                ' Either failure disconnects. The function then returns False, the Visual Basic
                ' default for a Boolean function that has no Return.
                Me.StandardDisconnectOnError("CFEPITCHSpinSocketConnection.OnSendMessage()", "Error", eConvert)

            Catch ex As Exception
                Me.StandardDisconnectOnError("CFEPITCHSpinSocketConnection.OnSendMessage()", "Error", ex)
            End Try
        End Function

        ''' <summary>
        ''' Receive side. A sequenced unit is an 8-byte header (UInt16 length with the header, count,
        ''' unit, UInt32 sequence), then count messages, each a length byte (itself and the type
        ''' included), a type byte and its body, as MsgCFEPITCHSpinOutgoingMessage writes them. Each
        ''' is handed on as the message its type code names (CFEPITCH).
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                If Me.moReadStream.Position + 8 > Me.moReadStream.Length Then Return False
                Dim llStart As Long = Me.moReadStream.Position
                Dim loReader As New IO.BinaryReader(Me.moReadStream)
                Dim liUnitLength As Integer = loReader.ReadUInt16()
                ' A length shorter than the header means the framing is lost.
                If liUnitLength < 8 Then Throw New IO.InvalidDataException("Packet length " & liUnitLength & " is shorter than its header")
                If llStart + liUnitLength > Me.moReadStream.Length Then
                    Me.moReadStream.Position = llStart
                    Return False
                End If
                Dim liCount As Integer = loReader.ReadByte()
                loReader.ReadByte() 'unit
                loReader.ReadUInt32() 'sequence

                For liMsg As Integer = 1 To liCount
                    Dim liLength As Integer = loReader.ReadByte()
                    Dim liTypeCode As Integer = loReader.ReadByte()
                    Dim lbData() As Byte = loReader.ReadBytes(liLength - 2)
                    Dim lenMsgType As MessageType? = CFEPITCH.GetMessageTypeFromPITCHMessageTypeCode(liTypeCode)
                    If lenMsgType.HasValue Then
                        Me.ProcessMessage(CShort(lenMsgType.Value), 0, lbData)
                    Else
                        Tracing.ErrorTrace("CFEPITCHSpinSocketConnection.ProcessBufferImp(), [{0}], Unrecognised PITCH message type {1}", Me.GetDescription, liTypeCode)
                    End If
                Next

                Me.moReadStream.Position = llStart + liUnitLength
                Return True
            Catch ex As Exception
                Me.StandardDisconnectOnError("CFEPITCHSpinSocketConnection.ProcessBufferImp()", "Error", ex)
                Return False
            End Try
        End Function


    End Class

#End Region


End Namespace
