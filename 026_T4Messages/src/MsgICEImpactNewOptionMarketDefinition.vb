' Represents one option market definition message and converts it among three forms: a flat byte
' payload, the public fields, and an XML element. BuildMessageBytes writes the 39 fields in a
' fixed sequence, and ParseMessageBytes reads them back in that same sequence, so the two lists
' must change together, field for field and width for width. Parsing first resets the fields
' through InitMessageData and then fills them; the last 16 fields are read with fallback values.
' BuildMessageXML emits the current field values as attributes of a single element, in the binary
' order.
Imports System.Xml

Partial Public Class MsgICEImpactNewOptionMarketDefinition
    Inherits MsgICEImpactMessageBase
#Region "Member variables"
    ''' <summary>
    ''' Market ID, 10
    ''' </summary>
    Public MarketID As Integer
    ''' <summary>
    ''' Underlying Market ID, 20
    ''' </summary>
    Public UnderlyingMarketID As Integer
    ''' <summary>
    ''' Contract Symbol, 30
    ''' </summary>
    Public ContractSymbol As String
    ''' <summary>
    ''' Trading Status, 40
    ''' </summary>
    Public TradingStatus As String
    ''' <summary>
    ''' Order Price Denominator, 50
    ''' </summary>
    Public OrderPriceDenominator As String
    ''' <summary>
    ''' Increment Qty, 60
    ''' </summary>
    Public IncrementQty As Integer
    ''' <summary>
    ''' Lot Size, 70
    ''' </summary>
    Public LotSize As Integer
    ''' <summary>
    ''' Market Desc, 80
    ''' </summary>
    Public MarketDesc As String
    ''' <summary>
    ''' Option Type, 90
    ''' </summary>
    Public OptionType As String
    ''' <summary>
    ''' Strike Price, 100
    ''' </summary>
    Public StrikePrice As Long
    ''' <summary>
    ''' Deal Price Denominator, 110
    ''' </summary>
    Public DealPriceDenominator As String
    ''' <summary>
    ''' Min Qty, 120
    ''' </summary>
    Public MinQty As Integer
    ''' <summary>
    ''' Currency, 130
    ''' </summary>
    Public Currency As String
    ''' <summary>
    ''' Num Decimals Strike Price, 140
    ''' </summary>
    Public NumDecimalsStrikePrice As String
    ''' <summary>
    ''' Min Options Price, 150
    ''' </summary>
    Public MinOptionsPrice As Long
    ''' <summary>
    ''' Max Options Price, 160
    ''' </summary>
    Public MaxOptionsPrice As Long
    ''' <summary>
    ''' Increment Premium Price, 170
    ''' </summary>
    Public IncrementPremiumPrice As Integer
    ''' <summary>
    ''' Options Expiration Year, 180
    ''' </summary>
    Public OptionsExpirationYear As Short
    ''' <summary>
    ''' Options Expiration Month, 190
    ''' </summary>
    Public OptionsExpirationMonth As Short
    ''' <summary>
    ''' Options Expiration Day, 200
    ''' </summary>
    Public OptionsExpirationDay As Short
    ''' <summary>
    ''' Options Settlement Type, 210
    ''' </summary>
    Public OptionsSettlementType As String
    ''' <summary>
    ''' Options Expiration Type, 220
    ''' </summary>
    Public OptionsExpirationType As String
    ''' <summary>
    ''' Hedge Market ID, 230
    ''' </summary>
    Public HedgeMarketID As Integer
    ''' <summary>
    ''' Settle Price Denominator, 250
    ''' </summary>
    Public SettlePriceDenominator As String
    ''' <summary>
    ''' Unit Qty Denominator, 270
    ''' </summary>
    Public UnitQtyDenominator As String
    ''' <summary>
    ''' Tick Value, 280
    ''' </summary>
    Public TickValue As Long
    ''' <summary>
    ''' Flex Allowed, 290
    ''' </summary>
    Public FlexAllowed As String
    ''' <summary>
    ''' Settlement Type, 300
    ''' </summary>
    Public SettlementType As String
    ''' <summary>
    ''' Is Block Only, 310
    ''' </summary>
    Public IsBlockOnly As String
    ''' <summary>
    ''' GT Allowed, 320
    ''' </summary>
    Public GTAllowed As String
    ''' <summary>
    ''' Cross Order Supported, 330
    ''' </summary>
    Public CrossOrderSupported As String
    ''' <summary>
    ''' Guaranteed Cross Supported, 340
    ''' </summary>
    Public GuaranteedCrossSupported As String
    ''' <summary>
    ''' Unit Of Measure, 360
    ''' </summary>
    Public UnitOfMeasure As String
    ''' <summary>
    ''' MiFID Regulated Market, 390
    ''' </summary>
    Public MiFIDRegulatedMarket As String
    ''' <summary>
    ''' Screen Last Trade Date, 400
    ''' </summary>
    Public ScreenLastTradeDate As Date?
    ''' <summary>
    ''' 410
    ''' </summary>
    Public IsTradable As String
    ''' <summary>
    ''' 420
    ''' </summary>
    Public OldNumOfCycles As Short
    ''' <summary>
    ''' 430
    ''' </summary>
    Public MarketTypeID As Short
    ''' <summary>
    ''' 440
    ''' </summary>
    Public NumOfCycles As Integer
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Creates a message of this type in the Misc category, for the caller to fill in before
    ''' building its bytes or XML.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactNewOptionMarketDefinition, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Passes the same type and category as the other constructor, and also forwards the message
    ''' version and raw payload bytes to the base constructor.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactNewOptionMarketDefinition, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region
#Region "Base class implementation"
    ''' <summary>
    ''' Inits all message's data fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Init all message fields
        BaseInitMessageData()
        ' IsTradable is the one field this class sets itself, to an empty string; all other fields
        ' are left to BaseInitMessageData.
        IsTradable = ""
    End Sub

    ''' <summary>
    ''' Serializes the fields by writing each one, in declaration order, through the base encoders
    ''' into a memory stream. The order and the string widths here define the payload layout that
    ''' ParseMessageBytes expects.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mStream As New System.IO.MemoryStream
        Dim bw As New System.IO.BinaryWriter(mStream)

        EncodeIntegerValue(MarketID, bw)
        EncodeIntegerValue(UnderlyingMarketID, bw)
        ' The width argument fixes each string's slot in the layout. The widths across this method
        ' sum to 257 (70 + 120 + 20 + 30 plus seventeen 1s), and each must match the width passed
        ' to the reader for the same field.
        EncodeStringValue(ContractSymbol, 70, bw)
        EncodeStringValue(TradingStatus, 1, bw)
        EncodeStringValue(OrderPriceDenominator, 1, bw)
        EncodeIntegerValue(IncrementQty, bw)
        EncodeIntegerValue(LotSize, bw)
        EncodeStringValue(MarketDesc, 120, bw)
        EncodeStringValue(OptionType, 1, bw)
        ' StrikePrice is written as a Long, as are MinOptionsPrice, MaxOptionsPrice and TickValue,
        ' while NumDecimalsStrikePrice travels separately as a one-wide string.
        EncodeLongValue(StrikePrice, bw)
        EncodeStringValue(DealPriceDenominator, 1, bw)
        EncodeIntegerValue(MinQty, bw)
        EncodeStringValue(Currency, 20, bw)
        EncodeStringValue(NumDecimalsStrikePrice, 1, bw)
        EncodeLongValue(MinOptionsPrice, bw)
        EncodeLongValue(MaxOptionsPrice, bw)
        EncodeIntegerValue(IncrementPremiumPrice, bw)
        ' The expiration date is carried as three separate Shorts for year, month and day rather
        ' than as one date value, unlike ScreenLastTradeDate further down.
        EncodeShortValue(OptionsExpirationYear, bw)
        EncodeShortValue(OptionsExpirationMonth, bw)
        EncodeShortValue(OptionsExpirationDay, bw)
        EncodeStringValue(OptionsSettlementType, 1, bw)
        EncodeStringValue(OptionsExpirationType, 1, bw)
        ' HedgeMarketID is the last field that ParseMessageBytes reads with a plain reader; every
        ' field written after it is read back with a fallback.
        EncodeIntegerValue(HedgeMarketID, bw)
        EncodeStringValue(SettlePriceDenominator, 1, bw)
        EncodeStringValue(UnitQtyDenominator, 1, bw)
        EncodeLongValue(TickValue, bw)
        EncodeStringValue(FlexAllowed, 1, bw)
        EncodeStringValue(SettlementType, 1, bw)
        EncodeStringValue(IsBlockOnly, 1, bw)
        EncodeStringValue(GTAllowed, 1, bw)
        EncodeStringValue(CrossOrderSupported, 1, bw)
        EncodeStringValue(GuaranteedCrossSupported, 1, bw)
        EncodeStringValue(UnitOfMeasure, 30, bw)
        EncodeStringValue(MiFIDRegulatedMarket, 1, bw)
        ' ScreenLastTradeDate is nullable, so EncodeDateValue receives a Date? that may hold no
        ' value.
        EncodeDateValue(ScreenLastTradeDate, bw)
        EncodeStringValue(IsTradable, 1, bw)
        EncodeShortValue(OldNumOfCycles, bw)
        EncodeShortValue(MarketTypeID, bw)
        ' NumOfCycles is the final field here, and ParseMessageBytes and BuildMessageXML end with
        ' it too, which keeps the three lists aligned.
        EncodeIntegerValue(NumOfCycles, bw)

        ' ToArray copies every byte written to the stream, regardless of the stream's current
        ' position.
        Return mStream.ToArray()
    End Function

    ''' <summary>
    ''' Rebuilds the fields from a payload by reading them in exactly the sequence BuildMessageBytes
    ''' writes them. InitMessageData runs first, so if a read fails partway, the fields not yet
    ''' reached hold their initialized values rather than values from an earlier parse.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        ' Init all message fields
        InitMessageData()

        ' Disposing the reader at the end of the block also closes the MemoryStream wrapped around
        ' pbData.
        Using br As System.IO.BinaryReader = New System.IO.BinaryReader(New System.IO.MemoryStream(pbData))
            ' Each read consumes its field's bytes and advances the reader, so one mismatched
            ' width or type here shifts every later field.
            MarketID = ReadICEIntegerValue(br)
            UnderlyingMarketID = ReadICEIntegerValue(br)
            ContractSymbol = ReadICEStringValue(br, 70)
            TradingStatus = ReadICEStringValue(br, 1)
            OrderPriceDenominator = ReadICEStringValue(br, 1)
            IncrementQty = ReadICEIntegerValue(br)
            LotSize = ReadICEIntegerValue(br)
            MarketDesc = ReadICEStringValue(br, 120)
            OptionType = ReadICEStringValue(br, 1)
            StrikePrice = ReadICELongValue(br)
            DealPriceDenominator = ReadICEStringValue(br, 1)
            MinQty = ReadICEIntegerValue(br)
            Currency = ReadICEStringValue(br, 20)
            NumDecimalsStrikePrice = ReadICEStringValue(br, 1)
            MinOptionsPrice = ReadICELongValue(br)
            MaxOptionsPrice = ReadICELongValue(br)
            IncrementPremiumPrice = ReadICEIntegerValue(br)
            OptionsExpirationYear = ReadICEShortValue(br)
            OptionsExpirationMonth = ReadICEShortValue(br)
            OptionsExpirationDay = ReadICEShortValue(br)
            OptionsSettlementType = ReadICEStringValue(br, 1)
            OptionsExpirationType = ReadICEStringValue(br, 1)
            ' The 23 fields from MarketID through HedgeMarketID use plain readers with no fallback
            ' value.
            HedgeMarketID = ReadICEIntegerValue(br)
            ' From here to the end, each field is read with a Try reader that is given a fallback
            ' value: an empty string for strings and 0 for numbers.
            SettlePriceDenominator = TryReadICEStringValue(br, 1, "")
            UnitQtyDenominator = TryReadICEStringValue(br, 1, "")
            TickValue = TryReadICELongValue(br, 0L)
            FlexAllowed = TryReadICEStringValue(br, 1, "")
            SettlementType = TryReadICEStringValue(br, 1, "")
            IsBlockOnly = TryReadICEStringValue(br, 1, "")
            GTAllowed = TryReadICEStringValue(br, 1, "")
            CrossOrderSupported = TryReadICEStringValue(br, 1, "")
            GuaranteedCrossSupported = TryReadICEStringValue(br, 1, "")
            UnitOfMeasure = TryReadICEStringValue(br, 30, "")
            MiFIDRegulatedMarket = TryReadICEStringValue(br, 1, "")
            ' The fallback here is Date.MinValue, so when it applies, the nullable field holds
            ' that date rather than Nothing.
            ScreenLastTradeDate = TryReadICEDateValue(br, Date.MinValue)
            IsTradable = TryReadICEStringValue(br, 1, "")
            OldNumOfCycles = TryReadICEShortValue(br, 0)
            MarketTypeID = TryReadICEShortValue(br, 0)
            ' NumOfCycles is the last of the 16 fields read with a fallback, matching the final
            ' write in BuildMessageBytes.
            NumOfCycles = TryReadICEIntegerValue(br, 0)
        End Using
    End Sub

    ''' <summary>
    ''' Renders the fields as attributes of one element and returns that element's markup, with the
    ''' fields in the same order as the binary layout.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As XmlDocument = New XmlDocument
        Dim objNode As XmlNode

        ' Create the root node
        objNode = objXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        ' Attaches the element as the document root; only the element's OuterXml is returned, not
        ' the document itself.
        objXMLDoc.AppendChild(objNode)

        ' Create attributes
        XMLUtil.SaveAttribute(objNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(objNode, "UnderlyingMarketID", UnderlyingMarketID)
        XMLUtil.SaveAttribute(objNode, "ContractSymbol", ContractSymbol)
        XMLUtil.SaveAttribute(objNode, "TradingStatus", TradingStatus)
        XMLUtil.SaveAttribute(objNode, "OrderPriceDenominator", OrderPriceDenominator)
        XMLUtil.SaveAttribute(objNode, "IncrementQty", IncrementQty)
        XMLUtil.SaveAttribute(objNode, "LotSize", LotSize)
        XMLUtil.SaveAttribute(objNode, "MarketDesc", MarketDesc)
        XMLUtil.SaveAttribute(objNode, "OptionType", OptionType)
        XMLUtil.SaveAttribute(objNode, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(objNode, "DealPriceDenominator", DealPriceDenominator)
        XMLUtil.SaveAttribute(objNode, "MinQty", MinQty)
        XMLUtil.SaveAttribute(objNode, "Currency", Currency)
        XMLUtil.SaveAttribute(objNode, "NumDecimalsStrikePrice", NumDecimalsStrikePrice)
        XMLUtil.SaveAttribute(objNode, "MinOptionsPrice", MinOptionsPrice)
        XMLUtil.SaveAttribute(objNode, "MaxOptionsPrice", MaxOptionsPrice)
        XMLUtil.SaveAttribute(objNode, "IncrementPremiumPrice", IncrementPremiumPrice)
        ' The expiration date appears as three separate attributes, mirroring the three Shorts in
        ' the payload.
        XMLUtil.SaveAttribute(objNode, "OptionsExpirationYear", OptionsExpirationYear)
        XMLUtil.SaveAttribute(objNode, "OptionsExpirationMonth", OptionsExpirationMonth)
        XMLUtil.SaveAttribute(objNode, "OptionsExpirationDay", OptionsExpirationDay)
        XMLUtil.SaveAttribute(objNode, "OptionsSettlementType", OptionsSettlementType)
        XMLUtil.SaveAttribute(objNode, "OptionsExpirationType", OptionsExpirationType)
        XMLUtil.SaveAttribute(objNode, "HedgeMarketID", HedgeMarketID)
        XMLUtil.SaveAttribute(objNode, "SettlePriceDenominator", SettlePriceDenominator)
        XMLUtil.SaveAttribute(objNode, "UnitQtyDenominator", UnitQtyDenominator)
        XMLUtil.SaveAttribute(objNode, "TickValue", TickValue)
        XMLUtil.SaveAttribute(objNode, "FlexAllowed", FlexAllowed)
        XMLUtil.SaveAttribute(objNode, "SettlementType", SettlementType)
        XMLUtil.SaveAttribute(objNode, "IsBlockOnly", IsBlockOnly)
        XMLUtil.SaveAttribute(objNode, "GTAllowed", GTAllowed)
        XMLUtil.SaveAttribute(objNode, "CrossOrderSupported", CrossOrderSupported)
        XMLUtil.SaveAttribute(objNode, "GuaranteedCrossSupported", GuaranteedCrossSupported)
        XMLUtil.SaveAttribute(objNode, "UnitOfMeasure", UnitOfMeasure)
        XMLUtil.SaveAttribute(objNode, "MiFIDRegulatedMarket", MiFIDRegulatedMarket)
        ' ScreenLastTradeDate is passed as a Date?, so XMLUtil.SaveAttribute receives a value that
        ' may be empty.
        XMLUtil.SaveAttribute(objNode, "ScreenLastTradeDate", ScreenLastTradeDate)
        XMLUtil.SaveAttribute(objNode, "IsTradable", IsTradable)
        XMLUtil.SaveAttribute(objNode, "OldNumOfCycles", OldNumOfCycles)
        XMLUtil.SaveAttribute(objNode, "MarketTypeID", MarketTypeID)
        XMLUtil.SaveAttribute(objNode, "NumOfCycles", NumOfCycles)
        ' OuterXml gives just the root element with its attributes, with no XML declaration.
        Return objNode.OuterXml
    End Function
#End Region
End Class
