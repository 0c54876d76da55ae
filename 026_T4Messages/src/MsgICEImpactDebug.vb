' Request message whose whole payload is RequestSeqID, a field from its request base class.
' BuildMessageBytes writes it and ParseMessageBytes reads it from offset 0, and BuildMessageXML
' shows it as a single attribute.
Imports System.IO

Public Class MsgICEImpactDebug
    Inherits MsgICEImpactRequestMessageBase
    Public Sub New()
        MyBase.New(MessageType.ICEImpactDebug, MessageCategory.Misc)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactDebug, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Defers to the request base's InitMessageData instead of calling BaseInitMessageData as the
    ''' non-request messages in this group do.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    ''' <summary>
    ''' The payload is just the 4-byte RequestSeqID, so ParseMessageBytes needs nothing beyond
    ''' offset 0.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim result = New MemoryStream()
        Dim binWriter = New BinaryWriter(result)
        EncodeIntegerValue(Me.RequestSeqID, binWriter)
        Return result.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Me.RequestSeqID = DecodeIntegerValue(pbData, 0)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc = New Xml.XmlDocument()
        Dim eventNode = doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(eventNode)
        XMLUtil.SaveAttribute(eventNode, "RequestSeqID", Me.RequestSeqID.ToString())
        Return eventNode.OuterXml
    End Function


End Class
