''' <summary>
''' Asks for a range of messages on one channel to be resent, given by ChannelID with BeginSeqNum
''' and EndSeqNum. The layout is a UInt16 channel, a reserved width-2 string, then two UInt32
''' bounds, and ParseMessageBytes reads them back in that exact order. Code 201 ties this class to
''' its message type.
''' </summary>
<CLSCompliant(False), _
 LMESource.LMESourceMessageType(201, MessageType.LMESourceRetransmissionRequest)> _
Public Class MsgLMESourceRetransmissionRequest
    Inherits MsgLMESource
   Public ChannelID As UInt16
   Public BeginSeqNum As UInt32
   Public EndSeqNum As UInt32

   Public Sub New
      MyBase.New(MessageType.LMESourceRetransmissionRequest, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceRetransmissionRequest, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)
      WriteLMEUInt16(ChannelID, oWriter)
      ' Two spaces fill the reserved field on output. The parser discards whatever is there, so
      ' the filler never reaches a field.
      WriteLMEString("  ", 2, oWriter)
      WriteLMEUInt32(BeginSeqNum, oWriter)
      WriteLMEUInt32(EndSeqNum, oWriter)
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         ChannelID = ReadLMEUInt16(oReader)
         ReadLMEString(oReader, 2)
         BeginSeqNum = ReadLMEUInt32(oReader)
         EndSeqNum = ReadLMEUInt32(oReader)
      End Using ' oReader
   End Sub

   Protected Overrides Function BuildMessageXML() As String
      Dim oDoc As New Xml.XmlDocument
      Dim oRoot As Xml.XmlNode

      oRoot = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
      oDoc.AppendChild(oRoot)

      If me.SeqNum > 0 Then
         XMLUtil.SaveAttribute(oRoot, "SeqNum", Me.SeqNum.ToString)
      End If

      XMLUtil.SaveAttribute(oRoot, "ChannelID", Me.ChannelID)
      ' The begin and end bounds are written as separate attributes, in the same order as in the
      ' byte layout.
      XMLUtil.SaveAttribute(oRoot, "BeginSeqNum", Me.BeginSeqNum)
      XMLUtil.SaveAttribute(oRoot, "EndSeqNum", Me.EndSeqNum)

      Return oRoot.OuterXml
   End Function
End Class
