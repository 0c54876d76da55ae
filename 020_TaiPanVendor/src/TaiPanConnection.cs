/*
 * Wraps a TAI-PAN server session. It logs in, opens the push feed, and answers symbol searches,
 * candle and tick history, and market-depth snapshots through the server connection, converting
 * between UTC and the server's Europe/Berlin clock. Once the feed reports connected, a background
 * task drains push messages and turns quote ticks, depth updates, corrections and status changes
 * into the public events. Subscribe and Unsubscribe share _subscribedSymbols with that task: a
 * symbol is subscribed on the feed when its first quote type is added, and unsubscribed when its
 * last type is removed. Login must succeed before Subscribe, Unsubscribe or ListenForUpdates,
 * since they use _feed.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using TradingPlatform.BusinessLayer;

using TaiPanVendor.Settings;
using TaiPanVendor.RTD.Models;

using TPRAccess;
using System.Net.NetworkInformation;

namespace TaiPanVendor
{
    class TaiPanConnection
    {
        private readonly TaiPanClientSettings _settings;
        private readonly TPRServerConnection _serverConnection;
        private TPRPushFeed _feed;

        private const string DEFAULT_CLIENT_ID = "YOUR_CLIENT_ID";
        /// <summary>
        /// Page size used by GetCandleChart to detect a cut-off reply: a reply of exactly this many
        /// candles triggers another request.
        /// </summary>
        private const int MAX_CANDLES_PER_REQUEST = 1000000;

        /// <summary>
        /// Upper bound in milliseconds for Login's wait on the feed; with the 2000 ms step this
        /// allows ten checks.
        /// </summary>
        private const int CONNECTION_TIMEOUT = 20000;
        private readonly Ping _ping;
        private const string PING_HOST = @"feed.quotes.example";

		/// <summary>
		/// Per-symbol state keyed by SymbolNo, written by Subscribe and Unsubscribe and read at the
		/// same time by the ListenForUpdates task.
		/// </summary>
		private readonly ConcurrentDictionary<int, TaiPanSymbolItem> _subscribedSymbols;

		public delegate void Delegate_OnSubscribedSymbolUpdated(TPRSymbol symbol, TaiPanQuoteItem quoteItem);
		public delegate void Delegate_OnLastPriceUpdated(TaiPanLastItem tradeItem);
		public delegate void Delegate_OnDayBarUpdated(TaiPanDayBarItem dayBarItem);
		public delegate void Delegate_OnOrderBookUpdated(TaiPanOrderBook book);

		public event Delegate_OnSubscribedSymbolUpdated OnSubscribedSymbolUpdated;
		public event Delegate_OnLastPriceUpdated OnLastPriceUpdated;
		public event Delegate_OnDayBarUpdated OnDayBarUpdated;
		public event Delegate_OnOrderBookUpdated OnOrderBookUpdated;

        /// <summary>
        /// Invoked without arguments on lookup responses and when the feed reports Online or
        /// OnlineByTimeout.
        /// </summary>
        public Action OnQuotesOrRecentTradesCacheUpdated;

		public TaiPanConnection(TaiPanClientSettings settings)
        {
            _settings = settings;

            _serverConnection = new TPRServerConnection(DEFAULT_CLIENT_ID);
            _serverConnection.ClientLanguage = TPRClientLanguages.English;
            _subscribedSymbols = new ConcurrentDictionary<int, TaiPanSymbolItem>();

            _ping = new Ping();
        }

        /// <summary>
        /// Returns false with the server's LoginResultText when the credentials are rejected.
        /// Otherwise it opens the push feed and polls Connected every 2 s, checking at 0, 2, …, 18
        /// s, so it can block for about 20 s before returning false.
        /// </summary>
        public bool Login(CancellationToken cancelToken, out string loginError)
        {
            loginError = null;

            if (!_serverConnection.Login(_settings.UserID, _settings.Password))
            {
                loginError = _serverConnection.LoginResultText;
                return false;
            }

            _feed = _serverConnection.GetPushFeed();
            _feed.ConnectFeed();

            var delayInMS = 0;
            var checkIntervalInMS = 2000;
            var isConnected = false;

            while (delayInMS < CONNECTION_TIMEOUT)
            {
                if (_feed.Connected)
                {
                    isConnected = true;
                    break;
                }

                Thread.Sleep(checkIntervalInMS);
                delayInMS += checkIntervalInMS;
            }

            if (isConnected)
            {
                // The listener starts only after a confirmed connection, and the discarded task
                // ends once the feed yields no message.
                _ = Task.Factory.StartNew(ListenForUpdates);
            }

            return isConnected;
        }

        internal void Disconnect()
        {
            // _feed is still null if Login failed before the feed was created, hence the
            // null-conditional call.
            _feed?.DisconnectFeed();
            _serverConnection.Logout();
        }

        internal TPRUserInfo GetUserInfo() => _serverConnection.GetUserInfo();

        /// <summary>
        /// Passes 3 as the symbol type to the general overload below.
        /// </summary>
        internal List<TPRSymbol> SearchSymbols(string pattern, long securityType, CancellationToken cancelToken)
            => SearchSymbols(pattern, 3, securityType, cancelToken);

        internal TPROptionsMatrix GetOptionsMatrix(int symbolNo, CancellationToken cancelToken) => _serverConnection.GetOptionsMatrix(symbolNo);

        /// <summary>
        /// Searches with TPRSecurityType.All.Id as the symbol type and copies the result into a new
        /// list.
        /// </summary>
        internal List<TPRSymbol> SearchAllProvidedSymbols(string pattern, long securityType, CancellationToken cancelToken)
        {
            var allSymbols = new List<TPRSymbol>();
            var symbols = SearchSymbols(pattern, (long)TPRSecurityType.All.Id, securityType, cancelToken);
            allSymbols.AddRange(symbols);

            return allSymbols;
        }

        /// <summary>
        /// Returns an empty list if cancellation was requested before the server call; the token is
        /// not checked afterwards. For futures (per MapTPRSymbolType), contracts whose
        /// TerminationDate is not later than the current UTC time are dropped unless
        /// DisplayExpiredFutureContracts is set. For example, a contract that terminated yesterday
        /// is omitted.
        /// </summary>
        internal List<TPRSymbol> SearchSymbols(string pattern, long symbolType, long securityType, CancellationToken cancelToken, TPRSearchTypes searchType = TPRSearchTypes.SearchTypeCodeOrTitle)
        {
            var symbols = new List<TPRSymbol>();

            var tSymbolType = TaiPanExtensions.MapTPRSymbolType((int)symbolType);

			if (cancelToken.IsCancellationRequested)
				return symbols;

			var allSymbolsByType = _serverConnection.Search(searchType, pattern, symbolType, securityType);

            // futures contain expired symbols --> filtered
            if (tSymbolType == TaiPanSymbolType.Futures)
            {
                if (!_settings.DisplayExpiredFutureContracts)
                {
                    var now = DateTime.Now.ToUniversalTime();
                    foreach (var symbol in allSymbolsByType)
					{
                        if (symbol.TerminationDate > now)
                            symbols.Add(symbol);
                    }
				}

				else
					symbols.AddRange(allSymbolsByType);
			}
			// no filters needed
			else
				symbols.AddRange(allSymbolsByType);

			return symbols;
        }

        internal List<TPRSymbol> SymbolLookup(string symbolName)
        {
            return _serverConnection.Search(TPRSearchTypes.SearchTypeISIN, symbolName, 0, 0);
        }

        /// <summary>
        /// Requests candles at the minute length from GetServerPeriod, starting from fromUTC
        /// converted to server time. It keeps only candles whose UTC time lies in [fromUTC, toUTC],
        /// and the returned candles keep their server-local Time values.
        /// </summary>
        internal List<TPRCandle> GetCandleChart(TPRSymbol symbol, HistoryAggregation aggregation, DateTime fromUTC, DateTime toUTC)
        {
            var moreCandlesAvailable = true;
            var maxCandlesPerRequest = MAX_CANDLES_PER_REQUEST;

            // convert time to server's time
            var fromLocalTime = fromUTC.ConvertTimeToLocalServerTime();

            var symbolCandles = new List<TPRCandle>();

            // We need to do multiple requests, since there is a candle limit per request.

            var period = GetServerPeriod(aggregation);

            while (moreCandlesAvailable)
            {
                TPRCandleList chartLocalTimeInfo = _serverConnection.GetCandleChart(symbol.SymbolNo, period, fromLocalTime);
                if (chartLocalTimeInfo == null)
                    break;

                foreach (TPRCandle candleLocalTimeInfo in chartLocalTimeInfo)
				{
                    // convert server's time --> utc
                    var candleTimeUTC = candleLocalTimeInfo.Time.ConvertTimeToUTC();
                    if (candleTimeUTC >= fromUTC && candleTimeUTC <= toUTC)
					{
                        symbolCandles.Add(candleLocalTimeInfo);
                        // Moves the next request's start to the last kept candle, so a follow-up
                        // page continues from there.
                        fromLocalTime = candleLocalTimeInfo.Time;
					}
				}

                // A reply of exactly MAX_CANDLES_PER_REQUEST candles counts as cut off, and
                // another page is requested; any shorter reply ends the loop.
                if (chartLocalTimeInfo.Count == maxCandlesPerRequest)
                    moreCandlesAvailable = true;
				else
                    moreCandlesAvailable = false;
            }

            return symbolCandles;
        }

        /// <summary>
        /// Any history type other than Ask or Bid requests trade ticks. The range is converted to
        /// server-local time, and the reply is filtered again to that inclusive range; the ticks
        /// keep server-local times.
        /// </summary>
        public List<TPRQuoteTick> GetCandleQuoteTicks(TPRSymbol symbol, DateTime fromUTC, DateTime toUTC, HistoryType candleTradeType)
        {
            var symbolQuoteTicks = new List<TPRQuoteTick>();

            DateTime fromLocalTime = fromUTC.ConvertTimeToLocalServerTime();
            DateTime toLocalTime = toUTC.ConvertTimeToLocalServerTime();

            TPRQuoteTypes quoteType = TPRQuoteTypes.TPRQuote_Trade;

            switch (candleTradeType)
            {
                case HistoryType.Ask:
                    quoteType = TPRQuoteTypes.TPRQuote_Ask;
                    break;
                case HistoryType.Bid:
                    quoteType = TPRQuoteTypes.TPRQuote_Bid;
                    break;
            }

            var ticks = _serverConnection.GetIntradayChart(symbol.SymbolNo, fromLocalTime, toLocalTime, quoteType);

            foreach(var tick in ticks)
                if(tick.Time >= fromLocalTime && tick.Time <= toLocalTime)
                    symbolQuoteTicks.Add(tick);

            return symbolQuoteTicks;
        }

        private TPRMarketDepth GetMarketDepth(TPRSymbol symbol)
        {
            return _serverConnection.GetMarketDepth(symbol.SymbolNo);
        }

        #region IExtendedMarketDepthProvider implementation

        /// <summary>
        /// Only the first quote type for a symbol subscribes it on the feed and replays the cached
        /// last price, quote and day bar, so listeners get an initial state. Adding Level2 also
        /// fetches a depth snapshot and raises it as one full book; a null snapshot gives an empty
        /// book. Repeating a type the symbol already holds changes nothing.
        /// </summary>
        public void Subscribe(TPRSymbol symbol, SubscribeQuoteType subscribeType)
        {
			if (!_subscribedSymbols.TryGetValue(symbol.SymbolNo, out var subscribedSymbol))
				_subscribedSymbols.TryAdd(symbol.SymbolNo, subscribedSymbol = new TaiPanSymbolItem(symbol));

            // Checked before the type is added, so this holds only when the symbol had no types
            // yet.
            if (subscribedSymbol.SubscribeTypes.Count == 0)
            {
                _feed.SubscribeSymbol(symbol.SymbolNo);
                OnLastPriceUpdated?.Invoke(subscribedSymbol.LastItem);
                OnSubscribedSymbolUpdated?.Invoke(subscribedSymbol.Symbol, subscribedSymbol.QuoteItem);
                OnDayBarUpdated?.Invoke(subscribedSymbol.DayBarItem);
            }

			if (!subscribedSymbol.SubscribeTypes.Contains(subscribeType))
            {
				subscribedSymbol.SubscribeTypes.Add(subscribeType);

                if (subscribeType == SubscribeQuoteType.Level2)
                {
                    var tMarketDepth = GetMarketDepth(symbol);

                    var askItems = new List<TaiPanOrderBookItem>();
                    var bidItems = new List<TaiPanOrderBookItem>();
                    var currTime = DateTime.UtcNow;

                    if (tMarketDepth != null)
                    {
                        foreach (var ask in tMarketDepth.Ask)
                            askItems.Add(new TaiPanOrderBookItem(ask.Quote, ask.Volume, ask.Time));
                        foreach (var bid in tMarketDepth.Bid)
                            bidItems.Add(new TaiPanOrderBookItem(bid.Quote, bid.Volume, bid.Time));
                    }

					OnOrderBookUpdated?.Invoke(new TaiPanOrderBook(symbol.SymbolNo.ToString(), askItems.ToArray(), bidItems.ToArray(), currTime));
                }
            }
        }

        /// <summary>
        /// Removing a type the symbol does not hold has no effect. Once no types remain, the entry
        /// is dropped and the feed subscription ends, so a later Subscribe starts with a new
        /// TaiPanSymbolItem.
        /// </summary>
        public void Unsubscribe(TPRSymbol symbol, SubscribeQuoteType subscribeType)
        {
			if (!_subscribedSymbols.TryGetValue(symbol.SymbolNo, out var subscribedSymbol))
				return;

			if (subscribedSymbol.SubscribeTypes.Contains(subscribeType))
				subscribedSymbol.SubscribeTypes.Remove(subscribeType);

			if (subscribedSymbol.SubscribeTypes.Count == 0)
			{
				_subscribedSymbols.Remove(symbol.SymbolNo, out subscribedSymbol);
				_feed.UnsubscribeSymbol(symbol.SymbolNo);
			}
		}

        #endregion

        #region feed

        /// <summary>
        /// Handles queued push messages in order on the task started by Login, and returns as soon
        /// as GetNextPushFeedMessage yields null. Ticks and corrections for symbols absent from
        /// _subscribedSymbols are skipped, and each message is handed back with ReturnFeedMessage
        /// after handling.
        /// </summary>
        public void ListenForUpdates()
        {
            var message = _feed.GetNextPushFeedMessage();
            if (message == null)
                return;

			do
			{
				switch (message.MessageType)
				{
					case TPRPushFeedMessageTypes.TPRPushFeedMessageTypeQuoteTick:
					{
						if (message is not TPRQuoteTickMessage quoteTickMessage)
							break;

						if (_subscribedSymbols.TryGetValue(quoteTickMessage.SymbolNo, out var subscribedSymbol))
						{
							// Only the side named by QuoteType gets values, and the rest reach
							// UpdateQuote as null. For example, an ask tick passes the bid quote
							// and volume as null, and a trade tick passes all four as null.
							double? askQuote = null, bidQuote = null, askVolume = null, bidVolume = null;

							var time = quoteTickMessage.QuoteTick.Time.ConvertTimeToUTC();

							switch (quoteTickMessage.QuoteType)
							{
								case TPRQuoteTypes.TPRQuote_Ask:
									askQuote = quoteTickMessage.QuoteTick.Quote;
									askVolume = quoteTickMessage.QuoteTick.Volume;
									break;
								case TPRQuoteTypes.TPRQuote_Bid:
									bidQuote = quoteTickMessage.QuoteTick.Quote;
									bidVolume = quoteTickMessage.QuoteTick.Volume;
									break;
								case TPRQuoteTypes.TPRQuote_Trade:
									// A trade tick also updates the day bar and raises the
									// last-price and day-bar events before the quote update below.
									subscribedSymbol.UpdateDayBarItemByTick(quoteTickMessage.QuoteTick);
									OnLastPriceUpdated?.Invoke(subscribedSymbol.LastItem);
									OnDayBarUpdated?.Invoke(subscribedSymbol.DayBarItem);
									break;
							}

							if (subscribedSymbol.UpdateQuote(askQuote, askVolume, bidQuote, bidVolume, time,
									out var quote))
							{
								OnSubscribedSymbolUpdated?.Invoke(subscribedSymbol.Symbol, quote);
							}
						}

						break;
					}
					case TPRPushFeedMessageTypes.TPRPushFeedMessageTypeMarketDepth:
					{
						if (message is not TPRMarketDepthMessage orderBookMessage)
							break;

						var askList = new List<TaiPanOrderBookItem>();
						var bidList = new List<TaiPanOrderBookItem>();
						// Each depth message carries one level, so the book raised holds one item
						// on that side and an empty other side, stamped with the current UTC time.
						// A quote type other than bid or ask gives two empty sides, and the item's
						// own time is passed as received.
						var newOrderBookUpdate = new TaiPanOrderBookItem(orderBookMessage.QuoteTick.Quote, orderBookMessage.QuoteTick.Volume,orderBookMessage.QuoteTick.Time);
						switch (orderBookMessage.QuoteType)
						{
							case TPRQuoteTypes.TPRQuote_Bid:
								bidList.Add(newOrderBookUpdate);
								break;
							case TPRQuoteTypes.TPRQuote_Ask:
								askList.Add(newOrderBookUpdate);
								break;
						}

						OnOrderBookUpdated?.Invoke(new TaiPanOrderBook(orderBookMessage.SymbolNo.ToString(), askList.ToArray(),  bidList.ToArray(), DateTime.UtcNow));
						break;
					}
					case TPRPushFeedMessageTypes.TPRPushFeedMessageTypeLookupResponse:
						OnQuotesOrRecentTradesCacheUpdated?.Invoke();
						break;
					case TPRPushFeedMessageTypes.TPRPushFeedMessageTypeQuoteCorrection:
					{
						if (message is not TPRCorrectionMessage correctionMessage)
							break;

						if (_subscribedSymbols.TryGetValue(correctionMessage.SymbolNo, out var subscribedSymbol))
						{
							var correctedTick = correctionMessage.CorrectedQuoteTick;

							// The correction type decides which one of these gets the corrected
							// quote; an unmatched type leaves all four null.
							double? tradeQuote = null, bidQuote = null, askQuote = null, tradeQuote2 = null;
							// Defaults to the corrected tick's volume; a TradeCorrection replaces
							// it with the corrected Quote value.
							var tradeVolume2 = (double)correctedTick.Volume;
							switch (correctionMessage.QuoteCorrection)
							{
								case TPRQuoteCorrectionTypes.TradeCancel:
									tradeQuote2 = correctedTick.Quote;
									break;
								case TPRQuoteCorrectionTypes.BestBidCorrection:
									bidQuote = correctedTick.Quote;
									break;
								case TPRQuoteCorrectionTypes.BestAskCorrection:
									askQuote = correctedTick.Quote;
									break;
								case TPRQuoteCorrectionTypes.Generic_Correction:
									tradeQuote = correctedTick.Quote;
									break;
								case TPRQuoteCorrectionTypes.TradeCorrection:
									tradeVolume2 = correctedTick.Quote;
									break;
							}

							if (subscribedSymbol.UpdateDayBarItemByCorrection(tradeQuote, bidQuote, askQuote, tradeQuote2,
									tradeVolume2, correctedTick.Time.ConvertTimeToUTC(), out var newDayBarItem))
							{
								OnDayBarUpdated?.Invoke(newDayBarItem);
							}
						}

						break;
					}
					case TPRPushFeedMessageTypes.TPRPushFeedMessageTypeConnection:
					{
						// Only Online and OnlineByTimeout raise the cache callback; other statuses
						// pass through without effect.
						var connectionStatus = (message as TPRPushFeedConnectionMessage).Status;

						switch (connectionStatus)
						{
							case TPRPushFeedOnlineStatusTypes.Online:
							case TPRPushFeedOnlineStatusTypes.OnlineByTimeout:
								OnQuotesOrRecentTradesCacheUpdated?.Invoke();
								break;
						}

						break;
					}
					// Day-bar-start and candle-tick messages are only returned to the feed, with
					// no processing.
					case TPRPushFeedMessageTypes.TPRPushFeedMessageTypeDayBarStart: break;
					case TPRPushFeedMessageTypes.TPRPushFeedMessageTypeCandleTick: break;
				}

				_feed.ReturnFeedMessage(message);
				message = _feed.GetNextPushFeedMessage();
			}
			while (message != null);
        }

        /// <summary>
        /// Converts the aggregation into a length in minutes: the base unit in minutes times
        /// PeriodMultiplier. For example, 15-minute gives 1 × 15 = 15, one hour gives 60, one day
        /// 1440 and one week 10080. Any other base period throws ArgumentException.
        /// </summary>
        private int GetServerPeriod(HistoryAggregation aggregation)
        {
            var periodMultiplier = aggregation.GetPeriod.PeriodMultiplier;
            var periodTypeMultiplier = 0;

            switch (aggregation.GetPeriod.BasePeriod)
            {
                case BasePeriod.Minute:
                    periodTypeMultiplier = 1;
                    break;
                case BasePeriod.Hour:
                    periodTypeMultiplier = 60;
                    break;
                case BasePeriod.Day:
                    periodTypeMultiplier = 1440;
                    break;
                case BasePeriod.Week:
                    periodTypeMultiplier = 7 * 24 * 60;
                    break;
                case BasePeriod.Year:
                    // Year uses a factor of 365 * 24 * 60 = 525600 minutes per year.
                    periodTypeMultiplier = 365 * 24 * 60;
                    break;
                default:
                    throw new ArgumentException($"Period '{aggregation.GetPeriod.ToString()}' is not supported");
            }

            return periodTypeMultiplier * periodMultiplier;
        }

        #endregion

        /// <summary>
        /// Sends one ICMP echo to PING_HOST and returns the round-trip time on success. A failed
        /// reply and an exception are both logged, and both return null.
        /// </summary>
        public TimeSpan? GetPing()
        {
            try
            {
                var reply = _ping.Send(PING_HOST);
                if (reply != null && IPStatus.Success == reply.Status)
                    return TimeSpan.FromMilliseconds(reply.RoundtripTime);
                else
                    Core.Instance.Loggers.Log(PING_HOST + "response: ", LoggingLevel.Application);
            }
            catch(Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            return null;
        }
	}
}
