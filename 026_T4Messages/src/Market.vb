' Defines market messages that bundle other messages or carry a market's recent trade history,
' each with matching binary encoders, binary parsers and XML builders. For every type,
' BuildMessageBytes and ParseMessageBytes must read and write fields in the same order, and the
' older classes branch on MessageVersion to read earlier layouts. The snapshot classes wrap nested
' Message objects, each framed by type, version and length, and rebuild them through
' GetMessageFromMessageType. The trade history classes collect updates from QueueUpdateTrade and
' QueueClear in a lock-free queue, and FlushQueue applies them to a fresh list that replaces the
' current one. The D classes use a compact 7-bit layout, and their conversion constructors build
' them from the older classes.
Imports T4Definitions
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Send more than one market specific message
''' </summary>
''' <remarks></remarks>
<Obsolete("Not needed when all clients are running 4.7.14", False)>
Public Class MsgMarketSnapshot
    Inherits Message

    ''' <summary>
    ''' Version stamped on new messages; ParseMessageBytes reads the Delayed flag only when the
    ''' encoded version is above 1.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 2

    ''' <summary>
    ''' Nested messages kept in insertion order; Add and AddRange fill it, and the byte and XML
    ''' builders walk it by index.
    ''' </summary>
    Private moCol As ArrayList
    Public MarketID As String
    Public Mode As MarketMode
    Public DueToConnection As Boolean
    Public Delayed As Boolean

#Region "Construction Methods"

#Region "Constructor #1"
    ''' <summary>
    ''' Creates a new message in the current message version
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New(MessageType.MarketSnapshot, MessageCategory.Depth, mciMessageVersion)
    End Sub
#End Region

#Region "Constructor #2"
    ''' <summary>
    ''' Creates a message parsed from data
    ''' </summary>
    ''' <param name="piMessageVersion">Version message was encoded</param>
    ''' <param name="pbData">Encoded message</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        ' Passes both the encoded version and the current one, so ParseMessageBytes can branch on
        ' MessageVersion for older layouts.
        MyBase.New(MessageType.MarketSnapshot, MessageCategory.Depth, piMessageVersion _
            , mciMessageVersion, pbData, True, False)
    End Sub
#End Region

#End Region

#Region "InitMessageData"
    ''' <summary>
    ''' Called when creating a new message
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub InitMessageData()
        ' Starts with an empty list and empty MarketID, so Add and BuildMessageBytes work before
        ' any field is set.
        moCol = New ArrayList
        MarketID = ""
    End Sub
#End Region

#Region "BuildMessageBytes"
    ''' <summary>
    ''' Called when converting message to byte array for encoding
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Layout: MarketID short string, Mode in one byte, DueToConnection, an Int16 count, then
        ' per message its Int16 type, version, Int32 length and raw bytes, with Delayed last;
        ' ParseMessageBytes reads back in this exact order.
        Dim loMem As New MemoryStream
        Dim loStream As New BinaryWriter(loMem, Encoding.UTF8)

        WriteShortString(loStream, MarketID)
        WriteInt(loStream, CType(Mode, Int32), IntSize.Byte)
        WriteBoolean(loStream, DueToConnection)
        Dim loMsg As Message = Nothing
        Dim i As Integer

        ' A failure here is traced and then rethrown, so no partly written bytes are returned.
        Try
            ' The count is cast to Int16, so a list longer than 32767 makes the cast throw, which
            ' is traced and rethrown below.
            loStream.Write(CType(moCol.Count, Int16))
            For i = 0 To moCol.Count - 1
                loMsg = CType(moCol.Item(i), Message)
                loStream.Write(CType(loMsg.MessageType, Int16))
                loStream.Write(loMsg.MessageVersion)
                ' The length prefix lets the reader take exactly this message's bytes before
                ' framing the next one.
                loStream.Write(loMsg.Bytes.Length)
                loStream.Write(loMsg.Bytes)
            Next

        Catch ex As Exception

            ' The trace records the count, the index reached and whether the current item was
            ' assigned, which separates a failed cast from a failed encode of a nested message.
            Trace.WriteLine(String.Format("MsgMarketSnapshot::BuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", moCol.Count, i, loMsg Is Nothing, ex.ToString, "Error"))
            Throw

        End Try

        ' Delayed follows the nested list, so a reader only reaches it after consuming every
        ' nested message.
        Message.WriteBoolean(loStream, Delayed)
        Return loMem.ToArray

    End Function
#End Region

#Region "ParseMessageBytes"
    ''' <summary>
    ''' Called to populate the message when parsing encoded data
    ''' </summary>
    ''' <param name="pbData"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMem As New MemoryStream(pbData)
        Dim loStream As New BinaryReader(loMem, Encoding.UTF8)
        Dim iMessageType As Int16
        Dim iMessageVersion As Int16
        Dim liBytesLen As Int32
        Dim lbBytes() As Byte
        Dim loMsg As Message

        MarketID = ReadShortString(loStream)
        ' Mode was written as a single byte and is cast back to the enumeration.
        Mode = CType(Message.ReadInt(loStream, IntSize.Byte), MarketMode)
        DueToConnection = Message.ReadBoolean(loStream)

        moCol = New ArrayList
        ' VB evaluates the For upper bound once, so the Int16 count is read a single time before
        ' the first item; a count of 0 runs no iterations.
        For i As Integer = 0 To loStream.ReadInt16 - 1
            iMessageType = loStream.ReadInt16
            iMessageVersion = loStream.ReadInt16
            liBytesLen = loStream.ReadInt32
            lbBytes = loStream.ReadBytes(liBytesLen)
            ' Each payload is decoded by its own type and version; going through Add drops a
            ' Nothing result, so Count can end below the encoded count.
            loMsg = Message.GetMessageFromMessageType(iMessageType, iMessageVersion, lbBytes)
            Add(loMsg)
        Next
        ' Version 1 data ends after the nested messages, so Delayed defaults to False there.
        If MessageVersion > 1 Then
            Delayed = ReadBoolean(loStream)
        Else
            Delayed = False
        End If
    End Sub
#End Region

#Region "BuildMessageXML - not written or tested"
    Protected Overrides Function BuildMessageXML() As String

        ' Builds one element named by the message type, with header fields and the count as
        ' attributes and each nested message's own ToXML concatenated as its inner XML.
        Dim xmlDoc As New XmlDocument
        Dim xmlMsg As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        Dim loMsg As Message
        Dim loStr As New StringBuilder
        Dim i As Integer

        xmlDoc.AppendChild(xmlMsg)
        XMLUtil.SaveAttribute(xmlMsg, "MarketID", MarketID)
        XMLUtil.SaveAttribute(xmlMsg, "Mode", Mode.ToString)
        XMLUtil.SaveAttribute(xmlMsg, "DueToConnection", DueToConnection)
        XMLUtil.SaveAttribute(xmlMsg, "Delayed", Delayed)
        XMLUtil.SaveAttribute(xmlMsg, "Count", moCol.Count.ToString)
        For i = 0 To moCol.Count - 1
            loMsg = CType(Me.Item(i), Message)
            loStr.Append(loMsg.ToXML)
        Next

        xmlMsg.InnerXml = loStr.ToString

        Return xmlMsg.OuterXml

    End Function
#End Region

    ''' <summary>
    ''' Ignores Nothing and keeps this message's tag timestamp at the earliest StartTime seen; e.g.
    ''' own StartTime 50, added 40 adopts the added timestamp, and a later 45 leaves it.
    ''' </summary>
    Public Sub Add(ByVal poMessage As Message)
        If Not poMessage Is Nothing Then
            moCol.Add(poMessage)
            If poMessage.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
                moTagTimestamp = poMessage.moTagTimestamp
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the same earliest-timestamp rule as Add, but also merges each message's category
    ''' bits into MessageCategory, which Add does not do.
    ''' </summary>
    Public Sub AddRange(ByVal poCol As ICollection)
        For Each loMsg As Message In poCol
            moCol.Add(loMsg)
            If loMsg.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
                moTagTimestamp = loMsg.moTagTimestamp
            End If
            ' True only when loMsg has a category bit this message lacks; the Or then adds it, so
            ' categories only grow.
            If (MessageCategory And loMsg.MessageCategory) <> loMsg.MessageCategory Then
                MessageCategory = (MessageCategory Or loMsg.MessageCategory)
            End If
        Next
    End Sub

    Public ReadOnly Property Count() As Int32
        Get
            Return moCol.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the contained message at the given index
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Message
        Get
            ' Items are stored as Object in the ArrayList and cast back; an index outside 0 to
            ' Count-1 throws from ArrayList.
            Return CType(moCol.Item(index), Message)
        End Get
    End Property

    ''' <summary>
    ''' Returns an enumerator to all the contained messages
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        ' Exposing GetEnumerator lets For Each run directly over this message, as the
        ' MsgMarketSnapshotD conversion constructor does.
        Return moCol.GetEnumerator
    End Function

    ''' <summary>
    ''' Removing or clearing leaves the adopted timestamp and merged category as they were.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        moCol.RemoveAt(index)
    End Sub

    Public Sub Clear()
        moCol.Clear()
    End Sub

End Class

''' <summary>
''' Holds the same kind of nested market messages as MsgMarketSnapshot, with a compact encoding:
''' Delayed sits in the header and counts, types, versions and lengths are 7-bit integers.
''' </summary>
Public Class MsgMarketSnapshotD
    Inherits MsgMarketBase

    Private Const mciMessageVersion As Int16 = 1

    Private moList As List(Of Message)
    Public Mode As MarketMode
    Public DueToConnection As Boolean
    Public Delayed As Boolean

#Region "Construction Methods"

#Region "Constructor #1"
    ''' <summary>
    ''' Creates a new message in the current message version
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New(MessageType.MarketSnapshotD, MessageCategory.Depth, mciMessageVersion)
    End Sub
#End Region

#Region "Constructor #2"
    ''' <summary>
    ''' Creates a message parsed from data
    ''' </summary>
    ''' <param name="piMessageVersion">Version message was encoded</param>
    ''' <param name="pbData">Encoded message</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketSnapshotD, MessageCategory.Depth, piMessageVersion _
            , mciMessageVersion, pbData, True, False)
    End Sub
#End Region

#Region "Copy with changes (New)"
    ''' <summary>
    ''' Converts a MsgMarketSnapshot: header fields are copied, MarketIdent is set to 0, and each
    ''' nested message is kept or converted to its D counterpart by type; types not listed in the
    ''' Select are dropped.
    ''' </summary>
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    Public Sub New(ByVal poMessage As MsgMarketSnapshot)
        MyBase.New(MessageType.MarketSnapshotD, MessageCategory.Depth, mciMessageVersion)
        TagDataCopyFrom(poMessage)

        MarketID = poMessage.MarketID
        MarketIdent = 0
        Mode = poMessage.Mode
        DueToConnection = poMessage.DueToConnection
        Delayed = poMessage.Delayed

        moList = New List(Of Message)
        ' Iterates through MsgMarketSnapshot.GetEnumerator.
        For Each t As Message In poMessage
            Select Case t.MessageType
                ' Subscribe rejects are carried over as the same object rather than converted.
                Case MessageType.MarketDepthSubscribeReject
                    moList.Add(t)
                Case MessageType.MarketDepth2
                    moList.Add(New MsgMarketDepthD(CType(t, MsgMarketDepth2)))
                Case MessageType.MarketHighLow
                    moList.Add(New MsgMarketHighLowD(CType(t, MsgMarketHighLow)))
                Case MessageType.MarketHighLow2
                    ' HighLow2, and Settlement2 below, pass their inner HighLow or Settlement
                    ' member to the D constructor instead of themselves.
                    moList.Add(New MsgMarketHighLowD(CType(t, MsgMarketHighLow2).HighLow))
                Case MessageType.MarketPriceLimits
                    moList.Add(New MsgMarketPriceLimitsD(CType(t, MsgMarketPriceLimits)))
                Case MessageType.MarketTradeHistory
                    moList.Add(New MsgMarketTradeHistoryD(CType(t, MsgMarketTradeHistory)))
                Case MessageType.MarketTradeVolume
                    moList.Add(New MsgMarketTradeVolumeD(CType(t, MsgMarketTradeVolume)))

                Case MessageType.MarketSettlement
                    moList.Add(New MsgMarketSettlementD(CType(t, MsgMarketSettlement)))
                Case MessageType.MarketSettlement2
                    moList.Add(New MsgMarketSettlementD(CType(t, MsgMarketSettlement2).Settlement))
            End Select
        Next
        ' The list was filled directly rather than through Add or AddRange, so timestamp and
        ' category are taken from the source here.
        moTagTimestamp = poMessage.moTagTimestamp
        MessageCategory = poMessage.MessageCategory
    End Sub
#End Region

#End Region

#Region "InitMessageData"
    ''' <summary>
    ''' Called when creating a new message
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub InitMessageData()
        ' Empty list and MarketID let the message be built or filled before anything else is set.
        moList = New List(Of Message)
        MarketID = ""
    End Sub
#End Region

#Region "BuildMessageBytes"
    ''' <summary>
    ''' Called when converting message to byte array for encoding
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Layout: MarketID, Mode in one byte, DueToConnection, Delayed, then a 7-bit count and per
        ' message 7-bit type, version and length followed by its bytes; with Delayed ahead of the
        ' list, parsing needs no version check.
        Dim loMem As New MemoryStream
        Dim loStream As New BinaryWriter(loMem, Encoding.UTF8)

        WriteShortString(loStream, MarketID)
        WriteInt(loStream, CType(Mode, Int32), IntSize.Byte)
        WriteBoolean(loStream, DueToConnection)
        WriteBoolean(loStream, Delayed)
        Dim loMsg As Message = Nothing
        Dim i As Integer

        Try
            Write7BitInt(loStream, moList.Count)
            For i = 0 To moList.Count - 1
                loMsg = moList(i)
                Write7BitInt(loStream, CType(loMsg.MessageType, Int32))
                Write7BitInt(loStream, loMsg.MessageVersion)
                Write7BitInt(loStream, loMsg.Bytes.Length)
                loStream.Write(loMsg.Bytes)
            Next

        Catch ex As Exception

            ' Same diagnostic trace as MsgMarketSnapshot, then the exception is rethrown so no
            ' partial bytes are returned.
            Trace.WriteLine(String.Format("MsgMarketSnapshot::BuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", moList.Count, i, loMsg Is Nothing, ex.ToString, "Error"))
            Throw

        End Try

        Return loMem.ToArray

    End Function
#End Region

#Region "ParseMessageBytes"
    ''' <summary>
    ''' Called to populate the message when parsing encoded data
    ''' </summary>
    ''' <param name="pbData"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMem As New MemoryStream(pbData)
        Dim loStream As New BinaryReader(loMem, Encoding.UTF8)

        MarketID = ReadShortString(loStream)
        Mode = CType(Message.ReadInt(loStream, IntSize.Byte), MarketMode)
        DueToConnection = Message.ReadBoolean(loStream)
        Delayed = Message.ReadBoolean(loStream)

        moList = New List(Of Message)
        ' The 7-bit count is read once, when the For bound is evaluated.
        For i As Integer = 0 To Message.Read7BitInt(loStream) - 1
            Dim iMessageType As Int32 = Message.Read7BitInt(loStream)
            Dim iMessageVersion As Int32 = Message.Read7BitInt(loStream)
            Dim liBytesLen As Int32 = Message.Read7BitInt(loStream)
            Dim lbBytes() As Byte = loStream.ReadBytes(liBytesLen)
            ' Type and version are narrowed to Int16 for GetMessageFromMessageType; a Nothing
            ' result is dropped by Add.
            Dim loMsg As Message = Message.GetMessageFromMessageType(CType(iMessageType, Int16), CType(iMessageVersion, Int16), lbBytes)
            Add(loMsg)
        Next
    End Sub
#End Region

#Region "BuildMessageXML - not written or tested"
    Protected Overrides Function BuildMessageXML() As String

        Dim xmlDoc As New XmlDocument
        Dim xmlMsg As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        Dim loMsg As Message
        Dim loStr As New StringBuilder
        Dim i As Integer

        xmlDoc.AppendChild(xmlMsg)
        XMLUtil.SaveAttribute(xmlMsg, "MarketID", MarketID)
        XMLUtil.SaveAttribute(xmlMsg, "Mode", Mode.ToString)
        XMLUtil.SaveAttribute(xmlMsg, "DueToConnection", DueToConnection)
        XMLUtil.SaveAttribute(xmlMsg, "Delayed", Delayed)
        XMLUtil.SaveAttribute(xmlMsg, "Count", moList.Count)
        For i = 0 To moList.Count - 1
            loMsg = Item(i)
            loStr.Append(loMsg.ToXML)
        Next

        xmlMsg.InnerXml = loStr.ToString

        Return xmlMsg.OuterXml

    End Function
#End Region

    ''' <summary>
    ''' Same Nothing check and earliest-StartTime rule as MsgMarketSnapshot.Add.
    ''' </summary>
    Public Sub Add(ByVal poMessage As Message)
        If Not poMessage Is Nothing Then
            moList.Add(poMessage)
            If poMessage.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
                moTagTimestamp = poMessage.moTagTimestamp
            End If
        End If
    End Sub

    ''' <summary>
    ''' Like Add for timestamps, and also Or-merges each added message's category bits into
    ''' MessageCategory.
    ''' </summary>
    Public Sub AddRange(ByVal poCol As ICollection)
        For Each loMsg As Message In poCol
            moList.Add(loMsg)
            If loMsg.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
                moTagTimestamp = loMsg.moTagTimestamp
            End If
            If (MessageCategory And loMsg.MessageCategory) <> loMsg.MessageCategory Then
                MessageCategory = (MessageCategory Or loMsg.MessageCategory)
            End If
        Next
    End Sub

    Public ReadOnly Property Count() As Int32
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the contained message at the given index
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Message
        Get
            Return moList.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Returns an enumerator to all the contained messages
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moList.GetEnumerator
    End Function

    ''' <summary>
    ''' Removing or clearing leaves the adopted timestamp and merged category as they were.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        moList.RemoveAt(index)
    End Sub

    Public Sub Clear()
        moList.Clear()
    End Sub

End Class

''' <summary>
''' Keeps a market's recent trades newest first, one entry per run of equal prices with summed
''' volume, capped at 100 when new prices arrive; updates pass through a queue before FlushQueue
''' applies them.
''' </summary>
<Obsolete("Not needed when all clients are running 4.7.14", False)>
Public Class MsgMarketTradeHistory
    Inherits MsgMarketBase

    ''' <summary>
    ''' ParseMessageBytes gates fields at versions 1, 2 and 3, so versions 1 to 4 all parse.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 4

    ''' <summary>
    ''' FlushQueue replaces this list whole and never edits its entries, so a reference already
    ''' taken keeps the contents it had.
    ''' </summary>
    Private moList As List(Of TradeHistory)

    ''' <summary>
    ''' QueueUpdateTrade and QueueClear enqueue here; only FlushQueue drains it.
    ''' </summary>
    Private moQueue As New LockFreeQueue(Of MsgMarketTradeHistory.TradeHistory)
    Public TradeDate As Date
    Public Delayed As Boolean

    ''' <summary>
    ''' Ticks is the integer price sent on the wire; Price is nullable and, for data below version
    ''' 4, is rebuilt from Ticks.
    ''' </summary>
    Public Class TradeHistory
        Public Ticks As Int32
        Public Price As Price?
        Public Volume As Int32
        Public Time As Date

        Friend Sub New(ByVal piTicks As Int32, ByVal poPrice As Price?, ByVal piVolume As Int32, ByVal pdTime As Date)
            Ticks = piTicks
            Price = poPrice
            Volume = piVolume
            Time = pdTime
        End Sub
    End Class

#Region "Construction Methods"

#Region "Constructor #1"
    ''' <summary>
    ''' Creates a new message in the current message version
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New(MessageType.MarketTradeHistory, MessageCategory.Depth, mciMessageVersion)
    End Sub
#End Region

#Region "Constructor #2"
    ''' <summary>
    ''' Creates a message parsed from data
    ''' </summary>
    ''' <param name="piMessageVersion">Version message was encoded</param>
    ''' <param name="pbData">Encoded message</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketTradeHistory, MessageCategory.Depth, piMessageVersion _
            , mciMessageVersion, pbData, True, False)
    End Sub
#End Region

#End Region

#Region "InitMessageData"
    ''' <summary>
    ''' Called when creating a new message
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub InitMessageData()
        ' Date(0) is the TradeDate until one is set, and also the value given to version 1 data.
        TradeDate = New Date(0)
        moList = New List(Of TradeHistory)
    End Sub
#End Region

#Region "BuildMessageBytes"
    ''' <summary>
    ''' Called when converting message to byte array for encoding
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New MemoryStream
        Dim loStream As New BinaryWriter(loMem, Encoding.UTF8)
        ' The list reference is read once, so both loops encode the same list even if FlushQueue
        ' assigns a new one meanwhile.
        Dim loList As List(Of TradeHistory) = moList

        ' IfNull turns a Nothing MarketID into an empty string; BinaryWriter writes it
        ' length-prefixed, and ReadString reads it back.
        loStream.Write(Message.IfNull(MarketID, ""))

        loStream.Write(loList.Count)
        Dim loHigh As TradeHistory
        For i As Integer = 0 To loList.Count - 1
            loHigh = loList(i)
            loStream.Write(loHigh.Ticks)
            loStream.Write(loHigh.Volume)
            loStream.Write(loHigh.Time.Ticks)
        Next

        ' Fills the Int64 slot that ParseMessageBytes reads and discards, so TradeDate and later
        ' fields stay where the reader expects them.
        loStream.Write(Convert.ToInt64(-2))
        loStream.Write(TradeDate.Ticks)

        WriteBoolean(loStream, Delayed)

        ' Prices come after Delayed in a second pass, in the same order as the entries, so the
        ' layout up to Delayed matches version 3 and the reader matches prices to entries by
        ' index.
        For i As Integer = 0 To loList.Count - 1
            loHigh = loList(i)
            WritePrice(loStream, loHigh.Price)
        Next

        Return loMem.ToArray

    End Function
#End Region

#Region "ParseMessageBytes"
    ''' <summary>
    ''' Called to populate the message when parsing encoded data
    ''' </summary>
    ''' <param name="pbData"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMem As New MemoryStream(pbData)
        Dim loStream As New BinaryReader(loMem, Encoding.UTF8)
        Dim iCount As Int32

        moList = New List(Of TradeHistory)

        MarketID = loStream.ReadString
        iCount = loStream.ReadInt32
        For i As Integer = 0 To iCount - 1
            ' VB evaluates arguments left to right, so the reads follow writer order: ticks,
            ' volume, then time; Price starts empty and is filled in below.
            moList.Add(New TradeHistory(loStream.ReadInt32, New Price?, loStream.ReadInt32, New Date(loStream.ReadInt64)))
        Next

        loStream.ReadInt64() ' This used to contain server.PricingTicks which is no longer usefull

        If MessageVersion > 1 Then
            TradeDate = New Date(loStream.ReadInt64)
        Else
            TradeDate = New Date(0)
        End If

        If MessageVersion > 2 Then
            Delayed = Message.ReadBoolean(loStream)
        Else
            Delayed = False
        End If

        ' Version 4 carries one price per entry in entry order; older data builds each price from
        ' Ticks, e.g. Ticks 12345 becomes New Price(12345).
        If MessageVersion > 3 Then

            For i As Integer = 0 To iCount - 1
                moList(i).Price = Message.ReadPrice(loStream)
            Next

        Else

            For i As Integer = 0 To iCount - 1
                With moList(i)
                    .Price = New Price?(New Price(.Ticks))
                End With
            Next

        End If

    End Sub
#End Region

#Region "BuildMessageXML - not written or tested"
    ''' <summary>
    ''' Writes header attributes, then one Item element per trade with its ticks, price, volume and
    ''' time.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim xmlMsg As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        Dim llTicks As List(Of TradeHistory) = moList
        xmlDoc.AppendChild(xmlMsg)
        XMLUtil.SaveAttribute(xmlMsg, "MarketID", MarketID)
        XMLUtil.SaveAttribute(xmlMsg, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(xmlMsg, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(xmlMsg, "Delayed", Delayed)
        XMLUtil.SaveAttribute(xmlMsg, "Count", llTicks.Count)

        For Each loTick As TradeHistory In llTicks
            Dim xmlTicks As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "Item", "")
            xmlMsg.AppendChild(xmlTicks)
            XMLUtil.SaveAttribute(xmlTicks, "Ticks", loTick.Ticks)
            XMLUtil.SaveAttribute(xmlTicks, "Price", loTick.Price)
            XMLUtil.SaveAttribute(xmlTicks, "Volume", loTick.Volume)
            XMLUtil.SaveAttribute(xmlTicks, "Time", loTick.Time)
        Next

        Return xmlMsg.OuterXml
    End Function
#End Region

    ''' <summary>
    ''' Nothing visible changes until FlushQueue applies the queued entry.
    ''' </summary>
    Public Sub QueueUpdateTrade(ByVal piTicks As Int32, ByVal poPrice As Price?, ByVal piVolume As Int32, ByVal pdTime As Date)
        moQueue.Enqueue(New TradeHistory(piTicks, poPrice, piVolume, pdTime))
    End Sub

    Public Function FlushQueue() As Boolean
        ' When DequeueAll returns Nothing, the list is left untouched and False is returned;
        ' otherwise the current entries are copied into loNew and the batch is applied in queue
        ' order.
        Dim loUpdate As IEnumerable(Of TradeHistory) = moQueue.DequeueAll

        If Not loUpdate Is Nothing Then
            Dim loCurrent As List(Of TradeHistory) = moList
            Dim loNew As New List(Of TradeHistory)

            For Each t As TradeHistory In loCurrent
                loNew.Add(t)
            Next

            For Each t As TradeHistory In loUpdate

                ' This is the QueueClear marker (no price, zero volume, Date(0)); it empties the
                ' working list, and later entries in the same batch start over from empty.
                If t.Price Is Nothing AndAlso t.Volume = 0 AndAlso t.Time.Ticks = 0 Then
                    loNew.Clear()

                Else
                    ' Index 0 holds the newest run. An equal price replaces the head with a new
                    ' entry that sums volumes and takes the update's ticks and time; e.g. head
                    ' price 10 volume 5 plus update price 10 volume 3 gives price 10 volume 8. A
                    ' different price becomes the new head.
                    If loNew.Count > 0 Then
                        With loNew(0)
                            ' With nullable prices, if either side has no value the comparison
                            ' yields Nothing, which If treats as False, so the update is inserted
                            ' as a new head.
                            If .Price = t.Price Then
                                loNew(0) = New TradeHistory(t.Ticks, t.Price, .Volume + t.Volume, t.Time)
                            Else
                                loNew.Insert(0, t)
                                ' Only checked on inserts here, dropping the oldest entry at the
                                ' end, so a list that held at most 100 entries still does.
                                If loNew.Count > 100 Then
                                    loNew.RemoveAt(loNew.Count - 1)
                                End If
                            End If
                        End With
                    Else
                        loNew.Insert(0, t)
                    End If
                End If
            Next

            ' A new list is assigned rather than the old one edited; Unprepared is called only
            ' after this swap, and True is returned even if the batch only cleared.
            moList = loNew
            Unprepared()
            Return True

        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' The clear is deferred to the next FlushQueue and keeps its order among queued trades.
    ''' </summary>
    Public Sub QueueClear()
        moQueue.Enqueue(New TradeHistory(0, New Price?, 0, New Date(0)))
    End Sub

    ''' <summary>
    ''' Returns the current list object, not a copy; a later FlushQueue assigns a new list, so the
    ''' caller's reference keeps the older contents.
    ''' </summary>
    Public Function GetList() As List(Of TradeHistory)
        Return moList
    End Function

End Class

''' <summary>
''' Compact trade history: no Ticks field, a non-nullable Price, 7-bit integers and dates, and the
''' MarketID string sent only when MarketIdent is 0.
''' </summary>
Public Class MsgMarketTradeHistoryD
    Inherits MsgMarketBase

    Private Const mciMessageVersion As Int16 = 1

    Private moList As List(Of TradeHistory)
    Private moQueue As New LockFreeQueue(Of MsgMarketTradeHistoryD.TradeHistory)
    Public TradeDate As Date
    Public Delayed As Boolean

    Public Class TradeHistory
        Public Price As Price
        Public Volume As Int32
        Public Time As Date

        Friend Sub New(ByVal poPrice As Price, ByVal piVolume As Int32, ByVal pdTime As Date)
            Price = poPrice
            Volume = piVolume
            Time = pdTime
        End Sub
    End Class

#Region "Construction Methods"

#Region "Constructor #1"
    ''' <summary>
    ''' Creates a new message in the current message version
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New(MessageType.MarketTradeHistoryD, MessageCategory.Depth, mciMessageVersion)
    End Sub
#End Region

#Region "Constructor #2"
    ''' <summary>
    ''' Creates a message parsed from data
    ''' </summary>
    ''' <param name="piMessageVersion">Version message was encoded</param>
    ''' <param name="pbData">Encoded message</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketTradeHistoryD, MessageCategory.Depth, piMessageVersion _
            , mciMessageVersion, pbData, True, False)
    End Sub
#End Region

#Region "Copy with changes (New)"
    ''' <summary>
    ''' Converts a MsgMarketTradeHistory; prices with no value become the default Price through
    ''' GetValueOrDefault, and Ticks is dropped.
    ''' </summary>
    <Obsolete("Not needed when all servers are running 4.7.15", False)>
    Public Sub New(ByVal poMessage As MsgMarketTradeHistory)
        MyBase.New(MessageType.MarketTradeHistoryD, MessageCategory.Depth, mciMessageVersion)

        TagDataCopyFrom(poMessage)

        MarketID = poMessage.MarketID
        MarketIdent = poMessage.MarketIdent
        TradeDate = poMessage.TradeDate
        Delayed = poMessage.Delayed

        moList = New List(Of TradeHistory)
        For Each t As MsgMarketTradeHistory.TradeHistory In poMessage.GetList
            Dim loNew As New TradeHistory(t.Price.GetValueOrDefault, t.Volume, t.Time)
            moList.Add(loNew)
        Next
    End Sub
#End Region

#End Region

#Region "InitMessageData"
    ''' <summary>
    ''' Called when creating a new message
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub InitMessageData()
        TradeDate = New Date(0)
        moList = New List(Of TradeHistory)
    End Sub
#End Region

#Region "BuildMessageBytes"
    ''' <summary>
    ''' Called when converting message to byte array for encoding
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Layout: 7-bit MarketIdent, MarketID only when MarketIdent is 0, TradeDate, Delayed, a
        ' 7-bit count, then price, volume and time per entry.
        Dim loMem As New MemoryStream
        Dim loStream As New BinaryWriter(loMem, Encoding.UTF8)
        Dim loList As List(Of TradeHistory) = moList

        Write7BitInt(loStream, MarketIdent)
        ' A zero MarketIdent means the MarketID string follows; otherwise only the number is sent,
        ' and ParseMessageBytes does not assign MarketID.
        If MarketIdent = 0 Then
            WriteShortString(loStream, MarketID)
        End If
        Write7BitDatetime(loStream, TradeDate)
        WriteBoolean(loStream, Delayed)
        Write7BitInt(loStream, loList.Count)

        For Each t As TradeHistory In loList
            Write7BitPrice(loStream, t.Price)
            Write7BitInt(loStream, t.Volume)
            Write7BitDatetime(loStream, t.Time)
        Next

        Return loMem.ToArray

    End Function
#End Region

#Region "ParseMessageBytes"
    ''' <summary>
    ''' Called to populate the message when parsing encoded data
    ''' </summary>
    ''' <param name="pbData"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMem As New MemoryStream(pbData)
        Dim loStream As New BinaryReader(loMem, Encoding.UTF8)

        moList = New List(Of TradeHistory)
        MarketIdent = Read7BitInt(loStream)
        If MarketIdent = 0 Then
            MarketID = ReadShortString(loStream)
        End If
        TradeDate = Read7BitDatetime(loStream)
        Delayed = ReadBoolean(loStream)

        ' The 7-bit count is read once, when the For bound is evaluated, and entries keep their
        ' encoded order.
        For i As Integer = 0 To Read7BitInt(loStream) - 1
            Dim loPrice As Price = Read7BitPrice(loStream)
            Dim liVolume As Int32 = Read7BitInt(loStream)
            Dim ldTime As Date = Read7BitDatetime(loStream)
            moList.Add(New TradeHistory(loPrice, liVolume, ldTime))
        Next

    End Sub
#End Region

#Region "BuildMessageXML"
    ''' <summary>
    ''' Writes header attributes, then one Item element per trade with its price, volume and time.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New XmlDocument
        Dim xmlMsg As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDoc.AppendChild(xmlMsg)
        XMLUtil.SaveAttribute(xmlMsg, "MarketID", MarketID)
        XMLUtil.SaveAttribute(xmlMsg, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(xmlMsg, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(xmlMsg, "Delayed", Delayed)

        XMLUtil.SaveAttribute(xmlMsg, "Count", moList.Count)
        For Each loTick As TradeHistory In moList
            Dim xmlTicks As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "Item", "")
            xmlMsg.AppendChild(xmlTicks)
            XMLUtil.SaveAttribute(xmlTicks, "Price", loTick.Price)
            XMLUtil.SaveAttribute(xmlTicks, "Volume", loTick.Volume)
            XMLUtil.SaveAttribute(xmlTicks, "Time", loTick.Time)
        Next

        Return xmlMsg.OuterXml
    End Function
#End Region

    ''' <summary>
    ''' Like the older class, this only enqueues; FlushQueue applies it.
    ''' </summary>
    Public Sub QueueUpdateTrade(ByVal poPrice As Price, ByVal piVolume As Int32, ByVal pdTime As Date)
        moQueue.Enqueue(New TradeHistory(poPrice, piVolume, pdTime))
    End Sub

    Public Function FlushQueue() As Boolean
        Dim loUpdate As IEnumerable(Of TradeHistory) = moQueue.DequeueAll

        If Not loUpdate Is Nothing Then
            Dim loCurrent As List(Of TradeHistory) = moList
            Dim loNew As New List(Of TradeHistory)

            For Each t As TradeHistory In loCurrent
                loNew.Add(t)
            Next

            For Each t As TradeHistory In loUpdate

                ' The clear test looks only at volume and time, so any queued entry with volume 0
                ' and Date(0) empties the list, whatever its price.
                If t.Volume = 0 AndAlso t.Time.Ticks = 0 Then
                    loNew.Clear()

                Else
                    If loNew.Count > 0 Then
                        With loNew(0)
                            ' Price is a structure here, so there is no empty-value case as in the
                            ' nullable version; equal prices merge into the head entry by summing
                            ' volumes.
                            If .Price = t.Price Then
                                loNew(0) = New TradeHistory(t.Price, .Volume + t.Volume, t.Time)
                            Else
                                loNew.Insert(0, t)
                                ' The oldest entry is dropped when an insert takes the list past
                                ' 100.
                                If loNew.Count > 100 Then
                                    loNew.RemoveAt(loNew.Count - 1)
                                End If
                            End If
                        End With
                    Else
                        loNew.Insert(0, t)
                    End If
                End If
            Next

            ' A new list is assigned, Unprepared follows, and True is returned.
            moList = loNew
            Unprepared()
            Return True

        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' Price.Zero with volume 0 and Date(0) matches the clear test in FlushQueue.
    ''' </summary>
    Public Sub QueueClear()
        moQueue.Enqueue(New TradeHistory(Price.Zero, 0, New Date(0)))
    End Sub

    ''' <summary>
    ''' Returns the current list object, not a copy; FlushQueue later assigns a new one rather than
    ''' changing it.
    ''' </summary>
    Public Function GetList() As List(Of TradeHistory)
        Return moList
    End Function

End Class
