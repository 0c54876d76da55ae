''' <summary>
''' Wraps a feed message for retransmission. This class has no type-code attribute of its own;
''' the inner message's code is looked up from its MessageType.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgLMESourceRetransmissionMessageWrapper
   Inherits MsgLMESource
   Public Message As MsgLMESource

   Public Sub New
      MyBase.New(MessageType.LMESourceRetransmissionMessageWrapper, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceRetransmissionMessageWrapper, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)

      ' The length counts the 16-byte group header. When a message is present, it also counts
      ' that message's body and its 4-byte message header. Example: a 20-byte body gives 20 + 4
      ' + 16 = 40.
      Dim lMessageLength As UInt16 = 0
      Dim lMessageBytes() As Byte = {}

      ' If this messageWrapper contains a non-nothing message
      If Not Me.Message Is Nothing Then
         lMessageBytes = Me.Message.Bytes
         ' The body length must fit in a UInt16.
         lMessageLength += CType(lMessageBytes.Length, UInt16)
         lMessageLength += 4 ' Size of message headers
      End If

      ' 16 bytes = 2 length + 1 count + 1, 4 and 8 reserved.
      lMessageLength += 16 ' Size of header of GR and GR data

      WriteLMEUInt16(lMessageLength, oWriter)
      ' The message count is written as 1, or as 0 when no message is present.
      WriteLMEByte(If(Me.Message Is Nothing, CByte(0), CByte(1)), oWriter)
      WriteLMEString("", 1, oWriter) ' Reserved for future use
      WriteLMEUInt32(0, oWriter) ' Reserved for future use
      WriteLMEUInt64(0, oWriter) ' Reserved for future use

      ' The per-message length includes its own 4-byte header (length and type code), so a
      ' 20-byte body is written as 24.
      If Not Me.Message Is Nothing Then
         WriteLMEUInt16(CType(lMessageBytes.Length + 4, UInt16), oWriter)
         WriteLMEUInt16(CType(LMESource.GetLMESourceMessageTypeCodeFromMessageType(Me.Message.MessageType), UInt16), oWriter)
      End If

      oWriter.Write(lMessageBytes)
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         ReadLMEUInt16(oReader) ' For to skip over Message Length

         Dim lNumMessages As Byte = ReadLMEByte(oReader)
         ReadLMEString(oReader, 1) ' Skip over reserved bytes
         ReadLMEUInt32(oReader) ' Skip over reserved bytes
         ReadLMEUInt64(oReader) ' Skip over reserved bytes

         ' A zero count leaves Message as it was.
         If lNumMessages = 0 Then
            Exit Sub
         End If

         For i As Integer = 0 To lNumMessages - 1
            ' Read data from message headers
            Dim lMsgDataLength As UInt16 = ReadLMEUInt16(oReader)
            Dim lMsgTypeCode As UInt16 = ReadLMEUInt16(oReader)

            ' Get MessageType corresponding to message type code
            Dim lMsgData() As Byte = oReader.ReadBytes(lMsgDataLength - 4)
            Dim lMsgType As MessageType? = LMESource.GetMessageTypeFromLMESourceMessageTypeCode(lMsgTypeCode)

            ' Create the message with the messagetype and populate with message data
            Me.Message = CType(T4.Messages.Message.GetMessageFromMessageType(lMsgType.Value, 0, lMsgData), MsgLMESource)
         Next
      End Using
   End Sub

   Protected Overrides Function BuildMessageXML() As String
      Dim oDoc As New Xml.XmlDocument
      Dim oRoot As Xml.XmlNode

      oRoot = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
      oDoc.AppendChild(oRoot)

      If Me.SeqNum > 0 Then
         XMLUtil.SaveAttribute(oRoot, "SeqNum", Me.SeqNum.ToString)
      End If

      If Not Me.Message Is Nothing Then
         ' The inner message's XML becomes the content of the wrapper element, so it appears
         ' nested under it.
         oRoot.InnerXml = Me.Message.ToXML
      End If

      Return oRoot.OuterXml
   End Function
End Class
