' Represents trading statistics for one order book from an LMESource feed: open, high, low, close
' and average prices, plus the last trade's price and volume, stamped with TimeOfEvent. Every
' numeric field is a Long, so after the MDSource string the layout is a run of nine values through
' the same WriteLMEInt64 and ReadLMEInt64 pair. Build and parse share one field order. The XML
' shows the raw values, with SeqNum only when it is positive.
Imports System.IO
Imports System.Xml
Imports LMESource
Imports T4.Extensions

<CLSCompliant(False)>
<LMESource.LMESourceMessageType(352, MessageType.LMESourceTradeStatistic)>
Public Class MsgLMESourceTradeStatistic
    Inherits MsgLMESource

    Public MDSource As String
    Public TimeOfEvent As Long
    Public OrderbookID As Long
    ''' <summary>
    ''' The prices are stored exactly as parsed. No ordering between them, such as LowPrice not
    ''' exceeding HighPrice, is checked here.
    ''' </summary>
    Public OpenPrice As Long
    Public HighPrice As Long
    Public LowPrice As Long
    Public ClosePrice As Long
    Public AveragePrice As Long
    Public LastTradePrice As Long
    Public LastTradeVolume As Long
#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.LMESourceTradeStatistic, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceTradeStatistic, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Parsing"
    ''' <summary>
    ''' Only MDSource gets a default here; the Long fields start at zero.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MDSource = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBinaryWriter As New BinaryWriter(oMemoryStream)


        ' Every field after MDSource uses the same Int64 helper, so a swapped pair of lines would
        ' still round-trip without error but place values in the wrong fields. Keep this order
        ' identical to ParseMessageBytes.
        WriteLMEString(MDSource, 2, oBinaryWriter)
        WriteLMEInt64(TimeOfEvent, oBinaryWriter)
        WriteLMEInt64(OrderbookID, oBinaryWriter)
        WriteLMEInt64(OpenPrice, oBinaryWriter)
        WriteLMEInt64(HighPrice, oBinaryWriter)
        WriteLMEInt64(LowPrice, oBinaryWriter)
        WriteLMEInt64(ClosePrice, oBinaryWriter)
        WriteLMEInt64(AveragePrice, oBinaryWriter)
        WriteLMEInt64(LastTradePrice, oBinaryWriter)
        WriteLMEInt64(LastTradeVolume, oBinaryWriter)
        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' End Using disposes the reader and the MemoryStream it wraps.
        Using oBinaryReader As New BinaryReader(New MemoryStream(pbData))

            MDSource = ReadLMEString(oBinaryReader, 2)
            TimeOfEvent = ReadLMEInt64(oBinaryReader)
            OrderbookID = ReadLMEInt64(oBinaryReader)
            OpenPrice = ReadLMEInt64(oBinaryReader)
            HighPrice = ReadLMEInt64(oBinaryReader)
            LowPrice = ReadLMEInt64(oBinaryReader)
            ClosePrice = ReadLMEInt64(oBinaryReader)
            AveragePrice = ReadLMEInt64(oBinaryReader)
            LastTradePrice = ReadLMEInt64(oBinaryReader)
            LastTradeVolume = ReadLMEInt64(oBinaryReader)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New XmlDocument
        Dim oMsgNode As XmlNode

        oMsgNode = oXmlDoc.CreateNode(XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        ' SeqNum is shown only when it is above zero; otherwise the attribute is omitted.
        If SeqNum > 0 Then
            XMLUtil.SaveAttribute(oMsgNode, "SeqNum", SeqNum.ToString)
        End If
        XMLUtil.SaveAttribute(oMsgNode, "MDSource", MDSource)
        XMLUtil.SaveAttribute(oMsgNode, "TimeOfEvent", TimeOfEvent)
        XMLUtil.SaveAttribute(oMsgNode, "OrderbookID", OrderbookID)
        XMLUtil.SaveAttribute(oMsgNode, "OpenPrice", OpenPrice)
        XMLUtil.SaveAttribute(oMsgNode, "HighPrice", HighPrice)
        XMLUtil.SaveAttribute(oMsgNode, "LowPrice", LowPrice)
        XMLUtil.SaveAttribute(oMsgNode, "ClosePrice", ClosePrice)
        XMLUtil.SaveAttribute(oMsgNode, "AveragePrice", AveragePrice)
        XMLUtil.SaveAttribute(oMsgNode, "LastTradePrice", LastTradePrice)
        XMLUtil.SaveAttribute(oMsgNode, "LastTradeVolume", LastTradeVolume)

        Return oMsgNode.OuterXml
    End Function
#End Region
End Class
