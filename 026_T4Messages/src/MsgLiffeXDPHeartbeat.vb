Imports System.IO

''' <summary>
''' Header-only XDP packet with no body.
''' </summary>
Public Class MsgLiffeXDPHeartbeat
    Inherits MsgLiffeXDPMessageBase


    Public Sub New()
        MyBase.New(MessageType.LiffeXDPHeartbeat, MessageCategory.Misc)
    End Sub


    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' These values apply only to a message built here. A parsed heartbeat keeps the PacketType
        ' and NumberMsgEntries read by ParseHeader.
        PacketType = 2
        DeliveryFlag = 0
        NumberMsgEntries = 0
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

        ' The packet is the 16-byte header alone; WriteHeader takes the Length field from the
        ' stream, so the stream is given the header's length first.
        loMemStream.SetLength(16)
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

        Return loRoot.OuterXml
    End Function


    
End Class
