' Wraps a MIAX DoM message inside an application-data refresh response and converts it between
' bytes and XML. BuildMessageBytes and ParseMessageBytes share one layout: a one-byte
' request/response type, an eight-byte sequence number, a one-byte DoM type code, and then the DoM
' message's own bytes running to the end of the payload. Parsing rebuilds the inner message
' through the shared message factory. BuildMessageXML nests the inner message's XML under this
' message's element.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Xml
Namespace MIAXOnyxAppV1

    <CLSCompliant(False)> _
    Public Class MsgMIAXRefreshResponse
        Inherits MsgMIAXSesMApplicationData

        Public Overrides ReadOnly Property RequestResponseType() As OnyxRequestResponseType
            Get
                Return OnyxRequestResponseType.RefreshResponse
            End Get
        End Property

        Public SequenceNumber As ULong
        ''' <summary>
        ''' Must be set before BuildMessageBytes or BuildMessageXML runs, because both dereference
        ''' it.
        ''' </summary>
        Public DoMMessage As MsgMIAXDoM


        Public Sub New()
            MyBase.New(MessageType.MIAXOnyxRefreshResponse, MessageCategory.Misc)
        End Sub

        Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
            MyBase.New(MessageType.MIAXOnyxRefreshResponse, MessageCategory.Misc, piMessageVersion, pbData)

        End Sub

        Protected Overrides Sub InitMessageData()

        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()
            Dim ms As New IO.MemoryStream
            Dim Writer As New IO.BinaryWriter(ms)

            ' ParseMessageBytes reads past this byte without checking it, because
            ' RequestResponseType here always returns RefreshResponse.
            Writer.Write(CByte(RequestResponseType))

            Writer.Write(Me.SequenceNumber)


            Writer.Write(CByte(Me.DoMMessage.DoMMessageType))

            ' No length prefix comes before the DoM bytes, so they must stay the last field; the
            ' parser takes everything left in the stream as the inner message.
            Writer.Write(Me.DoMMessage.Bytes)

            Return ms.ToArray
        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
            Using Reader As New IO.BinaryReader(New IO.MemoryStream(pbData))

                Reader.ReadByte()

                Me.SequenceNumber = Reader.ReadUInt64()

                ' The wire code is mapped to a T4 MessageType so the factory can pick the concrete
                ' DoM class; the version 2 passed below equals mciMessageVersion in MsgMIAXOnyx.
                Dim DoMType As MessageType = MIAXOnyx.GetT4MessageTypeFromOnyxMessageTypeCode(CType(Reader.ReadByte, MsgMIAXDoM.MIAXDoMMessageType))

                Dim bytes As Byte() = Reader.ReadBytes(CInt(Reader.BaseStream.Length - Reader.BaseStream.Position))

                ' CType throws InvalidCastException if the factory returns anything that is not a
                ' MsgMIAXDoM.
                Me.DoMMessage = CType(Message.GetMessageFromMessageType(DoMType, 2, bytes), MsgMIAXDoM)
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim oMsgXML As XmlDocument = New XmlDocument
            Dim loBaseNode As XmlNode
            loBaseNode = oMsgXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
            oMsgXML.AppendChild(loBaseNode)

            XMLUtil.SaveAttribute(loBaseNode, "PacketType", Me.PacketType.ToString)

            XMLUtil.SaveAttribute(loBaseNode, "RequestResponseType", Me.RequestResponseType.ToString)

            XMLUtil.SaveAttribute(loBaseNode, "SequenceNumber", Me.SequenceNumber.ToString)

            Dim s As String = DoMMessage.ToXML()
            ' The DoM XML is loaded into its own document and then imported, because XmlDocument
            ' will not append a node that belongs to a different document.
            Dim doc As New XmlDocument()
            doc.LoadXml(s)
            Dim imported As XmlNode = oMsgXML.ImportNode(doc.DocumentElement, True)
            loBaseNode.AppendChild(imported)

            Return loBaseNode.OuterXml
        End Function
    End Class
End Namespace
