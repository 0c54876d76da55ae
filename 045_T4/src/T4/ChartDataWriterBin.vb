' Encodes market data into a binary stream of length-prefixed records, each starting with a
' numeric op code: trades, quotes, mode changes, settlements, volumes, VWAP, RFQs, and aggregated
' bars, tick changes and TPO sets. Every record-writing path calls WriteSOF first, so the stream
' header appears once before anything else. Paths that carry a price call CheckForDataChange
' first, so a header-change record precedes any record built with new price settings. Most fields
' are written as deltas from baselines held in the per-market state from GetMarketState, and each
' baseline is moved only after its record is written. The TickPriceEncoding option sends each call
' either to the integer tick encoders or to the decimal increment encoders. SwitchMarket gives
' each market ID a compact integer key.
Imports System.IO

Namespace T4

''' <summary>
''' Binary implemenation of ChartDataWriter
''' </summary>
''' <remarks>
''' This class is <b>not</b> thread-safe and calling code must synchronise calls to this class.
''' </remarks>
Public Class ChartDataWriterBin
	Inherits ChartDataWriter

	''' <summary>
	''' Every record ends up in this writer. It wraps the caller's stream with UTF-8, so strings
	''' written through Write(String) (market IDs, price codes, VTT) become length-prefixed UTF-8.
	''' It is created without leaveOpen, so disposing it in Dispose also closes the caller's stream.
	''' </summary>
	Private ReadOnly moWriter As BinaryWriter
	''' <summary>
	''' Maps each market ID to the integer key sent in SETMARKETKEY and NEWREGION records. A new key
	''' is the dictionary's Count at the time it is added, so keys run 0, 1, 2 in order of first
	''' appearance and are never reused while this writer exists.
	''' </summary>
	Private moMarketKey As New Dictionary(Of String, Integer)

	''' <summary>
	''' Overload for a writer bound to one market ID, which goes to the base class. The stream is
	''' only wrapped here; no bytes are written until the first save call reaches WriteSOF.
	''' </summary>
	Friend Sub New(poStream As Stream, pdTradeDate As DateTime, psMarketID As String, penFormatType As ChartDataFormat, penDataType As ChartDataType, penOptions As ChartFormat.Options)
		MyBase.New(pdTradeDate, psMarketID, penFormatType, penDataType, penOptions)
		moWriter = New BinaryWriter(poStream, System.Text.Encoding.UTF8)
	End Sub

	''' <summary>
	''' Overload without a market ID for the base class. As with the other constructor, nothing is
	''' written to the stream until the first record.
	''' </summary>
	Friend Sub New(poStream As Stream, pdTradeDate As DateTime, penFormatType As ChartDataFormat, penDataType As ChartDataType, penOptions As ChartFormat.Options)
		MyBase.New(pdTradeDate, penFormatType, penDataType, penOptions)
		moWriter = New BinaryWriter(poStream, System.Text.Encoding.UTF8)
	End Sub

	''' <summary>
	''' The base Dispose runs first. If it writes final records through the overrides below, they
	''' reach moWriter while it is still open, and the flush that follows pushes them out.
	''' </summary>
	Public Overrides Sub Dispose()

		MyBase.Dispose()

		' Errors from flushing or closing the writer are swallowed, so a caller cannot tell from
		' Dispose whether the last buffered bytes reached the stream.
		Try
			moWriter.Flush()
			moWriter.Dispose()
		Catch
			'Ignore any dispose issues
		End Try

	End Sub

	Public Overrides Sub SaveTrade(psMarketID As String, pTimeTicks As Long, _
	  pLastTradeVolume As Integer, pLastTradePrice As Price, pTotalTradedVolume As Integer, _
	  pMinPriceIncrement As Price, pDecimals As Integer, pPriceCode As String, _
	  pTickValue As Decimal, pVTT As String, _
	  pMinCabPrice As Price?, pDueToSpread As Boolean, _
	  pAtBidOrOffer As BidOffer,
	  parrOrderVolumes As Integer())
		' Only the TickPriceEncoding bit of menOptions is tested, so other option bits do not
		' affect the choice. Set selects the integer tick encoder (op codes 11, 12, 17, 18). Clear
		' selects the decimal increment encoder (op codes 60 to 63). Both share the same trade
		' filter and aggregation calls.
		If (menOptions And ChartFormat.Options.TickPriceEncoding) = ChartFormat.Options.TickPriceEncoding Then
			SaveTradeTick(psMarketID, pTimeTicks, pLastTradeVolume, pLastTradePrice, pTotalTradedVolume, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice, pDueToSpread, pAtBidOrOffer, parrOrderVolumes)
		Else
			SaveTradePrice(psMarketID, pTimeTicks, pLastTradeVolume, pLastTradePrice, pTotalTradedVolume, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice, pDueToSpread, pAtBidOrOffer, parrOrderVolumes)
		End If
	End Sub

	''' <summary>
	''' Writes a trade as a raw trade record when DataType is Tick, and otherwise feeds it into
	''' tick-change, TPO or bar aggregation. A trade is taken only when it has volume and moves a
	''' positive total traded volume. A repeated report with the same total is dropped, so one fill
	''' is not counted twice.
	''' </summary>
	Private Sub SaveTradePrice(psMarketID As String, pTimeTicks As Long, _
	  pLastTradeVolume As Integer, pLastTradePrice As Price, pTotalTradedVolume As Integer, _
	  pMinPriceIncrement As Price, pDecimals As Integer, pPriceCode As String, _
	  pTickValue As Decimal, pVTT As String, _
	  pMinCabPrice As Price?, pDueToSpread As Boolean, pAtBidOrOffer As BidOffer, parrOrderVolumes As Integer())
		' Trade price in minimum-increment units. It has a fractional part when the price does not
		' sit on the increment grid.
		Dim lngPrice As Decimal

		' Full aggregation requires knowledge of top and bottom price,
		'  so get the latest trade and traded volume
		WriteSOF()
		' The market state holds LastTimeTicks, LastTTV and LastPriceIncrements, the baselines
		' that the fields below are written against. The header from WriteSOF has already gone out
		' even if the filter below then rejects the trade.
		Dim lMktState = GetMarketState(psMarketID)

		' Example: with LastTTV 500, a trade of 10 lots reporting total 510 is accepted. A second
		' report with total 510 is dropped. Any report with trade volume 0 or total 0 is ignored
		' whatever LastTTV holds.
		If pLastTradeVolume > 0 AndAlso lMktState.LastTTV <> pTotalTradedVolume AndAlso pTotalTradedVolume > 0 Then

			' Must run before ToIncrements. If the price settings changed, the header-change
			' record lands ahead of this trade and the market's conversion is reset for the new
			' settings before prices are converted.
			CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

			' Tick data writes one record per accepted trade. Other data types only add the trade
			' to the current aggregate, whose records are produced by SaveCurrentTickChange,
			' SaveCurrentTPOSet or SaveCurrentBar.
			If DataType = ChartDataType.Tick Then
				lngPrice = pLastTradePrice.ToIncrements(lMktState.IMarketConversion)
				' Attributes are flags OR-ed together. DueToSpread can combine with AtBid or
				' AtOffer, and a BidOffer value other than Bid or Offer adds no side flag.
				Dim jAttributes As ChartFormat.TradeAttributes = ChartFormat.TradeAttributes.None
				jAttributes = jAttributes Or If(pDueToSpread, ChartFormat.TradeAttributes.DueToSpread, ChartFormat.TradeAttributes.None)
				Select Case pAtBidOrOffer
					Case BidOffer.Bid
						jAttributes = jAttributes Or ChartFormat.TradeAttributes.AtBid
					Case BidOffer.Offer
						jAttributes = jAttributes Or ChartFormat.TradeAttributes.AtOffer
				End Select


				' The payload is built in its own buffer first so its byte length is known and can
				' be written as a 7-bit prefix ahead of the bytes.
				Dim lTradeChangeStream = New MemoryStream(&H100)
				Dim lTradeChangeWriter = New BinaryWriter(lTradeChangeStream, System.Text.Encoding.UTF8)
				' Order volumes are appended only when the OrderVolumes setting is on and a
				' non-empty array is supplied. A Nothing or empty array uses the plain trade op
				' code even with the setting on.
				If Not OrderVolumes OrElse parrOrderVolumes Is Nothing OrElse parrOrderVolumes.Length = 0 Then
					' For a Decimal, Mod 1 is zero only for a whole number of increments. Whole
					' prices are written as a delta from the last whole price, which keeps values
					' small. Fractional prices are written in full.
					If (lngPrice Mod 1) = 0 Then
						EncodingUtil.Encode7BitInt(60, lTradeChangeWriter) 'DataOp.TICKPRICE_10_TRADE
						' Time is a delta from the last record of any kind for this market,
						' because every record writer here moves LastTimeTicks. A reader must
						' apply records in order.
						EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pLastTradeVolume, lTradeChangeWriter)
						' Example: with LastPriceIncrements 100, a trade at 103 increments writes
						' 3, and the baseline then moves to 103.
						EncodingUtil.EncodeDecimal(lngPrice - lMktState.LastPriceIncrements, lTradeChangeWriter)
						' Volume since the previous accepted trade, taken from the totals. For
						' example, totals 500 then 510 write 10.
						EncodingUtil.Encode7BitInt(pTotalTradedVolume - lMktState.LastTTV, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(jAttributes, lTradeChangeWriter)
						lMktState.LastPriceIncrements = lngPrice    'Need to preserve the last price in Increments as it is what is written
					Else
						' The fractional form writes the absolute price and leaves
						' LastPriceIncrements untouched, so the next whole price is still diffed
						' against the last whole one. Example: 103, then 103.5 (written as 103.5),
						' then 104 writes 1.
						EncodingUtil.Encode7BitInt(61, lTradeChangeWriter) 'DataOp.TICKPRICE_DEC_TRADE
						EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pLastTradeVolume, lTradeChangeWriter)
						EncodingUtil.EncodeDecimal(lngPrice, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pTotalTradedVolume - lMktState.LastTTV, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(jAttributes, lTradeChangeWriter)
					End If
				Else
					' Same choice between whole and fractional as above, with op codes 62 and 63
					' marking that a volume list follows the usual fields.
					If (lngPrice Mod 1) = 0 Then
						EncodingUtil.Encode7BitInt(62, lTradeChangeWriter) 'DataOp.TICKPRICE_10_TRADE_WITH_VOLUME
						EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pLastTradeVolume, lTradeChangeWriter)
						EncodingUtil.EncodeDecimal(lngPrice - lMktState.LastPriceIncrements, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pTotalTradedVolume - lMktState.LastTTV, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(jAttributes, lTradeChangeWriter)
						lMktState.LastPriceIncrements = lngPrice    'Need to preserve the last price in Increments as it is what is written
					Else
						EncodingUtil.Encode7BitInt(63, lTradeChangeWriter) 'DataOp.TICKPRICE_DEC_TRADE_WITH_VOLUME
						EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pLastTradeVolume, lTradeChangeWriter)
						EncodingUtil.EncodeDecimal(lngPrice, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pTotalTradedVolume - lMktState.LastTTV, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(jAttributes, lTradeChangeWriter)
					End If
					' The count is written before the entries, so the list length travels inside
					' the record. For example, [3, 7] writes 2, 3, 7.
					EncodingUtil.Encode7BitInt(parrOrderVolumes.Length, lTradeChangeWriter)
					For i As Integer = 0 To parrOrderVolumes.Length - 1
						EncodingUtil.Encode7BitInt(parrOrderVolumes(i), lTradeChangeWriter)
					Next i
				End If	'with volumes
				' Record frame: payload length as a 7-bit long, followed by the payload bytes.
				' Every record in this class uses this shape.
				EncodingUtil.Encode7BitLong(lTradeChangeStream.Length, moWriter)
				moWriter.Write(lTradeChangeStream.ToArray())

				' Closing the inner writer releases only the temporary buffer. Its bytes were
				' already copied into moWriter by ToArray.
				lTradeChangeWriter.Close()
				' The time baseline moves only after the record is out, so the next record's time
				' delta is measured from this trade.
				lMktState.LastTimeTicks = pTimeTicks
				' Flushing after each record pushes the bytes to the underlying stream, so they do
				' not wait in the writer's buffer between calls.
				moWriter.Flush()
			Else
				If Me.DataType = ChartDataType.TickChange Then
					' Turns one trade into a single-trade sample. The volume is counted once and
					' also on the bid or offer side given by pAtBidOrOffer, with a trade count of
					' 1 and a matching 1 on that side. Example: 5 lots at the bid gives bid volume
					' 5, offer volume 0, trades 1, at bid 1, at offer 0.
					AggregateTickChange(psMarketID, pTimeTicks, pLastTradePrice, pLastTradeVolume, If(pAtBidOrOffer = BidOffer.Bid, pLastTradeVolume, 0), If(pAtBidOrOffer = BidOffer.Offer, pLastTradeVolume, 0), 1, If(pAtBidOrOffer = BidOffer.Bid, 1, 0), If(pAtBidOrOffer = BidOffer.Offer, 1, 0), pDueToSpread)
				ElseIf Me.DataType = ChartDataType.TPO Then
					AggregateTPO(psMarketID, pTimeTicks, pLastTradePrice, pLastTradeVolume, pDueToSpread, pAtBidOrOffer)
				Else
					' For bars, the one trade supplies open, high, low and close alike, and its
					' time is both start and end. The same side split as the tick-change call
					' follows.
					AggregateTrade(psMarketID, pTimeTicks, pTimeTicks, pLastTradePrice, pLastTradePrice, pLastTradePrice, pLastTradePrice, pLastTradeVolume, If(pAtBidOrOffer = BidOffer.Bid, pLastTradeVolume, 0), If(pAtBidOrOffer = BidOffer.Offer, pLastTradeVolume, 0), 1, If(pAtBidOrOffer = BidOffer.Bid, 1, 0), If(pAtBidOrOffer = BidOffer.Offer, 1, 0), pDueToSpread)
				End If
			End If

			' Updated for every data type, so the duplicate filter applies to aggregation as well
			' as to raw trade records.
			lMktState.LastTTV = pTotalTradedVolume
		End If
	End Sub

	''' <summary>
	''' Tick-encoded counterpart of SaveTradePrice, with the same filter, header-change check and
	''' aggregation calls. The price is rounded down to the grid and held as an integer tick count.
	''' A move is written as a count of whole increments, found by dividing the tick difference by
	''' Numerator, with direction carried in the op code.
	''' </summary>
	<Obsolete("Not needed when all clients are on 4.7", False)>
	Private Sub SaveTradeTick(psMarketID As String, pTimeTicks As Long, _
	  pLastTradeVolume As Integer, pLastTradePrice As Price, pTotalTradedVolume As Integer, _
	  pMinPriceIncrement As Price, pDecimals As Integer, pPriceCode As String, _
	  pTickValue As Decimal, pVTT As String, _
	  pMinCabPrice As Price?, pDueToSpread As Boolean, pAtBidOrOffer As BidOffer, parrOrderVolumes As Integer())
		' Rounded-down trade price in ticks. It also becomes LastTicks after a raw trade record is
		' written.
		Dim intPrice As Integer

		' Full aggregation requires knowledge of top and bottom price,
		'  so get the latest trade and traded volume
		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)

		If pLastTradeVolume > 0 AndAlso lMktState.LastTTV <> pTotalTradedVolume AndAlso pTotalTradedVolume > 0 Then

			CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

			'Determine ticks to send
			intPrice = pLastTradePrice.RoundDown(lMktState.IMarketConversion).ToTicks(lMktState.IMarketConversion)

			If DataType = ChartDataType.Tick Then
				' Integer division truncates toward zero. Example: LastTicks 200, price 250,
				' Numerator 25 gives 2. A price of 170 gives -30 \ 25 = -1, and LastTicks still
				' takes the full 170.
				Dim intTicks = (intPrice - lMktState.LastTicks) \ lMktState.Numerator
				Dim jAttributes As ChartFormat.TradeAttributes = ChartFormat.TradeAttributes.None
				jAttributes = jAttributes Or If(pDueToSpread, ChartFormat.TradeAttributes.DueToSpread, ChartFormat.TradeAttributes.None)
				Select Case pAtBidOrOffer
					Case BidOffer.Bid
						jAttributes = jAttributes Or ChartFormat.TradeAttributes.AtBid
					Case BidOffer.Offer
						jAttributes = jAttributes Or ChartFormat.TradeAttributes.AtOffer
				End Select

				Dim lTradeChangeStream = New MemoryStream(&H100)
				Dim lTradeChangeWriter = New BinaryWriter(lTradeChangeStream, System.Text.Encoding.UTF8)
				If Not OrderVolumes OrElse parrOrderVolumes Is Nothing OrElse parrOrderVolumes.Length = 0 Then
					' Direction is carried by the op code and the magnitude is written as a
					' non-negative number. A zero move takes the down op code with a value of 0.
					If intTicks > 0 Then
						EncodingUtil.Encode7BitInt(11, lTradeChangeWriter)  'DataOp.TICK_UP_TRADE
						EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pLastTradeVolume, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(intTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pTotalTradedVolume - lMktState.LastTTV, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(jAttributes, lTradeChangeWriter)
					Else
						EncodingUtil.Encode7BitInt(12, lTradeChangeWriter)  'DataOp.TICK_DOWN_TRADE
						EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pLastTradeVolume, lTradeChangeWriter)
						' Negated so the encoded value is the positive size of the drop. For
						' example, -2 is written as 2 under op code 12.
						EncodingUtil.Encode7BitInt(-1 * intTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pTotalTradedVolume - lMktState.LastTTV, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(jAttributes, lTradeChangeWriter)
					End If
				Else
					' Same up/down split, with op codes 17 and 18 marking that the order-volume
					' list follows.
					If intTicks > 0 Then
						EncodingUtil.Encode7BitInt(17, lTradeChangeWriter)  'DataOp.TICK_UP_TRADE_WITH_VOLUME
						EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pLastTradeVolume, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(intTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pTotalTradedVolume - lMktState.LastTTV, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(jAttributes, lTradeChangeWriter)
					Else
						EncodingUtil.Encode7BitInt(18, lTradeChangeWriter)  'DataOp.TICK_DOWN_TRADE_WITH_VOLUME
						EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pLastTradeVolume, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(-1 * intTicks, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(pTotalTradedVolume - lMktState.LastTTV, lTradeChangeWriter)
						EncodingUtil.Encode7BitInt(jAttributes, lTradeChangeWriter)
					End If
					' Same trailing count-then-entries volume list as the increment encoder.
					EncodingUtil.Encode7BitInt(parrOrderVolumes.Length, lTradeChangeWriter)
					For i As Integer = 0 To parrOrderVolumes.Length - 1
						EncodingUtil.Encode7BitInt(parrOrderVolumes(i), lTradeChangeWriter)
					Next i
				End If
				EncodingUtil.Encode7BitLong(lTradeChangeStream.Length, moWriter)
				moWriter.Write(lTradeChangeStream.ToArray())

				lTradeChangeWriter.Close()
				lMktState.LastTimeTicks = pTimeTicks
				' The undivided tick count is stored, so the next delta starts from the actual
				' rounded price and not from the multiple of Numerator that was written.
				lMktState.LastTicks = intPrice
				moWriter.Flush()
			Else
				If Me.DataType = ChartDataType.TickChange Then
					AggregateTickChange(psMarketID, pTimeTicks, pLastTradePrice, pLastTradeVolume, If(pAtBidOrOffer = BidOffer.Bid, pLastTradeVolume, 0), If(pAtBidOrOffer = BidOffer.Offer, pLastTradeVolume, 0), 1, If(pAtBidOrOffer = BidOffer.Bid, 1, 0), If(pAtBidOrOffer = BidOffer.Offer, 1, 0), pDueToSpread)
				ElseIf Me.DataType = ChartDataType.TPO Then
					AggregateTPO(psMarketID, pTimeTicks, pLastTradePrice, pLastTradeVolume, pDueToSpread, pAtBidOrOffer)
				Else
					AggregateTrade(psMarketID, pTimeTicks, pTimeTicks, pLastTradePrice, pLastTradePrice, pLastTradePrice, pLastTradePrice, pLastTradeVolume, If(pAtBidOrOffer = BidOffer.Bid, pLastTradeVolume, 0), If(pAtBidOrOffer = BidOffer.Offer, pLastTradeVolume, 0), 1, If(pAtBidOrOffer = BidOffer.Bid, 1, 0), If(pAtBidOrOffer = BidOffer.Offer, 1, 0), pDueToSpread)
				End If
			End If

			lMktState.LastTTV = pTotalTradedVolume
		End If
	End Sub

	''' <summary>
	''' Writes a MODECHANGE record only when the mode differs from the one stored for the market.
	''' Repeated modes are dropped.
	''' </summary>
	Public Overrides Sub SaveMarketMode(psMarketID As String, pTimeTicks As Long, pMode As MarketMode)
		Dim lMktState = GetMarketState(psMarketID)
		Dim lModeChangeStream As MemoryStream
		Dim lModeChangeWriter As BinaryWriter

		' Checked before WriteSOF, so an unchanged mode writes nothing at all, not even the stream
		' header.
		If lMktState.Mode = pMode Then Exit Sub

		WriteSOF()

		lModeChangeStream = New MemoryStream(&H100)
		lModeChangeWriter = New BinaryWriter(lModeChangeStream, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(100, lModeChangeWriter)   'DataOp.MODECHANGE
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lModeChangeWriter)
		' The mode is written as its underlying integer value.
		EncodingUtil.Encode7BitInt(pMode, lModeChangeWriter)
		EncodingUtil.Encode7BitLong(lModeChangeStream.Length, moWriter)
		moWriter.Write(lModeChangeStream.ToArray())

		lModeChangeWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		' Stored only after the record is written. If writing throws, the old mode stays in place
		' and a later call with the same mode is compared against it again.
		lMktState.Mode = pMode
		moWriter.Flush()
	End Sub

	Public Overrides Sub SaveQuote(psMarketID As String, pTimeTicks As Long, _
	  pBidPrice As Price, pBidRealVolume As Integer, pBidImpliedVolume As Integer, _
	  pOfferPrice As Price, pOfferRealVolume As Integer, pOfferImpliedVolume As Integer, _
	  pMinPriceIncrement As Price, pDecimals As Integer, _
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)

		' Same TickPriceEncoding dispatch as SaveTrade: tick op codes 50 and 51, or increment op
		' codes 53 and 54. Both use QUOTE (52) for the volume-only case.
		If (menOptions And ChartFormat.Options.TickPriceEncoding) = ChartFormat.Options.TickPriceEncoding Then
			SaveQuoteTick(psMarketID, pTimeTicks, pBidPrice, pBidRealVolume, pBidImpliedVolume, pOfferPrice, pOfferRealVolume, pOfferImpliedVolume, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)
		Else
			SaveQuotePrice(psMarketID, pTimeTicks, pBidPrice, pBidRealVolume, pBidImpliedVolume, pOfferPrice, pOfferRealVolume, pOfferImpliedVolume, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)
		End If
	End Sub

	''' <summary>
	''' Quotes are written only for Tick data. For other data types the header still goes out but
	''' the quote is discarded. A full quote is written when either price or either implied volume
	''' moved. A short QUOTE with only real volumes is written when only those moved. An identical
	''' quote writes nothing.
	''' </summary>
	Private Sub SaveQuotePrice(psMarketID As String, pTimeTicks As Long, _
	  pBidPrice As Price, pBidRealVolume As Integer, pBidImpliedVolume As Integer, _
	  pOfferPrice As Price, pOfferRealVolume As Integer, pOfferImpliedVolume As Integer, _
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)
		' Bid and offer in increment units. They are set only on the full-quote path.
		Dim lngBidPrice As Decimal, lngOfferPrice As Decimal

		WriteSOF()

		If DataType = ChartDataType.Tick Then
			Dim lMktState = GetMarketState(psMarketID)
			Dim lQuoteChangeStream As MemoryStream
			Dim lQuoteChangeWriter As BinaryWriter

			' Trigger for the full record. Real volumes are not compared here, so a change in real
			' volume alone falls through to the lighter record below.
			If lMktState.BidPrice <> pBidPrice OrElse lMktState.OfferPrice <> pOfferPrice _
			  OrElse lMktState.BidImpliedVolume <> pBidImpliedVolume OrElse lMktState.OfferImpliedVolume <> pOfferImpliedVolume Then

				' Header-change check runs only on paths that write something, so an unchanged
				' quote cannot emit a header change.
				CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

				' Converted after CheckForDataChange, so they use the settings just written in any
				' header change.
				lngBidPrice = pBidPrice.ToIncrements(lMktState.IMarketConversion)
				lngOfferPrice = pOfferPrice.ToIncrements(lMktState.IMarketConversion)

				lQuoteChangeStream = New MemoryStream(64)
				lQuoteChangeWriter = New BinaryWriter(lQuoteChangeStream, System.Text.Encoding.UTF8)
				' Both prices must be whole for the compact form. One fractional side forces
				' absolute values for both.
				If (lngBidPrice Mod 1) = 0 AndAlso (lngOfferPrice Mod 1) = 0 Then
					EncodingUtil.Encode7BitInt(53, lQuoteChangeWriter)  'DataOp.TICKPRICE_10_QUOTE
					EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lQuoteChangeWriter)
					' Bid is written as a delta from the last whole bid, and offer as its spread
					' over the bid. Example: last bid 98, bid 100, offer 102 writes 2 and then 2.
					EncodingUtil.EncodeDecimal(lngBidPrice - lMktState.LastBidPriceIncrements, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pBidRealVolume, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pBidImpliedVolume, lQuoteChangeWriter)
					EncodingUtil.EncodeDecimal(lngOfferPrice - lngBidPrice, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pOfferRealVolume, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pOfferImpliedVolume, lQuoteChangeWriter)
					lMktState.LastBidPriceIncrements = lngBidPrice    'Need to preserve the last price in Increments as it is what is written
				Else
					' The absolute form leaves LastBidPriceIncrements at the last whole bid, in
					' the same way as the trade encoder.
					EncodingUtil.Encode7BitInt(54, lQuoteChangeWriter)  'DataOp.TICKPRICE_DEC_QUOTE
					EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lQuoteChangeWriter)
					EncodingUtil.EncodeDecimal(lngBidPrice, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pBidRealVolume, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pBidImpliedVolume, lQuoteChangeWriter)
					EncodingUtil.EncodeDecimal(lngOfferPrice, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pOfferRealVolume, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pOfferImpliedVolume, lQuoteChangeWriter)
				End If
				EncodingUtil.Encode7BitLong(lQuoteChangeStream.Length, moWriter)
				moWriter.Write(lQuoteChangeStream.ToArray())

				lQuoteChangeWriter.Close()
				' All six quote fields are stored so the next call compares against this quote.
				lMktState.BidPrice = pBidPrice
				lMktState.BidRealVolume = pBidRealVolume
				lMktState.BidImpliedVolume = pBidImpliedVolume
				lMktState.OfferPrice = pOfferPrice
				lMktState.OfferRealVolume = pOfferRealVolume
				lMktState.OfferImpliedVolume = pOfferImpliedVolume
				lMktState.LastTimeTicks = pTimeTicks
				moWriter.Flush()

			ElseIf lMktState.BidPrice <> pBidPrice OrElse lMktState.BidRealVolume <> pBidRealVolume _
			  OrElse lMktState.OfferPrice <> pOfferPrice OrElse lMktState.OfferRealVolume <> pOfferRealVolume Then

				' Reached only when prices and implied volumes all match, so in practice a change
				' in BidRealVolume or OfferRealVolume triggers it. It still checks for a settings
				' change first.
				CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

				lQuoteChangeStream = New MemoryStream(64)
				lQuoteChangeWriter = New BinaryWriter(lQuoteChangeStream, System.Text.Encoding.UTF8)
				' Carries only the time delta and the two real volumes. Prices and implied volumes
				' are not repeated.
				EncodingUtil.Encode7BitInt(52, lQuoteChangeWriter)  'DataOp.QUOTE
				EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lQuoteChangeWriter)
				EncodingUtil.Encode7BitInt(pBidRealVolume, lQuoteChangeWriter)
				EncodingUtil.Encode7BitInt(pOfferRealVolume, lQuoteChangeWriter)
				EncodingUtil.Encode7BitLong(lQuoteChangeStream.Length, moWriter)
				moWriter.Write(lQuoteChangeStream.ToArray())

				lQuoteChangeWriter.Close()
				' Only the fields carried in this record are stored. Prices and implied volumes
				' already match.
				lMktState.BidRealVolume = pBidRealVolume
				lMktState.OfferRealVolume = pOfferRealVolume
				lMktState.LastTimeTicks = pTimeTicks
				moWriter.Flush()
			End If

		Else
			' Not required
		End If
	End Sub

	''' <summary>
	''' Tick-encoded quotes. The bid is written as a signed count of increments from LastBidTicks
	''' (op code 50 up, 51 down or unchanged). The offer is written as a spread in increments,
	''' followed by the volumes. The real-volume-only path writes the same QUOTE record as the
	''' increment encoder.
	''' </summary>
	<Obsolete("Not needed when all clients are on 4.7", False)>
	Private Sub SaveQuoteTick(psMarketID As String, pTimeTicks As Long, _
	  pBidPrice As Price, pBidRealVolume As Integer, pBidImpliedVolume As Integer, _
	  pOfferPrice As Price, pOfferRealVolume As Integer, pOfferImpliedVolume As Integer, _
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)
		' Rounded-down bid and offer prices in ticks.
		Dim intBidPrice As Integer, intOfferPrice As Integer

		WriteSOF()

		If DataType = ChartDataType.Tick Then
			Dim lMktState = GetMarketState(psMarketID)
			Dim lQuoteChangeStream As MemoryStream
			Dim lQuoteChangeWriter As BinaryWriter

			If lMktState.BidPrice <> pBidPrice OrElse lMktState.OfferPrice <> pOfferPrice _
			  OrElse lMktState.BidImpliedVolume <> pBidImpliedVolume OrElse lMktState.OfferImpliedVolume <> pOfferImpliedVolume Then

				CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

				' Rounded down to the grid before conversion, so a price between ticks maps to the
				' tick below.
				intBidPrice = pBidPrice.RoundDown(lMktState.IMarketConversion).ToTicks(lMktState.IMarketConversion)
				intOfferPrice = pOfferPrice.RoundDown(lMktState.IMarketConversion).ToTicks(lMktState.IMarketConversion)

				' Example: LastBidTicks 100, bid at 150 ticks, Numerator 25 gives 2 (op code 50).
				' A bid at 75 gives -1, written as 1 under op code 51.
				Dim intTicksDelta As Integer = (intBidPrice - lMktState.LastBidTicks) \ lMktState.Numerator
				lQuoteChangeStream = New MemoryStream(64)
				lQuoteChangeWriter = New BinaryWriter(lQuoteChangeStream, System.Text.Encoding.UTF8)
				If intTicksDelta > 0 Then
					EncodingUtil.Encode7BitInt(50, lQuoteChangeWriter)  'DataOp.TICK_UP_INTG_QUOTE
					EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(intTicksDelta, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pBidRealVolume, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pBidImpliedVolume, lQuoteChangeWriter)
					' The spread is pOfferPrice minus pBidPrice, converted to ticks and divided by
					' Numerator. For example, a 50-tick spread with Numerator 25 writes 2.
					EncodingUtil.Encode7BitInt((pOfferPrice - pBidPrice).ToTicks(lMktState.IMarketConversion) \ lMktState.Numerator, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pOfferRealVolume, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pOfferImpliedVolume, lQuoteChangeWriter)
				Else
					EncodingUtil.Encode7BitInt(51, lQuoteChangeWriter)  'DataOp.TICK_DOWN_INTG_QUOTE
					EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(-1 * intTicksDelta, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pBidRealVolume, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pBidImpliedVolume, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt((pOfferPrice - pBidPrice).ToTicks(lMktState.IMarketConversion) \ lMktState.Numerator, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pOfferRealVolume, lQuoteChangeWriter)
					EncodingUtil.Encode7BitInt(pOfferImpliedVolume, lQuoteChangeWriter)
				End If
				EncodingUtil.Encode7BitLong(lQuoteChangeStream.Length, moWriter)
				moWriter.Write(lQuoteChangeStream.ToArray())

				lQuoteChangeWriter.Close()
				lMktState.BidPrice = pBidPrice
				lMktState.BidRealVolume = pBidRealVolume
				lMktState.BidImpliedVolume = pBidImpliedVolume
				lMktState.OfferPrice = pOfferPrice
				lMktState.OfferRealVolume = pOfferRealVolume
				lMktState.OfferImpliedVolume = pOfferImpliedVolume
				lMktState.LastTimeTicks = pTimeTicks
				' Undivided bid ticks are stored as the baseline for the next bid delta.
				lMktState.LastBidTicks = intBidPrice
				moWriter.Flush()

			ElseIf lMktState.BidPrice <> pBidPrice OrElse lMktState.BidRealVolume <> pBidRealVolume _
			  OrElse lMktState.OfferPrice <> pOfferPrice OrElse lMktState.OfferRealVolume <> pOfferRealVolume Then

				CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

				lQuoteChangeStream = New MemoryStream(64)
				lQuoteChangeWriter = New BinaryWriter(lQuoteChangeStream, System.Text.Encoding.UTF8)
				EncodingUtil.Encode7BitInt(52, lQuoteChangeWriter)  'DataOp.QUOTE
				EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lQuoteChangeWriter)
				EncodingUtil.Encode7BitInt(pBidRealVolume, lQuoteChangeWriter)
				EncodingUtil.Encode7BitInt(pOfferRealVolume, lQuoteChangeWriter)
				EncodingUtil.Encode7BitLong(lQuoteChangeStream.Length, moWriter)
				moWriter.Write(lQuoteChangeStream.ToArray())

				lQuoteChangeWriter.Close()
				lMktState.BidRealVolume = pBidRealVolume
				lMktState.OfferRealVolume = pOfferRealVolume
				lMktState.LastTimeTicks = pTimeTicks
				moWriter.Flush()
			End If

		Else
			' Not required
		End If
	End Sub

	Public Overrides Sub SaveSettlement(psMarketID As String, pTimeTicks As Long, _
	  pSettlementPrice As Price, _
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)

		' Same TickPriceEncoding dispatch: op code 101 for ticks, 107 for increments.
		If (menOptions And ChartFormat.Options.TickPriceEncoding) = ChartFormat.Options.TickPriceEncoding Then
			SaveSettlementTick(psMarketID, pTimeTicks, pSettlementPrice, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)
		Else
			SaveSettlementPrice(psMarketID, pTimeTicks, pSettlementPrice, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)
		End If
	End Sub

	''' <summary>
	''' The settlement record carries an absolute price, not a delta. It is written on every call,
	''' without comparing against the stored SettlementPrice.
	''' </summary>
	Private Sub SaveSettlementPrice(psMarketID As String, pTimeTicks As Long, _
	  pSettlementPrice As Price, _
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)
		Dim lngSettlementPrice As Decimal

		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)

		' Header change is written first, so the conversion below uses current settings and any
		' new settings are already in the stream.
		CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

		' May be fractional. The absolute encoding covers both whole and fractional values with
		' one op code.
		lngSettlementPrice = pSettlementPrice.ToIncrements(lMktState.IMarketConversion)

		Dim lSettlementStream = New MemoryStream(&H100)
		Dim lSettlementWriter = New BinaryWriter(lSettlementStream, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(107, lSettlementWriter)    'DataOp.SETTLEMENT
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lSettlementWriter)
		EncodingUtil.EncodeDecimal(lngSettlementPrice, lSettlementWriter)
		EncodingUtil.Encode7BitLong(lSettlementStream.Length, moWriter)
		moWriter.Write(lSettlementStream.ToArray())

		lSettlementWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		' The stored settlement does not feed into the written value. Only the time baseline
		' affects later records.
		lMktState.SettlementPrice = pSettlementPrice
		moWriter.Flush()
	End Sub

	''' <summary>
	''' Tick-encoded settlement: price rounded down to the grid, ticks divided by Numerator, op code
	''' 101, written on every call.
	''' </summary>
	<Obsolete("Not needed when all clients are on 4.7", False)>
	Private Sub SaveSettlementTick(psMarketID As String, pTimeTicks As Long, _
	  pSettlementPrice As Price, _
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)
		Dim intSettlementPrice As Integer

		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)

		CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

		intSettlementPrice = pSettlementPrice.RoundDown(lMktState.IMarketConversion).ToTicks(lMktState.IMarketConversion)

		Dim lSettlementStream = New MemoryStream(&H100)
		Dim lSettlementWriter = New BinaryWriter(lSettlementStream, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(101, lSettlementWriter)    'DataOp.SETTLEMENT_TICK_PRICE
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lSettlementWriter)
		' Example: 2500 ticks with Numerator 25 writes 100.
		EncodingUtil.Encode7BitInt(intSettlementPrice \ lMktState.Numerator, lSettlementWriter)
		EncodingUtil.Encode7BitLong(lSettlementStream.Length, moWriter)
		moWriter.Write(lSettlementStream.ToArray())

		lSettlementWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		lMktState.SettlementPrice = pSettlementPrice
		moWriter.Flush()
	End Sub

	Public Overrides Sub SaveHeldSettlement(psMarketID As String, pTimeTicks As Long, _
	  pSettlementHeldPrice As Price, _
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)

		' Same dispatch for held settlements: op code 102 for ticks, 108 for increments.
		If (menOptions And ChartFormat.Options.TickPriceEncoding) = ChartFormat.Options.TickPriceEncoding Then
			SaveHeldSettlementTick(psMarketID, pTimeTicks, pSettlementHeldPrice, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)
		Else
			SaveHeldSettlementPrice(psMarketID, pTimeTicks, pSettlementHeldPrice, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)
		End If
	End Sub

	''' <summary>
	''' Same shape as the increment-encoded settlement, with op code 108. It writes the absolute
	''' held price on every call.
	''' </summary>
	Private Sub SaveHeldSettlementPrice(psMarketID As String, pTimeTicks As Long, _
	  pSettlementHeldPrice As Price, _
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)
		Dim lngSettlementHeldPrice As Decimal

		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)

		CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

		lngSettlementHeldPrice = pSettlementHeldPrice.ToIncrements(lMktState.IMarketConversion)

		Dim lSettlementHeldStream = New MemoryStream(&H100)
		Dim lSettlementHeldWriter = New BinaryWriter(lSettlementHeldStream, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(108, lSettlementHeldWriter)    'DataOp.SETTLEMENTHELD
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lSettlementHeldWriter)
		EncodingUtil.EncodeDecimal(lngSettlementHeldPrice, lSettlementHeldWriter)
		EncodingUtil.Encode7BitLong(lSettlementHeldStream.Length, moWriter)
		moWriter.Write(lSettlementHeldStream.ToArray())

		lSettlementHeldWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		lMktState.SettlementHeldPrice = pSettlementHeldPrice
		moWriter.Flush()
	End Sub

	''' <summary>
	''' Tick-encoded held settlement: rounded down, ticks divided by Numerator, op code 102.
	''' </summary>
	<Obsolete("Not needed when all clients are on 4.7", False)>
	Private Sub SaveHeldSettlementTick(psMarketID As String, pTimeTicks As Long, _
	  pSettlementHeldPrice As Price, _
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)
		Dim intSettlementHeldPrice As Integer

		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)

		CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

		intSettlementHeldPrice = pSettlementHeldPrice.RoundDown(lMktState.IMarketConversion).ToTicks(lMktState.IMarketConversion)

		Dim lSettlementHeldStream = New MemoryStream(&H100)
		Dim lSettlementHeldWriter = New BinaryWriter(lSettlementHeldStream, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(102, lSettlementHeldWriter)    'DataOp.SETTLEMENTHELD_TICK_PRICE
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lSettlementHeldWriter)
		EncodingUtil.Encode7BitInt(intSettlementHeldPrice \ lMktState.Numerator, lSettlementHeldWriter)
		EncodingUtil.Encode7BitLong(lSettlementHeldStream.Length, moWriter)
		moWriter.Write(lSettlementHeldStream.ToArray())

		lSettlementHeldWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		lMktState.SettlementHeldPrice = pSettlementHeldPrice
		moWriter.Flush()
	End Sub

	''' <summary>
	''' Cleared volume carries no price, so there is no header-change check. It is written on every
	''' call even if the value has not changed.
	''' </summary>
	Public Overrides Sub SaveClearedVolume(psMarketID As String, pTimeTicks As Long, _
	  piClearedVolume As Integer)
		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)

		Dim lVolumeClearedStream = New MemoryStream(&H100)
		Dim lVolumeCClearedWriter = New BinaryWriter(lVolumeClearedStream, System.Text.Encoding.UTF8)
		' Payload: op code, time delta, volume. The stored ClearedVolume is not compared first.
		EncodingUtil.Encode7BitInt(103, lVolumeCClearedWriter)   'DataOp.VOLUMECLEARED
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lVolumeCClearedWriter)
		EncodingUtil.Encode7BitInt(piClearedVolume, lVolumeCClearedWriter)
		EncodingUtil.Encode7BitLong(lVolumeClearedStream.Length, moWriter)
		moWriter.Write(lVolumeClearedStream.ToArray())

		lVolumeCClearedWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		lMktState.ClearedVolume = piClearedVolume
		moWriter.Flush()
	End Sub

	''' <summary>
	''' Same shape as the cleared-volume record, with op code 104 and the open-interest count.
	''' </summary>
	Public Overrides Sub SaveOpenInterest(psMarketID As String, pTimeTicks As Long, _
	  piOpenInterest As Integer)
		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)

		Dim lOpenInterestStream = New MemoryStream(&H100)
		Dim lOpenInterestWriter = New BinaryWriter(lOpenInterestStream, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(104, lOpenInterestWriter)   'DataOp.OPENINTEREST
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lOpenInterestWriter)
		EncodingUtil.Encode7BitInt(piOpenInterest, lOpenInterestWriter)
		EncodingUtil.Encode7BitLong(lOpenInterestStream.Length, moWriter)
		moWriter.Write(lOpenInterestStream.ToArray())

		lOpenInterestWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		lMktState.OpenInterest = piOpenInterest
		moWriter.Flush()
	End Sub

	Public Overrides Sub SaveVWAP(psMarketID As String, pTimeTicks As Long, _
	  pVWAPrice As Price, _
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)

		' Same dispatch for VWAP: op code 105 for ticks, 109 for increments.
		If (menOptions And ChartFormat.Options.TickPriceEncoding) = ChartFormat.Options.TickPriceEncoding Then
			SaveVWAPTick(psMarketID, pTimeTicks, pVWAPrice, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)
		Else
			SaveVWAPPrice(psMarketID, pTimeTicks, pVWAPrice, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)
		End If
	End Sub

	''' <summary>
	''' Writes the VWAP as an absolute increment value under op code 109 on every call, after any
	''' header change.
	''' </summary>
	Private Sub SaveVWAPPrice(psMarketID As String, pTimeTicks As Long,
	  pVWAPrice As Price,
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)

		Dim lngVWAPrice As Decimal

		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)

		CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

		lngVWAPrice = pVWAPrice.ToIncrements(lMktState.IMarketConversion)

		Dim lVWAPStream = New MemoryStream(&H100)
		Dim lVWAPWriter = New BinaryWriter(lVWAPStream, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(109, lVWAPWriter)    'DataOp.VWAP
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lVWAPWriter)
		EncodingUtil.EncodeDecimal(lngVWAPrice, lVWAPWriter)
		EncodingUtil.Encode7BitLong(lVWAPStream.Length, moWriter)
		moWriter.Write(lVWAPStream.ToArray())

		lVWAPWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		lMktState.VWAPrice = pVWAPrice
		moWriter.Flush()
	End Sub

	''' <summary>
	''' Tick-encoded VWAP: the price is rounded down to the grid and written under op code 105.
	''' </summary>
	<Obsolete("Not needed when all clients are on 4.7", False)>
	Private Sub SaveVWAPTick(psMarketID As String, pTimeTicks As Long,
	  pVWAPrice As Price,
	  pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)

		Dim intVWAPrice As Integer

		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)

		CheckForDataChange(lMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)

		intVWAPrice = pVWAPrice.RoundDown(lMktState.IMarketConversion).ToTicks(lMktState.IMarketConversion)

		Dim lVWAPStream = New MemoryStream(&H100)
		Dim lVWAPWriter = New BinaryWriter(lVWAPStream, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(105, lVWAPWriter)    'DataOp.VWAP_TICK_PRICE
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lVWAPWriter)
		' The value written is the tick count returned by ToTicks.
		EncodingUtil.Encode7BitInt(intVWAPrice, lVWAPWriter)
		EncodingUtil.Encode7BitLong(lVWAPStream.Length, moWriter)
		moWriter.Write(lVWAPStream.ToArray())

		lVWAPWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		lMktState.VWAPrice = pVWAPrice
		moWriter.Flush()
	End Sub

	''' <summary>
	''' RFQ record: the side is mapped into trade attribute flags, then the volume follows. There is
	''' no price, so no header-change check.
	''' </summary>
	Public Overrides Sub SaveRFQ(psMarketID As String, pTimeTicks As Long, _
	  pBuySell As BuySell, pVolume As Integer)
		WriteSOF()
		Dim lMktState = GetMarketState(psMarketID)
		Dim lAttributes As ChartFormat.TradeAttributes = ChartFormat.TradeAttributes.None
		' Buy maps to AtBid and Sell to AtOffer. Any other BuySell value leaves the flags at None.
		Select Case pBuySell
			Case BuySell.Buy
				lAttributes = lAttributes Or ChartFormat.TradeAttributes.AtBid
			Case BuySell.Sell
				lAttributes = lAttributes Or ChartFormat.TradeAttributes.AtOffer
		End Select

		Dim lRFQStream = New MemoryStream(&H100)
		Dim lRFQWriter = New BinaryWriter(lRFQStream, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(106, lRFQWriter)   'DataOp.RFQ
		EncodingUtil.Encode7BitLong(pTimeTicks - lMktState.LastTimeTicks, lRFQWriter)
		EncodingUtil.Encode7BitInt(lAttributes, lRFQWriter)
		EncodingUtil.Encode7BitInt(pVolume, lRFQWriter)
		EncodingUtil.Encode7BitLong(lRFQStream.Length, moWriter)
		moWriter.Write(lRFQStream.ToArray())

		lRFQWriter.Close()
		lMktState.LastTimeTicks = pTimeTicks
		moWriter.Flush()
	End Sub

	'-----------------------------------

	Protected Friend Overrides Sub SaveCurrentBar(poMktState As ChartDataState)
		' Same dispatch for flushing the current bar: op codes 21 and 22 for ticks, 65 and 66 for
		' increments.
		If (menOptions And ChartFormat.Options.TickPriceEncoding) = ChartFormat.Options.TickPriceEncoding Then
			SaveCurrentBarTick(poMktState)
		Else
			SaveCurrentBarPrice(poMktState)
		End If
	End Sub

	''' <summary>
	''' Writes the current bar from the market state. Nothing is written unless the bar has a close
	''' time and volume, so an empty bar leaves both the stream and LastBarStartTime unchanged.
	''' </summary>
	Private Sub SaveCurrentBarPrice(poMktState As ChartDataState)
		If poMktState.BarCloseTime > 0 AndAlso poMktState.BarVolume > 0 Then
			WriteSOF()
			Dim lngLowPrice As Decimal, lngOpenPrice As Decimal
			Dim lngHighPrice As Decimal, lngClosePrice As Decimal

			' All four prices are converted to increments, but only the low decides which form is
			' used below.
			lngLowPrice = poMktState.BarLowPrice.ToIncrements(poMktState.IMarketConversion)
			lngOpenPrice = poMktState.BarOpenPrice.ToIncrements(poMktState.IMarketConversion)
			lngHighPrice = poMktState.BarHighPrice.ToIncrements(poMktState.IMarketConversion)
			lngClosePrice = poMktState.BarClosePrice.ToIncrements(poMktState.IMarketConversion)

			Dim lFullAggStream = New MemoryStream(&H200)
			Dim lFullAggWriter = New BinaryWriter(lFullAggStream, System.Text.Encoding.UTF8)

			' A whole low selects the compact form: open, high and close as offsets from the low,
			' and the low as a delta from the previous bar's low. Example: previous low 98; low
			' 100, open 102, high 105, close 101 writes 2, 5, 2, 1.
			If (lngLowPrice Mod 1) = 0 Then
				EncodingUtil.Encode7BitInt(65, lFullAggWriter)   'DataOp.TICKPRICE_10_AGG
				' Time runs from the previous bar baseline to this bar's close. The baseline is
				' then moved to this close.
				EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.LastBarStartTime, lFullAggWriter)
				EncodingUtil.EncodeDecimal(lngOpenPrice - lngLowPrice, lFullAggWriter)
				EncodingUtil.EncodeDecimal(lngHighPrice - lngLowPrice, lFullAggWriter)
				' Only this field uses the cross-bar baseline. The other three prices are relative
				' to this bar's own low.
				EncodingUtil.EncodeDecimal(lngLowPrice - poMktState.LastBarLowPriceIncrements, lFullAggWriter)
				EncodingUtil.EncodeDecimal(lngClosePrice - lngLowPrice, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarVolume, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTrades, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, lFullAggWriter)
				poMktState.LastBarLowPriceIncrements = lngLowPrice    'Need to preserve the last price in Increments as it is what is written
			Else
				' A fractional low writes all four prices absolutely and leaves
				' LastBarLowPriceIncrements at the last whole low.
				EncodingUtil.Encode7BitInt(66, lFullAggWriter)   'DataOp.TICKPRICE_DEC_AGG
				EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.LastBarStartTime, lFullAggWriter)
				EncodingUtil.EncodeDecimal(lngOpenPrice, lFullAggWriter)
				EncodingUtil.EncodeDecimal(lngHighPrice, lFullAggWriter)
				EncodingUtil.EncodeDecimal(lngLowPrice, lFullAggWriter)
				EncodingUtil.EncodeDecimal(lngClosePrice, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarVolume, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTrades, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, lFullAggWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, lFullAggWriter)
			End If
			' Bar volumes and trade counts follow the prices in both forms, written as plain 7-bit
			' integers.
			EncodingUtil.Encode7BitLong(lFullAggStream.Length, moWriter)
			moWriter.Write(lFullAggStream.ToArray())

			lFullAggWriter.Close()
			' The next bar's time delta is measured from this bar's close time.
			poMktState.LastBarStartTime = poMktState.BarCloseTime
			moWriter.Flush()
		End If
	End Sub

	''' <summary>
	''' Tick-encoded bar. The low moves by whole increments from LastBarLowTicks (op code 21 up, 22
	''' down or unchanged). Open, high and close are written as whole increments above the low.
	''' Empty bars are skipped as in the increment form.
	''' </summary>
	<Obsolete("Not needed when all clients are on 4.7", False)>
	Private Sub SaveCurrentBarTick(poMktState As ChartDataState)
		If poMktState.BarCloseTime > 0 AndAlso poMktState.BarVolume > 0 Then
			WriteSOF()
			Dim intLowPrice As Integer, intOpenPrice As Integer
			Dim intHighPrice As Integer, intClosePrice As Integer

			' All four prices are rounded down to the grid before conversion to ticks.
			intLowPrice = poMktState.BarLowPrice.RoundDown(poMktState.IMarketConversion).ToTicks(poMktState.IMarketConversion)
			intHighPrice = poMktState.BarHighPrice.RoundDown(poMktState.IMarketConversion).ToTicks(poMktState.IMarketConversion)
			intClosePrice = poMktState.BarClosePrice.RoundDown(poMktState.IMarketConversion).ToTicks(poMktState.IMarketConversion)
			intOpenPrice = poMktState.BarOpenPrice.RoundDown(poMktState.IMarketConversion).ToTicks(poMktState.IMarketConversion)

			' Example: LastBarLowTicks 400, low at 450 ticks, Numerator 25 gives 2 under op code
			' 21. A low at 350 gives -2, written as 2 under op code 22.
			Dim intTicksDelta As Integer = (intLowPrice - poMktState.LastBarLowTicks) \ poMktState.Numerator
			Dim lFullAggMinStream = New MemoryStream(&H200)
			Dim lFullAggMinWriter = New BinaryWriter(lFullAggMinStream, System.Text.Encoding.UTF8)
			If intTicksDelta > 0 Then
				EncodingUtil.Encode7BitInt(21, lFullAggMinWriter)    'DataOp.TICK_UP_AGG_MIN
				EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.LastBarStartTime, lFullAggMinWriter)
				' Offsets from the low are non-negative whenever the low is the bar's minimum.
				' Example: open 500, low 450, Numerator 25 writes 2.
				EncodingUtil.Encode7BitInt((intOpenPrice - intLowPrice) \ poMktState.Numerator, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt((intHighPrice - intLowPrice) \ poMktState.Numerator, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(intTicksDelta, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt((intClosePrice - intLowPrice) \ poMktState.Numerator, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarVolume, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTrades, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, lFullAggMinWriter)
			Else
				EncodingUtil.Encode7BitInt(22, lFullAggMinWriter)    'DataOp.TICK_DOWN_AGG_MIN
				EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.LastBarStartTime, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt((intOpenPrice - intLowPrice) \ poMktState.Numerator, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt((intHighPrice - intLowPrice) \ poMktState.Numerator, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(-1 * intTicksDelta, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt((intClosePrice - intLowPrice) \ poMktState.Numerator, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarVolume, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTrades, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, lFullAggMinWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, lFullAggMinWriter)
			End If
			EncodingUtil.Encode7BitLong(lFullAggMinStream.Length, moWriter)
			moWriter.Write(lFullAggMinStream.ToArray())

			lFullAggMinWriter.Close()
			poMktState.LastBarStartTime = poMktState.BarCloseTime
			' Undivided low ticks are kept as the next bar's baseline.
			poMktState.LastBarLowTicks = intLowPrice
			moWriter.Flush()
		End If
	End Sub

	''' <summary>
	''' Same dispatch for tick-change records: op codes 14 and 15 for ticks, 140 and 141 for
	''' increments.
	''' </summary>
	Protected Friend Overrides Sub SaveCurrentTickChange(poMktState As ChartDataState)
		If (menOptions And ChartFormat.Options.TickPriceEncoding) = ChartFormat.Options.TickPriceEncoding Then
			SaveCurrentTickChangeTick(poMktState)
		Else
			SaveCurrentTickChangePrice(poMktState)
		End If
	End Sub

	''' <summary>
	''' Writes the current tick-change aggregate: start time, duration, close price, volumes and
	''' trade counts. As with bars, a missing close time or zero volume writes nothing.
	''' </summary>
	Private Sub SaveCurrentTickChangePrice(poMktState As ChartDataState)
		If poMktState.BarCloseTime > 0 AndAlso poMktState.BarVolume > 0 Then
			WriteSOF()
			Dim lngClosePrice As Decimal

			' Only the close price is encoded. A tick-change record has no open, high or low.
			lngClosePrice = poMktState.BarClosePrice.ToIncrements(poMktState.IMarketConversion)

			Dim lTickChangeStream = New MemoryStream(&H200)
			Dim lTickChangeWriter = New BinaryWriter(lTickChangeStream, System.Text.Encoding.UTF8)
			' A whole close is written as a delta from LastPriceIncrements (140). A fractional
			' close is written in full (141) and leaves that baseline alone.
			If (lngClosePrice Mod 1) = 0 Then
				EncodingUtil.Encode7BitInt(140, lTickChangeWriter)  'DataOp.TICK_CHANGE_CLOSE_PRICE_10
				' Two time fields: the gap from the previous baseline to this start, then the
				' length from start to close. Example: LastBarStartTime 1000, start 1200, close
				' 1500 writes 200 and then 300.
				EncodingUtil.Encode7BitLong(poMktState.BarStartTime - poMktState.LastBarStartTime, lTickChangeWriter)
				EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.BarStartTime, lTickChangeWriter)
				' Uses the same LastPriceIncrements field as the Tick trade encoder in
				' SaveTradePrice, so both record kinds chain from one whole-price baseline per
				' market.
				EncodingUtil.EncodeDecimal(lngClosePrice - poMktState.LastPriceIncrements, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTrades, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, lTickChangeWriter)
				poMktState.LastPriceIncrements = lngClosePrice    'Need to preserve the last price in Increments as it is what is written
			Else
				EncodingUtil.Encode7BitInt(141, lTickChangeWriter)  'DataOp.TICK_CHANGE_CLOSE_PRICE_DEC
				EncodingUtil.Encode7BitLong(poMktState.BarStartTime - poMktState.LastBarStartTime, lTickChangeWriter)
				EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.BarStartTime, lTickChangeWriter)
				EncodingUtil.EncodeDecimal(lngClosePrice, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTrades, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, lTickChangeWriter)
			End If
			EncodingUtil.Encode7BitLong(lTickChangeStream.Length, moWriter)
			moWriter.Write(lTickChangeStream.ToArray())

			lTickChangeWriter.Close()
			' The baseline moves to the close time, so the next start delta is the gap since this
			' close.
			poMktState.LastBarStartTime = poMktState.BarCloseTime
			moWriter.Flush()
		End If
	End Sub

	''' <summary>
	''' Tick-encoded tick change: the close is written as a whole-increment move from LastTicks (op
	''' code 14 up, 15 down or unchanged), with the same two time fields and counts.
	''' </summary>
	<Obsolete("Not needed when all clients are on 4.7", False)>
	Private Sub SaveCurrentTickChangeTick(poMktState As ChartDataState)
		If poMktState.BarCloseTime > 0 AndAlso poMktState.BarVolume > 0 Then
			WriteSOF()
			Dim intClosePrice As Integer

			intClosePrice = poMktState.BarClosePrice.RoundDown(poMktState.IMarketConversion).ToTicks(poMktState.IMarketConversion)

			' Example: LastTicks 300, close at 250 ticks, Numerator 25 gives -2, written as 2
			' under op code 15.
			Dim intTicksDelta As Integer = (intClosePrice - poMktState.LastTicks) \ poMktState.Numerator
			Dim lTickChangeStream = New MemoryStream(&H200)
			Dim lTickChangeWriter = New BinaryWriter(lTickChangeStream, System.Text.Encoding.UTF8)
			If intTicksDelta > 0 Then
				EncodingUtil.Encode7BitInt(14, lTickChangeWriter)    'DataOp.TICK_UP_CHANGE
				EncodingUtil.Encode7BitLong(poMktState.BarStartTime - poMktState.LastBarStartTime, lTickChangeWriter)
				EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.BarStartTime, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(intTicksDelta, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTrades, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, lTickChangeWriter)
			Else
				EncodingUtil.Encode7BitInt(15, lTickChangeWriter)  'DataOp.TICK_DOWN_CHANGE
				EncodingUtil.Encode7BitLong(poMktState.BarStartTime - poMktState.LastBarStartTime, lTickChangeWriter)
				EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.BarStartTime, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(-1 * intTicksDelta, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTrades, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, lTickChangeWriter)
				EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, lTickChangeWriter)
			End If
			EncodingUtil.Encode7BitLong(lTickChangeStream.Length, moWriter)
			moWriter.Write(lTickChangeStream.ToArray())

			lTickChangeWriter.Close()
			poMktState.LastBarStartTime = poMktState.BarCloseTime
			' Uses the same LastTicks field as SaveTradeTick, so raw tick trades and tick-change
			' records share one price baseline.
			poMktState.LastTicks = intClosePrice
			moWriter.Flush()
		End If
	End Sub

	''' <summary>
	''' Same dispatch for TPO sets: op codes 30 to 35 for ticks, 190 to 195 for increments.
	''' </summary>
	Protected Friend Overrides Sub SaveCurrentTPOSet(poMktState As ChartDataState)
		If (menOptions And ChartFormat.Options.TickPriceEncoding) = ChartFormat.Options.TickPriceEncoding Then
			SaveCurrentTPOSetTick(poMktState)
		Else
			SaveCurrentTPOSetPrice(poMktState)
		End If
	End Sub

	''' <summary>
	''' Writes one base record and then one record per pending price level. It requires a start time
	''' and at least one pending entry.
	''' </summary>
	Private Sub SaveCurrentTPOSetPrice(poMktState As ChartDataState)
		If poMktState.TPOStartTime > 0 AndAlso poMktState.PendingTPOs IsNot Nothing _
		  AndAlso poMktState.PendingTPOs.Count > 0 Then
			WriteSOF()
			Dim lngTPOBase As Decimal
			' Base price in increments. Every level below is written as an offset from it.
			lngTPOBase = poMktState.TPOBasePrice.ToIncrements(poMktState.IMarketConversion)

			Dim lTPOPriceStream = New MemoryStream(&H40)
			Dim lTPOPriceWriter = New BinaryWriter(lTPOPriceStream, System.Text.Encoding.UTF8)
			' A whole base is written as a delta from the previous whole base (190). A fractional
			' base is written in full (191) and leaves LastTPOBaseIncrements unchanged.
			If (lngTPOBase Mod 1) = 0 Then
				EncodingUtil.Encode7BitInt(190, lTPOPriceWriter)    'DataOp.TICKPRICE_10_TPO_BASE
				EncodingUtil.Encode7BitLong(poMktState.TPOStartTime - poMktState.LastTPOStartTime, lTPOPriceWriter)
				EncodingUtil.EncodeDecimal(lngTPOBase - poMktState.LastTPOBaseIncrements, lTPOPriceWriter)
				poMktState.LastTPOBaseIncrements = lngTPOBase
			Else
				EncodingUtil.Encode7BitInt(191, lTPOPriceWriter)    'DataOp.TICKPRICE_DEC_TPO_BASE
				EncodingUtil.Encode7BitLong(poMktState.TPOStartTime - poMktState.LastTPOStartTime, lTPOPriceWriter)
				EncodingUtil.EncodeDecimal(lngTPOBase, lTPOPriceWriter)
			End If
			' The base record is framed and written on its own, ahead of the level records.
			EncodingUtil.Encode7BitLong(lTPOPriceStream.Length, moWriter)
			moWriter.Write(lTPOPriceStream.ToArray())
			lTPOPriceWriter.Close()

			' One record per level, in the dictionary's enumeration order. Level records carry no
			' time field; only the base record holds TPOStartTime.
			For Each lTPOVal In poMktState.PendingTPOs.Values
				Dim lngTPOPrice As Decimal
				lTPOPriceStream = New MemoryStream(&H100)
				lTPOPriceWriter = New BinaryWriter(lTPOPriceStream, System.Text.Encoding.UTF8)
				' Open and close are the same for every level but are recomputed on each pass of
				' the loop.
				Dim lngOpenPrice = poMktState.TPOOpenPrice.ToIncrements(poMktState.IMarketConversion)
				Dim lngClosePrice = poMktState.TPOClosePrice.ToIncrements(poMktState.IMarketConversion)

				lngTPOPrice = lTPOVal.Price.ToIncrements(poMktState.IMarketConversion)
				' Tag rules: a level equal to both open and close gets 195, open only gets 193,
				' close only gets 194, anything else gets 192. Example: open 100, close 100 gives
				' level 100 the tag 195.
				If lngTPOPrice = lngOpenPrice AndAlso lngTPOPrice = lngClosePrice Then  'Open and Close on same price
					EncodingUtil.Encode7BitInt(195, lTPOPriceWriter)  'DataOp.TICKPRICE_SNGL_TPO
				ElseIf lngTPOPrice = lngOpenPrice Then
					EncodingUtil.Encode7BitInt(193, lTPOPriceWriter)  'DataOp.TICKPRICE_OPEN_TPO
				ElseIf lngTPOPrice = lngClosePrice Then
					EncodingUtil.Encode7BitInt(194, lTPOPriceWriter)  'DataOp.TICKPRICE_CLOSE_TPO
				Else
					EncodingUtil.Encode7BitInt(192, lTPOPriceWriter)  'DataOp.TICKPRICE_TPO
				End If
				' Offset from the base in increments, even when the base itself was written
				' absolutely. Example: base 100, level 104 writes 4.
				EncodingUtil.EncodeDecimal(lngTPOPrice - lngTPOBase, lTPOPriceWriter)
				EncodingUtil.Encode7BitInt(lTPOVal.Volume, lTPOPriceWriter)
				EncodingUtil.Encode7BitInt(lTPOVal.BidVolume, lTPOPriceWriter)
				EncodingUtil.Encode7BitInt(lTPOVal.OfferVolume, lTPOPriceWriter)
				EncodingUtil.Encode7BitLong(lTPOPriceStream.Length, moWriter)
				moWriter.Write(lTPOPriceStream.ToArray())
				lTPOPriceWriter.Close()
			Next lTPOVal
			' The time baseline moves only when a set was actually written.
			poMktState.LastTPOStartTime = poMktState.TPOStartTime
			moWriter.Flush()
		End If
		' The pending set is replaced on every call, including when nothing was written (for
		' example TPOStartTime 0 with entries present), so those entries are dropped.
		poMktState.PendingTPOs = New Dictionary(Of Price, ChartFormat.TPOValue)
	End Sub

	''' <summary>
	''' Tick-encoded TPO set. The base moves by whole increments from LastTPOBaseTicks (op code 30
	''' up, 31 down or unchanged), and levels are tagged 32 to 35 with tick offsets divided by
	''' Numerator. The pending set is always reset.
	''' </summary>
	<Obsolete("Not needed when all clients are on 4.7", False)>
	Private Sub SaveCurrentTPOSetTick(poMktState As ChartDataState)
		If poMktState.TPOStartTime > 0 AndAlso poMktState.PendingTPOs IsNot Nothing _
		  AndAlso poMktState.PendingTPOs.Count > 0 Then
			WriteSOF()
			Dim lTPOBase As Price
			Dim intTPOBase As Integer
			lTPOBase = poMktState.TPOBasePrice.RoundDown(poMktState.IMarketConversion)
			intTPOBase = lTPOBase.ToTicks(poMktState.IMarketConversion)

			Dim lTPOPriceStream = New MemoryStream(&H40)
			Dim lTPOPriceWriter = New BinaryWriter(lTPOPriceStream, System.Text.Encoding.UTF8)
			' An equal base takes the down op code with a value of 0.
			If intTPOBase > poMktState.LastTPOBaseTicks Then
				EncodingUtil.Encode7BitInt(30, lTPOPriceWriter)    'DataOp.TICK_UP_TPO_AMT
				EncodingUtil.Encode7BitLong(poMktState.TPOStartTime - poMktState.LastTPOStartTime, lTPOPriceWriter)
				EncodingUtil.Encode7BitInt((intTPOBase - poMktState.LastTPOBaseTicks) \ poMktState.Numerator, lTPOPriceWriter)
			Else
				EncodingUtil.Encode7BitInt(31, lTPOPriceWriter)    'DataOp.TICK_DOWN_TPO_AMT
				EncodingUtil.Encode7BitLong(poMktState.TPOStartTime - poMktState.LastTPOStartTime, lTPOPriceWriter)
				' In VB, * binds before \, so the difference is negated first and then divided.
				' Truncation toward zero gives the size of the drop. Example: last 500, base 450,
				' Numerator 25 gives 50 \ 25 = 2.
				EncodingUtil.Encode7BitInt(-1 * (intTPOBase - poMktState.LastTPOBaseTicks) \ poMktState.Numerator, lTPOPriceWriter)
			End If
			EncodingUtil.Encode7BitLong(lTPOPriceStream.Length, moWriter)
			moWriter.Write(lTPOPriceStream.ToArray())
			lTPOPriceWriter.Close()

			For Each lTPOVal In poMktState.PendingTPOs.Values
				Dim lTPOPrice As Price
				Dim intTPOPrice As Integer

				lTPOPriceStream = New MemoryStream(&H100)
				lTPOPriceWriter = New BinaryWriter(lTPOPriceStream, System.Text.Encoding.UTF8)
				Dim intOpenPrice = poMktState.TPOOpenPrice.RoundDown(poMktState.IMarketConversion).ToTicks(poMktState.IMarketConversion)
				Dim intClosePrice = poMktState.TPOClosePrice.RoundDown(poMktState.IMarketConversion).ToTicks(poMktState.IMarketConversion)

				' Level prices are rounded down like the base, so offsets stay on the same grid.
				lTPOPrice = lTPOVal.Price.RoundDown(poMktState.IMarketConversion)
				intTPOPrice = lTPOPrice.ToTicks(poMktState.IMarketConversion)
				' Same tagging rules as the increment form: 35 for open and close together, 33 for
				' open, 34 for close, 32 otherwise.
				If intTPOPrice = intOpenPrice AndAlso intTPOPrice = intClosePrice Then  'Open and Close on same price
					EncodingUtil.Encode7BitInt(35, lTPOPriceWriter)  'DataOp.TICK_SNGL_TPO
				ElseIf intTPOPrice = intOpenPrice Then
					EncodingUtil.Encode7BitInt(33, lTPOPriceWriter)  'DataOp.TICK_OPEN_TPO
				ElseIf intTPOPrice = intClosePrice Then
					EncodingUtil.Encode7BitInt(34, lTPOPriceWriter)  'DataOp.TICK_CLOSE_TPO
				Else
					EncodingUtil.Encode7BitInt(32, lTPOPriceWriter)  'DataOp.TICK_TPO
				End If
				' Example: base 400, level at 450 ticks, Numerator 25 writes 2.
				EncodingUtil.Encode7BitInt((intTPOPrice - intTPOBase) \ poMktState.Numerator, lTPOPriceWriter)
				EncodingUtil.Encode7BitInt(lTPOVal.Volume, lTPOPriceWriter)
				EncodingUtil.Encode7BitInt(lTPOVal.BidVolume, lTPOPriceWriter)
				EncodingUtil.Encode7BitInt(lTPOVal.OfferVolume, lTPOPriceWriter)
				EncodingUtil.Encode7BitLong(lTPOPriceStream.Length, moWriter)
				moWriter.Write(lTPOPriceStream.ToArray())
				lTPOPriceWriter.Close()
			Next lTPOVal
			poMktState.LastTPOStartTime = poMktState.TPOStartTime
			' Undivided base ticks are stored as the next set's baseline.
			poMktState.LastTPOBaseTicks = intTPOBase
			moWriter.Flush()
		End If
		poMktState.PendingTPOs = New Dictionary(Of Price, ChartFormat.TPOValue)
	End Sub

	''' <summary>
	''' Emits HDR_CHNG when any of the six price settings differs from those stored for the market,
	''' and otherwise writes nothing. The save methods call it before converting any price.
	''' </summary>
	Protected Overrides Sub CheckForDataChange(poMktState As ChartDataState, pMinPriceIncrement As Price, pDecimals As Integer,
	  pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)
		' MinCabPrice is compared with Nullable.Equals, so two Nothing values count as equal and a
		' value against Nothing counts as a change. The other five fields are compared with <>.
		If poMktState.MinPriceIncrement <> pMinPriceIncrement _
		  OrElse poMktState.Decimals <> pDecimals OrElse poMktState.PriceCode <> pPriceCode _
		  OrElse poMktState.TickValue <> pTickValue OrElse poMktState.VTT <> pVTT _
		  OrElse Not Nullable.Equals(poMktState.MinCabPrice, pMinCabPrice) Then

			' Ensures the stream header goes out first when a header change is the first record.
			WriteSOF()
			Dim lHeaderStream = New MemoryStream(&H800)
			Dim lHeaderWriter = New BinaryWriter(lHeaderStream, System.Text.Encoding.UTF8)
			EncodingUtil.Encode7BitInt(2, lHeaderWriter)  'DataOp.HDR_CHNG
			' The market ID comes from the state, not from an argument. BinaryWriter.Write(String)
			' rejects Nothing, so MarketID, pPriceCode and pVTT must all be set here.
			lHeaderWriter.Write(poMktState.MarketID)
			' Numerator and denominator are derived from the increment and decimals. The raw
			' decimals and increment are also written at the end of the record.
			EncodingUtil.Encode7BitInt(Price.MinPriceIncrementToNumerator(pMinPriceIncrement, pDecimals), lHeaderWriter)
			EncodingUtil.Encode7BitInt(Price.DecimalsToDenominator(pDecimals), lHeaderWriter)
			lHeaderWriter.Write(pPriceCode)
			' The tick value is narrowed from Decimal to an 8-byte Double for the stream.
			lHeaderWriter.Write(CDbl(pTickValue))
			lHeaderWriter.Write(pVTT)
			' The nullable form lets the record carry a missing MinCabPrice.
			EncodingUtil.EncodePriceN(pMinCabPrice, lHeaderWriter)
			EncodingUtil.Encode7BitInt(pDecimals, lHeaderWriter)
			EncodingUtil.EncodePrice(pMinPriceIncrement, lHeaderWriter)
			EncodingUtil.Encode7BitLong(lHeaderStream.Length, moWriter)
			moWriter.Write(lHeaderStream.ToArray())
			lHeaderWriter.Close()
			moWriter.Flush()

			' Stored after writing, so a later call with the same settings emits nothing.
			poMktState.MinPriceIncrement = pMinPriceIncrement
			poMktState.Decimals = pDecimals
			poMktState.PriceCode = pPriceCode
			poMktState.TickValue = pTickValue
			poMktState.VTT = pVTT
			poMktState.MinCabPrice = pMinCabPrice
			' The conversion built for the old settings is cleared. Callers read IMarketConversion
			' only after this method returns.
			poMktState.IMarketConversion = Nothing
		End If
	End Sub

	''' <summary>
	''' Selects the market for the records that follow. On first sight of an ID it writes
	''' SETMARKETKEY with the key and the ID; every call writes NEWREGION with the key. Example: A,
	''' B, A gives SETMARKETKEY 0 A, NEWREGION 0, SETMARKETKEY 1 B, NEWREGION 1, NEWREGION 0.
	''' </summary>
	Protected Overrides Sub SwitchMarket(psMarketID As String)
		Dim lMarketKey As Integer
		Dim lMarketChangeStream As MemoryStream
		Dim lMarketChangeWriter As BinaryWriter

		WriteSOF()

		If Not moMarketKey.TryGetValue(psMarketID, lMarketKey) Then
			' Count is read before Add, so the new key is the next unused integer.
			lMarketKey = moMarketKey.Count
			moMarketKey.Add(psMarketID, lMarketKey)

			Dim lSetMarketKeyStream = New MemoryStream(&H800)
			Dim lSetMarketKeyWriter = New BinaryWriter(lSetMarketKeyStream, System.Text.Encoding.UTF8)
			' Defines the key with the full ID string once. Later switches to the same market send
			' only the integer.
			EncodingUtil.Encode7BitInt(9, lSetMarketKeyWriter)  'DataOp.SETMARKETKEY
			EncodingUtil.Encode7BitInt(lMarketKey, lSetMarketKeyWriter)
			lSetMarketKeyWriter.Write(psMarketID)
			EncodingUtil.Encode7BitLong(lSetMarketKeyStream.Length, moWriter)
			moWriter.Write(lSetMarketKeyStream.ToArray())
			lSetMarketKeyWriter.Close()
		End If

		lMarketChangeStream = New MemoryStream(128)
		lMarketChangeWriter = New BinaryWriter(lMarketChangeStream, System.Text.Encoding.UTF8)
		' Written on every switch, including a switch to the market already selected.
		EncodingUtil.Encode7BitInt(8, lMarketChangeWriter)    'DataOp.NEWREGION
		EncodingUtil.Encode7BitInt(lMarketKey, lMarketChangeWriter)
		EncodingUtil.Encode7BitLong(lMarketChangeStream.Length, moWriter)
		moWriter.Write(lMarketChangeStream.ToArray())

		lMarketChangeWriter.Close()
		moWriter.Flush()
	End Sub

	''' <summary>
	''' Write the start of file information
	''' </summary>
	Private Sub WriteSOF()
		Dim lSOFDataStream As MemoryStream
		Dim lSOFDataWriter As BinaryWriter
		Dim lSOFUserStream As MemoryStream
		Dim lSOFUserWriter As BinaryWriter

		' Runs once per writer through mbSOF. Every record-writing path calls this before writing,
		' so the header precedes all records.
		If mbSOF Then Exit Sub

		' For consolidated output, a MULTIREGION record holding only its op code is placed ahead
		' of the header.
		If Me.Consolidated Then
			lSOFUserStream = New MemoryStream(128)
			lSOFUserWriter = New BinaryWriter(lSOFUserStream, System.Text.Encoding.UTF8)
			EncodingUtil.Encode7BitInt(7, lSOFUserWriter)            'DataOp.MULTIREGION
			EncodingUtil.Encode7BitLong(lSOFUserStream.Length, moWriter)
			moWriter.Write(lSOFUserStream.ToArray())
			lSOFUserWriter.Close()
		End If

		lSOFDataStream = New MemoryStream(128)
		lSOFDataWriter = New BinaryWriter(lSOFDataStream, System.Text.Encoding.UTF8)
		' Header payload: op code, fixed version number, trade date.
		EncodingUtil.Encode7BitInt(1, lSOFDataWriter)            'DataOp.HDR_STR
		' An Integer literal, so BinaryWriter writes a 4-byte Int32 here rather than a 7-bit
		' value.
		lSOFDataWriter.Write(1) 'File Version Number 1
		' The trade date is written as its 8-byte Ticks count.
		lSOFDataWriter.Write(Me.TradeDate.Ticks)
		mbSOF = True    'It is now written
		EncodingUtil.Encode7BitLong(lSOFDataStream.Length, moWriter)
		moWriter.Write(lSOFDataStream.ToArray())
		lSOFDataWriter.Close()
		' Flushed so the header reaches the stream before any record that follows.
		moWriter.Flush()
	End Sub

End Class

End Namespace
