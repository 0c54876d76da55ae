''' <summary>
''' Carries a single UInt32, NewSeqNo, as its whole payload, writing and reading it with the
''' matching helper pair, and shows it as one XML attribute. Code 100 identifies it.
''' </summary>
<CLSCompliant(False), _
 LMESource.LMESourceMessageType(100, MessageType.LMESourceSequenceReset)> _
Public Class MsgLMESourceSequenceReset
   Inherits MsgLMESource
   ''' <summary>
   ''' NewSeqNo is separate from the inherited SeqNum. It is always in the payload and the XML, even
   ''' at 0, while SeqNum appears in the XML only when it is positive.
   ''' </summary>
   Public NewSeqNo As UInt32

   Public Sub New
      MyBase.New(MessageType.LMESourceSequenceReset, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceSequenceReset, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' No defaults are needed, because NewSeqNo starts at 0.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)
      WriteLMEUInt32(NewSeqNo, oWriter)
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         NewSeqNo = ReadLMEUInt32(oReader)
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

      XMLUtil.SaveAttribute(oRoot, "NewSeqNo", Me.NewSeqNo)

      Return oRoot.OuterXml
   End Function
End Class
