' Carries price-level updates for one order book: a header and then a variable list of entries.
' BuildMessageBytes writes a 2-character source, the event time, the order book ID, and a one-byte
' entry count (19 bytes), followed by 27 bytes per entry. Three entries therefore give 19 + 81 =
' 100 bytes. ParseMessageBytes clears the object through InitMessageData and reads the same layout
' back, using the count to size its loop. BuildMessageXML puts the header fields on the root
' element and adds one OrderBookEntry child per entry.
#Region "Includes"
Imports System.IO
Imports System.Collections.Generic


#End Region

''' <summary>
''' Message sent by LMES indicating an update to the price levels in an orderbook.
''' </summary>
<System.CLSCompliant(False)> _
<LMESource.LMESourceMessageTypeAttribute(353, T4.Messages.MessageType.LMESourceAggregateOrderBookUpdate)> _
Public Class MsgLMESourceAggregateOrderBookUpdate
    Inherits MsgLMESource

    'Public class used to define that attributes that make up the order book entry
    Public Class OrderBookEntry
        ''' <summary>
        ''' On the wire each entry takes these fields in declaration order, 8+8+4+4+1+1+1 = 27
        ''' bytes.
        ''' </summary>
        Public AggregateQuantity As Int64
        Public Price As Int64
        Public NumberOfOrders As UInt32
        Public NumberOfImplieds As UInt32
        Public Side As Byte
        Public PriceLevel As Byte
        Public UpdateAction As Byte
    End Class


#Region "Constants"

#End Region

#Region "Member Variables"

    Public MDSource As String

    Public TimeOfEvent As Int64

    Public OrderbookID As Int64

    ''' <summary>
    ''' Created by InitMessageData; BuildMessageBytes and BuildMessageXML iterate it, so it must be
    ''' set before either runs.
    ''' </summary>
    Public Entries As List(Of OrderBookEntry)

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.LMESourceAggregateOrderBookUpdate, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceAggregateOrderBookUpdate, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub InitMessageData()
        Me.MDSource = ""
        Me.Entries = New List(Of OrderBookEntry)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMSWriter As MemoryStream = New MemoryStream
        Dim loWriter As BinaryWriter = New BinaryWriter(loMSWriter)

        MsgLMESource.WriteLMEString(Me.MDSource, 2, loWriter)
        MsgLMESource.WriteLMEInt64(Me.TimeOfEvent, loWriter)
        MsgLMESource.WriteLMEInt64(Me.OrderbookID, loWriter)
        ' The count is one byte, so this layout can describe at most 255 entries.
        MsgLMESource.WriteLMEByte(CByte(Me.Entries.Count), loWriter)

        For Each loEntry As OrderBookEntry In Me.Entries
            MsgLMESource.WriteLMEInt64(loEntry.AggregateQuantity, loWriter)
            MsgLMESource.WriteLMEInt64(loEntry.Price, loWriter)
            MsgLMESource.WriteLMEUInt32(loEntry.NumberOfOrders, loWriter)
            MsgLMESource.WriteLMEUInt32(loEntry.NumberOfImplieds, loWriter)
            MsgLMESource.WriteLMEByte(loEntry.Side, loWriter)
            MsgLMESource.WriteLMEByte(loEntry.PriceLevel, loWriter)
            MsgLMESource.WriteLMEByte(loEntry.UpdateAction, loWriter)
        Next

        Return loMSWriter.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim i As Integer = 0
        Dim loRdr As BinaryReader
        Dim loMs As MemoryStream

        ' Replaces Entries with a new empty list before reading, so a parse never adds to entries
        ' left from earlier data.
        InitMessageData()

        loMs = New MemoryStream(pbData)
        loRdr = New BinaryReader(loMs)

        Me.MDSource = MsgLMESource.ReadLMEString(loRdr, 2)
        Me.TimeOfEvent = MsgLMESource.ReadLMEInt64(loRdr)
        Me.OrderbookID = MsgLMESource.ReadLMEInt64(loRdr)
        Dim loEntries As Byte = MsgLMESource.ReadLMEByte(loRdr)

        ' With a count of zero the range 0 To -1 is empty and no entries are read.
        For i = 0 To loEntries - 1
            Dim loEntry As OrderBookEntry = New OrderBookEntry
            ' The entry is added before its fields are filled; since it is an object reference,
            ' the assignments below still show up in the list.
            Me.Entries.Add(loEntry)
            loEntry.AggregateQuantity = MsgLMESource.ReadLMEInt64(loRdr)
            loEntry.Price = MsgLMESource.ReadLMEInt64(loRdr)
            loEntry.NumberOfOrders = MsgLMESource.ReadLMEUInt32(loRdr)
            loEntry.NumberOfImplieds = MsgLMESource.ReadLMEUInt32(loRdr)
            loEntry.Side = MsgLMESource.ReadLMEByte(loRdr)
            loEntry.PriceLevel = MsgLMESource.ReadLMEByte(loRdr)
            loEntry.UpdateAction = MsgLMESource.ReadLMEByte(loRdr)
        Next

        ' Closing the reader also closes the MemoryStream it wraps.
        loRdr.Close()
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loDoc As Xml.XmlDocument

        'Create the root node
        loDoc = New Xml.XmlDocument
        Dim loMain As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loMain)

        'Save the attributes from the message
        If Me.SeqNum > 0 Then
            XMLUtil.SaveAttribute(loMain, "SeqNum", Me.SeqNum.ToString())
        End If
        XMLUtil.SaveAttribute(loMain, "MDSource", Me.MDSource)
        XMLUtil.SaveAttribute(loMain, "TimeOfEvent", Me.TimeOfEvent)
        XMLUtil.SaveAttribute(loMain, "OrderbookID", Me.OrderbookID)

        For Each loEntry As OrderBookEntry In Me.Entries
            ' One child element per entry, in list order, with every entry field as an attribute.
            Dim loSubNode As Xml.XmlElement = loDoc.CreateElement("OrderBookEntry")

            loMain.AppendChild(loSubNode)
            XMLUtil.SaveAttribute(loSubNode, "AggregateQuantity", loEntry.AggregateQuantity)
            XMLUtil.SaveAttribute(loSubNode, "Price", loEntry.Price)
            XMLUtil.SaveAttribute(loSubNode, "NumberOfOrders", loEntry.NumberOfOrders)
            XMLUtil.SaveAttribute(loSubNode, "NumberOfImplieds", loEntry.NumberOfImplieds)
            XMLUtil.SaveAttribute(loSubNode, "Side", loEntry.Side)
            XMLUtil.SaveAttribute(loSubNode, "PriceLevel", loEntry.PriceLevel)
            XMLUtil.SaveAttribute(loSubNode, "UpdateAction", loEntry.UpdateAction)
        Next

        'Return the XML
        Return loMain.OuterXml

    End Function

#End Region

#Region "Properties"

#End Region

End Class
