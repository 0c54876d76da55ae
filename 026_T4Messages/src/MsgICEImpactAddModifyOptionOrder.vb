' Carries one add-or-modify event for an option order as public fields and converts it among three
' forms. BuildMessageBytes writes a fixed binary layout, ParseMessageBytes reads the same layout
' back at hard-coded offsets, and BuildMessageXML renders an XML element. The write order and the
' read offsets describe one layout, so adding, removing or resizing a field means changing both
' methods together. The two constructors differ only in whether a version and raw bytes are passed
' to the base class; the message type and Depth category are fixed here.
Imports System.IO

Public Class MsgICEImpactAddModifyOptionOrder
    Inherits MsgICEImpactMessageBase
    Public Sub New()
        MyBase.New(MessageType.ICEImpactAddModifyOptionOrder, MessageCategory.Depth)

    End Sub
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactAddModifyOptionOrder, MessageCategory.Depth, piMessageVersion, pbData)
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
        ' Side and OptionType are written as one-character fields and ContractSymbol as 35
        ' characters; these widths must match the lengths passed to DecodeStringValue in
        ' ParseMessageBytes.
        EncodeStringValue(Me.Side, 1, binWriter)
        EncodeLongValue(Me.Price, binWriter)
        EncodeIntegerValue(Me.Quantity, binWriter)
        EncodeBooleanValue(Me.IsRFQ, binWriter)
        EncodeLongValue(Me.OrderEntryDateTime, binWriter)
        EncodeStringValue(Me.OptionType, 1, binWriter)
        EncodeLongValue(Me.StrikePrice, binWriter)
        EncodeStringValue(Me.ContractSymbol, 35, binWriter)
        EncodeLongValue(Me.SentTime, binWriter)
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Each offset is the previous offset plus the previous field's width: 0 MarketID (4), 4
    ''' OrderID (8), &amp;HC=12 OrderSequenceID (2), &amp;HE=14 Side (1), &amp;HF=15 Price (8),
    ''' &amp;H17=23 Quantity (4), &amp;H1B=27 IsRFQ (1), &amp;H1C=28 OrderEntryDateTime (8),
    ''' &amp;H24=36 OptionType (1), &amp;H25=37 StrikePrice (8).
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Me.MarketID = DecodeIntegerValue(pbData, &H0)
        Me.OrderID = DecodeLongValue(pbData, &H4)
        Me.OrderSequenceID = DecodeShortValue(pbData, &HC)
        Me.Side = DecodeStringValue(pbData, &HE, 1)
        Me.Price = DecodeLongValue(pbData, &HF)
        Me.Quantity = DecodeIntegerValue(pbData, &H17)
        Me.IsRFQ = DecodeBooleanValue(pbData, &H1B)
        Me.OrderEntryDateTime = DecodeLongValue(pbData, &H1C)
        Me.OptionType = DecodeStringValue(pbData, &H24, 1)
        Me.StrikePrice = DecodeLongValue(pbData, &H25)
        ' ContractSymbol spans 35 bytes from &H2D=45 up to 80, so SentTime starts at &H50=80 and a
        ' complete message is 88 bytes long.
        Me.ContractSymbol = DecodeStringValue(pbData, &H2D, 35)
        Me.SentTime = DecodeLongValue(pbData, &H50)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc = New Xml.XmlDocument()
        ' The root element is named after the MessageType value and gets one attribute per field,
        ' in the same order the bytes carry them.
        Dim eventNode = doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(eventNode)

        XMLUtil.SaveAttribute(eventNode, "MarketID", Me.MarketID.ToString())
        XMLUtil.SaveAttribute(eventNode, "OrderID", Me.OrderID.ToString())
        XMLUtil.SaveAttribute(eventNode, "OrderSequenceID", Me.OrderSequenceID.ToString())
        XMLUtil.SaveAttribute(eventNode, "Side", Me.Side)
        XMLUtil.SaveAttribute(eventNode, "Price", Me.Price.ToString())
        XMLUtil.SaveAttribute(eventNode, "Quantity", Me.Quantity.ToString())
        XMLUtil.SaveAttribute(eventNode, "IsRFQ", Me.IsRFQ.ToString())
        XMLUtil.SaveAttribute(eventNode, "OrderEntryDateTime", Me.OrderEntryDateTime.ToString())
        XMLUtil.SaveAttribute(eventNode, "OptionType", Me.OptionType)
        XMLUtil.SaveAttribute(eventNode, "StrikePrice", Me.StrikePrice.ToString())
        XMLUtil.SaveAttribute(eventNode, "ContractSymbol", Me.ContractSymbol)
        XMLUtil.SaveAttribute(eventNode, "SentTime", Me.SentTime.ToString())
        Return eventNode.OuterXml
    End Function

    Public MarketID As Integer

    Public OrderID As Long

    Public OrderSequenceID As Short

    Public Side As String

    Public Price As Long

    Public Quantity As Integer

    Public IsRFQ As Boolean

    Public OrderEntryDateTime As Long

    Public OptionType As String

    Public StrikePrice As Long

    Public ContractSymbol As String

    Public SentTime As Long

End Class
