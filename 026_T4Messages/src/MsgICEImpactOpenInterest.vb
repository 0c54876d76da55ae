' Converts one open-interest update for a market between a binary record and an XML element.
' BuildMessageBytes writes MarketID, OpenInterest, OpenInterestChange, DateTime and a 10-character
' OpenInterestDate in that order, 4+4+4+8+10 = 30 bytes in all. ParseMessageBytes reads them back
' in the same order, so the two must be changed together.
Imports System.IO
Imports System.Xml

Public Class MsgICEImpactOpenInterest
    Inherits MsgICEImpactMarketMessage

    Public OpenInterest As Integer
    Public OpenInterestChange As Integer
    ''' <summary>
    ''' Brackets escape the name. The field holds a raw Long, not a System.DateTime value.
    ''' </summary>
    Public [DateTime] As Long
    Public OpenInterestDate As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactOpenInterest, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOpenInterest, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Only calls BaseInitMessageData. Every field declared here is assigned again by
    ''' ParseMessageBytes anyway.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim datastream As MemoryStream = New MemoryStream
        Dim binarywriter As BinaryWriter = New BinaryWriter(datastream)

        MsgICEImpactMessageBase.EncodeIntegerValue(Me.MarketID, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.OpenInterest, binarywriter)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.OpenInterestChange, binarywriter)
        MsgICEImpactMessageBase.EncodeLongValue(Me.DateTime, binarywriter)
        ' Written at a fixed width of 10, as the last field in the record.
        MsgICEImpactMessageBase.EncodeStringValue(Me.OpenInterestDate, 10, binarywriter)


        Return datastream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Resets through InitMessageData first, then reads the five fields in the order
        ' BuildMessageBytes writes them.
        InitMessageData()
        Using objBinaryReader As BinaryReader = New BinaryReader(New MemoryStream(pbData))
            Me.MarketID = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
            Me.OpenInterest = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
            Me.OpenInterestChange = MsgICEImpactMessageBase.ReadICEIntegerValue(objBinaryReader)
            Me.DateTime = MsgICEImpactMessageBase.ReadICELongValue(objBinaryReader)
            Me.OpenInterestDate = MsgICEImpactMessageBase.ReadICEStringValue(objBinaryReader, 10)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDocument As New XmlDocument
        Dim objXMLNode As XmlNode

        objXMLNode = objXMLDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDocument.AppendChild(objXMLNode)
        XMLUtil.SaveAttribute(objXMLNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "OpenInterest", Me.OpenInterest.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "OpenInterestChange", Me.OpenInterestChange.ToString)
        XMLUtil.SaveAttribute(objXMLNode, "DateTime", Me.DateTime.ToString)
        ' OpenInterestDate is passed as it stands, while the numeric fields are converted with
        ' ToString.
        XMLUtil.SaveAttribute(objXMLNode, "OpenInterestDate", Me.OpenInterestDate)

        Return objXMLNode.OuterXml
    End Function
End Class
