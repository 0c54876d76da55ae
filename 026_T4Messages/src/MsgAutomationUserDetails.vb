' Carries one user's automation details as an Account-category message: ID, name, firm, and the
' enabled and deleted flags. BuildMessageBytes writes them in that order, and ParseMessageBytes
' reads them back in the same order. BuildMessageXML renders all five values as attributes.
Imports System.Text
Imports System.IO

Public Class MsgAutomationUserDetails
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public UserID As String
    Public UserName As String
    Public Firm As String
    Public Enabled As Boolean
    Public Deleted As Boolean

    Public Sub New()
        MyBase.New(MessageType.AutomationUserDetails, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)

        MyBase.New(MessageType.AutomationUserDetails, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' The two flags need no line here because Boolean fields default to False.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        UserID = ""
        UserName = ""
        Firm = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim moMemoryStream As New MemoryStream
        Dim moWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        ' The three strings use WriteShortString, which is paired with ReadShortString in
        ' ParseMessageBytes.
        WriteShortString(moWriter, UserID)
        WriteShortString(moWriter, UserName)
        WriteShortString(moWriter, Firm)
        ' The flags go through the WriteBoolean and ReadBoolean helpers rather than BinaryWriter's
        ' own Write(Boolean), so both sides must use the helpers.
        WriteBoolean(moWriter, Enabled)
        WriteBoolean(moWriter, Deleted)

        Return moMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        ' Only UserID is upper-cased, and UserName and Firm keep the sender's casing.
        UserID = UCase(ReadShortString(moReader))
        UserName = ReadShortString(moReader)
        Firm = ReadShortString(moReader)
        Enabled = ReadBoolean(moReader)
        Deleted = ReadBoolean(moReader)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim moXmlDoc As New Xml.XmlDocument
        Dim moNode As Xml.XmlNode = moXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moNode)

        XMLUtil.SaveAttribute(moNode, "UserID", UserID)
        XMLUtil.SaveAttribute(moNode, "UserName", UserName)
        XMLUtil.SaveAttribute(moNode, "Firm", Firm)
        ' The flags are written as attributes directly from their Boolean values.
        XMLUtil.SaveAttribute(moNode, "Enabled", Enabled)
        XMLUtil.SaveAttribute(moNode, "Deleted", Deleted)

        Return moNode.OuterXml
    End Function

End Class
