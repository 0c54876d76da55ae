Imports System.IO

''' <summary>
''' XDP request for a sequence range: the 16-byte header, then BeginSeqNum 4, EndSeqNum 4 and
''' SourceID 20, 44 bytes in all.
''' </summary>
Public Class MsgLiffeXDPRetransmissionRequest
    Inherits MsgLiffeXDPMessageBase

    Public BeginSeqNum As Integer
    Public EndSeqNum As Integer
    Public SourceID As String


    Public Sub New()
        MyBase.New(MessageType.LiffeXDPRetransmissionRequest, MessageCategory.Misc)
    End Sub


    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPRetransmissionRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' Build-side values. ParseHeader overwrites PacketType and NumberMsgEntries when parsing.
        PacketType = 20
        NumberMsgEntries = 1
        BeginSeqNum = 0
        EndSeqNum = 0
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

        ' Encode the common header
        loWriter.Seek(16, SeekOrigin.Begin)

        ' Written after skipping the 16 header bytes. WriteHeader comes last, so the Length field
        ' reads 44.
        EncodeIntegerValue(BeginSeqNum, loWriter)
        EncodeIntegerValue(EndSeqNum, loWriter)
        EncodeStringValue(SourceID, 20, loWriter)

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

        ' Decode the common header
        ParseHeader(loReader)

        ' Same order as BuildMessageBytes, and both integers are big-endian on the wire.
        BeginSeqNum = DecodeIntegerValue(loReader)
        EndSeqNum = DecodeIntegerValue(loReader)
        SourceID = DecodeStringValue(loReader, 20)

        loReader.Close()
    End Sub

    ''' <summary>
    '''     Build the XML document which represents this message content
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As Xml.XmlDocument
        Dim loRoot As xml.xmlNode

        loDoc = New xml.xmlDocument()
        loRoot = loDoc.CreateNode(xml.xmlNodeType.Element, Messagetype.ToString(), "")
        loDoc.AppendChild(loRoot)

        ' Encode header elements
        HeaderToXML(loRoot)

        XMLUtil.saveAttribute ( loRoot, "BeginSeqNum", BeginSeqNum )
        XMLUtil.saveAttribute ( loRoot, "EndSeqNum", EndSeqNum )
        XMLUtil.saveAttribute ( loRoot, "SourceID", SourceID )

        Return loRoot.OuterXml
    End Function

End Class
