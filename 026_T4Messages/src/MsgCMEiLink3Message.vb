' Carries one exchange message inside a T4 message: schema version and id, a message type name,
' the raw payload bytes, and XML and FIX text renderings of it. BuildMessageBytes and
' ParseMessageBytes write and read the fields in one fixed order with no tags, so the two must
' change together. ParseMessageBytes reads the FIX string only when the message version is 2 or
' more, so data written under version 1 ends after the Xml field. BuildMessageXML puts the numeric
' fields on a root element and takes that root's children from the Xml property.
Imports System.IO


Public Class MsgCMEiLink3Message
    Inherits Message
    ''' <summary>
    ''' Messages built with this constant carry the FIX field, because ParseMessageBytes reads FIX
    ''' only for version 2 or higher.
    ''' </summary>
    Public Const mciMessageVersion As Short = 2

    Public Property MsgVersion As Integer
    Public Property MsgSchemaId As Integer
    Public Property MsgType As String
    Public Property Payload As Byte()

    Public Property Xml As String

    Public Property FIX As String

    Public Sub New(piMsgVersion As Integer, piMsgSchemaId As Integer, poMsgType As String, pPayload As Byte(), pXml As String, pFIX As String)
        MyBase.New(MessageType.CMEiLink3Message, MessageCategory.Misc, mciMessageVersion)
        Me.MsgVersion = piMsgVersion
        Me.MsgSchemaId = piMsgSchemaId
        Me.MsgType = poMsgType
        Me.Payload = pPayload
        Me.Xml = pXml
        Me.FIX = pFIX
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.CMEiLink3Message, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Strings start empty and Payload starts as a zero-length array, so BuildMessageBytes can
        ' read Payload.Length and write each string without a null check.
        Me.MsgVersion = 0
        Me.MsgSchemaId = 0
        Me.MsgType = String.Empty
        Me.Payload = New Byte() {}
        Me.Xml = String.Empty
        Me.FIX = String.Empty
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As MemoryStream
        Dim loWriter As BinaryWriter

        loMem = New MemoryStream()
        loWriter = New BinaryWriter(loMem)

        ' Layout: two little-endian Int32s, MsgType as a length-prefixed UTF-8 string, an Int32
        ' payload length, the raw payload, then Xml and FIX as length-prefixed strings. For
        ' example, MsgType "Order" and a 10-byte payload take 4+4+(1+5)+4+10 = 28 bytes before
        ' Xml.
        loWriter.Write(Me.MsgVersion)
        loWriter.Write(Me.MsgSchemaId)
        loWriter.Write(Me.MsgType)
        ' The payload has no terminator, so this count is the only way ParseMessageBytes knows how
        ' many raw bytes to take.
        loWriter.Write(Me.Payload.Length)
        loWriter.Write(Me.Payload, 0, Me.Payload.Length)
        loWriter.Write(Me.Xml)
        loWriter.Write(Me.FIX)

        Return loMem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim payloadLen As Integer
        Dim loReader = New BinaryReader(New MemoryStream(pbData))
        Me.MsgVersion = loReader.ReadInt32()
        Me.MsgSchemaId = loReader.ReadInt32()
        Me.MsgType = loReader.ReadString()
        payloadLen = loReader.ReadInt32()
        Me.Payload = loReader.ReadBytes(payloadLen)
        Me.Xml = loReader.ReadString()
        ' Version 1 data ends after Xml, so reading FIX from it would run past the end; FIX then
        ' keeps the value it held before parsing.
        If Me.MessageVersion >= 2 Then
            Me.FIX = loReader.ReadString()
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As System.Xml.XmlDocument
        Dim loRoot As System.Xml.XmlNode

        loDoc = New System.Xml.XmlDocument()
        loRoot = loDoc.CreateNode(System.Xml.XmlNodeType.Element, Messagetype.ToString(), "")
        loDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "Version", Me.MsgVersion)
        XMLUtil.SaveAttribute(loRoot, "SchemaId", Me.MsgSchemaId)
        XMLUtil.SaveAttribute(loRoot, "MsgType", Me.MsgType)

        '' trader publisher is already an in-bound XML message.
        '' leave the XML message as it is when the message is used for Trader Publisher.
        loRoot.InnerXml = Me.Xml

        '' add FIX
        XMLUtil.AddTextNode(loDoc, loRoot, "FIX", Me.FIX)

        Return XMLUtil.FormatXML(loDoc)
    End Function
End Class
