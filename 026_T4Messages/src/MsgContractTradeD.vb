' Converts a contract's trades to and from a second binary layout built on variable-length
' integers, and renders it as XML. BuildMessageBytes writes the header first, then each trade. A
' trade gets a market index only when its MarketIdent is 0, and its time is encoded against the
' previous trade's time. The table of distinct market IDs comes last. ParseMessageBytes reads the
' trades first, keeping each index as text in MarketID. It then reads the trailing table and
' replaces those indexes with the real IDs. A constructor also converts a MsgContractTrade into
' this form.
Imports System.IO
Imports System.Text
Imports System.Xml

<Obsolete("Not needed when all clients are on 4.7.24")>
Public Class MsgContractTradeD
Inherits Message
   ''' <summary>
   ''' Only one layout version exists, so ParseMessageBytes reads every field unconditionally.
   ''' </summary>
   Private Const mciMessageVersion As Int16 = 1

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
      MyBase.New(MessageType.ContractTradeD, MessageCategory.Depth, mciMessageVersion)
   End Sub

   ''' <summary>
   ''' Serialization method
   ''' </summary>
   Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      ' Passes the received version and raw bytes to the base. Unlike MsgContractTrade, the parse
      ' here has no version checks.
      MyBase.New(MessageType.ContractTradeD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
   End Sub

   Public Sub New(ByVal poMessage As MsgContractSnapshotRequest)
      MyBase.New(MessageType.ContractTradeD, MessageCategory.Depth, mciMessageVersion)
      ExchangeID = poMessage.ExchangeID
      ContractID = poMessage.ContractID
      Mode = MarketMode.None
      Group = poMessage.Group
      Delayed = poMessage.Delayed
   End Sub

   ''' <summary>
   ''' Converts the older trade message. Every trade gets MarketIdent 0, so each one is written with
   ''' a market table index. The header fields and trades are copied field by field.
   ''' </summary>
   <Obsolete("Not needed when all servers are running 4.7.15")>
   Public Sub New(ByVal poMessage As MsgContractTrade)
      MyBase.New(MessageType.ContractTradeD, MessageCategory.Depth, mciMessageVersion)
      TagDataCopyFrom(poMessage)
      ExchangeID = poMessage.ExchangeID
      ContractID = poMessage.ContractID
      Mode = poMessage.Mode
      Group = poMessage.Group
      Delayed = poMessage.Delayed
      Trades = New List(Of Trade)
      For Each loTrade As MsgContractTrade.Trade In poMessage.Trades
         Dim loNewTrade As Trade = New Trade()
         loNewTrade.MarketID = loTrade.MarketID
         ' Zero is the case in which BuildMessageBytes writes a market table index for this trade.
         loNewTrade.MarketIdent = 0
         loNewTrade.Time = loTrade.Time
         loNewTrade.TotalTradedVolume = loTrade.TotalTradedVolume
         loNewTrade.TotalTradeCount = loTrade.TotalTradeCount
         ' A missing price in the older trade becomes the default Price value. LastTradeTicks has
         ' no counterpart here and is dropped.
         loNewTrade.LastTradePrice = loTrade.LastTradePrice.GetValueOrDefault
         loNewTrade.LastTradeVolume = loTrade.LastTradeVolume
         loNewTrade.DueToSpread = loTrade.DueToSpread
         loNewTrade.AtBidOrOffer = loTrade.AtBidOrOffer
         loNewTrade.OrderVolumes = loTrade.OrderVolumes
         Trades.Add(loNewTrade)
      Next loTrade
   End Sub

   Protected Overrides Sub InitMessageData()
      ExchangeID = ""
      ContractID = ""
      Mode = MarketMode.None
      Trades = New List(Of Trade)()
      Group = ""
      Delayed = false
   End Sub

   ''' <summary>
   ''' Unlike MsgContractTrade, the header including Group and Delayed is written first, and the
   ''' trades themselves are not modified.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim loMemoryStream As New MemoryStream()
      Dim loBinaryWriter As New BinaryWriter(loMemoryStream, Encoding.UTF8)

      WriteShortString(loBinaryWriter, ExchangeID)
      WriteShortString(loBinaryWriter, ContractID)
      WriteInt(loBinaryWriter, Convert.ToInt32(Mode), IntSize.Byte)
      WriteShortString(loBinaryWriter, Group)
      WriteBoolean(loBinaryWriter, Delayed)

      Dim loMarketDict As New Dictionary(Of String, Int32)
      Dim loMarketList As New List(Of String)
      ' Times start from tick 0. Each trade is encoded relative to the previous trade's time, so
      ' trade order affects the encoded form.
      Dim ldLastTime As New DateTime(0)

      ' Trade count and most numbers use variable-length integers, so small values take fewer
      ' bytes.
      Write7BitInt(loBinaryWriter, Trades.Count)
      For Each loTrade As Trade In Trades
         Write7BitInt(loBinaryWriter, loTrade.MarketIdent)
         ' Only trades with MarketIdent 0 get a market index. For other values, just the ident
         ' itself is written.
         If loTrade.MarketIdent = 0 Then
            Dim liMarketNumber As Int32 = 0
            If Not loMarketDict.TryGetValue(loTrade.MarketID, liMarketNumber) Then
               liMarketNumber = loMarketDict.Count
               loMarketDict.Add(loTrade.MarketID, liMarketNumber)
               loMarketList.Add(loTrade.MarketID)
            End If
            Write7BitInt(loBinaryWriter, liMarketNumber)
         End If

         ' The previous time must advance after every trade, because ParseMessageBytes repeats the
         ' same chain to decode.
         Write7BitDatetime(loBinaryWriter, loTrade.Time, ldLastTime)
         ldLastTime = loTrade.Time

         Write7BitInt(loBinaryWriter, loTrade.TotalTradedVolume)
         Write7BitInt(loBinaryWriter, loTrade.LastTradeVolume)
         WriteBoolean(loBinaryWriter, loTrade.DueToSpread)
         WriteInt(loBinaryWriter, Convert.ToInt32(loTrade.AtBidOrOffer), IntSize.Byte)
         ' Order volumes, trade count and price sit inside each record, unlike the separate
         ' trailing passes of MsgContractTrade.
         WriteIntArray(loBinaryWriter, loTrade.OrderVolumes)
         Write7BitInt(loBinaryWriter, loTrade.TotalTradeCount)
         Write7BitPrice(loBinaryWriter, loTrade.LastTradePrice)
      Next loTrade
      ' The market table follows all trades, so the reader can only resolve indexes after reading
      ' every trade.
      Write7BitInt(loBinaryWriter, loMarketList.Count)
      For Each lsMarketID As String In loMarketList
         WriteShortString(loBinaryWriter, lsMarketID)
      Next

      Return loMemoryStream.ToArray

   End Function

   ''' <summary>
   ''' Reads the same fixed sequence written by BuildMessageBytes: header, trades, then market
   ''' table. The last loop resolves each market index against that table.
   ''' </summary>
   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Dim loMemoryStream As New MemoryStream(pbData)
      Dim loBinaryReader As New BinaryReader(loMemoryStream, Encoding.UTF8)
      Trades = New List(Of Trade)()

      ExchangeID = ReadShortString(loBinaryReader)
      ContractID = ReadShortString(loBinaryReader)
      Mode = ReadInt(loBinaryReader, IntSize.Byte)
      Group = ReadShortString(loBinaryReader)
      Delayed = ReadBoolean(loBinaryReader)

      Dim loMarketNumberList As New List(Of String)()
      Dim ldLastTime As New DateTime(0)

      ' This is the trade count, not a count of markets.
      Dim liMarketCount As Int32 = Read7BitInt(loBinaryReader)
      For liLoop As Int32 = 0 To liMarketCount - 1
         Dim moTrade As New Trade()
         moTrade.MarketIdent = Read7BitInt(loBinaryReader)
         If moTrade.MarketIdent = 0 Then
            ' The index is stored temporarily as text in MarketID until the table at the end has
            ' been read.
            moTrade.MarketID = Read7BitInt(loBinaryReader)
         End If
         ' Decodes against the previous trade's time, starting at tick 0, which mirrors the
         ' writer.
         moTrade.Time = Read7BitDatetime(loBinaryReader, ldLastTime)
         ldLastTime = moTrade.Time
         moTrade.TotalTradedVolume = Read7BitInt(loBinaryReader)
         moTrade.LastTradeVolume = Read7BitInt(loBinaryReader)
         moTrade.DueToSpread = ReadBoolean(loBinaryReader)
         moTrade.AtBidOrOffer = ReadInt(loBinaryReader, IntSize.Byte)
         moTrade.OrderVolumes = ReadIntArray(loBinaryReader)

         moTrade.TotalTradeCount = Read7BitInt(loBinaryReader)
         moTrade.LastTradePrice = Read7BitPrice(loBinaryReader)
         Trades.Add(moTrade)
      Next liLoop

      ' The distinct market IDs, in the same first-seen order the writer assigned indexes.
      Dim loMarketList As New List(Of String)()
      Dim liStringCount As Int32 = Read7BitInt(loBinaryReader)
      For liLoop As Int32 = 0 To liStringCount - 1
         loMarketList.Add(ReadShortString(loBinaryReader))
      Next

      ' A trade whose MarketID holds a number is mapped to the table entry, or to an empty string
      ' if the index is out of range. A trade with a non-zero MarketIdent has no MarketID, so
      ' TryParse fails and it is left unchanged.
      For Each loTrade As MsgContractTradeD.Trade In Trades
         Dim liMarketNumber As Int32
         If Int32.TryParse(loTrade.MarketID, liMarketNumber) Then
            If liMarketNumber >= 0 AndAlso liMarketNumber < loMarketList.Count Then
               loTrade.MarketID = loMarketList.Item(liMarketNumber)
            Else
               loTrade.MarketID = ""
            End If
         End If
      Next

   End Sub

   ''' <summary>
   ''' Same XML shape as MsgContractTrade, minus LastTradeTicks. MarketIdent is not included.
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
      For Each loTrade As MsgContractTradeD.Trade In Trades
         Dim loNodeTrade As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, "Trade", "")
         loNodeContractTrades.AppendChild(loNodeTrade)

         XMLUtil.SaveAttribute(loNodeTrade, "MarketID", loTrade.MarketID)
         XMLUtil.SaveAttribute(loNodeTrade, "Time", loTrade.Time)
         XMLUtil.SaveAttribute(loNodeTrade, "TotalTradedVolume", loTrade.TotalTradedVolume)
         XMLUtil.SaveAttribute(loNodeTrade, "TotalTradeCount", loTrade.TotalTradeCount)
         XMLUtil.SaveAttribute(loNodeTrade, "LastTradePrice", loTrade.LastTradePrice)
         XMLUtil.SaveAttribute(loNodeTrade, "LastTradeVolume", loTrade.LastTradeVolume)
         XMLUtil.SaveAttribute(loNodeTrade, "DueToSpread", loTrade.DueToSpread)
         XMLUtil.SaveAttribute(loNodeTrade, "AtBidOrOffer", CType(loTrade.AtBidOrOffer, Int32))

         Dim lsVolumes As String = ""
         If (Not loTrade.OrderVolumes Is Nothing) AndAlso (loTrade.OrderVolumes.Length > 0) Then
            lsVolumes = String.Join(";", loTrade.OrderVolumes)
         End If
         XMLUtil.SaveAttribute(loNodeTrade, "OrderVolumes", lsVolumes)
      Next
      Return loNodeContractTrades.OuterXml
   End Function

#Region "  Internal classes  "

   Public Class Trade
      Public MarketID As String ' string
      ''' <summary>
      ''' Zero means the trade carries an index into the message's market table. Any other value is
      ''' written alone, without an index.
      ''' </summary>
      Public MarketIdent As Integer
      Public Time As DateTime
      Public TotalTradedVolume As Integer
      Public TotalTradeCount As Integer ' 4.7.12
      Public LastTradePrice As Price
      Public LastTradeVolume As Integer
      Public DueToSpread As Boolean
      Public AtBidOrOffer As BidOffer
      Public OrderVolumes() As Integer ' 4.6.80

      Public Sub New()
         ' Default constructor, used by deserialization
      End Sub

      ''' <summary>
      ''' Copies the trade fields from a single-trade depth message. MarketIdent is not set and
      ''' stays 0.
      ''' </summary>
      Public Sub New(ByVal poMessage As MsgMarketDepthTradeD)
         MarketID = poMessage.MarketID
         Time = poMessage.Time
         TotalTradedVolume = poMessage.TotalTradedVolume
         TotalTradeCount = poMessage.TotalTradeCount
         LastTradePrice = poMessage.LastTradePrice
         LastTradeVolume = poMessage.LastTradeVolume
         DueToSpread = poMessage.DueToSpread
         AtBidOrOffer = poMessage.AtBidOrOffer
         OrderVolumes = poMessage.OrderVolumes
      End Sub

   End Class

#End Region

End Class 'MsgContractTradeD
