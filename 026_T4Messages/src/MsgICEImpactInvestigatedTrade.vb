' Holds an investigated trade for a market: order id, price, quantity, timestamp, status and a
' three-byte off-market trade type. The one-byte block trade type slot at offset 24 is always
' written empty, and when parsing it is consumed but not kept, so BlockTradeType does not travel
' in the byte form. Encoding writes 37 bytes sequentially. Parsing resets the fields and then
' walks the same order with a BinaryReader.
Imports System.IO

Public Class MsgICEImpactInvestigatedTrade
    Inherits MsgICEImpactMarketMessage

    Public OrderID As Long
    Public Price As Long
    Public Quantity As Integer
    Public BlockTradeType As String
    Public DateTime As Long
    Public Status As String
    Public OffMarketTradeType As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactInvestigatedTrade, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactInvestigatedTrade, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim memStream As New MemoryStream
        Dim w As New BinaryWriter(memStream)

        MsgICEImpactMessageBase.EncodeIntegerValue(Me.MarketID, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.OrderID, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.Price, w)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.Quantity, w)
        ' Keeps the one-byte slot at offset 24 so that DateTime lands at offset 25, where the
        ' parser expects it.
        MsgICEImpactMessageBase.EncodeStringValue("", 1, w) 'empty block trade type
        MsgICEImpactMessageBase.EncodeLongValue(Me.DateTime, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.Status, 1, w)
        ' Three bytes at offsets 34 to 36, the last field: 4 + 8 + 8 + 4 + 1 + 8 + 1 + 3 = 37
        ' bytes in all.
        MsgICEImpactMessageBase.EncodeStringValue(Me.OffMarketTradeType, 3, w)

        Return memStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' Resets the fields first so a reused instance starts from the base defaults.
        Me.InitMessageData()
        ' Each read advances the stream by the field width, so the order below must match the
        ' encoder. The one-byte read at offset 24 goes into OffMarketTradeType and is replaced by
        ' the final three-byte read.
        Using reader As New BinaryReader(New MemoryStream(pbData))

            'MarketID 0:3
            Me.MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(reader)

            'OrderID 4:11
            Me.OrderID = MsgICEImpactMessageBase.ReadICELongValue(reader)

            'Price 12:19
            Me.Price = MsgICEImpactMessageBase.ReadICELongValue(reader)

            'Quantity 20:23
            Me.Quantity = MsgICEImpactMessageBase.ReadICEIntegerValue(reader)

            'no BlockTradeType -- 24:24
            Me.OffMarketTradeType = MsgICEImpactMessageBase.ReadICEStringValue(reader, 1)

            'DateTime 25:32
            Me.DateTime = MsgICEImpactMessageBase.ReadICELongValue(reader)

            'Status 33:33
            Me.Status = MsgICEImpactMessageBase.ReadICEStringValue(reader, 1)

            'OffMarketTradeType 34:36
            Me.OffMarketTradeType = MsgICEImpactMessageBase.ReadICEStringValue(reader, 3)
        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New System.Xml.XmlDocument
        Dim bodyNode As System.Xml.XmlNode

        bodyNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(bodyNode)

        ' The XML includes BlockTradeType even though the byte form does not carry it.
        XMLUtil.SaveAttribute(bodyNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(bodyNode, "OrderID", Me.OrderID.ToString)
        XMLUtil.SaveAttribute(bodyNode, "Price", Me.Price.ToString)
        XMLUtil.SaveAttribute(bodyNode, "Quantity", Me.Quantity.ToString)
        XMLUtil.SaveAttribute(bodyNode, "BlockTradeType", Me.BlockTradeType)
        XMLUtil.SaveAttribute(bodyNode, "DateTime", Me.DateTime.ToString)
        XMLUtil.SaveAttribute(bodyNode, "Status", Me.Status)
        XMLUtil.SaveAttribute(bodyNode, "Status", Me.Status)
        XMLUtil.SaveAttribute(bodyNode, "OffMarketTradeType", Me.OffMarketTradeType)

        Return bodyNode.OuterXml
    End Function

End Class
