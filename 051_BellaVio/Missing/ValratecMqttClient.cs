using System.Collections.Concurrent;
using System.Diagnostics;
using System.Text;
using BellaVio.API;
using BellaVio.Integration;
using BellaVio.Internal;
using MQTTnet;
using MQTTnet.Formatter;
using MQTTnet.Protocol;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using BellaVio.Contracts;
using BellaVio.Data;
using BellaVio.API.Symbols;
using BellaVio.Handlers;

namespace 낭
{
    /// <summary>
    /// The part's MQTT-over-WebSocket client of the back-end (absent from the repository), written from what the
    /// market-data vendor BellaVioMarketDataVendor calls on it. It follows the protocol of the part's own Korean-named copy of this client
    /// (src/BellaVio/특성/로깅소켓.cs, not in the build): connect to ws(s)://host:port/base64/mqtt with the settings as JSON
    /// credentials, subscribe to the client's out-topic, wait for SERVER_READY, publish JSON requests (MESSAGE, MID) to
    /// the in-topic and route replies by MID_REF to their waiters; MARKET_DATA_UPDATE pushes quotes, trades and depth.
    /// The topic prefixes are not in the repository: they are markers ({IN}, {OUT}). Request message names are the
    /// part's hidden strings (markers).
    /// </summary>
    internal class ValratecMqttClient : ValratecSubscriptionClient
    {
        internal const string InTopicPrefix = "{IN}";
        internal const string OutTopicPrefix = "{OUT}";
        private const string MessageField = "MESSAGE";
        private const string MessageIdReference = "MID_REF";
        private const string ServerReady = "SERVER_READY";
        private const string Heartbeat = "HEARTBEAT";
        private const string MarketDataUpdate = "MARKET_DATA_UPDATE";
        private const long ServerReadyId = long.MinValue;

        private readonly ConnectionSettings settings;
        private readonly ConcurrentDictionary<long, ValratecResponseWaiter> waiters = new();
        private readonly Dictionary<string, Dictionary<ValratecSubscriptionType, int>> subscriptions = new();
        private readonly HashSet<string> quotedSymbols = new();
        private readonly ValratecUnsubscribeManager subscriptionBatcher;
        private IMqttClient client;

        private event SymbolEventHandler TradeReceived;
        private event QuoteReceivedHandler QuoteReceived;
        private event ItemsReceivedHandler DepthSnapshotReceived;
        private event ItemReceivedHandler DepthLevelReceived;
        private event SymbolUpdateHandler StatisticsReceived;

        public ValratecMqttClient(ConnectionSettings settings)
        {
            this.settings = settings;
            subscriptionBatcher = new ValratecUnsubscribeManager(this);
        }

        internal ConnectionSettings ClientSettings => settings;

        internal bool IsConnected => client != null && client.IsConnected;

        public TimeSpan RoundTripTime { get; internal set; }

        internal void AddHandler(SymbolEventHandler handler) => TradeReceived += handler;
        internal void RemoveHandler(SymbolEventHandler handler) => TradeReceived -= handler;
        internal void AddHandler(QuoteReceivedHandler handler) => QuoteReceived += handler;
        internal void RemoveHandler(QuoteReceivedHandler handler) => QuoteReceived -= handler;
        internal void AddHandler(ItemsReceivedHandler handler) => DepthSnapshotReceived += handler;
        internal void RemoveHandler(ItemsReceivedHandler handler) => DepthSnapshotReceived -= handler;
        internal void AddHandler(ItemReceivedHandler handler) => DepthLevelReceived += handler;
        internal void RemoveHandler(ItemReceivedHandler handler) => DepthLevelReceived -= handler;
        internal void AddHandler(SymbolUpdateHandler handler) => StatisticsReceived += handler;
        internal void RemoveHandler(SymbolUpdateHandler handler) => StatisticsReceived -= handler;

        /// <summary>Connects, subscribes to the out-topic and waits for SERVER_READY.</summary>
        public virtual bool Connect(CancellationToken token, out string error)
        {
            try
            {
                string uri = (settings.UseSSL ? "wss://" : "ws://") + settings.Host + ":" + settings.Port + "/base64/mqtt";
                MqttClientOptions options = new MqttClientOptionsBuilder()
                    .WithClientId(settings.ClientId)
                    .WithCredentials(JsonConvert.SerializeObject(settings), (byte[])null)
                    .WithProtocolVersion(MqttProtocolVersion.V311)
                    .WithConnectionUri(uri)
                    .WithKeepAlivePeriod(TimeSpan.FromSeconds(30))
                    .WithCleanSession(true)
                    .Build();
                client = new MqttClientFactory().CreateMqttClient();
                client.ApplicationMessageReceivedAsync += OnMessageReceived;
                MqttClientConnectResult result = client.ConnectAsync(options, token).GetAwaiter().GetResult();
                error = result.ReasonString;
                if (result.ResultCode != MqttClientConnectResultCode.Success)
                {
                    if (string.IsNullOrEmpty(error))
                        error = result.ResultCode.ToString();
                    return false;
                }
            }
            catch (Exception ex)
            {
                error = ex.GetBaseException().Message;
                return false;
            }

            ResponseSet<ResponseMessage> ready = Send<ResponseMessage>(SubscribeOutTopic, ServerReadyId, ServerReady, token);
            error = ready.FormattedError;
            if (ready.IsSuccess)
                subscriptionBatcher.Start();
            return ready.IsSuccess;
        }

        /// <summary>Sets the server's update rate cap.</summary>
        internal bool SetMaxUpdatesPerSecond(int maxUpdatesPerSecond, CancellationToken token, out string error)
        {
            ResponseSet<ResponseMessage> result = Send<ResponseMessage>(new UpdateRateRequest { MaxUpdatesPerSecond = maxUpdatesPerSecond }, token);
            error = result.FormattedError;
            return result.IsSuccess;
        }

        /// <summary>Drops the waiters and disconnects.</summary>
        public virtual void Disconnect()
        {
            waiters.Clear();
            subscriptionBatcher.Stop();
            lock (subscriptions)
            {
                subscriptions.Clear();
                quotedSymbols.Clear();
            }
            if (client == null)
                return;
            client.ApplicationMessageReceivedAsync -= OnMessageReceived;
            try
            {
                client.DisconnectAsync().GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, nameof(ValratecMqttClient));
            }
            client.Dispose();
            client = null;
        }

        /// <summary>Futures of an exchange's group.</summary>
        internal FuturesSymbol[] GetFutures(string group, string exchange, CancellationToken token)
        {
            var result = Send<SymbolsResponse>(new SymbolOrGroupRequest { Exchange = exchange, SymbolOrGroup = group }, token);
            return ResponseExtensions.Collect(result, r => r.Symbols).ToArray();
        }

        /// <summary>Symbol search.</summary>
        internal SearchResult SearchSymbols(string filter, int maxCount, CancellationToken token)
        {
            var result = Send<SearchResponse>(new SymbolSearchRequest { MaxCount = maxCount, PreferActive = true, SearchFilter = filter }, token);
            return result.Messages.FirstOrDefault()?.SearchResult;
        }

        /// <summary>Spreads of a market group.</summary>
        internal FutureSpreadSymbol[] GetSpreads(string root, string exchange, CancellationToken token)
        {
            var result = Send<SymbolSpreadsResponse>(new MarketGroupRequest { Exchange = exchange, MarketGroup = root }, token);
            return ResponseExtensions.Collect(result, r => r.Symbols).ToArray();
        }

        /// <summary>Option groups of an underlier.</summary>
        internal IEnumerable<string> GetOptionGroups(string underlierId, CancellationToken token)
        {
            var result = Send<GroupsResponse>(new SymbolRequest(underlierId), token);
            return ResponseExtensions.Collect(result, r => r.Groups).ToArray();
        }

        /// <summary>Options of an underlier's group (near the money, calls and puts).</summary>
        internal 넌.넌냀[] GetOptions(string underlierId, string group, CancellationToken token)
        {
            var result = Send<SymbolListResponse>(new OptionChainRequest { ExchangeSymbol = underlierId, MarketGroup = group, OptionType = 2, NearMoney = true }, token);
            return ResponseExtensions.Collect(result, r => r.Symbols).ToArray();
        }

        /// <summary>Security definitions of the symbols.</summary>
        internal 낭넃[] GetDefinitions(IEnumerable<string> symbolIds, CancellationToken token)
        {
            var result = Send<SecurityDefinitionsResponse>(new SecurityDefinitionsRequest { Symbols = symbolIds.ToArray() }, token);
            return ResponseExtensions.Collect(result, r => r.Definitions).ToArray();
        }

        /// <summary>Tick-bar series (one per indicator label) of the last <paramref name="count"/> bars.</summary>
        internal IndicatorData[] LoadTickBars(string symbolId, int ticksCount, long count, CancellationToken token, out string error)
            => LoadIndicators(new IndicatorsHistoryRequest(symbolId, count) { TicksCount = ticksCount }, token, out error);

        /// <summary>Time-bar series (one per indicator label) of the last <paramref name="count"/> bars.</summary>
        internal IndicatorData[] LoadTimeBars(string symbolId, int periodMultiplier, ValratecHistoryPeriod period, long count, CancellationToken token, out string error)
            => LoadIndicators(new IndicatorsHistoryRequest(symbolId, count) { Period = period, PeriodMultiplier = periodMultiplier }, token, out error);

        /// <summary>Trades of a range, at most <paramref name="limit"/>, earliest first.</summary>
        internal TradeRecord[] LoadTrades(string symbolId, DateTime from, DateTime to, int limit, CancellationToken token, out string error)
        {
            var request = new TimeAndSalesRequest
            {
                Parameters = new[]
                {
                    new TimeAndSalesRange
                    {
                        SymbolId = symbolId,
                        FromDate = new DateTimeOffset(from).ToUnixTimeMilliseconds(),
                        ToDate = new DateTimeOffset(to).ToUnixTimeMilliseconds(),
                        MaxLimit = limit,
                        PreferEarlier = true
                    }
                }
            };
            var result = Send<TimeAndSalesResponse>(request, token, TimeSpan.FromSeconds(120), showDuration: false);
            error = result.FormattedError;
            return ResponseExtensions.Collect(result, r => r.Result?.SelectMany(item => item.Trades ?? Array.Empty<TradeRecord>())).ToArray();
        }

        internal void SubscribeQuotes(string symbolId, CancellationToken token) => Subscribe(symbolId, ValratecSubscriptionType.Quote, true);
        internal void SubscribeTrades(string symbolId, CancellationToken token) => Subscribe(symbolId, ValratecSubscriptionType.Last, true);
        internal void SubscribeDepth(string symbolId, CancellationToken token) => Subscribe(symbolId, ValratecSubscriptionType.Level2, true);
        internal void UnsubscribeQuotes(string symbolId, CancellationToken token) => Subscribe(symbolId, ValratecSubscriptionType.Quote, false);
        internal void UnsubscribeTrades(string symbolId, CancellationToken token) => Subscribe(symbolId, ValratecSubscriptionType.Last, false);
        internal void UnsubscribeDepth(string symbolId, CancellationToken token) => Subscribe(symbolId, ValratecSubscriptionType.Level2, false);

        private IndicatorData[] LoadIndicators(IndicatorsHistoryRequest request, CancellationToken token, out string error)
        {
            var result = Send<IndicatorsResponse<IndicatorData>>(request, token, TimeSpan.FromSeconds(120), showDuration: false);
            error = result.FormattedError;
            return ResponseExtensions.Collect(result, r => r.Indicators).ToArray();
        }

        /// <summary>
        /// Counts each symbol's subscriptions per type; a type goes to the part's batcher (ValratecUnsubscribeManager,
        /// which sends once a second) only when it goes from none to one and back.
        /// </summary>
        private void Subscribe(string symbolId, ValratecSubscriptionType type, bool subscribe)
        {
            bool send;
            lock (subscriptions)
            {
                if (!subscriptions.TryGetValue(symbolId, out var counts))
                    subscriptions[symbolId] = counts = new Dictionary<ValratecSubscriptionType, int>();
                counts.TryGetValue(type, out int count);
                if (subscribe)
                {
                    counts[type] = count + 1;
                    send = count == 0;
                }
                else
                {
                    if (count == 0)
                        return;
                    counts[type] = count - 1;
                    send = count == 1;
                    if (counts.Values.All(c => c == 0))
                        subscriptions.Remove(symbolId);
                }
            }
            if (!send)
                return;
            if (subscribe)
                subscriptionBatcher.Subscribe(symbolId, type);
            else
                subscriptionBatcher.Unsubscribe(symbolId, type);
        }

        /// <summary>Sends one batch of the batcher: the symbols of one type, subscribed or unsubscribed.</summary>
        public void UpdateSubscriptions(IEnumerable<string> symbols, ValratecSubscriptionType type, bool unsubscribe)
        {
            try
            {
                Publish(new MarketDataSubscriptionRequest(!unsubscribe) { SubscriptionType = type, Symbols = symbols.ToArray() });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, nameof(ValratecMqttClient));
            }
        }

        private bool IsSubscribed(string symbolId, ValratecSubscriptionType type)
        {
            lock (subscriptions)
                return subscriptions.TryGetValue(symbolId, out var counts) && counts.TryGetValue(type, out int count) && count > 0;
        }

        private bool IsSubscribed(string symbolId)
        {
            lock (subscriptions)
                return subscriptions.ContainsKey(symbolId);
        }

        private Task OnMessageReceived(MqttApplicationMessageReceivedEventArgs args)
        {
            try
            {
                string text = Encoding.UTF8.GetString(args.ApplicationMessage.Payload);
                JContainer message = (JContainer)JToken.Parse(text);
                OnMessage(message, message.SelectToken(MessageField)?.ToString());
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, nameof(ValratecMqttClient));
            }
            return Task.CompletedTask;
        }

        /// <summary>Routes one pushed message: the handshake, market data, or a reply to its waiter.</summary>
        protected virtual void OnMessage(JContainer message, string messageType)
        {
            switch (messageType)
            {
                case ServerReady:
                    if (waiters.TryGetValue(ServerReadyId, out var readyWaiter))
                        readyWaiter.AddResponse(message);
                    break;
                case Heartbeat:
                    break;
                case MarketDataUpdate:
                    OnMarketData(message.ToObject<MarketDataResponse>());
                    break;
                default:
                    long? reference = message.SelectToken(MessageIdReference)?.Value<long>();
                    if (reference.HasValue && waiters.TryGetValue(reference.Value, out var waiter))
                        waiter.AddResponse(message);
                    break;
            }
        }

        private void OnMarketData(MarketDataResponse update)
        {
            if (update == null)
                return;
            foreach (낭낫 quote in update.Quotes ?? Array.Empty<낭낫>())
            {
                if (!IsSubscribed(quote.SymbolId))
                    continue;
                if (quote.HasBidAsk && IsSubscribed(quote.SymbolId, ValratecSubscriptionType.Quote))
                    QuoteReceived?.Invoke(quote.SymbolId, quote);
                bool first;
                lock (subscriptions)
                    first = quotedSymbols.Add(quote.SymbolId);
                StatisticsReceived?.Invoke(quote.SymbolId, quote, first);
            }
            foreach (TradeRecord trade in update.Trades ?? Array.Empty<TradeRecord>())
            {
                if (IsSubscribed(trade.SymbolId, ValratecSubscriptionType.Last))
                    TradeReceived?.Invoke(trade.SymbolId, trade);
            }
            foreach (DepthSnapshot depth in update.Depths ?? Array.Empty<DepthSnapshot>())
            {
                if (!IsSubscribed(depth.SymbolId, ValratecSubscriptionType.Level2) || depth.Levels == null)
                    continue;
                if (depth.Reset)
                    DepthSnapshotReceived?.Invoke(depth.SymbolId, depth.Levels);
                else
                    foreach (DepthLevel level in depth.Levels)
                        DepthLevelReceived?.Invoke(depth.SymbolId, level);
            }
        }

        /// <summary>Sends a request of the order-service client ValratecOrderServiceClient and collects its replies.</summary>
        internal ResponseSet<T> Request<T>(OutgoingMessage request, CancellationToken token) where T : ResponseMessage, new() => Send<T>(request, token);

        /// <summary>Sends a request whose replies end as the waiter made by <paramref name="createWaiter"/> decides.</summary>
        internal ResponseSet<T> Request<T>(OutgoingMessage request, CancellationToken token, Func<long, ValratecResponseWaiter> createWaiter) where T : ResponseMessage, new()
            => Send<T>(() => Publish(request), request.MId, request.Message, token, createWaiter: createWaiter);

        private ResponseSet<T> Send<T>(OutgoingMessage request, CancellationToken token, TimeSpan? timeout = null, bool showDuration = true) where T : ResponseMessage, new()
            => Send<T>(() => Publish(request), request.MId, request.Message, token, timeout, showDuration);

        /// <summary>
        /// Registers the waiter, runs the send, waits (60 s unless given) and turns the collected replies into
        /// <typeparamref name="T"/>; timeouts and failures come back as an error result.
        /// </summary>
        private ResponseSet<T> Send<T>(Action send, long id, string request, CancellationToken token, TimeSpan? timeout = null, bool showDuration = true, Func<long, ValratecResponseWaiter> createWaiter = null) where T : ResponseMessage, new()
        {
            try
            {
                var waiter = createWaiter?.Invoke(id) ?? new ValratecResponseWaiter(id);
                waiters[id] = waiter;
                Stopwatch duration = Stopwatch.StartNew();
                send();
                bool responded = waiter.WaitForResponse(timeout ?? TimeSpan.FromSeconds(60), token);
                waiters.TryRemove(id, out _);
                if (!responded)
                    return new ResponseSet<T>($"{request} server timeout");
                if (showDuration)
                    RoundTripTime = duration.Elapsed;
                return new ResponseSet<T>(waiter.Response.Select(item => item.ToObject<T>()).ToList());
            }
            catch (Exception ex)
            {
                return new ResponseSet<T>($"{request} can not send request {ex.GetBaseException().Message}");
            }
        }

        private void Publish(OutgoingMessage request)
        {
            string json = JsonConvert.SerializeObject(request, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
            MqttApplicationMessage message = new MqttApplicationMessageBuilder()
                .WithTopic(InTopicPrefix + settings.ClientId)
                .WithPayload(json)
                .Build();
            client.PublishAsync(message).GetAwaiter().GetResult();
        }

        private void SubscribeOutTopic()
        {
            MqttClientSubscribeOptions options = new MqttClientFactory().CreateSubscribeOptionsBuilder()
                .WithTopicFilter(OutTopicPrefix + settings.ClientId, MqttQualityOfServiceLevel.AtMostOnce)
                .Build();
            client.SubscribeAsync(options).GetAwaiter().GetResult();
        }
    }
}
