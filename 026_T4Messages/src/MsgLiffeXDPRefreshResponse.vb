' Represents the refresh response packet (PacketType 23). After the 16-byte common header comes a
' 28-byte body: source sequence number, 20-character source id, one-character status,
' reject-reason byte and two filler characters. BuildMessageBytes writes the body from offset 16
' and then the header, so the header's Length field covers both. ParseMessageBytes reads the
' header and then the body in the same order.
Imports System.IO

Public Class MsgLiffeXDPRefreshResponse
    Inherits MsgLiffeXDPMessageBase


    Public SourceSeqNum As Integer
    Public SourceID As String
    Public Status As String
    Public RejectReason As Byte
    Public Filler As String


    Public Sub New()
        MyBase.New(MessageType.LiffeXDPRefreshResponse, MessageCategory.Misc)
    End Sub


    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPRefreshResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        PacketType = 23
        NumberMsgEntries = 1
        SourceID = ""
        Status = ""
        RejectReason = 0
        Filler = ""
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

        ' Body offsets are SourceSeqNum 16–19, SourceID 20–39, Status 40, RejectReason 41 and
        ' Filler 42–43, so WriteHeader records a Length of 44.
        EncodeIntegerValue ( SourceSeqNum, loWriter)
        EncodeStringValue(SourceID, 20, loWriter)
        EncodeStringValue(Status, 1, loWriter)
        EncodeByteValue(RejectReason, loWriter)
        EncodeStringValue(Filler, 2, loWriter)

        ' This is called after the body so BaseStream.Length is already 44; calling it first would
        ' record 16.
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

        SourceSeqNum = DecodeIntegerValue(loReader)
        SourceID = DecodeStringValue(loReader, 20)
        ' A zero status byte decodes to an empty string.
        Status = DecodeStringValue(loReader, 1)
        RejectReason = DecodeByteValue(loReader)
        Filler = DecodeStringValue(loReader, 2)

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
 
        HeaderToXML(loRoot)
        XMLUtil.SaveAttribute(loRoot, "SourceSeqNum", SourceSeqNum)
        XMLUtil.SaveAttribute(loRoot, "SourceID", SourceID)
        XMLUtil.SaveAttribute(loRoot, "Status", Status)
        XMLUtil.SaveAttribute(loRoot, "RejectReason", RejectReason)
        XMLUtil.SaveAttribute(loRoot, "Filler", Filler, False)

        Return loRoot.OuterXml
    End Function
End Class
