' Logout request session packet carrying a one-byte reason and an ASCII text that fills the rest
' of the payload. The text has no length prefix, so it must remain the final field in both
' BuildMessageBytes and ParseMessageBytes. An empty Text produces a one-byte payload.
Option Explicit On
Option Strict On
Imports System.Xml


Imports System.IO


Namespace MIAXOnyxAppV1
    <CLSCompliant(False)> _
    Public Class MsgMIAXSesMLogoutRequest
        Inherits MsgMIAXSesM


        Public Overrides ReadOnly Property PacketType() As MIAXSesMPacketType
            Get
                Return MIAXSesMPacketType.LogoutRequest
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(MessageType.MIAXSesMLogoutRequest, MessageCategory.Misc)

        End Sub

        Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
            MyBase.New(MessageType.MIAXSesMLogoutRequest, MessageCategory.Misc, piMessageVersion, pbData)

        End Sub

#End Region
#Region "Session Data"
        Public Reason As MIAXSesMLogoutReasonType
        Public Text As String
#End Region

        Protected Overrides Sub InitMessageData()
            ' WriteVarString passes Text to Encoding.ASCII.GetBytes, which throws
            ' ArgumentNullException on Nothing, so Text defaults to an empty string.
            Me.Text = ""
        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim ms As New IO.MemoryStream
            Dim Writer As New IO.BinaryWriter(ms)

            Writer.Write(CByte(Me.Reason))
            ' Encoding.ASCII writes characters outside ASCII as '?', so such text does not survive
            ' a round trip.
            WriteVarString(Writer, Me.Text)

            Return ms.ToArray

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
            Using Reader As New IO.BinaryReader(New IO.MemoryStream(pbData))

                Me.Reason = CType(Reader.ReadByte, MIAXSesMLogoutReasonType)
                ' Reads every byte left after the reason, so any trailing bytes become part of
                ' Text.
                Me.Text = ReadVarString(Reader)
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim oMsgXML As XmlDocument = New XmlDocument
            Dim loBaseNode As XmlNode
            loBaseNode = oMsgXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
            oMsgXML.AppendChild(loBaseNode)

            XMLUtil.SaveAttribute(loBaseNode, "PacketType", Me.PacketType.ToString)

            XMLUtil.SaveAttribute(loBaseNode, "Reason", Me.Reason.ToString)

            XMLUtil.SaveAttribute(loBaseNode, "Text", Me.Text)
            Return loBaseNode.OuterXml
        End Function
    End Class
End Namespace
