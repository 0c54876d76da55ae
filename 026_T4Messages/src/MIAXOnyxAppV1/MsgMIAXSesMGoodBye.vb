' GoodBye session packet with a reason and a free-text field. The byte payload built here is empty
' and parsing reads nothing, so Reason and Text keep whatever the caller or InitMessageData set.
' Both fields appear in the XML view as attributes beside PacketType.
Option Explicit On
Option Strict On
Imports System.Xml



Namespace MIAXOnyxAppV1
    <CLSCompliant(False)> _
    Public Class MsgMIAXSesMGoodBye
        Inherits MsgMIAXSesM


        Public Overrides ReadOnly Property PacketType() As MIAXSesMPacketType
            Get
                Return MIAXSesMPacketType.GoodBye
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(MessageType.MIAXSesMGoodBye, MessageCategory.Misc)

        End Sub

        Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
            MyBase.New(MessageType.MIAXSesMGoodBye, MessageCategory.Misc, piMessageVersion, pbData)

        End Sub

#End Region

#Region "Msg Data"
        Public Reason As MIAXSesMGoodByeReasonType
        Public Text As String
#End Region

        Protected Overrides Sub InitMessageData()
            ' Text starts as an empty string rather than Nothing, so BuildMessageXML always has a
            ' string to pass for the Text attribute.
            Me.Text = ""
        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Return New Byte() {}

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim oMsgXML As XmlDocument = New XmlDocument
            Dim loBaseNode As XmlNode
            loBaseNode = oMsgXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
            oMsgXML.AppendChild(loBaseNode)

            XMLUtil.SaveAttribute(loBaseNode, "PacketType", Me.PacketType.ToString)

            ' If Reason holds a value the enum does not define, Enum.ToString writes it as digits.
            XMLUtil.SaveAttribute(loBaseNode, "Reason", Me.Reason.ToString)

            XMLUtil.SaveAttribute(loBaseNode, "Text", Me.Text)
            Return loBaseNode.OuterXml
        End Function
    End Class

End Namespace
