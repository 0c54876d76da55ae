''' <summary>
''' Encodes and decodes a logon reply whose only data is a one-byte session status followed by a
''' reserved field of width 3, and renders it as XML. BuildMessageBytes and ParseMessageBytes walk
''' the same fields in the same order, so a change to one must be matched in the other. The
''' attribute pairs code 102 with this message type.
''' </summary>
<CLSCompliant(False),
 LMESource.LMESourceMessageType(102, MessageType.LMESourceLogonResponse)>
Public Class MsgLMESourceLogonResponse
   Inherits MsgLMESource

   Public SessionStatus As Byte

   Public Sub New
      MyBase.New(MessageType.LMESourceLogonResponse, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceLogonResponse, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)
      WriteLMEByte(SessionStatus, oWriter)
      WriteLMEString("", 3, oWriter)
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         SessionStatus = ReadLMEByte(oReader)
         ' The reserved field is read only to move the reader past it. Its content is discarded,
         ' which mirrors the empty string the builder writes there.
         ReadLMEString(oReader, 3)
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

      XMLUtil.SaveAttribute(oRoot, "SessionStatus", Me.SessionStatus)

      Return oRoot.OuterXml
   End Function
End Class
