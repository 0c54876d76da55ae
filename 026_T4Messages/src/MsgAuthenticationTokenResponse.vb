' Carries the reply to an authentication token request as a Misc-category message: the user it is
' for, the token, its UTC expiry and a failure reason. BuildMessageBytes writes the three strings
' and the expiry's ticks in a fixed order that ParseMessageBytes reads back. BuildMessageXML
' renders the same values as attributes.
Imports System.Text
Imports System.IO

Public Class MsgAuthenticationTokenResponse
    Inherits Message

    Const mciMessageVersion As Short = 1

    Public UserID As String
    Public Token As String
    Public ExpiresUTC As Date
    Public FailureReason As String

    Public Sub New()
        MyBase.New(MessageType.AuthenticationTokenResponse, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)

        MyBase.New(MessageType.AuthenticationTokenResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        UserID = ""
        Token = ""
        FailureReason = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim moMemoryStream As New MemoryStream
        Dim moWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        ' Each string passes through IfNull with an empty-string fallback before BinaryWriter's
        ' length-prefixed write.
        moWriter.Write(IfNull(UserID, ""))
        moWriter.Write(IfNull(Token, ""))
        ' Only Ticks is written, so the Kind is dropped. ParseMessageBytes always labels the
        ' restored value Utc, so a local time assigned here arrives with the same clock reading
        ' marked as UTC.
        moWriter.Write(ExpiresUTC.Ticks)
        moWriter.Write(IfNull(FailureReason, ""))

        Return moMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        UserID = moReader.ReadString
        Token = moReader.ReadString
        ' DateTimeKind.Utc is applied regardless of what Kind the sender's value had.
        ExpiresUTC = New Date(moReader.ReadInt64, DateTimeKind.Utc)
        FailureReason = moReader.ReadString

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim moXmlDoc As New System.Xml.XmlDocument
        Dim moNode As Xml.XmlNode = moXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moNode)

        XMLUtil.SaveAttribute(moNode, "UserID", UserID)
        XMLUtil.SaveAttribute(moNode, "Token", Token)
        ' The round-trip "O" format keeps full tick precision and adds the zone marker implied by
        ' the value's Kind, which is Z for a parsed message.
        XMLUtil.SaveAttribute(moNode, "ExpiresUTC", ExpiresUTC.ToString("O"))
        XMLUtil.SaveAttribute(moNode, "FailureReason", FailureReason)

        Return moNode.OuterXml
    End Function

End Class
