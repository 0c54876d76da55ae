' Serializes a contract snapshot response: header fields copied from the request, plus a set of
' per-market depth and trade values, into a versioned binary payload and an XML view.
' BuildMessageBytes writes the fields in a fixed order, and ParseMessageBytes must read them in
' exactly the same order. Each per-market section is present only when its Include flag is set,
' and within a section some values are present only when a volume, tick count or open interest
' value allows. Fields added in later versions are appended after all earlier ones, so the parser
' can stop after the fields that the received MessageVersion knows about.
Imports System.IO

''' <summary>Response to a MsgContractSnapshotRequest</summary>
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgContractSnapshotResponse
  Inherits Message

  ''' <summary>
  ''' Current payload version, which BuildMessageBytes always writes in full. Raising it means
  ''' appending a new block at the end of BuildMessageBytes and a matching MessageVersion-gated
  ''' block at the end of ParseMessageBytes.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 7

  Public RequestID As String
  Public ExchangeID As String
  Public ContractID As String
  Public ExpiryDate As Int32
  Public StrategyType As StrategyType
  ''' <summary>
  ''' Bit flags that pick which per-market sections appear in the payload. Each section checks its
  ''' flag or flag pair with And, so either flag of a pair turns on the whole section.
  ''' </summary>
  Public Include As SnapshotInclude
  Public Result As SnapshotResult
  Public Group As String
  Public Delayed As Boolean
  ''' <summary>
  ''' Markets are keyed by MarketID when parsed, but BuildMessageBytes writes only each value's
  ''' MarketID and never the key, so the keys and the MarketID values should agree.
  ''' </summary>
  Public Markets As Dictionary(Of String, Market)
  ''' <summary>
  ''' Sent from payload version 4 on; ParseMessageBytes leaves this unchanged for versions 3 and
  ''' below.
  ''' </summary>
  Public Mode As MarketMode

#Region " Constructors "

  ''' <summary>
  ''' Creates an empty response stamped with the current message version, for filling in and
  ''' sending.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.ContractSnapshotResponse, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractSnapshotResponse, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  ''' <summary>
  ''' Echoes the request's identity and options so the requester can match this reply, and marks the
  ''' result OK. Markets is not assigned here.
  ''' </summary>
  Public Sub New(poMessage As MsgContractSnapshotRequest)
    MyBase.New(MessageType.ContractSnapshotResponse, MessageCategory.Depth, mciMessageVersion)

    RequestID = poMessage.RequestID
    ExchangeID = poMessage.ExchangeID
    ContractID = poMessage.ContractID
    ExpiryDate = poMessage.ExpiryDate
    StrategyType = poMessage.StrategyType
    Include = poMessage.Include
    Result = SnapshotResult.OK
    Group = poMessage.Group
    Delayed = poMessage.Delayed
  End Sub

#End Region

#Region " InitMessageData "

  ''' <summary>
  ''' Default values for every field. Markets starts as an empty dictionary, which BuildMessageBytes
  ''' needs because it reads Markets.Count.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ' Creates a fresh identifier as an upper-case GUID string. The request constructor replaces it
    ' with the request's own ID.
    RequestID = UCase(Guid.NewGuid.ToString())
    ExchangeID = ""
    ContractID = ""
    ExpiryDate = 0
    StrategyType = StrategyType.None
    Include = 0
    Result = SnapshotResult.OK
    Markets = New Dictionary(Of String, Market)
    Group = ""
    Delayed = False
    Mode = MarketMode.Unknown
  End Sub

#End Region

#Region " BuildMessageBytes "

  ''' <summary>
  ''' Writes the version 1 layout, then each later version's additions in order. Every market loop
  ''' uses loMarkets, so all sections list markets in the same order as the IDs.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemoryStream As New IO.MemoryStream
    Dim loBinaryWriter As New BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

    WriteShortString(loBinaryWriter, RequestID)
    WriteShortString(loBinaryWriter, ExchangeID)
    WriteShortString(loBinaryWriter, ContractID)
    loBinaryWriter.Write(ExpiryDate)
    ' StrategyType takes a single byte, and ParseMessageBytes reads it back with IntSize.Byte, so
    ' its values must fit in one byte.
    WriteInt(loBinaryWriter, StrategyType, IntSize.Byte)
    ' Include and Result are written at their enum width and read back with ReadInt32, so both
    ' enums must stay 4 bytes wide.
    loBinaryWriter.Write(Include)
    loBinaryWriter.Write(Result)
    ' The count tells the parser how many MarketID strings follow and how many entries each later
    ' section holds.
    loBinaryWriter.Write(Markets.Count)

    ' Takes a snapshot of the dictionary's enumeration order once. Each later section walks this
    ' list, so the per-market values line up with the IDs written just below.
    Dim loMarkets As New Generic.List(Of Market)

    For Each loMarket As Market In Markets.Values
      WriteShortString(loBinaryWriter, loMarket.MarketID)
      loMarkets.Add(loMarket)
    Next loMarket

    ' Ticks are written only when the volume is positive, and the parser uses the volume it has
    ' just read to decide whether ticks follow. For example, bid volume 0 and offer volume 5 give
    ' 4 + 4 + 4 = 12 bytes, with no bid ticks.
    If (Include And (SnapshotInclude.BestBidOffer Or SnapshotInclude.BestBidOfferTime)) > 0 Then
      For Each loMarket As Market In loMarkets
        loBinaryWriter.Write(loMarket.BestBidVolume)
        If loMarket.BestBidVolume > 0 Then
          loBinaryWriter.Write(loMarket.BestBidTicks)
        End If
        loBinaryWriter.Write(loMarket.BestOfferVolume)
        If loMarket.BestOfferVolume > 0 Then
          loBinaryWriter.Write(loMarket.BestOfferTicks)
        End If
      Next loMarket
    End If

    ' The last trade ticks follow only when the last trade volume is positive, using the same rule
    ' as the best bid and offer.
    If (Include And (SnapshotInclude.LastTradeSummary Or SnapshotInclude.LastTradeSummaryTime)) > 0 Then
      For Each loMarket As Market In loMarkets
        loBinaryWriter.Write(loMarket.LastTradeVolume)
        If loMarket.LastTradeVolume > 0 Then
          loBinaryWriter.Write(loMarket.LastTradeTicks)
        End If
      Next loMarket
    End If

    ' Always one Int32 per market, with no optional part.
    If (Include And SnapshotInclude.TotalTradedVolume) > 0 Then
      For Each loMarket As Market In loMarkets
        loBinaryWriter.Write(loMarket.TotalTradedVolume)
      Next loMarket
    End If

    ' A settlement time with zero ticks means there is no settlement. In that case only the 8-byte
    ' time is written, and the settlement ticks, trade date and price are left out here and in the
    ' version 6 and 7 blocks.
    If (Include And (SnapshotInclude.Settlement Or SnapshotInclude.SettlementTime)) > 0 Then
      For Each loMarket As Market In loMarkets
        loBinaryWriter.Write(loMarket.SettlementTime.Ticks)
        If loMarket.SettlementTime.Ticks > 0 Then
          loBinaryWriter.Write(loMarket.SettlementTicks)
        End If
      Next loMarket
    End If

    ' A negative open interest means there is no value, so only the Int32 is written. Zero counts
    ' as a real value and is followed by its 8-byte time. The previous open interest uses the same
    ' rule.
    If (Include And SnapshotInclude.OpenInterest) > 0 Then
      For Each loMarket As Market In loMarkets
        loBinaryWriter.Write(loMarket.OpenInterest)
        If loMarket.OpenInterest >= 0 Then
          loBinaryWriter.Write(loMarket.OpenInterestTime.Ticks)
        End If
        loBinaryWriter.Write(loMarket.PrevOpenInterest)
        If loMarket.PrevOpenInterest >= 0 Then
          loBinaryWriter.Write(loMarket.PrevOpenInterestTime.Ticks)
        End If
      Next loMarket
    End If

    ' V2
    WriteShortString(loBinaryWriter, Group)

    ' V3
    WriteBoolean(loBinaryWriter, Delayed)

    ' V4
    If (Include And (SnapshotInclude.BestBidOffer Or SnapshotInclude.BestBidOfferTime)) > 0 Then
      ' Version 4 block: one quote time per market, then the mode as a single byte, which is
      ' written even when Include has no flags set.
      For Each loMarket As Market In loMarkets
        loBinaryWriter.Write(loMarket.Time.Ticks)
      Next loMarket
    End If
    WriteInt(loBinaryWriter, CInt(Mode), IntSize.Byte)

    ' V5
    If (Include And SnapshotInclude.TotalTradedVolume) > 0 Then
      ' Version 5 block: one trade count per market, written under the same flag as
      ' TotalTradedVolume.
      For Each loMarket As Market In loMarkets
        loBinaryWriter.Write(loMarket.TotalTradeCount)
      Next loMarket
    End If

    ' V6
    If (Include And (SnapshotInclude.Settlement Or SnapshotInclude.SettlementTime)) > 0 Then
      ' Version 6 block: settlement trade dates, written only for markets whose settlement time
      ' was non-zero above, which keeps the parser in step.
      For Each loMarket As Market In loMarkets
        If loMarket.SettlementTime.Ticks > 0 Then
          loBinaryWriter.Write(loMarket.SettlementTradeDate.Ticks)
        End If
      Next loMarket
    End If
    ' Open interest trade dates use the same >= 0 tests as the times in the version 1 section, so
    ' the parser expects the same entries.
    If (Include And SnapshotInclude.OpenInterest) > 0 Then
      For Each loMarket As Market In loMarkets
        If loMarket.OpenInterest >= 0 Then
          loBinaryWriter.Write(loMarket.OpenInterestTradeDate.Ticks)
        End If
        If loMarket.PrevOpenInterest >= 0 Then
          loBinaryWriter.Write(loMarket.PrevOpenInterestTradeDate.Ticks)
        End If
      Next loMarket
    End If

    ' V7
    If (Include And (SnapshotInclude.BestBidOffer Or SnapshotInclude.BestBidOfferTime)) > 0 Then
      ' Version 7 block: full prices written with WritePrice, guarded by the same volume and
      ' settlement tests as the tick values earlier.
      For Each loMarket As Market In loMarkets
        If loMarket.BestBidVolume > 0 Then
          WritePrice(loBinaryWriter, loMarket.BestBidPrice)
        End If
        If loMarket.BestOfferVolume > 0 Then
          WritePrice(loBinaryWriter, loMarket.BestOfferPrice)
        End If
      Next loMarket
    End If
    If (Include And (SnapshotInclude.LastTradeSummary Or SnapshotInclude.LastTradeSummaryTime)) > 0 Then
      For Each loMarket As Market In loMarkets
        If loMarket.LastTradeVolume > 0 Then
          WritePrice(loBinaryWriter, loMarket.LastTradePrice)
        End If
      Next loMarket
    End If
    If (Include And (SnapshotInclude.Settlement Or SnapshotInclude.SettlementTime)) > 0 Then
      For Each loMarket As Market In loMarkets
        If loMarket.SettlementTime.Ticks > 0 Then
          WritePrice(loBinaryWriter, loMarket.SettlementPrice)
        End If
      Next loMarket
    End If

    ' Returns only the payload bytes; the writer is not flushed or closed before ToArray, so it
    ' relies on the writer passing each Write straight to the stream.
    Return loMemoryStream.ToArray()
  End Function

#End Region

#Region " ParseMessageBytes "

  ''' <summary>
  ''' Reads the version 1 layout unconditionally, then reads each later block only if MessageVersion
  ''' is above that block's number. Values from newer blocks keep their current values when the
  ''' sender used an older version.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMemoryStream As New IO.MemoryStream(pbData)
    Dim loBinaryReader As New BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

    RequestID = ReadShortString(loBinaryReader)
    ExchangeID = ReadShortString(loBinaryReader)
    ContractID = ReadShortString(loBinaryReader)
    ExpiryDate = loBinaryReader.ReadInt32
    StrategyType = ReadInt(loBinaryReader, IntSize.Byte)
    ' The flags read here control every later section, so a wrong value puts all the following
    ' reads out of step.
    Include = CType(loBinaryReader.ReadInt32, SnapshotInclude)
    Result = CType(loBinaryReader.ReadInt32, SnapshotResult)

    ' Replaces any existing markets with those in the payload. Dictionary.Add throws if two
    ' markets share a MarketID.
    Markets = New Dictionary(Of String, Market)
    Dim lMarketCount As Int32 = loBinaryReader.ReadInt32
    Dim loMarkets As New Generic.List(Of Market)
    ' If the count is zero or negative, this loop and every later market loop do nothing.
    For lIndex = 0 To lMarketCount - 1
      Dim loMarket As New Market
      loMarket.MarketID = ReadShortString(loBinaryReader)
      ' loMarkets keeps the wire order so the sections below can be assigned by index; dictionary
      ' order is not relied on for this.
      Markets.Add(loMarket.MarketID, loMarket)
      loMarkets.Add(loMarket)
    Next lIndex

    If (Include And (SnapshotInclude.BestBidOffer Or SnapshotInclude.BestBidOfferTime)) > 0 Then
      For lIndex = 0 To lMarketCount - 1
        With loMarkets(lIndex)
          .BestBidVolume = loBinaryReader.ReadInt32
          ' The volume just read decides whether a ticks value follows; when it does not,
          ' BestBidTicks keeps its default of zero.
          If .BestBidVolume > 0 Then
            .BestBidTicks = loBinaryReader.ReadInt32
          End If
          .BestOfferVolume = loBinaryReader.ReadInt32
          If .BestOfferVolume > 0 Then
            .BestOfferTicks = loBinaryReader.ReadInt32
          End If
        End With
      Next lIndex
    End If

    If (Include And (SnapshotInclude.LastTradeSummary Or SnapshotInclude.LastTradeSummaryTime)) > 0 Then
      For lIndex = 0 To lMarketCount - 1
        With loMarkets(lIndex)
          .LastTradeVolume = loBinaryReader.ReadInt32
          If .LastTradeVolume > 0 Then
            .LastTradeTicks = loBinaryReader.ReadInt32
          End If
        End With
      Next lIndex
    End If

    If (Include And SnapshotInclude.TotalTradedVolume) > 0 Then
      For lIndex = 0 To lMarketCount - 1
        With loMarkets(lIndex)
          .TotalTradedVolume = loBinaryReader.ReadInt32
        End With
      Next lIndex
    End If

    If (Include And (SnapshotInclude.Settlement Or SnapshotInclude.SettlementTime)) > 0 Then
      For lIndex = 0 To lMarketCount - 1
        With loMarkets(lIndex)
          ' Ticks are turned straight into a Date. The later settlement reads depend on whether
          ' these ticks are greater than zero.
          .SettlementTime = New Date(loBinaryReader.ReadInt64)
          If .SettlementTime.Ticks > 0 Then
            .SettlementTicks = loBinaryReader.ReadInt32
          End If
        End With
      Next lIndex
    End If

    If (Include And SnapshotInclude.OpenInterest) > 0 Then
      For lIndex = 0 To lMarketCount - 1
        With loMarkets(lIndex)
          .OpenInterest = loBinaryReader.ReadInt32
          ' Uses the same >= 0 test as the writer, so a negative open interest means no time
          ' follows.
          If .OpenInterest >= 0 Then
            .OpenInterestTime = New Date(loBinaryReader.ReadInt64)
          End If
          .PrevOpenInterest = loBinaryReader.ReadInt32
          If .PrevOpenInterest >= 0 Then
            .PrevOpenInterestTime = New Date(loBinaryReader.ReadInt64)
          End If
        End With
      Next lIndex
    End If

    ' Version 1 senders have no Group or Delayed fields, so both are set to empty and False.
    If Me.MessageVersion > 1 Then
      Group = ReadShortString(loBinaryReader)
    Else
      Group = ""
    End If

    If Me.MessageVersion > 2 Then
      Delayed = ReadBoolean(loBinaryReader)
    Else
      Delayed = False
    End If

    ' Version 4 adds quote times, only when the best bid or offer section is present, and then
    ' always adds the one-byte mode.
    If Me.MessageVersion > 3 Then
      If (Include And (SnapshotInclude.BestBidOffer Or SnapshotInclude.BestBidOfferTime)) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            .Time = New Date(loBinaryReader.ReadInt64)
          End With
        Next lIndex
      End If
      Mode = CType(ReadInt(loBinaryReader, IntSize.Byte), MarketMode)
    End If

    ' Version 5 adds the trade count under the same flag as total traded volume.
    If Me.MessageVersion > 4 Then
      If (Include And SnapshotInclude.TotalTradedVolume) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            .TotalTradeCount = loBinaryReader.ReadInt32
          End With
        Next lIndex
      End If
    End If

    ' Version 6 reads trade dates only for the entries the writer wrote, using values already
    ' parsed in the version 1 section.
    If Me.MessageVersion > 5 Then
      If (Include And (SnapshotInclude.Settlement Or SnapshotInclude.SettlementTime)) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            If .SettlementTime.Ticks > 0 Then
              .SettlementTradeDate = New Date(loBinaryReader.ReadInt64)
            End If
          End With
        Next lIndex
      End If
      If (Include And SnapshotInclude.OpenInterest) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            If .OpenInterest >= 0 Then
              .OpenInterestTradeDate = New Date(loBinaryReader.ReadInt64)
            End If
            If .PrevOpenInterest >= 0 Then
              .PrevOpenInterestTradeDate = New Date(loBinaryReader.ReadInt64)
            End If
          End With
        Next lIndex
      End If
    End If

    ' Version 7 payloads carry full prices. Older ones carry only ticks, so the Else branch builds
    ' each Price from its ticks, and either way the Price fields are filled.
    If Me.MessageVersion > 6 Then
      If (Include And (SnapshotInclude.BestBidOffer Or SnapshotInclude.BestBidOfferTime)) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            If .BestBidVolume > 0 Then
              .BestBidPrice = ReadPrice(loBinaryReader)
            End If
            If .BestOfferVolume > 0 Then
              .BestOfferPrice = ReadPrice(loBinaryReader)
            End If
          End With
        Next lIndex
      End If
      If (Include And (SnapshotInclude.LastTradeSummary Or SnapshotInclude.LastTradeSummaryTime)) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            If .LastTradeVolume > 0 Then
              .LastTradePrice = ReadPrice(loBinaryReader)
            End If
          End With
        Next lIndex
      End If
      If (Include And (SnapshotInclude.Settlement Or SnapshotInclude.SettlementTime)) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            If .SettlementTime.Ticks > 0 Then
              .SettlementPrice = ReadPrice(loBinaryReader)
            End If
          End With
        Next lIndex
      End If
    Else
      If (Include And (SnapshotInclude.BestBidOffer Or SnapshotInclude.BestBidOfferTime)) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            If .BestBidVolume > 0 Then
              ' For example, with BestBidVolume 3 and BestBidTicks 1250 the price becomes New
              ' Price(1250). With volume 0 the price stays Nothing.
              .BestBidPrice = New Price(.BestBidTicks)
            End If
            If .BestOfferVolume > 0 Then
              .BestOfferPrice = New Price(.BestOfferTicks)
            End If
          End With
        Next lIndex
      End If
      If (Include And (SnapshotInclude.LastTradeSummary Or SnapshotInclude.LastTradeSummaryTime)) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            If .LastTradeVolume > 0 Then
              .LastTradePrice = New Price(.LastTradeTicks)
            End If
          End With
        Next lIndex
      End If
      If (Include And (SnapshotInclude.Settlement Or SnapshotInclude.SettlementTime)) > 0 Then
        For lIndex = 0 To lMarketCount - 1
          With loMarkets(lIndex)
            If .SettlementTime.Ticks > 0 Then
              .SettlementPrice = New Price(.SettlementTicks)
            End If
          End With
        Next lIndex
      End If
    End If

  End Sub

#End Region

#Region " BuildMessageXML "

  ''' <summary>
  ''' Builds a readable XML copy with the header attributes and one Market element per market.
  ''' Unlike the binary form, it writes every field of an included section whatever the volume,
  ''' including Nothing prices.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String

    Dim loMessage As New Xml.XmlDocument
    ' The root element is named after the message type, and only the root's outer XML is returned.
    Dim loRoot As Xml.XmlNode = loMessage.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loMessage.AppendChild(loRoot)

    Messages.XMLUtil.SaveAttribute(loRoot, "RequestID", RequestID)
    Messages.XMLUtil.SaveAttribute(loRoot, "ExchangeID", ExchangeID)
    Messages.XMLUtil.SaveAttribute(loRoot, "ContractID", ContractID)
    Messages.XMLUtil.SaveAttribute(loRoot, "Group", Group)
    Messages.XMLUtil.SaveAttribute(loRoot, "Delayed", Delayed)
    Messages.XMLUtil.SaveAttribute(loRoot, "ExpiryDate", ExpiryDate)
    Messages.XMLUtil.SaveAttribute(loRoot, "StrategyType", StrategyType)
    Messages.XMLUtil.SaveAttribute(loRoot, "Include", Include.ToString)
    Messages.XMLUtil.SaveAttribute(loRoot, "Result", Result.ToString)
    Messages.XMLUtil.SaveAttribute(loRoot, "Mode", Mode.ToString)

    ' Walks the dictionary directly, so the element order follows enumeration order.
    For Each loMarket As Market In Markets.Values
      Dim loMarketX As Xml.XmlNode = loMessage.CreateNode(Xml.XmlNodeType.Element, "Market", "")
      loRoot.AppendChild(loMarketX)
      Messages.XMLUtil.SaveAttribute(loMarketX, "MarketID", loMarket.MarketID)

      ' Time is written in this section because the binary format sends it only when the best bid
      ' or offer flags are set.
      If (Include And (SnapshotInclude.BestBidOffer Or SnapshotInclude.BestBidOfferTime)) > 0 Then
        Messages.XMLUtil.SaveAttribute(loMarketX, "Time", loMarket.Time)
        Messages.XMLUtil.SaveAttribute(loMarketX, "BestBidTicks", loMarket.BestBidTicks)
        Messages.XMLUtil.SaveAttribute(loMarketX, "BestBidPrice", loMarket.BestBidPrice)
        Messages.XMLUtil.SaveAttribute(loMarketX, "BestBidVolume", loMarket.BestBidVolume)
        Messages.XMLUtil.SaveAttribute(loMarketX, "BestOfferTicks", loMarket.BestOfferTicks)
        Messages.XMLUtil.SaveAttribute(loMarketX, "BestOfferPrice", loMarket.BestOfferPrice)
        Messages.XMLUtil.SaveAttribute(loMarketX, "BestOfferVolume", loMarket.BestOfferVolume)
      End If

      If (Include And (SnapshotInclude.LastTradeSummary Or SnapshotInclude.LastTradeSummaryTime)) > 0 Then
        Messages.XMLUtil.SaveAttribute(loMarketX, "LastTradeTicks", loMarket.LastTradeTicks)
        Messages.XMLUtil.SaveAttribute(loMarketX, "LastTradePrice", loMarket.LastTradePrice)
        Messages.XMLUtil.SaveAttribute(loMarketX, "LastTradeVolume", loMarket.LastTradeVolume)
      End If

      If (Include And SnapshotInclude.TotalTradedVolume) > 0 Then
        Messages.XMLUtil.SaveAttribute(loMarketX, "TotalTradedVolume", loMarket.TotalTradedVolume)
        Messages.XMLUtil.SaveAttribute(loMarketX, "TotalTradeCount", loMarket.TotalTradeCount)
      End If

      If (Include And (SnapshotInclude.Settlement Or SnapshotInclude.SettlementTime)) > 0 Then
        Messages.XMLUtil.SaveAttribute(loMarketX, "SettlementTicks", loMarket.SettlementTicks)
        Messages.XMLUtil.SaveAttribute(loMarketX, "SettlementPrice", loMarket.SettlementPrice)
        Messages.XMLUtil.SaveAttribute(loMarketX, "SettlementTime", loMarket.SettlementTime)
        Messages.XMLUtil.SaveAttribute(loMarketX, "SettlementTradeDate", loMarket.SettlementTradeDate)
      End If

      If (Include And SnapshotInclude.OpenInterest) > 0 Then
        Messages.XMLUtil.SaveAttribute(loMarketX, "OpenInterest", loMarket.OpenInterest)
        Messages.XMLUtil.SaveAttribute(loMarketX, "OpenInterestTime", loMarket.OpenInterestTime)
        Messages.XMLUtil.SaveAttribute(loMarketX, "OpenInterestTradeDate", loMarket.OpenInterestTradeDate)
        Messages.XMLUtil.SaveAttribute(loMarketX, "PrevOpenInterest", loMarket.PrevOpenInterest)
        Messages.XMLUtil.SaveAttribute(loMarketX, "PrevOpenInterestTime", loMarket.PrevOpenInterestTime)
        Messages.XMLUtil.SaveAttribute(loMarketX, "PrevOpenInterestTradeDate", loMarket.PrevOpenInterestTradeDate)
      End If

    Next loMarket

    ' Returns the XML text of the root element only, without an XML declaration.
    Return loRoot.OuterXml
  End Function

#End Region

#Region " Class Market "

  ''' <summary>
  ''' Holds one market's values. Fields belonging to a section missing from Include keep their
  ''' defaults.
  ''' </summary>
  Public Class Market
    Public MarketID As String
    Public Time As DateTime
    Public BestBidTicks As Int32
    ''' <summary>
    ''' The Price fields are Nothing when the matching volume is zero or the settlement time has no
    ''' ticks, because neither build nor parse fills them then.
    ''' </summary>
    Public BestBidPrice As Price?
    Public BestBidVolume As Int32
    Public BestOfferTicks As Int32
    Public BestOfferPrice As Price?
    Public BestOfferVolume As Int32
    Public LastTradeTicks As Int32
    Public LastTradePrice As Price?
    Public LastTradeVolume As Int32
    Public TotalTradedVolume As Int32
    Public TotalTradeCount As Int32
    Public SettlementTicks As Int32
    Public SettlementPrice As Price?
    Public SettlementTime As DateTime
    Public SettlementTradeDate As DateTime
    ''' <summary>
    ''' Negative values mean no open interest. In that case the matching time and trade date are not
    ''' sent and keep their defaults.
    ''' </summary>
    Public OpenInterest As Int32
    Public OpenInterestTime As DateTime
    Public OpenInterestTradeDate As DateTime
    Public PrevOpenInterest As Int32
    Public PrevOpenInterestTime As DateTime
    Public PrevOpenInterestTradeDate As DateTime
  End Class

#End Region

End Class
