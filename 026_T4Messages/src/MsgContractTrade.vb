' Converts a contract's list of trades to and from a compact binary form, and renders it as XML.
' Before writing, BuildMessageBytes scans every trade once to collect a table of distinct market
' IDs and to pick the narrowest integer width for each numeric field. It then writes a header, the
' market table, the width codes and one fixed-order record per trade. After that come extra
' per-trade passes, one for each newer field. ParseMessageBytes reads in the same order and uses
' the sender's message version to decide which of those trailing sections are present.
Imports System.IO
Imports System.Text
Imports System.Xml

<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgContractTrade
Inherits Message
   ''' <summary>
   ''' Format version stamped on messages this code builds. ParseMessageBytes compares the received
   ''' version against the thresholds 1 to 5 to decide which trailing sections to read.
   ''' </summary>
   Private Const mciMessageVersion As Int16 = 6

   Public ExchangeID As String
   Public ContractID As String
   Public Mode As MarketMode
   Public Group As String
   Public Delayed As Boolean
   ' Simplified structure
   Public Trades As List(Of Trade)

   ''' <summary>
   ''' Serialization only
   ''' </summary>
   Public Sub New()
      MyBase.New(MessageType.ContractTrade, MessageCategory.Depth, mciMessageVersion)
   End Sub

   ''' <summary>
   ''' Serialization method
   ''' </summary>
   Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      ' Passes both the sender's version and this code's version to the base along with the raw
      ' bytes. Me.MessageVersion is later read by ParseMessageBytes to gate the optional tail
      ' fields.
      MyBase.New(MessageType.ContractTrade, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
   End Sub

   ''' <summary>
   ''' Builds a reply for a snapshot request by copying the exchange, contract, group and delay
   ''' flag. Mode is forced to None and no trades are taken from the request.
   ''' </summary>
   Public Sub New(ByVal poMessage As MsgContractSnapshotRequest)
      MyBase.New(MessageType.ContractTrade, MessageCategory.Depth, mciMessageVersion)
      ExchangeID = poMessage.ExchangeID
      ContractID = poMessage.ContractID
      Mode = MarketMode.None
      Group = poMessage.Group
      Delayed = poMessage.Delayed
   End Sub

   ''' <summary>
   ''' Defaults give an empty trade list, so a message with no data still serializes as zero trades
   ''' with empty strings.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
      ExchangeID = ""
      ContractID = ""
      Mode = MarketMode.None
      Trades = New List(Of Trade)()
      Group = ""
      Delayed = false
   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim loMemoryStream As New MemoryStream()
      Dim loBinaryWriter As New BinaryWriter(loMemoryStream, Encoding.UTF8)

      ' Maps each distinct market ID to its first-seen position, so a trade's record can store a
      ' small index instead of repeating the string. The list keeps the same IDs in index order
      ' for writing the table.
      Dim loMarketDict As New Dictionary(Of String, Int32)
      Dim loMarketList As New List(Of String)
      ' Base time for the batch; each trade's time is stored as an offset from it. Zero means no
      ' base has been taken yet.
      Dim lnFirstTicks As Int64 = 0

      ' Each width starts at one byte and is fed back with every value of its field. The final
      ' value is the width chosen across all trades and is written out so the reader decodes with
      ' the same widths.
      Dim leMarketIntSize As IntSize = IntSize.Byte
      Dim leTimeIntSize As IntSize = IntSize.Byte
      Dim leVolumeIntSize As IntSize = IntSize.Byte
      Dim leTicksIntSize As IntSize = IntSize.Byte
      Dim leLastTradeVolumeIntSize As IntSize = IntSize.Byte
      For Each loTrade As Trade In Trades
         Dim liMarketNumber As Integer = 0
         ' A market ID not yet seen gets the next index (0, 1, 2 …), and the market width is grown
         ' to fit that index.
         If Not loMarketDict.TryGetValue(loTrade.MarketID, liMarketNumber) Then
            liMarketNumber = loMarketDict.Count
            leMarketIntSize = GetMaxIntSize(liMarketNumber, leMarketIntSize)
            loMarketDict.Add(loTrade.MarketID, liMarketNumber)
            loMarketList.Add(loTrade.MarketID)
         End If
         ' Overwrites the trade in place: after building, MarketID holds the index as text, which
         ' the second loop converts back with Convert.ToInt32.
         loTrade.MarketID = liMarketNumber
         ' The base is taken from the first trade whose time is non-zero. If the first trades
         ' carry tick 0, a later trade sets the base instead.
         If lnFirstTicks = 0 Then
            lnFirstTicks = loTrade.Time.Ticks
         End If
         ' Also overwrites Time with the offset. Example: the base is 1000 ticks, so a trade at
         ' 1500 becomes 500 and one at 900 is clamped to 0. Clamping keeps offsets non-negative.
         loTrade.Time = New DateTime(Math.Max(0, loTrade.Time.Ticks - lnFirstTicks))
         leTimeIntSize = GetMaxLongSize(loTrade.Time.Ticks, leTimeIntSize)
         leVolumeIntSize = GetMaxLongSize(loTrade.TotalTradedVolume, leVolumeIntSize)
         ' Total trade count shares the volume width, which is why the later TotalTradeCount pass
         ' also writes with leVolumeIntSize.
         leVolumeIntSize = GetMaxLongSize(loTrade.TotalTradeCount, leVolumeIntSize)
         leTicksIntSize = GetMaxLongSize(loTrade.LastTradeTicks, leTicksIntSize)
         leLastTradeVolumeIntSize = GetMaxLongSize(loTrade.LastTradeVolume, leLastTradeVolumeIntSize)
      Next loTrade

      WriteShortString(loBinaryWriter, ExchangeID)
      WriteShortString(loBinaryWriter, ContractID)
      ' Mode, and each width code below, goes as a single byte, so their numeric values must fit
      ' in one byte.
      WriteInt(loBinaryWriter, Convert.ToInt32(Mode), IntSize.Byte)

      WriteInt(loBinaryWriter, Convert.ToInt32(leMarketIntSize), IntSize.Byte)
      WriteInt(loBinaryWriter, loMarketList.Count, leMarketIntSize)
      For Each lsMarketID As String In loMarketList
         WriteShortString(loBinaryWriter, lsMarketID)
      Next
      ' The base time is written as a full 8-byte Int64, unlike the per-trade offsets.
      loBinaryWriter.Write(lnFirstTicks)
      WriteInt(loBinaryWriter, Convert.ToInt32(leTimeIntSize), IntSize.Byte)
      WriteInt(loBinaryWriter, Convert.ToInt32(leVolumeIntSize), IntSize.Byte)
      WriteInt(loBinaryWriter, Convert.ToInt32(leTicksIntSize), IntSize.Byte)
      WriteInt(loBinaryWriter, Convert.ToInt32(leLastTradeVolumeIntSize), IntSize.Byte)
      ' The trade count is a fixed 4-byte Int32, read back with ReadInt32.
      loBinaryWriter.Write(Trades.Count)
      For Each loTrade As Trade In Trades
         WriteInt(loBinaryWriter, Convert.ToInt32(loTrade.MarketID), leMarketIntSize)
         WriteLong(loBinaryWriter, loTrade.Time.Ticks, leTimeIntSize)
         WriteInt(loBinaryWriter, loTrade.TotalTradedVolume, leVolumeIntSize)
         WriteInt(loBinaryWriter, loTrade.LastTradeTicks, leTicksIntSize)
         WriteInt(loBinaryWriter, loTrade.LastTradeVolume, leLastTradeVolumeIntSize)
         WriteBoolean(loBinaryWriter, loTrade.DueToSpread)
         WriteInt(loBinaryWriter, Convert.ToInt32(loTrade.AtBidOrOffer), IntSize.Byte)
      Next loTrade
      ' Group and Delayed come after the trade records. This matches the version 2 and 3 checks in
      ' ParseMessageBytes, which read them only for newer senders.
      WriteShortString(loBinaryWriter, Group)
      WriteBoolean(loBinaryWriter, Delayed)

      ' Each later field gets its own pass over all trades rather than joining the record. Readers
      ' of older versions stop before these passes, so each section must stay in this order: order
      ' volumes (v4), trade counts (v5), prices (v6).
      For Each loTrade As Trade In Trades
         WriteIntArray(loBinaryWriter, loTrade.OrderVolumes)
      Next loTrade
      For Each loTrade As Trade In Trades
         WriteInt(loBinaryWriter, loTrade.TotalTradeCount, leVolumeIntSize)
      Next
      For Each loTrade As Trade In Trades
         WritePrice(loBinaryWriter, loTrade.LastTradePrice)
      Next
      Return loMemoryStream.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Dim loMemoryStream As New MemoryStream(pbData)
      Dim loBinaryReader As New BinaryReader(loMemoryStream, Encoding.UTF8)
      Trades = New List(Of Trade)()

      ExchangeID = ReadShortString(loBinaryReader)
      ContractID = ReadShortString(loBinaryReader)
      Mode = ReadInt(loBinaryReader, IntSize.Byte)

      Dim laMarkets As New List(Of String)()
      Dim leMarketIntSize As IntSize = ReadInt(loBinaryReader, IntSize.Byte)
      ' The upper bound is read once, when the loop starts: the market count, read with the market
      ' width taken from the byte just before it.
      For liLoop As Integer = 0 To ReadInt(loBinaryReader, leMarketIntSize) - 1
         laMarkets.Add(ReadShortString(loBinaryReader))
      Next

      Dim lnFirstTime As Int64 = loBinaryReader.ReadInt64()
      Dim leTimeIntSize As IntSize = ReadInt(loBinaryReader, IntSize.Byte)
      Dim leVolumeIntSize As IntSize = ReadInt(loBinaryReader, IntSize.Byte)
      Dim leTickIntSize As IntSize = ReadInt(loBinaryReader, IntSize.Byte)
      Dim leLastTradeVolumeIntSize As IntSize = CType(ReadInt(loBinaryReader, IntSize.Byte), Message.IntSize)
      Dim liCount As Integer = loBinaryReader.ReadInt32()
      For liLoop As Integer = 0 To liCount - 1
         Dim loTrade As New Trade()
         Dim liMarket As Integer = ReadInt(loBinaryReader, leMarketIntSize)
         ' An index outside the table leaves the trade with an empty market ID instead of
         ' throwing.
         If liMarket >= 0 AndAlso liMarket < laMarkets.Count Then
            loTrade.MarketID = laMarkets(liMarket)
         Else
            loTrade.MarketID = ""
         End If
         ' Restores absolute time by adding the stored offset back to the 8-byte base.
         loTrade.Time = New DateTime(lnFirstTime + ReadLong(loBinaryReader, leTimeIntSize))
         loTrade.TotalTradedVolume = ReadInt(loBinaryReader, leVolumeIntSize)
         loTrade.LastTradeTicks = ReadInt(loBinaryReader, leTickIntSize)
         loTrade.LastTradeVolume = ReadInt(loBinaryReader, leLastTradeVolumeIntSize)
         loTrade.DueToSpread = ReadBoolean(loBinaryReader)
         loTrade.AtBidOrOffer = CType(ReadInt(loBinaryReader, IntSize.Byte), BuySell)
         Trades.Add(loTrade)
      Next liLoop
      ' Each check matches one section appended after the trade records. A version 1 sender
      ' supplies none of them, and the fields fall back to empty or false.
      If Me.MessageVersion > 1 Then
         Group = ReadShortString(loBinaryReader)
      Else
         Group = ""
      End If
      If Me.MessageVersion > 2 Then
         Delayed = ReadBoolean(loBinaryReader)
      Else
         Delayed = false
      End If
      If Me.MessageVersion > 3 Then
         For liLoop As Integer = 0 To liCount - 1
            Trades(liLoop).OrderVolumes = ReadIntArray(loBinaryReader)
         Next liLoop
      End If

      If MessageVersion > 4 Then
         For liLoop As Integer = 0 To liCount - 1
            Trades(liLoop).TotalTradeCount = ReadInt(loBinaryReader, leVolumeIntSize)
         Next liLoop
      End If

      ' Before version 6 no price section exists. The price is rebuilt from LastTradeTicks, so
      ' LastTradePrice is always set after parsing.
      If MessageVersion > 5 Then
         For liLoop As Integer = 0 To liCount - 1
            Trades(liLoop).LastTradePrice = ReadPrice(loBinaryReader)
         Next liLoop
      Else
         For liLoop As Integer = 0 To liCount - 1
            Trades(liLoop).LastTradePrice = New Price(Trades(liLoop).LastTradeTicks)
         Next liLoop
      End If
   End Sub

   ''' <summary>
   ''' Builds a readable form: a root element named after the message type with header attributes,
   ''' plus one Trade element per trade. The direction is shown as its integer value.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
      Dim loXMLDoc As New XmlDocument()
      Dim loNodeContractTrades As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
      loXMLDoc.AppendChild(loNodeContractTrades)

      XMLUtil.SaveAttribute(loNodeContractTrades, "ExchangeID", ExchangeID)
      XMLUtil.SaveAttribute(loNodeContractTrades, "ContractID", ContractID)
      XMLUtil.SaveAttribute(loNodeContractTrades, "Group", Group)
      XMLUtil.SaveAttribute(loNodeContractTrades, "Delayed", Delayed)
      XMLUtil.SaveAttribute(loNodeContractTrades, "Mode", Mode.ToString)
      For Each loTrade As Trade In Trades
         Dim loNodeTrade As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, "Trade", "")
         loNodeContractTrades.AppendChild(loNodeTrade)

         XMLUtil.SaveAttribute(loNodeTrade, "MarketID", loTrade.MarketID)
         XMLUtil.SaveAttribute(loNodeTrade, "Time", loTrade.Time)
         XMLUtil.SaveAttribute(loNodeTrade, "TotalTradedVolume", loTrade.TotalTradedVolume)
         XMLUtil.SaveAttribute(loNodeTrade, "TotalTradeCount", loTrade.TotalTradeCount)
         XMLUtil.SaveAttribute(loNodeTrade, "LastTradeTicks", loTrade.LastTradeTicks)
         XMLUtil.SaveAttribute(loNodeTrade, "LastTradePrice", loTrade.LastTradePrice)
         XMLUtil.SaveAttribute(loNodeTrade, "LastTradeVolume", loTrade.LastTradeVolume)
         XMLUtil.SaveAttribute(loNodeTrade, "DueToSpread", loTrade.DueToSpread)
         XMLUtil.SaveAttribute(loNodeTrade, "AtBidOrOffer", CType(loTrade.AtBidOrOffer, Int32))

         Dim lsVolumes As String = ""
         ' A null or empty volume array gives an empty attribute. Otherwise the values are joined
         ' with semicolons, for example {5, 10} gives "5;10".
         If (Not loTrade.OrderVolumes Is Nothing) AndAlso (loTrade.OrderVolumes.Length > 0) Then
            lsVolumes = String.Join(";", loTrade.OrderVolumes)
         End If
         XMLUtil.SaveAttribute(loNodeTrade, "OrderVolumes", lsVolumes)
      Next
      Return loNodeContractTrades.OuterXml
   End Function

#Region "  Internal classes  "

   ''' <summary>
   ''' One trade as carried inside the message. While BuildMessageBytes runs, MarketID and Time are
   ''' replaced by the index and offset it writes.
   ''' </summary>
   Public Class Trade
      Public MarketID As String ' string
      Public Time As DateTime
      Public TotalTradedVolume As Integer
      Public TotalTradeCount As Integer ' 3.7.91
      Public LastTradeTicks As Integer
      ''' <summary>
      ''' Nullable because only version 6 or later data carries a price. The parser fills it from
      ''' the ticks otherwise.
      ''' </summary>
      Public LastTradePrice As Nullable(Of Price)
      Public LastTradeVolume As Integer
      Public DueToSpread As Boolean
      Public AtBidOrOffer As BuySell
      Public OrderVolumes() As Integer

      Public Sub New()
         ' Default constructor, used by deserialization
      End Sub

      ''' <summary>
      ''' Copies every trade field one for one from a single-trade depth message.
      ''' </summary>
      Public Sub New(ByVal poMessage As MsgMarketDepthTrade2)
         MarketID = poMessage.MarketID
         Time = poMessage.Time
         TotalTradedVolume = poMessage.TotalTradedVolume
         TotalTradeCount = poMessage.TotalTradeCount
         LastTradeTicks = poMessage.LastTradeTicks
         LastTradePrice = poMessage.LastTradePrice
         LastTradeVolume = poMessage.LastTradeVolume
         DueToSpread = poMessage.DueToSpread
         AtBidOrOffer = poMessage.AtBidOrOffer
         OrderVolumes = poMessage.OrderVolumes
      End Sub

   End Class

#End Region

End Class 'MsgContractTrade
