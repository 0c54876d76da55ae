/*
 * Connects an exchange market-data client to the platform's Vendor contract and turns its data
 * into platform messages. Connect loads assets and products into a SymbolCache and then opens the
 * live connection. The symbol, option-chain, search and history queries all look symbols up in
 * that cache and convert them through the OnSymbol and OnAsset converters. OnConnected attaches
 * the client's events so trades, quotes, marks, tickers and order-book data are pushed through
 * PushMessage, and Disconnect detaches them and disposes the cache. History comes from raw trades
 * for tick requests, or from candles topped up from a finer period when the requested range
 * reaches the present.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace 냶;

/// <summary>
/// The client passed to the primary constructor is the only source of network data; every lookup
/// after Connect goes through the cache instead.
/// </summary>
internal class DeltaMarketDataVendor(DeltaVendor.WebServer.DeltaMarketClient vendorConnection) : Vendor
{
	private readonly DeltaVendor.WebServer.DeltaMarketClient connection = vendorConnection;
	/// <summary>
	/// Filled only during Connect and read by every query method; disposed in Disconnect.
	/// </summary>
	protected readonly SymbolCache dataCache = new SymbolCache();

	/// <summary>
	/// Runs three stages in order (assets, products, live connection), reporting progress before
	/// each. After each network call, cancellation is checked before the error message, so a
	/// cancelled stage reports Cancelled even if the client also returned a message. A non-empty
	/// message fails the connect, and the items of that stage are not cached.
	/// </summary>
	public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
	{
		var cancellationToken = connectRequestParameters.CancellationToken;
		var connectingProgress = connectRequestParameters.ConnectingProgress;

		connectingProgress?.Report(a.x.낸());

		// An empty or null message means the call succeeded; any text is passed on as the failure
		// reason.
		var assets = connection.GetAssets(cancellationToken, out var message);

		if (cancellationToken.IsCancellationRequested)
			return ConnectionResult.CreateCancelled(a.x.낦());

		if (!string.IsNullOrEmpty(message))
			return ConnectionResult.CreateFail(message);

		foreach (var asset in assets)
			dataCache.AddAsset(asset);

		connectingProgress?.Report(a.x.낽());

		var symbols = connection.GetProducts(cancellationToken, out message);

		if (cancellationToken.IsCancellationRequested)
			return ConnectionResult.CreateCancelled(a.x.낦());

		if (!string.IsNullOrEmpty(message))
			return ConnectionResult.CreateFail(message);

		foreach (var symbol in symbols)
			dataCache.AddSymbol(symbol);

		connectingProgress?.Report(a.x.냵());

		// Success depends only on the client's own Connect; on false, the message from that call
		// becomes the failure reason.
		if (connection.Connect(cancellationToken, out message))
			return ConnectionResult.CreateSuccess(a.x.낦());

		return ConnectionResult.CreateFail(message);
	}

	/// <summary>
	/// Handlers are attached only after the platform reports the connection, so no events are
	/// pushed during Connect. Each delegate type selects a different OnMarketData overload by its
	/// parameter types.
	/// </summary>
	public override void OnConnected(CancellationToken token)
	{
		if (connection != null)
		{
			// The same OnMarketData name is used for each feed; the delegate type picks the trade,
			// quote, mark, spot-price or ticker overload.
			connection.TradeReceived += new DeltaTradeHandler(OnMarketData);

			connection.QuoteReceived += new DeltaQuoteHandler(OnMarketData);

			connection.MarkPriceReceived += new DeltaMarkPriceHandler(OnMarketData);

			connection.SpotPriceReceived += new DeltaSpotPriceHandler(OnMarketData);

			connection.TickerReceived += new DeltaTickerHandler(OnMarketData);

			// Snapshots and incremental updates go to separate handlers: a snapshot replaces the
			// whole book, while an update changes single levels.
			connection.OrderBookSnapshotReceived += new DeltaOrderBookHandler(OnL2OB);

			connection.OrderBookUpdateReceived += new DeltaOrderBookHandler(OnL2OB_D);
		}

		base.OnConnected(token);
	}

	/// <summary>
	/// Removal with new delegate instances works because delegates compare equal when they share
	/// target and method. Handlers are detached before the client disconnects, so late events no
	/// longer reach PushMessage.
	/// </summary>
	public override void Disconnect()
	{
		if (connection != null)
		{
			connection.TradeReceived -= new DeltaTradeHandler(OnMarketData);

			connection.QuoteReceived -= new DeltaQuoteHandler(OnMarketData);

			connection.MarkPriceReceived -= new DeltaMarkPriceHandler(OnMarketData);

			connection.SpotPriceReceived -= new DeltaSpotPriceHandler(OnMarketData);

			connection.TickerReceived -= new DeltaTickerHandler(OnMarketData);

			connection.OrderBookSnapshotReceived -= new DeltaOrderBookHandler(OnL2OB);

			connection.OrderBookUpdateReceived -= new DeltaOrderBookHandler(OnL2OB_D);

			connection.Disconnect();
		}

		dataCache?.Dispose();

		base.Disconnect();
	}

	/// <summary>
	/// Missing ping or round-trip values from the client are reported as their type's default
	/// rather than as null.
	/// </summary>
	public override PingResult Ping() 
	{
		return new PingResult
		{
			State = connection.IsConnected ? PingEnum.Connected : PingEnum.Disconnected,
			PingTime = connection.PingTime.GetValueOrDefault(),
			RoundTripTime = connection.RoundTripTime.GetValueOrDefault()
		};
	}

	/// <summary>
	/// Returns a single rule whose value is false.
	/// </summary>
	public override IList<MessageRule> GetRules(CancellationToken token)
	{
		return new List<MessageRule>()
		{
			new MessageRule()
			{
				Name = a.x.냚(),
				Value = false
			}
		};
	}

	/// <summary>
	/// Converts every cached asset and keeps each one whose conversion reports success.
	/// </summary>
	public override IList<MessageAsset> GetAssets(CancellationToken token)
	{
		var assets = new List<MessageAsset>();

		foreach (var asset in dataCache.Assets)
		{
			if (OnAsset(asset, out var assetItem))
				assets.Add(assetItem);
		}

		return assets;
	}

	/// <summary>
	/// Spot and perpetual products come first, then indexes. Options are left out of this list;
	/// they are reached through GetOptionSeries and GetStrikes.
	/// </summary>
	public override IList<MessageSymbol> GetSymbols(CancellationToken token)
	{
		var symbols = new List<MessageSymbol>();

		foreach (var symbol in dataCache.SpotSymbols.Concat(dataCache.PerpetualSymbols))
		{
			if (OnSymbol(symbol, out var messageSymbol))
				symbols.Add(messageSymbol);
		}

		foreach (var symbol in dataCache.IndexSymbols)
		{
			if (OnSymbol(symbol, out var messageSymbol))
				symbols.Add(messageSymbol);
		}

		return symbols;
	}

	public override IList<MessageExchange> GetExchanges(CancellationToken token)
	{
		return new List<MessageExchange>()
		{
			new MessageExchange()
			{
				Id = a.x.냇(),
				ExchangeName = a.x.냇()
			}
		};
	}

	/// <summary>
	/// Tries products first, then indexes, with the same id. The base implementation answers only
	/// when neither cache lookup finds the id.
	/// </summary>
	public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
	{
		MessageSymbol symbol = null;

		if (dataCache.TryGetSymbol(requestParameters.SymbolId, out DeltaVendor.API.Products.ProductInfo api_symbol))
		{
			OnSymbol(api_symbol, out symbol);
		}
		else if (dataCache.TryGetIndex(requestParameters.SymbolId, out DeltaVendor.API.Entities.DeltaIndex api_index))
		{
			OnSymbol(api_index, out symbol);
		}

		return symbol ?? base.GetNonFixedSymbol(requestParameters);
	}

	/// <summary>
	/// Builds one series per distinct series id among options whose spot index matches the
	/// requested underlier. The first option met for an id supplies the expiration date, and later
	/// options with that id are skipped. Options without a series id are ignored.
	/// </summary>
	public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
	{
		var series = new Dictionary<string, MessageOptionSerie>();

		foreach (var option in dataCache.OptionSymbols)
		{
			if (string.IsNullOrEmpty(option.OptionSerieId))
				continue;

			// A missing spot index gives a null underlier, which matches only a request whose
			// underlier id is also null.
			var underlierId = option.SpotIndex?.Id;

			if (underlierId != requestParameters.UnderlierId)
				continue;

			if (series.ContainsKey(option.OptionSerieId))
				continue;

			series[option.OptionSerieId] = new MessageOptionSerie
			{
				Id = option.OptionSerieId,
				ExpirationDate = option.SettlementTime.Value,
				UnderlierId = underlierId,
				ExchangeId = a.x.냇()
			};
		}

		return series.Values.ToList();
	}

	/// <summary>
	/// Returns every option for the underlier whose settlement time equals the requested expiration
	/// exactly. The nullable comparison means an option without a settlement time never matches a
	/// non-null expiration date.
	/// </summary>
	public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
	{
		var strikes = new List<MessageSymbolInfo>();

		foreach (var option in dataCache.OptionSymbols)
		{
			var underlierId = option.SpotIndex?.Id;

			if (underlierId != requestParameters.UnderlierId)
				continue;

			if (requestParameters.ExpirationDate != option.SettlementTime)
				continue;

			if (OnSymbol(option, out var messageSymbol))
				strikes.Add(messageSymbol);
		}

		return strikes;
	}

	/// <summary>
	/// The same filter text is run against products and then indexes, with product matches listed
	/// first.
	/// </summary>
	public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
	{
		var symbols = new List<MessageSymbolInfo>();

		foreach (var symbol in dataCache.SearchSymbols(requestParameters.FilterName))
		{
			if (OnSymbol(symbol, out var messageSymbol))
				symbols.Add(messageSymbol);
		}

		foreach (var indexSymbol in dataCache.SearchIndexes(requestParameters.FilterName))
		{
			if (OnSymbol(indexSymbol, out var messageSymbol))
				symbols.Add(messageSymbol);
		}

		return symbols;
	}

	/// <summary>
	/// Lets the platform ask for symbols one at a time through GetNonFixedSymbol instead of relying
	/// on a fixed list.
	/// </summary>
	public override bool AllowNonFixedList => true;

	/// <summary>
	/// Tick history is offered only for Last, while time bars are offered for Last and Mark.
	/// Minute-based data is downloaded in one-day steps and daily data in 2000-day steps.
	/// </summary>
	public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellationToken)
	{
		return new HistoryMetadata()
		{
			AllowedAggregations = [a.x.넁(), a.x.넏()],

			AllowedPeriodsHistoryAggregationTime =
			[
				Period.MIN1,
				Period.MIN3,
				Period.MIN5,
				Period.MIN15,
				Period.MIN30,
				Period.HOUR1,
				Period.HOUR2,
				Period.HOUR4,
				Period.HOUR6,
				Period.DAY1,
				Period.WEEK1,
			],
			AllowedHistoryTypesHistoryAggregationTime =
			[
				HistoryType.Last,
				HistoryType.Mark,
			],

			AllowedHistoryTypesHistoryAggregationTick =
			[
				HistoryType.Last,
			],

			DownloadingStep_Minute = TimeSpan.FromDays(1),
			DownloadingStep_Day = TimeSpan.FromDays(2000)
		};
	}

	/// <summary>
	/// An unknown symbol id yields an empty list rather than an error.
	/// </summary>
	public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
	{
		var historyItems = new List<IHistoryItem>();

		if (!(dataCache.TryGetAnySymbol(requestParameters.SymbolId, out IDeltaSymbol symbol)))
			return historyItems;

		switch (requestParameters.Aggregation)
		{
			// Indexes have no trades and only Last is served, so other requests return empty.
			case HistoryAggregationTick aggregationTick:
			{
				if (symbol.SymbolType == DeltaSymbolType.Index)
					return historyItems;

				if (aggregationTick.HistoryType != HistoryType.Last)
					return historyItems;

				// A client error is shown to the user as a refused deal ticket, and an empty
				// result is returned.
				var api_trades = connection.GetTrades(symbol, requestParameters.CancellationToken, out var message);

				if (!string.IsNullOrEmpty(message))
				{
					PushMessage(MessageDealTicket.CreateRefuseDealTicket(message));

					return historyItems;
				}

				long ticks = 0;

				// Walks the array backwards so trades come out oldest first. The break on ToTime
				// relies on this reverse walk giving ascending times; trades before FromTime are
				// skipped until the range starts.
				for (var i = api_trades.Length - 1; i >= 0; i--)
				{
					var trade = api_trades[i];
					var tradeTime = trade.Time;

					if (requestParameters.FromTime.Ticks > tradeTime.Ticks)
						continue;

					if (requestParameters.ToTime.Ticks < tradeTime.Ticks)
						break;

					// Forces strictly increasing timestamps. For example, three trades all at tick
					// T become T, T+1 and T+2, and a following trade at T+1 becomes T+3.
					if (ticks != 0 && tradeTime.Ticks <= ticks)
						tradeTime = new DateTime(ticks + 1);

					historyItems.Add(new HistoryItemLast
					{
						Price = trade.Price.GetValueOrDefault(),
						Volume = trade.Size,
						AggressorFlag = DeltaConverter.ToAggressorFlag(trade.Side),
						TicksLeft = tradeTime.Ticks,
					});

					ticks = tradeTime.Ticks;
				}

				break;
			}
			// Converts the platform period and history type into the client's resolution and
			// candle source.
			case HistoryAggregationTime aggregationTime:
			{
				var period = DeltaConverter.ToResolution(aggregationTime.Period);
				var tradeType = DeltaConverter.ToCandleSource(aggregationTime.HistoryType);

				// Mark candles are not requested for index or spot symbols; those requests return
				// empty.
				if (tradeType == DeltaCandleSource.Mark)
				{
					if (symbol.SymbolType == DeltaSymbolType.Index || symbol.SymbolType == DeltaSymbolType.Spot)
						return historyItems;
				}

				var trades = connection.GetCandles(symbol, period, tradeType, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken, out var message);

				if (!string.IsNullOrEmpty(message))
				{
					PushMessage(MessageDealTicket.CreateRefuseDealTicket(message));

					return historyItems;
				}

				// A null candle array with no message is treated as no data.
				if (trades == null)
					return historyItems;

				foreach (var trade in trades)
				{
					historyItems.Add(new HistoryItemBar
					{
						Open = trade.Open,
						High = trade.High,
						Low = trade.Low,
						Close = trade.Close,
						Volume = trade.Volume.GetValueOrDefault(),

						TicksLeft = trade.Time.Ticks
					});
				}

				// When the range end plus one period passes the current time, the newest bar may
				// be missing or still forming. It is then rebuilt from finer data; for example, a
				// 1-hour request ending 10:30 checked at 11:00 gives 11:30, which is later than
				// now, so the top-up runs.
				var current = Core.Instance.TimeUtils.DateTimeUtcNow;
				if (requestParameters.ToTime.Ticks + aggregationTime.Period.Ticks > current.Ticks)
				{
					var lastHistoryItem = historyItems.LastOrDefault();
					IList<IHistoryItem> launchHistoryItems = null;
					if (lastHistoryItem != null)
					{
						// Starts one period after the last bar's open, i.e. at the first bar the
						// candle call did not return. Only items newer than that last bar are
						// appended, so it is never duplicated.
						launchHistoryItems = LoadRemainingHistoryFromBasePeriod(requestParameters, lastHistoryItem.TicksLeft + aggregationTime.Period.Ticks);
						if (launchHistoryItems != null)
							historyItems.AddRange(launchHistoryItems.Where(x => x.TicksLeft > lastHistoryItem.TicksLeft).ToArray());
					}
					else
					{
						// With no candles at all, a range shorter than one period starts at
						// FromTime; otherwise the top-up starts one period before ToTime. For
						// example, with 5-minute bars, 10:00 to 10:03 starts at 10:00, while 9:00
						// to 10:00 starts at 9:55.
						if ((requestParameters.ToTime - requestParameters.FromTime).Ticks < aggregationTime.Period.Ticks)
							launchHistoryItems = LoadRemainingHistoryFromBasePeriod(requestParameters, requestParameters.FromTime.Ticks);
						else
							launchHistoryItems = LoadRemainingHistoryFromBasePeriod(requestParameters, requestParameters.ToTime.AddTicks(-aggregationTime.Period.Ticks).Ticks);

						if (launchHistoryItems != null)
							historyItems.AddRange(launchHistoryItems.Where(x => x.TicksLeft >= requestParameters.FromTime.Ticks));
					}
				}

				break;
			}
		}

		return historyItems;
	}

	/// <summary>
	/// Builds a copy of the request that starts at fromTicks and uses a finer period, loads it
	/// through LoadHistory, and aggregates the result back into the original period. Returns null
	/// when the start is not before ToTime, when the request is not time-based, or when nothing was
	/// loaded.
	/// </summary>
	private IList<IHistoryItem> LoadRemainingHistoryFromBasePeriod(HistoryRequestParameters source, long fromTicks)
	{
		if (fromTicks >= source.ToTime.Ticks)
			return null;

		if (!(source.Aggregation is HistoryAggregationTime aggregationTimeSource))
			return null;

		var newSource = new HistoryRequestParameters(source) { FromTime = new DateTime(fromTicks, DateTimeKind.Utc) };
		// Second-based periods fall back to TICK1, periods up to Hour by BasePeriod's numeric
		// value fall back to one-minute data, and all others fall back to daily data.
		if (aggregationTimeSource.Period.BasePeriod == BasePeriod.Second)
			newSource.Aggregation = new HistoryAggregationTime(Period.TICK1, aggregationTimeSource.HistoryType);
		else if ((int)aggregationTimeSource.Period.BasePeriod <= (int)BasePeriod.Hour)
			newSource.Aggregation = new HistoryAggregationTime(Period.MIN1, aggregationTimeSource.HistoryType);
		else
			newSource.Aggregation = new HistoryAggregationTime(Period.DAY1, aggregationTimeSource.HistoryType);

		// Re-enters LoadHistory with the finer request, so it uses the same cache lookup, client
		// calls and error reporting as the outer call.
		var historyItems = LoadHistory(newSource);
		if (historyItems == null || historyItems.Count == 0)
			return null;

		// For day-based targets, each fine item is moved to midnight at the start of the following
		// day. For example, an item at 14:00 is moved to 00:00 of the next date.
		if (aggregationTimeSource.Period.BasePeriod == BasePeriod.Day)
		{
			foreach (var historyItem in historyItems)
			{
				var t = historyItem.TimeLeft;
				t = t.Date;
				t = t.AddDays(1);
				historyItem.TicksLeft = t.Ticks;
			}
		}

		// The processor is created from the original request, so the items are grouped by the
		// original period and history type.
		return Core.Instance.HistoryAggregations.CreateHistoryProcessor(source).AggregateHistory(new HistoryHolder(historyItems, newSource, 100));
	}

	/// <summary>
	/// Unknown symbols are ignored. Each platform feed type maps to one client channel, and the
	/// symbol's capability flags decide whether that channel is opened at all.
	/// </summary>
	public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
	{
		if (!(dataCache.TryGetAnySymbol(parameters.SymbolId, out IDeltaSymbol symbol)))
			return;

		switch (parameters.SubscribeType)
		{
			case SubscribeQuoteType.Quote:
			{
				if (symbol.HasQuotesData)
				{
					connection.SubscribeTicker(symbol);
				}

				break;
			}
			case SubscribeQuoteType.Level2:
			{
				if (symbol.HasOrderBookData)
				{
					connection.SubscribeQuotes(symbol);
				}

				break;
			}
			// Last data comes from the trades channel for indexes and from the order-book
			// subscription for every other symbol type.
			case SubscribeQuoteType.Last:
			{
				if (symbol.SymbolType == DeltaSymbolType.Index)
				{
					connection.SubscribeTrades(symbol);
				}
				else
				{
					connection.SubscribeOrderBook(symbol);
				}

				break;
			}
			case SubscribeQuoteType.Mark:
			{
				if (symbol.HasMarkData)
				{
					connection.SubscribeMarkPrice(symbol);
				}

				break;
			}
		}
	}

	/// <summary>
	/// Mirrors SubscribeSymbol case by case, so each unsubscribe closes the same channel that the
	/// matching subscribe opened.
	/// </summary>
	public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
	{
		if (!(dataCache.TryGetAnySymbol(parameters.SymbolId, out IDeltaSymbol symbol)))
			return;

		switch (parameters.SubscribeType)
		{
			case SubscribeQuoteType.Quote:
			{
				if (symbol.HasQuotesData)
				{
					connection.UnsubscribeTicker(symbol);
				}

				break;
			}
			case SubscribeQuoteType.Level2:
			{
				if (symbol.HasOrderBookData)
				{
					connection.UnsubscribeQuotes(symbol);
				}

				break;
			}
			case SubscribeQuoteType.Last:
			{
				if (symbol.SymbolType == DeltaSymbolType.Index)
				{
					connection.UnsubscribeTrades(symbol);
				}
				else
				{
					connection.UnsubscribeOrderBook(symbol);
				}
				break;
			}
			case SubscribeQuoteType.Mark:
			{
				if (symbol.HasMarkData)
				{
					connection.UnsubscribeMarkPrice(symbol);
				}

				break;
			}
		}
	}

	/// <summary>
	/// A missing trade price becomes 0, and the side is converted into the platform aggressor flag.
	/// </summary>
	private void OnMarketData(IDeltaSymbol symbol, DeltaVendor.Common.Trade last)
	{
		base.PushMessage(new Last(symbol.Id, last.Price.GetValueOrDefault(), last.Size, last.Time)
		{
			AggressorFlag = DeltaConverter.ToAggressorFlag(last.Side),
		});
	}

	private void OnMarketData(IDeltaSymbol symbol, DeltaVendor.Common.QuoteUpdate quote)
	{
		base.PushMessage(new Quote(symbol.Id, quote.Bid, quote.BidQty, quote.Ask, quote.AskQty, quote.Time));
	}

	/// <summary>
	/// The mark message carries the update's time and price, with NaN as its fourth value.
	/// </summary>
	private void OnMarketData(IDeltaSymbol symbol, DeltaVendor.Common.PriceUpdate mark)
	{
		base.PushMessage(new Mark(symbol.Id, mark.Time, mark.Price, double.NaN));
	}

	/// <summary>
	/// Spot price updates are pushed as Last with zero size, stamped with the platform's current
	/// UTC time rather than a time from the update.
	/// </summary>
	private void OnMarketData(IDeltaSymbol symbol, DeltaVendor.Common.PriceValue tick)
	{
		base.PushMessage(new Last(symbol.Id, tick.Price, 0, Core.Instance.TimeUtils.DateTimeUtcNow));
	}

	/// <summary>
	/// isStartData marks the first ticker of a subscription: only then are last, last size, mark
	/// and the top-of-book quote filled. Every ticker carries the session statistics, and each
	/// field is set only when the ticker has a value for it.
	/// </summary>
	private void OnMarketData(IDeltaSymbol symbol, DeltaVendor.Common.Ticker ticker, bool isStartData)
	{
		var bar = new DayBar(symbol.Id, ticker.Time);

		if (isStartData)
		{
			if (ticker.Close.HasValue)
				bar.Last = ticker.Close.Value;

			if (ticker.Size.HasValue)
				bar.LastSize = ticker.Size.Value;

			if (ticker.MarkPrice.HasValue)
				bar.Mark = ticker.MarkPrice.Value;

			// For indexes, the spot index price replaces the close as the last value when both are
			// present.
			if (symbol.SymbolType == DeltaSymbolType.Index)
			{
				if (ticker.SpotIndexPrice.HasValue)
					bar.Last = ticker.SpotIndexPrice.Value;
			}

			if (ticker.Quote != null)
			{
				bar.Ask = ticker.Quote.Ask;
				bar.AskSize = ticker.Quote.AskQty;
				bar.Bid = ticker.Quote.Bid;
				bar.BidSize = ticker.Quote.BidQty;
			}
		}

		if (ticker.Open.HasValue)
			bar.Open = ticker.Open.Value;

		if (ticker.High.HasValue)
			bar.High = ticker.High.Value;

		if (ticker.Low.HasValue)
			bar.Low = ticker.Low.Value;

		if (ticker.Volume.HasValue)
			bar.Volume = ticker.Volume.Value;

		if (ticker.Turnover.HasValue)
			bar.QuoteAssetVolume = ticker.Turnover.Value;

		if (ticker.OpenInterest.HasValue)
			bar.OpenInterest = ticker.OpenInterest.Value;

		// The rate is scaled down by 100; for example, 0.01 becomes 0.0001.
		if (ticker.FundingRate.HasValue)
			bar.FundingRate = ticker.FundingRate.Value / 100;

		if (ticker.PriceLimits != null)
		{
			if (ticker.PriceLimits.Upper.HasValue)
				bar.TopPriceLimit = ticker.PriceLimits.Upper.Value;

			if (ticker.PriceLimits.Lower.HasValue)
				bar.BottomPriceLimit = ticker.PriceLimits.Lower.Value;
		}

		// Each Greek is copied only when the ticker has a value for it, so an absent Greek leaves
		// the bar's own value unchanged.
		if (ticker.Greeks != null)
		{
			if (ticker.Greeks.Vega.HasValue)
				bar.Vega = ticker.Greeks.Vega.Value;
			if (ticker.Greeks.Delta.HasValue)
				bar.Delta = ticker.Greeks.Delta.Value;
			if (ticker.Greeks.Gamma.HasValue)
				bar.Gamma = ticker.Greeks.Gamma.Value;
			if (ticker.Greeks.Rho.HasValue)
				bar.Rho = ticker.Greeks.Rho.Value;
			if (ticker.Greeks.Theta.HasValue)
				bar.Theta = ticker.Greeks.Theta.Value;
		}

		base.PushMessage(bar);
	}

	/// <summary>
	/// Each level is a two-element array of price and volume. The whole snapshot is pushed as one
	/// DOMQuote, so the book is rebuilt in a single message.
	/// </summary>
	private void OnL2OB(IDeltaSymbol symbol, DeltaVendor.DeltaOrderBookMessage depth)
	{
		var message = new DOMQuote(symbol.Id, depth.Time);

		foreach (var ask in depth.Asks)
			message.Asks.Add(OnDepth(QuotePriceType.Ask,symbol, ref ask[0], ref ask[1], depth.Time));

		foreach (var bid in depth.Bids)
			message.Bids.Add(OnDepth(QuotePriceType.Bid,symbol, ref bid[0], ref bid[1], depth.Time));

		base.PushMessage(message);
	}

	/// <summary>
	/// Each changed level is pushed on its own, with asks and bids interleaved by index up to the
	/// longer side. For example, three asks and one bid are sent as ask0, bid0, ask1, ask2.
	/// </summary>
	private void OnL2OB_D(IDeltaSymbol symbol, DeltaVendor.DeltaOrderBookMessage depth)
	{
		for (int count = Math.Max(depth.Asks.Length, depth.Bids.Length), i = 0; i < count; i++)
		{
			if (depth.Asks.Length > i)
			{
				var ask = depth.Asks[i];
				base.PushMessage(OnDepth(QuotePriceType.Ask, symbol, ref ask[0], ref ask[1], depth.Time));
			}

			if (depth.Bids.Length > i)
			{
				var bid = depth.Bids[i];
				base.PushMessage(OnDepth(QuotePriceType.Bid, symbol, ref bid[0], ref bid[1], depth.Time));
			}
		}
	}

	/// <summary>
	/// Spot products get a lot size of 1, and their lot limits come from the specs, defaulting to
	/// 1. Other products use the contract value as the lot size, and that same value as the
	/// notional step. Options additionally get their series, underlier, strike, put/call type and
	/// Mark history. Extra info rows are added only for fields that have values. Returns true once
	/// the symbol is built.
	/// </summary>
	private bool OnSymbol(DeltaVendor.API.Products.ProductInfo api_symbol, out MessageSymbol symbol)
	{
		var messageSymbol = new MessageSymbol(api_symbol.Id)
		{
			Name = api_symbol.FormattedName,
			SymbolType = DeltaConverter.ToSymbolType(api_symbol.SymbolType),
			Description = api_symbol.Description,

			HistoryType = HistoryType.Last,

			QuotingType = SymbolQuotingType.LotSize,
			DeltaCalculationType = DeltaCalculationType.AggressorFlag,

			AllowCalculateRealtimeChange = false,
			AllowCalculateRealtimeTicks = false,
			AllowCalculateRealtimeVolume = false,
			AllowCalculateRealtimeTrades = false,
			AllowAbbreviatePriceByTickSize = true,

			ExpirationDate = api_symbol.SettlementTime ?? default,
			ExchangeId = a.x.냇(),

			ProductAssetId = api_symbol.UnderlyingAsset?.Id.ToString(),
			QuotingCurrencyAssetID = api_symbol.QuotingAsset?.Id.ToString(),

			VariableTickList = [new VariableTick(api_symbol.TickSize.GetValueOrDefault())],

			SymbolAdditionalInfo = [],
		};

		if (api_symbol.SymbolType == DeltaSymbolType.Spot)
		{
			messageSymbol.LotSize = 1;

			if (api_symbol.Specs != null)
			{
				messageSymbol.MinLot = api_symbol.Specs.MinOrderSize ?? 1;
				messageSymbol.MaxLot = api_symbol.Specs.MaxOrderSize ?? 1;
				// The lot step follows the decimal places of the minimum lot; for example, a
				// minimum lot of 0.001 has precision 3, giving a step of 0.001.
				messageSymbol.LotStep = Math.Pow(10, CoreMath.GetValuePrecision((decimal)messageSymbol.MinLot) * -1);
				messageSymbol.NotionalValueStep = messageSymbol.LotStep;
			}
		}
		else
		{
			// A missing contract value falls back to 1, so the lot size and notional step are then
			// 1 as well.
			messageSymbol.LotSize = api_symbol.ContractValue ?? 1;
			messageSymbol.MinLot = 1;
			messageSymbol.NotionalValueStep = messageSymbol.LotSize;
		}

		if (api_symbol.SymbolType == DeltaSymbolType.Options)
		{
			messageSymbol.OptionSerieId = api_symbol.OptionSerieId;
			messageSymbol.UnderlierId = api_symbol.SpotIndex?.Id;
			messageSymbol.StrikePrice = api_symbol.StrikePrice ?? default;
			messageSymbol.OptionType = api_symbol.IsPutOption ? OptionType.Put : OptionType.Call;
			messageSymbol.HistoryType = HistoryType.Mark;
		}

		if (api_symbol.ImpactSize.HasValue)
		{
			messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = a.x.냪(),
				NameKey = loc.key(a.x.냪()),
				ToolTipKey = loc._(a.x.냪(), null, a.x.냟()),
				GroupInfo = a.x.냧(),
				DataType = ComparingType.Numeric,
				Value = api_symbol.ImpactSize.Value,
				Hidden = false,
				SortIndex = 100
			});
		}

		// Commission rates are shown multiplied by 100; for example, 0.0005 is shown as 0.05.
		if (api_symbol.TakerCommisionRate.HasValue)
		{
			messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = a.x.넑(),
				NameKey = loc.key(a.x.넑()),
				ToolTipKey = loc._(a.x.넑(), null, a.x.냟()),
				GroupInfo = a.x.냧(),
				DataType = ComparingType.Numeric,
				Value = api_symbol.TakerCommisionRate.Value * 100,
				Hidden = false,
				SortIndex = 100
			});
		}

		if (api_symbol.MakerCommisionRate.HasValue)
		{
			messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = a.x.낵(),
				NameKey = loc.key(a.x.낵()),
				ToolTipKey = loc._(a.x.낵(), null, a.x.냟()),
				GroupInfo = a.x.냧(),
				DataType = ComparingType.Numeric,
				Value = api_symbol.MakerCommisionRate.Value * 100,
				Hidden = false,
				SortIndex = 100
			});
		}

		if (!string.IsNullOrEmpty(api_symbol.ContractUnitCurrency))
		{
			messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = a.x.났(),
				NameKey = loc.key(a.x.났()),
				ToolTipKey = loc._(a.x.났(), null, a.x.냟()),
				GroupInfo = a.x.냧(),
				DataType = ComparingType.String,
				Value = api_symbol.ContractUnitCurrency,
				Hidden = false,
				SortIndex = 100
			});
		}

		if (!string.IsNullOrEmpty(api_symbol.RawNotionalType))
		{
			messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = a.x.낡(),
				NameKey = loc.key(a.x.낡()),
				ToolTipKey = loc._(a.x.낡(), null, a.x.냟()),
				GroupInfo = a.x.냧(),
				DataType = ComparingType.String,
				Value = api_symbol.RawNotionalType,
				Hidden = false,
				SortIndex = 100
			});
		}

		if (!string.IsNullOrEmpty(api_symbol.DisruptionReason))
		{
			messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = a.x.낲(),
				NameKey = loc.key(a.x.낲()),
				ToolTipKey = loc._(a.x.낲(), null, a.x.냟()),
				GroupInfo = a.x.냧(),
				DataType = ComparingType.String,
				Value = api_symbol.DisruptionReason,
				Hidden = false,
				SortIndex = 100
			});
		}

		if (api_symbol.PositionSizeLimit.HasValue)
		{
			messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = a.x.낕(),
				NameKey = loc.key(a.x.낕()),
				ToolTipKey = loc._(a.x.낕(), null, a.x.냟()),
				GroupInfo = a.x.냧(),
				DataType = ComparingType.Numeric,
				Value = api_symbol.PositionSizeLimit.Value,
				Hidden = false,
				SortIndex = 100
			});
		}

		if (api_symbol.PositionSizeLimit.HasValue)
		{
			messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
			{
				Id = a.x.낕(),
				NameKey = loc.key(a.x.낕()),
				ToolTipKey = loc._(a.x.낕(), null, a.x.냟()),
				GroupInfo = a.x.냧(),
				DataType = ComparingType.Numeric,
				Value = api_symbol.PositionSizeLimit.Value,
				Hidden = false,
				SortIndex = 100
			});
		}

		symbol = messageSymbol;

		return symbol != null;
	}

	/// <summary>
	/// Indexes are exposed as futures-type symbols. When the index reports available options, the
	/// platform can request its option chain, which GetOptionSeries matches by the options' spot
	/// index id. Returns true once the symbol is built.
	/// </summary>
	private bool OnSymbol(DeltaVendor.API.Entities.DeltaIndex api_symbol, out MessageSymbol symbol)
	{
		var s = new MessageSymbol(api_symbol.Id)
		{
			Name = api_symbol.FormattedName,
			SymbolType = SymbolType.Futures,
			ExchangeId = a.x.냇(),

			ProductAssetId = api_symbol.UnderlyingAssetId.ToString(),
			QuotingCurrencyAssetID = api_symbol.QuoteAssetId.ToString(),

			AvailableOptions = api_symbol.HasAvailableOptions ? AvailableDerivatives.Options : AvailableDerivatives.None,

			HistoryType = HistoryType.Last,

			VariableTickList = [new VariableTick(api_symbol.TickSize.GetValueOrDefault())],
		};

		symbol = s;

		return symbol != null;
	}

	/// <summary>
	/// The minimum change is 10 raised to minus the asset's precision; for example, a precision of
	/// 8 gives 0.00000001.
	/// </summary>
	private bool OnAsset(DeltaAsset asset, out MessageAsset messageAsset)
	{
		messageAsset = new MessageAsset()
		{
			Id = asset.Id,
			Name = asset.Symbol,
			Description = asset.Name,
			MinimumChange = Math.Pow(10, -asset.Precision)
		};

		return messageAsset != null;
	}

	/// <summary>
	/// The level id combines the price with a side-specific value, so an ask and a bid at the same
	/// price get different ids, and an update at a known price addresses the same level. A zero
	/// volume marks the level as closed.
	/// </summary>
	private Level2Quote OnDepth(QuotePriceType type, IDeltaSymbol symbol, ref double price, ref double volume, DateTime time)
	{
		var orderCode = price + (type == QuotePriceType.Ask ? a.x.낶() : a.x.낢());

		return new Level2Quote(type, symbol.Id, orderCode, price, volume, time)
		{
			Closed = (volume == 0)
		};
	}
}
