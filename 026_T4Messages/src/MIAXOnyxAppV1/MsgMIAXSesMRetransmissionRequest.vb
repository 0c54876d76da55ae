' Retransmission request session packet that names a range of sequence numbers. Its payload is
' exactly two eight-byte unsigned integers, start then end, 16 bytes in all, and ParseMessageBytes
' must read them in the order BuildMessageBytes writes them. No ordering between the two values is
' checked here. The XML view shows both bounds as decimal attributes.
Option Explicit On
Option Strict On
Imports System.Xml


Imports System.IO


Namespace MIAXOnyxAppV1
    <CLSCompliant(False)> _
    Public Class MsgMIAXSesMRetransmissionRequest
        Inherits MsgMIAXSesM


        Public Overrides ReadOnly Property PacketType() As MIAXSesMPacketType
            Get
                Return MIAXSesMPacketType.RetransmissionRequest
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(MessageType.MIAXSesMRetransmissionRequest, MessageCategory.Misc)

        End Sub

        Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
            MyBase.New(MessageType.MIAXSesMRetransmissionRequest, MessageCategory.Misc, piMessageVersion, pbData)

        End Sub

#End Region
#Region "Session Data"
        Public StartSequenceNumber As ULong
        Public EndSequenceNumber As ULong

#End Region

        Protected Overrides Sub InitMessageData()

        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim ms As New IO.MemoryStream
            Dim Writer As New IO.BinaryWriter(ms)

            Writer.Write(Me.StartSequenceNumber)

            ' BinaryWriter stores each ULong little-endian, so a start of 5 becomes the bytes 05
            ' 00 00 00 00 00 00 00.
            Writer.Write(Me.EndSequenceNumber)

            Return ms.ToArray

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
            Using Reader As New IO.BinaryReader(New IO.MemoryStream(pbData))

                ' A payload shorter than 16 bytes makes one of these reads throw
                ' EndOfStreamException.
                Me.StartSequenceNumber = Reader.ReadUInt64()
                Me.EndSequenceNumber = Reader.ReadUInt64()

            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim oMsgXML As XmlDocument = New XmlDocument
            Dim loBaseNode As XmlNode
            loBaseNode = oMsgXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
            oMsgXML.AppendChild(loBaseNode)

            XMLUtil.SaveAttribute(loBaseNode, "PacketType", Me.PacketType.ToString)

            XMLUtil.SaveAttribute(loBaseNode, "StartSequenceNumber", Me.StartSequenceNumber.ToString)

            XMLUtil.SaveAttribute(loBaseNode, "EndSequenceNumber", Me.EndSequenceNumber.ToString)

            Return loBaseNode.OuterXml
        End Function
    End Class
End Namespace
