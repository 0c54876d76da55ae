' Carries the cancellation of an option trade, identified by market and order, and converts it
' among field values, a fixed 77-byte binary layout and an XML element. BuildMessageBytes writes
' the fields in sequence and ParseMessageBytes reads them at fixed offsets, so the two must agree
' on every width. Unlike the market-message types, it declares MarketID itself, and both
' constructors place it in the Misc category rather than Depth.
Imports System.IO

Public Class MsgICEImpactCancelledOptionTrade
    Inherits MsgICEImpactMessageBase
    Public Sub New()
        MyBase.New(MessageType.ICEImpactCancelledOptionTrade, MessageCategory.Misc)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactCancelledOptionTrade, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The three string fields are written at fixed widths of 1, 1 and 35 characters, which match
    ''' the lengths the parser uses.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim result = New MemoryStream()
        Dim binWriter = New BinaryWriter(result)
        EncodeIntegerValue(Me.MarketID, binWriter)
        EncodeLongValue(Me.OrderID, binWriter)
        EncodeLongValue(Me.Price, binWriter)
        EncodeIntegerValue(Me.Quantity, binWriter)
        EncodeStringValue(Me.BlockTradeType, 1, binWriter)
        EncodeLongValue(Me.DateTime, binWriter)
        EncodeStringValue(Me.OptionType, 1, binWriter)
        EncodeLongValue(Me.StrikePrice, binWriter)
        EncodeStringValue(Me.ContractSymbol, 35, binWriter)
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Offsets grow by each field's width: 0 MarketID (4), 4 OrderID (8), 12 Price (8), 20 Quantity
    ''' (4), 24 BlockTradeType (1), 25 DateTime (8), 33 OptionType (1), 34 StrikePrice (8).
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Me.MarketID = DecodeIntegerValue(pbData, 0)
        Me.OrderID = DecodeLongValue(pbData, 4)
        Me.Price = DecodeLongValue(pbData, 12)
        Me.Quantity = DecodeIntegerValue(pbData, 20)
        Me.BlockTradeType = DecodeStringValue(pbData, 24, 1)
        Me.DateTime = DecodeLongValue(pbData, 25)
        Me.OptionType = DecodeStringValue(pbData, 33, 1)
        Me.StrikePrice = DecodeLongValue(pbData, 34)
        ' ContractSymbol fills bytes 42 through 76, which makes 77 the full message length.
        Me.ContractSymbol = DecodeStringValue(pbData, 42, 35)
    End Sub

    ''' <summary>
    ''' Attributes follow the byte order, with numeric fields converted by ToString and string
    ''' fields passed through unchanged.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc = New Xml.XmlDocument()
        Dim eventNode = doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(eventNode)
        XMLUtil.SaveAttribute(eventNode, "MarketID", Me.MarketID.ToString())
        XMLUtil.SaveAttribute(eventNode, "OrderID", Me.OrderID.ToString())
        XMLUtil.SaveAttribute(eventNode, "Price", Me.Price.ToString())
        XMLUtil.SaveAttribute(eventNode, "Quantity", Me.Quantity.ToString())
        XMLUtil.SaveAttribute(eventNode, "BlockTradeType", Me.BlockTradeType)
        XMLUtil.SaveAttribute(eventNode, "DateTime", Me.DateTime.ToString())
        XMLUtil.SaveAttribute(eventNode, "OptionType", Me.OptionType)
        XMLUtil.SaveAttribute(eventNode, "StrikePrice", Me.StrikePrice.ToString())
        XMLUtil.SaveAttribute(eventNode, "ContractSymbol", Me.ContractSymbol)
        Return eventNode.OuterXml
    End Function

    Public MarketID As Integer

    Public OrderID As Long

    Public Price As Long

    Public Quantity As Integer

    Public BlockTradeType As String

    Public DateTime As Long

    Public OptionType As String

    Public StrikePrice As Long

    Public ContractSymbol As String


End Class
