' Holds one order from a market snapshot and converts it between its fields, a big-endian binary
' body and an XML element. The binary layout depends on MessageVersion. The TCP form leads with
' RequestSeqID and MarketType and has no SequenceWithinMillis, while the MULTICAST form starts at
' MarketID and ends with SequenceWithinMillis. For each version BuildMessageBytes and
' ParseMessageBytes must use the same field order and widths, because the body has no field tags.
' The encode and decode helpers come from MsgICEImpactMessageBase, and MarketID is inherited
' rather than declared here.
Imports System.Xml
Imports System.IO

Public Class MsgICEImpactMarketSnapshotOrder
    Inherits MsgICEImpactMarketMessage

    ''' <summary>
    ''' Only the TCP layout carries this; the MULTICAST body neither writes nor reads it.
    ''' </summary>
    Public RequestSeqID As Int32
    Public MarketType As Int16
    Public OrderID As Int64
    Public OrderSequenceID As Int16
    Public Side As String
    Public Price As Int64
    Public Quantity As Int32
    Public IsImplied As Boolean
    Public IsRFQ As Boolean
    Public OrderEntryDateTime As Int64
    ''' <summary>
    ''' Only the MULTICAST layout carries this, as its last four bytes; parsing a TCP body leaves it
    ''' untouched.
    ''' </summary>
    Public SequenceWithinMillis As Int32

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketSnapshotOrder, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactMarketSnapshotOrder, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base data, then sets RequestSeqID to -1 instead of its default 0; every other
    ''' field keeps its type default.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.BaseInitMessageData()
        Me.RequestSeqID = -1
    End Sub

    ''' <summary>
    ''' Writes fields in wire order, each number most significant byte first. A MessageVersion other
    ''' than TCP or MULTICAST matches no case, so nothing is written and an empty array is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loStream)

        Select Case CType(Me.MessageVersion, ICEImpact.MessageVersion)
            Case ICEImpact.MessageVersion.TCP
                EncodeIntegerValue(Me.RequestSeqID, loWriter)
                EncodeShortValue(Me.MarketType, loWriter)
                EncodeIntegerValue(Me.MarketID, loWriter)
                EncodeLongValue(Me.OrderID, loWriter)
                EncodeShortValue(Me.OrderSequenceID, loWriter)
                ' Side is a fixed one-byte field: a longer value is cut to its first character,
                ' and an empty value becomes a single zero byte.
                EncodeStringValue(Me.Side, 1, loWriter)
                EncodeLongValue(Me.Price, loWriter)
                EncodeIntegerValue(Me.Quantity, loWriter)
                ' Each boolean goes out as one character, Y or N.
                EncodeBooleanValue(Me.IsImplied, loWriter)
                EncodeBooleanValue(Me.IsRFQ, loWriter)
                EncodeLongValue(Me.OrderEntryDateTime, loWriter)

            Case ICEImpact.MessageVersion.MULTICAST
                EncodeIntegerValue(Me.MarketID, loWriter)
                EncodeLongValue(Me.OrderID, loWriter)
                EncodeShortValue(Me.OrderSequenceID, loWriter)
                EncodeStringValue(Me.Side, 1, loWriter)
                EncodeLongValue(Me.Price, loWriter)
                EncodeIntegerValue(Me.Quantity, loWriter)
                EncodeBooleanValue(Me.IsImplied, loWriter)
                EncodeBooleanValue(Me.IsRFQ, loWriter)
                EncodeLongValue(Me.OrderEntryDateTime, loWriter)
                EncodeIntegerValue(Me.SequenceWithinMillis, loWriter)

        End Select
        Return loStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Select Case CType(Me.MessageVersion, ICEImpact.MessageVersion)
            ' TCP decodes at fixed offsets taken from the field widths: RequestSeqID 4 bytes at 0,
            ' MarketType 2 at 4, MarketID 4 at 6, OrderID 8 at 10, OrderSequenceID 2 at 18, Side 1
            ' at 20, Price 8 at 21, Quantity 4 at 29, the two flags 1 each at 33 and 34, and
            ' OrderEntryDateTime 8 at 35, for 43 bytes in all.
            Case ICEImpact.MessageVersion.TCP
                Me.RequestSeqID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)
                Me.MarketType = MsgICEImpactMessageBase.DecodeShortValue(pbData, 4)
                Me.MarketID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 6)
                Me.OrderID = MsgICEImpactMessageBase.DecodeLongValue(pbData, 10)
                Me.OrderSequenceID = MsgICEImpactMessageBase.DecodeShortValue(pbData, 18)
                Me.Side = MsgICEImpactMessageBase.DecodeStringValue(pbData, 20, 1)
                Me.Price = MsgICEImpactMessageBase.DecodeLongValue(pbData, 21)
                Me.Quantity = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 29)
                ' True only when the byte at offset 33 is Y or y.
                Me.IsImplied = Me.DecodeBooleanValue(pbData, 33)
                Me.IsRFQ = Me.DecodeBooleanValue(pbData, 34)
                Me.OrderEntryDateTime = MsgICEImpactMessageBase.DecodeLongValue(pbData, 35)

            Case ICEImpact.MessageVersion.MULTICAST
                ' Each read advances the stream, so the order must match the MULTICAST branch of
                ' BuildMessageBytes: 4+8+2+1+8+4+1+1+8+4 gives 41 bytes. If a field finds fewer
                ' bytes left than its width, decoding that field throws.
                Using loReader As New BinaryReader(New MemoryStream(pbData))
                    Me.MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(loReader)
                    Me.OrderID = MsgICEImpactMessageBase.ReadICELongValue(loReader)
                    Me.OrderSequenceID = MsgICEImpactMessageBase.ReadICEShortValue(loReader)
                    Me.Side = MsgICEImpactMessageBase.ReadICEStringValue(loReader, 1)
                    Me.Price = MsgICEImpactMessageBase.ReadICELongValue(loReader)
                    Me.Quantity = MsgICEImpactMessageBase.ReadICEIntegerValue(loReader)
                    Me.IsImplied = Me.ReadICEBooleanValue(loReader)
                    Me.IsRFQ = Me.ReadICEBooleanValue(loReader)
                    Me.OrderEntryDateTime = MsgICEImpactMessageBase.ReadICELongValue(loReader)
                    Me.SequenceWithinMillis = MsgICEImpactMessageBase.ReadICEIntegerValue(loReader)
                End Using
        End Select
    End Sub

    ''' <summary>
    ''' Emits every field whatever the version, so a MULTICAST message shows RequestSeqID and
    ''' MarketType as they stood before parsing, and a TCP message does the same for
    ''' SequenceWithinMillis.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New XmlDocument()
        Dim loNode As XmlNode

        loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "RequestSeqID", Me.RequestSeqID.ToString())
        XMLUtil.SaveAttribute(loNode, "MarketType", Me.MarketType.ToString())
        XMLUtil.SaveAttribute(loNode, "MarketID", Me.MarketID.ToString())
        XMLUtil.SaveAttribute(loNode, "OrderID", Me.OrderID.ToString())
        XMLUtil.SaveAttribute(loNode, "OrderSequenceID", Me.OrderSequenceID.ToString())
        XMLUtil.SaveAttribute(loNode, "SequenceWithinMillis", Me.SequenceWithinMillis.ToString())
        XMLUtil.SaveAttribute(loNode, "Side", Me.Side)
        XMLUtil.SaveAttribute(loNode, "Price", Me.Price.ToString())
        XMLUtil.SaveAttribute(loNode, "Quantity", Me.Quantity.ToString())
        XMLUtil.SaveAttribute(loNode, "IsImplied", Me.IsImplied.ToString())
        XMLUtil.SaveAttribute(loNode, "IsRFQ", Me.IsRFQ.ToString())
        XMLUtil.SaveAttribute(loNode, "OrderEntryDateTime", Me.OrderEntryDateTime.ToString())

        ' OuterXml returns only the element's markup, with no XML declaration.
        Return loNode.OuterXml
    End Function
End Class
