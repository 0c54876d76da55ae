' Wraps one packet from the derivatives feed without decoding its body. ParseMessageBytes reads
' only the 16-byte common header into the base fields and keeps the whole byte array, which
' BuildMessageBytes returns unchanged. The XML form therefore shows header attributes only.
Imports System.IO

Public Class MsgLiffeXDPGenericDerivativesMessage
    Inherits MsgLiffeXDPMessageBase

    Private Const mciMessageVersion As Short = 1
    ''' <summary>
    ''' This is the same array reference passed to ParseMessageBytes, so header fields changed
    ''' afterwards are not written back into it.
    ''' </summary>
    Private MsgPacket As Byte()

    Public Sub New()
        MyBase.New(MessageType.LiffeXDPGenericDerivativesMessage, MessageCategory.Depth)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.LiffeXDPGenericDerivativesMessage, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        MsgPacket = New Byte() {}
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Return MsgPacket
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim loMemStream As MemoryStream
        Dim loReader As BinaryReader

        loMemStream = New MemoryStream(pbData, 0, pbData.Length)
        loReader = New BinaryReader(loMemStream)

        ' Decode the header
        ParseHeader(loReader)
        loReader.Close()

        ' The array is stored whole, header included, and BuildMessageBytes returns exactly these
        ' bytes.
        MsgPacket = pbData
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As Xml.XmlDocument
        Dim loRoot As Xml.XmlNode

        loDoc = New Xml.XmlDocument()
        loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loRoot)

        ' Encode header elements
        HeaderToXML(loRoot)

        Return loRoot.OuterXml
    End Function
End Class
