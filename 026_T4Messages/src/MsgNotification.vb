' Carries a text notification scoped by exchange, market, firm and user ids, with an importance
' flag, a message id and an IsT500NotificationSignal flag. BuildMessageBytes always writes the
' version 3 layout. ParseMessageBytes reads MessageID only when MessageVersion is above 1 and
' IsT500NotificationSignal only when it is above 2, because each was appended to the end of the
' payload. BuildMessageXML renders every field as an attribute of one element.
Imports System.IO
Imports System.Xml
Imports T4

''' <summary>
''' Message:
''' This message contains notifications, for example, regarding the current market
''' calendar, market holidays, or similar information.
''' </summary>
Public Class MsgNotification
    Inherits Message

#Region "Message definition"

    ''' <summary>
    ''' Version 2 appended MessageID to the byte layout, and version 3 appended
    ''' IsT500NotificationSignal.
    ''' </summary>
    Private Const mciMessageVersion As Short = 3

    Public Sub New()
        MyBase.New(MessageType.Notification, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.Notification, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

#End Region

    Public MessageID As String
    Public ExchangeID As String
    Public MarketID As String
    Public Text As String
    Public FirmID As String
    Public UserID As String
    Public Important As Boolean
    Public IsT500NotificationSignal As Boolean

    Protected Overrides Sub InitMessageData()
        Me.ExchangeID = ""
        Me.MarketID = ""
        Me.Text = ""
        Me.FirmID = ""
        Me.UserID = ""
        Me.Important = False
        ' Each new instance gets a freshly generated GUID string as its MessageID, so separately
        ' built notifications carry distinct ids by default.
        Me.MessageID = Guid.NewGuid.ToString()
        Me.IsT500NotificationSignal = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mem As New System.IO.MemoryStream
        Dim writer As New BinaryWriter(mem, System.Text.Encoding.UTF8)

        ' Strings pass through IfNull with an empty-string fallback and are then written in
        ' BinaryWriter's length-prefixed UTF-8 format; the Booleans take one byte each.
        writer.Write(IfNull(ExchangeID, ""))
        writer.Write(IfNull(MarketID, ""))
        writer.Write(IfNull(Text, ""))
        writer.Write(Important)
        writer.Write(IfNull(FirmID, ""))
        writer.Write(IfNull(UserID, ""))
        writer.Write(IfNull(MessageID, ""))
        writer.Write(IsT500NotificationSignal)

        Return mem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim mem As New MemoryStream(pbData)
        Dim reader As New BinaryReader(mem, System.Text.Encoding.UTF8)

        ExchangeID = reader.ReadString()
        MarketID = reader.ReadString()
        Text = reader.ReadString()
        Important = reader.ReadBoolean()
        FirmID = reader.ReadString()
        UserID = reader.ReadString()
        ' Version 1 payloads carry no MessageID, so it becomes an empty string rather than a
        ' generated GUID.
        If MessageVersion > 1 Then
            MessageID = reader.ReadString()
        Else
            MessageID = ""
        End If
        ' For version 1 or 2 data this flag is not read and keeps whatever value it already holds.
        If MessageVersion > 2 Then
            IsT500NotificationSignal = reader.ReadBoolean()
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument
        Dim el As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        doc.AppendChild(el)
        XMLUtil.SaveAttribute(el, NameOf(ExchangeID), Me.ExchangeID)
        XMLUtil.SaveAttribute(el, NameOf(MarketID), Me.MarketID)
        XMLUtil.SaveAttribute(el, NameOf(Text), Me.Text)
        XMLUtil.SaveAttribute(el, NameOf(Important), Me.Important.ToString)
        XMLUtil.SaveAttribute(el, NameOf(FirmID), Me.FirmID)
        XMLUtil.SaveAttribute(el, NameOf(UserID), Me.UserID)
        XMLUtil.SaveAttribute(el, NameOf(MessageID), Me.MessageID)
        XMLUtil.SaveAttribute(el, NameOf(IsT500NotificationSignal), Me.IsT500NotificationSignal)
        Return el.OuterXml
    End Function

End Class
