' Carries the login reply: the request sequence number, a one-byte code, 120 bytes of text, a
' 300-byte comma-separated list of permitted market types and a second 300-byte list. Building
' joins MarketTypesPermissioned into the first list and writes the second one empty. Parsing reads
' both lists but splits only the first back into MarketTypesPermissioned. BuildMessageXML nests
' one MarketTypeID element per list entry.
Imports System.IO

Public Class MsgICEImpactLoginResponse
    Inherits MsgICEImpactMessageBase

    Public RequestSeqID As Integer
    Public Code As String
    Public Text As String
    ''' <summary>
    ''' Holds market type identifiers as strings; the encoder casts every entry to String.
    ''' </summary>
    Public MarketTypesPermissioned As ArrayList

    Public Sub New()
        MyBase.New(MessageType.ICEImpactLoginResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactLoginResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        MarketTypesPermissioned = New ArrayList
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim memStream As New MemoryStream
        Dim w As New BinaryWriter(memStream)

        MsgICEImpactMessageBase.EncodeIntegerValue(Me.RequestSeqID, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.Code, 1, w)
        MsgICEImpactMessageBase.EncodeStringValue(Me.Text, 120, w)
        ' ArrayList.ToArray(GetType(String)) throws InvalidCastException if any entry is not a
        ' string. The entries are joined with commas, so {"2", "5"} becomes "2,5".
        MsgICEImpactMessageBase.EncodeStringValue(String.Join(",", DirectCast(Me.MarketTypesPermissioned.ToArray(GetType(String)), String())), 300, w)
        ' The unallowed market types field follows and is written empty.
        MsgICEImpactMessageBase.EncodeStringValue("", 300, w)

        Return memStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Replaced before reading, so the list exists even if InitMessageData has not run.
        Me.MarketTypesPermissioned = New ArrayList

        Using reader As New BinaryReader(New MemoryStream(pbData))

            Me.RequestSeqID = MsgICEImpactMessageBase.ReadICEIntegerValue(reader)
            Me.Code = MsgICEImpactMessageBase.ReadICEStringValue(reader, 1)
            Me.Text = MsgICEImpactMessageBase.ReadICEStringValue(reader, 120)

            ' Two 300-byte lists are read; only the first (allowed) list is appended to
            ' MarketTypesPermissioned.
            Dim allowedMarketsRaw As String = MsgICEImpactMessageBase.ReadICEStringValue(reader, 300)
            Dim unallowedMarketsRaw As String = MsgICEImpactMessageBase.ReadICEStringValue(reader, 300)

            Me.MarketTypesPermissioned.Clear()
            ' Split always yields at least one element: "2,5" gives two entries, while an empty
            ' string gives one empty entry.
            Me.MarketTypesPermissioned.AddRange(allowedMarketsRaw.Split(","c))

        End Using

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New System.Xml.XmlDocument
        Dim bodyNode As Xml.XmlNode
        Dim marketsNode As Xml.XmlNode

        bodyNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(bodyNode)

        XMLUtil.SaveAttribute(bodyNode, "RequestSeqID", Me.RequestSeqID.ToString)
        XMLUtil.SaveAttribute(bodyNode, "Code", Me.Code)
        XMLUtil.SaveAttribute(bodyNode, "Text", Me.Text)

        ' The list becomes a child element rather than an attribute, holding one MarketTypeID per
        ' entry with the value in an id attribute.
        marketsNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, "MarketTypesPermissioned", "")
        bodyNode.AppendChild(marketsNode)
        For Each marketID As String In Me.MarketTypesPermissioned
            Dim marketIDNode As Xml.XmlNode
            marketIDNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, "MarketTypeID", "")
            marketsNode.AppendChild(marketIDNode)
            XMLUtil.SaveAttribute(marketIDNode, "id", marketID)
        Next

        Return bodyNode.OuterXml
    End Function
End Class
