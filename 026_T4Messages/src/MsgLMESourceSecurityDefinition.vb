''' <summary>
''' Describes a tradable instrument: its source, an action code, a parent ID, an order book ID,
''' names and codes, maturity, strike price and option flags. BuildMessageBytes writes seventeen
''' fields as fixed-width strings, bytes, UInt16 values and Int64 values. ParseMessageBytes reads
''' them in the same order, so adding or moving a field must be done in both. BuildMessageXML writes
''' every one of the seventeen fields as an attribute, so all three methods must list the same set.
''' </summary>
<CLSCompliant(False), _
LMESource.LMESourceMessageType(301, MessageType.LMESourceSecurityDefinition)> _
Public Class MsgLMESourceSecurityDefinition
   Inherits MsgLMESource
   Public MDSource As String
   Public Action As UInt16
   Public ParentInternalID As String
   Public OrderbookID As Int64
   ''' <summary>
   ''' IsEnabled, like IsCallOption and IsCombination below, is a raw byte and not a Boolean. It is
   ''' written and read unchanged, so any byte value round-trips.
   ''' </summary>
   Public IsEnabled As Byte
   Public ShortName As String
   Public SegmentID As String
   Public CurrencyID As String
   Public CFICode As String
   Public ContractType As Int64
   Public MaturityDate As String
   Public PromptType As UInt16
   Public StrikePrice As Int64
   Public OptionExerciseStyle As Byte
   Public PriceType As Byte
   Public IsCallOption As Byte
   Public IsCombination As Byte

   Public Sub New
      MyBase.New(MessageType.LMESourceSecurityDefinition, T4.Messages.MessageCategory.Misc)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.LMESourceSecurityDefinition, T4.Messages.MessageCategory.Misc, piMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' Every string field is set to empty, so none of them starts as Nothing. The numeric fields
   ''' already default to 0.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
      MDSource = ""
      ParentInternalID = ""
      ShortName = ""
      SegmentID = ""
      CurrencyID = ""
      CFICode = ""
      MaturityDate = ""
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer)
      WriteLMEString(MDSource, 2, oWriter)
      WriteLMEUInt16(Action, oWriter)
      WriteLMEString(ParentInternalID, 64, oWriter)
      WriteLMEInt64(OrderbookID, oWriter)
      WriteLMEByte(IsEnabled, oWriter)
      WriteLMEString(ShortName, 32, oWriter)
      WriteLMEString(SegmentID, 32, oWriter)
      WriteLMEString(CurrencyID, 3, oWriter)
      WriteLMEString(CFICode, 6, oWriter)
      ' The Me. prefix makes ContractType resolve to this instance's field and not to a type or
      ' other member of the same name. PriceType below is qualified the same way.
      WriteLMEInt64(Me.ContractType, oWriter)
      ' MaturityDate travels as a width-10 string, not a date value, so no date parsing or
      ' checking happens here.
      WriteLMEString(MaturityDate, 10, oWriter)
      WriteLMEUInt16(PromptType, oWriter)
      ' StrikePrice is an Int64 written as it is, with no scaling applied in this class.
      WriteLMEInt64(StrikePrice, oWriter)
      WriteLMEByte(OptionExerciseStyle, oWriter)
      WriteLMEByte(Me.PriceType, oWriter)
      WriteLMEByte(IsCallOption, oWriter)
      WriteLMEByte(IsCombination, oWriter)
      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using oReader As New IO.BinaryReader(New IO.MemoryStream(pbData))
         MDSource = ReadLMEString(oReader, 2)
         Action = ReadLMEUInt16(oReader)
         ParentInternalID = ReadLMEString(oReader, 64)
         OrderbookID = ReadLMEInt64(oReader)
         IsEnabled = ReadLMEByte(oReader)
         ShortName = ReadLMEString(oReader, 32)
         SegmentID = ReadLMEString(oReader, 32)
         CurrencyID = ReadLMEString(oReader, 3)
         ' The string widths on read must equal those on write, which are 2, 64, 32, 32, 3, 6 and
         ' 10 for the string fields in this order.
         CFICode = ReadLMEString(oReader, 6)
         Me.ContractType = ReadLMEInt64(oReader)
         MaturityDate = ReadLMEString(oReader, 10)
         PromptType = ReadLMEUInt16(oReader)
         StrikePrice = ReadLMEInt64(oReader)
         OptionExerciseStyle = ReadLMEByte(oReader)
         Me.PriceType = ReadLMEByte(oReader)
         IsCallOption = ReadLMEByte(oReader)
         IsCombination = ReadLMEByte(oReader)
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
      XMLUtil.SaveAttribute(oRoot, "ParentInternalID", Me.ParentInternalID)
      XMLUtil.SaveAttribute(oRoot, "OrderbookID", Me.OrderbookID)
      XMLUtil.SaveAttribute(oRoot, "IsEnabled", Me.IsEnabled)
      XMLUtil.SaveAttribute(oRoot, "ShortName", Me.ShortName)
      XMLUtil.SaveAttribute(oRoot, "SegmentID", Me.SegmentID)
      XMLUtil.SaveAttribute(oRoot, "CurrencyID", Me.CurrencyID)
      XMLUtil.SaveAttribute(oRoot, "CFICode", Me.CFICode)
      XMLUtil.SaveAttribute(oRoot, "ContractType", Me.ContractType)
      XMLUtil.SaveAttribute(oRoot, "MaturityDate", Me.MaturityDate)
      XMLUtil.SaveAttribute(oRoot, "PromptType", Me.PromptType)
      XMLUtil.SaveAttribute(oRoot, "StrikePrice", Me.StrikePrice)
      XMLUtil.SaveAttribute(oRoot, "OptionExerciseStyle", Me.OptionExerciseStyle)
      XMLUtil.SaveAttribute(oRoot, "PriceType", Me.PriceType)
      XMLUtil.SaveAttribute(oRoot, "IsCallOption", Me.IsCallOption)
      XMLUtil.SaveAttribute(oRoot, "IsCombination", Me.IsCombination)

      Return oRoot.OuterXml
   End Function
End Class
