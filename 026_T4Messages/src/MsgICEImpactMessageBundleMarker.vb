Imports System.Xml
Imports System.IO

''' <summary>
''' This message wil not be sent as part of the normal data feed. It
''' will be added to the message bundle to mark the beginning and end of a bundle.
''' This can be used to provide transaction semantics to the consumer (client)
''' </summary>
''' <remarks></remarks>
Public Class MsgICEImpactMessageBundleMarker
    Inherits MsgICEImpactMessageBase

    ''' <summary>
    ''' StartOrEnd and IsTransactionEnd are each one byte on the wire. Only the first character
    ''' is sent, and an empty value is sent as NUL.
    ''' </summary>
    Public StartOrEnd As String
    Public TradeTransactionID As Int64
    Public IsTransactionEnd As String

    Public Sub New()
        MyBase.New(MessageType.ICEImpactMessageBundleMarker, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.ICEImpactMessageBundleMarker, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        Me.BaseInitMessageData()
        Me.StartOrEnd = ""
        Me.TradeTransactionID = 0
        Me.IsTransactionEnd = ""

    End Sub

    ''' <summary>
    ''' Layout is 10 bytes: StartOrEnd 1, TradeTransactionID 8, IsTransactionEnd 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream()
        Dim loWriter As New BinaryWriter(loStream)

        EncodeStringValue(Me.StartOrEnd, 1, loWriter)
        EncodeLongValue(Me.TradeTransactionID, loWriter)
        EncodeStringValue(Me.IsTransactionEnd, 1, loWriter)

        Return loStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        ' Fields are reset before reading, so a read that throws part-way leaves the unread
        ' fields at "", 0 and "".
        InitMessageData()

        ' Read sequentially, so the read order must match the encode order in
        ' BuildMessageBytes.
        Using loReader As New BinaryReader(New MemoryStream(pbData))
            Me.StartOrEnd = MsgICEImpactMessageBase.ReadICEStringValue(loReader, 1)
            Me.TradeTransactionID = MsgICEImpactMessageBase.ReadICELongValue(loReader)
            Me.IsTransactionEnd = MsgICEImpactMessageBase.ReadICEStringValue(loReader, 1)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New XmlDocument()
        Dim loNode As XmlNode
        loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "StartOrEnd", Me.StartOrEnd)
        XMLUtil.SaveAttribute(loNode, "TradeTransactionID", Me.TradeTransactionID)
        XMLUtil.SaveAttribute(loNode, "IsTransactionEnd", Me.IsTransactionEnd)

        Return loNode.OuterXml
    End Function

End Class
