' Login response session packet with a fixed 10-byte payload: one status byte, one session ID byte
' and an eight-byte highest sequence number, written and read in that order. BuildMessageXML shows
' the same three fields beside PacketType.
Option Explicit On
Option Strict On
Imports System.Xml


Imports System.IO


Namespace MIAXOnyxAppV1
    <CLSCompliant(False)> _
    Public Class MsgMIAXSesMLoginResponse
        Inherits MsgMIAXSesM


        Public Overrides ReadOnly Property PacketType() As MIAXSesMPacketType
            Get
                Return MIAXSesMPacketType.LoginResponse
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(MessageType.MIAXSesMLoginResponse, MessageCategory.Misc)

        End Sub

        Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
            MyBase.New(MessageType.MIAXSesMLoginResponse, MessageCategory.Misc, piMessageVersion, pbData)

        End Sub

#End Region
#Region "Session Data"
        Public LoginStatus As MIAXSesMLoginStatusType
        Public SessionID As Byte
        Public HighestSequenceNumber As ULong

#End Region
        Protected Overrides Sub InitMessageData()

        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim ms As New IO.MemoryStream
            Dim Writer As New IO.BinaryWriter(ms)

            ' The write order here must match the read order in ParseMessageBytes; moving a field
            ' in only one of them shifts every later value.
            Writer.Write(CByte(Me.LoginStatus))

            Writer.Write(Me.SessionID)
            Writer.Write(CULng(Me.HighestSequenceNumber))

            Return ms.ToArray

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
            Using Reader As New IO.BinaryReader(New IO.MemoryStream(pbData))

                ' The byte is cast to the enum without validation, so an unknown status survives
                ' parsing and appears as a number in the XML.
                Me.LoginStatus = CType(Reader.ReadByte, MIAXSesMLoginStatusType)

                Me.SessionID = Reader.ReadByte()
                ' This read needs 8 more bytes; a payload shorter than 10 bytes makes BinaryReader
                ' throw EndOfStreamException here.
                Me.HighestSequenceNumber = Reader.ReadUInt64()
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim oMsgXML As XmlDocument = New XmlDocument
            Dim loBaseNode As XmlNode
            loBaseNode = oMsgXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
            oMsgXML.AppendChild(loBaseNode)
            XMLUtil.SaveAttribute(loBaseNode, "PacketType", Me.PacketType.ToString)
            XMLUtil.SaveAttribute(loBaseNode, "LoginStatus", Me.LoginStatus.ToString)
            XMLUtil.SaveAttribute(loBaseNode, "SessionID", Me.SessionID.ToString)
            XMLUtil.SaveAttribute(loBaseNode, "HighestSequenceNumber", Me.HighestSequenceNumber.ToString)
            Return loBaseNode.OuterXml
        End Function
    End Class

End Namespace
