' Carries a trading-status change for one market and converts it to and from a 13-byte big-endian
' body and an XML element. The layout has no version branches: MarketID takes four bytes at offset
' 0, TradingStatus one byte at 4, and DateTime eight bytes at 5. BuildMessageBytes writes in the
' same order that ParseMessageBytes reads.
Imports System.Xml
Imports System.IO

Public Class MsgICEImpactMarketStateChange
    Inherits MsgICEImpactMarketMessage

    Public TradingStatus As String
    Public DateTime As Int64

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketStateChange, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactMarketStateChange, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        Me.BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loStream)

        EncodeIntegerValue(Me.MarketID, loWriter)
        ' A missing status is padded to one zero byte, and a zero byte decodes back to an empty
        ' string.
        EncodeStringValue(Me.TradingStatus, 1, loWriter)
        EncodeLongValue(Me.DateTime, loWriter)

        Return loStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Me.MarketID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)
        Me.TradingStatus = MsgICEImpactMessageBase.DecodeStringValue(pbData, 4, 1)
        Me.DateTime = MsgICEImpactMessageBase.DecodeLongValue(pbData, 5)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New XmlDocument()
        Dim loNode As XmlNode

        loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "MarketID", Me.MarketID.ToString())
        ' ToString is called on TradingStatus, so it must not be Nothing when the XML is built.
        XMLUtil.SaveAttribute(loNode, "TradingStatus", Me.TradingStatus.ToString())
        XMLUtil.SaveAttribute(loNode, "DateTime", Me.DateTime.ToString())

        Return loNode.OuterXml
    End Function
End Class
