' Reports a cancelled trade in a market and converts it among field values, bytes and XML. It
' holds two trade-type codes: a one-character code at a fixed position and a three-character code
' that longer messages append at the end. ParseMessageBytes resets the fields, reads sequentially
' and copies the short code into the long one. It replaces that copy only when the buffer is long
' enough to hold the appended field.
Imports System.IO

Public Class MsgICEImpactCancelledTrade
    Inherits MsgICEImpactMarketMessage
    Public Sub New()
        MyBase.New(MessageType.ICEImpactCancelledTrade, MessageCategory.Misc)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactCancelledTrade, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ' Both trade-type codes start as empty strings rather than Nothing.
        Me.OldOffMarketTradeType = ""
        Me.OffMarketTradeType = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim result = New MemoryStream()
        Dim binWriter = New BinaryWriter(result)
        EncodeIntegerValue(Me.MarketID, binWriter)
        EncodeLongValue(Me.TradeID, binWriter)
        EncodeLongValue(Me.Price, binWriter)
        EncodeIntegerValue(Me.Quantity, binWriter)
        EncodeStringValue(Me.OldOffMarketTradeType, 1, binWriter)
        EncodeLongValue(Me.DateTime, binWriter)
        ' Encoding always appends the 3-character code, so built messages take the 36-byte form.
        EncodeStringValue(Me.OffMarketTradeType, 3, binWriter)
        Return result.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Resetting first puts both trade-type codes back to empty before any bytes are read.
        InitMessageData()

        Using binReader = New BinaryReader(New MemoryStream(pbData))
            Me.MarketID = ReadICEIntegerValue(binReader)
            Me.TradeID = ReadICELongValue(binReader)
            Me.Price = ReadICELongValue(binReader)
            Me.Quantity = ReadICEIntegerValue(binReader)
            Me.OldOffMarketTradeType = ReadICEStringValue(binReader, 1)
            ' Copying the single-character code here gives OffMarketTradeType a value even when
            ' the three-character field is absent.
            Me.OffMarketTradeType = Me.OldOffMarketTradeType
            Me.DateTime = ReadICELongValue(binReader)
            ' The fixed part is 4 + 8 + 8 + 4 + 1 + 8 = 33 bytes, so a 36-byte buffer carries the
            ' 3-character code, while a 33-byte one leaves both codes equal.
            If pbData.Length >= 36 Then
                Me.OffMarketTradeType = ReadICEStringValue(binReader, 3)
            End If
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc = New Xml.XmlDocument()
        Dim eventNode = doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(eventNode)
        XMLUtil.SaveAttribute(eventNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(eventNode, "TradeID", Me.TradeID)
        XMLUtil.SaveAttribute(eventNode, "Price", Me.Price)
        XMLUtil.SaveAttribute(eventNode, "Quantity", Me.Quantity)
        XMLUtil.SaveAttribute(eventNode, "OldOffMarketTradeType", Me.OldOffMarketTradeType)
        XMLUtil.SaveAttribute(eventNode, "DateTime", Me.DateTime)
        XMLUtil.SaveAttribute(eventNode, "OffMarketTradeType", Me.OffMarketTradeType)
        Return eventNode.OuterXml
    End Function

    Public TradeID As Long

    Public Price As Long

    Public Quantity As Integer

    Public OldOffMarketTradeType As String

    Public DateTime As Long

    Public OffMarketTradeType As String


End Class
