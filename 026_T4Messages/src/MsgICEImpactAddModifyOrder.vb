' Holds an add-or-modify order event for a market and moves it between the binary wire form, the
' field values and an XML element. The byte layout depends on MessageVersion, cast to
' ICEImpact.MessageVersion. TCP and MULTICAST share the leading fields from MarketID to
' OrderEntryDateTime; TCP then ends with SentTime, while MULTICAST appends ExtraFlags,
' SequenceWithinMillis and two timestamps. BuildMessageBytes and ParseMessageBytes must switch on
' the same version so that one reads what the other writes. MarketID is not declared here and
' comes from the base class.
Imports System.IO

Public Class MsgICEImpactAddModifyOrder
    Inherits MsgICEImpactMarketMessage
    Public Sub New()
        MyBase.New(MessageType.ICEImpactAddModifyOrder, MessageCategory.Depth)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactAddModifyOrder, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim result = New MemoryStream()
        Dim binWriter = New BinaryWriter(result)
        EncodeIntegerValue(Me.MarketID, binWriter)
        EncodeLongValue(Me.OrderID, binWriter)
        EncodeShortValue(Me.OrderSequenceID, binWriter)
        EncodeStringValue(Me.Side, 1, binWriter)
        EncodeLongValue(Me.Price, binWriter)
        EncodeIntegerValue(Me.Quantity, binWriter)
        ' IsImplied sits between Quantity and IsRFQ, and the TCP decoder expects it at offset 27,
        ' so reordering these writes shifts every later field.
        EncodeBooleanValue(Me.IsImplied, binWriter)
        EncodeBooleanValue(Me.IsRFQ, binWriter)
        EncodeLongValue(Me.OrderEntryDateTime, binWriter)

        ' A version that is neither TCP nor MULTICAST matches no case, so only the shared leading
        ' fields are written.
        Select Case CType(Me.MessageVersion, ICEImpact.MessageVersion)
            Case ICEImpact.MessageVersion.TCP
                EncodeLongValue(Me.SentTime, binWriter)
            ' The multicast tail is 1 + 4 + 8 + 8 = 21 bytes and starts right after
            ' OrderEntryDateTime at offset 37.
            Case ICEImpact.MessageVersion.MULTICAST
                EncodeByteValue(Me.ExtraFlags, binWriter)
                EncodeIntegerValue(Me.SequenceWithinMillis, binWriter)
                EncodeLongValue(Me.ModificationTimestamp, binWriter)
                EncodeLongValue(Me.RequestTradingEngineReceivedTimestamp, binWriter)
        End Select

        Return result.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Parsing also selects by version; for any other version no case runs and every field
        ' keeps whatever value it already held.
        Select Case CType(Me.MessageVersion, ICEImpact.MessageVersion)
            ' TCP is read by absolute offsets; the layout totals 45 bytes, with SentTime occupying
            ' offsets 37 to 44.
            Case ICEImpact.MessageVersion.TCP
                Me.MarketID = DecodeIntegerValue(pbData, 0)
                Me.OrderID = DecodeLongValue(pbData, 4)
                Me.OrderSequenceID = DecodeShortValue(pbData, 12)
                Me.Side = DecodeStringValue(pbData, 14, 1)
                Me.Price = DecodeLongValue(pbData, 15)
                Me.Quantity = DecodeIntegerValue(pbData, 23)
                Me.IsImplied = DecodeBooleanValue(pbData, 27)
                Me.IsRFQ = DecodeBooleanValue(pbData, 28)
                Me.OrderEntryDateTime = DecodeLongValue(pbData, 29)
                Me.SentTime = DecodeLongValue(pbData, 37)
            Case ICEImpact.MessageVersion.MULTICAST
                ' Multicast is read sequentially from a stream, so each read advances the position
                ' by the field's width and the order of these calls fixes the layout.
                Using binReader = New BinaryReader(New MemoryStream(pbData))
                    Me.MarketID = ReadICEIntegerValue(binReader) ' 0
                    Me.OrderID = ReadICELongValue(binReader) ' 4
                    Me.OrderSequenceID = ReadICEShortValue(binReader) ' 12
                    Me.Side = ReadICEStringValue(binReader, 1) ' 14
                    Me.Price = ReadICELongValue(binReader) ' 15
                    Me.Quantity = ReadICEIntegerValue(binReader) ' 23
                    Me.IsImplied = ReadICEBooleanValue(binReader) ' 27
                    Me.IsRFQ = ReadICEBooleanValue(binReader) ' 28
                    Me.OrderEntryDateTime = ReadICELongValue(binReader) ' 29
                    Me.ExtraFlags = ReadICEByteValue(binReader) ' 37
                    Me.SequenceWithinMillis = ReadICEIntegerValue(binReader) ' 38
                    ' the feed isn't always sending these extra values
                    Me.ModificationTimestamp = TryReadICELongValue(binReader, 0)
                    Me.RequestTradingEngineReceivedTimestamp = TryReadICELongValue(binReader, 0)
                End Using
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc = New Xml.XmlDocument()
        ' Every field of both layouts is written whichever version was parsed, so fields the
        ' current version does not carry show their defaults or earlier values.
        Dim eventNode = doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(eventNode)

        XMLUtil.SaveAttribute(eventNode, "MarketID", Me.MarketID.ToString())
        XMLUtil.SaveAttribute(eventNode, "OrderID", Me.OrderID.ToString())
        XMLUtil.SaveAttribute(eventNode, "OrderSequenceID", Me.OrderSequenceID.ToString())
        XMLUtil.SaveAttribute(eventNode, "SequenceWithinMillis", Me.SequenceWithinMillis.ToString())
        XMLUtil.SaveAttribute(eventNode, "Side", Me.Side.ToString())
        XMLUtil.SaveAttribute(eventNode, "Price", Me.Price.ToString())
        XMLUtil.SaveAttribute(eventNode, "Quantity", Me.Quantity.ToString())
        XMLUtil.SaveAttribute(eventNode, "IsImplied", Me.IsImplied.ToString())
        XMLUtil.SaveAttribute(eventNode, "IsRFQ", Me.IsRFQ.ToString())
        XMLUtil.SaveAttribute(eventNode, "OrderEntryDateTime", Me.OrderEntryDateTime.ToString())
        XMLUtil.SaveAttribute(eventNode, "SentTime", Me.SentTime.ToString(), False)

        ' ExtraFlags is shown as eight binary digits, so a value of 5 becomes 00000101 and each
        ' bit can be read off directly.
        XMLUtil.SaveAttribute(eventNode, "ExtraFlags", Convert.ToString(Me.ExtraFlags, 2).PadLeft(8, "0"c))
        XMLUtil.SaveAttribute(eventNode, "SequenceWithinMillis", Me.SequenceWithinMillis.ToString())
        XMLUtil.SaveAttribute(eventNode, "ModificationTimestamp", Me.ModificationTimestamp.ToString())
        XMLUtil.SaveAttribute(eventNode, "RequestTradingEngineReceivedTimestamp", Me.RequestTradingEngineReceivedTimestamp.ToString())
        Return eventNode.OuterXml
    End Function

    Public OrderID As Long

    Public OrderSequenceID As Short

    Public Side As String

    Public Price As Long

    Public Quantity As Integer

    Public IsImplied As Boolean

    Public IsRFQ As Boolean

    Public OrderEntryDateTime As Long

    Public SentTime As Long

    ''' <summary>
    ''' ExtraFlags, SequenceWithinMillis and the two timestamps below travel only in the MULTICAST
    ''' layout, while SentTime travels only in TCP.
    ''' </summary>
    Public ExtraFlags As Byte

    Public SequenceWithinMillis As Integer

    Public ModificationTimestamp As Long

    Public RequestTradingEngineReceivedTimestamp As Long

End Class
