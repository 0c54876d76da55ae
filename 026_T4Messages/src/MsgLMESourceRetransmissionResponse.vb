''' <summary>
''' Answers a retransmission request with the channel, a one-byte status, and the begin and end
''' sequence numbers of the range. In the bytes, the status and a width-1 reserved field sit between
''' the UInt16 channel and the two UInt32 bounds. BuildMessageBytes and ParseMessageBytes use the
''' same order and widths, and the attribute ties code 202 to this type.
''' </summary>
<CLSCompliant(False), _
 LMESource.LMESourceMessageType(202, MessageType.LMESourceRetransmissionResponse)> _
Public Class MsgLMESourceRetransmissionResponse
   Inherits MsgLMESource
   Public ChannelID As UInt16
   Public RetransStatus As Byte
   Public BeginSeqNum As UInt32
   Public EndSeqNum As UInt32

   Public Sub New
      MyBase.New(MessageType.LMESourceRetransmissionResponse, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceRetransmissionResponse, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)
      WriteLMEUInt16(ChannelID, oWriter)
      WriteLMEByte(RetransStatus, oWriter)
      ' A single space fills the reserved field, and the parser reads it only to step past it.
      WriteLMEString(" ", 1, oWriter)
      WriteLMEUInt32(BeginSeqNum, oWriter)
      WriteLMEUInt32(EndSeqNum, oWriter)
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         ChannelID = ReadLMEUInt16(oReader)
         ' The status byte is stored raw, and nothing in this class interprets its values.
         RetransStatus = ReadLMEByte(oReader)
         ReadLMEString(oReader, 1)
         BeginSeqNum = ReadLMEUInt32(oReader)
         EndSeqNum = ReadLMEUInt32(oReader)
      End Using ' oReader
   End Sub

   Protected Overrides Function BuildMessageXML() As String
      Dim oDoc As New Xml.XmlDocument
      Dim oRoot As Xml.XmlNode

      oRoot = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
      oDoc.AppendChild(oRoot)

      ' SeqNum is added only when it is positive, but every payload field is always written, zero
      ' values included.
      If me.SeqNum > 0 Then
         XMLUtil.SaveAttribute(oRoot, "SeqNum", Me.SeqNum.ToString)
      End If

      XMLUtil.SaveAttribute(oRoot, "ChannelID", Me.ChannelID)
      XMLUtil.SaveAttribute(oRoot, "RetransStatus", Me.RetransStatus)
      XMLUtil.SaveAttribute(oRoot, "BeginSeqNum", Me.BeginSeqNum)
      XMLUtil.SaveAttribute(oRoot, "EndSeqNum", Me.EndSeqNum)

      Return oRoot.OuterXml
   End Function
End Class
