' Converts a market's opening price between a 20-byte binary record and an XML element: a 4-byte
' MarketID, then the 8-byte OpenPrice and the 8-byte DateTime. BuildMessageBytes and
' ParseMessageBytes use the same field order, so they must be changed together.
Imports System.IO
Imports System.Xml

Public Class MsgICEImpactOpenPrice
    Inherits MsgICEImpactMarketMessage

    ''' <summary>
    ''' Written and read as a raw long. This message carries no price denominator.
    ''' </summary>
    Public OpenPrice As Long
    ''' <summary>
    ''' Brackets escape the name. The value is a raw Long, not a System.DateTime.
    ''' </summary>
    Public [DateTime] As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactOpenPrice, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOpenPrice, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Only calls BaseInitMessageData, and ParseMessageBytes then assigns all three fields declared
    ''' here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim datastream As MemoryStream = New MemoryStream
        Dim binarywriter As BinaryWriter = New BinaryWriter(datastream)

        MsgICEImpactMessageBase.EncodeIntegerValue(Me.MarketID, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.OpenPrice, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.DateTime, binarywriter)

        Return datastream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Resets first, then reads the fields sequentially in write order.
        InitMessageData()
        Using objBinaryReader As BinaryReader = New BinaryReader(New MemoryStream(pbData))
            Me.MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
            Me.OpenPrice = MsgICEImpactMessageBase.ReadICELongValue(objBinaryReader)
            Me.DateTime = MsgICEImpactMessageBase.ReadICELongValue(objBinaryReader)

        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDocument As New XmlDocument
        Dim objXMLNode As XmlNode

        objXMLNode = objXMLDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDocument.AppendChild(objXMLNode)
        XMLUtil.SaveAttribute(objXMLNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "OpenPrice", Me.OpenPrice.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "DateTime", Me.DateTime.ToString)

        Return objXMLNode.OuterXml
    End Function
End Class
