' Holds an investigated option trade: market, order id, price, quantity, block trade type,
' timestamp, status, option type, strike price and a contract symbol. Unlike the classes built on
' MsgICEImpactMarketMessage, it derives from MsgICEImpactMessageBase and declares MarketID itself.
' BuildMessageBytes writes the fields sequentially into a 78-byte body, and ParseMessageBytes
' reads them from matching absolute offsets. BuildMessageXML exposes every field as an attribute.
Imports System.IO

Public Class MsgICEImpactInvestigatedOptionTrade
	Inherits MsgICEImpactMessageBase

    ''' <summary>
    ''' Declared here because this class does not inherit MsgICEImpactMarketMessage.
    ''' </summary>
    Public MarketID As Integer
    Public OrderID As Long
    Public Price As Long
    Public Quantity As Integer
    Public BlockTradeType As String
    Public DateTime As Long
    Public Status As String
    Public OptionType As String
    Public StrikePrice As Long
    ''' <summary>
    ''' Fixed at 35 bytes on the wire, the widest field in the body.
    ''' </summary>
    Public ContractSymbol As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactInvestigatedOptionTrade, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactInvestigatedOptionTrade, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' No string field gets a starting value here, so the string fields are Nothing on a new
        ' instance until they are assigned or parsed.
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim memStream As New MemoryStream
        Dim w As New BinaryWriter(memStream)

        MsgICEImpactMessageBase.EncodeIntegerValue(Me.MarketID, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.OrderID, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.Price, w)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.Quantity, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.BlockTradeType, 1, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.DateTime, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.Status, 1, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.OptionType, 1, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.StrikePrice, w)
        ' The symbol closes the body at offset 43, after 4 + 8 + 8 + 4 + 1 + 8 + 1 + 1 + 8 = 43
        ' bytes of earlier fields, for 78 bytes in all.
        MsgICEImpactMessageBase.EncodeStringValue(Me.ContractSymbol, 35, w)

        Return memStream.ToArray()
    End Function

    ''' <summary>
    ''' Decodes by absolute offset, so each index must equal the summed width of the fields the
    ''' encoder writes before it.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        'MarketID 0:3
        Me.MarketID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)

        'OrderID 4:11
        Me.OrderID = MsgICEImpactMessageBase.DecodeLongValue(pbData, 4)

        'Price 12:19
        Me.Price = MsgICEImpactMessageBase.DecodeLongValue(pbData, 12)

        'Quantity 20:23
        Me.Quantity = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 20)

        'BlockTradeType 24:24
        Me.BlockTradeType = MsgICEImpactMessageBase.DecodeStringValue(pbData, 24, 1)

        'DateTime 25:32
        Me.DateTime = MsgICEImpactMessageBase.DecodeLongValue(pbData, 25)

        'Status 33:33
        Me.Status = MsgICEImpactMessageBase.DecodeStringValue(pbData, 33, 1)

        'OptionType 34:34
        Me.OptionType = MsgICEImpactMessageBase.DecodeStringValue(pbData, 34, 1)

        'StrikePrice 35:42
        Me.StrikePrice = MsgICEImpactMessageBase.DecodeLongValue(pbData, 35)

        'ContractSymbol 43:77
        Me.ContractSymbol = MsgICEImpactMessageBase.DecodeStringValue(pbData, 43, 35)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New System.Xml.XmlDocument
        Dim bodyNode As System.Xml.XmlNode

        bodyNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(bodyNode)

        XMLUtil.SaveAttribute(bodyNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(bodyNode, "OrderID", Me.OrderID.ToString)
        XMLUtil.SaveAttribute(bodyNode, "Price", Me.Price.ToString)
        XMLUtil.SaveAttribute(bodyNode, "Quantity", Me.Quantity.ToString)
        ' String fields are passed as they are, while numbers are converted with ToString.
        XMLUtil.SaveAttribute(bodyNode, "BlockTradeType", Me.BlockTradeType)
        XMLUtil.SaveAttribute(bodyNode, "DateTime", Me.DateTime.ToString)
        XMLUtil.SaveAttribute(bodyNode, "Status", Me.Status)
        XMLUtil.SaveAttribute(bodyNode, "OptionType", Me.OptionType)
        XMLUtil.SaveAttribute(bodyNode, "StrikePrice", Me.StrikePrice.ToString)
        XMLUtil.SaveAttribute(bodyNode, "ContractSymbol", Me.ContractSymbol)

        Return bodyNode.OuterXml
    End Function


End Class
