' Written for the build: ConnectionLog.WriteItem is called but absent from the part. It writes one
' record per logged message to the current log file, opening the first file on demand and starting
' a new one when the size limit is reached. Record: Int64 time (UTC ticks), Int32 log type,
' Int16 message type, Int16 message version, Int32 length, then the (scrubbed) bytes.
Imports System.IO

Namespace T4.Connections

  Partial Public Class ConnectionLog

    Private Sub WriteItem(ByVal poItem As LogItem)
      Try
        If moFileStream Is Nothing OrElse (mlMaxFileSize > 0 AndAlso mlFileSize >= mlMaxFileSize) Then NewStream()
        If moFileStream Is Nothing Then Exit Sub

        Dim lbData() As Byte = If(poItem.Data, New Byte() {})
        Using loRecord As New MemoryStream(lbData.Length + 24)
          Dim loWriter As New BinaryWriter(loRecord)
          loWriter.Write(poItem.Time.Ticks)
          loWriter.Write(CInt(poItem.Type))
          loWriter.Write(CShort(poItem.Message.MessageType))
          loWriter.Write(poItem.Message.MessageVersion)
          loWriter.Write(lbData.Length)
          loWriter.Write(lbData)
          loWriter.Flush()
          moFileStream.Write(loRecord.GetBuffer(), 0, CInt(loRecord.Length))
          mlFileSize += loRecord.Length
        End Using
        mlLastTicks = poItem.Time.Ticks
      Catch ex As Exception
        Trace.WriteLine("ConnectionLog::WriteItem Error: " + ex.ToString(), "Error")
      End Try
    End Sub

  End Class

End Namespace
