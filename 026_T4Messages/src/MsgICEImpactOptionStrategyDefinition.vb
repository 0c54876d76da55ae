' Reads and writes the binary payload of an option strategy definition and renders it as XML for
' reading. BuildMessageBytes and ParseMessageBytes walk the same field order: a fixed header, a
' first group of up to 127 legs, the hedges, the security sub type, a run of optional trailing
' fields, block details, any legs past the 127th, two flags and the dynamic fields. Parsing first
' resets state through InitMessageData, then fills the inherited fields, the Legs, HedgeLegs and
' BlockDetails lists and the four fields declared here. Most reads after SecuritySubType fall back
' to defaults, so a payload that ends early still parses, while the header, legs and hedges must
' be complete.
Option Strict On

Imports System.IO
Imports System.Xml

'This class defines the Option Strategy Definition ICEImpact message
Public Class MsgICEImpactOptionStrategyDefinition
    Inherits MsgICEImpactStrategyDefinitionBase

    ''' <summary>
    ''' Creates an empty message to be filled in and built; the second constructor passes a message
    ''' version and raw payload through to the base.
    ''' </summary>
    Sub New()
        MyBase.New(MessageType.ICEImpactOptionStrategyDefinition, MessageCategory.Misc)
    End Sub
    Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionStrategyDefinition, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the base reset first, then restores the fields owned here. ParseMessageBytes calls this
    ''' before reading, so a reparse starts with a new DynamicFields and an empty IsBlockOnly.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        IsBlockOnly = ""
        DynamicFields = New ICEProductDefinitionDynamicFields
    End Sub

    ''' <summary>
    ''' Fixed for this message type: every instance reports Option, whatever its payload holds.
    ''' </summary>
    Public Overrides ReadOnly Property ContractType As ContractType
        Get
            Return ContractType.Option
        End Get
    End Property

    ''' <summary>
    ''' Writes fields in exactly the order ParseMessageBytes reads them. A change on one side needs
    ''' the same change on the other, or every later field shifts.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oOutputStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oOutputStream)

        EncodeIntegerValue(RequestSeqID, oWriter)
        EncodeShortValue(RequestMarketType, oWriter)
        ' The obsolete count goes out as a two-byte field, so CShort throws OverflowException
        ' above 32767. The full count is written later as NumOfMarketsNew.
        EncodeShortValue(CShort(NumOfMarketsObsolete), oWriter)
        EncodeIntegerValue(MarketID, oWriter)
        EncodeIntegerValue(UnderlyingMarketID, oWriter)
        EncodeStringValue(ContractSymbol, 35, oWriter)
        EncodeStringValue(TradingStatus, 1, oWriter)
        EncodeStringValue(OrderPriceDenominator, 1, oWriter)
        EncodeIntegerValue(IncrementPrice, oWriter)
        EncodeIntegerValue(IncrementQty, oWriter)
        EncodeIntegerValue(MinQty, oWriter)
        'Encode Strategy definition
        EncodeByteValue(CByte(Math.Min(Legs.Count, 127)), oWriter)
        ' The first leg group is capped at 127 entries behind a one-byte count. With 200 legs,
        ' this writes 127 followed by legs 0 to 126, and the other 73 go into the extra group near
        ' the end of the payload.
        For Each oLeg In Legs.Take(127)
            ' Each leg body begins with its length byte so the reader can seek past fields it does
            ' not read. The fields after that byte take 29 bytes: 4+4+2+1+2+4*4.
            EncodeByteValue(StrategyLeg.LegBodyLen, oWriter)
            EncodeIntegerValue(oLeg.LegMarketID, oWriter)
            EncodeIntegerValue(oLeg.LegUnderlyingMarketID, oWriter)
            EncodeShortValue(oLeg.LegRatio, oWriter)
            EncodeStringValue(oLeg.LegSide, 1, oWriter)
            EncodeShortValue(oLeg.LegStrategyCode, oWriter)
            EncodeIntegerValue(oLeg.LegRatioQtyNumerator, oWriter)
            EncodeIntegerValue(oLeg.LegRatioQtyDenominator, oWriter)
            EncodeIntegerValue(oLeg.LegRatioPriceNumerator, oWriter)
            EncodeIntegerValue(oLeg.LegRatioPriceDenominator, oWriter)
        Next oLeg

        'Encode Hedges information
        EncodeByteValue(CByte(HedgeLegs.Count), oWriter)
        ' The hedge count is one byte, so CByte throws OverflowException once HedgeLegs holds more
        ' than 255 entries.
        For Each oLeg In HedgeLegs
            ' As with legs, a length byte before each hedge lets the reader jump to the next one.
            ' The hedge fields after it take 23 bytes: 4+1+1+8+1+2+2+4.
            EncodeByteValue(HedgeDefinition.HedgeBodyLen, oWriter)

            EncodeIntegerValue(oLeg.HedgeMarketID, oWriter)
            EncodeStringValue(oLeg.HedgeSecurityType, 1, oWriter)
            EncodeStringValue(oLeg.HedgeSide, 1, oWriter)
            EncodeLongValue(oLeg.HedgePrice, oWriter)
            EncodeStringValue(oLeg.HedgePriceDenominator, 1, oWriter)
            ' A two-byte slot between the price denominator and the strategy code, always written
            ' as zero.
            EncodeShortValue(0S, oWriter)
            EncodeShortValue(oLeg.HedgeStrategyCode, oWriter)
            EncodeIntegerValue(oLeg.HedgeDelta, oWriter)
        Next

        EncodeShortValue(SecuritySubType, oWriter)

        ' From here on, the fields match the parser's TryRead section, so a payload that stops
        ' after SecuritySubType still parses.
        EncodeStringValue(IsBlockOnly, 1, oWriter)
        EncodeIntegerValue(NumOfMarketsNew, oWriter)
        ' Optional strings pass through IfNull with an empty default before fixed-width encoding.
        EncodeStringValue(IfNull(StrategySymbol, ""), 18, oWriter)
        EncodeStringValue(IfNull(GTAllowed, ""), 1, oWriter)
        EncodeStringValue(IfNull(MiFIDRegulatedMarket, ""), 1, oWriter)
        EncodeStringValue(IfNull(DealPriceDenominator, ""), 1, oWriter)
        EncodeStringValue(IfNull(SettlePriceDenominator, ""), 1, oWriter)
        EncodeStringValue(IfNull(UnitQtyDenominator, ""), 1, oWriter)
        EncodeStringValue(IfNull(TestMarketIndicator, ""), 1, oWriter)

        ' The block count is one byte, so CByte overflows once there are more than 255 blocks.
        EncodeByteValue(CByte(BlockDetails.Count), oWriter)
        For Each Block In BlockDetails
            ' The constant 11 is the size of the block fields that follow: 1 + 2 + 8 bytes.
            EncodeByteValue(11, oWriter)
            EncodeStringValue(Block.BlockType, 1, oWriter)
            EncodeStringValue(Block.TradeType, 2, oWriter)
            EncodeLongValue(Block.MinQty, oWriter)
        Next
        EncodeStringValue(IfNull(ContractSymbolExtra, ""), 35, oWriter)

        ' The count of legs past index 126, written as two bytes. It is zero with 127 or fewer
        ' legs, and the loop below then does not run because its start exceeds its end. The CByte
        ' conversion throws OverflowException once this value passes 255, which means more than
        ' 382 legs.
        EncodeShortValue(CByte(Math.Max(Legs.Count - 127, 0)), oWriter)
        ' Starts at index 127, where Legs.Take(127) stopped, and uses the same per-leg layout as
        ' the first group.
        For iLegIndex = 127 To Legs.Count - 1
            Dim oLeg = Legs(iLegIndex)
            EncodeByteValue(StrategyLeg.LegBodyLen, oWriter)
            EncodeIntegerValue(oLeg.LegMarketID, oWriter)
            EncodeIntegerValue(oLeg.LegUnderlyingMarketID, oWriter)
            EncodeShortValue(oLeg.LegRatio, oWriter)
            EncodeStringValue(oLeg.LegSide, 1, oWriter)
            EncodeShortValue(oLeg.LegStrategyCode, oWriter)
            EncodeIntegerValue(oLeg.LegRatioQtyNumerator, oWriter)
            EncodeIntegerValue(oLeg.LegRatioQtyDenominator, oWriter)
            EncodeIntegerValue(oLeg.LegRatioPriceNumerator, oWriter)
            EncodeIntegerValue(oLeg.LegRatioPriceDenominator, oWriter)
        Next
        EncodeStringValue(LegDealSupressed, 1, oWriter)
        EncodeStringValue(IsTradable, 1, oWriter)
        ' Dynamic fields are the last section in both build and parse, so any new fixed field must
        ' go before this call on both sides.
        DynamicFields.WriteToStream(oWriter)
        Return oOutputStream.ToArray
    End Function

    ''' <summary>
    ''' Reads through one BinaryReader over the payload, so each read advances a shared position.
    ''' The order of reads must mirror BuildMessageBytes exactly.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        InitMessageData()

        Using oMessageStream As New BinaryReader(New MemoryStream(pbData))
            RequestSeqID = ReadICEIntegerValue(oMessageStream)
            RequestMarketType = ReadICEShortValue(oMessageStream)
            NumOfMarketsObsolete = ReadICEShortValue(oMessageStream)
            ' NumOfMarkets takes the obsolete count only until NumOfMarketsNew is read below.
            ' If the message ends before that field, the obsolete count is kept.
            NumOfMarkets = NumOfMarketsObsolete
            MarketID = ReadICEIntegerValue(oMessageStream)
            UnderlyingMarketID = ReadICEIntegerValue(oMessageStream)
            ContractSymbol = ReadICEStringValue(oMessageStream, 35)
            TradingStatus = ReadICEStringValue(oMessageStream, 1)
            OrderPriceDenominator = ReadICEStringValue(oMessageStream, 1)
            IncrementPrice = ReadICEIntegerValue(oMessageStream)
            IncrementQty = ReadICEIntegerValue(oMessageStream)
            MinQty = ReadICEIntegerValue(oMessageStream)
            ' The count is one byte, so this group can hold up to 255 legs on input, although the
            ' builder writes at most 127.
            Dim iNumLegs = ReadICEByteValue(oMessageStream)
            For i = 1 To iNumLegs
                ' The position is taken before the length byte because the length is measured from
                ' there. Seeking to lStart + iLength after the known fields skips any extra bytes
                ' in a longer leg body and keeps the next leg aligned.
                Dim lStart = oMessageStream.BaseStream.Position
                Dim iLength = ReadICEByteValue(oMessageStream)
                Dim oLeg = New StrategyLeg
                oLeg.LegMarketID = ReadICEIntegerValue(oMessageStream)
                oLeg.LegUnderlyingMarketID = ReadICEIntegerValue(oMessageStream)
                oLeg.LegRatio = ReadICEShortValue(oMessageStream)
                oLeg.LegSide = ReadICEStringValue(oMessageStream, 1)
                oLeg.LegStrategyCode = ReadICEShortValue(oMessageStream)
                oLeg.LegRatioQtyNumerator = ReadICEIntegerValue(oMessageStream)
                oLeg.LegRatioQtyDenominator = ReadICEIntegerValue(oMessageStream)
                oLeg.LegRatioPriceNumerator = ReadICEIntegerValue(oMessageStream)
                oLeg.LegRatioPriceDenominator = ReadICEIntegerValue(oMessageStream)
                Legs.Add(oLeg)
                oMessageStream.BaseStream.Seek(lStart + iLength, SeekOrigin.Begin)
            Next

            ' Hedges use the same pattern: a count, then per hedge a length byte followed by a
            ' seek to its end.
            Dim iNumHedges = ReadICEByteValue(oMessageStream)
            For i = 1 To iNumHedges
                Dim lStart = oMessageStream.BaseStream.Position
                Dim iLength = ReadICEByteValue(oMessageStream)
                Dim oHedge = New HedgeDefinition
                oHedge.HedgeMarketID = ReadICEIntegerValue(oMessageStream)
                oHedge.HedgeSecurityType = ReadICEStringValue(oMessageStream, 1)
                oHedge.HedgeSide = ReadICEStringValue(oMessageStream, 1)
                oHedge.HedgePrice = ReadICELongValue(oMessageStream)
                oHedge.HedgePriceDenominator = ReadICEStringValue(oMessageStream, 1)
                oHedge.HedgeDelta = ReadICEShortValue(oMessageStream)
                oHedge.HedgeStrategyCode = ReadICEShortValue(oMessageStream)
                oHedge.HedgeDelta = ReadICEIntegerValue(oMessageStream)
                HedgeLegs.Add(oHedge)
                oMessageStream.BaseStream.Seek(lStart + iLength, SeekOrigin.Begin)
            Next

            SecuritySubType = ReadICEShortValue(oMessageStream)

            ' From here on every read uses a TryRead form with a default, so a message ending
            ' after SecuritySubType still parses with empty strings, zeros and the obsolete
            ' market count.
            IsBlockOnly = TryReadICEStringValue(oMessageStream, 1, "")
            NumOfMarketsNew = TryReadICEIntegerValue(oMessageStream, NumOfMarketsObsolete)
            NumOfMarkets = NumOfMarketsNew
            StrategySymbol = TryReadICEStringValue(oMessageStream, 18, "")
            GTAllowed = TryReadICEStringValue(oMessageStream, 1, "")
            MiFIDRegulatedMarket = TryReadICEStringValue(oMessageStream, 1, "")
            DealPriceDenominator = TryReadICEStringValue(oMessageStream, 1, "")
            SettlePriceDenominator = TryReadICEStringValue(oMessageStream, 1, "")
            UnitQtyDenominator = TryReadICEStringValue(oMessageStream, 1, "")
            TestMarketIndicator = TryReadICEStringValue(oMessageStream, 1, "")

            ' Each block is added to BlockDetails as soon as it is created. A payload ending
            ' partway through a block therefore still leaves an entry holding default values.
            Dim iNumBlocks = TryReadICEByteValue(oMessageStream, 0)
            For i = 0 To iNumBlocks - 1
                Dim iLength = TryReadICEByteValue(oMessageStream, 0)
                Dim Block As New IceBlockDetail
                BlockDetails.Add(Block)
                Block.BlockType = TryReadICEStringValue(oMessageStream, 1, "")
                Block.TradeType = TryReadICEStringValue(oMessageStream, 2, "")
                Block.MinQty = TryReadICELongValue(oMessageStream, 0L)
            Next

            ContractSymbolExtra = TryReadICEStringValue(oMessageStream, 35, "")

            ' The count of extra legs defaults to zero. Once it is nonzero, each leg is read with
            ' the plain reads, so those legs must be fully present.
            Dim iNumLegsExtra = TryReadICEShortValue(oMessageStream, 0)
            For i = 1 To iNumLegsExtra
                Dim lStart = oMessageStream.BaseStream.Position
                Dim iLength = ReadICEByteValue(oMessageStream)
                Dim oLeg = New StrategyLeg
                oLeg.LegMarketID = ReadICEIntegerValue(oMessageStream)
                oLeg.LegUnderlyingMarketID = ReadICEIntegerValue(oMessageStream)
                oLeg.LegRatio = ReadICEShortValue(oMessageStream)
                oLeg.LegSide = ReadICEStringValue(oMessageStream, 1)
                oLeg.LegStrategyCode = ReadICEShortValue(oMessageStream)
                oLeg.LegRatioQtyNumerator = ReadICEIntegerValue(oMessageStream)
                oLeg.LegRatioQtyDenominator = ReadICEIntegerValue(oMessageStream)
                oLeg.LegRatioPriceNumerator = ReadICEIntegerValue(oMessageStream)
                oLeg.LegRatioPriceDenominator = ReadICEIntegerValue(oMessageStream)
                ' Extra legs are appended after the first group, which restores the order the
                ' builder split at index 127.
                Legs.Add(oLeg)
                oMessageStream.BaseStream.Seek(lStart + iLength, SeekOrigin.Begin)
            Next
            LegDealSupressed = TryReadICEStringValue(oMessageStream, 1, "")
            IsTradable = TryReadICEStringValue(oMessageStream, 1, "")
            ' Reads the dynamic fields from wherever the stream now stands. Every earlier read
            ' must therefore consume exactly the bytes the builder wrote.
            DynamicFields.ParseStream(oMessageStream)
        End Using
    End Sub

    ''' <summary>
    ''' Builds one element named after the message type, with scalar fields as attributes and child
    ''' elements for legs, hedges and blocks. Nothing in this class parses this XML back.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        'convert the message contents to XML for human readability
        Dim oXMLDoc As New XmlDocument
        Dim oMainNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oMainNode)

        'record attributes
        SaveAttribute(oMainNode, "RequestSeqID", RequestSeqID.ToString)
        SaveAttribute(oMainNode, "RequestMarketType", RequestMarketType.ToString)
        SaveAttribute(oMainNode, "NumOfMarketsObsolete", NumOfMarketsObsolete.ToString)
        SaveAttribute(oMainNode, "MarketID", MarketID.ToString)
        SaveAttribute(oMainNode, "UnderlyingMarketID", UnderlyingMarketID.ToString)
        SaveAttribute(oMainNode, "ContractSymbol", ContractSymbol.ToString)
        SaveAttribute(oMainNode, "ContractSymbolExtra", ContractSymbolExtra.ToString)
        SaveAttribute(oMainNode, "TradingStatus", TradingStatus.ToString)
        SaveAttribute(oMainNode, "OrderPriceDenominator", OrderPriceDenominator.ToString)
        SaveAttribute(oMainNode, "IncrementPrice", IncrementPrice.ToString)
        SaveAttribute(oMainNode, "IncrementQty", IncrementQty.ToString)
        SaveAttribute(oMainNode, "MinQty", MinQty.ToString)
        ' Iterates over all of Legs, so legs from both wire groups appear together as StrategyLeg
        ' elements.
        For Each oLeg In Legs
            Dim oLegNode = oXMLDoc.CreateNode(XmlNodeType.Element, "StrategyLeg", "")
            oMainNode.AppendChild(oLegNode)
            SaveAttribute(oLegNode, "LegMarketID", oLeg.LegMarketID)
            SaveAttribute(oLegNode, "LegUnderlyingMarketID", oLeg.LegUnderlyingMarketID)
            SaveAttribute(oLegNode, "LegRatio", oLeg.LegRatio)
            SaveAttribute(oLegNode, "LegSide", oLeg.LegSide)
            SaveAttribute(oLegNode, "LegStrategyCode", oLeg.LegStrategyCode)
            SaveAttribute(oLegNode, "LegRatioQtyNumerator", oLeg.LegRatioQtyNumerator)
            SaveAttribute(oLegNode, "LegRatioQtyDenominator", oLeg.LegRatioQtyDenominator)
            SaveAttribute(oLegNode, "LegRatioPriceNumerator", oLeg.LegRatioPriceNumerator)
            SaveAttribute(oLegNode, "LegRatioPriceDenominator", oLeg.LegRatioPriceDenominator)
        Next

        ' HedgeDelta appears here before HedgeStrategyCode, the reverse of their wire order.
        ' Attribute order has no effect on the binary form.
        For Each oHedge In HedgeLegs
            Dim oHedgeNode = oXMLDoc.CreateNode(XmlNodeType.Element, "HedgeDefinition", "")
            oMainNode.AppendChild(oHedgeNode)
            SaveAttribute(oHedgeNode, "HedgeMarketID", oHedge.HedgeMarketID)
            SaveAttribute(oHedgeNode, "HedgeSecurityType", oHedge.HedgeSecurityType)
            SaveAttribute(oHedgeNode, "HedgeSide", oHedge.HedgeSide)
            SaveAttribute(oHedgeNode, "HedgePrice", oHedge.HedgePrice)
            SaveAttribute(oHedgeNode, "HedgePriceDenominator", oHedge.HedgePriceDenominator)
            SaveAttribute(oHedgeNode, "HedgeDelta", oHedge.HedgeDelta)
            SaveAttribute(oHedgeNode, "HedgeStrategyCode", oHedge.HedgeStrategyCode)
        Next

        SaveAttribute(oMainNode, "SecuritySubType", SecuritySubType)

        SaveAttribute(oMainNode, "IsBlockOnly", IsBlockOnly)
        SaveAttribute(oMainNode, "NumOfMarketsNew", NumOfMarketsNew)
        SaveAttribute(oMainNode, "StrategySymbol", StrategySymbol)
        SaveAttribute(oMainNode, "GTAllowed", GTAllowed)
        SaveAttribute(oMainNode, "MiFIDRegulatedMarket", MiFIDRegulatedMarket)
        SaveAttribute(oMainNode, "DealPriceDenominator", DealPriceDenominator)
        SaveAttribute(oMainNode, "SettlePriceDenominator", SettlePriceDenominator)
        SaveAttribute(oMainNode, "UnitQtyDenominator", UnitQtyDenominator)
        SaveAttribute(oMainNode, "TestMarketIndicator", TestMarketIndicator)

        ' The BlockDetails container is added even when there are no blocks, while legs and hedges
        ' sit directly under the main element.
        Dim BlocksNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, "BlockDetails", "")
        oMainNode.AppendChild(BlocksNode)
        For Each Block In BlockDetails
            Dim BlockNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, "BlockDetail", "")
            BlocksNode.AppendChild(BlockNode)
            SaveAttribute(BlockNode, "BlockType", Block.BlockType)
            SaveAttribute(BlockNode, "TradeType", Block.TradeType)
            SaveAttribute(BlockNode, "MinQty", Block.MinQty)
        Next

        Return oMainNode.OuterXml
    End Function

#Region "ICEImpact message fields"
    ''' <summary>
    ''' A one-character flag, reset to empty by InitMessageData and encoded as a single byte.
    ''' </summary>
    Public IsBlockOnly As String
    ''' <summary>
    ''' Held as Integer but carried on the wire as a two-byte value.
    ''' </summary>
    Public NumOfMarketsObsolete As Integer
    ''' <summary>
    ''' A four-byte market count. On parse it defaults to NumOfMarketsObsolete when the payload ends
    ''' before it.
    ''' </summary>
    Public NumOfMarketsNew As Integer
    ''' <summary>
    ''' Encoded in a fixed 18-byte field. It can be Nothing when set by a caller, since the builder
    ''' substitutes an empty string.
    ''' </summary>
    Public StrategySymbol As String
#End Region

End Class
