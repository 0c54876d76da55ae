' Encodes and decodes a fixed-size option trade payload and renders it as XML. BuildMessageBytes
' writes ten fields in sequence and ParseMessageBytes reads them back from fixed byte offsets, so
' both must keep the same order and widths. The layout totals 85 bytes.
Option Strict On

Imports System.IO
Imports System.Xml

'This class defines the Option Trade ICEImpact message
Public Class MsgICEImpactOptionTrade
    Inherits MsgICEImpactMessageBase

    Sub New()
        MyBase.New(MessageType.ICEImpactOptionTrade, MessageCategory.Depth)
    End Sub
    Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionTrade, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Only the base reset runs, and ParseMessageBytes does not call it, so parsing overwrites all
    ''' ten fields directly.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The write order fixes the offsets ParseMessageBytes decodes from: 4-byte integers, 8-byte
    ''' longs, one-byte strings and a 35-byte symbol.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oOutputStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oOutputStream)

        EncodeIntegerValue(MarketID, oWriter)
        EncodeLongValue(OrderID, oWriter)
        EncodeLongValue(Price, oWriter)
        EncodeIntegerValue(Quantity, oWriter)
        EncodeStringValue(BlockTradeType, 1, oWriter)
        EncodeLongValue(TransactionDateTime, oWriter)
        EncodeStringValue(OptionType, 1, oWriter)
        EncodeLongValue(StrikePrice, oWriter)
        EncodeStringValue(ContractSymbol, 35, oWriter)
        EncodeLongValue(SentTime, oWriter)

        Return oOutputStream.ToArray
    End Function

    ''' <summary>
    ''' Decodes from absolute offsets rather than a stream, each one the previous offset plus the
    ''' width before it. For example, ContractSymbol starts at 42 and spans 35 bytes, so SentTime
    ''' starts at 77 and ends at byte 85.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        MarketID = DecodeIntegerValue(pbData, 0)
        OrderID = DecodeLongValue(pbData, 4)
        Price = DecodeLongValue(pbData, 12)
        Quantity = DecodeIntegerValue(pbData, 20)
        BlockTradeType = DecodeStringValue(pbData, 24, 1)
        TransactionDateTime = DecodeLongValue(pbData, 25)
        OptionType = DecodeStringValue(pbData, 33, 1)
        StrikePrice = DecodeLongValue(pbData, 34)
        ContractSymbol = DecodeStringValue(pbData, 42, 35)
        SentTime = DecodeLongValue(pbData, 77)
    End Sub

    ''' <summary>
    ''' Writes each field as an attribute of a single element named after the message type, with
    ''' numbers in their ToString form.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        'convert the message contents to XML for human readability
        Dim oXMLDoc As New XmlDocument
        Dim oMainNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oMainNode)
        'record attributes
        XMLUtil.SaveAttribute(oMainNode, "MarketID", MarketID.ToString)
        XMLUtil.SaveAttribute(oMainNode, "OrderID", OrderID.ToString)
        XMLUtil.SaveAttribute(oMainNode, "Price", Price.ToString)
        XMLUtil.SaveAttribute(oMainNode, "Quantity", Quantity.ToString)
        XMLUtil.SaveAttribute(oMainNode, "BlockTradeType", BlockTradeType)
        XMLUtil.SaveAttribute(oMainNode, "TransactionDateTime", TransactionDateTime.ToString)
        XMLUtil.SaveAttribute(oMainNode, "OptionType", OptionType)
        XMLUtil.SaveAttribute(oMainNode, "StrikePrice", StrikePrice.ToString)
        XMLUtil.SaveAttribute(oMainNode, "ContractSymbol", ContractSymbol)
        XMLUtil.SaveAttribute(oMainNode, "SentTime", SentTime.ToString)

        Return oMainNode.OuterXml

    End Function

#Region "ICEImpact message fields"
    ''' <summary>
    ''' The wire layout is set by the two methods above, not by the order of declarations in this
    ''' region.
    ''' </summary>
    Public MarketID As Integer
    Public OrderID As Long
    Public Price As Long
    Public Quantity As Integer
    Public BlockTradeType As String
    Public TransactionDateTime As Long
    Public OptionType As String
    Public StrikePrice As Long
    Public ContractSymbol As String
    Public SentTime As Long
#End Region

End Class
