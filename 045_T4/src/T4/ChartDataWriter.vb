' Turns per-market trade, tick and TPO events into aggregated chart state, and writes
' length-prefixed binary chart records. ChartDataWriter keeps one ChartDataState per market ID.
' Its public Save methods look up that state through GetMarketState, report market-definition
' details through CheckForDataChange, and merge the event into the current bucket. When a new time
' bucket or price run begins, the previous one is handed to the SaveCurrentBar,
' SaveCurrentTickChange or SaveCurrentTPOSet hooks, and CloseTradeDay flushes every market and
' resets all state. ChartDataWriterAggr writes each record through a private memory buffer, after
' CheckState has emitted any file, market-definition, trade-date and market header records that
' are due.
Imports System.Collections.Generic
Imports System.IO

Namespace T4

''' <summary>
''' Abstract base class for ChartDataWriterText and ChartDataWriterBin
''' Creates chart data in the given format from aggregated trade or quote data for multiple markets.  
''' Use the Static method to create the given type of chart data writer.
''' </summary>
Public MustInherit Class ChartDataWriter
	Implements IDisposable
	
	''' <summary>
	''' Raw per-event entry points that each concrete writer must implement and encode in its own
	''' format.
	''' </summary>
	Public MustOverride Sub SaveTrade(psMarketID As String, pTimeTicks As Long, pLastTradeVolume As Integer, 
		pLastTradePrice As Price, pTotalTradedVolume As Integer, pMinPriceIncrement As Price, pDecimals As Integer, pPriceCode As String, 
		pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?, pDueToSpread As Boolean, 
		pAtBidOrOffer As BidOffer, parrOrderVolumes As Integer())
	Public MustOverride Sub SaveMarketMode(psMarketID As String, pTimeTicks As Long, pMode As T4.MarketMode)
	Public MustOverride Sub SaveQuote(psMarketID As String, pTimeTicks As Long, pBidPrice As Price, pBidRealVolume As Integer, 
		pBidImpliedVolume As Integer, pOfferPrice As Price, pOfferRealVolume As Integer, pOfferImpliedVolume As Integer, 
		pMinPriceIncrement As Price, pDecimals As Integer, pPriceCode As String,
		pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)
	Public MustOverride Sub SaveSettlement(psMarketID As String, pTimeTicks As Long, 
		pSettlementPrice As Price, pMinPriceIncrement As Price, pDecimals As Integer, pPriceCode As String, 
		pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)	
	Public MustOverride Sub SaveHeldSettlement(psMarketID As String, pTimeTicks As Long, 
		pSettlementHeldPrice As Price, pMinPriceIncrement As Price, pDecimals As Integer, pPriceCode As String, 
		pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)	
	Public MustOverride Sub SaveClearedVolume(psMarketID As String, pTimeTicks As Long, piClearedVolume As Integer)
	Public MustOverride Sub SaveOpenInterest(psMarketID As String, pTimeTicks As Long, piOpenInterest As Integer)
	Public MustOverride Sub SaveVWAP(psMarketID As String, pTimeTicks As Long, pVWAPrice As Price, 
		pMinPriceIncrement As Price, pDecimals As Integer, 
		psPriceCode As String, pTickValue As Decimal, 
		pVTT As String, pMinCabPrice As Price?)	
	
	Public MustOverride Sub SaveRFQ(psMarketID As String, pTimeTicks As Long, 
		pBuySell As BuySell, pVolume As Integer)
	
	''' <summary>
	''' Flush hooks. The base class calls them with the state just before it is overwritten by a new
	''' bucket or run, and CloseTradeDay calls them once per market. They can also receive a freshly
	''' created state that has not yet been filled by any trade.
	''' </summary>
	Protected Friend MustOverride Sub SaveCurrentBar(poMktState As ChartDataState)
	Protected Friend MustOverride Sub SaveCurrentTickChange(poMktState As ChartDataState)
	Protected Friend MustOverride Sub SaveCurrentTPOSet(poMktState As ChartDataState)

	''' <summary>
	''' Called by SaveTradeBar, SaveTickChange and SaveMarketDef before any aggregation, so a
	''' changed market definition is handled ahead of the data that follows it.
	''' </summary>
	Protected MustOverride Sub CheckForDataChange(poMktState As ChartDataState, pMinPriceIncrement As Price, 
		pDecimals As Integer, pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)

	''' <summary>
	''' Invoked only from GetMarketState, only when the Consolidated option is set, and only when
	''' the requested market ID differs from the cached one.
	''' </summary>
	Protected MustOverride Sub SwitchMarket(psMarketID As String)
	
	
	' Data for current market
	Private moMarketState As Dictionary(Of String, ChartDataState) = New Dictionary(Of String, ChartDataState)()
	
	''' <summary>
	''' The T4Bin format gets the binary writer and every other format gets the text writer. This
	''' overload pre-registers a state for psMarketID.
	''' </summary>
	Public Shared Function CreateChartDataWriter(poStream As Stream, pdTradeDate As Date, psMarketID As String, 
		penFormatType As ChartDataFormat, penDataType As ChartDataType, penOptions As ChartFormat.Options) As ChartDataWriter
		If penFormatType = ChartDataFormat.T4Bin Then
			Return New ChartDataWriterBin(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, penOptions)
		Else
			Return New ChartDataWriterText(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, penOptions)
		End If
	End Function

	''' <summary>
	''' With no market ID given, every market state is created lazily by GetMarketState on first
	''' use.
	''' </summary>
	Public Shared Function CreateChartDataWriter(poStream As Stream, pdTradeDate As Date, 
		penFormatType As ChartDataFormat, penDataType As ChartDataType, penOptions As ChartFormat.Options) As ChartDataWriter
		If penFormatType = ChartDataFormat.T4Bin Then
			Return New ChartDataWriterBin(poStream, pdTradeDate, penFormatType, penDataType, penOptions)
		Else
			Return New ChartDataWriterText(poStream, pdTradeDate, penFormatType, penDataType, penOptions)
		End If
	End Function
	
	''' <summary>
	''' The dictionary is new at this point, so adding the initial market cannot collide with an
	''' existing key.
	''' </summary>
	Protected Sub New(pdTradeDate As Date, psMarketID As String, penFormatType As ChartDataFormat, 
		penDataType As ChartDataType, penOptions As ChartFormat.Options)
		mdtTradeDate = pdTradeDate
		FormatType = penFormatType
		DataType = penDataType
		moMarketState.Add(psMarketID, New ChartDataState(psMarketID))
		menOptions = penOptions
	End Sub

	Protected Sub New(pdTradeDate As Date, 
		penFormatType As ChartDataFormat, penDataType As ChartDataType, penOptions As ChartFormat.Options)
		mdtTradeDate = pdTradeDate
		FormatType = penFormatType
		DataType = penDataType
		menOptions = penOptions
	End Sub
	
	''' <summary>
	''' The base class holds no stream, so its Dispose only flushes pending aggregated data. A
	''' Dispose after CloseTradeDay finds an empty dictionary and writes nothing more.
	''' </summary>
	Public Overridable Sub Dispose() Implements IDisposable.Dispose
		CloseTradeDay()
	End Sub
	
	''' <summary>
	''' The choice of flush hook follows DataType: TickChange uses SaveCurrentTickChange, TPO uses
	''' SaveCurrentTPOSet, and every other type except None uses SaveCurrentBar. With None nothing
	''' is flushed, but the state is still discarded.
	''' </summary>
	Public Sub CloseTradeDay()
		If DataType = ChartDataType.TickChange Then
			' write state to file.
			For Each loMktState As ChartDataState in moMarketState.Values
				SaveCurrentTickChange(loMktState)
			Next
		ElseIf DataType = ChartDataType.TPO Then
			For Each loMktState As ChartDataState in moMarketState.Values
				SaveCurrentTPOSet(loMktState)
			Next
		ElseIf DataType <> ChartDataType.None Then
			' write state to file.
			For Each loMktState As ChartDataState in moMarketState.Values
				SaveCurrentBar(loMktState)
			Next
		End If
		
		' This drops the state registered by the constructor as well. Clearing moMktState is
		' required, because GetMarketState would otherwise keep returning a cached state that is
		' no longer in the dictionary.
		moMarketState = New Dictionary(Of String, ChartDataState)()
		moMktState = Nothing
		mbSOF = False
	End Sub
	
	Public ReadOnly FormatType As ChartDataFormat
	Public ReadOnly DataType As ChartDataType
	''' <summary>
	''' The base class only ever resets this to False, in CloseTradeDay.
	''' </summary>
	Protected mbSOF As Boolean = False
	Private mdtTradeDate As Date

	Protected ReadOnly Property TradeDate() As Date
		Get
			Return mdtTradeDate
		End Get
	End Property
	
	''' <summary>
	''' This and OrderVolumes test single bits of the Options flags, so each can be true
	''' independently of the other.
	''' </summary>
	Protected ReadOnly Property Consolidated As Boolean
		Get
			Return ((menOptions And ChartFormat.Options.Consolidated) = ChartFormat.Options.Consolidated)
		End Get
	End Property
	
	Protected ReadOnly Property OrderVolumes As Boolean
		Get
			Return ((menOptions And ChartFormat.Options.OrderVolumes) = ChartFormat.Options.OrderVolumes) 
		End Get
	End Property
	
	Protected ReadOnly menOptions As ChartFormat.Options

	#Region "Market State"

	''' <summary>
	''' Returns the cached state when the market ID repeats. Otherwise TryGetValue writes straight
	''' into moMktState, and a miss creates and registers a new state. With Consolidated set, the
	''' calls A, A, B, A trigger SwitchMarket for A, B and A, not on every call.
	''' </summary>
	Protected Function GetMarketState(psMarketID As String) As ChartDataState

		' The cache is Nothing on the very first call and after CloseTradeDay.
		If moMktState Is Nothing OrElse psMarketID <> moMktState.MarketID Then
			' get market state for previous markets.
			If Not moMarketState.TryGetValue(psMarketID, moMktState) Then
				' no market state exists for this market, so create one.
				moMktState = New ChartDataState(psMarketID)
				moMarketState.Add(psMarketID, moMktState)
			End If
			If Consolidated Then
				' Switch market state to match new market ID
				SwitchMarket(psMarketID)
			End If
		End If
		
		return moMktState
	End Function
    
	#End Region
		
	''' <summary>
	''' Merges a pre-aggregated bar into the bucket chosen by GetBarStartTime. Spread-driven trades
	''' are ignored entirely. Within a bucket the open price is kept, high and low widen, the close
	''' price and close time are replaced, and the counts are added.
	''' </summary>
	Protected Sub AggregateTrade(psMarketID As String, plTimeTicks As Long, plCloseTimeTicks As Long, 
		poOpenPrice As Price, poHighPrice As Price, poLowPrice As Price, poClosePrice As Price, 
	    piVolume As Integer, piBidVolume As Integer, piOfferVolume As Integer, 
		piTradeCount As Integer, piTradesAtBid As Integer, piTradesAtOffer As Integer, pbDueToSpread As Boolean)

		' Track quantity, then stop!
		If pbDueToSpread Then
			Return
		End If
		
		Dim loMktState As ChartDataState = GetMarketState(psMarketID)
		
		Dim llBarStartTime As Long = GetBarStartTime(plTimeTicks)

		' With Minute bars, data stamped 10:15:20 and 10:15:50 land in the same bar. Data at
		' 10:16:05 flushes that bar and seeds a new one starting at 10:16:00.
		If loMktState.BarStartTime <> llBarStartTime Then
			' write new bar state where different from current bar
			' save off current bar
			SaveCurrentBar(loMktState)
			
			loMktState.BarStartTime = llBarStartTime
			loMktState.BarCloseTime = plCloseTimeTicks
			loMktState.BarOpenPrice = poOpenPrice
			loMktState.BarHighPrice = poHighPrice
			loMktState.BarLowPrice = poLowPrice
			loMktState.BarClosePrice = poClosePrice
			loMktState.BarVolume = piVolume
			loMktState.BarBidVolume = piBidVolume
			loMktState.BarOfferVolume = piOfferVolume
			loMktState.BarTrades = piTradeCount
			loMktState.BarTradesAtBid = piTradesAtBid
			loMktState.BarTradesAtOffer = piTradesAtOffer
		Else
			loMktState.BarCloseTime = plCloseTimeTicks
			' Only the high and low widen. The open price stays the first value seen in the bar.
			loMktState.BarHighPrice = If(poHighPrice > loMktState.BarHighPrice, poHighPrice, loMktState.BarHighPrice)
			loMktState.BarLowPrice = If(poLowPrice < loMktState.BarLowPrice, poLowPrice, loMktState.BarLowPrice)
			loMktState.BarClosePrice = poClosePrice
			loMktState.BarVolume += piVolume
			loMktState.BarBidVolume += piBidVolume
			loMktState.BarOfferVolume += piOfferVolume
			loMktState.BarTrades += piTradeCount
			loMktState.BarTradesAtBid += piTradesAtBid
			loMktState.BarTradesAtOffer += piTradesAtOffer
		End If
	End Sub
	
	''' <summary>
	''' Groups consecutive trades at one price into a run. A price change flushes the run and starts
	''' a new one whose start and close time are both the trade time. Trades at 100, 100 and then
	''' 101 give one run of two trades followed by a new run. Only the close price is set here;
	''' open, high and low are left untouched.
	''' </summary>
	Protected Sub AggregateTickChange(psMarketID As String, plTimeTicks As Long, poTradePrice As Price, 
	    piVolume As Integer, piBidVolume As Integer, piOfferVolume As Integer, 
		piTradeCount As Integer, piTradesAtBid As Integer, piTradesAtOffer As Integer, pbDueToSpread As Boolean)
		' Track quantity, then stop
		If pbDueToSpread Then
			Return
		End If
		
		Dim loMktState As ChartDataState = GetMarketState(psMarketID)
		
		' The first trade for a new state is compared against whatever close price that state
		' starts with.
		If loMktState.BarClosePrice <> poTradePrice Then
			' record in tick changes
			SaveCurrentTickChange(loMktState)

		    loMktState.BarStartTime = plTimeTicks
		    loMktState.BarCloseTime = plTimeTicks
	    	loMktState.BarClosePrice = poTradePrice
	    	loMktState.BarVolume = piVolume
		    loMktState.BarBidVolume = piBidVolume
		    loMktState.BarOfferVolume = piOfferVolume
	        loMktState.BarTrades = piTradeCount
		    loMktState.BarTradesAtBid = piTradesAtBid
		    loMktState.BarTradesAtOffer = piTradesAtOffer
		Else
			' increment quantities
	    	loMktState.BarCloseTime = plTimeTicks
		    loMktState.BarVolume += piVolume
		    loMktState.BarBidVolume += piBidVolume
		    loMktState.BarOfferVolume += piOfferVolume
		    loMktState.BarTrades += piTradeCount
		    loMktState.BarTradesAtBid += piTradesAtBid
		    loMktState.BarTradesAtOffer += piTradesAtOffer
	    End If
	End Sub	
	
	''' <summary>
	''' Builds a per-price volume profile for each minute bucket, since TPO shares the Minute
	''' truncation in GetBarStartTime. Volume counts toward bid or offer volume only when the trade
	''' is marked Bid or Offer. TPOBasePrice tracks the lowest price seen in the bucket,
	''' TPOOpenPrice the first price and TPOClosePrice the last.
	''' </summary>
	Protected Sub AggregateTPO(psMarketID As String, plTimeTicks As Long, 
		poTradePrice As Price, piVolume As Integer, 
		pbDueToSpread As Boolean, penAtBidOrOffer As BidOffer)

		' Track quantity, then stop!
		If pbDueToSpread Then
			Return
		End If

		Dim loMktState As ChartDataState = GetMarketState(psMarketID)
		' Created lazily, so a state that never saw TPO data keeps a Nothing dictionary.
		If loMktState.PendingTPOs Is Nothing Then
			loMktState.PendingTPOs = New Dictionary(Of Price, ChartFormat.TPOValue)()
	    End If
		
		Dim llTPOStartTime As Long = GetBarStartTime(plTimeTicks)

		' Dictionary.Add throws on a duplicate price key, so PendingTPOs must not already hold
		' this price when a new bucket starts.
		If loMktState.TPOStartTime <> llTPOStartTime Then
			' write new TPO state where different from current
	    	' save off current bar
	    	SaveCurrentTPOSet(loMktState)
					
			Dim loTPOItem as new ChartFormat.TPOValue()
			loTPOItem.Price = poTradePrice
			loTPOItem.Volume = piVolume
			loTPOItem.BidVolume = if(penAtBidOrOffer = BidOffer.Bid, piVolume, 0)
			loTPOItem.OfferVolume = if(penAtBidOrOffer = BidOffer.Offer, piVolume, 0)
			
			loMktState.TPOStartTime = llTPOStartTime
			loMktState.TPOOpenPrice = poTradePrice
			loMktState.TPOClosePrice = poTradePrice
			loMktState.TPOBasePrice = poTradePrice
			loMktState.PendingTPOs.Add(poTradePrice, loTPOItem)
		Else
			' Add trade volume to existing TPO or add new TPO
			Dim loTPO as ChartFormat.TPOValue = Nothing
			' A repeated price updates its existing entry. A new price in the same bucket gets its
			' own entry, and both paths lower the base price if needed.
			if loMktState.PendingTPOs.TryGetValue(poTradePrice, loTPO)
				' add volume to existing TPO
				loTPO.Volume += piVolume
				loTPO.BidVolume += If(penAtBidOrOffer = BidOffer.Bid, piVolume, 0)
				loTPO.OfferVolume += If(penAtBidOrOffer = BidOffer.Offer, piVolume, 0)
				loMktState.TPOClosePrice = poTradePrice
				loMktState.TPOBasePrice = If(poTradePrice < loMktState.TPOBasePrice, poTradePrice, loMktState.TPOBasePrice)
			Else
				' add new TPO
				loTPO = new ChartFormat.TPOValue()
				loTPO.Price = poTradePrice
				loTPO.Volume = piVolume
				loTPO.BidVolume = If(penAtBidOrOffer = BidOffer.Bid, piVolume, 0)
				loTPO.OfferVolume = If(penAtBidOrOffer = BidOffer.Offer, piVolume, 0)
				loMktState.TPOClosePrice = poTradePrice
				loMktState.TPOBasePrice = If(poTradePrice< loMktState.TPOBasePrice, poTradePrice, loMktState.TPOBasePrice)
				loMktState.PendingTPOs.Add(poTradePrice, loTPO)	
			End If
		End If
	End Sub	
		
	''' <summary>
	''' Unlike AggregateTPO, this takes caller-supplied bid and offer volumes and applies no spread,
	''' zero-volume or None checks. The open and close prices change only when the caller flags the
	''' entry with pbIsOpen or pbIsClose.
	''' </summary>
	Public Sub SaveTPO(psMarketID As String, plTimeTicks As Long, 
		poTradePrice As Price, piVolume As Integer, 
		piBidVolume As Integer, piOfferVolume As Integer, 
		pbIsOpen As Boolean, pbIsClose As Boolean)

		Dim loMktState As ChartDataState = GetMarketState(psMarketID)
		If loMktState.PendingTPOs Is Nothing Then
			loMktState.PendingTPOs = New Dictionary(Of Price, ChartFormat.TPOValue)()
	    End If
		
		Dim llTPOStartTime As Long = GetBarStartTime(plTimeTicks)

		If loMktState.TPOStartTime <> llTPOStartTime Then
			' write new TPO state where different from current
	    	' save off current bar
	    	SaveCurrentTPOSet(loMktState)
					
			Dim loTPOItem as new ChartFormat.TPOValue()
			loTPOItem.Price = poTradePrice
			loTPOItem.Volume = piVolume
			loTPOItem.BidVolume = piBidVolume
			loTPOItem.OfferVolume = piOfferVolume
			
			loMktState.TPOStartTime = llTPOStartTime
			' The base price restarts at the first price of each new bucket and then only moves
			' down.
			loMktState.TPOBasePrice = poTradePrice
			if pbIsOpen Then
				loMktState.TPOOpenPrice = poTradePrice
			end if
			if pbIsClose Then
				loMktState.TPOClosePrice = poTradePrice
			end if
			loMktState.PendingTPOs.Add(poTradePrice, loTPOItem)
		Else
			' Add trade volume to existing TPO or add new TPO
			Dim loTPO as ChartFormat.TPOValue = Nothing
			if loMktState.PendingTPOs.TryGetValue(poTradePrice, loTPO)
				loTPO.Volume += piVolume
				loTPO.BidVolume += piBidVolume
				loTPO.OfferVolume += piOfferVolume
				loMktState.TPOBasePrice = If(poTradePrice < loMktState.TPOBasePrice, poTradePrice, loMktState.TPOBasePrice)
				if pbIsOpen Then
					loMktState.TPOOpenPrice = poTradePrice
				end if
				if pbIsClose Then
					loMktState.TPOClosePrice = poTradePrice
				end if
			Else
				' add new TPO
				loTPO = new ChartFormat.TPOValue()
				loTPO.Price = poTradePrice
				loTPO.Volume = piVolume
				loTPO.BidVolume = piBidVolume
				loTPO.OfferVolume = piOfferVolume
				loMktState.TPOBasePrice = If(poTradePrice< loMktState.TPOBasePrice, poTradePrice, loMktState.TPOBasePrice)
				if pbIsOpen Then
					loMktState.TPOOpenPrice = poTradePrice
				end if
				if pbIsClose Then
					loMktState.TPOClosePrice = poTradePrice
				end if
				loMktState.PendingTPOs.Add(poTradePrice, loTPO)	
			End If
		End If
	End Sub
		
	''' <summary>
	''' Truncates a tick time to the start of its bucket. For 10:15:42.730, Second gives
	''' 10:15:42.000, Minute and TPO give 10:15:00, and Hour gives 10:00:00. Day always returns
	''' midnight of the trade date, whatever the time of day. Any other data type returns the input
	''' ticks unchanged.
	''' </summary>
	Protected Function GetBarStartTime(plTimeTicks As Long) As Long
		Dim llBarStartTime As Long = plTimeTicks
		
		Dim ldtTime As New DateTime(plTimeTicks)
		
		Select Case DataType
			Case ChartDataType.Second
				llBarStartTime = New DateTime(ldtTime.Year, ldtTime.Month, ldtTime.Day, 
					ldtTime.Hour, ldtTime.Minute, ldtTime.Second, 0).Ticks
			Case ChartDataType.Minute, ChartDataType.TPO
				llBarStartTime = New DateTime(ldtTime.Year, ldtTime.Month, ldtTime.Day, 
					ldtTime.Hour, ldtTime.Minute, 0, 0).Ticks
			Case ChartDataType.Hour
				llBarStartTime = (new DateTime(ldtTime.Year, ldtTime.Month, ldtTime.Day, ldtTime.Hour, 0, 0, 0)).Ticks
			Case ChartDataType.Day
				llBarStartTime = mdtTradeDate.Date.Ticks
		End Select
		
		return llBarStartTime
	End Function

	''' <summary>
	''' Entries with zero or negative volume, or with DataType None, are dropped before any state is
	''' created. The market definition is checked before the bar is merged, and spread is passed as
	''' False, so the bar is always aggregated.
	''' </summary>
	Public Sub SaveTradeBar(psMarketID As String, plTimeTicks As Long, plCloseTimeTicks As Long, 
		poOpenPrice As Price, poHighPrice As Price, poLowPrice As Price, poClosePrice As Price, 
	    piVolume As Integer, piBidVolume As Integer, piOfferVolume As Integer, 
		piTradeCount As Integer, piTradesAtBid As Integer, piTradesAtOffer As Integer, 
		pMinPriceIncrement As Price, pDecimals As Integer, psPriceCode As String, pdecTickValue As Decimal, 
		pVTT As String, pMinCabPrice As Price?)
		
		' add quantities into current aggregated data
		If piVolume <= 0 OrElse DataType = ChartDataType.None Then
			return ' Track quantity, then stop!
		End If
	
		Dim loMktState As ChartDataState = GetMarketState(psMarketID)
		
		CheckForDataChange(loMktState, pMinPriceIncrement, pDecimals, psPriceCode, pdecTickValue, pVTT, pMinCabPrice)

		AggregateTrade(psMarketID, plTimeTicks, plCloseTimeTicks, poOpenPrice, poHighPrice, poLowPrice, poClosePrice, 
		    piVolume, piBidVolume, piOfferVolume, piTradeCount, piTradesAtBid, piTradesAtOffer, False)
	End Sub
	
	''' <summary>
	''' Uses the same volume and None guards as SaveTradeBar, then feeds the price-run aggregation.
	''' </summary>
	Public Sub SaveTickChange(psMarketID As String, plTimeTicks As Long, poTradePrice As Price, 
	    piVolume As Integer, piBidVolume As Integer, piOfferVolume As Integer, 
		piTradeCount As Integer, piTradesAtBid As Integer, piTradesAtOffer As Integer, 
		pMinPriceIncrement As Price, pDecimals As Integer, psPriceCode As String, pdecTickValue As Decimal, 
		pVTT As String, pMinCabPrice As Price?)
		
		' add quantities into current aggregated data
		If piVolume <= 0 OrElse DataType = ChartDataType.None Then
			return ' Track quantity, then stop!
		End If
	
		Dim loMktState As ChartDataState = GetMarketState(psMarketID)
		
		CheckForDataChange(loMktState, pMinPriceIncrement, pDecimals, psPriceCode, pdecTickValue, pVTT, pMinCabPrice)
		AggregateTickChange(psMarketID, plTimeTicks, poTradePrice, piVolume, piBidVolume, piOfferVolume, piTradeCount, piTradesAtBid, piTradesAtOffer, False)
	End Sub
		
	''' <summary>
	''' Definitions with a zero increment, negative decimals or a zero tick value are ignored, and
	''' no market state is created for them.
	''' </summary>
	Public Sub SaveMarketDef(psMarketID As String, pMinPriceIncrement As Price, pDecimals As Integer, 
		pPriceCode As String, pTickValue As Decimal, pVTT As String, pMinCabPrice As Price?)
		If pMinPriceIncrement = 0 OrElse pDecimals < 0 OrElse pTickValue = 0 Then
			Return
		End If
			
		' Get the market state.
		Dim loMktState = GetMarketState(psMarketID)	

		' if this is the first call for this market, or any aspect of the market def
		' has changed, save out a market def.   
		CheckForDataChange(loMktState, pMinPriceIncrement, pDecimals, pPriceCode, pTickValue, pVTT, pMinCabPrice)		
	End Sub			
		
	''' <summary>
	''' A single-entry cache that lets GetMarketState skip the dictionary lookup for repeated market
	''' IDs.
	''' </summary>
	Private moMktState As ChartDataState = Nothing 'Most recently used Market State	
End Class

''' <summary>
''' Writes the aggregated chart data that is spooled to the server
''' </summary>
Public Class ChartDataWriterAggr
	Implements IDisposable
	
	''' <summary>
	''' Supplies the only market definition this writer emits and the conversion used by
	''' ToIncrements, even when records name other market IDs.
	''' </summary>
	Private ReadOnly moMarket As Price.IMarketConversion
	Private moWriter As BinaryWriter
	
	''' <summary>
	''' The BinaryWriter is created without a leave-open option, so disposing it also closes the
	''' caller's stream.
	''' </summary>
	Public Sub New(poMarket As Price.IMarketConversion, poStream As Stream)
		moMarket = poMarket
		moWriter = new BinaryWriter(poStream, System.Text.Encoding.UTF8)
	End Sub
	
	''' <summary>
	''' Repeated calls do nothing once moWriter is Nothing. After disposal every Save method throws
	''' ObjectDisposedException.
	''' </summary>
	Public Overridable Sub Dispose() Implements IDisposable.Dispose
		If moWriter IsNot Nothing then
			Close()
			moWriter.Dispose()
			moWriter = nothing
		End If
	End Sub
	
	''' <summary>
	''' Leaves the stream open and only resets the header state, so the next record writes the
	''' start-of-file, market-definition, trade-date and market records again.
	''' </summary>
	Public Sub Close()
		mbSOF = False
		mdtTradeDate = Nothing
		msMarketID = String.Empty
	End Sub
	
	''' <summary>
	''' The record is built in a private buffer so that its length is known and can be written as a
	''' 7-bit prefix before the body. The body holds type code 20, the event time in ticks and the
	''' mode.
	''' </summary>
	Public Sub SaveMarketMode(psMarketID As String, pdtTradeDate As DateTime, pdtTime As DateTime, pMode As MarketMode)
		If moWriter Is nothing Then
			Throw New ObjectDisposedException("ChartDataWriterAggr", "Attempted to write to a disposed chart data writer.")
		End If
		
		' Check if start of file, set of new trade date, or market ID have occurred
		CheckState(pdtTradeDate, psMarketID)
		
		' write out a record
		Dim loMem As New MemoryStream(64)
		Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)
		EncodingUtil.Encode7BitInt(20, loWriter)
		EncodingUtil.Encode7BitLong(pdtTime.Ticks, loWriter)
		EncodingUtil.Encode7BitInt(pMode, loWriter)
		EncodingUtil.Encode7BitLong(loMem.Length, moWriter)
		moWriter.Write(loMem.ToArray())	
		loWriter.Close()
		moWriter.Flush()
	End Sub
	
	''' <summary>
	''' Uses type code 22. BinaryWriter writes the held flag as a single byte after the encoded
	''' price.
	''' </summary>
	Public Sub SaveSettlement(psMarketID As String, pdtTradeDate As DateTime, pdtTime As DateTime, prcSettlementPrice As Price, pbHeld As Boolean)
		If moWriter Is nothing Then
			Throw New ObjectDisposedException("ChartDataWriterAggr", "Attempted to write to a disposed chart data writer.")
		End If
		
		' Check if start of file, set of new trade date, or market ID have occurred
		CheckState(pdtTradeDate, psMarketID)
		
		' write out a record
		Dim loMem As New MemoryStream(64)
		Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)
	    EncodingUtil.Encode7BitInt(22, loWriter)
	    EncodingUtil.Encode7BitLong(pdtTime.Ticks, loWriter)
	    EncodingUtil.EncodePrice(prcSettlementPrice, loWriter)
		loWriter.Write(pbHeld)
		EncodingUtil.Encode7BitLong(loMem.Length, moWriter)
		moWriter.Write(loMem.ToArray())	
		loWriter.Close()
		moWriter.Flush()
	End Sub
	
	''' <summary>
	''' Uses type code 21, followed by the time ticks and the open interest as a 7-bit integer.
	''' </summary>
	Public Sub SaveOpenInterest(psMarketID As String, pdtTradeDate As DateTime, pdtTime As DateTime, piOpenInterest As Integer)
		If moWriter Is nothing Then
			Throw New ObjectDisposedException("ChartDataWriterAggr", "Attempted to write to a disposed chart data writer.")
		End If
		
		' Check if start of file, set of new trade date, or market ID have occurred
		CheckState(pdtTradeDate, psMarketID)
		
		' write out a record
		Dim loMem As New MemoryStream(64)
		Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)
	    EncodingUtil.Encode7BitInt(21, loWriter)
	    EncodingUtil.Encode7BitLong(pdtTime.Ticks, loWriter)
	    EncodingUtil.Encode7BitInt(piOpenInterest, loWriter)
		EncodingUtil.Encode7BitLong(loMem.Length, moWriter)
		moWriter.Write(loMem.ToArray())	
		loWriter.Close()
		moWriter.Flush()
	End Sub
	
	''' <summary>
	''' Converts all four prices to increments of the market. When every one is whole, it writes the
	''' compact type-10 record, with low as an absolute value and open, high and close as offsets
	''' from low. Low 400 with open 402, high 405 and close 403 writes 2, 5, 400 and 3. Otherwise it
	''' writes the type-11 record with full encoded prices.
	''' </summary>
	Public Sub SaveBar(poBar As ChartFormatAggr.Bar)
		If moWriter Is nothing Then
			Throw New ObjectDisposedException("ChartDataWriterAggr", "Attempted to write to a disposed chart data writer.")
		End If
		
		' Check if start of file, set of new trade date, or market ID have occurred
		CheckState(poBar.TradeDate, poBar.MarketID)
		
		' write out a record
		Dim lrMinPrice As Decimal = poBar.LowPrice.ToIncrements(moMarket)
		Dim lrOpenPrice As Decimal = poBar.OpenPrice.ToIncrements(moMarket)
		Dim lrHighPrice As Decimal = poBar.HighPrice.ToIncrements(moMarket)
		Dim lrClosePrice As Decimal = poBar.ClosePrice.ToIncrements(moMarket)
		
		Dim loMem As New MemoryStream(256)
		Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)

		' Decimal Mod 1 is zero only for whole values. An increment count of 402.5 leaves 0.5,
		' which forces the real-valued record.
		If lrMinPrice mod 1 = 0 AndAlso lrOpenPrice mod 1 = 0 AndAlso lrHighPrice mod 1 = 0 AndAlso lrClosePrice mod 1 = 0 Then
			' write integer bar
		    EncodingUtil.Encode7BitInt(10, loWriter)
		    EncodingUtil.Encode7BitLong(poBar.Time.Ticks, loWriter)
		    ' Stores the bar duration instead of a second absolute timestamp.
		    EncodingUtil.Encode7BitLong(poBar.CloseTime.Ticks - poBar.Time.Ticks, loWriter)
		    EncodingUtil.Encode7BitInt(CInt(lrOpenPrice - lrMinPrice), loWriter)
		    EncodingUtil.Encode7BitInt(CInt(lrHighPrice - lrMinPrice), loWriter)
		    EncodingUtil.Encode7BitInt(CInt(lrMinPrice), loWriter)
		    EncodingUtil.Encode7BitInt(CInt(lrClosePrice - lrMinPrice), loWriter)
		    EncodingUtil.Encode7BitInt(poBar.Volume, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.VolumeAtBid, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.VolumeAtOffer, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.Trades, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.TradesAtBid, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.TradesAtOffer, loWriter)
		Else
			' write real bar
		    EncodingUtil.Encode7BitInt(11, loWriter)
		    EncodingUtil.Encode7BitLong(poBar.Time.Ticks, loWriter)
		    EncodingUtil.Encode7BitLong(poBar.CloseTime.Ticks - poBar.Time.Ticks, loWriter)
		    EncodingUtil.EncodePrice(poBar.OpenPrice, loWriter)
		    EncodingUtil.EncodePrice(poBar.HighPrice, loWriter)
		    EncodingUtil.EncodePrice(poBar.LowPrice, loWriter)
		    EncodingUtil.EncodePrice(poBar.ClosePrice, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.Volume, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.VolumeAtBid, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.VolumeAtOffer, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.Trades, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.TradesAtBid, loWriter)
		    EncodingUtil.Encode7BitInt(poBar.TradesAtOffer, loWriter)
		End If
		
		EncodingUtil.Encode7BitLong(loMem.Length, moWriter)
		moWriter.Write(loMem.ToArray())	
		loWriter.Close()
		moWriter.Flush()
	End Sub
		
	Protected mbSOF As Boolean = False
	Private mdtTradeDate As Date = Nothing
	Private msMarketID As String = String.Empty
		
	''' <summary>
	''' Emits context records before any data record. The start-of-file record (type 1) and the
	''' market definition (type 2) are written once per file, the trade-date record (type 4)
	''' whenever the date changes, and the market record (type 3) whenever the market ID changes.
	''' </summary>
	Private Sub CheckState(pdtTradeDate As Date, psMarketID As String)

		If Not mbSOF Then
			' write SOF record
			Dim loMem As New MemoryStream(128)
			Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)
			EncodingUtil.Encode7BitInt(1, loWriter)
	    	' Write of an Integer literal emits a fixed 4-byte value, not a 7-bit one.
	    	loWriter.Write(1)
			EncodingUtil.Encode7BitLong(loMem.Length, moWriter)
			moWriter.Write(loMem.ToArray())	
			loWriter.Close()
			
			mbSOF = True
			
			' write MarketDef record
			loMem = New MemoryStream(2048)
			loWriter = New BinaryWriter(loMem, System.Text.Encoding.UTF8)
			EncodingUtil.Encode7BitInt(2, loWriter)
    		' BinaryWriter.Write(String) writes a length-prefixed UTF-8 string.
    		loWriter.Write(moMarket.MarketID)
		    EncodingUtil.Encode7BitInt(Price.MinPriceIncrementToNumerator(moMarket.MinPriceIncrement, moMarket.Decimals), loWriter)
    		EncodingUtil.Encode7BitInt(Price.DecimalsToDenominator(moMarket.Decimals), loWriter)
    		loWriter.Write(moMarket.PriceCode)
		    EncodingUtil.EncodeDecimal(Price.PointValueToTickValue(moMarket.PointValue, moMarket.MinPriceIncrement), loWriter)
    		' A missing VPT is written as an empty string, so the field is present in every
    		' definition record.
    		loWriter.Write(If(moMarket.VPT?.Spec, ""))
		    EncodingUtil.EncodePriceN(moMarket.MinCabPrice, loWriter)
		    EncodingUtil.Encode7BitInt(moMarket.Decimals, loWriter)
    		EncodingUtil.EncodePrice(moMarket.MinPriceIncrement, loWriter)
			EncodingUtil.Encode7BitLong(loMem.Length, moWriter)
			moWriter.Write(loMem.ToArray())	
			loWriter.Close()
			moWriter.Flush()
		End If
		
		' A default Date never counts as already written, so a default trade date is re-emitted
		' before every record.
		If mdtTradeDate = Nothing OrElse pdtTradeDate <> mdtTradeDate Then
			' write TradeDate record
			Dim loMem As New MemoryStream(128)
			Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)
	    	EncodingUtil.Encode7BitInt(4, loWriter)
			EncodingUtil.Encode7BitLong(pdtTradeDate.Ticks, loWriter)
			EncodingUtil.Encode7BitLong(loMem.Length, moWriter)
			moWriter.Write(loMem.ToArray())	
			loWriter.Close()
			moWriter.Flush()
			
			mdtTradeDate = pdtTradeDate
		End If

		' An empty market ID likewise makes the market record repeat before every data record.
		If msMarketID = "" OrElse psMarketID <> msMarketID Then
			' write Mkt
			Dim loMem As New MemoryStream(2048)
			Dim loWriter As New BinaryWriter(loMem, System.Text.Encoding.UTF8)
    		EncodingUtil.Encode7BitInt(3, loWriter)
			loWriter.Write(psMarketID)
			EncodingUtil.Encode7BitLong(loMem.Length, moWriter)
			moWriter.Write(loMem.ToArray())	
			loWriter.Close()
			moWriter.Flush()
			
			msMarketID = psMarketID
		End If

	End Sub
End Class

End Namespace
