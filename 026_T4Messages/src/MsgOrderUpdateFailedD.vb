' A compact failed-order update that keeps the tag client order ID and sequence number on top of
' MsgOrderUpdateBaseD. Its single version 1 layout has no version checks: the base fields, the
' tag, then the sequence through Write7BitInt, read back in the same order. A constructor converts
' a MsgOrderUpdateFailed into this form, and MsgOrderUpdateMultiD uses it to convert older list
' entries.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Messages.MessageCategory

Public Class MsgOrderUpdateFailedD
    Inherits MsgOrderUpdateBaseD
    Private Const mciMessageVersion As Short = 1

    Public TagClOrdID As String
    Public SequenceOrder As Integer


    Public Sub New()

        MyBase.New(T4.Messages.MessageType.OrderUpdateFailedD, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())

        MyBase.New(T4.Messages.MessageType.OrderUpdateFailedD, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    <Obsolete("Not needed when all clients are running 4.7.14")>
    Public Sub New(ByVal poMessage As MsgOrderUpdateFailed)

        MyBase.New(T4.Messages.MessageType.OrderUpdateFailedD, mciMessageVersion)

        ' Base data comes across through CopyFrom, and the two fields declared here are assigned
        ' explicitly after it.
        CopyFrom(poMessage)

        TagClOrdID = poMessage.TagClOrdID

        SequenceOrder = poMessage.SequenceOrder

    End Sub

    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        TagClOrdID = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMemoryStream As MemoryStream
        Dim oBinaryWriter As BinaryWriter

        oMemoryStream = New MemoryStream
        oBinaryWriter = New BinaryWriter(oMemoryStream, Encoding.UTF8)

        BaseBuildMessageBytes(oBinaryWriter)
        WriteShortString(oBinaryWriter, TagClOrdID)
        ' Written with Write7BitInt rather than as a fixed Int32, so ParseMessageBytes must read
        ' it with Read7BitInt to stay aligned.
        Write7BitInt(oBinaryWriter, SequenceOrder)

        Return oMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oMemoryStream As MemoryStream
        Dim oBinaryReader As BinaryReader

        oMemoryStream = New MemoryStream(pbData)
        oBinaryReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

        BaseParseMessageBytes(oBinaryReader)

        TagClOrdID = ReadShortString(oBinaryReader)
        SequenceOrder = Read7BitInt(oBinaryReader)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oXmlDoc As XmlDocument
        Dim oMessage As XmlNode

        oXmlDoc = New XmlDocument
        oMessage = oXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMessage)

        BaseToXML(oMessage)

        XMLUtil.SaveAttribute(oMessage, "TagClOrdID", TagClOrdID)
        XMLUtil.SaveAttribute(oMessage, "SequenceOrder", SequenceOrder)

        Return oMessage.OuterXml

    End Function

End Class
