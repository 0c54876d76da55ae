' Describes a new price level in a market's depth and converts it among field values, bytes and
' XML. BuildMessageBytes writes the fields in a fixed order, ParseMessageBytes reads them back in
' that same order from a stream, and BuildMessageXML renders them as attributes. Because reading
' is sequential rather than by offset, the two byte methods stay compatible only while their call
' order matches. MarketID is inherited from the base class.
Imports System.IO

Public Class MsgICEImpactAddPriceLevel
    Inherits MsgICEImpactMarketMessage
    Public Sub New()
        MyBase.New(MessageType.ICEImpactAddPriceLevel, MessageCategory.Depth)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactAddPriceLevel, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The payload is 4 bytes of MarketID, 1 of Side, 1 of PriceLevelPosition, 8 of Price, 4 of
    ''' Quantity, 2 of OrderCount, 4 of ImpliedQuantity, 2 of ImpliedOrderCount and 8 of TimeStamp,
    ''' 34 in all.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim result = New MemoryStream()
        Dim binWriter = New BinaryWriter(result)
        EncodeIntegerValue(Me.MarketID, binWriter)
        EncodeStringValue(Me.Side, 1, binWriter)
        EncodeByteValue(Me.PriceLevelPosition, binWriter)
        EncodeLongValue(Me.Price, binWriter)
        EncodeIntegerValue(Me.Quantity, binWriter)
        EncodeShortValue(Me.OrderCount, binWriter)
        EncodeIntegerValue(Me.ImpliedQuantity, binWriter)
        EncodeShortValue(Me.ImpliedOrderCount, binWriter)
        EncodeLongValue(Me.TimeStamp, binWriter)
        Return result.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' Ending the Using block disposes the reader and, with it, the memory stream wrapped
        ' around pbData.
        Using binReader = New BinaryReader(New MemoryStream(pbData))
            Me.MarketID = ReadICEIntegerValue(binReader)
            Me.Side = ReadICEStringValue(binReader, 1)
            Me.PriceLevelPosition = ReadICEByteValue(binReader)
            Me.Price = ReadICELongValue(binReader)
            Me.Quantity = ReadICEIntegerValue(binReader)
            Me.OrderCount = ReadICEShortValue(binReader)
            Me.ImpliedQuantity = ReadICEIntegerValue(binReader)
            Me.ImpliedOrderCount = ReadICEShortValue(binReader)
            ' TimeStamp starts at byte 26 and is the only field read with a fallback, 0, for
            ' messages that end after ImpliedOrderCount.
            Me.TimeStamp = TryReadICELongValue(binReader, 0)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc = New Xml.XmlDocument()
        Dim eventNode = doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(eventNode)
        ' Attributes keep the byte order; only PriceLevelPosition is converted with ToString
        ' first, and the other values go to SaveAttribute as they are.
        XMLUtil.SaveAttribute(eventNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(eventNode, "Side", Me.Side)
        XMLUtil.SaveAttribute(eventNode, "PriceLevelPosition", Me.PriceLevelPosition.ToString())
        XMLUtil.SaveAttribute(eventNode, "Price", Me.Price)
        XMLUtil.SaveAttribute(eventNode, "Quantity", Me.Quantity)
        XMLUtil.SaveAttribute(eventNode, "OrderCount", Me.OrderCount)
        XMLUtil.SaveAttribute(eventNode, "ImpliedQuantity", Me.ImpliedQuantity)
        XMLUtil.SaveAttribute(eventNode, "ImpliedOrderCount", Me.ImpliedOrderCount)
        XMLUtil.SaveAttribute(eventNode, "TimeStamp", Me.TimeStamp)
        Return eventNode.OuterXml
    End Function

    Public Side As String

    ''' <summary>
    ''' A single byte, so its range is 0 to 255.
    ''' </summary>
    Public PriceLevelPosition As Byte

    Public Price As Long

    Public Quantity As Integer

    Public OrderCount As Short

    Public ImpliedQuantity As Integer

    Public ImpliedOrderCount As Short

    Public TimeStamp As Long
End Class
