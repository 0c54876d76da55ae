' Represents one price level of a market snapshot, with its side, position, price, quantity and
' order counts, both plain and implied. It moves that level between binary and XML form. Encoding
' writes through a BinaryWriter in a fixed sequence, while parsing reads fixed byte offsets, so
' the two methods must agree on the width of every field.
Imports System.Xml

Public Class MsgICEImpactSnapshotPriceLevel
    Inherits MsgICEImpactMarketMessage

    Public Side As String
    Public PriceLevelPosition As Byte
    Public Price As Long
    Public Quantity As Integer
    Public OrderCount As Short
    Public ImpliedQuantity As Integer
    Public ImpliedOrderCount As Short

    Public Sub New()
        MyBase.New(MessageType.ICEImpactSnapshotPriceLevel, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactSnapshotPriceLevel, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMem)

        EncodeIntegerValue(Me.MarketID, loWriter)
        ' Side is written with a fixed width of one, matching the single character the parser
        ' takes at offset 4.
        EncodeStringValue(Me.Side, 1, loWriter)
        EncodeByteValue(Me.PriceLevelPosition, loWriter)
        EncodeLongValue(Me.Price, loWriter)
        EncodeIntegerValue(Me.Quantity, loWriter)
        EncodeShortValue(Me.OrderCount, loWriter)
        EncodeIntegerValue(Me.ImpliedQuantity, loWriter)
        EncodeShortValue(Me.ImpliedOrderCount, loWriter)

        Return loMem.ToArray()
    End Function


    ''' <summary>
    ''' The offsets follow from the field widths: MarketID 4 bytes (0–3), Side 1 (4),
    ''' PriceLevelPosition 1 (5), Price 8 (6–13), Quantity 4 (14–17), OrderCount 2 (18–19),
    ''' ImpliedQuantity 4 (20–23) and ImpliedOrderCount 2 (24–25), so a full body is 26 bytes.
    ''' Widening any field shifts every offset after it.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Me.MarketID = DecodeIntegerValue(pbData, 0)
        Me.Side = DecodeStringValue(pbData, 4, 1)
        Me.PriceLevelPosition = DecodeByteValue(pbData, 5)

        Me.Price = DecodeLongValue(pbData, 6)
        Me.Quantity = DecodeIntegerValue(pbData, 14)
        Me.OrderCount = DecodeShortValue(pbData, 18)
        Me.ImpliedQuantity = DecodeIntegerValue(pbData, 20)
        Me.ImpliedOrderCount = DecodeShortValue(pbData, 24)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As XmlDocument = New XmlDocument()
        Dim loBaseNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")

        loXmlDoc.AppendChild(loBaseNode)

        XMLUtil.SaveAttribute(loBaseNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(loBaseNode, "Side", Me.Side)
        ' PriceLevelPosition is the only value converted to text before saving; the others are
        ' passed to SaveAttribute as their own types.
        XMLUtil.SaveAttribute(loBaseNode, "PriceLevelPosition", Me.PriceLevelPosition.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "Price", Me.Price)
        XMLUtil.SaveAttribute(loBaseNode, "Quantity", Me.Quantity)
        XMLUtil.SaveAttribute(loBaseNode, "OrderCount", Me.OrderCount)
        XMLUtil.SaveAttribute(loBaseNode, "ImpliedQuantity", Me.ImpliedQuantity)
        XMLUtil.SaveAttribute(loBaseNode, "ImpliedOrderCount", Me.ImpliedOrderCount)
        Return loBaseNode.OuterXml
    End Function
End Class
