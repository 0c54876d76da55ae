' Carries interval price limit data for a market: an IPLTPL hold type, a notification timestamp,
' an IsUp code, a hold duration, the up and down limits, and a type code. BuildMessageBytes writes
' a 35-byte body sequentially. ParseMessageBytes reads it back at absolute offsets, so the two
' must agree field for field. BuildMessageXML turns each field into a string attribute on one
' element named after the message type.
Imports System.IO

Public Class MsgICEImpactIntervalPriceLimits
    Inherits MsgICEImpactMarketMessage

    Public IPLTPLHoldType As String
    Public NotificationDateTime As Long
    Public IsUp As String
    Public IPLTPLHoldDuration As Integer
    Public IPLTPLUp As Long
    Public IPLTPLDown As Long
    ''' <summary>
    ''' Bracketed because Type is a keyword; the code refers to it as Me.Type.
    ''' </summary>
    Public [Type] As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactIntervalPriceLimits, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactIntervalPriceLimits, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' No string field gets a starting value here, so IPLTPLHoldType, IsUp and Type stay
        ' Nothing until they are parsed or assigned.
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim memStream As New MemoryStream
        Dim w As New BinaryWriter(memStream)

        MsgICEImpactMessageBase.EncodeIntegerValue(Me.MarketID, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.IPLTPLHoldType, 1, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.NotificationDateTime, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.IsUp, 1, w)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.IPLTPLHoldDuration, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.IPLTPLUp, w)
        MsgICEImpactMessageBase.EncodeLongValue(Me.IPLTPLDown, w)
        ' Type is the last byte, at offset 34, so the body is 4 + 1 + 8 + 1 + 4 + 8 + 8 + 1 = 35
        ' bytes.
        MsgICEImpactMessageBase.EncodeStringValue(Me.Type, 1, w)

        Return memStream.ToArray()
    End Function

    ''' <summary>
    ''' Offsets are absolute. For example, IsUp sits at 13 because MarketID (4 bytes),
    ''' IPLTPLHoldType (1) and NotificationDateTime (8) come before it.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        'MarketID 0:3
        Me.MarketID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)

        'IPLTPLHoldType 4:4
        Me.IPLTPLHoldType = MsgICEImpactMessageBase.DecodeStringValue(pbData, 4, 1)

        'NotificationDateTime 5:12
        Me.NotificationDateTime = MsgICEImpactMessageBase.DecodeLongValue(pbData, 5)

        'IsUp 13:13
        Me.IsUp = MsgICEImpactMessageBase.DecodeStringValue(pbData, 13, 1)

        'IPLTPLHoldDuration 14:17
        Me.IPLTPLHoldDuration = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 14)

        'IPLTPLUp 18:25
        Me.IPLTPLUp = MsgICEImpactMessageBase.DecodeLongValue(pbData, 18)

        'IPLTPLDown 26:33
        Me.IPLTPLDown = MsgICEImpactMessageBase.DecodeLongValue(pbData, 26)

        'Type 34:34
        Me.Type = MsgICEImpactMessageBase.DecodeStringValue(pbData, 34, 1)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New System.Xml.XmlDocument
        Dim bodyNode As System.Xml.XmlNode

        bodyNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(bodyNode)

        ' Every value, strings included, goes through ToString, so the three string fields must be
        ' set before this runs; calling ToString on Nothing throws.
        XMLUtil.SaveAttribute(bodyNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(bodyNode, "IPLTPLHoldType", Me.IPLTPLHoldType.ToString)
        XMLUtil.SaveAttribute(bodyNode, "NotificationDateTime", Me.NotificationDateTime.ToString)
        XMLUtil.SaveAttribute(bodyNode, "IsUp", Me.IsUp.ToString)
        XMLUtil.SaveAttribute(bodyNode, "IPLTPLHoldDuration", Me.IPLTPLHoldDuration.ToString)
        XMLUtil.SaveAttribute(bodyNode, "IPLTPLUp", Me.IPLTPLUp.ToString)
        XMLUtil.SaveAttribute(bodyNode, "IPLTPLDown", Me.IPLTPLDown.ToString)
        XMLUtil.SaveAttribute(bodyNode, "Type", Me.Type.ToString)

        Return bodyNode.OuterXml
    End Function
End Class
