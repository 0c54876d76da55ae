' Converts an options product-definition response between binary and XML. The binary form starts
' with a request header: RequestSeqID, RequestMarketType and a short. Then come fixed-width
' market, option and contract fields, a counted list of block details, ISIN, a date, a tradability
' flag and finally a DynamicFields section. Both BuildMessageBytes and ParseMessageBytes walk the
' fields strictly in order, so the two must keep matching sequences. From TickValue on, the parser
' uses TryRead calls that each take a default value. ParseMessageBytes first calls
' InitMessageData, which supplies the empty collections and objects that the later steps fill.
' BuildMessageXML renders every field as an attribute and the block details as child elements.
Imports System.IO
Imports System.Xml
Public Class MsgICEImpactOptionsProductDefinitionResponse
    Inherits MsgICEImpactResponseMessageBase
    ''' <summary>
    ''' Bracketed numbers give the fixed character width used for the field in BuildMessageBytes and
    ''' ParseMessageBytes, for example 35 for ContractSymbol and 120 for MarketDesc.
    ''' </summary>
    Public MarketID As Integer '  [4]
    Public UnderlyingMarketID As Integer
    Public ContractSymbol As String '[35]
    Public TradingStatus As String '[1]
    Public OrderPriceDenominator As String
    Public IncrementQty As Integer '  [4]
    Public LotSize As Integer '4
    Public MarketDesc As String '[120]
    Public OptionType As String '[1]
    Public StrikePrice As Int64
    Public DealPriceDenominator As String '[1]
    Public MinQty As Integer '  [4]
    Public Currency As String '[20]
    Public NumDecimalsStrikePrice As String '[1]
    Public MinOptionsPrice As Int64
    Public MaxOptionsPrice As Int64
    Public IncrementPremiumPrice As Integer
    Public OptionsExpirationYear As Short
    Public OptionsExpirationMonth As Short
    Public OptionsExpirationDay As Short
    Public OptionsSettlementType As String '[1]
    Public OptionsExpirationType As String '[1]
    Public HedgeMarketID As Integer  '[4]
    Public ContractSymbolExtra As String '[35]
    Public SettlePriceDenominator As String '[1]
    Public UnitQtyDenominator As String '[1]
    Public TickValue As Int64
    Public FlexAllowed As String '[1]
    Public SettlementType As String '[1]
    Public IsBlockOnly As String  '[1]
    Public GTAllowed As String  '[1]
    Public CrossOrderSupported As String '[1]
    Public GuaranteedCrossSupported As String  '[1]
    Public UnitOfMeasure As String '[30]
    Public MiFIDRegulatedMarket As String '[1]
    Public TestMarketIndicator As String '[1]
    ''' <summary>
    ''' Serialized with a one-byte count, so BuildMessageBytes can write it only while it holds 255
    ''' entries or fewer; CByte raises an overflow error above that.
    ''' </summary>
    Public BlockDetails As List(Of IceBlockDetail)
    Public ISIN As String
    ''' <summary>
    ''' Nullable date. The parser falls back to Date.MinValue rather than Nothing.
    ''' </summary>
    Public ScreenLastTradeDate As Date?
    Public IsTradeble As String
    ''' <summary>
    ''' Written and read last in the binary form, after IsTradeble, by its own WriteToStream and
    ''' ParseStream methods.
    ''' </summary>
    Public DynamicFields As ICEProductDefinitionDynamicFields

    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionsProductDefinitionResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionsProductDefinitionResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ' BlockDetails and DynamicFields must exist before the other methods run.
        ' BuildMessageBytes iterates the list and calls WriteToStream, ParseMessageBytes adds to
        ' the list and calls ParseStream, and BuildMessageXML uses both.
        BlockDetails = New List(Of IceBlockDetail)
        ISIN = ""
        DynamicFields = New ICEProductDefinitionDynamicFields

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim bufferStream As New MemoryStream
        Dim writer As New BinaryWriter(bufferStream)
        EncodeIntegerValue(RequestSeqID, writer)
        EncodeShortValue(RequestMarketType, writer)
        ' A zero short fills the slot where ParseMessageBytes reads NumOfMarkets as a short. The
        ' real NumOfMarkets is written later as an integer, after OptionsExpirationType.
        EncodeShortValue(0, writer)
        EncodeIntegerValue(MarketID, writer)
        EncodeIntegerValue(UnderlyingMarketID, writer)
        EncodeStringValue(ContractSymbol, 35, writer)
        EncodeStringValue(TradingStatus, 1, writer)
        EncodeStringValue(OrderPriceDenominator, 1, writer)
        EncodeIntegerValue(IncrementQty, writer)
        EncodeIntegerValue(LotSize, writer)
        EncodeStringValue(MarketDesc, 120, writer)
        EncodeStringValue(OptionType, 1, writer)
        EncodeLongValue(StrikePrice, writer)
        EncodeStringValue(DealPriceDenominator, 1, writer)
        EncodeIntegerValue(MinQty, writer)
        EncodeStringValue(Currency, 20, writer)
        EncodeStringValue(NumDecimalsStrikePrice, 1, writer)
        'OptionsProductDefinition
        EncodeLongValue(MinOptionsPrice, writer)
        EncodeLongValue(MaxOptionsPrice, writer)
        EncodeIntegerValue(IncrementPremiumPrice, writer)
        EncodeShortValue(OptionsExpirationYear, writer)
        EncodeShortValue(OptionsExpirationMonth, writer)
        EncodeShortValue(OptionsExpirationDay, writer)
        EncodeStringValue(OptionsSettlementType, 1, writer)
        EncodeStringValue(OptionsExpirationType, 1, writer)
        ' Written here as a 4-byte integer. This is the value ParseMessageBytes keeps for
        ' NumOfMarkets, because its later integer read replaces the earlier short.
        EncodeIntegerValue(NumOfMarkets, writer)
        EncodeIntegerValue(HedgeMarketID, writer)
        EncodeStringValue(ContractSymbolExtra, 35, writer)
        ' From here to TestMarketIndicator, each string first passes through IfNull with an
        ' empty-string fallback before it is written at its fixed width.
        EncodeStringValue(IfNull(SettlePriceDenominator, ""), 1, writer)
        EncodeStringValue(IfNull(UnitQtyDenominator, ""), 1, writer)
        EncodeLongValue(TickValue, writer)
        EncodeStringValue(IfNull(FlexAllowed, ""), 1, writer)
        EncodeStringValue(IfNull(SettlementType, ""), 1, writer)
        EncodeStringValue(IfNull(IsBlockOnly, ""), 1, writer)
        EncodeStringValue(IfNull(GTAllowed, ""), 1, writer)
        EncodeStringValue(IfNull(CrossOrderSupported, ""), 1, writer)
        EncodeStringValue(IfNull(GuaranteedCrossSupported, ""), 1, writer)
        EncodeStringValue(IfNull(UnitOfMeasure, ""), 30, writer)
        EncodeStringValue(IfNull(MiFIDRegulatedMarket, ""), 1, writer)
        EncodeStringValue(IfNull(TestMarketIndicator, ""), 1, writer)
        ' The byte count lets the parser know how many entries follow. With an empty list a single
        ' 0 is written and no entries follow.
        EncodeByteValue(CByte(BlockDetails.Count), writer)
        For Each blockDetail In BlockDetails
            ' Each entry is prefixed with the constant byte 11. The parser reads this byte and
            ' discards it.
            EncodeByteValue(11, writer)
            EncodeStringValue(blockDetail.BlockType, 1, writer)
            EncodeStringValue(blockDetail.TradeType, 2, writer)
            EncodeLongValue(blockDetail.MinQty, writer)
        Next
        EncodeStringValue(ISIN, 12, writer)
        ' EncodeDateValue receives the nullable date as is.
        EncodeDateValue(ScreenLastTradeDate, writer)
        EncodeStringValue(IsTradeble, 1, writer)
        ' DynamicFields writes its own section at the very end, matching where ParseMessageBytes
        ' hands the reader to ParseStream.
        DynamicFields.WriteToStream(writer)
        Return bufferStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        ' Reinitializing first clears BlockDetails and DynamicFields. Without it, parsing into an
        ' object that already holds data would add new block details after the old ones.
        InitMessageData()
        Using reader As New BinaryReader(New MemoryStream(pbData))
            RequestSeqID = ReadICEIntegerValue(reader)
            RequestMarketType = ReadICEShortValue(reader)
            ' This short is overwritten by the integer NumOfMarkets read after
            ' OptionsExpirationType. Reading it still matters, because it keeps the reader aligned
            ' with the header written by BuildMessageBytes.
            NumOfMarkets = ReadICEShortValue(reader)

            MarketID = ReadICEIntegerValue(reader)
            UnderlyingMarketID = ReadICEIntegerValue(reader)
            ContractSymbol = ReadICEStringValue(reader, 35)
            TradingStatus = ReadICEStringValue(reader, 1)
            OrderPriceDenominator = ReadICEStringValue(reader, 1)
            IncrementQty = ReadICEIntegerValue(reader)
            LotSize = ReadICEIntegerValue(reader)
            MarketDesc = ReadICEStringValue(reader, 120)
            OptionType = ReadICEStringValue(reader, 1)
            StrikePrice = ReadICELongValue(reader)
            DealPriceDenominator = ReadICEStringValue(reader, 1)
            MinQty = ReadICEIntegerValue(reader)
            Currency = ReadICEStringValue(reader, 20)
            NumDecimalsStrikePrice = ReadICEStringValue(reader, 1)

            MinOptionsPrice = ReadICELongValue(reader)
            MaxOptionsPrice = ReadICELongValue(reader)
            IncrementPremiumPrice = ReadICEIntegerValue(reader)
            OptionsExpirationYear = ReadICEShortValue(reader)
            OptionsExpirationMonth = ReadICEShortValue(reader)
            OptionsExpirationDay = ReadICEShortValue(reader)
            OptionsSettlementType = ReadICEStringValue(reader, 1)
            OptionsExpirationType = ReadICEStringValue(reader, 1)
            NumOfMarkets = ReadICEIntegerValue(reader)
            HedgeMarketID = ReadICEIntegerValue(reader)
            ContractSymbolExtra = ReadICEStringValue(reader, 35)
            SettlePriceDenominator = ReadICEStringValue(reader, 1)
            UnitQtyDenominator = ReadICEStringValue(reader, 1)
            ' From TickValue onward every read is a TryRead variant. Each is given the value to
            ' use in place of the field: 0 for numbers, an empty string for text, Date.MinValue
            ' for the date.
            TickValue = TryReadICELongValue(reader, 0)
            FlexAllowed = TryReadICEStringValue(reader, 1, "")
            SettlementType = TryReadICEStringValue(reader, 1, "")
            IsBlockOnly = TryReadICEStringValue(reader, 1, "")
            GTAllowed = TryReadICEStringValue(reader, 1, "")
            CrossOrderSupported = TryReadICEStringValue(reader, 1, "")
            GuaranteedCrossSupported = TryReadICEStringValue(reader, 1, "")
            UnitOfMeasure = TryReadICEStringValue(reader, 30, "")
            MiFIDRegulatedMarket = TryReadICEStringValue(reader, 1, "")
            TestMarketIndicator = TryReadICEStringValue(reader, 1, "")
            ' The count comes from a single byte, so it ranges from 0 to 255. A fallback of 0
            ' skips the loop entirely.
            Dim blockDetailCount As Integer = TryReadICEByteValue(reader, 0)
            For i As Integer = 0 To blockDetailCount - 1
                ' Consumes the per-entry prefix byte that BuildMessageBytes writes before each
                ' entry. Dropping this read would shift every following field by one byte.
                TryReadICEByteValue(reader, 0)
                Dim blockDetail As New IceBlockDetail
                ' The entry is added before its fields are read. Because the list holds the same
                ' object, the assignments below still appear in BlockDetails.
                BlockDetails.Add(blockDetail)
                blockDetail.BlockType = TryReadICEStringValue(reader, 1, "")
                blockDetail.TradeType = TryReadICEStringValue(reader, 2, "")
                blockDetail.MinQty = TryReadICELongValue(reader, 0)
            Next
            ISIN = TryReadICEStringValue(reader, 12, "")
            ScreenLastTradeDate = TryReadICEDateValue(reader, Date.MinValue)
            IsTradeble = TryReadICEStringValue(reader, 1, "")
            ' Must stay the final read, since DynamicFields is written after IsTradeble and takes
            ' whatever follows in the stream.
            DynamicFields.ParseStream(reader)
        End Using
    End Sub


    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim msgNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(msgNode)

        XMLUtil.SaveAttribute(msgNode, "RequestSeqID", RequestSeqID)
        XMLUtil.SaveAttribute(msgNode, "RequestMarketType", RequestMarketType)
        ' NumOfMarkets is saved under the same attribute name again further down, after
        ' OptionsExpirationType. Both calls pass the same field value.
        XMLUtil.SaveAttribute(msgNode, "NumOfMarkets", NumOfMarkets)
        XMLUtil.SaveAttribute(msgNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(msgNode, "UnderlyingMarketID", UnderlyingMarketID)
        XMLUtil.SaveAttribute(msgNode, "ContractSymbol", ContractSymbol)
        XMLUtil.SaveAttribute(msgNode, "TradingStatus", TradingStatus)
        XMLUtil.SaveAttribute(msgNode, "OrderPriceDenominator", OrderPriceDenominator)
        XMLUtil.SaveAttribute(msgNode, "IncrementQty", IncrementQty)
        XMLUtil.SaveAttribute(msgNode, "LotSize", LotSize)
        XMLUtil.SaveAttribute(msgNode, "MarketDesc", MarketDesc)
        XMLUtil.SaveAttribute(msgNode, "OptionType", OptionType)
        XMLUtil.SaveAttribute(msgNode, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(msgNode, "DealPriceDenominator", DealPriceDenominator)
        XMLUtil.SaveAttribute(msgNode, "MinQty", MinQty)
        XMLUtil.SaveAttribute(msgNode, "Currency", Currency)
        XMLUtil.SaveAttribute(msgNode, "NumDecimalsStrikePrice", NumDecimalsStrikePrice)
        XMLUtil.SaveAttribute(msgNode, "MinOptionsPrice", MinOptionsPrice)
        XMLUtil.SaveAttribute(msgNode, "MaxOptionsPrice", MaxOptionsPrice)
        XMLUtil.SaveAttribute(msgNode, "IncrementPremiumPrice", IncrementPremiumPrice)
        XMLUtil.SaveAttribute(msgNode, "OptionsExpirationYear", OptionsExpirationYear)
        XMLUtil.SaveAttribute(msgNode, "OptionsExpirationMonth", OptionsExpirationMonth)
        XMLUtil.SaveAttribute(msgNode, "OptionsExpirationDay", OptionsExpirationDay)
        XMLUtil.SaveAttribute(msgNode, "OptionsSettlementType", OptionsSettlementType)
        XMLUtil.SaveAttribute(msgNode, "OptionsExpirationType", OptionsExpirationType)
        XMLUtil.SaveAttribute(msgNode, "NumOfMarkets", NumOfMarkets)
        XMLUtil.SaveAttribute(msgNode, "HedgeMarketID", HedgeMarketID)
        XMLUtil.SaveAttribute(msgNode, "ContractSymbolExtra", ContractSymbolExtra)
        XMLUtil.SaveAttribute(msgNode, "SettlePriceDenominator", SettlePriceDenominator)
        XMLUtil.SaveAttribute(msgNode, "UnitQtyDenominator", UnitQtyDenominator)
        XMLUtil.SaveAttribute(msgNode, "TickValue", TickValue)
        XMLUtil.SaveAttribute(msgNode, "FlexAllowed", FlexAllowed)
        XMLUtil.SaveAttribute(msgNode, "SettlementType", SettlementType)
        XMLUtil.SaveAttribute(msgNode, "IsBlockOnly", IsBlockOnly)
        XMLUtil.SaveAttribute(msgNode, "GTAllowed", GTAllowed)
        XMLUtil.SaveAttribute(msgNode, "CrossOrderSupported", CrossOrderSupported)
        XMLUtil.SaveAttribute(msgNode, "GuaranteedCrossSupported", GuaranteedCrossSupported)
        XMLUtil.SaveAttribute(msgNode, "UnitOfMeasure", UnitOfMeasure)
        XMLUtil.SaveAttribute(msgNode, "MiFIDRegulatedMarket", MiFIDRegulatedMarket)
        XMLUtil.SaveAttribute(msgNode, "TestMarketIndicator", TestMarketIndicator)
        ' The BlockDetails element is always created, even for an empty list. Each entry becomes
        ' its own BlockDetail child carrying three attributes.
        Dim blockDetailsNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "BlockDetails", "")
        msgNode.AppendChild(blockDetailsNode)
        For Each blockDetail In BlockDetails
            Dim blockDetailNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "BlockDetail", "")
            blockDetailsNode.AppendChild(blockDetailNode)
            XMLUtil.SaveAttribute(blockDetailNode, "BlockType", blockDetail.BlockType)
            XMLUtil.SaveAttribute(blockDetailNode, "TradeType", blockDetail.TradeType)
            XMLUtil.SaveAttribute(blockDetailNode, "MinQty", blockDetail.MinQty)
        Next
        XMLUtil.SaveAttribute(msgNode, "ISIN", ISIN)
        XMLUtil.SaveAttribute(msgNode, "ScreenLastTradeDate", ScreenLastTradeDate)
        XMLUtil.SaveAttribute(msgNode, "IsTradeble", IsTradeble)
        ' DynamicFields adds its own XML content to msgNode after the fixed attributes, so it
        ' appears in the returned OuterXml.
        DynamicFields.AddMessageXML(msgNode)
        Return msgNode.OuterXml
    End Function

End Class
