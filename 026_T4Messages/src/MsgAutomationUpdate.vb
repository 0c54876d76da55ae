' Reports the state of one automation as an Account-category message: its IDs, a time, the kind of
' change, task state, run state, a status detail text, a sequence number and the task JSON.
' BuildMessageBytes and ParseMessageBytes share one fixed field order. In that order AutomationID
' precedes UserID, and SequenceOrder sits between StatusDetail and the JSON, so the two methods
' must be edited together. BuildMessageXML writes the scalar values as attributes and the JSON as
' a child node.
Imports System.Text
Imports System.IO

Public Class MsgAutomationUpdate
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public AutomationID As String
    Public UserID As String
    Public Time As Date
    Public SequenceOrder As Integer
    Public Change As AutomationChange
    Public State As AutomationTaskState
    Public RunState As AutomationRunState
    Public StatusDetail As String

    Public AutomationTaskJSON As String

    Public Sub New()
        MyBase.New(MessageType.AutomationUpdate, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)

        MyBase.New(MessageType.AutomationUpdate, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        AutomationID = ""
        UserID = ""
        ' These are the defaults for a message that has not been parsed: no change, the
        ' EditingDraft task state and the Reset run state. Time and SequenceOrder keep their zero
        ' defaults.
        Change = AutomationChange.None
        State = AutomationTaskState.EditingDraft
        RunState = AutomationRunState.Reset
        StatusDetail = ""
        AutomationTaskJSON = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim moMemoryStream As New MemoryStream
        Dim moWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        ' Unlike the automation request messages, this one writes AutomationID before UserID.
        WriteShortString(moWriter, AutomationID)
        WriteShortString(moWriter, UserID)

        moWriter.Write(Time.Ticks)
        ' Each enum travels as one byte through the byte-sized form of WriteInt and is restored
        ' with CType, which accepts undefined values as raw numbers.
        WriteInt(moWriter, CInt(Change), IntSize.Byte)
        WriteInt(moWriter, CInt(State), IntSize.Byte)
        WriteInt(moWriter, CInt(RunState), IntSize.Byte)
        ' StatusDetail uses the short-string helper, while the JSON below uses BinaryWriter's
        ' length-prefixed string.
        WriteShortString(moWriter, StatusDetail)
        ' SequenceOrder is a plain four-byte Int32 written by BinaryWriter and read with
        ' ReadInt32.
        moWriter.Write(SequenceOrder)
        moWriter.Write(AutomationTaskJSON)

        Return moMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        ' Both IDs are upper-cased when parsed, but StatusDetail is kept exactly as sent.
        AutomationID = UCase(ReadShortString(moReader))
        UserID = UCase(ReadShortString(moReader))
        ' Only ticks travel, so the rebuilt Time has Unspecified Kind.
        Time = New Date(moReader.ReadInt64)
        Change = CType(ReadInt(moReader, IntSize.Byte), AutomationChange)
        State = CType(ReadInt(moReader, IntSize.Byte), AutomationTaskState)
        RunState = CType(ReadInt(moReader, IntSize.Byte), AutomationRunState)
        StatusDetail = ReadShortString(moReader)
        SequenceOrder = moReader.ReadInt32
        AutomationTaskJSON = moReader.ReadString

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim moXmlDoc As New Xml.XmlDocument
        Dim moNode As Xml.XmlNode = moXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moNode)

        XMLUtil.SaveAttribute(moNode, "AutomationID", AutomationID)
        XMLUtil.SaveAttribute(moNode, "UserID", UserID)
        XMLUtil.SaveAttribute(moNode, "Time", Time)
        ' In the XML, SequenceOrder is listed right after Time, which is a different position from
        ' the byte layout. The XML output does not depend on the byte order.
        XMLUtil.SaveAttribute(moNode, "SequenceOrder", SequenceOrder)
        ' The three enums are written by member name, not by the byte value used on the wire.
        XMLUtil.SaveAttribute(moNode, "Change", Change.ToString)
        XMLUtil.SaveAttribute(moNode, "State", State.ToString)
        XMLUtil.SaveAttribute(moNode, "RunState", RunState.ToString)
        XMLUtil.SaveAttribute(moNode, "StatusDetail", StatusDetail)

        XMLUtil.AppendJsonChildNode(moNode, AutomationTaskJSON, "AutomationTask")

        Return moNode.OuterXml
    End Function

End Class
