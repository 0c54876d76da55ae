/*
 * Adapts the dxFeed client and an instrument-profile provider to the trading platform's vendor
 * model. Symbol lookups, searches, futures chains and option strikes become MessageSymbol objects
 * that are cached by id, and each exchange or currency seen for the first time is pushed as a
 * message. History requests are routed by aggregation kind to tick or candle loads from the
 * client, and sizes and volumes are divided by a per-symbol round lot size. Subscriptions change
 * under a lock on the client, whose quote, trade, day-bar and order-book callbacks become Quote,
 * Last, DayBar, DOMQuote and Level2Quote messages sent through PushMessage. The constructor does
 * not set the symbols provider or the subscription manager, so both must be assigned before any
 * lookup, history or subscribe call.
 */
using DxFeedVendor.API.REST;
using DxFeedVendor.SymbolsProvider;
using DxFeedVendor.Utils;
using System;
using System.Buffers;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.NetworkInformation;
using System.Resources;
using System.Runtime.InteropServices;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using com.dxfeed.api;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using com.dxfeed.api.events;
using com.dxfeed.ipf;
using com.dxfeed.native;
using DxFeedVendor.API.Models;
using DxFeedVendor.API;

namespace DxFeedVendor
{
	/// <summary>
	/// Implements IDxFeedGetActiveContract through GetActiveFuturesContract, which
	/// CreateSymbolMessages' callers also use to point futures products at their active contract.
	/// </summary>
	internal class DxFeedCommonVendor : Vendor, IDxFeedGetActiveContract
	{
		/// <summary>
		/// Marks European-style option series ids: GetOptionSeries appends it and GetStrikes tests
		/// for it with Contains, which splits European strikes from all other strikes for the same
		/// underlier and date.
		/// </summary>
		private const string EU_OPTION_SERIE_POSTFIX = "_EU";

		/// <summary>
		/// The one client that all subscriptions, history loads and live callbacks go through;
		/// SubscribeSymbol and UnSubscribeSymbol also lock on it.
		/// </summary>
		protected readonly DxFeedClient client;

		protected Ping ping;

		/// <summary>
		/// Supplies every instrument profile used here; the constructor leaves it null.
		/// </summary>
		protected SymbolsProvider.DxFeedSymbolsProvider symbolsProvider;

		/// <summary>
		/// Builds the CandleSymbol for every subscription and history request and reports which
		/// feeds the user has, which decides how many exchange-specific symbols one instrument
		/// yields in CreateSymbolMessages.
		/// </summary>
		protected API.DxFeedUserActiveSubscriptionsManager userActiveSubscriptionManager;

		/// <summary>
		/// Exchange ids already announced; UpdateExchangesAndAssets pushes an exchange only when it
		/// is first added here.
		/// </summary>
		protected readonly HashSet<string> exchanges;

		/// <summary>
		/// Asset ids already announced, used by UpdateExchangesAndAssets the same way as the
		/// exchange set.
		/// </summary>
		protected readonly HashSet<string> assets;

		/// <summary>
		/// Filled by CheckSymbol; SubscribeSymbol checks it to decide whether to show the OPRA
		/// agreement notice.
		/// </summary>
		protected readonly HashSet<string> opraSymbols;

		/// <summary>
		/// Filled by CheckSymbol; SubscribeSymbol checks it to decide whether to show the OTC
		/// notice.
		/// </summary>
		protected readonly HashSet<string> otcSymbols;

		/// <summary>
		/// Ids of symbols loaded through GetFutureContracts; Client_OnDayBar uses it to route the
		/// previous-day price into either PreviousClose or PrevSettlementPrice.
		/// </summary>
		protected readonly HashSet<string> futuresSymbols;

		/// <summary>
		/// Symbols for which real order-book data has arrived; once a symbol is here,
		/// Client_OnNewQuote stops building a one-level DOM from its quotes.
		/// </summary>
		protected readonly HashSet<string> stopGenerateLeve2FromLevel1SymbolIds;

		/// <summary>
		/// Symbols by id. LoadHistory returns nothing and a market-depth subscription does nothing
		/// for an id that is missing here.
		/// </summary>
		protected readonly Dictionary<string, MessageSymbol> messageSymbolCache;

		/// <summary>
		/// Divisor for sizes and volumes per symbol; a missing entry means 1. Example: with a lot
		/// of 100, a trade of 500 shares is reported as 5.
		/// </summary>
		protected readonly Dictionary<string, double> symbolsEquitiesRoundLotSize;

		/// <summary>
		/// Last time pushed per symbol by Client_OnTimeSale, used to keep live trade times strictly
		/// increasing.
		/// </summary>
		private readonly Dictionary<string, DateTime> prevLastTimeCache;

		/// <summary>
        /// Indicates whether lot size is divided in equity
        /// </summary>
        public bool ApplyStocksLotSize { get; set; } = true;

        /// <summary>
        /// Each agreement notice is shown at most once per vendor instance: SubscribeSymbol clears
        /// the flag after the first push.
        /// </summary>
        protected bool showOPRAnotification = true;

		protected bool showOtcNotification = true;

		/// <summary>
		/// Close price type sent with candle requests of Day or longer periods in GetCandleHistory;
		/// shorter periods send none.
		/// </summary>
		internal DxFeedCandleClosePriceType CandleClosePriceType { get; set; }

		/// <summary>
		/// Passed to ToDxFeedOrderSource when a market-depth subscription picks its order source.
		/// </summary>
		internal DxFeedDomAggregation DomAggregationType { get; set; }

		/// <summary>
		/// When set, GetHistoryMetadata leaves out the "Tick bars" aggregation.
		/// </summary>
		internal bool UseTick1DataforNTicksBars { get; set; }

        /// <summary>
        /// Raised for every message in PushMessage, before the message reaches the base class.
        /// </summary>
        public event Action<Message> NewMessage;

		/// <summary>
		/// Wires the client's callbacks to the handlers below and starts with every cache and set
		/// empty.
		/// </summary>
		public DxFeedCommonVendor()
		{
			client = new DxFeedClient();
			client.OnOrderbookSnapshot += Client_OnOrderbookSnapshot;
			client.OnOrderbookUpdate += Client_OnOrderbookUpdate;
			client.OnNewQuote += Client_OnNewQuote;
			client.OnDayBar += Client_OnDayBar;
			client.OnTimeSale += Client_OnTimeSale;

			ping = new Ping();

			messageSymbolCache = new Dictionary<string, MessageSymbol>();
			symbolsEquitiesRoundLotSize = new Dictionary<string, double>();

			exchanges = new HashSet<string>();
			assets = new HashSet<string>();
			opraSymbols = new HashSet<string>();
			otcSymbols = new HashSet<string>();
			futuresSymbols = new HashSet<string>();
			stopGenerateLeve2FromLevel1SymbolIds = new HashSet<string>();
			prevLastTimeCache = new Dictionary<string, DateTime>();
		}

		/// <summary>
		/// Builds the result from the client's own connection flag and round-trip time.
		/// </summary>
		public override PingResult Ping()
		{
			return new PingResult()
			{
				State = client.IsConnected ? PingEnum.Connected : PingEnum.Disconnected,
				RoundTripTime = client.RoundtripTime,
			};
		}

		/// <summary>
		/// Detaches the event handlers before closing the client, then lets the base class finish.
		/// </summary>
		public override void Disconnect()
		{
			if (client != null)
			{
				client.OnOrderbookSnapshot -= Client_OnOrderbookSnapshot;
				client.OnOrderbookUpdate -= Client_OnOrderbookUpdate;
				client.OnNewQuote -= Client_OnNewQuote;
				client.OnTimeSale -= Client_OnTimeSale;

				client.Disconnect();
			}

			base.Disconnect();
		}

		/// <summary>
		/// Trading is reported as not allowed, and option boards default to 16 strikes.
		/// </summary>
		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			return new List<MessageRule>()
			{
				new MessageRule(){ Name = "Allow trading", Value = false },
				new MessageRule(){ Name = "DEFAULT_SHOW_STRIKES_COUNT", Value = 16 },
			};
		}

		/// <summary>
		/// Market, limit and stop orders, each only with day time-in-force.
		/// </summary>
		public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
		{
			List<OrderType> orderTypes = new List<OrderType>();

			orderTypes.Add(new MarketOrderType(TimeInForce.Day));
			orderTypes.Add(new LimitOrderType(TimeInForce.Day));
			orderTypes.Add(new StopOrderType(TimeInForce.Day));

			return orderTypes;
		}

		/// <summary>
		/// Loads the chain for a single root, spreads included.
		/// </summary>
		public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
		{
			List<MessageSymbolInfo> messageSymbolInfos = new List<MessageSymbolInfo>();

			messageSymbolInfos.AddRange(GetFutureContracts(new string[] { requestParameters.Root }, true, requestParameters.CancellationToken));

			return messageSymbolInfos;
		}

		/// <summary>
		/// Loads the futures chain for the given roots, converts each profile to messages, caches
		/// them and marks them as futures. For a product entry, whose profile type name is
		/// "PRODUCT", the multiplier is copied from the first profile whose product equals the
		/// product's own symbol. Example: for a product with symbol R, the group keyed R holds the
		/// contracts of R, and the first one's multiplier is set on R.
		/// </summary>
		protected IList<MessageSymbol> GetFutureContracts(string[] roots, bool withSpreads, CancellationToken token)
		{
			List<MessageSymbol> messageSymbols = new List<MessageSymbol>();

			var instruments = symbolsProvider.GetFutureContracts(roots, withSpreads, token);

			// A null product is keyed as an empty string, since a dictionary key cannot be null.
			var instruments_groupByProduct = instruments.GroupBy(f => f.GetProduct() ?? string.Empty).ToDictionary(f => f.Key);

			foreach (InstrumentProfile instrument in instruments)
			{
				if (instrument.GetTypeName() == "PRODUCT" && instruments_groupByProduct.TryGetValue(instrument.GetSymbol(), out var product) && product.FirstOrDefault() is InstrumentProfile firstOrDefault)
				{
					instrument.SetMultiplier(firstOrDefault.GetMultiplier());
				}

				// Each message is cached by id and its instrument's exchanges and currencies are
				// registered; a FuturesContract message, which CreateSymbolMessage gives only to
				// product entries, has its trading symbol set to the active contract when one is
				// found.
				foreach (MessageSymbol messageSymbol in CreateSymbolMessages(instrument))
				{
					messageSymbolCache[messageSymbol.Id] = messageSymbol;
					UpdateExchangesAndAssets(instrument);

					if (messageSymbol.FutureContractType == FutureContractType.FuturesContract)
					{
						var f = GetActiveFuturesContract(messageSymbol.Root, token);
						if (f != null)
							messageSymbol.SetTradingSymbol(f.Id);
					}

					messageSymbols.Add(messageSymbol);
					futuresSymbols.Add(messageSymbol.Id);
				}
			}

			return messageSymbols;
		}

		/// <summary>
		/// Answers from the cache first. Otherwise it looks the instrument up by base symbol,
		/// builds its messages, caches and registers the chosen one, flags it as OPRA or OTC, and
		/// links a futures product to its active contract.
		/// </summary>
		public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
		{
			if (messageSymbolCache.ContainsKey(requestParameters.SymbolId))
			{
				return messageSymbolCache[requestParameters.SymbolId];
			}

			// A requested id may carry candle attributes, such as the exchange code
			// CreateSymbolMessages adds; BaseSymbol strips them so the provider sees the plain
			// instrument.
			var candleSymbol = CandleSymbol.ValueOf(requestParameters.SymbolId);

			var instrument = symbolsProvider.GetNonFixedSymbol(candleSymbol.BaseSymbol, requestParameters.CancellationToken);

			if (instrument != null)
			{
				MessageSymbol[] msymbols = CreateSymbolMessages(instrument);

				// One instrument can yield several exchange-specific messages, so the one with
				// exactly the requested id is preferred, and the first is used when none matches.
				var ms = msymbols.FirstOrDefault(s => s.Id == requestParameters.SymbolId) ?? msymbols.FirstOrDefault();
				messageSymbolCache[ms.Id] = ms;

				UpdateExchangesAndAssets(instrument, true);

				CheckSymbol(ms);

				if (ms.FutureContractType == FutureContractType.FuturesContract)
				{
					var f = GetActiveFuturesContract(ms.Root, requestParameters.CancellationToken);
					if (f != null)
						ms.SetTradingSymbol(f.Id);
				}

				return ms;
			}

			// Reached only when the provider finds no instrument.
			return base.GetNonFixedSymbol(requestParameters);
		}

		public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
		{
			var messageSymbols = new List<MessageSymbolInfo>();

			// An empty filter returns an empty list without querying the provider.
			if (string.IsNullOrEmpty(requestParameters.FilterName))
			{
				return messageSymbols;
			}

			var instruments = symbolsProvider.SearchSymbols(requestParameters.FilterName, requestParameters.ExchangeIds.ToArray(), requestParameters.CancellationToken);
			// If there is an exact match and it was not in the first 100 symbols, you need to search and add the exact match
			instruments.AddRange(symbolsProvider.SearchSymbols("=" + requestParameters.FilterName, requestParameters.ExchangeIds.ToArray(), requestParameters.CancellationToken));

			foreach (InstrumentProfile instrument in instruments)
			{
				SymbolType symbolType = instrument.GetSymbolType();

				// The check runs whenever the count is a multiple of 100, zero included, so it
				// runs before the first add and after each hundred. On cancellation, the results
				// gathered so far are dropped and an empty list is returned.
				if (messageSymbols.Count % 100 == 0)
				{
					if (requestParameters.CancellationToken.IsCancellationRequested)
					{
						messageSymbols.Clear();
						break;
					}
				}

				// Only instruments of the requested symbol types are converted; the others are
				// skipped without registering their exchanges.
				if (requestParameters.SymbolTypes.Contains(symbolType))
				{
					UpdateExchangesAndAssets(instrument, true);

					foreach (MessageSymbol ms in CreateSymbolMessages(instrument))
					{
						messageSymbols.Add(ms);
					}
				}
			}

			return messageSymbols;
		}

		/// <summary>
		/// Returns the strikes of one expiration, filtered by option style to match the series id.
		/// A message already cached under the profile's symbol is reused; otherwise new messages
		/// are built and returned but not cached. Each returned symbol is flagged as OPRA or OTC if
		/// it qualifies.
		/// </summary>
		public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
		{
			var messageSymbols = new List<MessageSymbolInfo>();

			var instruments = symbolsProvider.GetStrikes(requestParameters.UnderlierId, requestParameters.ExpirationDate, requestParameters.CancellationToken);

			// Example: a series id ending in "_EU" keeps only European strikes, and the same id
			// without the suffix keeps every style other than European.
			var united = requestParameters.SerieId.Contains(EU_OPTION_SERIE_POSTFIX);
			foreach (InstrumentProfile instrument in instruments)
			{
				var sift = true;

				DxFeedOptionExpirationStyle optionStyle = instrument.TryGetOptionStyle();

				if (united)
				{
					sift = optionStyle == DxFeedOptionExpirationStyle.European;
				}
				else
				{
					sift = optionStyle != DxFeedOptionExpirationStyle.European;
				}

				if (sift)
				{
					UpdateExchangesAndAssets(instrument);

					if (!messageSymbolCache.TryGetValue(instrument.GetSymbol(), out var msymbold))
					{
						foreach (MessageSymbol msymbol in CreateSymbolMessages(instrument))
						{
							messageSymbols.Add(msymbol);
							CheckSymbol(msymbol);
						}
					}
					else
					{
						messageSymbols.Add(msymbold);
						CheckSymbol(msymbold);
					}
				}
			}

			return messageSymbols;
		}

		/// <summary>
		/// Each expiration date can produce two series: one with the "_EU" suffix and name "EU" if
		/// any of its instruments is European, and one without the suffix if any instrument has
		/// another style. A date with both kinds yields both series.
		/// </summary>
		public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
		{
			var optionSeries = new List<MessageOptionSerie>();

			var result = symbolsProvider.GetOptionSeries(requestParameters.UnderlierId, requestParameters.ExchangeId, requestParameters.CancellationToken);

			foreach (var optionSerie in result)
			{
				if (optionSerie.Instruments.Any(ip => ip.TryGetOptionStyle() == DxFeedOptionExpirationStyle.European))
				{
					optionSeries.Add(new MessageOptionSerie()
					{
						ExchangeId = requestParameters.ExchangeId,
						ExpirationDate = optionSerie.Date,
						Id = $"{requestParameters.UnderlierId}_{optionSerie.Date}{EU_OPTION_SERIE_POSTFIX}",
						UnderlierId = requestParameters.UnderlierId,
						Name = "EU",
					});
				}

				if (optionSerie.Instruments.Any(ip => ip.TryGetOptionStyle() != DxFeedOptionExpirationStyle.European))
				{
					optionSeries.Add(new MessageOptionSerie()
					{
						ExchangeId = requestParameters.ExchangeId,
						ExpirationDate = optionSerie.Date,
						Id = $"{requestParameters.UnderlierId}_{optionSerie.Date}",
						UnderlierId = requestParameters.UnderlierId,
					});
				}
			}

			return optionSeries;
		}

		public override bool AllowNonFixedList => true;

		/// <summary>
		/// Adds "Composite", the exchange id that CreateSymbolMessages gives to consolidated
		/// symbols, so those symbols have a matching exchange.
		/// </summary>
		public override IList<MessageExchange> GetExchanges(CancellationToken token)
		{
			var ls = base.GetExchanges(token);
			ls.Add(CreateExchangeMessage("Composite"));

			return ls;
		}

		/// <summary>
		/// Returns null when the provider has no active contract. Otherwise the first message built
		/// from the profile is cached, its exchanges and currencies are registered, and it is
		/// flagged as OPRA or OTC.
		/// </summary>
		public MessageSymbolInfo GetActiveFuturesContract(string root, CancellationToken token)
		{
			var profile = symbolsProvider.GetActiveFuturesContract(root, token);

			if (profile == null)
				return null;

			var messageSymbolInfo = CreateSymbolMessages(profile)?.FirstOrDefault();
			if (messageSymbolInfo != null)
			{
				messageSymbolCache[messageSymbolInfo.Id] = messageSymbolInfo;
				UpdateExchangesAndAssets(profile);
				CheckSymbol(messageSymbolInfo);
			}

			return messageSymbolInfo;
		}

		/// <summary>
		/// Download steps are one day for tick data, 60 days for minute data and 1000 days for
		/// daily data; tick aggregation offers Last and BidAsk, while time aggregation offers Last,
		/// Bid and Ask.
		/// </summary>
		public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
		{
			HistoryMetadata metadata = new HistoryMetadata();

			metadata.AllowedAggregations = UseTick1DataforNTicksBars ? new[] { "Tick", "Time" } : new[] { "Tick", "Tick bars", "Time" };
			metadata.AllowedPeriodsHistoryAggregationTime = DxFeedCandleHistoryRangeManager.GetAvailablePeriods().ToArray();
			metadata.AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last, HistoryType.Bid, HistoryType.Ask };
			metadata.AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last, HistoryType.BidAsk };
			metadata.DownloadingStep_Tick = TimeSpan.FromDays(1);
			metadata.DownloadingStep_Minute = TimeSpan.FromDays(60);
			metadata.DownloadingStep_Day = TimeSpan.FromDays(1000);

			metadata.BarTimeCorrectionHandler = static (Symbol symbol, DateTime dateTime, out DateTime correctedDateTime) => // static - better for memory and performance
			{
				correctedDateTime = dateTime;

				// add 10 hours because not considered by dxFeed that candle open and start of period (center and edge) is different
				correctedDateTime = dateTime.AddHours(10);

				return true;
			};

			return metadata;
		}

		/// <summary>
		/// This method is used to load candlestick data from data source and convert it to terminal data
		/// </summary>
		/// <param name="requestParameters">Request parameters containing interval, symbols and other characteristics for data retrieval</param>
		/// <returns>Terminal candle data</returns>
		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			var candles = new List<IHistoryItem>();

			// An id that was never cached yields no history.
			if (!messageSymbolCache.TryGetValue(requestParameters.SymbolId, out MessageSymbol msymbol))
			{
				return candles;
			}

			// Looked up by Name, which CreateSymbolMessage sets equal to the symbol id.
			var round_lot_size = symbolsEquitiesRoundLotSize.GetValueOrDefault(msymbol.Name, 1.0);

			switch (requestParameters.Aggregation)
			{
				case HistoryAggregationTick ht:
					switch (ht.HistoryType)
					{
						case HistoryType.Last:
							{
								ICandleSymbolAttribute priceAttribute = ht.HistoryType.ToDxFeed();
								ICandleSymbolAttribute tick1 = Period.TICK1.ToDxFeed();
								long prevTicks = 0;

								// Trades are read as one-tick candles with the Last price
								// attribute, with the XNAS flag set for Nasdaq-only symbols.
								var candleSymbol = this.userActiveSubscriptionManager.GetCandleSymbol(new GetCandleSymbolParameters(requestParameters.SymbolId, msymbol.SymbolType, tick1, priceAttribute) { IsXNAS = msymbol.ExchangeId.Equals("XNAS") });

								// DxFeedTickDataItem is struct type, so no ref to anything, no need to optimize this foreach
								foreach (DxFeedTickDataItem tick in client.GetTickHistory(candleSymbol, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken))
								{
									// Ticks that are not valid trades or have a NaN price are
									// dropped, and a NaN size counts as zero volume.
									if (tick.IsValidTrade && !double.IsNaN(tick.Price))
									{
										double size = double.IsNaN(tick.Size) ? 0 : (tick.Size);

										HistoryItemLast item = new HistoryItemLast()
										{
											Price = tick.Price,
											Volume = size / round_lot_size,
											TicksLeft = tick.Time.Ticks,
											AggressorFlag = tick.AggressorFlag.ToTerminal(),
										};

										if (tick.OpenInterest is not null)
											item.OpenInterest = tick.OpenInterest.Value;

										// Buyer and seller codes are replaced by their
										// TurkishCorporateCodeCache entry when one exists;
										// otherwise the raw code, possibly null, is kept.
										if (tick is IDxFeedByuerSellerDataItem item_extended)
										{
											if (item_extended.Buyer != null && TurkishCorporateCodeCache.Cache.TryGetValue(item_extended.Buyer, out string buyer)) // buyer could be null
												item.Buyer = buyer;
											else
												item.Buyer = item_extended.Buyer;

											if (item_extended.Seller != null && TurkishCorporateCodeCache.Cache.TryGetValue(item_extended.Seller, out string seller)) // seller could be null
												item.Seller = seller;
											else
												item.Seller = item_extended.Seller;
										}

										// time should be unique, because it is primary key for candles in some mechanisms
										if (item.TicksLeft <= prevTicks)
											item.TicksLeft = prevTicks + 1;
										// prevTicks follows the adjusted value, so raw times 100,
										// 100, 99 come out as 100, 101, 102.
										prevTicks = item.TicksLeft;

										candles.Add(item);
									}
								}
							}
							break;
						// Bid Ask works only for Turkish stocks
						case HistoryType.BidAsk:
							{
								// For any exchange other than Bist, the result is empty.
								if (requestParameters.Symbol.ExchangeId.ToTickDataType() != DxFeedTickDataType.Bist)
									return candles;

								// Bids and asks are loaded as two separate one-tick candle series
								// and then paired by index, so both must be non-empty and of equal
								// length; otherwise an error is logged and the result stays empty.
								var bids = GetCandleHistory(msymbol, requestParameters.Interval, Period.TICK1, HistoryType.Bid, requestParameters.CancellationToken);

								if (bids.Count == 0)
								{
									Core.Instance.Loggers.Log("[LoadHistory] No bids", LoggingLevel.Error, "dxFeed");
									return candles;
								}

								var asks = GetCandleHistory(msymbol, requestParameters.Interval, Period.TICK1, HistoryType.Ask, requestParameters.CancellationToken);
								if (asks.Count == 0)
								{
									Core.Instance.Loggers.Log("[LoadHistory] No asks", LoggingLevel.Error, "dxFeed");
									return candles;
								}

								if (asks.Count != bids.Count)
								{
									Core.Instance.Loggers.Log("[LoadHistory] Asks and Bids have different counts", LoggingLevel.Error, "dxFeed");
									return candles;
								}

								for (int i = 0; i < asks.Count; i++)
								{
									var ask = asks[i];
									var bid = bids[i];

									// Each pair becomes one tick item stamped with the ask's time,
									// using the close prices as quotes and the candle volumes,
									// divided by the lot, as sizes.
									candles.Add(new HistoryItemTick() { Ask = ask.Close, AskSize = ask.Volume / round_lot_size, Bid = bid.Close, BidSize = bid.Volume / round_lot_size, TicksLeft = ask.Time.Ticks });
								}
							}
							break;
						default:
							return candles;
					}
					break;
				case HistoryAggregationTime ha:
					var period = ha.Period;

					// For daily bars requested up to within an hour of now, on either side, ToTime
					// is moved five days later, and the filter below compares against this later
					// bound.
					if (period.BasePeriod == BasePeriod.Day
						&& Math.Abs(Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - requestParameters.ToTime.Ticks) <= TimeSpan.TicksPerHour)
					{
						requestParameters.ToTime = requestParameters.ToTime.AddDays(5);
					}

					var dx_candles = GetCandleHistory(msymbol, requestParameters.Interval, period, ha.HistoryType, requestParameters.CancellationToken);

					// Ranges are split by period, so whole candles outside the requested bounds
					// can come back; this filter keeps only those inside FromTime and ToTime, both
					// inclusive.
					foreach (var candle in dx_candles.Where(i => i.Time >= requestParameters.FromTime && i.Time <= requestParameters.ToTime).ToArray()) // filter candle by Interval is used because candle request is count based
					{
						// A bar is kept only when none of open, high, low or close is NaN or
						// default, as judged by IsNanOrDefault.
						if (!candle.Open.IsNanOrDefault() && !candle.High.IsNanOrDefault() && !candle.Low.IsNanOrDefault() && !candle.Close.IsNanOrDefault())
						{
							candles.Add(ToHistoryItemBar(candle, round_lot_size));
						}
					}

					break;
				case HistoryAggregationTickBars htb: // workaround. TicksCount is not supported by server
					var ticksCount = htb.TicksCount;

					// Requests candles with a period of N ticks; unlike time bars, these results
					// are not filtered by the requested interval.
					var candles2 = GetCandleHistory(msymbol, requestParameters.Interval, new Period(BasePeriod.Tick, ticksCount), htb.HistoryType, requestParameters.CancellationToken);

					for (int i = 0; i < candles2.Count; i++)
					{
						var candle = candles2[i];
						if (!candle.Open.IsNanOrDefault() && !candle.High.IsNanOrDefault() && !candle.Low.IsNanOrDefault() && !candle.Close.IsNanOrDefault())
						{
							candles.Add(new HistoryItemBar()
							{
								TicksLeft = candle.Time.Ticks,
								Open = candle.Open,
								Close = candle.Close,
								High = candle.High,
								Low = candle.Low,
								Volume = candle.Volume / round_lot_size,
								Ticks = candle.Count,
								OpenInterest = candle.OpenInterest ?? default,
							});
						}
					}
					break;

				default:
					// Any other aggregation kind returns an empty list.
					return new List<IHistoryItem>();
			}

			return candles;
		}

		/// <summary>
		/// Builds one candle symbol for the period and price type, then requests the interval piece
		/// by piece through SplitTimeRange, appending the candles of each range in the order the
		/// ranges come.
		/// </summary>
		private IList<DxFeedCandlePriceLevel> GetCandleHistory(
			MessageSymbol symbol,
			Interval<DateTime> requestInterval, // user desire interval which is expanded, because receive candle records are in limited time range (and in Count based order)
			Period period,
			HistoryType historyType,
			CancellationToken cancellationToken)
		{
			List<DxFeedCandlePriceLevel> loadedCandles = new List<DxFeedCandlePriceLevel>();

			ICandleSymbolAttribute attributePeriod = period.ToDxFeed();
			ICandleSymbolAttribute priceAttribute = historyType.ToDxFeed();

			CandleSymbol candleSymbol = userActiveSubscriptionManager.GetCandleSymbol(new GetCandleSymbolParameters(symbol.Id, symbol.SymbolType, attributePeriod, priceAttribute)
			{
				IsXNAS = symbol.ExchangeId.Equals("XNAS"),
				CandleClosePriceType = period.BasePeriod < BasePeriod.Day ? null : this.CandleClosePriceType // added only for Day or longer periods
			});

			foreach (var range in DxFeedCandleHistoryRangeManager.SplitTimeRange(period, requestInterval.From, requestInterval.To))
			{
				var list = client.GetCandleHistory(candleSymbol, range.From, range.To, cancellationToken);
				loadedCandles.AddRange(list);
			}

			return loadedCandles;
		}

		/// <summary>
		/// Shows the OPRA or OTC notice the first time a flagged symbol is subscribed, then
		/// subscribes quotes, market depth or trades through the client.
		/// </summary>
		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			//  Show notification
			if (showOPRAnotification && opraSymbols.Contains(parameters.SymbolId))
			{
				PushMessage(MessageDealTicket.CreateInfoDealTicket("OPRA subscriber agreement", @"YOUR RECEIPT AND USE OF THIS SERVICE IS SUBJECT TO THE TERMS AND CONDITIONS OF YOUR ELECTRONIC AGREEMENT WITH DEVEXPERTS. TO VIEW THE TERMS AND CONDITIONS OF THIS AGREEMENT, PLEASE CLICK <a href='https://get.dxfeed.com/api/files/OPRASubscriberAgreementAndQuestionnaire.pdf' target='blank' >HERE<a>"));
				showOPRAnotification = false;
			}

			if (showOtcNotification && otcSymbols.Contains(parameters.SymbolId))
			{
				PushMessage(MessageDealTicket.CreateInfoDealTicket("OTC subscriber agreement", @"THE INFORMATION THAT OTC MARKETS DIRECTLY OR INDIRECTLY PROVIDES IS PROVIDED “AS IS,” AND THERE ARE NO WARRANTIES OF ANY KIND, EXPRESS, IMPLIED OR STATUTORY."));
				showOtcNotification = false;
			}

			// The candle symbol is built from the id alone, so attributes in the id, such as an
			// exchange code, decide which feed is subscribed.
			CandleSymbol candleSymbol = this.userActiveSubscriptionManager.GetCandleSymbol(new GetCandleSymbolParameters(parameters.SymbolId));

			// Symbols are subscribed from several threads at once (a watchlist loading its symbols while a DOM opens), and the
			// client keeps its subscriptions in plain dictionaries: one change at a time, or one symbol's entry is lost.
			lock (client)
			{
				switch (parameters.SubscribeType)
				{
					case SubscribeQuoteType.Quote:
						client.SubscribeQuote(candleSymbol);
						break;

					case SubscribeQuoteType.MarketDepth:
						// Market depth needs a cached symbol and an order source for the current
						// aggregation setting; if either is missing, nothing is subscribed and no
						// error is raised.
						if (!messageSymbolCache.TryGetValue(parameters.SymbolId, out var symbol))
							break;

						if (symbol.ToDxFeedOrderSource(DomAggregationType) is OrderSource osource)
						{
							client.SubscribeOrderBook(candleSymbol, osource);
						}

						break;

					case SubscribeQuoteType.Trade:
						client.SubscribeTrade(candleSymbol);
						break;
				}
			}
		}

		/// <summary>
		/// Mirrors SubscribeSymbol under the same lock; market depth is unsubscribed without a
		/// cache lookup.
		/// </summary>
		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			CandleSymbol candleSymbol = this.userActiveSubscriptionManager.GetCandleSymbol(new GetCandleSymbolParameters(parameters.SymbolId));

			lock (client)
			{
				switch (parameters.SubscribeType)
				{
					case SubscribeQuoteType.Quote:
						client.UnsubscribeQuote(candleSymbol);
						break;

					case SubscribeQuoteType.MarketDepth:
						client.UnsubscribeOrderBook(candleSymbol);
						break;

					case SubscribeQuoteType.Trade:
						client.UnsubscribeTrade(candleSymbol);
						break;
				}
			}
		}

		/// <summary>
		/// Merges the trade, quote, summary and profile parts that are present into one DayBar. Its
		/// time comes from the trade, else from the quote, else from the current UTC time.
		/// </summary>
		private void Client_OnDayBar(string symbolId, IDxTradeBase t, IDxQuote q, IDxSummary sum, IDxProfile profile, bool isFirstTrade = false)
		{
			DayBar dayBar = null;
			if (t != null)
			{
				if (dayBar is null)
					dayBar = new DayBar(symbolId, t.Time);

				// Last and LastSize are set only on the first trade; later trades update only
				// change and day volume.
				if (isFirstTrade)
				{
					dayBar.Last = t.Price;
					dayBar.LastSize = t.Size;
				}

				dayBar.Change = t.Change;
				dayBar.Volume = t.DayVolume;
				if (symbolsEquitiesRoundLotSize.TryGetValue(symbolId, out double round_lot_size))
				{
					dayBar.Volume /= round_lot_size;
				}
			}

			if (q != null)
			{
				if (dayBar is null)
					dayBar = new DayBar(symbolId, q.GetQuoteTime());

				double bidSize = q.BidSize;
				double askSize = q.AskSize;
				if (symbolsEquitiesRoundLotSize.TryGetValue(symbolId, out double round_lot_size))
				{
					bidSize /= round_lot_size;
					askSize /= round_lot_size;
				}

				dayBar.Ask = q.AskPrice;
				dayBar.AskSize = askSize;
				dayBar.Bid = q.BidPrice;
				dayBar.BidSize = bidSize;
			}

			if (sum != null)
			{
				if (dayBar is null)
					dayBar = new DayBar(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow);

				// For futures, the previous-day price counts as a close when its type is Regular
				// or Indicative and as a settlement when it is Preliminary or Final; other types
				// set neither. Other symbols always take it as the previous close.
				if (futuresSymbols.Contains(symbolId))
				{
					if (sum.PrevDayClosePriceType == com.dxfeed.api.data.PriceType.Regular || sum.PrevDayClosePriceType == com.dxfeed.api.data.PriceType.Indicative)
						dayBar.PreviousClose = sum.PrevDayClosePrice; //Price prev day

					if (sum.PrevDayClosePriceType == com.dxfeed.api.data.PriceType.Preliminary || sum.PrevDayClosePriceType == com.dxfeed.api.data.PriceType.Final)
						dayBar.PrevSettlementPrice = sum.PrevDayClosePrice; //Price prev day settlement
				}
				else
				{
					dayBar.PreviousClose = sum.PrevDayClosePrice; //Price prev day
				}

				dayBar.High = sum.DayHighPrice;
				dayBar.Low = sum.DayLowPrice;
				dayBar.Open = sum.DayOpenPrice;
				dayBar.OpenInterest = sum.OpenInterest;
			}

			if (profile != null)
			{
				if (dayBar is null)
					dayBar = new DayBar(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow);

				dayBar.TopPriceLimit = profile.HighLimitPrice;
				dayBar.BottomPriceLimit = profile.LowLimitPrice;
			}

			// Pushes the merged bar.
			PushMessage(dayBar);
		}

		/// <summary>
		/// Pushes a Quote with sizes divided by the lot, and until real order-book data has arrived
		/// for the symbol, also pushes a one-level DOM built from the same bid and ask.
		/// </summary>
		private void Client_OnNewQuote(string symbolId, IDxQuote q)
		{
			double bidSize = q.BidSize;
			double askSize = q.AskSize;
			if (symbolsEquitiesRoundLotSize.TryGetValue(symbolId, out double round_lot_size))
			{
				bidSize /= round_lot_size;
				askSize /= round_lot_size;
			}

			PushMessage(new Quote(symbolId, q.BidPrice, bidSize, q.AskPrice, askSize, q.GetQuoteTime()));

			if (!stopGenerateLeve2FromLevel1SymbolIds.Contains(symbolId))
			{
				var time = q.Time;
				PushMessage(new DOMQuote(symbolId, time)
				{
					Asks = new List<Level2Quote>(1)
					{
						new Level2Quote(QuotePriceType.Ask, symbolId, "generated_from_level1", q.AskPrice, askSize, time)
					},
					Bids = new List<Level2Quote>(1)
					{
						new Level2Quote(QuotePriceType.Bid, symbolId, "generated_from_level1", q.BidPrice, bidSize, time)
					},
				});
			}
		}

		/// <summary>
		/// Turns one order-book change into Level2Quote messages keyed by the order index. A
		/// removal on either side pushes a closed level with zero price and size; otherwise a sell
		/// order updates the ask side and a buy order the bid side, with size divided by the lot.
		/// The two sides are handled independently.
		/// </summary>
		private void Client_OnOrderbookUpdate(string symbol, IDxOrder order, bool needRemoveFromAsks, bool needRemoveFromBids, bool isRemoveEventOnly)
		{
			// The first real update stops the synthetic one-level DOM from quotes.
			stopGenerateLeve2FromLevel1SymbolIds.Add(symbol);

			var orderId = order.Index.ToString();
			var round_lot_size = symbolsEquitiesRoundLotSize.GetValueOrDefault(symbol, 1.0);

			if (needRemoveFromAsks)
			{
				//Close Ask
				PushMessage(new Level2Quote(QuotePriceType.Ask, symbol, orderId, 0, 0, default)
				{
					Closed = true,
					NumberOrders = (int)order.Count,
				});
			}
			else if (!isRemoveEventOnly && order.Side == com.dxfeed.api.data.Side.Sell) // Only Sell OR Remove event (Not both in the same time)
			{
				// Add
				PushMessage(new Level2Quote(QuotePriceType.Ask, symbol, orderId, order.Price, order.Size / round_lot_size, order.Time)
				{
					Broker = order.MarketMaker,
					NumberOrders = (int)order.Count,
				});
			}

			if (needRemoveFromBids)
			{
				// Close Bid
				PushMessage(new Level2Quote(QuotePriceType.Bid, symbol, orderId, 0, 0, default)
				{
					Closed = true,
					NumberOrders = (int)order.Count,
				});
			}
			else if (!isRemoveEventOnly && order.Side == com.dxfeed.api.data.Side.Buy) // Only Buy OR Remove event (Not both in the same time)
			{
				PushMessage(new Level2Quote(QuotePriceType.Bid, symbol, orderId, order.Price, order.Size / round_lot_size, order.Time)
				{
					Broker = order.MarketMaker,
					NumberOrders = (int)order.Count,
				});
			}
		}

		/// <summary>
		/// Pushes the full book as one DOMQuote stamped with the current UTC time; like updates, it
		/// turns off the synthetic DOM for the symbol.
		/// </summary>
		private void Client_OnOrderbookSnapshot(string symbol, IEnumerable<IDxOrder> asks, IEnumerable<IDxOrder> bids)
		{
			stopGenerateLeve2FromLevel1SymbolIds.Add(symbol);

			var round_lot_size = symbolsEquitiesRoundLotSize.GetValueOrDefault(symbol, 1.0);

			PushMessage(new DOMQuote(symbol, Core.Instance.TimeUtils.DateTimeUtcNow)
			{
				Asks = asks.Select(o => new Level2Quote(QuotePriceType.Ask, symbol, o.Index.ToString(), o.Price, o.Size / round_lot_size, o.Time) { Broker = o.MarketMaker, NumberOrders = (int)o.Count }).ToList(),
				Bids = bids.Select(o => new Level2Quote(QuotePriceType.Bid, symbol, o.Index.ToString(), o.Price, o.Size / round_lot_size, o.Time) { Broker = o.MarketMaker, NumberOrders = (int)o.Count }).ToList(),
			});
		}

		/// <summary>
		/// Converts a live trade into a Last message with translated buyer and seller codes and
		/// size divided by the lot.
		/// </summary>
		private void Client_OnTimeSale(string symbolId, IDxTimeAndSale l)
		{
			// Invalid ticks and remove events are dropped before any state changes.
			if (!l.IsValidTick || ((EventFlag)l.EventFlags).HasFlag(EventFlag.RemoveEvent))
			{
				return;
			}

			if (l.Buyer == null || !TurkishCorporateCodeCache.Cache.TryGetValue(l.Buyer, out var buyer)) // buyer could be null
				buyer = l.Buyer;

			if (l.Seller == null || !TurkishCorporateCodeCache.Cache.TryGetValue(l.Seller, out var seller)) // seller could be null
				seller = l.Seller;

			double round_lot_size = symbolsEquitiesRoundLotSize.GetValueOrDefault(symbolId, 1.0);

			double size = double.IsNaN(l.Size) ? 0 : l.Size / round_lot_size;
			var time = l.Time;

			// Keeps times strictly increasing per symbol: if the previous trade was at T and the
			// next one arrives at T or earlier, it is stamped T plus one tick.
			if (prevLastTimeCache.TryGetValue(symbolId, out var prevLastTime) && time <= prevLastTime)
				time = prevLastTime.AddTicks(1);
			prevLastTimeCache[symbolId] = time;

			PushMessage(new Last(symbolId, l.Price, size, time)
			{
				AggressorFlag = l.AggressorSide.ToTerminal(),
				Buyer = buyer,
				Seller = seller,
			});
		}

		/// <summary>
		/// Builds one MessageSymbol for the given id and exchange from a profile: common defaults,
		/// dates, derivative links and descriptive extra info.
		/// </summary>
		protected MessageSymbol CreateSymbolMessage(InstrumentProfile ip, string symbolId, string exchangeId)
		{
			SymbolType symbolType = ip.GetSymbolType();

			double multiplier = ip.GetMultiplier();

			string CFI = ip.GetCFI();

			// When the profile's variable ticks cannot be parsed, a single fallback tick entry is
			// used.
			if (!ip.TryParseVariableTicks(out List<VariableTick> vtickList))
			{
				vtickList = new List<VariableTick>()
				{
					new VariableTick (1E-06, 1, null),
				};
			}

			MessageSymbol messageSymbol = new MessageSymbol(symbolId)
			{
				ExchangeId = exchangeId,
				SymbolType = symbolType,
				Name = symbolId,
				HistoryType = HistoryType.Last,
				QuotingType = SymbolQuotingType.Normal,
				MinLot = 1,
				LotSize = 1,
				DeltaCalculationType = DeltaCalculationType.BlackScholes,
				Description = ip.GetDescription(),
				QuotingCurrencyAssetID = ip.GetCurrency(),
				VariableTickList = vtickList,
			};

			var dateString = ip.GetExpiration(); // preferable method to get date according to https://docs.dxfeed.com/dxfeed/display/DX/dxLink+Profiles+of+Instruments
			// A non-positive value means no expiration, and ExpirationDate then stays default,
			// which also feeds the option series id below.
			if (dateString > 0)
				messageSymbol.ExpirationDate = dateString.ToDxFeedDateTime();

			var dateString2 = ip.GetLastTrade();
			if (dateString2 > 0)
				messageSymbol.LastTradingDate = dateString2.ToDxFeedDateTime();

			var ymString = ip.GetMMY();
			if (!string.IsNullOrEmpty(ymString))
			{
				// Accepts yyyyMM or yyyyMMdd; a month-only value maps to the first day of that
				// month, and any other format leaves MaturityDate unset.
				if (DateTime.TryParseExact(ymString, new string[] { "yyyyMM", "yyyyMMdd" }, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out var dateTime))
				{
					messageSymbol.MaturityDate = dateTime;
				}
			}

			messageSymbol.AvailableOptions = HasAvailableOptions(ip);

			// common
			messageSymbol.NettingType = NettingType.HedgingSymmetric;

			// derivative
			if (symbolType == SymbolType.Futures)
			{
				// A product entry becomes a FuturesContract whose root is its own symbol; a
				// contract takes its root from its product.
				if (ip.GetTypeName() == "PRODUCT") // product
				{
					messageSymbol.Root = ip.GetSymbol();
					messageSymbol.FutureContractType = FutureContractType.FuturesContract;
				}
				else // not product
				{
					messageSymbol.Root = ip.GetProduct();
				}

				if (ip.GetTypeName() == "SPREAD")
				{
					messageSymbol.FutureContractType = FutureContractType.Spread;
				}

				// Futures that are neither products nor spreads get NotDefined.
				if (messageSymbol.FutureContractType == default) messageSymbol.FutureContractType = FutureContractType.NotDefined;

				// A positive multiplier switches the symbol to futures-style quoting.
				messageSymbol.QuotingType = multiplier > 0 ? SymbolQuotingType.FuturesStyle : SymbolQuotingType.Normal;
			}

			// Forex pairs use the base currency as product asset and Bid as the default history
			// type.
			if (symbolType == SymbolType.Forex)
			{
				messageSymbol.ProductAssetId = ip.GetBaseCurrency();
				messageSymbol.HistoryType = HistoryType.Bid;
			}

			if (symbolType == SymbolType.Options)
			{
				var isEuropeanStyleOption = ip.TryGetOptionStyle() == DxFeedOptionExpirationStyle.European;

				var product = ip.GetProduct();
				if (!string.IsNullOrEmpty(product))
				{
					messageSymbol.Root = product;
				}

				// The underlier comes from the cache or, failing that, from GetNonFixedSymbol,
				// which can build and cache the underlier's messages in turn.
				if (!messageSymbolCache.TryGetValue(ip.GetUnderlying(), out var msymbolUnderlier))
				{
					msymbolUnderlier = GetNonFixedSymbol(new GetSymbolRequestParameters() { SymbolId = ip.GetUnderlying() } );
				}

				messageSymbol.UnderlierId = msymbolUnderlier.Id;
				// Has the same shape as the ids GetOptionSeries builds: underlier id, underscore,
				// expiration date, plus "_EU" for European options.
				messageSymbol.OptionSerieId = $"{messageSymbol.UnderlierId}_{messageSymbol.ExpirationDate.Date}{(isEuropeanStyleOption ? EU_OPTION_SERIE_POSTFIX : string.Empty)}";
				messageSymbol.StrikePrice = ip.GetStrike();
				messageSymbol.OptionType = ip.ToTerminalOptionType();
			}

			// Each extra-info entry below is added only when the profile has a value for it; the
			// entries fall into a General group and a Trading info group, each ordered by
			// SortIndex.
			messageSymbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>();

			var ls = ip.GetLocalSymbol();
			if (!string.IsNullOrEmpty(ls))
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "LOCAL_SYMBOL", NameKey = "Local symbol name", DataType = ComparingType.String, GroupInfo = "#10.General", Value = ls, SortIndex = 100, });
			}

			var country = ip.GetCountry();
			if (!string.IsNullOrEmpty(country))
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "COUNTRY", NameKey = "Country", DataType = ComparingType.String, GroupInfo = "#10.General", Value = country, SortIndex = 110, });
			}

			if (!string.IsNullOrEmpty(CFI))
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "CFI", NameKey = "Classification of Financial", GroupInfo = "#10.General", DataType = ComparingType.String, Value = CFI, SortIndex = 120 });
			}

			var isin = ip.GetISIN();
			if (!string.IsNullOrEmpty(isin))
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "ISIN", NameKey = "International Securities Identifying Number", GroupInfo = "#10.General", DataType = ComparingType.String, Value = isin, SortIndex = 130 });
			}

			var sedol = ip.GetSEDOL();
			if (!string.IsNullOrEmpty(sedol))
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "SEDOL", NameKey = "Stock Exchange Daily Official List", GroupInfo = "#10.General", DataType = ComparingType.String, Value = sedol, SortIndex = 140 });
			}

			var cusip = ip.GetCUSIP();
			if (!string.IsNullOrEmpty(cusip))
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "CUSIP", NameKey = "CUSIP", GroupInfo = "#10.General", DataType = ComparingType.String, Value = cusip, SortIndex = 150 });
			}

			var icb = ip.GetICB();
			if (icb > 0)
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "ICB", NameKey = "Industry Classification Benchmark", GroupInfo = "#10.General", DataType = ComparingType.Int64, Value = icb, SortIndex = 160 });
			}

			var sic = ip.GetSIC();
			if (sic > 0)
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "SIC", NameKey = "Standard Industrial Classification", GroupInfo = "#10.General", DataType = ComparingType.Int64, Value = sic, SortIndex = 170 });
			}

			if (multiplier > 0)
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "MULTIPLIER", NameKey = "Market value multiplier", DataType = ComparingType.Double, GroupInfo = "#20.Trading info", Value = multiplier, SortIndex = 100, });
			}

			var spc = ip.GetSPC();
			if (spc > 0)
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "SPC", NameKey = "Shares per contract", DataType = ComparingType.Double, GroupInfo = "#20.Trading info", Value = spc, SortIndex = 110, });
			}

			var xxpiration_style = ip.GetExpirationStyle();
			if (!string.IsNullOrEmpty(xxpiration_style))
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "EXPIRATION_STYLE", NameKey = "Expiration cycle style", DataType = ComparingType.String, GroupInfo = "#20.Trading info", Value = xxpiration_style, SortIndex = 120 });
			}

			var settlement_style = ip.GetSettlementStyle();
			if (!string.IsNullOrEmpty(settlement_style))
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "SETTLEMENT_STYLE", NameKey = "Settlement price determination style", DataType = ComparingType.String, GroupInfo = "#20.Trading info", Value = settlement_style, SortIndex = 130 });
			}

			if (ip.IsOPRAExchange())
			{
				// Hidden, invisible flags that mark the symbol as coming from OPRA or OTC.
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "IS_OPRA_SYMBOL", DataType = ComparingType.String, Value = true, Hidden = true, Visible = false, });
			}

			if (ip.IsOTCExchange())
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "IS_OTC_SYMBOL", DataType = ComparingType.String, Value = true, Hidden = true, Visible = false, });
			}

			var trading_hours = ip.GetTradingHours();
			if (trading_hours is not null && !string.IsNullOrEmpty(trading_hours))
			{
				messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem() { Id = "TRADING_HOURS", NameKey = "Trading hours id", DataType = ComparingType.String, GroupInfo = "#20.Trading info", Value = trading_hours, SortIndex = 130, Visible = false });
			}

			if (messageSymbol.SymbolType == SymbolType.Crypto)
			{
				// Crypto symbols keep whole-unit lot size, step and minimum.
				messageSymbol.LotSize = 1;
				messageSymbol.LotStep = 1;
				messageSymbol.MinLot = 1;
			}

			return messageSymbol;
		}

		/// <summary>
		/// Splits one profile into exchange-specific messages when it lists more than one exchange.
		/// With XNAS listed, a consolidated feed adds a plain id on "Composite", and a Nasdaq feed
		/// adds an id with the XNAS exchange attribute; EDGX works the same way. A non-null
		/// requieredSymbolId keeps only the message with that id. When nothing was added, one
		/// message with the plain symbol on the first exchange is returned, whatever
		/// requieredSymbolId says.
		/// </summary>
		protected virtual MessageSymbol[] CreateSymbolMessages(InstrumentProfile ip, string requieredSymbolId = null)
		{
			List<MessageSymbol> symbols = new List<MessageSymbol>();

			var exchanges = ip.GetAvailableExchanges();

			if (exchanges.Length > 1)
			{
				if (exchanges.Contains("XNAS"))
				{
					if (this.userActiveSubscriptionManager.HasCTAUTP) // "Composite"
					{
						// Parsing and printing through CandleSymbol gives the id in the same form
						// the candle-symbol ids below use.
						var id = CandleSymbol.ValueOf(ip.GetSymbol()).ToString();

						if (requieredSymbolId == null || requieredSymbolId == id)
						{
							var msymbol = CreateSymbolMessage(ip, id, "Composite");

							if (msymbol != null)
								symbols.Add(msymbol);
						}
					}

					if (this.userActiveSubscriptionManager.HasNTV || this.userActiveSubscriptionManager.HasNBASIC) // "Nasdaq"
					{
						string id = CandleSymbol.ValueOf(ip.GetSymbol(), CandleSymbolAttributes.Exchange.NewExchange(DxFeedConst.PredefinedEquitiesExchanges["XNAS"].Code)).ToString(); // Exchange.NewExchange("Q") also works
						if (requieredSymbolId == null || requieredSymbolId == id)
						{
							var msymbol = CreateSymbolMessage(ip, id, "XNAS");

							if (msymbol != null)
								symbols.Add(msymbol);
						}
					}
				}

				if (exchanges.Contains("EDGX"))
				{
					if (this.userActiveSubscriptionManager.HasEDGXfod)
					{
						string id = CandleSymbol.ValueOf(ip.GetSymbol(), CandleSymbolAttributes.Exchange.NewExchange(DxFeedConst.PredefinedEquitiesExchanges["EDGX"].Code)).ToString();
						if (requieredSymbolId == null || requieredSymbolId == id)
						{
							var msymbol = CreateSymbolMessage(ip, id, "EDGX");

							if (msymbol != null)
								symbols.Add(msymbol);
						}
					}
				}
			}

			if (symbols.Count == 0)
			{
				var msymbol = CreateSymbolMessage(ip, ip.GetSymbol(), exchanges.FirstOrDefault());

				if (msymbol != null)
					symbols.Add(msymbol);
			}

			return symbols.ToArray();
		}

		/// <summary>
		/// Exchange messages use the same string as id and name.
		/// </summary>
		protected MessageExchange CreateExchangeMessage(string ex)
		{
			MessageExchange messageExchange = new MessageExchange()
			{
				Id = ex,
				ExchangeName = ex,
			};

			return messageExchange;
		}

		/// <summary>
		/// Asset messages use the same string as id and name, with a minimum change of 0.01.
		/// </summary>
		protected MessageAsset CreateAssetMessahe(string ass)
		{
			MessageAsset messageAsset = new MessageAsset()
			{
				Id = ass,
				Name = ass,
				MinimumChange = 0.01,
			};

			return messageAsset;
		}

		protected virtual void UpdateExchangesAndAssets(InstrumentProfile ip, bool needPushMessages = true)
		{
			(HashSet<string> ass, HashSet<string> exs) = GetAssetsAndExchanges(ip);

			// Empty or null exchange ids are skipped, and each new id or asset is pushed only if
			// needPushMessages is true, although it is recorded either way.
			foreach (var e in exs)
			{
				if (e is not null and not "" && !exchanges.Contains(e))
				{
					exchanges.Add(e);
					if (needPushMessages)
						PushMessage(CreateExchangeMessage(e));
				}
			}

			foreach (var a in ass)
			{
				if (!assets.Contains(a))
				{
					assets.Add(a);
					if (needPushMessages)
						PushMessage(CreateAssetMessahe(a));
				}
			}
		}

		/// <summary>
		/// Every symbol offers strikes except spreads, forex pairs and options themselves.
		/// </summary>
		protected virtual AvailableDerivatives HasAvailableOptions(InstrumentProfile ip)
		{
			SymbolType symbolType = ip.GetSymbolType();

			if (ip.GetTypeName() != "SPREAD" && symbolType != SymbolType.Forex && symbolType != SymbolType.Options)
				return AvailableDerivatives.Strikes;

			return AvailableDerivatives.None;
		}

		/// <summary>
		/// Returns fresh sets of the profile's non-empty exchanges and of its base and quote
		/// currencies when these are not blank.
		/// </summary>
		protected (HashSet<string>, HashSet<string>) GetAssetsAndExchanges(InstrumentProfile ip)
		{
			var assets = new HashSet<string>();
			var exchanges = new HashSet<string>();

			foreach (var ex in ip.GetAvailableExchanges())
			{
				if (!string.IsNullOrEmpty(ex))
					exchanges.Add(ex);
			}

			string assetId;

			assetId = ip.GetBaseCurrency();

			if (!string.IsNullOrWhiteSpace(assetId))
				assets.Add(assetId);

			assetId = ip.GetCurrency();

			if (!string.IsNullOrWhiteSpace(assetId))
				assets.Add(assetId);

			return (assets, exchanges);
		}

		/// <summary>
		/// Records the id in the OPRA or OTC set, or both, so SubscribeSymbol can show the matching
		/// notice.
		/// </summary>
		protected virtual void CheckSymbol(MessageSymbol messageSymbol)
		{
			if (messageSymbol.IsOPRAExchange())
			{
				opraSymbols.Add(messageSymbol.Id);
			}

			if (messageSymbol.IsOTCExchange())
			{
				otcSymbols.Add(messageSymbol.Id);
			}
		}

		/// <summary>
		/// Raises NewMessage and then passes the message to the base class. Any exception from
		/// either is logged and swallowed, and an exception in a NewMessage handler keeps the
		/// message from reaching the base class.
		/// </summary>
		protected void PushMessage(Message message)
		{
			try
			{
				NewMessage?.Invoke(message);

				base.PushMessage(message);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log($"DeribitVendor: Push message. {ex.Message}", LoggingLevel.System);
			}
		}

		///<param name="round_lot_size">dividing value</param>
		internal static HistoryItemBar ToHistoryItemBar(DxFeedCandlePriceLevel candle, double round_lot_size)
		{
			// Copies the candle's fields, divides the volume by the lot and uses zero when open
			// interest is missing.
			var hist = new HistoryItemBar()
			{
				TicksLeft = candle.Time.Ticks,
				Open = candle.Open,
				Close = candle.Close,
				High = candle.High,
				Low = candle.Low,
				Volume = candle.Volume / round_lot_size,
				Ticks = candle.Count,
				OpenInterest = candle.OpenInterest ?? default,
			};

			return hist;
		}
	}
}
