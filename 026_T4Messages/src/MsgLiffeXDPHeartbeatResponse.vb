Imports System.IO


''' <summary>
''' XDP packet made of the 16-byte header followed by a 20-byte SourceID, 36 bytes in all.
''' </summary>
Public Class MsgLiffeXDPHeartbeatResponse
        Inherits MsgLiffeXDPMessageBase


        Public SourceID As String

        Public Sub New()
            MyBase.New(MessageType.LiffeXDPHeartbeatResponse, MessageCategory.Misc)
        End Sub


        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.LiffeXDPHeartbeatResponse, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub


        Protected Overrides Sub InitMessageData()
            MyBase.InitMessageData()

            ' Used when building. ParseHeader replaces PacketType and NumberMsgEntries with the
            ' received values.
            PacketType = 24
            SourceID = ""
            NumberMsgEntries = 1
        End Sub


        ''' <summary>
        '''    Build the binary message using the data in the t4 message
        ''' </summary>
        ''' <returns></returns>
        Protected Overrides Function BuildMessageBytes() As Byte()
            Dim loMemStream As MemoryStream
            Dim loWriter As BinaryWriter

            loMemStream = New MemoryStream()
            loWriter = New BinaryWriter(loMemStream)

            ' Encode header
                loWriter.Seek ( 16, SeekOrigin.Begin )

                ' The body is written first, after skipping the 16 header bytes, because
                ' WriteHeader fills Length from the stream length. Here that is 16 + 20 = 36.
                EncodeStringValue ( SourceID, 20, loWriter )

            ' Encode the header
            WriteHeader(loWriter)

            Return loMemStream.ToArray()
        End Function


        ''' <summary>
        '''     Given the actual message data binary, parse it into the message properties
        ''' </summary>
        Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
            Dim loMemStream As MemoryStream
            Dim loReader As BinaryReader

            loMemStream = New MemoryStream(pbData, 0, pbData.Length)
            loReader = New BinaryReader(loMemStream)

            ' Decode the header
            ParseHeader(loReader)

                ' Reads the 20 bytes straight after the header, and trailing NUL padding is
                ' dropped.
                SourceID = DecodeStringValue ( loReader, 20)

            loReader.Close()
        End Sub


        ''' <summary>
        '''     Build the XML document which represents this message content
        ''' </summary>
        Protected Overrides Function BuildMessageXML() As String
            Dim loDoc As Xml.XmlDocument
            Dim loRoot As Xml.XmlNode

            loDoc = New Xml.XmlDocument()
            loRoot = loDoc.CreateNode(Xml.xmlNodeType.Element,Messagetype.ToString, "")
            loDoc.AppendChild(loRoot)

            ' Encode header elements
            HeaderToXML(loRoot)

                XMLUtil.SaveAttribute ( loRoot, "SourceID", SourceID )

            Return loRoot.OuterXml
        End Function
     
    End Class
