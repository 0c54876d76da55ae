' Carries a market's close price with a date-time value and converts it among field values, a
' 20-byte binary form and XML. BuildMessageBytes writes MarketID, ClosePrice and DateTime in that
' order. ParseMessageBytes resets the message and then reads the same three fields back
' sequentially.
Imports System.IO

Public Class MsgICEImpactClosePrice
    Inherits MsgICEImpactMarketMessage
    Public Sub New()
        MyBase.New(MessageType.ICEImpactClosePrice, MessageCategory.Depth)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactClosePrice, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    ''' <summary>
    ''' The layout is 4 bytes of MarketID followed by two 8-byte values, 20 bytes in all.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim result = New MemoryStream()
        Dim binWriter = New BinaryWriter(result)
        EncodeIntegerValue(Me.MarketID, binWriter)
        EncodeLongValue(Me.ClosePrice, binWriter)
        EncodeLongValue(Me.DateTime, binWriter)
        Return result.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' InitMessageData runs before reading, so base data is reset on every parse; unlike the
        ' price-level messages, no field here is read with a fallback.
        InitMessageData()

        Using binReader As New BinaryReader(New MemoryStream(pbData))
            Me.MarketID = ReadICEIntegerValue(binReader)
            Me.ClosePrice = ReadICELongValue(binReader)
            Me.DateTime = ReadICELongValue(binReader)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc = New Xml.XmlDocument()
        Dim eventNode = doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(eventNode)
        XMLUtil.SaveAttribute(eventNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(eventNode, "ClosePrice", Me.ClosePrice)
        XMLUtil.SaveAttribute(eventNode, "DateTime", Me.DateTime)
        Return eventNode.OuterXml
    End Function

    Public ClosePrice As Long

    Public DateTime As Long
End Class
