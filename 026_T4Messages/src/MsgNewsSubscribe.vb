' Carries two flags, Subscribe and DirectNews. BuildMessageBytes writes them in that order, and
' ParseMessageBytes reads DirectNews only when MessageVersion is above 1. BuildMessageXML shows
' both flags as attributes.
Imports System.IO
Imports System.Xml
Imports T4

''' <summary>
''' Message:
''' Subscribes to receiving news messages
''' </summary>
Public Class MsgNewsSubscribe
    Inherits Message

#Region "Message definition"

    ''' <summary>
    ''' Version 2 added DirectNews after Subscribe in the byte layout.
    ''' </summary>
    Private Const mciMessageVersion As Short = 2

    Public Sub New()
        MyBase.New(MessageType.NewsSubscribe, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.NewsSubscribe, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

#End Region

    Public Subscribe As Boolean
    Public DirectNews As Boolean

    ''' <summary>
    ''' Nothing to initialise, since both fields are Booleans whose default is False.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mem As New System.IO.MemoryStream
        Dim writer As New BinaryWriter(mem, System.Text.Encoding.UTF8)

        WriteBoolean(writer, Subscribe)
        WriteBoolean(writer, DirectNews)

        Return mem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim mem As New MemoryStream(pbData)
        Dim reader As New BinaryReader(mem, System.Text.Encoding.UTF8)

        Subscribe = ReadBoolean(reader)
        ' A version 1 payload holds only Subscribe, so DirectNews is left untouched instead of
        ' reading past the end of the data.
        If MessageVersion > 1 Then
            DirectNews = ReadBoolean(reader)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument
        Dim el As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(el)

        XMLUtil.SaveAttribute(el, NameOf(Subscribe), Me.Subscribe.ToString)
        XMLUtil.SaveAttribute(el, NameOf(DirectNews), Me.DirectNews.ToString)

        Return el.OuterXml
    End Function

End Class
