''' <summary>
''' Carries a request sequence number and a text reply, converting them among field values, a fixed
''' 64-byte binary form and an XML element with one attribute for each.
''' </summary>
Public Class MsgICEImpactDebugResponse
    Inherits MsgICEImpactMessageBase
    Public Sub New()
        MyBase.New(MessageType.ICEImpactDebugResponse, MessageCategory.Misc)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactDebugResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim result = New System.IO.MemoryStream()
        Dim binWriter = New System.IO.BinaryWriter(result)
        EncodeIntegerValue(Me.RequestSeqID, binWriter)
        ' Text is written at a fixed width of 60, the same length the parser reads from offset 4.
        EncodeStringValue(Me.Text, 60, binWriter)
        Return result.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Me.RequestSeqID = DecodeIntegerValue(pbData, 0)
        ' Text starts right after the 4-byte RequestSeqID and spans 60 characters, ending at byte
        ' 64.
        Me.Text = DecodeStringValue(pbData, 4, 60)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc = New Xml.XmlDocument()
        Dim eventNode = doc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(eventNode)
        XMLUtil.SaveAttribute(eventNode, "RequestSeqID", Me.RequestSeqID.ToString())
        XMLUtil.SaveAttribute(eventNode, "Text", Me.Text)
        Return eventNode.OuterXml
    End Function

    ''' <summary>
    ''' Declared here because this class derives from the general message base, not from the request
    ''' base that supplies RequestSeqID to the debug request.
    ''' </summary>
    Public RequestSeqID As Integer

    Public Text As String


End Class
