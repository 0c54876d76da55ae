' Login request session packet made of fixed-width text fields followed by a session byte and a
' sequence number. BuildMessageBytes and ParseMessageBytes must walk the fields in the same order
' and with the same widths: 5, 5, 8 and 8 space-padded ASCII bytes, then one byte and an
' eight-byte unsigned integer, 35 bytes in all. The padded-string helpers come from MsgMIAXOnyx.
' BuildMessageXML lists every field as an attribute.
Option Explicit On
Option Strict On
Imports System.Xml
Imports System.IO


Namespace MIAXOnyxAppV1
    <CLSCompliant(False)> _
    Public Class MsgMIAXSesMLoginRequest
        Inherits MsgMIAXSesM


        Public Overrides ReadOnly Property PacketType() As MIAXSesMPacketType
            Get
                Return MIAXSesMPacketType.LoginRequest
            End Get
        End Property

#Region "Constructors"
        Public Sub New()
            MyBase.New(MessageType.MIAXSesMLoginRequest, MessageCategory.Misc)

        End Sub

        Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
            MyBase.New(MessageType.MIAXSesMLoginRequest, MessageCategory.Misc, piMessageVersion, pbData)

        End Sub

#End Region

#Region "Session Data"
        Public SesMVersion As String 'Length = 5 bytes
        Public Username As String 'Length = 5 bytes
        Public ComputerID As String 'length = 8 bytes
        ''' <summary>
        ''' Sent as 8 padded bytes, the same width as ComputerID.
        ''' </summary>
        Public ApplicationProtocol As String
        Public RequestedSession As Byte
        Public RequestedSequenceNumber As ULong
#End Region

        Protected Overrides Sub InitMessageData()
            ' These empty defaults matter because WritePaddedString reads the string's Length and
            ' would fail on Nothing.
            Me.SesMVersion = ""
            Me.Username = ""
            Me.ComputerID = ""
            Me.ApplicationProtocol = ""
        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim ms As New IO.MemoryStream
            Dim Writer As New IO.BinaryWriter(ms)

            ' Each call throws ArgumentOutOfRangeException if the value is longer than its width.
            ' For example, a six-character Username fails, while "ab" is sent as "ab" followed by
            ' three spaces.
            WritePaddedString(Writer, Me.SesMVersion, 5)
            WritePaddedString(Writer, Me.Username, 5)
            WritePaddedString(Writer, Me.ComputerID, 8)
            WritePaddedString(Writer, Me.ApplicationProtocol, 8)

            Writer.Write(Me.RequestedSession)
            ' BinaryWriter writes the ULong as 8 little-endian bytes.
            Writer.Write(Me.RequestedSequenceNumber)

            Return ms.ToArray

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
            Using Reader As New IO.BinaryReader(New IO.MemoryStream(pbData))

                ' Trailing spaces are trimmed on read, so a value that really ended in spaces
                ' comes back shorter than it was sent.
                Me.SesMVersion = ReadPaddedString(Reader, 5)
                Me.Username = ReadPaddedString(Reader, 5)
                Me.ComputerID = ReadPaddedString(Reader, 8)
                Me.ApplicationProtocol = ReadPaddedString(Reader, 8)
                Me.RequestedSession = Reader.ReadByte()
                Me.RequestedSequenceNumber = Reader.ReadUInt64()

            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim oMsgXML As XmlDocument = New XmlDocument
            Dim loBaseNode As XmlNode
            loBaseNode = oMsgXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
            oMsgXML.AppendChild(loBaseNode)
            XMLUtil.SaveAttribute(loBaseNode, "PacketType", Me.PacketType.ToString)
            XMLUtil.SaveAttribute(loBaseNode, "SesMVersion", Me.SesMVersion)
            XMLUtil.SaveAttribute(loBaseNode, "Username", Me.Username)
            XMLUtil.SaveAttribute(loBaseNode, "ComputerID", Me.ComputerID)
            XMLUtil.SaveAttribute(loBaseNode, "ApplicationProtocol", Me.ApplicationProtocol)
            XMLUtil.SaveAttribute(loBaseNode, "RequestedSession", Me.RequestedSession.ToString)
            XMLUtil.SaveAttribute(loBaseNode, "RequestedSequenceNumber", Me.RequestedSequenceNumber.ToString)
            Return loBaseNode.OuterXml
        End Function
    End Class

End Namespace
