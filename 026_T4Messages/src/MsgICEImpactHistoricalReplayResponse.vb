' Carries the reply to a historical replay request: the request sequence number it answers, a
' multicast group address and port, a session number, and a start and end sequence number.
' BuildMessageBytes writes the fields in a fixed order with the base encoders. ParseMessageBytes
' reads them back from absolute offsets. BuildMessageXML renders them as attributes of one element
' named after the message type. The write order and the parse offsets describe the same 31-byte
' layout (4 + 15 + 2 + 2 + 4 + 4), so a change to one needs the same change in the other.
Imports System.IO

Public Class MsgICEImpactHistoricalReplayResponse
	Inherits MsgICEImpactMessageBase

    Public RequestSeqID As Integer
    Public MulticastGroupAddr As String
    Public MulticastGroupPort As Short
    Public SessionID As Short
    Public StartSequenceNumber As Integer
    Public EndSequenceNumber As Integer

    Public Sub New()
        MyBase.New(MessageType.ICEImpactHistoricalReplayResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactHistoricalReplayResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ' Only the address is given a starting value; the numeric fields already default to zero.
        MulticastGroupAddr = String.Empty
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim memStream As New MemoryStream
        Dim w As New BinaryWriter(memStream)

        MsgICEImpactMessageBase.EncodeIntegerValue(Me.RequestSeqID, w)
        ' The address takes a fixed 15 bytes, so the port starts at offset 4 + 15 = 19, matching
        ' the parse offsets.
        MsgICEImpactMessageBase.EncodeStringValue(Me.MulticastGroupAddr, 15, w)
        MsgICEImpactMessageBase.EncodeShortValue(Me.MulticastGroupPort, w)
        MsgICEImpactMessageBase.EncodeShortValue(Me.SessionID, w)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.StartSequenceNumber, w)
        MsgICEImpactMessageBase.EncodeIntegerValue(Me.EndSequenceNumber, w)

        Return memStream.ToArray()
    End Function

    ''' <summary>
    ''' Reads each field at a hard-coded offset rather than with a sequential reader, so every
    ''' offset must equal the summed width of the fields written before it.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'RequestSeqID 0:3
        Me.RequestSeqID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)

        'MulticastGroupAddr 4:18 (15bytes)
        Me.MulticastGroupAddr = MsgICEImpactMessageBase.DecodeStringValue(pbData, 4, 15)

        'MulticastGroupPort 19:20
        Me.MulticastGroupPort = MsgICEImpactMessageBase.DecodeShortValue(pbData, 19)

        'SessionID 21:22
        Me.SessionID = MsgICEImpactMessageBase.DecodeShortValue(pbData, 21)

        'StartSequenceNumber 23:26
        Me.StartSequenceNumber = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 23)

        'EndSequenceNumber 27:30
        Me.EndSequenceNumber = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 27)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New System.Xml.XmlDocument
        Dim bodyNode As System.Xml.XmlNode

        ' The element name comes from the MessageType value, so the XML root names the kind of
        ' message.
        bodyNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(bodyNode)

        XMLUtil.SaveAttribute(bodyNode, "RequestSeqID", Me.RequestSeqID)
        XMLUtil.SaveAttribute(bodyNode, "MulticastGroupAddr", Me.MulticastGroupAddr)
        XMLUtil.SaveAttribute(bodyNode, "MulticastGroupPort", Me.MulticastGroupPort)
        XMLUtil.SaveAttribute(bodyNode, "SessionID", Me.SessionID)
        XMLUtil.SaveAttribute(bodyNode, "StartSequenceNumber", Me.StartSequenceNumber)
        XMLUtil.SaveAttribute(bodyNode, "EndSequenceNumber", Me.EndSequenceNumber)

        Return bodyNode.OuterXml
    End Function
End Class
