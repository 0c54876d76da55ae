' Carries a string tagged with a TextDataType format. The body is the format written as a
' 7-bit-encoded integer, then the text as a length-prefixed UTF-8 string. ParseMessageBytes reads
' both fields back in the same order. The XML form writes both fields as attributes.
Imports System.IO

Public Class MsgTextData
    Inherits Message

    Private Const mciMessageVersion As Short = 1
    Public TextFormat As TextDataType
    Public Text As String

    Public Sub New()
        MyBase.New(MessageType.TextData, MessageCategory.Misc, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.TextData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Setting Text to "" lets a fresh message be built, because BinaryWriter.Write(String) throws
    ''' on Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        TextFormat = TextDataType.Text
        Text = ""
    End Sub

#Region "Protected Overrides Functions"
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim data As New System.IO.MemoryStream
        Dim writer As New System.IO.BinaryWriter(data, System.Text.Encoding.UTF8)

        Write7BitInt(writer, TextFormat)
        writer.Write(Text)

        Return data.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim data As New System.IO.MemoryStream(pbData)
        Dim reader As New System.IO.BinaryReader(data, System.Text.Encoding.UTF8)

        ' The read order must match BuildMessageBytes: the format integer comes first, then the
        ' string.
        TextFormat = Read7BitInt(reader)
        Text = reader.ReadString
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlNode

        root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)

        XMLUtil.SaveAttribute(root, "TextFormat", TextFormat)
        XMLUtil.SaveAttribute(root, "Text", Text)

        Return root.OuterXml
    End Function

#End Region

End Class
