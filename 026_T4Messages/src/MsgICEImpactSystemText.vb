' Carries a system text notice with a timestamp and converts it to and from XML. The body has a
' fixed 1008-byte layout: 200 bytes of text, an 8-byte DateTime, then 800 bytes of extra text.
Imports System.Xml

Public Class MsgICEImpactSystemText
    Inherits MsgICEImpactMessageBase

    Public TextMessage As String
    ''' <summary>
    ''' The brackets let the field use the name DateTime, which is also a Visual Basic type keyword.
    ''' </summary>
    Public [DateTime] As Long
    Public TextMessageExtra As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactSystemText, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactSystemText, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        Me.TextMessage = String.Empty
        Me.TextMessageExtra = String.Empty
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMem)

        ' These widths must match the offsets that ParseMessageBytes uses: text at 0–199, the Long
        ' at 200–207, and the extra text starting at 208.
        EncodeStringValue(Me.TextMessage, 200, loWriter)
        EncodeLongValue(Me.DateTime, loWriter)
        EncodeStringValue(Me.TextMessageExtra, 800, loWriter)

        Return loMem.ToArray()
    End Function

    ''' <summary>
    ''' Reads each field by absolute offset instead of through a stream, so moving any boundary
    ''' means updating both this method and BuildMessageBytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Me.TextMessage = DecodeStringValue(pbData, 0, 200)
        Me.DateTime = DecodeLongValue(pbData, 200)
        Me.TextMessageExtra = DecodeStringValue(pbData, 208, 800)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As XmlDocument = New XmlDocument()
        Dim loBaseNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXmlDoc.AppendChild(loBaseNode)

        XMLUtil.SaveAttribute(loBaseNode, "TextMessage", Me.TextMessage)
        XMLUtil.SaveAttribute(loBaseNode, "DateTime", Me.DateTime.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "TextMessageExtra", Me.TextMessageExtra)

        Return loBaseNode.OuterXml
    End Function
End Class
