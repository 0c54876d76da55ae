' Converts an option settlement-price message between binary and XML. BuildMessageBytes writes
' MarketID, then six longs and one boolean in a fixed order. ParseMessageBytes reads them back one
' after another through a BinaryReader, so the layout depends only on field order, not on explicit
' offsets. Because of this, any field added or moved in one method must be added or moved at the
' same position in the other. BuildMessageXML emits the same eight values as attributes of one
' element named after the message type.
Imports System.IO
Imports System.Xml
Public Class MsgICEImpactOptionSettlementPrice
    Inherits MsgICEImpactMarketMessage

    Public SettlementPriceWithDealPricePrecision As Int64
    Public SettlementPrice As Int64
    Public DateTime As Int64
    Public IsOfficial As Boolean
    Public ValuationDateTime As Int64
    Public Volatility As Int64
    Public Delta As Int64


    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionSettlementPrice, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionSettlementPrice, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim bufferStream As New MemoryStream
        Dim writer As New BinaryWriter(bufferStream)
        EncodeIntegerValue(MarketID, writer)      ' 0
        ' Only the first two fields carry offset comments. Later offsets follow from the sizes:
        ' with an 8-byte long, DateTime starts at 4 + 8 = 12.
        EncodeLongValue(SettlementPriceWithDealPricePrecision, writer)     ' 4
        EncodeLongValue(DateTime, writer)
        EncodeBooleanValue(IsOfficial, writer)
        EncodeLongValue(ValuationDateTime, writer)
        EncodeLongValue(Volatility, writer)
        ' SettlementPrice is written after Volatility, not beside
        ' SettlementPriceWithDealPricePrecision. ParseMessageBytes reads it at that same position.
        EncodeLongValue(SettlementPrice, writer)
        EncodeLongValue(Delta, writer)
        Return bufferStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Each ReadICE call advances the shared reader, so the call order here is the wire layout.
        ' The Using block disposes the reader when parsing ends.
        Using reader As New BinaryReader(New MemoryStream(pbData))
            MarketID = ReadICEIntegerValue(reader)   ' 0
            SettlementPriceWithDealPricePrecision = ReadICELongValue(reader)     ' 4
            DateTime = ReadICELongValue(reader)
            IsOfficial = ReadICEBooleanValue(reader)
            ValuationDateTime = ReadICELongValue(reader)
            Volatility = ReadICELongValue(reader)
            SettlementPrice = ReadICELongValue(reader)
            Delta = ReadICELongValue(reader)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim msgNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(msgNode)

        XMLUtil.SaveAttribute(msgNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(msgNode, "SettlementPrice", SettlementPrice)
        XMLUtil.SaveAttribute(msgNode, "DateTime", DateTime)
        XMLUtil.SaveAttribute(msgNode, "IsOfficial", IsOfficial.ToString)
        XMLUtil.SaveAttribute(msgNode, "ValuationDateTime", ValuationDateTime)
        XMLUtil.SaveAttribute(msgNode, "Volatility", Volatility)
        XMLUtil.SaveAttribute(msgNode, "Delta", Delta)
        ' The XML attribute order does not follow the binary layout; this attribute, second on the
        ' wire, comes last here.
        XMLUtil.SaveAttribute(msgNode, "SettlementPriceWithDealPricePrecision", SettlementPriceWithDealPricePrecision)
        Return msgNode.OuterXml

    End Function


End Class
