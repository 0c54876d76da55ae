/*
 * Connects to the exchange's public data feed. On connect it pulls market metadata and symbol
 * contexts over REST, and per-symbol leverage when a user wallet is configured, then hands them to
 * the perp symbol provider, opens the WebSocket and waits up to 60 seconds for it to open. Every
 * REST call first waits on one shared weight limiter before posting JSON to the info endpoint.
 * Subscriptions are tracked per symbol in a concurrent dictionary, and incoming messages are
 * routed by channel into trade, order-book and quote events. A 25-second ping timer measures
 * round-trip time with a stopwatch that is stopped on pong.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Security.Authentication;
using System.Text;
using System.Threading;
using HyperliquidVendor.API.REST.Responses;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using HyperliquidVendor.BusinessEntities;
using WebSocket4Net;
using HyperliquidVendor.Misc;
using HyperliquidVendor.Misc.Utils;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;


namespace HyperliquidVendor.API.WS
{
    #region HyperliquidOrderUtils
    /// <summary>
    /// Carries an order's id, order type, time-in-force text and reduce-only flag together, all set
    /// through the constructor.
    /// </summary>
    internal class HyperliquidOrderInfo
    {
        public string OrderId { get; set; }
        public string OrderType { get; set; }
        public string TIF { get; set; }
        public bool IsReduceOnly { get; set; }

        public HyperliquidOrderInfo(string orderId, string orderType, string tif, bool isReduceOnly)
        {
            OrderId = orderId;
            OrderType = orderType;
            TIF = tif;
            IsReduceOnly = isReduceOnly;
        }
    }

    internal static class HyperliquidOrderExtensions
    {
        /// <summary>
        /// Shared label, so the reduce-only setting of every order type carries the same name.
        /// </summary>
        internal const string ReduceOnlyLabel = "Reduce Only";

        /// <summary>
        /// Builds a new one-item list on each call with reduce-only defaulting to off, so callers
        /// can AddRange it into their own settings without sharing the item.
        /// </summary>
        internal static IList<SettingItem> CreateReduceOnlySetting()
        {
            return new List<SettingItem>()
            {
                new SettingItemBoolean(ReduceOnlyLabel, false)
            };
        }

    }
    #endregion

    internal class HyperliquidPublicSocketClient
    {
        /// <summary>
        /// Raised once per recent trade of a subscribed symbol, keyed by the platform symbol id
        /// rather than the exchange symbol name.
        /// </summary>
        public event HyperliquidTradeInfoHandler OptionalTradeEvent;
        public delegate void HyperliquidTradeInfoHandler(string symbolId, HyperliquidTradeInfo tradeInfo);

        /// <summary>
        /// Raised whenever IsQuoteUpdated reports a change of best ask or bid for a symbol present
        /// in Subscriptions.
        /// </summary>
        public event HyperliquidQuoteHandler QuoteEvent;
        public delegate void HyperliquidQuoteHandler(string symbolId, double bestAsk, double bestBid, DateTime timestamp);

        /// <summary>
        /// Raised for every order-book message of a symbol whose subscription set holds Level2.
        /// </summary>
        public event HyperliquidOrderBookHandler OrderBookUpdateEvent;
        public delegate void HyperliquidOrderBookHandler(string symbolId, HyperliquidOrderBookInfo orderBook);

        public const int OrderBookDepth = 5000;
        protected const string ChannelName = "info";
        /// <summary>
        /// Sent on every ping tick; the reply comes back on channel "pong", which stops the
        /// round-trip stopwatch.
        /// </summary>
        private const string PingMessage = "{ \"method\": \"ping\" }";

        /// <summary>
        /// Source of the REST and WS endpoints, the user wallet and the FastOrderBook flag.
        /// </summary>
        public readonly HyperliquidExchangeInfo Config;

        private readonly JsonSerializer _jsonSerializer;
        private readonly HyperliquidPerpSymbolProvider _symbolProvider;
        protected readonly WebSocket WebSocketClient;
        /// <summary>
        /// Keyed by exchange symbol name; an entry is created on the first subscribe and removed
        /// once its set of types becomes empty after an unsubscribe.
        /// </summary>
        protected readonly ConcurrentDictionary<string, SymbolSubscriptionsInfo> Subscriptions;
        private readonly Timer pingEmissionTimer;
        /// <summary>
        /// Restarted on each ping and stopped on pong, so Ping reports the last round trip, or the
        /// still-growing time since an unanswered ping.
        /// </summary>
        private readonly Stopwatch pingTraceStopwatch;
        private readonly Timer timeoutTimer;
        /// <summary>
        /// One weight budget (1200, 60) shared by every REST call made by this client, including
        /// the per-symbol leverage loop.
        /// </summary>
        protected readonly HyperliquidRequestWeightLimiter RequestRateLimiter;

        public HyperliquidSymbolProvider SymbolProvider
        {
            get { return _symbolProvider; }
        }

        internal virtual bool IsConnected
        {
            get { return WebSocketClient.State == WebSocketState.Open; }
        }

        internal virtual TimeSpan Ping
        {
            get { return pingTraceStopwatch.Elapsed; }
        }

        public HyperliquidPublicSocketClient(HyperliquidExchangeInfo exchangeInfo)
        {
            Config = exchangeInfo;

            _jsonSerializer = new JsonSerializer();
            _symbolProvider = new HyperliquidPerpSymbolProvider();
            Subscriptions = new ConcurrentDictionary<string, SymbolSubscriptionsInfo>();

            RequestRateLimiter = new HyperliquidRequestWeightLimiter(1200, 60);

            // The socket is restricted to TLS 1.2 for its secure handshake.
            WebSocketClient = new WebSocket(exchangeInfo.WSEndpoint, Constants.EmptyString, null, null, Constants.EmptyString, Constants.EmptyString, WebSocketVersion.None, null, SslProtocols.Tls12);

            // Both timers start disarmed with infinite due time and are armed only after the
            // socket has opened in Connect.
            pingEmissionTimer = new Timer(Ping_Tick!, null, Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
            pingTraceStopwatch = new Stopwatch();
            timeoutTimer = new Timer(Timeout_Tick!, null, Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
        }

        /// <summary>
        /// Blocking sequence: markets, then symbols, then optional leverage, each returning false
        /// with errorMsg on the first failure. The provider is fed only after all REST data has
        /// arrived. Returns true only if the socket reaches Open within 60 seconds and before ct is
        /// cancelled.
        /// </summary>
        public virtual bool Connect(IProgress<string> progressMessage, CancellationToken ct, out string errorMsg)
        {
            var marketsResponse = FetchAndApplyHyperliquidMarkets(ct, out errorMsg);
            // A null markets payload counts as failure even without a message, as with a cancelled
            // request, which comes back empty.
            if (!string.IsNullOrEmpty(errorMsg) || marketsResponse == null)
                return false;

            var symbols = FetchAndApplyHyperliquidSymbols(ct, out errorMsg);
            // Missing symbol data yields empty arrays, so an empty list with no message still goes
            // on to open the socket.
            if (!string.IsNullOrEmpty(errorMsg))
                return false;

            // If there's a wallet then fetch leverage info
            if (!string.IsNullOrEmpty(Config.User))
            {
                int counter = 0;
                // One weighted REST call per symbol before the socket opens: with 200 symbols this
                // loop waits on the limiter 200 times.
                foreach (var symbol in symbols.Item1)
                {
                    var leverageInfo = FetchAndApplyHyperliquidLeverageInfo(symbol.Name, ct, out errorMsg);
                    if (!string.IsNullOrEmpty(errorMsg))
                        return false;

                    // Leverage is attached to the symbol objects before they are passed to the
                    // provider in ApplyMarketsData.
                    symbol.LeverageInfo = leverageInfo;

                    counter++;
                    progressMessage.Report($"Fetching leverage info {counter}/{symbols.Item1.Length}");
                }
            }

            _symbolProvider.ApplySymbols(marketsResponse);
            _symbolProvider.ApplyMarketsData(symbols.Item1, symbols.Item2);

            // Handlers are attached before Open so the Opened event and the first messages reach
            // them.
            WebSocketClient.MessageReceived += WS_MessageReceived;
            WebSocketClient.Opened += WS_Opened;
            WebSocketClient.Closed += WS_Closed;
            WebSocketClient.Error += WS_Error;
            WebSocketClient.Open();
            var timeoutTokenSource = new CancellationTokenSource(TimeSpan.FromSeconds(60));
            // Polls every 100 ms and stops on caller cancellation, on the 60-second deadline, or
            // when the socket reaches Open.
            while (!ct.IsCancellationRequested && !timeoutTokenSource.IsCancellationRequested && WebSocketClient.State != WebSocketState.Open)
                Thread.Sleep(100);

            // Only the deadline sets a message; a caller cancellation returns false with errorMsg
            // as the last REST call left it.
            if (timeoutTokenSource.IsCancellationRequested)
                errorMsg = "Timed out during connecting";

            timeoutTokenSource.Dispose();
            var connected = WebSocketClient.State == WebSocketState.Open;

            if (connected)
            {
                // The first ping goes out at once and then every 25 seconds; the timeout check
                // runs every 10 seconds.
                pingEmissionTimer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(25));
                timeoutTimer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(10));
            }

            return connected;
        }

        /// <summary>
        /// Stops both timers first so no ping or timeout tick fires during shutdown, then detaches
        /// the handlers before closing and disposing the socket.
        /// </summary>
        public void Disconnect()
        {
            pingEmissionTimer?.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
            timeoutTimer?.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);

            WebSocketClient.MessageReceived -= WS_MessageReceived;
            WebSocketClient.Opened -= WS_Opened;
            WebSocketClient.Closed -= WS_Closed;
            WebSocketClient.Error -= WS_Error;
            WebSocketClient.Close();
            WebSocketClient.Dispose();
        }

        /// <summary>
        /// Returns the symbol list paired with its market data; when data is missing both arrays
        /// are empty and message carries the reason, if there is one.
        /// </summary>
        private (HyperliquidSymbolInfo[], HyperliquidPerpSymbolsMarketData[]) FetchAndApplyHyperliquidSymbols(CancellationToken ct, out string message)
        {
            var metaRequest = new HyperliquidApiPerpSymbolsMetaRequest();
            this.RequestRateLimiter.WaitForCapacity(metaRequest.RateWeight, ct);
            var response = BuildFetchHyperliquidRest<HyperliquidPerpSymbolsMarketResponse>(Config.RestEndpoint + "info", metaRequest, ct);

            message = response.Message;
            if (response.Data == null)
                return (Array.Empty<HyperliquidSymbolInfo>(), Array.Empty<HyperliquidPerpSymbolsMarketData>());

            return (response.Data.Symbols, response.Data.MarketData);
        }

        /// <summary>
        /// Per-user request built from Config.User; returns null, with message set, when the
        /// request or the server fails.
        /// </summary>
        protected HyperliquidLeverageInfo FetchAndApplyHyperliquidLeverageInfo(string symbol, CancellationToken ct, out string message)
        {
            // Fetch leverage info
            var activeAssetDateRequest = new HyperliquidActiveAssetDataRequest(Config.User, symbol);
            this.RequestRateLimiter.WaitForCapacity(activeAssetDateRequest.RateWeight, ct);
            var response = BuildFetchHyperliquidRest<HyperliquidActiveAssetDataResponse>(Config.RestEndpoint + "info", activeAssetDateRequest, ct);

            message = response.Message;
            if (response.Data == null)
                return null;

            return response.Data.Leverage;
        }

        /// <summary>
        /// Returns the raw payload, or null with a message describing the failure, or null with no
        /// message when cancelled.
        /// </summary>
        private HyperliquidMetaAndAssetCtxsResponse FetchAndApplyHyperliquidMarkets(CancellationToken ct, out string message)
        {
            var request = new HyperliquidMetaAndAssetCtxsRequest();
            this.RequestRateLimiter.WaitForCapacity(request.RateWeight, ct);
            var response = BuildFetchHyperliquidRest<HyperliquidMetaAndAssetCtxsResponse>(Config.RestEndpoint + "info", request, ct);

            message = response.Message;
            return response.Data;
        }

        internal HyperliquidHistoricalData[] FetchAndApplyHyperliquidHistoricalData(string symbol, DateTime start, DateTime end, TradingPlatform.BusinessLayer.Period aggregation, CancellationToken ct, out string message)
        {
            // DateTimeOffset treats Local and Unspecified DateTime kinds as local time when
            // converting to Unix milliseconds; an unsupported period throws here, before any
            // request is sent.
            var request = new HyperliquidCandleSnapshotRequest(new HyperliquidCandleSnapshot(symbol, new DateTimeOffset(start).ToUnixTimeMilliseconds(), new DateTimeOffset(end).ToUnixTimeMilliseconds(), ToHyperliquidPeriod(aggregation).GetDescription()));
            this.RequestRateLimiter.WaitForCapacity(request.RateWeight, ct);
            var response = BuildFetchHyperliquidRest<HyperliquidHistoricalData[]>(Config.RestEndpoint + "info", request, ct);

            // Any error message yields an empty candle array with that message passed back.
            if (response == null || !string.IsNullOrEmpty(response.Message))
            {
                message = response.Message;
                return Array.Empty<HyperliquidHistoricalData>();
            }

            message = null;

            // Update the rate weight to reflect the response amount
            request.IncreasedWeight = response.Data.Length / 60;
            this.RequestRateLimiter.WaitForCapacity(request.RateWeight, ct);

            return response.Data;
        }

        /// <summary>
        /// A new HttpClient per call; the body is the parameters' JSON posted as UTF-8
        /// application/json, and the POST starts only when FetchHyperliquidRest invokes the lambda.
        /// </summary>
        protected HyperliquidRestResponse<T> BuildFetchHyperliquidRest<T>(string endpoint, HyperliquidRequestParameters parameters, CancellationToken ct)
        {
            var httpClient = new HttpClient();
            return FetchHyperliquidRest<T>(() => httpClient.PostAsync(endpoint, new StringContent(parameters.ToJson(), Encoding.UTF8, "application/json"))?.Result, ct);
        }

        /// <summary>
        /// Turns every outcome into a response object. Success yields Data deserialized from the
        /// body, a non-success status yields a "Server response" message, and an exception yields
        /// its message, or an empty response when ct is cancelled.
        /// </summary>
        private HyperliquidRestResponse<T> FetchHyperliquidRest<T>(Func<HttpResponseMessage> requestHandler, CancellationToken ct)
        {
            var response = default(HttpResponseMessage);

            try
            {
                response = requestHandler?.Invoke();

                if (response.IsSuccessStatusCode)
                {
                    // Deserializes straight from the body stream instead of a string; .Result
                    // blocks the calling thread until the body is available.
                    using (var s = response.Content.ReadAsStreamAsync().Result)
                    using (var sr = new StreamReader(s))
                    using (var jsonReader = new JsonTextReader(sr))
                    {
                        return new HyperliquidRestResponse<T>()
                        {
                            Data = _jsonSerializer.Deserialize<T>(jsonReader)
                        };
                    }
                }

                return new HyperliquidRestResponse<T>()
                {
                    Message = $"Server response: {response.StatusCode}",
                };
            }
            catch (Exception e)
            {
                // Cancellation returns neither Data nor Message, which callers see as missing data
                // with no error.
                if (ct.IsCancellationRequested)
                    return new HyperliquidRestResponse<T>();
                
                return new HyperliquidRestResponse<T>()
                {
                    Message = e.Message
                };
            }
        }

        public void AddSymbolToHyperliquidTradesChannel(HyperliquidSymbolInfo symbol)
        {
            AddSymbolToHyperliquidSubscription(symbol, HyperliquidSubscriptionType.Trades);
        }

        public void RemoveSymbolFromHyperliquidTradesChannel(HyperliquidSymbolInfo symbol)
        {
            RemoveSymbolFromHyperliquidSubscription(symbol, HyperliquidSubscriptionType.Trades);
        }

        public void AddSymbolToQuoteChannel(HyperliquidSymbolInfo symbol)
        {
            AddSymbolToHyperliquidSubscription(symbol, HyperliquidSubscriptionType.Quote);
        }

        public void RemoveSymbolFromQuoteChannel(HyperliquidSymbolInfo symbol)
        {
            RemoveSymbolFromHyperliquidSubscription(symbol, HyperliquidSubscriptionType.Quote);
        }

        public void AddSymbolToLevel2Channel(HyperliquidSymbolInfo symbol)
        {
            AddSymbolToHyperliquidSubscription(symbol, HyperliquidSubscriptionType.Level2);
        }

        public void RemoveSymbolFromLevel2Channel(HyperliquidSymbolInfo symbol)
        {
            RemoveSymbolFromHyperliquidSubscription(symbol, HyperliquidSubscriptionType.Level2);
        }

        /// <summary>
        /// Creates the per-symbol entry on first use. Quote and Level2 share the l2Book channel, so
        /// when the other one of the pair is already held only the local set changes and nothing is
        /// sent; a type already held is ignored. Example: adding Quote and then Level2 sends one
        /// subscribe and leaves the set {Quote, Level2}.
        /// </summary>
        private void AddSymbolToHyperliquidSubscription(HyperliquidSymbolInfo symbol, HyperliquidSubscriptionType subscriptionType)
        {
            if (!Subscriptions.TryGetValue(symbol.Name, out SymbolSubscriptionsInfo symbolSubscription))
                Subscriptions[symbol.Name] = symbolSubscription = new SymbolSubscriptionsInfo(symbol);

            // Always subscribed to orderbook; but opted for a different variation/configuration
            if ((subscriptionType == HyperliquidSubscriptionType.Quote && symbolSubscription.SubscriptionTypes.Contains(HyperliquidSubscriptionType.Level2)) ||
                (subscriptionType == HyperliquidSubscriptionType.Level2 && symbolSubscription.SubscriptionTypes.Contains(HyperliquidSubscriptionType.Quote)))
            {
                symbolSubscription.SubscriptionTypes.Add(subscriptionType);
                return;
            }

            if (symbolSubscription.SubscriptionTypes.Contains(subscriptionType))
                return;

            var channel = HyperliquidSubscriptionTypeToChannel(subscriptionType);
            if (!string.IsNullOrEmpty(channel))
            {
                symbolSubscription.SubscriptionTypes.Add(subscriptionType);

                // The book request also carries Config.FastOrderBook; every other channel uses the
                // trades request form.
                if (channel == "l2Book")
                    SendSubscribeRequest(new HyperliquidL2BookRequest(channel, symbolSubscription.Symbol.Name, Config.FastOrderBook));
                else
                    SendSubscribeRequest(new HyperliquidTradesRequest(channel, symbolSubscription.Symbol.Name));
            }
        }

        /// <summary>
        /// Mirror of Add. Removing one of Quote or Level2 while the other is held only updates the
        /// set; otherwise an unsubscribe is sent and the type is dropped, and the symbol entry goes
        /// once its set is empty. Example: from {Quote, Level2}, removing Level2 sends nothing, and
        /// removing Quote afterwards sends one unsubscribe and drops the entry.
        /// </summary>
        private void RemoveSymbolFromHyperliquidSubscription(HyperliquidSymbolInfo symbol, HyperliquidSubscriptionType subscriptionType)
        {
            if (!Subscriptions.TryGetValue(symbol.Name, out SymbolSubscriptionsInfo symbolSubscription))
                return;

            // Always subscribed to orderbook; but opted for a different variation/configuration
            if ((subscriptionType == HyperliquidSubscriptionType.Quote && symbolSubscription.SubscriptionTypes.Contains(HyperliquidSubscriptionType.Level2)) ||
                (subscriptionType == HyperliquidSubscriptionType.Level2 && symbolSubscription.SubscriptionTypes.Contains(HyperliquidSubscriptionType.Quote)))
            {
                symbolSubscription.SubscriptionTypes.Remove(subscriptionType);
                return;
            }

            var channel = HyperliquidSubscriptionTypeToChannel(subscriptionType);
            if (!string.IsNullOrEmpty(channel))
            {
                if (channel == "l2Book")
                    SendSubscribeRequest(new HyperliquidL2BookRequest(channel, symbolSubscription.Symbol.Name, Config.FastOrderBook), false);
                else
                    SendSubscribeRequest(new HyperliquidTradesRequest(channel, symbolSubscription.Symbol.Name), false);

                symbolSubscription.SubscriptionTypes.Remove(subscriptionType);

                if (symbolSubscription.SubscriptionTypes.Count == 0)
                    Subscriptions.TryRemove(symbolSubscription.Symbol.Name, out _);
            }
        }

        /// <summary>
        /// Sends {"method": "subscribe" or "unsubscribe", "subscription": parameters}; Newtonsoft
        /// keeps the anonymous object's property names exactly as written.
        /// </summary>
        protected void SendSubscribeRequest(HyperliquidSubscriptionParameters parameters, bool subscribe = true)
        {
            var obj = new
            {
                method = subscribe ? "subscribe" : "unsubscribe",
                subscription = parameters
            };

            WebSocketClient.Send(JsonConvert.SerializeObject(obj));
        }

        /// <summary>
        /// Runs on the socket's receive thread. The channel field decides the route: a pong while
        /// the stopwatch runs stops it and ends handling; otherwise the data field, when present,
        /// is dispatched by channel.
        /// </summary>
        private void WS_MessageReceived(object? sender, MessageReceivedEventArgs e)
        {
            var data = JObject.Parse(e.Message);

            var channel = ((JToken)data)?.SelectToken(HyperliquidConstants.ChannelName)?.ToString();
            // A pong that arrives while the stopwatch is not running falls through to the data
            // check.
            if (pingTraceStopwatch.IsRunning && channel == "pong")
            {
                pingTraceStopwatch.Stop();
                return;
            }

            var responseData = ((JToken)data).SelectToken(HyperliquidConstants.WsDataKey);
            if (responseData != null)
                ProcessResponseData(responseData, channel!);
        }

        private void WS_Opened(object? sender, EventArgs e)
        {
            Core.Instance.Loggers.Log($"[{nameof(HyperliquidPublicSocketClient)}]: Connected to the WS server", LoggingLevel.Info);
        }

        private void WS_Closed(object? sender, EventArgs e)
        {
            Core.Instance.Loggers.Log($"[{nameof(HyperliquidPublicSocketClient)}]: Web Socket client has been closed", LoggingLevel.Info);
        }

        private void WS_Error(object? sender, SuperSocket.ClientEngine.ErrorEventArgs e)
        {
            Core.Instance.Loggers.Log($"[{nameof(HyperliquidPublicSocketClient)}]: Web Socket client error: {e.Exception.Message}", LoggingLevel.Info);
        }

        /// <summary>
        /// Virtual, so a derived client can add channels; channels not listed here are ignored.
        /// </summary>
        protected virtual void ProcessResponseData(JToken data, string channel)
        {
            switch(channel)
            {
                case HyperliquidConstants.TradesChannelName:
                    {
                        var tradeInfos = data.ToObject<HyperliquidTradeInfo[]>()!;
                        foreach (var tradeInfo in tradeInfos)
                        {
                            // Drops trades stamped more than one second before the platform's
                            // current UTC time; a trade from 1.5 s ago is skipped.
                            if (tradeInfo.Time < Core.Instance.TimeUtils.DateTimeUtcNow.AddMilliseconds(-1000))
                                continue;

                            // Trades for symbols absent from Subscriptions are dropped.
                            if (Subscriptions.TryGetValue(tradeInfo.SymbolName, out SymbolSubscriptionsInfo subscriptionInfo))
                                OptionalTradeEvent?.Invoke(subscriptionInfo.Symbol.Id, tradeInfo);
                        }
                    }
                    break;
                case HyperliquidConstants.Level2ChannelName:
                    {
                        var orderBook = data.ToObject<HyperliquidOrderBookInfo>()!;

                        // One book message feeds both uses of the shared channel: the book event
                        // only when Level2 is held, and the quote event whenever the best prices
                        // changed, even when only Level2 is held.
                        if (Subscriptions.TryGetValue(orderBook.SymbolName, out SymbolSubscriptionsInfo subscriptionInfo))
                        {
                            if (subscriptionInfo.SubscriptionTypes.Contains(HyperliquidSubscriptionType.Level2))
                                OrderBookUpdateEvent?.Invoke(subscriptionInfo.Symbol.Id, orderBook);

                            if (subscriptionInfo.IsQuoteUpdated(orderBook))
                                QuoteEvent?.Invoke(subscriptionInfo.Symbol.Id, subscriptionInfo.BestAsk, subscriptionInfo.BestBid, orderBook.Time);
                        }
                    }
                    break;
            }
        }

        private void Ping_Tick(object _)
        {
            // Restart rather than Start, so each ping is timed from zero.
            pingTraceStopwatch.Restart();
            WebSocketClient.Send(PingMessage);
        }

        /// <summary>
        /// Called every 10 seconds after connect; it does nothing here and can be overridden.
        /// </summary>
        protected virtual void Timeout_Tick(object _)
        {
        }

        /// <summary>
        /// Maps each supported platform period to its exchange counterpart; any other period
        /// throws.
        /// </summary>
        private HyperliquidHistoryPeriod ToHyperliquidPeriod(TradingPlatform.BusinessLayer.Period aggregation)
        {
            if (aggregation == TradingPlatform.BusinessLayer.Period.MIN1)
                return HyperliquidHistoryPeriod.Min1;
            if (aggregation == TradingPlatform.BusinessLayer.Period.MIN3)
                return HyperliquidHistoryPeriod.Min3;
            if (aggregation == TradingPlatform.BusinessLayer.Period.MIN5)
                return HyperliquidHistoryPeriod.Min5;
            if (aggregation == TradingPlatform.BusinessLayer.Period.MIN15)
                return HyperliquidHistoryPeriod.Min15;
            if (aggregation == TradingPlatform.BusinessLayer.Period.MIN30)
                return HyperliquidHistoryPeriod.Min30;
            if (aggregation == TradingPlatform.BusinessLayer.Period.HOUR1)
                return HyperliquidHistoryPeriod.Hour1;
            if (aggregation == TradingPlatform.BusinessLayer.Period.HOUR2)
                return HyperliquidHistoryPeriod.Hour2;
            if (aggregation == TradingPlatform.BusinessLayer.Period.HOUR4)
                return HyperliquidHistoryPeriod.Hour4;
            if (aggregation == TradingPlatform.BusinessLayer.Period.HOUR8)
                return HyperliquidHistoryPeriod.Hour8;
            if (aggregation == TradingPlatform.BusinessLayer.Period.HOUR12)
                return HyperliquidHistoryPeriod.Hour12;
            if (aggregation == TradingPlatform.BusinessLayer.Period.WEEK1)
                return HyperliquidHistoryPeriod.Week1;
            if (aggregation == TradingPlatform.BusinessLayer.Period.DAY1)
                return HyperliquidHistoryPeriod.Day1;
            if (aggregation == TradingPlatform.BusinessLayer.Period.MONTH1)
                return HyperliquidHistoryPeriod.Month1;

            throw new Exception($"{nameof(HyperliquidPublicSocketClient)}: invalid aggregation; aggregation: {aggregation}");
        }

        /// <summary>
        /// Quote and Level2 both map to the level-2 channel, which is why Add and Remove treat them
        /// as one stream; unknown types give null and callers skip them.
        /// </summary>
        private string HyperliquidSubscriptionTypeToChannel(HyperliquidSubscriptionType subscriptionType)
        {
            switch (subscriptionType)
            {
                case HyperliquidSubscriptionType.Trades:
                    return HyperliquidConstants.TradesChannelName;
                case HyperliquidSubscriptionType.Quote:
                    return HyperliquidConstants.Level2ChannelName;
                case HyperliquidSubscriptionType.Level2:
                    return HyperliquidConstants.Level2ChannelName;
                default:
                    return null;
            }
        }
    }
}
