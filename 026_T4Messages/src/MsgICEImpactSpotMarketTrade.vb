' Describes one spot market trade, with its ids, price, quantity, timestamps, flags and delivery
' window, and converts it between a binary body and an XML element. BuildMessageBytes and
' ParseMessageBytes handle the same nine values in one fixed order, starting with the inherited
' MarketID, so the two lists must be changed together. The XML carries the same nine values, in
' the same order, as attributes named after the fields.
Imports System.Xml

Public Class MsgICEImpactSpotMarketTrade
    Inherits MsgICEImpactMarketMessage


    Public TradeID As Long
    Public Price As Long
    Public Quantity As Integer
    Public TransactDateTime As Long
    ''' <summary>
    ''' This value is stored and carried as a single raw byte; the class reads and writes it without
    ''' looking at any of its bits.
    ''' </summary>
    Public ExtraFlags As Byte
    Public DeliveryBeginDateTime As Long
    Public DeliveryEndDateTime As Long
    Public IsSystemPricedLeg As Boolean

    Public Sub New()
        MyBase.New(MessageType.ICEImpactSpotMarketTrade, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' This is the parsing constructor: the version and body bytes go to the base constructor
    ''' together with this message's fixed type and category.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactSpotMarketTrade, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMem)

        ' The order of these writes defines the wire layout. MarketID comes first as an Integer,
        ' then TradeID and Price as Longs and Quantity as an Integer. TransactDateTime, the
        ' one-byte ExtraFlags and both delivery times follow, and the Boolean comes last.
        EncodeIntegerValue(Me.MarketID, loWriter)
        EncodeLongValue(Me.TradeID, loWriter)
        EncodeLongValue(Me.Price, loWriter)
        EncodeIntegerValue(Me.Quantity, loWriter)
        EncodeLongValue(Me.TransactDateTime, loWriter)
        EncodeByteValue(Me.ExtraFlags, loWriter)
        EncodeLongValue(Me.DeliveryBeginDateTime, loWriter)
        EncodeLongValue(Me.DeliveryEndDateTime, loWriter)
        EncodeBooleanValue(Me.IsSystemPricedLeg, loWriter)

        Return loMem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        ' Restores the initial state before the body is read into the object.
        InitMessageData()

        ' Disposing the reader at the end of the block also closes the memory stream it wraps.
        ' Each read advances the stream, so only the order of the reads maps bytes to fields.
        Using loRdr As IO.BinaryReader = New IO.BinaryReader(New IO.MemoryStream(pbData))
            Me.MarketID = ReadICEIntegerValue(loRdr)
            Me.TradeID = ReadICELongValue(loRdr)
            Me.Price = ReadICELongValue(loRdr)
            Me.Quantity = ReadICEIntegerValue(loRdr)
            Me.TransactDateTime = ReadICELongValue(loRdr)
            Me.ExtraFlags = ReadICEByteValue(loRdr)
            Me.DeliveryBeginDateTime = ReadICELongValue(loRdr)
            Me.DeliveryEndDateTime = ReadICELongValue(loRdr)
            Me.IsSystemPricedLeg = ReadICEBooleanValue(loRdr)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As XmlDocument = New XmlDocument()
        Dim loBaseNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")

        loXmlDoc.AppendChild(loBaseNode)

        XMLUtil.SaveAttribute(loBaseNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(loBaseNode, "TradeID", Me.TradeID)
        XMLUtil.SaveAttribute(loBaseNode, "Price", Me.Price)
        XMLUtil.SaveAttribute(loBaseNode, "Quantity", Me.Quantity)
        XMLUtil.SaveAttribute(loBaseNode, "TransactDateTime", Me.TransactDateTime)
        XMLUtil.SaveAttribute(loBaseNode, "ExtraFlags", Me.ExtraFlags)
        XMLUtil.SaveAttribute(loBaseNode, "DeliveryBeginDateTime", Me.DeliveryBeginDateTime)
        XMLUtil.SaveAttribute(loBaseNode, "DeliveryEndDateTime", Me.DeliveryEndDateTime)
        XMLUtil.SaveAttribute(loBaseNode, "IsSystemPricedLeg", Me.IsSystemPricedLeg)

        Return loBaseNode.OuterXml
    End Function


End Class
