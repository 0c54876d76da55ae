' Announces that part of the system changed, carried as one SystemChange value. It is written and
' read with the base class's 7-bit integer helpers, and the XML form shows the numeric value
' rather than the name, e.g. Account as 4 and All as -1. A protected constructor lets a subclass
' reuse this payload under its own message type and category.
Option Explicit On
Option Strict On
Option Infer On

Imports System
Imports System.IO
Imports System.Xml

Public Class MsgSystemChange : Inherits Message

    Private Const mciMessageVersion As Short = 1

    Enum SystemChange
        None = 0
        Exchange = 2
        Account = 4
        All = &HFFFFFFFF ' -1
    End Enum

    Public ChangeType As SystemChange

    Sub New()
        MyBase.New(MessageType.SystemChange, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Protected Sub New(penType As MessageType, penCategory As MessageCategory, piMessageVersion As Short)
        MyBase.New(penType, penCategory, piMessageVersion)
    End Sub

    Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.SystemChange, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        ChangeType = SystemChange.None
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moStream As New MemoryStream()
        Dim moWriter As New BinaryWriter(moStream, System.Text.Encoding.UTF8)

        Write7BitInt(moWriter, CInt(ChangeType))

        Return moStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim moStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moStream, System.Text.Encoding.UTF8)

        ' The integer read back is cast without a check, so a value outside the enum is kept as it
        ' is.
        ChangeType = CType(Read7BitInt(moReader), SystemChange)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument()
        Dim node As XmlNode

        node = doc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(node)

        XMLUtil.SaveAttribute(node, "ChangeType", CInt(ChangeType))

        Return node.OuterXml
    End Function

End Class
