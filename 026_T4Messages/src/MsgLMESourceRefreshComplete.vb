''' <summary>
''' Signals a completed refresh by carrying one UInt32, LastSeqNum, as the whole payload in both
''' directions. Code 203 identifies it, and the XML form puts it as an attribute beside an optional
''' SeqNum.
''' </summary>
<CLSCompliant(False), _
 LMESource.LMESourceMessageType(203, MessageType.LMESourceRefreshComplete)> _
Public Class MsgLMESourceRefreshComplete
   Inherits MsgLMESource
   ''' <summary>
   ''' LastSeqNum is the only field of this message, and any value from 0 to UInt32.MaxValue
   ''' round-trips. Unlike the inherited SeqNum, it is always written to XML, even when it is zero.
   ''' </summary>
   Public LastSeqNum As UInt32

   Public Sub New
      MyBase.New(MessageType.LMESourceRefreshComplete, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceRefreshComplete, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' There is nothing to initialize, because the only field is a value type and starts at 0.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)
      WriteLMEUInt32(LastSeqNum, oWriter)
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         LastSeqNum = ReadLMEUInt32(oReader)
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

      XMLUtil.SaveAttribute(oRoot, "LastSeqNum", Me.LastSeqNum)

      Return oRoot.OuterXml
   End Function
End Class
