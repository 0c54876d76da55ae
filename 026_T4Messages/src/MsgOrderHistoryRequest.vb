' Requests the history of one order, identified by UniqueID and TradeDate, as a version 2 message.
' BuildMessageBytes writes the ID as a BinaryWriter length-prefixed string and the date as ticks.
' ParseMessageBytes reads both back in that order and upper-cases the ID.
Option Strict On
Option Explicit On
Option Infer Off


Imports System.IO
Public Class MsgOrderHistoryRequest
    Inherits Message
    Private Const mciMessageVersion As Short = 2

    Public UniqueID As String
    Public TradeDate As Date

    Public Sub New()
        MyBase.New(MessageType.OrderHistoryRequest, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderHistoryRequest, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' TradeDate is left at its default, so an untouched message writes 0 ticks.
        UniqueID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)
        bw.Write(IfNull(UniqueID, ""))
        bw.Write(TradeDate.Ticks)
        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim br As New BinaryReader(ms, System.Text.Encoding.UTF8)
        UniqueID = UCase(br.ReadString)
        ' Version 1 payloads carry only the ID, so TradeDate becomes New Date(0), which is
        ' midnight on 1 January 0001.
        If MessageVersion > 1 Then
            TradeDate = New Date(br.ReadInt64)
        Else
            TradeDate = New Date(0)
        End If
    End Sub


    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlNode As System.Xml.XmlNode

        xmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "UniqueID", UniqueID)
        XMLUtil.SaveAttribute(xmlNode, "TradeDate", TradeDate.ToString)


        Return xmlNode.OuterXml
    End Function

End Class
