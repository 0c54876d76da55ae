''' <summary>
''' Defines ICE Impact message classes that move market data between public fields, a fixed-width
''' binary body and an XML element: market-data replies (index prices, market event, market
''' snapshot, option-order snapshot) and two market-data requests. Outbound messages are built with
''' the parameterless constructor, filled in, then serialized by BuildMessageBytes; inbound ones
''' come through the parse constructor, and ParseMessageBytes reads fields back in exactly the order
''' BuildMessageBytes writes them. Parsing takes one of two forms: a BinaryReader that advances
''' field by field, or Decode calls at hard-coded byte offsets. MsgICEImpactMarketMessage supplies
''' MarketID and MsgSequenceNumber to the market-scoped classes and resets them through
''' BaseInitMessageData. BuildMessageXML renders each message as an element named after MessageType,
''' with one attribute per field.
''' </summary>
Public Class MsgICEImpactMarkerIndexPrices
    Inherits MsgICEImpactMarketMessage

    Public Price As Long
    Public ShortName As String
    Public PublishedDateTime As Long
    Public ValuationDate As String
    ''' <summary>
    ''' Status and IndexPriceDenominator are each one character wide on the wire.
    ''' </summary>
    Public Status As String
    Public IndexPriceDenominator As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarkerIndexPrices, MessageCategory.Misc)

    End Sub

    ''' <summary>
    ''' Parse constructor
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As [Byte])
        MyBase.New(MessageType.ICEImpactMarkerIndexPrices, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        ' Text fields start empty rather than Nothing, so a fresh instance has a value to write
        ' for each of them in both the binary body and the XML.
        ShortName = String.Empty
        ValuationDate = String.Empty
        Status = String.Empty
        IndexPriceDenominator = String.Empty

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)
        ' Layout: MarketID, Price, a 30-character ShortName, PublishedDateTime, a 10-character
        ' ValuationDate, a 1-character Status, a zero filler integer and a 1-character
        ' IndexPriceDenominator; ParseMessageBytes must read in exactly this order.
        EncodeIntegerValue(MarketID, bw)
        EncodeLongValue(Price, bw)
        EncodeStringValue(ShortName, 30, bw)
        EncodeLongValue(PublishedDateTime, bw)
        EncodeStringValue(ValuationDate, 10, bw)
        EncodeStringValue(Status, 1, bw)
        ' This filler integer has no field behind it; it only keeps IndexPriceDenominator at the
        ' position the parser expects, and the parser skips it with a read whose result is
        ' discarded.
        EncodeIntegerValue(0, bw)
        EncodeStringValue(IndexPriceDenominator, 1, bw)
        Return ms.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As [Byte])

        ' Reset before reading, so the instance starts from default values, then each field is
        ' filled in write order.
        InitMessageData()

        ' The reader advances by each field's width, so there are no explicit offsets here; the
        ' Using blocks dispose the reader and stream even if a read throws.
        Using ms As New IO.MemoryStream(pbData)
            Using br As New IO.BinaryReader(ms)
                MarketID = ReadICEIntegerValue(br)
                Price = ReadICELongValue(br)
                ShortName = ReadICEStringValue(br, 30)
                PublishedDateTime = ReadICELongValue(br)
                ValuationDate = ReadICEStringValue(br, 10)
                Status = ReadICEStringValue(br, 1)
                ReadICEIntegerValue(br) 'read padding
                IndexPriceDenominator = ReadICEStringValue(br, 1)
            End Using
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        ' The root element is named after MessageType and gets one attribute per field, with none
        ' for the filler; only this element's OuterXml is returned, with no XML declaration.
        Dim oMsgNode As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsgNode)
        XMLUtil.SaveAttribute(oMsgNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oMsgNode, "Price", Price)
        XMLUtil.SaveAttribute(oMsgNode, "ShortName", ShortName)
        XMLUtil.SaveAttribute(oMsgNode, "PublishedDateTime", PublishedDateTime)
        XMLUtil.SaveAttribute(oMsgNode, "ValuationDate", ValuationDate)
        XMLUtil.SaveAttribute(oMsgNode, "Status", Status)
        XMLUtil.SaveAttribute(oMsgNode, "IndexPriceDenominator", IndexPriceDenominator)

        Return oMsgNode.OuterXml

    End Function

End Class ' MsgICEImpactMarkerIndexPrices

''' <summary>
''' Request for market data on a list of markets; the IDs travel as one comma-joined text field of
''' 700 characters, followed by the depth and option flag.
''' </summary>
Public Class MsgICEImpactMarketDataByMarketID
    Inherits MsgICEImpactRequestMessageBase

    ''' <summary>
    ''' Elements must be Strings: BuildMessageBytes converts the list with ToArray(GetType(String)),
    ''' which throws InvalidCastException for any other element type, such as a boxed Integer.
    ''' </summary>
    Public MarketIDs As ArrayList
    Public MarketDepth As Short
    Public GetOptionMessages As Boolean

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketDataByMarketID, MessageCategory.Misc)

    End Sub

    ''' <summary>
    ''' Parse constructor
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As [Byte])
        MyBase.New(MessageType.ICEImpactMarketDataByMarketID, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()
        ' A new empty list replaces any previous one, so the request starts with no IDs.
        MarketIDs = New ArrayList

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        ' Layout by offset: RequestSeqID takes 4 bytes at 0, the ID text 700 characters at 4,
        ' MarketDepth 2 bytes at 704 and GetOptionMessages sits at 706; the fixed offsets in
        ' ParseMessageBytes depend on these widths.
        EncodeIntegerValue(RequestSeqID, bw)
        ' For IDs "101" and "205" the text is "101,205"; an empty list gives an empty string.
        EncodeStringValue(String.Join(",", CType(MarketIDs.ToArray(GetType(String)), String())), 700, bw)
        EncodeShortValue(MarketDepth, bw)
        EncodeBooleanValue(GetOptionMessages, bw)

        Return ms.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As [Byte])

        ' This parser reads at fixed offsets in pbData instead of through a reader and does not
        ' call InitMessageData, so the list is rebuilt here directly.
        MarketIDs = New ArrayList

        RequestSeqID = DecodeIntegerValue(pbData, 0)
        Dim sMarketIDs As String = DecodeStringValue(pbData, 4, 700)
        MarketIDs.Clear()
        ' Split keeps empty pieces: empty text gives a one-item list holding an empty string, and
        ' "101,,205" gives three items with an empty middle one.
        MarketIDs.AddRange(sMarketIDs.Split(","c))
        MarketDepth = DecodeShortValue(pbData, 704)
        GetOptionMessages = DecodeBooleanValue(pbData, 706)

    End Sub

    ''' <summary>
    ''' RequestSeqID, MarketDepth and the flag become attributes; the IDs are written as child
    ''' elements below.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oMsgNode As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsgNode)
        XMLUtil.SaveAttribute(oMsgNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "MarketDepth", MarketDepth.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "GetOptionMessages", GetOptionMessages.ToString)

        ' Each ID becomes its own MarketID child element with an id attribute, so an empty list
        ' adds no children.
        For Each sMarketID As String In MarketIDs
            Dim oNode As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, "MarketID", "")
            oMsgNode.AppendChild(oNode)
            XMLUtil.SaveAttribute(oNode, "id", sMarketID)
        Next

        Return oMsgNode.OuterXml

    End Function

End Class ' end class MsgICEImpactMarketDataByMarketID

''' <summary>
''' Request for market data on one market-type number; it has the same shape as the by-ID request,
''' but a 2-byte MarketTypeID replaces the 700-character ID list.
''' </summary>
Public Class MsgICEImpactMarketDataByMarketType
    Inherits MsgICEImpactRequestMessageBase

    Public MarketTypeID As Short
    Public MarketDepth As Short
    Public GetOptionMessages As Boolean

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketDataByMarketType, MessageCategory.Misc)

    End Sub

    ''' <summary>
    ''' Parse constructor
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As [Byte])
        MyBase.New(MessageType.ICEImpactMarketDataByMarketType, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' Only the base request defaults are set; MarketTypeID, MarketDepth and GetOptionMessages keep
    ''' their current values, which on a new instance are 0, 0 and False.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)
        ' The body is 4 + 2 + 2 bytes followed by the flag, and ParseMessageBytes reads it back at
        ' offsets 0, 4, 6 and 8.
        EncodeIntegerValue(RequestSeqID, bw)
        EncodeShortValue(MarketTypeID, bw)
        EncodeShortValue(MarketDepth, bw)
        EncodeBooleanValue(GetOptionMessages, bw)

        Return ms.ToArray


    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As [Byte])

        RequestSeqID = DecodeIntegerValue(pbData, 0)
        MarketTypeID = DecodeShortValue(pbData, 4)
        MarketDepth = DecodeShortValue(pbData, 6)
        GetOptionMessages = DecodeBooleanValue(pbData, 8)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oMsgNode As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsgNode)
        XMLUtil.SaveAttribute(oMsgNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "MarketTypeID", MarketTypeID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "MarketDepth", MarketDepth.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "GetOptionMessages", GetOptionMessages.ToString)

        Return oMsgNode.OuterXml

    End Function

End Class ' MsgICEImpactMarketDataByMarketType

''' <summary>
''' Market event notice carrying a one-character EventType and a Long timestamp for one MarketID.
''' </summary>
Public Class MsgICEImpactMarketEvent
    Inherits MsgICEImpactMarketMessage

    Public EventType As String
    ''' <summary>
    ''' A raw Long written and read as 8 bytes with no conversion to System.DateTime; the brackets
    ''' make the name refer to this field.
    ''' </summary>
    Public [DateTime] As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketEvent, MessageCategory.Misc)

    End Sub

    ''' <summary>
    ''' Parse constructor
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As [Byte])
        MyBase.New(MessageType.ICEImpactMarketEvent, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        ' Only the parent reset of MarketID and MsgSequenceNumber runs; EventType stays Nothing
        ' until it is set or parsed.
        BaseInitMessageData()

    End Sub

    ''' <summary>
    ''' Build message body
    ''' </summary>
    ''' <returns>Returns a byte array that contains message body</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)
        ' Layout: MarketID takes 4 bytes at 0, EventType 1 character at 4 and [DateTime] 8 bytes
        ' at 5, 13 bytes in all; ParseMessageBytes hard-codes these offsets, so a width change
        ' here must be mirrored there.
        EncodeIntegerValue(MarketID, bw)
        EncodeStringValue(EventType, 1, bw)
        EncodeLongValue([DateTime], bw)
        Return ms.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As [Byte])

        MarketID = DecodeIntegerValue(pbData, 0)
        EventType = DecodeStringValue(pbData, 4, 1)
        [DateTime] = DecodeLongValue(pbData, 5)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oMsgNode As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsgNode)
        XMLUtil.SaveAttribute(oMsgNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oMsgNode, "EventType", EventType)
        XMLUtil.SaveAttribute(oMsgNode, "DateTime", [DateTime])

        Return oMsgNode.OuterXml

    End Function

End Class ' MsgICEImpactMarketEvent

''' <summary>
''' Abstract parent for messages tied to a single market; it adds MarketID and MsgSequenceNumber and
''' resets both whenever a subclass calls BaseInitMessageData.
''' </summary>
Public MustInherit Class MsgICEImpactMarketMessage
    Inherits MsgICEImpactMessageBase

    Public MarketID As Integer
    ''' <summary>
    ''' None of the body layouts or XML builders in this file read or write this field.
    ''' </summary>
    Public MsgSequenceNumber As Integer

    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory)

    End Sub

    ''' <summary>
    ''' Parse constructor
    ''' </summary>
    ''' <param name="piMessageVersion">message version</param>
    ''' <param name="pbData">message body in byte array</param>
    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piMessageVersion As Short, pbData() As [Byte])
        MyBase.New(penMsgType, penCatagory, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub BaseInitMessageData()

        ' The parent reset runs first, then MarketID becomes 0 and MsgSequenceNumber -1;
        ' subclasses call this before setting their own defaults, so their values take precedence
        ' where they overlap.
        MyBase.BaseInitMessageData()

        MarketID = 0
        MsgSequenceNumber = -1

    End Sub

End Class ' MsgICEImpactMarketMessage

''' <summary>
''' Full market-state snapshot for one market; the body layout depends on MessageVersion, so the
''' same fields are encoded in two different orders and sets.
''' </summary>
Public Class MsgICEImpactMarketSnapshot
    Inherits MsgICEImpactMarketMessage

    ''' <summary>
    ''' Carried only in the TCP layout; a parsed MULTICAST snapshot keeps the -1 set by
    ''' InitMessageData.
    ''' </summary>
    Public RequestSeqID As Integer
    Public MarketType As Short
    Public TradingStatus As String
    Public Volume As Integer
    Public BlockVolume As Integer
    Public EFSVolume As Integer
    Public EFPVolume As Integer
    Public OpenInterest As Integer
    Public OpeningPrice As Long
    Public SettlementPrice As Long
    ''' <summary>
    ''' Present only in the MULTICAST layout, where it takes the wire slot that SettlementPrice
    ''' holds in TCP; there SettlementPrice moves to a later slot, after IsSettlePriceOfficial.
    ''' </summary>
    Public SettlementPriceWithDealPricePrecision As Long
    Public High As Long
    Public Low As Long
    Public VWAP As Long
    Public NumOfOrderEntries As Integer
    Public LastTradePrice As Long
    Public LastTradeQuantity As Integer
    Public LastTradeDateTime As Long
    Public SettlementPriceDateTime As Long
    ''' <summary>
    ''' This field and the ones below it exist only in the MULTICAST layout; a TCP parse does not
    ''' assign them.
    ''' </summary>
    Public LastMessageSequenceID As Integer
    Public ReservedField1 As Short
    Public OpenInterestDate As String
    Public IsSettlePriceOfficial As String
    Public HasPreviousDaySettlementPrice As String
    Public PreviousDaySettlementPrice As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketSnapshot, MessageCategory.Depth)

    End Sub

    ''' <summary>
    ''' Parse constructor
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As [Byte])
        MyBase.New(MessageType.ICEImpactMarketSnapshot, MessageCategory.Depth, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        ' -1 marks the request ID as absent; the text fields start empty, so the XML has a value
        ' even for flags the chosen version does not carry.
        RequestSeqID = -1
        TradingStatus = ""
        OpenInterestDate = ""
        IsSettlePriceOfficial = ""
        HasPreviousDaySettlementPrice = ""

    End Sub

    ''' <summary>
    ''' Build message body
    ''' </summary>
    ''' <returns>Returns a byte array that contains message body</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        ' Only TCP and MULTICAST produce output; any other version value matches neither case and
        ' the body is an empty array.
        Select Case CType(Me.MessageVersion, ICEImpact.MessageVersion)


            ' TCP order begins RequestSeqID, MarketType, MarketID, so the first 10 bytes are 4 + 2
            ' + 4, and it ends at SettlementPriceDateTime.
            Case Is = ICEImpact.MessageVersion.TCP

                EncodeIntegerValue(RequestSeqID, bw)
                EncodeShortValue(MarketType, bw)
                EncodeIntegerValue(MarketID, bw)
                EncodeStringValue(TradingStatus, 1, bw)
                EncodeIntegerValue(Volume, bw)
                EncodeIntegerValue(BlockVolume, bw)
                EncodeIntegerValue(EFSVolume, bw)
                EncodeIntegerValue(EFPVolume, bw)
                EncodeIntegerValue(OpenInterest, bw)
                EncodeLongValue(OpeningPrice, bw)
                EncodeLongValue(SettlementPrice, bw)
                EncodeLongValue(High, bw)
                EncodeLongValue(Low, bw)
                EncodeLongValue(VWAP, bw)
                EncodeIntegerValue(NumOfOrderEntries, bw)
                EncodeLongValue(LastTradePrice, bw)
                EncodeIntegerValue(LastTradeQuantity, bw)
                EncodeLongValue(LastTradeDateTime, bw)
                EncodeLongValue(SettlementPriceDateTime, bw)

            ' MULTICAST starts with MarketID and has no RequestSeqID, so every field sits at a
            ' different position than in TCP; ParseMessageBytes must take the matching branch.
            Case Is = ICEImpact.MessageVersion.MULTICAST

                EncodeIntegerValue(MarketID, bw)
                EncodeShortValue(MarketType, bw)
                EncodeStringValue(TradingStatus, 1, bw)
                EncodeIntegerValue(Volume, bw)
                EncodeIntegerValue(BlockVolume, bw)
                EncodeIntegerValue(EFSVolume, bw)
                EncodeIntegerValue(EFPVolume, bw)
                EncodeIntegerValue(OpenInterest, bw)
                EncodeLongValue(OpeningPrice, bw)
                ' This slot holds the deal-precision settlement price; the plain SettlementPrice
                ' is written later, after IsSettlePriceOfficial.
                EncodeLongValue(SettlementPriceWithDealPricePrecision, bw)
                EncodeLongValue(High, bw)
                EncodeLongValue(Low, bw)
                EncodeLongValue(VWAP, bw)
                EncodeIntegerValue(NumOfOrderEntries, bw)
                EncodeLongValue(LastTradePrice, bw)
                EncodeIntegerValue(LastTradeQuantity, bw)
                EncodeLongValue(LastTradeDateTime, bw)
                EncodeLongValue(SettlementPriceDateTime, bw)
                ' This trailing block is appended only in the MULTICAST layout.
                EncodeIntegerValue(LastMessageSequenceID, bw)
                EncodeShortValue(ReservedField1, bw)
                EncodeStringValue(OpenInterestDate, 10, bw)
                EncodeStringValue(IsSettlePriceOfficial, 1, bw)
                EncodeLongValue(SettlementPrice, bw)
                EncodeStringValue(HasPreviousDaySettlementPrice, 1, bw)
                EncodeLongValue(PreviousDaySettlementPrice, bw)

        End Select

        Return ms.ToArray

    End Function

    ''' <summary>
    ''' parse message body
    ''' </summary>
    ''' <param name="pbData">given a byte array to parse</param>
    Protected Overrides Sub ParseMessageBytes(pbData() As [Byte])

        ' Reset first, so a MULTICAST parse reports RequestSeqID -1, and a TCP parse reports empty
        ' OpenInterestDate and flag strings.
        InitMessageData()

        Using ms As New IO.MemoryStream(pbData)
            Using br As New IO.BinaryReader(ms)
                ' Each branch must mirror the one BuildMessageBytes uses for the same version; any
                ' other version reads nothing and leaves the reset values.
                Select Case CType(Me.MessageVersion, ICEImpact.MessageVersion)

                    Case Is = ICEImpact.MessageVersion.TCP


                        RequestSeqID = ReadICEIntegerValue(br)
                        MarketType = ReadICEShortValue(br)
                        MarketID = ReadICEIntegerValue(br)
                        TradingStatus = ReadICEStringValue(br, 1)
                        Volume = ReadICEIntegerValue(br)
                        BlockVolume = ReadICEIntegerValue(br)
                        EFSVolume = ReadICEIntegerValue(br)
                        EFPVolume = ReadICEIntegerValue(br)
                        OpenInterest = ReadICEIntegerValue(br)
                        OpeningPrice = ReadICELongValue(br)
                        SettlementPrice = ReadICELongValue(br)
                        High = ReadICELongValue(br)
                        Low = ReadICELongValue(br)
                        VWAP = ReadICELongValue(br)
                        NumOfOrderEntries = ReadICEIntegerValue(br)
                        LastTradePrice = ReadICELongValue(br)
                        LastTradeQuantity = ReadICEIntegerValue(br)
                        LastTradeDateTime = ReadICELongValue(br)
                        SettlementPriceDateTime = ReadICELongValue(br)


                    Case Is = ICEImpact.MessageVersion.MULTICAST

                        MarketID = ReadICEIntegerValue(br)
                        MarketType = ReadICEShortValue(br)
                        TradingStatus = ReadICEStringValue(br, 1)
                        Volume = ReadICEIntegerValue(br)
                        BlockVolume = ReadICEIntegerValue(br)
                        EFSVolume = ReadICEIntegerValue(br)
                        EFPVolume = ReadICEIntegerValue(br)
                        OpenInterest = ReadICEIntegerValue(br)
                        OpeningPrice = ReadICELongValue(br)
                        SettlementPriceWithDealPricePrecision = ReadICELongValue(br)
                        High = ReadICELongValue(br)
                        Low = ReadICELongValue(br)
                        VWAP = ReadICELongValue(br)
                        NumOfOrderEntries = ReadICEIntegerValue(br)
                        LastTradePrice = ReadICELongValue(br)
                        LastTradeQuantity = ReadICEIntegerValue(br)
                        LastTradeDateTime = ReadICELongValue(br)
                        SettlementPriceDateTime = ReadICELongValue(br)
                        LastMessageSequenceID = ReadICEIntegerValue(br)
                        ' The six trailing reads sit inside Try so that a body ending after
                        ' LastMessageSequenceID still yields a usable snapshot.
                        Try
                            ReservedField1 = ReadICEShortValue(br)
                            OpenInterestDate = ReadICEStringValue(br, 10)
                            IsSettlePriceOfficial = ReadICEStringValue(br, 1)
                            SettlementPrice = ReadICELongValue(br)
                            HasPreviousDaySettlementPrice = ReadICEStringValue(br, 1)
                            PreviousDaySettlementPrice = ReadICELongValue(br)
                        Catch ex As Exception
                            'ignore this exception, because this fields does not exist in KC's message
                            'this is a temporary workaround for KCBOT
                            ReservedField1 = 0
                            ' Together with ReservedField1 above, only these two fields are reset;
                            ' any other trailing field read before the exception keeps its value,
                            ' and the exception is not rethrown.
                            OpenInterestDate = ""
                        End Try

                End Select
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' XML build for message
    ''' </summary>
    ''' <returns>generated XML string</returns>
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oMsgNode As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsgNode)
        ' Every field is written whatever the MessageVersion, so a TCP snapshot shows unassigned
        ' MULTICAST-only attributes and a MULTICAST one shows RequestSeqID -1.
        XMLUtil.SaveAttribute(oMsgNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "MarketType", MarketType.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "TradingStatus", TradingStatus)
        XMLUtil.SaveAttribute(oMsgNode, "Volume", Volume.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "BlockVolume", BlockVolume.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "EFSVolume", EFSVolume.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "EFPVolume", EFPVolume.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "OpenInterest", OpenInterest.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "OpeningPrice", OpeningPrice.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "SettlementPrice", SettlementPrice.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "SettlementPriceWithDealPricePrecision", SettlementPriceWithDealPricePrecision.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "High", High.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "Low", Low.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "VWAP", VWAP.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "NumOfOrderEntries", NumOfOrderEntries.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "LastTradePrice", LastTradePrice.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "LastTradeQuantity", LastTradeQuantity.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "LastTradeDateTime", LastTradeDateTime.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "SettlementPriceDateTime", SettlementPriceDateTime.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "LastMessageSequenceID", LastMessageSequenceID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "ReservedField1", ReservedField1.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "OpenInterestDate", OpenInterestDate)
        XMLUtil.SaveAttribute(oMsgNode, "IsSettlePriceOfficial", IsSettlePriceOfficial)
        XMLUtil.SaveAttribute(oMsgNode, "HasPreviousDaySettlementPrice", HasPreviousDaySettlementPrice)
        XMLUtil.SaveAttribute(oMsgNode, "PreviousDaySettlementPrice", PreviousDaySettlementPrice)

        Return oMsgNode.OuterXml

    End Function

End Class ' MsgICEImpactMarketSnapshot

''' <summary>
''' Option order entry from a market snapshot; it inherits MsgICEImpactMessageBase directly, so it
''' declares its own MarketID instead of taking it from the market-message parent.
''' </summary>
Public Class MsgICEImpactMarketSnapshotOptionOrder
    Inherits MsgICEImpactMessageBase


    Public RequestSeqID As Integer
    Public MarketType As Short
    Public MarketID As Integer
    Public OrderID As Long
    Public OrderSequenceID As Short
    Public Side As String
    Public Price As Long
    Public Quantity As Integer
    Public IsRFQ As Boolean
    Public OrderEntryDateTime As Long
    Public OptionType As String
    Public StrikePrice As Long
    Public ContractSymbol As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketSnapshotOptionOrder, MessageCategory.Depth)

    End Sub

    ''' <summary>
    ''' Parse constructor
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As [Byte])
        MyBase.New(MessageType.ICEImpactMarketSnapshotOptionOrder, MessageCategory.Depth, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        ' Only RequestSeqID gets a non-default value; Side, OptionType and ContractSymbol stay
        ' Nothing until they are assigned or parsed.
        RequestSeqID = -1

    End Sub

    ''' <summary>
    ''' Build message body
    ''' </summary>
    ''' <returns>Returns a byte array that contains message body</returns>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        ' Fixed 86-byte layout: each Decode offset in ParseMessageBytes is the sum of the widths
        ' before it, so OrderID sits at 10 = 4 (RequestSeqID) + 2 (MarketType) + 4 (MarketID).
        EncodeIntegerValue(RequestSeqID, bw)
        EncodeShortValue(MarketType, bw)
        EncodeIntegerValue(MarketID, bw)
        EncodeLongValue(OrderID, bw)
        EncodeShortValue(OrderSequenceID, bw)
        EncodeStringValue(Side, 1, bw)
        EncodeLongValue(Price, bw)
        EncodeIntegerValue(Quantity, bw)
        EncodeBooleanValue(IsRFQ, bw)
        EncodeLongValue(OrderEntryDateTime, bw)
        EncodeStringValue(OptionType, 1, bw)
        EncodeLongValue(StrikePrice, bw)
        EncodeStringValue(ContractSymbol, 35, bw)

        Return ms.ToArray

    End Function

    ''' <summary>
    ''' parse message body
    ''' </summary>
    ''' <param name="pbData">given a byte array to parse</param>
    Protected Overrides Sub ParseMessageBytes(pbData() As [Byte])

        ' InitMessageData is not called here, because every field is overwritten from its fixed
        ' offset.
        RequestSeqID = DecodeIntegerValue(pbData, 0)
        MarketType = DecodeShortValue(pbData, 4)
        MarketID = DecodeIntegerValue(pbData, 6)
        OrderID = DecodeLongValue(pbData, 10)
        OrderSequenceID = DecodeShortValue(pbData, 18)
        Side = DecodeStringValue(pbData, 20, 1)
        Price = DecodeLongValue(pbData, 21)
        Quantity = DecodeIntegerValue(pbData, 29)
        ' IsRFQ at 33 is the single byte between Quantity (29 to 32) and OrderEntryDateTime (from
        ' 34).
        IsRFQ = DecodeBooleanValue(pbData, 33)
        OrderEntryDateTime = DecodeLongValue(pbData, 34)
        OptionType = DecodeStringValue(pbData, 42, 1)
        StrikePrice = DecodeLongValue(pbData, 43)
        ' ContractSymbol fills bytes 51 to 85, the last 35 bytes of the 86-byte body.
        ContractSymbol = DecodeStringValue(pbData, 51, 35)

    End Sub

    ''' <summary>
    ''' XML build for message
    ''' </summary>
    ''' <returns>generated XML string</returns>
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oMsgNode As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsgNode)
        XMLUtil.SaveAttribute(oMsgNode, "RequestSeqID", RequestSeqID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "MarketType", MarketType.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "OrderID", OrderID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "OrderSequenceID", OrderSequenceID.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "Side", Side)
        XMLUtil.SaveAttribute(oMsgNode, "Price", Price.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "Quantity", Quantity.ToString)
        ' Booleans go through ToString, so the attribute reads "True" or "False".
        XMLUtil.SaveAttribute(oMsgNode, "IsRFQ", IsRFQ.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "OrderEntryDateTime", OrderEntryDateTime.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "OptionType", OptionType)
        XMLUtil.SaveAttribute(oMsgNode, "StrikePrice", StrikePrice.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "ContractSymbol", ContractSymbol)

        Return oMsgNode.OuterXml

    End Function

End Class ' MsgICEImpactMarketSnapshotOptionOrder
