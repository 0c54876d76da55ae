' Carries an IP address together with NetworkMonitor and Allow flags as a versioned message
' payload. BuildMessageBytes writes the three fields in a fixed order, and ParseMessageBytes reads
' them back in that same order, so the two methods must always be changed together.
' BuildMessageXML renders the same three values as attributes of one element named after the
' message type.
Imports System.IO
Imports System.Xml
Imports T4

''' <summary>
''' Message:
''' Bans or unbans an IP address
''' </summary>
Public Class MsgBanIP
    Inherits Message

#Region "Message definition"

    ''' <summary>
    ''' Version stamped on messages built here; the second constructor passes it to the base
    ''' constructor alongside the version that came with the received bytes.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.BanIP, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.BanIP, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

#End Region

    Public IPAddress As String
    Public NetworkMonitor As Boolean
    Public Allow As Boolean

    Protected Overrides Sub InitMessageData()
        Me.IPAddress = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mem As New System.IO.MemoryStream
        Dim writer As New BinaryWriter(mem, System.Text.Encoding.UTF8)

        ' Layout is the IP address string, then NetworkMonitor, then Allow; ParseMessageBytes
        ' depends on this exact sequence.
        WriteShortString(writer, IPAddress)
        WriteBoolean(writer, NetworkMonitor)
        WriteBoolean(writer, Allow)

        Return mem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim mem As New MemoryStream(pbData)
        Dim reader As New BinaryReader(mem, System.Text.Encoding.UTF8)

        IPAddress = ReadShortString(reader)
        NetworkMonitor = ReadBoolean(reader)
        Allow = ReadBoolean(reader)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument
        Dim el As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(el)

        XMLUtil.SaveAttribute(el, NameOf(IPAddress), Me.IPAddress)
        XMLUtil.SaveAttribute(el, NameOf(NetworkMonitor), Me.NetworkMonitor.ToString)
        XMLUtil.SaveAttribute(el, NameOf(Allow), Me.Allow.ToString)

        Return el.OuterXml
    End Function

End Class
