' Represents a top-of-book snapshot for one order book from an LMESource feed: bid and ask prices,
' aggregate quantities, and order and implied counts. Fields are encoded with the WriteLME and
' ReadLME helpers in one fixed order that BuildMessageBytes and ParseMessageBytes share. The XML
' lists the values as raw numbers. Unlike the Message-based types, the constructors pass no
' version constant to the base.
Imports System.IO
Imports System.Xml
Imports LMESource
Imports T4.Extensions

''' <summary>
''' CLSCompliant(False) is needed because the class exposes public UInteger fields, which are not
''' CLS-compliant.
''' </summary>
<CLSCompliant(False)>
<LMESource.LMESourceMessageType(355, MessageType.LMESourceTopOfBook)>
Public Class MsgLMESourceTopOfBook
    Inherits MsgLMESource

    ''' <summary>
    ''' MDSource is written and read with the same width argument, 2. Changing that argument on one
    ''' side alone misaligns every field after it.
    ''' </summary>
    Public MDSource As String
    Public TimeOfEvent As Long
    Public OrderbookID As Long
    Public AggregateBidQuantity As Long
    Public AggregateAskQuantity As Long
    ''' <summary>
    ''' Prices and quantities stay as the Long values parsed from the bytes. Nothing in this class
    ''' scales them, and the XML shows them unchanged.
    ''' </summary>
    Public BidPrice As Long
    Public AskPrice As Long

    ''' <summary>
    ''' The four counts use the unsigned 32-bit helper pair. Switching a field to a signed type
    ''' means changing both its write and its read call.
    ''' </summary>
    Public NumberBidOrders As UInteger
    Public NumberAskOrders As UInteger
    Public NumberBidImplieds As UInteger
    Public NumberAskImplieds As UInteger

#Region " Public Methods"
    Sub New()
        MyBase.New(MessageType.LMESourceTopOfBook, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceTopOfBook, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
#End Region

#Region " Message Parsing"
    Protected Overrides Sub InitMessageData()
        MDSource = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New MemoryStream
        Dim oBinaryWriter As New BinaryWriter(oMemoryStream)


        WriteLMEString(MDSource, 2, oBinaryWriter)
        WriteLMEInt64(TimeOfEvent, oBinaryWriter)
        WriteLMEInt64(OrderbookID, oBinaryWriter)
        WriteLMEInt64(AggregateBidQuantity, oBinaryWriter)
        WriteLMEInt64(AggregateAskQuantity, oBinaryWriter)
        WriteLMEInt64(BidPrice, oBinaryWriter)
        WriteLMEInt64(AskPrice, oBinaryWriter)
        WriteLMEUInt32(NumberBidOrders, oBinaryWriter)
        WriteLMEUInt32(NumberAskOrders, oBinaryWriter)
        WriteLMEUInt32(NumberBidImplieds, oBinaryWriter)
        WriteLMEUInt32(NumberAskImplieds, oBinaryWriter)
        Return oMemoryStream.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' The Using block disposes the reader, and with it the wrapped MemoryStream, once the last
        ' field is read.
        Using oBinaryReader As New BinaryReader(New MemoryStream(pbData))

            MDSource = ReadLMEString(oBinaryReader, 2)
            TimeOfEvent = ReadLMEInt64(oBinaryReader)
            OrderbookID = ReadLMEInt64(oBinaryReader)
            AggregateBidQuantity = ReadLMEInt64(oBinaryReader)
            AggregateAskQuantity = ReadLMEInt64(oBinaryReader)
            BidPrice = ReadLMEInt64(oBinaryReader)
            AskPrice = ReadLMEInt64(oBinaryReader)
            NumberBidOrders = ReadLMEUInt32(oBinaryReader)
            NumberAskOrders = ReadLMEUInt32(oBinaryReader)
            NumberBidImplieds = ReadLMEUInt32(oBinaryReader)
            NumberAskImplieds = ReadLMEUInt32(oBinaryReader)
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New XmlDocument
        Dim oMsgNode As XmlNode

        oMsgNode = oXmlDoc.CreateNode(XmlNodeType.Element, MyBase.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMsgNode)

        ' Messages without a positive SeqNum get no SeqNum attribute in the XML.
        If SeqNum > 0 Then
            XMLUtil.SaveAttribute(oMsgNode, "SeqNum", SeqNum.ToString)
        End If
        XMLUtil.SaveAttribute(oMsgNode, "MDSource", MDSource)
        XMLUtil.SaveAttribute(oMsgNode, "TimeOfEvent", TimeOfEvent)
        XMLUtil.SaveAttribute(oMsgNode, "OrderbookID", OrderbookID)
        XMLUtil.SaveAttribute(oMsgNode, "AggregateBidQuantity", AggregateBidQuantity)
        XMLUtil.SaveAttribute(oMsgNode, "AggregateAskQuantity", AggregateAskQuantity)
        XMLUtil.SaveAttribute(oMsgNode, "BidPrice", BidPrice)
        XMLUtil.SaveAttribute(oMsgNode, "AskPrice", AskPrice)
        XMLUtil.SaveAttribute(oMsgNode, "NumberBidOrders", NumberBidOrders)
        XMLUtil.SaveAttribute(oMsgNode, "NumberAskOrders", NumberAskOrders)
        XMLUtil.SaveAttribute(oMsgNode, "NumberBidImplieds", NumberBidImplieds)
        XMLUtil.SaveAttribute(oMsgNode, "NumberAskImplieds", NumberAskImplieds)

        Return oMsgNode.OuterXml
    End Function
#End Region
End Class
