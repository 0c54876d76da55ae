''' <summary>
''' Reports a change in an order book's trading state with the event time, the event type, the order
''' book, the new state name and three trade-halt byte codes. The layout is a width-2 source string,
''' an Int64 time, one byte, an Int64 order book, a width-32 state string, three bytes and a width-2
''' reserved tail. ParseMessageBytes reads the same sequence. The XML form copies all eight fields
''' but leaves out the reserved tail.
''' </summary>
<CLSCompliant(False), _
LMESource.LMESourceMessageType(310, MessageType.LMESourceSecurityStatus)> _
Public Class MsgLMESourceSecurityStatus
   Inherits MsgLMESource
   Public MDSource As String
   ''' <summary>
   ''' TimeOfEvent is a raw Int64, and no unit or epoch conversion is applied in either direction.
   ''' </summary>
   Public TimeOfEvent As Int64
   Public TypeOfStateEvent As Byte
   Public OrderbookID As Int64
   Public NewState As String
   Public TradeHaltEventType As Byte
   Public TradeHaltReason As Byte
   Public TradeHaltType As Byte

   Public Sub New
      MyBase.New(MessageType.LMESourceSecurityStatus, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceSecurityStatus, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' Both string fields get empty defaults, and the numeric and byte fields already start at 0.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
      MDSource = ""
      NewState = ""
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)
      WriteLMEString(MDSource, 2, oWriter)
      WriteLMEInt64(TimeOfEvent, oWriter)
      WriteLMEByte(TypeOfStateEvent, oWriter)
      WriteLMEInt64(OrderbookID, oWriter)
      WriteLMEString(NewState, 32, oWriter)
      WriteLMEByte(TradeHaltEventType, oWriter)
      WriteLMEByte(TradeHaltReason, oWriter)
      WriteLMEByte(TradeHaltType, oWriter)
      ' The tail has to stay last on both sides, because the parser reads it after TradeHaltType.
      WriteLMEString("", 2, oWriter) ' Skip over reserved bytes
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         MDSource = ReadLMEString(oReader, 2)
         TimeOfEvent = ReadLMEInt64(oReader)
         TypeOfStateEvent = ReadLMEByte(oReader)
         OrderbookID = ReadLMEInt64(oReader)
         NewState = ReadLMEString(oReader, 32)
         ' The three trade-halt codes are kept as raw bytes, in the same order as they are
         ' written: event type, reason, then halt type.
         TradeHaltEventType = ReadLMEByte(oReader)
         TradeHaltReason = ReadLMEByte(oReader)
         TradeHaltType = ReadLMEByte(oReader)
         ReadLMEString(oReader, 2) ' skip over reserved bytes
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
      XMLUtil.SaveAttribute(oRoot, "TimeOfEvent", Me.TimeOfEvent)
      XMLUtil.SaveAttribute(oRoot, "TypeOfStateEvent", Me.TypeOfStateEvent)
      XMLUtil.SaveAttribute(oRoot, "OrderbookID", Me.OrderbookID)
      XMLUtil.SaveAttribute(oRoot, "NewState", Me.NewState)
      XMLUtil.SaveAttribute(oRoot, "TradeHaltEventType", Me.TradeHaltEventType)
      XMLUtil.SaveAttribute(oRoot, "TradeHaltReason", Me.TradeHaltReason)
      XMLUtil.SaveAttribute(oRoot, "TradeHaltType", Me.TradeHaltType)

      Return oRoot.OuterXml
   End Function
End Class
