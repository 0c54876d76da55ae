''' <summary>
''' Carries a control command for one automation as an Account-category message, addressed by user
''' and automation IDs and stamped with a time. BuildMessageBytes and ParseMessageBytes write and
''' read the two IDs, the time's ticks and the Control byte in that order, and BuildMessageXML
''' renders them as attributes.
''' </summary>
Public Class MsgAutomationControl
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public UserID As String ' Used in place of the session to allow communication to/from service
    Public AutomationID As String
    Public Time As Date
    Public Control As AutomationControl

    Public Sub New()
        MyBase.New(MessageType.AutomationControl, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)

        MyBase.New(MessageType.AutomationControl, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        UserID = ""
        AutomationID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim moMemoryStream As New IO.MemoryStream
        Dim moWriter As New IO.BinaryWriter(moMemoryStream, System.Text.Encoding.UTF8)

        ' Both IDs use WriteShortString and are matched by ReadShortString in ParseMessageBytes,
        ' so the two helpers must stay paired.
        WriteShortString(moWriter, UserID)
        WriteShortString(moWriter, AutomationID)

        ' Time is written as raw ticks and rebuilt with New Date(ticks), so its Kind comes back as
        ' Unspecified.
        moWriter.Write(Time.Ticks)
        ' Control travels as a single byte through the byte-sized form of WriteInt and is read
        ' back with the same size.
        WriteInt(moWriter, Control, IntSize.Byte)

        Return moMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim moMemoryStream As New IO.MemoryStream(pbData)
        Dim moReader As New IO.BinaryReader(moMemoryStream, System.Text.Encoding.UTF8)

        ' IDs are upper-cased on read but not on write, so a sender's "abc" arrives as "ABC".
        UserID = UCase(ReadShortString(moReader))
        AutomationID = UCase(ReadShortString(moReader))
        Time = New Date(moReader.ReadInt64)
        Control = ReadInt(moReader, IntSize.Byte)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim moXmlDoc As New System.Xml.XmlDocument
        Dim moNode As Xml.XmlNode = moXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moNode)

        XMLUtil.SaveAttribute(moNode, "UserID", UserID)
        XMLUtil.SaveAttribute(moNode, "AutomationID", AutomationID)
        XMLUtil.SaveAttribute(moNode, "Time", Time)
        ' Control is rendered by its enum member name, not its number.
        XMLUtil.SaveAttribute(moNode, "Control", Control.ToString)

        Return moNode.OuterXml
    End Function

End Class
