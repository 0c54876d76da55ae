' Carries a request to start or stop skew updates for one exchange and contract, optionally
' delayed. The payload is two short strings, the Subscribe and Delayed flags and a trailing Int32
' of zero, which ParseMessageBytes reads and drops so the layouts stay aligned. The XML form shows
' the same four fields. The skew reply classes copy their identifiers from an instance of this
' class.
Option Explicit On
Option Strict On
Option Infer On

Imports System
Imports System.IO
Imports System.Xml

Public Class MsgContractSkewSubscribe : Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public ExchangeID As String
    Public ContractID As String
    Public Subscribe As Boolean
    Public Delayed As Boolean

    Sub New()
        MyBase.New(MessageType.ContractSkewSubscribe, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ContractSkewSubscribe, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        Subscribe = False
        Delayed = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moStream As New MemoryStream()
        Dim moWriter As New BinaryWriter(moStream, System.Text.Encoding.UTF8)

        WriteShortString(moWriter, ExchangeID)
        WriteShortString(moWriter, ContractID)
        WriteBoolean(moWriter, Subscribe)
        WriteBoolean(moWriter, Delayed)
        ' Reserved Int32 of zero; field order here must match ParseMessageBytes exactly.
        moWriter.Write(0)

        Return moStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim moStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moStream, System.Text.Encoding.UTF8)

        ExchangeID = ReadShortString(moReader)
        ContractID = ReadShortString(moReader)
        Subscribe = ReadBoolean(moReader)
        Delayed = ReadBoolean(moReader)

        ' Consumes the reserved Int32 so the whole payload is read.
        moReader.ReadInt32()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument()
        Dim node As XmlNode

        node = doc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(node)

        XMLUtil.SaveAttribute(node, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(node, "ContractID", ContractID)
        XMLUtil.SaveAttribute(node, "Delayed", Delayed)
        XMLUtil.SaveAttribute(node, "Subscribe", Subscribe)

        Return node.OuterXml
    End Function

End Class
