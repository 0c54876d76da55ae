' Carries a failed order update, adding a tag client order ID and a sequence number to the fields
' handled by MsgOrderUpdateBase. Building always writes the fields in one order at version 4: the
' base fields, the tag, the sequence as a four-byte integer, then the third base block. Parsing
' reads in the same order but checks the received MessageVersion before each later field, so bytes
' from older senders still parse, with defaults for the fields they lack. The XML output puts both
' extra fields as attributes after the base attributes on an element named after the message type.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Messages.MessageCategory

<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdateFailed
    Inherits MsgOrderUpdateBase
    Private Const mciMessageVersion As Short = 4

    Public TagClOrdID As String
    Public SequenceOrder As Integer

    Public Sub New()

        MyBase.New(T4.Messages.MessageType.OrderUpdateFailed, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())

        MyBase.New(T4.Messages.MessageType.OrderUpdateFailed, piMessageVersion, mciMessageVersion, pbData)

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
        ' Fixed four bytes here, while MsgOrderUpdateFailedD writes the same value with
        ' Write7BitInt.
        oBinaryWriter.Write(SequenceOrder)

        ' The third block comes last because ParseMessageBytes reads it last, and only above
        ' version 3.
        MsgOrderUpdateBase.BaseBuildMessageBytes3(oBinaryWriter, Me)

        Return oMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oMemoryStream As MemoryStream
        Dim oBinaryReader As BinaryReader

        oMemoryStream = New MemoryStream(pbData)
        oBinaryReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

        BaseParseMessageBytes(oBinaryReader)

        ' Worked case: a version 2 message yields the tag, SequenceOrder -1 and no third base
        ' block, and version 1 leaves the tag empty as well.
        If (Me.MessageVersion > 1) Then
            TagClOrdID = ReadShortString(oBinaryReader)
        Else
            TagClOrdID = ""
        End If

        If (Me.MessageVersion > 2) Then
            SequenceOrder = oBinaryReader.ReadInt32
        Else
            SequenceOrder = -1
        End If

        If (Me.MessageVersion > 3) Then
            MsgOrderUpdateBase.BaseParseMessageBytes3(oBinaryReader, Me)
        End If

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
