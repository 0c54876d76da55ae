' Encodes, decodes and renders as XML a full market depth update. The update holds bid, offer,
' implied bid and implied offer ladders, last trade and spread trade figures, and market mode and
' flags. This state lives in three nested holders (DepthData, TradeData, ModeData) kept in private
' fields; the constructors fill them and the Get/Set methods hand them out by reference.
' BuildMessageBytesImp writes each tick value as an offset from the spread trade ticks, divided by
' Numerator, at integer widths chosen by GetMaxIntSize and recorded in the header.
' ParseMessageBytes reverses this, reading later fields only when MessageVersion is high enough,
' so the writer and the reader must keep the same field order.
Imports System.IO
Imports System.Xml

''' <summary>
''' This message is sent to notify clients subscribing to full market depth
''' about changes in full depth, market trades and market state. This message can
''' be obtained by calling LiveClient.SubscribeToDepthMarket.
''' </summary>
''' <remarks>This message is not used in LiveClient 4.7.14+</remarks>
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgMarketDepth2

  Inherits MsgMarketBase

  ''' <summary>
  ''' Version stamped on messages built here; ParseMessageBytes reads every optional block when
  ''' MessageVersion is above 8, so this value and the highest version check must move together.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 9

  ''' <summary>
  ''' The numerator of the ticks size for the market. See Instrument.Numerator.
  ''' </summary>
  Public Numerator As Int32
  ''' <summary>
  ''' The number of depth levels in the message.
  ''' </summary>
  Public DepthLevels As DepthLevels
  ''' <summary>
  ''' Serialised as one byte; BuildMessageBytesImp writes a value of 255 as 10 instead.
  ''' </summary>
  Private menChangeLevel As DepthLevels
  ''' <summary>
  ''' Serialised as one byte ahead of the change level and restored by ParseMessageBytes.
  ''' </summary>
  Private menChangeBuffer As DepthBuffer

  ''' <summary>
  ''' Empty message with fresh holders so GetDepth, GetTrade and GetMode never return Nothing;
  ''' ChangeLevel, ChangeBuffer, Numerator and DepthLevels stay at their defaults.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.MarketDepth2, MessageCategory.Depth, mciMessageVersion)
    moDepth = New DepthData
    moTrade = New TradeData
    moMode = New ModeData
  End Sub

  ''' <summary>
  ''' Builds from received bytes, passing both the version they were written at and the current
  ''' version to the base constructor; the holders are not created here, because ParseMessageBytes
  ''' replaces them all when it decodes.
  ''' </summary>
  Public Sub New(piMessageVersion As Int16, pbData As Byte())
    MyBase.New(MessageType.MarketDepth2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Create the message specifying the market ident, numerator and depth levels
  ''' for the snapshot.
  ''' </summary>
  Public Sub New(piMarketIdent As Int32, piNumerator As Int32, penDepthLevels As DepthLevels)
    MyBase.New(MessageType.MarketDepth2, MessageCategory.Depth, mciMessageVersion)
    Me.MarketIdent = piMarketIdent
    Me.Numerator = piNumerator
    moDepth = New DepthData
    moTrade = New TradeData
    moMode = New ModeData
    Me.DepthLevels = penDepthLevels
    ' Start with a change level of 0 so a snapshot carries no inherited change level.
    menChangeLevel = CType(0, DepthLevels)
  End Sub

  ''' <summary>
  ''' Builds a trimmed copy of another message for a different market ident: depth and implied lists
  ''' are copied line by line, up to penDepthLevels each. Trade and mode are copied into new
  ''' holders, so later edits to either message do not reach the other.
  ''' </summary>
  Public Sub New(piMarketIdent As Integer, penDepthLevels As DepthLevels, poMessage As MsgMarketDepth2)

    MyBase.New(MessageType.MarketDepth2, MessageCategory.Depth, mciMessageVersion)
    Me.MarketID = poMessage.MarketID
    Me.MarketIdent = piMarketIdent
    Me.Numerator = poMessage.Numerator
    Me.Time = poMessage.Time
    Me.Delayed = poMessage.Delayed
    Me.DepthLevels = penDepthLevels
    Me.menChangeLevel = poMessage.ChangeLevel
    Me.menChangeBuffer = poMessage.ChangeBuffer
    ' DepthAndImplied sets both Copy flags, so real and implied ladders are all trimmed to the
    ' same level count.
    Me.moDepth = poMessage.GetDepth.Copy(IncludeInCopy.DepthAndImplied, penDepthLevels)
    Me.moTrade = poMessage.GetTrade.Copy
    Me.moMode = poMessage.GetMode.Copy

  End Sub

  ''' <summary>
  ''' Builds a placeholder depth message from a subscription reject, carrying over identity, time,
  ''' mode and Delayed with empty ladders. Numerator is 1, so offsets written later are raw tick
  ''' differences.
  ''' </summary>
  Public Sub New(poReject As MsgMarketDepthSubscribeReject)
    MyBase.New(MessageType.MarketDepth2, MessageCategory.Depth, mciMessageVersion)
    Me.MarketIdent = poReject.MarketIdent
    Me.MarketID = poReject.MarketID
    Me.Numerator = 1
    moDepth = New DepthData
    moTrade = New TradeData
    moMode = New ModeData
    ' These fixed depth level, change level and change buffer values are what the reject path
    ' always emits; BuildMessageBytesImp writes the 255 change level as 10.
    Me.DepthLevels = CType(255, DepthLevels)
    Me.menChangeLevel = CType(1, DepthLevels)
    Me.menChangeBuffer = CType(3, DepthBuffer)
    Me.Time = poReject.Time
    moMode.Mode = poReject.Mode
    Me.Delayed = poReject.Delayed
  End Sub

  ''' <summary>
  ''' Properties the method defaults.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
  End Sub

  ''' <summary>
  ''' Build the data for the message.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    ' Serialises with the message's own depth levels, change level, change buffer and Delayed;
    ' ToMessage calls the same implementation with other values.
    Dim pabytData As Byte()
    pabytData = BuildMessageBytesImp(DepthLevels, ChangeLevel, ChangeBuffer, Delayed)
    Return pabytData
  End Function

  ''' <summary>
  ''' Writes the wire form. First, the source ladders are converted into offset lines in local write
  ''' holders while the integer widths are widened. Next come the header, the spread and regular
  ''' trade, the implied head lines, the ladders, then versioned trailing blocks (order counts,
  ''' Delayed, flags, trade count, prices). ParseMessageBytes reads in exactly this order; adding a
  ''' field means appending it at the end and raising mciMessageVersion.
  ''' </summary>
  Private Function BuildMessageBytesImp(penDepthLevels As DepthLevels, penChangeLevel As DepthLevels, penChangeBuffer As DepthBuffer, pbDelayed As Boolean) As Byte()

    Dim pabytData As Byte()
    Dim poMemoryStream As MemoryStream
    Dim poBinaryWriter As BinaryWriter
    Dim poDepth As DepthData
    Dim poTrade As TradeData
    Dim poMode As ModeData
    Dim pdtTime As Date
    Dim poWriteDepth As DepthData
    Dim poWriteTrade As TradeData
    Dim penTimeIntSize As IntSize
    Dim penVolumeIntSize As IntSize
    Dim penNumOfOrdersIntSize As IntSize
    Dim piImpliedCount As Int32
    Dim piInitialSpreadTicks As Int32
    Dim pbGenerateRegularTrade As Boolean
    Dim pdDiffTicks As Decimal
    Dim piTicks As Int32
    Dim piVolume As Int32
    Dim piNumOfOrders As Int32
    Dim poDepthLine As DepthLine

    Try

      poMemoryStream = New MemoryStream
      poBinaryWriter = New BinaryWriter(poMemoryStream, System.Text.Encoding.UTF8)

      ' Locals alias the live holders, so the loops below read the message's current state and
      ' never modify it.
      poDepth = moDepth
      poTrade = moTrade
      poMode = moMode
      pdtTime = Me.Time
      ' Fresh holders receive the offset form of each line, so the message's own ticks are never
      ' overwritten during serialisation.
      poWriteDepth = New DepthData
      poWriteTrade = New TradeData

      ' Widths start at one byte and can only grow as each value is passed to GetMaxIntSize with
      ' the width found so far. Despite its name, penTimeIntSize is the width used for every tick
      ' offset.
      penTimeIntSize = IntSize.Byte
      penVolumeIntSize = IntSize.Byte
      penNumOfOrdersIntSize = IntSize.Byte
      piImpliedCount = 0

      ' First do any trade processing
      piInitialSpreadTicks = poTrade.LastTradeSpdTicks
      ' Spread trade ticks are the base for every other tick value; they are written in full as an
      ' Int32, while all other ticks are sent as (ticks - base) / Numerator.
      poWriteTrade.LastTradeSpdTicks = poTrade.LastTradeSpdTicks
      poWriteTrade.LastTradeSpdTotalVolume = poTrade.LastTradeSpdTotalVolume
      penVolumeIntSize = GetMaxIntSize(poWriteTrade.LastTradeSpdTotalVolume, penVolumeIntSize)
      poWriteTrade.LastTradeSpdVolume = poTrade.LastTradeSpdVolume
      penVolumeIntSize = GetMaxIntSize(poWriteTrade.LastTradeSpdVolume, penVolumeIntSize)

      ' When the regular trade matches the spread trade in ticks, price and both volumes, only a
      ' false flag is written. The reader then copies the spread values into the regular trade
      ' fields.
      If (poTrade.LastTradeTicks = poTrade.LastTradeSpdTicks) AndAlso _
         (poTrade.LastTradePrice = poTrade.LastTradeSpdPrice) AndAlso _
         (poTrade.LastTradeTotalVolume = poTrade.LastTradeSpdTotalVolume) AndAlso _
         (poTrade.LastTradeVolume = poTrade.LastTradeSpdVolume) Then
        pbGenerateRegularTrade = False
      Else
        pbGenerateRegularTrade = True
        ' Example: spread ticks 1000, last trade ticks 1025, Numerator 5 gives an offset of 5; the
        ' reader restores 1000 + 5 * 5 = 1025. A difference that is not a multiple of Numerator is
        ' rounded by the Int32 conversion, so the parsed ticks differ from the original.
        pdDiffTicks = CType(poTrade.LastTradeTicks - piInitialSpreadTicks, Decimal) / Numerator
        ' Offsets outside the Int32 range are not converted; the write trade keeps its default
        ' ticks and volumes while the flag still says a regular trade follows.
        If pdDiffTicks <= Int32.MaxValue AndAlso pdDiffTicks >= Int32.MinValue Then
          poWriteTrade.LastTradeTicks = Convert.ToInt32(pdDiffTicks)
          penTimeIntSize = GetMaxIntSize(poWriteTrade.LastTradeTicks, penTimeIntSize)
          poWriteTrade.LastTradeTotalVolume = poTrade.LastTradeTotalVolume
          penVolumeIntSize = GetMaxIntSize(poWriteTrade.LastTradeTotalVolume, penVolumeIntSize)
          poWriteTrade.LastTradeVolume = poTrade.LastTradeVolume
          penVolumeIntSize = GetMaxIntSize(poWriteTrade.LastTradeVolume, penVolumeIntSize)
        End If
      End If
      ' These four values are copied straight across because they are written unscaled or as
      ' single bytes.
      poWriteTrade.TotalTradedVolume = poTrade.TotalTradedVolume
      poWriteTrade.TotalTradeCount = poTrade.TotalTradeCount
      poWriteTrade.DueToSpread = poTrade.DueToSpread
      poWriteTrade.AtBidOrOffer = poTrade.AtBidOrOffer

      ' Add bids

      For i As Int32 = 0 To Math.Min(poDepth.Bids.Count, Convert.ToInt32(penDepthLevels)) - 1
        ' Each ladder is capped at penDepthLevels lines. A line whose offset falls outside Int32
        ' is dropped, so the count written later can be smaller than the cap.
        poDepthLine = poDepth.Bids(i)
        pdDiffTicks = CType(poDepthLine.Ticks - piInitialSpreadTicks, Decimal) / Numerator
        If pdDiffTicks <= Int32.MaxValue AndAlso pdDiffTicks >= Int32.MinValue Then
          piTicks = Convert.ToInt32(pdDiffTicks)
          penTimeIntSize = GetMaxIntSize(piTicks, penTimeIntSize)
          piVolume = poDepthLine.Volume
          penVolumeIntSize = GetMaxIntSize(piVolume, penVolumeIntSize)
          piNumOfOrders = poDepthLine.NumOfOrders
          penNumOfOrdersIntSize = GetMaxIntSize(piNumOfOrders, penNumOfOrdersIntSize)

          ' Price is left as Nothing in the write line; prices are written later, in their own
          ' block, straight from the source lists.
          poWriteDepth.Bids.Add(New DepthLine(piTicks, Nothing, piVolume, piNumOfOrders))
        End If
      Next

      ' Add offers

      For i As Int32 = 0 To Math.Min(poDepth.Offers.Count, Convert.ToInt32(penDepthLevels)) - 1
        poDepthLine = poDepth.Offers(i)
        pdDiffTicks = CType(poDepthLine.Ticks - piInitialSpreadTicks, Decimal) / Numerator
        If pdDiffTicks <= Int32.MaxValue AndAlso pdDiffTicks >= Int32.MinValue Then
          piTicks = CType(pdDiffTicks, Int32)
          penTimeIntSize = GetMaxIntSize(piTicks, penTimeIntSize)
          piVolume = poDepthLine.Volume
          penVolumeIntSize = GetMaxIntSize(piVolume, penVolumeIntSize)
          piNumOfOrders = poDepthLine.NumOfOrders
          penNumOfOrdersIntSize = GetMaxIntSize(piNumOfOrders, penNumOfOrdersIntSize)
          poWriteDepth.Offers.Add(New DepthLine(piTicks, Nothing, piVolume, piNumOfOrders))
        End If
      Next

      ' Add implied bids

      For i As Int32 = 0 To Math.Min(poDepth.ImpliedBids.Count, Convert.ToInt32(penDepthLevels)) - 1
        poDepthLine = poDepth.ImpliedBids(i)
        pdDiffTicks = CType(poDepthLine.Ticks - piInitialSpreadTicks, Decimal) / Numerator
        If pdDiffTicks <= Int32.MaxValue AndAlso pdDiffTicks >= Int32.MinValue Then
          ' piImpliedCount works as a bit set: 1 means at least one implied bid was kept, 2 means
          ' an implied offer, 3 means both. It decides which head lines are written after the
          ' regular trade.
          piImpliedCount = 1
          piTicks = CType(pdDiffTicks, Int32)
          penTimeIntSize = GetMaxIntSize(piTicks, penTimeIntSize)
          piVolume = poDepthLine.Volume
          penVolumeIntSize = GetMaxIntSize(piVolume, penVolumeIntSize)
          piNumOfOrders = poDepthLine.NumOfOrders
          penNumOfOrdersIntSize = GetMaxIntSize(piNumOfOrders, penNumOfOrdersIntSize)
          poWriteDepth.ImpliedBids.Add(New DepthLine(piTicks, Nothing, piVolume, piNumOfOrders))
        End If
      Next

      ' Add implied offers

      For i As Int32 = 0 To Math.Min(poDepth.ImpliedOffers.Count, Convert.ToInt32(penDepthLevels)) - 1
        poDepthLine = poDepth.ImpliedOffers(i)
        pdDiffTicks = CType(poDepthLine.Ticks - piInitialSpreadTicks, Decimal) / Numerator
        If pdDiffTicks <= Int32.MaxValue AndAlso pdDiffTicks >= Int32.MinValue Then
          ' Adding the offer bit to whatever the bid loop set: 1 becomes 3 and 0 becomes 2; a
          ' value already 2 or 3 is left unchanged.
          If piImpliedCount = 1 Then
            piImpliedCount = 3
          ElseIf piImpliedCount = 0 Then
            piImpliedCount = 2
          End If
          piTicks = CType(pdDiffTicks, Int32)
          penTimeIntSize = GetMaxIntSize(piTicks, penTimeIntSize)
          piVolume = poDepthLine.Volume
          penVolumeIntSize = GetMaxIntSize(piVolume, penVolumeIntSize)
          piNumOfOrders = poDepthLine.NumOfOrders
          penNumOfOrdersIntSize = GetMaxIntSize(piNumOfOrders, penNumOfOrdersIntSize)
          poWriteDepth.ImpliedOffers.Add(New DepthLine(piTicks, Nothing, piVolume, piNumOfOrders))
        End If
      Next

      ' Header: market ident and Numerator as Int32, then the tick and volume width codes and the
      ' mode as single bytes, so the reader can decode every sized field that follows.
      poBinaryWriter.Write(Me.MarketIdent)
      poBinaryWriter.Write(Me.Numerator)

      WriteInt(poBinaryWriter, penTimeIntSize, IntSize.Byte)

      WriteInt(poBinaryWriter, penVolumeIntSize, IntSize.Byte)
      WriteInt(poBinaryWriter, poMode.Mode, IntSize.Byte)
      ' Time travels as its raw Int64 tick count; the reader rebuilds it with New Date(ticks),
      ' which does not carry a DateTimeKind.
      poBinaryWriter.Write(pdtTime.Ticks)
      poBinaryWriter.Write(poWriteTrade.TotalTradedVolume)
      ' An Int64 slot that ParseMessageBytes reads and discards; it must stay here to keep the
      ' later offsets aligned.
      poBinaryWriter.Write(CLng(-2))
      WriteInt(poBinaryWriter, penChangeBuffer, IntSize.Byte)
      ' A change level of 255 is sent as 10, so a parsed message never reports 255 as its
      ' ChangeLevel.
      If Not penChangeLevel = CType(255, DepthLevels) Then
        WriteInt(poBinaryWriter, penChangeLevel, IntSize.Byte)
      Else
        WriteInt(poBinaryWriter, 10, IntSize.Byte)
      End If
      ' The spread trade ticks are the base the reader adds every offset to, so they are written
      ' unscaled.
      poBinaryWriter.Write(poWriteTrade.LastTradeSpdTicks)
      WriteInt(poBinaryWriter, poWriteTrade.LastTradeSpdTotalVolume, penVolumeIntSize)
      WriteInt(poBinaryWriter, poWriteTrade.LastTradeSpdVolume, penVolumeIntSize)
      WriteBoolean(poBinaryWriter, pbGenerateRegularTrade)
      If pbGenerateRegularTrade Then
        WriteInt(poBinaryWriter, poWriteTrade.LastTradeTicks, penTimeIntSize)
        WriteInt(poBinaryWriter, poWriteTrade.LastTradeTotalVolume, penVolumeIntSize)
        WriteInt(poBinaryWriter, poWriteTrade.LastTradeVolume, penVolumeIntSize)
      End If
      ' The implied head lines (index 0 of each implied list) go out here, right after the trade,
      ' ahead of the regular ladders; which of them appear is decided by piImpliedCount.
      WriteInt(poBinaryWriter, piImpliedCount, IntSize.Byte)
      If piImpliedCount = 1 OrElse piImpliedCount = 3 Then
        poDepthLine = poWriteDepth.ImpliedBids(0)
        WriteInt(poBinaryWriter, poDepthLine.Ticks, penTimeIntSize)
        WriteInt(poBinaryWriter, poDepthLine.Volume, penVolumeIntSize)
      End If
      If piImpliedCount = 2 OrElse piImpliedCount = 3 Then
        poDepthLine = poWriteDepth.ImpliedOffers(0)
        WriteInt(poBinaryWriter, poDepthLine.Ticks, penTimeIntSize)
        WriteInt(poBinaryWriter, poDepthLine.Volume, penVolumeIntSize)
      End If

      ' Counts are single bytes, so more than 255 lines in a ladder would not fit.
      WriteInt(poBinaryWriter, poWriteDepth.Bids.Count, IntSize.Byte)
      For i As Int32 = 0 To poWriteDepth.Bids.Count - 1
        poDepthLine = poWriteDepth.Bids(i)
        WriteInt(poBinaryWriter, poDepthLine.Ticks, penTimeIntSize)
        WriteInt(poBinaryWriter, poDepthLine.Volume, penVolumeIntSize)
      Next
      WriteInt(poBinaryWriter, poWriteDepth.Offers.Count, IntSize.Byte)
      For i As Int32 = 0 To poWriteDepth.Offers.Count - 1
        poDepthLine = poWriteDepth.Offers(i)
        WriteInt(poBinaryWriter, poDepthLine.Ticks, penTimeIntSize)
        WriteInt(poBinaryWriter, poDepthLine.Volume, penVolumeIntSize)
      Next

      ' The implied counts include the head line already written above, which is why these loops
      ' start at index 1 while the reader's loops also skip index 0.
      WriteInt(poBinaryWriter, poWriteDepth.ImpliedBids.Count, IntSize.Byte)
      For i As Int32 = 1 To poWriteDepth.ImpliedBids.Count - 1        ' First implied bid has already been written as original spread data in test above
        poDepthLine = poWriteDepth.ImpliedBids(i)
        WriteInt(poBinaryWriter, poDepthLine.Ticks, penTimeIntSize)
        WriteInt(poBinaryWriter, poDepthLine.Volume, penVolumeIntSize)
      Next
      WriteInt(poBinaryWriter, poWriteDepth.ImpliedOffers.Count, IntSize.Byte)
      For i As Int32 = 1 To poWriteDepth.ImpliedOffers.Count - 1        ' First implied offer has already been written as original spread data in test above
        poDepthLine = poWriteDepth.ImpliedOffers(i)
        WriteInt(poBinaryWriter, poDepthLine.Ticks, penTimeIntSize)
        WriteInt(poBinaryWriter, poDepthLine.Volume, penVolumeIntSize)
      Next

      WriteBoolean(poBinaryWriter, poWriteTrade.DueToSpread)
      WriteInt(poBinaryWriter, poWriteTrade.AtBidOrOffer, IntSize.Byte)
      ' The text market identifier is sent only when MarketIdent is 0; for any other ident an
      ' empty short string keeps the field present.
      If MarketIdent = 0 Then
        WriteShortString(poBinaryWriter, Me.MarketID)
      Else
        WriteShortString(poBinaryWriter, "")
      End If
      ' Order counts follow in a separate block with their own width, in bids, offers, implied
      ' bids, implied offers order, matching the reader's version 5 block.
      WriteInt(poBinaryWriter, penNumOfOrdersIntSize, IntSize.Byte)

      For i As Int32 = 0 To poWriteDepth.Bids.Count - 1
        poDepthLine = poWriteDepth.Bids(i)
        WriteInt(poBinaryWriter, poDepthLine.NumOfOrders, penNumOfOrdersIntSize)
      Next
      For i As Int32 = 0 To poWriteDepth.Offers.Count - 1
        poDepthLine = poWriteDepth.Offers(i)
        WriteInt(poBinaryWriter, poDepthLine.NumOfOrders, penNumOfOrdersIntSize)
      Next
      For i As Int32 = 0 To poWriteDepth.ImpliedBids.Count - 1         ' Must match the code above where the order of output is defined.
        poDepthLine = poWriteDepth.ImpliedBids(i)
        WriteInt(poBinaryWriter, poDepthLine.NumOfOrders, penNumOfOrdersIntSize)
      Next
      For i As Int32 = 0 To poWriteDepth.ImpliedOffers.Count - 1         ' Must match the code above where the order of output is defined.
        poDepthLine = poWriteDepth.ImpliedOffers(i)
        WriteInt(poBinaryWriter, poDepthLine.NumOfOrders, penNumOfOrdersIntSize)
      Next

      ' Delayed, Flags as a full Int and TotalTradeCount are the version 6, 7 and 8 additions, in
      ' that order.
      WriteBoolean(poBinaryWriter, pbDelayed)

      WriteInt(poBinaryWriter, poMode.Flags, IntSize.Int)

      poBinaryWriter.Write(poWriteTrade.TotalTradeCount)

      ' Version 9 block: both trade prices, then one price per ladder line taken from the source
      ' lists up to the depth cap. Implied lines are included only when their volume is nonzero,
      ' the same test the reader applies to the volumes it parsed.
      WritePrice(poBinaryWriter, poTrade.LastTradePrice)
      WritePrice(poBinaryWriter, poTrade.LastTradeSpdPrice)
      For i As Int32 = 0 To Math.Min(poDepth.Bids.Count, Convert.ToInt32(penDepthLevels)) - 1
        WritePrice(poBinaryWriter, poDepth.Bids(i).Price)
      Next
      For i As Int32 = 0 To Math.Min(poDepth.Offers.Count, Convert.ToInt32(penDepthLevels)) - 1
        WritePrice(poBinaryWriter, poDepth.Offers(i).Price)
      Next
      For i As Int32 = 0 To Math.Min(poDepth.ImpliedBids.Count, Convert.ToInt32(penDepthLevels)) - 1
        With poDepth.ImpliedBids(i)
          If .Volume <> 0 Then
            WritePrice(poBinaryWriter, .Price)
          End If
        End With
      Next
      For i As Int32 = 0 To Math.Min(poDepth.ImpliedOffers.Count, Convert.ToInt32(penDepthLevels)) - 1
        If poDepth.ImpliedOffers(i).Volume <> 0 Then
          WritePrice(poBinaryWriter, poDepth.ImpliedOffers(i).Price)
        End If
      Next

      pabytData = poMemoryStream.ToArray

    Catch ex As Exception
      ' Before rethrowing, the message is rendered as XML and logged with the error under the
      ' Error category. A failure while rendering is caught on its own so that it cannot hide the
      ' original exception.
      Dim xml As String
      Try
        xml = Me.ToXML
      Catch exx As Exception
        xml = "Error generating xml: " & exx.ToString
      End Try
      Trace.WriteLine("MsgMarketDepth2::BuildMessageBytesImp [" & Me.MarketID & "] Error: " & vbCrLf & ex.ToString & vbCrLf & "XML: " & xml, "Error")
      Throw ex
    End Try

    Return pabytData

  End Function

  ''' <summary>
  ''' Parse the binary data for the message.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData As Byte())

    ' Decodes bytes written by BuildMessageBytesImp, possibly at an older version, into brand new
    ' holders. Tick values are rebuilt as base + offset * Numerator, and fields added in later
    ' versions get defaults when MessageVersion is too low. Field order here must mirror the
    ' writer exactly.
    Dim poMemoryStream As MemoryStream
    Dim poBinaryReader As BinaryReader
    Dim piTicks As Int32
    Dim piVolume As Int32
    Dim piBidCount As Int32
    Dim piOfferCount As Int32
    Dim i As Int32
    Dim penRegularTicksIntSize As IntSize
    Dim penVolumeIntSize As IntSize
    Dim piImpliedCount As Int32
    Dim piSpdTicks As Int32
    Dim pbHaveRegularTrade As Boolean
    Dim penNumOfOrdersIntSize As IntSize

    poMemoryStream = New MemoryStream(pbData)
    poBinaryReader = New BinaryReader(poMemoryStream, System.Text.Encoding.UTF8)

    ' New holders replace any previous state, so a parse never merges with old depth lines.
    moDepth = New DepthData
    moTrade = New TradeData
    moMode = New ModeData

    MarketIdent = poBinaryReader.ReadInt32
    Numerator = poBinaryReader.ReadInt32
    penRegularTicksIntSize = CType(ReadInt(poBinaryReader, IntSize.Byte), IntSize)
    penVolumeIntSize = CType(ReadInt(poBinaryReader, IntSize.Byte), IntSize)
    moMode.Mode = CType(ReadInt(poBinaryReader, IntSize.Byte), MarketMode)
    Time = New Date(poBinaryReader.ReadInt64)
    moTrade.TotalTradedVolume = poBinaryReader.ReadInt32
    ' Skips the Int64 slot the writer always fills.
    poBinaryReader.ReadInt64()
    menChangeBuffer = CType(ReadInt(poBinaryReader, IntSize.Byte), DepthBuffer)
    menChangeLevel = CType(ReadInt(poBinaryReader, IntSize.Byte), DepthLevels)
    piSpdTicks = poBinaryReader.ReadInt32
    moTrade.LastTradeSpdTicks = piSpdTicks
    moTrade.LastTradeSpdTotalVolume = ReadInt(poBinaryReader, penVolumeIntSize)
    moTrade.LastTradeSpdVolume = ReadInt(poBinaryReader, penVolumeIntSize)
    pbHaveRegularTrade = ReadBoolean(poBinaryReader)
    If pbHaveRegularTrade Then
      ' Example: base 1000, offset 5, Numerator 5 gives 1025 ticks, reversing the writer's
      ' division.
      moTrade.LastTradeTicks = piSpdTicks + ReadInt(poBinaryReader, penRegularTicksIntSize) * Numerator
      moTrade.LastTradeTotalVolume = ReadInt(poBinaryReader, penVolumeIntSize)
      moTrade.LastTradeVolume = ReadInt(poBinaryReader, penVolumeIntSize)
    Else
      moTrade.LastTradeTicks = moTrade.LastTradeSpdTicks
      moTrade.LastTradeTotalVolume = moTrade.LastTradeSpdTotalVolume
      moTrade.LastTradeVolume = moTrade.LastTradeSpdVolume
    End If

    ' The head implied lines come before the regular ladders. They are added first so they take
    ' index 0 of each implied list, and the remaining implied lines are appended after them.
    piImpliedCount = ReadInt(poBinaryReader, IntSize.Byte)
    If piImpliedCount = 1 OrElse piImpliedCount = 3 Then
      piTicks = piSpdTicks + ReadInt(poBinaryReader, penRegularTicksIntSize) * Numerator
      piVolume = ReadInt(poBinaryReader, penVolumeIntSize)
      moDepth.ImpliedBids.Add(New DepthLine(piTicks, Nothing, piVolume, 0))
    End If
    If piImpliedCount = 2 OrElse piImpliedCount = 3 Then
      piTicks = piSpdTicks + ReadInt(poBinaryReader, penRegularTicksIntSize) * Numerator
      piVolume = ReadInt(poBinaryReader, penVolumeIntSize)
      moDepth.ImpliedOffers.Add(New DepthLine(piTicks, Nothing, piVolume, 0))
    End If

    ' Order counts start at 0 and are filled in later from the version 5 block.
    piBidCount = ReadInt(poBinaryReader, IntSize.Byte)
    For i = 0 To piBidCount - 1
      piTicks = piSpdTicks + ReadInt(poBinaryReader, penRegularTicksIntSize) * Numerator
      piVolume = ReadInt(poBinaryReader, penVolumeIntSize)
      moDepth.Bids.Add(New DepthLine(piTicks, Nothing, piVolume, 0))
    Next

    piOfferCount = ReadInt(poBinaryReader, IntSize.Byte)
    For i = 0 To piOfferCount - 1
      piTicks = piSpdTicks + ReadInt(poBinaryReader, penRegularTicksIntSize) * Numerator
      piVolume = ReadInt(poBinaryReader, penVolumeIntSize)
      moDepth.Offers.Add(New DepthLine(piTicks, Nothing, piVolume, 0))
    Next

    Dim piImpliedBidCount As Int32 = 0
    Dim piImpliedOfferCount As Int32 = 0

    ' From version 2 the implied counts include the head line, so the loops start at 1; messages
    ' from version 1 carry only the head lines, and the implied counts stay 0.
    If MessageVersion > 1 Then
      piImpliedBidCount = ReadInt(poBinaryReader, IntSize.Byte)
      For i = 1 To piImpliedBidCount - 1        ' First implied bid has already been written in original spread, regular trade section above
        piTicks = piSpdTicks + ReadInt(poBinaryReader, penRegularTicksIntSize) * Numerator
        piVolume = ReadInt(poBinaryReader, penVolumeIntSize)
        moDepth.ImpliedBids.Add(New DepthLine(piTicks, Nothing, piVolume, 0))
      Next

      piImpliedOfferCount = ReadInt(poBinaryReader, IntSize.Byte)
      For i = 1 To piImpliedOfferCount - 1      ' First implied offer has already been written in original spread, regular trade section above
        piTicks = piSpdTicks + ReadInt(poBinaryReader, penRegularTicksIntSize) * Numerator
        piVolume = ReadInt(poBinaryReader, penVolumeIntSize)
        moDepth.ImpliedOffers.Add(New DepthLine(piTicks, Nothing, piVolume, 0))
      Next
    End If

    If MessageVersion > 2 Then
      moTrade.DueToSpread = ReadBoolean(poBinaryReader)
      moTrade.AtBidOrOffer = CType(ReadInt(poBinaryReader, IntSize.Byte), BuySell)
    End If

    ' From version 4 MarketID is always replaced by the transmitted string, which the writer fills
    ' only when MarketIdent is 0.
    If MessageVersion > 3 Then
      Me.MarketID = ReadShortString(poBinaryReader)
    End If

    ' The order counts are applied by index to lines already created above. They depend on the
    ' lists holding at least as many lines as the counts read, which holds when the writer and
    ' reader agree on the layout.
    If MessageVersion > 4 Then
      penNumOfOrdersIntSize = CType(ReadInt(poBinaryReader, IntSize.Byte), IntSize)
      For i = 0 To piBidCount - 1
        moDepth.Bids(i).NumOfOrders = ReadInt(poBinaryReader, penNumOfOrdersIntSize)
      Next
      For i = 0 To piOfferCount - 1
        moDepth.Offers(i).NumOfOrders = ReadInt(poBinaryReader, penNumOfOrdersIntSize)
      Next
      For i = 0 To piImpliedBidCount - 1
        moDepth.ImpliedBids(i).NumOfOrders = ReadInt(poBinaryReader, penNumOfOrdersIntSize)
      Next
      For i = 0 To piImpliedOfferCount - 1
        moDepth.ImpliedOffers(i).NumOfOrders = ReadInt(poBinaryReader, penNumOfOrdersIntSize)
      Next
    End If

    ' Older versions get defaults: Delayed False, Flags 0 and TotalTradeCount 0.
    If MessageVersion > 5 Then
      Delayed = ReadBoolean(poBinaryReader)
    Else
      Delayed = False
    End If

    If MessageVersion > 6 Then
      moMode.Flags = CType(ReadInt(poBinaryReader, IntSize.Int), MarketFlags2)
    Else
      moMode.Flags = 0
    End If

    If MessageVersion > 7 Then
      moTrade.TotalTradeCount = poBinaryReader.ReadInt32
    Else
      moTrade.TotalTradeCount = 0
    End If

    ' From version 9, prices are read in the writer's order. Zero-volume implied lines have no
    ' price on the wire, so each one keeps Nothing.
    If MessageVersion > 8 Then
      moTrade.LastTradePrice = ReadPrice(poBinaryReader)
      moTrade.LastTradeSpdPrice = ReadPrice(poBinaryReader)

      For i = 0 To piBidCount - 1
        moDepth.Bids(i).Price = ReadPrice(poBinaryReader)
      Next
      For i = 0 To piOfferCount - 1
        moDepth.Offers(i).Price = ReadPrice(poBinaryReader)
      Next

      For i = 0 To piImpliedBidCount - 1
        With moDepth.ImpliedBids(i)
          If .Volume <> 0 Then
            .Price = ReadPrice(poBinaryReader)
          End If
        End With
      Next

      For i = 0 To piImpliedOfferCount - 1
        With moDepth.ImpliedOffers(i)
          If .Volume <> 0 Then
            .Price = ReadPrice(poBinaryReader)
          End If
        End With
      Next
    Else
      ' Before version 9 no prices were sent, so each Price is built from its ticks, with
      ' zero-volume implied lines again left as Nothing.
      moTrade.LastTradePrice = New Price(moTrade.LastTradeTicks)
      moTrade.LastTradeSpdPrice = New Price(moTrade.LastTradeSpdTicks)
      For i = 0 To piBidCount - 1
        moDepth.Bids(i).Price = New Price(moDepth.Bids(i).Ticks)
      Next
      For i = 0 To piOfferCount - 1
        moDepth.Offers(i).Price = New Price(moDepth.Offers(i).Ticks)
      Next
      For i = 0 To piImpliedBidCount - 1
        With moDepth.ImpliedBids(i)
          If .Volume <> 0 Then
            .Price = New Price(.Ticks)
          End If
        End With
      Next
      For i = 0 To piImpliedOfferCount - 1
        With moDepth.ImpliedOffers(i)
          If .Volume <> 0 Then
            .Price = New Price(.Ticks)
          End If
        End With
      Next
    End If

    ' Once prices are assigned, a zero-volume head implied line is removed, so neither implied
    ' list starts with an empty level; only index 0 is checked.
    If moDepth.ImpliedBids.Count > 0 Then
      If moDepth.ImpliedBids(0).Volume = 0 Then
        moDepth.ImpliedBids.RemoveAt(0)
      End If
    End If
    If moDepth.ImpliedOffers.Count > 0 Then
      If moDepth.ImpliedOffers(0).Volume = 0 Then
        moDepth.ImpliedOffers.RemoveAt(0)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Renders the message as one XML element named after the message type. It carries scalar fields
  ''' as attributes and one child element per ladder, and it is used for logging when serialisation
  ''' fails.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String

    Dim pobjXMLDoc As XmlDocument
    Dim pobjRoot As XmlNode
    Dim poDepth As DepthData
    Dim poTrade As TradeData
    Dim poMode As ModeData

    pobjXMLDoc = New XmlDocument
    pobjRoot = pobjXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    pobjXMLDoc.AppendChild(pobjRoot)

    poDepth = moDepth
    poTrade = moTrade
    poMode = moMode

    SaveAttribute(pobjRoot, "MarketID", Me.MarketID)
    SaveAttribute(pobjRoot, "MarketIdent", Me.MarketIdent)
    SaveAttribute(pobjRoot, "Numerator", Me.Numerator)
    SaveAttribute(pobjRoot, "DepthLevels", Me.DepthLevels.ToString)
    SaveAttribute(pobjRoot, "Time", Me.Time.ToString)
    SaveAttribute(pobjRoot, "Delayed", Delayed)
    SaveAttribute(pobjRoot, "Mode", poMode.Mode.ToString)
    SaveAttribute(pobjRoot, "Flags", poMode.Flags.ToString)
    SaveAttribute(pobjRoot, "TotalTradedVolume", poTrade.TotalTradedVolume.ToString)
    SaveAttribute(pobjRoot, "TotalTradeCount", poTrade.TotalTradeCount.ToString)
    SaveAttribute(pobjRoot, "LastTradeTicks", poTrade.LastTradeTicks.ToString)
    SaveAttribute(pobjRoot, "LastTradePrice", poTrade.LastTradePrice)
    SaveAttribute(pobjRoot, "LastTradeVolume", poTrade.LastTradeVolume.ToString)
    SaveAttribute(pobjRoot, "LastTradeTotalVolume", poTrade.LastTradeTotalVolume.ToString)
    SaveAttribute(pobjRoot, "ChangeLevel", Me.ChangeLevel.ToString)
    SaveAttribute(pobjRoot, "ChangeBuffer", Me.ChangeBuffer.ToString)
    SaveAttribute(pobjRoot, "LastTradeSpdTicks", poTrade.LastTradeSpdTicks.ToString)
    SaveAttribute(pobjRoot, "LastTradeSpdPrice", poTrade.LastTradeSpdPrice)
    SaveAttribute(pobjRoot, "LastTradeSpdVolume", poTrade.LastTradeSpdVolume.ToString)
    SaveAttribute(pobjRoot, "LastTradeSpdTotalVolume", poTrade.LastTradeSpdTotalVolume.ToString)
    SaveAttribute(pobjRoot, "DueToSpread", poTrade.DueToSpread.ToString)
    SaveAttribute(pobjRoot, "AtBidOrOffer", poTrade.AtBidOrOffer.ToString)

    BuildDepthLineXML(pobjRoot, "Bids", poDepth.Bids)
    BuildDepthLineXML(pobjRoot, "Offers", poDepth.Offers)
    BuildDepthLineXML(pobjRoot, "ImpliedBids", poDepth.ImpliedBids)
    BuildDepthLineXML(pobjRoot, "ImpliedOffers", poDepth.ImpliedOffers)

    Return pobjRoot.OuterXml

  End Function

  ''' <summary>
  ''' Adds a child element with a Count attribute and one Item per line, holding ticks, price,
  ''' volume and order count; an empty list still produces the element with Count 0.
  ''' </summary>
  Private Sub BuildDepthLineXML(poNode As XmlNode, psName As String, poLines As List(Of DepthLine))

    Dim poNewNode As XmlNode

    poNewNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, psName, "")
    poNode.AppendChild(poNewNode)

    SaveAttribute(poNewNode, "Count", poLines.Count.ToString)

    For Each poLine As DepthLine In poLines
      With poLine
        Dim NewItemNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Item", "")
        poNewNode.AppendChild(NewItemNode)
        SaveAttribute(NewItemNode, "Ticks", .Ticks.ToString)
        SaveAttribute(NewItemNode, "Price", .Price)
        SaveAttribute(NewItemNode, "Volume", .Volume.ToString)
        SaveAttribute(NewItemNode, "NumOfOrders", .NumOfOrders.ToString)
      End With
    Next

  End Sub

  ''' <summary>
  ''' One price level. Ticks and Price locate it, and Volume 0 marks it as empty, which IsEmpty
  ''' reports and the best-price logic treats as absent.
  ''' </summary>
  Public Class DepthLine
    Public Ticks As Int32
    Public Price As Price?
    Public Volume As Int32
    Public NumOfOrders As Int32
    Public Sub New(piTicks As Int32, poPrice As Price?, piVolume As Int32, piNumOfOrders As Int32)
      Me.Ticks = piTicks
      Me.Price = poPrice
      Me.Volume = piVolume
      Me.NumOfOrders = piNumOfOrders
    End Sub
    ''' <summary>
    ''' Compares every field; Price uses Nullable Equals, so two lines whose Price is Nothing
    ''' compare equal on that field.
    ''' </summary>
    Public Function IsDifferentFrom(poLine As DepthLine) As Boolean
      Return poLine.Ticks <> Ticks OrElse _
        Not poLine.Price.Equals(Price) OrElse _
        poLine.Volume <> Volume OrElse _
        poLine.NumOfOrders <> NumOfOrders
    End Function
    Public ReadOnly Property IsEmpty() As Boolean
      Get
        Return Volume = 0
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Four ladders, each ordered so that index 0 is the best level. The lists are ReadOnly
  ''' references but their contents can change; the Best properties cache their first answer.
  ''' </summary>
  Public Class DepthData
    Public ReadOnly Bids As List(Of DepthLine)
    Public ReadOnly Offers As List(Of DepthLine)
    Public ReadOnly ImpliedBids As List(Of DepthLine)
    Public ReadOnly ImpliedOffers As List(Of DepthLine)
    Public Sub New()
      Bids = New List(Of DepthLine)
      Offers = New List(Of DepthLine)
      ImpliedBids = New List(Of DepthLine)
      ImpliedOffers = New List(Of DepthLine)
    End Sub
    ''' <summary>
    ''' Builds an independent copy holding only the ladder groups whose flag is set, each capped at
    ''' piMaxDepthLines; a cap of 0 or None gives empty lists.
    ''' </summary>
    Public Function Copy(pbitInclude As IncludeInCopy, piMaxDepthLines As Int32) As DepthData
      Dim poDest As DepthData = New DepthData
      If pbitInclude.HasFlag(IncludeInCopy.Depth) Then
        CopyDepthLines(Bids, poDest.Bids, piMaxDepthLines)
        CopyDepthLines(Offers, poDest.Offers, piMaxDepthLines)
      End If
      If pbitInclude.HasFlag(IncludeInCopy.Implied) Then
        CopyDepthLines(ImpliedBids, poDest.ImpliedBids, piMaxDepthLines)
        CopyDepthLines(ImpliedOffers, poDest.ImpliedOffers, piMaxDepthLines)
      End If
      Return poDest
    End Function
    Private Sub CopyDepthLines(poSrc As List(Of DepthLine), poDest As List(Of DepthLine), piMaxDepthLines As Int32)
      Dim poSrcLine As DepthLine = Nothing
      ' Each line is a new object, so changing the copy's lines does not change the source.
      For i As Int32 = 0 To Math.Min(piMaxDepthLines, poSrc.Count) - 1
        poSrcLine = poSrc(i)
        poDest.Add(New DepthLine(poSrcLine.Ticks, poSrcLine.Price, poSrcLine.Volume, poSrcLine.NumOfOrders))
      Next
    End Sub
    ''' <summary>
    ''' Lazily filled caches. Once a Best property has been read, its line is kept even if the lists
    ''' change later.
    ''' </summary>
    Private moBestRealBid As DepthLine = Nothing
    Private moBestRealOffer As DepthLine = Nothing
    Private moBestImpliedBid As DepthLine = Nothing
    Private moBestImpliedOffer As DepthLine = Nothing
    Private moBestRealAndImpliedBid As DepthLine = Nothing
    Private moBestRealAndImpliedOffer As DepthLine = Nothing
    Public ReadOnly Property BestRealBid() As DepthLine
      Get
        If moBestRealBid Is Nothing Then
          If Bids.Count > 0 Then
            moBestRealBid = Bids(0)
          Else
            ' An empty ladder yields a zero-volume line with no price, so callers never receive
            ' Nothing.
            moBestRealBid = New DepthLine(0, Nothing, 0, 0)
          End If
        End If
        Return moBestRealBid
      End Get
    End Property
    Public ReadOnly Property BestRealOffer() As DepthLine
      Get
        If moBestRealOffer Is Nothing Then
          If Offers.Count > 0 Then
            moBestRealOffer = Offers(0)
          Else
            moBestRealOffer = New DepthLine(0, Nothing, 0, 0)
          End If
        End If
        Return moBestRealOffer
      End Get
    End Property
    Public ReadOnly Property BestImpliedBid() As DepthLine
      Get
        If moBestImpliedBid Is Nothing Then
          If ImpliedBids.Count > 0 Then
            moBestImpliedBid = ImpliedBids(0)
          Else
            moBestImpliedBid = New DepthLine(0, Nothing, 0, 0)
          End If
        End If
        Return moBestImpliedBid
      End Get
    End Property
    Public ReadOnly Property BestImpliedOffer() As DepthLine
      Get
        If moBestImpliedOffer Is Nothing Then
          If ImpliedOffers.Count > 0 Then
            moBestImpliedOffer = ImpliedOffers(0)
          Else
            moBestImpliedOffer = New DepthLine(0, Nothing, 0, 0)
          End If
        End If
        Return moBestImpliedOffer
      End Get
    End Property
    Public ReadOnly Property BestRealAndImpliedBid() As DepthLine
      Get
        If moBestRealAndImpliedBid Is Nothing Then
          moBestRealAndImpliedBid = GetBestRealAndImpliedBid()
        End If
        Return moBestRealAndImpliedBid
      End Get
    End Property
    Public ReadOnly Property BestRealAndImpliedOffer() As DepthLine
      Get
        If moBestRealAndImpliedOffer Is Nothing Then
          moBestRealAndImpliedOffer = GetBestRealAndImpliedOffer()
        End If
        Return moBestRealAndImpliedOffer
      End Get
    End Property
    ''' <summary>
    ''' Picks the better bid across real and implied by higher price, ignoring zero-volume sides. At
    ''' equal prices the two are merged: for example, a real bid of 5 lots and an implied bid of 3
    ''' lots at the same price give one line of 8 lots, with the real ticks and the summed order
    ''' counts. If either Price is Nothing, both comparisons are not True and the real bid is
    ''' returned.
    ''' </summary>
    Private Function GetBestRealAndImpliedBid() As DepthLine
      Dim poBestRealBid As DepthLine = Me.BestRealBid
      Dim poBestImpliedBid As DepthLine = Me.BestImpliedBid
      If poBestRealBid.Volume = 0 AndAlso poBestImpliedBid.Volume = 0 Then
        Return New DepthLine(0, Nothing, 0, 0)
      ElseIf poBestImpliedBid.Volume = 0 Then
        Return poBestRealBid
      ElseIf poBestRealBid.Volume = 0 Then
        Return poBestImpliedBid
      ElseIf poBestImpliedBid.Price > poBestRealBid.Price Then
        Return poBestImpliedBid
      ElseIf poBestImpliedBid.Price = poBestRealBid.Price Then
        Return New DepthLine(poBestRealBid.Ticks, poBestRealBid.Price, poBestImpliedBid.Volume + poBestRealBid.Volume, poBestImpliedBid.NumOfOrders + poBestRealBid.NumOfOrders)
      Else
        Return poBestRealBid
      End If
    End Function
    ''' <summary>
    ''' Mirror of the bid case, but a lower implied price wins; equal prices merge volumes and order
    ''' counts onto the real offer's ticks and price.
    ''' </summary>
    Private Function GetBestRealAndImpliedOffer() As DepthLine
      Dim poBestRealOffer As DepthLine = Me.BestRealOffer
      Dim poBestImpliedOffer As DepthLine = Me.BestImpliedOffer
      If poBestRealOffer.Volume = 0 AndAlso poBestImpliedOffer.Volume = 0 Then
        Return New DepthLine(0, Nothing, 0, 0)
      ElseIf poBestImpliedOffer.Volume = 0 Then
        Return poBestRealOffer
      ElseIf poBestRealOffer.Volume = 0 Then
        Return poBestImpliedOffer
      ElseIf poBestImpliedOffer.Price < poBestRealOffer.Price Then
        Return poBestImpliedOffer
      ElseIf poBestImpliedOffer.Price = poBestRealOffer.Price Then
        Return New DepthLine(poBestRealOffer.Ticks, poBestRealOffer.Price, poBestImpliedOffer.Volume + poBestRealOffer.Volume, poBestImpliedOffer.NumOfOrders + poBestRealOffer.NumOfOrders)
      Else
        Return poBestRealOffer
      End If
    End Function
  End Class

  ''' <summary>
  ''' Last trade figures, in full ticks and volumes, alongside the spread trade the wire format uses
  ''' as its tick base.
  ''' </summary>
  Public Class TradeData
    Public TotalTradedVolume As Int32
    Public TotalTradeCount As Int32
    Public LastTradeTicks As Int32
    Public LastTradePrice As Price?
    Public LastTradeVolume As Int32
    Public LastTradeTotalVolume As Int32
    Public LastTradeSpdTicks As Int32
    Public LastTradeSpdPrice As Price?
    Public LastTradeSpdVolume As Int32
    Public LastTradeSpdTotalVolume As Int32
    Public DueToSpread As Boolean
    Public AtBidOrOffer As BuySell
    Public Sub New()
    End Sub
    ''' <summary>
    ''' All fields are value types, so the copy shares nothing with the original.
    ''' </summary>
    Public Function Copy() As TradeData
      Return New TradeData With {.TotalTradedVolume = TotalTradedVolume, _
        .TotalTradeCount = TotalTradeCount, _
        .LastTradeTicks = LastTradeTicks, _
        .LastTradePrice = LastTradePrice, _
        .LastTradeVolume = LastTradeVolume, _
        .LastTradeTotalVolume = LastTradeTotalVolume, _
        .LastTradeSpdTicks = LastTradeSpdTicks, _
        .LastTradeSpdPrice = LastTradeSpdPrice, _
        .LastTradeSpdVolume = LastTradeSpdVolume, _
        .LastTradeSpdTotalVolume = LastTradeSpdTotalVolume, _
        .DueToSpread = DueToSpread, _
        .AtBidOrOffer = AtBidOrOffer}
    End Function
  End Class

  Public Class ModeData
    Public Mode As MarketMode
    Public Flags As MarketFlags2
    Public Sub New()
    End Sub
    Public Function Copy() As ModeData
      Return New ModeData With {.Mode = Mode, .Flags = Flags}
    End Function
  End Class

  ''' <summary>
  ''' The three holders the whole class reads and writes; the Get methods return these same
  ''' instances, so caller edits change the message directly.
  ''' </summary>
  Private moDepth As DepthData
  Private moTrade As TradeData
  Private moMode As ModeData

  ''' <summary>
  ''' Bit flags for DepthData.Copy; DepthAndImplied is Depth Or Implied.
  ''' </summary>
  <Flags>
  Public Enum IncludeInCopy As Int32
    None = 0
    Depth = 1
    Implied = 2
    DepthAndImplied = 3
  End Enum

  Public ReadOnly Property ChangeLevel() As DepthLevels
    Get
      Return menChangeLevel
    End Get
  End Property
  Public ReadOnly Property ChangeBuffer() As DepthBuffer
    Get
      Return menChangeBuffer
    End Get
  End Property
  ''' <summary>
  ''' ChangeLevel and ChangeBuffer are changed only through these setters or the constructors and
  ''' ParseMessageBytes.
  ''' </summary>
  Public Sub SetChangeLevel(penValue As DepthLevels)
    menChangeLevel = penValue
  End Sub
  Public Sub SetChangeBuffer(penValue As DepthBuffer)
    menChangeBuffer = penValue
  End Sub

  Public Function GetDepth() As DepthData
    Return moDepth
  End Function
  ''' <summary>
  ''' Replaces the holder reference; the Best caches belong to the holder, so a new DepthData starts
  ''' with empty caches.
  ''' </summary>
  Public Sub SetDepth(poDepth As DepthData)
    moDepth = poDepth
  End Sub

  Public Function GetTrade() As TradeData
    Return moTrade
  End Function
  Public Sub SetTrade(poTrade As TradeData)
    moTrade = poTrade
  End Sub

  Public Function GetMode() As ModeData
    Return moMode
  End Function
  Public Sub SetMode(poMode As ModeData)
    moMode = poMode
  End Sub

  ''' <summary>
  ''' Serialised as its raw tick count.
  ''' </summary>
  Public Time As Date

  ''' <summary>
  ''' If Delayed is true, the message is out of sequence and cannot be back-tested.
  ''' </summary>
  Public Delayed As Boolean

  ''' <summary>
  ''' Serialises with caller-chosen depth levels, change level and change buffer without changing
  ''' this message, so one stored message can be sent at different depths. Delayed and both version
  ''' values come from this instance.
  ''' </summary>
  Public Overloads Function ToMessage(penDepthLevels As DepthLevels, penChangeLevel As DepthLevels, penChangeBuffer As DepthBuffer) As Message

    Return New Message(Me.MessageType, Me.MessageCategory, MessageVersion, mciMessageVersion, _
      BuildMessageBytesImp(penDepthLevels, penChangeLevel, penChangeBuffer, Delayed), False, False)

  End Function

  ''' <summary>
  ''' Same as the other overload, but keeps the stored ChangeLevel and ChangeBuffer and varies only
  ''' the depth cap.
  ''' </summary>
  Public Overloads Function ToMessage(penDepthLevels As DepthLevels) As Message

    Dim poDepth As DepthData
    poDepth = Me.moDepth

    Return New Message(Me.MessageType, Me.MessageCategory, MessageVersion, mciMessageVersion, _
    BuildMessageBytesImp(penDepthLevels, Me.ChangeLevel, Me.ChangeBuffer, Delayed), False, False)

  End Function

End Class
