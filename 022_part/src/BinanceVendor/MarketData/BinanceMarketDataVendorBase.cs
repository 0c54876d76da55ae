/*
 * Serves Binance market data to the platform: it answers symbol, asset, exchange and history
 * queries from a shared cache and the REST client, and turns stream messages into quotes, day
 * bars, trades and order book updates. Connect must succeed first, because it fills the exchange
 * info and may attach an external vendor. That vendor supplies quotes, level 2, day bars and
 * volume analysis, and it can also supply trades and part of the history. Incoming stream messages
 * are dispatched by type in OnMessage. Depth diffs reach only symbols registered through
 * SubscribeOrderBook.
 */
namespace BinanceVendor.MarketData
{
using BinanceVendor.Common;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Quantower.API.Client.Models;
using StreamConnectionManager.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;
using TradingPlatform.DataLayer.ExternalMarketDataVendor;

abstract class BinanceMarketDataVendorBase : BinanceStreamVendor
{
	/// <summary>
	/// Keyed by symbol. SubscribeOrderBook adds entries and UnsubscribeOrderBook removes them, and
	/// OnDiffDepth drops diffs for any symbol that has no entry.
	/// </summary>
	private readonly IDictionary<string, OrderBookProcessor> orderBookProcessors;

	public IBinanceMarketDataClient ApiClient { get; init; }

	public ExternalMarketDataVendor ExternalMarketDataVendor { get; init; }

	/// <summary>
	/// Decides which cached symbols GetSymbols exposes. Connect fails when it is null.
	/// </summary>
	public Predicate<BinanceSymbol> SymbolFiltrationPredicate { get; init; }

	/// <summary>
	/// Called once per SubscribeOrderBook call to create a fresh processor.
	/// </summary>
	public Func<OrderBookProcessor> OrderBookProcessorFactory { get; init; }

	protected BinanceMarketDataVendorBase(StreamConnectionManagerConfig parameters): base(parameters)=>orderBookProcessors = new Dictionary<string, OrderBookProcessor>();

	public override ConnectionResult Connect(ConnectRequestParameters parameters)
	{
		// The base connection has to succeed before anything else is loaded, and any other state
		// is returned to the caller unchanged.
		var r = base.Connect(parameters);
		if(r.State != ConnectionState.Connected)
			return r;
		var (token, reporting) = (parameters.CancellationToken, parameters.ConnectingProgress);
		// This check runs only after the base connection has succeeded, and a missing predicate
		// fails the whole connection.
		if(SymbolFiltrationPredicate is null)
			return ConnectionResult.CreateFail(loc.InvalidConfigurationProvided, null);
		reporting.Report(loc.ExchangeInformationLoading);
		// Execution.Await yields null and sets error when the request fails. The error text is
		// then appended to the failure message.
		Context.Cache.ExchangeInfo = Execution.Await(ApiClient.GetExchangeInfoAsync(BinanceRequestPriority.High, token), out var error);
		if(Context.Cache.ExchangeInfo is null)
			return ConnectionResult.CreateFail($"{loc.ErrorWhileExchangeInformationLoading}{error}", null);
		if(ExternalMarketDataVendor is not null)
		{
			reporting.Report(loc.ExternalMarketDataVendor);
			// Sets the data the external vendor provides. Last is added only when settings pick
			// the external vendor as the realtime trade source.
			var quoteQPDMask = QClientProvidedData.Quote | QClientProvidedData.Level2 | QClientProvidedData.DayBar | QClientProvidedData.VolumeAnalysis;
			if(Context.Settings.RealtimeTradesSource == RealtimeTradesSource.ExternalVendor)
				quoteQPDMask |= QClientProvidedData.Last;
			// IsOwnFeed is passed along, and it matches instruments whose FeedName equals the
			// configured feed name.
			var cr = ExternalMarketDataVendor.Connect(parameters, IsOwnFeed, quoteQPDMask);
			// A null or unconnected result only pushes a refuse message. The connection still
			// succeeds and the handler is still attached.
			if(cr is null)
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(loc.ExternalMarketDataVendorConnectionError));
			else if(cr.State != ConnectionState.Connected)
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(cr.Message));
			ExternalMarketDataVendor.NewMessage += OnExternalVendorMessage;
		}
		return ConnectionResult.CreateSuccess(loc.Connected);
	}

	public override void Disconnect()
	{
		if(ExternalMarketDataVendor is not null)
		{
			// The handler is detached before the external vendor disconnects, so nothing it raises
			// during shutdown is forwarded.
			ExternalMarketDataVendor.NewMessage -= OnExternalVendorMessage;
			ExternalMarketDataVendor.Disconnect();
		}
		base.Disconnect();
	}

	public override IList<MessageRule> GetRules(CancellationToken token)
	{
		var r = base.GetRules(token);
		r.Add(new(){Name = loc.VolumeAnalysis, Value = false});
		return r;
	}

	public override IList<MessageSymbol> GetSymbols(CancellationToken token)
	{
		var r = new List<MessageSymbol>();
		foreach(var s in Context.Cache.Symbols.Values.Where(IsSymbolAllowed))
		{
			var symbol = Factory.CreateSymbol(s);
			// Takes the tick size from the first entry of the external vendor's variable tick
			// list. The info value is that size in units of the Binance tick, so a volume tick of
			// 0.05 over a tick of 0.01 gives 5.
			if(ExternalMarketDataVendor is not null && ExternalMarketDataVendor.TryGetMessageSymbol(s.Name, out var e) && e.VariableTickList.FirstOrDefault() is { } v)
			{
				symbol.MinVolumeAnalysisTickSize = v.TickSize;
				symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem{GroupInfo = loc.VolumeAnalysis, SortIndex = 200, Id = loc.MinVolumeAnalysisTickSize, NameKey = loc.key(loc.MinVolumeAnalysisTickSize), ToolTipKey = loc.key(loc.MinVolumeAnalysisTickSize), DataType = ComparingType.Quantity, Value = symbol.MinVolumeAnalysisTickSize / BinanceSymbolHelper.GetTickSize(s), Hidden = false});
			}
			r.Add(symbol);
		}
		return r;
	}

	public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)=>new(){SymbolTypes = new List<SymbolType>{SymbolType.Crypto}};

	public override IList<MessageAsset> GetAssets(CancellationToken token)
	{
		var r = new List<MessageAsset>();
		foreach(var a in Context.Cache.Assets.Values)
		{
			var asset = Factory.CreateAsset(a);
			r.Add(asset);
		}
		// Without account info only cached assets are returned. Otherwise each balance whose asset
		// is missing from the cache gets its own balance asset.
		if(Context.Cache.AccountInfo is not{}i)
			return r;
		foreach(var balance in i.Balances)
			if(!Context.Cache.Assets.ContainsKey(balance.Asset))
			{
				var asset = Factory.CreateBalanceAsset(balance);
				r.Add(asset);
			}
		return r;
	}

	public override IList<MessageExchange> GetExchanges(CancellationToken token) => new List<MessageExchange>{new(){Id = Context.VendorName, ExchangeName = Context.VendorName}};

	public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellation)
	{
		// Tick and minute bars are always offered. The volume profile aggregations are added only
		// when the external vendor reports them.
		var aggregations = new List<String>{loc.Tick, loc.MinuteBars};
		var downloadingStepTick = TimeSpan.FromHours(1);
		var allowedPeriodsHistoryAggregationTimeStatistics = new Period[]{};
		var allowedBasePeriodsHistoryAggregationTimeStatistics = new BasePeriod[]{};
		if(ExternalMarketDataVendor is not null)
		{
			var allowedHistoryAggregation = ExternalMarketDataVendor.GetHistoryMetadata(cancellation);
			if(allowedHistoryAggregation.AllowedAggregations.Contains("Number Of Buy / Number Of Sell (Volume Profile)"))
				aggregations.Add("Number Of Buy / Number Of Sell (Volume Profile)");
			if(allowedHistoryAggregation.AllowedAggregations.Contains("Bid / Ask (Volume Profile)"))
				aggregations.Add("Bid / Ask (Volume Profile)");
			// When the external vendor supports tick history, the tick download step widens from 1
			// hour to 1 day.
			if(allowedHistoryAggregation.AllowedAggregations.Contains(loc.Tick))
				downloadingStepTick = TimeSpan.FromDays(1);
			allowedPeriodsHistoryAggregationTimeStatistics = allowedHistoryAggregation.AllowedPeriodsHistoryAggregationTimeStatistics;
			allowedBasePeriodsHistoryAggregationTimeStatistics = allowedHistoryAggregation.AllowedBasePeriodsHistoryAggregationTimeStatistics;
		}
		// The parallelism is capped at 4, so a 2-core machine gets 2 and a 16-core machine gets 4.
		return new (){AllowedAggregations = aggregations.ToArray(), AllowedPeriodsHistoryAggregationTime = new[]{Period.MIN1, Period.MIN3, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR2, Period.HOUR4, Period.HOUR6, Period.HOUR8, Period.HOUR12, Period.DAY1, new(BasePeriod.Day, 3), Period.MONTH1}, AllowedHistoryTypesHistoryAggregationTime = new[]{HistoryType.Last}, AllowedHistoryTypesHistoryAggregationTick = new[]{HistoryType.Last}, AllowedPeriodsHistoryAggregationTimeStatistics = allowedPeriodsHistoryAggregationTimeStatistics, AllowedBasePeriodsHistoryAggregationTimeStatistics = allowedBasePeriodsHistoryAggregationTimeStatistics, DownloadingStep_Tick = downloadingStepTick, DownloadingStep_Minute = TimeSpan.FromMinutes(50000), DegreeOfParallelism = Math.Min(4, Environment.ProcessorCount)};
	}

	public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
	{
		var (start, end, token) = (requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken);
		// Timestamps are Unix milliseconds, so a range ending before the epoch is empty and an
		// earlier start is clamped to the epoch.
		if(end.Ticks < DateTime.UnixEpoch.Ticks)
			return new List<IHistoryItem>();
		if(start.Ticks < DateTime.UnixEpoch.Ticks)
			start = DateTime.UnixEpoch;
		switch(requestParameters.Aggregation)
		{
			case HistoryAggregationTick _:
				// The external vendor receives LoadTickHistory as its callback.
				if(ExternalMarketDataVendor is not null)
					return ExternalMarketDataVendor.LoadHistory(requestParameters, this.LoadTickHistory);
				return this.LoadTickHistory(requestParameters);
			case HistoryAggregationTime time:
				// Periods that GetInterval does not map yield an empty result instead of a
				// request.
				var interval = GetInterval(time.Period);
				if(string.IsNullOrEmpty(interval))
					return new List<IHistoryItem>();
				var result = new List<IHistoryItem>();
				// An infinite loading period means one pass over the whole range. Otherwise the
				// request interval is split into chunks of that length, and each chunk is loaded
				// into the same result list.
				if(Context.Settings.HistoryLoadingPeriod == Timeout.InfiniteTimeSpan)
					this.LoadBars(result, start, end, requestParameters, interval, token);
				else
					foreach(var i in requestParameters.Interval.Split(Context.Settings.HistoryLoadingPeriod, false).ToArray())
						this.LoadBars(result, i.From, i.To, requestParameters, interval, token);
				return result;
			case HistoryAggregationTimeStatistics _:
			case HistoryAggregationVolumeProfile _:
				return ExternalMarketDataVendor.LoadHistory(requestParameters, null);
			default:
				return new List<IHistoryItem>();
		}
	}

	/// <summary>
	/// Loads the bars page by page. Each request runs from s to e, and the next s is the last bar's
	/// open plus one period. With 1-minute bars and a last open at 60000 ms, the next request
	/// starts at 120000 ms. Loading stops on an empty page, on cancellation, at a bar opening after
	/// ToTime, or on an error.
	/// </summary>
	protected virtual void LoadBars(List<IHistoryItem> result, DateTime start, DateTime end, HistoryRequestParameters requestParameters, string interval, CancellationToken token)
	{
		if(requestParameters.Aggregation is not HistoryAggregationTime h)
			return;
		var s = start.ToUnixMilliseconds();
		var e = end.ToUnixMilliseconds();
		while(s < e)
		{
			if(token.IsCancellationRequested)
				return;
			var bars = Execution.Await(ApiClient.GetCandlestickDataAsync(requestParameters.SymbolId, interval, s, e, BinanceRequestPriority.Medium, token), out var error);
			if(bars is not null)
			{
				// An empty page means no more bars exist in the range, which also keeps the loop
				// from spinning on an unchanged s.
				if(bars.Length == 0)
					return;
				s = GetNextStartTime(h.Period, bars);
				foreach(var b in bars)
				{
					if(token.IsCancellationRequested)
						return;
					// This compares against the overall request ToTime, not against the chunk end
					// e.
					if(b.OpenTime.AsUnixMillisecondsToDateTime() > requestParameters.ToTime)
						return;
					var lastHistoryItem = Factory.CreateHistoryItem(b);
					result.Add(lastHistoryItem);
				}
			}
			// A non-null page is appended before the error check. Any error pushes a refuse
			// message and ends loading.
			if(error is not null)
			{
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(error.ToString()));
				return;
			}
		}
	}

	static long GetNextStartTime(Period period, BinanceBar[] bars)
	{
		var res = period.Ticks;
		// Adds the Period's tick length to the last bar's open time and converts the result back
		// to milliseconds.
		return bars.Last().OpenTime.AsUnixMillisecondsToDateTime().AddTicks(res).ToUnixMilliseconds();
	}

	/// <summary>
	/// Serves trades from the live trade storage when it covers the interval. Otherwise it
	/// downloads aggregated trades in pages of 1000 and then appends the stored trades that are
	/// newer than the last downloaded id.
	/// </summary>
	IList<IHistoryItem> LoadTickHistory(HistoryRequestParameters requestParameters)
	{
		var result = new List<IHistoryItem>();
		if(Context.Cache.LastStorages.TryGetValue(requestParameters.SymbolId, out var storage) && storage.TryGet(requestParameters.Interval, out var items, out var interval))
		{
			// A Default interval from the storage means the stored items are returned as they are,
			// with no download.
			if(interval == Interval<DateTime>.Default)
				return items.Select(p => new HistoryItemLast(p)).ToList<IHistoryItem>();
			// Any other returned interval replaces the request interval, so FromTime and ToTime
			// below come from it.
			requestParameters.Interval = interval;
		}
		else
		{
			items = Array.Empty<Last>();
		}
		var (start, end, token) = (requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken);
		var s = start.ToUnixMilliseconds();
		var e = end.ToUnixMilliseconds();
		var maxTradeId = 0L;
		while(s < e)
		{
			var response = Execution.Await(ApiClient.GetAggregatedTradesHistoryAsync(new()
			{
				Symbol = requestParameters.SymbolId, StartTime = s, Limit = 1000
			}, BinanceRequestPriority.Medium, token), out var error);
			if(error is not null)
			{
				PushMessage(MessageDealTicket.CreateRefuseDealTicket(error.ToString()));
				break;
			}
			if(response?.LastOrDefault() is not {}l)
				break;
			// The next page starts 1 ms after the last received trade, so a last trade at 1700 ms
			// leads to a request from 1701 ms.
			s = l.Time + 1;
			foreach(var r in response)
			{
				// s is already past this trade, so a trade beyond e also ends the outer loop.
				if(r.Time > e)
					break;
				maxTradeId = r.Id;
				var lastHistoryItem = Factory.CreateHistoryItem(r, result.LastOrDefault());
				result.Add(lastHistoryItem);
			}
		}
		foreach(var m in items)
		{
			//Skip if this trade is already loaded from history
			if(maxTradeId != 0L && long.TryParse(m.TradeId, out var id) && id <= maxTradeId)
				continue;
			maxTradeId = 0L;
			var lastHistoryItem = new HistoryItemLast(m);
			// Keeps TicksLeft strictly increasing, so a previous value of 100 and a new value of
			// 100 give 101.
			if(result.LastOrDefault() is {}l && l.TicksLeft >= lastHistoryItem.TicksLeft)
				lastHistoryItem.TicksLeft = l.TicksLeft + 1;
			result.Add(lastHistoryItem);
		}
		return result;
	}

	public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata()=>ExternalMarketDataVendor?.GetVolumeAnalysisMetadata() ?? base.GetVolumeAnalysisMetadata();

	/// <summary>
	/// Yields null when there is no external vendor.
	/// </summary>
	public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)=>ExternalMarketDataVendor?.LoadVolumeAnalysis(requestParameters);

	public override void OnMessage(StreamMetadata stream, object message)
	{
		switch (message)
		{
			case BinanceOrderBookTicker ticker:
				this.OnOrderBookTicker(ticker);
				break;
			case BinanceOrderBook order_book:
				this.OnOrderBook(stream.Name, order_book);
				break;
			case BinanceTicker t:
				this.OnTicker(t);
				break;
			case BinanceDiffDepth depth:
				this.OnDiffDepth(depth);
				break;
			case BinanceTrade trade:
				this.OnTrade(trade);
				break;
			case BinanceBar bar:
				this.OnBar(bar);
				break;
		}
		// The base handler runs for every message, whether or not it matched a case above.
		base.OnMessage(stream, message);
	}

	void OnOrderBookTicker(BinanceOrderBookTicker r)
	{
		// The quote is stamped with the platform's current UTC time, not with a time from the
		// message.
		var quote = Factory.CreateQuote(r, Core.Instance.TimeUtils.DateTimeUtcNow);
		PushMessage(quote);
	}

	void OnOrderBook(string r, BinanceOrderBook s)
	{
		// The symbol comes from the stream name and is upper-cased. Names that do not resolve are
		// dropped.
		if(!Factory.TryGetSymbolFromStreamName(r, out var symbol))
			return;
		var quote = Factory.CreateQuote(symbol.ToUpperInvariant(), s);
		PushMessage(quote);
	}

	private protected virtual void OnTicker(BinanceTicker r)
	{
		// The ticker is cached before the day bar is built from it.
		Context.Cache.Tickers[r.Symbol] = r;
		var pushBar = Factory.CreateDayBar(r, false);
		PushMessage(pushBar);
	}

	void OnDiffDepth(BinanceDiffDepth r)
	{
		if(!orderBookProcessors.TryGetValue(r.Symbol, out var processor))
			return;
		processor.Process(r);
	}

	private protected virtual void OnTrade(BinanceTrade r)
	{
		// Trades with an id at or below the cached one are dropped. A time at or before the cached
		// time is bumped by 1 ms, so a last trade at 5000 and a new one at 5000 give 5001. Each
		// accepted trade is cached, stored and then pushed.
		if(Context.Cache.LastTrade.TryGetValue(r.Symbol, out var lastTrade) && r.Id <= lastTrade.Id)
			return;
		if(lastTrade is not null && r.Time <= lastTrade.Time)
			r.Time = lastTrade.Time + 1;
		Context.Cache.LastTrade[r.Symbol] = r;
		var last = Factory.CreateLast(r);
		if(Context.Cache.LastStorages.TryGetValue(last.SymbolId, out var storage))
			storage.Put(last);
		PushMessage(last);
	}

	/// <summary>
	/// Builds synthetic trades from a bar update. Volume and trade count are deltas against the
	/// cached bar unless that bar was closed. There is one trade per changed OHLC price, padded
	/// with trades at the close price or trimmed to match the trade count.
	/// </summary>
	void OnBar(BinanceBar r)
	{
		try
		{
			// The first bar for a symbol, a gap between bars or an unknown symbol only updates the
			// cache, through the finally block.
			if(!(Context.Cache.LastBar.TryGetValue(r.Symbol, out var lastBar) && lastBar.CloseTime + 1 >= r.OpenTime && Context.Cache.Symbols.TryGetValue(r.Symbol, out var symbol)))
				return;
			var barVolume = lastBar.IsClosed ? r.Volume : r.Volume - lastBar.Volume;
			var barNumberOfTrades = lastBar.IsClosed ? r.NumberOfTrades : r.NumberOfTrades - lastBar.NumberOfTrades;
			var timeNow = Core.Instance.TimeUtils.DateTimeUtcNow;
			var openTime = r.OpenTime.AsUnixMillisecondsToDateTime();
			var closeTime = r.CloseTime.AsUnixMillisecondsToDateTime();
			// Clamps the generated time into the bar's open-to-close span.
			if(timeNow < openTime)
				timeNow = openTime;
			if(timeNow > closeTime)
				timeNow = closeTime;
			var quotes = new List<Last>();
			triggerUpdate(lastBar.Open, r.Open);
			triggerUpdate(lastBar.High, r.High);
			triggerUpdate(lastBar.Low, r.Low);
			triggerUpdate(lastBar.Close, r.Close);
			while(quotes.Count < barNumberOfTrades)
				quotes.Add(new(r.Symbol, (double)r.Close, double.NaN, timeNow));
			// Trimming removes from the front, so the earliest price changes are dropped. A
			// trade-count delta of zero removes every candidate.
			if(quotes.Count > barNumberOfTrades)
				quotes.RemoveRange(0, quotes.Count - barNumberOfTrades);
			var sizeLeft = 0M;
			for(var i = 0; i < quotes.Count; i++)
			{
				var quote = quotes[i];
				// Each trade is offset by i ticks to keep them ordered.
				quote.Time = timeNow.AddTicks(i);
				if(i == quotes.Count - 1)
					quote.Size = (double)(barVolume - sizeLeft);
				else
				{
					// Every trade except the last gets the average size floored to the lot step,
					// and the last takes the remainder. A volume of 1.0 over 3 trades with a 0.01
					// lot step gives 0.33, 0.33 and 0.34.
					var currentTradeSize = CoreMath.FloorToIncrement((double)(barVolume / quotes.Count), BinanceSymbolHelper.GetLotStep(symbol));
					quote.Size = currentTradeSize;
					sizeLeft += (decimal)currentTradeSize;
				}
				quote.QuoteAssetVolume = quote.Price * quote.Size;
			}
			foreach(var lastQuote in quotes)
			{
				// Forces each generated time past the last generated time for the symbol.
				if(Context.Cache.LastGeneratedTradeTime.TryGetValue(lastQuote.SymbolId, out var lastTradeTime) && lastTradeTime >= lastQuote.Time)
				{
					lastQuote.Time = lastTradeTime.AddTicks(1);
				}
				Context.Cache.LastGeneratedTradeTime[lastQuote.SymbolId] = lastQuote.Time;
				PushMessage(lastQuote);
			}

			void triggerUpdate(decimal lastTrade, decimal newTrade)
			{
				if(lastTrade != newTrade)
					quotes.Add(new(r.Symbol, (double)newTrade, double.NaN, timeNow));
			}
		}
		finally
		{
			// Always records the bar, even after an early return, so the next update has its
			// baseline.
			Context.Cache.LastBar[r.Symbol] = r;
		}
	}

	private void OnExternalVendorMessage(object sender, VendorEventArgs args)
	{
		// External trades are stored and pushed like stream trades, but without the id and time
		// checks.
		if(args.Message is Last last)
		{
			if(Context.Cache.LastStorages.TryGetValue(last.SymbolId, out var storage))
				storage.Put(last);
			PushMessage(last);
		}
	}

	void OnOrderBookProcessorMessage(object sender, Message msg)=>PushMessage(msg);

	private protected void SubscribeOrderBook(string symbol)
	{
		var processor = OrderBookProcessorFactory();
		processor.NewMessage += OnOrderBookProcessorMessage;
		// Dictionary.Add throws if the symbol is already subscribed.
		orderBookProcessors.Add(symbol, processor);
	}

	private protected void UnsubscribeOrderBook(string symbol)
	{
		// Unknown symbols are ignored. The handler is detached before Dispose so no further
		// messages are forwarded.
		if(!orderBookProcessors.TryGetValue(symbol, out var processor))
			return;
		orderBookProcessors.Remove(symbol);
		processor.NewMessage -= OnOrderBookProcessorMessage;
		processor.Dispose();
	}

	/// <summary>
	/// Maps a platform period to an interval string. Unsupported periods give null, which
	/// LoadHistory turns into an empty result.
	/// </summary>
	static string GetInterval(Period period)=>period.BasePeriod switch
	{
		BasePeriod.Minute => period.PeriodMultiplier switch{1 => loc.OneMinute, 3 => loc.ThreeMinutes, 5 => loc.FiveMinutes, 15 => loc.FifteenMinutes, 30 => loc.ThirtyMinutes, _ => null},
		BasePeriod.Hour => period.PeriodMultiplier switch{1 => loc.OneHour, 2 => loc.TwoHours, 4 => loc.FourHours, 6 => loc.SixHours, 8 => loc.EightHours, 12 => loc.TwelveHours, _ => null},
		BasePeriod.Day => period.PeriodMultiplier switch{1 => loc.OneDay, 3 => loc.ThreeDays, _ => null},
		BasePeriod.Week when period.PeriodMultiplier is 1 => loc.OneWeek,
		BasePeriod.Month when period.PeriodMultiplier is 1 => loc.OneMonth,
		_ => null
	};

	bool IsOwnFeed(QInstrument external)=>external.FeedName == Context.Settings.FeedName;

	bool IsSymbolAllowed(BinanceSymbol symbol)=>SymbolFiltrationPredicate(symbol);
}
}
