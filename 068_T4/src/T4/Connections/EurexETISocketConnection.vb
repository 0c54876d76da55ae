Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports T4.Messages

Namespace T4.Connections

#Region "EurexETI Socket Connections"

    ''' ----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The EurexETI Socket Connection connects to, or accepts connections from,
    ''' a server (or some other EurexETI Server).  
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class EurexETISocketConnection
        Inherits BaseSocketConnection

        ''' <summary>
        ''' A value of 1 selects the 8-byte header. Any other value, not only 5, selects the 16-byte
        ''' header.
        ''' </summary>
        Public ETIVersion As Short = 1 '1 or 5

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                       ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)

            Me.Batching = Connection.BatchSetting.None

        End Sub


        ''' ------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Send a message to the server.
        ''' </summary>
        ''' <param name="poMessage">The message to send.</param>
        ''' ------------------------------------------------------------------------------------------
        Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean

            ' When the connection is not ready, nothing is written and the function returns False.
            If Me.ReadyForMessages = True Then

                Try

                    Dim lstreamPacket As New MemoryStream()
                    Dim lbinWriter As New BinaryWriter(lstreamPacket)

                    'msgSize
                    'templateID
                    'transactionID (ETI5)
                    'padding (ETI5)

                    Dim lintTemplateID As UInt16 = Convert.ToUInt16(EurexETI.GetTemplateForMessageType(poMessage.MessageType))


                    ' BinaryWriter writes little-endian, so every header field goes out in
                    ' little-endian byte order.
                    Select Case Me.ETIVersion

                        Case 1

                            ' The length counts the 8-byte header: UInt32 length, UInt16 template
                            ' and UInt16 padding. For example, a 100-byte body gives 108.
                            lbinWriter.Write(Convert.ToUInt32(poMessage.Bytes.Length + 8))
                            lbinWriter.Write(lintTemplateID)

                            'padding
                            lbinWriter.Write(Convert.ToUInt16(0))

                        Case Else

                            ' The header is 4 + 2 + 8 + 2 = 16 bytes, so a 100-byte body gives
                            ' 116. The transaction id is always sent as zero.
                            lbinWriter.Write(Convert.ToUInt32(poMessage.Bytes.Length + 16))
                            lbinWriter.Write(lintTemplateID)

                            'transaction id
                            lbinWriter.Write(Convert.ToUInt64(0))

                            'padding
                            lbinWriter.Write(Convert.ToUInt16(0))

                    End Select

                    ''message
                    lbinWriter.Write(poMessage.Bytes)

                    ' Any exception below disconnects. The function returns False after a
                    ' disconnect and also when the connection is not ready.
                    Return Me.OnSendMessageImp(lstreamPacket.ToArray())

                Catch ex As Exception
                    Me.StandardDisconnectOnError("EurexETISocketConnection::OnSendMessage", "Error", ex)
                End Try
            End If

        End Function

        ''' <summary>
        ''' Receive side. A message from the exchange has the 8-byte header UInt32 length (header
        ''' included), UInt16 template id and 2 bytes padding, then the body the template's message
        ''' parses (EurexETI.GetMessageTypeForTemplate). The body layout follows ETIVersion: message
        ''' versions are numbered 1 and 2, then by release times ten (5 gives 50).
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                If Me.moReadStream.Position + 8 > Me.moReadStream.Length Then Return False
                Dim llStart As Long = Me.moReadStream.Position
                Dim lbinReader As New BinaryReader(Me.moReadStream)
                Dim liLength As Long = lbinReader.ReadUInt32()
                If llStart + liLength > Me.moReadStream.Length Then
                    Me.moReadStream.Position = llStart
                    Return False
                End If
                Dim lintTemplateID As Integer = lbinReader.ReadUInt16()
                lbinReader.ReadUInt16() 'padding
                Dim lbData() As Byte = lbinReader.ReadBytes(CInt(liLength - 8))

                Dim liMsgVer As Short = If(Me.ETIVersion > 2 AndAlso Me.ETIVersion < 10, CShort(Me.ETIVersion * 10), Me.ETIVersion)
                Me.ProcessMessage(CShort(EurexETI.GetMessageTypeForTemplate(lintTemplateID)), liMsgVer, lbData)
                Return True
            Catch ex As Exception
                Me.StandardDisconnectOnError("EurexETISocketConnection::ProcessBufferImp", "Error", ex)
                Return False
            End Try
        End Function

    End Class
#End Region


End Namespace
