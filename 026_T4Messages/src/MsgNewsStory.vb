' Carries a news story made of identifiers, author, creation time, title, description, a category
' list and a deleted flag. BuildMessageBytes always writes the version 2 layout, which places ID2
' and SourceID after the categories. ParseMessageBytes reads those two trailing fields only when
' MessageVersion is above 1 and otherwise sets them to empty strings. BuildMessageXML renders the
' fields as attributes, with one Category child element per category.
Imports System.IO
Imports System.Xml
Imports T4

''' <summary>
''' Message:
''' Contents of a news story
''' </summary>
Public Class MsgNewsStory
    Inherits Message

#Region "Message definition"

    ''' <summary>
    ''' Version 2 appended ID2 and SourceID to the end of the byte layout; older payloads end after
    ''' the categories.
    ''' </summary>
    Private Const mciMessageVersion As Short = 2

    Public Sub New()
        MyBase.New(MessageType.NewsStory, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.NewsStory, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region

    Public ID2 As String
    Public Author As String
    Public DateCreated As Date
    Public Title As String
    Public Description As String
    Public Categories As List(Of String)
    Public Deleted As Boolean
    Public SourceID As String

    Protected Overrides Sub InitMessageData()
        Me.Categories = New List(Of String)
        Me.Deleted = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mem As New System.IO.MemoryStream
        Dim writer As New BinaryWriter(mem, System.Text.Encoding.UTF8)

        ' A leading Int32 zero; ParseMessageBytes reads and discards these 4 bytes, so both sides
        ' must keep them in place.
        writer.Write(0)
        WriteShortString(writer, IfNull(Author, ""))
        ' Written as a fixed 8-byte Int64 of ticks and restored with New Date(ticks), which does
        ' not carry the DateTimeKind.
        writer.Write(DateCreated.Ticks)
        writer.Write(IfNull(Title, ""))
        writer.Write(IfNull(Description, ""))
        WriteBoolean(writer, Deleted)
        ' 4-byte category count followed by one short string per category; an empty list writes
        ' only the zero count.
        writer.Write(Categories.Count)
        For Each s As String In Categories
            WriteShortString(writer, IfNull(s, ""))
        Next
        WriteShortString(writer, ID2)
        WriteShortString(writer, SourceID)

        Return mem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim mem As New MemoryStream(pbData)
        Dim reader As New BinaryReader(mem, System.Text.Encoding.UTF8)

        reader.ReadInt32()
        Author = ReadShortString(reader)
        DateCreated = New Date(reader.ReadInt64())
        Title = reader.ReadString()
        Description = reader.ReadString()
        Deleted = ReadBoolean(reader)
        Categories = New List(Of String)
        For i As Integer = 0 To reader.ReadInt32() - 1
            Categories.Add(ReadShortString(reader))
        Next
        ' Example: a payload with MessageVersion 1 stops right after the categories, so this
        ' branch sets ID2 and SourceID to empty strings instead of reading past the end.
        If MessageVersion > 1 Then
            ID2 = ReadShortString(reader)
            SourceID = ReadShortString(reader)
        Else
            ID2 = ""
            SourceID = ""
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument
        Dim el As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(el)
        XMLUtil.SaveAttribute(el, NameOf(ID2), Me.ID2)
        XMLUtil.SaveAttribute(el, NameOf(Author), Me.Author)
        XMLUtil.SaveAttribute(el, NameOf(DateCreated), Me.DateCreated.ToString)
        XMLUtil.SaveAttribute(el, NameOf(Title), Me.Title)
        XMLUtil.SaveAttribute(el, NameOf(Description), Me.Description)
        XMLUtil.SaveAttribute(el, NameOf(Deleted), Me.Deleted.ToString)
        XMLUtil.SaveAttribute(el, NameOf(Categories), Me.Categories.Count.ToString)
        For Each s As String In Categories
            Dim elCat As XmlNode = doc.CreateNode(XmlNodeType.Element, "Category", "")
            XMLUtil.SaveAttribute(elCat, "Category", s)
            el.AppendChild(elCat)
        Next
        XMLUtil.SaveAttribute(el, NameOf(SourceID), Me.SourceID)
        Return el.OuterXml
    End Function

End Class
