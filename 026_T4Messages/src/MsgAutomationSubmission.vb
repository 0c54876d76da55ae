' Carries an automation task as JSON for submission by one user as an Account-category message. It
' uses the same field set and byte layout as MsgAutomationRevision: the user ID and automation ID
' as short strings, the time's ticks, then the JSON as a length-prefixed string. ParseMessageBytes
' reads these in the same order, and BuildMessageXML renders the scalars as attributes with the
' JSON as a child node.
Imports System.Text
Imports System.IO

Public Class MsgAutomationSubmission
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public UserID As String ' Used in place of the session to allow communication to/from service
    Public AutomationID As String
    Public Time As Date
    Public AutomationTaskJSON As String


    Public Sub New()
        MyBase.New(MessageType.AutomationSubmission, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)

        MyBase.New(MessageType.AutomationSubmission, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        UserID = ""
        AutomationID = ""
        AutomationTaskJSON = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim moMemoryStream As New MemoryStream
        Dim moWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        ' The order here, UserID before AutomationID, must match the reads in ParseMessageBytes.
        WriteShortString(moWriter, UserID)
        WriteShortString(moWriter, AutomationID)

        moWriter.Write(Time.Ticks)

        ' BinaryWriter.Write(String) throws on Nothing. InitMessageData starts AutomationTaskJSON
        ' as an empty string, but a later Nothing assignment would make the build fail.
        moWriter.Write(AutomationTaskJSON)

        Return moMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        ' Upper-casing on read means the receiver never sees the sender's original ID casing.
        UserID = UCase(ReadShortString(moReader))
        AutomationID = UCase(ReadShortString(moReader))
        ' Only ticks were sent, so the rebuilt Time has Unspecified Kind whatever Kind the sender
        ' used.
        Time = New Date(moReader.ReadInt64)
        AutomationTaskJSON = moReader.ReadString

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim moXmlDoc As New Xml.XmlDocument
        Dim moNode As Xml.XmlNode = moXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moNode)

        XMLUtil.SaveAttribute(moNode, "UserID", UserID)
        XMLUtil.SaveAttribute(moNode, "AutomationID", AutomationID)
        XMLUtil.SaveAttribute(moNode, "Time", Time)

        ' The JSON becomes a child node named AutomationTask, built by
        ' XMLUtil.AppendJsonChildNode.
        XMLUtil.AppendJsonChildNode(moNode, AutomationTaskJSON, "AutomationTask")

        Return moNode.OuterXml
    End Function

End Class
