/*
 * Provides shared connection logic for a Huobi vendor. It always sets up a market-data websocket
 * manager; in trading mode it also sets up a trading websocket manager, a URL builder from the API
 * key and secret, and a Login hook. Connect registers listeners with
 * StreamConnectionManagerFactory, and Disconnect detaches handlers, unregisters the listeners and
 * disposes the managers; subscriptions, history requests and SendWssRequest dereference the
 * managers, so Connect must run first. Subscriptions are tracked both by symbol and by stream
 * name, so incoming market-data messages can be routed back to a per-symbol registry that caches
 * the latest trade, detail and quote. REST helpers wrap blocking HttpClient calls, time GET round
 * trips and copy rate-limit headers onto the response envelope.
 */
using HuobiGlobalVendor.SignGeneration;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using StreamConnectionManager;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business;
using StreamConnectionManager.Models;
using Newtonsoft.Json;
using HuobiGlobalFullVendor.API;
using TradingPlatform.BusinessLayer;

namespace 낣 {

    /// <summary>
    /// Generic over the symbol type T0, whose HuobiSymbolId builds every stream and request name;
    /// derived classes supply symbol loading and the market-data adapter, and may override Login,
    /// CreateTradingAdapter, OnTradingMessage and the Start/Stop hooks.
    /// </summary>
    internal abstract class HuobiAccountConnectionBase<T0>: 낰.낰냫 where T0 : 낣낙 {

        // Huobi heartbeat events - https://huobiapi.github.io/docs/spot/v1/en/#subscribe-market-data
        protected const string PingMessage = "ping";
        protected const string PongMessage = "pong";

        /// <summary>
        /// Shared by every SendGet call: restarted before each GET and stopped once the response
        /// headers arrive, so RestRoundTripTime reflects only the latest GET, and POSTs are never
        /// timed.
        /// </summary>
        private readonly System.Diagnostics.Stopwatch _restStopwatch;
        private readonly 낰.낰냿 _settings;

        #region https client members

        /// <summary>
        /// Built only when the settings are in trading mode and left null otherwise.
        /// </summary>
        protected readonly PrivateUrlBuilder _urlBuilder;
        protected readonly HttpClient _httpClient;
        /// <summary>
        /// Includes fields and accepts numbers written as strings or as NaN/Infinity literals; the
        /// REST paths in this class read responses with the Newtonsoft serializer below instead.
        /// </summary>
        protected readonly JsonSerializerOptions _jsonOptions;
        /// <summary>
        /// Skips null values; SendGet and SendPost use it to read the response body stream.
        /// </summary>
        protected readonly Newtonsoft.Json.JsonSerializer _jsonSerializer;

        #endregion

        #region wss client members

        protected readonly IDictionary<long, 낣난> _entriesById;
        /// <summary>
        /// Maps a full stream name, such as market.&lt;id&gt;.bbo, to the registry of the symbol it
        /// belongs to; OnMarketDataMessage looks every message up here, so messages for a stream
        /// missing from this map are dropped.
        /// </summary>
        protected readonly IDictionary<string, 낰.SymbolFeedRegistry<T0>> _subscriptionsByStream;
        /// <summary>
        /// Holds one registry per symbol, created on the first subscribe call and removed on
        /// unsubscribe once its Count reaches zero.
        /// </summary>
        protected readonly IDictionary<T0, 낰.SymbolFeedRegistry<T0>> _subscriptionsBySymbol;

        protected 낰.HuobiStreamListener? _marketDataListener;
        protected IStreamConnectionManager? _marketDataManager;
        /// <summary>
        /// Set by Disconnect and by lost or critical stream events, cleared by Connect; IsConnected
        /// returns its negation.
        /// </summary>
        private bool _isDisconnected;

        protected 낰.HuobiStreamListener? _tradingListener;
        protected IStreamConnectionManager? _tradingManager;

        private string? _lastErrorMessage;
        private bool _isAuthenticated;

        private TimeSpan _restRoundTripTime;

        #endregion

        #region ExchangeVendor abstractive methods

        internal abstract T0[] LoadSymbols(System.Threading.CancellationToken t, out string? @as);

        protected abstract StreamConnectionManager.Abstractions.IStreamConnectionAdapter? CreateMarketDataAdapter();

        #endregion

        #region IProvider implementation members

        /// <summary>
        /// True from construction until Disconnect or a lost or critical stream event; it does not
        /// query socket state itself.
        /// </summary>
        internal virtual bool IsConnected { get => !_isDisconnected; }

        /// <summary>
        /// Holds the text of the latest stream error or disconnect-with-error, in the form "[code]
        /// text".
        /// </summary>
        internal virtual string? LastErrorMessage { get => _lastErrorMessage; private set => _lastErrorMessage = value; }

        internal bool IsAuthenticated { get => _isAuthenticated; private set => _isAuthenticated = value; }

        internal TimeSpan RestRoundTripTime { get => _restRoundTripTime; private set => _restRoundTripTime = value; }

        internal string ConnectionName { get => _settings.ConnectionName; }

        internal event 낰.낰낥<T0>? OnNewL1Trade;

        internal event 낰.낰낼<T0>? OnNewL1BidAsk;

        internal event 낰.낰냥<T0>? OnNewL1; // i.e. bid/ask/ltp live stream for Huobi

        internal event Action<string, bool>? OnLog;

        #endregion

        /// <summary>
        /// Creates the maps, HTTP client and serializers and opens no connection. The trading URL
        /// builder is created only in trading mode, from the API key, the secret key and the host
        /// of the market-data websocket URI.
        /// </summary>
        public HuobiAccountConnectionBase(낰.낰냿 t)
        {
            _subscriptionsByStream = new Dictionary<string, 낰.SymbolFeedRegistry<T0>>();
            _subscriptionsBySymbol = new Dictionary<T0, 낰.SymbolFeedRegistry<T0>>();
            _entriesById = new Dictionary<long, 낣난>();

            _settings = t;

            _restStopwatch = new System.Diagnostics.Stopwatch();
            _httpClient = new HttpClient();
            _jsonOptions = new JsonSerializerOptions() {
                IncludeFields = true,
                NumberHandling = JsonNumberHandling.AllowReadingFromString | JsonNumberHandling.AllowNamedFloatingPointLiterals,
            };
            _jsonSerializer = new Newtonsoft.Json.JsonSerializer() { NullValueHandling = NullValueHandling.Ignore };

            _isDisconnected = false;

            #region https client construction

            if (_settings.IsTradingMode)
            {
                _urlBuilder = new PrivateUrlBuilder(_settings.ApiKey, _settings.SecretKey, t.MarketDataWss.Host);
            }

            #endregion
        }

        /// <summary>
        /// Registers the market-data listener and then, in trading mode, the trading listener. It
        /// returns whether the connection flag holds and, in trading mode, whether login also
        /// succeeded. Both managers use the same limits and 5-second pings; the market-data
        /// predicate allows reconnection for every key.
        /// </summary>
        internal virtual bool Connect(System.Threading.CancellationToken t, out string? @as)
        {
            @as = default;
            _isDisconnected = false;

            #region marketdata wss stream connection manager init

            // The listener name is the connection name followed by " : marketData"; the trading
            // listener below uses " : trading #" plus the API key instead.
            _marketDataListener = new 낰.HuobiStreamListener($"{_settings.ConnectionName}{" : "}{("marketData")}", _settings.MarketDataWss.AbsoluteUri);
            _marketDataListener.OnMessage += OnMarketDataMessage;

            // The adapter factory receives a string argument, which GetMarketDataAdapter ignores
            // before delegating to the abstract CreateMarketDataAdapter.
            _marketDataManager = StreamConnectionManagerFactory.RegisterListener(_marketDataListener, new StreamConnectionManagerConfig() {
                Endpoint = _settings.MarketDataWss.AbsoluteUri,
                Limits = new StreamConnectionManagerLimits(40,50,1),
                PingPeriod = TimeSpan.FromSeconds(5),
                IsReconnectionAllowedPredicate = key => true,
                StreamAdapterFactory = GetMarketDataAdapter,
            });
            // Both managers share these three handlers, which can tell them apart only by the
            // sender text they put into log lines.
            _marketDataManager.StreamConnectionDisconnected += OnStreamDisconnected;
            _marketDataManager.Error += OnStreamError;
            _marketDataManager.Log += OnStreamLog;

            #endregion

            #region trading wss stream connection manager init

            // In trading mode the result also depends on Login, and the base Login always returns
            // false, so a derived class must override it for Connect to return true here. Outside
            // trading mode, any error already captured by the stream handlers is passed out
            // through the out parameter.
            if (_settings.IsTradingMode)
            {
                _tradingListener = new 낰.HuobiStreamListener($"{_settings.ConnectionName}{" : "}{("trading #")}{_settings.ApiKey}", _settings.TradingWss.AbsoluteUri);
                _tradingListener.OnMessage += OnTradingMessage;

                // Unlike the market-data manager, this predicate refuses reconnection for every
                // key.
                _tradingManager = StreamConnectionManagerFactory.RegisterListener(_tradingListener, new StreamConnectionManagerConfig() {
                    Endpoint = _settings.TradingWss.AbsoluteUri,
                    Limits = new StreamConnectionManagerLimits(40,50,1),
                    PingPeriod = TimeSpan.FromSeconds(5),
                    IsReconnectionAllowedPredicate = key => false,
                    StreamAdapterFactory = GetTradingAdapter,
                });
                _tradingManager.StreamConnectionDisconnected += OnStreamDisconnected;
                _tradingManager.Error += OnStreamError;
                _tradingManager.Log += OnStreamLog;

                // login
                IsAuthenticated = Login(_settings.ApiKey, _settings.SecretKey, t, out @as);

                // when expectations are broken
                return IsConnected && IsAuthenticated;
            }
            else
            {
                // when no login attempt breach details
                if (LastErrorMessage != null) @as = LastErrorMessage;

                // when expectations are broken
                return IsConnected;
            }

            #endregion
        }

        /// <summary>
        /// Tears down in reverse of Connect. Each symbol registry gets its parameterless 낿 call,
        /// and both subscription maps are cleared without sending unsubscribe messages. Handlers
        /// are then detached before each listener is unregistered and each manager disposed.
        /// IsConnected turns false only at the very end.
        /// </summary>
        internal virtual void Disconnect()
        {
            #region every providers base class members cleanup

            if (_subscriptionsBySymbol != null)
            {
                foreach (var item in _subscriptionsBySymbol.Values) item?.낿();

                _subscriptionsBySymbol.Clear();
            }
            _subscriptionsByStream?.Clear();

            #endregion

            #region marketdata wss stream connection manager cleanup

            if (_marketDataListener != null)
            {
                _marketDataListener.OnMessage -= OnMarketDataMessage;

                StreamConnectionManagerFactory.UnregisterListener(_marketDataListener);
            }
            if (_marketDataManager != null)
            {
                _marketDataManager.StreamConnectionDisconnected -= OnStreamDisconnected;
                _marketDataManager.Error -= OnStreamError;
                _marketDataManager.Log -= OnStreamLog;

                _marketDataManager.Dispose();
            }

            #endregion

            #region trading wss stream connection manager cleanup

            // Trading teardown is skipped entirely outside trading mode, where Connect never
            // creates these objects.
            if (_settings.IsTradingMode)
            {
                if (_tradingListener != null)
                {
                    _tradingListener.OnMessage -= OnTradingMessage;

                    StreamConnectionManagerFactory.UnregisterListener(_tradingListener);
                }
                if (_tradingManager != null)
                {
                    _tradingManager.StreamConnectionDisconnected -= OnStreamDisconnected;
                    _tradingManager.Error -= OnStreamError;
                    _tradingManager.Log -= OnStreamLog;

                    _tradingManager.Dispose();
                }
            }

            #endregion

            _isDisconnected = true;
        }

        /// <summary>
        /// Reads the cached last quote of the symbol. A missing quote yields zeros, and success
        /// needs at least one non-zero side, so an ask of 0 with a bid of 101.5 still returns true.
        /// A symbol with no registry returns false with both prices at zero.
        /// </summary>
        internal bool TryGetBidAsk(T0 t, out double @as, out double bo)
        {
            if (_subscriptionsBySymbol.TryGetValue(t, out var fer))
            {
                @as = fer.LastQuote?.AskPrice ?? 0d;
                bo = fer.LastQuote?.BidPrice ?? 0d;

                return @as != 0d || bo != 0d;
            }

            @as = 0d;
            bo = 0d;
            return false;
        }

        /// <summary>
        /// Prefers the last trade price, then the market-detail close, then 0; a real price of zero
        /// cannot be told apart from no data and returns false.
        /// </summary>
        internal bool TryGetLastPrice(T0 t, out double @as)
        {
            if (_subscriptionsBySymbol.TryGetValue(t, out var fer))
            {
                @as = fer.LastTrade?.Price ?? fer.MarketDetail?.Close ?? 0;

                return @as != 0d;
            }

            @as = 0d;
            return false;
        }

        /// <summary>
        /// The base version returns an empty array and no error text.
        /// </summary>
        internal virtual 낣냡[] GetSymbolEntries(T0 t, System.Threading.CancellationToken @as, out string? bo)
        {
            bo = default;
            return System.Array.Empty<낣냡>();
        }

        /// <summary>
        /// Drops the HistoryType argument and forwards the call to the overload that lacks it.
        /// </summary>
        internal virtual HuobiKline[] LoadHistory(T0 t, HuobiGlobalPeriod @as, HistoryType bo, System.DateTime bp, System.DateTime bq,
            System.Threading.CancellationToken br, out string? bs)
        {
            return LoadHistory(t, @as, bp, bq, br, out bs);
        }

        /// <summary>
        /// Requests klines over the market-data websocket, with Unix-second From and To bounds. The
        /// kline suffix built below is both part of the request name and the connection key. A null
        /// payload becomes an empty array, so callers must check the error text to tell a failure
        /// from an empty range.
        /// </summary>
        internal virtual HuobiKline[] LoadHistory(T0 t, HuobiGlobalPeriod @as, DateTime bo, DateTime bp, System.Threading.CancellationToken bq, out string? br)
        {
            var str = $"{(".kline.")}{@as.GetEnumMember()}";

            var ret = SendWssRequest<HuobiKline[]>(new 낣낾() {
                Request = $"{("market.")}{t.HuobiSymbolId}{("history")}{str}",
                From = bo.ToUnixSeconds(),
                To = bp.ToUnixSeconds(),
            }, bq, new StreamConnectionKey(str));

            br = ret.ErrorMessage;

            return ret.Data ?? System.Array.Empty<HuobiKline>();
        }

        /// <summary>
        /// The base login does nothing and reports failure with no error text.
        /// </summary>
        protected virtual bool Login(string? t, string? @as, System.Threading.CancellationToken bo, out string? bp)
        {
            bp = null;
            return false;
        }

        /// <summary>
        /// The Subscribe/Unsubscribe pairs differ only in the 낰냅 value and the unsubscribe flag,
        /// and all of them go through the market-data manager and listener.
        /// </summary>
        internal void SubscribeQuotes(T0 t) => UpdateSubscription(t, 낰.낰냅.냐냃);

        internal void UnsubscribeQuotes(T0 t) => UpdateSubscription(t, 낰.낰냅.냐냃, true);

        internal void SubscribeTrades(T0 t) => UpdateSubscription(t, 낰.낰냅.냐냒);

        internal void UnsubscribeTrades(T0 t) => UpdateSubscription(t, 낰.낰냅.냐냒, true);

        /// <summary>
        /// The base TryGetStreamMetadata has no case for this value, so unless a derived class maps
        /// it, nothing is sent and only an empty registry may be created for the symbol.
        /// </summary>
        internal void SubscribeLevel2(T0 t) => UpdateSubscription(t, 낰.낰냅.냐넇);

        internal void UnsubscribeLevel2(T0 t) => UpdateSubscription(t, 낰.낰냅.냐넇, true);

        /// <summary>
        /// Uses the market-data manager and listener with null-forgiving access, so Connect must
        /// have run first.
        /// </summary>
        protected void UpdateSubscription(T0 t, 낰.낰냅 @as, bool bo = false, bool bp = true)
        {
            UpdateSubscription(t, @as, _marketDataManager!, _marketDataListener!, bo, bp);
        }

        /// <summary>
        /// Maps the value used by SubscribeQuotes to market.&lt;id&gt;.bbo, the value used by
        /// SubscribeTrades to market.&lt;id&gt;.trade.detail, and 냐냾 to market.&lt;id&gt;.detail.
        /// Any other value yields false and no metadata.
        /// </summary>
        protected virtual bool TryGetStreamMetadata(T0 t, 낰.낰냅 @as, out StreamMetadata? bo)
        {
            switch (@as)
            {
                case 낰.낰냅.냐냃: bo = new StreamMetadata() { Name = $"{("market.")}{ t.HuobiSymbolId}{(".bbo")}", Topic = (".bbo") }; break;
                case 낰.낰냅.냐냒: bo = new StreamMetadata() { Name = $"{("market.")}{ t.HuobiSymbolId}{(".trade.detail")}", Topic = (".trade") }; break;
                case 낰.낰냅.냐냾: bo = new StreamMetadata() { Name = $"{("market.")}{ t.HuobiSymbolId}{(".detail")}", Topic = (".detail") }; break;
                default: bo = null; break;
            }

            return bo != null;
        }

        /// <summary>
        /// Keeps the registry, the stream map and the server subscription in step, and ties the 냐냾
        /// stream to the other kinds by cascading the same action to it at the end.
        /// </summary>
        protected void UpdateSubscription(T0 t, 낰.낰냅 @as, IStreamConnectionManager bo, IStreamListener bp, bool bq = false, bool br = true)
        {
            // A null symbol is ignored here, because the dictionary lookup below would throw on a
            // null key.
            if (t == null) return;

            // The registry is created even for an unsubscribe call or a kind without a stream
            // mapping, so it can remain in the map with no entries.
            if (!_subscriptionsBySymbol.TryGetValue(t, out var fer)) _subscriptionsBySymbol[t] = fer = new 낰.SymbolFeedRegistry<T0>(t);

            // Decides whether the same action is repeated for the 냐냾 kind after this one.
            var nowDraftUnsubscribeOnlyDetail = false;

            if (bq)
            {
                // Unsubscribing a kind for which the registry's 낿 check is false does nothing.
                if (!fer.낿(@as)) return;

                fer.낒(@as);

                // Cascades when exactly one entry remains and the 냐냾 check is true; the recursive
                // call then unsubscribes 냐냾, which can bring Count to zero and remove the
                // registry.
                nowDraftUnsubscribeOnlyDetail = fer.Count == 1 && fer.낿(낰.낰냅.냐냾);

                // The stream and symbol maps are updated only for kinds that map to a stream name.
                if (TryGetStreamMetadata(t, @as, out var stream))
                {
                    bo.Unsubscribe(bp, new StreamMetadata[] { stream! });
                    _subscriptionsByStream.Remove(stream!.Name);

                    if (fer.Count == 0) _subscriptionsBySymbol.Remove(t);
                }
            }
            else
            {
                // Subscribing a kind whose 낿 check is already true does nothing, which prevents a
                // second server subscription for the same stream.
                if (fer.낿(@as)) return;

                if (TryGetStreamMetadata(t, @as, out var stream))
                {
                    fer.낿(@as, stream!.Name, stream);

                    // Evaluated after the new kind is recorded; when the 냐냾 check is false, the
                    // recursive call below subscribes the detail stream too.
                    nowDraftUnsubscribeOnlyDetail = !fer.낿(낰.낰냅.냐냾);

                    // The stream is mapped before Subscribe, so messages that arrive right after
                    // subscribing can already be routed instead of dropped.
                    _subscriptionsByStream[stream!.Name] = fer;

                    bo.Subscribe(bp, new StreamMetadata[] { stream });
                }
            }

            // The final flag lets a caller suppress the cascade, and the recursive call passes on
            // the same unsubscribe flag.
            if (br && nowDraftUnsubscribeOnlyDetail)
            {
                UpdateSubscription(t, 낰.낰냅.냐냾, bo, bp, bq, true);
            }
        }

        /// <summary>
        /// Empty hooks that derived classes may override.
        /// </summary>
        internal virtual void Start(CancellationToken t)
        {
        }

        internal virtual void Stop(CancellationToken t)
        {
        }

        /// <summary>
        /// Log with only the text sends false as the flag to OnLog subscribers.
        /// </summary>
        protected void Log(string t, bool @as = false) => OnLog?.Invoke(t, @as);

        /// <summary>
        /// Empty or null log text is dropped; anything else is prefixed with the sender in brackets
        /// and is never flagged.
        /// </summary>
        protected void OnStreamLog(object t, StreamConnectionEventArgs @as)
        {
            if (string.IsNullOrEmpty(@as.Text)) return;

            OnLog?.Invoke($"[{t}]: {@as.Text}", false);
        }

        /// <summary>
        /// A null error is logged as a restoration notice. Otherwise the text is built as "[code]
        /// text", so code 5 with text "timeout" gives "[5] timeout"; it is stored in
        /// LastErrorMessage and logged with the error's critical flag. Only a critical error marks
        /// the connection as disconnected.
        /// </summary>
        protected void OnStreamError(object t, StreamConnectionEventArgs @as)
        {
            if (@as.Error == null)
                OnLog?.Invoke($"({t}) Connection restored.", true);
            else
            {
                var str = new StringBuilder();
                if (@as.Error.Code != null) str.Append('[').Append(@as.Error.Code).Append(']').Append(' ');
                if (!string.IsNullOrEmpty(@as.Error.Text)) str.Append(@as.Error.Text);

                LastErrorMessage = str.ToString();
                OnLog?.Invoke(LastErrorMessage, @as.Error.IsCritical);

                if (@as.Error.IsCritical)
                    _isDisconnected = true;
            }
        }

        /// <summary>
        /// Works like OnStreamError, except that a disconnect with no error is logged as lost and
        /// always marks the connection as disconnected.
        /// </summary>
        protected void OnStreamDisconnected(object t, StreamConnectionEventArgs @as)
        {
            if (@as.Error == null)
            {
                OnLog?.Invoke($"({t}) Connection lost.", true);

                _isDisconnected = true;
            }
            else
            {
                var str = new StringBuilder();
                if (@as.Error.Code != null) str.Append('[').Append(@as.Error.Code).Append(']').Append(' ');
                if (!string.IsNullOrEmpty(@as.Error.Text)) str.Append(@as.Error.Text);

                LastErrorMessage = str.ToString();
                OnLog?.Invoke(LastErrorMessage, @as.Error.IsCritical);

                if (@as.Error.IsCritical)
                    _isDisconnected = true;
            }
        }

        /// <summary>
        /// Every string payload is logged before routing, even when its stream name has no entry in
        /// the stream map and the message is then dropped.
        /// </summary>
        private void OnMarketDataMessage(StreamMetadata t, object @as)
        {
            if (@as is string bo) Log(bo);

            if (!_subscriptionsByStream.TryGetValue(t.Name, out var fer)) return;

            ProcessMarketDataMessage(fer, t, @as);
        }

        /// <summary>
        /// Routes by payload type. The first trade or quote of a symbol goes out through OnNewL1
        /// with the other slots left at default, and later ones through OnNewL1Trade or
        /// OnNewL1BidAsk; every detail goes through OnNewL1. The cache is updated after each event,
        /// so a handler calling TryGetLastPrice sees the previous value. A first batch of three
        /// trades raises OnNewL1 once and then OnNewL1Trade twice.
        /// </summary>
        protected virtual void ProcessMarketDataMessage(낰.SymbolFeedRegistry<T0> t, StreamMetadata @as, object bo)
        {
            switch (bo)
            {
                case 낰.HuobiTradeTick[] trades: foreach (var item in trades) { if (t.LastTrade == null) OnNewL1?.Invoke(t.Symbol, default, item, default); else OnNewL1Trade?.Invoke(t.Symbol, item); t.LastTrade = item; } break;
                case 낣낿 detail: OnNewL1?.Invoke(t.Symbol, default,default, detail); t.MarketDetail = detail; break;
                case HuobiQuoteBase quote: if (t.LastQuote == null) OnNewL1?.Invoke(t.Symbol, quote, default, default); else OnNewL1BidAsk?.Invoke(t.Symbol, quote); t.LastQuote = quote; break;
            }
        }

        /// <summary>
        /// The base version ignores trading-stream messages.
        /// </summary>
        protected virtual void OnTradingMessage(StreamMetadata t, object @as)
        {
        }

        /// <summary>
        /// Performs a blocking GET and deserializes the response envelope from the body stream with
        /// Newtonsoft, without reading rate-limit headers. Any exception is logged and returned as
        /// an envelope whose 냜냖 member holds the exception message. When cancellation was
        /// requested, an empty envelope is returned without logging, so callers see neither data
        /// nor error.
        /// </summary>
        protected 낣넑<TResult> SendGet<TResult>(string t, System.Threading.CancellationToken @as)
        {
            try
            {
                _restStopwatch.Restart();
                var retMsg = _httpClient.GetAsync(t, HttpCompletionOption.ResponseHeadersRead, @as)?.Result;
                _restStopwatch.Stop();

                RestRoundTripTime = _restStopwatch.Elapsed;

                using var stream = retMsg!.Content.ReadAsStreamAsync().Result;
                using var str = new StreamReader(stream);
                using var jri = new JsonTextReader(str);

                return _jsonSerializer.Deserialize<낣넑<TResult>>(jri)!; // Huobi does not append any error for anything so...
            }
            catch (System.Exception e)
            {
                if (@as.IsCancellationRequested) return new 낣넑<TResult>();

                Core.Instance.Loggers.Log(e, null, LoggingLevel.Trading, ("tht::"));
                return new 낣넑<TResult>() { 냜냖 = e.Message };
            }
        }

        /// <summary>
        /// Unwraps SendGet. The error text is "[code]: message" when both exist, for example
        /// "[invalid-parameter]: bad symbol", the message alone when there is no code, and null
        /// when the message is empty even if a code is set. Missing data becomes default(TResult).
        /// </summary>
        protected TResult Get<TResult>(string t, System.Threading.CancellationToken @as, out string? bo)
        {
            var fer = SendGet<TResult>(t, @as);

            bo = null;
            if (!string.IsNullOrEmpty(fer.ErrorMessage))
            {
                if (!string.IsNullOrEmpty(fer.ErrorCode))
                    bo = $"{("[")}{ fer.ErrorCode}{("]: ")}{ fer.ErrorMessage}";
                else
                    bo = fer.ErrorMessage;
            }

            return fer.Data ?? (default)!;
        }

        /// <summary>
        /// Unwraps the result the same way Get does, but the POST goes through ExecuteWithRetry and
        /// sends the serialized body.
        /// </summary>
        protected TResult Post<TResult>(string? t, object @as, System.Threading.CancellationToken bo, out string? bp)
        {
            var fer = ExecuteWithRetry<TResult>(() => SendPost<TResult>(t!, @as, bo)!, bo);

            bp = null;
            if (!string.IsNullOrEmpty(fer.ErrorMessage))
            {
                if (!string.IsNullOrEmpty(fer.ErrorCode))
                    bp = $"{("[")}{ fer.ErrorCode}{("]: ")}{ fer.ErrorMessage}";
                else
                    bp = fer.ErrorMessage;
            }

            return fer.Data ?? default!;
        }

        /// <summary>
        /// Variant without a body: SendPost then posts an empty string as JSON content.
        /// </summary>
        protected TResult Post<TResult>(string t, CancellationToken @as, out string? bo)
        {
            var fer = ExecuteWithRetry<TResult>(() => SendPost<TResult>(t, default!, @as)!, @as);

            bo = null;
            if (!string.IsNullOrEmpty(fer.ErrorMessage))
            {
                if (!string.IsNullOrEmpty(fer.ErrorCode))
                    bo = $"{("[")}{ fer.ErrorCode}{("]: ")}{ fer.ErrorMessage}";
                else
                    bo = fer.ErrorMessage;
            }

            return fer.Data ?? (default)!;
        }

        /// <summary>
        /// Returns the raw envelope after ExecuteWithRetry, so callers can read the rate-limit
        /// fields themselves.
        /// </summary>
        protected 낣넑<TResult> Post<TResult>(string t, object @as, System.Threading.CancellationToken bo)
        {
            return ExecuteWithRetry<TResult>(() => SendPost<TResult>(t, @as, bo), bo);
        }

        /// <summary>
        /// Serializes the body with null values left out, posts it as UTF-8 JSON and blocks until
        /// the reply arrives.
        /// </summary>
        protected 낣넑<TResult> SendPost<TResult>(string t, object @as, System.Threading.CancellationToken bo)
        {
            try
            {
                var json = @as != null ? JsonConvert.SerializeObject(@as, new JsonSerializerSettings() { NullValueHandling = NullValueHandling.Ignore }) : string.Empty;

                var retMsg = _httpClient.PostAsync(t, new StringContent(json, Encoding.UTF8, ("application/json")), bo)?.Result;

                int? maxLimit = default;
                int? available = default;
                long? timeInMs = default;

                // Rate-limit values are taken only when all three headers are present, each from
                // its first value and only if it parses. For example, limit 100 and remaining 99
                // set MaxLimit to 100 and Available to 99. The time header is read as Unix
                // milliseconds and stored as a UTC TimeReset.
                if (retMsg!.Headers.TryGetValues(("x-ratelimit-limit"), out var values1) &&
                    retMsg.Headers.TryGetValues(("x-ratelimit-remaining"), out var values2) &&
                    retMsg.Headers.TryGetValues(("x-ratelimit-time"), out var values3))
                {
                    var inMemory1 = values1.ToList();
                    if (inMemory1.Count > 0 && int.TryParse(inMemory1[0], out var limit)) maxLimit = limit;

                    var inMemory2 = values2.ToList();
                    if (inMemory2.Count > 0 && int.TryParse(inMemory2[0], out var remaining)) available = remaining;

                    var inMemory3 = values3.ToList();
                    if (inMemory3.Count > 0 && long.TryParse(inMemory3[0], out var time)) timeInMs = time;
                }

                using var stream = retMsg.Content.ReadAsStreamAsync().Result;
                using var str = new StreamReader(stream);
                using var jri = new JsonTextReader(str);

                var fer = _jsonSerializer.Deserialize<낣넑<TResult>>(jri)!;

                if (maxLimit.HasValue)
                    fer.MaxLimit = maxLimit.Value;

                if (available.HasValue)
                    fer.Available = available.Value;

                if (timeInMs.HasValue)
                    fer.TimeReset = DateTimeOffset.FromUnixTimeMilliseconds(timeInMs.Value).UtcDateTime;

                return fer;
            }
            catch (System.Exception e)
            {
                // Cancellation returns an empty envelope without logging; other failures are
                // logged at trading level and carry the full nested exception message.
                if (bo.IsCancellationRequested) return new 낣넑<TResult>();

                Core.Instance.Loggers.Log(e, null, LoggingLevel.Trading, ("tht::"));
                return new 낣넑<TResult>() { 냜냖 = e.GetFullMessageRecursive() };
            }
        }

        /// <summary>
        /// Adapts the untyped reply of the manager. A typed 낣낻 is returned as is, a 낣너 is wrapped
        /// by the 낣낻 constructor that takes it, and anything else, null included, gives an empty
        /// 낣낻.
        /// </summary>
        protected 낣낻<TResult> SendWssRequest<TResult>(HuobiWssRequest t, System.Threading.CancellationToken @as, IStreamConnectionManager bo, StreamConnectionKey bp)
        {
            var ret = bo.SendRequest(bp, t, @as);

            return ret is 낣낻<TResult> fer
                ? fer
                : (ret is 낣너 error ? new 낣낻<TResult>(error) : new 낣낻<TResult>());
        }

        /// <summary>
        /// Always sends through the market-data manager, so Connect must have run first.
        /// </summary>
        protected 낣낻<TResult> SendWssRequest<TResult>(HuobiWssRequest t, System.Threading.CancellationToken @as, StreamConnectionKey bo)
        {
            return SendWssRequest<TResult>(t, @as, _marketDataManager!, bo);
        }

        /// <summary>
        /// Invokes the request once. When ErrorCode equals "success" and TimeReset is set, it
        /// sleeps in 100 ms steps until the platform UTC clock passes TimeReset or cancellation is
        /// requested, then recurses with the same request. Any other ErrorCode, or no reset time,
        /// returns the first result unchanged.
        /// </summary>
        protected 낣넑<TResult> ExecuteWithRetry<TResult>(Func<낣넑<TResult>> t, System.Threading.CancellationToken @as)
        {
            var fer = t?.Invoke();

            if (fer!.ErrorCode == ("success"))
            {
                if (fer.TimeReset != default)
                {
                    while (!@as.IsCancellationRequested && Core.Instance.TimeUtils.DateTimeUtcNow <= fer.TimeReset)
                    {
                        Thread.Sleep(100);
                    }

                    fer = ExecuteWithRetry<TResult>(t!, @as);
                }
            }

            return fer;
        }

        /// <summary>
        /// Resolves a stream name back to its metadata and kind through the owning symbol registry,
        /// and succeeds only when all three lookups succeed. For an unknown name it returns false
        /// with null metadata and the kind left at the value SubscribeQuotes uses.
        /// </summary>
        public bool TryGetStream(string t, out StreamMetadata? @as, out 낰.낰냅 bo)
        {
            @as = default;
            bo = 낰.낰냅.냐냃;

            if (!_subscriptionsByStream.TryGetValue(t, out var fer))
                return false;

            if (!fer.낿(t, out @as))
                return false;

            if (!fer.낿(t, out bo))
                return false;

            return true;
        }

        /// <summary>
        /// The base version has no trading adapter; trading connections need to override it.
        /// </summary>
        protected virtual StreamConnectionManager.Abstractions.IStreamConnectionAdapter? CreateTradingAdapter()
        {
            return null;
        }

        /// <summary>
        /// The string argument from the factory is ignored here.
        /// </summary>
        private IStreamConnectionAdapter? GetMarketDataAdapter(string t) => CreateMarketDataAdapter();

        private IStreamConnectionAdapter? GetTradingAdapter(string t) => CreateTradingAdapter();
    }
}
