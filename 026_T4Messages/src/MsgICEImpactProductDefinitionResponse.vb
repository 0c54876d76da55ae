' Defines the product-definition response as a fixed-order binary record of market, contract,
' price, quantity, option and product details, followed by a variable-length block of dynamic
' fields. BuildMessageBytes always writes the full layout. ParseMessageBytes reads a common
' prefix, then adds each later block only when the payload is long enough, so shorter payloads
' still parse. BuildMessageXML renders the current field values as attributes of one element.
' ParseMessageBytes calls InitMessageData first so DynamicFields is a fresh instance before the
' stream is read, and build and XML both need DynamicFields to be set.
Imports System.IO
Imports System.Xml
Imports T4.Serialization

''' <summary>
''' Inherits RequestSeqID, RequestMarketType and NumOfMarkets from the response base; the first two
''' open the wire record and the third is filled from NumOfMarketsObsolete.
''' </summary>
Public Class MsgICEImpactProductDefinitionResponse
  Inherits MsgICEImpactResponseMessageBase

#Region " Class Data "
  ''' <summary>
  ''' Held as Int32 but carried on the wire as a 16-bit value; parse copies it into the inherited
  ''' NumOfMarkets.
  ''' </summary>
  Public NumOfMarketsObsolete As Int32
  Public MarketID As Int32
  Public ContractSymbol As String
  Public TradingStatus As String
  Public OrderPriceDenominator As String
  Public IncrementPrice As Int32
  Public IncrementQty As Int32
  Public LotSize As Int32
  Public MarketDesc As String
  Public MaturityYear As Int16
  Public MaturityMonth As Int16
  Public MaturityDay As Int16
  Public IsSpread As Boolean
  Public IsCrackSpread As Boolean
  Public PrimaryMarketID As Int32
  Public SecondaryMarketID As Int32
  Public IsOptions As Boolean
  Public OptionType As String
  Public StrikePrice As Int64
  Public SecondStrike As Int64
  Public DealPriceDenominator As String
  Public MinQty As Int32
  Public UnitQuantity As Int32
  Public Currency As String
  Public MinStrikePrice As Int64
  Public MaxStrikePrice As Int64
  Public IncrementStrikePrice As Int32
  Public NumDecimalsStrikePrice As String
  Public MinOptionsPrice As Int64
  Public MaxOptionsPrice As Int64
  Public IncrementOptionsPrice As Int32
  Public NumDecimalsOptionsPrice As String
  Public TickValue As Int64
  Public AllowOptions As Boolean
  Public ClearedAlias As String
  Public AllowImplied As Boolean
  Public OptionsExpirationYear As Int16
  Public OptionsExpirationMonth As Int16
  Public OptionsExpirationDay As Int16
  Public MinPrice As Int64
  Public MaxPrice As Int64
  ''' <summary>
  ''' Legacy 16-bit ID from the fixed block; parse copies it into ProductID, and OldHubID and
  ''' OldStripID feed HubID and StripID the same way.
  ''' </summary>
  Public OldProductID As Int16
  Public ProductName As String
  Public OldHubID As Int16
  Public HubAlias As String
  Public OldStripID As Int16
  Public StripName As String
  ''' <summary>
  ''' Build writes this one-character field, but parse reads that byte and discards it, so a parsed
  ''' message never fills it.
  ''' </summary>
  Public ReservedField1 As String
  Public IsSerialOptionsSupported As String
  Public IsTradable As String
  Public SettlePriceDenominator As String
  Public MICCode As String
  Public UnitQtyDenominator As String
  Public SecuritySubType As Int16
  Public HedgeOnly As String
  Public ExchangeSilo As String
  Public OffExchangeIncrementQtyDenominator As String
  Public OffExchangeIncrementQty As Int32
  Public OffExchangeIncrementPrice As Int32
  Public OffExchangeIncrementOptionPrice As Int32
  ''' <summary>
  ''' Starts from OldProductID during parse and is replaced by the 32-bit wire value only for
  ''' payloads of at least 558 bytes; HubID and StripID follow the same rule.
  ''' </summary>
  Public ProductID As Int32
  Public HubID As Int32
  Public StripID As Int32
  Public UnderlyingISIN As String
  ''' <summary>
  ''' Variable-length tail after the fixed record; InitMessageData replaces it with a new instance,
  ''' build writes it last, and parse reads it only for payloads longer than 572 bytes.
  ''' </summary>
  Public DynamicFields As ICEProductDefinitionDynamicFields
#End Region

#Region " Constructors "
  Public Sub New()
    MyBase.New(MessageType.ICEImpactProductDefinitionResponse, MessageCategory.Misc)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ICEImpactProductDefinitionResponse, MessageCategory.Misc, piMessageVersion, pbData)
  End Sub
#End Region

#Region " Initialization "
  ''' <summary>
  ''' Replaces DynamicFields with an empty instance, so dynamic fields from an earlier parse are not
  ''' carried over into the next one.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    DynamicFields = New ICEProductDefinitionDynamicFields()
  End Sub
#End Region

#Region " Build / Parse messages "
  ''' <summary>
  ''' Writes every field in the same order and widths that ParseMessageBytes reads them, so a change
  ''' to one method must be mirrored in the other; each string's second argument is its fixed width.
  ''' Unlike parse, it writes every optional block, so a message built here always carries the long
  ''' layout.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim mem As New MemoryStream()
    Dim writer As New BinaryWriter(mem)

    EncodeIntegerValue(RequestSeqID, writer)
    EncodeShortValue(RequestMarketType, writer)
    ' CShort raises an OverflowException when the count is outside the Int16 range, for example
    ' 40000.
    EncodeShortValue(CShort(NumOfMarketsObsolete), writer)
    EncodeIntegerValue(MarketID, writer)
    EncodeStringValue(ContractSymbol, 35, writer)
    EncodeStringValue(TradingStatus, 1, writer)
    EncodeStringValue(OrderPriceDenominator, 1, writer)
    EncodeIntegerValue(IncrementPrice, writer)
    EncodeIntegerValue(IncrementQty, writer)
    EncodeIntegerValue(LotSize, writer)
    EncodeStringValue(MarketDesc, 120, writer)
    EncodeShortValue(MaturityYear, writer)
    EncodeShortValue(MaturityMonth, writer)
    EncodeShortValue(MaturityDay, writer)
    EncodeBooleanValue(IsSpread, writer) 'Added in Version 3.5 So maybe must be added at the End of the byte stream ?
    EncodeBooleanValue(IsCrackSpread, writer)  'Added in Version 3.5 So maybe must be added at the End of the byte stream ?
    EncodeIntegerValue(PrimaryMarketID, writer) 'Added in Version 3.5 So maybe must be added at the End of the byte stream ?
    EncodeIntegerValue(SecondaryMarketID, writer) 'Added in Version 3.5 So maybe must be added at the End of the byte stream ?
    EncodeBooleanValue(IsOptions, writer)
    EncodeStringValue(OptionType, 1, writer)
    EncodeLongValue(StrikePrice, writer)
    EncodeLongValue(SecondStrike, writer)
    EncodeStringValue(DealPriceDenominator, 1, writer)
    EncodeIntegerValue(MinQty, writer)
    EncodeIntegerValue(UnitQuantity, writer)
    EncodeStringValue(Currency, 20, writer)
    EncodeLongValue(MinStrikePrice, writer)
    EncodeLongValue(MaxStrikePrice, writer)
    EncodeIntegerValue(IncrementStrikePrice, writer)
    EncodeStringValue(NumDecimalsStrikePrice, 1, writer)
    EncodeLongValue(MinOptionsPrice, writer)
    EncodeLongValue(MaxOptionsPrice, writer)
    EncodeIntegerValue(IncrementOptionsPrice, writer)
    EncodeStringValue(NumDecimalsOptionsPrice, 1, writer)
    EncodeLongValue(TickValue, writer)
    EncodeBooleanValue(AllowOptions, writer)
    EncodeStringValue(ClearedAlias, 15, writer)
    EncodeBooleanValue(AllowImplied, writer)
    EncodeShortValue(OptionsExpirationYear, writer)
    EncodeShortValue(OptionsExpirationMonth, writer)
    EncodeShortValue(OptionsExpirationDay, writer)
    EncodeLongValue(MinPrice, writer)
    EncodeLongValue(MaxPrice, writer)
    ' The 16-bit legacy IDs are written here in the fixed block, and the 32-bit ProductID, HubID
    ' and StripID are written again near the end, so both copies are sent.
    EncodeShortValue(OldProductID, writer)
    EncodeStringValue(ProductName, 62, writer)
    EncodeShortValue(OldHubID, writer)
    EncodeStringValue(HubAlias, 80, writer)
    EncodeShortValue(OldStripID, writer)
    EncodeStringValue(StripName, 39, writer)
    ' From here on, each string that may be Nothing becomes an empty string before encoding. Parse
    ' fills these fields only when the payload is long enough, and never fills ReservedField1, so
    ' a parsed message can reach this point with them unset.
    EncodeStringValue(If(ReservedField1 Is Nothing, "", ReservedField1), 1, writer)
    EncodeStringValue(If(IsSerialOptionsSupported Is Nothing, "", IsSerialOptionsSupported), 1, writer) 'This might not be used
    EncodeStringValue(If(IsTradable Is Nothing, "", IsTradable), 1, writer)
    ' SettlePriceDenominator, MICCode and UnitQtyDenominator form the block that parse reads only
    ' when the payload is at least 529 bytes.
    EncodeStringValue(If(SettlePriceDenominator Is Nothing, "", SettlePriceDenominator), 1, writer)
    EncodeStringValue(If(MICCode Is Nothing, "", MICCode), 4, writer)
    EncodeStringValue(If(UnitQtyDenominator Is Nothing, "", UnitQtyDenominator), 1, writer)
    ' Start of the block that ParseMessageBytes reads only for payloads of at least 558 bytes,
    ' ending with the 32-bit IDs.
    EncodeShortValue(SecuritySubType, writer)
    EncodeStringValue(If(HedgeOnly Is Nothing, "", HedgeOnly), 1, writer)
    EncodeStringValue(If(ExchangeSilo Is Nothing, "", ExchangeSilo), 1, writer)
    EncodeStringValue(If(OffExchangeIncrementQtyDenominator Is Nothing, "", OffExchangeIncrementQtyDenominator), 1, writer)
    EncodeIntegerValue(OffExchangeIncrementQty, writer)
    EncodeIntegerValue(OffExchangeIncrementPrice, writer)
    EncodeIntegerValue(OffExchangeIncrementOptionPrice, writer)
    EncodeIntegerValue(ProductID, writer)
    EncodeIntegerValue(HubID, writer)
    EncodeIntegerValue(StripID, writer)
    ' Parse reads this back only from payloads of at least 570 bytes.
    EncodeStringValue(If(UnderlyingISIN Is Nothing, "", UnderlyingISIN), 12, writer)

    'Add to output bytes any variable length fields in this message (i.e. any fields after this one may not line up due to length changes
    DynamicFields.WriteToStream(writer)
    Return mem.ToArray()
  End Function

  ''' <summary>
  ''' Reads fields in build order; each ReadICE call advances the reader past that field. Each later
  ''' block is chosen by the total pbData.Length, not by how much is left in the stream. The
  ''' thresholds 529, 558 and 570 equal the offsets where the settle block, the sub-type and ID
  ''' block, and the ISIN end, if ints take 4 bytes, shorts 2, longs 8, booleans 1 and each string
  ''' its stated width. Example: a 560-byte payload reads the first two optional blocks, leaves
  ''' UnderlyingISIN unset and skips the dynamic fields.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    ' Must run before reading so DynamicFields is a fresh instance; fields in blocks the payload
    ' lacks keep the values this leaves.
    InitMessageData()

    Using reader As New BinaryReader(New MemoryStream(pbData))
      RequestSeqID = ReadICEIntegerValue(reader)
      RequestMarketType = ReadICEShortValue(reader)
      NumOfMarketsObsolete = ReadICEShortValue(reader)
      ' The inherited count is filled from the 16-bit wire value, since the record carries no
      ' wider count.
      NumOfMarkets = NumOfMarketsObsolete
      MarketID = ReadICEIntegerValue(reader)
      ContractSymbol = ReadICEStringValue(reader, 35)
      TradingStatus = ReadICEStringValue(reader, 1)
      OrderPriceDenominator = ReadICEStringValue(reader, 1)
      IncrementPrice = ReadICEIntegerValue(reader)
      IncrementQty = ReadICEIntegerValue(reader)
      LotSize = ReadICEIntegerValue(reader)
      MarketDesc = ReadICEStringValue(reader, 120)
      MaturityYear = ReadICEShortValue(reader)
      MaturityMonth = ReadICEShortValue(reader)
      MaturityDay = ReadICEShortValue(reader)
      IsSpread = ReadICEBooleanValue(reader) 'Added in Version 3.5 So maybe must be added at the End of the byte stream ?
      IsCrackSpread = ReadICEBooleanValue(reader) 'Added in Version 3.5 So maybe must be added at the End of the byte stream ?
      PrimaryMarketID = ReadICEIntegerValue(reader) 'Added in Version 3.5 So maybe must be added at the End of the byte stream ?
      SecondaryMarketID = ReadICEIntegerValue(reader) 'Added in Version 3.5 So maybe must be added at the End of the byte stream ?
      IsOptions = ReadICEBooleanValue(reader)
      OptionType = ReadICEStringValue(reader, 1)
      StrikePrice = ReadICELongValue(reader)
      SecondStrike = ReadICELongValue(reader)
      DealPriceDenominator = ReadICEStringValue(reader, 1)
      MinQty = ReadICEIntegerValue(reader)
      UnitQuantity = ReadICEIntegerValue(reader)
      Currency = ReadICEStringValue(reader, 20)
      MinStrikePrice = ReadICELongValue(reader)
      MaxStrikePrice = ReadICELongValue(reader)
      IncrementStrikePrice = ReadICEIntegerValue(reader)
      NumDecimalsStrikePrice = ReadICEStringValue(reader, 1)
      MinOptionsPrice = ReadICELongValue(reader)
      MaxOptionsPrice = ReadICELongValue(reader)
      IncrementOptionsPrice = ReadICEIntegerValue(reader)
      NumDecimalsOptionsPrice = ReadICEStringValue(reader, 1)
      TickValue = ReadICELongValue(reader)
      AllowOptions = ReadICEBooleanValue(reader)
      ClearedAlias = ReadICEStringValue(reader, 15)
      AllowImplied = ReadICEBooleanValue(reader)
      OptionsExpirationYear = ReadICEShortValue(reader)
      OptionsExpirationMonth = ReadICEShortValue(reader)
      OptionsExpirationDay = ReadICEShortValue(reader)
      MinPrice = ReadICELongValue(reader)
      MaxPrice = ReadICELongValue(reader)
      OldProductID = ReadICEShortValue(reader)
      ' ProductID, HubID and StripID default to the 16-bit IDs here and are overwritten with
      ' 32-bit values only in the 558-byte block below. For example, a 540-byte payload leaves
      ' ProductID equal to OldProductID.
      ProductID = OldProductID
      ProductName = ReadICEStringValue(reader, 62)
      OldHubID = ReadICEShortValue(reader)
      HubID = OldHubID
      HubAlias = ReadICEStringValue(reader, 80)
      OldStripID = ReadICEShortValue(reader)
      StripID = OldStripID
      StripName = ReadICEStringValue(reader, 39)
      ' Consumes the one-byte ReservedField1 position without storing it, which keeps the reader
      ' aligned for IsSerialOptionsSupported and the fields after it.
      ReadICEByteValue(reader)
      IsSerialOptionsSupported = ReadICEStringValue(reader, 1)
      IsTradable = ReadICEStringValue(reader, 1)
      ' When this block is skipped the reader does not advance, but every later test needs a
      ' longer payload, so nothing further is read from a misaligned position.
      If pbData.Length >= 529 Then
        SettlePriceDenominator = ReadICEStringValue(reader, 1)
        MICCode = ReadICEStringValue(reader, 4)
        UnitQtyDenominator = ReadICEStringValue(reader, 1)
      Else
        ' Payloads shorter than 529 bytes carry no settle denominator, so the deal price
        ' denominator stands in. MICCode and UnitQtyDenominator stay at their init values.
        SettlePriceDenominator = DealPriceDenominator
      End If

      If pbData.Length >= 558 Then
        SecuritySubType = ReadICEShortValue(reader)
        HedgeOnly = ReadICEStringValue(reader, 1)
        ExchangeSilo = ReadICEStringValue(reader, 1)
        OffExchangeIncrementQtyDenominator = ReadICEStringValue(reader, 1)
        OffExchangeIncrementQty = ReadICEIntegerValue(reader)
        OffExchangeIncrementPrice = ReadICEIntegerValue(reader)
        OffExchangeIncrementOptionPrice = ReadICEIntegerValue(reader)
        ProductID = ReadICEIntegerValue(reader)
        HubID = ReadICEIntegerValue(reader)
        StripID = ReadICEIntegerValue(reader)
      End If
      If pbData.Length >= 570 Then
        UnderlyingISIN = ReadICEStringValue(reader, 12) 'This might not be used
      End If

      ' The test is strictly greater than 572, so a payload of 571 or 572 bytes keeps the empty
      ' DynamicFields created by InitMessageData.
      If pbData.Length > 572 Then
        DynamicFields.ParseStream(reader)
      End If
    End Using

  End Sub

  ''' <summary>
  ''' Builds a single element named after MessageType, with one attribute per field taken from
  ''' current values. Strings go in unchanged and most numbers go through ToString. DynamicFields
  ''' then adds its own content to the same node, and only the element's OuterXml is returned, not
  ''' the whole document.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim objDoc As New XmlDocument()
    Dim objNode As XmlNode = objDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    objDoc.AppendChild(objNode)

    XMLUtil.SaveAttribute(objNode, NameOf(RequestSeqID), RequestSeqID.ToString()) '1
    XMLUtil.SaveAttribute(objNode, NameOf(RequestMarketType), RequestMarketType.ToString()) '2
    XMLUtil.SaveAttribute(objNode, NameOf(NumOfMarketsObsolete), NumOfMarketsObsolete.ToString()) '3
    XMLUtil.SaveAttribute(objNode, NameOf(MarketID), MarketID.ToString()) '4
    XMLUtil.SaveAttribute(objNode, NameOf(ContractSymbol), ContractSymbol) '5
    XMLUtil.SaveAttribute(objNode, NameOf(TradingStatus), TradingStatus) '6

    XMLUtil.SaveAttribute(objNode, NameOf(OrderPriceDenominator), OrderPriceDenominator) '7
    XMLUtil.SaveAttribute(objNode, NameOf(IncrementPrice), IncrementPrice.ToString()) '8
    XMLUtil.SaveAttribute(objNode, NameOf(IncrementQty), IncrementQty.ToString()) '9
    XMLUtil.SaveAttribute(objNode, NameOf(LotSize), LotSize.ToString()) '10
    XMLUtil.SaveAttribute(objNode, NameOf(MarketDesc), MarketDesc) '11
    XMLUtil.SaveAttribute(objNode, NameOf(MaturityYear), MaturityYear.ToString()) '12
    XMLUtil.SaveAttribute(objNode, NameOf(MaturityMonth), MaturityMonth.ToString()) '13
    XMLUtil.SaveAttribute(objNode, NameOf(MaturityDay), MaturityDay.ToString()) '14
    XMLUtil.SaveAttribute(objNode, NameOf(IsSpread), IsSpread.ToString())
    XMLUtil.SaveAttribute(objNode, NameOf(IsCrackSpread), IsCrackSpread.ToString())
    XMLUtil.SaveAttribute(objNode, NameOf(PrimaryMarketID), PrimaryMarketID.ToString())
    XMLUtil.SaveAttribute(objNode, NameOf(SecondaryMarketID), SecondaryMarketID.ToString())
    XMLUtil.SaveAttribute(objNode, NameOf(IsOptions), IsOptions.ToString()) '15
    XMLUtil.SaveAttribute(objNode, NameOf(OptionType), OptionType) '16
    XMLUtil.SaveAttribute(objNode, NameOf(StrikePrice), StrikePrice.ToString()) '17
    XMLUtil.SaveAttribute(objNode, NameOf(SecondStrike), SecondStrike.ToString()) '18
    XMLUtil.SaveAttribute(objNode, NameOf(DealPriceDenominator), DealPriceDenominator) '19
    XMLUtil.SaveAttribute(objNode, NameOf(MinQty), MinQty.ToString()) '20
    XMLUtil.SaveAttribute(objNode, NameOf(UnitQuantity), UnitQuantity.ToString()) '21
    XMLUtil.SaveAttribute(objNode, NameOf(Currency), Currency) '22
    XMLUtil.SaveAttribute(objNode, NameOf(MinStrikePrice), MinStrikePrice.ToString()) '23
    XMLUtil.SaveAttribute(objNode, NameOf(MaxStrikePrice), MaxStrikePrice.ToString()) '24
    XMLUtil.SaveAttribute(objNode, NameOf(IncrementStrikePrice), IncrementStrikePrice.ToString()) '25
    XMLUtil.SaveAttribute(objNode, NameOf(NumDecimalsStrikePrice), NumDecimalsStrikePrice) '26
    XMLUtil.SaveAttribute(objNode, NameOf(MinOptionsPrice), MinOptionsPrice.ToString()) '27
    XMLUtil.SaveAttribute(objNode, NameOf(MaxOptionsPrice), MaxOptionsPrice.ToString()) '28
    XMLUtil.SaveAttribute(objNode, NameOf(IncrementOptionsPrice), IncrementOptionsPrice.ToString()) '29
    XMLUtil.SaveAttribute(objNode, NameOf(NumDecimalsOptionsPrice), NumDecimalsOptionsPrice) '30
    XMLUtil.SaveAttribute(objNode, NameOf(TickValue), TickValue.ToString()) '31
    XMLUtil.SaveAttribute(objNode, NameOf(AllowOptions), AllowOptions.ToString()) '32
    XMLUtil.SaveAttribute(objNode, NameOf(ClearedAlias), ClearedAlias) '33
    XMLUtil.SaveAttribute(objNode, NameOf(AllowImplied), AllowImplied.ToString()) '34
    XMLUtil.SaveAttribute(objNode, NameOf(OptionsExpirationYear), OptionsExpirationYear.ToString()) '35
    XMLUtil.SaveAttribute(objNode, NameOf(OptionsExpirationMonth), OptionsExpirationMonth.ToString()) '36
    XMLUtil.SaveAttribute(objNode, NameOf(OptionsExpirationDay), OptionsExpirationDay.ToString()) '37
    XMLUtil.SaveAttribute(objNode, NameOf(MinPrice), MinPrice.ToString()) '38
    XMLUtil.SaveAttribute(objNode, NameOf(MaxPrice), MaxPrice.ToString()) '39
    XMLUtil.SaveAttribute(objNode, NameOf(ProductID), OldProductID.ToString()) '40
    XMLUtil.SaveAttribute(objNode, NameOf(ProductName), ProductName) '41
    XMLUtil.SaveAttribute(objNode, NameOf(HubID), OldHubID.ToString()) '42
    XMLUtil.SaveAttribute(objNode, NameOf(HubAlias), HubAlias) '43
    XMLUtil.SaveAttribute(objNode, NameOf(StripID), OldStripID.ToString()) '44
    XMLUtil.SaveAttribute(objNode, NameOf(StripName), StripName) '45
    XMLUtil.SaveAttribute(objNode, NameOf(IsSerialOptionsSupported), IsSerialOptionsSupported) '46
    XMLUtil.SaveAttribute(objNode, NameOf(IsTradable), IsTradable) '47
    XMLUtil.SaveAttribute(objNode, NameOf(SettlePriceDenominator), SettlePriceDenominator)
    XMLUtil.SaveAttribute(objNode, NameOf(MICCode), MICCode)
    XMLUtil.SaveAttribute(objNode, NameOf(UnitQtyDenominator), UnitQtyDenominator)
    XMLUtil.SaveAttribute(objNode, NameOf(SecuritySubType), SecuritySubType)
    XMLUtil.SaveAttribute(objNode, NameOf(HedgeOnly), HedgeOnly)
    XMLUtil.SaveAttribute(objNode, NameOf(ExchangeSilo), ExchangeSilo)
    XMLUtil.SaveAttribute(objNode, NameOf(OffExchangeIncrementQtyDenominator), OffExchangeIncrementQtyDenominator)
    XMLUtil.SaveAttribute(objNode, NameOf(OffExchangeIncrementQty), OffExchangeIncrementQty)
    XMLUtil.SaveAttribute(objNode, NameOf(OffExchangeIncrementPrice), OffExchangeIncrementPrice)
    XMLUtil.SaveAttribute(objNode, NameOf(OffExchangeIncrementOptionPrice), OffExchangeIncrementOptionPrice)
    XMLUtil.SaveAttribute(objNode, NameOf(ProductID), ProductID)
    XMLUtil.SaveAttribute(objNode, NameOf(HubID), HubID)
    XMLUtil.SaveAttribute(objNode, NameOf(StripID), StripID)
    XMLUtil.SaveAttribute(objNode, NameOf(UnderlyingISIN), UnderlyingISIN)

    DynamicFields.AddMessageXML(objNode)

    Return objNode.OuterXml
  End Function
#End Region

End Class
