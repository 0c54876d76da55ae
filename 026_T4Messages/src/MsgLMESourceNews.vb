''' <summary>
''' Carries a news item made of a source code, message text, a timestamp string and a numeric ID.
''' These are packed as fixed-width strings of widths 2, 255 and 24, followed by a UInt32. The
''' builder and the parser use the same widths and order, so the bytes round-trip only while both
''' stay in step. BuildMessageXML puts the same four fields on an element named after the message
''' type.
''' </summary>
<CLSCompliant(False), _
 LMESource.LMESourceMessageType(360, MessageType.LMESourceNews)> _
Public Class MsgLMESourceNews
   Inherits MsgLMESource
   Public MDSource As String
   Public [Message] As String
   Public TimeStamp As String
   Public MessageID As UInt32

   Public Sub New
      MyBase.New(MessageType.LMESourceNews, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceNews, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
      ' Only MDSource gets an empty default here; Message and TimeStamp are left as they are.
      MDSource = ""
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)
      WriteLMEString(MDSource, 2, oWriter)
      WriteLMEString(Message, 255, oWriter)
      WriteLMEString(TimeStamp, 24, oWriter)
      WriteLMEUInt32(MessageID, oWriter)
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         MDSource = ReadLMEString(oReader, 2)
         Message = ReadLMEString(oReader, 255)
         TimeStamp = ReadLMEString(oReader, 24)
         MessageID = ReadLMEUInt32(oReader)
      End Using ' oReader
   End Sub

   Protected Overrides Function BuildMessageXML() As String
      Dim oDoc As New Xml.XmlDocument
      Dim oRoot As Xml.XmlNode

      oRoot = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
      oDoc.AppendChild(oRoot)

      ' A sequence number of 0 gives no SeqNum attribute, so only positive numbers show up in the
      ' XML.
      If me.SeqNum > 0 Then
         XMLUtil.SaveAttribute(oRoot, "SeqNum", Me.SeqNum.ToString)
      End If

      XMLUtil.SaveAttribute(oRoot, "MDSource", Me.MDSource)
      XMLUtil.SaveAttribute(oRoot, "Message", Me.Message)
      XMLUtil.SaveAttribute(oRoot, "TimeStamp", Me.TimeStamp)
      XMLUtil.SaveAttribute(oRoot, "MessageID", Me.MessageID)

      Return oRoot.OuterXml
   End Function
End Class
