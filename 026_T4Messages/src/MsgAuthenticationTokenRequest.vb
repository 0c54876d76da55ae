Imports System.IO
Imports System.Text

Public Class MsgAuthenticationTokenRequest
    Inherits Message

    Private Const mciMessageVersion As Short = 2
    Public UserID As String
    ' No initializer: ParseMessageBytes runs inside the base constructor, and an initializer here
    ' would run after it and reset the parsed flag.
    Public IdentityOnly As Boolean ' False - user, True - PAT token

    Public Sub New()
        MyBase.New(MessageType.AuthenticationTokenRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)

        MyBase.New(MessageType.AuthenticationTokenRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        UserID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim moMemoryStream As New MemoryStream
        Dim moWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        ' A Nothing UserID is sent as "", because BinaryWriter.Write rejects Nothing.
        moWriter.Write(IfNull(UserID, ""))

        ' ParseMessageBytes reads this flag only when MessageVersion is at least mciMessageVersion.
        moWriter.Write(IdentityOnly)

        Return moMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        UserID = moReader.ReadString

        ' Below that version the byte is not read and IdentityOnly stays False.
        If MessageVersion >= mciMessageVersion Then
            IdentityOnly = moReader.ReadBoolean
        Else
            IdentityOnly = False
        End If


    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim moXmlDoc As New System.Xml.XmlDocument
        Dim moNode As Xml.XmlNode = moXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moNode)

        XMLUtil.SaveAttribute(moNode, "UserID", UserID)
        XMLUtil.SaveAttribute(moNode, "IdentityOnly", IdentityOnly)

        Return moNode.OuterXml
    End Function

End Class
