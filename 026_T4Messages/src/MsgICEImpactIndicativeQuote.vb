' Represents an indicative quote for a market: side, price, a timestamp with a sequence number
' within the millisecond, and trailing fields for RFQ quantity, security type, option type, strike
' price and a start and end date. Encoding writes 55 bytes in a fixed order. Parsing walks the
' same order with a BinaryReader, so each field's position follows from the widths before it. The
' first five fields use plain readers. The six after them use Try readers given a default value,
' which the layout comment marks as optional. BuildMessageXML emits every field as an attribute.
Imports System.IO

Public Class MsgICEImpactIndicativeQuote
    Inherits MsgICEImpactMarketMessage
    ''' <summary>
    ''' Side, SecurityType and OptionType are each one byte on the wire.
    ''' </summary>
    Public Side As String
    Public Price As Long
    Public DateTime As Long
    Public SequenceWithinMillis As Integer
    Public RFQQuantity As Integer
    Public SecurityType As String
    Public OptionType As String
    Public StrikePrice As Long
    Public StartDate As Long
    Public EndDate As Long
    Public Sub New()
        MyBase.New(MessageType.ICEImpactIndicativeQuote, MessageCategory.Depth)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactIndicativeQuote, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ' ParseMessageBytes calls this first, so a reused instance starts every parse from these
        ' empty strings and zeroed numbers.
        Side = ""
        SecurityType = ""
        OptionType = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim memStream As New MemoryStream
        Dim w As New BinaryWriter(memStream)
        ' MarketID comes from MsgICEImpactMarketMessage and fills the first four bytes.
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.MarketID, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.Side, 1, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.Price, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.DateTime, w)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.SequenceWithinMillis, w)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.RFQQuantity, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.SecurityType, 1, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.OptionType, 1, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.StrikePrice, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.StartDate, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.EndDate, w)
        Return memStream.ToArray()
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Resets every field before reading, so nothing from an earlier parse carries over.
        InitMessageData()
        ' Each read advances the stream by its field width, so the order of calls below is the
        ' layout: 4 + 1 + 8 + 8 + 4 bytes of required fields end at offset 25, where RFQQuantity
        ' begins. The later Try reads are passed defaults of 0, 0L or an empty string.
        Using reader As New BinaryReader(New MemoryStream(pbData))
            'MarketID 0:3
            Me.MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(reader)
            'Side 4:4
            Me.Side = MsgICEImpactMessageBase.ReadICEStringValue(reader, 1)
            'Price 5:12
            Me.Price = MsgICEImpactMessageBase.ReadICELongValue(reader)
            'DateTime 13:20
            Me.DateTime = MsgICEImpactMessageBase.ReadICELongValue(reader)
            'SequenceWithinMillis 21:24
            Me.SequenceWithinMillis = MsgICEImpactMessageBase.ReadICEIntegerValue(reader)
            'RFQQuantity 25:28 (Optional)
            Me.RFQQuantity = Me.TryReadICEIntegerValue(reader, 0)
            'SecurityType 29:29
            Me.SecurityType = Me.TryReadICEStringValue(reader, 1, "")
            'OptionType 30:30
            Me.OptionType = Me.TryReadICEStringValue(reader, 1, "")
            'StrikePrice 31:38
            Me.StrikePrice = Me.TryReadICELongValue(reader, 0L)
            'StartDate 39:46
            Me.StartDate = Me.TryReadICELongValue(reader, 0L)
            'EndDate 47:54
            Me.EndDate = Me.TryReadICELongValue(reader, 0L)
        End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New System.Xml.XmlDocument
        Dim bodyNode As System.Xml.XmlNode
        ' The root element is named after the message type, and each field below becomes one
        ' attribute on it.
        bodyNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(bodyNode)

        XMLUtil.SaveAttribute(bodyNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(bodyNode, "Side", Me.Side)
        XMLUtil.SaveAttribute(bodyNode, "Price", Me.Price)
        XMLUtil.SaveAttribute(bodyNode, "DateTime", Me.DateTime)
        XMLUtil.SaveAttribute(bodyNode, "SequenceWithinMillis", Me.SequenceWithinMillis)
        XMLUtil.SaveAttribute(bodyNode, "RFQQuantity", Me.RFQQuantity)
        XMLUtil.SaveAttribute(bodyNode, "SecurityType", Me.SecurityType)
        XMLUtil.SaveAttribute(bodyNode, "OptionType", Me.OptionType)
        XMLUtil.SaveAttribute(bodyNode, "StrikePrice", Me.StrikePrice)
        XMLUtil.SaveAttribute(bodyNode, "StartDate", Me.StartDate)
        XMLUtil.SaveAttribute(bodyNode, "EndDate", Me.EndDate)

        Return bodyNode.OuterXml
    End Function
End Class
