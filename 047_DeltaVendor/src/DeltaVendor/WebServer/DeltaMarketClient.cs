/*
 * Wraps one exchange connection: REST reads over a shared HttpClient, plus streaming subscriptions
 * through a stream connection manager. REST methods build a DeltaPublicRequestBuilder and pass it
 * to SendGetRequest, which uses ExecuteRequest to turn the reply into a DeltaResponse with the
 * shared jsonOptions. Paged endpoints go through LoadAllPages, and candles use their own
 * time-window loop. Connect registers the stream listener and hooks the handlers. Every
 * Subscribe/Unsubscribe call goes through UpdateSubscription, which keeps two dictionaries that
 * OnStreamMessage uses to route incoming objects to typed events. REST failures come back as
 * FormattedError text in out parameters, and Disconnect clears both dictionaries and unhooks the
 * handlers.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading;
using DeltaVendor.API.JsonConverters;
using DeltaVendor.API.RequestBuilders;
using StreamConnectionManager.Abstractions;
using TradingPlatform.BusinessLayer;
using 냎;

namespace DeltaVendor.WebServer
{
    internal class DeltaMarketClient
    {
        /// <summary>
        /// Raised from OnStreamMessage with the routed DeltaSymbol's Symbol as the first argument;
        /// the same holds for the other events below.
        /// </summary>
        internal event 냶.DeltaTradeHandler TradeReceived;

        internal event 냶.DeltaQuoteHandler QuoteReceived;

        internal event 냶.DeltaMarkPriceHandler MarkPriceReceived;

        internal event 냶.DeltaSpotPriceHandler SpotPriceReceived;

        /// <summary>
        /// The ticker event also carries a flag that is true when the symbol had no LastTicker
        /// before this message.
        /// </summary>
        internal event 냶.DeltaTickerHandler TickerReceived;

        /// <summary>
        /// Snapshot and update events share one handler type; OnStreamMessage picks between them by
        /// the message's IsSnapshot flag.
        /// </summary>
        internal event 냶.DeltaOrderBookHandler OrderBookSnapshotReceived;

        internal event 냶.DeltaOrderBookHandler OrderBookUpdateReceived;

        private readonly 냶.IDeltaConnectionEndpoints settings;

        private readonly HttpClient httpClient;

        /// <summary>
        /// One DeltaSymbol per symbol, holding all of its channels; UpdateSubscription removes the
        /// entry once it has neither a main nor an inner subscription left.
        /// </summary>
        private readonly IDictionary<냶.IDeltaSymbol, 냶.DeltaSymbol> subscriptionsBySymbol;

        /// <summary>
        /// Keyed by the stream name built in UpdateSubscription, so several names can point to the
        /// same DeltaSymbol; OnStreamMessage drops messages whose name is not in this map.
        /// </summary>
        private readonly IDictionary<string, 냶.DeltaSymbol> subscriptionsByStream;

        private readonly global::DeltaVendor.API.DeltaStreamListener streamListener;

        /// <summary>
        /// Assigned only in Connect, so PingTime and UpdateSubscription need Connect to have run
        /// first.
        /// </summary>
        private IStreamConnectionManager streamConnectionManager;

        /// <summary>
        /// Shared by REST deserialization in ExecuteRequest and by every stream adapter made in
        /// CreateStreamAdapter.
        /// </summary>
        protected readonly JsonSerializerOptions jsonOptions;

        private bool isConnected;

        private TimeSpan? roundTripTime;

        private string lastErrorMessage;

        internal string ConnectionName
        {
            get
            {
                return this.settings.ConnectionName;
            }
        }

        public bool IsConnected
        {
            get
            {
                return this.isConnected;
            }
            protected set
            {
                this.isConnected = value;
            }
        }

        /// <summary>
        /// Read straight from the stream manager, so it is only valid after Connect has assigned
        /// it.
        /// </summary>
        public virtual TimeSpan? PingTime
        {
            get
            {
                return this.streamConnectionManager.Ping;
            }
        }

        /// <summary>
        /// Updated by ExecuteRequest on each call that measures round trips; GetProducts turns this
        /// off for its page requests.
        /// </summary>
        public TimeSpan? RoundTripTime
        {
            get
            {
                return this.roundTripTime;
            }
            protected set
            {
                this.roundTripTime = value;
            }
        }

        /// <summary>
        /// Cleared at the start of Connect and set by 낿; Connect uses it to decide whether it
        /// succeeded.
        /// </summary>
        internal string LastErrorMessage
        {
            get
            {
                return this.lastErrorMessage;
            }
            private set
            {
                this.lastErrorMessage = value;
            }
        }

        public DeltaMarketClient(냶.IDeltaConnectionEndpoints connectionSettings)
        {
            this.settings = connectionSettings;
            // One HttpClient serves every REST call for the life of this instance, and its default
            // header is added only here, once.
            this.httpClient = new HttpClient();
            this.httpClient.DefaultRequestHeaders.Add(a.x.낒났(), a.x.낒낡());
            this.subscriptionsBySymbol = new Dictionary<냶.IDeltaSymbol, 냶.DeltaSymbol>();
            this.subscriptionsByStream = new Dictionary<string, 냶.DeltaSymbol>();
            // The listener's name is the connection name plus a fixed suffix, and it is bound to
            // the WebSocket endpoint from settings.
            this.streamListener = new global::DeltaVendor.API.DeltaStreamListener(this.settings.ConnectionName + a.x.낒낲(), this.settings.Ws);
            this.jsonOptions = new JsonSerializerOptions();
            // IncludeFields lets public fields of response types bind, not just properties.
            this.jsonOptions.IncludeFields = true;
            // Quoted numbers are accepted on read, so a JSON value like "123.5" fills a double,
            // and named literals such as "NaN" are allowed.
            this.jsonOptions.NumberHandling = JsonNumberHandling.AllowReadingFromString | JsonNumberHandling.WriteAsString | JsonNumberHandling.AllowNamedFloatingPointLiterals;
            this.jsonOptions.DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull;

            // Custom converters handle nullable doubles, longs and dates, booleans and identifiers
            // in the vendor's formats.
            this.jsonOptions.Converters.AddRange(new JsonConverter[] {
                        new NullableDoubleJsonConverter(),
                        new NullableLongJsonConverter(),
                        new DeltaIdentifierJsonConverter(),
                        new BoolJsonConverter(),
                        new NullableDateTimeJsonConverter()});
        }

        /// <summary>
        /// The cancellation token is not used here; success depends only on whether
        /// LastErrorMessage is still empty after registration and handler hookup.
        /// </summary>
        internal virtual bool Connect(CancellationToken cancellationToken, out string error)
        {
            this.LastErrorMessage = null;
            // Registration uses a 30-second ping period, always allows reconnection, and makes
            // adapters through CreateStreamAdapter.
            this.streamConnectionManager = StreamConnectionManager.StreamConnectionManagerFactory.RegisterListener(this.streamListener, new StreamConnectionManager.Models.StreamConnectionManagerConfig()
            {
                Endpoint = this.settings.Ws,
                Limits = new StreamConnectionManager.Models.StreamConnectionManagerLimits(10, 100, 200),
                PingPeriod = TimeSpan.FromSeconds(30),
                IsReconnectionAllowedPredicate = (key) => true,
                StreamAdapterFactory = this.CreateStreamAdapter
            });
            // The message handler is added to the listener, while the error, log and disconnect
            // handlers go on the manager; Disconnect removes these same four.
            this.streamListener.OnMessageEvent += this.OnStreamMessage;
            this.streamConnectionManager.Error += this.OnStreamError;
            this.streamConnectionManager.Log += this.OnStreamLog;
            this.streamConnectionManager.StreamConnectionDisconnected += this.OnStreamDisconnected;
            // A message set by 낿 during the steps above makes this false, and that message is
            // returned through error.
            this.IsConnected = string.IsNullOrEmpty(this.LastErrorMessage);
            error = this.LastErrorMessage;
            return this.IsConnected;
        }

        /// <summary>
        /// Marks the client disconnected first, then empties the routing maps so any late message
        /// is dropped in OnStreamMessage, and only then unhooks and unregisters the listener.
        /// streamConnectionManager keeps its reference, but Connect replaces it.
        /// </summary>
        internal virtual void Disconnect()
        {
            this.IsConnected = false;
            IDictionary<string, 냶.DeltaSymbol> accessor = this.subscriptionsByStream;

            if (accessor != null)
            {
                accessor.Clear();
            }
            if (this.subscriptionsBySymbol != null)
            {
                foreach (냶.DeltaSymbol item in this.subscriptionsBySymbol.Values)
                {
                    // Each DeltaSymbol clears its own subscriptions before the map that holds them
                    // is emptied.
                    item.ClearSubscriptions();
                }
                this.subscriptionsBySymbol.Clear();
            }
            if (this.streamConnectionManager != null)
            {
                this.streamConnectionManager.Error -= this.OnStreamError;
                this.streamConnectionManager.Log -= this.OnStreamLog;
                this.streamConnectionManager.StreamConnectionDisconnected -= this.OnStreamDisconnected;
            }
            if (this.streamListener != null)
            {
                this.streamListener.OnMessageEvent -= this.OnStreamMessage;
                // Unregistering comes after the handlers are removed, so no callback reaches this
                // instance during teardown.
                StreamConnectionManager.StreamConnectionManagerFactory.UnregisterListener(this.streamListener);
            }
        }

        /// <summary>
        /// Loads products in pages of 5000 through LoadAllPages; the cursor parameter is added only
        /// from the second page on, and round-trip timing is skipped for these requests.
        /// </summary>
        internal global::DeltaVendor.API.Products.ProductInfo[] GetProducts(CancellationToken cancellationToken, out string error)
        {
            int pageSize = 5000;
            return this.LoadAllPages<global::DeltaVendor.API.Products.ProductInfo>(after =>
            {
                using (DeltaPublicRequestBuilder request = new DeltaPublicRequestBuilder(this.settings.Rest, a.x.낒낮()).AddParameter(a.x.낭낿(), (long)pageSize))
                {
                    if (after != null)
                    {
                        request.AddParameter(a.x.낭낒(), after);
                    }
                    return this.SendGetRequest<global::DeltaVendor.API.Products.ProductInfo[]>(request, cancellationToken, false);
                }
            }, cancellationToken, out error, null);
        }

        /// <summary>
        /// Single request; a missing result becomes an empty array, while error still carries any
        /// FormattedError text.
        /// </summary>
        internal 냶.DeltaAsset[] GetAssets(CancellationToken cancellationToken, out string error)
        {
            using (DeltaPublicRequestBuilder request = new DeltaPublicRequestBuilder(this.settings.Rest, a.x.낒낕()))
            {
                DeltaResponse<냶.DeltaAsset[]> response = this.SendGetRequest<냶.DeltaAsset[]>(request, cancellationToken);
                error = response.FormattedError;
                return response.Result ?? Array.Empty<냶.DeltaAsset>();
            }
        }

        /// <summary>
        /// With null contractTypes no filter is sent; otherwise the enum member strings are joined
        /// by commas, so two types give "first,second".
        /// </summary>
        internal global::DeltaVendor.Common.Ticker[] GetTickers(DeltaContractType[] contractTypes, CancellationToken cancellationToken, out string error)
        {
            using (DeltaPublicRequestBuilder request = new DeltaPublicRequestBuilder(this.settings.Rest, a.x.낒낢()))
            {
                if (contractTypes != null)
                {
                    request.AddParameter(a.x.낒낶(), string.Join(',', from x in contractTypes
                                              select x.GetEnumMember()));
                }
                DeltaResponse<global::DeltaVendor.Common.Ticker[]> response = this.SendGetRequest<global::DeltaVendor.Common.Ticker[]>(request, cancellationToken);
                error = response.FormattedError;
                return response.Result ?? Array.Empty<global::DeltaVendor.Common.Ticker>();
            }
        }

        /// <summary>
        /// Same endpoint and parameter as GetTickers, but fixed to perpetual futures.
        /// </summary>
        internal global::DeltaVendor.Common.Ticker[] GetContractTickers(CancellationToken cancellationToken, out string error)
        {
            using (DeltaPublicRequestBuilder request = new DeltaPublicRequestBuilder(this.settings.Rest, a.x.낒낢()).AddParameter(a.x.낒낶(), DeltaContractType.PerpetualFutures.GetEnumMember()))
            {
                DeltaResponse<global::DeltaVendor.Common.Ticker[]> response = this.SendGetRequest<global::DeltaVendor.Common.Ticker[]>(request, cancellationToken);
                error = response.FormattedError;
                return response.Result ?? Array.Empty<global::DeltaVendor.Common.Ticker>();
            }
        }

        /// <summary>
        /// Requests bars in a loop, each covering the window from the current start to `to`, and
        /// ends on cancellation, failure, an empty page or a short page. error holds the
        /// FormattedError of the last request.
        /// </summary>
        internal global::DeltaVendor.Common.OhlcBar[] GetCandles(냶.IDeltaSymbol symbol, 냶.DeltaResolution resolution, 냶.DeltaCandleSource priceType, DateTime from, DateTime to, CancellationToken cancellationToken, out string error)
        {
            error = null;
            DateTime dateTime = from;
            DateTime dateTime1 = to;
            List<global::DeltaVendor.Common.OhlcBar> candles = new List<global::DeltaVendor.Common.OhlcBar>();
            int limit = 2000;
            while (!cancellationToken.IsCancellationRequested)
            {
                string str;
                // Mark, Funding and OpenInterest sources put a fixed prefix before the symbol
                // name; Mark uses the same prefix as mark-price stream names. Trades and any other
                // value use the plain name.
                switch (priceType)
                {
                    case 냶.DeltaCandleSource.Mark:
                        {
                            str = string.Concat(a.x.낒낾(), symbol.SymbolName);
                            break;
                        }
                    case 냶.DeltaCandleSource.Funding:
                        {
                            str = string.Concat(a.x.낒낓(), symbol.SymbolName);
                            break;
                        }
                    case 냶.DeltaCandleSource.OpenInterest:
                        {
                            str = string.Concat(a.x.낒낻(), symbol.SymbolName);
                            break;
                        }
                    case 냶.DeltaCandleSource.Trades:
                    default:
                        {
                            str = symbol.SymbolName;
                            break;
                        }
                }
                // Both window bounds are sent as Unix seconds.
                using (DeltaPublicRequestBuilder request = new DeltaPublicRequestBuilder(this.settings.Rest, a.x.낒냐()).AddParameter(a.x.낒냝(), resolution.GetEnumMember()).AddParameter(a.x.낒냜(), str).AddParameter(a.x.낒냻(), dateTime.ToUnixSeconds()).AddParameter(a.x.낒냁(), dateTime1.ToUnixSeconds()))
                {
                    DeltaResponse<global::DeltaVendor.Common.OhlcBar[]> result = this.SendGetRequest<global::DeltaVendor.Common.OhlcBar[]>(request, cancellationToken);
                    error = result.FormattedError;
                    // Any bars gathered by earlier pages are kept when a later page fails or is
                    // empty.
                    if (!result.IsSuccess || result.Result.Length == 0)
                    {
                        break;
                    }
                    candles.AddRange(result.Result);
                    // A page shorter than the 2000 limit is taken as the last one; for example,
                    // 1500 bars end the loop after they are added.
                    if (result.Result.Length < limit)
                    {
                        break;
                    }
                    // The next request starts at the Time of this page's first bar, and the loop
                    // stops once that start reaches or passes `to`.
                    dateTime = result.Result[0].Time;
                    if (dateTime >= dateTime1)
                    {
                        break;
                    }
                }
            }
            if (candles.Count > 0)
            {
                // Pages are joined in the order they arrive, so this sort puts all bars in
                // ascending Time order before they are returned.
                candles.Sort((left, right) => left.Time.CompareTo(right.Time));
            }
            return candles.ToArray();
        }

        /// <summary>
        /// The symbol name is added as a path segment after the trades route, not as a query
        /// parameter.
        /// </summary>
        internal global::DeltaVendor.Common.Trade[] GetTrades(냶.IDeltaSymbol symbol, CancellationToken cancellationToken, out string error)
        {
            using (DeltaPublicRequestBuilder request = new DeltaPublicRequestBuilder(this.settings.Rest, new[] {
                            a.x.낒냱(), symbol.SymbolName}))
            {
                DeltaResponse<global::DeltaVendor.Common.Trade[]> response = this.SendGetRequest<global::DeltaVendor.Common.Trade[]>(request, cancellationToken);
                error = response.FormattedError;
                return response.Result ?? Array.Empty<global::DeltaVendor.Common.Trade>();
            }
        }

        /// <summary>
        /// Each Subscribe/Unsubscribe pair below passes the same channel constant to
        /// UpdateSubscription and differs only in the subscribe flag.
        /// </summary>
        internal void SubscribeTicker(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒냠(), true);
        }

        internal void UnsubscribeTicker(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒냠(), false);
        }

        internal void SubscribeTrades(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒낔(), true);
        }

        internal void UnsubscribeTrades(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒낔(), false);
        }

        internal void SubscribeOrderBook(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒냩(), true);
        }

        internal void UnsubscribeOrderBook(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒냩(), false);
        }

        internal void SubscribeQuotes(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒냗(), true);
        }

        internal void UnsubscribeQuotes(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒냗(), false);
        }

        internal void SubscribeMarkPrice(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒냿(), true);
        }

        internal void UnsubscribeMarkPrice(냶.IDeltaSymbol symbol)
        {
            this.UpdateSubscription(symbol, a.x.낒냿(), false);
        }

        /// <summary>
        /// Keeps reference-counted stream subscriptions per symbol. A network request goes out only
        /// when a channel's subscribed state flips. The first main channel on a symbol also
        /// subscribes an inner channel, and the last one to go removes it, through one recursive
        /// call with isInner set.
        /// </summary>
        private void UpdateSubscription(냶.IDeltaSymbol symbol, string channel, bool subscribe, bool isInner = false)
        {
            bool sendRequest;
            bool updateMain;
            string str;
            // The stream name is the symbol name joined with the channel; the same name keys
            // subscriptionsByStream and is matched against incoming metadata.
            str = global::DeltaVendor.API.DeltaStreamConnectionAdapterPublic.Concat(symbol.SymbolName, channel);
            if (channel == a.x.낒냿())
            {
                str = string.Concat(a.x.낒낾(), str);
            }
            StreamConnectionManager.Models.StreamMetadata metadata = new StreamConnectionManager.Models.StreamMetadata
            {
            Name = str,
            Topic = channel };
            // For both branches, updateMain and sendRequest are worked out around the change to
            // the DeltaSymbol, so they reflect whether this call actually changed its state.
            if (subscribe)
            {
                냶.DeltaSymbol subscription;
                if (!this.subscriptionsBySymbol.TryGetValue(symbol, out subscription))
                {
                    subscription = new 냶.DeltaSymbol(symbol);
                    this.subscriptionsBySymbol[symbol] = subscription;
                }
                // Read before AddSubscription: a main call on a symbol with no main subscription
                // yet asks for the inner channel, and a channel that is already subscribed is not
                // sent again.
                updateMain = !isInner && !subscription.HasMainSubscription;
                sendRequest = !subscription.IsSubscribed(channel);
                subscription.AddSubscription(metadata, isInner);
                // Maps the stream name to the symbol's DeltaSymbol, overwriting any earlier
                // mapping for the same name.
                this.subscriptionsByStream[metadata.Name] = subscription;
            }
            else
            {
                냶.DeltaSymbol subscription;
                if (!this.subscriptionsBySymbol.TryGetValue(symbol, out subscription))
                {
                    // Unsubscribing a symbol that was never subscribed does nothing and sends
                    // nothing.
                    return;
                }
                subscription.RemoveSubscription(metadata, isInner);
                this.subscriptionsByStream.Remove(metadata.Name);
                // Read after removal: a main call that leaves no main subscription also removes
                // the inner channel, and a request goes out only when the channel is no longer
                // subscribed.
                updateMain = !isInner && !subscription.HasMainSubscription;
                sendRequest = !subscription.IsSubscribed(channel);
                // Once nothing is left, the symbol leaves the map, so a later subscribe starts
                // with a fresh DeltaSymbol.
                if (!subscription.HasMainSubscription && !subscription.HasInnerSubscription)
                {
                    this.subscriptionsBySymbol.Remove(symbol);
                    subscription.ClearSubscriptions();
                }
            }
            if (sendRequest)
            {
                // Only this one stream's metadata is sent, and no completion callback is passed.
                StreamConnectionManager.Models.StreamMetadata[] streamMetadataArray = new StreamConnectionManager.Models.StreamMetadata[] { metadata };
                if (subscribe)
                {
                    this.streamConnectionManager.Subscribe(this.streamListener, streamMetadataArray, default(Action));
                }
                else
                {
                    this.streamConnectionManager.Unsubscribe(this.streamListener, streamMetadataArray, default(Action));
                }
            }
            if (updateMain)
            {
                // The nested call has isInner set, which forces its own updateMain to false, so
                // the recursion never goes deeper than one level.
                this.UpdateSubscription(symbol, a.x.낒낫(), subscribe, true);
            }
        }

        /// <summary>
        /// A disconnect with no error is logged at Trading level and always marks the client
        /// disconnected. With an error, the text is built as "[code] marker (sender) text "; for
        /// example, code 1006 with sender "ws" gives "[1006] marker (ws) text ".
        /// </summary>
        protected void OnStreamDisconnected(object sender, StreamConnectionManager.Models.StreamConnectionEventArgs args)
        {
            if (args.Error == null)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(string.Concat(a.x.낒넊(), sender, a.x.낒냃()), this.settings.ConnectionName, TradingPlatform.BusinessLayer.LoggingLevel.Trading, null);
                this.IsConnected = false;
                return;
            }
            StringBuilder builder = new StringBuilder();
            if (args.Error.Code.HasValue)
            {
                builder.Append('[').Append((object)args.Error.Code).Append(']').Append(' ');
            }
            if (args.Error.IsCritical == true)
            {
                builder.Append(a.x.낒냒()).Append(' ');
            }
            if (sender != null)
            {
                builder.Append('(').Append(sender).Append(')').Append(' ');
            }
            if (string.IsNullOrEmpty(args.Error.Text) == false)
            {
                builder.Append(args.Error.Text).Append(' ');
            }
            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(builder.ToString(), TradingPlatform.BusinessLayer.LoggingLevel.System, this.settings.ConnectionName);
            // Only an explicit IsCritical of false leaves the connection state alone; true or null
            // both mark the client disconnected.
            if (args.Error.IsCritical == false)
            {
                return;
            }
            this.IsConnected = false;
        }

        protected void OnStreamLog(object sender, StreamConnectionManager.Models.StreamConnectionEventArgs args)
        {
            // Empty log text is skipped, so only entries with content reach the platform log.
            if (string.IsNullOrEmpty(args.Text))
            {
                return;
            }
            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(args.Text, TradingPlatform.BusinessLayer.LoggingLevel.Trading, this.settings.ConnectionName);
        }

        /// <summary>
        /// Builds the same bracketed message as OnStreamDisconnected. An event with no error object
        /// is only logged and does not change IsConnected.
        /// </summary>
        protected void OnStreamError(object sender, StreamConnectionManager.Models.StreamConnectionEventArgs args)
        {
            if (args.Error == null)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(string.Concat(a.x.낒넇(), sender, a.x.낟()), TradingPlatform.BusinessLayer.LoggingLevel.Trading, this.settings.ConnectionName);
                return;
            }
            StringBuilder builder = new StringBuilder();
            if (args.Error.Code.HasValue)
            {
                builder.Append('[').Append((object)args.Error.Code).Append(']').Append(' ');
            }
            if (args.Error.IsCritical == true)
            {
                builder.Append(a.x.낒냒());
            }
            if (sender != null)
            {
                builder.Append('(').Append(sender).Append(')').Append(' ');
            }
            if (string.IsNullOrEmpty(args.Error.Text) == false)
            {
                builder.Append(args.Error.Text).Append(' ');
            }
            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(builder.ToString(), TradingPlatform.BusinessLayer.LoggingLevel.System, this.settings.ConnectionName);
            // As on disconnect, a null IsCritical is treated like true and marks the client
            // disconnected.
            if (args.Error.IsCritical == false)
            {
                return;
            }
            this.IsConnected = false;
        }

        /// <summary>
        /// Routes by stream name, then tests the message type in a fixed order where the first
        /// match wins. Types not listed are ignored.
        /// </summary>
        private void OnStreamMessage(StreamConnectionManager.Models.StreamMetadata metadata, object message)
        {
            냶.DeltaSymbol subscription;
            if (!this.subscriptionsByStream.TryGetValue(metadata.Name, out subscription))
            {
                return;
            }
            global::DeltaVendor.Common.Trade trade = message as global::DeltaVendor.Common.Trade;
            if (trade != null)
            {
                this.TradeReceived?.Invoke(subscription.Symbol, trade);
                return;
            }
            global::DeltaVendor.Common.QuoteUpdate quote = message as global::DeltaVendor.Common.QuoteUpdate;
            if (quote != null)
            {
                // Quote and spot-price events fire only when the DeltaSymbol's update method
                // returns true.
                if (subscription.UpdateQuote(quote))
                {
                    this.QuoteReceived?.Invoke(subscription.Symbol, quote);
                }
                return;
            }
            global::DeltaVendor.Common.PriceUpdate markPrice = message as global::DeltaVendor.Common.PriceUpdate;
            if (markPrice != null)
            {
                this.MarkPriceReceived?.Invoke(subscription.Symbol, markPrice);
                return;
            }
            global::DeltaVendor.Common.PriceValue spotPrice = message as global::DeltaVendor.Common.PriceValue;
            if (spotPrice != null)
            {
                if (subscription.UpdateSpotPrice(spotPrice))
                {
                    this.SpotPriceReceived?.Invoke(subscription.Symbol, spotPrice);
                }
                return;
            }
            global::DeltaVendor.DeltaOrderBookMessage orderBook = message as global::DeltaVendor.DeltaOrderBookMessage;
            if (orderBook != null)
            {
                if (orderBook.IsSnapshot)
                {
                    this.OrderBookSnapshotReceived?.Invoke(subscription.Symbol, orderBook);
                }
                else
                {
                    this.OrderBookUpdateReceived?.Invoke(subscription.Symbol, orderBook);
                }
                return;
            }
            global::DeltaVendor.Common.Ticker ticker = message as global::DeltaVendor.Common.Ticker;
            if (ticker != null)
            {
                // Read before UpdateTicker so the flag reflects the state from before this
                // message.
                bool isFirst = subscription.LastTicker == null;
                if (subscription.UpdateTicker(ticker))
                {
                    this.TickerReceived?.Invoke(subscription.Symbol, ticker, isFirst);
                }
            }
        }

        /// <summary>
        /// Sends a GET to the builder's URL and returns once headers arrive, blocking on the task's
        /// Result; the body is read later in ExecuteRequest.
        /// </summary>
        protected DeltaResponse<T> SendGetRequest<T>(DeltaPublicRequestBuilder request, CancellationToken cancellationToken, bool measureRoundTrip = true)
        {
            return this.ExecuteRequest<DeltaResponse<T>>(() => this.httpClient.GetAsync(request.UrlAndQuery, HttpCompletionOption.ResponseHeadersRead, cancellationToken)?.Result, cancellationToken, measureRoundTrip);
        }

        /// <summary>
        /// Never throws for HTTP or parse failures. A success status has its body deserialized into
        /// T. A failure status puts the body text, or the response's ToString when the body is
        /// empty, into FormattedError. An exception gives an empty T when cancelled and an error T
        /// otherwise. The response is always disposed.
        /// </summary>
        protected T ExecuteRequest<T>(Func<HttpResponseMessage> sendRequest, CancellationToken cancellationToken, bool measureRoundTrip = true)
        where T : 냶.DeltaResponse, new()
        {
            T Result;
            HttpResponseMessage response = null;
            try
            {
                // The stopwatch covers only the send up to the headers, not reading the body.
                System.Diagnostics.Stopwatch stopwatch = (measureRoundTrip) ? System.Diagnostics.Stopwatch.StartNew() : null;
                if (sendRequest != null)
                {
                    response = sendRequest();
                }
                if (stopwatch != null)
                {
                    stopwatch.Stop();
                    this.RoundTripTime = stopwatch.Elapsed;
                }
                if (response.IsSuccessStatusCode)
                {
                    Result = response.Content.ReadFromJsonAsync<T>(this.jsonOptions, cancellationToken).Result;
                }
                else
                {
                    string content = response.Content?.ReadAsStringAsync(cancellationToken).Result;
                    if (string.IsNullOrEmpty(content) == false)
                    {
                        Result = new T
                        {
                            FormattedError = content
                        };
                    }
                    else
                    {
                        Result = new T
                        {
                            FormattedError = response.ToString()
                        };
                    }
                }
            }
            catch (Exception exception)
            {
                if (cancellationToken.IsCancellationRequested)
                {
                    // After cancellation the caller gets a T with no Result and no FormattedError,
                    // so callers return empty data with no error text.
                    Result = new T();
                }
                else
                {
                    string content = response?.Content?.ReadAsStringAsync(cancellationToken).Result;
                    if (string.IsNullOrEmpty(content) == false)
                    {
                        Result = new T
                        {
                            FormattedError = content
                        };
                    }
                    else
                    {
                        // With no body to show, the text is a fixed prefix plus the exception's
                        // full message chain.
                        Result = new T
                        {
                            FormattedError = a.x.낒냾() + exception.GetFullMessageRecursive()
                        };
                    }
                }
            }
            finally
            {
                response?.Dispose();
            }
            return Result;
        }

        /// <summary>
        /// Ignores the reply argument, stores a fixed error text and marks the client disconnected;
        /// Connect reports that text through its error output.
        /// </summary>
        public void 낿(냶.DeltaWebSocketResponse reply)
        {
            this.LastErrorMessage = a.x.낒낖();
            this.IsConnected = false;
        }

        /// <summary>
        /// Follows the cursor: each loadPage call gets the Meta.After value from the previous page,
        /// starting with null. It stops on cancellation, a null or empty page, or when the
        /// collected count reaches Meta.Total.
        /// </summary>
        protected T[] LoadAllPages<T>(Func<string, DeltaResponse<T[]>> loadPage, CancellationToken cancellationToken, out string error, Action<float> progress = default(Action<float>))
        {
            error = null;
            List<T> items = new List<T>();
            bool hasMore = true;
            string after = null;
            while (hasMore && !cancellationToken.IsCancellationRequested)
            {
                DeltaResponse<T[]> page = loadPage(after);
                if (cancellationToken.IsCancellationRequested || page == null)
                {
                    break;
                }
                // Overwritten on every page, so only the latest page's error text is returned.
                error = page.FormattedError;
                if (page.Result == null || page.Result.Length == 0)
                {
                    break;
                }
                foreach (T item in page.Result)
                {
                    items.Add(item);
                }
                if (page.Meta != null)
                {
                    // For example, with Total 12000 and pages of 5000, the progress values are 41,
                    // 83 and 100 from integer division, and the loop ends after the third page.
                    hasMore = page.Meta.Total > items.Count;
                    after = page.Meta.After;
                    int percent = items.Count * 100 / page.Meta.Total;
                    if (progress != null)
                    {
                        progress((float)percent);
                    }
                }
                else
                {
                    // Without Meta there is no cursor, so a single page is all that gets loaded.
                    hasMore = false;
                }
            }
            return items.ToArray();
        }

        /// <summary>
        /// The name argument is not used; each call builds a new adapter that shares jsonOptions
        /// and points back to this client.
        /// </summary>
        private StreamConnectionManager.Abstractions.IStreamConnectionAdapter CreateStreamAdapter(string name)
        {
            return new global::DeltaVendor.API.DeltaStreamConnectionAdapterPublic(this.jsonOptions, this, this.settings.ConnectionName);
        }
    }
}
