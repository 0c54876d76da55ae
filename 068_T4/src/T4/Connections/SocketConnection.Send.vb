' Written for the build: SocketConnection's sending half is absent from the part. It writes the
' frame that SocketConnection.ProcessBufferImp reads: "8=T4|", Int64 sequence, Int16 message type,
' Int16 message version, Int32 data length, the data, and an Int32 checksum (CalcChecksum).
Imports System.IO

Namespace T4.Connections

  Partial Public Class SocketConnection

    Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean
      ' When not ready, nothing is sent and False is returned without disconnecting.
      If Me.ReadyForMessages Then
        Try
          Dim lbData() As Byte = poMessage.Bytes
          If lbData Is Nothing Then lbData = New Byte() {}
          Using loStream As New MemoryStream(lbData.Length + 32)
            Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)
            loWriter.Write(Me.mbBeginString)
            loWriter.Write(Me.mlSeqSend)
            loWriter.Write(CShort(poMessage.MessageType))
            loWriter.Write(poMessage.MessageVersion)
            loWriter.Write(lbData.Length)
            loWriter.Write(lbData)
            loWriter.Write(CalcChecksum(lbData))
            loWriter.Flush()
            Me.mlSeqSend += 1
            Return OnSendMessageImp(loStream.ToArray())
          End Using
        Catch ex As Exception
          Me.StandardDisconnectOnError("SocketConnection::OnSendMessage", "Error", ex)
        End Try
      End If
      Return False
    End Function

  End Class

End Namespace
