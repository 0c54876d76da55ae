' Converts one new option strategy definition between a fixed-layout binary record and an XML
' element, on top of the common fields and the Legs and HedgeLegs lists inherited from
' MsgICEImpactStrategyDefinitionBase. BuildMessageBytes writes every field in a set order, and
' ParseMessageBytes reads them back in that same order, so the two must always be changed
' together. Legs and hedge legs travel as records that begin with a length byte, and the parser
' moves to the next record by that length rather than by the fields it reads. Up to 127 legs go in
' a byte-counted block near the start, and any further legs go in a short-counted block near the
' end; parsing appends both blocks to Legs in turn.
Imports System.IO
Imports System.Xml

''' <summary>
''' The fields declared here sit between inherited fields in the binary layout, so their position on
''' the wire is fixed by the write order in BuildMessageBytes, not by the order they are declared
''' in.
''' </summary>
Public Class MsgICEImpactNewOptionStrategyDefinition
    Inherits MsgICEImpactStrategyDefinitionBase

    ''' <summary>
    ''' One-character flag written with width 1. A Nothing value is swapped for "" by Message.IfNull
    ''' before it is encoded.
    ''' </summary>
    Public IsBlockOnly As String
    ''' <summary>
    ''' Written with a fixed width of 18, after IsBlockOnly and before GTAllowed.
    ''' </summary>
    Public StrategySymbol As String
    ''' <summary>
    ''' Short value written just before the expiration parts. It is kept apart from the Integer
    ''' NumOfCycles, which is written near the end of the message.
    ''' </summary>
    Public OldNumOfCycles As Short
    ''' <summary>
    ''' Year, month and day are held as three separate shorts and written back to back. Nothing here
    ''' checks that they form a valid date.
    ''' </summary>
    Public OptionsExpirationYear As Short
    Public OptionsExpirationMonth As Short
    Public OptionsExpirationDay As Short
    ''' <summary>
    ''' One-character value written after MarketTypeID. Unlike IsBlockOnly, it is passed to the
    ''' encoder without an IfNull fallback.
    ''' </summary>
    Public OverrideBlockMin As String
    Public NumOfCycles As Integer
    ''' <summary>
    ''' MinPrice and MaxPrice are the last two fields, each written as a long, after NumOfCycles.
    ''' </summary>
    Public MinPrice As Long
    Public MaxPrice As Long

    ''' <summary>
    ''' Used when building a message to send. It sets the message type and the Misc category, and
    ''' the fields stay at their defaults until the caller fills them.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactNewOptionStrategyDefinition, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Used for received data. It passes the message version and the raw bytes straight to the base
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactNewOptionStrategyDefinition, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Returns Strategy for every instance, whatever the field values are.
    ''' </summary>
    Public Overrides ReadOnly Property ContractType() As ContractType
        Get
            Return ContractType.Strategy
        End Get
    End Property

    ''' <summary>
    ''' Writes the fields into a MemoryStream in wire order and returns the bytes. Inserting,
    ''' removing or resizing a field here without the same change in ParseMessageBytes shifts every
    ''' later field when the bytes are read back.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim datastream As MemoryStream = New MemoryStream
        Dim binarywriter As BinaryWriter = New BinaryWriter(datastream)

        ' Integers take four bytes and strings take the exact width passed as the second argument,
        ' so the header before the leg count has a fixed size.
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.MarketID, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.UnderlyingMarketID, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Me.ContractSymbol, 35, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Me.TradingStatus, 1, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Me.OrderPriceDenominator, 1, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.IncrementPrice, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.IncrementQty, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.MinQty, binarywriter)

        ' The count byte is capped at 127. For example, with 130 legs it holds 127, the loop
        ' writes indexes 0 to 126, and the other 3 legs go into the trailing block. With no legs
        ' it writes 0 and the loop body never runs.
        MsgICEImpactMessageBase.EncodeByteValue(CByte(Math.Min(127, Me.Legs.Count)), binarywriter)
        For iLegIndex = 0 To Math.Min(127, Me.Legs.Count) - 1
            Dim objCurrentLeg As MsgICEImpactStrategyDefinitionBase.StrategyLeg = Me.Legs.Item(iLegIndex)

            ' The length byte is the constant LegBodyLen, not a measured size. The parser seeks
            ' from the start of this byte by that value, so it has to cover this byte plus every
            ' field written after it in the loop.
            MsgICEImpactMessageBase.EncodeByteValue(MsgICEImpactStrategyDefinitionBase.StrategyLeg.LegBodyLen, binarywriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegMarketID, binarywriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegUnderlyingMarketID, binarywriter)
            MsgICEImpactMessageBase.EncodeShortValue(objCurrentLeg.LegRatio, binarywriter)
            MsgICEImpactMessageBase.EncodeStringValue(objCurrentLeg.LegSide, 1, binarywriter)
            MsgICEImpactMessageBase.EncodeShortValue(objCurrentLeg.LegStrategyCode, binarywriter)

            ' The ratio numerators and denominators are written as raw integers, with no reduction
            ' or check for a zero denominator.
            MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegRatioQtyNumerator, binarywriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegRatioQtyDenominator, binarywriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegRatioPriceNumerator, binarywriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegRatioPriceDenominator, binarywriter)
        Next

        ' Unlike the leg count, this count is not capped and there is no overflow block. Under
        ' VB's default overflow checks, CByte raises OverflowException once there are more than
        ' 255 hedge legs.
        MsgICEImpactMessageBase.EncodeByteValue(CByte(Me.HedgeLegs.Count), binarywriter)
        For Each objCurrentHedgeLeg In Me.HedgeLegs
            ' HedgeBodyLen plays the same role as LegBodyLen: the parser seeks past each hedge
            ' record by this value, measured from this length byte.
            MsgICEImpactMessageBase.EncodeByteValue(MsgICEImpactStrategyDefinitionBase.HedgeDefinition.HedgeBodyLen, binarywriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentHedgeLeg.HedgeMarketID, binarywriter)
            MsgICEImpactMessageBase.EncodeStringValue(objCurrentHedgeLeg.HedgeSecurityType, 1, binarywriter)
            MsgICEImpactMessageBase.EncodeStringValue(objCurrentHedgeLeg.HedgeSide, 1, binarywriter)
            MsgICEImpactMessageBase.EncodeLongValue(objCurrentHedgeLeg.HedgePrice, binarywriter)
            MsgICEImpactMessageBase.EncodeStringValue(objCurrentHedgeLeg.HedgePriceDenominator, 1, binarywriter)
            ' A constant zero short fills a two-byte slot between the price denominator and
            ' HedgeStrategyCode. The parser reads the same two bytes before it reads the strategy
            ' code, so the slot must stay here.
            MsgICEImpactMessageBase.EncodeShortValue(0, binarywriter)
            MsgICEImpactMessageBase.EncodeShortValue(objCurrentHedgeLeg.HedgeStrategyCode, binarywriter)
            MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentHedgeLeg.HedgeDelta, binarywriter)
        Next

        ' Everything from here to the end is read by the parser with its Try readers, each given a
        ' default.
        MsgICEImpactMessageBase.EncodeShortValue(Me.SecuritySubType, binarywriter)
        ' IsBlockOnly through ContractSymbolExtra go through Message.IfNull with "" as the
        ' fallback. LegDealSupressed and IsTradable, written just after them, are passed to the
        ' encoder as they stand.
        MsgICEImpactMessageBase.EncodeStringValue(Message.IfNull(Me.IsBlockOnly, ""), 1, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Message.IfNull(Me.StrategySymbol, ""), 18, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Message.IfNull(Me.GTAllowed, ""), 1, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Message.IfNull(Me.MiFIDRegulatedMarket, ""), 1, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Message.IfNull(Me.DealPriceDenominator, ""), 1, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Message.IfNull(Me.SettlePriceDenominator, ""), 1, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Message.IfNull(Me.UnitQtyDenominator, ""), 1, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Message.IfNull(Me.TestMarketIndicator, ""), 1, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Message.IfNull(Me.ContractSymbolExtra, ""), 35, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Me.LegDealSupressed, 1, binarywriter)
        MsgICEImpactMessageBase.EncodeStringValue(Me.IsTradable, 1, binarywriter)

        ' OldNumOfCycles, the three expiration parts and the inherited MarketTypeID form five
        ' consecutive shorts, read back in that order.
        MsgICEImpactMessageBase.EncodeShortValue(Me.OldNumOfCycles, binarywriter)
        MsgICEImpactMessageBase.EncodeShortValue(Me.OptionsExpirationYear, binarywriter)
        MsgICEImpactMessageBase.EncodeShortValue(Me.OptionsExpirationMonth, binarywriter)
        MsgICEImpactMessageBase.EncodeShortValue(Me.OptionsExpirationDay, binarywriter)
        MsgICEImpactMessageBase.EncodeShortValue(Me.MarketTypeID, binarywriter)

        MsgICEImpactMessageBase.EncodeStringValue(Me.OverrideBlockMin, 1, binarywriter)

        ' Legs past index 126 are written here, after OverrideBlockMin, with a short count. They
        ' keep their order, so parsing appends them after the first 127 and Legs comes back in the
        ' same sequence. The count is always written, as 0 when there are 127 legs or fewer.
        ' CShort raises OverflowException under VB's default overflow checks once there are
        ' more than 32,894 legs (32,767 + 127).
        MsgICEImpactMessageBase.EncodeShortValue(CShort(Math.Max(0, Me.Legs.Count - 127)), binarywriter)
        ' With exactly 127 legs this block is skipped and only the zero count written above marks
        ' it.
        If Me.Legs.Count > 127 Then
            For iLegIndex = 127 To Me.Legs.Count - 1
                Dim objCurrentLeg As MsgICEImpactStrategyDefinitionBase.StrategyLeg = Me.Legs.Item(iLegIndex)

                ' Literal length for a trailing leg: 1 length byte + 4 LegMarketID + 2 LegRatio +
                ' 1 LegSide + 2 LegStrategyCode + 4×4 ratio integers = 26. That is where the
                ' parser's seek lands. LegUnderlyingMarketID is not part of this record.
                MsgICEImpactMessageBase.EncodeByteValue(26, binarywriter)
                MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegMarketID, binarywriter)
                MsgICEImpactMessageBase.EncodeShortValue(objCurrentLeg.LegRatio, binarywriter)
                MsgICEImpactMessageBase.EncodeStringValue(objCurrentLeg.LegSide, 1, binarywriter)
                MsgICEImpactMessageBase.EncodeShortValue(objCurrentLeg.LegStrategyCode, binarywriter)

                MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegRatioQtyNumerator, binarywriter)
                MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegRatioQtyDenominator, binarywriter)
                MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegRatioPriceNumerator, binarywriter)
                MsgICEImpactMessageBase.EncodeIntegerValue(objCurrentLeg.LegRatioPriceDenominator, binarywriter)
            Next
        End If

        ' NumOfCycles comes after the trailing legs, so its offset depends on how many there are.
        ' For example, 130 legs put 3×26 = 78 bytes of leg records, plus the 2-byte count, between
        ' OverrideBlockMin and this field.
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.NumOfCycles, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.MinPrice, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.MaxPrice, binarywriter)


        Return datastream.ToArray()
    End Function

    ''' <summary>
    ''' Reads the record front to back through a BinaryReader, mirroring BuildMessageBytes field for
    ''' field.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Runs before any field is read. Legs and hedge legs below are appended with Add, so the
        ' lists grow from whatever state this call leaves them in.
        InitMessageData()
        Using objBinaryReader As BinaryReader = New BinaryReader(New MemoryStream(pbData))
            Me.MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
            Me.UnderlyingMarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
            Me.ContractSymbol = MsgICEImpactMessageBase.ReadICEStringValue(objBinaryReader, 35)
            Me.TradingStatus = MsgICEImpactMessageBase.ReadICEStringValue(objBinaryReader, 1)
            Me.OrderPriceDenominator = MsgICEImpactMessageBase.ReadICEStringValue(objBinaryReader, 1)
            Me.IncrementPrice = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
            Me.IncrementQty = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
            Me.MinQty = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)

            ' A count of 0 skips the loop. The byte can hold up to 255, while the writer never
            ' puts more than 127 here.
            Dim iNumOfLegs As Integer = MsgICEImpactMessageBase.ReadICEByteValue(objBinaryReader)
            For iIndex As Integer = 1 To iNumOfLegs
                ' The start position is taken before the length byte, so start + length points
                ' just past the whole record, length byte included. For example, a record starting
                ' at position 90 with length 26 leaves the reader at 116.
                Dim iLegStartPos As Long = objBinaryReader.BaseStream.Position
                Dim iLegLen As Integer = MsgICEImpactMessageBase.ReadICEByteValue(objBinaryReader)
                Dim objCurrentLeg As New MsgICEImpactStrategyDefinitionBase.StrategyLeg
                objCurrentLeg.LegMarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentLeg.LegUnderlyingMarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentLeg.LegRatio = MsgICEImpactMessageBase.ReadICEShortValue(objBinaryReader)
                objCurrentLeg.LegSide = MsgICEImpactMessageBase.ReadICEStringValue(objBinaryReader, 1)
                objCurrentLeg.LegStrategyCode = MsgICEImpactMessageBase.ReadICEShortValue(objBinaryReader)

                objCurrentLeg.LegRatioQtyNumerator = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentLeg.LegRatioQtyDenominator = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentLeg.LegRatioPriceNumerator = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentLeg.LegRatioPriceDenominator = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)

                Me.Legs.Add(objCurrentLeg)
                ' The seek skips any bytes in the record beyond the fields read here, so a longer
                ' record still leaves the reader at the next one. A length smaller than the bytes
                ' read moves the reader back instead.
                objBinaryReader.BaseStream.Seek(iLegStartPos + iLegLen, SeekOrigin.Begin)
            Next

            ' Hedge legs use the same pattern: note the start position, read the length byte and
            ' fields, then seek to start + length.
            Dim iNumOfHedgeLegs As Integer = MsgICEImpactMessageBase.ReadICEByteValue(objBinaryReader)
            For iIndex As Integer = 1 To iNumOfHedgeLegs
                Dim iHedgeLegStartPos As Long = objBinaryReader.BaseStream.Position
                Dim iHedgeLegLen As Integer = MsgICEImpactMessageBase.ReadICEByteValue(objBinaryReader)
                Dim objCurrentHedgeLeg As New MsgICEImpactStrategyDefinitionBase.HedgeDefinition
                objCurrentHedgeLeg.HedgeMarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentHedgeLeg.HedgeSecurityType = MsgICEImpactMessageBase.ReadICEStringValue(objBinaryReader, 1)
                objCurrentHedgeLeg.HedgeSide = MsgICEImpactMessageBase.ReadICEStringValue(objBinaryReader, 1)
                objCurrentHedgeLeg.HedgePrice = MsgICEImpactMessageBase.ReadICELongValue(objBinaryReader)
                objCurrentHedgeLeg.HedgePriceDenominator = MsgICEImpactMessageBase.ReadICEStringValue(objBinaryReader, 1)
                ' These two bytes are the zero slot the writer puts before HedgeStrategyCode.
                ' HedgeDelta is assigned again from the four-byte integer two lines down, so that
                ' later value is the one kept.
                objCurrentHedgeLeg.HedgeDelta = MsgICEImpactMessageBase.ReadICEShortValue(objBinaryReader)
                objCurrentHedgeLeg.HedgeStrategyCode = MsgICEImpactMessageBase.ReadICEShortValue(objBinaryReader)
                objCurrentHedgeLeg.HedgeDelta = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)

                Me.HedgeLegs.Add(objCurrentHedgeLeg)
                objBinaryReader.BaseStream.Seek(iHedgeLegStartPos + iHedgeLegLen, SeekOrigin.Begin)
            Next

            ' SecuritySubType is read with the plain reader, and every field after it uses a Try
            ' reader with a default.
            Me.SecuritySubType = MsgICEImpactMessageBase.ReadICEShortValue(objBinaryReader)
            ' String fields from here on are given "" as their default, and the short fields below
            ' are given 0.
            Me.IsBlockOnly = Me.TryReadICEStringValue(objBinaryReader, 1, "")
            Me.StrategySymbol = Me.TryReadICEStringValue(objBinaryReader, 18, "")
            Me.GTAllowed = Me.TryReadICEStringValue(objBinaryReader, 1, "")
            Me.MiFIDRegulatedMarket = Me.TryReadICEStringValue(objBinaryReader, 1, "")
            Me.DealPriceDenominator = Me.TryReadICEStringValue(objBinaryReader, 1, "")
            Me.SettlePriceDenominator = Me.TryReadICEStringValue(objBinaryReader, 1, "")
            Me.UnitQtyDenominator = Me.TryReadICEStringValue(objBinaryReader, 1, "")
            Me.TestMarketIndicator = Me.TryReadICEStringValue(objBinaryReader, 1, "")
            Me.ContractSymbolExtra = Me.TryReadICEStringValue(objBinaryReader, 35, "")
            Me.LegDealSupressed = Me.TryReadICEStringValue(objBinaryReader, 1, "")
            Me.IsTradable = Me.TryReadICEStringValue(objBinaryReader, 1, "")
            Me.OldNumOfCycles = MsgICEImpactMessageBase.TryReadICEShortValue(objBinaryReader, 0)
            Me.OptionsExpirationYear = MsgICEImpactMessageBase.TryReadICEShortValue(objBinaryReader, 0)
            Me.OptionsExpirationMonth = MsgICEImpactMessageBase.TryReadICEShortValue(objBinaryReader, 0)
            Me.OptionsExpirationDay = MsgICEImpactMessageBase.TryReadICEShortValue(objBinaryReader, 0)
            Me.MarketTypeID = MsgICEImpactMessageBase.TryReadICEShortValue(objBinaryReader, 0)
            Me.OverrideBlockMin = Me.TryReadICEStringValue(objBinaryReader, 1, "")

            ' This is the count of trailing legs; it is given a default of 0, which means no loop.
            ' These legs are appended after the ones from the first block, so Legs keeps the order
            ' in which they were written.
            Dim iNumOfLegs2 As Integer = MsgICEImpactMessageBase.TryReadICEShortValue(objBinaryReader, 0)

            For iIndex As Integer = 1 To iNumOfLegs2
                Dim iLegStartPos As Long = objBinaryReader.BaseStream.Position
                ' As in the first block, the length byte counts itself, so the seek below measures
                ' from iLegStartPos.
                Dim iLegLen As Integer = MsgICEImpactMessageBase.ReadICEByteValue(objBinaryReader)

                Dim objCurrentLeg As New MsgICEImpactStrategyDefinitionBase.StrategyLeg
                ' No LegUnderlyingMarketID is read for a trailing leg, so that field keeps
                ' whatever value a new StrategyLeg starts with.
                objCurrentLeg.LegMarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentLeg.LegRatio = MsgICEImpactMessageBase.ReadICEShortValue(objBinaryReader)
                objCurrentLeg.LegSide = MsgICEImpactMessageBase.ReadICEStringValue(objBinaryReader, 1)
                objCurrentLeg.LegStrategyCode = MsgICEImpactMessageBase.ReadICEShortValue(objBinaryReader)

                objCurrentLeg.LegRatioQtyNumerator = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentLeg.LegRatioQtyDenominator = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentLeg.LegRatioPriceNumerator = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
                objCurrentLeg.LegRatioPriceDenominator = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)

                Me.Legs.Add(objCurrentLeg)
                objBinaryReader.BaseStream.Seek(iLegStartPos + iLegLen, SeekOrigin.Begin)
            Next

            ' The last three fields are given 0 as their default.
            Me.NumOfCycles = Me.TryReadICEIntegerValue(objBinaryReader, 0)
            Me.MinPrice = Me.TryReadICELongValue(objBinaryReader, 0L)
            Me.MaxPrice = Me.TryReadICELongValue(objBinaryReader, 0L)
        End Using
    End Sub

    ''' <summary>
    ''' Renders the current state as one XML element with attributes, plus a child element for each
    ''' leg and each hedge leg. It does not follow the binary field order.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDocument As New XmlDocument
        Dim objXMLNode As XmlNode

        ' The root element is named after the MessageType value.
        objXMLNode = objXMLDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDocument.AppendChild(objXMLNode)
        ' RequestSeqID, RequestMarketType and NumOfMarkets appear in the XML even though
        ' BuildMessageBytes does not write them.
        XMLUtil.SaveAttribute(objXMLNode, "RequestSeqID", Me.RequestSeqID.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "RequestMarketType", Me.RequestMarketType.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "NumOfMarkets", Me.NumOfMarkets.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "UnderlyingMarketID", Me.UnderlyingMarketID.ToString)
        ' ToString is called on ContractSymbol, ContractSymbolExtra, TradingStatus and
        ' OrderPriceDenominator, so each must be set and not Nothing when this runs.
        XMLUtil.SaveAttribute(objXMLNode, "ContractSymbol", Me.ContractSymbol.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "ContractSymbolExtra", Me.ContractSymbolExtra.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "TradingStatus", Me.TradingStatus.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "OrderPriceDenominator", Me.OrderPriceDenominator.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "IncrementPrice", Me.IncrementPrice.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "IncrementQty", Me.IncrementQty.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "MinQty", Me.MinQty.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "SecuritySubType", Me.SecuritySubType)

        ' All legs become StrategyLeg children in list order. The XML has no split at 127 like the
        ' binary form.
        For Each objCurrentLeg In Me.Legs
            Dim oLegNode As XmlNode = objXMLDocument.CreateNode(XmlNodeType.Element, "StrategyLeg", "")
            objXMLNode.AppendChild(oLegNode)
            XMLUtil.SaveAttribute(oLegNode, "LegMarketID", objCurrentLeg.LegMarketID)
            XMLUtil.SaveAttribute(oLegNode, "LegUnderlyingMarketID", objCurrentLeg.LegUnderlyingMarketID)
            XMLUtil.SaveAttribute(oLegNode, "LegRatio", objCurrentLeg.LegRatio)
            XMLUtil.SaveAttribute(oLegNode, "LegSide", objCurrentLeg.LegSide)
            XMLUtil.SaveAttribute(oLegNode, "LegStrategyCode", objCurrentLeg.LegStrategyCode)

            XMLUtil.SaveAttribute(oLegNode, "LegRatioQtyNumerator", objCurrentLeg.LegRatioQtyNumerator)
            XMLUtil.SaveAttribute(oLegNode, "LegRatioQtyDenominator", objCurrentLeg.LegRatioQtyDenominator)
            XMLUtil.SaveAttribute(oLegNode, "LegRatioPriceNumerator", objCurrentLeg.LegRatioPriceNumerator)
            XMLUtil.SaveAttribute(oLegNode, "LegRatioPriceDenominator", objCurrentLeg.LegRatioPriceDenominator)
        Next

        ' Each hedge leg becomes a HedgeDefinition child. The zero slot from the binary form has
        ' no attribute.
        For Each objCurrentHedgeLeg In Me.HedgeLegs
            Dim oHedgeLegNode As XmlNode = objXMLDocument.CreateNode(XmlNodeType.Element, "HedgeDefinition", "")
            objXMLNode.AppendChild(oHedgeLegNode)
            XMLUtil.SaveAttribute(oHedgeLegNode, "HedgeMarketID", objCurrentHedgeLeg.HedgeMarketID)
            XMLUtil.SaveAttribute(oHedgeLegNode, "HedgeSecurityType", objCurrentHedgeLeg.HedgeSecurityType)
            XMLUtil.SaveAttribute(oHedgeLegNode, "HedgeSide", objCurrentHedgeLeg.HedgeSide)
            XMLUtil.SaveAttribute(oHedgeLegNode, "HedgePrice", objCurrentHedgeLeg.HedgePrice)
            XMLUtil.SaveAttribute(oHedgeLegNode, "HedgePriceDenominator", objCurrentHedgeLeg.HedgePriceDenominator)
            XMLUtil.SaveAttribute(oHedgeLegNode, "HedgeDelta", objCurrentHedgeLeg.HedgeDelta)
            XMLUtil.SaveAttribute(oHedgeLegNode, "HedgeStrategyCode", objCurrentHedgeLeg.HedgeStrategyCode)
        Next

        ' The remaining scalar fields are passed straight to SaveAttribute, without ToString.
        XMLUtil.SaveAttribute(objXMLNode, "SecuritySubType", Me.SecuritySubType)
        XMLUtil.SaveAttribute(objXMLNode, "IsBlockOnly", Me.IsBlockOnly)
        XMLUtil.SaveAttribute(objXMLNode, "StrategySymbol", Me.StrategySymbol)
        XMLUtil.SaveAttribute(objXMLNode, "GTAllowed", Me.GTAllowed)
        XMLUtil.SaveAttribute(objXMLNode, "MiFIDRegulatedMarket", Me.MiFIDRegulatedMarket)
        XMLUtil.SaveAttribute(objXMLNode, "DealPriceDenominator", Me.DealPriceDenominator)
        XMLUtil.SaveAttribute(objXMLNode, "SettlePriceDenominator", Me.SettlePriceDenominator)
        XMLUtil.SaveAttribute(objXMLNode, "UnitQtyDenominator", Me.UnitQtyDenominator)
        XMLUtil.SaveAttribute(objXMLNode, "TestMarketIndicator", Me.TestMarketIndicator)
        XMLUtil.SaveAttribute(objXMLNode, "LegDealSupressed", Me.LegDealSupressed)
        XMLUtil.SaveAttribute(objXMLNode, "IsTradable", Me.IsTradable)

        XMLUtil.SaveAttribute(objXMLNode, "OldNumOfCycles", Me.OldNumOfCycles)
        XMLUtil.SaveAttribute(objXMLNode, "OptionsExpirationYear", Me.OptionsExpirationYear)
        XMLUtil.SaveAttribute(objXMLNode, "OptionsExpirationMonth", Me.OptionsExpirationMonth)
        XMLUtil.SaveAttribute(objXMLNode, "OptionsExpirationDay", Me.OptionsExpirationDay)
        XMLUtil.SaveAttribute(objXMLNode, "MarketTypeID", Me.MarketTypeID)
        XMLUtil.SaveAttribute(objXMLNode, "OverrideBlockMin", Me.OverrideBlockMin)

        XMLUtil.SaveAttribute(objXMLNode, "NumOfCycles", Me.NumOfCycles)
        XMLUtil.SaveAttribute(objXMLNode, "MinPrice", Me.MinPrice)
        XMLUtil.SaveAttribute(objXMLNode, "MaxPrice", Me.MaxPrice)

        ' Returns the markup of the root element and its children only, not a full XML document.
        Return objXMLNode.OuterXml
    End Function
End Class
