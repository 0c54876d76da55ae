' Converts a futures strategy definition message between a fixed binary layout and an XML string,
' on top of fields inherited from MsgICEImpactStrategyDefinitionBase. BuildMessageBytes and
' ParseMessageBytes walk the same field order, so a field added to one must go into the same slot
' in the other. Legs are split into two groups: up to 127 follow a one-byte count after MinQty,
' and any beyond that follow a short count near the end, before NumOfCycles. Each leg record
' starts with a length byte that the parser uses to jump to the next record. BuildMessageXML emits
' the same fields as attributes, with one child element per leg.
Imports System.Xml
Imports System.IO
Public Class MsgICEImpactNewFuturesStrategyDefinition
    Inherits MsgICEImpactStrategyDefinitionBase

    ''' <summary>
    ''' One-character field, written in a 1-wide slot right after SecuritySubType; InitMessageData
    ''' resets it to an empty string.
    ''' </summary>
    Public IsBlockOnly As String
    ''' <summary>
    ''' Written and read with a width of 18, between IsBlockOnly and GTAllowed.
    ''' </summary>
    Public StrategySymbol As String
    ''' <summary>
    ''' Short kept in its slot after LegDealSupressed, separate from the Integer NumOfCycles that is
    ''' written as the final field of the payload.
    ''' </summary>
    Public OldNumOfCycles As Short
    ''' <summary>
    ''' One-character field written after MarketTypeID, just before the overflow leg count.
    ''' </summary>
    Public OverrideBlockMin As String
    Public NumOfCycles As Integer

    ''' <summary>
    ''' Used when building an outgoing message; only the message type and category are set, and the
    ''' fields stay at their defaults until assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactNewFuturesStrategyDefinition, MessageCategory.Misc)
    End Sub
    ''' <summary>
    ''' Hands the received payload and its message version to the base with the same type and
    ''' category as the parameterless constructor.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.ICEImpactNewFuturesStrategyDefinition, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' Clears the base fields first, then this class's own field; ParseMessageBytes calls this
    ''' before reading so values from an earlier use do not survive.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        IsBlockOnly = ""
    End Sub

    ''' <summary>
    ''' Fixed for this message type and independent of any decoded field.
    ''' </summary>
    Public Overrides ReadOnly Property ContractType As ContractType
        Get
            Return T4.ContractType.Strategy_Futures
        End Get
    End Property
    ''' <summary>
    ''' Writes every field in wire order into a memory stream; the returned array is whatever the
    ''' writer produced, so its length depends on the leg count.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim stream As New MemoryStream()
        Dim writer As New BinaryWriter(stream)

        EncodeIntegerValue(MarketID, writer)
        EncodeStringValue(ContractSymbol, 70, writer)
        EncodeStringValue(TradingStatus, 1, writer)
        EncodeStringValue(OrderPriceDenominator, 1, writer)
        EncodeIntegerValue(IncrementPrice, writer)
        EncodeIntegerValue(IncrementQty, writer)
        EncodeIntegerValue(MinQty, writer)
        ' The first count is capped at 127; for example 200 legs give a count of 127 here, then an
        ' overflow count of 73 and legs 127 to 199 later in the payload.
        EncodeByteValue(CByte(Math.Min(127, Legs.Count)), writer)

        ' Loop bound uses the same cap as the count byte, so the number of records written always
        ' matches the count just encoded.
        For li_index As Integer = 0 To Math.Min(127, Legs.Count) - 1
            Dim leg As StrategyLeg = Legs(li_index)
            ' The value 26 is each record's length, counting the length byte itself; the parser
            ' seeks to the record's start plus this value, so it must equal the bytes actually
            ' written per leg.
            EncodeByteValue(26, writer)
            EncodeIntegerValue(leg.LegMarketID, writer)
            EncodeShortValue(leg.LegRatio, writer)
            EncodeStringValue(leg.LegSide, 1, writer)
            EncodeShortValue(leg.LegStrategyCode, writer)
            EncodeIntegerValue(leg.LegRatioQtyNumerator, writer)
            EncodeIntegerValue(leg.LegRatioQtyDenominator, writer)
            EncodeIntegerValue(leg.LegRatioPriceNumerator, writer)
            EncodeIntegerValue(leg.LegRatioPriceDenominator, writer)
        Next

        EncodeShortValue(SecuritySubType, writer)
        ' From here on most string fields pass through IfNull so an unset value is written as an
        ' empty string.
        EncodeStringValue(IfNull(IsBlockOnly, ""), 1, writer)
        EncodeStringValue(IfNull(StrategySymbol, ""), 18, writer)
        EncodeStringValue(IfNull(GTAllowed, ""), 1, writer)
        EncodeIntegerValue(ReservedField, writer)
        EncodeStringValue(IfNull(MiFIDRegulatedMarket, ""), 1, writer)
        EncodeStringValue(IfNull(MarketDesc, ""), 120, writer)
        EncodeShortValue(MaturityYear, writer)
        EncodeShortValue(MaturityMonth, writer)
        EncodeShortValue(MaturityDay, writer)
        EncodeStringValue(IfNull(DealPriceDenominator, ""), 1, writer)
        EncodeIntegerValue(UnitQuantity, writer)
        EncodeStringValue(IfNull(NumDecimalsOptionsPrice, ""), 1, writer)
        EncodeStringValue(IfNull(AllowOptions, ""), 1, writer)
        EncodeStringValue(IfNull(ClearedAlias, ""), 15, writer)
        EncodeStringValue(IfNull(AllowsImplied, ""), 1, writer)
        EncodeLongValue(MinPrice, writer)
        EncodeLongValue(MaxPrice, writer)
        EncodeStringValue(IfNull(ProductName, ""), 62, writer)
        EncodeStringValue(IfNull(HubAlias, ""), 80, writer)
        EncodeStringValue(IfNull(StripName, ""), 39, writer)
        EncodeStringValue(IfNull(IsTradable, ""), 1, writer)
        EncodeStringValue(IfNull(SettlePriceDenominator, ""), 1, writer)
        EncodeStringValue(IfNull(MICCode, ""), 4, writer)
        EncodeStringValue(IfNull(UnitQtyDenominator, ""), 1, writer)

        EncodeStringValue(IfNull(HedgeOnly, ""), 1, writer)
        EncodeStringValue(IfNull(ExchangeSilo, ""), 1, writer)
        EncodeStringValue(IfNull(OffExchangeIncrementQtyDenominator, ""), 1, writer)
        EncodeIntegerValue(OffExchangeIncrementQty, writer)
        EncodeIntegerValue(OffExchangeIncrementPrice, writer)
        EncodeIntegerValue(OffExchangeIncrementOptionsPrice, writer)
        EncodeIntegerValue(ProductID, writer)
        EncodeIntegerValue(HubID, writer)
        EncodeIntegerValue(StripID, writer)
        EncodeStringValue(IfNull(UnderlyingISIN, ""), 12, writer)
        EncodeStringValue(IfNull(TestMarketIndicator, ""), 1, writer)
        EncodeStringValue(LegDealSupressed, 1, writer)
        ' The order of these last fields (OldNumOfCycles, MarketTypeID, OverrideBlockMin) must
        ' match the reads in ParseMessageBytes exactly.
        EncodeShortValue(OldNumOfCycles, writer)
        EncodeShortValue(MarketTypeID, writer)
        EncodeStringValue(OverrideBlockMin, 1, writer)

        ' Overflow count is zero when there are 127 legs or fewer, so with 100 legs a 0 is written
        ' and no further records follow.
        EncodeShortValue(CShort(Math.Max(0, Legs.Count - 127)), writer)
        If Legs.Count > 127 Then
            For li_index As Integer = 127 To Legs.Count - 1
                Dim leg As StrategyLeg = Legs(li_index)
                EncodeByteValue(26, writer)
                EncodeIntegerValue(leg.LegMarketID, writer)
                EncodeShortValue(leg.LegRatio, writer)
                EncodeStringValue(leg.LegSide, 1, writer)
                EncodeShortValue(leg.LegStrategyCode, writer)
                EncodeIntegerValue(leg.LegRatioQtyNumerator, writer)
                EncodeIntegerValue(leg.LegRatioQtyDenominator, writer)
                EncodeIntegerValue(leg.LegRatioPriceNumerator, writer)
                EncodeIntegerValue(leg.LegRatioPriceDenominator, writer)
            Next
        End If

        ' NumOfCycles goes after the overflow legs, so its position shifts with the number of legs
        ' beyond 127.
        EncodeIntegerValue(NumOfCycles, writer)

        Return stream.ToArray()
    End Function

    ''' <summary>
    ''' Rebuilds all fields from a payload in the same order BuildMessageBytes writes them.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        InitMessageData()

        ' The Using block disposes the reader and the stream it wraps when parsing ends, including
        ' when a read throws.
        Using Reader As New BinaryReader(New MemoryStream(pbData))
            MarketID = ReadICEIntegerValue(Reader)
            ContractSymbol = ReadICEStringValue(Reader, 70)
            TradingStatus = ReadICEStringValue(Reader, 1)
            OrderPriceDenominator = ReadICEStringValue(Reader, 1)
            IncrementPrice = ReadICEIntegerValue(Reader)
            IncrementQty = ReadICEIntegerValue(Reader)
            MinQty = ReadICEIntegerValue(Reader)

            'Legs
            Dim liLegCount As Byte = ReadICEByteValue(Reader)
            ' A count of zero skips the loop; the count byte is read as unsigned, so values up to
            ' 255 are accepted here.
            For li_index As Integer = 1 To liLegCount
                ' Position is taken before the length byte, because the stored length includes
                ' that byte.
                Dim ll_StartPos As Long = Reader.BaseStream.Position
                Dim lb_length As Integer = ReadICEByteValue(Reader)
                Dim Leg As New StrategyLeg()
                Leg.LegMarketID = ReadICEIntegerValue(Reader)
                Leg.LegRatio = ReadICEShortValue(Reader)
                Leg.LegSide = ReadICEStringValue(Reader, 1)
                Leg.LegStrategyCode = ReadICEShortValue(Reader)

                Leg.LegRatioQtyNumerator = ReadICEIntegerValue(Reader)
                Leg.LegRatioQtyDenominator = ReadICEIntegerValue(Reader)
                Leg.LegRatioPriceNumerator = ReadICEIntegerValue(Reader)
                Leg.LegRatioPriceDenominator = ReadICEIntegerValue(Reader)

                Legs.Add(Leg)
                ' Seeking by the stored length rather than trusting the reads means extra trailing
                ' bytes in a leg record are skipped; a record starting at 40 with length 26 puts
                ' the next at 66.
                Reader.BaseStream.Seek(ll_StartPos + lb_length, SeekOrigin.Begin)
            Next

            ' SecuritySubType uses the plain reader, while every field after it uses the TryRead
            ' helpers with a default of an empty string or zero.
            SecuritySubType = ReadICEShortValue(Reader)
            IsBlockOnly = TryReadICEStringValue(Reader, 1, "")
            StrategySymbol = TryReadICEStringValue(Reader, 18, "")
            GTAllowed = TryReadICEStringValue(Reader, 1, "")
            ReservedField = TryReadICEIntegerValue(Reader, 0)
            MiFIDRegulatedMarket = TryReadICEStringValue(Reader, 1, "")
            MarketDesc = TryReadICEStringValue(Reader, 120, "")
            MaturityYear = TryReadICEShortValue(Reader, 0)
            MaturityMonth = TryReadICEShortValue(Reader, 0)
            MaturityDay = TryReadICEShortValue(Reader, 0)
            DealPriceDenominator = TryReadICEStringValue(Reader, 1, "")
            UnitQuantity = TryReadICEIntegerValue(Reader, 0)
            NumDecimalsOptionsPrice = TryReadICEStringValue(Reader, 1, "")
            AllowOptions = TryReadICEStringValue(Reader, 1, "")
            ClearedAlias = TryReadICEStringValue(Reader, 15, "")
            AllowsImplied = TryReadICEStringValue(Reader, 1, "")
            MinPrice = TryReadICELongValue(Reader, 0)
            MaxPrice = TryReadICELongValue(Reader, 0)
            ProductName = TryReadICEStringValue(Reader, 62, "")
            HubAlias = TryReadICEStringValue(Reader, 80, "")
            StripName = TryReadICEStringValue(Reader, 39, "")
            IsTradable = TryReadICEStringValue(Reader, 1, "")
            SettlePriceDenominator = TryReadICEStringValue(Reader, 1, "")
            MICCode = TryReadICEStringValue(Reader, 4, "")
            UnitQtyDenominator = TryReadICEStringValue(Reader, 1, "")
            HedgeOnly = TryReadICEStringValue(Reader, 1, "")
            ExchangeSilo = TryReadICEStringValue(Reader, 1, "")
            OffExchangeIncrementQtyDenominator = TryReadICEStringValue(Reader, 1, "")
            OffExchangeIncrementQty = TryReadICEIntegerValue(Reader, 0)
            OffExchangeIncrementPrice = TryReadICEIntegerValue(Reader, 0)
            OffExchangeIncrementOptionsPrice = TryReadICEIntegerValue(Reader, 0)
            ProductID = TryReadICEIntegerValue(Reader, 0)
            HubID = TryReadICEIntegerValue(Reader, 0)
            StripID = TryReadICEIntegerValue(Reader, 0)
            UnderlyingISIN = TryReadICEStringValue(Reader, 12, "")
            TestMarketIndicator = TryReadICEStringValue(Reader, 1, "")
            LegDealSupressed = TryReadICEStringValue(Reader, 1, "")

            ' OldNumOfCycles, MarketTypeID and OverrideBlockMin are read in the same order they
            ' are written.
            OldNumOfCycles = TryReadICEShortValue(Reader, 0)
            MarketTypeID = TryReadICEShortValue(Reader, 0)
            OverrideBlockMin = TryReadICEStringValue(Reader, 1, "")

            ' Defaults to zero, which leaves the overflow loop without iterations.
            Dim liLegCountB As Short = TryReadICEShortValue(Reader, 0)
            ' Overflow legs are appended after the first group, so Legs ends up in the same index
            ' order the builder used.
            For li_index As Integer = 1 To liLegCountB
                Dim ll_StartPos As Long = Reader.BaseStream.Position
                Dim lb_length As Integer = ReadICEByteValue(Reader)
                Dim Leg As New StrategyLeg()
                Leg.LegMarketID = ReadICEIntegerValue(Reader)
                Leg.LegRatio = ReadICEShortValue(Reader)
                Leg.LegSide = ReadICEStringValue(Reader, 1)
                Leg.LegStrategyCode = ReadICEShortValue(Reader)

                Leg.LegRatioQtyNumerator = ReadICEIntegerValue(Reader)
                Leg.LegRatioQtyDenominator = ReadICEIntegerValue(Reader)
                Leg.LegRatioPriceNumerator = ReadICEIntegerValue(Reader)
                Leg.LegRatioPriceDenominator = ReadICEIntegerValue(Reader)

                Legs.Add(Leg)
                ' Same length-based seek as the first group, keeping the stream aligned on each
                ' record boundary.
                Reader.BaseStream.Seek(ll_StartPos + lb_length, SeekOrigin.Begin)
            Next
            ' Read last, matching the final Integer written by BuildMessageBytes.
            NumOfCycles = TryReadICEIntegerValue(Reader, 0)
        End Using

    End Sub

    ''' <summary>
    ''' Produces one element named after the message type, with scalar fields as attributes and a
    ''' StrategyLeg child per leg.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim rootNode As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(rootNode)

        XMLUtil.SaveAttribute(rootNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(rootNode, "ContractSymbol", ContractSymbol.ToString())
        XMLUtil.SaveAttribute(rootNode, "TradingStatus", TradingStatus.ToString())
        XMLUtil.SaveAttribute(rootNode, "OrderPriceDenominator", OrderPriceDenominator.ToString())

        XMLUtil.SaveAttribute(rootNode, "IncrementPrice", IncrementPrice.ToString())
        XMLUtil.SaveAttribute(rootNode, "IncrementQty", IncrementQty.ToString())
        XMLUtil.SaveAttribute(rootNode, "MinQty", MinQty.ToString())
        ' Every leg in Legs is emitted, with no split at 127 as in the binary form.
        For Each leg As StrategyLeg In Legs
            Dim strategyNode As XmlNode = doc.CreateNode(XmlNodeType.Element, "StrategyLeg", "")
            rootNode.AppendChild(strategyNode)
            XMLUtil.SaveAttribute(strategyNode, "LegMarketID", leg.LegMarketID)
            ' LegUnderlyingMarketID is not part of the binary leg record, so ParseMessageBytes
            ' never sets it.
            XMLUtil.SaveAttribute(strategyNode, "LegUnderlyingMarketID", leg.LegUnderlyingMarketID)
            XMLUtil.SaveAttribute(strategyNode, "LegRatio", leg.LegRatio)
            XMLUtil.SaveAttribute(strategyNode, "LegSide", leg.LegSide)

            XMLUtil.SaveAttribute(strategyNode, "LegStrategyCode", leg.LegStrategyCode)
            XMLUtil.SaveAttribute(strategyNode, "LegRatioQtyNumerator", leg.LegRatioQtyNumerator)
            XMLUtil.SaveAttribute(strategyNode, "LegRatioQtyDenominator", leg.LegRatioQtyDenominator)
            XMLUtil.SaveAttribute(strategyNode, "LegRatioPriceNumerator", leg.LegRatioPriceNumerator)
            XMLUtil.SaveAttribute(strategyNode, "LegRatioPriceDenominator", leg.LegRatioPriceDenominator)

        Next    'Leg
        XMLUtil.SaveAttribute(rootNode, "SecuritySubType", SecuritySubType)
        XMLUtil.SaveAttribute(rootNode, "IsBlockOnly", IsBlockOnly)
        XMLUtil.SaveAttribute(rootNode, "StrategySymbol", StrategySymbol)
        XMLUtil.SaveAttribute(rootNode, "GTAllowed", GTAllowed)
        XMLUtil.SaveAttribute(rootNode, "MiFIDRegulatedMarket", MiFIDRegulatedMarket)
        XMLUtil.SaveAttribute(rootNode, "MarketDesc", MarketDesc)
        XMLUtil.SaveAttribute(rootNode, "MaturityYear", MaturityYear)
        XMLUtil.SaveAttribute(rootNode, "MaturityMonth", MaturityMonth)
        XMLUtil.SaveAttribute(rootNode, "MaturityDay", MaturityDay)
        XMLUtil.SaveAttribute(rootNode, "DealPriceDenominator", DealPriceDenominator)
        XMLUtil.SaveAttribute(rootNode, "UnitQuantity", UnitQuantity)
        XMLUtil.SaveAttribute(rootNode, "NumDecimalsOptionsPrice", NumDecimalsOptionsPrice)
        XMLUtil.SaveAttribute(rootNode, "AllowOptions", AllowOptions)
        XMLUtil.SaveAttribute(rootNode, "ClearedAlias", ClearedAlias)
        XMLUtil.SaveAttribute(rootNode, "AllowsImplied", AllowsImplied)
        XMLUtil.SaveAttribute(rootNode, "MinPrice", MinPrice)
        XMLUtil.SaveAttribute(rootNode, "MaxPrice", MaxPrice)
        XMLUtil.SaveAttribute(rootNode, "ProductName", ProductName)
        XMLUtil.SaveAttribute(rootNode, "HubAlias", HubAlias)
        XMLUtil.SaveAttribute(rootNode, "StripName", StripName)
        XMLUtil.SaveAttribute(rootNode, "IsTradable", IsTradable)
        XMLUtil.SaveAttribute(rootNode, "SettlePriceDenominator", SettlePriceDenominator)
        XMLUtil.SaveAttribute(rootNode, "MICCode", MICCode)
        XMLUtil.SaveAttribute(rootNode, "UnitQtyDenominator", UnitQtyDenominator)

        XMLUtil.SaveAttribute(rootNode, "HedgeOnly", HedgeOnly)
        XMLUtil.SaveAttribute(rootNode, "ExchangeSilo", ExchangeSilo)
        XMLUtil.SaveAttribute(rootNode, "OffExchangeIncrementQtyDenominator", OffExchangeIncrementQtyDenominator)
        XMLUtil.SaveAttribute(rootNode, "OffExchangeIncrementQty", OffExchangeIncrementQty)
        XMLUtil.SaveAttribute(rootNode, "OffExchangeIncrementPrice", OffExchangeIncrementPrice)
        XMLUtil.SaveAttribute(rootNode, "OffExchangeIncrementOptionsPrice", OffExchangeIncrementOptionsPrice)
        XMLUtil.SaveAttribute(rootNode, "ProductID", ProductID)
        XMLUtil.SaveAttribute(rootNode, "HubID", HubID)
        XMLUtil.SaveAttribute(rootNode, "StripID", StripID)
        ' The attribute is named ISIN although the value comes from UnderlyingISIN.
        XMLUtil.SaveAttribute(rootNode, "ISIN", UnderlyingISIN)
        XMLUtil.SaveAttribute(rootNode, "TestMarketIndicator", TestMarketIndicator)
        XMLUtil.SaveAttribute(rootNode, "LegDealSupressed", LegDealSupressed)
        XMLUtil.SaveAttribute(rootNode, "OldNumOfCycles", OldNumOfCycles)
        XMLUtil.SaveAttribute(rootNode, "MarketTypeID", MarketTypeID)
        XMLUtil.SaveAttribute(rootNode, "OverrideBlockMin", OverrideBlockMin)
        ' ReservedField appears in the binary payload but is not given an attribute here.
        XMLUtil.SaveAttribute(rootNode, "NumOfCycles", NumOfCycles)
        ' Returns only the root element's markup; the document carries no XML declaration.
        Return rootNode.OuterXml
    End Function
End Class
