' Written for the build: SSLConnection's sending half is absent from the part. It writes the frame
' that SSLConnection.ProcessBufferImp reads: Int32 sequence, Int16 message type, Int16 message
' version, Int32 payload size, the payload, and an Int32 checksum (CalcChecksum).
Imports System.IO

Namespace T4.Connections

  Partial Public Class SSLConnection

    Protected Overrides Function OnSendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
      If Me.ReadyForMessages Then
        Try
          Dim lbData() As Byte = poMessage.Bytes
          If lbData Is Nothing Then lbData = New Byte() {}
          Using loStream As New MemoryStream(lbData.Length + 16)
            Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)
            loWriter.Write(miSeqSend)
            loWriter.Write(CShort(poMessage.MessageType))
            loWriter.Write(poMessage.MessageVersion)
            loWriter.Write(lbData.Length)
            loWriter.Write(lbData)
            loWriter.Write(CalcChecksum(lbData))
            loWriter.Flush()
            miSeqSend += 1
            Return OnSendMessageImp(loStream.ToArray())
          End Using
        Catch ex As Exception
          StandardDisconnectOnError("SSLConnection::OnSendMessage", "Error", ex)
        End Try
      End If
      Return False
    End Function

  End Class

End Namespace
