' Each class here models one message type and converts it between public fields, a binary payload
' and a one-element XML string. BuildMessageBytes writes the fields in a fixed order through the
' MsgICEImpactMessageBase encoders, and ParseMessageBytes reads them back in that same order. Any
' change to field order or to a string width must therefore be made on both sides. The
' parameterless constructor is for messages filled in and then serialized; the (version, bytes)
' constructor hands a received payload to the base class. The depth messages start their payload
' with MarketID; the two misc classes inherit MsgICEImpactMessageBase directly and do not encode
' it.
Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema

#Region " Depth Messages "

''' <summary>
''' Payload order: MarketID, AuctionDate (width 10), Time, Description (width 20), Round as a short,
''' two integer quantities, USDPrice, the IsBalanced and IsFinal flags (width 1 each), then GBPPrice
''' and EURPrice.
''' </summary>
Public Class MsgICEImpactFixingLockdownMessage
    Inherits MsgICEImpactMarketMessage

    ''' <summary>
    ''' Kept as raw text of fixed width 10; nothing here parses it into a date.
    ''' </summary>
    Public AuctionDate As String
    Public Time As Long
    Public Description As String
    Public Round As Int16
    Public AggBidQty As Integer
    Public AggOfferQty As Integer
    Public USDPrice As Long
    ''' <summary>
    ''' Both flags are single-character strings rather than Booleans, so callers compare characters
    ''' and never get True/False from this class.
    ''' </summary>
    Public IsBalanced As String
    Public IsFinal As String
    Public GBPPrice As Long
    Public EURPrice As Long

    ''' <summary>
    ''' Used for outgoing messages: set the public fields afterwards, then let the base class call
    ''' BuildMessageBytes.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactFixingLockdown, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' piMessageVersion and the raw bytes go straight to the base constructor; this class's layout
    ''' does not branch on the version.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.ICEImpactFixingLockdown, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Only the base state is reset; the fields declared here are left as they were and are
    ''' overwritten when ParseMessageBytes runs.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The write order and the widths 10, 20 and 1 must match ParseMessageBytes exactly, or every
    ''' field after the first mismatch is read from the wrong bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oDataStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oDataStream)

        MsgICEImpactMessageBase.EncodeIntegerValue(MarketID, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeStringValue(AuctionDate, 10, oBinaryWriter)

        MsgICEImpactMessageBase.EncodeLongValue(Time, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeStringValue(Description, 20, oBinaryWriter)

        MsgICEImpactMessageBase.EncodeShortValue(Round, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(AggBidQty, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(AggOfferQty, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(USDPrice, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeStringValue(IsBalanced, 1, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeStringValue(IsFinal, 1, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(GBPPrice, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(EURPrice, oBinaryWriter)

        Return oDataStream.ToArray
    End Function

    ''' <summary>
    ''' Reads without checking the remaining length first, so every field is mandatory in this
    ''' layout.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using oBinaryReader As New System.IO.BinaryReader(New System.IO.MemoryStream(pbData))
            MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)

            AuctionDate = MsgICEImpactMessageBase.ReadICEStringValue(oBinaryReader, 10)

            Time = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            Description = MsgICEImpactMessageBase.ReadICEStringValue(oBinaryReader, 20)
            Round = MsgICEImpactMessageBase.ReadICEShortValue(oBinaryReader)
            AggBidQty = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            AggOfferQty = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            USDPrice = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            IsBalanced = MsgICEImpactMessageBase.ReadICEStringValue(oBinaryReader, 1)
            IsFinal = MsgICEImpactMessageBase.ReadICEStringValue(oBinaryReader, 1)
            GBPPrice = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            EURPrice = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
        End Using
    End Sub

    ''' <summary>
    ''' Builds one element named after MessageType, with one attribute per field in payload order.
    ''' MarketID is passed as a string while the other numbers are passed as their own types.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument()
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)
        XMLUtil.SaveAttribute(oXMLNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(oXMLNode, "AuctionDate", AuctionDate)
        XMLUtil.SaveAttribute(oXMLNode, "Time", Time)
        XMLUtil.SaveAttribute(oXMLNode, "Description", Description)
        XMLUtil.SaveAttribute(oXMLNode, "Round", Round)
        XMLUtil.SaveAttribute(oXMLNode, "AggBidQty", AggBidQty)
        XMLUtil.SaveAttribute(oXMLNode, "AggOfferQty", AggOfferQty)
        XMLUtil.SaveAttribute(oXMLNode, "USDPrice", USDPrice)
        XMLUtil.SaveAttribute(oXMLNode, "IsBalanced", IsBalanced)
        XMLUtil.SaveAttribute(oXMLNode, "IsFinal", IsFinal)
        XMLUtil.SaveAttribute(oXMLNode, "GBPPrice", GBPPrice)
        XMLUtil.SaveAttribute(oXMLNode, "EURPrice", EURPrice)
        Return oXMLDoc.OuterXml
    End Function
End Class

''' <summary>
''' Payload order: MarketID, Currency (width 3), Price, PriceInGram, then one byte of decimal count
''' for each price. No code here scales the prices by those counts; the raw integers and the counts
''' travel side by side.
''' </summary>
Public Class MsgICEImpactFixingIndicativePriceMessage
    Inherits MsgICEImpactMarketMessage

    Public Currency As String
    Public Price As Long
    Public PriceInGram As Long
    ''' <summary>
    ''' A single byte, so the value stays in the range 0 to 255.
    ''' </summary>
    Public NumDecimalsPrice As Byte
    Public NumDecimalsPriceInGram As Byte

    Public Sub New()
        MyBase.New(MessageType.ICEImpactFixingIndicativePrice, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.ICEImpactFixingIndicativePrice, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Each byte-sized decimal count is written after both long prices, not next to its own price;
    ''' parsing relies on this grouping.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oDataStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oDataStream)

        MsgICEImpactMessageBase.EncodeIntegerValue(MarketID, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeStringValue(Currency, 3, oBinaryWriter)

        MsgICEImpactMessageBase.EncodeLongValue(Price, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(PriceInGram, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeByteValue(NumDecimalsPrice, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeByteValue(NumDecimalsPriceInGram, oBinaryWriter)

        Return oDataStream.ToArray
    End Function

    ''' <summary>
    ''' Mirrors BuildMessageBytes field for field. Currency is read with the same width 3 it was
    ''' written with.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using oBinaryReader As New System.IO.BinaryReader(New System.IO.MemoryStream(pbData))
            MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)

            Currency = MsgICEImpactMessageBase.ReadICEStringValue(oBinaryReader, 3)

            Price = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            PriceInGram = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            NumDecimalsPrice = MsgICEImpactMessageBase.ReadICEByteValue(oBinaryReader)
            NumDecimalsPriceInGram = MsgICEImpactMessageBase.ReadICEByteValue(oBinaryReader)
        End Using
    End Sub

    ''' <summary>
    ''' Unlike the lockdown message, MarketID is passed here as a number rather than as a string.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument()
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)
        XMLUtil.SaveAttribute(oXMLNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oXMLNode, "Currency", Currency)
        XMLUtil.SaveAttribute(oXMLNode, "Price", Price)
        XMLUtil.SaveAttribute(oXMLNode, "PriceInGram", PriceInGram)
        XMLUtil.SaveAttribute(oXMLNode, "NumDecimalsPrice", NumDecimalsPrice)
        XMLUtil.SaveAttribute(oXMLNode, "NumDecimalsPriceInGram", NumDecimalsPriceInGram)
        Return oXMLDoc.OuterXml
    End Function
End Class

''' <summary>
''' Payload order: MarketID, Status (width 1), AuctionEndTime, ThresholdImbalanceQty, DateTime.
''' </summary>
Public Class MsgICEImpactFixingTransitionMessage
    Inherits MsgICEImpactMarketMessage

    Public Status As String
    Public AuctionEndTime As Long
    Public ThresholdImbalanceQty As Integer
    ''' <summary>
    ''' Inside this class the name DateTime refers to this Long field, so the System.DateTime type
    ''' must be written in full wherever it is needed here.
    ''' </summary>
    Public DateTime As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactFixingTransition, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.ICEImpactFixingTransition, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' Five fields, with no optional tail and no version branch.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oDataStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oDataStream)

        MsgICEImpactMessageBase.EncodeIntegerValue(MarketID, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeStringValue(Status, 1, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(AuctionEndTime, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(ThresholdImbalanceQty, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(DateTime, oBinaryWriter)
        Return oDataStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the same five fields in the order BuildMessageBytes writes them.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using oBinaryReader As New System.IO.BinaryReader(New System.IO.MemoryStream(pbData))
            MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            Status = MsgICEImpactMessageBase.ReadICEStringValue(oBinaryReader, 1)
            AuctionEndTime = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            ThresholdImbalanceQty = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            DateTime = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument()
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)
        XMLUtil.SaveAttribute(oXMLNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(oXMLNode, "Status", Status)
        XMLUtil.SaveAttribute(oXMLNode, "AuctionEndTime", AuctionEndTime)
        XMLUtil.SaveAttribute(oXMLNode, "ThresholdImbalanceQty", ThresholdImbalanceQty)
        XMLUtil.SaveAttribute(oXMLNode, "DateTime", DateTime)
        Return oXMLDoc.OuterXml
    End Function
End Class

''' <summary>
''' End-of-day summary: MarketID, four integer volumes, five long prices, OpenInterest, DateTime,
''' and an optional trailing SettlementPrice2.
''' </summary>
Public Class MsgICEImpactEndOfDayMarketSummary
    Inherits MsgICEImpactMarketMessage

    Public Volume As Integer
    Public BlockVolume As Integer
    Public EFSVolume As Integer
    Public EFPVolume As Integer
    Public OpeningPrice As Long
    Public High As Long
    Public Low As Long
    Public VWAP As Long
    Public SettlementPriceWithDealPricePrecision As Long
    Public OpenInterest As Integer
    Public DateTime As Long
    ''' <summary>
    ''' May be absent from a received payload; see the length check in ParseMessageBytes.
    ''' </summary>
    Public SettlementPrice2 As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactEndOfDayMarketSummary, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.ICEImpactEndOfDayMarketSummary, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' SettlementPrice2 is always written, so a rebuilt message is one long longer than a received
    ''' payload that lacked it.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oDataStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oDataStream)
        MsgICEImpactMessageBase.EncodeIntegerValue(MarketID, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Volume, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(BlockVolume, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(EFSVolume, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(EFPVolume, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(OpeningPrice, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(High, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(Low, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(VWAP, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(SettlementPriceWithDealPricePrecision, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(OpenInterest, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(DateTime, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(SettlementPrice2, oBinaryWriter)

        Return oDataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        ' Resets base state before reading. Fields that the payload does not reach keep their
        ' prior values, because this reset does not touch them.
        InitMessageData()
        Using oBinaryReader As New System.IO.BinaryReader(New System.IO.MemoryStream(pbData))
            MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            Volume = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)

            BlockVolume = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            EFSVolume = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            EFPVolume = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            OpeningPrice = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            High = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            Low = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            VWAP = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            SettlementPriceWithDealPricePrecision = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            OpenInterest = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            DateTime = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            ' Reads SettlementPrice2 only when at least 8 bytes remain after DateTime, which is
            ' the size of one long. With 0 to 7 trailing bytes the field is left unassigned, which
            ' is 0 on a freshly constructed instance.
            If oBinaryReader.BaseStream.Length - oBinaryReader.BaseStream.Position >= 8 Then
                SettlementPrice2 = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Every field goes into the XML, including SettlementPrice2 when the payload did not carry it.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument()
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        XMLUtil.SaveAttribute(oXMLNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oXMLNode, "Volume", Volume)
        XMLUtil.SaveAttribute(oXMLNode, "BlockVolume", BlockVolume)
        XMLUtil.SaveAttribute(oXMLNode, "EFSVolume", EFSVolume)
        XMLUtil.SaveAttribute(oXMLNode, "EFPVolume", EFPVolume)
        XMLUtil.SaveAttribute(oXMLNode, "OpeningPrice", OpeningPrice)
        XMLUtil.SaveAttribute(oXMLNode, "High", High)
        XMLUtil.SaveAttribute(oXMLNode, "Low", Low)
        XMLUtil.SaveAttribute(oXMLNode, "VWAP", VWAP)
        XMLUtil.SaveAttribute(oXMLNode, "SettlementPriceWithDealPricePrecision", SettlementPriceWithDealPricePrecision)
        XMLUtil.SaveAttribute(oXMLNode, "OpenInterest", OpenInterest)
        XMLUtil.SaveAttribute(oXMLNode, "DateTime", DateTime)
        ' The attribute is named SettlementPrice, not SettlementPrice2, so anything reading the
        ' XML must use that name.
        XMLUtil.SaveAttribute(oXMLNode, "SettlementPrice", SettlementPrice2)
        Return oXMLDoc.OuterXml
    End Function
End Class

''' <summary>
''' Delete-order message whose tail depends on MessageVersion. TCP carries SentTime and
''' SecurityType; MULTICAST carries DateTime, SequenceWithinMillis and
''' RequestTradingEngineReceivedTimestamp. Any other version carries only MarketID and OrderID.
''' </summary>
Public Class MsgICEImpactDeleteOrder
    Inherits MsgICEImpactMarketMessage

    Public OrderID As Long
    Public SentTime As Long
    Public SecurityType As String
    ''' <summary>
    ''' A Long field that hides the System.DateTime type name inside this class.
    ''' </summary>
    Public DateTime As Long
    Public SequenceWithinMillis As Integer
    Public RequestTradingEngineReceivedTimestamp As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactDeleteOrder, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.ICEImpactDeleteOrder, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' SecurityType starts as an empty string, so the XML has a value for it even when a MULTICAST
    ''' payload never sets it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        SecurityType = String.Empty
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oDataStream As New System.IO.MemoryStream()
        Dim oBinaryWriter As New System.IO.BinaryWriter(oDataStream)
        MsgICEImpactMessageBase.EncodeIntegerValue(MarketID, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(OrderID, oBinaryWriter)
        ' The version is read from the instance, so it must be set before building; the same
        ' branch in ParseMessageBytes has to pick the same fields.
        Select Case MessageVersion
            Case ICEImpact.MessageVersion.TCP
                MsgICEImpactMessageBase.EncodeLongValue(SentTime, oBinaryWriter)
                MsgICEImpactMessageBase.EncodeStringValue(SecurityType, 1, oBinaryWriter)
            Case ICEImpact.MessageVersion.MULTICAST
                MsgICEImpactMessageBase.EncodeLongValue(DateTime, oBinaryWriter)
                MsgICEImpactMessageBase.EncodeIntegerValue(SequenceWithinMillis, oBinaryWriter)
                MsgICEImpactMessageBase.EncodeLongValue(RequestTradingEngineReceivedTimestamp, oBinaryWriter)
        End Select
        Return oDataStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        ' Resetting first keeps SecurityType empty for MULTICAST payloads instead of leaving a
        ' value from earlier use of the instance.
        InitMessageData()
        Using oBinaryReader As New System.IO.BinaryReader(New System.IO.MemoryStream(pbData))
            MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            OrderID = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
            ' The TCP and MULTICAST branches share no fields after OrderID, so reading with the
            ' wrong version misreads the tail.
            Select Case MessageVersion
                Case ICEImpact.MessageVersion.TCP
                    SentTime = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
                    SecurityType = MsgICEImpactMessageBase.ReadICEStringValue(oBinaryReader, 1)
                Case ICEImpact.MessageVersion.MULTICAST
                    DateTime = MsgICEImpactMessageBase.ReadICELongValue(oBinaryReader)
                    SequenceWithinMillis = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
                    ' The last MULTICAST field goes through TryReadICELongValue with 0 as its
                    ' fallback argument, unlike the mandatory reads before it.
                    RequestTradingEngineReceivedTimestamp = TryReadICELongValue(oBinaryReader, 0)
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Fields from both layouts are passed to SaveAttribute whatever the MessageVersion, so the XML
    ''' shape does not depend on the version.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument()
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        XMLUtil.SaveAttribute(oXMLNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(oXMLNode, "OrderID", OrderID.ToString())
        ' SentTime, SecurityType, DateTime and SequenceWithinMillis are passed with an extra False
        ' argument. MarketID, OrderID and the received timestamp are not.
        XMLUtil.SaveAttribute(oXMLNode, "SentTime", SentTime.ToString(), False)
        XMLUtil.SaveAttribute(oXMLNode, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(oXMLNode, "DateTime", DateTime.ToString(), False)
        XMLUtil.SaveAttribute(oXMLNode, "SequenceWithinMillis", SequenceWithinMillis.ToString(), False)
        XMLUtil.SaveAttribute(oXMLNode, "RequestTradingEngineReceivedTimestamp", RequestTradingEngineReceivedTimestamp.ToString())

        Return oXMLDoc.OuterXml
    End Function
End Class

''' <summary>
''' Payload: MarketID, Side (width 1), PriceLevelPosition as one byte, TimeStamp.
''' </summary>
Public Class MsgICEImpactDeletePriceLevel
    Inherits MsgICEImpactMarketMessage

    Public Side As String
    ''' <summary>
    ''' A single byte, so positions run from 0 to 255.
    ''' </summary>
    Public PriceLevelPosition As Byte
    Public TimeStamp As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactDeletePriceLevel, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.ICEImpactDeletePriceLevel, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' TimeStamp is always written, though the parser treats it as optional.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oDataStream As New System.IO.MemoryStream()
        Dim oBinaryWriter As New System.IO.BinaryWriter(oDataStream)
        MsgICEImpactMessageBase.EncodeIntegerValue(MarketID, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeStringValue(Side, 1, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeByteValue(PriceLevelPosition, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeLongValue(TimeStamp, oBinaryWriter)
        Return oDataStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using oBinaryReader As New System.IO.BinaryReader(New System.IO.MemoryStream(pbData))
            MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(oBinaryReader)
            Side = MsgICEImpactMessageBase.ReadICEStringValue(oBinaryReader, 1)
            PriceLevelPosition = MsgICEImpactMessageBase.ReadICEByteValue(oBinaryReader)
            ' TimeStamp is read through TryReadICELongValue with fallback 0, unlike the mandatory
            ' fields before it.
            TimeStamp = TryReadICELongValue(oBinaryReader, 0)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument()
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        XMLUtil.SaveAttribute(oXMLNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oXMLNode, "Side", Side)
        ' PriceLevelPosition is converted to a string here, while MarketID and TimeStamp are
        ' passed as numbers.
        XMLUtil.SaveAttribute(oXMLNode, "PriceLevelPosition", PriceLevelPosition.ToString())
        XMLUtil.SaveAttribute(oXMLNode, "TimeStamp", TimeStamp)

        Return oXMLDoc.OuterXml
    End Function
End Class

#End Region

#Region " Misc Messages "

''' <summary>
''' A misc message carrying a slice of another payload: three short header values (TotalLength,
''' FragmentOffset, FragmentLength), then the raw fragment bytes.
''' </summary>
Public Class MsgICEImpactFragmentWrapperMessage
    Inherits MsgICEImpactMessageBase

    ''' <summary>
    ''' Stored as Int16, so these lengths and offsets cannot exceed 32767.
    ''' </summary>
    Public TotalLength As Int16
    Public FragmentOffset As Int16
    Public FragmentLength As Int16
    Public FragmentBytes As Byte()

    Public Sub New()
        MyBase.New(MessageType.ICEImpactFragmentWrapperMessage, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.ICEImpactFragmentWrapperMessage, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oDataStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oDataStream)
        MsgICEImpactMessageBase.EncodeShortValue(TotalLength, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeShortValue(FragmentOffset, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeShortValue(FragmentLength, oBinaryWriter)
        ' The fragment is written as raw bytes, with no Encode helper and no length prefix. Its
        ' actual length is not checked against FragmentLength, and Nothing here makes
        ' BinaryWriter.Write throw.
        oBinaryWriter.Write(FragmentBytes)
        Return oDataStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Using oBinaryReader As New System.IO.BinaryReader(New System.IO.MemoryStream(pbData))
            TotalLength = MsgICEImpactMessageBase.ReadICEShortValue(oBinaryReader)
            FragmentOffset = MsgICEImpactMessageBase.ReadICEShortValue(oBinaryReader)
            FragmentLength = MsgICEImpactMessageBase.ReadICEShortValue(oBinaryReader)
            ' BinaryReader.ReadBytes returns fewer bytes when the stream ends early. If
            ' FragmentLength is 50 but only 30 bytes follow the header, FragmentBytes has 30
            ' elements while FragmentLength still says 50.
            FragmentBytes = oBinaryReader.ReadBytes(FragmentLength)
        End Using
    End Sub

    ''' <summary>
    ''' Only the three header values are rendered; the fragment bytes do not appear in the XML.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument()
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        XMLUtil.SaveAttribute(oXMLNode, "TotalLength", TotalLength)
        XMLUtil.SaveAttribute(oXMLNode, "FragmentOffset", FragmentOffset)
        XMLUtil.SaveAttribute(oXMLNode, "FragmentLength", FragmentLength)
        Return oXMLDoc.OuterXml
    End Function
End Class

''' <summary>
''' Error reply with RequestSeqID, a one-character Code, and Text of fixed width 100.
''' </summary>
Public Class MsgICEImpactErrorResponse
    Inherits MsgICEImpactMessageBase

    Public RequestSeqID As Integer
    Public Code As String
    Public Text As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactErrorResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.ICEImpactErrorResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The width 100 for Text must match the length used in ParseMessageBytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oDataStream As New System.IO.MemoryStream
        Dim oBinaryWriter As New System.IO.BinaryWriter(oDataStream)
        MsgICEImpactMessageBase.EncodeIntegerValue(RequestSeqID, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeStringValue(Code, 1, oBinaryWriter)
        MsgICEImpactMessageBase.EncodeStringValue(Text, 100, oBinaryWriter)
        Return oDataStream.ToArray()
    End Function

    ''' <summary>
    ''' Decodes at fixed offsets instead of through a stream reader: RequestSeqID at 0, Code at 4,
    ''' and Text from 5 for 100 bytes, through byte 104. These offsets assume a 4-byte integer and a
    ''' 1-byte Code, in the order BuildMessageBytes writes them.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        RequestSeqID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)
        Code = MsgICEImpactMessageBase.DecodeStringValue(pbData, 4, 1)
        Text = MsgICEImpactMessageBase.DecodeStringValue(pbData, 5, 100)
    End Sub

    ''' <summary>
    ''' RequestSeqID is passed as a string. Code and Text are used as decoded, with no trimming
    ''' here.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument()
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)

        XMLUtil.SaveAttribute(oXMLNode, "RequestSeqID", RequestSeqID.ToString())
        XMLUtil.SaveAttribute(oXMLNode, "Code", Code)
        XMLUtil.SaveAttribute(oXMLNode, "Text", Text)
        Return oXMLDoc.OuterXml
    End Function
End Class

#End Region
