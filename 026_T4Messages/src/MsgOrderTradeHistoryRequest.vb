' Carries a request for one account's trade history on a given date. The account is encoded as a
' short string and the date as its 64-bit tick count, which forms the binary payload. The request
' is also rendered as a single XML element for display. BuildMessageBytes and ParseMessageBytes
' must keep the same field order.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgOrderTradeHistoryRequest
    Inherits Message

    Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.OrderTradeHistoryRequest, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        ' Passes the received payload's version and this class's current version to the base
        ' class, together with the raw bytes.
        MyBase.New(MessageType.OrderTradeHistoryRequest, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        AccountID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As MemoryStream = New MemoryStream()
        Dim oWriter As BinaryWriter = New BinaryWriter(oMemStream, Encoding.UTF8)

        WriteShortString(oWriter, AccountID)
        ' Only the tick count travels, so a parsed TradeDate comes back with Kind Unspecified
        ' whatever the sender's Kind was.
        oWriter.Write(TradeDate.Ticks)

        Return (oMemStream.ToArray)
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As MemoryStream = New MemoryStream(pbData)
        Dim oReader As BinaryReader = New BinaryReader(oMemStream, Encoding.UTF8)

        AccountID = ReadShortString(oReader)
        TradeDate = New Date(oReader.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument
        Dim oNode As XmlNode

        oNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oNode, "TradeDate", TradeDate)

        Return (oNode.OuterXml)
    End Function

    Public AccountID As String
    Public TradeDate As Date
End Class
