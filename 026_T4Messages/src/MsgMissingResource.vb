' Transports a list of missing resource records, each holding a culture, source, name and value.
' BuildMessageBytes writes a 4-byte count followed by each record's four strings.
' ParseMessageBytes builds a fresh list by reading the same count and fields in the same order.
' BuildMessageXML emits one Resource child element per record, with the four values as attributes.
Imports System.IO
Imports System.Xml
Imports T4

''' <summary>
''' Message:
''' Notification from clients regarding missing resource references.
''' </summary>
Public Class MsgMissingResource
    Inherits Message

#Region "Message definition"

    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.MissingResource, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MissingResource, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

#End Region

    Public Resources As List(Of ResourceManager.MissingResource)

    Protected Overrides Sub InitMessageData()
        ' Starts empty rather than Nothing, so the byte and XML builders can iterate it even when
        ' no record has been added.
        Me.Resources = New List(Of ResourceManager.MissingResource)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mem As New System.IO.MemoryStream
        Dim writer As New BinaryWriter(mem, System.Text.Encoding.UTF8)

        ' Int32 count, written by BinaryWriter as 4 little-endian bytes; a zero count yields a
        ' payload holding only this prefix.
        writer.Write(Me.Resources.Count)
        For Each res As ResourceManager.MissingResource In Me.Resources
            WriteShortString(writer, res.Culture)
            WriteString(writer, res.Source)
            WriteString(writer, res.ResName)
            ' The value uses BinaryWriter's own length-prefixed string rather than the helpers
            ' used above, so the parser must read it with reader.ReadString; BinaryWriter rejects
            ' a Nothing string here.
            writer.Write(res.ResValue)
        Next

        Return mem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim mem As New MemoryStream(pbData)
        Dim reader As New BinaryReader(mem, System.Text.Encoding.UTF8)

        Me.Resources = New List(Of ResourceManager.MissingResource)
        ' The count is read once as the loop bound; a count of 0 gives 0 To -1, so no records are
        ' read and the list stays empty.
        For i As Integer = 0 To reader.ReadInt32() - 1
            Dim Culture As String = ReadShortString(reader)
            Dim Source As String = ReadString(reader)
            Dim ResName As String = ReadString(reader)
            Dim ResValue As String = reader.ReadString()
            Me.Resources.Add(New ResourceManager.MissingResource(Culture, Source, ResName, ResValue))
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument
        Dim el As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(el)
        For Each res As ResourceManager.MissingResource In Me.Resources
            Dim elRes As XmlNode = doc.CreateNode(XmlNodeType.Element, "Resource", "")
            el.AppendChild(elRes)
            XMLUtil.SaveAttribute(elRes, NameOf(res.Culture), res.Culture)
            XMLUtil.SaveAttribute(elRes, NameOf(res.Source), res.Source)
            XMLUtil.SaveAttribute(elRes, NameOf(res.ResName), res.ResName)
            XMLUtil.SaveAttribute(elRes, NameOf(res.ResValue), res.ResValue)
        Next
        Return el.OuterXml
    End Function

End Class
