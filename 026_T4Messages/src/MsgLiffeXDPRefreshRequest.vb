Imports System.IO

''' <summary>
''' XDP request made of the 16-byte header and a 20-byte SourceID, 36 bytes in all.
''' </summary>
Public Class MsgLiffeXDPRefreshRequest
        Inherits MsgLiffeXDPMessageBase

        Public SourceID As String

        Public Sub New()
            MyBase.New(MessageType.LiffeXDPRefreshRequest, MessageCategory.Misc)
        End Sub


        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.LiffeXDPRefreshRequest, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub


        Protected Overrides Sub InitMessageData()
            MyBase.InitMessageData()

            ' Applies only to messages built here. Parsing replaces PacketType and
            ' NumberMsgEntries with what ParseHeader reads.
            PacketType = 22
            NumberMsgEntries = 1
            SourceID = ""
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

                ' Skips the header so the body lands at offset 16. WriteHeader runs after the body
                ' because it takes Length from the stream, which is 36 here.
                loWriter.Seek( 16, SeekOrigin.Begin )

                EncodeStringValue ( SourceID, 20, loWriter )

            ' Encode the common header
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

            ' Decode common header
            ParseHeader(loReader)

            ' Follows the header directly, and NUL padding is dropped.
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
            loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Messagetype.ToString(), "")
            loDoc.AppendChild(loRoot)

            ' Encode header elements
            HeaderToXML(loRoot)
            XMLUtil.SaveAttribute ( loRoot, "SourceID", SourceID )

            Return loRoot.OuterXml
        End Function
    End Class
