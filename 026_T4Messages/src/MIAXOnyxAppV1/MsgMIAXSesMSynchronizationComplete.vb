' Synchronization-complete session packet that conveys only its packet kind. Its byte payload is
' empty when built, and any bytes it receives are ignored when parsed. The XML view consists of
' one element named after MessageType with a single PacketType attribute.
Option Explicit On
Option Strict On
Imports System.Xml


Namespace MIAXOnyxAppV1
    <CLSCompliant(False)> _
    Public Class MsgMIAXSesMSynchronizationComplete
        Inherits MsgMIAXSesM


        Public Overrides ReadOnly Property PacketType() As MIAXSesMPacketType
            Get
                Return MIAXSesMPacketType.SynchronizationComplete
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(MessageType.MIAXSesMSynchronizationComplete, MessageCategory.Misc)

        End Sub

        Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
            MyBase.New(MessageType.MIAXSesMSynchronizationComplete, MessageCategory.Misc, piMessageVersion, pbData)

        End Sub

#End Region

        Protected Overrides Sub InitMessageData()

        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Return New Byte() {}
        End Function

        ''' <summary>
        ''' No fields are read, so the message parses the same way whatever length of payload
        ''' arrives.
        ''' </summary>
        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim oMsgXML As XmlDocument = New XmlDocument
            Dim loBaseNode As XmlNode
            ' The root element takes its name from MessageType, and PacketType is its only
            ' attribute.
            loBaseNode = oMsgXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
            oMsgXML.AppendChild(loBaseNode)
            XMLUtil.SaveAttribute(loBaseNode, "PacketType", Me.PacketType.ToString)
            Return loBaseNode.OuterXml
        End Function
    End Class

End Namespace
