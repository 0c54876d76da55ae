' Represents one trade on an order book from an LMESource feed: event and trade times, price,
' quantity, trade type and subtype, and trade and deal IDs. BuildMessageBytes and
' ParseMessageBytes walk the fields in the same order through the WriteLME and ReadLME helpers,
' using the helper pair that matches each field's type. The XML reports the raw values, adding
' SeqNum only when it is positive.
Imports System.IO
Imports System.Xml
Imports LMESource
Imports T4.Extensions

<CLSCompliant(False)>
<LMESource.LMESourceMessageType(350, MessageType.LMESourceTrade)>
Public Class MsgLMESourceTrade
    Inherits MsgLMESource

    Public MDSource As String
    ''' <summary>
    ''' TimeOfEvent and TimeOfTrade are kept as the raw Long values parsed. Nothing here converts
    ''' them to dates or times.
    ''' </summary>
    Public TimeOfEvent As Long
    Public TimeOfTrade As Long
    Public OrderbookID As Long
    Public Price As Long
    Public Quantity As Long
    ''' <summary>
    ''' TypeOfTrade is a single Byte and SubTypeOfTrade a 32-bit integer, each with its own helper
    ''' pair. Changing either field's type means changing both its write call and its read call.
    ''' </summary>
    Public TypeOfTrade As Byte
    Public SubTypeOfTrade As Int32
    Public TradeID As Long
    Public DealID As Long

#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.LMESourceTrade, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceTrade, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Parsing"
    Protected Overrides Sub InitMessageData()
        MDSource = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBinaryWriter As New BinaryWriter(oMemoryStream)


        ' The width argument 2 for MDSource must equal the one ParseMessageBytes passes to
        ' ReadLMEString, or every later field is read from the wrong offset.
        WriteLMEString(MDSource, 2, oBinaryWriter)
        WriteLMEInt64(TimeOfEvent, oBinaryWriter)
        WriteLMEInt64(TimeOfTrade, oBinaryWriter)
        WriteLMEInt64(OrderbookID, oBinaryWriter)
        WriteLMEInt64(Price, oBinaryWriter)
        WriteLMEInt64(Quantity, oBinaryWriter)
        WriteLMEByte(TypeOfTrade, oBinaryWriter)
        WriteLMEInt32(SubTypeOfTrade, oBinaryWriter)
        WriteLMEInt64(TradeID, oBinaryWriter)
        WriteLMEInt64(DealID, oBinaryWriter)
        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Disposing the reader at End Using also closes the MemoryStream it wraps.
        Using oBinaryReader As New BinaryReader(New MemoryStream(pbData))

            MDSource = ReadLMEString(oBinaryReader, 2)
            TimeOfEvent = ReadLMEInt64(oBinaryReader)
            TimeOfTrade = ReadLMEInt64(oBinaryReader)
            OrderbookID = ReadLMEInt64(oBinaryReader)
            Price = ReadLMEInt64(oBinaryReader)
            Quantity = ReadLMEInt64(oBinaryReader)
            TypeOfTrade = ReadLMEByte(oBinaryReader)
            SubTypeOfTrade = ReadLMEInt32(oBinaryReader)
            TradeID = ReadLMEInt64(oBinaryReader)
            DealID = ReadLMEInt64(oBinaryReader)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New XmlDocument
        Dim oMsgNode As XmlNode

        oMsgNode = oXmlDoc.CreateNode(XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        ' SeqNum appears in the XML only when it is above zero.
        If SeqNum > 0 Then
            XMLUtil.SaveAttribute(oMsgNode, "SeqNum", SeqNum.ToString)
        End If
        XMLUtil.SaveAttribute(oMsgNode, "MDSource", MDSource)
        XMLUtil.SaveAttribute(oMsgNode, "TimeOfEvent", TimeOfEvent)
        XMLUtil.SaveAttribute(oMsgNode, "TimeOfTrade", TimeOfTrade)
        XMLUtil.SaveAttribute(oMsgNode, "OrderbookID", OrderbookID)
        XMLUtil.SaveAttribute(oMsgNode, "Price", Price)
        XMLUtil.SaveAttribute(oMsgNode, "Quantity", Quantity)
        XMLUtil.SaveAttribute(oMsgNode, "TypeOfTrade", TypeOfTrade)
        XMLUtil.SaveAttribute(oMsgNode, "SubTypeOfTrade", SubTypeOfTrade)
        XMLUtil.SaveAttribute(oMsgNode, "TradeID", TradeID)
        XMLUtil.SaveAttribute(oMsgNode, "DealID", DealID)

        Return oMsgNode.OuterXml
    End Function
#End Region
End Class
