''' <summary>
''' Heartbeat message with no payload: BuildMessageBytes returns an empty array and
''' ParseMessageBytes ignores whatever data it gets. Only the type, the category and SeqNum carry
''' meaning. The XML is the bare element named after the message type, with SeqNum added only when
''' it is above zero. It has no LMESourceMessageTypeAttribute, unlike the other classes here.
''' </summary>
<System.CLSCompliant(False)> _
Public Class MsgLMESourceHeartbeat
    Inherits MsgLMESource

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.LMESourceHeartbeat, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub InitMessageData()


    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Return New Byte() {}

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As Xml.XmlDocument

        'Create the root node
        loDoc = New Xml.XmlDocument
        Dim loMain As Xml.XmlNode
        loMain = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loMain)

        ' Save the attributes from the message
        If Me.SeqNum > 0 Then XMLUtil.SaveAttribute(loMain, "SeqNum", Me.SeqNum.ToString())

        ' Return the XML
        Return loMain.OuterXml

    End Function

#End Region

#Region "Properties"

#End Region

End Class
