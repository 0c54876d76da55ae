' Encodes, decodes and renders as XML three exchange messages: a futures strategy definition, a
' heartbeat, and a historical replay request. In each class, BuildMessageBytes and
' ParseMessageBytes must list the same fields in the same order and at the same widths.
' BuildMessageXML renders the current field values as an element named after MessageType. The
' parameterless constructors build outgoing messages, while the version-and-bytes constructors
' hand raw payloads to the base class. The strategy definition reads a stream with optional
' trailing fields and two leg groups; the heartbeat and replay messages read fixed offsets.
Imports System.IO

''' <summary>
''' Futures strategy definition whose fixed part is followed by optional trailing fields. Its legs
''' are split between a first group of up to 127 entries and an extended group that follows the
''' block details.
''' </summary>
Public Class MsgICEImpactFuturesStrategyDefinition
    Inherits MsgICEImpactStrategyDefinitionBase


#Region "Message properties block"

    ''' <summary>
    ''' One-character field that sits right after SecuritySubType on the wire; it is empty when a
    ''' parsed message ends before it.
    ''' </summary>
    Public IsBlockOnly As String
    Public NumOfMarketsObsolete As Integer
    ''' <summary>
    ''' Integer count of markets that replaces the short NumOfMarkets whenever a received message
    ''' carries it; see ParseMessageBytes.
    ''' </summary>
    Public NumOfMarketsNew As Integer
    ''' <summary>
    ''' Written as an 18-character field; Nothing is sent as an empty string.
    ''' </summary>
    Public StrategySymbol As String

#End Region

    ''' <summary>
    ''' Outgoing instance; fields are filled by the caller before the bytes are built.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactFuturesStrategyDefinition, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Incoming instance; the version and raw payload go to the base class, which is expected to
    ''' drive ParseMessageBytes.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.ICEImpactFuturesStrategyDefinition, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' Fixes the contract kind to Future for every instance of this definition.
    ''' </summary>
    Public Overrides ReadOnly Property ContractType As ContractType
        Get
            Return ContractType.Future
        End Get
    End Property

    ''' <summary>
    ''' Field order and widths here must mirror ParseMessageBytes exactly, because the reader has no
    ''' field tags and relies purely on position.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MS As New MemoryStream
        Dim BW As New BinaryWriter(MS)

        EncodeIntegerValue(RequestSeqID, BW)
        EncodeShortValue(RequestMarketType, BW)
        EncodeShortValue(NumOfMarkets, BW)
        EncodeIntegerValue(MarketID, BW)
        EncodeStringValue(ContractSymbol, 70, BW)
        EncodeStringValue(TradingStatus, 1, BW)
        EncodeStringValue(OrderPriceDenominator, 1, BW)
        EncodeIntegerValue(IncrementPrice, BW)
        EncodeIntegerValue(IncrementQty, BW)
        EncodeIntegerValue(MinQty, BW)
        ' The first leg group can hold at most 127 legs. With 200 legs, this writes 127, the loop
        ' below writes those 127 first, and the remaining 73 go into the extended group further
        ' down.
        EncodeByteValue(Math.Min(Legs.Count, 127), BW)

        ' Each first-group entry is length byte 1 + market 4 + ratio 2 + side 1 + strategy code 2
        ' + four 4-byte ratio parts 16, which totals 26. The parser seeks by that length from the
        ' entry start, so the length byte counts itself.
        For Each Leg As StrategyLeg In Legs
            ' Takes the same form as the 26-byte sum worked out above; if a field is added to this
            ' group, this value must grow with it.
            EncodeByteValue(26, BW)
            EncodeIntegerValue(Leg.LegMarketID, BW)
            EncodeShortValue(Leg.LegRatio, BW)
            EncodeStringValue(Leg.LegSide, 1, BW)
            EncodeShortValue(Leg.LegStrategyCode, BW)
            EncodeIntegerValue(Leg.LegRatioQtyNumerator, BW)
            EncodeIntegerValue(Leg.LegRatioQtyDenominator, BW)
            EncodeIntegerValue(Leg.LegRatioPriceNumerator, BW)
            EncodeIntegerValue(Leg.LegRatioPriceDenominator, BW)
        Next
        ' Everything from here on is read with the Try readers. An older or shorter message can
        ' therefore stop anywhere in this tail and still parse.
        EncodeShortValue(SecuritySubType, BW)
        EncodeStringValue(IsBlockOnly, 1, BW)
        EncodeIntegerValue(NumOfMarketsNew, BW)
        ' Nothing values are sent as empty strings so each fixed-width slot is still written.
        EncodeStringValue(IfNull(StrategySymbol, ""), 18, BW)
        EncodeStringValue(IfNull(GTAllowed, ""), 1, BW)
        EncodeIntegerValue(ReservedField, BW)
        EncodeStringValue(IfNull(MiFIDRegulatedMarket, ""), 1, BW)
        EncodeStringValue(IfNull(MarketDesc, ""), 120, BW)
        EncodeShortValue(MaturityYear, BW)
        EncodeShortValue(MaturityMonth, BW)
        EncodeShortValue(MaturityDay, BW)
        EncodeStringValue(IfNull(DealPriceDenominator, ""), 1, BW)
        EncodeIntegerValue(UnitQuantity, BW)
        EncodeStringValue(IfNull(NumDecimalsOptionsPrice, ""), 1, BW)
        EncodeStringValue(IfNull(AllowOptions, ""), 1, BW)
        EncodeStringValue(IfNull(ClearedAlias, ""), 15, BW)
        EncodeStringValue(IfNull(AllowsImplied, ""), 1, BW)
        EncodeLongValue(MinPrice, BW)
        EncodeLongValue(MaxPrice, BW)
        EncodeStringValue(IfNull(ProductName, ""), 62, BW)
        EncodeStringValue(IfNull(HubAlias, ""), 80, BW)
        EncodeStringValue(IfNull(StripName, ""), 39, BW)
        EncodeStringValue(IfNull(IsTradable, ""), 1, BW)
        EncodeStringValue(IfNull(SettlePriceDenominator, ""), 1, BW)
        EncodeStringValue(IfNull(MICCode, ""), 4, BW)
        EncodeStringValue(IfNull(UnitQtyDenominator, ""), 1, BW)
        EncodeStringValue(IfNull(HedgeOnly, ""), 1, BW)
        EncodeStringValue(IfNull(ExchangeSilo, ""), 1, BW)
        EncodeStringValue(IfNull(OffExchangeIncrementQtyDenominator, ""), 1, BW)
        EncodeIntegerValue(OffExchangeIncrementQty, BW)
        EncodeIntegerValue(OffExchangeIncrementPrice, BW)
        EncodeIntegerValue(OffExchangeIncrementOptionsPrice, BW)
        EncodeIntegerValue(ProductID, BW)
        EncodeIntegerValue(HubID, BW)
        EncodeIntegerValue(StripID, BW)

        EncodeStringValue(IfNull(UnderlyingISIN, ""), 12, BW)
        EncodeStringValue(IfNull(TestMarketIndicator, ""), 1, BW)
        ' Block detail count is a single byte; each entry is written with a leading length byte
        ' followed by fixed-width fields.
        EncodeByteValue(CByte(BlockDetails.Count), BW)

        For Each bd As IceBlockDetail In BlockDetails
            EncodeByteValue(11, BW)
            EncodeStringValue(bd.BlockType, 1, BW)
            EncodeStringValue(bd.TradeType, 2, BW)
            EncodeLongValue(bd.MinQty, BW)
        Next
        ' Count of legs beyond the first 127, written as a short because the parser reads this
        ' count with TryReadICEShortValue. For 200 legs this is 73; for 127 or fewer it is 0 and
        ' the loop below does nothing.
        EncodeShortValue(CByte(Math.Max(Legs.Count - 127, 0)), BW)
        ' Starts at index 127, so only legs that did not fit in the first group are written here;
        ' these entries add LegUnderlyingMarketID after LegMarketID.
        For i = 127 To Legs.Count - 1
            Dim Leg As StrategyLeg = Legs(i)
            ' The length comes from StrategyLeg rather than a literal; the parser seeks past each
            ' entry by this value measured from the entry start.
            EncodeByteValue(StrategyLeg.LegBodyLen, BW)
            EncodeIntegerValue(Leg.LegMarketID, BW)
            EncodeIntegerValue(Leg.LegUnderlyingMarketID, BW)
            EncodeShortValue(Leg.LegRatio, BW)
            EncodeStringValue(Leg.LegSide, 1, BW)
            EncodeShortValue(Leg.LegStrategyCode, BW)
            EncodeIntegerValue(Leg.LegRatioQtyNumerator, BW)
            EncodeIntegerValue(Leg.LegRatioQtyDenominator, BW)
            EncodeIntegerValue(Leg.LegRatioPriceNumerator, BW)
            EncodeIntegerValue(Leg.LegRatioPriceDenominator, BW)
        Next
        ' LegDealSupressed follows the extended legs, so it is only reachable after both leg
        ' groups have been consumed.
        EncodeStringValue(LegDealSupressed, 1, BW)
        ' Dynamic fields are written after every fixed field, and ParseStream is likewise called
        ' last; moving either call breaks the match between writer and reader.
        DynamicFields.WriteToStream(BW)
        Return MS.ToArray()
    End Function

    ''' <summary>
    ''' Reads fields in exactly the order BuildMessageBytes writes them. Legs and BlockDetails are
    ''' appended to rather than assigned, which is why InitMessageData runs first.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        InitMessageData()
        ' Disposing the reader also closes the MemoryStream that wraps the payload.
        Using BR As New BinaryReader(New MemoryStream(pbData))
            RequestSeqID = ReadICEIntegerValue(BR)
            RequestMarketType = ReadICEShortValue(BR)
            NumOfMarkets = ReadICEShortValue(BR)
            MarketID = ReadICEIntegerValue(BR)
            ContractSymbol = ReadICEStringValue(BR, 70)
            TradingStatus = ReadICEStringValue(BR, 1)
            OrderPriceDenominator = ReadICEStringValue(BR, 1)
            IncrementPrice = ReadICEIntegerValue(BR)
            IncrementQty = ReadICEIntegerValue(BR)
            MinQty = ReadICEIntegerValue(BR)
            ' The first-group leg count is a single byte, so at most 255 entries can be read,
            ' although the writer caps it at 127.
            Dim NumHeldGroups As Integer = ReadICEByteValue(BR)
            For I = 1 To NumHeldGroups
                ' The position is taken before the length byte because the stated length covers
                ' the whole entry, including that byte.
                Dim startPosition As Long = BR.BaseStream.Position
                Dim RepGrpBlkLen As Integer = ReadICEByteValue(BR)
                Dim Leg As StrategyLeg = New StrategyLeg()
                Leg.LegMarketID = ReadICEIntegerValue(BR)
                Leg.LegRatio = ReadICEShortValue(BR)
                Leg.LegSide = ReadICEStringValue(BR, 1)
                Leg.LegStrategyCode = ReadICEShortValue(BR)
                Leg.LegRatioQtyNumerator = ReadICEIntegerValue(BR)
                Leg.LegRatioQtyDenominator = ReadICEIntegerValue(BR)
                Leg.LegRatioPriceNumerator = ReadICEIntegerValue(BR)
                Leg.LegRatioPriceDenominator = ReadICEIntegerValue(BR)
                Legs.Add(Leg)
                ' Seeking to start plus length skips any bytes a sender appends beyond the nine
                ' fields read. With a length of 26 and a start of 100, the next entry begins at
                ' 126.
                BR.BaseStream.Seek((startPosition + RepGrpBlkLen), SeekOrigin.Begin)
            Next
            ' SecuritySubType is the last mandatory field; the Try readers below fall back to
            ' their defaults once the message runs out.
            SecuritySubType = ReadICEShortValue(BR)
            IsBlockOnly = TryReadICEStringValue(BR, 1, "")
            ' Defaults to the short count just read, so the assignment below leaves NumOfMarkets
            ' unchanged when this field is missing.
            NumOfMarketsNew = TryReadICEIntegerValue(BR, NumOfMarkets)
            ' NumOfMarkets is replaced by NumOfMarketsNew. If the message ends before that
            ' field, the short read earlier is kept.
            NumOfMarkets = NumOfMarketsNew
            StrategySymbol = TryReadICEStringValue(BR, 18, "")
            GTAllowed = TryReadICEStringValue(BR, 1, "")
            ReservedField = TryReadICEIntegerValue(BR, 0)
            MiFIDRegulatedMarket = TryReadICEStringValue(BR, 1, "")
            MarketDesc = TryReadICEStringValue(BR, 120, "")
            MaturityYear = TryReadICEShortValue(BR, 0)
            MaturityMonth = TryReadICEShortValue(BR, 0)
            MaturityDay = TryReadICEShortValue(BR, 0)
            DealPriceDenominator = TryReadICEStringValue(BR, 1, "")
            UnitQuantity = TryReadICEIntegerValue(BR, 0)
            NumDecimalsOptionsPrice = TryReadICEStringValue(BR, 1, "")
            AllowOptions = TryReadICEStringValue(BR, 1, "")
            ClearedAlias = TryReadICEStringValue(BR, 15, "")
            AllowsImplied = TryReadICEStringValue(BR, 1, "")
            MinPrice = TryReadICELongValue(BR, 0L)
            MaxPrice = TryReadICELongValue(BR, 0L)
            ProductName = TryReadICEStringValue(BR, 62, "")
            HubAlias = TryReadICEStringValue(BR, 80, "")
            StripName = TryReadICEStringValue(BR, 39, "")
            IsTradable = TryReadICEStringValue(BR, 1, "")
            SettlePriceDenominator = TryReadICEStringValue(BR, 1, "")
            MICCode = TryReadICEStringValue(BR, 4, "")
            UnitQtyDenominator = TryReadICEStringValue(BR, 1, "")
            HedgeOnly = TryReadICEStringValue(BR, 1, "")
            ExchangeSilo = TryReadICEStringValue(BR, 1, "")
            OffExchangeIncrementQtyDenominator = TryReadICEStringValue(BR, 1, "")
            OffExchangeIncrementQty = TryReadICEIntegerValue(BR, 0)
            OffExchangeIncrementPrice = TryReadICEIntegerValue(BR, 0)
            OffExchangeIncrementOptionsPrice = TryReadICEIntegerValue(BR, 0)
            ProductID = TryReadICEIntegerValue(BR, 0)
            HubID = TryReadICEIntegerValue(BR, 0)
            StripID = TryReadICEIntegerValue(BR, 0)
            UnderlyingISIN = TryReadICEStringValue(BR, 12, "")
            TestMarketIndicator = TryReadICEStringValue(BR, 1, "")
            ' The upper bound is evaluated once. A missing count byte gives 0, so no block details
            ' are read.
            For i = 0 To TryReadICEByteValue(BR, 0) - 1
                ' The length byte is consumed but not used to seek; the three fields are read at
                ' their fixed widths (1, 2 and 8 bytes).
                Dim BlkLen As Integer = TryReadICEByteValue(BR, 0)
                Dim bd As IceBlockDetail = New IceBlockDetail()
                BlockDetails.Add(bd)
                bd.BlockType = TryReadICEStringValue(BR, 1, "")
                bd.TradeType = TryReadICEStringValue(BR, 2, "")
                bd.MinQty = TryReadICELongValue(BR, 0L)
            Next
            ' The count is optional, but once it is present each entry is read with the strict
            ' readers, so a truncated entry fails instead of defaulting.
            For I = 1 To TryReadICEShortValue(BR, 0)
                Dim startPosition As Long = BR.BaseStream.Position
                ' Measured from startPosition as in the first group, which lets newer senders add
                ' trailing bytes to each extended leg.
                Dim RepGrpBlkLen As Integer = ReadICEByteValue(BR)
                Dim Leg As StrategyLeg = New StrategyLeg()
                Leg.LegMarketID = ReadICEIntegerValue(BR)
                Leg.LegUnderlyingMarketID = ReadICEIntegerValue(BR)
                Leg.LegRatio = ReadICEShortValue(BR)
                Leg.LegSide = ReadICEStringValue(BR, 1)
                Leg.LegStrategyCode = ReadICEShortValue(BR)
                Leg.LegRatioQtyNumerator = ReadICEIntegerValue(BR)
                Leg.LegRatioQtyDenominator = ReadICEIntegerValue(BR)
                Leg.LegRatioPriceNumerator = ReadICEIntegerValue(BR)
                Leg.LegRatioPriceDenominator = ReadICEIntegerValue(BR)
                Legs.Add(Leg)
                BR.BaseStream.Seek((startPosition + RepGrpBlkLen), SeekOrigin.Begin)
            Next
            ' Defaults to empty when the message ends after the legs.
            LegDealSupressed = TryReadICEStringValue(BR, 1, "")

            ' Consumes whatever follows the fixed fields, using the same layout that WriteToStream
            ' produces.
            DynamicFields.ParseStream(BR)
        End Using
    End Sub

    ''' <summary>
    ''' Produces a diagnostic XML view; the attribute set is not the same as the binary layout, so
    ''' this output should not be used to rebuild bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New Xml.XmlDocument()
        Dim root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(root)
        XMLUtil.SaveAttribute(root, "RequestSeqID", RequestSeqID.ToString())
        XMLUtil.SaveAttribute(root, "RequestMarketType", RequestMarketType.ToString())
        XMLUtil.SaveAttribute(root, "NumOfMarkets", NumOfMarkets.ToString())
        XMLUtil.SaveAttribute(root, "MarketID", MarketID.ToString())
        ' UnderlyingMarketID appears in XML only; the binary layout of this message never writes
        ' or reads it.
        XMLUtil.SaveAttribute(root, "UnderlyingMarketID", UnderlyingMarketID.ToString())
        XMLUtil.SaveAttribute(root, "ContractSymbol", ContractSymbol.ToString())
        XMLUtil.SaveAttribute(root, "TradingStatus", TradingStatus.ToString())
        XMLUtil.SaveAttribute(root, "OrderPriceDenominator", OrderPriceDenominator.ToString())
        XMLUtil.SaveAttribute(root, "IncrementPrice", IncrementPrice.ToString())
        XMLUtil.SaveAttribute(root, "IncrementQty", IncrementQty.ToString())
        XMLUtil.SaveAttribute(root, "MinQty", MinQty.ToString())
        ' SecuritySubType is saved here and saved again further down; the two calls pass the same
        ' value.
        XMLUtil.SaveAttribute(root, "SecuritySubType", SecuritySubType)
        For Each Leg As StrategyLeg In Legs
            Dim LegNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "StrategyLeg", "")
            root.AppendChild(LegNode)
            XMLUtil.SaveAttribute(LegNode, "LegMarketID", Leg.LegMarketID)
            XMLUtil.SaveAttribute(LegNode, "LegUnderlyingMarketID", Leg.LegUnderlyingMarketID)
            XMLUtil.SaveAttribute(LegNode, "LegRatio", Leg.LegRatio)
            XMLUtil.SaveAttribute(LegNode, "LegSide", Leg.LegSide)
            XMLUtil.SaveAttribute(LegNode, "LegStrategyCode", Leg.LegStrategyCode)
            XMLUtil.SaveAttribute(LegNode, "LegRatioQtyNumerator", Leg.LegRatioQtyNumerator)
            XMLUtil.SaveAttribute(LegNode, "LegRatioQtyDenominator", Leg.LegRatioQtyDenominator)
            XMLUtil.SaveAttribute(LegNode, "LegRatioPriceNumerator", Leg.LegRatioPriceNumerator)
            XMLUtil.SaveAttribute(LegNode, "LegRatioPriceDenominator", Leg.LegRatioPriceDenominator)
        Next

        ' HedgeLegs are rendered as child elements here but are not part of this message's binary
        ' encoding or parsing.
        For Each Leg As HedgeDefinition In HedgeLegs
            Dim LegNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "HedgeDefinition", "")
            root.AppendChild(LegNode)
            XMLUtil.SaveAttribute(LegNode, "HedgeMarketID", Leg.HedgeMarketID)
            XMLUtil.SaveAttribute(LegNode, "HedgeSecurityType", Leg.HedgeSecurityType)
            XMLUtil.SaveAttribute(LegNode, "HedgeSide", Leg.HedgeSide)
            XMLUtil.SaveAttribute(LegNode, "HedgePrice", Leg.HedgePrice)
            XMLUtil.SaveAttribute(LegNode, "HedgePriceDenominator", Leg.HedgePriceDenominator)
            XMLUtil.SaveAttribute(LegNode, "HedgeDelta", Leg.HedgeDelta)
        Next

        XMLUtil.SaveAttribute(root, "SecuritySubType", SecuritySubType)

        XMLUtil.SaveAttribute(root, "IsBlockOnly", IsBlockOnly)
        XMLUtil.SaveAttribute(root, "NumOfMarketsNew", NumOfMarketsNew)
        XMLUtil.SaveAttribute(root, "StrategySymbol", StrategySymbol)
        XMLUtil.SaveAttribute(root, "GTAllowed", GTAllowed)
        XMLUtil.SaveAttribute(root, "MiFIDRegulatedMarket", MiFIDRegulatedMarket)
        XMLUtil.SaveAttribute(root, "MarketDesc", MarketDesc)
        XMLUtil.SaveAttribute(root, "MaturityYear", MaturityYear)
        XMLUtil.SaveAttribute(root, "MaturityMonth", MaturityMonth)
        XMLUtil.SaveAttribute(root, "MaturityDay", MaturityDay)
        XMLUtil.SaveAttribute(root, "DealPriceDenominator", DealPriceDenominator)
        XMLUtil.SaveAttribute(root, "UnitQuantity", UnitQuantity)
        XMLUtil.SaveAttribute(root, "NumDecimalsOptionsPrice", NumDecimalsOptionsPrice)
        XMLUtil.SaveAttribute(root, "AllowOptions", AllowOptions)
        XMLUtil.SaveAttribute(root, "ClearedAlias", ClearedAlias)
        XMLUtil.SaveAttribute(root, "AllowsImplied", AllowsImplied)
        XMLUtil.SaveAttribute(root, "MinPrice", MinPrice)
        XMLUtil.SaveAttribute(root, "MaxPrice", MaxPrice)
        XMLUtil.SaveAttribute(root, "ProductName", ProductName)
        XMLUtil.SaveAttribute(root, "HubAlias", HubAlias)
        XMLUtil.SaveAttribute(root, "StripName", StripName)
        XMLUtil.SaveAttribute(root, "IsTradable", IsTradable)
        XMLUtil.SaveAttribute(root, "SettlePriceDenominator", SettlePriceDenominator)
        XMLUtil.SaveAttribute(root, "MICCode", MICCode)
        XMLUtil.SaveAttribute(root, "UnitQtyDenominator", UnitQtyDenominator)
        XMLUtil.SaveAttribute(root, "HedgeOnly", HedgeOnly)
        XMLUtil.SaveAttribute(root, "ExchangeSilo", ExchangeSilo)
        XMLUtil.SaveAttribute(root, "OffExchangeIncrementQtyDenominator", OffExchangeIncrementQtyDenominator)
        XMLUtil.SaveAttribute(root, "OffExchangeIncrementQty", OffExchangeIncrementQty)
        XMLUtil.SaveAttribute(root, "OffExchangeIncrementPrice", OffExchangeIncrementPrice)
        XMLUtil.SaveAttribute(root, "OffExchangeIncrementOptionsPrice", OffExchangeIncrementOptionsPrice)
        XMLUtil.SaveAttribute(root, "ProductID", ProductID)
        XMLUtil.SaveAttribute(root, "HubID", HubID)
        XMLUtil.SaveAttribute(root, "StripID", StripID)
        ' The attribute name differs from the field name; anything reading this XML must look for
        ' ISIN, not UnderlyingISIN.
        XMLUtil.SaveAttribute(root, "ISIN", UnderlyingISIN)
        XMLUtil.SaveAttribute(root, "TestMarketIndicator", TestMarketIndicator)

        ' The BlockDetails container is always emitted, even when it has no children, so consumers
        ' can rely on the element existing.
        Dim blocksNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "BlockDetails", "")
        root.AppendChild(blocksNode)

        For Each bd As IceBlockDetail In BlockDetails
            Dim blockNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "BlockDetail", "")
            blocksNode.AppendChild(blockNode)
            XMLUtil.SaveAttribute(blockNode, "BlockType", bd.BlockType)
            XMLUtil.SaveAttribute(blockNode, "TradeType", bd.TradeType)
            XMLUtil.SaveAttribute(blockNode, "MinQty", bd.MinQty)
        Next

        ' Only the root element is returned, so no XML declaration is included.
        Return root.OuterXml
    End Function
End Class

''' <summary>
''' Heartbeat message whose entire payload is the DateTime value.
''' </summary>
Public Class MsgICEImpactHeartbeat
    Inherits MsgICEImpactMessageBase


#Region "Message properties block"

    ''' <summary>
    ''' Carried as a raw Long; no date conversion happens in this class.
    ''' </summary>
    Public DateTime As Long

#End Region


    Public Sub New()
        MyBase.New(MessageType.ICEImpactHeartbeat, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.ICEImpactHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub


    ''' <summary>
    ''' Output is only the encoded DateTime, so the matching parser reads from offset 0 with nothing
    ''' after it.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MS As New MemoryStream
        Dim BW As New BinaryWriter(MS)
        EncodeLongValue(DateTime, BW)
        Return MS.ToArray()
    End Function

    ''' <summary>
    ''' Decodes directly from the array at offset 0 rather than through a stream, and ignores any
    ''' bytes after the value.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        DateTime = DecodeLongValue(pbData, 0)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New Xml.XmlDocument()
        Dim root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(root)
        XMLUtil.SaveAttribute(root, "DateTime", DateTime.ToString())
        Return root.OuterXml
    End Function
End Class

''' <summary>
''' Replay request whose fields sit at fixed byte offsets: RequestSeqID, a 15-character address,
''' port, session, and a start and end sequence number.
''' </summary>
Public Class MsgICEImpactHistoricalReplay
    Inherits MsgICEImpactRequestMessageBase


#Region "Message properties block"

    ''' <summary>
    ''' Fixed at 15 characters on the wire; the parser reads it from offset 4.
    ''' </summary>
    Public MulticastGroupAddr As String
    Public MulticastGroupPort As Short
    Public SessionID As Short
    Public StartSequenceNumber As Integer
    Public EndSequenceNumber As Integer

#End Region


    Public Sub New()
        MyBase.New(MessageType.ICEImpactHistoricalReplay, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.ICEImpactHistoricalReplay, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Base initialization runs first; the address is then set to an empty string so a fresh
    ''' instance does not hold Nothing for it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        MulticastGroupAddr = String.Empty
    End Sub


    ''' <summary>
    ''' The order and widths here fix the offsets used in ParseMessageBytes: integer 4, address 15,
    ''' two shorts of 2, and two integers of 4, for 31 bytes in total.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MS As New MemoryStream
        Dim BW As New BinaryWriter(MS)
        EncodeIntegerValue(RequestSeqID, BW)
        ' Any change to this width shifts every offset after it in ParseMessageBytes.
        EncodeStringValue(MulticastGroupAddr, 15, BW)
        EncodeShortValue(MulticastGroupPort, BW)
        EncodeShortValue(SessionID, BW)
        EncodeIntegerValue(StartSequenceNumber, BW)
        EncodeIntegerValue(EndSequenceNumber, BW)
        Return MS.ToArray()
    End Function

    ''' <summary>
    ''' The offsets are cumulative sums of the widths written above. For example, 4 + 15 = 19 for
    ''' the port, 19 + 2 = 21 for the session, 21 + 2 = 23 for the start, and 23 + 4 = 27 for the
    ''' end.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        RequestSeqID = DecodeIntegerValue(pbData, 0)
        MulticastGroupAddr = DecodeStringValue(pbData, 4, 15)
        MulticastGroupPort = DecodeShortValue(pbData, 19)
        SessionID = DecodeShortValue(pbData, 21)
        StartSequenceNumber = DecodeIntegerValue(pbData, 23)
        EndSequenceNumber = DecodeIntegerValue(pbData, 27)
    End Sub

    ''' <summary>
    ''' Mirrors the binary fields one-to-one as attributes on an element named after MessageType.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New Xml.XmlDocument()
        Dim root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(root)
        XMLUtil.SaveAttribute(root, "RequestSeqID", RequestSeqID)
        XMLUtil.SaveAttribute(root, "MulticastGroupAddr", MulticastGroupAddr)
        XMLUtil.SaveAttribute(root, "MulticastGroupPort", MulticastGroupPort)
        XMLUtil.SaveAttribute(root, "SessionID", SessionID)
        XMLUtil.SaveAttribute(root, "StartSequenceNumber", StartSequenceNumber)
        XMLUtil.SaveAttribute(root, "EndSequenceNumber", EndSequenceNumber)
        Return root.OuterXml
    End Function
End Class
