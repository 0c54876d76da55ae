''' <summary>
''' Defines a strike price table by ID and name, with an action code, an entry count, a start offset
''' and an increment. The payload is a width-2 source string, a UInt16 action, an Int64 ID, a
''' width-48 name, one count byte and two Int64 values, written and parsed in that order. All seven
''' fields are copied to the XML.
''' </summary>
<CLSCompliant(False), _
LMESource.LMESourceMessageType(303, MessageType.LMESourceStrikePriceTableDefinition)> _
Public Class MsgLMESourceStrikePriceTableDefinition
   Inherits MsgLMESource
   Public MDSource As String
   Public Action As UInt16
   Public StrikePriceTableID As Int64
   Public Name As String
   ''' <summary>
   ''' NoEntries is a single byte, so the count ranges from 0 to 255. The payload does not carry the
   ''' entries themselves, only StartOffset and Increment.
   ''' </summary>
   Public NoEntries As Byte
   Public StartOffset As Int64
   ''' <summary>
   ''' Increment, like StartOffset, is a raw Int64 with no scaling applied here.
   ''' </summary>
   Public Increment As Int64

   Public Sub New
      MyBase.New(MessageType.LMESourceStrikePriceTableDefinition, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceStrikePriceTableDefinition, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' MDSource and Name are the only string fields, and both start empty.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
      MDSource = ""
      Name = ""
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)
      WriteLMEString(MDSource, 2, oWriter)
      WriteLMEUInt16(Action, oWriter)
      WriteLMEInt64(StrikePriceTableID, oWriter)
      WriteLMEString(Name, 48, oWriter)
      WriteLMEByte(NoEntries, oWriter)
      WriteLMEInt64(StartOffset, oWriter)
      WriteLMEInt64(Increment, oWriter)
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         MDSource = ReadLMEString(oReader, 2)
         Action = ReadLMEUInt16(oReader)
         StrikePriceTableID = ReadLMEInt64(oReader)
         ' Width 48 must match the width the builder uses for Name, or every later field would be
         ' read from the wrong position.
         Name = ReadLMEString(oReader, 48)
         NoEntries = ReadLMEByte(oReader)
         StartOffset = ReadLMEInt64(oReader)
         Increment = ReadLMEInt64(oReader)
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

      XMLUtil.SaveAttribute(oRoot, "MDSource", Me.MDSource)
      XMLUtil.SaveAttribute(oRoot, "Action", Me.Action)
      XMLUtil.SaveAttribute(oRoot, "StrikePriceTableID", Me.StrikePriceTableID)
      XMLUtil.SaveAttribute(oRoot, "Name", Me.Name)
      XMLUtil.SaveAttribute(oRoot, "NoEntries", Me.NoEntries)
      XMLUtil.SaveAttribute(oRoot, "StartOffset", Me.StartOffset)
      XMLUtil.SaveAttribute(oRoot, "Increment", Me.Increment)

      Return oRoot.OuterXml
   End Function
End Class
