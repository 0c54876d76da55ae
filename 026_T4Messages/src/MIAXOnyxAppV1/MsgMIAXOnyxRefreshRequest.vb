' Builds and reads a two-byte refresh request: a fixed request/response tag followed by the
' refresh type. The tag comes from the RequestResponseType property, which returns a constant. The
' parser therefore skips that byte rather than storing it, and RefreshType is the only state kept.
Imports System.IO
Imports System.Xml

Namespace MIAXOnyxAppV1

    ''' <summary> Section 5.5.1 - Refresh Request (R)
    ''' Customers request for a refresh of the complete product and order status by sending this message.
    ''' How this Message is sent.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class MsgMIAXOnyxRefreshRequest : Inherits MsgMIAXSesMApplicationData

        Public RefreshType As OnyxRefreshMessageType

        Public Overrides ReadOnly Property RequestResponseType As OnyxRequestResponseType
            Get
                Return OnyxRequestResponseType.RefreshRequest
            End Get
        End Property

        Public Sub New()
            MyBase.New(MessageType.MIAXOnyxRefreshRequest, MessageCategory.Misc)
        End Sub

        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.MIAXOnyxRefreshRequest, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()
            Dim oStream As New MemoryStream()
            Dim oWriter As New BinaryWriter(oStream)
            ' This occupies the first byte. ParseMessageBytes discards it because the property it
            ' comes from cannot be set.
            oWriter.Write(RequestResponseType)
            ' RefreshType is the second byte. ParseMessageBytes reads it with ReadByte, so its
            ' Write overload must emit exactly one byte.
            oWriter.Write(RefreshType)
            Return oStream.ToArray
        End Function

        Protected Overrides Sub ParseMessageBytes(pbData As Byte())
            Using oReader = New BinaryReader(New MemoryStream(pbData))
                oReader.ReadByte()
                RefreshType = oReader.ReadByte()
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim oXD = New XmlDocument
            Dim oRoot As XmlNode = oXD.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
            oXD.AppendChild(oRoot)

            ' PacketType comes from the base class and is not written by BuildMessageBytes, yet
            ' the XML shows it alongside the two payload values.
            XMLUtil.SaveAttribute(oRoot, "PacketType", Me.PacketType.ToString)
            XMLUtil.SaveAttribute(oRoot, "RequestResponseType", RequestResponseType.ToString)
            XMLUtil.SaveAttribute(oRoot, "RefreshType", RefreshType.ToString)

            Return oRoot.OuterXml
        End Function

    End Class

End Namespace
