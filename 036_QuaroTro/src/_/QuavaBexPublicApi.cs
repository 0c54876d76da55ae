/*
 * Connects to the exchange's public market data over REST and a websocket. REST calls for markets,
 * candles and trade history go through SendPublicRequest and SendHttpRequest, which read a JSON
 * ApiResponse and turn exceptions into an Error string. The six Subscribe and Unsubscribe methods
 * all call UpdateSubscription, which keeps two shared maps in step: one from market to its
 * QuavaBexSymbolSubscription, and one from channel string to that same object. OnMessage looks up
 * each incoming frame in the channel map and raises the matching event. Connect attaches OnMessage
 * and OnError, and Disconnect clears both maps and detaches them.
 */
namespace 냂
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Net.Http;
    using System.Net.Http.Json;
    using System.Text.Json;
    using System.Text.Json.Serialization;
    using System.Threading;
    using QuaroTro.API;
    using QuaroTro.API.Infrastructure;
    using QuaroTro.API.Messages;
    using QuaroTro.API.Models;
    using QuaroTro.Connection;
    using QuaroTro.VendorScaffolding.Credentials;
    using QuaroTro.API.JsonConverters;
    using QuaroTro.API.RequestBuilders;
    using StreamConnectionManager.Abstractions;
    using StreamConnectionManager.Models;
    using TradingPlatform.BusinessLayer;

    internal class QuavaBexPublicApi
    {
        #region Fields

        /// <summary>
        /// Source of the REST base address, the websocket address, the token sent on Authorize and
        /// the connection name.
        /// </summary>
        private readonly VendorCredentials owner;
        private readonly HttpClient httpClient;
        private readonly WebSocketApiClient webSocket;
        /// <summary>
        /// One entry per market with at least one subscription; the entry is removed and disposed
        /// once it has none left.
        /// </summary>
        private readonly IDictionary<MarketInfo, QuavaBexSymbolSubscription> symbolSubscriptions;
        /// <summary>
        /// Reverse index used by OnMessage: several channel strings can point to the same market
        /// subscription object.
        /// </summary>
        private readonly IDictionary<string, QuavaBexSymbolSubscription> channelSubscriptions;
        /// <summary>
        /// Used both for REST bodies and for websocket payloads, so the numeric and enum rules set
        /// in the constructor apply to both paths.
        /// </summary>
        protected readonly JsonSerializerOptions jsonOptions;
        /// <summary>
        /// Updated only by SendHttpRequest, and only for calls made with isApiCall true.
        /// </summary>
        private TimeSpan roundTripTime;
        /// <summary>
        /// Private backing fields behind the events below, so OnMessage can check whether anyone is
        /// listening before it deserializes.
        /// </summary>
        private ClientResultHandler quoteHandlers;
        private ClientEventHandler lastQuoteHandlers;
        private ClientMessageHandler marketInfoHandlers;
        private ClientMessageHandler openInterestHandlers;
        private StateChangedHandler lastMarketInfoHandlers;
        private MessageHandler errorHandlers;

        #endregion

        #region Constructor

        public QuavaBexPublicApi(VendorCredentials owner)
        {
            this.owner = owner;
            this.httpClient = new HttpClient();
            this.symbolSubscriptions = new ConcurrentDictionary<MarketInfo, QuavaBexSymbolSubscription>();
            this.channelSubscriptions = new ConcurrentDictionary<string, QuavaBexSymbolSubscription>();

            // Fields are serialized as well as properties, numbers may arrive as JSON strings or
            // as named literals such as "NaN", and null members are left out when writing.
            this.jsonOptions = new JsonSerializerOptions
            {
                IncludeFields = true,
                NumberHandling = JsonNumberHandling.AllowReadingFromString | JsonNumberHandling.AllowNamedFloatingPointLiterals,
                DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
            };

            this.jsonOptions.Converters.AddRange(new JsonConverter[]
            {
                new NullableDoubleJsonConverter(),
                new NullableLongJsonConverter(),
                new JsonStringEnumMemberConverter()
            });

            // The client is only created here; no connection is opened until Connect runs.
            this.webSocket = new WebSocketApiClient(this.owner.Ws);
        }

        #endregion

        #region Properties

        internal virtual bool IsConnected => this.webSocket.State == WebSocket4Net.WebSocketState.Open;

        internal string ConnectionName => this.owner.ConnectionName;

        internal TimeSpan RoundTripTime
        {
            get => this.roundTripTime;
            private set => this.roundTripTime = value;
        }

        #endregion

        #region Events

        internal event ClientResultHandler Quote
        {
            add => this.quoteHandlers += value;
            remove => this.quoteHandlers -= value;
        }

        internal event ClientEventHandler LastQuote
        {
            add => this.lastQuoteHandlers += value;
            remove => this.lastQuoteHandlers -= value;
        }

        internal event ClientMessageHandler MarketInfo
        {
            add => this.marketInfoHandlers += value;
            remove => this.marketInfoHandlers -= value;
        }

        internal event ClientMessageHandler OpenInterest
        {
            add => this.openInterestHandlers += value;
            remove => this.openInterestHandlers -= value;
        }

        internal event StateChangedHandler LastMarketInfo
        {
            add => this.lastMarketInfoHandlers += value;
            remove => this.lastMarketInfoHandlers -= value;
        }

        internal event MessageHandler Error
        {
            add => this.errorHandlers += value;
            remove => this.errorHandlers -= value;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Returns false with error set if the socket fails to connect; otherwise the result is
        /// that of authorization.
        /// </summary>
        internal virtual bool Connect(CancellationToken cancellationToken, out string error)
        {
            if (!this.webSocket.Connect(cancellationToken, out error))
                return false;

            // Handlers are attached only after a successful connect, so a failed Connect leaves
            // nothing attached.
            this.webSocket.DataReceived += new JsonMessageHandler(this.OnMessage);
            this.webSocket.ErrorOccurred += new MessageHandler(this.OnError);

            // Authorizes with the owner's public token; the socket stays connected even if this
            // step fails.
            return this.webSocket.Authorize(this.owner.PublicJWT, cancellationToken, out error);
        }

        internal virtual void Disconnect()
        {
            // Both maps are emptied locally without sending unsubscribe messages, so a later
            // subscribe after reconnecting starts from a clean state.
            this.channelSubscriptions.Clear();
            this.symbolSubscriptions.Clear();

            this.webSocket?.DataReceived -= new JsonMessageHandler(this.OnMessage);
            this.webSocket?.ErrorOccurred -= new MessageHandler(this.OnError);

            this.webSocket?.Disconnect();
        }

        /// <summary>
        /// Passes from and to as Unix seconds and the resolution cast to long; isApiCall is false,
        /// so this request does not update RoundTripTime.
        /// </summary>
        internal QuavaBexCandleData[] GetCandles(MarketInfo market, DateTime from, DateTime to, ChartResolution resolution, CancellationToken cancellationToken, out string error)
        {
            using var builder = new QuavaBexPublicRequestBuilder(this.owner.Rest + a.n.날())
                .AddOrUpdateParameter(a.n.남(), market.Id)
                .AddOrUpdateParameter(a.n.낺(), from.ToUnixSeconds())
                .AddOrUpdateParameter(a.n.낚(), to.ToUnixSeconds())
                .AddOrUpdateParameter(a.n.냸(), (long)resolution);

            var response = this.SendPublicRequest<QuavaBexCandleData[]>(builder, cancellationToken, false);
            error = response.Error;

            // A failed or cancelled request yields an empty array; callers must check error to
            // tell failure from no data.
            return response.Result ?? Array.Empty<QuavaBexCandleData>();
        }

        internal MarketInfo[] GetMarkets(CancellationToken cancellationToken, out string error)
        {
            using var builder = new QuavaBexPublicRequestBuilder(this.owner.Rest + a.n.낸());
            var response = this.SendPublicRequest<MarketInfo[]>(builder, cancellationToken);
            error = response.Error;

            return response.Result ?? Array.Empty<MarketInfo>();
        }

        /// <summary>
        /// Collects trades with from &lt;= Time &lt; to by paging through the single-page overload.
        /// </summary>
        internal QuavaBexTrade[] GetTrades(MarketInfo market, DateTime from, DateTime to, CancellationToken cancellationToken, out string error)
        {
            const int limit = 1000;
            var offset = 0;
            var result = new List<QuavaBexTrade>();
            var continueProcessing = true;

            // Set first so that cancellation before the first page returns a null error and an
            // empty array.
            error = default;

            // Fetches pages of at most 1000 trades starting from offset 0 until a short page is
            // returned or the start bound is passed.
            while (continueProcessing && !cancellationToken.IsCancellationRequested)
            {
                var trades = this.GetTrades(market, offset, limit, cancellationToken, out error);

                // A failed page ends the loop, and the trades already collected are still returned
                // along with the error.
                if (!String.IsNullOrEmpty(error) || cancellationToken.IsCancellationRequested)
                    break;

                foreach (var trade in trades)
                {
                    var tradeTime = trade.Time;

                    // Trades at or after the end bound are skipped, but paging continues.
                    if (tradeTime >= to)
                        continue;

                    // The first trade older than from stops all paging; trades after it in this
                    // page or later pages are not examined.
                    if (tradeTime < from)
                    {
                        continueProcessing = false;
                        break;
                    }

                    result.Add(trade);
                }

                // A page shorter than the limit is taken as the last one. Example: pages of 1000
                // and then 400 trades mean two requests, with offset 0 and then 1000.
                if (trades.Length < limit)
                    break;

                // Advances by the count actually returned, not by the limit.
                offset += trades.Length;
            }

            return result.ToArray();
        }

        /// <summary>
        /// Fetches one page of at most limit trades starting at offset; the result is empty if the
        /// request fails.
        /// </summary>
        internal QuavaBexTrade[] GetTrades(MarketInfo market, Int32 offset, Int32 limit, CancellationToken cancellationToken, out string error)
        {
            using var builder = new QuavaBexPublicRequestBuilder($"{this.owner.Rest}{a.n.낦()}")
                .AddOrUpdateParameter(a.n.남(), market.Id)
                .AddOrUpdateParameter(a.n.낽(), offset)
                .AddOrUpdateParameter(a.n.냵(), limit);

            var response = this.SendPublicRequest<QuavaBexTrade[]>(builder, cancellationToken);
            error = response.Error;

            return response.Result ?? Array.Empty<QuavaBexTrade>();
        }

        internal void SubscribeQuotes(MarketInfo market, CancellationToken cancellationToken)
        {
            this.UpdateSubscription(market, QuavaBexSubscriptionType.Quotes, true, cancellationToken);
        }

        internal void UnsubscribeQuotes(MarketInfo market, CancellationToken cancellationToken)
        {
            this.UpdateSubscription(market, QuavaBexSubscriptionType.Quotes, false, cancellationToken);
        }

        internal void SubscribeOrderBook(MarketInfo market, CancellationToken cancellationToken)
        {
            this.UpdateSubscription(market, QuavaBexSubscriptionType.OrderBook, true, cancellationToken);
        }

        internal void UnsubscribeOrderBook(MarketInfo market, CancellationToken cancellationToken)
        {
            this.UpdateSubscription(market, QuavaBexSubscriptionType.OrderBook, false, cancellationToken);
        }

        internal void SubscribeTrades(MarketInfo market, CancellationToken cancellationToken)
        {
            this.UpdateSubscription(market, QuavaBexSubscriptionType.Trades, true, cancellationToken);
        }

        internal void UnsubscribeTrades(MarketInfo market, CancellationToken cancellationToken)
        {
            this.UpdateSubscription(market, QuavaBexSubscriptionType.Trades, false, cancellationToken);
        }

        /// <summary>
        /// isInner marks a subscription made on the caller's behalf (the MarketInfo one added by
        /// the recursive call below) as opposed to one the caller asked for directly; the symbol
        /// keeps the two kinds apart.
        /// </summary>
        private void UpdateSubscription(MarketInfo market, QuavaBexSubscriptionType type, bool subscribe, CancellationToken cancellationToken, bool isInner = false)
        {
            var suffix = GetChannelName(type, market);

            // A type with no channel name is ignored without touching either map.
            if (String.IsNullOrEmpty(suffix))
                return;

            // The channel key combines the channel name and market id; for example, name s and
            // market id 42 give "s:42".
            var subscriptionChannel = $"{suffix}:{market.Id}";

            bool isInnerSubscribed;
            bool upperSubscribeRequired;

            if (subscribe)
            {
                // The first subscription for a market creates its subscription object.
                if (!this.symbolSubscriptions.TryGetValue(market, out var symbol))
                    this.symbolSubscriptions[market] = symbol = new QuavaBexSymbolSubscription(market);

                // Checked before adding, so it is true only when this channel is new for the
                // market and a socket subscribe must be sent.
                isInnerSubscribed = !symbol.HasChannel(subscriptionChannel);
                symbol.AddSubscription(type, subscriptionChannel, isInner);

                // When the market has no inner subscriptions, the recursive call below adds one
                // for MarketInfo.
                upperSubscribeRequired = !symbol.HasInnerSubscriptions;

                if (isInnerSubscribed)
                    this.channelSubscriptions[subscriptionChannel] = symbol;
            }
            else
            {
                // Unsubscribing a market with no entry does nothing.
                if (!this.symbolSubscriptions.TryGetValue(market, out var symbol))
                    return;

                symbol.RemoveSubscription(type, subscriptionChannel, isInner);

                // Checked after removing, so it is true only when no subscription still uses the
                // channel and a socket unsubscribe must be sent.
                isInnerSubscribed = !symbol.HasChannel(subscriptionChannel);
                // The inner MarketInfo subscription is removed once no main subscriptions are left
                // for the market.
                upperSubscribeRequired = !symbol.HasMainSubscriptions && symbol.HasInnerSubscriptions;

                if (isInnerSubscribed)
                    this.channelSubscriptions.Remove(subscriptionChannel);

                // The map entry and its object are released only when nothing remains.
                if (!symbol.HasSubscriptions)
                {
                    this.symbolSubscriptions.Remove(market);
                    symbol.Dispose();
                }
            }

            // The socket is told only about channel transitions. The same payload goes under
            // Subscribe or Unsubscribe, and CancellationToken.None is passed, so the caller's
            // token does not cancel the socket call.
            if (isInnerSubscribed)
            {
                var unsubscribe = new ChannelPayload()
                {
                    Channel = subscriptionChannel
                };

                if (subscribe)
                    this.webSocket.Subscribe(new SubscriptionRequest()
                    {
                        Subscribe = unsubscribe
                    }, suffix, CancellationToken.None);
                else
                    this.webSocket.Subscribe(new SubscriptionRequest()
                    {
                        Unsubscribe = unsubscribe
                    }, suffix, CancellationToken.None);
            }

            // The recursive call passes isInner true. Quotes and MarketInfo map to the same
            // channel name, so whether the inner request sends a second socket message depends on
            // HasChannel.
            if (upperSubscribeRequired)
                this.UpdateSubscription(market, QuavaBexSubscriptionType.MarketInfo, subscribe, cancellationToken, true);
        }

        /// <summary>
        /// Quotes and MarketInfo both return the same channel member; any other type returns null,
        /// which UpdateSubscription treats as unsupported.
        /// </summary>
        private static string GetChannelName(QuavaBexSubscriptionType type, MarketInfo market) => type switch
        {
            QuavaBexSubscriptionType.Quotes => a.n.냚(),
            QuavaBexSubscriptionType.Trades => a.n.냇(),
            QuavaBexSubscriptionType.OrderBook => a.n.넁(),
            QuavaBexSubscriptionType.MarketInfo => a.n.냚(),
            _ => null
        };

        /// <summary>
        /// Dispatches by channelType. isSnapshot separates the first full payload on a channel from
        /// the incremental updates after it.
        /// </summary>
        private void OnMessage(ref JsonElement message, string channel, string channelType, bool isSnapshot)
        {
            // Frames for channels not in the map, for example ones that arrive after an
            // unsubscribe, are dropped.
            if (!this.channelSubscriptions.TryGetValue(channel, out var symbol))
                return;

            if (channelType == a.n.냇())
            {
                // Trade snapshots are never raised, and without Quote listeners the payload is not
                // even deserialized.
                if (isSnapshot || this.quoteHandlers == null)
                    return;

                var data = JsonSerializer.Deserialize<PublicationData<QuavaBexTrade[]>>(message, this.jsonOptions)?.Data;
                if (data == null)
                    return;

                // Each trade in the batch raises Quote separately, in array order.
                foreach (var trade in data)
                    this.quoteHandlers.Invoke(symbol.Symbol, trade);

                return;
            }

            if (channelType == a.n.넁())
            {
                var data = JsonSerializer.Deserialize<PublicationData<QuavaBexOrderBook>>(message, this.jsonOptions)?.Data;
                if (data == null)
                    return;

                // On the order book channel, a snapshot raises MarketInfo and an update raises
                // OpenInterest.
                if (isSnapshot)
                    this.marketInfoHandlers?.Invoke(symbol.Symbol, data);
                else
                    this.openInterestHandlers?.Invoke(symbol.Symbol, data);

                return;
            }

            if (channelType == a.n.냚())
            {
                var data = JsonSerializer.Deserialize<PublicationData<QuavaBexTicker>>(message, this.jsonOptions)?.Data;
                if (data == null)
                    return;

                // LastQuote fires only for non-snapshot updates, only when the market has a Quotes
                // subscription, and only when UpdateQuote reports a change.
                if (!isSnapshot && symbol.HasSubscription(QuavaBexSubscriptionType.Quotes) && symbol.UpdateQuote(data))
                    this.lastQuoteHandlers?.Invoke(symbol.Symbol, symbol.LastQuote);

                // LastMarketInfo fires on snapshots and updates alike whenever UpdateMarketInfo
                // reports a change, and passes isSnapshot on to listeners.
                if (symbol.UpdateMarketInfo(data))
                    this.lastMarketInfoHandlers?.Invoke(symbol.Symbol, symbol.LastMarketInfo, isSnapshot);
            }
        }

        /// <summary>
        /// Forwards websocket errors to Error listeners, if any.
        /// </summary>
        protected void OnError(string message)
        {
            this.errorHandlers?.Invoke(message);
        }

        /// <summary>
        /// Issues a GET for the builder's URL and blocks until the response headers arrive; the
        /// body is read afterwards in SendHttpRequest.
        /// </summary>
        protected ApiResponse<T> SendPublicRequest<T>(QuavaBexPublicRequestBuilder builder, CancellationToken cancellationToken, bool isApiCall = true)
        {
            return this.SendHttpRequest<ApiResponse<T>>(() =>
            {
                return this.httpClient.GetAsync(builder.UrlAndQuery, HttpCompletionOption.ResponseHeadersRead, cancellationToken)?.Result;
            }, cancellationToken, isApiCall);
        }

        /// <summary>
        /// Converts every failure into a T carrying an Error message, so callers check Error
        /// instead of catching exceptions.
        /// </summary>
        protected T SendHttpRequest<T>(Func<HttpResponseMessage> request, CancellationToken cancellationToken, bool isApiCall = true) where T : ApiResponse, new()
        {
            try
            {
                // Because the request completes on headers, the measured time covers the round
                // trip up to the headers and not the body read.
                Stopwatch stopwatch = isApiCall ? Stopwatch.StartNew() : null;
                using var response = request?.Invoke();

                if (stopwatch != null)
                {
                    stopwatch.Stop();
                    this.RoundTripTime = stopwatch.Elapsed;
                }

                // Blocks until the body has been read and deserialized with the shared options.
                return response.Content.ReadFromJsonAsync<T>(this.jsonOptions, cancellationToken).Result;
            }
            catch (Exception exception)
            {
                // Under cancellation the result has neither Result nor Error, which callers above
                // turn into empty arrays with a null error.
                if (cancellationToken.IsCancellationRequested)
                    return new T();

                // Otherwise Error holds a fixed prefix followed by the exception's full message.
                return new T
                {
                    Error = $"{a.n.넏()}{exception.GetFullMessageRecursive()}"
                };
            }
        }

        /// <summary>
        /// Returns default for T, which is null for a class, when the manager's reply is not a
        /// JsonDocument; exceptions become a T with Error set. This path deserializes without the
        /// shared options.
        /// </summary>
        protected T SendStreamRequest<T>(IStreamConnectionManager connectionManager, StreamConnectionKey connectionKey, WsRequest request, CancellationToken cancellationToken) where T : WsResponseBase, new()
        {
            try
            {
                return connectionManager.SendRequest(connectionKey, request, cancellationToken) is JsonDocument json
                    ? json.Deserialize<T>()
                    : default;

            }
            catch (Exception exception)
            {
                return new T
                {
                    Error = $"{a.n.냧()}{exception.GetFullMessageRecursive()}"
                };
            }
        }

        #endregion
    }
}
