' Carries a settlement price for one market as an ICE Impact market message, and converts it
' between a binary body, its public fields and an XML element. BuildMessageBytes and
' ParseMessageBytes walk the same six values in the same order, starting with the inherited
' MarketID and ending with SettlementPrice. A change to one of the two lists therefore needs the
' same change in the other.
Imports System.Xml

Public Class MsgICEImpactSettlementPrice
    Inherits MsgICEImpactMarketMessage

    Public SettlementPriceWithDealPricePrecision As Long
    Public SettlementPrice As Long
    ''' <summary>
    ''' The brackets let the field use the name DateTime, which is also a Visual Basic type keyword.
    ''' </summary>
    Public [DateTime] As Long
    Public IsOfficial As Boolean
    Public ValuationDateTime As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactSettlementPrice, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' This constructor is used when a body arrives: the version and raw bytes go to the base
    ''' constructor together with this message's fixed type and category.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactSettlementPrice, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMem)

        EncodeIntegerValue(Me.MarketID, loWriter)
        EncodeLongValue(Me.SettlementPriceWithDealPricePrecision, loWriter)
        EncodeLongValue(Me.DateTime, loWriter)
        EncodeBooleanValue(Me.IsOfficial, loWriter)
        EncodeLongValue(Me.ValuationDateTime, loWriter)
        ' SettlementPrice is written last even though it is declared second, and the parser reads
        ' it from that last position.
        EncodeLongValue(Me.SettlementPrice, loWriter)

        Return loMem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        ' Disposing the reader also closes the memory stream it wraps. Each read advances the
        ' stream, so only the order of the calls decides which bytes land in which field.
        Using loRdr As IO.BinaryReader = New IO.BinaryReader(New IO.MemoryStream(pbData))

            Me.MarketID = ReadICEIntegerValue(loRdr)
            Me.SettlementPriceWithDealPricePrecision = ReadICELongValue(loRdr)
            Me.DateTime = ReadICELongValue(loRdr)
            Me.IsOfficial = ReadICEBooleanValue(loRdr)
            Me.ValuationDateTime = ReadICELongValue(loRdr)
            Me.SettlementPrice = ReadICELongValue(loRdr)

        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As XmlDocument = New XmlDocument()
        Dim loBaseNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")

        loXmlDoc.AppendChild(loBaseNode)

        XMLUtil.SaveAttribute(loBaseNode, "MarketID", Me.MarketID.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "SettlementPrice", Me.SettlementPrice.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "DateTime", Me.DateTime.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "IsOfficial", Me.IsOfficial.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "ValuationDateTime", Me.ValuationDateTime.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "SettlementPriceWithDealPricePrecision", Me.SettlementPriceWithDealPricePrecision.ToString())

        Return loBaseNode.OuterXml
    End Function
End Class
