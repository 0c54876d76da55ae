' Encodes and decodes the logout request, whose whole body is the four-byte RequestSeqID inherited
' from MsgICEImpactRequestMessageBase. BuildMessageXML renders that one value as an attribute of
' an element named after the message type.
Imports System.IO

Public Class MsgICEImpactLogoutRequest
    Inherits MsgICEImpactRequestMessageBase

#Region "Members"

    Public Sub New()
        MyBase.New(MessageType.ICEImpactLogoutRequest, MessageCategory.Misc)
    End Sub

#End Region

#Region "Initialization and Serialization"

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactLogoutRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Adds no fields, so only the request base initialization runs.
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim memStream As New MemoryStream
        Dim w As New BinaryWriter(memStream)

        MsgICEImpactMessageBase.EncodeIntegerValue(Me.RequestSeqID, w)

        Return memStream.ToArray()
    End Function

    ''' <summary>
    ''' Reads the sequence number from offset 0, the single field the encoder writes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'RequestSeqID 0:3
        Me.RequestSeqID = MsgICEImpactMessageBase.DecodeIntegerValue(pbData, 0)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New System.Xml.XmlDocument
        Dim bodyNode As System.Xml.XmlNode

        bodyNode = objXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(bodyNode)

        XMLUtil.SaveAttribute(bodyNode, "RequestSeqID", Me.RequestSeqID.ToString)

        Return bodyNode.OuterXml
    End Function

#End Region

End Class
