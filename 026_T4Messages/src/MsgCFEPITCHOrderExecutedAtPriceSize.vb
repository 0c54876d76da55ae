' Models a CFE PITCH order-executed message that also carries the remaining quantity and the
' execution price. BuildMessageBytes writes seven fields in a fixed sequence, ending with a
' one-width trade condition. BuildMessageXML shows the same seven values as attributes of one
' element named after the message type.
Imports System.IO
Imports System.Xml

<System.CLSCompliant(False)> _
<CFEPITCH.PITCHMessageType(36, MessageType.CFEPITCHOrderExecutedAtPriceSize)> _
Public Class MsgCFEPITCHOrderExecutedAtPriceSize
    Inherits MsgCFEPITCH

    ''' <summary>
    ''' Compared with the plain order-executed message, this one adds RemainingQuantity and Price
    ''' between ExecutedQuantity and ExecutionID in the field list, although on the wire Price comes
    ''' after ExecutionID.
    ''' </summary>
    Public TimeOffset As UInt32
    Public OrderID As UInt64
    Public ExecutedQuantity As UInt32
    Public RemainingQuantity As UInt32
    Public ExecutionID As UInt64
    Public Price As Int64
    Public TradeCondition As String

#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CFEPITCHOrderExecutedAtPriceSize, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CFEPITCHOrderExecutedAtPriceSize, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Message Data Management "

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)

        ' Wire order is TimeOffset, OrderID, ExecutedQuantity, RemainingQuantity, ExecutionID,
        ' Price, TradeCondition; any code that reads this payload has to follow the same order and
        ' widths.
        WritePITCHUInt32(TimeOffset, oWriter)
        WritePITCHUInt64(OrderID, oWriter)
        WritePITCHUInt32(ExecutedQuantity, oWriter)
        WritePITCHUInt32(RemainingQuantity, oWriter)
        WritePITCHUInt64(ExecutionID, oWriter)
        WritePITCHInt64(Price, oWriter)
        ' The trade condition is written as a fixed width of 1.
        WritePITCHString(TradeCondition, 1, oWriter)
        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    End Sub

    ''' <summary>
    ''' The XML attributes follow the same seven fields, so the rendering always reflects the
    ''' current field values whether or not they came from bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As XmlDocument = New XmlDocument()
        Dim oEntry As XmlNode

        oEntry = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oEntry)

        XMLUtil.SaveAttribute(oEntry, "TimeOffset", TimeOffset)
        XMLUtil.SaveAttribute(oEntry, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oEntry, "ExecutedQuantity", ExecutedQuantity)
        XMLUtil.SaveAttribute(oEntry, "RemainingQuantity", RemainingQuantity)
        XMLUtil.SaveAttribute(oEntry, "ExecutionID", ExecutionID)
        XMLUtil.SaveAttribute(oEntry, "Price", Price)
        XMLUtil.SaveAttribute(oEntry, "TradeCondition", TradeCondition)

        Return oEntry.OuterXml
    End Function

#End Region

End Class
